' Logs into the securities site in an embedded WebView2 browser, by typing the stored ID and
' password or by clicking the passkey button, and reports the outcome through ReturnCd (1 for
' success, -1 or 8 for failure) and the mess text. LoginT first checks whether the visible form
' already shows the logged-in navigation marker pcm-gl-nav-01, then navigates to the login page,
' waits for the form, submits it, and polls the page body until that marker appears.
' Extra-authentication screens are handed to the user with a dialog and polled until they go away.
' After a successful login the page's auto-logout is switched off and order_confirm runs. Option
' Compare Text makes string = and default InStr comparisons case-insensitive, so "passkey" matches
' "PASSKEY".
Option Compare Text

Imports System.Text
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Runtime.ConstrainedExecution
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl

Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices.ComTypes

Imports System.Web

Partial Public Class ClassRakutenUS
    Inherits ClassBase
    Implements IClassRakutenUS

    Public Async Function LoginT() As Task

        ' The WebView is initialized only when AssignForm returns True; otherwise the existing
        ' view2 is reused as is.
        If AssignForm("楽天", m_userid, m_pass, m_meigi, Me) = True Then
            Await InitializeAsync()
        End If

' The catch blocks in the manual-authentication loops jump back here, so the whole check restarts
' with mess and ReturnCd reset to success.
Retry001:
        Me.DebugPrint("ClassRakutenUS::LoginT R:000", "Log.txt")
        ' Success is the default; every failure path below overwrites both mess and ReturnCd
        ' before leaving.
        mess = "成功"
        ReturnCd = 1

        ' If the form is already on the broker's domain and shows the logged-in navigation marker,
        ' the method leaves with ReturnCd 1 and skips both the login and order_confirm.
        If Form.Visible = True Then
            Dim html As Object = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            If InStr(view2.CoreWebView2.Source, "rakuten-sec.co.jp", CompareMethod.Text) <> 0 And CompareHTML(html, "pcm-gl-nav-01") Then
                ' Login済み
                ReturnCd = 1
                GoTo Err001
            End If
        End If
        Me.DebugPrint("ClassRakutenUS::LoginT R:001", "Log.txt")

        Dim UrlName = "https://www.rakuten-sec.co.jp/ITS/V_ACT_Login.html"

        Try
            Me.DebugPrint("ClassRakutenUS::LoginT R:002", "Log.txt")
            Await view2.EnsureCoreWebView2Async()
            view2.CoreWebView2.Navigate(UrlName)
            ' ReturnCd is read right after this wait and only 8 or 9 are acted on, so any value
            ' that EdgeComplete leaves in it decides whether the login page is treated as loaded.
            Await EdgeComplete("", m_option_timeout, 0)

            Dim passkeyFound As Boolean = False
            ' Polls up to 100 times at 200 ms, about 20 seconds plus script time. A missing
            ' passkey button is only logged; the flow continues.
            For i As Integer = 1 To 100
                Dim btnExists As String = Await view2.CoreWebView2.ExecuteScriptAsync("(() => document.querySelector('#login-passkey') !== null)()")
                If btnExists.Trim.ToLower = "true" Then
                    passkeyFound = True
                    Exit For
                End If
                Await Task.Delay(200)
            Next
            If passkeyFound = False Then
                Me.DebugPrint("ClassRakutenUS::LoginT R:002-パスキーでログインボタンが見つかりませんでした", "Log.txt")
            End If
            Me.html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;"))

            If ReturnCd = 8 Then
                ' With ReturnCd 8, the maintenance notice text is checked to choose between a
                ' maintenance failure and a generic page-display failure.
                If InStr(Me.html, "現在、システムメンテナンスのため、総合口座へのログインを停止しています",
            CompareMethod.Text) > 0 Then
                    DebugMsgBox("メンテナンス時間のため中断します。", vbCritical Or &H40000, "")
                    mess = "失敗(システムメンテナンス中)"
                    GoTo Err001
                Else
                    mess = "システムエラー(Login画面表示)"
                    GoTo Err001
                End If
            ElseIf ReturnCd = 9 Then
                DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", vbOKOnly, "")
                mess = "失敗(Loginタイムアウト)"
                ReturnCd = -1
                GoTo Err001
            End If

            Me.DebugPrint("ClassRakutenUS::LoginT R:003", "Log.txt")
            Dim sw As New Stopwatch
            ' This single stopwatch bounds both the wait for the login form and the later wait for
            ' the logged-in marker, so m_option_timeout covers their combined time. For example,
            ' with 30000 ms, a form that takes 10 s to appear leaves about 20 s for the
            ' post-submit loop.
            sw.Restart()

            Do
                Me.html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                If InStr(Me.html, "loginid", CompareMethod.Text) <> 0 Then
                    Me.DebugPrint("ClassRakutenUS::LoginT R:003-1", "Log.txt")
                    Exit Do
                End If
                If m_option_timeout < sw.ElapsedMilliseconds Then
                    Me.DebugPrint("ClassRakutenUS::LoginT R:003-2", "Log.txt")
                    DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", MsgBoxStyle.OkOnly, "")
                    mess = "失敗(Loginタイムアウト)"
                    ReturnCd = -1
                    GoTo Err001
                End If
            Loop

            If CompareHTML(Me.html, "loginid") = True Then
                ' Both fields set to PASSKEY (in any case) or both left empty choose passkey
                ' login. Any other pair is typed into the form.
                If ((m_userid = "PASSKEY" And m_pass = "PASSKEY") Or
               (m_userid = "" And m_pass = "")) Then
                    Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('#login-passkey').click();")
                    Await EdgeComplete(確認文, 0, 0)
                    Await Sleep(m_option_sleep)
                Else
                    ' JavaScriptStringEncode escapes quotes and backslashes, so the credentials
                    ' cannot end the single-quoted JavaScript literal early.
                    Await view2.ExecuteScriptAsync("document.getElementsByName('loginid')[0].value='" + HttpUtility.JavaScriptStringEncode(m_userid) + "';")
                    Await view2.ExecuteScriptAsync("document.getElementsByName('passwd')[0].value='" + HttpUtility.JavaScriptStringEncode(m_pass) + "';")

                    ' ExecuteScriptAsync returns the value as JSON text, so the surrounding double
                    ' quotes are removed before comparing. If the typed ID did not stick, the page
                    ' is assumed to be in maintenance.
                    If Trim(Replace(Await view2.ExecuteScriptAsync("document.getElementsByName('loginid')[0].value;"), Chr(34), "", 1, -1, CompareMethod.Text)) <> m_userid Then
                        Me.DebugPrint("ClassRakutenUS::LoginT R:003-mente", "Log.txt")
                        DebugMsgBox("メンテナンス中の可能性があります。中断します(楽天)。", vbCritical Or &H40000, "")
                        mess = "失敗(メンテナンスの可能性)"
                        ReturnCd = -1
                        GoTo Err001
                    End If
                    ' A synthetic click MouseEvent is dispatched on the element named
                    ' submit%template instead of calling its click method.
                    Await view2.ExecuteScriptAsync("var e=document.getElementsByName('submit%template')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);" _
        )
                    Await EdgeComplete("", 0, 0)
                End If

                ' Each pass re-reads the body and checks, in order, the suspicious-access screen,
                ' the identity-check screen, the additional-login screen, the passkey prompt, a
                ' bad-credential message, and an unread-documents notice. It repeats until the
                ' navigation marker appears or the shared stopwatch passes m_option_timeout.
                Do
                    If m_option_timeout < sw.ElapsedMilliseconds Then
                        Me.DebugPrint("ClassRakutenUS::LoginT R:003-2-1", "Log.txt")
                        DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", vbOKOnly, "")
                        mess = "失敗(Loginタイムアウト)"
                        ReturnCd = -1
                        GoTo Err001
                    End If

                    Me.html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                    ' 不審な取引の可能性があります
                    If (InStr(Me.html, "認証方法の選択", CompareMethod.Text) <> 0 And
                InStr(Me.html, "ワンタイムキー不要", CompareMethod.Text) <> 0 And
                InStr(Me.html, "間違い電話", CompareMethod.Text) <> 0) Then
                        Me.DebugPrint("ClassRakutenUS::LoginT R:003-3", "Log.txt")
                        DebugMsgBox("恐れ入りますがこのダイアログを閉じてから、追加認証を手作業でお願い致します。", vbOKOnly, "")
                        ' This wait has no timeout of its own: it polls every m_option_sleep until
                        ' the three markers disappear, then sets FinishEdgeEnvResult to 1. An
                        ' exception while reading the page restarts at Retry001.
                        Do
                            Try
                                Me.html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                                If (InStr(Me.html, "認証方法の選択", CompareMethod.Text) <> 0 And
                         InStr(Me.html, "ワンタイムキー不要", CompareMethod.Text) <> 0 And
                         InStr(Me.html, "間違い電話", CompareMethod.Text) <> 0) Then
                                    Await Sleep(m_option_sleep)
                                Else
                                    Await Sleep(m_option_sleep)
                                    FinishEdgeEnvResult = 1
                                    Exit Do
                                End If
                            Catch ex As Exception
                                GoTo Retry001
                            End Try
                        Loop
                    End If

                    Me.html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                    If InStr(Me.html, "本人確認のための追加認証を実施してください") > 0 Then
                        Me.DebugPrint("ClassRakutenUS::LoginT R:003-4", "Log.txt")
                        DebugMsgBox("恐れ入りますがこのダイアログを閉じてから、追加認証を手作業でお願い致します。", vbOKOnly, "")
                        ' Same manual wait as above, keyed on the identity-check message alone.
                        Do
                            Try
                                Me.html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                                If InStr(Me.html, "本人確認のための追加認証を実施してください") > 0 Then
                                    Await Sleep(m_option_sleep)
                                Else
                                    Await Sleep(m_option_sleep)
                                    FinishEdgeEnvResult = 1
                                    Exit Do
                                End If
                            Catch ex As Exception
                                GoTo Retry001
                            End Try
                        Loop
                    End If

                    Me.html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                    If InStr(Me.html, "ログイン(追加認証)") > 0 Then
                        Me.DebugPrint("ClassRakutenUS::LoginT R:003-5", "Log.txt")
                        DebugMsgBox("恐れ入りますがこのダイアログを閉じてから、追加認証を手作業でお願い致します。", vbOKOnly, "")
                        ' Same manual wait, keyed on the additional-authentication login heading.
                        Do
                            Try
                                Me.html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                                If InStr(Me.html, "ログイン(追加認証)") > 0 Then
                                    Await Sleep(m_option_sleep)
                                Else
                                    Await Sleep(m_option_sleep)
                                    FinishEdgeEnvResult = 1
                                    Exit Do
                                End If
                            Catch ex As Exception
                                GoTo Retry001
                            End Try
                        Loop
                    End If

                    Me.html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                    If InStr(Me.html, "パスキーでログインへ") > 0 Then
                        ' On the passkey prompt, this loop fails the login if the ID and password
                        ' fields are present, after pressing the alert button. It leaves normally
                        ' if the logged-in home header is already shown. Otherwise it re-polls
                        ' every m_option_sleep with no timeout.
                        Do
                            Try
                                Dim hasLoginForm As String = Await view2.CoreWebView2.ExecuteScriptAsync(
                            "(() => { const id=document.querySelector('#form-login-id'); const pass=document.querySelector('#form-login-pass'); return (id!==null && pass!==null); })()")

                                ' The script result is the JSON text true or false, which VB
                                ' converts to Boolean for this comparison.
                                If hasLoginForm = True Then
                                    Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('.fido-alert-excute-btn').click();")

                                    Await EdgeComplete(確認文, 0, 0)
                                    Await Sleep(m_option_sleep)
                                    ReturnCd = -1
                                    mess = "失敗(ログインでパスキーNG)"
                                    GoTo Err001
                                End If

                                '★追加：Passkey画面を経由せず「ログイン済み画面」へ行っているケース救済
                                Dim alreadyLoggedIn As String = Await view2.CoreWebView2.ExecuteScriptAsync(
                            "(() => !!document.querySelector('div.pcmm-m1-home-header__main'))()")

                                If alreadyLoggedIn = True Then
                                    Me.DebugPrint("ClassRakutenUS::LoginT R:003-passkey-01", "Log.txt")
                                    ' ここはログイン状態（ログイン済み）にしておく：上の判定（R:004）に流れる
                                    Await Sleep(m_option_sleep) ' 描画落ち着かせるため（なくてもOK）
                                    Exit Do
                                End If

                                Await Sleep(m_option_sleep)
                            Catch ex As Exception
                                GoTo Retry001
                            End Try
                        Loop
                    End If

                    Me.html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                    ' A credential error ends the login at once rather than waiting for the
                    ' stopwatch.
                    If InStr(Me.html, "ユーザーネーム又はパスワードが正しくありません", CompareMethod.Text) > 0 Then
                        ReturnCd = -1
                        mess = "失敗(Login認証エラー)"
                        GoTo Err001
                    End If

                    If InStr(Me.html, "書面が未読の取引で", CompareMethod.Text) > 0 Then
                        '「書面が未読の取引で0以上あります。」
                        ReturnCd = -1
                        mess = "失敗(未読の事前交付書面あり)"
                        GoTo Err001
                    End If

                    Me.html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                Loop Until InStr(Me.html, "pcm-gl-nav-01") <> 0
                Me.DebugPrint("ClassRakutenUS::LoginT R:003-1-1", "Log.txt")
                Me.DebugPrint("ClassRakutenUS::LoginT R:004", "Log.txt")

                Me.html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                ' The body is read again after the loop as a final confirmation before the login
                ' is reported as a success.
                If InStr(Me.html, "pcm-gl-nav-01") = 0 Then
                    Me.DebugPrint("ClassRakutenUS::LoginT R:004-1", "Log.txt")
                    mess = "システムエラー(ログイン)"
                    ReturnCd = -1
                    GoTo Err001
                End If

                Me.DebugPrint("ClassRakutenUS::LoginT R:004-2", "Log.txt")
                ReturnCd = 1

                ' The script runs in the page context and depends on the page's own globals
                ' (jQuery with its cookie plugin, the autoLogout flags, reloadtime and
                ' refreshTimerLoop). It sets the auto-logout flags, cookie and checkbox to off,
                ' renames the toggle link's id, and resets reloadtime to epoch 0 before restarting
                ' the refresh loop.
                Dim script As New StringBuilder
                script.AppendLine("autoLogoutUsed = true;")
                script.AppendLine("$.cookie(autoLogoutStsCookieKey, ""0"");")
                script.AppendLine("autoLogout = false;")
                script.AppendLine("$('#changeAutoLogout').prop(""checked"",false);")
                script.AppendLine("$(""a[id^='changeAutoLogout']"").attr(""id"", ""member-top-btn-automatic-logout"");")

                script.AppendLine("reloadtime = +new Date(0);")
                script.AppendLine("refreshTimerLoop();")
                Await view2.ExecuteScriptAsync(script.ToString())

                ' order_confirm runs only after a fresh login succeeds, not on the
                ' already-logged-in shortcut.
                Await Me.order_confirm()
            End If

        Catch ex As Exception
            Me.DebugPrint("ClassRakutenUS::LoginT R:004-E", "Log.txt")
            ' Any unexpected exception inside the try becomes ReturnCd 8, with its message kept in
            ' mess.
            ReturnCd = 8
            mess = "システムエラー(" + ex.Message + ")"

        End Try
Err001:
        Me.DebugPrint("ClassRakutenUS::LoginT R:005", "Log.txt")
        ' FinishSWL is set here on every path that reaches Err001, whether the login succeeded or
        ' failed.
        FinishSWL = 1                                  'マルチスレッド仮対応 2023.06

    End Function


End Class
