' Drives an Internet Explorer window through COM automation to log in to a web brokerage, place
' and close stock orders, cancel pending orders, read holdings and trade history, and handle IPO
' applications. It fills form fields and then scans the returned HTML for fixed Japanese messages
' to decide what happened. Methods that need a session (orders, cancels, positions, history, IPO
' applications and status) share the browser object ObjIE_okasan: when it is missing or has left
' the site they call Logout and then Login, and they fail early if that login fails. After
' navigations and clicks they wait with IE_CompleteM and then sleep m_option_sleep. Credentials
' reach Login only through SetUserInfo, so SetUserInfo must run first. The history path is
' GetRirekiList, then GetmeisaiList1 and GetmeisaiList2 (which fill meisai), then PreMatching,
' TradeMatching into OutTbl, and Historylist, whose text is written to a temporary CSV file.
Option Compare Text

Public Class ClassOkasan
    Inherits ClassBase

    ''' <summary>
    ''' Each public method resets this to 0. Login sets it to 1 when a page wait fails, so a caller
    ''' that sees Login return False can show a timeout status rather than a login error.
    ''' </summary>
    Private timeout_flag As Integer
    ''' <summary>
    ''' History detail rows, filled from row 1 upward by GetmeisaiList1 and then GetmeisaiList2
    ''' through their shared counter m. Columns 1 to 17 hold the fields those methods assign; row 0
    ''' and column 0 are not written.
    ''' </summary>
    Private meisai(10000, 17) As String '処理中約定履歴詳細データ
    ''' <summary>
    ''' Receives the matched trades that TradeMatching produces for the aStart..aEnd range;
    ''' Historylist then turns them into the text that GetTradeHistory returns.
    ''' </summary>
    Private OutTbl(10000, 11) As String

    Private top_url As String
    Private Declare Function DeleteUrlCacheEntry Lib "wininet.dll" _
                     Alias "DeleteUrlCacheEntryA" _
                     (ByVal lpszUrlName As String) As UInteger


    ''' <summary>
    ''' These are Shared, so a SetUserInfo call on any instance replaces the credentials for every
    ''' instance. m_pin also serves as the trading password typed on each order, cancel and IPO
    ''' confirmation page.
    ''' </summary>
    Protected Shared m_userid As String = ""
    Protected Shared m_pass As String = ""
    Protected Shared m_pin As String = ""
    Protected Shared mess As String = ""
    ''' <summary>
    ''' Both are set to the same order-list page after a successful login and at the end of
    ''' OrderEntry and OrderExit. JumpOrderComplatePage posts them as url2 and url.
    ''' </summary>
    Protected Shared m_Genbutsu_Url As String = ""
    Protected Shared m_Shinyou_Url As String = ""

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Creates and logs in the shared browser only when none exists yet. If a browser with a
    ''' document is already present, no page is loaded and the result is True without any check of
    ''' the session. A fresh login opens the top page, fills the id and password, clicks the login
    ''' button, dismisses the previous-login notice if shown, and counts success only when the menu
    ''' text 投資情報 appears. On wait failures it sets timeout_flag to 1 and returns False. Other
    ''' failures clear the temporary login info and close the browser.
    ''' </summary>
    Public Function Login() As Boolean

        On Error GoTo err1


        Dim d As MSHTML.HTMLDocument
        Dim ele As MSHTML.HTMLInputElement
        Dim i As Integer
        Dim p1 As Integer

        DebugPrint(Me.GetType().FullName, "Log.txt")
        timeout_flag = 0
        DebugPrint("Login R:000", "Log.txt")
        ' CheckLogininfo reads these globals, so they must hold the stored credentials before the
        ' check below runs.
        g_okasan_username = m_userid
        g_okasan_password = m_pass
        g_okasan_pincode = m_pin
        If Not CheckLogininfo("okasan") Then
            g_is_exec = False
            Return False
        End If


        DebugPrint("Login R:001", "Log.txt")
        ' The result is set to True early so that the path where a live browser already exists
        ' falls through to the end and reports success.
        Login = True
        ' Reading Document from a browser whose process has gone raises an error. Resume Next
        ' swallows that error so the handle can be dropped, and the block below then creates a new
        ' browser.
        On Error Resume Next

        If IsNothing(ObjIE_okasan.Document) Then
            ObjIE_okasan = Nothing
        End If

        On Error GoTo err1
        If ObjIE_okasan Is Nothing Or IsDBNull(ObjIE_okasan) Then
            On Error Resume Next
            ObjIE_okasan = CreateObject("InternetExplorer.application")
            ' If COM creation fails, Resume Next leaves the variable Nothing. The method stops
            ' here without setting timeout_flag, so callers report a login error rather than a
            ' timeout.
            If ObjIE_okasan Is Nothing Or IsDBNull(ObjIE_okasan) Then
                Login = False
                Excelを手前に設定()
                DebugMsgBox("ログインでCreateObject(""InternetExplorer.application"")に失敗しました。接続リセットをお試しください。", 16 + 262144)
                Return False
            End If
            On Error GoTo 0
            On Error GoTo err1

            ObjIE_okasan.Visible = m_option_ieview
            DebugPrint("Login R:002", "Log.txt")
            ObjIE_okasan.Navigate("https://trading.okasan-online.co.jp/web/", 4)
            ' A nonzero result from IE_CompleteM counts as a timeout. timeout_flag is set so that
            ' callers show 失敗(IE TimeOut) instead of a login error.
            If IE_CompleteM(ObjIE_okasan, "", 10, 10) > 0 Then
                timeout_flag = 1
                Return False
            End If
            System.Threading.Thread.Sleep(m_option_sleep)
            d = ObjIE_okasan.Document

            On Error Resume Next

            ' Polls up to five times, sleeping m_option_sleep between tries, for the login id
            ' field to appear. Errors are ignored while d.all may not yet be ready. After five
            ' misses execution continues, and the text check below catches a page that never
            ' loaded.
            For i = 1 To 5
                If Not IsNothing(d.all.item("loginTuskLoginId")) Then
                    Exit For
                End If
                System.Threading.Thread.Sleep(m_option_sleep)
            Next
            On Error GoTo 0
            On Error GoTo err1

            DebugPrint("Login R:003", "Log.txt")
            ' InStr returns 0 when the word is absent. IsDBNull of an Integer is never true, so
            ' only the InStr result decides this branch.
            p1 = InStr(d.body.innerHTML, "ログイン", CompareMethod.Text)
            If p1 <> 0 And Not (IsDBNull(p1)) Then
            Else
                Excelを手前に設定()
                DebugMsgBox("ログインエラーが発生しました。", 16 + 262144)
                Logout()
                Return False
            End If

            ' The id and password fields are filled from the globals set above. The blocks that
            ' follow overwrite them with the temporary values when the stored ones are empty.
            ele = d.all.item("loginTuskLoginId")
            ele.value = g_okasan_username
            ele = d.all.item("gnziLoginPswd")
            ele.value = g_okasan_password

            ' If no stored username exists, the temporary username is used instead.
            ' ClearTmpLogininfo discards these temporary values whenever a login fails.
            If IsNothing(g_okasan_username) Or (g_okasan_username = "") Then
                ele = d.all.item("loginTuskLoginId")
                ele.value = g_okasan_tmp_username
            End If
            If IsNothing(g_okasan_password) Or (g_okasan_password = "") Then
                ele = d.all.item("gnziLoginPswd")
                ele.value = g_okasan_tmp_password
            End If

            DebugPrint("Login R:004", "Log.txt")
            ele = d.all.item("buttonLogin")
            ele.click()
            ' This wait after the login click passes a much larger first argument than the other
            ' waits. A failure here still counts as a timeout.
            If IE_CompleteM(ObjIE_okasan, "", 500, 10) > 0 Then
                timeout_flag = 1
                Return False
            End If
            System.Threading.Thread.Sleep(m_option_sleep)
            ' The site may show a notice with the previous login time before the menu. Clicking
            ' buttonOK moves past it, and the check for 投資情報 below then runs on the page that
            ' follows.
            p1 = InStr(d.body.innerHTML, "前回ログイン日時は", CompareMethod.Text)
            If p1 <> 0 And Not (IsDBNull(p1)) Then
                ele = d.all.item("buttonOK")
                ele.click()
                If IE_CompleteM(ObjIE_okasan, "", 10, 10) > 0 Then
                    timeout_flag = 1
                    Return False
                End If
                System.Threading.Thread.Sleep(m_option_sleep)
            End If

            DebugPrint("Login R:005", "Log.txt")
            ' The menu text 投資情報 is the only sign of success. Any other page reaches the failure
            ' branch, which clears the temporary login info and closes the browser.
            p1 = InStr(d.body.innerHTML, "投資情報", CompareMethod.Text)
            If p1 <> 0 And Not (IsDBNull(p1)) Then

                DebugPrint("Login R:006", "Log.txt")
                Login = True

                m_Shinyou_Url = "https://trading.okasan-online.co.jp/web/trdStkOdrLstAction.do"
                m_Genbutsu_Url = "https://trading.okasan-online.co.jp/web/trdStkOdrLstAction.do"

            Else

                DebugPrint("Login R:007", "Log.txt")
                Excelを手前に設定()
                DebugMsgBox("岡三証券へのログインに失敗しました｡")
                ClearTmpLogininfo("okasan")
                Logout()
                Login = False

            End If

        End If

        DebugPrint("Login R:008", "Log.txt")
        Exit Function

' Any runtime error after the handler is armed ends here. The method returns False, shows a
' message, clears the temporary login info and closes the browser, so the next call starts from
' nothing.
err1:

        DebugPrint("Login R:009", "Log.txt")
        Login = False
        DebugMsgBox("岡三証券へのログインに失敗しました｡", 16 + 262144)
        ClearTmpLogininfo("okasan")
        Logout()
        Exit Function

    End Function


    ''' <summary>
    ''' Quits the browser and ignores errors from a window that has already died. The reference is
    ''' cleared afterwards in every case, so the next operation's Nothing check forces a new Login.
    ''' </summary>
    Public Sub Logout()
        DebugPrint(Me.GetType().FullName, "Log.txt")
        timeout_flag = 0
        If Not ObjIE_okasan Is Nothing And Not IsNothing(ObjIE_okasan) And Not IsDBNull(ObjIE_okasan) Then
            On Error Resume Next
            ObjIE_okasan.Quit()
            System.Threading.Thread.Sleep(m_option_sleep)
            On Error GoTo 0
        End If
        ObjIE_okasan = Nothing
    End Sub

    '現物買 & 信用新規買 
    Public Function OrderEntry( _
        aCode As String, aMarket As String, aNum As Integer, a執行 As String, aValue As Double, _
        a取引区分 As String, a逆指値発動後指値 As Double, a注文期限 As String, a口座 As String, ByRef out状態 As String) As Integer

        ' Places a cash buy, a margin new buy (aNum >= 0) or a margin new sell (aNum < 0). It
        ' ensures a session, checks the market code, normalises 取引区分 and 執行 through the Conv
        ' functions, then searches the stock code, clicks the matching order link, fills quantity,
        ' price, expiry and account, and presses confirm. It then checks the confirm page for
        ' known messages and, unless in test mode, enters m_pin and accepts. The return is 1 on
        ' success, 0 or -1 on order-specific failures, and -2 on timeout, login, connection or
        ' out-of-hours failures. Every path except a timeout or a runtime error goes through
        ' exit_order, which returns to the search page.
        Dim d As MSHTML.HTMLDocument
        Dim e1 As Integer
        Dim ele As MSHTML.HTMLInputElement
        Dim i As Integer
        Dim choice_element As MSHTML.HTMLSelectElement
        Dim bVal1 As Boolean

        On Error GoTo err1


        DebugPrint(Me.GetType().FullName, "Log.txt")
        timeout_flag = 0
        i = 0
        DebugPrint("OrderEntry R:000", "Log.txt")
        On Error Resume Next
        d = ObjIE_okasan.Document

        ' If the current page is not on the trading site, Logout clears the browser so the Nothing
        ' check below forces a fresh login. Errors while reading the document are ignored here.
        If InStr(d.url, "okasan-online", CompareMethod.Text) = 0 Then
            Logout()
        End If
        On Error GoTo 0
        On Error GoTo err1

        If ObjIE_okasan Is Nothing Or IsDBNull(ObjIE_okasan) = True Then
            Logout()
            If Not Login() Then

                If timeout_flag = 0 Then

                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", 16 + 262144)
                    out状態 = "ログインエラー"
                Else
                    out状態 = "失敗(IE TimeOut)"
                End If
                ' A login failure returns -2, but it still passes through exit_order.
                OrderEntry = -2
                GoTo exit_order
            End If

        End If


        d = ObjIE_okasan.Document


        DebugPrint("OrderEntry R:002", "Log.txt")
        ' After ConvMarketCode only "t", "q" or an empty code is accepted. Any other market
        ' returns -1 with a message that only the Tokyo exchange is handled.
        aMarket = ConvMarketCode(aMarket)
        If aMarket <> "t" And aMarket <> "q" And aMarket <> "" Then
            DebugPrint("OrderEntry R:003", "Log.txt")
            OrderEntry = -1
            Excelを手前に設定()
            out状態 = "失敗(東証以外は扱っていません)"
            GoTo exit_order
        End If

        a取引区分 = Conv取引区分(a取引区分)
        a執行 = Conv執行条件(a執行, True)
        If IsNothing(aValue) Or IsDBNull(aValue) Then aValue = 0


        DebugPrint("OrderEntry R:004", "Log.txt")
        ' Opens the stock search page; the code entry and the order links below are taken from it.
        ObjIE_okasan.Navigate("https://trading.okasan-online.co.jp/web/trdStkActSchInitAction.do", 4)
        If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
            OrderEntry = -2
            out状態 = "失敗(IE TimeOut)"
            Return OrderEntry
        End If
        System.Threading.Thread.Sleep(m_option_sleep)
        DebugPrint("OrderEntry R:005", "Log.txt")

        ''銘柄コード入力 

        For Each a_element As MSHTML.HTMLInputElement In d.getElementsByTagName("input")

            ' The loop exits as soon as it clicks buttonSearch. The code field must therefore come
            ' before the button in page order, or the search would run without a code.
            If a_element.name = "gmnyuMigrNyuryk" Then
                a_element.value = aCode

            ElseIf a_element.name = "buttonSearch" Then
                a_element.click()
                Exit For
            End If
        Next a_element

        If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
            OrderEntry = -2
            out状態 = "失敗(IE TimeOut)"
            Return OrderEntry
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        bVal1 = False
        ' Picks the order link by its title. 現物 takes 現物買; any other 取引区分 uses the sign of aNum to
        ' choose 信用新規買 (zero or more) or 信用新規売 (negative). bVal1 records whether a link was
        ' clicked. The wait below runs even when none was, and a missing link then returns 0.
        For Each a_element As MSHTML.HTMLAnchorElement In d.getElementsByTagName("a")

            If (a取引区分 = "現物" And a_element.title = "現物買") Then
                a_element.click()
                bVal1 = True
                Exit For

            ElseIf (a取引区分 <> "現物" And aNum >= 0 And a_element.title = "信用新規買") Then
                a_element.click()
                bVal1 = True
                Exit For

            ElseIf (a取引区分 <> "現物" And aNum < 0 And a_element.title = "信用新規売") Then
                a_element.click()
                bVal1 = True
                Exit For

            End If
        Next a_element
        If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
            OrderEntry = -2
            out状態 = "失敗(IE TimeOut)"
            Return OrderEntry
        End If
        System.Threading.Thread.Sleep(m_option_sleep)


        If bVal1 = False Then
            out状態 = "失敗(現物買・信用買・信用売のボタンエラー)"
            OrderEntry = 0
            GoTo exit_order
        End If

        DebugPrint("OrderEntry R:006", "Log.txt")
        ' A missing document after the page change returns -2 and tells the user to reset the
        ' connection.
        If IsNothing(ObjIE_okasan.Document) Then
            out状態 = "失敗(接続エラー)"
            OrderEntry = -2
            Excelを手前に設定()
            DebugMsgBox("エラーが発生しました。接続リセットをお試しください", 16 + 262144)
            GoTo exit_order
        End If

        DebugPrint("OrderEntry R:007", "Log.txt")
        Dim kubun_str As String

        ' This is the heading expected on the order form. For example, 取引区分 制度 with aNum -100
        ' expects 信用新規売注文. When the heading is absent, the page text decides the result: an
        ' unknown stock returns -1, a missing margin account returns -2, and anything else (such
        ' as a sell ban) returns -1.
        If a取引区分 = "現物" Then
            kubun_str = "現物買注文"

        ElseIf aNum >= 0 Then
            kubun_str = "信用新規買注文"

        Else
            kubun_str = "信用新規売注文"
        End If

        Dim kubun_pos = InStr(d.body.innerHTML, kubun_str, CompareMethod.Text)

        If kubun_pos <> 0 Then

        Else

            'エラーだったら
            DebugPrint("OrderEntry R:008", "Log.txt")
            If InStr(d.body.innerHTML, "対象銘柄はありません", CompareMethod.Text) <> 0 Then
                out状態 = "失敗(対象銘柄はありません)"
                OrderEntry = -1
                GoTo exit_order

            ElseIf InStr(d.body.innerHTML, "信用取引を行うには信用取引口座の開設が必要です", CompareMethod.Text) <> 0 Then
                out状態 = "失敗(信用口座未開設)"
                OrderEntry = -2
                GoTo exit_order

            Else
                out状態 = "失敗(銘柄指定エラー(売り禁など)"
                OrderEntry = -1
                GoTo exit_order

            End If

        End If
        DebugPrint("OrderEntry R:009", "Log.txt")


        DebugPrint("OrderEntry R:010", "Log.txt")
        ele = d.all.item("chumnSuryu")
        ' The quantity is sent without a sign. Str(100) gives " 100" with a leading blank for the
        ' sign, and Trim removes it. For example, aNum -100 sends "100".
        ele.value = Trim(Str(Math.Abs(aNum)))

        ' Item 0, 1 or 2 of the exeJuknKbn radio group selects limit, market or stop entry. Market
        ' types (成行, 寄成, 引成) use item 1 and set the session condition in selectB. Limit types use
        ' item 0, selectA and the price in limitorderA. 指成 and 不成 both send FUNARI. Any other
        ' label from Conv執行条件 returns 0 with 不正な執行.
        Select Case a執行
            Case "成行"
                DebugPrint("OrderEntry R:011", "Log.txt")
                ele = d.getElementsByName("exeJuknKbn").item(1)
                ele.click()
                choice_element = d.getElementById("selectB")
                choice_element.value = "TSUUJOU"
            Case "寄成"
                DebugPrint("OrderEntry R:012", "Log.txt")
                ele = d.getElementsByName("exeJuknKbn").item(1)
                ele.click()

                choice_element = d.getElementById("selectB")
                choice_element.value = "YORINARI"
            Case "引成"
                DebugPrint("OrderEntry R:013", "Log.txt")
                ele = d.getElementsByName("exeJuknKbn").item(1)
                ele.click()

                choice_element = d.getElementById("selectB")
                choice_element.value = "HIKENARI"
            Case "指値"
                DebugPrint("OrderEntry R:014", "Log.txt")
                ele = d.getElementsByName("exeJuknKbn").item(0)
                ele.click()

                choice_element = d.getElementById("selectA")
                choice_element.value = "TSUUJOU"

                ele = d.getElementById("limitorderA")
                ele.value = Trim(Str(aValue))

            Case "寄指"
                DebugPrint("OrderEntry R:015", "Log.txt")
                ele = d.getElementsByName("exeJuknKbn").item(0)
                ele.click()

                choice_element = d.getElementById("selectA")
                choice_element.value = "YORISASHI"

                ele = d.getElementById("limitorderA")
                ele.value = Trim(Str(aValue))

            Case "引指"
                DebugPrint("OrderEntry R:016", "Log.txt")
                ele = d.getElementsByName("exeJuknKbn").item(0)
                ele.click()

                choice_element = d.getElementById("selectA")
                choice_element.value = "HIKESASHI"

                ele = d.getElementById("limitorderA")
                ele.value = Trim(Str(aValue))

            Case "不成"
                DebugPrint("OrderEntry R:017", "Log.txt")
                ele = d.getElementsByName("exeJuknKbn").item(0)
                ele.click()

                choice_element = d.getElementById("selectA")
                choice_element.value = "FUNARI"

                ele = d.getElementById("limitorderA")
                ele.value = Trim(Str(aValue))

            Case "指成"
                DebugPrint("OrderEntry R:018", "Log.txt")
                ele = d.getElementsByName("exeJuknKbn").item(0)
                ele.click()

                choice_element = d.getElementById("selectA")
                choice_element.value = "FUNARI"

                ele = d.getElementById("limitorderA")
                ele.value = Trim(Str(aValue))

            ' Stop orders put the trigger price aValue in limitorderC. The trigger direction is
            ' item 0 of trgHtdJuknKbn when aNum > 0 and item 1 otherwise, so zero uses item 1.
            Case "逆指", "逆指引成", "逆指引指", "逆指不成"

                DebugPrint("OrderEntry R:019", "Log.txt")
                ele = d.getElementsByName("exeJuknKbn").item(2)
                ele.click()

                ele = d.getElementById("limitorderC")
                ele.value = Trim(Str(aValue))

                If aNum > 0 Then
                    ele = d.getElementsByName("trgHtdJuknKbn").item(0)
                    ele.click()
                Else
                    ele = d.getElementsByName("trgHtdJuknKbn").item(1)
                    ele.click()
                End If

                ' This chooses the action after the trigger fires. Plain 逆指 with a nonzero
                ' a逆指値発動後指値 becomes a limit at that price (item 0 and limitorderF), and a zero
                ' value becomes a market order (item 1). 逆指引成 uses item 1 with selectG HIKENARI.
                ' 逆指引指 and 逆指不成 use item 0, a selectF condition and the limitorderF price.
                If a執行 = "逆指" Then
                    If a逆指値発動後指値 <> 0 Then
                        ele = d.getElementsByName("tkshExeJuknKbn").item(0)
                        ele.click()

                        ele = d.getElementById("limitorderF")
                        ele.value = Trim(Str(a逆指値発動後指値))
                    Else
                        ele = d.getElementsByName("tkshExeJuknKbn").item(1)
                        ele.click()
                    End If
                ElseIf a執行 = "逆指引成" Then
                    ele = d.getElementsByName("tkshExeJuknKbn").item(1)
                    ele.click()

                    choice_element = d.getElementById("selectG")
                    choice_element.value = "HIKENARI"

                ElseIf a執行 = "逆指引指" Then
                    ele = d.getElementsByName("tkshExeJuknKbn").item(0)
                    ele.click()

                    choice_element = d.getElementById("selectF")
                    choice_element.value = "HIKESASHI"

                    ele = d.getElementById("limitorderF")
                    ele.value = Trim(Str(a逆指値発動後指値))

                ElseIf a執行 = "逆指不成" Then
                    ele = d.getElementsByName("tkshExeJuknKbn").item(0)
                    ele.click()

                    choice_element = d.getElementById("selectF")
                    choice_element.value = "FUNARI"

                    ele = d.getElementById("limitorderF")
                    ele.value = Trim(Str(a逆指値発動後指値))
                End If
            Case Else
                DebugPrint("OrderEntry R:020", "Log.txt")
                OrderEntry = 0
                out状態 = "失敗(不正な執行)"
                GoTo exit_order
        End Select


        ' Expiry is set only when a注文期限 is not empty. The period radio and the date list are used
        ' only for 指値 and 逆指. Other execution types are forced to TOUJITSU even when a date was
        ' given. An e1 of 1 from SelectItem returns 0 with 期間指定エラー.
        If a注文期限 <> "" Then
            If a執行 = "指値" Or a執行 = "逆指" Then
                RadioClick(d, "chumnKknEigyuYmdKbn", "KIKAN", e1)

                SelectItem(d, "chumnKknEigyuYmd", a注文期限, e1)
                If e1 = 1 Then
                    OrderEntry = 0
                    out状態 = "失敗(期間指定エラー)"
                    GoTo exit_order
                End If
            Else
                RadioClick(d, "chumnKknEigyuYmdKbn", "TOUJITSU", e1)

            End If
        End If

        ' For 特定, an e1 of 1 from RadioClick returns 0. For 一般, the RadioClick result is ignored.
        ' Any other value leaves the account choice the page loaded with.
        If a口座 = "特定" Then
            RadioClick(d, "tktiazkrKbn", "TOKUTEI", e1)
            If e1 = 1 Then
                '指定口座ない 
                DebugPrint("OrderEntry R:020", "Log.txt")
                OrderEntry = 0
                out状態 = "失敗(口座指定エラー)"
                GoTo exit_order
            End If
        ElseIf a口座 = "一般" Then
            RadioClick(d, "tktiazkrKbn", "IPPAN", e1)
        End If

        ' Only 無期限 touches the margin-type radio and selects IPPAN. Other kinds keep the default
        ' that the page loaded with.
        If a取引区分 = "無期限" Then
            RadioClick(d, "ippnSidSnyuKbn", "IPPAN", e1)
        End If

        ' The checkbox is clicked rather than set, so its final state depends on how the form
        ' loads.
        ele = d.getElementById("insiderKknnFlg")
        ele.click()

        DebugPrint("OrderEntry R:021", "Log.txt")
        ele = d.all.item("buttonConfirm")
        ele.click()

        If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
            OrderEntry = -2
            out状態 = "失敗(IE TimeOut)"
            Return OrderEntry
        End If
        System.Threading.Thread.Sleep(m_option_sleep)
        If IsNothing(ObjIE_okasan.Document) Then
            out状態 = "失敗(接続エラー)"
            OrderEntry = -2
            Excelを手前に設定()
            DebugMsgBox("エラーが発生しました。接続リセットをお試しください", 16 + 262144)
            GoTo exit_order
        End If

        ' The prompt asking for the trading password marks a valid confirm page, and that alone
        ' yields 1. Otherwise the known error texts are checked in order and the first match
        ' decides the code. Out of hours returns -2, trading restriction returns 0, a bad lot unit
        ' returns -1, price errors keep the earlier 0, and insufficient margin or funds returns -2
        ' when m_option_余力不足時中断 is set and -1 otherwise. No match returns 0 with 発注条件指定エラー.
        If InStr(d.body.innerHTML, "取引パスワード」を入力し「注文発注」ボタンを押してください", CompareMethod.Text) <> 0 Then
            DebugPrint("OrderEntry R:022", "Log.txt")
            OrderEntry = 1 '注文確認も成功
            out状態 = "成功"
        Else
            OrderEntry = 0
            e1 = InStr(d.body.innerHTML, "指定された取引はただいま受付時間外のため、お取扱いできません。", CompareMethod.Text)
            ' The Integer from InStr converts to Boolean, so any nonzero position counts as a
            ' match.
            If e1 Then
                OrderEntry = -2
                out状態 = "失敗(受付時間外)"
                GoTo exit_order
            End If

            OrderEntry = 0
            e1 = InStr(d.body.innerHTML, "該当の取引は規制されています", CompareMethod.Text)
            If e1 Then
                DebugPrint("OrderEntry R:023", "Log.txt")
                OrderEntry = 0
                out状態 = "失敗(取引規制)"
                GoTo exit_order
            End If

            OrderEntry = 0
            e1 = InStr(d.body.innerHTML, "株数は売買単位で入力してください。", CompareMethod.Text)
            If e1 Then
                DebugPrint("OrderEntry R:024", "Log.txt")
                OrderEntry = -1
                out状態 = "失敗(売買単位不正)"
                GoTo exit_order
            End If
            e1 = InStr(d.body.innerHTML, "注文単価を入力してください", CompareMethod.Text)
            If e1 Then
                DebugPrint("OrderEntry R:025", "Log.txt")
                out状態 = "失敗(注文単価の指定なし)"
                GoTo exit_order
            End If

            e1 = InStr(d.body.innerHTML, "単価は制限値幅の範囲内で入力してください", CompareMethod.Text)
            If e1 Then
                DebugPrint("OrderEntry R:025", "Log.txt")
                out状態 = "失敗(値幅制限エラー)"
                GoTo exit_order
            End If


            e1 = InStr(d.body.innerHTML, "価格は呼値単位で入力してください", CompareMethod.Text)
            If e1 Then
                DebugPrint("OrderEntry R:026", "Log.txt")
                out状態 = "失敗(呼値エラー)"
                GoTo exit_order
            End If

            e1 = InStr(d.body.innerHTML, "保証金が不足しています", CompareMethod.Text)
            If e1 Then
                DebugPrint("OrderEntry R:027", "Log.txt")
                If m_option_余力不足時中断 Then
                    OrderEntry = -2
                Else
                    OrderEntry = -1
                End If
                out状態 = "失敗(保証金不足)"
                GoTo exit_order

            End If
            e1 = InStr(d.body.innerHTML, "買付余力が不足しています", CompareMethod.Text)
            If e1 Then
                DebugPrint("OrderEntry R:028", "Log.txt")
                If m_option_余力不足時中断 Then
                    OrderEntry = -2
                Else
                    OrderEntry = -1
                End If
                out状態 = "失敗(余力不足)"
                GoTo exit_order

            End If
            e1 = InStr(d.body.innerHTML, "この銘柄のお取引は制限されています", CompareMethod.Text)
            If e1 Then
                DebugPrint("OrderEntry R:029", "Log.txt")
                out状態 = "失敗(信用制限)"
                GoTo exit_order
            End If
            DebugPrint("OrderEntry R:030", "Log.txt")
            out状態 = "失敗(発注条件指定エラー)"
            GoTo exit_order
        End If

        ' Outside test mode, m_pin is typed as the trading password and the order is accepted. The
        ' receipt message then gives 1, and its absence gives 0 with 失敗(0005). In test mode the
        ' order stops at the confirm page and still returns 1 with テスト成功.
        If Not (m_option_Testmode) Then
            DebugPrint("OrderEntry R:031", "Log.txt")
            ele = d.all.item("trhkPswd")
            ele.value = m_pin

            ele = d.all.item("buttonAccept")
            ele.click()
            If IE_CompleteM(ObjIE_okasan, "", 100, 10) = 1 Then
                OrderEntry = -2
                out状態 = "失敗(IE TimeOut)"
                Return OrderEntry
            End If
            System.Threading.Thread.Sleep(m_option_sleep)
            DebugPrint("OrderEntry R:032", "Log.txt")

            e1 = InStr(d.body.innerHTML, "下記の内容で、ご注文を受け付けました", CompareMethod.Text)
            If e1 <> 0 And Not (IsDBNull(e1)) Then
                DebugPrint("OrderEntry R:034", "Log.txt")
                OrderEntry = 1
                out状態 = "成功"
            Else
                DebugPrint("OrderEntry R:035", "Log.txt")
                OrderEntry = 0
                out状態 = "失敗(0005)"
            End If
        Else
            DebugPrint("OrderEntry R:036", "Log.txt")
            OrderEntry = 1 '注文確認も成功
            out状態 = "テスト成功"
            System.Threading.Thread.Sleep(m_option_sleep)
        End If
' Normal paths, successful or not, end here to put the browser back on the search page and reset
' the two result URLs. A timeout on this final navigation replaces any earlier result with -2.
exit_order:

        DebugPrint("OrderEntry R:037", "Log.txt")
        ObjIE_okasan.Navigate("https://trading.okasan-online.co.jp/web/trdStkActSchInitAction.do", 4)
        If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
            OrderEntry = -2
            out状態 = "失敗(IE TimeOut)"
            Return OrderEntry
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        m_Shinyou_Url = "https://trading.okasan-online.co.jp/web/trdStkOdrLstAction.do"
        m_Genbutsu_Url = "https://trading.okasan-online.co.jp/web/trdStkOdrLstAction.do"
        DebugPrint("OrderEntry R:038", "Log.txt")

        Return OrderEntry
' An unexpected runtime error goes to PutErrorMessage, which fills out状態 through its ByRef
' argument, and the method returns -2 without closing the browser.
err1:

        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name,
                                 last_message(), Err.Description, out状態)

        OrderEntry = -2
        Return OrderEntry
    End Function

    '現物売 & 信用新規返済買 & 信用新規返済売
    Public Function OrderExit( _
        aCode As String, aMarket As String, aNum As Integer, a執行 As String, aValue As Double, _
        a取引区分 As String, a逆指値発動後指値 As Double, a注文期限 As String, ByRef out状態 As String) As Integer

        ' Closes positions: a cash sell, or a margin repayment in which aNum > 0 opens the
        ' buy-back form (ttBibiKbn=URI) and aNum <= 0 opens the sell form (KAI). Instead of
        ' searching, it loads the input page by URL with the code and the Tokyo market. 制度 sends
        ' SEIDO, 無期限 sends IPPAN, and any other kind returns -1. The quantity is spread over the
        ' listed positions, the same execution, expiry and confirm logic as OrderEntry follows,
        ' and exit_order returns to the general top page.
        Dim d As MSHTML.HTMLDocument
        Dim kubun_str As String

        Dim kanousuu As Integer
        Dim maxsuu As Integer
        Dim ele As MSHTML.HTMLInputElement
        Dim mysuu As Integer
        Dim e1 As Integer
        Dim i As Integer

        Dim choice_element As MSHTML.HTMLSelectElement
        Dim error_message As Integer

        On Error GoTo err1

        DebugPrint(Me.GetType().FullName, "Log.txt")
        timeout_flag = 0
        DebugPrint("OrderExit R:000", "Log.txt")
        On Error Resume Next
        d = ObjIE_okasan.Document
        If InStr(d.url, "okasan-online", CompareMethod.Text) = 0 Then
            Logout()
        End If
        On Error GoTo 0
        On Error GoTo err1
        If ObjIE_okasan Is Nothing Or IsDBNull(ObjIE_okasan) Then
            Logout()
            If Not Login() Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", 16 + 262144)
                    out状態 = "ログインエラー"
                Else
                    out状態 = "失敗(IE TimeOut)"
                End If
                OrderExit = -2
                GoTo exit_order
            End If
        End If

        d = ObjIE_okasan.Document

        DebugPrint("OrderExit R:002", "Log.txt")
        aMarket = ConvMarketCode(aMarket)
        ' The same market rule as OrderEntry applies: after conversion only "t", "q" or an empty
        ' code passes.
        If aMarket <> "t" And aMarket <> "q" And aMarket <> "" Then
            DebugPrint("OrderExit R:003", "Log.txt")
            OrderExit = -1
            Excelを手前に設定()
            out状態 = "失敗(東証以外は扱っていません)"
            GoTo exit_order
        End If

        a取引区分 = Conv取引区分(a取引区分)
        a執行 = Conv執行条件(a執行, True)
        If IsNothing(aValue) Or IsDBNull(aValue) Then aValue = 0


        DebugPrint("OrderExit R:004", "Log.txt")
        ObjIE_okasan.Navigate("https://trading.okasan-online.co.jp/web/trdStkActSchInitAction.do", 4)
        If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
            OrderExit = -2
            out状態 = "失敗(IE TimeOut)"
            Return OrderExit
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        DebugPrint("OrderExit R:005", "Log.txt")
        If a取引区分 = "現物" Then

            ' The stock code goes straight into the query string, so the input page opens already
            ' tied to that stock and its existing holding.
            ObjIE_okasan.Navigate("https://trading.okasan-online.co.jp/web/trdStkActSelInputAction.do?migrCd=" & aCode & "&trhkSjuKbn=TOKYO", 4)
            If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
                OrderExit = -2
                out状態 = "失敗(IE TimeOut)"
                Return OrderExit
            End If
            System.Threading.Thread.Sleep(m_option_sleep)

        ElseIf a取引区分 = "制度" Then

            If aNum > 0 Then

                ObjIE_okasan.Navigate("https://trading.okasan-online.co.jp/web/trdStkRpyBuyInputAction.do?migrCd=" & aCode & "&trhkSjuKbn=TOKYO&ttBibiKbn=URI&ippnSidSnyuKbn=SEIDO", 4)
            Else
                ObjIE_okasan.Navigate("https://trading.okasan-online.co.jp/web/trdStkRpySelInputAction.do?migrCd=" & aCode & "&trhkSjuKbn=TOKYO&ttBibiKbn=KAI&ippnSidSnyuKbn=SEIDO", 4)
            End If
            If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
                OrderExit = -2
                out状態 = "失敗(IE TimeOut)"
                Return OrderExit
            End If
            System.Threading.Thread.Sleep(m_option_sleep)

        ElseIf a取引区分 = "無期限" Then

            If aNum > 0 Then
                ObjIE_okasan.Navigate("https://trading.okasan-online.co.jp/web/trdStkRpyBuyInputAction.do?migrCd=" & aCode & "&trhkSjuKbn=TOKYO&ttBibiKbn=URI&ippnSidSnyuKbn=IPPAN", 4)
            Else
                ObjIE_okasan.Navigate("https://trading.okasan-online.co.jp/web/trdStkRpySelInputAction.do?migrCd=" & aCode & "&trhkSjuKbn=TOKYO&ttBibiKbn=KAI&ippnSidSnyuKbn=IPPAN", 4)
            End If
            If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
                OrderExit = -2
                out状態 = "失敗(IE TimeOut)"
                Return OrderExit
            End If
            System.Threading.Thread.Sleep(m_option_sleep)
        Else
            OrderExit = -1
            out状態 = "失敗(取引区分エラー)"
            GoTo exit_order
        End If

        DebugPrint("OrderExit R:006", "Log.txt")
        If IsNothing(ObjIE_okasan.Document) Then
            out状態 = "失敗(接続エラー)"
            OrderExit = -2
            Excelを手前に設定()
            DebugMsgBox("エラーが発生しました。接続リセットをお試しください", 16 + 262144)
            GoTo exit_order
        End If

        DebugPrint("OrderExit R:007", "Log.txt")
        ' This is the heading expected on the exit form. If it is missing, the method returns -1,
        ' with 該当するデータはありません when the site says nothing matches and 銘柄指定エラー otherwise.
        If a取引区分 = "現物" Then
            kubun_str = "現物売注文"

        ElseIf aNum >= 0 Then
            kubun_str = "信用返済買注文"

        Else
            kubun_str = "信用返済売注文"

        End If

        Dim kubun_pos = InStr(d.body.innerHTML, kubun_str, CompareMethod.Text)

        If kubun_pos <> 0 Then

        Else

            'エラーだったら
            DebugPrint("OrderExit R:008", "Log.txt")
            If InStr(d.body.innerHTML, "選択された条件に該当するデータはありません", CompareMethod.Text) <> 0 Then
                out状態 = "失敗(選択された条件に該当するデータはありません)"

            Else

                DebugPrint("OrderExit R:009", "Log.txt")
                out状態 = "失敗(銘柄指定エラー)"
            End If
            OrderExit = -1
            GoTo exit_order
        End If

        DebugPrint("OrderExit R:010", "Log.txt")

        DebugPrint("OrderExit R:011", "Log.txt")
        If a取引区分 = "現物" Then
            ' A cash sell with no holding of the stock returns 0 before any field is touched.
            If InStr(d.body.innerHTML, "指定された銘柄の現物預りがないため、お取引できません。(", CompareMethod.Text) <> 0 Then
                out状態 = "失敗(保有銘柄無し)"
                OrderExit = 0
                GoTo exit_order
            End If

            ' Quotes are removed from the HTML so that both id="inputA1" and id=inputA1 match.
            ' When that field exists it takes the quantity; otherwise ippnChumnSuryu does.
            If InStr(Replace(d.body.innerHTML, """", ""), "=inputA1", CompareMethod.Text) > 0 Then
                ele = d.all.item("inputA1")
                ele.value = Trim(Str(Math.Abs(aNum)))
            Else
                ele = d.all.item("ippnChumnSuryu")
                ele.value = Trim(Str(Math.Abs(aNum)))
            End If
        Else

            '件数チェック
            maxsuu = FindKaisu(d.body.innerHTML, "chumnSuryuList")
            ' FindKaisu's count of chumnSuryuList in the page serves as the number of position
            ' rows. A count of zero, or the text saying there are no positions, returns 0.
            If maxsuu = 0 Or InStr(d.body.innerHTML, "該当銘柄の建玉はありません", CompareMethod.Text) <> 0 Then
                out状態 = "失敗(建玉無し)"
                OrderExit = 0
                GoTo exit_order
            End If
            ' With several positions, the quantity is spread in page order, capped by each row's
            ' available amount read from elements max1, max2 and so on. For example, aNum -500
            ' with rows offering 300 and 400 puts 300 in the first row and 200 in the second, then
            ' stops. When all rows together hold less than requested, each row gets its full
            ' amount and the remainder is dropped.
            If maxsuu > 1 Then
                mysuu = Math.Abs(aNum)
                For i = 0 To maxsuu - 1
                    ' & binds more loosely than +, so the id is "max" & (i + 1): max1 for i = 0.
                    ' The innerText converts to Integer implicitly, so text that is not a number
                    ' raises an error and goes to err1.
                    kanousuu = d.getElementById("max" & i + 1).innerText

                    If kanousuu >= mysuu Then
                        ele = d.getElementsByName("chumnSuryuList").item(i)
                        ele.value = Str(mysuu)
                        Exit For
                    Else

                        ele = d.getElementsByName("chumnSuryuList").item(i)
                        ele.value = Str(kanousuu)
                        mysuu = mysuu - kanousuu
                    End If
                Next
            Else
                ' With a single position the whole absolute quantity goes into the one field.
                ele = d.all.item("chumnSuryuList")
                ele.value = Trim(Str(Math.Abs(aNum)))
            End If
        End If


        Select Case a執行
            Case "成行"
                DebugPrint("OrderExit R:011", "Log.txt")
                ele = d.getElementsByName("exeJuknKbn").item(1)
                ele.click()

                choice_element = d.getElementById("selectB")
                choice_element.value = "TSUUJOU"
            Case "寄成"
                DebugPrint("OrderExit R:012", "Log.txt")
                ele = d.getElementsByName("exeJuknKbn").item(1)
                ele.click()

                choice_element = d.getElementById("selectB")
                choice_element.value = "YORINARI"
            Case "引成"
                DebugPrint("OrderExit R:013", "Log.txt")
                ele = d.getElementsByName("exeJuknKbn").item(1)
                ele.click()

                choice_element = d.getElementById("selectB")
                choice_element.value = "HIKENARI"
            Case "指値"
                DebugPrint("OrderExit R:014", "Log.txt")
                ele = d.getElementsByName("exeJuknKbn").item(0)
                ele.click()

                choice_element = d.getElementById("selectA")
                choice_element.value = "TSUUJOU"

                ele = d.getElementById("limitorderA")
                ele.value = Trim(Str(aValue))
            Case "寄指"
                DebugPrint("OrderExit R:015", "Log.txt")
                ele = d.getElementsByName("exeJuknKbn").item(0)
                ele.click()

                choice_element = d.getElementById("selectA")
                choice_element.value = "YORISASHI"

                ele = d.getElementById("limitorderA")
                ele.value = Trim(Str(aValue))
            Case "引指"
                DebugPrint("OrderExit R:016", "Log.txt")
                ele = d.getElementsByName("exeJuknKbn").item(0)
                ele.click()

                choice_element = d.getElementById("selectA")
                choice_element.value = "HIKESASHI"

                ele = d.getElementById("limitorderA")
                ele.value = Trim(Str(aValue))
            Case "不成"
                DebugPrint("OrderExit R:017", "Log.txt")
                ele = d.getElementsByName("exeJuknKbn").item(0)
                ele.click()

                choice_element = d.getElementById("selectA")
                choice_element.value = "FUNARI"

                ele = d.getElementById("limitorderA")
                ele.value = Trim(Str(aValue))
            Case "指成"
                DebugPrint("OrderExit R:018", "Log.txt")
                ele = d.getElementsByName("exeJuknKbn").item(0)
                ele.click()

                choice_element = d.getElementById("selectA")
                choice_element.value = "FUNARI"

                ele = d.getElementById("limitorderA")
                ele.value = Trim(Str(aValue))
            ' Stop orders use the same trigger and post-trigger rules as in OrderEntry: aNum > 0
            ' picks trigger item 0, and a zero follow-up price on plain 逆指 means market.
            Case "逆指", "逆指引成", "逆指引指", "逆指不成"
                DebugPrint("OrderExit R:019", "Log.txt")
                ele = d.getElementsByName("exeJuknKbn").item(2)
                ele.click()

                ele = d.getElementById("limitorderC")
                ele.value = Trim(Str(aValue))

                If aNum > 0 Then
                    ele = d.getElementsByName("trgHtdJuknKbn").item(0)
                    ele.click()
                Else
                    ele = d.getElementsByName("trgHtdJuknKbn").item(1)
                    ele.click()
                End If

                If a執行 = "逆指" Then
                    If a逆指値発動後指値 <> 0 Then
                        ele = d.getElementsByName("tkshExeJuknKbn").item(0)
                        ele.click()

                        ele = d.getElementById("limitorderF")
                        ele.value = Trim(Str(a逆指値発動後指値))
                    Else
                        ele = d.getElementsByName("tkshExeJuknKbn").item(1)
                        ele.click()
                    End If
                ElseIf a執行 = "逆指引成" Then
                    ele = d.getElementsByName("tkshExeJuknKbn").item(1)
                    ele.click()

                    choice_element = d.getElementById("selectG")
                    choice_element.value = "HIKENARI"
                ElseIf a執行 = "逆指引指" Then
                    ele = d.getElementsByName("tkshExeJuknKbn").item(0)
                    ele.click()

                    choice_element = d.getElementById("selectF")
                    choice_element.value = "HIKESASHI"

                    ele = d.getElementById("limitorderF")
                    ele.value = Trim(Str(a逆指値発動後指値))
                ElseIf a執行 = "逆指不成" Then
                    ele = d.getElementsByName("tkshExeJuknKbn").item(0)
                    ele.click()

                    choice_element = d.getElementById("selectF")
                    choice_element.value = "FUNARI"

                    ele = d.getElementById("limitorderF")
                    ele.value = Trim(Str(a逆指値発動後指値))

                End If
            Case Else
                DebugPrint("OrderExit R:020", "Log.txt")
                OrderExit = 0
                out状態 = "失敗(不正な執行)"
                GoTo exit_order
        End Select

        DebugPrint("OrderExit R:0201 a執行=" & a執行 & " 注文期限=" & a注文期限, "Log.txt")
        ' The order here differs from OrderEntry: the date is chosen before the KIKAN radio, and
        ' only the date result can abort with 0. The e1 from RadioClick is only logged.
        If a注文期限 <> "" Then
            DebugPrint("OrderExit R:0202", "Log.txt")
            If a執行 = "指値" Or a執行 = "逆指" Then
                SelectItem(d, "chumnKknEigyuYmd", a注文期限, e1)

                choice_element = d.getElementsByName("chumnKknEigyuYmd").item(0)
                DebugPrint("select_element" & choice_element.outerHTML, "Log.txt")

                If e1 = 1 Then

                    OrderExit = 0
                    out状態 = "失敗(期間指定エラー)"

                    GoTo exit_order
                End If
                RadioClick(d, "chumnKknEigyuYmdKbn", "KIKAN", e1)
                DebugPrint("OrderExit R:0203 err=" & e1, "Log.txt")
            Else
                RadioClick(d, "chumnKknEigyuYmdKbn", "TOUJITSU", e1)
                DebugPrint("OrderExit R:0204err=" & e1, "Log.txt")
            End If
        End If

        DebugPrint("OrderExit R:0204", "Log.txt")
        ele = d.getElementById("insiderKknnFlg")
        ele.click()

        ele = d.all.item("buttonConfirm")
        ele.click()

        If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
            OrderExit = -2
            out状態 = "失敗(IE TimeOut)"
            Return OrderExit
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        If IsNothing(ObjIE_okasan.Document) Then
            out状態 = "失敗(接続エラー)"
            OrderExit = -2
            Excelを手前に設定()
            DebugMsgBox("エラーが発生しました。接続リセットをお試しください", 16 + 262144)

            GoTo exit_order
        End If

        ' The same confirm-page rule as OrderEntry applies. The error list here covers out of
        ' hours (-2), bad lot unit (-1), and price errors and no sellable holding (both left at
        ' 0). There is no check for insufficient funds.
        If InStr(d.body.innerHTML, "取引パスワード」を入力し「注文発注」ボタンを押してください", CompareMethod.Text) <> 0 Then
            DebugPrint("OrderExit R:023", "Log.txt")
            OrderExit = 1 '注文確認も成功
            out状態 = "成功"
        Else
            OrderExit = 0

            error_message = InStr(d.body.innerHTML, "指定された取引はただいま受付時間外のため、お取扱いできません。", CompareMethod.Text)
            If error_message Then
                DebugPrint("OrderExit R:024", "Log.txt")
                OrderExit = -2
                out状態 = "失敗(受付時間外)"
                GoTo exit_order
            End If

            error_message = InStr(d.body.innerHTML, "株数は売買単位で入力してください。", CompareMethod.Text)
            If error_message Then
                DebugPrint("OrderExit R:025", "Log.txt")
                OrderExit = -1
                out状態 = "失敗(売買単位不正)"
                GoTo exit_order
            End If

            error_message = InStr(d.body.innerHTML, "注文単価を入力してください", CompareMethod.Text)
            If error_message Then
                DebugPrint("OrderEntry R:025", "Log.txt")
                out状態 = "失敗(注文単価の指定なし)"
                GoTo exit_order
            End If

            error_message = InStr(d.body.innerHTML, "単価は制限値幅の範囲内で入力してください", CompareMethod.Text)
            If error_message Then
                DebugPrint("OrderExit R:026", "Log.txt")
                out状態 = "失敗(値幅制限エラー)"
                GoTo exit_order
            End If

            error_message = InStr(d.body.innerHTML, "価格は呼値単位で入力してください", CompareMethod.Text)
            If error_message Then
                DebugPrint("OrderExit R:027", "Log.txt")
                out状態 = "失敗(呼値エラー)"
                GoTo exit_order
            End If

            error_message = InStr(d.body.innerHTML, "指定された銘柄の売却可能な現物預りがありません", CompareMethod.Text)
            If error_message Then
                out状態 = "失敗(売却可能な現物無し)"
                GoTo exit_order
            End If

            DebugPrint("OrderExit R:028", "Log.txt")
            out状態 = "失敗(発注条件指定エラー)"
            GoTo exit_order
        End If
        ' In live mode the result depends only on the receipt message; the 成功 assigned first is
        ' overwritten by either branch.
        If Not (m_option_Testmode) Then
            DebugPrint("OrderExit R:029", "Log.txt")
            ele = d.all.item("trhkPswd")
            ele.value = m_pin

            ele = d.all.item("buttonAccept")
            ele.click()

            If IE_CompleteM(ObjIE_okasan, "", 100, 10) = 1 Then
                OrderExit = -2
                out状態 = "失敗(IE TimeOut)"
                Return OrderExit
            End If
            System.Threading.Thread.Sleep(m_option_sleep)
            DebugPrint("OrderExit R:030", "Log.txt")
            out状態 = "成功"

            error_message = InStr(d.body.innerHTML, "下記の内容で、ご注文を受け付けました", CompareMethod.Text)
            If error_message <> 0 And Not (IsDBNull(error_message)) Then
                DebugPrint("OrderExit R:031", "Log.txt")
                OrderExit = 1
                out状態 = "成功"
            Else
                DebugPrint("OrderExit R:032", "Log.txt")
                OrderExit = 0
                out状態 = "失敗(0005)"
            End If
        Else
            DebugPrint("OrderExit R:033", "Log.txt")
            OrderExit = 1
            out状態 = "テスト成功"
            System.Threading.Thread.Sleep(m_option_sleep)

        End If
' Normal paths end on the general top page rather than the search page. A timeout here still
' replaces the result with -2.
exit_order:

        DebugPrint("OrderExit R:034", "Log.txt")
        ObjIE_okasan.Navigate("https://trading.okasan-online.co.jp/web/cmnGenInvTopAction.do", 4)
        If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
            OrderExit = -2
            out状態 = "失敗(IE TimeOut)"
            Return OrderExit
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        m_Shinyou_Url = "https://trading.okasan-online.co.jp/web/trdStkOdrLstAction.do"
        m_Genbutsu_Url = "https://trading.okasan-online.co.jp/web/trdStkOdrLstAction.do"
        DebugPrint("OrderExit R:035", "Log.txt")

        Return OrderExit
err1:

        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name,
                                 last_message(), Err.Description, out状態)

        OrderExit = -2
        Return OrderExit
    End Function

    ''' <summary>
    ''' Builds the position list from the asset summary page in two passes: the first collects cash
    ''' stock rows, the second appends margin rows. Both walk d.all in document order as a small
    ''' state machine. An h4 heading switches the section through kind, and the 評価合計 header or the
    ''' 投資信託 heading ends the scan. Rows are stored from index 1 in tmp_list1: code in column 1,
    ''' margin date in 2, name in 3, quantity in 4, kind in 5 and side in 6. editlist turns them
    ''' into the returned text. An error closes the browser and returns an empty string.
    ''' </summary>
    Public Function GetPositionList(ByRef OUT状態 As String) As String

        Dim d As MSHTML.HTMLDocument
        Dim i As Integer '建玉数
        Dim k As Integer
        Dim kind As Integer
        Dim a As MSHTML.IHTMLElement
        Dim point As Integer
        Dim td As Integer
        Dim tr_ele As String
        Dim result As Integer

        Dim tmp_list1(1000, 7) As String
        On Error GoTo err2
        DebugPrint(Me.GetType().FullName, "Log.txt")
        OUT状態 = ""
        timeout_flag = 0
        DebugPrint("GetPositionList R:000", "Log.txt")
        GetPositionList = ""


        On Error Resume Next
        d = ObjIE_okasan.Document
        ' This check looks for "okasan" in the URL rather than the longer site name used by the
        ' other methods; a mismatch forces a fresh login below.
        If InStr(d.url, "okasan", CompareMethod.Text) = 0 Then
            Logout()
        End If
        On Error GoTo 0
        On Error GoTo err2

        If ObjIE_okasan Is Nothing Or IsDBNull(ObjIE_okasan) Then
            Logout()
            If Not Login() Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", 16 + 262144)
                    OUT状態 = "失敗(ログインエラー)"
                    Return ""
                Else
                    GetPositionList = ""
                    OUT状態 = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If
        End If

        DebugPrint("GetPositionList R:001", "Log.txt")
        i = 0
        point = 0

        ObjIE_okasan.Navigate("https://trading.okasan-online.co.jp/web/astAdpAdpLstSummaryAction.do", 4)
        If IE_CompleteM(ObjIE_okasan, "", 10, 10) > 0 Then
            GetPositionList = ""
            OUT状態 = "失敗(IE TimeOut)"
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)
        d = ObjIE_okasan.Document

        DebugPrint("GetPositionList R:002", "Log.txt")
        kind = 0
        ' point counts tr elements since the last h4, and td counts cells since the last row that
        ' opened a position. i holds the number of position rows found so far.
        For k = 0 To d.all.length - 1
            a = d.all.item(k)

            If LCase(a.tagName) = "h4" Then
                If a.innerText = "株式" Then
                    kind = 1
                ElseIf a.innerText = "株式(特定預り)" Then
                    kind = 1
                End If
                If (a.innerText = "投資信託") Then
                    Exit For
                End If
                point = 0 'テーブル内にポイントを移動する
            End If
            ' kind 1 covers both the ordinary and the 特定 cash stock headings, so both tables feed
            ' the same list.
            If kind = 1 Then
                If LCase(a.tagName) = "th" Then
                    If a.innerText = "評価合計" Then
                        kind = 0
                        ' Reaching the totals header reduces i by one, so the row last counted
                        ' before it is left out of the result.
                        i = i - 1
                        Exit For
                    End If
                End If

                If LCase(a.tagName) = "p" Then
                    If InStr(a.innerText, "現在お客様の株式預りはありません", CompareMethod.Text) <> 0 Then
                        kind = 0
                        Exit For
                    End If
                End If

                If LCase(a.tagName) = "tr" Then
                    point = point + 1
                    ' This is point mod 3 = 2: rows 2, 5, 8 and so on after each heading start a
                    ' new position. For example, point 5 gives 5 - 3*1 = 2, so a new record opens,
                    ' while point 4 gives 1 and adds no record.
                    If point - 3 * Int(point / 3) = 2 Then
                        i = i + 1
                        td = 0
                    End If
                End If

                If LCase(a.tagName) = "td" Then
                    tr_ele = a.innerText
                    td = td + 1
                    If td = 1 Then
                        ' The first cell holds the code in its first four characters. Mid(s, 7,
                        ' Len - 7) takes the name from character 7 and drops the final character;
                        ' a 13-character cell gives characters 7 to 12.
                        tmp_list1(i, 3) = Mid(tr_ele, 7, Len(tr_ele) - 7)
                        tmp_list1(i, 1) = Left(tr_ele, 4)
                        tmp_list1(i, 5) = "現物"
                        tmp_list1(i, 6) = "買建"
                        tmp_list1(i, 7) = ""
                    End If

                    If td = 2 Then
                        result = InStr(tr_ele, "(", CompareMethod.Text)
                        If result > 0 Then
                            ' The quantity is cut two characters before "(", which also drops the
                            ' separator before it. For example, "1,000 (x)" has "(" at position 7,
                            ' and Left(s, 5) gives "1,000".
                            tr_ele = Left(tr_ele, result - 2)
                        End If
                        tmp_list1(i, 4) = Trim(tr_ele)
                    End If

                End If

            End If
        Next k

        DebugPrint("GetPositionList R:0021", "Log.txt")

        ' i carries over from the first pass, so margin rows are appended after the cash rows.
        ' point restarts at each h4 heading.
        ObjIE_okasan.Navigate("https://trading.okasan-online.co.jp/web/astAdpAdpLstSummaryAction.do", 4)
        If IE_CompleteM(ObjIE_okasan, "", 10, 10) > 0 Then
            GetPositionList = ""
            OUT状態 = "失敗(IE TimeOut)"
            Exit Function
        End If

        System.Threading.Thread.Sleep(m_option_sleep)
        DebugPrint("GetPositionList R:003", "Log.txt")

        kind = 0
        For k = 0 To d.all.length - 1
            a = d.all.item(k)

            If LCase(a.tagName) = "h4" Then
                If a.innerText = "株式(信用)" Then
                    kind = 2
                End If

                If (a.innerText = "投資信託") Then
                    Exit For
                End If
                point = 0 'テーブル内にポイントを移動する
            End If

            If kind = 2 Then

                If LCase(a.tagName) = "th" Then


                    If a.innerText = "評価合計" Then
                        kind = 0
                        i = i - 1
                        Exit For
                    End If
                End If

                If LCase(a.tagName) = "tr" Then
                    point = point + 1
                    If point - 3 * Int(point / 3) = 2 Then
                        i = i + 1
                        td = 0
                    End If
                End If

                If LCase(a.tagName) = "td" Then
                    tr_ele = a.innerText
                    td = td + 1
                    If td = 1 Then
                        ' Margin cells end with a two-character side label. Right(s, 2) stores it
                        ' in column 6, and Mid(s, 7, Len - 11) drops the last five characters from
                        ' the name.
                        tmp_list1(i, 3) = Mid(tr_ele, 7, Len(tr_ele) - 11)
                        tmp_list1(i, 1) = Left(tr_ele, 4)
                        tmp_list1(i, 5) = "制度"
                        tmp_list1(i, 6) = Right(tr_ele, 2)
                        tmp_list1(i, 7) = ""
                    End If


                    If td = 2 Then
                        Dim fpoint As Integer
                        ' The second margin cell keeps only its first line, which is stored in
                        ' column 2.
                        If InStr(tr_ele, vbCrLf, CompareMethod.Text) <> 0 Then
                            fpoint = InStr(tr_ele, vbCrLf, CompareMethod.Text)
                            tr_ele = Left(tr_ele, fpoint - 1)
                        End If
                        tmp_list1(i, 2) = tr_ele
                    End If

                    ' Every cell is cut at "(" before the quantity test. If cell 4 is numeric it
                    ' becomes the quantity, and td jumps to 5 so the block below writes the same
                    ' value. If cell 4 is not numeric, cell 5 supplies column 4 instead.
                    Dim ctmpstr As String = tr_ele
                    Dim kakkoNo As Integer = 0
                    kakkoNo = InStr(ctmpstr, "(", CompareMethod.Text)
                    If kakkoNo Then
                        ctmpstr = Left(ctmpstr, kakkoNo - 2)
                    End If
                    If IsNumeric(ctmpstr) And td = 4 Then
                        tmp_list1(i, 4) = ctmpstr
                        td = td + 1
                    End If

                    If td = 5 Then
                        tmp_list1(i, 4) = ctmpstr
                    End If


                End If
            End If

        Next k

        ' The final count i and the table go to editlist, whose output is the method's result.
        GetPositionList = editlist(i, tmp_list1)

        Exit Function
' On error, PutErrorMessage fills OUT状態, then the browser is quit and dropped, so the next call
' logs in again.
err2:

        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name,
                         last_message(), Err.Description, OUT状態)


        ObjIE_okasan.Quit()
        ObjIE_okasan = Nothing
        GetPositionList = ""
    End Function

    ''' <summary>
    ''' Cancels pending stock orders. aMode 0 takes all orders, 1 only those whose second row cell
    ''' starts with 現, and 2 only those starting with 信. Test mode refuses and returns False. It
    ''' first collects the href of every matching 取消 link across all pages, following 次へ until none
    ''' remains or the no-orders text appears. It then opens each link, enters m_pin and accepts.
    ''' The result is True even when nothing matched, and only timeouts, test mode and errors return
    ''' False.
    ''' </summary>
    Public Function OrderAllCancel(aMode As Integer, ByRef OUT状態 As String) As Boolean

        Dim c As Integer
        Dim d As MSHTML.HTMLDocument
        Dim a As MSHTML.HTMLAnchorElement
        Dim i As Integer
        Dim ele As MSHTML.HTMLInputElement
        Dim ele3 As MSHTML.HTMLTableRow
        Dim ele4 As MSHTML.HTMLTableCell
        Dim ff As Integer
        Dim kubun As String
        ' URLs are stored from index 1, so at most 1024 orders fit. One more would raise an error
        ' that err1 turns into False.
        Dim cancel_URL(1024) As String

        On Error GoTo err1

        DebugPrint(Me.GetType().FullName, "Log.txt")

        OUT状態 = ""
        timeout_flag = 0
        DebugPrint("OrderAllCancel R:000", "Log.txt")
        OrderAllCancel = True
        c = 0

        If m_option_Testmode Then
            Excelを手前に設定()
            DebugMsgBox("テスト中のため取り消し処理しません")
            OrderAllCancel = False
            OUT状態 = "失敗(テスト中のため取り消し処理しません)"
            Exit Function
        End If

        On Error Resume Next
        d = ObjIE_okasan.Document
        If InStr(d.url, "okasan-online", CompareMethod.Text) = 0 Then
            Logout()
        End If

        On Error GoTo err1
        If ObjIE_okasan Is Nothing Or IsDBNull(ObjIE_okasan) Then
            Logout()
            If Not Login() Then
                If timeout_flag = 0 Then

                    Excelを手前に設定()

                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", 16 + 262144)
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

        DebugPrint("OrderAllCancel R:001", "Log.txt")
        ObjIE_okasan.Navigate("https://trading.okasan-online.co.jp/web/trdStkStkLstAction.do", 4)
        If IE_CompleteM(ObjIE_okasan, "", 10, 10) > 0 Then
            OrderAllCancel = False
            OUT状態 = "失敗(IE TimeOut)"
            Return OrderAllCancel
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        d = ObjIE_okasan.Document

        Do

            If (InStr(d.body.innerHTML, "現在お客様の未約定注文はありません", CompareMethod.Text) <> 0) Then


                Exit Do
            Else

                For Each a In d.getElementsByTagName("a")
                    If a.title = "取消" Then
                        ' The link's third ancestor is used as the table row, and its second TD
                        ' supplies the first character that tells cash from margin.
                        ele3 = a.parentElement.parentElement.parentElement
                        ele4 = ele3.getElementsByTagName("TD").item(1)
                        kubun = Left(ele4.innerText, 1)
                        If aMode = 0 Or (aMode = 1 And kubun = "現") Or (aMode = 2 And kubun = "信") Then
                            c = c + 1
                            cancel_URL(c) = a.href
                        End If
                    End If
                Next
                ff = 0
                For Each a In d.getElementsByTagName("a")
                    If a.innerText = "次へ" Then
                        ff = 1
                        a.click()
                        If IE_CompleteM(ObjIE_okasan, "", 10, 10) > 0 Then
                            OrderAllCancel = False
                            OUT状態 = "失敗(IE TimeOut)"
                            Return OrderAllCancel
                        End If
                        System.Threading.Thread.Sleep(m_option_sleep)

                        Exit For
                    End If
                Next
                ' A page without a 次へ link ends paging. The 次へ click itself replaces the page, so
                ' the next pass reads the new page.
                If ff = 0 Then Exit Do
            End If
        Loop
        DebugPrint("OrderAllCancel R:002", "Log.txt")

        ' Cancellation happens only after every page has been read, so moving between pages cannot
        ' invalidate links that were already collected.
        If c > 0 Then
            For i = 1 To c
                ObjIE_okasan.Navigate(cancel_URL(i), 4)
                If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
                    OrderAllCancel = False
                    OUT状態 = "失敗(IE TimeOut)"
                    Return OrderAllCancel
                End If

                System.Threading.Thread.Sleep(m_option_sleep)

                ele = d.all.item("trhkPswd")
                ele.value = m_pin

                ele = d.all.item("buttonAccept")
                ele.click()
                If IE_CompleteM(ObjIE_okasan, "", 100, 10) = 1 Then
                    OrderAllCancel = False
                    OUT状態 = "失敗(IE TimeOut)"
                    Return OrderAllCancel
                End If
                System.Threading.Thread.Sleep(m_option_sleep)

            Next
        End If
        Excelを手前に設定()
        ' When nothing matched, the user sees a not-found message, but the result stays True.
        If c = 0 Then


            DebugMsgBox("取消し可能な注文データが見つかりませんでした。", 16 + 262144)

        Else

            DebugMsgBox("取り消し処理終了", 262144)

        End If

        Exit Function
err1:

        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name,
                         last_message(), Err.Description, OUT状態)

        OrderAllCancel = False

        Exit Function
    End Function


    ''' <summary>
    '''  現物 & 信用
    ''' </summary>
    ''' <param name="aStart"></param>
    ''' <param name="aEnd"></param>
    ''' <param name="aMode"></param>
    ''' <param name="OUT状態"></param>
    ''' <returns></returns>
    Public Function GetTradeHistory(aStart As Integer, aEnd As Integer, aMode As Integer, ByRef OUT状態 As String) As String

        ' Produces a trade-history CSV file and returns its path. After making sure a session
        ' exists, GetRirekiList fills meisai. PreMatching and TradeMatching then pair trades into
        ' OutTbl for the aStart..aEnd range, and Historylist formats that range. A nonempty
        ' errstr1 from either matching step jumps to err2, which reports that step's name and
        ' returns an empty string.
        On Error GoTo err1

        DebugPrint(Me.GetType().FullName, "Log.txt")

        Dim d As MSHTML.HTMLDocument
        Dim ckarray(7) As String

        timeout_flag = 0

        DebugPrint("TradeHistory   R:D001", "Log.txt")

        GetTradeHistory = ""

        On Error Resume Next
        d = ObjIE_okasan.Document
        If InStr(d.url, "okasan-online", CompareMethod.Text) = 0 Then
            Logout()
        End If
        On Error GoTo 0

        If ObjIE_okasan Is Nothing Or IsDBNull(ObjIE_okasan) Then
            Logout()
            If Not Login() Then
                If timeout_flag = 0 Then

                    Excelを手前に設定()

                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", 16 + 262144)
                    OUT状態 = "失敗(ログインエラー)"
                    Exit Function
                Else
                    OUT状態 = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If
        End If

        DebugPrint("TradeHistory   R:D002", "Log.txt")
        GetRirekiList(meisai, aMode, OUT状態)
        ' Whatever failure status GetRirekiList set, it is replaced by 失敗(IE TimeOut) and an empty
        ' string is returned.
        If InStr(OUT状態, "失敗", CompareMethod.Text) > 0 Then
            GetTradeHistory = ""
            OUT状態 = "失敗(IE TimeOut)"
            Exit Function
        End If

        DebugPrint("TradeHistory   R:D003", "Log.txt")

        Dim errstr1 As String = ""
        Dim errlast_msg As String = ""
        DebugPrint("GetTradeHistory R:004", "Log.txt")
        PreMatching(meisai, errstr1)
        If errstr1 <> "" Then
            errlast_msg = "PreMatching"
            GoTo err2
        End If

        DebugPrint("GetTradeHistory R:005", "Log.txt")
        TradeMatching(meisai, OutTbl, aStart, aEnd, errstr1)
        If errstr1 <> "" Then
            errlast_msg = "TradeMatching"
            GoTo err2
        End If

        DebugPrint("GetTradeHistory R:006", "Log.txt")

        GetTradeHistory = Historylist(OutTbl, aStart, aEnd)


        DebugPrint("GetTradeHistory R:007", "Log.txt")

        ' GetTempFileName creates an empty .tmp file, which is deleted at once. The same name with
        ' .csv is then created by StreamWriter, so the file has a unique name and a
        ' spreadsheet-friendly extension.
        Dim filename As String = System.IO.Path.GetTempFileName()
        System.IO.File.Delete(filename)
        filename = filename.Replace(".tmp", ".csv")

        Dim objWriter As New System.IO.StreamWriter(filename)
        objWriter.Write(GetTradeHistory)
        objWriter.Close()

        ' The return value changes here from the CSV text to the path of the file holding it.
        GetTradeHistory = filename


        Exit Function

err1:

        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name,
                         last_message(), Err.Description, OUT状態)

        Exit Function
' Reports errstr1 under the name of the failing matching step rather than this method's name.
err2:
        GetTradeHistory = ""
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, errlast_msg,
                         last_message(), errstr1, OUT状態)

    End Function

    ''' <summary>
    '''  現物 & 信用
    ''' </summary>
    ''' <param name="meisai"></param>
    ''' <param name="aMode"></param>
    ''' <param name="OUT状態"></param>
    Public Sub GetRirekiList(ByRef meisai(,) As String, aMode As Integer, ByRef OUT状態 As String)

        ' Reaches the execution-history page by clicking the links 資産状況, 過去のお取引 and 株式約定履歴 in
        ' turn. It sets the start date from OptionValue for the year with month and day 01, and
        ' the product and trade kind to NAIKABU and YAKUJOU, then runs the query. GetmeisaiList1
        ' reads every page of that history. Unless aMode is 1, it also opens 信用決済履歴 with the same
        ' start date and GetmeisaiList2 appends those rows. meisaisort finally orders rows 1..m. A
        ' failure is signalled by 失敗 in OUT状態.
        On Error GoTo err1

        DebugPrint(Me.GetType().FullName, "Log.txt")

        DebugPrint("GetRirekiList   R:D001", "Log.txt")
        Dim d As MSHTML.HTMLDocument
        d = ObjIE_okasan.Document

        For Each a As MSHTML.HTMLAnchorElement In d.getElementsByTagName("a")
            If InStr(a.innerText, "資産状況", CompareMethod.Text) > 0 Then
                a.click()
                Exit For
            End If
        Next a

        If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
            OUT状態 = "失敗(IE TimeOut)"
            Exit Sub
        End If

        System.Threading.Thread.Sleep(m_option_sleep)

        For Each a As MSHTML.HTMLAnchorElement In d.getElementsByTagName("a")
            If InStr(a.innerText, "過去のお取引", CompareMethod.Text) > 0 Then
                a.click()
                Exit For
            End If
        Next a

        If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
            OUT状態 = "失敗(IE TimeOut)"
            Exit Sub
        End If

        System.Threading.Thread.Sleep(m_option_sleep)

        For Each a As MSHTML.HTMLAnchorElement In d.getElementsByTagName("a")
            If InStr(a.innerText, "株式約定履歴", CompareMethod.Text) > 0 Then
                a.click()
                Exit For
            End If
        Next a

        If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
            OUT状態 = "失敗(IE TimeOut)"
            Exit Sub
        End If

        System.Threading.Thread.Sleep(m_option_sleep)

        Dim ele As MSHTML.HTMLSelectElement
        ' The loop stops at knskDFrom, so the year and month lists must come before it in page
        ' order or they keep their defaults. The next loop depends on the same ordering, ending at
        ' knskYuTrhkKbnTrhkRrk.
        For Each ele In d.getElementsByTagName("select")
            If ele.name = "knskYFrom" Then
                ele.value = OptionValue(ele.outerHTML, 9)
            ElseIf ele.name = "knskMFrom" Then
                ele.value = "01"
            ElseIf ele.name = "knskDFrom" Then
                ele.value = "01"

                Exit For
            End If
        Next ele

        For Each ele In d.getElementsByTagName("select")
            If ele.name = "knskYuShuhnKbnTrhkRrk" Then
                ele.value = "NAIKABU"
            ElseIf ele.name = "knskYuTrhkKbnTrhkRrk" Then
                ele.value = "YAKUJOU"

                Exit For
            End If
        Next ele

        For Each a As MSHTML.HTMLInputElement In d.getElementsByTagName("input")

            If a.value = "照会" Then
                a.click()
                Exit For
            End If
        Next a

        If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
            OUT状態 = "失敗(IE TimeOut)"
            Exit Sub
        End If

        System.Threading.Thread.Sleep(m_option_sleep)

        DebugPrint("GetRirekiList   R:D002", "Log.txt")
        ' m starts at 0 and is passed ByRef, so both readers append to the same meisai and the
        ' sort knows the final row count.
        Dim m As Integer = 0
        GetmeisaiList1(meisai, m, aMode, OUT状態)
        If InStr(OUT状態, "失敗", CompareMethod.Text) > 0 Then
            Exit Sub
        End If

        ' aMode 1 means cash only, so the margin settlement history is skipped.
        If aMode <> 1 Then '信用
            For Each a As MSHTML.HTMLAnchorElement In d.getElementsByTagName("a")
                If a.innerText = "信用決済履歴" Then
                    a.click()
                    Exit For
                End If
            Next a

            If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
                OUT状態 = "失敗(IE TimeOut)"
                Exit Sub
            End If

            System.Threading.Thread.Sleep(m_option_sleep)

            For Each ele In d.getElementsByTagName("select")
                If ele.name = "knskYFrom" Then
                    ele.value = OptionValue(ele.outerHTML, 9)
                ElseIf ele.name = "knskMFrom" Then
                    ele.value = "01"
                ElseIf ele.name = "knskDFrom" Then
                    ele.value = "01"

                    Exit For
                End If
            Next ele

            For Each a As MSHTML.HTMLInputElement In d.getElementsByTagName("input")
                If a.value = "照会" Then
                    a.click()
                    Exit For
                End If
            Next a

            If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
                OUT状態 = "失敗(IE TimeOut)"
                Exit Sub
            End If

            System.Threading.Thread.Sleep(m_option_sleep)
            GetmeisaiList2(meisai, m, OUT状態)
            If InStr(OUT状態, "失敗", CompareMethod.Text) > 0 Then
                Exit Sub
            End If
        End If

        DebugPrint("GetRirekiList   R:D003", "Log.txt")
        meisaisort(meisai, m)

        Exit Sub

err1:

        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name,
                         last_message(), Err.Description, OUT状態)

        Exit Sub
    End Sub

    ''' <summary>
    '''  現物 & 信用
    ''' </summary>
    ''' <param name="meisai"></param>
    ''' <param name="m"></param>
    ''' <param name="amode"></param>
    ''' <param name="OUT状態"></param>
    Public Sub GetmeisaiList1(ByRef meisai(,) As String, ByRef m As Integer, amode As Integer, ByRef OUT状態 As String)

        ' Reads every page of execution history into meisai starting at row m + 1. On each page it
        ' finds the table whose text starts with 約定日銘柄, splits it with GetTableCells, and converts
        ' data rows 4 to total. Only cash buys and sells and margin new buys and sells are kept:
        ' amode 1 drops margin rows and amode 2 drops cash rows. Paging follows the first link
        ' containing 次 until a page has none.
        Dim a1 As Integer
        Dim a2 As Integer
        Dim buy_sell As String
        Dim cut_pos As Integer
        Dim total As Integer

        On Error GoTo err1

        DebugPrint(Me.GetType().FullName, "Log.txt")

        timeout_flag = 0

        DebugPrint("GetmeisaiList1   R:D001", "Log.txt")
        Dim d As MSHTML.HTMLDocument
        d = ObjIE_okasan.Document

        Dim tbl As MSHTML.HTMLTable
        Dim a As MSHTML.HTMLAnchorElement

        Dim res_str As String = ""
        Dim rstr(1000, 20) As String
        Dim tagstr(1000, 20) As String
        '全履歴を取得

        '''' 次へ
        Do
            For Each tbl In d.getElementsByTagName("table")
                ' The table is chosen by its leading text after trimx. If no table matches,
                ' res_str keeps the previous page's HTML.
                If Left(trimx(tbl.innerText, 0), 5) = "約定日銘柄" Then
                    res_str = tbl.innerHTML
                    Exit For
                End If
            Next tbl
            GetTableCells(res_str, rstr, tagstr, total)
            ' Rows before 4 hold headers. Columns 1 to 6 of each data row are trimmed before use.
            For a2 = 4 To total
                For a1 = 1 To 6
                    rstr(a2, a1) = trimx(rstr(a2, a1), 0)
                Next a1

                buy_sell = cutoff(rstr(a2, 3), "?", "?", 1, 0, 0)
                If buy_sell <> "現物買" And buy_sell <> "現物売" And buy_sell <> "信新買" And buy_sell <> "信新売" Then
                    GoTo skip1
                End If

                If amode = 1 And (buy_sell = "信新買" Or buy_sell = "信新売") Then
                    GoTo skip1
                ElseIf amode = 2 And (buy_sell = "現物買" Or buy_sell = "現物売") Then
                    GoTo skip1
                End If

                ' m advances only for rows that passed the filters, so no gaps are left in meisai.
                m = m + 1

                ' Columns 1, 3 and 2 are cut from cell 2 in that order, with cut_pos passed
                ' between the calls.
                meisai(m, 1) = cutoff(rstr(a2, 2), "", "?", 0, cut_pos, 0)
                meisai(m, 3) = cutoff(rstr(a2, 2), "?", "?", cut_pos, cut_pos, 0)
                meisai(m, 2) = cutoff(rstr(a2, 2), "?", "", cut_pos, 0, 0)

                ' A cash sell sets the sell date in column 5 and the sell quantity in column 11.
                ' Every other kept row fills the buy side in columns 4 and 10. The date yy/mm/dd
                ' becomes 20yymmdd.
                If InStr(rstr(a2, 3), "現物売") > 0 Then
                    meisai(m, 4) = ""
                    meisai(m, 5) = "20" & Replace(cutoff(rstr(a2, 1), "", "?", 1, 0, 0), "/", "")

                    meisai(m, 10) = ""
                    meisai(m, 11) = Replace(cutoff(rstr(a2, 4), "?", "", 1, 0, 0), ",", "")
                Else
                    meisai(m, 4) = "20" & Replace(cutoff(rstr(a2, 1), "", "?", 1, 0, 0), "/", "")
                    meisai(m, 5) = ""
                    meisai(m, 10) = Replace(cutoff(rstr(a2, 4), "?", "", 1, 0, 0), ",", "")
                    meisai(m, 11) = ""

                End If


                If InStr(rstr(a2, 3), "現物買") > 0 Then
                    ' The cash buy amount is stored with a leading minus and the cash sell amount
                    ' without one; margin rows leave column 6 empty.
                    meisai(m, 6) = "-" & Replace(cutoff(rstr(a2, 6), "?", "", 1, 0, 0), ",", "")
                ElseIf InStr(rstr(a2, 3), "現物売") > 0 Then
                    meisai(m, 6) = Replace(cutoff(rstr(a2, 6), "?", "", 1, 0, 0), ",", "")
                Else
                    meisai(m, 6) = ""
                End If


                ' Column 12 is "1" for cash and "2" for margin. Cash rows always count as 買建,
                ' while margin rows take their side from whether the label contains 買.
                If InStr(rstr(a2, 3), "現物") > 0 Then
                    meisai(m, 7) = "現物"
                    meisai(m, 8) = "買建"
                    meisai(m, 12) = "1"

                Else
                    meisai(m, 7) = "信用"
                    meisai(m, 12) = "2"

                    If InStr(rstr(a2, 3), "買") > 0 Then
                        meisai(m, 8) = "買建"
                    Else
                        meisai(m, 8) = "売建"
                    End If

                End If

                '約定単価
                meisai(m, 9) = Replace(cutoff(rstr(a2, 4), "", "?", 1, 0, 0), ",", "")
                meisai(m, 13) = "" '売却損益

                ' Cash buys copy price and amount into columns 14 and 15, and cash sells into 16
                ' and 17. Margin rows from this page fill neither pair.
                If InStr(rstr(a2, 3), "現物買") > 0 Then
                    meisai(m, 14) = meisai(m, 9) '現物買単価　追加
                    meisai(m, 15) = meisai(m, 6) '現物買数量　追加
                ElseIf InStr(rstr(a2, 3), "現物売") > 0 Then
                    meisai(m, 16) = meisai(m, 9)
                    meisai(m, 17) = meisai(m, 6)

                End If


skip1:
            Next a2

            '次へ移動処理

            a1 = 0
            DebugPrint("GetmeisaiList1   R:D002", "Log.txt")
            ' The first link whose text contains 次 is treated as the next-page link. A page with
            ' none leaves a1 at 0 and ends the loop.
            For Each a In d.getElementsByTagName("a")
                If InStr(a.innerText, "次", CompareMethod.Text) > 0 Then
                    a1 = 1
                    a.click()
                    If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
                        OUT状態 = "失敗(IE TimeOut)"
                        Exit Sub
                    End If
                    System.Threading.Thread.Sleep(m_option_sleep)
                    DebugPrint("GetmeisaiList1   R:D003", "Log.txt")
                    Exit For
                End If
            Next a
        Loop While a1 <> 0

        Exit Sub

err1:

        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name,
                         last_message(), Err.Description, OUT状態)

        Exit Sub
    End Sub

    ''' <summary>
    ''' Appends margin settlement records to meisai from every page of settlement history. Each
    ''' record spans six table rows starting at row 4. Row aa gives the code, name and side. Row aa
    ''' + 1 gives the open date, price and open quantity. Row aa + 2 gives the close date, close
    ''' quantity and the signed profit from column 9. Rows are marked 信用 with type "2", and price
    ''' and profit are also copied into columns 16 and 17.
    ''' </summary>
    Public Sub GetmeisaiList2(ByRef meisai(,) As String, ByRef m As Integer, ByRef OUT状態 As String)

        Dim a As MSHTML.HTMLAnchorElement
        Dim total As Integer
        Dim bStatus As Integer

        On Error GoTo err1

        DebugPrint(Me.GetType().FullName, "Log.txt")

        timeout_flag = 0

        DebugPrint("GetmeisaiList2  R:D001", "Log.txt")
        Dim d As MSHTML.HTMLDocument = ObjIE_okasan.Document

        Dim tbl As MSHTML.HTMLTable
        Dim table_index As Integer
        Dim vstr As String

        Dim rstr(1000, 20) As String
        Dim tagstr(1000, 20) As String
        Dim bb As Integer
        Dim aa As Integer
        Dim cc As Integer

        '''' 次へ
        Do

            ' findtag runs twice, and the second search starts just after the first hit, so the
            ' table used is the second one whose text matches #取引.
            findtag(d, "table", "innertext", "#取引", 0, table_index)
            findtag(d, "table", "innertext", "#取引", table_index + 1, table_index)
            vstr = d.all.item(table_index).outerHTML

            GetTableCells(vstr, rstr, tagstr, total)

            bStatus = 0

            For Each tbl In d.getElementsByTagName("table")
                If bStatus = 1 Then
                    Exit For
                End If

                If Left(trimx(tbl.innerText, 0), 2) = "取引" Then
                    bStatus = 1
                End If
            Next tbl

            GetTableCells(vstr, rstr, tagstr, total)

            ' Records are read six rows at a time. For example, total 15 gives records at rows 4
            ' and 10, the second using rows 10 to 15.
            For aa = 4 To total - 5 Step 6
                For bb = aa To aa + 5
                    For cc = 1 To 9
                        rstr(bb, cc) = trimx(rstr(bb, cc), 0)
                    Next
                Next
                m = m + 1


                bStatus = 0
                ' bStatus is reused here as cutoff's running position while the &nbsp-separated
                ' parts of the first cell are split.
                meisai(m, 1) = cutoff(rstr(aa, 2), "", "&nbsp", bStatus, bStatus, 0)
                meisai(m, 3) = cutoff(rstr(aa, 2), "&nbsp;", "&nbsp", bStatus, bStatus, 0)
                meisai(m, 2) = cutoff(rstr(aa, 2), "&nbsp;", "", bStatus, 0, 0)

                ' Open and close dates come from column 3 of the second and third rows; yy/mm/dd
                ' becomes 20yymmdd.
                meisai(m, 4) = "20" & Replace(rstr(aa + 1, 3), "/", "")
                meisai(m, 5) = "20" & Replace(rstr(aa + 2, 3), "/", "")
                ' Commas and a leading plus sign are removed from the profit, so a gain is stored
                ' as a plain number and a loss keeps its minus.
                meisai(m, 6) = Replace(Replace(cutoff(rstr(aa + 2, 9), "?", "", 1, 0, 0), ",", ""), "+", "")

                meisai(m, 7) = "信用"
                meisai(m, 8) = rstr(aa, 8)
                meisai(m, 9) = Replace(rstr(aa + 1, 4), ",", "")
                meisai(m, 10) = Replace(rstr(aa + 1, 5), ",", "")
                meisai(m, 11) = Replace(rstr(aa + 2, 5), ",", "")
                meisai(m, 12) = "2"
                meisai(m, 13) = "" '売却損益

                meisai(m, 16) = meisai(m, 9)
                meisai(m, 17) = meisai(m, 6)



            Next

            '次へ移動処理
            bStatus = 0
            DebugPrint("GetmeisaiList2   R:D002", "Log.txt")
            For Each a In d.getElementsByTagName("a")
                If InStr(a.innerText, "次", CompareMethod.Text) > 0 Then
                    bStatus = 1
                    a.click()
                    If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
                        OUT状態 = "失敗(IE TimeOut)"
                        Exit Sub
                    End If
                    System.Threading.Thread.Sleep(m_option_sleep)
                    DebugPrint("GetmeisaiList2   R:D003", "Log.txt")
                    Exit For
                End If
            Next a
        Loop While bStatus <> 0

        Exit Sub

err1:

        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name,
                         last_message(), Err.Description, OUT状態)

        Exit Sub
    End Sub


    ''' <summary>
    ''' Always returns an empty string.
    ''' </summary>
    Public Function GetShortStockList() As String
        Return ""
    End Function

    ''' <summary>
    ''' Sends the browser to RESUTPHP_URL with the two order-list URLs. The form body with company,
    ''' url and url2 is posted only when RESUTPHP_URL equals RESUTPHP_URL_BASE; otherwise only the
    ''' header is sent. It returns quietly when no browser exists, and every later error is ignored.
    ''' </summary>
    Public Sub JumpOrderComplatePage()
        On Error GoTo err1

        DebugPrint(Me.GetType().FullName, "Log.txt")

        If ObjIE_okasan Is Nothing Or IsDBNull(ObjIE_okasan) Then
            Exit Sub
        End If
        Dim b_busy = ObjIE_okasan.Busy

        On Error Resume Next
        DebugPrint("JumpOrderComplatePage_okasan R:000", "Log.txt")

        ' The "" & prefix turns a Nothing URL into an empty string before escaping.
        Dim m As String = "company=okasan&url=" & System.Uri.EscapeDataString("" & m_Shinyou_Url) & "&url2=" & System.Uri.EscapeDataString("" & m_Genbutsu_Url)
        ' The URLs are escaped, so the body is plain ASCII.
        Dim postdata As Object = System.Text.Encoding.ASCII.GetBytes(m)
        Dim header As Object = "Content-Type: application/x-www-form-urlencoded " & vbCrLf
        If RESUTPHP_URL = RESUTPHP_URL_BASE Then
            ObjIE_okasan.Navigate(RESUTPHP_URL, 4, Nothing, postdata, header)
        Else
            ObjIE_okasan.Navigate(RESUTPHP_URL, 4, Nothing, Nothing, header)
        End If


        Call IE_Complete(ObjIE_okasan, 0, 0)
        System.Threading.Thread.Sleep(m_option_sleep)
        DebugPrint("JumpOrderComplatePage_okasan R:002", "Log.txt")

err1:
    End Sub

    ''' <summary>
    ''' Applies for an IPO allotment and returns 成功, テスト成功 or an empty string with the reason in
    ''' aErr. Only "IPO" is accepted. It opens the IPO/PO page from the menu and looks for tables
    ''' with class tbl_ipopohead whose first span reads IPO and whose code between spaces equals
    ''' aCode. It refuses a price when the issue says 成行 must be chosen, requires the 抽選申込へ link in
    ''' the table two places later, then fills the quantity, a limit price or market (avalue 0) and
    ''' the checkbox, and confirms. Unless in test mode it then enters m_pin and accepts.
    ''' </summary>
    Public Function OrderIPOPO(ByVal a区分 As String, ByRef aCode As String, ByVal a株数 As Integer, avalue As Double, aIPOPoint As Integer, ByRef aErr As String) As String

        Dim ele As MSHTML.HTMLInputElement
        Dim d As MSHTML.HTMLDocument
        Dim p_element As MSHTML.HTMLAnchorElement

        CheckObjIE(ObjIE_okasan)

        On Error GoTo err2
        timeout_flag = 0

        OrderIPOPO = ""
        aErr = ""
        If a区分 <> "IPO" Then
            aErr = "区分コードエラー"
            Exit Function
        End If

        DebugPrint("OrderIPOPO R:000", "Log.txt")
        On Error Resume Next
        d = ObjIE_okasan.Document
        If InStr(d.url, "okasan-online", CompareMethod.Text) = 0 Then
            Logout()
        End If
        On Error GoTo 0
        On Error GoTo err2
        If ObjIE_okasan Is Nothing Or IsDBNull(ObjIE_okasan) = True Then
            Logout()

            If Not Login() Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", 16 + 262144)
                    OrderIPOPO = ""
                    aErr = "失敗(ログインエラー)"
                    Exit Function
                Else
                    OrderIPOPO = ""
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If

        End If

        d = ObjIE_okasan.Document
        DebugPrint("OrderIPOPO R:001", "Log.txt")

        ' The first link whose text contains 取引 anywhere is clicked, so the link order on the page
        ' decides which menu opens.
        For Each p_element In d.getElementsByTagName("a")
            DebugPrint("OrderIPOPO   R:D003", "Log.txt")
            If InStr(p_element.innerText, "取引", CompareMethod.Text) > 0 Then
                p_element.click()
                Exit For
            End If
        Next p_element
        If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
            DebugPrint("OrderIPOPO R:004", "Log.txt")
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        DebugPrint("OrderIPOPO R:002", "Log.txt")
        For Each p_element In d.getElementsByTagName("a")
            DebugPrint("OrderIPOPO   R:D003", "Log.txt")
            If InStr(p_element.innerText, "IPO/PO注文", CompareMethod.Text) > 0 Then
                p_element.click()
                Exit For
            End If
        Next p_element
        If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
            DebugPrint("OrderIPOPO R:004", "Log.txt")
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        DebugPrint("OrderIPOPO R:003", "Log.txt")
        Dim ele1 As MSHTML.HTMLTable
        Dim ele2 As MSHTML.HTMLSpanElement
        Dim index As Integer
        Dim total As Integer
        Dim exist_code As Integer
        Dim exist_busy As Integer

        exist_code = 0
        exist_busy = 0
        index = 0
        total = d.getElementsByTagName("table").length
        ele1 = Nothing
        ' exist_busy records that at least one IPO heading exists, and exist_code records that
        ' aCode was found. index keeps the matching table's position for the lookup below.
        For index = 0 To total - 1
            ele1 = d.getElementsByTagName("table").item(index)
            If ele1.className = "tbl_ipopohead" Then
                ele2 = ele1.getElementsByTagName("span").item(0)
                If ele2.innerText = "IPO" Then
                    exist_busy = 1
                    ' The code is taken as the text between the first two spaces of the heading
                    ' table.
                    If cutoff(ele1.innerText, " ", " ", 1, 0, 0) = aCode Then

                        exist_code = 1
                        Exit For

                    End If
                End If
            End If
        Next
        DebugPrint("OrderIPOPO R:004", "Log.txt")

        If exist_busy = 0 Then
            aErr = "失敗(取扱中のＩＰＯ銘柄がありません)"
            DebugPrint("OrderIPOPO R:0041", "Log.txt")
            Exit Function
        End If

        If exist_code = 0 Then
            aErr = "失敗(銘柄コードが見つかりません)"
            DebugPrint("OrderIPOPO R:0042", "Log.txt")
            Exit Function
        End If

        ' When the issue requires a market order, any nonzero avalue is refused before anything is
        ' submitted.
        If InStr(ele1.innerText, "必ず「成行」をご選択ください", CompareMethod.Text) > 0 Then
            If avalue <> 0 Then
                aErr = "失敗(必ず「成行」を選択ください)"
                Exit Function
            End If
        End If

        ' The application link is expected in the table two positions after the heading table. If
        ' 抽選申込へ is not there, exist_code stays 1 and the method stops.
        ele1 = d.getElementsByTagName("table").item(index + 2)
        p_element = Nothing
        For Each p_element In ele1.getElementsByTagName("a")
            If p_element.innerText = "抽選申込へ" Then
                exist_code = 2
                Exit For
            End If
        Next p_element
        DebugPrint("OrderIPOPO R:005", "Log.txt")
        If exist_code = 1 Then
            aErr = "失敗(指定銘柄の需要申告を受け付けていません。)"
            Exit Function
        End If
        p_element.click()
        If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
            DebugPrint("OrderIPOPO R:005", "Log.txt")
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)
        DebugPrint("OrderIPOPO R:006", "Log.txt")

        ele = d.getElementsByName("buttonOK").item(0)
        ele.click()

        If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
            DebugPrint("OrderIPOPO R:006", "Log.txt")
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)
        DebugPrint("OrderIPOPO R:007", "Log.txt")
        ele = d.getElementsByName("chusnMuskmSuryu").item(0)
        ele.value = a株数

        ' A nonzero avalue chooses the limit radio and fills limitorder; zero chooses the market
        ' radio.
        If avalue <> 0 Then

            ele = d.getElementById("TrdStkIpoDofInputLimit")
            ele.click()
            ele = d.getElementById("limitorder")
            ele.value = avalue
        Else
            ele = d.getElementById("TrdStkIpoDofInputWlimit")
            ele.click()
        End If

        ele = d.getElementById("checkbox2")
        ele.click()

        ele = d.getElementsByName("buttonConfirm").item(0)
        ele.click()

        If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
            DebugPrint("OrderIPOPO R:006", "Log.txt")
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        DebugPrint("OrderIPOPO R:008", "Log.txt")
        Dim e3 As Integer

        ' Two known rejection texts on the confirm page end the call with aErr set. Any other page
        ' goes on to the password step.
        e3 = InStr(d.body.innerText, "申込数量は申込単位で入力してください", CompareMethod.Text)
        If e3 > 0 Then
            DebugPrint("OrderIPOPO R:013-4 ", "Log.txt")
            aErr = "失敗(申告数量が申込株数単位になっていません)"
            DebugPrint("OrderIPOPO R:0091", "Log.txt")
            Exit Function
        End If

        e3 = InStr(d.body.innerText, "申込価格は仮条件の範囲内で入力してください", CompareMethod.Text)
        If e3 > 0 Then
            DebugPrint("OrderIPOPO R:013-6 ", "Log.txt")
            aErr = "失敗(申込価格は仮条件の範囲内で入力してください)"
            DebugPrint("OrderIPOPO R:0092", "Log.txt")
            Exit Function
        End If

        DebugPrint("OrderIPOPO R:010", "Log.txt")
        If Not (m_option_Testmode) Then

            ele = d.getElementById("passwd1")
            ele.value = m_pin

            ele = d.getElementsByName("buttonAccept").item(0)
            ele.click()

            If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
                DebugPrint("OrderIPOPO R:013-3 ", "Log.txt")
                aErr = "失敗(IE TimeOut)"
                Exit Function
            End If
            System.Threading.Thread.Sleep(m_option_sleep)
            DebugPrint("OrderIPOPO R:011", "Log.txt")

            OrderIPOPO = "成功"
        Else
            OrderIPOPO = "テスト成功"
        End If

        Exit Function
' On error the browser reference is dropped without Quit, so the next call starts a new browser
' through Login.
err2:
        OrderIPOPO = ""

        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name,
                                 last_message(), Err.Description, aErr)


        ObjIE_okasan = Nothing
        Exit Function
    End Function

    '''' <summary>
    '''' 銘柄情報の取得 
    '''' </summary>
    '''' <param name="a区分"></param>
    '''' <param name="aErr"></param>
    '''' <returns></returns>
    Public Function GetIPOPOInfo(ByVal a区分 As String, ByRef aErr As String) As String
        ' Builds a CSV of current IPO issues from a public information page without logging in,
        ' creating a browser if none exists. Sections are taken from div.section elements between
        ' the 取扱銘柄 and 過去の取扱銘柄 h2 headings, compared by sourceIndex. Each issue becomes a ■■■ line
        ' followed by label,value lines, with the range and price values quoted because they may
        ' contain commas. The text goes to a temporary .csv file whose path is returned, and the
        ' browser is quit and dropped on every exit except an error.
        Dim out As String = ""

        CheckObjIE(ObjIE_okasan)
        On Error GoTo err1
        timeout_flag = 0
        aErr = ""
        If a区分 <> "IPO" Then
            aErr = "区分コードエラー"
            Return out
        End If

        DebugPrint("GetIPOPOInfo R:000", "Log.txt")
        If ObjIE_okasan Is Nothing Or IsDBNull(ObjIE_okasan) Then
            On Error Resume Next
            ObjIE_okasan = CreateObject("InternetExplorer.application")
            If ObjIE_okasan Is Nothing Or IsDBNull(ObjIE_okasan) Then
                Excelを手前に設定()
                DebugMsgBox("ログインでCreateObject(""InternetExplorer.application"")に失敗しました。接続リセットをお試しください。", 16 + 262144)
                Return out
            End If
            On Error GoTo 0
            On Error GoTo err1
            ObjIE_okasan.Visible = m_option_ieview
        End If

        Dim d As MSHTML.HTMLDocument
        DebugPrint("Login R:001", "Log.txt")
        ObjIE_okasan.Navigate("http://www.okasan-online.co.jp/jp/ipo/item.html", 4)
        IE_CompleteM(ObjIE_okasan, "", 10, 10)
        System.Threading.Thread.Sleep(m_option_sleep)
        d = ObjIE_okasan.Document

        Dim ele1 As MSHTML.HTMLDivElement
        Dim targetIndex1 As Integer
        Dim targetIndex2 As Integer
        Dim heading As MSHTML.HTMLHeadElement
        DebugPrint("GetIPOPOInfo R:001", "Log.txt")

        targetIndex1 = 0
        ' 99999 serves as the upper bound when the past-issues heading is missing, so the scan
        ' then runs to the end of the page.
        targetIndex2 = 99999
        For Each heading In d.getElementsByTagName("h2")
            If heading.innerText = "取扱銘柄" Then
                targetIndex1 = heading.sourceIndex
            End If
            If heading.innerText = "過去の取扱銘柄" Then
                targetIndex2 = heading.sourceIndex
                Exit For
            End If
        Next heading

        DebugPrint("GetIPOPOInfo R:002", "Log.txt")
        ' Without the 取扱銘柄 heading the method returns the text 銘柄無し, not a file path, and sets
        ' aErr.
        If targetIndex1 = 0 Then
            out = "銘柄無し"
            aErr = "失敗(銘柄無し)"
            ObjIE_okasan.Quit()
            ObjIE_okasan = Nothing
            Return out
        End If

        Dim cell As MSHTML.HTMLTableCell
        DebugPrint("GetIPOPOInfo R:003", "Log.txt")
        ' Divs after the past-issues heading end the scan; only section divs after the
        ' current-issues heading are read.
        For Each ele1 In d.getElementsByTagName("div")
            If ele1.sourceIndex > targetIndex2 Then
                Exit For
            End If
            If ele1.sourceIndex > targetIndex1 Then
                If ele1.className = "section" Then
                    If InStr(ele1.innerText, "岡三オンライン証券で現在取扱いの新規公開株式銘柄はありません。", CompareMethod.Text) > 0 Then
                        out = "銘柄無し"
                        aErr = "失敗(銘柄無し)"
                        ObjIE_okasan.Quit()
                        ObjIE_okasan = Nothing
                        Return out
                    End If
                    DebugPrint("GetIPOPOInfo R:004", "Log.txt")
                    out = out & "■■■" & vbCrLf
                    cell = ele1.getElementsByTagName("th").item(0)
                    Dim sw As String = cell.innerText
                    out = out & "銘柄," & sw & vbCrLf
                    cell = ele1.getElementsByTagName("td").item(0)
                    sw = cell.innerText
                    out = out & "仮条件提示日," & sw & vbCrLf
                    cell = ele1.getElementsByTagName("td").item(1)
                    ' Line breaks are removed from the range cell so that it fits on one CSV line
                    ' inside its quotes.
                    sw = Replace(cell.innerText, vbCrLf, "")
                    out = out & "仮条件,""" & sw & """" & vbCrLf
                    cell = ele1.getElementsByTagName("td").item(2)
                    sw = cell.innerText
                    out = out & "ブックビル期間," & sw & vbCrLf
                    cell = ele1.getElementsByTagName("td").item(3)
                    sw = cell.innerText
                    out = out & "募集・売出し価格決定日," & sw & vbCrLf
                    cell = ele1.getElementsByTagName("td").item(4)
                    sw = cell.innerText
                    out = out & "募集・売出し価格,""" & sw & """" & vbCrLf
                    cell = ele1.getElementsByTagName("td").item(5)
                    sw = cell.innerText
                    out = out & "抽選日," & sw & vbCrLf
                    cell = ele1.getElementsByTagName("td").item(6)
                    sw = cell.innerText
                    out = out & "入金締切日," & sw & vbCrLf
                    cell = ele1.getElementsByTagName("td").item(7)
                    sw = Replace(cell.innerText, vbCrLf, "")
                    out = out & "購入申込期間," & sw & vbCrLf
                    cell = ele1.getElementsByTagName("td").item(8)
                    sw = cell.innerText
                    out = out & "上場日," & sw & vbCrLf

                End If
            End If
        Next ele1
        DebugPrint("GetIPOPOInfo R:005", "Log.txt")
        Dim filename As String = System.IO.Path.GetTempFileName()
        System.IO.File.Delete(filename)
        filename = filename.Replace(".tmp", ".csv")

        Dim objWriter As New System.IO.StreamWriter(filename)
        objWriter.Write(out)
        objWriter.Close()
        out = filename
        DebugPrint("GetIPOPOInfo R:006", "Log.txt")
        On Error GoTo 0
        ObjIE_okasan.Quit()
        ObjIE_okasan = Nothing
        Return out
err1:
        out = ""
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name,
                                 last_message(), Err.Description, aErr)
        Return out
    End Function

    '' <summary>
    '' 状態の取得 
    '' </summary>
    '' <param name="a区分"></param>
    '' <param name="aErr"></param>
    '' <returns></returns>
    Public Function GetIPOPOSubscribeStatus(ByVal a区分 As String, ByRef aErr As String) As String

        ' Lists the application status of each IPO the account sees, one "code,status" line per
        ' issue. After logging in if needed, it opens the IPO/PO page, bounds the IPO section by
        ' the h6 headings 'IPO(新規公開)銘柄' and 'PO(公募売出)銘柄', and for each tbl_ipopohead IPO table
        ' reads 申込数量, 当選数量 and 補欠当選数量 from the detail table two positions later. getstatus turns
        ' the three values into a label, and issues with an empty label are left out.
        On Error GoTo err1
        GetIPOPOSubscribeStatus = ""
        timeout_flag = 0
        aErr = ""
        If a区分 <> "IPO" Then
            aErr = "区分コードエラー"
            Exit Function
        End If

        DebugPrint("GetIPOPOSubscribeStatus R:000", "Log.txt")
        CheckObjIE(ObjIE_okasan)

        On Error GoTo err1
        If ObjIE_okasan Is Nothing Or IsDBNull(ObjIE_okasan) Then
            Logout()
            If Not Login() Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", 16 + 262144)
                    GetIPOPOSubscribeStatus = ""
                    aErr = "失敗(ログインエラー)"
                    Exit Function
                Else
                    GetIPOPOSubscribeStatus = ""
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If
        End If

        DebugPrint("GetIPOPOSubscribeStatus R:001", "Log.txt")

        Dim d As MSHTML.HTMLDocument
        d = ObjIE_okasan.Document
        Dim p_element As MSHTML.HTMLAnchorElement
        Dim ele1 As MSHTML.HTMLTable
        Dim total As Integer
        Dim row As MSHTML.HTMLTableRow
        DebugPrint("OrderIPOPO R:001", "Log.txt")

        For Each p_element In d.getElementsByTagName("a")
            DebugPrint("OrderIPOPO   R:D003", "Log.txt")
            If InStr(p_element.innerText, "取引", CompareMethod.Text) > 0 Then
                p_element.click()
                Exit For
            End If
        Next p_element
        If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
            DebugPrint("OrderIPOPO R:004", "Log.txt")
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        DebugPrint("OrderIPOPO R:002", "Log.txt")
        For Each p_element In d.getElementsByTagName("a")
            DebugPrint("OrderIPOPO   R:D003", "Log.txt")
            If InStr(p_element.innerText, "IPO/PO注文", CompareMethod.Text) > 0 Then
                p_element.click()
                Exit For
            End If
        Next p_element
        If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
            DebugPrint("OrderIPOPO R:004", "Log.txt")
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        DebugPrint("OrderIPOPO R:003", "Log.txt")
        Dim heading As MSHTML.HTMLHeadElement
        Dim i1 As Integer
        Dim targetIndex1 As Integer
        Dim targetIndex2 As Integer
        Dim 申込数, 当選数, 補欠数 As String
        Dim ステータス As String
        Dim ele2 As MSHTML.HTMLTableElement

        i1 = 0
        total = d.getElementsByTagName("table").length
        targetIndex1 = 0
        targetIndex2 = 99999
        For Each heading In d.getElementsByTagName("h6")
            If heading.innerText = "IPO(新規公開)銘柄" Then
                targetIndex1 = heading.sourceIndex
            End If
            If heading.innerText = "PO(公募売出)銘柄" Then
                targetIndex2 = heading.sourceIndex
                Exit For
            End If
        Next heading

        ' Without the IPO heading the method returns an empty string with no error text.
        If targetIndex1 = 0 Then Exit Function
        Dim cell As MSHTML.HTMLTableCell
        申込数 = ""
        当選数 = ""
        補欠数 = ""
        For i1 = 0 To total - 1
            ele2 = d.getElementsByTagName("table").item(i1)
            If ele2.sourceIndex > targetIndex2 Then
                Exit For
            End If
            If ele2.className = "tbl_ipopohead" Then
                ele1 = d.getElementsByTagName("table").item(i1 + 2)
                If CType(ele2.getElementsByTagName("span").item(0), MSHTML.HTMLSpanElement).innerText = "IPO" Then
                    Dim cdcode As String
                    cdcode = cutoff(ele2.innerText, " ", " ", 1, 0, 0)
                    ' Each quantity comes from the second cell of the row whose text starts with
                    ' its label. The loop stops at the reserve-winner row, so that row must come
                    ' after the other two.
                    For Each row In ele1.getElementsByTagName("tr")
                        If Left(row.innerText, 4) = "申込数量" Then
                            cell = row.getElementsByTagName("td").item(1)
                            申込数 = cell.innerText
                        End If
                        If Left(row.innerText, 4) = "当選数量" Then
                            cell = row.getElementsByTagName("td").item(1)
                            当選数 = cell.innerText
                        End If
                        If Left(row.innerText, 6) = "補欠当選数量" Then
                            cell = row.getElementsByTagName("td").item(1)
                            補欠数 = cell.innerText
                            Exit For
                        End If
                    Next row
                    ステータス = getstatus(申込数, 当選数, 補欠数)
                    If ステータス <> "" Then
                        GetIPOPOSubscribeStatus = GetIPOPOSubscribeStatus & cdcode & "," & ステータス & vbCrLf
                    End If
                End If
            End If
        Next


        DebugPrint("OrderIPOPO R:004", "Log.txt")
        Exit Function
err1:
        GetIPOPOSubscribeStatus = ""

        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name,
                                 last_message(), Err.Description, aErr)
    End Function

    ''' <summary>
    ''' Withdraws every IPO application shown. Only "IPO" is accepted. It collects the href of each
    ''' 抽選申込取消へ link between the IPO and PO headings, then opens each one, enters m_pin and accepts.
    ''' It returns True when at least one was processed, and False with aErr 取消無 when none was
    ''' found. A timeout stops partway with aErr set.
    ''' </summary>
    Public Function OrderAllCancelIPOPO(ByVal a区分 As String, ByRef aErr As String) As Boolean

        On Error GoTo err1
        OrderAllCancelIPOPO = False
        timeout_flag = 0
        aErr = ""
        If a区分 <> "IPO" Then
            aErr = "区分コードエラー"
            Exit Function
        End If
        DebugPrint("OrderAllCancelIPOPO R:000", "Log.txt")
        CheckObjIE(ObjIE_okasan)

        On Error GoTo err1
        If ObjIE_okasan Is Nothing Or IsDBNull(ObjIE_okasan) Then
            Logout()
            If Not Login() Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", 16 + 262144)
                    OrderAllCancelIPOPO = False
                    aErr = "失敗(ログインエラー)"
                    Exit Function
                Else
                    OrderAllCancelIPOPO = False
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If
        End If
        Dim d As MSHTML.HTMLDocument
        d = ObjIE_okasan.Document
        Dim p_element As MSHTML.HTMLAnchorElement
        Dim ele As MSHTML.HTMLInputElement
        DebugPrint("OrderAllCancelIPOPO R:001", "Log.txt")
        For Each p_element In d.getElementsByTagName("a")
            DebugPrint("OrderIPOPO   R:D003", "Log.txt")
            If InStr(p_element.innerText, "取引", CompareMethod.Text) > 0 Then
                p_element.click()
                Exit For
            End If
        Next p_element
        If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
            DebugPrint("OrderIPOPO R:004", "Log.txt")
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        DebugPrint("OrderAllCancelIPOPO R:002", "Log.txt")
        For Each p_element In d.getElementsByTagName("a")
            DebugPrint("OrderIPOPO   R:D003", "Log.txt")
            If InStr(p_element.innerText, "IPO/PO注文", CompareMethod.Text) > 0 Then
                p_element.click()
                Exit For
            End If
        Next p_element
        If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
            DebugPrint("OrderIPOPO R:004", "Log.txt")
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)


        '取り消し処理
        DebugPrint("OrderAllCancelIPOPO R:003", "Log.txt")
        Dim heading As MSHTML.HTMLHeadElement
        Dim targetIndex1 As Integer
        Dim targetIndex2 As Integer

        targetIndex1 = 0
        targetIndex2 = 99999
        For Each heading In d.getElementsByTagName("h6")
            If heading.innerText = "IPO(新規公開)銘柄" Then
                targetIndex1 = heading.sourceIndex
            End If
            If heading.innerText = "PO(公募売出)銘柄" Then
                targetIndex2 = heading.sourceIndex
                Exit For
            End If
        Next heading

        DebugPrint("OrderAllCancelIPOPO R:004", "Log.txt")
        ' Links are stored from index 1, so at most 1000 fit; one more raises an error that goes
        ' to err1.
        Dim ipo_list(1000) As String
        Dim m As Integer
        m = 0
        For Each p_element In d.getElementsByTagName("a")
            If p_element.sourceIndex > targetIndex2 Then
                Exit For
            End If

            If p_element.sourceIndex > targetIndex1 Then
                If p_element.innerText = "抽選申込取消へ" Then
                    m = m + 1
                    ipo_list(m) = p_element.href
                End If
            End If
        Next p_element
        Dim row_count As Integer
        row_count = m
        DebugPrint("OrderAllCancelIPOPO R:005", "Log.txt")
        If row_count > 0 Then
            For m = 1 To row_count
                ObjIE_okasan.Navigate(ipo_list(m))

                If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
                    DebugPrint("OrderAllCancelIPOPO R:005", "Log.txt")
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If
                System.Threading.Thread.Sleep(m_option_sleep)

                DebugPrint("OrderAllCancelIPOPO R:006", "Log.txt")
                ele = d.getElementById("passwd1")
                ele.value = m_pin

                ele = d.getElementsByName("buttonAccept").item(0)
                ele.click()

                If IE_CompleteM(ObjIE_okasan, "", 10, 10) = 1 Then
                    DebugPrint("OrderIPOPO R:013-3 ", "Log.txt")
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If
                System.Threading.Thread.Sleep(m_option_sleep)
                DebugPrint("OrderAllCancelIPOPO R:007", "Log.txt")

            Next
            OrderAllCancelIPOPO = True
            DebugPrint("OrderAllCancelIPOPO R:008", "Log.txt")
            Exit Function
        Else
            OrderAllCancelIPOPO = False
            aErr = "取消無"
            DebugPrint("OrderAllCancelIPOPO R:009", "Log.txt")
        End If
        Exit Function

' On error the reference is dropped without Quit, and False is returned with aErr filled by
' PutErrorMessage.
err1:
        OrderAllCancelIPOPO = False
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name,
                                 last_message(), Err.Description, aErr)
        ObjIE_okasan = Nothing
        Exit Function
    End Function

    ''' <summary>
    ''' Returns an eight-character yyyymmdd for a month-day mmdd, taking the year from the reference
    ''' yy/mm/dd string. When the month-day's month is later than the reference month, the previous
    ''' year is used. For example, a reference in month 03 with mmdd in month 12 gives year 20yy -
    ''' 1.
    ''' </summary>
    Public Function ymd(ByVal yymmdd As String, ByVal mmdd As String) As String

        Dim yy As Integer
        Dim mm As String
        Dim dd As String
        Dim jyo_month As String
        Dim jyo_day As String

        Dim res_year As Integer


        ' Adding 2000 converts the two-digit year to a number, so non-numeric input raises an
        ' error here.
        yy = 2000 + Left(yymmdd, 2)
        mm = Mid(yymmdd, 4, 2)
        dd = Right(yymmdd, 2)

        jyo_month = Left(mmdd, 2)
        jyo_day = Right(mmdd, 2)

        ' Two zero-padded month strings compare correctly as text, so "09" is less than or equal
        ' to "10".
        If jyo_month <= mm Then
            res_year = yy
        Else
            res_year = yy - 1
        End If
        ymd = res_year & jyo_month & jyo_day

    End Function

    ''' <summary>
    ''' Opens the IPO/PO order page for the user to look at. Afterwards the class forgets the
    ''' browser without closing it, so the window stays on that page and the next operation starts a
    ''' new browser through Login. Every error is ignored.
    ''' </summary>
    Public Sub JumpIPOPOConfirmationPage(ByVal a区分 As String)
        On Error Resume Next

        If a区分 <> "IPO" Then
            Exit Sub
        End If

        DebugPrint("JumpIPOPOConfirmationPage_okasan R:000", "Log.txt")
        Dim d As MSHTML.HTMLDocument

        d = ObjIE_okasan.Document

        Dim p_element As MSHTML.HTMLAnchorElement
        For Each p_element In d.getElementsByTagName("a")
            DebugPrint("OrderIPOPO   R:D003", "Log.txt")
            If InStr(p_element.innerText, "IPO/PO注文", CompareMethod.Text) > 0 Then
                p_element.click()
                Exit For
            End If
        Next p_element

        Call IE_Complete(ObjIE_okasan, 0, 0)
        System.Threading.Thread.Sleep(m_option_sleep)
        DebugPrint("JumpOrderComplatePage_okasan R:002", "Log.txt")

        On Error GoTo 0
        ObjIE_okasan = Nothing
    End Sub

    ''' <summary>
    ''' Maps the application, winning and reserve quantities to a status label. "--" for the
    ''' application means no application, and "" is returned. An application with both other values
    ''' "--" gives 申込中. Otherwise the numbers are compared in order: equal to the winning amount
    ''' gives 当選, equal to the reserve amount gives 補欠, more than a nonzero winning amount gives
    ''' 一部当選, more than a nonzero reserve amount with no win gives 一部補欠, and a positive application
    ''' with both zero gives 落選. For example, 300 applied with 100 won gives 一部当選.
    ''' </summary>
    Public Function getstatus(ByVal 申込数 As String, 当選数 As String, 補欠数 As String) As String
        getstatus = ""
        If 申込数 = "--" Then
            Exit Function
        End If

        If 申込数 <> "--" And 当選数 = "--" And 補欠数 = "--" Then
            getstatus = "申込中"
            Exit Function
        End If

        Dim i As Integer, i1 As Integer, i2 As Integer

        ' Commas are removed before Val, so "1,000" reads as 1000. "--" reads as 0.
        i = Val(Replace(申込数, ",", ""))
        i1 = Val(Replace(当選数, ",", ""))
        i2 = Val(Replace(補欠数, ",", ""))

        ' The winning comparison runs first, so an application that equals both amounts is
        ' reported as 当選.
        If i = i1 Then
            getstatus = "当選"
        ElseIf i = i2 Then
            getstatus = "補欠"
        ElseIf i > i1 And i1 > 0 Then
            getstatus = "一部当選"
        ElseIf i > i2 And i2 > 0 And i1 = 0 Then
            getstatus = "一部補欠"
        ElseIf i > 0 And i2 = 0 And i1 = 0 Then
            getstatus = "落選"
        End If
    End Function

    ''' <summary>
    ''' Stores the credentials in the Shared fields. The next Login copies them into the globals,
    ''' and orders and cancels use pin as the trading password.
    ''' </summary>
    Public Sub SetUserInfo(ByVal id As String, ByVal pass As String, ByVal pin As String)
        m_userid = id
        m_pass = pass
        m_pin = pin
    End Sub

End Class
