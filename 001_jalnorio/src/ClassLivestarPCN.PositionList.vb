' Collects the account's cash holdings and margin positions from a brokerage web session driven
' through Internet Explorer automation, and returns them as tab-separated text. GetPositionList
' first checks the open browser page and logs in again when the session is gone or on the wrong
' site. It then moves to the home menu and, in two passes, clicks through the menu links to each
' list. On each page it parses a table with GetTableCells, appends one line per row, and follows
' "次へ" links until none remain. Status goes back through OUT状態, and the Finish path quits and
' clears the browser.
Option Compare Text
Option Strict Off
Option Explicit On
Imports System.Threading
Imports mshtml
Imports System.Runtime.InteropServices
Imports System.IO.Ports
Imports System.Reflection

Partial Public Class ClassLivestarPCN
    Inherits ClassBase

    ''' <summary>
    ''' Returns rows of six tab-terminated fields (code, name, quantity, unit price, kind, side)
    ''' joined by CRLF, e.g. two cash rows give
    ''' "code&lt;TAB&gt;&lt;TAB&gt;qty&lt;TAB&gt;price&lt;TAB&gt;現物&lt;TAB&gt;買建&lt;TAB&gt;" + CRLF
    ''' + the second row. An empty result with OUT状態 set means failure.
    ''' </summary>
    Public Function GetPositionList(ByRef OUT状態 As String) As String
        ' Any untrapped error jumps to EndSection, which logs it and then falls through into
        ' Finish.
        On Error GoTo EndSection

        Dim i As Integer
        Dim cell As Long
        Dim n_HTML As HTMLAnchorElement
        Dim objTable1 As HTMLTable
        Dim STR_REP As String
        Dim kabu(7) As String
        Dim ret_code As Integer

        DebugPrint(Me.GetType().FullName, "Log.txt")

        OUT状態 = ""
        ' Cleared so that the login-failure reason chosen below reflects only this call.
        Me.timeout_flag = 0

        DebugPrint("GetPositionList R:000 " & Err.Number, "Log.txt")
        GetPositionList = ""
        ' HTML の code
        Dim doc As HTMLDocument

        Dim ss(100, 20) As String
        Dim kab(100, 20) As String

        ' Errors are skipped here so a dead or missing browser document does not abort; the checks
        ' below then leave ObjIE_livestarPCN as Nothing, which forces a new login.
        On Error Resume Next
        doc = ObjIE_livestarPCN.Document

        ' A page outside the expected domain means the browser is discarded and a new session is
        ' started below.
        If InStr(doc.url, "sbineotrade.jp", CompareMethod.Text) = 0 Then
            ObjIE_livestarPCN.Quit()
            ObjIE_livestarPCN = Nothing
            DebugPrint("GetPositionList R:001 " & Err.Number, "Log.txt")
        Else
            DebugPrint("GetPositionList R:002 " & Err.Number, "Log.txt")
            ' Otherwise the session is probed by clicking home; a failed click or a system-error
            ' page also discards the browser.
            TagClick(doc, "ホーム", ret_code, OUT状態)

            If ret_code <> 1 Or InStr(doc.body.innerText, "システムエラー", CompareMethod.Text) > 0 Then
                DebugPrint("GetPositionList R:003 " & Me.timeout_flag & Err.Number, "Log.txt")
                ObjIE_livestarPCN.Quit()
                ObjIE_livestarPCN = Nothing
            End If
        End If

        If ObjIE_livestarPCN Is Nothing Or IsDBNull(ObjIE_livestarPCN) Then
            Logout()

            DebugPrint("GetPositionList R:004 " & Err.Number, "Log.txt")
            ' ログイン
            If Login() = False Then
                DebugPrint("GetPositionList R:005 " & Me.timeout_flag, "Log.txt")

                ' The failure reason is chosen in order: the important-notice flag first, then a
                ' timeout flag of 0 meaning a plain login error, else an IE timeout.
                If Me.重要事項_flag = 1 Then
                    OUT状態 = "失敗(要重要事項確認)"
                ElseIf Me.timeout_flag = 0 Then
                    OUT状態 = "失敗(ログインエラー)"
                Else
                    OUT状態 = "失敗(IE TimeOut)"
                End If

                GetPositionList = ""
                Exit Function
            End If
        End If

        ' From here errors are trapped again, so a failing step goes to EndSection instead of
        ' being skipped.
        On Error GoTo EndSection
        doc = ObjIE_livestarPCN.Document

        If InStr(doc.body.innerText, "HOME > トップメニュー", CompareMethod.Text) = 0 Then ' 画面が違う場合 
            TagClick(doc, "ホーム", ret_code, OUT状態)
            DebugPrint("GetPositionList R:006 " & Me.timeout_flag & Err.Number, "Log.txt")

            If ret_code <> 1 Then
                DebugPrint("GetPositionList R:0061 " & Err.Number, "Log.txt")
                GetPositionList = ""
                GoTo Finish
            End If

            System.Threading.Thread.Sleep(m_option_sleep)
        End If

        ' An unread-document or unconfirmed-notice page stops the call with Exit Function, not
        ' Finish, so the browser is left open.
        If InStr(doc.body.innerText, "現在、未読の事前交付書面があります。", CompareMethod.Text) > 0 Or
            InStr(doc.body.innerText, "未閲覧の重要なお知らせおよび「未確認」の重要なお知らせがございます。", CompareMethod.Text) > 0 Then

            DebugPrint("GetPositionList R:007 " & Err.Number, "Log.txt")

            OUT状態 = "失敗(未読の事前交付書面あり)"
            GetPositionList = ""
            Exit Function
        End If

        Dim idx As Integer
        Dim csv_kabu As Integer = 0

        ' Pass 0 reads cash holdings and pass 1 reads margin positions; csv_kabu counts rows
        ' across both passes so line breaks fall correctly between them.
        For idx = 0 To 1
            DebugPrint("GetPositionList R:008 " & Err.Number, "Log.txt")
            If idx = 0 Then
                TagClick(doc, "現物取引", ret_code, OUT状態)
                DebugPrint("GetPositionList R:009 " & Me.timeout_flag & Err.Number, "Log.txt")

                If ret_code <> 1 Then
                    DebugPrint("GetPositionList R:0091 " & Err.Number, "Log.txt")
                    GoTo Finish
                End If

                TagClick(doc, "保有株式一覧", ret_code, OUT状態)
                DebugPrint("GetPositionList R:010 " & Me.timeout_flag & Err.Number, "Log.txt")
                If ret_code <> 1 Then
                    DebugPrint("GetPositionList R:0101 " & Err.Number, "Log.txt")
                    GoTo Finish
                End If
            Else
                TagClick(doc, "信用取引", ret_code, OUT状態)
                DebugPrint("GetPositionList R:011 " & Me.timeout_flag & Err.Number, "Log.txt")
                If ret_code <> 1 Then
                    DebugPrint("GetPositionList R:0111 " & Err.Number, "Log.txt")
                    GoTo Finish
                End If

                TagClick(doc, "信用建玉一覧", ret_code, OUT状態)
                DebugPrint("GetPositionList R:012 " & Me.timeout_flag & Err.Number, "Log.txt")

                If ret_code <> 1 Then
                    DebugPrint("GetPositionList R:0121 " & Err.Number, "Log.txt")
                    GoTo Finish
                End If
            End If

            Dim res As Integer

            On Error Resume Next
            DebugPrint("GetPositionList R:013 " & Err.Number, "Log.txt")
            ' A vanished browser or document sets ret_code to -2, shows a message and goes to
            ' EndSection, which logs and clears the session.
            If IsNothing(ObjIE_livestarPCN) Then
                DebugPrint("GetPositionList R:0131 " & Err.Number, "Log.txt")
                OUT状態 = "失敗(接続エラー)"
                ret_code = -2
                Excelを手前に設定()
                DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                GoTo EndSection
            End If

            DebugPrint("GetPositionList   R:014 " & Err.Number, "Log.txt")
            On Error Resume Next
            If IsNothing(ObjIE_livestarPCN.Document) Then
                DebugPrint("GetPositionList R:0141 " & Err.Number, "Log.txt")
                OUT状態 = "失敗(接続エラー)"
                ret_code = -2
                Excelを手前に設定()
                DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                GoTo EndSection
            End If

            DebugPrint("GetPositionList R:015 " & Err.Number, "Log.txt")
            ' A duplicate-session page is handled by logging in again, then reopening this list.
            If InStr(doc.body.innerHTML, "二重起動を検知", CompareMethod.Text) Then
                DebugPrint("GetPositionList R:0151 " & Err.Number, "Log.txt")
                Logout()
                If Login() = False Then
                    OUT状態 = "失敗(ログインエラー)"
                    GoTo Finish
                End If
                doc = ObjIE_livestarPCN.Document
                On Error GoTo EndSection
                idx = idx - 1
                Continue For
            End If

            On Error GoTo EndSection

            ' Page loop: parse the current page, then follow the next-page link; it ends when no
            ' matching table or no such link is found.
            Do While 1
                Dim con As Long = 0

                Dim objTable As HTMLTable = Nothing
                doc = ObjIE_livestarPCN.Document

                DebugPrint("GetPositionList R:016 " & Err.Number, "Log.txt")
                ' Takes the second table whose trimmed text starts with "コード" in its first three
                ' characters; the first such table is passed over.
                For Each objTable1 In doc.getElementsByTagName("TABLE")
                    STR_REP = Left(Trim(objTable1.innerText), 3)
                    If InStr(STR_REP, "コード", CompareMethod.Text) > 0 Then
                        DebugPrint("GetPositionList R:0161 " & Err.Number, "Log.txt")

                        con = con + 1
                        If con = 2 Then
                            DebugPrint("GetPositionList R:0162 " & Err.Number, "Log.txt")
                            objTable = objTable1
                            GetTableCells(objTable.innerHTML, ss, kab, cell)
                            Exit For
                        End If
                    End If

                Next

                DebugPrint("GetPositionList R:017 " & Err.Number, "Log.txt")
                ' Without a matching table, paging for this pass ends and rows already appended
                ' are kept.
                If objTable Is Nothing Then Exit Do

                If idx = 0 Then
                    ' Output starts at row 2 of the parsed cells; earlier rows are not emitted.
                    For i = 2 To cell

                        kabu(1) = ss(i, 1)               'コード番号を受け取り
                        kabu(2) = ""                     '銘柄名称
                        kabu(3) = ss(i, 2)               ' 保有数
                        ' After cutoff, commas are stripped, so "1,234" becomes "1234".
                        kabu(4) = Replace(cutoff(ss(i, 4), "", "&", 1, 0, 0), ",", "")             ' 建単価
                        kabu(5) = "現物"
                        kabu(6) = "買建"

                        csv_kabu = csv_kabu + 1
                        ' A CRLF goes before every row except the very first of the whole call;
                        ' each row still ends with a trailing tab.
                        If csv_kabu > 1 Then
                            GetPositionList = GetPositionList + vbCrLf
                        End If
                        For k As Integer = 1 To 6
                            GetPositionList = GetPositionList & kabu(k) & vbTab
                        Next

                        DebugPrint("GetPositionList R:0172 " & Err.Number, "Log.txt")

                    Next
                Else
                    For i = 2 To cell

                        ' Margin rows take the code from column 1, the name from 3, the quantity
                        ' from 2 with "?" removed, the price from 9, the kind from 7 and the side
                        ' from 6.
                        kabu(1) = Trim(cutoff(ss(i, 1), "", "&", 1, 0, 0))
                        kabu(2) = Trim(ss(i, 3))
                        kabu(3) = Trim(ss(i, 2))
                        kabu(3) = Replace(kabu(3), "?", "")
                        kabu(4) = Trim(Replace(cutoff(ss(i, 9), "", "&", 1, 0, 0), ",", ""))             ' 建単価
                        kabu(5) = Trim(ss(i, 7))
                        kabu(6) = Trim(ss(i, 6))

                        csv_kabu = csv_kabu + 1
                        If csv_kabu > 1 Then
                            GetPositionList = GetPositionList + vbCrLf
                        End If
                        For k As Integer = 1 To 6
                            GetPositionList = GetPositionList & kabu(k) & vbTab
                        Next

                        DebugPrint("GetPositionList R:0173 " & Err.Number, "Log.txt")

                    Next
                End If

                DebugPrint("GetPositionList R:018 " & Err.Number, "Log.txt")
                Dim A As Integer

                ' Scans every anchor for "次へ"; the first match is clicked and IE_CompleteL waits
                ' for the page. Result 1 is treated as a timeout and 2 as an error, and both
                ' return "" without quitting the browser.
                For A = 0 To doc.links.length - 1
                    n_HTML = CType(doc.links(A), HTMLAnchorElement)

                    If InStr(n_HTML.innerText, "次へ", CompareMethod.Text) Then
                        DebugPrint("GetPositionList R:0181 " & Err.Number, "Log.txt")
                        n_HTML.click()

                        res = IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000)

                        DebugPrint("GetPositionList R:01811 " & Me.timeout_flag, "Log.txt")

                        If res = 1 Then
                            DebugPrint("GetPositionList R:01812  " & Err.Number, "Log.txt")
                            DebugMsgBox("次ページクリックでタイムアウトが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                            GetPositionList = ""
                            OUT状態 = "失敗(次ページクリックでタイムアウト)"
                            Exit Function
                        ElseIf res = 2 Then
                            DebugPrint("GetPositionList R:01813 " & Err.Number, "Log.txt")
                            DebugMsgBox("次ページクリックでエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                            GetPositionList = ""
                            OUT状態 = "失敗(次ページクリックエラー)"
                            Exit Function

                        End If
                        System.Threading.Thread.Sleep(m_option_sleep)
                        Exit For
                    End If

                Next

                DebugPrint("GetPositionList R:019 " & Err.Number, "Log.txt")
                ' A only equals links.length when the scan ran to the end without Exit For; e.g.
                ' with 5 links and no match, A ends at 5 and paging stops.
                If A = doc.links.length Then
                    DebugPrint("GetPositionList R:0191 " & Err.Number, "Log.txt")
                    Exit Do
                End If

                DebugPrint("GetPositionList R:020 " & Err.Number, "Log.txt")
            Loop
            DebugPrint("GetPositionList R:021 " & Err.Number, "Log.txt")
        Next

        On Error GoTo 0

        ' Success path: returns the gathered rows and leaves the browser open for later calls.
        Exit Function

EndSection:
        ' Records the error, then falls into Finish.
        PutErrorMessage(MethodBase.GetCurrentMethod().DeclaringType.FullName, MethodBase.GetCurrentMethod().Name, last_message(), Err.Description, OUT状態)

Finish:
        DebugPrint("GetPositionList R:022 " & Err.Number, "Log.txt")

        On Error GoTo 0
        ' Finish always quits and clears the browser and returns "", discarding any rows gathered;
        ' after a failed click, OUT状態 keeps whatever TagClick set.
        If ObjIE_livestarPCN IsNot Nothing Then
            ObjIE_livestarPCN.Quit()
            ObjIE_livestarPCN = Nothing
        End If
        GetPositionList = ""
    End Function

End Class
