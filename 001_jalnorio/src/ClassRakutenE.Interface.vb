Option Compare Text

''' <summary>
''' The members Excel calls through IClassRakutenE: the user info, the jobs (each runs its worker
''' through ClassBase.RunJob) and the shared members, which forward to ClassBase.
''' </summary>
Partial Public Class ClassRakutenE
    Inherits ClassBase
    Implements IClassRakutenE

    ''' <summary>
    ''' These credentials are Shared, so SetUserInfo's values apply to every instance of the class.
    ''' logoutT skips straight to its finish flag while m_userid or m_pass is empty, and
    ''' OrderAllCancelT passes all four to AssignForm before anything else.
    ''' </summary>
    Protected Shared m_userid As String = ""
    Protected Shared m_pass As String = ""
    ''' <summary>
    ''' OrderAllCancelT escapes m_pin and types it into the password field for each cancellation, so
    ''' a wrong PIN fails every cancellation.
    ''' </summary>
    Protected Shared m_pin As String = ""
    Protected Shared m_meigi As String = ""

    ' BV_SessionID of the signed-in session and the order list pages built from it (order_confirm).
    Protected Shared session_id As String = ""
    ''' <summary>
    ''' OrderAllCancelT navigates to m_Genbutsu_Url for the cash order page and to m_Shinyou_Url for
    ''' the margin order page. Both start empty.
    ''' </summary>
    Protected Shared m_Genbutsu_Url As String = ""
    Protected Shared m_Shinyou_Url As String = ""

    ' result set when the site shows an error message (Check_ErrorDisplay).
    Private Enum ResultMode
        ''' <summary>
        ''' Err is the only member, and its value is 0. So after Check_ErrorDisplay finds a message,
        ''' OrderEntry and OrderExit hand back 0 as their Integer result.
        ''' </summary>
        Err = 0
    End Enum

    ' 期間指定's 種類: 1 the order itself, 2 the set (返済) order.
    Private Enum Order_Shurui
        注文 = 1
        返済注文 = 2
    End Enum

    ''' <summary>
    ''' Only stores the values and does no checking. Empty strings are accepted and only matter
    ''' later, where logoutT tests the id and password.
    ''' </summary>
    Public Sub SetUserInfo(id As String, pass As String, pin As String, meigi As String) Implements IClassRakutenE.SetUserInfo
        m_userid = id
        m_pass = pass
        m_pin = pin
        m_meigi = meigi
    End Sub

    ''' <summary>
    ''' Returns ReturnCd as the job left it. OrderAllCancelT treats 8 (failure), 9 (timeout) and -1
    ''' (failed login) from LoginT as reasons to stop.
    ''' </summary>
    Public Function Login() As Integer Implements IClassRakutenE.Login
        RunJob("Login", Function() LoginT(), True)
        Return ReturnCd
    End Function

    ''' <summary>
    ''' logoutT marks completion through FinishSWL, not the FinishSW that OrderAllCancelT sets.
    ''' </summary>
    Public Sub Logout() Implements IClassRakutenE.Logout
        RunJob("Logout", Function() logoutT(), True)
    End Sub

    ''' <summary>
    ''' mess and result are class state, not values returned by the worker. They are copied only
    ''' after RunJob returns, so the caller gets what OrderEntryT last left in them.
    ''' </summary>
    Public Function OrderEntry(aCode As String, aMarket As String, aNum As Integer, a執行 As String, aValue As Double, a取引区分 As String, a逆指値発動後指値 As Double, a逆指通常逆指値 As Double, a逆指通常逆指方向 As String, a注文期限 As String, a口座 As String, a返済執行 As String, a返済Value As Double, a返済注文期限 As String, aSOR As Boolean, ByRef OUT状態 As String) As Integer Implements IClassRakutenE.OrderEntry
        RunJob("OrderEntry", Function() OrderEntryT(aCode, aMarket, aNum, a執行, aValue, a取引区分, a逆指値発動後指値, a逆指通常逆指値, a逆指通常逆指方向, a注文期限, a口座, a返済執行, a返済Value, a返済注文期限, aSOR))
        OUT状態 = mess
        Return result
    End Function

    ''' <summary>
    ''' Works like OrderEntry but without the 返済 parameters. OUT状態 and the return value are again
    ''' copied from mess and result once the job has run.
    ''' </summary>
    Public Function OrderExit(aCode As String, aMarket As String, aNum As Integer, a執行 As String, aValue As Double, a取引区分 As String, a逆指値発動後指値 As Double, a逆指通常逆指値 As Double, a逆指通常逆指方向 As String, a注文期限 As String, a口座 As String, aSOR As Boolean, ByRef OUT状態 As String) As Integer Implements IClassRakutenE.OrderExit
        RunJob("OrderExit", Function() OrderExitT(aCode, aMarket, aNum, a執行, aValue, a取引区分, a逆指値発動後指値, a逆指通常逆指値, a逆指通常逆指方向, a注文期限, a口座, aSOR))
        OUT状態 = mess
        Return result
    End Function

    ''' <summary>
    ''' OrderAllCancelT sets no result: every failure leaves its text in mess, while success leaves
    ''' mess empty or at the login's "成功".
    ''' </summary>
    Public Function OrderAllCancel(aMode As Integer, ByRef OUT状態 As String) As Boolean Implements IClassRakutenE.OrderAllCancel
        RunJob("OrderAllCancel", Function() OrderAllCancelT(aMode))
        OUT状態 = mess
        ' For example, mess "" gives True, while "失敗(バッチ処理中)" or "TimeOut(信用注文訂正・取消画面表示)" gives
        ' False.
        Return mess = "" OrElse mess = "成功"
    End Function

    ''' <summary>
    ''' The list is read from Plist after the job, and any status text comes back in OUT状態 through
    ''' mess.
    ''' </summary>
    Public Function GetPositionList(ByRef OUT状態 As String) As String Implements IClassRakutenE.GetPositionList
        RunJob("GetPositionList", Function() GetPositionListT())
        OUT状態 = mess
        Return Plist
    End Function

#Region "IClassRakutenE: ClassBase の共通メンバー"
    ''' <summary>
    ''' Each wrapper below is Private, so it can be reached only through IClassRakutenE. Each one
    ''' passes its arguments unchanged to the ClassBase member of the same name.
    ''' </summary>
    Private Sub I_ClrDebugPrint() Implements IClassRakutenE.ClrDebugPrint
        ClrDebugPrint()
    End Sub
    Private Sub I_DebugPrint(mess As String) Implements IClassRakutenE.DebugPrint
        DebugPrint(mess)
    End Sub
    ''' <summary>
    ''' The two-argument form is the one the workers call, with "Log.txt" as the second argument.
    ''' </summary>
    Private Sub I_DebugPrint(mess As String, dummy As String) Implements IClassRakutenE.DebugPrint
        DebugPrint(mess, dummy)
    End Sub
    ''' <summary>
    ''' result is passed ByRef, so the text GetDebugPrint writes reaches the interface caller.
    ''' </summary>
    Private Sub I_GetDebugPrint(ByRef result As String) Implements IClassRakutenE.GetDebugPrint
        GetDebugPrint(result)
    End Sub
    Private Sub I_SetOptionSleep(ms As Integer) Implements IClassRakutenE.SetOptionSleep
        SetOptionSleep(ms)
    End Sub
    Private Sub I_SetOptionMultiEdge(flag As Boolean) Implements IClassRakutenE.SetOptionMultiEdge
        SetOptionMultiEdge(flag)
    End Sub
    Private Sub I_SetOptionIEView(flag As Boolean) Implements IClassRakutenE.SetOptionIEView
        SetOptionIEView(flag)
    End Sub
    Private Sub I_SetOptionTimeout(ms As Integer) Implements IClassRakutenE.SetOptionTimeout
        SetOptionTimeout(ms)
    End Sub
    Private Sub I_SetOptionslipnum(n As Integer) Implements IClassRakutenE.SetOptionslipnum
        SetOptionslipnum(n)
    End Sub
    Private Sub I_SetOptionslipunit(unit As String) Implements IClassRakutenE.SetOptionslipunit
        SetOptionslipunit(unit)
    End Sub
    Private Sub I_SetOptionslipShikkoukubun(kubun As String) Implements IClassRakutenE.SetOptionslipShikkoukubun
        SetOptionslipShikkoukubun(kubun)
    End Sub
    Private Sub I_SetOptionTestmode(flag As Boolean) Implements IClassRakutenE.SetOptionTestmode
        SetOptionTestmode(flag)
    End Sub
    Private Sub I_SetOptionKISEISOTI(flag As Boolean) Implements IClassRakutenE.SetOptionKISEISOTI
        SetOptionKISEISOTI(flag)
    End Sub
    Private Sub I_SetOptionYORYOKUAbort(flag As Boolean) Implements IClassRakutenE.SetOptionYORYOKUAbort
        SetOptionYORYOKUAbort(flag)
    End Sub
    Private Sub I_SetOptionMonexFurikae(furikae As String) Implements IClassRakutenE.SetOptionMonexFurikae
        SetOptionMonexFurikae(furikae)
    End Sub
    Private Sub I_SetDownLoadFolder(Path As String) Implements IClassRakutenE.SetDownLoadFolder
        SetDownLoadFolder(Path)
    End Sub
    Private Sub I_SetOptionSashinejidouchousei(flag As Boolean) Implements IClassRakutenE.SetOptionSashinejidouchousei
        SetOptionSashinejidouchousei(flag)
    End Sub
    Private Sub I_SetAutoLogoutMode(mode As Integer) Implements IClassRakutenE.SetAutoLogoutMode
        SetAutoLogoutMode(mode)
    End Sub
    Private Sub I_SetOptionDialogSkip(flag As Boolean) Implements IClassRakutenE.SetOptionDialogSkip
        SetOptionDialogSkip(flag)
    End Sub
    Private Sub I_SetOptionNyousatsuRyoukin(flag As Boolean) Implements IClassRakutenE.SetOptionNyousatsuRyoukin
        SetOptionNyousatsuRyoukin(flag)
    End Sub
    Private Sub I_SetOptionOrderVisualConfirm(flag As Boolean) Implements IClassRakutenE.SetOptionOrderVisualConfirm
        SetOptionOrderVisualConfirm(flag)
    End Sub
    Private Sub I_Excelを手前に設定() Implements IClassRakutenE.Excelを手前に設定
        Excelを手前に設定()
    End Sub
    Private Function I_Getmessage() As String Implements IClassRakutenE.Getmessage
        Return Getmessage()
    End Function
    Private Function I_last_message() As String Implements IClassRakutenE.last_message
        Return last_message()
    End Function
    ''' <summary>
    ''' Returns ClassBase's value as it is.
    ''' </summary>
    Private Function I_GetVersion() As String Implements IClassRakutenE.GetVersion
        Return GetVersion()
    End Function
    Private Sub I_DebugMsgBox_PupupCtrl(popupdisable As Boolean) Implements IClassRakutenE.DebugMsgBox_PupupCtrl
        DebugMsgBox_PupupCtrl(popupdisable)
    End Sub
    Private Sub I_DebugMsgBox_MailCtrl(mailenable As Boolean) Implements IClassRakutenE.DebugMsgBox_MailCtrl
        DebugMsgBox_MailCtrl(mailenable)
    End Sub
    Private Sub I_SetResultURL(aURL As String) Implements IClassRakutenE.SetResultURL
        SetResultURL(aURL)
    End Sub
    ''' <summary>
    ''' Forwards to ClassBase.Close with no extra cleanup of the shared credentials or URLs.
    ''' </summary>
    Private Sub I_Close() Implements IClassRakutenE.Close
        Close()
    End Sub
#End Region

End Class
