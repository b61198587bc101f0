' Automates an Internet Explorer session through a web broker's order pages with MSHTML to place
' one stock order. OrderEntrySP first makes sure the shared browser is on the expected site,
' logging in again if needed. It then opens either the cash-buy page or the margin new-order page,
' picks the conditional form or the reverse form, and fills market, side, quantity, execution
' condition, validity, any follow-up (Uターン) order and account type. Next it presses the
' confirmation button and scans the resulting page for known messages; only when m_option_Testmode
' is False does it enter m_pin and execute. The result is 1 on success and 0, -1 or -2 on failure,
' with the reason written to out状態; Option Compare Text makes the file's plain string comparisons
' and InStr calls case-insensitive.
Option Compare Text

Partial Public Class ClassMonex
    Inherits ClassBase
    '発注
    Public Function OrderEntrySP(ByVal aCode As String, ByVal aMarket As String, ByVal aNum As Integer, ByVal a執行 As String, ByVal aValue As Double,
                          ByVal a取引区分 As String, ByVal a口座種類 As String, ByVal a発動後指値 As Double,
                          ByVal aトリガー対象 As String, ByVal aトリガー指標 As String, ByVal aトリガー As Double,
                          ByVal aUターンNum As Integer, ByVal aUターン執行 As String, ByVal aUターン指値 As Double,
                          ByVal aUターントリガー執行 As String, ByVal aUターントリガー As Double,
                          ByVal aUターン発動後執行 As String, ByVal aUターン発動後指値 As Double, ByVal a注文期限 As String,
                          ByRef out状態 As String) As Integer
        ' Any runtime error not handled below jumps to err, which reports the fault and returns
        ' -2.
        On Error GoTo err
        ' Return code built up along the way and handed back at Exit_Sub or at an early timeout
        ' exit; it starts at 0.
        Dim i As Integer
        ' Found-flag reused first for the market select and then for the buy/sell radio check; 0
        ' after a search means nothing matched.
        Dim m As Integer
        ' Holds InStr positions in the page HTML; 0 means the text was not found.
        Dim idx As Integer
        Dim doc As MSHTML.HTMLDocument
        Dim input As MSHTML.HTMLInputElement
        Dim select1 As MSHTML.HTMLSelectElement
        Dim option1 As MSHTML.HTMLOptionElement
        Dim span As MSHTML.HTMLSpanElement
        Dim paragraph As MSHTML.HTMLParaElement
        Dim anchor As MSHTML.HTMLAnchorElement
        ' Output flag from SelectItem and RadioClick; the code treats 1 as a failure.
        Dim flag As Integer

        ' Cleared so that the value read after Login below reflects only what happened during this
        ' call.
        timeout_flag = 0
        Call DebugPrint("OrderEntrySP R:001", "Log.txt")

        i = 0
        ' ログインしていない場合
        On Error Resume Next
        ' Errors are ignored while the document and its URL are read, so a dead or missing browser
        ' does not reach err. If the page URL lacks the site's domain, the browser reference is
        ' dropped to force the login path below.
        doc = CType(Me.ObjIE_monex.Document, MSHTML.HTMLDocument)
        With doc
            If InStr(.url, "monex.co.jp", CompareMethod.Text) = 0 Then
                Me.ObjIE_monex = Nothing
            End If
        End With
        On Error GoTo 0
        ' Trapping returns to err once the tolerant URL check is over.
        On Error GoTo err
        ' Runs when there is no usable browser, either never created or dropped by the URL check
        ' above. It logs out first so that Login starts from a fresh session.
        If Me.ObjIE_monex Is Nothing Or IsDBNull(Me.ObjIE_monex) Then
            Call Logout()
            ' A failed Login is split by timeout_flag: 0 brings the sheet forward and shows a
            ' reset hint, while any other value is reported as an IE timeout. Both cases return
            ' -2.
            If Me.Login() = False Then
                If timeout_flag = 0 Then
                    Call Excelを手前に設定()
                    Call DebugMsgBox("エラーが発生しました。接続リセットをお試しください", 262160, "")
                    out状態 = "失敗(ログインエラー)"
                Else
                    out状態 = "失敗(IE TimeOut)"
                End If
                i = -2
                GoTo Exit_Sub
            End If
        End If
        '発注画面へリンク押下
        doc = CType(Me.ObjIE_monex.Document, MSHTML.HTMLDocument)
        With doc
            Me.murlpass = g_url1

            Call DebugPrint("OrderEntrySP R:003", "Log.txt")

            ' Caller codes are normalised here; the results are compared below with single letters
            ' for the market and with 現物/制度 for the trade type.
            aMarket = ConvMarketCode_monex(aMarket)
            a取引区分 = Conv取引区分(a取引区分)

            ' Keeps the unconverted execution text, because the 引成/引指 validity step later tests
            ' the caller's wording for 強制.
            Dim a執行org As Object = a執行

            ' The three Uターン conditions are converted only when given, so an empty value stays
            ' empty. The later emptiness checks then still choose the plain conditional form and
            ' skip the follow-up block.
            a執行 = Conv執行条件(a執行, True)
            If aUターン執行 <> "" Then
                aUターン執行 = Conv執行条件(aUターン執行, True)
            End If
            If aUターントリガー執行 <> "" Then
                aUターントリガー執行 = Conv執行条件(aUターントリガー執行, True)
            End If
            If aUターン発動後執行 <> "" Then
                aUターン発動後執行 = Conv執行条件(aUターン発動後執行, True)
            End If

            If IsNothing(aValue) Or IsDBNull(aValue) Then
                aValue = 0
            End If

            ' Maps the converted market letter to an option value of the marketCDOrder select,
            ' e.g. "n" becomes "3". An empty market maps to "Y", but the select step is skipped
            ' for it anyway. An unknown letter fails with -1 before any page is touched.
            Dim market As String
            market = ""
            If aMarket = "t" Then
                market = "1"
            ElseIf aMarket = "o" Then
                market = "2"
            ElseIf aMarket = "n" Then
                market = "3"
            ElseIf aMarket = "f" Then
                market = "4"
            ElseIf aMarket = "s" Then
                market = "8"
            ElseIf aMarket = "q" Then
                market = "9"
            ElseIf aMarket = "" Then
                market = "Y"
            Else
                i = -1
                Call Excelを手前に設定()
                out状態 = "失敗(取引市場が不正です)"
                GoTo Exit_Sub
            End If

            ' Interim status; every later exit overwrites it, except the error handler, which
            ' passes the current value on to PutErrorMessage.
            out状態 = "処理中"
            ' 銘柄入力
            Call DebugPrint("OrderEntrySP R:004", "Log.txt")

            ' For cash orders the code goes into the first dscrCDsearch box and the first input
            ' labelled 買い注文 is clicked. Margin orders first follow the 信用取引 link and then use the
            ' second search box with the 新規注文 button.
            If a取引区分 = "現物" Then
                input = .getElementsByName("dscrCDsearch").item(0)
                input.value = aCode
                For Each input In .getElementsByTagName("input")
                    If input.value = "買い注文" Then
                        input.click()
                        Exit For
                    End If
                Next
                ' The code treats a return of 1 from IE_CompleteM as a timeout. It then leaves at
                ' once with -2, without passing through Exit_Sub or order_confirm.
                If IE_CompleteM(Me.ObjIE_monex, "", 10, 10) = 1 Then
                    i = -2
                    out状態 = "失敗(IE TimeOut)"
                    OrderEntrySP = i
                    Exit Function
                End If
                ' Extra settle time after the page load, set by m_option_sleep.
                System.Threading.Thread.Sleep(m_option_sleep)
            Else
                For Each anchor In .getElementsByTagName("a")
                    If InStr(anchor.innerHTML, "信用取引") <> 0 Then
                        anchor.click()
                        Exit For
                    End If
                Next
                If IE_CompleteM(Me.ObjIE_monex, "", 10, 10) = 1 Then
                    i = -2
                    out状態 = "失敗(IE TimeOut)"
                    OrderEntrySP = i
                    Exit Function
                End If
                System.Threading.Thread.Sleep(m_option_sleep)

                input = .getElementsByName("dscrCDsearch").item(1)
                input.value = aCode
                For Each input In .getElementsByTagName("input")
                    If input.value = "新規注文" Then
                        input.click()
                        Exit For
                    End If
                Next
                If IE_CompleteM(Me.ObjIE_monex, "", 10, 10) = 1 Then
                    i = -2
                    out状態 = "失敗(IE TimeOut)"
                    OrderEntrySP = i
                    Exit Function
                End If
                System.Threading.Thread.Sleep(m_option_sleep)
            End If
            ' When the 次へ button text is missing, the page is checked first for the no-such-issue
            ' message and then for any p element with class errormessage. If neither is found,
            ' processing simply continues.
            idx = InStr(.body.innerHTML, "次へ（注文内容確認）", CompareMethod.Text)
            If idx = 0 Then
                idx = InStr(.body.innerHTML, "該当する銘柄はありません。", CompareMethod.Text)
                If idx <> 0 And Not IsDBNull(idx) Then
                    '銘柄コードエラー
                    '失敗
                    i = 0
                    out状態 = "失敗(銘柄コードエラー)"
                    GoTo Exit_Sub
                End If
                ' The first error paragraph's text becomes the status, e.g. 失敗(text shown on the
                ' page), with return code 0.
                For Each paragraph In .getElementsByTagName("p")
                    If paragraph.className = "errormessage" Then
                        i = 0
                        out状態 = "失敗(" & paragraph.innerText & ")"
                        GoTo Exit_Sub
                    End If
                Next
            End If

            ' 信用取引：通常注文
            If aUターン執行 = "" Then
                ' Without a follow-up order the first link containing 条件付注文 is followed; no error
                ' is raised if no link matches.
                For Each anchor In .getElementsByTagName("a")
                    If InStr(anchor.innerHTML, "条件付注文") <> 0 Then
                        anchor.click()
                        Exit For
                    End If
                Next
                If IE_CompleteM(Me.ObjIE_monex, "", 10, 10) = 1 Then
                    i = -2
                    out状態 = "失敗(IE TimeOut)"
                    OrderEntrySP = i
                    Exit Function
                End If
                System.Threading.Thread.Sleep(m_option_sleep)

                ' 信用取引：リバース注文

            Else
                Call DebugPrint("OrderEntrySP R:006", "Log.txt")

                ' With a follow-up order the reverse-order form is opened instead, which carries
                ' the child fields filled further down.
                For Each anchor In .getElementsByTagName("a")
                    If InStr(anchor.innerHTML, "リバース注文") <> 0 Then
                        anchor.click()
                        Exit For
                    End If
                Next
                If IE_CompleteM(Me.ObjIE_monex, "", 10, 10) = 1 Then
                    i = -2
                    out状態 = "失敗(IE TimeOut)"
                    OrderEntrySP = i
                    Exit Function
                End If
                System.Threading.Thread.Sleep(m_option_sleep)

            End If

            ' 市場選択
            m = 0
            ' Clicks the option whose value equals the mapped code. If "1" is not listed, option
            ' "9" is tried as a fallback. If still nothing matches, the call fails with 0; an
            ' empty market leaves the page's default market.
            If aMarket <> "" Then
                select1 = .all.item("marketCDOrder")
                For Each option1 In select1.getElementsByTagName("option")
                    If option1.value = market Then
                        option1.click()
                        m = 1
                        Exit For
                    End If
                Next
                ' 指定する市場がない場合
                If m = 0 And market = "1" Then
                    For Each option1 In select1.getElementsByTagName("option")
                        If option1.value = "9" Then
                            option1.click()
                            m = 1
                            Exit For
                        End If
                    Next
                End If
                If m = 0 Then
                    '失敗
                    i = 0
                    out状態 = "失敗(市場指定エラー)"
                    GoTo Exit_Sub
                End If
            End If

            ' 売買チェック
            m = 0
            ' Cash orders need no side radio, because the page was reached through 買い注文. For
            ' margin orders the sign of aNum picks buy or sell and 制度 versus any other type picks
            ' the radio, e.g. aNum = -100 with 制度 selects t3. An aNum of 0 matches no branch and
            ' fails with -1.
            If a取引区分 = "現物" Then
                m = 1
            ElseIf aNum > 0 And a取引区分 = "制度" Then
                input = .getElementById("t1")
                input.checked = True
                m = 1
            ElseIf aNum > 0 And a取引区分 <> "制度" Then
                input = .getElementById("t2")
                input.checked = True
                m = 1
            ElseIf aNum < 0 And a取引区分 = "制度" Then
                input = .getElementById("t3")
                input.checked = True
                m = 1
            ElseIf aNum < 0 And a取引区分 <> "制度" Then
                input = .getElementById("t4")
                input.checked = True
                m = 1
            End If
            ' 売買種類エラー
            If m = 0 Then
                i = -1
                out状態 = "失敗(取引区分エラー)"
                GoTo Exit_Sub
            End If

            ' 数量
            Call DebugPrint("OrderEntrySP R:007", "Log.txt")

            ' Only the magnitude is entered, since the sign has already chosen the side; e.g. -300
            ' becomes 300.
            input = .getElementsByName("orderNominal").item(0)
            input.value = Math.Abs(aNum)
            ' Each condition either sets the nariSasiKbn radio (1 成行, 2 指値, 3 逆指, 4 Ｗ指値 family) or
            ' ticks one of the cnd11 to cnd17 checkboxes, filling orderPrc from aValue where a
            ' price applies. Conditions that only tick a checkbox leave nariSasiKbn at the page
            ' default.
            Select Case a執行
                Case "成行"
                    Call DebugPrint("OrderEntrySP R:008", "Log.txt")

                    For Each input In .getElementsByName("nariSasiKbn")
                        If input.value = "1" Then
                            input.click()
                            Exit For
                        End If
                    Next
                Case "指値"
                    Call DebugPrint("OrderEntrySP R:009", "Log.txt")

                    For Each input In .getElementsByName("nariSasiKbn")
                        If input.value = "2" Then
                            input.click()
                            Exit For
                        End If
                    Next
                    input = .getElementsByName("orderPrc").item(0)
                    input.value = aValue
                Case "寄成"
                    Call DebugPrint("OrderEntrySP R:010", "Log.txt")

                    input = .getElementsByName("cnd11").item(0)
                    input.click()
                Case "引成"
                    Call DebugPrint("OrderEntrySP R:011", "Log.txt")

                    input = .getElementsByName("cnd12").item(0)
                    input.click()
                Case "ＩＯＣ成"
                    Call DebugPrint("OrderEntrySP R:011-1", "Log.txt")

                    input = .getElementsByName("cnd17").item(0)
                    input.click()
                Case "寄指"
                    Call DebugPrint("OrderEntrySP R:012", "Log.txt")

                    input = .getElementsByName("cnd13").item(0)
                    input.click()
                    input = .getElementsByName("orderPrc").item(0)
                    input.value = aValue
                Case "引指"
                    Call DebugPrint("OrderEntrySP R:013", "Log.txt")

                    input = .getElementsByName("cnd14").item(0)
                    input.click()
                    input = .getElementsByName("orderPrc").item(0)
                    input.value = aValue
                Case "指成", "不成"
                    Call DebugPrint("OrderEntrySP R:014", "Log.txt")

                    input = .getElementsByName("cnd15").item(0)
                    input.click()
                    input = .getElementsByName("orderPrc").item(0)
                    input.value = aValue
                Case "ＩＯＣ指"
                    Call DebugPrint("OrderEntrySP R:015", "Log.txt")

                    input = .getElementsByName("cnd16").item(0)
                    input.click()
                    input = .getElementsByName("orderPrc").item(0)
                    input.value = aValue
                ' Stop order: trgKabKbn item(1) makes the Nikkei average the trigger source, while
                ' item(0) uses the issue itself.
                Case "逆指"
                    Call DebugPrint("OrderEntrySP R:016", "Log.txt")

                    For Each input In .getElementsByName("nariSasiKbn")
                        If input.value = "3" Then
                            input.click()
                            Exit For
                        End If
                    Next
                    If aトリガー対象 = "日経平均" Then
                        input = .getElementsByName("trgKabKbn").item(1) '日経平均
                        input.click()
                    Else
                        input = .getElementsByName("trgKabKbn").item(0) '銘柄
                        input.click()
                    End If
                    'トリガー指定
                    'トリガー  ラジオ
                    If aトリガー指標 = "" Then  '価格
                        input = .getElementsByName("trgKbn1").item(0)
                        input.click()
                        'トリガー  数量
                        input = .getElementsByName("gykTrgKakaku1").item(0)
                        input.value = Math.Abs(aトリガー)
                    Else
                        '始値　前日比

                        input = .getElementsByName("trgKbn1").item(1)
                        input.click()


                        'トリガー 指標
                        select1 = .getElementsByName("gykTrgKbn2").item(0)

                        ' 始値 and 前日比 select options "2" and "3"; any other indicator text leaves
                        ' gykTrgKbn2 unchanged.
                        If aトリガー指標 = "始値" Then
                            select1.value = "2"
                        ElseIf aトリガー指標 = "前日比" Then
                            select1.value = "3"
                        End If


                        'トリガー条件
                        If aトリガー > 0 Then
                            select1 = .getElementsByName("gykTrgKbn3").item(0)
                            select1.value = "1"

                            '価格
                            select1 = .getElementsByName("gykTrgJouge").item(0)
                            select1.value = "1"
                        ElseIf aトリガー < 0 Then
                            select1 = .getElementsByName("gykTrgKbn3").item(0)
                            select1.value = "2"

                            '価格
                            select1 = .getElementsByName("gykTrgJouge").item(0)
                            select1.value = "2"
                        End If

                        '数量
                        input = .getElementsByName("gykTrgKakaku2").item(0)
                        input.value = Math.Abs(aトリガー)
                    End If
                    '発動後執行
                    '成行 or 指値
                    If a発動後指値 > 0 Then
                        input = .getElementsByName("gykTrgNariSasiKbn").item(1)
                        input.click()
                        '数量
                        input = .getElementsByName("gykKakaku").item(0)
                        input.value = Math.Abs(a発動後指値)
                    Else
                        input = .getElementsByName("gykTrgNariSasiKbn").item(0)
                        input.click()
                    End If

                ' The Ｗ指値 family uses nariSasiKbn 4 with aValue as the first limit price, and any
                ' name containing 不成 also ticks cnd18. The trgKabKbn and trgKbn1 indices 2 and 3
                ' are the counterparts of the 0 and 1 used by the stop branch in the same radio
                ' groups.
                Case "Ｗ指値", "Ｗ指値指値", "Ｗ不成指値", "Ｗ指値不成", "Ｗ指値成行", "Ｗ不成成行"
                    Call DebugPrint("OrderEntrySP R:017", "Log.txt")

                    For Each input In .getElementsByName("nariSasiKbn")
                        If input.value = "4" Then
                            input.click()
                            Exit For
                        End If
                    Next
                    input = .getElementsByName("wykKakaku").item(0)
                    input.value = aValue
                    If InStr(a執行, "不成") > 0 Then
                        input = .getElementsByName("cnd18").item(0)
                        input.click()
                    End If
                    '日経平均
                    If aトリガー対象 = "日経平均" Then
                        input = .getElementsByName("trgKabKbn").item(3)
                        input.click()
                    Else
                        input = .getElementsByName("trgKabKbn").item(2)
                        input.click()
                    End If

                    ' Same trigger rules as the stop branch, but written to the wyk-prefixed
                    ' fields: absolute price into wykTrgKakaku1, or indicator, direction and
                    ' absolute value into wykTrgKbn2, wykTrgKbn3, wykTrgJouge and wykTrgKakaku2.
                    If aトリガー指標 = "" Then
                        input = .getElementsByName("trgKbn1").item(2)
                        input.click()
                        input = .getElementsByName("wykTrgKakaku1").item(0)
                        input.value = Math.Abs(aトリガー)
                    Else
                        input = .getElementsByName("trgKbn1").item(3)
                        input.click()

                        'トリガー 指標
                        select1 = .getElementsByName("wykTrgKbn2").item(0)

                        If aトリガー指標 = "始値" Then
                            select1.value = "2"
                        ElseIf aトリガー指標 = "前日比" Then
                            select1.value = "3"
                        End If


                        'トリガー条件
                        If aトリガー > 0 Then
                            select1 = .getElementsByName("wykTrgKbn3").item(0)
                            select1.value = "1"


                            select1 = .getElementsByName("wykTrgJouge").item(0)
                            select1.value = "1"
                        ElseIf aトリガー < 0 Then
                            select1 = .getElementsByName("wykTrgKbn3").item(0)
                            select1.value = "2"

                            select1 = .getElementsByName("wykTrgJouge").item(0)
                            select1.value = "2"
                        End If
                        input = .getElementsByName("wykTrgKakaku2").item(0)
                        input.value = Math.Abs(aトリガー)
                    End If

                    '発動後の注文方法
                    '成行
                    If a執行 = "Ｗ指値成行" Or a執行 = "Ｗ不成成行" Then
                        input = .getElementsByName("wykTrgNariSasiKbn").item(0)
                        input.click()
                        '指値
                    ElseIf a執行 = "Ｗ指値" Or a執行 = "Ｗ指値指値" Or a執行 = "Ｗ不成指値" Or a執行 = "Ｗ指値不成" Then
                        input = .getElementsByName("wykTrgNariSasiKbn").item(1)
                        input.click()
                        input = .getElementsByName("wykTrgTseiKakaku").item(0)
                        input.value = a発動後指値
                    End If
                ' Any unrecognised condition, including an empty one, fails with 0 before anything
                ' is submitted.
                Case Else
                    Call DebugPrint("OrderEntrySP R:019", "Log.txt")
                    i = 0
                    out状態 = "失敗(不正な執行)"
                    GoTo Exit_Sub
            End Select
            '全データ入力終了
            '期限
            '不成のときは設定しない
            If a執行 = "" Or a執行 = "成行" Or a執行 = "指値" Or a執行 = "逆指" Or
         a執行 = "Ｗ指値" Or a執行 = "Ｗ指値指値" Or a執行 = "Ｗ指値成行" Then
                ' Validity is set only for the conditions listed above; opening, IOC and 不成 types
                ' keep the page default. Empty or 当日 selects "0". For cash orders the caller's
                ' text is used as the option value, and flag 1 means it was not found. Margin
                ' orders with any other text always get option "3".
                If a注文期限 = "" Or a注文期限 = "当日" Then
                    Call SelectItem(doc, "validDt", "0", flag)
                Else
                    If a取引区分 = "現物" Then
                        Call SelectItem(doc, "validDt", a注文期限, flag)
                        If flag = 1 Then
                            i = 0
                            out状態 = "失敗(注文期限の指定が不正です)"
                            GoTo Exit_Sub
                        End If
                    Else
                        Call SelectItem(doc, "validDt", "3", flag)
                    End If
                End If
            ElseIf a執行 = "引成" Or a執行 = "引指" Then
                ' Close orders allow same-day only. Option "1" is selected first and then, unless
                ' the original text contains 強制, option "2", so the second selection is the one
                ' left on the page. Any other validity text fails with 0.
                If a注文期限 = "" Or a注文期限 = "当日" Then
                    Call SelectItem(doc, "validDt", "1", flag)
                    If InStr(a執行org, "強制") = 0 Then
                        Call SelectItem(doc, "validDt", "2", flag)
                    End If
                Else
                    i = 0
                    out状態 = "失敗(引成/引指では注文期限の指定はNG)"
                    GoTo Exit_Sub
                End If
            End If
            ' Follow-up (child) order on the reverse form; its quantity is the magnitude of
            ' aUターンNum, converted to text by Trim.
            If aUターン執行 <> "" Then

                Call DebugPrint("OrderEntrySP R:020", "Log.txt")

                input = .getElementsByName("childOrderNominal").item(0)
                input.value = Trim(Math.Abs(aUターンNum))
                Select Case aUターン執行
                    ' The ± variants use childNariSasiKbn 1 with the childOrderPrcOya field, and
                    ' the plain variants use 2 with childOrderPrc. 不成 and IOC then tick the
                    ' matching childCndOya15/16 or childCnd15/16 checkbox.
                    Case "±指値", "±不成", "±ＩＯＣ"
                        Call DebugPrint("OrderEntrySP R:021", "Log.txt")

                        For Each input In .getElementsByName("childNariSasiKbn")
                            If input.value = "1" Then
                                input.click()
                                Exit For
                            End If
                        Next
                        input = .getElementsByName("childOrderPrcOya").item(0)
                        input.value = aUターン指値
                        If aUターン執行 = "±不成" Then
                            input = .getElementsByName("childCndOya15").item(0)
                            input.click()
                        ElseIf aUターン執行 = "±ＩＯＣ" Then
                            input = .getElementsByName("childCndOya16").item(0)
                            input.click()
                        End If
                    Case "指値", "不成", "ＩＯＣ指"
                        Call DebugPrint("OrderEntrySP R:022", "Log.txt")

                        For Each input In .getElementsByName("childNariSasiKbn")
                            If input.value = "2" Then
                                input.click()
                                Exit For
                            End If
                        Next
                        input = .getElementsByName("childOrderPrc").item(0)
                        input.value = aUターン指値
                        If aUターン執行 = "不成" Then
                            input = .getElementsByName("childCnd15").item(0)
                            input.click()
                        ElseIf aUターン執行 = "ＩＯＣ指" Then
                            input = .getElementsByName("childCnd16").item(0)
                            input.click()
                        End If
                    Case "逆指", "±逆指"
                        Call DebugPrint("OrderEntrySP R:023", "Log.txt")

                        For Each input In .getElementsByName("childNariSasiKbn")
                            If input.value = "3" Then
                                input.click()
                                Exit For
                            End If
                        Next
                        ' 逆指 uses trigger choice 0 with field 1, and ±逆指 uses choice 1 with field
                        ' 2. The trigger value is entered with its sign kept, unlike the Ｗ branch
                        ' below.
                        If aUターン執行 = "逆指" Then
                            input = .getElementsByName("childTrgKbn1").item(0)
                            input.click()
                            input = .getElementsByName("childGykTrgKakaku1").item(0)
                            input.value = aUターントリガー
                        Else
                            input = .getElementsByName("childTrgKbn1").item(1)
                            input.click()
                            input = .getElementsByName("childGykTrgKakaku2").item(0)
                            input.value = aUターントリガー
                        End If

                        ' After-trigger method: 成行 is item 0, 指値 is item 1 with the price as
                        ' given, and ±指値 is item 2 with its magnitude. Any other value leaves the
                        ' page default.
                        If aUターン発動後執行 = "成行" Then
                            input = .getElementsByName("childGykTrgNariSasiKbn").item(0)
                            input.click()
                        ElseIf aUターン発動後執行 = "指値" Then
                            input = .getElementsByName("childGykTrgNariSasiKbn").item(1)
                            input.click()
                            input = .getElementsByName("childGykKakaku").item(0)
                            input.value = Trim(aUターン発動後指値)
                        ElseIf aUターン発動後執行 = "±指値" Then
                            input = .getElementsByName("childGykTrgNariSasiKbn").item(2)
                            input.click()
                            input = .getElementsByName("childGykKakakuOya").item(0)
                            input.value = Trim(Math.Abs(aUターン発動後指値))
                        End If
                    Case "Ｗ指値", "Ｗ不成", "±Ｗ指値", "±Ｗ不成"
                        Call DebugPrint("OrderEntrySP R:024", "Log.txt")

                        For Each input In .getElementsByName("childNariSasiKbn")
                            If input.value = "4" Then
                                input.click()
                                Exit For
                            End If
                        Next
                        '通常指値
                        If InStr(aUターン執行, "±") > 0 Then
                            input = .getElementsByName("childWykTrgOrderPriceKbn").item(0)
                            input.click()
                            input = .getElementsByName("childWykKakakuOya").item(0)
                            input.value = aUターン指値
                            If InStr(aUターン執行, "不成") > 0 Then
                                input = .getElementsByName("childCnd19").item(0)
                                input.click()
                            End If
                        Else
                            input = .getElementsByName("childWykTrgOrderPriceKbn").item(1)
                            input.click()
                            input = .getElementsByName("childWykKakaku").item(0)
                            input.value = aUターン指値
                            If InStr(aUターン執行, "不成") > 0 Then
                                input = .getElementsByName("childCnd18").item(0)
                                input.click()
                            End If
                        End If

                        'トリガー指値
                        If aUターントリガー執行 = "指値" Then
                            input = .getElementsByName("childTrgKbn1").item(2)
                            input.click()
                            input = .getElementsByName("childWykTrgKakaku1").item(0)
                            input.value = Math.Abs(aUターントリガー)
                        Else
                            'トリガー-1000 or 1000
                            input = .getElementsByName("childTrgKbn1").item(3)
                            input.click()
                            input = .getElementsByName("childWykTrgKakaku2").item(0)
                            input.value = Trim(Str(Math.Abs(aUターントリガー)))
                        End If

                        ' Same after-trigger choice as the stop branch, but both prices here are
                        ' entered as magnitudes.
                        If aUターン発動後執行 = "成行" Then
                            input = .getElementsByName("childWykTrgNariSasiKbn").item(0)
                            input.click()
                        ElseIf aUターン発動後執行 = "指値" Then
                            input = .getElementsByName("childWykTrgNariSasiKbn").item(1)
                            input.click()
                            input = .getElementsByName("childWykTrgTseiKakaku").item(0)
                            input.value = Math.Abs(aUターン発動後指値)
                        ElseIf aUターン発動後執行 = "±指値" Then
                            input = .getElementsByName("childWykTrgNariSasiKbn").item(2)
                            input.click()
                            input = .getElementsByName("childWykTrgTseiKakakuOya").item(0)
                            input.value = Math.Abs(aUターン発動後指値)
                        End If
                    ' An unknown follow-up condition fails with 0 before submission.
                    Case Else
                        Call DebugPrint("OrderEntrySP R:025", "Log.txt")

                        i = 0
                        out状態 = "失敗(不正な執行)"
                        GoTo Exit_Sub

                End Select

            End If
            '口座指定
            Call DebugPrint("口座指定 " & a口座種類 & ":", "Log.txt")
            ' Logs each spAccKbn input's HTML for diagnosis only; it does not affect the order.
            For Each input In .getElementsByTagName("input")
                If input.name = "spAccKbn" Then
                    Call DebugPrint("口座種類" & input.outerHTML, "Log.txt")
                End If
            Next

            ' 特定 clicks radio value "1" and 一般 clicks "2", with flag 1 meaning no matching radio.
            ' Any other account text leaves the page default.
            If a口座種類 = "特定" Then
                Call RadioClick(doc, "spAccKbn", "1", flag)
                Call DebugPrint("OrderEntrySP R:0251 err=" & flag, "Log.txt")
                If flag = 1 Then
                    '口座指定エラー
                    Call DebugPrint("OrderEntry R:020", "Log.txt")

                    '失敗
                    i = 0
                    out状態 = "失敗(口座指定エラー)"
                    GoTo Exit_Sub
                End If
            ElseIf a口座種類 = "一般" Then
                Call RadioClick(doc, "spAccKbn", "2", flag)
                Call DebugPrint("OrderEntrySP R:0252 err=" & flag, "Log.txt")
                If flag = 1 Then
                    '口座指定エラー
                    Call DebugPrint("OrderEntry R:020", "Log.txt")

                    '失敗
                    i = 0
                    out状態 = "失敗(口座指定エラー)"
                    GoTo Exit_Sub
                End If
            End If
            ' リバース入力チェック
            If a取引区分 = "現物" Then
                '現物の場合、処理なし
            Else

                Call DebugPrint("OrderEntrySP R:026", "Log.txt")

                ' Clicked only when the name appears in the HTML; otherwise item(0) would give
                ' Nothing and the click would raise, sending control to err.
                If InStr(LCase(.body.innerHTML), LCase("setumeiKidokKbn")) > 0 Then
                    input = .getElementsByName("setumeiKidokKbn").item(0)
                    input.click()
                End If
            End If
            System.Threading.Thread.Sleep(m_option_sleep)
            ' Submits the filled form to the confirmation page.
            input = .getElementsByName("tyukakuButton").item(0)
            input.click()

            If IE_CompleteM(Me.ObjIE_monex, "", 10, 10) = 1 Then
                i = -2
                out状態 = "失敗(IE TimeOut)"
                OrderEntrySP = i
                Exit Function
            End If
            System.Threading.Thread.Sleep(m_option_sleep)

            ' Quotes are removed from the HTML so that, e.g., type="submit" value="実行する" matches;
            ' Option Compare Text also lets TYPE=SUBMIT match. Finding it sets a provisional 1,
            ' which test mode keeps as its result.
            If InStr(Replace(.body.innerHTML, """", "", 1, -1, CompareMethod.Text), "type=submit value=実行する", CompareMethod.Text) <> 0 Then
                Call DebugPrint("OrderEntrySP R:027", "Log.txt")

                i = 1
                out状態 = "成功"
            Else
                ' Without the execute button, known messages are checked in this order and the
                ' first one found decides the status and code. Branches that do not set i keep
                ' this 0.
                i = 0

                idx = InStr(.body.innerHTML, "正しい呼値で注文してください", CompareMethod.Text)
                If idx <> 0 And Not IsDBNull(idx) Then
                    Call DebugPrint("OrderEntrySP R:028-1-1", "Log.txt")

                    i = -1
                    out状態 = "失敗(呼び値不正)"
                    GoTo Exit_Sub
                End If


                idx = InStr(.body.innerHTML, "逆指値の注文価格（指値）が値幅制限を超え", CompareMethod.Text)
                If idx <> 0 And Not IsDBNull(idx) Then
                    Call DebugPrint("OrderEntrySP R:028-1", "Log.txt")
                    i = -1
                    out状態 = "失敗(逆指値後指値が値幅制限超)"
                    GoTo Exit_Sub
                End If

                idx = InStr(.body.innerHTML, "想定建玉金額が新規建可能額を超えています", CompareMethod.Text)
                If idx <> 0 And Not IsDBNull(idx) Then
                    Call DebugPrint("OrderEntrySP R:028-2", "Log.txt")

                    ' m_option_余力不足時中断 turns this shortage into -2 instead of -1.
                    If m_option_余力不足時中断 Then
                        i = -2
                    Else
                        i = -1
                    End If
                    out状態 = "失敗(余力不足)"
                    GoTo Exit_Sub
                End If

                idx = InStr(.body.innerHTML, "保証金余力不足が発生する可能性があるためお客様の注文を受け付けることはできません", CompareMethod.Text)
                If idx <> 0 And Not IsDBNull(idx) Then
                    Call DebugPrint("OrderEntrySP R:028-3", "Log.txt")
                    If m_option_余力不足時中断 Then
                        i = -2
                    Else
                        i = -1
                    End If
                    out状態 = "失敗(余力不足)"
                    GoTo Exit_Sub
                End If

                ' Out-of-hours always returns -2, whatever the options.
                idx = InStr(.body.innerHTML, "ただいまお取引を受付しておりません", CompareMethod.Text)
                If idx <> 0 And Not IsDBNull(idx) Then
                    Call DebugPrint("OrderEntrySP R:028", "Log.txt")
                    i = -2
                    out状態 = "失敗(受付時間外)"
                    GoTo Exit_Sub
                End If

                idx = InStr(.body.innerHTML, "ご指定の銘柄は選択された市場で取り扱われておりません。", CompareMethod.Text)
                If idx <> 0 And Not IsDBNull(idx) Then
                    i = -1
                    out状態 = "失敗(市場指定エラー)"
                    GoTo Exit_Sub
                End If

                idx = InStr(.body.innerHTML, "数量が単位株数になっていません。", CompareMethod.Text)
                If idx <> 0 And Not IsDBNull(idx) Then
                    Call DebugPrint("OrderEntrySP R:030", "Log.txt")

                    i = -1
                    out状態 = "失敗(売買単位不正)"
                    GoTo Exit_Sub
                End If

                idx = InStr(.body.innerHTML, "制限値幅の範囲内でご注文ください", CompareMethod.Text)
                If idx <> 0 And Not IsDBNull(idx) Then
                    Call DebugPrint("OrderEntrySP R:031", "Log.txt")

                    i = -1
                    out状態 = "失敗(値幅制限エラー)"
                    GoTo Exit_Sub
                End If

                idx = InStr(.body.innerHTML, "ご指定の価格が値幅制限を超えています。", CompareMethod.Text)
                If idx <> 0 And Not IsDBNull(idx) Then
                    Call DebugPrint("OrderEntrySP R:031-2", "Log.txt")

                    i = -1
                    out状態 = "失敗(値幅制限エラー)"
                    GoTo Exit_Sub
                End If

                idx = InStr(.body.innerHTML, "指値が呼び値の単位未満になっています", CompareMethod.Text)
                If idx <> 0 And Not IsDBNull(idx) Then
                    Call DebugPrint("OrderEntrySP R:032", "Log.txt")

                    i = -1
                    out状態 = "失敗(呼値エラー)"
                    GoTo Exit_Sub
                End If

                ' For this cash shortage the alternative to -2 is 0 instead of -1.
                idx = InStr(.body.innerHTML, "買付余裕額を超過する可能性があるためお客様の注文を受け付けることはできません", CompareMethod.Text)
                If idx <> 0 And Not IsDBNull(idx) Then
                    Call DebugPrint("OrderEntrySP R:034", "Log.txt")

                    If m_option_余力不足時中断 Then
                        i = -2
                    Else
                        i = 0
                    End If
                    out状態 = "失敗(余力不足)"
                    GoTo Exit_Sub
                End If

                idx = InStr(.body.innerHTML, "この銘柄のお取引は制限されています", CompareMethod.Text)
                If idx <> 0 And Not IsDBNull(idx) Then
                    Call DebugPrint("OrderEntrySP R:035", "Log.txt")

                    out状態 = "失敗(信用制限)"
                    GoTo Exit_Sub
                End If

                idx = InStr(.body.innerHTML, "ご指定の銘柄は非貸借銘柄のため", CompareMethod.Text)
                If idx <> 0 And Not IsDBNull(idx) Then
                    Call DebugPrint("OrderEntrySP R:036", "Log.txt")

                    out状態 = "失敗(売り禁)"
                    GoTo Exit_Sub
                End If

                idx = InStr(.body.innerHTML, "ご指定の銘柄は取引規制中", CompareMethod.Text)
                If idx <> 0 And Not IsDBNull(idx) Then
                    Call DebugPrint("OrderEntrySP R:037", "Log.txt")

                    out状態 = "失敗(取引規制中)"
                    GoTo Exit_Sub
                End If

                idx = InStr(.body.innerHTML, "逆指値の条件価格が値幅制限を超えています", CompareMethod.Text)
                If idx <> 0 And Not IsDBNull(idx) Then
                    Call DebugPrint("OrderEntrySP R:038", "Log.txt")

                    out状態 = "失敗(値幅制限エラー)"
                    GoTo Exit_Sub
                End If

                ' CR and LF are removed before the search so the message is matched as one
                ' unbroken string in the HTML.
                idx = InStr(Replace(Replace(.body.innerHTML, vbLf, "", 1, -1, CompareMethod.Text), vbCr, "", 1, -1, CompareMethod.Text), "ただいまＩＯＣのお取引を受付しておりません", CompareMethod.Text)
                If idx <> 0 And Not IsDBNull(idx) Then
                    Call DebugPrint("OrderExit R:039", "Log.txt")

                    out状態 = "失敗(ＩＯＣ注文受付時間外)"
                    GoTo Exit_Sub
                End If

                ' Fallback: the first span with class ic-warning supplies the reason text;
                ' otherwise a generic condition error is reported.
                For Each span In .getElementsByTagName("span")
                    If span.className = "ic-warning" Then
                        Call DebugPrint("OrderEntrySP R:040", "Log.txt")

                        out状態 = "失敗(" & span.innerText & ")"
                        GoTo Exit_Sub
                    End If
                Next

                out状態 = "失敗(発注条件指定エラー)"
                GoTo Exit_Sub
            End If

            ' 発注実行
            Call DebugPrint("OrderEntrySP R:041", "Log.txt")
            ' The live path fills pinNo from m_pin and clicks the first input whose value contains
            ' 実行する. Test mode never enters the PIN and returns 1 with テスト成功.
            If Me.m_option_Testmode = False Then
                out状態 = "成功"
                For Each input In .getElementsByTagName("input")
                    If input.name = "pinNo" Then
                        input.value = m_pin
                        Exit For
                    End If
                Next
                For Each input In .getElementsByTagName("input")
                    If InStr(input.value, "実行する") <> 0 Then
                        input.click()
                        Exit For
                    End If
                Next
                ' A timeout after the execute click also leaves at once with -2, skipping
                ' order_confirm.
                If IE_CompleteM(Me.ObjIE_monex, "", 10, 10) = 1 Then
                    i = -2
                    out状態 = "失敗(IE TimeOut)"
                    OrderEntrySP = i
                    Exit Function
                End If
                System.Threading.Thread.Sleep(m_option_sleep)

                ' エラーチェック
                idx = 0
                ' The acceptance text means success. Otherwise the two shortage messages, then any
                ' ic-warning span, are tried, and the generic 失敗(0005) with 0 is the last resort.
                idx = InStr(.body.innerHTML, "ご注文を受け付けました", CompareMethod.Text)
                If idx <> 0 And Not IsDBNull(idx) Then
                    Call DebugPrint("OrderEntrySP R:042", "Log.txt")

                    i = 1
                    out状態 = "成功"
                Else

                    idx = InStr(.body.innerHTML, "買付余裕額を超過する可能性があるためお客様の注文を受け付けることはできません", CompareMethod.Text)
                    If idx <> 0 And Not IsDBNull(idx) Then
                        Call DebugPrint("OrderEntrySP R:034", "Log.txt")

                        If m_option_余力不足時中断 Then
                            i = -2
                        Else
                            i = 0
                        End If
                        out状態 = "失敗(余力不足)"
                        GoTo Exit_Sub
                    End If
                    idx = InStr(.body.innerHTML, "保証金余力不足が発生する可能性があるためお客様の注文を受け付けることはできません", CompareMethod.Text)
                    If idx <> 0 And Not IsDBNull(idx) Then
                        Call DebugPrint("OrderEntrySP R:035", "Log.txt")
                        If m_option_余力不足時中断 Then
                            i = -2
                        Else
                            i = 0
                        End If
                        out状態 = "失敗(余力不足)"
                        GoTo Exit_Sub
                    End If

                    For Each span In .getElementsByTagName("span")
                        If span.className = "ic-warning" Then
                            Call DebugPrint("OrderEntrySP R:043", "Log.txt")
                            i = 0
                            out状態 = "失敗(" & span.innerText & ")"
                            GoTo Exit_Sub
                        End If
                    Next
                    i = 0
                    out状態 = "失敗(0005)"
                End If
            Else
                Call DebugPrint("OrderEntrySP R:044", "Log.txt")
                i = 1
                out状態 = "テスト成功"
                System.Threading.Thread.Sleep(m_option_sleep)
                GoTo Exit_Sub
            End If
        End With
' Common exit for every outcome except timeouts and err: wait, set the return value, then call
' order_confirm.
Exit_Sub:
        '出力
        Call DebugPrint("OrderEntrySP R:045", "Log.txt")
        System.Threading.Thread.Sleep(m_option_sleep)
        OrderEntrySP = i
        Call order_confirm()
        On Error GoTo 0
        Exit Function
err:
        ' Reports the class and method names, last_message(), Err.Description and whatever out状態
        ' held when the fault occurred, then returns -2 without reaching order_confirm.
        Call PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, last_message(), Err.Description, out状態)
        On Error GoTo 0
        i = -2
        OrderEntrySP = i
    End Function
End Class
