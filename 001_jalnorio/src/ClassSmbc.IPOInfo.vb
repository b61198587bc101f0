' Drives the Internet Explorer session held in ObjIE_smbc to read IPO listings and subscription
' status from web pages. Both public functions take the same path: check the browser object,
' rebuild the session with Logout and Login when it is missing, run a connection check once while
' inisw is 1, return to top_url, click a link found by its text, wait with IE_CompleteM plus
' m_option_sleep, and then parse the new document. GetIPOPOInfo writes comma-separated table rows
' to a temporary .csv file and returns its path. GetIPOPOSubscribeStatus returns "code,status"
' lines directly. Runtime errors jump to Errportion, which clears the result and reports through
' PutErrorMessage.
Option Compare Text
Option Explicit On

Imports System.IO
Imports System.Web
Imports System.Reflection
Imports Microsoft.Web.WebView2.WinForms
Imports System.Threading
Imports System
Imports SHDocVw
Imports MSHTML

Partial Public Class ClassSmbc
    Inherits ClassBase

    '＜＜確認文＞＞

    '
    '== 共通情報取得 ============================================================
    '
    ' *** ＩＰＯ・ＰＯ情報取得 ***
    '
    '   戻り値  : 　ＩＰＯ銘柄一覧
    '
    '
    Public Function GetIPOPOInfo(a区分 As String, ByRef aErr As String) As String

        ' The result starts empty, so every early Exit Function that sets nothing returns "", and
        ' callers must read aErr for the reason.
        GetIPOPOInfo = ""

        On Error GoTo Errportion

        ErrCD = 0
        aErr = ""
        ' Because Option Compare Text is on, this comparison ignores case, so "ipo" also passes.
        ' Any other value returns "" with a code error in aErr.
        If a区分 <> "IPO" Then
            aErr = "区分コードエラー"
            Exit Function
        End If
        DebugPrint("GetIPOPOInfo R:000 " & intrvl(), "Log.txt")
        CheckObjIE(ObjIE_smbc)

        '
        ' 接続不可の場合 
        '
        On Error GoTo Errportion

        ' With no browser object held, the session is rebuilt. If Login fails, ErrCD picks the
        ' outcome: 0 shows a dialog and reports a login error, and any other value is reported as
        ' an IE timeout with no dialog.
        If ObjIE_smbc Is Nothing Or IsDBNull(ObjIE_smbc) Then
            '
            ' 接続中のポータルがない場合、ログイン画面
            '
            Logout()
            If Login() = False Then
                If ErrCD = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground Or CType(&H40000, MsgBoxStyle), "")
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

        Dim hdoc As HTMLDocument
        '
        ' 初回
        '
        If inisw = 1 Then
            Dim Result As Integer = 0
            ' 接続の確認
            smbc接続チェック(Result)
            ' smbc接続チェック reports through its ByRef Result, and 1 means the check failed.
            If Result = 1 Then
                ' 接続がNGの場合、ログイン画面
                Excelを手前に設定()
                DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground Or CType(&H40000, MsgBoxStyle), "")
                GetIPOPOInfo = ""
                aErr = "失敗(接続エラー)"
                Exit Function
            End If
            'ひとまず確認文書から次に行けるとこまで行く
            inisw = 0
        End If

        hdoc = ObjIE_smbc.Document
        DebugPrint("GetIPOPOInfo R:001 " & intrvl(), "Log.txt")

        Dim oLink As HTMLAnchorElement
        '
        ' 目的の階層まで移動
        '
        If hdoc.url <> top_url Then
            ' Navigation to top_url happens only when the current page differs, which saves a load
            ' on repeated calls. Flag 4 is navNoReadFromCache, so the page is fetched fresh rather
            ' than from cache.
            ObjIE_smbc.Navigate(top_url, 4)
            ' IE_CompleteM returning 1 is treated as a timeout here and after every later
            ' navigation or click.
            If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
                DebugPrint("GetIPOPOInfo R:0021 " & intrvl(), "Log.txt")
                aErr = "失敗(IE TimeOut)"
                Exit Function
            End If
            System.Threading.Thread.Sleep(m_option_sleep)
            ' hdoc must be re-read after the page loads, because the old reference still points to
            ' the previous document.
            hdoc = ObjIE_smbc.Document
        End If

        For Each oLink In hdoc.getElementsByTagName("a")
            DebugPrint("GetIPOPOInfo   R:D003 " & intrvl(), "Log.txt")
            ' The link must contain both text fragments. If none matches, nothing is clicked and
            ' the wait below runs on the current page.
            If InStr(oLink.innerText, "取扱銘柄一覧・需要申告") > 0 And _
               InStr(oLink.innerText, "(新規公開株式)") > 0 Then
                oLink.click()
                Exit For
            End If
        Next
        If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
            DebugPrint("GetIPOPOInfo R:0011 " & intrvl(), "Log.txt")
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)
        DebugPrint("GetIPOPOInfo   R:D004 " & intrvl(), "Log.txt")
        hdoc = ObjIE_smbc.Document

        ' cnt is incremented before it is stored, so the URLs fill indexes 1 to cnt and index 0
        ' stays unused. At most 500 links fit.
        Dim arr(500) As String
        Dim cnt As Integer = 0
        For Each oLink In hdoc.getElementsByTagName("a")
            If InStr(oLink.innerHTML, "詳細を見る") > 0 Then
                cnt = cnt + 1
                arr(cnt) = oLink.href
            End If
        Next

        Dim rowNo_max As Integer
        rowNo_max = cnt
        '
        ' データなしの場合
        '
        If rowNo_max = 0 Then
            ' With no detail links, the function returns the literal 銘柄無し instead of a file path,
            ' and aErr carries the same marker.
            GetIPOPOInfo = "銘柄無し"
            aErr = "失敗(銘柄無し)"
            Exit Function
        End If
        ' Each detail URL is opened in turn in the same browser, and its table is appended to one
        ' growing string.
        For rowNo As Integer = 1 To rowNo_max
            'ひとまず確認文書から次に行けるとこまで行く
            ObjIE_smbc.Navigate(arr(rowNo), 4)

            If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
                DebugPrint("GetIPOPOInfo R:0011 " & intrvl(), "Log.txt")
                aErr = "失敗(IE TimeOut)"
                Exit Function
            End If
            System.Threading.Thread.Sleep(m_option_sleep)

            hdoc = ObjIE_smbc.Document

            ' When the prospectus notice page appears instead of the details, the element with id
            ' "yes" is clicked first. Then the input whose HTML contains 回答する is clicked. Any
            ' IE_CompleteM result other than 1 means the next page loaded.
            If InStr(hdoc.title, "新規公開株式 目論見書閲覧についてのご注意") > 0 Then
                hdoc.getElementById("yes").click()
                Dim oChk As HTMLInputElement
                For Each oChk In hdoc.getElementsByTagName("input")
                    If InStr(oChk.outerHTML, "回答する") > 0 Then
                        oChk.click()
                        If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) <> 1 Then
                            Exit For
                        Else
                            DebugPrint("GetIPOPOInfo R:0011 " & intrvl(), "Log.txt")
                            aErr = "失敗(IE TimeOut)"
                            Exit Function
                        End If
                    End If
                Next
                hdoc = ObjIE_smbc.Document


            End If


            ' Only the first table with class trade_ipo-01_border is used. Each detail page opens
            ' its block with a ■■■ line, so two pages give ■■■, rows, ■■■, rows.
            Dim otable1 As HTMLTable = Nothing
            Dim kkread As Integer = 0
            For Each otable1 In hdoc.getElementsByTagName("table")
                If otable1.className = "trade_ipo-01_border" Then
                    kkread = 1
                    GetIPOPOInfo = GetIPOPOInfo & "■■■" & vbCrLf
                    Exit For
                End If
            Next
            '条件に合うデータがない
            If kkread = 0 Then
                ' A single detail page without the table ends the whole call. Rows already
                ' collected are dropped, and the browser is closed and cleared, so the next call
                ' goes through Login.
                GetIPOPOInfo = "銘柄無し"
                aErr = "失敗(銘柄無し)"
                ObjIE_smbc.Quit()
                ObjIE_smbc = Nothing
                Exit Function
            End If
            Dim Row As HTMLTableRow
            Dim Col As HTMLTableCell
            Dim 出力値 As String

            For Each Row In otable1.getElementsByTagName("tr")
                ' tr, then tbody, then table: comparing the grandparent's outerHTML keeps only
                ' rows that belong directly to this table and skips rows of nested tables.
                If Row.parentElement.parentElement.outerHTML = otable1.outerHTML Then
                    '
                    For Each Col In Row.getElementsByTagName("td")
                        ' Cells are checked three levels up (tr, tbody, table) for the same
                        ' reason, so cells of inner tables are not output twice.
                        If Col.parentElement.parentElement.parentElement.outerHTML = otable1.outerHTML Then
                            '
                            出力値 = Col.innerText
                            ' A cell containing a comma is wrapped in double quotes so the column
                            ' count stays right, for example 1,000 becomes "1,000".
                            If InStr(出力値, ",") > 0 Then
                                出力値 = """" + 出力値 + """"
                            End If
                            '
                            GetIPOPOInfo = GetIPOPOInfo & 出力値 & ","
                        End If
                    Next
                    ' The trailing comma after the last cell is cut before the line break. A row
                    ' with no direct cells becomes an empty line.
                    If GetIPOPOInfo.EndsWith(",") Then
                        GetIPOPOInfo = Left(GetIPOPOInfo, Len(GetIPOPOInfo) - 1)
                    End If
                    GetIPOPOInfo = GetIPOPOInfo & vbCrLf

                End If
            Next
        Next
        ' The browser is closed after all pages are read, so every successful call leaves
        ' ObjIE_smbc as Nothing and the next call logs in again.
        ObjIE_smbc.Quit()
        ObjIE_smbc = Nothing

        '
        ' 一時出力ファイル作成（初期値テンポラリｰ）
        '
        Dim wkTmpName As String = System.IO.Path.GetTempFileName
        ' GetTempFileName creates an empty .tmp file. The text is written to the same path with
        ' .csv in place of .tmp, the .tmp file is deleted, and the .csv path becomes the return
        ' value. StreamWriter writes UTF-8 by default.
        Dim wkFileName As String = wkTmpName.Replace(".tmp", ".csv")
        Dim sw As System.IO.StreamWriter = New System.IO.StreamWriter(wkFileName)
        sw.Write(GetIPOPOInfo)
        sw.Close()
        System.IO.File.Delete(wkTmpName)
        GetIPOPOInfo = wkFileName
        DebugPrint("GetIPOPOInfo R:008", "Log.txt")

        '
        ' オプション解除
        '
        On Error GoTo 0

        ObjIE_smbc = Nothing
        Exit Function
' Any runtime error after On Error GoTo Errportion lands here. The result is cleared, and the
' class name, method name, last_message and Err.Description are handed to PutErrorMessage together
' with aErr.
Errportion:
        GetIPOPOInfo = ""
        PutErrorMessage(MethodBase.GetCurrentMethod.DeclaringType.FullName, MethodBase.GetCurrentMethod.Name, last_message, Err.Description, aErr)
        '
        ' オプション解除
        '
        On Error GoTo 0
        Exit Function

    End Function

    '
    ' *** ＩＰＯ・ＰＯ申込状況照会 ***
    '
    '   戻り値  : 　ＩＰＯ・ＰＯ申込状況照会
    '
    '
    Public Function GetIPOPOSubscribeStatus(a区分 As String, ByRef aErr As String) As String

        ' Lines of "code,status" are joined by CRLF with no trailing break and no temp file. The
        ' result is "" on any failure, and also when the table is not found.
        GetIPOPOSubscribeStatus = ""

        On Error GoTo Errportion

        ErrCD = 0
        aErr = ""
        If a区分 <> "IPO" Then
            aErr = "区分コードエラー"
            Exit Function
        End If
        DebugPrint("GetIPOPOSubscribeStatus R:000 " & intrvl(), "Log.txt")
        CheckObjIE(ObjIE_smbc)

        '
        ' 接続不可の場合 
        '
        On Error GoTo Errportion

        If ObjIE_smbc Is Nothing Or IsDBNull(ObjIE_smbc) Then
            '
            ' 接続中のポータルがない場合、ログイン画面
            '
            Logout()
            If Login() = False Then
                If ErrCD = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground Or CType(&H40000, MsgBoxStyle), "")
                    GetIPOPOSubscribeStatus = ""
                    aErr = "失敗(ログインエラー)"
                    Exit Function
                Else
                    GetIPOPOSubscribeStatus = ""
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If

        End If

        Dim hdoc As HTMLDocument
        '
        ' 初回
        '
        If inisw = 1 Then
            Dim Result As Integer = 0
            ' 接続の確認
            smbc接続チェック(Result)
            If Result = 1 Then
                ' 接続がNGの場合、ログイン画面
                Excelを手前に設定()
                DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground Or CType(&H40000, MsgBoxStyle), "")
                GetIPOPOSubscribeStatus = ""
                aErr = "失敗(接続エラー)"
                Exit Function
            End If
            'ひとまず確認文書から次に行けるとこまで行く
            inisw = 0
        End If

        hdoc = ObjIE_smbc.Document
        DebugPrint("GetPositionList R:001 " & intrvl(), "Log.txt")

        Dim oLink As HTMLAnchorElement
        '
        ' 目的の階層まで移動
        '
        If hdoc.url <> top_url Then
            ObjIE_smbc.Navigate(top_url, 4)
            If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
                DebugPrint("GetIPOPOSubscribeStatus R:0021 " & intrvl(), "Log.txt")
                aErr = "失敗(IE TimeOut)"
                Exit Function
            End If
            System.Threading.Thread.Sleep(m_option_sleep)
            hdoc = ObjIE_smbc.Document
        End If

        For Each oLink In hdoc.getElementsByTagName("a")
            DebugPrint("GetIPOPOSubscribeStatus   R:D003 " & intrvl(), "Log.txt")
            ' The status page link is matched by a single text fragment, and the same wait and
            ' sleep follow as in GetIPOPOInfo.
            If InStr(oLink.innerText, "申告状況一覧・申告取消・募集申込") > 0 Then
                oLink.click()
                Exit For
            End If
        Next
        If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
            DebugPrint("GetIPOPOSubscribeStatus R:0011 " & intrvl(), "Log.txt")
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)
        DebugPrint("GetIPOPOSubscribeStatus   R:D004 " & intrvl(), "Log.txt")
        hdoc = ObjIE_smbc.Document

        Dim otable1 As HTMLTable = Nothing
        Dim tblFound As Boolean = False

        For Each otable1 In hdoc.getElementsByTagName("table")
            ' The table is chosen by its text: with line breaks removed, its first six characters
            ' must be コード/市場. If no table matches, the function returns "" while aErr stays empty.
            If (Left(Replace(otable1.innerText, vbCrLf, "", 1, -1, vbTextCompare), 6)) = "コード/市場" Then
                tblFound = True
                Exit For
            End If
        Next
        If Not tblFound Then
            Exit Function
        End If
        Dim rowNo As Integer
        Dim rowNo_max As Integer
        Dim Row As HTMLTableRow
        Dim Col As HTMLTableCell
        rowNo = 0
        rowNo_max = 0
        For Each Row In otable1.getElementsByTagName("tr")

            rowNo = rowNo + 1
            ' rowNo counts every tr, including rows of nested tables. Rows 1 and 2 and every even
            ' row are skipped, so only rows 3, 5, 7 and so on are read.
            If rowNo > 2 And rowNo Mod 2 = 1 Then
                Dim z_出力値 As String = ""
                Dim z_申告状況 As String = ""
                Dim z_申告区分 As String = ""
                Dim z_発注単位 As String = ""
                Dim z_抽選結果 As String = ""
                'コード市場
                Col = Row.getElementsByTagName("td").item(0)
                Dim srcstr As String = Col.innerText
                Dim delstr As String = ""
                Dim div1 As String = "/"
                Dim divid As Integer = 1
                Dim delcnt As Integer = 0
                Dim pos As Integer = 0
                ' The first cell's text goes to cutoff with "/" as the divider and index 1, and
                ' the result becomes the code column of the output line.
                z_出力値 = cutoff(srcstr, delstr, div1, divid, delcnt, pos)

                '申告区分
                Col = Row.getElementsByTagName("td").item(4)
                z_申告区分 = Replace(Col.innerText, vbCrLf, "", 1, -1, vbTextCompare)
                '発注単位
                Col = Row.getElementsByTagName("td").item(5)
                ' This cell is read only when it contains an image, and the image's alt text is
                ' taken. LCase lets "<IMG" match as well.
                If InStr(LCase(Col.outerHTML), "<img") > 0 Then
                    z_発注単位 = (CType(Col.getElementsByTagName("img").item(0), HTMLImg)).alt
                End If

                '抽選結果
                Col = Row.getElementsByTagName("td").item(6)
                z_抽選結果 = Trim(Replace(Col.innerText, vbCrLf, "", 1, -1, vbTextCompare))

                ' The status is chosen in priority order. First comes the image text 落選 or 当選 when
                ' the result is 補欠抽選済. Next is any result text other than "" or "---", then the
                ' image text, and last the 申告区分 text. For example, a result of "---" with no image
                ' gives the 申告区分 text.
                If z_抽選結果 = "補欠抽選済" And (z_発注単位 = "落選" Or z_発注単位 = "当選") Then
                    z_申告状況 = z_発注単位
                ElseIf z_抽選結果 <> "" And z_抽選結果 <> "---" Then
                    z_申告状況 = z_抽選結果
                ElseIf z_発注単位 <> "" Then
                    z_申告状況 = z_発注単位
                Else
                    z_申告状況 = z_申告区分
                End If

                rowNo_max = rowNo_max + 1
                ' rowNo_max counts output lines, so only the first line is written without a
                ' leading CRLF.
                If rowNo_max = 1 Then
                    GetIPOPOSubscribeStatus = z_出力値 & "," & z_申告状況
                Else
                    GetIPOPOSubscribeStatus = GetIPOPOSubscribeStatus & vbCrLf & _
                    z_出力値 & "," & z_申告状況
                End If
            End If

        Next
        '
        ' オプション解除
        '
        On Error GoTo 0
        Exit Function
Errportion:
        GetIPOPOSubscribeStatus = ""
        PutErrorMessage(MethodBase.GetCurrentMethod.DeclaringType.FullName, MethodBase.GetCurrentMethod.Name, last_message, Err.Description, aErr)
        '
        ' オプション解除
        '
        On Error GoTo 0
        Exit Function

    End Function

    ''' <summary>
    ''' Repeats the listing walk without the top_url and timeout checks. For each detail link, it
    ''' releases ObjIE_smbc and polls the shell windows for a page whose URL contains
    ''' StockOrderConfirmation. It then attaches to that window, opens the detail page, passes the
    ''' notice page and clicks the 届出目論見書 link before calling close_Dwnld.
    ''' </summary>
    Public Sub Test1()

        On Error GoTo Errportion

        ErrCD = 0
        DebugPrint("Test R:001 " & intrvl(), "Log.txt")
        If ObjIE_smbc Is Nothing Or IsDBNull(ObjIE_smbc) Then
            '
            ' 接続中のポータルがない場合、確認文書画面
            '
            Logout()
            ' Login's result is ignored here, unlike in the public functions.
            Login()
        End If

        Dim i As Integer = 0

        Dim hdoc As HTMLDocument = CType(ObjIE_smbc.Document, HTMLDocument)
        DebugPrint("Test R:002 " & intrvl(), "Log.txt")

        Dim oLink As HTMLAnchorElement
        '
        ' 目的の階層まで移動
        '

        For Each oLink In hdoc.getElementsByTagName("a")
            DebugPrint("Test   R:D003 " & intrvl(), "Log.txt")

            If InStr(oLink.innerText, "取扱銘柄一覧・需要申告") > 0 And _
               InStr(oLink.innerText, "(新規公開株式)") > 0 Then
                oLink.click()
                Exit For
            End If
        Next

        ' The IE_CompleteM result is ignored, so a timeout does not stop this routine.
        IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000)
        System.Threading.Thread.Sleep(m_option_sleep)
        DebugPrint("Test   R:D004 " & intrvl(), "Log.txt")
        hdoc = CType(ObjIE_smbc.Document, HTMLDocument)

        Dim arr(500) As String
        Dim cnt As Integer = 0
        For Each oLink In hdoc.getElementsByTagName("a")
            If InStr(oLink.innerHTML, "詳細を見る") > 0 Then
                cnt = cnt + 1
                arr(cnt) = oLink.href
            End If
        Next

        Dim rowNo_max As Integer
        rowNo_max = cnt
        For rowNo As Integer = 1 To rowNo_max
            Dim z_1 As SHDocVw.ShellWindows
            ' ObjIE_smbc is released before each search, so only a window found by the poll is
            ' used for the next page.
            ObjIE_smbc = Nothing

            z_1 = New SHDocVw.ShellWindows
            Dim oWindow As Object = Nothing
            DebugPrint("GetRirekiList   R:D0022 " & intrvl(), "Log.txt")

            Dim flg_ob As Integer = 0
            Dim waitMs As Integer = 0
            ' Polls every shell window until one has a page whose URL contains
            ' StockOrderConfirmation, for up to 10 seconds.
            While flg_ob = 0 And waitMs < 10000
                For Each oWindow In z_1
                    ' A window whose document cannot be read raises an error that jumps to
                    ' ErrSkip. ErrSkip logs it, clears it with On Error GoTo -1, restores
                    ' Errportion and moves to the next window.
                    On Error GoTo ErrSkip
                    If TypeName(oWindow.document) = "HTMLDocumentClass" Then
                        If InStr(CType(oWindow.document, HTMLDocument).url, "StockOrderConfirmation") > 0 Then
                            flg_ob = 1
                            Exit For
                        End If
                    End If
                    On Error GoTo Errportion
                    Continue For
ErrSkip:
                    DebugPrint("GetRirekiList   R:D0023 " & "error", "Log.txt")
                    On Error GoTo -1
                    On Error GoTo Errportion
                Next
                If flg_ob = 0 Then
                    ' The poll waits one second per pass, so it makes at most ten passes before
                    ' giving up.
                    System.Threading.Thread.Sleep(1000)
                    waitMs = waitMs + 1000
                End If
            End While
            On Error GoTo Errportion
            DebugPrint("GetRirekiList   R:D003 " & intrvl(), "Log.txt")
            If flg_ob = 0 Then
                ' If no window matches within ten seconds, Test1 ends without closing the browser.
                Exit Sub
            End If

            ' oWindow still holds the matched window, because the loop was left with Exit For.
            ObjIE_smbc = CType(oWindow, SHDocVw.InternetExplorer)
            ObjIE_smbc.Navigate(arr(rowNo), 4)
            IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000)
            System.Threading.Thread.Sleep(m_option_sleep)

            hdoc = CType(ObjIE_smbc.Document, HTMLDocument)

            If InStr(hdoc.title, "新規公開株式 目論見書閲覧についてのご注意") > 0 Then
                hdoc.getElementById("yes").click()
                Dim oChk As HTMLInputElement
                For Each oChk In hdoc.getElementsByTagName("input")
                    If InStr(oChk.outerHTML, "回答する") > 0 Then
                        oChk.click()
                        IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000)
                        Exit For
                    End If
                Next
                hdoc = CType(ObjIE_smbc.Document, HTMLDocument)

            End If

            For Each oLink In hdoc.getElementsByTagName("a")
                If InStr(oLink.innerText, "届出目論見書") > 0 Then
                    oLink.click()
                    System.Threading.Thread.Sleep(1000)
                    ' close_Dwnld receives the current browser, i (still 0) and a 10000 limit,
                    ' with one-second pauses around the call.
                    Call close_Dwnld(ObjIE_smbc, i, 10000)
                    DebugPrint("testIPOPO R:012 " & intrvl(), "Log.txt")
                    System.Threading.Thread.Sleep(1000)
                    Exit For
                End If
            Next
        Next
        ObjIE_smbc.Quit()

        On Error GoTo 0

        Exit Sub
Errportion:
        PutErrorMessage(MethodBase.GetCurrentMethod.DeclaringType.FullName, MethodBase.GetCurrentMethod.Name, last_message, Err.Description, "")
        On Error GoTo 0
    End Sub
    ''' <summary>
    ''' Starts iexplore.exe with -noframemerging so the page opens in its own process frame. After
    ''' one second, it takes the last entry of the Shell.Application Windows collection as oIE,
    ''' which relies on the new window being listed last.
    ''' </summary>
    Public Sub Test2()

        Dim oIE As SHDocVw.InternetExplorer
        Dim oShellW As Object
        Dim sURL As String

        sURL = "http://www.hogehoge.com"

        ' ウィンドウオブジェクト作成
        oShellW = CreateObject("Shell.Application")
        System.Diagnostics.Process.Start("C:\Program Files\Internet Explorer\iexplore.exe", _
         "-noframemerging " & sURL)

        System.Threading.Thread.Sleep(1000)

        oIE = oShellW.Windows(oShellW.Windows.Count - 1)


    End Sub
End Class
