' Automates a logged-in Internet Explorer session held in the shared field ObjIE_monex to read and
' enter IPO/PO book-building demand on the broker's site. Both functions start the same way: if
' the current page is not on the expected host, they log out and log in again. They then click
' through the IPO/PO menu to the book-building list and, after each navigation, wait with
' IE_CompleteM and sleep. GetIPOPOInfo visits every listed detail page, turns its table into CSV
' text and returns the path of a written .csv file. OrderIPOPO opens the detail page for one code,
' handles the prospectus and unread-document prompts, fills and checks the demand form, and
' submits it only outside test mode. Option Compare Text makes every = and InStr text match here
' case-insensitive.
Option Compare Text

Imports System.Reflection

Partial Public Class ClassMonex
    Inherits ClassBase

    ''' <summary>
    ''' Returns the path of the CSV file, "銘柄無し" when the list has no detail links, or "" on login
    ''' failure, timeout or error.
    ''' </summary>
    Public Function GetIPOPOInfo(ByVal a区分 As String, ByRef aErr As String) As String
        On Error GoTo catch1
        ' Login failure below shows the message box only while timeout_flag is still 0, so
        ' clearing it keeps a value left from an earlier call from hiding that message.
        timeout_flag = 0

        Call DebugPrint("OrderAllCancel R:000", "Log.txt")

        Dim ret As String = ""

        Call DebugPrint("GetIPOPOInfo R:001", "Log.txt")

        ' Resume Next stops a Nothing browser or an unreadable document from jumping to catch1. In
        ' that case ObjIE_monex stays Nothing, or is cleared when the URL is on another host, and
        ' the check below forces a fresh login.
        On Error Resume Next
        Dim d As MSHTML.HTMLDocument
        d = ObjIE_monex.Document

        If InStr(d.url, "monex.co.jp") = 0 Then
            ObjIE_monex = Nothing
        End If
        On Error GoTo 0

        On Error GoTo catch1

        ' A failed login returns "" through ret4 and leaves aErr as the caller passed it.
        If (ObjIE_monex Is Nothing Or IsDBNull(ObjIE_monex)) Then
            Call Logout()
            If Login() = False Then
                If timeout_flag = 0 Then
                    Call Excelを手前に設定()
                    Call DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                End If
                GoTo ret4
            End If
        End If

        Call DebugPrint("GetIPOPOInfo R:0011", "Log.txt")

        d = ObjIE_monex.Document
        Dim a As MSHTML.HTMLAnchorElement

        ' Only the first anchor whose text matches exactly is clicked. If none matches,
        ' IE_CompleteM still waits, and a return of 1 is treated as a failed load.
        For Each a In d.getElementsByTagName("a")
            If a.innerText = "新規公開株（IPO）／公募・売出（PO）" Then
                a.click()
                Exit For
            End If
        Next

        If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then GoTo ret4


        Threading.Thread.Sleep(m_option_sleep)

        Call DebugPrint("GetIPOPOInfo R:0012", "Log.txt")

        Dim a1 As MSHTML.HTMLAnchorElement

        For Each a1 In d.getElementsByTagName("a")
            If a1.innerText = "銘柄一覧（ブックビルディング参加）" Then
                a1.click()
                Exit For
            End If
        Next

        If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then GoTo ret4
        Threading.Thread.Sleep(m_option_sleep)

        Call DebugPrint("GetIPOPOInfo R:0013", "Log.txt")

        Dim x1 As MSHTML.HTMLTable
        Dim tr1 As MSHTML.HTMLTableRow
        Dim td1 As MSHTML.HTMLTableCell

        x1 = Nothing
        td1 = Nothing

        Dim sUrl(100) As String
        Dim sCode(100) As String
        Dim iMaxUrl As Integer = 0
        Dim flg As Integer = 0
        ' sourceIndex is an element's position in document order. Anchors after the PO heading
        ' table belong to the PO list and end the scan, so only IPO entries are collected. With
        ' the heading at 850, a link at 900 stops the loop. The default of 99999 applies no cutoff
        ' when the heading is absent.
        Dim end_index As Integer = 99999

        For Each x1 In d.getElementsByTagName("table")
            If Replace(x1.innerText, vbCrLf, "") = "公募・売出株式 銘柄一覧" Then
                end_index = x1.sourceIndex
                Exit For
            End If
        Next

        Call DebugPrint("GetIPOPOInfo R:0014", "Log.txt")

        x1 = Nothing
        For Each x1 In d.getElementsByTagName("table")
            If x1.className = "table table-style02 type-02 type-x-compact mb-10" Then
                Exit For
            End If
        Next

        Dim aa As MSHTML.HTMLAnchorElement = Nothing

        ' Entries are stored from index 1 upward, and slot 0 of both arrays is left empty.
        For Each aa In x1.getElementsByTagName("a")
            If aa.sourceIndex > end_index Then
                Exit For
            End If
            If aa.innerText = "詳細情報" Then
                iMaxUrl = iMaxUrl + 1

                flg = 1
                sUrl(iMaxUrl) = aa.href


                ' The link's grandparent is taken as its table row, and the code comes from that
                ' row's second cell (index 1) after passing through cutoff.
                tr1 = aa.parentElement.parentElement

                sCode(iMaxUrl) = cutoff(tr1.getElementsByTagName("td").item(1).innertext, vbCrLf, " ", 1, 0, 0)
            End If
        Next

        Call DebugPrint("GetIPOPOInfo R:0015", "Log.txt")

        ' When no issues are found, the browser is closed and cleared, so the next call in this
        ' class must log in again.
        If flg = 0 Then
            ret = "銘柄無し"
            aErr = "失敗(銘柄無し)"
            ObjIE_monex.Quit()
            ObjIE_monex = Nothing
            GoTo ret4
        End If

        Call DebugPrint("GetIPOPOInfo R:0016", "Log.txt")

        Dim maxcnt As Integer = iMaxUrl
        ret = ""
        ' iMaxUrl is reused as the loop counter, and maxcnt keeps the count. Each issue adds a
        ' block: a "■■■" line, then "銘柄コード,<code>", then one "header,value" line per row of its
        ' detail table.
        For iMaxUrl = 1 To maxcnt
            ret = ret & "■■■" & vbCrLf & "銘柄コード," & sCode(iMaxUrl) & vbCrLf
            ObjIE_monex.Navigate(sUrl(iMaxUrl))
            ' A timeout on any detail page discards all text gathered so far and returns "".
            If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then
                ret = ""
                GoTo ret4
            End If
            Threading.Thread.Sleep(m_option_sleep)
            Dim td01 As MSHTML.HTMLTableCell
            ' The cell reading exactly "市場" anchors the detail table. Climbing three parents goes
            ' cell → row → tbody → table.
            For Each td01 In d.getElementsByTagName("td")
                If td01.innerText = "市場" Then
                    Exit For
                End If
            Next
            x1 = td01.parentElement.parentElement.parentElement

            Call DebugPrint("GetIPOPOInfo R:0017", "Log.txt")

            Dim myTH As String
            Dim myTD As String

            ' Each row must have a th and a td. Line breaks in the value become full-width spaces
            ' so the value stays on one CSV line, and a value containing a comma is wrapped in
            ' double quotes, e.g. 1,000円 becomes "1,000円".
            For Each tr1 In x1.getElementsByTagName("tr")
                myTH = tr1.getElementsByTagName("th").item(0).innertext
                myTD = Replace(tr1.getElementsByTagName("td").item(0).innertext, vbCrLf, "　")

                myTD = Trim(myTD)
                If InStr(myTD, ",") > 0 Then
                    myTD = """" & myTD & """"
                End If
                ret = ret & myTH & "," & myTD & vbCrLf
            Next
        Next

        Call DebugPrint("GetIPOPOInfo R:0018", "Log.txt")

        ' csv書き込み
        ' The caller gets the .csv path, not the .tmp file GetTempFileName created. StreamWriter
        ' writes UTF-8 here.
        Dim tmpFile As String = System.IO.Path.GetTempFileName
        ' GetTempFileName creates an empty .tmp file. The .csv name is derived from it, and the
        ' .tmp is deleted only after the .csv is written.
        Dim tempPath As String = tmpFile.Replace(".tmp", ".csv")
        Dim rd As New System.IO.StreamWriter(tempPath)
        rd.Write(ret)
        rd.Close()
        System.IO.File.Delete(tmpFile)
        ret = tempPath

        Call DebugPrint("GetIPOPOInfo R:0018", "Log.txt")

        On Error GoTo 0

        ' The browser is closed on success too, so every call starts its session with a fresh
        ' login.
        ObjIE_monex.Quit()
        ObjIE_monex = Nothing

        Return ret
catch1:
        ret = ""
        ' Every runtime error lands here: the details go to PutErrorMessage together with aErr,
        ' and the function returns "".
        PutErrorMessage(MethodBase.GetCurrentMethod.DeclaringType.FullName, MethodBase.GetCurrentMethod.Name, last_message, Err.Description, aErr)
        On Error GoTo 0
ret4:
        Return ret
    End Function


    ''' <summary>
    ''' Returns "成功" only after a real submission passes every page check. Otherwise it returns ""
    ''' with the reason in aErr. In test mode it also returns "", with aErr set to "テスト成功".
    ''' </summary>
    Function OrderIPOPO(ByVal a区分 As String, ByRef aCode As String, ByVal a株数 As Integer, ByVal avalue As Double, ByVal aIPOPoint As Integer, ByVal a電話番号 As String, ByRef aErr As String) As String
        On Error GoTo catch1
        timeout_flag = 0

        Dim ret As String = ""
        aErr = ""
        Dim iRecordCnt As Integer

        On Error GoTo catch1
        timeout_flag = 0

        Call DebugPrint("OrderIPOPO R:001", "Log.txt")

        On Error Resume Next
        Dim d As MSHTML.HTMLDocument
        d = ObjIE_monex.Document

        If InStr(d.url, "monex.co.jp") = 0 Then
            ObjIE_monex = Nothing
        End If
        On Error GoTo 0

        On Error GoTo catch1

        If (ObjIE_monex Is Nothing Or IsDBNull(ObjIE_monex)) Then
            Call Logout()
            If Login() = False Then
                If timeout_flag = 0 Then
                    Call Excelを手前に設定()
                    Call DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")

                End If
                GoTo ret4
            End If
        End If

        ' iRecordCnt is filled by CheckPDF_Monex, and a value of 1 after that call aborts the
        ' order.
        iRecordCnt = 0

        Call DebugPrint("OrderIPOPO R:0011", "Log.txt")

        d = ObjIE_monex.Document

        Dim a As MSHTML.HTMLAnchorElement

        For Each a In d.getElementsByTagName("a")
            If a.innerText = "新規公開株（IPO）／公募・売出（PO）" Then
                a.click()
                Exit For
            End If
        Next

        If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then GoTo ret4
        Threading.Thread.Sleep(m_option_sleep)

        Call DebugPrint("OrderIPOPO R:0011-1", "Log.txt")

        Dim listLink As MSHTML.HTMLAnchorElement
        For Each listLink In d.getElementsByTagName("a")
            ' This link is matched on part of its innerHTML rather than on exact innerText.
            If InStr(listLink.innerHTML, "銘柄一覧（ブックビルディング参加）") Then
                listLink.click()
                Exit For
            End If
        Next

        If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then GoTo ret4
        Threading.Thread.Sleep(m_option_sleep)

        Call DebugPrint("OrderIPOPO R:0011-2", "Log.txt")

        Dim iFlgFound106 As Integer
        Dim iFlgAa As Integer

        Dim poHeadingTable As MSHTML.HTMLTable
        Dim tr As MSHTML.HTMLTableRow

        iFlgFound106 = 0
        iFlgAa = 0
        Dim end_index As Integer = 99999

        For Each poHeadingTable In d.getElementsByTagName("table")
            If Replace(poHeadingTable.innerText, vbCrLf, "") = "公募・売出株式 銘柄一覧" Then
                end_index = poHeadingTable.sourceIndex
                Exit For
            End If
        Next

        Call DebugPrint("OrderIPOPO R:0011-3", "Log.txt")

        Dim x3Code As String
        Dim detailLink As MSHTML.HTMLAnchorElement
        ' All anchors in the document are scanned, limited only by the PO heading cutoff found
        ' above.
        For Each detailLink In d.getElementsByTagName("a")

            If detailLink.sourceIndex > end_index Then
                Exit For
            End If

            If detailLink.innerText = "詳細情報" Then
                iFlgAa = 1
                tr = detailLink.parentElement.parentElement

                Dim ii As Integer
                ' The code is the four characters after the row text's first line break. For row
                ' text "ABC" & vbCrLf & "1234 …", ii is 4, and Mid from position 6 gives "1234".
                ' aCode must therefore be exactly four characters to match.
                ii = InStr(tr.innerText, vbCrLf)

                x3Code = Mid(tr.innerText, ii + 2, 4)
                If x3Code = aCode Then
                    iFlgFound106 = 1
                    detailLink.click()
                    If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then GoTo ret4
                    Threading.Thread.Sleep(m_option_sleep)
                End If
            End If

            ' After the matching link is clicked the page has changed, so the loop stops instead
            ' of walking the old page's links.
            If iFlgFound106 = 1 Then
                Exit For
            End If

        Next

        Call DebugPrint("OrderIPOPO R:0011-4", "Log.txt")

        ' iFlgAa separates "no detail links at all" from "links present, but none with this code".
        If iFlgAa = 0 Then
            Call DebugPrint("OrderIPOPO R:0082", "Log.txt")
            aErr = "失敗(取扱中のＩＰＯ銘柄がありません)"
            GoTo ret4
        End If

        If iFlgFound106 = 0 Then
            Call DebugPrint("OrderIPOPO R:0082", "Log.txt")
            aErr = "失敗(銘柄コードが見つかりません)"
            GoTo ret4
        End If

        Call DebugPrint("OrderIPOPO R:0011-5", "Log.txt")

        Dim iFlg07 As Integer
        iFlg07 = 0
        Dim a2Data As MSHTML.HTMLAnchorElement
        ' Without a join link on the detail page, the issue is treated as not accepting demand.
        For Each a2Data In d.getElementsByTagName("a")
            If InStr(a2Data.innerText, "ブックビルディングに参加") > 0 Then
                iFlg07 = 1
                Exit For
            End If
        Next

        Call DebugPrint("OrderIPOPO R:0011-6", "Log.txt")

        If iFlg07 = 0 Then
            Call DebugPrint("OrderIPOPO R:0082", "Log.txt")
            aErr = "失敗(指定銘柄の需要申告を受け付けていません。)"
            GoTo ret4
        End If

        Call DebugPrint("OrderIPOPO R:0011-7", "Log.txt")
        '目論見書を確認してくださいの処理
        If InStr(d.body.innerText, "需要申告の際は「目論見書」をご覧ください。") > 0 Then
            Dim prospectusLink As MSHTML.HTMLAnchorElement
            For Each prospectusLink In d.getElementsByTagName("a")
                If prospectusLink.innerText = "目論見書" Then
                    prospectusLink.click()

                    If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then GoTo ret4
                    Threading.Thread.Sleep(1000)

                    murlpass = g_url1 & "monex.co.jp"

                    Call DebugPrint("OrderIPOPO R:0011-7-1", "Log.txt")

                    CheckPDF_Monex(murlpass, iRecordCnt)

                    Call DebugPrint("OrderIPOPO R:0011-7-2", "Log.txt")

                    If (iRecordCnt = 1) Then
                        Call DebugMsgBox("処理を中止します。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                        aErr = "失敗(ＰＤＦ閲覧エラー)"
                        GoTo ret4
                    End If

                    Exit For
                End If
            Next

        End If

        Call DebugPrint("OrderIPOPO R:0011-8", "Log.txt")

        Dim joinLink As MSHTML.HTMLAnchorElement
        ' The join link is searched for again on the current document and clicked after any
        ' prospectus step.
        For Each joinLink In d.getElementsByTagName("a")
            If InStr(joinLink.innerText, "ブックビルディングに参加") > 0 Then
                joinLink.click()
                Exit For
            End If
        Next

        If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then GoTo ret4
        Threading.Thread.Sleep(1000)

        Call DebugPrint("OrderIPOPO R:0012", "Log.txt")

        '未閲覧書面一覧の表記に対処する
        If InStr(d.body.innerHTML, "未閲覧書面一覧") Then
            Dim unreadButton As MSHTML.HTMLInputElement
            unreadButton = d.getElementsByClassName("text-button-or ml-40").item(0)
            unreadButton.click()
            Threading.Thread.Sleep(1000)
        End If

        Call DebugPrint("OrderIPOPO R:0012-2", "Log.txt")

        Dim formInput As MSHTML.HTMLInputElement
        ' If unread documents remain, the message box asks the user to read them and press
        ' "全て閲覧済み" first. The form is filled once the box is closed.
        If InStr(d.body.innerText, "未閲読書面一覧") > 0 Then
            DebugMsgBox("目論見書以外に未読書類があります。手動で読んだ上で「全て閲覧済み」を押してから、ＯＫボタンを押してください", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
        End If

        formInput = d.getElementsByName("orderNominal").item(0)
        formInput.value = a株数

        ' avalue 0 clicks option n1 and leaves the price field alone. For example, 1500 clicks n0
        ' and puts "1500" into orderPrc.
        If (avalue = 0) Then
            formInput = d.getElementById("n1")
            formInput.click()
        Else
            formInput = d.getElementById("n0")
            formInput.click()
            formInput = d.getElementsByName("orderPrc").item(0)
            formInput.value = avalue
        End If

        ' A click toggles the checkbox, so this relies on it starting unchecked.
        formInput = d.getElementById("checkbox01")
        formInput.click()

        Dim nextButton As MSHTML.HTMLInputElement
        For Each nextButton In d.getElementsByTagName("input")
            If nextButton.value = "次へ（申告内容確認）" Then
                nextButton.click()
                Exit For
            End If
        Next

        If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then GoTo ret4
        Threading.Thread.Sleep(1000)

        Dim re1 As Integer
        ' The confirmation page is checked in a fixed order, and the first known message found
        ' sets aErr.
        re1 = InStr(d.body.innerText, "お客様は、この銘柄について既に申告済です")
        If re1 > 0 Then

            Call DebugPrint("OrderIPOPO R:0141", "Log.txt")

            aErr = "失敗(既に申告済です)"
            GoTo ret4
        End If

        re1 = InStr(d.body.innerText, "注文数量をご確認ください")
        If re1 > 0 Then
            Call DebugPrint("OrderIPOPO R:0142", "Log.txt")
            aErr = "失敗(注文数量をご確認ください)"
            GoTo ret4
        End If

        re1 = InStr(d.body.innerText, "仮条件の範囲内でお申込ください")
        If re1 > 0 Then
            Call DebugPrint("OrderIPOPO R:  0144", "Log.txt")
            aErr = "失敗(価格が仮条件の範囲外です)"
            GoTo ret4
        End If

        re1 = InStr(d.body.innerText, "正しい刻み値でお申込ください")
        If re1 > 0 Then
            aErr = "失敗(価格が刻み値の倍数に一致しません)"
            GoTo ret4
        End If

        Dim errorPara As MSHTML.IHTMLElement
        For Each errorPara In d.getElementsByTagName("p")
            If errorPara.className = "errormessage" Then
                aErr = "失敗(" & errorPara.innerText & ")"

                GoTo ret4
            End If
        Next

        ' Quotes are removed before searching, so both name="pinNo" and name=pinNo match. Without
        ' a PIN field, the page is not the confirmation form.
        re1 = InStr(Replace(d.body.outerHTML, """", ""), "name=pinNo")
        If re1 = 0 Then
            aErr = "失敗(申込条件エラー)"
            GoTo ret4
        End If

        ' Test mode stops before any phone, PIN or submit input.
        If m_option_Testmode = False Then
            Call DebugPrint("OrderIPOPO R:016", "Log.txt")

            Dim phoneInput As MSHTML.HTMLInputElement
            Dim intr1 As Integer
            Dim intr2 As Integer
            ' The phone number must contain two hyphens. For "03-1234-5678", intr1 is 3 and intr2
            ' is 8, which gives "03", Mid(4, 4) = "1234" and Right(4) = "5678".
            intr1 = InStr(a電話番号, "-")
            intr2 = InStr(intr1 + 1, a電話番号, "-")
            phoneInput = d.getElementsByName("phoneNo1").item(0)
            phoneInput.value = Left(a電話番号, intr1 - 1)
            phoneInput = d.getElementsByName("phoneNo2").item(0)
            phoneInput.value = Mid(a電話番号, intr1 + 1, intr2 - intr1 - 1)
            phoneInput = d.getElementsByName("phoneNo3").item(0)
            phoneInput.value = Right(a電話番号, Len(a電話番号) - intr2)

            Dim readCheck As MSHTML.HTMLInputElement
            For Each readCheck In d.getElementsByTagName("input")
                If readCheck.name = "kidokucheck" Then
                    readCheck.click()
                    Exit For
                End If
            Next

            Dim pinInput As MSHTML.HTMLInputElement
            For Each pinInput In d.getElementsByTagName("input")
                If pinInput.name = "pinNo" Then
                    ' The PIN comes from the shared g_monex_pincode, not from a parameter.
                    pinInput.value = g_monex_pincode
                    Exit For
                End If
            Next

            Dim submitButton As MSHTML.HTMLInputElement
            For Each submitButton In d.getElementsByTagName("input")
                If submitButton.value = "実行する" Then
                    submitButton.click()
                    Exit For
                End If
            Next

            ' This timeout is the only one in the function that writes its own aErr text.
            If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then
                aErr = "失敗(IE TimeOut)"
                GoTo ret4
            End If

            Call DebugPrint("OrderIPOPO R:018", "Log.txt")
            ' The post-submit page is checked for the over-limit text and then for any
            ' errormessage paragraph before success is reported.
            re1 = InStr(d.body.innerText, "買付余裕額を超過する可能性があるためお客様の注文を受け付けることはできません")
            If re1 > 0 Then
                Call DebugPrint("OrderIPOPO R:0143", "Log.txt")
                aErr = "失敗(申告可能額を超えています)"
                GoTo ret4
            End If

            Dim submitErrorPara As MSHTML.IHTMLElement
            For Each submitErrorPara In d.getElementsByTagName("p")
                If submitErrorPara.className = "errormessage" Then
                    aErr = "失敗(" & submitErrorPara.innerText & ")"
                    GoTo ret4
                End If
            Next

            ret = "成功"

            Call DebugPrint("OrderIPOPO R:019", "Log.txt")

        Else
            aErr = "テスト成功"
        End If

        ' Skips catch1 so that ordinary exits keep the browser session.
        GoTo ret4

catch1:
        ret = ""
        PutErrorMessage(MethodBase.GetCurrentMethod.DeclaringType.FullName, MethodBase.GetCurrentMethod.Name, last_message, Err.Description, aErr)
        On Error GoTo 0
        ' On error the browser reference is cleared without calling Quit, which forces a new login
        ' on the next call.
        ObjIE_monex = Nothing
        GoTo ret4
ret4:
        Return ret
    End Function

End Class
