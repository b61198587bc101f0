' Places a single stock order on the broker's web trading pages by scripting an embedded WebView2
' browser, either as a cash buy or as a margin buy or sell. Control runs in one pass. It
' normalizes the market, trade type and execution arguments, logs in or returns to the stock
' screen, and searches the code. It then fills the cash or margin panel, submits to the
' confirmation page, checks that page, enters the PIN through the on-screen keyboard and checks
' the final page. The outcome is left in the shared fields result, mess, ReturnCd and FinishSW
' rather than in the Task, while html and txt are class-level scratch strings and errmess is read
' after each Check_ErrorDisplay call. Option Compare Text makes every = and InStr test here
' case-insensitive, so a market of "T" maps the same as "t".
Option Compare Text
Option Strict Off
Option Explicit On
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json.Linq
Imports System.Web
Imports System.Threading
Partial Public Class ClassMatsuiE
    Inherits ClassBase
    Implements IClassMatsuiE


#Region "発注処理"
    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '発注処理
    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '戻り値　1=成功    0=失敗  -1=システムエラー  -2=中断
    Private Async Function OrderEntryT(aCode As Object, aMarket As Object, aNum As Object, a執行 As Object, aValue As Object, a取引区分 As Object, a逆指値発動後指値 As Object, a子1執行 As Object, a追跡トリガー As Object, a追跡予約値段 As Object, a返済予約指値 As Object, a返済予約逆指値 As Object, a注文期限 As Object, a返済注文期限 As Object, a口座 As Object) As Task
        ' Places one order and reports through result (1 success, 0 failure, -1 system error, -2
        ' aborted) and mess instead of through the Task. Every exit except the Catch block ends at
        ' okend, which sets FinishSW; all but the two form-closing failures pass pend first, which
        ' closes any leftover modal dialog.
        Dim preHtml As Object
        ' One stopwatch serves both wait loops after the search; Restart zeroes it before each
        ' loop so the second budget is not eaten by the first.
        Dim stopwatch As System.Diagnostics.Stopwatch
        ' Holds a CSS selector with its own single quotes, such as
        ' 'input#margin-attr-trd-typ-buy-bn-att', so it can be spliced straight into
        ' querySelector( ) for both reading and clicking. OrderStart resets it to an empty string.
        Dim tt1 As String
        ' The side label, 買い or 売り, set only on the margin path and used in the
        ' disabled-trade-type failure message.
        Dim Ss As String

        ' InitializeAsync runs only when AssignForm returns True; every later step reaches the
        ' page through view2 and Form.
        If AssignForm("松井", m_userid, m_pass, m_meigi, Me) Then
            Await InitializeAsync()
        End If
' Re-entry point for a retry. result starts at 1 and mess empty, and each failure branch below
' overwrites both before it jumps to pend.
OrderStart:
        tt1 = ""
        ' All trace lines go to Log.txt with an R: code, so a run can be followed step by step in
        ' the log.
        DebugPrint("ClassMatsuiE::OrderEntryT R:000", "Log.txt")

        result = 1
        mess = ""

        ' After ConvMarketCode, the one-letter codes are turned into the option values of the
        ' market select box: t→1, n→3, f→4, s→5, PTSJ→11. Any other value passes through
        ' unchanged, so a caller may also give the option value directly.
        aMarket = ConvMarketCode(aMarket)
        If aMarket = "t" Then
            aMarket = "1"
        ElseIf aMarket = "n" Then
            aMarket = "3"
        ElseIf aMarket = "f" Then
            aMarket = "4"
        ElseIf aMarket = "s" Then
            aMarket = "5"
        ElseIf aMarket = "PTSJ" Then
            aMarket = "11"
        End If

        ' Later branches test the converted values against labels such as 現物, 制度, 無期限, 指値 and 逆指,
        ' so these two conversions must run before any of them.
        a取引区分 = Conv取引区分(a取引区分)
        a執行 = Conv執行条件(a執行, True)
        ' A missing price becomes 0, so the price fields receive "0" and the auto-adjust helpers
        ' receive a number instead of Nothing.
        If IsNothing(aValue) Then aValue = 0

        Try
            ' A hidden form always triggers a full login. A visible one is reused only when its
            ' page is inside the member area; any other page logs in again.
            If Form.Visible = False Then
                DebugPrint("ClassMatsuiE::OrderEntryT R:001", "Log.txt")
                Await LoginT()
            Else
                DebugPrint("ClassMatsuiE::OrderEntryT R:002", "Log.txt")
                ' In the member area the 株式取引 tab is clicked, and the page must show 株価情報 within
                ' m_option_timeout. If the wait leaves ReturnCd at 8, LoginT runs once more, and
                ' the checks below then see whatever ReturnCd LoginT leaves.
                If InStr(view2.CoreWebView2.Source, "https://trade.matsui.co.jp/mgap/member") > 0 Then
                    Await ClickByText("li", "株式取引", 1)
                    Await EdgeComplete("株価情報", m_option_timeout, 0)
                    System.Threading.Thread.Sleep(m_option_sleep)
                    If ReturnCd = 8 Then
                        Await LoginT()
                    End If
                Else
                    DebugPrint("ClassMatsuiE::OrderEntryT R:003", "Log.txt")
                    Await LoginT()
                End If
            End If
            ' ReturnCd 8, 9, -1 or -2 after login ends the run as aborted (-2) before anything is
            ' entered.
            If ReturnCd = 8 Then
                DebugPrint("ClassMatsuiE::OrderEntryT R:004", "Log.txt")
                result = -2
                GoTo pend
            End If
            If ReturnCd = 9 Or ReturnCd = -1 Or ReturnCd = -2 Then
                DebugPrint("ClassMatsuiE::OrderEntryT R:005", "Log.txt")
                result = -2
                GoTo pend
            End If

            ' The pause lets the stock screen settle before the search box is written.
            System.Threading.Thread.Sleep(m_option_sleep)
            DebugPrint("ClassMatsuiE::OrderEntryT R:006", "Log.txt")

            ' JavaScriptStringEncode escapes quotes and backslashes in the code so the string
            ' literal cannot break the script. The value is assigned as a one-element array, which
            ' the browser turns into its single element as text, so ['1234'] becomes "1234".
            Await view2.ExecuteScriptAsync("document.querySelector('input.common-input').value=['" + HttpUtility.JavaScriptStringEncode(CStr(aCode)) + "'];")
            ' Snapshot of the page before searching; the loop below treats any difference from it
            ' as proof that the search result has loaded.
            preHtml = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;"))

            stopwatch = New System.Diagnostics.Stopwatch
            stopwatch.Restart()
            ' Each pass clicks the search button again and rereads the body until the HTML differs
            ' from the snapshot. If m_option_timeout milliseconds pass first, the run fails with
            ' -1 and 銘柄指定 timeout.
            Do
                Await view2.ExecuteScriptAsync("document.querySelector('div.common-search-exe-btn').click();")
                Await EdgeComplete("", 0, 0)
                html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;"))
                If preHtml <> html Then Exit Do
                If m_option_timeout < stopwatch.ElapsedMilliseconds Then
                    DebugPrint("ClassMatsuiE::OrderEntryT R:006-1", "Log.txt")
                    mess = "失敗(銘柄指定 timeout)"
                    result = -1
                    GoTo pend
                End If
            Loop

            ' While the page text still contains データがありません, it is polled again with no pause
            ' between reads. The budget here is m_option_sleep, not m_option_timeout; with a sleep
            ' of 500 the code is given up as missing after about 500 ms. Any text without that
            ' phrase ends the wait at once.
            stopwatch.Restart()
            Do
                html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerText;"))
                If InStr(html, "データがありません") Then
                    If m_option_sleep < stopwatch.ElapsedMilliseconds Then
                        DebugPrint("ClassMatsuiE::OrderEntryT R:006-2", "Log.txt")
                        result = -1
                        mess = "TimeOut(銘柄がありません)"
                        GoTo pend
                    End If
                Else
                    Exit Do
                End If
            Loop

            '現物買い
            '現物売りはオプション画面を開いて市場を選択後
            If a取引区分 = "現物" Then
                ' Opens the cash-buy panel; everything up to the confirmation submit uses spot-buy
                ' selectors.
                Await view2.ExecuteScriptAsync("document.querySelector('div.make-order-btn.js-spot-buy').click();")
                Await EdgeComplete("", 0, 0)
                System.Threading.Thread.Sleep(m_option_sleep)

                DebugPrint("ClassMatsuiE::OrderEntryT R:007", "Log.txt")
                ' Inside the cash path the second half of this test is always false, so the market
                ' is set only when aMarket is not empty; an empty market keeps the panel's
                ' default.
                If aMarket <> "" Or a取引区分 <> "現物" Then
                    ' ExecuteScriptAsync returns JSON, so quotes inside the returned HTML come
                    ' back as \". The search text therefore includes the backslashes; for market 3
                    ' it looks for value=\"3\". A market with no such option fails with 市場指定エラー.
                    html = Await view2.ExecuteScriptAsync("document.querySelector('div#spot-buy select').outerHTML;")
                    If InStr(html, "value=\""" + aMarket & "\""") > 0 Then
                        Await view2.ExecuteScriptAsync("document.querySelector('div#spot-buy select').value='" + aMarket + "';")
                    Else
                        mess = "失敗(市場指定エラー)"
                        result = -1
                        GoTo pend
                    End If
                End If

                ' The order-type radio for stop and trailing orders is clicked first, with a
                ' pause, because it decides which price inputs the later steps write into.
                If a執行 = "逆指" Then  '（逆指の注文は、現物信用とも値段は不要）
                    DebugPrint("ClassMatsuiE: OrderEntryT R: 005", "Log.txt")
                    Await view2.ExecuteScriptAsync("document.querySelector('input#spot-buy-odr-typ-stop').click();")
                    System.Threading.Thread.Sleep(m_option_sleep)
                ElseIf a執行 = "追跡指値" Then     '（追跡指値注文は、現物信用とも値段は不要）
                    DebugPrint("ClassMatsuiE: OrderEntryT R: 006", "Log.txt")
                    Await view2.ExecuteScriptAsync("document.querySelector('input#spot-buy-odr-typ-trael-limit').click();")
                    System.Threading.Thread.Sleep(m_option_sleep)
                End If

                ' With no account given, the panel's default account is kept. Otherwise 特定, 一般 and
                ' NISA each map to one radio selector.
                If a口座 Is Nothing Or a口座 = "" Then
                    DebugPrint("ClassMatsuiE::OrderEntryT R:007-1", "Log.txt")
                Else
                    DebugPrint("ClassMatsuiE::OrderEntryT R:007-2", "Log.txt")
                    If a口座 = "特定" Then
                        tt1 = "'#spot-buy-acct-typ-sp'"
                    ElseIf a口座 = "一般" Then
                        tt1 = "'#spot-buy-acct-typ-gen'"
                    ElseIf a口座 = "NISA" Then
                        tt1 = "'#spot-buy-acct-typ-nisa'"
                    End If
                    ' A result of "null" means querySelector found no element for that account,
                    ' which fails as 口座エラー, and so does a disabled option. Only an enabled option
                    ' is clicked.
                    html = ConvHTML(Await view2.ExecuteScriptAsync("document.querySelector(" & tt1 & ").outerHTML;"))
                    If html = "null" Then
                        mess = "失敗(口座エラー)"
                        result = -1
                        GoTo pend
                    Else
                        If InStr(html, "class=disabled") > 0 Then   'クラスにdisabledがある場合はそもそも親クラスdisabled
                            mess = "失敗(口座エラー)"
                            result = -1
                            GoTo pend
                        Else
                            Await view2.ExecuteScriptAsync("document.querySelector(" & tt1 & ").click();")
                        End If

                    End If
                End If
                '+++++++++++++++++++++++++++++++++
                　'指値自動調整

                If m_option_指値自動調整 Then
                    ' When auto-adjust is on, the panel's lower and upper price limits are read
                    ' and cleaned of commas and JSON quotes, so "1,234" becomes 1234. The lower
                    ' limit goes to Mprice and the upper to Hprice. An empty or non-numeric limit
                    ' makes CDbl throw, which ends the run in the Catch block.
                    Dim Mprice As Double
                    txt = Await view2.ExecuteScriptAsync("document.querySelector('span#spot-buy-lower-limit').innerText;")
                    txt = Trimt(Trimz(txt))
                    txt = Replace(txt, ",", "")
                    txt = Replace(txt, Chr(&H22), "")

                    Mprice = CDbl(txt)

                    txt = Await view2.ExecuteScriptAsync("document.querySelector('span#spot-buy-upper-limit').innerText;")
                    txt = Trimt(Trimz(txt))
                    txt = Replace(txt, ",", "")
                    txt = Replace(txt, Chr(&H22), "")

                    Dim Hprice As Double

                    Hprice = CDbl(txt)
                    DebugPrint("ClassMatsuiE: OrderEntryT   R: D008", "Log.txt")
                    ' The helper is chosen by execution condition: plain limit types use 指値自動調整,
                    ' stop orders use 逆指値自動調整 and trailing orders use OCO自動調整. Market-type
                    ' conditions call none, and all run before any price field is written.
                    Select Case a執行
                        Case "指値", "寄指", "引指", "指成", "不成", "ＩＯＣ指"
                            指値自動調整(aValue, a執行, aNum, Hprice, Mprice)
                        Case "逆指"
                            逆指値自動調整(aValue, a逆指値発動後指値, a執行, aNum, Hprice, Mprice)
                        Case "追跡指値"
                            OCO自動調整(aValue, a追跡トリガー, a追跡予約値段, a執行, aNum, Hprice, Mprice)
                    End Select

                End If
                '+++++++++++++++++++++++++++++++++

                '執行条件以前に数量を入れる。（執行条件選択後、数量がリセットされる為）
                Await view2.ExecuteScriptAsync("document.querySelector('div#spot-buy-odr-stock input').value='" & Math.Abs(aNum) & "';")

                ' Market-type conditions click limit-order-check-0 and then their
                ' execution-condition radio. Limit-type conditions write aValue into the price box
                ' first. Any condition not listed fails with 執行区分エラー before anything is submitted.
                DebugPrint("ClassMatsuiE::OrderEntryT R:009", "Log.txt")
                Select Case a執行
                    Case "成行"
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-buy-limit-order-check-0').click();")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-buy-exec-cond-cd-none').click();")
                    Case "寄成"
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-buy-limit-order-check-0').click();")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-buy-exec-cond-cd-no-limit-odr-close').click();")
                    Case "引成"
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-buy-limit-order-check-0').click();")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-buy-exec-cond-cd-last-closing-no-limit-odr-open').click();")
                    Case "ＩＯＣ成"
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-buy-limit-order-check-0').click();")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-buy-exec-cond-cd-ioc').click();")
                    Case "指値"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#spot-buy-price input').value='" & aValue & "';")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-buy-exec-cond-cd-none').click();")
                    Case "寄指"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#spot-buy-price input').value='" & aValue & "';")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-buy-exec-cond-cd-no-limit-odr-close').click();")
                    Case "引指"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#spot-buy-price input').value='" & aValue & "';")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-buy-exec-cond-cd-last-closing-no-limit-odr-open').click();")
                    Case "ＩＯＣ指"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#spot-buy-price input').value='" & aValue & "';")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-buy-exec-cond-cd-ioc').click();")
                    Case "不成", "指成"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#spot-buy-price input').value='" & aValue & "';")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-buy-exec-cond-cd-last-closing-limit-odr-close').click();")
                    Case "逆指"
                        ' For a stop order aValue is the trigger price. A post-trigger price of 0
                        ' clicks limit-order-check-1 instead of writing a reserve price.
                        Await view2.ExecuteScriptAsync("document.querySelector('div#spot-buy-trigger-price input').value='" & aValue & "';")
                        If a逆指値発動後指値 = 0 Then
                            Await view2.ExecuteScriptAsync("document.querySelector('input#spot-buy-limit-order-check-1').click();")
                        Else
                            Await view2.ExecuteScriptAsync("document.querySelector('div#spot-buy-reserve-price input').value='" & a逆指値発動後指値 & "';")
                        End If
                    Case "追跡指値"
                        ' A trailing order writes three values: aValue as the price, a追跡トリガー as
                        ' the trigger, and a追跡予約値段 as the reserve price, or the check-1 option
                        ' when that is 0.
                        Await view2.ExecuteScriptAsync("document.querySelector('div#spot-buy-price input').value='" & aValue & "';")
                        Await view2.ExecuteScriptAsync("document.querySelector('div#spot-buy-trigger-price input').value='" & a追跡トリガー & "';")
                        If a追跡予約値段 = 0 Then
                            Await view2.ExecuteScriptAsync("document.querySelector('input#spot-buy-limit-order-check-1').click();")
                        Else
                            Await view2.ExecuteScriptAsync("document.querySelector('div#spot-buy-reserve-price input').value='" & a追跡予約値段 & "';")
                        End If
                    Case "最良成"
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-buy-limit-order-check-0').click();")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-buy-exec-cond-cd-sor').click();")
                    Case "最良指"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#spot-buy-price input').value='" & aValue & "';")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-buy-exec-cond-cd-sor').click();")
                    Case Else
                        result = -1
                        mess = "失敗(執行区分エラー)"
                        GoTo pend
                End Select
                ' The two settlement-reservation prices choose the mode. Limit only selects the
                ' limit reservation, stop only selects the stop reservation, and both non-zero
                ' select OCO. With both at 0 no reservation is set. 値幅不成 adds its close condition
                ' only in the modes that carry a limit price.
                If a返済予約指値 <> 0 And a返済予約逆指値 = 0 Then
                    Await view2.ExecuteScriptAsync("document.querySelector('input#spot-buy-payment-reserve-order-limit').click();")
                    Await view2.ExecuteScriptAsync("document.querySelector('div#spot-buy-limit-price input').value='" & Str(a返済予約指値) & "';")
                    If a子1執行 = "値幅不成" Then
                        Await view2.ExecuteScriptAsync("document.querySelector('#spot-buy-payment-exec-cond-cd-last-closing-limit-odr-close').click();")
                    End If
                ElseIf a返済予約指値 = 0 And a返済予約逆指値 <> 0 Then
                    Await view2.ExecuteScriptAsync("document.querySelector('input#spot-buy-payment-reserve-order-stop').click();")
                    Await view2.ExecuteScriptAsync("document.querySelector('div#spot-buy-stop-price input').value='" & Str(a返済予約逆指値) & "';")
                ElseIf a返済予約指値 <> 0 And a返済予約逆指値 <> 0 Then
                    Await view2.ExecuteScriptAsync("document.querySelector('input#spot-buy-payment-reserve-order-oco').click();")
                    Await view2.ExecuteScriptAsync("document.querySelector('div#spot-buy-limit-price input').value='" & Str(a返済予約指値) & "';")
                    Await view2.ExecuteScriptAsync("document.querySelector('div#spot-buy-stop-price input').value='" & Str(a返済予約逆指値) & "';")
                    If a子1執行 = "値幅不成" Then
                        Await view2.ExecuteScriptAsync("document.querySelector('#spot-buy-payment-exec-cond-cd-last-closing-limit-odr-close').click();")
                    End If
                End If

                DebugPrint("ClassMatsuiE::OrderEntryT R:010", "Log.txt")

                '注文期限選択
                If a執行 = "" Or a執行 = "成行" Or a執行 = "指値" Or a執行 = "逆指" Or a執行 = "追跡指値" Then
                    ' A deadline is entered only for an empty condition or for 成行, 指値, 逆指 and
                    ' 追跡指値; other conditions leave the deadline controls untouched. An empty
                    ' deadline picks today.
                    If a注文期限 = "" Then
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-buy-effective-term-today').click();")
                    ElseIf IsNumeric(a注文期限) Then
                        ' An eight-digit yyyymmdd number is formatted with slashes after the
                        ' fourth and sixth digits, and IsDate must accept it, so a month part of
                        ' 13 fails. A numeric value with a fraction passes IsNumeric but makes
                        ' Integer.Parse throw, which ends in the Catch block.
                        txt = Integer.Parse(a注文期限).ToString("0000/00/00")
                        If IsDate(txt) Then
                            html = Await view2.ExecuteScriptAsync("document.querySelectorAll('input#spot-buy-effective-term-designated').length;")
                            ' Clicking the designated-date radio comes before writing the date;
                            ' the pause gives the date picker time to appear.
                            Await view2.ExecuteScriptAsync("document.querySelector('input#spot-buy-effective-term-designated').click();")
                            System.Threading.Thread.Sleep(m_option_sleep)
                            html = Await view2.ExecuteScriptAsync("document.querySelector('li#spot-buy-odr-effective-date-picker input').outerHTML;")
                            Await view2.ExecuteScriptAsync("document.querySelector('li#spot-buy-odr-effective-date-picker input').value='" & txt & "';")
                        Else
                            result = -1
                            mess = "失敗(注文期限がyyyymmddになっていません。)"
                            GoTo pend
                        End If
                    Else
                        result = -1
                        mess = "失敗(注文期限に数値以外の文字が含まれています。)"
                        GoTo pend
                    End If
                End If


                '返済注文期限選択
                If a返済注文期限 = "" Then
                    ' The settlement deadline is set whether or not a reservation was chosen
                    ' above, and it follows the same rules: empty means today, eight digits mean a
                    ' date, anything else fails.
                    Await view2.ExecuteScriptAsync("document.querySelector('input#spot-buy-payment-reserve-order-effective-term-today').click();")
                ElseIf IsNumeric(a返済注文期限) Then
                    DebugPrint("ClassMatsuiE::OrderEntryT R:011", "Log.txt")
                    txt = Integer.Parse(a返済注文期限).ToString("0000/00/00")
                    If IsDate(txt) Then
                        html = Await view2.ExecuteScriptAsync("document.querySelector('input#spot-buy-payment-reserve-order-effective-term-designated').outerHTML;")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#spot-buy-payment-reserve-order-effective-term-designated').click();")
                        System.Threading.Thread.Sleep(m_option_sleep)
                        html = Await view2.ExecuteScriptAsync("document.querySelector('li#spot-buy-payment-reserve-valid-date-picker input').outerHTML;")
                        Await view2.ExecuteScriptAsync("document.querySelector('li#spot-buy-payment-reserve-valid-date-picker input').value='" & txt & "';")
                    Else
                        result = -1
                        mess = "失敗(返済注文期限がyyyymmddになっていません。)"
                        GoTo pend
                    End If
                Else
                    result = -1
                    mess = "失敗(返済注文期限に数値以外の文字が含まれています。)"
                    GoTo pend
                End If

                '発注ボタンを押す
                DebugPrint("ClassMatsuiE::OrderEntryT R:012", "Log.txt")
                ' Submitting moves to the confirmation page, which is checked after both branches
                ' join.
                html = Await view2.ExecuteScriptAsync("document.querySelector('div#spot-buy-main-column div.common-btn-exe').outerHTML;")
                Await view2.ExecuteScriptAsync("document.querySelector('div#spot-buy-main-column div.common-btn-exe').click();")
                Await EdgeComplete("", 0, 0)
                System.Threading.Thread.Sleep(m_option_sleep)

            Else

                '信用
                Await view2.ExecuteScriptAsync("document.querySelector('div.make-order-btn.js-margin-attr').click();")
                ' Opens the margin panel; from here on, selectors use the margin-attr prefix.
                Await EdgeComplete("", 0, 0)
                System.Threading.Thread.Sleep(m_option_sleep)

                DebugPrint("ClassMatsuiE::OrderEntryT R:013", "Log.txt")
                ' Unlike the cash path, the market is always checked here. An empty aMarket passes
                ' only if the select has an option whose value is empty.
                html = Await view2.ExecuteScriptAsync("document.querySelector('div#margin-attr select').outerHTML;")

                If InStr(html, "value=\""" + aMarket & "\""") > 0 Then
                    Await view2.ExecuteScriptAsync("document.querySelector('div#margin-attr select').value='" + aMarket + "';")
                Else
                    mess = "失敗(市場指定エラー)"
                    result = -1
                    GoTo pend
                End If

                ' As on the cash path, stop and trailing order types are chosen before the fields,
                ' with a pause after the click.
                If a執行 = "逆指" Then  '（逆指の注文は、信用信用とも値段は不要）
                    DebugPrint("ClassMatsuiE: OrderEntryT R: 013", "Log.txt")
                    Await view2.ExecuteScriptAsync("document.querySelector('input#margin-attr-odr-typ-stop-margin-att').click();")
                    System.Threading.Thread.Sleep(m_option_sleep)
                ElseIf a執行 = "追跡指値" Then     '（追跡指値注文は、信用信用とも値段は不要）
                    DebugPrint("ClassMatsuiE: OrderEntryT R: 014", "Log.txt")
                    Await view2.ExecuteScriptAsync("document.querySelector('input#margin-attr-odr-typ-trael-limit-margin-att').click();")
                    System.Threading.Thread.Sleep(m_option_sleep)
                End If


                DebugPrint("ClassMatsuiE::OrderEntryT R:015", "Log.txt")
                ' The sign of aNum chooses the side: a positive number buys and zero or a negative
                ' number sells. The trade type then picks the matching radio for 制度, 無期限, 1日 or
                ' 短期.
                If aNum > 0 Then
                    Ss = "買い"
                    If a取引区分 = "制度" Then
                        tt1 = "'input#margin-attr-trd-typ-buy-bn-att'"
                    ElseIf a取引区分 = "無期限" Then
                        tt1 = "'input#margin-attr-trd-typ-buy-mk-att'"
                    ElseIf a取引区分 = "1日" Then
                        tt1 = "'input#margin-attr-trd-typ-buy-yj-att'"
                    ElseIf a取引区分 = "短期" Then
                        tt1 = "'input#margin-attr-trd-typ-buy-short-att'"
                    End If
                Else
                    Ss = "売り"
                    DebugPrint("ClassMatsuiE::OrderEntryT R:016", "Log.txt")
                    If a取引区分 = "制度" Then
                        tt1 = "'input#margin-attr-trd-typ-sell-bn-att'"
                    ElseIf a取引区分 = "無期限" Then
                        tt1 = "'input#margin-attr-trd-typ-sell-mk-att'"
                    ElseIf a取引区分 = "1日" Then
                        tt1 = "'input#margin-attr-trd-typ-sell-yj-att'"
                    ElseIf a取引区分 = "短期" Then
                        tt1 = "'input#margin-attr-trd-typ-sell-short-att'"
                    End If
                End If

                ' Quotes and backslashes are stripped so the class test can match plain text;
                ' class=\"disabled\" becomes class=disabled. A disabled option fails with a
                ' message naming both parts, for example 失敗(制度×売りは注文できません。).
                html = Await view2.ExecuteScriptAsync("document.querySelector(" & tt1 & ").outerHTML;")
                html = Replace(Replace(html, Chr(&H22), ""), "\", "")
                If InStr(html, "class=disabled") > 0 Then   'クラスにdisabledがある場合はそもそも親クラスdisabled
                    mess = "失敗(" & a取引区分 & "×" & Ss & "は注文できません。)"
                    result = -1
                    GoTo pend
                Else
                    Await view2.ExecuteScriptAsync("document.querySelector(" & tt1 & ").click();")
                End If

                ' Account selection works as on the cash path, but with margin selectors: no
                ' account keeps the default, and a missing or disabled option fails as 口座エラー.
                If a口座 Is Nothing Or a口座 = "" Then
                    DebugPrint("ClassMatsuiE::OrderEntryT R:017-1", "Log.txt")
                Else
                    DebugPrint("ClassMatsuiE::OrderEntryT R:017-2", "Log.txt")
                    If a口座 = "特定" Then
                        tt1 = "'#margin-attr-acct-typ-sp-margin-att'"
                    ElseIf a口座 = "一般" Then
                        tt1 = "'#margin-attr-acct-typ-gen-margin-att'"
                    ElseIf a口座 = "NISA" Then
                        tt1 = "'#margin-attr-acct-typ-nisa-margin-att'"
                    End If
                    html = ConvHTML(Await view2.ExecuteScriptAsync("document.querySelector(" & tt1 & ").outerHTML;"))
                    If html = "null" Then
                        mess = "失敗(口座エラー)"
                        result = -1
                        GoTo pend
                    Else
                        If InStr(html, "class=disabled") > 0 Then   'クラスにdisabledがある場合はそもそも親クラスdisabled
                            mess = "失敗(口座エラー)"
                            result = -1
                            GoTo pend
                        Else
                            Await view2.ExecuteScriptAsync("document.querySelector(" & tt1 & ").click();")
                        End If

                    End If
                End If
                '+++++++++++++++++++++++++++++++++
                　'指値自動調整

                If m_option_指値自動調整 Then
                    ' Same limit reading and helper dispatch as the cash path, but from the margin
                    ' panel's lower-limit and upper-limit spans.
                    Dim Mprice As Double
                    txt = Await view2.ExecuteScriptAsync("document.querySelector('span#margin-attr-lower-limit-att').innerText;")
                    txt = Trimt(Trimz(txt))
                    txt = Replace(txt, ",", "")
                    txt = Replace(txt, Chr(&H22), "")

                    Mprice = CDbl(txt)

                    txt = Await view2.ExecuteScriptAsync("document.querySelector('span#margin-attr-upper-limit-att').innerText;")
                    txt = Trimt(Trimz(txt))
                    txt = Replace(txt, ",", "")
                    txt = Replace(txt, Chr(&H22), "")

                    Dim Hprice As Double

                    Hprice = CDbl(txt)
                    DebugPrint("ClassMatsuiE: OrderEntryT   R: D008", "Log.txt")
                    DebugPrint("ClassMatsuiE::OrderEntryT   R:D018", "Log.txt")
                    Select Case a執行
                        Case "指値", "寄指", "引指", "指成", "不成", "ＩＯＣ指"
                            指値自動調整(aValue, a執行, aNum, Hprice, Mprice)
                        Case "逆指"
                            逆指値自動調整(aValue, a逆指値発動後指値, a執行, aNum, Hprice, Mprice)
                        Case "追跡指値"
                            OCO自動調整(aValue, a追跡トリガー, a追跡予約値段, a執行, aNum, Hprice, Mprice)
                    End Select

                End If
                '+++++++++++++++++++++++++++++++++

                '執行条件以前に数量を入れる。（執行条件選択後、数量がリセットされる為）

                Await view2.ExecuteScriptAsync("document.querySelector('div#margin-attr-odr-stock-att input').value='" & Math.Abs(aNum) & "';")

                ' Quantity is always positive here because the side was already chosen by the
                ' trade-type radio.
                DebugPrint("ClassMatsuiE::OrderEntryT R:019", "Log.txt")
                ' Several conditions click more than one selector in turn, with and without the
                ' input or buy parts of the id, so that whichever form of the option the panel
                ' shows gets clicked. Unlisted conditions fail with 執行区分エラー.
                Select Case a執行
                    Case "成行"
                        Await view2.ExecuteScriptAsync("document.querySelector('input#margin-attr-limit-order-check-margin-att-0').click();")
                    Case "寄成"
                        Await view2.ExecuteScriptAsync("document.querySelector('input#margin-attr-limit-order-check-margin-att-0').click();")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#margin-attr-buy-exec-cond-cd-no-limit-odr-close-att').click();")
                        Await view2.ExecuteScriptAsync("document.querySelector('#margin-attr-exec-cond-cd-no-limit-odr-close-att').click();")
                    Case "引成"
                        Await view2.ExecuteScriptAsync("document.querySelector('#margin-attr-limit-order-check-margin-att-0').click();")
                        Await view2.ExecuteScriptAsync("document.querySelector('#margin-attr-exec-cond-cd-no-limit-odr-open-att').click();")
                        Await view2.ExecuteScriptAsync("document.querySelector('#margin-attr-exec-cond-cd-last-closing-no-limit-odr-open-att').click();")
                    Case "ＩＯＣ成"
                        Await view2.ExecuteScriptAsync("document.querySelector('input#margin-attr-limit-order-check-margin-att-0').click();")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#margin-attr-buy-exec-cond-cd-ioc-att').click();")
                        Await view2.ExecuteScriptAsync("document.querySelector('#margin-attr-exec-cond-cd-ioc-att').click();")
                    Case "指値"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#margin-attr-price-att input').value='" & aValue & "';")
                    Case "寄指"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#margin-attr-price-att input').value='" & aValue & "';")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#margin-attr-buy-exec-cond-cd-no-limit-odr-close-att').click();")
                        Await view2.ExecuteScriptAsync("document.querySelector('#margin-attr-exec-cond-cd-no-limit-odr-close-att').click();")
                    Case "引指"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#margin-attr-price-att input').value='" & aValue & "';")
                        Await view2.ExecuteScriptAsync("document.querySelector('#margin-attr-exec-cond-cd-no-limit-odr-open-att').click();")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#margin-attr-exec-cond-cd-last-closing-no-limit-odr-open-att').click();")
                        Await view2.ExecuteScriptAsync("document.querySelector('#margin-attr-exec-cond-cd-last-closing-no-limit-odr-open-att').click();")
                    Case "ＩＯＣ指"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#margin-attr-price-att input').value='" & aValue & "';")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#margin-attr-buy-exec-cond-cd-ioc-att').click();")
                        Await view2.ExecuteScriptAsync("document.querySelector('#margin-attr-exec-cond-cd-ioc-att').click();")
                    Case "不成", "指成"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#margin-attr-price-att input').value='" & aValue & "';")
                        Await view2.ExecuteScriptAsync("document.querySelector('#margin-attr-exec-cond-cd-limit-odr-close-att').click();")
                        Await view2.ExecuteScriptAsync("document.querySelector('#margin-attr-exec-cond-cd-last-closing-limit-odr-close-att').click();")
                    Case "逆指"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#margin-attr-trigger-price-att input').value='" & aValue & "';")
                        If a逆指値発動後指値 = 0 Then
                            Await view2.ExecuteScriptAsync("document.querySelector('input#margin-attr-limit-order-check-margin-att-1').click();")
                        Else
                            Await view2.ExecuteScriptAsync("document.querySelector('div#margin-attr-reserve-price-att input').value='" & a逆指値発動後指値 & "';")
                        End If
                    Case "追跡指値"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#margin-attr-price-att input').value='" & aValue & "';")
                        Await view2.ExecuteScriptAsync("document.querySelector('div#margin-attr-trigger-price-att input').value='" & a追跡トリガー & "';")
                        If a追跡予約値段 = 0 Then
                            Await view2.ExecuteScriptAsync("document.querySelector('input#margin-attr-limit-order-check-margin-att-1').click();")
                        Else
                            Await view2.ExecuteScriptAsync("document.querySelector('div#margin-attr-reserve-price-att input').value='" & a追跡予約値段 & "';")
                        End If
                    Case "最良成"
                        Await view2.ExecuteScriptAsync("document.querySelector('input#margin-attr-limit-order-check-margin-att-0').click();")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#margin-attr-exec-cond-cd-sor-att').click();")
                        Await view2.ExecuteScriptAsync("document.querySelector('#margin-attr-exec-cond-cd-sor-att').click();")
                    Case "最良指"
                        Await view2.ExecuteScriptAsync("document.querySelector('div#margin-attr-price-att input').value='" & aValue & "';")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#margin-attr-exec-cond-cd-sor-att').click();")
                        Await view2.ExecuteScriptAsync("document.querySelector('#margin-attr-exec-cond-cd-sor-att').click();")
                    Case Else
                        result = -1
                        mess = "失敗(執行区分エラー)"
                        GoTo pend
                End Select

                ' The settlement reservation uses the same three modes as the cash path, mapped to
                ' the profiting, losscut and profiting-losscut radios.
                If a返済予約指値 <> 0 And a返済予約逆指値 = 0 Then
                    Await view2.ExecuteScriptAsync("document.querySelector('input#margin-attr-repayment-reserve-order-profiting-att').click();")
                    Await view2.ExecuteScriptAsync("document.querySelector('div#margin-attr-limit-price-att input').value='" & Str(a返済予約指値) & "';")
                    If a子1執行 = "値幅不成" Then
                        Await view2.ExecuteScriptAsync("document.querySelector('#margin-attr-payment-exec-cond-cd-last-closing-limit-odr-close').click();")
                    End If
                ElseIf a返済予約指値 = 0 And a返済予約逆指値 <> 0 Then
                    Await view2.ExecuteScriptAsync("document.querySelector('input#margin-attr-repayment-reserve-order-losscut-att').click();")
                    Await view2.ExecuteScriptAsync("document.querySelector('div#margin-attr-stop-price-att input').value='" & Str(a返済予約逆指値) & "';")
                ElseIf a返済予約指値 <> 0 And a返済予約逆指値 <> 0 Then
                    Await view2.ExecuteScriptAsync("document.querySelector('input#margin-attr-repayment-reserve-order-profiting-losscut-att').click();")
                    Await view2.ExecuteScriptAsync("document.querySelector('div#margin-attr-limit-price-att input').value='" & Str(a返済予約指値) & "';")
                    Await view2.ExecuteScriptAsync("document.querySelector('div#margin-attr-stop-price-att input').value='" & Str(a返済予約逆指値) & "';")
                    If a子1執行 = "値幅不成" Then
                        Await view2.ExecuteScriptAsync("document.querySelector('#margin-attr-payment-exec-cond-cd-last-closing-limit-odr-close').click();")
                    End If
                End If


                DebugPrint("ClassMatsuiE::OrderEntryT R:020", "Log.txt")
                '注文期限選択=======================
                If a執行 = "" Or a執行 = "成行" Or a執行 = "指値" Or a執行 = "逆指" Or a執行 = "追跡指値" Then
                    ' The order deadline follows the same rules as on the cash path, using the
                    ' margin valid-term radios and date picker.
                    If a注文期限 = "" Then
                        Await view2.ExecuteScriptAsync("document.querySelector('input#margin-attr-valid-term-today-att').click();")
                    ElseIf IsNumeric(a注文期限) Then
                        txt = Integer.Parse(a注文期限).ToString("0000/00/00")
                        If IsDate(txt) Then
                            Await view2.ExecuteScriptAsync("document.querySelector('input#margin-attr-valid-term-designated-att').click();")
                            System.Threading.Thread.Sleep(m_option_sleep)

                            Await view2.ExecuteScriptAsync("document.querySelector('li#margin-attr-odr-effective-date-picker-att input').value='" & txt & "';")
                        Else
                            result = -1
                            mess = "失敗(注文期限がyyyymmddになっていません。)"
                            GoTo pend
                        End If
                    Else
                        result = -1
                        mess = "失敗(注文期限に数値以外の文字が含まれています。)"
                        GoTo pend
                    End If
                End If

                '返済注文期限選択
                If a返済注文期限 = "" Then
                    ' The settlement deadline is entered as on the cash path; its date picker id
                    ' here has no -att suffix.
                    Await view2.ExecuteScriptAsync("document.querySelector('input#margin-attr-repayment-reserve-order-valid-term-today-att').click();")
                ElseIf IsNumeric(a返済注文期限) Then
                    DebugPrint("ClassMatsuiE::OrderEntryT R:011", "Log.txt")
                    txt = Integer.Parse(a返済注文期限).ToString("0000/00/00")
                    If IsDate(txt) Then
                        Await view2.ExecuteScriptAsync("document.querySelector('input#margin-attr-repayment-reserve-order-valid-term-designated-att').click();")
                        System.Threading.Thread.Sleep(m_option_sleep)

                        Await view2.ExecuteScriptAsync("document.querySelector('li#margin-attr-payment-reserve-valid-date-picker input').value='" & txt & "';")
                    Else
                        result = -1
                        mess = "失敗(返済注文期限がyyyymmddになっていません。)"
                        GoTo pend
                    End If
                Else
                    result = -1
                    mess = "失敗(返済注文期限に数値以外の文字が含まれています。)"
                    GoTo pend
                End If

                '発注ボタンを押す
                DebugPrint("ClassMatsuiE::OrderEntryT R:022", "Log.txt")
                ' Submits the margin order to the confirmation page.
                Await view2.ExecuteScriptAsync("document.querySelector('div#margin-attr-common-btn-exe-att').click();")
                Await EdgeComplete("", 0, 0)
                System.Threading.Thread.Sleep(m_option_sleep)

            End If

            'User_confirmブロック確認
            DebugPrint("ClassMatsuiE::OrderEntryT R:024", "Log.txt")
            ' From here both paths share one confirmation page. Known error texts are tested in
            ' order and the first match decides. Input problems give -1, a closed market or batch
            ' processing gives -2 with a message box, and margin bans give 0.
            html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
            If InStr(html, "値段エラー：返済予約注文の損切り値幅が制限値幅の範囲外です") Then
                DebugPrint("ClassMatsuiE::OrderEntryT R:024-1", "Log.txt")
                result = -1
                mess = "失敗(値幅エラー)"
                GoTo pend
            End If
            If InStr(html, "ただいまこの市場での注文は受付けておりません。") Then
                DebugPrint("ClassMatsuiE::OrderEntryT R:024-2", "Log.txt")
                result = -2
                mess = "失敗(時間外エラー)"
                DebugMsgBox("受付時間外です。", MsgBoxStyle.Exclamation, "")
                GoTo pend
            End If
            If InStr(html, "データ一括処理終了後、再度お手続きください") Then
                DebugPrint("ClassMatsuiE::OrderEntryT R:024-3", "Log.txt")
                result = -2
                mess = "失敗(データ一括処理中)"
                DebugMsgBox("データ一括処理中です。", MsgBoxStyle.Exclamation, "")
                GoTo pend
            End If
            If InStr(html, "株数が無効です。売買単位、数量をご確認ください。") Then
                DebugPrint("ClassMatsuiE::OrderEntryT R:024-4", "Log.txt")
                result = -1
                mess = "失敗(売買単位不正)"
                GoTo pend
            End If
            If InStr(html, "制限値幅の範囲内でご注文ください。") Then
                DebugPrint("ClassMatsuiE::OrderEntryT R:024-5", "Log.txt")
                result = -1
                mess = "失敗(値幅制限エラー)"
                GoTo pend
            End If
            If InStr(html, "ご入力の指値では発注できません。指値の刻み幅を確認してください。") Then
                DebugPrint("ClassMatsuiE::OrderEntryT R:024-6", "Log.txt")
                result = -1
                mess = "失敗(呼値エラー)"
                GoTo pend
            End If
            If InStr(html, "新規買建停止銘柄のため、信用新規買建は行えません") Then
                DebugPrint("ClassMatsuiE::OrderEntryT R:024-7", "Log.txt")
                result = 0
                mess = "失敗(信用新規買建禁止)"
                GoTo pend
            End If
            If InStr(html, "非貸借銘柄のため、ご指定の銘柄の売建は行えません") Then
                DebugPrint("ClassMatsuiE::OrderEntryT R:024-8", "Log.txt")
                result = 0
                mess = "失敗(信用新規売建禁止)"
                GoTo pend
            End If
            If InStr(html, "ご選択の銘柄は信用取引の注文はできません。") Then
                DebugPrint("ClassMatsuiE::OrderEntryT R:024-9", "Log.txt")
                result = 0
                mess = "失敗(信用制限)"
                GoTo pend
            End If
            ' Without the security keyboard the confirmation page was never reached, so the order
            ' ends as 0 even when no known error text matched.
            If InStr(html, "セキュリティキーボード") = 0 Then
                result = 0
                mess = "失敗(何らかのエラーで画面遷移失敗)"
                GoTo pend
            End If
            ' Check_ErrorDisplay is expected to leave any displayed error text in errmess; a
            ' non-empty value ends the run as 0 with that text in mess.
            Await Check_ErrorDisplay()
            If errmess <> "" Then
                result = 0
                mess = "失敗(" & errmess & ")"
                GoTo pend
            End If

            If m_option_OrderVisualConfirm Then
                ' When visual confirmation is on, a False answer from ConfirmOrderVisualAsync
                ' aborts with -2 before the PIN is entered.
                DebugPrint("ClassMatsuiE::OrderEntryT 注文目視確認", "Log.txt")
                If Await ConfirmOrderVisualAsync(32) = False Then
                    DebugPrint("ClassMatsuiE::OrderEntryT 注文目視確認キャンセル", "Log.txt")
                    mess = "中断(注文目視確認キャンセル)"
                    result = -2
                    GoTo pend
                End If
            End If

            'テストモードブロック
            If m_option_Testmode Then
                ' Test mode stops before the PIN, so nothing is placed, and reports 1 with テスト成功.
                DebugPrint("ClassMatsuiE::OrderEntryT R:025", "Log.txt")
                result = 1
                mess = "テスト成功"
                GoTo test
            End If

            ' mess is set early to 成功 but is overwritten by every branch below.
            DebugPrint("ClassMatsuiE::OrderEntryT R:026", "Log.txt")
            mess = "成功"

            ' The PIN is typed through the page's on-screen keyboard keys found by the given
            ' selector, then the cash or margin execute button is clicked.
            If a取引区分 = "現物" Then
                Await InputKB(m_pin, "div#spot-buy-conf-security-keyboard span.common-key-link.js-keyboard")
                Await view2.ExecuteScriptAsync("document.querySelector('div#main-column div.common-btn-exe').click();")
            Else
                Await InputKB(m_pin, "div#margin-attr-conf-security-keyborad span.common-key-link.js-keyboard")
                Await view2.ExecuteScriptAsync("document.querySelector('div#common-btn-exe-att-conf').click();")
            End If

            Await EdgeComplete("", 0, 0)
            System.Threading.Thread.Sleep(m_option_sleep)



            ' Both forms are read: the HTML for structure checks and failure texts, and the plain
            ' text for the success phrases.
            html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
            txt = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;"))

            ' Both confirmation panes still present after execute means the click did not take;
            ' the run aborts with -2 and a message box.
            If InStr(html, "<div class=confirm-pane>") <> 0 And InStr(html, "<div class=confirm-pane-att>") <> 0 Then
                DebugPrint("ClassMatsuiE::OrderEntryT R:E000", "Log.txt")
                mess = "失敗(注文ボタンが効かない問題が発生。Edge窓を閉じて再度お試し下さい)"
                DebugMsgBox("注文ボタンが効かない問題が発生しました。Edge窓を閉じて再度お試し下さい", MsgBoxStyle.OkOnly, "")
                result = -2
                GoTo pend
            End If


            ' Success needs both 注文を受け付けました and 注文照会へ in the page text. The jump button then opens
            ' the order inquiry page, and control leaves through test so pend still runs.
            If InStr(txt, "注文を受け付けました") <> 0 And Not IsNothing(InStr(txt, "注文を受け付けました")) And InStr(txt, "注文照会へ") <> 0 And Not IsNothing(InStr(txt, "注文照会へ")) Then
                DebugPrint("ClassMatsuiE::OrderEntryT R:027", "Log.txt")
                result = 1
                mess = "成功"
                If a取引区分 = "現物" Then
                    Await view2.ExecuteScriptAsync("document.querySelector('div#common-btn-jump-inv').click();")
                Else
                    Await view2.ExecuteScriptAsync("document.querySelector('div#common-btn-jump-inv-att-comp').click();")
                End If
                Await EdgeComplete("", 0, 0)
                System.Threading.Thread.Sleep(m_option_sleep)
                GoTo test
            End If

            '失敗画面
            result = -1
            ' A second request for the PIN after it was entered means the confirmation did not
            ' take. The form is closed and the run ends with the -1 set above.
            If InStr(html, "取引暗証番号を入力してください") Then
                DebugPrint("ClassMatsuiE::OrderEntryT R:E001", "Log.txt")
                mess = "失敗(システムエラー)"
                view2.Stop()
                Form.Close()
                GoTo okend
            End If
            ' Buying-power shortages end as -2 when m_option_余力不足時中断 is set and as -1 otherwise.
            ' The same rule holds for the 余力エラー and 上限数量エラー texts below.
            If InStr(html, "新規建余力が不足しています") Then
                DebugPrint("ClassMatsuiE::OrderEntryT R:E002", "Log.txt")
                mess = "失敗(新規建余力不足)"
                If m_option_余力不足時中断 Then
                    result = -2
                Else
                    result = -1
                End If
                GoTo pend
            End If
            If InStr(html, "買付余力が不足しています") Then
                DebugPrint("ClassMatsuiE::OrderEntryT R:E003", "Log.txt")
                mess = "失敗(買付余力不足)"
                If m_option_余力不足時中断 Then
                    result = -2
                Else
                    result = -1
                End If
                GoTo pend
            End If
            ' A wrong PIN always aborts with -2 and a critical message box, whatever the shortage
            ' option says.
            If InStr(html, "取引暗証番号に誤りがあります") Then
                DebugPrint("ClassMatsuiE::OrderEntryT R:E004", "Log.txt")
                result = -2
                mess = "失敗(取引暗証番号不正)"
                DebugMsgBox("取引暗証番号が正しくありません。処理を中断します。", vbCritical + &H40000, "")
                GoTo pend
            End If
            If InStr(html, "余力エラー：") Then
                DebugPrint("ClassMatsuiE::OrderEntryT R:E005", "Log.txt")
                mess = "失敗(余力エラー)"
                If m_option_余力不足時中断 Then
                    result = -2
                Else
                    result = -1
                End If
                GoTo pend
            End If
            If InStr(html, "上限数量エラー：") Then
                DebugPrint("ClassMatsuiE::OrderEntryT R:E005-1", "Log.txt")
                mess = "失敗(上限数量エラー：売建可能株数の上限等)"
                If m_option_余力不足時中断 Then
                    result = -2
                Else
                    result = -1
                End If
                GoTo pend
            End If

            ' For an application error, the text of the modal dialog body is placed inside mess.
            If InStr(html, "アプリケーションエラー") Then
                DebugPrint("ClassMatsuiE::OrderEntryT R:E006", "Log.txt")
                mess = "失敗(" & Await view2.ExecuteScriptAsync("document.querySelector('body > div.ui-draggable.common-modal.dialog > div.common-modal-body > div').innerText") & ")"
                result = -1
                GoTo pend
            End If

            ' Error text found by Check_ErrorDisplay on the final page ends the run as 0.
            Await Check_ErrorDisplay()
            If errmess <> "" Then
                DebugPrint("ClassMatsuiE::OrderEntryT R:E007", "Log.txt")
                result = 0
                mess = "失敗(" & errmess & ")"
                GoTo pend
            End If

            ' The page matched no known result. The browser is stopped, the form is closed, and
            ' the run ends with -1.
            DebugPrint("ClassMatsuiE::OrderEntryT R:E008", "Log.txt")
            ' This is the fall-through case for a final page that matched nothing above.
            result = -1
            mess = "失敗(システムエラー)"
            view2.Stop()
            Form.Close()
            GoTo okend
            DebugPrint("ClassMatsuiE::OrderEntryT R:Retry", "Log.txt")
' Jumping to this label starts the whole order over from OrderStart, including the login check and
' the search.
I:
            GoTo OrderStart
' Success and test mode jump here, which leaves the Try normally, so both also pass through pend.
test:
        Catch ex As Exception
            ' Any exception ends the run here without passing pend, whether it comes from CDbl,
            ' Integer.Parse or a browser call. ReturnCd becomes 8, mess comes from
            ' HandleOrderException, and FinishSW is set directly because okend is skipped.
            DebugPrint("ClassMatsuiE::OrderEntryT R:080", "Log.txt")
            ReturnCd = 8
            mess = HandleOrderException("OrderEntryT", "発注処理", ex, True, True)
            FinishSW = 1
            Exit Function
        End Try
' Common exit that clears a modal dialog left by a failure, success or test run.
pend:
        DebugPrint("ClassMatsuiE::OrderEntryT R:090", "Log.txt")
        ' "null" means no OK button is on the page, so there is nothing to close. Otherwise it is
        ' clicked and the code pauses.
        If Await view2.ExecuteScriptAsync("document.querySelector('div.common-modal-ok-btn').outerHTML;") = "null" Then GoTo okend
        Await view2.ExecuteScriptAsync("document.querySelector('div.common-modal-ok-btn').click();")
        System.Threading.Thread.Sleep(m_option_sleep)

' FinishSW = 1 is the completion signal for every exit except the Catch block, which sets it
' itself; result and mess are final by this point.
okend:
        FinishSW = 1
    End Function


#End Region


End Class
