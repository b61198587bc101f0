' Automates signing in to a securities website inside the view2 WebView2 control, and reports the
' outcome through the inherited fields ReturnCd and mess. LoginT first checks whether a session
' already shows the site's navigation marker. If not, it opens the login page and either fills in
' the user ID and password or presses the passkey button. It then polls the page body, handing any
' extra-authentication screens to the user and watching for known error texts, until the
' navigation marker appears or the timeout runs out. Option Compare Text makes every = and <>
' string comparison here case-insensitive, including the PASSKEY and user-ID checks.
Option Compare Text

Imports System.Text
Imports Newtonsoft.Json

Partial Public Class ClassRakutenE
    Inherits ClassBase
    Implements IClassRakutenE

    Public Async Function LoginT() As Task
        ' When AssignForm returns False, InitializeAsync is skipped, but control still falls
        ' through into the login flow at LABEL_EXIT.
        If AssignForm("楽天", m_userid, m_pass, m_meigi, Me) = False Then GoTo LABEL_EXIT
        Await InitializeAsync()
' The catch blocks of the manual-wait loops jump back here, so a script failure during a wait
' restarts the whole flow with the success defaults reset.
LABEL_EXIT:
        DebugPrint("ClassRakutenE::LoginT R:000", "Log.txt")
        ' Success values are set first, and each failure branch below overwrites them before
        ' jumping to LABEL_NEXT_WEBVIEW2.
        mess = "成功"
        ReturnCd = 1
        ' An existing session is reused only when the form is visible, the current URL is on the
        ' site, and the body holds the navigation marker. Note that And evaluates both operands.
        If Form.Visible Then
            Dim bodyHtml As Object = Await view2.CoreWebView2.ExecuteScriptAsync($"var e=document.querySelector('body');e.outerHTML;")
            If InStr(view2.CoreWebView2.Source, "rakuten-sec.co.jp", CompareMethod.Text) <> 0 And
                CompareHTML(bodyHtml, "pcm-gl-nav-01") Then
                ReturnCd = 1
                GoTo LABEL_NEXT_WEBVIEW2
            End If
        End If
        DebugPrint("ClassRakutenE::LoginT R:001", "Log.txt")
        Dim url As Object = "https://www.rakuten-sec.co.jp/ITS/V_ACT_Login.html"
        Try
            DebugPrint("ClassRakutenE::LoginT R:002", "Log.txt")
            Await view2.EnsureCoreWebView2Async(Nothing, Nothing)
            view2.CoreWebView2.Navigate(url)
            ' ReturnCd is 1 at this point, so a later value of 8 or 9 can only come from something
            ' during this navigation wait.
            Await EdgeComplete("", m_option_timeout, 0)

            Dim passkeyFound As Boolean = False
            ' The passkey button is polled up to 100 times at 200 ms, so it waits about 20 seconds
            ' at most. A missing button is only logged.
            For i As Integer = 1 To 100
                Dim btnExists As Object = Await view2.CoreWebView2.ExecuteScriptAsync("(() => document.querySelector('#login-passkey') !== null)()")
                If btnExists.Trim.ToLower = "true" Then
                    passkeyFound = True
                    Exit For
                End If
                Await Task.Delay(200)
            Next
            If passkeyFound = False Then
                ' パスキーボタンが取得できなかった場合も処理続行
                DebugPrint("ClassRakutenE::LoginT R:002-パスキーでログインボタンが見つかりませんでした", "Log.txt")
            End If
            html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync($"document.querySelector('body').outerHTML;"))
            ' A value of 8 is treated as a failure to show the login page, and the maintenance
            ' text picks the message. A value of 9 is treated as a timeout.
            If ReturnCd = 8 Then
                If InStr(html, "現在、システムメンテナンスのため、総合口座へのログインを停止しています", CompareMethod.Text) > 0 Then
                    DebugMsgBox("メンテナンス時間のため中断します。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    mess = "失敗(システムメンテナンス中)"
                Else
                    mess = "システムエラー(Login画面表示)"
                End If
                GoTo LABEL_NEXT_WEBVIEW2
            ElseIf ReturnCd = 9 Then
                DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", MsgBoxStyle.OkOnly, "")
                mess = "失敗(Loginタイムアウト)"
                ReturnCd = -1
                GoTo LABEL_NEXT_WEBVIEW2
            End If
            DebugPrint("ClassRakutenE::LoginT R:003", "Log.txt")
            Dim loginStartTime As New Stopwatch
            loginStartTime.Restart()
' Re-reads the body with no delay between reads until the login field appears or the elapsed time
' exceeds m_option_timeout. For example, with 30000 it gives up after about 30 seconds.
LABEL_CHECK_LOAD:
            html = Await view2.CoreWebView2.ExecuteScriptAsync($"var e=document.querySelector('body');e.outerHTML;")
            If InStr(html, "loginid", CompareMethod.Text) <> 0 Then
                DebugPrint("ClassRakutenE::LoginT R:003-1", "Log.txt")
            Else
                If m_option_timeout >= loginStartTime.ElapsedMilliseconds Then GoTo LABEL_CHECK_LOAD
                DebugPrint("ClassRakutenE::LoginT R:003-2", "Log.txt")
                DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", MsgBoxStyle.OkOnly, "")
                mess = "失敗(Loginタイムアウト)"
                ReturnCd = -1
                GoTo LABEL_NEXT_WEBVIEW2
            End If
            ' If CompareHTML rejects the page, the whole login block is skipped and the method
            ' ends with the success values set earlier.
            If CompareHTML(html, "loginid") Then
                ' パスキー再ログイン分岐
                If (m_userid = "PASSKEY" And m_pass = "PASSKEY") Or (m_userid = "" And m_pass = "") Then
                    ' パスキーでログインボタンをクリック
                    Await view2.CoreWebView2.ExecuteScriptAsync($"document.querySelector('#login-passkey').click();")
                    Await EdgeComplete("", 0, 0)
                    Await Sleep(m_option_sleep)
                Else
                    ' SerializeObject turns each credential into a quoted, escaped JavaScript
                    ' string literal, so quotes or backslashes in it cannot break the injected
                    ' script.
                    Await view2.ExecuteScriptAsync("document.getElementsByName('loginid')[0].value=" & JsonConvert.SerializeObject(m_userid) & ";")
                    Await view2.ExecuteScriptAsync("document.getElementsByName('passwd')[0].value=" & JsonConvert.SerializeObject(m_pass) & ";")
                    ' メンテナンスSTS取得
                    Dim ret As String = Await (view2.ExecuteScriptAsync($"document.getElementsByName('loginid')[0].value;"))
                    If Trim(Replace(ret, """", "", , , CompareMethod.Text)) <> m_userid Then
                        DebugPrint("ClassRakutenE::LoginT R:003-mente", "Log.txt")
                        DebugMsgBox("メンテナンス中の可能性があります。中断します(楽天)。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                        mess = "失敗(メンテナンスの可能性)"
                        ReturnCd = -1
                        GoTo LABEL_NEXT_WEBVIEW2
                    End If
                    ' Dispatches a synthetic click that does not bubble but can be cancelled, on
                    ' the element named submit%template.
                    Await view2.ExecuteScriptAsync($"var e=document.getElementsByName('submit%template')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await EdgeComplete("", 0, 0)
                End If
LABEL_CHECK_TIMEOUT:
                If loginStartTime.ElapsedMilliseconds > m_option_timeout Then
                    DebugPrint("ClassRakutenE::LoginT R:003-2-1", "Log.txt")
                    DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", MsgBoxStyle.OkOnly, "")
                    mess = "失敗(Loginタイムアウト)"
                    ReturnCd = -1
                    GoTo LABEL_NEXT_WEBVIEW2
                End If
                html = Await view2.CoreWebView2.ExecuteScriptAsync($"var e=document.querySelector('body');e.outerHTML;")
                ' All three texts must be present to detect the authentication-method screen. The
                ' loop then polls every m_option_sleep with no limit until the user leaves that
                ' screen.
                If InStr(html, "認証方法の選択", CompareMethod.Text) <> 0 And InStr(html, "ワンタイムキー不要", CompareMethod.Text) <> 0 And InStr(html, "間違い電話", CompareMethod.Text) <> 0 Then
                    DebugPrint("ClassRakutenE::LoginT R:003-3", "Log.txt")
                    DebugMsgBox("恐れ入りますがこのダイアログを閉じてから、追加認証を手作業でお願い致します。", MsgBoxStyle.OkOnly, "")
                    Do
                        Try
                            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                            If InStr(html, "認証方法の選択", CompareMethod.Text) <> 0 And InStr(html, "ワンタイムキー不要", CompareMethod.Text) <> 0 And InStr(html, "間違い電話", CompareMethod.Text) <> 0 Then
                                Await Sleep(m_option_sleep)
                            Else
                                Await Sleep(m_option_sleep)
                                ' FinishEdgeEnvResult is set to 1 whenever a manual-authentication
                                ' screen has been passed.
                                FinishEdgeEnvResult = 1
                                Exit Do
                            End If
                        Catch exWait As Exception
                            GoTo LABEL_EXIT
                        End Try
                    Loop
                End If
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                ' Same hand-off as above for a second additional-authentication screen, detected
                ' by a single text.
                If InStr(html, "本人確認のための追加認証を実施してください", CompareMethod.Text) > 0 Then
                    DebugPrint("ClassRakutenE::LoginT R:003-4", "Log.txt")
                    DebugMsgBox("恐れ入りますがこのダイアログを閉じてから、追加認証を手作業でお願い致します。", MsgBoxStyle.OkOnly, "")
                    Do
                        Try
                            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                            If InStr(html, "本人確認のための追加認証を実施してください", CompareMethod.Text) > 0 Then
                                Await Sleep(m_option_sleep)
                            Else
                                Await Sleep(m_option_sleep)
                                FinishEdgeEnvResult = 1
                                Exit Do
                            End If
                        Catch exWait As Exception
                            GoTo LABEL_EXIT
                        End Try
                    Loop
                End If
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                ' A third manual-authentication screen, handled the same way.
                If InStr(html, "ログイン(追加認証)", CompareMethod.Text) > 0 Then
                    DebugPrint("ClassRakutenE::LoginT R:003-5", "Log.txt")
                    DebugMsgBox("恐れ入りますがこのダイアログを閉じてから、追加認証を手作業でお願い致します。", MsgBoxStyle.OkOnly, "")
                    Do
                        Try
                            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                            If InStr(html, "ログイン(追加認証)", CompareMethod.Text) > 0 Then
                                Await Sleep(m_option_sleep)
                            Else
                                Await Sleep(m_option_sleep)
                                FinishEdgeEnvResult = 1
                                Exit Do
                            End If
                        Catch exWait As Exception
                            GoTo LABEL_EXIT
                        End Try
                    Loop
                End If
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                ' Passkey wait with no time limit. If the ID and password form reappears, the
                ' alert button is pressed and the login fails. If the home header appears, the
                ' loop ends.
                If InStr(html, "パスキーでログインへ", CompareMethod.Text) > 0 Then
                    Do
                        Try
                            Dim hasLoginForm As Object = Await view2.CoreWebView2.ExecuteScriptAsync(
                                 "(() => { const id=document.querySelector('#form-login-id'); const pass=document.querySelector('#form-login-pass'); return (id!==null && pass!==null); })()")
                            ' The script result is a JSON string compared against True, which
                            ' relies on late-bound conversion.
                            If hasLoginForm = True Then
                                Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('.fido-alert-excute-btn').click();")
                                Await EdgeComplete("", 0, 0)
                                Await Sleep(m_option_sleep)
                                ReturnCd = -1 : mess = "失敗(ログインでパスキーNG)" : GoTo LABEL_NEXT_WEBVIEW2
                            End If
                            Dim hasHomeHeader As Object = Await view2.CoreWebView2.ExecuteScriptAsync(
                                 "(() => !!document.querySelector('div.pcmm-m1-home-header__main'))()")
                            If hasHomeHeader = True Then
                                DebugPrint("ClassRakutenE::LoginT R:003-passkey-01", "Log.txt")
                                Await Sleep(m_option_sleep)
                                Exit Do
                            End If
                            Await Sleep(m_option_sleep)
                        Catch exWait As Exception
                            GoTo LABEL_EXIT
                        End Try
                    Loop
                End If
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                ' A wrong user name or password, and unread pre-delivery documents, are both
                ' terminal failures rather than retries.
                If InStr(html, "ユーザーネーム又はパスワードが正しくありません", CompareMethod.Text) > 0 Then
                    ReturnCd = -1 : mess = "失敗(Login認証エラー)" : GoTo LABEL_NEXT_WEBVIEW2
                End If
                If InStr(html, "書面が未読の取引で", CompareMethod.Text) > 0 Then
                    ReturnCd = -1 : mess = "失敗(未読の事前交付書面あり)" : GoTo LABEL_NEXT_WEBVIEW2
                End If

                html = Await view2.CoreWebView2.ExecuteScriptAsync($"var e=document.querySelector('body');e.outerHTML;")
                ' Without the navigation marker, the flow loops back to the timeout check and all
                ' the screen checks above.
                If InStr(html, "pcm-gl-nav-01", CompareMethod.Text) <> 0 Then
                    DebugPrint("ClassRakutenE::LoginT R:003-1-1", "Log.txt")
                Else
                    GoTo LABEL_CHECK_TIMEOUT
                End If
                DebugPrint("ClassRakutenE::LoginT R:004", "Log.txt")
                html = Await view2.CoreWebView2.ExecuteScriptAsync($"var e=document.querySelector('body');e.outerHTML;")
                ' A fresh read must still show the marker. Otherwise the result is a system error,
                ' not another retry.
                If InStr(html, "pcm-gl-nav-01", CompareMethod.Text) = 0 Then
                    DebugPrint("ClassRakutenE::LoginT R:004-1", "Log.txt")
                    mess = "システムエラー(ログイン)" : ReturnCd = -1 : GoTo LABEL_NEXT_WEBVIEW2
                End If
                DebugPrint("ClassRakutenE::LoginT R:004-2", "Log.txt")
                ReturnCd = 1
                ' Page script that turns off the site's automatic logout. It sets the page's
                ' status cookie to "0", clears the toggle, renames the toggle anchor's id, resets
                ' reloadtime to time zero, and restarts refreshTimerLoop. It depends on jQuery,
                ' $.cookie and these page globals existing.
                Dim builder As New StringBuilder
                builder.AppendLine("autoLogoutUsed = true;")
                builder.AppendLine("$.cookie(autoLogoutStsCookieKey, ""0"");")
                builder.AppendLine("autoLogout = false;")
                builder.AppendLine("$('#changeAutoLogout').prop(""checked"",false);")
                builder.AppendLine("$(""a[id^='changeAutoLogout']"").attr(""id"", ""member-top-btn-automatic-logout"");")
                builder.AppendLine("reloadtime = +new Date(0);")
                builder.AppendLine("refreshTimerLoop();")
                Await view2.ExecuteScriptAsync(builder.ToString())
                ' order_confirm runs only after a confirmed login.
                Await order_confirm()
            End If
        Catch ex As Exception
            DebugPrint("ClassRakutenE::LoginT R:004-E", "Log.txt")
            ' Any exception inside the login flow ends with ReturnCd 8 and the exception text in
            ' mess.
            ReturnCd = 8
            mess = "システムエラー(" & ex.Message & ")"
        End Try

LABEL_NEXT_WEBVIEW2:
        DebugPrint("ClassRakutenE::LoginT R:005", "Log.txt")
        ' Every path that reaches this label, whether success or failure, sets FinishSWL to 1.
        FinishSWL = 1
    End Function

End Class
