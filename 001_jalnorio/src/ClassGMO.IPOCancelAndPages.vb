' Drives a logged-in Internet Explorer session through MSHTML to confirm every pending IPO order,
' post two stored URLs to a result page, open the IPO list, and hold login details. All of these
' methods share ObjIE_GMO. After each click or navigation the code waits with IE_Complete, sleeps,
' and then reads Document again, because the earlier document object belongs to the page that was
' just left. Option Compare Text makes the "IPO" checks and the link-text matches
' case-insensitive.
Option Compare Text

Partial Public Class ClassGMO
    Inherits ClassBase

    'メンバー

    ''' <summary>
    ''' すべての注文をキャンセルする
    ''' </summary>
    Public Function OrderAllCancelIPOPO(ByVal a区分 As String, ByRef aErr As String) As Boolean

        ' Any runtime error jumps to Err. That handler returns False, reports the error, and
        ' clears ObjIE_GMO so that the next call logs in again.
        On Error GoTo Err

        OrderAllCancelIPOPO = False
        ' Reset before Login so that a nonzero value seen after a failed Login picks the timeout
        ' message instead of the login-error dialog.
        timeout_flag = 0

        aErr = ""

        ' Only "IPO" passes, in any letter case. Any other code returns False with a code-error
        ' message and touches no page.
        If (a区分 <> "IPO") Then
            aErr = "区分コードエラー"
            Exit Function
        End If

        DebugPrint("OrderAllCancelIPOPO R:000", "Log.txt")
        Call CheckObjIE(ObjIE_GMO)

        On Error GoTo Err
        ' With no browser object there is no page to work on, so the session is rebuilt with
        ' Logout and then Login.
        If ObjIE_GMO Is Nothing Or IsDBNull(ObjIE_GMO) Then
            Logout()

            If Not Login() Then

                If timeout_flag = 0 Then
                    'フォアグラウンドを手前にする
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.Critical, "")
                    OrderAllCancelIPOPO = False
                    aErr = "失敗(ログインエラー)"
                Else
                    OrderAllCancelIPOPO = False
                    aErr = "失敗(IE TimeOut)"
                End If
                Exit Function
            End If

        End If

        DebugPrint("OrderAllCancelIPOPO R:001", "Log.txt")
        Dim i As Integer

        'トレードページヘ移動
        Dim strCss As String

        'IEのdocument取得
        Dim objDocument As MSHTML.HTMLDocument
        objDocument = CType(ObjIE_GMO.Document, MSHTML.HTMLDocument)
        Dim obj1 As MSHTML.HTMLAnchorElement
        Dim obj2 As MSHTML.HTMLInputElement

        ' The stock menu link is found by its visible text. If no link matches, nothing is clicked
        ' and the next steps run against the current page.
        For Each obj1 In objDocument.getElementsByTagName("a")
            strCss = obj1.innerText
            If strCss = "株式" Then
                obj1.click()
                Exit For
            End If
        Next

        IE_Complete(ObjIE_GMO, 0, 0) '読み込み完了待ち
        System.Threading.Thread.Sleep(1000)
        objDocument = CType(ObjIE_GMO.Document, MSHTML.HTMLDocument)

        DebugPrint("OrderAllCancelIPOPO R:002", "Log.txt")

        For Each obj1 In objDocument.getElementsByTagName("a")
            strCss = obj1.innerText
            If strCss = "IPO" Then
                obj1.click()
                Exit For
            End If
        Next

        IE_Complete(ObjIE_GMO, 0, 0) '読み込み完了待ち
        System.Threading.Thread.Sleep(1000)
        objDocument = CType(ObjIE_GMO.Document, MSHTML.HTMLDocument)
        DebugPrint("OrderAllCancelIPOPO R:003", "Log.txt")

        i = 0
        Dim n取消件数 As Integer
        n取消件数 = 0
        ' The buttons are counted once, before any are clicked. This count caps the loop below, so
        ' a button that keeps reappearing cannot repeat forever. For example, 3 buttons give at
        ' most 3 passes.
        For Each obj2 In objDocument.getElementsByTagName("input")
            If obj2.className = "ipo_btn_confirm" Then
                n取消件数 = n取消件数 + 1
            End If
        Next
        ' Each pass cancels at most one order, then goes back to the IPO list. The loop ends on
        ' the first pass that finds no "ipo_btn_confirm" button, or once as many attempts have
        ' been made as buttons were listed at the start, so i holds the number of attempts.
        While True

            If i >= n取消件数 Then
                Exit While
            End If

            ' Set to 1 only when this pass clicked a button. A pass that stays 0 means the list
            ' has no buttons left.
            Dim b取消有 As Integer
            b取消有 = 0

            For Each obj2 In objDocument.getElementsByTagName("input")
                strCss = obj2.className
                If strCss = "ipo_btn_confirm" Then
                    DebugPrint("OrderAllCancelIPOPO R:004", "Log.txt")
                    i = i + 1
                    b取消有 = 1
                    obj2.click()

                    IE_Complete(ObjIE_GMO, 0, 0) '読み込み完了待ち
                    System.Threading.Thread.Sleep(1000)
                    objDocument = CType(ObjIE_GMO.Document, MSHTML.HTMLDocument)
                    DebugPrint("OrderAllCancelIPOPO R:005", "Log.txt")

                    ' The confirmation page must have a pinCode field and a submitButton. If
                    ' either is missing, getElementById gives Nothing and the next line's error
                    ' goes to Err.
                    obj2 = objDocument.getElementById("pinCode")
                    obj2.value = g_gmo_pincode

                    obj2 = objDocument.getElementById("submitButton")
                    obj2.click()

                    IE_Complete(ObjIE_GMO, 0, 0) '読み込み完了待ち
                    System.Threading.Thread.Sleep(1000)
                    objDocument = CType(ObjIE_GMO.Document, MSHTML.HTMLDocument)
                    DebugPrint("OrderAllCancelIPOPO R:005", "Log.txt")

                    ' Going back to the IPO list gives the next pass a fresh list in which to look
                    ' for a remaining button.
                    For Each obj1 In objDocument.getElementsByTagName("a")
                        strCss = obj1.innerText
                        If strCss = "【IPO】-IPO銘柄一覧" Then
                            obj1.click()
                            Exit For
                        End If
                    Next
                    IE_Complete(ObjIE_GMO, 0, 0) '読み込み完了待ち
                    System.Threading.Thread.Sleep(1000)
                    objDocument = CType(ObjIE_GMO.Document, MSHTML.HTMLDocument)
                    DebugPrint("OrderAllCancelIPOPO R:003", "Log.txt")
                    ' Stop enumerating now, because the collection belongs to the document that
                    ' was replaced by the navigation.
                    Exit For
                End If
            Next
            If b取消有 = 0 Then
                Exit While
            End If
        End While

        DebugPrint("OrderAllCancelIPOPO R:006", "Log.txt")
        ' If no button was ever clicked, the result is False with "取消無". This separates nothing to
        ' do from an error, which comes back through Err instead.
        If (i = 0) Then
            aErr = "取消無"
            OrderAllCancelIPOPO = False
            DebugPrint("OrderAllCancelIPOPO R:007", "Log.txt")
            Exit Function
        End If

        DebugPrint("OrderAllCancelIPOPO R:008", "Log.txt")
        OrderAllCancelIPOPO = True

        Exit Function
Err:
        OrderAllCancelIPOPO = False

        Call PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, _
                         System.Reflection.MethodBase.GetCurrentMethod().Name, last_message(), _
                         Err.Description, aErr)

        On Error GoTo 0
        ' Clearing the shared browser object forces the next OrderAllCancelIPOPO call to log in
        ' again.
        ObjIE_GMO = Nothing
    End Function


    ''' <summary>
    ''' 注文完了画面へジャンプ
    ''' </summary>
    Public Sub JumpOrderComplatePage()

        On Error GoTo Err

        DebugPrint(Me.GetType().FullName, "Log.txt")

        If ObjIE_GMO Is Nothing Or IsDBNull(ObjIE_GMO) Then
            Exit Sub
        End If

        Dim b_busy As Boolean

        b_busy = ObjIE_GMO.Busy

        ' From here on, errors are skipped line by line, so a failed navigation or wait ends
        ' quietly instead of raising.
        On Error Resume Next

        DebugPrint("JumpOrderComplatePage_GMO R:001", "Log.txt")

        Dim url As String
        Dim postData As Object
        Dim objHTTPHeaders As Object
        Dim form_body As String

        url = RESUTPHP_URL
        ' IE takes extra request headers as a single CRLF-terminated string.
        objHTTPHeaders = "Content-Type: application/x-www-form-urlencoded " & vbCrLf
        ' Gives "company=gmo&url=" & m_Shinyou_Url & "&url2=" & m_Genbutsu_Url, with both URLs
        ' escaped, sent as ASCII bytes.
        form_body = "company=gmo&" & _
                  "url=" & System.Uri.EscapeDataString("" & m_Shinyou_Url) & "&" & _
                  "url2=" & System.Uri.EscapeDataString("" & m_Genbutsu_Url)
        ' ASCII is enough, because EscapeDataString leaves only ASCII characters in the body.
        postData = System.Text.Encoding.ASCII.GetBytes(form_body)

        'ページジャンプ
        If (url = RESUTPHP_URL_BASE) Then
            ' The form body is posted only when url equals RESUTPHP_URL_BASE. Otherwise the page
            ' is opened by a plain request that carries only the header.
            ObjIE_GMO.Navigate(url, 4, Nothing, postData, objHTTPHeaders) '第2引数は履歴を残さない
        Else
            ObjIE_GMO.Navigate(url, 4, Nothing, Nothing, objHTTPHeaders)
        End If

        '読み込み完了待ち
        IE_Complete(ObjIE_GMO, 0, 0)

        ' The wait here is the configurable m_option_sleep, not the fixed 1000 ms used in the page
        ' steps.
        System.Threading.Thread.Sleep(m_option_sleep)

        DebugPrint("JumpOrderComplatePage_GMO R:002", "Log.txt")

Exit Sub

Err:

        On Error GoTo 0
    End Sub

    Public Sub JumpIPOPOConfirmationPage(ByVal a区分 As String)
        ' Every error is ignored. A missing browser object or a missing link ends the method with
        ' no report.
        On Error Resume Next

        If (a区分 <> "IPO") Then
            Exit Sub
        End If

        DebugPrint("JumpIPOPOConfirmationPage_GMO R:000", "Log.txt")

        Dim obj1 As MSHTML.HTMLAnchorElement
        Dim strCss As String

        'IEのdocument取得
        Dim objDocument As MSHTML.HTMLDocument
        objDocument = CType(ObjIE_GMO.Document, MSHTML.HTMLDocument)

        ' The same two-step route as in OrderAllCancelIPOPO: first the stock menu, then the IPO
        ' link, each matched by its text.
        For Each obj1 In objDocument.getElementsByTagName("a")
            strCss = obj1.innerText
            If strCss = "株式" Then
                obj1.click()
                Exit For
            End If
        Next

        IE_Complete(ObjIE_GMO, 0, 0) '読み込み完了待ち
        System.Threading.Thread.Sleep(1000)
        objDocument = CType(ObjIE_GMO.Document, MSHTML.HTMLDocument)

        For Each obj1 In objDocument.getElementsByTagName("a")
            strCss = obj1.innerText
            If strCss = "IPO" Then
                obj1.click()
                Exit For
            End If
        Next

        IE_Complete(ObjIE_GMO, 0, 0) '読み込み完了待ち
        System.Threading.Thread.Sleep(1000)

        DebugPrint("JumpOrderComplatePage_GMO R:002", "Log.txt")

        On Error GoTo 0
        ' ObjIE_GMO is cleared on every run, not only on failure, so the next OrderAllCancelIPOPO
        ' call always logs in again first.
        ObjIE_GMO = Nothing
    End Sub

    ''' <summary>
    ''' This only stores the three values in fields. No login is attempted here.
    ''' </summary>
    Public Sub SetUserInfo(ByVal id As String, ByVal pass As String, ByVal pin As String)
        m_userid = id
        m_pass = pass
        m_pin = pin
        Exit Sub
    End Sub

    Public Function GetShortStockList() As String
        ' Always returns an empty string, so callers get no list from this class.
        Return ""
    End Function

End Class
