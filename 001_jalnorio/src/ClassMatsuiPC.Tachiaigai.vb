' Automates the user's brokerage session through the shared browser object ObjIE_matsuiPC to open
' the IPO page, list off-floor distribution offerings (立会外分売) and apply for one. The listing and
' ordering calls follow the same route. They check that the browser is still on the expected site,
' and they log in again through Logout and Login when the reference is Nothing. They then move
' hidden through the cached frame URL urlf, the stock trading link and an offering list URL built
' from session_ID. Results come back as strings, and failure reasons are written to aErr. Option
' Compare Text makes the plain = and InStr comparisons here text (case-insensitive) comparisons.
Option Compare Text

Imports System.Threading
Imports System.ComponentModel
Imports System.Runtime.InteropServices


Partial Public Class ClassMatsuiPC
    Inherits ClassBase

    Public Sub JumpIPOPOConfirmationPage(ByVal a区分 As String) 'IPO / 分売申込　画面へ遷移(ログイン状態で遷移する)
        ' Errors anywhere in this method are ignored, so a failed navigation still reaches the end
        ' and clears the reference.
        On Error Resume Next
        ' Because of Option Compare Text, "ipo" in any letter case also passes; every other value
        ' returns without touching the browser.
        If a区分 <> "IPO" Then
            Exit Sub
        End If

        DebugPrint("JumpIPOPOConfirmationPage R:000", "Log.txt")

        ObjIE_matsuiPC.Navigate(ipo_url)

        Call IE_Complete(ObjIE_matsuiPC, 0, 0)
        DebugPrint("JumpIPOPOConfirmationPage R:002", "Log.txt")
        ' Dropping the reference makes the next GetTachiaigaibunbaiInfo or OrderTachiaigaibunbai
        ' call see Nothing and log in again.
        ObjIE_matsuiPC = Nothing
        On Error GoTo 0


    End Sub
    '
    Public Function GetTachiaigaibunbaiInfo(ByRef aErr As String) As String 'GetTachiaigaibunbaiInfo / 立会外分売申込みの取扱銘柄情報を取得(表示銘柄すべてを取得)(要ログイン)  *IPO呼出し時ログイン済み
        ' Builds one text block per offered issue, each starting with a "■■■" line. The block has
        ' label,value lines for name, acceptance start and end, offer price, closing price, unit
        ' and upper limit. It returns "銘柄無し" when the site reports no offerings, and "" on
        ' timeout, login failure or runtime error, with the reason in aErr.
        GetTachiaigaibunbaiInfo = ""
        On Error GoTo L0
        timeout_flag = 0
        Dim s As String
        Dim h As Integer
        GetTachiaigaibunbaiInfo = ""
        aErr = ""
        DebugPrint("GetTachiaigaibunbaiInfo R:001", "Log.txt")

        Dim objHTML_doc As MSHTML.HTMLDocument
        Dim objHTMLelement As MSHTML.HTMLAnchorElement
        Dim objHTMLTable As MSHTML.HTMLTable
        Dim objHTMLTableRow As MSHTML.HTMLTableRow
        Dim objHTMLTableCell As MSHTML.HTMLTableCell
        Dim syohin_meisyo As String

        ' The site check runs under Resume Next, so a browser that was closed or is on another
        ' page does not jump to L0. In either case the reference is cleared, which forces the
        ' login below.
        On Error Resume Next
        objHTML_doc = ObjIE_matsuiPC.Document
        If InStr(LCase(objHTML_doc.url), "matsui") = 0 Then
            ObjIE_matsuiPC = Nothing
            DebugPrint("GetTachiaigaibunbaiInfo R:002", "Log.txt")
        End If
        On Error GoTo 0

        On Error GoTo L0
        ' timeout_flag was reset to 0 at entry, so a nonzero value after Login fails is read as a
        ' browser timeout rather than a rejected login.
        If ObjIE_matsuiPC Is Nothing Or IsDBNull(ObjIE_matsuiPC) Then 'ログインしていない場合は松井証券にログイン
            Logout() 'ログアウト
            If Login() = False Then
                If timeout_flag = 0 Then
                    aErr = "失敗(ログインエラー)"
                    Return GetTachiaigaibunbaiInfo
                Else
                    GetTachiaigaibunbaiInfo = ""
                    aErr = "失敗(IE TimeOut)"
                    Return GetTachiaigaibunbaiInfo
                End If
            End If
        End If

        Dim 行カウント As Integer

        objHTML_doc = ObjIE_matsuiPC.Document
        ' The first frame's src is read only once and kept in urlf. Later calls navigate straight
        ' to it without reading the frameset again.
        If urlf = "" Then
            urlf = objHTML_doc.getElementsByTagName("frame").item(0).src
        End If
        DebugPrint("GetTachiaigaibunbaiInfo R:003", "Log.txt")
        ObjIE_matsuiPC.Visible = False
        ObjIE_matsuiPC.Navigate(urlf)

        ' Any nonzero result from IE_CompleteM is reported as a timeout. The extra m_option_sleep
        ' pause gives the page time after the wait returns.
        If IE_CompleteM(ObjIE_matsuiPC, 確認文2, 10, 10000) <> 0 Then
            aErr = "失敗(IE TimeOut)"
            Return GetTachiaigaibunbaiInfo
        End If
        Thread.Sleep(m_option_sleep)

        DebugPrint("GetTachiaigaibunbaiInfo R:004", "Log.txt")
        objHTML_doc = ObjIE_matsuiPC.Document
        ' Clicks only the first anchor whose text contains 株式取引. If none matches, nothing is
        ' clicked and the wait below still runs.
        For Each objHTMLelement In objHTML_doc.getElementsByTagName("A")
            If InStr(objHTMLelement.innerText, "株式取引", CompareMethod.Text) > 0 Then
                objHTMLelement.click()
                Exit For
            End If
        Next
        If IE_CompleteM(ObjIE_matsuiPC, 確認文2, 10, 10000) <> 0 Then
            aErr = "失敗(IE TimeOut)"
            Return GetTachiaigaibunbaiInfo
        End If
        Thread.Sleep(m_option_sleep)
        DebugPrint("GetTachiaigaibunbaiInfo R:005", "Log.txt")
        ' The part of the current URL after ".jsp" is kept as session_ID and appended to the
        ' offering list address, carrying the session into the request.
        session_ID = cutoff(objHTML_doc.url, ".jsp", "", 1, 0, 0)
        s = "https://www.deal.matsui.co.jp/servlet/ITS/stock/StkBunbaiList" + session_ID
        ObjIE_matsuiPC.Navigate(s)
        If IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000) <> 0 Then
            aErr = "失敗(IE TimeOut)"
            Return GetTachiaigaibunbaiInfo
        End If
        Thread.Sleep(m_option_sleep)

        ' The browser works hidden during navigation and is shown again once the list page has
        ' loaded.
        ObjIE_matsuiPC.Visible = True
        行カウント = 0
        h = 0
        GetTachiaigaibunbaiInfo = ""

        ' The offering table is recognised by its trimmed text starting with 注文銘柄. Row 1 of that
        ' count is the header and is skipped.
        For Each objHTMLTable In objHTML_doc.getElementsByTagName("table")
            If Left(Trim(objHTMLTable.innerText), 4) = "注文銘柄" Then
                For Each objHTMLTableRow In objHTMLTable.getElementsByTagName("tr")
                    行カウント = 行カウント + 1
                    If 行カウント > 1 Then
                        ' When the no-offerings message fills a row, the result is replaced by
                        ' "銘柄無し". With h still 0, the outer loop then stops too.
                        If InStr(objHTMLTableRow.innerText, "現在、立会外分売はお取扱しておりません") > 0 Then
                            GetTachiaigaibunbaiInfo = "銘柄無し"
                            Exit For
                        End If
                        h = 1
                        GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo + "■■■" + vbNewLine
                        ' item is zero-based, so cells 1 to 5 are read and cell 0 is skipped.
                        objHTMLTableCell = objHTMLTableRow.getElementsByTagName("td").item(1)
                        syohin_meisyo = objHTMLTableCell.innerText
                        ' Embedded quotes are doubled CSV-style. For example, a name A"B is
                        ' written as "A""B".
                        GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo + "銘柄," + """" + trimx(Replace(syohin_meisyo, """", """"""), 0) + """" + vbNewLine
                        objHTMLTableCell = objHTMLTableRow.getElementsByTagName("td").item(2)
                        syohin_meisyo = objHTMLTableCell.innerText
                        ' The time cell holds two lines. cutoff is given the line break as the end
                        ' marker for the start time and as the start marker for the end time.
                        GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo + "受付開始時間," + Trim(cutoff(syohin_meisyo, "", vbNewLine, 1, 0, 0)) + vbNewLine
                        GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo + "受付終了時間," + Trim(cutoff(syohin_meisyo, vbNewLine, "", 1, 0, 0)) + vbNewLine
                        objHTMLTableCell = objHTMLTableRow.getElementsByTagName("td").item(3)
                        syohin_meisyo = objHTMLTableCell.innerText
                        GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo + "分売値段," + """" + syohin_meisyo + "円" + """" + vbNewLine
                        objHTMLTableCell = objHTMLTableRow.getElementsByTagName("td").item(4)
                        syohin_meisyo = objHTMLTableCell.innerText
                        GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo + "終値," + """" + syohin_meisyo + "円" + """" + vbNewLine
                        objHTMLTableCell = objHTMLTableRow.getElementsByTagName("td").item(5)
                        syohin_meisyo = objHTMLTableCell.innerText

                        ' The unit and upper-limit cell is split the same way, and 株 is appended
                        ' to each part.
                        GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo + "申込単位," + """" + cutoff(syohin_meisyo, "", vbNewLine, 1, 0, 0) + "株" + """" + vbNewLine
                        GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo + "申込上限," + """" + Trim(cutoff(syohin_meisyo, vbNewLine, "", 1, 0, 0)) + "株" + """" + vbNewLine
                    End If
                Next
                ' A matching table that produced no data rows ends the scan of later tables.
                If h = 0 Then Exit For
            End If
        Next
        DebugPrint("GetTachiaigaibunbaiInfo R:006", "Log.txt")
        ObjIE_matsuiPC = Nothing
        On Error GoTo 0

        Return GetTachiaigaibunbaiInfo
L0:
        GetTachiaigaibunbaiInfo = ""
        ' The error is logged with this class and method name, last_message, Err.Description and
        ' aErr, and "" is returned.
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message, Err.Description, aErr) 'Error
        On Error GoTo 0
        Exit Function

    End Function
    '
    Public Function OrderTachiaigaibunbai(ByVal aCode As String, ByVal a株数 As Integer, ByRef aErr As String) As String 'OrderTachiaigaibunbai / 立会外分売申込み(指定銘柄を購入)(要ログイン)
        On Error GoTo L0
        timeout_flag = 0
        Dim ip, s As String
        Dim found, ix As Integer
        Dim objHTML_doc As MSHTML.HTMLDocument
        Dim objHTMLelement As MSHTML.HTMLAnchorElement
        Dim objHTMLTable As MSHTML.HTMLTable
        Dim objHTMLTableRow As MSHTML.HTMLTableRow
        OrderTachiaigaibunbai = ""
        aErr = ""
        DebugPrint("OrderTachiaigaibunbai R:001", "Log.txt")

        On Error Resume Next
        objHTML_doc = ObjIE_matsuiPC.Document
        If InStr(LCase(objHTML_doc.url), "matsui") = 0 Then
            ObjIE_matsuiPC = Nothing
            DebugPrint("OrderTachiaigaibunbai R:002", "Log.txt")
        End If
        On Error GoTo 0

        On Error GoTo L0
        If ObjIE_matsuiPC Is Nothing Or IsDBNull(ObjIE_matsuiPC) Then 'ログインしていない場合は松井証券にログイン
            Logout() 'ログアウト
            If Login() = False Then
                If timeout_flag = 0 Then
                    OrderTachiaigaibunbai = ""
                    aErr = "失敗(ログインエラー)"
                    Exit Function
                Else
                    OrderTachiaigaibunbai = ""
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If
        End If
        Dim エラー件数 As Integer = 0

        objHTML_doc = ObjIE_matsuiPC.Document
        If urlf = "" Then
            urlf = objHTML_doc.getElementsByTagName("frame").item(0).src
        End If
        DebugPrint("OrderTachiaigaibunbai R:003", "Log.txt")
        ObjIE_matsuiPC.Visible = False
        ObjIE_matsuiPC.Navigate(urlf)

        If IE_CompleteM(ObjIE_matsuiPC, 確認文2, 10, 10000) <> 0 Then
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        Thread.Sleep(m_option_sleep)

        DebugPrint("OrderTachiaigaibunbai R:004", "Log.txt")
        objHTML_doc = ObjIE_matsuiPC.Document
        For Each objHTMLelement In objHTML_doc.getElementsByTagName("A")
            If InStr(objHTMLelement.innerText, "株式取引", CompareMethod.Text) > 0 Then
                objHTMLelement.click()
                Exit For
            End If
        Next
        If IE_CompleteM(ObjIE_matsuiPC, 確認文2, 10, 10000) <> 0 Then
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        Thread.Sleep(m_option_sleep)
        DebugPrint("OrderTachiaigaibunbai R:005", "Log.txt")
        session_ID = cutoff(objHTML_doc.url, ".jsp", "", 1, 0, 0)
        s = "https://www.deal.matsui.co.jp/servlet/ITS/stock/StkBunbaiList" + session_ID
        ObjIE_matsuiPC.Navigate(s)
        If IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000) <> 0 Then
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        Thread.Sleep(m_option_sleep)
        ObjIE_matsuiPC.Visible = True
        ' The no-offerings message is checked on the whole page before any table is searched.
        ip = InStr(objHTML_doc.body.innerText, "現在、立会外分売はお取扱しておりません", CompareMethod.Text)
        If ip > 0 Then
            aErr = "失敗(取扱中の銘柄なし)"
            Exit Function

        End If
        found = 0
        ix = 0
        For Each objHTMLTable In objHTML_doc.getElementsByTagName("table")
            If Left(Trim(objHTMLTable.innerText), 4) = "注文銘柄" Then
                For Each objHTMLTableRow In objHTMLTable.getElementsByTagName("tr")
                    ' A row matches when its text contains "] " followed by the code. For example,
                    ' aCode "1234" matches a row showing "] 1234".
                    If InStr(objHTMLTableRow.innerText, "] " + aCode) > 0 Then
                        found = 1
                        Exit For
                    End If
                Next
            End If
            If found = 1 Then Exit For
        Next
        If found = 0 Then
            OrderTachiaigaibunbai = ""
            aErr = "失敗(指定銘柄の取扱なし)"
            Exit Function
        End If
        ' After the inner Exit For, objHTMLTableRow still holds the matched row, so only that
        ' row's links are searched.
        For Each objHTMLelement In objHTMLTableRow.getElementsByTagName("a")
            ' Without a "買" link in the row, ix stays 0 and the offering is reported as not
            ' accepting orders now.
            If objHTMLelement.innerText = "買" Then
                ix = 1
                objHTMLelement.click()
                If IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000) <> 0 Then
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If
                Thread.Sleep(m_option_sleep)
                Exit For
            End If
        Next
        If ix = 0 Then
            OrderTachiaigaibunbai = ""
            aErr = "失敗(現在申込を受付けていません)"
            Exit Function
        End If
        ip = InStr(objHTML_doc.body.innerText, "立会外分売注文入力", CompareMethod.Text)
        If ip = 0 Then
            aErr = "失敗(申込画面遷移エラー)"
            Exit Function
        End If

        DebugPrint("OrderTachiaigaibunbai R:006", "Log.txt")

        ' The share count goes into the orderNominal field, and the button whose alt text is 注文確認
        ' is pressed.
        Call InputData(objHTML_doc, "name", "orderNominal", CStr(a株数), エラー件数)
        Call InputButtonClick(objHTML_doc, "alt", "注文確認", エラー件数)
        If IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000) <> 0 Then
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        Thread.Sleep(m_option_sleep)
        ' Rejections are checked in this order: already ordered, invalid unit, upper limit
        ' exceeded. Only then must the confirmation text be present.
        ip = InStr(objHTML_doc.body.innerText, "分売注文は2度注文できません。", CompareMethod.Text)
        If ip > 0 Then
            aErr = "失敗(申込済)"
            Exit Function
        End If
        ip = InStr(objHTML_doc.body.innerText, "数量エラー：株数が無効です。", CompareMethod.Text)
        If ip > 0 Then
            aErr = "失敗(単元エラー)"
            Exit Function
        End If
        ip = InStr(objHTML_doc.body.innerText, "上限数量エラー", CompareMethod.Text)
        If ip > 0 Then
            aErr = "失敗(最大上限数量オーバー)"
            Exit Function
        End If
        ip = InStr(objHTML_doc.body.innerText, "注文条件確認", CompareMethod.Text)
        If ip = 0 Then
            aErr = "失敗(注文条件エラー)"
            Exit Function
        End If
        ' In test mode the flow stops at the confirmation page, before the PIN is entered, so no
        ' order is placed.
        If m_option_Testmode = False Then
            Call InputData(objHTML_doc, "name", "pinNo", m_pin, エラー件数)
            Call InputButtonClick(objHTML_doc, "alt", "注文する", エラー件数)
            If IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000) <> 0 Then
                aErr = "失敗(IE TimeOut)"
                Exit Function
            End If
            Thread.Sleep(m_option_sleep)
            ip = InStr(objHTML_doc.body.innerText, "取引暗証番号エラー", CompareMethod.Text)
            If ip > 0 Then
                aErr = "失敗(暗証番号エラー)"
                Exit Function
            End If
            ' Insufficient buying power is checked before acceptance. Success requires the
            ' acceptance message itself.
            ip = InStr(objHTML_doc.body.innerText, "余力エラー：買付余力が不足しています", CompareMethod.Text)
            If ip > 0 Then
                aErr = "失敗(資金不足)"
                Exit Function
            End If
            ip = InStr(objHTML_doc.body.innerText, "ご注文を受付けました", CompareMethod.Text)
            If ip = 0 Then
                aErr = "失敗(申込受付エラー)"
                Exit Function
            End If

            DebugPrint("OrderTachiaigaibunbai R:007", "Log.txt")
            OrderTachiaigaibunbai = "成功"
        Else
            DebugPrint("OrderTachiaigaibunbai R:008", "Log.txt")
            OrderTachiaigaibunbai = "テスト成功"
        End If
        ObjIE_matsuiPC = Nothing
        Exit Function
' Any runtime error ends here. The result is "", the error is logged through PutErrorMessage, and
' the browser is closed and released.
L0:
        DebugPrint("OrderTachiaigaibunbai R:008", "Log.txt")
        OrderTachiaigaibunbai = ""
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message, Err.Description, aErr)
        On Error GoTo 0
        ' GoTo -1 clears the error being handled, so the Resume Next set next can take effect
        ' here. This lets a failing Quit on an already closed browser pass silently.
        On Error GoTo -1
        On Error Resume Next
        ObjIE_matsuiPC.Quit()
        On Error GoTo 0
        ObjIE_matsuiPC = Nothing

        Exit Function

    End Function
    '
    Public Function OrderAllCancelTachiaigaibunbai(ByRef aErr As String) As Boolean 'OrderAllCancelTachiaigaibunbai / 立会外分売取消(すべての注文取消し)(要ログイン)
        ' Returns False on every call without using the browser or changing aErr.
        OrderAllCancelTachiaigaibunbai = False
    End Function
    '
End Class
