' Places one stock order on the broker's web site by driving a shared Internet Explorer instance,
' ObjIE_matsuiPC, through the MSHTML document model. OrderEntrySP checks or re-creates the
' logged-in session, opens the menu frame and the trading page, searches for the code, fills the
' order form (account, market, side, quantity, execution type, repayment reservation, validity)
' and reads the resulting page text to decide success or the failure reason. It relies on
' class-level state such as urlf, session_ID, m_pin, m_option_sleep and m_option_Testmode, and
' navigations and form submits are each followed by an IE_CompleteM wait before the page is read.
' The outcome goes back twice: as the integer code and as the status text in out状態. Option Compare
' Text makes the = comparisons and InStr searches below ignore case.
Option Compare Text

Imports MSHTML

Partial Public Class ClassMatsuiPC
    Inherits ClassBase

    ''発注

    ''Arguments: aCode : 銘柄コード
    '           aNum  : 株数
    '           a執行 : 発注条件　
    '           aValue : 執行条件のパラメータ
    ''RetValue:
    '           1     : 成功
    '           0     : 失敗(処理続行可能)
    '           -1    : エラー
    '           -2    : エラー(処理の続行不能)

    Public Function OrderEntrySP(aCode As String, aMarket As String, aNum As Integer, a執行 As String, aValue As Double, a取引区分 As String,
                               a逆指値発動後指値 As Double, a追跡トリガー As Double, a追跡予約値段 As Double, a返済予約指値 As Double,
                               a返済予約逆指値 As Double, a注文期限 As String, a口座 As String, ByRef out状態 As String) As Integer

        ' Errors jump to Err_Handle, which returns -2; several blocks below switch to On Error
        ' Resume Next, where a failed lookup is ignored and later checks decide the outcome
        ' instead.
        On Error GoTo Err_Handle

        ' timeout_flag is cleared at entry; after a failed Login below, a value of 1 selects the
        ' timeout status text.
        timeout_flag = 0 'タイムオーバー発生時にフラグを立てる

        ' The return value starts at 0, so an Exit Function that does not assign it returns 0
        ' (recoverable failure).
        OrderEntrySP = 0

        DebugPrint("OrderEntry R:000", "Log.txt")

        ' RetValue carries the result to the out label, where it is copied into the return value;
        ' paths that leave through Exit Function assign OrderEntrySP themselves.
        Dim RetValue As Integer = 0

        ' Errors from a missing browser object or unreadable document are ignored here, leaving
        ' the Nothing check below to decide whether to log in again.
        On Error Resume Next

        Dim HTML_doc As MSHTML.HTMLDocument

        HTML_doc = ObjIE_matsuiPC.Document
        ' A current URL that lacks the site's host text means the browser is no longer on the
        ' site, so the object is dropped, which forces the re-login below.
        If InStr(LCase(HTML_doc.url), "matsui") = 0 Then
            ObjIE_matsuiPC = Nothing
        End If
        On Error GoTo 0

        DebugPrint("OrderEntry R:000-1", "Log.txt")

        On Error Resume Next
        ' When no browser object is usable, Logout runs first and then Login; a failed Login ends
        ' with -2, with the timeout status only when timeout_flag is 1.
        If IsNothing(ObjIE_matsuiPC) Then
            Logout() 'ログオフ(並行して処理をすると、別のスレッドでログインして、途中の画面にリダイレクトされることがある。）
            If Not Login() Then
                If timeout_flag = 1 Then
                    DebugMsgBox("タイムアウトエラーが発生しました。")
                    out状態 = "失敗(IE TimeOut)"

                End If

                RetValue = -2
                GoTo out
            End If
        End If
        On Error GoTo 0

        DebugPrint("OrderEntry R:000-2", "Log.txt")

        ' Thread.Sleep pauses for m_option_sleep milliseconds here and after each page load below,
        ' before the page HTML is read.
        System.Threading.Thread.Sleep(m_option_sleep)

        ' Every timeout sets -2 before returning.
        If (IE_CompleteM(ObjIE_matsuiPC, "", 10, 10) > 0) Then
            DebugPrint("OrderEntry R:000-2-1", "Log.txt")
            RetValue = -2
            out状態 = "失敗(IE TimeOut)"
            OrderEntrySP = RetValue
            Exit Function
        End If
        On Error GoTo Err_Handle
        DebugPrint("OrderEntry R:000-3", "Log.txt")

        HTML_doc = ObjIE_matsuiPC.Document

        DebugPrint("OrderEntry R:000-4", "Log.txt")

        Dim h As MSHTML.HTMLInputElement
        Dim l As MSHTML.HTMLAnchorElement

        Dim strSource As String
        Dim vPos1 As Integer


        Dim RetCode As Integer
        Dim temp As String

        ' urlf is not declared in this method and keeps the src of the menu page's first frame
        ' between calls, so the wait loop runs only while it is still empty.
        If urlf = "" Then
            DebugPrint("OrderEntry R:000-5", "Log.txt")
            'メニュー画面があらわされるまで待つ
            Dim counnt As Integer
            counnt = 0
            On Error Resume Next
            ' Reading the frame src is retried until it is non-empty; errors from a missing frame
            ' are skipped and count as a miss. On the tenth miss the method sets the menu-failure
            ' status and returns 0. Example: with m_option_sleep at 500, giving up takes about 4.5
            ' seconds, because the sleep runs after misses one to nine only.
            Do
                urlf = HTML_doc.getElementsByTagName("frame").item(0).src
                If urlf = "" Then
                    counnt = counnt + 1
                    If counnt >= 10 Then
                        DebugPrint("OrderEntry R:000-5-1", "Log.txt")
                        out状態 = "失敗(メニュー画面表示失敗)"
                        Exit Function
                    End If
                    System.Threading.Thread.Sleep(m_option_sleep)
                Else
                    Exit Do
                End If
            Loop
            On Error GoTo Err_Handle
            DebugPrint("OrderEntry R:000-5-2", "Log.txt")
        End If

        DebugPrint("OrderEntry R:001", "Log.txt")

        'IEを非表示にする
        ObjIE_matsuiPC.Visible = False
        ' The window stays hidden from this navigation until the search page has loaded, and is
        ' shown again after that wait; the cached frame URL is opened as the top-level page before
        ' the trading link is searched.
        ObjIE_matsuiPC.Navigate(urlf)

        ' IE_CompleteM is treated as a timeout whenever it returns nonzero (above zero in the
        ' first check), and each timeout returns at once without going through out.
        If IE_CompleteM(ObjIE_matsuiPC, 確認文2) > 0 Then
            RetValue = -2
            out状態 = "失敗(IE TimeOut)"
            OrderEntrySP = RetValue
            Exit Function
        End If

        System.Threading.Thread.Sleep(m_option_sleep)


        ' The first link whose text contains 株式取引 is clicked and its href is stored in both
        ' m_Genbutsu_Url and m_Shinyou_Url; if no link matches, nothing is clicked and the wait
        ' below runs on the current page.
        For Each l In HTML_doc.getElementsByTagName("A")
            If InStr(l.innerText, "株式取引") > 0 Then
                m_Genbutsu_Url = l.href
                m_Shinyou_Url = l.href
                l.click()
                Exit For
            End If
        Next

        If IE_CompleteM(ObjIE_matsuiPC, 確認文2) <> 0 Then
            RetValue = -2
            out状態 = "失敗(IE TimeOut)"
            OrderEntrySP = RetValue
            Exit Function
        End If

        System.Threading.Thread.Sleep(m_option_sleep)

        'メニュー画面

        DebugPrint("OrderEntry R:002", "Log.txt")
        'session_IDの抽出
        session_ID = cutoff(HTML_doc.url, ".jsp", "", 1, Nothing, Nothing)

        ' session_ID is cut from the current URL with cutoff and appended to the search servlet
        ' path. This test uses the caller's raw a取引区分, before Conv取引区分 runs below: only the text
        ' 現物 picks the cash search, any other value the margin search.
        If (a取引区分 = "現物") Then
            strSource = "https://www.deal.matsui.co.jp/servlet/ITS/stock/StkDescSearch" + session_ID
        Else
            strSource = "https://www.deal.matsui.co.jp/servlet/ITS/stock/MrgDescSearch" + session_ID
        End If

        ObjIE_matsuiPC.Navigate(strSource)

        If IE_CompleteM(ObjIE_matsuiPC, 確認文) <> 0 Then
            RetValue = -2
            out状態 = "失敗(IE TimeOut)"

            OrderEntrySP = RetValue
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)
        ObjIE_matsuiPC.Visible = True

        ' Two page-text checks stop the order before any input: a cancelled-connection notice or a
        ' missing search heading both return -2 with a reset request, after calling Excelを手前に設定.
        vPos1 = InStr(HTML_doc.body.outerHTML, "接続がキャンセルされました。")
        If vPos1 Then
            RetValue = -2
            Excelを手前に設定()
            out状態 = "失敗(要接続リセット)"

            DebugMsgBox("しばらく操作が行われていなかったので、接続がキャンセルされました。接続リセットをお試しください。")
            GoTo out
        End If

        vPos1 = InStr(HTML_doc.body.outerHTML, "＜銘柄検索＞")
        If vPos1 = 0 Then
            RetValue = -2
            Excelを手前に設定()
            out状態 = "失敗(要接続リセット)"
            DebugMsgBox("エラーが発生しました。接続リセットをお試しください")
            GoTo out
        End If

        out状態 = "処理中"

        DebugPrint("OrderEntry R:003", "Log.txt")

        ' The market code returned by ConvMarketCode maps to the value later written into the
        ' marketCDOrder field: t or q give 1, n gives 3, f gives 6, s gives 8. An empty code
        ' leaves temp empty so the market field is not touched, and any other code returns -1.
        aMarket = ConvMarketCode(aMarket)

        If aMarket = "t" Or aMarket = "q" Then
            temp = "1"
        ElseIf aMarket = "n" Then
            temp = "3"
        ElseIf aMarket = "f" Then
            temp = "6"
        ElseIf aMarket = "s" Then
            temp = "8"
        ElseIf aMarket = "" Then
            temp = ""
        Else
            RetValue = -1
            Excelを手前に設定()

            out状態 = "失敗(取引市場が不正です)"

            GoTo out
        End If

        ' Both inputs are converted here, so every later comparison on a取引区分 and a執行 sees the
        ' converted text.
        a取引区分 = Conv取引区分(a取引区分)
        a執行 = Conv執行条件(a執行)

        If IsNothing(aValue) = True Then
            aValue = 0
        End If

        If (a取引区分 = "現物") Then
            ' The code field has a different element name on the cash and margin search pages, so
            ' it is chosen by the converted a取引区分.
            h = HTML_doc.all.item("dscrCDSearch")
        Else
            h = HTML_doc.all.item("dscrSearch") '銘柄
        End If

        h.value = aCode

        '検索クリック
        For Each h In HTML_doc.getElementsByTagName("INPUT")

            ' The search is submitted by clicking the first INPUT whose alt text is 検索; h is
            ' reused as the loop variable, since the code field is already filled.
            If h.alt = "検索" Then
                h.click()

                Exit For
            End If
        Next

        If IE_CompleteM(ObjIE_matsuiPC, 確認文) <> 0 Then
            RetValue = -2
            out状態 = "失敗(IE TimeOut)"

            OrderEntrySP = RetValue
            Exit Function
        End If


        System.Threading.Thread.Sleep(m_option_sleep)

        DebugPrint("OrderEntry R:004", "Log.txt")
        ' The result page is accepted only if it shows the cash buy entry heading or the margin
        ' new-order heading; otherwise a no-match message gives 該当銘柄なし and any other page gives
        ' 銘柄指定エラー, both returning -1.
        vPos1 = InStr(HTML_doc.body.outerHTML, "株式買付注文入力")

        ' 別紙　or　特殊気配　or 類縁銘柄（監理・整理）
        If vPos1 > 0 Then

        Else

            If InStr(HTML_doc.body.outerHTML, "信用新規注文入力") > 0 Then

            Else
                vPos1 = InStr(HTML_doc.body.outerHTML, "該当する銘柄はありません")
                If vPos1 Then
                    RetValue = -1
                    out状態 = "失敗(該当銘柄なし)"

                    GoTo out

                End If

                RetValue = -1
                out状態 = "失敗(銘柄指定エラー)"

                GoTo out
            End If
        End If

        '口座指定
        Dim i As Integer
        i = 0
        ' 特定 selects spAccKbn value 1, and a RetCode of 1 from RadioClick ends with 0; 一般 selects
        ' value 2 without checking RetCode, and any other account text leaves the radio as the
        ' page set it.
        If a口座 = "特定" Then
            RadioClick(HTML_doc, "spAccKbn", CStr(1), RetCode)


            If RetCode = 1 Then
                DebugPrint("OrderEntry R:020", "Log.txt")
                RetValue = 0
                out状態 = "失敗(口座指定エラー)"

                GoTo out
            End If
        ElseIf a口座 = "一般" Then
            RadioClick(HTML_doc, "spAccKbn", CStr(2), RetCode)
        End If

        ' i records whether the marketCDOrder input was found; when a market was given but the
        ' field is missing, the order stops with -1.
        If temp <> "" Then
            For Each h In HTML_doc.getElementsByTagName("input")
                If h.name = "marketCDOrder" Then
                    h.value = temp
                    i = 1
                    Exit For
                End If
            Next
            If i = 1 Then

            Else
                RetValue = -1
                out状態 = "失敗(市場指定エラー)"

                GoTo out
            End If
        End If
        '逆指以外も場合によって入力必要
        If (a執行 = "逆指") Then

            ' 逆指 and 追跡指値 each click the link with that exact text to switch the form and then
            ' wait for the reload; other execution types keep the form as loaded.
            DebugPrint("OrderEntry R:005", "Log.txt")

            For Each l In HTML_doc.getElementsByTagName("a")
                If l.innerText = "逆指値" Then
                    l.click()
                    Exit For
                End If
            Next

            If IE_CompleteM(ObjIE_matsuiPC, 確認文) <> 0 Then
                RetValue = -2
                out状態 = "失敗(IE TimeOut)"

                OrderEntrySP = RetValue
                Exit Function
            End If

            System.Threading.Thread.Sleep(m_option_sleep)

        ElseIf (a執行 = "追跡指値") Then
            DebugPrint("OrderExit R:006", "Log.txt")
            For Each l In HTML_doc.getElementsByTagName("a")
                If l.innerText = "追跡指値" Then
                    l.click()
                    Exit For
                End If
            Next

            If IE_CompleteM(ObjIE_matsuiPC, 確認文) <> 0 Then
                RetValue = -2
                out状態 = "失敗(IE TimeOut)"

                OrderEntrySP = RetValue
                Exit Function
            End If

            System.Threading.Thread.Sleep(m_option_sleep)

        End If

        DebugPrint("OrderEntry R:007", "Log.txt")
        ' Errors are ignored while picking the side, so a missing input is caught by the i = 0
        ' tests below rather than by Err_Handle.
        On Error Resume Next
        ' Cash orders skip the side choice. For margin, a positive aNum is a buy and zero or
        ' negative a sell; 制度 picks tradeKbn_23 or tradeKbn_21, any other margin type tradeKbn_323
        ' or tradeKbn_321, and a missing button gives -1.
        i = 0
        ' 現金以外は必ず選択しないと入力できない。（ただし引け前回上転時などは選択不可）
        If a取引区分 <> "現物" Then
            '買と売で条件をわけ
            If aNum > 0 Then

                If a取引区分 = "制度" Then
                    temp = "tradeKbn_23"
                Else
                    temp = "tradeKbn_323"
                End If
                For Each h In HTML_doc.getElementsByTagName("INPUT")
                    If h.id = temp Then
                        i = 1
                        h.click()
                        Exit For
                    End If
                Next
                If i = 0 Then
                    DebugPrint("OrderEntry R:008", "Log.txt")
                    RetValue = -1
                    out状態 = "失敗(買指定不可)"

                    GoTo out

                End If
            Else
                If a取引区分 = "制度" Then
                    temp = "tradeKbn_21"
                Else
                    temp = "tradeKbn_321"
                End If
                For Each h In HTML_doc.getElementsByTagName("INPUT")
                    If h.id = temp Then
                        i = 1
                        h.click()
                        Exit For
                    End If
                Next
                If i = 0 Then
                    ' 売禁等でこれがない場合が多い 現物 or 制度信用で売禁の場合
                    DebugPrint("OrderEntry R:009", "Log.txt")
                    RetValue = -1
                    out状態 = "失敗(売り禁)"

                    GoTo out

                End If
            End If


        End If

        ' From here a missing form element raises an error that reaches Err_Handle and returns -2.
        On Error GoTo Err_Handle

        h = HTML_doc.all.item("orderNominal")   '株数
        ' The sign of aNum only chose the side; the field gets the absolute value, so -300 is
        ' entered as 300.
        h.value = Trim(CStr(Math.Abs(aNum)))

        DebugPrint("OrderEntry R:010", "Log.txt")

        ' A stop order needs the triggerPrice field; when the page lacks it, RetValue 0 and an
        ' account-opening status are set and every remaining form step is skipped.
        If InStr(HTML_doc.body.outerHTML, "triggerPrice") = 0 And a執行 = "逆指" Then
            RetValue = 0
            out状態 = "失敗 (逆指値・返済予約注文口座を開設してください。)"

        Else
            DebugPrint("OrderEntry R:011", "Log.txt")
            ' Market-type cases tick orderNari and limit-type cases write aValue to orderPrc, and
            ' each then clicks one execCondCD radio: 0 for 成行 and 指値, 2 for 寄成 and 寄指, 3 for 引成
            ' and 引指, 1 for 不成 and 指成, 4 for IOC.
            Select Case a執行
                Case "成行"

                    Dim aelment_child_0 As HTMLInputElement
                    aelment_child_0 = HTML_doc.all.item("orderNari")
                    aelment_child_0.checked = True

                    Dim aelment As HTMLInputElement
                    aelment = HTML_doc.getElementById("execCondCD_0")
                    aelment.click()

                Case "寄成"

                    Dim aelment_child_0 As HTMLInputElement
                    aelment_child_0 = HTML_doc.all.item("orderNari")
                    aelment_child_0.checked = True

                    Dim aelment As HTMLInputElement
                    aelment = HTML_doc.getElementById("execCondCD_2")
                    aelment.click()

                Case "引成"

                    Dim aelment_child_0 As HTMLInputElement
                    aelment_child_0 = HTML_doc.all.item("orderNari")
                    aelment_child_0.checked = True

                    Dim aelment As HTMLInputElement
                    aelment = HTML_doc.getElementById("execCondCD_3")
                    aelment.click()

                Case "指値"

                    Dim aelment_child_1 As HTMLInputElement
                    aelment_child_1 = HTML_doc.all.item("orderPrc")
                    aelment_child_1.value = Trim(CStr(aValue))

                    Dim aelment As HTMLInputElement
                    aelment = HTML_doc.getElementById("execCondCD_0")
                    aelment.click()

                Case "寄指"

                    Dim aelment_child_1 As HTMLInputElement
                    aelment_child_1 = HTML_doc.all.item("orderPrc")
                    aelment_child_1.value = Trim(CStr(aValue))

                    Dim aelment As HTMLInputElement
                    aelment = HTML_doc.getElementById("execCondCD_2")
                    aelment.click()

                Case "引指"

                    Dim aelment_child_1 As HTMLInputElement
                    aelment_child_1 = HTML_doc.all.item("orderPrc")
                    aelment_child_1.value = Trim(CStr(aValue))

                    Dim aelment As HTMLInputElement
                    aelment = HTML_doc.getElementById("execCondCD_3")
                    aelment.click()

                Case "不成"

                    Dim aelment_child_1 As HTMLInputElement
                    aelment_child_1 = HTML_doc.all.item("orderPrc")
                    aelment_child_1.value = Trim(CStr(aValue))

                    Dim aelment As HTMLInputElement
                    aelment = HTML_doc.getElementById("execCondCD_1")
                    aelment.click()

                Case "指成"

                    Dim aelment_child_1 As HTMLInputElement
                    aelment_child_1 = HTML_doc.all.item("orderPrc")
                    aelment_child_1.value = Trim(CStr(aValue))

                    Dim aelment As HTMLInputElement
                    aelment = HTML_doc.getElementById("execCondCD_1")
                    aelment.click()

                Case "IOC"

                    Dim aelment_child_1 As HTMLInputElement
                    aelment_child_1 = HTML_doc.all.item("orderPrc")
                    aelment_child_1.value = Trim(CStr(aValue))

                    Dim aelment As HTMLInputElement
                    aelment = HTML_doc.getElementById("execCondCD_4")
                    aelment.click()

                ' For a stop order aValue becomes the trigger; a nonzero a逆指値発動後指値 goes to
                ' reserveOrderPrc, and zero ticks reserveOrderNari instead. Example: aValue 1000
                ' with 990 enters 1000 in triggerPrice and 990 in reserveOrderPrc.
                Case "逆指"

                    Dim aelment_child_1 As HTMLInputElement
                    aelment_child_1 = HTML_doc.all.item("triggerPrice")
                    aelment_child_1.value = Trim(CStr(aValue))
                    If (a逆指値発動後指値 <> 0) Then
                        Dim aelment_child_2 As HTMLInputElement
                        aelment_child_2 = HTML_doc.all.item("reserveOrderPrc")
                        aelment_child_2.value = Trim(CStr(a逆指値発動後指値))
                    Else
                        Dim aelment_child_2 As HTMLInputElement
                        aelment_child_2 = HTML_doc.all.item("reserveOrderNari")
                        aelment_child_2.checked = True
                    End If

                ' aValue goes to orderPrc and a追跡トリガー to triggerPrice; a positive a追跡予約値段 is
                ' written to reserveOrderPrc, while zero or a negative value clicks
                ' reserveOrderNari_1.
                Case "追跡指値"

                    Dim aelment_child_1 As HTMLInputElement
                    aelment_child_1 = HTML_doc.all.item("orderPrc")
                    aelment_child_1.value = Trim(CStr(aValue))

                    Dim aelment_child_2 As HTMLInputElement
                    aelment_child_2 = HTML_doc.all.item("triggerPrice")
                    aelment_child_2.value = Trim(CStr(a追跡トリガー))

                    If (a追跡予約値段 > 0) Then
                        Dim aelment_child_3 As HTMLInputElement
                        aelment_child_3 = HTML_doc.all.item("reserveOrderPrc")
                        aelment_child_3.value = Trim(CStr(a追跡予約値段))
                    Else
                        Dim aelment As HTMLInputElement
                        aelment = HTML_doc.getElementById("reserveOrderNari_1")
                        aelment.click()

                    End If
                ' An execution type outside the listed cases keeps RetValue at 0, shows a message
                ' with the rejected value and skips to out.
                Case Else
                    out状態 = "失敗(不正な執行)"
                    Excelを手前に設定()
                    DebugMsgBox("不正な「執行」です。サポート窓口(http://www.support-desk.example/inq/)へお問い合わせ下さい。(" & a執行 & ")", MsgBoxStyle.Exclamation)
                    GoTo out
            End Select

            ' The two repayment widths pick the reservation kind: only the profit width gives
            ' paymentReserveKbn_3 with profitWidth, only the loss width gives _4 with lossWidth,
            ' both give _5 with both fields, and both zero leave the reservation untouched.
            If (a返済予約指値 <> 0 And a返済予約逆指値 = 0) Then
                Dim aelment As HTMLInputElement
                aelment = HTML_doc.getElementById("paymentReserveKbn_3")
                aelment.click()

                h = HTML_doc.all.item("profitWidth")
                h.value = Trim(CStr(a返済予約指値))
            ElseIf (a返済予約指値 = 0 And a返済予約逆指値 <> 0) Then
                Dim aelment As HTMLInputElement
                aelment = HTML_doc.getElementById("paymentReserveKbn_4")
                aelment.click()

                h = HTML_doc.all.item("lossWidth")
                h.value = Trim(CStr(a返済予約逆指値))
            ElseIf (a返済予約指値 <> 0 And a返済予約逆指値 <> 0) Then
                Dim aelment As HTMLInputElement
                aelment = HTML_doc.getElementById("paymentReserveKbn_5")
                aelment.click()

                h = HTML_doc.all.item("profitWidth")
                h.value = Trim(CStr(a返済予約指値))

                h = HTML_doc.all.item("lossWidth")
                h.value = Trim(CStr(a返済予約逆指値))
            End If

            '注文期限指定
            If (a執行 = "" Or a執行 = "成行" Or a執行 = "指値" Or a執行 = "逆指") Then
                ' Validity is set only for an empty execution type, 成行, 指値 or 逆指; 当日 picks validDt
                ' 0, any other non-empty text picks validDt 1, and an empty deadline leaves the
                ' radio unchanged.
                If (a注文期限 = "当日") Then
                    RadioClick(HTML_doc, "validDt", "0", RetCode)
                ElseIf (a注文期限 <> "") Then
                    RadioClick(HTML_doc, "validDt", "1", RetCode)
                End If
            End If
            DebugPrint("OrderEntry R:012", "Log.txt")
            ' 注文概要　確認

            If (a取引区分 = "現物") Then
                ' The confirm button is tyukakuButton on the cash form and cert on the margin
                ' form; clicking it submits the form.
                h = HTML_doc.all.item("tyukakuButton")

            Else
                h = HTML_doc.all.item("cert")
            End If
            h.click()

            If IE_CompleteM(ObjIE_matsuiPC, 確認文) <> 0 Then
                RetValue = -2
                out状態 = "失敗(IE TimeOut)"

                OrderEntrySP = RetValue
                Exit Function
            End If

            System.Threading.Thread.Sleep(m_option_sleep)
            ' The resulting page is classified by its text: 時間外エラー gives -2, 注文条件確認 sets RetValue
            ' 1 and goes on to the PIN step, and otherwise each known rejection message maps to
            ' its own code and status, with 0 and a generic status when none matches.
            vPos1 = InStr(HTML_doc.body.outerHTML, "時間外エラー")
            If vPos1 <> 0 Then
                RetValue = -2
                out状態 = "失敗(時間外エラー)"

            Else

                '成功
                vPos1 = InStr(HTML_doc.body.outerHTML, "注文条件確認")
                If vPos1 <> 0 Then
                    DebugPrint("OrderEntry R:013", "Log.txt")
                    RetValue = 1
                    out状態 = "成功"

                Else
                    RetValue = 0
                    vPos1 = InStr(HTML_doc.body.outerHTML, "ただいまこの市場での注文は受付けておりません。")
                    If vPos1 <> 0 Then
                        DebugPrint("OrderEntry R:014", "Log.txt")
                        RetValue = -2
                        out状態 = "失敗(時間外エラー)"

                        GoTo out
                    End If
                    vPos1 = InStr(HTML_doc.body.outerHTML, "株数が無効です。売買単位、数量をご確認ください。")
                    If vPos1 <> 0 Then
                        DebugPrint("OrderEntry R:015", "Log.txt")
                        '売買単位
                        RetValue = -1
                        out状態 = "失敗(売買単位不正)"

                        GoTo out
                    End If
                    vPos1 = InStr(HTML_doc.body.outerHTML, "制限値幅の範囲内でご注文ください。")
                    If vPos1 <> 0 Then
                        DebugPrint("OrderEntry R:016", "Log.txt")
                        RetValue = -1
                        out状態 = "失敗(値幅制限エラー)"

                        GoTo out
                    End If
                    vPos1 = InStr(HTML_doc.body.outerHTML, "ご入力の指値では発注できません。指値の刻み幅を確認してください。")
                    If vPos1 <> 0 Then
                        DebugPrint("OrderEntry R:017", "Log.txt")
                        RetValue = -1
                        out状態 = "失敗(呼値エラー)"

                        GoTo out
                    End If
                    vPos1 = InStr(HTML_doc.body.outerHTML, "新規買建停止銘柄のため、信用新規買建は行えません")
                    If vPos1 <> 0 Then
                        DebugPrint("OrderEntry R:018", "Log.txt")
                        RetValue = 0
                        out状態 = "失敗(信用新規買建禁止)"

                        GoTo out
                    End If
                    vPos1 = InStr(HTML_doc.body.outerHTML, "非貸借銘柄のため、ご指定の銘柄の売建は行えません")
                    If vPos1 <> 0 Then
                        DebugPrint("OrderEntry R:019", "Log.txt")
                        RetValue = 0
                        out状態 = "失敗(信用新規売建禁止)"

                        GoTo out
                    End If
                    If vPos1 <> 0 Then
                        DebugPrint("OrderEntry R:020", "Log.txt")
                        RetValue = 0
                        out状態 = "失敗(規制エラー、規制情報をご確認ください。)"

                        GoTo out
                    End If
                    vPos1 = InStr(HTML_doc.body.outerHTML, "ご選択の銘柄は信用取引の注文はできません。")
                    If vPos1 <> 0 Then
                        DebugPrint("OrderEntry R:021", "Log.txt")
                        RetValue = 0
                        out状態 = "失敗(信用制限)"

                        GoTo out
                    End If
                    '成功か、その他
                    DebugPrint("OrderEntry R:022", "Log.txt")
                    out状態 = "失敗(発注条件指定エラー)"

                    GoTo out

                End If
                ' 注文実行
                'パスワードEnter
                h = HTML_doc.all.item("pinNo")
                ' m_pin is entered only after the confirmation page was reached; in test mode the
                ' method ends here with 1 and テスト成功 without clicking the order button.
                h.value = m_pin


                If m_option_Testmode Then
                    RetValue = 1
                    out状態 = "テスト成功"

                    DebugPrint("OrderEntry R:023", "Log.txt")


                Else


                    ' out状態 is set to 成功 before submitting and RetValue keeps the 1 set at the
                    ' confirmation step; the checks below overwrite them only when a failure text
                    ' appears.
                    out状態 = "成功"
                    ' The loop stops with h on the INPUT whose alt text is 注文する, and that element
                    ' is clicked below.
                    For Each h In HTML_doc.getElementsByTagName("INPUT")
                        If h.alt = "注文する" Then
                            Exit For
                        End If
                    Next

                    h.click()


                    If IE_CompleteM(ObjIE_matsuiPC, 確認文) <> 0 Then
                        RetValue = -2
                        out状態 = "失敗(IE TimeOut)"

                        OrderEntrySP = RetValue
                        Exit Function
                    End If

                    System.Threading.Thread.Sleep(m_option_sleep)
                    ' A PIN error returns -2 and skips the remaining checks; without the thank-you
                    ' text the result becomes 0 with status 失敗(0017).
                    vPos1 = InStr(HTML_doc.body.innerHTML, "取引暗証番号エラー")
                    If vPos1 <> 0 Then
                        DebugPrint("OrderEntry R:0240", "Log.txt")
                        RetValue = -2
                        out状態 = "失敗(取引暗証番号エラー)"

                        GoTo out
                    End If
                    vPos1 = InStr(HTML_doc.body.outerHTML, "ご注文ありがとうございました。")
                    If vPos1 <> 0 Then
                        DebugPrint("OrderEntry R:025", "Log.txt")
                        out状態 = "成功"

                    Else
                        RetValue = 0
                        out状態 = "失敗(0017)"

                    End If

                    ' The balance checks run after the thank-you test and override its result: for
                    ' both the cash and the margin shortfall messages, m_option_余力不足時中断 chooses -2
                    ' when set and -1 otherwise.
                    vPos1 = InStr(HTML_doc.body.outerHTML, "買付余力が不足しています。")
                    If vPos1 <> 0 Then
                        DebugPrint("OrderEntry R:026", "Log.txt")

                        If (m_option_余力不足時中断) Then
                            RetValue = -2
                        Else
                            RetValue = -1
                        End If
                        out状態 = "失敗(買付余力不足)"

                    Else
                        vPos1 = InStr(HTML_doc.body.outerHTML, "新規建余力が不足しています。")
                        If vPos1 <> 0 Then
                            DebugPrint("OrderEntry R:027", "Log.txt")
                            If (m_option_余力不足時中断) Then
                                RetValue = -2
                            Else
                                RetValue = -1
                            End If
                            DebugPrint("OrderEntry R:028", "Log.txt")
                            out状態 = "失敗(信用余力不足)"

                        End If
                    End If
                End If

            End If

        End If
' Each path that reaches out returns RetValue after one more m_option_sleep pause.
out:
        DebugPrint("OrderEntry R:029", "Log.txt")
        On Error GoTo 0
        System.Threading.Thread.Sleep(m_option_sleep)
        OrderEntrySP = RetValue
        On Error GoTo 0
        Exit Function
' A runtime error raised while Err_Handle is active lands here; the declaring class name, method
' name, last_message(), the error text and the current out状態 are passed to PutErrorMessage, and
' the result is -2.
Err_Handle:
        Call PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, last_message(), Err.Description, out状態)

        On Error GoTo 0
        RetValue = -2
        OrderEntrySP = RetValue
        Exit Function
    End Function

End Class
