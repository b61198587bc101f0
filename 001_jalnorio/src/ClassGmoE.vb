' Logs into the brokerage web site in an embedded WebView2 browser and reports the outcome through
' the shared fields ReturnCd and mess. An already logged-in session is detected first. Otherwise
' the login page is loaded and polled until either the login form or a logout button appears. The
' user then logs in with a passkey or with a user ID and password. Every exit path jumps to
' endProc, which sets FinishSWL.
Option Compare Text
Option Explicit On

Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web


Partial Public Class ClassGmoE
    Inherits ClassBase
    Implements IClassGmoE

    Public Async Function LoginT() As Task

        DebugPrint("ClassGmoE::LoginT R:000", "Log.txt")

        ' The browser is initialized only when AssignForm returns True.
        If AssignForm("GMO", m_userid, m_pass, m_meigi, Me) = True Then
            Await InitializeAsync()
        End If

		' Success is assumed up front, and each failure path overwrites ReturnCd and mess before
		' jumping to endProc.
		mess = "成功"
		ReturnCd = 1
		' If the form is already showing a page of this site whose body contains "logout", the
		' session is reused and no navigation happens.
		If Form.Visible Then
			Dim source As String = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

			If InStr(view2.CoreWebView2.Source, "click-sec.com") <> 0 And CompareHTML(source, "logout") Then
				ReturnCd = 1
				GoTo endProc
			End If
		End If

		DebugPrint("ClassGmoE::LoginT R:001", "Log.txt")

		Dim URLAddress As Object = "https://sec-sso.click-sec.com/loginweb/"

		Try
            DebugPrint("ClassGmoE::LoginT R:002", "Log.txt")

            Await view2.EnsureCoreWebView2Async

            view2.CoreWebView2.Navigate(URLAddress)

			Await EdgeComplete("", 0, 0)

			' ReturnCd values 8 and 9 come from EdgeComplete, and each produces its own message.
			If ReturnCd = 8 Then
				mess = "システムエラー(Login画面表示)"
                DebugMsgBox("タイムアウトでログインに失敗しました。再度お試し下さい。", MsgBoxStyle.OkOnly, "")
                GoTo endProc
			ElseIf ReturnCd = 9 Then
                DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", MsgBoxStyle.OkOnly, "")
				mess = "失敗(Loginタイムアウト)"
                ReturnCd = -1
				GoTo endProc
			End If

			Await Sleep(m_option_sleep)

			DebugPrint("ClassGmoE::LoginT R:003", "Log.txt")

			' This stopwatch is not restarted later, so the wait after submitting credentials
			' shares one m_option_timeout budget with this page-load wait.
			Dim sw As Stopwatch = New Stopwatch
			sw.Restart()

			Dim tmStart As Object = 0
			'自動ログインでスキップされることを考慮
			Do

				html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

				' InStr returns a position, and False converts to 0, so "<> False" means the text
				' was found. A logout button here means an automatic login already succeeded.
				If InStr(html, "j_username") <> False Then
					DebugPrint("ClassGmoE::LoginT R:003-1", "Log.txt")
					Exit Do
				ElseIf InStr(html, "btn-logout") <> False Then
					DebugPrint("ClassGmoE::LoginT R:003-2", "Log.txt")
					ReturnCd = 1
					GoTo endProc
				ElseIf m_option_timeout < sw.ElapsedMilliseconds Then
					DebugPrint("ClassGmoE::LoginT R:003-3", "Log.txt")
                    DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", MsgBoxStyle.OkOnly, "")
                    mess = "失敗(Loginタイムアウト)"
					ReturnCd = -1
					GoTo endProc
                End If

                Await Sleep(m_option_sleep)

            Loop

            If CompareHTML(html, "j_username") = True Then
				' ログイン画面(j_username)
				If m_userid = "PASSKEY" And m_pass = "PASSKEY" Then
					Dim passkeySw As Stopwatch = New Stopwatch
					passkeySw.Restart()

					Dim passkeySpan As String

					Do
						' ExecuteScriptAsync returns the script's last value JSON-encoded, so the
						' quotes are stripped before comparing. A null offsetParent is treated as
						' a hidden button.
						passkeySpan = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('#authenticatePasskey');if(e===null){'notfound';}else if(e.disabled || e.offsetParent===null){'disabled';}else{'ready';}")

						If Replace(passkeySpan, """", "", 1, -1, CompareMethod.Text) = "ready" Then
							' The button state is checked again inside the clicking script because
							' it can change between the two calls. If the click fails, the outer
							' loop retries until the timeout.
							Dim passkeyClick As String = Await view2.ExecuteScriptAsync("var e=document.querySelector('#authenticatePasskey');if(e===null || e.disabled || e.offsetParent===null){'unavailable';}else{e.click();'clicked';}")

							If Replace(passkeyClick, """", "", 1, -1, CompareMethod.Text) = "clicked" Then
								Exit Do
							End If
						End If

						If m_option_timeout < passkeySw.ElapsedMilliseconds Then
							mess = "失敗(パスキーログインボタン未準備)"
							DebugMsgBox("パスキーログインボタンを確認できません。しばらく待ってから再度お試しください。", MsgBoxStyle.OkOnly, "")
							ReturnCd = -1
							GoTo endProc
						End If

						Await Sleep(m_option_sleep)
					Loop

					' After the click, a fixed wait of 180000 ms replaces m_option_timeout, giving
					' the user time to complete the passkey prompt.
					passkeySw.Restart()
					Do
						html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

						If InStr(html, "btn-logout") <> 0 Then
							ReturnCd = 1
							GoTo endProc
						ElseIf passkeySw.ElapsedMilliseconds > 180000 Then ' 180秒=3分
							mess = "失敗(パスキー認証タイムアウト)"
							DebugMsgBox("パスキー認証が3分以内に完了しませんでした。認証を確認してから再度お試しください。", MsgBoxStyle.OkOnly, "")
							ReturnCd = -1
							GoTo endProc
						End If

						Await Sleep(m_option_sleep)
					Loop
				Else
					' The value is escaped because it is spliced into a single-quoted JavaScript
					' literal. The input and change events let the page's own scripts see the new
					' value.
					Await view2.ExecuteScriptAsync("var e=document.querySelector('#j_username');e.value='" & EscapeJavaScriptString(m_userid) & "';e.dispatchEvent(new Event('input',{bubbles:true}));e.dispatchEvent(new Event('change',{bubbles:true}));")
					Await view2.ExecuteScriptAsync("var e=document.querySelector('#j_password');e.value='" & EscapeJavaScriptString(m_pass) & "';e.dispatchEvent(new Event('input',{bubbles:true}));e.dispatchEvent(new Event('change',{bubbles:true}));")

					' The script returns 'notfound', 'disabled' or 'clicked'. Any result other
					' than 'clicked' is logged and ends the login as a failure.
					Dim loginButtonResult As String = Await view2.ExecuteScriptAsync("var e=document.querySelector('#formSubmit');if(e===null){'notfound';}else if(e.disabled){'disabled';}else{e.click();'clicked';}")
					loginButtonResult = Replace(loginButtonResult, """", "", 1, -1, CompareMethod.Text)

					If loginButtonResult <> "clicked" Then
						DebugPrint("ClassGmoE::LoginT R:003-loginbutton " & loginButtonResult, "Log.txt")
						mess = "失敗(ログインボタンを押せません)"
						DebugMsgBox("ログイン画面の準備が完了していません。しばらく待ってから再度お試しください。", MsgBoxStyle.OkOnly, "")
						ReturnCd = -1
						GoTo endProc
					End If

					Await EdgeComplete(確認文, 0, 0)

					' This loop can exit only when a logout button appears. The other outcomes it
					' detects are a timeout, a wrong-credentials message, or an unread-notice page
					' that requires agreement.
					Do
						html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

						If InStr(html, "btn-logout", CompareMethod.Text) <> False Then
							DebugPrint("ClassGmoE::LoginT R:003-3", "Log.txt")
							Exit Do
						ElseIf m_option_timeout < sw.ElapsedMilliseconds Then
							DebugPrint("ClassGmoE::LoginT R:003-4", "Log.txt")
                            DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", MsgBoxStyle.OkOnly, "")
                            mess = "失敗(Loginタイムアウト)"
							ReturnCd = -1
							GoTo endProc
                        ElseIf InStr(html, "ユーザーネーム又はパスワードが正しくありません") > 0 Then
							mess = "失敗(Login認証エラー)"
							DebugMsgBox("ユーザーネーム又はパスワードが正しくありません。ご確認の上、再度お試し下さい。", MsgBoxStyle.OkOnly, "")
							ReturnCd = -1
							GoTo endProc
						ElseIf InStr(html, "ご確認をお願いいたします") > 0 Then
							mess = "失敗(未読の重要なお知らせあり)"
							DebugMsgBox("契約締結前交付書面等の同意が必要です。ご確認の上、再度お試し下さい。", MsgBoxStyle.OkOnly, "")
							ReturnCd = -1
							GoTo endProc
						End If
					Loop

					If InStr(html, "btn-logout") = False Then
						mess = "システムエラー(ログイン)"
						DebugMsgBox("何らかの原因でログインに失敗しました。ご確認の上、再度お試し下さい。", MsgBoxStyle.OkOnly, "")
						ReturnCd = -1
						GoTo endProc
					End If

					ReturnCd = 1
                End If
			Else
				' A page that has neither the login field nor "logout" is reported as possible
				' maintenance.
				If InStr(html, "logout", CompareMethod.Text) = False Then
					mess = "失敗(メンテナンス中の可能性あり)"
					ReturnCd = -1
				End If
			End If
		Catch ex As Exception
			DebugPrint("ClassGmoE::LoginT R:0040", "Log.txt")
			ReturnCd = -2
			mess = "システムエラー(" & ex.Message & ")"
			DebugMsgBox(mess & "が発生しました。再度お試し下さい。", MsgBoxStyle.OkOnly, "")
			GoTo endProc
		End Try

endProc:

		DebugPrint("ClassGmoE::LoginT R:005", "Log.txt")

		' FinishSWL is set to 1 on every path, success or failure.
		FinishSWL = 1

	End Function

End Class
