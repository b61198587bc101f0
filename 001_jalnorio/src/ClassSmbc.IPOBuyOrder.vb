' Automates an IPO purchase application through the Internet Explorer session held in ObjIE_smbc,
' walking the site one page at a time. OrderBuyIPOPO makes sure a logged-in session is on top_url
' and opens the application status list. It then finds the row whose code equals aCode and whose
' status cell offers 募集申込, and clicks through the answer, check, input, account-type and
' confirmation pages before the final submit. Every click is followed by IE_Complete and a sleep
' of ClassBase.m_option_sleep, and the document is read again because each click loads a new page.
' The function returns "成功" on success, or "" with aErr set otherwise, and a runtime error clears
' ObjIE_smbc so the next call logs in again.
Option Compare Text
Imports System.Threading
Imports System.Runtime.InteropServices
Imports mshtml
Imports SHDocVw

Imports System.Web


Partial Public Class ClassSmbc
    Inherits ClassBase


    ''' <summary>
    ''' Option Compare Text makes this check and the later = and InStr comparisons case-insensitive,
    ''' so "ipo" also passes. The check runs before error trapping is installed, so a wrong value
    ''' returns "" without touching the browser.
    ''' </summary>
    Public Function OrderBuyIPOPO(ByVal a区分 As String, ByVal aCode As String, ByVal a預り区分 As String, ByRef aErr As String) As String
        OrderBuyIPOPO = ""
        If a区分 <> "IPO" Then
            aErr = "区分コードエラー"
            Exit Function
        End If
        DebugPrint("OrderBuyIPOPO R:000 " & intrvl(), "Log.txt")

        Dim objDoc As MSHTML.HTMLDocument
        Dim obj1 As MSHTML.HTMLAnchorElement
        Dim obj2 As MSHTML.HTMLTable
        Dim obj3 As MSHTML.HTMLTableRow
        Dim obj4 As MSHTML.HTMLTableCell
        Dim obj5 As MSHTML.HTMLInputElement
        Dim intCnt As Integer
        Dim strRow As String
        Dim bln As Boolean

        CheckObjIE(ObjIE_smbc)
        ' From here on, any runtime error jumps to Err, for example reading a cell or link that is
        ' Nothing.
        On Error GoTo Err

        DebugPrint("OrderBuyIPOPO R:001 " & intrvl(), "Log.txt")

        'IEが初期状態では、ログイン
        If ObjIE_smbc Is Nothing Or IsDBNull(ObjIE_smbc) Then
            Logout()
            If Login() = False Then
                ' After a failed Login, ErrCD of zero is reported as a login error with a message
                ' box, and any other value is reported as an IE timeout.
                If ErrCD = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", CType(&H40000 + MsgBoxStyle.Critical, MsgBoxStyle), "")
                    OrderBuyIPOPO = ""
                    aErr = "失敗(ログインエラー)"
                    Exit Function
                Else
                    OrderBuyIPOPO = ""
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If
        End If
        DebugPrint("OrderBuyIPOPO R:002 " & intrvl(), "Log.txt")
        objDoc = ObjIE_smbc.Document
        ' The browser navigates only when it is not already on the top page. IE_CompleteM
        ' returning 1 counts as a timeout, and the function then returns the "" set at its start.
        If objDoc.url <> top_url Then
            ObjIE_smbc.Navigate(top_url, 4)
            If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
                DebugPrint("OrderHoketsuIPOPO R:0021 " & intrvl(), "Log.txt")
                aErr = "失敗(IE TimeOut)"
                Exit Function
            End If
            Thread.Sleep(ClassBase.m_option_sleep)
        End If
        DebugPrint("OrderBuyIPOPO R:003 " & intrvl(), "Log.txt")

        objDoc = ObjIE_smbc.Document
        ' Only the first anchor with exactly this text is clicked. If there is none, nothing is
        ' clicked and the table search runs on the current page.
        For Each obj1 In objDoc.getElementsByTagName("a")
            If obj1.innerText = "申告状況一覧・申告取消・募集申込" Then
                obj1.click()
                IE_Complete(ObjIE_smbc, 0, 0)
                Thread.Sleep(ClassBase.m_option_sleep)
                Exit For
            End If
        Next
        DebugPrint("OrderBuyIPOPO R:004 " & intrvl(), "Log.txt")
        objDoc = ObjIE_smbc.Document

        obj2 = Nothing
        ' Selects the table whose text, with line breaks removed, starts with コード/市場.
        For Each obj2 In objDoc.getElementsByTagName("table")
            If Left(Replace(obj2.innerText, vbCrLf, ""), 6) = "コード/市場" Then Exit For
        Next

        bln = False
        intCnt = 0
        For Each obj3 In obj2.getElementsByTagName("tr")
            intCnt = intCnt + 1
            ' Rows 1 and 2 are skipped, and after that only odd rows are read. For example, rows
            ' 3, 5 and 7 are inspected and rows 4 and 6 are not.
            If intCnt > 2 And intCnt Mod 2 = 1 Then
                strRow = ""

                obj4 = obj3.getElementsByTagName("td").item(0)
                Dim sCode As String = cutoff(obj4.innerText, "", "/", 1, 0, 0)
                obj4 = obj3.getElementsByTagName("td").item(4)
                Dim sMeisyo As String = Replace(obj4.innerText, vbCrLf, "")
                obj4 = obj3.getElementsByTagName("td").item(5) '申告区分
                Dim sShinkokuKubun As String = ""
                If InStr(LCase(obj4.outerHTML), "<img") > 0 Then
                    sShinkokuKubun = CType(obj4.getElementsByTagName("img").item(0), HTMLImg).alt
                End If
                obj4 = obj3.getElementsByTagName("td").item(6)
                Dim sStatus1 As String = Trim(Replace(obj4.innerText, vbCrLf, ""))
                obj4 = obj3.getElementsByTagName("td").item(7)
                Dim sStatus2 As String = Trim(Replace(obj4.innerText, vbCrLf, ""))
                strRow = sStatus2

                ' The link clicked is the first anchor in the eighth cell (index 7), which is the
                ' same cell whose text must contain 募集申込. The first matching row wins.
                If sCode = aCode And InStr(sStatus2, "募集申込") <> 0 Then
                    obj1 = obj4.getElementsByTagName("a").item(0)
                    obj1.click()
                    IE_Complete(ObjIE_smbc, 0, 0)
                    Thread.Sleep(ClassBase.m_option_sleep)
                    bln = True
                    Exit For
                End If
            End If

        Next
        If bln = False Then
            OrderBuyIPOPO = ""
            aErr = "失敗(募集申込無し)"
            Exit Function
        End If
        DebugPrint("OrderBuyIPOPO R:005 " & intrvl(), "Log.txt")
        objDoc = ObjIE_smbc.Document

        ' This step and each of the following ones click the first matching input and skip
        ' silently when none is found.
        For Each obj5 In objDoc.getElementsByTagName("input")
            If obj5.name = "ninsyAns" AndAlso obj5.value = "1" Then
                obj5.click()
                IE_Complete(ObjIE_smbc, 0, 0)
                Thread.Sleep(ClassBase.m_option_sleep)
                Exit For
            End If
        Next

        objDoc = ObjIE_smbc.Document
        For Each obj5 In objDoc.getElementsByTagName("input")
            If obj5.alt = "回答する" Then
                obj5.click()
                IE_Complete(ObjIE_smbc, 0, 0)
                Thread.Sleep(ClassBase.m_option_sleep)
                Exit For
            End If
        Next

        DebugPrint("OrderBuyIPOPO R:006 " & intrvl(), "Log.txt")
        objDoc = ObjIE_smbc.Document


        For Each obj5 In objDoc.getElementsByTagName("input")
            If obj5.name = "confirmCheck" Then
                obj5.click()
                IE_Complete(ObjIE_smbc, 0, 0)
                Thread.Sleep(ClassBase.m_option_sleep)
                Exit For
            End If
        Next
        DebugPrint("OrderBuyIPOPO R:007 " & intrvl(), "Log.txt")
        objDoc = ObjIE_smbc.Document

        For Each obj5 In objDoc.getElementsByTagName("input")
            If obj5.alt = "内容入力" Then
                obj5.click()
                IE_Complete(ObjIE_smbc, 0, 0)
                Thread.Sleep(ClassBase.m_option_sleep)
                Exit For
            End If
        Next
        DebugPrint("OrderBuyIPOPO R:008 " & intrvl(), "Log.txt")
        objDoc = ObjIE_smbc.Document

        For Each obj5 In objDoc.getElementsByTagName("input")
            ' The account radio is chosen by substring: 特定 selects value 1, 一般 selects 0 and NISA
            ' selects 3. Inputs are checked in document order, so if a預り区分 contains several
            ' keywords, the first matching input on the page is clicked. If it contains none, no
            ' radio is clicked.
            If InStr(a預り区分, "特定") <> 0 And obj5.name = "tokuteiKbn" And obj5.value = "1" Then
                obj5.click()
                IE_Complete(ObjIE_smbc, 0, 0)
                Thread.Sleep(ClassBase.m_option_sleep)
                Exit For
            End If
            If InStr(a預り区分, "一般") <> 0 And obj5.name = "tokuteiKbn" And obj5.value = "0" Then
                obj5.click()
                IE_Complete(ObjIE_smbc, 0, 0)
                Thread.Sleep(ClassBase.m_option_sleep)
                Exit For
            End If
            If InStr(a預り区分, "NISA") <> 0 And obj5.name = "tokuteiKbn" And obj5.value = "3" Then
                obj5.click()
                IE_Complete(ObjIE_smbc, 0, 0)
                Thread.Sleep(ClassBase.m_option_sleep)
                Exit For
            End If
        Next
        DebugPrint("OrderBuyIPOPO R:009 " & intrvl(), "Log.txt")
        objDoc = ObjIE_smbc.Document

        For Each obj5 In objDoc.getElementsByTagName("input")
            If obj5.alt = "申込内容確認" Then
                obj5.click()
                IE_Complete(ObjIE_smbc, 0, 0)
                Thread.Sleep(ClassBase.m_option_sleep)
                Exit For
            End If
        Next

        objDoc = ObjIE_smbc.Document
        ' After the confirmation click, the page text is searched for the over-limit message, and
        ' finding it ends the call with that reason.
        ret = InStr(objDoc.body.innerText, "ご指定の内容は買付可能額を超えているためお取扱できません")
        If ret > 0 Then
            DebugPrint("OrderBuyIPOPO R:009-1 " & intrvl(), "Log.txt")
            aErr = "失敗(買付可能額を超えています)"
            Exit Function
        End If


        DebugPrint("OrderBuyIPOPO R:010 " & intrvl(), "Log.txt")
        objDoc = ObjIE_smbc.Document
        bln = False
        For Each obj5 In objDoc.getElementsByTagName("input")
            If obj5.alt = "募集申込" Then
                obj5.click()
                IE_Complete(ObjIE_smbc, 0, 0)
                Thread.Sleep(ClassBase.m_option_sleep)
                bln = True
                Exit For
            End If
        Next

        ' Success is reported only when the 募集申込 button was found and clicked. The steps above
        ' skip silently when their element is missing.
        If bln = False Then
            OrderBuyIPOPO = ""
            aErr = "失敗(募集申込無し)"
            Exit Function
        End If
        OrderBuyIPOPO = "成功"
        DebugPrint("OrderBuyIPOPO R:011 " & intrvl(), "Log.txt")

        Exit Function
Err:
        ' PutErrorMessage receives the class and method names, last_message and Err.Description.
        ' Error trapping is then switched off, and ObjIE_smbc is set to Nothing so the login check
        ' at the top runs on the next call.
        OrderBuyIPOPO = ""
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, _
                        last_message, Err.Description, aErr)
        On Error GoTo 0
        ObjIE_smbc = Nothing

    End Function

End Class
