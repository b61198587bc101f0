' Drives a brokerage web session through the Internet Explorer automation object ObjIE_livestarPCN
' and scrapes pages into strings. GetmeisaiList reads the paged trade history, turning each pair
' of table rows into one row of the caller's meisai array, using getymd to rebuild full dates, and
' follows "next" links until none remain. GetTachiaigaibunbaiInfo makes sure a logged-in browser
' is on the expected site, clicks through two menu links and returns the listed offerings as a
' CSV-like text block. Each click is followed by IE_CompleteL, where a return of 1 is treated as a
' timeout, and the shared timeout_flag is reset before work starts. Option Compare Text makes the
' file's =, < and <> string comparisons text-based.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Reflection
Imports Microsoft.Win32
Imports mshtml

Partial Public Class ClassLivestarPCN
    Inherits ClassBase


    ''' <summary>
    ''' Appends one row per trade to meisai, raising m before each write, so rows start at the
    ''' caller's m plus one and m ends on the last row written. amode filters rows: 1 keeps only 株式
    ''' (cash) rows, 2 keeps only margin rows, and any other value keeps both. OUT状態 is set only on
    ''' timeout or error.
    ''' </summary>
    Public Sub GetmeisaiList(ByRef meisai(,) As String, ByRef m As Integer, ByRef amode As Integer, ByRef OUT状態 As String)

        ' Any runtime error, including one raised inside getymd or an index past meisai's bounds,
        ' jumps to err_; rows already written stay in meisai.
        On Error GoTo err_

        DebugPrint(Me.GetType().FullName, "Log.txt")

        timeout_flag = 0
        Dim imax As Integer
        ' GetTableCells fills these with the parsed rows and sets imax; only table_out is read
        ' below.
        Dim table_out(1000, 20) As String
        Dim aCelli_out(1000, 20) As String
        Dim objElement As HTMLAnchorElement
        Dim ObjTable As MSHTML.HTMLTable


        Dim htdoc As HTMLDocument
        Dim strTemp As String = ""
        Dim OkFlag As Integer
        Dim ret As Integer

        DebugPrint("GetmeisaiList   R:D001", "Log.txt")
        htdoc = CType(ObjIE_livestarPCN.Document, mshtml.HTMLDocument)


        ' Each pass reads the document again, because after a "next" click the earlier htdoc
        ' belongs to the page just left.
        Do
            htdoc = CType(ObjIE_livestarPCN.Document, mshtml.HTMLDocument)
            strTemp = ""
            imax = 0
            For Each ObjTable In htdoc.getElementsByTagName("table")
                ' The trade table is the one whose text starts with the header 受渡日約定日. If none
                ' matches on a page, strTemp stays empty and no rows are read.
                If Left(trimx(ObjTable.innerText, 0), 6) = "受渡日約定日" Then

                    DebugPrint("GetmeisaiList   R:D0011", "Log.txt")
                    strTemp = ObjTable.innerHTML
                    Exit For
                End If
            Next

            ' With no matching table, GetTableCells is skipped and imax stays 0, so no rows are
            ' read but the next-page link is still looked for.
            If strTemp <> "" Then GetTableCells(strTemp, table_out, aCelli_out, imax)
            DebugPrint("GetmeisaiList   R:D0012 imax=" & imax, "Log.txt")
            ' Each trade spans two rows: row i gives the date cells (1, 2), the kind (3), the name
            ' (4), the quantity (6) and the price (7), and row i+1 gives the trade kind (5) and
            ' the amount (6). With imax 9 the pairs read are (3,4), (5,6) and (7,8).
            For i As Integer = 3 To imax - 1 Step 2

                DebugPrint("GetmeisaiList   R:D0012-1 imax=" & imax, "Log.txt")

                ' Rows whose column 3 contains 株式 take the cash path; every other row takes the
                ' margin path.
                If InStr(table_out(i, 3), "株式") > 0 Then
                    DebugPrint("GetmeisaiList   R:D0012-2 imax=" & imax, "Log.txt")

                    If amode <> 2 Then
                        DebugPrint("GetmeisaiList   R:D0012-3 imax=" & imax, "Log.txt")
                        ' The double negative passes only when the kind is exactly 買付 or 売付, so
                        ' other cash kinds add no row.
                        If Not (table_out(i + 1, 5) <> "買付" And table_out(i + 1, 5) <> "売付") Then

                            ' m is raised only after the kind check passes, so skipped rows leave
                            ' no gap in meisai.
                            m = m + 1
                            DebugPrint("GetmeisaiList   R:D0012-4 imax=" & imax, "Log.txt")
                            ' Column 1 takes the text before the first "&" and column 3 takes the
                            ' text after "&nbsp;". Both come from the same cell.
                            meisai(m, 1) = cutoff(table_out(i, 4), "", "&", 1, 0, 0)
                            meisai(m, 2) = ""

                            DebugPrint("GetmeisaiList   R:D0012-5 imax=" & imax, "Log.txt")
                            meisai(m, 3) = trimx(cutoff(table_out(i, 4), "&nbsp;", "", 1, 0, 0), 0)


                            DebugPrint("GetmeisaiList   R:D0012-6 imax=" & imax, "Log.txt")
                            ' A buy puts its date in column 4 and its amount in column 10; a sell
                            ' uses columns 5 and 11 and leaves the other pair empty.
                            If table_out(i + 1, 5) = "買付" Then
                                DebugPrint("GetmeisaiList   R:D0012-7 imax=" & imax, "Log.txt")
                                meisai(m, 4) = getymd(table_out(i, 1), table_out(i, 2))

                                meisai(m, 5) = ""

                                DebugPrint("GetmeisaiList   R:D0012-8 imax=" & imax, "Log.txt")
                                meisai(m, 10) = Replace(table_out(i + 1, 6), ",", "")
                                meisai(m, 11) = ""
                            Else
                                DebugPrint("GetmeisaiList   R:D0012-9 imax=" & imax, "Log.txt")

                                meisai(m, 4) = ""
                                meisai(m, 5) = getymd(table_out(i, 1), table_out(i, 2))

                                DebugPrint("GetmeisaiList   R:D0012-10 imax=" & imax, "Log.txt")
                                meisai(m, 10) = ""
                                meisai(m, 11) = Replace(table_out(i + 1, 6), ",", "")
                            End If

                            DebugPrint("GetmeisaiList   R:D0012-11 imax=" & imax, "Log.txt")
                            ' Column 6 is the price cell up to the first "&" with commas removed,
                            ' so "1,234&..." becomes "1234".
                            meisai(m, 6) = Replace(cutoff(table_out(i, 7), "", "&", 1, 0, 0), ",", "")

                            ' Cash trades are always stored as 現物 with side 買建, whether bought or
                            ' sold.
                            meisai(m, 7) = "現物"
                            meisai(m, 8) = "買建"

                            DebugPrint("GetmeisaiList   R:D0012-12 imax=" & imax, "Log.txt")
                            ' Column 9 is the column 6 text before 株, with commas removed.
                            meisai(m, 9) = Replace(cutoff(table_out(i, 6), "", "株", 1, 0, 0), ",", "")


                            meisai(m, 12) = "1"
                            meisai(m, 13) = ""

                            ' Buys copy columns 9 and 6 into 14 and 15; sells copy them into 16
                            ' and 17.
                            If table_out(i + 1, 5) = "買付" Then
                                DebugPrint("GetmeisaiList   R:D0012-13 imax=" & imax, "Log.txt")
                                meisai(m, 14) = meisai(m, 9)
                                meisai(m, 15) = meisai(m, 6)
                            Else
                                DebugPrint("GetmeisaiList   R:D0012-14 imax=" & imax, "Log.txt")
                                meisai(m, 16) = meisai(m, 9)
                                meisai(m, 17) = meisai(m, 6)
                            End If

                        End If

                    End If

                Else
                    If amode <> 1 Then
                        DebugPrint("GetmeisaiList   R:D0012-15 imax=" & imax, "Log.txt")
                        ' Margin rows are kept only when the kind contains 新規 or 返済. 新規 fills the
                        ' column 4/10 pair; any other kept row fills the 5/11 pair.
                        If InStr(table_out(i + 1, 5), "新規") > 0 Or InStr(table_out(i + 1, 5), "返済") > 0 Then
                            m = m + 1
                            DebugPrint("GetmeisaiList   R:D0012-16 imax=" & imax, "Log.txt")
                            meisai(m, 1) = cutoff(table_out(i, 4), "", "&", 1, 0, 0)
                            meisai(m, 2) = ""

                            DebugPrint("GetmeisaiList   R:D0012-17 imax=" & imax, "Log.txt")
                            meisai(m, 3) = trimx(cutoff(table_out(i, 4), "&nbsp;", "", 1, 0, 0), 0)


                            If InStr(table_out(i + 1, 5), "新規") > 0 Then
                                DebugPrint("GetmeisaiList   R:D0012-18 imax=" & imax, "Log.txt")
                                meisai(m, 4) = getymd(table_out(i, 1), table_out(i, 2))
                                meisai(m, 5) = ""

                                DebugPrint("GetmeisaiList   R:D0012-19 imax=" & imax, "Log.txt")
                                meisai(m, 10) = Replace(table_out(i + 1, 6), ",", "")
                                meisai(m, 11) = ""

                            Else
                                DebugPrint("GetmeisaiList   R:D0012-20 imax=" & imax, "Log.txt")
                                meisai(m, 4) = ""
                                meisai(m, 5) = getymd(table_out(i, 1), table_out(i, 2))

                                DebugPrint("GetmeisaiList   R:D0012-21 imax=" & imax, "Log.txt")
                                ' Column 6 is written only on this path, so for a 新規 row it keeps
                                ' whatever the caller's array already held at that index.
                                meisai(m, 6) = Replace(cutoff(table_out(i, 7), "", "&", 1, 0, 0), ",", "")

                                meisai(m, 10) = ""

                                DebugPrint("GetmeisaiList   R:D0012-22 imax=" & imax, "Log.txt")
                                meisai(m, 11) = Replace(table_out(i + 1, 6), ",", "")

                            End If

                            DebugPrint("GetmeisaiList   R:D0012-23 imax=" & imax, "Log.txt")
                            ' Column 7 becomes 信用(制度) when column 3 mentions 制度, and 信用(無期限)
                            ' otherwise.
                            If InStr(table_out(i, 3), "制度") > 0 Then
                                meisai(m, 7) = "信用(制度)"
                            Else
                                meisai(m, 7) = "信用(無期限)"
                            End If

                            DebugPrint("GetmeisaiList   R:D0012-24 imax=" & imax, "Log.txt")
                            ' These are exact matches: only 新規買 and 返済売 give 買建, and every other
                            ' kind, including one with extra text, gives 売建.
                            If table_out(i + 1, 5) = "新規買" Or table_out(i + 1, 5) = "返済売" Then
                                meisai(m, 8) = "買建"
                            Else
                                meisai(m, 8) = "売建"
                            End If

                            DebugPrint("GetmeisaiList   R:D0012-25 imax=" & imax, "Log.txt")
                            meisai(m, 9) = Replace(cutoff(table_out(i, 6), "", "株", 1, 0, 0), ",", "")


                            meisai(m, 12) = "1"
                            meisai(m, 13) = ""

                            DebugPrint("GetmeisaiList   R:D0012-26 imax=" & imax, "Log.txt")
                            ' Only 返済 rows copy columns 9 and 6 into 16 and 17; 新規 rows leave 14
                            ' to 17 untouched.
                            If InStr(table_out(i + 1, 5), "返済") > 0 Then
                                meisai(m, 16) = meisai(m, 9)
                                meisai(m, 17) = meisai(m, 6)
                            End If

                        End If

                    End If

                End If
            Next


            On Error GoTo err_

            DebugPrint("GetmeisaiList   R:D002", "Log.txt")
            OkFlag = 0
            ' The first anchor whose text contains 次 but not 月次 is clicked as the next page. If no
            ' anchor matches, OkFlag stays 0 and the loop ends.
            For Each objElement In htdoc.getElementsByTagName("a")
                If InStr(objElement.innerText, "次") > 0 Then
                    If InStr(objElement.innerText, "月次") = 0 Then
                        OkFlag = 1
                        objElement.click()
                        ' A return of 1 stops with a timeout status and keeps the rows added so
                        ' far; any other value continues after the m_option_sleep pause.
                        ret = IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000)
                        If ret = 1 Then
                            OUT状態 = "失敗(IE TimeOut)"
                            Exit Sub
                        Else

                            System.Threading.Thread.Sleep(m_option_sleep)
                            DebugPrint("GetmeisaiList   R:D003", "Log.txt")

                        End If

                        ' Leaving at once matters, because the rest of the anchor collection
                        ' belongs to the page just left.
                        Exit For
                    End If
                End If
            Next

            If OkFlag = 0 Then Exit Do
        Loop


        On Error GoTo 0
        Exit Sub

err_:

        ' Class and method names come from reflection, and PutErrorMessage is given OUT状態 to fill.
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, MethodBase.GetCurrentMethod().Name, last_message, Err.Description, OUT状態)


        On Error GoTo 0

    End Sub
    ''' <summary>
    ''' Always returns an empty string.
    ''' </summary>
    Public Function GetShortStockList() As String

        GetShortStockList = ""

    End Function
    ''' <summary>
    ''' Builds an eight-digit yyyymmdd string from md in MM/DD form and the four-digit year at the
    ''' start of ymd. The month at characters 6 and 7 of ymd is compared as text with md's first two
    ''' characters, and when it is smaller, md belongs to the year before. Example: ymd month "01"
    ''' with md "12/05" gives the ymd year minus one followed by "1205".
    ''' </summary>
    Function getymd(ByVal ymd As String, ByVal md As String) As String


        Dim getymd1 As String
        Dim ym As String
        Dim md_1 As String
        Dim m As String = Left(md, 2)

        Dim yi As Integer

        ym = Mid(ymd, 6, 2)


        md_1 = Replace(md, "/", "")

        ' The text comparison orders correctly only for two-digit zero-padded months. A
        ' non-numeric year prefix makes Integer.Parse throw.
        If ym < m Then
            yi = Integer.Parse(Left(ymd, 4)) - 1
            getymd1 = yi.ToString & md_1
        Else
            getymd1 = Left(ymd, 4) & md_1
        End If

        getymd = getymd1


    End Function
    ''' <summary>
    ''' Clicks the first anchor whose outerHTML contains txt, then waits for the page. result is 1
    ''' on success and -2 when no anchor matches or IE_CompleteL returns 1 (timeout) or 2 (error).
    ''' Each failure sets OUT状態, and the two wait failures also show a message box and reset
    ''' timeout_flag.
    ''' </summary>
    Sub TagClick(ByVal htdoc As MSHTML.HTMLDocument, ByVal txt As String, ByRef result As Integer, ByRef OUT状態 As String)

        ' Defaults are set first, so every exit path leaves result and OUT状態 defined.
        result = 1
        OUT状態 = ""

        Dim ObjElement As HTMLAnchorElement

        For Each ObjElement In htdoc.getElementsByTagName("A")
            If InStr(ObjElement.outerHTML, txt) > 0 Then
                ObjElement.click()
                ret = IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000)
                DebugPrint("TagClicky R:000", "Log.txt")
                If ret = 1 Then
                    DebugPrint("TagClicky R:001", "Log.txt")
                    timeout_flag = 0
                    result = -2
                    OUT状態 = "失敗(タグクリックでタイムアウト)"
                    DebugMsgBox("タグクリックでタイムアウトが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    Exit Sub
                End If
                If ret = 2 Then

                    DebugPrint("TagClicky R:002", "Log.txt")
                    timeout_flag = 0
                    result = -2
                    DebugMsgBox("タグクリックでエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    OUT状態 = "失敗(タグクリックエラー)"
                    Exit Sub
                End If
                result = 1

                ' Only the first match is clicked; later anchors containing txt are ignored.
                Exit Sub
            End If
        Next
        DebugPrint("TagClicky R:003", "Log.txt")
        result = -2
        OUT状態 = "失敗(タグが見つからない)"
        Exit Sub
    End Sub

    ''' <summary>
    ''' Returns the offering list as text and reports failure through aErr, which stays empty on
    ''' success. Every failure returns an empty string, while a page with no matching rows returns
    ''' 銘柄無し. Each offering is a block opened by ■■■, followed by one "label,value" line per cell.
    ''' </summary>
    Public Function GetTachiaigaibunbaiInfo(ByRef aErr As String) As String
        Dim ret_urls_Temp As String
        Dim objElement As MSHTML.HTMLAnchorElement
        Dim htdoc As MSHTML.HTMLDocument
        Dim k As Integer
        Dim ObjRow As MSHTML.HTMLTableRow

        ret_urls_Temp = ""

        timeout_flag = 0

        aErr = ""

        DebugPrint("GetTachiaigaibunbaiInfo R:000", "Log.txt")

        '------------------ログイン-----------------------------
        On Error Resume Next
        ' Errors are ignored here, so a browser that is gone or has no document does not stop the
        ' check. A page off the expected site gets the browser quit and dropped.
        htdoc = CType(ObjIE_livestarPCN.Document, mshtml.HTMLDocument)

        If InStr(htdoc.URL, "sbineotrade.jp") = 0 Then
            ObjIE_livestarPCN.Quit()
            ObjIE_livestarPCN = Nothing
        End If
        On Error GoTo 0

        ' A missing browser triggers Logout and then a fresh Login. On Login failure, 重要事項_flag 1
        ' is checked first. Then timeout_flag 0 is reported as a login error with a message box,
        ' and any other timeout_flag value as a browser timeout.
        If ObjIE_livestarPCN Is Nothing Or IsDBNull(ObjIE_livestarPCN) Then
            Logout()

            If Login() = False Then
                If 重要事項_flag = 1 Then
                    aErr = "失敗(要重要事項確認)"
                    ret_urls_Temp = ""

                    GetTachiaigaibunbaiInfo = ret_urls_Temp
                    Exit Function
                End If

                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    ret_urls_Temp = ""

                    aErr = "失敗(ログインエラー)"

                    GetTachiaigaibunbaiInfo = ret_urls_Temp
                    Exit Function
                End If
                ret_urls_Temp = ""

                aErr = "失敗(IE TimeOut)"

                GetTachiaigaibunbaiInfo = ret_urls_Temp
                Exit Function

            End If
        End If
        htdoc = CType(ObjIE_livestarPCN.Document, mshtml.HTMLDocument)

        '------------------ログイン end-----------------------------

        DebugPrint("GetTachiaigaibunbaiInfo R:001", "Log.txt")

        ' If no anchor carries alt=現物取引, nothing is clicked and the wait below runs on the current
        ' page.
        System.Threading.Thread.Sleep(1000)
        For Each objElement In htdoc.getElementsByTagName("a")
            DebugPrint("GetTachiaigaibunbaiInfo   R:D003", "Log.txt")

            If InStr(trimx(objElement.outerHTML, 0), "alt=現物取引") > 0 Then
                objElement.click()
                Exit For
            End If
        Next

        ' The ElseIf calls IE_CompleteL a second time only when the first call did not return 1,
        ' so the page must pass two completion waits before the next menu link is looked up.
        If IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000) = 1 Then
            DebugPrint("GetTachiaigaibunbaiInfo R:004", "Log.txt")

            aErr = "失敗(IE TimeOut)"

        ElseIf IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000) = 1 Then
            DebugPrint("GetTachiaigaibunbaiInfo R:004", "Log.txt")

            aErr = "失敗(IE TimeOut)"

        Else

            System.Threading.Thread.Sleep(1000)
            htdoc = CType(ObjIE_livestarPCN.Document, mshtml.HTMLDocument)

            For Each objElement In htdoc.getElementsByTagName("a")
                DebugPrint("GetTachiaigaibunbaiInfo   R:D003", "Log.txt")

                If InStr(trimx(objElement.outerHTML, 0), "alt=立会外分売") > 0 Then
                    objElement.click()
                    Exit For
                End If

            Next



            ' A timeout here keeps the browser object; only the success path below drops it.
            If IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000) = 1 Then
                DebugPrint("GetTachiaigaibunbaiInfo R:004", "Log.txt")

                aErr = "失敗(IE TimeOut)"

            Else

                System.Threading.Thread.Sleep(m_option_sleep)
                htdoc = CType(ObjIE_livestarPCN.Document, mshtml.HTMLDocument)

                k = 0

                ' Rows are picked by a class name containing formfield_buy, and cells 0 to 7 are
                ' read by position. A matching row with fewer than eight cells raises an error
                ' that propagates to the caller, since On Error GoTo 0 is in force.
                For Each ObjRow In htdoc.getElementsByTagName("tr")
                    If InStr(ObjRow.className, "formfield_buy") > 0 Then
                        k = 1
                        ' Price-like values below are wrapped in double quotes, so commas inside
                        ' them stay within one field.
                        ret_urls_Temp = ret_urls_Temp & "■■■" & vbCrLf

                        'コード
                        ret_urls_Temp = ret_urls_Temp & "コード," & ObjRow.getElementsByTagName("td").item(0).innertext & vbCrLf
                        '銘柄名
                        ret_urls_Temp = ret_urls_Temp & "銘柄名," & ObjRow.getElementsByTagName("td").item(1).innertext & vbCrLf

                        '市場
                        ret_urls_Temp = ret_urls_Temp & "市場," & ObjRow.getElementsByTagName("td").item(2).innertext & vbCrLf

                        '取扱開始日時
                        ret_urls_Temp = ret_urls_Temp & "取扱開始日時," & ObjRow.getElementsByTagName("td").item(3).innertext & vbCrLf

                        '取扱終了日時
                        ret_urls_Temp = ret_urls_Temp & "取扱終了日時," & ObjRow.getElementsByTagName("td").item(4).innertext & vbCrLf

                        '前日終値
                        ret_urls_Temp = ret_urls_Temp & "前日終値,""" & ObjRow.getElementsByTagName("td").item(5).innertext & """" & vbCrLf

                        '分売価格
                        ret_urls_Temp = ret_urls_Temp & "分売価格,""" & ObjRow.getElementsByTagName("td").item(6).innertext & """" & vbCrLf

                        '注文数量上限
                        Dim aCell As String
                        ' Cell 7 holds two values on separate lines: the text before the first
                        ' CRLF becomes 注文数量上限, and the text after it becomes 申込単位.
                        aCell = ObjRow.getElementsByTagName("td").item(7).innertext
                        ret_urls_Temp = ret_urls_Temp & "注文数量上限,""" & cutoff(aCell, "", vbCrLf, 1, 0, 0) & """" & vbCrLf

                        '申込単位
                        ret_urls_Temp = ret_urls_Temp & "申込単位,""" & cutoff(aCell, vbCrLf, "", 1, 0, 0) & """" & vbCrLf

                    End If
                Next

                ' With no matching row, k stays 0 and the result is 銘柄無し, which differs from the
                ' empty string returned on failures.
                If k = 0 Then
                    ret_urls_Temp = "銘柄無し"
                End If

                ' Dropping the browser reference means the next call finds it Nothing and goes
                ' through Logout and Login again.
                ObjIE_livestarPCN = Nothing

            End If
        End If

        GetTachiaigaibunbaiInfo = ret_urls_Temp

    End Function

End Class
