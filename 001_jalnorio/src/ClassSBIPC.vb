' Places a compound stock order (IFD, OCO or IFD-OCO) by driving the broker's web pages through
' the MSHTML document of the browser held in ObjIE_SBIPC. OrderEntrySP first checks that the
' existing browser is still on the expected site path and can reach its home page, and logs in
' again when it cannot. It then normalises and validates the arguments, opens the domestic stock
' page, fills code, side and account, and moves to the order form. Each order type has its own
' branch that fills form fields whose ids share a prefix (oco, if and done, ifoco and doneoco);
' the trade password is then entered and the confirmation screen requested. Error text found there
' is mapped to a status string; outside test mode the order is submitted and the result page is
' searched for the acceptance text. Option Compare Text makes the = and Like comparisons below
' case-insensitive, so for example a lower-case ifd still matches IFD.
Option Compare Text

Imports System.Threading
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports MSHTML

Partial Public Class ClassSBIPC
    Inherits ClassBase

    ''' <summary>
    ''' Returns 1 when the order is accepted or, in test mode, when the confirmation screen is
    ''' reached; 0 for most rejections reported by the site and for expiry-list failures; -1 mostly
    ''' for arguments refused before or on the form; -2 for session, page-load and timeout failures
    ''' and for any error caught by ErrHandler. OUT状態 carries the readable outcome and becomes 処理中
    ''' once the login checks pass. The sign of aNum picks buy or sell for margin trades, and its
    ''' absolute value is the quantity.
    ''' </summary>
    Public Function OrderEntrySP(ByVal aCode As String, ByVal aMarket As String, ByVal aNum As Integer, ByVal a執行 As String, ByVal aValue As Double, ByVal a逆指値発動後執行 As String, ByVal a逆指値発動後指値 As Double, ByVal a注文種別 As String, ByVal a子1執行 As String, ByVal a子1Value As Double, ByVal a子1逆指値発動後執行 As String, ByVal a子1逆指値発動後指値 As Double, ByVal a子2Value As Double, ByVal a子2逆指値発動後執行 As String, ByVal a子2逆指値発動後指値 As Double, ByVal a取引区分 As String, ByVal a注文期限 As String, ByVal a子注文期限 As String, ByVal a口座 As String, ByRef OUT状態 As String) As Integer
        Dim ret As Integer
        Dim doc_Genbutsu As MSHTML.HTMLDocument
        Dim i As Integer
        Dim p As String = ""
        ' retIE is the out-flag shared by all the page helpers called below; this method reads a
        ' value of 1 as failure and otherwise carries on.
        Dim retIE As Integer = 0
        Dim Message As String

        On Error GoTo ErrHandler
        ' ErrCD is cleared so that a value left by an earlier call cannot be mistaken for a login
        ' failure reason in the mapping further down.
        ErrCD = 0
        DebugPrint("OrderEntrySP R:000", "Log.txt")

        ret = 0
        ' The function result starts as 0; every exit path later overwrites it with ret, either at
        ' ExitHandler or at ErrHandler.
        OrderEntrySP = ret

        DebugPrint("OrderEntrySP R:0001", "Log.txt")
        ' While the current session is probed, a failing statement is skipped instead of jumping
        ' to ErrHandler, so a missing or dead browser object leaves the decision to the Nothing
        ' check after this block.
        On Error Resume Next
        doc_Genbutsu = ObjIE_SBIPC.Document

        ' A page outside the expected site path means the session cannot be reused: the browser is
        ' closed and the reference dropped, which forces a fresh login below.
        If InStr(doc_Genbutsu.url, ".sbisec.co.jp/ETGate/") = 0 Then
            DebugPrint("OrderEntrySP R:001-1", "Log.txt")
            ObjIE_SBIPC.Quit()
            ObjIE_SBIPC = Nothing
        Else
            ' A retIE of 1 from clicking the home link, or a nonzero IE_CompleteM while waiting
            ' for the お知らせ text, is treated as a lost session, and the browser is discarded the
            ' same way.
            anchorButtonClick(doc_Genbutsu, "alt", "ホーム", retIE)
            If retIE = 1 Then
                DebugPrint("OrderEntrySP R:001-2", "Log.txt")
                ObjIE_SBIPC.Quit()
                ObjIE_SBIPC = Nothing
            ElseIf IE_CompleteM(ObjIE_SBIPC, "お知らせ", 10, 10000) <> 0 Then
                DebugPrint("OrderEntrySP R:001-3", "Log.txt")
                ObjIE_SBIPC.Quit()
                ObjIE_SBIPC = Nothing
            End If
        End If
        ' Resume Next is switched off and ErrHandler re-armed, so from here on any runtime error
        ' ends the call with -2.
        On Error GoTo 0
        On Error GoTo ErrHandler

        DebugPrint("OrderEntrySP R:002", "Log.txt")
        ' Reached with Nothing either from the start or after the probe above discarded the
        ' browser. Logout runs first and Login must then succeed; otherwise ErrCD picks the status
        ' text and the call returns -2. An ErrCD other than 1, 2, 3, 4 or 9 leaves OUT状態 as the
        ' caller passed it.
        If ObjIE_SBIPC Is Nothing Or IsDBNull(ObjIE_SBIPC) Then
            ' 作成失敗した場合
            DebugPrint("OrderEntrySP R:002-1", "Log.txt")
            Call Logout()
            If Login() = False Then
                DebugPrint("OrderEntrySP R:002-2", "Log.txt")
                If ErrCD = 1 Then
                    OUT状態 = "ログイン失敗(IE TimeOut)"
                ElseIf ErrCD = 2 Then
                    OUT状態 = "ログイン失敗(画面表示エラー)"
                ElseIf ErrCD = 3 Then
                    OUT状態 = "ログイン失敗(ID/PW不正)"
                ElseIf ErrCD = 4 Then
                    OUT状態 = "ログイン失敗(サービス停止中)"
                ElseIf ErrCD = 9 Then
                    OUT状態 = "ログイン失敗(システムエラー)"
                End If
                ret = -2
                GoTo ExitHandler
            End If
        End If

        DebugPrint("OrderEntrySP R:003", "Log.txt")
        ' The document is read again because the earlier reference may belong to a browser that
        ' was quit above.
        doc_Genbutsu = ObjIE_SBIPC.Document

        ' A pending important-notice banner stops the call with -2 and a message telling the user
        ' to log in by hand; no further page actions happen. Otherwise TagWait is given 3000 as
        ' its wait argument to find the 国内株式 link, and its absence also returns -2.
        If InStr(doc_Genbutsu.body.outerHTML, "「未確認」の重要なお知らせがございます") <> 0 Then
            DebugPrint("OrderEntrySP R:003-1", "Log.txt")
            DebugMsgBox("未確認の重要なお知らせがあるため正常にログインできませんでした。" & vbCrLf & "手動でログインし、重要なお知らせをご確認下さい。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
            ret = -2
            OUT状態 = "失敗(未確認の重要なお知らせ)"
        ElseIf TagWait(doc_Genbutsu, "a", ">国内株式<", 3000) = False Then
            DebugPrint("OrderEntrySP R:003-2", "Log.txt")
            ret = -2
            OUT状態 = "失敗(国内株式タグなし)"
        Else
            ' From this point OUT状態 reads 処理中 until a later step replaces it, which matters if
            ' ErrHandler fires mid-way and reports the current status.
            OUT状態 = "処理中"
            p = ""

            DebugPrint("OrderEntrySP R:004", "Log.txt")
            ' Full-width and half-width spellings are folded to one key, and IFDO is accepted as
            ' IFDOCO. The key is later clicked as link text on the order form, so it has to match
            ' that tab's label. Any other value returns -1 before the order pages are opened.
            If a注文種別 = "ＩＦＤ" Or a注文種別 = "IFD" Then
                a注文種別 = "IFD"
            ElseIf a注文種別 = "ＯＣＯ" Or a注文種別 = "OCO" Then
                a注文種別 = "OCO"
            ElseIf a注文種別 = "ＩＦＤＯ" Or a注文種別 = "IFDO" Or a注文種別 = "ＩＦＤＯＣＯ" Or a注文種別 = "IFDOCO" Then
                a注文種別 = "IFDOCO"
            Else
                Message = "注文種別指定エラー"
                ret = -1
                OrderEntrySP = ret
                OUT状態 = "失敗(" & Message & ")"
                GoTo ExitHandler
            End If

            ' Only the converted codes t, q, n, f, s or an empty string pass; the empty branches
            ' exist only to accept those values. Anything else calls Excelを手前に設定 and returns -1.
            aMarket = ConvMarketCode(aMarket)
            If aMarket = "t" Or aMarket = "q" Then
            ElseIf aMarket = "n" Then
            ElseIf aMarket = "f" Then
            ElseIf aMarket = "s" Then
            ElseIf aMarket = "" Then
            Else
                ret = -1
                Excelを手前に設定()
                OUT状態 = "失敗(取引市場が不正です)"
                GoTo ExitHandler
            End If

            ' Conv取引区分 has to yield exactly one of 現物, 制度, 無期限 or 1日. These four values drive the
            ' trade_kbn radio below and the payment-limit radio in each order branch.
            a取引区分 = Conv取引区分(a取引区分)
            If a取引区分 <> "現物" And a取引区分 <> "制度" And a取引区分 <> "無期限" And a取引区分 <> "1日" Then
                ret = -1
                Excelを手前に設定()
                OUT状態 = "失敗(指定できない取引区分)"
                GoTo ExitHandler
            End If

            ' Conditions are normalised and then narrowed to half-width, so that the comparisons
            ' against values such as IOC指 and IOC成, written with half-width letters, can match.
            a執行 = StrConv(Conv執行条件(a執行, True), vbNarrow)
            a子1執行 = StrConv(Conv執行条件(a子1執行, True), vbNarrow)
            a子1逆指値発動後執行 = StrConv(Conv執行条件(a子1逆指値発動後執行, True), vbNarrow)
            a子2逆指値発動後執行 = StrConv(Conv執行条件(a子2逆指値発動後執行, True), vbNarrow)

            If aValue = 0 Or IsDBNull(aValue) Then aValue = 0

            DebugPrint("OrderEntrySP R:005", "Log.txt")
            ' Opens the domestic stock page. A nonzero IE_CompleteM returns -2; otherwise the
            ' m_option_sleep pause gives the page extra time before the stock-code input is looked
            ' for.
            anchorButtonClick(doc_Genbutsu, "text", "国内株式", retIE)
            If IE_CompleteM(ObjIE_SBIPC, "", 10, 10) <> 0 Then
                DebugPrint("OrderEntrySP R:005-1", "Log.txt")
                ret = -2
                OUT状態 = "失敗(国内株式ページ表示エラー)"
                GoTo ExitHandler
            Else
                Thread.Sleep(m_option_sleep)
            End If

            ' The stock_sec_code input is the field filled a few steps later; without it the page
            ' is treated as not loaded and the call returns -2.
            If Not TagWait(doc_Genbutsu, "input", "name=stock_sec_code", 3000) Then
                DebugPrint("OrderEntrySP R:005-2", "Log.txt")
                ret = -2
                OUT状態 = "失敗(国内株式ページ表示エラー)"
                GoTo ExitHandler
            End If

            '注文照会URL
            Dim anchor As MSHTML.HTMLAnchorElement
            ' The first link whose text starts with 注文照会 supplies the order-inquiry address,
            ' stored in both m_Shinyou_Url and m_Genbutsu_Url. If no link matches, both fields
            ' keep their previous values.
            Dim enumerator1 As System.Collections.IEnumerator = doc_Genbutsu.getElementsByTagName("a").GetEnumerator
            While enumerator1.MoveNext()
                anchor = enumerator1.Current
                If anchor.innerText Like "注文照会*" Then
                    m_Shinyou_Url = anchor.href
                    m_Genbutsu_Url = anchor.href
                    Exit While
                End If
            End While
            ' Explicit disposal mirrors what For Each does with an enumerator that implements
            ' IDisposable; the same pattern follows every manual enumeration in this function.
            If TypeOf enumerator1 Is IDisposable Then
                TryCast(enumerator1, IDisposable).Dispose()
            End If

            ' trade_kbn radio value: 0 for cash trades whatever the sign, otherwise 2 for a
            ' positive aNum and 3 for zero or negative. Example: aNum = -300 with 制度 selects 3,
            ' and the quantity field later receives 300.
            If a取引区分 = "現物" Then
                p = "0"
            ElseIf aNum > 0 Then
                p = "2" '新規買建て
            Else
                p = "3" '新規売建て
            End If
            RadioClick(doc_Genbutsu, "trade_kbn", p, retIE)

            DebugPrint("OrderEntrySP R:006", "Log.txt")
            InputData(doc_Genbutsu, "name", "stock_sec_code", aCode, retIE)

            '預り区分:
            Dim kakuninAzukari As String = ""
            ' Reads the account-type row of the page. kakuninAzukari becomes 1 when both 特定 and 一般
            ' appear, 2 for only 特定 and 3 for only 一般, and stays empty if neither word appears or
            ' the row is missing. The label test compares the first six characters, including the
            ' space and the full-width colon.
            Dim heading2 As MSHTML.HTMLTableRow
            Dim enumerator6 As System.Collections.IEnumerator = doc_Genbutsu.getElementsByTagName("tr").GetEnumerator
            While enumerator6.MoveNext()
                heading2 = enumerator6.Current
                Dim innerText As String = heading2.innerText
                If Left(innerText, 6) = "預り区分 ：" Then
                    If InStr(innerText, "特定") > 0 And InStr(innerText, "一般") > 0 Then
                        kakuninAzukari = "1"
                        Exit While
                    ElseIf InStr(innerText, "特定") > 0 And InStr(innerText, "一般") = 0 Then
                        kakuninAzukari = "2"
                        Exit While
                    ElseIf InStr(innerText, "特定") = 0 And InStr(innerText, "一般") > 0 Then
                        kakuninAzukari = "3"
                        Exit While
                    Else
                        Exit While
                    End If
                End If
            End While
            If TypeOf enumerator6 Is IDisposable Then
                TryCast(enumerator6, IDisposable).Dispose()
            End If

            ' Rejects only a clear mismatch: 特定 requested when only 一般 is offered, or 一般 when only
            ' 特定 is offered. Other a口座 values, or an empty kakuninAzukari, pass this check.
            If (a口座 = "特定" And kakuninAzukari = "3") Or (a口座 = "一般" And kakuninAzukari = "2") Then
                ret = -2
                OUT状態 = "失敗(口座指定エラー)"
                GoTo ExitHandler
            End If

            DebugPrint("OrderEntrySP R:007", "Log.txt")
            ' ACT_order moves to the order form. IE_CompleteL returning 1 is the timeout reported
            ' as a price-display timeout; any other value continues after a pause.
            InputButtonClick(doc_Genbutsu, "name", "ACT_order", retIE)
            If IE_CompleteL(ObjIE_SBIPC, "", 10, 10) = 1 Then
                DebugPrint("OrderEntrySP R:007-1", "Log.txt")
                ret = -2
                OUT状態 = "失敗(株価表示でタイムアウト)"
                GoTo ExitHandler
            Else
                Thread.Sleep(m_option_sleep)
            End If

            DebugPrint("OrderEntry   R:D004", "Log.txt")
            ' The not-found text means the stock code matched nothing, which is an argument
            ' problem and returns -1. A missing quantity input on an otherwise loaded page returns
            ' -2 instead.
            If InStr(doc_Genbutsu.body.innerHTML, "該当する銘柄情報は見つかりませんでした") <> 0 Then
                DebugPrint("OrderEntrySP R:007-2", "Log.txt")
                ret = -1
                OUT状態 = "失敗(対象銘柄が無い)"
                GoTo ExitHandler
            End If
            If Not TagWait(doc_Genbutsu, "input", "id=input_quantity", 3000) Then
                DebugPrint("OrderEntrySP R:007-3", "Log.txt")
                ret = -2
                OUT状態 = "失敗(注文入力表示エラー)"
                GoTo ExitHandler
            Else
                Thread.Sleep(m_option_sleep)
            End If


            ' Selling in a cash account is refused only here, after the pages have been navigated,
            ' and returns -1.
            If a取引区分 = "現物" And aNum < 0 Then
                ret = -1
                OUT状態 = "失敗(現物で売り建て)"
                GoTo ExitHandler
            End If

            ' The quantity is always the absolute value, because the sign has already been used to
            ' choose trade_kbn.
            InputData(doc_Genbutsu, "ID", "input_quantity", Math.Abs(aNum), retIE)

            ' Clicking the order-type tab shows the fields of the matching branch below. A wait
            ' result of 1 only records ErrCD = 1; the code carries on after the pause.
            anchorButtonClick(doc_Genbutsu, "text", a注文種別, retIE)
            If IE_CompleteM(ObjIE_SBIPC, "", 100, 10) = 1 Then
                ErrCD = 1
            End If
            Thread.Sleep(m_option_sleep)

            ' OCO uses 子1 as the limit leg (oco1 ids) and 子2 as the stop leg (oco2 ids). a子1執行 may
            ' be only 不成 or 指値; 指値 leaves the condition list as the page set it, and anything else
            ' returns -1.
            If a注文種別 = "OCO" Then
                DebugPrint("OrderEntry   R:D008", "Log.txt")
                If a子1執行 = "不成" Then
                    SelectItemT(doc_Genbutsu, "oco1_sasine_condition", "不成", retIE)
                ElseIf a子1執行 = "指値" Then

                Else
                    ret = -1
                    OUT状態 = "失敗(指定できないOCO1執行区分)"
                    GoTo ExitHandler
                End If
                InputData(doc_Genbutsu, "ID", "oco1_input_price", a子1Value, retIE)
                ' a子2Value is the trigger price of the stop leg. After triggering, 指値 clicks
                ' sashine_oco and fills oco2_gsn_input_price, and 成行 clicks nariyuki_oco; any
                ' other value returns -1.
                InputData(doc_Genbutsu, "ID", "oco2_input_trigger_price", a子2Value, retIE)

                If a子2逆指値発動後執行 = "指値" Then
                    ' getElementById returning Nothing here makes the click raise an error, which
                    ' ends the call through ErrHandler with -2.
                    CType(doc_Genbutsu.getElementById("sashine_oco"), HTMLInputElement).click()

                    InputData(doc_Genbutsu, "ID", "oco2_gsn_input_price", a子2逆指値発動後指値, retIE)
                ElseIf a子2逆指値発動後執行 = "成行" Then
                    CType(doc_Genbutsu.getElementById("nariyuki_oco"), HTMLInputElement).click()

                Else
                    ret = -1
                    OUT状態 = "失敗(指定できないOCO2逆指値発動後執行区分)"
                    GoTo ExitHandler
                End If

                DebugPrint("OrderEntry   R:D008-1", "Log.txt")
                ' When leg 1 is 不成, the hidden condition field of leg 2 is set to F directly,
                ' without going through a visible control.
                If a子1執行 = "不成" Then
                    CType(doc_Genbutsu.getElementById("oco2_gsn_sasine_condition_hidden"), HTMLInputElement).value = "F"
                End If

                DebugPrint("OrderEntry   R:D008-2", "Log.txt")
                ' An empty a注文期限 means today only. Otherwise characters 3-4, 5-6 and 7-8 of the
                ' value are joined with slashes to form the list text, so abcdefgh becomes
                ' cd/ef/gh. A retIE of 1 from SelectItemT ends the call with 0 and a period error.
                If a注文期限 = "" Then
                    RadioClick(doc_Genbutsu, "oco_selected_limit_in", "this_day", retIE)
                Else
                    RadioClick(doc_Genbutsu, "oco_selected_limit_in", "kikan", retIE)
                    Dim mm As String
                    mm = Mid(a注文期限, 3, 2) & "/" & Mid(a注文期限, 5, 2) & "/" & Mid(a注文期限, 7, 2)
                    SelectItemT(doc_Genbutsu, "oco_limit_in", mm, retIE)
                    If retIE = 1 Then
                        ret = 0
                        OUT状態 = "失敗(期間指定エラー)"
                        GoTo ExitHandler
                    End If
                End If

                DebugPrint("OrderEntry   R:D008-3", "Log.txt")
                ' Inside the oco table, the first row starting with 預り区分 is searched for a cell
                ' whose trimmed text is a口座 followed by 預り, and the first input in that cell is
                ' clicked. Whether or not a cell matches, the row search stops after that row, and
                ' a missing input is passed over without error.
                Dim table As MSHTML.HTMLTable
                table = CType(doc_Genbutsu.getElementById("oco"), MSHTML.HTMLTable)

                Dim tr1 As MSHTML.HTMLTableRow
                Dim trEnum As System.Collections.IEnumerator = table.getElementsByTagName("tr").GetEnumerator
                While trEnum.MoveNext()
                    tr1 = trEnum.Current
                    If Left(tr1.innerText, 4) = "預り区分" Then
                        Dim c As MSHTML.HTMLTableCell
                        Dim cellEnum As System.Collections.IEnumerator = tr1.getElementsByTagName("td").GetEnumerator
                        While cellEnum.MoveNext()
                            c = cellEnum.Current
                            If Trim(c.innerText) = a口座 & "預り" Then
                                If c.getElementsByTagName("input").length > 0 Then
                                    CType(c.getElementsByTagName("input").item(0), HTMLInputElement).click()
                                    Exit While
                                Else
                                    Exit While
                                End If
                            End If
                        End While
                        If TypeOf cellEnum Is IDisposable Then
                            TryCast(cellEnum, IDisposable).Dispose()
                        End If
                        Exit While
                    End If
                End While
                If TypeOf trEnum Is IDisposable Then
                    TryCast(trEnum, IDisposable).Dispose()
                End If

                DebugPrint("OrderEntry   R:D08-4", "Log.txt")
                ' retIE is cleared so that only the payment-limit clicks decide the check below.
                ' For 無期限, value 9 is tried first and C is clicked when 9 reports 1; 現物 clicks
                ' nothing and passes.
                retIE = 0
                If a取引区分 = "制度" Then
                    RadioClick(doc_Genbutsu, "oco_payment_limit", "6", retIE)
                ElseIf a取引区分 = "無期限" Then
                    RadioClick(doc_Genbutsu, "oco_payment_limit", "9", retIE)
                    If retIE = 1 Then
                        RadioClick(doc_Genbutsu, "oco_payment_limit", "C", retIE)
                    End If
                ElseIf a取引区分 = "1日" Then
                    RadioClick(doc_Genbutsu, "oco_payment_limit", "D", retIE)
                End If
                If retIE = 1 Then
                    ret = -1
                    OUT状態 = "失敗(指定した取引区分が選択できない)"
                    GoTo ExitHandler
                End If

                DebugPrint("OrderEntry   R:D008-5", "Log.txt")
            ElseIf a注文種別 = "IFD" Then

                ' IFD first leg, on if_ ids, chosen by a執行. Limit styles set the kind radio to a
                ' space and, except plain 指値, pick the condition from a list, with aValue as the
                ' price. Market styles, including an empty value, set N. 逆指 sets G with aValue as
                ' the trigger price.
                DebugPrint("OrderEntry   R:D009", "Log.txt")
                If a執行 = "指値" Or a執行 = "寄指" Or a執行 = "引指" Or a執行 = "不成" Or a執行 = "IOC指" Then
                    DebugPrint("OrderEntry   R:D009-1", "Log.txt")
                    RadioClick(doc_Genbutsu, "if_in_sasinari_kbn", " ", retIE)
                    If a執行 = "寄指" Or a執行 = "引指" Or a執行 = "不成" Or a執行 = "IOC指" Then
                        SelectItemT(doc_Genbutsu, "if_sasine_condition", a執行, retIE)
                    End If
                    InputData(doc_Genbutsu, "ID", "if_input_price", aValue, retIE)
                ElseIf a執行 = "" Or a執行 = "成行" Or a執行 = "寄成" Or a執行 = "引成" Or a執行 = "IOC成" Then
                    DebugPrint("OrderEntry   R:D009-2", "Log.txt")
                    RadioClick(doc_Genbutsu, "if_in_sasinari_kbn", "N", retIE)
                    If a執行 = "寄成" Or a執行 = "引成" Or a執行 = "IOC成" Then
                        SelectItemT(doc_Genbutsu, "if_nariyuki_condition", a執行, retIE)
                    End If
                ElseIf a執行 = "逆指" Then
                    DebugPrint("OrderEntry   R:D009-3", "Log.txt")
                    RadioClick(doc_Genbutsu, "if_in_sasinari_kbn", "G", retIE)
                    InputData(doc_Genbutsu, "ID", "if_input_trigger_price", aValue, retIE)

                    ' After a stop triggers, 指値, 引指 and 不成 take the limit path with a逆指値発動後指値 as
                    ' the price, while empty, 成行 and 引成 take the market path; other values leave
                    ' both radios as the page had them.
                    If a逆指値発動後執行 = "指値" Or a逆指値発動後執行 = "引指" Or a逆指値発動後執行 = "不成" Then
                        RadioClick(doc_Genbutsu, "if_gsn_sasinari_kbn", " ", retIE)
                        If a逆指値発動後執行 = "引指" Or a逆指値発動後執行 = "不成" Then
                            SelectItemT(doc_Genbutsu, "if_gsn_sasine_condition", a逆指値発動後執行, retIE)
                        End If
                        InputData(doc_Genbutsu, "ID", "if_gsn_input_price", a逆指値発動後指値, retIE)
                    ElseIf a逆指値発動後執行 = "" Or a逆指値発動後執行 = "成行" Or a逆指値発動後執行 = "引成" Then
                        RadioClick(doc_Genbutsu, "if_gsn_sasinari_kbn", "N", retIE)
                        If a逆指値発動後執行 = "引成" Then
                            SelectItemT(doc_Genbutsu, "if_gsn_nariyuki_condition", a逆指値発動後執行, retIE)
                        End If
                    End If
                Else
                    ret = -1
                    OUT状態 = "失敗(指定できないIFD1執行区分)"
                    GoTo ExitHandler
                End If

                DebugPrint("OrderEntry   R:D09-4", "Log.txt")
                ' Same expiry handling as in the OCO branch, applied to the if_ fields.
                If a注文期限 = "" Then
                    RadioClick(doc_Genbutsu, "if_selected_limit_in", "this_day", retIE)
                Else
                    RadioClick(doc_Genbutsu, "if_selected_limit_in", "kikan", retIE)
                    Dim mm As String
                    mm = Mid(a注文期限, 3, 2) & "/" & Mid(a注文期限, 5, 2) & "/" & Mid(a注文期限, 7, 2)
                    SelectItemT(doc_Genbutsu, "if_limit_in", mm, retIE)
                    If retIE = 1 Then
                        ret = 0
                        OUT状態 = "失敗(期間指定エラー)"
                        GoTo ExitHandler
                    End If
                End If

                DebugPrint("OrderEntry   R:D009-5", "Log.txt")
                ' The account row of the ifd table is matched the same way as in the OCO branch.
                Dim table As MSHTML.HTMLTable
                table = CType(doc_Genbutsu.getElementById("ifd"), MSHTML.HTMLTable)

                Dim tr1 As MSHTML.HTMLTableRow
                Dim trEnum As System.Collections.IEnumerator = table.getElementsByTagName("tr").GetEnumerator
                While trEnum.MoveNext()
                    tr1 = trEnum.Current
                    If Left(tr1.innerText, 4) = "預り区分" Then
                        Dim c As MSHTML.HTMLTableCell
                        Dim cellEnum As System.Collections.IEnumerator = tr1.getElementsByTagName("td").GetEnumerator
                        While cellEnum.MoveNext()
                            c = cellEnum.Current
                            If Trim(c.innerText) = a口座 & "預り" Then
                                If c.getElementsByTagName("input").length > 0 Then
                                    CType(c.getElementsByTagName("input").item(0), HTMLInputElement).click()
                                    Exit While
                                Else
                                    Exit While
                                End If
                            End If
                        End While
                        If TypeOf cellEnum Is IDisposable Then
                            TryCast(cellEnum, IDisposable).Dispose()
                        End If
                        Exit While
                    End If
                End While
                If TypeOf trEnum Is IDisposable Then
                    TryCast(trEnum, IDisposable).Dispose()
                End If

                DebugPrint("OrderEntry   R:D009-6", "Log.txt")
                ' Same payment-limit mapping as in OCO: 6 for 制度, 9 then C for 無期限, D for 1日.
                If a取引区分 = "制度" Then
                    RadioClick(doc_Genbutsu, "ifd_payment_limit", "6", retIE)
                ElseIf a取引区分 = "無期限" Then
                    RadioClick(doc_Genbutsu, "ifd_payment_limit", "9", retIE)
                    If retIE = 1 Then
                        RadioClick(doc_Genbutsu, "ifd_payment_limit", "C", retIE)
                    End If
                ElseIf a取引区分 = "1日" Then
                    RadioClick(doc_Genbutsu, "ifd_payment_limit", "D", retIE)
                End If
                If retIE = 1 Then
                    ret = -1
                    OUT状態 = "失敗(指定した取引区分が選択できない)"
                    GoTo ExitHandler
                End If

                DebugPrint("OrderEntry   R:D009-7", "Log.txt")
                ' The second leg (done_ ids) takes only limit styles or 逆指; market execution is
                ' not offered for it, so any other a子1執行 returns -1 with the IFD2 message.
                If a子1執行 = "指値" Or a子1執行 = "引指" Or a子1執行 = "不成" Then
                    RadioClick(doc_Genbutsu, "done_in_sasinari_kbn", " ", retIE)
                    If a子1執行 = "引指" Or a子1執行 = "不成" Then
                        SelectItemT(doc_Genbutsu, "done_sasine_condition", a子1執行, retIE)
                    End If
                    InputData(doc_Genbutsu, "ID", "done_input_price", a子1Value, retIE)
                ElseIf a子1執行 = "逆指" Then
                    RadioClick(doc_Genbutsu, "done_in_sasinari_kbn", "G", retIE)
                    ' For a stop second leg, a子1Value is the trigger price, and the post-trigger
                    ' choice follows the same limit and market split as the first leg, using the
                    ' 子1 post-trigger arguments.
                    InputData(doc_Genbutsu, "ID", "done_input_trigger_price", a子1Value, retIE)

                    If a子1逆指値発動後執行 = "指値" Or a子1逆指値発動後執行 = "引指" Or a子1逆指値発動後執行 = "不成" Then
                        RadioClick(doc_Genbutsu, "done_gsn_sasinari_kbn", " ", retIE)
                        If a子1逆指値発動後執行 = "引指" Or a子1逆指値発動後執行 = "不成" Then
                            SelectItemT(doc_Genbutsu, "done_gsn_sasine_condition", a子1逆指値発動後執行, retIE)
                        End If
                        InputData(doc_Genbutsu, "ID", "done_gsn_input_price", a子1逆指値発動後指値, retIE)
                    ElseIf a子1逆指値発動後執行 = "" Or a子1逆指値発動後執行 = "成行" Or a子1逆指値発動後執行 = "引成" Then
                        RadioClick(doc_Genbutsu, "done_gsn_sasinari_kbn", "N", retIE)
                        If a子1逆指値発動後執行 = "引成" Then
                            SelectItemT(doc_Genbutsu, "done_gsn_nariyuki_condition", a子1逆指値発動後執行, retIE)
                        End If
                    End If
                Else
                    ret = -1
                    OUT状態 = "失敗(指定できないIFD2執行区分)"
                    GoTo ExitHandler
                End If

                DebugPrint("OrderEntry   R:D009-8", "Log.txt")
                ' The child leg has its own expiry, a子注文期限, turned into done_limit_in text with
                ' the same character positions as the parent expiry.
                If a子注文期限 = "" Then
                    RadioClick(doc_Genbutsu, "done_selected_limit_in", "this_day", retIE)
                Else
                    RadioClick(doc_Genbutsu, "done_selected_limit_in", "kikan", retIE)
                    Dim mm As String
                    mm = Mid(a子注文期限, 3, 2) & "/" & Mid(a子注文期限, 5, 2) & "/" & Mid(a子注文期限, 7, 2)
                    SelectItemT(doc_Genbutsu, "done_limit_in", mm, retIE)
                    If retIE = 1 Then
                        ret = 0
                        OUT状態 = "失敗(IFD2期間指定エラー)"
                        GoTo ExitHandler
                    End If
                End If
                DebugPrint("OrderEntry   R:D009-9", "Log.txt")

            ElseIf a注文種別 = "IFDOCO" Then

                ' IFDOCO: the first leg mirrors the IFD first leg on ifoco_ ids, and a refused
                ' execution value reuses the IFD1 message text.
                DebugPrint("OrderEntry   R:D010", "Log.txt")
                If a執行 = "指値" Or a執行 = "寄指" Or a執行 = "引指" Or a執行 = "不成" Or a執行 = "IOC指" Then
                    DebugPrint("OrderEntry   R:D010-1", "Log.txt")
                    RadioClick(doc_Genbutsu, "ifoco_in_sasinari_kbn", " ", retIE)
                    If a執行 = "寄指" Or a執行 = "引指" Or a執行 = "不成" Or a執行 = "IOC指" Then
                        SelectItemT(doc_Genbutsu, "ifoco_sasine_condition", a執行, retIE)
                    End If
                    InputData(doc_Genbutsu, "ID", "ifoco_input_price", aValue, retIE)
                ElseIf a執行 = "" Or a執行 = "成行" Or a執行 = "寄成" Or a執行 = "引成" Or a執行 = "IOC成" Then
                    DebugPrint("OrderEntry   R:D010-2", "Log.txt")
                    RadioClick(doc_Genbutsu, "ifoco_in_sasinari_kbn", "N", retIE)
                    If a執行 = "寄成" Or a執行 = "引成" Or a執行 = "IOC成" Then
                        SelectItemT(doc_Genbutsu, "ifoco_nariyuki_condition", a執行, retIE)
                    End If
                ElseIf a執行 = "逆指" Then
                    DebugPrint("OrderEntry   R:D010-3", "Log.txt")
                    RadioClick(doc_Genbutsu, "ifoco_in_sasinari_kbn", "G", retIE)
                    InputData(doc_Genbutsu, "ID", "ifoco_input_trigger_price", aValue, retIE)

                    If a逆指値発動後執行 = "指値" Or a逆指値発動後執行 = "引指" Or a逆指値発動後執行 = "不成" Then
                        RadioClick(doc_Genbutsu, "ifoco_gsn_sasinari_kbn", " ", retIE)
                        If a逆指値発動後執行 = "引指" Or a逆指値発動後執行 = "不成" Then
                            SelectItemT(doc_Genbutsu, "ifoco_gsn_sasine_condition", a逆指値発動後執行, retIE)
                        End If
                        InputData(doc_Genbutsu, "ID", "ifoco_gsn_input_price", a逆指値発動後指値, retIE)
                    ElseIf a逆指値発動後執行 = "" Or a逆指値発動後執行 = "成行" Or a逆指値発動後執行 = "引成" Then
                        RadioClick(doc_Genbutsu, "ifoco_gsn_sasinari_kbn", "N", retIE)
                        If a逆指値発動後執行 = "引成" Then
                            SelectItemT(doc_Genbutsu, "ifoco_gsn_nariyuki_condition", a逆指値発動後執行, retIE)
                        End If
                    End If
                Else
                    DebugPrint("OrderEntry   R:D010-4", "Log.txt")
                    ret = -1
                    OUT状態 = "失敗(指定できないIFD1執行区分)"
                    GoTo ExitHandler
                End If

                DebugPrint("OrderEntry   R:D010-5", "Log.txt")
                ' Parent expiry for IFDOCO goes to the ifoco_ fields; the character positions are
                ' the same as above.
                If a注文期限 = "" Then
                    RadioClick(doc_Genbutsu, "ifoco_selected_limit_in", "this_day", retIE)
                Else
                    RadioClick(doc_Genbutsu, "ifoco_selected_limit_in", "kikan", retIE)
                    Dim mm As String
                    mm = Mid(a注文期限, 3, 2) & "/" & Mid(a注文期限, 5, 2) & "/" & Mid(a注文期限, 7, 2)
                    SelectItemT(doc_Genbutsu, "ifoco_limit_in", mm, retIE)
                    If retIE = 1 Then
                        ret = 0
                        OUT状態 = "失敗(期間指定エラー)"
                        GoTo ExitHandler
                    End If
                End If

                DebugPrint("OrderEntry   R:D010-6", "Log.txt")
                Dim table As MSHTML.HTMLTable
                ' Account selection inside the ifdoco table, using the same row and cell matching
                ' as the other branches.
                table = CType(doc_Genbutsu.getElementById("ifdoco"), MSHTML.HTMLTable)

                Dim tr1 As MSHTML.HTMLTableRow
                Dim trEnum As System.Collections.IEnumerator = table.getElementsByTagName("tr").GetEnumerator
                While trEnum.MoveNext()
                    tr1 = trEnum.Current
                    If Left(tr1.innerText, 4) = "預り区分" Then
                        Dim c As MSHTML.HTMLTableCell
                        Dim cellEnum As System.Collections.IEnumerator = tr1.getElementsByTagName("td").GetEnumerator
                        While cellEnum.MoveNext()
                            c = cellEnum.Current
                            If Trim(c.innerText) = a口座 & "預り" Then
                                If c.getElementsByTagName("input").length > 0 Then
                                    CType(c.getElementsByTagName("input").item(0), HTMLInputElement).click()
                                    Exit While
                                Else
                                    Exit While
                                End If
                            End If
                        End While
                        If TypeOf cellEnum Is IDisposable Then
                            TryCast(cellEnum, IDisposable).Dispose()
                        End If
                        Exit While
                    End If
                End While
                If TypeOf trEnum Is IDisposable Then
                    TryCast(trEnum, IDisposable).Dispose()
                End If

                DebugPrint("OrderEntry   R:D010-7", "Log.txt")
                ' The payment-limit radio group here is ifdoco_payment_limit, with the same value
                ' mapping.
                If a取引区分 = "制度" Then
                    RadioClick(doc_Genbutsu, "ifdoco_payment_limit", "6", retIE)
                ElseIf a取引区分 = "無期限" Then
                    RadioClick(doc_Genbutsu, "ifdoco_payment_limit", "9", retIE)
                    If retIE = 1 Then
                        RadioClick(doc_Genbutsu, "ifdoco_payment_limit", "C", retIE)
                    End If
                ElseIf a取引区分 = "1日" Then
                    RadioClick(doc_Genbutsu, "ifdoco_payment_limit", "D", retIE)
                End If
                If retIE = 1 Then
                    ret = -1
                    OUT状態 = "失敗(指定した取引区分が選択できない)"
                    GoTo ExitHandler
                End If

                DebugPrint("OrderEntry   R:D010-8", "Log.txt")
                ' The OCO pair after the fill uses doneoco1 for the limit leg and doneoco2 for the
                ' stop leg. Unlike the plain OCO branch, the post-trigger choice of the stop leg
                ' is made through the doneoco2_gsn_sasinari_kbn radio: a space for 指値, N for 成行.
                If a子1執行 = "不成" Then
                    SelectItemT(doc_Genbutsu, "doneoco1_sasine_condition", a子1執行, retIE)
                ElseIf a子1執行 = "指値" Then

                Else
                    ret = -1
                    OUT状態 = "失敗(指定できないOCO1執行区分)"
                    GoTo ExitHandler
                End If
                InputData(doc_Genbutsu, "ID", "doneoco1_input_price", a子1Value, retIE)
                InputData(doc_Genbutsu, "ID", "doneoco2_input_trigger_price", a子2Value, retIE)

                If a子2逆指値発動後執行 = "指値" Then
                    RadioClick(doc_Genbutsu, "doneoco2_gsn_sasinari_kbn", " ", retIE)
                    InputData(doc_Genbutsu, "ID", "doneoco2_gsn_input_price", a子2逆指値発動後指値, retIE)
                ElseIf a子2逆指値発動後執行 = "成行" Then
                    RadioClick(doc_Genbutsu, "doneoco2_gsn_sasinari_kbn", "N", retIE)
                Else
                    ret = -1
                    OUT状態 = "失敗(指定できないOCO2執行区分)"
                    GoTo ExitHandler
                End If

                If a子1執行 = "不成" Then
                    ' As in the OCO branch, a 不成 first leg also sets the hidden condition of the
                    ' stop leg to F.
                    CType(doc_Genbutsu.getElementById("doneoco2_gsn_sasine_condition_hidden"), HTMLInputElement).value = "F"
                End If

                DebugPrint("OrderEntry   R:D010-9", "Log.txt")
                ' The child expiry reuses the done_selected_limit_in and done_limit_in names that
                ' the IFD branch also uses.
                If a子注文期限 = "" Then
                    RadioClick(doc_Genbutsu, "done_selected_limit_in", "this_day", retIE)
                Else
                    RadioClick(doc_Genbutsu, "done_selected_limit_in", "kikan", retIE)
                    Dim mm As String
                    mm = Mid(a子注文期限, 3, 2) & "/" & Mid(a子注文期限, 5, 2) & "/" & Mid(a子注文期限, 7, 2)
                    SelectItemT(doc_Genbutsu, "done_limit_in", mm, retIE)
                    If retIE = 1 Then
                        ret = 0
                        OUT状態 = "失敗(IFD2期間指定エラー)"
                        GoTo ExitHandler
                    End If
                End If
            End If

            DebugPrint("OrderEntry   R:D011", "Log.txt")
            ' The trade password from m_pin is typed for every order type, after the
            ' branch-specific fields.
            InputData(doc_Genbutsu, "name", "trade_pwd", m_pin, retIE)
            Thread.Sleep(m_option_sleep)

            Dim anchor5 As MSHTML.HTMLAnchorElement
            ' botton1 requests the confirmation screen. If it is not found, the click raises an
            ' error and the call ends in ErrHandler with -2. A timeout of 1 from the wait returns
            ' -2 with its own status.
            anchor5 = CType(doc_Genbutsu.getElementById("botton1"), MSHTML.HTMLAnchorElement)
            anchor5.click()
            If IE_CompleteM(ObjIE_SBIPC, "", 10, 10) = 1 Then
                ret = -2
                OUT状態 = "失敗(注文内容確認画面でタイムアウト)"
                GoTo ExitHandler
            End If
            Thread.Sleep(m_option_sleep)

            DebugPrint("OrderEntry   R:D012", "Log.txt")
            ' The confirmation screen is recognised by an h2 whose text starts with 注文確認; without
            ' it the page is read as an error page.
            Dim kakuninFlag As Integer = 0
            Dim kakunin2 As MSHTML.HTMLHeadElement

            Dim enumerator3 As System.Collections.IEnumerator = doc_Genbutsu.getElementsByTagName("h2").GetEnumerator
            While enumerator3.MoveNext()
                kakunin2 = enumerator3.Current
                If kakunin2.innerText Like "注文確認*" Then
                    kakuninFlag = 1
                    Exit While
                End If
            End While
            If TypeOf enumerator3 Is IDisposable Then
                TryCast(enumerator3, IDisposable).Dispose()
            End If

            DebugPrint("OrderEntry   R:D013", "Log.txt")
            Message = ""
            If kakuninFlag = 0 Then
                DebugPrint("OrderEntry   R:D013-1", "Log.txt")

                Dim kakunin4 As MSHTML.HTMLParaElement
                ' The loop does not stop at a match, so when several paragraphs have a class
                ' starting with fl01 fRed01, the text of the last one becomes Message.
                Dim enumerator4 As System.Collections.IEnumerator = doc_Genbutsu.getElementsByTagName("p").GetEnumerator
                While enumerator4.MoveNext()
                    kakunin4 = enumerator4.Current
                    If kakunin4.className Like "fl01 fRed01*" Then
                        Message = kakunin4.innerText
                    End If
                End While
                If TypeOf enumerator4 Is IDisposable Then
                    TryCast(enumerator4, IDisposable).Dispose()
                End If

                ' Each recognised rejection sets a status and a code. -2 goes to a wrong or
                ' missing trade password, a deposit shortfall, 翌日基準値算出中, and 余力不足 when
                ' m_option_余力不足時中断 is set; the others get -1 or 0. The order of the tests matters:
                ' most read Message, while a few search the whole body.
                If Message Like "*ご選択された銘柄・市場での信用取引は*お取扱しておりません*" Then
                    DebugPrint("OrderEntry   R:D013-2", "Log.txt")
                    OUT状態 = "失敗(信用規制)"
                    ret = 0
                ElseIf InStr(doc_Genbutsu.body.innerHTML, "一般信用新規売建注文は受付停止中です") > 0 Then
                    DebugPrint("OrderEntry   R:D013-3", "Log.txt")
                    ret = 0
                    OUT状態 = "失敗(受付時間外)"
                ElseIf Message Like "*規制により*は発注できません*" Then
                    DebugPrint("OrderEntry   R:D013-4", "Log.txt")
                    OUT状態 = "失敗(信用規制)"
                    ret = 0
                ElseIf InStr(doc_Genbutsu.body.innerHTML, "最低委託保証金を") > 0 Then
                    DebugPrint("OrderEntry   R:D013-5", "Log.txt")
                    ret = -2
                    OUT状態 = "失敗(委託保証金不足)"
                ElseIf InStr(Message, "売買単位が誤っております") > 0 Then
                    DebugPrint("OrderEntry   R:D013-6", "Log.txt")
                    OUT状態 = "失敗(売買単位NG)"
                    ret = -1
                    DebugMsgBox(aCode & ":数量が銘柄の取引単位に従っていません。翌日分割/単元変更される銘柄の可能性があります。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                ElseIf InStr(Message, "信用建余力が不足しております") > 0 Or InStr(Message, "現金担保が不足しております") > 0 Then
                    DebugPrint("OrderEntry   R:D013-7", "Log.txt")
                    OUT状態 = "失敗(余力不足)"
                    ' m_option_余力不足時中断 decides whether a buying-power or cash-collateral shortfall
                    ' stops with -2 or is reported as -1.
                    If m_option_余力不足時中断 = True Then
                        ret = -2
                    Else
                        ret = -1
                    End If
                ElseIf Message Like "*株数*半角数字*入力*" Then
                    DebugPrint("OrderEntry   R:D013-8", "Log.txt")
                    OUT状態 = "失敗(株数が数字以外)"
                    ret = -1
                ElseIf InStr(Message, "翌日基準値算出中") > 0 Then
                    DebugPrint("OrderEntry   R:D013-9", "Log.txt")
                    OUT状態 = "失敗(翌日基準値算出中)"
                    ret = -2
                    DebugMsgBox("翌日基準値算出中のためご注文を受け付けできません。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                ElseIf InStr(Message, "IOC注文は取引所立会時間外の発注はできません") > 0 Then
                    DebugPrint("OrderEntry   R:D013-10", "Log.txt")
                    OUT状態 = "失敗(IOC注文エラー)"
                    ret = -1
                ElseIf InStr(Message, "価格の入力が正しくありません") > 0 Then
                    DebugPrint("OrderEntry   R:D013-11", "Log.txt")
                    OUT状態 = "失敗(指値注文の価格エラー)"
                    ret = -1
                    DebugMsgBox("指値注文の価格エラーです。呼値単位となっていない可能性がありますのでご確認下さい。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                ElseIf InStr(Message, "呼値単位で入力されているかをご確認くだ") > 0 Then
                    DebugPrint("OrderEntry   R:D013-12", "Log.txt")
                    OUT状態 = "失敗(呼値単位エラー)"
                    ret = -1

                ElseIf InStr(Message, "取引パスワードが間違って入力されています") > 0 Then
                    DebugPrint("OrderEntry   R:D013-13", "Log.txt")
                    OUT状態 = "失敗(取引パスワードが違います)"
                    ret = -2
                ElseIf InStr(Message, "取引パスワードが入力されていません") > 0 Then
                    DebugPrint("OrderEntry   R:D013-14", "Log.txt")
                    OUT状態 = "失敗(取引パスワードの入力なし)"
                    ret = -2
                ElseIf InStr(Message, "注文価格が制限値幅を超えています") > 0 Then
                    DebugPrint("OrderEntry   R:D013-15", "Log.txt")
                    OUT状態 = "失敗(指値が制限値幅の範囲外)"
                    ret = 0
                ElseIf InStr(Message, "注文価格(IFD2)が制限値幅を超えています") > 0 Then
                    DebugPrint("OrderEntry   R:D013-16", "Log.txt")
                    OUT状態 = "失敗(指値が制限値幅の範囲外)"
                    ret = 0
                ElseIf Message Like "*OCO1注文価格*OCO2参照価格*が適切ではありません*" Then
                    DebugPrint("OrderEntry   R:D013-17", "Log.txt")
                    OUT状態 = "失敗(OCO1注文価格vsOCO2参照価格が不適切)"
                    ret = 0
                ElseIf Message Like "*注文価格(IFD2)が*適切ではありません*" Then
                    DebugPrint("OrderEntry   R:D013-18", "Log.txt")
                    OUT状態 = "失敗(IFD2注文価格が不適切)"
                    ret = 0
                ElseIf Message Like "*ご選択された期間指定(IFD2)の日付までのご注文を受付できません*" Then
                    DebugPrint("OrderEntry   R:D013-19", "Log.txt")
                    OUT状態 = "失敗(IFD2期間指定エラー)"
                    ret = 0
                ElseIf InStr(Message, "OCO1注文価格およびOCO2参照価格が、適切ではありません") > 0 Then
                    DebugPrint("OrderEntry   R:D013-20", "Log.txt")
                    OUT状態 = "失敗(OCO1､OCO2価格が不適切)"
                    ret = 0
                ElseIf InStr(Message, "一般信用新規売建注文は現在受付停止中です") > 0 Then
                    DebugPrint("OrderEntry   R:D013-21", "Log.txt")
                    OUT状態 = "一般信用新規売建注文受付停止中"
                    ret = 0
                Else
                    DebugPrint("OrderEntry   R:D013-22", "Log.txt")
                    OUT状態 = "失敗(" & Message & ")"
                    ret = 0
                End If
            Else

                DebugPrint("OrderEntry   R:D014", "Log.txt")
                ' In test mode the call stops at the confirmation screen and reports 1 without
                ' clicking 注文発注, so no order is submitted.
                If m_option_Testmode Then
                    DebugPrint("OrderEntry   R:D015", "Log.txt")
                    ret = 1
                    OUT状態 = "テスト成功"
                Else
                    DebugPrint("OrderEntry   R:D016", "Log.txt")
                    anchorButtonClick(doc_Genbutsu, "alt", "注文発注", retIE)
                    ' A timeout of 1 after submitting returns -2. Whether the order was placed is
                    ' not checked on this path.
                    If IE_CompleteM(ObjIE_SBIPC, "", 10, 10) = 1 Then
                        ret = -2
                        OUT状態 = "失敗(注文発注でタイムアウト)"
                        GoTo ExitHandler
                    End If
                    Thread.Sleep(m_option_sleep)

                    DebugPrint("OrderEntry   R:D017", "Log.txt")
                    ' Acceptance is detected only by the 注文を受け付けました text in the result page; its
                    ' absence returns 0 with the fixed status 失敗(0034).
                    i = InStr(doc_Genbutsu.body.innerHTML, "注文を受け付けました")
                    If i <> 0 And Not IsDBNull(i) Then
                        ret = 1
                        OUT状態 = "成功"
                        DebugPrint("OrderEntry   R:D018", "Log.txt")
                    Else
                        ret = 0
                        OUT状態 = "失敗(0034)"
                        DebugPrint("OrderEntry   R:D019", "Log.txt")
                    End If
                End If
            End If
        End If

' Every exit, early or normal, passes through here and waits m_option_sleep once more before
' returning ret.
ExitHandler:
        DebugPrint("OrderEntrySP R:020", "Log.txt")
        Thread.Sleep(m_option_sleep)
        OrderEntrySP = ret
        On Error GoTo 0
        Exit Function

' Runtime errors outside the Resume Next block land here. The call returns -2, and PutErrorMessage
' receives the declaring class name, the method name, last_message(), the error description and
' the current OUT状態, which may still be 処理中 or the caller's value.
ErrHandler:
        DebugPrint("OrderEntry   R:D021", "Log.txt")
        ret = -2
        OrderEntrySP = ret
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, last_message(), Err.Description, OUT状態)
        On Error GoTo 0
        Exit Function
    End Function


End Class
