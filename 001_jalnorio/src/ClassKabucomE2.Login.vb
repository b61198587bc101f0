' Drives a WebView2 browser through the broker's member login and reports the outcome through the
' shared fields ReturnCd and mess: 1 means success, -1 a handled failure, and 8 a page-load
' failure or exception. It also sets FinishSWL when it ends. LoginT loads the credentials and
' checks whether the current page already shows a logged-in session. It then navigates to the
' login page and follows either the passkey path or the username/password path. Each wait is a
' polling loop: it reads the page body through ExecuteScriptAsync into html or txt, pumps the UI
' with DoEvents, sleeps m_option_sleep, and in most loops gives up once the shared stopwatch
' passes m_option_timeout. Option Compare Text makes every InStr and string comparison here
' case-insensitive, so "logout" also matches "Logout".
Option Compare Text
Option Strict Off
Imports Microsoft.Web.WebView2.Core
Imports System.Web
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class ClassKabucomE2
    Inherits ClassBase
    Implements IClassKabucomE2

    Public Async Function LoginT() As Task

        ' These locals are declared As Object and rely on late binding under Option Strict Off,
        ' which is why editRetries += 1 and the string comparisons on str compile.
        Dim editRetries As Object
        Dim str As Object
        Dim swSub As Stopwatch
        Dim url As Object

        ' editRetries counts edit-username retries. It allows one retry before the account-number
        ' failure is reported.
        editRetries = 0

        ' One stopwatch is shared by every timed wait, and it is restarted at the start of each
        ' phase. A timeout therefore measures only the current phase, not the whole login.
        swSub = New Stopwatch()

        '共通シートから情報取得
        If AssignForm("三菱UFJ eスマート証券", m_userid, m_pass, m_meigi, Me) = False Then GoTo SkipTag

        Await InitializeAsync()

' Besides the normal flow, exceptions inside the two-factor polling loops jump back here. The
' result is reset to success, and the already-logged-in check and the navigation run again from
' the start.
SkipTag:
        Me.DebugPrint("ClassKabucomE::LoginT R:000", "Log.txt")

        mess = "成功"
        ReturnCd = 1

        ' The existing page is inspected only while the form is shown. A hidden form always goes
        ' straight to a fresh navigation.
        If Form.Visible Then
            str = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            ' Because And is not short-circuiting, CompareHTML runs even when the browser is on
            ' another site.
            If InStr(view2.CoreWebView2.Source, ".kabu.co.jp/") <> 0 And CompareHTML(str, "logout") Then
                ReturnCd = 1
                GoTo LastTag

            End If

        End If


        'ログイン動作
        url = "https://s10.kabu.co.jp/_mem_bin/members/login.asp?/members"

        Me.DebugPrint("ClassKabucomE::LoginT R:001", "Log.txt")

        Try

            Me.DebugPrint("ClassKabucomE::LoginT R:002", "Log.txt")

            Await view2.EnsureCoreWebView2Async()
            view2.CoreWebView2.Navigate(url)

            ' EdgeComplete reports through ReturnCd. A value of 8 stays 8 with a system-error
            ' message, and a value of 9 is turned into -1.
            Await EdgeComplete("", 0, 0)

            If ReturnCd = 8 Then
                mess = "システムエラー(Login画面表示)"

                DebugMsgBox("タイムアウトでログインに失敗しました。再度お試し下さい。", MsgBoxStyle.OkOnly, "")

                GoTo LastTag

            ElseIf ReturnCd = 9 Then
                DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", MsgBoxStyle.OkOnly, "")

                mess = "失敗(Loginタイムアウト)"
                ReturnCd = -1

                GoTo LastTag

            End If

            Me.DebugPrint("ClassKabucomE::LoginT R:003", "Log.txt")

            str = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            ' After navigation the site can land directly on a logged-in page, for example when a
            ' session cookie is still valid. In that case no credentials are entered.
            If InStr(view2.CoreWebView2.Source, ".kabu.co.jp/") <> 0 And CompareHTML(str, "logout") Then
                ReturnCd = 1
                GoTo LastTag

            End If

            'ここから2021.10.21
            If IsPasskeyLoginMode() Then
                If Not Await ClickPasskeyLoginButtonByDevTools() Then
                    mess = "失敗(パスキーログインボタン無し)"

                    DebugMsgBox("パスキーでログインボタンが見つかりません。画面を確認してから再度お試しください。", MsgBoxStyle.OkOnly, "")

                    ReturnCd = -1

                    GoTo LastTag

                End If

                Await EdgeComplete(確認文, 0, 0)

                ' Example: with m_option_timeout = 30000 and m_option_sleep = 500, this loop polls
                ' about 60 times, fewer when the script calls are slow, before reporting a
                ' timeout.
                swSub.Restart()

LoopTag1:

                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                ' The logout marker is tested before the timeout, so a login that completes on the
                ' last poll still counts as success.
                If InStr(Me.html, "logout") <> 0 Then
                    Me.DebugPrint("ClassKabucomE::LoginT R:003-3", "Log.txt")

                    GoTo SkipTag01

                End If

                If swSub.ElapsedMilliseconds > m_option_timeout Then
                    Me.DebugPrint("ClassKabucomE::LoginT R:003-4", "Log.txt")

                    DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", MsgBoxStyle.OkOnly, "")

                    mess = "失敗(Loginタイムアウト)"
                    ReturnCd = -1

                    GoTo LastTag

                ElseIf InStr(html, "契約締結前交付書面等の同意が必要です") > 0 Then
                    mess = "失敗(未読の重要なお知らせあり)"

                    DebugMsgBox("契約締結前交付書面等の同意が必要です。ご確認の上、再度お試し下さい。", MsgBoxStyle.OkOnly, "")

                    ReturnCd = -1

                    GoTo LastTag

                ElseIf InStr(html, "パスキーを選択してください") > 0 Then
                    mess = "失敗(パスキー未選択)"

                    DebugMsgBox("パスキー選択画面を表示できませんでした。再度お試しください。", MsgBoxStyle.OkOnly, "")

                    ReturnCd = -1

                    GoTo LastTag

                End If

                ' DoEvents keeps the host form responsive while this loop runs on the UI thread.
                System.Windows.Forms.Application.DoEvents()
                Await Sleep(m_option_sleep)

                GoTo LoopTag1

SkipTag01:
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                ' Leaving the loop only needed "logout" somewhere in the markup, but success here
                ' also requires the Japanese logout text. A page with only the former is reported
                ' as a failure.
                If InStr(Me.html, "ログアウト") = 0 Then
                    mess = "システムエラー(ログイン)"

                    DebugMsgBox("何らかの原因でログインに失敗しました。ご確認の上、再度お試し下さい。", MsgBoxStyle.OkOnly, "")

                    ReturnCd = -1

                Else
                    ReturnCd = 1

                End If

                GoTo LastTag

            End If
            'ここまで2021.10.21

            editRetries = 0

LoopTag2:

            ' The username step is detected from the visible text (outerText), while later steps
            ' search the markup.
            txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerText;")

            If InStr(txt, "入力して「次へ」") <> 0 Then

                'ユーザー名
                Await view2.ExecuteScriptAsync("document.querySelector('#username').value='" & HttpUtility.JavaScriptStringEncode(m_userid) & "';")
                Await Sleep(m_option_sleep)

                '続行
                Await view2.ExecuteScriptAsync("document.querySelector('button[name=""action""][value=""default""]').click();")
                Await EdgeComplete("", 0, 0)
                Await Sleep(m_option_sleep)

            End If

            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

            ' The password page shows which account it will log in as. The check below makes sure
            ' that is m_userid before the password is typed.
            If CompareHTML(Me.html, "パスワードを入力してログインしてください") = True Then

                str = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('.ulp-authenticator-selector-text').textContent;")

                ' ExecuteScriptAsync returns JSON, so a string result comes back wrapped in double
                ' quotes. Example: a result of "12345678" with quotes becomes 12345678 before
                ' comparing. The comparison ignores case.
                If Trim(Replace(str, """", "")) <> m_userid Then
                    ' On the first mismatch the edit link reopens the username step, and LoopTag2
                    ' fills it again. A second mismatch, with editRetries at 1, fails without
                    ' further retries.
                    If editRetries = 0 Then
                        'ゆうちょの場合など

                        '変更する
                        Await view2.ExecuteScriptAsync("document.querySelector('a[data-link-name=""edit-username""]').click();")
                        Await EdgeComplete("", 0, 0)
                        Await Sleep(m_option_sleep)

                        editRetries += 1
                        GoTo LoopTag2
                    Else
                        mess = "失敗(口座番号の入力失敗)"

                        DebugMsgBox("口座番号の入力に失敗しました。Excelを再起動するなどしてから、再度お試し下さい。", MsgBoxStyle.OkOnly, "")

                        ReturnCd = -1

                        GoTo LastTag

                    End If
                End If

                'パスワード
                Await view2.ExecuteScriptAsync("document.querySelector('#password').value='" & HttpUtility.JavaScriptStringEncode(m_pass) & "';")
                Await Sleep(m_option_sleep)

                '続行
                Await view2.ExecuteScriptAsync("document.querySelector('button[name=""action""][value=""default""]').click();")
                Await EdgeComplete("", 0, 0)
                Await Sleep(m_option_sleep)

                ' After the password is submitted, only the one-time-code page or the
                ' push-notification page ends this wait. Any other page keeps polling until the
                ' timeout fails the login.
                swSub.Restart()

LoopTag:

                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                If InStr(Me.html, "ワンタイム認証コードを送信") > 0 OrElse InStr(Me.html, "認証アプリにプッシュ通知") > 0 Then
                    GoTo SkipTag1

                ElseIf swSub.ElapsedMilliseconds > m_option_timeout Then
                    Me.DebugPrint("ClassKabucomE::LoginT R:二段階認証の画面になるまで待つ タイムアウト", "Log.txt")

                    DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", MsgBoxStyle.OkOnly, "")

                    mess = "失敗(Loginタイムアウト)"
                    ReturnCd = -1

                    GoTo LastTag

                End If

                System.Windows.Forms.Application.DoEvents()
                Await Sleep(m_option_sleep)

                GoTo LoopTag

SkipTag1:
                swSub.Restart()

LoopTag3:

                ' The page is read again because it may have moved on since LoopTag matched. The
                ' Else branch handles maintenance, a return to the password page, and unexpected
                ' pages.
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                '二段階認証
                If InStr(Me.html, "ワンタイム認証コードを送信") > 0 Then
                    ' This wait has no timeout. It ends when the code prompt disappears, when the
                    ' form is closed, or when a script call throws.
                    DebugMsgBox("恐れ入りますがこのダイアログを閉じてから、ワンタイム認証コードの入力を手作業でお願い致します。", MsgBoxStyle.OkOnly, "")

SubTag13:

                    If Not Form.Visible Then
                        '中止された

                        mess = "失敗(Login認証エラー)"
                        ReturnCd = -1

                        GoTo LastTag

                    End If

                    Try

                        html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                        ' The wait ends when the prompt text disappears, whatever page replaced
                        ' it. Success is then confirmed in LoopTag4.
                        If InStr(Me.html, "ワンタイム認証コードを送信") <= 0 Then
                            Await Sleep(m_option_sleep)

                            Me.FinishEdgeEnvResult = 1

                            GoTo SkipTag13

                        End If

                    Catch ex As Exception
                        ' A script failure during manual entry restarts the whole method at
                        ' SkipTag instead of failing the login.
                        GoTo SkipTag

                    End Try

                    System.Windows.Forms.Application.DoEvents()
                    Await Sleep(m_option_sleep)

                    GoTo SubTag13

SkipTag13:
                    ReturnCd = 1

                    GoTo SkipTag2

                ElseIf InStr(Me.html, "認証アプリにプッシュ通知") > 0 Then
                    '認証アプリにプッシュ通知
SubTag11:

                    If Not Form.Visible Then
                        '中止された

                        mess = "失敗(Login認証エラー)"
                        ReturnCd = -1

                        GoTo LastTag

                    End If

                    Try

                        html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                        ' This works like the one-time-code wait: the user approves on the
                        ' authenticator app, and the loop only watches for the prompt to
                        ' disappear.
                        If InStr(Me.html, "認証アプリにプッシュ通知") <= 0 Then
                            Await Sleep(m_option_sleep)

                            Me.FinishEdgeEnvResult = 1

                            GoTo SkipTag11

                        End If

                    Catch ex As Exception
                        ' As with the one-time-code wait, an exception here restarts the login
                        ' from SkipTag.
                        GoTo SkipTag

                    End Try

                    System.Windows.Forms.Application.DoEvents()
                    Await Sleep(m_option_sleep)

                    GoTo SubTag11

SkipTag11:
                    ReturnCd = 1

                    GoTo SkipTag2

                Else
                    'ここから2021.10.21
                    If InStr(Me.html, "現在メンテナンス中") <> 0 Then
                        Me.DebugPrint("ClassKabucomE::LoginT R:003-mente", "Log.txt")

                        DebugMsgBox("メンテナンス時間のため中断します(auカブコム)。", 16 + 262144, "")

                        mess = "失敗(システムメンテナンス中)"
                        ReturnCd = -1

                        GoTo LastTag

                    End If
                    'ここまで2021.10.21

                    If InStr(Me.html, "パスワードを入力してログインしてください") <> 0 Then
                        'ログインページ中

                        Me.DebugPrint("ClassKabucomE::LoginT R:003-1", "Log.txt")

                        ' Back on the password page, for example after the page changed between
                        ' LoopTag and LoopTag3, the flow goes on to the logged-in wait. It does
                        ' not resubmit.
                        GoTo SkipTag2

                    Else
                        ' This timeout counts from the restart at SkipTag1.
                        If m_option_timeout < swSub.ElapsedMilliseconds Then
                            Me.DebugPrint("ClassKabucomE::LoginT R:003-2", "Log.txt")

                            DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", MsgBoxStyle.OkOnly, "")

                            mess = "失敗(Loginタイムアウト)"
                            ReturnCd = -1

                            GoTo LastTag

                        End If

                        System.Windows.Forms.Application.DoEvents()
                        Await Sleep(m_option_sleep)

                        GoTo LoopTag3

                    End If
                End If

SkipTag2:
                ' This final wait and the manual re-entry loop inside it share this one restart.
                ' The time a user spends typing by hand counts against the same m_option_timeout.
                swSub.Restart()

LoopTag4:

                Me.html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                If InStr(Me.html, "logout") <> 0 Then
                    Me.DebugPrint("ClassKabucomE::LoginT R:003-3", "Log.txt")

                    ' The logout marker is checked first, so once logged in none of the prompts
                    ' below are acted on.
                    GoTo SkipTag00

                End If

                'ここから2021.12.18
                If InStr(Me.html, "パスキーなしで続行") > 0 Then
                    'パスキーなしで続行ボタンをクリック
                    Await view2.CoreWebView2.ExecuteScriptAsync("(()=>{const btn=document.querySelector('button._link-abort-passkey-enrollment')||[...document.querySelectorAll('button')].find(b=>b.textContent.includes('パスキーなしで続行'));if(!btn)return 'button not found';btn.dispatchEvent(new MouseEvent('mousedown',{bubbles:true,cancelable:true,view:window}));btn.dispatchEvent(new MouseEvent('mouseup',{bubbles:true,cancelable:true,view:window}));btn.dispatchEvent(new MouseEvent('click',{bubbles:true,cancelable:true,view:window}));return 'clicked';})();")
                    System.Windows.Forms.Application.DoEvents()
                    Await Sleep(m_option_sleep)
                End If
                'ここまで2021.12.18

                If m_option_timeout < swSub.ElapsedMilliseconds Then
                    Me.DebugPrint("ClassKabucomE::LoginT R:003-4", "Log.txt")

                    DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", MsgBoxStyle.OkOnly, "")

                    mess = "失敗(Loginタイムアウト)"
                    ReturnCd = -1

                    GoTo LastTag

                End If

                ' A credential error does not end the login. The user is asked to fix the entry in
                ' the browser, and the code waits for them to do so.
                If InStr(Me.html, "ご入力内容をご確認の上、再度ログインください") > 0 Then
                    'ログインエラーの場合、ユーザーに確認してもらう 2020.12.12

                    DebugMsgBox("口座番号又はパスワードが正しく入力できませんでした。" & vbNewLine & "このダイアログを閉じてから、Edgeで正しい情報を入力してログインボタンをクリックしてください。", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "手動入力のお願い")

ReLoopTag:

                    If Not Form.Visible Then
                        '中止された

                        mess = "失敗(Login認証エラー)"
                        ReturnCd = -1

                        GoTo LastTag

                    End If

                    html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                    ' When logout appears, this branch does nothing itself. Control falls through
                    ' to the sleep and LoopTag4, which sees the marker and jumps to SkipTag00.
                    If InStr(Me.html, "logout") <> 0 Then
                        'ログインOK
                        Me.DebugPrint("ClassKabucomE::LoginT R:003-3", "Log.txt")

                    Else

                        ' Example: if 20000 ms of a 60000 ms timeout passed before the error page,
                        ' the user has about 40000 ms left to log in by hand.
                        If m_option_timeout < swSub.ElapsedMilliseconds Then
                            Me.DebugPrint("ClassKabucomE::LoginT R:003-4", "Log.txt")

                            DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", MsgBoxStyle.OkOnly, "")

                            mess = "失敗(Loginタイムアウト)"
                            ReturnCd = -1

                            GoTo LastTag

                        End If

                        System.Windows.Forms.Application.DoEvents()
                        Await Sleep(m_option_sleep)

                        GoTo ReLoopTag

                    End If

                Else

                    ' The agreement notice is checked only when no credential error is shown,
                    ' because it can appear even after a successful login.
                    If InStr(Me.html, "契約締結前交付書面等の同意が必要です") > 0 Then 'ログインできていても、お知らせが未読の場合
                        mess = "失敗(未読の重要なお知らせあり)"

                        DebugMsgBox("契約締結前交付書面等の同意が必要です。ご確認の上、再度お試し下さい。", MsgBoxStyle.OkOnly, "")

                        ReturnCd = -1

                        GoTo LastTag

                    End If

                End If

                System.Windows.Forms.Application.DoEvents()
                Await Sleep(m_option_sleep)

                GoTo LoopTag4

SkipTag00:
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                ' The same two-step check as in the passkey path: the loop exits on "logout", but
                ' success also requires the Japanese logout text.
                If InStr(Me.html, "ログアウト") = 0 Then
                    mess = "システムエラー(ログイン)"

                    DebugMsgBox("何らかの原因でログインに失敗しました。ご確認の上、再度お試し下さい。", MsgBoxStyle.OkOnly, "")

                    ReturnCd = -1

                    GoTo LastTag

                Else
                    ReturnCd = 1

                End If

            Else
                ' If the password page never appeared, the page is treated as already logged in
                ' when the logout text is present. ReturnCd then stays at the value set before
                ' navigation.
                If InStr(html, "ログアウト") = 0 Then
                    mess = "失敗(メンテナンス中の可能性あり)"

                    ReturnCd = -1

                End If

            End If

        Catch ex As Exception
            ' Exceptions anywhere else in the Try end the attempt with ReturnCd 8 and the
            ' exception message, without retrying.
            Me.DebugPrint("ClassKabucomE::LoginT R:0099", "Log.txt")

            ReturnCd = 8
            mess = "システムエラー(" & ex.Message & ")"

        End Try

LastTag:
        Me.DebugPrint("ClassKabucomE::LoginT R:005", "Log.txt")

        ' Every path that reaches LastTag, success or failure, sets FinishSWL to 1. Exceptions
        ' thrown before the Try, such as from InitializeAsync, skip it.
        FinishSWL = 1

    End Function

End Class
