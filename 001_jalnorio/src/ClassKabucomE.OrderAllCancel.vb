' Cancels all open stock orders on the broker's mobile site by driving the WebView2 browser on
' FormE. OrderAllCancelT first checks whether a logged-in page is showing and calls LoginT if not.
' It then opens the cash order list, the margin order list, or both, and cancels one order per
' pass until none is left to cancel. Outcomes are reported through the shared fields result, mess
' and ReturnCd, and FinishSW is set to 1 at the end.
Imports Microsoft.Web.WebView2.WinForms
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Web

Partial Public Class ClassKabucomE
    Inherits ClassBase
    Implements IClassKabucomE

#Region "ログイン"
    ''' <summary>
    ''' Because this is an Async Sub, callers cannot await it and will not see when the base
    ''' navigation finishes.
    ''' </summary>
    Public Async Sub JumpOrderComplatePage() Implements IClassKabucomE.JumpOrderComplatePage
        Await JumpOrderComplatePageBase()

    End Sub

    Public Async Function OrderAllCancelT(aMode As Integer) As Task Implements IClassKabucomE.OrderAllCancelT
        Dim i As Integer
        Dim p As Integer
        Dim url As String
        DebugPrint("ClassKabucomE::OrderAllCancelT R:000", "Log.txt")

        url = ""

        Try

            ' p starts at 0, so a hidden form or a page that fails either check leads to LoginT.
            If FormE.Visible = True Then
                html = Await FormE.view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                url = FormE.view2.CoreWebView2.Source
                If InStr(html, "お客様ログイン画面", vbTextCompare) = 0 And InStr(url, ".kabu.co.jp/", vbTextCompare) > 0 Then
                    p = 1
                End If
            End If

            If p = 1 Then
                DebugPrint("ClassKabucomE::OrderEntryT R:004", "Log.txt")

                Await FormE.DispatchByText("a", "ホーム", 1)
                Await FormE.EdgeComplete("footer", 0, 0)
                Await Sleep(m_option_sleep)
                html = Await FormE.view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                html = ConvHTML(html)
                ' The page counts as logged in only if Home leads to a page containing 株価ボード.
                If InStr(html, "株価ボード", vbTextCompare) = 0 Then
                    p = 0
                End If
            End If

            If p = 0 Then
                Await LoginT()
                ' ReturnCd 8, 9 or -1 from LoginT all end the run with result -2 before any order
                ' is touched.
                If ReturnCd = 8 Then
                    result = -2
                    Exit Try
                End If

                If ReturnCd = 9 Or ReturnCd = -1 Then
                    result = -2
                    Exit Try
                End If

                Await Sleep(m_option_sleep)
            End If

            'i = 0 現物 (aMode 0,1)
            'i = 1 信用 (aMode 0,2)
            For i = 0 To 1
                ' And binds tighter than OrElse, so aMode 1 skips margin (i=1) and aMode 2 skips
                ' cash (i=0), while aMode 0 runs both.
                If i = 0 And aMode = 2 OrElse i = 1 And aMode = 1 Then Continue For
                Do While True

                    DebugPrint("ClassKabucomE::OrderAllCancelT R:003", "Log.txt")

                    url = FormE.view2.CoreWebView2.Source
                    ' The path is appended after "kabu.co.jp", so url must end up holding only the
                    ' part before that host name.
                    url = cutoff(url, "", "kabu.co.jp", 1, 0, 0)
                    If i = 0 Then
                        FormE.view2.CoreWebView2.Navigate(url & "kabu.co.jp/ap/iPhone/Stocks/Stock/OrderStatus/OrderSelectList")
                    ElseIf i = 1 Then
                        FormE.view2.CoreWebView2.Navigate(url & "kabu.co.jp/ap/iPhone/Stocks/Margin/OrderStatus/OrderSelectList")
                    End If
                    Await FormE.EdgeComplete("訂正・取消", 0, 0)
                    Await Sleep(m_option_sleep)

                    If ReturnCd = 8 Then
                        result = -2
                        DebugMsgBox("注文訂正・取消画面に移動できません。メンテナンス時間の可能性があります。処理を中断します。", vbCritical Or vbMsgBoxSetForeground, "")
                        Exit Try
                    End If

                    If ReturnCd = 9 Then
                        result = 0
                        mess = "TimeOut(注文訂正・取消画面表示)"

                        Exit Try
                    End If

                    ' Each pass cancels the first 取消 link, then the Do loop reloads the list; stat
                    ' 0 after the click ends this section.
                    Await FormE.DispatchByText("a", "取消", 1)
                    If stat = 0 Then
                        Await FormE.DispatchByText("a", "ホーム", 1)
                        Await FormE.EdgeComplete("footer", 0, 0)
                        Await Sleep(m_option_sleep)
                        Exit Do
                    End If


                    Await FormE.EdgeComplete("InputModel_PasswordForm_Password", 0, 0)
                    Await Sleep(m_option_sleep)

                    ' JavaScriptStringEncode escapes quotes and backslashes so the password cannot
                    ' break out of the single-quoted script literal.
                    Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_PasswordForm_Password').value='" & HttpUtility.JavaScriptStringEncode(m_pass) & "';")
                    ' Fires a synthetic non-bubbling click on the update input instead of calling
                    ' a form submit.
                    Await FormE.view2.ExecuteScriptAsync("e=document.querySelector('input[name=""update""]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    ' Waits for 受付番号, which appears on the confirmation page, before checking
                    ' ReturnCd.
                    Await FormE.EdgeComplete("受付番号", 0, 0)
                    Await Sleep(m_option_sleep)

                    If ReturnCd = 8 Then
                        result = -2
                        DebugMsgBox("失敗(取消処理)", vbCritical Or vbMsgBoxSetForeground, "")
                        Exit Try
                    End If
                    If ReturnCd = 9 Then
                        result = 0
                        mess = "TimeOut(取消処理)"
                        Exit Try
                    End If

                    Await FormE.DispatchByText("a", "ホーム", 1)
                    Await FormE.EdgeComplete("footer", 0, 0)
                    Await Sleep(m_option_sleep)

                Loop
            Next

        Catch ex As Exception
            DebugPrint("ClassKabucomE::OrderAllCancelT R:008", "Log.txt")

            ' The catch sets ReturnCd to 8 but leaves result unchanged.
            ReturnCd = 8
            mess = "システムエラー(" & ex.Message & ")"
        End Try
        DebugPrint("ClassKabucomE::OrderAllCancelT R:009", "Log.txt")

        ' FinishSW is set on every path, including every Exit Try and the exception path.
        FinishSW = 1
    End Function

#End Region


End Class
