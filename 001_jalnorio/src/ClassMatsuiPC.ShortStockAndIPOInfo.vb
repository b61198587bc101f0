' Scrapes stock lists and IPO details from a broker's web pages by driving Internet Explorer
' through COM, and hands the results back as text or temporary CSV files. GetShortStockList clicks
' a download link, then reads the newest downloaded margin CSV. GetShortStockList1 instead opens
' the CSV URL directly and parses the text the browser renders. GetIPOPOInfo reuses the shared
' session browser ObjIE_matsuiPC, logging in if it is missing, and walks from the frame page to
' the IPO table. It then writes the scraped rows to a temporary CSV and returns its path. Option
' Compare Text makes the =, <> and InStr string comparisons below case-insensitive.
Option Compare Text
Option Explicit On
Imports System.Runtime.InteropServices

Partial Public Class ClassMatsuiPC
    Inherits ClassBase

    ''' <summary>
    ''' Text handed to IE_CompleteM after navigating to public pages; 確認文2 is passed instead for the
    ''' logged-in frame pages.
    ''' </summary>
    Private Const 確認文 As String = "Matsui Securities"
    Private Const 確認文2 As String = "サポート"
    ''' <summary>
    ''' Win32 FindWindowA returns a zero handle when no top-level window matches both the class and
    ''' the title; "#32770" is the standard dialog window class.
    ''' </summary>
    Private Declare Function FindWindow Lib "User32.dll" Alias "FindWindowA"(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    ''' <summary>
    ''' Shared, so the IPO list URL built from the session ID is kept across instances and calls.
    ''' </summary>
    Private Shared ipo_url As String

    ''' <summary>
    ''' Returns one line per listed code as "code&lt;TAB&gt;market letter", with lines joined by
    ''' CRLF. It also writes the same text to a temporary .csv file whose name is not returned.
    ''' </summary>
    Public Function GetShortStockList() As String
        Dim ObjIE As SHDocVw.InternetExplorer
        Dim m_result As String
        Dim iieElm As MSHTML.IHTMLElement
        Dim m_search As String
        Dim i, j As Integer
        Dim i1 As Integer
        Dim csv_filename As String
        Dim max_day As Date
        Dim tmp_day As Date
        Dim fr As System.IO.StreamReader
        Dim sLine As String
        Dim vColmlist() As String
        Dim mArr(,) As Object, mGY As Integer
        Dim strResult2 As String
        Dim new_kasimei As String
        Dim tmp_file_name As String
        Dim sFile As String
        m_result = ""
        '*** InternetExplorerオブジェクトの生成 ***
        ObjIE = CreateObject("InternetExplorer.application", "")
        ObjIE.Visible = True
        ObjIE.Navigate("http://www.matsui.co.jp/service/margin/s-margin/list/#01")
        IE_CompleteM(ObjIE, 確認文, 10, 10000) 'IE完了チェック
        System.Threading.Thread.Sleep(m_option_sleep)
        m_search = ""

        ' Each matching anchor is clicked through a page-script setTimeout, so the click runs one
        ' second later inside the page. The 3-second sleep gives the download prompt time to
        ' appear.
        For i = 0 To ObjIE.Document.all.length - 1
            iieElm = CType(ObjIE.Document.all(i), MSHTML.IHTMLElement)
            If LCase(iieElm.tagName) = "a" And (InStr(iieElm.outerHTML, "無期限信用取引「売建」取扱銘柄") > 0) Then
                ObjIE.Document.Script.setTimeout("javascript:document.all(" & i & ").click()", 1000)
                System.Threading.Thread.Sleep(3000)
                ' A standard dialog titled "Internet Explorer" means the download prompt is
                ' showing. Alt+S answers it and ends the scan; otherwise the scan goes on to later
                ' anchors.
                i1 = If(FindWindow("#32770", "Internet Explorer") = IntPtr.Zero, 0, 1)
                If i1 <> 0 Then    '表示されていた！        
                    System.Windows.Forms.SendKeys.SendWait("%S") '申し訳ございません CTRL+W がエラー！
                    Exit For
                End If
            End If
        Next i

        System.Threading.Thread.Sleep(1000)
        ObjIE.Quit()

        DebugPrint("Getshortstocklist R:0051", "Log.txt")

        If m_Path = "" Then
            tmp_file_name = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) 'C:\Users\user\Documents
            j = InStrRev(tmp_file_name, "\")
            tmp_file_name = Left(tmp_file_name, j - 1) & "\Downloads\"
        Else
            tmp_file_name = m_Path
        End If
        max_day = Date.MinValue

        ' Keeps the newest file whose name contains g_margin_list. Because the comparison is
        ' strict, a file with the same timestamp as the current pick does not replace it.
        For Each sFile In System.IO.Directory.GetFiles(tmp_file_name, "*.csv")
            If (InStr(sFile, "g_margin_list") > 0) Then
                tmp_day = FileDateTime(sFile)
                If tmp_day > max_day Then
                    max_day = tmp_day
                    csv_filename = sFile
                End If
            End If
        Next

        DebugPrint("Getshortstocklist R:006 filename=" & csv_filename, "Log.txt")

        ' Encoding.Default is the system ANSI code page under .NET Framework, which matches how
        ' the CSV is read here.
        fr = New System.IO.StreamReader(csv_filename, System.Text.Encoding.Default)

        ' Only the first three fields of a line are kept, since the second bound is 3. Lines past
        ' 9000 stop the read.
        ReDim mArr(50000, 3)
        ' i counts lines from 1, so row 1 holds the header and the output loop starts at 2.
        i = 0
        Do Until fr.Peek() < 0
            i = i + 1
            sLine = fr.ReadLine()
            If i > 9000 Then Exit Do
            vColmlist = Split(sLine, ",")
            For mGY = 1 To Math.Min(vColmlist.Length(), 3)
                ' Double quotes become % here and are turned back into quotes after joining. Any
                ' literal % in the data therefore also comes out as a quote.
                mArr(i, mGY) = Replace(vColmlist(mGY - 1), Chr(34), "%")
            Next
        Loop
        fr.Close()

        Dim m As Integer
        m = i
        m_result = ""

        ' Column 3 holds the market name. The first character found, checked in the order 東, 名, 福,
        ' 札, gives t, n, f or s; no match leaves the letter empty. For example, "東証" gives "t".
        For i = 2 To m
            new_kasimei = ""
            If InStr(mArr(i, 3), "東") > 0 Then
                new_kasimei = "t"
            ElseIf InStr(mArr(i, 3), "名") > 0 Then
                new_kasimei = "n"
            ElseIf InStr(mArr(i, 3), "福") > 0 Then
                new_kasimei = "f"
            ElseIf InStr(mArr(i, 3), "札") > 0 Then
                new_kasimei = "s"
            End If
            m_result = m_result & mArr(i, 1) & Chr(9) & new_kasimei
            ' A CRLF goes between lines but not after the last one.
            If i <> m Then
                m_result = m_result & vbCrLf
            End If
        Next
        m_result = Replace(m_result, "%", Chr(34))

        DebugPrint("Getshortstocklist R:0074", "Log.txt")

        '作業用一時ファイルに保存
        strResult2 = System.IO.Path.GetTempFileName
        ' GetTempFileName creates an empty .tmp file. That file is deleted, and its name is reused
        ' with .csv in place of .tmp.
        System.IO.File.Delete(strResult2)
        strResult2 = strResult2.Replace(".tmp", ".csv")
        Dim objSW As New System.IO.StreamWriter(strResult2)
        objSW.Write(m_result)
        objSW.Close()

        GetShortStockList = m_result


    End Function
    ''' <summary>
    ''' Returns "code,market letter" lines joined by CRLF, built from the CSV that the browser shows
    ''' as plain text.
    ''' </summary>
    Public Function GetShortStockList1() As String
        Dim ObjIE As SHDocVw.InternetExplorer
        Dim m_result As String
        Dim m_csv As String
        Dim i, j As Integer
        Dim vCol() As String
        Dim vKasiCol() As String
        Dim m_kasimei As String
        Dim new_kasimei As String
        m_result = ""
        '*** InternetExplorerオブジェクトの生成 ***
        ObjIE = CreateObject("InternetExplorer.application", "")
        ObjIE.Visible = True
        ObjIE.Navigate("http://www.matsui.co.jp/service/margin/g_margin_list.csv")
        IE_CompleteM(ObjIE, 確認文, 10, 10000) 'IE完了チェック
        System.Threading.Thread.Sleep(m_option_sleep)
        m_csv = DirectCast(ObjIE.Document, MSHTML.HTMLDocument).body.outerHTML
        ' The page body is cut between the <pre> markers and split on LF. Element 0 is the header,
        ' and the last element, after the trailing LF, is skipped by the Length - 2 bound. For
        ' example, "h\na\nb\n" gives four elements, and only i = 1 and 2 are read.
        vCol = Split(cutoff(m_csv, "<pre>", "</pre>", 1, 0, 0), vbLf)
        m_result = ""
        For i = 1 To vCol.Length() - 2
            vKasiCol = Split(vCol(i), ",")
            new_kasimei = ""
            ' Index 2 is the third field. The market letters follow the same order of checks as in
            ' GetShortStockList.
            If InStr(vKasiCol(2), "東") > 0 Then
                new_kasimei = "t"
            ElseIf InStr(vKasiCol(2), "名") > 0 Then
                new_kasimei = "n"
            ElseIf InStr(vKasiCol(2), "福") > 0 Then
                new_kasimei = "f"
            ElseIf InStr(vKasiCol(2), "札") > 0 Then
                new_kasimei = "s"
            End If
            If i > 1 Then
                m_result = m_result + vbCrLf
            End If
            m_result = m_result + vKasiCol(0) + "," + new_kasimei
        Next
        GetShortStockList1 = m_result
    End Function

    ''' <summary>
    ''' Only a区分 "IPO" is accepted, and case is ignored under Option Compare Text. The result is a
    ''' temp CSV path, "銘柄無し" when there are no issues, or "" on failure, with aErr describing the
    ''' outcome.
    ''' </summary>
    Public Function GetIPOPOInfo(ByVal a区分 As String, ByRef aErr As String) As String
        Dim thedocument As MSHTML.HTMLDocument
        Dim aAnchorElm As MSHTML.HTMLAnchorElement
        Dim element As Object, element2 As Object, element3 As Object
        Dim aTableElm As MSHTML.HTMLTable
        Dim ipo_number As Integer
        Dim vi As Integer
        Dim k As Integer
        Dim kari As String
        Dim vmei As String

        Dim aKikan1(,) As String
        Dim aKikan2(,) As String
        Dim aKikan1_min As Integer
        Dim aKikan2_max As Integer

        Dim m_result As String

        Dim csv_filename As String

        'ポエラーの可能性
        GetIPOPOInfo = ""
        On Error GoTo Err_GetIPOPOInfo

        timeout_flag = 0    'タイムアウト判定用変数の初期化

        aErr = ""
        If a区分 <> "IPO" Then
            aErr = "区分コードエラー"
            Exit Function
        End If

        DebugPrint("GetIPOPOInfo R:000", "Log.txt")
        CheckObjIE(ObjIE_matsuiPC)
        On Error GoTo Err_GetIPOPOInfo
        ' Without a live session browser it logs out and logs in again. timeout_flag, reset above,
        ' tells a browser timeout apart from a failed login.
        If ObjIE_matsuiPC Is Nothing Or IsDBNull(ObjIE_matsuiPC) Then
            Logout()
            If Not (Login()) Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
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

        thedocument = DirectCast(ObjIE_matsuiPC.Document, MSHTML.HTMLDocument)

        ' The first frame's src is cached in urlf, so later calls reuse it without reading the
        ' frame page again.
        If urlf = "" Then
            urlf = thedocument.getElementsByTagName("frame").item(0).src
        End If
        DebugPrint("GetIPOPOInfo R:002", "Log.txt")

        ObjIE_matsuiPC.Visible = False
        ObjIE_matsuiPC.Navigate(urlf)
        ' Any nonzero result from IE_CompleteM is reported as a timeout.
        If IE_CompleteM(ObjIE_matsuiPC, 確認文2, 10, 10000) <> 0 Then
            aErr = "失敗(IE TimeOut)"
            GetIPOPOInfo = ""
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)
        DebugPrint("GetIPOPOInfo R:003", "Log.txt")
        thedocument = DirectCast(ObjIE_matsuiPC.Document, MSHTML.HTMLDocument)
        ' Only the first anchor whose text contains 株式取引 is clicked.
        For Each aAnchorElm In thedocument.getElementsByTagName("A")
            If InStr(aAnchorElm.innerText, "株式取引") > 0 Then
                aAnchorElm.click()
                Exit For
            End If
        Next aAnchorElm

        If IE_CompleteM(ObjIE_matsuiPC, 確認文2, 10, 10000) <> 0 Then
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        DebugPrint("GetIPOPOInfo R:004", "Log.txt")

        thedocument = DirectCast(ObjIE_matsuiPC.Document, MSHTML.HTMLDocument)
        ' The part of the URL after ".jsp" is the session suffix. Appending it to the IPO list
        ' servlet path keeps the request inside the logged-in session.
        session_ID = cutoff(thedocument.url, ".jsp", "", 1, 0, 0)
        ipo_url = "https://www.deal.matsui.co.jp/servlet/ITS/stock/IpoDescList" + session_ID
        ObjIE_matsuiPC.Navigate(ipo_url)
        IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000)
        System.Threading.Thread.Sleep(m_option_sleep)
        ObjIE_matsuiPC.Visible = True
        thedocument = DirectCast(ObjIE_matsuiPC.Document, MSHTML.HTMLDocument)
        '2020-07
        aTableElm = Nothing

        ' The header cell reading exactly 申告受付, ignoring CRLF, is found first. Three parentElement
        ' steps go from td to tr to tbody to table.
        For Each element In thedocument.getElementsByTagName("td")
            If Replace(element.innerText, vbCrLf, "") = "申告受付" Then
                aTableElm = element.parentElement.parentElement.parentElement
                Exit For
            End If
        Next element

        DebugPrint("GetIPOPOInfo   R:D005", "Log.txt")

        ' Index 0 is never used. Columns 1–10 and up to 100 issues fit in these bounds.
        ReDim aKikan1(100, 10) '2020-07 ipo_number = 50にしないと収まらない
        ReDim aKikan2(100, 10) '最大50個の新規公開銘柄を想定
        If InStr(aTableElm.innerText, "現在取扱っている新規公開銘柄はありません。") > 0 Then
            GetIPOPOInfo = "銘柄無し"
            aErr = "失敗(銘柄無し)"
            ObjIE_matsuiPC.Quit()
            ObjIE_matsuiPC = Nothing
            Exit Function
        End If

        ipo_number = 0
        vi = 0
        ' The first two rows are headers. From row 3, each issue spans two rows: odd rows (3, 5,
        ' …) start a new vi and fill columns 1, 2, 4, 5, 6, 7 and 9. The even row after it fills
        ' columns 3, 8 and 10 of the same vi. For example, rows 3 and 4 become issue 1.
        For Each element2 In aTableElm.getElementsByTagName("tr")
            ipo_number = ipo_number + 1
            If ipo_number > 2 Then

                If ipo_number Mod 2 = 1 Then
                    vi = vi + 1
                    element = element2.getElementsByTagName("td").item(1)

                    ' The issue name is the cell text before 目論見書, with line breaks removed.
                    vmei = cutoff(element.innerText, "", "目論見書", 1, 0, 0)
                    aKikan1(vi, 1) = "銘柄"
                    aKikan2(vi, 1) = Replace(vmei, vbCrLf, "")
                    element = element2.getElementsByTagName("td").item(2)
                    aKikan1(vi, 2) = "仮条件"
                    ' Values that may contain commas are wrapped in quotes so each stays one CSV
                    ' field.
                    aKikan2(vi, 2) = Chr(34) & element.innerText & Chr(34)
                    element = element2.getElementsByTagName("td").item(3)
                    aKikan1(vi, 4) = "需要申告期間"
                    aKikan2(vi, 4) = Replace(element.innerText, vbCrLf, "")
                    element = element2.getElementsByTagName("td").item(4)
                    aKikan1(vi, 5) = "購入申込期間"
                    aKikan2(vi, 5) = Replace(element.innerText, vbCrLf, "")
                    element = element2.getElementsByTagName("td").item(5)
                    aKikan1(vi, 6) = "上場日"
                    aKikan2(vi, 6) = Replace(element.innerText, vbCrLf, "")
                    element = element2.getElementsByTagName("td").item(6)
                    aKikan1(vi, 7) = "申告値段"
                    aKikan2(vi, 7) = Chr(34) + element.innerText + Chr(34)
                    element = element2.getElementsByTagName("td").item(7)
                    aKikan1(vi, 9) = "申告日"
                    aKikan2(vi, 9) = element.innerText
                Else
                    element = element2.getElementsByTagName("td").item(0)
                    aKikan1(vi, 3) = "申告上限"
                    aKikan2(vi, 3) = Chr(34) + element.innerText + Chr(34)
                    element = element2.getElementsByTagName("td").item(1)
                    aKikan1(vi, 8) = "申告数"
                    aKikan2(vi, 8) = Chr(34) + element.innerText + Chr(34)
                    element = element2.getElementsByTagName("td").item(2)
                    aKikan1(vi, 10) = "状態"
                    aKikan2(vi, 10) = element.innerText
                End If
            End If

        Next element2

        DebugPrint("GetIPOPOInfo R:006", "Log.txt")

        '2020-07
        k = vi

        If k = 0 Then
            GetIPOPOInfo = "銘柄無し"
            aErr = "失敗(銘柄無し)"
            ObjIE_matsuiPC.Quit()
            ObjIE_matsuiPC = Nothing
            Exit Function
        End If

        DebugPrint("GetIPOPOInfo R:007", "Log.txt")
        m_result = ""
        ' Each issue is written as a "■■■" line followed by ten "label,value" lines in column
        ' order 1 to 10.
        For vi = 1 To k
            m_result = m_result + "■■■" + vbCrLf
            For jjj As Integer = 1 To 10
                m_result = m_result + aKikan1(vi, jjj) + "," + aKikan2(vi, jjj) + vbCrLf
            Next
        Next
        csv_filename = System.IO.Path.GetTempFileName
        System.IO.File.Delete(csv_filename)
        csv_filename = csv_filename.Replace(".tmp", ".csv")
        Dim objSW As New System.IO.StreamWriter(csv_filename)
        objSW.Write(m_result)
        objSW.Close()

        GetIPOPOInfo = csv_filename

        DebugPrint("GetIPOPOInfo R:008", "Log.txt")

        ' Quitting and clearing the shared browser means the next call logs in again through the
        ' Nothing check above.
        ObjIE_matsuiPC.Quit()
        ObjIE_matsuiPC = Nothing

        On Error GoTo 0
        Exit Function

        '2020-07
Err_GetIPOPOInfo:
        ' Any runtime error after the handler is set ends here. The method returns "" and reports
        ' the class and method names, last_message() and Err.Description along with the current
        ' aErr.
        GetIPOPOInfo = ""
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName,
                        System.Reflection.MethodBase.GetCurrentMethod().Name, last_message(), Err.Description, aErr)
        On Error GoTo 0
        Exit Function
    End Function


End Class
