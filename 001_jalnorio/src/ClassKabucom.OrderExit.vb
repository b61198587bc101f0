' Places a closing order for an existing stock or margin position by driving an Internet Explorer
' session through MSHTML. It first makes sure a logged-in session exists. It then opens the
' stock's detail page and follows the sell-list or repayment-list link. After finding the matching
' holding, it may clamp prices to the range printed on the page, fills the order form according to
' the execution type, and reads the confirmation page. Outside test mode it then enters the
' trading password and submits. The browser object, timeout_flag and the m_option_* settings are
' shared with the rest of ClassKabucom. The result is 1 for success, 0 or -1 for an order not
' placed and -2 for session, timeout or runtime failures, and out状態 always carries a status text.
' Option Compare Text makes the plain = string comparisons below text-based rather than binary.
Option Compare Text
Imports System.Threading

Partial Public Class ClassKabucom
    Inherits jalnorio.ClassBase
'===================================================
' 逆指値手仕舞い発注
'===================================================
    Public Function OrderExitSP(aCode As String, aMarket As String, aNum As Integer, a執行 As String, aValue As Double, a取引区分 As String, a発動後指値 As Double, aトリガー対象 As String, aトリガー As Double, aトリガー方向 As String, a注文期限 As String, ByRef out状態 As String) As Integer
        ' rc becomes the return value. ret is set by the form helpers, and a value of 1 from any
        ' of them means the field could not be set.
        Dim rc As Integer
        Dim ret As Integer
        Dim aExec As String
        Dim m_Form As String
        ' sw counts td cells seen since the code/market cell of the current row. IsExist1 holds
        ' InStr positions, where 0 means not found.
        Dim sw, IsExist1 As Integer

        ' acc and all receive the lower and upper bounds of the price range scraped from the order
        ' form. They stay 0 when the page shows no range.
        Dim acc As Double, all As Double

        ' Until the session check below, any runtime error jumps to SP_CATCH and the call returns
        ' -2.
        On Error GoTo SP_CATCH
        DebugPrint(Me.GetType().FullName, "Log.txt")


        ' Cleared before the possible Login below, so a nonzero value after a failed Login can
        ' send control to SP_CATCH instead of the message box.
        timeout_flag = 0


        rc = 0
        ret = 0
        IsExist1 = 0
        aExec = a執行

        If IsNumeric(a発動後指値) = False Then
            a発動後指値 = 0
        End If

        ' The R:nnn strings are progress markers written to Log.txt, so a failing step can be
        ' located from the log.
        DebugPrint("OrderExit R:000", "Log.txt")
        ' Resume Next keeps a dead or missing browser object from throwing while Document and url
        ' are read. A page whose URL lacks "kabu" is treated the same as having no session.
        On Error Resume Next
        Dim HTML_Doc As MSHTML.HTMLDocument = ObjIE_auKabucom.Document
        If InStr(HTML_Doc.url, "kabu", CompareMethod.Text) = 0 Then
            ObjIE_auKabucom = Nothing
        End If

        ' Without a usable browser the session is rebuilt with Logout then Login. If Login fails
        ' the order is abandoned with rc -2 before anything is navigated.
        If IsNothing(ObjIE_auKabucom) = True Then ' ユーザーインターフェイスが返っていこない時の処理
            Logout()
            If Login() = False Then
                rc = -2
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    out状態 = "ログインエラー"
                    GoTo STRATEGY_EXIT
                Else
                    GoTo SP_CATCH
                End If
            End If
        End If
        ' The handler is switched off and then reinstated, so errors from here on again land in
        ' SP_CATCH.
        On Error GoTo 0

        On Error GoTo SP_CATCH

        DebugPrint("OrderExit R:001", "Log.txt")

        ' ConvMarketCode normalises the caller's market value before the letter mapping below.
        aMarket = ConvMarketCode(aMarket)
        Dim strMKNM = ""
        Dim strMK = "0" ' OK

        ' Maps the market letter to the site's Market parameter and to the short name shown in the
        ' position rows. An empty market sends Market=0 and matches rows on "code/"
        ' alone. Any other letter fails with rc -1 before any navigation.
        If aMarket = "t" Or aMarket = "q" Then
            strMKNM = "東京"
            strMK = "1" ' OK,     q=東証リートだが、東証と表示される
        ElseIf (aMarket = "o") Then
            strMKNM = "大阪"
            strMK = "2" ' OK
        ElseIf (aMarket = "n") Then
            strMKNM = "名古"
            strMK = "3" 'OK
        ElseIf (aMarket = "f") Then
            strMKNM = "福岡"
            strMK = "4"
        ElseIf (aMarket = "s") Then
            strMKNM = "札幌"
            strMK = "5"
        ElseIf (aMarket = "") Then
            strMKNM = ""
            strMK = "0"
        Else
            rc = -1
            Excelを手前に設定()
            out状態 = "失敗(取引市場が不正です)"
            GoTo STRATEGY_EXIT
        End If

        ' Conv取引区分 reduces the trade type to the labels tested later: "現物" for cash, "制度" for
        ' standard margin, and anything else for general margin.
        a取引区分 = Conv取引区分(a取引区分)

        ' Day-trade margin is refused with rc 0, which is a non-error "not placed". The call still
        ' passes through STRATEGY_EXIT, so the browser returns to the top page.
        If a取引区分 = "1日" Then
            out状態 = "エラー(ブラウザ版では日計り非対応)"
            rc = 0
            GoTo STRATEGY_EXIT
        End If

        ' Conv執行条件 maps the caller's execution name to the strings used by the clamping rules and
        ' the Select Case further down.
        a執行 = Conv執行条件(a執行, True)
        If IsNothing(aValue) Or IsDBNull(aValue) Then
            aValue = 0
        End If

        ' MyText is the side label expected in a margin position row. A negative aNum is a short
        ' position closed by buying, and zero or a positive aNum is a long position closed by
        ' selling.
        Dim MyText As String
        If aNum < 0 Then
            MyText = "買"
        Else
            MyText = "売"
        End If

        DebugPrint("OrderExit R:002", "Log.txt")
        ' Opens the stock's detail page for the code and market number chosen above. A timeout
        ' returns -2 at once, skipping STRATEGY_EXIT, so the browser is left on whatever page it
        ' reached.
        ObjIE_auKabucom.Navigate(kurlpass & "kabu.co.jp/Light/TradeTool/StockDetail.asp?StockCode=" + aCode + "&Market=" + strMK, 4)
        If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
            DebugPrint("OrderExit R:003", "Log.txt")
            rc = -2
            out状態 = "失敗(IE TimeOut)"
            OrderExitSP = rc
            Exit Function
        End If
        ' A fixed pause of m_option_sleep milliseconds follows each page load, on top of
        ' IE_CompleteM's wait.
        Thread.Sleep(m_option_sleep)

        ' The document is fetched again because the navigation replaced the one read earlier.
        HTML_Doc = ObjIE_auKabucom.Document


        ' This message appears when the code and market combination has no data. The order is then
        ' reported as a symbol error with rc -2.
        IsExist1 = InStr(HTML_Doc.body.innerHTML, "選択された条件に該当するデータはありません", CompareMethod.Text)
        If IsExist1 Then ' ターゲットが存在しない場
            DebugPrint("OrderExit R:004", "Log.txt")
            out状態 = "失敗(銘柄指定エラー)"
            rc = -2
            Excelを手前に設定()

            DebugMsgBox("対象銘柄がありません", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
        Else

            DebugPrint("OrderExit R:005", "Log.txt")

            Dim cnt As Integer
            cnt = 0

            Dim str_vBtn_cell As String
            Dim str_kabuMode As String


            'https://kabu.com/Light/TradeTool/StockDetail.asp?StockCode=2931&Market=0
            'https://kabu.com/ap/light/Stocks/Stock/Position/SellList?StockCode=2931&Market=4
            'https://kabu.com/ap/light/Stocks/Margin/Position/PaymentList?StockCode=2931&Market=4

            str_vBtn_cell = kurlpass & "kabu.co.jp/ap/light/Stocks/Stock/Position/SellList?"
            ' These are the URL prefixes of the cash sell list and the margin repayment list. They
            ' are matched against link hrefs below, so only their leading part matters.
            str_kabuMode = kurlpass & "kabu.co.jp/ap/light/Stocks/Margin/Position/PaymentList?"


            ' The first anchor whose lower-cased href contains the prefix for the trade type is
            ' clicked: the sell list for cash, the repayment list for margin. If no anchor
            ' matches, nothing is clicked, and the checks that follow normally leave cancelFlg at
            ' 1.
            For Each elementA As MSHTML.HTMLAnchorElement In HTML_Doc.getElementsByTagName("a")
                If a取引区分 = "現物" And InStr(LCase(elementA.href), LCase(str_vBtn_cell), CompareMethod.Text) Then
                    elementA.click()
                    Exit For
                End If

                If a取引区分 <> "現物" And InStr(LCase(elementA.href), LCase(str_kabuMode), CompareMethod.Text) Then
                    elementA.click()
                    Exit For
                End If

            Next


            ' Waits for the page opened by the clicked link. The HTML_Doc variable is not
            ' refreshed here.
            If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
                DebugPrint("OrderExit R:006", "Log.txt")
                rc = -2
                out状態 = "失敗(IE TimeOut)"
                OrderExitSP = rc
                Exit Function
            End If
            Thread.Sleep(m_option_sleep)


            DebugPrint("OrderExit R:007", "Log.txt")


            ' start_text is a small row-matching state: 0 means nothing matched, 1 means the
            ' code/market cell was found, 2 means the side matched and 3 means the margin type
            ' matched. cancelFlg stays 1, meaning no position, until a holding or a repayment form
            ' is found.
            Dim start_text As Integer
            Dim cancelFlg As Integer
            start_text = 0
            cancelFlg = 1

            If a取引区分 = "現物" Then
                DebugPrint("OrderExit R:008", "Log.txt")
                ' 現物返済
                IsExist1 = InStr(HTML_Doc.body.innerHTML, "<b>売却方法設定</b>", CompareMethod.Text)
                If IsExist1 Then

                    Dim cnt5 As Integer = HTML_Doc.all.length
                    Dim ele As MSHTML.IHTMLElement
                    'html文書内の全タグを取得してループ
                    For Each ele In HTML_Doc.all
                        If LCase(ele.tagName) = "td" Then
                            If InStr(LCase(ele.innerHTML), "(" & aCode & ")", CompareMethod.Text) Then
                                cancelFlg = 0
                                Exit For
                            End If
                        End If
                    Next
                End If
                DebugPrint("kabucom手仕舞い発注 R:009", "Log.txt")

            Else
                ' 制度・一般(返済)

                Dim m_HPage制度判別 As String
                ' The margin-type label expected in the row: "制度" for standard margin and "一般" for
                ' every other non-cash type.
                If a取引区分 = "制度" Then
                    m_HPage制度判別 = "制度"
                Else
                    m_HPage制度判別 = "一般"
                End If

                ' The position-selection heading shows that the margin position list was reached,
                ' rather than a form.
                IsExist1 = InStr(HTML_Doc.body.innerHTML, "<b>建玉選択</b>", CompareMethod.Text)

                If IsExist1 <> 0 Then

                    ' If the link switching to the per-stock bulk-repayment view exists, it is
                    ' clicked once and the page is waited for. Without the link the list is
                    ' scanned as it is.
                    For Each elementTd1 As MSHTML.IHTMLElement In HTML_Doc.all
                        If LCase(elementTd1.tagName) = "a" And (InStr(elementTd1.innerText, "[銘柄毎(一括返済)の表示に切替]", CompareMethod.Text) > 0) Then
                            elementTd1.click()
                            If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
                                DebugPrint("OrderExit R:010", "Log.txt")
                                rc = -2
                                out状態 = "失敗(IE TimeOut)"
                                OrderExitSP = rc
                                Exit Function
                            End If
                            Thread.Sleep(m_option_sleep)
                            Exit For

                        End If
                    Next

                    ' Walks every element in document order. A tr resets the state at each row
                    ' start, so a match never spans rows.
                    For Each elementTd1 As MSHTML.IHTMLElement In HTML_Doc.all
                        If LCase(elementTd1.tagName) = "td" Then
                            ' sw restarts at 0 on every td while nothing has matched. After the
                            ' code cell it counts each later td, so the code cell is offset 0.
                            If start_text = 0 Then
                                sw = 0
                            Else
                                sw = sw + 1
                            End If

                            ' The code cell is matched as "code/" plus the market short name. With
                            ' an empty market, "code/" alone is enough.
                            If InStr(LCase(elementTd1.innerHTML), aCode & "/" & strMKNM, CompareMethod.Text) Then
                                start_text = 1
                            ElseIf start_text = 1 And trimx(elementTd1.innerText, 0) = MyText Then
                                start_text = 2
                            ElseIf start_text = 2 And sw = 7 And trimx(elementTd1.innerText, 0) = m_HPage制度判別 Then
                                start_text = 3
                            End If
                        End If

                        If LCase(elementTd1.tagName) = "tr" Then
                            start_text = 0

                        End If

                        ' Once the state is 3, the next anchor in the same row whose HTML contains
                        ' "返済" is clicked. That repayment form marks the position as found.
                        If start_text = 3 And LCase(elementTd1.tagName) = "a" Then

                            If InStr(elementTd1.innerHTML, "返済", CompareMethod.Text) > 0 Then
                                elementTd1.click()
                                If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
                                    DebugPrint("OrderExit R:011", "Log.txt")
                                    rc = -2
                                    out状態 = "失敗(IE TimeOut)"
                                    OrderExitSP = rc
                                    Exit Function
                                End If
                                Thread.Sleep(m_option_sleep)
                                cancelFlg = 0
                                Exit For
                            End If

                        End If

                    Next

                End If

                ' The repayment-settings heading on the current document also counts as a found
                ' position, whether or not a row link was clicked above.
                IsExist1 = InStr(HTML_Doc.body.innerHTML, "<b>返済方法設定</b>", CompareMethod.Text)
                If IsExist1 Then
                    cancelFlg = 0
                End If

            End If


            ' When no position was found, the order is skipped with rc 0 and the status "建玉なし".
            If cancelFlg = 0 Then
                DebugPrint("OrderExit R:012", "Log.txt")

                If m_option_指値自動調整 Then

                    ' Clamping only runs when the option is enabled and at least one of the main
                    ' price or the after-trigger price is nonzero.
                    If (Not (IsDBNull(aValue)) And aValue <> 0) Or (Not (IsDBNull(a発動後指値)) And a発動後指値 <> 0) Then

                        Dim ss As String
                        ' Extracts the lower bound. The match runs from a space to "円～" on one
                        ' line. The first and last characters are stripped, then commas and 円 are
                        ' removed. Example: " 1,234円～" becomes "1234", so acc is 1234. Any other
                        ' leftover text makes Double.Parse throw, which ends at SP_CATCH.
                        Dim regexp As New System.Text.RegularExpressions.Regex(" .*円～")
                        Dim mth As System.Text.RegularExpressions.MatchCollection = regexp.Matches(HTML_Doc.body.innerHTML)
                        Dim Mthc As System.Text.RegularExpressions.Match

                        If 0 < mth.Count Then
                            Mthc = mth(0)
                            ss = Mid(Mthc.Value, 2, Len(Mthc.Value) - 1 - 1) ' スペース, ～を除く
                            ss = Trim(ss)
                            ss = Replace(ss, ",", "")
                            ss = Replace(ss, "円", "")
                            acc = Double.Parse(ss)
                        End If

                        ' Extracts the upper bound in the same way from "～…円". Example: "～2,000円"
                        ' loses its first and last characters and its comma, so all is 2000.
                        regexp = New System.Text.RegularExpressions.Regex("～.*円")
                        mth = regexp.Matches(HTML_Doc.body.innerHTML)
                        If 0 < mth.Count Then
                            Mthc = mth(0)

                            Dim addSS As String = Mid(Mthc.Value, 1 + Len("～"), Len(Mthc.Value) - Len("～") - Len("円")) ' ～, 円を除く
                            addSS = Trim(addSS)
                            addSS = Replace(addSS, ",", "")
                            addSS = Replace(addSS, "円", "")
                            all = Double.Parse(addSS)
                        End If

                        ' Clamps the main price into the range [acc, all] for a sell, which is
                        ' aNum >= 0. A stop order above the upper bound moves to the bound, and
                        ' one below the lower bound becomes a market order with price 0. Other
                        ' types below the lower bound rise to it. Above the upper bound, W指値 types
                        ' move to the bound and the rest become market orders. Example: a sell
                        ' limit of 2100 with range 1234–2000 becomes 成行.
                        If Not (IsDBNull(aValue)) And aValue <> 0 Then
                            If aNum >= 0 Then ' 売り
                                If a執行 = "逆指" Then
                                    If all < aValue Then
                                        aValue = all
                                    ElseIf aValue < acc Then
                                        aValue = 0
                                        a執行 = "成行"
                                    End If
                                Else
                                    If all < aValue Then
                                        If InStr(a執行, "W指値", CompareMethod.Text) Then
                                            aValue = all
                                        Else
                                            aValue = 0
                                            a執行 = "成行"

                                        End If

                                    ElseIf aValue < acc Then
                                        aValue = acc
                                    End If
                                End If
                            End If

                            ' The buy-side mirror of the rules above. A stop order above the upper
                            ' bound becomes a market order, and one below the lower bound rises to
                            ' it. Other types above the upper bound drop to it. Below the lower
                            ' bound, W指値 types rise to it and the rest become market orders.
                            If aNum < 0 Then ' 買い
                                If a執行 = "逆指" Then
                                    If all < aValue Then
                                        aValue = 0
                                        a執行 = "成行"
                                    ElseIf aValue < acc Then
                                        aValue = acc
                                    End If
                                Else
                                    If all < aValue Then
                                        aValue = all
                                    ElseIf aValue < acc Then
                                        If InStr(a執行, "W指値", CompareMethod.Text) Then
                                            aValue = acc
                                        Else
                                            aValue = 0
                                            a執行 = "成行"
                                        End If
                                    End If

                                End If
                            End If
                        End If

                        ' Clamps the after-trigger price. For a sell, a price above the upper
                        ' bound becomes 0, and one below the lower bound rises to it. For a buy, a
                        ' price above the upper bound drops to it, and one below the lower bound
                        ' becomes 0. A value of 0 later selects a market order after the trigger.
                        If Not (IsDBNull(a発動後指値)) And a発動後指値 <> 0 Then
                            If aNum >= 0 Then ' 売り
                                If all < a発動後指値 Then
                                    a発動後指値 = 0
                                ElseIf a発動後指値 < acc Then
                                    a発動後指値 = acc
                                End If
                            End If

                            If aNum < 0 Then ' 買い
                                If all < a発動後指値 Then
                                    a発動後指値 = all
                                ElseIf a発動後指値 < acc Then
                                    a発動後指値 = 0
                                End If

                            End If
                        End If
                    End If

                End If

            Else
                DebugPrint("OrderExit R:013", "Log.txt")
                rc = 0
                out状態 = "建玉なし"
                GoTo STRATEGY_EXIT
            End If

            ' Every order-form field name starts with this prefix.
            m_Form = "InputModel."

            Dim HTMLInputElement As MSHTML.HTMLInputElement
            HTMLInputElement = HTML_Doc.all.item(m_Form + "Quantity.Value", System.Reflection.Missing.Value)
            ' The form takes an unsigned quantity, because the side is already fixed by the list
            ' that was opened. Str puts a leading space before positive numbers, and Trim removes
            ' it.
            HTMLInputElement.value = Trim(Str(Math.Abs(aNum)))

            ' Each branch picks the order-type radio and then fills that type's sub-fields. Any
            ' helper returning ret = 1 jumps to IE_ERROR, which shares SP_CATCH's -2 handling.
            Select Case a執行
                Case "成行" ' OK
                    DebugPrint("OrderExit R:014", "Log.txt")
                    RadioClick(HTML_Doc, m_Form + "WebOrderType.Value", "NARIYUKI", ret)

                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If

                ' The "other order" types choose a sub-type from the select, and limit variants
                ' also enter aValue as the price. They then pick the session radio: ZENBA for the
                ' 寄 types and GOBA for the 引, 指成 and 不成 types.
                Case "寄成" ' OK
                    DebugPrint("OrderExit R:015", "Log.txt")
                    RadioClick(HTML_Doc, m_Form + "WebOrderType.Value", "OTHERORDER", ret)
                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If

                    SelectItem(HTML_Doc, m_Form + "OtherOrderType.OtherOrderType.Value", "NariyukiYori", ret)

                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If

                    RadioClick(HTML_Doc, m_Form + "OtherOrderType.TradingSession.CommonSelect.Value", "ZENBA", ret)
                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If

                Case "引成" ' OK
                    DebugPrint("OrderExit R:016", "Log.txt")
                    RadioClick(HTML_Doc, m_Form + "WebOrderType.Value", "OTHERORDER", ret)
                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If
                    SelectItem(HTML_Doc, m_Form + "OtherOrderType.OtherOrderType.Value", "NariyukiHike", ret)

                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If

                    RadioClick(HTML_Doc, m_Form + "OtherOrderType.TradingSession.CommonSelect.Value", "GOBA", ret)

                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If

                Case "指値" ' OK
                    DebugPrint("OrderExit R:017", "Log.txt")

                    RadioClick(HTML_Doc, m_Form + "WebOrderType.Value", "SASHINE", ret)

                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If
                    InputData(HTML_Doc, "name", m_Form + "Sashine.OrderPrice", Trim(Str(aValue)), ret)

                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If

                Case "寄指" ' OK
                    DebugPrint("OrderExit R:018", "Log.txt")

                    RadioClick(HTML_Doc, m_Form + "WebOrderType.Value", "OTHERORDER", ret)
                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If

                    SelectItem(HTML_Doc, m_Form + "OtherOrderType.OtherOrderType.Value", "SashineYori", ret)
                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If

                    InputData(HTML_Doc, "name", m_Form + "OtherOrderType.OrderPrice", Trim(Str(aValue)), ret)
                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If


                    RadioClick(HTML_Doc, m_Form + "OtherOrderType.TradingSession.CommonSelect.Value", "ZENBA", ret)
                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If

                Case "引指" ' OK
                    DebugPrint("OrderExit R:019", "Log.txt")

                    RadioClick(HTML_Doc, m_Form + "WebOrderType.Value", "OTHERORDER", ret)
                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If
                    SelectItem(HTML_Doc, m_Form + "OtherOrderType.OtherOrderType.Value", "SashineHike", ret)

                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If
                    InputData(HTML_Doc, "name", m_Form + "OtherOrderType.OrderPrice", Trim(Str(aValue)), ret)
                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If

                    RadioClick(HTML_Doc, m_Form + "OtherOrderType.TradingSession.CommonSelect.Value", "GOBA", ret)
                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If

                Case "指成" ' OK

                    DebugPrint("OrderExit R:020", "Log.txt")
                    RadioClick(HTML_Doc, m_Form + "WebOrderType.Value", "OTHERORDER", ret)
                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If

                    SelectItem(HTML_Doc, m_Form + "OtherOrderType.OtherOrderType.Value", "SashineFunari", ret)
                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If

                    InputData(HTML_Doc, "name", m_Form + "OtherOrderType.OrderPrice", Trim(Str(aValue)), ret)
                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If

                    RadioClick(HTML_Doc, m_Form + "OtherOrderType.TradingSession.CommonSelect.Value", "GOBA", ret)
                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If

                ' This branch fills exactly the same fields as 指成, with sub-type SashineFunari and
                ' session GOBA.
                Case "不成" ' OK

                    DebugPrint("OrderExit R:021", "Log.txt")
                    RadioClick(HTML_Doc, m_Form + "WebOrderType.Value", "OTHERORDER", ret)
                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If

                    SelectItem(HTML_Doc, m_Form + "OtherOrderType.OtherOrderType.Value", "SashineFunari", ret)
                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If

                    InputData(HTML_Doc, "name", m_Form + "OtherOrderType.OrderPrice", Trim(Str(aValue)), ret)
                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If

                    RadioClick(HTML_Doc, m_Form + "OtherOrderType.TradingSession.CommonSelect.Value", "GOBA", ret)
                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If

                ' A stop order on the stock's own price uses aValue as the trigger. The direction
                ' is Over when aNum is positive and Under otherwise. After the trigger it places a
                ' limit order at a発動後指値 when that is nonzero, and a market order when it is zero.
                Case "逆指" ' OK
                    DebugPrint("OrderExit R:022", "Log.txt")
                    RadioClick(HTML_Doc, m_Form + "WebOrderType.Value", "GYAKUSASHINE", ret)

                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If
                    SelectItem(HTML_Doc, m_Form & "GyakuSashine.TriggerPriceType.Value", "Stock", ret)

                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If
                    InputData(HTML_Doc, "name", m_Form + "GyakuSashine.TriggerPrice", Trim(Str(aValue)), ret)
                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If
                    If aNum > 0 Then
                        SelectItem(HTML_Doc, m_Form & "GyakuSashine.UnderOrOver.Value", "Over", ret)
                    Else
                        SelectItem(HTML_Doc, m_Form & "GyakuSashine.UnderOrOver.Value", "Under", ret)
                    End If

                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If
                    If a発動後指値 <> 0 Then
                        RadioClick(HTML_Doc, m_Form + "GyakuSashine.AfterHitConditions.AfterHitFrontOrderType.Value", "SASHINE", ret)

                        If ret = 1 Then
                            GoTo IE_ERROR
                        End If
                        InputData(HTML_Doc, "name", m_Form + "GyakuSashine.AfterHitConditions.AfterHitPrice", Trim(Str(a発動後指値)), ret)
                        If ret = 1 Then
                            GoTo IE_ERROR
                        End If
                    Else
                        DebugPrint("OrderExit R:023", "Log.txt")
                        RadioClick(HTML_Doc, m_Form + "GyakuSashine.AfterHitConditions.AfterHitFrontOrderType.Value", "NARIYUKI", ret)
                        If ret = 1 Then
                            GoTo IE_ERROR

                        End If
                    End If

                ' Both full-width and half-width W spellings are accepted. aValue is the limit
                ' before the trigger. The trigger source is 日経平均 → Nk225, TOPIX → Topix, or the
                ' stock itself otherwise. The direction is Over only for "以上", and any other value
                ' gives Under.
                Case "Ｗ指値成行", "Ｗ指値", "Ｗ指値指値", "W指値成行", "W指値", "W指値指値"
                    DebugPrint("OrderExit R:023-1", "Log.txt")
                    RadioClick(HTML_Doc, m_Form + "WebOrderType.Value", "WSASHINE", ret)

                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If
                    RadioClick(HTML_Doc, m_Form + "WSashine.SubPriceCondition.Value", "SASHINE", ret)
                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If
                    InputData(HTML_Doc, "name", m_Form + "WSashine.Sashine.BeforeTriggerHitPrice", Trim(Str(aValue)), ret)

                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If
                    If aトリガー対象 = "日経平均" Then
                        SelectItem(HTML_Doc, m_Form + "WSashine.Sashine.TriggerPriceType.Value", "Nk225", ret)
                    ElseIf (aトリガー対象 = "TOPIX") Then
                        SelectItem(HTML_Doc, m_Form + "WSashine.Sashine.TriggerPriceType.Value", "Topix", ret)
                    Else
                        SelectItem(HTML_Doc, m_Form + "WSashine.Sashine.TriggerPriceType.Value", "Stock", ret)
                    End If

                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If
                    InputData(HTML_Doc, "name", m_Form + "WSashine.Sashine.TriggerPrice", Trim(Str(aトリガー)), ret)

                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If

                    If aトリガー方向 = "以上" Then
                        SelectItem(HTML_Doc, m_Form + "WSashine.Sashine.UnderOrOver.Value", "Over", ret)
                    Else
                        SelectItem(HTML_Doc, m_Form + "WSashine.Sashine.UnderOrOver.Value", "Under", ret)
                    End If
                    If ret = 1 Then
                        GoTo IE_ERROR

                    End If

                    ' The after-trigger order is a market order for the 成行 spellings, and also
                    ' whenever a発動後指値 is 0, whatever the name. It is a limit at a発動後指値 for the
                    ' plain and 指値 spellings.
                    If a執行 = "Ｗ指値成行" Or a執行 = "W指値成行" Or a発動後指値 = 0 Then


                        RadioClick(HTML_Doc, m_Form + "WSashine.SashineAfterHitOrderType.Value", "NARIYUKI", ret)

                        If ret = 1 Then
                            GoTo IE_ERROR
                        End If
                    ElseIf a執行 = "Ｗ指値" Or a執行 = "Ｗ指値指値" Or a執行 = "W指値" Or a執行 = "W指値指値" Then

                        RadioClick(HTML_Doc, m_Form + "WSashine.SashineAfterHitOrderType.Value", "SASHINE", ret)

                        If ret = 1 Then
                            GoTo IE_ERROR
                        End If

                        InputData(HTML_Doc, "name", m_Form + "WSashine.Sashine.AfterHitPrice", Trim(Str(a発動後指値)), ret)

                        If ret = 1 Then
                            GoTo IE_ERROR

                        End If

                    End If

                ' Same trigger handling as above, but in the funari form with session GOBA.
                Case "Ｗ指値不成", "W指値不成"
                    DebugPrint("OrderExit R:23-2", "Log.txt")
                    RadioClick(HTML_Doc, m_Form + "WebOrderType.Value", "WSASHINE", ret)

                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If
                    RadioClick(HTML_Doc, m_Form + "WSashine.SubPriceCondition.Value", "FUNARI", ret)
                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If
                    InputData(HTML_Doc, "name", m_Form + "WSashine.Funari.BeforeTriggerHitPrice", Trim(Str(aValue)), ret)

                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If
                    RadioClick(HTML_Doc, m_Form + "WSashine.FunariTradingSession.CommonSelect.Value", "GOBA", ret)
                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If
                    If aトリガー対象 = "日経平均" Then
                        SelectItem(HTML_Doc, m_Form + "WSashine.Funari.TriggerPriceType.Value", "Nk225", ret)
                    ElseIf aトリガー対象 = "TOPIX" Then
                        SelectItem(HTML_Doc, m_Form + "WSashine.Funari.TriggerPriceType.Value", "Topix", ret)
                    Else
                        SelectItem(HTML_Doc, m_Form + "WSashine.Funari.TriggerPriceType.Value", "Stock", ret)
                    End If

                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If
                    InputData(HTML_Doc, "name", m_Form + "WSashine.Funari.TriggerPrice", Trim(Str(aトリガー)), ret)
                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If
                    If aトリガー方向 = "以上" Then
                        SelectItem(HTML_Doc, m_Form + "WSashine.Funari.UnderOrOver.Value", "Over", ret)
                    Else
                        SelectItem(HTML_Doc, m_Form + "WSashine.Funari.UnderOrOver.Value", "Under", ret)
                    End If

                    If ret = 1 Then
                        GoTo IE_ERROR

                    End If
                    ' With no after-trigger price, the trigger price itself is entered as the
                    ' after-hit price.
                    If a発動後指値 = 0 Then
                        InputData(HTML_Doc, "name", m_Form + "WSashine.Funari.AfterHitPrice", Trim(Str(aトリガー)), ret)
                        If ret = 1 Then
                            GoTo IE_ERROR
                        End If
                    Else
                        InputData(HTML_Doc, "name", m_Form + "WSashine.Funari.AfterHitPrice", Trim(Str(a発動後指値)), ret)
                        If ret = 1 Then
                            GoTo IE_ERROR
                        End If
                    End If
                ' An execution name that matches no branch ends with rc 0, a message box and a
                ' return to the top page.
                Case Else
                    DebugPrint("OrderExit R:024", "Log.txt")
                    rc = 0
                    out状態 = "失敗(不正な執行)"
                    Excelを手前に設定()
                    DebugMsgBox("不正な「執行」です。サポート窓口(http://support.example/inq/)へお問い合わせ下さい。(" + a執行 + ")", MsgBoxStyle.Exclamation Or vbOKOnly, "")
                    GoTo STRATEGY_EXIT
            End Select

            ' An empty expiry gives a same-day order. A non-empty expiry is honoured only for the
            ' execution names in this test, and every other type is forced to same-day.
            If a注文期限 = "" Then
                RadioClick(HTML_Doc, m_Form + "TimeLimitType.Value", "TOUJITU", ret)
            Else
                If a執行 <> "成行" And a執行 <> "指値" And a執行 <> "逆指" And a執行 <> "Ｗ指値" And a執行 <> "Ｗ指値指値" And a執行 <> "Ｗ指値指成行" Then
                    RadioClick(HTML_Doc, m_Form + "TimeLimitType.Value", "TOUJITU", ret)
                Else
                    RadioClick(HTML_Doc, m_Form + "TimeLimitType.Value", "SHITEI", ret)

                    Dim p As MSHTML.HTMLSelectElement
                    p = HTML_Doc.getElementsByName(m_Form + "ExpireDate.Value").item(0, System.Reflection.Missing.Value)

                    cnt = 0
                    ' An option matches when its value, with slashes removed, contains a注文期限, so
                    ' the expiry is given without separators. If no option matches, the call ends
                    ' with rc 0 and an expiry error.
                    For Each option1 As MSHTML.HTMLOptionElement In p.getElementsByTagName("option")
                        If InStr(Replace(option1.value, "/", ""), a注文期限, CompareMethod.Text) > 0 Then
                            option1.selected = True
                            cnt = 1
                            Exit For
                        End If
                    Next
                    If cnt = 0 Then
                        DebugPrint("OrderEntry R:0331", "Log.txt")
                        rc = 0
                        out状態 = "失敗(期間指定エラー)"
                        GoTo STRATEGY_EXIT
                    End If
                End If

            End If

            DebugPrint("OrderExit R:025", "Log.txt")

            ' The element b3 submits the form to the confirmation page. If it is missing, the
            ' click throws and the call ends at SP_CATCH.
            HTMLInputElement = HTML_Doc.all.item("b3", System.Reflection.Missing.Value)
            HTMLInputElement.click()

            If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
                DebugPrint("OrderExit R:026", "Log.txt")
                rc = -2
                out状態 = "失敗(IE TimeOut)"
                OrderExitSP = rc
                Exit Function
            End If

            Thread.Sleep(m_option_sleep)

            ' A missing document after the load means the session was lost. This is reported as a
            ' connection error with rc -2.
            If IsNothing(ObjIE_auKabucom.Document) Then

                out状態 = "失敗(接続エラー)"
                rc = -2
                Excelを手前に設定()
                DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                GoTo STRATEGY_EXIT
            End If

            ' The heading expected on the confirmation page differs between cash sales and margin
            ' repayments.
            Dim str_TaiGaku As String

            If a取引区分 = "現物" Then
                DebugPrint("OrderExit R:027", "Log.txt")
                str_TaiGaku = "<b>売却確認画面</b>"
            Else
                str_TaiGaku = "<b>返済確認画面</b>"
            End If

            IsExist1 = InStr(HTML_Doc.body.innerHTML, str_TaiGaku, CompareMethod.Text)
            ' Reaching the confirmation page sets rc 1 and is the only way on to the final submit.
            ' Every other outcome goes to STRATEGY_EXIT. The price-band, tick and price-below
            ' branches leave rc at its earlier value of 0.
            If IsExist1 <> 0 Then
                DebugPrint("OrderExit R:028", "Log.txt")
                rc = 1
                out状態 = "成功"
            ElseIf InStr(HTML_Doc.body.innerHTML, "即座に市場に発注されてしまいますので", CompareMethod.Text) Then
                DebugPrint("OrderEntry R:028-0", "Log.txt")
                rc = -1
                out状態 = "失敗(即ビンゴエラー)"
                GoTo STRATEGY_EXIT
            ElseIf InStr(HTML_Doc.body.innerHTML, "入力内容が正しくありません。", CompareMethod.Text) Then
                DebugPrint("OrderExit R:028-1", "Log.txt")
                rc = -1
                ' Copies the site's validation message into the status. The text runs from just
                ' after the div's opening tag up to the next "<". Example: '<div
                ' Class="validation-summary-errors">X<br>' gives "失敗(X)". Case is ignored because
                ' of CompareMethod.Text.
                start_text = InStr(HTML_Doc.body.innerHTML, "<div Class=""validation-summary-errors"">", CompareMethod.Text)
                '   <div Class="validation-summary-errors">入力内容が正しくありません。

                If start_text Then
                    start_text = start_text + Len("<div Class=""validation-summary-errors"">")
                    cancelFlg = InStr(start_text, HTML_Doc.body.innerHTML, "<", CompareMethod.Text)
                    If cancelFlg Then
                        out状態 = "失敗(" & Mid(HTML_Doc.body.innerHTML, start_text, cancelFlg - start_text) & ")"
                    Else
                        out状態 = "失敗(入力データエラー3)"
                    End If
                Else
                    out状態 = "失敗(入力データエラー4)"
                End If
                rc = -1
                GoTo STRATEGY_EXIT

            ElseIf InStr(HTML_Doc.body.innerHTML, "指定株価が時価または、", CompareMethod.Text) Then
                DebugPrint("OrderExit R:029", "Log.txt")
                rc = -1
                out状態 = "失敗(即時約定逆指値)"
                GoTo STRATEGY_EXIT

            ElseIf InStr(HTML_Doc.body.innerHTML, "数量は単位株の倍数で入力して下さい。", CompareMethod.Text) Then
                DebugPrint("OrderExit R:029", "Log.txt")
                rc = -1
                out状態 = "失敗(売買単位不正)"
                GoTo STRATEGY_EXIT

            ElseIf InStr(HTML_Doc.body.innerHTML, "数量は単位株の倍数で入力して下さい。", CompareMethod.Text) Then
                DebugPrint("OrderExit R:030", "Log.txt")
                rc = -1
                out状態 = "失敗(売買単位不正)"
                GoTo STRATEGY_EXIT

            ElseIf InStr(HTML_Doc.body.innerHTML, "値幅制限エラー", CompareMethod.Text) Then
                DebugPrint("OrderExit R:031", "Log.txt")

                out状態 = "失敗(値幅制限エラー)"
                GoTo STRATEGY_EXIT

            ElseIf InStr(HTML_Doc.body.innerHTML, "呼値エラー", CompareMethod.Text) Then
                DebugPrint("OrderExit R:032", "Log.txt")

                out状態 = "失敗(呼値エラー)"
                GoTo STRATEGY_EXIT

            ElseIf InStr(HTML_Doc.body.innerHTML, "指定株価が時価or基準値以下", CompareMethod.Text) Then
                DebugPrint("OrderExit R:033", "Log.txt")

                out状態 = "失敗(指定株価が時価or基準値以下)"
                GoTo STRATEGY_EXIT

            Else
                DebugPrint("OrderExit R:034", "Log.txt")

                out状態 = "失敗(発注条件指定エラー)"
                GoTo STRATEGY_EXIT
            End If

            ' In test mode the order stops at the confirmation page, and it is still reported with
            ' rc 1 as "テスト成功".
            If m_option_Testmode = False Then

                DebugPrint("OrderExit R:035", "Log.txt")
                Dim m_PasswordComponent As String

                ' The password field has a different name on the cash-sale and margin-repayment
                ' confirmation pages.
                If a取引区分 = "現物" Then
                    m_PasswordComponent = "InputSellModel.PasswordForm.Password"
                Else
                    m_PasswordComponent = "InputModel.PasswordForm.Password"
                End If


                ' The password is typed only when the page does not show that password entry is
                ' being omitted.
                If InStr(HTML_Doc.body.innerHTML, "【パスワード省略中】", CompareMethod.Text) = 0 Then
                    InputData(HTML_Doc, "name", m_PasswordComponent, g_kabucom_password, ret)
                    If ret = 1 Then
                        GoTo IE_ERROR
                    End If
                End If
                ' The button named update performs the final submit.
                InputButtonClick(HTML_Doc, "name", "update", ret)
                If ret = 1 Then
                    GoTo IE_ERROR
                End If

                If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
                    DebugPrint("OrderExit R:036", "Log.txt")
                    rc = -2
                    out状態 = "失敗(IE TimeOut)"
                    OrderExitSP = rc
                    Exit Function
                End If

                Thread.Sleep(m_option_sleep)

                DebugPrint("OrderExit R:037", "Log.txt")

                ' The thank-you text means the order was accepted. A wrong-password page gives rc
                ' -2 and a message box, and any other page gives rc 0 with status "失敗(0005)".
                IsExist1 = InStr(HTML_Doc.body.innerHTML, "ご注文ありがとうございました", CompareMethod.Text)
                If IsExist1 <> 0 And Not (IsDBNull(IsExist1)) Then
                    DebugPrint("OrderExit R:039", "Log.txt")
                    rc = 1
                    out状態 = "成功"
                Else
                    IsExist1 = InStr(HTML_Doc.body.innerHTML, "パスワードが間違っています", CompareMethod.Text)
                    If IsExist1 <> 0 Then
                        DebugPrint("OrderExit R:040", "Log.txt")
                        out状態 = "失敗(取引暗証番号不正)"

                        rc = -2
                        Excelを手前に設定()

                        DebugMsgBox("取引暗証番号が間違っています", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    Else
                        DebugPrint("OrderExit R:041", "Log.txt")
                        rc = 0
                        out状態 = "失敗(0005)"
                    End If

                End If
            Else
                DebugPrint("OrderExit R:042", "Log.txt")
                rc = 1
                out状態 = "テスト成功"
                Thread.Sleep(m_option_sleep)
            End If
        End If


' Every path that reaches this label returns the browser to the top page. A timeout here overrides
' rc with -2 and skips order_confirm.
STRATEGY_EXIT:
        ObjIE_auKabucom.Navigate(kurlpass & "kabu.co.jp/Light/Default.asp", 4)

        If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
            DebugPrint("OrderExit R:043", "Log.txt")
            rc = -2
            out状態 = "失敗(IE TimeOut)"
            OrderExitSP = rc
            Exit Function
        End If
        Thread.Sleep(m_option_sleep)
        OrderExitSP = rc

        ' order_confirm runs only when rc is 1, and that includes test-mode success.
        If rc = 1 Then
            order_confirm()
        End If

        On Error GoTo 0
        Exit Function
' IE_ERROR and SP_CATCH share this handler. It returns -2 and passes the class and method names,
' last_message, Err.Description and out状態 to PutErrorMessage. It does not return the browser to
' the top page.
IE_ERROR:
SP_CATCH:
        rc = -2
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, last_message, Err.Description, out状態)
        On Error GoTo 0
        OrderExitSP = rc

    End Function


End Class
