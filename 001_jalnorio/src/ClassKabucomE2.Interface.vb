Partial Public Class ClassKabucomE2
    Inherits ClassBase
    Implements IClassKabucomE2

    ''' <summary>
    ''' Win32 child-window enumeration callback shape: window handle plus caller-supplied
    ''' lParam.
    ''' </summary>
    Private Delegate Function D_EnumChildWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As IntPtr

    ''' <summary>
    ''' Shared across all instances and set by SetUserInfo.
    ''' </summary>
    Protected Shared m_userid As String = "" 'ユーザーID
    ''' <summary>
    ''' Because these fields are Shared, a SetUserInfo call on any one instance replaces the values
    ''' that every other instance of the class reads.
    ''' </summary>
    Protected Shared m_pass As String = "" 'パスワード ("PASSKEY": パスキーでログイン)
    Protected Shared m_pin As String = "" '取引パスワード
    Protected Shared m_meigi As String = "" '名義

    ''' <summary>
    ''' The text a page load is waited for: every member page shows the logout link (LoginT
    ''' takes it as the sign of a live session) and the page after logging out says so too.
    ''' </summary>
    Private Const 確認文 As String = "ログアウト"

    ''' <summary>
    ''' The message asks the user to switch the site's menu display from tab form to pull-down form
    ''' in the site settings and then retry.
    ''' </summary>
    Private Const メニュー表示形式エラー As String = "メニューの表示形式がタブ形式になっています。サイトの設定でプルダウン形式に変更してから再度お試しください。"

    ''' <summary>
    ''' The arguments are stored as given, with no checks, so empty strings are kept as they are.
    ''' </summary>
    Public Sub SetUserInfo(id As String, pass As String, pin As String, meigi As String) Implements IClassKabucomE2.SetUserInfo
        m_userid = id
        m_pass = pass
        m_pin = pin
        m_meigi = meigi
    End Sub

    Public Function Login() As Integer Implements IClassKabucomE2.Login
        ' The value returned is ReturnCd as RunJob leaves it. It is not result, so callers of
        ' Login and callers of the order methods see different status fields.
        RunJob("Login", Function() LoginT(), True)
        Return ReturnCd
    End Function

    Public Sub Logout() Implements IClassKabucomE2.Logout
        ' Logout hands nothing back. Its outcome stays in the instance's status fields.
        RunJob("Logout", Function() logoutT(), True)
    End Sub

    Public Function OrderEntry(aCode As String, aMarket As String, aNum As Integer, a執行 As String, aValue As Double, a取引区分 As String,
                               a発動後指値 As Double, aトリガー対象 As String, aトリガー As Double, aトリガー方向 As String, a追跡指値基準 As String,
                               a時間指定 As String, a時間指定執行 As String, a時間指定指値 As Double, a取消時間 As Integer,
                               aUターン執行 As String, aUターン指値 As Double, aUターントリガー対象 As String, aUターントリガー As Double,
                               aUターントリガー方向 As String, aUターン発動後執行 As String, aUターン発動後指値 As Double, aUターン指値基準 As String,
                               aUターン追跡指値基準 As String, aUターン追跡指値方向 As String, aUターン追跡指値補正値 As Double,
                               a注文期限 As String, a口座 As String, ByRef OUT状態 As String) As Integer Implements IClassKabucomE2.OrderEntry
        ' All 28 arguments are passed by position, in the same order as the signature. Several of
        ' them share a type (String or Double), so reordering either list would still compile but
        ' would swap values. OUT状態 is not forwarded; it is filled afterwards from mess.
        RunJob("OrderEntry", Function() OrderEntryT(aCode, aMarket, aNum, a執行, aValue, a取引区分, a発動後指値, aトリガー対象, aトリガー,
                                                    aトリガー方向, a追跡指値基準, a時間指定, a時間指定執行, a時間指定指値, a取消時間,
                                                    aUターン執行, aUターン指値, aUターントリガー対象, aUターントリガー, aUターントリガー方向,
                                                    aUターン発動後執行, aUターン発動後指値, aUターン指値基準, aUターン追跡指値基準,
                                                    aUターン追跡指値方向, aUターン追跡指値補正値, a注文期限, a口座))
        ' OUT状態 is copied from mess and the return value from result only after RunJob returns.
        ' Both are instance fields that the job writes.
        OUT状態 = mess
        Return result
    End Function

    Public Function OrderExit(aCode As String, aMarket As String, aNum As Integer, a執行 As String, aValue As Double, a取引区分 As String,
                              a発動後指値 As Double, aトリガー対象 As String, aトリガー As Double, aトリガー方向 As String, a追跡指値基準 As String,
                              a時間指定 As String, a時間指定執行 As String, a時間指定指値 As Double, a取消時間 As Integer,
                              a注文期限 As String, ByRef OUT状態 As String) As Integer Implements IClassKabucomE2.OrderExit
        ' These are the first 15 OrderEntry arguments plus a注文期限, 16 in all. There are no U-turn
        ' or account arguments.
        RunJob("OrderExit", Function() OrderExitT(aCode, aMarket, aNum, a執行, aValue, a取引区分, a発動後指値, aトリガー対象, aトリガー,
                                                  aトリガー方向, a追跡指値基準, a時間指定, a時間指定執行, a時間指定指値, a取消時間, a注文期限))
        ' As in OrderEntry, status text reaches the caller only through mess, copied after the
        ' job.
        OUT状態 = mess
        Return result
    End Function

    ''' <summary>
    ''' The cancel worker leaves result at 0 and mess empty (or LoginT's "成功") once every list is
    ''' worked through; each failure sets result -2, or 0 with a message.
    ''' </summary>
    Public Function OrderAllCancel(aMode As Integer, ByRef OUT状態 As String) As Boolean Implements IClassKabucomE2.OrderAllCancel
        ' RunJob gets no third argument here, unlike Login and Logout.
        RunJob("OrderAllCancel", Function() OrderAllCancelT(aMode))
        OUT状態 = mess
        ' Success needs both conditions. For example, result 0 with mess "" gives True, and result
        ' 0 with mess "成功" gives True. Result 0 with mess "TimeOut(...)" gives False, because a
        ' timeout leaves result at 0 but sets a message. Any result of -2 gives False.
        Return result = 0 And (mess = "" Or mess = "成功")
    End Function

    Public Function GetPositionList(ByRef OUT状態 As String) As String Implements IClassKabucomE2.GetPositionList
        ' GetPositionListT is passed as a lambda, and RunJob decides how it runs.
        RunJob("GetPositionList", Function() GetPositionListT())
        ' The returned string carries no status of its own, so callers must read OUT状態 to tell an
        ' empty list from a failure.
        OUT状態 = mess
        Return Plist
    End Function

#Region "IClassKabucomE2: ClassBase の共通メンバー"
    ''' <summary>
    ''' Each member in this region is a Private explicit implementation of IClassKabucomE2 that
    ''' forwards to the ClassBase member of the same name. Because they are Private, they can be
    ''' reached only through an IClassKabucomE2 reference.
    ''' </summary>
    Private Sub I_ClrDebugPrint() Implements IClassKabucomE2.ClrDebugPrint
        ClrDebugPrint()
    End Sub
    Private Sub I_DebugPrint(mess As String) Implements IClassKabucomE2.DebugPrint
        ' Inside this wrapper the parameter mess shadows the instance field mess. The call passes
        ' the argument on and leaves the field untouched.
        DebugPrint(mess)
    End Sub
    Private Sub I_DebugPrint(mess As String, dummy As String) Implements IClassKabucomE2.DebugPrint
        ' The second argument is passed through unchanged. ClassBase decides what it means.
        DebugPrint(mess, dummy)
    End Sub
    Private Sub I_GetDebugPrint(ByRef result As String) Implements IClassKabucomE2.GetDebugPrint
        ' Here result is the ByRef parameter, not the instance field. Whatever the base assigns
        ' reaches the interface caller and does not change the job result.
        GetDebugPrint(result)
    End Sub
    Private Sub I_SetOptionSleep(ms As Integer) Implements IClassKabucomE2.SetOptionSleep
        ' Option setters only store values for ClassBase. They take effect on later jobs that read
        ' them, such as the m_option_sleep waits between page steps.
        SetOptionSleep(ms)
    End Sub
    Private Sub I_SetOptionMultiEdge(flag As Boolean) Implements IClassKabucomE2.SetOptionMultiEdge
        SetOptionMultiEdge(flag)
    End Sub
    Private Sub I_SetOptionIEView(flag As Boolean) Implements IClassKabucomE2.SetOptionIEView
        SetOptionIEView(flag)
    End Sub
    Private Sub I_SetOptionTimeout(ms As Integer) Implements IClassKabucomE2.SetOptionTimeout
        SetOptionTimeout(ms)
    End Sub
    Private Sub I_SetOptionslipnum(n As Integer) Implements IClassKabucomE2.SetOptionslipnum
        SetOptionslipnum(n)
    End Sub
    Private Sub I_SetOptionslipunit(unit As String) Implements IClassKabucomE2.SetOptionslipunit
        SetOptionslipunit(unit)
    End Sub
    Private Sub I_SetOptionslipShikkoukubun(kubun As String) Implements IClassKabucomE2.SetOptionslipShikkoukubun
        SetOptionslipShikkoukubun(kubun)
    End Sub
    Private Sub I_SetOptionTestmode(flag As Boolean) Implements IClassKabucomE2.SetOptionTestmode
        SetOptionTestmode(flag)
    End Sub
    Private Sub I_SetOptionKISEISOTI(flag As Boolean) Implements IClassKabucomE2.SetOptionKISEISOTI
        SetOptionKISEISOTI(flag)
    End Sub
    Private Sub I_SetOptionYORYOKUAbort(flag As Boolean) Implements IClassKabucomE2.SetOptionYORYOKUAbort
        SetOptionYORYOKUAbort(flag)
    End Sub
    Private Sub I_SetOptionMonexFurikae(furikae As String) Implements IClassKabucomE2.SetOptionMonexFurikae
        SetOptionMonexFurikae(furikae)
    End Sub
    Private Sub I_SetDownLoadFolder(Path As String) Implements IClassKabucomE2.SetDownLoadFolder
        SetDownLoadFolder(Path)
    End Sub
    Private Sub I_SetOptionSashinejidouchousei(flag As Boolean) Implements IClassKabucomE2.SetOptionSashinejidouchousei
        SetOptionSashinejidouchousei(flag)
    End Sub
    Private Sub I_SetAutoLogoutMode(mode As Integer) Implements IClassKabucomE2.SetAutoLogoutMode
        SetAutoLogoutMode(mode)
    End Sub
    Private Sub I_SetOptionDialogSkip(flag As Boolean) Implements IClassKabucomE2.SetOptionDialogSkip
        SetOptionDialogSkip(flag)
    End Sub
    Private Sub I_SetOptionNyousatsuRyoukin(flag As Boolean) Implements IClassKabucomE2.SetOptionNyousatsuRyoukin
        SetOptionNyousatsuRyoukin(flag)
    End Sub
    Private Sub I_SetOptionOrderVisualConfirm(flag As Boolean) Implements IClassKabucomE2.SetOptionOrderVisualConfirm
        SetOptionOrderVisualConfirm(flag)
    End Sub
    Private Sub I_Excelを手前に設定() Implements IClassKabucomE2.Excelを手前に設定
        Excelを手前に設定()
    End Sub
    Private Function I_Getmessage() As String Implements IClassKabucomE2.Getmessage
        ' Getmessage and last_message are separate ClassBase calls, forwarded as two distinct
        ' interface members.
        Return Getmessage()
    End Function
    Private Function I_last_message() As String Implements IClassKabucomE2.last_message
        Return last_message()
    End Function
    Private Function I_GetVersion() As String Implements IClassKabucomE2.GetVersion
        Return GetVersion()
    End Function
    Private Sub I_DebugMsgBox_PupupCtrl(popupdisable As Boolean) Implements IClassKabucomE2.DebugMsgBox_PupupCtrl
        DebugMsgBox_PupupCtrl(popupdisable)
    End Sub
    Private Sub I_DebugMsgBox_MailCtrl(mailenable As Boolean) Implements IClassKabucomE2.DebugMsgBox_MailCtrl
        DebugMsgBox_MailCtrl(mailenable)
    End Sub
    Private Sub I_SetResultURL(aURL As String) Implements IClassKabucomE2.SetResultURL
        SetResultURL(aURL)
    End Sub
    Private Sub I_Close() Implements IClassKabucomE2.Close
        ' Close forwards to the ClassBase Close and does no clean-up of its own here.
        Close()
    End Sub
#End Region

End Class
