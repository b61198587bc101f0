' Drives an embedded WebView2 browser through a securities site and collects the account's
' holdings and margin positions into Plist as tab-separated records joined by CRLF. It first makes
' sure a session is open, either through LoginT or by following the "MY PAGE" link. It then reads
' two holdings tables from the balance page and every page of the position list. Each table is
' found by its "銘柄" header cell, fetched as HTML, and split into the isu grid by GetTableCells.
' Failures set result to -2 and mess. FinishSW is set to 1 at the end on every path, including
' after an exception.
Option Compare Text

Imports jalnorio.ModuleUnion

Partial Public Class ClassMonexE
    Inherits ClassBase
    Implements IClassMonexE

    Async Function GetPositionListT() As Task

        Dim imax As Integer
        ' Cell grid filled by GetTableCells; the loops read rows from index 2 up to imax and
        ' columns 1 to 5.
        Dim isu(1000, 20) As String
        Dim isu1hyou(1000, 20) As String
        ' Holds one output record in slots 1 to 8, with slot 0 unused. It keeps the last record
        ' after each loop, so the position loop can compare the next row with it.
        Dim a(8) As String
        Dim j As Integer
        Dim k As Integer
        Dim kmin As Integer
        Dim kmax As Integer
        ' Copy of Plist taken just before the latest unmerged position record was appended, so
        ' that record can be replaced when following rows merge into it.
        Dim memoff As String
        Dim i As Integer
        Dim num As Integer
        Dim zansum As Long

        Dim Memo As String = ""
        Dim code As String = ""
        Dim ukeoi As String = ""
        Dim zan As String = ""
        Dim yakujyo As String = ""
        Dim seido As String = ""
        Dim tousibunri As String = ""

        DebugPrint("ClassMonexE::GetPositionList R:000", "Log.txt")

        ' When AssignForm returns True, the browser host is initialised before any navigation.
        If AssignForm("マネックス", m_userid, m_pass, m_meigi, Me) Then Await InitializeAsync()
        mess = ""
        Plist = ""
        memoff = ""

        Try
            ' Runs once and is used as a block that any failure leaves with Exit While; further
            ' position pages are reached through GoTo Loop1 inside it.
            While True

                ' A hidden form means no usable session, so a login is attempted; a visible form
                ' is reused if its current address is on the site's pc path.
                If Form.Visible = False Then
                    DebugPrint("ClassMonexE::GetPositionListT R:001", "Log.txt")
                    Await LoginT()
                    ' ReturnCd 8 is reported as failure, 9 as timeout and -1 as a failed login. All
                    ' end the run with result -2.
                    If ReturnCd = 8 Then
                        result = -2
                        Exit While
                    End If
                    If ReturnCd = 9 Or ReturnCd = -1 Then
                        result = -2
                        Exit While
                    End If
                    ' Thread.Sleep takes milliseconds and blocks the calling thread for
                    ' m_option_sleep.
                    System.Threading.Thread.Sleep(m_option_sleep)
                Else
                    DebugPrint("ClassMonexE::GetPositionListT R:002", "Log.txt")
                    If InStr(view2.CoreWebView2.Source, "monex.co.jp/pc/") > 0 Then
                        Await DispatchByText("a", "MY PAGE", 1)
                        Await EdgeComplete("最終ログイン", 0, 0)
                        System.Threading.Thread.Sleep(m_option_sleep)
                    Else
                        Await LoginT()
                        ' Same failure checks as the login in the hidden-form branch.
                        If ReturnCd = 8 Then
                            result = -2
                            Exit While
                        End If
                        If ReturnCd = 9 Or ReturnCd = -1 Then
                            result = -2
                            Exit While
                        End If
                        System.Threading.Thread.Sleep(m_option_sleep)

                    End If
                End If

                DebugPrint("ClassMonexE::GetPositionList R:003", "Log.txt")

                Await DispatchByText("a", "保有残高・口座管理", 1)
                Await EdgeComplete("", 0, 0)
                System.Threading.Thread.Sleep(m_option_sleep)
                ' ReturnCd here reflects the page load that EdgeComplete waited for. Codes 8 and 9
                ' abort with a message naming the balance page.
                If ReturnCd = 8 Then
                    result = -2
                    mess = "失敗(保有残高・口座管理画面表示)"
                    Exit While
                End If
                If ReturnCd = 9 Then
                    result = -2
                    mess = "TimeOut(保有残高・口座管理画面表示)"
                    Exit While
                End If

                kmin = 0
                ' ExecuteScriptAsync returns the count as JSON text, which is converted implicitly
                ' to Integer, for example "12" to 12.
                kmax = Await view2.ExecuteScriptAsync("document.getElementsByTagName('th').length;")
                ' Finds the first header cell whose text is "銘柄". kmin is moved past it so the
                ' second search below starts after the first table's header.
                For k = kmin To kmax - 1
                    txt = Await view2.ExecuteScriptAsync("document.getElementsByTagName('th')[" & Trim(k) & "].innerText;")
                    If trimx(txt, 0) = "銘柄" Then
                        kmin = k + 1
                        Exit For
                    End If
                Next k
                ' Three parentElement steps up from a header cell lead past its row and table
                ' section to the enclosing table, whose whole markup is taken.
                html = Await view2.ExecuteScriptAsync("document.getElementsByTagName('th')[" & Trim(k) & "].parentElement.parentElement.parentElement.outerHTML;")
                If InStr(html, "保有残高はありません") > 0 Then
                Else
                    ' 保有残高１表示の場合に実行
                    TableHTML = Replace(ConvHTML(html), "\t", "")
                    GetTableCells(TableHTML, isu, isu1hyou, imax)
                    DebugPrint("ClassMonexE::GetPositionList R:004", "Log.txt")
                    DebugPrint("ClassMonexE::GetPositionList R:004-1 imax=" & imax, "Log.txt")
                    For i = 2 To imax
                        If InStr(isu(i, 1), "保有残高はありません") > 0 Then Exit For
                        ' Column 1 supplies the text before "?" and, after "?", a code that Left
                        ' cuts to its first four characters.
                        tousibunri = cutoff(isu(i, 1), "", "?", 1, 0, 0)
                        code = Left(cutoff(isu(i, 1), "?", "", 1, 0, 0), 4)
                        ' Thousands separators are stripped, so "1,200" becomes "1200".
                        yakujyo = Replace(isu(i, 4), ",", "")
                        zan = Replace(cutoff(isu(i, 5), "", "株", 1, 0, 0), ",", "")
                        ' Record layout: 1 code, 2 memo (empty for holdings), 3 the text before
                        ' "?", 4 quantity, 5 kind, 6 side, 7 empty, 8 column-4 figure.
                        a(1) = code
                        a(2) = ""
                        a(3) = tousibunri
                        a(4) = zan
                        a(5) = "現物"
                        a(6) = "買建"
                        a(7) = ""
                        a(8) = yakujyo
                        DebugPrint("ClassMonexE::GetPositionList R:004-2 code=" & code, "Log.txt")
                        num = num + 1
                        ' A CRLF goes before every record but the first, and each field is
                        ' followed by a tab. Two records give "f1\t…f8\t" CRLF "g1\t…g8\t".
                        If num > 1 Then Plist = Plist & vbCrLf
                        For j = 1 To 8
                            Plist = Plist & a(j) & vbTab
                        Next j
                    Next i
                End If

                ' Starts at kmin, so if the first "銘柄" header was cell 3, this search begins at
                ' cell 4 and finds the second table.
                For k = kmin To kmax - 1
                    txt = Await view2.ExecuteScriptAsync("document.getElementsByTagName('th')[" & Trim(k) & "].innerText;")
                    If trimx(txt, 0) = "銘柄" Then
                        Exit For
                    End If
                Next k
                html = Await view2.ExecuteScriptAsync("document.getElementsByTagName('th')[" & Trim(k) & "].parentElement.parentElement.parentElement.outerHTML;")
                If InStr(html, "保有残高はありません") > 0 Then
                Else
                    ' 保有残高２表示の場合に実行
                    TableHTML = Replace(ConvHTML(html), "\t", "")
                    GetTableCells(TableHTML, isu, isu1hyou, imax)
                    DebugPrint("ClassMonexE::GetPositionList R:005", "Log.txt")
                    DebugPrint("ClassMonexE::GetPositionList R:005-1 imax=" & imax, "Log.txt")
                    For i = 2 To imax
                        If InStr(isu(i, 1), "保有残高はありません") > 0 Then Exit For
                        tousibunri = cutoff(isu(i, 1), "", "?", 1, 0, 0)
                        code = Left(cutoff(isu(i, 1), "?", "", 1, 0, 0), 4)
                        yakujyo = Replace(isu(i, 4), ",", "")
                        zan = Replace(cutoff(isu(i, 5), "", "株", 1, 0, 0), ",", "")
                        DebugPrint("ClassMonexE::GetPositionList R:005-2 code=" & code, "Log.txt")
                        a(1) = code
                        a(2) = ""
                        a(3) = tousibunri
                        a(4) = zan
                        ' Same parsing as the first table; only the kind in slot 5 differs.
                        a(5) = "単元未満株"
                        a(6) = "買建"
                        a(7) = ""
                        a(8) = yakujyo
                        num = num + 1
                        If num > 1 Then Plist = Plist & vbCrLf
                        For j = 1 To 8
                            Plist = Plist & a(j) & vbTab
                        Next j
                    Next i
                End If
                DebugPrint("ClassMonexE::GetPositionList R:006", "Log.txt")
                ' Opens the position list, whose pages are parsed from Loop1 onward.
                Await DispatchByText("a", "建玉一覧", 1)
                Await EdgeComplete(確認文, 0, 0)
                System.Threading.Thread.Sleep(m_option_sleep)
                If ReturnCd = 8 Then
                    result = -2
                    mess = "失敗(建玉一覧画面表示)"
                    Exit While
                End If
                If ReturnCd = 9 Then
                    result = -2
                    mess = "TimeOut(建玉一覧画面表示)"
                    Exit While
                End If
Loop1:
                kmax = Await view2.ExecuteScriptAsync("document.getElementsByTagName('th').length;")
                ' Each page is searched from cell 0 because it is a fresh document.
                For k = 0 To kmax - 1
                    txt = Await view2.ExecuteScriptAsync("document.getElementsByTagName('th')[" & Trim(k) & "].innerText;")
                    If trimx(txt, 0) = "銘柄" Then
                        Exit For
                    End If
                Next k
                html = Await view2.ExecuteScriptAsync("document.getElementsByTagName('th')[" & Trim(k) & "].parentElement.parentElement.parentElement.outerHTML;")
                ' A page reporting no positions ends the run with whatever holdings are already in
                ' Plist.
                If InStr(html, "保有建玉はありません") > 0 Then
                    Exit While
                End If
                TableHTML = Replace(ConvHTML(html), "\t", "")
                GetTableCells(TableHTML, isu, isu1hyou, imax)
                DebugPrint("ClassMonexE::GetPositionList R:007", "Log.txt")
                DebugPrint("ClassMonexE::GetPositionList R:007-1 imax=" & imax, "Log.txt")
                For i = 2 To imax

                    tousibunri = cutoff(isu(i, 1), "", "?", 1, 0, 0)
                    code = Left(cutoff(isu(i, 1), "?", "", 1, 0, 0), 4)
                    DebugPrint("ClassMonexE::GetPositionList R:007-2 code=" & code, "Log.txt")

                    ' Column 2 decides both side and term: "売建" means sell, otherwise buy, and
                    ' "半年" marks "制度", otherwise "無期限".
                    If InStr(isu(i, 2), "売建") > 0 Then
                        ukeoi = "売建"
                    Else
                        ukeoi = "買建"
                    End If

                    If InStr(isu(i, 2), "半年") > 0 Then
                        seido = "制度"
                    Else
                        seido = "無期限"
                    End If

                    Memo = isu(i, 3)
                    ' Quantity and the column-5 figure are cut at "?" and stripped of commas.
                    zan = Replace(cutoff(isu(i, 4), "", "?", 1, 0, 0), ",", "")
                    yakujyo = Replace(cutoff(isu(i, 5), "", "?", 1, 0, 0), ",", "")
                    ' Merges a row into the previous record when code, memo, term and side all
                    ' match, with comparisons case-insensitive under Option Compare Text. Holdings
                    ' records carry "現物" or "単元未満株" in slot 5, which never equals a term, so the
                    ' first position row is never merged into a holdings record.
                    If a(1) = code And a(2) = Memo And a(5) = seido And a(6) = ukeoi Then
                        ' Rolls Plist back to before the previous record and rewrites it with the
                        ' summed quantity. Rows of 100, 200 and 50 end as one record of 350,
                        ' because memoff is not moved while merging. Pages reached through GoTo
                        ' keep a and memoff, so matching rows across a page boundary also merge.
                        Plist = memoff
                        zansum = a(4) + CLng(zan)
                        a(1) = code
                        a(2) = Memo
                        a(3) = tousibunri
                        a(4) = zansum
                        a(5) = seido
                        a(6) = ukeoi
                        a(7) = ""
                        a(8) = yakujyo
                        num = num + 1
                        ' Tests Plist rather than num because after the rollback Plist may be
                        ' empty, even though num has already counted records.
                        If Plist <> "" Then Plist = Plist & vbCrLf
                        For j = 1 To 8
                            Plist = Plist & a(j) & vbTab
                        Next j
                    Else
                        ' Snapshot taken before appending, so a later matching row can replace
                        ' this record.
                        memoff = Plist
                        a(1) = code
                        a(2) = Memo
                        a(3) = tousibunri
                        a(4) = zan
                        a(5) = seido
                        a(6) = ukeoi
                        a(7) = ""
                        a(8) = yakujyo
                        num = num + 1
                        If num > 1 Then Plist = Plist & vbCrLf
                        For j = 1 To 8
                            Plist = Plist & a(j) & vbTab
                        Next j
                    End If
                Next i
Loop2:
                ' FindTagByText sets stat, so only a match from this search leads to another page.
                TagNo = 0
                Await FindTagByText("a", "次へ ＞", 1)
                ' A found "次へ ＞" link leads to the next page, which is parsed again from Loop1.
                If stat = 1 Then
                    Await DispatchByText("a", "次へ ＞", 1)
                    Await EdgeComplete(確認文, 0, 0)

                    System.Threading.Thread.Sleep(m_option_sleep)
                    GoTo Loop1
                End If

                ' Leaves after the last page.
                Exit While
            End While

        Catch sa As Exception
            DebugPrint("ClassMonexE::GetPositionList R:008", "Log.txt")
            ' Any exception sets ReturnCd to 8 and takes mess from HandleOrderException. result is
            ' left unchanged.
            ReturnCd = 8
            mess = HandleOrderException("GetPositionListT", "建玉取得", sa, False, True)
        End Try

        DebugPrint("ClassMonexE::GetPositionList R:009", "Log.txt")
        ' Lies outside the Try, so it runs after success, early exits and exceptions alike.
        FinishSW = 1

    End Function
End Class
