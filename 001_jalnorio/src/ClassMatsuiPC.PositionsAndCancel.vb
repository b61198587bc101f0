' Automates a broker's web pages through a shared browser object to read the account's cash
' holdings and margin positions, to cancel open orders, and to post the order-page URLs to a
' result page. GetPositionList and OrderAllCancel follow the same path. They check that the
' browser still shows the broker site and log in again if it does not. They load the cached frame
' URL, click the stock-trading link and take the session suffix from the resulting URL. They then
' visit servlet list pages built from that suffix and follow their "次へ" links page by page. The
' shared fields urlf and session_ID carry navigation state between calls, and every page load is
' followed by an IE_CompleteM wait and a fixed sleep.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Threading

Partial Public Class ClassMatsuiPC
    Inherits ClassBase

    ''' <summary>
    ''' The part of the current page URL that cutoff returns after ".jsp". It is appended to every
    ''' servlet URL, so it must be refreshed after each login before the list pages are opened.
    ''' </summary>
    Private Shared session_ID As String

    ''' <summary>
    ''' Both public functions reset this to 0 and read it only after a failed Login, where a value
    ''' of 1 selects the timeout status and message.
    ''' </summary>
    Private timeout_flag As Integer
    ''' <summary>
    ''' The src of the first frame on the page after login. It is shared and cached, so once it is
    ''' set every later call navigates straight to it without looking it up again.
    ''' </summary>
    Private Shared urlf As String

    ''' <summary>
    ''' Typed into the pinNo field when OrderAllCancel confirms each cancellation.
    ''' </summary>
    Protected Shared m_pin As String
    ''' <summary>
    ''' Sent, URL-escaped, as the url2 form field by JumpOrderComplatePage; m_Shinyou_Url below is
    ''' sent as url.
    ''' </summary>
    Protected Shared m_Genbutsu_Url As String
    Protected Shared m_Shinyou_Url As String

#Region "建玉・残高一覧"
    '***建玉一覧取得関数******************************************************************************
    '機能：建玉一覧を取得する:
    '戻値：建玉一覧を改行・タブ区切りで文字列化（証券会社からの一覧をそのまま）
    '*********************************************************************** 
    Public Function GetPositionList(ByRef OUT状態 As String) As String
        ' Returns one line per holding or position, with six tab-terminated fields: code, market,
        ' name, quantity, kind and side. Cash holdings come first, then margin positions. Any
        ' failure returns "" and sets OUT状態 to a reason.
        On Error GoTo err

        OUT状態 = ""
        timeout_flag = 0

        DebugPrint("GetPositionList R:000")

        Dim str_temp1_List() As String
        Dim lp As Integer
        Dim td_Kituke As Object
        Dim InAddr As Integer
        Dim yoy As String
        Dim row_count As Integer
        Dim page_no As Integer
        Dim nowpage As String
        Dim lastpage As String
        Dim count As Long
        Dim CheckStr1 As String
        Dim CheckStr2 As String

        Dim colC_0 As String

        ' Only indexes 1 to 6 are filled and joined below.
        ReDim str_temp1_List(7)

        ' Under Resume Next, if the document cannot be read or its URL lacks the site name, the
        ' browser object is cleared so that the next block logs in again.
        On Error Resume Next
        GetPositionList = ""
        On Error Resume Next
        Dim _html = DirectCast(ObjIE_matsuiPC.Document, MSHTML.HTMLDocument)
        If InStr(LCase(_html.url), "matsui", CompareMethod.Text) = 0 Then
            ObjIE_matsuiPC = Nothing
        End If
        On Error GoTo 0

        On Error Resume Next
        ' A failed login exits only when timeout_flag is 1; any other login failure falls through
        ' and the code continues with whatever browser object exists.
        If IsNothing(ObjIE_matsuiPC) Then
            Logout()
            If Login() = False Then
                If timeout_flag = 1 Then
                    DebugMsgBox("タイムアウトエラーが発生しました。", vbCritical Or vbMsgBoxSetForeground)
                    GetPositionList = ""
                    OUT状態 = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If
        End If
        On Error GoTo 0

        On Error GoTo err

        DebugPrint("GetPositionList R:001")
        _html = DirectCast(ObjIE_matsuiPC.Document, MSHTML.HTMLDocument)
        ' The frame URL is looked up once. If it is empty, the code logs in again and reads it a
        ' second time, this time under GoTo err, so a second failure ends in the error handler.
        If urlf = "" Then
            On Error Resume Next
            urlf = _html.getElementsByTagName("frame").item(0).src
            If urlf = "" Then
                Logout()
                If Login() = False Then
                    If timeout_flag = 1 Then
                        DebugMsgBox("タイムアウトエラーが発生しました。", vbCritical Or vbMsgBoxSetForeground)
                        GetPositionList = ""
                        OUT状態 = "失敗(IE TimeOut)"
                        Exit Function
                    End If
                End If
                On Error GoTo err
                _html = DirectCast(ObjIE_matsuiPC.Document, MSHTML.HTMLDocument)
                urlf = _html.getElementsByTagName("frame").item(0).src
            End If
            On Error GoTo err
        End If
        ' The window is hidden while pages load and shown again before each list page is checked.
        ObjIE_matsuiPC.Visible = 0
        ObjIE_matsuiPC.Navigate(urlf)
        ' A non-zero return from IE_CompleteM means the wait failed. The function returns the ""
        ' set above.
        If IE_CompleteM(ObjIE_matsuiPC, 確認文2, 10, 10000) <> 0 Then
            OUT状態 = "失敗(IE TimeOut)"
            Exit Function
        End If
        Thread.Sleep(m_option_sleep)

        '口座区分をクリック
        DebugPrint("GetPositionList R:002")

        Dim tmp_a As MSHTML.HTMLAnchorElement
        ' Only the first anchor containing "株式取引" is clicked. If none exists, nothing is clicked
        ' and the code still waits for the page.
        For Each tmp_a In _html.getElementsByTagName("A")
            If InStr(tmp_a.innerText, "株式取引", CompareMethod.Text) > 0 Then
                tmp_a.click()
                Exit For
            End If
        Next
        If IE_CompleteM(ObjIE_matsuiPC, 確認文2, 10, 10000) <> 0 Then
            OUT状態 = "失敗(IE TimeOut)"
            GetPositionList = ""
            Exit Function
        End If
        Thread.Sleep(m_option_sleep)

        '現在のページのURLをバックアップ
        DebugPrint("GetPositionList R:003")
        Dim current_url As String = _html.url
        session_ID = cutoff(current_url, ".jsp", "", 1)

        ' Index 0 is unused. Index 1 is the cash holdings list and index 2 is the margin position
        ' list; the loop below relies on this order to choose which columns to read.
        Dim url(2) As String
        url(1) = "https://www.deal.matsui.co.jp/servlet/ITS/stock/StkHavingList" & session_ID '現物

        url(2) = "https://www.deal.matsui.co.jp/servlet/ITS/stock/MrgRefundList" & session_ID '制度

        ' Counts rows across both lists, so that CRLF separators fall between every pair of output
        ' lines, including between the last cash row and the first margin row.
        Dim sheet_index As Integer
        sheet_index = 0
        For page_index As Integer = 1 To 2
            ObjIE_matsuiPC.Navigate(url(page_index))
            If IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000) <> 0 Then
                OUT状態 = "失敗(IE TimeOut)"
                GetPositionList = ""
                Exit Function
            End If
            Thread.Sleep(m_option_sleep)

            ObjIE_matsuiPC.Visible = 1
            ' When this message appears, the session has expired. The method stops so the user can
            ' reset the connection.
            InAddr = InStr(_html.body.outerHTML, "接続がキャンセルされました。", CompareMethod.Text)
            If InAddr Then
                Excelを手前に設定()
                OUT状態 = "失敗(要接続リセット)"
                DebugMsgBox("しばらく操作が行われていなかったので、接続がキャンセルされました。接続リセットをお試しください。", vbCritical Or vbMsgBoxSetForeground)
                GetPositionList = ""
                Exit Function
            End If
            ' A page without the "一覧＞" marker is treated as an unexpected page, and the method
            ' fails rather than parsing it.
            If InStr(_html.body.outerHTML, "一覧＞", CompareMethod.Text) = 0 Then
                Excelを手前に設定()
                OUT状態 = "失敗(要接続リセット)"
                DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbCritical Or vbMsgBoxSetForeground)
                GetPositionList = ""
                Exit Function
            End If

            DebugPrint("GetPositionList R:004")

            Dim r_index As Integer = 0
            Const SHEET_ROW_MAX = 100
            Const SHEET_COLUMN_MAX = 20

            ' Both arrays span rows and columns 0 to 100 and 0 to 20. They are declared once per
            ' list and not cleared between pages, so cells the next page does not overwrite keep
            ' their earlier values.
            Dim sheet_row(SHEET_ROW_MAX, SHEET_COLUMN_MAX) As String
            Dim sheet_formula(SHEET_ROW_MAX, SHEET_COLUMN_MAX) As String
            Dim Table_Objects As MSHTML.HTMLTable

            Dim td_Wakate As Object

            Dim lastLength As Integer
            ' Seeded with the page's element count before the first parse. After that, row_count
            ' is taken from whatever value lastLength holds once GetTableCells has been called
            ' with it.
            lastLength = _html.all.length
            Do
                count = 0 '該当テーブル
                For Each Table_Objects In _html.getElementsByTagName("TABLE")
                    ' Only a table whose trimmed text starts with "注文口座区分" within its first six
                    ' characters is parsed. Only the first such table is used.
                    If InStr(Left(Trim(Table_Objects.innerText), 6), "注文口座区分", CompareMethod.Text) > 0 Then
                        count += 1
                        GetTableCells(Table_Objects.innerHTML, sheet_row, sheet_formula, lastLength)
                        Exit For
                    End If
                Next
                DebugPrint("GetPositionList R:005")

                '内容の書き込み
                row_count = lastLength
                ' Data rows start at index 2, so rows 0 and 1 of the parsed table are never
                ' emitted.
                r_index = 2
                Do While r_index <= row_count
                    ' Each list shows its own empty-list message in column 1 of the first data
                    ' row. Finding it ends that page's row loop without output.
                    If page_index = 1 And sheet_row(r_index, 1) = "株式残高はありません。" Then
                        Exit Do
                    End If
                    If page_index = 2 And sheet_row(r_index, 1) = "保有建玉がありません。" Then
                        Exit Do
                    End If
                    sheet_index = sheet_index + 1
                    'JALNORIO_POSITION_LIST2_銘柄コード
                    str_temp1_List(1) = Trim(cutoff(sheet_row(r_index, 3), "]", "", 1))
                    'JALNORIO_POSITION_LIST2_市場
                    str_temp1_List(2) = Trim(cutoff(sheet_row(r_index, 3), "[", "]", 1)) & "証"
                    'JALNORIO_POSITION_LIST2_銘柄名
                    CheckStr1 = Trim(cutoff(sheet_row(r_index, 3), "", "[", 1))
                    ' Drops the last character of the trimmed text before "[". For example, "ABCD"
                    ' becomes "ABC". An empty CheckStr1 makes the length -1, which raises an error
                    ' and leads to the err handler.
                    str_temp1_List(3) = Left(CheckStr1, Len(CheckStr1) - 1)
                    ' Cash rows take the quantity from column 4 and fixed kind and side values.
                    ' Margin rows take the quantity from column 5 and derive kind and side from
                    ' column 4.
                    If page_index = 1 Then '現物
                        'JALNORIO_POSITION_LIST2_保有株数
                        str_temp1_List(4) = sheet_row(r_index, 4)
                        'JALNORIO_POSITION_LIST2_制度・一般
                        str_temp1_List(5) = "現物"
                        'JALNORIO_POSITION_LIST2_売買区分
                        str_temp1_List(6) = "買建"
                    Else '制度
                        'JALNORIO_POSITION_LIST2_保有株数
                        str_temp1_List(4) = sheet_row(r_index, 5)
                        'JALNORIO_POSITION_LIST2_制度・一般
                        colC_0 = sheet_row(r_index, 4)
                        ' The text inside the full-width parentheses in column 4 decides the kind:
                        ' "半年" gives "制度", and anything else, including an empty result, gives
                        ' "無期限".
                        CheckStr2 = cutoff(colC_0, "（", "）", 1)
                        If CheckStr2 = "半年" Then
                            str_temp1_List(5) = "制度"
                        Else
                            str_temp1_List(5) = "無期限"
                        End If
                        'JALNORIO_POSITION_LIST2_売買区分
                        str_temp1_List(6) = Left(sheet_row(r_index, 4), 2)
                    End If
                    ' Every field is followed by a tab, so each line ends with one. Two rows give
                    ' "f1<TAB>…f6<TAB><CRLF>f1<TAB>…f6<TAB>".
                    If sheet_index > 1 Then
                        GetPositionList = GetPositionList & vbCrLf
                    End If
                    For lp = 1 To 6
                        GetPositionList = GetPositionList & str_temp1_List(lp) & vbTab
                    Next lp

                    DebugPrint("GetPositionList R:007")
                    r_index = r_index + 1
                Loop


                '次へボタンがないの？？？？
                nowpage = cutoff(_html.body.innerText, "現在のページ [ ", "/", 0, page_no)
                lastpage = cutoff(_html.body.innerText, "/", " ]", page_no)
                If nowpage = lastpage Then
                    Exit Do
                End If

                Dim tmp_anchor As MSHTML.HTMLAnchorElement
                Dim tmp_pageNext As Integer = 0
                ' When the page count says more pages exist but no "次へ" link is found, the loop
                ' still stops, so a missing link never loops forever.
                For Each tmp_anchor In _html.getElementsByTagName("a")
                    If tmp_anchor.innerText = "次へ" Then
                        DebugPrint("GetPositionList R:008")
                        tmp_pageNext = 1
                        tmp_anchor.click()
                        If IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000) <> 0 Then
                            GetPositionList = ""
                            OUT状態 = "失敗(IE TimeOut)"
                            Exit Function
                        End If
                        Thread.Sleep(m_option_sleep)
                        Exit For
                    End If
                Next
                If tmp_pageNext = 0 Then
                    Exit Do
                End If
            Loop

        Next page_index
        On Error GoTo 0
        Exit Function
' Sets OUT状態 through PutErrorMessage, then quits and clears the browser so that the next call
' starts with a fresh login.
err:
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message(), Err.Description, OUT状態)
        On Error GoTo 0
        ObjIE_matsuiPC.Quit()
        ObjIE_matsuiPC = Nothing
        GetPositionList = ""
    End Function
#End Region

#Region "一括取消"
    ''' <summary>
    ''' Cancels open orders one at a time. aMode 0 takes every order. 1 takes rows whose fourth cell
    ''' mentions "現物". 2 takes rows mentioning "新規" or "返済". 3 takes rows mentioning "分売". Returns
    ''' True only after every page has been scanned with no remaining match.
    ''' </summary>
    Public Function OrderAllCancel(ByVal aMode As Integer, ByRef OUT状態 As String) As Boolean
        On Error GoTo err

        OUT状態 = ""
        timeout_flag = 0

        OrderAllCancel = False

        ' In test mode, nothing is cancelled and the method reports failure.
        If m_option_Testmode Then
            Excelを手前に設定()
            DebugMsgBox("テスト中のため取り消し処理しません", vbOKOnly)
            OUT状態 = "失敗(テスト中のため取り消し処理しません)"
            Exit Function
        End If
        DebugPrint("OrderAllCancel R:000")

        Dim url3(7) As String
        Dim lp As Integer
        Dim str_ref As String
        Dim nowpage As Integer
        Dim lastpage As String
        Dim currentPage As String
        Dim page_no As Integer
        Dim InAddr As Integer

        Dim HTMLInput As MSHTML.HTMLInputElement
        Dim tmp_Table As MSHTML.HTMLTable
        Dim tmp_a As MSHTML.HTMLAnchorElement
        Dim tmp_tr As MSHTML.HTMLTableRow
        Dim tmp_td As MSHTML.HTMLTableCell
        Dim tmp_url As String
        Dim j_value As Integer
        Dim Field_1 As String

        On Error Resume Next
        OrderAllCancel = False
        On Error Resume Next
        Dim _html = DirectCast(ObjIE_matsuiPC.Document, MSHTML.HTMLDocument)
        If InStr(LCase(_html.url), "matsui", CompareMethod.Text) = 0 Then
            ObjIE_matsuiPC = Nothing
        End If
        On Error GoTo 0

        On Error Resume Next
        If IsNothing(ObjIE_matsuiPC) Then
            Logout()
            If Login() = False Then
                ' Unlike GetPositionList, any login failure ends here; timeout_flag only chooses
                ' between the timeout status and the login-error status.
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbCritical Or vbMsgBoxSetForeground)
                    OUT状態 = "失敗(ログインエラー)"
                Else
                    OUT状態 = "失敗(IE TimeOut)"
                End If
                OrderAllCancel = False
                Exit Function
            End If
        End If
        On Error GoTo 0

        On Error GoTo err

        DebugPrint("OrderAllCancel R:001")
        _html = DirectCast(ObjIE_matsuiPC.Document, MSHTML.HTMLDocument)
        ' Here the cached frame URL is not retried. An empty or missing frame raises an error and
        ' leads to the err handler.
        If urlf = "" Then
            urlf = _html.getElementsByTagName("frame").item(0).src
        End If
        ObjIE_matsuiPC.Visible = 0
        ObjIE_matsuiPC.Navigate(urlf)
        If IE_CompleteM(ObjIE_matsuiPC, 確認文2, 10, 10000) <> 0 Then
            OUT状態 = "失敗(IE TimeOut)"
            Exit Function
        End If
        Thread.Sleep(m_option_sleep)

        '口座区分をクリック

        For Each tmp_a In _html.getElementsByTagName("A")
            If InStr(tmp_a.innerText, "株式取引", CompareMethod.Text) > 0 Then
                tmp_a.click()
                Exit For
            End If
        Next
        DebugPrint("OrderAllCancel R:002")


        If IE_CompleteM(ObjIE_matsuiPC, 確認文2, 10, 10000) <> 0 Then
            OUT状態 = "失敗(IE TimeOut)"
            OrderAllCancel = False
            Exit Function
        End If
        Thread.Sleep(m_option_sleep)


        '現在のページのURLをバックアップ
        Dim current_url As String = _html.url
        session_ID = cutoff(current_url, ".jsp", "", 1)
        ' The order list page, reached with the same session suffix as the position lists.
        tmp_url = "https://www.deal.matsui.co.jp/servlet/ITS/stock/StkOrderLst" & session_ID

        ObjIE_matsuiPC.Navigate(tmp_url)
        If IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000) <> 0 Then
            OUT状態 = "失敗(IE TimeOut)"
            OrderAllCancel = False
            Exit Function
        End If
        Thread.Sleep(m_option_sleep)


        DebugPrint("OrderAllCancel R:003")
        ObjIE_matsuiPC.Visible = 1
        InAddr = InStr(_html.body.outerHTML, "接続がキャンセルされました。", CompareMethod.Text)
        If InAddr Then
            Excelを手前に設定()
            OUT状態 = "失敗(要接続リセット)"
            DebugMsgBox("しばらく操作が行われていなかったので、接続がキャンセルされました。接続リセットをお試しください。", vbCritical Or vbMsgBoxSetForeground)
            OrderAllCancel = False
            Exit Function
        End If
        ' The "注文照会" marker confirms that the order list page actually loaded.
        If InStr(_html.body.outerHTML, "注文照会", CompareMethod.Text) = 0 Then
            Excelを手前に設定()
            OUT状態 = "失敗(要接続リセット)"
            DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbCritical Or vbMsgBoxSetForeground)
            OrderAllCancel = False
            Exit Function
        End If

        DebugPrint("OrderAllCancel R:004")


        ' Each pass rescans the current page from its first row. A cancellation navigates away and
        ' back, so earlier row references no longer apply. The loop ends only when a page has no
        ' matching row and no "次へ" link.
        Do
            j_value = 0

            For Each tmp_tr In _html.getElementsByTagName("TR")
                ' A row qualifies when its HTML contains the correct-button image path but not the
                ' text "訂正".
                If InStr(tmp_tr.outerHTML, "訂正", CompareMethod.Text) = 0 And _
                    InStr(tmp_tr.outerHTML, "/static/image/bt_correct.gif", CompareMethod.Text) > 0 Then

                    ' item(3) is the row's fourth cell, because the collection is zero-based; the
                    ' aMode filter reads it.
                    tmp_td = DirectCast(tmp_tr.getElementsByTagName("TD").item(3), MSHTML.HTMLTableCell)
                    Field_1 = tmp_td.outerHTML
                    If aMode = 0 Or _
                        (aMode = 1 And InStr(Field_1, "現物", CompareMethod.Text) > 0) Or _
                        (aMode = 2 And InStr(Field_1, "新規", CompareMethod.Text) > 0) Or _
                        (aMode = 2 And InStr(Field_1, "返済", CompareMethod.Text) > 0) Or _
                        (aMode = 3 And InStr(Field_1, "分売", CompareMethod.Text) > 0) Then

                        ' Only the row's first anchor is clicked, and j_value = 1 then stops the
                        ' row scan.
                        For Each tmp_a In tmp_tr.getElementsByTagName("A")

                            tmp_a.click()
                            If IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000) <> 0 Then

                                OUT状態 = "失敗(IE TimeOut)"
                                OrderAllCancel = False
                                Exit Function
                            End If
                            Thread.Sleep(m_option_sleep)

                            j_value = 1
                            Exit For
                        Next
                    End If
                End If
                If j_value = 1 Then
                    Exit For
                End If
            Next


            If j_value = 0 Then
                '次のページへ
                Dim tmp_anchor As MSHTML.HTMLAnchorElement
                Dim tmp_pageNext As Integer = 0
                For Each tmp_anchor In _html.getElementsByTagName("a")
                    If tmp_anchor.innerText = "次へ" Then
                        DebugPrint("OrderAllCancel R:006")
                        tmp_pageNext = 1
                        tmp_anchor.click()
                        If IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000) <> 0 Then
                            OrderAllCancel = False
                            OUT状態 = "失敗(IE TimeOut)"
                            Exit Function
                        End If
                        Thread.Sleep(m_option_sleep)
                        Exit For
                    End If
                Next
                If tmp_pageNext = 0 Then
                    Exit Do
                End If
            Else
                DebugPrint("OrderAllCancel R:005")

                ' On the order detail page, the code selects the cancelCorrectKbn_1 option, enters
                ' the PIN and submits through the first element named modifyBtn.
                HTMLInput = DirectCast(_html.getElementById("cancelCorrectKbn_1"), MSHTML.HTMLInputElement)
                HTMLInput.click()

                HTMLInput = DirectCast(_html.getElementById("pinNo"), MSHTML.HTMLInputElement)
                HTMLInput.value = m_pin

                HTMLInput = DirectCast(_html.getElementsByName("modifyBtn").item(0), MSHTML.HTMLInputElement)
                HTMLInput.click()
                If IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000) <> 0 Then
                    OrderAllCancel = False
                    OUT状態 = "失敗(IE TimeOut)"
                    Exit Function
                End If
                Thread.Sleep(m_option_sleep)

                ' Counts submitted cancellations; the result does not depend on it.
                lp += 1
                j_value = 0
                '注文照会
                For Each tmp_a In _html.getElementsByTagName("A")
                    'ボタンのname名は前回呼び出し時の時刻が末尾についているので、完全一致は無理。
                    'しかたがないので、innerHTMLで判定
                    If InStr(tmp_a.innerText, "【注文照会】", CompareMethod.Text) > 0 Then
                        tmp_a.click()
                        If IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000) <> 0 Then
                            OrderAllCancel = False
                            OUT状態 = "失敗(IE TimeOut)"
                            Exit Function
                        End If
                        Thread.Sleep(m_option_sleep)
                        j_value = 1
                        Exit For
                    End If
                Next
                ' Without a link back to the order list, the loop cannot continue, so the method
                ' stops and reports an error.
                If j_value = 0 Then
                    OrderAllCancel = False
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。取消処理を中断します", vbCritical Or vbMsgBoxSetForeground)
                    OUT状態 = "失敗(エラーが発生)"
                    Exit Function
                End If
            End If
        Loop

        ' Reached only through the Exit Do when no further page exists.
        OrderAllCancel = True
        DebugMsgBox("取り消し処理終了", vbMsgBoxSetForeground)
        On Error GoTo 0
        Exit Function
err:
        ' Unlike GetPositionList, the handler keeps the browser object, so the next call reuses
        ' it.
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message(), Err.Description, OUT状態)
        On Error GoTo 0
        OrderAllCancel = False
    End Function
#End Region
    ''' <summary>
    ''' Posts the two order-page URLs to the result page so that the browser lands on the order
    ''' screens. Every error is swallowed.
    ''' </summary>
    Public Sub JumpOrderComplatePage()
        On Error GoTo err

        ' Without a browser object, there is nothing to navigate.
        If ObjIE_matsuiPC Is Nothing Or IsDBNull(ObjIE_matsuiPC) Then
            Exit Sub
        End If

        ' Busy is read under GoTo err, so a browser that no longer responds ends the method at
        ' err. From the next line on, errors are ignored.
        Dim IsBusyCheck As Boolean = ObjIE_matsuiPC.Busy
        On Error Resume Next

        DebugPrint("JumpOrderComplatePage_MatsuiPC R:000")
        Dim postDataBytes As Object
        Dim tmpurl As String = RESUTPHP_URL
        Dim Header As Object = "Content-Type: application/x-www-form-urlencoded " & vbCrLf
        Dim postData As String
        ' Both URLs are escaped with EscapeDataString, and & "" turns a Nothing value into an
        ' empty string before escaping.
        postData = "company=" & "matsui" & "&url=" & System.Uri.EscapeDataString(m_Shinyou_Url & "") & "&url2=" & System.Uri.EscapeDataString(m_Genbutsu_Url & "") '注文蘭にジャンプ
        ' The URLs are percent-escaped, so the body is plain ASCII.
        postDataBytes = System.Text.Encoding.ASCII.GetBytes(postData)
        ' The form body is posted only when RESUTPHP_URL equals RESUTPHP_URL_BASE; otherwise the
        ' page is requested without a body. Flag 4 is navNoReadFromCache.
        If tmpurl = RESUTPHP_URL_BASE Then 'baseに飛ぶ時はPOSTあり。
            ObjIE_matsuiPC.Navigate(tmpurl, 4, Nothing, postDataBytes, Header)
        Else
            ObjIE_matsuiPC.Navigate(tmpurl, 4, Nothing, Nothing, Header)
        End If

        ' Waits for the result page and pauses for the configured sleep before the method returns.
        IE_Complete(ObjIE_matsuiPC, 0, 0)
        Thread.Sleep(m_option_sleep)
        DebugPrint("JumpOrderComplatePage_MatsuiPC R:002")
' Normal completion also falls through this label, so the sub ends the same way with or without an
' error.
err:
        On Error GoTo 0
    End Sub
End Class
