' Automates US-stock trading on the brokerage website through the WebView2 control view2, behind
' the IClassSBIUS interface. Each public entry point hands a worker function ending in T to
' RunJob, and then reads fields the worker has set, such as mess, result, Plist and ReturnCd, so
' those fields hold the outcome of the most recent job. Credentials live in Shared fields filled
' by SetUserInfo, which must run before Login. The private helpers inject JavaScript that finds
' and clicks links or inputs on the loaded page, reporting back 1 or 0 or newline-joined text. Two
' waiting helpers poll the page body while an extra authentication screen is shown, prompting the
' user once and giving up after no less than 180 seconds.
Option Compare Text

Imports System.IO
Imports System.Text

Partial Public Class ClassSBIUS
    Inherits ClassBase
    Implements IClassSBIUS

    ''' <summary>
    ''' Shared, so every instance in the process uses one set of credentials; they stay empty
    ''' strings until SetUserInfo overwrites all four at once.
    ''' </summary>
    Protected Shared m_userid As String = "" 'ユーザーID
    Protected Shared m_pass As String = "" 'パスワード
    Protected Shared m_pin As String = "" '取引パスワード
    Protected Shared m_meigi As String = "" '名義

    ''' <summary>
    ''' The footer text every page load of the site is waited for.
    ''' </summary>
    Private Const 確認文 As String = "金融商品取引法に係る表示"

    ''' <summary>
    ''' The US-stock pages, reached through the same ETGate redirect as the trading-start page in
    ''' EnsureForeignTradeAuthAsync: path names the page on the foreign-stock site.
    ''' </summary>
    Private Const SBIUS_ETGATE_URL As String = "https://www.sbisec.co.jp/ETGate/?_ControlID=WPLETsmR001Control&_PageID=WPLETsmR001Sdtl23&_ActionID=NoActionID&_DataStoreID=DSWPLETsmR001Control&OutSide=on&getFlg=on&path="
    ''' <summary>
    ''' Each page URL is the ETGate base plus its path, URL-encoded: for example,
    ''' foreign%2Ftrade%2Fspot%2Fus stands for foreign/trade/spot/us.
    ''' </summary>
    Private Const SBIUS_SPOT_TRADE_URL As String = SBIUS_ETGATE_URL & "foreign%2Ftrade%2Fspot%2Fus"
    Private Const SBIUS_MARGIN_TRADE_URL As String = SBIUS_ETGATE_URL & "foreign%2Ftrade%2Fmargin%2Fus"
    Private Const SBIUS_STOCK_ASSETS_URL As String = SBIUS_ETGATE_URL & "foreign%2Fassets%2Fspot%2Fus"
    Private Const SBIUS_MARGIN_ASSETS_URL As String = SBIUS_ETGATE_URL & "foreign%2Fassets%2Fmargin%2Fus"
    Private Const SBIUS_ORDER_REFER_URL As String = SBIUS_ETGATE_URL & "foreign%2Forder%2Frefer%2Fus"
    Private Const SBIUS_WALLET_URL As String = SBIUS_ETGATE_URL & "foreign%2Fwallet"

    ''' <summary>
    ''' The order page of one ticker: the page's own query (type=buy|sell, securities=ticker) goes
    ''' URL-encoded into the redirect's path, where OpenMarginRepaymentAsync also looks for it.
    ''' </summary>
    Private Shared Function BuildTradeUrl(baseUrl As String, tradeType As String, ticker As String) As String
        ' Example: BuildTradeUrl(SBIUS_SPOT_TRADE_URL, "buy", " aapl ") trims and uppercases the
        ' ticker, then appends %3Ftype%3Dbuy%26securities%3DAAPL. The encoded type%3Dbuy form is
        ' one of the two type patterns the repayment-link search accepts.
        Return baseUrl & Uri.EscapeDataString("?type=" & tradeType & "&securities=" & UCase(Trim(ticker)))
    End Function

    ''' <summary>
    ''' A page of the site that shows no login prompt counts as a live session.
    ''' </summary>
    Private Shared Function IsSbiLoggedInHtml(url As String, html As String) As Boolean
        ' Both conditions must hold: an off-site URL gives False, and so does a site page still
        ' showing the login prompt. Option Compare Text and CompareMethod.Text make both searches
        ' case-insensitive.
        Return InStr(url, "sbisec.co.jp", CompareMethod.Text) > 0 And InStr(html, "お客様サイトへログイン", CompareMethod.Text) = 0
    End Function

    ''' <summary>
    ''' ExecuteScriptAsync hands back a JSON value: a string literal becomes its text, null becomes "".
    ''' </summary>
    Private Shared Function DecodeScriptString(json As String) As String
        If String.IsNullOrEmpty(json) Then Return ""
        ' For example, the JSON text "abc" with its quotes becomes abc, and the text null
        ' deserializes to Nothing, which the If operator turns into an empty string. A numeric
        ' result such as 1 comes back through CStr as "1".
        Return If(CStr(Newtonsoft.Json.JsonConvert.DeserializeObject(Of Object)(json)), "")
    End Function

    ''' <summary>
    ''' Replaces all stored credentials, including the shared ones, for every later job.
    ''' </summary>
    Public Sub SetUserInfo(id As String, pass As String, pin As String, meigi As String) Implements IClassSBIUS.SetUserInfo
        m_userid = id
        m_pass = pass
        m_pin = pin
        m_meigi = meigi
    End Sub

    ''' <summary>
    ''' The login status code is whatever ReturnCd holds after the Login worker has run.
    ''' </summary>
    Public Function Login() As Integer Implements IClassSBIUS.Login
        RunJob("Login", Function() LoginT(), True)
        Return ReturnCd
    End Function

    Public Sub Logout() Implements IClassSBIUS.Logout
        RunJob("Logout", Function() logoutT(), True)
    End Sub

    Public Function OrderEntry(aTicker As String, aNum As Integer, a執行 As String, aValue As Double, a取引区分 As String,
                               a逆指値発動後執行 As String, a逆指値発動後指値 As Double, a注文期限 As String, a預かり区分 As String,
                               a決済方法 As String, ByRef OUT状態 As String) As Integer Implements IClassSBIUS.OrderEntry
        ' After the job, OUT状態 takes the worker's message and the worker's result becomes the
        ' return code.
        RunJob("OrderEntry", Function() OrderEntryT(aTicker, aNum, a執行, aValue, a取引区分, a逆指値発動後執行, a逆指値発動後指値, a注文期限, a預かり区分, a決済方法))
        OUT状態 = mess
        Return result
    End Function

    Public Function OrderExit(aTicker As String, aNum As Integer, a執行 As String, aValue As Double, a取引区分 As String,
                              a逆指値発動後執行 As String, a逆指値発動後指値 As Double, a注文期限 As String, a預かり区分 As String,
                              a決済方法 As String, ByRef OUT状態 As String) As Integer Implements IClassSBIUS.OrderExit
        ' Works like OrderEntry, but runs the exit worker; the caller gets the status text through
        ' OUT状態.
        RunJob("OrderExit", Function() OrderExitT(aTicker, aNum, a執行, aValue, a取引区分, a逆指値発動後執行, a逆指値発動後指値, a注文期限, a預かり区分, a決済方法))
        OUT状態 = mess
        Return result
    End Function

    ''' <summary>
    ''' The cancel worker sets mess where it stops on a failure, and result -2 where a login or an
    ''' error stopped it (its mess may then be empty): success is neither.
    ''' </summary>
    Public Function OrderAllCancel(aMode As Integer, ByRef OUT状態 As String) As Boolean Implements IClassSBIUS.OrderAllCancel
        RunJob("OrderAllCancel", Function() OrderAllCancelT(aMode))
        OUT状態 = mess
        ' Example: result 0 with empty mess gives True; result -2 gives False even if mess is
        ' empty; result 0 with any text in mess gives False.
        Return result >= 0 And mess = ""
    End Function

    Public Function GetPositionList(ByRef OUT状態 As String) As String Implements IClassSBIUS.GetPositionList
        ' The position list comes back in Plist, and any status text the worker left in mess comes
        ' back through OUT状態.
        RunJob("GetPositionList", Function() GetPositionListT())
        OUT状態 = mess
        Return Plist
    End Function

    Public Function GetBuyingPower() As String Implements IClassSBIUS.GetBuyingPower
        RunJob("GetBuyingPower", Function() GetBuyingPowerT())
        ' The buying-power text is returned through mess, not through a separate field.
        Return mess
    End Function

#Region "IClassSBIUS: ClassBase の共通メンバー"
    ''' <summary>
    ''' Each I_ member in this region forwards one interface member to the ClassBase method of the
    ''' same name, so interface callers reach the inherited behaviour unchanged.
    ''' </summary>
    Private Sub I_ClrDebugPrint() Implements IClassSBIUS.ClrDebugPrint
        ClrDebugPrint()
    End Sub
    Private Sub I_DebugPrint(mess As String) Implements IClassSBIUS.DebugPrint
        DebugPrint(mess)
    End Sub
    Private Sub I_DebugPrint(mess As String, dummy As String) Implements IClassSBIUS.DebugPrint
        DebugPrint(mess, dummy)
    End Sub
    Private Sub I_GetDebugPrint(ByRef result As String) Implements IClassSBIUS.GetDebugPrint
        GetDebugPrint(result)
    End Sub
    Private Sub I_SetOptionSleep(ms As Integer) Implements IClassSBIUS.SetOptionSleep
        SetOptionSleep(ms)
    End Sub
    Private Sub I_SetOptionMultiEdge(flag As Boolean) Implements IClassSBIUS.SetOptionMultiEdge
        SetOptionMultiEdge(flag)
    End Sub
    Private Sub I_SetOptionIEView(flag As Boolean) Implements IClassSBIUS.SetOptionIEView
        SetOptionIEView(flag)
    End Sub
    Private Sub I_SetOptionTimeout(ms As Integer) Implements IClassSBIUS.SetOptionTimeout
        SetOptionTimeout(ms)
    End Sub
    Private Sub I_SetOptionslipnum(n As Integer) Implements IClassSBIUS.SetOptionslipnum
        SetOptionslipnum(n)
    End Sub
    Private Sub I_SetOptionslipunit(unit As String) Implements IClassSBIUS.SetOptionslipunit
        SetOptionslipunit(unit)
    End Sub
    Private Sub I_SetOptionslipShikkoukubun(kubun As String) Implements IClassSBIUS.SetOptionslipShikkoukubun
        SetOptionslipShikkoukubun(kubun)
    End Sub
    Private Sub I_SetOptionTestmode(flag As Boolean) Implements IClassSBIUS.SetOptionTestmode
        SetOptionTestmode(flag)
    End Sub
    Private Sub I_SetOptionKISEISOTI(flag As Boolean) Implements IClassSBIUS.SetOptionKISEISOTI
        SetOptionKISEISOTI(flag)
    End Sub
    Private Sub I_SetOptionYORYOKUAbort(flag As Boolean) Implements IClassSBIUS.SetOptionYORYOKUAbort
        SetOptionYORYOKUAbort(flag)
    End Sub
    Private Sub I_SetOptionMonexFurikae(furikae As String) Implements IClassSBIUS.SetOptionMonexFurikae
        SetOptionMonexFurikae(furikae)
    End Sub
    Private Sub I_SetDownLoadFolder(Path As String) Implements IClassSBIUS.SetDownLoadFolder
        SetDownLoadFolder(Path)
    End Sub
    Private Sub I_SetOptionSashinejidouchousei(flag As Boolean) Implements IClassSBIUS.SetOptionSashinejidouchousei
        SetOptionSashinejidouchousei(flag)
    End Sub
    Private Sub I_SetAutoLogoutMode(mode As Integer) Implements IClassSBIUS.SetAutoLogoutMode
        SetAutoLogoutMode(mode)
    End Sub
    Private Sub I_SetOptionDialogSkip(flag As Boolean) Implements IClassSBIUS.SetOptionDialogSkip
        SetOptionDialogSkip(flag)
    End Sub
    Private Sub I_SetOptionNyousatsuRyoukin(flag As Boolean) Implements IClassSBIUS.SetOptionNyousatsuRyoukin
        SetOptionNyousatsuRyoukin(flag)
    End Sub
    Private Sub I_SetOptionOrderVisualConfirm(flag As Boolean) Implements IClassSBIUS.SetOptionOrderVisualConfirm
        SetOptionOrderVisualConfirm(flag)
    End Sub
    Private Sub I_Excelを手前に設定() Implements IClassSBIUS.Excelを手前に設定
        Excelを手前に設定()
    End Sub
    Private Function I_Getmessage() As String Implements IClassSBIUS.Getmessage
        Return Getmessage()
    End Function
    Private Function I_last_message() As String Implements IClassSBIUS.last_message
        Return last_message()
    End Function
    Private Function I_GetVersion() As String Implements IClassSBIUS.GetVersion
        Return GetVersion()
    End Function
    Private Sub I_DebugMsgBox_PupupCtrl(popupdisable As Boolean) Implements IClassSBIUS.DebugMsgBox_PupupCtrl
        DebugMsgBox_PupupCtrl(popupdisable)
    End Sub
    Private Sub I_DebugMsgBox_MailCtrl(mailenable As Boolean) Implements IClassSBIUS.DebugMsgBox_MailCtrl
        DebugMsgBox_MailCtrl(mailenable)
    End Sub
    Private Sub I_SetResultURL(aURL As String) Implements IClassSBIUS.SetResultURL
        SetResultURL(aURL)
    End Sub
    Private Sub I_Close() Implements IClassSBIUS.Close
        Close()
    End Sub
#End Region


    ''' <summary>
    ''' 保有株式一覧での返済リンクから返済画面を開く
    ''' </summary>
    Private Async Function OpenMarginRepaymentAsync(ticker As String, tradeType As String) As Task(Of Boolean)
        ' Searches every link on the current page and clicks the first one that matches. Returns
        ' True only when a matching repayment link was found and clicked.
        Dim script As New StringBuilder
        script.AppendLine("(() => {")
        ' Backslashes are doubled before quotes are escaped, so that the quote escape is not
        ' itself doubled. This keeps the ticker a single-quoted JavaScript literal.
        script.AppendLine("  const ticker = '" & Replace(Replace(ticker, "\", "\\"), "'", "\'") & "'.toUpperCase();")
        script.AppendLine("  const tradeType = '" & Replace(Replace(tradeType, "\", "\\"), "'", "\'") & "';")
        script.AppendLine("  const links = Array.from(document.querySelectorAll('a[href]'));")
        script.AppendLine("  const target = links.find(a => {")
        script.AppendLine("    const href = a.href || '';")
        ' When the link sits in a list row, an ARIA row or a table row, that row's whole text is
        ' searched; otherwise only the link's own text is searched.
        script.AppendLine("    const row = a.closest('li.table-row,[role=""row""],tr');")
        script.AppendLine("    const text = ((row ? row.innerText : a.innerText) || '').replace(/\s+/g, ' ').trim().toUpperCase();")
        script.AppendLine("    return href.indexOf('/repayment') >= 0")
        ' The ticker may appear either in the link's SECURITIES= parameter or anywhere in the
        ' uppercased, whitespace-collapsed row text, which is a plain substring test.
        script.AppendLine("      && (href.toUpperCase().indexOf('SECURITIES=' + ticker) >= 0 || text.indexOf(ticker) >= 0)")
        ' The trade type is accepted both raw and URL-encoded, because BuildTradeUrl turns '='
        ' into %3D inside the redirect path.
        script.AppendLine("      && (href.indexOf('type=' + tradeType) >= 0 || href.indexOf('type%3D' + tradeType) >= 0);")
        script.AppendLine("  });")
        script.AppendLine("  if (!target) return 0;")
        script.AppendLine("  target.click();")
        script.AppendLine("  return 1;")
        script.AppendLine("})();")
        ' The script returns a number, so ExecuteScriptAsync yields the JSON text 1 or 0, which
        ' CInt converts for the comparison.
        Return CInt(Await view2.ExecuteScriptAsync(script.ToString)) = 1
    End Function

    ''' <summary>
    ''' 数量入力欄にフォーカスを与える
    ''' </summary>
    Private Async Function FocusMarginQuantityInputAsync() As Task(Of Boolean)
        Dim script As New StringBuilder
        script.AppendLine("(() => {")
        script.AppendLine("  const inputs = Array.from(document.querySelectorAll('input'));")
        ' The known id wins. Otherwise the first input whose id, name, placeholder or aria-label
        ' matches the pattern is used; missing attributes join as empty text.
        script.AppendLine("  const target = document.querySelector('input#quantity-input-stockCount')")
        script.AppendLine("    || inputs.find(e => /quantity|stockCount|数量|株数/.test([e.id, e.name, e.placeholder, e.getAttribute('aria-label')].join(' ')));")
        script.AppendLine("  if (!target) return 0;")
        script.AppendLine("  target.focus();")
        script.AppendLine("  return 1;")
        script.AppendLine("})();")
        Return CInt(Await view2.ExecuteScriptAsync(script.ToString)) = 1
    End Function

    ''' <summary>
    ''' 指定モードの注文取消リンクを収集する　0:全て 1:現物 2:信用
    ''' </summary>
    Private Async Function GetOrderCancelHrefsAsync(aMode As Integer) As Task(Of String)
        Dim script As New StringBuilder
        script.AppendLine("(() => {")
        ' aMode is written into the script as a number; any value other than 0, 1 or 2 makes
        ' matchMode reject every link, so nothing is collected.
        script.AppendLine("  const mode = " & aMode & ";")
        script.AppendLine("  const matchMode = href => {")
        script.AppendLine("    if (mode === 0) return true;")
        script.AppendLine("    const h = href.toLowerCase();")
        script.AppendLine("    if (mode === 1) return h.indexOf('spot') >= 0;")
        script.AppendLine("    if (mode === 2) return h.indexOf('margin') >= 0;")
        script.AppendLine("    return false;")
        script.AppendLine("  };")
        script.AppendLine("  const hrefs = [];")
        script.AppendLine("  for (const a of document.querySelectorAll('a[href]')) {")
        script.AppendLine("    const href = a.href || '';")
        ' A link counts only if its href contains /cancel, compared in lowercase, and it passes
        ' the mode filter, which is a substring test for spot or margin.
        script.AppendLine("    if (href.toLowerCase().indexOf('/cancel') >= 0 && matchMode(href)) hrefs.push(href);")
        script.AppendLine("  }")
        ' The Set drops duplicate hrefs but keeps first-seen order. With no matches, the result is
        ' an empty string, which DecodeScriptString passes through as "".
        script.AppendLine("  return Array.from(new Set(hrefs)).join('\n');")
        script.AppendLine("})();")
        Return DecodeScriptString(Await view2.ExecuteScriptAsync(script.ToString))
    End Function

    ''' <summary>
    ''' いま画面にある「次へ」リンクを押す
    ''' </summary>
    Private Async Function ClickNextOrderReferPageAsync() As Task(Of Boolean)
        Dim script As New StringBuilder
        script.AppendLine("(() => {")
        script.AppendLine("  const candidates = Array.from(document.querySelectorAll('a,button,input[type=""button""],input[type=""submit""]'));")
        ' The visible text or value must equal 次へ exactly once whitespace is collapsed, and
        ' disabled elements are skipped. On the last page this returns False, which can end a
        ' paging loop.
        script.AppendLine("  const target = candidates.find(e => ((e.innerText || e.value || '') + '').replace(/\s+/g, ' ').trim() === '次へ' && !e.disabled);")
        script.AppendLine("  if (!target) return 0;")
        script.AppendLine("  target.click();")
        script.AppendLine("  return 1;")
        script.AppendLine("})();")
        Return CInt(Await view2.ExecuteScriptAsync(script.ToString)) = 1
    End Function

    'SBI取引時追加認証の待機
    Private Async Function WaitTradeAdditionalAuthAsync(logPrefix As String) As Task(Of Boolean)
        Dim dlgTimeout As Integer
        Dim sw As Stopwatch

        sw = New Stopwatch

        ' The wait is never shorter than 180000 ms: a timeout option of 30000 gives 180000, while
        ' 300000 stays 300000.
        dlgTimeout = System.Math.Max(m_option_timeout, 180000)

        ' The stopwatch starts before the prompt, so any time spent in the message box counts
        ' toward the limit.
        sw.Restart()

        Try
            ' When the detection notice is absent, the method returns True at once, with no prompt
            ' and no log entry.
            If InStr(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"), "普段と「異なる環境からの操作」が検知されました", CompareMethod.Text) = 0 Then
                Return True
            End If

            DebugPrint(logPrefix & " 取引時追加認証", "Log.txt")

            DebugMsgBox("恐れ入りますがこのダイアログを閉じてから、取引時追加認証の手続きをお願い致します", MsgBoxStyle.OkOnly, "")

            ' Re-reads the body each round until the notice disappears. DoEvents keeps the host's
            ' message loop running between polls.
            While InStr(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"), "普段と「異なる環境からの操作」が検知されました", CompareMethod.Text) <> 0

                If dlgTimeout < sw.ElapsedMilliseconds Then
                    mess = "失敗(取引時追加認証タイムアウト)"
                    Return False
                End If

                Await Sleep(m_option_sleep)

                Application.DoEvents()

            End While

            ' Waits for the footer text, so that the caller continues on a fully loaded page.
            Await EdgeComplete(確認文, 0, 0)

            Return True
        Catch ex As Exception
            DebugPrint(logPrefix & " 取引時追加認証-例外", "Log.txt")

            mess = "失敗(取引時追加認証)"

            Return False
        End Try

    End Function

    '外国株式取引の電話番号認証が必要であれば完了まで待機する
    Private Async Function EnsureForeignTradeAuthAsync() As Task(Of Boolean)
        Dim sw As Stopwatch
        Dim loginTimeout As Integer
        Dim loginDialogDisplayed As Boolean
        Dim html As String
        Dim src As String

        ' Opening the spot trading page both triggers the phone-authentication screen if the site
        ' requires it and leaves the view on that page when the method returns True.
        view2.CoreWebView2.Navigate(SBIUS_SPOT_TRADE_URL)
        Await EdgeComplete(確認文, 20000, 0)
        Await Sleep(m_option_sleep)

        sw = New Stopwatch

        loginDialogDisplayed = False
        loginTimeout = System.Math.Max(m_option_timeout, 180000)

        sw.Restart()

        Do
            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            src = view2.CoreWebView2.Source

            ' Authentication counts as pending while either text marker is in the body or the URL
            ' contains /foreign/trade/auth; it is done only when all three checks come back empty.
            If InStr(html, "第三者による不正取引を防ぐため", CompareMethod.Text) = 0 And
               InStr(html, "認証用電話番号", CompareMethod.Text) = 0 And
               InStr(src, "/foreign/trade/auth", CompareMethod.Text) = 0 Then
                Return True
            End If

            ' The prompt and log entry appear only on the first pending round; later rounds just
            ' keep polling.
            If Not loginDialogDisplayed Then
                DebugPrint("ClassSbiUS::EnsureForeignTradeAuthAsync R:電話番号認証", "Log.txt")
                DebugMsgBox("外国株式取引の電話番号認証が必要です。認証後、このダイアログを閉じてください。", MsgBoxStyle.OkOnly, "")
                loginDialogDisplayed = True
            End If
            'タイムアウトであれば終了する
            If loginTimeout < sw.ElapsedMilliseconds Then
                mess = "失敗(外国株式電話番号認証タイムアウト)"
                Return False
            End If

            Await Sleep(m_option_sleep)

            Application.DoEvents()

        Loop

    End Function

End Class
