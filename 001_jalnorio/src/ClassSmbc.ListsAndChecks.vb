' Automates an Internet Explorer session held in the shared ObjIE_smbc object to collect trade
' history and check the connection. GetRirekiList opens the history page, sets the search options
' and starts the search. It then finds the separate window that shows the results and hands it to
' GetmeisaiList. GetmeisaiList pages through the results table and appends rows to the caller's
' meisai array. Failures are reported through the ByRef OUT状態 string, either directly or through
' PutErrorMessage. Option Compare Text makes every = and InStr string test here case-insensitive.
Option Compare Text


Imports SHDocVw
Imports MSHTML
Imports System.Threading


Partial Public Class ClassSmbc
    Inherits ClassBase

    ''' <summary>
    ''' aMode is passed on unchanged: 1 keeps only domestic stock rows, 2 keeps only the other rows,
    ''' and any other value keeps both. OUT状態 is written only on a timeout or through the error
    ''' handler, so on success it keeps whatever the caller passed in.
    ''' </summary>
    Public Sub GetRirekiList(ByRef meisai(,) As String, aMode As Integer, ByRef OUT状態 As String)

        ' Any runtime error jumps to L1. The window-polling loop below temporarily redirects
        ' errors to L0, and the handler is pointed back at L1 after that loop.
        On Error GoTo L1

        DebugPrint(Me.GetType().FullName)

        Dim htmlDoc As mshtml.HTMLDocument
        htmlDoc = ObjIE_smbc.Document
        DebugPrint("GetRirekiList   R:D001 " & intrvl())

        ' Only the first anchor whose text equals the label is clicked. If there is none, nothing
        ' is clicked and the wait below reports a timeout.
        For Each elm As HTMLAnchorElement In htmlDoc.getElementsByTagName("a")
            If elm.innerText = "お取引履歴" Then
                elm.click()
                Exit For
            End If
        Next
        Dim ret As Integer
        ' Any nonzero result from IE_CompleteM is treated as a timeout, and the method returns
        ' without touching meisai.
        ret = IE_CompleteM(ObjIE_smbc, "取引履歴", 10, 10000)
        If ret <> 0 Then
            DebugPrint("GetRiekiList R:0011 " & intrvl())
            OUT状態 = "失敗(IE TimeOut)"
            Exit Sub
        End If
        Thread.Sleep(m_option_sleep)

        ' The loop clicks every input with this id, not only the first one, and does the same for
        ' Chk_One below. Both clicks happen before the search button is pressed.
        For Each elm As HTMLInputElement In htmlDoc.getElementsByTagName("input")
            If elm.id = "term05" Then
                elm.click()
            End If
        Next

        For Each elm As HTMLInputElement In htmlDoc.getElementsByTagName("input")
            If elm.id = "Chk_One" Then
                elm.click()
            End If
        Next

        ' The loop stops at the search button, so the Chk_Nkb and Chk_Ezsinyo boxes are clicked
        ' only if they come before that button in document order.
        For Each elm As HTMLInputElement In htmlDoc.getElementsByTagName("input")
            If elm.id = "Chk_Nkb" Then
                DebugPrint("GetRiekiList R:0012 " & intrvl())
                elm.click()
            ElseIf elm.id = "Chk_Ezsinyo" Then
                elm.click()
                DebugPrint("GetRiekiList R:0013 " & intrvl())
            ElseIf elm.alt = "検索する" Then
                DebugPrint("GetRiekiList R:0015 " & intrvl())
                elm.click()
                Exit For
            End If
        Next
        ret = IE_CompleteM(ObjIE_smbc, "取引履歴", 10, 10000)
        If ret <> 0 Then
            DebugPrint("GetRiekiList R:0016 " & intrvl())
            OUT状態 = "失敗(IE TimeOut)"
            Exit Sub
        End If
        Thread.Sleep(m_option_sleep)
        DebugPrint("GetRirekiList   R:D0021 " & intrvl())

        Dim ff As Object = Nothing
        Dim shellWin As ShellWindows

        ' Shell.Application.Windows lists the open shell and browser windows, and the results
        ' window is looked up among them.
        shellWin = CreateObject("Shell.Application").windows
        DebugPrint("GetRirekiList   R:D0022 " & intrvl())

        Dim i As Integer
        Dim waitMs As Integer = 0
        i = 0
        ' Polls the shell windows, once a second for up to 10 seconds, until one shows a page whose
        ' URL contains "/sisan/torireki/exec". The search results open in that separate window, not
        ' in ObjIE_smbc.
        Do While (i = 0) And waitMs < 10000
            For Each wk As Object In shellWin
                ff = wk
                ' Reading .document can throw for windows that hold no HTML page. That error jumps
                ' to L0 for this window only. On Error GoTo -1 then clears the active error so the
                ' same handler can catch the next window, and Continue For keeps normal iterations
                ' away from L0.
                On Error GoTo L0
                If TypeName(ff.document) = "HTMLDocumentClass" Then
                    ' When a match is found, ff keeps that window. If no window matches, ff ends
                    ' up holding the last window enumerated, but i = 0 stops the method before ff
                    ' is used.
                    If InStr(CType(ff.document, HTMLDocument).url, "/sisan/torireki/exec") > 0 Then
                        i = 1
                        Exit For
                    End If
                End If
                On Error GoTo 0
                Continue For

L0:
                DebugPrint("GetRirekiList   R:D0023 error " & intrvl())
                On Error GoTo -1
                On Error GoTo 0
            Next
            If i = 0 Then
                Thread.Sleep(1000)
                waitMs = waitMs + 1000
            End If
        Loop
        On Error GoTo L1
        If i = 0 Then
            OUT状態 = "失敗(IE TimeOut)"
            Exit Sub
        End If

        DebugPrint("GetRirekiList   R:D003 " & intrvl())

        Dim fff As InternetExplorer
        fff = ff
        ' Only a return value of 1 is treated as a timeout at this step. On that path the results
        ' window is closed before the method returns.
        ret = IE_CompleteM(fff, "", 10, 10)
        If ret = 1 Then
            DebugPrint("GetRiekiList R:0031 " & intrvl())
            OUT状態 = "失敗(IE TimeOut)"
            fff.Quit()
            Exit Sub
        End If
        Thread.Sleep(m_option_sleep)

        Dim h As HTMLDocument
        h = fff.Document

        Dim m As Integer

        m = 0

        DebugPrint("GetRirekiList   R:D004 " & intrvl())
        ' m starts at 0, so GetmeisaiList fills meisai from row 1. On return, m holds the number
        ' of rows written.
        GetmeisaiList(fff, meisai, m, aMode, OUT状態)
        DebugPrint("GetRirekiList   R:D005 m=" & m & "OUT状態=" & OUT状態)
        fff.Quit()

        On Error GoTo 0
        Exit Sub
L1:
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, last_message(), Err.Description, OUT状態)
        On Error GoTo 0

    End Sub

    ''' <summary>
    ''' The method loops over result pages. On each page it parses the table whose text starts with
    ''' "受渡日" into cel through GetTableCells, with iMax as the last row index. It appends the wanted
    ''' rows to meisai, using m as a shared ByRef cursor. The caller must size meisai for every row
    ''' across all pages.
    ''' </summary>
    Public Sub GetmeisaiList(objIE As SHDocVw.InternetExplorer, ByRef meisai(,) As String, ByRef m As Integer, amode As Integer, ByRef OUT状態 As String)
        Dim iMax As Integer
        On Error GoTo L0

        DebugPrint(Me.GetType().FullName)

        ErrCD = 0
        DebugPrint("GetmeisaiList   R:D001 " & intrvl())
        Dim htmlDoc As mshtml.HTMLDocument
        htmlDoc = objIE.Document

        Dim buf As String = ""
        ' cel and cel_h are allocated once and reused for every page. If a page has no table
        ' starting with "受渡日", buf still holds the previous page's HTML, and that HTML is parsed
        ' again.
        Dim cel(1000, 20) As String
        Dim cel_h(1000, 20) As String
        Dim pageNo As Integer = 0
        Dim ret As Integer
        Do
            DebugPrint("GetmeisaiList   R:D0010 " & intrvl())
            pageNo = pageNo + 1
            For Each elm As HTMLTable In htmlDoc.getElementsByTagName("table")
                If Left(trimx(elm.innerText, 0), 3) = "受渡日" Then
                    buf = elm.innerHTML
                    DebugPrint("GetmeisaiList   R:D0011 " & intrvl())
                    Exit For
                End If
            Next
            DebugPrint("GetmeisaiList   R:D00120 imax=" & iMax)
            GetTableCells(buf, cel, cel_h, iMax)
            DebugPrint("GetmeisaiList   R:D00121 imax=" & iMax)

            ' Rows below index 3 of the parsed table are never read.
            For i As Integer = 3 To iMax
                ' A row is kept only if its type in column 4 is exactly 買付, 売却 or 募集, or contains
                ' 新規 or 返済. Every other type is skipped.
                If cel(i, 4) <> "買付" And cel(i, 4) <> "売却" And cel(i, 4) <> "募集" And InStr(cel(i, 4), "新規") = 0 And InStr(cel(i, 4), "返済") = 0 Then
                    Continue For
                End If
                ' Domestic stock rows are written only when amode is not 2, and all other kept
                ' rows only when amode is not 1.
                If cel(i, 3) = "国内株式" Then
                    If amode = 2 Then
                        Continue For
                    End If
                    m = m + 1
                    meisai(m, 1) = "" '顧客ID
                    meisai(m, 2) = "" '顧客名
                    meisai(m, 3) = cel(i, 5) '銘柄コード
                    meisai(m, 9) = Replace(cel(i, 7), ",", "") '数量
                    ' Buys and subscriptions fill the trade-date and trade-price columns. Sales
                    ' fill the settlement columns instead. A "---" cell is treated as having no
                    ' value.
                    If cel(i, 4) = "買付" Or cel(i, 4) = "募集" Then
                        ' The date is made by removing slashes and prefixing "20", so "yy/mm/dd"
                        ' becomes "20yymmdd".
                        meisai(m, 4) = "20" & Replace(Trim(cel(i, 2)), "/", "") '約定日
                        meisai(m, 5) = "" '決済日
                        meisai(m, 10) = Replace(cel(i, 8), ",", "") '約定単価
                        meisai(m, 11) = "" '決済単価
                        meisai(m, 14) = meisai(m, 9) '残数量
                        meisai(m, 15) = "-" & Replace(cel(i, 9), ",", "") '売買代金
                    Else
                        meisai(m, 4) = "" '約定日
                        meisai(m, 5) = "20" & Replace(Trim(cel(i, 2)), "/", "") '決済日
                        meisai(m, 10) = "" '約定単価
                        meisai(m, 11) = Replace(cel(i, 8), ",", "") '決済単価
                        meisai(m, 16) = meisai(m, 9) '決済数量
                        If cel(i, 9) <> "---" Then
                            meisai(m, 17) = "-" & Replace(cel(i, 9), ",", "") '決済代金
                        ElseIf cel(i, 10) <> "---" Then
                            meisai(m, 17) = Replace(cel(i, 10), ",", "") '決済代金
                        End If
                    End If
                    ' Column 9 is preferred and gets a minus sign; otherwise column 10 is copied
                    ' as it is. For example, a column 9 value of "1,234" becomes "-1234". If both
                    ' columns are "---", the value is empty.
                    If cel(i, 9) <> "---" Then
                        meisai(m, 6) = "-" & Replace(cel(i, 9), ",", "") '手数料
                    ElseIf cel(i, 10) <> "---" Then
                        meisai(m, 6) = Replace(cel(i, 10), ",", "") '手数料
                    Else
                        meisai(m, 6) = ""
                    End If
                    ' Every domestic row gets 現物 and 買建, whether it was a buy or a sale. Display
                    ' order "1" separates these rows from the margin rows, which get "2".
                    meisai(m, 7) = "現物" '取引区分
                    meisai(m, 8) = "買建" '売買区分
                    meisai(m, 12) = "1" '表示順11
                    meisai(m, 13) = "" '表示順12
                Else
                    If amode = 1 Then
                        Continue For
                    End If
                    m = m + 1
                    meisai(m, 1) = "" '顧客ID
                    meisai(m, 2) = "" '顧客名
                    meisai(m, 3) = cel(i, 5) '銘柄コード
                    meisai(m, 9) = Replace(cel(i, 7), ",", "") '数量
                    ' Opening trades take their date and price from the row itself, with the fee
                    ' fixed at "0". Closing trades pass column 11 to cutoff to pull out the values
                    ' after the "建日:" and "建値:" markers.
                    If InStr(cel(i, 4), "新規") > 0 Then
                        meisai(m, 4) = "20" & Replace(Trim(cel(i, 2)), "/", "") '約定日
                        meisai(m, 5) = "" '決済日
                        meisai(m, 6) = "0"  '手数料
                        meisai(m, 10) = Replace(cel(i, 8), ",", "") '約定単価
                        meisai(m, 11) = "" '決済単価
                    Else
                        meisai(m, 4) = "20" & Replace(Trim(cutoff(cel(i, 11), "建日:", "　?", 1)), "/", "") '約定日
                        meisai(m, 5) = "20" & Replace(Trim(cel(i, 2)), "/", "") '決済日
                        If cel(i, 9) <> "---" Then
                            meisai(m, 6) = "-" & Replace(cel(i, 9), ",", "") '手数料
                        ElseIf cel(i, 10) <> "---" Then
                            meisai(m, 6) = Replace(cel(i, 10), ",", "") '手数料
                        Else
                            ' Closing rows default the fee to "0" when both amount columns are
                            ' "---", while domestic rows leave it empty.
                            meisai(m, 6) = "0"
                        End If
                        meisai(m, 10) = Replace(cutoff(cel(i, 11), "建値:", "", 1), ",", "") '約定単価
                        meisai(m, 11) = Replace(cel(i, 8), ",", "") '決済単価
                        meisai(m, 16) = meisai(m, 9) '決済数量
                        If cel(i, 9) <> "---" Then
                            meisai(m, 17) = "-" & Replace(cel(i, 9), ",", "") '決済代金
                        ElseIf cel(i, 10) <> "---" Then
                            meisai(m, 17) = Replace(cel(i, 10), ",", "") '決済代金
                        End If
                    End If

                    ' The margin type is decided only by whether column 11 contains "制度". Anything
                    ' else, including an empty cell, is labeled 無期限.
                    If InStr(cel(i, 11), "制度") > 0 Then
                        meisai(m, 7) = "信用(制度)" '取引区分

                    Else
                        meisai(m, 7) = "信用(無期限)" '取引区分
                    End If
                    ' Only 新規買い and 返済売り count as 買建. Every other margin type, such as 新規売り or
                    ' 返済買い, is labeled 売建.
                    If cel(i, 4) = "新規買い" Or cel(i, 4) = "返済売り" Then
                        meisai(m, 8) = "買建" '売買区分
                    Else
                        meisai(m, 8) = "売建" '売買区分
                    End If
                    meisai(m, 12) = "2" '表示順11
                    meisai(m, 13) = ""  '表示順12
                End If
            Next

            DebugPrint("GetmeisaiList   R:D002 m=" & m)

            ret = 0
            For Each elm As HTMLAnchorElement In htmlDoc.getElementsByTagName("a")
                ' The next-page link is found by its text containing both "次の" and "件". The loop
                ' continues only when such a link was clicked, so the last page ends it.
                If InStr(elm.innerText, "次の") > 0 And InStr(elm.innerText, "件") > 0 Then
                    DebugPrint("GetmeisaiList   R:D0021 m=" & m)
                    elm.click()
                    ret = 1
                    Dim qq As String
                    ' The wait target is the page-number marker of the next page. For example,
                    ' after page 1 it waits for "<span class=txt_b01>2</span>".
                    qq = "<span class=txt_b01>" & pageNo + 1 & "</span>"
                    If IE_CompleteM(objIE, qq, 300, 100) = 1 Then
                        ' On a timeout, the rows already appended stay in meisai, and m counts
                        ' them.
                        OUT状態 = "失敗(IE TimeOut)"
                        Exit Sub
                    End If
                    Thread.Sleep(m_option_sleep)
                    DebugPrint("GetmeisaiList   R:D003 " & intrvl())
                    Exit For
                End If
            Next
        Loop While ret <> 0
        On Error GoTo 0
        Exit Sub
L0:
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, last_message(), Err.Description, OUT状態)
        On Error GoTo 0

    End Sub

    ''' <summary>
    ''' Always returns an empty string.
    ''' </summary>
    Public Function GetShortStockList() As String
        Return ""
    End Function

    ''' <summary>
    ''' Anchors are scanned in document order, and kubun remembers which of the two section labels
    ''' was seen last. Each "注文約定一覧・取消・訂正" link is stored under that section: after "新規売付" it goes
    ''' to m_Shinyou_Url, and after "売り注文" to m_Genbutsu_Url. A link seen before either label is
    ''' ignored, and a later match overwrites an earlier one.
    ''' </summary>
    Public Sub order_confirm()
        Dim htmlDoc As mshtml.HTMLDocument
        htmlDoc = ObjIE_smbc.Document
        Dim kubun As Integer
        kubun = 0

        For Each elm As HTMLAnchorElement In htmlDoc.getElementsByTagName("a")
            If InStr(elm.innerText, "新規売付") > 0 Then
                kubun = 1
            End If
            If InStr(elm.innerText, "売り注文") > 0 Then
                kubun = 2
            End If
            If InStr(elm.innerText, "注文約定一覧・取消・訂正") > 0 Then
                If kubun = 1 Then
                    m_Shinyou_Url = elm.href
                ElseIf kubun = 2 Then
                    m_Genbutsu_Url = elm.href
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' errsw is 0 when the session is usable and 1 when it is not. A missing browser object, a
    ''' failed return to top_url or a page showing disconnection text all lead to a logout and a new
    ''' login. The final errsw reflects the result of that login.
    ''' </summary>
    Public Sub smbc接続チェック(ByRef errsw As Integer)

        ErrCD = 0

        errsw = 0 '返り値 0:共通
        If ObjIE_smbc Is Nothing Or IsDBNull(ObjIE_smbc) Then
            errsw = 1
        Else
            Dim htmlDoc As mshtml.HTMLDocument
            htmlDoc = ObjIE_smbc.Document
            Dim z1 As String

            z1 = LCase(htmlDoc.body.innerHTML)
            Dim ret As Integer
            ' If the browser has moved off top_url, it is sent back there first, so the text
            ' checks below always look at the top page.
            If htmlDoc.url <> top_url Then
                ObjIE_smbc.Navigate(top_url, 4)
                ret = IE_CompleteM(ObjIE_smbc, "取引履歴", 10, 10000)
                If ret <> 0 Then
                    errsw = 1
                    DebugPrint("smbc接続チェック R:001 " & intrvl())
                    ' The jump skips the text checks and goes straight to the re-login step.
                    GoTo L0
                End If
                Thread.Sleep(m_option_sleep)
                htmlDoc = ObjIE_smbc.Document
            End If

            ' Either of the two messages marks the session as dropped. With Option Compare Text,
            ' InStr matches them without regard to case.
            ret = InStr(htmlDoc.body.innerHTML, "接続が切断されています")
            If ret = 0 Then
                ret = InStr(htmlDoc.body.innerHTML, "ログイン画面から再度入力して下さい")
                If ret = 0 Then
                    errsw = 0
                Else
                    errsw = 1
                End If
            Else
                errsw = 1
            End If
        End If
L0:
        ' A successful Login resets errsw to 0, so the caller sees 1 only when re-login fails.
        If errsw = 1 Then
            Logout()
            If Login() = False Then
                errsw = 1
                Exit Sub
            Else
                errsw = 0
            End If
        End If
    End Sub

End Class
