' Reads the account's holdings from the brokerage site open in an Internet Explorer window and
' returns them as one string built by editlist. On failure it returns "" and usually leaves a
' status message in OUT状態. GetPositionList first probes the existing browser by clicking
' navigation links, discards it if anything fails, and logs in again when it is gone. It then
' reads cash holdings from the sell order pages and margin positions from the position list pages,
' following 次へ links page by page, and collects both into one shared row array. Every page change
' is followed by a wait on 確認文 and a sleep of m_option_sleep.
Option Compare Text
Imports System.Reflection
Imports System.Threading
Imports System.Runtime.InteropServices
Partial Public Class ClassSmbc
    Inherits ClassBase

    ''' <summary>
    ''' Text handed to the page-wait helpers after each navigation; a return of 1 from IE_CompleteM,
    ''' or 1 or 2 from IE_CompleteL, is treated as failure.
    ''' </summary>
    Private Const 確認文 As String = "金融商品取引法に基づく表示"

    ''' <summary>
    ''' Returns "" on any failure, and OUT状態 holds the reason when the failing step sets one; on
    ''' success OUT状態 stays "". Works through the class fields ObjIE_smbc, ErrCD, errsw, inisw, ret
    ''' and top_url.
    ''' </summary>
    Public Function GetPositionList(ByRef OUT状態 As String) As String

        On Error GoTo err
        DebugPrint(Me.GetType.FullName)
        OUT状態 = ""

        ErrCD = 0

        DebugPrint("GetPositionList R:000 " & intrvl())

        GetPositionList = ""
        'トップ画面遷移

        On Error Resume Next


        ' Resume Next is active here, so errors from a closed or stale browser while reading the
        ' document or clicking do not jump to err; they only steer toward the branches that
        ' discard the browser.
        Dim doc As MSHTML.HTMLDocument
        doc = ObjIE_smbc.Document

        ' A URL without the site marker means the window no longer shows the session, so the
        ' browser is closed and set to Nothing, which forces a fresh login further down.
        If InStr(doc.url, "smbc", CompareMethod.Text) = 0 Then
            DebugPrint("GetPositionList R:000-1 " & intrvl())
            ObjIE_smbc.Quit()
            ObjIE_smbc = Nothing
        Else
            '操作対象の最前面化
            SetForegroundWindow(ObjIE_smbc.HWND)

            ' Enter is sent ten times to the window just brought to the front, with DoEvents after
            ' each so the keystrokes are processed before the link click.
            For i As Integer = 1 To 10
                SendKeys.SendWait("{ENTER}")
                Application.DoEvents()
            Next

            ' anchorButtonClick reports a missing or failed link through errsw = 1, and a nonzero
            ' result from IE_CompleteM also counts as a failed probe; either one closes the
            ' browser.
            anchorButtonClick(doc, "alt", "トップ", errsw)
            If errsw = 1 Then
                DebugPrint("GetPositionList R:000-2 " & intrvl())
                ObjIE_smbc.Quit()
                ObjIE_smbc = Nothing
            ElseIf IE_CompleteM(ObjIE_smbc, "お客様へのお知らせ", 10, 10000) Then
                DebugPrint("GetPositionList R:000-3 " & intrvl())
                ObjIE_smbc.Quit()
                ObjIE_smbc = Nothing
            Else
            End If
        End If

        On Error GoTo 0

        DebugPrint("GetPositionList R:001 " & intrvl())

        On Error Resume Next
        ' A second probe with the same pattern, this time through the notices link. It still runs
        ' when the first probe already set ObjIE_smbc to Nothing, and the resulting errors are
        ' skipped by Resume Next.
        doc = ObjIE_smbc.Document
        On Error Resume Next
        doc = ObjIE_smbc.Document

        If InStr(doc.url, "smbc", CompareMethod.Text) = 0 Then
            DebugPrint("GetPositionList R:001-1 " & intrvl())
            ObjIE_smbc.Quit()
            ObjIE_smbc = Nothing
        Else
            SetForegroundWindow(ObjIE_smbc.HWND)
            For i As Integer = 1 To 10
                SendKeys.SendWait("{ENTER}")
                Application.DoEvents()
            Next
            anchorButtonClick(doc, "alt", "お客様へのお知らせ", errsw)
            If errsw = 1 Then
                DebugPrint("GetPositionList R:001-2 " & intrvl())
                ObjIE_smbc.Quit()
                ObjIE_smbc = Nothing
            ElseIf IE_CompleteM(ObjIE_smbc, "お客様へのお知らせ", 10, 10000) Then
                DebugPrint("GetPositionList R:001-3 " & intrvl())
                ObjIE_smbc.Quit()
                ObjIE_smbc = Nothing
            Else
            End If
        End If

        On Error GoTo 0

        On Error GoTo 0
        ' From here on errors go to err, which logs them, quits the browser and returns "".
        On Error GoTo err

        ' A browser discarded by either probe leads to Logout and a fresh Login. ErrCD values 1,
        ' 2, 3, 4 and 9 map to specific failure texts; any other code returns "" with OUT状態 left
        ' empty.
        If ObjIE_smbc Is Nothing Or IsDBNull(ObjIE_smbc) Then
            DebugPrint("GetPositionList R:001-4 " & intrvl())
            Logout()
            If Login() = False Then
                If ErrCD = 1 Then
                    DebugPrint("GetPositionList R:001-5 " & intrvl())
                    OUT状態 = "ログイン失敗(IE TimeOut)"
                ElseIf ErrCD = 2 Then
                    DebugPrint("GetPositionList R:001-6 " & intrvl())
                    OUT状態 = "ログイン失敗(画面表示エラー)"
                ElseIf ErrCD = 3 Then
                    DebugPrint("GetPositionList R:001-7 " & intrvl())
                    OUT状態 = "ログイン失敗(ID/PW不正)"
                ElseIf ErrCD = 4 Then
                    DebugPrint("GetPositionList R:001-8 " & intrvl())
                    OUT状態 = "ログイン失敗(サービス停止中)"
                ElseIf ErrCD = 9 Then
                    DebugPrint("GetPositionList R:001-9 " & intrvl())
                    OUT状態 = "ログイン失敗(システムエラー)"
                Else

                End If
                GetPositionList = ""
                Exit Function
            Else

            End If
        Else

        End If

        errsw = 0
        ' inisw acts as a one-time flag. The connection check runs only while it is 1 and the flag
        ' is cleared after success. On failure the flag stays 1, so the check runs again on the
        ' next call.
        If inisw = 1 Then
            smbc接続チェック(errsw)
            If errsw = 1 Then
                DebugPrint("GetPositionList R:001-10 " & intrvl())
                Excelを手前に設定()
                DebugMsgBox("エラーが発生しました。接続リセットをお試しください",
                     vbCritical + vbMsgBoxSetForeground + 262144, "")
                GetPositionList = ""
                OUT状態 = "失敗(接続エラー)"
                Exit Function
            End If
            inisw = 0
        End If

        doc = ObjIE_smbc.Document

        DebugPrint("GetPositionList R:002 " & intrvl())

        ' Navigation is skipped when the page is already top_url. IE_CompleteL returns 1 for a
        ' timeout and 2 for a page error; any other value continues.
        If doc.url <> top_url Then
            Call ObjIE_smbc.Navigate(top_url, 4)
            ret = IE_CompleteL(ObjIE_smbc, 確認文, 10, 10000)
            If ret = 1 Then
                DebugPrint("GetPositionList R:002-1 " & intrvl())
                OUT状態 = "失敗(取引画面表示でタイムアウト発生)"
                Exit Function
            ElseIf ret = 2 Then
                DebugPrint("GetPositionList R:002-2 " & intrvl())
                OUT状態 = "失敗(取引画面表示でエラー発生)"
                Exit Function
            End If
            System.Threading.Thread.Sleep(m_option_sleep)
        End If

        DebugPrint("GetPositionList R:003 " & intrvl())
        Dim a_node As MSHTML.HTMLAnchorElement

        ' The first anchor whose text is exactly 売り注文 is clicked. If none matches, nothing is
        ' clicked and the wait below runs on the current page.
        For Each a_node In doc.getElementsByTagName("a")
            If a_node.innerText = "売り注文" Then
                a_node.click()
                Exit For
            End If
        Next

        If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
            DebugPrint("GetPositionList R:003-1 " & intrvl())
            OUT状態 = "失敗(売り注文画面表示エラー)"
            Exit Function
        End If
        Threading.Thread.Sleep(m_option_sleep)
        ' Rows 1 to 1000 and columns 1 to 7 are used; row 0 and column 0 stay empty because
        ' Sequence is incremented before each write. The columns are code, exchange, name, share
        ' count, kind, side and an always-empty last field. A 1001st row raises an index error and
        ' ends in err.
        Dim out(1000, 7) As String
        Dim Code As String = ""
        Dim kenn_f As String = ""
        Dim kenn_c As String = ""
        Dim kenn_L As String = ""
        Dim Sequence As Integer = 0
        Dim have As Integer
        Dim table As MSHTML.HTMLTable
        Dim tr As MSHTML.HTMLTableRow
        Dim tableCell As MSHTML.HTMLTableCell
        Dim kari As Integer
        Dim id As Integer

        DebugPrint("GetPositionList R:004 " & intrvl())
        ' Each pass reads the current page, then clicks the first link containing 次へ. The loop
        ' ends when no such link exists or when no table starts with 銘柄名.
        Do
            have = 0
            table = Nothing
            For Each table In doc.getElementsByTagName("table")
                If Left(trimx(table.innerText), 3) = "銘柄名" Then
                    have = 1
                    Exit For
                End If
            Next

            If have = 0 Then Exit Do

            For Each tr In table.getElementsByTagName("tr")
                ' Only rows linking to a stock search page are holdings. Column 1 takes what
                ' cutoff finds between （ and ） in the first cell, and column 3 takes the text
                ' before （. The fourth cell gives the share count, and these rows are recorded as
                ' 現物 with side 買建 and no exchange.
                If InStr(tr.outerHTML, "meig_kensak/exec/stk?", CompareMethod.Text) > 0 Then
                    DebugPrint("GetPositionList R:004-1 " & intrvl())
                    tableCell = tr.getElementsByTagName("td").item(0)
                    Code = tableCell.innerText
                    tableCell = tr.getElementsByTagName("td").item(3)
                    kenn_c = Trim(tableCell.innerText)
                    Sequence = Sequence + 1
                    out(Sequence, 1) = cutoff(Code, "（", "）", 1)
                    out(Sequence, 2) = ""
                    out(Sequence, 3) = cutoff(Code, "", "（", 1)
                    out(Sequence, 4) = kenn_c
                    out(Sequence, 5) = "現物"
                    out(Sequence, 6) = "買建"
                    out(Sequence, 7) = ""
                    Code = tableCell.innerText
                End If
            Next

            id = 0
            For Each node In doc.getElementsByTagName("A")
                Dim anchor As MSHTML.HTMLAnchorElement = CType(node, MSHTML.HTMLAnchorElement)
                If InStr(anchor.innerText, "次へ") > 0 Then
                    id = 1
                    anchor.click()
                    If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
                        DebugPrint("GetPositionList R:004-2 " & intrvl())
                        OUT状態 = "失敗(次ページ表示エラー)"
                        Exit Function
                    End If
                    System.Threading.Thread.Sleep(m_option_sleep)
                    Exit For
                End If
            Next
        Loop While id <> 0

        DebugPrint("GetPositionList R:005 " & intrvl())

        ' Returns to top_url before reading margin positions; after a successful load it sleeps
        ' twice for m_option_sleep.
        If doc.url <> top_url Then
            Call ObjIE_smbc.Navigate(top_url, 4)
            ret = IE_CompleteL(ObjIE_smbc, 確認文, 10, 10000)
            If ret = 1 Then
                DebugPrint("GetPositionList R:0005-1 " & intrvl())
                OUT状態 = "失敗(取引画面表示でタイムアウト発生)"
                Exit Function
            ElseIf ret = 2 Then
                DebugPrint("GetPositionList R:0005-2 " & intrvl())
                OUT状態 = "失敗(取引画面表示でエラー発生)"
                Exit Function
            End If
            System.Threading.Thread.Sleep(m_option_sleep)
            System.Threading.Thread.Sleep(m_option_sleep)
        End If

        DebugPrint("GetPositionList R:006 " & intrvl())

        For Each a_node In doc.getElementsByTagName("a")
            ' Uses the same exact-text click and wait pattern as the sell order step, this time
            ' for the position list link.
            If a_node.innerText = "建玉一覧（返済・現引・現渡）" Then
                a_node.click()
                Exit For
            End If
        Next

        If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
            DebugPrint("GetPositionList R:006-1 " & intrvl())
            OUT状態 = "失敗(IE TimeOut)"

            Exit Function
        End If

        System.Threading.Thread.Sleep(m_option_sleep)
        DebugPrint("GetPositionList R:007 " & intrvl())

        Dim oldcode As String = ""
        Dim oldkenn_L As String = ""
        Dim oldkenns As String = ""
        Dim n As Integer
        Dim tkenns As String

        ' Pages through the table whose text starts with コード／市場, following 次へ links as the first
        ' loop does.
        Do
            have = 0
            table = Nothing
            For Each table In doc.getElementsByTagName("table")
                If Left(trimx(table.innerText), 6) = "コード／市場" Then
                    have = 1
                    Exit For
                End If
            Next

            If have = 0 Then Exit Do

            For Each tr In table.getElementsByTagName("tr")
                n = 0
                ' Rows of one stock share cells, so an absent cell shows in the row HTML as two
                ' marker comments with nothing between them. n is the td index of the next present
                ' cell: each check that finds no empty pair treats that cell as present and moves
                ' n past it.
                If InStr(tr.innerHTML, "コード／市場／銘柄名セル", CompareMethod.Text) > 0 Then
                    Dim k As String
                    '証券コード/市場/銘柄名 
                    k = trimx(tr.outerHTML)
                    ' When the code cell is absent, Code keeps the value from an earlier row. The
                    ' same carry-over applies to kenn_L and kenn_f, so continuation rows inherit
                    ' the stock, side and kind.
                    If InStr(k, "<!--コード／市場／銘柄名セル--><!--売買セル-->", CompareMethod.Text) = 0 Then
                        tableCell = tr.getElementsByTagName("td").item(0)
                        Code = tableCell.innerText
                        n = 1
                    Else
                        n = 0
                    End If

                    '売買
                    If InStr(k, "<!--売買セル--><!--口座区分セル-->", CompareMethod.Text) = 0 Then
                        ' Only a first character of 買 or 売 sets the side and advances n; any other
                        ' text leaves n on this cell.
                        tableCell = tr.getElementsByTagName("td").item(n)
                        tkenns = Left(Trim(tableCell.innerText), 1)
                        If tkenns = "買" Or tkenns = "売" Then
                            kenn_L = tkenns & "建"
                            n = n + 1
                        End If
                    End If
                    '口座区分

                    If InStr(k, "<!--口座区分セル--><!--返済期限セル-->", CompareMethod.Text) = 0 Then
                        n = n + 1
                    End If

                    ' Text containing 制度 maps to 制度 and text containing 一般 maps to 無期限; any other
                    ' text keeps the previous kind.
                    If InStr(k, "<!--返済期限セル--><!--古い建日/ 直近返済期限-->", CompareMethod.Text) = 0 Then
                        tableCell = tr.getElementsByTagName("td").item(n)
                        If InStr(tableCell.innerText, "制度", CompareMethod.Text) <> 0 Then
                            kenn_f = "制度"
                        ElseIf InStr(tableCell.innerText, "一般", CompareMethod.Text) <> 0 Then
                            kenn_f = "無期限"
                        Else
                        End If
                        n = n + 1
                    End If

                    ' Trace for a full row: code td0 (n=1), side td1 (n=2), account td2 skipped
                    ' (n=3), deadline td3 (n=4), date td4 skipped (n=5), shares read from td5. In
                    ' a continuation row without code and side cells, n starts at 0, the deadline
                    ' is td1 and the shares come from td3.
                    If InStr(k, "<!--古い建日/ 直近返済期限--><!--株数／発注株数セル-->", CompareMethod.Text) = 0 Then
                        n = n + 1
                    End If

                    If InStr(k, "<!--株数／発注株数セル--><!--建値／時価セル-->", CompareMethod.Text) = 0 Then
                        tableCell = tr.getElementsByTagName("td").item(n)
                        ' Only the part of the share cell before the first CRLF is kept.
                        kenn_c = trimx(cutoff(tableCell.innerText, "", vbCrLf, 1))
                        n = n + 1
                    End If

                    If InStr(k, "<!--建値／時価セル--><!--建玉金額／諸経費セル-->", CompareMethod.Text) = 0 Then
                        n = n + 1
                    End If

                    If InStr(k, "<!--建玉金額／諸経費セル--><!--評価損益／評価損益率セル-->", CompareMethod.Text) = 0 Then
                        n = n + 1
                    End If

                    If InStr(k, "<!--評価損益／評価損益率セル--><!--注意情報セル-->", CompareMethod.Text) = 0 Then
                        n = n + 1
                    End If

                    If InStr(k, "<!--注意情報セル--><!--取引指示セル-->", CompareMethod.Text) = 0 Then
                        n = n + 1
                    End If

                    ' Consecutive rows with the same code, side and kind are merged by adding
                    ' share counts. For example, 100 followed by 200 leaves 300 in the existing
                    ' row.
                    If Code = oldcode And kenn_L = oldkenn_L And kenn_f = oldkenns Then
                        kari = CInt(Val(out(Sequence, 4)) + Val(kenn_c))
                        out(Sequence, 4) = kari.ToString
                    Else
                        Sequence = Sequence + 1
                        ' Column 1 is the text before /, column 2 is the sixth character plus 証,
                        ' and column 3 is the trimmed text from the ninth character on. These
                        ' fixed positions depend on the layout of the code cell.
                        out(Sequence, 1) = cutoff(Code, "", "/", 1)
                        out(Sequence, 2) = Mid(Code, 6, 1) & "証"
                        out(Sequence, 3) = Trim(Mid(Code, 9, 999))
                        out(Sequence, 4) = kenn_c
                        out(Sequence, 5) = kenn_f
                        out(Sequence, 6) = kenn_L
                        out(Sequence, 7) = ""
                        oldcode = Code
                        oldkenn_L = kenn_L
                        oldkenns = kenn_f
                    End If

                End If
            Next
            DebugPrint("GetPositionList R:007 " & intrvl())
            id = 0
            For Each node In doc.getElementsByTagName("A")
                Dim anchor As MSHTML.HTMLAnchorElement = CType(node, MSHTML.HTMLAnchorElement)
                If InStr(anchor.innerText, "次へ") > 0 Then
                    id = 1
                    anchor.click()
                    If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
                        DebugPrint("GetPositionList R:007-1 " & intrvl())
                        OUT状態 = "失敗(IE TimeOut)"
                        Exit Function
                    End If
                    System.Threading.Thread.Sleep(m_option_sleep)
                    Exit For
                End If
            Next
        Loop While id <> 0
        DebugPrint("GetPositionList R:008 " & intrvl())
        ' Rows 1 to Sequence of out go to editlist, cash holdings first and margin positions
        ' after; when nothing was found, Sequence is 0.
        GetPositionList = editlist(Sequence, out)

        On Error GoTo 0
        Exit Function
' The error is recorded through PutErrorMessage, which also receives OUT状態. The browser is then
' closed, so the next call logs in again.
err:
        PutErrorMessage(MethodInfo.GetCurrentMethod.DeclaringType.FullName,
                        MethodInfo.GetCurrentMethod.Name,
                        last_message(),
                        Err.Description, OUT状態)
        On Error GoTo 0
        DebugPrint("GetPositionList R:009 " & intrvl())
        ObjIE_smbc.Quit()
        ObjIE_smbc = Nothing

        GetPositionList = ""
    End Function


End Class
