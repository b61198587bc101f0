' Automates a browser session on the broker's web site to buy into an off-auction share
' distribution (立会外分売), list the state of such orders, and move to order-result or IPO pages.
' Every method works through the shared browser object ObjIE_monex. The two order methods first
' check that it still shows the broker's domain, and log out and back in when it does not. Each
' navigation is a click on a link found by its visible text, followed by IE_CompleteM or
' IE_Complete, a sleep of m_option_sleep and a fresh read of Document. Failures return early with
' a 失敗(...) reason in aErr. Runtime errors go to a handler that reports them and drops the
' browser, so the next call logs in again. Option Compare Text makes plain = and InStr comparisons
' here case-insensitive.
Option Compare Text

Imports mshtml
Imports SHDocVw
Imports System.Runtime.InteropServices
Imports System.Web

Partial Public Class ClassMonex
    Inherits ClassBase

    'Authenticateに必要な変数

    '各証券会社ごとに異なる変数
    Protected Shared m_userid As String
    Protected Shared m_pass As String
    '一括登録用
    Protected Shared m_Genbutsu_Url As String
    Protected Shared m_Shinyou_Url As String

    '立会外分売発注
    Public Function OrderTachiaigaibunbai(ByVal aCode As String,
                                          ByVal a株数 As Integer,
                                          ByRef aErr As String) As String
        ' Returns "成功" once the site confirms the order and "テスト成功" when test mode stops before
        ' the PIN step. On every other outcome it returns "" and sets aErr to a 失敗(...) reason,
        ' except after a failed login, where only a message box is shown.
        Dim document As HTMLDocument
        Dim pos As String
        Dim idx As Integer
        Dim aTag As HTMLAnchorElement
        Dim table As HTMLTable
        Dim hhh As HTMLHeadElement
        Dim para As HTMLParaElement
        Dim msg As String
        Dim iFound As Integer

        On Error GoTo Err_Renamed
        OrderTachiaigaibunbai = ""

        ' Reset on each call so that a timeout left over from an earlier call cannot hide the
        ' login error message below.
        timeout_flag = 0
        DebugPrint("OrderTachiaigaibunbai R:001", "Log.txt")
        'IEが使用可能かチェック
        On Error Resume Next
        ' Any error while probing the current page is ignored here; a page outside the broker's
        ' domain clears the browser so the login branch runs.
        document = ObjIE_monex.Document
        If InStr(document.url, "monex.co.jp", CompareMethod.Text) = 0 Then
            ObjIE_monex = Nothing   'IEがモネックスでない場合
        End If
        On Error GoTo 0

        'IE未設定の場合はIEを起動しログインする
        On Error GoTo Err_Renamed
        ' Or does not short-circuit, so both tests run; IsDBNull on Nothing is simply False.
        If ObjIE_monex Is Nothing Or IsDBNull(ObjIE_monex) Then
            'ログイン
            Call Logout()
            If Not Login() Then

                If timeout_flag = 0 Then
                    Call Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。" & "接続リセットをお試しください", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, "")
                End If
                Exit Function
            End If
        End If
        idx = 0

        DebugPrint("OrderTachiaigaibunbai R:0011", "Log.txt")
        document = ObjIE_monex.Document
        ' From any page other than the home servlet, the first link whose HTML contains "MY PAGE"
        ' is clicked to get back to it.
        If InStr(document.url, "monex.co.jp/pc/servlet/ITS/home/") = 0 Then
            For Each aTag In document.getElementsByTagName("a")
                If InStr(aTag.innerHTML, "MY PAGE") <> 0 Then
                    aTag.click()
                    Exit For
                End If
            Next
            ' A return of 1 from IE_CompleteM is taken as a timeout. After each wait the document
            ' is read again, because the old object still refers to the previous page.
            If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then
                aErr = "失敗(IE TimeOut)"
                Exit Function
            End If
            Threading.Thread.Sleep(m_option_sleep)
            document = ObjIE_monex.Document

        End If


        Dim iFoundOrderPossibleR As Integer
        iFound = 0
        iFound = 0
        ' Only an h3 whose text is exactly the distribution-list heading counts, and the first
        ' link inside it is followed. The wait below runs even when no heading was found, before
        ' the iFound check.
        For Each hhh In document.getElementsByTagName("h3")
            If hhh.innerText = "立会外分売一覧" Then

                iFound = 1

                aTag = hhh.getElementsByTagName("a").item(0)
                aTag.click()

                Exit For
            End If
        Next hhh
        If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        Threading.Thread.Sleep(m_option_sleep)
        document = ObjIE_monex.Document

        DebugPrint("OrderTachiaigaibunbai R:0012", "Log.txt")

        If iFound = 0 Then                                      '取扱中の銘柄がない場合
            aErr = "失敗(取扱中の銘柄なし)"
            Exit Function
        End If

        iFoundOrderPossibleR = 0
        iFound = 0

        ' The code is searched in full-width brackets, so aCode "1234" matches a table containing
        ' "（1234）". A matching table with no "買付" link sets only iFoundOrderPossibleR, which lets
        ' the message say the issue exists but is not taking applications.
        For Each table In document.getElementsByTagName("table")
            If InStr(table.innerText, "（" & aCode & "）", CompareMethod.Text) > 0 Then   '指定の銘柄を発見
                iFoundOrderPossibleR = 1                                    '申込可能の場合
                For Each aTag In table.getElementsByTagName("a")
                    If aTag.innerText = "買付" Then
                        iFound = 1
                        aTag.click()
                        If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then
                            aErr = "失敗(IE TimeOut)"
                            Exit Function
                        End If
                        Threading.Thread.Sleep(m_option_sleep)
                        document = ObjIE_monex.Document
                        Exit For
                    End If
                Next
                ' The inner Exit For leaves only the link loop, so this line stops the table scan
                ' after a click.
                If iFound = 1 Then Exit For
            End If
        Next
        If iFound = 0 Then                                      '取扱中の銘柄がない場合
            If iFoundOrderPossibleR = 1 Then
                aErr = "失敗(現在申込を受付けていません)"
            Else
                aErr = "失敗(指定銘柄の取扱なし)"
            End If
            Exit Function
        End If

        ' Confirms the click reached the order-entry page before anything is typed into it.
        pos = InStr(document.body.innerText, "立会外分売注文入力", CompareMethod.Text)
        If pos = 0 Then
            aErr = "失敗(申込画面遷移エラー)"
            Exit Function
        End If

        '数量入力　　　最大上限数量
        Call InputData(document, "name", "orderNominal", a株数, idx)

        'modifyBtnボタンクリック
        Call InputButtonClick(document, "name", "modifyBtn", idx)

        ' After modifyBtn, the known rejection texts are tested before the generic error
        ' paragraph, so a duplicate order, a bad lot size or an over-limit quantity gets its own
        ' reason.
        If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        Threading.Thread.Sleep(m_option_sleep)
        document = ObjIE_monex.Document

        pos = InStr(document.body.innerText, "立会外分売は2度注文できません", CompareMethod.Text)
        If pos > 0 Then '既に申込済みの場合
            aErr = "失敗(申込済)"
            Exit Function
        End If

        pos = InStr(document.body.innerText, "株数が無効です。売買単位、数量をご確認ください", CompareMethod.Text)
        If pos > 0 Then '単元エラー
            aErr = "失敗(単元エラー)"
            Exit Function
        End If

        pos = InStr(document.body.innerText, "1注文の発注可能な単元数の上限を超えています", CompareMethod.Text)
        If pos > 0 Then '単元エラー
            aErr = "失敗(最大上限数量オーバー)"
            Exit Function
        End If

        msg = ""
        ' When several paragraphs carry the errormessage class, the last one wins.
        For Each para In document.getElementsByTagName("p")
            If para.className = "errormessage" Then
                msg = para.innerText
            End If
        Next

        ' Without the confirmation page the order did not pass validation, and the site's own
        ' message is used when one was found.
        pos = InStr(document.body.innerText, "立会外分売注文確認", CompareMethod.Text)
        If pos = 0 Then
            If msg <> "" Then
                aErr = "失敗(" & msg & ")"
            Else
                aErr = "失敗(注文条件エラー)"
            End If
            Exit Function
        End If

        ' In test mode the PIN is never entered and executeBtn is never pressed, so no order is
        ' sent.
        If m_option_Testmode = False Then

            '暗証番号入力
            Call InputData(document, "name", "pinNo", m_pin, idx)

            'executeBtnボタンクリック
            Call InputButtonClick(document, "name", "executeBtn", idx)

            If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then
                aErr = "失敗(IE TimeOut)"
                Exit Function
            End If
            Threading.Thread.Sleep(m_option_sleep)
            document = ObjIE_monex.Document

            ' Funds and PIN failures are matched by exact page text before the success text is
            ' looked for.
            pos = InStr(document.body.innerText, "買付余裕額を超過する可能性があるためお客様の注文を受け付けることはできません", CompareMethod.Text)
            If pos > 0 Then
                aErr = "失敗(資金不足)"
                Exit Function
            End If
            pos = InStr(document.body.innerText, "取引暗証番号エラー", CompareMethod.Text)
            If pos > 0 Then
                aErr = "失敗(暗証番号エラー)"
                Exit Function
            End If
            msg = ""
            For Each para In document.getElementsByTagName("p")
                If para.className = "errormessage" Then
                    msg = para.innerText
                End If
            Next

            ' Success is judged only by the acceptance text on the final page.
            pos = InStr(document.body.innerText, "ご注文を受け付けました", CompareMethod.Text)
            If pos = 0 Then
                If msg <> "" Then
                    aErr = "失敗(" & msg & ")"
                Else
                    aErr = "失敗(申込受付エラー)"
                End If
                Exit Function
            Else
                OrderTachiaigaibunbai = "成功"
                Exit Function
            End If
        End If

        OrderTachiaigaibunbai = "テスト成功"
        Exit Function

' Runtime errors land here after the first GoTo is set. The return value stays "", and clearing
' ObjIE_monex forces a fresh login next time.
Err_Renamed:
        Call PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message, Err.Description, aErr)
        On Error GoTo 0
        ObjIE_monex = Nothing
    End Function

    '立会外分売のすべてのpending取消
    Public Function OrderAllCancelTachiaigaibunbai(ByRef aErr As String) As Boolean

        ' Carries out no browser steps, so the result is always False.
        OrderAllCancelTachiaigaibunbai = False

    End Function

    ''' <summary>
    ''' Builds one CRLF-terminated line per 分売 order. For example, a 受付済 order for 100 shares gives
    ''' "銘柄,申込中,100株", and 500 of 1,000 filled gives "銘柄,部分約定,500/1000株". An empty result with aErr
    ''' "" means no such orders were listed.
    ''' </summary>
    Public Function GetTachiaigaibunbaiSubscribeStatus(ByRef aErr As String) As String

        Dim document As HTMLDocument

        On Error GoTo Err_Renamed
        GetTachiaigaibunbaiSubscribeStatus = ""

        timeout_flag = 0
        DebugPrint(" GetTachiaigaibunbaiSubscribeStatus R:001", "Log.txt")
        'IEが使用可能かチェック
        On Error Resume Next
        document = ObjIE_monex.Document
        If InStr(document.url, "monex.co.jp", CompareMethod.Text) = 0 Then
            ObjIE_monex = Nothing   'IEがモネックスでない場合
        End If
        On Error GoTo 0

        'IE未設定の場合はIEを起動しログインする
        On Error GoTo Err_Renamed
        ' Unlike the order method, a failed login here also sets aErr, to a timeout reason when
        ' timeout_flag was set and to a login error otherwise.
        If ObjIE_monex Is Nothing Or IsDBNull(ObjIE_monex) Then
            'ログイン
            Call Logout()
            If Not Login() Then

                If timeout_flag = 0 Then
                    Call Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。" & "接続リセットをお試しください", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, "")
                    aErr = "失敗(ログインエラー)"
                    GetTachiaigaibunbaiSubscribeStatus = ""
                    Exit Function
                Else
                    GetTachiaigaibunbaiSubscribeStatus = ""
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If
        End If

        DebugPrint(" GetTachiaigaibunbaiSubscribeStatus R:0011", "Log.txt")
        document = ObjIE_monex.Document

        Dim aTag As HTMLAnchorElement

        ' Reaches the order list in two clicks, stock trading and then 注文約定一覧, waiting after each.
        For Each aTag In document.getElementsByTagName("a")
            If InStr(aTag.innerHTML, "株式取引") <> 0 Then
                aTag.click()
                Exit For
            End If
        Next
        If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then
            GetTachiaigaibunbaiSubscribeStatus = ""
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        Threading.Thread.Sleep(m_option_sleep)
        document = ObjIE_monex.Document

        For Each aTag In document.getElementsByTagName("a")
            If InStr(aTag.innerText, "注文約定一覧") <> 0 Then
                aTag.click()
                Exit For
            End If
        Next
        If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then
            GetTachiaigaibunbaiSubscribeStatus = ""
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        Threading.Thread.Sleep(m_option_sleep)
        document = ObjIE_monex.Document

        DebugPrint(" GetTachiaigaibunbaiSubscribeStatus R:002", "Log.txt")
        Dim table As HTMLTable
        Dim iFoundTable As Integer
        iFoundTable = 0
        table = Nothing
        ' Exit For leaves table pointing at the match, so table is the order list once iFoundTable
        ' is 1.
        For Each table In document.getElementsByTagName("table")
            ' The wanted table is the one whose text, after trimx, begins with the six header
            ' characters "銘柄口座区分".
            If Left(trimx(table.innerText, 0), 6) = "銘柄口座区分" Then
                iFoundTable = 1
                Exit For
            End If
        Next
        If iFoundTable = 0 Then
            GetTachiaigaibunbaiSubscribeStatus = ""
            aErr = "失敗(注文約定一覧取得エラー)"
            Exit Function
        End If

        Dim i As Integer
        Dim tr As HTMLTableRow
        Dim td As HTMLTableCell
        Dim meigara As String
        Dim chumonKabusu As String
        Dim yakujoKabusu As String
        Dim status As String
        i = 0
        ' The scan ends at the "no stock orders" row. Otherwise i counts every row, header
        ' included, and only rows 2, 4, 6 and so on are read.
        For Each tr In table.getElementsByTagName("tr")
            'tr.innerTextの中に「投信買付はありません」「投信売却はありません」などいろいろなパターンがあった
            If InStr(tr.innerText, "株式注文はありません") > 0 Then
                Exit For
            End If

            i = i + 1   'カウントアップ

            If i > 1 And i Mod 2 = 0 Then   '2行目から2行おきにチェック

                '分売の処理
                td = tr.getElementsByTagName("td").item(2)    '売買区分
                '●売買区分→種類非表示 

                If cutoff(td.innerText, "", vbCrLf, 1, 0, 0) = "分売" Then

                    '銘柄情報
                    td = tr.getElementsByTagName("td").item(0)    '銘柄
                    meigara = cutoff(td.innerText, vbCrLf, " ", 1, 0, 0)

                    'ステータス
                    td = tr.getElementsByTagName("td").item(5)    'ステータス
                    status = cutoff(td.innerText, vbCrLf, "", 1, 0, 0) 'ステータス

                    '●●注文株数は「分売」の場合でも「1」ではないので注文株数を参照する必要あり

                    '注文株数
                    td = tr.getElementsByTagName("td").item(3)    '注文株数
                    ' Commas are removed so that "1,000" and "1000" compare equal in the string
                    ' test below.
                    chumonKabusu = Replace(cutoff(td.innerText, "", "株", 1, 0, 0), ",", "")

                    '約定株数
                    td = tr.getElementsByTagName("td").item(6)  '約定株数
                    yakujoKabusu = Replace(cutoff(td.innerText, "", "株", 1, 0, 0), ",", "")

                    ' Branch order matters. 受付済 is shown as 申込中 with the ordered count, any status
                    ' containing 取消済 is skipped, and 失効 is shown without a count. Only then do
                    ' equal counts mean fully filled, and unequal ones partly filled.
                    If status = "受付済" Then
                        status = "申込中"
                        GetTachiaigaibunbaiSubscribeStatus = GetTachiaigaibunbaiSubscribeStatus & meigara & "," & status & "," & chumonKabusu & "株" & vbCrLf
                    ElseIf InStr(status, "取消済") > 0 Then
                        '取消済の場合は表示しない
                    ElseIf status = "失効" Then
                        GetTachiaigaibunbaiSubscribeStatus = GetTachiaigaibunbaiSubscribeStatus & meigara & "," & status & vbCrLf
                    ElseIf chumonKabusu = yakujoKabusu Then
                        status = "約定済"
                        GetTachiaigaibunbaiSubscribeStatus = GetTachiaigaibunbaiSubscribeStatus & meigara & "," & status & "," & yakujoKabusu & "株" & vbCrLf
                    Else
                        status = "部分約定"
                        GetTachiaigaibunbaiSubscribeStatus = GetTachiaigaibunbaiSubscribeStatus & meigara & "," & status & "," & yakujoKabusu & "/" & chumonKabusu & "株" & vbCrLf
                    End If
                End If
            End If
        Next
        aErr = ""
        Exit Function

Err_Renamed:
        Call PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message, Err.Description, aErr)     ' エラー内容を表示する
        On Error GoTo 0
        ObjIE_monex = Nothing
    End Function

    ''' <summary>
    ''' Pads a one-character month or day with a leading zero. yymmdd(y, "3", "17") gives y &amp;
    ''' "0317"; longer values are kept unchanged.
    ''' </summary>
    Public Function yymmdd(y As String, m As String, d As String) As String
        If Len(m) = 1 Then m = "0" & m
        If Len(d) = 1 Then d = "0" & d

        yymmdd = y & m & d
    End Function

    Public Sub JumpOrderComplatePage()
        Dim State As Boolean

        On Error GoTo Err_Renamed
        ' Without a browser there is nothing to navigate, and every later error is ignored under
        ' Resume Next.
        If ObjIE_monex Is Nothing Or IsDBNull(ObjIE_monex) Then
            Exit Sub
        End If
        State = ObjIE_monex.Busy

        On Error Resume Next
        DebugPrint("JumpOrderComplatePage_monex R:000", "Log.txt")
        Dim PostData
        Dim Headers

        Dim URL_Monex As String
        URL_Monex = RESUTPHP_URL
        Headers = "Content-Type: application/x-www-form-urlencoded " & vbCrLf
        Dim sPostData As String
        ' The "" & prefix turns a Nothing URL into an empty string, because EscapeDataString
        ' rejects null. After escaping, the body is plain ASCII.
        sPostData = "company=monex&url=" & System.Uri.EscapeDataString("" & m_Shinyou_Url) & "&url2=" & System.Uri.EscapeDataString("" & m_Genbutsu_Url)
        PostData = System.Text.Encoding.ASCII.GetBytes(sPostData)
        ' The form body is posted only when RESUTPHP_URL equals RESUTPHP_URL_BASE; otherwise the
        ' same address is opened with headers alone. Flag 4 asks the browser not to read from its
        ' cache.
        If URL_Monex = RESUTPHP_URL_BASE Then
            Call ObjIE_monex.Navigate(URL_Monex, 4, Nothing, PostData, Headers)
        Else
            Call ObjIE_monex.Navigate(URL_Monex, 4, Nothing, Nothing, Headers)
        End If
        Call IE_Complete(ObjIE_monex, 0, 0)
        Threading.Thread.Sleep(m_option_sleep)

        DebugPrint("JumpOrderComplatePage_monex R:002", "Log.txt")

' Normal completion also falls through to this label.
Err_Renamed:

        On Error GoTo 0

    End Sub
    ''' <summary>
    ''' Acts only for the "IPO" kind. It clicks the link whose trimmed text is the
    ''' demand-declaration status page, waits a fixed second, then drops the browser so the next
    ''' call logs in again.
    ''' </summary>
    Public Sub JumpIPOPOConfirmationPage(ByVal a区分 As String)
        Dim document As HTMLDocument
        Dim Link As HTMLAnchorElement

        On Error Resume Next
        If a区分 <> "IPO" Then
            Exit Sub
        End If

        DebugPrint("JumpIPOPOConfirmationPage_monex R:000", "Log.txt")
        document = ObjIE_monex.Document

        For Each Link In document.getElementsByTagName("a")
            If Trim(Link.innerText) = "需要申告・購入申込状況" Then
                Link.click()
                Exit For
            End If
        Next
        Call IE_Complete(ObjIE_monex, 0, 0)
        Threading.Thread.Sleep(1000)

        On Error GoTo 0
        ObjIE_monex = Nothing

    End Sub


    ''' <summary>
    ''' The values stay in shared fields, and m_pin is what the order method types into pinNo.
    ''' </summary>
    Public Sub SetUserInfo(ByVal id As String, ByVal pass As String, ByVal pin As String)
        m_userid = id
        m_pass = pass
        m_pin = pin
    End Sub
End Class
