' Drives a browser login to a broker's member site inside a WebView2 control and exposes the
' trading calls of IClassMatsuiE. Each public call hands a worker to RunJob and then reads the
' status that the worker left in the inherited fields ReturnCd, result, mess or Plist. SetUserInfo
' stores the credentials in shared fields, so they must be set before Login and every instance
' sees them. LoginT reuses a page that is already logged in; otherwise it loads the member page,
' fills in the ID and password or starts a passkey login, polls the page body for the outcome and
' then opens the Japanese stock tab. Option Compare Text makes the file's string comparisons
' case-insensitive.
Option Compare Text

Imports System.Threading
Imports System.Web
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json
Imports Newtonsoft.Json.JsonSerializationException

Partial Public Class ClassMatsuiE
    Inherits ClassBase

    ''' <summary>
    ''' These fields are Shared, so all instances hold one set of credentials and URLs, and the last
    ''' SetUserInfo call overwrites them for every instance.
    ''' </summary>
    Protected Shared m_userid As String = ""
    Protected Shared m_pass As String = ""
    Protected Shared m_pin As String = ""
    Protected Shared m_meigi As String = ""
    ''' <summary>
    ''' LoginT empties this field and the next one at its end.
    ''' </summary>
    Protected Shared m_Genbutsu_Url As String = ""
    Protected Shared m_Shinyou_Url As String = ""

    ''' <summary>
    ''' Only stores the values; nothing is checked or sent until LoginT reads m_userid, m_pass and
    ''' m_meigi.
    ''' </summary>
    Public Sub SetUserInfo(id As String, pass As String, pin As String, meigi As String) Implements IClassMatsuiE.SetUserInfo
        m_userid = id
        m_pass = pass
        m_pin = pin
        m_meigi = meigi
    End Sub

    Public Function Login() As Integer Implements IClassMatsuiE.Login
        ' Login returns ReturnCd rather than result, so its codes are those set in LoginT: 1 for
        ' success, -1 or -2 for the handled failures, 8 for a system error, and 9 for a page-load
        ' timeout.
        RunJob("Login", Function() LoginT(), True)
        Return ReturnCd
    End Function

    Public Sub Logout() Implements IClassMatsuiE.Logout
        RunJob("Logout", Function() logoutT(), True)
    End Sub

    Public Function OrderEntry(aCode As String, aMarket As String, aNum As Integer, a執行 As String, aValue As Double,
                               a取引区分 As String, a逆指値発動後指値 As Double, a子1執行 As String, a追跡トリガー As Double,
                               a追跡予約値段 As Double, a返済予約指値 As Double, a返済予約逆指値 As Double, a注文期限 As String,
                               a返済注文期限 As String, a口座 As String, ByRef out状態 As String) As Integer Implements IClassMatsuiE.OrderEntry
        ' The status text and return code are read from the shared mess and result fields after
        ' RunJob, so the worker must have set them by then.
        RunJob("OrderEntry", Function() OrderEntryT(aCode, aMarket, aNum, a執行, aValue, a取引区分, a逆指値発動後指値, a子1執行,
                                                    a追跡トリガー, a追跡予約値段, a返済予約指値, a返済予約逆指値, a注文期限, a返済注文期限, a口座))
        out状態 = mess
        Return result
    End Function

    Public Function OrderExit(aCode As String, aMarket As String, aNum As Integer, a執行 As String, aValue As Double,
                              a取引区分 As String, a逆指値発動後指値 As Double, a追跡トリガー As Double, a追跡予約値段 As Double,
                              a注文期限 As String, ByRef out状態 As String) As Integer Implements IClassMatsuiE.OrderExit
        RunJob("OrderExit", Function() OrderExitT(aCode, aMarket, aNum, a執行, aValue, a取引区分, a逆指値発動後指値,
                                                  a追跡トリガー, a追跡予約値段, a注文期限))
        out状態 = mess
        Return result
    End Function

    ''' <summary>
    ''' The cancel worker writes mess only when it fails (login, page error, exception, where result
    ''' is -2), so the run succeeded when mess is still empty or holds the login's "成功".
    ''' </summary>
    Public Function OrderAllCancel(aMode As Integer, ByRef OUT状態 As String) As Boolean Implements IClassMatsuiE.OrderAllCancel
        ' Unlike Login and Logout, this call passes no third argument to RunJob.
        RunJob("OrderAllCancel", Function() OrderAllCancelT(aMode))
        OUT状態 = mess
        Return result >= 0 And (mess = "" Or mess = "成功")
    End Function

    Public Function GetPositionList(ByRef OUT状態 As String) As String Implements IClassMatsuiE.GetPositionList
        RunJob("GetPositionList", Function() GetPositionListT())
        OUT状態 = mess
        ' The position list comes back through the inherited Plist field rather than through the
        ' worker's return value.
        Return Plist
    End Function

#Region "IClassMatsuiE: ClassBase の共通メンバー"
    ''' <summary>
    ''' These are private explicit interface implementations, so the ClassBase members are reachable
    ''' through IClassMatsuiE without being re-declared here. Each one only forwards its call.
    ''' </summary>
    Private Sub I_ClrDebugPrint() Implements IClassMatsuiE.ClrDebugPrint
        ClrDebugPrint()
    End Sub
    Private Sub I_DebugPrint(mess As String) Implements IClassMatsuiE.DebugPrint
        DebugPrint(mess)
    End Sub
    Private Sub I_DebugPrint(mess As String, dummy As String) Implements IClassMatsuiE.DebugPrint
        DebugPrint(mess, dummy)
    End Sub
    Private Sub I_GetDebugPrint(ByRef result As String) Implements IClassMatsuiE.GetDebugPrint
        GetDebugPrint(result)
    End Sub
    Private Sub I_SetOptionSleep(ms As Integer) Implements IClassMatsuiE.SetOptionSleep
        SetOptionSleep(ms)
    End Sub
    Private Sub I_SetOptionMultiEdge(flag As Boolean) Implements IClassMatsuiE.SetOptionMultiEdge
        SetOptionMultiEdge(flag)
    End Sub
    Private Sub I_SetOptionIEView(flag As Boolean) Implements IClassMatsuiE.SetOptionIEView
        SetOptionIEView(flag)
    End Sub
    Private Sub I_SetOptionTimeout(ms As Integer) Implements IClassMatsuiE.SetOptionTimeout
        SetOptionTimeout(ms)
    End Sub
    Private Sub I_SetOptionslipnum(n As Integer) Implements IClassMatsuiE.SetOptionslipnum
        SetOptionslipnum(n)
    End Sub
    Private Sub I_SetOptionslipunit(unit As String) Implements IClassMatsuiE.SetOptionslipunit
        SetOptionslipunit(unit)
    End Sub
    Private Sub I_SetOptionslipShikkoukubun(kubun As String) Implements IClassMatsuiE.SetOptionslipShikkoukubun
        SetOptionslipShikkoukubun(kubun)
    End Sub
    Private Sub I_SetOptionTestmode(flag As Boolean) Implements IClassMatsuiE.SetOptionTestmode
        SetOptionTestmode(flag)
    End Sub
    Private Sub I_SetOptionKISEISOTI(flag As Boolean) Implements IClassMatsuiE.SetOptionKISEISOTI
        SetOptionKISEISOTI(flag)
    End Sub
    Private Sub I_SetOptionYORYOKUAbort(flag As Boolean) Implements IClassMatsuiE.SetOptionYORYOKUAbort
        SetOptionYORYOKUAbort(flag)
    End Sub
    Private Sub I_SetOptionMonexFurikae(furikae As String) Implements IClassMatsuiE.SetOptionMonexFurikae
        SetOptionMonexFurikae(furikae)
    End Sub
    Private Sub I_SetDownLoadFolder(Path As String) Implements IClassMatsuiE.SetDownLoadFolder
        SetDownLoadFolder(Path)
    End Sub
    Private Sub I_SetOptionSashinejidouchousei(flag As Boolean) Implements IClassMatsuiE.SetOptionSashinejidouchousei
        SetOptionSashinejidouchousei(flag)
    End Sub
    Private Sub I_SetAutoLogoutMode(mode As Integer) Implements IClassMatsuiE.SetAutoLogoutMode
        SetAutoLogoutMode(mode)
    End Sub
    Private Sub I_SetOptionDialogSkip(flag As Boolean) Implements IClassMatsuiE.SetOptionDialogSkip
        SetOptionDialogSkip(flag)
    End Sub
    Private Sub I_SetOptionNyousatsuRyoukin(flag As Boolean) Implements IClassMatsuiE.SetOptionNyousatsuRyoukin
        SetOptionNyousatsuRyoukin(flag)
    End Sub
    Private Sub I_SetOptionOrderVisualConfirm(flag As Boolean) Implements IClassMatsuiE.SetOptionOrderVisualConfirm
        SetOptionOrderVisualConfirm(flag)
    End Sub
    Private Sub I_Excelを手前に設定() Implements IClassMatsuiE.Excelを手前に設定
        Excelを手前に設定()
    End Sub
    Private Function I_Getmessage() As String Implements IClassMatsuiE.Getmessage
        Return Getmessage()
    End Function
    Private Function I_last_message() As String Implements IClassMatsuiE.last_message
        Return last_message()
    End Function
    Private Function I_GetVersion() As String Implements IClassMatsuiE.GetVersion
        Return GetVersion()
    End Function
    Private Sub I_DebugMsgBox_PupupCtrl(popupdisable As Boolean) Implements IClassMatsuiE.DebugMsgBox_PupupCtrl
        DebugMsgBox_PupupCtrl(popupdisable)
    End Sub
    Private Sub I_DebugMsgBox_MailCtrl(mailenable As Boolean) Implements IClassMatsuiE.DebugMsgBox_MailCtrl
        DebugMsgBox_MailCtrl(mailenable)
    End Sub
    Private Sub I_SetResultURL(aURL As String) Implements IClassMatsuiE.SetResultURL
        SetResultURL(aURL)
    End Sub
    Private Sub I_Close() Implements IClassMatsuiE.Close
        Close()
    End Sub
#End Region

    ''' <summary>
    ''' It sets ReturnCd and mess as its outputs, and every handled failure jumps to the ending
    ''' label. That label dismisses any modal OK button and clears the shared URLs, but code that
    ''' runs before the Try block is not covered by the Catch.
    ''' </summary>
    Public Async Function LoginT() As Task
        DebugPrint("ClassMatsuiE::LoginT R:000", "Log.txt")

        '2023/05/26
        If AssignForm("松井", m_userid, m_pass, m_meigi, Me) Then
            Await InitializeAsync()
        End If

        ' Success is assumed up front, so the already-logged-in shortcut below keeps these values.
        mess = "成功"
        ReturnCd = 1
        ' An open session is reused when the current page is on the broker's domain and its body
        ' contains "logout". In that case no navigation takes place.
        If Form.Visible Then
            Dim bodyHtml As Object = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            If InStr(view2.CoreWebView2.Source, "matsui.co.jp", CompareMethod.Text) <> 0 And
                CompareHTML(bodyHtml, "logout") Then
                ReturnCd = 1
                GoTo ending
            End If
        End If

        DebugPrint("ClassMatsuiE::LoginT R:001", "Log.txt")

        Dim url As Object = "https://trade.matsui.co.jp/mgap/member"
        Try

            'WebView2の初期化
            DebugPrint("ClassMatsuiE::LoginT R:002", "Log.txt")
            ' The core is ensured before Navigate, because the visibility check above touches
            ' CoreWebView2 only when the form is showing.
            Await view2.EnsureCoreWebView2Async()
            view2.CoreWebView2.Navigate(url)

            Thread.Sleep(m_option_sleep)
            ' EdgeComplete leaves its outcome in ReturnCd, and the next lines read it: 8 is split
            ' into maintenance or system error by the page text, and 9 is a timeout.
            Await EdgeComplete("", 0, 0)
            DebugPrint("ClassMatsuiE::LoginT R:003" & ReturnCd & " " & tm, "Log.txt")
            ' sw is assigned only in the Else branch. That branch is the only one that does not
            ' jump to ending, so the later sw.Restart calls and timeout checks always have a
            ' stopwatch.
            Dim sw As Stopwatch
            If ReturnCd = 8 Then
                html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;"))
                If InStr(html, "現在、メンテナンス中です", CompareMethod.Text) > 0 Then
                    DebugMsgBox("システムメンテナンス中です。処理を中断します。", MsgBoxStyle.Critical Or &H40000, "")
                    mess = "失敗（メンテナンス中）"
                    GoTo ending
                End If
                DebugMsgBox("ログイン画面表示でシステムエラーが発生しました。接続リセットをお試しください。", MsgBoxStyle.Critical Or &H40000, "")
                mess = "システムエラー(Login画面表示)"
                GoTo ending
            ElseIf ReturnCd = 9 Then
                DebugMsgBox("ログイン画面表示でタイムアウトが発生しました。接続リセットをお試しください。。", MsgBoxStyle.Critical Or &H40000, "")
                mess = "Timeout(Login画面表示)"
                GoTo ending
            Else
                sw = New Stopwatch()
                sw.Restart()
                Do

                    ' The loop polls the body until the login form's "password" text appears or
                    ' m_option_timeout passes. It has no sleep between polls apart from the
                    ' awaited script call.
                    html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                    If InStr(html, "password", CompareMethod.Text) <> 0 Then
                        DebugPrint("ClassMatsuiE::LoginT R:003-1", "Log.txt")
                        Exit Do
                    End If
                    If m_option_timeout < sw.ElapsedMilliseconds Then
                        DebugPrint("ClassMatsuiE::LoginT R:003-2", "Log.txt")
                        DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", MsgBoxStyle.OkOnly, "")
                        mess = "失敗(Loginタイムアウト)"
                        ReturnCd = -1
                        GoTo ending
                    End If
                Loop
            End If

            DebugPrint("ClassMatsuiE::LoginT R:004", "Log.txt")

            If CompareHTML(html, "password") Then
                DebugPrint("ClassMatsuiE::LoginT R:004-1", "Log.txt")

                ' And binds tighter than Or, so this is (both PASSKEY) Or (both empty). Under
                ' Option Compare Text, "passkey"/"passkey" also takes the passkey path.
                If (m_userid = "PASSKEY" And m_pass = "PASSKEY" Or
                    m_userid = "" And m_pass = "") Then
                    DebugPrint("ClassMatsuiE::LoginT R:PASSKEY-000", "Log.txt")

                    ' 実画面で採取:
                    '   <div id="login-passkey-tag" class="gr-tab">
                    '     パスキーログイン</div>
                    '   <button id="login-passkey-btn" type="button">パスキーでログイン</button>
                    ' 既定登録は PASSKEY/PASSKEY。空欄ログインも PASSKEY/PASSKEY と同じ処理を使う。
                    Dim js_click As String = "(()=>{" &
                    "const tab=document.querySelector('#login-passkey-tag');" &
                    "if(tab&&!tab.classList.contains('is-active'))tab.click();" &
                    "const btn=document.querySelector('#login-passkey-btn')" &
                    "||[...document.querySelectorAll('button')]" &
                    ".find(b=>b.textContent.includes('パスキーでログイン'));" &
                    "if(!btn)return 'button not found';" &
                    "btn.dispatchEvent(new MouseEvent('mousedown',{bubbles:true,cancelable:true,view:window}));" &
                    "btn.dispatchEvent(new MouseEvent('mouseup',{bubbles:true,cancelable:true,view:window}));" &
                    "btn.dispatchEvent(new MouseEvent('click',{bubbles:true,cancelable:true,view:window}));" &
                    "return 'clicked';" &
                    "})();"
                    Dim sp As Object = Await view2.CoreWebView2.ExecuteScriptAsync(js_click)
                    DebugPrint("ClassMatsuiE::LoginT R:PASSKEY-001 " & sp, "Log.txt")

                    ' ExecuteScriptAsync returns JSON, so the value is a quoted string, and a
                    ' substring test is used instead of equality.
                    If InStr(sp, "button not found", CompareMethod.Text) > 0 Then
                        DebugMsgBox("パスキーでログインボタンが見つかりませんでした。接続リセットをお試しください。", MsgBoxStyle.Critical Or &H40000, "")
                        mess = "失敗(パスキーボタン未検出)"
                        ReturnCd = -1
                        GoTo ending
                    End If

                    '遷移待ち後、html を読み直す
                    sw.Restart()
                    ' This loop ends on logout text, maintenance text, passkey failure text, or
                    ' the timeout, which is at least 180000 ms to leave time for the OS passkey
                    ' prompt.
                    Do
                        html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                        If InStr(html, "logout", CompareMethod.Text) <> 0 Or
                           InStr(html, "ログアウト", CompareMethod.Text) > 0 Then
                            DebugPrint("ClassMatsuiE::LoginT R:PASSKEY-002", "Log.txt")
                            Exit Do
                        End If
                        If InStr(html, "現在、メンテナンス中", CompareMethod.Text) > 0 Then
                            DebugMsgBox("メンテナンス中です。", MsgBoxStyle.Critical Or &H40000, "")
                            mess = "失敗(メンテナンス中)"
                            ReturnCd = -2
                            GoTo ending
                        End If
                        If InStr(html, "パスキー", CompareMethod.Text) > 0 And
                           (InStr(html, "失敗", CompareMethod.Text) > 0 Or
                            InStr(html, "エラー", CompareMethod.Text) > 0 Or
                            InStr(html, "利用できません", CompareMethod.Text) > 0) Then
                            DebugMsgBox("パスキーでのログインに失敗しました。ご確認の上、再度お試し下さい。", MsgBoxStyle.Critical Or &H40000, "")
                            mess = "失敗(パスキー認証エラー)"
                            ReturnCd = -2
                            GoTo ending
                        End If
                        ' CLng makes Math.Max pick the Long overload to match ElapsedMilliseconds.
                        ' For example, a timeout of 30000 gives a limit of 180000, while 300000
                        ' stays 300000.
                        If Math.Max(CLng(m_option_timeout), 180000) < sw.ElapsedMilliseconds Then
                            DebugPrint("ClassMatsuiE::LoginT R:PASSKEY-003", "Log.txt")
                            DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", MsgBoxStyle.OkOnly, "")
                            mess = "失敗(Loginタイムアウト)"
                            ReturnCd = -1
                            GoTo ending
                        End If
                        ' DoEvents and the awaited sleep give the form and the OS passkey prompt
                        ' time to run between polls.
                        Application.DoEvents()
                        Await Sleep(m_option_sleep)
                    Loop
                    ' After a passkey login, the Japanese stock tab is opened and the page is
                    ' given up to m_option_timeout to show 株価情報. ReturnCd is then forced to 1
                    ' whatever EdgeComplete left.
                    Await ClickByText("li", "日本株", 1)
                    Await EdgeComplete("株価情報", m_option_timeout, 0)
                    Thread.Sleep(m_option_sleep)
                    ReturnCd = 1
                    DebugPrint("ClassMatsuiE::LoginT R:PASSKEY-004 " & ReturnCd, "Log.txt")

                    GoTo ending
                End If

loop_again:
                ' JsonConvert.SerializeObject turns the ID into a quoted JavaScript string literal
                ' with escaping, so a quote or backslash in it cannot break the script; for
                ' example, ab"c becomes "ab\"c". The phone-verification retry returns here to fill
                ' both fields again.
                Await view2.ExecuteScriptAsync("document.getElementsByName('user')[0].value=" & JsonConvert.SerializeObject(m_userid) & ";")
                DebugPrint("ClassMatsuiE::LoginT R:004-2", "Log.txt")

                Await view2.ExecuteScriptAsync("document.getElementsByName('password')[0].value=" & JsonConvert.SerializeObject(m_pass) & ";")
                DebugPrint("ClassMatsuiE::LoginT R:004-3", "Log.txt")

                Thread.Sleep(m_option_sleep)
                ' The script first closes a visible on-screen keyboard (a button labelled 閉じる). It
                ' keeps visible controls whose text contains ログイン but not the passkey,
                ' other-product or account-opening words, and prefers exact ログイン matches if any
                ' exist. Each candidate is scored +100000 for exact text and +10000 for sitting in
                ' a form with an ID or password input, minus the Manhattan distance between its
                ' centre and the password field's centre. For example, a form button 30px across
                ' and 40px down from the password field scores 109930, which beats an exact button
                ' outside any form only 20px away at 99980.
                Dim js As String = "(()=>{try{" &
                "const visible=e=>{if(!e)return false;const s=getComputedStyle(e);const r=e.getBoundingClientRect();" &
                "return s.display!=='none'&&s.visibility!=='hidden'&&r.width>0&&r.height>0;};" &
                "const text=e=>((e.innerText||e.value||e.textContent||'')+'').replace(/\s+/g,' ').trim();" &
                "const closeKeyboard=()=>{const close=[...document.querySelectorAll('button,input[type=button],a')]" &
                ".filter(visible).find(e=>text(e)==='閉じる');if(close){close.click();return true;}return false;};" &
                "const closed=closeKeyboard();" &
                "const pass=document.querySelector('input[name=password],#login-password,input[type=password]');" &
                "const candidates=[...document.querySelectorAll('button,input[type=button],input[type=submit],a')]" &
                ".filter(visible).filter(e=>{const t=text(e);return t.includes('ログイン')" &
                "&&!/(パスキー|投資信託|米国株|FX|クラシック|口座開設)/.test(t);});" &
                "const exact=candidates.filter(e=>text(e)==='ログイン');" &
                "const targets=exact.length?exact:candidates;" &
                "if(targets.length===0)return closed?'keyboard closed; login button not found':'login button not found';" &
                "const score=e=>{let v=text(e)==='ログイン'?100000:0;" &
                "const form=e.closest('form');" &
                "if(form&&(form.querySelector('input[name=user],#login-id')||" &
                "form.querySelector('input[name=password],#login-password')))v+=10000;" &
                "if(pass){const a=e.getBoundingClientRect();const b=pass.getBoundingClientRect();" &
                "v-=Math.abs((a.left+a.right)/2-(b.left+b.right)/2)+" &
                "Math.abs((a.top+a.bottom)/2-(b.top+b.bottom)/2);}" &
                "return v;};" &
                "const btn=targets.sort((a,b)=>score(b)-score(a))[0];" &
                "btn.scrollIntoView({block:'center',inline:'center'});btn.focus();" &
                "btn.dispatchEvent(new MouseEvent('mousedown',{bubbles:true,cancelable:true,view:window}));" &
                "btn.dispatchEvent(new MouseEvent('mouseup',{bubbles:true,cancelable:true,view:window}));" &
                "btn.click();" &
                "return closed?'keyboard closed; login clicked':'login clicked';" &
                "}catch(ex){return 'error:'+ex.message;}})();"
                Dim s As Object = Await view2.CoreWebView2.ExecuteScriptAsync(js)
                DebugPrint("ClassMatsuiE::LoginT R:004-4 " & s, "Log.txt")
                ' The substring test also catches the "keyboard closed; login button not found"
                ' variant, and any "error:" text comes from the script's own catch block.
                If InStr(CStr(s), "login button not found", CompareMethod.Text) > 0 Or
                InStr(CStr(s), "error:", CompareMethod.Text) > 0 Then
                    DebugMsgBox("ログインボタンが見つかりませんでした。接続リセットをお試しください。", MsgBoxStyle.Critical Or &H40000, "")
                    mess = "失敗(ログインボタン未検出)"
                    ReturnCd = -1
                    GoTo ending
                End If
                ' ReturnCd is again taken from EdgeComplete: 9 is reported as a timeout and 8 as a
                ' system error.
                Await EdgeComplete("", 0, 0)
                If ReturnCd = 9 Then
                    DebugMsgBox("ログイン処理でタイムアウトが発生しました。接続リセットをお試しください。", MsgBoxStyle.Critical Or &H40000, "")
                    mess = "Timeout(取引画面表示)"
                    GoTo ending
                ElseIf ReturnCd = 8 Then
                    DebugMsgBox("ログイン処理でシステムエラーが発生しました。接続リセットをお試しください。", MsgBoxStyle.Critical Or &H40000, "")
                    mess = "システムエラー(ログイン)"
                    GoTo ending
                End If
                Thread.Sleep(m_option_sleep)

                DebugPrint("ClassMatsuiE::LoginT R:005 " & ReturnCd, "Log.txt")
                ' The loop polls until "logout" appears in any letter case, and each known error
                ' page ends it with its own mess and ReturnCd.
                Do
                    html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                    If InStr(html, "logout", CompareMethod.Text) <> 0 Then
                        DebugPrint("ClassMatsuiE::LoginT R:005-1", "Log.txt")
                        Exit Do
                    End If

                    ' sw is not restarted after the first click. The limit counts from the start
                    ' of the login-page wait, or from the close of the phone-verification message
                    ' before a loop_again retry.
                    If m_option_timeout < sw.ElapsedMilliseconds Then
                        DebugPrint("ClassMatsuiE::LoginT R:005-2", "Log.txt")
                        DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", MsgBoxStyle.OkOnly, "")
                        mess = "失敗(Loginタイムアウト)"
                        ReturnCd = -1
                        GoTo ending
                    End If
                    ' The message box blocks until the user has completed phone verification. The
                    ' stopwatch then restarts and the ID and password are filled in and submitted
                    ' again.
                    If InStr(html, "電話番号認証エラー：当社に登録している電話番号から", CompareMethod.Text) > 0 Then
                        DebugMsgBox("電話番号認証を行ってからOKをクリックしてください", MsgBoxStyle.Critical Or &H40000, "")
                        sw.Restart()
                        GoTo loop_again
                    End If
                    ' Wrong credentials, unread pre-contract documents and maintenance all end
                    ' with ReturnCd -2, while timeouts and missing buttons use -1.
                    If InStr(html, "ログインID、パスワードが異なっています", CompareMethod.Text) > 0 Then
                        DebugMsgBox("ログインID又はパスワードが正しくありません。処理を中断します。", MsgBoxStyle.Critical Or &H40000, "")
                        mess = "失敗(Login認証エラー)"
                        ReturnCd = -2
                        GoTo ending
                    End If

                    If InStr(html, "「承諾する」ボタン", CompareMethod.Text) > 0 Then
                        DebugMsgBox("未読の事前交付書面があります。書面を読んでから再実行して下さい。", MsgBoxStyle.Critical Or &H40000, "")
                        mess = "失敗(未読の事前交付書面あり)"
                        ReturnCd = -2
                        GoTo ending
                    End If
                    If InStr(html, "現在、メンテナンス中", CompareMethod.Text) > 0 Then
                        DebugMsgBox("メンテナンス中です。", MsgBoxStyle.Critical Or &H40000, "")
                        mess = "失敗(メンテナンス中)"
                        ReturnCd = -2
                        GoTo ending
                    End If
                Loop
                DebugPrint("ClassMatsuiE::Login R:006", "Log.txt")

                ' This is the same post-login step as the passkey path, but ReturnCd keeps
                ' whatever value EdgeComplete leaves here.
                Await ClickByText("li", "日本株", 1)
                Await EdgeComplete("株価情報", m_option_timeout, 0)
                Thread.Sleep(m_option_sleep)

                DebugPrint("ClassMatsuiE::LoginT R:007 " & ReturnCd, "Log.txt")

            End If

        Catch ex As Exception
            ' Only exceptions thrown inside the Try reach here. They set ReturnCd 8 and put the
            ' exception text into mess.
            DebugMsgBox("ログイン処理でシステムエラーが発生しました。接続リセットをお試しください。", MsgBoxStyle.Critical Or &H40000, "")
            DebugPrint("ClassMatsuiE::LoginT R:008", "Log.txt")
            ReturnCd = 8
            mess = "システムエラー(" & ex.Message & ")"
        End Try
ending:
        DebugPrint("ClassMatsuiE::LoginT R:009 " & mess, "Log.txt")

        ' The script result is JSON text, so an existing OK button comes back as a quoted HTML
        ' string and is clicked to dismiss the modal. A result of "null" means there is nothing to
        ' close.
        If Await view2.ExecuteScriptAsync("document.querySelector('div.common-modal-ok-btn').outerHTML;") <> "null" Then
            DebugPrint("ClassMatsuiE::LoginT R:009-1", "Log.txt")
            Await view2.ExecuteScriptAsync("document.querySelector('div.common-modal-ok-btn').click();")
            Thread.Sleep(m_option_sleep)
        End If

        ' This runs on every path that reaches ending, including the Catch.
        FinishSWL = 1
        ' Emptying both shared URLs means no value from before this login is left in them for any
        ' instance.
        m_Genbutsu_Url = ""
        m_Shinyou_Url = ""
    End Function
End Class
