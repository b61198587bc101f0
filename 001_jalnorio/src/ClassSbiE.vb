' Automates a brokerage website through an embedded WebView2 browser, offering login, logout,
' order entry and exit, bulk cancel, position listing and buying power through the IClassSbiE
' interface. Each public entry point hands an asynchronous worker (the methods ending in T) to
' RunJob from ClassBase. Right after RunJob returns, it reads back the shared status fields
' ReturnCd, mess, result or Plist that the worker filled in. Credentials sit in shared fields set
' by SetUserInfo, which LoginT reads, and every page load is judged finished by waiting for a
' fixed footer text. LoginT polls the page body HTML, restarts from RETRYLOGIN whenever the site
' rejects the request or reports a session conflict, and leaves through PASSLOGIN, where FinishSWL
' is set.
Option Compare Text
Option Explicit On

Imports System.Diagnostics
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Runtime.InteropServices
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Imports System.Web


Partial Public Class ClassSbiE
    Inherits ClassBase
    Implements IClassSbiE

    ''' <summary>
    ''' These fields are Shared, so one SetUserInfo call changes the credentials for every instance.
    ''' LoginT reads m_userid and m_pass to choose between passkey login and password login.
    ''' </summary>
    Protected Shared m_userid As String = "" 'ユーザーID
    Protected Shared m_pass As String = "" 'パスワード
    Protected Shared m_pin As String = "" '取引パスワード
    Protected Shared m_meigi As String = "" '名義
    Protected Shared m_Genbutsu_Url As String = "" '現物注文照会ページURL
    Protected Shared m_Shinyou_Url As String = "" '信用注文照会ページURL

    ''' <summary>
    ''' The footer text every page load of the site is waited for.
    ''' </summary>
    Private Const 確認文 As String = "金融商品取引法に係る表示"

    ''' <summary>
    ''' Only stores the values and checks none of them. An empty id together with an empty password
    ''' later selects passkey login, the same as both set to PASSKEY.
    ''' </summary>
    Public Sub SetUserInfo(id As String, pass As String, pin As String, meigi As String) Implements IClassSbiE.SetUserInfo
        m_userid = id
        m_pass = pass
        m_pin = pin
        m_meigi = meigi
    End Sub

    ''' <summary>
    ''' Returns ReturnCd as LoginT left it: 1 after a detected login, -1 after a reported failure or
    ''' timeout, and 8 after an exception in the login steps or when the first page wait reported 8.
    ''' </summary>
    Public Function Login() As Integer Implements IClassSbiE.Login
        RunJob("Login", Function() LoginT(), True)
        Return ReturnCd
    End Function

    Public Sub Logout() Implements IClassSbiE.Logout
        RunJob("Logout", Function() logoutT(), True)
    End Sub

    Public Function OrderEntry(aCode As String, aMarket As String, aNum As Integer, a執行 As String, aValue As Double, a取引区分 As String,
                               a逆指値発動後執行 As String, a逆指値発動後指値 As Double, a注文種別 As String,
                               a子1執行 As String, a子1Value As Double, a子1逆指値発動後執行 As String, a子1逆指値発動後指値 As Double,
                               a子2Value As Double, a子2逆指値発動後執行 As String, a子2逆指値発動後指値 As Double,
                               a注文期限 As String, a子注文期限 As String, a口座 As String, aSOR As Boolean,
                               ByRef OUT状態 As String) As Integer Implements IClassSbiE.OrderEntry
        ' The worker reports through shared fields instead of a return value, so the status text
        ' and the numeric result are copied out only after RunJob comes back.
        RunJob("OrderEntry", Function() OrderEntryT(aCode, aMarket, aNum, a執行, aValue, a取引区分, a逆指値発動後執行, a逆指値発動後指値, a注文種別,
                                                    a子1執行, a子1Value, a子1逆指値発動後執行, a子1逆指値発動後指値,
                                                    a子2Value, a子2逆指値発動後執行, a子2逆指値発動後指値, a注文期限, a子注文期限, a口座, aSOR))
        OUT状態 = mess
        Return result
    End Function

    Public Function OrderExit(aCode As String, aMarket As String, aNum As Integer, a執行 As String, aValue As Double, a取引区分 As String,
                              a逆指値発動後指値 As Double, a注文種別 As String, a子1執行 As String, a子1Value As Double,
                              a子1逆指値発動後指値 As Double, a子2Value As Double, a子2逆指値発動後指値 As Double,
                              a注文期限 As String, aSOR As Boolean, ByRef OUT状態 As String) As Integer Implements IClassSbiE.OrderExit
        RunJob("OrderExit", Function() OrderExitT(aCode, aMarket, aNum, a執行, aValue, a取引区分, a逆指値発動後指値, a注文種別, a子1執行, a子1Value,
                                                  a子1逆指値発動後指値, a子2Value, a子2逆指値発動後指値, a注文期限, aSOR))
        OUT状態 = mess
        Return result
    End Function

    ''' <summary>
    ''' The cancel worker sets mess where it stops on a failure, and result -2 where a login or an
    ''' error stopped it (its mess may then be empty): success is neither.
    ''' </summary>
    Public Function OrderAllCancel(aMode As Integer, ByRef OUT状態 As String) As Boolean Implements IClassSbiE.OrderAllCancel
        RunJob("OrderAllCancel", Function() OrderAllCancelT(aMode))
        OUT状態 = mess
        Return result >= 0 And mess = ""
    End Function

    Public Function GetPositionList(ByRef OUT状態 As String) As String Implements IClassSbiE.GetPositionList
        RunJob("GetPositionList", Function() GetPositionListT())
        OUT状態 = mess
        Return Plist
    End Function

    ''' <summary>
    ''' The buying power is returned through mess, so a failure text and the amount come back on the
    ''' same string channel.
    ''' </summary>
    Public Function GetBuyingPower() As String Implements IClassSbiE.GetBuyingPower
        RunJob("GetBuyingPower", Function() GetBuyingPowerT())
        Return mess
    End Function

#Region "IClassSbiE: ClassBase の共通メンバー"
    ''' <summary>
    ''' These private explicit implementations each forward one interface member to the ClassBase
    ''' member of the same name, so IClassSbiE callers reach the common options and debug helpers.
    ''' </summary>
    Private Sub I_ClrDebugPrint() Implements IClassSbiE.ClrDebugPrint
        ClrDebugPrint()
    End Sub
    Private Sub I_DebugPrint(mess As String) Implements IClassSbiE.DebugPrint
        DebugPrint(mess)
    End Sub
    Private Sub I_DebugPrint(mess As String, dummy As String) Implements IClassSbiE.DebugPrint
        DebugPrint(mess, dummy)
    End Sub
    Private Sub I_GetDebugPrint(ByRef result As String) Implements IClassSbiE.GetDebugPrint
        GetDebugPrint(result)
    End Sub
    Private Sub I_SetOptionSleep(ms As Integer) Implements IClassSbiE.SetOptionSleep
        SetOptionSleep(ms)
    End Sub
    Private Sub I_SetOptionMultiEdge(flag As Boolean) Implements IClassSbiE.SetOptionMultiEdge
        SetOptionMultiEdge(flag)
    End Sub
    Private Sub I_SetOptionIEView(flag As Boolean) Implements IClassSbiE.SetOptionIEView
        SetOptionIEView(flag)
    End Sub
    Private Sub I_SetOptionTimeout(ms As Integer) Implements IClassSbiE.SetOptionTimeout
        SetOptionTimeout(ms)
    End Sub
    Private Sub I_SetOptionslipnum(n As Integer) Implements IClassSbiE.SetOptionslipnum
        SetOptionslipnum(n)
    End Sub
    Private Sub I_SetOptionslipunit(unit As String) Implements IClassSbiE.SetOptionslipunit
        SetOptionslipunit(unit)
    End Sub
    Private Sub I_SetOptionslipShikkoukubun(kubun As String) Implements IClassSbiE.SetOptionslipShikkoukubun
        SetOptionslipShikkoukubun(kubun)
    End Sub
    Private Sub I_SetOptionTestmode(flag As Boolean) Implements IClassSbiE.SetOptionTestmode
        SetOptionTestmode(flag)
    End Sub
    Private Sub I_SetOptionKISEISOTI(flag As Boolean) Implements IClassSbiE.SetOptionKISEISOTI
        SetOptionKISEISOTI(flag)
    End Sub
    Private Sub I_SetOptionYORYOKUAbort(flag As Boolean) Implements IClassSbiE.SetOptionYORYOKUAbort
        SetOptionYORYOKUAbort(flag)
    End Sub
    Private Sub I_SetOptionMonexFurikae(furikae As String) Implements IClassSbiE.SetOptionMonexFurikae
        SetOptionMonexFurikae(furikae)
    End Sub
    Private Sub I_SetDownLoadFolder(Path As String) Implements IClassSbiE.SetDownLoadFolder
        SetDownLoadFolder(Path)
    End Sub
    Private Sub I_SetOptionSashinejidouchousei(flag As Boolean) Implements IClassSbiE.SetOptionSashinejidouchousei
        SetOptionSashinejidouchousei(flag)
    End Sub
    Private Sub I_SetAutoLogoutMode(mode As Integer) Implements IClassSbiE.SetAutoLogoutMode
        SetAutoLogoutMode(mode)
    End Sub
    Private Sub I_SetOptionDialogSkip(flag As Boolean) Implements IClassSbiE.SetOptionDialogSkip
        SetOptionDialogSkip(flag)
    End Sub
    Private Sub I_SetOptionNyousatsuRyoukin(flag As Boolean) Implements IClassSbiE.SetOptionNyousatsuRyoukin
        SetOptionNyousatsuRyoukin(flag)
    End Sub
    Private Sub I_SetOptionOrderVisualConfirm(flag As Boolean) Implements IClassSbiE.SetOptionOrderVisualConfirm
        SetOptionOrderVisualConfirm(flag)
    End Sub
    Private Sub I_Excelを手前に設定() Implements IClassSbiE.Excelを手前に設定
        Excelを手前に設定()
    End Sub
    Private Function I_Getmessage() As String Implements IClassSbiE.Getmessage
        Return Getmessage()
    End Function
    Private Function I_last_message() As String Implements IClassSbiE.last_message
        Return last_message()
    End Function
    Private Function I_GetVersion() As String Implements IClassSbiE.GetVersion
        Return GetVersion()
    End Function
    Private Sub I_DebugMsgBox_PupupCtrl(popupdisable As Boolean) Implements IClassSbiE.DebugMsgBox_PupupCtrl
        DebugMsgBox_PupupCtrl(popupdisable)
    End Sub
    Private Sub I_DebugMsgBox_MailCtrl(mailenable As Boolean) Implements IClassSbiE.DebugMsgBox_MailCtrl
        DebugMsgBox_MailCtrl(mailenable)
    End Sub
    Private Sub I_SetResultURL(aURL As String) Implements IClassSbiE.SetResultURL
        SetResultURL(aURL)
    End Sub
    Private Sub I_Close() Implements IClassSbiE.Close
        Close()
    End Sub
#End Region

    ''' <summary>
    ''' The outcome is carried in ReturnCd and mess rather than in the Task. Callers go through
    ''' Login, which reads ReturnCd afterwards.
    ''' </summary>
    Public Async Function LoginT() As Task

        DebugPrint("ClassSbiE::LoginT R:000", "Log.txt")

        ' The browser is initialized here only when AssignForm returns True; otherwise the
        ' existing view2 is reused as it stands.
        If AssignForm("SBI", m_userid, m_pass, m_meigi, Me) = True Then
            Await InitializeAsync()
        End If

RETRYLOGIN:

        ' Every restart through RETRYLOGIN resets the code to 1, so a leftover 8 or 9 from an
        ' earlier page wait cannot trigger the checks below by mistake.
        ReturnCd = 1

        ' This check sits outside the Try, so an exception here is not turned into code 8. It only
        ' applies when the form is already showing.
        If Form.Visible = True Then
            Dim res As Object
            res = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

            ' The page counts as logged in when its URL is on the site's domain and the body holds
            ' the logout element. Navigation is then skipped entirely, with ReturnCd 1.
            If InStr(view2.CoreWebView2.Source, "sbisec.co.jp", CompareMethod.Text) <> 0 And CompareHTML(res, "slc-i-logout") = True Then
                DebugPrint("ClassSbiE::LoginT ログイン済", "Log.txt")
                ReturnCd = 1
                GoTo PASSLOGIN
            End If
        End If

        DebugPrint("ClassSbiE::LoginT R:001", "Log.txt")

        Dim SURL As String = "https://login.sbisec.co.jp/login/entry"

        Try

            DebugPrint("ClassSbiE::LoginT R:002", "Log.txt")

            ' CoreWebView2 is Nothing until initialization completes, so this wait must come
            ' before Navigate and before any script call on it.
            Await view2.EnsureCoreWebView2Async(Nothing, Nothing)

            view2.CoreWebView2.Navigate(SURL)

            ' The page is treated as loaded only once the site's footer text appears. ReturnCd 8
            ' or 9 after this wait is examined just below.
            Await EdgeComplete(確認文, 0, 0)

            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

            ' On the site's service-rejected page, the navigation is stopped, the browser cache is
            ' cleared through the DevTools protocol, the form is closed, and login starts over
            ' from the top. These restarts are not counted.
            If InStr(html, "お客さまのご選択されたサービスは受付できませんでした", CompareMethod.Text) <> 0 Then
                DebugPrint("ClassSbiE::LoginT R:XXX-0", "Log.txt")

                view2.Stop()

                Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")

                Me.Close()

                GoTo RETRYLOGIN
            End If

            ' Here code 8 is kept as it is and only the message is set, unlike the later check,
            ' which turns 8 into -1.
            If ReturnCd = 8 Then
                mess = "システムエラー(Login画面表示)"

                GoTo PASSLOGIN
            End If


            ' Code 9 after the page wait is reported to the user as a timeout and turned into the
            ' failure code -1.
            If ReturnCd = 9 Then
                DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。",, "")

                mess = "失敗(Loginタイムアウト)"

                ReturnCd = -1
                GoTo PASSLOGIN
            End If

            Await Sleep(m_option_sleep)

            DebugPrint("ClassSbiE::LoginT R:003", "Log.txt")

            Dim sw As New Stopwatch
            Dim res As Object
            Dim num As Object

            sw.Restart()
            num = 0

            ' The loop polls the body until the login form's username field appears. It has no
            ' sleep between reads, and Application.DoEvents keeps the form's message loop
            ' responsive while it waits.
            Do
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                If InStr(html, "お客さまのご選択されたサービスは受付できませんでした", CompareMethod.Text) <> 0 Then
                    DebugPrint("ClassSbiE::LoginT R:XXX-1", "Log.txt")

                    view2.Stop()

                    Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")

                    Me.Close()

                    GoTo RETRYLOGIN
                End If

                num = InStr(html, "username", CompareMethod.Text)

                If num <> 0 Then
                    DebugPrint("ClassSbiE::LoginT R:003-1", "Log.txt")
                    Exit Do
                End If

                ' A session left over from another account only needs the form closed and a
                ' restart, without clearing the cache.
                If InStr(html, "同一ブラウザで異なる口座をログインしているため、", CompareMethod.Text) <> 0 Then
                    DebugPrint("ClassSbiE::LoginT R:003-3", "Log.txt")

                    view2.Stop()
                    Me.Close()

                    GoTo RETRYLOGIN
                End If

                If InStr(html, "もう一度ログインしてください", CompareMethod.Text) <> 0 Then
                    DebugPrint("ClassSbiE::LoginT R:003-4", "Log.txt")

                    view2.Stop()
                    Me.Close()

                    GoTo RETRYLOGIN
                End If

                ' The timeout is measured from the Restart above; with m_option_timeout at 30000,
                ' the first poll after 30 seconds ends login with -1.
                If m_option_timeout < sw.ElapsedMilliseconds Then
                    DebugPrint("ClassSbiE::LoginT R:003-2", "Log.txt")

                    DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。",, "")

                    mess = "失敗(Loginタイムアウト)"

                    ReturnCd = -1

                    GoTo PASSLOGIN
                End If

                Application.DoEvents()
            Loop

            ' The body is read again because the loop above can exit on the same read that found
            ' the field.
            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

            If InStr(html, "お客さまのご選択されたサービスは受付できませんでした", CompareMethod.Text) <> 0 Then
                DebugPrint("ClassSbiE::LoginT R:XXX-2", "Log.txt")

                view2.Stop()

                Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")

                Me.Close()

                GoTo RETRYLOGIN
            End If

            ' All three markers must be present for the page to count as the login form. Otherwise
            ' the Else branch accepts the page only if it already shows a logout link.
            If CompareHTML(html, "username") = True And CompareHTML(html, "password") = True And CompareHTML(html, "pw-btn") = True Then

                ' Option Compare Text makes these comparisons case-insensitive, so passkey in any
                ' case selects passkey login. If only one of the two fields is empty, the password
                ' path runs with that empty value.
                If (m_userid = "PASSKEY" And m_pass = "PASSKEY") _
                    Or (m_userid = "" And m_pass = "") Then
                    ' The optional chaining keeps the script from throwing when the passkey button
                    ' is absent.
                    Await view2.ExecuteScriptAsync("document.getElementById('pk-btn')?.click();")


                    Await EdgeComplete(確認文, 0, 0)

                    ' パスキー認証遷移中の画面操作中
                    Do

                        ' The passkey loop has no timeout. It waits, sleeping between polls, until
                        ' the logout element appears (success, jumping to LOGINOK and skipping the
                        ' device and credential checks) or the passkey-failure text appears
                        ' (restart).
                        html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                        res = InStr(html, "slc-i-logout", CompareMethod.Text)

                        If res <> 0 Then
                            DebugPrint("ClassSbiE::LoginT R:PASSKEY-SUCCESS", "Log.txt")

                            GoTo LOGINOK
                        End If

                        res = InStr(html, "選択したパスキーが利用可能かご確認のうえ", CompareMethod.Text)

                        If res <> 0 Then
                            DebugPrint("ClassSbiE::LoginT R:PASSKEY-FAILED", "Log.txt")

                            view2.Stop()

                            Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")

                            Me.Close()

                            GoTo RETRYLOGIN
                        End If

                        Await Sleep(m_option_sleep)

                    Loop

                Else

                    ' JavaScriptStringEncode escapes quotes and backslashes, so a password such as
                    ' a'b becomes a\'b and cannot end the script's string literal early.
                    Await view2.ExecuteScriptAsync("document.getElementsByName('username')[0].value='" & HttpUtility.JavaScriptStringEncode(m_userid) & "';")
                    Await view2.ExecuteScriptAsync("document.getElementsByName('password')[0].value='" & HttpUtility.JavaScriptStringEncode(m_pass) & "';")
                    Await view2.ExecuteScriptAsync("document.getElementById('pw-btn').click();")

                    Await EdgeComplete(確認文, 0, 0)
                End If

                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                ' On the phone-number verification page the user completes the step by hand. The
                ' loop keeps polling until that text disappears, then waits for the next page to
                ' load.
                If InStr(html, "当社にて電話番号認証を適用させていただいた場合", CompareMethod.Text) <> 0 Then

                    ReturnCd = 1

                    DebugPrint("ClassSbiE::LoginT R:電話番号認証", "Log.txt")

                    DebugMsgBox("恐れ入りますがこのダイアログを閉じてから、ログインの手続きだけ手作業でお願いします。",, "")


                    Do
                        Try

                            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                            If InStr(html, "当社にて電話番号認証を適用させていただいた場合", CompareMethod.Text) <> 0 Then
                                Await Sleep(m_option_sleep)
                                Continue Do
                            End If

                            Await EdgeComplete(確認文, 0, 0)

                            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                            Await Sleep(m_option_sleep)

                        Catch ex As Exception
                            DebugPrint("ClassSbiE::LoginT R:電話番号認証-例外", "Log.txt")

                            ' A script or navigation exception during the manual step restarts
                            ' login instead of reaching the outer Catch.
                            GoTo RETRYLOGIN

                        End Try
                        ' A single pass without the verification text is enough to leave the loop.
                        Exit Do
                    Loop

                End If

                If InStr(html, "お客さまのご選択されたサービスは受付できませんでした", CompareMethod.Text) <> 0 Then
                    DebugPrint("ClassSbiE::LoginT R:XXX-3", "Log.txt")

                    view2.Stop()

                    Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")

                    Me.Close()

                    GoTo RETRYLOGIN
                End If
                ' A login-error page is handled like a service rejection: the cache is cleared and
                ' login is retried, not failed.
                If InStr(html, "ログインエラー", CompareMethod.Text) <> 0 Then
                    DebugPrint("ClassSbiE::LoginT R:XXX-4", "Log.txt")

                    view2.Stop()

                    Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")

                    Me.Close()

                    GoTo RETRYLOGIN
                End If

                ' After the password submit, code 8 from the page wait is turned into -1 with a
                ' timeout message.
                If ReturnCd = 8 Then
                    mess = "失敗(ログイン timeout)"

                    ReturnCd = -1
                    GoTo PASSLOGIN
                End If

                If ReturnCd = 9 Then
                    DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。",, "")

                    mess = "失敗(Loginタイムアウト)"

                    ReturnCd = -1
                    GoTo PASSLOGIN
                End If

                Await Sleep(m_option_sleep)

                num = 0

                sw.Restart()

                ' This second polling loop waits for a logout link, which shows the login went
                ' through. It handles device registration, wrong credentials and service outage
                ' along the way.
                Do
                    html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                    If InStr(html, "お客さまのご選択されたサービスは受付できませんでした", CompareMethod.Text) <> 0 Then
                        DebugPrint("ClassSbiE::LoginT R:XXX-4", "Log.txt")

                        view2.Stop()

                        Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")

                        Me.Close()

                        GoTo RETRYLOGIN
                    End If

                    ' The match is case-insensitive and anywhere in the body, so logout inside any
                    ' text or attribute also ends the wait.
                    num = InStr(html, "logout", CompareMethod.Text)

                    If num <> 0 Then
                        DebugPrint("ClassSbiE::LoginT R:004-1", "Log.txt")

                        Exit Do
                    End If

                    If m_option_timeout < sw.ElapsedMilliseconds Then
                        DebugPrint("ClassSbiE::LoginT R:004-2", "Log.txt")

                        DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。",, "")

                        mess = "失敗(Loginタイムアウト)"

                        ReturnCd = -1
                        GoTo PASSLOGIN
                    End If

                    ' Or here combines the two positions bitwise, so the result is nonzero
                    ' whenever either text is found; for example 0 Or 57 gives 57.
                    If (InStr(html, "未登録のデバイスです", CompareMethod.Text) Or InStr(html, "認証コードを入力してください", CompareMethod.Text)) <> 0 Then

                        ReturnCd = 1

                        DebugPrint("ClassSbiE::LoginT R:005-3", "Log.txt")

                        DebugMsgBox("恐れ入りますがこのダイアログを閉じてから、デバイス登録処理を手作業でお願い致します。",, "")

                        Do
                            Try

                                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                                If InStr(html, "お客さまのご選択されたサービスは受付できませんでした", CompareMethod.Text) <> 0 Then

                                    DebugPrint("ClassSbiE::LoginT R:XXX-5", "Log.txt")

                                    view2.Stop()

                                    Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")

                                    Me.Close()

                                    GoTo RETRYLOGIN
                                End If

                                ' While the registration or code-entry text is still shown, the
                                ' user is still at work, so the loop only sleeps and polls again.
                                If InStr(html, "未登録のデバイスです", CompareMethod.Text) > 0 Or InStr(html, "認証コードを入力してください", CompareMethod.Text) > 0 Then
                                    Await Sleep(m_option_sleep)
                                    Continue Do
                                End If

                                ' The completion notice pages are also waited out until the site
                                ' moves past them.
                                If InStr(html, "デバイス認証が完了", CompareMethod.Text) > 0 Or InStr(html, "一定期間経過時", CompareMethod.Text) > 0 Then
                                    Await Sleep(m_option_sleep)
                                    Continue Do
                                End If

                                Await EdgeComplete(確認文, 0, 0)

                                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                                Await Sleep(m_option_sleep)
                                Exit Do

                            Catch ex As Exception
                                DebugPrint("ClassSbiE::LoginT R:005-4", "Log.txt")

                                GoTo RETRYLOGIN
                            End Try
                        Loop

                    End If

                    ' The body is read again after any manual device step, so the checks below see
                    ' the page that followed it.
                    html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                    If InStr(html, "お客さまのご選択されたサービスは受付できませんでした", CompareMethod.Text) <> 0 Then
                        DebugPrint("ClassSbiE::LoginT R:XXX-6", "Log.txt")

                        view2.Stop()

                        Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")

                        Me.Close()

                        GoTo RETRYLOGIN
                    End If

                    ' Wrong credentials end login with -1 and no retry, because retrying with the
                    ' same values would fail again.
                    If InStr(html, "ユーザーネーム又はパスワードが正しくありません", CompareMethod.Text) > 0 Then

                        DebugMsgBox("ユーザーネーム又はパスワードが正しくありません。ご確認の上、再度お試し下さい。",, "")

                        DebugPrint("ClassSbiE::LoginT R:005-6", "Log.txt")

                        mess = "失敗(Login認証エラー)"

                        ReturnCd = -1
                        GoTo PASSLOGIN
                    End If

                    If InStr(html, "サービス停止のお知らせ", CompareMethod.Text) <> 0 Then
                        DebugMsgBox("サービス停止のため正常にログインできませんでした。", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly + &H40000, "")

                        DebugPrint("ClassSbiE::LoginT R:005-7", "Log.txt")

                        mess = "失敗(サービス停止)"

                        ReturnCd = -1
                        GoTo PASSLOGIN
                    End If

                Loop

                If num = 0 Then

                    DebugMsgBox("何らかの原因でログインに失敗しました。ご確認の上、再度お試し下さい。",, "")

                    DebugPrint("ClassSbiE::LoginT R:005-8", "Log.txt")

                    mess = "システムエラー(ログイン)"

                    ReturnCd = -1
                    GoTo PASSLOGIN
                End If

                ' Reached only after the second loop exited on a logout link, so the password path
                ' ends with success here.
                ReturnCd = 1

            Else
                ' There is no login form and no logout link, so the page is neither form nor
                ' session, and login stops with -1.
                If InStr(html, "logout", CompareMethod.Text) = 0 Then
                    mess = "失敗(メンテナンス中の可能性あり)"

                    ReturnCd = -1
                    GoTo PASSLOGIN
                End If
            End If

' Both the passkey success path and the Else branch for an already logged-in page continue here.
LOGINOK:

            ' The important-notice page blocks the normal screen until its skip button is clicked.
            ' The check below still tests the HTML read before this click.
            If InStr(html, "重要なお知らせ", CompareMethod.Text) <> 0 Then

                Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('#skipMsg > button').click();")

                Await EdgeComplete(確認文, 0, 0)

                Await Sleep(m_option_sleep)

            End If

            If InStr(html, "お客さまのご選択されたサービスは受付できませんでした", CompareMethod.Text) <> 0 Then
                DebugPrint("ClassSbiE::LoginT R:XXX-7", "Log.txt")

                view2.Stop()

                Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")

                Me.Close()

                GoTo RETRYLOGIN
            End If

        Catch ex As Exception
            ' Exceptions raised in the login steps outside the manual-verification loops end here
            ' with code 8 and the exception text in mess.
            DebugPrint("ClassSbiE::LoginT R:008", "Log.txt")

            ReturnCd = 8
            mess = "システムエラー(" + ex.Message + ")"
        End Try

' Every jump to PASSLOGIN, the normal fall-through and the Catch all end here, after ReturnCd and
' mess have been set.
PASSLOGIN:

        DebugPrint("ClassSbiE::LoginT R:009", "Log.txt")

        ' FinishSWL is set last, once ReturnCd and mess hold their final values.
        FinishSWL = 1

    End Function

End Class
