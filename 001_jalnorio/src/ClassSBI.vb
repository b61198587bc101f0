' Automates a shared Internet Explorer COM instance, ObjIE_SBI, through the broker's mobile site
' to log in, enter new orders, close positions, read holdings, cancel open orders and post the
' order-list addresses to a results page. Login fills the login form from the shared credentials
' stored by SetUserInfo, or from temporary ones, and leaves a failure code in ErrCD that
' OrderEntry, OrderExit, GetPositionList and OrderAllCancel turn into status text. Those four
' first test the current page; when the browser has left the site or lacks the backup-site link,
' they quit it, then call Logout and Login to build a fresh session. Each step waits with
' IE_CompleteL or IE_CompleteM, sleeps m_option_sleep, and judges the outcome by searching the
' page body for fixed Japanese messages. A successful Login and the normal exits of OrderEntry and
' OrderExit set m_Shinyou_Url and m_Genbutsu_Url, which JumpOrderComplatePage later posts.
Option Compare Text
Option Strict Off

Public Class ClassSBI
    Inherits ClassBase

    ''' <summary>
    ''' Binds the ANSI entry point of the WinINet call that removes one URL from the local cache,
    ''' taking the address as a String and returning an unsigned result.
    ''' </summary>
    Private Declare Function DeleteUrlCacheEntry Lib "wininet.dll" Alias "DeleteUrlCacheEntryA" (ByVal lpszUrlName As String) As UInteger

    ''' <summary>
    ''' These credentials are Shared, so a SetUserInfo call on any instance changes what every
    ''' instance uses. Login types m_userid and m_pass into the login form and falls back to the
    ''' temporary globals when they are empty; m_pin is typed into any Password box found on order
    ''' and cancel pages.
    ''' </summary>
    Protected Shared m_userid As String = "" 'ユーザーID
    Protected Shared m_pass As String = "" 'パスワード
    Protected Shared m_pin As String = "" 'PIN
    ''' <summary>
    ''' Marker text that IE_CompleteL waits for on a fully loaded page. Login, the OrderEntry entry
    ''' pages, GetPositionList and OrderAllCancel wait on it, while the other waits use IE_CompleteM
    ''' with an empty marker.
    ''' </summary>
    Private Const 確認文 As String = "金融商品取引法に係る表示"

    ''' <summary>
    ''' Result code of the last Login or Logout: 0 none, 1 timeout, 2 page display failure, 3 bad or
    ''' missing credentials or a missing login field, 4 an unconfirmed notice, 9 a system error.
    ''' Logout also uses 1 for a failed logout wait. The order, list and cancel methods read it
    ''' right after a failed Login to build their status text, so nothing may reset it between that
    ''' call and the check.
    ''' </summary>
    Private ErrCD As Integer
    ''' <summary>
    ''' Scratch flag with two uses. The page test at the start of the order, list and cancel methods
    ''' sets it to 1 and clears it when the backup-site link is found. RadioClick and SelectItem are
    ''' also given it, and a 1 read after SelectItem counts as a failed selection. Because it is an
    ''' instance field, each use must set it fresh before reading.
    ''' </summary>
    Private errsw As Integer

    Protected Shared mess As String = ""
    ''' <summary>
    ''' Both addresses are set to the same order-list page by a successful Login and at the normal
    ''' exits of OrderEntry and OrderExit. JumpOrderComplatePage posts them as url2 and url. Paths
    ''' that leave through Return keep the previous values.
    ''' </summary>
    Protected Shared m_Genbutsu_Url As String = "" '現物約定照会ページURL
    Protected Shared m_Shinyou_Url As String = "" '信用約定照会ページURL


    ''' <summary>
    ''' Returns True once a FormEdge has been constructed; the result does not depend on the form
    ''' and no reference to it is kept.
    ''' </summary>
    Public Function LoginE() As Boolean
        Dim EL = New FormEdge()
        LoginE = True
    End Function

    ''' <summary>
    ''' Logs in only when no usable browser instance exists. With a live ObjIE_SBI the method skips
    ''' the whole login block and returns True through L0, so an existing session is reused as is.
    ''' Otherwise it creates the browser, opens the login page, fills user name and password, clicks
    ''' Login, and decides success by the 取引／株価照会 text on the result page. Most failures set ErrCD,
    ''' show a message, clear temporary login info through ClearTmpLogininfo and drop ObjIE_SBI, so
    ''' the next caller starts over.
    ''' </summary>
    Public Function Login() As Boolean

        ' A runtime error outside the Resume Next sections lands at L1. L1 reports a system error,
        ' sets ErrCD 9 and drops the browser.
        On Error GoTo L1

        DebugPrint(Me.GetType.FullName, "Log.txt")

        ErrCD = 0

        Login = False

        DebugPrint("Login   R:000", "Log.txt")

        ' The values from the settings screen are copied to the g_sbi_ globals before
        ' CheckLogininfo runs, so that check sees them. When it fails, g_is_exec is cleared, ErrCD
        ' becomes 3 and False is returned without touching the browser or showing a message here.
        g_sbi_username = m_userid '設定画面で入力されたなら推測する必要は無い
        g_sbi_password = m_pass '設定画面で入力されたなら推測する必要は無い
        g_sbi_pincode = m_pin '設定画面で入力されたなら推測する必要は無い


        If Not CheckLogininfo("SBI") Then
            g_is_exec = False
            ErrCD = 3
            Return False
        End If

        DebugPrint("Login   R:001", "Log.txt")

        ' Set early because the reuse path jumps past the creation block straight to L0 and must
        ' return True.
        Login = True

        'IEオブジェクト作成、ログインページに遷移

        On Error Resume Next

        ' A closed or broken instance can raise when Document is read, and the error is ignored.
        ' An instance whose Document is Nothing is dropped so the block below builds a new one.
        If IsNothing(ObjIE_SBI.Document) Then
            ObjIE_SBI = Nothing
        End If

        On Error GoTo L1

        DebugPrint("Login   R:001-1", "Log.txt")

        ' Only this block performs a real login. An instance that passed the test above is reused
        ' without any check that its session is still open.
        If ObjIE_SBI Is Nothing Or IsDBNull(ObjIE_SBI) Then

            DebugPrint("Login   R:001-2", "Log.txt")

            On Error Resume Next
            ' Errors from CreateObject are suppressed so the test below decides. That branch sets
            ' ErrCD 9, calls Excelを手前に設定 and asks the user to reset the connection.
            ObjIE_SBI = CreateObject("InternetExplorer.application")

            If IsDBNull(ObjIE_SBI) Then
                ObjIE_SBI = Nothing
                ErrCD = 9
                Login = False
                Excelを手前に設定()
                DebugMsgBox("ログインでCreateObject(""InternetExplorer.application"")に失敗しました。接続リセットをお試しください。", 262160, "")
                Return False
            End If

            On Error GoTo L1

            ' Visibility follows the m_option_ieview setting; the login steps are the same either
            ' way.
            ObjIE_SBI.Visible = m_option_ieview 'IEを表示するなら

            DebugPrint("Login   R:001-3", "Log.txt")

            'SBI証券　ログインページへ遷移
            ObjIE_SBI.Navigate("https://k.sbisec.co.jp/bsite/visitor/top.do", 4)

            ' IE_CompleteL results are read as 1 = timeout and 2 = display failure; any other
            ' value lets the login go on. The timeout branch quits the browser before dropping it,
            ' while the failure branch only drops the reference.
            Select Case IE_CompleteL(ObjIE_SBI, 確認文, 10, 10000)
                Case 1
                    DebugPrint("Login   R:001-4", "Log.txt")

                    DebugMsgBox("ログイン画面表示でタイムアウトが発生しました。", 262160, "")
                    Call ClearTmpLogininfo("SBI")

                    ObjIE_SBI.Quit()
                    ObjIE_SBI = Nothing
                    ' Logout resets ErrCD to 0, so the timeout code must be assigned after this
                    ' call and not before. With ObjIE_SBI already Nothing, Logout does nothing
                    ' else here.
                    Logout() '呼出側のLogoutコールは不要になった
                    ErrCD = 1
                    Return False
                Case 2
                    DebugPrint("Login   R:001-5", "Log.txt")

                    DebugMsgBox("ログイン画面の表示に失敗しました。", 262160, "")

                    ErrCD = 2
                    Call ClearTmpLogininfo("SBI")

                    ' The display-failure branch drops the reference without Quit, unlike the
                    ' timeout branch above.
                    ObjIE_SBI = Nothing
                    Return False
            End Select
            ' Pauses for m_option_sleep milliseconds after the page reports complete, before the
            ' form is read.
            Threading.Thread.Sleep(m_option_sleep)


            Dim tmp_html As MSHTML.HTMLDocument
            Dim tmp_InputElement As MSHTML.HTMLInputElement
            Dim tmp_i As Integer

            'ログイン処理開始!
            'ユーザーID/ログインパスワードを入力してログインボタンをクリック

            tmp_html = ObjIE_SBI.Document

            DebugPrint("Login   R:002", "Log.txt")

            ' TagWait looks for an input whose name is UserName. When it never appears, ErrCD 3 is
            ' returned with the browser left open and no message shown.
            If Not TagWait(tmp_html, "input", "name=UserName", 3000) Then
                DebugPrint("Login   R:002-1", "Log.txt")
                ErrCD = 3
                Return False
            End If

            DebugPrint("Login   R:003", "Log.txt")
            ' The stored ID and password are typed first. The two checks below overwrite either
            ' box with the temporary values when the stored one is empty. Example: m_userid ""
            ' with m_pass set sends the temporary user name together with the stored password.
            tmp_InputElement = tmp_html.all.item("UserName")
            tmp_InputElement.value = m_userid

            tmp_InputElement = tmp_html.all.item("Password")
            tmp_InputElement.value = m_pass

            '登録したID/パスがなければ一時入力のものを使う
            If IsNothing(m_userid) Or m_userid = "" Then
                tmp_InputElement = tmp_html.all.item("UserName")
                tmp_InputElement.value = g_sbi_tmp_username
            End If
            If IsNothing(m_pass) Or m_pass = "" Then
                tmp_InputElement = tmp_html.all.item("Password")
                tmp_InputElement.value = g_sbi_tmp_password
            End If

            Threading.Thread.Sleep(m_option_sleep)

            DebugPrint("Login   R:004", "Log.txt")

            ' The element named Login is clicked, and the result page is awaited with the same
            ' marker and limits as the login page. Here both timeout and failure drop the
            ' reference without Quit.
            tmp_InputElement = tmp_html.all.item("Login")
            tmp_InputElement.click()

            Select Case IE_CompleteL(ObjIE_SBI, 確認文, 10, 10000)
                Case 1
                    DebugPrint("Login R:004-1", "Log.txt")
                    DebugMsgBox("ログイン処理でタイムアウトが発生しました。", 262160, "")

                    ErrCD = 1
                    Call ClearTmpLogininfo("SBI")

                    ObjIE_SBI = Nothing

                    Return False
                Case 2
                    DebugPrint("Login R:004-2", "Log.txt")
                    DebugMsgBox("ログイン処理に失敗しました｡", 262160, "")

                    ErrCD = 2
                    Call ClearTmpLogininfo("SBI")

                    ObjIE_SBI = Nothing

                    Return False
            End Select

            Threading.Thread.Sleep(m_option_sleep)

            ' An unconfirmed notice only sets ErrCD 4 and shows a message. The login is still
            ' judged by the 取引／株価照会 test below, which replaces the code with 3 or 2 when that text
            ' is missing.
            If InStr(tmp_html.body.outerHTML, "未確認の重要なお知らせがあります", CompareMethod.Text) Then
                DebugPrint("Login R:004-3", "Log.txt")

                ErrCD = 4 ' 未確認の重要なお知らせあり
                DebugMsgBox("未確認の重要なお知らせがあるため正常にログインできませんでした。" & vbCrLf & _
                "手動でログインし、重要なお知らせをご確認下さい。", 262160, "")
            End If

            DebugPrint("Login   R:005", "Log.txt")

            ' 取引／株価照会 on the result page is the success test. On success both order-list addresses
            ' are set and control goes to L0. Otherwise the error text chooses between ErrCD 3 and
            ' 2, temporary login info is cleared, and the reference is dropped without Quit.
            tmp_i = InStr(tmp_html.body.outerHTML, "取引／株価照会", CompareMethod.Text)
            If tmp_i Then
                DebugPrint("Login   R:005-1", "Log.txt")

                Login = True

                m_Shinyou_Url = "https://k.sbisec.co.jp/bsite/member/stock/orderList.do?cayen.comboOff=1"
                m_Genbutsu_Url = "https://k.sbisec.co.jp/bsite/member/stock/orderList.do?cayen.comboOff=1"

                GoTo L0
            Else
                DebugPrint("Login   R:006", "Log.txt")
                Excelを手前に設定()
                If InStr(tmp_html.body.outerHTML, "ユーザーネーム又はパスワードが違います", CompareMethod.Text) Then
                    DebugPrint("Login   R:006-1", "Log.txt")

                    ErrCD = 3
                    DebugMsgBox("ユーザーネーム又はパスワードが違います", 262160, "")
                Else
                    DebugPrint("Login   R:006-2", "Log.txt")

                    ErrCD = 2
                    DebugMsgBox("ログインに失敗しました｡", 262160, "")
                End If
                Call ClearTmpLogininfo("SBI")
                ObjIE_SBI = Nothing
                Login = False
                Return False
            End If
        End If

        ' Reached only when an existing instance was reused; it falls through into L0.
        DebugPrint("Login   R:006-3", "Log.txt")

L0:
        DebugPrint("Login   R:007", "Log.txt")

        Login = True
        Exit Function

' Error handler for the whole method. Error handling is switched off first, so a failure inside
' the handler is raised to the caller instead of jumping back here.
L1:
        On Error GoTo 0
        DebugPrint("Login   R:008", "Log.txt")

        DebugMsgBox("ログイン処理でシステムエラーが発生しました｡", 262160, "")
        Call ClearTmpLogininfo("SBI")

        ErrCD = 9
        Login = False
        ObjIE_SBI = Nothing
        Exit Function

    End Function

    ''' <summary>
    ''' Leaves the site through the logout address, waits, quits the browser and clears ObjIE_SBI,
    ''' ignoring errors inside. When the wait reports a problem, ErrCD becomes 1 and the method
    ''' exits with the instance still set and not quit. The order, list and cancel methods call it
    ''' only after ObjIE_SBI has become Nothing, so in those paths it only resets ErrCD and the
    ''' reference.
    ''' </summary>
    Public Sub Logout()

        DebugPrint(Me.GetType.FullName, "Log.txt")

        ErrCD = 0

        ' Only a real object reference passes; Nothing and a DBNull value both skip the logout
        ' navigation.
        If Not (ObjIE_SBI Is Nothing) And Not IsNothing(ObjIE_SBI) And Not IsDBNull(ObjIE_SBI) Then

            'ログアウトが必須となっているため、明示的に行う

            On Error Resume Next

            ObjIE_SBI.Navigate("https://sec-sso.click-sec.com/loginweb/sso-logout", 4)

            ' Any positive IE_CompleteM result counts as failure; zero lets the quit go ahead.
            Select Case IE_CompleteM(ObjIE_SBI, "", 10, 10)
                Case Is > 0
                    ErrCD = 1
                    Exit Sub
            End Select
            Threading.Thread.Sleep(m_option_sleep)

            ObjIE_SBI.Quit()
            Threading.Thread.Sleep(m_option_sleep)

            On Error GoTo 0
        End If

        ' Cleared on every path that reaches the end, including a run with no instance.
        ObjIE_SBI = Nothing

    End Sub

    ''' <summary>
    ''' Enters one new order. For margin kinds the sign of aNum picks the side: negative sells, zero
    ''' or positive buys. Its absolute value is the quantity, and cash kinds accept buys only. For
    ''' stop orders aValue is the trigger price and a逆指値発動後指値 the price after triggering, with zero
    ''' meaning market. Returns 1 on acceptance or a test-mode stop, 0 for a rejected or unsupported
    ''' order, -1 for input errors such as an unknown market or stock, and -2 for login, connection,
    ''' timeout and some account conditions. out状態 carries the reason.
    ''' </summary>
    Public Function OrderEntry(ByVal aCode As String, _
                                ByVal aMarket As String, _
                                ByVal aNum As Integer, _
                                ByVal a執行 As String, _
                                ByVal aValue As Double, _
                                ByVal a取引区分 As String, _
                                ByVal a逆指値発動後指値 As Double, _
                                ByVal a注文期限 As String, _
                                ByVal a口座 As String, _
                                ByRef out状態 As String) As Integer

        ' In this method L1 is the normal exit and L2 the error exit. L2 reports through
        ' PutErrorMessage and returns -2 without the address update done at L1.
        On Error GoTo L2

        DebugPrint(Me.GetType.FullName, "Log.txt")

        ErrCD = 0

        ' Starts at 0 so a path that leaves without setting a result reports failure.
        OrderEntry = 0 '失敗

        Dim tmp_html As MSHTML.HTMLDocument
        Dim tmp_InputElement As MSHTML.HTMLInputElement
        Dim tmp_a As Object

        Dim tmp_New As MSHTML.HTMLSelectElement
        Dim tmp_NewElement As MSHTML.HTMLOptionElement
        Dim tmp_i As Integer

        Dim tmp_Market As String

        Dim HTMLDiv As MSHTML.HTMLDivElement
        Dim tmp_divid As String

        Dim is確認画面あり As Boolean

        'タイムアウト等があったときは、IEに戻ってやり直し

        On Error Resume Next
        tmp_html = ObjIE_SBI.Document
        ' A document outside sbisec.co.jp/bsite/ discards the instance, and the block below
        ' re-creates it through Logout and Login. Errors are ignored because a closed IE instance
        ' can raise when Document is read.
        If InStr(tmp_html.url, "sbisec.co.jp/bsite/", CompareMethod.Text) = 0 Then
            ObjIE_SBI.Quit()
            ObjIE_SBI = Nothing
        Else
            ' errsw starts at 1 and is cleared only when a link's HTML contains the backup-site
            ' text; without such a link the instance is quit so the login below starts fresh. The
            ' loop does not stop at the first match, so every matching link is clicked.
            errsw = 1
            For Each tmp_a In tmp_html.getElementsByTagName("a")
                ' Both sides are lowercased and converted to narrow characters, and quotes are
                ' stripped from the link HTML. This lets the full-width space in the search text
                ' match a half-width one and makes attribute quoting irrelevant.
                If InStr(StrConv(Replace(LCase(tmp_a.outerHTML), """", ""), vbNarrow), StrConv(LCase("SBI証券　バックアップサイト"), vbNarrow), CompareMethod.Text) > 0 Then
                    errsw = 0
                    tmp_a.click()
                End If
            Next

            If errsw = 1 Then
                ObjIE_SBI.Quit()
                ObjIE_SBI = Nothing
            Else
                ' After the click, a nonzero IE_CompleteM result for the 取引／株価照会 marker also
                ' discards the instance; only a zero result keeps it.
                If IE_CompleteM(ObjIE_SBI, "取引／株価照会", 10, 2000) Then '何もページがないとアボートになるときがあるのと、Quitしてから開くと時間がかかるので、応急処置
                    ObjIE_SBI.Quit()
                    ObjIE_SBI = Nothing
                End If
            End If
        End If
        On Error GoTo 0

        On Error GoTo L2

        ' A dropped or never-created instance triggers a fresh session. Logout here only resets
        ' ErrCD, and Login then sets the code that picks the status text; any other code leaves
        ' out状態 unchanged. The method returns -2 through L1.
        If ObjIE_SBI Is Nothing Or IsDBNull(ObjIE_SBI) Then
            Logout() '呼出側のLogoutコールは不要になった

            If Not Login() Then '呼出側のLoginコールは不要になった
                If (ErrCD = 1) Then
                    out状態 = "ログイン失敗(IE TimeOut)"
                ElseIf (ErrCD = 2) Then
                    out状態 = "ログイン失敗(画面表示エラー)"
                ElseIf ErrCD = 3 Then
                    out状態 = "ログイン失敗(ID/PW不正)"
                ElseIf ErrCD = 4 Then
                    out状態 = "ログイン失敗(未確認のお知せ)"
                ElseIf ErrCD = 9 Then
                    out状態 = "ログイン失敗(システムエラー)"
                End If
                OrderEntry = -2
                GoTo L1
            End If
        End If

        ' Read again because the block above may have replaced the browser with a new instance.
        tmp_html = ObjIE_SBI.Document

        DebugPrint("OrderEntry   R:D000", "Log.txt")

        ' ConvMarketCode, Conv取引区分 and Conv執行条件 normalise the inputs before use. The Select blocks
        ' below compare against the normalised values, such as "t", "制度" or "成行".
        aMarket = ConvMarketCode(aMarket)
        a取引区分 = Conv取引区分(a取引区分)
        a執行 = Conv執行条件(a執行, True)
        If IsNothing(aValue) Or IsDBNull(aValue) Then
            aValue = 0
        End If

        tmp_Market = ""
        ' Maps the market code to the query value: "t" and "q" both give TKY, and an empty code
        ' leaves the market parameter empty. Example: "Q" lowercases to "q" and becomes TKY.
        ' Anything else calls Excelを手前に設定 and returns -1 through L1.
        Select Case LCase(aMarket)
            Case "t"
                tmp_Market = "TKY"
            Case "q"
                tmp_Market = "TKY"
            Case "o"
                tmp_Market = "OSK"
            Case "n"
                tmp_Market = "NGY"
            Case "f"
                tmp_Market = "FKO"
            Case "s"
                tmp_Market = "SPR"
            Case ""
                tmp_Market = ""
            Case Else
                OrderEntry = -1
                Excelを手前に設定()
                out状態 = "失敗(取引市場が不正です)"
                GoTo L1
        End Select

        ' "処理中" remains the status only when no later branch overwrites it, for example when an
        ' error reaches L2 and the status is handed to PutErrorMessage.
        out状態 = "処理中"

        DebugPrint("OrderEntry   R:D001", "Log.txt")

        On Error Resume Next
        ' Document is read under Resume Next. A Nothing document returns -2 with a message asking
        ' for a connection reset.
        If IsNothing(ObjIE_SBI.Document) Then
            out状態 = "失敗(接続エラー)"
            OrderEntry = -2
            Excelを手前に設定()
            DebugMsgBox("エラーが発生しました。接続リセットをお試しください", 262160, "")
            GoTo L1
        End If
        On Error GoTo L2

        DebugPrint("OrderEntry   R:D002", "Log.txt")

        ' Margin kinds open the margin sell page for a negative aNum and the margin buy page
        ' otherwise, so a zero quantity goes to the buy page. An 執行 containing 逆指 adds the
        ' stop-order flag to the query. 現物 allows buys only, and any other kind returns 0.
        Select Case a取引区分
            Case "制度", "無期限", "日計り", "1日"
                If aNum < 0 Then
                    DebugPrint("OrderEntry   R:D003", "Log.txt")
                    If InStr(a執行, "逆指", CompareMethod.Text) Then
                        ' The stock code and mapped market are passed as query parameters, so the
                        ' page opens with the stock already chosen.
                        ObjIE_SBI.Navigate("https://k.sbisec.co.jp/bsite/member/margin/sellOrderEntry.do?ipm_product_code=" & aCode & "&market=" & tmp_Market & "&cayen.isStopOrder=true", 4)
                    Else
                        ObjIE_SBI.Navigate("https://k.sbisec.co.jp/bsite/member/margin/sellOrderEntry.do?ipm_product_code=" & aCode & "&market=" & tmp_Market, 4)
                    End If
                    ' A timeout or display failure returns -2 through Return, which skips L1: no
                    ' final pause is taken and the order-list addresses are not refreshed.
                    Select Case IE_CompleteL(ObjIE_SBI, 確認文, 10, 10000)
                        Case 1
                            DebugPrint("OrderEntry R:003-1", "Log.txt")
                            DebugMsgBox("信用売り画面表示でタイムアウトが発生しました。", 262160, "")
                            OrderEntry = -2
                            out状態 = "失敗(信用売り画面表示でタイムアウト発生)"
                            Return OrderEntry
                        Case 2
                            DebugPrint("OrderEntry R:003-2 ", "Log.txt")
                            DebugMsgBox("信用売り画面表示処理に失敗しました｡", 262160, "")
                            OrderEntry = -2
                            out状態 = "失敗(信用売り画面表示)"
                            Return OrderEntry
                    End Select
                    Threading.Thread.Sleep(m_option_sleep)

                Else
                    'ログイン状態から信用買い画面へ遷移
                    DebugPrint("OrderEntry   R:D004", "Log.txt")
                    If InStr(a執行, "逆指", CompareMethod.Text) Then
                        ObjIE_SBI.Navigate("https://k.sbisec.co.jp/bsite/member/margin/buyOrderEntry.do?ipm_product_code=" & aCode & "&market=" & tmp_Market & "&cayen.isStopOrder=true", 4)
                    Else
                        ObjIE_SBI.Navigate("https://k.sbisec.co.jp/bsite/member/margin/buyOrderEntry.do?ipm_product_code=" & aCode & "&market=" & tmp_Market, 4)
                    End If
                    Select Case IE_CompleteL(ObjIE_SBI, 確認文, 10, 10000)
                        Case 1
                            DebugPrint("OrderEntry R:004-1 ", "Log.txt")
                            DebugMsgBox("信用買い画面表示でタイムアウトが発生しました。", 262160, "")
                            OrderEntry = -2
                            out状態 = "失敗(信用買い画面表示でタイムアウト発生)"
                            Return OrderEntry
                        Case 2
                            DebugPrint("OrderEntry R:004-2", "Log.txt")
                            DebugMsgBox("信用買い画面表示処理に失敗しました｡", 262160, "")
                            OrderEntry = -2
                            out状態 = "失敗(信用買い画面表示)"
                            Return OrderEntry
                    End Select
                    Threading.Thread.Sleep(m_option_sleep)

                End If

                DebugPrint("OrderEntry   R:D005", "Log.txt")
                '買い注文、売り注文
                On Error Resume Next
                ' The flag records whether payment_limit already holds, or can be set to, a value
                ' matching 取引区分; it must be True before the tradeRule box is checked. Lookups run
                ' under Resume Next, so a missing element leaves tmp_InputElement unchanged.
                is確認画面あり = False

                tmp_InputElement = tmp_html.getElementsByName("payment_limit").item(0)
                If tmp_InputElement Is Nothing Then
                    DebugPrint("OrderEntry R:D005-2", "Log.txt")

                Else
                    DebugPrint("OrderEntry R:D005-2-1", "Log.txt")

                    DebugPrint("OrderEntry R:D005-2-1 input_element=" & tmp_InputElement.toString(), "Log.txt")
                    DebugPrint("OrderEntry R:D005-2-1 input_element.value=" & tmp_InputElement.value.ToString(), "Log.txt")

                    If IsError(tmp_InputElement.value) Then
                        DebugPrint("OrderEntry R:D005-2-1-2", "Log.txt")
                    Else
                        ' The current value is accepted when 制度 pairs with "6", 無期限 with "9", and
                        ' 日計り or 1日 with "D". Any other readable value fails at once with 0 and
                        ' "で発注NG" in the status, without searching the options.
                        If a取引区分 = "制度" And tmp_InputElement.value = "6" Then
                            DebugPrint("OrderEntry R:D005-2-2", "Log.txt")
                            is確認画面あり = True
                        ElseIf a取引区分 = "無期限" And tmp_InputElement.value = "9" Then
                            DebugPrint("OrderEntry R:D005-2-3", "Log.txt")
                            is確認画面あり = True
                        ElseIf (a取引区分 = "日計り" Or a取引区分 = "1日") And tmp_InputElement.value = "D" Then
                            DebugPrint("OrderEntry R:D005-2-4", "Log.txt")
                            is確認画面あり = True
                        Else
                            OrderEntry = 0
                            DebugPrint("OrderEntry R:D005-1 input_element.value=" & tmp_InputElement.value, "Log.txt")
                            out状態 = "失敗(" & a取引区分 & "で発注NG)"
                            GoTo L1
                        End If
                    End If
                End If

                DebugPrint("OrderEntry   R:D006", "Log.txt")

                ' Reached with the flag False when payment_limit is missing, which fails just
                ' below, or when its value reads as an error; the option list is then searched for
                ' a usable value.
                If is確認画面あり = False Then

                    Dim tmp_New_i As Integer
                    Dim tmp_New_max As Integer

                    tmp_New = tmp_html.getElementsByName("payment_limit").item(0)
                    If tmp_New Is Nothing Then
                        OrderEntry = 0
                        out状態 = "失敗(指定できない取引区分→" & a取引区分 & ")"
                        GoTo L1
                    End If
                    DebugPrint("OrderEntry R:D006-0", "Log.txt")

                    ' Index of the last option. The loop sets the select to the first option in
                    ' document order that fits: "6" for 制度, "9" or "B" for 無期限, "D" or "E" for 日計り
                    ' and 1日. Example: with options "E" then "D", 1日 selects "E". The direct check
                    ' above accepts only "6", "9" or "D", so "B" and "E" are used only through
                    ' this loop.
                    tmp_New_max = tmp_New.getElementsByTagName("option").length - 1
                    DebugPrint("OrderEntry R:D006-0-1 tmp_max=" & tmp_New_max, "Log.txt")

                    For tmp_New_i = 0 To tmp_New_max

                        tmp_NewElement = tmp_New.getElementsByTagName("option").item(tmp_New_i)

                        If tmp_NewElement Is Nothing Then
                            DebugPrint("OrderEntry R:D006-0-2 tmp_i=" & tmp_New_i, "Log.txt")

                        Else
                            If IsError(tmp_NewElement.value) Then
                                DebugPrint("OrderEntry R:D006-0-3", "Log.txt")

                            Else
                                If a取引区分 = "制度" Then
                                    If tmp_NewElement.value = "6" Then
                                        tmp_New.value = "6"
                                        is確認画面あり = True
                                        Exit For
                                    Else
                                        DebugPrint("OrderEntry R:D006-1 option_element.value=" & tmp_NewElement.value, "Log.txt")
                                    End If
                                End If
                                If a取引区分 = "無期限" Then
                                    If tmp_NewElement.value = "9" Then
                                        tmp_New.value = "9"
                                        is確認画面あり = True
                                        Exit For
                                    ElseIf tmp_NewElement.value = "B" Then
                                        tmp_New.value = "B"
                                        is確認画面あり = True
                                        Exit For
                                    Else
                                        DebugPrint("OrderEntry R:D006-2 option_element.value=" & tmp_NewElement.value, "Log.txt")
                                    End If
                                End If
                                If a取引区分 = "日計り" Or a取引区分 = "1日" Then
                                    If tmp_NewElement.value = "D" Then
                                        tmp_New.value = "D"
                                        is確認画面あり = True
                                        Exit For
                                    ElseIf tmp_NewElement.value = "E" Then
                                        tmp_New.value = "E"
                                        is確認画面あり = True
                                        Exit For
                                    Else
                                        DebugPrint("OrderEntry R:D006-3 option_element.value=" & tmp_NewElement.value, "Log.txt")
                                    End If
                                End If

                            End If
                        End If

                    Next
                End If
                DebugPrint("OrderEntry   R:D007", "Log.txt")

                ' Without a usable value the order returns 0; otherwise the tradeRule box is
                ' checked before the form is filled.
                If is確認画面あり = False Then
                    OrderEntry = 0
                    out状態 = "失敗(指定できない取引区分→" & a取引区分 & ")"
                    GoTo L1
                Else
                    tmp_InputElement = tmp_html.all.item("tradeRule")
                    tmp_InputElement.checked = True
                End If

                On Error GoTo L2

            Case "現物"
                ' Cash selling is refused with -1 because the cash path opens only the buy page.
                DebugPrint("OrderEntry   R:D008", "Log.txt")
                '買いのみ許可
                If aNum < 0 Then
                    DebugPrint("OrderEntry   R:D008-1", "Log.txt")
                    '売りエラー
                    OrderEntry = -1
                    out状態 = "失敗(現物で売り建て)"
                    GoTo L1
                Else
                    'ログイン状態から現物買い画面へ遷移
                    DebugPrint("OrderEntry   R:D008-2", "Log.txt")

                    ' Same stop-order rule as the margin pages: an 執行 containing 逆指 adds the flag
                    ' to the query.
                    If InStr(a執行, "逆指", CompareMethod.Text) Then
                        ObjIE_SBI.Navigate("https://k.sbisec.co.jp/bsite/member/stock/buyOrderEntry.do?ipm_product_code=" & aCode & "&market=" & tmp_Market & "&cayen.isStopOrder=true", 4)

                    Else
                        ObjIE_SBI.Navigate("https://k.sbisec.co.jp/bsite/member/stock/buyOrderEntry.do?ipm_product_code=" & aCode & "&market=" & tmp_Market, 4)
                    End If
                    Select Case IE_CompleteL(ObjIE_SBI, 確認文, 10, 10000)
                        Case 1
                            DebugPrint("OrderEntry R:008-3 ", "Log.txt")
                            DebugMsgBox("現物買い画面表示でタイムアウトが発生しました。", 262160, "")
                            OrderEntry = -2
                            out状態 = "失敗(現物買い画面表示でタイムアウト発生)"
                            Return OrderEntry
                        Case 2
                            DebugPrint("OrderEntry R:008-4 ", "Log.txt")
                            DebugMsgBox("現物買い画面表示処理に失敗しました｡", 262160, "")
                            OrderEntry = -2
                            out状態 = "失敗(現物買い画面表示)"
                            Return OrderEntry
                    End Select
                    Threading.Thread.Sleep(m_option_sleep)
                End If
            Case Else
                DebugPrint("OrderEntry   R:D008-5", "Log.txt")

                OrderEntry = 0
                out状態 = "失敗(取引区分エラー)"
                GoTo L1
        End Select

        DebugPrint("OrderEntry   R:D009", "Log.txt")

        'フレームの内容取得
        On Error Resume Next

        ' Waits up to five rounds for the sasinari_kbn select to appear, each round waiting on
        ' IE_CompleteM and then sleeping; a positive wait result returns -2. After five rounds
        ' without it the method goes on, and the later field lookups decide.
        For tmp_i = 1 To 5

            If Not IsNothing(tmp_html.all.item("sasinari_kbn")) Then
                Exit For
            End If

            Select Case IE_CompleteM(ObjIE_SBI, "", 10, 10)
                Case Is > 0
                    OrderEntry = -2
                    out状態 = "失敗(IE TimeOut)"
                    Return OrderEntry
            End Select
            Threading.Thread.Sleep(m_option_sleep)

            DebugPrint("OrderEntry   R:D009-1", "Log.txt")

        Next

        On Error GoTo L2

        DebugPrint("OrderEntry   R:D010", "Log.txt")

        ' "対象銘柄はありません" on the page means the code was not found and returns -1. A missing quantity
        ' box also returns -1.
        If InStr(tmp_html.body.innerHTML, "対象銘柄はありません", CompareMethod.Text) Then
            DebugPrint("OrderEntry   R:D010-1", "Log.txt")

            OrderEntry = -1
            out状態 = "失敗(対象銘柄が無い)"
            GoTo L1
        Else
            DebugPrint("OrderEntry   R:D011", "Log.txt")
            On Error Resume Next
            If IsNothing(tmp_html.all.item("quantity")) Then
                DebugPrint("OrderEntry   R:D010-2", "Log.txt")
                OrderEntry = -1
                out状態 = "失敗(対象銘柄検索に失敗)"
                GoTo L1
            End If
            On Error GoTo L2
            '数量入力
            tmp_InputElement = tmp_html.all.item("quantity")
            ' Str puts a leading space before non-negative numbers, which Trim removes. Example:
            ' aNum -300 becomes "300", because the side was already chosen by the page.
            tmp_InputElement.value = Trim(Str(Math.Abs(aNum)))

            '逆指値の場合、発動値を入力する
            If InStr(a執行, "逆指", CompareMethod.Text) Then
                DebugPrint("OrderEntry   R:D012", "Log.txt")

                ' For stop orders aValue goes into trigger_price; the price box below then takes
                ' a逆指値発動後指値.
                tmp_InputElement = tmp_html.all.item("trigger_price")
                tmp_InputElement.value = Trim(Str(aValue))
            End If

            DebugPrint("OrderEntry   R:D013", "Log.txt")

            ' Maps the normalised 執行 to a sasinari_kbn code. Limit-type conditions are written
            ' only when aValue is nonzero, market-type ones always; when nothing matches, the
            ' select keeps the page default. The two stop rules run last, so they override any
            ' earlier choice.
            tmp_New = tmp_html.all.item("sasinari_kbn")

            '執行条件選択

            If a執行 = "指値" And aValue <> 0 Then
                tmp_New.value = " "

            End If

            If a執行 = "寄指" And aValue <> 0 Then
                tmp_New.value = "Z"

            End If

            If a執行 = "引指" And aValue <> 0 Then
                tmp_New.value = "I"

            End If

            If (a執行 = "不成" Or a執行 = "指成") And aValue <> 0 Then
                tmp_New.value = "F"

            End If


            If a執行 = "ＩＯＣ指" And aValue <> 0 Then
                tmp_New.value = "P"

            End If

            If a執行 = "成行" Then
                tmp_New.value = "N"
            End If

            If a執行 = "寄成" Then
                tmp_New.value = "Y"
            End If

            If a執行 = "引成" Then
                tmp_New.value = "H"
            End If

            If a執行 = "ＩＯＣ成" Then
                tmp_New.value = "O"
            End If

            '逆指で成行の場合
            If InStr(a執行, "逆指", CompareMethod.Text) And (IsNothing(a逆指値発動後指値) Or IsDBNull(a逆指値発動後指値) Or a逆指値発動後指値 = 0) Then
                tmp_New.value = "N"
            End If

            '逆指で指値の場合
            If InStr(a執行, "逆指", CompareMethod.Text) And a逆指値発動後指値 <> 0 Then
                tmp_New.value = " "
            End If

            DebugPrint("OrderEntry   R:D014", "Log.txt")

            ' The price box takes a逆指値発動後指値 for stop orders and aValue otherwise, and is cleared
            ' when that value is 0. Example: 成行 with aValue 0 gives an empty price and code "N";
            ' 指値 with aValue 1500 gives "1500" and code " ".
            tmp_InputElement = tmp_html.all.item("price")

            If InStr(a執行, "逆指", CompareMethod.Text) Then
                DebugPrint("OrderEntry   R:D014-1", "Log.txt")

                If Not a逆指値発動後指値 = 0 Then '注文金額入力
                    tmp_InputElement.value = Trim(Str(a逆指値発動後指値))
                Else
                    tmp_InputElement.value = ""
                End If
            Else
                DebugPrint("OrderEntry   R:D014-2", "Log.txt")

                If Not aValue = 0 Then '注文金額入力
                    tmp_InputElement.value = Trim(Str(aValue))
                Else
                    tmp_InputElement.value = ""
                End If
            End If

            DebugPrint("OrderEntry   R:D015", "Log.txt")

            ' An expiry is set only for 指値 and 逆指 outside 日計り and 1日. An empty a注文期限 picks the
            ' today radio button; any other value picks the limit button and selects that code in
            ' the limit list. A failed selection returns 0 directly, skipping L1.
            If (a執行 = "指値" Or a執行 = "逆指") And (a取引区分 <> "日計り" And a取引区分 <> "1日") Then

                DebugPrint("OrderEntry   R:D015-1", "Log.txt")

                '<<注文期限の設定>>
                'ラジオボタンによって有効期限の選択欄が定まる。
                '注文期限が「""(当日中)」の場合、「当日中」を選択し、それ以外の場合は「期間指定」を選択する

                If a注文期限 = "" Then
                    '当日中ラジオボタン選択
                    Call RadioClick(tmp_html, "caLiKbn", "today", errsw)

                Else
                    '期間指定ラジオボタン選択
                    Call RadioClick(tmp_html, "caLiKbn", "limit", errsw)

                    Call SelectItem(tmp_html, "limit", a注文期限, errsw) ' コンボボックスをコード指定して選択
                    If errsw = 1 Then
                        OrderEntry = 0
                        out状態 = "失敗(注文期限指定エラー)"
                        Return OrderEntry
                    End If
                End If
            End If

            '<<取引口座の選択>>
            DebugPrint("OrderEntry   R:D016", "Log.txt")

            ' 特定 selects code "0" in hitokutei_trade_kbn and 一般 selects "1". A failed selection is
            ' accepted when the page text shows the matching 預り label, and returns -2 otherwise.
            ' The 特定 branch always jumps to L0, so the 一般 check is skipped; any other a口座 keeps
            ' the page default.
            If a口座 = "特定" Then

                DebugPrint("OrderEntry   R:D016-1", "Log.txt")

                Call SelectItem(tmp_html, "hitokutei_trade_kbn", "0", errsw) ' コンボボックスをコード指定して選択

                If errsw = 1 Then
                    If InStr(tmp_html.body.innerHTML, "特定預り", CompareMethod.Text) = 0 Then
                        OrderEntry = -2
                        out状態 = "失敗(口座指定エラー)"
                        Return OrderEntry
                    Else
                        GoTo L0
                    End If
                Else
                    GoTo L0
                End If

            End If

            If a口座 = "一般" Then
                DebugPrint("OrderEntry   R:D016-2", "Log.txt")

                Call SelectItem(tmp_html, "hitokutei_trade_kbn", "1", errsw) ' コンボボックスをコード指定して選択
                If errsw = 1 Then
                    If InStr(tmp_html.body.innerHTML, "一般預り", CompareMethod.Text) = 0 Then
                        OrderEntry = -2
                        out状態 = "失敗(口座指定エラー)"
                        Return OrderEntry
                    End If
                End If
            End If

            '<<取引パスワードの入力>>
L0:
            ' Entry point for the password and submit steps after the account choice. The Password
            ' box may be absent, so its lookup runs under Resume Next and m_pin is typed only when
            ' the box exists.
            DebugPrint("OrderEntry   R:D017", "Log.txt")

            On Error Resume Next '取引パスワード欄がないことがある
            If IsNothing(tmp_html.all.item("Password")) Then

            Else
                tmp_InputElement = tmp_html.all.item("Password")
                tmp_InputElement.value = m_pin '取引パスワード

                Threading.Thread.Sleep(m_option_sleep)
            End If
            On Error GoTo L2

            Threading.Thread.Sleep(m_option_sleep)

            Dim tmp_radiclick As Integer

            tmp_radiclick = 0

            DebugPrint("OrderEntry   R:D018", "Log.txt")

            ' The first input whose value is 確認 or 注文発注 decides the flow. 確認 is clicked and sets
            ' 1, meaning a confirmation page follows. 注文発注 sets 2 and submits directly, except in
            ' test mode, where the method stops with 1 and "テスト成功" before clicking. With neither
            ' button, 0 remains and the text checks below decide.
            For Each tmp_InputElement In tmp_html.getElementsByTagName("input")

                If tmp_InputElement.value = "確認" Then
                    tmp_radiclick = 1 '確認ボタンあり
                    DebugPrint("OrderEntry   R:D018-1", "Log.txt")
                    tmp_InputElement.click()
                    Threading.Thread.Sleep(m_option_sleep)
                    Exit For
                End If
                If tmp_InputElement.value = "注文発注" Then
                    tmp_radiclick = 2 '確認ボタンなし
                    If m_option_Testmode Then
                        DebugPrint("OrderEntry   R:D018-2", "Log.txt")
                        OrderEntry = 1
                        out状態 = "テスト成功"
                        Threading.Thread.Sleep(m_option_sleep)
                        GoTo L1
                    End If
                    DebugPrint("OrderEntry   R:D018-3", "Log.txt")
                    tmp_InputElement.click()
                    Threading.Thread.Sleep(m_option_sleep)
                    Exit For
                End If
            Next

            ' Waits for the page opened by the click; a positive result returns -2, skipping L1.
            Select Case IE_CompleteM(ObjIE_SBI, "", 10, 10)
                Case Is > 0
                    OrderEntry = -2
                    out状態 = "失敗(IE TimeOut)"
                    Return OrderEntry
            End Select


            DebugPrint("OrderEntry   R:D019", "Log.txt")

            ' The page body is searched for known rejection messages in this order, and the first
            ' one found fixes both result and status. 0 marks a rejection, and -1 an input problem
            ' such as a wrong unit or non-numeric quantity. -2 is returned for a wrong password,
            ' the next-day base price calculation and the minimum margin message, and for a funds
            ' shortage when m_option_余力不足時中断 is set.
            tmp_i = InStr(tmp_html.body.innerHTML, "売建受注枠が不足しているため", CompareMethod.Text)
            If tmp_i Then
                OrderEntry = 0
                DebugPrint("OrderEntry   R:D019-28", "Log.txt")
                out状態 = "失敗(売建受注枠不足)"
                GoTo L1
            End If

            tmp_i = InStr(tmp_html.body.innerHTML, "ご選択された銘柄・市場での信用取引は", CompareMethod.Text)
            If tmp_i Then
                OrderEntry = 0
                DebugPrint("OrderEntry   R:D019-1", "Log.txt")
                out状態 = "失敗(信用規制)"
                GoTo L1
            End If

            tmp_i = InStr(tmp_html.body.innerHTML, "一般信用新規売建注文は受付停止中です", CompareMethod.Text)
            If tmp_i Then
                OrderEntry = 0
                DebugPrint("OrderEntry   R:D019-2", "Log.txt")
                out状態 = "失敗(受付時間外)"
                GoTo L1
            End If

            tmp_i = InStr(tmp_html.body.innerHTML, "規制により制度信用新規買は発注できません", CompareMethod.Text)
            If tmp_i Then
                DebugPrint("OrderEntry   R:D019-3", "Log.txt")
                OrderEntry = 0
                out状態 = "失敗(信用規制)"
                GoTo L1
            End If

            tmp_i = InStr(tmp_html.body.innerHTML, "規制により一般信用新規買", CompareMethod.Text)
            If tmp_i Then
                OrderEntry = 0
                DebugPrint("OrderEntry   R:D019-4", "Log.txt")
                out状態 = "失敗(信用規制)"
                GoTo L1
            End If

            ' Also shows a message naming the code, because the quantity did not follow the
            ' stock's trading unit.
            tmp_i = InStr(tmp_html.body.innerHTML, "売買単位が誤っております", CompareMethod.Text)
            If tmp_i Then
                OrderEntry = -1
                DebugPrint("OrderEntry   R:D019-5", "Log.txt")
                out状態 = "失敗(売買単位NG)"
                DebugMsgBox(aCode & _
                            ":数量が銘柄の取引単位に従っていません。翌日分割/単元変更される銘柄の可能性があります。", 262160, "")
                GoTo L1
            End If

            ' Returns -2 whatever m_option_余力不足時中断 holds.
            tmp_i = InStr(tmp_html.body.innerHTML, "最低委託保証金を", CompareMethod.Text)
            If tmp_i Then
                OrderEntry = -2
                DebugPrint("OrderEntry   R:D019-6", "Log.txt")
                out状態 = "失敗(委託保証金不足)"
                DebugMsgBox(aCode & _
                            ":最低委託保証金を割り込んでおります。", 262160, "")
                GoTo L1
            End If

            tmp_i = InStr(tmp_html.body.innerHTML, "現金担保が不足しております", CompareMethod.Text)
            If tmp_i Then
                DebugPrint("OrderEntry   R:D019-7", "Log.txt")
                ' When m_option_余力不足時中断 is set the result is -2; otherwise it is -1. The same rule
                ' is used for the 余力が不足 and 最低委託保証金を割り込んで texts below.
                If m_option_余力不足時中断 Then
                    OrderEntry = -2
                Else
                    OrderEntry = -1
                End If
                out状態 = "失敗(余力不足)"
                GoTo L1
            End If

            tmp_i = InStr(tmp_html.body.innerHTML, "株数は半角数字で入力して下さい", CompareMethod.Text)
            If tmp_i Then
                DebugPrint("OrderEntry   R:D019-8", "Log.txt")
                OrderEntry = -1
                out状態 = "失敗(株数が数字以外)"
                GoTo L1
            End If

            ' The next-day base price calculation blocks orders; this returns -2 and shows a
            ' message. The same text is tested again after the final acceptance check.
            tmp_i = InStr(tmp_html.body.innerHTML, "翌日基準値算出中", CompareMethod.Text)
            If tmp_i Then
                DebugPrint("OrderEntry   R:D019-9", "Log.txt")
                OrderEntry = -2
                out状態 = "失敗(翌日基準値算出中)"
                Excelを手前に設定()
                DebugMsgBox("翌日基準値算出中のためご注文を受け付けできません。", 262160, "")

                GoTo L1
            End If

            tmp_i = InStr(tmp_html.body.innerHTML, "指値に数値が入力されているか、呼び値単位", CompareMethod.Text)
            If tmp_i Then
                DebugPrint("OrderEntry   R:D019-10", "Log.txt")
                OrderEntry = -1
                out状態 = "失敗(指値注文の価格エラー)"
                Excelを手前に設定()
                DebugMsgBox("指値注文の価格エラーです。呼値単位となっていない可能性がありますのでご確認下さい。", 262160, "")

                GoTo L1
            End If

            tmp_i = InStr(tmp_html.body.innerHTML, "取引パスワードが違", CompareMethod.Text)
            If tmp_i Then
                DebugPrint("OrderEntry   R:D019-20", "Log.txt")
                OrderEntry = -2
                out状態 = "失敗(取引パスワードが違います)"
                Excelを手前に設定()
                DebugMsgBox("取引パスワードが違います。", 262160, "")
                GoTo L1
            End If

            tmp_i = InStr(tmp_html.body.innerHTML, "規制により制度信用新規売", CompareMethod.Text)
            If tmp_i Then
                DebugPrint("OrderEntry   R:D019-21", "Log.txt")
                OrderEntry = 0
                out状態 = "失敗(新規売り規制)"
                GoTo L1
            End If

            tmp_i = InStr(tmp_html.body.innerHTML, "信用新規買いのみのお取扱い", CompareMethod.Text)
            If tmp_i Then
                DebugPrint("OrderEntry   R:D019-22", "Log.txt")
                OrderEntry = 0
                out状態 = "失敗(売り禁)"
                GoTo L1
            End If

            tmp_i = InStr(tmp_html.body.innerHTML, "余力が不足", CompareMethod.Text)
            If tmp_i Then
                DebugPrint("OrderEntry   R:D019-23", "Log.txt")
                If m_option_余力不足時中断 Then
                    OrderEntry = -2
                Else
                    OrderEntry = -1
                End If

                out状態 = "失敗(余力不足)"
                GoTo L1
            End If

            tmp_i = InStr(tmp_html.body.innerHTML, "値幅制限を超えています", CompareMethod.Text)
            If tmp_i Then
                DebugPrint("OrderEntry   R:D019-24", "Log.txt")
                OrderEntry = 0
                out状態 = "失敗(指値が制限値幅の範囲外)"
                GoTo L1
            End If

            tmp_i = InStr(tmp_html.body.innerHTML, "逆指値注文の注文を執行するための参照価格", CompareMethod.Text)
            If tmp_i Then
                DebugPrint("OrderEntry   R:D019-25", "Log.txt")
                OrderEntry = 0
                out状態 = "失敗(逆指値が制限値幅の範囲外)"
                GoTo L1
            End If

            tmp_i = InStr(tmp_html.body.innerHTML, "最低委託保証金を割り込んでおります", CompareMethod.Text)
            If tmp_i Then
                DebugPrint("OrderEntry   R:D019-26", "Log.txt")

                If m_option_余力不足時中断 Then
                    OrderEntry = -2
                Else
                    OrderEntry = -1
                End If
                out状態 = "失敗(余力不足)"
                GoTo L1
            End If


            tmp_i = InStr(tmp_html.body.innerHTML, "ご選択された銘柄・市場での信用取引は、", CompareMethod.Text)
            If tmp_i Then
                DebugPrint("OrderEntry   R:D019-27", "Log.txt")
                OrderEntry = 0
                out状態 = "失敗(信用規制)"
                GoTo L1
            End If

            tmp_i = InStr(tmp_html.body.innerHTML, "預り残高が不足", CompareMethod.Text)
            If tmp_i Then
                DebugPrint("OrderEntry   R:D019-27-2", "Log.txt")
                OrderEntry = 0
                out状態 = "失敗(注文可能株数不足)"
                GoTo L1
            End If
            ' "成功" is provisional; the confirmation-page check and the acceptance text below can
            ' still replace it.
            out状態 = "成功"

            ' When a confirmation page was requested, the first div with class titletext must
            ' contain 注文確認, or the order returns 0 as an input error; a page with no such div
            ' passes. Test mode stops here with 1 before submitting. Otherwise 注文発注 is clicked and
            ' the result page awaited.
            If tmp_radiclick = 1 Then '確認画面がある場合

                For Each HTMLDiv In tmp_html.getElementsByTagName("div")
                    If HTMLDiv.className = "titletext" Then
                        tmp_divid = HTMLDiv.innerText
                        If InStr(tmp_divid, "注文確認", CompareMethod.Text) = 0 Then
                            DebugPrint("OrderEntry   R:D019-28", "Log.txt")
                            OrderEntry = 0
                            out状態 = "失敗(注文入力エラー)"
                            GoTo L1
                        End If
                        Exit For
                    End If
                Next

                DebugPrint("OrderEntry   R:D020", "Log.txt")
                If m_option_Testmode Then
                    DebugPrint("OrderEntry   R:D021", "Log.txt")
                    OrderEntry = 1
                    out状態 = "テスト成功"
                    Threading.Thread.Sleep(m_option_sleep)
                    GoTo L1
                End If

                '確認画面がある場合、ここで注文発注ボタンを押す
                DebugPrint("OrderEntry   R:D020-1", "Log.txt")
                For Each tmp_InputElement In tmp_html.getElementsByTagName("input")
                    If tmp_InputElement.value = "注文発注" Then
                        tmp_InputElement.click()

                        Threading.Thread.Sleep(m_option_sleep)
                        Exit For
                    End If
                Next

                Select Case IE_CompleteM(ObjIE_SBI, "", 10, 10)
                    Case Is > 0
                        DebugPrint("OrderEntry   R:D020-3", "Log.txt")
                        OrderEntry = -2
                        out状態 = "失敗(IE TimeOut)"
                        Return OrderEntry
                End Select

                Threading.Thread.Sleep(m_option_sleep)

            End If

            DebugPrint("OrderEntry   R:D028", "Log.txt")

            ' "ご注文を受付" on the page means the order was taken and gives 1 and "成功". tmp_i is reused
            ' as a 0/1 flag. Without that text the result is 0 with "失敗(0005)", raised to -2 when
            ' the next-day base price text appears.
            If InStr(tmp_html.body.innerHTML, "ご注文を受付", CompareMethod.Text) > 0 Then
                DebugPrint("OrderEntry   R:D020-4", "Log.txt")
                tmp_i = 1
            Else
                DebugPrint("OrderEntry   R:D020-5", "Log.txt")
                tmp_i = 0
            End If

            If tmp_i <> 0 And Not IsDBNull(tmp_i) Then
                DebugPrint("OrderEntry   R:D020-6", "Log.txt")
                OrderEntry = 1 '注文完了

                out状態 = "成功" '成功
            Else
                DebugPrint("OrderEntry   R:D020-7", "Log.txt")
                OrderEntry = 0
                out状態 = "失敗(0005)"

                tmp_i = InStr(tmp_html.body.innerHTML, "翌日基準値算出中", CompareMethod.Text)
                If tmp_i Then
                    DebugPrint("OrderEntry   R:D020-8", "Log.txt")
                    OrderEntry = -2
                    out状態 = "失敗(翌日基準値算出中)"
                    Excelを手前に設定()
                    DebugMsgBox("翌日基準値算出中のためご注文を受け付けできません。", 262160, "")

                    GoTo L1
                End If

            End If

        End If

' Shared exit for the handled outcomes that use GoTo: a last pause, then the order-list addresses
' for JumpOrderComplatePage. Paths that leave with Return skip both.
L1:
        '注文完了

        DebugPrint("OrderEntry   R:D022", "Log.txt")
        Threading.Thread.Sleep(m_option_sleep)

        m_Shinyou_Url = "https://k.sbisec.co.jp/bsite/member/stock/orderList.do?cayen.comboOff=1"
        m_Genbutsu_Url = "https://k.sbisec.co.jp/bsite/member/stock/orderList.do?cayen.comboOff=1"

        '処理はすべて完了！
        On Error GoTo 0

        Exit Function

' Reports the class name, method name, last_message() and Err.Description through PutErrorMessage,
' then returns -2.
L2:
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message(), Err.Description, out状態)

        DebugPrint("OrderEntry   R:D020-13", "Log.txt")

        On Error GoTo 0
        OrderEntry = -2
        Exit Function

    End Function


    ''' <summary>
    ''' Places a closing order. Margin kinds, and an empty kind, go through the margin repayment
    ''' menu, where aNum picks the link: negative clicks 返済売, positive 返済買, zero neither. Other
    ''' kinds open the cash sell page. When the page offers a bulk close, the held quantities are
    ''' summed, and the bulk link is used only if the total equals the absolute quantity. The
    ''' remaining steps follow OrderEntry, and results use the same 1, 0, -1, -2 scheme.
    ''' </summary>
    Public Function OrderExit(ByVal aCode As String, _
                            ByVal aMarket As String, _
                            ByVal aNum As Integer, _
                            ByVal a執行 As String, _
                            ByVal aValue As Double, _
                            ByVal a取引区分 As String, _
                            ByVal a逆指値発動後指値 As Double, _
                            ByVal a注文期限 As String, _
                            ByRef out状態 As String) As Integer

        ' The labels are swapped relative to OrderEntry: L1 is the error exit that returns -2, and
        ' L0 the normal exit that refreshes the order-list addresses.
        On Error GoTo L1

        DebugPrint(Me.GetType.FullName, "Log.txt")

        ErrCD = 0

        OrderExit = 0 '失敗

        Dim tmp_html As MSHTML.HTMLDocument
        Dim tmp_InputElement As MSHTML.HTMLInputElement
        Dim tmp_link As MSHTML.HTMLAnchorElement
        Dim tmp_a As Object

        Dim tmp_New As MSHTML.HTMLSelectElement
        Dim tmp_i As Integer
        Dim tmp_j As Integer
        Dim tmp_k As Integer

        Dim tmp_Market As String

        Dim is信用 As Boolean

        Dim HTMLDiv As MSHTML.HTMLDivElement
        Dim tmp_divid As String

        DebugPrint("OrderExit   R:D001", "Log.txt")

        'タイムアウト等があったときは、IEに戻ってやり直し
        On Error Resume Next
        tmp_html = ObjIE_SBI.Document
        If InStr(tmp_html.url, "sbisec.co.jp/bsite/", CompareMethod.Text) = 0 Then
            DebugPrint("OrderExit   R:D001-1", "Log.txt")
            ObjIE_SBI.Quit()
            ObjIE_SBI = Nothing

        Else

            DebugPrint("OrderExit   R:D001-2", "Log.txt")

            ' Same backup-link and page test as OrderEntry; an instance that fails it is quit here
            ' and rebuilt below.
            errsw = 1
            For Each tmp_a In tmp_html.getElementsByTagName("a")
                If InStr(StrConv(Replace(LCase(tmp_a.outerHTML), """", ""), vbNarrow), StrConv(LCase("SBI証券　バックアップサイト"), vbNarrow), CompareMethod.Text) > 0 Then
                    errsw = 0
                    tmp_a.click()
                End If
            Next

            If errsw = 1 Then
                DebugPrint("OrderExit   R:D001-3", "Log.txt")
                ObjIE_SBI.Quit()
                ObjIE_SBI = Nothing
            Else
                If IE_CompleteM(ObjIE_SBI, "取引／株価照会", 10, 2000) Then '何もページがないとアボートになるときがあるのと、Quitしてから開くと時間がかかるので、応急処置
                    DebugPrint("OrderExit   R:D001-4", "Log.txt")
                    ObjIE_SBI.Quit()
                    ObjIE_SBI = Nothing
                End If
            End If

        End If

        On Error GoTo 0

        On Error GoTo L1

        DebugPrint("OrderExit   R:D002", "Log.txt")

        If ObjIE_SBI Is Nothing Or IsDBNull(ObjIE_SBI) Then

            DebugPrint("OrderExit   R:D003", "Log.txt")

            ' Same recovery as OrderEntry: Logout only resets ErrCD, the Login code chooses the
            ' status text, and failure returns -2 through L0.
            Logout() '呼出側のLogoutコールは不要になった
            If Not Login() Then '呼出側のLoginコールは不要になった
                If ErrCD = 1 Then
                    DebugPrint("OrderExit   R:D003-1", "Log.txt")
                    out状態 = "ログイン失敗(IE TimeOut)"
                ElseIf ErrCD = 2 Then
                    DebugPrint("OrderExit   R:D003-2", "Log.txt")
                    out状態 = "ログイン失敗(画面表示エラー)"
                ElseIf ErrCD = 3 Then
                    DebugPrint("OrderExit   R:D003-3", "Log.txt")
                    out状態 = "ログイン失敗(ID/PW不正)"
                ElseIf ErrCD = 4 Then
                    DebugPrint("OrderExit   R:D003-4", "Log.txt")
                    out状態 = "ログイン失敗(未確認のお知せ)"
                ElseIf ErrCD = 9 Then
                    DebugPrint("OrderExit   R:D003-5", "Log.txt")
                    out状態 = "ログイン失敗(システムエラー)"
                End If
                OrderExit = -2
                GoTo L0
            End If

        End If

        DebugPrint("OrderExit   R:D004", "Log.txt")

        tmp_html = ObjIE_SBI.Document

        aMarket = ConvMarketCode(aMarket)
        a取引区分 = Conv取引区分(a取引区分)
        a執行 = Conv執行条件(a執行, True)
        If IsNothing(aValue) Or IsDBNull(aValue) Then
            aValue = 0
        End If

        tmp_Market = ""
        ' Same market table as OrderEntry, with "pts" also mapped to TKY.
        Select Case LCase(aMarket)
            Case "t"
                tmp_Market = "TKY"
            Case "q"
                tmp_Market = "TKY"
            Case "pts"
                tmp_Market = "TKY"
            Case "o"
                tmp_Market = "OSK"
            Case "n"
                tmp_Market = "NGY"
            Case "f"
                tmp_Market = "FKO"
            Case "s"
                tmp_Market = "SPR"
            Case ""
                tmp_Market = ""
            Case Else
                OrderExit = -1
                Excelを手前に設定()
                out状態 = "失敗(取引市場が不正です)"
                GoTo L0
        End Select

        DebugPrint("OrderExit   R:D005", "Log.txt")

        out状態 = "処理中"

        'SBIの場合 手仕舞い区分は決まっている
        If IsNothing(a取引区分) Or IsDBNull(a取引区分) Or a取引区分 = "" Or _
        InStr(a取引区分, "制度", CompareMethod.Text) Or _
        InStr(a取引区分, "信用", CompareMethod.Text) Or _
        InStr(a取引区分, "6ヶ月", CompareMethod.Text) Or _
        InStr(a取引区分, "無期限", CompareMethod.Text) Or _
        InStr(a取引区分, "日計り", CompareMethod.Text) Or _
        InStr(a取引区分, "1日", CompareMethod.Text) Then
            ' From here on, is信用 is True for every margin close-out. That means an empty 取引区分,
            ' or one containing 制度, 信用, 6ヶ月, 無期限, 日計り or 1日. Any other value, including 現物, closes
            ' through the cash sell page.
            is信用 = True
        Else
            is信用 = False
        End If

        ' The stop-order flag is added to whichever page is opened. Trim removes spaces around the
        ' code before it goes into the query.
        If is信用 Then
            If InStr(a執行, "逆指", CompareMethod.Text) Then
                DebugPrint("OrderExit   R:D005-1", "Log.txt")
                ObjIE_SBI.Navigate("https://k.sbisec.co.jp/bsite/member/margin/payMenu.do?ipm_product_code=" & Trim(aCode) & "&market=" & tmp_Market & "&cayen.isStopOrder=true", 4)
            Else
                DebugPrint("OrderExit   R:D005-2", "Log.txt")
                ObjIE_SBI.Navigate("https://k.sbisec.co.jp/bsite/member/margin/payMenu.do?ipm_product_code=" & Trim(aCode) & "&market=" & tmp_Market, 4)
            End If
        Else
            If InStr(a執行, "逆指", CompareMethod.Text) Then
                DebugPrint("OrderExit   R:D005-3", "Log.txt")
                ObjIE_SBI.Navigate("https://k.sbisec.co.jp/bsite/member/stock/sellOrderEntry.do?ipm_product_code=" & Trim(aCode) & "&market=" & tmp_Market & "&cayen.isStopOrder=true", 4)
            Else
                DebugPrint("OrderExit   R:D005-4", "Log.txt")
                ObjIE_SBI.Navigate("https://k.sbisec.co.jp/bsite/member/stock/sellOrderEntry.do?ipm_product_code=" & Trim(aCode) & "&market=" & tmp_Market, 4)
            End If
        End If

        ' This wait uses IE_CompleteM with an empty marker instead of the 確認文 wait used in
        ' OrderEntry; a positive result returns -2 directly.
        Select Case IE_CompleteM(ObjIE_SBI, "", 10, 10)
            Case Is > 0
                DebugPrint("OrderExit   R:D005-5", "Log.txt")
                OrderExit = -2
                out状態 = "失敗(IE TimeOut)"
                Return OrderExit
        End Select

        Threading.Thread.Sleep(m_option_sleep)

        If IsNothing(ObjIE_SBI) Then
            DebugPrint("OrderExit   R:D005-6", "Log.txt")
            out状態 = "失敗(接続エラー)"
            OrderExit = -2
            Excelを手前に設定()
            DebugMsgBox("エラーが発生しました。接続リセットをお試しください", 262160, "")
            GoTo L0
        End If

        DebugPrint("OrderExit   R:D006", "Log.txt")
        ' "対象銘柄はありません" returns -1, while the no-position texts for margin and cash return 0. A
        ' missing position therefore counts as a rejection rather than an input error.
        If InStr(tmp_html.body.innerHTML, "対象銘柄はありません", CompareMethod.Text) Then
            DebugPrint("OrderExit   R:D006-1", "Log.txt")
            OrderExit = -1
            out状態 = "失敗(対象銘柄が無い)"
            GoTo L0
        ElseIf InStr(tmp_html.body.innerHTML, "決済可能な建玉はございません", CompareMethod.Text) Or _
                InStr(tmp_html.body.innerHTML, "保有証券がございません", CompareMethod.Text) Then
            DebugPrint("OrderExit   R:D006-2", "Log.txt")
            OrderExit = 0
            out状態 = "失敗(決済可能な建玉が無い)"
            GoTo L0
        Else

            DebugPrint("OrderExit   R:D007", "Log.txt")

            '返済売/返済買のリンクをクリックする

            If Not a取引区分 = "現物" Then
                DebugPrint("OrderExit   R:D007-1", "Log.txt")

                For Each tmp_link In tmp_html.getElementsByTagName("a")

                    ' Skipped for 現物. The link text must equal 返済売 or 返済買 exactly, and only the
                    ' first match is clicked. And binds tighter than Or, so each sign is paired
                    ' with its own text. Example: aNum -200 clicks 返済売.
                    If aNum < 0 And tmp_link.innerText = "返済売" _
                    Or 0 < aNum And tmp_link.innerText = "返済買" Then
                        DebugPrint("OrderExit   R:D007-2", "Log.txt")
                        tmp_link.click()
                        Select Case IE_CompleteM(ObjIE_SBI, "", 10, 10)
                            Case Is > 0
                                DebugPrint("OrderExit   R:D007-3", "Log.txt")
                                OrderExit = -2
                                out状態 = "失敗(IE TimeOut)"
                                Return OrderExit
                        End Select
                        Threading.Thread.Sleep(m_option_sleep)

                        Exit For
                    End If

                Next
            End If

            DebugPrint("OrderExit   R:D008", "Log.txt")

            '一括返済
            tmp_i = InStr(tmp_html.body.innerHTML, "全建玉を一括返済", CompareMethod.Text)
            ' The bulk-close text on the page means several positions can be closed at once; their
            ' quantities are added before deciding whether to use it.
            If tmp_i <> 0 Then
                Dim tmp_num As Integer

                Dim tmp_tmp_i As Integer
                Dim tmp_tmp_point As Integer
                Dim tmp_int数量 As Integer

                tmp_k = tmp_i

                '全建玉を一括返済で返済する数量を計算する
                '「全建玉を一括返済」のある位置から、数量の文字列を拾うようにする

                tmp_num = 0

                ' Scans from the bulk-close text to the end of the body. Each "株<" ends a
                ' quantity, whose text starts after the nearest ">" before it; commas are removed
                ' and the number is parsed. Example: ">1,000株<" and ">500株<" give 1500. A
                ' non-numeric piece makes Integer.Parse raise, which ends at L1 with -2.
                Do

                    tmp_tmp_i = InStr(tmp_k, tmp_html.body.innerHTML, "株<", CompareMethod.Text)
                    If tmp_tmp_i = 0 Then
                        DebugPrint("OrderExit   R:D008-1", "Log.txt")
                        Exit Do
                    End If
                    ' Searches backward from the "株<" position, so the quantity is the text
                    ' between the closest preceding tag end and 株.
                    tmp_tmp_point = InStrRev(tmp_html.body.innerHTML, ">", tmp_tmp_i, CompareMethod.Text)
                    If tmp_tmp_point = 0 Then
                        Exit Do
                    End If
                    tmp_tmp_point = tmp_tmp_point + 1
                    tmp_int数量 = Integer.Parse(Replace(Mid(tmp_html.body.innerHTML,
                                          tmp_tmp_point,
                                          tmp_tmp_i - tmp_tmp_point),
                                ",", ""))

                    tmp_num = tmp_num + tmp_int数量

                    ' Restarts just past this match so the same "株<" is not counted twice.
                    tmp_k = tmp_tmp_i + 1

                Loop

                ' A matching total clicks the bulk-close link. Otherwise a modal box asks the user
                ' to enter the quantity in the browser and confirm there, and the method goes on
                ' after OK.
                If tmp_num = Math.Abs(aNum) Then

                    For Each tmp_link In tmp_html.getElementsByTagName("a")
                        tmp_j = InStr(tmp_link.innerText, "全建玉を一括返済", CompareMethod.Text)

                        If tmp_j Then
                            DebugPrint("OrderExit   R:D008-2", "Log.txt")
                            tmp_link.click()
                            Select Case IE_CompleteM(ObjIE_SBI, "", 10, 10)
                                Case Is > 0
                                    DebugPrint("OrderExit   R:D008-3", "Log.txt")
                                    OrderExit = -2
                                    out状態 = "失敗(一括返済処理エラー)"
                                    Return OrderExit
                            End Select
                            Threading.Thread.Sleep(m_option_sleep)

                            Exit For
                        End If

                    Next

                Else

                    DebugPrint("OrderExit   R:D008-4", "Log.txt")

                    DebugMsgBox("保有株の約定価格が分かれているため、自動的に手仕舞い指定ができません。" & vbLf & vbLf & "ブラウザ(IE)の画面を確認し、数量の欄に手仕舞う数値を入力して「建玉確定」をクリックしてから、このダイアログのOKボタンを押して下さい", vbOKOnly, "手動入力のお願い")
                End If
            End If

            DebugPrint("OrderExit   R:D009", "Log.txt")

            '逆指値の場合は逆指値の注文画面へのリンクをクリックする

            If InStr(a執行, "逆指", CompareMethod.Text) Then
                DebugPrint("OrderExit   R:D009-1", "Log.txt")

                ' Stop orders follow the first link whose href contains sellHOrderEntry.do? or
                ' buyHOrderEntry.do? to reach the stop-order form. The same search runs again
                ' after the quantity is entered.
                For Each tmp_link In tmp_html.getElementsByTagName("a")

                    tmp_j = InStr(tmp_link.href, "sellHOrderEntry.do?", CompareMethod.Text)
                    If tmp_j = 0 Then
                        tmp_j = InStr(tmp_link.href, "buyHOrderEntry.do?", CompareMethod.Text)
                    End If
                    If tmp_j Then
                        tmp_link.click()
                        Select Case IE_CompleteM(ObjIE_SBI, "", 10, 10)
                            Case Is > 0
                                OrderExit = -2
                                out状態 = "失敗(逆指値画面表示エラー)"
                                Return OrderExit
                        End Select
                        Threading.Thread.Sleep(m_option_sleep)

                        Exit For
                    End If

                Next
            End If

            DebugPrint("OrderExit   R:D010", "Log.txt")

            ' Margin close-outs use sum_quantity. When it is missing, the method returns 0 with a
            ' status saying the close-out may already be placed. After the quantity is typed,
            ' 注文入力へ is clicked to reach the order form.
            If is信用 Then
                If IsNothing(tmp_html.all.item("sum_quantity")) Then
                    DebugPrint("OrderExit   R:D010-1", "Log.txt")

                    OrderExit = 0
                    out状態 = "失敗(手仕舞い発注済の可能性あり)"
                    GoTo L0
                End If
                DebugPrint("OrderExit   R:D010-2", "Log.txt")
                '数量入力
                tmp_InputElement = tmp_html.all.item("sum_quantity")
                tmp_InputElement.value = Trim(Str(Math.Abs(aNum)))

                '注文入力画面へのボタンをクリックする
                For Each tmp_InputElement In tmp_html.getElementsByTagName("input")
                    If tmp_InputElement.value = "注文入力へ" Then
                        DebugPrint("OrderExit   R:D010-3", "Log.txt")
                        tmp_InputElement.click()

                        Threading.Thread.Sleep(m_option_sleep)
                        Exit For
                    End If
                Next
                Select Case IE_CompleteM(ObjIE_SBI, "", 10, 10)
                    Case Is > 0
                        DebugPrint("OrderExit   R:D010-4", "Log.txt")
                        OrderExit = -2
                        out状態 = "失敗(注文入力画面表示エラー)"
                        Return OrderExit
                End Select
                Threading.Thread.Sleep(m_option_sleep)

                ' Scans the session links, whose href contains jsessionid=. One that already
                ' carries selectedmarket= for the mapped market ends the search, and one with
                ' open_market= for it is clicked. A failed wait is retried once before returning
                ' -2. With an empty market, the selectedmarket= test matches the first session
                ' link that has that parameter.
                For Each tmp_link In tmp_html.getElementsByTagName("a")
                    If InStr(tmp_link.href, "jsessionid=", CompareMethod.Text) Then
                        If InStr(LCase(tmp_link.href), "selectedmarket=" & LCase(tmp_Market), CompareMethod.Text) Then
                            Exit For
                        End If

                        If InStr(LCase(tmp_link.href), "open_market=" & LCase(tmp_Market), CompareMethod.Text) Then
                            tmp_link.click()
                            Select Case IE_CompleteM(ObjIE_SBI, "", 10, 10)
                                Case Is > 0
                                    Select Case IE_CompleteM(ObjIE_SBI, "", 10, 10)
                                        Case Is > 0
                                            DebugPrint("OrderExit   R:D010-6", "Log.txt")
                                            OrderExit = -2
                                            out状態 = "失敗(市場選択エラー)"
                                            Return OrderExit
                                    End Select
                            End Select
                            Threading.Thread.Sleep(m_option_sleep)
                            Exit For
                        End If
                    End If
                Next
            Else

                ' Cash close-outs fill the plain quantity box, and a missing box is reported as
                ' for margin.
                If IsNothing(tmp_html.all.item("quantity")) Then
                    DebugPrint("OrderExit   R:D010-7", "Log.txt")
                    OrderExit = 0
                    out状態 = "失敗(手仕舞い発注済の可能性あり)"
                    GoTo L0
                End If
                DebugPrint("OrderExit   R:D010-8", "Log.txt")
                '数量入力
                tmp_InputElement = tmp_html.all.item("quantity")
                tmp_InputElement.value = Trim(Str(Math.Abs(aNum)))

            End If

            '逆指値の場合、発動値入力
            If InStr(a執行, "逆指", CompareMethod.Text) Then
                DebugPrint("OrderExit   R:D011", "Log.txt")

                For Each tmp_link In tmp_html.getElementsByTagName("a")

                    tmp_j = InStr(tmp_link.href, "sellHOrderEntry.do?", CompareMethod.Text)
                    If tmp_j = 0 Then
                        tmp_j = InStr(tmp_link.href, "buyHOrderEntry.do?", CompareMethod.Text)
                    End If
                    If tmp_j Then
                        DebugPrint("OrderExit   R:D011-1", "Log.txt")
                        tmp_link.click()
                        Select Case IE_CompleteM(ObjIE_SBI, "", 10, 10)
                            Case Is > 0
                                DebugPrint("OrderExit   R:D011-2", "Log.txt")
                                OrderExit = -2
                                out状態 = "失敗(逆指画面表示エラー)"
                                Return OrderExit
                        End Select
                        Threading.Thread.Sleep(m_option_sleep)

                        Exit For
                    End If

                Next
                DebugPrint("OrderExit   R:D012", "Log.txt")

                ' The trigger price is aValue, as in OrderEntry.
                tmp_InputElement = tmp_html.all.item("trigger_price")
                tmp_InputElement.value = Trim(Str(aValue))

            End If

            DebugPrint("OrderExit   R:D013", "Log.txt")

            ' Same code mapping as OrderEntry. Limit-type codes need a nonzero aValue, market-type
            ' codes are always written, and the two stop rules at the end override both.
            tmp_New = tmp_html.all.item("sasinari_kbn")
            '執行条件選択

            If a執行 = "指値" And aValue <> 0 Then
                tmp_New.value = " "

            End If

            If a執行 = "寄指" And aValue <> 0 Then
                tmp_New.value = "Z"

            End If

            If a執行 = "引指" And aValue <> 0 Then
                tmp_New.value = "I"

            End If

            If (a執行 = "不成" Or a執行 = "指成") And aValue <> 0 Then
                tmp_New.value = "F"

            End If


            If a執行 = "ＩＯＣ指" And aValue <> 0 Then
                tmp_New.value = "P"

            End If

            If a執行 = "成行" Then
                tmp_New.value = "N"
            End If

            If a執行 = "寄成" Then
                tmp_New.value = "Y"
            End If

            If a執行 = "引成" Then
                tmp_New.value = "H"
            End If

            If a執行 = "ＩＯＣ成" Then
                tmp_New.value = "O"
            End If

            '逆指で成行の場合
            If InStr(a執行, "逆指", CompareMethod.Text) And (IsNothing(a逆指値発動後指値) Or IsDBNull(a逆指値発動後指値) Or a逆指値発動後指値 = 0) Then
                tmp_New.value = "N"
            End If

            '逆指で指値の場合
            If InStr(a執行, "逆指", CompareMethod.Text) And a逆指値発動後指値 <> 0 Then
                tmp_New.value = " "
            End If

            DebugPrint("OrderExit   R:D014", "Log.txt")

            If InStr(a執行, "逆指", CompareMethod.Text) Then
                DebugPrint("OrderExit   R:D014-1", "Log.txt")
                tmp_InputElement = tmp_html.all.item("price")
                If Not a逆指値発動後指値 = 0 Then
                    DebugPrint("OrderExit   R:D014-2", "Log.txt")
                    tmp_InputElement.value = Trim(Str(a逆指値発動後指値))
                Else
                    tmp_InputElement.value = ""
                End If
            Else
                DebugPrint("OrderExit   R:D014-3", "Log.txt")
                tmp_InputElement = tmp_html.all.item("price")
                If Not aValue = 0 Then
                    DebugPrint("OrderExit   R:D014-4", "Log.txt")
                    tmp_InputElement.value = Trim(Str(aValue))
                Else
                    tmp_InputElement.value = ""
                End If
            End If

            DebugPrint("OrderExit   R:D015", "Log.txt")

            ' Same expiry rule as OrderEntry; a failed limit selection returns 0 directly,
            ' skipping L0.
            If (a執行 = "指値" Or a執行 = "逆指") And (a取引区分 <> "日計り" And a取引区分 <> "1日") Then

                '<<注文期限の設定>>
                'ラジオボタンによって有効期限の選択欄が定まる。
                '注文期限が「""(当日中)」の場合、「当日中」を選択し、それ以外の場合は「期間指定」を選択する

                If a注文期限 = "" Then
                    '当日中ラジオボタン選択
                    DebugPrint("OrderExit   R:D015-1", "Log.txt")
                    Call RadioClick(tmp_html, "caLiKbn", "today", errsw)

                Else
                    '期間指定ラジオボタン選択
                    DebugPrint("OrderExit   R:D015-2", "Log.txt")

                    Call RadioClick(tmp_html, "caLiKbn", "limit", errsw)

                    Call SelectItem(tmp_html, "limit", a注文期限, errsw) ' コンボボックスをコード指定して選択
                    If errsw = 1 Then
                        DebugPrint("OrderExit   R:D015-3", "Log.txt")
                        OrderExit = 0
                        out状態 = "失敗(注文期限指定エラー)"
                        Return OrderExit
                    End If
                End If
            End If

            '<<取引パスワードの入力>>

            DebugPrint("OrderExit   R:D016", "Log.txt")
            ' The PIN is typed only when a Password box exists.
            If IsNothing(tmp_html.all.item("Password")) Then

            Else
                DebugPrint("OrderExit   R:D016-1", "Log.txt")
                tmp_InputElement = tmp_html.all.item("Password")
                tmp_InputElement.value = m_pin '取引パスワード
                Threading.Thread.Sleep(m_option_sleep)

            End If

            Threading.Thread.Sleep(m_option_sleep)

            tmp_i = 0

            DebugPrint("OrderExit   R:D017", "Log.txt")

            ' Same button rule as OrderEntry, with tmp_i as the flag: 1 for 確認 and 2 for 注文発注. In
            ' test mode the method stops with 1 before the direct submit.
            For Each tmp_InputElement In tmp_html.getElementsByTagName("input")
                If tmp_InputElement.value = "確認" Then
                    tmp_i = 1
                    DebugPrint("OrderExit   R:D017-1", "Log.txt")
                    tmp_InputElement.click()
                    Threading.Thread.Sleep(m_option_sleep)

                    Exit For
                End If
                If tmp_InputElement.value = "注文発注" Then
                    tmp_i = 2
                    If m_option_Testmode Then
                        DebugPrint("OrderExit   R:D0187-2", "Log.txt")
                        OrderExit = 1
                        out状態 = "テスト成功"
                        Threading.Thread.Sleep(m_option_sleep)
                        GoTo L0
                    End If
                    DebugPrint("OrderExit   R:D017-3", "Log.txt")
                    tmp_InputElement.click()
                    Threading.Thread.Sleep(m_option_sleep)

                    Exit For
                End If
            Next

            Select Case IE_CompleteM(ObjIE_SBI, "", 10, 10)
                Case Is > 0
                    DebugPrint("OrderExit   R:D017-2", "Log.txt")
                    OrderExit = -2
                    out状態 = "失敗(注文確認画面表示エラー)"
                    Return OrderExit
            End Select

            Threading.Thread.Sleep(m_option_sleep)


            DebugPrint("OrderExit   R:D018", "Log.txt")

            ' Checks a shorter list of rejection texts than OrderEntry; the first match decides
            ' result and status.
            tmp_j = InStr(tmp_html.body.innerHTML, "翌日基準値算出中", CompareMethod.Text)
            If tmp_j Then
                DebugPrint("OrderExit   R:D018-1", "Log.txt")
                OrderExit = -2
                out状態 = "失敗(翌日基準値算出中)"
                Excelを手前に設定()
                DebugMsgBox("翌日基準値算出中のためご注文を受け付けできません。", 262160, "")
                GoTo L0
            End If

            tmp_j = InStr(tmp_html.body.innerHTML, "取引パスワードが違", CompareMethod.Text)
            If tmp_j Then
                DebugPrint("OrderExit   R:D018-2", "Log.txt")
                OrderExit = -2
                out状態 = "失敗(取引パスワードが違います)"
                Excelを手前に設定()
                DebugMsgBox("取引パスワードが違います。", 262160, "")

                GoTo L0
            End If

            tmp_j = InStr(tmp_html.body.innerHTML, "売買単位が誤っております", CompareMethod.Text)
            If tmp_j Then
                DebugPrint("OrderExit   R:D018-3", "Log.txt")
                OrderExit = 0
                out状態 = "失敗(売買単位NG)"
                GoTo L0
            End If

            tmp_j = InStr(tmp_html.body.innerHTML, "値幅制限を超えています", CompareMethod.Text)
            If tmp_j Then
                DebugPrint("OrderExit   R:D018-4", "Log.txt")
                OrderExit = 0
                out状態 = "失敗(指値が制限値幅の範囲外)"
                GoTo L0
            End If

            tmp_j = InStr(tmp_html.body.innerHTML, "指値注文の注文を執行するための参照価格は当日の制限値幅の範囲内で設定してください。", CompareMethod.Text)
            If tmp_j Then
                DebugPrint("OrderExit   R:D018-5", "Log.txt")
                OrderExit = 0
                out状態 = "失敗(逆指値が制限値幅の範囲外)"
                GoTo L0
            End If

            tmp_j = InStr(tmp_html.body.innerHTML, "預り残高が不足", CompareMethod.Text)
            If tmp_j Then
                DebugPrint("OrderExit   R:D018-5-2", "Log.txt")
                OrderExit = 0
                out状態 = "失敗(注文可能株数不足)"
                GoTo L0
            End If

            DebugPrint("OrderExit   R:D018-6", "Log.txt")
            DebugPrint("OrderExit   R:D018-7", "Log.txt")

            out状態 = "成功"

            ' With a confirmation page, the titletext div must contain 注文確認. Test mode then stops
            ' with 1; otherwise 注文発注 is clicked and the result page awaited.
            If tmp_i = 1 Then

                For Each HTMLDiv In tmp_html.getElementsByTagName("div")
                    If HTMLDiv.className = "titletext" Then
                        tmp_divid = HTMLDiv.innerText
                        If InStr(tmp_divid, "注文確認", CompareMethod.Text) = 0 Then
                            DebugPrint("OrderExit   R:D018-8", "Log.txt")
                            OrderExit = 0
                            out状態 = "失敗(注文入力エラー)"
                            GoTo L0
                        End If
                        Exit For
                    End If
                Next

                DebugPrint("OrderExit   R:D019", "Log.txt")
                If m_option_Testmode Then
                    DebugPrint("OrderEntry   R:D021", "Log.txt")
                    OrderExit = 1
                    out状態 = "テスト成功"
                    Threading.Thread.Sleep(m_option_sleep)
                    GoTo L0
                Else
                    '確認画面がある場合、ここで注文発注ボタンを押す
                    For Each tmp_InputElement In tmp_html.getElementsByTagName("input")
                        If tmp_InputElement.value = "注文発注" Then
                            DebugPrint("OrderExit   R:D019-1", "Log.txt")
                            tmp_InputElement.click()

                            Exit For
                        End If
                    Next

                    Select Case IE_CompleteM(ObjIE_SBI, "", 10, 10)
                        Case Is > 0
                            DebugPrint("OrderExit   R:D019-2", "Log.txt")
                            OrderExit = -2
                            out状態 = "失敗(注文発注処理エラー)"
                            Return OrderExit
                    End Select
                    Threading.Thread.Sleep(m_option_sleep)

                End If
            End If

            DebugPrint("OrderExit   R:D0020", "Log.txt")

            ' Acceptance is judged by "ご注文を受付" alone. Without it the result is 0, raised to -2
            ' with a message for the next-day base price text.
            If InStr(tmp_html.body.innerHTML, "ご注文を受付", CompareMethod.Text) > 0 Then
                tmp_j = 1
            Else
                tmp_j = 0
            End If

            If tmp_j <> 0 And Not IsDBNull(tmp_j) Then
                DebugPrint("OrderExit   R:D020-1", "Log.txt")
                OrderExit = 1 '注文完了
                out状態 = "成功"
            Else
                DebugPrint("OrderExit   R:D020-2", "Log.txt")
                OrderExit = 0
                out状態 = "失敗(注文処理)"

                tmp_j = InStr(tmp_html.body.innerHTML, "翌日基準値算出中", CompareMethod.Text)
                If tmp_j Then
                    DebugPrint("OrderExit   R:D020-3", "Log.txt")
                    OrderExit = -2
                    out状態 = "失敗(翌日基準値算出中)"
                    Excelを手前に設定()
                    DebugMsgBox("翌日基準値算出中のためご注文を受け付けできません。", 262160, "")
                End If

            End If

            Threading.Thread.Sleep(m_option_sleep)


        End If

' Normal exit for the GoTo paths; it refreshes both order-list addresses. Paths that leave by
' Return skip it.
L0:
        DebugPrint("OrderExit   R:D021", "Log.txt")
        m_Shinyou_Url = "https://k.sbisec.co.jp/bsite/member/stock/orderList.do?cayen.comboOff=1"
        m_Genbutsu_Url = "https://k.sbisec.co.jp/bsite/member/stock/orderList.do?cayen.comboOff=1"

        '処理はすべて完了！
        On Error GoTo 0

        Exit Function

' Error exit: reports through PutErrorMessage and returns -2.
L1:
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message(), Err.Description, out状態)

        DebugPrint("OrderExit   R:D022", "Log.txt")

        On Error GoTo 0
        OrderExit = -2
        Exit Function

    End Function

    'ポジション一覧を取り出す(信用建玉一覧、現物一覧を連続取得)
    Public Function GetPositionList(ByRef OUT状態 As String) As String

        ' Reads margin positions and then cash holdings page by page, and returns editlist's text
        ' for all rows. Any page that cannot be shown returns "" with OUT状態 set. An unexpected
        ' error reaches L1, which also quits the browser.
        On Error GoTo L1

        DebugPrint(Me.GetType.FullName, "Log.txt")

        OUT状態 = ""

        ErrCD = 0

        DebugPrint("GetPositionList   R:D000", "Log.txt")

        GetPositionList = ""

        Dim tmp_html As MSHTML.HTMLDocument
        Dim ary_html() As String

        ' Highest row index. Rows start at 1, so at most 1000 fit; a further row raises and ends
        ' at L1.
        Const mc_Max_cnt As Integer = 1000

        Dim tmp_a As Object
        Dim tmp_str_html As String
        ' Columns 1 to 7 hold code, info text, name, quantity, the kind text, the text before the
        ' slash in the kind cell, and an empty value; row 0 and column 0 stay unused.
        Dim tmp_ary_anser(mc_Max_cnt, 7) As String
        Dim tmp_int_pagenum As Integer

        Dim tmp_str_body_html As String
        Dim tmp_int_pagestart As Integer

        Dim tmp_int_articlenum As Integer

        Dim tmp_int_pagerevenum As Integer

        Dim tmp_int_tmp1_int_start As Integer
        Dim tmp_int_tmp2_int_start As Integer
        Dim tmp_int_tmp3_int_start As Integer


        Dim tmp_str_targetCode As String
        Dim tmp_str_company_name As String
        Dim tmp_str_info As String
        Dim tmp_str_hoyu As String
        Dim tmp_str_kubun As String
        Dim tmp_str_nanminushu As String
        On Error Resume Next

        tmp_html = ObjIE_SBI.Document
        If InStr(LCase(tmp_html.url), "sbisec.co.jp/bsite/", CompareMethod.Text) = 0 Then
            DebugPrint("GetPositionList   R:D001", "Log.txt")
            ObjIE_SBI.Quit()
            ObjIE_SBI = Nothing
        Else

            DebugPrint("GetPositionList   R:D002", "Log.txt")

            errsw = 1
            For Each tmp_a In tmp_html.getElementsByTagName("a")
                If InStr(StrConv(Replace(LCase(tmp_a.outerHTML), """", ""), vbNarrow), StrConv(LCase("SBI証券　バックアップサイト"), vbNarrow), CompareMethod.Text) > 0 Then
                    errsw = 0
                    tmp_a.click()
                End If
            Next
            If errsw = 1 Then
                DebugPrint("GetPositionList   R:D002-1", "Log.txt")
                ObjIE_SBI.Quit()
                ObjIE_SBI = Nothing
            Else
                If IE_CompleteM(ObjIE_SBI, "取引／株価照会", 10, 2000) Then '何もページがないとアボートになるときがあるのと、Quitしてから開くと時間がかかるので、応急処置
                    DebugPrint("GetPositionList   R:D002-2", "Log.txt")
                    ObjIE_SBI.Quit()
                    ObjIE_SBI = Nothing
                End If
            End If
        End If
        On Error GoTo 0

        On Error GoTo L1

        DebugPrint("GetPositionList   R:D003", "Log.txt")

        ' A failed Login returns an empty list. ErrCD 4 is reported here as サービス停止中, which differs
        ' from the order methods.
        If ObjIE_SBI Is Nothing Or IsDBNull(ObjIE_SBI) Then
            Logout() '呼出側のLogoutコールは不要になった

            If Not Login() Then '呼出側のLoginコールは不要になった
                If (ErrCD = 1) Then
                    DebugPrint("GetPositionList   R:D003-1", "Log.txt")
                    OUT状態 = "ログイン失敗(IE TimeOut)"
                ElseIf ErrCD = 2 Then
                    DebugPrint("GetPositionList   R:D003-2", "Log.txt")
                    OUT状態 = "ログイン失敗(画面表示エラー)"
                ElseIf ErrCD = 3 Then
                    DebugPrint("GetPositionList   R:D003-3", "Log.txt")
                    OUT状態 = "ログイン失敗(ID/PW不正)"
                ElseIf ErrCD = 4 Then
                    DebugPrint("GetPositionList   R:D003-4", "Log.txt")
                    OUT状態 = "ログイン失敗(サービス停止中)"
                ElseIf ErrCD = 9 Then
                    DebugPrint("GetPositionList   R:D003-5", "Log.txt")
                    OUT状態 = "ログイン失敗(システムエラー)"
                End If

                GetPositionList = ""
                Exit Function
            End If
        End If

        '信用建玉一覧
        DebugPrint("GetPositionList   R:D004", "Log.txt")
        ' The margin list is read first; a timeout or failure here returns "" before the cash list
        ' is opened.
        ObjIE_SBI.Navigate("https://k.sbisec.co.jp/bsite/member/acc/positionList.do", 4)

        Select Case IE_CompleteL(ObjIE_SBI, 確認文, 10, 10000)
            Case 1
                DebugPrint("GetPositionList   R:D004-1", "Log.txt")
                DebugMsgBox("信用建玉一覧表示でタイムアウトが発生しました。", 262160, "")
                OUT状態 = "信用建玉一覧表示でタイムアウト"
                GetPositionList = ""
                Exit Function
            Case 2
                DebugPrint("GetPositionList   R:D004-2", "Log.txt")
                DebugMsgBox("信用建玉一覧表示でシステムエラーが発生しました。", 262160, "")
                OUT状態 = "信用建玉一覧表示エラー"
                GetPositionList = ""
                Exit Function
        End Select

        Threading.Thread.Sleep(m_option_sleep)

        tmp_html = ObjIE_SBI.Document
        tmp_str_html = LCase(tmp_html.body.innerHTML)

        ' Holds the page addresses to read, starting at index 0; the margin and cash passes reuse
        ' it.
        ReDim ary_html(1024)

        DebugPrint("GetPositionList   R:D005", "Log.txt")

        ary_html(tmp_int_pagenum) = "https://k.sbisec.co.jp/bsite/member/acc/positionList.do?cayen.position_list_display=0&page=" & CStr(tmp_int_pagenum)
        tmp_int_pagenum = tmp_int_pagenum + 1
        tmp_int_pagestart = 1

        ' No "page=" in the first page means a single page, and a "page=" preceded by mbox is
        ' treated the same way. Otherwise pages 1, 2 and so on are opened until one shows the
        ' 1～10件( heading, and each page before it is recorded. Example: when page 3 shows that
        ' heading, pages 0 to 2 are recorded and read.
        tmp_int_pagestart = InStr(tmp_int_pagestart, tmp_str_html, "page=", CompareMethod.Text)
        If tmp_int_pagestart = 0 Then
            DebugPrint("GetPositionList   R:D005-1", "Log.txt")
        Else
            If (tmp_int_pagestart <> 0) And Mid(tmp_str_html, tmp_int_pagestart - 4, 4) = "mbox" Then
                DebugPrint("GetPositionList   R:D005-1-2", "Log.txt")
            Else
                DebugPrint("GetPositionList   R:D005-2", "Log.txt")

                Do

                    ObjIE_SBI.Navigate("https://k.sbisec.co.jp/bsite/member/acc/positionList.do?cayen.position_list_display=0&page=" & CStr(tmp_int_pagenum), 4)

                    Select Case IE_CompleteL(ObjIE_SBI, 確認文, 10, 10000)
                        Case 1
                            DebugPrint("GetPositionList   R:D005-3", "Log.txt")
                            DebugMsgBox("次ページ表示でタイムアウトが発生しました。", 262160, "")
                            OUT状態 = "次ページ表示でタイムアウト"
                            GetPositionList = ""
                            Exit Function
                        Case 2
                            DebugPrint("GetPositionList   R:D005-4", "Log.txt")
                            DebugMsgBox("次ページ表示でシステムエラーが発生しました。", 262160, "")
                            OUT状態 = "次ページ表示エラー"
                            GetPositionList = ""
                            Exit Function
                    End Select
                    Threading.Thread.Sleep(m_option_sleep)

                    tmp_str_html = LCase(tmp_html.body.innerHTML)

                    tmp_int_pagestart = InStr(tmp_str_html, "1～10件(", CompareMethod.Text)
                    If tmp_int_pagestart Then
                        DebugPrint("GetPositionList   R:D005-5", "Log.txt")
                        Exit Do
                    End If

                    ary_html(tmp_int_pagenum) = "https://k.sbisec.co.jp/bsite/member/acc/positionList.do?cayen.position_list_display=0&page=" & CStr(tmp_int_pagenum)
                    tmp_int_pagenum = tmp_int_pagenum + 1
                Loop

            End If
        End If

        DebugPrint("GetPositionList   R:D006", "Log.txt")
        tmp_int_articlenum = 0

        ' Each recorded page is opened again and parsed. Rows from all pages go into one array,
        ' numbered on from the previous page.
        For tmp_int_pagerevenum = 0 To tmp_int_pagenum - 1
            DebugPrint("GetPositionList   R:D006-1", "Log.txt")
            ObjIE_SBI.Navigate(ary_html(tmp_int_pagerevenum), 4)
            Select Case IE_CompleteL(ObjIE_SBI, 確認文, 10, 10000)
                Case 1
                    DebugPrint("GetPositionList   R:D006-2", "Log.txt")
                    DebugMsgBox("次ページ表示でタイムアウトが発生しました。", 262160, "")
                    OUT状態 = "次ページ表示でタイムアウト"

                    GetPositionList = ""
                    Exit Function
                Case 2
                    DebugPrint("GetPositionList   R:D006-3", "Log.txt")
                    DebugMsgBox("次ページ表示でシステムエラーが発生しました。", 262160, "")
                    OUT状態 = "次ページ表示エラー"
                    GetPositionList = ""
                    Exit Function
            End Select
            Threading.Thread.Sleep(m_option_sleep)

            tmp_str_body_html = tmp_html.body.innerHTML

            ' A missing body ends the method with a reset message and returns the value set so
            ' far, which is "".
            If IsNothing(tmp_str_body_html) Then
                DebugPrint("GetPositionList   R:D006-4", "Log.txt")

                Excelを手前に設定()
                DebugMsgBox("エラーが発生しました。接続リセットをお試しください", 262160, "")
                OUT状態 = "失敗(エラーが発生しました。接続リセットをお試しください)"
                Return GetPositionList
            End If

            tmp_str_html = LCase(tmp_str_body_html)

            ' Line feeds become spaces, so text cut out of the HTML stays on one line.
            tmp_str_html = Replace(tmp_str_html, vbLf, " ")

            DebugPrint("GetPositionList   R:D007", "Log.txt")

            tmp_int_pagestart = 1
            Do
                ' Each margin row begins at a positionDetail link. Every later search starts after
                ' the previous part, so a missing marker ends this page's loop and keeps the rows
                ' already read.
                tmp_int_pagestart = InStr(tmp_int_pagestart, tmp_str_html, LCase("/bsite/member/acc/positionDetail.do?brand_cd="), CompareMethod.Text)

                If tmp_int_pagestart = 0 Then
                    DebugPrint("GetPositionList   R:D007-1", "Log.txt")
                    Exit Do
                End If
                'コードを抜き取る
                tmp_int_pagestart = tmp_int_pagestart + Len("/bsite/member/acc/positionDetail.do?brand_cd=")
                ' The code is taken as exactly four characters after brand_cd=, and the name
                ' search starts after them.
                tmp_int_tmp1_int_start = tmp_int_pagestart + Len("xxxx")
                tmp_str_targetCode = Mid(tmp_str_html, tmp_int_pagestart, Len("xxxx"))


                tmp_int_pagestart = tmp_int_tmp1_int_start

                tmp_int_tmp2_int_start = InStr(tmp_int_pagestart, tmp_str_html, ">", CompareMethod.Text)
                If tmp_int_tmp2_int_start = 0 Then
                    DebugPrint("GetPositionList   R:D007-2", "Log.txt")
                    Exit Do
                End If
                tmp_int_tmp2_int_start = tmp_int_tmp2_int_start + Len(">")

                tmp_int_tmp3_int_start = InStr(tmp_int_tmp2_int_start, tmp_str_html, "</a>", CompareMethod.Text)
                If tmp_int_tmp3_int_start = 0 Then
                    DebugPrint("GetPositionList   R:D007-3", "Log.txt")
                    Exit Do
                End If

                tmp_str_company_name = Mid(tmp_str_html, tmp_int_tmp2_int_start, tmp_int_tmp3_int_start - tmp_int_tmp2_int_start)

                tmp_int_pagestart = tmp_int_tmp3_int_start + Len("</a>")

                ' tmp_str_info is the text between the first two &nbsp; after the name.
                tmp_int_tmp1_int_start = InStr(tmp_int_pagestart, tmp_str_html, "&nbsp;", CompareMethod.Text)
                If tmp_int_tmp1_int_start = 0 Then
                    DebugPrint("GetPositionList   R:D007-4", "Log.txt")
                    Exit Do
                End If
                tmp_int_tmp1_int_start = tmp_int_tmp1_int_start + Len("&nbsp;")

                tmp_int_tmp2_int_start = InStr(tmp_int_tmp1_int_start, tmp_str_html, "&nbsp;", CompareMethod.Text)
                If tmp_int_tmp2_int_start = 0 Then
                    DebugPrint("GetPositionList   R:D007-5", "Log.txt")
                    Exit Do
                End If
                tmp_str_info = Mid(tmp_str_html, tmp_int_tmp1_int_start, tmp_int_tmp2_int_start - tmp_int_tmp1_int_start)

                tmp_int_pagestart = tmp_int_tmp2_int_start + Len("&nbsp;")

                '建区分

                tmp_int_tmp1_int_start = InStr(tmp_int_pagestart, tmp_str_html, LCase("noWrap"), CompareMethod.Text)
                If tmp_int_tmp1_int_start = 0 Then
                    DebugPrint("GetPositionList   R:D007-6", "Log.txt")
                    Exit Do
                End If
                tmp_int_tmp1_int_start = tmp_int_tmp1_int_start + Len("noWrap")

                tmp_int_tmp1_int_start = InStr(tmp_int_tmp1_int_start, tmp_str_html, LCase(">"), CompareMethod.Text)
                If tmp_int_tmp1_int_start = 0 Then
                    DebugPrint("GetPositionList   R:D007-7", "Log.txt")
                    Exit Do
                End If
                tmp_int_tmp1_int_start = tmp_int_tmp1_int_start + Len(">")

                ' The cell after the next nowrap is split at its first "/": the text before it
                ' goes to column 6, and the trimmed text after it, up to </td>, to column 5. LCase
                ' is applied to markers because the HTML was lowercased.
                tmp_int_tmp2_int_start = InStr(tmp_int_tmp1_int_start, tmp_str_html, "/", CompareMethod.Text)
                If tmp_int_tmp2_int_start = 0 Then
                    DebugPrint("GetPositionList   R:D007-8", "Log.txt")
                    Exit Do
                End If
                tmp_str_nanminushu = Mid(tmp_str_html, tmp_int_tmp1_int_start, tmp_int_tmp2_int_start - tmp_int_tmp1_int_start)
                tmp_int_tmp1_int_start = tmp_int_tmp2_int_start + Len("/")
                tmp_int_tmp2_int_start = tmp_int_tmp1_int_start
                tmp_int_tmp3_int_start = InStr(tmp_int_tmp2_int_start, tmp_str_html, LCase("</TD>"), CompareMethod.Text)
                If tmp_int_tmp3_int_start = 0 Then ' 建区分の範囲が分からない
                    DebugPrint("GetPositionList   R:D007-9", "Log.txt")
                    Exit Do
                Else
                    tmp_str_kubun = Mid(tmp_str_html, tmp_int_tmp2_int_start, tmp_int_tmp3_int_start - tmp_int_tmp2_int_start)
                    tmp_str_kubun = Trim(tmp_str_kubun)
                End If

                tmp_int_pagestart = tmp_int_tmp3_int_start + Len("</TD>")

                ' The quantity comes from the nowrap cell after 建株数, up to the first 株.
                tmp_int_tmp1_int_start = InStr(tmp_int_pagestart, tmp_str_html, "建株数", CompareMethod.Text)
                If tmp_int_tmp1_int_start = 0 Then
                    DebugPrint("GetPositionList   R:D007-10", "Log.txt")
                    Exit Do
                End If

                tmp_int_tmp1_int_start = InStr(tmp_int_tmp1_int_start, tmp_str_html, LCase("noWrap"), CompareMethod.Text)
                If tmp_int_tmp1_int_start = 0 Then
                    DebugPrint("GetPositionList   R:D007-11", "Log.txt")
                    Exit Do
                End If
                tmp_int_tmp1_int_start = tmp_int_tmp1_int_start + Len("noWrap")


                tmp_int_tmp1_int_start = InStr(tmp_int_tmp1_int_start, tmp_str_html, ">", CompareMethod.Text)
                If tmp_int_tmp1_int_start = 0 Then
                    DebugPrint("GetPositionList   R:D007-12", "Log.txt")
                    Exit Do
                End If
                tmp_int_tmp1_int_start = tmp_int_tmp1_int_start + Len(">")

                tmp_int_tmp2_int_start = InStr(tmp_int_tmp1_int_start, tmp_str_html, "株", CompareMethod.Text)
                If tmp_int_tmp2_int_start = 0 Then
                    DebugPrint("GetPositionList   R:D007-13", "Log.txt")
                    Exit Do
                End If

                DebugPrint("GetPositionList   R:D007-14", "Log.txt")

                tmp_str_hoyu = Mid(tmp_str_html, tmp_int_tmp1_int_start, tmp_int_tmp2_int_start - tmp_int_tmp1_int_start)
                ' Int converts the quantity text to a number. Text that is not numeric raises, and
                ' L1 then returns "" and quits the browser.
                tmp_str_hoyu = Int(tmp_str_hoyu)


                tmp_int_pagestart = tmp_int_tmp2_int_start + 1

                ' Row numbers start at 1. Column 5 has <br> removed after Trimx, and column 7 is
                ' left empty.
                tmp_int_articlenum = tmp_int_articlenum + 1
                tmp_ary_anser(tmp_int_articlenum, 1) = tmp_str_targetCode
                tmp_ary_anser(tmp_int_articlenum, 2) = tmp_str_info
                tmp_ary_anser(tmp_int_articlenum, 3) = tmp_str_company_name
                tmp_ary_anser(tmp_int_articlenum, 4) = tmp_str_hoyu
                tmp_ary_anser(tmp_int_articlenum, 5) = Replace(Trimx(tmp_str_kubun, 0), "<br>", "")
                tmp_ary_anser(tmp_int_articlenum, 6) = Trimx(tmp_str_nanminushu, 0)
                tmp_ary_anser(tmp_int_articlenum, 7) = ""

            Loop


        Next

        '現物株一覧を取得してtmp_ary_anserに格納する

        DebugPrint("GetPositionList   R:D008", "Log.txt")
        ' The cash holdings list follows the margin pages and has its own paging.
        ObjIE_SBI.Navigate("https://k.sbisec.co.jp/bsite/member/acc/holdStockList.do", 4)

        Select Case IE_CompleteL(ObjIE_SBI, 確認文, 10, 10000)
            Case 1
                DebugPrint("GetPositionList   R:D008-1", "Log.txt")
                DebugMsgBox("保有証券一覧表示でタイムアウトが発生しました。", 262160, "")
                OUT状態 = "保有証券一覧表示でタイムアウト"
                GetPositionList = ""
                Exit Function
            Case 2
                DebugPrint("GetPositionList   R:D008-1", "Log.txt")
                DebugMsgBox("保有証券一覧表示でシステムエラーが発生しました。", 262160, "")
                OUT状態 = "保有証券一覧表示エラー"
                GetPositionList = ""
                Exit Function
        End Select

        Threading.Thread.Sleep(m_option_sleep)

        tmp_str_html = LCase(tmp_html.body.innerHTML)

        tmp_int_pagenum = 0
        ary_html(tmp_int_pagenum) = "https://k.sbisec.co.jp/bsite/member/acc/holdStockList.do?cayen.holdStock_list_display=0&page=" & CStr(tmp_int_pagenum)
        tmp_int_pagenum = tmp_int_pagenum + 1

        DebugPrint("GetPositionList   R:D009", "Log.txt")
        tmp_int_pagestart = 1
        ' Here an error during the link scan only ends the scan through L0. One case is Mid
        ' raising when "page=" lies within the first four characters.
        On Error GoTo L0
        Do

            ' Each "page=" not preceded by mbox adds the next page number. Example: links with
            ' page=1 and page=2 give pages 0, 1 and 2. The loop stops at the first mbox link or
            ' when none remain.
            tmp_int_pagestart = InStr(tmp_int_pagestart, tmp_str_html, "page=", CompareMethod.Text)
            If tmp_int_pagestart <= 0 Then
                DebugPrint("GetPositionList   R:D009-1", "Log.txt")
                Exit Do
            End If
            If (tmp_int_pagestart <> 0) And Mid(tmp_str_html, tmp_int_pagestart - 4, 4) = "mbox" Then
                DebugPrint("GetPositionList   R:D009-1-2", "Log.txt")

                Exit Do
            End If

            DebugPrint("GetPositionList   R:D009-2", "Log.txt")

            tmp_int_pagestart = tmp_int_pagestart + Len("page=")

            ary_html(tmp_int_pagenum) = "https://k.sbisec.co.jp/bsite/member/acc/holdStockList.do?cayen.holdStock_list_display=0&page=" & CStr(tmp_int_pagenum)
            tmp_int_pagenum = tmp_int_pagenum + 1

        Loop
' Restores the normal handler before the parsing pass.
L0:
        On Error GoTo L1

        DebugPrint("GetPositionList   R:D010", "Log.txt")

        For tmp_int_pagerevenum = 0 To tmp_int_pagenum - 1

            DebugPrint("GetPositionList   R:D011", "Log.txt")

            ObjIE_SBI.Navigate(ary_html(tmp_int_pagerevenum), 4)
            Select Case IE_CompleteL(ObjIE_SBI, 確認文, 10, 10000)
                Case 1
                    DebugPrint("GetPositionList   R:D011-1", "Log.txt")
                    DebugMsgBox("次ページ表示でタイムアウトが発生しました。", 262160, "")
                    OUT状態 = "次ページ表示でタイムアウト"
                    GetPositionList = ""
                    Exit Function
                Case 2
                    DebugPrint("GetPositionList   R:D011-2", "Log.txt")
                    DebugMsgBox("次ページ表示でシステムエラーが発生しました。", 262160, "")
                    OUT状態 = "次ページ表示エラー"
                    GetPositionList = ""
                    Exit Function
            End Select

            Threading.Thread.Sleep(m_option_sleep)

            tmp_str_body_html = tmp_html.body.innerHTML
            DebugPrint("GetPositionList   R:D012", "Log.txt")

            tmp_str_html = LCase(tmp_str_body_html)

            tmp_str_html = Replace(tmp_str_html, vbLf, " ")

            tmp_int_pagestart = 1
            Do
                ' Cash rows start at a company_code= link with a 4-character code. tmp_str_info
                ' runs from the first &nbsp; after the name to </td>. Columns 5 and 6 are fixed to
                ' 現物 and 買建. The quantity is read after 保有, the same way as in the margin list.
                tmp_int_pagestart = InStr(tmp_int_pagestart, tmp_str_html, LCase("/bsite/member/acc/holdStockDetail.do?company_code="), CompareMethod.Text)
                If tmp_int_pagestart = 0 Then
                    DebugPrint("GetPositionList   R:D012-1", "Log.txt")

                    Exit Do 'ループを抜ける
                End If

                'コードを抜き取る
                tmp_int_pagestart = tmp_int_pagestart + Len("/bsite/member/acc/holdStockDetail.do?company_code=")
                tmp_str_targetCode = Mid(tmp_str_html, tmp_int_pagestart, Len("xxxx"))

                tmp_int_tmp1_int_start = tmp_int_pagestart + Len("xxxx")

                tmp_int_tmp2_int_start = InStr(tmp_int_tmp1_int_start, tmp_str_html, ">", CompareMethod.Text)
                If tmp_int_tmp2_int_start = 0 Then
                    DebugPrint("GetPositionList   R:D011-2", "Log.txt")
                    Exit Do
                End If

                tmp_int_tmp2_int_start = tmp_int_tmp2_int_start + Len(">")
                tmp_int_tmp3_int_start = InStr(tmp_int_tmp2_int_start, tmp_str_html, LCase("</a>"), CompareMethod.Text)
                If tmp_int_tmp3_int_start = 0 Then
                    DebugPrint("GetPositionList   R:D011-3", "Log.txt")
                    Exit Do
                End If

                tmp_str_company_name = Mid(tmp_str_html, tmp_int_tmp2_int_start, tmp_int_tmp3_int_start - tmp_int_tmp2_int_start)
                tmp_int_pagestart = tmp_int_tmp3_int_start + Len("</a>")

                tmp_int_tmp1_int_start = InStr(tmp_int_pagestart, tmp_str_html, LCase("&nbsp;"), CompareMethod.Text)
                If tmp_int_tmp1_int_start = 0 Then
                    DebugPrint("GetPositionList   R:D011-4", "Log.txt")
                    Exit Do
                End If
                tmp_int_tmp1_int_start = tmp_int_tmp1_int_start + Len("&nbsp;")

                tmp_int_tmp2_int_start = InStr(tmp_int_tmp1_int_start, tmp_str_html, LCase("</TD>"), CompareMethod.Text)
                If tmp_int_tmp2_int_start = 0 Then
                    DebugPrint("GetPositionList   R:D011-5", "Log.txt")
                    Exit Do
                End If

                tmp_str_info = Mid(tmp_str_html, tmp_int_tmp1_int_start, tmp_int_tmp2_int_start - tmp_int_tmp1_int_start)

                tmp_int_pagestart = tmp_int_tmp2_int_start + Len("</TD>")

                '現物の場合は区分固定

                tmp_str_nanminushu = "買建"
                ' Cash rows get fixed values in columns 5 and 6. The quantity follows 保有 and is
                ' read the same way as for margin.
                tmp_str_kubun = "現物"

                tmp_int_tmp1_int_start = InStr(tmp_int_pagestart, tmp_str_html, "保有", CompareMethod.Text)
                If tmp_int_tmp1_int_start = 0 Then ' 保有の範囲が分からない
                    DebugPrint("GetPositionList   R:D011-6", "Log.txt")
                    Exit Do
                End If

                tmp_int_tmp1_int_start = InStr(tmp_int_tmp1_int_start, tmp_str_html, LCase("noWrap"), CompareMethod.Text)
                If tmp_int_tmp1_int_start = 0 Then ' 保有の範囲が分からない
                    DebugPrint("GetPositionList   R:D011-7", "Log.txt")
                    Exit Do
                End If

                tmp_int_tmp1_int_start = tmp_int_tmp1_int_start + Len("noWrap")


                tmp_int_tmp1_int_start = InStr(tmp_int_tmp1_int_start, tmp_str_html, ">", CompareMethod.Text)
                If tmp_int_tmp1_int_start = 0 Then ' 保有の範囲が分からない
                    DebugPrint("GetPositionList   R:D011-8", "Log.txt")
                    Exit Do
                End If

                tmp_int_tmp1_int_start = tmp_int_tmp1_int_start + Len(">")

                tmp_int_tmp2_int_start = InStr(tmp_int_tmp1_int_start, tmp_str_html, "株", CompareMethod.Text)
                If tmp_int_tmp2_int_start = 0 Then
                    DebugPrint("GetPositionList   R:D011-9", "Log.txt")
                    Exit Do
                End If

                tmp_str_hoyu = Mid(tmp_str_html, tmp_int_tmp1_int_start, tmp_int_tmp2_int_start - tmp_int_tmp1_int_start)
                tmp_str_hoyu = Int(tmp_str_hoyu)

                tmp_int_pagestart = tmp_int_tmp2_int_start + 1

                tmp_int_articlenum = tmp_int_articlenum + 1
                tmp_ary_anser(tmp_int_articlenum, 1) = tmp_str_targetCode
                tmp_ary_anser(tmp_int_articlenum, 2) = tmp_str_info
                tmp_ary_anser(tmp_int_articlenum, 3) = tmp_str_company_name
                tmp_ary_anser(tmp_int_articlenum, 4) = tmp_str_hoyu
                tmp_ary_anser(tmp_int_articlenum, 5) = tmp_str_kubun
                tmp_ary_anser(tmp_int_articlenum, 6) = Trimx(tmp_str_nanminushu, 0)
                tmp_ary_anser(tmp_int_articlenum, 7) = ""
                DebugPrint("GetPositionList   R:D012", "Log.txt")

            Loop

        Next

        ' editlist receives the row count and the array and builds the returned text.
        GetPositionList = editlist(tmp_int_articlenum, tmp_ary_anser)

        DebugPrint("GetPositionList   R:D013", "Log.txt")

        '処理はすべて完了！
        On Error GoTo 0

        Exit Function

' Quitting here means the next call rebuilds the session through Logout and Login.
L1:
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message(), Err.Description, OUT状態)

        DebugPrint("GetPositionList   R:D014", "Log.txt")

        On Error GoTo 0
        GetPositionList = ""
        ObjIE_SBI.Quit()
        ObjIE_SBI = Nothing
        Exit Function

    End Function


    ''' <summary>
    ''' Returns an empty string on every call; no page is read.
    ''' </summary>
    Public Function GetShortStockList() As String

        GetShortStockList = ""

    End Function


    ''' <summary>
    ''' Cancels the open orders on the order list, filtered by aMode. Returns False for a login
    ''' failure, a page-load failure, a wrong password, a cancel not accepted, test mode or an
    ''' unexpected error, and OUT状態 holds the reason.
    ''' </summary>
    Public Function OrderAllCancel(ByVal aMode As Integer, ByRef OUT状態 As String) As Boolean
        'aMode 0:現物/信用すべて 1:現物のみ 2:信用のみ 3:立会外分売のみ

        On Error GoTo L0

        DebugPrint(Me.GetType.FullName, "Log.txt")

        OUT状態 = ""

        DebugPrint("OrderAllCancel R:000", "Log.txt")

        ' Starts True, and each failure branch below sets False before leaving, except the
        ' already-cancelled case.
        OrderAllCancel = True

        Dim tmp_html As MSHTML.HTMLDocument
        Dim tmp_a As Object
        Dim tmp_InputElement As MSHTML.HTMLInputElement
        Dim tmp_str_html As String

        On Error Resume Next
        tmp_html = ObjIE_SBI.Document
        If InStr(LCase(tmp_html.url), "sbisec.co.jp/bsite/", CompareMethod.Text) = 0 Then
            DebugPrint("OrderAllCancel R:000-1", "Log.txt")
            ObjIE_SBI.Quit()
            ObjIE_SBI = Nothing
        Else

            DebugPrint("OrderAllCancel R:000-2", "Log.txt")
            errsw = 1
            For Each tmp_a In tmp_html.getElementsByTagName("a")
                If InStr(StrConv(Replace(LCase(tmp_a.outerHTML), """", ""), vbNarrow), StrConv(LCase("SBI証券　バックアップサイト"), vbNarrow), CompareMethod.Text) > 0 Then
                    errsw = 0
                    tmp_a.click()
                End If
            Next
            If errsw = 1 Then
                DebugPrint("OrderAllCancel R:000-3", "Log.txt")
                ObjIE_SBI.Quit()
                ObjIE_SBI = Nothing
            Else
                If IE_CompleteM(ObjIE_SBI, "取引／株価照会", 10, 2000) Then '何もページがないとアボートになるときがあるのと、Quitしてから開くと時間がかかるので、応急処置
                    DebugPrint("OrderAllCancel R:000-4", "Log.txt")
                    ObjIE_SBI.Quit()
                    ObjIE_SBI = Nothing
                End If
            End If
        End If
        On Error GoTo 0

        On Error GoTo L0


        Dim tmp_lastnum As Integer
        Dim tmp_num As Integer
        Dim tmp_i As Integer
        Dim tmp_j As Integer

        ' Highest index for the cancel links collected in one pass of the outer loop.
        Const mc_Max_cnt As Integer = 1024
        DebugPrint("OrderAllCancel R:001", "Log.txt")
        If ObjIE_SBI Is Nothing Or IsDBNull(ObjIE_SBI) Then
            Logout() 'ログインが必要。呼出側のLogoutコールは不要になった
            If Not Login() Then '呼出側のLoginコールは不要になった
                If ErrCD = 1 Then
                    DebugPrint("OrderAllCancel R:001-1", "Log.txt")
                    OUT状態 = "ログイン失敗(IE TimeOut)"
                ElseIf ErrCD = 2 Then
                    DebugPrint("OrderAllCancel R:001-2", "Log.txt")
                    OUT状態 = "ログイン失敗(画面表示エラー)"
                ElseIf ErrCD = 3 Then
                    DebugPrint("OrderAllCancel R:001-3", "Log.txt")
                    OUT状態 = "ログイン失敗(ID/PW不正)"
                ElseIf ErrCD = 4 Then
                    DebugPrint("OrderAllCancel R:001-4", "Log.txt")
                    OUT状態 = "ログイン失敗(サービス停止中)"
                ElseIf ErrCD = 9 Then
                    DebugPrint("OrderAllCancel R:001-5", "Log.txt")
                    OUT状態 = "ログイン失敗(システムエラー)"
                End If

                OrderAllCancel = False
                Exit Function
            End If
        End If

        tmp_html = ObjIE_SBI.Document

        DebugPrint("OrderAllCancel R:002", "Log.txt")
        ' Each pass reloads the order list, collects the cancel links that match aMode, cancels
        ' them one by one, and starts over. The loop ends when the list says there are no unfilled
        ' orders or when a pass finds no matching link, so orders of other kinds stay open.
        Do

            DebugPrint("OrderAllCancel R:002-1", "Log.txt")
            ObjIE_SBI.Navigate("https://k.sbisec.co.jp/bsite/member/stock/orderList.do?cayen.comboOff=1", 4) ' 注文一覧

            Select Case IE_CompleteL(ObjIE_SBI, 確認文, 10, 10000)
                Case 1
                    DebugPrint("OrderAllCancel R:002-2", "Log.txt")
                    DebugMsgBox("注文取消/訂正画面表示でタイムアウトが発生しました。", 262160, "")
                    OrderAllCancel = False
                    OUT状態 = "注文取消/訂正画面表示でタイムアウト発生)"
                    Exit Function
                Case 2
                    DebugPrint("OrderAllCancel R:002-3", "Log.txt")

                    DebugMsgBox("注文取消/訂正画面表示処理に失敗しました｡", 262160, "")
                    OrderAllCancel = False
                    OUT状態 = "失敗(注文取消/訂正画面表示)"
                    Exit Function

            End Select

            Threading.Thread.Sleep(m_option_sleep)

            DebugPrint("OrderAllCancel R:003", "Log.txt")

            tmp_str_html = tmp_html.body.innerHTML

            '取消/訂正を抜き取る
            tmp_str_html = Replace(tmp_str_html, vbLf, " ")

            ' 「現在、お客様の株式未約定注文はございません。」と書いている
            If InStr(tmp_str_html, "現在、お客様の株式未約定注文はございません", CompareMethod.Text) Then
                DebugPrint("OrderAllCancel R:003-1", "Log.txt")
                Exit Do
            End If

            DebugPrint("OrderAllCancel R:003", "Log.txt")

            tmp_num = 1
            tmp_i = 1

            Dim tmp_ary_link() As String
            ReDim tmp_ary_link(mc_Max_cnt)
            tmp_lastnum = 0

            Do
                DebugPrint("OrderAllCancel R:004-1", "Log.txt")

                ' Finds the next cancel link in the lowercased HTML and takes its href up to the
                ' closing quote. The second search runs on the original text, which has the same
                ' length, so positions agree. The host is prepended and &amp; decoded to build the
                ' address.
                tmp_num = InStr(tmp_i, LCase(tmp_str_html), LCase("/bsite/member/stock/orderCancelEntry.do?"), CompareMethod.Text)

                If tmp_num = 0 Then
                    DebugPrint("OrderAllCancel R:004-2", "Log.txt")
                    Exit Do
                End If

                tmp_i = InStr(tmp_num, tmp_str_html, """", CompareMethod.Text)

                If tmp_i = 0 Then
                    DebugPrint("OrderAllCancel R:004-3", "Log.txt")
                    Exit Do
                End If

                Dim tmp_str_link As String
                Dim tmp_nb As Integer
                Dim tmp_nb2 As Integer

                Dim tmp_注文種別 As String

                tmp_str_link = "https://k.sbisec.co.jp" & Mid(tmp_str_html, tmp_num, tmp_i - tmp_num)
                tmp_str_link = Replace(tmp_str_link, "&amp;", "&")

                ' The order kind is the text from the first 取引 after the link up to the next 注文数.
                ' When 取引 is missing, InStr is given start 0 and raises, which ends at L0 with
                ' False.
                tmp_nb = InStr(tmp_i, tmp_str_html, "取引")
                tmp_nb2 = InStr(tmp_nb, tmp_str_html, "注文数")
                tmp_注文種別 = Mid(tmp_str_html, tmp_nb, tmp_nb2 - tmp_nb)

                ' And binds tighter than Or, so each mode is paired with its own test. Example:
                ' aMode 2 keeps a row whose kind text contains 信用, and aMode 0 keeps every row.
                If aMode = 0 Or _
            aMode = 1 And InStr(tmp_注文種別, "現物") > 0 Or _
            aMode = 2 And InStr(tmp_注文種別, "信用") > 0 Or _
            aMode = 3 And InStr(tmp_注文種別, "立会外分売") > 0 Then
                    DebugPrint("OrderAllCancel R:004-4", "Log.txt")
                    tmp_ary_link(tmp_lastnum) = tmp_str_link
                    tmp_lastnum = tmp_lastnum + 1
                End If

            Loop

            DebugPrint("OrderAllCancel R:005", "Log.txt")

            ' Test mode stops after the first collection pass with False and a message, whether or
            ' not links were found, and cancels nothing.
            If m_option_Testmode Then
                'Test中のため書き込み無し
                DebugPrint("OrderAllCancel R:005-1", "Log.txt")
                Excelを手前に設定()
                DebugMsgBox("テスト中のため取り消し処理しません", vbOKOnly)
                OrderAllCancel = False
                OUT状態 = "失敗(テスト中のため取り消し処理しません)"
                Exit Function
            Else
                If tmp_lastnum = 0 Then
                    '最終的に訂正/取消が無ければ終了
                    DebugPrint("OrderAllCancel R:005-2", "Log.txt")
                    Exit Do
                End If
            End If

            DebugPrint("OrderAllCancel R:006", "Log.txt")

            ' Each collected link opens a cancel page. The PIN is typed when a Password box
            ' exists, the page must contain 注文取消, and the 注文取消 button is clicked. Any failure
            ' stops the whole run with False.
            For tmp_j = 0 To tmp_lastnum - 1

                DebugPrint("OrderAllCancel R:006-1", "Log.txt")
                ObjIE_SBI.Navigate(tmp_ary_link(tmp_j), 4)
                Threading.Thread.Sleep(m_option_sleep)

                Select Case IE_CompleteL(ObjIE_SBI, 確認文, 10, 10000)
                    Case 1
                        DebugPrint("OrderAllCancel R:006-2", "Log.txt")
                        DebugMsgBox("注文取消画面表示でタイムアウトが発生しました。", 262160, "")
                        OrderAllCancel = False
                        OUT状態 = "失敗(注文取消画面表示でタイムアウト発生)"
                        Exit Function
                    Case 2
                        DebugPrint("OrderAllCancel R:006-3", "Log.txt")
                        DebugMsgBox("注文取消画面表示に失敗しました｡", 262160, "")
                        OrderAllCancel = False
                        OUT状態 = "失敗(注文取消画面表示)"
                        Exit Function

                End Select

                Threading.Thread.Sleep(m_option_sleep)
                DebugPrint("OrderAllCancel R:007", "Log.txt")

                If IsNothing(tmp_html.all.item("Password")) Then

                Else
                    DebugPrint("OrderAllCancel R:007-1", "Log.txt")
                    tmp_InputElement = tmp_html.all.item("Password")
                    tmp_InputElement.value = m_pin

                    Threading.Thread.Sleep(m_option_sleep)
                End If

                tmp_i = InStr(tmp_html.body.innerHTML, "注文取消", CompareMethod.Text)

                If tmp_i Then
                    DebugPrint("OrderAllCancel R:007-2", "Log.txt")
                Else
                    DebugPrint("OrderAllCancel R:007-3", "Log.txt")
                    Excelを手前に設定()
                    DebugMsgBox("注文取消画面に移動できません。中断します。", 262160, "")
                    OUT状態 = "失敗(注文取消画面に移動できません)"
                    OrderAllCancel = False
                    Exit Function
                End If

                For Each tmp_InputElement In tmp_html.getElementsByTagName("input")
                    If tmp_InputElement.value = "注文取消" Then
                        DebugPrint("OrderAllCancel R:007-4", "Log.txt")

                        tmp_InputElement.click()
                        Exit For
                    End If
                Next

                Select Case IE_CompleteM(ObjIE_SBI, "", 10, 10)
                    Case Is > 0
                        DebugPrint("OrderAllCancel R:007-5", "Log.txt")

                        OrderAllCancel = False
                        OUT状態 = "失敗(注文取消)"
                        Exit Function
                End Select
                Threading.Thread.Sleep(m_option_sleep)

                DebugPrint("OrderAllCancel R:008", "Log.txt")
                '取消
                tmp_i = InStr(tmp_html.body.innerHTML, "取引パスワードが違", CompareMethod.Text)

                If tmp_i Then
                    DebugPrint("OrderAllCancel R:008-1", "Log.txt")
                    Excelを手前に設定()
                    DebugMsgBox("取引パスワードが違います。", 262160, "")
                    OUT状態 = "失敗(取引パスワードが違います)"
                    OrderAllCancel = False
                    Exit Function
                End If

                ' This text means the order is already being cancelled. The method exits with a
                ' message while OrderAllCancel is still True.
                tmp_i = InStr(tmp_html.body.innerHTML, "既に取消済のため取消を", CompareMethod.Text)

                If tmp_i Then
                    DebugPrint("OrderAllCancel R:008-2", "Log.txt")
                    Excelを手前に設定()
                    DebugMsgBox("取り消し処理中の銘柄が見つかりました。取り消し処理が終了するまでしばらくお待ち頂き、ブラウザで注文が全て取り消されたかをご確認下さい。", 262160, "")
                    OUT状態 = "失敗(取り消し処理中の銘柄が見つかりました)"
                    Exit Function
                End If

                ' Without "注文取消を受付" the cancel was not accepted, and the run stops with False.
                tmp_i = InStr(tmp_html.body.innerHTML, "注文取消を受付", CompareMethod.Text)

                If tmp_i = 0 Then
                    DebugPrint("OrderAllCancel R:008-3", "Log.txt")
                    Excelを手前に設定()
                    DebugMsgBox("注文が受け付けられませんでした", 262160, "")
                    OUT状態 = "失敗(注文受付不可)"
                    OrderAllCancel = False
                    Exit Function
                End If

            Next

        Loop
        ' Reached when the loop ends without a failure; it shows the finishing message and returns
        ' True.
        DebugPrint("OrderAllCancel R:009", "Log.txt")

        Excelを手前に設定()
        DebugMsgBox("取り消し処理終了", vbOKOnly)

        On Error GoTo 0
        Exit Function


L0:
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message(), Err.Description, OUT状態)
        DebugPrint("OrderAllCancel R:010", "Log.txt")

        On Error GoTo 0
        OrderAllCancel = False
        Exit Function

    End Function

    ''' <summary>
    ''' Sends the browser to RESUTPHP_URL with the two order-list addresses as form fields. Nothing
    ''' happens when there is no instance. Errors end the method quietly, and the wait result is not
    ''' used.
    ''' </summary>
    Public Sub JumpOrderComplatePage()

        On Error GoTo L0

        DebugPrint(Me.GetType.FullName, "Log.txt")

        If ObjIE_SBI Is Nothing Or IsDBNull(ObjIE_SBI) Then
            Exit Sub
        End If

        Dim b_busy As Boolean
        b_busy = ObjIE_SBI.Busy

        On Error Resume Next

        Dim postdata, headers

        ' The header string ends with CRLF, the form Navigate expects for extra request headers.
        headers = "Content-Type: application/x-www-form-urlencoded " & vbCrLf
        ' Each address is escaped with Uri.EscapeDataString. Prefixing "" turns an unset value
        ' into an empty string before escaping.
        postdata = "company=sbi&" & _
        "url=" & System.Uri.EscapeDataString("" & m_Shinyou_Url) & "&" & _
        "url2=" & System.Uri.EscapeDataString("" & m_Genbutsu_Url)

        ' Passing a byte array as PostData makes Navigate send a POST. The URLs are escaped, so
        ' the body is plain ASCII.
        postdata = System.Text.Encoding.ASCII.GetBytes(postdata)

        ' The form body goes only to RESUTPHP_URL when it equals RESUTPHP_URL_BASE. Any other
        ' address gets a plain navigation with the header and no body, so neither address reaches
        ' it.
        If RESUTPHP_URL = RESUTPHP_URL_BASE Then
            ObjIE_SBI.Navigate(RESUTPHP_URL, 4, Nothing, postdata, headers)
        Else
            ObjIE_SBI.Navigate(RESUTPHP_URL, 4, Nothing, Nothing, headers)
        End If

        Call IE_CompleteM(ObjIE_SBI, "", 10, 10)
        Call Threading.Thread.Sleep(m_option_sleep)

        DebugPrint("JumpOrderComplatePage_SBI R:002", "Log.txt")
L0:

        On Error GoTo 0

    End Sub

    ''' <summary>
    ''' Stores the credentials in the shared fields used by every instance. Login reads them on its
    ''' next real login, where an empty ID or password falls back to the temporary globals.
    ''' </summary>
    Public Sub SetUserInfo(id As String, pass As String, pin As String)
        m_userid = id
        m_pass = pass
        m_pin = pin
    End Sub

End Class
