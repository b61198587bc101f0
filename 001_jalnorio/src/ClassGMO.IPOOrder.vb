' Automates the shared Internet Explorer session on the brokerage's members site to apply for an
' IPO book-building allotment and to read back application statuses. Both functions accept only
' the category "IPO", and Option Compare Text makes that test case-insensitive, so "ipo" also
' passes. When ObjIE_GMO is missing they log in again, then click the stock link and then the IPO
' link, waiting on each page with IE_Complete plus a one-second sleep. OrderIPOPO finds the
' issue's block, opens and accepts the prospectus in a second IE instance, fills in the form and
' confirms it. GetIPOPOSubscribeStatus scans the IPO page for "code,status" lines. Both return an
' empty string on error, and failure text is reported through aErr.
Option Compare Text

Imports System.Runtime.InteropServices
Imports MSHTML
Imports System.Threading

Partial Public Class ClassGMO
    Inherits ClassBase

    ''' <summary>
    ''' Returns "成功" only after the confirm page shows no quantity or price message. Every failure
    ''' leaves the return value empty and puts the reason in aErr. aCode is searched for as "[code]"
    ''' in the product name cells.
    ''' </summary>
    Public Function OrderIPOPO(ByVal a区分 As String, ByRef aCode As String, ByVal a株数 As Integer, ByVal avalue As Double, ByVal aIPOPoint As Integer, ByRef aErr As String) As String

        On Error GoTo ERROR_HANDLER
        ' Reset so that a failed Login below is reported as an IE timeout only when timeout_flag
        ' became nonzero during this call.
        timeout_flag = 0

        OrderIPOPO = ""
        aErr = ""

        If a区分 <> "IPO" Then
            aErr = "区分コードエラー"
            Exit Function
        End If

        DebugPrint("OrderIPOPO R:001", "Log.txt")

        ' Checks the existing session. If the current page is outside the members area, the object
        ' is dropped so the block below logs in again. Resume Next stops a dead browser object
        ' from reaching the error handler here.
        On Error Resume Next
        Dim myDoc As HTMLDocument = ObjIE_GMO.Document
        If InStr(myDoc.url, "kabu.co.jp/members/") = 0 Then
            ObjIE_GMO = Nothing
        End If
        On Error GoTo 0

        On Error GoTo ERROR_HANDLER

        DebugPrint("OrderIPOPO R:002", "Log.txt")
        If ObjIE_GMO Is Nothing Or IsDBNull(ObjIE_GMO) Then
            Logout()
            If Not Login() Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", 262144 + 16, "")
                    OrderIPOPO = ""
                    aErr = "失敗(ログインエラー)"
                Else
                    OrderIPOPO = ""
                    aErr = "失敗(IE TimeOut)"
                End If
                Exit Function
            End If
        End If

        Dim am As Integer = 0
        DebugPrint("OrderIPOPO R:003", "Log.txt")

        ' Re-read after a possible login, because ObjIE_GMO may now be a new browser.
        myDoc = ObjIE_GMO.Document

        Dim sElink1 As HTMLAnchorElement
        Dim sIPOtable As HTMLTable
        Dim sItd As HTMLTableCell
        Dim sIdiv As HTMLDivElement
        Dim sIflag1 As Integer
        Dim sIflag2 As Integer
        Dim myShell, myWindow, myFrame
        Dim myIE As SHDocVw.InternetExplorer
        Dim myPopup As SHDocVw.InternetExplorer

        'IPO申請
        ''株式を選択
        For Each sElink1 In myDoc.getElementsByTagName("a")
            If sElink1.innerText = "株式" Then
                sElink1.click()
                Exit For
            End If
        Next
        IE_Complete(ObjIE_GMO, 0, 0)
        Thread.Sleep(1000)
        ' Each click loads a new page, so the document is fetched again before the next search.
        myDoc = ObjIE_GMO.Document

        DebugPrint("OrderIPOPO R:004", "Log.txt")

        ''IPOを選択
        For Each sElink1 In myDoc.getElementsByTagName("a")
            If sElink1.innerText = "IPO" Then
                sElink1.click()
                Exit For
            End If
        Next
        IE_Complete(ObjIE_GMO, 0, 0)
        Thread.Sleep(1000)
        myDoc = ObjIE_GMO.Document

        DebugPrint("OrderIPOPO R:005", "Log.txt")

        ''申請したい銘柄の申請ボタンを探す
        sIdiv = Nothing
        sIflag1 = 0
        ' The class string must match exactly, including its double space. After Exit For, sIdiv
        ' still holds the matching issue block, and the apply button search below relies on it.
        For Each sIdiv In myDoc.getElementsByTagName("div")
            If sIdiv.className = "ipo_product_block  ipo_block_center" Then
                For Each sItd In sIdiv.getElementsByTagName("td")
                    If sItd.className = "ipo_product_name" Then
                        ' With aCode "1234", a cell whose text contains "[1234]" matches, while
                        ' "[12345]" does not.
                        If InStr(sItd.innerText, "[" + aCode + "]") > 0 Then
                            sIflag1 = 1
                            Exit For
                        End If
                    End If
                Next
                If sIflag1 = 1 Then
                    Exit For
                End If
            End If
        Next
        DebugPrint("OrderIPOPO R:006", "Log.txt")

        If sIflag1 = 0 Then
            aErr = "失敗(銘柄コードが見つかりません)"
            DebugPrint("OrderIPOPO R:0071", "Log.txt")
            Exit Function
        End If

        DebugPrint("OrderIPOPO R:007", "Log.txt")
        ''探した申請ボタンをクリック
        sIflag1 = 0
        Dim sElink3 As HTMLInputElement
        ' Only the apply button inside the chosen issue's block is clicked, so another issue's
        ' button cannot be pressed.
        For Each sElink3 In sIdiv.getElementsByTagName("input")
            If sElink3.className = "ipo_btn_apply_process" Then
                sElink3.click()
                IE_Complete(ObjIE_GMO, 0, 0)
                Thread.Sleep(1000)
                sIflag1 = 1
                Exit For
            End If
        Next
        DebugPrint("OrderIPOPO R:008", "Log.txt")
        If sIflag1 = 0 Then
            ' No apply button means either the block shows the already-applied text or the issue
            ' is not taking applications. The block text decides which error is returned.
            If InStr(sIdiv.innerText, "ブックビルディング申込済み") > 0 Then
                DebugPrint("OrderIPOPO R:0081", "Log.txt")
                aErr = "失敗(抽選申込受付済)"
            Else
                DebugPrint("OrderIPOPO R:0082", "Log.txt")
                aErr = "失敗(指定銘柄の需要申告を受け付けていません)"
            End If
            Exit Function
        End If
        ' This application-page document is kept in myDoc and filled in after the popups are
        ' closed.
        myDoc = ObjIE_GMO.Document

        ''urlフレームからhrefを取り出します
        ''TBL ipo_table_confirmation mgt24
        DebugPrint("OrderIPOPO R:009", "Log.txt")
        sIflag1 = 0
        sIPOtable = Nothing
        For Each sIPOtable In myDoc.getElementsByTagName("table")
            If sIPOtable.className = "ipo_table_confirmation mgt24" Then
                sIflag1 = 1
                Exit For
            End If
        Next
        DebugPrint("OrderIPOPO R:010", "Log.txt")
        If sIflag1 = 1 Then
            ' Clicks every link in the confirmation table, each opening a prospectus popup. When
            ' close_Dwnld_GMO leaves am at 1, the run stops with the popup-block error.
            For Each sElink1 In sIPOtable.getElementsByTagName("a")
                sElink1.click()
                Thread.Sleep(1000)
                close_Dwnld_GMO(ObjIE_GMO, am, 10000)
                If am = 1 Then
                    aErr = "ポップアップブロック"
                    Exit Function
                End If
            Next
        End If

        ''ポイントしたHREFを開く
        DebugPrint("OrderIPOPO R:011", "Log.txt")
        myFrame = Nothing
        ' A separate IE instance is created to load the prospectus frame. It is quit on every exit
        ' path that follows, including the error handler.
        myIE = New SHDocVw.InternetExplorer
        myShell = CreateObject("Shell.Application")
        sIflag1 = 0
        myPopup = Nothing
        ' Walks the shell windows from last to first. Items are zero-based, hence myWindow - 1.
        ' Resume Next skips windows whose document cannot be read. The loop stops at the first
        ' HTML window whose title is the prospectus title, and windows with an empty title are
        ' passed over.
        For myWindow = myShell.Windows.Count To 1 Step -1
            myFrame = myShell.Windows.Item(myWindow - 1)
            'ポップアップをコントロールするためオブジェクト格納
            On Error Resume Next
            If TypeName(myFrame.document) = "HTMLDocumentClass" Then
                myPopup = myFrame
                If myPopup.Document.title = "" Then
                ElseIf myPopup.Document.title = "目論見書 - GMOクリック証券" Then
                    sIflag1 = 1
                    DebugPrint("OrderIPOPO R:00111", "Log.txt")
                    Exit For
                End If
            End If
        Next

        DebugPrint("OrderIPOPO R:012", "Log.txt")
        ' If no prospectus window was found, the popup is taken to be blocked and the user is told
        ' how to allow it.
        If sIflag1 = 0 Then
            DebugMsgBox("ポップアップがブロックされている可能性があります。" + vbCr +
                        "ポップアップがブロックされている場合は" + vbCr +
                        "このサイトのポップアップブロックを外してから再試行してください。", 262144 + 16, "")
            aErr = "ポップアップブロック"
            myIE.Quit()
            myIE = Nothing
            Exit Function
        End If

        On Error GoTo ERROR_HANDLER
        'printWin
        Dim strUrl As Object
        ' The popup is a frameset, so the first frame's src is opened in myIE to reach the page
        ' that holds the accept button.
        strUrl = myPopup.Document.getElementsByTagName("frame").item(0).src
        myIE.Navigate(strUrl)
        IE_Complete(myIE, 0, 0)
        Thread.Sleep(1000)

        DebugPrint("OrderIPOPO R:013", "Log.txt")
        Dim myColl As Integer

        myColl = myIE.Document.all.length
        Dim myIdx As Integer
        ' Scans every element for an INPUT whose value contains the confirm-and-participate
        ' phrase, and clicks only the first one found.
        For myIdx = 0 To myColl - 1
            If myIE.Document.all.item(myIdx).tagname = "INPUT" Then
                If InStr(myIE.Document.all.item(myIdx).value, "確認のうえ参加する") > 0 Then
                    myIE.Document.all(myIdx).click()
                    DebugPrint("OrderIPOPO R:0131", "Log.txt")
                    Exit For
                End If
            End If
        Next

        DebugPrint("OrderIPOPO R:014", "Log.txt")
        ' Both the popup and the helper browser are closed once the prospectus step is done,
        ' leaving only the main session window.
        myPopup.Quit()
        myIE.Quit()
        myPopup = Nothing
        myIE = Nothing

        'ポップアップを閉じる
        Dim sEinp1 As HTMLInputElement
        sEinp1 = myDoc.getElementsByName("bbApplySuuryou").item(0)
        sEinp1.value = a株数

        DebugPrint("OrderIPOPO R:0141", "Log.txt")
        sIflag2 = 0
        Dim sEtd1 As HTMLTableCell
        ' The loop breaks on the iteration after the "仮条件" label cell. sEtd1 is therefore left on
        ' the next cell, which holds the provisional price range. If the label never appears,
        ' sEtd1 holds whatever the loop ended on.
        For Each sEtd1 In myDoc.getElementsByTagName("td")
            If sIflag2 = 1 Then
                Exit For
            End If
            If sEtd1.innerText = "仮条件" Then
                sIflag2 = 1
            End If
        Next
        Dim str1 As String
        Dim astr1 As String
        ' Spaces, line breaks and commas are removed first, so "1,000 ～ 1,200円" becomes
        ' "1000～1200円" before cutoff extracts the default price text.
        str1 = Replace(Replace(Replace(sEtd1.innerText, " ", ""), vbCrLf, ""), ",", "")
        astr1 = cutoff(str1, "～", "円", 1, 0, 0)

        sEinp1 = myDoc.getElementsByName("bbApplyPrice").item(0)

        DebugPrint("OrderIPOPO R:0142", "Log.txt")
        ' An avalue of 0 means the price taken from the provisional range is used. Any other value
        ' is entered as given.
        If avalue = 0 Then
            sEinp1.value = astr1
        Else
            sEinp1.value = avalue
        End If
        DebugPrint("OrderIPOPO R:00143", "Log.txt")

        ' The PIN comes from g_gmo_pincode and must be set before the confirm button is clicked.
        sEinp1 = myDoc.getElementById("pinCode")
        sEinp1.value = g_gmo_pincode

        DebugPrint("OrderIPOPO R:0144", "Log.txt")
        sEinp1 = myDoc.getElementById("confirmButton")
        sEinp1.click()
        IE_Complete(ObjIE_GMO, 0, 0)
        Thread.Sleep(1000)
        myDoc = ObjIE_GMO.Document

        DebugPrint("OrderIPOPO R:015", "Log.txt")
        sIdiv = myDoc.getElementById("messageBlock")
        ' The confirm page's message block reports a quantity or price outside the allowed range.
        ' Either one ends the run before submission.
        If InStr(sIdiv.innerText, "申込数は") > 0 Then
            DebugPrint("OrderIPOPO R:0151", "Log.txt")
            aErr = "失敗(申告数量の範囲を外れています)"
            Exit Function
        End If
        If InStr(sIdiv.innerText, "申込価格は") > 0 Then
            DebugPrint("OrderIPOPO R:0152", "Log.txt")
            aErr = "失敗(If価格が仮条件の範囲外です)"
            Exit Function
        End If

        ' In test mode the order stops at the confirm page but still returns "成功".
        If Not m_option_Testmode Then

            DebugPrint("OrderIPOPO R:016", "Log.txt")
            sEinp1 = myDoc.getElementById("submitButton")
            sEinp1.click()
            IE_Complete(ObjIE_GMO, 0, 0)
            Thread.Sleep(1000)

            DebugPrint("OrderIPOPO R:017", "Log.txt")
        End If

        OrderIPOPO = "成功"
        Exit Function
' Drops ObjIE_GMO so the next call logs in from scratch, and quits the helper browser if it was
' created.
ERROR_HANDLER:
        OrderIPOPO = ""
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, last_message(), Err.Description, aErr)

        On Error GoTo 0
        ObjIE_GMO = Nothing
        If myIE IsNot Nothing Then
            myIE.Quit()
        End If
    End Function


    ''' <summary>
    ''' Returns one "code,status" line ending in vbCrLf per issue that shows a status, or an empty
    ''' string when none do or on error.
    ''' </summary>
    Public Function GetIPOPOSubscribeStatus(ByVal a区分 As String, ByRef aErr As String) As String

        On Error GoTo ERROR_HANDLER
        GetIPOPOSubscribeStatus = ""
        timeout_flag = 0
        aErr = ""

        If a区分 <> "IPO" Then
            aErr = "区分コードエラー"
            Exit Function
        End If

        DebugPrint("GetIPOPOSubscribeStatus R:000", "Log.txt")
        CheckObjIE(ObjIE_GMO)

        On Error GoTo ERROR_HANDLER
        If ObjIE_GMO Is Nothing Or IsDBNull(ObjIE_GMO) Then
            Logout()
            If Not Login() Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", 262144 + 16, "")
                    GetIPOPOSubscribeStatus = ""
                    aErr = "失敗(ログインエラー)"
                Else
                    GetIPOPOSubscribeStatus = ""
                    aErr = "失敗(IE TimeOut)"
                End If
                Exit Function
            End If
        End If

        DebugPrint("GetIPOPOSubscribeStatus R:001", "Log.txt")

        ' The document is taken once here and is not fetched again after the navigation clicks
        ' below.
        Dim myDoc As HTMLDocument = ObjIE_GMO.Document
        'IPOを選択するための用意

        Dim linkElement As HTMLAnchorElement
        Dim iTable As HTMLTable
        Dim itd As HTMLTableCell

        Dim sCode As String
        Dim sReception As String       '一般申し込み状況
        Dim sSpecialRec As String      '特別枠申し込み状況
        Dim s1 As String
        Dim iFlag As Integer
        Dim iptr As Integer

        ''株式を選択
        For Each linkElement In myDoc.getElementsByTagName("a")
            If linkElement.innerText = "株式" Then
                linkElement.click()
                Exit For
            End If
        Next
        IE_Complete(ObjIE_GMO, 0, 0)
        Thread.Sleep(1000)

        DebugPrint("GetIPOPOSubscribeStatus R:002", "Log.txt")

        ''IPOを選択
        For Each linkElement In myDoc.getElementsByTagName("a")
            If linkElement.innerText = "IPO" Then
                linkElement.click()
                Exit For
            End If
        Next
        IE_Complete(ObjIE_GMO, 0, 0)
        Thread.Sleep(1000)

        DebugPrint("GetIPOPOSubscribeStatus R:003", "Log.txt")

        sCode = ""
        sReception = ""
        sSpecialRec = ""
        s1 = ""
        iTable = Nothing

        ' A header table supplies the issue code that the next tab table reports on, so header and
        ' tab tables are expected to alternate in page order.
        For Each iTable In myDoc.getElementsByTagName("table")
            If iTable.className = "ipo_product_header" Then
                DebugPrint("GetIPOPOSubscribeStatus R:0041", "Log.txt")
                s1 = iTable.innerText

                iptr = InStr(s1, "[")
                ' Takes the four characters after the first "[", so "Sample [1234] ..." gives
                ' "1234".
                sCode = Mid(s1, iptr + 1, 4)
            End If

            If iTable.className = "ipo_product_tab" Then
                DebugPrint("GetIPOPOSubscribeStatus R:0042", "Log.txt")
                iFlag = 0
                ' The flags are tested before the label checks, so the cell after "申込状況" becomes
                ' sReception and the cell after "抽選結果" becomes sSpecialRec. A label cell is never
                ' taken as its own value.
                For Each itd In iTable.getElementsByTagName("td")
                    If iFlag = 1 Then
                        sReception = itd.innerText
                        iFlag = 0
                        DebugPrint("GetIPOPOSubscribeStatus R:0043", "Log.txt")
                    End If

                    If iFlag = 2 Then
                        sSpecialRec = itd.innerText
                        ' "-- " with its trailing space marks an empty status. The
                        ' special-allotment status wins when present, so reception "-- " and
                        ' special "当選" give "1234,当選". When both are "-- ", nothing is added for
                        ' the issue.
                        If sReception <> "-- " Or
                           sSpecialRec <> "-- " Then
                            If sSpecialRec <> "-- " Then
                                s1 = sSpecialRec
                            Else
                                s1 = sReception
                            End If
                            GetIPOPOSubscribeStatus = GetIPOPOSubscribeStatus + sCode + "," + s1 + vbCrLf
                            DebugPrint("GetIPOPOSubscribeStatus R:0044", "Log.txt")
                            Exit For
                        Else
                            DebugPrint("GetIPOPOSubscribeStatus R:0045", "Log.txt")
                            Exit For
                        End If
                    End If

                    If itd.innerText = "申込状況" Then
                        iFlag = 1
                        DebugPrint("GetIPOPOSubscribeStatus R:0046", "Log.txt")
                    End If
                    If itd.innerText = "抽選結果" Then
                        iFlag = 2
                        DebugPrint("GetIPOPOSubscribeStatus R:0047", "Log.txt")
                    End If
                Next
            End If
        Next

        DebugPrint("GetIPOPOSubscribeStatus R:005", "Log.txt")
        Exit Function
ERROR_HANDLER:
        ' Any error discards the lines gathered so far and returns an empty string.
        GetIPOPOSubscribeStatus = ""
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, last_message(), Err.Description, aErr)
        On Error GoTo 0
    End Function

End Class
