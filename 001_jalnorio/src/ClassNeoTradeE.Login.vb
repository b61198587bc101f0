' Drives a WebView2 browser through the broker's web login and reports the result in the ReturnCd
' and mess fields, not as a return value: 1 for success, -1 for a detected failure and -2 for an
' exception, while 8 is kept when the first page load ends with that code. LoginT returns at once
' if the visible page already shows a logged-in menu. Otherwise it opens the login page, waits for
' the account field, and then either takes the passkey route or fills in and submits the form.
' After submitting, it polls the page body until the last-login-time text appears, sending passkey
' or mail multi-factor screens to their own wait loops and stopping on known error texts.
' StopOnLoginLockAsync runs after each page read, and the shared exit sets FinishSWL to 1; Option
' Compare Text makes the InStr searches and string equality tests case-insensitive.
Option Compare Text

Imports System.Security.Cryptography
Imports KIUtil
Imports System.Web
Imports System.Windows.Forms.LinkLabel

Partial Public Class ClassNeoTradeE
    Inherits ClassBase
    Implements IClassNeoTradeE
    ''' <summary>
    ''' InitializeAsync runs only when AssignForm returns True, and it sits above Repeat_Login, so a
    ''' restart from a multi-factor catch block skips this setup.
    ''' </summary>
    Public Async Function LoginT() As Task
        If AssignForm("ネオトレード", m_userid, m_pass, m_meigi, Me) = True Then
            Await InitializeAsync()
        End If
Repeat_Login:
        Me.DebugPrint("ClassNeoTradeE::LoginT R:000", "Log.txt")

        ' The result starts as success, and later branches overwrite it only on failure or
        ' confirmation, so a path that changes nothing still reports 1.
        mess = "成功"
        ReturnCd = 1
        If Form.Visible Then
            Dim html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            ' On a lock this method exits with the ReturnCd -1 and failure mess that
            ' StopOnLoginLockAsync sets.
            If Await StopOnLoginLockAsync() = True Then GoTo Exit_Function2
            ' When the form is already shown, a broker page whose body holds global_menu counts as
            ' a live session, so the method returns 1 without navigating or entering the Try.
            If InStr(view2.CoreWebView2.Source, "sbineotrade.jp") <> 0 And CompareHTML(html, "global_menu") Then
                ReturnCd = 1
                GoTo Exit_Function2
            End If
        End If

        Me.DebugPrint("ClassNeoTradeE::LoginT R:001", "Log.txt")

        Dim LoginUrl = "https://snt01.sbineotrade.jp/webbroker3/44/pc/WEB3AccountLogin.jsp"
        Try

            Me.DebugPrint("ClassNeoTradeE::LoginT R:002", "Log.txt")
            Await view2.EnsureCoreWebView2Async()
            view2.CoreWebView2.Navigate(LoginUrl)
            Await EdgeComplete("", 0, 0)
            Await Sleep(m_option_sleep)

            ' ReturnCd is read after the awaited navigation calls: 8 is kept and paired with a
            ' system-error message, while 9 is turned into -1 as a timeout.
            If ReturnCd = 8 Then
                mess = "システムエラー(Login画面表示)"
                DebugMsgBox("タイムアウトでログインに失敗しました。再度お試し下さい。", MsgBoxStyle.OkOnly, "")
                GoTo Exit_Function
            End If
            If ReturnCd = 9 Then
                DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", MsgBoxStyle.OkOnly, "")
                mess = "失敗(Loginタイムアウト)"
                ReturnCd = -1
                GoTo Exit_Function
            End If

            Me.DebugPrint("ClassNeoTradeE::LoginT R:003", "Log.txt")
            ' ログイン画面
            Dim sw As New System.Diagnostics.Stopwatch
            ' This stopwatch is restarted only on the passkey route, so on the password route the
            ' waits at Repeat_0 are measured from here, and time spent waiting for the form uses
            ' up the same limit.
            sw.Restart()
            Dim loopstop As Integer = 0
            ' The limit is the larger of the configured timeout and 300000 ms, so a setting of
            ' 10000 still waits five minutes and a setting of 600000 waits ten.
            Do
                Me.html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                If Await StopOnLoginLockAsync() = True Then GoTo Exit_Function

                If InStr(Me.html, "aa_accdcd") <> 0 Then
                    Me.DebugPrint("ClassNeoTradeE::LoginT R:003-1", "Log.txt")
                    'ログイン画面
                    Me.html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                    If Await StopOnLoginLockAsync() = True Then GoTo Exit_Function
                    Exit Do
                Else
                    If Math.Max(m_option_timeout, 300000) < sw.ElapsedMilliseconds Then
                        Me.DebugPrint("ClassNeoTradeE::LoginT R:003-2", "Log.txt")
                        DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", MsgBoxStyle.OkOnly, "")
                        mess = "失敗(Loginタイムアウト)"
                        ReturnCd = -1
                        GoTo Exit_Function
                    End If
                End If
            Loop

            If CompareHTML(Me.html, "aa_accdcd") = True Then
                ' Both values equal to PASSKEY, or both empty, choose passkey sign-in, and under
                ' text comparison "passkey" also matches; if only one field is empty, the password
                ' form is used.
                If (m_userid = "PASSKEY" And m_pass = "PASSKEY") Or (m_userid = "" And m_pass = "") Then
                    '★20260209 パスキー認証

                    'パスキーログイン
                    If Await ClickPasskeyLoginButtonByDevTools() = False Then
                        mess = "失敗(パスキーログインボタン無し)"
                        DebugMsgBox("パスキーでログインボタンが見つかりません。画面を確認してから再度お試しください。", MsgBoxStyle.OkOnly, "")
                        ReturnCd = -1
                        GoTo Exit_Function
                    End If

                    '新しいタイマーでカウント
                    sw.Restart()

                    ' This loop ends on the last-login text; an error_display block is passed to
                    ' Check_ErrorDisplay, and only a non-empty errmess ends it as a failure,
                    ' otherwise polling goes on.
                    Do
                        'パスキーの問い合わせ
                        Me.html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                        If Await StopOnLoginLockAsync() = True Then GoTo Exit_Function

                        ' A read that returns the JSON text "null" holds no page markup, so it is
                        ' treated as "not ready" and polled again until the time limit is reached.
                        If Me.html = "null" AndAlso Math.Max(m_option_timeout, 300000) >= sw.ElapsedMilliseconds Then
                            'SLEEPしてCONTINUE
                            Await Sleep(m_option_sleep)
                            Continue Do
                        End If

                        'ログイン完了・最終ログイン日時の場所
                        If InStr(Me.html, "最終ログイン日時") <> 0 Then
                            Me.DebugPrint("ClassNeoTradeE::LoginT R:003-PK1", "Log.txt")
                            GoTo REPEAT_PK

                        End If

                        If InStr(Me.html, "error_display") > 0 Then      'エラー発生時
                            Await Check_ErrorDisplay()

                            If Me.errmess <> "" Then
                                mess = "失敗(" & Me.errmess & ")"
                                DebugMsgBox(Me.errmess, MsgBoxStyle.OkOnly, "")
                                ReturnCd = -1
                                GoTo Exit_Function
                            End If
                        End If

                        If Math.Max(m_option_timeout, 300000) < sw.ElapsedMilliseconds Then
                            Me.DebugPrint("ClassNeoTradeE::LoginT R:003-PK2", "Log.txt")
                            DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", MsgBoxStyle.OkOnly, "")
                            mess = "失敗(Loginタイムアウト)"
                            ReturnCd = -1
                            GoTo Exit_Function
                        End If
                        'SLEEPしてCONTINUE
                        Await Sleep(m_option_sleep)
                    Loop

REPEAT_PK:

                    Await EdgeComplete("copyright", 0, 0)
                    Await Sleep(m_option_sleep)
                    Me.html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                    If Await StopOnLoginLockAsync() = True Then GoTo Exit_Function

                    If Not (InStr(Me.html, "最終ログイン日時") <> 0) Then
                        mess = "システムエラー(ログイン)"
                        DebugMsgBox("何らかの原因でログインに失敗しました。ご確認の上、再度お試し下さい。", MsgBoxStyle.OkOnly, "")
                        ReturnCd = -1
                        GoTo Exit_Function
                    End If
                    ReturnCd = 1
                    GoTo Exit_Function

                End If

                ' Index 1 fills the second element with each name; JavaScriptStringEncode with
                ' True adds double quotes and escapes the text, so a password containing a quote
                ' or backslash stays one string literal.
                Await view2.ExecuteScriptAsync("document.getElementsByName('aa_accdcd')[1].value=" &
                HttpUtility.JavaScriptStringEncode(m_userid, True) & ";")
                Await view2.ExecuteScriptAsync("document.getElementsByName('lg_pw')[1].value=" & HttpUtility.JavaScriptStringEncode(m_pass, True) &
                ";")
                LoginUrl = view2.CoreWebView2.Source

                ' The form is submitted by dispatching a synthetic click, created non-bubbling and
                ' cancelable, on the first element named exec.
                Await view2.ExecuteScriptAsync(
                "var e=document.getElementsByName('exec')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await EdgeComplete("", 0, 0)
                Await Sleep(m_option_sleep)

Repeat_0:
                'ログイン後画面
                Me.html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                If Await StopOnLoginLockAsync() = True Then GoTo Exit_Function

                ' The null handling is the same as on the passkey route, but it is measured
                ' against the stopwatch started before the form wait.
                If Me.html = "null" AndAlso Math.Max(m_option_timeout, 300000) >= sw.ElapsedMilliseconds Then
                    'SLEEPしてCONTINUE
                    Await Sleep(m_option_sleep)
                    GoTo Repeat_0
                End If

                'ログイン完了・最終ログイン日時の場所
                If InStr(Me.html, "最終ログイン日時") <> 0 Then

                    Me.DebugPrint("ClassNeoTradeE::LoginT R:003-3", "Log.txt")

                    GoTo Repeat_3

                Else

                    If Math.Max(m_option_timeout, 300000) < sw.ElapsedMilliseconds Then
                        Me.DebugPrint("ClassNeoTradeE::LoginT R:003-4", "Log.txt")
                        DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", MsgBoxStyle.OkOnly, "")
                        mess = "失敗(Loginタイムアウト)"
                        ReturnCd = -1
                        GoTo Exit_Function
                    End If


                End If

Repeat_2:

                ' On the passkey multi-factor screen, the script counts labels whose class starts
                ' with psk__deviceItem: with exactly one it clicks the enter button, with more
                ' than one it shows an alert asking for manual authentication, and with none it
                ' only logs to the console.
                If (InStr(Me.html, "ログイン時多要素認証　パスキー認証") <> 0 And InStr(Me.html, "【ご注意事項】") <> 0) Then

                    'パスキーログイン
                    Await view2.ExecuteScriptAsync(
                    "(()=>{const d=[...document.querySelectorAll('label')].filter(l=>[...l.classList].some(c=>c.startsWith('psk__deviceItem')));console.log('検出端末数',d.length,d);if(d.length===1){const b=document.querySelector('a.btn.btn-enter.btn-size02');b?b.click():console.warn('認証ボタンなし');}else if(d.length>1){alert('恐れ入りますがこのダイアログを閉じてから、認証処理だけ手動で行ってください。');}else{console.warn('端末未検出');}})();")

' This wait polls until the passkey screen text is gone and has no time limit; an exception closes
' a visible form and jumps to Repeat_Login, which restarts the whole login.
Repeat_PK1:
                    Try
                        Me.html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                        If Await StopOnLoginLockAsync() = True Then GoTo Exit_Function

                        If (InStr(Me.html, "ログイン時多要素認証　パスキー認証") <> 0 And InStr(Me.html, "【ご注意事項】") <> 0) Then
                            'SLEEPしてCONTINUE
                            Await Sleep(m_option_sleep)
                            GoTo Repeat_PK1
                        Else
                            'SLEEPしてCONTINUE
                            Await Sleep(m_option_sleep)
                        End If

                        Me.FinishEdgeEnvResult = 1
                    Catch ex As Exception
                        Me.DebugPrint("ClassNeoTradeE::LoginT R:パスキー認証-E", "Log.txt")
                        Try

                            If Form.Visible = True Then
                                view2.Stop()
                                Form.Close()
                            End If
                        Catch ex2 As Exception
                        End Try
                        GoTo Repeat_Login
                    End Try

                End If

                If InStr(Me.html, "ログイン時多要素認証") <> 0 And InStr(Me.html, "メール認証") <> 0 Then
                    'メール認証が求められる状況なのに
                    '自動ログイン設定をしていない状況
                    '明示的にユーザーに伝えてメール認証に対応させる
                    Me.DebugPrint("ClassNeoTradeE::LoginT R:003-5", "Log.txt")
                    DebugMsgBox("恐れ入りますがこのダイアログを閉じてから、ログイン追加認証を手作業でお願い致します。", MsgBoxStyle.OkOnly, "")
' Like the passkey wait, this one has no time limit and restarts from Repeat_Login on an
' exception.
REPEAT_MM:
                    Try
                        Me.html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                        If Await StopOnLoginLockAsync() = True Then GoTo Exit_Function

                        If (InStr(Me.html, "ログイン時多要素認証") <> 0 And InStr(Me.html, "メール認証") <> 0) Then
                            'SLEEPしてCONTINUE
                            Await Sleep(m_option_sleep)
                            GoTo REPEAT_MM
                        Else
                            'SLEEPしてCONTINUE
                            Await Sleep(m_option_sleep)
                        End If

                        Me.FinishEdgeEnvResult = 1
                    Catch ex As Exception
                        Me.DebugPrint("ClassNeoTradeE::LoginT R:003-6", "Log.txt")
                        Try

                            If Form.Visible = True Then
                                view2.Stop()
                                Form.Close()
                            End If
                        Catch ex2 As Exception
                        End Try
                        GoTo Repeat_Login
                    End Try
                End If

                'エラー発生時
                '	かぶせてクリックしてしまうと、Loginできない
                If InStr(Me.html, "ユーザーネーム又はパスワードが正しくありません") > 0 Then
                    mess = "失敗(Login認証エラー)"
                    DebugMsgBox("ユーザーネーム又はパスワードが正しくありません。ご確認の上、再度お試し下さい。", MsgBoxStyle.OkOnly, "")
                    ReturnCd = -1
                    GoTo Exit_Function
                End If
                If InStr(Me.html, "ログインIDには") > 0 Then
                    DebugMsgBox("ユーザーネーム又はパスワードが正しくありません。ご確認の上、再度お試し下さい。", MsgBoxStyle.OkOnly, "")
                    mess = "失敗(Login認証エラー)"
                    ReturnCd = -1
                    GoTo Exit_Function
                End If
                ' メンテナンスがない場合、未読のお知らせがあった場合
                If InStr(Me.html, "未閲覧の重要なお知らせおよび「未確認」の重要なお知らせがございます") > 0 Then
                    ' Unlike the credential errors, this case shows no message box, and only mess
                    ' tells the caller why it failed.
                    mess = "失敗(未読の重要なお知らせあり)"
                    ReturnCd = -1
                    GoTo Exit_Function
                End If
                ' When no check matched, the body is read again; after a multi-factor wait
                ' finishes, this is how the flow reaches the last-login check and Repeat_3.
                GoTo Repeat_0

Repeat_3:
                Await EdgeComplete("copyright", 0, 0)
                Await Sleep(m_option_sleep)

                Me.html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                If Await StopOnLoginLockAsync() = True Then GoTo Exit_Function

                If Not (InStr(Me.html, "最終ログイン日時") <> 0) Then
                    mess = "システムエラー(ログイン)"
                    DebugMsgBox("何らかの原因でログインに失敗しました。ご確認の上、再度お試し下さい。", MsgBoxStyle.OkOnly, "")
                    ReturnCd = -1
                    GoTo Exit_Function
                End If
                ReturnCd = 1
            ' ログインなしの条件のためかボタン数の確認に変更
            Else
                ' This branch is reached when CompareHTML does not accept the form markup: a page
                ' with the logout image keeps the preset ReturnCd of 1, and one without it is
                ' reported as possible maintenance.
                If (InStr(Me.html, "btn_logout.gif") = 0) Then
                    mess = "失敗(メンテナンス中の可能性あり)"
                    ReturnCd = -1
                End If
            End If

' Exit_Function lies inside the Try, so failure paths jump here and skip the Catch, which runs
' only for exceptions and turns them into -2 with the exception text in mess.
Exit_Function:

        Catch ex As Exception
            Me.DebugPrint("ClassNeoTradeE::LoginT R:0040", "Log.txt")

            ReturnCd = -2
            mess = "システムエラー(" & ex.Message & ")"
            DebugMsgBox(mess & "が発生しました。再度お試し下さい。", MsgBoxStyle.OkOnly, "")

        End Try

' Both exit labels lead here, so FinishSWL is set to 1 on the early already-logged-in and lock
' exits as well as on the rest.
Exit_Function2:
        Me.DebugPrint("ClassNeoTradeE::LoginT R:005", "Log.txt")
        Me.FinishSWL = 1
        Return
    End Function

End Class
