' Drives a securities trading web site inside a WebView2 browser to log in and out, place, chain
' and cancel orders, and read positions, and exposes each action through the IClassTachibanaE
' interface. Each public action passes a worker function to RunJob and then reads the fields the
' worker leaves behind (ReturnCd, mess, result, Plist), so those fields are read only after RunJob
' returns. SetUserInfo stores the credentials in class-wide shared fields, which LoginT reads.
' LoginT reuses an open session, or opens the login page and runs a passkey flow (password
' PASSKEY) or a phone-confirmed password flow, polling the page HTML until the logout button, a
' known error text or a timeout appears. The remaining interface members forward to ClassBase.
Option Compare Text
Option Explicit On

Imports System.Text
Imports System.IO
Imports System.Net.Sockets
Imports Newtonsoft.Json
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core


Partial Public Class ClassTachibanaE
    Inherits ClassBase
    Implements IClassTachibanaE

    ''' <summary>
    ''' These four fields are Shared, so they hold one set of credentials for the whole process; a
    ''' SetUserInfo call on any instance changes what every instance's LoginT uses.
    ''' </summary>
    Protected Shared m_userid As String = "" 'ユーザーID
    Protected Shared m_pass As String = "" 'パスワード
    Protected Shared m_pin As String = "" '第二暗証番号
    Protected Shared m_meigi As String = "" '名義

    ''' <summary>
    ''' The footer text every page load of the site is waited for.
    ''' </summary>
    Private Const 確認文 As String = "Copyright(C)"

    ''' <summary>
    ''' The ReturnCd values the workers name: 8 an error, 9 a timeout. They stop on LoginT's -1 and -2
    ''' (see LoginT) as on 9.
    ''' </summary>
    Private Enum ResultCode
        ERROR_LOGIN = 8
        ERROR_LOGIN_TIMEOUT = 9
    End Enum

    ''' <summary>
    ''' Stores the values only; nothing is checked here. Because Option Compare Text is on, a
    ''' password of "passkey" in any letter case later selects the passkey flow in LoginT.
    ''' </summary>
    Public Sub SetUserInfo(id As String, pass As String, pin As String, meigi As String) Implements IClassTachibanaE.SetUserInfo
        m_userid = id
        m_pass = pass
        m_pin = pin
        m_meigi = meigi
    End Sub

    ''' <summary>
    ''' Returns ReturnCd as LoginT leaves it: 1 when logged in, -1 on a reported failure, -2 when
    ''' the passkey window went away, 8 when an exception was caught.
    ''' </summary>
    Public Function Login() As Integer Implements IClassTachibanaE.Login
        RunJob("Login", Function() LoginT(), True)
        Return ReturnCd
    End Function

    Public Sub Logout() Implements IClassTachibanaE.Logout
        RunJob("Logout", Function() logoutT(), True)
    End Sub

    Public Function OrderEntry(aCode As String, aMarket As String, aNum As Integer, a執行 As String, aValue As Double, a取引区分 As String,
                               a発動後指値 As Double, aOCO執行 As String, aOCOValue As Double, a注文期限 As String, a口座 As String,
                               ByRef OUT状態 As String) As Integer Implements IClassTachibanaE.OrderEntry
        ' The worker's status text comes back through mess and its numeric outcome through result.
        ' The same pattern is used by OrderExit and OrderRenzoku.
        RunJob("OrderEntry", Function() OrderEntryT(aCode, aMarket, aNum, a執行, aValue, a取引区分, a発動後指値, aOCO執行, aOCOValue, a注文期限, a口座))
        OUT状態 = mess
        Return result
    End Function

    Public Function OrderExit(aCode As String, aMarket As String, aNum As Integer, a執行 As String, aValue As Double, a取引区分 As String,
                              a発動後指値 As Double, aOCO執行 As String, aOCOValue As Double, a注文期限 As String,
                              ByRef OUT状態 As String) As Integer Implements IClassTachibanaE.OrderExit
        RunJob("OrderExit", Function() OrderExitT(aCode, aMarket, aNum, a執行, aValue, a取引区分, a発動後指値, aOCO執行, aOCOValue, a注文期限))
        OUT状態 = mess
        Return result
    End Function

    Public Function OrderRenzoku(aOyaCode As String, aOyaMarket As String, aOyaNum As Integer, aOyaDateTime As String, aOya取引区分 As String,
                                 aCode As String, aMarket As String, aNum As Integer, a執行 As String, aValue As Double, a取引区分 As String,
                                 ByRef OUT状態 As String) As Integer Implements IClassTachibanaE.OrderRenzoku
        ' The Oya arguments describe the parent order and the rest describe the follow-up order;
        ' all of them are passed to the worker unchanged.
        RunJob("OrderRenzoku", Function() OrderRenzokuT(aOyaCode, aOyaMarket, aOyaNum, aOyaDateTime, aOya取引区分, aCode, aMarket, aNum, a執行, aValue, a取引区分))
        OUT状態 = mess
        Return result
    End Function

    ''' <summary>
    ''' The cancel worker sets mess where it stops on a failure, and ReturnCd 8 or 9 where the
    ''' login or a page stopped it; a login on the way leaves mess at 成功.
    ''' </summary>
    Public Function OrderAllCancel(aMode As Integer, ByRef OUT状態 As String) As Boolean Implements IClassTachibanaE.OrderAllCancel
        RunJob("OrderAllCancel", Function() OrderAllCancelT(aMode))
        OUT状態 = mess
        ' Or and And here evaluate both sides, which is harmless because the operands have no side
        ' effects. Example: mess "成功" with ReturnCd 9 gives False, and mess "" with ReturnCd 1
        ' gives True.
        Return (mess = "" Or mess = "成功") And ReturnCd <> ResultCode.ERROR_LOGIN And ReturnCd <> ResultCode.ERROR_LOGIN_TIMEOUT
    End Function

    Public Function GetPositionList(ByRef OUT状態 As String) As String Implements IClassTachibanaE.GetPositionList
        RunJob("GetPositionList", Function() GetPositionListT())
        OUT状態 = mess
        ' Plist is whatever text the worker stored; OUT状態 carries its status.
        Return Plist
    End Function

#Region "IClassTachibanaE: ClassBase の共通メンバー"
    ''' <summary>
    ''' Each private member in this region implements one interface member by calling the same-named
    ''' ClassBase member, so callers reach them only through IClassTachibanaE.
    ''' </summary>
    Private Sub I_ClrDebugPrint() Implements IClassTachibanaE.ClrDebugPrint
        ClrDebugPrint()
    End Sub
    Private Sub I_DebugPrint(mess As String) Implements IClassTachibanaE.DebugPrint
        DebugPrint(mess)
    End Sub
    Private Sub I_DebugPrint(mess As String, dummy As String) Implements IClassTachibanaE.DebugPrint
        DebugPrint(mess, dummy)
    End Sub
    Private Sub I_GetDebugPrint(ByRef result As String) Implements IClassTachibanaE.GetDebugPrint
        GetDebugPrint(result)
    End Sub
    Private Sub I_SetOptionSleep(ms As Integer) Implements IClassTachibanaE.SetOptionSleep
        SetOptionSleep(ms)
    End Sub
    Private Sub I_SetOptionMultiEdge(flag As Boolean) Implements IClassTachibanaE.SetOptionMultiEdge
        SetOptionMultiEdge(flag)
    End Sub
    Private Sub I_SetOptionIEView(flag As Boolean) Implements IClassTachibanaE.SetOptionIEView
        SetOptionIEView(flag)
    End Sub
    Private Sub I_SetOptionTimeout(ms As Integer) Implements IClassTachibanaE.SetOptionTimeout
        SetOptionTimeout(ms)
    End Sub
    Private Sub I_SetOptionslipnum(n As Integer) Implements IClassTachibanaE.SetOptionslipnum
        SetOptionslipnum(n)
    End Sub
    Private Sub I_SetOptionslipunit(unit As String) Implements IClassTachibanaE.SetOptionslipunit
        SetOptionslipunit(unit)
    End Sub
    Private Sub I_SetOptionslipShikkoukubun(kubun As String) Implements IClassTachibanaE.SetOptionslipShikkoukubun
        SetOptionslipShikkoukubun(kubun)
    End Sub
    Private Sub I_SetOptionTestmode(flag As Boolean) Implements IClassTachibanaE.SetOptionTestmode
        SetOptionTestmode(flag)
    End Sub
    Private Sub I_SetOptionKISEISOTI(flag As Boolean) Implements IClassTachibanaE.SetOptionKISEISOTI
        SetOptionKISEISOTI(flag)
    End Sub
    Private Sub I_SetOptionYORYOKUAbort(flag As Boolean) Implements IClassTachibanaE.SetOptionYORYOKUAbort
        SetOptionYORYOKUAbort(flag)
    End Sub
    Private Sub I_SetOptionMonexFurikae(furikae As String) Implements IClassTachibanaE.SetOptionMonexFurikae
        SetOptionMonexFurikae(furikae)
    End Sub
    Private Sub I_SetDownLoadFolder(Path As String) Implements IClassTachibanaE.SetDownLoadFolder
        SetDownLoadFolder(Path)
    End Sub
    Private Sub I_SetOptionSashinejidouchousei(flag As Boolean) Implements IClassTachibanaE.SetOptionSashinejidouchousei
        SetOptionSashinejidouchousei(flag)
    End Sub
    Private Sub I_SetAutoLogoutMode(mode As Integer) Implements IClassTachibanaE.SetAutoLogoutMode
        SetAutoLogoutMode(mode)
    End Sub
    Private Sub I_SetOptionDialogSkip(flag As Boolean) Implements IClassTachibanaE.SetOptionDialogSkip
        SetOptionDialogSkip(flag)
    End Sub
    Private Sub I_SetOptionNyousatsuRyoukin(flag As Boolean) Implements IClassTachibanaE.SetOptionNyousatsuRyoukin
        SetOptionNyousatsuRyoukin(flag)
    End Sub
    Private Sub I_SetOptionOrderVisualConfirm(flag As Boolean) Implements IClassTachibanaE.SetOptionOrderVisualConfirm
        SetOptionOrderVisualConfirm(flag)
    End Sub
    Private Sub I_Excelを手前に設定() Implements IClassTachibanaE.Excelを手前に設定
        Excelを手前に設定()
    End Sub
    Private Function I_Getmessage() As String Implements IClassTachibanaE.Getmessage
        Return Getmessage()
    End Function
    Private Function I_last_message() As String Implements IClassTachibanaE.last_message
        Return last_message()
    End Function
    Private Function I_GetVersion() As String Implements IClassTachibanaE.GetVersion
        Return GetVersion()
    End Function
    Private Sub I_DebugMsgBox_PupupCtrl(popupdisable As Boolean) Implements IClassTachibanaE.DebugMsgBox_PupupCtrl
        DebugMsgBox_PupupCtrl(popupdisable)
    End Sub
    Private Sub I_DebugMsgBox_MailCtrl(mailenable As Boolean) Implements IClassTachibanaE.DebugMsgBox_MailCtrl
        DebugMsgBox_MailCtrl(mailenable)
    End Sub
    Private Sub I_SetResultURL(aURL As String) Implements IClassTachibanaE.SetResultURL
        SetResultURL(aURL)
    End Sub
    Private Sub I_Close() Implements IClassTachibanaE.Close
        Close()
    End Sub
#End Region

    ''' <summary>
    ''' Control moves with GoTo. Every early exit inside the Try jumps to end_process, and leaving
    ''' the Try this way still runs the Finally block that detaches the passkey handlers. Exceptions
    ''' raised before the Try, in AssignForm, InitializeAsync or the first script call, are not
    ''' caught here.
    ''' </summary>
    Public Async Function LoginT() As Task 'ログインする
        DebugPrint("ClassTachibanaE::LoginT R:000", "Log.txt")

        ' The browser is initialised only when AssignForm reports True. Otherwise the existing
        ' form and view2 are reused.
        If AssignForm("立花",
                      m_userid,
                      m_pass,
                      m_meigi,
                      Me) = True Then
            Await InitializeAsync()
        End If

        ' Success values are set first, so the already-logged-in shortcut below can jump straight
        ' to end_process without touching them.
        mess = "成功"
        ReturnCd = 1
        ' The script's value is the body's outerHTML, which ExecuteScriptAsync returns as a
        ' JSON-encoded string. All substring checks below run on that encoded text.
        Const script As String = "var e=document.querySelector('body');e.outerHTML;"
        If Form.Visible Then

            Dim str As Object
            str = Await view2.CoreWebView2.ExecuteScriptAsync(script)

            ' Login is skipped when the visible page is already on the trading site and shows a
            ' logout button, meaning a session is still open.
            If InStr(view2.CoreWebView2.Source, "e-shiten.jp", vbTextCompare) <> 0 And CompareHTML(str, "logoutButton") Then
                ReturnCd = 1
                GoTo end_process
            End If
        End If

        DebugPrint("ClassTachibanaE::LoginT R:001", "Log.txt")
        Dim sTraderServer As Object
        ' The entry address is kept as Object and passed through CStr when navigating.
        sTraderServer = "https://tr2.e-shiten.jp/e-shiten"

        ' These are declared outside the Try so the Finally block can detach whatever was
        ' attached. Each stays Nothing unless the passkey branch sets it up.
        Dim passkeyView2 As WebView2 = Nothing
        Dim passkeyForm As Form = Nothing
        Dim passkeyCore As Microsoft.Web.WebView2.Core.CoreWebView2 = Nothing
        Dim disposedHandler As EventHandler = Nothing
        Dim formClosedHandler As FormClosedEventHandler = Nothing
        Dim processFailedHandler As EventHandler(Of CoreWebView2ProcessFailedEventArgs) = Nothing
        Dim passkeyPopup As TachibanaPasskeyPopup = Nothing
        Dim passkeyStopwatch As New Stopwatch()
        Try
            '基本アプリケーションのサーバへ接続

            DebugPrint("ClassTachibanaE::LoginT R:002", "Log.txt")
            Await view2.EnsureCoreWebView2Async()
            view2.CoreWebView2.Navigate(CStr(sTraderServer))

            ' EdgeComplete waits for the footer text and reports through ReturnCd: 8 is turned
            ' into a system error and 9 into a timeout with ReturnCd -1.
            Await EdgeComplete(確認文, 0, 0)
            If ReturnCd = 8 Then
                mess = "システムエラー(Login画面表示)"
                GoTo end_process
            ElseIf ReturnCd = 9 Then
                DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", vbOKOnly, "")
                mess = "失敗(Loginタイムアウト)"
                ReturnCd = -1
                GoTo end_process
            End If

            DebugPrint("ClassTachibanaE::LoginT R:003", "Log.txt")
            Dim myStopwatch As New System.Diagnostics.Stopwatch()
            myStopwatch.Restart()
            Dim retry As Object = 0

RETRY_LOGIN:

            ' Each pass re-reads the body until the user-ID field appears, a maintenance notice is
            ' shown, or m_option_timeout milliseconds pass on myStopwatch.
            html = Await view2.CoreWebView2.ExecuteScriptAsync(script)

            If InStr(html, "kokyakuUserId", vbTextCompare) <> 0 Then
                DebugPrint("ClassTachibanaE::LoginT R:003-1", "Log.txt")
            ElseIf InStr(html, "メンテナンス中", vbTextCompare) Then
                DebugPrint("ClassTachibanaE::LoginT R:003-3", "Log.txt")
                mess = "失敗(メンテナンス中)"
                ReturnCd = -1
                GoTo end_process
            ElseIf m_option_timeout < myStopwatch.ElapsedMilliseconds Then
                DebugPrint("ClassTachibanaE::LoginT R:003-2", "Log.txt")
                DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", vbOKOnly, "")
                mess = "失敗(Loginタイムアウト)"
                ReturnCd = -1
                GoTo end_process
            Else
                GoTo RETRY_LOGIN
            End If

            ' When this check fails, the ElseIf below treats a page without a logout button as a
            ' likely maintenance state.
            If CompareHTML(html, "kokyakuUserId") Then

                DebugPrint("ClassTachibanaE::LoginT R:004", "Log.txt")
                ' The comparison ignores letter case because of Option Compare Text. The passkey
                ' flow still needs a real user ID, because the page asks for it before starting
                ' the passkey.
                If m_pass = "PASSKEY" Then
                    If m_userid = "" Or m_userid = "PASSKEY" Then
                        DebugMsgBox("立花証券e支店のパスキーログインではユーザIDが必要です。ログイン情報シートでユーザIDを設定し、パスワード欄にPASSKEYを設定して再度お試しください。", vbOKOnly, "")
                        mess = "失敗(パスキーユーザID未指定)"
                        ReturnCd = -1
                        GoTo end_process
                    End If

                    DebugPrint("ClassTachibanaE::LoginT R:PASSKEY-000", "Log.txt")
                    ' The shared view and form are captured in locals so the polling loop and the
                    ' Finally block keep working on the same objects even if view2 is later
                    ' replaced. The sharedChanged log entries compare the two.
                    passkeyView2 = view2
                    passkeyForm = Form
                    passkeyCore = passkeyView2.CoreWebView2
                    passkeyStopwatch.Start()
                    ' The disposal, form-close and browser-process-failure handlers are attached
                    ' before navigation. Finally removes each one using the same delegate
                    ' instance.
                    disposedHandler = New EventHandler(AddressOf PasskeyViewDisposed)
                    formClosedHandler = New FormClosedEventHandler(AddressOf PasskeyFormClosed)
                    processFailedHandler = New EventHandler(Of CoreWebView2ProcessFailedEventArgs)(AddressOf PasskeyProcessFailed)
                    AddHandler passkeyView2.Disposed, disposedHandler
                    AddHandler passkeyForm.FormClosed, formClosedHandler
                    AddHandler passkeyCore.ProcessFailed, processFailedHandler
                    ' The popup helper is given the form and DebugPrint for logging and is
                    ' attached to this core. Finally disposes it on every path once it exists.
                    passkeyPopup = New TachibanaPasskeyPopup(passkeyForm, AddressOf DebugPrint)
                    passkeyPopup.Attach(passkeyCore)

                    ' The passkey start page is opened with a form-encoded POST to the same
                    ' server, built as a WebResourceRequest because Navigate only issues GET
                    ' requests.
                    Dim passkeyUri As String = "https://tr2.e-shiten.jp/e-shiten"
                    Dim passkeyHeaders As String = "Content-Type: application/x-www-form-urlencoded" & vbCrLf
                    Dim passkeyPostData As String = "RequestId=W-00-02"
                    Dim passkeyRequest As CoreWebView2WebResourceRequest
                    passkeyRequest = passkeyView2.CoreWebView2.Environment.CreateWebResourceRequest(
                        passkeyUri,
                        "POST",
                        New MemoryStream(System.Text.Encoding.UTF8.GetBytes(passkeyPostData)),
                        passkeyHeaders)
                    passkeyView2.CoreWebView2.NavigateWithWebResourceRequest(passkeyRequest)

                    DebugPrint("ClassTachibanaE::LoginT R:PASSKEY-NAVIGATE uri=" & passkeyUri & " method=POST post=1", "Log.txt")

                    ' Here EdgeComplete waits for the passkey-start marker instead of the footer,
                    ' and its ReturnCd is checked after the diagnostics block.
                    Await EdgeComplete("passkey-start", 0, 0)
                    Await Sleep(m_option_sleep)

                    ' Diagnostics only: any exception here is logged and swallowed, so a missing
                    ' WebAuthn API or environment detail does not stop the login.
                    Try
                        DebugPrint("ClassTachibanaE::LoginT R:PASSKEY-ENV browser=" & passkeyView2.CoreWebView2.Environment.BrowserVersionString &
                                   " udf=" & passkeyView2.CoreWebView2.Environment.UserDataFolder, "Log.txt")
                        DebugPrint("ClassTachibanaE::LoginT R:PASSKEY-DOC source=" & passkeyView2.CoreWebView2.Source &
                                   " title=" & passkeyView2.CoreWebView2.DocumentTitle &
                                   " return=" & ReturnCd.ToString, "Log.txt")
                        Dim passkeyPlatformAvailable As Boolean = False
                        Dim passkeyPlatformHr As Integer = WebAuthNIsUserVerifyingPlatformAuthenticatorAvailable(passkeyPlatformAvailable)
                        DebugPrint("ClassTachibanaE::LoginT R:PASSKEY-WINAPI version=" & WebAuthNGetApiVersionNumber().ToString &
                                   " hr=0x" & passkeyPlatformHr.ToString("X8") &
                                   " platformAuthenticator=" & passkeyPlatformAvailable.ToString, "Log.txt")
                    Catch ex As Exception
                        DebugPrint("ClassTachibanaE::LoginT R:PASSKEY-DIAG-ERR " & ex.Message, "Log.txt")
                    End Try

                    If ReturnCd = 8 Then
                        mess = "失敗(パスキー画面表示)"
                        DebugMsgBox("パスキーログイン画面を表示できませんでした。再度お試しください。", vbOKOnly, "")
                        ReturnCd = -1
                        GoTo end_process
                    ElseIf ReturnCd = 9 Then
                        mess = "失敗(パスキー画面タイムアウト)"
                        DebugMsgBox("パスキーログイン画面の表示でタイムアウトしました。再度お試しください。", vbOKOnly, "")
                        ReturnCd = -1
                        GoTo end_process
                    End If

                    ' The page is re-read so the presence of the passkey-start element can be
                    ' confirmed before anything is filled in.
                    html = Await passkeyView2.CoreWebView2.ExecuteScriptAsync(script)

                    DebugPrint("ClassTachibanaE::LoginT R:PASSKEY-HTML len=" & (If(html Is Nothing, 0, html.Length)).ToString &
                               " passkey-start=" & InStr(html, "passkey-start", vbTextCompare).ToString &
                               " kokyakuUserId=" & InStr(html, "kokyakuUserId", vbTextCompare).ToString, "Log.txt")

                    If CompareHTML(html, "passkey-start") = False Then
                        mess = "失敗(パスキー画面表示)"
                        DebugMsgBox("パスキーログイン画面を表示できませんでした。再度お試しください。", vbOKOnly, "")
                        ReturnCd = -1
                        GoTo end_process
                    End If

                    ' EscapeJavaScriptString keeps quotes in the user ID from ending the
                    ' single-quoted script literal.
                    Await passkeyView2.ExecuteScriptAsync("document.getElementsByName('kokyakuUserId')[0].value='" & EscapeJavaScriptString(m_userid) & "';")
                    ' The click is sent as a synthetic MouseEvents click on the passkey start
                    ' element. The user then completes the passkey prompt while the loop below
                    ' polls.
                    Await passkeyView2.ExecuteScriptAsync("e=document.querySelector('#passkey-start');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    DebugPrint("ClassTachibanaE::LoginT R:PASSKEY-DISPATCHED", "Log.txt")

                    ' The passkey wait is at least three minutes. Example: m_option_timeout 30000
                    ' gives 180000 ms, and 300000 gives 300000 ms.
                    Dim passkeyDeadline As Long = Math.Max(CLng(m_option_timeout), 180000)
                    myStopwatch.Restart()

                    ' The loop runs only while the captured view and form exist and the view still
                    ' has a core. Leaving it any other way means the window went away, which is
                    ' reported as -2 below.
                    While passkeyView2.IsDisposed = False AndAlso passkeyForm.IsDisposed = False AndAlso passkeyView2.CoreWebView2 IsNot Nothing
                        html = Await passkeyView2.CoreWebView2.ExecuteScriptAsync(script)

                        Dim passkeyError As String
                        ' The script joins the text of the error area and the value of the error
                        ' field with a newline, using empty strings for any element that is
                        ' missing.
                        passkeyError = Await passkeyView2.CoreWebView2.ExecuteScriptAsync("(()=>{var a=document.getElementById('errorMessageArea');var b=document.getElementById('errorMessage');return ((a&&a.innerText)||'') + '\n' + ((b&&b.value)||'');})()")
                        ' The quotes that ExecuteScriptAsync adds around a JSON string result are
                        ' stripped here, along with any quotes inside the text.
                        passkeyError = Replace(passkeyError, """", "")

                        txt = Await passkeyView2.CoreWebView2.ExecuteScriptAsync("(()=>{var c=document.querySelector('body');return ((c&&c.innerText)||'');})()")
                        txt = Replace(txt, """", "")

                        ' The order of these checks decides the outcome. A logout button or the
                        ' word for logout means success even if an error text is also present.
                        If InStr(html, "logoutButton", vbTextCompare) > 0 Or InStr(html, "ログアウト", vbTextCompare) > 0 Then
                            DebugPrint("ClassTachibanaE::LoginT R:PASSKEY-001", "Log.txt")
                            ReturnCd = 1
                            GoTo passkey_done
                        ElseIf InStr(txt, "メンテナンス中", vbTextCompare) > 0 Then
                            mess = "失敗(メンテナンス中)"
                            ReturnCd = -1
                            GoTo end_process
                        ElseIf InStr(passkeyError, "ユーザIDをお間違えです", vbTextCompare) > 0 Or InStr(passkeyError, "口座番号を正しく入力してください", vbTextCompare) > 0 Then
                            mess = "失敗(Login認証エラー)"
                            ReturnCd = -1
                            GoTo end_process
                        ElseIf InStr(passkeyError, "パスキー", vbTextCompare) > 0 And (InStr(passkeyError, "未登録", vbTextCompare) > 0 Or InStr(passkeyError, "登録", vbTextCompare) > 0 Or InStr(passkeyError, "利用できません", vbTextCompare) > 0 Or InStr(passkeyError, "設定", vbTextCompare) > 0) Then
                            DebugMsgBox("立花証券e支店のパスキーが未登録、またはこの環境で利用できません。ログイン後にパスキー登録を行ってから再度お試しください。", vbOKOnly, "")
                            mess = "失敗(パスキー未登録または利用不可)"
                            ReturnCd = -1
                            GoTo end_process
                        ElseIf InStr(passkeyError, "パスキー", vbTextCompare) > 0 And (InStr(passkeyError, "失敗", vbTextCompare) > 0 Or InStr(passkeyError, "エラー", vbTextCompare) > 0 Or InStr(passkeyError, "検証", vbTextCompare) > 0) Then
                            DebugMsgBox("パスキーでのログインに失敗しました。ご確認の上、再度お試しください。", vbOKOnly, "")
                            mess = "失敗(パスキー認証エラー)"
                            ReturnCd = -1
                            GoTo end_process
                        ElseIf passkeyDeadline < myStopwatch.ElapsedMilliseconds Then
                            DebugMsgBox("立花証券e支店のパスキーが未登録、または認証が完了しませんでした。ログイン後にパスキー登録を行ってから再度お試しください。", vbOKOnly, "")
                            mess = "失敗(パスキー未登録または利用不可)"
                            ReturnCd = -1
                            GoTo end_process
                        Else
                            ' DoEvents keeps the form responsive while waiting. The pause between
                            ' reads is m_option_sleep milliseconds.
                            System.Windows.Forms.Application.DoEvents()
                            Await Sleep(m_option_sleep)
                        End If
                    End While

                    DebugPrint("ClassTachibanaE::LoginT R:PASSKEY-VIEW-UNAVAILABLE disposed=" & passkeyView2.IsDisposed.ToString &
                               " formDisposed=" & passkeyForm.IsDisposed.ToString &
                               " sharedChanged=" & (Not Object.ReferenceEquals(passkeyView2, view2)).ToString &
                               " elapsedMs=" & passkeyStopwatch.ElapsedMilliseconds.ToString, "Log.txt")
                    mess = "中断(パスキー認証画面が終了または利用不可)"
                    ' -2 marks the login as interrupted rather than failed, so it stays distinct
                    ' from the -1 failures.
                    ReturnCd = -2
                    GoTo end_process

                ElseIf m_userid = "" And m_pass = "" Then

                    DebugMsgBox("立花証券e支店のログイン情報が未設定です。ログイン情報シートを確認して再度お試しください。", vbOKOnly, "")
                    mess = "失敗(Login情報未指定)"
                    ReturnCd = -1
                    GoTo end_process

                Else

                    '認証電話確認(ワンタイムパスワードOFF)
                    If MsgBox("電話認証(0120-26-9649 or 050-3102-6574)を行ったら3分以内にOKを押してください。", vbOKCancel + vbInformation, "立花証券e支店の電話認証 確認") = MsgBoxResult.Ok Then
                        '続行
                        DebugPrint("ClassTachibanaE::LoginT R:004-1", "Log.txt")
                    Else
                        'キャンセル
                        DebugPrint("ClassTachibanaE::LoginT R:004-2", "Log.txt")
                        ' Cancelling the confirmation dialog stops before any credentials are
                        ' typed into the page.
                        mess = "失敗(Loginキャンセル)"
                        ReturnCd = -1
                        GoTo end_process
                    End If

                End If

                DebugPrint("ClassTachibanaE::LoginT R:004-3", "Log.txt")
                ' Only the password flow reaches this point, because every passkey outcome jumps
                ' away with GoTo. The values are escaped before being placed in single-quoted
                ' script literals.
                Await view2.ExecuteScriptAsync("document.getElementsByName('kokyakuUserId')[0].value='" & EscapeJavaScriptString(m_userid) & "';")
                Await view2.ExecuteScriptAsync("document.getElementsByName('kokyakuPassword')[0].value='" & EscapeJavaScriptString(m_pass) & "';")
                ' The login button is an image, so the click is dispatched on its parent element.
                Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""ログインボタン""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
                myStopwatch.Restart()
' This loop polls until the logout button appears. It uses the same stopwatch, restarted
' after the login button is sent.
RETRY_LOGINE:
                html = Await view2.CoreWebView2.ExecuteScriptAsync(script)
                If InStr(html, "logoutButton", vbTextCompare) <> 0 Then
                    DebugPrint("ClassTachibanaE::LoginT R:004-4", "Log.txt")
                Else
                    ' The timeout is tested before the page messages, so once time has run out the
                    ' timeout is reported even if an error text has just appeared.
                    If m_option_timeout < myStopwatch.ElapsedMilliseconds Then
                        DebugPrint("ClassTachibanaE::LoginT R:003-2", "Log.txt")
                        DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", vbOKOnly, "")
                        mess = "失敗(Loginタイムアウト)"
                        ReturnCd = -1
                        GoTo end_process
                    End If
                    ' These InStr calls have no compare argument and so follow Option Compare
                    ' Text. A non-zero position counts as True.
                    If InStr(html, "弊社規程回数を超えたため、現在ログイン停止中です") Then
                        DebugMsgBox("ログイン停止中です。立花証券e支店のコールセンターにお問い合わせください。", vbOKOnly, "")
                        mess = "失敗(ログイン停止。要コールセンター)"
                        ReturnCd = -1
                        GoTo end_process
                    End If
                    If InStr(html, "当社に登録の電話番号から認証電話番号へかけた後") Then
                        DebugMsgBox("認証電話：認証電話をかけてから3分以内に再度お試しください" & vbLf &
                                    "(連続失敗が既定回数を超えるとログインできなくなりますのでご注意ください)", vbOKOnly, "")
                        mess = "失敗(認証電話後再度お試しください)"
                        ReturnCd = -1
                        GoTo end_process
                    End If
                    ' When the original input prompt shows up again after submitting, the
                    ' credentials were rejected.
                    If InStr(html, "ユーザID、暗証番号をご入力のうえ、「ログイン」ボタンを押してください") Then
                        mess = "失敗(Login認証エラー)"
                        ReturnCd = -1
                        GoTo end_process
                    End If
                    GoTo RETRY_LOGINE
                End If
                ' After the polling loop, html is known to contain logoutButton; CompareHTML gives
                ' the final decision between success and a system error.
                If CompareHTML(html, "logoutButton") = False Then
                    mess = "システムエラー(ログイン)"
                    ReturnCd = -1
                    GoTo end_process
                Else
                    ReturnCd = 1
                End If
            ElseIf InStr(html, "logoutButton", vbTextCompare) = 0 Then
                mess = "失敗(メンテナンス中の可能性あり)"
                ReturnCd = -1
                GoTo end_process
            End If

' The passkey success path jumps here, skipping the password branch, and then runs Finally.
passkey_done:
        Catch ex As Exception
            ' Any exception inside the Try becomes ReturnCd 8 with the exception message in mess,
            ' overwriting any earlier result.
            DebugPrint("ClassTachibanaE::LoginT R:004-E " & ex.GetType().FullName & " " & ex.Message & " stack=" & ex.StackTrace, "Log.txt")
            ReturnCd = 8
            mess = "システムエラー(" & ex.Message & ")"
            If passkeyView2 IsNot Nothing Then
                DebugPrint("ClassTachibanaE::LoginT R:PASSKEY-ERROR-STATE disposed=" & passkeyView2.IsDisposed.ToString &
                           " sharedChanged=" & (Not Object.ReferenceEquals(passkeyView2, view2)).ToString &
                           " elapsedMs=" & passkeyStopwatch.ElapsedMilliseconds.ToString, "Log.txt")
            End If
        Finally
            ' Cleanup runs in reverse of setup, and each step is guarded by a Nothing check so
            ' that paths that never entered the passkey branch skip it.
            If passkeyPopup IsNot Nothing Then
                passkeyPopup.Dispose()
            End If
            If passkeyView2 IsNot Nothing AndAlso disposedHandler IsNot Nothing Then
                RemoveHandler passkeyView2.Disposed, disposedHandler
            End If
            If passkeyForm IsNot Nothing AndAlso formClosedHandler IsNot Nothing Then
                RemoveHandler passkeyForm.FormClosed, formClosedHandler
            End If
            If passkeyCore IsNot Nothing AndAlso processFailedHandler IsNot Nothing Then
                ' Removing the ProcessFailed handler is wrapped so that an exception from a core
                ' that is already gone is only logged and does not escape the Finally block.
                Try
                    RemoveHandler passkeyCore.ProcessFailed, processFailedHandler
                Catch ex As Exception
                    DebugPrint("ClassTachibanaE::LoginT R:PASSKEY-CLEANUP " & ex.GetType().Name, "Log.txt")
                End Try
            End If
        End Try

end_process:

        DebugPrint("ClassTachibanaE::LoginT R:005", "Log.txt")

        ' FinishSWL is set to 1 on every path that reaches end_process, whether the login
        ' succeeded or failed.
        FinishSWL = 1 'ログイン処理
    End Function


End Class
