' Reads the held stock positions from the brokerage site shown in a WebView2 control and turns
' them into the Plist text. GetPositionListT first makes sure the browser is ready and logged in,
' then loads the cash holdings page and the margin positions page in turn, asks each to list all
' rows, and scans the page HTML with plain string searches. Each stock becomes one or more rows of
' Ary (code, market, name, summed quantity, account type, side), and editlist turns those rows
' into Plist. The outcome is reported through ReturnCd, result and mess, and FinishSW is set to 1
' after the Try block on every path, including early exits and exceptions. Option Compare Text
' makes InStr and the string comparisons below case-insensitive.
Option Compare Text

Imports System
Imports System.Web
Imports System.Web.HttpUtility
Imports System.Security.Cryptography
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json.JsonConvert
Imports Newtonsoft.Json.Linq

Partial Public Class ClassGmoE
    Inherits ClassBase
    Implements IClassGmoE

    ''' <summary>
    ''' Fills Plist with the positions from both list pages; failures leave Plist empty and are
    ''' reported through ReturnCd and mess rather than thrown.
    ''' </summary>
    Public Async Function GetPositionListT() As Task
        Dim tmp As String = Nothing
        Dim intPos As Integer = Nothing
        Dim intTag As Integer = Nothing
        Dim strTmp As String = Nothing
        Dim strUrl As String = Nothing
        ' Ary is resized to rows 0..1024 and columns 0..7; row 0 and column 0 stay unused because
        ' PCount is raised before each write, so a 1025th record would throw and land in the
        ' Catch.
        Dim Ary(,) As String
        ' PCount keeps counting across both pages, so cash rows come first and margin rows follow
        ' them in Ary.
        Dim PCount As Integer
        Dim i_check As Integer

        Dim strPList(1000, 20) As String
        Dim strOldList(1000, 20) As String

        ReDim Ary(1024, 7)
        DebugPrint("ClassGmoE::GetPositionListT R:000", "Log.txt")
        mess = ""
        Plist = ""

        Try
            ' When AssignForm returns True, the browser is initialized before view2 is touched
            ' below.
            If AssignForm("GMO", m_userid, m_pass, m_meigi, Me) Then
                Await InitializeAsync()
            End If

            ' A hidden form means no usable session yet, so a full login runs before any page is
            ' read.
            If Not Form.Visible Then
                DebugPrint("ClassGmoE::GetPositionListT R:001", "Log.txt")
                Await LoginT()

                ' Login outcome 8, -1 or -2 sets result to -2 and outcome 9 sets result to 0; all
                ' skip reading positions.
                If ReturnCd = 8 Or ReturnCd = -1 Or ReturnCd = -2 Then
                    result = -2
                    Exit Try
                End If
                If ReturnCd = 9 Then
                    result = 0
                    Exit Try
                End If
                ' The pause after login gives the site time to settle before the address is read.
                Await Sleep(m_option_sleep)
            Else
                DebugPrint("ClassGmoE::GetPositionListT R:002", "Log.txt")
                ' Already on the trading site: selecting the stock menu is enough, and no new
                ' login is needed.
                If InStr(view2.CoreWebView2.Source, "https://kabu.click-sec.com/") > 0 Then
                    ' 「株式」選択
                    Await DispatchByText("a", "株式", 1)
                    Await EdgeComplete(確認文, 0, 0)
                Else
                    Await LoginT()

                    If ReturnCd = 8 Or ReturnCd = -1 Or ReturnCd = -2 Then
                        result = -2
                        Exit Try
                    End If
                    If ReturnCd = 9 Then
                        result = 0
                        Exit Try
                    End If
                    Await Sleep(m_option_sleep)
                End If

            End If

            ' The current address is read only after login or menu selection, because the list
            ' URLs are built from it.
            Dim Source As String = view2.CoreWebView2.Source
            ' post_url is the text that cutoff takes after the site root up to the next slash; it
            ' is placed back between the root and the page path for both list pages.
            Dim post_url As String = cutoff(Source, "https://kabu.click-sec.com/", "/", 1, 0, 0)

            ' Pass 0 reads the cash holdings page and pass 1 the margin positions page; the parser
            ' below branches on i_check at each field.
            For i_check = 0 To 1
                intPos = 1
                DebugPrint("ClassGmoE::GetPositionListT   R:D002 i_check =" & i_check, "Log.txt")
                DebugPrint("ClassGmoE::GetPositionListT   R:D003 i_check =" & i_check, "Log.txt")

                If i_check = 0 Then
                    strUrl = "https://kabu.click-sec.com/" + post_url + "/kabu/genPositionList.do"
                Else
                    strUrl = "https://kabu.click-sec.com/" + post_url + "/kabu/tatePositionList.do"
                End If

                DebugPrint("ClassGmoE::GetPositionListT   R:D004 i_check =" & i_check, "Log.txt")
                view2.CoreWebView2.Navigate(strUrl)
                Await EdgeComplete("", 0, 0)
                Await Sleep(m_option_sleep)
                ' ExecuteScriptAsync returns the body HTML JSON-encoded; all searching below runs
                ' on the ConvHTML result.
                tmp = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerHTML;")

                tmp = ConvHTML(tmp)
                ' Positions are found in the lower-case copy strTmp but text is cut from tmp, so
                ' names and codes keep their original case at the same offsets.
                strTmp = LCase(tmp)

                ' A maintenance notice stops the whole read with ReturnCd 8 and skips the second
                ' page.
                If InStr(strTmp, "メンテナンス時間中のため") <> 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("メンテナンス時間中です。", vbCritical Or &H40000, "")
                    mess = "失敗(メンテナンス時間中)"
                    ReturnCd = 8
                    Exit Try
                End If

                DebugPrint("ClassGmoE::GetPositionListT   R:D005 i_check =" & i_check, "Log.txt")
                ' Choosing -1 in the page-size box and firing a synthetic click on the search
                ' button reloads the list with every row, so the HTML read next holds all
                ' positions.
                Await view2.ExecuteScriptAsync("document.querySelector('select#displayNumber').value='-1';")
                Await view2.ExecuteScriptAsync("e=document.querySelector('button#searchButton');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await EdgeComplete("", 0, 0)
                Await Sleep(m_option_sleep)
                DebugPrint("ClassGmoE::GetPositionListT   R:D006 i_check =" & i_check, "Log.txt")
                tmp = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerHTML;")

                tmp = ConvHTML(tmp)
                strTmp = LCase(tmp)

                ' Each pass of this loop handles one stock: "brand" marks its name cell and the
                ' first span after it holds the stock code.
                While True
                    intPos = InStr(intPos, strTmp, "brand")    ' Brand
                    If intPos = 0 Then
                        Exit While
                    End If

                    intPos = InStr(intPos, strTmp, ">")
                    If intPos = 0 Then
                        Exit While
                    End If

                    intPos += 1

                    Dim intBrandE As Integer = InStr(intPos, strTmp, "<")
                    If intBrandE = 0 Then
                        Exit While
                    End If

                    Dim Brand As String = Mid(tmp, intPos, intBrandE - intPos)

                    intPos = intBrandE
                    intTag = intPos

                    intTag = InStr(intPos, strTmp, "<span")
                    If intTag = 0 Then
                        Exit While
                    End If
                    intTag += Len("<span")

                    intTag = InStr(intTag, strTmp, ">")
                    If intTag = 0 Then
                        Exit While
                    End If
                    intTag += Len(">")

                    Dim intNEnd As Integer = InStr(intTag, strTmp, "</span>")
                    If intNEnd = 0 Then
                        Exit While
                    End If

                    Dim Code As String = Mid(tmp, intTag, intNEnd - intTag)
                    ' Spaces and line feeds are removed from the code, so a cell like " 7203 \n"
                    ' becomes "7203".
                    Code = Replace(Trim(Code), " ", "")
                    Code = Replace(Code, vbLf, "")

                    intPos = intNEnd + 1
                    Dim Katu As Object = ""
                    Dim Ctu As Object = ""
                    Dim Position As Object = ""
                    Dim intPEnd As Integer
                    ' The next "meigaraInfo.do" link marks where the next stock starts; intPEnd
                    ' bounds the badge and market searches for this stock, or runs to the end of
                    ' the text when none follows.
                    intPEnd = InStr(intPos, strTmp, LCase("meigaraInfo.do"))
                    If intPEnd = 0 Then
                        intPEnd = Len(tmp)
                    End If

                    intPEnd += Len("meigaraInfo.do")
                    Dim wLoop_Flag As Object = False
                    ' On the cash page this loop and the inner one each run once; on the margin
                    ' page the outer loop emits one record per group of rows that share side and
                    ' account type.
                    Do
                        Dim wNow_Ctu As Object = ""
                        Dim wNow_Position As Object = ""
                        Dim wTateSum As Object = 0

                        Do
                            ' wCur_ichi remembers where this row starts, so a row that opens a new
                            ' group can be read again by the next outer pass.
                            Dim wCur_ichi As Object = intPos
                            If i_check = 0 Then
                                Ctu = "買建"
                            Else
                                ' On the margin page the side comes from the text of the
                                ' "m-badge-" element; if no badge remains before the next stock,
                                ' the group ends.
                                Dim intPos2 As Integer = InStr(intPos, strTmp, "m-badge-")

                                If intPos2 = 0 Then
                                    wLoop_Flag = True
                                    Exit Do
                                End If
                                If intPEnd < intPos2 Then
                                    wLoop_Flag = True
                                    Exit Do
                                End If

                                intPos = intPos2

                                intPos2 = InStr(intPos, strTmp, ">")
                                If intPos2 = 0 Then
                                    wLoop_Flag = True
                                    Exit Do
                                End If

                                intPos2 += Len(">")

                                Dim intENum As Integer = InStr(intPos2, strTmp, "<")
                                Ctu = Mid(tmp, intPos2, intENum - intPos2)

                                intPos = intENum
                            End If

                            ' A side that differs from the group's side closes the group: Ctu is
                            ' restored to the group's value and intPos rewinds to this row.
                            ' Example: rows sell 100, sell 200, buy 50 give a sell record of 300,
                            ' then a buy record of 50.
                            If wNow_Ctu <> "" And wNow_Ctu <> Ctu Then
                                Ctu = wNow_Ctu
                                intPos = wCur_ichi
                                Exit Do
                            End If

                            wNow_Ctu = Ctu

                            If i_check = 0 Then
                                Katu = ""
                            Else
                                ' The market name is taken from the element after "marketCode";
                                ' the position then skips past its closing span.
                                Dim intFind As Integer = InStr(intPos, strTmp, LCase("marketCode"))

                                If intFind = 0 Then
                                    wLoop_Flag = True
                                    Exit Do
                                End If
                                If intPEnd < intFind Then
                                    wLoop_Flag = True
                                    Exit Do
                                End If
                                intPos = intFind
                                intPos += Len("marketCode")

                                intFind = InStr(intPos, strTmp, ">")
                                If intFind = 0 Then
                                    wLoop_Flag = True
                                    Exit Do
                                End If
                                intFind += Len(">")

                                Dim intENum As Integer = InStr(intFind, strTmp, "<")
                                Katu = Mid(tmp, intFind, intENum - intFind)
                                intPos = intENum + Len("/span>" & vbLf) + 1
                            End If
                            '' 現物 or 信用取得
                            If i_check = 0 Then
                                Position = "現物"
                            Else
                                ' The account type must lie inside the current cell, so a
                                ' "shinyoukbn" marker found after the cell's closing "</td>" ends
                                ' the group instead of being read.
                                Dim intFind As Integer = InStr(intPos, strTmp, "</td>")
                                If intFind = 0 Then
                                    wLoop_Flag = True
                                    Exit Do
                                End If

                                Dim intNum As Object = InStr(intPos, strTmp, "shinyoukbn", vbTextCompare)
                                intNum = InStr(intNum, strTmp, ">", vbTextCompare)

                                If intNum = 0 Then
                                    wLoop_Flag = True
                                    Exit Do
                                End If
                                If intFind < intNum Then
                                    wLoop_Flag = True
                                    Exit Do
                                End If

                                intNum += Len(">")

                                Dim intENum As Object = InStr(intNum, strTmp, "<")

                                intPos = intENum + Len("/span>" & vbLf) + 1
                                Position = Trim(Replace(Mid(tmp, intNum, intENum - intNum), vbLf, ""))
                                ' Scanning resumes at the end of the account-type cell, so the
                                ' quantity search starts after it.
                                intPos = intFind
                            End If

                            ' A change of account type closes the group the same way a change of
                            ' side does.
                            If wNow_Position <> "" And wNow_Position <> Position Then
                                Position = wNow_Position
                                intPos = wCur_ichi
                                Exit Do
                            End If

                            wNow_Position = Position

                            Dim intSyu As Integer
                            '' 枚数取得
                            If i_check = 0 Then
                                ' The quantity search is limited to text before the next stock's
                                ' link, or to the end of the text when there is none.
                                intSyu = InStr(intPos, strTmp, LCase("meigaraInfo.do"))
                            Else
                                intSyu = InStr(intPos, strTmp, LCase("meigaraInfo.do"))
                            End If

                            If intSyu = 0 Then
                                intSyu = Len(tmp)
                            End If

                            If i_check = 0 Then
                                Dim ZanSuu As Integer
                                ' On the cash page the quantity is the text of the first div after
                                ' the "col-03 id=rawcol_" cell.
                                Dim intFind As Integer = InStr(intPos, strTmp, "col-03 id=rawcol_")
                                If intFind = 0 Then
                                    wLoop_Flag = True
                                    Exit Do
                                End If
                                If intSyu < intFind Then
                                    wLoop_Flag = True
                                    Exit Do
                                End If

                                intFind = InStr(intFind, strTmp, "<div>")
                                If intFind = 0 Then
                                    wLoop_Flag = True
                                    Exit Do
                                End If
                                intFind += Len("<div>")

                                Dim intENum As Integer = InStr(intFind, strTmp, "<")

                                If intENum = 0 Then
                                    wLoop_Flag = True
                                    Exit Do
                                End If

                                ' Commas are removed before parsing, so "1,200" becomes 1200; text
                                ' that is not a number throws and is handled by the Catch with
                                ' ReturnCd 8.
                                ZanSuu = Integer.Parse(Replace(Mid(tmp, intFind, intENum - intFind), ",", ""))
                                wTateSum = Int(wTateSum) + Integer.Parse(Replace(Mid(tmp, intFind, intENum - intFind), ",", ""))
                                intPos = intENum + 1
                            Else
                                ' On the margin page the quantity follows the "zansuuryo" element,
                                ' and each row's amount adds to the group's wTateSum.
                                Dim intFind As Integer = InStr(intPos, strTmp, "zansuuryo")
                                If intFind = 0 Then
                                    wLoop_Flag = True
                                    Exit Do
                                End If
                                If intSyu < intFind Then
                                    wLoop_Flag = True
                                    Exit Do
                                End If
                                intFind += Len("zanSuuryo")

                                intFind = InStr(intFind, strTmp, ">")
                                If intFind = 0 Then
                                    wLoop_Flag = True
                                    Exit Do
                                End If
                                intFind += Len(">")

                                Dim intENum As Integer = InStr(intFind, strTmp, "<")

                                If intENum = 0 Then
                                    wLoop_Flag = True
                                    Exit Do
                                End If

                                wTateSum = Int(wTateSum) + Integer.Parse(Replace(Mid(tmp, intFind, intENum - intFind), ",", ""))
                                intPos = intENum + 1
                            End If
                            DebugPrint("ClassGmoE::GetPositionListT   R:D007 i_check =" & i_check, "Log.txt")
                        Loop While i_check <> 0

                        ' A record is added after every inner loop, including one that ended
                        ' because no further row was found, and it carries the values gathered up
                        ' to that point.
                        PCount += 1
                        Ary(PCount, 1) = Code
                        Ary(PCount, 2) = Katu
                        Ary(PCount, 3) = Brand
                        ' Str puts a leading space before a non-negative number, so a sum of 300
                        ' is stored as " 300".
                        Ary(PCount, 4) = Str(wTateSum)
                        Ary(PCount, 5) = Position
                        Ary(PCount, 6) = Ctu
                        Ary(PCount, 7) = ""
                        ' Once the inner loop finds no more rows for this stock, scanning jumps to
                        ' the stock's bound so the next "brand" search starts after it.
                        If wLoop_Flag = True Then
                            intPos = intPEnd
                            Exit Do
                        End If
                    Loop While i_check <> 0
                End While

            Next i_check

            ' editlist builds Plist from rows 1..PCount of Ary.
            Plist = editlist(PCount, Ary)

            DebugPrint("ClassGmoE::GetPositionListT   R:D008", "Log.txt")
        Catch ex As Exception
            DebugPrint("ClassGmoE::GetPositionListT R:007", "Log.txt")
            ' Any exception, including a parse error or an array overflow, is reported as ReturnCd
            ' 8 with the message from HandleOrderException.
            ReturnCd = 8
            mess = HandleOrderException("GetPositionListT", "建玉取得", ex, False, True)

        End Try

        DebugPrint("ClassGmoE::GetPositionListT R:008", "Log.txt")

        ' FinishSW is set after the Try block, so it is reached after a normal finish, an early
        ' Exit Try and a handled exception alike.
        FinishSW = 1

    End Function
End Class
