' Reads the buying-power amount from the brokerage site in the WebView2 control and leaves it in
' mess, or an error text in errmess. When the form is visible, the page lacks the login-link text
' and the URL is on sbisec.co.jp, it walks the global and domestic menus to the order-entry page.
' If that check or that page fails, it calls LoginT and repeats the menu route. Each scripted
' click is followed by EdgeComplete and a Sleep of m_option_sleep so that the next script sees the
' loaded page. Every path, errors included, reaches err_end and sets FinishSW to 1.
Option Compare Text

Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core

Partial Public Class ClassSbiE
    Inherits ClassBase
    Implements IClassSbiE


    '-----------------------------------------------------------------------------
    ' 買付余力取得
    '-----------------------------------------------------------------------------
    Public Async Function GetBuyingPowerT() As Task

        Dim i As Integer
        Dim buff As String
        Dim max_i As Integer

        Try

            DebugPrint("ClassSbiE::GetBuyingPowerT R:000-1", "Log.txt")

            ' 未ログインならログインする
            Dim set_flg As Integer = 0

            ' The session check runs only while the form is visible; otherwise set_flg stays 0 and
            ' the login branch runs.
            If Form.Visible Then

                DebugPrint("ClassSbiE::GetBuyingPowerT R:000-1-E", "Log.txt")

                buff = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                Dim base_url As String = view2.CoreWebView2.Source
                ' Both conditions must hold: no login-link text in the body, and a source URL
                ' containing the site's domain.
                If (InStr(buff, "お客様サイトへログイン", vbTextCompare) = 0) And (InStr(base_url, "sbisec.co.jp", vbTextCompare) > 0) Then
                    set_flg = 1
                End If
            End If

            If set_flg = 1 Then

                DebugPrint("ClassSbiE::GetBuyingPowerT R:000-02", "Log.txt")
                ' The optional chaining makes a missing element a no-op instead of a script error.
                Await view2.ExecuteScriptAsync("document.querySelector('#home-global-nav')?.click();")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)

                DebugPrint("ClassSbiE::GetBuyingPowerT R:000-02-01", "Log.txt")
                Await view2.ExecuteScriptAsync("const targetLink = document.querySelector('a#domestic-global-nav'); if (targetLink) { targetLink.click(); } else { console.error('Element with id """ & "domestic-global-nav" & """ not found.'); }")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)

                DebugPrint("ClassSbiE::GetBuyingPowerT R:000-02-02", "Log.txt")
                Await view2.ExecuteScriptAsync("document.querySelector('ul#domestic-local-nav a[href*=""WPLETstT001Control""]').click();")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)


                ' 「注文入力」ページに来たかチェックする。例外発生チェック用
                buff = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                ' Missing the order-entry text resets set_flg to 0 so the login branch below runs;
                ' 1 skips it.
                If InStr(buff, "注文入力", vbTextCompare) = 0 Then
                    set_flg = 0
                Else
                    set_flg = 1
                End If
            End If

            ' 未ログイン時の処理
            If set_flg = 0 Then
                DebugPrint("ClassSbiE::GetBuyingPowerT R:000-4", "Log.txt")
                Await LoginT()
                ' ReturnCd -1 aborts with Result -2 and jumps straight to err_end, leaving mess
                ' untouched.
                If ReturnCd = -1 Then Result = -2 : GoTo err_end

                If ReturnCd = 8 Then
                    ' エラー
                    mess = errmess
                    Result = -2
                    GoTo err_end
                ElseIf ReturnCd = 9 Then
                    mess = "失敗(IE TimeOut)"
                    Result = -2
                    GoTo err_end
                End If

                Await Sleep(m_option_sleep)

                DebugPrint("ClassSbiE::OrderAllCancelT R:000-04-01", "Log.txt")
                ' This repeats the menu route from the logged-in branch, but without the home-nav
                ' click first.
                Await view2.ExecuteScriptAsync("document.querySelector('#domestic-global-nav').click();")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)

                DebugPrint("ClassSbiE::OrderAllCancelT R:000-04-02", "Log.txt")
                Await view2.ExecuteScriptAsync("document.querySelector('ul#domestic-local-nav a[href*=""WPLETstT001Control""]').click();")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)

            End If

            ' 特定サイトへのリンク
            DebugPrint("ClassSbiE::GetBuyingPowerT R:001", "Log.txt")
            mess = ""
            ' This is cleared so that a successful run leaves no earlier error text.
            errmess = ""

            ' A synthetic non-bubbling click is dispatched to the image's parent element, not to
            ' the image itself.
            Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""" & "口座管理" & """]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Await EdgeComplete(確認文, 0, 0)
            Await Sleep(m_option_sleep)

            DebugPrint("ClassSbiE::GetBuyingPowerT R:002", "Log.txt")
            Await view2.ExecuteScriptAsync("e=document.querySelector('area[alt=""" & "買付余力" & """]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Await EdgeComplete(確認文, 0, 0)
            Await Sleep(m_option_sleep)

            DebugPrint("ClassSbiE::GetBuyingPowerT R:003", "Log.txt")
            ' ExecuteScriptAsync returns the result as JSON, so a numeric length comes back as
            ' plain digits that CInt accepts.
            max_i = CInt(Await view2.ExecuteScriptAsync("document.getElementsByTagName('" & "td" & "').length;"))
            For i = 0 To max_i - 1
                txt = Await view2.ExecuteScriptAsync("document.getElementsByTagName('" & "td" & "')[" & i & "].innerText;")
                ' innerText comes back JSON-quoted, so quotes are stripped before the first five
                ' characters are compared; Option Compare Text governs this comparison.
                If Left(Replace(Trim(txt), """", ""), 5) = "必要精算額" Then
                    ' The amount is read from the cell nine positions after the label; for
                    ' example, a label at index 40 reads index 49.
                    txt = Await view2.ExecuteScriptAsync("document.getElementsByTagName('" & "td" & "')[" & (i + 9) & "].innerText;")
                    ' This removes the JSON quotes and the escaped newline sequences, which arrive
                    ' as a literal backslash-n.
                    txt = Replace(Replace(txt, """", ""), "\n", "")
                    Exit For
                End If
            Next

            mess = txt

        Catch ex As Exception
            DebugPrint("ClassSbiE::GetBuyingPowerT R:007", "Log.txt")
            mess = ""
            ' mess is cleared and the exception text goes to errmess; execution then falls through
            ' to err_end.
            errmess = "システムエラー(" & ex.Message & ")"
        End Try

' This label is reached by normal completion, by the Catch block and by each GoTo.
err_end:
        ' 正常終了
        FinishSW = 1

    End Function
End Class
