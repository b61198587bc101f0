' Places a sell or repayment (closing) stock order through the broker's web pages shown in FormE's
' WebView2 control. It reads page HTML and injects JavaScript to fill in and click form elements.
' OrderExitT checks its arguments, makes sure a logged-in session exists (calling LoginT if not)
' and opens the stock's detail page. It then picks the cash sell or margin repayment form, fills
' market, quantity, order type, timing and expiry, submits to the confirmation page, types the
' password and submits the final order. The outcome is reported only through shared state:
' ModuleUnion.result (1 success, -1 failure, -2 for login failure, timeouts and, when configured,
' insufficient funds), ModuleUnion.mess, and FinishSW set to 1. Option Compare Text makes every
' string =, <> and < here case-insensitive, so "T" matches "t" and "sor" matches "SOR".
Option Compare Text
Imports Microsoft.Web.WebView2.WinForms
Partial Public Class ClassKabucomE
    Inherits ClassBase
    Implements IClassKabucomE

    '----------------------------------------------------------------
    Private Async Function OrderExitT(
        ByVal sStockCode As String,
        ByVal sMarket0 As String,
        ByVal lQty As Integer,
        ByVal sNariyuki0 As String,
        ByVal lSasinee As Double,
        ByVal sTradeKubun0 As String,
        ByVal lGyakusasiNe As Double,
        ByVal sGyakusasiKijun As String,
        ByVal lGyakusasiKakaku As Double,
        ByVal sGyakusashineJoken As String,
        ByVal sPlusMinusKijun As String,
        ByVal sTimeLimit As String,
        ByVal sJikanshiteiNariyuki As String,
        ByVal lTeiseiNe As Double,
        ByVal lJikanshiteiMinute As Integer,
        ByVal sExpire0 As String
    ) As Task
        Dim sUrlNow As String
        Dim sStockPrice As String
        ' i and k are shared by every search loop below. Each loop uses the VB For rule that a
        ' loop finishing without Exit For leaves k at i + 1, so "k > i" afterwards means nothing
        ' matched, including i = 0, where k stays 1.
        Dim i, k As Integer
        ' iRet starts at 0. It becomes 1 only when the visible browser already shows a non-login
        ' page on the broker's domain and the home page then shows the stock board text; any other
        ' outcome leaves it 0 and forces LoginT.
        Dim iRet As Integer
        Dim sMarket As String
        Dim sJikanshiteiHour As String
        Dim sJikanshiteiMinute As String
        DebugPrint("ClassKabucomE::OrderExitT R:000", "Log.txt")
        ' result starts at 1 and each failure branch overwrites it before jumping to J1440, so
        ' callers must read result and mess after the call rather than a return value.
        ModuleUnion.result = 1
        ModuleUnion.mess = ""
        ' Only zero is rejected. A negative quantity gets through because the form later receives
        ' Math.Abs(lQty), so -300 is entered as 300.
        If lQty = 0 Then
            ModuleUnion.mess = "エラー(株数が0)"
            ModuleUnion.result = -1
            GoTo J1440
        End If
        DebugPrint("ClassKabucomE::OrderExitT R:001", "Log.txt")
        ' The converted code selects the value looked for in the site's market dropdown: "t" or
        ' "q" give TSE, "n" NSE, "f" FSE, "s" SSE, "SOR" passes through. Anything else fails with
        ' result -1 before the browser is touched.
        sMarket0 = ModuleUnion.ConvMarketCode(sMarket0)
        If sMarket0 = "t" Or sMarket0 = "q" Then
            sMarket = "TSE"
        ElseIf sMarket0 = "n" Then
            sMarket = "NSE"
        ElseIf sMarket0 = "f" Then
            sMarket = "FSE"
        ElseIf sMarket0 = "s" Then
            sMarket = "SSE"
        ElseIf sMarket0 = "SOR" Then
            sMarket = "SOR"
        ElseIf sMarket0 = "" Then
            ' An empty market stays empty so the market loop below falls back to the dropdown
            ' entry whose visible text starts with "*".
            sMarket = ""
        Else
            ModuleUnion.result = -1
            Excelを手前に設定()
            ModuleUnion.mess = "失敗(取引市場が不正です)"
            GoTo J1440
        End If
        ' After conversion, the exact value 現物 selects the cash sell path. Every other value,
        ' including an empty one, takes the margin repayment path with its position selection.
        sTradeKubun0 = ModuleUnion.Conv取引区分(sTradeKubun0)
        ' The converted execution condition is narrowed with StrConv before any comparison below.
        ' The order-type Select lists both wide Ｗ and narrow W spellings for the W order types.
        sNariyuki0 = StrConv(ModuleUnion.Conv執行条件(sNariyuki0, True), VbStrConv.Narrow)
        ' A missing limit price is set to 0; the auto-adjust test below treats 0 as no price
        ' given.
        If IsNothing(lSasinee) Or IsDBNull(lSasinee) Then
            lSasinee = 0
        End If
        ' Any exception inside this block lands in the Catch and is reported as a system error
        ' with ReturnCd 8, bypassing J1440. Sources include script execution, navigation,
        ' Double.Parse, CInt and CDbl.
        Try
            If FormE.Visible Then
                ' ExecuteScriptAsync returns the script's last expression JSON-encoded, so html is
                ' a quoted string here. It is only searched with InStr, so no decoding is needed
                ' for this check.
                html = Await FormE.view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                ' The session counts as live only when the body lacks the login-screen heading and
                ' the current address contains the broker's domain fragment. A hidden form skips
                ' both checks and leaves iRet at 0.
                If InStr(html, "お客様ログイン画面", CompareMethod.Text) = 0 And InStr(FormE.view2.CoreWebView2.Source, ".kabu.co.jp/", CompareMethod.Text) > 0 Then
                    iRet = 1
                End If
            End If
            If iRet = 1 Then
                DebugPrint("ClassKabucomE::OrderExitT R:003", "Log.txt")
                ' Even with a live session the code clicks the home link, waits for the footer and
                ' requires the stock board text. If that text is absent the session is treated as
                ' lost and iRet drops back to 0.
                Await FormE.DispatchByText("a", "ホーム", 1)
                Await FormE.EdgeComplete("footer", 0, 0)
                Await ModuleUnion.Sleep(m_option_sleep)
                html = ModuleUnion.ConvHTML(Await FormE.view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
                If InStr(html, "株価ボード", CompareMethod.Text) = 0 Then
                    iRet = 0
                End If
            End If
            If iRet = 0 Then
                ' LoginT reports through ModuleUnion.ReturnCd, which is checked below. Any code
                ' other than the ones listed there continues after a pause of m_option_sleep.
                Await LoginT()
                ' Login return codes 8, 9 and -1 all end the call with -2.
                If ModuleUnion.ReturnCd = 8 Then
                    ModuleUnion.result = -2
                    GoTo J1440
                ElseIf ModuleUnion.ReturnCd = 9 Or ModuleUnion.ReturnCd = -1 Then
                    ModuleUnion.result = -2
                    GoTo J1440
                End If
                Await ModuleUnion.Sleep(m_option_sleep)
            End If
            ' The detail page address is the part of the current address that ModuleUnion.cutoff
            ' returns for the "iPhone/" marker, followed by the detail path. A stock code of 1234
            ' gives the query StockCode=1234&Market=1. Market=1 is fixed here; the real market is
            ' chosen later on the order form.
            sUrlNow = ModuleUnion.cutoff(FormE.view2.CoreWebView2.Source, "", "iPhone/", 1, 0, 0) & "iPhone/TradeTool/StockDetail.asp?StockCode=" & sStockCode & "&Market=1"
            FormE.view2.CoreWebView2.Navigate(sUrlNow)
            Await FormE.EdgeComplete("", 0, 0)
            Await ModuleUnion.Sleep(m_option_sleep)
            ' A ReturnCd of 9 after the navigation wait is reported as a stock-search timeout with
            ' result -2.
            If ModuleUnion.ReturnCd = 9 Then
                ModuleUnion.result = -2
                ModuleUnion.mess = "Timeout(銘柄コード検索)"
                GoTo J1440
            End If
            html = ModuleUnion.ConvHTML(Await FormE.view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
            ' The no-data notice means the stock code is unknown (result -1). A page without the
            ' order menu link also ends the call here.
            If InStr(html, "選択された条件に該当するデータはありません。", CompareMethod.Text) > 0 Then
                ModuleUnion.mess = "失敗(銘柄コードエラー)"
                ModuleUnion.result = -1
                GoTo J1440
            ElseIf InStr(html, "▼ 注文", CompareMethod.Text) = 0 Then
                ModuleUnion.mess = "失敗(銘柄コード検索エラー)"
                GoTo J1440
            End If
            ' Opening the order menu reveals the sell and repay links clicked below. The pause
            ' gives the menu time to render before the next DispatchByText.
            Await FormE.DispatchByText("span", "▼ 注文", 1)
            Await ModuleUnion.Sleep(m_option_sleep)
            ' Cash holdings go straight to the sell form. Margin positions go to the repayment
            ' form, which may first list positions that must be narrowed to one.
            If sTradeKubun0 = "現物" Then
                DebugPrint("ClassKabucomE::OrderExitT R:004", "Log.txt")
                Await FormE.DispatchByText("a", "売却", 1)
                Await FormE.EdgeComplete("株式売注文 ", 0, 0)
                Await ModuleUnion.Sleep(m_option_sleep)
            Else
                DebugPrint("ClassKabucomE::OrderExitT R:005", "Log.txt")
                Await FormE.DispatchByText("a", "返済", 1)
                Await FormE.EdgeComplete("信用返済注文 ", 0, 0)
                Await ModuleUnion.Sleep(m_option_sleep)
                txt = Await FormE.view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")
                ' When the repayment form shows the position list, every anchor is scanned in
                ' document order. Only anchors whose text is exactly 返 are candidates, and the
                ' first one CheckItem accepts for this market, quantity and trade type is clicked.
                ' Without the list, the form is used as loaded.
                If InStr(txt, "建玉選択", CompareMethod.Text) > 0 Then
                    ' The anchor count comes back as a JSON number, so CInt takes it directly. The
                    ' loop counts from 1 while the JavaScript collection is 0-based, hence k - 1
                    ' in every selector.
                    i = CInt(Await FormE.view2.ExecuteScriptAsync("document.getElementsByTagName('a').length;"))
                    For k = 1 To i
                        html = Await FormE.view2.ExecuteScriptAsync("document.getElementsByTagName('a')[" & (k - 1) & "].outerHTML;")
                        ' innerText comes back JSON-quoted, so the quote characters are stripped
                        ' before comparing with 返.
                        txt = Replace(Await FormE.view2.ExecuteScriptAsync("document.getElementsByTagName('a')[" & (k - 1) & "].innerText;"), """", "")
                        If txt = "返" Then
                            If CheckItem(html, sMarket0, lQty, sTradeKubun0) Then
                                ' A synthetic click event is dispatched on the chosen anchor. The
                                ' code then waits for the footer and sleeps before reading the new
                                ' form.
                                Await FormE.view2.ExecuteScriptAsync("e=document.querySelectorAll('a')[" & (k - 1) & "];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                                Await FormE.EdgeComplete("footer", 0, 0)
                                Await ModuleUnion.Sleep(m_option_sleep)
                                Exit For
                            End If
                        End If
                    Next
                    ' With 12 anchors and no accepted position the loop ends at k = 13, so the
                    ' call fails with 該当建玉なし.
                    If k > i Then
                        ModuleUnion.mess = "失敗(該当建玉なし)"
                        ModuleUnion.result = -1
                        GoTo J1440
                    End If
                End If
            End If
            If sTradeKubun0 = "現物" Then
                sStockPrice = "InputModel_"
            Else
                sStockPrice = "InputModel_"
            End If
            ' The market dropdown options are walked by nth-child position, counting from 1. For a
            ' named market, the option whose value equals sMarket is selected and MarketRefresh is
            ' clicked so the form reloads for that market. For an empty market, the first option
            ' whose text begins with * is selected without a refresh.
            i = CInt(Await FormE.view2.ExecuteScriptAsync("document.querySelectorAll('select#" & sStockPrice & "Market_Value>option').length;"))
            For k = 1 To i
                If sMarket = "" Then
                    txt = Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#" & sStockPrice & "Market_Value>option:nth-child(" & k & ")').innerText;")
                    ' After removing the JSON quotes, Left(…, 1) reads the first visible
                    ' character; a text of *ABC gives "*".
                    If Left(Replace(txt, """", ""), 1) = "*" Then
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#" & sStockPrice & "Market_Value>option:nth-child(" & k & ")').selected=true;")
                        Exit For
                    End If
                End If
                txt = Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#" & sStockPrice & "Market_Value>option:nth-child(" & k & ")').value;")
                If sMarket = Replace(txt, """", "") Then
                    Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#" & sStockPrice & "Market_Value>option:nth-child(" & k & ")').selected=true;")
                    Await FormE.view2.ExecuteScriptAsync("e=document.querySelector('input[name=""MarketRefresh""]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await FormE.EdgeComplete("footer", 0, 0)
                    Await ModuleUnion.Sleep(m_option_sleep)
                    Exit For
                End If
            Next
            ' No matching option leaves k = i + 1 and is reported as an invalid market. A code
            ' accepted by the mapping above can therefore still fail here if the form does not
            ' offer it.
            If k > i Then
                ModuleUnion.result = -1
                ModuleUnion.mess = "失敗(取引市場が不正です)"
                GoTo J1440
            End If
            ' And binds tighter than Or, so the page is parsed only when auto-adjust is on and at
            ' least one of lSasinee or lGyakusasiNe is non-zero.
            If ClassBase.m_option_指値自動調整 And (Not IsDBNull(lSasinee) And lSasinee <> 0 Or Not IsDBNull(lGyakusasiNe) And lGyakusasiNe <> 0) Then
                html = ModuleUnion.ConvHTML(Await FormE.view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
                Dim i1 As Integer
                Dim i2 As Integer
                Dim i3 As Integer
                Dim lHadaba1 As Double
                Dim lHadaba2 As Double
                ' The price band is cut from the text pattern 値幅：low円～high円. For 値幅：1,200円～1,800円,
                ' the first Mid starts three characters after i1 (past 値幅：) and runs to i2, giving
                ' "1,200", which becomes 1200. The second starts two characters after i2 (past 円～)
                ' and runs to the next 円, giving 1800. If the pattern is absent, the position
                ' arithmetic or the parse can throw, which the Catch reports.
                i1 = InStr(html, "値幅：", CompareMethod.Text)
                i2 = InStr(i1 + 1, html, "円～", CompareMethod.Text)
                i3 = InStr(i2 + 1, html, "円", CompareMethod.Text)
                lHadaba1 = Double.Parse(Replace(Trim(Mid(html, i1 + 3, i2 - i1 - 3)), ",", ""))
                lHadaba2 = Double.Parse(Replace(Mid(html, i2 + 2, i3 - i2 - 2), ",", ""))
                ' Both band values are passed with the second (lHadaba2) before the first
                ' (lHadaba1). Plain limit types go to 指値自動調整, stop types to 逆指値自動調整, and the
                ' wide-Ｗ two-price types to OCO自動調整.
                Select Case sNariyuki0
                    Case "指値", "寄指", "引指", "指成", "不成", "IOC指"
                        ModuleUnion.指値自動調整(lSasinee, sNariyuki0, lQty, lHadaba2, lHadaba1)
                    Case "逆指", "逆指不成"
                        ' Stop and W adjustment runs only when the trigger uses the stock's own
                        ' price (empty or 株価). A trigger on 日経平均 or TOPIX is passed through
                        ' unadjusted.
                        If sGyakusasiKijun = "" Or sGyakusasiKijun = "株価" Then
                            ModuleUnion.逆指値自動調整(lGyakusasiKakaku, lGyakusasiNe, sNariyuki0, lQty, lHadaba2, lHadaba1)
                        End If
                    Case "Ｗ指値成行", "Ｗ指値", "Ｗ指値指値"
                        If sGyakusasiKijun = "" Or sGyakusasiKijun = "株価" Then
                            ModuleUnion.OCO自動調整(lSasinee, lGyakusasiKakaku, lGyakusasiNe, sNariyuki0, lQty, lHadaba2, lHadaba1)
                        End If
                End Select
            End If
            ' Str puts a leading space before non-negative numbers, so Trim is needed: Str(1500)
            ' gives " 1500" and the script receives value = 1500. Str also always writes a period
            ' as the decimal point, keeping fractional prices valid in the injected JavaScript.
            Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_Quantity_Value').value = " & Trim(Str(Math.Abs(lQty))) & ";")
            ' No time limit and no minute count means an ordinary order, whose radio button and
            ' sub-options are set from sNariyuki0. Otherwise the time-specified form variants in
            ' the Else branch are used.
            If sTimeLimit = "" And lJikanshiteiMinute = 0 Then
                Select Case sNariyuki0
                    ' The market-order variants share the NARIYUKI radio and differ by dropdown
                    ' position. 寄成 picks option 2 with the ZENBA session, 引成 option 3 with GOBA,
                    ' and IOC成 option 4; plain 成行 leaves the dropdown as loaded.
                    Case "成行"
                        DebugPrint("ClassKabucomE::OrderExitT R:016", "Log.txt")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_WebOrderType_Value_NARIYUKI').checked = true;")
                    Case "寄成"
                        DebugPrint("ClassKabucomE::OrderExitT R:017", "Log.txt")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_WebOrderType_Value_NARIYUKI').checked = true;")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_Nariyuki_OrderType_Value>option:nth-child(2)').selected=true;")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_Nariyuki_TradingSession_CommonSelect_Value_ZENBA').checked = true;")
                    Case "引成"
                        DebugPrint("ClassKabucomE::OrderExitT R:018", "Log.txt")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_WebOrderType_Value_NARIYUKI').checked = true;")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_Nariyuki_OrderType_Value>option:nth-child(3)').selected=true;")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_Nariyuki_TradingSession_CommonSelect_Value_GOBA').checked = true;")
                    Case "IOC成"
                        DebugPrint("ClassKabucomE::OrderExitT R:018", "Log.txt")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_WebOrderType_Value_NARIYUKI').checked = true;")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_Nariyuki_OrderType_Value>option:nth-child(4)').selected=true;")
                    ' The limit variants mirror the market ones on the SASHINE radio: 寄指 is option
                    ' 2 (ZENBA), 引指 option 3 (GOBA), 指成 and 不成 both option 4 (GOBA), and IOC指
                    ' option 5. Every variant writes lSasinee into the price box.
                    Case "指値"
                        DebugPrint("ClassKabucomE::OrderExitT R:019", "Log.txt")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_WebOrderType_Value_SASHINE').checked = true;")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_Sashine_OrderPrice').value = " & Trim(Str(lSasinee)) & ";")
                    Case "寄指"
                        DebugPrint("ClassKabucomE::OrderExitT R: 020", "Log.txt")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_WebOrderType_Value_SASHINE').checked = true;")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_Sashine_OrderType_Value>option:nth-child(2)').selected=true;")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_Sashine_OrderPrice').value = " & Trim(Str(lSasinee)) & ";")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_Sashine_TradingSession_CommonSelect_Value_ZENBA').checked = true;")
                    Case "引指"
                        DebugPrint("ClassKabucomE::OrderExitT R:021", "Log.txt")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_WebOrderType_Value_SASHINE').checked = true;")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_Sashine_OrderType_Value>option:nth-child(3)').selected=true;")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_Sashine_OrderPrice').value = " & Trim(Str(lSasinee)) & ";")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_Sashine_TradingSession_CommonSelect_Value_GOBA').checked = true;")
                    Case "指成"
                        DebugPrint("ClassKabucomE::OrderExitT R:022", "Log.txt")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_WebOrderType_Value_SASHINE').checked = true;")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_Sashine_OrderType_Value>option:nth-child(4)').selected=true;")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_Sashine_OrderPrice').value = " & Trim(Str(lSasinee)) & ";")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_Sashine_TradingSession_CommonSelect_Value_GOBA').checked = true;")
                    Case "不成"
                        DebugPrint("ClassKabucomE::OrderExitT R:023", "Log.txt")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_WebOrderType_Value_SASHINE').checked = true;")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_Sashine_OrderType_Value>option:nth-child(4)').selected=true;")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_Sashine_OrderPrice').value = " & Trim(Str(lSasinee)) & ";")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_Sashine_TradingSession_CommonSelect_Value_GOBA').checked = true;")
                    Case "IOC指"
                        DebugPrint("ClassKabucomE::OrderExitT R:0231", "Log.txt")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_WebOrderType_Value_SASHINE').checked = true;")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_Sashine_OrderType_Value>option:nth-child(5)').selected=true;")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_Sashine_OrderPrice').value = " & Trim(Str(lSasinee)) & ";")
                    ' The stop form's radio is activated with a dispatched click event rather than
                    ' by setting checked, so page listeners bound to that click run. The
                    ' sub-option radios further down are only set through checked.
                    Case "逆指", "逆指不成"
                        DebugPrint("ClassKabucomE::OrderExitT R:024", "Log.txt")
                        Await FormE.view2.ExecuteScriptAsync("e=document.querySelector('input#InputModel_WebOrderType_Value_GYAKUSASHINE');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        ' Trigger base option 2 is 日経平均 and option 3 is TOPIX, both taking
                        ' lGyakusasiKakaku as the trigger. For the stock's own price (option 1)
                        ' the trigger box receives lSasinee instead.
                        If sGyakusasiKijun = "日経平均" Then
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_GyakuSashine_TriggerPriceType_Value>option:nth-child(2)').selected=true;")
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_GyakuSashine_TriggerPrice').value = " & Trim(Str(lGyakusasiKakaku)) & ";")
                        ElseIf sGyakusasiKijun = "TOPIX" Then
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_GyakuSashine_TriggerPriceType_Value>option:nth-child(3)').selected=true;")
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_GyakuSashine_TriggerPrice').value = " & Trim(Str(lGyakusasiKakaku)) & ";")
                        Else
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_GyakuSashine_TriggerPriceType_Value>option:nth-child(1)').selected=true;")
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_GyakuSashine_TriggerPrice').value = " & Trim(Str(lSasinee)) & ";")
                        End If
                        ' 以上 selects the third UnderOrOver option; any other value, including
                        ' empty, selects the second.
                        If sGyakusashineJoken = "以上" Then
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_GyakuSashine_UnderOrOver_Value>option:nth-child(3)').selected=true;")
                        Else
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_GyakuSashine_UnderOrOver_Value>option:nth-child(2)').selected=true;")
                        End If
                        ' A non-zero lGyakusasiNe makes the post-trigger order a limit at that
                        ' price, and zero makes it a market order. 逆指不成 also selects option 2 of
                        ' the post-trigger order-type dropdown.
                        If lGyakusasiNe <> 0 Then
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_GyakuSashine_AfterHitConditions_AfterHitFrontOrderType_Value_SASHINE').checked = true;")
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_GyakuSashine_AfterHitConditions_AfterHitPrice').value = " & Trim(Str(lGyakusasiNe)) & ";")
                        Else
                            DebugPrint("ClassKabucomE::OrderExitT R:025", "Log.txt")
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_GyakuSashine_AfterHitConditions_AfterHitFrontOrderType_Value_NARIYUKI').checked = true;")
                        End If
                        If sNariyuki0 = "逆指不成" Then
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_GyakuSashine_AfterHitConditions_AfterHitOrderType_Value>option:nth-child(2)').selected=true;")
                        End If
                    ' The W form is activated by a dispatched click with the limit sub-type.
                    ' lSasinee is the price before the trigger, and lGyakusasiKakaku is the
                    ' trigger for every base, unlike the stop form, which uses lSasinee for a
                    ' stock-price trigger.
                    Case "Ｗ指値成行", "Ｗ指値", "Ｗ指値指値", "W指値成行", "W指値", "W指値指値"
                        DebugPrint("ClassKabucomE::OrderExitT R:0251", "Log.txt")
                        Await FormE.view2.ExecuteScriptAsync("e=document.querySelector('input#InputModel_WebOrderType_Value_WSASHINE');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_WSashine_SubPriceCondition_Value_SASHINE').checked = true;")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_WSashine_Sashine_BeforeTriggerHitPrice').value = " & Trim(Str(lSasinee)) & ";")
                        If sGyakusasiKijun = "日経平均" Then
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_WSashine_Sashine_TriggerPriceType_Value>option:nth-child(2)').selected=true;")
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_WSashine_Sashine_TriggerPrice').value = " & Trim(Str(lGyakusasiKakaku)) & ";")
                        ElseIf sGyakusasiKijun = "TOPIX" Then
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_WSashine_Sashine_TriggerPriceType_Value>option:nth-child(3)').selected=true;")
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_WSashine_Sashine_TriggerPrice').value = " & Trim(Str(lGyakusasiKakaku)) & ";")
                        Else
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_WSashine_Sashine_TriggerPriceType_Value>option:nth-child(1)').selected=true;")
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_WSashine_Sashine_TriggerPrice').value = " & Trim(Str(lGyakusasiKakaku)) & ";")
                        End If
                        If sGyakusashineJoken = "以上" Then
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_WSashine_Sashine_UnderOrOver_Value>option:nth-child(3)').selected=true;")
                        Else
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_WSashine_Sashine_UnderOrOver_Value>option:nth-child(2)').selected=true;")
                        End If
                        ' The post-trigger order is a market order for Ｗ指値成行 or when lGyakusasiNe
                        ' is 0. Otherwise the wide Ｗ指値 and Ｗ指値指値 get a limit at lGyakusasiNe.
                        If sNariyuki0 = "Ｗ指値成行" Or lGyakusasiNe = 0 Then
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_WSashine_SashineAfterHitOrderType_Value_NARIYUKI').checked = true;")
                        ElseIf sNariyuki0 = "Ｗ指値" Or sNariyuki0 = "Ｗ指値指値" Then
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_WSashine_SashineAfterHitOrderType_Value_SASHINE').checked = true;")
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_WSashine_Sashine_AfterHitPrice').value = " & Trim(Str(lGyakusasiNe)) & ";")
                        End If
                    ' The not-filled (FUNARI) W variant always sets the GOBA session. Its
                    ' post-trigger price is lGyakusasiNe, or lGyakusasiKakaku when that is 0; a
                    ' trigger of 950 with a post-trigger price of 0 puts 950 in both boxes.
                    Case "Ｗ指値不成", "W指値不成"
                        DebugPrint("ClassKabucomE::OrderExitT R:026", "Log.txt")
                        Await FormE.view2.ExecuteScriptAsync("e=document.querySelector('input#InputModel_WebOrderType_Value_WSASHINE');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_WSashine_SubPriceCondition_Value_FUNARI').checked = true;")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_WSashine_Funari_BeforeTriggerHitPrice').value = " & Trim(Str(lSasinee)) & ";")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_WSashine_FunariTradingSession_CommonSelect_Value_GOBA').checked = true;")
                        If sGyakusasiKijun = "日経平均" Then
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_WSashine_Funari_TriggerPriceType_Value>option:nth-child(2)').selected=true;")
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_WSashine_Funari_TriggerPrice').value = " & Trim(Str(lGyakusasiKakaku)) & ";")
                        ElseIf sGyakusasiKijun = "TOPIX" Then
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_WSashine_Funari_TriggerPriceType_Value>option:nth-child(3)').selected=true;")
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_WSashine_Funari_TriggerPrice').value = " & Trim(Str(lGyakusasiKakaku)) & ";")
                        Else
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_WSashine_Funari_TriggerPriceType_Value>option:nth-child(1)').selected=true;")
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_WSashine_Funari_TriggerPrice').value = " & Trim(Str(lGyakusasiKakaku)) & ";")
                        End If
                        If sGyakusashineJoken = "以上" Then
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_WSashine_Funari_UnderOrOver_Value>option:nth-child(3)').selected=true;")
                        Else
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_WSashine_Funari_UnderOrOver_Value>option:nth-child(2)').selected=true;")
                        End If
                        If lGyakusasiNe <> 0 Then
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_WSashine_Funari_AfterHitPrice').value = " & Trim(Str(lGyakusasiNe)) & ";")
                        Else
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_WSashine_Funari_AfterHitPrice').value = " & Trim(Str(lGyakusasiKakaku)) & ";")
                        End If
                    ' sGyakusasiKijun picks the base: 終値 is option 2, anything else option 1.
                    ' sGyakusashineJoken sets sign and direction together: 以上 gives sign option 1
                    ' with direction option 3, otherwise sign option 2 with direction option 2.
                    ' lGyakusasiKakaku is the relative trigger amount.
                    Case "±指値"
                        DebugPrint("ClassKabucomE::OrderExitT R:027", "Log.txt")
                        Await FormE.view2.ExecuteScriptAsync("e=document.querySelector('input#InputModel_WebOrderType_Value_PMSASHINE');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        If sGyakusasiKijun = "終値" Then
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_PlusMinusSashine_BasePriceType_Value>option:nth-child(2)').selected=true;")
                        Else
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_PlusMinusSashine_BasePriceType_Value>option:nth-child(1)').selected=true;")
                        End If
                        If sGyakusashineJoken = "以上" Then
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_PlusMinusSashine_TriggerPriceSign_Value>option:nth-child(1)').selected=true;")
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_PlusMinusSashine_UnderOrOver_Value>option:nth-child(3)').selected=true;")
                        Else
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_PlusMinusSashine_TriggerPriceSign_Value>option:nth-child(2)').selected=true;")
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_PlusMinusSashine_UnderOrOver_Value>option:nth-child(2)').selected=true;")
                        End If
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_PlusMinusSashine_TriggerPriceRelative').value = " & Trim(Str(lGyakusasiKakaku)) & ";")
                        ' A post-trigger base of 始値 or 終値 makes a relative limit, reusing the 以上
                        ' rule for its sign and Math.Abs(lGyakusasiNe) as the amount. For example,
                        ' -5 is entered as 5, with the sign taken from the condition. Any other
                        ' base gives a post-trigger market order.
                        If sPlusMinusKijun = "始値" Or sPlusMinusKijun = "終値" Then
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_PlusMinusSashine_AfterHitFrontOrderType_Value_SASHINE').checked = true;")
                            If sPlusMinusKijun = "終値" Then
                                Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_PlusMinusSashine_AfterHitBasePriceType_Value>option:nth-child(2)').selected=true;")
                            Else
                                Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_PlusMinusSashine_AfterHitBasePriceType_Value>option:nth-child(1)').selected=true;")
                            End If
                            If sGyakusashineJoken = "以上" Then
                                Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_PlusMinusSashine_AfterHitPriceSign_Value>option:nth-child(1)').selected=true;")
                            Else
                                Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_PlusMinusSashine_AfterHitPriceSign_Value>option:nth-child(2)').selected=true;")
                            End If
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_PlusMinusSashine_AfterHitPriceRelative').value = " & Trim(Str(System.Math.Abs(lGyakusasiNe))) & ";")
                        Else
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_PlusMinusSashine_AfterHitFrontOrderType_Value_NARIYUKI').checked = true;")
                        End If
                    ' The trailing-stop width is Math.Abs(lGyakusasiKakaku); no price or
                    ' trigger-base fields are set for this type.
                    Case "トレーリングストップ"
                        DebugPrint("ClassKabucomE::OrderExitT R:028", "Log.txt")
                        Await FormE.view2.ExecuteScriptAsync("e=document.querySelector('input#InputModel_WebOrderType_Value_TRAILING');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#ID_TrailRange101').value = " & Trim(Str(System.Math.Abs(lGyakusasiKakaku))) & ";")
                    ' Any other execution condition fails here. Market and quantity have been
                    ' filled by then, but nothing has been submitted.
                    Case Else
                        DebugPrint("ClassKabucomE::OrderExitT R:029", "Log.txt")
                        ModuleUnion.result = -1
                        ModuleUnion.mess = "失敗(不正な執行)"
                        GoTo J1440
                End Select
            Else
                ' This condition handles time-specified orders whose type is not 指値, 訂正指値 or Ｗ指値
                ' and whose after-trigger mode is 成行, 指値 or 不成; they use the time-triggered form.
                ' The ElseIf chain then handles timed cancel (取消指値), timed correction (訂正指値) and
                ' timed Ｗ指値, and every other combination fails.
                If sNariyuki0 <> "指値" And sNariyuki0 <> "訂正指値" And sNariyuki0 <> "Ｗ指値" And
                    (sJikanshiteiNariyuki = "成行" Or sJikanshiteiNariyuki = "指値" Or sJikanshiteiNariyuki = "不成") Then
                    DebugPrint("ClassKabucomE::OrderExitT R:030", "Log.txt")
                    ' sTimeLimit is read as HHMM, taking the first two characters as hour and the
                    ' last two as minute; "1430" gives 14 and 30.
                    sJikanshiteiHour = Left(sTimeLimit, 2)
                    sJikanshiteiMinute = Right(sTimeLimit, 2)
                    ' The range test compares strings, so it holds only for two-digit hours: "09"
                    ' through "15" pass, while "08" or "16" fail.
                    If sJikanshiteiHour < "09" Or sJikanshiteiHour > "15" Then
                        ModuleUnion.result = -1
                        ModuleUnion.mess = "失敗(時間指定エラー)"
                        GoTo J1440
                    End If
                    ' Leading zeros are dropped because the dropdown options below are chosen by
                    ' their literal value attribute. "0905" selects hour value "9" and minute
                    ' value "5".
                    If Left(sJikanshiteiHour, 1) = "0" Then
                        sJikanshiteiHour = Mid(sJikanshiteiHour, 2)
                    End If
                    If Left(sJikanshiteiMinute, 1) = "0" Then
                        sJikanshiteiMinute = Mid(sJikanshiteiMinute, 2)
                    End If
                    Await FormE.view2.ExecuteScriptAsync("e=document.querySelector('input#InputModel_WebOrderType_Value_JIKANNSHITEI_SASHINEMO');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_JikanshiteiSashineNariyuki_TriggerHour_Value>option[value=""" & sJikanshiteiHour & """]').selected=true;")
                    Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_JikanshiteiSashineNariyuki_TriggerMinute_Value>option[value=""" & sJikanshiteiMinute & """]').selected=true;")
                    ' For a post-trigger limit or not-filled order the price is
                    ' Math.Abs(lSasinee). 不成 also selects option 2 of the post-trigger order-type
                    ' dropdown.
                    If sJikanshiteiNariyuki = "成行" Then
                        Await FormE.view2.ExecuteScriptAsync("e=document.querySelector('input#InputModel_JikanshiteiSashineNariyuki_AfterHitConditions_AfterHitFrontOrderType_Value_NARIYUKI');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    ElseIf sJikanshiteiNariyuki = "指値" Then
                        Await FormE.view2.ExecuteScriptAsync("e=document.querySelector('input#InputModel_JikanshiteiSashineNariyuki_AfterHitConditions_AfterHitFrontOrderType_Value_SASHINE');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_JikanshiteiSashineNariyuki_AfterHitConditions_AfterHitPrice').value = " & Trim(Str(System.Math.Abs(lSasinee))) & ";")
                    ElseIf sJikanshiteiNariyuki = "不成" Then
                        Await FormE.view2.ExecuteScriptAsync("e=document.querySelector('input#InputModel_JikanshiteiSashineNariyuki_AfterHitConditions_AfterHitFrontOrderType_Value_SASHINE');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_JikanshiteiSashineNariyuki_AfterHitConditions_AfterHitOrderType_Value>option:nth-child(2)').selected=true;")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_JikanshiteiSashineNariyuki_AfterHitConditions_AfterHitPrice').value = " & Trim(Str(System.Math.Abs(lSasinee))) & ";")
                    End If
                ElseIf sJikanshiteiNariyuki = "取消指値" Then
                    ' The timed cancel order writes Math.Abs(lSasinee) as its price and must find
                    ' lJikanshiteiMinute among the term-minute options.
                    DebugPrint("ClassKabucomE::OrderExitT R:031", "Log.txt")
                    Await FormE.view2.ExecuteScriptAsync("e=document.querySelector('input#InputModel_WebOrderType_Value_JIKANNSHITEI_TORIKESHI');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_JikanshiteiTorikeshi_Price').value = " & Trim(Str(System.Math.Abs(lSasinee))) & ";")
                    ' The minute is checked by searching the dropdown's outerHTML for the option
                    ' text between tags. A value of 30 becomes ">30<"; without an option showing
                    ' exactly 30, the call fails with 指定時間エラー. Otherwise the value is assigned
                    ' directly to the select.
                    html = ModuleUnion.ConvHTML(Await FormE.view2.ExecuteScriptAsync("e=document.querySelector('select#InputModel_JikanshiteiTorikeshi_TermMinute_Value');e.outerHTML;"))
                    sJikanshiteiMinute = Trim(Str(lJikanshiteiMinute))
                    If InStr(html, ">" & sJikanshiteiMinute & "<", CompareMethod.Text) > 0 Then
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_JikanshiteiTorikeshi_TermMinute_Value').value=" & sJikanshiteiMinute & ";")
                    Else
                        DebugPrint("ClassKabucomE::OrderExitT R:0311", "Log.txt")
                        ModuleUnion.result = -1
                        ModuleUnion.mess = "失敗(指定時間エラー)"
                        GoTo J1440
                    End If
                ElseIf sNariyuki0 = "訂正指値" Then
                    DebugPrint("ClassKabucomE::OrderExitT R:032", "Log.txt")
                    ' The timed correction uses lSasinee as the price before the time is reached
                    ' and Math.Abs(lTeiseiNe) as the post-trigger price. 不成 picks the FUNARI
                    ' option by value rather than by position.
                    Await FormE.view2.ExecuteScriptAsync("e=document.querySelector('input#InputModel_WebOrderType_Value_JIKANNSHITEI_TEISEI');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_JikanshiteiTeisei_BeforeHitPrice').value = " & Trim(Str(System.Math.Abs(lSasinee))) & ";")
                    html = ModuleUnion.ConvHTML(Await FormE.view2.ExecuteScriptAsync("e=document.querySelector('select#InputModel_JikanshiteiTeisei_TermMinute_Value');e.outerHTML;"))
                    sJikanshiteiMinute = Trim(Str(lJikanshiteiMinute))
                    If InStr(html, ">" & sJikanshiteiMinute & "<", CompareMethod.Text) > 0 Then
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_JikanshiteiTeisei_TermMinute_Value').value=" & sJikanshiteiMinute & ";")
                    Else
                        DebugPrint("ClassKabucomE::OrderExitT R:0321", "Log.txt")
                        ModuleUnion.result = -1
                        ModuleUnion.mess = "失敗(指定時間エラー)"
                        GoTo J1440
                    End If
                    If sJikanshiteiNariyuki = "成行" Then
                        Await FormE.view2.ExecuteScriptAsync("e=document.querySelector('input#InputModel_JikanshiteiTeisei_AfterHitConditions_AfterHitFrontOrderType_Value_NARIYUKI');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    ElseIf sJikanshiteiNariyuki = "指値" Then
                        Await FormE.view2.ExecuteScriptAsync("e=document.querySelector('input#InputModel_JikanshiteiTeisei_AfterHitConditions_AfterHitFrontOrderType_Value_SASHINE');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_JikanshiteiTeisei_AfterHitConditions_AfterHitPrice').value = " & Trim(Str(System.Math.Abs(lTeiseiNe))) & ";")
                    ElseIf sJikanshiteiNariyuki = "不成" Then
                        Await FormE.view2.ExecuteScriptAsync("e=document.querySelector('input#InputModel_JikanshiteiTeisei_AfterHitConditions_AfterHitFrontOrderType_Value_SASHINE');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_JikanshiteiTeisei_AfterHitConditions_AfterHitOrderType_Value>option[value=""FUNARI""]').selected=true;")
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_JikanshiteiTeisei_AfterHitConditions_AfterHitPrice').value = " & Trim(Str(System.Math.Abs(lTeiseiNe))) & ";")
                    End If
                ElseIf sNariyuki0 = "Ｗ指値" And (sJikanshiteiNariyuki = "指値" Or sJikanshiteiNariyuki = "不成" Or sJikanshiteiNariyuki = "成行") Then
                    DebugPrint("ClassKabucomE::OrderExitT R:033", "Log.txt")
                    ' The timed W order takes lSasinee as the price before the hit,
                    ' lGyakusasiKakaku as the trigger and lGyakusasiNe as the post-trigger price,
                    ' all as absolute values. 以上 selects the Over option by value and anything
                    ' else Under.
                    Await FormE.view2.ExecuteScriptAsync("e=document.querySelector('input#InputModel_WebOrderType_Value_JIKANNSHITEI_WSASHINE');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_JikanshiteiWSashine_BeforeHitPrice').value = " & Trim(Str(System.Math.Abs(lSasinee))) & ";")
                    Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_JikanshiteiWSashine_TriggerPrice').value = " & Trim(Str(System.Math.Abs(lGyakusasiKakaku))) & ";")
                    If sGyakusashineJoken = "以上" Then
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_JikanshiteiWSashine_UnderOrOver_Value>option[value=""Over""]').selected=true;")
                    Else
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_JikanshiteiWSashine_UnderOrOver_Value>option[value=""Under""]').selected=true;")
                    End If
                    html = ModuleUnion.ConvHTML(Await FormE.view2.ExecuteScriptAsync("e=document.querySelector('select#InputModel_JikanshiteiWSashine_TermMinute_Value');e.outerHTML;"))
                    sJikanshiteiMinute = Trim(Str(lJikanshiteiMinute))
                    If InStr(html, ">" & sJikanshiteiMinute & "<", CompareMethod.Text) > 0 Then
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_JikanshiteiWSashine_TermMinute_Value').value=" & sJikanshiteiMinute & ";")
                    Else
                        DebugPrint("ClassKabucomE::OrderExitT R:0331", "Log.txt")
                        ModuleUnion.result = -1
                        ModuleUnion.mess = "失敗(指定時間エラー)"
                        GoTo J1440
                    End If
                    If sJikanshiteiNariyuki = "成行" Then
                        Await FormE.view2.ExecuteScriptAsync("e=document.querySelector('input#InputModel_JikanshiteiWSashine_AfterHitConditions_AfterHitFrontOrderType_Value_NARIYUKI');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Else
                        Await FormE.view2.ExecuteScriptAsync("e=document.querySelector('input#InputModel_JikanshiteiWSashine_AfterHitConditions_AfterHitFrontOrderType_Value_SASHINE');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        If sJikanshiteiNariyuki = "不成" Then
                            Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_JikanshiteiWSashine_AfterHitConditions_AfterHitOrderType_Value>option[value=""FUNARI""]').selected=true;")
                        End If
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_JikanshiteiWSashine_AfterHitConditions_AfterHitPrice').value = " & Trim(Str(System.Math.Abs(lGyakusasiNe))) & ";")
                    End If
                Else
                    ' This branch is reached, for example, by 指値 with a time limit and
                    ' sJikanshiteiNariyuki of 成行. Nothing has been submitted at this point.
                    DebugPrint("ClassKabucomE::OrderExitT R:033-1", "Log.txt")
                    ModuleUnion.result = -1
                    ModuleUnion.mess = "失敗(不正な執行)"
                    GoTo J1440
                End If
            End If
            ' An empty sExpire0 means today only. A non-empty value is honoured only for 成行, 指値,
            ' 逆指 and the wide Ｗ指値 types; every other type is set back to today only.
            If sExpire0 = "" Then
                Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_TimeLimitType_Value_TOUJITU').checked = true;")
            ElseIf sNariyuki0 <> "成行" And sNariyuki0 <> "指値" And sNariyuki0 <> "逆指" And sNariyuki0 <> "Ｗ指値" And sNariyuki0 <> "Ｗ指値指値" And sNariyuki0 <> "Ｗ指値成行" Then
                Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_TimeLimitType_Value_TOUJITU').checked = true;")
            Else
                Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_TimeLimitType_Value_SHITEI').checked = true;")
                ' Each expiry option value comes back JSON-quoted, such as a quoted yyyy/mm/dd.
                ' Removing the slashes and taking eight characters from position 2 skips the
                ' opening quote and yields yyyymmdd. That is compared numerically with sExpire0,
                ' which must use the same eight-digit form; no match gives 期間指定エラー.
                i = CInt(Await FormE.view2.ExecuteScriptAsync("document.querySelectorAll('select#InputModel_ExpireDate_Value>option').length;"))
                For k = 1 To i
                    txt = Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_ExpireDate_Value>option:nth-child(" & k & ")').value;")
                    txt = Mid(Replace(txt, "/", ""), 2, 8)
                    ' CDbl throws for a non-numeric sExpire0, which ends in the Catch as a system
                    ' error rather than as 期間指定エラー.
                    If CDbl(sExpire0) = CDbl(Replace(txt, """", "")) Then
                        Await FormE.view2.ExecuteScriptAsync("document.querySelector('select#InputModel_ExpireDate_Value>option:nth-child(" & k & ")').selected=true;")
                        Exit For
                    End If
                Next
                If k > i Then
                    DebugPrint("ClassKabucomE::OrderExitT R:0331", "Log.txt")
                    ModuleUnion.result = -1
                    ModuleUnion.mess = "失敗(期間指定エラー)"
                    GoTo J1440
                End If
            End If
            ' The site's price-band auto-adjust box is touched only for ordinary untimed orders,
            ' and not for 引成, 逆指, ±指値 or trailing stops. click() toggles the box from whatever
            ' state the form loaded with.
            If ClassBase.m_option_指値自動調整 And sNariyuki0 <> "引成" And sNariyuki0 <> "逆指" And sNariyuki0 <> "±指値" And sNariyuki0 <> "トレーリングストップ" And
                sTimeLimit = "" And lJikanshiteiMinute = 0 Then
                Await FormE.view2.ExecuteScriptAsync("document.querySelector('input#InputModel_IsPriceRangeRegurationAutomated').click();")
            End If
            ' B3 submits the form to the confirmation step and does not yet place the order. The
            ' confirmation page is recognised by 注文内容 and jumps to J1430. Any other page is
            ' matched against the error texts below in order, and the first hit decides the
            ' message.
            Await FormE.view2.ExecuteScriptAsync("e=document.getElementsByName('B3')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Await FormE.EdgeComplete("footer", 0, 0)
            Await ModuleUnion.Sleep(m_option_sleep)
            html = ModuleUnion.ConvHTML(Await FormE.view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
            If InStr(html, "注文内容", CompareMethod.Text) > 0 Then
                DebugPrint("ClassKabucomE::OrderExitT R:037", "Log.txt")
                ModuleUnion.result = 1
                ModuleUnion.mess = "成功"
                GoTo J1430
            End If
            ret = InStr(html, "数量は単位株の倍数である必要があります", CompareMethod.Text)
            If ret <> 0 Then
                DebugPrint("ClassKabucomE::OrderExitT R:038", "Log.txt")
                ModuleUnion.result = -1
                ModuleUnion.mess = "失敗(売買単位不正)"
                GoTo J1440
            End If
            ret = InStr(html, "制限値幅内の価格にしてください", CompareMethod.Text)
            If ret <> 0 Then
                DebugPrint("ClassKabucomE::OrderExitT R:039", "Log.txt")
                ModuleUnion.result = -1
                ModuleUnion.mess = "失敗(値幅制限エラー)"
                GoTo J1440
            End If
            ret = InStr(html, "呼値の単位をご確認ください", CompareMethod.Text)
            If ret <> 0 Then
                DebugPrint("ClassKabucomE::OrderExitT R:040", "Log.txt")
                ModuleUnion.result = -1
                ModuleUnion.mess = "失敗(呼値エラー)"
                GoTo J1440
            End If
            ' Insufficient funds and the order-limit error give -2 instead of -1 when
            ' m_option_余力不足時中断 is set. All other listed errors give -1.
            ret = InStr(html, "可能額が不足", CompareMethod.Text)
            If ret <> 0 Then
                DebugPrint("ClassKabucomE::OrderExitT R:041", "Log.txt")
                If ClassBase.m_option_余力不足時中断 Then
                    ModuleUnion.result = -2
                Else
                    ModuleUnion.result = -1
                End If
                ModuleUnion.mess = "失敗(可能額不足)"
                GoTo J1440
            End If
            ret = InStr(html, "注文エラー：注文制限超", CompareMethod.Text)
            If ret <> 0 Then
                DebugPrint("ClassKabucomE::OrderExitT R:042", "Log.txt")
                If ClassBase.m_option_余力不足時中断 Then
                    ModuleUnion.result = -2
                Else
                    ModuleUnion.result = -1
                End If
                ModuleUnion.mess = "失敗(余力不足)"
                GoTo J1440
            End If
            ret = InStr(html, "この銘柄のお取引は制限されています", CompareMethod.Text)
            If ret <> 0 Then
                DebugPrint("ClassKabucomE::OrderExitT R:043", "Log.txt")
                ModuleUnion.result = -1
                ModuleUnion.mess = "失敗(信用制限)"
                GoTo J1440
            End If
            ret = InStr(html, "指定株価が時価or基準値以下", CompareMethod.Text)
            If ret <> 0 Then
                DebugPrint("ClassKabucomE::OrderExitT R:0344", "Log.txt")
                ModuleUnion.result = -1
                ModuleUnion.mess = "失敗(指定株価が時価or基準値以下)"
                GoTo J1440
            End If
            ret = InStr(html, "買建のみのお取り扱いとなります", CompareMethod.Text)
            If ret <> 0 Then
                DebugPrint("ClassKabucomE::OrderExitT R:045", "Log.txt")
                ModuleUnion.result = -1
                ModuleUnion.mess = "失敗(売り禁)"
                GoTo J1440
            End If
            ret = InStr(html, "引け前30分までの時間を指定してください。", CompareMethod.Text)
            If ret <> 0 Then
                DebugPrint("ClassKabucomE::OrderExitT R:046", "Log.txt")
                ModuleUnion.result = -1
                ModuleUnion.mess = "失敗(時間指定範囲外)"
                GoTo J1440
            End If
            ret = InStr(html, "入力内容が正しくありません", CompareMethod.Text)
            If ret <> 0 Then
                DebugPrint("ClassKabucomE::OrderExitT R:0461", "Log.txt")
                ModuleUnion.result = -1
                ModuleUnion.mess = "失敗(入力内容エラー：株数/指値/逆指値が範囲外など)"
                GoTo J1440
            End If
            ' When no known text matches, the page's alert paragraph is read. A first selector
            ' returning JSON null falls back to a plain p.alertmsg.
            txt = Await FormE.view2.ExecuteScriptAsync("document.querySelector('p.alertmsg｡mgn-all-box').innerText;")
            If txt = "null" Then
                txt = Await FormE.view2.ExecuteScriptAsync("document.querySelector('p.alertmsg').innerText;")
            End If
            ' JSON quotes and escaped newline sequences (the two characters \n) are removed, so a
            ' message spread over lines becomes one. The literal text null means no alert element
            ' was found, which gives the generic 注文内容エラー.
            txt = Replace(Replace(txt, """", ""), "\n", "")
            If txt <> "null" Then
                DebugPrint("ClassKabucomE::OrderExitT R:0462", "Log.txt")
                ModuleUnion.mess = "失敗(" & txt & ")"
                ModuleUnion.result = -1
                GoTo J1440
            Else
                DebugPrint("ClassKabucomE::OrderExitT R:0463", "Log.txt")
                ModuleUnion.mess = "失敗(注文内容エラー)"
                ModuleUnion.result = -1
                GoTo J1440
            End If
' J1430 is reached only from the confirmation page. In test mode the call stops here with result 1
' and テスト成功, so no password is typed and the final button is never pressed.
J1430:
            If ClassBase.m_option_Testmode Then
                ModuleUnion.result = 1
                ModuleUnion.mess = "テスト成功"
                GoTo J1440
            End If
            ' The password box is filled only when the page lacks the password-omitted marker.
            ' JavaScriptStringEncode escapes quotes and backslashes in m_pass so the value stays
            ' inside the single-quoted JavaScript literal.
            If InStr(html, "【パスワード省略中】", CompareMethod.Text) = 0 Then
                Await FormE.view2.ExecuteScriptAsync("e=document.querySelector('input#InputModel_PasswordForm_Password').value='" & System.Web.HttpUtility.JavaScriptStringEncode(ClassKabucomE.m_pass) & "';")
            End If
            ' The update button places the order. Success is recognised only by the thank-you
            ' text; any other page is reported with its alert text or the generic 注文エラー, always as
            ' -1.
            Await FormE.view2.ExecuteScriptAsync("e=document.getElementsByName('update')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Await FormE.EdgeComplete("footer", 0, 0)
            Await ModuleUnion.Sleep(m_option_sleep)
            html = ModuleUnion.ConvHTML(Await FormE.view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
            If InStr(html, "ご注文ありがとうございました", CompareMethod.Text) > 0 Then
                DebugPrint("ClassKabucomE::OrderExitT R:047", "Log.txt")
                ModuleUnion.result = 1
                ModuleUnion.mess = "成功"
            Else
                txt = Await FormE.view2.ExecuteScriptAsync("document.querySelector('p.alertmsg｡mgn-all-box').innerText;")
                If txt = "null" Then
                    txt = Await FormE.view2.ExecuteScriptAsync("document.querySelector('p.alertmsg').innerText;")
                End If
                txt = Replace(Replace(txt, """", ""), "\n", "")
                If txt <> "null" Then
                    DebugPrint("ClassKabucomE::OrderExitT R:048", "Log.txt")
                    ModuleUnion.mess = "失敗(" & txt & ")"
                    ModuleUnion.result = -1
                Else
                    DebugPrint("ClassKabucomE::OrderExitT R:0449", "Log.txt")
                    ModuleUnion.mess = "失敗(注文エラー)"
                    ModuleUnion.result = -1
                End If
            End If
        Catch ex As Exception
            ' Exceptions set ReturnCd 8 and result -1 with the exception's message. They set
            ' FinishSW themselves because Exit Function bypasses J1440.
            DebugPrint("ClassKabucomE::OrderExitT R:0150", "Log.txt")
            ModuleUnion.ReturnCd = 8
            ModuleUnion.mess = "システムエラー(" & ex.Message & ")"
            ModuleUnion.result = -1
            FinishSW = 1
            Exit Function
        End Try
' This is the common exit for every path except the Catch. FinishSW is set to 1 here and in the
' Catch, so each return from the method leaves it at 1.
J1440:
        DebugPrint("ClassKabucomE::OrderExitT R:051", "Log.txt")
        FinishSW = 1
    End Function
End Class
