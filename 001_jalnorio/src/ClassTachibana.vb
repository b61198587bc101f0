' Drives a brokerage web site through an Internet Explorer COM object to log in, place new,
' closing and chained (parent/child) stock orders, list positions and cancel all open orders. Each
' order, listing and cancel operation first checks that the shared browser object still shows the
' site, and calls Logout then Login when it does not. It then clicks links, fills inputs and waits
' for each page before reading it. Results come back as an integer code plus a status text in
' OUT状態, with Error_Check1 and Error_Check2 turning page messages into those codes. Text
' comparison is set here, so string = comparisons throughout ignore case.
Option Compare Text
Public Class ClassTachibana
    Inherits ClassBase
    ''' <summary>
    ''' Passed with 10 and 10000 to every IE_CompleteM wait in this class; Login treats a True
    ''' return from that wait as a failed page load.
    ''' </summary>
    Const 確認文 As String = "Copyright(C)"

    ''' <summary>
    ''' Win32 cache call bound to its ANSI entry point; it takes a URL string and removes that entry
    ''' from the browser's cache.
    ''' </summary>
    Private Declare Function DeleteUrlCacheEntry Lib "wininet.dll" Alias "DeleteUrlCacheEntryA" _
    (ByVal lpszUrlName As String) As UInteger

    Private Declare Function SelectIeTab Lib "IeTabCtrl.dll" _
    (ByVal hWnd As Long, ByVal Index As Long) As Long

    Private Shared top_url As String

    Private inisw As Integer = 1
    ''' <summary>
    ''' Set to 0 at the start of Login and of each order, list and cancel operation, and set to 1 by
    ''' Login when an IE_CompleteM wait fails. After a failed re-login the callers read it to report
    ''' 失敗(IE TimeOut) instead of a login error. Login's title-polling timeout does not set it, so
    ''' that failure is reported as a login error.
    ''' </summary>
    Private timeout_flag As Integer

    Private meisai(10000, 17) As String
    Private OutTbl(10000, 11) As String

    Dim 現物SW As Integer = 0
    Dim 信用SW As Integer = 0

    '連続注文用
    Dim C_tbl(1000) As String
    Dim M_tbl(1000) As String
    Dim BS_tbl(1000) As String
    Dim k_tbl(1000) As String
    Dim S_tbl(1000) As Integer
    Dim URL_tbl(1000) As String
    Dim tmax As Integer = 0

    ''' <summary>
    ''' The credentials are Shared, so SetUserInfo on any instance changes what every instance's
    ''' Login types into the form. Login falls back to the g_Tachibana_tmp_* globals when these are
    ''' empty.
    ''' </summary>
    Protected Shared m_userid As String = ""
    Protected Shared m_pass As String = ""
    Protected Shared m_pin As String = ""
    Protected Shared mess As String = ""
    ''' <summary>
    ''' Both are overwritten with the same current page address by JumpOrderComplatePage before it
    ''' posts them.
    ''' </summary>
    Protected Shared m_Genbutsu_Url As String = ""
    Protected Shared m_Shinyou_Url As String = ""

    ''' <summary>
    ''' Only Login writes this, recording the tick count when a login attempt begins.
    ''' </summary>
    Dim start_tick As Long = 0


    '''''''''''''''''
    'ログイン処理
    '''''''''''''''
    Public Function Login() As Boolean
        ' Returns True at once when a browser object already exists, without checking the session;
        ' callers look for logout messages on the page and call Logout then Login themselves.
        ' Otherwise it creates the browser, opens the site, fills the id and password, clicks
        ' loginButton, opens the 株式 section and polls the page title. Each checked failure clears
        ' the temporary credentials, quits the browser through Logout and returns False.
        On Error GoTo err
        start_tick = DateTime.Now.Ticks
        ' Cleared here so that the callers' IE TimeOut test reflects only this attempt.
        timeout_flag = 0
        Login = False

        DebugPrint("Login   R:001 ", "Log.txt")

        'ログインIDパスワードをグローバルへ
        g_Tachibana_username = m_userid
        g_Tachibana_password = m_pass
        g_Tachibana_pincode = m_pin

        '認証用パスがないなら中止
        If CheckLogininfo("Tachibana") = False Then
            g_is_exec = False
            Login = False
            Exit Function
        End If
        DebugPrint("Login   R:002 ", "Log.txt")

        ' Set early so that an existing browser object skips the whole block below and the
        ' function reports success.
        Login = True
        If ObjIE_Tachibana Is Nothing Or IsDBNull(ObjIE_Tachibana) Then
            ' Errors are suspended around creation so that a failure is tested on the next line
            ' instead of jumping to err; the handler is re-armed once the object is in hand.
            On Error Resume Next
            ObjIE_Tachibana = CreateObject("InternetExplorer.application", "")
            If IsDBNull(ObjIE_Tachibana) Then
                Login = False
                Excelを手前に設定()
                DebugMsgBox("ログインでCreateObject(""InternetExplorer.application"")に失敗しました。接続リセットをお試しください。", vbOKOnly + vbCritical + &H40000, "")
                Exit Function
            End If

            On Error GoTo err
            ObjIE_Tachibana.Visible = m_option_ieview

            ' The second argument 4 is navNoReadFromCache, so the login page is fetched fresh
            ' instead of being taken from the cache.
            ObjIE_Tachibana.Navigate("https://tr2.e-shiten.jp/e-shiten", 4)

            ' Here and below, a True result from the wait is treated as a timeout, which sets
            ' timeout_flag before the session is torn down.
            If IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000) Then
                timeout_flag = 1
                DebugMsgBox("ログインエラーが発生しました。", vbOKOnly, "")
                'ログインに使った可能性のある認証用環境変数を消去
                ClearTmpLogininfo("Tachibana")
                Logout()
                Login = False
                Exit Function
            End If
            Threading.Thread.Sleep(m_option_sleep)

            ' This one document reference is reused for the form fill, the login click, the 株式
            ' link and the title poll.
            Dim htdoc As MSHTML.HTMLDocument
            htdoc = ObjIE_Tachibana.Document

            DebugPrint("Login   R:003 ", "Log.txt")

            If IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000) Then
                timeout_flag = 1
                Excelを手前に設定()
                DebugMsgBox("立花証券e支店へのログインに失敗しました｡", vbOKOnly + vbCritical + &H40000, "")
                'ログインに使った可能性のある認証用環境変数を消去
                ClearTmpLogininfo("tachibana")
                Logout()
                Login = False
                Exit Function
            End If
            Threading.Thread.Sleep(m_option_sleep)

            Dim elem As MSHTML.HTMLInputElement

            ' The loop stops at the password field, so the id input must come before it in
            ' document order or it is never filled. Each field takes the stored value, or the
            ' temporary global when the stored value is empty or Nothing.
            For Each elem In htdoc.getElementsByTagName("input")
                If elem.name = "kokyakuUserId" Then
                    If IsNothing(m_userid) Or m_userid = "" Then
                        elem.value = g_Tachibana_tmp_username
                    Else
                        elem.value = m_userid
                    End If
                End If

                If elem.name = "kokyakuPassword" Then
                    If IsNothing(m_pass) Or m_pass = "" Then
                        elem.value = g_Tachibana_tmp_password
                    Else
                        elem.value = m_pass
                    End If
                    Exit For
                End If
            Next

            DebugPrint("Login   R:004 ", "Log.txt")
            Dim aelm As MSHTML.HTMLAnchorElement
            ' Only the anchor with id loginButton is clicked; if none exists nothing happens, and
            ' the following wait decides the outcome.
            For Each aelm In htdoc.getElementsByTagName("a")
                If aelm.id = "loginButton" Then
                    aelm.click()
                    Exit For
                End If
            Next

            If IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000) Then
                timeout_flag = 1
                Excelを手前に設定()
                DebugMsgBox("立花証券e支店へのログインに失敗しました｡", vbOKOnly + vbCritical + &H40000, "")
                'ログインに使った可能性のある認証用環境変数を消去
                ClearTmpLogininfo("tachibana")
                Logout()
                Login = False
                Exit Function
            End If
            Threading.Thread.Sleep(m_option_sleep)

            DebugPrint("Login   R:005 ", "Log.txt")

            Dim tr As Integer
            ' tr is not checked here; a missing 株式 link shows up instead as the title poll below
            ' timing out.
            anchorButtonClick(htdoc, "alt", "株式", tr)


            If IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000) Then
                timeout_flag = 1
                Excelを手前に設定()
                DebugMsgBox("立花証券e支店へのログインに失敗しました｡", vbOKOnly + vbCritical + &H40000, "")
                'ログインに使った可能性のある認証用環境変数を消去
                ClearTmpLogininfo("tachibana")
                Logout()
                Login = False
                Exit Function
            End If
            Threading.Thread.Sleep(m_option_sleep)

            ' Polls the page title every 10 ms until it reads 株式 e支店, and gives up after ten times
            ' m_option_sleep milliseconds. With m_option_sleep at 500 the limit is 5000 ms. The
            ' start tick is held in an Object and subtracted through late binding.
            Dim oT As Object = Environment.TickCount()
            Do While True
                If htdoc.title = "株式 e支店" Then
                    Exit Do
                End If

                If (m_option_sleep * 10) < (Environment.TickCount() - oT) Then
                    DebugPrint("Login   R:005 ", "Log.txt")
                    Excelを手前に設定()
                    DebugMsgBox("立花証券e支店へのログインに失敗しました｡", vbOKOnly + vbCritical + &H40000, "")
                    'ログインに使った可能性のある認証用環境変数を消去
                    ClearTmpLogininfo("tachibana")
                    Logout()
                    Login = False
                    Exit Function
                End If

                Threading.Thread.Sleep(10)

            Loop


        End If


        DebugPrint("Login   R:098 ", "Log.txt")
        Login = True
        On Error GoTo 0
        Exit Function
' Reached on any untrapped error while the handler is armed; it shows a message box, clears the
' temporary credentials and quits the browser through Logout.
err:
        DebugPrint("Login   R:099 ", "Log.txt")
        MsgBox("ログインに失敗しました｡", vbOKOnly + vbCritical + &H40000)

        'ログインに使った可能性のある認証用環境変数を消去
        ClearTmpLogininfo("Tachibana")

        Logout()
        On Error GoTo 0
    End Function


    ''' <summary>
    ''' Quits the browser with errors ignored, since the object may already be dead. It always
    ''' clears ObjIE_Tachibana, so the next Login creates a fresh browser.
    ''' </summary>
    Public Sub Logout()
        DebugPrint("Logout   R:001 ", "Log.txt")
        If ObjIE_Tachibana IsNot Nothing And Not IsNothing(ObjIE_Tachibana) And Not IsDBNull(ObjIE_Tachibana) Then
            DebugPrint("Logout   R:002 ", "Log.txt")
            On Error Resume Next


            ObjIE_Tachibana.Quit()
            Threading.Thread.Sleep(m_option_sleep)

            On Error GoTo 0

        End If
        ObjIE_Tachibana = Nothing
        DebugPrint("Logout   R:003 ", "Log.txt")
    End Sub
    ''' <summary>
    ''' Places a new buy order (現物) or a new margin order. Returns 1 on success or in test mode, 0
    ''' when the site or a field rejects the order, -1 for bad arguments or some site messages, and
    ''' -2 for a failed login, a trapped error or a serious site message. For margin orders the sign
    ''' of aNum picks the side radio, and its absolute value is always the quantity. OUT状態 carries
    ''' the reason text.
    ''' </summary>
    Public Function OrderEntrySP(
        ByVal aCode As String, ByVal aMarket As String, ByVal aNum As Integer, ByVal a執行 As String, ByVal aValue As Double, ByVal a取引区分 As String,
        ByVal a発動後指値 As Double, ByVal aOCO執行 As String, ByVal aOCOValue As Double,
        ByVal a注文期限 As String, ByVal a口座 As String,
        ByRef OUT状態 As String) As Integer
        On Error GoTo ERR

        timeout_flag = 0
        DebugPrint("OrderEntry R:D001 ", "Log.txt")

        Dim rc As Integer = 0

        ' ConvMarketCode normalises the market argument to a letter. t and q both map to the 東証
        ' group, n, f and s map to the other three groups, and any other letter is rejected with
        ' -1.
        aMarket = ConvMarketCode(aMarket)

        Dim 市場グループ, 執行 As String

        ' An empty market is allowed only for 現物, compared against the caller's raw 取引区分 before
        ' Conv取引区分 runs; the empty group later skips the market selection.
        If aMarket = "" Then
            If (a取引区分 = "現物") Then
                市場グループ = ""
            Else
                rc = -1
                OUT状態 = "失敗(市場が指定されていません)"
                GoTo END_Renamed
            End If
        Else

            If (aMarket = "t" Or aMarket = "q") Then
                市場グループ = "東証"
            ElseIf (aMarket = "n") Then
                市場グループ = "名証"
            ElseIf (aMarket = "f") Then
                市場グループ = "福証"
            ElseIf (aMarket = "s") Then
                市場グループ = "札商"
            Else
                rc = -1
                OUT状態 = "失敗(市場指定エラー)"
                GoTo END_Renamed
            End If
        End If

        ' After conversion an empty trade type means 制度, so callers may omit it for standard
        ' margin orders.
        a取引区分 = Conv取引区分(a取引区分)

        If a取引区分 = "" Then
            a取引区分 = "制度"
        End If

        a執行 = Conv執行条件(a執行, True)

        ' Folds the full-width and lower-case spellings of OCO into one value, so later
        ' comparisons need only one form.
        If a執行 = "ＯＣＯ" Or a執行 = "OCO" Or a執行 = "ｏｃｏ" Or a執行 = "oco" Then
            a執行 = "OCO"
        End If

        If IsDBNull(aValue) Or IsNothing(aValue) Then
            aValue = 0
        End If

        ' The account must be 特定, 一般 or empty; empty leaves the page's own default account choice
        ' untouched.
        If a口座 <> "特定" And a口座 <> "一般" And a口座 <> "" Then
            rc = -1
            OUT状態 = "失敗(口座指定エラー)"
            GoTo END_Renamed
        End If

        DebugPrint("OrderEntry R:D002 ", "Log.txt")
        ' Errors are ignored while probing the existing browser. If its page is not on the site's
        ' path, the reference is dropped, which forces the Logout and Login below.
        On Error Resume Next
        Dim htdoc As MSHTML.HTMLDocument
        htdoc = ObjIE_Tachibana.Document

        If InStr(htdoc.url, "e-shiten.jp/e-shiten", CompareMethod.Text) = 0 Then
            ObjIE_Tachibana = Nothing
        End If
        ' GoTo 0 followed by GoTo ERR re-arms the normal handler after the probe.
        On Error GoTo 0
        On Error GoTo ERR
        ' After a failed re-login, timeout_flag tells a page-wait timeout apart from any other
        ' login failure; both return -2.
        If ObjIE_Tachibana Is Nothing Or IsDBNull(ObjIE_Tachibana) Then
            Logout()
            If Login() = False Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbOKOnly + vbCritical + &H40000, "")
                    OUT状態 = "ログインエラー"
                Else
                    OUT状態 = "失敗(IE TimeOut)"
                End If
                rc = -2
                GoTo END_Renamed
            End If
        End If

        ' Brings the browser window to the front before any clicking.
        SetForegroundWindow(ObjIE_Tachibana.HWND)
        htdoc = ObjIE_Tachibana.Document
        OUT状態 = "処理中"

        DebugPrint("OrderEntry R:D003 ", "Log.txt")

        Dim tr As Integer
        ' Each order starts from the 株式 top page so that the following link clicks find their
        ' targets. The tr results of these link clicks are not checked along this path.
        anchorButtonClick(htdoc, "alt", "株式", tr)
        IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
        Threading.Thread.Sleep(m_option_sleep)

        ' These two texts mean the session ended or collided with another login; the code logs in
        ' again and repeats the step to the 株式 page.
        If InStr(htdoc.body.innerHTML, "自動的にログアウトされました") <> 0 Or
            InStr(htdoc.body.innerHTML, "すでにログインされた状態となっております") <> 0 Then
            DebugPrint("OrderEntry R:D003-1 ", "Log.txt")

            Logout()
            If Login() = False Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbOKOnly + vbCritical + &H40000, "")
                    OUT状態 = "ログインエラー"
                Else
                    OUT状態 = "失敗(IE TimeOut)"
                End If
                rc = -2
                GoTo END_Renamed
            End If

            htdoc = ObjIE_Tachibana.Document
            anchorButtonClick(htdoc, "alt", "株式", tr)
            IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
            Threading.Thread.Sleep(m_option_sleep)
        End If


        ' 現物 orders go through 現物取引 and then the 買付注文 text link, and all others through 信用取引 and
        ' then 新規注文, so this method places only buys for 現物.
        If a取引区分 = "現物" Then
            anchorButtonClick(htdoc, "alt", "現物取引", tr)
            IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
            Threading.Thread.Sleep(m_option_sleep)
            anchorButtonClick(htdoc, "text", "買付注文", tr)
            IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
            Threading.Thread.Sleep(m_option_sleep)
        Else
            anchorButtonClick(htdoc, "alt", "信用取引", tr)
            IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
            Threading.Thread.Sleep(m_option_sleep)
            anchorButtonClick(htdoc, "alt", "新規注文", tr)
            IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
            Threading.Thread.Sleep(m_option_sleep)
        End If

        DebugPrint("OrderEntry R:D004 ", "Log.txt")
        ' The stock code goes into searchIssueCode and RS_Search submits it; the reply page shows
        ' either the order form or a message in errorMessageArea.
        InputData(htdoc, "name", "searchIssueCode", aCode, tr)
        InputButtonClick(htdoc, "ID", "RS_Search", tr)
        IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
        Threading.Thread.Sleep(m_option_sleep)

        Dim en_einput As MSHTML.HTMLInputElement
        Dim messtr As String

        Dim ErrorDiv As MSHTML.HTMLDivElement
        messtr = ""
        ErrorDiv = htdoc.getElementById("errorMessageArea")

        ' The two 取扱い texts become one fixed status, and any other message is passed through in
        ' brackets; all of these return 0 as a site rejection.
        If ErrorDiv IsNot Nothing Then
            messtr = ErrorDiv.innerText
        End If

        If messtr <> "" Then
            If InStr(ErrorDiv.innerText, "ご指定の銘柄の買付は、弊社ではお取扱いできません") > 0 Then
                OUT状態 = "失敗(取扱のない銘柄です)"
            ElseIf InStr(ErrorDiv.innerText, "ご指定の銘柄は弊社ではお取扱いできません") > 0 Then
                OUT状態 = "失敗(取扱のない銘柄です)"
            Else
                OUT状態 = "失敗(" & ErrorDiv.innerText & ")"
            End If
            rc = 0
            GoTo END_Renamed
        End If

        ' tr is reset so that only SelectItemT's result counts. When the group is empty the
        ' selection is skipped and the page default stays.
        tr = 0
        If 市場グループ <> "" Then
            SelectItemT(htdoc, "sizyouC", 市場グループ, tr)
        End If

        If tr > 0 Then
            OUT状態 = "失敗(市場指定エラー)"
            rc = 0
            GoTo END_Renamed
        End If
        DebugPrint("OrderEntry R:D005 ", "Log.txt")
        ' Opens the form tab for the execution type: 逆指 for stop orders, 通常+逆指値 for OCO, and 通常
        ' for everything else.
        If a執行 = "逆指" Then
            anchorButtonClick(htdoc, "alt", "逆指値", tr)
            IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
            Threading.Thread.Sleep(m_option_sleep)
        ElseIf a執行 = "OCO" Then
            anchorButtonClick(htdoc, "alt", "通常+逆指値", tr)
            IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
            Threading.Thread.Sleep(m_option_sleep)
        Else
            anchorButtonClick(htdoc, "alt", "通常", tr)
            IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
            Threading.Thread.Sleep(m_option_sleep)
        End If

        ' For margin orders only 制度 is accepted after conversion. A positive aNum clicks the first
        ' baibaiBensaiKubun input, and zero or a negative value clicks the second; zero is then
        ' rejected at the quantity step just below.
        If a取引区分 <> "現物" Then
            DebugPrint("OrderEntry R:D006 ", "Log.txt")
            If a取引区分 = "制度" Then
                If aNum > 0 Then
                    en_einput = htdoc.getElementsByName("baibaiBensaiKubun").item(0)
                Else
                    en_einput = htdoc.getElementsByName("baibaiBensaiKubun").item(1)
                End If
                If en_einput IsNot Nothing Then en_einput.click()

            Else
                OUT状態 = "失敗(不正な取引区分)"
                rc = 0
                GoTo END_Renamed
            End If
        End If

        Dim n As Integer

        DebugPrint("OrderEntry R:D007 ", "Log.txt")

        ' n selects among same-named fields and counts only fields with that name: 0 for 通常, 1 for
        ' 逆指, 2 for OCO. The OCO branch below passes index 1, not n, for orderPrice,
        ' gyakusasiZyoukenPrice and the related fields.
        If a執行 = "逆指" Then
            n = 1
        ElseIf a執行 = "OCO" Then
            n = 2
        Else
            n = 0 '通常
        End If

        ' The quantity is the absolute value formatted by Str and Trim: aNum -200 gives Str(200) =
        ' " 200", and Trim leaves "200".
        If aNum = 0 Then
            OUT状態 = "失敗(数量が指定されていません。)"
            rc = 0
            GoTo END_Renamed
        Else
            InputDataN(htdoc, "name", "orderSuryou", n, Trim(Str(Math.Abs(aNum))), tr)
        End If

        DebugPrint("OrderEntry R:D008 ", "Log.txt")

        ' orderPriceKubun 1 goes with 成行, 寄成 and 引成, and 2 goes with the priced types. The
        ' sikkouZyouken option values pair 0 with 成行 and 指値, 2 with 寄成 and 寄指, 4 with 引成 and 引指,
        ' and 6 with 不成 and 指成. tr from these calls is not checked, so a missing field does not
        ' stop the order.
        Select Case a執行
            Case "成行"
                RadioClick(htdoc, "orderPriceKubun", "1", tr)
                SelectItem(htdoc, "sikkouZyouken", "0", tr)
            Case "寄成"
                RadioClick(htdoc, "orderPriceKubun", "1", tr)
                SelectItem(htdoc, "sikkouZyouken", "2", tr)
            Case "引成"
                RadioClick(htdoc, "orderPriceKubun", "1", tr)
                SelectItem(htdoc, "sikkouZyouken", "4", tr)
            Case "指値"
                RadioClick(htdoc, "orderPriceKubun", "2", tr)
                InputData(htdoc, "name", "orderPrice", Trim(Str(aValue)), tr)
                SelectItem(htdoc, "sikkouZyouken", "0", tr)
            Case "不成", "指成"
                RadioClick(htdoc, "orderPriceKubun", "2", tr)
                InputData(htdoc, "name", "orderPrice", Trim(Str(aValue)), tr)
                SelectItem(htdoc, "sikkouZyouken", "6", tr)
            Case "寄指" '現物だけ
                RadioClick(htdoc, "orderPriceKubun", "2", tr)
                InputData(htdoc, "name", "orderPrice", Trim(Str(aValue)), tr)
                SelectItem(htdoc, "sikkouZyouken", "2", tr)
            Case "引指" '現物だけ
                RadioClick(htdoc, "orderPriceKubun", "2", tr)
                InputData(htdoc, "name", "orderPrice", Trim(Str(aValue)), tr)
                SelectItem(htdoc, "sikkouZyouken", "4", tr)
            ' aValue is the trigger price. A positive a発動後指値 selects option 2 and enters that
            ' price; otherwise option 1 is selected.
            Case "逆指"
                InputData(htdoc, "name", "gyakusasiZyoukenPrice", Trim(Str(aValue)), tr)
                If a発動後指値 > 0 Then
                    RadioClick(htdoc, "gyakusasiPriceKubun", "2", tr)
                    InputData(htdoc, "name", "gyakusasiOrderPrice", Trim(Str(a発動後指値)), tr)
                Else
                    RadioClick(htdoc, "gyakusasiPriceKubun", "1", tr)
                End If
            ' For OCO, aValue is the plain limit price and aOCOValue is the trigger. An empty
            ' aOCO執行 counts as 指値, and anything other than 指値 or 不成 fails with 0.
            Case "OCO"
                InputDataN(htdoc, "name", "orderPrice", 1, Trim(Str(aValue)), tr)

                If aOCO執行 = "指値" Or aOCO執行 = "" Then
                    SelectItemN(htdoc, "sikkouZyouken", 1, "0", tr)
                ElseIf aOCO執行 = "不成" Then
                    SelectItemN(htdoc, "sikkouZyouken", 1, "6", tr)
                Else
                    rc = 0
                    OUT状態 = "失敗(不正なOCO執行)"
                    GoTo END_Renamed
                End If
                InputDataN(htdoc, "name", "gyakusasiZyoukenPrice", 1, Trim(Str(aOCOValue)), tr)

                If a発動後指値 > 0 Then
                    RadioClickN(htdoc, "gyakusasiPriceKubun", 1, "2", tr)
                    InputDataN(htdoc, "name", "gyakusasiOrderPrice", 1, Trim(Str(a発動後指値)), tr)
                Else
                    RadioClickN(htdoc, "gyakusasiPriceKubun", 1, "1", tr)
                End If
            Case Else
                rc = 0
                OUT状態 = "失敗(不正な執行)"
                GoTo END_Renamed
        End Select

        DebugPrint("OrderEntry R:D009 ", "Log.txt")
        ' Empty or 当日 keeps the page default. Any other value must equal an option value of the
        ' n-th orderExpireDay list; otherwise SelectItemN sets tr to 1 and the order fails.
        If a注文期限 = "" Or a注文期限 = "当日" Then
        Else
            SelectItemN(htdoc, "orderExpireDay", n, a注文期限, tr)
            If tr = 1 Then
                rc = 0
                OUT状態 = "失敗(注文期限エラー)"
                GoTo END_Renamed
            End If
        End If

        DebugPrint("OrderEntry R:D010 ", "Log.txt")

        ' tr is reset so that a leftover 1 from earlier steps cannot be read as an account error.
        ' 特定 clicks value 1 and 一般 clicks value 3 of zyoutoekiKazeiC in the current tab.
        tr = 0
        If a口座 = "" Then
            '口座区分なし
        ElseIf a口座 = "特定" Then
            RadioClickN(htdoc, "zyoutoekiKazeiC", n, "1", tr)
        ElseIf a口座 = "一般" Then
            RadioClickN(htdoc, "zyoutoekiKazeiC", n, "3", tr)
        End If

        If tr = 1 Then
            OUT状態 = "失敗(" & a口座 & "口座は指定できません)"
            rc = 0
            GoTo END_Renamed
        End If

        DebugPrint("OrderEntry R:D011 ", "Log.txt")
        ' The second password comes from g_Tachibana_pincode, the copy of the stored pin that
        ' Login made.
        InputDataN(htdoc, "name", "secondPassword", n, g_Tachibana_pincode, tr)

        DebugPrint("OrderEntry R:D012 ", "Log.txt")
        Dim order_aelm As MSHTML.HTMLAnchorElement
        ' Each tab has its own submit anchor: A for 通常, B for 逆指 and C for OCO.
        If a執行 = "逆指" Then
            order_aelm = htdoc.getElementById("orderButtonB")
        ElseIf a執行 = "OCO" Then
            order_aelm = htdoc.getElementById("orderButtonC")
        Else
            order_aelm = htdoc.getElementById("orderButtonA")
        End If

        ' When the label 確認画面を省略する sits near the submit button, all three skipConfirmation inputs
        ' are clicked by index 0 to 2, one per tab. The steps after the submit handle both a
        ' confirmation page and a direct acceptance page.
        If InStr(order_aelm.parentElement.parentElement.outerHTML, "確認画面を省略する") > 0 Then
            en_einput = htdoc.getElementsByName("skipConfirmation").item(0)
            en_einput.click()

            en_einput = htdoc.getElementsByName("skipConfirmation").item(1)
            en_einput.click()

            en_einput = htdoc.getElementsByName("skipConfirmation").item(2)
            en_einput.click()
        End If

        DebugPrint("OrderEntry R:D013 ", "Log.txt")
        ' Test mode fills the whole form but never clicks submit, and returns 1 with テスト成功.
        If m_option_Testmode Then
            rc = 1
            OUT状態 = "テスト成功"
            DebugPrint("OrderEntry R:D016 ", "Log.txt")
        Else
            order_aelm.click()
            IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
            Threading.Thread.Sleep(m_option_sleep)

            ' This acceptance text appears when the order is taken at once as pending on a parent
            ' order, so no confirmation step follows.
            If InStr(htdoc.body.innerText, "に受け付けました。親注文が全部成立となった後、発注されます。") > 0 Then
                'OK、なにもしない
                DebugPrint("OrderEntry R:D014 ", "Log.txt")
                rc = 1
            Else
                ' Error_Check1 returns 1 only on the confirmation page. Any other code leaves the
                ' function at once, skipping the final sleep and the move to the inquiry page.
                Error_Check1(htdoc, rc, OUT状態)
                If rc <> 1 Then
                    DebugPrint("OrderEntry R:D015 ", "Log.txt")
                    OrderEntrySP = rc
                    Exit Function
                End If

                ' 注文発注 confirms the order; Error_Check2 returns 1 only when the completion page's
                ' inquiry link text is present.
                anchorButtonClick(htdoc, "alt", "注文発注", tr)
                IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
                Threading.Thread.Sleep(m_option_sleep)
                DebugPrint("OrderEntry R:D017 ", "Log.txt")
                Error_Check2(htdoc, rc, OUT状態)
                If rc <> 1 Then
                    DebugPrint("OrderEntry R:D018 ", "Log.txt")
                    OrderEntrySP = rc
                    Exit Function
                End If
            End If

            OUT状態 = "成功"
            DebugPrint("OrderEntry R:D019 ", "Log.txt")

        End If

        '入力画面へ
        anchorButtonClick(htdoc, "alt", "照会、訂正、取消", tr)
        ' Success and test mode both end here after moving to the 照会、訂正、取消 page; the failure jumps
        ' to END_Renamed skip this move.
        IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
        Threading.Thread.Sleep(m_option_sleep)
        DebugPrint("OrderEntry R:D098 ", "Log.txt")

' Common exit for validation and page failures: it logs, waits m_option_sleep once more and
' returns rc as set.
END_Renamed:
        DebugPrint("OrderEntry R:D099 ", "Log.txt")
        On Error GoTo 0
        Threading.Thread.Sleep(m_option_sleep)
        OrderEntrySP = rc
        On Error GoTo 0
        Exit Function
' Any trapped error is logged through PutErrorMessage with this class and method name, OUT状態 is
' passed along with it, and the result is -2.
ERR:
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message(), Err.Description, OUT状態)

        On Error GoTo 0
        rc = -2
        OrderEntrySP = rc
    End Function

    '返済注文
    Public Function OrderExitSP(
        ByVal aCode As String, ByVal aMarket As String, ByVal aNum As Integer, ByVal a執行 As String, ByVal aValue As Double, ByVal a取引区分 As String,
        ByVal a発動後指値 As Double, ByVal aOCO執行 As String, ByVal aOCOValue As Double,
        ByVal a注文期限 As String, ByRef OUT状態 As String) As Integer
        ' Closes a position: 現物 holdings through 売付注文, margin positions through 返済注文. A positive
        ' aNum targets 売建 positions and a negative one 買建, and its absolute value is the quantity;
        ' only 制度 positions in the requested market match, and the first matching row is used.
        ' Validation, re-login, form filling, submit and return codes follow OrderEntrySP, except
        ' that there is no account argument and the quantity always goes to the first orderSuryou
        ' field.
        On Error GoTo ERR

        timeout_flag = 0
        DebugPrint("OrderExit R:D001 ", "Log.txt")

        Dim rc As Integer = 0

        aMarket = ConvMarketCode(aMarket)

        Dim 市場グループ, 執行 As String

        If aMarket = "" Then
            If (a取引区分 = "現物") Then
                市場グループ = ""
            Else
                rc = -1
                OUT状態 = "失敗(市場が指定されていません)"
                GoTo END_Renamed
            End If
        Else

            If (aMarket = "t" Or aMarket = "q") Then
                市場グループ = "東証"
            ElseIf (aMarket = "n") Then
                市場グループ = "名証"
            ElseIf (aMarket = "f") Then
                市場グループ = "福証"
            ElseIf (aMarket = "s") Then
                市場グループ = "札商"
            Else
                rc = -1
                OUT状態 = "失敗(市場指定エラー)"
                GoTo END_Renamed
            End If
        End If

        a取引区分 = Conv取引区分(a取引区分)

        If a取引区分 = "" Then
            a取引区分 = "制度"
        End If

        a執行 = Conv執行条件(a執行, True)

        If a執行 = "ＯＣＯ" Or a執行 = "OCO" Or a執行 = "ｏｃｏ" Or a執行 = "oco" Then
            a執行 = "OCO"
        End If

        If IsDBNull(aValue) Or IsNothing(aValue) Then
            aValue = 0
        End If

        DebugPrint("OrderExit R:D002 ", "Log.txt")
        On Error Resume Next
        Dim htdoc As MSHTML.HTMLDocument
        htdoc = ObjIE_Tachibana.Document

        If InStr(htdoc.url, "e-shiten.jp/e-shiten", CompareMethod.Text) = 0 Then
            ObjIE_Tachibana = Nothing
        End If
        On Error GoTo 0
        On Error GoTo ERR
        If ObjIE_Tachibana Is Nothing Or IsDBNull(ObjIE_Tachibana) Then
            Logout()
            If Login() = False Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    MsgBox("エラーが発生しました。接続リセットをお試しください", vbOKOnly + vbCritical + &H40000)
                    OUT状態 = "ログインエラー"
                Else
                    OUT状態 = "失敗(IE TimeOut)"
                End If
                rc = -2
                GoTo END_Renamed
            End If
        End If

        SetForegroundWindow(ObjIE_Tachibana.HWND)

        Dim order_aelm As MSHTML.HTMLAnchorElement
        order_aelm = Nothing

        htdoc = ObjIE_Tachibana.Document

        OUT状態 = "処理中"

        On Error GoTo ERR
        timeout_flag = 0
        DebugPrint("OrderExit R:D003 ", "Log.txt")
        rc = 0

        htdoc = ObjIE_Tachibana.Document

        OUT状態 = "処理中"

        DebugPrint("OrderExit R:D004 ", "Log.txt")
        Dim tr As Integer
        anchorButtonClick(htdoc, "alt", "株式", tr)
        IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
        Threading.Thread.Sleep(m_option_sleep)

        If InStr(htdoc.body.innerHTML, "自動的にログアウトされました") <> 0 Or
            InStr(htdoc.body.innerHTML, "すでにログインされた状態となっております") <> 0 Then
            DebugPrint("OrderExit R:D004-1 ", "Log.txt")

            Logout()
            If Login() = False Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbOKOnly + vbCritical + &H40000, "")
                    OUT状態 = "ログインエラー"
                Else
                    OUT状態 = "失敗(IE TimeOut)"
                End If
                rc = -2
                GoTo END_Renamed
            End If

            htdoc = ObjIE_Tachibana.Document
            anchorButtonClick(htdoc, "alt", "株式", tr)
            IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
            Threading.Thread.Sleep(m_option_sleep)
        End If

        If a取引区分 = "現物" Then
            anchorButtonClick(htdoc, "alt", "現物取引", tr)
            IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
            Threading.Thread.Sleep(m_option_sleep)
            anchorButtonClick(htdoc, "alt", "売付注文", tr)
            IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
            Threading.Thread.Sleep(m_option_sleep)
        Else
            anchorButtonClick(htdoc, "alt", "信用取引", tr)
            IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
            Threading.Thread.Sleep(m_option_sleep)
            anchorButtonClick(htdoc, "alt", "返済注文", tr)
            IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
            Threading.Thread.Sleep(m_option_sleep)
        End If


        DebugPrint("OrderExit R:D005 ", "Log.txt")
        ' Here the code goes into issueCode, and the 実行 link lists matching holdings or positions
        ' instead of opening an order form.
        InputData(htdoc, "name", "issueCode", aCode, tr)
        anchorButtonClick(htdoc, "alt", "実行", tr)
        IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
        Threading.Thread.Sleep(m_option_sleep)

        DebugPrint("OrderExit R:D006 ", "Log.txt")

        Dim ErrorDiv As MSHTML.HTMLDivElement
        ErrorDiv = htdoc.getElementById("errorMessageArea")
        Dim en_einput As MSHTML.HTMLInputElement
        Dim en_aelm As MSHTML.HTMLAnchorElement
        ' 表示対象データはございません means there is nothing to close and is reported per type; other messages
        ' pass through. Both return 0.
        If ErrorDiv.innerText <> "" Then
            If InStr(ErrorDiv.innerText, "表示対象データはございません") > 0 Then
                If a取引区分 = "現物" Then
                    OUT状態 = "失敗(保有株式なし)"
                Else
                    OUT状態 = "失敗(保有建玉なし)"
                End If
            Else
                OUT状態 = "失敗(" & ErrorDiv.innerText & ")"
            End If
            rc = 0
            GoTo END_Renamed
        End If

        DebugPrint("OrderExit R:D007 ", "Log.txt")

        ' For 現物 the first 売付 link opens the sell form; when none is found tr is 1 and the result
        ' is -1.
        If a取引区分 = "現物" Then
            '在庫選択
            anchorButtonClick(htdoc, "text", "売付", tr)
            IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)

            If tr = 1 Then
                rc = -1
                OUT状態 = "失敗(売却対象の株式なし)"
                GoTo END_Renamed
            End If

        Else

            ' Each 返済 or 全部返済 link is followed three parents up to its table row. Cell 3 is the
            ' market, and cell 6 is cut twice with cutoff, once ending at and once starting from
            ' its line break; the two parts are compared with the wanted side and with 制度.
            Dim market, 買建玉, 制度一般, 対象建玉, 対象区分 As String
            Dim hit As Integer
            market = ""
            買建玉 = ""
            制度一般 = ""
            hit = 0
            対象建玉 = ""
            対象区分 = "制度"
            If aNum > 0 Then
                対象建玉 = "売建"
            Else
                対象建玉 = "買建"
            End If

            hit = 0
            en_einput = Nothing
            For Each en_aelm In htdoc.getElementsByTagName("a")
                If en_aelm.innerText = "返済" Or en_aelm.innerText = "全部返済" Then
                    Dim htrow_e As MSHTML.HTMLTableRow
                    htrow_e = en_aelm.parentElement.parentElement.parentElement
                    Dim ra_si As Integer = 0
                    Dim ac_einput As MSHTML.HTMLTableCell
                    For Each ac_einput In htrow_e.getElementsByTagName("td")
                        If ra_si = 3 Then
                            market = ac_einput.innerText
                        ElseIf ra_si = 6 Then
                            Dim cut1 As Integer = 0
                            Dim cut2 As Integer = 0
                            買建玉 = cutoff(ac_einput.innerText, "", vbCrLf, 1, cut1, cut2)
                            cut2 = 0
                            cut1 = 0
                            制度一般 = cutoff(ac_einput.innerText, vbCrLf, "", 1, cut2, cut1)
                        End If
                        ra_si = ra_si + 1
                    Next
                    ' The first row matching market, side and 制度 ends the scan. Exit For leaves
                    ' en_aelm on that row's link, which is clicked after the loop.
                    If market = 市場グループ And 買建玉 = 対象建玉 And 制度一般 = 対象区分 Then
                        hit = 1
                        Exit For
                    End If
                End If
            Next

            If hit = 0 Then
                OUT状態 = "失敗(建玉なし)"
                rc = 0
                GoTo END_Renamed
            End If

            en_aelm.click()
            IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
            Threading.Thread.Sleep(m_option_sleep)

        End If


        DebugPrint("OrderExit R:D008 ", "Log.txt")
        If a執行 = "逆指" Then
            anchorButtonClick(htdoc, "alt", "逆指値", tr)
            IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
            Threading.Thread.Sleep(m_option_sleep)
        ElseIf a執行 = "OCO" Then
            anchorButtonClick(htdoc, "alt", "通常+逆指値", tr)
            IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
            Threading.Thread.Sleep(m_option_sleep)
        Else
            anchorButtonClick(htdoc, "alt", "通常", tr)
            IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
            Threading.Thread.Sleep(m_option_sleep)
        End If

        DebugPrint("OrderExit R:D009 ", "Log.txt")

        Dim n As Integer
        If a執行 = "逆指" Then
            n = 1
        ElseIf a執行 = "OCO" Then
            n = 2
        Else
            n = 0 '通常
        End If


        If aNum = 0 Then
            OUT状態 = "失敗(数量が指定されていません。)"
            rc = 0
            GoTo END_Renamed
        Else
            ' Unlike OrderEntrySP, the quantity always goes into the first orderSuryou whichever
            ' tab is open. onchange is fired by hand because setting value from script does not
            ' raise it.
            en_einput = htdoc.getElementsByName("orderSuryou").item(0)
            en_einput.value = Trim(Str(Math.Abs(aNum)))
            en_einput.FireEvent("onchange")
        End If

        DebugPrint("OrderExit R:D010 ", "Log.txt")
        Select Case a執行
            Case "成行"
                RadioClick(htdoc, "orderPriceKubun", "1", tr)
                SelectItem(htdoc, "sikkouZyouken", "0", tr)
            Case "寄成"
                RadioClick(htdoc, "orderPriceKubun", "1", tr)
                SelectItem(htdoc, "sikkouZyouken", "2", tr)
            Case "引成"
                RadioClick(htdoc, "orderPriceKubun", "1", tr)
                SelectItem(htdoc, "sikkouZyouken", "4", tr)
            Case "指値"
                RadioClick(htdoc, "orderPriceKubun", "2", tr)
                InputData(htdoc, "name", "orderPrice", Trim(Str(aValue)), tr)
                SelectItem(htdoc, "sikkouZyouken", "0", tr)
            Case "不成", "指成"
                RadioClick(htdoc, "orderPriceKubun", "2", tr)
                InputData(htdoc, "name", "orderPrice", Trim(Str(aValue)), tr)
                SelectItem(htdoc, "sikkouZyouken", "6", tr)
            Case "寄指" '現物だけ
                RadioClick(htdoc, "orderPriceKubun", "2", tr)
                InputData(htdoc, "name", "orderPrice", Trim(Str(aValue)), tr)
                SelectItem(htdoc, "sikkouZyouken", "2", tr)
            Case "引指" '現物だけ
                RadioClick(htdoc, "orderPriceKubun", "2", tr)
                InputData(htdoc, "name", "orderPrice", Trim(Str(aValue)), tr)
                SelectItem(htdoc, "sikkouZyouken", "4", tr)
            Case "逆指"
                InputData(htdoc, "name", "gyakusasiZyoukenPrice", Trim(Str(aValue)), tr)
                If a発動後指値 > 0 Then
                    RadioClick(htdoc, "gyakusasiPriceKubun", "2", tr)
                    InputData(htdoc, "name", "gyakusasiOrderPrice", Trim(Str(a発動後指値)), tr)
                Else
                    RadioClick(htdoc, "gyakusasiPriceKubun", "1", tr)
                End If
            Case "OCO"
                InputDataN(htdoc, "name", "orderPrice", 1, Trim(Str(aValue)), tr)

                If aOCO執行 = "指値" Or aOCO執行 = "" Then
                    SelectItemN(htdoc, "sikkouZyouken", 1, "0", tr)
                ElseIf aOCO執行 = "不成" Then
                    SelectItemN(htdoc, "sikkouZyouken", 1, "6", tr)
                Else
                    rc = 0
                    OUT状態 = "失敗(不正なOCO執行)"
                    GoTo END_Renamed
                End If
                InputDataN(htdoc, "name", "gyakusasiZyoukenPrice", 1, Trim(Str(aOCOValue)), tr)

                If a発動後指値 > 0 Then
                    RadioClickN(htdoc, "gyakusasiPriceKubun", 1, "2", tr)
                    InputDataN(htdoc, "name", "gyakusasiOrderPrice", 1, Trim(Str(a発動後指値)), tr)
                Else
                    RadioClickN(htdoc, "gyakusasiPriceKubun", 1, "1", tr)
                End If
            Case Else
                rc = 0
                OUT状態 = "失敗(不正な執行)"
                GoTo END_Renamed
        End Select

        DebugPrint("OrderExit R:D011 ", "Log.txt")
        If a注文期限 = "" Or a注文期限 = "当日" Then
        Else
            SelectItemN(htdoc, "orderExpireDay", n, a注文期限, tr)
            If tr = 1 Then
                rc = 0
                OUT状態 = "失敗(注文期限エラー)"
                GoTo END_Renamed
            End If
        End If

        InputDataN(htdoc, "name", "secondPassword", n, g_Tachibana_pincode, tr)

        If a執行 = "逆指" Then
            order_aelm = htdoc.getElementById("orderButtonB")
        ElseIf a執行 = "OCO" Then
            order_aelm = htdoc.getElementById("orderButtonC")
        Else
            order_aelm = htdoc.getElementById("orderButtonA")
        End If

        If InStr(order_aelm.parentElement.parentElement.outerHTML, "確認画面を省略する") > 0 Then
            en_einput = htdoc.getElementsByName("skipConfirmation").item(0)
            en_einput.click()

            en_einput = htdoc.getElementsByName("skipConfirmation").item(1)
            en_einput.click()

            en_einput = htdoc.getElementsByName("skipConfirmation").item(2)
            en_einput.click()
        End If

        DebugPrint("OrderExit R:D012 ", "Log.txt")
        If m_option_Testmode Then
            rc = 1
            OUT状態 = "テスト成功"
            DebugPrint("OrderExit R:D016 ", "Log.txt")
        Else
            DebugPrint("OrderExit R:D015 ", "Log.txt")
            order_aelm.click()
            IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
            Threading.Thread.Sleep(m_option_sleep)

            DebugPrint("OrderExit R:D013 ", "Log.txt")
            If InStr(htdoc.body.innerText, "に受け付けました。親注文が全部成立となった後、発注されます。") > 0 Then
                'OK、なにもしない
                DebugPrint("OrderExit R:D013-1 ", "Log.txt")
                rc = 1
            Else
                Error_Check1(htdoc, rc, OUT状態)
                If rc <> 1 Then
                    DebugPrint("OrderExit R:D014 ", "Log.txt")
                    OrderExitSP = rc
                    Exit Function
                End If

                anchorButtonClick(htdoc, "alt", "注文発注", tr)
                IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
                Threading.Thread.Sleep(m_option_sleep)


                DebugPrint("OrderEntry R:D017 ", "Log.txt")
                Error_Check2(htdoc, rc, OUT状態)
                If rc <> 1 Then
                    DebugPrint("OrderExit R:D018 ", "Log.txt")
                    OrderExitSP = rc
                    Exit Function
                End If

            End If
            OUT状態 = "成功"
        End If

        '入力画面へ
        anchorButtonClick(htdoc, "alt", "照会、訂正、取消", tr)
        IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
        Threading.Thread.Sleep(m_option_sleep)
        DebugPrint("OrderExit R:D098 ", "Log.txt")

END_Renamed:
        DebugPrint("OrderExit R:D099 ", "Log.txt")
        Threading.Thread.Sleep(m_option_sleep)
        OrderExitSP = rc
        On Error GoTo 0
        Exit Function
ERR:
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message(), Err.Description, OUT状態)

        On Error GoTo 0
        rc = -2
        OrderExitSP = rc

    End Function


    Public Function OrderRenzoku(
        ByVal aOyaCode As String, ByVal aOyaMarket As String, ByVal aOyaNum As Integer, ByVal aOyaDateTime As String, ByVal aOya取引区分 As String,
        ByVal aCode As String, ByVal aMarket As String, ByVal aNum As Integer, ByVal a執行 As String, ByVal aValue As Double, ByVal a取引区分 As String,
        ByRef OUT状態 As String) As Integer
        ' Attaches a child order to an existing parent order on the 連続注文 page. The parent is found
        ' by code, market, absolute quantity and a side text derived from aOya取引区分 and the sign of
        ' aOyaNum. With aOyaDateTime empty the first match wins, otherwise the match closest in
        ' days. The child form is then chosen from a取引区分 and filled; a 制度返済 child may be split
        ' over several position lots, each submitted in turn. Return codes follow OrderEntrySP.
        On Error GoTo ERR

        timeout_flag = 0
        DebugPrint("OrderRenzoku R:D001 ", "Log.txt")

        Dim rc As Integer = 0

        Dim 市場グループ, 市場グループO, 執行 As String

        Dim stk_市場, temp_色, stk_売買 As String
        stk_市場 = ""
        temp_色 = ""
        stk_売買 = ""

        aOyaMarket = ConvMarketCode(aOyaMarket)

        ' An empty parent market leaves its group empty, so only rows whose market text is also
        ' empty can match later.
        If aOyaMarket = "" Then
            市場グループO = ""
        Else

            If (aOyaMarket = "t" Or aOyaMarket = "q") Then
                市場グループO = "東証"
            ElseIf (aOyaMarket = "n") Then
                市場グループO = "名証"
            ElseIf (aOyaMarket = "f") Then
                市場グループO = "福証"
            ElseIf (aOyaMarket = "s") Then
                市場グループO = "札商"
            Else
                rc = -1
                OUT状態 = "失敗(市場指定エラー)"
                GoTo END_Renamed
            End If
        End If

        aMarket = ConvMarketCode(aMarket)

        ' An empty child market is allowed for 現物, and for 返済 the child inherits the parent's
        ' group.
        If aMarket = "" Then
            If (a取引区分 = "現物") Then
                市場グループ = ""
            ElseIf (a取引区分 = "返済") Then
                市場グループ = 市場グループO
            Else
                rc = -1
                OUT状態 = "失敗(市場が指定されていません)"
                GoTo END_Renamed
            End If
        Else

            If (aMarket = "t" Or aMarket = "q") Then
                市場グループ = "東証"
            ElseIf (aMarket = "n") Then
                市場グループ = "名証"
            ElseIf (aMarket = "f") Then
                市場グループ = "福証"
            ElseIf (aMarket = "s") Then
                市場グループ = "札商"
            Else
                rc = -1
                OUT状態 = "失敗(市場指定エラー)"
                GoTo END_Renamed
            End If
        End If

        ' Unlike the other order methods, the child's a取引区分 is not converted, so it must already
        ' be 返済 or 現物, or contain 制度.
        a執行 = Conv執行条件(a執行, True)

        If a執行 = "ＯＣＯ" Or a執行 = "OCO" Or a執行 = "ｏｃｏ" Or a執行 = "oco" Then
            a執行 = "OCO"
        End If

        If IsDBNull(aValue) Or IsNothing(aValue) Then
            aValue = 0
        End If

        DebugPrint("OrderRenzoku R:D002 ", "Log.txt")
        On Error Resume Next
        Dim htdoc As MSHTML.HTMLDocument
        htdoc = ObjIE_Tachibana.Document

        If InStr(htdoc.url, "e-shiten.jp/e-shiten", CompareMethod.Text) = 0 Then
            ObjIE_Tachibana = Nothing
        End If
        On Error GoTo 0
        On Error GoTo ERR
        If ObjIE_Tachibana Is Nothing Or IsDBNull(ObjIE_Tachibana) Then
            Logout()
            If Login() = False Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    MsgBox("エラーが発生しました。接続リセットをお試しください", vbOKOnly + vbCritical + &H40000)
                    OUT状態 = "ログインエラー"
                Else
                    OUT状態 = "失敗(IE TimeOut)"
                End If
                rc = -2
                GoTo END_Renamed
            End If
        End If
        SetForegroundWindow(ObjIE_Tachibana.HWND)
        Dim order_aelm As MSHTML.HTMLAnchorElement
        order_aelm = Nothing

        Dim tr As Integer
        Dim attr
        Dim Errdiv As MSHTML.HTMLDivElement
        Errdiv = Nothing

        htdoc = ObjIE_Tachibana.Document
        OUT状態 = "処理中"

        DebugPrint("OrderRenzoku R:D003 ", "Log.txt")
        ' The parent search goes to 連続注文, enters the parent's code in issueCode and clicks 実行; the
        ' list that comes back is scanned below.
        anchorButtonClick(htdoc, "alt", "連続注文", tr)
        IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
        Threading.Thread.Sleep(m_option_sleep)

        InputData(htdoc, "name", "issueCode", aOyaCode, tr)
        IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)

        anchorButtonClick(htdoc, "alt", "実行", tr)
        IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
        Threading.Thread.Sleep(m_option_sleep)

        htdoc = ObjIE_Tachibana.Document
        Errdiv = htdoc.getElementById("errorMessageArea")
        ' An empty order list for the code becomes 失敗(該当する親取引なし); other messages pass through, and
        ' both return 0.
        If Errdiv.innerText <> "" Then
            If InStr(Errdiv.innerText, "表示対象データはございません") > 0 Then
                OUT状態 = "失敗(該当する親取引なし)"
            Else
                OUT状態 = "失敗(" & Errdiv.innerText & ")"
            End If
            rc = 0
            GoTo END_Renamed

        End If

        DebugPrint("OrderRenzoku R:D004 ", "Log.txt")

        Dim hit As Integer
        Dim stk_日付, stk_時刻, oya_日時 As String
        Dim stk_株数 As Integer
        ' Holds the smallest day gap found so far; 99999 lets any real gap win the first time.
        Dim diff As Integer = 99999
        Dim cut1, cut2 As Integer

        ' Row numbers that the second pass skips; the first pass fills it.
        Dim hit_tbl As New List(Of Integer)

        stk_時刻 = ""
        stk_日付 = ""


        ' From here to the end of the third pass, errors are resumed past, so a missing cell or an
        ' unreadable date silently skips that statement.
        On Error Resume Next
        oya_日時 = aOyaDateTime

        ' The parent quantity must be nonzero because its sign selects the side text. Only the
        ' three parent types checked next have side texts to match.
        If aOyaNum = 0 Then
            OUT状態 = "失敗(親数量エラー)"
            rc = -1
            GoTo END_Renamed
        End If

        If aOya取引区分 <> "現物" And aOya取引区分 <> "制度新規" And aOya取引区分 <> "制度返済" Then
            OUT状態 = "失敗(親取引区分エラー)"
            rc = -1
            GoTo END_Renamed
        End If

        Dim htable As MSHTML.HTMLTable
        Dim htable_row As MSHTML.HTMLTableRow
        Dim htable_col As MSHTML.HTMLTableCell

        Dim row As Integer
        Dim ra_si As Integer
        Dim page As Integer = 1

        ' row is not reset between pages, so every stored number is the row's position when all
        ' pages are read as one list; the later passes count the same way.
        row = 0

        Do While True

            htable = Nothing
            ' The order table is the one whose trimmed text starts with 親/子. The search repeats on
            ' each page because every page load replaces the elements.
            For Each htable In htdoc.getElementsByTagName("table")
                If Left(trimx(htable.innerText, 0), 3) = "親/子" Then Exit For
            Next
            DebugPrint("OrderRenzoku R:D005 ", "Log.txt")
            For Each htable_row In htable.getElementsByTagName("tr")
                row = row + 1
                If row > 1 Then
                    Dim temp_売買 As String = ""
                    Dim temp_親子 As String = ""
                    Dim temp_列 As Integer = 0
                    ' Only cells 1 to 3 are read: 1 and 2 hold the 親/子 markers, and 3 holds the
                    ' date. Nothing from outerText becomes an empty string unless outerHTML is
                    ' Nothing too; for the date, that case fails with 謎の親検索エラー.
                    For Each htable_col In htable_row.getElementsByTagName("td")
                        temp_列 = temp_列 + 1
                        If temp_列 = 1 Then
                            temp_売買 = htable_col.outerText
                            If temp_売買 Is Nothing Then
                                temp_売買 = htable_col.outerHTML
                                If temp_売買 IsNot Nothing Then
                                    temp_売買 = ""
                                End If
                            End If
                        End If
                        If temp_列 = 2 Then
                            temp_親子 = htable_col.outerText
                            If temp_親子 Is Nothing Then
                                temp_親子 = htable_col.outerHTML
                                If temp_親子 IsNot Nothing Then
                                    temp_親子 = ""
                                End If
                            End If
                        End If
                        If temp_列 = 3 Then
                            stk_日付 = htable_col.outerText
                            If stk_日付 Is Nothing Then
                                stk_日付 = htable_col.outerHTML
                                If stk_日付 IsNot Nothing Then
                                    stk_日付 = ""
                                End If
                            End If
                        End If
                    Next

                    If stk_日付 Is Nothing Then
                        OUT状態 = "失敗(謎の親検索エラー)"
                        rc = -1
                        GoTo END_Renamed
                    End If

                    stk_日付 = Replace(stk_日付, vbTab, "")
                    stk_日付 = Trim(stk_日付)

                    ' A child row adds its own number and then hit, the number of the last row
                    ' whose first cell read 親, so the second pass skips both the child rows and
                    ' the parent rows they follow.
                    If temp_親子 = "子" Then
                        hit_tbl.Add(row)
                        hit_tbl.Add(hit)
                    ElseIf temp_売買 = "親" Then
                        hit = row
                    End If
                End If
            Next

            ' A missing 次のページ> link sets tr to 1 and ends the pass. page counts the pages seen,
            ' and the loop below steps back page minus 1 times to the first page.
            anchorButtonClick(htdoc, "text", "次のページ>", tr)
            IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
            Threading.Thread.Sleep(m_option_sleep)

            If tr = 1 Then
                Exit Do
            End If
            page = page + 1


        Loop

        If page > 1 Then
            For ra_si = 1 To page - 1
                anchorButtonClick(htdoc, "text", "<前のページ", tr)
                IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
                Threading.Thread.Sleep(m_option_sleep)
            Next
        End If

        ' The counter is reset so that the second pass numbers rows exactly as the first did.
        ra_si = 0

        Dim tmpカウンタ, hit_if_place As Integer
        hit_if_place = 0
        page = 1

        Do While True

            htable = Nothing
            For Each htable In htdoc.getElementsByTagName("table")
                If Left(trimx(htable.innerText, 0), 3) = "親/子" Then Exit For
            Next
            For Each htable_row In htable.getElementsByTagName("tr")
                ra_si = ra_si + 1

                ' Header rows are still counted to keep the numbering aligned, but they are not
                ' examined.
                If Left(trimx(htable_row.innerText, 0), 3) <> "親/子" Then
                    Dim スキップフラグ As Boolean = False

                    For Each sk_item As Integer In hit_tbl
                        If sk_item = ra_si Then
                            スキップフラグ = True
                            Exit For
                        End If
                    Next

                    If スキップフラグ = True Then
                        Continue For
                    End If

                    Dim temp_列 As Integer = 0
                    For Each htable_col In htable_row.getElementsByTagName("td")
                        temp_列 = temp_列 + 1

                        ' The cells used are 3 for the date, 5 for the market (first line only), 7
                        ' for the side text with line breaks removed, 8 for the quantity before 株,
                        ' and 12, whose text is searched for a y/m/d h:m timestamp.
                        If temp_列 = 3 Then
                            stk_日付 = htable_col.outerText
                            If stk_日付 Is Nothing Then
                                stk_日付 = htable_col.outerHTML
                                If stk_日付 IsNot Nothing Then
                                    stk_日付 = ""
                                End If
                            End If
                            If stk_日付 Is Nothing Then
                                OUT状態 = "失敗(謎の親検索エラー)"
                                rc = -1
                                GoTo END_Renamed
                            End If
                            stk_日付 = Replace(stk_日付, vbTab, "")
                            stk_日付 = Trim(stk_日付)
                        End If

                        If temp_列 = 5 Then
                            stk_市場 = htable_col.outerText
                            If stk_市場 Is Nothing Then
                                stk_市場 = htable_col.outerHTML
                                If stk_市場 IsNot Nothing Then
                                    stk_市場 = ""
                                End If
                            End If
                            cut1 = 0
                            cut2 = 0
                            stk_市場 = cutoff(stk_市場, "", vbCrLf, 1, cut1, cut2)
                        End If

                        If temp_列 = 7 Then
                            stk_売買 = htable_col.outerText
                            If stk_売買 Is Nothing Then
                                stk_売買 = htable_col.outerHTML
                                If stk_売買 IsNot Nothing Then
                                    stk_売買 = ""
                                End If
                            End If
                            stk_売買 = Replace(stk_売買, vbCrLf, "")
                        End If

                        If temp_列 = 8 Then
                            attr = htable_col.outerText
                            If attr Is Nothing Then
                                attr = htable_col.outerHTML
                                If attr IsNot Nothing Then
                                    attr = ""
                                End If
                            End If
                            cut2 = 0
                            cut1 = 0
                            stk_株数 = cutoff(attr, "", "株", 1, cut2, cut1)
                        End If

                        If temp_列 = 12 Then
                            ' item(11) is zero-based, so this is the same twelfth cell the loop is
                            ' on. The first regex match becomes the row's timestamp, or the
                            ' timestamp stays empty when none is found.
                            attr = htable_row.getElementsByTagName("td").item(11).innertext
                            Dim re
                            re = CreateObject("VBScript.RegExp")
                            re.Pattern = "[0-9]*/[0-9]*/[0-9]* [0-9]*:[0-9]*"

                            re.IgnoreCase = True
                            re.Global = True
                            Dim stkMatch
                            stkMatch = re.Execute(attr)
                            stk_時刻 = ""
                            If stkMatch.Count > 0 Then
                                stk_時刻 = stkMatch(0).Value
                            End If
                        End If
                    Next

                    ' A row qualifies when it has a date, its market equals the parent's group,
                    ' its quantity equals the absolute parent quantity, and its side text fits the
                    ' parent type and sign. For example, 制度新規 with aOyaNum -100 needs 新規売建制度 on a
                    ' 100-share row.
                    If stk_日付 <> "" And 市場グループO = stk_市場 And stk_株数 = Math.Abs(aOyaNum) Then

                        If aOya取引区分 = "現物" And aOyaNum > 0 And 市場グループO = stk_市場 And stk_売買 = "買付" Or
                      aOya取引区分 = "現物" And aOyaNum < 0 And 市場グループO = stk_市場 And stk_売買 = "売付" Or
                      aOya取引区分 = "制度新規" And aOyaNum > 0 And 市場グループO = stk_市場 And stk_売買 = "新規買建制度" Or
                      aOya取引区分 = "制度新規" And aOyaNum < 0 And 市場グループO = stk_市場 And stk_売買 = "新規売建制度" Or
                      aOya取引区分 = "制度返済" And aOyaNum > 0 And 市場グループO = stk_市場 And stk_売買 = "買返済制度" Or
                      aOya取引区分 = "制度返済" And aOyaNum < 0 And 市場グループO = stk_市場 And stk_売買 = "売返済制度" Then

                            ' Without a parent date, the first qualifying row is kept and the rest
                            ' of this page is skipped; later pages are still scanned but cannot
                            ' replace it.
                            If aOyaDateTime = "" Then
                                If hit_if_place = 0 Then hit_if_place = ra_si
                                Exit For
                            Else
                                ' With a date, the row whose timestamp is the fewest whole days
                                ' from aOyaDateTime wins, so a row one day off beats one three
                                ' days off. On a tie the earlier row stays, because the test is
                                ' strict.
                                If diff > Math.Abs(DateDiff("d", oya_日時, stk_時刻)) Then
                                    diff = Math.Abs(DateDiff("d", oya_日時, stk_時刻))
                                    hit_if_place = ra_si
                                End If
                            End If
                        End If
                    End If

                End If
            Next

            anchorButtonClick(htdoc, "text", "次のページ>", tr)
            IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
            Threading.Thread.Sleep(m_option_sleep)

            If tr = 1 Then
                Exit Do
            End If
            page = page + 1


        Loop
        ' Clears the Resume Next. No handler is active from here on, so later errors pass to the
        ' caller instead of reaching ERR.
        On Error GoTo 0
        DebugPrint("OrderRenzoku R:D006 ", "Log.txt")

        ' The third pass returns to the first page and counts rows the same way until it reaches
        ' the chosen number. It then clicks that row's first link, which must be the 子注文 link;
        ' otherwise child orders cannot be added at this time.
        If hit_if_place > 0 Then
            If page > 1 Then
                For ra_si = 1 To page - 1
                    anchorButtonClick(htdoc, "text", "<前のページ", tr)
                    IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
                    Threading.Thread.Sleep(m_option_sleep)
                Next
            End If

            ra_si = 0
            Do While True

                htable = Nothing
                For Each htable In htdoc.getElementsByTagName("table")
                    If Left(trimx(htable.innerText, 0), 3) = "親/子" Then Exit For
                Next
                For Each htable_row In htable.getElementsByTagName("tr")
                    ra_si = ra_si + 1

                    If ra_si = hit_if_place Then
                        order_aelm = htable_row.getElementsByTagName("a").item(0)
                        If InStr(order_aelm.innerText, "子注文") = 0 Then
                            rc = -1
                            OUT状態 = "失敗(子注文登録不可、受付時間外の可能性があります)"
                            GoTo END_Renamed
                        End If
                        order_aelm.click()
                        IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
                        Threading.Thread.Sleep(m_option_sleep)
                        GoTo next_place
                    End If
                Next
                anchorButtonClick(htdoc, "text", "次のページ>", tr)
                IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
                Threading.Thread.Sleep(m_option_sleep)
            Loop
        End If

        ' Reached only when no row qualified.
        rc = -1
        OUT状態 = "失敗(該当する親取引なし)"
        GoTo END_Renamed
next_place:
        DebugPrint("OrderRenzoku R:D007 ", "Log.txt")

        'まず、今回の取引(単体)が現物なのか新規なのか返済なのかを区分して、対象の子フォームに移る
        Dim ErrorDiv As MSHTML.HTMLDivElement
        ErrorDiv = Nothing
        Dim tmp_div_ct As Integer
        Dim sw As Integer
        tmp_div_ct = 0
        sw = 0
        ' The child type picks a link from the numbered div.pad_btm blocks: the second for 返済, the
        ' third for 現物, the fourth for the 制度 types. sw records the form reached: 1 and 2 for 返済
        ' after a 現物 or 制度新規 parent, 3 and 4 for a 現物 buy or sell, 5 for 制度新規 and 6 for 制度返済.
        ' Other combinations leave sw at 0.
        If a取引区分 = "返済" Then
            For Each ErrorDiv In htdoc.getElementsByTagName("div")
                If ErrorDiv.className = "pad_btm" Then
                    'divタグのclassがpad_btmであればカウント
                    tmp_div_ct = tmp_div_ct + 1
                    If tmp_div_ct = 2 Then
                        Exit For
                    End If
                End If
            Next

            ' A 返済 child of a 現物 parent sells holdings, and a 返済 child of a 制度新規 parent closes the
            ' position; a 制度返済 parent selects no link here.
            If aOya取引区分 = "現物" Then
                'この場合はまだ類型が区分できない
                sw = 1
                For Each order_aelm In ErrorDiv.getElementsByTagName("a")
                    If order_aelm.innerText = "現物取引売付＞" Then
                        order_aelm.click()
                        Exit For
                    End If
                Next
            ElseIf aOya取引区分 = "制度新規" Then
                'この場合はまだ類型が区分できない
                sw = 2
                For Each order_aelm In ErrorDiv.getElementsByTagName("a")
                    If order_aelm.innerText = "信用取引返済＞" Then
                        order_aelm.click()
                        Exit For
                    End If
                Next
            End If

        ElseIf a取引区分 = "現物" Then
            For Each ErrorDiv In htdoc.getElementsByTagName("div")
                If ErrorDiv.className = "pad_btm" Then
                    'divタグのclassがpad_btmであればカウント
                    tmp_div_ct = tmp_div_ct + 1
                    If tmp_div_ct = 3 Then
                        Exit For
                    End If
                End If
            Next

            ' For a 現物 child the sign of aNum chooses a buy (sw 3) or a sell (sw 4); zero selects
            ' nothing.
            If aNum > 0 Then
                'この場合はまだ類型が区分できない
                sw = 3
                For Each order_aelm In ErrorDiv.getElementsByTagName("a")
                    If order_aelm.innerText = "現物取引買付＞" Then
                        order_aelm.click()
                        Exit For
                    End If
                Next
            ElseIf aNum < 0 Then
                'この場合も類型が区分できない
                sw = 4
                For Each order_aelm In ErrorDiv.getElementsByTagName("a")
                    If order_aelm.innerText = "現物取引売付＞" Then
                        order_aelm.click()
                        Exit For
                    End If
                Next
            End If


        ElseIf InStr(a取引区分, "制度") > 0 Then
            For Each ErrorDiv In htdoc.getElementsByTagName("div")
                If ErrorDiv.className = "pad_btm" Then
                    'divタグのclassがpad_btmであればカウント
                    tmp_div_ct = tmp_div_ct + 1
                    If tmp_div_ct = 4 Then
                        Exit For
                    End If
                End If
            Next

            '制度信用をクリック
            If a取引区分 = "制度新規" Then
                'ここで類型が区分できる
                sw = 5
                For Each order_aelm In ErrorDiv.getElementsByTagName("a")
                    If order_aelm.innerText = "信用取引新規建て＞" Then
                        order_aelm.click()
                        Exit For
                    End If
                Next
            ElseIf a取引区分 = "制度返済" Then
                'ここで類型が区分できる
                sw = 6
                For Each order_aelm In ErrorDiv.getElementsByTagName("a")
                    If order_aelm.innerText = "信用取引返済＞" Then
                        order_aelm.click()
                        Exit For
                    End If
                Next
            End If
        End If
        IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
        Threading.Thread.Sleep(m_option_sleep)

        Dim tr_int, tmpint, item As Integer

        DebugPrint("OrderRenzoku R:D008 ", "Log.txt")

        ' Every form except 制度返済 is filled here. sw 3 and 5 search the code and set the market as
        ' OrderEntrySP does, sw 4 lists holdings and opens the first 売付 row, and sw 1, 2 and 0 go
        ' straight to the common fields.
        If sw <> 6 Then
            If sw = 3 Then
                InputData(htdoc, "name", "searchIssueCode", aCode, tr)
                InputButtonClick(htdoc, "ID", "RS_Search", tr)
                IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
                Threading.Thread.Sleep(m_option_sleep)

                ErrorDiv = htdoc.getElementById("errorMessageArea")
                If ErrorDiv.innerText <> "" Then
                    If InStr(ErrorDiv.innerText, "ご指定の銘柄は弊社ではお取扱いできません") > 0 Then
                        OUT状態 = "失敗(取扱のない銘柄です)"
                    Else
                        OUT状態 = "失敗(" & ErrorDiv.innerText & ")"
                    End If
                    rc = 0
                    GoTo END_Renamed
                End If

                tr = 0
                If 市場グループ <> "" Then
                    SelectItemT(htdoc, "sizyouC", 市場グループ, tr)
                End If

                If tr > 0 Then
                    OUT状態 = "失敗(市場指定エラー)"
                    rc = 0
                    GoTo END_Renamed
                End If
            ElseIf sw = 4 Then
                InputData(htdoc, "name", "issueCode", aCode, tr)
                anchorButtonClick(htdoc, "alt", "実行", tr)
                IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
                Threading.Thread.Sleep(m_option_sleep)

                ErrorDiv = htdoc.getElementById("errorMessageArea")
                If ErrorDiv.innerText <> "" Then
                    If InStr(ErrorDiv.innerText, "表示対象データはございません") > 0 Then
                        OUT状態 = "失敗(保有株式なし)"
                    Else
                        OUT状態 = "失敗(" & ErrorDiv.innerText & ")"
                    End If
                    rc = 0
                    GoTo END_Renamed
                End If

                Dim uri_hit As Integer
                uri_hit = 0
                For Each order_aelm In htdoc.getElementsByTagName("a")
                    If Left(Trim(order_aelm.innerText), 2) = "売付" Then
                        uri_hit = 1
                        order_aelm.click()
                        Exit For
                    End If
                Next

                If uri_hit = 0 Then
                    rc = -1
                    OUT状態 = "失敗(売却対象の株式なし)"
                    GoTo END_Renamed
                End If
                IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
                Threading.Thread.Sleep(m_option_sleep)
            ElseIf sw = 5 Then
                InputData(htdoc, "name", "searchIssueCode", aCode, tr)
                InputButtonClick(htdoc, "ID", "RS_Search", tr)
                IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
                Threading.Thread.Sleep(m_option_sleep)

                ErrorDiv = htdoc.getElementById("errorMessageArea")
                If ErrorDiv.innerText <> "" Then
                    If InStr(ErrorDiv.innerText, "ご指定の銘柄は弊社ではお取扱いできません") > 0 Then
                        OUT状態 = "失敗(取扱のない銘柄です)"
                    Else
                        OUT状態 = "失敗(" & ErrorDiv.innerText & ")"
                    End If
                    rc = 0
                    GoTo END_Renamed
                End If

                tr = 0
                If 市場グループ <> "" Then
                    SelectItemT(htdoc, "sizyouC", 市場グループ, tr)
                End If

                If tr > 0 Then
                    OUT状態 = "失敗(市場指定エラー)"
                    rc = 0
                    GoTo END_Renamed
                End If

                If aNum > 0 Then
                    ' For a 制度新規 child the side radio is picked by its value, 3,26 for a positive
                    ' aNum and 1,26 for a negative one.
                    RadioClick(htdoc, "baibaiBensaiKubun", "3,26", tr)
                ElseIf aNum < 0 Then
                    RadioClick(htdoc, "baibaiBensaiKubun", "1,26", tr)
                End If
            End If

            DebugPrint("OrderRenzoku R:D009 ", "Log.txt")
            ' 成行 and 指値 are accepted for every form. +指値 and -指値, with a half- or full-width sign,
            ' are accepted only for sw 1 and 2; they fill value_highlow and set option_highlow to
            ' 1 for plus and 0 for minus.
            InputData(htdoc, "name", "orderSuryou", Trim(Str(Math.Abs(aNum))), tr)

            If a執行 = "成行" Then
                RadioClick(htdoc, "orderPriceKubun", "1", tr)
            ElseIf a執行 = "指値" Then
                RadioClick(htdoc, "orderPriceKubun", "2", tr)
                InputData(htdoc, "name", "orderPrice", Trim(Str(aValue)), tr)
            ElseIf (sw = 1 Or sw = 2) And (a執行 = "+指値" Or a執行 = "＋指値") Then
                RadioClick(htdoc, "orderPriceKubun", "3", tr)
                InputData(htdoc, "name", "value_highlow", Trim(Str(aValue)), tr)
                SelectItem(htdoc, "option_highlow", "1", tr)
            ElseIf (sw = 1 Or sw = 2) And (a執行 = "-指値" Or a執行 = "－指値") Then
                RadioClick(htdoc, "orderPriceKubun", "3", tr)
                InputData(htdoc, "name", "value_highlow", Trim(Str(aValue)), tr)
                SelectItem(htdoc, "option_highlow", "0", tr)
            Else
                rc = 0
                OUT状態 = "失敗(不正な執行)"
                GoTo END_Renamed
            End If

            DebugPrint("OrderRenzoku R:D010 ", "Log.txt")
            InputData(htdoc, "name", "secondPassword", g_Tachibana_pincode, tr)

            ' This form has a single submit anchor, and no skip-confirmation handling is done.
            order_aelm = htdoc.getElementById("orderButtonA")

            DebugPrint("OrderRenzoku R:D012 ", "Log.txt")
            If m_option_Testmode Then
                rc = 1
                OUT状態 = "テスト成功"
                DebugPrint("OrderRenzoku R:D013 ", "Log.txt")
            Else
                order_aelm.click()
                IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
                Threading.Thread.Sleep(m_option_sleep)

                DebugPrint("OrderRenzoku R:D011 ", "Log.txt")
                If InStr(htdoc.body.innerText, "に受け付けました。親注文が全部成立となった後、発注されます。") > 0 Then
                    'OK、なにもしない
                    DebugPrint("OrderEntry R:D014 ", "Log.txt")
                    rc = 1
                Else
                    Error_Check1(htdoc, rc, OUT状態)
                    If rc <> 1 Then
                        ' Return skips END_Renamed, so a rejected order leaves the browser on the
                        ' page where it failed.
                        Return rc
                    End If

                    anchorButtonClick(htdoc, "alt", "注文発注", tr)
                    IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
                    Threading.Thread.Sleep(m_option_sleep)

                    DebugPrint("OrderRenzoku R:D014 ", "Log.txt")
                    Error_Check2(htdoc, rc, OUT状態)
                    If rc <> 1 Then
                        DebugPrint("OrderRenzoku R:D015 ", "Log.txt")
                        Return rc
                    End If
                End If

                OUT状態 = "成功"
                DebugPrint("OrderRenzoku R:D016 ", "Log.txt")
            End If

        ElseIf sw = 6 Then  '返済入力
            ' 制度返済 child: positions for the code are listed, and lots are taken in page order
            ' until the quantity is covered; each lot is then submitted as its own child order.
            DebugPrint("OrderRenzoku R:D017 ", "Log.txt")
            ' Lots to submit, from index 1: column 1 holds the tr_int row number and column 2 the
            ' quantity taken from that row; at most 100 lots fit.
            Dim order_q(100, 2) As Integer
            Dim qcunt, qct, qdiv As Integer
            Dim 対象建玉 As Object

            ' A positive aNum closes 売建 lots and a negative one 買建 lots; zero is rejected.
            If aNum > 0 Then
                対象建玉 = "売建"
            ElseIf aNum < 0 Then
                対象建玉 = "買建"
            Else
                rc = 0
                OUT状態 = "失敗(子取引の数量が指定されていません)"
                GoTo END_Renamed
            End If

            item = Math.Abs(aNum)
            InputData(htdoc, "name", "issueCode", aCode, tr)
            anchorButtonClick(htdoc, "alt", "実行", tr)
            IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
            Threading.Thread.Sleep(m_option_sleep)

            DebugPrint("OrderRenzoku R:D018 ", "Log.txt")
            ErrorDiv = htdoc.getElementById("errorMessageArea")
            If ErrorDiv.innerText <> "" Then
                If InStr(ErrorDiv.innerText, "表示対象データはございません") > 0 Then
                    OUT状態 = "失敗(子取引の建玉なし)"
                Else
                    OUT状態 = "失敗(" & ErrorDiv.innerText & ")"
                End If
                rc = 0
                GoTo END_Renamed
            End If

            DebugPrint("OrderRenzoku R:D019 ", "Log.txt")
            tr_int = 0
            qcunt = 0
            ' tr_int counts every tr in the document, so it can be turned back into an index
            ' later. A 13-cell row gives the market, the side (first two characters of cell 6) and
            ' the quantity; a 9-cell row gives only a quantity and keeps the market and side of
            ' the last 13-cell row.
            For Each htable_row In htdoc.getElementsByTagName("tr")
                tr_int = tr_int + 1
                If htable_row.getElementsByTagName("td").length = 0 Then
                    Continue For
                ElseIf htable_row.getElementsByTagName("td").length = 13 Then
                    stk_市場 = htable_row.getElementsByTagName("td").item(3).innertext
                    temp_色 = Left(htable_row.getElementsByTagName("td").item(6).innertext, 2)
                    tmpint = Replace(htable_row.getElementsByTagName("td").item(8).innertext, "株", "")
                ElseIf htable_row.getElementsByTagName("td").length = 9 Then
                    tmpint = Replace(htable_row.getElementsByTagName("td").item(4).innertext, "株", "")
                End If
                ' A row counts when its first cell starts with 返済 and its market and side match.
                ' Lots are taken greedily: wanting 500 from rows of 300 and 400 records 300, then
                ' 200, and stops.
                If Left(trimx(htable_row.getElementsByTagName("td").item(0).innertext, 0), 2) = "返済" And
                    stk_市場 = 市場グループ And
                    temp_色 = 対象建玉 Then

                    qcunt = qcunt + 1
                    order_q(qcunt, 1) = tr_int
                    If item >= tmpint Then
                        order_q(qcunt, 2) = tmpint
                        item = item - tmpint
                    Else
                        order_q(qcunt, 2) = item
                        item = 0
                    End If

                    If item = 0 Then
                        Exit For
                    End If
                End If
            Next
            DebugPrint("OrderRenzoku R:D020 ", "Log.txt")
            ' Either nothing matched or the listed lots did not cover the quantity; both return 0
            ' with 建て玉不足, and nothing has been submitted yet.
            If qcunt = 0 Then
                rc = 0
                OUT状態 = "失敗(子取引の建て玉不足)"
                GoTo END_Renamed
            End If
            If item > 0 Then
                rc = 0
                OUT状態 = "失敗(子取引の建て玉不足)"
                GoTo END_Renamed
            End If
            DebugPrint("OrderRenzoku R:D021 ", "Log.txt")
            qdiv = qcunt

            For qct = 1 To qdiv
                DebugPrint("OrderRenzoku R:D022 ", "Log.txt")

                tr_int = order_q(qct, 1)
                tmpint = order_q(qct, 2)

                ' tr_int counted from 1 while item is zero-based, hence the minus 1. The stored
                ' numbers hold only while the relisted page keeps the same row order.
                htable_row = htdoc.getElementsByTagName("tr").item(tr_int - 1)
                order_aelm = htable_row.getElementsByTagName("a").item(0)
                order_aelm.click()

                IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
                Threading.Thread.Sleep(m_option_sleep)


                InputData(htdoc, "name", "orderSuryou", Trim(Str(tmpint)), tr)

                ' Only 成行 and 指値 are supported for a closing lot.
                Select Case a執行
                    Case "成行"
                        RadioClick(htdoc, "orderPriceKubun", "1", tr)
                    Case "指値"
                        RadioClick(htdoc, "orderPriceKubun", "2", tr)
                        InputData(htdoc, "name", "orderPrice", Trim(Str(aValue)), tr)
                    Case Else
                        rc = 0
                        OUT状態 = "失敗(不正な執行)"
                        GoTo END_Renamed
                End Select

                InputData(htdoc, "name", "secondPassword", g_Tachibana_pincode, tr)

                order_aelm = htdoc.getElementById("orderButtonA")
                ' The submit is clicked even in test mode, and Error_Check1 must find the
                ' confirmation page; test mode withholds only the final 注文発注.
                order_aelm.click()

                IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
                Threading.Thread.Sleep(m_option_sleep)

                DebugPrint("OrderRenzoku R:D023 ", "Log.txt")
                Error_Check1(htdoc, rc, OUT状態)
                If rc <> 1 Then
                    ' A failure returns at once, and by then earlier lots may already have been
                    ' placed.
                    Return rc
                End If
                DebugPrint("OrderRenzoku R:D024", "Log.txt")

                If m_option_Testmode = True Then
                    rc = 1
                    OUT状態 = "テスト成功"
                Else
                    anchorButtonClick(htdoc, "alt", "注文発注", tr)
                    IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
                    Threading.Thread.Sleep(m_option_sleep)

                    DebugPrint("OrderRenzoku R:D025", "Log.txt")
                    Error_Check2(htdoc, rc, OUT状態)

                    If rc <> 1 Then
                        Return rc
                    End If
                    rc = 1
                    OUT状態 = "成功"

                End If

                DebugPrint("OrderRenzoku R:D026 ", "Log.txt")
                ' In test mode the flow backs out through 入力画面に戻る and the trade-type link;
                ' otherwise it follows the link for another child on the same parent.
                If m_option_Testmode = True Then
                    anchorButtonClick(htdoc, "alt", "入力画面に戻る", tr)
                    IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
                    Threading.Thread.Sleep(m_option_sleep)

                    For Each order_aelm In htdoc.getElementsByTagName("a")
                        If order_aelm.innerText = "＜取引種類選択画面に戻る" Then
                            order_aelm.click()
                            Exit For
                        End If
                    Next

                    IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
                    Threading.Thread.Sleep(m_option_sleep)
                    DebugPrint("OrderRenzoku R:D027 ", "Log.txt")
                Else
                    For Each order_aelm In htdoc.getElementsByTagName("a")
                        If order_aelm.innerText = "同一親注文に別の子注文を設定する＞" Then
                            order_aelm.click()
                            Exit For
                        End If
                    Next

                    IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
                    Threading.Thread.Sleep(m_option_sleep)
                    DebugPrint("OrderRenzoku R:D028 ", "Log.txt")
                End If

                ' Before each further lot, the fourth div.pad_btm again leads to 信用取引返済＞ and the
                ' code is searched again, so the listing that the next row number refers to is
                ' rebuilt.
                If qct < qdiv Then
                    DebugPrint("OrderRenzoku R:D029 ", "Log.txt")
                    tmpカウンタ = 0

                    '返済入力を選択
                    For Each ErrorDiv In htdoc.getElementsByTagName("div")
                        If ErrorDiv.className = "pad_btm" Then
                            'divタグのclassがpad_btmであればカウント
                            tmpカウンタ = tmpカウンタ + 1
                            If tmpカウンタ = 4 Then
                                Exit For
                            End If
                        End If
                    Next
                    For Each order_aelm In ErrorDiv.getElementsByTagName("a")
                        If order_aelm.innerText = "信用取引返済＞" Then
                            order_aelm.click()
                            Exit For
                        End If
                    Next
                    IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
                    Threading.Thread.Sleep(m_option_sleep)


                    InputData(htdoc, "name", "issueCode", aCode, tr)
                    anchorButtonClick(htdoc, "alt", "実行", tr)
                    IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
                    Threading.Thread.Sleep(m_option_sleep)

                    ErrorDiv = htdoc.getElementById("errorMessageArea")

                    If ErrorDiv.innerText <> "" Then

                        If InStr(ErrorDiv.innerText, "表示対象データはございません") > 0 Then
                            OUT状態 = "失敗(子取引の建玉なし)"
                        Else
                            OUT状態 = "失敗(" & ErrorDiv.innerText & ")"
                        End If
                        rc = 0
                        GoTo END_Renamed
                    End If
                End If
                DebugPrint("OrderRenzoku R:D031 ", "Log.txt")
            Next
        End If

        '入力画面へ
        anchorButtonClick(htdoc, "alt", "照会、入力、訂正、取消", tr)
        IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
        Threading.Thread.Sleep(m_option_sleep)
        DebugPrint("OrderRenzoku R:D098 ", "Log.txt")

END_Renamed:
        DebugPrint("OrderRenzoku R:D099 ", "Log.txt")
        Threading.Thread.Sleep(m_option_sleep)
        OrderRenzoku = rc
        On Error GoTo 0
        Exit Function
' Only errors raised while the handler is armed, before the parent scan begins, end up here.
ERR:
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message(), Err.Description, OUT状態)

        On Error GoTo 0
        rc = -2
        OrderRenzoku = rc
    End Function
    '############################################################################
    '# 機能 : 東証全銘柄の建玉リストを取得する
    '# 機能 : 売買区分に指定できる能力は無い（全銘柄取得のため）
    '############################################################################
    Public Function GetPositionList(ByRef OUT状態 As String) As String
        ' Collects 現物 holdings and margin positions into temp_positions and returns editlist's
        ' rendering of rows 1 to atarint; it returns an empty string on login failure, a missing
        ' table or an error. Columns: 1 code, 2 market (empty for 現物), 3 another cell's text, 4
        ' quantity, 5 現物 or the position's second-line 区分, 6 買建 for holdings or the first-line
        ' side, 7 empty. Both lists are read page by page through the 次の100件 link.
        On Error GoTo err

        OUT状態 = ""

        timeout_flag = 0
        DebugPrint("GetPositionList R:D001 ", "Log.txt")

        GetPositionList = ""

        On Error Resume Next
        Dim htdoc As MSHTML.HTMLDocument
        htdoc = ObjIE_Tachibana.Document

        If InStr(htdoc.url, "e-shiten.jp/e-shiten", CompareMethod.Text) = 0 Then
            ObjIE_Tachibana = Nothing
        End If
        On Error GoTo 0
        On Error GoTo err
        ' Unlike the order methods, this path does not check for the session-ended messages
        ' afterwards.
        If ObjIE_Tachibana Is Nothing Or IsDBNull(ObjIE_Tachibana) Then
            Logout()
            If Login() = False Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    MsgBox("エラーが発生しました。接続リセットをお試しください", vbOKOnly + vbCritical + &H40000)
                    GetPositionList = ""
                    OUT状態 = "失敗(ログインエラー)"
                    Exit Function
                End If
                GetPositionList = ""
                OUT状態 = "失敗(IE TimeOut)"
                Exit Function
            End If
        End If
        SetForegroundWindow(ObjIE_Tachibana.HWND)

        Dim KESSAI_AELM As MSHTML.HTMLAnchorElement
        Dim KESSAI_TABLE As MSHTML.HTMLTable
        KESSAI_TABLE = Nothing

        htdoc = ObjIE_Tachibana.Document

        DebugPrint("GetPositionList R:D002 ", "Log.txt")

        Dim kessaitr As MSHTML.HTMLTableRow
        Dim kessaitd As MSHTML.HTMLTableCell

        Dim atarint, tr_int, tr, j_int, cut1, cut2 As Integer
        ' Rows start at index 1, so at most 1000 entries fit across both lists together.
        Dim temp_positions(1000, 7) As String

        Dim 銘柄コード, 市場, 売買区分, 返済区分, 数量 As String
        銘柄コード = ""
        売買区分 = ""
        数量 = ""
        返済区分 = ""
        atarint = 0

        '現物
        anchorButtonClick(htdoc, "alt", "現物取引", tr)
        IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
        Threading.Thread.Sleep(m_option_sleep)

        anchorButtonClick(htdoc, "alt", "売付注文", tr)
        IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
        Threading.Thread.Sleep(m_option_sleep)

        If InStr(htdoc.body.innerText, "表示対象データはございません") = 0 Then

            DebugPrint("GetPositionList R:D003 ", "Log.txt")
            Do
                ' The holdings list is read from the second table in the body, through a
                ' late-bound call on CObj. A missing table fails the whole call with 失敗(解析エラー).
                KESSAI_TABLE = CObj(htdoc.body).getElementsByTagName("table").item(1)
                If KESSAI_TABLE Is Nothing Then
                    GetPositionList = ""
                    OUT状態 = "失敗(解析エラー)"
                    Exit Function
                End If
                tr_int = 0

                For Each kessaitr In KESSAI_TABLE.getElementsByTagName("tr")

                    tr_int = tr_int + 1
                    ' The first row of each page is the header.
                    If tr_int = 1 Then
                        Continue For
                    End If
                    DebugPrint("GetPositionList R:D004 ", "Log.txt")
                    atarint = atarint + 1
                    temp_positions(atarint, 1) = kessaitr.getElementsByTagName("td").item(1).innertext
                    temp_positions(atarint, 2) = ""
                    temp_positions(atarint, 3) = kessaitr.getElementsByTagName("td").item(3).innertext
                    数量 = kessaitr.getElementsByTagName("td").item(4).innertext
                    ' The quantity text is cut before 株, comma-space pairs are removed, and trimx
                    ' tidies the rest.
                    cut1 = 0
                    cut2 = 0
                    数量 = trimx(Replace(cutoff(数量, "", "株", 1, cut1, cut2), ", ", ""), 0)
                    temp_positions(atarint, 4) = 数量
                    temp_positions(atarint, 5) = "現物"

                    temp_positions(atarint, 6) = "買建"
                    temp_positions(atarint, 7) = ""
                Next
                j_int = 0

                ' j_int is 1 only when a 次の100件 link was found and clicked, which repeats the loop
                ' on the next page.
                For Each KESSAI_AELM In htdoc.getElementsByTagName("a")
                    If InStr(KESSAI_AELM.innerText, "次の100件") > 0 Then
                        DebugPrint("GetPositionList R:D005 ", "Log.txt")
                        j_int = 1
                        KESSAI_AELM.click()
                        IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
                        Threading.Thread.Sleep(m_option_sleep)
                        Exit For
                    End If
                Next
            Loop While j_int <> 0

        End If

        '信用
        DebugPrint("GetPositionList R:D006 ", "Log.txt")
        anchorButtonClick(htdoc, "alt", "信用取引", tr)
        IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
        Threading.Thread.Sleep(m_option_sleep)

        anchorButtonClick(htdoc, "alt", "返済注文", tr)
        IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
        Threading.Thread.Sleep(m_option_sleep)


        If InStr(htdoc.body.innerText, "表示対象データはございません") = 0 Then
            DebugPrint("GetPositionList R:D007 ", "Log.txt")
            Do
                ' The margin list uses the first table on the page.
                For Each KESSAI_TABLE In htdoc.getElementsByTagName("table")
                    Exit For
                Next

                If KESSAI_TABLE Is Nothing Then
                    GetPositionList = ""
                    OUT状態 = "失敗(解析エラー)"
                    Exit Function
                End If
                tr_int = 0

                For Each kessaitr In KESSAI_TABLE.getElementsByTagName("tr")

                    tr_int = tr_int + 1
                    If tr_int = 1 Then '最初の行の時（項目名のはず）
                        Continue For
                    End If
                    kessaitd = kessaitr.getElementsByTagName("td").item(0)
                    ' Rows whose first cell mentions 個別返済, or whose third cell mentions 明細, are
                    ' skipped, so only the remaining rows become entries.
                    If InStr(kessaitd.innerText, "個別返済") > 0 Then Continue For

                    kessaitd = kessaitr.getElementsByTagName("td").item(2)
                    If InStr(kessaitd.innerText, "明細") > 0 Then Continue For

                    atarint = atarint + 1

                    kessaitd = kessaitr.getElementsByTagName("td").item(2)
                    銘柄コード = kessaitd.innerText

                    kessaitd = kessaitr.getElementsByTagName("td").item(3)
                    市場 = kessaitd.innerText

                    kessaitd = kessaitr.getElementsByTagName("td").item(6)

                    ' Cell 6 is cut with cutoff once ending at its line break and once starting
                    ' from it; the first part becomes 売買区分 (column 6) and the second 返済区分 (column
                    ' 5).
                    cut1 = 0
                    cut2 = 0
                    売買区分 = cutoff(Trim(kessaitd.innerText), "", vbCrLf, 1, cut1, cut2)
                    cut2 = 0
                    cut1 = 0
                    返済区分 = cutoff(Trim(kessaitd.innerText), vbCrLf, "", 1, cut2, cut1)
                    kessaitd = kessaitr.getElementsByTagName("td").item(8)
                    数量 = kessaitd.innerText
                    cut1 = 0
                    cut2 = 0
                    数量 = trimx(Replace(cutoff(数量, "", "株", 1, cut1, cut2), ", ", ""), 0)

                    temp_positions(atarint, 1) = 銘柄コード
                    temp_positions(atarint, 2) = 市場
                    kessaitd = kessaitr.getElementsByTagName("td").item(5)
                    temp_positions(atarint, 3) = kessaitd.innerText

                    temp_positions(atarint, 4) = 数量

                    temp_positions(atarint, 5) = 返済区分
                    temp_positions(atarint, 6) = 売買区分
                    temp_positions(atarint, 7) = ""

                Next
                j_int = 0
                For Each KESSAI_AELM In htdoc.getElementsByTagName("a")
                    If InStr(KESSAI_AELM.innerText, "次の100件") > 0 Then
                        KESSAI_AELM.click()
                        IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
                        Threading.Thread.Sleep(m_option_sleep)
                        j_int = 1
                        Exit For
                    End If
                Next
            Loop While j_int <> 0

        End If

        DebugPrint("GetPositionList R:D008 ", "Log.txt")
        GetPositionList = editlist(atarint, temp_positions)

        On Error GoTo 0
        Exit Function
' Errors quit the browser directly and drop the reference, so the next call logs in from scratch.
err:
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message(), Err.Description, OUT状態)

        On Error GoTo 0
        ObjIE_Tachibana.Quit()
        ObjIE_Tachibana = Nothing
        GetPositionList = ""
        Exit Function
    End Function

    ''' <summary>
    ''' Cancels all open orders in bulk. aMode 0 covers both sections, 1 only 現物 and 2 only margin;
    ''' other values touch nothing and report that nothing was found. In each section the
    ''' AllkessaiForm is submitted, the second password is entered and the 注文一括取消 link is clicked.
    ''' Returns True even when nothing was found, and False in test mode, on login failure or on a
    ''' trapped error.
    ''' </summary>
    Public Function OrderAllCancel(ByVal aMode As Integer, ByRef OUT状態 As String) As Boolean
        On Error GoTo err
        OUT状態 = ""

        timeout_flag = 0
        DebugPrint("OrderAllCancel R: D001 ", "Log.txt")

        OrderAllCancel = True

        ' Test mode returns before the browser is used, so nothing is ever cancelled in tests.
        If m_option_Testmode Then
            Excelを手前に設定()
            MsgBox("テスト中のため取り消し処理しません")
            OrderAllCancel = False
            OUT状態 = "失敗(テスト中のため取り消し処理しません)"
            Exit Function
        End If

        On Error Resume Next
        Dim htdoc As MSHTML.HTMLDocument
        htdoc = ObjIE_Tachibana.Document


        If InStr(htdoc.url, "e-shiten.jp/e-shiten", CompareMethod.Text) = 0 Then
            ObjIE_Tachibana = Nothing
        End If
        On Error GoTo 0
        On Error GoTo err
        If ObjIE_Tachibana Is Nothing Or IsDBNull(ObjIE_Tachibana) Then
            Logout()
            If Login() = False Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    MsgBox("エラーが発生しました。接続リセットをお試しください", vbOKOnly + vbCritical + &H40000)
                    OrderAllCancel = False
                    OUT状態 = "失敗(ログインエラー)"
                    Exit Function
                End If
                OrderAllCancel = False
                OUT状態 = "失敗(IE TimeOut)"
                Exit Function
            End If
        End If
        SetForegroundWindow(ObjIE_Tachibana.HWND)

        DebugPrint("OrderAllCancel R:D002 ", "Log.txt")

        htdoc = ObjIE_Tachibana.Document

        Dim order_aelm As MSHTML.HTMLAnchorElement
        Dim order_fform As MSHTML.HTMLFormElement

        Dim stat, tr As Integer
        stat = 0
        tr = 0

        If aMode = 0 Or aMode = 1 Then
            DebugPrint("OrderAllCancel R:D003 ", "Log.txt")
            anchorButtonClick(htdoc, "alt", "現物取引", tr)
            IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
            Threading.Thread.Sleep(m_option_sleep)
            anchorButtonClick(htdoc, "alt", "照会、訂正、取消", tr)
            IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
            Threading.Thread.Sleep(m_option_sleep)

            ' The form's presence marks the section as having cancellable orders; stat records
            ' whether either section had any, for the closing message.
            If htdoc.getElementsByName("AllkessaiForm").length > 0 Then
                stat = 1
                order_fform = htdoc.getElementsByName("AllkessaiForm").item(0)
                order_fform.submit()
                IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
                Threading.Thread.Sleep(m_option_sleep)
                DebugPrint("OrderAllCancel R:D004 ", "Log.txt")

                InputData(htdoc, "name", "secondPassword", g_Tachibana_pincode, tr)

                For Each order_aelm In htdoc.getElementsByTagName("a")
                    If InStr(Replace(order_aelm.innerHTML, """", ""), "注文一括取消") > 0 Then
                        order_aelm.click()
                        IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
                        Threading.Thread.Sleep(m_option_sleep)
                        Exit For
                    End If
                Next

                anchorButtonClick(htdoc, "alt", "照会、訂正、取消", tr)
                IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
                Threading.Thread.Sleep(m_option_sleep)
            End If
        End If

        If aMode = 0 Or aMode = 2 Then
            anchorButtonClick(htdoc, "alt", "信用取引", tr)
            IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
            Threading.Thread.Sleep(m_option_sleep)
            ' The margin section's link label uses slashes, 照会/訂正/取消, unlike the label in the 現物
            ' section.
            anchorButtonClick(htdoc, "alt", "照会/訂正/取消", tr)
            IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
            Threading.Thread.Sleep(m_option_sleep)

            If htdoc.getElementsByName("AllkessaiForm").length > 0 Then
                stat = 1
                order_fform = htdoc.getElementsByName("AllkessaiForm").item(0)
                order_fform.submit()
                IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
                Threading.Thread.Sleep(m_option_sleep)
                DebugPrint("OrderAllCancel R:D004 ", "Log.txt")

                InputData(htdoc, "name", "secondPassword", g_Tachibana_pincode, tr)

                For Each order_aelm In htdoc.getElementsByTagName("a")
                    If InStr(Replace(order_aelm.innerHTML, """", ""), "注文一括取消") > 0 Then
                        order_aelm.click()
                        IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
                        Threading.Thread.Sleep(m_option_sleep)
                        Exit For
                    End If
                Next

                anchorButtonClick(htdoc, "alt", "照会/訂正/取消", tr)
                IE_CompleteM(ObjIE_Tachibana, 確認文, 10, 10000)
                Threading.Thread.Sleep(m_option_sleep)
            End If
        End If

        If stat = 0 Then
            DebugMsgBox("取消し可能な注文データが見つかりませんでした。", vbOKOnly + vbCritical + &H40000, "")
        Else
            DebugMsgBox("取り消し処理終了.", vbOKOnly + &H40000, "")
        End If

        On Error GoTo 0
        Exit Function
err:
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message(), Err.Description, OUT状態)

        On Error GoTo 0
        OrderAllCancel = False

    End Function

    Public Sub JumpOrderComplatePage()
        ' Sends the browser to RESUTPHP_URL. When that address equals RESUTPHP_URL_BASE it posts
        ' the current page address as url and url2 in a form body; otherwise it posts nothing. It
        ' does nothing when no browser exists, and all errors after that check are ignored.
        On Error GoTo err

        '報告ページへ飛ばす
        If ObjIE_Tachibana Is Nothing Or IsDBNull(ObjIE_Tachibana) Then
            Exit Sub
        Else
            Dim b_busy As Boolean = ObjIE_Tachibana.Busy

        End If

        On Error Resume Next
        DebugPrint("JumpOrderComplatePage_Tachibana R:D001 ", "Log.txt")

        Dim postdata, headers As Object
        Dim open_url As String

        open_url = RESUTPHP_URL
        headers = "Content-Type: application/x-www-form-urlencoded " + vbCrLf


        ' Both stored addresses take the same current page value.
        m_Genbutsu_Url = ObjIE_Tachibana.Document.url
        m_Shinyou_Url = ObjIE_Tachibana.Document.url

        ' EscapeDataString percent-encodes the addresses, so the body is plain ASCII and
        ' ASCII.GetBytes loses nothing.
        Dim url_s As String = "company=tachibana&url=" & Uri.EscapeDataString(m_Shinyou_Url) & "&url2=" & Uri.EscapeDataString(m_Genbutsu_Url)

        postdata = System.Text.Encoding.ASCII.GetBytes(url_s)

        If open_url = RESUTPHP_URL_BASE Then
            ' Passing post data makes the navigation a POST with the form-encoded header; 4 is
            ' navNoReadFromCache.
            ObjIE_Tachibana.Navigate(open_url, 4, Nothing, postdata, headers)
        Else
            ObjIE_Tachibana.Navigate(open_url, 4, Nothing, Nothing, headers)

        End If

        IE_Complete(ObjIE_Tachibana, 0, 0)
        Threading.Thread.Sleep(m_option_sleep)
        DebugPrint("JumpOrderComplatePage_Tachibana R:D002 ", "Log.txt")
' Success also falls through to this label, which only switches error handling off.
err:
        On Error GoTo 0
    End Sub
    ''' <summary>
    ''' Classifies the page after the order button. Returns 1 on the confirmation page, which is
    ''' identified by the insider-trading pledge text. When errorMessageArea exists it returns the
    ''' code and status from ErrorMessageResult1; otherwise it returns 0 with 失敗(005). Only the
    ''' element's presence is tested, so an empty message area still goes to ErrorMessageResult1,
    ''' whose last branch gives 0.
    ''' </summary>
    Public Sub Error_Check1(ByVal htdoc As MSHTML.HTMLDocument, ByRef result As Integer, ByRef Out状態 As String)
        Dim temp_div As MSHTML.HTMLDivElement

        result = 1
        If Not IsNothing(htdoc.getElementById("errorMessageArea")) Then 'エラーメッセージがあるか？
            'エラーメッセージがある

            temp_div = htdoc.getElementById("errorMessageArea")
            ErrorMessageResult1(temp_div.innerText, result, Out状態)

            '【注文確認】
            Exit Sub

        ElseIf InStr(htdoc.body.innerText, "この注文がインサイダー取引によるものでないことをご誓約の上") > 0 Then
            '【注文入力】
            result = 1
        Else
            Out状態 = "失敗(005)"
            result = 0
        End If
    End Sub

    ''' <summary>
    ''' The result and status text of a message the confirmation page shows after the order button
    ''' (ClassTachibanaE reads it too).
    ''' </summary>
    Friend Shared Sub ErrorMessageResult1(sw As String, ByRef result As Integer, ByRef Out状態 As String)
        ' The first matching text wins. -2 for a wrong second password, for out-of-hours, and for
        ' the two funds-shortage texts when m_option_余力不足時中断 is set. -1 for the quantity, price,
        ' tick, price-limit, holding and short-sell-ban texts, and for funds shortage otherwise. 0
        ' for the margin-not-allowed and settlement-type texts and for any other message, which is
        ' shown in brackets.
        If InStr(sw, "第二暗証番号が誤っています") > 0 Then
            Out状態 = "失敗(第二暗証番号不正)"
            result = -2
        ElseIf InStr(sw, "当該銘柄の一般信用の新規買建注文はできません") > 0 Then
            Out状態 = "失敗(信用不可)"
            result = 0
        ElseIf InStr(sw, "当該銘柄の制度信用の新規買建注文はできません") > 0 Then
            Out状態 = "失敗(信用不可)"
            result = 0
        ElseIf InStr(sw, "当該銘柄ではご指定の弁済区分はお取り扱いできません") > 0 Then
            Out状態 = "失敗(非対応売買/弁済区分)"
            result = 0
        ElseIf InStr(sw, "ご注文の数量が、最低単位を満たしていません") > 0 Then
            Out状態 = "失敗(注文数量が最低単位未満)"
            result = -1
        ElseIf InStr(sw, "ご注文の数量の単位をお間違えです") > 0 Then
            Out状態 = "失敗(注文単位不正)"
            result = -1
        ElseIf InStr(sw, "ご注文単価が未指定です") > 0 Then
            Out状態 = "失敗(注文単価が未指定)"
            result = -1
        ElseIf InStr(sw, "注文単価が0以下") > 0 Then
            Out状態 = "失敗(注文単価不正)"
            result = -1
        ElseIf InStr(sw, "この銘柄の買付可能額は") > 0 And
            InStr(sw, "不足しているため、このご注文はお受けできません") > 0 Then
            Out状態 = "失敗(買付余力不足)"
            If m_option_余力不足時中断 Then
                result = -2
            Else
                result = -1
            End If
        ElseIf InStr(sw, "返済可能株数を超えています") > 0 Then
            Out状態 = "失敗(建玉数量不足)"
            result = -1
        ElseIf InStr(sw, "売付可能な株数が不足") > 0 Then
            Out状態 = "失敗(保有株数不足)"
            result = -1
        ElseIf InStr(sw, "新規建余力は") > 0 And
           InStr(sw, "不足しています") > 0 Then
            Out状態 = "失敗(新規建可能額不足)"
            If m_option_余力不足時中断 Then
                result = -2
            Else
                result = -1
            End If
        ElseIf InStr(sw, "当該銘柄の値幅制限内の単価を入力してください") > 0 Then
            Out状態 = "失敗(値幅制限エラー)"
            result = -1
        ElseIf InStr(sw, "正しい呼値の単位で単価を入力してください") > 0 Then
            Out状態 = "失敗(注文単価の呼値不正)"
            result = -1
        ElseIf InStr(sw, "当該銘柄の制度信用の新規売建注文はできません") > 0 Then
            Out状態 = "失敗(新規売建禁止銘柄)"
            result = -1
        ElseIf InStr(sw, "当該銘柄の一般信用の新規売建注文はできません") > 0 Then
            Out状態 = "失敗(新規売建禁止銘柄)"
            result = -1
        ElseIf InStr(sw, "只今の時間帯は受付できません") > 0 Then
            Out状態 = "失敗(受付時間外)"
            result = -2
        Else
            Out状態 = "失敗(" & sw & ")"
            result = 0
        End If
    End Sub
    ''' <summary>
    ''' Classifies the page after 注文発注. Any message in errorMessageArea gives -1; the status is
    ''' 失敗(受付時間外) for the out-of-hours text and the raw message otherwise. The 注文照会画面へ＞ link text
    ''' gives 1, and anything else gives 0.
    ''' </summary>
    Public Sub Error_Check2(ByVal htdoc As MSHTML.HTMLDocument, ByRef result As Integer, ByRef Out状態 As String)
        Dim temp_div As MSHTML.HTMLDivElement

        result = 1
        If Not IsNothing(htdoc.getElementById("errorMessageArea")) Then 'エラーメッセージがあるか？
            'エラーメッセージがある

            temp_div = htdoc.getElementById("errorMessageArea")
            Dim sw As String = temp_div.innerText
            If InStr(sw, "只今の時間帯は受付できません") > 0 Then
                Out状態 = "失敗(受付時間外)"
                result = -1
            Else
                Out状態 = sw
                result = -1
            End If
            '【注文確認】
        ElseIf InStr(htdoc.body.innerText, "注文照会画面へ＞") > 0 Then
            '【注文発注】
            result = 1
        Else
            Out状態 = "失敗(005) Then"
            result = 0
        End If

    End Sub
    ''' <summary>
    ''' Sets the value of the n-th input, counting from 0, among those whose name, id or inner text
    ''' (fld "name", "ID", anything else) equals kw ignoring case. For example, n 2 writes the third
    ''' matching input. errsw is 0 when the input is found and 1 when there are n or fewer matches.
    ''' </summary>
    Public Sub InputDataN(ByVal htdoc As MSHTML.HTMLDocument, ByVal fld As String, ByVal kw As String, ByVal n As Integer, ByVal data As String, ByRef errsw As Integer)
        '      引数 : htdoc ActiveXオブジェクトのdocument
        '      引数 : fld Name,ID,txt
        '      引数 : kw  操作対象のエレメント名
        '      引数 : n   操作対象エレメントのインデックス番号
        '      引数 : data入力データ

        Dim kw_input As MSHTML.HTMLInputElement
        kw_input = Nothing
        Dim lkw, tkw As String
        Dim idx As Integer
        idx = 0
        errsw = 1

        lkw = LCase(kw)

        For Each kw_input In htdoc.getElementsByTagName("input")
            ' Option Compare Text makes fld match in any case. The value is set without firing
            ' onchange, unlike the direct write in OrderExitSP.
            If fld = "name" Then
                tkw = LCase(kw_input.name)
            ElseIf fld = "ID" Then
                tkw = LCase(kw_input.id)
            Else
                tkw = LCase(kw_input.innerText)
            End If


            If lkw = tkw Then
                If n = idx Then
                    errsw = 0
                    Exit For
                Else
                    idx = idx + 1
                End If
            End If
        Next

        If errsw = 0 Then
            kw_input.value = data
        End If
    End Sub

    ''' <summary>
    ''' Finds the n-th select, from 0, whose name equals nm ignoring case, then selects its first
    ''' option whose value equals kw. errsw ends as 0 only when both are found; a list found without
    ''' that option gives 1.
    ''' </summary>
    Public Sub SelectItemN(ByVal htdoc As MSHTML.HTMLDocument, ByVal nm As String, ByVal n As Integer, ByVal kw As String, ByRef errsw As Integer)
        Dim kw_sl As MSHTML.HTMLSelectElement
        kw_sl = Nothing
        Dim kw_opt As MSHTML.HTMLOptionElement
        Dim lnm, tkw As String
        Dim idx As Integer = 0
        errsw = 1

        lnm = LCase(nm)

        For Each kw_sl In htdoc.getElementsByTagName("Select")
            tkw = LCase(kw_sl.name)

            If lnm = tkw Then
                If n = idx Then
                    errsw = 0
                    Exit For
                Else
                    idx = idx + 1
                End If
            End If
        Next

        If errsw = 0 Then
            For Each kw_opt In kw_sl.getElementsByTagName("Option")
                If kw_opt.value = kw Then
                    kw_opt.selected = True
                    Exit Sub
                End If
            Next
            errsw = 1
        End If

    End Sub

    ''' <summary>
    ''' Clicks the n-th input, from 0, whose name and value both equal the arguments ignoring case.
    ''' Inputs with another value are not counted, so n 1 with value 2 means the second input named
    ''' nm whose value is 2. errsw is 0 after a click and 1 otherwise.
    ''' </summary>
    Public Sub RadioClickN(ByVal htdoc As MSHTML.HTMLDocument, ByVal nm As String, ByVal n As Integer, ByVal kw As String, ByRef errsw As Integer)
        Dim kw_input As MSHTML.HTMLInputElement
        kw_input = Nothing
        Dim lnm, tkw, lkw, tkw2 As String
        Dim idx As Integer = 0
        errsw = 1

        lnm = LCase(nm)
        lkw = LCase(kw)

        For Each kw_input In htdoc.getElementsByTagName("input")
            tkw = LCase(kw_input.name)
            tkw2 = LCase(kw_input.value)

            If lnm = tkw And lkw = tkw2 Then
                If n = idx Then
                    errsw = 0
                    Exit For
                Else
                    idx = idx + 1
                End If
            End If
        Next

        If errsw = 0 Then
            kw_input.click()
        End If

    End Sub

    ''' <summary>
    ''' Stores credentials in the Shared fields, where Login reads them on its next run; empty
    ''' values make it fall back to the temporary globals.
    ''' </summary>
    Public Sub SetUserInfo(ByVal id As String, ByVal pass As String, ByVal pin As String)
        m_userid = id
        m_pass = pass
        m_pin = pin
    End Sub
End Class
