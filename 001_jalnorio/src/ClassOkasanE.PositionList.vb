' Reads the account's current holdings from the broker's web trading site by driving a WebView2
' control, and returns them as text in Plist. GetPositionListT first makes sure a logged-in
' session exists, either by logging in or by reusing a page already on the trading site. It then
' opens three sell or repayment order screens in turn and scrapes each one's holdings table page
' by page. Every table row becomes one tab-separated line in Plist. Failures end the run early
' through FuncEnd with result -2 or ReturnCd 8, and FinishSW is set to 1 on every exit. With
' Option Compare Text, string = and <> tests such as mess <> "成功" compare as text rather than as
' binary.
Option Compare Text

Imports System.Threading
Imports System.Threading.Tasks
Imports Microsoft.Web.WebView2.Core
Imports System.Text.RegularExpressions


Partial Public Class ClassOkasanE
    Inherits ClassBase
    Implements IClassOkasanE

    ''' <summary>
    ''' Builds Plist as lines joined by vbCrLf, each holding eight fields from lbl(1) to lbl(8) with
    ''' a tab after every field. lbl(7) is never assigned, so the seventh field is always empty, and
    ''' each line ends in a tab.
    ''' </summary>
    Async Function GetPositionListT() As Task

        Dim I As Integer, J As Integer
        ' GetTableCells fills these 1001 x 21 grids and sets max_row, and the same arrays are
        ' reused for every screen and page.
        Dim tables(1000, 20) As String
        Dim tableorg(1000, 20) As String
        Dim max_row As Integer
        Dim lbl(8) As String

        Call DebugPrint("ClassOkasanE::GetPositionList R:000", "Log.txt")

        Dim co As Integer
        ' count runs across all three screens and all their pages, so the vbCrLf separator is
        ' written only before the second and later rows.
        Dim count As Integer

        ' mess and Plist are cleared here so that text from an earlier call is never read as this
        ' call's outcome.
        mess = ""
        Plist = ""

        Try
            'ログイン画面操作
            If AssignForm("岡三", m_userid, m_pass, m_meigi, Me) Then
                Await InitializeAsync()
            End If

            ' A hidden form means no usable session, so a fresh login is done. A visible form is
            ' reused when its page is already on the trading site.
            If Form.Visible = False Then
                Call DebugPrint("ClassOkasanE::GetPositionListT R:001", "Log.txt")
                Await LoginT()
                ' As the messages below show, 8 is failure and 9 is timeout. Either one, like any
                ' other failed login (another code, or a failure text left in mess), ends the run
                ' with result -2.
                If ReturnCd = 8 Then
                    result = -2
                    GoTo FuncEnd
                End If
                ' Or evaluates both sides, so a run fails when the code is not 1 or when mess is
                ' not exactly "成功", even if the code is 1.
                If ReturnCd <> 1 Or mess <> "成功" Then
                    result = -2
                    GoTo FuncEnd
                End If
                ' Thread.Sleep blocks the calling thread for the configured pause rather than
                ' yielding as an Await would.
                Thread.Sleep(m_option_sleep)
            Else

                Call DebugPrint("ClassOkasanE::GetPositionListT R:002", "Log.txt")
                ' On a live trading page, the 取引 link is clicked and the code waits for the 現物買注文
                ' screen before moving to the sell screens.
                If InStr(view2.CoreWebView2.Source, "https://trading.okasan-online.co.jp/web/") > 0 Then
                    Await view2.ExecuteScriptAsync("document.querySelector('a[title=""取引""]').click();")
                    Await EdgeComplete("現物買注文", 0, 0)
                    Thread.Sleep(m_option_sleep)
                Else
                    Await LoginT()
                    If ReturnCd = 8 Then
                        result = -2
                        GoTo FuncEnd
                    End If
                    If ReturnCd <> 1 Or mess <> "成功" Then
                        result = -2
                        GoTo FuncEnd
                    End If
                    Thread.Sleep(m_option_sleep)
                End If
            End If
            '売建
            For co = 0 To 2
                Call DebugPrint("ClassOkasanE::GetPositionList R:003", "Log.txt")
                If co = 0 Then
                    Await view2.ExecuteScriptAsync("e=document.querySelector('a[title=""現物売り""]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await EdgeComplete("現物売注文", 0, 0)
                    Thread.Sleep(m_option_sleep)
                    If ReturnCd = 8 Then
                        result = -2
                        mess = "失敗(現物売注文画面表示)"
                        GoTo FuncEnd
                    End If
                    If ReturnCd = 9 Then
                        result = -2
                        mess = "TimeOut(現物売注文画面表示)"
                        GoTo FuncEnd
                    End If
                ElseIf co = 1 Then
                    Call DebugPrint("ClassOkasanE::GetPositionList R:0031", "Log.txt")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('a[title=""単元未満株売り""]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await EdgeComplete("単元未満株売注文", 0, 0)
                    Thread.Sleep(m_option_sleep)
                    If ReturnCd = 8 Then
                        result = -2
                        mess = "失敗(単元未満株売注文画面表示)"
                        GoTo FuncEnd
                    End If
                    If ReturnCd = 9 Then
                        result = -2
                        mess = "TimeOut(単元未満株売注文画面表示)"
                        GoTo FuncEnd
                    End If
                Else
                    Call DebugPrint("ClassOkasanE::GetPositionList R:004", "Log.txt")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('a[title=""信用返済・現引・現渡""]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await EdgeComplete("信用返済・現引・現渡注文", 0, 0)
                    Thread.Sleep(m_option_sleep)
                    If ReturnCd = 8 Then
                        result = -2
                        mess = "失敗(信用返済・現引・現渡画面表示)"
                        GoTo FuncEnd
                    End If
                    If ReturnCd = 9 Then
                        result = -2
                        mess = "TimeOut(信用返済・現引・現渡画面表示)"
                        GoTo FuncEnd
                    End If
                End If

' This is the re-entry point for each further page of the same screen, reached from the 次へ check
' below.
NEXT_PAGE:
                If co = 0 Then
                    html = Await view2.CoreWebView2.ExecuteScriptAsync("document.getElementsByClassName('tbl_dataOutputloop_02')[0].outerHTML;")
                    ' When the script yields "null", no table is parsed and control jumps to
                    ' NODATA_SKIP, which goes on to the next screen.
                    If html = "null" Then
                        GoTo NODATA_SKIP
                    End If

                    TableHTML = ConvHTML(html)
                    TableHTML = RemoveNestTable(TableHTML)
                    GetTableCells(TableHTML, tables, tableorg, max_row)

                    Call DebugPrint("ClassOkasanE::GetPositionList R:005", "Log.txt")
                    ' Rows 0 and 1 and the row at max_row are not read here, while the margin
                    ' table below reads through max_row.
                    For I = 2 To max_row - 1
                        ' lbl(1) and lbl(3) both come from column 1, cut at different markers by
                        ' cutoff.
                        lbl(1) = cutoff(Replace(tables(I, 1), " ", ""), "", "?", 1)
                        lbl(2) = ""
                        lbl(3) = cutoff(Replace(tables(I, 1), " ", ""), "??", "?", 1)
                        lbl(4) = Replace(tables(I, 2), " ", "")
                        ' Cash and odd-lot rows have no side column, so category and side are
                        ' written as fixed values.
                        lbl(5) = "現物"
                        lbl(6) = "買建"
                        lbl(8) = cutoff(Replace(tables(I, 4), " ", ""), "", "?", 1)
                        count = count + 1
                        If count > 1 Then
                            Plist = Plist & vbCrLf
                        End If
                        For J = 1 To 8
                            Plist = Plist & lbl(J) & vbTab
                        Next J
                    Next I
                ElseIf co = 1 Then
                    html = Await view2.CoreWebView2.ExecuteScriptAsync("document.getElementsByClassName('tbl_dataOutputloop_02')[0].outerHTML;")
                    If html = "null" Then
                        GoTo NODATA_SKIP
                    End If

                    TableHTML = ConvHTML(html)
                    TableHTML = RemoveNestTable(TableHTML)
                    GetTableCells(TableHTML, tables, tableorg, max_row)

                    Call DebugPrint("ClassOkasanE::GetPositionList R:005", "Log.txt")
                    For I = 2 To max_row - 1
                        lbl(1) = cutoff(Replace(tables(I, 1), " ", ""), "", "?", 1)
                        lbl(2) = ""
                        lbl(3) = cutoff(Replace(tables(I, 1), " ", ""), "??", "?", 1)
                        lbl(4) = Replace(tables(I, 2), " ", "")
                        lbl(5) = "単元未満株"
                        lbl(6) = "買建"
                        lbl(8) = cutoff(Replace(tables(I, 4), " ", ""), "", "?", 1)
                        count = count + 1
                        If count > 1 Then
                            Plist = Plist & vbCrLf
                        End If
                        For J = 1 To 8
                            Plist = Plist & lbl(J) & vbTab
                        Next J
                    Next I
                Else

                    ' The margin table is found by its container id rather than by class name.
                    html = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('div#TrdStkMgnLstSummaryRes_block>table').outerHTML;")
                    If html = "null" Then
                        GoTo NODATA_SKIP
                    End If

                    TableHTML = ConvHTML(html)
                    TableHTML = RemoveNestTable(TableHTML)
                    GetTableCells(TableHTML, tables, tableorg, max_row)

                    ' These hold the code, name and side of the last row written, so that
                    ' continuation rows can inherit them.
                    Dim prevCode As String = ""
                    Dim prevName As String = ""
                    Dim prevSide As String = ""

                    For I = 2 To max_row
                        lbl(1) = cutoff(Replace(tables(I, 1), " ", ""), "", "?", 1)
                        ' A row counts as a new holding when column 1 starts with four characters:
                        ' a digit followed by three digits or letters, in either case. For
                        ' example, "7203" and "130a" match. A row whose column 1 matches neither
                        ' is a continuation row, and it takes its code, name and side from the row
                        ' before it.
                        If Regex.IsMatch(lbl(1), "\A[0-9][0-9A-Z]{3}\z", RegexOptions.IgnoreCase) Then
                            lbl(2) = cutoff(Replace(tables(I, 2), " ", ""), "", "?", 1)
                            lbl(3) = cutoff(Replace(tables(I, 1), " ", ""), "??", "?", 1)
                            lbl(4) = Trim(tables(I, 4))
                            lbl(5) = cutoff(Replace(tables(I, 2), " ", ""), "?", "", 1)
                            ' The side is taken from column 1 by two successive cutoff passes.
                            lbl(6) = cutoff(cutoff(Replace(tables(I, 1), " ", ""), "??", "", 1), "??", "", 1)
                            lbl(8) = cutoff(Replace(tables(I, 5), " ", ""), "", "?", 1)
                        Else
                            lbl(1) = prevCode
                            lbl(2) = cutoff(Replace(tables(I, 2), " ", ""), "", "?", 1)
                            lbl(3) = prevName
                            lbl(4) = Trim(tables(I, 4))
                            lbl(5) = cutoff(Replace(tables(I, 2), " ", ""), "?", "", 1)
                            lbl(6) = prevSide
                            lbl(8) = cutoff(Replace(tables(I, 5), " ", ""), "", "?", 1)
                        End If
                        count = count + 1
                        If count > 1 Then
                            Plist = Plist & vbCrLf
                        End If
                        For J = 1 To 8
                            Plist = Plist & lbl(J) & vbTab
                        Next J

                        ' These are updated after every row, so a run of several continuation rows
                        ' all inherit from the last matching row.
                        prevCode = lbl(1)
                        prevName = lbl(3)
                        prevSide = lbl(6)

                    Next I
                End If

                Call DebugPrint("ClassOkasanE::GetPositionList R:006", "Log.txt")

                ' js is a shared builder, so it is emptied before the page-advance script is
                ' composed.
                js.Length = 0
                ' The script clicks the first link whose text is 次へ and evaluates to its index in
                ' document.links, or to -1 when no such link exists.
                js.AppendLine("var ino=-1")
                js.AppendLine("for (let i = 0; i < document.links.length; i++)")
                js.AppendLine("{")
                js.AppendLine("  str=document.links[i].innerText")
                js.AppendLine("  if(str=='次へ') {")
                js.AppendLine("    document.links[i].click();")
                js.AppendLine("    ino=i;")
                js.AppendLine("    break;")
                js.AppendLine("  }")
                js.AppendLine("}")
                js.AppendLine("ino;")
                Dim anstext As String
                anstext = Await view2.ExecuteScriptAsync(js.ToString)
                ' ExecuteScriptAsync returns the index as JSON text, for example "3", which CInt
                ' turns into 3. Any value other than -1 means a next page was opened. The code
                ' then waits for the same screen title and parses again, still adding to Plist and
                ' count.
                If Not CInt(anstext) = -1 Then
                    Await EdgeComplete(If(co = 0, "現物売注文", If(co = 1, "単元未満株売注文", "信用返済・現引・現渡注文")), 0, 0)
                    Thread.Sleep(m_option_sleep)
                    GoTo NEXT_PAGE
                End If
' This label is reached after the last page of a screen or when that screen has no table, and it
' moves on to the next co.
NODATA_SKIP:
            Next co

        Catch ex As Exception
            Call DebugPrint("ClassOkasanE::GetPositionList R:007", "Log.txt")
            ' A caught exception sets ReturnCd to 8 but leaves result unchanged. mess is built by
            ' HandleOrderException, and control then falls through to FuncEnd.
            ReturnCd = 8
            mess = HandleOrderException("GetPositionListT", "建玉取得", ex, False, True)
        End Try

FuncEnd:
        Call DebugPrint("ClassOkasanE::GetPositionList R:008", "Log.txt")
        ' FinishSW is set to 1 after success, a login or screen failure, or a caught exception
        ' alike.
        FinishSW = 1

    End Function

End Class
