' Places a closing order for a held stock or margin position by driving a shared browser session,
' ObjIE_monex, through the broker's order pages with MSHTML. OrderExitSP first makes sure a
' logged-in session exists. It then searches the code and opens the cash-sell or margin-repayment
' list, picks the matching holding row, and opens the conditional or reverse order form. It fills
' quantity, execution condition, trigger, an optional follow-up child order and expiry, then
' submits to the confirmation page. After every click it waits with IE_CompleteM, sleeps
' m_option_sleep and re-reads the document, because each page replaces the previous one. Results
' come back as 1, 0, -1 or -2 plus a status string. Normal and business-failure paths end at
' err_exit2, which calls order_confirm; timeouts and runtime errors leave without it.
Option Compare Text
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Strings
Imports Microsoft.VisualBasic.Constants
Imports Microsoft.Web.WebView2.Core
Imports System.Threading
Imports System.Runtime.InteropServices
Imports MSHTML
Imports Microsoft.VisualBasic.DateAndTime
Imports SHDocVw
Imports System.Runtime.Remoting.Messaging
Imports System.Web


Partial Public Class ClassMonex
    Inherits ClassBase

    ''' <summary>
    ''' Returns 1 on success or test success, 0 on a business failure (no holding, bad execution
    ''' type, page error), -1 for an unknown market letter, and -2 for login failure, browser
    ''' timeout, closed trading hours or a runtime error. out状態 always receives a status text. For
    ''' margin closes the sign of aNum selects the row type: negative means 返済・現引 and positive means
    ''' 返済・現渡. With aNum = 0 neither link matches, so the result is 失敗(対象建玉なし). Quantities written
    ''' to the form use the absolute value.
    ''' </summary>
    Public Function OrderExitSP(ByVal aCode As String, ByVal aMarket As String, ByVal aNum As Integer, _
    ByVal a執行 As String, ByVal aValue As Double, ByVal a取引区分 As String, _
    ByVal a口座種類 As String, ByVal a発動後指値 As Double, _
    ByVal aトリガー対象 As String, ByVal aトリガー指標 As String, ByVal aトリガー As Double, _
    ByVal aUターンNum As Integer, ByVal aUターン執行 As String, _
    ByVal aUターン指値 As Double, ByVal aUターントリガー執行 As String, ByVal aUターントリガー As Double, ByVal aUターン発動後執行 As String, ByVal aUターン発動後指値 As Double, _
    ByVal a注文期限 As String, ByRef out状態 As String) As Integer


        ' This handler is armed for the whole method except the Resume Next windows below. Any
        ' runtime error, including a missing form field whose item(0) is Nothing, lands at
        ' err_exit and returns -2.
        On Error GoTo err_exit

        ' This is cleared before any login attempt. A nonzero value after Login() fails is then
        ' read as a browser timeout rather than a login error.
        timeout_flag = 0
        DebugPrint("OrderExitSP R:000", "Log.txt")
        OrderExitSP = 0

        ' Errors are ignored here because ObjIE_monex may be Nothing or its document unreadable.
        ' If the current page is not on the expected domain, the browser reference is dropped,
        ' which forces the Logout/Login below.
        On Error Resume Next
        Dim htmlDoc As MSHTML.HTMLDocument = ObjIE_monex.Document
        If InStr(htmlDoc.URL, "monex.co.jp") = 0 Then
            ObjIE_monex = Nothing
        End If
        On Error GoTo 0


        On Error GoTo err_exit

        ' A missing session is rebuilt by Logout then Login. On failure the method returns -2
        ' through err_exit2, with a status that depends on timeout_flag.
        If ObjIE_monex Is Nothing Or IsDBNull(ObjIE_monex) Then
            Call Logout()
            If Login() = False Then
                If timeout_flag = 0 Then
                    Call Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    out状態 = "失敗(ログインエラー)"
                Else
                    out状態 = "失敗(IE TimeOut)"
                End If
                OrderExitSP = -2
                GoTo err_exit2
            End If
        End If

        murlpass = g_url1

        Dim pos As Integer = 0
        DebugPrint("OrderExitSP R:001", "Log.txt")

        pos = 0
        ' Inputs are normalised by the Conv helpers before being compared with the Japanese page
        ' labels. a執行_org keeps the caller's untouched text because the expiry step later looks
        ' for 強制 in it. The Uターン conditions are converted only when given, so an empty string
        ' stays empty and later means no child order.
        aMarket = ConvMarketCode_monex(aMarket)
        a取引区分 = Conv取引区分(a取引区分)
        Dim a執行_org As Object = a執行
        a執行 = Conv執行条件(a執行, True)
        If aUターン執行 <> "" Then aUターン執行 = Conv執行条件(aUターン執行, True)
        If aUターントリガー執行 <> "" Then aUターントリガー執行 = Conv執行条件(aUターントリガー執行, True)
        If aUターン発動後執行 <> "" Then aUターン発動後執行 = Conv執行条件(aUターン発動後執行, True)

        If IsNothing(aValue) Or IsDBNull(aValue) Then aValue = 0
        If (IsNothing(aValue) Or IsDBNull(aValue)) Then aValue = 0

        ' The market letter becomes the label matched against the market column of margin position
        ' rows. An empty market maps to a full-width space. Any other letter returns -1 before the
        ' page is touched. The cash-sell path never uses this label.
        Dim aMarketName As String = ""
        If aMarket = "t" Then
            aMarketName = "東証"
        ElseIf aMarket = "o" Then
            aMarketName = "大証"
        ElseIf aMarket = "n" Then
            aMarketName = "名証"
        ElseIf aMarket = "f" Then
            aMarketName = "福証"
        ElseIf aMarket = "s" Then
            aMarketName = "札証"
        ElseIf aMarket = "q" Then
            aMarketName = "ＪＱ"
        ElseIf aMarket = "" Then
            aMarketName = "　"
        Else
            OrderExitSP = -1
            Call Excelを手前に設定()
            out状態 = "失敗(取引市場が不正です)"
            GoTo err_exit2
        End If

        ' From here on, out状態 stays 処理中 unless a later branch overwrites it, so a runtime error
        ' after this point reports 処理中 to PutErrorMessage.
        out状態 = "処理中"

        ' The document is read again because Login may have replaced ObjIE_monex since the check
        ' above.
        htmlDoc = ObjIE_monex.Document
        Dim htmlAnchor As MSHTML.HTMLAnchorElement
        Dim htmlInput As MSHTML.HTMLInputElement
        Dim hSelectElement As MSHTML.HTMLSelectElement
        Dim hTableRow As MSHTML.HTMLTableRow
        Dim hTableCell As MSHTML.HTMLTableCell
        Dim htmlSpan As MSHTML.HTMLSpanElement
        Dim temp_str As String = ""
        Dim temp_str2 As String = ""
        Dim start_pos As Integer

        DebugPrint("OrderExitSP R:002", "Log.txt")

        ' The code goes into the search box named dscr, then the first input whose value is
        ' 株価照会・銘柄検索 is clicked. If no such button exists, nothing is clicked and the wait below
        ' runs on the unchanged page.
        htmlInput = htmlDoc.getElementsByName("dscr").item(0)
        htmlInput.value = aCode

        For Each htmlInput In htmlDoc.getElementsByTagName("input")
            If htmlInput.value = "株価照会・銘柄検索" Then
                htmlInput.click()
                Exit For
            End If
        Next

        ' IE_CompleteM returning 1 is treated as a timeout. The method exits at once with -2,
        ' skipping order_confirm. Every later page load repeats this wait, sleep and document
        ' refresh.
        If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then
            OrderExitSP = -2
            out状態 = "失敗(IE TimeOut)"
            Exit Function
        End If
        Thread.Sleep(m_option_sleep)
        htmlDoc = ObjIE_monex.Document

        DebugPrint("OrderExitSP R:003", "Log.txt")

        ' For a cash sale, a search that lands on a results list (title containing Search Results)
        ' first clicks the first link of the table whose text starts with 銘柄銘柄名 to reach the stock
        ' page. Then the 現物売 link opens the holdings list.
        If a取引区分 = "現物" Then
            If InStr(htmlDoc.title, "Search Results") > 0 Then
                Dim htmlTable
                For Each htmlTable In htmlDoc.getElementsByTagName("table")
                    If Left(htmlTable.innertext, 5) = "銘柄銘柄名" Then
                        htmlAnchor = htmlTable.getElementsByTagName("a").item(0)
                        htmlAnchor.Click()
                        If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then
                            OrderExitSP = -2
                            out状態 = "失敗(IE TimeOut)"
                            Exit Function
                        End If
                        Thread.Sleep(m_option_sleep)
                        htmlDoc = ObjIE_monex.Document
                        Exit For
                    End If
                Next
            End If

            For Each htmlAnchor In htmlDoc.getElementsByTagName("a")
                If htmlAnchor.innerText = "現物売" Then
                    htmlAnchor.Click()
                    Exit For
                End If
            Next

            If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then
                OrderExitSP = -2
                out状態 = "失敗(IE TimeOut)"
                Exit Function
            End If
            Thread.Sleep(m_option_sleep)
            htmlDoc = ObjIE_monex.Document

            ' Each 売却 link is assumed to sit in a cell directly inside its table row, so the
            ' grandparent is the row. The row's first cell must contain aCode. The match is a
            ' substring test: code 123 would also match a cell reading 1234. Only the first
            ' matching row is clicked.
            Dim hit_flag As Integer = 0
            'メニューを選択
            For Each htmlAnchor In htmlDoc.getElementsByTagName("a")
                If Trim(htmlAnchor.innerText) = "売却" Then
                    hTableRow = htmlAnchor.parentElement.parentElement
                    hTableCell = hTableRow.getElementsByTagName("td").item(0)
                    temp_str2 = hTableCell.innerText
                    If InStr(temp_str2, aCode) > 0 Then
                        hit_flag = 1
                        htmlAnchor.Click()
                        If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then
                            OrderExitSP = -2
                            out状態 = "失敗(IE TimeOut)"
                            Exit Function
                        End If
                        Thread.Sleep(m_option_sleep)
                        htmlDoc = ObjIE_monex.Document
                        Exit For
                    End If
                End If
            Next
            ' No matching holding returns 0 before any order field is filled.
            If hit_flag = 0 Then
                OrderExitSP = 0
                out状態 = "失敗(対象株式なし)"
                GoTo err_exit2
            End If
        Else
            ' Margin positions are listed behind the 信用返済 link, and each row carries its own
            ' repayment link.
            For Each htmlAnchor In htmlDoc.getElementsByTagName("a")
                If htmlAnchor.innerText = "信用返済" Then
                    htmlAnchor.Click()
                    Exit For
                End If
            Next

            If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then
                OrderExitSP = -2
                out状態 = "失敗(IE TimeOut)"
                Exit Function
            End If
            Thread.Sleep(m_option_sleep)
            htmlDoc = ObjIE_monex.Document

            Dim hit_flag As Integer = 0

            ' Link text is compared after removing CRLF and trimming, because the label may wrap.
            ' If the first cell has class num, it holds the term text; otherwise the first cell is
            ' kept as market text and the term is read from the second cell. Example: aNum = -100,
            ' 制度 and market t need a 返済・現引 row whose market cell contains 東証 and whose term cell
            ' contains 半年.
            For Each htmlAnchor In htmlDoc.getElementsByTagName("a")
                temp_str = Trim(Replace(htmlAnchor.innerText, vbCrLf, ""))
                If (aNum < 0 And temp_str = "返済・現引") Or (aNum > 0 And temp_str = "返済・現渡") Then
                    hTableRow = htmlAnchor.parentElement.parentElement
                    hTableCell = hTableRow.getElementsByTagName("td").item(0)
                    If hTableCell.className = "num" Then
                        temp_str = hTableCell.innerText
                    Else
                        temp_str2 = hTableCell.innerText
                        hTableCell = hTableRow.getElementsByTagName("td").item(1)
                        temp_str = hTableCell.innerText
                    End If
                    If InStr(temp_str2, aMarketName) > 0 Then
                        If (a取引区分 = "制度" And InStr(temp_str, "半年") > 0) Or _
                        (a取引区分 = "無期限" And InStr(temp_str, "無期") > 0) Then
                            If InStr(temp_str2, aMarketName) > 0 Then
                                hit_flag = 1
                                htmlAnchor.Click()
                                If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then
                                    OrderExitSP = -2
                                    out状態 = "失敗(IE TimeOut)"
                                    Exit Function
                                End If
                                Thread.Sleep(m_option_sleep)
                                htmlDoc = ObjIE_monex.Document
                                Exit For
                            End If
                        End If
                    End If
                End If
            Next
            ' No row matching sign, market and term returns 0 with 失敗(対象建玉なし).
            If hit_flag = 0 Then
                OrderExitSP = 0
                out状態 = "失敗(対象建玉なし)"
                GoTo err_exit2
            End If
        End If

        DebugPrint("OrderExitSP R:004", "Log.txt")

        DebugPrint("OrderExitSP R:006", "Log.txt")

        ' Without a Uターン condition, the plain conditional order form opens. With one, the リバース注文
        ' form opens, which holds the child-order fields filled after the main condition.
        If aUターン執行 = "" Then
            For Each htmlAnchor In htmlDoc.getElementsByTagName("a")
                If InStr(htmlAnchor.innerHTML, "条件付注文") <> 0 Then
                    htmlAnchor.Click()
                    Exit For
                End If
            Next
            If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then
                OrderExitSP = -2
                out状態 = "失敗(IE TimeOut)"
                Exit Function
            End If
            Thread.Sleep(m_option_sleep)
            htmlDoc = ObjIE_monex.Document
        Else
            DebugPrint("OrderExitSP R:0061", "Log.txt")
            For Each htmlAnchor In htmlDoc.getElementsByTagName("a")
                If InStr(htmlAnchor.innerHTML, "リバース注文") <> 0 Then
                    htmlAnchor.Click()
                    Exit For
                End If
            Next
            If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then
                OrderExitSP = -2
                out状態 = "失敗(IE TimeOut)"
                Exit Function
            End If
            Thread.Sleep(m_option_sleep)
            htmlDoc = ObjIE_monex.Document
        End If

        DebugPrint("OrderExitSP R:007", "Log.txt")

        ' Str puts a leading space before positive numbers, so Trim is needed before writing
        ' orderNominal. On the margin page the first refundPattern radio is clicked under Resume
        ' Next, so a page without that radio does not abort the order.
        If a取引区分 = "現物" Then
            htmlInput = htmlDoc.getElementsByName("orderNominal").item(0)
            htmlInput.value = Trim(Str(Math.Abs(aNum)))
        Else
            '金額指定のボタンを選択する（ラジオボタン）
            On Error Resume Next
            htmlInput = htmlDoc.getElementsByName("refundPattern").item(0)
            htmlInput.Click()
            On Error GoTo 0
            '金額を数値をセットする（テキストボタン）
            htmlInput = htmlDoc.getElementsByName("lumpNominal").item(0)
            htmlInput.value = Trim(Math.Abs(aNum))
        End If

        'Ｗ指値のラジオボタンが選択されていない場合は選択する

        Select Case a執行
            ' The nariSasiKbn radio values used here are 1 for 成行, 2 for 指値, 3 for 逆指 and 4 for
            ' the Ｗ指値 family. Priced conditions write aValue into orderPrc.
            Case "成行"
                DebugPrint("OrderExitSP R:008", "Log.txt")
                For Each htmlInput In htmlDoc.getElementsByName("nariSasiKbn")
                    If htmlInput.value = "1" Then
                        htmlInput.Click()
                        Exit For
                    End If
                Next
            Case "指値"
                DebugPrint("OrderExitSP R:009", "Log.txt")
                For Each htmlInput In htmlDoc.getElementsByName("nariSasiKbn")
                    If htmlInput.value = "2" Then
                        htmlInput.Click()
                        Exit For
                    End If
                Next
                htmlInput = htmlDoc.getElementsByName("orderPrc").item(0)
                htmlInput.value = aValue
            ' 寄成, 引成 and ＩＯＣ成 only tick their cnd box and leave the nariSasiKbn radio as the page
            ' loaded it. The limit-type 寄指, 引指, 指成/不成 and ＩＯＣ指 also set orderPrc.
            Case "寄成"
                DebugPrint("OrderExitSP R:010", "Log.txt")
                htmlInput = htmlDoc.getElementsByName("cnd11").item(0)
                htmlInput.Click()
            Case "引成"
                DebugPrint("OrderExitSP R:011", "Log.txt")
                htmlInput = htmlDoc.getElementsByName("cnd12").item(0)
                htmlInput.Click()
            Case "ＩＯＣ成"
                DebugPrint("OrderExitSP R:0111", "Log.txt")
                htmlInput = htmlDoc.getElementsByName("cnd17").item(0)
                htmlInput.Click()
            Case "寄指"
                DebugPrint("OrderExitSP R:012", "Log.txt")
                htmlInput = htmlDoc.getElementsByName("cnd13").item(0)
                htmlInput.Click()
                htmlInput = htmlDoc.getElementsByName("orderPrc").item(0)
                htmlInput.value = aValue
            Case "引指"
                DebugPrint("OrderExitSP R:013", "Log.txt")
                htmlInput = htmlDoc.getElementsByName("cnd14").item(0)
                htmlInput.Click()
                htmlInput = htmlDoc.getElementsByName("orderPrc").item(0)
                htmlInput.value = aValue
            Case "指成", "不成"
                DebugPrint("OrderExitSP R:014", "Log.txt")
                htmlInput = htmlDoc.getElementsByName("cnd15").item(0)
                htmlInput.Click()
                htmlInput = htmlDoc.getElementsByName("orderPrc").item(0)
                htmlInput.value = aValue
            Case "ＩＯＣ指"
                DebugPrint("OrderExitSP R:015", "Log.txt")
                htmlInput = htmlDoc.getElementsByName("cnd16").item(0)
                htmlInput.Click()
                htmlInput = htmlDoc.getElementsByName("orderPrc").item(0)
                htmlInput.value = aValue

            ' Stop orders pick trgKabKbn item 1 for 日経平均 and item 0 for anything else. With no
            ' trigger indicator the absolute trigger is a price. Otherwise it is a change amount:
            ' 始値 gives gykTrgKbn2 2 and 前日比 gives 3. The trigger's sign sets both direction
            ' selects. Example: 前日比 with aトリガー = -30 gives 3, 2, 2 and an amount of 30. A zero
            ' trigger leaves the direction selects untouched.
            Case "逆指"
                DebugPrint("OrderExitSP R:016", "Log.txt")

                For Each htmlInput In htmlDoc.getElementsByName("nariSasiKbn")
                    If htmlInput.value = "3" Then
                        htmlInput.Click()
                        Exit For
                    End If
                Next

                '対象項目は「日経平均」以外なら「銘柄個別指定」
                If aトリガー対象 = "日経平均" Then
                    htmlInput = htmlDoc.getElementsByName("trgKabKbn").item(1)
                    htmlInput.Click()
                Else
                    htmlInput = htmlDoc.getElementsByName("trgKabKbn").item(0)
                    htmlInput.Click()
                End If
                If aトリガー指標 = "" Then
                    'トリガーが指定されていないなら「価格指定」
                    htmlInput = htmlDoc.getElementsByName("trgKbn1").item(0)
                    htmlInput.Click()
                    htmlInput = htmlDoc.getElementsByName("gykTrgKakaku1").item(0)
                    htmlInput.value = Math.Abs(aトリガー)
                Else
                    'トリガー指標が指定されていれば「変化量指定」
                    htmlInput = htmlDoc.getElementsByName("trgKbn1").item(1)
                    htmlInput.Click()

                    'トリガー指標
                    hSelectElement = htmlDoc.getElementsByName("gykTrgKbn2").item(0)
                    If aトリガー指標 = "始値" Then
                        hSelectElement.value = "2"
                    ElseIf aトリガー指標 = "前日比" Then
                        hSelectElement.value = "3"
                    End If

                    If aトリガー > 0 Then
                        hSelectElement = htmlDoc.getElementsByName("gykTrgKbn3").item(0)
                        hSelectElement.value = "1"
                        hSelectElement = htmlDoc.getElementsByName("gykTrgJouge").item(0)
                        hSelectElement.value = "1"
                    ElseIf aトリガー < 0 Then
                        hSelectElement = htmlDoc.getElementsByName("gykTrgKbn3").item(0)
                        hSelectElement.value = "2"
                        hSelectElement = htmlDoc.getElementsByName("gykTrgJouge").item(0)
                        hSelectElement.value = "2"
                    End If
                    htmlInput = htmlDoc.getElementsByName("gykTrgKakaku2").item(0)
                    htmlInput.value = Math.Abs(aトリガー)

                End If

                ' A positive a発動後指値 makes the post-trigger order a limit at its absolute value.
                ' Zero or negative selects market.
                If a発動後指値 > 0 Then
                    htmlInput = htmlDoc.getElementsByName("gykTrgNariSasiKbn").item(1)
                    htmlInput.Click()
                    htmlInput = htmlDoc.getElementsByName("gykKakaku").item(0)
                    htmlInput.value = Math.Abs(a発動後指値)
                Else
                    htmlInput = htmlDoc.getElementsByName("gykTrgNariSasiKbn").item(0)
                    htmlInput.Click()
                End If

                'Ｗ指値指値とＷ指値
            Case "Ｗ指値", "Ｗ指値指値", "Ｗ不成指値", "Ｗ指値不成", "Ｗ指値成行", "Ｗ不成成行"
                ' The Ｗ指値 family uses the same named radio groups as 逆指 but at items 2 and 3, and
                ' writes the first limit price aValue into wykKakaku.
                DebugPrint("OrderExitSP R:017", "Log.txt")
                For Each htmlInput In htmlDoc.getElementsByName("nariSasiKbn")
                    If htmlInput.value = "4" Then
                        htmlInput.Click()
                        Exit For
                    End If
                Next

                '発動時の値段の指定
                htmlInput = htmlDoc.getElementsByName("wykKakaku").item(0)
                htmlInput.value = aValue

                ' The substring test ticks cnd18 for Ｗ不成指値, Ｗ指値不成 and Ｗ不成成行 alike.
                If InStr(a執行, "不成") > 0 Then
                    htmlInput = htmlDoc.getElementsByName("cnd18").item(0)
                    htmlInput.Click()
                End If

                '対象項目は「日経平均」以外なら「銘柄個別指定」
                If aトリガー対象 = "日経平均" Then
                    htmlInput = htmlDoc.getElementsByName("trgKabKbn").item(3)
                    htmlInput.Click()
                Else
                    htmlInput = htmlDoc.getElementsByName("trgKabKbn").item(2)
                    htmlInput.Click()
                End If
                If aトリガー指標 = "" Then
                    'トリガーが指定されていないなら「価格指定」
                    htmlInput = htmlDoc.getElementsByName("trgKbn1").item(2)
                    htmlInput.Click()
                    htmlInput = htmlDoc.getElementsByName("wykTrgKakaku1").item(0)
                    htmlInput.value = Math.Abs(aトリガー)
                Else
                    'トリガー指標が指定されていれば「変化量指定」
                    htmlInput = htmlDoc.getElementsByName("trgKbn1").item(3)
                    htmlInput.Click()

                    'トリガー指標
                    hSelectElement = htmlDoc.getElementsByName("wykTrgKbn2").item(0)
                    If aトリガー指標 = "始値" Then
                        hSelectElement.value = "2"
                    ElseIf aトリガー指標 = "前日比" Then
                        hSelectElement.value = "3"
                    End If

                    If aトリガー > 0 Then
                        hSelectElement = htmlDoc.getElementsByName("wykTrgKbn3").item(0)
                        hSelectElement.value = "1"
                        hSelectElement = htmlDoc.getElementsByName("wykTrgJouge").item(0)
                        hSelectElement.value = "1"
                    ElseIf aトリガー < 0 Then
                        hSelectElement = htmlDoc.getElementsByName("wykTrgKbn3").item(0)
                        hSelectElement.value = "2"
                        hSelectElement = htmlDoc.getElementsByName("wykTrgJouge").item(0)
                        hSelectElement.value = "2"
                    End If
                    htmlInput = htmlDoc.getElementsByName("wykTrgKakaku2").item(0)
                    htmlInput.value = Math.Abs(aトリガー)

                End If

                ' Post-trigger handling: the 成行 variants pick item 0. The other four pick item 1
                ' and write a発動後指値 as passed, not as an absolute value as the 逆指 branch does.
                If a執行 = "Ｗ指値成行" Or a執行 = "Ｗ不成成行" Then
                    htmlInput = htmlDoc.getElementsByName("wykTrgNariSasiKbn").item(0)
                    htmlInput.Click()
                ElseIf a執行 = "Ｗ指値" Or a執行 = "Ｗ指値指値" Or a執行 = "Ｗ不成指値" Or a執行 = "Ｗ指値不成" Then
                    htmlInput = htmlDoc.getElementsByName("wykTrgNariSasiKbn").item(1)
                    htmlInput.Click()
                    htmlInput = htmlDoc.getElementsByName("wykTrgTseiKakaku").item(0)
                    htmlInput.value = a発動後指値
                End If

            ' Any other execution type returns 0. Nothing has been submitted yet, so the form is
            ' simply left filled on the page.
            Case Else
                DebugPrint("OrderExitSP R:019", "Log.txt")
                OrderExitSP = 0
                out状態 = "失敗(不正な執行)"
                GoTo err_exit2
        End Select

        ' The child order is filled only for cash sales. On a margin close the Uターン arguments
        ' never reach the form.
        If a取引区分 = "現物" And aUターン執行 <> "" Then
            DebugPrint("OrderExitSP R:020", "Log.txt")
            htmlInput = htmlDoc.getElementsByName("childOrderNominal").item(0)
            htmlInput.value = Trim(Math.Abs(aUターンNum))
            Select Case aUターン執行
                ' The ± variants use childNariSasiKbn 1 with the Oya price field and the
                ' childCndOya boxes. The plain variants below use 2 with childOrderPrc and the
                ' childCnd boxes.
                Case "±指値", "±不成", "±ＩＯＣ"
                    DebugPrint("OrderExitSP R:021", "Log.txt")
                    For Each htmlInput In htmlDoc.getElementsByName("childNariSasiKbn")
                        If htmlInput.value = "1" Then
                            htmlInput.Click()
                            Exit For
                        End If
                    Next
                    '発動時の値段の指定
                    htmlInput = htmlDoc.getElementsByName("childOrderPrcOya").item(0)
                    htmlInput.value = aUターン指値
                    If aUターン執行 = "±不成" Then
                        htmlInput = htmlDoc.getElementsByName("childCndOya15").item(0)
                        htmlInput.Click()
                    ElseIf aUターン執行 = "±ＩＯＣ" Then
                        htmlInput = htmlDoc.getElementsByName("childCndOya16").item(0)
                        htmlInput.Click()
                    End If

                Case "指値", "不成", "ＩＯＣ指"
                    DebugPrint("OrderExitSP R:022", "Log.txt")
                    For Each htmlInput In htmlDoc.getElementsByName("childNariSasiKbn")
                        If htmlInput.value = "2" Then
                            htmlInput.Click()
                            Exit For
                        End If
                    Next
                    '発動時の値段の指定
                    htmlInput = htmlDoc.getElementsByName("childOrderPrc").item(0)
                    htmlInput.value = aUターン指値
                    If aUターン執行 = "不成" Then
                        htmlInput = htmlDoc.getElementsByName("childCnd15").item(0)
                        htmlInput.Click()
                    ElseIf aUターン執行 = "ＩＯＣ指" Then
                        htmlInput = htmlDoc.getElementsByName("childCnd16").item(0)
                        htmlInput.Click()
                    End If

                ' 逆指 uses childTrgKbn1 item 0 with a price trigger, and ±逆指 uses item 1 with
                ' childGykTrgKakaku2. The post-trigger choice maps 成行, 指値 and ±指値 to items 0, 1
                ' and 2. Any other value leaves the page default.
                Case "逆指", "±逆指"
                    DebugPrint("OrderExitSP R:023", "Log.txt")
                    For Each htmlInput In htmlDoc.getElementsByName("childNariSasiKbn")
                        If htmlInput.value = "3" Then
                            htmlInput.Click()
                            Exit For
                        End If
                    Next
                    If aUターン執行 = "逆指" Then
                        htmlInput = htmlDoc.getElementsByName("childTrgKbn1").item(0)
                        htmlInput.Click()
                        htmlInput = htmlDoc.getElementsByName("childGykTrgKakaku1").item(0)
                        htmlInput.value = Math.Abs(aUターントリガー)
                    Else
                        htmlInput = htmlDoc.getElementsByName("childTrgKbn1").item(1)
                        htmlInput.Click()
                        htmlInput = htmlDoc.getElementsByName("childGykTrgKakaku2").item(0)
                        htmlInput.value = Math.Abs(aUターントリガー)
                    End If

                    If aUターン発動後執行 = "成行" Then
                        htmlInput = htmlDoc.getElementsByName("childGykTrgNariSasiKbn").item(0)
                        htmlInput.Click()
                    ElseIf aUターン発動後執行 = "指値" Then
                        htmlInput = htmlDoc.getElementsByName("childGykTrgNariSasiKbn").item(1)
                        htmlInput.Click()
                        htmlInput = htmlDoc.getElementsByName("childGykKakaku").item(0)
                        htmlInput.value = Math.Abs(aUターン発動後指値)
                    ElseIf aUターン発動後執行 = "±指値" Then
                        htmlInput = htmlDoc.getElementsByName("childGykTrgNariSasiKbn").item(2)
                        htmlInput.Click()
                        htmlInput = htmlDoc.getElementsByName("childGykKakakuOya").item(0)
                        htmlInput.value = Math.Abs(aUターン発動後指値)
                    End If

                ' Any name containing ± picks price-kind item 0 with the Oya fields and cnd19; the
                ' rest pick item 1 with cnd18. A trigger execution of 指値 uses trigger mode item 2.
                ' Anything else, including empty, uses item 3, and its amount is formatted with
                ' Str and Trim.
                Case "Ｗ指値", "Ｗ不成", "±Ｗ指値", "±Ｗ不成"
                    DebugPrint("OrderExitSP R:024", "Log.txt")
                    'Ｗ指値指値とＷ指値
                    For Each htmlInput In htmlDoc.getElementsByName("childNariSasiKbn")
                        If htmlInput.value = "4" Then
                            htmlInput.Click()
                            Exit For
                        End If
                    Next

                    '発動時の値段の指定
                    If InStr(aUターン執行, "±") > 0 Then
                        htmlInput = htmlDoc.getElementsByName("childWykTrgOrderPriceKbn").item(0)
                        htmlInput.Click()
                        htmlInput = htmlDoc.getElementsByName("childWykKakakuOya").item(0)
                        htmlInput.value = aUターン指値
                        If InStr(aUターン執行, "不成") > 0 Then
                            htmlInput = htmlDoc.getElementsByName("childCnd19").item(0)
                            htmlInput.Click()
                        End If
                    Else
                        htmlInput = htmlDoc.getElementsByName("childWykTrgOrderPriceKbn").item(1)
                        htmlInput.Click()
                        htmlInput = htmlDoc.getElementsByName("childWykKakaku").item(0)
                        htmlInput.value = aUターン指値
                        If InStr(aUターン執行, "不成") > 0 Then
                            htmlInput = htmlDoc.getElementsByName("childCnd18").item(0)
                            htmlInput.Click()
                        End If
                    End If

                    If aUターントリガー執行 = "指値" Then
                        htmlInput = htmlDoc.getElementsByName("childTrgKbn1").item(2)
                        htmlInput.Click()
                        htmlInput = htmlDoc.getElementsByName("childWykTrgKakaku1").item(0)
                        htmlInput.value = Math.Abs(aUターントリガー)
                    Else
                        htmlInput = htmlDoc.getElementsByName("childTrgKbn1").item(3)
                        htmlInput.Click()
                        htmlInput = htmlDoc.getElementsByName("childWykTrgKakaku2").item(0)
                        htmlInput.value = Trim(Str(Math.Abs(aUターントリガー)))
                    End If

                    If aUターン発動後執行 = "成行" Then
                        htmlInput = htmlDoc.getElementsByName("childWykTrgNariSasiKbn").item(0)
                        htmlInput.Click()
                    ElseIf aUターン発動後執行 = "指値" Then
                        htmlInput = htmlDoc.getElementsByName("childWykTrgNariSasiKbn").item(1)
                        htmlInput.Click()
                        htmlInput = htmlDoc.getElementsByName("childWykTrgTseiKakaku").item(0)
                        htmlInput.value = Math.Abs(aUターン発動後指値)
                    ElseIf aUターン発動後執行 = "±指値" Then
                        htmlInput = htmlDoc.getElementsByName("childWykTrgNariSasiKbn").item(2)
                        htmlInput.Click()
                        htmlInput = htmlDoc.getElementsByName("childWykTrgTseiKakakuOya").item(0)
                        htmlInput.value = Math.Abs(aUターン発動後指値)
                    End If

                ' An unrecognised child execution returns 0 before the form is confirmed.
                Case Else
                    DebugPrint("OrderExitSP R:025", "Log.txt")
                    OrderExitSP = 0
                    out状態 = "失敗(不正な執行)"
                    GoTo err_exit2
            End Select
        End If


        ' The expiry is set only for these execution types, and for 引成/引指 when an expiry is
        ' requested. All others keep the page's default.
        If a執行 = "" Or a執行 = "成行" Or a執行 = "指値" Or a執行 = "逆指" Or a執行 = "Ｗ指値" Or a執行 = "Ｗ指値指値" Or a執行 = "Ｗ指値成行" Or ((a執行 = "引成" Or a執行 = "引指") And a注文期限 <> "") Then
            ' An empty expiry selects value 0. For cash sales the caller's expiry text is passed
            ' straight to SelectItem, and pos = 1 afterwards is treated as an expiry the list does
            ' not offer. Margin closes with any expiry always select value 3.
            If a注文期限 = "" Then
                Call SelectItem(htmlDoc, "validDt", "0", pos)
            Else
                ' 引成 and 引指 accept only 当日. SelectItem is called with 1 and then called again with
                ' 2 unless the original execution text contained 強制. Any other expiry returns 0.
                If a執行 = "引成" Or a執行 = "引指" Then
                    If a注文期限 = "" Or a注文期限 = "当日" Then
                        Call SelectItem(htmlDoc, "validDt", "1", pos)
                        If InStr(a執行_org, "強制") = 0 Then
                            Call SelectItem(htmlDoc, "validDt", "2", pos)
                        End If
                    Else
                        OrderExitSP = 0
                        out状態 = "失敗(引成/引指では注文期限の指定はNG)"
                        GoTo err_exit2
                    End If
                Else
                    If a取引区分 = "現物" Then
                        Call SelectItem(htmlDoc, "validDt", a注文期限, pos)
                        If pos = 1 Then
                            OrderExitSP = 0
                            out状態 = "失敗(注文期限の指定が不正です)"
                            GoTo err_exit2
                        End If
                    Else
                        Call SelectItem(htmlDoc, "validDt", "3", pos)
                    End If
                End If
            End If
        End If

        DebugPrint("OrderExitSP R:007", "Log.txt")
        ' tyukakuButton submits the filled form and moves to the confirmation page.
        htmlInput = htmlDoc.getElementsByName("tyukakuButton").item(0)
        htmlInput.click()

        '注文入力終了
        If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then
            OrderExitSP = -2
            out状態 = "失敗(IE TimeOut)"
            Exit Function
        End If
        Thread.Sleep(m_option_sleep)
        htmlDoc = ObjIE_monex.Document

        ' The confirmation page is recognised by its 実行する submit button. Double quotes are removed
        ' first, so type="submit" value="実行する" compares as type=submit value=実行する. Without the
        ' button, the error page is scanned for known messages in a fixed order.
        If InStr(Replace(htmlDoc.body.innerHTML, """", ""), "type=submit value=実行する") = 0 Then
            start_pos = InStr(htmlDoc.body.innerHTML, "ただいまお取引を受付しておりません")
            If start_pos <> 0 And Not IsDBNull(start_pos) Then
                DebugPrint("OrderExitSP R:027", "Log.txt")
                OrderExitSP = -2
                out状態 = "失敗(受付時間外)"
                GoTo err_exit2
            End If

            '市場指定不正
            start_pos = InStr(htmlDoc.body.innerHTML, "ご指定の銘柄は選択された市場で取り扱われておりません。")
            If start_pos <> 0 And Not IsDBNull(start_pos) Then
                DebugPrint("OrderExitSP R:028", "Log.txt")
                OrderExitSP = 0
                out状態 = "失敗(市場指定エラー)"
                GoTo err_exit2
            End If

            start_pos = InStr(htmlDoc.body.innerHTML, "株数が無効です。売買単位、数量をご確認ください")
            If start_pos <> 0 And Not IsDBNull(start_pos) Then
                DebugPrint("OrderExitSP R:029", "Log.txt")
                OrderExitSP = 0
                out状態 = "失敗(売買単位不正)"
                GoTo err_exit2
            End If


            ' The price-band error sets only the status. The return value is still the 0 assigned
            ' at the start.
            start_pos = InStr(htmlDoc.body.innerHTML, "制限値幅の範囲内でご注文ください")
            If start_pos <> 0 And Not IsDBNull(start_pos) Then
                DebugPrint("OrderExitSP R:030", "Log.txt")
                out状態 = "失敗(値幅制限エラー)"
                GoTo err_exit2
            End If

            ' CR and LF are removed before this search so the message still matches when the page
            ' breaks it across lines.
            start_pos = InStr( _
                    Replace(Replace(htmlDoc.body.innerHTML, vbLf, ""), vbCr, ""), _
                    "ただいまＩＯＣのお取引を受付しておりません")
            If start_pos <> 0 And Not IsDBNull(start_pos) Then
                DebugPrint("OrderExitSP R:031", "Log.txt")
                OrderExitSP = 0
                out状態 = "失敗(ＩＯＣ注文受付時間外)"
                GoTo err_exit2
            End If

            ' For unlisted errors, the first span with class ic-warning supplies the status text.
            ' Otherwise a generic 失敗(発注条件指定エラー) is reported.
            For Each htmlSpan In htmlDoc.getElementsByTagName("span")
                If htmlSpan.className = "ic-warning" Then
                    DebugPrint("OrderExitSP R:032", "Log.txt")
                    OrderExitSP = 0
                    out状態 = "失敗(" & htmlSpan.innerText & ")"
                    GoTo err_exit2
                End If
            Next
            OrderExitSP = 0
            out状態 = "失敗(発注条件指定エラー)"
        Else
            DebugPrint("OrderExitSP R:033", "Log.txt")
            ' In test mode the order stops at the confirmation page with result 1 and テスト成功. The
            ' PIN is not entered and nothing is executed.
            If m_option_Testmode = False Then
                DebugPrint("OrderExitSP R:034", "Log.txt")
                ' The PIN from m_pin goes into the pinNo field. Then the first input whose value
                ' contains 実行する is clicked to place the order.
                For Each htmlInput In htmlDoc.getElementsByTagName("input")
                    If htmlInput.name = "pinNo" Then
                        htmlInput.value = m_pin
                        Exit For
                    End If
                Next

                For Each htmlInput In htmlDoc.getElementsByTagName("input")
                    If InStr(htmlInput.Value, "実行する") <> 0 Then
                        htmlInput.click()
                        Exit For
                    End If
                Next


                If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then
                    OrderExitSP = -2
                    out状態 = "失敗(IE TimeOut)"
                    Exit Function
                End If
                Thread.Sleep(m_option_sleep)
                htmlDoc = ObjIE_monex.Document

                '正式な注文の場合
                start_pos = 0

                '注文入力終了
                start_pos = InStr(htmlDoc.body.innerHTML, "ご注文を受け付けました")
                ' Success is judged only by the ご注文を受け付けました text on the result page. Otherwise a
                ' warning span or the fixed code 失敗(0005) becomes the status.
                If start_pos <> 0 And Not IsDBNull(start_pos) Then
                    DebugPrint("OrderExitSP R:036", "Log.txt")
                    OrderExitSP = 1
                    out状態 = "成功"
                Else
                    For Each htmlSpan In htmlDoc.getElementsByTagName("span")
                        If htmlSpan.className = "ic-warning" Then
                            DebugPrint("OrderExitSP R:0137", "Log.txt")
                            OrderExitSP = 0
                            out状態 = "失敗(" & htmlSpan.innerText & ")"
                            GoTo err_exit2
                        End If
                    Next
                    OrderExitSP = 0
                    out状態 = "失敗(0005)"
                End If


            Else
                DebugPrint("OrderExitSP R:038", "Log.txt")
                OrderExitSP = 1
                out状態 = "テスト成功"

                Thread.Sleep(m_option_sleep)
            End If
        End If

' Common exit for success and business failures: it logs, waits m_option_sleep, then calls
' order_confirm. Timeout exits and runtime errors do not pass through here.
err_exit2:
        DebugPrint("OrderExitSP R:039", "Log.txt")
        Call Thread.Sleep(m_option_sleep)

        Call order_confirm()
        On Error GoTo 0

        Exit Function

' The error is reported with the declaring class, the method name, last_message() and
' Err.Description, along with whatever status out状態 held at that point. The method then returns -2
' without calling order_confirm.
err_exit:
        Call PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message(), Err.Description, out状態)
        On Error GoTo 0

        OrderExitSP = -2
        Exit Function
    End Function

End Class
