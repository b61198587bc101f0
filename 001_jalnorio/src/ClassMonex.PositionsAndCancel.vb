' Reads stock positions from a brokerage web session in ObjIE_monex, and cancels its open orders
' in bulk. Both methods drive the page through MSHTML by finding anchors and inputs by their text,
' clicking them, then waiting on IE_CompleteM and sleeping m_option_sleep before reading again.
' GetPositionList always starts a fresh login and reads two tables in turn into one list array.
' OrderAllCancel reuses the session unless it is missing or on another site. Option Compare Text
' makes the = tests on innerText and value case-insensitive.
Option Compare Text

Partial Public Class ClassMonex
    Inherits ClassBase
    ''' <summary>
    ''' Set to g_url1 after each successful login in GetPositionList.
    ''' </summary>
    Private Shared murlpass As String
    ''' <summary>
    ''' Reset to 0 at the start of each method and read after a failed Login, where zero selects the
    ''' login-error path and nonzero the timeout path.
    ''' </summary>
    Private timeout_flag As Integer
    ''' <summary>
    ''' Shared across instances and typed into the pinNo field just before the bulk cancel is
    ''' executed.
    ''' </summary>
    Protected Shared m_pin As String

    ''' <summary>
    ''' Returns editlist's text for the collected rows. It returns "" when nothing is held, when a
    ''' page times out or when an error reaches catch1, and OUT状態 then names the failure.
    ''' </summary>
    Public Function GetPositionList(ByRef OUT状態 As String) As String

        On Error GoTo catch1
        OUT状態 = ""
        timeout_flag = 0

        DebugPrint("GetPositionList R:000")

        Dim aToriatsukaiCode As String = ""
        Dim aKabuCode As String = ""
        Dim aKabumei As String = ""
        Dim aSuryou As String = ""
        Dim aMeigaraTensu As String = ""
        Dim aKigen As String = ""
        Dim hKabuCode As String = ""
        Dim hMeigaraTensu As String = ""
        Dim hKigen As String = ""
        Dim hBasho As String = ""
        ' Indices run 0..1000, and rows start at 1 because cnt is raised before each write. A
        ' 1001st entry would go out of range and jump to catch1.
        Dim list(1000, 7) As String
        GetPositionList = ""

        ' Logging out before Login makes every call start from a fresh session rather than
        ' whatever page the browser was left on.
        Logout()
        'パスワード取得
        If Login() = False Then
            If timeout_flag = 0 Then
                Excelを手前に設定()
                DebugMsgBox("エラーが発生しました。接続リセットをお試しください")
                OUT状態 = "失敗(ログインエラー)"
                GetPositionList = ""
                Exit Function
            Else
                OUT状態 = "失敗(IE TimeOut)"
                GetPositionList = ""
                Exit Function
            End If
        End If

        ' Records the login URL in the shared field.
        murlpass = g_url1

        DebugPrint("GetPositionList R:001")

        Dim oDoc As MSHTML.HTMLDocument = ObjIE_monex.document
        Dim oTag As MSHTML.HTMLAnchorElement
        Dim oTbl As MSHTML.HTMLTable
        Dim oTR As MSHTML.HTMLTableRow = Nothing
        Dim oTD As Object
        Dim cnt As Integer = 0
        Dim col As Integer

        ' If no anchor matches, nothing is clicked and the wait below runs against the current
        ' page.
        For Each oTag In oDoc.getElementsByTagName("a")
            If oTag.innerText = "保有残高・口座管理" Then
                oTag.click()
                Exit For
            End If
        Next oTag

        ' ページイベントすべて完了するまで待機
        If IE_CompleteM(ObjIE_monex) = 1 Then
            '終了
            GetPositionList = ""
            OUT状態 = "失敗(IE TimeOut)"
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        DebugPrint("GetPositionList R:002")
        ' Resume Next keeps a missing body from jumping to catch1. sBodyHtml then stays "" and the
        ' error check simply finds nothing.
        On Error Resume Next
        Dim sBodyHtml As String = ""
        sBodyHtml = oDoc.body.innerHTML
        If InStr(sBodyHtml, "システムエラーが発生", vbTextCompare) <> 0 Then
            Excelを手前に設定()
            DebugMsgBox("システムエラーが発生しました。接続リセットをお試し下さい。")
            OUT状態 = "失敗(システムエラーが発生しました。接続リセットをお試しください)"
            ' The return value is already "" from the start of the method.
            Exit Function
        End If
        On Error GoTo catch1

        ' The first row whose text contains "現在値" is taken as the header. Its table is reached two
        ' ancestors up, through the tbody or thead.
        For Each oTR In oDoc.getElementsByTagName("tr")
            If InStr(oTR.innerText, "現在値", vbTextCompare) > 0 Then
                Exit For
            End If
        Next
        DebugPrint("GetPositionList R:002")
        oTbl = oTR.parentElement.parentElement
        ' The holdings rows are read only when the table lacks the "保有残高はありません" text.
        If InStr(oTbl.innerText, "保有残高はありません", vbTextCompare) = 0 Then

            ' Every tr is visited, header included. Rows with no td cells leave col at 0 and are
            ' skipped by the col > 0 test.
            For Each oTR In oTbl.getElementsByTagName("tr")
                col = 0
                For Each oTD In oTR.getElementsByTagName("td")
                    col = col + 1
                    If col = 1 Then
                        aKabuCode = cutoff(oTD.innerText, "", vbCr, 1)
                        ' Column 1 supplies both the code and the name, and the name is cut to its
                        ' first 4 characters by Left.
                        aKabumei = Left(cutoff(oTD.innerText, vbLf, "", 1), 4)
                    End If
                    If col = 5 Then
                        ' Column 5 gives the quantity with commas removed, so "1,200" becomes
                        ' "1200".
                        aSuryou = Replace(cutoff(oTD.innerText, "", "株", 1), ",", "")
                    End If
                Next
                ' Holdings rows always get fixed values in columns 5 and 6, and columns 2 and 7
                ' are left blank.
                If col > 0 Then
                    cnt = cnt + 1
                    list(cnt, 1) = aKabumei
                    list(cnt, 2) = ""
                    list(cnt, 3) = aKabuCode
                    list(cnt, 4) = aSuryou
                    list(cnt, 5) = "現物"
                    list(cnt, 6) = "買建"
                    list(cnt, 7) = ""
                End If
            Next
            DebugPrint("GetPositionList R:003")
        End If

        ' oDoc is still the object captured after login, so the search runs over the page now
        ' loaded in it.
        For Each oTag In oDoc.getElementsByTagName("a")
            If oTag.innerText = "信用建玉一覧" Then
                oTag.click()
                Exit For
            End If
        Next oTag

        ' ページイベントすべて完了するまで待機
        If IE_CompleteM(ObjIE_monex) = 1 Then
            '終了
            GetPositionList = ""
            OUT状態 = "失敗(IE TimeOut)"
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        ' The header row for this table is the first row whose text contains "銘柄".
        For Each oTR In oDoc.getElementsByTagName("tr")
            If InStr(oTR.innerText, "銘柄", vbTextCompare) > 0 Then
                Exit For
            End If
        Next
        DebugPrint("GetPositionList R:004")
        oTbl = oTR.parentElement.parentElement
        If InStr(oTbl.innerText, "保有建玉はありません", vbTextCompare) = 0 Then

            For Each oTR In oTbl.getElementsByTagName("tr")
                col = 0
                For Each oTD In oTR.getElementsByTagName("td")
                    col = col + 1
                    If col = 1 Then
                        ' A first cell with class num sets col to 4, so the quantity check further
                        ' down reads this same cell. Code, name, side and term keep the previous
                        ' row's values, which lets continuation rows inherit them.
                        If oTD.classname = "num" Then
                            col = 4
                        Else
                            aKabuCode = cutoff(oTD.innerText, "", vbCr, 1)
                            aKabumei = Left(cutoff(oTD.innerText, vbLf, "", 1), 4)
                        End If
                    End If
                    If col = 2 Then
                        ' Column 2 decides both the side and the term. Text containing "売" gives
                        ' 売建 and anything else gives 買建, while "半年" gives 制度 and anything else
                        ' gives 無期限.
                        If InStr(oTD.innertext, "売", vbTextCompare) > 0 Then
                            aToriatsukaiCode = "売建"
                        Else
                            aToriatsukaiCode = "買建"
                        End If
                        If InStr(oTD.innertext, "半年", vbTextCompare) > 0 Then
                            aKigen = "制度"
                        Else
                            aKigen = "無期限"
                        End If
                    End If
                    If col = 3 Then
                        aMeigaraTensu = Trim(oTD.innerText)
                    End If
                    If col = 4 Then
                        ' The quantity is cut at vbCr and its commas are removed.
                        aSuryou = Replace(cutoff(oTD.innerText, "", vbCr, 1), ",", "")
                    End If
                Next
                If col > 0 Then
                    If hKabuCode = aKabuCode And hMeigaraTensu = aMeigaraTensu And hKigen = aKigen And hBasho = aToriatsukaiCode Then
                        ' Adjacent rows with matching code, 3rd-column value, term and side are
                        ' merged by summing quantities; for example, 100 and 200 give Str(300),
                        ' which is " 300" with a leading space. Only the row directly before is
                        ' compared, so matching rows that are not adjacent stay separate. A
                        ' non-numeric quantity makes Integer.Parse throw, and control goes to
                        ' catch1.
                        list(cnt, 4) = Str(Integer.Parse(list(cnt, 4)) + Integer.Parse(aSuryou))
                    Else
                        ' Starts a new entry and remembers its four keys in the h variables, which
                        ' the next row is compared against.
                        cnt = cnt + 1
                        list(cnt, 1) = aKabumei
                        list(cnt, 2) = aMeigaraTensu
                        list(cnt, 3) = aKabuCode
                        list(cnt, 4) = aSuryou
                        list(cnt, 5) = aKigen
                        list(cnt, 6) = aToriatsukaiCode
                        list(cnt, 7) = ""

                        hKabuCode = aKabuCode
                        hMeigaraTensu = aMeigaraTensu
                        hKigen = aKigen
                        hBasho = aToriatsukaiCode
                    End If
                End If
            Next
            DebugPrint("GetPositionList R: 005")
        End If
        ' cnt covers entries from both tables. editlist receives the count and the array, so only
        ' rows 1..cnt are meant.
        If cnt > 0 Then

            GetPositionList = editlist(cnt, list)
        Else
            GetPositionList = ""
        End If

        On Error GoTo 0
        Exit Function
' Logs the error, then quits and releases the browser. A later OrderAllCancel will find
' ObjIE_monex Nothing and log in again.
catch1:
        PutErrorMessage(System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.Name, ClassBase.last_message, Err.Description, OUT状態)
        On Error GoTo 0
        ObjIE_monex.Quit()
        ObjIE_monex = Nothing
        GetPositionList = ""
    End Function

    ''' <summary>
    ''' aMode 0 selects every matching order, 1 rows containing "現物", 2 rows containing "新規" or
    ''' "返済", and 3 rows containing "分売". It returns False on a login failure, a timeout or an
    ''' error.
    ''' </summary>
    Public Function OrderAllCancel(aMode As Integer, ByRef OUT状態 As String) As Boolean

        On Error GoTo catch1
        OUT状態 = ""
        timeout_flag = 0
        DebugPrint("OrderAllCancel R:000")
        OrderAllCancel = True

        If m_option_Testmode = True Then
            Excelを手前に設定()
            DebugMsgBox("テスト中のため取り消し処理しません")
            OUT状態 = "失敗(テスト中のため取り消し処理しません)"
            Exit Function
        End If
        DebugPrint("OrderAllCancel R:001")
        On Error Resume Next
        Dim oDoc As MSHTML.HTMLDocument = ObjIE_monex.document

        ' A document whose URL lacks the expected domain drops the session, so the Nothing check
        ' below forces a new login.
        If InStr(oDoc.url, "monex.co.jp", vbTextCompare) = 0 Then
            ObjIE_monex = Nothing
        End If
        On Error GoTo 0


        Dim oTag As MSHTML.HTMLAnchorElement
        Dim oInp As MSHTML.HTMLInputElement
        Dim col As Integer
        Dim row As Integer
        Dim oTR As MSHTML.HTMLTableRow
        On Error GoTo catch1

        ' Login runs only when no usable session remains, and it is preceded by Logout like in
        ' GetPositionList.
        If ObjIE_monex Is Nothing Or IsDBNull(ObjIE_monex) Then
            Logout()
            If Login() = False Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください")

                    OUT状態 = "失敗(ログインエラー)"
                    OrderAllCancel = False
                    Exit Function
                Else
                    OrderAllCancel = False
                    OUT状態 = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If
        End If


        DebugPrint("OrderAllCancel R:0011")
        oDoc = ObjIE_monex.document

        For Each oTag In oDoc.getElementsByTagName("a")
            If InStr(oTag.innerHTML, "株式取引", vbTextCompare) <> 0 Then
                oTag.click()
                Exit For
            End If
        Next

        ' Each menu click is followed by the same wait and sleep. A timeout ends the method with
        ' False.
        If IE_CompleteM(ObjIE_monex) = 1 Then
            '終了
            OrderAllCancel = False
            OUT状態 = "失敗(IE TimeOut)"
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        For Each oTag In oDoc.getElementsByTagName("a")
            If InStr(oTag.innerText, "注文約定一覧", vbTextCompare) <> 0 Then
                oTag.click()
                Exit For
            End If
        Next
        If IE_CompleteM(ObjIE_monex) = 1 Then
            '終了
            OrderAllCancel = False
            OUT状態 = "失敗(IE TimeOut)"
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)
        DebugPrint("OrderAllCancel R:002")
        ' With no orders listed, the method shows a message and returns True without cancelling
        ' anything.
        If InStr(oDoc.body.innerHTML, "注文及び約定は１件もありません", vbTextCompare) <> 0 Then
            Excelを手前に設定()
            DebugMsgBox("注文及び約定は１件もありません.")
            Exit Function
        End If
        DebugPrint("OrderAllCancel R:003")
        For Each oTag In oDoc.getElementsByTagName("a")
            If InStr(oTag.innerHTML, "一括訂正・取消", vbTextCompare) <> 0 Then
                oTag.click()
                Exit For
            End If
        Next
        If IE_CompleteM(ObjIE_monex) = 1 Then
            '終了
            OrderAllCancel = False
            OUT状態 = "失敗(IE TimeOut)"
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        DebugPrint("OrderAllCancel R:004")
        'チェックマークをつける
        col = 0
        row = 0
        ' Checkboxes are recognised by their class. Their row is three ancestors up and is matched
        ' by its HTML text.
        For Each oInp In oDoc.getElementsByTagName("input")
            col = 0

            If Trim(oInp.className) = "form-check_01 cancelSelect" Then
                oTR = oInp.parentElement.parentElement.parentElement

                ' The branches are tried in order, and each checkbox is clicked at most once. For
                ' example, with aMode 2 a row containing "返済" is ticked. With aMode 1 the same row
                ' is ticked only if it also contains "現物".
                If (aMode = 0 Or aMode = 1) And InStr(oTR.innerHTML, "現物", vbTextCompare) > 0 Then
                    col = 1
                ElseIf (aMode = 0 Or aMode = 2) And (InStr(oTR.innerHTML, "新規", vbTextCompare) > 0 Or InStr(oTR.innerHTML, "返済", vbTextCompare) > 0) Then
                    col = 1
                ElseIf (aMode = 0 Or aMode = 3) And (InStr(oTR.innerHTML, "分売", vbTextCompare) > 0) Then
                    col = 1
                End If

                If col = 1 Then
                    ' row counts the ticked boxes, and the bulk-cancel steps run only when it is
                    ' above zero.
                    row = row + 1
                    oInp.click()
                    If IE_CompleteM(ObjIE_monex) = 1 Then
                        '終了
                        OrderAllCancel = False
                        OUT状態 = "失敗(IE TimeOut)"
                        Exit Function
                    End If
                    System.Threading.Thread.Sleep(m_option_sleep)
                End If
            End If
        Next
        If row > 0 Then

            ' Confirmation and execution are two separate pages: the confirm button leads to a
            ' page holding the pinNo field and the execute button.
            For Each oInp In oDoc.getElementsByTagName("input")
                If oInp.value = "一括取消（内容確認）" Then
                    oInp.click()
                    Exit For
                End If
            Next
            If IE_CompleteM(ObjIE_monex) = 1 Then
                '終了
                OrderAllCancel = False
                OUT状態 = "失敗(IE TimeOut)"
                Exit Function
            End If
            System.Threading.Thread.Sleep(m_option_sleep)


            DebugPrint("OrderAllCancel R:005")
            ' The PIN must be filled before the execute button is clicked on the same page.
            For Each oInp In oDoc.getElementsByTagName("input")
                If oInp.name = "pinNo" Then

                    oInp.value = m_pin
                    Exit For
                End If
            Next
            For Each oInp In oDoc.getElementsByTagName("input")
                If oInp.value = "実行する（一括取消）" Then
                    oInp.click()
                    Exit For
                End If
            Next
            If IE_CompleteM(ObjIE_monex) = 1 Then
                '終了
                OrderAllCancel = False
                OUT状態 = "失敗(IE TimeOut)"
                Exit Function
            End If
            System.Threading.Thread.Sleep(m_option_sleep)

        End If

        ' The end message is shown whether or not any boxes were ticked.
        DebugMsgBox("取り消し処理終了", MsgBoxStyle.MsgBoxSetForeground, "")
        On Error GoTo 0
        Exit Function

' Unlike GetPositionList, the error path keeps the browser open and only logs the error and
' returns False.
catch1:

        PutErrorMessage(System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.Name, ClassBase.last_message, Err.Description, OUT状態)
        On Error GoTo 0
        OrderAllCancel = False
    End Function

End Class
