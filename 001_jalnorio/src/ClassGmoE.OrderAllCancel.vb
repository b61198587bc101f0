' Cancels pending stock orders on the brokerage site through an embedded WebView2 browser,
' choosing orders by mode. OrderAllCancelT logs in or reuses the open session, opens the order
' history page, and collects the cancel-link URLs row by row. It then visits each URL and submits
' the PIN. The outcome goes out through the shared fields result, mess, ReturnCd and FinishSW.
' ReturnCd is read straight after each LoginT and EdgeComplete await.
Option Compare Text
Option Strict Off
Option Explicit On
Imports System.Web
Imports Microsoft.VisualBasic.Logging
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json
Imports System.Windows.Forms

Partial Public Class ClassGmoE
    Inherits ClassBase
    Implements IClassGmoE


    ''' <summary>
    ''' aMode 0 takes every cancellable order, 1 only rows marked 現物, and 2 rows marked 制度 or
    ''' 制度(6ヶ月).
    ''' </summary>
    Public Async Function OrderAllCancelT(ByVal aMode As Integer) As Task

        DebugPrint($"ClassGmoE::OrderAllCancelT R:000", "Log.txt")

        Try

            ' When AssignForm fails, InitializeAsync is skipped and the existing form is used as
            ' it is.
            If Not (AssignForm("GMO", m_userid, m_pass, m_meigi, Me)) Then GoTo M000E
            Await InitializeAsync()

M000E:

            ' A hidden form gets a full login before anything else.
            If Not (Form.Visible) Then
                DebugPrint($"ClassGmoE::OrderAllCancelT R:001", "Log.txt")
                Await LoginT()
                ' ReturnCd 8, and the -1 or -2 of a failed login, end with result -2; ReturnCd 9
                ' is the timeout case and ends with result 0.
                If (ReturnCd = 8 Or ReturnCd = -1 Or ReturnCd = -2) Then
                    result = -2
                    GoTo M003E
                ElseIf (ReturnCd = 9) Then
                    result = 0
                    GoTo M003E
                End If
                Await Sleep(m_option_sleep)
            Else
                DebugPrint($"ClassGmoE::OrderAllCancelT R:002", "Log.txt")

                ' If the browser is already on this site, clicking the 株式 link replaces a second
                ' login.
                If (InStr(view2.CoreWebView2.Source, "https://kabu.click-sec.com/", vbTextCompare) > 0) Then
                    Await DispatchByText("a", "株式", 1)
                    Await EdgeComplete(確認文, 0, 0)
                Else
                    Await LoginT()
                    If (ReturnCd = 8 Or ReturnCd = -1 Or ReturnCd = -2) Then
                        result = -2
                        GoTo M003E
                    ElseIf (ReturnCd = 9) Then
                        result = 0
                        GoTo M003E
                    End If
                    Await Sleep(m_option_sleep)

                End If

            End If

            Dim u As String = view2.CoreWebView2.Source
            ' The first path segment after the site root in the current address is cut out, so the
            ' history URL keeps the same leading segment as the page now open.
            Dim s As String = cutoff(u, "https://kabu.click-sec.com/", "/", 1, 0, 0)
            DebugPrint($"ClassGmoE::OrderAllCancel   R:D001", "Log.txt")
            view2.CoreWebView2.Navigate("https://kabu.click-sec.com/" & s & "/kabu/findOrderHistories.do")
            Await EdgeComplete("絞り込み", 0, 0)
            Await Sleep(m_option_sleep)

            ' After the wait for the 絞り込み text, ReturnCd 8 means the page did not load as
            ' expected. The body HTML is then read to tell a maintenance notice from other
            ' failures.
            If (ReturnCd = 8) Then

                html = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;")
                html = ConvHTML(html)

                If (InStr(html, "メンテナンス時間中のため", vbTextCompare) > 0) Then
                    DebugMsgBox("メンテナンス時間のため中断します。", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, "")
                    mess = "失敗(メンテナンス時間中)"
                Else
                    DebugMsgBox("注文履歴ページが開けません｡", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, "")
                    mess = "失敗(注文履歴ページ表示)"
                End If
                result = -2
                GoTo M003E
            ElseIf (ReturnCd = 9) Then
                result = 0
                mess = "TimeOut(注文履歴ページ表示)"
                GoTo M003E
            End If

            ' Sets the status and page-size selects to fixed values and fires a synthetic click on
            ' the search button, so the list reloads before rows are counted.
            Await view2.ExecuteScriptAsync("document.querySelector('select#displayStatus').value='1';")
            Await view2.ExecuteScriptAsync("document.querySelector('select#displayNumber').value='-1';")
            Await view2.ExecuteScriptAsync("e=document.querySelector('button#searchButton');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Await EdgeComplete(確認文, 0, 0)
            Await Sleep(m_option_sleep)

            ' With no orange cancel buttons there is nothing to collect.
            Dim r As Integer = CInt(Await view2.ExecuteScriptAsync("document.getElementsByClassName('m-btn-01 -convex -sm -orn').length;"))
            ' Slots are filled from index 1, leaving index 0 empty, to match the 1-based cancel
            ' loop below.
            Dim cancelUrls() As String
            ReDim cancelUrls(1024)

            If (r = 0) Then

                mess = ""
                GoTo M003E

            End If

            Dim urlCount% = 0
            Dim n As Integer = CInt(Await view2.ExecuteScriptAsync("document.querySelectorAll('tr.is-selectable').length;"))

            ' Only rows whose HTML contains 取消 are considered. For such a row the orange button's
            ' href is read, or an empty string when the row has none.
            For i As Integer = 0 To (n - 1)
                html = Await view2.ExecuteScriptAsync("document.querySelectorAll('tr.is-selectable')[" & CStr(i) & "].outerHTML;")
                html = ConvHTML(html)
                If InStr(html, "取消", vbTextCompare) > 0 Then
                    u = Await view2.ExecuteScriptAsync("(function(){var a=document.querySelectorAll('tr.is-selectable')[" & CStr(i) & "].querySelector('a.m-btn-01.-convex.-sm.-orn');return a?a.href:'';})();")
                    ' ExecuteScriptAsync returns a JSON-encoded result, so the surrounding double
                    ' quotes are stripped before the URL is used.
                    u = Replace(u, """", "")
                    If u <> "" AndAlso (aMode = 0 Or aMode = 1 And InStr(html, ">現物<", vbTextCompare) > 0 Or aMode = 2 And InStr(html, ">制度<", vbTextCompare) Or aMode = 2 And InStr(html, ">制度(6ヶ月)<", vbTextCompare) > 0) Then
                        urlCount = urlCount + 1
                        cancelUrls(urlCount) = u
                    End If
                End If
            Next

            DebugPrint($"ClassGmoE::OrderAllCancel   R:D006", "Log.txt")

            ' In test mode the URLs are collected but nothing is cancelled, and the jump to M005E
            ' also skips setting FinishSW.
            If (m_option_Testmode = True) Then
                Excelを手前に設定()
                DebugMsgBox($"テスト中のため取り消し処理しません", MsgBoxStyle.OkOnly, "")
                GoTo M005E
            End If

            ' Each cancel page is opened, the PIN is written in as an escaped JavaScript string,
            ' and the order button is clicked, with a wait for the page after each step.
            For u2 As Integer = 1 To urlCount
                view2.CoreWebView2.Navigate(cancelUrls(u2))
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
                Await view2.ExecuteScriptAsync("document.querySelector('input#pinCode').value='" & EscapeJavaScriptString(m_pin) & "';")
                Await view2.ExecuteScriptAsync("e=document.querySelector('button#orderButton');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
            Next

        Catch ex As Exception
            DebugPrint($"ClassGmoE::OrderAllCancelT R:008", "Log.txt")
            ' Any exception sets ReturnCd 8 and falls through to M003E, so FinishSW is still set.
            ReturnCd = 8
            mess = HandleOrderException("OrderAllCancelT", "注文取消処理", ex, True, True)
        End Try


M003E:

        DebugPrint($"ClassGmoE::OrderAllCancelT R:009", "Log.txt")

        ' Reached by normal completion, the early exits and exceptions, but not by test mode.
        FinishSW = 1

M005E:

    End Function


End Class
