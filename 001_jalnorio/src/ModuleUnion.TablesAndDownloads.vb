Option Compare Text
Option Explicit On

Imports System.Text.RegularExpressions

Imports System.Security
Imports System.Web

Partial Module ModuleUnion

    ''' <summary>
    ''' When True, the popup-block message boxes are not shown.
    ''' </summary>
    Public g_option_ダイアログ非表示 As Boolean

    ''' <summary>
    ''' This is the interface requested from AccessibleObjectFromWindow, so it must hold the
    ''' IAccessible ID before any download routine runs.
    ''' </summary>
    Public IID_Iaccessible As Guid = New Guid("618736E0-3C3D-11CF-810C-00AA00389B71")

    Declare Auto Function FindWindowEx Lib "user32" (hWndParent As Integer, hWndChildAfter As Integer, lpszClass As String, lpszWindow As String) As Integer
    Declare Function AccessibleObjectFromWindow Lib "oleacc" (hwnd As IntPtr, dwObjectID As IntPtr, ByRef riid As Guid, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.IUnknown)> ByRef ppvObject As Object) As Integer

    ''' <summary>
    ''' Presses Open on IE's download bar: the first element under acc named 開く or Open.
    ''' </summary>
    Public Sub Clickopen(acc As Accessibility.IAccessible)
        PressOpen(acc)
    End Sub

    ''' <summary>
    ''' Like Clickopen; sw becomes 2 once Open was pressed.
    ''' </summary>
    Public Sub Clickopen_GMO(acc As Accessibility.IAccessible, ByRef sw As Integer)
        If PressOpen(acc) Then sw = 2
    End Sub

    Private Function PressOpen(acc As Accessibility.IAccessible) As Boolean
        For i As Integer = 1 To acc.accChildCount
            Dim child As Object = Nothing
            Try
                child = acc.accChild(i)
            Catch ex As Exception
            End Try
            ' 子がオブジェクトでなければ要素番号 i で名前を見る
            If TypeOf child Is Accessibility.IAccessible Then
                If PressOpen(child) Then Return True
                If child.accName(0) = "開く" Or child.accName(0) = "Open" Then
                    child.accDoDefaultAction(0)
                    Return True
                End If
            ElseIf acc.accName(i) = "開く" Or acc.accName(i) = "Open" Then
                acc.accDoDefaultAction(i)
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Rows run from 1 to the row before the first empty column 3. Each kept row is columns 1 to 11
    ''' joined by tabs, and rows are joined by CRLF. A row is kept when its column 4 or column 5,
    ''' with slashes removed, lies in aStart..aEnd.
    ''' </summary>
    Public Function Historylist(ByVal OutTBL(,) As String, aStart As Integer, aEnd As Integer) As String
        Dim result As String
        Dim i As Integer, j As Integer
        Dim strkey As String, strkey1 As String

        ' 0 means no upper bound; 99999999 is above any 8-digit key.
        If aEnd = 0 Then
            aEnd = 99999999
        End If

        For i = 1 To 10000
            If OutTBL(i, 3) = "" Then
                j = i - 1
                Exit For
            End If
        Next

        result = ""
        For i = 1 To j
            Dim sw As Boolean
            strkey = OutTBL(i, 4).Replace("/", "")
            strkey1 = OutTBL(i, 5).Replace("/", "")
            sw = False
            ' These are string comparisons, so they act as a numeric range only when both sides
            ' have the same digit count, as with 8-digit yyyyMMdd values.
            If aStart.ToString <= strkey And strkey <= aEnd.ToString = True Then
            ElseIf aStart.ToString <= strkey1 And strkey1 <= aEnd.ToString = True Then
            Else
                sw = True
            End If
            If sw = False Then
                For ic As Integer = 1 To 11
                    result &= OutTBL(i, ic)
                    If ic < 11 Then
                        result &= vbTab
                    ElseIf i <> j Then
                        result &= vbCrLf
                    End If
                Next
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Fills the grids from row 1, column 1, and index 0 of each dimension is unused. Rows and
    ''' cells beyond the array bounds are dropped. A slot covered from the left holds "→→→" and one
    ''' covered from above holds "↓↓↓". Example: row 1 "&lt;td
    ''' rowspan=2&gt;A&lt;/td&gt;&lt;td&gt;B&lt;/td&gt;" and row 2 "&lt;td&gt;C&lt;/td&gt;" give A
    ''' at (1,1), B at (1,2), "↓↓↓" at (2,1) and C at (2,2).
    ''' </summary>
    Public Sub GetTableCells(ByVal tbl As String, ByRef TDtext(,) As String, ByVal TDhref(,) As String, ByRef imax As Integer)

        ' Arrays are reference types, so TDwork is the caller's TDtext itself, not a copy. TDhref
        ' is likewise filled for the caller despite ByVal.
        Dim TDwork(,) As String = TDtext
        Dim trimax As Integer = TDwork.GetLength(0) - 1
        Dim tdmax As Integer = TDwork.GetLength(1) - 1

        ' 結果配列初期化
        For tr As Integer = 1 To trimax
            For td As Integer = 1 To tdmax
                TDwork(tr, td) = ""
                TDhref(tr, td) = ""
            Next
        Next

        ' thead / tbody / colgroup のタグを除去
        Dim cleaned As String = Regex.Replace(tbl,
            "(?is)</?\s*(thead|tbody|colgroup)\b.*?>",
            "")

        ' 全 <tr> ブロックの <td>/<th> 部分を取得
        Dim match_tr As MatchCollection = Regex.Matches(cleaned,
            "(?is)<\s*tr\b[^>]*>(.*?)</\s*tr\s*>")

        Dim tr2 As Integer = 1

        If match_tr IsNot Nothing AndAlso match_tr.Count > 0 Then

            For Each tr_m As Match In match_tr

                If tr2 > trimax Then Exit For

                Dim row_html As String = tr_m.Groups(1).Value

                ' <td>/<th> 個別取得（先頭属性を保持）
                Dim match_td As MatchCollection = Regex.Matches(row_html,
                    "(?is)<\s*(td|th)\b([^>]*)>(.*?)</\s*\1\s*>")

                ' 次の空きtd位置を見つけるヘルパー
                Dim findFreeTd As Func(Of Integer, Integer) = Function(from_td As Integer) As Integer
                                                                  Dim j As Integer = from_td
                                                                  If j > tdmax Then Return j
                                                                  ' A non-empty slot was taken by a rowspan from an
                                                                  ' earlier row. A return above tdmax means the row
                                                                  ' is full.
                                                                  Do While TDwork(tr2, j) <> ""
                                                                      j += 1
                                                                      If j > tdmax Then Return j
                                                                  Loop
                                                                  Return j
                                                              End Function

                Dim td2 As Integer = 1

                If match_td IsNot Nothing AndAlso match_td.Count > 0 Then

                    For Each td_m As Match In match_td

                        If tr2 > trimax Then Exit For

                        Dim td_attrs As String = td_m.Groups(2).Value
                        Dim td_inner As String = td_m.Groups(3).Value

                        ' セル内テキスト取得（br→改行、タグ除去）
                        Dim td_text2 As String = Regex.Replace(td_inner, "(?is)<\s*br\s*/?>", vbLf)
                        td_text2 = Regex.Replace(td_text2, "(?is)<.*?>", "")
                        td_text2 = HttpUtility.HtmlDecode(td_text2)
                        td_text2 = Regex.Replace(td_text2, "[ \t\f\r]+", " ").Trim()

                        ' href抽出（タグ内属性とinner両方から）
                        Dim link_href2 As String = ""
                        ' The cell's own attributes come before its inner HTML, so a cell href
                        ' wins over a nested link's. Only the first href is kept, and it is not
                        ' entity-decoded.
                        Dim href_match2 As Match = Regex.Match(td_attrs & " " & td_inner,
                            "(?is)\bhref\s*=\s*[""'']?([^""'\s>]+)")
                        If href_match2.Success Then link_href2 = href_match2.Groups(1).Value

                        ' colspan / rowspan 抽出
                        Dim colspan2 As Integer = 1
                        Dim rowspan2 As Integer = 1
                        Dim cs_m As Match = Regex.Match(td_attrs, "(?is)\bcolspan\s*=\s*[""'']?(\d+)")
                        ' A colspan or rowspan of 0 counts as 1.
                        If cs_m.Success Then colspan2 = Math.Max(1, Integer.Parse(cs_m.Groups(1).Value))
                        Dim rs_m As Match = Regex.Match(td_attrs, "(?is)\browspan\s*=\s*[""'']?(\d+)")
                        If rs_m.Success Then rowspan2 = Math.Max(1, Integer.Parse(rs_m.Groups(1).Value))

                        ' rowspan 空き列を補完してからデータ格納
                        td2 = findFreeTd(td2)
                        If td2 > tdmax Then Exit For

                        TDwork(tr2, td2) = td_text2
                        TDhref(tr2, td2) = link_href2

                        For i As Integer = 1 To colspan2 - 1
                            If td2 + i <= tdmax Then TDwork(tr2, td2 + i) = "→→→"
                        Next

                        For j As Integer = 1 To rowspan2 - 1
                            If tr2 + j <= trimax Then
                                TDwork(tr2 + j, td2) = "↓↓↓"
                                For i As Integer = 1 To colspan2 - 1
                                    If td2 + i <= tdmax Then TDwork(tr2 + j, td2 + i) = "→→→"
                                Next
                            End If
                        Next

                        ' Stepping by colspan skips the "→→→" slots just written in this row.
                        td2 += colspan2

                    Next

                End If ' match_td

                tr2 += 1

            Next

        End If ' match_tr

        ' This is the number of rows filled, at most trimax.
        imax = tr2 - 1

    End Sub


    ''' <summary>
    ''' Uses the same 1-based grid and span markers as GetTableCells, but a "↓↓↓" slot takes the
    ''' text of the cell above when its row is reached. TDalt gets the cell's alt value. Replace is
    ''' case-sensitive here, so each case form of th is listed.
    ''' </summary>
    Public Sub GetTableCells1(ByVal tbl As String, ByRef TDtext(,) As String, ByVal TDalt(,) As String, ByRef imax As Integer)
        Dim p As Integer, pd As Integer, i As Integer, ii As Integer, j As Integer, jj As Integer
        Dim iii As Integer, jjj As Integer
        Dim p1 As Integer, p2 As Integer, p3 As Integer, p4 As Integer
        Dim li_TR As String, li_TD As String
        Dim trimax As Integer
        Dim tdmax As Integer

        trimax = TDtext.GetLength(0) - 1
        For i = 1 To trimax
            tdmax = TDtext.GetLength(1) - 1
            For ii = 1 To tdmax
                TDtext(i, ii) = ""
                TDalt(i, ii) = ""
            Next
        Next

        tbl = Replace(tbl, "<TH", "<TD")
        tbl = Replace(tbl, "<th", "<td")
        tbl = Replace(tbl, "</TH", "</TD")
        tbl = Replace(tbl, "</th", "</td")

        p = 1
        i = 0
        Do
            li_TR = cutoff(tbl, "<TR", "/TR>", p, p1, p2)
            If p2 = 0 OrElse i >= trimax Then
                imax = i
                Exit Sub
            End If
            i += 1
            p = p2
            pd = 1
            j = 1
            Do
                If j > tdmax Then Exit Do
                If TDtext(i, j) = "↓↓↓" Then
                    ' The row above was filled first, and any "↓↓↓" there was already replaced, so
                    ' text carries down the whole span.
                    TDtext(i, j) = TDtext(i - 1, j)
                    j += 1
                ElseIf TDtext(i, j) = "→→→" Then
                    j += 1
                Else
                    li_TD = cutoff(li_TR, "<TD", "/TD>", pd, p3, p4)
                    If p4 = 0 Then
                        Exit Do
                    End If
                    pd = p4
                    TDtext(i, j) = getText(li_TD)
                    ' The alt value runs up to ">" with double quotes removed, and is then cut at
                    ' the first space.
                    TDalt(i, j) = Replace(cutoff(li_TD, "alt=", ">", 1, 0, 0), """", "")
                    If InStr(TDalt(i, j), " ") > 0 Then
                        TDalt(i, j) = cutoff(TDalt(i, j), "", " ", 1, 0, 0)
                    End If
                    ii = InStr(LCase(Replace(li_TD, """", "")), "colspan=") '通常１upでcolspanは各数値
                    If ii > 0 Then
                        ' Only the two characters after "colspan=" are read, with quotes and ">"
                        ' removed and trimmed, so colspan="3"> gives 3. The string converts
                        ' implicitly to Integer.
                        jj = Trim(Replace(Mid(Replace(li_TD, """", ""), ii + 8, 2), ">", ""))
                        For k As Integer = j + 1 To Math.Min(j + jj - 1, tdmax)
                            TDtext(i, k) = "→→→"
                        Next
                    Else
                        jj = 1
                    End If
                    iii = InStr(LCase(Replace(li_TD, """", "")), "rowspan=")
                    If iii > 0 Then
                        ' Rowspan is read the same way, from the two characters after "rowspan=".
                        jjj = Trim(Replace(Mid(Replace(li_TD, """", ""), iii + 8, 2), ">", ""))
                        For r As Integer = i + 1 To Math.Min(i + jjj - 1, trimax)
                            jjj = Trim(Replace(Mid(Replace(li_TD, """", ""), iii + 8, 2), ">", ""))
                            TDtext(r, j) = "↓↓↓"
                            For c As Integer = j + 1 To Math.Min(j + jj - 1, tdmax)
                                TDtext(r, c) = "→→→"
                            Next
                        Next
                    End If
                    j = j + jj
                End If
            Loop
        Loop

    End Sub

    ''' <summary>
    ''' Works like GetTableCells1, but TDhtml keeps each cell's raw markup instead of the alt text.
    ''' </summary>
    Public Sub GetTableCells2(ByVal tbl As String, ByRef TDtext(,) As String, ByVal TDhtml(,) As String, ByRef imax As Integer)
        Dim p As Integer, pd As Integer, i As Integer, ii As Integer, j As Integer, jj As Integer
        Dim iii As Integer, jjj As Integer
        Dim p1 As Integer, p2 As Integer, p3 As Integer, p4 As Integer
        Dim li_TR As String, li_TD As String
        Dim trimax As Integer
        Dim tdmax As Integer

        trimax = TDtext.GetLength(0) - 1
        For i = 1 To trimax
            tdmax = TDtext.GetLength(1) - 1
            For ii = 1 To tdmax
                TDtext(i, ii) = ""
                TDhtml(i, ii) = ""
            Next
        Next

        tbl = Replace(tbl, "<TH", "<TD")
        tbl = Replace(tbl, "<th", "<td")
        tbl = Replace(tbl, "</TH", "</TD")
        tbl = Replace(tbl, "</th", "</td")

        p = 1
        i = 0
        Do
            li_TR = cutoff(tbl, "<TR", "/TR>", p, p1, p2)
            If p2 = 0 OrElse i >= trimax Then
                imax = i
                Exit Sub
            End If
            i += 1
            p = p2
            pd = 1
            j = 1
            Do
                If j > tdmax Then Exit Do
                If TDtext(i, j) = "↓↓↓" Then
                    TDtext(i, j) = TDtext(i - 1, j)
                    j += 1
                ElseIf TDtext(i, j) = "→→→" Then
                    j += 1
                Else
                    li_TD = cutoff(li_TR, "<TD", "/TD>", pd, p3, p4)
                    If p4 = 0 Then
                        Exit Do
                    End If
                    pd = p4
                    TDtext(i, j) = getText(li_TD)
                    TDhtml(i, j) = li_TD
                    ii = InStr(LCase(Replace(li_TD, """", "")), "colspan=") '通常１upでcolspanは各数値
                    If ii > 0 Then
                        jj = Trim(Replace(Mid(Replace(li_TD, """", ""), ii + 8, 2), ">", ""))
                        For k As Integer = j + 1 To Math.Min(j + jj - 1, tdmax)
                            TDtext(i, k) = "→→→"
                        Next
                    Else
                        jj = 1
                    End If
                    iii = InStr(LCase(Replace(li_TD, """", "")), "rowspan=")
                    If iii > 0 Then
                        jjj = Trim(Replace(Mid(Replace(li_TD, """", ""), iii + 8, 2), ">", ""))
                        For r As Integer = i + 1 To Math.Min(i + jjj - 1, trimax)
                            jjj = Trim(Replace(Mid(Replace(li_TD, """", ""), iii + 8, 2), ">", ""))
                            TDtext(r, j) = "↓↓↓"
                            For c As Integer = j + 1 To Math.Min(j + jj - 1, tdmax)
                                TDtext(r, c) = "→→→"
                            Next
                        Next
                    End If
                    j = j + jj
                End If
            Loop
        Loop

    End Sub

    Public Function GetText(ByVal TD As String) As String
        Dim result As String
        Dim p As Integer
        Dim p1 As Integer, p2 As Integer
        Dim tag As String
        result = ""

        p = 1
        tag = ""
        Do
            tag = cutoff(TD, ">", "<", p, p1, p2)
            If p2 = 0 Then Exit Do
            ' Non-empty pieces after the first are separated by "?"; an empty piece adds nothing.
            If result <> "" And tag <> "" Then
                result &= "?"
            End If
            result &= tag
            p = p2 + 1
        Loop

        Return result
    End Function

    Sub meisaisort(ByRef meisai(,) As String, ByVal imax As Integer)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer

        '---ソート用配列にデータをコピーする
        Dim mds_meisai(imax, 17) As String
        ' Index 0 is never filled, and Array.Sort orders Nothing before any string, so after
        ' sorting the real keys still sit at 1 to imax.
        Dim SKEY(imax) As String
        ' Array.Copy treats both 2-D arrays as one flat row-major run, so meisai must have exactly
        ' 18 columns (0 to 17) per row, or rows are copied out of alignment.
        Array.Copy(meisai, mds_meisai, (imax + 1) * 18)

        '---ソートキー配列作成
        Dim KKEY As String
        Dim w_q As Integer
        For i = 1 To imax
            If mds_meisai(i, 5) = "" Then
                w_q = 2
                If IsNumeric(meisai(i, 4)) = True Then
                    KKEY = (100000000 - Val(meisai(i, 4))).ToString("000000000.######")
                Else
                    KKEY = (100000000 - Val(meisai(i, 5))).ToString("000000000.######")
                End If
            Else
                w_q = 1
                If IsNumeric(meisai(i, 5)) = True Then
                    KKEY = (100000000 - CDbl(meisai(i, 5))).ToString("000000000.######")
                Else
                    KKEY = (100000000).ToString
                End If
            End If
            ' The key is the inverted quantity, then columns 1 and 3, then w_q, then 100000+i.
            ' Subtracting from 100000000 puts larger values first: 250 gives "099999750", ahead of
            ' 40's "099999960". A w_q of 1 puts rows with column 5 filled ahead of ties, and the
            ' trailing index keeps ties in their old order.
            SKEY(i) = KKEY & meisai(i, 1) & meisai(i, 3) & w_q & (100000 + i)
        Next

        'ソートする
        Array.Sort(SKEY)

        'ソート結果に並び替えする
        For i = 1 To imax
            ' The last four digits of 100000+i give back the old row, e.g. "...100007" gives 7.
            ' This holds only while imax is below 10000.
            KKEY = Right(SKEY(i), 4)
            If IsNumeric(KKEY) = True Then
                j = Integer.Parse(KKEY)
            Else
                j = 0
            End If
            For k = 0 To 17
                meisai(i, k) = mds_meisai(j, k)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Expects 8 characters in yyyyMMdd form: "12345678" becomes "1234/56/78".
    ''' </summary>
    Public Function dateconv(ByVal ymd As String) As String '日付編集
        Return Left(ymd, 4) & "/" & Mid(ymd, 5, 2) & "/" & Right(ymd, 2)
    End Function

    ''' <summary>
    ''' Polls until a PDF window is closed (sw = 2) or intrvl ms pass. sw 0 means waiting for the
    ''' download bar; 1 means its accessible object went to Clickopen. errsw is only ever set to 1,
    ''' so the caller must reset it.
    ''' </summary>
    Public Sub close_Dwnld(ByVal objIE As SHDocVw.InternetExplorer, ByRef errsw As Integer, Optional ByVal intrvl As Integer = 10000)
        Dim hwnd As Integer, hwnd2 As Integer
        Dim starttime As Object = Environment.TickCount
        Dim proc As Process
        Dim shellWins As SHDocVw.ShellWindows
        Dim win As Object
        Dim ie As SHDocVw.InternetExplorer
        Dim src As String
        Dim hwnd3 As IntPtr
        Dim accObj As Object

        hwnd = objIE.HWND
        Dim sw As Integer = 0
        Do While sw <> 2
            If sw = 0 Then
                hwnd2 = FindWindowEx(hwnd, 0, "Frame Notification Bar", Nothing)
                If hwnd2 <> 0 Then
                    System.Threading.Thread.Sleep(100)
                    hwnd3 = CType(FindWindowEx(hwnd2, 0, "DirectUIHWND", Nothing), IntPtr)
                    accObj = Nothing
                    ' -4 is OBJID_CLIENT. If no object comes back, sw stays 0 and the bar is
                    ' looked up again on the next pass.
                    AccessibleObjectFromWindow(hwnd3, CType(-4, IntPtr), IID_Iaccessible, accObj)
                    If Not IsNothing(accObj) Then
                        Clickopen(CType(accObj, Accessibility.IAccessible))
                        sw = 1
                    End If
                End If
            End If

            For Each proc In Process.GetProcesses()
                If proc.MainWindowTitle.Length <> 0 Then
                    ' Edge puts a U+200E mark before "- Microsoft Edge" in the title, so the match
                    ' needs it. Only the first matching window is closed.
                    If InStr(proc.MainWindowTitle, ".pdf " & ChrW(&H200E) & "- Microsoft Edge") > 0 Then
                        proc.CloseMainWindow()
                        sw = 2
                        Exit For
                    End If
                End If
            Next

            shellWins = New SHDocVw.ShellWindows
            win = Nothing
            shellWins = CreateObject("Shell.Application").windows
            src = ""
            For Each win In shellWins
                ' Errors from a window with no Document or src are ignored, so the search goes on.
                On Error Resume Next
                If win.Name = "Internet Explorer" Then
                    ie = win
                    src = ie.Document.src
                    If InStr(LCase(src), "pdf") > 0 Then
                        sw = 2
                        win.quit()
                        Exit For
                    End If
                End If
                On Error GoTo 0
            Next

            ' This is also reached at sw = 1 when no PDF window appears. The flag hides only the
            ' message; errsw is still set.
            If intrvl < Environment.TickCount - starttime Then
                If Not g_option_ダイアログ非表示 Then
                    MsgBox("ポップアップがブロックされている可能性があります。" & vbCr & "ポップアップがブロックされたというメッセージが出ている場合は" & vbCr & "このサイトのポップアップブロックを外してから再試行してください。", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground)
                End If
                errsw = 1
                Exit Sub
            End If
        Loop
        System.Threading.Thread.Sleep(100)
    End Sub

    ''' <summary>
    ''' Timing runs from the start, not from when the bar is found. With no bar by 3000 ms it
    ''' returns quietly. With a bar but no PDF by 3000 ms it shows the message and sets errsw = 1.
    ''' Past intrvl it returns quietly. IE shell windows are not checked here.
    ''' </summary>
    Public Sub close_Dwnld_GMO(ByVal objIE As SHDocVw.InternetExplorer, ByRef errsw As Integer, Optional ByVal intrvl As Integer = 10000)
        Dim hwnd As Integer, hwnd2 As Integer
        Dim starttime As Object = Environment.TickCount
        Dim proc As Process
        Dim hwnd3 As IntPtr
        Dim accObj As Object

        hwnd = objIE.HWND
        Dim sw As Integer = 0
        Do While sw <> 3
            If sw = 0 Then
                hwnd2 = FindWindowEx(hwnd, 0, "Frame Notification Bar", Nothing)
                If hwnd2 <> 0 Then
                    ' sw becomes 1 once the bar exists, even without an accessible object, so the
                    ' bar is not searched for again.
                    sw = 1
                    System.Threading.Thread.Sleep(100)
                    hwnd3 = CType(FindWindowEx(hwnd2, 0, "DirectUIHWND", Nothing), IntPtr)
                    accObj = Nothing
                    AccessibleObjectFromWindow(hwnd3, CType(-4, IntPtr), IID_Iaccessible, accObj)
                    If Not IsNothing(accObj) Then
                        Clickopen_GMO(CType(accObj, Accessibility.IAccessible), sw)
                    End If
                End If
            End If

            For Each proc In Process.GetProcesses()
                If proc.MainWindowTitle.Length <> 0 AndAlso InStr(proc.MainWindowTitle, ".pdf " & ChrW(&H200E) & "- Microsoft Edge") > 0 Then
                    proc.CloseMainWindow()
                    sw = 3
                    Exit For
                End If
            Next

            If sw = 0 And 3000 < Environment.TickCount - starttime Then
                Exit Sub
            End If
            If sw = 1 And 3000 < Environment.TickCount - starttime Then
                If Not g_option_ダイアログ非表示 Then
                    MsgBox("ポップアップがブロックされている可能性があります。" & vbCr & "ポップアップがブロックされたというメッセージが出ている場合は" & vbCr & "このサイトのポップアップブロックを外してから再試行してください。", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground)
                End If
                errsw = 1
                Exit Sub
            End If
            If intrvl < Environment.TickCount - starttime Then
                Exit Sub
            End If
        Loop
        System.Threading.Thread.Sleep(100)
    End Sub

    ''' <summary>
    ''' Waits a fixed second, then checks once with no retry.
    ''' </summary>
    Public Function exist_FrameNotificationBar(ByVal objIE As SHDocVw.InternetExplorer) As Boolean
        Dim hwnd As Integer = objIE.HWND
        Dim result As Boolean
        System.Threading.Thread.Sleep(1000)
        If FindWindowEx(hwnd, 0, "Frame Notification Bar", Nothing) = 0 Then
            result = False
        Else
            result = True
        End If
        Return result
    End Function

    Public Sub open_Dwnld(ByVal objIE As SHDocVw.InternetExplorer, ByVal errsw As Integer, Optional ByVal intrvl As Integer = 10000)
        Dim hwnd As Integer = objIE.HWND
        Dim accObj As Object
        System.Threading.Thread.Sleep(1000)
        Dim hwnd2 As Integer = FindWindowEx(hwnd, 0, "Frame Notification Bar", Nothing)
        If hwnd2 <> 0 Then
            Dim hwnd3 As IntPtr = CType(FindWindowEx(hwnd2, 0, "DirectUIHWND", Nothing), IntPtr)
            accObj = Nothing
            AccessibleObjectFromWindow(hwnd3, CType(-4, IntPtr), IID_Iaccessible, accObj)
            If Not IsNothing(accObj) Then
                Clickopen(CType(accObj, Accessibility.IAccessible))
            End If
        End If
        System.Threading.Thread.Sleep(ClassBase.m_option_sleep)
    End Sub

End Module
