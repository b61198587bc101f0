' Places an exit order for one stock through a WebView2 browser session, either selling held spot
' shares or repaying a margin position. OrderExitT normalizes the market, trade type and execution
' inputs and makes sure the session is logged in. It then walks either the spot-balance page or
' the margin-position page and fills the order form with injected JavaScript. Both paths meet at a
' shared confirmation stage that reads page text for known rejections, may stop for visual
' confirmation or test mode, enters the PIN when asked, and checks for the accepted message. The
' outcome goes into the shared fields result (1 success, 0 or -1 failure, -2 stop), mess and
' ReturnCd, and FinishSW is set to 1 on every exit. Option Compare Text makes the =, Like and
' InStr comparisons below case-insensitive, culture-aware text comparisons.
Option Compare Text

Partial Public Class ClassMatsuiE
    Inherits ClassBase

    ''' <summary>
    ''' All arguments are Object and are compared late-bound, so strings such as "0" and numbers mix
    ''' freely. The sign of aNum picks the margin position side, and only its absolute value is
    ''' typed as the quantity. aValue is the limit price, or the trigger price for 逆指. a注文期限 must be
    ''' "" or an all-digit yyyymmdd string.
    ''' </summary>
    Public Async Function OrderExitT(aCode As Object, aMarket As Object, aNum As Object, a執行 As Object, aValue As Object, a取引区分 As Object, a逆指値発動後指値 As Object, a追跡トリガー As Object, a追跡予約値段 As Object, a注文期限 As Object) As Task
        Dim anLower As Double
        Dim anHigher As Double
        Dim tkbn As String, tate As String
        Dim imax As Integer, i As Integer
        ' InitializeAsync runs only when AssignForm returns True; otherwise initialization is
        ' skipped and the existing view2 is used.
        If AssignForm("松井", m_userid, m_pass, m_meigi, Me) = True Then
            Await InitializeAsync()
        End If
RETRY:
        ' The R: codes written to Log.txt mark which step was reached, so a log shows where a run
        ' stopped.
        DebugPrint("ClassMatsuiE::OrderExitT R:000", "Log.txt")
        ' result starts at 1 and mess empty; every failure branch overwrites both before jumping
        ' to Finish.
        result = 1
        mess = ""
        ' The one-letter codes from ConvMarketCode become the exchange names used later in the
        ' Like pattern that finds the margin row. An unknown market is rejected only when the
        ' order is not spot, so spot orders never depend on it. For example, with an unrecognized
        ' market and 現物 the run continues, but with 制度 it ends with -1.
        aMarket = ConvMarketCode(aMarket)
        If aMarket = "t" Then
            aMarket = "東証"
        ElseIf aMarket = "n" Then
            aMarket = "名証"
        ElseIf aMarket = "f" Then
            aMarket = "福証"
        ElseIf aMarket = "s" Then
            aMarket = "札証"
        ElseIf aMarket = "PTSJ" Then
            aMarket = "PTSJ"
        ElseIf a取引区分 <> "現物" Then
            mess = "失敗(市場の指定がありません)"
            result = -1
            GoTo Finish
        End If
        ' tkbn is the term label searched for in a margin position row: 制度 becomes 半年, 無期限 becomes
        ' 無期, 1日 becomes 一日, and anything else is used unchanged.
        a取引区分 = Conv取引区分(a取引区分)
        If a取引区分 = "制度" Then
            tkbn = "半年"
        ElseIf a取引区分 = "無期限" Then
            tkbn = "無期"
        ElseIf a取引区分 = "1日" Then
            tkbn = "一日"
        Else
            tkbn = a取引区分
        End If
        ' a執行 is converted once here, and every later Select Case and If compares against the
        ' converted labels.
        a執行 = Conv執行条件(a執行, True)
        ' A missing price becomes 0, so the script strings and the auto-adjust calls always
        ' receive a number.
        If IsNothing(aValue) = True Then aValue = 0
        ' A positive aNum searches for a 売建 row and zero or a negative one for a 買建 row. For
        ' example, aNum 100 looks for 売建 and aNum -100 for 買建.
        If aNum > 0 Then
            tate = "売建"
        Else
            tate = "買建"
        End If

        Try
            ' A hidden form means no live session, so a full login is done. A visible form already
            ' in the member area only has the stock trading tab clicked, and any other page falls
            ' back to LoginT.
            If Form.Visible = False Then
                DebugPrint("ClassMatsuiE::OrderExitT R:001", "Log.txt")
                Await LoginT()
            Else
                DebugPrint("ClassMatsuiE::OrderExitT R:002", "Log.txt")
                ' The check is a substring match on the current address, so any page under the
                ' member area counts as logged in.
                If InStr(view2.CoreWebView2.Source, "https://trade.matsui.co.jp/mgap/member") > 0 Then
                    Await ClickByText("li", "株式取引", 1) '株式ボタン押下。
                    Await EdgeComplete("株価情報", m_option_timeout, 0)
                    ' Thread.Sleep blocks the calling thread for m_option_sleep milliseconds;
                    ' every later Sleep in this method does the same between page steps.
                    Call Threading.Thread.Sleep(m_option_sleep)
                    ' If ReturnCd is 8 after waiting for the quote page, the session is treated as
                    ' lost and a fresh login is made.
                    If ReturnCd = 8 Then
                        Await LoginT()
                    End If
                Else
                    DebugPrint("ClassMatsuiE::OrderExitT R:003", "Log.txt")
                    Await LoginT()
                End If
            End If
            ' ReturnCd 8, 9, -1 or -2 after login stops the order with -2, before any order page
            ' is touched.
            If ReturnCd = 8 Then
                result = -2
                GoTo Finish
            ElseIf ReturnCd = 9 Or ReturnCd = -1 Or ReturnCd = -2 Then
                result = -2
                GoTo Finish
            End If
            ' A pause before the order pages, so the first click lands on a settled page.
            Call Threading.Thread.Sleep(m_option_sleep)

            ' Spot branch: list the holding, open its sell form, fill it and submit to the
            ' confirmation page.
            If a取引区分 = "現物" Then
                DebugPrint("ClassMatsuiE::OrderExitT R:004", "Log.txt")
                Await ClickByText("div", "現物売（残高照会）", 1)
                Await EdgeComplete("現物残高照会", 0, 0)
                Call Threading.Thread.Sleep(m_option_sleep)
                ' The symbol is spliced into the script as a single-quoted JavaScript literal, so
                ' it must not contain a quote character.
                Await view2.ExecuteScriptAsync("document.querySelector('input#spot-balance-symbol-option').value='" & aCode & "';")
                Await view2.ExecuteScriptAsync("document.querySelector('div#spot-balance-exec-btn').click();")
                Await EdgeComplete("現物残高照会", 0, 0)
                Call Threading.Thread.Sleep(m_option_sleep)

                html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;"))

                ' The "no data" text means the balance search found no holding, so the run ends
                ' with -1 before any order form is opened.
                If InStr(html, "データがありません") > 0 Then '保有株数0の場合。
                    result = -1
                    mess = "失敗(株式保有なし)"
                    GoTo Finish
                End If
                ' querySelector returns the first matching element, so the order button of the
                ' first listed row is clicked.
                Await view2.ExecuteScriptAsync("document.querySelector('div.common-label-order').click();")
                Await EdgeComplete("", 0, 0)
                Call Threading.Thread.Sleep(m_option_sleep)
                '******************************************************************************************
                '現物売注文入力
                Dim swatch As Stopwatch = New Stopwatch()
                ' The timeout for waiting on the sell form is measured from here.
                swatch.Restart()
RETRY1:
                ' Polling loop. Each pass rereads the body and checks, in order, for the "cannot
                ' be sold" text, a warning display and a timeout. It then loops until the
                ' order-entry heading appears, so failure pages end the wait before the timeout is
                ' reached. A pass waits only on its awaited calls.
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                If InStr(html, "ご指定の銘柄は売却できません。売却可能な数量をご確認ください。") <> 0 Then
                    DebugPrint("ClassMatsuiE::OrderExitT R:004-2", "Log.txt")
                    mess = "失敗(売却済)"
                    result = -1
                    GoTo Finish
                End If
                Await Check_ErrorDisplay() '警告画面キャプチャ
                If errmess <> "" Then
                    DebugPrint("ClassMatsuiE::OrderExitT R:004-3", "Log.txt")
                    DebugPrint(errmess)
                    mess = "失敗(" & errmess & ")"
                    result = -1
                    GoTo Finish
                End If
                ' The check is a strict less-than against elapsed time. For example, with
                ' m_option_timeout 10000 the loop gives up once 10001 ms have passed.
                If m_option_timeout < swatch.ElapsedMilliseconds Then
                    ' タイムアウト
                    DebugPrint("ClassMatsuiE::OrderExitT R:004-4", "Log.txt")
                    mess = "失敗(現物売注文入力 timeout)"
                    result = -1
                    GoTo Finish
                End If
                If InStr(html, "現物売注文入力") <> 0 Then
                    DebugPrint("ClassMatsuiE::OrderExitT R:004-1", "Log.txt")
                Else
                    GoTo RETRY1
                End If

                ' The order type must be chosen before the limits are read and the fields filled,
                ' because the later selectors target the inputs of that type.
                If a執行 = "逆指" Then
                    DebugPrint("ClassMatsuiE::OrderExitT R:005", "Log.txt")
                    Await view2.ExecuteScriptAsync("document.querySelector('input#spot-sell-odr-typ-stop').click();")
                    Call Threading.Thread.Sleep(m_option_sleep)
                ElseIf a執行 = "追跡指値" Then
                    DebugPrint("ClassMatsuiE::OrderExitT R:006", "Log.txt")
                    Await view2.ExecuteScriptAsync("document.querySelector('input#spot-sell-odr-typ-trael-limit').click();")
                    Call Threading.Thread.Sleep(m_option_sleep)
                End If

                '指値自動調整
                If m_option_指値自動調整 = True Then
                    ' The script result comes back as JSON text, so quotes and thousands
                    ' separators are stripped before CDbl. For example, "1,500" with its quotes
                    ' becomes 1500. Text that is still not numeric makes CDbl throw, which lands
                    ' in the Catch block.
                    txt = Await view2.ExecuteScriptAsync("e=document.querySelector('span#spot-sell-lower-limit').innerText;")
                    txt = Trimt(Trimz(txt))
                    txt = Replace(txt, ",", "")
                    txt = Replace(txt, Chr(34), "")
                    anLower = CDbl(txt)

                    txt = Await view2.ExecuteScriptAsync("e=document.querySelector('span#spot-sell-upper-limit').innerText;")
                    txt = Trimt(Trimz(txt))
                    txt = Replace(txt, ",", "")
                    txt = Replace(txt, Chr(34), "")
                    anHigher = CDbl(txt)
                    DebugPrint("ClassMatsuiE::OrderExitT   R:D007", "Log.txt")
                    ' The adjuster is chosen by execution type. Market-type orders match no Case
                    ' and get no adjustment.
                    Select Case a執行
                        Case "指値", "寄指", "引指", "指成", "不成", "ＩＯＣ指"
                            Call 指値自動調整(aValue, a執行, aNum, anHigher, anLower)
                        Case "逆指"
                            Call 逆指値自動調整(aValue, a逆指値発動後指値, a執行, aNum, anHigher, anLower)
                        Case "追跡指値"
                            Call OCO自動調整(aValue, a追跡トリガー, a追跡予約値段, a執行, aNum, anHigher, anLower)
                    End Select
                End If

                ' Math.Abs drops the sign used for side selection, so aNum -300 types 300.
                Await view2.ExecuteScriptAsync("document.querySelector('div#spot-sell-odr-stock input').value='" & Math.Abs(aNum) & "';") '売却株数入力。
                DebugPrint("ClassMatsuiE::OrderExitT R:008", "Log.txt")
                ' Market-type conditions clear the price checkbox (check-0) and pick an execution
                ' condition. Limit-type conditions type aValue as the price and then pick the
                ' condition. An unrecognized condition stops with -1 before submission.
                Select Case a執行
                    Case "成行"
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-sell-limit-order-check-0').click();") '指定チェックボックス解除
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-sell-exec-cond-cd-none').click();") '執行条件をなしにする。
                    Case "寄成"
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-sell-limit-order-check-0').click();")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-sell-exec-cond-cd-no-limit-odr-close').click();")
                    Case "引成"
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-sell-limit-order-check-0').click();")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-sell-exec-cond-cd-last-closing-no-limit-odr-open').click();")
                    Case "ＩＯＣ成"
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-sell-limit-order-check-0').click();")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-sell-exec-cond-cd-ioc').click();")
                    Case "指値"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#spot-sell-limit-price input').value='" & aValue & "';") '売却限度値段入力。
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-sell-exec-cond-cd-none').click();")
                    Case "寄指"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#spot-sell-limit-price input').value='" & aValue & "';")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-sell-exec-cond-cd-no-limit-odr-close').click();")
                    Case "引指"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#spot-sell-limit-price input').value='" & aValue & "';")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-sell-exec-cond-cd-last-closing-no-limit-odr-open').click();")
                    Case "ＩＯＣ指"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#spot-sell-limit-price input').value='" & aValue & "';")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-sell-exec-cond-cd-ioc').click();")
                    Case "不成", "指成"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#spot-sell-limit-price input').value='" & aValue & "';")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-sell-exec-cond-cd-last-closing-limit-odr-close').click();")
                    ' For 逆指, aValue is the trigger price. A post-trigger price of 0 clicks the
                    ' check-1 option instead of typing a price.
                    Case "逆指"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#spot-sell-trigger-price input').value='" & aValue & "';") '逆指値発動値段入力。
                        If a逆指値発動後指値 = 0 Then
                            Await view2.ExecuteScriptAsync("document.querySelector('input#spot-sell-limit-order-check-1').click();")
                        Else
                            Await view2.ExecuteScriptAsync("document.querySelector('#repay-reserve-price > div > input').value='" & a逆指値発動後指値 & "';")
                            Await view2.ExecuteScriptAsync("document.querySelector('#spot-sell-reserve-price > div > input').value='" & a逆指値発動後指値 & "';")
                        End If
                    ' For 追跡指値 three prices are used: aValue as the limit, a追跡トリガー as the trigger,
                    ' and a追跡予約値段 as the reserve price. A reserve price of 0 clicks check-1
                    ' instead.
                    Case "追跡指値"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#spot-sell-limit-price input').value='" & aValue & "';") '売却限度値段入力。
                        Await view2.ExecuteScriptAsync("document.querySelector('div#spot-sell-trigger-price input').value='" & a追跡トリガー & "';") '逆指値発動値段入力。
                        If a追跡予約値段 = 0 Then
                            Await view2.ExecuteScriptAsync("document.querySelector('input#spot-sell-limit-order-check-1').click();")
                        Else
                            Await view2.ExecuteScriptAsync("document.querySelector('div#spot-sell-reserve-price input').value='" & a追跡予約値段 & "';")
                        End If
                    Case "最良成"
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-sell-limit-order-check-0').click();")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-sell-exec-cond-cd-sor').click();")
                    Case "最良指"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#spot-sell-limit-price input').value='" & aValue & "';")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-sell-exec-cond-cd-sor').click();")
                    Case Else
                        result = -1
                        mess = "失敗(執行区分エラー)"
                        GoTo Finish
                End Select
                DebugPrint("ClassMatsuiE::OrderExitT R:009", "Log.txt")
                ' Expiry is set only for "", 成行, 指値, 逆指 and 追跡指値; every other condition keeps
                ' whatever the page shows.
                If a執行 = "" Or a執行 = "成行" Or a執行 = "指値" Or a執行 = "逆指" Or a執行 = "追跡指値" Then
                    ' An empty expiry selects today. An all-digit value is formatted with
                    ' "0000/00/00", so 12345678 becomes 1234/56/78; IsDate rejects that, and the
                    ' run ends with -1. IsNumeric also accepts text such as "1.5", which
                    ' Integer.Parse cannot read, so that value ends in the Catch block.
                    If a注文期限 = "" Then
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-sell-effective-term-today').click();")
                    ElseIf IsNumeric(a注文期限) = True Then
                        txt = Integer.Parse(a注文期限).ToString("0000/00/00")
                        If IsDate(txt) = True Then
                            html = Await view2.ExecuteScriptAsync("document.querySelector('input#spot-sell-effective-term-designated').outerHTML;")
                            Await view2.ExecuteScriptAsync("document.querySelector('input#spot-sell-effective-term-designated').click();")
                            Call Threading.Thread.Sleep(m_option_sleep)
                            html = Await view2.ExecuteScriptAsync("document.querySelector('li#spot-sell-odr-effective-date-picker input').outerHTML;")
                            Await view2.ExecuteScriptAsync("document.querySelector('li#spot-sell-odr-effective-date-picker input').value='" & txt & "';")
                        Else
                            result = -1
                            mess = "失敗(注文期限がyyyymmddになっていません。)"
                            GoTo Finish
                        End If
                    Else
                        result = -1
                        mess = "失敗(注文期限に数値以外の文字が含まれています。)"
                        GoTo Finish
                    End If
                End If
                DebugPrint("ClassMatsuiE::OrderExitT R:010", "Log.txt")
                ' Submitting leads to the shared confirmation stage after the If block.
                Await view2.ExecuteScriptAsync("document.querySelector('div#spot-sell-main-column div.common-btn-exe').click();") '送信します。
                Await EdgeComplete("", 0, 0)
                Call Threading.Thread.Sleep(m_option_sleep)

            Else
                ' Margin branch: search positions for the symbol, open the matching row, fill the
                ' repayment form and submit.
                DebugPrint("ClassMatsuiE::OrderExitT R:011", "Log.txt")
                Await ClickByText("div", "信用返済（建玉照会）", 1)
                Await EdgeComplete("信用建玉照会", 0, 0)
                Call Threading.Thread.Sleep(m_option_sleep)
                DebugPrint("ClassMatsuiE::OrderExiT R:013", "Log.txt")
                Await view2.ExecuteScriptAsync("document.querySelector('input.symbol-option').value='" & aCode & "';")
                Await view2.ExecuteScriptAsync("document.querySelector('#margin-position-exec-btn').click();")
                Await view2.ExecuteScriptAsync("document.querySelector('div#margin-position-summary-exec-btn').click();")

                Await EdgeComplete("", 0, 0)
                Call Threading.Thread.Sleep(m_option_sleep)

                DebugPrint("ClassMatsuiE::OrderExitT R:014", "Log.txt")
                ' The row count comes back as text and CInt turns it into a number. Rows are
                ' scanned in page order, and the first row whose text matches "*market*side*term*"
                ' in that order is opened. For example, 東証, 売建 and 無期 give the pattern
                ' "*東証*売建*無期*".
                imax = CInt(Await view2.ExecuteScriptAsync("document.querySelectorAll('div.grid-row').length;"))
                For i = 0 To imax - 1
                    txt = Await view2.ExecuteScriptAsync("document.querySelectorAll('div.grid-row')[" & i & "].innerText;")

                    If txt Like "*" & aMarket & "*" & tate & "*" & tkbn & "*" Then
                        Await view2.ExecuteScriptAsync("e=document.querySelectorAll('div.grid-row')[" & i & "];e.querySelector('div.common-label-order').click();")
                        Exit For
                    End If
                Next i
                ' A For loop that finishes without Exit For leaves i at imax. For example, with
                ' imax 3 and no match, i ends at 3, which is greater than 2; with imax 0, i is 0,
                ' which is greater than -1. Either way the run ends with "no position".
                If i > imax - 1 Then
                    mess = "失敗(対象建玉なし)"
                    result = -1
                    GoTo Finish
                End If

                Await EdgeComplete("", 0, 0)
                Call Threading.Thread.Sleep(m_option_sleep)

                Dim swatch As Stopwatch = New Stopwatch()
                ' Same polling loop as the spot form, but a warning display here sets result to 0
                ' rather than -1.
                swatch.Restart()
RETRY3:
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                If InStr(html, "ご指定の建玉は返済できません。返済可能な数量をご確認ください。") <> 0 Then
                    DebugPrint("ClassMatsuiE::OrderExitT R:014-2", "Log.txt")
                    mess = "失敗(返済注文済/返済可能数超過)"
                    result = -1
                    GoTo Finish
                End If
                Await Check_ErrorDisplay() '警告画面キャプチャ
                If errmess <> "" Then
                    DebugPrint("ClassMatsuiE::OrderExitT R:014-3", "Log.txt")
                    DebugPrint(errmess)
                    mess = "失敗(" & errmess & ")"
                    result = 0
                    GoTo Finish
                End If
                If m_option_timeout < swatch.ElapsedMilliseconds Then
                    ' タイムアウト
                    DebugPrint("ClassMatsuiE::OrderExitT R:014-4", "Log.txt")
                    mess = "失敗(信用返済注文入力 timeout)"
                    result = -1
                    GoTo Finish
                End If
                If InStr(html, "信用返済注文入力") <> 0 Then
                    DebugPrint("ClassMatsuiE::OrderExitT R:014-1", "Log.txt")
                Else
                    GoTo RETRY3
                End If
                DebugPrint("ClassMatsuiE::OrderExitT R:016", "Log.txt")
                If a執行 = "逆指" Then
                    DebugPrint("ClassMatsuiE::OrderExitT R:017", "Log.txt")
                    Await view2.ExecuteScriptAsync("document.querySelector('input#odr-typ-stop-repay').click();")
                    Call Threading.Thread.Sleep(m_option_sleep)
                ElseIf a執行 = "追跡指値" Then
                    DebugPrint("ClassMatsuiE::OrderExitT R:018", "Log.txt")
                    Await view2.ExecuteScriptAsync("document.querySelector('input#odr-typ-trael-limit-repay').click();")
                    Call Threading.Thread.Sleep(m_option_sleep)
                End If

                '指値自動調整
                If m_option_指値自動調整 = True Then
                    txt = Await view2.ExecuteScriptAsync("document.querySelector('span#lower-limit-repay').innerText;")
                    txt = Trimt(Trimz(txt))
                    txt = Replace(txt, ",", "")
                    txt = Replace(txt, Chr(34), "")
                    anLower = CDbl(txt)

                    txt = Await view2.ExecuteScriptAsync("document.querySelector('span#upper-limit-repay').innerText;")
                    txt = Trimt(Trimz(txt))
                    txt = Replace(txt, ",", "")
                    txt = Replace(txt, Chr(34), "")
                    anHigher = CDbl(txt)
                    DebugPrint("ClassMatsuiE::OrderExitT   R:D019", "Log.txt")
                    Select Case a執行
                        Case "指値", "寄指", "引指", "指成", "不成", "ＩＯＣ指"
                            Call 指値自動調整(aValue, a執行, aNum, anHigher, anLower)
                        Case "逆指"
                            Call 逆指値自動調整(aValue, a逆指値発動後指値, a執行, aNum, anHigher, anLower)
                        Case "追跡指値"
                            Call OCO自動調整(aValue, a追跡トリガー, a追跡予約値段, a執行, aNum, anHigher, anLower)
                    End Select
                End If

                ' The stopwatch restarts, so the quantity-entry timeout is counted separately from
                ' the form wait.
                swatch.Restart()
RETRY2:
                ' The quantity is written and then read back; the loop sleeps and retries until
                ' the field holds exactly Math.Abs(aNum) or the timeout passes. An empty field
                ' value makes CInt throw, which ends in the Catch block.
                Await view2.ExecuteScriptAsync("document.querySelector('div.input-spine-box input').value='" & Math.Abs(aNum) & "';") '売却株数入力。
                If CInt(Trim(Replace(Await view2.ExecuteScriptAsync("document.querySelector('div.input-spine-box input').value"), Chr(34), ""))) <> Math.Abs(aNum) Then
                    If m_option_timeout < swatch.ElapsedMilliseconds Then
                        ' タイムアウト
                        DebugPrint("ClassMatsuiE::OrderExitT   R:D019-1", "Log.txt")
                        result = -1
                        mess = "失敗(株数入力エラー)"
                        GoTo Finish
                    End If
                    Call Threading.Thread.Sleep(m_option_sleep)
                    GoTo RETRY2
                End If
                DebugPrint("ClassMatsuiE::OrderExitT R:020", "Log.txt")
                ' Same mapping as the spot form using the repay selectors. Here 指値 only types the
                ' price and clicks no execution condition.
                Select Case a執行
                    Case "成行"
                        Await view2.ExecuteScriptAsync("document.querySelector('input#limit-order-check-repay-0').click();") '指定チェックボックス解除
                    Case "寄成"
                        Await view2.ExecuteScriptAsync("document.querySelector('input#limit-order-check-repay-0').click();")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#exec-cond-kbn-no-limit-odr-close-repay').click();")
                    Case "引成"
                        Await view2.ExecuteScriptAsync("document.querySelector('input#limit-order-check-repay-0').click();")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#exec-cond-kbn-last-closing-no-limit-odr-open-repay').click();")
                    Case "ＩＯＣ成"
                        Await view2.ExecuteScriptAsync("document.querySelector('input#limit-order-check-repay-0').click();")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#exec-cond-kbn-ioc-repay').click();")
                    Case "指値"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#repay-price input').value='" & aValue & "';") '売却限度値段入力。
                    Case "寄指"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#repay-price input').value='" & aValue & "';")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#exec-cond-kbn-no-limit-odr-close-repay').click();")
                    Case "引指"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#repay-price input').value='" & aValue & "';")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#exec-cond-kbn-last-closing-no-limit-odr-open-repay').click();")
                    Case "ＩＯＣ指"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#repay-price input').value='" & aValue & "';")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#exec-cond-kbn-ioc-repay').click();")
                    Case "不成", "指成"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#repay-price input').value='" & aValue & "';")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#exec-cond-kbn-last-closing-limit-odr-close-repay').click();")
                    ' For 逆指, aValue is the trigger price. A post-trigger price of 0 clicks
                    ' check-1; otherwise the reserve price is typed.
                    Case "逆指"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#repay-trigger-price input').value='" & aValue & "';") '逆指値発動値段入力。
                        If a逆指値発動後指値 = 0 Then
                            Await view2.ExecuteScriptAsync("document.querySelector('input#limit-order-check-repay-1').click();")
                        Else
                            Await view2.ExecuteScriptAsync("document.querySelector('div#repay-reserve-price input').value='" & a逆指値発動後指値 & "';")
                        End If
                    Case "追跡指値"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#repay-price input').value='" & aValue & "';") '売却限度値段入力。
                        Await view2.ExecuteScriptAsync("document.querySelector('div#repay-trigger-price input').value='" & a追跡トリガー & "';") '逆指値発動値段入力。
                        If a追跡予約値段 = 0 Then
                            Await view2.ExecuteScriptAsync("document.querySelector('input#limit-order-check-repay-1').click();")
                        Else
                            Await view2.ExecuteScriptAsync("document.querySelector('div#repay-reserve-price input').value='" & a追跡予約値段 & "';")
                        End If
                    Case "最良成"
                        Await view2.ExecuteScriptAsync("document.querySelector('input#limit-order-check-repay-0').click();")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#exec-cond-kbn-sor-repay').click();")
                    Case "最良指"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#repay-price input').value='" & aValue & "';")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#exec-cond-kbn-sor-repay').click();")
                    Case Else
                        result = -1
                        mess = "失敗(執行区分エラー)"
                        GoTo Finish
                End Select

                DebugPrint("ClassMatsuiE::OrderEntryT R:021", "Log.txt")
                ' The expiry rules match the spot form: "" selects today, yyyymmdd digits set a
                ' designated date, and anything else ends with -1.
                If a執行 = "" Or a執行 = "成行" Or a執行 = "指値" Or a執行 = "逆指" Or a執行 = "追跡指値" Then
                    If a注文期限 = "" Then
                        Await view2.ExecuteScriptAsync("document.querySelector('input#effective-term-today-repay').click();")
                    ElseIf IsNumeric(a注文期限) = True Then
                        txt = Integer.Parse(a注文期限).ToString("0000/00/00")
                        If IsDate(txt) = True Then
                            html = Await view2.ExecuteScriptAsync("document.querySelector('input#effective-term-designated-repay').outerHTML;")
                            Await view2.ExecuteScriptAsync("document.querySelector('input#effective-term-designated-repay').click();")
                            Call Threading.Thread.Sleep(m_option_sleep)
                            html = Await view2.ExecuteScriptAsync("document.querySelector('li#odr-effective-date-picker-repay input').outerHTML;")
                            Await view2.ExecuteScriptAsync("document.querySelector('li#odr-effective-date-picker-repay input').value='" & txt & "';")
                        Else
                            result = -1
                            mess = "失敗(注文期限がyyyymmddになっていません。)"
                            GoTo Finish
                        End If
                    Else
                        result = -1
                        mess = "失敗(注文期限に数値以外の文字が含まれています。)"
                        GoTo Finish
                    End If
                End If
                DebugPrint("ClassMatsuiE::OrderExitT R:022", "Log.txt")
                Await view2.ExecuteScriptAsync("document.querySelector('div#common-btn-exe-repay').click();") '送信します。

                Await EdgeComplete("", 0, 0)
                Call Threading.Thread.Sleep(m_option_sleep)
            End If
            'ここから共通処理
            '******************************************************************************************

            DebugPrint("ClassMatsuiE::OrderExitT R:023", "Log.txt")
            ' Known rejection texts on the confirmation page decide the result. Closed-market
            ' hours give -2 with a message box. Lot size, price range and tick errors give -1.
            ' Margin prohibitions give 0.
            html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
            If InStr(html, "ただいまこの市場での注文は受付けておりません。") <> 0 Then
                result = -2
                mess = "失敗(時間外エラー)"
                Call DebugMsgBox("受付時間外です。", MsgBoxStyle.Exclamation, "")
                GoTo Finish
            ElseIf InStr(html, "株数が無効です。売買単位、数量をご確認ください。") <> 0 Then
                result = -1
                mess = "失敗(売買単位不正)"
                GoTo Finish
            ElseIf InStr(html, "制限値幅の範囲内でご注文ください。") <> 0 Then
                result = -1
                mess = "失敗(値幅制限エラー)"
                GoTo Finish
            ElseIf InStr(html, "ご入力の指値では発注できません。指値の刻み幅を確認してください。") <> 0 Then
                result = -1
                mess = "失敗(呼値エラー)"
                GoTo Finish
            ElseIf InStr(html, "新規買建停止銘柄のため、信用新規買建は行えません") <> 0 Then
                result = 0
                mess = "失敗(信用新規買建禁止)"
                GoTo Finish
            ElseIf InStr(html, "非貸借銘柄のため、ご指定の銘柄の売建は行えません") <> 0 Then
                result = 0
                mess = "失敗(信用新規売建禁止)"
                GoTo Finish
            ElseIf InStr(html, "ご選択の銘柄は信用取引の注文はできません。") <> 0 Then
                result = 0
                mess = "失敗(信用制限)"
                GoTo Finish
            End If
            ' Reaching the confirmation page is detected by "pin-saved" or the security keyboard
            ' text; a page with neither ends with -1.
            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            If InStr(html, "pin-saved") = 0 And InStr(html, "セキュリティキーボード") = 0 Then
                result = -1
                mess = "失敗(何らかのエラーで画面遷移失敗)"
                GoTo Finish
            End If
            Await Check_ErrorDisplay() '警告画面キャプチャ
            If errmess <> "" Then
                result = 0
                mess = "失敗(" & errmess & ")"
                GoTo Finish
            End If

            '注文目視確認
            If m_option_OrderVisualConfirm = True Then
                DebugPrint("ClassMatsuiE::OrderExitT 注文目視確認", "Log.txt")
                ' A False answer from the visual confirmation stops the run with -2, before the
                ' final submit.
                If Await ConfirmOrderVisualAsync(32) = False Then
                    DebugPrint("ClassMatsuiE::OrderExitT 注文目視確認キャンセル", "Log.txt")
                    mess = "中断(注文目視確認キャンセル)"
                    result = -2
                    GoTo Finish
                End If
            End If

            ' Test mode reports success with result 1 and jumps to Finish before the final submit
            ' button is pressed, so no order is sent.
            If m_option_Testmode = True Then
                DebugPrint("ClassMatsuiE::OrderExitT R:024", "Log.txt")
                result = 1
                mess = "テスト成功"
                GoTo Finish

            End If
            DebugPrint("ClassMatsuiE::OrderExitT R:025", "Log.txt")
            mess = "成功"
            'execute sell exit
            If InStr(html, "pin-saved") <> 0 Then
                Await view2.ExecuteScriptAsync("document.querySelector('div#common-btn-exe-margin-repay').click();") '送信ボタン押下。
                Await EdgeComplete("", 0, 0)
                Call Threading.Thread.Sleep(m_option_sleep)
                GoTo Merge
            Else
                If a取引区分 = "現物" Then
                    Await InputKB(m_pin, "div#spot-sell-conf-security-keyboard span.common-key-link.js-keyboard")
                    Await view2.ExecuteScriptAsync("document.querySelector('div#main-column div.common-btn-exe').click();") '送信ボタン押下。
                Else
                    Await InputKB(m_pin, "div#margin-repayment-conf-security-keyborad span.common-key-link.js-keyboard")
                    Await view2.ExecuteScriptAsync("document.querySelector('div#common-btn-exe-margin-repay').click();") '送信ボタン押下。
                End If

                Await EdgeComplete("", 0, 0)
                Call Threading.Thread.Sleep(m_option_sleep)
            End If

            Await view2.ExecuteScriptAsync("document.querySelector('div#common-btn-exe-margin-repay').click();") '送信ボタン押下。

            Await EdgeComplete("", 0, 0)
            Call Threading.Thread.Sleep(m_option_sleep)

Merge:
            ' The result is read twice: the HTML for structure checks and the innerText for the
            ' acceptance wording.
            html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
            txt = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;"))
            ' Both confirmation panes still present means the submit click had no effect, which
            ' stops the run with -2 and a message box.
            If InStr(html, "<div class=confirm-pane>") <> 0 And InStr(html, "<div class=confirm-pane-repay>") <> 0 Then
                DebugPrint("ClassMatsuiE::OrderExitT R:E000", "Log.txt")
                mess = "失敗(注文ボタンが効かない問題が発生。Edge窓を閉じて再度お試し下さい)"
                Call DebugMsgBox("注文ボタンが効かない問題が発生しました。Edge窓を閉じて再度お試し下さい", MsgBoxStyle.OkOnly, "")
                result = -2
                GoTo Finish
            ElseIf InStr(txt, "注文を受け付けました") <> 0 And IsNothing(InStr(txt, "注文を受け付けました")) = False And InStr(txt, "注文照会へ") <> 0 And IsNothing(InStr(txt, "注文照会へ")) = False Then
                DebugPrint("ClassMatsuiE::OrderExitT R:026", "Log.txt")
                result = 1
                mess = "成功"
                GoTo Finish
            End If

            ' These defaults stay in place unless a branch below overrides them. Pages not
            ' recognised below end in the error-display check or the system-error stop.
            result = -1
            ReturnCd = -1
            ' The broker asked for the PIN again. The browser is stopped and the form closed, and
            ' the run ends with -1.
            If InStr(html, "取引暗証番号を入力してください") <> 0 Then
                DebugPrint("ClassMatsuiE::OrderExitT R:E001", "Log.txt")
                mess = "失敗(システムエラー)"
                view2.Stop()
                Form.Close()
                FinishSW = 1
                Exit Function
            ElseIf InStr(html, "新規建余力が不足しています") <> 0 Then
                DebugPrint("ClassMatsuiE::OrderExitT R:E002", "Log.txt")
                mess = "失敗(新規建余力不足)"
                If m_option_余力不足時中断 = True Then
                    result = -2
                Else
                    result = -1
                End If
                GoTo Finish
            ElseIf InStr(html, "買付余力が不足しています") <> 0 Then
                DebugPrint("ClassMatsuiE::OrderExitT R:E003", "Log.txt")
                mess = "失敗(買付余力不足)"
                If m_option_余力不足時中断 = True Then
                    result = -2
                Else
                    result = -1
                End If
                GoTo Finish

            ElseIf InStr(html, "余力エラー：") <> 0 Then
                DebugPrint("ClassMatsuiE::OrderExitT R:E003-1", "Log.txt")
                mess = "失敗(新規建余力不足)"
                If m_option_余力不足時中断 = True Then
                    result = -2
                Else
                    result = -1
                End If
                GoTo Finish
            ElseIf InStr(html, "取引暗証番号に誤りがあります") <> 0 Then
                DebugPrint("ClassMatsuiE::OrderExitT R:E004", "Log.txt")
                result = -2
                mess = "失敗(取引暗証番号NG)"
                Call DebugMsgBox("取引暗証番号が正しくありません。処理を中断します。", vbCritical + &H40000, "")
                GoTo Finish
            End If
            ' Any other page ends with 0 when a warning display is found. Otherwise it is a system
            ' error: the browser is stopped, the form is closed, and the method exits with -2.
            Await Check_ErrorDisplay() '警告画面キャプチャ
            If errmess <> "" Then
                DebugPrint("ClassMatsuiE::OrderExitT R:E005", "Log.txt")
                result = 0
                mess = "失敗(" & errmess & ")"
                GoTo Finish
            Else
                DebugPrint("ClassMatsuiE::OrderExitT R:E006", "Log.txt")
                result = -2
                mess = "失敗(システムエラー)"
                view2.Stop()
                Form.Close()
                DebugPrint("ClassMatsuiE::OrderExitT R:Retry", "Log.txt")
                FinishSW = 1
                Exit Function
            End If

        Catch ex As Exception
            ' An exception at any step gives result -1 and ReturnCd 8, and mess is built by
            ' HandleOrderException; Finish is skipped.
            DebugPrint("ClassMatsuiE::OrderExitT R:080", "Log.txt")
            result = -1
            ReturnCd = 8
            mess = HandleOrderException("OrderExitT", "手仕舞い処理", ex, True, True)
            FinishSW = 1 ' 例外発生時はここで終了
            Exit Function

        End Try

Finish:
        ' Every path except the Catch block and the two form-closing stops ends here.
        ' ExecuteScriptAsync returns the text "null" when the modal OK button is absent, so a click
        ' is made only when a notice modal is open.
        DebugPrint("ClassMatsuiE::OrderExitT R:090", "Log.txt")
        '2023/8/2 LP会社連絡画面専用
        If Await view2.ExecuteScriptAsync("document.querySelector('div.common-modal-ok-btn').outerHTML;") = "null" Then
        Else
            Await view2.ExecuteScriptAsync("document.querySelector('div.common-modal-ok-btn').click();")
            Call Threading.Thread.Sleep(m_option_sleep)
        End If
        ' FinishSW is set only after result and mess hold their final values.
        FinishSW = 1
    End Function

End Class
