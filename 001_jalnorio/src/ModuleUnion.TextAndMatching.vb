' Holds the per-company login fields, the sheet address fields and the debug message helper,
' together with text helpers for scraped HTML and a trade matcher that pairs records in a string
' table called meisai. Option Compare Text makes every string =, < and Select Case comparison in
' this module ignore case, and both ClearTmpLogininfo and TradeMatching's cut-off test depend on
' that. PreMatching rewrites meisai in place: it nets, splits and prepends holding rows marked
' "99999999" in column 5. TradeMatching then walks that table with FindNext1 and FindNext2, pairs
' records and has PutOutTBL write one OutTbl row per pairing.
Option Compare Text
Imports System.IO

Imports System.Text.RegularExpressions
Imports System.IO.Pipes

Imports System.Diagnostics.Eventing
Imports System.Runtime.InteropServices

Partial Module ModuleUnion
    ''' <summary>
    ''' User name and password as last entered, one pair per company. ClearTmpLogininfo blanks a
    ''' pair, while the fields below hold the saved values.
    ''' </summary>
    Public g_sbi_tmp_username As String
    Public g_sbi_tmp_password As String
    Public g_gmo_tmp_username As String
    Public g_gmo_tmp_password As String
    Public g_livestar_tmp_username As String
    Public g_livestar_tmp_password As String
    Public g_kabucom_tmp_username As String
    Public g_kabucom_tmp_password As String
    Public g_okasan_tmp_username As String
    Public g_okasan_tmp_password As String
    Public g_monex_tmp_username As String
    Public g_monex_tmp_password As String
    Public g_rakuten_tmp_username As String
    Public g_rakuten_tmp_password As String
    Public g_smbc_tmp_username As String
    Public g_smbc_tmp_password As String
    Public g_matsui_tmp_username As String
    Public g_matsui_tmp_password As String
    Public g_Nomura_tmp_username As String
    Public g_Nomura_tmp_password As String
    Public g_Daiwa_tmp_username As String
    Public g_Daiwa_tmp_password As String
    Public g_Mizuho_tmp_username As String
    Public g_Mizuho_tmp_password As String
    Public g_Ando_tmp_username As String
    Public g_Ando_tmp_password As String
    Public g_dmm_tmp_username As String
    Public g_dmm_tmp_password As String
    Public g_Iwai_tmp_username As String
    Public g_Iwai_tmp_password As String
    Public g_Tokai_tmp_username As String
    Public g_Tokai_tmp_password As String
    Public g_Tachibana_tmp_username As String
    Public g_Tachibana_tmp_password As String
    ' 保存されたログイン情報 (CheckLogininfoが読む。_tmp_は入力された値)
    Public g_sbi_username As String
    Public g_sbi_password As String
    ''' <summary>
    ''' Only some companies have a pincode field. Code that loops over companies cannot assume a
    ''' pincode exists for each one.
    ''' </summary>
    Public g_sbi_pincode As String
    Public g_gmo_username As String
    Public g_gmo_password As String
    Public g_gmo_pincode As String
    Public g_livestar_username As String
    Public g_livestar_password As String
    Public g_livestar_pincode As String
    Public g_kabucom_username As String
    Public g_kabucom_password As String
    Public g_kabucom_pincode As String
    Public g_okasan_username As String
    Public g_okasan_password As String
    Public g_okasan_pincode As String
    Public g_monex_username As String
    Public g_monex_password As String
    Public g_rakuten_username As String
    Public g_rakuten_password As String
    Public g_smbc_username As String
    Public g_smbc_password As String
    Public g_smbc_pincode As String
    Public g_matsui_username As String
    Public g_matsui_password As String
    Public g_matsui_pincode As String
    Public g_Nomura_username As String
    Public g_Nomura_password As String
    Public g_Daiwa_username As String
    Public g_Daiwa_password As String
    Public g_Mizuho_username As String
    Public g_Mizuho_password As String
    Public g_Ando_username As String
    Public g_Ando_password As String
    Public g_dmm_username As String
    Public g_dmm_password As String
    Public g_Iwai_username As String
    Public g_Iwai_password As String
    Public g_Tokai_username As String
    Public g_Tokai_password As String
    Public g_Tachibana_username As String
    Public g_Tachibana_password As String
    Public g_Tachibana_pincode As String

    ''' <summary>
    ''' Blanks the entered user name and password of one company. A name not listed leaves every
    ''' field unchanged, and "matsuie" clears the same pair as "matsui".
    ''' </summary>
    Public Sub ClearTmpLogininfo(ByVal company As String)
        Select Case LCase(company)
            Case "gmo"
                g_gmo_tmp_username = ""
                g_gmo_tmp_password = ""
            Case "sbi"
                g_sbi_tmp_username = ""
                g_sbi_tmp_password = ""
            Case "livestar"
                g_livestar_tmp_username = ""
                g_livestar_tmp_password = ""
            Case "kabucom"
                g_kabucom_tmp_username = ""
                g_kabucom_tmp_password = ""
            Case "okasan"
                g_okasan_tmp_username = ""
                g_okasan_tmp_password = ""
            Case "monex"
                g_monex_tmp_username = ""
                g_monex_tmp_password = ""
            Case "rakuten"
                g_rakuten_tmp_username = ""
                g_rakuten_tmp_password = ""
            Case "matsui", "matsuie"
                g_matsui_tmp_username = ""
                g_matsui_tmp_password = ""
            Case "smbc"
                g_smbc_tmp_username = ""
                g_smbc_tmp_password = ""
            Case "nomura"
                g_Nomura_tmp_username = ""
                g_Nomura_tmp_password = ""
            Case "daiwa"
                g_Daiwa_tmp_username = ""
                g_Daiwa_tmp_password = ""
            Case "mizuho"
                g_Mizuho_tmp_username = ""
                g_Mizuho_tmp_password = ""
            Case "ando"
                g_Ando_tmp_username = ""
                g_Ando_tmp_password = ""
            Case "dmm"
                g_dmm_tmp_username = ""
                g_dmm_tmp_password = ""
            ' The name has already been lowercased. This mixed-case label still matches because
            ' Option Compare Text makes Select Case ignore case.
            Case "Iwai"
                g_Iwai_tmp_username = ""
                g_Iwai_tmp_password = ""
            Case "Tokai"
                g_Tokai_tmp_username = ""
                g_Tokai_tmp_password = ""
            Case "Tachibana"
                g_Tachibana_tmp_username = ""
                g_Tachibana_tmp_password = ""
        End Select
    End Sub

    ''' <summary>
    ''' Cell addresses, filled only by データ位置情報設定.
    ''' </summary>
    Public g_状態_address As String
    Public g_コード_address As String
    Public g_市場_address As String
    Public g_名前_address As String
    Public g_株数_address As String
    Public g_取引区分_address As String
    Public g_建て_address As String
    Public g_執行_address As String
    Public g_指値_address As String
    Public g_逆指値_address As String
    Public g_逆指値発動後指値_address As String
    Public g_仕掛けパレット_address As String
    Public g_手仕舞いパレット_address As String
    ''' <summary>
    ''' pupupdisable set to True suppresses the box, and mailenable set to True also hands the
    ''' message to the mail script. The two flags act independently.
    ''' </summary>
    Public g_debugmsgbox_pupupdisable As Boolean
    Public g_debugmsgbox_mailenable As Boolean

    ''' <summary>
    ''' デバッグ用のメッセージボックスを表示する関数です
    ''' </summary>
    ''' <param name="msg">表示するメッセージ</param>
    ''' <param name="attr">メッセージボックスのスタイル</param>
    ''' <param name="title">タイトル</param>
    Public Function DebugMsgBox(msg As String, Optional attr As MsgBoxStyle = vbOKOnly, Optional title As String = "") As Integer
        Dim ret As Integer
        ' When popups are off, the function returns 0, which matches none of the MsgBox result
        ' values.
        If g_debugmsgbox_pupupdisable = False Then
            If title = "" Then
                ret = MsgBox(msg, attr)
            Else
                ret = MsgBox(msg, attr, title)
            End If
        Else
            ret = 0
        End If
        If g_debugmsgbox_mailenable = True Then
            Dim command As String
            ' Double quotes in msg become single quotes so the message stays one quoted argument
            ' on the command line.
            command = "powershell -ExecutionPolicy Unrestricted -File C:\izaRSSAddin\izarss_sendmail.ps1 " & Chr(34) & Replace(msg, Chr(34), "'") & Chr(34)

            ' The script is launched only if Dir finds it. Otherwise the mail step is skipped
            ' silently.
            If Dir("C:\izaRSSAddin\izarss_sendmail.ps1") <> "" Then
                ' WScript.Shell.Run with no wait argument starts PowerShell and returns at once,
                ' so the mail is sent in the background.
                With CreateObject("Wscript.shell")
                    .Run(command)
                End With
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Copies each argument into the matching global address field. One palette argument sets both
    ''' palette addresses.
    ''' </summary>
    Public Sub データ位置情報設定(arg_状態_address As String,
                                arg_コード_address As String,
                                arg_市場_address As String,
                                arg_名前_address As String,
                                arg_株数_address As String,
                                arg_取引区分_address As String,
                                arg_建て_address As String,
                                arg_執行_address As String,
                                arg_指値_address As String,
                                arg_逆指値_address As String,
                                arg_逆指値発動後指値_address As String,
                                仕掛けパレット_address As String)
        g_状態_address = arg_状態_address
        g_コード_address = arg_コード_address
        g_市場_address = arg_市場_address
        g_名前_address = arg_名前_address
        g_株数_address = arg_株数_address
        g_取引区分_address = arg_取引区分_address
        g_建て_address = arg_建て_address
        g_執行_address = arg_執行_address
        g_指値_address = arg_指値_address
        g_逆指値_address = arg_逆指値_address
        g_逆指値発動後指値_address = arg_逆指値発動後指値_address

        g_仕掛けパレット_address = 仕掛けパレット_address
        ' The closing palette address is always set equal to the opening palette address.
        g_手仕舞いパレット_address = 仕掛けパレット_address
    End Sub

    ''' <summary>
    ''' Collects every piece of aBase that lies between aStart and the next aEnd, ignoring case, and
    ''' joins them with commas. For example, "&lt;b&gt;1&lt;/b&gt;&lt;b&gt;2&lt;/b&gt;" with
    ''' "&lt;b&gt;" and "&lt;/b&gt;" gives "1,2". Returns "" if no complete pair exists, and a piece
    ''' that contains a comma cannot be told apart afterwards.
    ''' </summary>
    Public Function GetSandwichedStringList(aBase As String, aStart As String, aEnd As String) As String
        Dim i As Integer
        Dim j As Integer
        Dim aTemp As String
        Dim aKaisu As Integer
        GetSandwichedStringList = ""
        aTemp = ""
        i = 1
        aKaisu = 0
        Do
            j = InStr(i, aBase, aStart, vbTextCompare)
            If j = 0 Then
                Exit Do
            End If
            ' j moves past aStart so the piece excludes the marker itself.
            j = j + Len(aStart)
            i = InStr(j, aBase, aEnd, vbTextCompare)
            If i = 0 Then
                Exit Do
            End If

            aKaisu = aKaisu + 1
            If aKaisu = 1 Then
                aTemp = Mid(aBase, j, i - j)
            Else
                aTemp = aTemp & "," & Mid(aBase, j, i - j)
            End If

            ' The next search starts after aEnd, so pieces never overlap.
            i = i + Len(aEnd)
        Loop
        GetSandwichedStringList = aTemp
    End Function


    ''' <summary>
    ''' Counts how often s2 occurs in s1 after trimx has stripped both and lowercased them. Because
    ''' each search restarts one character after the last hit, overlapping hits count, so "aaa" and
    ''' "aa" give 2.
    ''' </summary>
    Public Function FindKaisu(s1 As String, s2 As String) As Integer
        Dim pos As Integer


        Dim ss1 As String, ss2 As String
        pos = 0
        ss1 = trimx(s1)
        ss2 = trimx(s2)
        FindKaisu = 0
        Do
            pos = InStr(pos + 1, ss1, ss2, vbTextCompare)
            If pos = 0 Then Exit Do
            FindKaisu = FindKaisu + 1
        Loop

    End Function
    ''' <summary>
    ''' Removes CR, LF, tab, space and double quote characters, then lowercases unless lc is
    ''' nonzero. For example, " \"Ab C\"" gives "abc".
    ''' </summary>
    Public Function trimx(x As String, Optional lc As Integer = 0) As String
        Dim s As String
        s = Replace(x, vbCr, "", , , vbTextCompare)
        s = Replace(s, vbLf, "", , , vbTextCompare)
        s = Replace(s, vbTab, "", , , vbTextCompare)
        s = Replace(s, " ", "", , , vbTextCompare)
        s = Replace(s, Chr(34), "", , , vbTextCompare)
        If lc = 0 Then s = LCase(s)
        trimx = s
    End Function
    ''' <summary>
    ''' Each character whose Asc code is &amp;H3F first becomes a space, then all spaces and double
    ''' quotes are removed, so those characters drop out. S is passed ByRef, so the caller's
    ''' variable is changed too.
    ''' </summary>
    Public Function Trimz(S As String) As String
        Dim il As Integer
        Dim lx As Integer
        lx = Len(S)

        For il = 1 To lx
            If Asc(Mid(S, il, 1)) = &H3F Then
                If il = 1 Then
                    S = " " & Mid(S, 2)
                Else
                    S = Left(S, il - 1) & " " & Mid(S, il + 1)
                End If
            End If
        Next il
        Trimz = Replace(Replace(S, Chr(34), "", , , vbTextCompare), Chr(32), "", , , vbTextCompare)
    End Function
    ''' <summary>
    ''' Cleans text that ExecuteScriptAsync returned: drops the double quotes, the escapes \n, \r and
    ''' \t, line breaks and tabs, then outer spaces. "\"  1,234\n\"" gives "1,234".
    ''' </summary>
    Public Function Trimt(S As String) As String
        For Each c In {"\n", "\r", "\t", vbCr, vbLf, vbTab, Chr(34)}
            S = Replace(S, c, "")
        Next
        ' Trim strips only leading and trailing spaces. Inner spaces such as those in "1 234"
        ' remain.
        Trimt = Trim(S)
    End Function
    ''' <summary>
    ''' Removes the tables nested in a table's HTML: their table, tbody, thead, tr, td and th tags go
    ''' and their text stays in the outer cell, so GetTableCells sees only the outer rows and cells.
    ''' The end of a nested row or cell becomes a &lt;br&gt;, a line of the outer cell's text.
    ''' </summary>
    Public Function RemoveNestTable(tbl As String) As String
        Dim depth As Integer = 0
        Return Regex.Replace(tbl, "(?is)<\s*(/?)\s*(table|tbody|thead|tfoot|tr|td|th)\b[^>]*>",
            Function(m As Match) As String
                Dim isTable = m.Groups(2).Value.Equals("table", StringComparison.OrdinalIgnoreCase)
                Dim closing = m.Groups(1).Value = "/"
                ' inner is computed after an opening table raises depth and before a closing table
                ' lowers it, so the nested table's own tags count as inner and become spaces. Only
                ' tags at depth 1 keep their original text.
                If isTable And Not closing Then depth += 1
                Dim inner = depth > 1
                If isTable And closing Then depth -= 1
                If inner And closing And {"tr", "td", "th"}.Contains(LCase(m.Groups(2).Value)) Then Return "<br>"
                Return If(inner, " ", m.Value)
            End Function)
    End Function
    ''' <summary>
    ''' Returns the text between the first c1 found at or after position p and the next c2 after it,
    ''' ignoring case. An empty c1 starts at p, an empty c2 runs to the end, and p = 0 acts as 1.
    ''' With "a[xy]b", "[" and "]" it returns "xy", with q1 = 4 and q2 = 5. On any miss it returns
    ''' "" and both q values are 0.
    ''' </summary>
    Public Function cutoff(x As String, c1 As String, c2 As String, Optional p As Integer = 1, Optional ByRef q1 As Integer = 0, Optional ByRef q2 As Integer = 0) As String
        Dim s As String
        Dim i As Integer
        Dim aa As Integer, bb As Integer
        Dim sx As String, s1x As String, s2x As String
        Dim lc1 As Integer
        Dim xIndex As Integer
        Dim yIndex As Integer
        Dim ck1 As Integer
        Dim ck2 As Integer

        If p = 0 Then
            i = 1
        Else
            i = p
        End If
        sx = LCase(x)
        s1x = LCase(c1)
        s2x = LCase(c2)

        lc1 = Len(c1)
        If c1 = "" Then
            xIndex = i
        Else
            xIndex = InStr(i, sx, s1x, vbTextCompare)
        End If
        ck1 = 0
        If xIndex <> 0 Then
            ck1 = 1
        End If
        ck2 = 0
        If ck1 = 1 Then
            If c2 = "" Then
                yIndex = Len(x) + 1
            Else
                ' The search for c2 starts after c1, so a c2 overlapping c1 is never found.
                yIndex = InStr(xIndex + lc1, sx, s2x, vbTextCompare)
            End If

            If yIndex <> 0 Then
                ck2 = 1
            End If
        End If


        If ck1 = 1 And ck2 = 1 Then
            s = Mid(x, xIndex + Len(c1), yIndex - xIndex - Len(c1))
            ' q1 is one past the first character of the extracted text, and q2 is the position of
            ' c2.
            q1 = xIndex + lc1 + 1
            q2 = yIndex
        Else
            s = ""
            q1 = 0
            q2 = 0
        End If

        cutoff = s
    End Function

    ''' <summary>
    ''' Joins rows 1 to index of cells, with 7 tab-separated columns per row and CRLF between rows
    ''' but not after the last one. Two rows give one line break.
    ''' </summary>
    Public Function editlist(index As Integer, ByVal cells(,) As String) As String
        Dim i As Integer
        Dim j As Integer
        Dim s As String
        s = ""
        For i = 1 To index
            Try
                For j = 1 To 7
                    s = s & cells(i, j)
                    If j < 7 Then
                        s = s + vbTab
                    Else
                        If i <> index Then
                            s = s & vbCrLf
                        End If
                    End If
                Next j
            Catch ex As Exception
                ' If reading a row throws, whatever part of the row was already added stays, and
                ' the row still ends with a line break unless it is the last.
                If i <> index Then
                    s = s & vbCrLf
                End If
            End Try
        Next i
        editlist = s
    End Function
    ''' <summary>
    ''' Strips every &lt;...&gt; tag, keeping only the text between tags, so "&lt;b&gt;x&lt;/b&gt;"
    ''' gives "x".
    ''' </summary>
    Public Function cdataconv(str As String) As String
        Dim r As New Regex("<[^>]*>", RegexOptions.Multiline)
        cdataconv = r.Replace(str, "")
    End Function

    ''' <summary>
    ''' Rewrites meisai in place and returns True, or returns False with diagnostics in error_mess.
    ''' Records with column 5 empty are kind 1, and the rest are kind 2. The key is columns 1, 3, 7
    ''' and 8, with columns 2, 4 and 10 added when column 12 is not "1". Column 9 is the quantity.
    ''' The result is holding rows for the kind-1 quantities left unmatched, followed by all records
    ''' after splitting.
    ''' </summary>
    Public Function PreMatching(ByRef meisai(,) As String, ByRef error_mess As String) As Boolean
        Dim i As Integer
        Dim kaisu As Integer
        Dim Kcount As Integer
        Dim j As Integer
        Dim m As Integer
        Dim REDg As String
        Dim REDc As Integer
        Dim x As Integer, y As Integer
        Dim meisai_temp(10000, 17) As String
        Dim Hoyutbl(1000, 17) As String
        Dim MrgVal(10000) As Integer
        Dim Zss(10000) As Integer
        Dim MrgKey(10000) As String
        Dim MrgKey2(10000) As String
        Dim MrgZss(10000) As Integer
        Dim xx As Integer, yy As Integer, kw() As String
        Dim Meisaitbl(10000, 19) As String
        Dim Num As Integer, maxRecord As Integer

        error_mess = ""
        On Error GoTo PreMatching_ERR
        x = 0
        ' The record count is the row before the first empty column 3. If none of rows 1 to 10000
        ' is empty, maxRecord stays 0 and nothing is processed.
        For j = 1 To 10000
            If meisai(j, 3) = "" Then
                maxRecord = j - 1
                Exit For
            End If
        Next

        For j = 1 To maxRecord
            If meisai(j, 5) = "" Then
                MrgVal(j) = 1
            Else
                MrgVal(j) = 2
            End If
            If meisai(j, 12) = "1" Then
                MrgKey(j) = Replace(meisai(j, 1) & meisai(j, 3) & meisai(j, 7) & meisai(j, 8), " ", "", , , vbTextCompare)
            Else
                MrgKey(j) = Replace(meisai(j, 1) & meisai(j, 2) & meisai(j, 3) & meisai(j, 7) & meisai(j, 8) & meisai(j, 4) & meisai(j, 10), " ", "", , , vbTextCompare)
            End If
            If IsNumeric(meisai(j, 9)) Then
                MrgZss(j) = Integer.Parse(meisai(j, 9))
            Else
                MrgZss(j) = 0
            End If
        Next j

        For j = 1 To maxRecord
            For m = 1 To 19
                If m = 1 Then
                    Meisaitbl(j + 1, m) = MrgKey(j)
                End If
                If m = 2 Then
                    Meisaitbl(j + 1, m) = MrgZss(j).ToString
                End If
                If m >= 3 Then
                    Meisaitbl(j + 1, m) = meisai(j, m - 2)
                End If
            Next
        Next j

        ' First pass, for column-12 "2" records only: a kind-2 quantity is subtracted from the
        ' first later kind-1 record with the same key. That can make the kind-1 quantity negative,
        ' and the kind-2 quantity becomes 0.
        kaisu = 0
        Do
            kaisu = FindNext1(MrgVal, MrgZss, maxRecord, kaisu)
            If kaisu = 0 Then Exit Do

            If meisai(kaisu, 12) = "2" Then
                Kcount = FindNext2(MrgVal, MrgKey, MrgZss, maxRecord, kaisu)
                If Kcount > 0 Then
                    ' A negative result here is later skipped by every Zan > 0 or MrgZss > 0 test.
                    MrgZss(Kcount) = MrgZss(Kcount) - MrgZss(kaisu)
                    MrgZss(kaisu) = 0
                End If
            End If
            kaisu = kaisu + 1
        Loop

        xx = 0
        ' Builds meisai_temp from every record. A column-12 "2" record with quantity left over is
        ' kept whole if none of it was used. Otherwise it is split in two.
        For j = 1 To maxRecord
            If meisai(j, 12) = "2" And MrgZss(j) > 0 Then
                If IsNumeric(meisai(j, 9)) Then
                    REDc = Integer.Parse(meisai(j, 9))
                Else
                    REDc = MrgZss(j)
                End If
                ' When nothing was taken, the record keeps its quantity but moves to the short key
                ' of columns 1, 3, 7 and 8.
                If REDc = MrgZss(j) Then
                    xx = xx + 1
                    For m = 1 To 17
                        meisai_temp(xx, m) = meisai(j, m)
                    Next m
                    MrgKey2(xx) = Replace(meisai(j, 1) & meisai(j, 3) & meisai(j, 7) & meisai(j, 8), " ", "", , , vbTextCompare)
                    Zss(xx) = MrgVal(j)
                Else
                    ' Split example: original 300 with 100 left gives one row of 200 on the long
                    ' key and one row of 100 on the short key.
                    xx = xx + 1
                    For m = 1 To 17
                        meisai_temp(xx, m) = meisai(j, m)
                    Next m
                    meisai_temp(xx, 9) = (REDc - MrgZss(j)).ToString
                    MrgKey2(xx) = MrgKey(j)
                    Zss(xx) = MrgVal(j)

                    xx = xx + 1
                    For m = 1 To 17
                        meisai_temp(xx, m) = meisai(j, m)
                    Next m
                    meisai_temp(xx, 9) = MrgZss(j).ToString
                    MrgKey2(xx) = Replace(meisai(j, 1) & meisai(j, 3) & meisai(j, 7) & meisai(j, 8), " ", "", , , vbTextCompare)
                    Zss(xx) = MrgVal(j)
                End If
            Else
                xx = xx + 1
                For m = 1 To 17
                    meisai_temp(xx, m) = meisai(j, m)
                Next m
                MrgKey2(xx) = MrgKey(j)
                Zss(xx) = MrgVal(j)
            End If

            If Not (meisai(j, 12) = "2" And MrgZss(j) > 0) Then
                MrgKey2(xx) = MrgKey(j)
                Zss(xx) = MrgVal(j)
            End If
        Next j

        ' The record count now includes the extra rows from splits, and quantities are reread from
        ' column 9.
        maxRecord = xx

        For j = 1 To maxRecord
            For m = 1 To 17
                meisai(j, m) = meisai_temp(j, m)
            Next m
            MrgKey(j) = MrgKey2(j)
            MrgVal(j) = Zss(j)
            If IsNumeric(meisai(j, 9)) Then
                MrgZss(j) = Integer.Parse(meisai(j, 9))
            Else
                MrgZss(j) = 0
            End If
        Next j

        ' Second pass: each kind-2 record takes the smaller of its own quantity and its match's
        ' quantity. kaisu does not advance, so a kind-2 record of 300 against kind-1 records of
        ' 100 and 500 first takes 100, then 200. Without a match, it zeroes itself.
        kaisu = 0
        Do
            kaisu = FindNext1(MrgVal, MrgZss, maxRecord, kaisu)
            If kaisu = 0 Then Exit Do
            Kcount = FindNext2(MrgVal, MrgKey, MrgZss, maxRecord, kaisu)
            If Kcount > 0 Then
                If MrgZss(kaisu) < MrgZss(Kcount) Then
                    REDc = MrgZss(kaisu)
                Else
                    REDc = MrgZss(Kcount)
                End If
            Else
                REDc = MrgZss(kaisu)
            End If
            MrgZss(kaisu) = MrgZss(kaisu) - REDc
            If Kcount > 0 Then
                MrgZss(Kcount) = MrgZss(Kcount) - REDc
            End If
        Loop


        For j = 1 To maxRecord
            For m = 1 To 19
                If m = 1 Then
                    Meisaitbl(j + 1, m) = MrgKey(j)
                End If
                If m = 2 Then
                    Meisaitbl(j + 1, m) = MrgZss(j).ToString
                End If
                If m >= 3 Then
                    Meisaitbl(j + 1, m) = meisai(j, m - 2)
                End If
            Next
        Next j


        On Error GoTo PreMatching_ERR2
        kw = New String(10000) {}
        xx = 0
        yy = 0
        Num = 0
        For j = 1 To maxRecord

            ' Kind-1 quantities still positive become holding rows in Hoyutbl.
            If MrgVal(j) = 1 And MrgZss(j) > 0 Then
                Num = 0
                ' When column 12 is "1", quantities with the same key are added into one holding
                ' row instead of making a new one.
                If meisai(j, 12) = "1" And xx > 0 Then
                    For xx = 1 To yy
                        If kw(xx) = MrgKey(j) Then

                            If IsNumeric(Hoyutbl(xx, 9)) Then
                                Hoyutbl(xx, 9) = (Integer.Parse(Hoyutbl(xx, 9)) + MrgZss(j)).ToString
                            Else
                                Hoyutbl(xx, 9) = (0 + MrgZss(j)).ToString
                            End If


                            Num = 1
                            Exit For
                        End If
                    Next
                End If

                If Num = 0 Then
                    xx = yy + 1
                    Hoyutbl(xx, 1) = meisai(j, 1)
                    Hoyutbl(xx, 2) = meisai(j, 2)
                    Hoyutbl(xx, 3) = meisai(j, 3)
                    If meisai(j, 12) = "1" Then
                        Hoyutbl(xx, 4) = ""
                    Else
                        Hoyutbl(xx, 4) = meisai(j, 4)
                    End If
                    ' "99999999" in column 5 marks the row as a holding. PutOutTBL shows it as
                    ' 保有中, and the value also makes the row kind 2 when the table is read again.
                    Hoyutbl(xx, 5) = "99999999"
                    Hoyutbl(xx, 6) = ""
                    Hoyutbl(xx, 7) = meisai(j, 7)
                    Hoyutbl(xx, 8) = meisai(j, 8)
                    Hoyutbl(xx, 9) = MrgZss(j).ToString
                    Hoyutbl(xx, 10) = meisai(j, 10)
                    Hoyutbl(xx, 11) = ""
                    Hoyutbl(xx, 12) = meisai(j, 12)
                    Hoyutbl(xx, 13) = meisai(j, 13)

                    kw(xx) = MrgKey(j)
                    yy = xx
                    Num = 0
                End If
            End If
        Next j

        ' Holding rows fill the top of meisai, and all records from meisai_temp follow them. Rows
        ' beyond that are not cleared.
        For xx = 1 To yy
            For m = 1 To 17
                meisai(xx, m) = Hoyutbl(xx, m)
            Next m
        Next xx

        For j = maxRecord To 1 Step -1
            For m = 1 To 17
                meisai(j + yy, m) = meisai_temp(j, m)
            Next m

        Next j


        error_mess = ""
        Return True


' The message includes the loop counters so the failing row can be found.
PreMatching_ERR:
        error_mess = Err.Description & " " & j.ToString & "/" & kaisu.ToString & "/" & Kcount.ToString & "/" & maxRecord.ToString & "/" & REDc.ToString & "/" & m.ToString & "/" & "meisai(m, 9)=" & meisai(j, 9)
        Return False

PreMatching_ERR2:
        error_mess = Err.Description & " " & j.ToString & "/" & kaisu.ToString & "/" & Kcount.ToString & "/" & maxRecord.ToString & "/" & REDc.ToString & "/" & m.ToString & "/" & "Hoyutbl(h, 9)=" & Hoyutbl(xx, 9)
        Return False

    End Function

    ''' <summary>
    ''' Pairs each kind-2 record (column 5 filled) with kind-1 records (column 5 empty) on the same
    ''' key and writes one OutTbl row per pairing, numbered from 1. meisai is only read.
    ''' </summary>
    Public Sub TradeMatching(ByVal meisai(,) As String, ByRef OutTbl(,) As String, ByVal aStart As Integer, ByVal aEnd As Integer, ByRef error_mess As String)
        Dim i As Integer
        Dim kaisu As Integer
        Dim Kcount As Integer
        Dim j As Integer
        Dim m As Integer
        Dim REDg As String
        Dim REDc As String
        Dim x As Integer
        Dim Kabu As Integer
        Dim MrgVal(10000) As Integer
        Dim MrgKey(10000) As String
        Dim MrgZss(10000) As Integer

        m = 0

        '一致削除
        For j = 1 To 10000
            On Error GoTo TradeMatching_ERR0
            ' The record count is taken from the first row with an empty column 3, in the same way
            ' as in PreMatching.
            If meisai(j, 3) = "" Then
                On Error GoTo TradeMatching_ERR1
                x = j - 1
                Exit For
            End If
            If meisai(j, 5) = "" Then
                MrgVal(j) = 1
            Else

                MrgVal(j) = 2
            End If
            If meisai(j, 12) = "1" Then
                MrgKey(j) = Replace(meisai(j, 1) & meisai(j, 3) & meisai(j, 7) & meisai(j, 8), " ", "", , , vbTextCompare)
            Else

                MrgKey(j) = Replace(meisai(j, 1) & meisai(j, 2) & meisai(j, 3) & meisai(j, 7) & meisai(j, 8) & meisai(j, 4) & meisai(j, 10), " ", "", , , vbTextCompare)
            End If
            If IsNumeric(meisai(j, 9)) Then
                MrgZss(j) = Integer.Parse(meisai(j, 9))
            Else
                MrgZss(j) = 0
            End If
        Next j
        kaisu = 0
        Do
            On Error GoTo TradeMatching_ERR2
            kaisu = FindNext1(MrgVal, MrgZss, x, kaisu)
            ' Column 5 is compared as text with aStart's digits, so the first kind-2 record whose
            ' value sorts lower ends the whole loop. Holding rows marked "99999999" sort after any
            ' eight-digit start value.
            If kaisu = 0 Or meisai(kaisu, 5) < aStart.ToString Then
                Exit Do
            End If

            ' The quantity moved is the smaller of the two remainders, or the kind-2 record's own
            ' remainder when no match exists. Because kaisu is not advanced, one kind-2 record can
            ' produce several rows.
            Kcount = FindNext2(MrgVal, MrgKey, MrgZss, x, kaisu)
            If Kcount > 0 Then
                If MrgZss(kaisu) < MrgZss(Kcount) Then
                    Kabu = MrgZss(kaisu)

                Else

                    Kabu = MrgZss(Kcount)
                End If
            Else

                Kabu = MrgZss(kaisu)
            End If

            On Error GoTo TradeMatching_ERR3
            MrgZss(kaisu) = MrgZss(kaisu) - Kabu
            If Kcount > 0 Then
                On Error GoTo TradeMatching_ERR4
                MrgZss(Kcount) = MrgZss(Kcount) - Kabu

            End If
            Select Case MrgVal(kaisu)
                Case 1
                Case Else

            End Select
            On Error GoTo TradeMatching_ERR5
            ' m counts the rows written, and OutTbl must have room for every pairing.
            m = m + 1
            Call PutOutTBL(meisai, kaisu, Kcount, Kabu, OutTbl, m)
        Loop


        error_mess = ""
        Return

' Every handler stores only Err.Description. OutTbl keeps any rows already written.
TradeMatching_ERR0:
        error_mess = Err.Description
        Return

TradeMatching_ERR1:
        error_mess = Err.Description
        Return

TradeMatching_ERR2:
        error_mess = Err.Description
        Return

TradeMatching_ERR3:
        error_mess = Err.Description
        Return

TradeMatching_ERR4:
        error_mess = Err.Description

TradeMatching_ERR5:
        error_mess = Err.Description

    End Sub
    ''' <summary>
    ''' Returns the first index from m0 to mmax whose kind is 2 or 3 with a positive remainder, or 0
    ''' if there is none.
    ''' </summary>
    Public Function FindNext1(ByVal Syurui() As Integer, ByVal Zan() As Integer, ByVal mmax As Integer, ByVal m0 As Integer) As Integer
        Dim s As Integer
        Dim j As Integer
        s = 0
        For j = m0 To mmax
            If (Syurui(j) = 2 Or Syurui(j) = 3) And Zan(j) > 0 Then
                s = j

                Exit For
            End If
        Next j
        FindNext1 = s
    End Function
    ''' <summary>
    ''' Returns the first kind-1 index from m1 with m1's key and a positive remainder. The scan
    ''' includes m1, but callers pass a kind-2 index there, so the match always comes later.
    ''' </summary>
    Public Function FindNext2(ByVal Syurui() As Integer, ByVal keyvalue() As String, ByVal Zan() As Integer, ByVal mmax As Integer, ByVal m1 As Integer) As Integer
        Dim s As Integer
        Dim j As Integer
        s = 0
        For j = m1 To mmax
            If Syurui(j) = 1 And keyvalue(j) = keyvalue(m1) And Zan(j) > 0 Then

                s = j
                Exit For
            End If
        Next j
        FindNext2 = s
    End Function

    ''' <summary>
    ''' Fills OutTbl row s from kind-2 record m1 and, when m2 is greater than 0, its matched kind-1
    ''' record m2, for Num units.
    ''' </summary>
    Public Sub PutOutTBL(ByVal meisai(,) As String, ByVal m1 As Integer, ByVal m2 As Integer, ByVal Num As Integer, ByRef OutTbl(,) As String, s As Integer)
        Dim x1 As Integer, x2 As Integer
        OutTbl(s, 1) = meisai(m1, 1)
        OutTbl(s, 2) = meisai(m1, 2)
        OutTbl(s, 3) = meisai(m1, 3)
        ' The column-4 date comes from the matched record when there is one, and otherwise from
        ' m1.
        If m2 > 0 Then
            OutTbl(s, 4) = dateconv(meisai(m2, 4))
        Else
            If meisai(m1, 4) <> "" Then
                OutTbl(s, 4) = dateconv(meisai(m1, 4))
            Else
                OutTbl(s, 4) = ""
            End If
        End If
        If meisai(m1, 5) = "99999999" Then
            OutTbl(s, 5) = "保有中"
        Else
            OutTbl(s, 5) = dateconv(meisai(m1, 5))
        End If
        If meisai(m1, 5) <> "99999999" Then
            ' For 現物 rows, both records' per-unit values are scaled to Num and added. Otherwise,
            ' only m1's columns 16 and 17 are used, and an unmatched 現物 row leaves column 6 empty.
            If meisai(m1, 7) = "現物" And m2 > 0 Then
                If meisai(m2, 14) <> "" And meisai(m2, 15) <> "" And meisai(m1, 16) <> "" And meisai(m1, 17) <> "" Then

                    ' Example: with m2's 15 = 100000 and 14 = 100, m1's 17 = 120000 and 16 = 100,
                    ' and Num = 50, the result is 50000 + 60000 = 110000. Assignment to an Integer
                    ' rounds any fraction.
                    x1 = (CLng(meisai(m2, 15)) * Num) / CInt(meisai(m2, 14)) + (CLng(meisai(m1, 17)) * Num) / CInt(meisai(m1, 16))
                    OutTbl(s, 6) = x1.ToString
                Else
                    OutTbl(s, 6) = ""
                End If
            Else
                If meisai(m1, 16) <> "" And meisai(m1, 17) <> "" And meisai(m1, 7) <> "現物" Then
                    x1 = (CLng(meisai(m1, 17)) * Num) / CInt(meisai(m1, 16))
                    OutTbl(s, 6) = x1.ToString
                Else
                    OutTbl(s, 6) = ""
                End If
            End If
        Else
            OutTbl(s, 6) = ""
        End If
        OutTbl(s, 7) = meisai(m1, 7)
        OutTbl(s, 8) = meisai(m1, 8)
        OutTbl(s, 9) = Num.ToString
        ' Column 10 is taken from the matched record first, as column 4 is.
        If m2 > 0 Then
            OutTbl(s, 10) = meisai(m2, 10)
        Else
            If meisai(m1, 10) <> "" Then
                OutTbl(s, 10) = meisai(m1, 10)
            Else
                OutTbl(s, 10) = ""
            End If
        End If
        OutTbl(s, 11) = meisai(m1, 11)

    End Sub


End Module
