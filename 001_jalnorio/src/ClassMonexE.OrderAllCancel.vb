' Automates a bulk cancel of open orders on a broker web page shown in a WebView2 control, driving
' the page by script and waiting for page text between steps. OrderAllCancelT logs in or reuses
' the open session, opens the bulk correct/cancel list, ticks each cancel checkbox whose row text
' fits the requested mode, then submits, enters the PIN on the on-screen key pad when one is
' shown, and reads the outcome from the page. Outcomes go to the shared fields mess, errmess,
' result and ReturnCd, and FinishSW is set at the end. Option Compare Text makes every InStr match
' here case-insensitive.
Option Compare Text

Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json
Imports Microsoft.Web.WebView2.Core
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Runtime.ConstrainedExecution
Imports System.Drawing.Printing
Imports System.Threading

Partial Public Class ClassMonexE
    Inherits ClassBase
    Implements IClassMonexE

    ''' <summary>
    ''' With aMode 0 every category is cancelled; 1 picks rows containing 現物, 2 rows with 新規 or 返済,
    ''' 3 rows with 分売, and 4 rows with 単元未満株. Any other value ticks nothing, so nothing is
    ''' submitted.
    ''' </summary>
    Public Async Function OrderAllCancelT(aMode As Integer) As Task
        Dim i As Integer
        Dim idx As Integer
        Dim cnt As Integer
        Dim chk As Integer
        Dim dictKey As Integer
        Dim dictKeyCount As Integer
        Dim dict As Dictionary(Of String, Integer)
        Dim pinConv As String
        Dim pinLen As Integer
        Dim pinIdx As Integer

        DebugPrint("ClassMonexE::OrderAllCancelT R:000", "Log.txt")
        Try
            ' When AssignForm returns true the WebView2 environment is initialised first; the
            ' form's visibility then decides whether a fresh login is needed.
            If AssignForm("マネックス", m_userid, m_pass, m_meigi, Me) Then
                Await ModuleUnion.InitializeAsync()
            End If
            If Form.Visible = False Then
                DebugPrint("ClassMonexE::OrderAllCancelT R:002", "Log.txt")
                Await LoginT()
                ' ReturnCd 8, 9 or -1 from LoginT ends the run with result -2, before any order
                ' page is opened.
                If ReturnCd = 8 Then
                    result = -2
                    GoTo L_FIN
                End If
                If ReturnCd = 9 Or ReturnCd = -1 Then
                    result = -2
                    GoTo L_FIN
                End If
                Thread.Sleep(m_option_sleep)
                GoTo L_10
            Else
                DebugPrint("ClassMonexE::OrderAllCancelT R:003", "Log.txt")
                ' A visible form already on the site's /pc/ pages is reused by jumping to MY PAGE
                ' and waiting for the last-login text, so no login is done.
                If InStr(view2.CoreWebView2.Source, "monex.co.jp/pc/") > 0 Then
                    Await ModuleUnion.DispatchByText("a", "MY PAGE", 1)
                    Await ModuleUnion.EdgeComplete("最終ログイン", 0, 0)
                    Thread.Sleep(m_option_sleep)
                    GoTo L_10
                Else
                    Await LoginT()
                    If ReturnCd = 8 Then
                        result = -2
                        GoTo L_FIN
                    End If
                    If ReturnCd = 9 Or ReturnCd = -1 Then
                        result = -2
                        GoTo L_FIN
                    End If
                    Thread.Sleep(m_option_sleep)
                    GoTo L_10
                End If
            End If
L_10:
            ' Each click is followed by EdgeComplete waiting for text found on the target page, so
            ' later scripts run against the loaded list.
            Await ModuleUnion.DispatchByText("a", "注文約定一覧", 1)
            Await ModuleUnion.EdgeComplete("この条件で表示する", 0, 0)
            Thread.Sleep(m_option_sleep)
            Await ModuleUnion.DispatchByText("a", "一括訂正・取消", 1)
            Await ModuleUnion.EdgeComplete("注文照会に戻る", 0, 0)
            Thread.Sleep(m_option_sleep)

            cnt = 0
            chk = 0
            ' ExecuteScriptAsync returns the count as JSON text, which CInt parses. A page with no
            ' inputs ends the run without changing mess or result.
            i = CInt(Await view2.ExecuteScriptAsync("document.getElementsByTagName('input').length;"))
            If i = 0 Then
                GoTo L_FIN
            End If

            With Me
                ' Inputs are looked up by index on each read, so the page must stay the same
                ' during the loop. Only inputs whose HTML carries the cancelSelect class are
                ' candidates.
                For idx = 0 To i - 1
                    html = ModuleUnion.ConvHTML(Await view2.ExecuteScriptAsync("document.getElementsByTagName('input')[" & idx & "].outerHTML"))
                    If InStr(Me.html, "form-check_01 cancelSelect") > 0 Then
                        cnt = 0
                        ' The text is taken three ancestors above the checkbox, so the category
                        ' words are searched in the whole order row.
                        txt = Await view2.ExecuteScriptAsync("document.getElementsByTagName('input')[" & idx & "].parentElement.parentElement.parentElement.innerText;")

                        ' The ElseIf chain sets cnt at most once per row, so a row that fits
                        ' several categories is still clicked once.
                        If (aMode = 0 Or aMode = 1) And InStr(txt, "現物") > 0 Then
                            cnt = 1
                        ElseIf (aMode = 0 Or aMode = 2) And (InStr(txt, "新規") > 0 Or InStr(txt, "返済") > 0) Then
                            cnt = 1
                        ElseIf (aMode = 0 Or aMode = 3) And (InStr(txt, "分売") > 0) Then
                            cnt = 1
                        ElseIf (aMode = 0 Or aMode = 4) And (InStr(txt, "単元未満株") > 0) Then
                            cnt = 1
                        End If
                        If cnt = 1 Then
                            chk = chk + 1
                            ' The click is a synthetic, non-bubbling event sent to the checkbox;
                            ' chk counts the ticked rows.
                            Await view2.ExecuteScriptAsync("e=document.getElementsByTagName('input')[" & idx & "];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                            Thread.Sleep(m_option_sleep)
                        End If
                    End If
                Next
            End With

            ' With nothing ticked, the submit, PIN and result steps are all skipped.
            If chk > 0 Then
                html = Await view2.ExecuteScriptAsync("e=document.getElementsByName('packOrderCancelCert')[0];e.outerHTML;")
                Await view2.ExecuteScriptAsync("e=document.getElementsByName('packOrderCancelCert')[0];e.click();")

                Await ModuleUnion.EdgeComplete("実行する（一括取消）", 0, 0)
                Thread.Sleep(m_option_sleep)

                html = Await view2.CoreWebView2.ExecuteScriptAsync("e=document.getElementsByName('pinNo')[0];e.outerHTML;")

                ' When the script yields the JSON text null, no PIN field is present and key entry
                ' is skipped.
                If Me.html = "null" Then

                Else
                    Await view2.ExecuteScriptAsync("document.getElementsByName('pinNo')[0].focus();")
                    System.Threading.Thread.Sleep(100)
                    Await ModuleUnion.DispatchByText("a", "セキュリティキーボードで入力", 1)
                    System.Threading.Thread.Sleep(100)
                    Await view2.ExecuteScriptAsync("document.getElementsByClassName('key_all')[0].click();")
                    ' Maps each key's visible label, with the JSON quotes stripped, to its index.
                    ' For example, a key reading "7" at position 3 maps 7 to 3. A repeated label
                    ' makes Add throw, which lands in the Catch.
                    dict = New Dictionary(Of String, Integer)
                    dictKeyCount = CInt(Await view2.ExecuteScriptAsync("document.getElementsByClassName('key_all').length;"))
                    For dictKey = 1 To dictKeyCount
                        Dim key As String = Await view2.ExecuteScriptAsync("document.getElementsByClassName('key_all')[" & (dictKey - 1) & "].innerText;")
                        pinConv = Replace(key, """", "")
                        dict.Add(pinConv, dictKey - 1)
                    Next

                    pinLen = Len(m_pin)
                    Await ModuleUnion.DispatchByText("a", "セキュリティキーボードで入力", 1)
                    System.Threading.Thread.Sleep(100)
                    For pinIdx = 1 To pinLen
                        pinConv = Mid(m_pin, pinIdx, 1)
                        ' A PIN character with no matching key raises KeyNotFoundException and
                        ' ends in the Catch with ReturnCd 8.
                        Dim pinPosition As Integer = dict(pinConv)
                        Await view2.ExecuteScriptAsync("document.getElementsByClassName('key_all')[" & pinPosition & "].click();")
                        System.Threading.Thread.Sleep(100)
                    Next
                End If

                ' The execute button is clicked by a dispatched event and then through
                ' DispatchByText, before the code waits for the text in 確認文.
                Await view2.ExecuteScriptAsync("e=document.querySelector('input[value=""実行する（一括取消）""]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await ModuleUnion.DispatchByText("input", "実行する（一括取消）", 1)
                Await ModuleUnion.EdgeComplete(確認文, 0, 0)
                Thread.Sleep(m_option_sleep)
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                ' Success is judged only by the acceptance phrase in the body HTML. A
                ' trading-password error phrase gives its own message, and any other page falls
                ' through to read the first alert block.
                ret = InStr(html, "受け付けました")
                If ret > 0 Then
                    DebugPrint("OrderAllCancelTR:004", "Log.txt")
                    errmess = ""
                    mess = "成功"
                    GoTo L_FIN
                Else
                    If InStr(html, "取引パスワードエラー") > 0 Then
                        errmess = "失敗(取引パスワードエラー)"
                        mess = "失敗(" & errmess & ")"
                        GoTo L_FIN
                    End If
                End If

                DebugPrint("OrderAllCancelTR:005", "Log.txt")
                ' The alert text comes back JSON-quoted and is wrapped into mess as a failure.
                errmess = Await view2.CoreWebView2.ExecuteScriptAsync("document.getElementsByClassName('alert-group act-alert s-mb-20')[0].innerText;")
                mess = "失敗(" & errmess & ")"
            End If
L_FIN:
        Catch ex As Exception
            DebugPrint("ClassMonexE::OrderAllCancelT R:008", "Log.txt")
            ' Any exception sets ReturnCd to 8, and HandleOrderException builds the message.
            ReturnCd = 8
            mess = HandleOrderException("OrderAllCancelT", "注文取消処理", ex, True, True)
        End Try

        DebugPrint("ClassMonexE::OrderAllCancelT R:009", "Log.txt")
        ' FinishSW is set on every path, including after an exception.
        FinishSW = 1
    End Function


End Class
