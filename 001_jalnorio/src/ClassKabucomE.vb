' Signs in to and out of a brokerage member site by driving a WebView2 browser form, reading page
' state through scripts that return the body HTML and searching it for marker text,
' case-insensitively as Option Compare Text sets. LoginT reuses a visible form whose page already
' shows a logout link. Otherwise it loads the login page, fills in and submits the credentials,
' and polls until it sees a logged-in marker, an error notice or the timeout. logoutT acts only
' when the current page is on the site and shows a logout link. Both report through the shared
' mess, ReturnCd and FinishSWL fields.
Option Compare Text
Imports System.Net.Mail
Imports System.Threading
Imports System.Web

Imports Microsoft

Partial Public Class ClassKabucomE
    Inherits ClassBase
    Implements IClassKabucomE

    ''' <summary>
    ''' Leaves ReturnCd at 1 when logged in, at -1 on a refused login, a maintenance notice or an
    ''' unknown page, and at 8 or 9 on a failed page load or an exception, with mess holding a
    ''' matching message.
    ''' </summary>
    Public Async Function LoginT() As Task
        DebugPrint("ClassKabucomE::LoginT R:000", "Log.txt")

        mess = "成功"
        ReturnCd = 1

        Dim wkurl1 As String = "https://s10.kabu.co.jp/_mem_bin/iphone/login.asp?/iphone"

        ' A hidden form is treated as having no live browser, so a new one is created and
        ' initialised. If no environment can be made, the function sets AbortEdge and returns
        ' before the end label, so FinishSWL is not set on that path.
        If FormE.Visible = False Then
            FormE = New FormEdge
            FormE.Show()
            Dim env As Object = FormE.CreateEnv()
            If env Is Nothing Then AbortEdge = 1 : Exit Function
            Await FormE.view2.EnsureCoreWebView2Async(env)
            FinishEdgeEnvResult = 1
        Else
            Dim wkstr As Object = Await FormE.view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            ' A visible form that is already on the site and whose body contains "logout" counts
            ' as an existing session, so the login steps are skipped and ReturnCd stays 1.
            If InStr(FormE.view2.CoreWebView2.Source, ".kabu.co.jp/", CompareMethod.Text) <> 0 And CompareHTML(wkstr, "logout") = True Then
                ReturnCd = 1
                GoTo 処理完了
            End If
        End If

        DebugPrint("ClassKabucomE::LoginT R:001", "Log.txt")

        Try
            DebugPrint("ClassKabucomE::LoginT R:002", "Log.txt")
            Await FormE.view2.EnsureCoreWebView2Async(Nothing)

            FormE.view2.CoreWebView2.Navigate(wkurl1)
            Await FormE.EdgeComplete(確認文, 0, 0)

            ' ReturnCd was 1 before the wait, so a value of 8 or 9 here comes from the page wait
            ' and ends the login.
            If ReturnCd = 8 Then                                      '2022.05.02
                mess = "システムエラー(Login画面表示)"
                DebugMsgBox("タイムアウトでログインに失敗しました。再度お試し下さい。", MsgBoxStyle.OkOnly, "")
                GoTo 処理完了
            ElseIf ReturnCd = 9 Then
                mess = "Timeout(Login画面表示)"
                DebugMsgBox("タイムアウトでログインに失敗しました。再度お試し下さい。", MsgBoxStyle.OkOnly, "")
                GoTo 処理完了
            End If
            DebugPrint("ClassKabucomE::LoginT R:003", "Log.txt")
            ' One stopwatch serves both polling loops, so m_option_timeout in milliseconds limits
            ' their combined time. For example, with a timeout of 30000 and 20000 spent waiting
            ' for the form, the post-submit loop gets about 10000.
            Dim st1 = New Stopwatch
            st1.Restart()
            Do
                ' ExecuteScriptAsync returns the HTML as a JSON-encoded string, so only substring
                ' checks are made on it.
                html = Await FormE.view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                If InStr(html, "現在メンテナンス中", CompareMethod.Text) <> 0 Then
                    DebugPrint("ClassKabucomE::LoginT R:003-mente", "Log.txt")
                    DebugMsgBox("メンテナンス時間のため中断します(auカブコム)。", MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.Critical, "")
                    mess = "失敗(システムメンテナンス中)" : ReturnCd = -1 : Exit Do
                ElseIf InStr(html, "SsLogonUser", CompareMethod.Text) <> 0 Then
                    DebugPrint("ClassKabucomE::LoginT R:003-1", "Log.txt")
                    Exit Do
                End If
                If m_option_timeout < st1.ElapsedMilliseconds Then DebugPrint("ClassKabucomE::LoginT R:003-2", "Log.txt") : Exit Do
            Loop
            If CompareHTML(html, "SsLogonUser") = True Then
                ' JavaScriptStringEncode escapes quotes and backslashes, which keeps the user id
                ' and password inside the single-quoted script literal.
                Await FormE.view2.ExecuteScriptAsync("document.getElementsByName('SsLogonUser')[0].value='" & HttpUtility.JavaScriptStringEncode(m_userid) & "';")
                Await FormE.view2.ExecuteScriptAsync("document.getElementsByName('SsLogonPassword')[0].value='" & HttpUtility.JavaScriptStringEncode(m_pass) & "';")

                Await FormE.view2.ExecuteScriptAsync("var e=document.getElementsByName('submit1')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await FormE.EdgeComplete(確認文, 0, 0)

                Do
                    html = Await FormE.view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                    If InStr(html, "logout", CompareMethod.Text) <> 0 Then DebugPrint("ClassKabucomE::LoginT R:003-3", "Log.txt") : Exit Do
                    If m_option_timeout < st1.ElapsedMilliseconds Then DebugPrint("ClassKabucomE::LoginT R:003-4", "Log.txt") : Exit Do
                    ' Known error notices end the login at once with ReturnCd -1 instead of
                    ' waiting for the timeout.
                    If InStr(html, "ご入力内容をご確認の上、再度ログインください", CompareMethod.Text) > 0 Then
                        mess = "失敗(Login認証エラー)" : DebugMsgBox("ユーザーネーム又はパスワードが正しくありません。ご確認の上、再度お試し下さい。", MsgBoxStyle.OkOnly, "") : ReturnCd = -1 : GoTo 処理完了
                    ElseIf InStr(html, "契約締結前交付書面等の同意が必要です", CompareMethod.Text) > 0 Then
                        mess = "失敗(未読の重要なお知らせあり)" : DebugMsgBox("契約締結前交付書面等の同意が必要です。ご確認の上、再度お試し下さい。", MsgBoxStyle.OkOnly, "") : ReturnCd = -1 : GoTo 処理完了
                    End If
                Loop
                ' Reached after the timeout without a logged-in marker.
                If InStr(html, "logout", CompareMethod.Text) = 0 Then
                    mess = "システムエラー(ログイン)" : DebugMsgBox("何らかの原因でログインに失敗しました。ご確認の上、再度お試し下さい。", MsgBoxStyle.OkOnly, "") : ReturnCd = -1 : GoTo 処理完了
                End If
                ReturnCd = 1
            Else 'logoutボタンが表示されている
                ' Reached when no login field appeared, after either a maintenance notice or the
                ' timeout; a page without "logout" is then reported as a failure.
                If InStr(html, "logout", CompareMethod.Text) = 0 Then
                    mess = "失敗(メンテナンス中の可能性あり)" : ReturnCd = -1
                End If
            End If
        Catch ex As Exception
            DebugPrint("ClassKabucomE::LoginT R:0040", "Log.txt")
            ' Any exception during navigation or scripting is reported as code 8, with the
            ' exception text in mess.
            ReturnCd = 8 : mess = "システムエラー(" & ex.Message & ")"
        End Try

処理完了:
        DebugPrint("ClassKabucomE::LoginT R:005", "Log.txt")
        ' Marks that the call has finished, whether the login succeeded or failed.
        FinishSWL = 1
    End Function

Public Async Function logoutT() As Task
    DebugPrint("ClassKabucomE::LogoutT R:000", "Log.txt")
    Try
        Dim wstr As String, wstr2 As String
        wstr = Await FormE.view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;")
        ' Double quotes are removed from the converted HTML before the ">LOGOUT<" marker is
        ' searched for.
        wstr = Replace(ConvHTML(wstr), Chr(34), "", 1, , CompareMethod.Text)
        wstr2 = FormE.view2.CoreWebView2.Source                                             '2018.01.08
        ' Does nothing unless the browser is on the site and the page shows the logout link.
        If InStr(wstr2, ".kabu.co.jp/", CompareMethod.Text) = 0 Or InStr(wstr, ">LOGOUT<", CompareMethod.Text) = 0 Then GoTo 処理完了
        ' Builds the logout address from the value cutoff returns for the current address,
        ' followed by the site's logout path.
        wstr2 = cutoff(wstr2, "", ".kabu.co.jp/", 1, 0, 0) & ".kabu.co.jp/Members/LogOut.asp"
        FormE.view2.CoreWebView2.Navigate(wstr2)
        Await FormE.EdgeComplete("", 0, 0)
        ' Once the logout page has loaded, the browser is stopped and the form closed. Exceptions
        ' are swallowed, so FinishSWL is still set afterwards.
        FormE.view2.Stop()
        FormE.Close()

    Catch ex As Exception
    End Try
処理完了:
    FinishSWL = 1
End Function

End Class
