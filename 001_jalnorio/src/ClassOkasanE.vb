' Drives an embedded WebView2 browser through the brokerage site's login. It registers the account
' with the host form, checks whether a session is already logged in, loads the login page, fills
' in and submits the credentials, waits while the user finishes any extra authentication by hand,
' and then opens the trading page. Page state is read by pulling the body's outer HTML through
' script and searching it for marker text. After each EdgeComplete wait, ReturnCd is read as 8 for
' a system error or 9 for a timeout, mess carries the text result, and FinishSWL is set to 1 at
' the common exit.
Option Compare Text
Option Strict Off
Imports Microsoft.Web.WebView2.Core
Imports System.Threading
Imports System.Security.Cryptography
Imports Newtonsoft.Json

Partial Public Class ClassOkasanE
    Inherits ClassBase

    ' ログイン処理
    Public Async Function LoginT() As Task

        ' If the form cannot be assigned for this account, the WebView2 initialisation is skipped.
        If jalnorio.AssignForm("岡三", ClassOkasanE.m_userid, ClassOkasanE.m_pass, ClassOkasanE.m_meigi, Me) = False Then
            GoTo LoginT_ERR
        End If

        Await InitializeAsync()

LoginT_ERR:

        DebugPrint("ClassOkasanE::LoginT R:000", "Log.txt")

        ' Defaults to success; later branches overwrite mess, and ReturnCd where needed, only on
        ' failure.
        mess = "成功"
        ReturnCd = 1

        ' When the form is already shown, a page on the site that has a logout button means the
        ' session is live, so the login steps are skipped with ReturnCd 1.
        If Form.Visible = True Then

            Dim resp As Object = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")     'JSスクリプトを実行する

            If InStr(view2.CoreWebView2.Source, "okasan-online.co.jp") <> 0 _
                And CompareHTML(resp, "btn_logout") = True Then

                ReturnCd = 1
                GoTo LoginT_END

            End If

        End If

        Dim url As Object = "https://trading.okasan-online.co.jp/web/cmnGenInvTopAction.do"

        Try

            DebugPrint("ClassOkasanE::LoginT R:002", "Log.txt")

            Await view2.EnsureCoreWebView2Async()

            view2.CoreWebView2.Navigate(CStr(url))

            Await jalnorio.EdgeComplete("", 0, 0)

            ' Thread.Sleep blocks the calling thread for the configured pause, unlike the awaited
            ' Sleep used in the authentication loop.
            System.Threading.Thread.Sleep(m_option_sleep)

            DebugPrint("ClassOkasanE::LoginT R:003" & ReturnCd & " " & tm, "Log.txt")

            If ReturnCd = 8 Then
                DebugMsgBox("ログイン画面表示でシステムエラーが発生しました。接続リセットをお試しください。", MsgBoxStyle.Critical Or &H40000, "")
                mess = "システムエラー(ログイン画面表示)"
                GoTo LoginT_END
            ElseIf ReturnCd = 9 Then
                DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", MsgBoxStyle.OkOnly, "")
                mess = "失敗(Loginタイムアウト)"
                ReturnCd = -1
                GoTo LoginT_END
            End If

            DebugPrint("ClassOkasanE::LoginT R:004", "Log.txt")

            ' The stopwatch bounds the polling loop below: with m_option_timeout at 30000, the
            ' loop gives up once more than 30000 ms pass without the user-ID field or the
            ' maintenance notice appearing.
            Dim sw As New Stopwatch   'ストップウォッチ開始
            sw.Restart()

            Dim p As Object = 0

            ' Re-reads the body with no pause between reads until one of the two markers shows up.
            Do

                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")     'JSスクリプトを実行する

                If InStr(html, "loginTuskLoginId") <> 0 Then
                    DebugPrint("ClassOkasanE::LoginT R:004-1", "Log.txt")
                    Exit Do

                ElseIf InStr(html, "ただいまシステムメンテナンスを行っております") > 0 Then

                    DebugMsgBox("システムメンテナンス中です。処理を中断します。", MsgBoxStyle.Critical Or &H40000, "")
                    mess = "失敗(システムメンテナンス中)"
                    GoTo LoginT_END

                End If

                If m_option_timeout < sw.ElapsedMilliseconds Then
                    DebugPrint("ClassOkasanE::LoginT R:004-2", "Log.txt")
                    DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", MsgBoxStyle.OkOnly, "")
                    mess = "失敗(Loginタイムアウト)"
                    ReturnCd = -1
                    GoTo LoginT_END
                End If

            Loop


            If CompareHTML(html, "loginTuskLoginId") = True Then

                DebugPrint("ClassOkasanE::LoginT R:005", "Log.txt")

                ' Under Option Compare Text these comparisons ignore case, so a stored value of
                ' "passkey" is rejected too; empty credentials are rejected the same way.
                If (m_userid = "PASSKEY" And m_pass = "PASSKEY") Or (m_userid = "" And m_pass = "") Then

                    DebugMsgBox("パスキー非対応です。ログイン情報シートでパスキーを使わない設定にして再度お試しください。", MsgBoxStyle.OkOnly, "")
                    mess = "失敗(パスキー非対応)"
                    ReturnCd = -1
                    GoTo LoginT_END

                End If

                ' JsonConvert.SerializeObject turns the value into a quoted JavaScript string
                ' literal with quotes and backslashes escaped, so the credential stays inside the
                ' assignment.
                Await view2.ExecuteScriptAsync("document.getElementsByName('loginTuskLoginId')[0].value=" & JsonConvert.SerializeObject(m_userid) & ";")

                Await view2.ExecuteScriptAsync("document.getElementsByName('gnziLoginPswd')[0].value=" & JsonConvert.SerializeObject(m_pass) & ";")

                ' Dispatches a synthetic click that does not bubble but can be cancelled on the
                ' first element named buttonLogin.
                Await view2.ExecuteScriptAsync(
                             "e=document.getElementsByName('buttonLogin')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Await EdgeComplete("", 0, 0)

                System.Threading.Thread.Sleep(m_option_sleep)

                DebugPrint("ClassOkasanE::LoginT R:006 " & ReturnCd, "Log.txt")

                If ReturnCd = 9 Then
                    DebugMsgBox("ログイン処理でタイムアウトが発生しました。接続リセットをお試しください。", MsgBoxStyle.Critical Or &H40000, "")
                    mess = "Timeout(ログイン)"
                    GoTo LoginT_END
                ElseIf ReturnCd = 8 Then
                    ' On error the page is read again to tell a rejected ID or PIN, shown by the
                    ' login prompt still being there, from any other failure.
                    html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")     'JSスクリプトを実行する
                    If InStr(html, "ユーザID、暗証番号をご入力のうえ、「ログイン」ボタンを押してください") > 0 Then
                        DebugMsgBox("ユーザーID又は暗証番号が正しくありません。処理を中断します。", MsgBoxStyle.Critical Or &H40000, "")
                        mess = "失敗(Login認証エラー)"
                    Else
                        DebugMsgBox("ログイン処理でシステムエラーが発生しました。接続リセットをお試しください。", MsgBoxStyle.Critical Or &H40000, "")
                        mess = "システムエラー(ログイン)"
                    End If
                    GoTo LoginT_END
                End If

                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")     'JSスクリプトを実行する

                'ここから追加認証
                If (InStr(html, "認証キー", CompareMethod.Text) <> 0) And (InStr(html, "送信", CompareMethod.Text) <> 0) Then

                    DebugPrint("ClassOkasanE::LoginT R:006-1" & ReturnCd, "Log.txt")
                    DebugMsgBox("恐れ入りますがこのダイアログを閉じてから、ログイン追加認証を手作業でお願い致します。", MsgBoxStyle.OkOnly, "")

                    Do
                        Try

                            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")     'JSスクリプトを実行する
                            If (InStr(html, "認証キー", CompareMethod.Text) <> 0) And (InStr(html, "送信", CompareMethod.Text) <> 0) Then
                                Await Sleep(m_option_sleep)
                            Else
                                Await Sleep(m_option_sleep)
                                ' FinishEdgeEnvResult is set to 1 only after the authentication
                                ' page has gone.
                                FinishEdgeEnvResult = 1
                                Exit Do
                            End If
                        Catch ex As Exception
                            DebugPrint("ClassOkasanE::LoginT R:006-2" & ReturnCd, "Log.txt")
                            GoTo LoginT_ERR
                        End Try

                    Loop
                End If

                ' Clicks the element named buttonOK on the page reached after login, then waits
                ' for text marking the top page.
                Await view2.ExecuteScriptAsync(
                             "var e=document.getElementsByName('buttonOK')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Await EdgeComplete("トップ", 0, 0)

                System.Threading.Thread.Sleep(m_option_sleep)

                DebugPrint("ClassOkasanE::LoginT R:007 " & ReturnCd, "Log.txt")


            End If

            ' Clicks the link titled "取引" (trading) and waits until the cash buy order page
            ' appears.
            Await view2.ExecuteScriptAsync("document.querySelector('a[title=""取引""]').click();")
            Await EdgeComplete("現物買注文", 0, 0)

            System.Threading.Thread.Sleep(m_option_sleep)

            DebugPrint("ClassOkasanE::LoginT R:008 " & ReturnCd, "Log.txt")

        Catch ex As Exception
            ' Any exception in the login steps is reported as a system error, with ReturnCd 8 and
            ' the exception text in mess.
            DebugMsgBox("ログイン処理でシステムエラーが発生しました。接続リセットをお試しください。", MsgBoxStyle.Critical Or &H40000, "")
            DebugPrint("ClassOkasanE::LoginT R:0040", "Log.txt")
            ReturnCd = 8
            mess = "システムエラー(" & ex.Message & ")"
        End Try

LoginT_END:

        ' Both order-list URLs are set at the common exit whether login succeeded or failed;
        ' margin and cash orders share the same list page.
        m_Shinyou_Url = "https://trading.okasan-online.co.jp/web/trdStkOdrLstAction.do"
        m_Genbutsu_Url = "https://trading.okasan-online.co.jp/web/trdStkOdrLstAction.do"

        DebugPrint("ClassOkasanE::LoginT R:009 " & mess, "Log.txt")

        ' FinishSWL is set last, after mess and the URLs are in place.
        FinishSWL = 1

    End Function

End Class
