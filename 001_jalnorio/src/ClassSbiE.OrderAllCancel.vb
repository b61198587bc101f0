' Cancels pending stock orders on the SBI web site by scripting the WebView2 control in view2,
' with aMode choosing which rows are cancelled. It first tries to reuse an open session by
' navigating to the trading page, and falls back to LoginT when no login is detected or the page
' lacks the order-entry text. It then opens the order inquiry page, parses the order table into
' arrays and walks the order rows. For each selected row it opens that row's cancel link, enters
' the trading PIN and submits. ReturnCd and errmess, set by the awaited helpers, decide when to
' stop, and every exit passes through Final, which sets FinishSW.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System
Imports System.Threading

Partial Public Class ClassSbiE
    Inherits ClassBase
    Implements IClassSbiE

    '========================================================================================
    '　機  能:すべて取消する    
    '　機  能:注文取消処理
    Public Async Function OrderAllCancelT(ByVal aMode As Integer) As Task

        Dim m As String
        Dim n As String
        Dim o As String
        Dim k As Integer
        ' Used as a 0/1 flag: first for "session reusable", then per row for "cancel this order".
        Dim log As Integer
        Dim ordnumber As String

        DebugPrint("ClassSbiE::OrderAllCancelT R:000", "Log.txt")

        Try

            If AssignForm("SBI", m_userid, m_pass, m_meigi, Me) Then
                '前処理
                Await InitializeAsync()
            End If
            DebugPrint("ClassSbiE::OrderAllCancelT R:000-1", "Log.txt")
            log = 0

            'XX画面判定
            If Form.Visible Then
                DebugPrint("ClassSbiE::OrderAllCancelT R:000-1-E", "Log.txt")
                ' The session counts as reusable only when the form is visible, the page body
                ' lacks the login prompt text and the current source address contains
                ' sbisec.co.jp.
                If InStr(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"), "お客様サイトへログイン", CompareMethod.Text) = 0 And
                    InStr(view2.CoreWebView2.Source, "sbisec.co.jp") > 0 Then
                    log = 1
                End If
            End If

            If log = 1 Then
                DebugPrint("ClassSbiE::OrderAllCancelT R:000-02", "Log.txt")
                Await view2.ExecuteScriptAsync("document.querySelector('#home-global-nav')?.click();")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)

                DebugPrint("ClassSbiE::OrderAllCancelT R:000-02-01", "Log.txt")
                Await view2.ExecuteScriptAsync("document.querySelector('#domestic-global-nav').click();")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)

                DebugPrint("ClassSbiE::OrderAllCancelT R:000-02-02", "Log.txt")
                Await view2.ExecuteScriptAsync("document.querySelector('ul#domestic-local-nav a[href*=""WPLETstT001Control""]').click();")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)

                ' Even with a live session, the trading page must show "注文入力"; otherwise log drops
                ' back to 0 and the full login below runs.
                If InStr(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;"), "注文入力") = 0 Then
                    log = 0
                Else
                    log = 1
                End If
            End If

            If log = 0 Then
                DebugPrint("ClassSbiE::OrderAllCancelT R:000-4", "Log.txt")
                '-1)ログイン
                'ログイン処理
                Await LoginT()
                ' Each failure code from LoginT sets result to -2 and skips all order handling.
                If ReturnCd = -1 Then result = -2 : GoTo Final
                If ReturnCd = 8 Then
                    mess = errmess
                    result = -2
                    GoTo Final
                ElseIf ReturnCd = 9 Then
                    mess = "失敗(IE TimeOut)"
                    result = -2
                    GoTo Final
                End If

                Await Sleep(m_option_sleep)

                DebugPrint("ClassSbiE::OrderAllCancelT R:000-04-01", "Log.txt")
                Await view2.ExecuteScriptAsync("document.querySelector('#domestic-global-nav').click();")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)

                DebugPrint("ClassSbiE::OrderAllCancelT R:000-04-02", "Log.txt")
                Await view2.ExecuteScriptAsync("document.querySelector('ul#domestic-local-nav a[href*=""WPLETstT001Control""]').click();")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
            End If

            DebugPrint("ClassSbiE::OrderAllCancelT R:001", "Log.txt")
            ' The order inquiry link is found by its visible text, and EdgeComplete waits until
            ' "未約定注文一覧" appears.
            Await view2.ExecuteScriptAsync("Array.from(document.querySelectorAll('a.slc-nav-link')).find(a=>a.textContent.trim().includes('注文照会　取消・訂正'))?.click();")
            Await EdgeComplete("未約定注文一覧", 0, 0)
            Thread.Sleep(m_option_sleep)

            ' The messages treat ReturnCd 8 as a failure and 9 as a timeout, and both end the run
            ' before any order is touched.
            If ReturnCd = 8 Then
                DebugPrint("ClassSbiE::OrderAllCancelT R:002", "Log.txt")
                mess = "失敗(注文照会/取消･訂正画面表示)"
                GoTo Final
            ElseIf ReturnCd = 9 Then
                DebugPrint("ClassSbiE::OrderAllCancelT R:003", "Log.txt")
                mess = "TimeOut(注文照会/取消･訂正画面表示)"
                GoTo Final
            End If

            DebugPrint("ClassSbiE::OrderAllCancelT R:004", "Log.txt")
            ' When the no-pending-orders message is present the method ends normally with mess
            ' unchanged.
            If InStr(ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")), "現在、お客様の株式未約定注文はございません", CompareMethod.Text) > 0 Then
                DebugPrint("ClassSbiE::OrderAllCancelT R:005", "Log.txt")
                GoTo Final
            End If

            DebugPrint("ClassSbiE::OrderAllCancelT R:006", "Log.txt")
            ' The order list is read once from the fourth table, with &amp; and &nbsp; decoded.
            ' Later visits to stock search or cancel pages use the stored hrefs, so the remaining
            ' rows are unaffected.
            Dim tabletxt As String = Replace(Replace(ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelectorAll('table')[3];e.outerHTML;")), "&amp;", "&", 1, -1, CompareMethod.Text), "&nbsp;", " ", 1, -1, CompareMethod.Text)

            ' Both arrays run 0 to 1000 by 0 to 20, which caps how many rows and columns
            ' GetTableCells can fill.
            Dim aryval(1000, 20) As String
            Dim aryhref(1000, 20) As String
            Dim aryrowcnt As Integer
            GetTableCells(tabletxt, aryval, aryhref, aryrowcnt)

            DebugPrint("ClassSbiE::OrderAllCancelT R:007", "Log.txt")
            ' Each order spans two rows: row j holds the symbol in column 4 and the cancel link in
            ' column 11, and row j+1 holds the type text in column 4 and the order amount in
            ' column 7. Only rows with a cancel link are handled.
            For j As Integer = 5 To aryrowcnt
                If aryhref(j, 11) <> "" Then
                    m = Left(cutoff(Replace(aryval(j, 4), " ", ""), "?", "", 2, 0, 0), 4)

                    ordnumber = Trim(cutoff(aryval(j + 1, 7), "", "?", 1, 0, 0))

                    '注文状況検索
                    n = cutoff(Replace(aryval(j + 1, 4), " ", ""), "?", "?", 1, 0, 0)

                    ' Reset per row so a decision made for one order never carries over to the
                    ' next.
                    log = 0
                    ' For "現物" rows, aModes 1 and 4 look up the stock's trading unit on the search
                    ' page. Other rows are cancelled under aMode 0, or under aMode 2 when the type
                    ' text lacks "現物".
                    If InStr(n, "現物", CompareMethod.Text) > 0 And (aMode = 1 Or aMode = 4) Then
                        Await view2.ExecuteScriptAsync("e=document.querySelector('input#top_stock_sec');e.value ='" & EscapeJavaScriptString(m) & "';")
                        ' The click is sent as a synthetic MouseEvents event on the parent of the
                        ' search image rather than by calling click().
                        Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""株価検索""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        Await EdgeComplete(確認文, 0, 0)
                        Thread.Sleep(m_option_sleep)

                        txt = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))

                        k = InStr(txt, "売買単位", CompareMethod.Text)
                        ' If "売買単位" is not found, k is 0, and Math.Max keeps the start position at
                        ' 1 because InStr rejects a start below 1. The unit is then read from the
                        ' first span after that point.
                        k = InStr(Math.Max(k, 1), txt, "<span", CompareMethod.Text)
                        o = cutoff(txt, ">", "<", k, 0, 0)

                        ' Commas are stripped before Val. For example, an amount of "1,000" and a
                        ' unit of "100" give 1000 >= 100, so aMode 1 cancels the order and aMode 4
                        ' keeps it. An empty string reads as 0.
                        If (Val(Replace(ordnumber, ",", "")) >= Val(Replace(o, ",", "")) And aMode = 1) Or
                           (Val(Replace(ordnumber, ",", "")) < Val(Replace(o, ",", "")) And aMode = 4) Then
                            log = 1
                        End If
                    Else
                        If aMode = 0 Or (aMode = 2 And InStr(n, "現物", CompareMethod.Text) = 0) Then
                            log = 1
                        End If
                    End If

                    If log = 1 Then
                        ' The cancel address is the current source up to "/ETGate/" joined to the
                        ' stored href. Navigate is not awaited, so EdgeComplete waits for "ご注文内容".
                        view2.CoreWebView2.Navigate(cutoff(view2.CoreWebView2.Source, "", "/ETGate/", 1, 0, 0) & Replace(aryhref(j, 11), "&amp;", "&"))

                        Await EdgeComplete("ご注文内容", 0, 0)
                        Thread.Sleep(m_option_sleep)

                        ' EscapeJavaScriptString keeps the PIN inside the single-quoted script
                        ' literal.
                        Await view2.ExecuteScriptAsync("document.getElementsByName('trade_pwd')[0].value='" + EscapeJavaScriptString(m_pin) + "';")
                        Await view2.ExecuteScriptAsync("document.getElementsByName('ACT_place')[0].click();")
                        Await EdgeComplete("ご注文を受け付けました", 0, 0)
                        Thread.Sleep(m_option_sleep)

                        If ReturnCd = 8 Then
                            Await Check_ErrorDisplay()
                            If InStr(errmess, "取引パスワードが間違って入力されています", CompareMethod.Text) > 0 Then
                                mess = "失敗(取引パスワード不正)"
                                GoTo Final
                            End If
                            If errmess <> "" Then
                                ' Under Option Strict Off the InStr position acts as a Boolean. An
                                ' errmess already containing "失敗" is used as is; otherwise it is
                                ' wrapped as "失敗(...)".
                                If InStr(errmess, "失敗", CompareMethod.Text) Then
                                    mess = errmess
                                Else
                                    mess = "失敗(" & errmess & " )"
                                End If
                                GoTo Final
                            End If
                            mess = "失敗(注文受付)"
                            GoTo Final
                        ElseIf ReturnCd = 9 Then
                            mess = "Timeout(注文発注)"
                            GoTo Final
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            DebugPrint("ClassSbiE::OrderAllCancelT R:008", "Log.txt")
            ' A caught exception is reported as ReturnCd 8, and mess comes from
            ' HandleOrderException.
            ReturnCd = 8
            mess = HandleOrderException("OrderAllCancelT", "注文取消処理", ex, True, True)
        End Try

Final:
        DebugPrint("ClassSbiE::OrderAllCancelT R:009", "Log.txt")
        ' Reached on normal completion, on every GoTo Final and after a caught exception, so
        ' FinishSW is set to 1 on each of these paths.
        FinishSW = (1)
    End Function
End Class
