' Automates an embedded WebView2 browser through the broker's web pages to place an order that
' closes a position: selling held shares, selling odd-lot shares, or repaying a margin position.
' The flow validates and normalises the arguments, reuses or re-establishes the login, and opens
' the trade entry page. It then fills the stock code or picks the matching position row,
' optionally clamps prices to the daily limit, and fills quantity, market, SOR, execution
' condition, expiry and trade password. Error text shown by the page is mapped into mess and
' result; outside test mode the order button is pressed and the completion page is checked. Every
' exit sets FinishSW to 1, and state is shared with other members through fields such as result,
' mess, errmess, ReturnCd, ErrCd and PUrl. Option Compare Text makes =, <>, Like and InStr without
' a compare argument case-insensitive throughout the file.
Option Compare Text

Imports System.Threading
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class ClassSbiE
    Inherits ClassBase


    ' 現物手仕舞処理（SBI仕様、信用返済にも対応）
    Public Async Function OrderExitT(aCode, aMarket, aNum, a執行, aValue, a取引区分, a逆指値発動後指値, a注文種別, a子1執行, a子1Value, a子1逆指値発動後指値, a子2Value, a子2逆指値発動後指値, a注文期限, aSOR) As Task
        ' Set from the sign of aNum to "返買" (positive) or "返売" (negative) and matched against link
        ' texts in the margin position list to find the repayment link.
        Dim a売買区分 As String
        ' 1 means the browser already shows an authenticated page and the trade entry page was
        ' reached by navigation; 0 forces LoginT before continuing.
        Dim loginSW As Integer
        Dim innerText As String
        ' Reused for several page snapshots; ExecuteScriptAsync returns its result JSON-encoded,
        ' so searches run on quoted, escaped text.
        Dim html0 As String
        Dim srcUrl As String
        Dim chk
        Dim limitText As String
        ' wNum and wMax are shared by both scan loops; after a For loop that ends without Exit
        ' For, wNum is one past its upper bound, and that is how "not found" is detected.
        Dim wNum As Integer
        Dim wMax As Integer
        Dim idx As Integer
        ' Passed to CheckItemByRowAsync together with the row index so the row check can use the
        ' link target.
        Dim positionHref As String
        ' Daily price-limit bounds read from the order page; they keep the defaults 0 and
        ' 999999999 when the text cannot be parsed, so the adjustment then sees no effective
        ' limit.
        Dim m_指値_上 As Double
        Dim m_指値_下 As Double
        ' Last character of the lower-bound text, taken as the currency unit and stripped from
        ' both bounds.
        Dim unitChar As String
        ' Text of a red bold paragraph that contains parentheses; when non-empty it is taken as a
        ' rejection shown after submitting the password.
        Dim rejectText As String
        ' True when the market is PTS and the execution condition is not 指値; it suppresses the
        ' market-switch call for margin orders.
        Dim PTS非指値

        DebugPrint("ClassSbiE::OrderExitT R:000", "Log.txt")

        ' When AssignForm returns True, the WebView is initialised before any script is run
        ' against it.
        If AssignForm("SBI", m_userid, m_pass, m_meigi, Me) Then
            Await InitializeAsync()
        End If

        ' result, mess and a売買区分 are cleared first because result and mess are fields, and a value
        ' left from an earlier call would otherwise survive an early exit.
        result = 0
        a売買区分 = ""
        mess = ""

        '注文株式数
        If (aNum = 0) Then
            ' The sign of aNum carries the direction for margin repayment and Math.Abs supplies
            ' the quantity everywhere, so zero has neither and is rejected before the browser is
            ' touched.
            mess = "エラー(株数が0)"
            result = -1
            GoTo Final
        End If

        '注文種別
        If a注文種別 <> "" Then
            ' LCase plus narrow-width conversion accepts "oco", "Oco" or full-width forms and
            ' normalises them to "OCO"; any other non-empty order type is an error.
            If StrConv(LCase(a注文種別), VbStrConv.Narrow) = "oco" Then
                a注文種別 = "OCO"
            Else
                mess = "注文種別指定エラー"
                result = -1
                ' The reason is wrapped as "失敗(...)", the format used by most failure messages
                ' here.
                mess = "失敗(" + mess + ")"
                GoTo Final
            End If
        End If

        '------------------------------------------
        ' 入力チェック
        '-----------------------------------------
        PTS非指値 = False
        ' After ConvMarketCode, single-letter codes become exchange names, with "t" and "q" both
        ' mapping to 東証; an empty market passes through unchanged and leaves the page default in
        ' place.
        aMarket = ConvMarketCode(aMarket)
        If aMarket = "t" Or aMarket = "q" Then
            aMarket = "東証"
        ElseIf aMarket = "n" Then
            aMarket = "名証"
        ElseIf aMarket = "f" Then
            aMarket = "福証"
        ElseIf aMarket = "s" Then
            aMarket = "札証"
        ElseIf UCase(aMarket) = "SOR" Then
            ' SORはそのまま
        ElseIf UCase(aMarket) = "PTS" Then
            ' PTS is kept as "PTS"; non-limit orders are flagged so the later margin market switch
            ' is skipped.
            If a執行 <> "指値" Then
                PTS非指値 = True
            End If
            ' Indefinite margin on PTS is refused locally, so no page is opened for an order the
            ' market cannot accept.
            If a取引区分 = "無期限" Then
                result = -1
                Excelを手前に設定()
                mess = "失敗(PTSでは無期限信用取引は不可)"
                GoTo Final
            End If
        ElseIf aMarket <> "" Then
            ' Any other non-empty market string is rejected before login.
            result = -1
            Excelを手前に設定()
            mess = "失敗(取引市場が不正です)"
            GoTo Final
        End If

        ' After Conv取引区分 only five trade types are accepted; each later branch keys on one of
        ' them.
        a取引区分 = Conv取引区分(a取引区分)

        If a取引区分 <> "現物" And a取引区分 <> "制度" And a取引区分 <> "無期限" And a取引区分 <> "1日" And a取引区分 <> "単元未満株" Then
            result = -1
            mess = "失敗(指定できない取引区分)"
            GoTo Final
        End If

        ' SBI対応
        a執行 = StrConv(Conv執行条件(a執行, True), VbStrConv.Narrow)
        ' Both the parent and the first child condition are normalised through Conv執行条件 and
        ' narrow-width conversion, so the Select Case labels below can be compared with plain
        ' half-width text.
        a子1執行 = StrConv(Conv執行条件(a子1執行, True), VbStrConv.Narrow)

        ' A missing or DBNull price becomes 0; OrElse keeps the Nothing comparison from running on
        ' a DBNull value.
        If (IsDBNull(aValue) OrElse aValue = Nothing) Then
            aValue = 0
        End If

        ' All browser work is inside this Try; an exception leaves through the Catch, which sets
        ' FinishSW itself instead of reaching Final.
        Try
            DebugPrint("ClassSbiE::OrderExitT R:000-0", "Log.txt")

            loginSW = 0

            ' Login state is only probed when the form is visible: the page counts as logged in
            ' when the body lacks the login prompt text and the current URL is on the broker's
            ' site.
            If Form.Visible Then
                DebugPrint("ClassSbiE::OrderExitT R:000-1", "Log.txt")
                html0 = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                srcUrl = view2.CoreWebView2.Source
                If InStr(html0, "お客様サイトへログイン") = 0 And InStr(srcUrl, "sbisec.co.jp") > 0 Then
                    'okay
                    loginSW = 1
                End If
            End If

            If loginSW = 1 Then
                DebugPrint("ClassSbiE::OrderExitT R:000-02", "Log.txt")
                ' Home, then the domestic menu, then the trade entry link; each click is followed
                ' by EdgeComplete and a sleep so the next script runs on the loaded page, and
                ' optional chaining makes a missing home link a no-op.
                Await view2.ExecuteScriptAsync("document.querySelector('#home-global-nav')?.click();")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
                DebugPrint("ClassSbiE::OrderExitT R:000-02-01", "Log.txt")
                Await view2.ExecuteScriptAsync("const targetLink = document.querySelector('a#domestic-global-nav'); if (targetLink) { targetLink.click(); } else { console.error('Element with id ""domestic-global-nav"" not found.'); }")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
                DebugPrint("ClassSbiE::OrderExitT R:000-02-02", "Log.txt")
                Await view2.ExecuteScriptAsync("document.querySelector('ul#domestic-local-nav a[href*=""WPLETstT001Control""]').click();")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
                ' If the trade entry page does not show "注文入力", the session is treated as expired
                ' and the login path below runs.
                innerText = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                If InStr(innerText, "注文入力") = 0 Then
                    loginSW = 0
                Else
                    'okay
                    loginSW = 1
                End If

            End If

            If (loginSW = 0) Then
                DebugPrint("ClassSbiE::OrderExitT R:000-3", "Log.txt")
                ' LoginT reports through ReturnCd: -1 stops with result -2 and no message, 8 keeps
                ' errmess as the message, and 9 is reported as a timeout; other codes continue to
                ' the trade entry page.
                Await LoginT()
                If ReturnCd = -1 Then result = -2 : GoTo Final
                If ReturnCd = 8 Then
                    mess = errmess                 ' エラーメッセージを保存
                    result = -2
                    GoTo Final
                End If
                If ReturnCd = 9 Then
                    mess = "失敗(IE TimeOut)"
                    result = -2
                    GoTo Final
                End If
                Await Sleep(m_option_sleep)
                DebugPrint("ClassSbiE::OrderAllCancelT R:000-04-01", "Log.txt")
                ' After a fresh login the same domestic menu and trade entry navigation is
                ' repeated, without the home click.
                Await view2.ExecuteScriptAsync("document.querySelector('#domestic-global-nav').click();")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
                DebugPrint("ClassSbiE::OrderAllCancelT R:000-04-02", "Log.txt")
                Await view2.ExecuteScriptAsync("document.querySelector('ul#domestic-local-nav a[href*=""WPLETstT001Control""]').click();")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
            End If

            DebugPrint("ClassSbiE::OrderExitT R:000-5", "Log.txt")

            ' GetHrefByText looks for the link whose text is the two-line "注文照会 / 取消・訂正" label and
            ' leaves its URL in PUrl, which is stored for both the cash and margin URL fields.
            Await GetHrefByText("a", "注文照会" & vbLf & "取消・訂正", 1)  ' URLを取得する
            m_Genbutsu_Url = PUrl
            m_Shinyou_Url = PUrl

            '-----------------------------
            ' 銘柄処理
            '-----------------------------

            DebugPrint("ClassSbiE::OrderExitT R:001", "Log.txt")

            ' Cash sale: the second trade_kbn radio is checked, the code goes into both code
            ' fields, and ACT_order receives a synthetic non-bubbling click event, which moves the
            ' page to the order form for that stock.
            If a取引区分 = "現物" Then
                DebugPrint("ClassSbiE::OrderExitT R:004-1", "Log.txt")

                Await view2.ExecuteScriptAsync("document.getElementsByName('trade_kbn')[1].checked = true;")

                Await view2.ExecuteScriptAsync("document.getElementsByName('stock_sec_code')[0].value='" + EscapeJavaScriptString(aCode) + "';")
                Await view2.ExecuteScriptAsync("document.getElementsByName('stock_sec_code_tmp')[0].value='" + EscapeJavaScriptString(aCode) + "';")
                Await view2.ExecuteScriptAsync("var e=document.getElementsByName('ACT_order')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)

                html0 = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))

                ' Check_ErrorDisplay fills errmess from the page; the unknown-stock message gets
                ' its own short text, and any other error text is passed through unchanged, both
                ' with result -1.
                Await Check_ErrorDisplay()
                If errmess <> "" Then
                    If InStr(errmess, "該当する銘柄情報は見つかりませんでした") <> 0 Then
                        DebugPrint("ClassSbiE::OrderExitT R:004-2", "Log.txt")
                        result = -1
                        mess = "失敗(対象銘柄が無い)"
                        GoTo Final
                    End If
                    DebugPrint("ClassSbiE::OrderExitT R:004-2-2", "Log.txt")
                    result = -1
                    mess = errmess
                    GoTo Final
                End If

            ElseIf a取引区分 = "単元未満株" Then
                ' 単元未満株
                Await view2.ExecuteScriptAsync("Array.from(document.querySelectorAll('a.slc-nav-link')).find(a=>a.textContent.trim().includes('単元未満株(S株)取引'))?.click();")
                Await EdgeComplete(確認文, 0, 0)

                ' The awaited Sleep keeps the calling thread free during the interval, as it does
                ' elsewhere.
                Await Sleep(m_option_sleep)

                ' The odd-lot form is filled the same way as the cash form, after the odd-lot menu
                ' entry was clicked.
                Await view2.ExecuteScriptAsync("document.getElementsByName('trade_kbn')[1].checked = true;")
                Await view2.ExecuteScriptAsync("document.getElementsByName('stock_sec_code')[0].value='" + EscapeJavaScriptString(aCode) + "';")
                Await view2.ExecuteScriptAsync("document.getElementsByName('stock_sec_code_tmp')[0].value='" + EscapeJavaScriptString(aCode) + "';")
                Await view2.ExecuteScriptAsync("var e=document.getElementsByName('ACT_order')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
                Await Check_ErrorDisplay()
                If errmess <> "" Then
                    mess = errmess
                    result = -1
                    GoTo Final
                End If

                ' Str puts a leading space before positive numbers, which Trim removes; for
                ' example aNum -100 gives Math.Abs 100, Str " 100", and "100" in the field.
                Await view2.ExecuteScriptAsync("document.getElementsByName('input_quantity')[0].value='" + Trim(Str(Math.Abs(aNum))) + "';")
                ' The odd-lot agreement checkbox is ticked because the form needs it together with
                ' the quantity.
                Await view2.ExecuteScriptAsync("document.getElementsByName('odd_agreement')[0].checked = true;")

                ' The odd-lot form needs only quantity and agreement, so OCO, price-limit
                ' adjustment, market, SOR, execution condition and expiry are all skipped.
                GoTo 取引パスワード入力

            Else
                ' Margin repayment: the order is reached from the position list, not from a stock
                ' code field.
                DebugPrint("ClassSbiE::OrderExitT R:004-s-1", "Log.txt")

                '---------------------------------
                ' メニューから信用返済・現引現渡を選択
                '---------------------------------
                Await view2.ExecuteScriptAsync("Array.from(document.querySelectorAll('a.slc-nav-link')).find(a=>a.textContent.trim().includes('信用返済・現引現渡'))?.click();")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)

                ' A positive count repays a short by buying back (返買), and a negative count repays
                ' a long by selling (返売).
                If (aNum > 0) Then
                    a売買区分 = "返買"
                ElseIf (aNum < 0) Then
                    a売買区分 = "返売"
                End If

                innerText = Await view2.ExecuteScriptAsync("document.getElementsByTagName('a').length;")
                ' The anchor count comes back as JSON number text, which CInt converts.
                wMax = CInt(innerText)

                For wNum = 0 To wMax - 1
                    txt = Await view2.ExecuteScriptAsync("document.getElementsByTagName('a')[" + CStr(wNum) + "].innerText;")
                    ' innerText arrives JSON-encoded, so the surrounding quotes and the literal
                    ' backslash-n sequences are removed; for example "\"返買\"" becomes 返買 before
                    ' the comparison.
                    txt = Replace(Replace(txt, "\n", ""), """", "")
                    If txt = a売買区分 Then
                        ' 返済建玉指定
                        positionHref = Await view2.ExecuteScriptAsync("document.getElementsByTagName('a')[" + CStr(wNum) + "].href;")

                        ' With SOR a position held on either 東証 or PTS qualifies, with 東証 tried
                        ' first; otherwise only the requested market is checked, and the first
                        ' matching row ends the scan.
                        If UCase(aMarket) = "SOR" Then

                            If Await CheckItemByRowAsync(wNum, positionHref, aCode, "東証", a取引区分) = True Then
                                Exit For
                            End If
                            If Await CheckItemByRowAsync(wNum, positionHref, aCode, "PTS", a取引区分) = True Then
                                Exit For
                            End If

                        Else

                            If Await CheckItemByRowAsync(wNum, positionHref, aCode, aMarket, a取引区分) = True Then
                                Exit For
                            End If

                        End If

                    End If
                Next

                ' 現引・現渡
                If wNum < wMax Then
                    ' wNum < wMax only after Exit For; with 40 anchors and no match the loop
                    ' leaves wNum at 40 and the no-position branch runs.
                    DebugPrint("ClassSbiE::OrderExitT R:004-s-2", "Log.txt")

                    ' The matched repayment link gets a synthetic click, and the wait is for text
                    ' containing "返済建玉指定" instead of the usual confirmation text.
                    Await view2.ExecuteScriptAsync("e=document.getElementsByTagName('a')[" + CStr(wNum) + "];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await EdgeComplete("返済建玉指定", 0, 0)

                    Await Sleep(m_option_sleep)
                    ' quantity_unify takes one total quantity for the selected position.
                    Await view2.ExecuteScriptAsync("document.getElementsByName('quantity_unify')[0].value='" + Trim(Str(Math.Abs(aNum))) + "';")

                    html0 = Await view2.ExecuteScriptAsync("document.getElementsByName('FORM')[0].outerHTML;")

                    ' "注文入力へ" moves from position selection to the order form; the wait then looks
                    ' for the trade password field text.
                    Await view2.ExecuteScriptAsync("e=document.querySelector('div#sort_disp input[value=""注文入力へ""]');e.click()")

                    Await EdgeComplete("取引パスワード", 0, 0)
                    Await Sleep(m_option_sleep)
                    ' When the wait ends with ReturnCd 8, the page is checked for an error display
                    ' before continuing; code 9 is a timeout, and other codes continue without a
                    ' check.
                    If (ReturnCd = 8) Then

                        ' 注文画面入力表示確認
                        DebugPrint("ClassSbiE::OrderExitT R:004-s-3", "Log.txt")

                        Await Check_ErrorDisplay()
                        If errmess <> "" Then
                            ' The wildcard pattern catches the quantity error with any surrounding
                            ' wording and turns it into a short message.
                            If errmess Like "*株数を*正しく入力してください。*" Then
                                mess = "失敗(株数不正)"
                            Else
                                mess = errmess
                            End If
                            result = -1
                            GoTo Final
                        End If

                    Else
                        If ReturnCd = 9 Then
                            DebugPrint("ClassSbiE::OrderExitT R:004-s-4", "Log.txt")
                            result = -1
                            mess = "TimeOut(注文画面入力表示)"
                            GoTo Final
                        End If
                    End If

                Else
                    ' 対象銘柄なし
                    DebugPrint("ClassSbiE::OrderExitT R:004-s-5", "Log.txt")
                    ' Having nothing to repay is reported with result 0, not as an input error.
                    mess = "失敗(対象銘柄はありません)"
                    result = 0
                    GoTo Final
                End If

            End If

            DebugPrint("ClassSbiE::OrderExitT R:003", "Log.txt")

            If a注文種別 <> "" Then
                If (a注文種別 = "OCO") Then
                    ' Selecting the OCO radio switches the form to its OCO fields; the sleep lets
                    ' the page redraw before they are filled.
                    Await view2.ExecuteScriptAsync("e=document.getElementById('stocktype_oco');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await Sleep(m_option_sleep)
                End If
            End If

            ' Price auto-adjustment reads the body text and takes the lower bound between "：" and
            ' "～" after "制限値幅"; for a slice such as 1,000円, unitChar is 円, and removing the unit,
            ' commas and quotes leaves 1000.
            If m_option_指値自動調整 = True Then
                m_指値_下 = 0
                m_指値_上 = 999999999
                txt = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                idx = InStr(txt, "制限値幅")
                limitText = Replace(Replace(cutoff(txt, "：", "～", idx, 0, 0), "\t", ""), "\n", "")

                ' 文字の種類が異なっても置換処理が動作するよう、末尾の文字で常に置換する
                unitChar = Right(limitText, 1)
                limitText = Replace(limitText, unitChar, "")
                limitText = Trim(trimz(limitText))
                limitText = Replace(limitText, ",", "")
                limitText = Replace(limitText, """", "")

                ' A bound that does not parse keeps its default, so a missing or unusual limit
                ' text narrows nothing.
                If IsNumeric(limitText) Then
                    m_指値_下 = CDbl(limitText)
                End If

                ' The upper bound is cut between "～" and "(". It reuses unitChar from the lower
                ' bound, so both bounds must end in the same unit character.
                limitText = cutoff(txt, "～", "(", idx, 0, 0)
                ' For a slice such as 2,000円, the upper bound likewise becomes 2000.
                limitText = Replace(limitText, unitChar, "")
                limitText = Trim(trimz(limitText))
                limitText = Replace(limitText, ",", "")
                limitText = Replace(limitText, """", "")
                If IsNumeric(limitText) Then
                    m_指値_上 = CDbl(limitText)
                End If

                ' Limit-style conditions go to 指値自動調整 and stop orders to 逆指値自動調整, both given the
                ' bounds; market-style conditions are not adjusted.
                Select Case a執行
                    Case "指値", "寄指", "引指", "指成", "不成", "IOC指"
                        指値自動調整(aValue, a執行, aNum, m_指値_上, m_指値_下)
                    ' Stop orders also pass the post-trigger limit price so it can be kept within
                    ' the same bounds.
                    Case "逆指"
                        逆指値自動調整(aValue, a逆指値発動後指値, a執行, aNum, m_指値_上, m_指値_下)
                End Select

                If a注文種別 = "OCO" Then                        ' (OCO)
                    Dim s_code As String = ""
                    ' When OCO自動調整 leaves a condition code in s_code, that code replaces a執行 and
                    ' the order type is cleared, so the single-order branch below is filled
                    ' instead of the OCO fields.
                    OCO自動調整(a子1Value, a子2Value, a子2逆指値発動後指値, s_code, aNum, m_指値_上, m_指値_下)
                    If s_code <> "" Then
                        a執行 = s_code
                        a注文種別 = ""
                    End If
                End If
            End If

            DebugPrint("ClassSbiE::OrderExitT R:004", "Log.txt")
            DebugPrint("ClassSbiE::OrderExitT a注文種別=" + a注文種別, "Log.txt")
            DebugPrint("ClassSbiE::OrderExitT aMarket=" + aMarket, "Log.txt")
            DebugPrint("ClassSbiE::OrderExitT a取引区分=" + a取引区分, "Log.txt")
            If aSOR Then
                DebugPrint("ClassSbiE::OrderExitT aSOR=False", "Log.txt")
            Else
                DebugPrint("ClassSbiE::OrderExitT aSOR=True", "Log.txt")
            End If

            ' An empty order type fills the single-order form, and "OCO" fills the parent and two
            ' child legs.
            Select Case a注文種別
                Case ""
                    ' Quantity is always positive on the form; direction came from the menu or
                    ' position link chosen earlier.
                    Await view2.ExecuteScriptAsync("document.getElementById('input_quantity').value='" + Trim(Str(Math.Abs(aNum))) + "';")

                    ' 現物の場合
                    If a取引区分 = "現物" Then

                        ' Only for cash sales with a named exchange other than PTS and no SOR, the
                        ' input_market option whose text equals the market name is selected;
                        ' nth-child is 1-based, hence the loop 1 To wMax.
                        If aMarket <> "" And aMarket <> "PTS" And aSOR = False Then
                            ' 東京以外の市場を選ぶ
                            innerText = Await view2.ExecuteScriptAsync("document.querySelectorAll('select[name=""input_market""]>option').length;")
                            wMax = CInt(innerText)

                            For wNum = 1 To wMax
                                txt = Await view2.ExecuteScriptAsync("document.querySelector('select[name=""input_market""]>option:nth-child(" + CStr(wNum) + ")').innerText;")
                                ' 選択肢の中からaMarketに設定されているものをさがす
                                If aMarket = Replace(txt, """", "") Then
                                    Await view2.ExecuteScriptAsync("e=document.querySelector('select[name=""input_market""]>option:nth-child(" + CStr(wNum) + ")').selected=true;")
                                    Exit For
                                End If
                            Next

                        End If

                        ' wNum = wMax + 1 means the option loop ran out without a match; with
                        ' three options and none matching, wNum ends at 4.
                        If wNum = wMax + 1 Then
                            result = -1
                            mess = "失敗(市場指定エラー)"
                            GoTo Final
                        End If
                    End If

                    If aSOR = False Then
                        'SOR OFF
                        DebugPrint("ClassSbiE::OrderExitT SOR OFF", "Log.txt")
                        ' The SOR checkbox is set explicitly in both directions, so a checked
                        ' state left on the page is not used.
                        Await view2.ExecuteScriptAsync("e=document.querySelector('input#sor_check').checked = false;")
                    Else
                        'SOR ON
                        DebugPrint("ClassSbiE::OrderExitT SOR OFF", "Log.txt")
                        ' querySelector for a missing element serialises to the text "null",
                        ' meaning this page offers no SOR, and the order stops with result 0.
                        chk = Await view2.ExecuteScriptAsync("document.querySelector('#sor_check')")
                        If chk = "null" Then
                            result = 0
                            mess = "失敗(SOR指定不可)"
                            GoTo Final
                        End If
                        Await view2.ExecuteScriptAsync("e=document.querySelector('input#sor_check').checked = true;")
                    End If

                    ' Margin orders on PTS with a limit condition call the page's own mktMgChange
                    ' on the normal market select, then wait for the page to update before the
                    ' conditions are filled.
                    If (a取引区分 <> "現物" And aMarket = "PTS") AndAlso PTS非指値 = False Then
                        Await view2.ExecuteScriptAsync("e=document.querySelector('select#input_market_normal');mktMgChange(e)")
                        Await EdgeComplete(確認文, 0, 0)
                        Await Sleep(m_option_sleep)
                    End If

                    ' 執行条件
                    Select Case a執行
                        ' The first in_sasinari_kbn radio is limit, the second market and the
                        ' third stop; market-style conditions pick the nariyuki_condition option
                        ' N, Y, H or O.
                        Case "成行"
                            DebugPrint("ClassSbiE::OrderExitT 成行", "Log.txt")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('in_sasinari_kbn')[1].checked = true;")
                            Await view2.ExecuteScriptAsync("document.querySelector('select[name=""nariyuki_condition""]>option[value=""N""]').selected=true;")
                        Case "寄成"
                            DebugPrint("ClassSbiE::OrderExitT 寄成", "Log.txt")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('in_sasinari_kbn')[1].checked = true;")
                            Await view2.ExecuteScriptAsync("document.querySelector('select[name=""nariyuki_condition""]>option[value=""Y""]').selected=true;")
                        Case "引成"
                            DebugPrint("ClassSbiE::OrderExitT 引成", "Log.txt")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('in_sasinari_kbn')[1].checked = true;")
                            Await view2.ExecuteScriptAsync("document.querySelector('select[name=""nariyuki_condition""]>option[value=""H""]').selected=true;")
                        Case "IOC成行", "IOC成"
                            DebugPrint("ClassSbiE::OrderExitT IOC成行", "Log.txt")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('in_sasinari_kbn')[1].checked = true;")
                            Await view2.ExecuteScriptAsync("document.querySelector('select[name=""nariyuki_condition""]>option[value=""O""]').selected=true;")
                        ' Limit-style conditions pick sasine_condition blank, Z, I, F or P and
                        ' write aValue as the price; a condition matching no Case leaves the page
                        ' defaults.
                        Case "指値"
                            DebugPrint("ClassSbiE::OrderExitT 指値", "Log.txt")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('in_sasinari_kbn')[0].checked = true;")
                            Await view2.ExecuteScriptAsync("document.querySelector('select[name=""sasine_condition""]>option[value="" ""]').selected=true;")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('input_price')[0].value='" + Trim(aValue) + "';")
                        Case "寄指"
                            DebugPrint("ClassSbiE::OrderExitT 寄指", "Log.txt")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('in_sasinari_kbn')[0].checked = true;")
                            Await view2.ExecuteScriptAsync("document.querySelector('select[name=""sasine_condition""]>option[value=""Z""]').selected=true;")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('input_price')[0].value='" + Trim(aValue) + "';")
                        Case "引指"
                            DebugPrint("ClassSbiE::OrderExitT 成行", "Log.txt")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('in_sasinari_kbn')[0].checked = true;")
                            Await view2.ExecuteScriptAsync("document.querySelector('select[name=""sasine_condition""]>option[value=""I""]').selected=true;")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('input_price')[0].value='" + Trim(aValue) + "';")
                        Case "不成"
                            DebugPrint("ClassSbiE::OrderExitT 不成", "Log.txt")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('in_sasinari_kbn')[0].checked = true;")
                            Await view2.ExecuteScriptAsync("document.querySelector('select[name=""sasine_condition""]>option[value=""F""]').selected=true;")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('input_price')[0].value='" + Trim(aValue) + "';")
                        Case "IOC指"
                            DebugPrint("ClassSbiE::OrderExitT IOC指", "Log.txt")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('in_sasinari_kbn')[0].checked = true;")
                            Await view2.ExecuteScriptAsync("document.querySelector('select[name=""sasine_condition""]>option[value=""P""]').selected=true;")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('input_price')[0].value='" + Trim(aValue) + "';")
                        ' A stop order writes aValue as the trigger price; after triggering it
                        ' becomes a limit at a逆指値発動後指値 when that is above 0, otherwise a market
                        ' order (second gsn radio).
                        Case "逆指"
                            DebugPrint("ClassSbiE::OrderExitT 逆指", "Log.txt")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('in_sasinari_kbn')[2].checked = true;")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('input_trigger_price')[0].value='" + Trim(aValue) + "';")
                            If Not IsNothing(a逆指値発動後指値) And a逆指値発動後指値 > 0 Then
                                Await view2.ExecuteScriptAsync("document.getElementsByName('gsn_sasinari_kbn')[0].checked = true;")
                                Await view2.ExecuteScriptAsync("document.getElementsByName('gsn_input_price')[0].value='" & a逆指値発動後指値 & "';")
                            Else
                                Await view2.ExecuteScriptAsync("document.getElementsByName('gsn_sasinari_kbn')[1].checked = true;")
                            End If
                    End Select

                    ' KikanSitei fills the expiry fields named by its first two arguments and
                    ' signals a failure through ErrCd = 1.
                    Await KikanSitei("selected_limit_in", "limit_in", a注文期限)

                    If (ErrCd = 1) Then
                        result = -1
                        mess = "失敗(注文期限)"
                        GoTo Final
                    End If

                Case "OCO"
                    ' In OCO mode the quantity is written to both quantity fields, the parent's
                    ' and the OCO form's.
                    Await view2.ExecuteScriptAsync("document.getElementById('input_quantity').value='" + Trim(Str(Math.Abs(aNum))) + "';")

                    Await view2.ExecuteScriptAsync("document.getElementById('oco_input_quantity').value='" + Trim(Str(Math.Abs(aNum))) + "';")

                    If aSOR = False Then
                        'SOR OFF
                        DebugPrint("ClassSbiE::OrderExitT OCO SOR OFF", "Log.txt")

                        ' The OCO form has its own SOR checkbox, handled like the single-order
                        ' one.
                        Await view2.ExecuteScriptAsync("e=document.querySelector('input#sor_check_oco').checked = false;")
                    Else
                        'SOR ON
                        DebugPrint("ClassSbiE::OrderExitT OCO SOR ON", "Log.txt")
                        chk = Await view2.ExecuteScriptAsync("document.querySelector('#sor_check_oco')")
                        If chk = "null" Then
                            result = 0
                            mess = "失敗(SOR指定不可)"
                            GoTo Final
                        End If
                        Await view2.ExecuteScriptAsync("e=document.querySelector('input#sor_check_oco').checked = true;")
                    End If

                    '子１条件
                    If a子1執行 = "指値" Then

                        ' Child 1 accepts only a plain limit or 不成; onChangeCondition is the
                        ' page's handler, run so the form reacts to the changed selection.
                        Await view2.ExecuteScriptAsync("document.querySelector('select[name=""oco1_sasine_condition""]>option[value="" ""]').selected=true;onChangeCondition();")

                    ElseIf a子1執行 = "不成" Then

                        Await view2.ExecuteScriptAsync("document.querySelector('select[name=""oco1_sasine_condition""]>option[value=""F""]').selected=true;onChangeCondition();")

                    Else
                        ' For any other child 1 condition, result keeps the 0 set at the start.
                        mess = "失敗(子1執行が指値/不成以外)"
                        DebugMsgBox("子1執行が指値/不成以外です。 = " + a子1執行, MsgBoxStyle.Exclamation, "")
                        GoTo Final
                    End If
                    Await view2.ExecuteScriptAsync("document.getElementsByName('oco1_input_price')[0].value='" + trimx(Str(a子1Value), 0) + "';")

                    '子２条件
                    Await view2.ExecuteScriptAsync("document.getElementsByName('oco2_input_trigger_price')[0].value='" + trimx(Str(a子2Value), 0) + "';")
                    If a子2逆指値発動後指値 > 0 Then
                        Await view2.ExecuteScriptAsync("e=document.getElementsByName('oco2_gsn_sasinari_kbn')[0].checked = true;")
                        Await view2.ExecuteScriptAsync("document.getElementsByName('oco2_gsn_input_price')[0].value='" + trimx(Str(a子2逆指値発動後指値), 0) + "';")
                    Else
                        Await view2.ExecuteScriptAsync("e=document.getElementsByName('oco2_gsn_sasinari_kbn')[1].checked = true;")
                    End If

                    Await KikanSitei("oco_selected_limit_in", "oco_limit_in", a注文期限)

                    If (ErrCd = 1) Then
                        result = -1
                        mess = "失敗(注文期限)"
                        GoTo Final
                    End If

            End Select

取引パスワード入力:
            ' All order kinds meet here, odd-lot orders by the GoTo; the trade password is escaped
            ' into the JavaScript string literal before it is written.
            Await view2.ExecuteScriptAsync("document.getElementsByName('trade_pwd')[0].value='" & EscapeJavaScriptString(m_pin) & "';")
            ' ボタンをアクティブにする

            Await view2.ExecuteScriptAsync("e = document.querySelector('#botton1');e.click();")

            ' If the page asks for extra authentication, a dialog tells the user to complete it,
            ' then the page is polled every m_option_sleep until the warning is gone; a script
            ' error while polling ends with result 0.
            html0 = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            If InStr(html0, "普段と「異なる環境からの操作」が検知されました") > 0 Then
                DebugMsgBox("恐れ入りますがこのダイアログを閉じてから、取引時　追加認証の手続きをお願い致します", MsgBoxStyle.OkOnly, "")
                Do While True
                    Try
                        html0 = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                        If InStr(html0, "普段と「異なる環境からの操作」が検知されました") = 0 Then
                            'okay
                            Await EdgeComplete(確認文, 0, 0)
                            html0 = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                            Exit Do
                        Else
                            Await Sleep(m_option_sleep)
                        End If
                    Catch ex As Exception
                        DebugPrint("ClassSbiE::OrderExitT R:022-E", "Log.txt")
                        mess = "失敗(取引時　追加認証)"
                        result = 0
                        GoTo Final
                    End Try
                Loop                                                      ' 追加認証完了までループ
            End If

            ' Waits for the confirmation page; its ReturnCd is checked for a timeout after the
            ' error checks.
            Await EdgeComplete(確認文, 0, 0)

            ' The script returns the red bold paragraph's text only when it contains both
            ' parentheses, else an empty string.
            rejectText = Await view2.ExecuteScriptAsync("
(() => {
  const p = document.querySelector('p.fl01.fRed01.bold');
  if (!p) return '';
  const t = p.textContent.trim();
  return (t.includes('(') && t.includes(')')) ? t : '';
})();
")
            ' 余計な引用符除去
            rejectText = rejectText.Trim(""""c)

            If rejectText <> "" Then
                DebugPrint("ClassSbiE::OrderExitT 失敗(" + rejectText + ")", "Log.txt")
                mess = "失敗(" + rejectText + ")"
                result = 0
                GoTo Final
            End If

            ' Page errors are matched by substring in a fixed order, and the first match decides
            ' mess and result; password and balance problems give -2, input and price problems
            ' mostly -1, others 0.
            Await Check_ErrorDisplay()
            If errmess <> "" Then
                If InStr(errmess, "売買単位が誤っております") > 0 Then
                    DebugPrint("ClassSbiE::OrderExitT R:022-3", "Log.txt")

                    mess = "失敗(売買単位NG)"
                    result = -1

                    ' A quantity that does not fit the trading unit also gets a message box naming
                    ' the stock code.
                    DebugMsgBox(CStr(aCode) + ":数量が銘柄の取引単位に従っていません。翌日分割/単元変更される銘柄の可能性があります。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")

                    GoTo Final
                End If

                If InStr(errmess, "お客様のご選択されたサービスは現在ご利用できません。") > 0 Then
                    DebugPrint("ClassSbiE::OrderExitT   R:022-3-1", "Log.txt")

                    mess = "失敗(現在利用不可設定：取引区分選べないなど)"
                    result = 0

                    GoTo Final
                End If

                If errmess Like "*株数*半角数字*入力*" Then
                    DebugPrint("ClassSbiE::OrderExitT R:022-4", "Log.txt")

                    mess = "失敗(株数が数字以外)"
                    result = -1

                    GoTo Final
                End If

                If InStr(errmess, "翌日基準値算出中") > 0 Then
                    DebugPrint("ClassSbiE::OrderExitT R:022-5", "Log.txt")

                    mess = "失敗(翌日基準値算出中)"
                    result = -1

                    DebugMsgBox("翌日基準値算出中のためご注文を受け付けできません。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")

                    GoTo Final
                End If

                If InStr(errmess, "価格の入力が正しくありません") > 0 Then
                    ' 指値注文の不正価格エラー
                    DebugPrint("ClassSbiE::OrderExitT R:022-6", "Log.txt")
                    mess = "失敗(指値注文の価格エラー)"
                    result = -1
                    GoTo Final
                End If

                ' A limit price outside the daily limit gives result 0, while an out-of-range stop
                ' reference price gives -1.
                If InStr(errmess, "注文価格が制限値幅を超えています") > 0 Then
                    DebugPrint("ClassSbiE::OrderExitT R:022-7", "Log.txt")
                    mess = "失敗(指値が制限値幅の範囲外)"
                    result = 0
                    GoTo Final
                End If

                If InStr(errmess, "参照価格は当日の制限値幅の範囲内で設定してください") > 0 Then
                    DebugPrint("ClassSbiE::OrderExitT R:022-8", "Log.txt")
                    mess = "失敗(逆指値が制限値幅の範囲外)"
                    result = -1
                    GoTo Final
                End If

                If InStr(errmess, "呼値単位で入力されているかをご確認ください") > 0 Then
                    ' 指値注文の呼値単位エラー
                    DebugPrint("ClassSbiE::OrderExitT R:022-91", "Log.txt")
                    mess = "失敗(呼値単位エラー)"
                    result = -1
                    GoTo Final
                End If

                If InStr(errmess, "IOC注文は取引所立会時間外の発注はできません") > 0 Then
                    DebugPrint("ClassSbiE::OrderExitT R:022-10", "Log.txt")
                    mess = "失敗(IOC注文エラー)"
                    result = -1
                    GoTo Final
                End If

                ' A wrong or missing trade password shows a dialog and gives -2.
                If InStr(errmess, "取引パスワードが間違って入力されています") > 0 Then
                    DebugPrint("ClassSbiE::OrderExitT R:022-11", "Log.txt")

                    DebugMsgBox("取引パスワードが正しくありません。処理を中断します。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")

                    mess = "失敗(取引パスワードが違います)"
                    result = -2

                    GoTo Final
                End If

                If InStr(errmess, "取引パスワードが入力されていません") > 0 Then
                    DebugPrint("ClassSbiE::OrderExitT R:022-12", "Log.txt")

                    DebugMsgBox("取引パスワードが入力されていません。処理を中断します。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")

                    mess = "失敗(取引パスワードの入力なし)"
                    result = -2

                    GoTo Final
                End If

                If InStr(errmess, "預り残高が不足しております") > 0 Then
                    DebugPrint("OrderExit R:010-12", "Log.txt")

                    mess = "失敗(預り残高が不足)"
                    result = -2

                    GoTo Final
                End If

                ' Any error text not matched above is passed through unchanged with result 0.
                DebugPrint("ClassSbiE::OrderExitT R:022-13", "Log.txt")
                mess = errmess
                result = 0
                GoTo Final
            End If

            '-------------------------------------
            ' 注文確認画面
            '-------------------------------------
            If ReturnCd = 9 Then
                ' ReturnCd 9 from the confirmation wait is a timeout and gives -2.
                mess = "Timeout(注文確認画面表示)"
                result = -2
                GoTo Final
            End If

            If (m_option_OrderVisualConfirm) Then
                ' 注文目視確認
                DebugPrint("ClassSbiE::OrderExitT 注文目視確認", "Log.txt")
                ' When visual confirmation is enabled and ConfirmOrderVisualAsync returns False,
                ' no order is sent and result is -2.
                If Await ConfirmOrderVisualAsync(32) = False Then
                    DebugPrint("ClassSbiE::OrderExitT 注文目視確認キャンセル", "Log.txt")
                    mess = "中断(注文目視確認キャンセル)"
                    result = -2
                    GoTo Final
                End If
            End If

            If m_option_Testmode Then
                ' テストモードでは発注しない
                DebugPrint("ClassSbiE::OrderExitT R:018", "Log.txt")

                ' Test mode stops on the confirmation page and reports success without pressing
                ' the order button.
                result = 1
                mess = "テスト成功"
                GoTo Final
            Else

                '注文を発注する
                DebugPrint("ClassSbiE::OrderExitT R:019", "Log.txt")

                ' mess is preset to success before the click; every later branch sets it again.
                mess = "成功"

                If a取引区分 = "単元未満株" Then
                    ' Odd-lot confirmation uses a link whose href contains "place"; other orders
                    ' click a.seeds-sell if present, then the parent of the "注文発注" image.
                    Await view2.ExecuteScriptAsync("document.querySelector('a[href*=""place""]').click();")
                Else
                    Await view2.ExecuteScriptAsync("document.querySelector(""a.seeds-sell"")?.click();")

                    Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""注文発注""]');a=e.parentElement;a.click();")
                End If
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)

                If ReturnCd = 1 Then      ' 正常に完了した

                    html0 = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                    ' After the wait ends with ReturnCd 1, either completion phrase on the page
                    ' counts as success; without one, page errors are reported, and with neither a
                    ' generic failure with result 0.
                    If InStr(html0, "注文を受け付けました") > 0 Then
                        DebugPrint("ClassSbiE::OrderExitT 成功", "Log.txt")
                        mess = "成功"
                        result = 1   ' 成功
                        GoTo Final
                    End If
                    If InStr(html0, "注文完了") > 0 Then
                        DebugPrint("ClassSbiE::OrderExitT 成功2", "Log.txt")
                        mess = "成功"
                        result = 1   ' 成功
                        GoTo Final
                    End If

                    Await Check_ErrorDisplay()
                    If errmess <> "" Then
                        mess = "失敗(" + errmess + " )"
                        result = 0  ' 失敗
                        GoTo Final
                    End If

                    mess = "失敗(注文受付)"
                    result = 0
                    GoTo Final

                Else
                    ' With ReturnCd 8, an error text already containing 失敗 is used as it stands
                    ' and any other is wrapped; with no error text the outcome is reported as a
                    ' reception timeout with result 0.
                    If ReturnCd = 8 Then
                        ' 失敗内容を確認する
                        Await Check_ErrorDisplay()
                        If errmess <> "" Then
                            DebugPrint("ClassSbiE::OrderExitT 失敗", "Log.txt")
                            If InStr(errmess, "失敗") <> 0 Then
                                mess = errmess
                            Else
                                mess = "失敗(" + errmess + " )"
                            End If

                            result = 0       ' 失敗
                            GoTo Final

                        Else
                            DebugPrint("ClassSbiE::OrderExitT 失敗(注文受付)", "Log.txt")
                            mess = "Timeout(注文受付)"
                            result = 0
                            GoTo Final

                        End If

                    Else
                        ' A timeout while the order is sent gives -2; any other code gives 0.
                        If ReturnCd = 9 Then
                            DebugPrint("ClassSbiE::OrderExitT Timeout(注文発注)", "Log.txt")
                            mess = "Timeout(注文発注)"
                            result = -2                 ' 発注待機時間中
                        Else
                            mess = "失敗(注文発注)"
                            result = 0
                        End If
                    End If

                End If

            End If

        Catch ex As Exception
            DebugPrint("ClassSbiE::OrderExitT R:021", "Log.txt")
            ' An exception sets ReturnCd 8, takes mess from HandleOrderException and sets FinishSW
            ' before leaving, since Final is not reached from here.
            ReturnCd = 8
            mess = HandleOrderException("OrderExitT", "手仕舞い処理", ex, True, True)
            FinishSW = 1
            Exit Function
        End Try

' Every GoTo exit and the normal end meet here with result and mess already set; FinishSW = 1
' marks the call as finished.
Final:
        DebugPrint("ClassSbiE::OrderExitT R:022", "Log.txt")

        FinishSW = 1

    End Function


End Class
