' Places an exit order, either selling a cash holding or closing a margin position, by driving a
' shared browser object through the trading site's pages via the MSHTML DOM. OrderExit first
' checks the open browser window and logs in again through Logout/Login when the window was
' discarded, then returns to top_url. While 現物SW or 信用SW is 0 it scrapes the holdings or positions
' table into the shared arrays C_tbl, S_tbl, M_tbl, BS_tbl, k_tbl and URL_tbl, filling indexes up
' to tmax; this method never clears them. It then finds a matching row, opens that row's order
' link, fills quantity, execution condition, prices and term, and submits to the confirmation
' page. Unless m_option_Testmode is set, it then presses the final order button. It returns 1 when
' the order (or the test run) reaches its final page; 0 and -1 report rejected or unmatched
' requests; -2 reports login, page-load and runtime errors and the out-of-hours message.
Option Compare Text
Option Strict Off
Option Explicit On

Imports mshtml
Imports System.Runtime.InteropServices


Partial Public Class ClassSmbc
	Inherits ClassBase
    ''' <summary>
    ''' aNum is signed. For margin orders, a negative value closes a 買 position and a positive one
    ''' closes a 売 position; the quantity entered on the page is always Math.Abs(aNum). aValue is
    ''' the limit or trigger price. a逆指値発動後指値 is the limit price used after a stop triggers, and
    ''' only values above 0 are used. a注文期限 picks the term radio button. out状態 receives a text
    ''' status for every outcome.
    ''' </summary>
    Public Function OrderExit(aCode As String, aMarket As String, aNum As Integer, a執行 As String, aValue As Double, a取引区分 As String, a逆指値発動後指値 As Integer, a注文期限 As String, ByRef out状態 As String) As Integer

        ' Until the Resume Next block below, any runtime error jumps to L2, which logs the error
        ' and returns -2.
        On Error GoTo L2

        DebugPrint(Me.GetType.FullName, "Log.txt")
        DebugPrint(aCode & " " & aNum & " " & a執行 & " " & a取引区分 & " " & a注文期限, "Log.txt")

        Dim symbolname As String

        ' Cleared so that the failure codes mapped after Login describe only this call's login
        ' attempt.
        ErrCD = 0

        OrderExit = 0


        Dim RowList As Integer
        Dim i As Integer
        Dim j As Integer
        Dim p1 As Integer
        Dim p2 As Integer
        Dim p3 As Integer
        Dim aリスト As IHTMLAnchorElement
        Dim vリスト As IHTMLInputElement
        Dim iリスト As Integer
        Dim s As String

        Dim 市場 As String
        Dim 逆指 As Boolean
        Dim 建玉余力 As Integer

        i = 0


        Dim a区分 As String
        Dim b区分 As String

        DebugPrint("OrderExit R:000 " & intrvl(), "Log.txt")

        ' Errors are ignored while probing the existing window, so a closed or broken browser does
        ' not abort the call. The checks below discard such a window instead.
        On Error Resume Next

        Dim obj_doc As HTMLDocument
        Dim obj_lnk As HTMLAnchorElement
        Dim obj_input As HTMLInputElement
        Dim tbl1 As HTMLTable
        Dim tr1 As HTMLTableRow
        Dim td1 As HTMLTableCell
        Dim tmp As String
        Dim tmp1, tmp2 As Integer
        Dim id As String
        Dim val_url As String
        Dim tbldoc As HTMLTable
        Dim objheadLink As HTMLHeadElement
        Dim l As Integer

        obj_doc = ObjIE_smbc.Document
        ' When the current page is not on the site, the browser is quit and set to Nothing; the
        ' relogin check further down then opens a fresh session.
        If InStr(obj_doc.url, "smbc", CompareMethod.Text) = 0 Then
            DebugPrint("OrderExit R:000-1 " & intrvl(), "Log.txt")
            ObjIE_smbc.Quit()
            ObjIE_smbc = Nothing
        Else
            SetForegroundWindow(ObjIE_smbc.HWND)

            ' Sends Enter ten times to the browser window just brought to the foreground. DoEvents
            ' pumps messages after each key so the window can process it before the next one.
            For l = 1 To 10
                SendKeys.SendWait("{ENTER}")
                ' Show the changes during the loop.
                Application.DoEvents()
            Next l
            ' Clicks the anchor whose alt text is トップ. errsw = 1 is treated as the link being
            ' unusable, and the window is discarded.
            anchorButtonClick(obj_doc, "alt", "トップ", errsw)

            If errsw = 1 Then
                DebugPrint("OrderExit R:000-2 " & intrvl(), "Log.txt")
                ObjIE_smbc.Quit()
                ObjIE_smbc = Nothing
            Else
                ' Waits for the notice text on the top page. Any nonzero result counts as failure
                ' and drops the window.
                If IE_CompleteM(ObjIE_smbc, "お客様へのお知らせ", 10, 10000) <> 0 Then
                    DebugPrint("OrderExit R:000-3 " & intrvl(), "Log.txt")
                    ObjIE_smbc.Quit()
                    ObjIE_smbc = Nothing
                End If
            End If
        End If
        ' Restores normal error handling so that later failures go to L2 again.
        On Error GoTo 0
        On Error GoTo L2

        DebugPrint("OrderExit R:001 " & intrvl(), "Log.txt")

        ' Runs only when the probe above discarded the window. ErrCD codes 1, 2, 3 and 9 are
        ' mapped to status texts; any other code leaves out状態 unchanged, and the result is still
        ' -2.
        If (ObjIE_smbc Is Nothing) = True Or IsDBNull(ObjIE_smbc) Then
            Logout()
            If Login() = False Then
                If ErrCD = 1 Then
                    DebugPrint("OrderExit R:001-1 " & intrvl(), "Log.txt")
                    out状態 = "ログイン失敗(IE TimeOut)"
                ElseIf ErrCD = 2 Then
                    DebugPrint("OrderExit R:001-2 " & intrvl(), "Log.txt")
                    out状態 = "ログイン失敗(画面表示エラー)"
                ElseIf ErrCD = 3 Then 'ID/PW へらー
                    DebugPrint("OrderExit R:001-3 " & intrvl(), "Log.txt")
                    out状態 = "ログイン失敗(ID/PW不正)"
                ElseIf ErrCD = 9 Then
                    DebugPrint("OrderExit R:001-4 " & intrvl(), "Log.txt")
                    out状態 = "ログイン失敗(システムエラー)"
                End If
                OrderExit = -2
                GoTo L1
            End If
        End If

        DebugPrint("OrderExit R:002 " & intrvl(), "Log.txt")

        errsw = 0
        ' The connection check runs only while inisw is 1. It is cleared after a passing check, so
        ' later calls skip it until inisw is set to 1 again.
        If inisw = 1 Then
            smbc接続チェック(errsw)
            If errsw = 1 Then

                DebugPrint("OrderExit R:002-1 " & intrvl(), "Log.txt")

                OrderExit = -2
                Excelを手前に設定() 'adds 2018.8.26
                Call DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.Critical + MsgBoxStyle.OkOnly + &H40000, "")
                GoTo L1
            End If

            inisw = 0
        End If

        obj_doc = ObjIE_smbc.Document

        DebugPrint("OrderExit R:003 " & intrvl(), "Log.txt")

        If obj_doc.url <> top_url Then
            ObjIE_smbc.Navigate(top_url, 4)

            ' IE_CompleteL results 1 and 2 are handled as timeout and display error. Both leave
            ' through Exit Function, so they skip the log line and sleep at L1.
            ret = IE_CompleteL(ObjIE_smbc, 確認文, 10, 10000)
            If ret = 1 Then
                DebugPrint("OrderExit R:003-1 " & intrvl(), "Log.txt")
                DebugMsgBox("取引画面表示でタイムアウトが発生しました。", MsgBoxStyle.ApplicationModal + MsgBoxStyle.Critical + MsgBoxStyle.OkOnly + &H40000, "")
                OrderExit = -2
                out状態 = "失敗(取引画面表示でタイムアウト発生)"
                Exit Function
            ElseIf ret = 2 Then
                DebugPrint("OrderExit R:003-2 " & intrvl(), "Log.txt")
                DebugMsgBox("取引画面表示処理に失敗しました｡", MsgBoxStyle.ApplicationModal + MsgBoxStyle.Critical + MsgBoxStyle.OkOnly + &H40000, "")
                OrderExit = -2
                out状態 = "失敗(取引画面表示でエラー発生)"
                Exit Function
            End If
            ' Each page load is followed by m_option_sleep before Document is read again. The same
            ' pattern repeats after every navigation below.
            System.Threading.Thread.Sleep(m_option_sleep)
            obj_doc = ObjIE_smbc.Document
        End If

        out状態 = "処理中"
        i = 0

        DebugPrint("OrderExit R:004 " & intrvl(), "Log.txt")

        tbl1 = Nothing
        tr1 = Nothing
        td1 = Nothing

        ' a取引区分 is not yet normalised at this point, so only the exact text 現物 (case-insensitive
        ' under Option Compare Text) selects the cash table. Every other value scrapes margin
        ' positions.
        If a取引区分 = "現物" Then

            ' The holdings table is scraped until one call has read it, while 現物SW is 0. Later calls
            ' search the rows already stored in C_tbl, S_tbl and URL_tbl, and new rows are always
            ' appended after tmax.
            If 現物SW = 0 Then
                '売り注文を見つかるまでループ
                For Each obj_lnk In obj_doc.getElementsByTagName("a")
                    ' Clicks the first link whose text is exactly 売り注文. When there is none,
                    ' nothing is clicked and the following wait decides the outcome.
                    If obj_lnk.innerText = "売り注文" Then
                        obj_lnk.click()
                        Exit For
                    End If
                Next obj_lnk

                ' Only a wait result of 1 is treated as failure here; any other value continues.
                If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
                    DebugPrint("OrderExit R:004-1 " & intrvl(), "Log.txt")
                    OrderExit = -2
                    out状態 = "失敗(注文画面表示エラー)"
                    Exit Function
                End If
                System.Threading.Thread.Sleep(m_option_sleep)

                obj_doc = ObjIE_smbc.Document
                p1 = 1

                ' p1 serves as a not-found flag. The list table is the first table whose trimmed
                ' text starts with the 7 characters 銘柄名注文指示.
                For Each tbl1 In obj_doc.getElementsByTagName("table")
                    '売り注文一覧テーブルを探す
                    If Left(trimx(tbl1.innerText, 0), 7) = "銘柄名注文指示" Then
                        p1 = 0
                        Exit For
                    End If
                Next tbl1

                ' 現物SW stays 0 on this path, so the next call scrapes the table again.
                If p1 = 1 Then
                    DebugPrint("OrderExit R:004-2 " & intrvl(), "Log.txt")
                    OrderExit = 0
                    out状態 = "失敗(該当株式なし)"
                    GoTo L1
                End If

                ' Row 0 is the header. Each later row is appended at tmax + 1; for example, a
                ' table with 4 tr elements adds 3 entries and moves tmax from 0 to 3.
                RowList = tbl1.getElementsByTagName("tr").length

                For i = 1 To RowList - 1
                    tmax = tmax + 1

                    tr1 = tbl1.getElementsByTagName("tr").item(i)
                    td1 = tr1.getElementsByTagName("td").item(0)
                    ' The code is taken from the first cell, between full-width parentheses, and
                    ' the quantity text from the fourth cell. Under Option Strict Off that text is
                    ' later compared numerically with -aNum.
                    C_tbl(tmax) = cutoff(td1.innerText, "（", "）", 1, p1, p2)

                    td1 = tr1.getElementsByTagName("td").item(3)
                    S_tbl(tmax) = td1.innerText

                    For Each obj_lnk In tr1.getElementsByTagName("a")
                        If obj_lnk.innerText = "売却" Then
                            ' A row without a 売却 link leaves URL_tbl at that index with whatever
                            ' value it already held.
                            URL_tbl(tmax) = obj_lnk.href
                            Exit For
                        End If
                    Next obj_lnk
                Next i
                現物SW = 1
            End If




        Else    'margin
            ' Positions are read page by page inside the Do loop, and each page's rows are
            ' appended after tmax. Only after the last page does 信用SW become 1.
            If 信用SW = 0 Then
                For Each obj_lnk In obj_doc.getElementsByTagName("a")
                    If obj_lnk.innerText = "建玉一覧（返済・現引・現渡）" Then

                        obj_lnk.click()
                        Exit For
                    End If
                Next obj_lnk

                If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
                    DebugPrint("OrderExit R:004-3 " & intrvl(), "Log.txt")
                    OrderExit = -2
                    out状態 = "失敗(建玉一覧画面表示エラー)"
                    Exit Function
                End If
                System.Threading.Thread.Sleep(m_option_sleep)
                DebugPrint("OrderExit R:005 " & intrvl(), "Log.txt")
                Do
                    obj_doc = ObjIE_smbc.Document
                    p1 = 1

                    For Each tbl1 In obj_doc.getElementsByTagName("table")
                        ' The positions table is the first table whose trimmed text starts with
                        ' the 6 characters コード／市場.
                        If Left(trimx(tbl1.innerText, 0), 6) = "コード／市場" Then
                            p1 = 0
                            Exit For
                        End If
                    Next tbl1

                    ' As in the cash branch, 信用SW stays 0 here, so the next call scrapes again.
                    If p1 = 1 Then
                        DebugPrint("OrderExit R:005-1 " & intrvl(), "Log.txt")
                        OrderExit = 0
                        out状態 = "失敗(該当建玉なし)"
                        GoTo L1
                    End If

                    RowList = tbl1.getElementsByTagName("tr").length

                    For i = 1 To RowList - 1
                        tmax = tmax + 1

                        tr1 = tbl1.getElementsByTagName("tr").item(i)

                        td1 = tr1.getElementsByTagName("td").item(0)
                        p1 = 0
                        ' p1 counts the leading cells this row really has, which shifts later cell
                        ' indexes. A row whose first cell holds code/market, such as 7203/東証,
                        ' gives C_tbl 7203 and M_tbl 東 (the first character after the slash) and
                        ' sets p1 to 1.
                        p2 = InStr(td1.innerText, "/", CompareMethod.Text)
                        If p2 > 0 Then
                            p1 = p1 + 1
                            C_tbl(tmax) = Left(td1.innerText, p2 - 1)
                            M_tbl(tmax) = Mid(td1.innerText, p2 + 1, 1)
                        Else
                            ' A row without a slash continues the position above it. It copies the
                            ' previous entry's code and market, and p1 stays 0.
                            C_tbl(tmax) = C_tbl(tmax - 1)
                            M_tbl(tmax) = M_tbl(tmax - 1)
                        End If

                        td1 = tr1.getElementsByTagName("td").item(p1)

                        ' When the cell at p1 names 買 or 売, p1 moves past it; otherwise the side
                        ' is copied from the previous entry.
                        If InStr(td1.innerText, "買", CompareMethod.Text) > 0 Then
                            BS_tbl(tmax) = "買"
                            p1 = p1 + 1
                        ElseIf InStr(td1.innerText, "売", CompareMethod.Text) > 0 Then
                            BS_tbl(tmax) = "売"
                            p1 = p1 + 1
                        Else
                            BS_tbl(tmax) = BS_tbl(tmax - 1)
                        End If

                        ' The quantity cell sits three cells after p1. A full row gives p1 = 2,
                        ' which reads cell 5; a continuation row with neither code nor side reads
                        ' cell 3.
                        td1 = tr1.getElementsByTagName("td").item(p1 + 3)
                        S_tbl(tmax) = cutoff(td1.innerText, "", vbCrLf, 1, p2, p3)
                        'p2, p3 はダミー

                        If InStr(tr1.innerText, "(制度)", CompareMethod.Text) > 0 Then
                            ' The labels 制度 and 無期限 must equal what Conv取引区分 returns, because the
                            ' search below compares k_tbl with the converted a取引区分. Rows with
                            ' neither marker inherit the previous label.
                            k_tbl(tmax) = "制度"
                        ElseIf InStr(tr1.innerText, "(一般)", CompareMethod.Text) > 0 Then
                            k_tbl(tmax) = "無期限"
                        Else
                            k_tbl(tmax) = k_tbl(tmax - 1)
                        End If

                        p1 = 0
                        For Each obj_lnk In tr1.getElementsByTagName("a")
                            ' p1 is reused here as a found flag for the 返済 link. Rows without one
                            ' reuse the previous entry's URL.
                            If obj_lnk.innerText = "返済" Then
                                URL_tbl(tmax) = obj_lnk.href
                                p1 = 1
                                Exit For
                            End If
                        Next obj_lnk

                        If p1 = 0 Then
                            URL_tbl(tmax) = URL_tbl(tmax - 1)
                        End If
                    Next i


                    ' Paging ends when no link containing 次へ is found. Otherwise the link is
                    ' clicked and the next page is scraped in the next pass.
                    iリスト = 0

                    For Each obj_lnk In obj_doc.getElementsByTagName("a")
                        If InStr(obj_lnk.innerText, "次へ", CompareMethod.Text) > 0 Then
                            obj_lnk.click()
                            iリスト = 1
                            Exit For
                        End If
                    Next obj_lnk
                    If iリスト = 0 Then
                        Exit Do
                    End If
                    If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
                        DebugPrint("OrderExit R:005-2 " & intrvl(), "Log.txt")
                        OrderExit = -2
                        out状態 = "失敗(次ページ表示エラー)"
                        Exit Function
                    End If
                    System.Threading.Thread.Sleep(m_option_sleep)
                Loop
                信用SW = 1
            End If

        End If

        DebugPrint("OrderExit R:006 " & intrvl(), "Log.txt")

        '市場コード
        aMarket = ConvMarketCode(aMarket)

        '処理対象の市場を決定
        If aMarket = "" Then
            市場 = ""
        ElseIf aMarket = "t" Or aMarket = "q" Then
            市場 = "東"
        ElseIf aMarket = "n" Then
            市場 = "名"
        ElseIf aMarket = "f" Then
            市場 = "福"
        ElseIf aMarket = "s" Then
            市場 = "札"
        Else
            ' Market letters t and q both map to 東, n to 名, f to 福 and s to 札, and an empty code
            ' matches only an empty M_tbl entry. For example, t gives 東, which matches a row
            ' scraped from 7203/東証. Any other code returns -1.
            OrderExit = -1
            out状態 = "失敗(市場指定エラー)"
            GoTo L1
        End If

        ' Normalised only after the scrape has been chosen from the raw value. Margin orders must
        ' name a market, because M_tbl always holds one for them.
        a取引区分 = Conv取引区分(a取引区分)

        If a取引区分 <> "現物" Then
            If aMarket = "" Then
                OrderExit = -1
                out状態 = "失敗(市場指定エラー)" 'adds 2018.8.25
                GoTo L1
            End If
        End If

        '逆指かどうかサブルーチン内部で判定
        a執行 = Conv執行条件(a執行, True)

        If IsNothing(aValue) Or IsDBNull(aValue) Then
            aValue = 0
        End If

        '' 数量のチェック
        Dim objbody As HTMLBody
        objbody = obj_doc.body
        ' errsw is reused as a not-found flag and stays 1 until a table row matches.
        errsw = 1
        Dim kani As Integer




        '現物か信用かによって処理を分ける
        kani = tmax
        ' Linear search that keeps the first match in j, which is then used to pick the URL. For
        ' cash orders, aNum = -200 against S_tbl 300 matches because 200 <= 300. For margin
        ' orders, code, market and kind must match, and the side must be the one that aNum's sign
        ' closes.
        For j = 1 To kani
            If a取引区分 = "現物" Then
                If aCode = C_tbl(j) And -aNum <= S_tbl(j) Then
                    errsw = 0
                    Exit For
                End If

            Else
                '信用の場合処理
                If aCode = C_tbl(j) And 市場 = M_tbl(j) And a取引区分 = k_tbl(j) Then
                    If (aNum < 0 And BS_tbl(j) = "買") Or (aNum > 0 And BS_tbl(j) = "売") Then
                        errsw = 0
                        Exit For
                    End If
                End If
            End If
        Next


        ' No matching row returns 0 rather than an error code.
        If errsw = 1 Then
            If a取引区分 = "現物" Then
                DebugPrint("OrderExit R:006-1 " & intrvl(), "Log.txt")
                OrderExit = 0
                out状態 = "失敗(該当株式なし)"
            Else
                DebugPrint("OrderExit R:006-2 " & intrvl(), "Log.txt")
                OrderExit = 0
                out状態 = "失敗(該当建玉なし)"
            End If
            GoTo L1
        End If

        DebugPrint("OrderExit R:007 " & intrvl(), "Log.txt")

        '' リンクをクリックして遷移
        ObjIE_smbc.Navigate(URL_tbl(j))

        ' ページロード完了を待つ(10s)
        ret = IE_CompleteL(ObjIE_smbc, 確認文, 10, 10000)
        ' The row's order page uses the same IE_CompleteL result codes as the top page.
        If ret = 1 Then
            DebugPrint("OrderExit R:007-1 " & intrvl(), "Log.txt")
            DebugMsgBox("手仕舞い画面表示でタイムアウトが発生しました。", MsgBoxStyle.ApplicationModal + MsgBoxStyle.Critical + MsgBoxStyle.OkOnly + &H40000, "")
            OrderExit = -2
            out状態 = "失敗(取手仕舞い画面表示でタイムアウト発生)"
            Exit Function
        ElseIf ret = 2 Then
            DebugPrint("OrderExit R:007-2 " & intrvl(), "Log.txt")
            DebugMsgBox("手仕舞い画面表示処理に失敗しました｡", MsgBoxStyle.ApplicationModal + MsgBoxStyle.Critical + MsgBoxStyle.OkOnly + &H40000, "")
            OrderExit = -2
            out状態 = "失敗(手仕舞い画面表示でエラー発生)"
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)


        obj_doc = ObjIE_smbc.Document
        ''既に返済注文中をチェック

        ret = InStr(obj_doc.body.innerHTML, "ご指定の銘柄は建玉がないか既に返済注文中です", CompareMethod.Text)
        ' A page saying there is no position or that a closing order is already pending returns
        ' -1. The Else branch is skipped, so the method continues at L1.
        If ret <> 0 And Not IsDBNull(ret) Then
            DebugPrint("OrderExit R:007-3 " & intrvl(), "Log.txt")
            OrderExit = -1
            out状態 = "失敗(既に返済注文中)"
            '####END POINT####
        Else
            DebugPrint("OrderExit R:008 " & intrvl(), "Log.txt")
            ' Stop orders open the 逆指値注文 tab, and every other condition opens 通常注文. If the link is
            ' missing, nothing is clicked and the form is filled on the current page.
            If a執行 = "逆指" Then
                DebugPrint("OrderExit R:008-1 " & intrvl(), "Log.txt")
                '逆指リンクをクリック
                For Each obj_lnk In obj_doc.getElementsByTagName("a")
                    If obj_lnk.innerText = "逆指値注文" Then
                        obj_lnk.click()
                        If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
                            DebugPrint("OrderExit R:008-1 " & intrvl(), "Log.txt")
                            OrderExit = -2
                            out状態 = "失敗(逆指画面表示エラー)"
                            Exit Function
                        End If

                        Call Threading.Thread.Sleep(m_option_sleep)
                        Call Threading.Thread.Sleep(m_option_sleep)

                        Exit For
                    End If
                Next obj_lnk
            Else
                DebugPrint("OrderExit R:008-2 " & intrvl(), "Log.txt")
                For Each obj_lnk In obj_doc.getElementsByTagName("a")
                    If obj_lnk.innerText = "通常注文" Then
                        obj_lnk.click()

                        If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
                            DebugPrint("OrderExit R:008-2 " & intrvl(), "Log.txt")
                            OrderExit = -2
                            out状態 = "失敗(通常注文画面表示エラー)"
                            Exit Function
                        End If

                        Call Threading.Thread.Sleep(m_option_sleep)

                        Exit For
                    End If
                Next obj_lnk
            End If

            obj_doc = ObjIE_smbc.Document
            '数量
            If a取引区分 = "現物" Then
                DebugPrint("OrderExit R:008-3 " & intrvl(), "Log.txt")
                obj_input = obj_doc.getElementById("suryo")
                If obj_input Is Nothing Then
                    OrderExit = -1
                    out状態 = "失敗(数量欄不可)"
                    Excelを手前に設定()
                    GoTo L1
                Else
                    ' Str puts a leading space before non-negative numbers, so Trim is needed. For
                    ' example, aNum = -100 gives Str(100) = " 100" and then "100".
                    obj_input.value = Trim(Str(Math.Abs(aNum)))
                End If
            Else
                DebugPrint("OrderExit R:008-4 " & intrvl(), "Log.txt")
                ' Margin quantities are not typed in. maxButton fills the quantity field with the
                ' full position, and minusButton then lowers it.
                obj_input = obj_doc.getElementById("maxButton")
                If obj_input Is Nothing Then
                    OrderExit = -1
                    out状態 = "失敗(全株ボタン不可)"
                    Excelを手前に設定()
                    GoTo L1
                End If
                obj_input.click()

                Dim objMinus As HTMLInputElement
                objMinus = obj_doc.getElementById("minusButton")
                If objMinus Is Nothing Then
                    OrderExit = -1
                    out状態 = "失敗(－ボタン不可)"
                    Excelを手前に設定()
                    GoTo L1

                End If
                obj_input = obj_doc.getElementById("suryo")
                If obj_input Is Nothing Then
                    OrderExit = -1
                    out状態 = "失敗(数量欄不可)"
                    Excelを手前に設定()
                    GoTo L1
                End If

                '- ボタン操作を行う
                If Math.Abs(aNum) > Val(obj_input.value) Then
                    OrderExit = 0
                    out状態 = "失敗(株数過多)"
                    Excelを手前に設定()
                    GoTo L1
                Else
                    ' x1 keeps the starting value. The loop stops once the field is no longer
                    ' above |aNum|, or when it shows x1 again, for example when the first click
                    ' changed nothing. With 500 in the field, aNum = -300 and each click lowering
                    ' it by 100, the field goes 500, 400, 300 and then the loop exits.
                    Dim x1 = obj_input.value
                    Do
                        If Math.Abs(aNum) < Val(obj_input.value) Then
                            objMinus.click()
                        Else
                            Exit Do
                        End If
                    Loop While x1 <> obj_input.value
                    ' The field stayed at its start value while still above the request, so the
                    ' minus button had no effect.
                    If x1 = obj_input.value And Math.Abs(aNum) < Val(obj_input.value) Then
                        OrderExit = 0
                        out状態 = "失敗(数量指定失敗)"
                        Excelを手前に設定()
                        GoTo L1
                    End If
                End If

                ' Catches a field that ended below |aNum|, which happens when the minus steps
                ' overshoot the requested amount.
                If Math.Abs(aNum) > Val(obj_input.value) Then
                    OrderExit = 0
                    out状態 = "失敗(株数不正)"
                    Excelを手前に設定()
                    GoTo L1

                End If


            End If

            DebugPrint("OrderExit R:009 " & intrvl(), "Log.txt")

            '執行条件
            Select Case a執行
                ' Each execution condition maps to the name of the radio input to click. 不成 and 指成
                ' share cnd15, and 逆指 maps to an empty id, which selects the stop-order path
                ' below.
                Case "成行"
                    id = "cnd17"
                Case "寄成"
                    id = "cnd11"
                Case "引成"
                    id = "cnd12"
                Case "指値"
                    id = "cnd16"
                Case "寄指"
                    id = "cnd13"
                Case "引指"
                    id = "cnd14"
                Case "不成"
                    id = "cnd15"
                Case "指成"
                    id = "cnd15"
                Case "逆指"
                    id = ""
                Case Else
                    DebugPrint("OrderExit R:009-1 " & intrvl(), "Log.txt")
                    OrderExit = 0
                    out状態 = "失敗(不正な執行)"
                    Excelを手前に設定()
                    ' Unknown conditions return 0 and show a message naming the rejected value.
                    DebugMsgBox("不正な「執行」です。サポート窓口(http://support.example/inq/)へお問い合わせ下さい。(" & a執行 & ")", MsgBoxStyle.Exclamation, "")
                    GoTo L1
            End Select

            If id <> "" Then
                For Each obj_input In obj_doc.getElementsByTagName("input")
                    ' Clicks only the first input whose name equals the id.
                    If obj_input.name = id Then
                        obj_input.click()
                        Exit For
                    End If
                Next obj_input

                ' Only the limit-type conditions fill the kakaku price field; market-type
                ' conditions leave it untouched.
                If a執行 = "指値" Or a執行 = "寄指" Or a執行 = "引指" Or a執行 = "不成" Or a執行 = "指成" Then
                    For Each obj_input In obj_doc.getElementsByTagName("input")
                        If obj_input.name = "kakaku" Then
                            obj_input.value = aValue.ToString
                            Exit For
                        End If
                    Next obj_input
                End If
            Else

                For Each obj_input In obj_doc.getElementsByTagName("input")
                    ' In a single pass, every trgKbn input met before trgKBkakaku is clicked, and
                    ' the loop stops at trgKBkakaku after writing the trigger price into it.
                    If obj_input.name = "trgKbn" Then
                        obj_input.click()
                    End If
                    If obj_input.name = "trgKBkakaku" Then
                        obj_input.value = aValue.ToString
                        Exit For
                    End If
                Next obj_input




                '逆指発動後指定がある時の処理　20190208
                If a逆指値発動後指値 > 0 Then
                    ' A positive post-trigger price clicks the nariSasiKbn inputs that come before
                    ' kakaku and then writes the price. Otherwise only the nariSasiKbn input whose
                    ' value is 2 is clicked.
                    For Each obj_input In obj_doc.getElementsByTagName("input")
                        If obj_input.name = "nariSasiKbn" Then
                            obj_input.click()

                        End If
                        If obj_input.name = "kakaku" Then

                            obj_input.value = a逆指値発動後指値.ToString
                            Exit For

                        End If
                    Next obj_input


                Else


                    For Each obj_input In obj_doc.getElementsByTagName("input")
                        If obj_input.name = "nariSasiKbn" And obj_input.value = "2" Then
                            obj_input.click()
                            Exit For

                        End If
                    Next obj_input

                End If


            End If

            If a執行 = "指値" Or a執行 = "逆指" Then
                '' 注文期限指定
                If a注文期限 = "" Or a注文期限 = "当日" Then
                    RadioClick(obj_doc, "yukokikan", "1", errsw)
                Else
                    RadioClick(obj_doc, "yukokikan", "4", errsw)
                End If
            Else
                RadioClick(obj_doc, "yukokikan", "1", errsw)

            End If


            DebugPrint("OrderExit R:010 " & intrvl(), "Log.txt")

            '''実行
            If a取引区分 = "現物" Then

                ' The cash and margin forms use differently named submit inputs, and only the
                ' first match is clicked.
                For Each obj_input In obj_doc.getElementsByTagName("input")
                    If obj_input.name = "execUrl" Then
                        obj_input.click()
                        Exit For
                    End If
                Next obj_input
            Else

                For Each obj_input In obj_doc.getElementsByTagName("input")
                    If obj_input.name = "autotukeUrl" Then
                        obj_input.click()
                        Exit For
                    End If
                Next obj_input
            End If

            If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
                DebugPrint("OrderExit R:0010-1 " & intrvl(), "Log.txt")
                OrderExit = -2
                out状態 = "失敗(注文内容確認画面表示エラー)"
                Exit Function
            End If

            Call Threading.Thread.Sleep(m_option_sleep)

            obj_doc = ObjIE_smbc.Document
            '''確認画面に移行しているか

            DebugPrint("OrderExit R:0011 " & intrvl(), "Log.txt")

            ' The confirmation page is recognised when the first h1 contains 注文確認 (cash) or 内容確認
            ' (margin) and the body also offers 注文する.
            objheadLink = obj_doc.getElementsByTagName("h1").item(0)
            '< h1 class="mbox" > 株式現物売り注文確認 </  h1 >
            If a取引区分 = "現物" Then
                ret = InStr(objheadLink.innerText, "注文確認", CompareMethod.Text)
            Else
                ret = InStr(objheadLink.innerText, "内容確認", CompareMethod.Text)
            End If

            If ret <> 0 And InStr(obj_doc.body.innerHTML, "注文する", CompareMethod.Text) <> 0 Then
                DebugPrint("OrderExit R:011-1 " & intrvl(), "Log.txt")
                DebugPrint("OrderExit R:009 " & intrvl(), "Log.txt")
                ' Success at this stage is provisional. In live mode the final step below can
                ' still overwrite it.
                OrderExit = 1
                out状態 = "成功"
            Else
                ' ダイアログを認識

                OrderExit = 0

                '//現物
                ' 「失敗(トリガー値幅制限超え)      トリガー価格（株価）が値幅制限を超えています」
                ' 「失敗(受付時間外)                取引受付時間外です」
                '　「失敗(売却可能数量オーバー)     売却可能数量を超えています」

                '//信用
                ' 「失敗(数量が単位株数になっていません)     数量が単位株数になっていません。」
                '「失敗(値幅制限エラー)      ご指定の注文単価は値幅制限を超えています。」
                '「失敗(呼値エラー)      指値が呼び値の単位未満になっています。」

                ret = InStr(obj_doc.body.innerHTML, "トリガー価格（株価）が値幅制限を超えています", CompareMethod.Text)
                ' Known error texts are checked in order and the first one found wins. All of them
                ' return -1 except the out-of-hours message, which returns -2.
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("OrderExit R:011-2 " & intrvl(), "Log.txt")
                    OrderExit = -1
                    out状態 = "失敗(トリガー値幅制限超え)"
                    GoTo L1
                End If
                ret = InStr(obj_doc.body.innerHTML, "取引受付時間外です。", CompareMethod.Text)
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("OrderExit R:011-3 " & intrvl(), "Log.txt")
                    OrderExit = -2
                    out状態 = "失敗(受付時間外)"
                    GoTo L1
                End If
                ret = InStr(obj_doc.body.innerHTML, "売却可能数量を超えています", CompareMethod.Text)
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("OrderExit R:011-4 " & intrvl(), "Log.txt")
                    OrderExit = -1
                    out状態 = "失敗(売却可能数量オーバー)"
                    GoTo L1
                End If

                ret = InStr(obj_doc.body.innerHTML, "数量が単位株数になっていません。", CompareMethod.Text)
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("OrderExit R:011-5 " & intrvl(), "Log.txt")
                    OrderExit = -1
                    out状態 = "失敗(売買単位不正)"
                    GoTo L1
                End If
                ret = InStr(obj_doc.body.innerHTML, "ご指定の注文単価は値幅制限を超えています。", CompareMethod.Text)
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("OrderExit R:011-6 " & intrvl(), "Log.txt")
                    OrderExit = -1
                    out状態 = "失敗(値幅制限エラー)"
                    GoTo L1
                End If

                ret = InStr(obj_doc.body.innerHTML, "指値が呼び値の単位未満になっています。", CompareMethod.Text)
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("OrderExit R:011-7 " & intrvl(), "Log.txt")
                    OrderExit = -1
                    out状態 = "失敗(呼値エラー)"
                    GoTo L1
                End If

                '「推進メッセージ」 取得
                mess = "発注条件指定エラー"

                ' Falls back to a generic text unless a td with class err01_bg01 exists; when
                ' several exist, the last one's text is used. The result stays 0.
                For Each td1 In obj_doc.getElementsByTagName("td")

                    If td1.className = "err01_bg01" Then
                        mess = td1.innerText
                    End If
                Next

                DebugPrint("OrderExit R:011-8 " & intrvl(), "Log.txt")

                out状態 = "失敗(" & mess & ")"
                GoTo L1
            End If

            DebugPrint("OrderExit R:012 " & intrvl(), "Log.txt")

            ' Test mode stops at the confirmation page without pressing the final order button.
            If m_option_Testmode = True Then
                OrderExit = 1
                out状態 = "テスト成功"
            Else
                For Each obj_input In obj_doc.getElementsByTagName("input")
                    ' The final button is found by its alt text 注文する.
                    If obj_input.alt = "注文する" Then
                        obj_input.click()
                        Exit For
                    End If
                Next obj_input

                If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
                    DebugPrint("OrderExit R:012-1" & intrvl(), "Log.txt")
                    OrderExit = -2
                    out状態 = "失敗(注文処理エラー)"
                    Exit Function
                End If
                System.Threading.Thread.Sleep(m_option_sleep)

                obj_doc = ObjIE_smbc.Document
                '2019.2.7完了画面のタイトルバーを判定する処理を追加
                objheadLink = obj_doc.getElementsByTagName("h1").item(0)

                ' < h1 class="mbox" > 株式現物売り注文受付完了 </  h1 >

                ret = InStr(objheadLink.innerText, "受付完了", CompareMethod.Text)

                ' Only a first h1 containing 受付完了 counts as accepted. Otherwise the error cell
                ' text, or the default 0015, goes into out状態 with result 0.
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("OrderExit R:012-2" & intrvl(), "Log.txt")
                    OrderExit = 1
                    out状態 = "成功"
                Else
                    DebugPrint("OrderExit R:012-3" & intrvl(), "Log.txt")
                    mess = "0015"  'デフォルトメッセージコード
                    For Each td1 In obj_doc.getElementsByTagName("td")

                        If td1.className = "err01_bg01" Then
                            mess = td1.innerText
                        End If
                    Next
                    out状態 = "失敗(" & mess & ")"
                    OrderExit = 0 'Adds 2019.2.8
                End If
            End If
        End If

' Common exit for handled outcomes: it logs and waits m_option_sleep before returning. Paths that
' use Exit Function skip this wait.
L1:
        DebugPrint("OrderExit R:013 " & intrvl(), "Log.txt")
        System.Threading.Thread.Sleep(m_option_sleep)
        Exit Function

        On Error GoTo 0

L2:
        ' Reports the class and method name, last_message() and Err.Description together with
        ' out状態, then the method always returns -2.
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message(), Err.Description, out状態)

        DebugPrint("OrderExit R:014" & intrvl(), "Log.txt")

        On Error GoTo 0
        OrderExit = -2
        Exit Function
    End Function

End Class
