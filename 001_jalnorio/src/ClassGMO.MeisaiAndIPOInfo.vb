' Reads trade-detail rows and IPO listings from pages that are already open in an Internet
' Explorer session held in ObjIE_GMO. GetmeisaiList scans the list table on each result page and
' appends one row per trade to the caller's meisai array. The caller's counter m marks the last
' row written. For margin closing rows, it opens a detail page in a second hidden IE and writes
' one row per detail line with a computed profit. It follows the "次の" link until no more pages
' remain. GetIPOPOInfo clicks through to the IPO page, builds CSV text from its tables, writes it
' to a temp .csv file, quits the session and returns the file path.
Option Compare Text
Option Strict Off
Option Explicit On

Imports mshtml

Partial Public Class ClassGMO
    Inherits ClassBase

    '取得の時のタイムオーバー検出用

    Public Sub GetmeisaiList(ByRef meisai As String(,), ByRef amode As Integer, ByRef m As Integer, ByRef OUT状態 As String)
        ' Any runtime error, including an index past the array bounds or a failed CInt, jumps to
        ' ERR_. Rows already written to meisai and the advanced m stay as they are.
        On Error GoTo ERR_

        DebugPrint(Me.GetType.FullName, "Log.txt")

        ' timeout_flag is shared with the rest of the class and is cleared at the start of each
        ' call.
        timeout_flag = 0

        DebugPrint("GetmeisaiList   R:D001", "Log.txt")

        Dim wdoc As HTMLDocument = ObjIE_GMO.Document

        Dim whyper As HTMLAnchorElement
        Dim wtable As HTMLTable

        ' A separate hidden IE opens the detail pages so that ObjIE_GMO stays on the list page,
        ' whose next-page link is clicked later. Every exit path calls Quit on it.
        Dim ObjIE_tmp As SHDocVw.InternetExplorer = CreateObject("InternetExplorer.application", "")
        ObjIE_tmp.Visible = False

        Dim wHTML As String = ""
        ' GetTableCells fills these fixed-size arrays. wtd holds cell text and wtd2 is read for
        ' link targets, indexed (row, column) from 1.
        Dim wtd(1000, 20) As String
        Dim wtd2(1000, 20) As String
        Dim wtdcnt As Integer
        Dim i As Integer
        Dim wtd3(100, 10) As String
        Dim wtd4(100, 10) As String
        Dim wtdcnt3 As Integer

        Dim i3 As Integer
        Dim wtdval As Integer
        Dim wprofit As Integer

        ' Stays 0 unless a usable next-page link is clicked, which ends the Do loop after the
        ' current page.
        Dim nextpage As Integer = 0

        Do
            ' Re-read on each pass because clicking the next link replaces the document.
            wdoc = ObjIE_GMO.Document

            For Each wtable In wdoc.getElementsByTagName("table")
                If Left(wtable.innerText, 2) = "銘柄" Then
                    wHTML = wtable.outerHTML
                    Exit For
                End If
            Next

            'wHTMLに、
            '<tr>
            '	<td>
            '	[1234]hogehoge</td>
            '	<td>
            '	<table border="1">　以下、内部表
            '	<tbody>
            '　：
            GetTableCells(wHTML, wtd, wtd2, wtdcnt)
            'wtdに上記タグを取り出した値が入る

            '列数が"一応"、wtdcntに入る

            'wtdに、二次元配列で、銘柄ごとに列単位で入っている
            '	wtdと条件を調べ、買い値・売り値を取り出し（現物）

            For i = 2 To wtdcnt
                ' Row 1 of the table is the header, so rows start at 2. A row whose column 2
                ' mentions "現物" is a cash trade. A row with "信用新規" or "信用返済" is a margin trade.
                ' Any other row is skipped.
                If InStr(wtd(i, 2), "現物", CompareMethod.Text) > 0 Then
                    '現物買い
                    If amode <> 2 Then '信用売りリバーサル時は現物関係は無視
                        ' amode 2 skips cash rows and amode 1 skips margin rows. Any other amode
                        ' keeps both.
                        m = m + 1
                        meisai(m, 1) = cutoff(trimx(wtd(i, 1), 0), "?", "?", 2, 0, 0)
                        meisai(m, 2) = trimx(cutoff(wtd(i, 2), "?", "?", 1, 0, 0), 0)
                        meisai(m, 3) = cutoff(trimx(wtd(i, 1), 0), "?", "?", 1, 0, 0)
                        If InStr(wtd(i, 3), "買", CompareMethod.Text) > 0 Then
                            ' The first 8 characters of the date text, with "/" removed and "20"
                            ' in front, give the date. For example, "yy/mm/dd hh:mm" becomes
                            ' "20yymmdd". Column 4 holds buy-side dates and column 5 holds
                            ' sell-side dates.
                            meisai(m, 4) = "20" & Replace(Left(trimx(wtd(i, 10), 0), 8), "/", "")
                            meisai(m, 5) = ""
                            ' Thousands separators are removed so later CInt calls can parse the
                            ' value, e.g. "1,234" becomes "1234". Column 10 holds the buy price
                            ' and column 11 the sell price.
                            meisai(m, 10) = Replace(trimx(wtd(i, 5), 0), ",", "")
                            meisai(m, 11) = ""
                        Else
                            meisai(m, 4) = ""
                            meisai(m, 5) = "20" & Replace(Left(trimx(wtd(i, 10), 0), 8), "/", "")
                            meisai(m, 10) = ""
                            meisai(m, 11) = Replace(trimx(wtd(i, 5), 0), ",", "")
                        End If

                        ' For cash rows, column 6 is taken directly from list column 7 rather than
                        ' computed.
                        meisai(m, 6) = Replace(cutoff(trimx(wtd(i, 7), 0), "?", "?", 1, 0, 0), ",", "")
                        meisai(m, 7) = "現物"
                        meisai(m, 8) = "買建"
                        meisai(m, 9) = Replace(trimx(wtd(i, 4), 0), ",", "")
                        meisai(m, 12) = "1" '新規
                        meisai(m, 13) = ""
                        ' Buy-side quantity and price go to columns 14 and 15, sell-side values to
                        ' columns 16 and 17.
                        If InStr(wtd(i, 3), "買", CompareMethod.Text) > 0 Then
                            meisai(m, 14) = meisai(m, 9) '新規数量
                            meisai(m, 15) = meisai(m, 6) '新規単価
                        Else
                            meisai(m, 16) = meisai(m, 9) '新規数量
                            meisai(m, 17) = meisai(m, 6) '新規単価
                        End If
                    End If


                ElseIf InStr(wtd(i, 2), "信用新規", CompareMethod.Text) > 0 Or
                        InStr(wtd(i, 2), "信用返済", CompareMethod.Text) > 0 Then
                    If amode <> 1 Then
                        '信用
                        m = m + 1
                        ' A new margin position fills everything from the list row alone. A
                        ' closing row needs the detail page opened below.
                        If InStr(wtd(i, 2), "新規", CompareMethod.Text) > 0 Then
                            '新規
                            meisai(m, 1) = cutoff(trimx(wtd(i, 1), 0), "?", "?", 2, 0, 0)
                            meisai(m, 2) = trimx(cutoff(wtd(i, 2), "?", "?", 1, 0, 0), 0)
                            meisai(m, 3) = cutoff(trimx(wtd(i, 1), 0), "?", "?", 1, 0, 0)
                            meisai(m, 4) = "20" & Replace(Left(trimx(wtd(i, 10), 0), 8), "/", "")
                            meisai(m, 5) = ""
                            meisai(m, 6) = ""
                            ' List column 8 decides the margin type. Any text without "制度" becomes
                            ' "信用(無期限)".
                            If InStr(wtd(i, 8), "制度", CompareMethod.Text) > 0 Then
                                meisai(m, 7) = "信用(制度)"
                            Else
                                meisai(m, 7) = "信用(無期限)"
                            End If
                            If InStr(wtd(i, 3), "買", CompareMethod.Text) > 0 Then
                                meisai(m, 8) = "買建"
                            Else
                                meisai(m, 8) = "売建"
                            End If
                            meisai(m, 9) = Replace(trimx(wtd(i, 4), 0), ",", "")
                            meisai(m, 10) = Replace(trimx(wtd(i, 5), 0), ",", "")
                            meisai(m, 11) = ""
                            meisai(m, 12) = "2"  '返済
                        Else
                            '返済
                            ObjIE_tmp.Navigate(Replace(wtd2(i, 7), "&amp;", "&"), , , , )
                            ObjIE_tmp.Visible = True

                            ' A return of 1 from IE_CompleteM is treated as a timeout. The row
                            ' already counted in m is left partly filled.
                            If IE_CompleteM(ObjIE_tmp, "", 10, 10) = 1 Then
                                OUT状態 = "失敗(IE TimeOut)"
                                ObjIE_tmp.Quit()
                                Exit Sub
                            End If
                            System.Threading.Thread.Sleep(m_option_sleep)
                            ' The first table whose text begins with "銘柄名" is the detail table
                            ' parsed below.
                            For Each wtable In CType(ObjIE_tmp.Document, HTMLDocument).getElementsByTagName("table")
                                If Left(wtable.innerText, 3) = "銘柄名" Then
                                    wHTML = wtable.outerHTML
                                    Exit For
                                End If
                            Next
                            '銘柄名	市場	口座	売買	数量	約定数量	値段	成行指数
                            '	逆指値	コース	約定日時	発注期限	注文期限	受渡日

                            'wHTMLに、
                            '<tr>
                            '	<td>
                            '	[1234]hogehoge</td>
                            '	<td>
                            '	<table border="1">　以下、内部表
                            '	<tbody>
                            '　：
                            GetTableCells(wHTML, wtd3, wtd4, wtdcnt3)
                            'wtd3に上記タグを取り出した値が入る
                            '列数が"一応"、wtdcnt3に入る
                            'wtd3に、二次元配列で、銘柄ごとに列単位で入っている

                            '	wtd3と条件を調べ、約定日ほか十数値を取り出し

                            For i3 = 2 To wtdcnt3
                                ' The first detail line reuses the row that m already points to.
                                ' Each further line adds a row, so a closing order with three
                                ' detail lines yields three rows.
                                If i3 > 2 Then
                                    m = m + 1
                                End If
                                meisai(m, 1) = cutoff(trimx(wtd(i, 1), 0), "?", "?", 2, 0, 0)
                                meisai(m, 2) = trimx(cutoff(wtd(i, 2), "?", "?", 1, 0, 0), 0)
                                meisai(m, 3) = cutoff(trimx(wtd(i, 1), 0), "?", "?", 1, 0, 0)
                                ' The opening date comes from detail column 5. The closing date in
                                ' column 5 comes from the list row.
                                meisai(m, 4) = "20" & Replace(Left(trimx(wtd3(i3, 5), 0), 8), "/", "")
                                meisai(m, 5) = "20" & Replace(Left(trimx(wtd(i, 10), 0), 8), "/", "")
                                If InStr(wtd(i, 8), "制度", CompareMethod.Text) > 0 Then
                                    meisai(m, 7) = "信用(制度)"
                                Else
                                    meisai(m, 7) = "信用(無期限)"
                                End If
                                ' The side is inverted: a closing sell means the position was a
                                ' buy ("買建"), and anything else is treated as "売建".
                                If InStr(wtd(i, 3), "売", CompareMethod.Text) > 0 Then
                                    meisai(m, 8) = "買建"
                                Else
                                    meisai(m, 8) = "売建"
                                End If
                                ' Detail column 7 gives the quantity and detail column 6 gives the
                                ' opening price. Each is split with cutoff using an empty string
                                ' on one side.
                                meisai(m, 9) = Replace(cutoff(trimx(wtd3(i3, 7), 0), "", "?", 1, 0, 0), ",", "")
                                meisai(m, 10) = Replace(cutoff(trimx(wtd3(i3, 6), 0), "?", "", 1, 0, 0), ",", "")

                                ' Every detail line of one closing order gets the same closing
                                ' price from list column 5.
                                meisai(m, 11) = Replace(trimx(wtd(i, 5), 0), ",", "") '信用区分を用いず一定とする
                                meisai(m, 12) = "2"  '返済
                                ' Sums the two parts of detail column 8 and the two parts of
                                ' detail column 9. A non-numeric part makes CInt raise an error
                                ' and jumps to ERR_.
                                wtdval = CInt(Replace(cutoff(trimx(wtd3(i3, 8), 0), "", "?", 1, 0, 0), ",", "")) + CInt(Replace(cutoff(trimx(wtd3(i3, 8), 0), "?", "", 1, 0, 0), ",", "")) + CInt(Replace(cutoff(trimx(wtd3(i3, 9), 0), "", "?", 1, 0, 0), ",", "")) + CInt(Replace(cutoff(trimx(wtd3(i3, 9), 0), "?", "", 1, 0, 0), ",", ""))
                                If meisai(m, 8) = "買建" Then
                                    ' Worked example for a buy position with open 1000, close
                                    ' 1100, quantity 100 and wtdval 50: (1100 − 1000) × 100 − 50 =
                                    ' 9950. A sell position uses (open − close) instead. Products
                                    ' beyond the Integer range overflow and go to ERR_.
                                    wprofit = ((CInt(meisai(m, 11)) - CInt(meisai(m, 10))) * CInt(meisai(m, 9))) - wtdval
                                Else
                                    wprofit = ((CInt(meisai(m, 10)) - CInt(meisai(m, 11))) * CInt(meisai(m, 9))) - wtdval
                                End If
                                ' For closing rows, column 6 holds this computed profit instead of
                                ' a value read from the page.
                                meisai(m, 6) = wprofit.ToString()
                                meisai(m, 16) = meisai(m, 9) '新規数量
                                meisai(m, 17) = meisai(m, 6) '新規単価

                            Next

                        End If
                    End If
                End If
            Next

            ' Hidden again so that the next page's detail lookups start from a hidden window.
            ObjIE_tmp.Visible = False

            DebugPrint("GetmeisaiList   R:D002", "Log.txt")

            nextpage = 0


            ' The first anchor whose title contains "次の" and whose href is not
            ' "javascript:void(0);" counts as an active next-page link. Only that one is clicked.
            For Each whyper In wdoc.getElementsByTagName("a")
                ' The title is checked for Nothing before InStr reads it.
                If whyper.title Is Nothing Then
                    DebugPrint("GetmeisaiList   R:D002-1", "Log.txt")
                Else
                    DebugPrint("GetmeisaiList   R:D002-2", "Log.txt")
                    If (InStr(whyper.title, "次の", CompareMethod.Text) > 0) _
                        And (whyper.href <> "javascript:void(0);") Then

                        ' Logs the whole page body before leaving it.
                        DebugPrint(wdoc.body.innerHTML, "Log.txt")
                        DebugPrint("GetmeisaiList   R:D002-3", "Log.txt")
                        nextpage = 1
                        whyper.click()

                        If IE_CompleteM(ObjIE_GMO, "", 10, 10) = 1 Then
                            OUT状態 = "失敗(IE TimeOut)"
                            ObjIE_tmp.Quit()
                            Exit Sub
                        End If
                        System.Threading.Thread.Sleep(m_option_sleep)

                        Exit For
                    End If
                End If
            Next

        Loop While nextpage <> 0

        DebugPrint("GetmeisaiList   R:D003", "Log.txt")

        ' The handler is turned off here, so an error from Quit goes to the caller rather than to
        ' ERR_.
        On Error GoTo 0

        ObjIE_tmp.Quit()
        Exit Sub
ERR_:

        ' Logs the declaring type, the method name, last_message() and the error description,
        ' passing OUT状態 along.
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message(), Err.Description, OUT状態)
        ' ObjIE_tmp can be Nothing if the error came from CreateObject itself.
        If ObjIE_tmp IsNot Nothing Then ObjIE_tmp.Quit()
        On Error GoTo 0

    End Sub

    ''' <summary>
    ''' Takes a category code and an error-text output. It returns the path of a CSV file, "銘柄無し"
    ''' when no listing is found, or "" on any failure.
    ''' </summary>
    Public Function GetIPOPOInfo(ByVal a区分 As String, ByRef aErr As String) As String

        GetIPOPOInfo = ""
        On Error GoTo ERR_

        timeout_flag = 0
        '区分 IPO:IPOのみ、PO:POのみ、ALL:IPO+POする
        aErr = ""
        ' Only "IPO" is accepted. Any other code returns "" with aErr set.
        If a区分 <> "IPO" Then
            aErr = "区分コードエラー"
            Exit Function
        End If

        Dim whtml As String
        Dim wstr1 As Integer
        Dim wstr2 As Integer

        '社名 , 市場, 申込期間, 入金月日, 取扱証券
        DebugPrint("GetIPOPOInfo R:000", "Log.txt")

        CheckObjIE(ObjIE_GMO)
        On Error GoTo ERR_
        ' If the session is missing, it logs out and logs back in. When login fails, timeout_flag
        ' separates a timeout (nonzero) from a login error (0). Only the login-error case shows a
        ' message box.
        If ObjIE_GMO Is Nothing Or IsDBNull(ObjIE_GMO) Then

            Logout()
            If Login() = False Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or CType(262144, MsgBoxStyle), "")
                    GetIPOPOInfo = ""
                    aErr = "失敗(ログインエラー)"
                    Exit Function
                Else
                    GetIPOPOInfo = ""
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If

            End If
        End If
        DebugPrint("GetIPOPOInfo R:001", "Log.txt")
        Dim wdoc As HTMLDocument = ObjIE_GMO.Document

        '店内公募増資銘柄
        Dim wtable As HTMLTable

        Dim anchor As HTMLAnchorElement
        ' "株式" must be clicked before "IPO" because the second link is looked for on the page the
        ' first click opens. If no anchor matches, no click happens and the current page is used.
        For Each anchor In wdoc.getElementsByTagName("a")
            If anchor.innerText = "株式" Then
                anchor.click()
                Exit For
            End If
        Next
        ' After waiting for the load, a fixed 1-second pause runs, and then the new document is
        ' fetched because the click replaced it.
        IE_Complete(ObjIE_GMO, 0, 0)
        System.Threading.Thread.Sleep(1000)
        wdoc = ObjIE_GMO.Document

        DebugPrint("GetIPOPOInfo R:002", "Log.txt")

        For Each anchor In wdoc.getElementsByTagName("a")
            If anchor.innerText = "IPO" Then
                anchor.click()
                Exit For
            End If
        Next
        IE_Complete(ObjIE_GMO, 0, 0)
        System.Threading.Thread.Sleep(1000)
        wdoc = ObjIE_GMO.Document

        DebugPrint("GetIPOPOInfo R:003", "Log.txt")
        Dim wcnt As Integer = 0
        GetIPOPOInfo = ""
        wtable = Nothing

        '見つけなけりゃ、ipo_product_header
        For Each wtable In wdoc.getElementsByTagName("table")
            ' Each header table starts a block: a "■■■" line, then "銘柄," followed by the text up
            ' to and including the first "]". If there is no "]", InStr gives 0 and the name is
            ' empty.
            If wtable.className = "ipo_product_header" Then

                ' wHTML and whtml are the same variable, since Visual Basic identifiers are not
                ' case-sensitive.
                wHTML = wtable.innerText
                wstr1 = InStr(wHTML, "]", CompareMethod.Text)

                wHTML = Left(wHTML, wstr1)

                wcnt = wcnt + 1
                GetIPOPOInfo = GetIPOPOInfo & "■■■" & vbCrLf & "銘柄," & wHTML & vbCrLf
                DebugPrint("GetIPOPOInfo R:0041", "Log.txt")
            End If
            If wtable.className = "ipo_product_tab" Then
                wstr2 = 0
                Dim otd As HTMLTableCell

                ' Cells alternate label and value. Odd cells end with a comma and even cells end
                ' the line, so cells "市場" and "東証" give "市場,東証" plus CRLF. Line breaks inside a
                ' cell become full-width spaces first. Only values containing a comma are quoted;
                ' labels never are.
                For Each otd In wtable.getElementsByTagName("td")
                    wHTML = Trim(Replace(otd.innerText, vbCrLf, "　"))
                    wstr2 = wstr2 + 1
                    Select Case wstr2 Mod 2
                        Case 1
                            GetIPOPOInfo = GetIPOPOInfo & wHTML & ","
                        Case Else
                            If InStr(wHTML, ",", CompareMethod.Text) > 0 Then
                                wHTML = """" & wHTML & """"
                            End If
                            GetIPOPOInfo = GetIPOPOInfo & wHTML & vbCrLf
                    End Select
                Next
                DebugPrint("GetIPOPOInfo R:0042", "Log.txt")
                '見出しの取得は後回しにする

            End If
        Next

        DebugPrint("GetIPOPOInfo R:005", "Log.txt")

        ' wcnt counts header tables only, so tab tables without any header still lead to "銘柄無し".
        If wcnt = 0 Then
            GetIPOPOInfo = "銘柄無し"
            aErr = "失敗(銘柄無し)"
            DebugPrint("GetIPOPOInfo R:006", "Log.txt")
            Exit Function
        End If

        DebugPrint("GetIPOPOInfo R:007", "Log.txt")

        Dim wname As String
        ' The session is closed and cleared, so the next call finds ObjIE_GMO to be Nothing and
        ' logs in again.
        ObjIE_GMO.Quit()
        ObjIE_GMO = Nothing

        ' GetTempFileName creates an empty .tmp file. Its name with ".csv" in place of ".tmp" is
        ' used for the output, and the .tmp file is deleted.
        Dim wtmp As String = System.IO.Path.GetTempFileName
        wname = wtmp.Replace(".tmp", ".csv")
        System.IO.File.Delete(wtmp)
        Dim sw As System.IO.StreamWriter
        ' StreamWriter(path) writes UTF-8 and overwrites any existing file with that name.
        sw = New System.IO.StreamWriter(wname)
        sw.Write(GetIPOPOInfo)
        sw.Close()

        ' From here on the return value is the file path rather than the CSV text.
        GetIPOPOInfo = wname

        DebugPrint("GetIPOPOInfo R:008", "Log.txt")

        On Error GoTo 0

        Exit Function

ERR_:
        ' Any error empties the return value, so the caller gets "" and aErr is set through
        ' PutErrorMessage.
        GetIPOPOInfo = ""
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message(), Err.Description, aErr)
        On Error GoTo 0

    End Function

End Class
