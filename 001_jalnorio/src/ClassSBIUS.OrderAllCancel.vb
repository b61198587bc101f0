' Cancels open orders listed on the brokerage's order inquiry pages by driving the WebView2
' browser form. OrderAllCancelT first makes sure the session is logged in and foreign-trade
' authenticated. It then walks the paged order list collecting cancel links, and opens each link
' to enter the trading PIN, pass extra authentication and submit the cancellation. Outcome is
' reported through the shared fields ReturnCd, result and mess, and FinishSW is set to 1 when the
' routine ends.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Web.HttpUtility

Partial Public Class ClassSBIUS
    Inherits ClassBase

    ''' <summary>
    ''' aMode is only forwarded to GetOrderCancelHrefsAsync, which decides which links are gathered.
    ''' </summary>
    Public Async Function OrderAllCancelT(aMode As Integer) As Task

        Dim wkHrefList As New List(Of String)

        DebugPrint("OrderAllCancelT R:000", "Log.txt")

        ' The browser is initialized only when AssignForm returns True, but the form is activated
        ' either way so later SendKeys input reaches it.
        If AssignForm("SBI", m_userid, m_pass, m_meigi, Me) = True Then
            Await InitializeAsync()
        End If
        Form.Activate()

        Try

            ' The Do ... Loop While False body runs exactly once, and failures leave it through
            ' GoTo PROC_EXIT.
            Do
                Dim loggedIn As Integer = 0
                ' loggedIn stays 0 while the form is hidden, which forces a fresh login.
                If Form.Visible = True Then

                    Dim str_html As String = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                    Dim str_source As String = view2.CoreWebView2.Source

                    If IsSbiLoggedInHtml(str_source, str_html) = True Then
                        loggedIn = 1
                    End If
                End If

                If loggedIn = 0 Then
                    Await LoginT()
                    ' After LoginT, ReturnCd values -1, 8 and 9 all end the run with result -2; 8
                    ' copies errmess into mess and 9 reports a timeout.
                    If ReturnCd = -1 Then result = -2 : GoTo PROC_EXIT
                    If ReturnCd = 8 Then
                        mess = "失敗(" & errmess & ")"
                        result = -2
                        GoTo PROC_EXIT
                    ElseIf ReturnCd = 9 Then
                        mess = "失敗(IE TimeOut)"
                        result = -2
                        GoTo PROC_EXIT
                    End If

                    System.Threading.Thread.Sleep(m_option_sleep)
                End If

                Dim authed = Await EnsureForeignTradeAuthAsync()
                If authed = False Then
                    result = -2
                    GoTo PROC_EXIT
                End If

                System.Threading.Thread.Sleep(m_option_sleep)
                view2.CoreWebView2.Navigate(SBIUS_ORDER_REFER_URL)
                Await EdgeComplete(確認文, 0, 0)

                System.Threading.Thread.Sleep(m_option_sleep)
                ' These navigation failures set mess but leave result unchanged.
                If ReturnCd = 8 Then
                    mess = "失敗(注文照会/取消･訂正画面表示)"
                    GoTo PROC_EXIT
                ElseIf ReturnCd = 9 Then
                    mess = "TimeOut(注文照会/取消･訂正画面表示)"
                    GoTo PROC_EXIT
                End If

                DebugPrint("OrderAllCancelT R:001", "Log.txt")

                Dim aHTML As String = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
                ' Any of these page texts means there are no open orders or the query found
                ' nothing, so the routine exits with nothing to cancel.
                If InStr(aHTML, "現在、お客様の株式未約定注文はございません", CompareMethod.Text) > 0 _
              Or InStr(aHTML, "指定された条件での注文履歴は見つかりませんでした", CompareMethod.Text) > 0 _
              Or InStr(aHTML, "再度条件をご入力ください", CompareMethod.Text) > 0 Then
                    GoTo PROC_EXIT
                End If


                ' Collects links page by page until ClickNextOrderReferPageAsync reports that
                ' there is no next page.
                Do

                    ' 改行ごとに分けてリストに追加
                    For Each s In Split(Await GetOrderCancelHrefsAsync(aMode), vbCrLf)
                        If Trim(s) <> "" Then
                            ' Links are trimmed and deduplicated, so a link that appears on two
                            ' pages is visited once.
                            If Not wkHrefList.Contains(Trim(s)) Then
                                wkHrefList.Add(Trim(s))
                            End If
                        End If
                    Next

                    '次ページがない場合ループを抜ける
                    If Await ClickNextOrderReferPageAsync() = False Then Exit Do

                    Await EdgeComplete(確認文, 20000, 0)

                    System.Threading.Thread.Sleep(m_option_sleep)
                    DebugPrint("OrderAllCancelT R:002", "Log.txt")

                Loop

            Loop While False

            ' 画面遷移処理ループ
            For Each s In wkHrefList

                view2.CoreWebView2.Navigate(s)
                ' Each cancel page must show the trading password prompt before the PIN is typed.
                Await EdgeComplete("取引パスワード", 0, 0)
                If ReturnCd = 8 Then
                    mess = "失敗(注文取消画面表示)"
                    GoTo PROC_EXIT
                ElseIf ReturnCd = 9 Then
                    mess = "TimeOut(注文取消画面表示)"
                    GoTo PROC_EXIT
                End If

                System.Threading.Thread.Sleep(m_option_sleep)
                Call Form.Activate()

                ' The password input is focused first because SendKeys types into whatever element
                ' has focus.
                Await view2.ExecuteScriptAsync("e=document.querySelector('input#trade-password');e.focus();")
                ' SendKeys treats + ^ % ~ ( ) { } [ ] as commands, so each one is wrapped in
                ' braces to be typed literally, e.g. a+b becomes a{+}b.
                SendKeys.SendWait(System.Text.RegularExpressions.Regex.Replace(m_pin, "[+^%~(){}\[\]]", "{$0}"))

                System.Threading.Thread.Sleep(m_option_sleep)
                ' 確認/注文ボタンクリック
                Await view2.ExecuteScriptAsync("document.querySelector('button#password-button').click();")

                System.Threading.Thread.Sleep(m_option_sleep)
                Dim TradeAuthResult = Await WaitTradeAdditionalAuthAsync("OrderAllCancelT")

                If TradeAuthResult = False Then
                    result = -2
                    GoTo PROC_EXIT
                End If

                Await EdgeComplete(確認文, 0, 0)

                System.Threading.Thread.Sleep(m_option_sleep)

                ' The final submit is clicked only when ClickOrderCancelSubmitAsync finds it, and
                ' only then is the next page awaited.
                If Await ClickOrderCancelSubmitAsync() Then
                    Await EdgeComplete(確認文, 20000, 0)
                    System.Threading.Thread.Sleep(m_option_sleep)
                End If

                DebugPrint("OrderAllCancelT R:003", "Log.txt")

            Next

        Catch ex As Exception
            DebugPrint("OrderAllCancelT R:999", "Log.txt")
            ' Any exception sets ReturnCd to 8, takes mess from HandleOrderException and falls
            ' through to PROC_EXIT.
            ReturnCd = 8
            mess = HandleOrderException("OrderAllCancelT", "注文取消処理", ex, True, True)
        End Try

PROC_EXIT:

        DebugPrint("OrderAllCancelT R:900", "Log.txt")

        ' Reached on every path, including after an exception, so FinishSW marks that the run is
        ' over.
        FinishSW = 1

    End Function


End Class
