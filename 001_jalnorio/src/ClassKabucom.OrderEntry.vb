' Places one stock order by driving the shared Internet Explorer object ObjIE_auKabucom through
' the broker's web pages: top menu, symbol search, order entry form, confirmation page, then
' submit. Inputs are first normalised by ConvMarketCode, Conv取引区分 and Conv執行条件. Limit prices may
' be clamped into a price band scraped from the page. Form fields are then set with RadioClick,
' SelectItem, InputData and InputButtonClick, and the code treats an l_timeout_flag of 1 after any
' of these calls as failure. When a U-turn condition is given, a follow-up order form shown after
' the first submit is filled and submitted the same way. The result is 1 on success, 0 or -1 for
' failures explained by the page or the inputs, and -2 for connection problems, timeouts and
' trapped runtime errors; Option Compare Text makes string = comparisons here case-insensitive.
Option Compare Text

Partial Public Class ClassKabucom
    Inherits ClassBase


    ''' <summary>
    ''' aNum's sign chooses the side and its absolute value is the quantity: positive buys, negative
    ''' sells, and only margin orders may sell. aValue is the main limit or stop price, and the
    ''' aトリガー parameters describe the trigger. a時間指定 is read as two hour characters followed by two
    ''' minute characters, and a取消時間 must match a minute option on the page. The aUターン parameters
    ''' fill the follow-up order. OUT状態 receives the status text.
    ''' </summary>
    Function OrderEntrySP(
                        aCode As String _
                         , aMarket As String _
                         , aNum As Integer _
                         , a執行 As String _
                         , aValue As Double _
                         , a取引区分 As String _
                         , a発動後指値 As Double _
                         , aトリガー対象 As String _
                         , aトリガー As Double _
                         , aトリガー方向 As String _
                         , a追跡指値基準 As String _
                         , a時間指定 As String _
                         , a時間指定執行 As String _
                         , a時間指定指値 As Double _
                         , a取消時間 As Integer _
                         , aUターン執行 As String _
                         , aUターン指値 As Double _
                         , aUターントリガー As Double _
                         , aUターン発動後執行 As String _
                         , aUターン発動後指値 As Double _
                         , aUターン指値基準 As String _
                         , aUターン追跡指値基準 As String _
                         , aUターン追跡指値方向 As String _
                         , aUターン追跡指値補正値 As Double _
                         , a注文期限 As String _
                         , a口座 As String _
                         , ByRef OUT状態 As String) As Integer
        ' Any runtime error that is not handled explicitly, including a Double.Parse failure on
        ' scraped price text, goes to catch_jump. That path logs the error and returns -2 without
        ' navigating back to the top page.
        On Error GoTo catch_jump

        DebugPrint(Me.GetType.FullName, "Log.txt")
        ' timeout_flag is class-level state, cleared here so that the check after Login below only
        ' sees a value set during this call.
        timeout_flag = 0

        Dim l_marketcode As String
        Dim l_return As Integer
        Dim l_val_myfirm As Integer
        Dim l_title_name As String
        ' l_timeout_flag is passed as the last argument of every form helper call, and a value of
        ' 1 after a call is treated as failure. It starts at 0 for each call of this function.
        Dim l_timeout_flag As Integer = 0

        ' kane_min and kane_max are the lower and upper bounds of the price band scraped from the
        ' entry page. Each stays 0 when its pattern is not found in the page, and the clamping
        ' below then compares against 0.
        Dim kane_max As Double
        Dim kane_min As Double

        l_return = 0

        If Not IsNumeric(a発動後指値) Then a発動後指値 = 0

        ' The "OrderEntry R:nnn" markers written to Log.txt throughout trace how far a call got
        ' before it returned.
        DebugPrint("OrderEntry R:000", "Log.txt")
        ' Test mode stops at the confirmation page, before the first order is submitted. The
        ' U-turn form only appears after that submit, so a U-turn request could never be filled in
        ' test mode and is rejected up front with -1.
        If m_option_Testmode = True And aUターン執行 <> "" Then
            OUT状態 = "エラー(Ｕターン執行はテストモードでは行えません)"
            l_return = -1
            GoTo exit_jump
        End If

        ' Cash orders always go through the buy link and buy form, so a negative quantity (a sell)
        ' with 現物 is refused with -1 before any page is opened.
        If a取引区分 = "現物" And aNum < 0 Then
            l_return = -1
            OUT状態 = "失敗 (現物で売り建て指示)"
            GoTo exit_jump
        End If

        ' Resume Next makes the session check tolerant of errors. If ObjIE_auKabucom is Nothing or
        ' has no document, the statements that touch l_hDoc fail silently and the IsNothing test
        ' below forces a Logout and Login. Error trapping to catch_jump is restored after this
        ' block.
        On Error Resume Next
        Dim l_hDoc As MSHTML.HTMLDocument
        l_hDoc = ObjIE_auKabucom.Document
        ' A browser whose current URL does not contain "kabu" is treated as lost. Dropping the
        ' reference makes the next test log in again.
        If InStr(l_hDoc.url, "kabu", CompareMethod.Text) = 0 Then ObjIE_auKabucom = Nothing
        If IsNothing(ObjIE_auKabucom) Then
            Logout()
            ' A failed Login returns -2 either way. With timeout_flag still 0, the user sees a
            ' reset hint and gets status ログインエラー through exit_jump. A nonzero timeout_flag goes to
            ' catch_jump so the error is logged instead.
            If Login() = False Then
                l_return = -2
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    OUT状態 = "ログインエラー"
                    GoTo exit_jump
                Else
                    GoTo catch_jump
                End If
            End If
        End If
        ' On Error GoTo 0 clears the Resume Next mode first, so the following statement reinstates
        ' catch_jump trapping for the rest of the function.
        On Error GoTo 0
        On Error GoTo catch_jump

        DebugPrint("OrderEntry R:001", "Log.txt")
        ' ConvMarketCode reduces the market to a one-letter code. t and q both map to TSE, while
        ' n, f and s map to the other exchange codes. An empty market skips market selection
        ' later, and any other value fails with -1 through exit_jump.
        aMarket = ConvMarketCode(aMarket)
        If aMarket = "t" Or aMarket = "q" Then '（品受）
            l_marketcode = "TSE"
        ElseIf aMarket = "n" Then
            l_marketcode = "NSE"
        ElseIf aMarket = "f" Then
            l_marketcode = "FSE"
        ElseIf aMarket = "s" Then
            l_marketcode = "SSE"
        ElseIf aMarket = "" Then
            l_marketcode = ""
        Else
            l_return = -1
            Excelを手前に設定()
            OUT状態 = "失敗(取引市場が不正です)"
            GoTo exit_jump
        End If

        ' Conv取引区分 normalises the trade category. The day-trade category 1日 cannot be ordered
        ' through these pages and is rejected with -1.
        a取引区分 = Conv取引区分(a取引区分)
        If a取引区分 = "1日" Then
            OUT状態 = "エラー(ブラウザ版では日計り非対応)"
            l_return = -1
            GoTo exit_jump
        End If

        ' Every execution-condition string is normalised by Conv執行条件 before the comparisons below.
        ' The U-turn ones are converted only when given, so an empty U-turn condition stays empty
        ' and keeps the U-turn path off.
        a執行 = Conv執行条件(a執行, True)
        a時間指定執行 = Conv執行条件(a時間指定執行, True)
        If aUターン執行 <> "" Then aUターン執行 = Conv執行条件(aUターン執行, True)
        If aUターン発動後執行 <> "" Then aUターン発動後執行 = Conv執行条件(aUターン発動後執行, True)

        If IsNothing(aValue) Or IsDBNull(aValue) Then aValue = 0

        DebugPrint("OrderEntry R:002", "Log.txt")
        ' Every order starts from the top menu page. Flag 4 is the navNoReadFromCache navigation
        ' flag, so the page is fetched fresh. An IE_CompleteM result of 1 is treated as a load
        ' timeout, and this exit returns -2 directly, skipping exit_jump.
        ObjIE_auKabucom.Navigate(kurlpass & "kabu.co.jp/Light/Default.asp", 4)
        If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
            DebugPrint("OrderEntry R:003", "Log.txt")
            l_return = -2
            OUT状態 = "失敗(IE TimeOut)"
            OrderEntrySP = l_return
            Exit Function
        End If
        ' m_option_sleep adds a fixed pause after each page load, before the document is read.
        System.Threading.Thread.Sleep(m_option_sleep)

        ' l_hDoc is re-read here because the browser loaded a new page; later steps keep using
        ' this reference after each click.
        l_hDoc = ObjIE_auKabucom.Document

        DebugPrint("OrderEntry R:004", "Log.txt")
        Dim ohit As Boolean = False
        Dim ahref As MSHTML.HTMLAnchorElement
        ' The menu link is picked by its visible text. Cash orders follow 買注文 and every other
        ' category follows 信用新規. The first matching link is clicked and the loop stops.
        For Each ahref In l_hDoc.getElementsByTagName("a")
            If a取引区分 = "現物" And ahref.innerText = "買注文" Then
                ahref.click()
                ohit = True
                Exit For
            End If
            If a取引区分 <> "現物" And ahref.innerText = "信用新規" Then
                ahref.click()
                ohit = True
                Exit For
            End If
        Next
        ' If no matching link was found, the margin menu is most likely unavailable, so the user
        ' is told to retry as a cash order. The function returns -2 at once.
        If ohit = False Then
            DebugPrint("OrderEntry R:004-1", "Log.txt")
            Excelを手前に設定()
            DebugMsgBox("注文画面へ移動できませんでした。信用口座未開設の状態で信用取引を行った可能性があります。その場合は「取引区分を指定して仕掛け」で現物での発注を行って下さい。" & vbCrLf & "(詳細：http://support.example/explain/#a_04_05)", MsgBoxStyle.Information, "")
            l_return = -2
            OUT状態 = "失敗(信用口座未開設の可能性あり)"
            OrderEntrySP = l_return
            Exit Function
        End If

        If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
            DebugPrint("OrderEntry R:005", "Log.txt")
            l_return = -2
            OUT状態 = "失敗(IE TimeOut)"
            OrderEntrySP = l_return
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        DebugPrint("OrderEntry R:006", "Log.txt")
        Dim l_inp_Keyword As MSHTML.HTMLInputElement
        ' The stock code is typed into the Keyword field. The search button is then found by its
        ' caption, which differs for cash and margin. If no caption matches, nothing is clicked,
        ' and the page checks after the wait decide the outcome.
        l_inp_Keyword = l_hDoc.all.item("Keyword")

        DebugPrint("OrderEntry R:006-1", "Log.txt")
        l_inp_Keyword.value = aCode

        DebugPrint("OrderEntry R:006-2", "Log.txt")
        Dim l_inp_submit As MSHTML.HTMLInputElement
        For Each l_inp_submit In l_hDoc.getElementsByTagName("input")
            If a取引区分 = "現物" And l_inp_submit.value = "[ 検索 ] 買付画面へ" Then
                DebugPrint("OrderEntry R:006-3", "Log.txt")
                l_inp_submit.click()
                Exit For
            End If
            If a取引区分 <> "現物" And l_inp_submit.value = "[ 検索 ] 新規建玉画面へ" Then
                DebugPrint("OrderEntry R:006-4", "Log.txt")
                l_inp_submit.click()
                Exit For
            End If
        Next

        DebugPrint("OrderEntry R:006-5", "Log.txt")
        If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
            DebugPrint("OrderEntry R:007", "Log.txt")
            l_return = -2
            OUT状態 = "失敗(IE TimeOut)"
            OrderEntrySP = l_return
            Exit Function
        End If

        System.Threading.Thread.Sleep(m_option_sleep)

        DebugPrint("OrderEntry R:008", "Log.txt")
        ' If the search found no matching symbol, the order is skipped with -1 and a hint that the
        ' stock may be delisted.
        If InStr(l_hDoc.body.innerHTML, "選択された条件に該当するデータはありません", CompareMethod.Text) <> 0 Then
            OUT状態 = "スキップ(該当銘柄無し：上場廃止の可能性有)"
            l_return = -1
            GoTo exit_jump
        End If

        ' A trading-regulation notice ends the call with 0 and status 失敗(規制中), not -1.
        If InStr(l_hDoc.body.innerHTML, "現在規制中のためお取扱いございません", CompareMethod.Text) <> 0 Then
            OUT状態 = "失敗(規制中)"
            l_return = 0
            GoTo exit_jump
        End If

        ' A delisting notice does not stop the order by itself. The user is asked Yes/No, and No
        ' returns -1 as スキップ(上場廃止).
        If InStr(l_hDoc.body.innerHTML, "上場廃止銘柄", CompareMethod.Text) <> 0 Then
            Excelを手前に設定()
            If DebugMsgBox(aCode & aMarket & ":上場廃止情報がありますが発注しますか？(" & a取引区分 & ")", MsgBoxStyle.YesNo + MsgBoxStyle.MsgBoxSetForeground, "注意！上場廃止") = MsgBoxResult.No Then
                OUT状態 = "スキップ(上場廃止)"
                l_return = -1
                GoTo exit_jump
            End If
        End If

        ' l_hDoc is Nothing only when the browser lost its document. This is reported as a
        ' connection error with -2.
        If IsNothing(l_hDoc) Then
            OUT状態 = "失敗(接続エラー)"
            l_return = -2
            Excelを手前に設定()
            DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
            GoTo exit_jump
        End If

        ' Price clamping runs only when the auto-adjust option is on and at least one of aValue or
        ' a発動後指値 is nonzero. Both bounds come from the first match of each pattern in the page
        ' HTML.
        If m_option_指値自動調整 = True And
          ((Not IsDBNull(aValue) And aValue <> 0) Or
          (Not IsDBNull(a発動後指値) And a発動後指値 <> 0)) Then
            Dim wk_str As String
            ' " .*～" matches from a space to the last ～ on the same line. Mid drops the leading
            ' space and the trailing ～, then spaces, commas and 円 are removed. For " 1,234円～" this
            ' leaves "1234", so kane_min becomes 1234. A non-numeric leftover makes Double.Parse
            ' throw into catch_jump.
            Dim l_reg As New Text.RegularExpressions.Regex(" .*～")
            Dim l_mc As Text.RegularExpressions.MatchCollection = l_reg.Matches(l_hDoc.body.innerHTML)
            Dim l_mt As Text.RegularExpressions.Match

            If 0 < l_mc.Count Then
                l_mt = l_mc(0)
                wk_str = Mid(l_mt.Value, 2, Len(l_mt.Value) - 1 - 1)
                wk_str = Trim(wk_str)
                wk_str = Replace(wk_str, ",", "")
                wk_str = Replace(wk_str, "円", "")
                kane_min = Double.Parse(wk_str)
            End If

            ' "～.*円" matches from ～ to the last 円 on the same line. Mid strips one ～ and one 円,
            ' then commas and any remaining 円 are removed. For "～1,534円", kane_max becomes 1534.
            l_reg = New Text.RegularExpressions.Regex("～.*円")
            l_mc = l_reg.Matches(l_hDoc.body.innerHTML)

            If 0 < l_mc.Count Then
                l_mt = l_mc(0)
                wk_str = Mid(l_mt.Value, 1 + Len("～"), Len(l_mt.Value) - Len("～") - Len("円"))
                wk_str = Trim(wk_str)
                wk_str = Replace(wk_str, ",", "")
                wk_str = Replace(wk_str, "円", "")
                kane_max = Double.Parse(wk_str)
            End If

            ' Buys (aNum >= 0), traced with a band of 1234 to 1534: a stop (逆指) at 1600 is lowered
            ' to 1534, and a stop at 1000 becomes 成行 with price 0. A limit at 1600 becomes its
            ' market variant with price 0 (引指 to 引成, 寄指 to 寄成, others to 成行), except W指値 types,
            ' which are capped at 1534. A limit at 1000 is raised to 1234.
            If Not IsDBNull(aValue) And aValue <> 0 Then
                If 0 <= aNum Then
                    If a執行 = "逆指" Then
                        If kane_max < aValue Then
                            aValue = kane_max
                        ElseIf aValue < kane_min Then
                            aValue = 0
                            a執行 = "成行"
                        End If
                    Else
                        If kane_max < aValue Then
                            If InStr(a執行, "W指値", CompareMethod.Text) <> 0 Then
                                aValue = kane_max
                            Else
                                aValue = 0
                                If a執行 = "引指" Then
                                    a執行 = "引成"
                                ElseIf a執行 = "寄指" Then
                                    a執行 = "寄成"
                                Else
                                    a執行 = "成行"
                                End If
                            End If
                        ElseIf aValue < kane_min Then
                            aValue = kane_min
                        End If
                    End If
                End If

                ' Sells mirror the buy rules. A stop above kane_max becomes 成行 with price 0, and
                ' one below kane_min is raised to it. A limit above kane_max is lowered to it. A
                ' limit below kane_min becomes 成行 with price 0, unless it is a W指値 type, which is
                ' raised to kane_min. Only one of the two blocks runs, because aNum does not
                ' change in between.
                If aNum < 0 Then
                    If a執行 = "逆指" Then
                        If kane_max < aValue Then
                            aValue = 0
                            a執行 = "成行"
                        ElseIf aValue < kane_min Then
                            aValue = kane_min
                        End If
                    Else
                        If kane_max < aValue Then
                            aValue = kane_max
                        ElseIf aValue < kane_min Then
                            If InStr(a執行, "W指値", CompareMethod.Text) <> 0 Then
                                aValue = kane_min
                            Else
                                aValue = 0
                                a執行 = "成行"
                            End If
                        End If
                    End If
                End If
            End If

            ' The after-trigger limit is clamped in the same way. For buys, a value above kane_max
            ' is cleared to 0 and one below kane_min is raised to it. For sells, a value above
            ' kane_max is lowered to it and one below kane_min is cleared. A cleared value later
            ' selects a market after-trigger order in the 逆指 and W指値 branches.
            If Not IsDBNull(a発動後指値) And a発動後指値 <> 0 Then
                If 0 <= aNum Then
                    If kane_max < a発動後指値 Then
                        a発動後指値 = 0
                    ElseIf a発動後指値 < kane_min Then
                        a発動後指値 = kane_min
                    End If
                End If

                If aNum < 0 Then
                    If kane_max < a発動後指値 Then
                        a発動後指値 = kane_max
                    ElseIf a発動後指値 < kane_min Then
                        a発動後指値 = 0
                    End If
                End If
            End If
        End If

        DebugPrint("OrderEntry R:009", "Log.txt")
        ' The entry form is recognised by its heading text: 買付方法設定 for cash, 建玉方法設定 for margin.
        ' Without that heading the search did not reach an order form. The status then separates
        ' the no-matching-data case from a generic symbol error, and both return -1.
        If a取引区分 = "現物" Then
            l_title_name = "買付方法設定"
        Else
            l_title_name = "建玉方法設定"
        End If
        If InStr(l_hDoc.body.innerHTML, l_title_name, CompareMethod.Text) <> 0 Then
        Else
            DebugPrint("OrderEntry R:010", "Log.txt")
            Dim l_err_message As String
            If InStr(l_hDoc.body.innerHTML, "選択された条件に該当するデータはありません", CompareMethod.Text) <> 0 Then
                l_err_message = "選択された条件に該当するデータはありません"
            Else
                l_err_message = "銘柄指定エラー"
            End If
            OUT状態 = l_err_message
            l_return = -1
            GoTo exit_jump
        End If

        DebugPrint("OrderEntry R:011", "Log.txt")
        Dim wk_ID As String
        ' wk_ID is the prefix of every entry-form field name, so the same field paths below
        ' address either the cash buy form or the margin open form.
        If a取引区分 = "現物" Then
            wk_ID = "InputBuyModel."
        Else
            wk_ID = "InputOpenModel."
        End If

        l_val_myfirm = 0
        ' Market handling has three cases. If no market was requested, the form is left as is. If
        ' the page has no MarketRefresh button, its market is fixed and must equal l_marketcode.
        ' Otherwise the market list is set and MarketRefresh reloads the form for that market.
        If l_marketcode = "" Then '（品受）
            DebugPrint("OrderEntry R:012", "Log.txt")
            '何もしない
        ElseIf InStr(l_hDoc.body.innerHTML, "MarketRefresh", CompareMethod.Text) = 0 Then
            ' On a page with a fixed market, the market field's value is compared with the
            ' requested code, and any difference sets l_val_myfirm to 1.
            l_inp_submit = l_hDoc.all.item(wk_ID & "Market.Value")
            If l_marketcode <> l_inp_submit.value Then
                l_val_myfirm = 1
            End If
        Else
            DebugPrint("OrderEntry R:013", "Log.txt")
            ' This list is addressed as InputModel.Market.Value, not through wk_ID. l_val_myfirm
            ' is passed in the flag position, and the page is refreshed only while it is still 0.
            SelectItem(l_hDoc, "InputModel.Market.Value", l_marketcode, l_val_myfirm)
            If l_val_myfirm = 0 Then
                Call InputButtonClick(l_hDoc, "name", "MarketRefresh", l_timeout_flag)
                If l_timeout_flag = 1 Then
                    GoTo catch_jump
                End If
                If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
                    DebugPrint("OrderEntry R:014", "Log.txt")
                    l_return = -2
                    OUT状態 = "失敗(IE TimeOut)"
                    OrderEntrySP = l_return
                    Exit Function
                End If
                System.Threading.Thread.Sleep(m_option_sleep)
            End If
            If IsNothing(l_hDoc) Then
                OUT状態 = "市場指定エラー"
                l_return = -1
                GoTo exit_jump
            End If
        End If

        ' A value of 1 in l_val_myfirm, from either market case, returns -1 with 市場指定エラー.
        If l_val_myfirm = 1 Then
            DebugPrint("OrderEntry R:015", "Log.txt")
            OUT状態 = "市場指定エラー"
            l_return = -1
            GoTo exit_jump
        End If

        ' For margin, the side is chosen first. A positive quantity clicks BUY and jumps straight
        ' to the margin-type choice. If BUY cannot be selected, the function returns 0 at once and
        ' skips the top-page navigation.
        If a取引区分 <> "現物" Then
            If aNum > 0 Then
                RadioClick(l_hDoc, "InputOpenModel.Side.Value", "BUY", l_timeout_flag)
                If l_timeout_flag = 1 Then
                    DebugPrint("OrderEntry R:015-1", "Log.txt")
                    OUT状態 = "失敗(信用買い新規選択不可)"
                    l_return = 0
                    OrderEntrySP = l_return
                    Exit Function
                End If
                GoTo form000A
            End If

            ' Zero and negative quantities take the sell path. A buy-only notice on the page
            ' returns -1 as 売り禁, before the SELL radio is clicked.
            Dim l_uridame As Integer
            l_uridame = InStr(l_hDoc.body.innerHTML, "買建のみのお取扱となります", CompareMethod.Text)
            If l_uridame <> 0 Then
                l_return = -1
                OUT状態 = "失敗(売り禁)"
                GoTo exit_jump
            End If

            RadioClick(l_hDoc, "InputOpenModel.Side.Value", "SELL", l_timeout_flag)
            If l_timeout_flag = 1 Then
                GoTo catch_jump
            End If

form000A:
            ' The margin type is chosen only if its element ID appears in the page, as reported by
            ' FindKaisu. 制度 uses ID_MarginTradeType_1. 無期限 uses ID_MarginTradeType_2, or
            ' ID_MarginTradeType_3 for non-negative quantities when type 2 is absent. If none
            ' applies, the page default stays.
            If a取引区分 = "制度" And FindKaisu(l_hDoc.body.innerHTML, "ID_MarginTradeType_1") > 0 Then
                InputButtonClick(l_hDoc, "ID", "ID_MarginTradeType_1", l_timeout_flag)
                If l_timeout_flag = 1 Then
                    GoTo catch_jump
                End If
            ElseIf a取引区分 = "無期限" And FindKaisu(l_hDoc.body.innerHTML, "ID_MarginTradeType_2") > 0 Then
                InputButtonClick(l_hDoc, "ID", "ID_MarginTradeType_2", l_timeout_flag)
                If l_timeout_flag = 1 Then
                    GoTo catch_jump
                End If
            ElseIf a取引区分 = "無期限" And aNum >= 0 And FindKaisu(l_hDoc.body.innerHTML, "ID_MarginTradeType_3") > 0 Then
                InputButtonClick(l_hDoc, "ID", "ID_MarginTradeType_3", l_timeout_flag)
                If l_timeout_flag = 1 Then
                    GoTo catch_jump
                End If
            End If
        End If

        ' The quantity field gets the absolute value of aNum. Str puts a leading space before
        ' non-negative numbers and Trim removes it, so -300 is entered as "300". The same
        ' Trim(Str(...)) pattern formats every price on the first order form, and Str always uses
        ' "." as the decimal separator.
        InputData(l_hDoc, "name", wk_ID & "Quantity.Value", Trim(Str(Math.Abs(aNum))), l_timeout_flag)
        If l_timeout_flag = 1 Then
            GoTo catch_jump
        End If

        ' Without a time condition (a時間指定 empty and a取消時間 0), the order type comes from a執行
        ' through the Select Case. Otherwise the time-specified order types in the Else part are
        ' used.
        If a時間指定 = "" And a取消時間 = 0 Then
            ' Each Case first clicks the WebOrderType radio for its order type, then fills that
            ' type's sub-fields and, for the OTHERORDER types, the session: ZENBA or GOBA.
            Select Case a執行
                Case "成行"
                    DebugPrint("OrderEntry R:016", "Log.txt")
                    RadioClick(l_hDoc, wk_ID & "WebOrderType.Value", "NARIYUKI", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                ' 寄成 and 前場寄成 both place an opening market order (NariyukiYori) in the ZENBA
                ' session. 後場寄成 below differs only by using GOBA.
                Case "寄成", "前場寄成"
                    DebugPrint("OrderEntry R:017", "Log.txt")
                    RadioClick(l_hDoc, wk_ID & "WebOrderType.Value", "OTHERORDER", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    SelectItem(l_hDoc, wk_ID & "OtherOrderType.OtherOrderType.Value", "NariyukiYori", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    RadioClick(l_hDoc, wk_ID & "OtherOrderType.TradingSession.CommonSelect.Value", "ZENBA", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                Case "後場寄成"
                    DebugPrint("OrderEntry R:017-1", "Log.txt")
                    RadioClick(l_hDoc, wk_ID & "WebOrderType.Value", "OTHERORDER", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    SelectItem(l_hDoc, wk_ID & "OtherOrderType.OtherOrderType.Value", "NariyukiYori", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    RadioClick(l_hDoc, wk_ID & "OtherOrderType.TradingSession.CommonSelect.Value", "GOBA", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                ' 引成 is a NariyukiHike order in the GOBA session. 引指 and 前場引指 below are the
                ' SashineHike limit versions, in GOBA and ZENBA.
                Case "引成"
                    DebugPrint("OrderEntry R:018", "Log.txt")
                    RadioClick(l_hDoc, wk_ID & "WebOrderType.Value", "OTHERORDER", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    SelectItem(l_hDoc, wk_ID & "OtherOrderType.OtherOrderType.Value", "NariyukiHike", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    RadioClick(l_hDoc, wk_ID & "OtherOrderType.TradingSession.CommonSelect.Value", "GOBA", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                ' A plain limit puts aValue, possibly clamped above, into Sashine.OrderPrice.
                Case "指値"
                    DebugPrint("OrderEntry R:019", "Log.txt")
                    RadioClick(l_hDoc, wk_ID & "WebOrderType.Value", "SASHINE", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    InputData(l_hDoc, "name", wk_ID & "Sashine.OrderPrice", Trim(Str(aValue)), l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                ' 寄指 is the SashineYori limit with aValue as price in the ZENBA session.
                Case "寄指"
                    DebugPrint("OrderEntry R:020", "Log.txt")
                    RadioClick(l_hDoc, wk_ID & "WebOrderType.Value", "OTHERORDER", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    SelectItem(l_hDoc, wk_ID & "OtherOrderType.OtherOrderType.Value", "SashineYori", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    InputData(l_hDoc, "name", wk_ID & "OtherOrderType.OrderPrice", Trim(Str(aValue)), l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    RadioClick(l_hDoc, wk_ID & "OtherOrderType.TradingSession.CommonSelect.Value", "ZENBA", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                Case "引指"
                    DebugPrint("OrderEntry R:021", "Log.txt")
                    RadioClick(l_hDoc, wk_ID & "WebOrderType.Value", "OTHERORDER", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    SelectItem(l_hDoc, wk_ID & "OtherOrderType.OtherOrderType.Value", "SashineHike", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    InputData(l_hDoc, "name", wk_ID & "OtherOrderType.OrderPrice", Trim(Str(aValue)), l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    RadioClick(l_hDoc, wk_ID & "OtherOrderType.TradingSession.CommonSelect.Value", "GOBA", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                Case "前場引指"
                    DebugPrint("OrderEntry R:021-1", "Log.txt")
                    RadioClick(l_hDoc, wk_ID & "WebOrderType.Value", "OTHERORDER", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    SelectItem(l_hDoc, wk_ID & "OtherOrderType.OtherOrderType.Value", "SashineHike", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    InputData(l_hDoc, "name", wk_ID & "OtherOrderType.OrderPrice", Trim(Str(aValue)), l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    RadioClick(l_hDoc, wk_ID & "OtherOrderType.TradingSession.CommonSelect.Value", "ZENBA", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If

                ' 指成 and 不成 share the SashineFunari type with aValue as price, in the GOBA
                ' session. The 前場 variants below are identical apart from ZENBA.
                Case "指成", "不成"
                    DebugPrint("OrderEntry R:022", "Log.txt")
                    RadioClick(l_hDoc, wk_ID & "WebOrderType.Value", "OTHERORDER", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    SelectItem(l_hDoc, wk_ID & "OtherOrderType.OtherOrderType.Value", "SashineFunari", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    InputData(l_hDoc, "name", wk_ID & "OtherOrderType.OrderPrice", Trim(Str(aValue)), l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    RadioClick(l_hDoc, wk_ID & "OtherOrderType.TradingSession.CommonSelect.Value", "GOBA", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If

                Case "前場指成", "前場不成"
                    DebugPrint("OrderEntry R:022", "Log.txt")
                    RadioClick(l_hDoc, wk_ID & "WebOrderType.Value", "OTHERORDER", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    SelectItem(l_hDoc, wk_ID & "OtherOrderType.OtherOrderType.Value", "SashineFunari", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    InputData(l_hDoc, "name", wk_ID & "OtherOrderType.OrderPrice", Trim(Str(aValue)), l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    RadioClick(l_hDoc, wk_ID & "OtherOrderType.TradingSession.CommonSelect.Value", "ZENBA", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If

                ' For a stop order, the trigger source decides what is entered. For 日経平均 or TOPIX,
                ' the index level aトリガー and the direction from aトリガー方向 are used. For the stock
                ' itself, the trigger price is aValue and the direction follows the side: Over
                ' when aNum >= 0, Under for sells.
                Case "逆指", "逆指不成"
                    DebugPrint("OrderEntry R:024", "Log.txt")
                    RadioClick(l_hDoc, wk_ID & "WebOrderType.Value", "GYAKUSASHINE", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    If aトリガー対象 = "日経平均" Then
                        SelectItem(l_hDoc, wk_ID & "GyakuSashine.TriggerPriceType.Value", "Nk225", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                        InputData(l_hDoc, "name", wk_ID & "GyakuSashine.TriggerPrice", Trim(Str(aトリガー)), l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                        ' 以上 selects Over, and any other aトリガー方向, including empty, selects Under.
                        If aトリガー方向 = "以上" Then
                            SelectItem(l_hDoc, wk_ID & "GyakuSashine.UnderOrOver.Value", "Over", l_timeout_flag)
                            If l_timeout_flag = 1 Then
                                GoTo catch_jump
                            End If
                        Else
                            SelectItem(l_hDoc, wk_ID & "GyakuSashine.UnderOrOver.Value", "Under", l_timeout_flag)
                            If l_timeout_flag = 1 Then
                                GoTo catch_jump
                            End If
                        End If
                    ElseIf aトリガー対象 = "TOPIX" Then
                        SelectItem(l_hDoc, wk_ID & "GyakuSashine.TriggerPriceType.Value", "Topix", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                        InputData(l_hDoc, "name", wk_ID & "GyakuSashine.TriggerPrice", Trim(Str(aトリガー)), l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                        If aトリガー方向 = "以上" Then
                            SelectItem(l_hDoc, wk_ID & "GyakuSashine.UnderOrOver.Value", "Over", l_timeout_flag)
                            If l_timeout_flag = 1 Then
                                GoTo catch_jump
                            End If
                        Else
                            SelectItem(l_hDoc, wk_ID & "GyakuSashine.UnderOrOver.Value", "Under", l_timeout_flag)
                            If l_timeout_flag = 1 Then
                                GoTo catch_jump
                            End If
                        End If
                    Else
                        SelectItem(l_hDoc, wk_ID & "GyakuSashine.TriggerPriceType.Value", "Stock", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                        InputData(l_hDoc, "name", wk_ID & "GyakuSashine.TriggerPrice", Trim(Str(aValue)), l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                        If 0 <= aNum Then
                            SelectItem(l_hDoc, wk_ID & "GyakuSashine.UnderOrOver.Value", "Over", l_timeout_flag)
                            If l_timeout_flag = 1 Then
                                GoTo catch_jump
                            End If
                        Else
                            SelectItem(l_hDoc, wk_ID & "GyakuSashine.UnderOrOver.Value", "Under", l_timeout_flag)
                            If l_timeout_flag = 1 Then
                                GoTo catch_jump
                            End If
                        End If
                    End If
                    ' A nonzero a発動後指値 makes the after-trigger order a limit at that price, and 0
                    ' makes it a market order. 逆指不成 also sets the FUNARI after-hit order type.
                    If a発動後指値 <> 0 Then
                        RadioClick(l_hDoc, wk_ID & "GyakuSashine.AfterHitConditions.AfterHitFrontOrderType.Value", "SASHINE", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                        InputData(l_hDoc, "name", wk_ID & "GyakuSashine.AfterHitConditions.AfterHitPrice", Trim(Str(a発動後指値)), l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    Else
                        DebugPrint("OrderEntry R:025", "Log.txt")
                        RadioClick(l_hDoc, wk_ID & "GyakuSashine.AfterHitConditions.AfterHitFrontOrderType.Value", "NARIYUKI", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    End If
                    If a執行 = "逆指不成" Then
                        SelectItem(l_hDoc, wk_ID & "GyakuSashine.AfterHitConditions.AfterHitOrderType.Value", "FUNARI", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    End If
                ' W指値 orders enter aValue as the limit before the trigger and aトリガー as the trigger
                ' price for the chosen source. The after-trigger leg is market for the 成行 variants
                ' or when a発動後指値 is 0, and otherwise a limit at a発動後指値. Full-width and half-width
                ' W spellings are both listed.
                Case "Ｗ指値成行", "Ｗ指値", "Ｗ指値指値", "W指値成行", "W指値", "W指値指値"
                    DebugPrint("OrderEntry R:025", "Log.txt")
                    RadioClick(l_hDoc, wk_ID & "WebOrderType.Value", "WSASHINE", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    RadioClick(l_hDoc, wk_ID & "WSashine.SubPriceCondition.Value", "SASHINE", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    InputData(l_hDoc, "name", wk_ID & "WSashine.Sashine.BeforeTriggerHitPrice", Trim(Str(aValue)), l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If

                    If aトリガー対象 = "日経平均" Then
                        SelectItem(l_hDoc, wk_ID & "WSashine.Sashine.TriggerPriceType.Value", "Nk225", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    ElseIf aトリガー対象 = "TOPIX" Then
                        SelectItem(l_hDoc, wk_ID & "WSashine.Sashine.TriggerPriceType.Value", "Topix", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    Else
                        SelectItem(l_hDoc, wk_ID & "WSashine.Sashine.TriggerPriceType.Value", "Stock", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    End If

                    InputData(l_hDoc, "name", wk_ID & "WSashine.Sashine.TriggerPrice", Trim(Str(aトリガー)), l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    If aトリガー方向 = "以上" Then
                        SelectItem(l_hDoc, wk_ID & "WSashine.Sashine.UnderOrOver.Value", "Over", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    Else
                        SelectItem(l_hDoc, wk_ID & "WSashine.Sashine.UnderOrOver.Value", "Under", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    End If
                    If a執行 = "Ｗ指値成行" Or a執行 = "W指値成行" Or a発動後指値 = 0 Then
                        RadioClick(l_hDoc, wk_ID & "WSashine.SashineAfterHitOrderType.Value", "NARIYUKI", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    ElseIf a執行 = "Ｗ指値" Or a執行 = "Ｗ指値指値" Or a執行 = "W指値" Or a執行 = "W指値指値" Then
                        RadioClick(l_hDoc, wk_ID & "WSashine.SashineAfterHitOrderType.Value", "SASHINE", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                        InputData(l_hDoc, "name", wk_ID & "WSashine.Sashine.AfterHitPrice", Trim(Str(a発動後指値)), l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    End If
                ' The 不成 and 指成 W指値 variants use the Funari sub-form in the GOBA session, with
                ' aValue before the trigger and aトリガー as trigger.
                Case "Ｗ指値不成", "W指値不成", "Ｗ指値指成", "W指値指成"
                    DebugPrint("OrderEntry R:026", "Log.txt")
                    RadioClick(l_hDoc, wk_ID & "WebOrderType.Value", "WSASHINE", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    RadioClick(l_hDoc, wk_ID & "WSashine.SubPriceCondition.Value", "FUNARI", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    InputData(l_hDoc, "name", wk_ID & "WSashine.Funari.BeforeTriggerHitPrice", Trim(Str(aValue)), l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    RadioClick(l_hDoc, wk_ID & "WSashine.FunariTradingSession.CommonSelect.Value", "GOBA", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If

                    If aトリガー対象 = "日経平均" Then
                        SelectItem(l_hDoc, wk_ID & "WSashine.Funari.TriggerPriceType.Value", "Nk225", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    ElseIf aトリガー対象 = "TOPIX" Then
                        SelectItem(l_hDoc, wk_ID & "WSashine.Funari.TriggerPriceType.Value", "Topix", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    Else
                        SelectItem(l_hDoc, wk_ID & "WSashine.Funari.TriggerPriceType.Value", "Stock", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    End If

                    InputData(l_hDoc, "name", wk_ID & "WSashine.Funari.TriggerPrice", Trim(Str(aトリガー)), l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    If aトリガー方向 = "以上" Then
                        SelectItem(l_hDoc, wk_ID & "WSashine.Funari.UnderOrOver.Value", "Over", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    Else
                        SelectItem(l_hDoc, wk_ID & "WSashine.Funari.UnderOrOver.Value", "Under", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    End If
                    ' If no after-trigger price was given, the Funari after-hit price is filled
                    ' with aトリガー itself; otherwise a発動後指値 is entered.
                    If a発動後指値 = 0 Then
                        InputData(l_hDoc, "name", wk_ID & "WSashine.Funari.AfterHitPrice", Trim(Str(aトリガー)), l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    Else
                        InputData(l_hDoc, "name", wk_ID & "WSashine.Funari.AfterHitPrice", Trim(Str(a発動後指値)), l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    End If

                ' ±指値 sets a trigger relative to the opening price, or to the closing price when
                ' aトリガー対象 is 終値. 以上 selects PLUS and Over, and anything else selects MINUS and
                ' Under. The offset is entered as the absolute value of aトリガー, so -20 with another
                ' direction enters 20 with MINUS and Under.
                Case "±指値"
                    DebugPrint("OrderEntry R:027", "Log.txt")
                    RadioClick(l_hDoc, wk_ID & "WebOrderType.Value", "PMSASHINE", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    If aトリガー対象 = "終値" Then
                        SelectItem(l_hDoc, wk_ID & "PlusMinusSashine.BasePriceType.Value", "ClosingPrice", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    Else
                        SelectItem(l_hDoc, wk_ID & "PlusMinusSashine.BasePriceType.Value", "OpeningPrice", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    End If
                    If aトリガー方向 = "以上" Then
                        SelectItem(l_hDoc, wk_ID & "PlusMinusSashine.TriggerPriceSign.Value", "PLUS", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                        SelectItem(l_hDoc, wk_ID & "PlusMinusSashine.UnderOrOver.Value", "Over", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    Else
                        SelectItem(l_hDoc, wk_ID & "PlusMinusSashine.TriggerPriceSign.Value", "MINUS", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                        SelectItem(l_hDoc, wk_ID & "PlusMinusSashine.UnderOrOver.Value", "Under", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    End If
                    InputData(l_hDoc, "name", wk_ID & "PlusMinusSashine.TriggerPriceRelative", Trim(Str(Math.Abs(aトリガー))), l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    ' After the trigger, the order is a limit relative to the price named by
                    ' a追跡指値基準 (始値 or 終値). It is signed PLUS when a発動後指値 is above 0 and MINUS
                    ' otherwise, with the absolute value of a発動後指値 as the offset. Any other
                    ' a追跡指値基準 gives a market after-hit order.
                    If a追跡指値基準 = "始値" Or a追跡指値基準 = "終値" Then
                        RadioClick(l_hDoc, wk_ID & "PlusMinusSashine.AfterHitFrontOrderType.Value", "SASHINE", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                        If a追跡指値基準 = "終値" Then
                            SelectItem(l_hDoc, wk_ID & "PlusMinusSashine.AfterHitBasePriceType.Value", "ClosingPrice", l_timeout_flag)
                            If l_timeout_flag = 1 Then
                                GoTo catch_jump
                            End If
                        Else
                            SelectItem(l_hDoc, wk_ID & "PlusMinusSashine.AfterHitBasePriceType.Value", "OpeningPrice", l_timeout_flag)
                            If l_timeout_flag = 1 Then
                                GoTo catch_jump
                            End If
                        End If
                        If a発動後指値 > 0 Then
                            SelectItem(l_hDoc, wk_ID & "PlusMinusSashine.AfterHitPriceSign.Value", "PLUS", l_timeout_flag)
                            If l_timeout_flag = 1 Then
                                GoTo catch_jump
                            End If
                        Else
                            SelectItem(l_hDoc, wk_ID & "PlusMinusSashine.AfterHitPriceSign.Value", "MINUS", l_timeout_flag)
                            If l_timeout_flag = 1 Then
                                GoTo catch_jump
                            End If
                        End If
                        InputData(l_hDoc, "name", wk_ID & "PlusMinusSashine.AfterHitPriceRelative", Trim(Str(Math.Abs(a発動後指値))), l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    Else
                        RadioClick(l_hDoc, wk_ID & "PlusMinusSashine.AfterHitFrontOrderType.Value", "NARIYUKI", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    End If
                ' For a trailing stop, buys (aNum > 0) enter the absolute value of aトリガー as the
                ' low-side relative trigger. Sells and zero quantities enter it as the high-side
                ' one.
                Case "トレーリングストップ"
                    DebugPrint("OrderEntry R:028", "Log.txt")
                    RadioClick(l_hDoc, wk_ID & "WebOrderType.Value", "TRAILING", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    If aNum > 0 Then
                        RadioClick(l_hDoc, wk_ID & "TrailingStop.SubPriceCondition.Value", "BUY", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                        InputData(l_hDoc, "name", wk_ID & "TrailingStop.TriggerPriceRelativeLow", Trim(Str(Math.Abs(aトリガー))), l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    Else
                        RadioClick(l_hDoc, wk_ID & "TrailingStop.SubPriceCondition.Value", "SELL", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                        InputData(l_hDoc, "name", wk_ID & "TrailingStop.TriggerPriceRelativeHigh", Trim(Str(Math.Abs(aトリガー))), l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    End If
                ' An execution condition not covered by these Cases stops with 0 and 失敗(不正な執行)
                ' after a message box showing the value.
                Case Else
                    DebugPrint("OrderEntry R:029", "Log.txt")
                    l_return = 0
                    OUT状態 = "失敗(不正な執行)"
                    Excelを手前に設定()
                    DebugMsgBox("不正な「執行」です。サポート窓口(http://support.example/inq/)へお問い合わせ下さい。(" & a執行 & ")", MsgBoxStyle.Exclamation, "")
                    GoTo exit_jump
            End Select
        Else
            ' a時間指定 is split into hour and minute by its first and last two characters, so "1430"
            ' gives "14" and "30". Each a執行 has its own time-specified form below.
            Dim wk_寄成引成_時間 As String = Left(a時間指定, 2)
            Dim wk_寄成引成_分 As String = Right(a時間指定, 2)

            ' 成行, 指値 and 不成 use the time-specified limit/market form, which is driven by the hour
            ' and minute of a時間指定.
            If a執行 = "成行" Or a執行 = "指値" Or a執行 = "不成" Then
                DebugPrint("OrderEntry R:030", "Log.txt")
                RadioClick(l_hDoc, wk_ID & "WebOrderType.Value", "JIKANNSHITEI_SASHINEMO", l_timeout_flag)
                If l_timeout_flag = 1 Then
                    GoTo catch_jump
                End If
                Dim l_select As MSHTML.HTMLSelectElement
                ' A requested hour or minute is accepted only if ">value<" occurs in the select
                ' element's HTML, meaning it is one of the option texts. Otherwise the call
                ' returns 0 with 失敗(指定時間エラー).
                l_select = l_hDoc.getElementsByName(wk_ID & "JikanshiteiSashineNariyuki.TriggerHour.Value").item(0)
                If InStr(l_select.outerHTML, ">" & wk_寄成引成_時間 & "<", CompareMethod.Text) > 0 Then
                    l_select.value = wk_寄成引成_時間
                Else
                    DebugPrint("OrderEntry R:026", "Log.txt")
                    l_return = 0
                    OUT状態 = "失敗(指定時間エラー)"
                    Excelを手前に設定()
                    DebugMsgBox("範囲外の時間が指定されました(" & a時間指定 & ")", MsgBoxStyle.Exclamation, "")
                    GoTo exit_jump
                End If
                l_select = l_hDoc.getElementsByName(wk_ID & "JikanshiteiSashineNariyuki.TriggerMinute.Value").item(0)
                If InStr(l_select.outerHTML, ">" & wk_寄成引成_分 & "<", CompareMethod.Text) > 0 Then
                    ' A minute of "00" is checked against the option text as "00" but assigned to
                    ' the select as "0".
                    If wk_寄成引成_分 = "00" Then wk_寄成引成_分 = "0"
                    l_select.value = wk_寄成引成_分
                Else
                    DebugPrint("OrderEntry R:026", "Log.txt")
                    l_return = 0
                    OUT状態 = "失敗(指定時間エラー)"
                    Excelを手前に設定()
                    DebugMsgBox("範囲外の時間が指定されました(" & a時間指定 & ")", MsgBoxStyle.Exclamation, "")
                    GoTo exit_jump
                End If
                ' After the time hits, 成行 places a market order. 指値 places a limit at the absolute
                ' value of aValue, and 不成 a FUNARI limit at that price.
                If a執行 = "成行" Then
                    RadioClick(l_hDoc, wk_ID & "JikanshiteiSashineNariyuki.AfterHitConditions.AfterHitFrontOrderType.Value", "NARIYUKI", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                ElseIf a執行 = "指値" Then
                    RadioClick(l_hDoc, wk_ID & "JikanshiteiSashineNariyuki.AfterHitConditions.AfterHitFrontOrderType.Value", "SASHINE", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    InputData(l_hDoc, "name", wk_ID & "JikanshiteiSashineNariyuki.AfterHitConditions.AfterHitPrice", Trim(Str(Math.Abs(aValue))), l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                ElseIf a執行 = "不成" Then
                    RadioClick(l_hDoc, wk_ID & "JikanshiteiSashineNariyuki.AfterHitConditions.AfterHitFrontOrderType.Value", "SASHINE", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    SelectItem(l_hDoc, wk_ID & "JikanshiteiSashineNariyuki.AfterHitConditions.AfterHitOrderType.Value", "FUNARI", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    InputData(l_hDoc, "name", wk_ID & "JikanshiteiSashineNariyuki.AfterHitConditions.AfterHitPrice", Trim(Str(Math.Abs(aValue))), l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If

                End If

            ElseIf a執行 = "取消指値" Then
                ' 取消指値 enters the absolute value of aValue as the price and a取消時間 as the
                ' TermMinute option. If its order-type radio cannot be selected, closed_jump
                ' reports the order as outside accepting hours.
                DebugPrint("OrderEntry R:031", "Log.txt")
                RadioClick(l_hDoc, wk_ID & "WebOrderType.Value", "JIKANNSHITEI_TORIKESHI", l_timeout_flag)
                If l_timeout_flag = 1 Then
                    GoTo closed_jump
                End If
                InputData(l_hDoc, "name", wk_ID & "JikanshiteiTorikeshi.Price", Trim(Str(Math.Abs(aValue))), l_timeout_flag)
                If l_timeout_flag = 1 Then
                    GoTo catch_jump
                End If
                Dim l_select As MSHTML.HTMLSelectElement
                l_select = l_hDoc.getElementsByName(wk_ID & "JikanshiteiTorikeshi.TermMinute.Value").item(0)
                ' a取消時間 is formatted with Trim(Str(...)), so 30 becomes "30". That text must
                ' appear as an option of the TermMinute list, or the call returns 0 with
                ' 失敗(指定時間エラー).
                Dim wk_str As String = Trim(Str(a取消時間))
                If InStr(l_select.outerHTML, ">" & wk_str & "<", CompareMethod.Text) > 0 Then
                    l_select.value = wk_str
                Else
                    DebugPrint("OrderEntry R:026", "Log.txt")
                    l_return = 0
                    OUT状態 = "失敗(指定時間エラー)"
                    Excelを手前に設定()
                    DebugMsgBox("範囲外の時間が指定されました(" & Str(a取消時間) & ")", MsgBoxStyle.Exclamation, "")
                    GoTo exit_jump
                End If

            ElseIf a執行 = "訂正指値" Then
                ' 訂正指値 enters the absolute value of aValue as the price before the hit and a取消時間
                ' as TermMinute. The after-hit order comes from a時間指定執行 and its price from the
                ' absolute value of a時間指定指値, not from aValue.
                DebugPrint("OrderEntry R:032", "Log.txt")
                RadioClick(l_hDoc, wk_ID & "WebOrderType.Value", "JIKANNSHITEI_TEISEI", l_timeout_flag)
                If l_timeout_flag = 1 Then
                    GoTo closed_jump
                End If
                InputData(l_hDoc, "name", wk_ID & "JikanshiteiTeisei.BeforeHitPrice", Trim(Str(Math.Abs(aValue))), l_timeout_flag)
                If l_timeout_flag = 1 Then
                    GoTo catch_jump
                End If
                Dim l_select As MSHTML.HTMLSelectElement
                l_select = l_hDoc.getElementsByName(wk_ID & "JikanshiteiTeisei.TermMinute.Value").item(0)
                Dim wk_str As String = Trim(Str(a取消時間))
                If InStr(l_select.outerHTML, ">" & wk_str & "<", CompareMethod.Text) > 0 Then
                    l_select.value = wk_str
                Else
                    DebugPrint("OrderEntry R:026", "Log.txt")
                    l_return = 0
                    OUT状態 = "失敗(指定時間エラー)"
                    Excelを手前に設定()
                    DebugMsgBox("範囲外の時間が指定されました(" & Str(a取消時間) & ")", MsgBoxStyle.Exclamation, "")
                    GoTo exit_jump
                End If

                If a時間指定執行 = "成行" Then
                    RadioClick(l_hDoc, wk_ID & "JikanshiteiTeisei.AfterHitConditions.AfterHitFrontOrderType.Value", "NARIYUKI", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                ElseIf a時間指定執行 = "指値" Then
                    RadioClick(l_hDoc, wk_ID & "JikanshiteiTeisei.AfterHitConditions.AfterHitFrontOrderType.Value", "SASHINE", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    InputData(l_hDoc, "name", wk_ID & "JikanshiteiTeisei.AfterHitConditions.AfterHitPrice", Trim(Str(Math.Abs(a時間指定指値))), l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                ElseIf a時間指定執行 = "不成" Then
                    RadioClick(l_hDoc, wk_ID & "JikanshiteiTeisei.AfterHitConditions.AfterHitFrontOrderType.Value", "SASHINE", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    SelectItem(l_hDoc, wk_ID & "JikanshiteiTeisei.AfterHitConditions.AfterHitOrderType.Value", "FUNARI", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    InputData(l_hDoc, "name", wk_ID & "JikanshiteiTeisei.AfterHitConditions.AfterHitPrice", Trim(Str(Math.Abs(a時間指定指値))), l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                End If
            ElseIf a執行 = "Ｗ指値" And (a時間指定執行 = "指値" Or a時間指定執行 = "不成" Or a時間指定執行 = "成行") Then
                ' Time-specified W指値 needs a時間指定執行 of 指値, 不成 or 成行. It enters the absolute values
                ' of aValue before the hit and aトリガー as the trigger, then the direction and
                ' TermMinute. After the hit it places a market order, or a limit at the absolute
                ' value of a発動後指値, with FUNARI added for 不成.
                DebugPrint("OrderEntry R:033", "Log.txt")
                RadioClick(l_hDoc, wk_ID & "WebOrderType.Value", "JIKANNSHITEI_WSASHINE", l_timeout_flag)
                If l_timeout_flag = 1 Then
                    GoTo closed_jump
                End If
                InputData(l_hDoc, "name", wk_ID & "JikanshiteiWSashine.BeforeHitPrice", Trim(Str(Math.Abs(aValue))), l_timeout_flag)
                If l_timeout_flag = 1 Then
                    GoTo catch_jump
                End If
                InputData(l_hDoc, "name", wk_ID & "JikanshiteiWSashine.TriggerPrice", Trim(Str(Math.Abs(aトリガー))), l_timeout_flag)
                If l_timeout_flag = 1 Then
                    GoTo catch_jump
                End If
                If aトリガー方向 = "以上" Then
                    SelectItem(l_hDoc, wk_ID & "JikanshiteiWSashine.UnderOrOver.Value", "Over", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                Else
                    SelectItem(l_hDoc, wk_ID & "JikanshiteiWSashine.UnderOrOver.Value", "Under", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                End If
                Dim l_select As MSHTML.HTMLSelectElement
                l_select = l_hDoc.getElementsByName(wk_ID & "JikanshiteiWSashine.TermMinute.Value").item(0)
                Dim wk_str As String = Trim(Str(a取消時間))
                If InStr(l_select.outerHTML, ">" & wk_str & "<", CompareMethod.Text) > 0 Then
                    l_select.value = wk_str
                Else
                    DebugPrint("OrderEntry R:026", "Log.txt")
                    l_return = 0
                    OUT状態 = "失敗(指定時間エラー)"
                    Excelを手前に設定()
                    DebugMsgBox("範囲外の時間が指定されました(" & Str(a取消時間) & ")", MsgBoxStyle.Exclamation, "")
                    GoTo exit_jump
                End If
                If a時間指定執行 = "成行" Then
                    RadioClick(l_hDoc, wk_ID & "JikanshiteiWSashine.AfterHitConditions.AfterHitFrontOrderType.Value", "NARIYUKI", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                Else
                    RadioClick(l_hDoc, wk_ID & "JikanshiteiWSashine.AfterHitConditions.AfterHitFrontOrderType.Value", "SASHINE", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    If a時間指定執行 = "不成" Then
                        SelectItem(l_hDoc, wk_ID & "JikanshiteiWSashine.AfterHitConditions.AfterHitOrderType.Value", "FUNARI", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    End If
                    InputData(l_hDoc, "name", wk_ID & "JikanshiteiWSashine.AfterHitConditions.AfterHitPrice", Trim(Str(Math.Abs(a発動後指値))), l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                End If

            Else
                ' Any other combination under a time condition ends with 0 and 失敗(不正な執行).
                DebugPrint("OrderEntry R:033-1", "Log.txt")
                l_return = 0
                OUT状態 = "失敗(不正な執行)"
                Excelを手前に設定()
                DebugMsgBox("不正な「執行」です。サポート窓口(http://support.example/inq/)へお問い合わせ下さい。(" & a執行 & ")", MsgBoxStyle.Exclamation, "")
                GoTo exit_jump
            End If
        End If

        ' Expiry rules: an empty a注文期限 keeps the order for today (TOUJITU). For execution types
        ' other than 成行, 指値, 逆指 and the listed Ｗ指値 spellings, a given expiry is ignored and today
        ' is used. Otherwise SHITEI is chosen, as detailed on the option loop below.
        If a注文期限 = "" Then '今日中
            RadioClick(l_hDoc, wk_ID & "TimeLimitType.Value", "TOUJITU", l_timeout_flag)
        ElseIf a執行 <> "成行" And a執行 <> "指値" And a執行 <> "逆指" And
            a執行 <> "Ｗ指値" And a執行 <> "Ｗ指値指値" And a執行 <> "Ｗ指値指成行" Then
            RadioClick(l_hDoc, wk_ID & "TimeLimitType.Value", "TOUJITU", l_timeout_flag)
        Else
            RadioClick(l_hDoc, wk_ID & "TimeLimitType.Value", "SHITEI", l_timeout_flag)
            Dim l_select As MSHTML.HTMLSelectElement
            l_select = l_hDoc.getElementsByName(wk_ID & "ExpireDate.Value").item(0)
            Dim l_crntime As Integer = 0
            Dim l_option As MSHTML.HTMLOptionElement
            ' The first ExpireDate option whose value, with slashes removed, contains a注文期限 is
            ' selected. If no option matches, the call returns 0 with 失敗(期間指定エラー).
            For Each l_option In l_select.getElementsByTagName("option")
                If InStr(Replace(l_option.value, "/", ""), a注文期限, CompareMethod.Text) > 0 Then
                    l_option.selected = True
                    l_crntime = 1
                    Exit For
                End If
            Next
            If l_crntime = 0 Then
                DebugPrint("OrderEntry R:0331", "Log.txt")
                l_return = 0
                OUT状態 = "失敗(期間指定エラー)"
                GoTo exit_jump
            End If
        End If

        ' 一般 and 特定 pick the account radio, and any other a口座 leaves the form default. Only a
        ' failure to select 特定 is reported, with 0 and 失敗(口座指定エラー).
        If a口座 = "一般" Then
            RadioClick(l_hDoc, wk_ID & "AccountType.Value", "IPPAN", l_timeout_flag)
        ElseIf a口座 = "特定" Then
            RadioClick(l_hDoc, wk_ID & "AccountType.Value", "TOKUTEI", l_timeout_flag)
            If l_timeout_flag = 1 Then
                DebugPrint("OrderEntry R:0332", "Log.txt")
                l_return = 0
                OUT状態 = "失敗(口座指定エラー)"
                GoTo exit_jump
            End If
        End If

        ' Requesting a U-turn here selects the U_TURN option. The page after the first submit is
        ' later checked for Ｕターン注文 before the follow-up form is filled.
        If aUターン執行 <> "" Then
            DebugPrint("OrderEntry R:034", "Log.txt")
            RadioClick(l_hDoc, wk_ID & "SPConditionOrder.Value", "U_TURN", l_timeout_flag)
        End If

        ' The auto price-range adjustment control is clicked only for plain price orders. It is
        ' skipped for 逆指, ±指値 and trailing stops, for any type containing 寄成 or 引成, and for
        ' time-specified orders.
        If m_option_指値自動調整 = True And
         a執行 <> "逆指" And
         a執行 <> "±指値" And
         a執行 <> "トレーリングストップ" And
         InStr(a執行, "寄成", CompareMethod.Text) = 0 And
         InStr(a執行, "引成", CompareMethod.Text) = 0 And
         a時間指定 = "" And a取消時間 = 0 Then

            InputButtonClick(l_hDoc, "name", wk_ID & "IsPriceRangeRegurationAutomated", l_timeout_flag)
            If l_timeout_flag = 1 Then
                GoTo catch_jump
            End If
        End If

        DebugPrint("OrderEntry R:035", "Log.txt")

        ' b3 submits the form to the confirmation page. The wait, sleep and l_hDoc check follow
        ' the same pattern as the earlier page loads.
        InputButtonClick(l_hDoc, "name", "b3", l_timeout_flag) '入力内容を確認する
        If l_timeout_flag = 1 Then
            GoTo catch_jump
        End If
        If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
            DebugPrint("OrderEntry R:028", "Log.txt")
            l_return = -2
            OUT状態 = "失敗(IE TimeOut)"
            OrderEntrySP = l_return
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        If IsNothing(l_hDoc) Then
            OUT状態 = "失敗(接続エラー)"
            l_return = -2
            Excelを手前に設定()
            DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
            GoTo exit_jump
        End If

        ' The confirmation page is recognised by its bold heading. Finding it sets 1 and 成功 here,
        ' although the order has not been placed yet.
        If a取引区分 = "現物" Then
            DebugPrint("OrderEntry R:036", "Log.txt")
            l_title_name = "<b>買付注文確認</b>" '現物
        Else
            l_title_name = "<b>建玉確認画面</b>" '信用
        End If

        If InStr(l_hDoc.body.innerHTML, l_title_name, CompareMethod.Text) <> 0 Then
            DebugPrint("OrderEntry R:037", "Log.txt")
            l_return = 1
            OUT状態 = "成功"
        Else
            ' Without the heading, known error texts are searched in a fixed order and the first
            ' match sets the status. Checks that do not change l_return keep the 0 set here.
            l_return = 0
            ' The 即座に市場に発注 message means the order would hit the market immediately. It returns -1
            ' as 失敗(即ビンゴエラー).
            Dim pos As Integer = InStr(l_hDoc.body.innerHTML, "即座に市場に発注されてしまいますので", CompareMethod.Text)
            If pos <> 0 Then
                DebugPrint("OrderEntry R:037-1", "Log.txt")
                l_return = -1
                OUT状態 = "失敗(即ビンゴエラー)"
                GoTo exit_jump
            End If
            ' A quantity that is not a multiple of the trading unit returns -1 as 失敗(売買単位不正).
            pos = InStr(l_hDoc.body.innerHTML, "数量は単位株の倍数で入力して下さい。", CompareMethod.Text)
            If pos <> 0 Then
                DebugPrint("OrderEntry R:038", "Log.txt")
                l_return = -1
                OUT状態 = "失敗(売買単位不正)"
                GoTo exit_jump
            End If
            ' Price-limit and tick-size errors keep the result at 0 and only set the status.
            pos = InStr(l_hDoc.body.innerHTML, "値幅制限エラー", CompareMethod.Text)
            If pos <> 0 Then
                DebugPrint("OrderEntry R:039", "Log.txt")
                OUT状態 = "失敗(値幅制限エラー)"
                GoTo exit_jump
            End If
            pos = InStr(l_hDoc.body.innerHTML, "呼値エラー", CompareMethod.Text)
            If pos <> 0 Then
                DebugPrint("OrderEntry R:040", "Log.txt")
                OUT状態 = "失敗(呼値エラー)"
                GoTo exit_jump
            End If
            ' The three buying-power messages return -2 when m_option_余力不足時中断 is on, the same code
            ' used for connection failures, and -1 otherwise.
            pos = InStr(l_hDoc.body.innerHTML, "建玉可能額不足", CompareMethod.Text)
            If pos <> 0 Then
                DebugPrint("OrderEntry R:041", "Log.txt")
                If m_option_余力不足時中断 = True Then
                    l_return = -2
                Else
                    l_return = -1
                End If
                OUT状態 = "失敗(建玉可能額不足)"
                GoTo exit_jump
            End If

            pos = InStr(l_hDoc.body.innerHTML, "注文エラー：注文制限超", CompareMethod.Text)
            If pos <> 0 Then
                DebugPrint("OrderEntry R:042", "Log.txt")
                If m_option_余力不足時中断 = True Then
                    l_return = -2
                Else
                    l_return = -1
                End If
                OUT状態 = "失敗(余力不足)"
                GoTo exit_jump
            End If
            pos = InStr(l_hDoc.body.innerHTML, "可能額が不足しております", CompareMethod.Text)
            If pos <> 0 Then
                DebugPrint("OrderEntry R:041", "Log.txt")
                If m_option_余力不足時中断 = True Then
                    l_return = -2
                Else
                    l_return = -1
                End If
                OUT状態 = "失敗(可能額不足)"
                GoTo exit_jump
            End If

            ' Both margin-restriction messages map to 失敗(信用制限) with result 0.
            pos = InStr(l_hDoc.body.innerHTML, "この銘柄は信用取引を行うことが", CompareMethod.Text)
            If pos <> 0 Then
                DebugPrint("OrderEntry R:042-1", "Log.txt")
                OUT状態 = "失敗(信用制限)"
                GoTo exit_jump
            End If
            pos = InStr(l_hDoc.body.innerHTML, "この銘柄のお取引は制限されています", CompareMethod.Text)
            If pos <> 0 Then
                DebugPrint("OrderEntry R:043", "Log.txt")
                OUT状態 = "失敗(信用制限)"
                GoTo exit_jump
            End If

            pos = InStr(l_hDoc.body.innerHTML, "指定株価が時価or基準値以下", CompareMethod.Text)
            If pos <> 0 Then
                DebugPrint("OrderEntry R:044", "Log.txt")
                OUT状態 = "失敗(指定株価が時価or基準値以下)"
                GoTo exit_jump
            End If
            ' Two different sell-ban messages, this one and the 制度信用 one below, both give 失敗(売り禁)
            ' with result 0.
            pos = InStr(l_hDoc.body.innerHTML, "買建のみのお取り扱いとなります", CompareMethod.Text)
            If pos <> 0 Then
                DebugPrint("OrderEntry R:045", "Log.txt")
                OUT状態 = "失敗(売り禁)"
                GoTo exit_jump
            End If
            ' A time condition too close to the close is reported as 失敗(時間指定範囲外) with result 0.
            pos = InStr(l_hDoc.body.innerHTML, "引け前30分までの時間を指定してください。", CompareMethod.Text)
            If pos <> 0 Then
                DebugPrint("OrderEntry R:046", "Log.txt")
                OUT状態 = "失敗(時間指定範囲外)"
                GoTo exit_jump
            End If

            pos = InStr(l_hDoc.body.innerHTML, "制度信用取引でこの銘柄を売建することはできません", CompareMethod.Text)
            If pos <> 0 Then
                DebugPrint("OrderEntry R:046-2", "Log.txt")
                OUT状態 = "失敗(売り禁)"
                GoTo exit_jump

            End If

            ' The message ending in 。 is tested before the shorter message checked next, because
            ' the shorter text is a prefix of it and would otherwise match first. When the
            ' validation summary div exists, the text after its opening tag up to the next "<"
            ' becomes the status. Text comparison lets the search's "Class" match the page's
            ' "class". A summary reading 数量エラー before its first tag gives 失敗(数量エラー).
            pos = InStr(l_hDoc.body.innerHTML, "入力内容が正しくありません。", CompareMethod.Text)
            If pos <> 0 Then
                DebugPrint("OrderEntry R:037-1", "Log.txt")
                l_return = -1

                Dim targetPosStart As Integer = InStr(l_hDoc.body.innerHTML, "<div Class=""validation-summary-errors"">", CompareMethod.Text)
                If targetPosStart <> 0 Then
                    targetPosStart += Len("<div Class=""validation-summary-errors"">")
                    Dim targetPosEnd As Integer = InStr(targetPosStart, l_hDoc.body.innerHTML, "<", CompareMethod.Text)
                    If targetPosEnd <> 0 Then
                        OUT状態 = "失敗(" & Mid(l_hDoc.body.innerHTML, targetPosStart, targetPosEnd - targetPosStart) & ")"
                    Else
                        OUT状態 = "失敗(入力データエラー1)"
                    End If
                Else
                    OUT状態 = "失敗(入力データエラー2)"
                End If
                l_return = -1
                GoTo exit_jump
            End If

            ' The shorter invalid-input message, without the validation summary handling, keeps
            ' result 0 with a generic range hint.
            pos = InStr(l_hDoc.body.innerHTML, "入力内容が正しくありません", CompareMethod.Text)
            If pos <> 0 Then
                DebugPrint("OrderEntry R:046", "Log.txt")
                OUT状態 = "失敗(入力内容エラー：株数/指値/逆指値が範囲外など)"
                GoTo exit_jump

            End If

            ' Any other page without the confirmation heading returns 0 with 失敗(発注条件指定エラー).
            DebugPrint("OrderEntry R:047", "Log.txt")
            OUT状態 = "失敗(発注条件指定エラー)"
            GoTo exit_jump
        End If

        ' Test mode stops at the confirmation page with 1 and テスト成功, so nothing is submitted.
        ' Because l_return is 1, order_confirm still runs through exit_jump.
        If m_option_Testmode = True Then
            DebugPrint("OrderEntry R:048", "Log.txt")
            l_return = 1
            OUT状態 = "テスト成功"
            GoTo exit_jump
        End If

        System.Threading.Thread.Sleep(m_option_sleep)

        DebugPrint("OrderEntry R:049", "Log.txt")
        OUT状態 = "成功"

        ' The confirmation password field name depends on the form: InputBuyModel for cash,
        ' InputModel for margin.
        Dim str_password As String
        If a取引区分 = "現物" Then '現物
            str_password = "InputBuyModel.PasswordForm.Password"
        Else
            str_password = "InputModel.PasswordForm.Password"
        End If

        ' g_kabucom_password is typed only when the page does not say the password is omitted.
        If InStr(l_hDoc.body.innerHTML, "【パスワード省略中】", CompareMethod.Text) = 0 Then
            InputData(l_hDoc, "name", str_password, g_kabucom_password, l_timeout_flag)
            If l_timeout_flag = 1 Then
                GoTo catch_jump
            End If
        End If

        ' Clicking update places the first order. The wait below guards the result page.
        InputButtonClick(l_hDoc, "name", "update", l_timeout_flag) '注文する
        If l_timeout_flag = 1 Then
            GoTo catch_jump
        End If

        If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
            l_return = -2
            OUT状態 = "失敗(IE TimeOut)"
            OrderEntrySP = l_return
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        ' Without a U-turn, the thank-you text gives 1 and 成功, and anything else gives 0 and
        ' 失敗(0005).
        If aUターン執行 = "" Then
            DebugPrint("OrderEntry R:050", "Log.txt")
            Dim pos As Integer = InStr(l_hDoc.body.innerHTML, "ご注文ありがとうございました", CompareMethod.Text)
            If pos <> 0 And Not IsDBNull(pos) Then
                DebugPrint("OrderEntry R:051", "Log.txt")
                l_return = 1
                OUT状態 = "成功"
            Else
                DebugPrint("OrderEntry R:052", "Log.txt")
                l_return = 0
                OUT状態 = "失敗(0005)"
            End If
        Else
            DebugPrint("OrderEntry R:053", "Log.txt")
            ' With a U-turn, the result page must mention Ｕターン注文. The follow-up form is then
            ' filled from the aUターン parameters according to aUターン執行, using InputModel fields
            ' addressed mostly by element ID, and it goes through its own confirmation step.
            Dim pos As Integer = InStr(l_hDoc.body.innerHTML, "Ｕターン注文", CompareMethod.Text)
            If pos = 0 Or IsDBNull(pos) Then
                DebugPrint("OrderEntry R:054", "Log.txt")
                l_return = 0
                OUT状態 = "失敗(0005)"
            Else
                DebugPrint("OrderEntry R:055", "Log.txt")
                ' The 指値, 不成, 寄指 and 引指 follow-ups enter aUターン指値 as the price. The session is GOBA
                ' for 不成 and 引指, and ZENBA for 寄指.
                If aUターン執行 = "指値" Then
                    DebugPrint("OrderEntry R:056", "Log.txt")
                    RadioClick(l_hDoc, "InputModel.WebOrderType.Value", "SASHINE", l_timeout_flag)
                    InputData(l_hDoc, "ID", "InputModel_Sashine_OrderPrice", aUターン指値.ToString, l_timeout_flag)

                ElseIf aUターン執行 = "不成" Then
                    DebugPrint("OrderEntry R:056-1", "Log.txt")
                    RadioClick(l_hDoc, "InputModel.WebOrderType.Value", "OTHERORDER", l_timeout_flag)
                    SelectItem(l_hDoc, "InputModel.OtherOrderType.OtherOrderType.Value", "SashineFunari", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    InputData(l_hDoc, "ID", "InputModel_OtherOrderType_OrderPrice", aUターン指値.ToString, l_timeout_flag)
                    RadioClick(l_hDoc, "InputModel.OtherOrderType.TradingSession.CommonSelect.Value", "GOBA", l_timeout_flag)

                ElseIf aUターン執行 = "寄指" Then
                    DebugPrint("OrderEntry R:056-2", "Log.txt")
                    RadioClick(l_hDoc, "InputModel.WebOrderType.Value", "OTHERORDER", l_timeout_flag)
                    SelectItem(l_hDoc, "InputModel.OtherOrderType.OtherOrderType.Value", "SashineYori", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    InputData(l_hDoc, "ID", "InputModel_OtherOrderType_OrderPrice", aUターン指値.ToString, l_timeout_flag)
                    RadioClick(l_hDoc, "InputModel.OtherOrderType.TradingSession.CommonSelect.Value", "ZENBA", l_timeout_flag)
                ElseIf aUターン執行 = "引指" Then
                    DebugPrint("OrderEntry R:056-3", "Log.txt")
                    RadioClick(l_hDoc, "InputModel.WebOrderType.Value", "OTHERORDER", l_timeout_flag)
                    SelectItem(l_hDoc, "InputModel.OtherOrderType.OtherOrderType.Value", "SashineHike", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    InputData(l_hDoc, "ID", "InputModel_OtherOrderType_OrderPrice", aUターン指値.ToString, l_timeout_flag)
                    RadioClick(l_hDoc, "InputModel.OtherOrderType.TradingSession.CommonSelect.Value", "GOBA", l_timeout_flag)
                ElseIf aUターン執行 = "逆指" Then
                    ' The U-turn stop enters aUターントリガー as the trigger. An aUターン発動後指値 of 0 gives a
                    ' market after-hit order. Otherwise it is a limit, FUNARI for 不成 and ZARABA
                    ' for any other aUターン発動後執行. The after-hit price field is written with
                    ' aUターン発動後指値 in every case, including 0.
                    DebugPrint("OrderEntry R:057", "Log.txt")
                    RadioClick(l_hDoc, "InputModel.WebOrderType.Value", "GYAKUSASHINE", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    InputData(l_hDoc, "ID", "InputModel_GyakuSashine_TriggerPrice", aUターントリガー.ToString, l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    If aUターン発動後指値 = 0 Then
                        RadioClick(l_hDoc, "InputModel.GyakuSashine.AfterHitConditions.AfterHitFrontOrderType.Value", "NARIYUKI", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    Else
                        If aUターン発動後執行 = "不成" Then
                            RadioClick(l_hDoc, "InputModel.GyakuSashine.AfterHitConditions.AfterHitFrontOrderType.Value", "SASHINE", l_timeout_flag)
                            If l_timeout_flag = 1 Then
                                GoTo catch_jump
                            End If
                            SelectItem(l_hDoc, "InputModel.GyakuSashine.AfterHitConditions.AfterHitOrderType.Value", "FUNARI", l_timeout_flag)
                            If l_timeout_flag = 1 Then
                                GoTo catch_jump
                            End If
                        Else
                            RadioClick(l_hDoc, "InputModel.GyakuSashine.AfterHitConditions.AfterHitFrontOrderType.Value", "SASHINE", l_timeout_flag)
                            If l_timeout_flag = 1 Then
                                GoTo catch_jump
                            End If
                            SelectItem(l_hDoc, "InputModel.GyakuSashine.AfterHitConditions.AfterHitOrderType.Value", "ZARABA", l_timeout_flag)
                            If l_timeout_flag = 1 Then
                                GoTo catch_jump
                            End If
                        End If
                    End If
                    InputData(l_hDoc, "ID", "InputModel_GyakuSashine_AfterHitConditions_AfterHitPrice", aUターン発動後指値.ToString, l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                ElseIf aUターン執行 = "W指値" Or aUターン執行 = "w指値" Or aUターン執行 = "Ｗ指値" Or aUターン執行 = "ｗ指値" Or
                       aUターン執行 = "W指値指値" Or aUターン執行 = "w指値指値" Or aUターン執行 = "Ｗ指値指値" Or aUターン執行 = "ｗ指値指値" Then
                    ' The U-turn W指値 accepts full- and half-width, upper- and lower-case W
                    ' spellings. It enters aUターン指値 before the hit and aUターントリガー as the trigger.
                    ' The after-hit order is market or a limit, depending on whether aUターン発動後指値 is
                    ' 0.
                    DebugPrint("OrderEntry R:058", "Log.txt")
                    RadioClick(l_hDoc, "InputModel.WebOrderType.Value", "WSASHINE", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    RadioClick(l_hDoc, "InputModel.WSashine.SubPriceCondition.Value", "SASHINE", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    InputData(l_hDoc, "ID", "InputModel_WSashine_Sashine_BeforeTriggerHitPrice", aUターン指値.ToString, l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    InputData(l_hDoc, "ID", "InputModel_WSashine_Sashine_TriggerPrice", aUターントリガー.ToString, l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    If aUターン発動後指値 = 0 Then
                        RadioClick(l_hDoc, "InputModel.WSashine.SashineAfterHitOrderType.Value", "NARIYUKI", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    Else
                        RadioClick(l_hDoc, "InputModel.WSashine.SashineAfterHitOrderType.Value", "SASHINE", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                        InputData(l_hDoc, "ID", "InputModel_WSashine_Sashine_AfterHitPrice", aUターン発動後指値.ToString, l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    End If
                ElseIf aUターン執行 = "W指値不成" Or aUターン執行 = "w指値不成" Or aUターン執行 = "Ｗ指値不成" Or aUターン執行 = "ｗ指値不成" Then
                    ' The U-turn W指値不成 uses the GOBA session and first fills the after-hit price
                    ' with the trigger. With no after-hit price given, it then looks for a band
                    ' after 制限値幅：, where buys (aNum > 0) take the lower bound and all others the
                    ' upper. For "制限値幅：1000円～1600円", a buy enters 1000 and a sell enters 1600. If
                    ' any delimiter is missing, the trigger value stays.
                    DebugPrint("OrderEntry R:059", "Log.txt")
                    RadioClick(l_hDoc, "InputModel.WebOrderType.Value", "WSASHINE", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    RadioClick(l_hDoc, "InputModel.WSashine.SubPriceCondition.Value", "FUNARI", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    InputData(l_hDoc, "ID", "InputModel_WSashine_Funari_BeforeTriggerHitPrice", aUターン指値.ToString, l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    RadioClick(l_hDoc, "InputModel.WSashine.FunariTradingSession.CommonSelect.Value", "GOBA", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    InputData(l_hDoc, "ID", "InputModel_WSashine_Funari_TriggerPrice", aUターントリガー.ToString, l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    InputData(l_hDoc, "ID", "InputModel_WSashine_Funari_AfterHitPrice", aUターントリガー.ToString, l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    If aUターン発動後指値 = 0 Then
                        Dim pos1 As Integer = InStr(l_hDoc.body.innerHTML, "制限値幅：", CompareMethod.Text)
                        If pos1 = 0 Then
                            InputData(l_hDoc, "ID", "InputModel_WSashine_Funari_AfterHitPrice", aUターントリガー.ToString, l_timeout_flag)
                            If l_timeout_flag = 1 Then
                                GoTo catch_jump
                            End If
                        Else
                            pos1 += Len("制限値幅：")
                            Dim pos2 As Integer = InStr(pos1, l_hDoc.body.innerHTML, "円～", CompareMethod.Text)
                            If pos2 = 0 Then
                                InputData(l_hDoc, "ID", "InputModel_WSashine_Funari_AfterHitPrice", aUターントリガー.ToString, l_timeout_flag)
                                If l_timeout_flag = 1 Then
                                    GoTo catch_jump
                                End If
                            Else
                                ' Mid takes the text between 制限値幅： and 円～ as lowest, and the text
                                ' between 円～ and the next 円 as highest. A non-numeric slice makes
                                ' Double.Parse throw into catch_jump.
                                Dim lowest As Double = Double.Parse(Mid(l_hDoc.body.innerHTML, pos1, pos2 - pos1))
                                pos2 += Len("円～")
                                Dim pos3 As Integer = InStr(pos2, l_hDoc.body.innerHTML, "円", CompareMethod.Text)
                                If pos3 = 0 Then
                                    InputData(l_hDoc, "ID", "InputModel_WSashine_Funari_AfterHitPrice", aUターントリガー.ToString, l_timeout_flag)
                                    If l_timeout_flag = 1 Then
                                        GoTo catch_jump
                                    End If
                                Else
                                    Dim highest As Double = Double.Parse(Mid(l_hDoc.body.innerHTML, pos2, pos3 - pos2))
                                    If 0 < aNum Then
                                        InputData(l_hDoc, "ID", "InputModel_WSashine_Funari_AfterHitPrice", lowest.ToString, l_timeout_flag)
                                        If l_timeout_flag = 1 Then
                                            GoTo catch_jump
                                        End If
                                    Else
                                        InputData(l_hDoc, "ID", "InputModel_WSashine_Funari_AfterHitPrice", highest.ToString, l_timeout_flag)
                                        If l_timeout_flag = 1 Then
                                            GoTo catch_jump
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Else
                        InputData(l_hDoc, "ID", "InputModel_WSashine_Funari_AfterHitPrice", aUターン発動後指値.ToString, l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    End If
                ElseIf aUターン執行 = "±指値" Then
                    ' The U-turn ±指値 takes its base price from aUターン指値基準: 終値 or, otherwise, the
                    ' opening price. The sign of aUターントリガー picks PLUS with Over or MINUS with
                    ' Under, and its absolute value is the offset, so -15 enters 15 with MINUS and
                    ' Under.
                    DebugPrint("OrderEntry R:060", "Log.txt")
                    RadioClick(l_hDoc, "InputModel.WebOrderType.Value", "PMSASHINE", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    If aUターン指値基準 = "終値" Then
                        SelectItem(l_hDoc, "InputModel.PlusMinusSashine.BasePriceType.Value", "ClosingPrice", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    Else
                        SelectItem(l_hDoc, "InputModel.PlusMinusSashine.BasePriceType.Value", "OpeningPrice", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    End If
                    If aUターントリガー >= 0 Then
                        SelectItem(l_hDoc, "InputModel.PlusMinusSashine.TriggerPriceSign.Value", "PLUS", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    Else
                        SelectItem(l_hDoc, "InputModel.PlusMinusSashine.TriggerPriceSign.Value", "MINUS", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    End If
                    InputData(l_hDoc, "ID", "InputModel_PlusMinusSashine_TriggerPriceRelative", Math.Abs(aUターントリガー).ToString, l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    If aUターントリガー >= 0 Then
                        SelectItem(l_hDoc, "InputModel.PlusMinusSashine.UnderOrOver.Value", "Over", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    Else
                        SelectItem(l_hDoc, "InputModel.PlusMinusSashine.UnderOrOver.Value", "Under", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    End If
                    ' The after-hit leg is a limit relative to the closing or opening price when
                    ' aUターン追跡指値基準 names one, and market otherwise. The sign and absolute value of
                    ' aUターン追跡指値補正値 are entered in either case.
                    If aUターン追跡指値基準 = "終値" Then
                        RadioClick(l_hDoc, "InputModel.PlusMinusSashine.AfterHitFrontOrderType.Value", "SASHINE", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                        SelectItem(l_hDoc, "InputModel.PlusMinusSashine.AfterHitBasePriceType.Value", "ClosingPrice", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    ElseIf aUターン追跡指値基準 = "始値" Then
                        RadioClick(l_hDoc, "InputModel.PlusMinusSashine.AfterHitFrontOrderType.Value", "SASHINE", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                        SelectItem(l_hDoc, "InputModel.PlusMinusSashine.AfterHitBasePriceType.Value", "OpeningPrice", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    Else
                        RadioClick(l_hDoc, "InputModel.PlusMinusSashine.AfterHitFrontOrderType.Value", "NARIYUKI", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    End If
                    If aUターン追跡指値補正値 >= 0 Then
                        SelectItem(l_hDoc, "InputModel.PlusMinusSashine.AfterHitPriceSign.Value", "PLUS", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    Else
                        SelectItem(l_hDoc, "InputModel.PlusMinusSashine.AfterHitPriceSign.Value", "MINUS", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    End If
                    InputData(l_hDoc, "ID", "InputModel_PlusMinusSashine_AfterHitPriceRelative", Math.Abs(aUターン追跡指値補正値).ToString, l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                ElseIf aUターン執行 = "約定±指値" Then
                    ' 約定±指値 enters aUターン追跡指値補正値 as the relative price with its sign kept, because
                    ' ToString is used here without Math.Abs.
                    DebugPrint("OrderEntry R:061", "Log.txt")
                    RadioClick(l_hDoc, "InputModel.WebOrderType.Value", "YAKUJOUPM_SASHINE", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    InputData(l_hDoc, "ID", "InputModel_ExecPlusMinusLimit_PriceRelative", aUターン追跡指値補正値.ToString, l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                ElseIf aUターン執行 = "約定±逆指値" Or aUターン執行 = "約定±逆指" Then
                    ' 約定±逆指値, also spelt 約定±逆指, enters the absolute value of aUターントリガー as the
                    ' relative trigger. An aUターン追跡指値補正値 of 0 gives a market after-hit order, and
                    ' any other value a limit at its absolute value.
                    DebugPrint("OrderEntry R:062", "Log.txt")
                    RadioClick(l_hDoc, "InputModel.WebOrderType.Value", "YAKUJOUPM_GYAKUSASHINE", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    InputData(l_hDoc, "ID", "InputModel_ExecReverseLimitOrderTerms_TriggerPriceRelative", Math.Abs(aUターントリガー).ToString, l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    If aUターン追跡指値補正値 = 0 Then
                        RadioClick(l_hDoc, "InputModel.ExecReverseLimitOrderTerms.AfterHitFrontOrderType.Value", "NARIYUKI", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    Else
                        RadioClick(l_hDoc, "InputModel.ExecReverseLimitOrderTerms.AfterHitFrontOrderType.Value", "SASHINE", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                        InputData(l_hDoc, "ID", "InputModel_ExecReverseLimitOrderTerms_AfterHitPrice", Math.Abs(aUターン追跡指値補正値).ToString, l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    End If
                ElseIf aUターン執行 = "約定±W指値" Or aUターン執行 = "約定±w指値" Or aUターン執行 = "約定±Ｗ指値" Or aUターン執行 = "約定±ｗ指値" Then
                    ' 約定±W指値 enters the absolute values of aUターン指値 and aUターントリガー as relative
                    ' prices. It uses the same after-hit rule as the 約定± stop.
                    DebugPrint("OrderEntry R:063", "Log.txt")
                    RadioClick(l_hDoc, "InputModel.WebOrderType.Value", "YAKUJOUPM_WSASHINE", l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    InputData(l_hDoc, "ID", "InputModel_ExecDoubleLimitOrderTerms_PriceRelative", Math.Abs(aUターン指値).ToString, l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    InputData(l_hDoc, "ID", "InputModel_ExecDoubleLimitOrderTerms_TriggerPriceRelative", Math.Abs(aUターントリガー).ToString, l_timeout_flag)
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                    If aUターン追跡指値補正値 = 0 Then
                        RadioClick(l_hDoc, "InputModel.ExecDoubleLimitOrderTerms.AfterHitFrontOrderType.Value", "NARIYUKI", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    Else
                        RadioClick(l_hDoc, "InputModel.ExecDoubleLimitOrderTerms.AfterHitFrontOrderType.Value", "SASHINE", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                        InputData(l_hDoc, "ID", "InputModel_ExecDoubleLimitOrderTerms_AfterHitPrice", Math.Abs(aUターン追跡指値補正値).ToString, l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    End If
                Else
                    ' An unrecognised U-turn condition stops with 0 and 失敗(不正な執行) after a message
                    ' box showing the value. The first order has already been placed at this
                    ' point.
                    DebugPrint("OrderEntry R:033-1", "Log.txt")
                    l_return = 0
                    OUT状態 = "失敗(不正な執行)"
                    Excelを手前に設定()
                    DebugMsgBox("不正な「執行」です。サポート窓口(http://support.example/inq/)へお問い合わせ下さい。(" & aUターン執行 & ")", MsgBoxStyle.Exclamation, "")
                    GoTo exit_jump
                End If

                DebugPrint("OrderEntry R:064", "Log.txt")
                ' Auto price-range adjustment on the U-turn form is skipped for 逆指, ±指値, the 約定±
                ' stop spellings and 引成.
                If m_option_指値自動調整 = True Then
                    If aUターン執行 <> "逆指" And
                     aUターン執行 <> "±指値" And
                     aUターン執行 <> "約定±逆指値" And
                     aUターン執行 <> "約定±逆指" And
                     aUターン執行 <> "引成" Then
                        InputButtonClick(l_hDoc, "name", "InputModel.IsPriceRangeRegurationAutomated", l_timeout_flag)
                        If l_timeout_flag = 1 Then
                            GoTo catch_jump
                        End If
                    End If
                End If

                ' The U-turn form is confirmed with b3 and checked for errors, then the password
                ' step runs and update submits it.
                InputButtonClick(l_hDoc, "name", "b3", l_timeout_flag) '入力内容を確認する
                If l_timeout_flag = 1 Then
                    GoTo catch_jump
                End If

                DebugPrint("OrderEntry R:065", "Log.txt")
                If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
                    l_return = -2
                    OUT状態 = "失敗(IE TimeOut)"
                    OrderEntrySP = l_return
                    Exit Function
                End If
                System.Threading.Thread.Sleep(m_option_sleep)

                If IsNothing(l_hDoc) Then
                    OUT状態 = "失敗(接続エラー)"
                    l_return = -2
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    GoTo exit_jump
                End If

                ' On the U-turn confirmation page, margin not allowed returns 0. A limit outside
                ' the band returns -1, and an expiry not allowed for the order type also returns
                ' -1.
                If InStr(l_hDoc.body.innerHTML, "この銘柄は信用取引を行うことが出来ません", CompareMethod.Text) <> 0 Then
                    OUT状態 = "失敗(信用不可)"
                    l_return = 0
                    GoTo exit_jump
                End If

                If InStr(l_hDoc.body.innerHTML, "指値は、制限値幅内の価格にしてください", CompareMethod.Text) <> 0 Then
                    OUT状態 = "失敗(指値が制限値幅外)"
                    l_return = -1
                    GoTo exit_jump
                End If

                If InStr(l_hDoc.body.innerHTML, "期限指定はできません", CompareMethod.Text) <> 0 Then
                    OUT状態 = "失敗(期限指定できない注文方法)"
                    l_return = -1
                    GoTo exit_jump
                End If

                DebugPrint("OrderEntry R:065-1", "Log.txt")
                ' The U-turn password field is InputSellModel for cash and InputModel for margin.
                ' It is filled only when the page does not say the password is omitted.
                If InStr(l_hDoc.body.innerHTML, "【パスワード省略中】", CompareMethod.Text) = 0 Then
                    If a取引区分 = "現物" Then
                        DebugPrint("OrderEntry R:065-2", "Log.txt")
                        InputData(l_hDoc, "name", "InputSellModel.PasswordForm.Password", g_kabucom_password, l_timeout_flag)
                    Else
                        DebugPrint("OrderEntry R:065-3", "Log.txt")
                        InputData(l_hDoc, "name", "InputModel.PasswordForm.Password", g_kabucom_password, l_timeout_flag)
                    End If
                    If l_timeout_flag = 1 Then
                        GoTo catch_jump
                    End If
                End If

                DebugPrint("OrderEntry R:065-4", "Log.txt")
                InputButtonClick(l_hDoc, "name", "update", l_timeout_flag) '注文する
                If l_timeout_flag = 1 Then
                    GoTo catch_jump
                End If

                DebugPrint("OrderEntry R:066", "Log.txt")
                If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
                    l_return = -2
                    OUT状態 = "失敗(IE TimeOut)"
                    OrderEntrySP = l_return
                    Exit Function
                End If
                System.Threading.Thread.Sleep(m_option_sleep)

                DebugPrint("OrderEntry R:042", "Log.txt")
                ' pos is the variable declared in this U-turn block. The thank-you text gives 1
                ' and 成功, and anything else gives 0 and 失敗(0005).
                pos = InStr(l_hDoc.body.innerHTML, "ご注文ありがとうございました", CompareMethod.Text)
                If pos <> 0 And Not IsDBNull(pos) Then
                    DebugPrint("OrderEntry R:043", "Log.txt")
                    l_return = 1
                    OUT状態 = "成功"
                Else
                    DebugPrint("OrderEntry R:044", "Log.txt")
                    l_return = 0
                    OUT状態 = "失敗(0005)"
                End If
            End If
        End If

' exit_jump is shared by success and many failures. It returns the browser to the top menu so the
' next call starts from a known page. A timeout here overrides the earlier result with -2 and
' skips order_confirm.
exit_jump:
        DebugPrint("OrderEntry R:069", "Log.txt")
        ObjIE_auKabucom.Navigate(kurlpass & "kabu.co.jp/Light/Default.asp", 4)
        If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
            DebugPrint("OrderEntry R:070", "Log.txt")
            l_return = -2
            OUT状態 = "失敗(IE TimeOut)"
            OrderEntrySP = l_return
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)
        DebugPrint("OrderEntry R:071", "Log.txt")

        ' The function value is assigned from l_return only here on this path. order_confirm runs
        ' only for a result of 1, which includes test mode's テスト成功.
        OrderEntrySP = l_return


        If l_return = 1 Then
            order_confirm()
        End If

        On Error GoTo 0
        Exit Function

' catch_jump passes the current class and method names, last_message(), Err.Description and the
' current OUT状態 to PutErrorMessage, then returns -2.
catch_jump:
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, last_message(), Err.Description, OUT状態)
        On Error GoTo 0
        l_return = -2
        OrderEntrySP = l_return
        Exit Function

' closed_jump is reached only when the radio for a time-specified 取消, 訂正 or W指値 order cannot be
' selected. It sets status 失敗(注文受付時間外) and skips the top-page navigation, and the function value
' stays at its Integer default of 0.
closed_jump:
        DebugPrint("OrderEntry R:072", "Log.txt")

        l_return = 0
        OUT状態 = "失敗(注文受付時間外)"
        On Error GoTo 0
        Exit Function

    End Function

End Class
