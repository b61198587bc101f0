' Drives an embedded WebView2 browser through a brokerage login page. It navigates to the login
' URL, repeatedly reads the page body's HTML and branches on which known marker strings appear. It
' either types in and submits the user ID and password, or clicks the passkey button when both are
' the PASSKEY keyword or both are empty. At the phone-number and device-registration checkpoints
' it hands control to the user and polls until the page moves on. Results go into shared fields:
' ReturnCd (1 for success, -1 for failure, 8 for a system error), mess for the failure text, and
' FinishSWL, which is set at the end. Option Compare Text makes the = comparisons and the default
' InStr searches case-insensitive.
Option Compare Text

Imports Microsoft.Web.WebView2.Core

Partial Public Class ClassSBIUS
    Inherits ClassBase
    Implements IClassSBIUS


    Public Async Function LoginT() As Task

        DebugPrint("ClassSbiUS::LoginT R:000", "Log.txt")

        ' InitializeAsync runs only when AssignForm returns True; otherwise the method carries on
        ' with whatever form and view2 already exist.
        If AssignForm("SBI", m_userid, m_pass, m_meigi, Me) Then
            Await InitializeAsync()
        End If

' Every branch below that closes the page jumps back here. ReturnCd is reset to 1 and an existing
' session is checked for again; if none is found, the code falls through to navigate to the login
' page again, repeating the whole attempt.
EXITSUB:
        ReturnCd = 1
        If Form.Visible Then
            ' ExecuteScriptAsync returns the script result JSON-encoded, so outerHTML arrives as a
            ' quoted, escaped string, and every marker check in this method is a plain substring
            ' search on that encoded text.
            Dim bodyHtml As Object = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            ' A session counts as already open only when the browser is on the broker's domain and
            ' the body contains the logout control class.
            If InStr(view2.CoreWebView2.Source, "sbisec.co.jp", CompareMethod.Text) <> 0 And CompareHTML(bodyHtml, "slc-i-logout") Then
                DebugPrint("ClassSbiUS::LoginT ログイン済", "Log.txt")
                ReturnCd = 1
                GoTo EXITROUTINE
            End If
        End If


        DebugPrint("ClassSbiUS::LoginT R:001", "Log.txt")

        Dim url As Object

        url = "https://login.sbisec.co.jp/login/entry"

        'PRE-LOGIN COMMON START↓
        Try

            DebugPrint("ClassSbiUS::LoginT R:002", "Log.txt")

            ' EnsureCoreWebView2Async guarantees that CoreWebView2 exists before Navigate and the
            ' script calls use it.
            Await view2.EnsureCoreWebView2Async()

            view2.CoreWebView2.Navigate(url)
            ' After EdgeComplete, ReturnCd is read as its status: 8 is treated as a system error
            ' and 9 as a timeout, as the branches below show.
            Await EdgeComplete(確認文, 0, 0)

            'PRE-LOGIN COMMON END↑

            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            ' InStr returns a position, and any nonzero position counts as True. On the "service
            ' could not be accepted" page, loading stops, the browser cache is cleared through the
            ' DevTools protocol so the retry fetches fresh pages, and the form is closed before
            ' restarting at EXITSUB.
            If InStr(html, "お客さまのご選択されたサービスは受付できませんでした", CompareMethod.Text) Then
                DebugPrint("ClassSbiUS::LoginT R:XXX-0", "Log.txt")
                view2.Stop()
                Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")
                Close()
                GoTo EXITSUB
            ElseIf ReturnCd = 8 Then
                mess = "システムエラー(Login画面表示)"
                GoTo EXITROUTINE
            ElseIf ReturnCd = 9 Then
                DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", vbOKOnly, "")
                mess = "失敗(Loginタイムアウト)"
                ReturnCd = -1
                GoTo EXITROUTINE
            End If

            '通常ログイン
            Await Sleep(m_option_sleep)

            DebugPrint("ClassSbiUS::LoginT R:003", "Log.txt")

            ' The stopwatch is compared with m_option_timeout in milliseconds. For example, with
            ' 30000 the loop gives up once more than 30 seconds have passed since Restart.
            Dim stp As Stopwatch = New Stopwatch

            stp.Restart()

            Dim s As Object
            s = 0

            ' Polls the page back to back until the username field appears. The two
            ' session-conflict messages close the form and restart, and the timeout shows a dialog
            ' and fails with -1.
            Do
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                If InStr(html, "お客さまのご選択されたサービスは受付できませんでした", CompareMethod.Text) Then
                    DebugPrint("ClassSbiUS::LoginT R:XXX-1", "Log.txt")
                    view2.Stop()
                    Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")
                    Close()
                    GoTo EXITSUB
                End If

                s = InStr(html, "username", CompareMethod.Text)
                If s <> 0 Then
                    DebugPrint("ClassSbiUS::LoginT R:003-1", "Log.txt")
                    Exit Do
                ElseIf InStr(html, "同一ブラウザで異なる口座をログインしているため、", CompareMethod.Text) Then
                    DebugPrint("ClassSbiUS::LoginT R:003-3", "Log.txt")
                    view2.Stop()
                    Close()
                    GoTo EXITSUB
                ElseIf InStr(html, "もう一度ログインしてください", CompareMethod.Text) Then
                    DebugPrint("ClassSbiUS::LoginT R:003-4", "Log.txt")
                    view2.Stop()
                    Close()
                    GoTo EXITSUB
                ElseIf m_option_timeout < stp.ElapsedMilliseconds Then
                    DebugPrint("ClassSbiUS::LoginT R:003-2", "Log.txt")
                    DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", vbOKOnly, "")
                    mess = "失敗(Loginタイムアウト)"
                    ReturnCd = -1
                    GoTo EXITROUTINE
                End If
            Loop


            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

            If InStr(html, "お客さまのご選択されたサービスは受付できませんでした", CompareMethod.Text) Then
                DebugPrint("ClassSbiUS::LoginT R:XXX-2", "Log.txt")
                view2.Stop()
                Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")
                Close()
                GoTo EXITSUB
            End If

            ' The login form is recognized only when all three markers are present. Otherwise, a
            ' page without "logout" is treated as maintenance, and a page with it falls through to
            ' SKIPPASSKEY as already logged in.
            If CompareHTML(html, "username") And CompareHTML(html, "password") And CompareHTML(html, "pw-btn") Then
                ' Because of Option Compare Text, "Passkey"/"passkey" also selects this path. An
                ' ID of "" with a password of "x" does not; it uses the password path.
                If (m_userid = "PASSKEY" And m_pass = "PASSKEY") Or (m_userid = "" And m_pass = "") Then
                    ' The ?. operator keeps a missing button from raising a script error. The loop
                    ' below has no timeout; it waits until the logout marker (success) or the
                    ' passkey failure message (close and restart) appears.
                    Await view2.ExecuteScriptAsync("document.getElementById('pk-btn')?.click();")
                    Await EdgeComplete(確認文, 0, 0)

                    Do While True

                        html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                        s = InStr(html, "slc-i-logout", CompareMethod.Text)

                        If s <> 0 Then
                            DebugPrint("ClassSbiUS::LoginT R:PASSKEY-SUCCESS", "Log.txt")
                            Exit Do
                        End If

                        s = InStr(html, "選択したパスキーが利用可能かご確認のうえ", CompareMethod.Text)

                        If s <> 0 Then
                            DebugPrint("ClassSbiUS::LoginT R:PASSKEY-FAILED", "Log.txt")
                            view2.Stop()
                            Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")
                            Close()
                            GoTo EXITSUB
                        End If

                        Await Sleep(m_option_sleep)
                    Loop
                ' Jumping to SKIPPASSKEY bypasses the password-path checks and the assignment at
                ' ReturnCd = 1, leaving ReturnCd as it stood after EdgeComplete.
                GoTo SKIPPASSKEY
                End If

                ' The values are escaped so that a quote or backslash in the ID or password cannot
                ' break the single-quoted JavaScript literal. The fields are found by their name
                ' attribute and the button by its id.
                Await view2.ExecuteScriptAsync("document.getElementsByName('username')[0].value='" & EscapeJavaScriptString(m_userid) & "';")
                Await view2.ExecuteScriptAsync("document.getElementsByName('password')[0].value='" & EscapeJavaScriptString(m_pass) & "';")
                Await view2.ExecuteScriptAsync("document.getElementById('pw-btn').click();")
                Await EdgeComplete(確認文, 0, 0)

                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                ' Phone-number authentication must be done by hand. The loop polls until its text
                ' disappears, then waits for the load and rereads html so the checks that follow
                ' see the new page. An exception restarts from EXITSUB.
                If InStr(html, "当社にて電話番号認証を適用させていただいた場合", CompareMethod.Text) Then
                    ReturnCd = 1
                    DebugPrint("ClassSbiUS::LoginT R:電話番号認証", "Log.txt")
                    DebugMsgBox("恐れ入りますがこのダイアログを閉じてから、ログインの手続きだけ手作業でお願いします。", vbOKOnly, "")
                    Do While True
                        Try

                            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                            If InStr(html, "当社にて電話番号認証を適用させていただいた場合", CompareMethod.Text) Then
                                Await Sleep(m_option_sleep)
                            Else
                                Await EdgeComplete(確認文, 0, 0)
                                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                                Await Sleep(m_option_sleep)
                                Exit Do
                            End If
                        Catch ex As Exception
                            DebugPrint("ClassSbiUS::LoginT R:電話番号認証-例外", "Log.txt")
                            GoTo EXITSUB
                        End Try
                    Loop
                End If

                If InStr(html, "お客さまのご選択されたサービスは受付できませんでした", CompareMethod.Text) Then
                    DebugPrint("ClassSbiUS::LoginT R:XXX-3", "Log.txt")
                    view2.Stop()
                    Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")
                    Close()
                    GoTo EXITSUB

                ElseIf InStr(html, "ログインエラー", CompareMethod.Text) Then
                    DebugPrint("ClassSbiUS::LoginT R:XXX-4", "Log.txt")
                    view2.Stop()
                    Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")
                    Close()
                    GoTo EXITSUB

                ElseIf ReturnCd = 8 Then
                    mess = "失敗(ログイン timeout)"
                    ReturnCd = -1
                    GoTo EXITROUTINE
                ElseIf ReturnCd = 9 Then
                    DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", vbOKOnly, "")
                    mess = "失敗(Loginタイムアウト)"
                    ReturnCd = -1
                    GoTo EXITROUTINE
                End If
                '2次ログイン
                Await Sleep(m_option_sleep)

                ' The second-stage wait reuses s and restarts the stopwatch. Its loop ends only
                ' when the broader text "logout" appears, rather than the "slc-i-logout" class
                ' checked elsewhere.
                s = 0
                stp.Restart()

                Do
                    html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                    If InStr(html, "お客さまのご選択されたサービスは受付できませんでした", CompareMethod.Text) Then
                        DebugPrint("ClassSbiUS::LoginT R:XXX-4", "Log.txt")
                        view2.Stop()
                        Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")
                        Close()
                        GoTo EXITSUB
                    End If

                    s = InStr(html, "logout", CompareMethod.Text)

                    If s <> 0 Then
                        DebugPrint("ClassSbiUS::LoginT R:004-1", "Log.txt")
                        Exit Do
                    ElseIf m_option_timeout < stp.ElapsedMilliseconds Then
                        DebugPrint("ClassSbiUS::LoginT R:004-2", "Log.txt")
                        DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", vbOKOnly, "")
                        mess = "失敗(Loginタイムアウト)"
                        ReturnCd = -1
                        GoTo EXITROUTINE
                    ElseIf InStr(html, "未登録のデバイスです", CompareMethod.Text) Or InStr(html, "認証コードを入力してください", CompareMethod.Text) Then
                        '未登録のデバイス
                        ReturnCd = 1
                        DebugPrint("ClassSbiUS::LoginT R:005-3", "Log.txt")
                        DebugMsgBox("恐れ入りますがこのダイアログを閉じてから、デバイス登録処理を手作業でお願い致します。", vbOKOnly, "")
                        Do While True
                            Try
                                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                                If InStr(html, "お客さまのご選択されたサービスは受付できませんでした", CompareMethod.Text) Then
                                    DebugPrint("ClassSbiUS::LoginT R:XXX-5", "Log.txt")
                                    view2.Stop()
                                    Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")
                                    Close()
                                    GoTo EXITSUB
                                ElseIf InStr(html, "未登録のデバイスです", CompareMethod.Text) > 0 Or InStr(html, "認証コードを入力してください", CompareMethod.Text) > 0 Then
                                    '未登録のデバイス
                                    Await Sleep(m_option_sleep)
                                    Continue Do
                                ElseIf InStr(html, "デバイス認証が完了", CompareMethod.Text) > 0 Or InStr(html, "一定期間経過時", CompareMethod.Text) > 0 Then
                                    Await Sleep(m_option_sleep)
                                    Continue Do
                                End If
                                Await EdgeComplete(確認文, 0, 0)
                                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                                Await Sleep(m_option_sleep)
                                FinishEdgeEnvResult = 1
                                Exit Do
                            Catch ex As Exception
                                DebugPrint("ClassSbiUS::LoginT R:005-4", "Log.txt")
                                GoTo EXITSUB
                            End Try
                        Loop

                    End If
                    ' After each poll, the rejection page restarts, and wrong credentials or a
                    ' service-suspension notice fail with -1. Any other page loops again.
                    html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                    If InStr(html, "お客さまのご選択されたサービスは受付できませんでした", CompareMethod.Text) Then
                        DebugPrint("ClassSbiUS::LoginT R:XXX-6", "Log.txt")
                        view2.Stop()
                        Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")
                        Close()
                        GoTo EXITSUB
                    ElseIf InStr(html, "ユーザーネーム又はパスワードが正しくありません") > 0 Then
                        DebugMsgBox("ユーザーネーム又はパスワードが正しくありません。ご確認の上、再度お試し下さい。", vbOKOnly, "")
                        DebugPrint("ClassSbiUS::LoginT R:005-6", "Log.txt")
                        mess = "失敗(Login認証エラー)"
                        ReturnCd = -1
                        GoTo EXITROUTINE
                    ElseIf InStr(html, "サービス停止のお知らせ", CompareMethod.Text) Then
                        DebugMsgBox("サービス停止のため正常にログインできませんでした。", vbCritical Or CType(&H40000, MsgBoxStyle), "")
                        DebugPrint("ClassSbiUS::LoginT R:005-7", "Log.txt")
                        mess = "失敗(サービス停止)"
                        ReturnCd = -1
                        GoTo EXITROUTINE
                    End If
                Loop

                If s = 0 Then
                    DebugMsgBox("何らかの原因でログインに失敗しました。ご確認の上、再度お試し下さい。", vbOKOnly, "")
                    DebugPrint("ClassSbiUS::LoginT R:005-8", "Log.txt")
                    mess = "システムエラー(ログイン)"
                    ReturnCd = -1
                    GoTo EXITROUTINE
                End If

                ' On the password path, success is marked only after the logout marker was found.
                ReturnCd = 1

            ElseIf InStr(html, "logout", CompareMethod.Text) = 0 Then
                mess = "失敗(メンテナンス中の可能性あり)"
                ReturnCd = -1
                GoTo EXITROUTINE
            End If
SKIPPASSKEY:

            'IMP "重要なお知らせ"が表示される
            If InStr(html, "重要なお知らせ", CompareMethod.Text) Then
                Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('#skipMsg > button').click();")

                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
            End If

            If InStr(html, "お客さまのご選択されたサービスは受付できませんでした", CompareMethod.Text) Then
                DebugPrint("ClassSbiUS::LoginT R:XXX-7", "Log.txt")
                view2.Stop()
                Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")
                Close()
                GoTo EXITSUB
            End If

        Catch ex As Exception
            DebugPrint("ClassSbiUS::LoginT R:008", "Log.txt")
            ReturnCd = 8
            mess = "システムエラー(" & ex.Message & ")"
        End Try

' Every path that leaves the method passes through this label, so FinishSWL is set to 1 whether
' ReturnCd holds success, failure or a system error.
EXITROUTINE:

        DebugPrint("ClassSbiUS::LoginT R:009", "Log.txt")

        FinishSWL = 1
    End Function
End Class
