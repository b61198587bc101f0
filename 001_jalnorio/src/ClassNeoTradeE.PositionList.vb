' Collects the account's holdings and repayable positions from a broker site in an embedded
' WebView2 browser and builds Plist, a tab-separated text list with one line per position.
' GetPositionListT logs in when the browser form is hidden or not on the broker's pages, then
' makes two passes: the holdings list first and the repayment order list second. Each pass clicks
' a menu image, polls the page body until a marker text shows, finds the table headed "コード▲", and
' parses its rows. It follows "次へ" links to later pages. ReturnCd, mess, result and FinishSW
' report the outcome to callers.
Option Compare Text

Imports System.Threading
Imports Microsoft.VisualBasic.FileIO
Imports System.Security.Cryptography
Imports System.Web
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Imports System.Threading.Tasks

Partial Public Class ClassNeoTradeE
    Inherits ClassBase
    Implements IClassNeoTradeE

    ''' <summary>
    ''' Clears mess and Plist at the start so that results from an earlier call never leak into this
    ''' one. On failure, mess is set and the method leaves the Try early, so Plist keeps only the
    ''' rows read before the failure. FinishSW is set to 1 on every exit path, including the
    ''' exception path.
    ''' </summary>
    Public Async Function GetPositionListT() As Task
        Const PM = "ClassNeoTradeE::GetPositionList"
        Dim sw As Stopwatch
        Dim check(,) As String
        Dim table(,) As String
        Dim num As Integer
        Dim i As Integer
        Dim items() As String
        Dim cnt As Integer
        Dim rowcnt As Integer
        Dim ret As String

        ' The parsed-table buffers have a fixed capacity of 1001 rows by 21 columns and are reused
        ' for every page that is parsed.
        ReDim check(1000, 20)
        ReDim table(1000, 20)
        ReDim items(7)

        DebugPrint(PM & " R:000", "Log.txt")

        mess = ""

        Plist = ""

        Try

            ' When AssignForm returns True, the WebView2 control is initialized before anything
            ' reads view2.CoreWebView2.
            If AssignForm("ネオトレード", m_userid, m_pass, m_meigi, Me) = True Then
                Await InitializeAsync()
            End If

            If Form.Visible = False Then
                DebugPrint(PM & " R:001", "Log.txt")

                Await LoginT()

                ' Any ReturnCd but 1 means login failed or timed out, so no page is read and Plist
                ' stays empty.
                If ReturnCd <> 1 Then
                    Exit Try
                End If

                Await Sleep(m_option_sleep)
            Else


                DebugPrint(PM & " R:002", "Log.txt")

                ' If the browser is already inside the logged-in area, clicking Home and waiting
                ' for the last-login text puts it on a known page from which the menu images can
                ' be clicked. Any other page needs a fresh login.
                If InStr(view2.CoreWebView2.Source, "https://snt01.sbineotrade.jp/webbroker3", vbTextCompare) > 0 Then

                    '保有株式
                    ret = Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""ホーム""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                    Await EdgeComplete("最終ログイン日時", 0, 0)


                Else
                    Await LoginT()

                    If ReturnCd <> 1 Then
                        Exit Try
                    End If

                    Await Sleep(m_option_sleep)

                End If

            End If

            sw = New Stopwatch
            ' Pass 0 reads the holdings list and pass 1 reads the repayment order list. Both
            ' passes append to the same Plist.
            For cnt = 0 To 1
                If cnt = 0 Then
                    '画面が更新されるまで待つ
                    DebugPrint(PM & " R:003", "Log.txt")

                    sw.Restart()
                    ' The click is repeated until the body contains the marker text, because the
                    ' page may still show the previous screen right after loading. The loop stops
                    ' when the marker appears, when EdgeComplete reports 8 (failure) or 9
                    ' (timeout), or when m_option_timeout milliseconds have passed, which also
                    ' sets result to -1.
                    Do
                        '保有株式一覧
                        ret = Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""保有株式一覧""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                        Await EdgeComplete("copyright", 0, 0)

                        Await Sleep(m_option_sleep)

                        If ReturnCd = 8 Then
                            mess = "失敗(保有株式一覧画面表示)"
                            Exit Try
                        ElseIf ReturnCd = 9 Then
                            mess = "TimeOut(保有株式一覧画面表示)"
                            Exit Try
                        End If

                        html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))


                        If InStr(html, "特定口座評価額合計", vbTextCompare) > 0 Then
                            Exit Do
                        End If

                        If m_option_timeout < sw.ElapsedMilliseconds Then
                            DebugPrint(PM & " R:003-2", "Log.txt")
                            mess = "失敗(特定口座評価額合計 timeout)"
                            result = -1

                            Exit Try
                        End If
                    Loop

                    Await Sleep(m_option_sleep)
                Else
                    DebugPrint(PM & " R:004", "Log.txt")
                    sw.Restart()
                    Do
                        '返済注文
                        ret = Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""返済注文""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                        Await EdgeComplete("copyright", 0, 0)

                        Await Sleep(m_option_sleep)

                        If ReturnCd = 8 Then
                            mess = "失敗(返済注文画面表示)"
                            Exit Try
                        ElseIf ReturnCd = 9 Then
                            mess = "TimeOut(返済注文画面表示)"
                            Exit Try
                        End If

                        html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
                        If InStr(html, "返済注文", vbTextCompare) > 0 Then
                            Exit Do
                        End If

                        If m_option_timeout < sw.ElapsedMilliseconds Then
                            DebugPrint(PM & " R:002-1", "Log.txt")
                            mess = "失敗(返済注文 timeout)"
                            result = -1

                            Exit Try
                        End If


                    Loop
                End If
SKIP:
                ' The paging code jumps back here, so each following page is parsed in the same
                ' pass. After the loop, i indexes the first td whose trimmed text matches "コード▲".
                ' Because of Option Compare Text, that match ignores case.
                ret = Await view2.ExecuteScriptAsync("document.getElementsByTagName('td').length;")

                num = CInt(ret)

                For i = 0 To num - 1
                    html = Await view2.ExecuteScriptAsync("document.getElementsByTagName('td')[" & Trim(i) & "].innerText;")

                    If trimx(html, 0) = "コード▲" Then
                        Exit For
                    End If
                Next
                ' Climbing three parents from the td reaches its row, then the row group, then the
                ' table. The whole table's HTML is then handed to GetTableCells.
                html = Await view2.ExecuteScriptAsync("document.getElementsByTagName('td')[" & Trim(i) & "].parentElement.parentElement.parentElement.outerHTML;")

                TableHTML = ConvHTML(html)

                GetTableCells(TableHTML, table, check, num)

                DebugPrint(PM & " R:005", "Log.txt")


                If cnt = 0 Then
                    ' Rows are read from index 2 on. Holdings are always tagged "現物" and "買建", and
                    ' field 2 is left empty.
                    For i = 2 To num
                        items(1) = table(i, 1)
                        items(2) = ""
                        items(3) = table(i, 2)
                        items(4) = cutoff(table(i, 4), "", "&", 1, 0, 0)
                        items(5) = "現物"
                        items(6) = "買建"

                        ' rowcnt keeps counting across passes and pages, so a CRLF goes only
                        ' between lines. Each of the six fields is followed by a tab, for example
                        ' "a\tb\tc\td\te\tf\t" written with real tabs.
                        rowcnt = rowcnt + 1
                        If rowcnt > 1 Then
                            Plist = Plist & vbCrLf
                        End If
                        For j = 1 To 6
                            Plist = Plist & items(j) & vbTab
                        Next
                    Next
                Else
                    For i = 2 To num
                        ' Rows whose first cell is "明細" are skipped, so they never produce a
                        ' position line.
                        If table(i, 1) = "明細" Then
                            Continue For
                        End If

                        ' In VB the string "\t" is the two characters backslash and t, not a tab,
                        ' so only that literal text is removed.
                        items(1) = Replace(table(i, 1), "\t", "", 1, -1, vbTextCompare)
                        items(2) = table(i, 3)
                        items(3) = table(i, 2)
                        items(4) = table(i, 8) '数量
                        ' The quantity is stripped of spaces, commas, "株" and non-breaking spaces.
                        ' For example, "1,000 株" becomes "1000".
                        items(4) = items(4).Replace(" ", "")
                        items(4) = items(4).Replace("\t", "")
                        items(4) = items(4).Replace(",", "")
                        items(4) = items(4).Replace("株", "")
                        items(4) = items(4).Replace(ChrW(160), "") 'NBSPを除去(&nbsp)

                        items(5) = Replace(table(i, 6), "\t", "", 1, -1, vbTextCompare)
                        items(6) = table(i, 5)

                        rowcnt = rowcnt + 1
                        If rowcnt > 1 Then
                            Plist = Plist & vbCrLf
                        End If
                        For j = 1 To 6
                            Plist = Plist & items(j) & vbTab
                        Next


                    Next

                End If

                DebugPrint(PM & " R:006", "Log.txt")

                ' The script clicks the first link whose text is "次へ" and returns its index, or -1
                ' when there is none.
                js.Length = 0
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

                ret = Await view2.ExecuteScriptAsync(js.ToString)

                ' A result of -1 means this was the last page, so the loop moves on to the next
                ' pass.
                If CInt(ret) = -1 Then
                    Continue For
                End If

                '次の画面貸一覧に

                Await EdgeComplete("copyright", 0, 0)

                Await Sleep(m_option_sleep)

                If ReturnCd = 8 OrElse ReturnCd = 9 Then
                    Exit Try
                End If

                ' A next page loaded without a failure or timeout code, so control jumps back to
                ' parse its table for the same pass.
                GoTo SKIP

            Next

        Catch ex As Exception

            DebugPrint(PM & " R:007", "Log.txt")

            ' Any exception is reported as ReturnCd 8, with a message built by
            ' HandleOrderException.
            ReturnCd = 8
            mess = HandleOrderException("GetPositionListT", "建玉取得", ex, False, True)
        End Try

        DebugPrint(PM & " R:008", "Log.txt")

        FinishSW = 1

    End Function

End Class
