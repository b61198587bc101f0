' Collects the account's stock holdings and margin positions from the brokerage site shown in a
' WebView2 control and writes them into Plist as tab-separated records. The method first reuses an
' already logged-in page or calls LoginT, then loops twice: pass 0 opens the sell-order holdings
' page and scrapes its cash and odd-lot tables, and pass 1 opens the margin positions page,
' reading rows through GetSmbcShinyoPositionListByDom or, failing that, an HTML table fallback.
' After each page it reads the "total / shown" counters and, while rows remain, moves to the next
' page by editing pageNo and jumping back to the parse step. Failures set result and mess and jump
' to the common exit, which always sets FinishSW.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports Microsoft.Web.WebView2.Core
Imports TR = System.Text.RegularExpressions
Imports System.Threading.Tasks

Partial Public Class ClassSmbcE
    Inherits ClassBase

    ''' <summary>
    ''' Results go through class state rather than a return value: Plist receives the records, mess
    ''' the error text, result a failure code, and FinishSW is set to 1 on every exit path,
    ''' including the exception path.
    ''' </summary>
    Public Async Function GetPositionListT() As Task
        ' 全銘柄の保有株式を取得 手動発注可
        Dim AreaNaviflg As Integer
        ' m_tableMax is the last filled row of m_table after GetTableCells; parsing starts at row
        ' 2, so row 1 is treated as the header.
        Dim m_tableMax As Integer
        Dim m_count As Integer
        Dim errskipF As Integer
        Dim SpanOk As Integer
        ' TotalCountInfo and PageDisplayRows hold the "N items" total and the last row number
        ' shown on the current page; paging continues only while the total is larger.
        Dim TotalCountInfo As Integer
        Dim PageDisplayRows As Integer
        ' m_table and m_table_nm are reused for every table parsed, so each GetTableCells call
        ' replaces the previous table's cells.
        Dim m_table(1000, 20) As String
        Dim m_table_nm(1000, 20) As String
        ' m_data is indexed 1 to 8 and forms one output record: code, market, name, quantity,
        ' kind, side, an index 7 that is never assigned here and so adds an empty column, then
        ' value.
        Dim m_data(8) As String
        DebugPrint("ClassSmbcE::GetPositionList R:000", "Log.txt")
        mess = ""
        ' Plist is cleared once and then appended to across both passes and all pages; m_count
        ' counts the records across all of them, so a CRLF goes before every record except the
        ' very first.
        Plist = ""
        Try
            ' The browser form is initialized only when AssignForm reports that it needs setting
            ' up; otherwise the existing view2 session is reused.
            If AssignForm("SMBC", m_userid, m_pass, m_meigi, Me) Then
                Await InitializeAsync()
            End If
            If Form.Visible Then
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                Dim url As String = view2.CoreWebView2.Source
                ' A visible page that is on the trade site and does not show the customer login
                ' text counts as an existing session, so login can be skipped.
                If (InStr(Me.html, "お客様ログイン", CompareMethod.Text) = 0) And (InStr(url, "https://trade.smbcnikko.co.jp/", CompareMethod.Text) > 0) Then
                    AreaNaviflg = 1
                End If
            End If
            If AreaNaviflg = 1 Then
                DebugPrint("ClassSmbcE::OrderAllCancelT R:0001", "Log.txt")
                ' The element holding the trading image is clicked by dispatching a synthetic
                ' MouseEvent to its parent, because the image itself is not the clickable element.
                Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""お取引""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
                ' If the click did not land on the trading guide URL, the session is treated as
                ' invalid and the flag is reset so that the login step below runs.
                If InStr(view2.CoreWebView2.Source, "syohin/torihikiguide", CompareMethod.Text) = 0 Then
                    AreaNaviflg = 0
                End If
            End If
            ' ReturnCd is set by LoginT; both 8 and 9 end the run with result -2 and no records.
            If AreaNaviflg = 0 Then
                DebugPrint("ClassSmbcE::OrderAllCancelT R:002", "Log.txt")
                Await LoginT()
                ' In the paging branches below, the messages label 9 as a timeout and return
                ' result 0, while 8 returns -2; this login check gives -2 for both.
                If ReturnCd = 8 Then
                    result = -2
                    GoTo step10
                ElseIf ReturnCd = 9 Then
                    result = -2
                    GoTo step10
                End If
                Await Sleep(m_option_sleep)
            End If
            ' RetStep 0 handles the sell-order holdings page and RetStep 1 the margin positions
            ' page; each pass first returns to the trading menu so that it starts from the same
            ' page.
            For RetStep As Integer = 0 To 1
                Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""お取引""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
                If RetStep = 0 Then
                    DebugPrint("ClassSmbcE::GetPositionList R:003", "Log.txt")
                    ' The link is found by its text ("sell order"), and the wait is for the
                    ' account balance text that appears on the holdings page.
                    Await DispatchByText("a", "売り注文", 1)
                    Await EdgeComplete("口座残高", 0, 0)
                    Await Sleep(m_option_sleep)
                    If ReturnCd = 8 Then
                        result = -2
                        mess = "失敗(保有株式一覧画面表示)"
                        GoTo step10
                    ElseIf ReturnCd = 9 Then
                        result = 0
                        mess = "失敗(保有株式一覧画面表示Timeout)"
                        GoTo step10
                    End If
                Else
                    DebugPrint("ClassSmbcE::GetPositionList R:004", "Log.txt")
                    ' A False result always ends the run, and ReturnCd only chooses the message;
                    ' any code other than 8 or 9 falls through to the generic -2 failure.
                    If Await NavigateToShinyoTategyokuPage() = False Then
                        If ReturnCd = 8 Then
                            result = -2
                            mess = "失敗(返済注文画面表示)"
                            GoTo step10
                        ElseIf ReturnCd = 9 Then
                            result = 0
                            mess = "失敗(返済注文画面表示Timeout)"
                            GoTo step10
                        End If
                        result = -2
                        mess = "失敗(返済注文画面表示)"
                        GoTo step10
                    End If
                End If
' Paging returns here through GoTo step2 with RetStep unchanged, so every further page is parsed
' by the same branch as the first.
step2:
                DebugPrint("ClassSmbcE::GetPositionList R:005", "Log.txt")
                If RetStep = 0 Then
                    Dim i, spos, epos As Integer
                    Try
                        ' ExecuteScriptAsync returns a JSON-encoded string, so the body HTML is
                        ' passed through ConvHTML before any text search.
                        html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;"))
                        ' This removes literal backslash-t sequences (two characters, since VB
                        ' strings have no escapes) that remain from the JSON-encoded text.
                        html = Replace(html, "\t", "")
                        ' 国内株式
                        i = InStr(html, "<h2>国内株式</h2>", CompareMethod.Text)
                        If i > 0 Then
                            ' The header cell "銘柄名" is searched with three markup variants (full
                            ' th, quoted class, unquoted class), and the first table after the
                            ' heading is the last resort.
                            spos = InStr(i, html, "<th class=""th07_5""><span class=""txt_01_2"">銘柄名</span></th>", CompareMethod.Text)
                            If spos = 0 Then
                                spos = InStr(i, html, "<span class=""txt_01_2"">銘柄名</span>", CompareMethod.Text)
                            End If
                            If spos = 0 Then
                                spos = InStr(i, html, "<span class=txt_01_2>銘柄名</span>", CompareMethod.Text)
                            End If
                            If spos = 0 Then
                                spos = InStr(i, html, "<table", CompareMethod.Text)
                            End If
                            If spos > 0 Then
                                ' InStrRev from the header position finds the enclosing <table>,
                                ' and InStr finds the first </table> after it; nested tables would
                                ' cut the slice short.
                                i = InStrRev(html, "<table", spos, CompareMethod.Text)
                                epos = InStr(i, html, "</table>", CompareMethod.Text)
                                If i > 0 And epos > 0 Then
                                    ' Adding 7 moves epos from the first character of "</table>"
                                    ' (8 characters) to its last, so the Mid slice includes the
                                    ' whole closing tag.
                                    epos = epos + 7
                                    TableHTML = Mid(html, i, epos - i + 1)
                                    ' GetTableCells receives arrays and the row count variable,
                                    ' and the loop that follows relies on it filling m_table and
                                    ' setting m_tableMax.
                                    Call GetTableCells(TableHTML, m_table, m_table_nm, m_tableMax)
                                    ' Column 1 holds the name and code, column 4 the share count
                                    ' and column 5 the valuation, all of which are read below.
                                    For ix As Integer = 2 To m_tableMax
                                        Dim str As String = m_table(ix, 1)
                                        ' The code must sit in full-width brackets and be four
                                        ' characters, a digit then digits or letters. For example
                                        ' "ABC（130a）" gives "130A" after ToUpperInvariant;
                                        ' IgnoreCase lets lowercase letters match.
                                        Dim bracketMatch As TR.Match = TR.Regex.Match(str, "（\s*([0-9][0-9A-Z]{3})\s*）", TR.RegexOptions.IgnoreCase)
                                        If bracketMatch.Success Then
                                            m_data(1) = bracketMatch.Groups(1).Value.ToUpperInvariant()
                                        Else
                                            m_data(1) = ""
                                        End If
                                        m_data(2) = ""
                                        str = Replace(str, vbCr, "")
                                        ' Only the first line of the cell is kept as the name, and
                                        ' the matched bracket code is then removed from it.
                                        Dim nlPos As Integer = InStr(str, vbLf)
                                        If nlPos > 0 Then
                                            str = Left(str, nlPos - 1)
                                        End If
                                        If bracketMatch.Success Then
                                            str = Replace(str, bracketMatch.Value, "")
                                        End If
GetTableX1:
                                        ' Trailing bracketed notes (either bracket width) are
                                        ' stripped one at a time until none remain. For example
                                        ' "ABC (X)（Y）" becomes "ABC (X)" and then "ABC".
                                        If TR.Regex.IsMatch(str, "\s*[（(][^（）()]*[）)]\s*$") Then
                                            str = TR.Regex.Replace(str, "\s*[（(][^（）()]*[）)]\s*$", "")
                                            GoTo GetTableX1
                                        End If
                                        m_data(3) = Trim(str)
                                        ' The quantity "1,000株" becomes "1000"; a non-numeric
                                        ' result makes the row fail the IsNumeric check below.
                                        m_data(4) = Replace(Replace(Trim(m_table(ix, 4)), ",", ""), "株", "")
                                        m_data(5) = "現物"
                                        m_data(6) = "買建"
                                        ' The valuation is taken from the first line of column 5
                                        ' with commas, "円" and "?" removed, so "12,345円" gives
                                        ' "12345" and "---" gives an empty value.
                                        Dim valueText As String = Replace(m_table(ix, 5), vbCr, "")
                                        nlPos = InStr(valueText, vbLf)
                                        If nlPos > 0 Then
                                            valueText = Left(valueText, nlPos - 1)
                                        End If
                                        valueText = Replace(Replace(Replace(Trim(valueText), ",", ""), "円", ""), "?", "")
                                        If valueText = "---" Then
                                            valueText = ""
                                        End If
                                        m_data(8) = valueText
                                        ' A row is kept only with a bracket code, a non-empty name
                                        ' and a non-zero numeric quantity, which drops header and
                                        ' total rows. CInt overflows beyond Integer range, and the
                                        ' exception is caught by the errskip1 handler.
                                        If bracketMatch.Success And m_data(3) <> "" And IsNumeric(m_data(4)) Then
                                            If CInt(m_data(4)) <> 0 Then
                                                m_count = m_count + 1
                                                ' Each field is followed by a tab, so a record ends
                                                ' with a trailing tab before the CRLF separator.
                                                If m_count > 1 Then
                                                    Plist = Plist & vbCrLf
                                                End If
                                                For ij As Integer = 1 To 8
                                                    Plist = Plist & m_data(ij) & vbTab
                                                Next
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                        ' The fixed-amount/share-count section is parsed with the same steps as
                        ' the domestic table; only the kind field differs.
                        i = InStr(html, "<h2>金額・株数指定取引</h2>", CompareMethod.Text)
                        If i > 0 Then
                            spos = InStr(i, html, "<th class=""th07_5""><span class=""txt_01_2"">銘柄名</span></th>", CompareMethod.Text)
                            If spos = 0 Then
                                spos = InStr(i, html, "<span class=""txt_01_2"">銘柄名</span>", CompareMethod.Text)
                            End If
                            If spos = 0 Then
                                spos = InStr(i, html, "<span class=txt_01_2>銘柄名</span>", CompareMethod.Text)
                            End If
                            If spos = 0 Then
                                spos = InStr(i, html, "<table", CompareMethod.Text)
                            End If
                            If spos > 0 Then
                                i = InStrRev(html, "<table", spos, CompareMethod.Text)
                                epos = InStr(i, html, "</table>", CompareMethod.Text)
                                If i > 0 And epos > 0 Then
                                    epos = epos + 7
                                    TableHTML = Mid(html, i, epos - i + 1)
                                    Call GetTableCells(TableHTML, m_table, m_table_nm, m_tableMax)
                                    For ix As Integer = 2 To m_tableMax
                                        Dim str As String = m_table(ix, 1)
                                        Dim bracketMatch As TR.Match = TR.Regex.Match(str, "（\s*([0-9][0-9A-Z]{3})\s*）", TR.RegexOptions.IgnoreCase)
                                        If bracketMatch.Success Then
                                            m_data(1) = bracketMatch.Groups(1).Value.ToUpperInvariant()
                                        Else
                                            m_data(1) = ""
                                        End If
                                        m_data(2) = ""
                                        str = Replace(str, vbCr, "")
                                        Dim nlPos As Integer = InStr(str, vbLf)
                                        If nlPos > 0 Then
                                            str = Left(str, nlPos - 1)
                                        End If
                                        If bracketMatch.Success Then
                                            str = Replace(str, bracketMatch.Value, "")
                                        End If
GetTableX3:
                                        If TR.Regex.IsMatch(str, "\s*[（(][^（）()]*[）)]\s*$") Then
                                            str = TR.Regex.Replace(str, "\s*[（(][^（）()]*[）)]\s*$", "")
                                            GoTo GetTableX3
                                        End If
                                        m_data(3) = Trim(str)
                                        m_data(4) = Replace(Replace(Trim(m_table(ix, 4)), ",", ""), "株", "")
                                        ' The kind "単元未満株" (odd-lot shares) marks these rows apart
                                        ' from the "現物" rows of the domestic table.
                                        m_data(5) = "単元未満株"
                                        m_data(6) = "買建"
                                        Dim valueText3 As String = Replace(m_table(ix, 5), vbCr, "")
                                        nlPos = InStr(valueText3, vbLf)
                                        If nlPos > 0 Then
                                            valueText3 = Left(valueText3, nlPos - 1)
                                        End If
                                        valueText3 = Replace(Replace(Replace(Trim(valueText3), ",", ""), "円", ""), "?", "")
                                        If valueText3 = "---" Then
                                            valueText3 = ""
                                        End If
                                        m_data(8) = valueText3
                                        ' Any exception in this pass-0 parsing is logged and
                                        ' swallowed, so records added before it stay in Plist and
                                        ' the run goes on to the page counters.
                                        If bracketMatch.Success And m_data(3) <> "" And IsNumeric(m_data(4)) Then
                                            If CInt(m_data(4)) <> 0 Then
                                                m_count = m_count + 1
                                                If m_count > 1 Then
                                                    Plist = Plist & vbCrLf
                                                End If
                                                For ij As Integer = 1 To 8
                                                    Plist = Plist & m_data(ij) & vbTab
                                                Next
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        DebugPrint("ClassSmbcE::GetPositionList R:005-errskip1", "Log.txt")
                    End Try
                Else
                    Dim ms As String
                    Try
                        html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;"))

                        ' The "currently no positions" message sets errskipF, which allows an
                        ' empty margin result without raising the read error below.
                        If InStr(html, "現在、", CompareMethod.Text) > 0 And InStr(html, "建玉はございません", CompareMethod.Text) > 0 Then
                            errskipF = 1
                        End If
                        ' safetyCount records m_count before this page, so the check at the end
                        ' can tell whether the page added any rows.
                        Dim safetyCount As Integer = m_count
                        ' The DOM reader returns lines in the record format; any CR is removed so
                        ' that splitting on LF yields clean lines.
                        ms = Await GetSmbcShinyoPositionListByDom()
                        ms = Replace(ms, vbCr, "")
                        If ms <> "" Then
                            DebugPrint("ClassSmbcE::GetPositionList R:005-dom", "Log.txt")
                            ' Blank lines are skipped, and each remaining line is appended as it
                            ' is, with one trailing tab.
                            Dim lnsx As Object = Split(ms, vbLf)
                            For Each aline As String In lnsx
                                If Trim(aline) <> "" Then
                                    m_count = m_count + 1
                                    If m_count > 1 Then
                                        Plist = Plist & vbCrLf
                                    End If
                                    ' These lines are not split into fields or filtered here,
                                    ' unlike the rows from the HTML fallback.
                                    Plist = Plist & aline & vbTab
                                End If
                            Next
                        Else
                            DebugPrint("ClassSmbcE::GetPositionList R:005-dom-fallback", "Log.txt")
                            ' DOM行取得不能時は従来のHTML解析へ移行する
                            Dim fallbackStart As Integer = InStr(html, "<span class=""txt_01_2_own"">コード／市場", CompareMethod.Text)
                            If fallbackStart = 0 Then
                                fallbackStart = InStr(html, "<span class=txt_01_2_own>コード／市場", CompareMethod.Text)
                            End If
                            If fallbackStart = 0 Then
                                fallbackStart = InStr(html, "<span class=""txt_01_2_own"">コード/市場", CompareMethod.Text)
                            End If
                            If fallbackStart = 0 Then
                                fallbackStart = InStr(html, "<span class=txt_01_2_own>コード/市場", CompareMethod.Text)
                            End If
                            If fallbackStart > 0 Then
                                ' The enclosing table is sliced in the same way as the pass-0
                                ' tables, with 7 added so that the closing tag is included.
                                Dim tableStart As Integer = InStrRev(html, "<table", fallbackStart, CompareMethod.Text)
                                Dim tableEnd As Integer = InStr(tableStart, html, "</table>", CompareMethod.Text)
                                If tableStart > 0 And tableEnd > 0 Then
                                    tableEnd = tableEnd + 7
                                    TableHTML = Mid(html, tableStart, tableEnd - tableStart + 1)
                                    Call GetTableCells(TableHTML, m_table, m_table_nm, m_tableMax)
                                    For ix As Integer = 2 To m_tableMax
                                        Dim strX As String = m_table(ix, 1)
                                        ' The code is first looked for inside brackets of either
                                        ' width; if that fails, a bare four-character code bounded
                                        ' by start, whitespace, a bracket or a slash is accepted.
                                        Dim codeMatch2 As TR.Match = TR.Regex.Match(strX, "[（(]\s*([0-9][0-9A-Z]{3})\s*[)）]", TR.RegexOptions.IgnoreCase)
                                        If Not codeMatch2.Success Then
                                            codeMatch2 = TR.Regex.Match(strX, "(?:^|[\s（(])([0-9][0-9A-Z]{3})(?=$|[\s／/）)])", TR.RegexOptions.IgnoreCase)
                                        End If
                                        If codeMatch2.Success Then
                                            m_data(1) = codeMatch2.Groups(1).Value.ToUpperInvariant()
                                        Else
                                            m_data(1) = ""
                                        End If
                                        Dim strXz As String = Replace(strX, vbCr, "")
                                        Dim nlPos3 As Integer = InStr(strXz, vbLf)
                                        If nlPos3 > 0 Then
                                            strXz = Left(strXz, nlPos3 - 1)
                                        End If
                                        ' The market is the text after the first slash on the
                                        ' first line, with "証" added when missing. For example
                                        ' "1301/東" gives "東証" and "1301/東証" stays "東証".
                                        Dim sep As Integer = InStr(strXz, "/")
                                        If sep = 0 Then
                                            sep = InStr(strXz, "／")
                                        End If
                                        If sep > 0 Then
                                            Dim after As String = Trim(Mid(strXz, sep + 1))
                                            If after <> "" Then
                                                If InStr(after, "証", CompareMethod.Text) > 0 Then
                                                    m_data(2) = after
                                                Else
                                                    m_data(2) = after + "証"
                                                End If
                                            Else
                                                m_data(2) = ""
                                            End If
                                        Else
                                            m_data(2) = ""
                                        End If
                                        strX = Replace(strX, vbCr, "")
                                        ' For a multi-line cell the last line is taken as the
                                        ' name; a single-line cell instead has the matched code
                                        ' removed, and trailing bracket notes are then stripped as
                                        ' before.
                                        Dim lastLine As Integer = InStrRev(strX, vbLf)
                                        If lastLine > 0 Then
                                            strX = Mid(strX, lastLine + 1)
                                        Else
                                            If codeMatch2.Success Then
                                                strX = Replace(strX, codeMatch2.Value, "")
                                            End If
                                        End If
GetTableX2:
                                        If TR.Regex.IsMatch(strX, "\s*[（(][^（）()]*[）)]\s*$") Then
                                            strX = TR.Regex.Replace(strX, "\s*[（(][^（）()]*[）)]\s*$", "")
                                            GoTo GetTableX2
                                        End If
                                        m_data(3) = Trim(strX)
                                        ' The quantity comes from column 6 and keeps only digits
                                        ' and minus signs, so "1,000株" gives "1000".
                                        Dim str_qty As String = Replace(m_table(ix, 6), vbCr, "")
                                        nlPos3 = InStr(str_qty, vbLf)
                                        If nlPos3 > 0 Then
                                            str_qty = Left(str_qty, nlPos3 - 1)
                                        End If
                                        str_qty = TR.Regex.Replace(str_qty, "[^0-9\-]", "")
                                        m_data(4) = str_qty
                                        Dim str5 As String = Trim(m_table(ix, 4))
                                        Dim str5_res As String
                                        ' The margin type becomes "制度" or "無期限"; any text
                                        ' containing "無" maps to "無期限", and other text is kept
                                        ' unchanged.
                                        If InStr(str5, "制度", CompareMethod.Text) > 0 Then
                                            str5_res = "制度"
                                        ElseIf InStr(str5, "無期限", CompareMethod.Text) > 0 Or InStr(str5, "無", CompareMethod.Text) > 0 Then
                                            str5_res = "無期限"
                                        Else
                                            str5_res = str5
                                        End If
                                        m_data(5) = str5_res
                                        ' The side comes from column 2: "売" gives 売建 (short) and
                                        ' "買" gives 買建 (long); otherwise the last character plus
                                        ' "建" is used, and such rows are dropped by the filter
                                        ' below.
                                        Dim str6 As String = Trim(m_table(ix, 2))
                                        If InStr(str6, "売", CompareMethod.Text) > 0 Then
                                            m_data(6) = "売建"
                                        ElseIf InStr(str6, "買", CompareMethod.Text) > 0 Then
                                            m_data(6) = "買建"
                                        Else
                                            If str6 <> "" Then
                                                m_data(6) = Right(str6, 1) + "建"
                                            Else
                                                m_data(6) = ""
                                            End If
                                        End If
                                        ' The valuation is column 7, first line, cleaned like pass
                                        ' 0 and then reduced to digits, dot and minus, so
                                        ' "-1,234.5円" gives "-1234.5".
                                        Dim str7 As String = Replace(m_table(ix, 7), vbCr, "")
                                        nlPos3 = InStr(str7, vbLf)
                                        If nlPos3 > 0 Then
                                            str7 = Left(str7, nlPos3 - 1)
                                        End If
                                        str7 = Replace(Replace(Replace(Trim(str7), ",", ""), "円", ""), "?", "")
                                        If str7 = "---" Then
                                            str7 = ""
                                        End If
                                        If str7 <> "" Then
                                            str7 = TR.Regex.Replace(str7, "[^0-9\.\-]", "")
                                        End If
                                        m_data(8) = str7
                                        If codeMatch2.Success And m_data(3) <> "" And IsNumeric(m_data(4)) Then
                                            ' Only rows with a positive quantity and a long or
                                            ' short side are written, so zero or negative
                                            ' quantities are skipped.
                                            If CInt(m_data(4)) > 0 And (m_data(6) = "買建" Or m_data(6) = "売建") Then
                                                m_count = m_count + 1
                                                If m_count > 1 Then
                                                    Plist = Plist & vbCrLf
                                                End If
                                                For ij As Integer = 1 To 8
                                                    Plist = Plist & m_data(ij) & vbTab
                                                Next
                                            End If
                                        End If
                                    Next
                                End If
                            ElseIf errskipF <> 1 Then
                                DebugPrint("ClassSmbcE::GetPositionList R:005-errskip2", "Log.txt")
                            End If
                        End If
                        ' No new rows and no "no positions" message means the page could not be
                        ' read; the exception is rethrown to the outer handler, which sets
                        ' ReturnCd 8.
                        If m_count = safetyCount And errskipF = 0 Then
                            Throw New InvalidOperationException("信用建玉一覧を読み取れませんでした。SMBC日興証券の画面に建玉が表示されているか確認してください。")
                        End If
                    Catch ex As Exception
                        DebugPrint("ClassSmbcE::GetPositionList R:005-errskip2", "Log.txt")
                        Throw
                    End Try
                End If
                DebugPrint("ClassSmbcE::GetPositionList R:006", "Log.txt")

                ' Two fixed selector paths read the item count and the shown range; when an
                ' element is missing, the script yields JSON null and the text fallback below is
                ' used.
                Dim ms2 As Object = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('#printzone > div.con_tbl_basic02 > table > tbody > tr > td > form > table > tbody > tr:nth-child(1) > td > div > form > div:nth-child(5) > table > tbody > tr > td > span.txt_01_1').innerText;") ' 銘柄数     ※返済売買／信用売建額／信用買建額
                Dim ms3 As Object = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('#printzone > div.con_tbl_basic02 > table > tbody > tr > td > form > table > tbody > tr:nth-child(1) > td > div > form > div:nth-child(5) > table > tbody > tr > td > span.txt_b02').innerText")                                                                                                                                                          ' 一覧件数    ※返済売買／信用売建額／信用買建額
                TotalCountInfo = 0
                PageDisplayRows = 0
                SpanOk = 0
                ' Late binding (Option Strict Off) lets these Object results be compared with
                ' "null" and have their quotes removed.
                If ms2 <> "null" And ms3 <> "null" Then
                    ms2 = Replace(Trim(ms2), """", "")
                    ms3 = Replace(Trim(ms3), """", "")
                    ' The range text is expected as "start-end"; for "1-20" the part after the
                    ' dash gives PageDisplayRows 20, and ms2 gives the total, such as 45.
                    Dim posd As Object = ms3.IndexOf("-") '件数
                    If posd <> -1 Then
                        Dim ms3x As Object = Right(ms3, Len(ms3) - posd - 1)
                        TotalCountInfo = Val(Replace(ms2, ",", ""))
                        PageDisplayRows = Val(Replace(ms3x, ",", ""))
                        SpanOk = 1
                    End If
                End If
                If SpanOk = 0 Then
                    ' The fallback searches the page text for the "N件中 a-b" pattern and returns
                    ' "N|a|b" with commas removed. For example "45件中 21-40" gives total 45 and
                    ' last shown row 40.
                    Dim jsResult As Object = Await view2.CoreWebView2.ExecuteScriptAsync("(function(){var t=(document.body&&document.body.innerText)?document.body.innerText:'';var m=t.match(/([0-9,]+)\s*件中\s*([0-9,]+)\s*-\s*([0-9,]+)/);if(!m){return '';}return m[1].replace(/,/g,'')+'|'+m[2].replace(/,/g,'')+'|'+m[3].replace(/,/g,'');})();")
                    jsResult = Replace(Trim(jsResult), """", "")
                    If jsResult <> "" And jsResult <> "null" Then
                        Dim parts As Object = Split(jsResult, "|")
                        ' Fewer than three parts leaves SpanOk at 0, and that ends paging for this
                        ' pass.
                        If UBound(parts) >= 2 Then
                            TotalCountInfo = Val(parts(0))
                            PageDisplayRows = Val(parts(2))
                            SpanOk = 1
                        End If
                    End If
                End If
                If SpanOk = 0 Then
                    DebugPrint("ClassSmbcE::GetPositionList R:006-escape0", "Log.txt")
                ElseIf TotalCountInfo <= PageDisplayRows Then
                    DebugPrint("ClassSmbcE::GetPositionList R:006-escape2", "Log.txt")
                Else
                    Dim ms As Object
                    Dim idx1 As Object
                    ms = Await view2.CoreWebView2.ExecuteScriptAsync("location.href")
                    ms = Replace(Trim(ms), """", "") 'https://trade.smbcnikko.co.jp/pcs/pc/smbc/smbc_hoyuuKabu_kabusuu.jsp?pageNo=1&sortKbn=0
                    ' When the URL has no pageNo, "pageNo=1&sortKbn=0" is appended after "?" or
                    ' "&", and idx1 is set to the 0-based position where it starts.
                    idx1 = ms.IndexOf("pageNo=")
                    If idx1 = -1 Then
                        If InStr(ms, "?") = 0 Then
                            ms += "?"
                        Else
                            ms += "&"
                        End If
                        idx1 = Len(ms)
                        ms += "pageNo=1&sortKbn=0"
                    End If
                    ' IndexOf is 0-based, so Left(ms, idx1) is exactly the text before "pageNo=",
                    ' and strSp is what follows the 7-character key.
                    Dim strBefore As Object = Left(ms, idx1)
                    Dim strSp As Object = Right(ms, Len(ms) - (idx1 + Len("pageNo=") - 0))
                    ' Val reads the leading digits of strSp, so "2&sortKbn=0" gives 2 and the next
                    ' page number is 3.
                    Dim idx2 As Object = Val(strSp)
                    Dim idx3 As Object = strSp.IndexOf("&")
                    ' If nothing follows the page number, strAfter is left empty.
                    If idx3 = -1 Then
                        DebugPrint("ClassSmbcE::GetPositionList R:006-err", "Log.txt")
                        idx3 = Len(strSp)
                    End If
                    ' strAfter keeps the "&..." tail, so "...?pageNo=1&sortKbn=0" becomes
                    ' "...?pageNo=2&sortKbn=0".
                    Dim strAfter As Object = Right(strSp, Len(strSp) - idx3)
                    Dim url As Object = strBefore + "pageNo=" + CStr(idx2 + 1) + strAfter
                    DebugPrint(url, "Log.txt")
                    view2.CoreWebView2.Navigate(url)
                    ' Failures here set result and mess and jump to the end.
                    Await EdgeComplete(確認文, 20000, 0)
                    If ReturnCd = 8 Then
                        result = -2
                        mess = "失敗(次ページ表示)"
                        GoTo step10
                    ElseIf ReturnCd = 9 Then
                        result = 0
                        mess = "失敗(次ページ表示Timeout)"
                        GoTo step10
                    End If
                    ' Jumping back repeats the parse for the same RetStep on the new page, and
                    ' this continues until the counters show the last page.
                    GoTo step2
                End If
            Next
        Catch ex As Exception
            DebugPrint("ClassSmbcE::GetPositionList R:007", "Log.txt")
            ' Any unhandled exception, including the rethrown read error, sets ReturnCd 8 and lets
            ' HandleOrderException produce the message.
            ReturnCd = 8
            mess = HandleOrderException("GetPositionListT", "建玉取得", ex, False, True)
        End Try
step10:
        DebugPrint("ClassSmbcE::GetPositionList R:008", "Log.txt")
        ' FinishSW is set on every path that reaches this label, both after failures that jump
        ' here and after normal completion.
        FinishSW = 1
    End Function

End Class
