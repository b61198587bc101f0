' Collects the trade history from a brokerage web site through an Internet Explorer automation
' object and returns the path of a CSV file built from it. GetTradeHistory makes sure a logged-in
' page is open, then calls GetRirekiList. GetRirekiList clicks through to the execution-history
' search and calls GetmeisaiList1 and, for some modes, GetmeisaiList2. Those two scrape table
' pages into the shared meisai array, which is then sorted, pre-matched and matched into OutTbl
' and rendered by Historylist. Every step reports failure by putting text containing 失敗 into the
' ByRef OUT状態 string. Option Compare Text makes the = and InStr comparisons below
' case-insensitive.
Option Compare Text

Imports mshtml


Imports System.Threading
Imports System.IO
Imports System.Runtime.InteropServices


Partial Public Class ClassSBIPC
    Inherits ClassBase
    ''' <summary>
    ''' Reset to 0 before each login attempt and scrape; after a failed Login a nonzero value
    ''' selects the timeout message instead of the login-error dialog.
    ''' </summary>
    Dim ErrCD As Integer
    ''' <summary>
    ''' Shared trade table, rows from 1 and columns 1 to 17, filled by GetmeisaiList1 and
    ''' GetmeisaiList2 and then read by PreMatching and TradeMatching.
    ''' </summary>
    Dim meisai(,) As String
    ''' <summary>
    ''' Filled by TradeMatching from meisai and read by Historylist for the aStart..aEnd range.
    ''' </summary>
    Dim OutTbl(,) As String
    ''' <summary>
    ''' Returns the CSV file path on success and an empty string when scraping or matching fails;
    ''' OUT状態 carries the failure text for the caller.
    ''' </summary>
    Function GetTradeHistory(aStart As Integer, aEnd As Integer, aMode As Integer, ByRef OUT状態 As String) As String
        On Error GoTo Err_
        DebugPrint(Me.GetType().FullName, "Log.txt")

        ErrCD = 0
        DebugPrint("TradeHistory   R:D001", "Log.txt")
        Dim vMeisai(7) As String
        GetTradeHistory = ""
        ' Errors are ignored here so that a missing or dead browser object simply leads to the
        ' re-login below instead of jumping to Err_; a page outside the ETGate path also drops the
        ' object to force a fresh login.
        On Error Resume Next
        Dim doc = CType(ObjIE_SBIPC.Document, HTMLDocument)
        If InStr(doc.url, "sbisec.co.jp/ETGate/") = 0 Then
            ObjIE_SBIPC = Nothing
        End If
        On Error GoTo Err_
        ' Or evaluates both sides; either a Nothing object or a DB null value sends the code
        ' through Logout and Login.
        If ObjIE_SBIPC Is Nothing Or IsDBNull(ObjIE_SBIPC) Then
            Logout()
            If Not Login() Then
                ' ErrCD still 0 means Login failed without recording a timeout, so the user gets a
                ' dialog; otherwise only the timeout status is returned.
                If ErrCD = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or &H40000, "")
                    OUT状態 = "失敗(ログインエラー)"
                    Exit Function
                Else
                    OUT状態 = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If
        End If

        DebugPrint("TradeHistory   R:D002", "Log.txt")

        ' GetRirekiList fills meisai from row 1 upward. The two matching steps below read only
        ' meisai and report a problem by leaving text in errstr1.
        GetRirekiList(meisai, aMode, OUT状態)
        ' Any status containing 失敗 from the scrape stops processing with an empty result; matching
        ' never runs on a partial table.
        If InStr(OUT状態, "失敗") > 0 Then
            GetTradeHistory = ""
            Exit Function

        End If

        DebugPrint("TradeHistory   R:D003", "Log.txt")

        Dim errstr1 As String
        Dim errlast_msg As String

        errstr1 = ""
        errlast_msg = ""

        DebugPrint("GetTradeHistory R:004", "Log.txt")

        PreMatching(meisai, errstr1)
        If errstr1 <> "" Then
            ' errlast_msg names the failing stage for the error log, because Err_Exit has no Err
            ' object to describe.
            errlast_msg = "PreMatching"
            GoTo Err_Exit
        End If

        DebugPrint("GetTradeHistory R:005", "Log.txt")

        TradeMatching(meisai, OutTbl, aStart, aEnd, errstr1)
        If errstr1 <> "" Then
            errlast_msg = "TradeMatching"
            GoTo Err_Exit
        End If
        DebugPrint("GetTradeHistory R:006", "Log.txt")

        ' Historylist produces the CSV text, which is held in the return value only until it is
        ' written out below.
        GetTradeHistory = Historylist(OutTbl, aStart, aEnd)

        DebugPrint("GetTradeHistory R:007", "Log.txt")


        ' GetTempFileName creates an empty .tmp file; replacing the extension gives a sibling name
        ' such as tmpA1B2.csv that the StreamWriter then creates.
        Dim tmp As String = System.IO.Path.GetTempFileName()
        tmp = tmp.Replace(".tmp", ".csv")

        Dim sw As New System.IO.StreamWriter(tmp)

        sw.Write(GetTradeHistory)
        sw.Close()

        ' From here the return value is the file path, not the CSV text.
        GetTradeHistory = tmp

        On Error GoTo 0
        Exit Function
' Runtime errors land here; the return value keeps whatever it held when the error occurred.
Err_:

        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName,
                    System.Reflection.MethodBase.GetCurrentMethod().Name, last_message(), Err.Description, OUT状態)
        On Error GoTo 0
        Exit Function
' Reached only from the two matching stages, so the error text comes from errstr1 and the stage
' name from errlast_msg.
Err_Exit:
        GetTradeHistory = ""
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, errlast_msg, last_message(), errstr1, OUT状態)
        On Error GoTo 0
    End Function
    ''' <summary>
    ''' Drives the site's pages in a fixed order: account management, trade history, the
    ''' execution-history search with a start date, and then the result pages. Each click is
    ''' followed by IE_CompleteM and a pause of m_option_sleep milliseconds before the next lookup.
    ''' Only the first link whose text matches is clicked.
    ''' </summary>
    Sub GetRirekiList(ByRef meisai(,) As String, aMode As Integer, ByRef OUT状態 As String)
        On Error GoTo Err_
        DebugPrint(Me.GetType().FullName, "Log.txt")
        Dim doc = CType(ObjIE_SBIPC.Document, HTMLDocument)

        DebugPrint("GetRirekiList   R:D001", "Log.txt")
        For Each aSubmit As HTMLAnchorElement In doc.getElementsByTagName("a")
            If InStr(aSubmit.innerHTML, "口座管理") > 0 Then
                DebugPrint("GetRirekiList   R:D0011", "Log.txt")
                aSubmit.click()

                Exit For
            End If
        Next aSubmit
        ' A true result from IE_CompleteM, which waits for a page containing the given text, is
        ' treated as a timeout.
        If IE_CompleteM(ObjIE_SBIPC, "取引履歴", 10, 10) Then
            OUT状態 = "失敗(IE TimeOut)"
            Exit Sub
        End If

        Call Thread.Sleep(m_option_sleep)

        DebugPrint("GetRirekiList   R:D0012", "Log.txt")
        For Each aSubmit As HTMLAnchorElement In doc.getElementsByTagName("a")
            If InStr(aSubmit.innerHTML, "取引履歴") > 0 Then
                DebugPrint("GetRirekiList   R:D0013", "Log.txt")
                aSubmit.click()

                Exit For
            End If
        Next aSubmit

        If IE_CompleteM(ObjIE_SBIPC, "約定履歴", 10, 10) Then
            OUT状態 = "失敗(IE TimeOut)"
            Exit Sub
        End If

        Call Thread.Sleep(m_option_sleep)

        DebugPrint("GetRirekiList   R:D0014", "Log.txt")
        Dim sName As String
        sName = ""

        ' aMode 0, 1 and 2 select the input with id all, sakiT or shinT; any other value leaves
        ' sName empty.
        If aMode = 0 Then
            sName = "all"
        ElseIf aMode = 1 Then
            sName = "sakiT"
        ElseIf aMode = 2 Then
            sName = "shinT"
        End If

        For Each aSubmit1 As HTMLInputElement In doc.getElementsByTagName("input")
            If aSubmit1.id = sName Then

                aSubmit1.click()
                Exit For
            End If
        Next aSubmit1

        ' The loop ends at ref_from_dd, so the year and month selects must come before the day
        ' select in the page to be set. The year comes from OptionValue on the select's HTML, and
        ' month and day become 01.
        For Each aSubmit2 As HTMLSelectElement In doc.getElementsByTagName("select")
            If aSubmit2.name = "ref_from_yyyy" Then

                aSubmit2.value = OptionValue(aSubmit2.outerHTML, 9)
            ElseIf aSubmit2.name = "ref_from_mm" Then

                aSubmit2.value = "01"
            ElseIf aSubmit2.name = "ref_from_dd" Then

                aSubmit2.value = "01"
                Exit For
            End If
        Next aSubmit2

        For Each aSubmit3 As HTMLInputElement In doc.getElementsByTagName("input")
            If aSubmit3.name = "ACT_search" Then
                DebugPrint("GetRirekiList   R:D0015", "Log.txt")
                aSubmit3.click()

                Exit For
            End If
        Next aSubmit3

        If IE_CompleteM(ObjIE_SBIPC, "", 10, 10) = 1 Then
            OUT状態 = "失敗(IE TimeOut)"
            Exit Sub
        End If
        Call Thread.Sleep(m_option_sleep)
        DebugPrint("GetRirekiList   R:D002", "Log.txt")

        ' j is the running row count shared by both scrape passes. GetmeisaiList1 advances it,
        ' GetmeisaiList2 appends after it, and meisaisort receives the final count.
        Dim j As Integer
        j = 0

        GetmeisaiList1(meisai, j, OUT状態)
        If InStr(OUT状態, "失敗") > 0 Then
            Exit Sub
        End If

        ' Mode 1 skips the margin settlement-details pass, so only execution-history rows are
        ' collected.
        If aMode <> 1 Then
            For Each aSubmit As HTMLAnchorElement In doc.getElementsByTagName("a")
                If aSubmit.innerText = "信用決済明細" Then
                    DebugPrint("GetRirekiList   R:D0021", "Log.txt")
                    aSubmit.click()
                    Exit For
                End If
            Next aSubmit
            If IE_CompleteM(ObjIE_SBIPC, "", 10, 10) = 1 Then
                OUT状態 = "失敗(IE TimeOut)"
                Exit Sub
            End If
            Call Thread.Sleep(m_option_sleep)
            DebugPrint("GetRirekiList   R:D0022", "Log.txt")
            For Each aSubmit1 As HTMLInputElement In doc.getElementsByTagName("input")
                ' The input with id none is clicked before the same date range and search are
                ' applied to the settlement-details page.
                If aSubmit1.id = "none" Then
                    DebugPrint("GetRirekiList   R:D0023", "Log.txt")
                    aSubmit1.click()

                    Exit For
                End If
            Next aSubmit1
            DebugPrint("GetRirekiList   R:D0024", "Log.txt")

            For Each aSubmit2 As HTMLSelectElement In doc.getElementsByTagName("select")
                If aSubmit2.name = "ref_from_yyyy" Then

                    aSubmit2.value = OptionValue(aSubmit2.outerHTML, 9)
                ElseIf aSubmit2.name = "ref_from_mm" Then

                    aSubmit2.value = "01"
                ElseIf aSubmit2.name = "ref_from_dd" Then

                    aSubmit2.value = "01"
                    Exit For
                End If
            Next aSubmit2

            For Each aSubmit3 As HTMLInputElement In doc.getElementsByTagName("input")

                If aSubmit3.name = "ACT_search" Then

                    aSubmit3.click()

                    Exit For
                End If
            Next aSubmit3
            If IE_CompleteM(ObjIE_SBIPC, "", 10, 10) = 1 Then
                OUT状態 = "失敗(IE TimeOut)"
                Exit Sub
            End If
            Call Thread.Sleep(m_option_sleep)

            DebugPrint("GetRirekiList   R:D003", "Log.txt")

            GetmeisaiList2(meisai, j, OUT状態)
            If InStr(OUT状態, "失敗") > 0 Then
                Exit Sub
            End If

        End If

        DebugPrint("GetRirekiList   R:D004", "Log.txt")

        ' Sorting runs only when every page step succeeded, because each failure above exits
        ' first.
        meisaisort(meisai, j)

        On Error GoTo 0
        Exit Sub
Err_:

        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName,
            System.Reflection.MethodBase.GetCurrentMethod().Name, last_message(), Err.Description, OUT状態)
        On Error GoTo 0
        Exit Sub
    End Sub


    ''' <summary>
    ''' Scrapes every page of the execution-history table into meisai starting at row m+1, following
    ''' the 次へ link until none is found. m is left at the last row written.
    ''' </summary>
    Sub GetmeisaiList1(ByRef meisai(,) As String, ByRef m As Integer, ByRef OUT状態 As String)
        Dim haigou(,) As String
        Dim buf(,) As String
        Dim imax As Integer

        On Error GoTo Err_
        Dim k As String
        DebugPrint(Me.GetType().FullName, "Log.txt")

        ErrCD = 0
        DebugPrint("GetmeisaiList1   R:D001", "Log.txt")
        Dim doc = CType(ObjIE_SBIPC.Document, HTMLDocument)
        k = ""
        ' GetTableCells fills haigou with the cells and sets imax to the last row; up to 1000 rows
        ' and 20 columns fit.
        ReDim haigou(1000, 20)
        ReDim buf(1000, 20)

        Dim j As Integer
        j = 0
        Dim nextpage As Integer
        Do
            For Each aSubmit1 As HTMLTable In doc.getElementsByTagName("table")
                ' The table is picked by its text starting with 約定日; k keeps its HTML for
                ' GetTableCells.
                If Left(aSubmit1.innerText, 3) = "約定日" Then
                    k = aSubmit1.outerHTML
                    Exit For
                End If
            Next

            GetTableCells(k, haigou, buf, imax)
            DebugPrint("GetRirekiList1   R:D0011 imax=" & imax, "Log.txt")

            ' Rows from 2 on are data; each row is kept only if column 3 contains 株式現物 or 信新.
            For j = 2 To imax
                If Not (InStr(haigou(j, 3), "株式現物") = 0 And InStr(haigou(j, 3), "信新") = 0) Then
                    m = m + 1

                    ' Columns 1 to 3 all come from cell 2, split with cutoff at different
                    ' delimiters.
                    meisai(m, 1) = cutoff(haigou(j, 2), "?", " &nbsp", 1, 0, 0)
                    meisai(m, 2) = cutoff(haigou(j, 2), ";", "", 1, 0, 0)
                    meisai(m, 3) = cutoff(haigou(j, 2), "", "?", 1, 0, 0)

                    If InStr(haigou(j, 3), "株式現物") > 0 Then
                        If InStr(haigou(j, 3), "買") > 0 Then
                            ' Dates are taken as yy/mm/dd, so the slashes are removed and 20 is
                            ' prefixed, giving 20yymmdd; buys fill column 4 and sells fill column
                            ' 5.
                            meisai(m, 4) = "20" & Replace(haigou(j, 1), "/", "")
                            meisai(m, 5) = ""
                            meisai(m, 10) = Replace(cutoff(haigou(j, 4), "?", "", 1, 0, 0), ",", "")
                            meisai(m, 11) = ""
                        Else
                            meisai(m, 4) = ""
                            meisai(m, 5) = "20" & Replace(haigou(j, 1), "/", "")
                            meisai(m, 10) = ""
                            meisai(m, 11) = Replace(cutoff(haigou(j, 4), "?", "", 1, 0, 0), ",", "")
                        End If

                        If InStr(haigou(j, 3), "買") > 0 Then
                            ' For cash trades column 6 carries the amount with commas removed,
                            ' negated for buys, so 1,234 bought becomes -1234.
                            meisai(m, 6) = "-" & Replace(cutoff(haigou(j, 6), "?", "", 6, 0, 0), ",", "")
                        Else
                            meisai(m, 6) = Replace(cutoff(haigou(j, 6), "?", "", 6, 0, 0), ",", "")
                        End If
                        meisai(m, 7) = "現物"

                        ' Cash rows always get 買建 and type 1. The buy or sell side is recorded
                        ' only by which of columns 14/15 or 16/17 receive the quantity and amount.
                        meisai(m, 8) = "買建"
                        ' Column 9 takes the part of cell 4 before the ? delimiter, and columns 10
                        ' or 11 take the part after it.
                        meisai(m, 9) = Replace(cutoff(haigou(j, 4), "", "?", 1, 0, 0), ",", "")
                        meisai(m, 12) = "1"
                        meisai(m, 13) = ""
                        If InStr(haigou(j, 3), "買") > 0 Then
                            meisai(m, 14) = meisai(m, 9)
                            meisai(m, 15) = meisai(m, 6)
                        Else
                            meisai(m, 16) = meisai(m, 9)
                            meisai(m, 17) = meisai(m, 6)

                        End If
                    Else
                        ' New margin positions carry only an open date, with no amount. The term
                        ' is 制度 when column 3 mentions (6ヶ月) and 無期限 otherwise, and the side comes
                        ' from whether 買 appears.
                        meisai(m, 4) = "20" & Replace(haigou(j, 1), "/", "")
                        meisai(m, 5) = ""
                        meisai(m, 6) = ""
                        If InStr(haigou(j, 3), "(6ヶ月)") > 0 Then
                            meisai(m, 7) = "信用(制度)"
                        Else
                            meisai(m, 7) = "信用(無期限)"
                        End If
                        meisai(m, 10) = Replace(cutoff(haigou(j, 4), "?", "", 1, 0, 0), ",", "")
                        meisai(m, 11) = ""
                        If InStr(haigou(j, 3), "買") <> 0 Then
                            meisai(m, 8) = "買建"
                        Else
                            meisai(m, 8) = "売建"
                        End If

                        meisai(m, 9) = Replace(cutoff(haigou(j, 4), "", "?", 1, 0, 0), ",", "")
                        meisai(m, 11) = ""
                        meisai(m, 12) = "2"
                        meisai(m, 13) = ""
                    End If


                End If
            Next

            DebugPrint("GetmeisaiList1   R:D002 ", "Log.txt")

            ' nextpage stays 0 unless a 次へ link was clicked, which ends the loop; each new page's
            ' rows are appended because m keeps growing.
            nextpage = 0

            For Each aSubmit As HTMLAnchorElement In doc.getElementsByTagName("a")
                If InStr(aSubmit.innerText, "次へ") > 0 Then
                    nextpage = 1

                    aSubmit.click()

                    If IE_CompleteM(ObjIE_SBIPC, "", 10, 10) = 1 Then
                        OUT状態 = "失敗(IE TimeOut)"
                        Exit Sub
                    End If
                    Call Thread.Sleep(m_option_sleep)
                    DebugPrint("GetmeisaiList1   R:D003", "Log.txt")

                    Exit For
                End If

            Next

        Loop While nextpage <> 0
        DebugPrint("GetmeisaiList1   R:D004 m=" & m, "Log.txt")
        On Error GoTo 0
        Exit Sub
Err_:

        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName,
            System.Reflection.MethodBase.GetCurrentMethod().Name, last_message(), Err.Description, OUT状態)
        On Error GoTo 0
        Exit Sub
    End Sub

    ''' <summary>
    ''' Scrapes the margin settlement-details pages, where each settled trade spans three table
    ''' rows, and appends one meisai row per trade after row m.
    ''' </summary>
    Sub GetmeisaiList2(ByRef meisai(,) As String, ByRef m As Integer, ByRef OUT状態 As String)
        Dim haigou(,) As String
        Dim buf(,) As String
        Dim imax As Integer

        On Error GoTo Err_
        Dim k As String
        DebugPrint(Me.GetType().FullName, "Log.txt")

        ErrCD = 0
        DebugPrint("GetmeisaiList2   R:D001", "Log.txt")
        Dim doc = CType(ObjIE_SBIPC.Document, HTMLDocument)
        k = ""
        ReDim haigou(1000, 20)
        ReDim buf(1000, 20)
        Dim nextpage As Integer
        Dim j As Integer
        j = 0
        Do
            Dim kk As Integer
            kk = 0

            For Each aSubmit1 As HTMLTable In doc.getElementsByTagName("table")
                If kk = 1 Then
                    k = cutoff(aSubmit1.outerHTML, ">取引", "</Table>", 1, 0, 0)
                    Exit For
                End If
                ' The data table is the one that follows the table whose trimmed text starts with
                ' 取引銘柄; kk marks that the next table is the one to cut.
                If Left(trimx(aSubmit1.innerText, 0), 4) = "取引銘柄" Then
                    kk = 1
                End If
            Next

            GetTableCells(k, haigou, buf, imax)
            DebugPrint("GetRirekiList2   R:D0011 imax=" & imax, "Log.txt")

            ' Starting at row 3 in steps of 3, row j holds the name and term, row j+1 the open
            ' date, side, quantity, prices and amount, and row j+2 the settlement date. Stopping
            ' at imax-2 keeps j+2 within the table, so with imax 11, j takes the values 3, 6 and
            ' 9.
            For j = 3 To imax - 2 Step 3
                m = m + 1

                Dim n As Integer
                n = 0
                meisai(m, 1) = cutoff(haigou(j, 2), "&nbsp;", "&nbsp", n, n, 0)
                meisai(m, 3) = cutoff(haigou(j, 2), "&nbsp;", "&nbsp", n, 0, 0)
                meisai(m, 2) = cutoff(haigou(j, 2), "/&nbsp;", "", 1, 0, 0)
                meisai(m, 4) = "20" & Replace(cutoff(haigou(j + 1, 1), "", "?", 1, 0, 0), "/", "")
                meisai(m, 5) = "20" & Replace(haigou(j + 2, 1), "/", "")

                ' The profit figure drops commas and a leading plus sign, so +1,500 becomes 1500
                ' while negative values keep their sign.
                meisai(m, 6) = Replace(Replace(haigou(j + 1, 9), ",", ""), "+", "")
                If InStr(haigou(j, 1), "(6ヶ月)") > 0 Then
                    meisai(m, 7) = "信用(制度)"
                Else
                    meisai(m, 7) = "信用(無期限)"
                End If
                If InStr(haigou(j + 1, 2), "買建") > 0 Then
                    meisai(m, 8) = "買建"
                Else
                    meisai(m, 8) = "売建"
                End If
                meisai(m, 9) = Replace(cutoff(haigou(j + 1, 2), "?", "", 1, 0, 0), ",", "")
                meisai(m, 10) = Replace(cutoff(haigou(j + 1, 3), "", "?", 1, 0, 0), ",", "")
                meisai(m, 11) = Replace(cutoff(haigou(j + 1, 3), "?", "", 1, 0, 0), ",", "")
                ' Settled margin trades are type 2 and copy quantity and amount into columns 16
                ' and 17, the same slots GetmeisaiList1 uses for cash sells.
                meisai(m, 12) = "2"

                meisai(m, 13) = ""
                meisai(m, 16) = meisai(m, 9)
                meisai(m, 17) = meisai(m, 6)
            Next

            DebugPrint("GetmeisaiList2   R:D002", "Log.txt")
            nextpage = 0

            For Each aSubmit As HTMLAnchorElement In doc.getElementsByTagName("a")
                If InStr(aSubmit.innerText, "次へ") > 0 Then
                    nextpage = 1
                    aSubmit.click()
                    If IE_CompleteM(ObjIE_SBIPC, "", 10, 10) = 1 Then
                        OUT状態 = "失敗(IE TimeOut)"
                        Exit Sub
                    End If
                    Call Thread.Sleep(m_option_sleep)
                    DebugPrint("GetmeisaiList2   R:D003", "Log.txt")


                    Exit For
                End If
            Next
        Loop While nextpage <> 0
        DebugPrint("GetmeisaiList2   R:D004 m=" & m, "Log.txt")
        On Error GoTo 0
        Exit Sub
Err_:

        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName,
            System.Reflection.MethodBase.GetCurrentMethod().Name, last_message(), Err.Description, OUT状態)
        On Error GoTo 0
        Exit Sub

    End Sub
End Class
