' Builds a list of held stock positions by driving a logged-in browser object through the
' brokerage site's pages and cutting fields out of the raw page HTML by string offsets. It makes
' two passes, cash holdings then margin positions. Each pass navigates to the order-history page,
' follows the position-list link found there, asks for all rows, and scans each brand block into
' rows of ret_position. The rows go to editlist for the returned text. ObjIE_GMO, session_GMO,
' timeout_flag and m_option_sleep are shared class state. Any unhandled error ends at L1, which
' discards the browser so the next call logs in again.
Option Compare Text
Option Explicit On
Imports System.Threading


Partial Public Class ClassGMO
    Inherits ClassBase



    ''' <summary>
    ''' Returns the text editlist builds from the collected rows and reports status through OUT状態;
    ''' every failure exit returns an empty string, and the exit for a missing list link leaves
    ''' OUT状態 empty too.
    ''' </summary>
    Function GetPositionList(ByRef OUT状態 As String) As String

        On Error GoTo L1
        DebugPrint(Me.GetType.FullName)


        OUT状態 = ""
        ' Cleared so that a nonzero value read after a failed Login can only have been set during
        ' this call; it separates a login timeout from other login failures.
        timeout_flag = 0


        ' Rows are filled from index 1 and columns 1 to 7, so row 0 and column 0 stay unused; a
        ' 1025th row would raise an index error that is handled at L1.
        Dim ret_position(1024, 7) As String
        GetPositionList = ""

        DebugPrint("GetPositionList   R:D000")

        ' Errors from a missing browser or document are ignored here so that the check below and
        ' the IsNothing test can decide whether to log in again.
        On Error Resume Next
        Dim objDoc          As MSHTML.HTMLDocument

        objDoc = ObjIE_GMO.Document
        ' If the current page is not on the site, the browser object is dropped, which forces the
        ' Logout and Login sequence below.
        If InStr(LCase(objDoc.url), "sec.com") = 0 Then
            ObjIE_GMO = Nothing
        End If

        On Error GoTo 0

        On Error Resume Next
        ' Logs out and in again to start a fresh session; when Login fails, a nonzero timeout_flag
        ' reports a timeout and zero reports a login error with a message box.
        If IsNothing(ObjIE_GMO) Then
            Logout()
            If Not Login() Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbCritical + vbOKOnly + &H40000, "")
                    GetPositionList = ""
                    OUT状態 = "ログインエラー"
                Else
                    GetPositionList = ""
                    OUT状態 = "失敗(IE TimeOut)"
                End If
                Exit Function
            End If
        End If


        ' From here on, runtime errors go to L1 again.
        On Error GoTo L1
        objDoc = ObjIE_GMO.Document
        ' The value cutoff takes from the current URL goes into the path of every later request,
        ' between the site root and /kabu/, so it must be read only after login has landed on a
        ' site page.
        session_GMO = cutoff(objDoc.url, "https://kabu.click-sec.com/", "/", 1, 0, 0)
        objDoc = ObjIE_GMO.Document

        DebugPrint("GetPositionList   R:D001")


        Dim offset As Integer
        Dim brand As String
        Dim total_Lot_Number As Integer
        Dim total_Volume As Object


        ' Counts rows across both passes, so cash rows come first and margin rows follow them in
        ' ret_position.
        total_Lot_Number = 0

        ' Pass 0 looks for genPositionList.do and labels every row 現物; pass 1 looks for
        ' tatePositionList.do and reads buy/sell, market and shinyouKbn from the page for each
        ' lot.
        For i_seido0 As Integer = 0 To 1
            offset = 1
            DebugPrint("GetPositionList   R:D002 i_check =" & i_seido0)
            On Error Resume Next
            ' Covers a browser object that was cleared between passes.
            If IsNothing(ObjIE_GMO) Then
                Excelを手前に設定()
                DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbCritical + vbOKOnly + &H40000, "")
                OUT状態 = "失敗(接続エラー)"
                Exit Function
            End If
            On Error GoTo L1
            ' The flag 4 is navNoReadFromCache, so the page is fetched fresh. An IE_CompleteM
            ' result of 1 is treated as a timeout.
            ObjIE_GMO.Navigate("https://kabu.click-sec.com/" & session_GMO & "/kabu/" & "findOrderHistories.do", 4)
            If IE_CompleteM(ObjIE_GMO) = 1 Then
                GetPositionList = ""
                OUT状態 = "失敗(IE TimeOut)"
                Exit Function
            End If
            System.Threading.Thread.Sleep(m_option_sleep)

            DebugPrint("GetPositionList   R:D003 i_check =" & i_seido0)

            Dim Data            As String
            Dim check           As String
            Dim str_start_check As String


            objDoc = ObjIE_GMO.Document
            Data = objDoc.body.innerHTML
            check = LCase(Data)

            ' check is a lowercased copy of Data used for searching. Offsets found in it are then
            ' used to cut original-case text from Data, which relies on LCase keeping every
            ' character in place. Option Compare Text also makes InStr case-insensitive.
            If i_seido0 = 0 Then
                offset = InStr(offset, check, LCase("genPositionList.do"))
            Else
                offset = InStr(offset, check, LCase("tatePositionList.do"))
            End If
            If offset = 0 Then
                Exit Function
            End If
            ' Steps back by the 39-character length of a root-plus-session prefix whose session
            ' segment is six characters long. Example: if the match is at 1000, the cut starts at
            ' 961 and takes 57 characters (39+18) for pass 0 or 58 (39+19) for pass 1. The real
            ' href must be an absolute URL of that length for the cut to land on it exactly.
            offset = offset - Len("https://kabu.click-sec.com/sec1-7/kabu/")
            If i_seido0 = 0 Then
                str_start_check = Mid(Data, offset, Len("https://kabu.click-sec.com/sec1-7/kabu/genPositionList.do"))
            Else
                str_start_check = Mid(Data, offset, Len("https://kabu.click-sec.com/sec1-7/kabu/tatePositionList.do"))
            End If

            DebugPrint("GetPositionList   R:D004 i_check =" & i_seido0)

            ObjIE_GMO.Navigate(str_start_check, 4)
            If IE_CompleteM(ObjIE_GMO) = 1 Then
                GetPositionList = ""
                OUT状態 = "失敗(IE TimeOut)"
                Exit Function
            End If
            System.Threading.Thread.Sleep(m_option_sleep)


            objDoc = ObjIE_GMO.Document
            Data = objDoc.body.innerHTML
            check = LCase(Data)

            ' The lowercase copy keeps Japanese text unchanged, so the maintenance notice still
            ' matches.
            If InStr(check, "メンテナンス時間中のため") <> 0 Then
                Excelを手前に設定()
                DebugMsgBox("メンテナンス時間中です。", vbCritical + vbOKOnly + &H40000, "")
                OUT状態 = "失敗(メンテナンス時間中)"
                Exit Function

            End If

            DebugPrint("GetPositionList   R:D005 i_check =" & i_seido0)


            ' Polls up to five times for the displayNumber select, waiting on IE_CompleteM and
            ' sleeping between tries; a timeout during the wait fails the same way as a navigation
            ' timeout.
            If i_seido0 = 0 Then
                Dim Dataload As Integer
                For Dataload = 1 To 5
                    If Not IsNothing(objDoc.getElementById("displayNumber")) Then Exit For

                    ' This timeout sets OUT状態 the same way as the navigation timeouts.
                    If IE_CompleteM(ObjIE_GMO) = 1 Then
                        GetPositionList = ""
                        OUT状態 = "失敗(IE TimeOut)"
                        Exit Function
                    End If
                    System.Threading.Thread.Sleep(m_option_sleep)
                Next

                Dim obj_input2 As MSHTML.HTMLSelectElement
                obj_input2 = objDoc.getElementById("displayNumber")
                ' Sets the page-size select to -1 and submits it with the search button; rows are
                ' read only from the page that loads after this.
                obj_input2.value = "-1"

                Dim obj_input3 As MSHTML.HTMLButtonElement
                obj_input3 = objDoc.getElementById("searchButton")
                obj_input3.click()
            Else
                Dim Dataload As Integer
                For Dataload = 1 To 5
                    If Not IsNothing(objDoc.getElementById("displayNumber")) Then Exit For

                    If IE_CompleteM(ObjIE_GMO) = 1 Then
                        GetPositionList = ""
                        OUT状態 = "失敗(IE TimeOut)"
                        Exit Function
                    End If
                    System.Threading.Thread.Sleep(m_option_sleep)
                Next

                Dim obj_input2 As MSHTML.HTMLSelectElement
                obj_input2 = objDoc.getElementById("displayNumber")
                obj_input2.value = "-1"

                Dim obj_input3 As MSHTML.HTMLButtonElement
                obj_input3 = objDoc.getElementById("searchButton")
                obj_input3.click()
            End If
            If IE_CompleteM(ObjIE_GMO) = 1 Then
                GetPositionList = ""
                OUT状態 = "失敗(IE TimeOut)"
                Exit Function
            End If
            System.Threading.Thread.Sleep(m_option_sleep)

            DebugPrint("GetPositionList   R:D006 i_check =" & i_seido0)

            ' The document is read again because the search replaced the page.
            objDoc = ObjIE_GMO.Document
            Data = objDoc.body.innerHTML
            check = LCase(Data)

            ' Each pass of this loop handles one brand block. The text between the first > after
            ' the brand marker and the next < is the brand. The text of the first following span
            ' is gakusyou, with every half-width space and LF removed. Example:
            ' brand">1234</a>…<span class=x> Ab Cd⏎</span> gives brand 1234 and gakusyou AbCd.
            offset = 1
            Do
                offset = InStr(offset, check, LCase("brand"))
                If offset = 0 Then Exit Do
                Dim offset2 As Integer
                offset2 = InStr(offset, check, ">")
                If offset2 = 0 Then Exit Do
                offset2 = offset2 + 1
                Dim offset3 As Integer
                offset3 = InStr(offset2, check, "<")
                If offset3 = 0 Then Exit Do
                brand = Mid(Data, offset2, offset3 - offset2)
                offset = offset3
                Dim offset_end As Integer
                offset_end = InStr(offset, check, LCase("<span"))
                If offset_end = 0 Then Exit Do
                offset_end = offset_end + Len("<span")
                offset_end = InStr(offset_end, check, LCase(">"))
                If offset_end = 0 Then Exit Do
                offset_end = offset_end + Len(">")

                Dim offset2_end As Integer
                offset2_end = InStr(offset_end, check, LCase("</span>"))
                If offset2_end = 0 Then Exit Do


                Dim gakusyou As String
                gakusyou = Mid(Data, offset_end, offset2_end - offset_end)
                gakusyou = Replace(Trim(gakusyou), " ", "", , , vbTextCompare)
                gakusyou = Replace(gakusyou, vbLf, "", , , vbTextCompare)
                offset = offset2_end + 1

                Dim sijou As String
                Dim baibai As String
                Dim seido As String

                sijou = ""
                baibai = ""
                seido = ""

                Dim offset_c As Integer
                ' The next meigaraInfo.do after the name marks the end of this brand's block, or
                ' the end of Data if there is none. Markers found past it belong to the next brand
                ' and stop the parsing of this one.
                offset_c = InStr(offset, check, LCase("meigaraInfo.do"))
                If offset_c = 0 Then
                    offset_c = Len(Data)
                End If
                offset_c = offset_c + Len("meigaraInfo.do")

                ' Set when the markers for this brand run out; after the current row is stored,
                ' offset jumps to offset_c and the outer loop moves on to the next brand.
                Dim loop_end As Boolean
                loop_end = False
                ' In pass 1, each pass of this loop writes one row, and the inner loop adds lots
                ' into it while their buy/sell and seido stay the same. In pass 0, both loops run
                ' once per brand.
                Do
                    Dim check_baibai As String
                    Dim check_seido As String
                    Dim check_sijou As String
                    check_baibai = ""
                    check_seido = ""
                    check_sijou = ""
                    total_Volume = 0
                    Do
                        Dim o_s As Object
                        ' Saves the start of this lot so that a lot belonging to a different group
                        ' is read again as the first lot of the next row. Example: lots 買 100, 買
                        ' 200, 売 300 give rows 買 300 and 売 300.
                        o_s = offset
                        Dim offset_s As Integer

                        If i_seido0 = 0 Then
                            baibai = "買建" 'GMOは保有一覧が買建以外ないので一応
                        Else
                            Dim offset_menber As Integer
                            ' A m-badge- marker past offset_c belongs to the next brand, so it
                            ' ends this brand instead of starting a new lot.
                            offset_menber = InStr(offset, check, LCase("m-badge-"))
                            If offset_menber = 0 Then
                                loop_end = True
                                Exit Do
                            End If
                            If offset_c < offset_menber Then
                                loop_end = True
                                Exit Do
                            End If
                            offset = offset_menber
                            offset_s = InStr(offset, check, ">")
                            If offset_s = 0 Then
                                loop_end = True
                                Exit Do
                            End If

                            offset_s = offset_s + Len(">")
                            Dim offset2_s As Integer
                            offset2_s = InStr(offset_s, check, "<")

                            baibai = Mid(Data, offset_s, offset2_s - offset_s)
                            offset = offset2_s

                        End If

                        ' 繰り返し
                        If check_baibai <> "" And check_baibai <> baibai Then
                            baibai = check_baibai
                            offset = o_s
                            Exit Do
                        End If
                        check_baibai = baibai

                        ' 市場
                        If i_seido0 = 0 Then
                            sijou = ""
                        Else
                            Dim offset_m As Integer
                            ' After the market text, offset skips past "</span>" and LF. Example:
                            ' "<" at 500 gives offset 508.
                            offset_m = InStr(offset, check, LCase("marketCode"))
                            If offset_m = 0 Then
                                loop_end = True
                                Exit Do
                            End If
                            If offset_c < offset_m Then
                                loop_end = True
                                Exit Do
                            End If
                            offset = offset_m
                            offset = offset + Len("marketCode")
                            offset_m = InStr(offset, check, ">")
                            If offset_m = 0 Then
                                loop_end = True
                                Exit Do
                            End If
                            offset_m = offset_m + Len(">")
                            Dim offset2_m As Integer
                            offset2_m = InStr(offset_m, check, "<")

                            sijou = Mid(Data, offset_m, offset2_m - offset_m)
                            offset = offset2_m + Len("/span>" & vbLf) + 1
                        End If

                        ' 制度(信用取引区分)
                        If i_seido0 = 0 Then
                            seido = "現物"
                        Else
                            Dim offset_s2 As Integer
                            ' shinyouKbn must lie within the current cell, which ends at the next
                            ' </td>. Parsing then continues from that cell end, so the offset set
                            ' just before is replaced.
                            offset_s2 = InStr(offset, check, LCase("</td>"))
                            If offset_s2 = 0 Then
                                loop_end = True
                                Exit Do
                            End If

                            Dim str_seido As String
                            Dim offset_s0 As Object
                            offset_s0 = InStr(offset, check, "shinyouKbn")
                            offset_s0 = InStr(offset_s0, check, ">")
                            If offset_s0 = 0 Then
                                loop_end = True
                                Exit Do
                            End If
                            If offset_s2 < offset_s0 Then
                                loop_end = True
                                Exit Do
                            End If
                            offset_s0 = offset_s0 + Len(">")
                            Dim offset2_s0 As Object
                            offset2_s0 = InStr(offset_s0, check, "<")

                            str_seido = Mid(Data, offset_s0, offset2_s0 - offset_s0)
                            str_seido = Replace(str_seido, vbLf, "", , , vbTextCompare)
                            str_seido = Trim(str_seido)
                            offset = offset2_s0 + Len("/span>" & vbLf) + 1
                            seido = "制度(" & str_seido & ")"

                            offset = offset_s2
                        End If

                        ' A seido change restores the previous group's seido and market, so the
                        ' stored row keeps the values of the lots it summed.
                        If check_seido <> "" And check_seido <> seido Then
                            seido = check_seido
                            sijou = check_sijou
                            offset = o_s
                            Exit Do
                        End If
                        check_seido = seido
                        check_sijou = sijou

                        Dim offset_s3 As Integer

                        If i_seido0 = 0 Then
                            ' Bounds the quantity search to the current brand; if no later
                            ' meigaraInfo.do exists, the whole rest of Data is allowed.
                            offset_s3 = InStr(offset, check, LCase("meigaraInfo.do"))
                        Else
                            offset_s3 = InStr(offset, check, LCase("meigaraInfo.do"))
                        End If
                        If offset_s3 = 0 Then
                            offset_s3 = Len(Data)
                        End If


                        ' 保有株数(残)
                        Dim offset_zan As Integer
                        Dim offset_zan2 As Integer

                        If i_seido0 = 0 Then
                            ' 保有数量
                            offset_zan = InStr(offset, check, "col-03" & Chr(34) & " id=" & Chr(34) & "rawcol_")
                            If offset_zan = 0 Then
                                loop_end = True
                                Exit Do
                            End If

                            If offset_s3 < offset_zan Then
                                loop_end = True
                                Exit Do
                            End If

                            offset_zan = InStr(offset_zan, check, "<div>")
                            If offset_zan = 0 Then
                                loop_end = True
                                Exit Do
                            End If
                            offset_zan = offset_zan + Len("<div>")
                            offset_zan2 = InStr(offset_zan, check, "<")
                            If offset_zan2 = 0 Then
                                loop_end = True
                                Exit Do
                            End If

                            total_Volume = Int(total_Volume) + Int32.Parse(Replace(Mid(Data, offset_zan, offset_zan2 - offset_zan), ",", "", , , vbTextCompare))
                            offset = offset_zan2 + 1

                        Else
                            ' 保有数量
                            offset_zan = InStr(offset, check, "zanSuuryo")
                            If offset_zan = 0 Then
                                loop_end = True
                                Exit Do
                            End If

                            If offset_s3 < offset_zan Then
                                loop_end = True
                                Exit Do
                            End If

                            offset_zan = offset_zan + Len("zanSuuryo")
                            offset_zan = InStr(offset_zan, check, ">")
                            If offset_zan = 0 Then
                                loop_end = True
                                Exit Do
                            End If
                            offset_zan = offset_zan + Len(">")
                            offset_zan2 = InStr(offset_zan, check, "<")
                            If offset_zan2 = 0 Then
                                loop_end = True
                                Exit Do
                            End If

                            total_Volume = Int(total_Volume) + Int32.Parse(Replace(Mid(Data, offset_zan, offset_zan2 - offset_zan), ",", "", , , vbTextCompare))
                            offset = offset_zan2 + 1

                        End If

                        DebugPrint("GetPositionList   R:D007 i_check =" & i_seido0)
                    Loop While (i_seido0 <> 0)
                    ' Rows start at index 1, so the final count equals the number of filled rows
                    ' passed to editlist.
                    total_Lot_Number = total_Lot_Number + 1
                    ret_position(total_Lot_Number, 1) = gakusyou
                    ret_position(total_Lot_Number, 2) = sijou
                    ret_position(total_Lot_Number, 3) = brand
                    ' Str puts a leading space before non-negative numbers, so 300 is stored as "
                    ' 300".
                    ret_position(total_Lot_Number, 4) = Str(total_Volume)
                    ret_position(total_Lot_Number, 5) = seido
                    ret_position(total_Lot_Number, 6) = baibai
                    ret_position(total_Lot_Number, 7) = ""


                    ' Without loop_end in pass 0, offset stays just after the quantity, and the
                    ' outer loop searches for the next brand marker from there.
                    If loop_end = True Then
                        offset = offset_c
                        Exit Do
                    End If
                Loop While (i_seido0 <> 0)
            Loop


        Next


        ' editlist receives the row count and the array and builds the returned text from rows 1
        ' to total_Lot_Number.
        GetPositionList = editlist(total_Lot_Number, ret_position)

        DebugPrint("GetPositionList   R:D008")

        On Error GoTo 0
        Exit Function
' Reports the error through PutErrorMessage, then quits and clears the browser object, so the next
' call's IsNothing check logs in from scratch.
L1:
        PutErrorMessage(System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.Name, last_message, Err.Description, OUT状態)
        ObjIE_GMO.Quit()
        ObjIE_GMO = Nothing
        GetPositionList = ""
        On Error GoTo 0
    End Function
End Class
