' Drives a browser session (SHDocVw and mshtml) through a brokerage web site to apply for
' off-floor distribution offers, to read back the status of those applications, and to post two
' stored URLs to a result page. Each ordering or inquiry routine first checks that the shared
' browser object still shows the site. If it does not, it logs out and logs in again, then clicks,
' fills and reads page elements by their visible text, names and class names. After every
' navigation the code waits with IE_CompleteM and a sleep, then re-reads Document, because the
' previous DOM belongs to the old page. Failures come back as an empty result plus aErr text of
' the form 失敗(reason).
Option Compare Text
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Threading
Imports SHDocVw
Imports mshtml
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core.DevToolsProtocol
Imports System.Web


Partial Public Class ClassSBIPC
    Inherits ClassBase
#Region "宣言"

    ''' <summary>
    ''' Shared, so every instance of the class sees the values last passed to SetUserInfo. m_pin is
    ''' typed into the order form's tr_pass field, so it must be set before ordering.
    ''' </summary>
    Protected Shared m_userid As String
    Protected Shared m_pass As String
    Protected Shared m_pin As String


    ''' <summary>
    ''' Only read here, where JumpOrderComplatePage form-encodes them into its post body; nothing
    ''' shown assigns them.
    ''' </summary>
    Protected Shared m_Genbutsu_Url As String
    Protected Shared m_Shinyou_Url As String
#End Region
#Region "立会外分売"

    ''' <summary>
    ''' Returns 成功 once the order-accepted page appears, and テスト成功 when test mode stops before the
    ''' final submit. It returns an empty string on any failure, with aErr holding the reason. a株数
    ''' is typed into the quantity field as is; unit errors are reported only through the site's
    ''' reply.
    ''' </summary>
    Public Function OrderTachiaigaibunbai(ByVal aCode As String, ByVal a株数 As Integer, ByRef aErr As String) As String

        On Error GoTo debugend

        OrderTachiaigaibunbai = ""
        ErrCD = 0
        aErr = ""
        DebugPrint("OrderTachiaigaibunbai R:000", "Log.txt")

        '=================================================
        '   初期値
        '=================================================

        Dim ObjHTMLDocument As mshtml.HTMLDocument

        'ログイン
        On Error Resume Next
        ' Errors are suppressed here so a closed or dead browser cannot abort the method. Any page
        ' outside the ETGate path drops the reference, which forces the logout and login below.
        ObjHTMLDocument = ObjIE_SBIPC.Document
        If InStr(ObjHTMLDocument.url, "sbisec.co.jp/ETGate/", CompareMethod.Text) = 0 Then
            ObjIE_SBIPC = Nothing
        End If
        On Error GoTo 0
        On Error GoTo debugend

        ' After a failed Login, ErrCD 0 is treated as a rejected login and shown to the user. A
        ' nonzero ErrCD is reported as a browser timeout instead.
        If ObjIE_SBIPC Is Nothing Or IsDBNull(ObjIE_SBIPC) Then
            Call Logout()
            If Login() = False Then
                If ErrCD = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical + CType(&H40000, MsgBoxStyle), "")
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

        '=================================================
        '   発注処理
        '=================================================
        Dim index, i, j, k As Integer
        Dim strSQL, aURL As String
        Dim wHTMLA As mshtml.HTMLAnchorElement
        Dim TR As mshtml.HTMLTableRow = Nothing
        Dim TH As mshtml.HTMLTableCell
        Dim TD As mshtml.HTMLTableCell
        Dim X_TH As Integer
        Dim X_TD As Integer
        Dim div As mshtml.HTMLDivElement
        Dim wHTMLTable As mshtml.HTMLTable
        Dim iitem As mshtml.HTMLDivElement

        '立会外（分売・トレード）
        ObjHTMLDocument = ObjIE_SBIPC.Document
        DebugPrint("OrderTachiaigaibunbai R:001", "Log.txt")

        Thread.Sleep(1000)

        anchorButtonClick(ObjHTMLDocument, "text", "立会外（分売・トレード）", index)
        ' A positive IE_CompleteM result is treated as a timeout throughout this file. Each wait
        ' is followed by a fixed sleep and a fresh Document read.
        If IE_CompleteM(ObjIE_SBIPC, "", 10, 10) > 0 Then
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        Thread.Sleep(1000)
        ObjHTMLDocument = ObjIE_SBIPC.Document

        '立会外分売はAnker表示
        X_TH = 0
        X_TD = 0
        k = 0
        For Each wHTMLA In ObjHTMLDocument.getElementsByTagName("a")
            If InStr(wHTMLA.outerHTML, "立会外分売のお取引はこちら") > 0 Then
                k = 1
                wHTMLA.click()
                If IE_CompleteM(ObjIE_SBIPC, "", 10, 10) > 0 Then
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If
                Thread.Sleep(1000)
                ObjHTMLDocument = ObjIE_SBIPC.Document
                Exit For
            End If
        Next
        If k = 0 Then
            '表形式
            For Each TH In ObjHTMLDocument.getElementsByTagName("th")
                ' Climbs four levels from the heading cell to its container. The container class
                ' marks the distribution section, so X_TD = 1 means that section exists. Any
                ' heading whose parenthesised text from cutoff equals aCode means the stock is
                ' listed but not yet open, so the method stops there.
                div = TH.parentElement.parentElement.parentElement.parentElement
                '取引所立会外分売のお取引
                If div.className = "mgt10 mainTbl02" Then
                    X_TD = 1
                End If
                If aCode = cutoff(TH.innerText, "（", "）", 1, 0, 0) Then
                    k = 1
                    '申込受付前
                    aErr = "失敗(申込受付前)"
                    Exit Function
                End If
            Next
            ' Distinguishes a page with no distribution section at all from one whose section
            ' lacks the requested code.
            If k = 0 Then
                If X_TD = 0 Then
                    aErr = "失敗(取扱中の銘柄なし)"
                    Exit Function
                Else
                    aErr = "失敗(指定銘柄の取扱なし)"
                    Exit Function
                End If
            End If
        End If

        '表から銘柄を探す
        wHTMLTable = Nothing
        ' Picks the offer table by its first six characters of text, which are the header label.
        For Each wHTMLTable In ObjHTMLDocument.getElementsByTagName("table")
            If Left(wHTMLTable.innerText, 6) = "銘柄受付開始" Then
                Exit For
            End If
        Next

        k = 0
        ' The row's code is the text cutoff takes between a line break and a space. A matching row
        ' with a 買付 link is clicked and the loop ends.
        For Each TR In wHTMLTable.getElementsByTagName("tr")
            If aCode = cutoff(TR.innerText, vbCrLf, " ", 1, 0, 0) Then
                For Each wHTMLA In TR.getElementsByTagName("a")
                    If wHTMLA.innerText = "買付" Then
                        k = 1
                        wHTMLA.click()
                        If IE_CompleteM(ObjIE_SBIPC, "", 10, 10) > 0 Then
                            aErr = "失敗(IE TimeOut)"
                            Exit Function
                        End If
                        Thread.Sleep(1000)
                        ObjHTMLDocument = ObjIE_SBIPC.Document
                        Exit For
                    End If
                Next
                If k = 1 Then
                    Exit For
                End If
                ' A matching row without a buy link is judged by its seventh cell (Item is
                ' zero-based): 予定 means applications have not opened yet, and anything else means
                ' they are closed.
                TD = TR.getElementsByTagName("td").Item(6)

                If TD.innerText = "予定" Then
                    '申込受付前
                    aErr = "失敗(申込受付前)"
                    Exit Function
                Else
                    aErr = "失敗(現在申込を受付ていません)"
                    Exit Function
                End If
            End If
        Next

        If k = 0 Then
            '銘柄なし
            aErr = "失敗(指定銘柄の取扱なし)"
            Exit Function
        End If

        '条件設定
        i = InStr(ObjHTMLDocument.body.innerText, "注文入力（立会外分売）", CompareMethod.Text)
        If i = 0 Then
            aErr = "失敗(申込画面遷移エラー)"
            Exit Function
        End If

        ' Fills quantity and PIN and presses the button named order, which should lead to the
        ' confirmation page.
        Call InputData(ObjHTMLDocument, "name", "suryo", a株数, index)
        Call InputData(ObjHTMLDocument, "name", "tr_pass", m_pin, index)
        Call InputButtonClick(ObjHTMLDocument, "name", "order", index)
        If IE_CompleteM(ObjIE_SBIPC, "", 10, 10) > 0 Then
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        Thread.Sleep(1000)
        ObjHTMLDocument = ObjIE_SBIPC.Document

        '銘柄確認後確認画面に飛ばない場合を想定
        i = InStr(ObjHTMLDocument.body.innerText, "売買単位が誤っております。単位株数をご確認ください", CompareMethod.Text)
        If 0 < i Then
            aErr = "失敗(単元エラー)"
            Exit Function
        End If
        i = InStr(ObjHTMLDocument.body.innerText, "取引パスワードが間違っています", CompareMethod.Text)
        If 0 < i Then
            aErr = "失敗(暗証番号エラー)"
            Exit Function
        End If
        i = InStr(ObjHTMLDocument.body.innerText, "買付余力が不足しております", CompareMethod.Text)
        If 0 < i Then
            aErr = "失敗(資金不足)"
            Exit Function
        End If
        i = InStr(ObjHTMLDocument.body.innerText, "申込み株数上限を超えています", CompareMethod.Text)
        If 0 < i Then
            aErr = "失敗(申込上限数量オーバー)"
            Exit Function
        End If

        Dim ErrMsg As String = ""
        ' Keeps overwriting ErrMsg, so the last cell with the error class wins.
        For Each TD In ObjHTMLDocument.getElementsByTagName("td")
            If TD.className = "mtext-err-e" Then
                ErrMsg = TD.innerText
            End If
        Next

        ' A missing confirmation title means the form was returned. The site's own error text is
        ' used when one was found.
        i = InStr(ObjHTMLDocument.body.innerText, "注文確認（立会外分売）", CompareMethod.Text)
        If i = 0 Then
            If ErrMsg <> "" Then
                aErr = "失敗(" & ErrMsg & ")"
                Exit Function
            End If
            '確認に飛ばない場合　入力エラーで返されている可能性
            aErr = "失敗(注文条件エラー)"
            Exit Function
        End If

        ' In test mode the method returns テスト成功 here without pressing the final button, so no
        ' order is placed.
        If m_option_Testmode = False Then
            '注文確定
            Call InputButtonClick(ObjHTMLDocument, "name", "order", index)
            If IE_CompleteM(ObjIE_SBIPC, "", 10, 10) > 0 Then
                aErr = "失敗(IE TimeOut)"
                Exit Function
            End If
            Thread.Sleep(1000)
            ObjHTMLDocument = ObjIE_SBIPC.Document

            ErrMsg = ""
            For Each TD In ObjHTMLDocument.getElementsByTagName("td")
                If TD.className = "mtext-err-e" Then
                    ErrMsg = TD.innerText
                End If
            Next
            i = InStr(ObjHTMLDocument.body.innerText, "ご注文を受け付けました", CompareMethod.Text)
            If i = 0 Then
                If ErrMsg <> "" Then
                    aErr = "失敗(" & ErrMsg & ")"
                    Exit Function
                End If
                aErr = "失敗(申込受付エラー)"
                Exit Function

            Else
                OrderTachiaigaibunbai = "成功"
                Exit Function
            End If
        End If
        OrderTachiaigaibunbai = "テスト成功"
        Exit Function
' Any runtime error lands here: the result is emptied, the error is logged, and the browser
' reference is dropped so the next call logs in again.
debugend:
        OrderTachiaigaibunbai = ""
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, last_message, Err.Description, aErr)
        On Error GoTo 0

        ObjIE_SBIPC = Nothing

    End Function

#End Region

#Region "立会外分売キャンセル"
    ' ＳＢＩでは立会外分売キャンセルがない！！！　多分
    Public Function OrderAllCancelTachiaigaibunbai(ByRef aErr As String) As Boolean

        ' Always returns False and leaves aErr untouched.
        OrderAllCancelTachiaigaibunbai = False
    End Function

#End Region


#Region "立会外分売照会"

    ''' <summary>
    ''' Returns one CRLF-terminated line per distribution order in the form name,status[,shares]. On
    ''' failure it returns an empty string with aErr set.
    ''' </summary>
    Public Function GetTachiaigaibunbaiSubscribeStatus(ByRef aErr As String) As String

        On Error GoTo debugend

        GetTachiaigaibunbaiSubscribeStatus = ""
        ErrCD = 0
        aErr = ""

        DebugPrint("GetTachiaigaibunbaiSubscribeStatus R:000", "Log.txt")

        '=================================================
        '   初期値
        '=================================================

        'ログイン
        Dim ObjHTMLDocument As mshtml.HTMLDocument

        On Error Resume Next
        ObjHTMLDocument = ObjIE_SBIPC.Document
        ' A looser check than the ordering method: any page whose lowercased URL contains the
        ' site's host keyword keeps the session.
        If InStr(LCase(ObjHTMLDocument.url), "sbisec", CompareMethod.Text) = 0 Then
            ObjIE_SBIPC = Nothing
        End If
        On Error GoTo 0
        On Error GoTo debugend

        If ObjIE_SBIPC Is Nothing Or IsDBNull(ObjIE_SBIPC) Then
            Call Logout()
            If Login() = False Then
                If ErrCD = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical + CType(&H40000, MsgBoxStyle), "")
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

        ObjHTMLDocument = ObjIE_SBIPC.Document

        DebugPrint("GetTachiaigaibunbaiSubscribeStatus R:001", "Log.txt")

        '=================================================
        '   照会処理
        '=================================================
        Dim k, j As Integer

        Dim 処理日付 As String = ""
        Dim 注文番号 As String
        Dim 銘柄名 As String = ""
        Dim 注文状況 As String = ""
        Dim 注文株数 As String = ""
        Dim 約定株数 As String = ""
        Dim KIDOU As Integer

        Dim wHTMLTable As mshtml.HTMLTable = Nothing

        Dim TR As mshtml.HTMLTableRow
        Dim TD0, TD1, TD2 As mshtml.HTMLTableCell

        Dim div As mshtml.HTMLDivElement = Nothing

        '直接照会処理に飛ばす
        ObjIE_SBIPC.Navigate("https://site2.sbisec.co.jp/ETGate/WPLETstT012Control/DefaultPID/DefaultAID?getFlg=on", 4)
        If IE_CompleteM(ObjIE_SBIPC, "", 10, 10) > 0 Then
            GetTachiaigaibunbaiSubscribeStatus = ""
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        Thread.Sleep(m_option_sleep)


        ObjHTMLDocument = ObjIE_SBIPC.Document

        '表形式
        k = 0
        ' The inquiry table is found from a div whose trimmed text is 注文番号, four levels up from
        ' it. If no such div exists, the result stays empty and aErr is cleared.
        For Each div In ObjHTMLDocument.getElementsByTagName("div")
            If trimx(div.innerText, 0) = "注文番号" Then
                k = 1
                wHTMLTable = div.parentElement.parentElement.parentElement.parentElement
                Exit For
            End If
        Next
        If k = 1 Then
            ' Rows 1 to 4 are headers. Each order is a block of rows starting at row_top, and the
            ' first cell's rowSpan gives the block height. For example, with row_top 5 and rowSpan
            ' 3, KIDOU is 7. Row 5 supplies status and name (cells 1 and 3), row 6 supplies date
            ' and ordered shares (cells 0 and 2), and row 7 supplies executed shares. With rowSpan
            ' 2, KIDOU is 6, row 6 triggers both branches, and executed shares stay blank.
            Dim row_top As Integer = 5
            j = 0

            For Each TR In wHTMLTable.getElementsByTagName("tr")
                j = j + 1
                If j > 4 Then
                    If j = row_top Then
                        TD0 = TR.getElementsByTagName("td").Item(0)
                        row_top = j
                        KIDOU = row_top + TD0.rowSpan - 1
                        TD2 = TR.getElementsByTagName("td").Item(1)
                        注文状況 = Trim(TD2.innerText)
                        TD2 = TR.getElementsByTagName("td").Item(3)
                        銘柄名 = cutoff(Trim(TD2.innerText), "  ", "  ", 1, 0, 0)
                    End If
                    If j = row_top + 1 Then
                        TD2 = TR.getElementsByTagName("td").Item(0)
                        処理日付 = TD2.innerText
                        TD2 = TR.getElementsByTagName("td").Item(2)
                        注文株数 = Replace(Trim(TD2.innerText), ",", "")
                    End If
                    ' Only three-row blocks carry an executed-share cell. Shorter blocks report
                    ' executed shares as empty.
                    If j = KIDOU Then
                        If KIDOU - row_top = 2 Then
                            '約定
                            TD2 = TR.getElementsByTagName("td").Item(2)
                            約定株数 = Replace(Trim(TD2.innerText), ",", "")
                        Else
                            約定株数 = ""
                        End If
                        ' Only blocks whose date cell contains 分売 are reported, and
                        ' cancelled-complete orders are skipped. Expired orders without a partial
                        ' fill become 失効, and pending orders become 申込中. Otherwise equal ordered
                        ' and executed counts give 約定済, for example name,約定済,100株. Unequal counts
                        ' give 部分約定 with executed/ordered.
                        If InStr(処理日付, "分売") = 0 Then
                        Else
                            If InStr(注文状況, "取消完") > 0 Then
                            Else
                                If InStr(注文状況, "失効") > 0 And InStr(注文状況, "一部約定") = 0 Then
                                    注文状況 = "失効"
                                    GetTachiaigaibunbaiSubscribeStatus = GetTachiaigaibunbaiSubscribeStatus & 銘柄名 & "," & 注文状況 & vbCrLf
                                ElseIf 注文状況 = "注文中" Then
                                    注文状況 = "申込中"
                                    ' The ordered-share text is passed to cutoff with a line-break
                                    ' end marker before it is appended.
                                    GetTachiaigaibunbaiSubscribeStatus = GetTachiaigaibunbaiSubscribeStatus & 銘柄名 & "," & 注文状況 & "," & cutoff(注文株数, "", vbCrLf, 1, 0, 0) & "株" & vbCrLf
                                Else
                                    If 注文株数 = 約定株数 Then
                                        注文状況 = "約定済"

                                        GetTachiaigaibunbaiSubscribeStatus = GetTachiaigaibunbaiSubscribeStatus & 銘柄名 & "," & 注文状況 & "," & 約定株数 & "株" & vbCrLf
                                    Else
                                        注文状況 = "部分約定"
                                        GetTachiaigaibunbaiSubscribeStatus = GetTachiaigaibunbaiSubscribeStatus & 銘柄名 & "," & 注文状況 & "," & 約定株数 & "/" & 注文株数 & "株" & vbCrLf
                                    End If
                                End If
                            End If
                        End If
                        ' Moves the block start to the row after KIDOU so the next order's first
                        ' row is recognised.
                        row_top = j + 1
                    End If
                End If
            Next
        End If
        ' Success can still mean an empty result, when no table or no distribution rows were
        ' found.
        aErr = ""

        Exit Function
debugend:
        GetTachiaigaibunbaiSubscribeStatus = ""
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, last_message, Err.Description, aErr)
        On Error GoTo 0

        ObjIE_SBIPC = Nothing

    End Function


#End Region


#Region "発注画面ジャンプ"

    ''' <summary>
    ''' Posts the stored URLs as a form to RESUTPHP_URL. Every error is ignored, and nothing is
    ''' returned to the caller.
    ''' </summary>
    Public Sub JumpOrderComplatePage()

        On Error GoTo debugend

        DebugPrint(Me.GetType.FullName, "Log.txt")

        If ObjIE_SBIPC Is Nothing Or IsDBNull(ObjIE_SBIPC) Then
            Exit Sub
        End If
        If ObjIE_SBIPC.Busy = True Then
        End If

        On Error Resume Next

        DebugPrint(Me.GetType.FullName, "Log.txt")

        Dim bindata, header As Object
        Dim aURL, URLParm As String

        aURL = RESUTPHP_URL
        ' The header string is passed to Navigate alongside the body, so the form is sent
        ' URL-encoded.
        header = "Content-Type: " & "application/x-www-form-urlencoded " & vbCrLf
        ' The form body carries a fixed company key and the two stored URLs. The URLs are
        ' form-encoded, so the body itself is plain ASCII.
        URLParm = "company=sbi&url=" & HttpUtility.UrlEncode(m_Shinyou_Url) & "&url2=" & HttpUtility.UrlEncode(m_Genbutsu_Url)

        bindata = System.Text.Encoding.ASCII.GetBytes(URLParm)

        ' The body is attached only when RESUTPHP_URL equals RESUTPHP_URL_BASE. Otherwise the page
        ' is opened with the header but no post data.
        If aURL = RESUTPHP_URL_BASE Then
            ObjIE_SBIPC.Navigate(aURL, 4, Nothing, bindata, header)
        Else
            ObjIE_SBIPC.Navigate(aURL, 4, Nothing, Nothing, header)
        End If
        ' The wait result is not acted on; the method continues either way.
        If IE_CompleteM(ObjIE_SBIPC, "", 10, 10) > 0 Then
        End If
        Thread.Sleep(m_option_sleep)

        DebugPrint("JumpOrderComplatePage_SBI R:002", "Log.txt")

debugend:
        On Error GoTo 0

    End Sub
#End Region

#Region "パスワード設定"

    ''' <summary>
    ''' Writes shared fields, so the change applies to every instance of the class.
    ''' </summary>
    Public Sub SetUserInfo(ByVal id As String, ByVal pass As String, ByVal pin As String)
        m_userid = id
        m_pass = pass
        m_pin = pin
    End Sub

#End Region
#Region "WEBp公開URL2項目"
    ''' <summary>
    ''' Removes every double quote and lowercases the rest. For example, "AbC" becomes abc.
    ''' </summary>
    Function Trimq(ByVal S As String) As String
        Dim i As Integer
        Trimq = LCase(Replace(S, Chr(34), "", , , CompareMethod.Text))
    End Function


#End Region

    ''' <summary>
    ''' Callback shape taking a window handle and a caller value, matching the Win32 child-window
    ''' enumeration callback.
    ''' </summary>
    Private Delegate Function D_EnumChildWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As IntPtr
End Class
