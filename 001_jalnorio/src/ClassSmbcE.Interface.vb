Option Compare Text
Option Strict Off
Option Explicit On
Imports Newtonsoft.Json.Linq
Imports System.Security.Cryptography

Partial Public Class ClassSmbcE
    Inherits ClassBase
    Implements IClassSmbcE

    Private Delegate Function D_EnumChildWindowsProc(hWnd As IntPtr, lParam As IntPtr) As IntPtr

    ''' <summary>
    ''' Shared across all instances and set by SetUserInfo. The user id is "branch-account", e.g.
    ''' "123-4567890".
    ''' </summary>
    Protected Shared m_userid As String = "" 'ユーザーID
    Protected Shared m_pass As String = "" 'パスワード
    Protected Shared m_pin As String = "" '取引暗証番号
    Protected Shared m_meigi As String = "" '名義
    Protected Shared m_Genbutsu_Url As String = "" '現物注文約定一覧ページURL
    Protected Shared m_Shinyou_Url As String = "" '信用注文約定一覧ページURL

    ''' <summary>
    ''' The footer text every page load of the site is waited for.
    ''' </summary>
    Private Const 確認文 As String = "金融商品取引法に基づく表示"

    Public Sub SetUserInfo(id As String, pass As String, pin As String, meigi As String) Implements IClassSmbcE.SetUserInfo
        m_userid = id
        m_pass = pass
        m_pin = pin
        m_meigi = meigi
    End Sub

    Public Function Login() As Integer Implements IClassSmbcE.Login
        RunJob("Login", Function() LoginT(), True)
        Return ReturnCd
    End Function

    Public Sub Logout() Implements IClassSmbcE.Logout
        RunJob("Logout", Function() logoutT(), True)
    End Sub

    Public Function OrderEntry(aCode As String, aMarket As String, aNum As Double, a執行 As String, aValue As Double, a取引区分 As String,
                               a逆指値発動後指値 As Double, aトリガー対象 As String, aトリガー方向 As String, aトリガー値幅 As Double,
                               a注文期限 As String, a口座 As String, ByRef out状態 As String) As Integer Implements IClassSmbcE.OrderEntry
        RunJob("OrderEntry", Function() OrderEntryT(aCode, aMarket, aNum, a執行, aValue, a取引区分, a逆指値発動後指値, aトリガー対象, aトリガー方向,
                                                    aトリガー値幅, a注文期限, a口座))
        out状態 = mess
        Return result
    End Function

    Public Function OrderExit(aCode As String, aMarket As String, aNum As Double, a執行 As String, aValue As Double, a取引区分 As String,
                              a逆指値発動後指値 As Double, aトリガー対象 As String, aトリガー方向 As String, aトリガー値幅 As Double,
                              a注文期限 As String, ByRef OUT状態 As String) As Integer Implements IClassSmbcE.OrderExit
        RunJob("OrderExit", Function() OrderExitT(aCode, aMarket, aNum, a執行, aValue, a取引区分, a逆指値発動後指値, aトリガー対象, aトリガー方向,
                                                  aトリガー値幅, a注文期限))
        OUT状態 = mess
        Return result
    End Function

    ''' <summary>
    ''' The cancel worker leaves result at 0 and mess empty (or LoginT's "成功") once every list is
    ''' worked through; each failure sets result -2 or -1, or 0 with a message.
    ''' </summary>
    Public Function OrderAllCancel(aMode As Integer, ByRef OUT状態 As String) As Boolean Implements IClassSmbcE.OrderAllCancel
        RunJob("OrderAllCancel", Function() OrderAllCancelT(aMode))
        OUT状態 = mess
        Return result = 0 And (mess = "" Or mess = "成功")
    End Function

    Public Function GetPositionList(ByRef OUT状態 As String) As String Implements IClassSmbcE.GetPositionList
        RunJob("GetPositionList", Function() GetPositionListT())
        OUT状態 = mess
        Return Plist
    End Function

#Region "IClassSmbcE: ClassBase の共通メンバー"
    Private Sub I_ClrDebugPrint() Implements IClassSmbcE.ClrDebugPrint
        ClrDebugPrint()
    End Sub
    Private Sub I_DebugPrint(mess As String) Implements IClassSmbcE.DebugPrint
        DebugPrint(mess)
    End Sub
    Private Sub I_DebugPrint(mess As String, dummy As String) Implements IClassSmbcE.DebugPrint
        DebugPrint(mess, dummy)
    End Sub
    Private Sub I_GetDebugPrint(ByRef result As String) Implements IClassSmbcE.GetDebugPrint
        GetDebugPrint(result)
    End Sub
    Private Sub I_SetOptionSleep(ms As Integer) Implements IClassSmbcE.SetOptionSleep
        SetOptionSleep(ms)
    End Sub
    Private Sub I_SetOptionMultiEdge(flag As Boolean) Implements IClassSmbcE.SetOptionMultiEdge
        SetOptionMultiEdge(flag)
    End Sub
    Private Sub I_SetOptionIEView(flag As Boolean) Implements IClassSmbcE.SetOptionIEView
        SetOptionIEView(flag)
    End Sub
    Private Sub I_SetOptionTimeout(ms As Integer) Implements IClassSmbcE.SetOptionTimeout
        SetOptionTimeout(ms)
    End Sub
    Private Sub I_SetOptionslipnum(n As Integer) Implements IClassSmbcE.SetOptionslipnum
        SetOptionslipnum(n)
    End Sub
    Private Sub I_SetOptionslipunit(unit As String) Implements IClassSmbcE.SetOptionslipunit
        SetOptionslipunit(unit)
    End Sub
    Private Sub I_SetOptionslipShikkoukubun(kubun As String) Implements IClassSmbcE.SetOptionslipShikkoukubun
        SetOptionslipShikkoukubun(kubun)
    End Sub
    Private Sub I_SetOptionTestmode(flag As Boolean) Implements IClassSmbcE.SetOptionTestmode
        SetOptionTestmode(flag)
    End Sub
    Private Sub I_SetOptionKISEISOTI(flag As Boolean) Implements IClassSmbcE.SetOptionKISEISOTI
        SetOptionKISEISOTI(flag)
    End Sub
    Private Sub I_SetOptionYORYOKUAbort(flag As Boolean) Implements IClassSmbcE.SetOptionYORYOKUAbort
        SetOptionYORYOKUAbort(flag)
    End Sub
    Private Sub I_SetOptionMonexFurikae(furikae As String) Implements IClassSmbcE.SetOptionMonexFurikae
        SetOptionMonexFurikae(furikae)
    End Sub
    Private Sub I_SetDownLoadFolder(Path As String) Implements IClassSmbcE.SetDownLoadFolder
        SetDownLoadFolder(Path)
    End Sub
    Private Sub I_SetOptionSashinejidouchousei(flag As Boolean) Implements IClassSmbcE.SetOptionSashinejidouchousei
        SetOptionSashinejidouchousei(flag)
    End Sub
    Private Sub I_SetAutoLogoutMode(mode As Integer) Implements IClassSmbcE.SetAutoLogoutMode
        SetAutoLogoutMode(mode)
    End Sub
    Private Sub I_SetOptionDialogSkip(flag As Boolean) Implements IClassSmbcE.SetOptionDialogSkip
        SetOptionDialogSkip(flag)
    End Sub
    Private Sub I_SetOptionNyousatsuRyoukin(flag As Boolean) Implements IClassSmbcE.SetOptionNyousatsuRyoukin
        SetOptionNyousatsuRyoukin(flag)
    End Sub
    Private Sub I_SetOptionOrderVisualConfirm(flag As Boolean) Implements IClassSmbcE.SetOptionOrderVisualConfirm
        SetOptionOrderVisualConfirm(flag)
    End Sub
    Private Sub I_Excelを手前に設定() Implements IClassSmbcE.Excelを手前に設定
        Excelを手前に設定()
    End Sub
    Private Function I_Getmessage() As String Implements IClassSmbcE.Getmessage
        Return Getmessage()
    End Function
    Private Function I_last_message() As String Implements IClassSmbcE.last_message
        Return last_message()
    End Function
    Private Function I_GetVersion() As String Implements IClassSmbcE.GetVersion
        Return GetVersion()
    End Function
    Private Sub I_DebugMsgBox_PupupCtrl(popupdisable As Boolean) Implements IClassSmbcE.DebugMsgBox_PupupCtrl
        DebugMsgBox_PupupCtrl(popupdisable)
    End Sub
    Private Sub I_DebugMsgBox_MailCtrl(mailenable As Boolean) Implements IClassSmbcE.DebugMsgBox_MailCtrl
        DebugMsgBox_MailCtrl(mailenable)
    End Sub
    Private Sub I_SetResultURL(aURL As String) Implements IClassSmbcE.SetResultURL
        SetResultURL(aURL)
    End Sub
    Private Sub I_Close() Implements IClassSmbcE.Close
        Close()
    End Sub
#End Region

    ''' <summary>
    ''' Signs in on the site's login page (branch code, account number, password) and reports
    ''' through ReturnCd and mess: 1 success or already signed in, 8 a page not shown in time or
    ''' any other failure (mess tells which); the workers stop on 8. FinishSWL is set on every exit.
    ''' </summary>
    Public Async Function LoginT() As Task

        DebugPrint("ClassSmbcE::LoginT R:000", "Log.txt")

        ' Without a user id or password nothing is entered and the browser is not opened.
        If m_userid = "" Or m_pass = "" Then
            mess = "失敗(ログイン情報未設定)"
            ReturnCd = 8
            GoTo LastTag
        End If

        If AssignForm("SMBC", m_userid, m_pass, m_meigi, Me) = True Then
            Await InitializeAsync()
        End If

        mess = "成功"
        ReturnCd = 1

        Try
            ' A visible trade-site page that shows the account number is a live session.
            If Form.Visible Then
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                If InStr(view2.CoreWebView2.Source, "https://trade.smbcnikko.co.jp/", CompareMethod.Text) <> 0 And CompareHTML(html, "口座番号：") Then
                    DebugPrint("ClassSmbcE::LoginT ログイン済", "Log.txt")
                    GoTo LastTag
                End If
            End If

            DebugPrint("ClassSmbcE::LoginT R:001", "Log.txt")
            view2.CoreWebView2.Navigate("https://trade.smbcnikko.co.jp/Login/0/login/ipan_web/hyoji/")
            Await EdgeComplete(確認文, 0, 0)
            If ReturnCd = 8 Then
                mess = "失敗(Login画面表示タイムアウト)"
                DebugMsgBox("ログイン画面表示でタイムアウトが発生しました。", vbCritical + CType(&H40000, MsgBoxStyle), "")
                GoTo LastTag
            End If
            Await Sleep(m_option_sleep)

            DebugPrint("ClassSmbcE::LoginT R:002", "Log.txt")
            ' "123-4567890" puts 123 in koza1 and 4567890 in koza2; without a hyphen koza2 stays
            ' empty. Escaping keeps quotes in the values inside the script literals.
            Dim hyphenPos As Integer = InStr(m_userid, "-")
            Await view2.ExecuteScriptAsync("document.getElementsByName('koza1')[0].value='" & EscapeJavaScriptString(Left(m_userid, 3)) & "';")
            If hyphenPos <> 0 Then
                Await view2.ExecuteScriptAsync("document.getElementsByName('koza2')[0].value='" & EscapeJavaScriptString(Mid(m_userid, hyphenPos + 1)) & "';")
            End If
            Await view2.ExecuteScriptAsync("document.getElementsByName('passwd')[0].value='" & EscapeJavaScriptString(m_pass) & "';")
            Await view2.ExecuteScriptAsync("e=document.querySelector('input[alt=""ログイン""]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Await EdgeComplete(確認文, 0, 0)
            If ReturnCd = 8 Then
                mess = "失敗(Loginタイムアウト)"
                DebugMsgBox("ログイン処理でタイムアウトが発生しました。", vbCritical + CType(&H40000, MsgBoxStyle), "")
                GoTo LastTag
            End If
            Await Sleep(m_option_sleep)

            DebugPrint("ClassSmbcE::LoginT R:003", "Log.txt")
            ' "口座番号：" on the page is the sign of a signed-in session. Wrong credentials and
            ' maintenance have their own messages; any other page is taken for a course this tool
            ' does not serve.
            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            If InStr(html, "口座番号：", CompareMethod.Text) = 0 Then
                ReturnCd = 8
                If InStr(html, "支店コード、口座番号またはパスワードに誤りがあります", CompareMethod.Text) <> 0 Then
                    mess = "失敗(Login認証エラー)"
                    DebugMsgBox("支店コード、口座番号またはパスワードに誤りがあります", vbCritical + CType(&H40000, MsgBoxStyle), "")
                ElseIf InStr(html, "システムメンテナンスのため、現在、本サービスをご利用いただくことができません", CompareMethod.Text) <> 0 Then
                    mess = "失敗(システムメンテナンス中)"
                    DebugMsgBox("システムメンテナンスのため利用不可", vbCritical + CType(&H40000, MsgBoxStyle), "")
                Else
                    mess = "失敗(ログイン)"
                    DebugMsgBox("当ツールはダイレクトコース専用です。", vbCritical + CType(&H40000, MsgBoxStyle), "")
                End If
            End If

        Catch ex As Exception
            DebugPrint("ClassSmbcE::LoginT R:099", "Log.txt")
            ReturnCd = 8
            mess = "システムエラー(" & ex.Message & ")"
        End Try

LastTag:
        DebugPrint("ClassSmbcE::LoginT R:005", "Log.txt")
        FinishSWL = 1

    End Function

    ''' <summary>
    ''' Logs out through the page's logout button, closes the form and frees its account slot.
    ''' Without credentials, off the trade site or on a failure only FinishSWL is set.
    ''' </summary>
    Public Async Function logoutT() As Task

        DebugPrint("ClassSmbcE::LogoutT R:000", "Log.txt")
        Try
            If m_userid = "" Or m_pass = "" Then GoTo LogoutEnd

            If AssignForm("SMBC", m_userid, m_pass, m_meigi, Me) = True Then
                Await InitializeAsync()
            End If

            html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
            If InStr(view2.CoreWebView2.Source, "https://trade.smbcnikko.co.jp/", CompareMethod.Text) = 0 Or InStr(html, "btn_logout_off.gif", CompareMethod.Text) = 0 Then GoTo LogoutEnd

            ' The logout button is an image inside its link.
            Await view2.ExecuteScriptAsync("e=document.querySelector('img[src*=""btn_logout_off.gif""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Await EdgeComplete(確認文, 0, 0)
            view2.Stop()
        Catch ex As Exception
            DebugPrint("ClassSmbcE::LogoutT R:099", "Log.txt")
            GoTo LogoutEnd
        End Try

        Form.Close()
        ' The entry is blanked rather than removed, so the other accounts keep their positions.
        For i As Integer = 1 To Accounts.Count
            If Accounts(i - 1) = account Then Accounts(i - 1) = ""
        Next

LogoutEnd:
        FinishSWL = 1
    End Function

    ''' <summary>
    ''' 交付確認: ticks every unticked checkbox of the order form whose row says the documents were
    ''' delivered or read (交付, 確認・理解しました), which the site requires before the order can be
    ''' confirmed.
    ''' </summary>
    Private Async Function CheckKofuAsync() As Task
        Dim n As String = Await view2.ExecuteScriptAsync("(function(){var n=0;Array.from(document.querySelectorAll('input[type=checkbox]')).forEach(function(e){" &
            "var t=((e.closest('tr')||e.parentElement||e).innerText)||'';" &
            "if(!e.checked&&(t.indexOf('交付')>=0||t.indexOf('確認・理解しました')>=0)){e.click();n++;}});return n;})();")
        DebugPrint("ClassSmbcE::CheckKofuAsync " & n, "Log.txt")
    End Function

    ''' <summary>
    ''' ExecuteScriptAsync hands a string back JSON-encoded ("\"ok\""): this is the plain string, ""
    ''' for null.
    ''' </summary>
    Private Function DecodeJsStringResult(s As String) As String
        If s Is Nothing OrElse s = "null" Then Return ""
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of String)(s)
    End Function
    Public Async Function Check_ErrorDisplay() As Task
        txt = Await ModuleUnion.view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('td.err01_bg01').innerText;")
        ' Results arrive as JSON text; "null" means no error cell text.
        If Me.txt <> "null" Then
            ModuleUnion.result = -1
            ' JSON escapes tabs and newlines as backslash sequences; strip those and the
            ' surrounding quotes.
            Me.txt = Replace(Me.txt, "\t", "")
            Me.txt = Replace(Me.txt, "\n", "")
            Me.txt = Replace(Me.txt, """", "")
            ModuleUnion.errmess = Me.txt
        Else
            ModuleUnion.errmess = ""
        End If
    End Function

End Class
