' Cancels open orders on the broker's web pages shown in the WebView2 control by driving those
' pages as a user would. It first decides whether a session is already live from the page HTML and
' address, confirms it by opening My Page, and calls LoginT otherwise. Then, for each order list
' chosen by aMode (cash stock, margin, odd-lot), it repeatedly opens the list, clicks the first
' cancel link, enters the order password and submits, until no cancel link remains. Failures set
' result and mess and jump to EXIT_SUB, where FinishSW is set to 1.
Option Strict Off
Option Explicit On

Imports System.Threading

Partial Public Class ClassKabucomE2
    Inherits ClassBase
    Implements IClassKabucomE2

    '全注文キャンセル非同期
    Async Function OrderAllCancelT(aMode As Integer) As Task
        DebugPrint("ClassKabucomE2::OrderAllCancelT R:001", "Log.txt")
        ' login_flg starts at 0 (not logged in); it becomes 1 only when the current page passes
        ' both checks below, and drops back to 0 if My Page lacks the SearchWord marker.
        Dim login_flg As Integer
        ' When AssignForm returns True the browser is initialized before use; otherwise the
        ' existing view2 is used as is.
        If AssignForm("三菱UFJ eスマート証券", ClassKabucomE2.m_userid, ClassKabucomE2.m_pass, ClassKabucomE2.m_meigi, Me) Then
            Await InitializeAsync()
        End If

        Dim s2 As String
        s2 = ""

        Try
            If Form.Visible = True Then
                DebugPrint("ClassKabucomE2::OrderAllCancelT R:002", "Log.txt")
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                s2 = view2.CoreWebView2.Source
                ' Both conditions must hold: the page is not the login screen and its address is
                ' on the broker's domain.
                If InStr(html, "お客様ログイン画面", CompareMethod.Text) = 0 And InStr(s2, ".kabu.co.jp/", CompareMethod.Text) > 0 Then
                    login_flg = 1
                End If
            End If
            If login_flg = 1 Then
                DebugPrint("ClassKabucomE2::OrderAllCancelT R:003", "Log.txt")
                Await DispatchByHTML("a", "マイページ", 1)
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
                html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))

                ' A My Page without the SearchWord marker is taken as an expired session, which
                ' forces the login below.
                If InStr(html, "SearchWord", CompareMethod.Text) = 0 Then
                    login_flg = 0
                End If
            End If
            If login_flg = 0 Then
                DebugPrint("ClassKabucomE2::OrderAllCancelT R:004", "Log.txt")
                Await LoginT()
                ' ReturnCd 8, 9 or -1 after LoginT ends the run with result -2; both branches
                ' behave the same.
                If ReturnCd = 8 Then
                    result = -2
                    GoTo EXIT_SUB
                End If
                If ReturnCd = 9 Or ReturnCd = -1 Then
                    result = -2
                    GoTo EXIT_SUB
                End If
                'タブレベルメニュー呼び出し待ち
                Await Sleep(m_option_sleep)
            End If
            ' Ends the run with result -2 when AbortIfTabMenuMode reports True.
            If Await AbortIfTabMenuMode() Then
                result = -2
                GoTo EXIT_SUB
            End If

            ' i selects the order list: 0 cash stock, 1 margin, 2 odd-lot. aMode 1, 2 and 4 keep
            ' only i=0, 1 and 2 respectively; for example aMode=2 skips i=0 and i=2. Any other
            ' aMode, such as 3, processes all three lists.
            For i As Integer = 0 To 2
                If (i = 0 And (aMode = 2 Or aMode = 4)) Then
                    DebugPrint("ClassKabucomE2::OrderAllCancelT R:0051", "Log.txt")
                    GoTo Continue_For
                End If
                If (i = 1 And (aMode = 1 Or aMode = 4)) Then
                    DebugPrint("ClassKabucomE2::OrderAllCancelT R:0052", "Log.txt")
                    GoTo Continue_For
                End If
                If (i = 2 And (aMode = 1 Or aMode = 2)) Then
                    DebugPrint("ClassKabucomE2::OrderAllCancelT R:0053", "Log.txt")
                    GoTo Continue_For
                End If

                ' Cancels one order per pass; the loop has no exit condition of its own and is
                ' left only through GoTo, normally when no cancel link remains.
                Do
                    DebugPrint("ClassKabucomE2::OrderAllCancelT R:006", "Log.txt")
                    s2 = view2.CoreWebView2.Source

                    ' The part of the current address returned by cutoff becomes the prefix placed
                    ' before the domain and path appended below.
                    s2 = cutoff(s2, "", "kabu.co.jp", 1, 0, 0)

                    If i = 0 Then
                        DebugPrint("ClassKabucomE2::OrderAllCancelT R:0071", "Log.txt")
                        view2.CoreWebView2.Navigate(s2 & "kabu.co.jp/ap/PC/Stocks/Stock/OrderStatus/OrderSelectList")
                        Await EdgeComplete("訂正・取消", 0, 0)
                    ElseIf i = 1 Then
                        DebugPrint("ClassKabucomE2::OrderAllCancelT R:0072", "Log.txt")
                        view2.CoreWebView2.Navigate(s2 & "kabu.co.jp/ap/PC/Stocks/Margin/OrderStatus/OrderSelectList")
                        Await EdgeComplete("訂正・取消", 0, 0)
                    ElseIf i = 2 Then
                        DebugPrint("ClassKabucomE2::OrderAllCancelT R:0073", "Log.txt")
                        view2.CoreWebView2.Navigate(s2 & "kabu.co.jp/ap/PC/Stocks/Petit/OrderStatus/OrderSelectList")
                        Await EdgeComplete("プチ株（単元未満株）取消", 0, 0)
                    End If
                    Await Sleep(m_option_sleep)
                    ' ReturnCd 8 after navigation is treated as a likely maintenance window
                    ' (result -2 with a message box), and 9 as a timeout (result 0 with mess set).
                    If ReturnCd = 8 Then
                        result = -2
                        DebugMsgBox("注文訂正・取消画面に移動できません。メンテナンス時間の可能性があります。処理を中断します。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                        GoTo EXIT_SUB
                    End If
                    If ReturnCd = 9 Then
                        result = 0
                        mess = "TimeOut(注文訂正・取消画面表示)"
                        GoTo EXIT_SUB
                    End If

                    DebugPrint("ClassKabucomE2::OrderAllCancelT R:008", "Log.txt")
                    ' Clicks the first cancel link in the list; stat 0 means none was found, so
                    ' this list is finished.
                    Await DispatchByHTML("a", "*alt=取消*", 1)
                    If stat = 0 Then
                        DebugPrint("ClassKabucomE2::OrderAllCancelT R:0081", "Log.txt")
                        ' Returns to My Page first; GoTo Continue_For then leaves the Do loop and
                        ' advances i to the next list.
                        Await DispatchByHTML("a", "*マイページ*", 1)
                        Await EdgeComplete(確認文, 0, 0)
                        Await Sleep(m_option_sleep)
                        GoTo Continue_For
                    End If

                    Await EdgeComplete(確認文, 0, 0)
                    Await Sleep(m_option_sleep)

                    ' A failed password entry ends the whole run with result 0.
                    If Await SetOrderPasswordAsync("InputModel.PasswordForm.Password") = False Then
                        result = 0
                        GoTo EXIT_SUB
                    End If

                    DebugPrint("ClassKabucomE2::OrderAllCancelT R:009", "Log.txt")
                    ' Submits the cancel form through a synthetic click on the input named B3; a
                    ' page showing a receipt number counts as success.
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input[name=""B3""]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await EdgeComplete("受付番号", 0, 0)
                    Await Sleep(m_option_sleep)
                    If ReturnCd = 8 Then
                        DebugPrint("ClassKabucomE2::OrderAllCancelT R:091", "Log.txt")
                        result = -2
                        DebugMsgBox("失敗(取消処理)", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                        GoTo EXIT_SUB
                    End If
                    If ReturnCd = 9 Then
                        DebugPrint("ClassKabucomE2::OrderAllCancelT R:0092", "Log.txt")
                        result = 0
                        mess = "TimeOut(取消処理)"
                        GoTo EXIT_SUB
                    End If
                    ' Back to My Page so the next pass reloads the list and picks the next
                    ' remaining order.
                    Await DispatchByHTML("a", "マイページ", 1)
                    Await EdgeComplete(確認文, 0, 0)
                    Await Sleep(m_option_sleep)
                Loop
Continue_For:
            Next i

        Catch ex As System.Exception
            DebugPrint("ClassKabucomE2::OrderAllCancelT R:099", "Log.txt")
            ' Any exception is recorded as ReturnCd 8 with a message from HandleOrderException,
            ' then execution falls through to EXIT_SUB.
            ReturnCd = 8
            mess = HandleOrderException("OrderAllCancelT", "注文取消処理", ex, True, True)
        End Try
EXIT_SUB:
        DebugPrint("ClassKabucomE2::OrderAllCancelT R:010", "Log.txt")
        ' FinishSW is set to 1 on every path that reaches this label, whether the run succeeded or
        ' failed.
        Me.FinishSW = 1
        Return
    End Function


End Class
