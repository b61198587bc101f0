' Drives an Internet Explorer window through COM to sign in to a brokerage web site and to place,
' close, list and cancel one-day margin orders by filling and clicking its HTML forms. Login opens
' or reuses the shared window ObjIE_MatsuiPCOneDay. OrderEntrySP, OrderExitSP, GetPositionList and
' OrderAllCancel first check that the window still shows the site and call Logout and Login when
' it does not. They then follow the cached frame URL urlf and the 一日信用 menu link to a servlet URL
' built from session_ID. Results are judged by searching page text for fixed Japanese messages,
' and Option Compare Text makes plain = and InStr comparisons case-insensitive.
Option Compare Text

Public Class ClassMatsuiPCOneDay
    Inherits ClassBase

    ''' <summary>
    ''' 確認文 is passed to IE_CompleteM after most navigations and clicks. 確認文2 is used only when
    ''' OrderExitSP opens the frame URL.
    ''' </summary>
    Private Const 確認文 = "Matsui Securities Co.,Ltd."
    Private Const 確認文2 = "サポート"

    ''' <summary>
    ''' Rebuilt by each order method from the document URL after the 一日信用 link is clicked, then
    ''' appended to a servlet path. Because it is Shared, the last value is visible to every
    ''' instance.
    ''' </summary>
    Shared session_ID As String
    Shared kabu_url As String
    Shared top_url As String
    Shared kensaku_url As String
    ''' <summary>
    ''' Holds the src of the first frame on the signed-in page. It is filled only while empty, so
    ''' after the first successful read every later call and every instance reuses it. Logout does
    ''' not clear it.
    ''' </summary>
    Shared urlf As String
    Shared ret_url As String

    Private inisw As Integer
    ''' <summary>
    ''' Set to 1 by Login on its timeout paths, so that callers can tell a timeout from other login
    ''' failures. Most public methods reset it to 0 on entry, and Logout resets it too.
    ''' </summary>
    Private timeout_flag As Integer

    Private Declare Ansi Function DeleteUrlCacheEntry Lib "wininet.dll" Alias "DeleteUrlCacheEntryA" (ByVal lpszUrlName As String) As UInteger

    ''' <summary>
    ''' The credentials are written only by SetUserInfo. Because they are Shared, one set serves all
    ''' instances. Login copies them into the g_matsui_* globals, and m_pin is typed into every
    ''' pinNo field before an order is submitted.
    ''' </summary>
    Protected Shared m_userid As String = ""
    Protected Shared m_pass As String = ""
    Protected Shared m_pin As String = ""
    Protected Shared mess As String = ""
    ''' <summary>
    ''' OrderEntrySP and OrderExitSP both set these two fields to the href of the same 一日信用 menu
    ''' link. JumpOrderComplatePage escapes them into its post body.
    ''' </summary>
    Protected Shared m_Genbutsu_Url As String = ""
    Protected Shared m_Shinyou_Url As String = ""


    ''' <summary>
    ''' Returns True without contacting the site when the shared window already has a document with
    ''' a URL. Otherwise it creates a window, signs in and checks the resulting page title. Every
    ''' failure shows a message box. The timeouts, the title mismatch and the error handler also
    ''' clear the temporary login info and call Logout.
    ''' </summary>
    Public Function Login() As Boolean

        On Error GoTo L0

        DebugPrint(Me.GetType.FullName, "Log.txt")

        timeout_flag = 0

        'ログインIDとパスワードチェック 
        g_matsui_username = m_userid
        g_matsui_password = m_pass
        g_matsui_pincode = m_pin
        ' CheckLogininfo sees the stored credentials through the g_matsui_* globals. A False
        ' result clears g_is_exec and ends the call before any browser work is done.
        If CheckLogininfo("MatsuiPCOneDay") = False Then
            g_is_exec = False
            Return False
        End If

        DebugPrint("Login R:001", "Log.txt")
        Login = True
        Dim cnt, i As Integer
        Dim input As MSHTML.HTMLInputElement
        Dim button As MSHTML.HTMLButtonElement

        ' ObjIE_MatsuiPCOneDay is dropped when its Document is Nothing. Resume Next keeps a dead
        ' window from raising.
        On Error Resume Next
        If IsNothing(ObjIE_MatsuiPCOneDay.Document) = True Then
            ObjIE_MatsuiPCOneDay = Nothing
        End If

        On Error GoTo L0

        On Error Resume Next
        ' A window is created only when the reference is missing or its document has an empty URL.
        ' Any existing loaded window skips the whole sign-in block and falls through to Login =
        ' True, so a stale session is caught later by the order methods' own page checks.
        If (ObjIE_MatsuiPCOneDay Is Nothing Or IsDBNull(ObjIE_MatsuiPCOneDay) = True) Or (ObjIE_MatsuiPCOneDay.Document.url = "") Then
            On Error Resume Next
            ObjIE_MatsuiPCOneDay = CreateObject("InternetExplorer.application", "")
            If IsDBNull(ObjIE_MatsuiPCOneDay) Then
                Login = False
                Excelを手前に設定()
                Call DebugMsgBox("ログインでCreateObject(""InternetExplorer.application"")に失敗しました。接続リセットをお試しください。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                Exit Function
            End If
            On Error GoTo 0
            On Error GoTo L0

            ObjIE_MatsuiPCOneDay.Visible = m_option_ieview
            DebugPrint("Login R:002", "Log.txt")
            ObjIE_MatsuiPCOneDay.Navigate("https://www.deal.matsui.co.jp/ITS/login/MemberLogin.jsp", 4)

            ' Every nonzero IE_CompleteM result is handled as a timeout. timeout_flag is set after
            ' Logout because Logout resets it to 0, and setting it first would hide the timeout
            ' from the caller.
            cnt = IE_CompleteM(ObjIE_MatsuiPCOneDay, 確認文, 10, 10000)
            If cnt Then
                Call DebugMsgBox("ログインエラーが発生しました。", MsgBoxStyle.OkOnly, "")
                Call ClearTmpLogininfo("Matsui")
                Logout()
                timeout_flag = 1
                Return False
            End If
            System.Threading.Thread.Sleep(m_option_sleep)

            ' 変数作成
            Dim doc As MSHTML.HTMLDocument
            doc = ObjIE_MatsuiPCOneDay.Document

            Dim ans As Integer
            Dim obja, objb

            On Error Resume Next
            ' Polls the page up to five times, sleeping m_option_sleep between tries, until the
            ' body text shows both markers. If they never appear, the loop simply ends and the
            ' marker test after the maintenance check rejects the page.
            For i = 1 To 5
                obja = InStr(doc.body.innerText, "お客様サイト", CompareMethod.Text)
                objb = InStr(doc.body.innerText, "ログイン", CompareMethod.Text)
                If (obja <> 0) And (objb <> 0) And (Not IsNothing(obja)) And (Not IsNothing(objb)) Then
                    Exit For
                Else
                    System.Threading.Thread.Sleep(m_option_sleep)
                End If
            Next i

            On Error GoTo 0
            On Error GoTo L0

            DebugPrint("Login R:003", "Log.txt")

            ' The maintenance notice is looked for before the marker re-check so that the user
            ' gets the specific reason. This path neither calls Logout nor clears login info, so
            ' the window stays open.
            ans = InStr(doc.body.outerHTML, "現在、メンテナンスを行っています。", CompareMethod.Text)
            If ans Then
                Call DebugMsgBox("メンテナンス中のためログインできません。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                Login = False
                Exit Function
            End If

            obja = InStr(doc.body.innerText, "お客様サイト", CompareMethod.Text)
            objb = InStr(doc.body.innerText, "ログイン", CompareMethod.Text)
            If (obja = 0) Or (objb = 0) Then
                Excelを手前に設定()
                Call DebugMsgBox("ログインエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                Logout()
                Login = False
                Exit Function
            End If

            ' Each field is the first element with that name. A stored credential that is Nothing
            ' or empty falls back to the g_matsui_tmp_* value, for example when SetUserInfo was
            ' never called.
            input = doc.getElementsByName("clientCD")(0)
            If IsNothing(m_userid) = True Or m_userid = "" Then
                input.value = g_matsui_tmp_username
            Else
                input.value = m_userid
            End If

            input = doc.getElementsByName("passwd")(0)
            If IsNothing(m_pass) = True Or m_pass = "" Then
                input.value = g_matsui_tmp_password
            Else
                input.value = m_pass
            End If

            DebugPrint("Login R:004", "Log.txt")

            button = doc.getElementById("btn_opn_login")
            button.click()

            ' Unlike the other waits, only a result of exactly 1 counts as a timeout here. Other
            ' nonzero values go on to the title check.
            cnt = IE_CompleteM(ObjIE_MatsuiPCOneDay, "", 100, 10)
            If cnt = 1 Then
                Excelを手前に設定()
                Call DebugMsgBox("松井証券へのログインでタイムアウトになりました", MsgBoxStyle.OkOnly, "")
                Call ClearTmpLogininfo("Matsui")
                Logout()
                timeout_flag = 1
                Return False
            End If

            System.Threading.Thread.Sleep(m_option_sleep)
            DebugPrint("Login R:005", "Log.txt")
            ' Sign-in success is decided only by the page title containing the home-page title
            ' text. Any other title is reported as a failed login.
            ans = InStr(doc.title, "松井証券【ホーム】", CompareMethod.Text)
            If ans Then
                DebugPrint("Login R:006", "Log.txt")
                Login = True
            Else
                DebugPrint("Login R:007", "Log.txt")
                Excelを手前に設定()
                Call DebugMsgBox("松井証券へのログインに失敗しました｡", MsgBoxStyle.OkOnly, "")
                Call ClearTmpLogininfo("Matsui")
                Logout()
                Login = False
                Exit Function
            End If
        End If
        Login = True
        DebugPrint("Login R:008", "Log.txt")

        On Error GoTo 0
        Exit Function
' Any runtime error in Login lands here. The handler reports failure, clears the temporary login
' info and closes the window, so the next call starts from a fresh window.
L0:
        On Error GoTo 0
        DebugPrint("Login   R:009", "Log.txt")
        Login = False

        Call DebugMsgBox("松井証券へのログインに失敗しました｡", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
        Call ClearTmpLogininfo("Matsui")
        Logout()
    End Function

    ''' <summary>
    ''' Quit runs under Resume Next, so a window that the user already closed does not raise. The
    ''' reference is cleared either way, which makes the next Login create a new window. urlf and
    ''' session_ID are left as they are.
    ''' </summary>
    Public Sub Logout()
        DebugPrint(Me.GetType.FullName, "Log.txt")

        timeout_flag = 0

        If ObjIE_MatsuiPCOneDay IsNot Nothing And Not IsNothing(ObjIE_MatsuiPCOneDay) And Not IsDBNull(ObjIE_MatsuiPCOneDay) Then
            On Error Resume Next

            ObjIE_MatsuiPCOneDay.Quit()
            System.Threading.Thread.Sleep(m_option_sleep)

            On Error GoTo 0
        End If

        ObjIE_MatsuiPCOneDay = Nothing

    End Sub

    ''' <summary>
    ''' Places a new one-day margin order and returns a code with a status text in out状態. The code
    ''' is 1 when the confirmation page is reached and no later check overrides it, and -2 for
    ''' timeouts, session or connection trouble, after-hours rejections, PIN errors and errors
    ''' caught at L4. It is -1 for stock, market, side, unit and price problems, and 0 for account
    ''' or regulation refusals and unclassified results. The sign of aNum picks the trade side, and
    ''' its magnitude is the quantity.
    ''' </summary>
    Public Function OrderEntrySP(ByVal aCode As String, ByVal aMarket As String, ByVal aNum As Integer, ByVal a執行 As String, ByVal aValue As Double, ByVal a取引区分 As String, ByVal a逆指値発動後指値 As Double _
                     , ByVal a追跡トリガー As Double, ByVal a追跡予約値段 As Double, ByVal a返済予約指値 As Double, ByVal a返済予約逆指値 As Double, ByVal a口座 As String, ByRef out状態 As String) As Integer


        On Error GoTo L4

        DebugPrint(Me.GetType.FullName, "Log.txt")

        timeout_flag = 0

        Dim Ret As Integer = 0

        DebugPrint("OrderEntry R:000", "Log.txt")

        Dim retc As Integer

        Dim market As String

        OrderEntrySP = 0

        Dim input As MSHTML.HTMLInputElement
        Dim a As MSHTML.HTMLAnchorElement

        Dim pos As Integer

        Dim doc As MSHTML.HTMLDocument

        On Error Resume Next

        ' Window health check: when the current document URL does not contain the lowercase site
        ' name tested here, the shared reference is dropped. The next block then logs in again.
        ' Errors, such as a dead window, are ignored under Resume Next.
        doc = ObjIE_MatsuiPCOneDay.Document
        If InStr(LCase(doc.url), "matsui") = 0 Then
            ObjIE_MatsuiPCOneDay = Nothing
        End If
        On Error GoTo 0


        DebugPrint("OrderEntry R:000-1", "Log.txt")

        On Error Resume Next
        If (IsNothing(ObjIE_MatsuiPCOneDay)) Then
            Logout()
            ' Comparing a Boolean with Nothing compares it with False, so this branch runs when
            ' Login fails. The timeout status is set only if Login raised timeout_flag. Otherwise
            ' out状態 keeps the caller's value and -2 is returned.
            If Login() = Nothing Then
                If timeout_flag = 1 Then
                    Call DebugMsgBox("タイムアウトエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    out状態 = "失敗(IE TimeOut)"
                End If
                Ret = -2
                GoTo EndOfSub
            End If
        End If
        On Error GoTo 0

        DebugPrint("OrderEntry R:000-2", "Log.txt")

        System.Threading.Thread.Sleep(m_option_sleep)

        ' The early Exit Function paths in this method set the return value themselves and bypass
        ' EndOfSub, so they skip its trailing sleep.
        retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, "", 10, 10)

        If retc > 0 Then

            DebugPrint("OrderEntry R:000-2-1", "Log.txt")
            Ret = -2
            out状態 = "失敗(IE TimeOut)"
            OrderEntrySP = Ret

            Exit Function
        End If


        On Error GoTo L4
        doc = ObjIE_MatsuiPCOneDay.Document

        DebugPrint("OrderEntry R:000-3", "Log.txt")
        ' Reads the first frame's src up to ten times, sleeping between reads. On the tenth empty
        ' read the call returns with the menu-failure status, and the function value is 0 because
        ' Ret is still at its initial value.
        If urlf = "" Then
            DebugPrint("OrderEntry R:000-3-1", "Log.txt")
            Dim cnt1 As Integer = 0
            On Error Resume Next
            While (True)

                urlf = doc.getElementsByTagName("frame").item(0).src

                If urlf <> "" Then
                    Exit While
                End If
                cnt1 = cnt1 + 1
                If 10 <= cnt1 Then
                    DebugPrint("OrderEntry R:000-3-1-1", "Log.txt")
                    out状態 = "失敗(メニュー画面表示失敗)"
                    OrderEntrySP = Ret
                    Exit Function
                End If
                System.Threading.Thread.Sleep(m_option_sleep)
            End While

            On Error GoTo L4
            DebugPrint("OrderEntry R:000-3-1-2", "Log.txt")

        End If

        ' The window stays hidden while the menus are navigated and is made visible again once the
        ' target servlet page has loaded.
        ObjIE_MatsuiPCOneDay.Visible = False
        DebugPrint("OrderEntry R:000-3-2", "Log.txt")

        ObjIE_MatsuiPCOneDay.Navigate(urlf)

        DebugPrint("OrderEntry R:000-3-3", "Log.txt")
        retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, "", 10, 10)
        If retc > 0 Then
            DebugPrint("OrderEntry R:000-3-4", "Log.txt")
            Ret = -2
            out状態 = "失敗(IE TimeOut)"
            OrderEntrySP = Ret
            Exit Function
        End If
        DebugPrint("OrderEntry R:000-3-5", "Log.txt")
        System.Threading.Thread.Sleep(m_option_sleep)

        DebugPrint("OrderEntry R:000-4", "Log.txt")
        ' The first anchor whose text contains 一日信用 is clicked, and its href is stored for
        ' JumpOrderComplatePage. If no anchor matches, nothing is clicked and session_ID is cut
        ' from whatever URL is current.
        For Each a In doc.getElementsByTagName("A")
            If 0 < InStr(a.innerText, "一日信用", CompareMethod.Text) Then
                m_Genbutsu_Url = a.href
                m_Shinyou_Url = a.href
                a.click()
                Exit For

            End If
        Next

        DebugPrint("OrderEntry R:000-5", "Log.txt")
        retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, "", 10, 10)
        If retc > 0 Then
            Ret = -2
            out状態 = "失敗(IE TimeOut)"
            OrderEntrySP = Ret

            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        ' The piece that cutoff takes from the document URL at ".jsp" carries the session. It is
        ' appended to the servlet path so that the search page opens within the same signed-in
        ' session.
        session_ID = cutoff(doc.url, ".jsp", "", 1, 0, 0)

        Dim urlm As String = "https://www.deal.matsui.co.jp/servlet/ITS/pts/PtsMrgDescSearch" + session_ID
        ObjIE_MatsuiPCOneDay.Navigate(urlm)

        retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, 確認文, 10, 10000)

        If retc Then
            Ret = -2
            out状態 = "失敗(IE TimeOut)"
            OrderEntrySP = Ret
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)


        DebugPrint("OrderEntry R:000-6", "Log.txt")
        ObjIE_MatsuiPCOneDay.Visible = True


        ' Two guards run before the form is filled: the idle-cancellation notice, and a missing
        ' search-page heading. Both return -2. Only the second sets out状態; the first leaves the
        ' caller's value.
        pos = InStr(doc.body.outerHTML, "接続がキャンセルされました。", CompareMethod.Text)
        If pos Then
            Ret = -2
            Excelを手前に設定()
            Call DebugMsgBox("しばらく操作が行われていなかったので、接続がキャンセルされました。接続リセットをお試しください。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
            GoTo EndOfSub
        End If
        pos = InStr(doc.body.outerHTML, "一日信用新規＜銘柄検索＞", CompareMethod.Text)
        If pos = 0 Then
            Ret = -2
            Excelを手前に設定()
            Call DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
            out状態 = "失敗(接続エラー。要接続リセット)"
            GoTo EndOfSub
        End If

        out状態 = "処理中"
        DebugPrint("OrderEntry R:001", "Log.txt")

        ' The code returned by ConvMarketCode is mapped to the value written into marketCDOrder.
        ' Any other code leaves market empty, and the market field on the page is then left
        ' untouched.
        aMarket = ConvMarketCode(aMarket)

        If aMarket = "t" Then
            market = "1"
        ElseIf aMarket = "n" Then
            market = "3"
        ElseIf aMarket = "f" Then
            market = "6"
        ElseIf aMarket = "s" Then
            market = "8"
        Else
            market = ""
        End If
        a取引区分 = Conv取引区分(a取引区分)
        a執行 = Conv執行条件(a執行, True)

        If IsNothing(aValue) Then
            aValue = 0
        End If

        ' 一日信用新規 ＜銘柄検索＞

        input = doc.all.item("dscrSearch")
        ' The stock code goes into dscrSearch, and the INPUT whose alt is 検索 is clicked to open
        ' the order form for that stock.
        input.value = aCode

        For Each input In doc.getElementsByTagName("INPUT")
            If input.alt = "検索" Then
                input.click()
                Exit For
            End If
        Next
        retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, 確認文, 10, 10000)


        If retc Then
            Ret = -2
            out状態 = "失敗(IE TimeOut)"

            OrderEntrySP = Ret
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        ' 注文画面検証
        If 0 < InStr(doc.body.outerHTML, "一日信用新規注文入力", CompareMethod.Text) Then
        Else
            ' Only the order-input page lets the flow continue. The no-such-stock message gives
            ' 該当銘柄なし, and any other page gives 銘柄指定エラー. Both return -1.
            If 0 <> InStr(doc.body.outerHTML, "該当する銘柄はありません", CompareMethod.Text) Then
                DebugPrint("OrderEntry R:002", "Log.txt")
                Ret = -1
                out状態 = "失敗(該当銘柄なし)"
                GoTo EndOfSub
            Else
                Ret = -1
                out状態 = "失敗(銘柄指定エラー)"
                GoTo EndOfSub
            End If
        End If

        Dim jj As Integer = 0
        Dim m_msg As Integer
        ' For 特定 the first spAccKbn radio is clicked, and a RadioClick m_msg of 1 ends the call
        ' with Ret 0. For 一般 the second radio is clicked and m_msg is not checked. Any other value
        ' leaves the page's default account.
        If a口座 = "特定" Then
            RadioClick(doc, "spAccKbn", 1, m_msg)
            If m_msg = 1 Then
                DebugPrint("OrderEntry R:020", "Log.txt")
                Ret = 0
                out状態 = "失敗(口座指定エラー)"
                GoTo EndOfSub
            Else
                GoTo ISTOKUTEI
            End If
        End If
        If a口座 = "一般" Then
            RadioClick(doc, "spAccKbn", 2, m_msg)
        End If
ISTOKUTEI:
        ' The market code is written into the input named marketCDOrder. If the page has no such
        ' input, the call fails with -1. An empty market skips this step and goes straight to
        ' ISMARKET.
        If market <> "" Then
            For Each input In doc.getElementsByTagName("input")
                If input.name = "marketCDOrder" Then
                    input.value = market
                    jj = 1
                    Exit For
                End If
            Next

            If jj = 1 Then
                GoTo ISMARKET

            Else
                Ret = -1
                out状態 = "失敗(市場指定エラー)"
                GoTo EndOfSub

            End If
        End If

ISMARKET:
        ' Stop and trailing orders use a different form. It is reached by clicking the link with
        ' exactly that text and waiting, before the quantity and prices are filled. Other
        ' conditions stay on the current form.
        If a執行 = "逆指" Then
            For Each a In doc.getElementsByTagName("a")
                If a.innerText = "逆指値" Then
                    a.click()
                    Exit For
                End If
            Next
            retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, 確認文, 10, 10000)
            If retc Then
                Ret = -2
                out状態 = "失敗(IE TimeOut)"
                OrderEntrySP = Ret
                Exit Function
            End If
            System.Threading.Thread.Sleep(m_option_sleep)
        ElseIf a執行 = "追跡指値" Then
            DebugPrint("OrderExit R:014", "Log.txt")
            For Each a In doc.getElementsByTagName("a")
                If a.innerText = "追跡指値" Then
                    a.click()
                    Exit For
                End If
            Next
            retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, 確認文, 10, 10000)
            If retc Then
                Ret = -2
                out状態 = "失敗(IE TimeOut)"
                OrderEntrySP = Ret
                Exit Function
            End If
            System.Threading.Thread.Sleep(m_option_sleep)
        End If


        DebugPrint("OrderEntry R:003", "Log.txt")
        ' Resume Next covers the side selection, so a missing id on some INPUT does not jump to
        ' L4. The handler is restored at ISOK.
        On Error Resume Next

        jj = 0
        ' A positive aNum clicks tradeKbn_723; zero or negative clicks tradeKbn_721. If the radio
        ' is absent, the call returns -1. For example, aNum = -200 selects tradeKbn_721 and later
        ' writes "200" into orderNominal.
        If aNum > 0 Then
            For Each input In doc.getElementsByTagName("INPUT")
                If input.id = "tradeKbn_723" Then
                    jj = 1

                    input.click()
                    Exit For
                End If
            Next
            If jj = 0 Then
                DebugPrint("OrderEntry R:004", "Log.txt")
                Ret = -1
                out状態 = "失敗(買指定不可)"
                GoTo EndOfSub
            Else
                GoTo ISOK
            End If

        Else
            For Each input In doc.getElementsByTagName("INPUT")
                If input.id = "tradeKbn_721" Then
                    jj = 1

                    input.click()
                    Exit For
                End If
            Next
            If jj = 0 Then
                DebugPrint("OrderEntry R:005", "Log.txt")
                Ret = -1
                out状態 = "失敗(売り禁)"
                GoTo EndOfSub
            End If
        End If

ISOK:
        On Error GoTo L4

        input = doc.all.item("orderNominal")
        input.value = Trim(Math.Abs(aNum))     ' 数量 
        DebugPrint("OrderEntry R:006", "Log.txt")

        ' When a stop order is requested but the page contains no triggerPrice field, nothing is
        ' filled or submitted. Ret is 0 and the status asks for the needed account, and the flow
        ' falls through to EndOfSub.
        If InStr(doc.body.outerHTML, "triggerPrice", CompareMethod.Text) = 0 And a執行 = "逆指" Then
            Ret = 0
            out状態 = "失敗 (逆指値・返済予約注文口座を開設してください。)"

        Else

            DebugPrint("OrderEntry R:007", "Log.txt")
            ' Market-style conditions check orderNari, and limit-style ones type aValue into
            ' orderPrc. Either way the execCondCD radio tied to the condition is then clicked.
            ' Only the stop and trailing cases write trigger prices. An unrecognised condition
            ' shows a message and returns with Ret still 0.
            Select Case a執行       ' 執行条件
                Case "成行"
                    input = doc.all.item("orderNari")
                    input.checked = True
                    doc.getElementById("execCondCD_0").click()
                Case "寄成"
                    input = doc.all.item("orderNari")
                    input.checked = True
                    doc.getElementById("execCondCD_2").click()

                Case "引成"
                    input = doc.all.item("orderNari")
                    input.checked = True
                    doc.getElementById("execCondCD_3").click()

                Case "指値"
                    input = doc.all.item("orderPrc")
                    input.value = Trim(aValue)
                    doc.getElementById("execCondCD_0").click()
                Case "寄指"
                    input = doc.all.item("orderPrc")
                    input.value = Trim(aValue)
                    doc.getElementById("execCondCD_2").click()
                Case "引指"
                    input = doc.all.item("orderPrc")
                    input.value = Trim(aValue)
                    doc.getElementById("execCondCD_3").click()


                Case "不成"
                    input = doc.all.item("orderPrc")
                    input.value = Trim(aValue)
                    doc.getElementById("execCondCD_1").click()
                Case "指成"
                    input = doc.all.item("orderPrc")
                    input.value = Trim(aValue)
                    doc.getElementById("execCondCD_1").click()

                Case "IOC"
                    input = doc.all.item("orderPrc")
                    input.value = Trim(aValue)
                    doc.getElementById("execCondCD_4").click()

                ' For a stop order, aValue is the trigger price. A nonzero a逆指値発動後指値 becomes the
                ' limit used after triggering, and 0 checks reserveOrderNari instead.
                Case "逆指"
                    Dim input2 As MSHTML.HTMLInputElement
                    Dim input3 As MSHTML.HTMLInputElement

                    input2 = doc.all.item("triggerPrice")
                    input2.value = Trim(aValue)
                    If a逆指値発動後指値 <> 0 Then

                        input3 = doc.all.item("reserveOrderPrc")
                        input3.value = Trim(a逆指値発動後指値)
                    Else
                        input3 = doc.all.item("reserveOrderNari")
                        input3.checked = True
                    End If

                ' For a trailing order, aValue goes to orderPrc and a追跡トリガー to triggerPrice. A
                ' positive a追跡予約値段 fills reserveOrderPrc; zero or negative clicks
                ' reserveOrderNari_1.
                Case "追跡指値"
                    Dim input2 As MSHTML.HTMLInputElement
                    Dim input3 As MSHTML.HTMLInputElement

                    input2 = doc.all.item("orderPrc")
                    input2.value = Trim(aValue)

                    input3 = doc.all.item("triggerPrice")
                    input3.value = Trim(a追跡トリガー)

                    If a追跡予約値段 > 0 Then

                        input3 = doc.all.item("reserveOrderPrc")
                        input3.value = Trim(a追跡予約値段)
                    Else
                        input3 = doc.getElementById("reserveOrderNari_1")
                        input3.click()
                    End If

                Case Else
                    out状態 = "失敗(不正な執行)"
                    Excelを手前に設定()
                    Call DebugMsgBox("不正な「執行」です。サポート窓口(http://support.example/inq/)へお問い合わせ下さい。(" + a執行 + ")", MsgBoxStyle.Exclamation, "")
                    GoTo EndOfSub
            End Select

            ' Sets the exit reservation. Profit width alone selects paymentReserveKbn_3, loss
            ' width alone selects _4, and both select _5 and fill both widths. When both are 0,
            ' the section is untouched. For example, 50 and 0 select _3 and write "50" into
            ' profitWidth.
            If a返済予約指値 <> 0 And a返済予約逆指値 = 0 Then
                doc.getElementById("paymentReserveKbn_3").click()
                input = doc.all.item("profitWidth")
                input.value = Trim(a返済予約指値)
            ElseIf a返済予約指値 = 0 And a返済予約逆指値 <> 0 Then
                doc.getElementById("paymentReserveKbn_4").click()
                input = doc.all.item("lossWidth")
                input.value = Trim(a返済予約逆指値)
            ElseIf a返済予約指値 <> 0 And a返済予約逆指値 <> 0 Then
                doc.getElementById("paymentReserveKbn_5").click()
                input = doc.all.item("profitWidth")
                input.value = Trim(a返済予約指値)
                input = doc.all.item("lossWidth")
                input.value = Trim(a返済予約逆指値)
            End If

            DebugPrint("OrderEntry R:008", "Log.txt")

            ' tyukakuButton submits the form and leads to the confirmation screen that the checks
            ' below classify.
            input = doc.all.item("tyukakuButton")
            input.click()

            retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, 確認文, 10, 10000)
            If retc Then
                Ret = -2
                out状態 = "失敗(IE TimeOut)"
                OrderEntrySP = Ret
                Exit Function
            End If
            System.Threading.Thread.Sleep(m_option_sleep)

            ' An after-hours page returns -2 without submitting. The confirmation heading sets Ret
            ' to 1 and goes on to the PIN. Otherwise Ret becomes 0 and the known rejection texts
            ' are tested in order, the first match deciding the code and status. If none matches,
            ' the status is 発注条件指定エラー with Ret 0.
            pos = InStr(doc.body.outerHTML, "時間外エラー", CompareMethod.Text)

            If pos Then
                Ret = -2
                out状態 = "失敗(時間外エラー)"
            Else
                pos = InStr(doc.body.outerHTML, "一日信用注文条件確認", CompareMethod.Text)

                If pos Then
                    DebugPrint("OrderEntry R:009", "Log.txt")
                    Ret = 1
                    out状態 = "成功"
                Else
                    Ret = 0

                    pos = InStr(doc.body.outerHTML, "ただいまこの市場での注文は受付けておりません。", CompareMethod.Text)
                    If pos Then
                        DebugPrint("OrderEntry R:010", "Log.txt")
                        Ret = -2
                        out状態 = "失敗(時間外エラー)"
                        GoTo EndOfSub
                    End If


                    pos = InStr(doc.body.outerHTML, "株数が無効です。売買単位、数量をご確認ください。", CompareMethod.Text)
                    If pos Then
                        DebugPrint("OrderEntry R:011", "Log.txt")
                        Ret = -1
                        out状態 = "失敗(売買単位不正)"
                        GoTo EndOfSub
                    End If

                    pos = InStr(doc.body.outerHTML, "制限値幅の範囲内でご注文ください。", CompareMethod.Text)
                    If pos Then
                        DebugPrint("OrderEntry R:012", "Log.txt")
                        Ret = -1
                        out状態 = "失敗(値幅制限エラー)"
                        GoTo EndOfSub
                    End If

                    pos = InStr(doc.body.outerHTML, "ご入力の指値では発注できません。指値の刻み幅を確認してください。", CompareMethod.Text)
                    If pos Then
                        DebugPrint("OrderEntry R:013", "Log.txt")
                        Ret = -1
                        out状態 = "失敗(呼値エラー)"
                        GoTo EndOfSub
                    End If

                    pos = InStr(doc.body.outerHTML, "新規買建停止銘柄のため、信用新規買建は行えません", CompareMethod.Text)
                    If pos Then
                        DebugPrint("OrderEntry R:014", "Log.txt")
                        Ret = 0
                        out状態 = "失敗(信用新規買建禁止)"
                        GoTo EndOfSub
                    End If


                    pos = InStr(doc.body.outerHTML, "非貸借銘柄のため、ご指定の銘柄の売建は行えません", CompareMethod.Text)
                    If pos Then
                        DebugPrint("OrderEntry R:015", "Log.txt")
                        Ret = 0
                        out状態 = "失敗(信用新規売建禁止)"
                        GoTo EndOfSub
                    End If

                    pos = InStr(doc.body.outerHTML, "規制情報をご確認ください", CompareMethod.Text)
                    If pos Then
                        DebugPrint("OrderEntry R:016", "Log.txt")
                        Ret = 0
                        out状態 = "失敗(規制エラー、規制情報をご確認ください。)"
                        GoTo EndOfSub
                    End If

                    pos = InStr(doc.body.outerHTML, "ご選択の銘柄は信用取引の注文はできません。", CompareMethod.Text)
                    If pos Then
                        DebugPrint("OrderEntry R:017", "Log.txt")
                        Ret = 0
                        out状態 = "失敗(信用制限)"
                        GoTo EndOfSub
                    End If

                    DebugPrint("OrderEntry R:018", "Log.txt")
                    out状態 = "失敗(発注条件指定エラー)"
                    GoTo EndOfSub
                End If

                ' The PIN is typed in before the test-mode check. In test mode the call stops here
                ' with Ret 1 and never presses the final button.
                input = doc.all.item("pinNo")
                input.value = m_pin
                If m_option_Testmode Then
                    Ret = 1
                    out状態 = "テスト成功"
                    DebugPrint("OrderEntry R:019", "Log.txt")
                    GoTo EndOfSub
                End If
                out状態 = "成功"
                ' The status is set to 成功 before the click, so it stands unless the result page
                ' says otherwise. The button is the INPUT whose alt is 注文する.
                For Each input In doc.getElementsByTagName("INPUT")
                    If input.alt = "注文する" Then
                        Exit For
                    End If
                Next
                input.click()

                retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, 確認文, 10, 10000)

                If retc Then
                    Ret = -2
                    out状態 = "失敗(IE TimeOut)"
                    OrderEntrySP = Ret
                    Exit Function
                End If
                System.Threading.Thread.Sleep(m_option_sleep)

                ' A PIN error returns -2. The thanks message keeps Ret at 1, and its absence gives
                ' Ret 0 with 失敗(0017). The two insufficient-funds checks still run afterwards and
                ' can override both results: they give -2 when m_option_余力不足時中断 is set and -1
                ' otherwise.
                pos = InStr(doc.body.innerHTML, "取引暗証番号エラー", CompareMethod.Text)
                If pos Then
                    DebugPrint("OrderEntry R:020", "Log.txt")
                    Ret = -2
                    out状態 = "失敗(取引暗証番号エラー)"
                    GoTo EndOfSub
                End If

                pos = InStr(doc.body.outerHTML, "ご注文ありがとうございました。", CompareMethod.Text)
                If pos Then
                    DebugPrint("OrderEntry R:021", "Log.txt")
                    out状態 = "成功"
                Else
                    Ret = 0
                    out状態 = "失敗(0017)"
                End If

                pos = InStr(doc.body.outerHTML, "買付余力が不足しています。", CompareMethod.Text)
                If pos Then
                    DebugPrint("OrderEntry R:022", "Log.txt")
                    If m_option_余力不足時中断 Then
                        Ret = -2
                    Else
                        Ret = -1
                    End If
                    out状態 = "失敗(買付余力不足)"

                    GoTo EndOfSub
                End If

                pos = InStr(doc.body.outerHTML, "新規建余力が不足しています。", CompareMethod.Text)
                If pos Then
                    DebugPrint("OrderEntry R:023", "Log.txt")
                    If m_option_余力不足時中断 Then
                        Ret = -2
                    Else
                        Ret = -1
                    End If
                    DebugPrint("OrderEntry R:024", "Log.txt")
                    out状態 = "失敗(信用余力不足)"

                    GoTo EndOfSub
                End If
            End If
        End If

' Common exit for the classified outcomes: it waits m_option_sleep once more, then returns Ret.
EndOfSub:
        DebugPrint("OrderEntry R:025", "Log.txt")

        On Error GoTo 0

        System.Threading.Thread.Sleep(m_option_sleep)

        OrderEntrySP = Ret

        On Error GoTo 0
        Exit Function
' Any error not suppressed by Resume Next ends here. PutErrorMessage gets the method name,
' last_message, the error text and out状態, and the call returns -2.
L4:

        Call PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, last_message, Err.Description, out状態)


        On Error GoTo 0
        Ret = -2
        OrderEntrySP = Ret

    End Function

    ''' <summary>
    ''' Closes one-day margin positions in aCode and uses the same return codes as OrderEntrySP. It
    ''' has fewer rejection checks and no exit reservation. A positive aNum closes rows labelled 売建,
    ''' and zero or negative closes rows labelled 買建. The magnitude of aNum is spread over the
    ''' position rows on the close form.
    ''' </summary>
    Public Function OrderExitSP(ByVal aCode As String, ByVal aMarket As String, ByVal aNum As Integer, ByVal a執行 As String, ByVal aValue As Double, ByVal a取引区分 As String, ByVal a逆指値発動後指値 As Double, ByVal a追跡トリガー As Double, ByVal a追跡予約値段 As Double, ByRef out状態 As String) As Integer
        On Error GoTo L2
        DebugPrint(Me.GetType.FullName, "Log.txt")

        timeout_flag = 0

        Dim Ret As Integer = 0

        DebugPrint("OrderExit R:000", "Log.txt")

        OrderExitSP = 0

        Dim sw As Integer
        Dim x As Integer
        Dim market As String
        Dim p As Integer

        Dim input As MSHTML.HTMLInputElement
        Dim a As MSHTML.HTMLAnchorElement

        Dim doc As MSHTML.HTMLDocument

        On Error Resume Next

        ' Same window health check as OrderEntrySP. A page outside the site drops the shared
        ' reference, which forces Logout and Login below.
        doc = ObjIE_MatsuiPCOneDay.Document
        If InStr(LCase(doc.url), "matsui") = 0 Then
            ObjIE_MatsuiPCOneDay = Nothing

            DebugPrint("OrderExit R:001", "Log.txt")

        End If
        On Error GoTo 0

        On Error Resume Next
        If (IsNothing(ObjIE_MatsuiPCOneDay)) Then
            Logout()
            If Login() = Nothing Then

                DebugPrint("OrderExit R:002", "Log.txt")
                If timeout_flag = 1 Then
                    Call DebugMsgBox("タイムアウトエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    out状態 = "失敗(IE TimeOut)"
                End If
                Ret = -2
                GoTo EndOfSub
            End If
        End If
        On Error GoTo 0
        On Error GoTo L2

        doc = ObjIE_MatsuiPCOneDay.Document
        DebugPrint("OrderExit R:003", "Log.txt")
        ' Unlike OrderEntrySP, the frame src is read once with no retry. An empty or missing frame
        ' raises and goes to L2.
        If urlf = "" Then
            urlf = doc.getElementsByTagName("frame").item(0).src

        End If
        ObjIE_MatsuiPCOneDay.Visible = False

        ObjIE_MatsuiPCOneDay.Navigate(urlf)
        Dim retc As Integer
        ' This wait is the only one that passes 確認文2 rather than 確認文.
        retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, 確認文2, 10, 10000)
        If retc Then
            Ret = -2
            out状態 = "失敗(IE TimeOut)"
            OrderExitSP = Ret
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)
        DebugPrint("OrderExit R:004", "Log.txt")
        For Each a In doc.getElementsByTagName("A")
            If 0 < InStr(a.innerText, "一日信用", CompareMethod.Text) Then
                m_Genbutsu_Url = a.href
                m_Shinyou_Url = a.href
                a.click()
                Exit For

            End If
        Next

        retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, "", 10, 10)
        If retc > 0 Then
            Ret = -2
            out状態 = "失敗(IE TimeOut)"
            OrderExitSP = Ret
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)


        DebugPrint("OrderExit R:005", "Log.txt")
        session_ID = cutoff(doc.url, ".jsp", "", 1, 0, 0)

        ' The refund-list servlet is opened with the session piece from the current URL, in the
        ' same way as the entry search page.
        Dim urlm As String = "https://www.deal.matsui.co.jp/servlet/ITS/pts/PtsMrgRefundLst" + session_ID
        ObjIE_MatsuiPCOneDay.Navigate(urlm)

        retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, 確認文, 10, 10000)
        If retc Then
            Ret = -2
            out状態 = "失敗(IE TimeOut)"
            OrderExitSP = Ret
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)


        ObjIE_MatsuiPCOneDay.Visible = True
        ' Three outcomes: the idle-cancellation notice (-2, 要接続リセット1), a missing position-list
        ' heading (-2, 要接続リセット2), or the list itself, where processing continues.
        p = InStr(doc.body.outerHTML, "接続がキャンセルされました。", CompareMethod.Text)
        DebugPrint("OrderExit R:006", "Log.txt")
        If p Then
            out状態 = "失敗(要接続リセット1)"
            Ret = -2


            Excelを手前に設定()
            Call DebugMsgBox("しばらく操作が行われていなかったので、接続がキャンセルされました。接続リセットをお試しください。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")

        ElseIf InStr(doc.body.outerHTML, "一日信用返済＜建玉一覧＞", CompareMethod.Text) = 0 Then
            DebugPrint("OrderExit R:007", "Log.txt")
            out状態 = "失敗(要接続リセット2)"
            Ret = -2
            Excelを手前に設定()
            Call DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")

        Else

            out状態 = "処理中"
            DebugPrint("OrderExit R:008", "Log.txt")
            aMarket = ConvMarketCode(aMarket)

            If aMarket = "t" Then
                market = "1"
            ElseIf aMarket = "n" Then
                market = "3"
            ElseIf aMarket = "f" Then
                market = "6"
            ElseIf aMarket = "s" Then
                market = "8"
            End If
            a取引区分 = Conv取引区分(a取引区分)
            a執行 = Conv執行条件(a執行, True)
            If IsNothing(aValue) Then
                aValue = 0
            End If
            DebugPrint("OrderExit R:009", "Log.txt")
            ' The stock code is typed into searchDscr and the INPUT whose alt is 更新 is clicked, so
            ' the position list shows only that stock.
            input = doc.all.item("searchDscr")
            input.value = aCode

            For Each input In doc.getElementsByTagName("INPUT")
                If input.alt = "更新" Then
                    input.click()
                    Exit For
                End If
            Next

            retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, 確認文, 10, 10000)
            If retc Then
                Ret = -2
                out状態 = "失敗(IE TimeOut)"
                OrderExitSP = Ret
                Exit Function
            End If
            System.Threading.Thread.Sleep(m_option_sleep)

            Dim kabusu As Long = 0

            Dim ordtype As String
            Dim tb1 As MSHTML.HTMLTable
            Dim tr As MSHTML.HTMLTableRow

            Dim jj As Integer
            Dim td As MSHTML.HTMLTableCell
            Dim suryo As Integer
            Dim output As Integer

            DebugPrint("OrderExit R:010", "Log.txt")

            If aNum > 0 Then
                ordtype = "売建"
            Else
                ordtype = "買建"
            End If
            tb1 = Nothing
            ' The position table is the first TABLE whose trimmed text starts with 注文口座区分 within
            ' its first six characters. With kabusu starting at 0, the first match ends the loop.
            For Each tb1 In doc.getElementsByTagName("TABLE")

                If InStr(Left(Trim(tb1.innerText), 6), "注文口座区分", CompareMethod.Text) > 0 Then
                    kabusu = kabusu + 1
                    If kabusu = 1 Then
                        Exit For
                    End If
                End If
            Next

            ' An empty position list returns 0 with 保有建玉なし before any row is scanned.
            If InStr(tb1.innerText, "保有建玉がありません。", CompareMethod.Text) Then
                DebugPrint("OrderExit R:011", "Log.txt")
                Ret = 0
                out状態 = "失敗(保有建玉なし)"
                GoTo EndOfSub
            End If


            ' Errors while scanning rows go to L3. L3 replaces the status with a message asking
            ' the user to restart everything.
            On Error GoTo L3

            jj = 0

            ' The first row that contains the ordtype label and has an anchor whose HTML contains
            ' 返済 is clicked. GoTo ISMATTI leaves both loops. If no row qualifies, the call returns
            ' -1 and shows a message.
            For Each tr In tb1.getElementsByTagName("TR")
                If InStr(tr.innerText, ordtype, CompareMethod.Text) > 0 Then
                    jj = jj + 1

                    For Each a In tr.getElementsByTagName("A")
                        If InStr(a.outerHTML, "返済", CompareMethod.Text) > 0 Then
                            a.click()

                            retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, 確認文, 10, 10000)
                            If retc Then
                                DebugPrint("OrderExit R:012", "Log.txt")
                                Ret = -2
                                out状態 = "失敗(IE TimeOut)"
                                OrderExitSP = Ret
                                Exit Function
                            End If
                            System.Threading.Thread.Sleep(m_option_sleep)
                            GoTo ISMATTI
                        End If
                    Next
                End If
            Next

            On Error GoTo L2
            Ret = -1
            out状態 = "失敗(該当建玉なし)"
            Excelを手前に設定()
            Call DebugMsgBox("該当する建区分の建玉がありません。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")

            GoTo EndOfSub
ISMATTI:

            ' The close form must contain 注文内容入力. Any other page returns -1 with 銘柄指定エラー.
            If InStr(doc.body.outerHTML, "注文内容入力", CompareMethod.Text) > 0 Then
            Else
                Ret = -1
                out状態 = "失敗(銘柄指定エラー)"
                GoTo EndOfSub
            End If
            x = 0
            Dim aNum2 As Integer = Math.Abs(aNum)

            kabusu = 0
            jj = 0
            If a執行 = "逆指" Then

                DebugPrint("OrderExit R:014", "Log.txt")
                For Each a In doc.getElementsByTagName("a")
                    If a.innerText = "逆指値" Then
                        a.click()
                        Exit For
                    End If
                Next
                retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, 確認文, 10, 10000)
                If retc Then
                    Ret = -2
                    out状態 = "失敗(IE TimeOut)"
                    OrderExitSP = Ret
                    Exit Function
                End If
                System.Threading.Thread.Sleep(m_option_sleep)
            ElseIf a執行 = "追跡指値" Then
                DebugPrint("OrderExit R:014", "Log.txt")
                For Each a In doc.getElementsByTagName("a")
                    If a.innerText = "追跡指値" Then
                        a.click()
                        Exit For
                    End If
                Next
                retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, 確認文, 10, 10000)
                If retc Then
                    Ret = -2
                    out状態 = "失敗(IE TimeOut)"
                    OrderExitSP = Ret
                    Exit Function
                End If
                System.Threading.Thread.Sleep(m_option_sleep)
            End If

            ' Picks the TABLE whose trimmed text begins with 注文内容入力. Its rows hold the
            ' per-position quantity inputs filled below.
            For Each tb1 In doc.getElementsByTagName("TABLE")
                If Left(Trim(tb1.innerText), 6) = "注文内容入力" Then
                    GoTo ISTEKI
                End If
            Next

ISTEKI:

            ' Spreads the requested quantity over the rows that contain a nominal_ field, in page
            ' order. For example, aNum = -500 with rows holding 300 and 400 writes 300 into the
            ' first row and 200 into the second, then stops with aNum2 = 0.
            For Each tr In tb1.getElementsByTagName("TR")
                If InStr(Trim(tr.innerHTML), "nominal_", CompareMethod.Text) = 0 Then
                    Continue For
                End If
                x = 0
                ' Cells containing the ordtype label are skipped. The first remaining cell is read
                ' as the quantity held in that row, and x stops later cells from being read again.
                For Each td In tr.getElementsByTagName("TD")
                    If InStr(td.innerText, ordtype, CompareMethod.Text) > 0 Then
                        Continue For

                    End If
                    If x = 0 Then
                        suryo = Trim(td.innerText)

                        If aNum2 > suryo Then
                            output = suryo
                            aNum2 = aNum2 - suryo
                        Else
                            output = aNum2
                            aNum2 = 0
                        End If
                        x = 1

                    End If
                Next


                ' Every input in the row whose name contains nominal_ receives the amount allotted
                ' to that row.
                For Each input In tr.getElementsByTagName("INPUT")
                    If InStr(input.name, "nominal_", CompareMethod.Text) > 0 Then

                        input.value = Trim(output)
                    End If
                Next

                If aNum2 = 0 Then
                    Exit For
                End If
            Next

            ' Quantity left after the last row means more was requested than is held. For example,
            ' 500 against rows of 300 and 100 leaves 100 and returns -1.
            If aNum2 > 0 Then
                DebugPrint("OrderExit R:015", "Log.txt")
                Ret = -1
                out状態 = "失敗(数量指定オーバー)"

                GoTo EndOfSub

            End If

            DebugPrint("OrderExit R:0016", "Log.txt")
            On Error Resume Next
            On Error GoTo L2
            DebugPrint("OrderExit R:0017", "Log.txt")

            ' Same stop-order account check as in OrderEntrySP. Without a triggerPrice field
            ' nothing is submitted and Ret is 0.
            If InStr(doc.body.outerHTML, "triggerPrice", CompareMethod.Text) = 0 And a執行 = "逆指" Then
                Ret = 0
                out状態 = "失敗 (逆指値・返済予約注文口座を開設してください。)"

            Else
                ' The execution-condition mapping is the same as OrderEntrySP's, field for field.
                Select Case a執行       ' 執行条件
                    Case "成行"
                        input = doc.all.item("orderNari")
                        input.checked = True
                        doc.getElementById("execCondCD_0").click()

                    Case "寄成"
                        input = doc.all.item("orderNari")
                        input.checked = True
                        doc.getElementById("execCondCD_2").click()


                    Case "引成"
                        input = doc.all.item("orderNari")
                        input.checked = True
                        doc.getElementById("execCondCD_3").click()


                    Case "指値"
                        input = doc.all.item("orderPrc")
                        input.value = Trim(aValue)

                        doc.getElementById("execCondCD_0").click()

                    Case "寄指"
                        input = doc.all.item("orderPrc")
                        input.value = Trim(aValue)

                        doc.getElementById("execCondCD_2").click()


                    Case "引指"
                        input = doc.all.item("orderPrc")
                        input.value = Trim(aValue)

                        doc.getElementById("execCondCD_3").click()

                    Case "不成"
                        input = doc.all.item("orderPrc")
                        input.value = Trim(aValue)

                        doc.getElementById("execCondCD_1").click()

                    Case "指成"
                        input = doc.all.item("orderPrc")
                        input.value = Trim(aValue)

                        doc.getElementById("execCondCD_1").click()


                    Case "IOC"
                        input = doc.all.item("orderPrc")
                        input.value = Trim(aValue)
                        doc.getElementById("execCondCD_4").click()


                    Case "逆指"
                        Dim input2 As MSHTML.HTMLInputElement
                        Dim input3 As MSHTML.HTMLInputElement

                        input2 = doc.all.item("triggerPrice")
                        input2.value = Trim(aValue)
                        If a逆指値発動後指値 <> 0 Then

                            input3 = doc.all.item("reserveOrderPrc")
                            input3.value = Trim(a逆指値発動後指値)
                        Else
                            input3 = doc.all.item("reserveOrderNari")
                            input3.checked = True
                        End If


                    Case "追跡指値"
                        Dim input2 As MSHTML.HTMLInputElement
                        Dim input3 As MSHTML.HTMLInputElement

                        input2 = doc.all.item("orderPrc")
                        input2.value = Trim(aValue)
                        input3 = doc.all.item("triggerPrice")
                        input3.value = Trim(a追跡トリガー)
                        If a追跡予約値段 > 0 Then

                            input3 = doc.all.item("reserveOrderPrc")
                            input3.value = Trim(a追跡予約値段)
                        Else
                            input3 = doc.getElementById("reserveOrderNari_1")
                            input3.click()
                        End If
                    Case Else
                        DebugPrint("OrderExit R:018", "Log.txt")
                        out状態 = "失敗(不正な執行)"
                        Excelを手前に設定()
                        Call DebugMsgBox("不正な「執行」です。サポート窓口(http://support.example/inq/)へお問い合わせ下さい。(" + a執行 + ")", MsgBoxStyle.Exclamation, "")

                        GoTo EndOfSub
                End Select

                ' The cert button submits the close form and leads to the confirmation screen.
                input = doc.all.item("cert")
                input.click()

                retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, 確認文, 10, 10000)
                If retc Then
                    Ret = -2
                    out状態 = "失敗(IE TimeOut)"
                    OrderExitSP = Ret
                    Exit Function
                End If
                System.Threading.Thread.Sleep(m_option_sleep)

                ' Same classification as OrderEntrySP but with only four rejection texts. Anything
                ' unmatched gives 発注条件指定エラー with Ret 0.
                sw = InStr(doc.body.outerHTML, "時間外エラー", CompareMethod.Text)

                If sw Then
                    DebugPrint("OrderExit R:019", "Log.txt")
                    Ret = -2
                    out状態 = "失敗(時間外エラー)"
                Else

                    sw = InStr(doc.body.outerHTML, "一日信用注文条件確認", CompareMethod.Text)
                    If sw Then
                        DebugPrint("OrderExit R:020", "Log.txt")
                        Ret = 1
                        out状態 = "成功"
                    Else
                        Ret = 0
                        sw = InStr(doc.body.outerHTML, "ただいまこの市場での注文は受付けておりません。", CompareMethod.Text)
                        If sw Then
                            DebugPrint("OrderExit R:021", "Log.txt")
                            Ret = -2
                            out状態 = "失敗(時間外エラー)"
                            GoTo EndOfSub
                        End If

                        sw = InStr(doc.body.outerHTML, "株数が無効です。売買単位、数量をご確認ください。", CompareMethod.Text)
                        If sw Then
                            DebugPrint("OrderExit R:022", "Log.txt")
                            Ret = -1
                            out状態 = "失敗(売買単位不正)"
                            GoTo EndOfSub
                        End If

                        sw = InStr(doc.body.outerHTML, "制限値幅の範囲内でご注文ください。", CompareMethod.Text)
                        If sw Then
                            DebugPrint("OrderExit R:023", "Log.txt")
                            Ret = -1
                            out状態 = "失敗(値幅制限エラー)"
                            GoTo EndOfSub
                        End If

                        sw = InStr(doc.body.outerHTML, "ご入力の指値では発注できません。指値の刻み幅を確認してください。", CompareMethod.Text)
                        If sw Then
                            DebugPrint("OrderExit R:024", "Log.txt")
                            Ret = -1
                            out状態 = "失敗(呼値エラー)"
                            GoTo EndOfSub
                        End If

                        out状態 = "失敗(発注条件指定エラー)"
                        GoTo EndOfSub
                    End If

                    ' The PIN is typed before the test-mode check. In test mode the call returns 1
                    ' without pressing the final button.
                    input = doc.all.item("pinNo")
                    input.value = m_pin
                    If m_option_Testmode Then
                        Ret = 1
                        out状態 = "テスト成功"
                        DebugPrint("OrderExit R:029", "Log.txt")
                        GoTo EndOfSub
                    End If
                    out状態 = "成功"
                    For Each input In doc.getElementsByTagName("INPUT")
                        If input.alt = "注文する" Then
                            Exit For
                        End If
                    Next


                    input.click()
                    retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, 確認文, 10, 10000)
                    If retc Then
                        Ret = -2
                        out状態 = "失敗(IE TimeOut)"
                        OrderExitSP = Ret
                        Exit Function
                    End If
                    System.Threading.Thread.Sleep(m_option_sleep)
                    DebugPrint("OrderExit R:030", "Log.txt")
                    ' A PIN error returns -2. Otherwise the thanks message keeps Ret 1, and its
                    ' absence gives 0 with 失敗(0017). Unlike entry, funds shortages are not checked
                    ' here.
                    sw = InStr(doc.body.innerHTML, "取引暗証番号エラー", CompareMethod.Text)
                    If sw Then
                        DebugPrint("OrderExit R:031", "Log.txt")
                        Ret = -2
                        out状態 = "失敗(取引暗証番号エラー)"

                    Else
                        sw = InStr(doc.body.outerHTML, "ご注文ありがとうございました。", CompareMethod.Text)
                        If sw Then
                            DebugPrint("OrderExit R:032", "Log.txt")
                            out状態 = "成功"

                        Else
                            Ret = 0
                            out状態 = "失敗(0017)"
                        End If
                    End If
                End If
            End If
        End If
EndOfSub:
        DebugPrint("OrderExit R:035", "Log.txt")
        On Error GoTo 0
        System.Threading.Thread.Sleep(m_option_sleep)
        OrderExitSP = Ret

        On Error GoTo 0
        Exit Function
L2:
        DebugPrint("OrderExit R:035-1", "Log.txt")

        Call PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, last_message, Err.Description, out状態)

        On Error GoTo 0
        Ret = -2
        OrderExitSP = Ret
        Exit Function

' L3 also calls PutErrorMessage, then overwrites out状態 with its own restart message, so the caller
' sees that text.
L3:
        DebugPrint("OrderExit R:035-2", "Log.txt")

        Call PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, last_message, Err.Description, out状態)

        out状態 = "失敗(不明なエラーが発生しました。ExcelとIEをすべて終了して最初からやり直して下さい)"

        On Error GoTo 0
        Ret = -2
        OrderExitSP = Ret
        Exit Function
    End Function

    ''' <summary>
    ''' Returns every one-day position across all list pages. Each position is six tab-terminated
    ''' fields, and positions are separated by CRLF. The empty string is returned when there are no
    ''' positions, on timeouts, on page errors and after any error handled at L0.
    ''' </summary>
    Public Function GetPositionList(ByRef OUT状態 As String) As String
        On Error GoTo L0
        DebugPrint(Me.GetType.FullName, "Log.txt")

        OUT状態 = ""

        timeout_flag = 0

        DebugPrint("GetPositionList R:000", "Log.txt")

        Dim Data(7) As String
        Dim j As Integer
        Dim x As Integer

        On Error Resume Next


        GetPositionList = ""

        On Error Resume Next
        Dim doc As MSHTML.HTMLDocument
        doc = ObjIE_MatsuiPCOneDay.Document
        If InStr(LCase(doc.url), "matsui") = 0 Then
            ObjIE_MatsuiPCOneDay = Nothing
        End If
        On Error GoTo 0

        On Error Resume Next
        If (IsNothing(ObjIE_MatsuiPCOneDay)) Then
            Logout()
            ' Only a Login timeout ends the call here. Any other Login failure lets the code carry
            ' on with the window as it is.
            If Login() = Nothing Then
                If timeout_flag = 1 Then
                    Call DebugMsgBox("タイムアウトエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    GetPositionList = ""
                    OUT状態 = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If
        End If
        On Error GoTo 0
        Dim retc As Integer

        On Error GoTo L0
        DebugPrint("GetPositionList R:001", "Log.txt")
        doc = ObjIE_MatsuiPCOneDay.Document
        ' When the frame src is still empty, the method logs in again once and re-reads it. A
        ' second failure raises and goes to L0.
        If urlf = "" Then
            On Error Resume Next

            urlf = doc.getElementsByTagName("frame").item(0).src
            If urlf = "" Then
                Logout()
                If Login() = Nothing Then

                    If timeout_flag = 1 Then
                        Call DebugMsgBox("タイムアウトエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                        GetPositionList = ""
                        OUT状態 = "失敗(IE TimeOut)"
                        Exit Function
                    End If

                End If
                On Error GoTo L0
                urlf = doc.getElementsByTagName("frame").item(0).src
            End If
            On Error GoTo L0
        End If
        ObjIE_MatsuiPCOneDay.Visible = False

        ObjIE_MatsuiPCOneDay.Navigate(urlf)

        retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, "", 10, 10)

        If retc > 0 Then
            OUT状態 = "失敗(IE TimeOut)"
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)
        DebugPrint("GetPositionList R:002", "Log.txt")
        Dim a As MSHTML.HTMLAnchorElement

        For Each a In doc.getElementsByTagName("A")
            If 0 < InStr(a.innerText, "一日信用", CompareMethod.Text) Then

                a.click()
                Exit For

            End If
        Next

        retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, "", 10, 10)

        If retc > 0 Then
            OUT状態 = "失敗(IE TimeOut)"
            GetPositionList = ""
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        session_ID = cutoff(doc.url, ".jsp", "", 1, 0, 0)

        Dim urlm As String = "https://www.deal.matsui.co.jp/servlet/ITS/pts/PtsMrgRefundLst" + session_ID
        ObjIE_MatsuiPCOneDay.Navigate(urlm)
        retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, 確認文, 10, 10000)

        If retc Then
            OUT状態 = "失敗(IE TimeOut)"
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        ObjIE_MatsuiPCOneDay.Visible = True

        x = InStr(doc.body.outerHTML, "接続がキャンセルされました。", CompareMethod.Text)
        If x Then
            Excelを手前に設定()
            Call DebugMsgBox("しばらく操作が行われていなかったので、接続がキャンセルされました。接続リセットをお試しください。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")

            GetPositionList = ""
            Exit Function
        End If

        If InStr(doc.body.outerHTML, "一日信用返済＜建玉一覧＞", CompareMethod.Text) = 0 Then

            Excelを手前に設定()
            Call DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")

            GetPositionList = ""
            Exit Function
        End If
        DebugPrint("GetPositionList R:003", "Log.txt")

        Dim cnt2 As Integer
        Dim flg As Integer

        Dim cnt4 As Integer
        Dim cnt5 As Integer

        Dim str1 As String
        Dim tb1 As MSHTML.HTMLTable
        Dim tmp(,) As String
        Dim tmp2(,) As String

        Dim i1 As Integer
        Dim kabusu As Long


        cnt2 = 0
        cnt4 = 0

        ReDim tmp(100, 20)
        ReDim tmp2(100, 20)


        ' i1 starts as the document's element count and is handed to GetTableCells. Its value
        ' afterwards is used as the last row index, and rows are read from index 2.
        i1 = doc.all.length

        Do
            kabusu = 0
            ' The first table whose text starts with 注文口座区分 is parsed by GetTableCells into tmp
            ' and tmp2. The loop below reads tmp by row and column.
            For Each tb1 In doc.getElementsByTagName("TABLE")

                If InStr(Left(Trim(tb1.innerText), 6), "注文口座区分", CompareMethod.Text) > 0 Then
                    kabusu = kabusu + 1
                    Call GetTableCells(tb1.innerHTML, tmp, tmp2, i1)
                    Exit For

                End If
            Next
            DebugPrint("GetPositionList R:004", "Log.txt")
            cnt5 = i1
            cnt4 = 2
            For cnt4 = 2 To cnt5

                cnt2 = cnt2 + 1


                ' When column 1 holds the no-positions message, the call returns the empty string,
                ' discarding any rows already collected from earlier pages.
                If tmp(cnt4, 1) = "保有建玉がありません。" Then
                    DebugPrint("GetPositionList R:005", "Log.txt")
                    GetPositionList = ""
                    Exit Function

                Else


                    ' Fields 1 to 3 are cut from column 3 around its square brackets, and field 2
                    ' gets 証 appended. Field 3 drops the last character of the text before "[", so
                    ' a five-character piece keeps four. Field 4 is column 5, field 5 is fixed,
                    ' and field 6 is the first two characters of column 4.
                    Data(1) = Trim(cutoff(tmp(cnt4, 3), "]", "", 1, 0, 0))
                    Data(2) = Trim(cutoff(tmp(cnt4, 3), "[", "]", 1, 0, 0)) + "証"
                    str1 = Trim(cutoff(tmp(cnt4, 3), "", "[", 1, 0, 0))
                    Data(3) = Left(str1, Len(str1) - 1)
                    Data(4) = tmp(cnt4, 5)

                    Data(5) = "制度(1日)"
                    Data(6) = Left(tmp(cnt4, 4), 2)

                    ' cnt2 counts rows over all pages, so CRLF goes before every row but the
                    ' first, and each field, including the sixth, is followed by a tab. Two rows
                    ' give "a1…a6\t" & vbCrLf & "b1…b6\t".
                    If cnt2 > 1 Then
                        GetPositionList = GetPositionList & vbCrLf
                    End If
                    For j = 1 To 6
                        GetPositionList = GetPositionList & Data(j) & vbTab
                    Next j
                    DebugPrint("GetPositionList R:006", "Log.txt")


                End If

            Next


            Dim NaviInfo1 As String
            Dim NaviInfo2 As String
            Dim cnt6 As Integer

            ' Reads the page indicator's two numbers on either side of "/". cnt6, filled by the
            ' first cutoff call, is passed into the second. Equal values mean the last page is
            ' shown.
            NaviInfo1 = cutoff(doc.body.innerText, "現在のページ [ ", "/", 0, cnt6, 0)
            NaviInfo2 = cutoff(doc.body.innerText, "/", " ]", cnt6, 0, 0)

            If NaviInfo1 = NaviInfo2 Then
                Exit Do
            Else

                ' On other pages the 次へ link is clicked and the table is read again. A missing 次へ
                ' link also ends the loop.
                flg = 0
                For Each a In doc.getElementsByTagName("a")
                    If a.innerText = "次へ" Then
                        DebugPrint("GetPositionList R:007", "Log.txt")
                        flg = 1

                        a.Click()
                        retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, 確認文, 10, 10000)

                        If retc Then
                            GetPositionList = ""
                            OUT状態 = "失敗(IE TimeOut)"
                            Exit Function
                        End If
                        System.Threading.Thread.Sleep(m_option_sleep)
                        Exit For
                    End If
                Next

                If flg = 1 Then
                Else
                    Exit Do
                End If

            End If
        Loop
        On Error GoTo 0
        Exit Function
' The error handler quits the window and drops it, so the next call logs in again.
L0:

        Call PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, last_message, Err.Description, OUT状態)
        On Error GoTo 0
        ObjIE_MatsuiPCOneDay.Quit()
        ObjIE_MatsuiPCOneDay = Nothing

        GetPositionList = ""
    End Function


    ''' <summary>
    ''' Cancels every cancellable order, one at a time, through each order's correction page and
    ''' across all list pages. OUT状態 and message boxes report the outcome. In test mode nothing is
    ''' cancelled.
    ''' </summary>
    Public Function OrderAllCancel(ByVal aMode As Integer, ByRef OUT状態 As String) As Boolean

        On Error GoTo L0
        Dim retc As Integer
        Dim cancelsu As Integer
        DebugPrint(Me.GetType.FullName, "Log.txt")

        OUT状態 = ""
        timeout_flag = 0

        OrderAllCancel = False

        If m_option_Testmode Then
            Excelを手前に設定()
            DebugMsgBox("テスト中のため取り消し処理しません", MsgBoxStyle.OkOnly, "")
            OUT状態 = "失敗(テスト中のため取り消し処理しません)"
            GoTo EndOfFunc
        End If


        DebugPrint("OrderAllCancel R:000", "Log.txt")

        Dim Data(7) As String
        Dim x As Integer

        On Error Resume Next

        OrderAllCancel = False

        On Error Resume Next
        Dim doc As MSHTML.HTMLDocument
        doc = ObjIE_MatsuiPCOneDay.Document
        If InStr(LCase(doc.url), "matsui") = 0 Then
            ObjIE_MatsuiPCOneDay = Nothing
        End If
        On Error GoTo 0

        On Error Resume Next
        If (IsNothing(ObjIE_MatsuiPCOneDay)) Then
            Logout()
            If Login() = Nothing Then
                If timeout_flag = 1 Then
                    Call DebugMsgBox("タイムアウトエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    OrderAllCancel = False
                    OUT状態 = "失敗(IE TimeOut)"
                    GoTo EndOfFunc
                End If
            End If
        End If
        On Error GoTo 0
        On Error GoTo L0

        DebugPrint("OrderAllCancel R:001", "Log.txt")

        doc = ObjIE_MatsuiPCOneDay.Document
        If urlf = "" Then
            urlf = doc.getElementsByTagName("frame").item(0).src
        End If
        ObjIE_MatsuiPCOneDay.Visible = False

        ObjIE_MatsuiPCOneDay.Navigate(urlf)

        retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, "", 10, 10)

        If retc > 0 Then
            OUT状態 = "失敗(IE TimeOut)"
            OrderAllCancel = False
            GoTo EndOfFunc
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        Dim a As MSHTML.HTMLAnchorElement

        For Each a In doc.getElementsByTagName("A")
            If 0 < InStr(a.innerText, "一日信用", CompareMethod.Text) Then

                a.click()
                Exit For

            End If
        Next
        DebugPrint("OrderAllCancel R:003", "Log.txt")

        retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, "", 10, 10)
        If retc > 0 Then
            OUT状態 = "失敗(IE TimeOut)"
            OrderAllCancel = False

            GoTo EndOfFunc
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        session_ID = cutoff(doc.url, ".jsp", "", 1, 0, 0)

        Dim urlm As String = "https://www.deal.matsui.co.jp/servlet/ITS/pts/PtsStkOrderLst" + session_ID

        ObjIE_MatsuiPCOneDay.Navigate(urlm)

        retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, 確認文, 10, 10000)
        If retc Then
            OUT状態 = "失敗(IE TimeOut)"
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        ObjIE_MatsuiPCOneDay.Visible = True
        x = InStr(doc.body.outerHTML, "接続がキャンセルされました。", CompareMethod.Text)

        If x Then
            Excelを手前に設定()
            Call DebugMsgBox("しばらく操作が行われていなかったので、接続がキャンセルされました。接続リセットをお試しください。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
            OrderAllCancel = False

            GoTo EndOfFunc
        End If

        If InStr(doc.body.outerHTML, "一日信用注文照会", CompareMethod.Text) = 0 Then

            Excelを手前に設定()
            Call DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
            OrderAllCancel = False

            GoTo EndOfFunc
        End If
        ret_url = doc.url
' Each pass reapplies the searcOrderSts filter and 更新, re-reads the document, and opens the first
' order whose link shows the bt_correct image. The list is rebuilt after every cancellation, so
' the next pass finds the next order.
loop1:
        Dim inp As MSHTML.HTMLSelectElement
        Dim input As MSHTML.HTMLInputElement
        Dim sw As Integer
        Dim cnt2 As Integer


        inp = doc.getElementsByName("searcOrderSts")(0)
        inp.value = "4"
        For Each input In doc.getElementsByTagName("INPUT")

            If input.alt = "更新" Then
                input.Click()
                Exit For

            End If
        Next

        retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, 確認文, 10, 10000)

        If retc Then
            OUT状態 = "失敗(IE TimeOut)"
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)
        doc = ObjIE_MatsuiPCOneDay.Document

        sw = 0
        For Each a In doc.getElementsByTagName("A")

            If 0 < InStr(a.outerHTML, "/static/image/bt_correct.gif", CompareMethod.Text) Then

                a.Click()
                retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, 確認文, 10, 10000)

                If retc Then
                    OrderAllCancel = False
                    OUT状態 = "失敗(IE TimeOut)"

                    Exit Function
                End If
                System.Threading.Thread.Sleep(m_option_sleep)
                sw = 1
                Exit For

            End If
        Next
        If sw = 0 Then
            GoTo ISNEXT
        End If
        DebugPrint("OrderAllCancel R:003", "Log.txt")

        ' Clears orderPrc, selects cancelCorrectKbn_1, types the PIN and presses modifyBtn.
        ' cancelsu counts these submissions.
        For Each input In doc.getElementsByTagName("input")
            If input.name = "orderPrc" Then

                input.value = ""
                Exit For
            End If
        Next
        input = doc.getElementById("cancelCorrectKbn_1")
        input.click()
        input = doc.getElementById("pinNo")
        input.value = m_pin

        input = doc.getElementsByName("modifyBtn").item(0)

        input.Click()

        retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, 確認文, 10, 10000)

        If retc Then
            OrderAllCancel = False

            OUT状態 = "失敗(IE TimeOut)"
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)
        cancelsu = cancelsu + 1
        sw = 0


        For Each a In doc.getElementsByTagName("A")

            ' The first link back to 【一日信用注文照会】 is clicked. If the page has no such link,
            ' the whole cancel run stops with 失敗(エラーが発生).
            If 0 < InStr(a.innerText, "【一日信用注文照会】", CompareMethod.Text) Then
                a.Click()

                retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, 確認文, 10, 10000)

                If retc Then
                    OrderAllCancel = False

                    OUT状態 = "失敗(IE TimeOut)"
                    Exit Function
                End If
                System.Threading.Thread.Sleep(m_option_sleep)
                sw = 1
                Exit For
            End If
        Next
        If sw = 0 Then
            OrderAllCancel = False
            Excelを手前に設定()
            Call DebugMsgBox("エラーが発生しました。取消処理を中断します", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
            OUT状態 = "失敗(エラーが発生)"

            Exit Function
        End If
        GoTo loop1

' Once a page has no correctable orders, 次へ leads back to loop1 for the next page. With no 次へ
' link, a closing message depends on cancelsu. For example, three cancellable orders on one page
' run loop1 four times and end with cancelsu = 3.
ISNEXT:
        cnt2 = 0
        For Each a In doc.getElementsByTagName("a")
            If a.innerText = "次へ" Then
                DebugPrint("OrderAllCancel R:004", "Log.txt")
                cnt2 = 1

                a.Click()
                retc = IE_CompleteM(ObjIE_MatsuiPCOneDay, 確認文, 10, 10000)

                If retc Then
                    OrderAllCancel = False

                    OUT状態 = "失敗(IE TimeOut)"
                    GoTo EndOfFunc
                End If
                System.Threading.Thread.Sleep(m_option_sleep)

                ret_url = doc.url
                Exit For
            End If
        Next
        If cnt2 = 1 Then
            GoTo loop1
        End If

        Excelを手前に設定()
        If cancelsu = 0 Then
            Call DebugMsgBox("取消し可能な注文データが見つかりませんでした。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
        Else
            Call DebugMsgBox("取り消し処理終了", MsgBoxStyle.OkOnly, "")
        End If

EndOfFunc:
        On Error GoTo 0
        Exit Function
' Any error reports through PutErrorMessage and returns False. Unlike GetPositionList, this
' handler keeps the window open.
L0:
        Call PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, last_message, Err.Description, OUT状態)

        On Error GoTo 0
        OrderAllCancel = False
    End Function


    ''' <summary>
    ''' Walks the document's element list to match a quantity against holdings. zan is the quantity
    ''' still to place and num the amount assigned from the first matching holding. i returns the
    ''' element index where the scan stopped, and errsw is 0, or 1 to 4 for market, shortage,
    ''' no-match and total-shortage cases.
    ''' </summary>
    Public Sub suryocheck(ByVal market As String, ByVal a取引区分 As String, ByVal aNum As Integer _
                      , ByRef zan As Integer, ByRef num As Integer, ByRef i As Integer, ByRef errsw As Integer)

        Dim ordertype As String

        timeout_flag = 0

        Dim form As MSHTML.HTMLFormElement
        Dim doc As MSHTML.HTMLDocument
        Dim ss As MSHTML.IHTMLElement
        Dim code As String
        Dim yukoukikan As String

        Dim hoyuuitemnum As Integer
        Dim itemno As Integer = 1

        Dim idx As Integer
        Dim UriageNum As Integer

        Dim marketkan As String
        Dim baibai As String
        Dim kubun As String
        Dim count1 As Integer

        doc = ObjIE_MatsuiPCOneDay.Document
        UriageNum = 0
        errsw = 0
        If aNum > 0 Then
            ordertype = "売建"
        Else
            ordertype = "買建"
        End If

        count1 = doc.all.length

        ' Finds the first form. Each later search starts just after it, so that first form is
        ' never examined as a holding.
        For i = 0 To count1 - 1
            ss = doc.all.item(i)
            If LCase(ss.tagName) = "form" Then

                Exit For
            End If
        Next

        If a取引区分 = "現物" Then

            form = Nothing
            For i = i + 1 To count1 - 1
                ss = doc.all.item(i)

                If LCase(ss.tagName) = "form" Then
                    form = ss

                    If InStr(form.outerHTML, "売却") > 0 Then

                        Exit For

                    End If
                End If
            Next
            ' Spot path: the next form mentioning 売却 is parsed. The market is the text before ":",
            ' and the holding is the number between 保有: and 株 with commas removed, so "1,200"
            ' parses to 1200. A non-numeric value makes Integer.Parse raise to the caller.
            yukoukikan = Trim(form.innerText)


            marketkan = cutoff(yukoukikan, "", ":", 1, 0, 0)

            hoyuuitemnum = Integer.Parse(Replace(cutoff(yukoukikan, "保有:", "株", 1, 0, 0), ",", "", 1, -1, CompareMethod.Text))

            ' An empty market matches any holding. If the holding covers zan, all of zan is
            ' assigned and i advances to the 売却 button. A smaller holding gives errsw 2, and a
            ' market mismatch gives errsw 1.
            If market = "" Or market = marketkan Then
                If (hoyuuitemnum >= zan) Then
                    num = zan
                    zan = 0

                    For i = i + 1 To count1 - 1
                        ss = doc.all.item(i)
                        If LCase(ss.tagName) = "input" _
                        AndAlso (CType(ss, MSHTML.HTMLInputElement)).value = "売却" Then
                            Exit For
                        End If
                    Next
                Else
                    errsw = 2
                End If
            Else
                errsw = 1

            End If
            Exit Sub
        End If

        Do

            form = Nothing
            For i = i + 1 To count1 - 1
                ss = doc.all.item(i)
                If LCase(ss.tagName) = "form" Then

                    form = ss
                    If InStr(form.outerHTML, "返済") > 0 Then

                        Exit For

                    End If
                End If
            Next
            ' A For loop that runs to its end leaves i at count1, one past the last index, which
            ' marks that no further 返済 form exists.
            If i = count1 Then
                Exit Do
            End If

            yukoukikan = Trim(form.innerText)
            ' The code, market, 建株 quantity, side and term are cut from the form text with cutoff.
            ' A term of 無期 becomes 無期限 and anything else becomes 制度, so it can be compared with
            ' a取引区分.
            code = Trim(cutoff(yukoukikan, vbCrLf, vbCrLf, 1, 0, 0))
            marketkan = Trim(cutoff(yukoukikan, "", ":", 1, 0, 0))

            hoyuuitemnum = Integer.Parse(Replace(cutoff(yukoukikan, "建株:", "株", 1, 0, 0), ",", "", 1, -1, CompareMethod.Text))
            baibai = Trim(cutoff(yukoukikan, code + vbCrLf, " ", 1, 0, 0))
            kubun = Trim(cutoff(yukoukikan, baibai + " ", vbCrLf, 1, 0, 0))

            If kubun = "無期" Then
                kubun = "無期限"
            Else
                kubun = "制度"
            End If

            If aNum > 0 Then
                ordertype = "売建"
            Else
                ordertype = "買建"
            End If
            ' Only the first form that matches market, side and term is assigned, guarded by
            ' itemno. For example, zan = 500 against a holding of 300 gives num 300 and zan 200,
            ' and against 800 gives num 500 and zan 0.
            If market = marketkan _
            And ordertype = baibai _
                    And a取引区分 = kubun _
                        AndAlso itemno = 1 Then

                idx = i         ' 残数オーバーの場合は先頭の明細位置を記録
                itemno = 0
                If (hoyuuitemnum > zan) = True Then
                    num = zan
                    zan = 0
                Else
                    num = hoyuuitemnum
                    zan = zan - hoyuuitemnum
                End If
            End If

            ' UriageNum adds every 返済 form scanned, matching or not. The scan stops once that
            ' total reaches the absolute value of aNum.
            UriageNum = UriageNum + hoyuuitemnum

            If (UriageNum >= Val(Trim(Math.Abs(aNum)))) Then
                Exit Do
            End If

        Loop

        ' No match gives errsw 1 when market is empty and 3 otherwise. A scanned total below the
        ' request gives 4. Otherwise i is moved to the first 返済 input after the recorded form.
        If itemno = 1 Then
            If market = "" Then
                errsw = 1
            Else
                errsw = 3
            End If
            Exit Sub
        Else
            If UriageNum < Val(Trim(Math.Abs(aNum))) Then
                errsw = 4
                Exit Sub
            End If

            ' 「返済」異なる売買区分で建玉明細を返済すると、後に発生した同一の建玉を
            ' 返済できないので、残数オーバー時は先頭の明細から返済を設定する
            For i = idx + 1 To count1 - 1
                ss = doc.all.item(i)
                If LCase(ss.tagName) = "input" _
                AndAlso (CType(ss, MSHTML.HTMLInputElement)).value = "返済" Then
                    Exit For
                End If
            Next
        End If
        Exit Sub
    End Sub
    '-----------------------------------------------
    Public Sub JumpOrderComplatePage()

        On Error GoTo L0

        DebugPrint(Me.GetType.FullName, "Log.txt")

        If ObjIE_MatsuiPCOneDay Is Nothing Or IsDBNull(ObjIE_MatsuiPCOneDay) Then Exit Sub

        Dim retc As Boolean = ObjIE_MatsuiPCOneDay.Busy


        On Error Resume Next

        DebugPrint("JumpOrderComplatePage_MatsuiPCOneDay R:000", "Log.txt")

        Dim url As String = RESUTPHP_URL
        Dim headers As Object = "Content-Type: application/x-www-form-urlencoded " + vbCrLf
        Dim PP As String

        Dim postdata
        ' Post body for the results page: the company key plus the two stored menu URLs. The URLs
        ' are percent-escaped, so the body is plain ASCII.
        PP = "company=matsui" + "&url=" + System.Uri.EscapeDataString(m_Shinyou_Url) + "&url2=" + System.Uri.EscapeDataString(m_Genbutsu_Url)
        postdata = System.Text.Encoding.ASCII.GetBytes(PP)

        If url = RESUTPHP_URL_BASE Then

            ObjIE_MatsuiPCOneDay.Navigate(url, 4, Nothing, postdata, headers)

        Else
            ObjIE_MatsuiPCOneDay.Navigate(url, 4, Nothing, Nothing, headers)

        End If

        IE_Complete(ObjIE_MatsuiPCOneDay, 0, 0)
        System.Threading.Thread.Sleep(m_option_sleep)

        DebugPrint("JumpOrderComplatePage_MatsuiPCOneDay R:002", "Log.txt")

L0:
        On Error GoTo 0

    End Sub


    ''' <summary>
    ''' Stores the credentials in the Shared fields, so they apply to every instance. Login and the
    ''' PIN entry steps read them from there.
    ''' </summary>
    Public Sub SetUserInfo(ByVal id As String, ByVal pass As String, ByVal pin As String)
        m_userid = id
        m_pass = pass
        m_pin = pin
    End Sub


End Class
