' Drives a signed-in session on a trading web site through a WebView2 control, offering login,
' logout, order entry and exit, cancel-all and position listing behind IClassMonexE. Each public
' call hands its worker to RunJob, then reads the outcome from state the workers leave behind,
' such as ReturnCd, mess, result and Plist. Credentials arrive through SetUserInfo and sit in
' Shared fields, so they must be set before Login and are seen by every instance. LoginT either
' fills the login form or takes the passkey route, polls the page body for the logout button, and
' at the end stores order-list URLs for later calls. Option Compare Text makes every = and InStr
' string test here case-insensitive.
Option Compare Text
Option Strict Off
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json

Partial Public Class ClassMonexE
    Inherits ClassBase
    Implements IClassMonexE

    ''' <summary>
    ''' Shared across all instances, so SetUserInfo on any instance replaces the login used by every
    ''' other one.
    ''' </summary>
    Protected Shared m_userid As String = ""
    Protected Shared m_pass As String = ""
    Protected Shared m_pin As String = ""
    Protected Shared m_meigi As String = ""
    ''' <summary>
    ''' Both are filled at the end of every LoginT run, success or not, from PUrl after the
    ''' order-list link lookup, so they hold the same value.
    ''' </summary>
    Protected Shared m_Genbutsu_Url As String = ""
    Protected Shared m_Shinyou_Url As String = ""

    ' What EdgeComplete waits for after a move inside the site: the logout button that LoginT and
    ' logoutT take as the mark of a signed-in page.
    Private Const 確認文 As String = "btn_logout"

    ' Set by OrderEntryT when the button to the confirmation page could not be pressed.
    Private failureflg As String = ""

    ''' <summary>
    ''' Only stores the values and checks nothing. Empty id and pass together, or both "PASSKEY" in
    ''' any case, make LoginT use passkey sign-in.
    ''' </summary>
    Public Sub SetUserInfo(id As String, pass As String, pin As String, meigi As String) Implements IClassMonexE.SetUserInfo
        m_userid = id
        m_pass = pass
        m_pin = pin
        m_meigi = meigi
    End Sub

    Public Function Login() As Integer Implements IClassMonexE.Login
        ' Returns ReturnCd as LoginT leaves it: 1 when signed in, including when already signed
        ' in; -1 for a timeout, bad credentials or other refusal; 8 when a script call threw.
        RunJob("Login", Function() LoginT(), True)
        Return ReturnCd
    End Function

    Public Sub Logout() Implements IClassMonexE.Logout
        ' Runs logoutT through RunJob and returns nothing, so the caller gets no outcome from this
        ' call.
        RunJob("Logout", Function() logoutT(), True)
    End Sub

    Public Function OrderEntry(aCode As String, aMarket As String, aNum As Integer, a執行 As String, aValue As Double,
                               a取引区分 As String, a口座種類 As String, a発動後指値 As Double, aトリガー対象 As String,
                               aトリガー指標 As String, aトリガー As Double, aUターンNum As String, aUターン執行 As String,
                               aUターン指値 As Double, aUターントリガー執行 As String, aUターントリガー As Double,
                               aUターン発動後執行 As String, aUターン発動後指値 As Double, a注文期限 As String, aSOR As Boolean,
                               ByRef out状態 As String) As Integer Implements IClassMonexE.OrderEntry
        ' The worker reports through mess and result, which are read once RunJob returns. out状態
        ' receives the message text, and the return value is result.
        RunJob("OrderEntry", Function() OrderEntryT(aCode, aMarket, aNum, a執行, aValue, a取引区分, a口座種類, a発動後指値,
                                                    aトリガー対象, aトリガー指標, aトリガー, aUターンNum, aUターン執行, aUターン指値,
                                                    aUターントリガー執行, aUターントリガー, aUターン発動後執行, aUターン発動後指値, a注文期限, aSOR))
        out状態 = mess
        Return result
    End Function

    Public Function OrderExit(aCode As String, aMarket As String, aNum As Integer, a執行 As String, aValue As Double,
                              a取引区分 As String, a口座種類 As String, a発動後指値 As Double, aトリガー対象 As String,
                              aトリガー指標 As String, aトリガー As Double, aUターンNum As String, aUターン執行 As String,
                              aUターン指値 As Double, aUターントリガー執行 As String, aUターントリガー As Double,
                              aUターン発動後執行 As String, aUターン発動後指値 As Double, a注文期限 As String, aSOR As Boolean,
                              ByRef out状態 As String) As Integer Implements IClassMonexE.OrderExit
        ' Reports the same way as OrderEntry, through mess and result.
        RunJob("OrderExit", Function() OrderExitT(aCode, aMarket, aNum, a執行, aValue, a取引区分, a口座種類, a発動後指値,
                                                  aトリガー対象, aトリガー指標, aトリガー, aUターンNum, aUターン執行, aUターン指値,
                                                  aUターントリガー執行, aUターントリガー, aUターン発動後執行, aUターン発動後指値, a注文期限, aSOR))
        out状態 = mess
        Return result
    End Function

    ''' <summary>
    ''' The cancel worker writes mess only when the cancel is refused or fails ("成功" when it went
    ''' through, nothing when no order was open) and stops a failed login with result -2.
    ''' </summary>
    Public Function OrderAllCancel(aMode As Integer, ByRef OUT状態 As String) As Boolean Implements IClassMonexE.OrderAllCancel
        RunJob("OrderAllCancel", Function() OrderAllCancelT(aMode))
        OUT状態 = mess
        ' And/Or evaluate both sides. For example, result 0 with mess "成功" gives True, result 0
        ' with any other message gives False, and result -2 gives False whatever mess holds.
        Return result >= 0 And (mess = "" Or mess = "成功")
    End Function

    Public Function GetPositionList(ByRef OUT状態 As String) As String Implements IClassMonexE.GetPositionList
        ' Returns Plist as the worker left it, and passes the status text back in OUT状態.
        RunJob("GetPositionList", Function() GetPositionListT())
        OUT状態 = mess
        Return Plist
    End Function

#Region "IClassMonexE: ClassBase の共通メンバー"
    ''' <summary>
    ''' Each wrapper below forwards an IClassMonexE member to the ClassBase method of the same name.
    ''' Because they are Private, they can only be reached through the interface.
    ''' </summary>
    Private Sub I_ClrDebugPrint() Implements IClassMonexE.ClrDebugPrint
        ClrDebugPrint()
    End Sub
    Private Sub I_DebugPrint(mess As String) Implements IClassMonexE.DebugPrint
        DebugPrint(mess)
    End Sub
    Private Sub I_DebugPrint(mess As String, dummy As String) Implements IClassMonexE.DebugPrint
        DebugPrint(mess, dummy)
    End Sub
    Private Sub I_GetDebugPrint(ByRef result As String) Implements IClassMonexE.GetDebugPrint
        GetDebugPrint(result)
    End Sub
    Private Sub I_SetOptionSleep(ms As Integer) Implements IClassMonexE.SetOptionSleep
        SetOptionSleep(ms)
    End Sub
    Private Sub I_SetOptionMultiEdge(flag As Boolean) Implements IClassMonexE.SetOptionMultiEdge
        SetOptionMultiEdge(flag)
    End Sub
    Private Sub I_SetOptionIEView(flag As Boolean) Implements IClassMonexE.SetOptionIEView
        SetOptionIEView(flag)
    End Sub
    Private Sub I_SetOptionTimeout(ms As Integer) Implements IClassMonexE.SetOptionTimeout
        SetOptionTimeout(ms)
    End Sub
    Private Sub I_SetOptionslipnum(n As Integer) Implements IClassMonexE.SetOptionslipnum
        SetOptionslipnum(n)
    End Sub
    Private Sub I_SetOptionslipunit(unit As String) Implements IClassMonexE.SetOptionslipunit
        SetOptionslipunit(unit)
    End Sub
    Private Sub I_SetOptionslipShikkoukubun(kubun As String) Implements IClassMonexE.SetOptionslipShikkoukubun
        SetOptionslipShikkoukubun(kubun)
    End Sub
    Private Sub I_SetOptionTestmode(flag As Boolean) Implements IClassMonexE.SetOptionTestmode
        SetOptionTestmode(flag)
    End Sub
    Private Sub I_SetOptionKISEISOTI(flag As Boolean) Implements IClassMonexE.SetOptionKISEISOTI
        SetOptionKISEISOTI(flag)
    End Sub
    Private Sub I_SetOptionYORYOKUAbort(flag As Boolean) Implements IClassMonexE.SetOptionYORYOKUAbort
        SetOptionYORYOKUAbort(flag)
    End Sub
    Private Sub I_SetOptionMonexFurikae(furikae As String) Implements IClassMonexE.SetOptionMonexFurikae
        SetOptionMonexFurikae(furikae)
    End Sub
    Private Sub I_SetDownLoadFolder(Path As String) Implements IClassMonexE.SetDownLoadFolder
        SetDownLoadFolder(Path)
    End Sub
    Private Sub I_SetOptionSashinejidouchousei(flag As Boolean) Implements IClassMonexE.SetOptionSashinejidouchousei
        SetOptionSashinejidouchousei(flag)
    End Sub
    Private Sub I_SetAutoLogoutMode(mode As Integer) Implements IClassMonexE.SetAutoLogoutMode
        SetAutoLogoutMode(mode)
    End Sub
    Private Sub I_SetOptionDialogSkip(flag As Boolean) Implements IClassMonexE.SetOptionDialogSkip
        SetOptionDialogSkip(flag)
    End Sub
    Private Sub I_SetOptionNyousatsuRyoukin(flag As Boolean) Implements IClassMonexE.SetOptionNyousatsuRyoukin
        SetOptionNyousatsuRyoukin(flag)
    End Sub
    Private Sub I_SetOptionOrderVisualConfirm(flag As Boolean) Implements IClassMonexE.SetOptionOrderVisualConfirm
        SetOptionOrderVisualConfirm(flag)
    End Sub
    Private Sub I_Excelを手前に設定() Implements IClassMonexE.Excelを手前に設定
        Excelを手前に設定()
    End Sub
    Private Function I_Getmessage() As String Implements IClassMonexE.Getmessage
        Return Getmessage()
    End Function
    Private Function I_last_message() As String Implements IClassMonexE.last_message
        Return last_message()
    End Function
    Private Function I_GetVersion() As String Implements IClassMonexE.GetVersion
        Return GetVersion()
    End Function
    Private Sub I_DebugMsgBox_PupupCtrl(popupdisable As Boolean) Implements IClassMonexE.DebugMsgBox_PupupCtrl
        DebugMsgBox_PupupCtrl(popupdisable)
    End Sub
    Private Sub I_DebugMsgBox_MailCtrl(mailenable As Boolean) Implements IClassMonexE.DebugMsgBox_MailCtrl
        DebugMsgBox_MailCtrl(mailenable)
    End Sub
    Private Sub I_SetResultURL(aURL As String) Implements IClassMonexE.SetResultURL
        SetResultURL(aURL)
    End Sub
    Private Sub I_Close() Implements IClassMonexE.Close
        Close()
    End Sub
#End Region

    ''' <summary>
    ''' Jumps with GoTo finishsection out of nested loops and the Try. If the manual multi-factor
    ''' wait throws, retrysection restarts the whole check from the top.
    ''' </summary>
    Public Async Function LoginT() As Task
        ' Initializes the WebView only when AssignForm returns True; otherwise the existing form
        ' and view2 are reused.
        If AssignForm("マネックス", m_userid, m_pass, m_meigi, Me) = True Then
            Await InitializeAsync()
        End If
retrysection:
        DebugPrint("ClassMonexE::LoginT R:000", "Log.txt")
        ' Reset on each pass, since a retry jumps back here.
        ReturnCd = 1
        ' Shortcut: if the visible form already shows a page on the site's domain with a logout
        ' button, the session is live and nothing is reloaded.
        If Form.Visible = True Then
            Dim eBody As Object = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            If InStr(view2.CoreWebView2.Source, "monex.co.jp", vbTextCompare) <> 0 And CompareHTML(eBody, "btn_logout") = True Then
                ReturnCd = 1
                GoTo finishsection
            End If
        End If
        DebugPrint("ClassMonexE::LoginT R:001", "Log.txt")
        Dim url As Object
        url = "https://mst.monex.co.jp/pc/ITS/login/LoginIDPassword.jsp"
        Try
            DebugPrint("ClassMonexE::LoginT R:002", "Log.txt")
            ' Makes sure CoreWebView2 exists before Navigate, because it is Nothing on a control
            ' that has not been initialized.
            Await view2.EnsureCoreWebView2Async()
            view2.CoreWebView2.Navigate(url)
            Await EdgeComplete("", 0, 0)
            ' EdgeComplete reports through ReturnCd. Here 8 becomes a system error, and 9 becomes
            ' a timeout shown to the user and returned as -1.
            If ReturnCd = 8 Then
                mess = "システムエラー(Login画面表示)"
                GoTo finishsection
            ElseIf ReturnCd = 9 Then
                DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", vbOKOnly, "")
                mess = "失敗(Loginタイムアウト)"
                ReturnCd = -1
                GoTo finishsection
            End If
            Await Sleep(m_option_sleep)
            ' One stopwatch times the whole sign-in and is never restarted, so m_option_timeout is
            ' a budget shared by this wait and the later loops. With a 30000 ms timeout and 5000
            ' ms spent here, the wait after clicking login has 25000 ms left.
            Dim timerobject As System.Diagnostics.Stopwatch = New System.Diagnostics.Stopwatch
            timerobject.Restart()
            ' Polls with no pause until one of three things happens: the login field appears, a
            ' logout button shows the page is already signed in, or the budget runs out.
            Do
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                If InStr(html, "loginid", vbTextCompare) <> 0 Then
                    DebugPrint("ClassMonexE::LoginT R:002-1", "Log.txt")
                    Exit Do
                ElseIf InStr(html, "btn_logout", vbTextCompare) <> 0 Then '強制ログインに対する対応
                    DebugPrint("ClassMonexE::LoginT R:002-2", "Log.txt")
                    ReturnCd = 1
                    GoTo finishsection
                ElseIf m_option_timeout < timerobject.ElapsedMilliseconds Then
                    DebugPrint("ClassMonexE::LoginT R:002-3", "Log.txt")
                    DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", vbOKOnly, "")
                    mess = "失敗(Loginタイムアウト)"
                    ReturnCd = -1
                    GoTo finishsection
                End If
            Loop
            If CompareHTML(html, "loginid") = True Then
                DebugPrint("ClassMonexE::LoginT R:003", "Log.txt")
                Dim PasskeyLogin As Boolean = False
                If m_userid = "PASSKEY" And m_pass = "PASSKEY" Then
                    ' パスキーによるログイン
                    PasskeyLogin = True
                ElseIf m_userid = "" And m_pass = "" Then
                    ' パスキーによるログイン
                    PasskeyLogin = True
                Else
                    ' Fills both fields, reads them back and retries until the page holds the
                    ' exact values. After 11 mismatches it gives up and clicks login anyway.
                    Dim counter = 0
                    Do
                        ' JsonConvert.ToString turns the value into a quoted, escaped JavaScript
                        ' string literal, so quotes or backslashes in the ID or password do not
                        ' break the script.
                        Await view2.ExecuteScriptAsync("document.getElementsByName('loginid')[0].value=" & JsonConvert.ToString(m_userid) & ";")
                        Await Sleep(m_option_sleep)
                        Await view2.ExecuteScriptAsync("document.getElementsByName('passwd')[0].value=" & JsonConvert.ToString(m_pass) & ";")
                        Await Sleep(m_option_sleep)
                        Dim id As Object = Await view2.ExecuteScriptAsync("document.getElementsByName('loginid')[0].value;")
                        ' ExecuteScriptAsync returns the value JSON-encoded, so it is decoded
                        ' before comparing.
                        id = JsonConvert.DeserializeObject(Of String)(CStr(id))
                        Dim pass As Object = Await view2.ExecuteScriptAsync("document.getElementsByName('passwd')[0].value;")
                        pass = JsonConvert.DeserializeObject(Of String)(CStr(pass))
                        If m_userid = id And pass = m_pass Then
                            Exit Do
                        Else
                            counter += 1
                            If counter > 10 Then
                                Exit Do
                            End If
                        End If
                    Loop

                    ' The injected script checks every 500 ms for a button whose trimmed text is
                    ' ログイン. Once found, it clicks the button a single time and stops its timer,
                    ' which copes with a button that renders after the script starts.
                    Await view2.ExecuteScriptAsync("(()=>{let t=setInterval(()=>{let b=[...document.querySelectorAll('button')].find(x=>x.textContent.trim()==='ログイン');if(b){b.click();clearInterval(t);}},500);})();")
                    Await EdgeComplete("", 0, 0)
                    If ReturnCd = 8 Then
                        errmess = "失敗(ログイン timeout)"
                        GoTo finishsection
                    ElseIf ReturnCd = 9 Then
                        DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", vbOKOnly, "")
                        mess = "失敗(Loginタイムアウト)"
                        ReturnCd = -1
                        GoTo finishsection
                    End If
                    Await Sleep(m_option_sleep)
                    ' Checks the page in a fixed order: multi-factor prompt, logout button
                    ' (success), budget spent, wrong credentials, passkey-only account, unread
                    ' documents, then any error box. Because the logout button is tested before
                    ' the timeout, a success found late still counts.
                    Do
                        html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                        ' The multi-factor step has to be done by hand. The inner loop waits, with
                        ' no time limit, until the prompt text is gone.
                        If InStr(html, "[認証する]をクリックしてください") <> 0 Then
                            DebugPrint("ClassMonexE::LoginT R:003-3-1", "Log.txt")
                            DebugMsgBox("恐れ入りますがこのダイアログを閉じてから、多要素処理を手作業でお願い致します。", vbOKOnly, "")
                            Do
                                Try
                                    html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                                    If InStr(html, "[認証する]をクリックしてください") <> 0 Then
                                        Await Sleep(m_option_sleep)
                                    Else
                                        Await Sleep(m_option_sleep)
                                        FinishEdgeEnvResult = 1
                                        Exit Do
                                    End If
                                Catch ex As Exception
                                    ' If a script call fails while the page changes, the login
                                    ' restarts at retrysection. Its first check ends the login
                                    ' early when a logout button is already present.
                                    GoTo retrysection
                                End Try
                            Loop
                        End If
                        html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                        If InStr(html, "btn_logout", vbTextCompare) <> 0 Then
                            DebugPrint("ClassMonexE::LoginT R:003-3", "Log.txt")
                            Exit Do
                        ElseIf m_option_timeout < timerobject.ElapsedMilliseconds Then
                            DebugPrint("ClassMonexE::LoginT R:003-4", "Log.txt")
                            DebugMsgBox("ログイン処理でタイムアウトしました。基本情報シート オプションの「タイムアウト(ミリ秒)」の数値を大きくしてから再度お試しください。", vbOKOnly, "")
                            mess = "失敗(Loginタイムアウト)"
                            ReturnCd = -1
                            GoTo finishsection
                        ElseIf InStr(html, "ログインID または パスワードがご登録と異なります") > 0 Then
                            DebugMsgBox("ユーザーネーム又はパスワードが正しくありません。ご確認の上、再度お試し下さい。", vbOKOnly, "")
                            mess = "失敗(Login認証エラー)"
                            ReturnCd = -1
                            GoTo finishsection
                        ElseIf InStr(html, "パスキーでのみログインが設定されています") > 0 Then
                            PasskeyLogin = True
                            DebugPrint("ClassMonexE::LoginT パスキーでのみログインが設定されています", "Log.txt")
                            Exit Do
                        ElseIf InStr(html, "未読の事前交付書面") > 0 Then
                            ' 262144 (&H40000) is the Win32 MB_TOPMOST flag, which keeps the dialog in
                            ' front of the browser form.
                            DebugMsgBox("未読の事前交付書面があります。書面を読んでから再実行して下さい。", vbCritical + 262144, "")
                            errmess = "失敗(未読の事前交付書面あり)"
                            ReturnCd = -1
                            GoTo finishsection
                        ElseIf InStr(html, "errorbox", vbTextCompare) > 0 Then
                            DebugPrint("ClassMonexE::LoginT R:003-5", "Log.txt")
                            ' Copies the error box's message text into errmess.
                            errmess = "失敗(" & Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('#errorbox .errormessage').textContent.trim();") & ")"
                            ReturnCd = -1
                            GoTo finishsection
                        End If
                    Loop
                End If
                ' Clicks the passkey button, then waits for navigation twice, with pauses, before
                ' polling.
                If PasskeyLogin Then
                    Await view2.ExecuteScriptAsync("document.getElementById(""passkeys"").click();")
                    Await EdgeComplete("", 0, 0)
                    Await Sleep(m_option_sleep)
                    Await EdgeComplete("", 0, 0)
                    Await Sleep(m_option_sleep)
                    Do
                        html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                        If InStr(html, "btn_logout", vbTextCompare) <> 0 Then
                            DebugPrint("ClassMonexE::LoginT R:003-3", "Log.txt")
                            Exit Do
                        ElseIf m_option_timeout < timerobject.ElapsedMilliseconds Then
                            DebugPrint("ClassMonexE::LoginT R:003-4", "Log.txt")
                            Exit Do
                        ElseIf InStr(html, "未読の事前交付書面") > 0 Then
                            DebugMsgBox("未読の事前交付書面があります。書面を読んでから再実行して下さい。", vbCritical + 262144, "")
                            errmess = "失敗(未読の事前交付書面あり)"
                            ReturnCd = -1
                            GoTo finishsection
                        ElseIf InStr(html, "errorbox", vbTextCompare) > 0 Then
                            DebugPrint("ClassMonexE::LoginT R:003-5", "Log.txt")
                            errmess = "失敗(" & Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('#errorbox .errormessage').textContent.trim();") & ")"
                            ReturnCd = -1
                            GoTo finishsection
                        End If
                    Loop
                End If
                ' Final check shared by every route that got this far: the page must show the
                ' logout button, or the result is -1.
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                If CompareHTML(html, "btn_logout") = False Then
                    DebugMsgBox("何らかの原因でログインに失敗しました。ご確認の上、再度お試し下さい。", vbOKOnly, "")
                    mess = "システムエラー(ログイン)"
                    ReturnCd = -1
                    GoTo finishsection
                End If
                ReturnCd = 1
            Else
                ' Reached when CompareHTML does not accept the page as the login form. With no
                ' logout button either, the page is treated as a maintenance notice; with one,
                ' ReturnCd keeps the 1 set at the start.
                If InStr(html, "btn_logout", vbTextCompare) = 0 Then
                    mess = "失敗(メンテナンス中の可能性あり)"
                    ReturnCd = -1
                End If
            End If
        Catch ex As Exception
            DebugPrint("ClassMonexE::LoginT R:004 " & ex.Message, "Log.txt")
            ReturnCd = 8
            DebugMsgBox("ログイン処理でシステムエラーが発生しました。接続リセットをお試しください。", vbCritical + 262144, "")
            mess = "システムエラー(" & ex.Message & ")"
        End Try
' Runs on every exit path, failed or not. It looks up the order-list link, copies PUrl into both
' stored URLs and sets FinishSWL to 1.
finishsection:
        DebugPrint("ClassMonexE::LoginT R:005 " & errmess, "Log.txt")
        Await GetHrefByText("a", "注文約定一覧", 1)
        m_Genbutsu_Url = PUrl '現物のURL作成
        m_Shinyou_Url = PUrl '信用のURL作成
        FinishSWL = 1
    End Function
End Class
