Option Compare Text
Partial Public Class ClassNeoTradeE
    Inherits ClassBase
    Implements IClassNeoTradeE

    ''' <summary>
    ''' Fills in and submits one order on the broker's pages. The outcome is left in result and
    ''' mess. 1 means success, or a pass in test mode. 0 is a stock-level restriction or an error
    ''' display before the PIN step. -1 is a rejected order or input. -2 is a stop condition: login
    ''' failure, timeout, outside hours, cancelled confirmation or wrong PIN. For margin orders the
    ''' sign of aNum picks the side, and the quantity typed is always Math.Abs(aNum).
    ''' </summary>
    Public Async Function OrderEntryT(aCode, aMarket, aNum, a執行, aValue, a取引区分, a逆指値発動後指値, a注文種別, a子1執行, a子1Value, a子1逆指値発動後指値, a子2Value, a子2逆指値発動後指値, a注文期限, a口座, aキャッシュクリア) As Task
        ' time1 holds the execution code for the parent order. time2 holds the child code in IFD
        ' and IFDO orders, and in OCO adjustment it carries the single execution that may replace
        ' the OCO.
        Dim time1 As String
        Dim time2 As String
        ' 指値範囲 stays at 999999999 unless the page text yields a number. It is only filled and read
        ' when m_option_指値自動調整 is on.
        Dim 指値範囲 As Double
        Dim 指値範囲dmy As String
        Dim mode As String
        ' 残り keeps a執行 exactly as the caller gave it, before Conv執行条件 and StrConv rewrite a執行. The
        ' 強制 tests in the normal-order code read this raw value, not the converted one.
        Dim 残り As Object
        Dim msg As String
        Dim typeId As String
        ' thz is reused. First it holds the position of the first 制限値幅 in the page text, where
        ' both cutoff calls start. Later it holds the position of the success and failure texts in
        ' the PIN loop.
        Dim thz As Integer
        Dim 末尾 As String
        ' sw times only the PIN submission loop. Login, navigation and the confirmation checks
        ' before it do not count toward m_option_timeout.
        Dim sw As System.Diagnostics.Stopwatch

        DebugPrint("ClassNeoTradeE::OrderEntryT R:000", "Log.txt")
        ' The WebView2 is initialised only when AssignForm returns True.
        If AssignForm("ネオトレード", m_userid, m_pass, m_meigi, Me) = True Then
            ' view2 is used by everything below, so the initialisation has to finish before the
            ' login check reads Form.Visible or the page source.
            Await InitializeAsync()
        End If
        ' result and mess are not locals, so both are reset at the start of every call.
        result = 0
        mess = ""
        ' Zero is rejected because the sign of aNum carries the direction and its absolute value
        ' the share count.
        If aNum = 0 Then
            mess = "エラー(株数が0)"
            result = -1
            GoTo FINISH
        End If
        ' The market code is normalised first, so the check below sees the converted value and not
        ' the caller's spelling.
        aMarket = ConvMarketCode(aMarket)
        ' After ConvMarketCode, only "t", "q" or an empty market is accepted.
        If (aMarket <> "t") And (aMarket <> "q") And (aMarket <> "") Then
            result = -1
            ' Only this rejection calls Excelを手前に設定 before leaving. The other early exits go
            ' straight to FINISH.
            Call Excelを手前に設定()
            mess = "失敗(取引市場が不正です)"
            GoTo FINISH
        End If
        ' After conversion, 現物 selects the cash path. Every other value takes the margin path with
        ' mode mr, but only 制度 and 無期限 click a 制度/一般 radio further down.
        a取引区分 = Conv取引区分(a取引区分)
        残り = a執行
        ' Conversion to half-width lets labels such as "IOC指" match input given in full-width
        ' characters.
        a執行 = StrConv(Conv執行条件(a執行, True), vbNarrow)
        ' The converted order type is compared with OCO, IFD and IFDO further down. Any other
        ' value, including an empty one, leads to a normal, 逆指 or 逆指M order.
        a注文種別 = Conv注文種別(a注文種別)
        ' A missing price becomes 0, so the Str() calls that write price fields always get a
        ' number.
        If IsNothing(aValue) Then
            aValue = 0
        End If

        Try
            ' When the form is hidden, a full login runs first. ReturnCd 8 (error) from it, and any
            ' other code but 1 (-1 or -2), stops with -2.
            If Form.Visible = False Then
                DebugPrint("ClassNeoTradeE::OrderEntryT R:002", "Log.txt")
                ' LoginT leaves its outcome in ReturnCd, which is read right after. Only 1 lets
                ' the order continue.
                Await LoginT()
                If ReturnCd = 8 Then
                    result = -2
                    GoTo FINISH
                ElseIf ReturnCd <> 1 Then
                    result = -2
                    GoTo FINISH
                End If
                ' The pause after login gives the home page time to settle before the menu image
                ' is clicked.
                Await Sleep(m_option_sleep)
            Else
                DebugPrint("ClassNeoTradeE::OrderEntryT R:003", "Log.txt")
                ' A body containing global_menu counts as the logged-in page, and nothing is
                ' clicked. Otherwise a page still under the webbroker3 path is sent home through
                ' the ホーム image and must then show 最終ログイン日時. Any other page triggers a fresh
                ' login.
                If CompareHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"), "global_menu") Then
                Else
                    ' The page source is matched without regard to case, so a differently cased
                    ' address on the broker's site still counts as being on the site.
                    If InStr(view2.CoreWebView2.Source, "https://snt01.sbineotrade.jp/webbroker3", CompareMethod.Text) > 0 Then
                        Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""ホーム""]');e=e.parentElement;" +
                                    "var evt = document.createEvent('MouseEvents');" +
                                    "evt.initEvent('click', false, true);" +
                                    "e.dispatchEvent(evt);")
                        ' The home page is taken as loaded once 最終ログイン日時 appears. ReturnCd 8 or 9
                        ' from this wait ends the order with -2 and no message box.
                        Await EdgeComplete("最終ログイン日時", 0, 0)
                        If ReturnCd = 8 Then
                            result = -2
                            GoTo FINISH
                        ElseIf ReturnCd = 9 Then
                            result = -2
                            GoTo FINISH
                        End If
                    Else
                        ' A page outside the broker's site cannot be sent home by clicking, so a
                        ' full login runs instead.
                        Await LoginT()
                        If ReturnCd = 8 Then
                            result = -2
                            GoTo FINISH
                        ElseIf ReturnCd <> 1 Then
                            result = -2
                            GoTo FINISH
                        End If
                        Await Sleep(m_option_sleep)
                    End If
                End If
            End If
            ' mode is the prefix of every form field name used below, for example eq_pdcd or
            ' mr_odqt.
            If a取引区分 = "現物" Then
                ' eq is used in every cash-order field name below, for example eq_odqt for the
                ' quantity.
                mode = "eq"
            Else
                ' mr covers 制度, 無期限 and any other converted value that is not 現物.
                mode = "mr"
            End If
            ' Cash orders start from 買付注文 and margin orders from 新規注文. Both wait for the idMIT
            ' element.
            If a取引区分 = "現物" Then
                DebugPrint("ClassNeoTradeE::OrderEntryT R:004-1", "Log.txt")
                '買付注文
                Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""買付注文""]');e=e.parentElement;" +
                            "var evt = document.createEvent('MouseEvents');" +
                            "evt.initEvent('click', false, true);" +
                            "e.dispatchEvent(evt);")
                ' The order form is taken as loaded once idMIT appears in the page.
                Await EdgeComplete("idMIT", 0, 0)
                Await Sleep(m_option_sleep)
            Else
                DebugPrint("ClassNeoTradeE::OrderEntryT R:004-2", "Log.txt")
                '空売り注文
                Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""新規注文""]');e=e.parentElement;" +
                            "var evt = document.createEvent('MouseEvents');" +
                            "evt.initEvent('click', false, true);" +
                            "e.dispatchEvent(evt);")
                Await EdgeComplete("idMIT", 0, 0)
                Await Sleep(m_option_sleep)
            End If

            ' ClearCache runs between the menu wait and the ReturnCd test. The test therefore
            ' reads whatever ReturnCd holds once ClearCache has returned.
            Call ClearCache(aキャッシュクリア)
            '注文メニューへ
            If ReturnCd = 8 Then
                ' Check_ErrorDisplay fills errmess from the page. When ReturnCd is 8 but errmess
                ' comes back empty, nothing stops here and the flow goes on to enter the stock
                ' code.
                Await Check_ErrorDisplay()
                If errmess <> "" Then
                    If InStr(errmess, "バッチ処理中のため", CompareMethod.Text) > 0 Then
                        mess = "失敗(バッチ処理中)"

                    Else
                        mess = "失敗(" & errmess & ")"
                    End If
                    ' A batch or maintenance display ends the whole run with -2, not just this
                    ' order, and the critical message box is shown.
                    result = -2
                    ' &H40000 is the Windows top-most message box flag, so the alert stays above
                    ' other windows.
                    DebugMsgBox("注文メニューに移動できません。メンテナンス時間の可能性があります。処理を中断します。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    GoTo FINISH
                End If
            ElseIf ReturnCd = 9 Then
                ' A timeout while opening the order screen also returns -2, but without a message
                ' box.
                result = -2
                mess = "TimeOut(注文画面表示)"
                GoTo FINISH
            End If

            DebugPrint("ClassNeoTradeE::OrderEntryT R:005-1", "Log.txt")
            ' The stock code is written into the code field for the current mode, for example
            ' eq_pdcd for a cash order, before the price is refreshed.
            Await view2.ExecuteScriptAsync("document.getElementsByName('" + mode + "_pdcd')[0].value='" + aCode + "';")
            ' Clicking 時価更新 reloads the form for the entered code. The restriction texts checked
            ' below appear only on this reloaded page.
            Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""時価更新""]');e=e.parentElement;" +
                        "var evt = document.createEvent('MouseEvents');" +
                        "evt.initEvent('click', false, true);" +
                        "e.dispatchEvent(evt);")
            ' This wait passes 15000 as its second argument, unlike the other waits. ReturnCd is
            ' not tested afterwards, so the page text checks decide what happens next.
            Await EdgeComplete("copyright", 15000, 0)
            Await Sleep(m_option_sleep)
            ' html is the body's outerHTML after ConvHTML. Every check below is a substring search
            ' with InStr, where 0 means the text is absent.
            html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))

            ' These texts are checked before any order field is filled. Stock-level restrictions
            ' (売り禁, 規制, 制度信用不可) return 0, unlisted or unsupported stocks return -1, and outside
            ' hours returns -2.
            If InStr(html, "非取扱銘柄エラー", CompareMethod.Text) <> 0 Then
                result = -1
                mess = "失敗(非取扱銘柄)"
                GoTo FINISH
            End If
            If InStr(html, "上場されておりません", CompareMethod.Text) <> 0 Then
                result = -1
                mess = "失敗(上場されてない)"
                GoTo FINISH
            End If
            ' A stock with no preferred market configured is treated as a bad input for this order
            ' and returns -1, not a stop.
            If InStr(html, "優先市場が", CompareMethod.Text) <> 0 Then
                result = -1
                mess = "失敗(市場の設定無し)"
                GoTo FINISH
            End If
            If InStr(html, "受付時間外", CompareMethod.Text) <> 0 Then
                result = -2
                DebugMsgBox("受付時間外です。", MsgBoxStyle.Exclamation, "")
                mess = "失敗(受付時間外)"
                GoTo FINISH
            End If
            ' Stock-level refusals such as this one return 0, which keeps them apart from input
            ' errors (-1) and stop conditions (-2).
            If InStr(html, "この銘柄は売建ができません", CompareMethod.Text) <> 0 Then
                result = 0
                mess = "失敗(売り禁)"
                GoTo FINISH
            End If
            If InStr(html, "現在当社規制により取引が制限されています", CompareMethod.Text) <> 0 Then
                result = 0
                mess = "失敗(規制銘柄)"
                GoTo FINISH
            End If
            If InStr(html, "この銘柄は制度信用の選択ができません", CompareMethod.Text) <> 0 Then
                result = 0
                mess = "失敗(制度信用不可)"
                GoTo FINISH
            End If
            If InStr(html, "現在当社ではお取扱しておりません", CompareMethod.Text) <> 0 Then
                result = -1
                mess = "失敗(取り扱い無し)"
                GoTo FINISH
            End If
            If InStr(html, "この銘柄は、信用取引ではお取引いただけません", CompareMethod.Text) <> 0 Then
                result = -1
                mess = "失敗(信用取引不可)"
                GoTo FINISH
            End If

            ' Any other error display at this point returns 0, with the page text in mess.
            Await Check_ErrorDisplay()
            ' This catches any error display the listed texts did not match. The order fails with
            ' 0 before any quantity or price is typed.
            If errmess <> "" Then
                mess = "失敗(" & errmess & ")"
                result = 0
                GoTo FINISH

            End If

            ' Limit adjustment reads the page's plain text. 制限値幅 is taken from the text after 制限値幅
            ' up to 円, and 指値範囲 from the text after ～ up to 円. Both cutoff calls start at position
            ' thz. The defaults 0 and 999999999 stay in place when a piece is not numeric.
            If m_option_指値自動調整 Then
                ' 制限値幅 is local to the adjustment branch. It keeps its default of 0 when the page
                ' shows no numeric value after 制限値幅.
                Dim 制限値幅 As Double
                制限値幅 = 0
                指値範囲 = 999999999
                ' ExecuteScriptAsync returns the text as a JSON string. Tabs arrive as the two
                ' characters backslash and t, and the whole value is wrapped in double quotes,
                ' which is why both are stripped below.
                txt = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                ' When 制限値幅 is present, thz points at its first occurrence, so the ～ search below
                ' looks for the price range from there and not from earlier text on the page.
                thz = InStr(txt, "制限値幅", CompareMethod.Text)
                指値範囲dmy = Replace(cutoff(txt, "制限値幅", "円", thz, 0, 0), "\t", "", , , CompareMethod.Text)

                末尾 = Right(指値範囲dmy, 1)
                指値範囲dmy = Replace(指値範囲dmy, 末尾, "", , , CompareMethod.Text)
                指値範囲dmy = Trim(Trimz(指値範囲dmy))
                指値範囲dmy = Replace(指値範囲dmy, ",", "", , , CompareMethod.Text)
                指値範囲dmy = Replace(指値範囲dmy, """", "", , , CompareMethod.Text)
                ' Commas and quote marks are removed before the numeric test, so a value shown as
                ' 1,600 is read as 1600.
                If IsNumeric(指値範囲dmy) Then
                    制限値幅 = CDbl(指値範囲dmy)
                End If

                指値範囲dmy = cutoff(txt, "～", "円", thz, 0, 0)
                指値範囲dmy = Replace(指値範囲dmy, 末尾, "", , , CompareMethod.Text)
                指値範囲dmy = Trim(Trimz(指値範囲dmy))
                指値範囲dmy = Replace(指値範囲dmy, ",", "", , , CompareMethod.Text)
                指値範囲dmy = Replace(指値範囲dmy, """", "", , , CompareMethod.Text)
                ' The ～ piece is cleaned the same way, using the 末尾 character taken from the 制限値幅
                ' piece. Only a numeric result replaces the 999999999 default.
                If IsNumeric(指値範囲dmy) Then
                    指値範囲 = CDbl(指値範囲dmy)
                End If
                ' Only executions that carry a limit price are adjusted. 逆指 goes through the
                ' routine that also takes the post-trigger limit, and market executions are left
                ' unchanged.
                Select Case a執行
                    ' Every execution in this list carries a limit price, so the adjustment gets
                    ' the page's price range and limit width together with aValue, a執行 and aNum.
                    Case "指値", "寄指", "引指", "指成", "不成", "IOC指"
                        指値自動調整(aValue, a執行, aNum, 指値範囲, 制限値幅)
                    ' 逆指 is adjusted separately because it carries both a trigger price and a
                    ' post-trigger limit.
                    Case "逆指"
                        逆指値自動調整(aValue, a逆指値発動後指値, a執行, aNum, 指値範囲, 制限値幅)
                End Select

                ' When OCO自動調整 returns an execution in time2, that single execution replaces the
                ' OCO. 注文種別 is cleared, so the normal-order path below is taken.
                If a注文種別 = "OCO" Then
                    ' time2 is cleared first so that only a value set during this call can replace
                    ' the OCO with a single execution.
                    time2 = ""
                    Call OCO自動調整(a子1Value, a子2Value, a子2逆指値発動後指値, time2, aNum, 指値範囲, 制限値幅)
                    If time2 <> "" Then
                        a執行 = time2
                        ' Once 注文種別 is cleared, the OCO child check and the OCO section below are
                        ' skipped, and the order type is chosen from a執行 alone.
                        a注文種別 = ""
                    End If
                End If

            End If

            DebugPrint("ClassNeoTradeE::OrderEntryT R:005-2", "Log.txt")
            '一般と制度の入力を確認してから数量入力を行わないとエラーとなる。そのため、一般制度選択を先に行ってから数量を入力している。
            If a取引区分 <> "現物" Then
                ' For margin orders, a positive aNum selects idradio1-0 for 制度 or idradio1-1 for
                ' 無期限. A negative aNum selects idradio2-2 for 制度, and 無期限 is rejected with -1.
                If aNum > 0 Then
                    ' 制度 and 無期限 select different radios for a buy. Any other margin value selects
                    ' none and goes on to the quantity.
                    If a取引区分 = "制度" Then
                        Await view2.ExecuteScriptAsync("e=document.getElementById('idradio1-0');" +
                               "var evt = document.createEvent('MouseEvents');" +
                               "evt.initEvent('click', false, true);" +
                               "e.dispatchEvent(evt);")
                    ElseIf a取引区分 = "無期限" Then
                        Await view2.ExecuteScriptAsync("e=document.getElementById('idradio1-1');" +
                               "var evt = document.createEvent('MouseEvents');" +
                               "evt.initEvent('click', false, true);" +
                               "e.dispatchEvent(evt);")
                    End If
                Else
                    ' For a sell, only 制度 has a radio. 無期限 is refused below, and any other value
                    ' selects nothing.
                    If a取引区分 = "制度" Then
                        Await view2.ExecuteScriptAsync("e=document.getElementById('idradio2-2');" +
                                "var evt = document.createEvent('MouseEvents');" +
                                "evt.initEvent('click', false, true);" +
                                "e.dispatchEvent(evt);")
                    ElseIf a取引区分 = "無期限" Then
                        ' A 無期限 sell stops here, before the quantity or any price is written.
                        mess = "失敗(一般売建不可)"
                        result = -1
                        GoTo FINISH
                    End If
                End If
            End If

            DebugPrint("ClassNeoTradeE::OrderEntryT R:006", "Log.txt")
            ' Str puts a leading space before positive numbers, and Trim removes it before the
            ' quantity is written.
            Await view2.ExecuteScriptAsync("document.getElementsByName('" + mode + "_odqt')[0].value='" + Trim(Str(Math.Abs(aNum))) + "';")
            ' OCO child 1 may only be 指値 or 不成. This is checked before the order type is clicked.
            If a注文種別 = "OCO" Then
                DebugPrint("ClassNeoTradeE::OrderEntryT R:009", "Log.txt")

                ' Both tests must fail to reject, so child 1 is accepted when it is 指値 or 不成. For
                ' example, 逆指 stops with -1 before the OCO element is clicked.
                If a子1執行 <> "指値" Then
                    If a子1執行 <> "不成" Then
                        mess = "失敗(子1執行が指値/不成以外)"
                        result = -1
                        GoTo FINISH
                    End If
                End If
            End If

            ' Option Compare Text already makes these comparisons case-insensitive. Order type
            ' takes precedence over execution. Without OCO, IFD or IFDO, 逆指 selects UseStop, 逆指M
            ' selects UseMIT, and anything else selects UseLimit.
            If LCase(a注文種別) = "oco" Then
                ' msg picks the branch of the Select Case below, and typeId is the id of the page
                ' element that opens that order type's section.
                msg = "OCO注文"
                typeId = "UseOCO"
            ElseIf LCase(a注文種別) = "ifd" Then
                msg = "IFD注文"
                typeId = "UseIFD"
            ElseIf LCase(a注文種別) = "ifdo" Then
                msg = "IFDO注文"
                typeId = "UseIFDO"
            Else
                ' a執行 has already been converted to half-width, so 逆指 and 逆指M are matched against
                ' the converted value.
                If a執行 = "逆指" Then
                    msg = "逆指値S"
                    typeId = "UseStop"

                ElseIf a執行 = "逆指M" Then
                    msg = "逆指値M"
                    typeId = "UseMIT"

                Else
                    msg = "通常注文"
                    typeId = "UseLimit"
                End If
            End If

            ' Clicking the typeId element opens that order type's section, and the pause comes
            ' before its fields are filled.
            Await view2.ExecuteScriptAsync("e=document.getElementById('" + typeId + "');" +
                                           "var evt = document.createEvent('MouseEvents');" +
                                           "evt.initEvent('click', false, true);" +
                                           "e.dispatchEvent(evt);")
            Await Sleep(m_option_sleep)

            DebugPrint("ClassNeoTradeE::OrderEntryT R:007", "Log.txt")
            ' Normal orders use three-digit execution codes. For the 引成, 引指 and 不成 groups, 強制 in
            ' the raw input gives 040, 041 or 071, and its absence gives 140, 141 or 271. For
            ' example, 引指 without 強制 sends "141". An execution not listed here leaves time1 empty
            ' for SetEcopLimitAsync.
            Select Case msg
                Case "通常注文"
                    ' time1 is cleared so that an execution not in this list sends an empty code,
                    ' never a value from an earlier order.
                    time1 = ""
                    Select Case a執行
                        Case "成行"
                            time1 = "010"
                        Case "寄成"
                            time1 = "030"
                        Case "引成", "大引成"
                            ' InStr returns the position of 強制 in the raw input, or 0. In this If
                            ' any non-zero position counts as True, so for example 引成強制 gives 040
                            ' and plain 引成 gives 140.
                            If InStr(残り, "強制", CompareMethod.Text) Then
                                time1 = "040"
                            Else
                                time1 = "140"
                            End If
                        Case "IOC成"
                            time1 = "090"
                        Case "指値"
                            time1 = "011"
                        Case "寄指"
                            time1 = "031"
                        Case "引指", "大引指"
                            If InStr(残り, "強制", CompareMethod.Text) Then
                                time1 = "041"
                            Else
                                time1 = "141"
                            End If
                        Case "不成", "大不成", "指成"
                            If InStr(残り, "強制", CompareMethod.Text) Then
                                time1 = "071"
                            Else
                                time1 = "271"
                            End If
                        Case "IOC指"
                            time1 = "081"


                    End Select
                    ' The converted a執行, not the raw 残り, is passed on with the code, together with
                    ' mode and the caller's name.
                    Await SetEcopLimitAsync(mode, time1, a執行, "OrderEntryT")
                    ' Only executions with a limit price write {mode}_lpr_limit. Market executions
                    ' leave it untouched.
                    If a執行 = "指値" Or a執行 = "寄指" Or a執行 = "引指" Or a執行 = "大引指" Or a執行 = "不成" Or a執行 = "大不成" Or a執行 = "指成" Or a執行 = "IOC指" Then
                        ' The field written is the limit price of the current mode, for example
                        ' eq_lpr_limit for a cash order.
                        Await view2.ExecuteScriptAsync("document.getElementsByName('" + mode + "_lpr_limit')[0].value='" + trimx(Str(aValue), 0) + "';")
                    End If

                Case "逆指値S"
                    DebugPrint("ClassNeoTradeE::OrderEntryT R:008", "Log.txt")
                    ' For a 逆指 order aValue is the trigger price. It goes into _sodcpr_stop, not
                    ' into the limit field used by normal orders.
                    Await view2.ExecuteScriptAsync("document.getElementsByName('" + mode + "_sodcpr_stop')[0].value='" + trimx(Str(aValue), 0) + "';")
                    ' A post-trigger limit above 0 picks the second radio and writes that price.
                    ' Otherwise the first radio is chosen.
                    If (Not IsNothing(a逆指値発動後指値)) And (a逆指値発動後指値 > 0) Then
                        Await view2.ExecuteScriptAsync("e=document.getElementsByName('" + mode + "_ecop_stop')[1];" +
                                                        "var evt = document.createEvent('MouseEvents');" +
                                                        "evt.initEvent('click', false, true);" +
                                                        "e.dispatchEvent(evt);")
                        Await view2.ExecuteScriptAsync("document.getElementsByName('" + mode + "_lpr_stop')[0].value='" + trimx(Str(a逆指値発動後指値), 0) + "';")
                    Else
                        Await view2.ExecuteScriptAsync("e=document.getElementsByName('" + mode + "_ecop_stop')[0];" +
                                                        "var evt = document.createEvent('MouseEvents');" +
                                                        "evt.initEvent('click', false, true);" +
                                                        "e.dispatchEvent(evt);")
                    End If


                ' 逆指M follows the same steps as 逆指, with the _mit fields in place of the _stop
                ' fields.
                Case "逆指値M"
                    DebugPrint("ClassNeoTradeE::OrderEntryT R:008", "Log.txt")
                    Await view2.ExecuteScriptAsync("document.getElementsByName('" + mode + "_sodcpr_mit')[0].value='" + trimx(Str(aValue), 0) + "';")
                    ' And does not short-circuit, so the comparison with 0 is also evaluated when
                    ' the value is Nothing. In that late-bound comparison, Nothing counts as 0, so
                    ' the test gives False and the first radio is chosen.
                    If (Not IsNothing(a逆指値発動後指値)) And (a逆指値発動後指値 > 0) Then
                        Await view2.ExecuteScriptAsync("e=document.getElementsByName('" + mode + "_ecop_mit')[1];" +
                                                        "var evt = document.createEvent('MouseEvents');" +
                                                        "evt.initEvent('click', false, true);" +
                                                        "e.dispatchEvent(evt);")
                        Await view2.ExecuteScriptAsync("document.getElementsByName('" + mode + "_lpr_mit')[0].value='" + trimx(Str(a逆指値発動後指値), 0) + "';")
                    Else
                        Await view2.ExecuteScriptAsync("e=document.getElementsByName('" + mode + "_ecop_mit')[0];" +
                                                        "var evt = document.createEvent('MouseEvents');" +
                                                        "evt.initEvent('click', false, true);" +
                                                        "e.dispatchEvent(evt);")
                    End If


                Case "OCO注文"
                    DebugPrint("ClassNeoTradeE::OrderEntryT R:010", "Log.txt")
                    ' In an OCO, child 1 指値 picks the first _ecop_oco radio and 不成 the second. The
                    ' child 1 price goes to _lpr_wlimit and the child 2 trigger to _wodcpr_oco.
                    If a子1執行 = "指値" Then
                        Await view2.ExecuteScriptAsync("e=document.getElementsByName('" + mode + "_ecop_oco')[0];" +
                                                       "var evt = document.createEvent('MouseEvents');" +
                                                       "evt.initEvent('click', false, true);" +
                                                       "e.dispatchEvent(evt);")

                    ElseIf a子1執行 = "不成" Then

                        ' Choosing 不成 for child 1 matters again later, because an OCO with a 不成
                        ' child cannot take an order deadline.
                        Await view2.ExecuteScriptAsync("e=document.getElementsByName('" + mode + "_ecop_oco')[1];" +
                                                       "var evt = document.createEvent('MouseEvents');" +
                                                       "evt.initEvent('click', false, true);" +
                                                       "e.dispatchEvent(evt);")
                    Else
                        mess = "失敗(子1執行が指値/不成以外)"
                        result = -1
                        GoTo FINISH
                    End If
                    ' The child 1 limit price and the child 2 trigger price are written after the
                    ' child 1 radio, so the fields of the chosen mode receive them.
                    Await view2.ExecuteScriptAsync("document.getElementsByName('" + mode + "_lpr_wlimit')[0].value='" + trimx(Str(a子1Value), 0) + "';")
                    Await view2.ExecuteScriptAsync("document.getElementsByName('" + mode + "_wodcpr_oco')[0].value='" + trimx(Str(a子2Value), 0) + "';")
                    ' A child 2 post-trigger limit is used only when it is numeric and above 0.
                    ' Otherwise the first _wecop_oco radio is chosen.
                    If IsNumeric(a子2逆指値発動後指値) Then
                        If 0 < a子2逆指値発動後指値 Then
                            Await view2.ExecuteScriptAsync("e=document.getElementsByName('" + mode + "_wecop_oco')[1];" +
                                                           "var evt = document.createEvent('MouseEvents');" +
                                                           "evt.initEvent('click', false, true);" +
                                                           "e.dispatchEvent(evt);")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('" + mode + "_wpr_oco')[0].value='" + trimx(Str(a子2逆指値発動後指値), 0) + "';")
                        Else
                            Await view2.ExecuteScriptAsync("e=document.getElementsByName('" + mode + "_wecop_oco')[0];" +
                                                           "var evt = document.createEvent('MouseEvents');" +
                                                           "evt.initEvent('click', false, true);" +
                                                           "e.dispatchEvent(evt);")

                        End If
                    Else
                        Await view2.ExecuteScriptAsync("e=document.getElementsByName('" + mode + "_wecop_oco')[0];" +
                                                           "var evt = document.createEvent('MouseEvents');" +
                                                           "evt.initEvent('click', false, true);" +
                                                           "e.dispatchEvent(evt);")

                    End If
                ' IFD uses two-digit codes without the 強制 distinction, set directly as the value
                ' of {mode}_ecop_ifd.
                Case "IFD注文"
                    DebugPrint("ClassNeoTradeE::OrderEntryT R:011", "Log.txt")
                    Dim 執行 As String
                    ' IFD uses two-digit codes. For example, 指値 gives 11 here but 011 as a normal
                    ' order. Only the executions listed here get a code, and any other leaves
                    ' time1 empty, which is what gets written to the field.
                    time1 = ""
                    Select Case a執行
                        Case "成行"
                            time1 = "10"
                        Case "寄成"
                            time1 = "30"
                        Case "引成"
                            time1 = "40"
                        Case "指値"
                            time1 = "11"
                        Case "寄指"
                            time1 = "31"
                        Case "引指"
                            time1 = "41"
                        Case "不成"
                            time1 = "71"
                        Case "指成"
                            time1 = "71"
                        Case "IOC成行", "IOC成"
                            time1 = "80"
                        Case "IOC指"
                            time1 = "81"
                    End Select
                    ' The parent code is set directly as the field's value, not by clicking a
                    ' radio as the normal-order path does through SetEcopLimitAsync.
                    Await view2.ExecuteScriptAsync("e=document.getElementById('" + mode + "_ecop_ifd').value='" + time1 + "';")
                    ' The parent limit price is written only for executions that carry a limit.
                    ' Market executions leave _lpr_ifd untouched.
                    If a執行 = "指値" Or a執行 = "寄指" Or a執行 = "引指" Or a執行 = "不成" Or a執行 = "指成" Or a執行 = "IOC指" Then
                        Await view2.ExecuteScriptAsync("document.getElementById('" + mode + "_lpr_ifd').value='" + trimx(Str(aValue), 0) + "';")
                    End If


                    ' For a 逆指 parent, clicking _ecop_ifd1 switches the parent to its stop form,
                    ' and aValue becomes the trigger price in _sodcpr_ifd.
                    If a執行 = "逆指" Then
                        Await view2.ExecuteScriptAsync("e=document.getElementById('" + mode + "_ecop_ifd1');" +
                                                       "var evt = document.createEvent('MouseEvents');" +
                                                       "evt.initEvent('click', false, true);" +
                                                       "e.dispatchEvent(evt);")
                        Await view2.ExecuteScriptAsync("document.getElementById('" + mode + "_sodcpr_ifd').value='" + trimx(Str(aValue), 0) + "';")
                        If (Not IsNothing(a逆指値発動後指値)) And (a逆指値発動後指値 > 0) Then
                            Await view2.ExecuteScriptAsync("e=document.getElementsByName('" + mode + "_ecop_s_ifd')[1];" +
                                                           "var evt = document.createEvent('MouseEvents');" +
                                                           "evt.initEvent('click', false, true);" +
                                                           "e.dispatchEvent(evt);")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('" + mode + "_lpr_s_ifd')[0].value='" + trimx(Str(a逆指値発動後指値), 0) + "';")
                        Else
                            Await view2.ExecuteScriptAsync("e=document.getElementsByName('" + mode + "_ecop_s_ifd')[0];" +
                                                           "var evt = document.createEvent('MouseEvents');" +
                                                           "evt.initEvent('click', false, true);" +
                                                           "e.dispatchEvent(evt);")
                        End If

                    End If
                    執行 = CStr(a子1執行).Replace("値幅", "")
                    ' 執行 is a子1執行 with 値幅 removed, so 値幅指値 and 指値 both map to 11. time2 is cleared
                    ' so that an unmapped child writes an empty code.
                    time2 = ""
                    Select Case 執行
                        Case "成行"
                            time2 = "10"
                        Case "寄成"
                            time2 = "30"
                        Case "引成"
                            time2 = "40"
                        Case "指値"
                            time2 = "11"
                        Case "寄指"
                            time2 = "31"
                        Case "引指"
                            time2 = "41"
                        Case "不成"
                            time2 = "71"
                        Case "指成"
                            time2 = "71"
                        Case "IOC成行", "IOC成"
                            time1 = "80"
                        Case "IOC指"
                            time1 = "81"


                    End Select
                    DebugPrint("ClassNeoTradeE::OrderEntryT R:014", "Log.txt")
                    ' A plain child limit selects the first _lpr_ifd_c_r radio and writes a子1Value
                    ' as a price into _lpr_ifd_c.
                    If (a子1執行 = "指値") Or (a子1執行 = "寄指") Or (a子1執行 = "引指") Or (a子1執行 = "不成") Or (a子1執行 = "指成") Then
                        Await view2.ExecuteScriptAsync("document.getElementById('" + mode + "_ecop_ifd_c').value='" + time2 + "';")
                        Await view2.ExecuteScriptAsync("e=document.getElementsByName('" + mode + "_lpr_ifd_c_r')[0];" +
                                                   "var evt = document.createEvent('MouseEvents');" +
                                                   "evt.initEvent('click', false, true);" +
                                                   "e.dispatchEvent(evt);")
                        Await view2.ExecuteScriptAsync("document.getElementById('" + mode + "_lpr_ifd_c').value='" + trimx(Str(a子1Value), 0) + "';")
                    ElseIf (a子1執行 = "値幅指値") Or (a子1執行 = "値幅寄指") Or (a子1執行 = "値幅引指") Or (a子1執行 = "値幅不成") Or (a子1執行 = "値幅指成") Then
                        ' The 値幅 forms select the second _lpr_ifd_c_r radio. In that form,
                        ' a子1Value is a width that goes into _lpr_ifd_pav1, not a price.
                        Await view2.ExecuteScriptAsync("document.getElementById('" + mode + "_ecop_ifd_c').value='" + time2 + "';")
                        Await view2.ExecuteScriptAsync("e=document.getElementsByName('" + mode + "_lpr_ifd_c_r')[1];" +
                                                   "var evt = document.createEvent('MouseEvents');" +
                                                   "evt.initEvent('click', false, true);" +
                                                   "e.dispatchEvent(evt);")
                        ' A width of 0 or less ends the order with -1 after the radio has been
                        ' clicked but before anything is submitted.
                        If a子1Value <= 0 Then
                            DebugPrint("ClassNeoTradeE::OrderEntryT R:014-1", "Log.txt")
                            result = -1
                            mess = "失敗(子1指値が不正)"
                            GoTo FINISH
                        End If
                        Await view2.ExecuteScriptAsync("document.getElementById('" + mode + "_lpr_ifd_pav1').value='" + trimx(a子1Value, 0) + "';")
                    ElseIf a子1執行 = "逆指" Then
                        ' A 逆指 child clicks _ecop_ifd_c1 for the stop form and writes a子1Value as
                        ' its trigger price.
                        Await view2.ExecuteScriptAsync("e=document.getElementById('" + mode + "_ecop_ifd_c1');" +
                                                       "var evt = document.createEvent('MouseEvents');" +
                                                       "evt.initEvent('click', false, true);" +
                                                       "e.dispatchEvent(evt);")
                        Await view2.ExecuteScriptAsync("document.getElementById('" + mode + "_sodcpr_ifd_c').value='" + trimx(Str(a子1Value), 0) + "';")

                        ' The child's post-trigger limit is used only when it is numeric and above
                        ' 0. Otherwise the first _ecop_s_ifd_c radio is chosen.
                        If (IsNumeric(a子1逆指値発動後指値)) And (0 < a子1逆指値発動後指値) Then
                            Await view2.ExecuteScriptAsync("e=document.getElementsByName('" + mode + "_ecop_s_ifd_c')[1];" +
                                                           "var evt = document.createEvent('MouseEvents');" +
                                                           "evt.initEvent('click', false, true);" +
                                                           "e.dispatchEvent(evt);")
                            Await view2.ExecuteScriptAsync("document.getElementById('" + mode + "_lpr_s_ifd_c').value='" + trimx(Str(a子1逆指値発動後指値), 0) + "';")

                        Else
                            Await view2.ExecuteScriptAsync("e=document.getElementsByName('" + mode + "_ecop_s_ifd_c')[0];" +
                                                               "var evt = document.createEvent('MouseEvents');" +
                                                               "evt.initEvent('click', false, true);" +
                                                               "e.dispatchEvent(evt);")


                        End If
                    End If

                ' IFDO child 1 accepts only 指値 or 不成, with or without the 値幅 prefix. Any other
                ' value writes none of the child fields.
                Case "IFDO注文"
                    ' The IFDO parent uses the same two-digit codes as the IFD parent. Only the
                    ' child section differs.
                    DebugPrint("ClassNeoTradeE::OrderEntryT R:012", "Log.txt")
                    Dim 執行 As String
                    time1 = ""
                    Select Case a執行
                        Case "成行"
                            time1 = "10"
                        Case "寄成"
                            time1 = "30"
                        Case "引成"
                            time1 = "40"
                        Case "指値"
                            time1 = "11"
                        Case "寄指"
                            time1 = "31"
                        Case "引指"
                            time1 = "41"
                        Case "不成"
                            time1 = "71"
                        Case "指成"
                            time1 = "71"
                        Case "IOC成行", "IOC成"
                            time1 = "80"
                        Case "IOC指"
                            time1 = "81"
                    End Select
                    Await view2.ExecuteScriptAsync("document.getElementById('" + mode + "_ecop_ifd').value='" + time1 + "';")

                    ' Unlike the IFD branch, the parent limit and the 逆指 stop form are exclusive
                    ' here, tested as If and ElseIf on the same a執行.
                    If (a執行 = "指値") Or (a執行 = "寄指") Or (a執行 = "引指") Or (a執行 = "不成") Or (a執行 = "指成") Or (a執行 = "IOC指") Then
                        Await view2.ExecuteScriptAsync("document.getElementById('" + mode + "_lpr_ifd').value='" + trimx(Str(aValue), 0) + "';")

                    ElseIf a執行 = "逆指" Then
                        Await view2.ExecuteScriptAsync("e=document.getElementById('" + mode + "_ecop_ifd1');" +
                                                       "var evt = document.createEvent('MouseEvents');" +
                                                       "evt.initEvent('click', false, true);" +
                                                       "e.dispatchEvent(evt);")


                        Await view2.ExecuteScriptAsync("document.getElementById('" + mode + "_sodcpr_ifd').value='" + trimx(Str(aValue), 0) + "';")

                        If (Not IsNothing(a逆指値発動後指値)) And (a逆指値発動後指値 > 0) Then
                            Await view2.ExecuteScriptAsync("e=document.getElementsByName('" + mode + "_ecop_s_ifd')[1];" +
                                                       "var evt = document.createEvent('MouseEvents');" +
                                                       "evt.initEvent('click', false, true);" +
                                                       "e.dispatchEvent(evt);")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('" + mode + "_lpr_s_ifd')[0].value='" + trimx(Str(a逆指値発動後指値), 0) + "';")
                        Else
                            Await view2.ExecuteScriptAsync("e=document.getElementsByName('" + mode + "_ecop_s_ifd')[0];" +
                                               "var evt = document.createEvent('MouseEvents');" +
                                               "evt.initEvent('click', false, true);" +
                                               "e.dispatchEvent(evt);")
                        End If
                    End If
                    執行 = CStr(a子1執行).Replace("値幅", "")
                    time2 = ""
                    ' Only 指値 and 不成 give an IFDO child code. For example, 値幅不成 becomes 不成 and
                    ' maps to 71.
                    Select Case 執行
                        Case "指値"
                            time2 = "11"
                        Case "不成"
                            time2 = "71"

                    End Select
                    ' In the plain form, the child 1 price goes to _lpr_ifdo and the child 2
                    ' trigger to _wodcpr_ifdo.
                    If (a子1執行 = "指値") Or (a子1執行 = "不成") Then
                        Await view2.ExecuteScriptAsync("document.getElementById('" + mode + "_ecop_ifdo').value='" + time2 + "';")

                        Await view2.ExecuteScriptAsync("e=document.getElementById('" + mode + "_lpr_ifdo_r');" +
                                                       "var evt = document.createEvent('MouseEvents');" +
                                                       "evt.initEvent('click', false, true);" +
                                                       "e.dispatchEvent(evt);")
                        Await view2.ExecuteScriptAsync("document.getElementById('" + mode + "_lpr_ifdo').value='" + trimx(Str(a子1Value), 0) + "';")


                        Await view2.ExecuteScriptAsync("document.getElementById('" + mode + "_wodcpr_ifdo').value='" + trimx(Str(a子2Value), 0) + "';")
                        ' A child 2 post-trigger limit above 0 selects the second _wecop_ifdo
                        ' radio and writes that limit. Otherwise the first radio is chosen and no
                        ' limit is written.
                        If a子2逆指値発動後指値 > 0 Then
                            Await view2.ExecuteScriptAsync("e=document.getElementsByName('" + mode + "_wecop_ifdo')[1];" +
                                                           "var evt = document.createEvent('MouseEvents');" +
                                                           "evt.initEvent('click', false, true);" +
                                                           "e.dispatchEvent(evt);")
                            Await view2.ExecuteScriptAsync("document.getElementById('" + mode + "_wpr_ifdo').value='" + trimx(Str(a子2逆指値発動後指値), 0) + "';")

                        Else
                            Await view2.ExecuteScriptAsync("e=document.getElementsByName('" + mode + "_wecop_ifdo')[0];" +
                                                           "var evt = document.createEvent('MouseEvents');" +
                                                           "evt.initEvent('click', false, true);" +
                                                           "e.dispatchEvent(evt);")

                        End If

                    ElseIf (a子1執行 = "値幅指値") Or (a子1執行 = "値幅不成") Then
                        ' In the 値幅 form, the child 1 value goes to _lpr_ifdo_pav2 and the child 2
                        ' value to _lpr_ifdo_pav1.
                        Await view2.ExecuteScriptAsync("document.getElementById('" + mode + "_ecop_ifdo').value='" + time2 + "';")

                        ' This selects the second _lpr_ifdo_r radio by name, while the plain form
                        ' above clicks the element whose id is _lpr_ifdo_r.
                        Await view2.ExecuteScriptAsync("e=document.getElementsByName('" + mode + "_lpr_ifdo_r')[1];" +
                                                       "var evt = document.createEvent('MouseEvents');" +
                                                       "evt.initEvent('click', false, true);" +
                                                       "e.dispatchEvent(evt);")
                        Await view2.ExecuteScriptAsync("document.getElementById('" + mode + "_lpr_ifdo_pav2').value='" + trimx(Str(a子1Value), 0) + "';")


                        Await view2.ExecuteScriptAsync("document.getElementById('" + mode + "_lpr_ifdo_pav1').value='" + trimx(Str(a子2Value), 0) + "';")


                    End If

                Case Else
                    DebugPrint("ClassNeoTradeE::OrderEntryT R:013", "Log.txt")
                    result = -1
                    mess = "失敗(不正な執行)"
                    GoTo FINISH
            End Select

            '口座指定があればチェックを入れる(特定口座)
            DebugPrint("ClassNeoTradeE::OrderEntryT R:014", "Log.txt")
            ' With no account given, both _ttp_x radios are clicked in turn, so the first one ends
            ' up checked. 一般 needs a second _ttp_x element, and when only one exists the order
            ' stops with -1.
            If a口座 = "" Then
                Await view2.ExecuteScriptAsync("e=document.getElementsByName('" + mode + "_ttp_x')[1];" +
                                                "var evt = document.createEvent('MouseEvents');" +
                                                "evt.initEvent('click', false, true);" +
                                                "e.dispatchEvent(evt);")
                Await view2.ExecuteScriptAsync("e=document.getElementsByName('" + mode + "_ttp_x')[0];" +
                                                "var evt = document.createEvent('MouseEvents');" +
                                                "evt.initEvent('click', false, true);" +
                                                "e.dispatchEvent(evt);")
            ElseIf a口座 = "特定" Then
                ' 特定 selects the first _ttp_x radio, the same end state as an empty account.
                Await view2.ExecuteScriptAsync("e=document.getElementsByName('" + mode + "_ttp_x')[0];" +
                                                "var evt = document.createEvent('MouseEvents');" +
                                                "evt.initEvent('click', false, true);" +
                                                "e.dispatchEvent(evt);")
            ElseIf a口座 = "一般" Then
                ' ExecuteScriptAsync returns the length as JSON text such as "2", which CInt
                ' converts.
                If CInt(Await view2.ExecuteScriptAsync("document.getElementsByName('" + mode + "_ttp_x').length;")) = 1 Then
                    DebugPrint("ClassNeoTradeE::OrderEntryT R:020", "Log.txt")
                    result = -1
                    mess = "失敗(口座指定エラー)"
                    GoTo FINISH
                End If
                ' The second _ttp_x radio is clicked only after the page has been shown to have
                ' more than one.
                Await view2.ExecuteScriptAsync("e=document.getElementsByName('" + mode + "_ttp_x')[1];" +
                                                    "var evt = document.createEvent('MouseEvents');" +
                                                    "evt.initEvent('click', false, true);" +
                                                    "e.dispatchEvent(evt);")
            End If

            '注文期限設定があればセットする（特定の期限まで注文を継続したい場合は事前に当日中で注文してから期限を変更する） 
            DebugPrint("ClassNeoTradeE::OrderEntryT R:015", "Log.txt")
            ' An OCO with a 不成 child cannot take a deadline and is rejected before the date fields
            ' are touched. The deadline is entered by clicking date2 and writing idNormal_text3.
            If a注文期限 <> "" Then
                If (a注文種別 = "OCO") And (a子1執行 = "不成") Then
                    result = -1
                    mess = "失敗(注文期限設定不可注文)"
                    GoTo FINISH
                End If
                ' date2 switches the deadline to a chosen date. The date text is written after the
                ' click, so the field it goes into is the one that the click switches to.
                Await view2.ExecuteScriptAsync("e=document.getElementById('date2');" +
                                                "var evt = document.createEvent('MouseEvents');" +
                                                "evt.initEvent('click', false, true);" +
                                                "e.dispatchEvent(evt);")
                Await view2.ExecuteScriptAsync("document.getElementById('idNormal_text3').value='" & trimx(a注文期限, 0) & "';")
            End If

            DebugPrint("ClassNeoTradeE::OrderEntryT R:016", "Log.txt")

            ' Cash and margin pages use different confirm buttons.
            If a取引区分 = "現物" Then
                Await view2.ExecuteScriptAsync("e=document.getElementById('btnA_order_confirm');" +
                                                "var evt = document.createEvent('MouseEvents');" +
                                                "evt.initEvent('click', false, true);" +
                                                "e.dispatchEvent(evt);")
            Else
                Await view2.ExecuteScriptAsync("e=document.getElementById('confirm_button');" +
                                                "var evt = document.createEvent('MouseEvents');" +
                                                "evt.initEvent('click', false, true);" +
                                                "e.dispatchEvent(evt);")

            End If

            ' ReturnCd is not tested after this wait. Whether the confirmation page is usable is
            ' decided only by the text checks that follow.
            Await EdgeComplete("copyright", 0, 0)
            Await Sleep(m_option_sleep)
            ' The cache is cleared again after reaching the confirmation page, and it is cleared
            ' once more on every pass of the PIN loop.
            Call ClearCache(aキャッシュクリア)

            DebugPrint("ClassNeoTradeE::OrderEntryT R:017", "Log.txt")

            ' The confirmation page is scanned for the broker's rejection texts before the PIN
            ' step. The order has not been sent at this point.
            html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
            If InStr(html, "受付時間外", CompareMethod.Text) <> 0 Then
                result = -2
                mess = "失敗(受付時間外)"
                DebugMsgBox("受付時間外です。", MsgBoxStyle.Exclamation, "")

                GoTo FINISH
            End If
            If InStr(html, "現在当社ではお取扱しておりません", CompareMethod.Text) <> 0 Then
                result = -1
                mess = "失敗(取り扱い無し)"
                GoTo FINISH
            End If
            If InStr(html, "この銘柄は売建ができません", CompareMethod.Text) <> 0 Then
                result = 0
                mess = "失敗(売り禁)"
                GoTo FINISH
            End If
            ' This text means a 寄付, 引け, 不成 or IOC order was given a deadline other than the same
            ' day. It ends the order with -1.
            If InStr(html, "寄付/引け/不成/IOC注文の場合、有効期間で「当日中」以外を指定できません", CompareMethod.Text) <> 0 Then
                result = -1
                mess = "失敗(注文期限設定不可注文)"
                GoTo FINISH

            End If
            If InStr(html, "注文期限の指定が正しくありません", CompareMethod.Text) <> 0 Then
                result = -1
                mess = "失敗(注文期限不正)"
                GoTo FINISH
            End If
            ' A wrong trading unit returns -1, and the message notes that a stock split may be the
            ' cause.
            If InStr(html, "売買単位が正しくありません", CompareMethod.Text) <> 0 Then
                result = -1
                mess = "失敗(売買単位不正。分割の可能性有)"
                GoTo FINISH
            End If
            If InStr(html, "注文単価が値幅の範囲を超えています", CompareMethod.Text) <> 0 Then
                result = -1
                mess = "失敗(指値が制限値幅の範囲外)"
                GoTo FINISH
            End If
            If InStr(html, "注文単価の呼値が正しくありません", CompareMethod.Text) <> 0 Then
                result = -1
                mess = "失敗(注文単価の呼値不正)"
                GoTo FINISH
            End If
            If InStr(html, "注文株数を正しく入力してください", CompareMethod.Text) <> 0 Then
                result = -1
                mess = "失敗(株数が数字以外)"
                GoTo FINISH
            End If
            If InStr(html, "注文単価の文字数が不正です", CompareMethod.Text) <> 0 Then
                result = -1
                mess = "失敗(注文単価の文字数が不正)"
                GoTo FINISH
            End If
            If InStr(html, "逆指値用発注条件単価の文字数が不正です", CompareMethod.Text) <> 0 Then
                result = -1
                mess = "失敗(逆指値用発注条件単価の文字数が不正)"
                GoTo FINISH
            End If
            ' 余力不足 returns -2 when m_option_余力不足時中断 is set, and -1 otherwise.
            If InStr(html, "新規建余力が不足しています", CompareMethod.Text) <> 0 Then
                If m_option_余力不足時中断 = True Then
                    result = -2
                Else
                    result = -1
                End If

                mess = "失敗(余力不足)"
                GoTo FINISH
            End If
            If InStr(html, "注文期限の指定が正しくありません。", CompareMethod.Text) <> 0 Then
                result = -1
                mess = "失敗(注文期限の指定が正しくありません)"
                GoTo FINISH
            End If

            If InStr(html, "現在当社規制により取引が制限されています", CompareMethod.Text) <> 0 Then
                result = 0
                mess = "失敗(規制銘柄)"
                GoTo FINISH
            End If
            ' Both this text and the 一般(無期) text below are reported as 制度信用不可 with 0, the same as
            ' the refusal on the earlier page.
            If InStr(html, "制度信用の選択ができません", CompareMethod.Text) <> 0 Then
                result = 0
                mess = "失敗(制度信用不可)"
                GoTo FINISH
            End If
            If InStr(html, "一般(無期)はご指定いただけません", CompareMethod.Text) <> 0 Then
                result = 0
                mess = "失敗(制度信用不可)"
                GoTo FINISH
            End If


            ' An error display left on the confirmation page returns 0, while the same display
            ' inside the PIN loop returns -1.
            Await Check_ErrorDisplay()
            If errmess <> "" Then
                result = 0
                mess = "失敗(" & errmess & ")"
                GoTo FINISH

            End If

            ' With visual confirmation on, a declined check returns -2 before the PIN is entered.
            If m_option_OrderVisualConfirm Then
                DebugPrint("ClassNeoTradeE::OrderEntryT 注文目視確認", "Log.txt")
                ' Declining the on-screen check ends with -2, so the whole run stops, not just
                ' this order.
                If Not Await ConfirmOrderVisualAsync(32) Then
                    DebugPrint("ClassNeoTradeE::OrderEntryT 注文目視確認キャンセル", "Log.txt")
                    mess = "中断(注文目視確認キャンセル)"
                    result = -2
                    GoTo FINISH

                End If
            End If

            ' Test mode stops after the confirmation page, before the PIN and the final submit,
            ' and reports 1.
            If m_option_Testmode = True Then
                DebugPrint("ClassNeoTradeE::OrderEntryT R:018", "Log.txt")
                result = 1
                mess = "テスト成功"
                GoTo FINISH

            End If
            DebugPrint("ClassNeoTradeE::OrderEntryT R:019", "Log.txt")

            mess = "失敗(注文処理)"

            ' The stopwatch starts here, so m_option_timeout limits only the repeated PIN
            ' submissions.
            sw = New System.Diagnostics.Stopwatch
            sw.Restart()
            ' Enters the PIN and clicks 注文する, and repeats this until the page shows ご注文を承りました, a
            ' known failure text or an error display, or until m_option_timeout milliseconds have
            ' passed. The PIN is written again on every pass because each pass submits and reloads
            ' the page.
            Do
                ' The PIN is passed through EscapeJavaScriptString because it is placed inside a
                ' single-quoted script literal.
                Await view2.ExecuteScriptAsync("document.getElementsByName('aa_pw')[0].value='" + EscapeJavaScriptString(m_pin) + "';")
                Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""注文する""]');e=e.parentElement;" +
                            "var evt = document.createEvent('MouseEvents');" +
                            "evt.initEvent('click', false, true);" +
                            "e.dispatchEvent(evt);")
                Await EdgeComplete("copyright", 0, 0)
                Await Sleep(m_option_sleep)
                Call ClearCache(aキャッシュクリア)
                html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
                html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
                ' Success is decided only by ご注文を承りました appearing in the body. The page's ReturnCd
                ' is not used for this.
                thz = InStr(html, "ご注文を承りました", CompareMethod.Text)
                If ((thz <> 0) And IsNothing(thz) = False) Then
                    DebugPrint("ClassNeoTradeE::OrderEntryT R:020", "Log.txt")
                    result = 1
                    mess = "成功"
                    GoTo FINISH

                End If
                ' result holds 0 between the checks. Each failure branch below sets its own value
                ' before leaving.
                result = 0
                thz = InStr(html, "新規建余力が不足しています", CompareMethod.Text)
                If thz <> 0 Then
                    DebugPrint("ClassNeoTradeE::OrderEntryT R:020-1", "Log.txt")
                    mess = "失敗(余力不足)"
                    ' As on the confirmation page, 余力不足 stops the whole run only when
                    ' m_option_余力不足時中断 is set.
                    If m_option_余力不足時中断 = True Then
                        result = -2
                    Else
                        result = -1
                    End If
                    GoTo FINISH
                End If
                thz = InStr(html, "売買単位が正しくありません", CompareMethod.Text)
                If thz <> 0 Then
                    DebugPrint("ClassNeoTradeE::OrderEntryT R:020-2", "Log.txt")
                    result = -1
                    mess = "失敗(売買単位不正。分割の可能性有)"
                    GoTo FINISH
                End If
                ' A wrong PIN stops with -2 instead of repeating the loop with the same PIN.
                thz = InStr(html, "取引暗証番号が正しくありません", CompareMethod.Text)
                If thz <> 0 Then
                    DebugPrint("ClassNeoTradeE::OrderEntryT R:020-3", "Log.txt")
                    result = -2
                    mess = "失敗(取引暗証番号NG)"
                    DebugMsgBox("取引暗証番号が正しくありません。処理を中断します。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    GoTo FINISH
                End If

                Await Check_ErrorDisplay()
                If errmess <> "" Then
                    DebugPrint("ClassNeoTradeE::OrderEntryT R:020-4", "Log.txt")
                    DebugPrint(errmess, "Log.txt")
                    mess = "失敗(" & errmess & ")"
                    ' An error display after submission counts as a rejected order with -1, not as
                    ' a stop.
                    result = -1
                    GoTo FINISH

                End If
                DebugPrint("ClassNeoTradeE::OrderEntryT R:020-5", "Log.txt")
                ' Elapsed time is tested only at the end of a full pass, so at least one
                ' submission always happens before the timeout can end the loop.
                If m_option_timeout < sw.ElapsedMilliseconds Then
                    DebugPrint("ClassNeoTradeE::OrderEntryT R:020-6", "Log.txt")
                    mess = "失敗(注文処理 timeout)"
                    ' A timeout is reported as -1, so the run can go on with the next order.
                    result = -1
                    GoTo FINISH
                End If
            Loop


        Catch ex As Exception
            ' The exception path sets ReturnCd to 8 and FinishSW to 1 itself, and leaves without
            ' passing FINISH.
            DebugPrint("ClassNeoTradeE::OrderEntryT R:021", "Log.txt")
            ReturnCd = 8
            ' HandleOrderException supplies the text left in mess for the exception path.
            mess = HandleOrderException("OrderEntryT", "発注処理", ex, True, True)
            FinishSW = 1
            Exit Function
        End Try
' Every GoTo in the method ends here. FinishSW set to 1 marks the call as finished.
FINISH:
        ' The result and mess set before the jump are left unchanged here. Only FinishSW is
        ' updated.
        DebugPrint("ClassNeoTradeE::OrderEntryT R:022", "Log.txt")
        FinishSW = 1
    End Function
End Class
