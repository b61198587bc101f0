Option Compare Text

''' <summary>
''' The members Excel calls through IClassOkasanE: the user info, the jobs (each runs its worker
''' through ClassBase.RunJob) and the shared members, which forward to ClassBase.
''' </summary>
Partial Public Class ClassOkasanE
    Inherits ClassBase
    Implements IClassOkasanE

    ''' <summary>
    ''' These credentials are Shared, so one SetUserInfo call applies to every ClassOkasanE
    ''' instance, and a later call overwrites them for all instances.
    ''' </summary>
    Protected Shared m_userid As String = ""
    Protected Shared m_pass As String = ""
    Protected Shared m_pin As String = ""
    Protected Shared m_meigi As String = ""

    ' The order list pages found at login or order time.
    Protected Shared m_Genbutsu_Url As String = ""
    Protected Shared m_Shinyou_Url As String = ""

    ''' <summary>
    ''' The four values are stored as given, with no checks, so empty strings are kept as they are.
    ''' </summary>
    Public Sub SetUserInfo(id As String, pass As String, pin As String, meigi As String) Implements IClassOkasanE.SetUserInfo
        m_userid = id
        m_pass = pass
        m_pin = pin
        m_meigi = meigi
    End Sub

    ''' <summary>
    ''' Login returns ReturnCd as the worker left it, while the order methods return result instead.
    ''' Login and Logout pass True as RunJob's third argument, and the order and list jobs leave it
    ''' out.
    ''' </summary>
    Public Function Login() As Integer Implements IClassOkasanE.Login
        RunJob("Login", Function() LoginT(), True)
        Return ReturnCd
    End Function

    ''' <summary>
    ''' Logout returns nothing, so the worker's outcome can be read only from the shared state that
    ''' it leaves behind.
    ''' </summary>
    Public Sub Logout() Implements IClassOkasanE.Logout
        RunJob("Logout", Function() logoutT(), True)
    End Sub

    ''' <summary>
    ''' mess and result are read only after RunJob returns, so the out text and return value are
    ''' whatever OrderEntryT last set. Only this entry path takes the a口座 argument.
    ''' </summary>
    Public Function OrderEntry(aCode As String, aMarket As String, aNum As Integer, a執行 As String, aValue As Double, a取引区分 As String, a逆指値発動後指値 As Double, a注文期限 As String, a口座 As String, ByRef OUT状態 As String) As Integer Implements IClassOkasanE.OrderEntry
        RunJob("OrderEntry", Function() OrderEntryT(aCode, aMarket, aNum, a執行, aValue, a取引区分, a逆指値発動後指値, a注文期限, a口座))
        OUT状態 = mess
        Return result
    End Function

    ''' <summary>
    ''' This follows the same pattern as OrderExit: the shared mess becomes OUT状態 and the shared
    ''' result becomes the return value. Unlike OrderEntry, there is no account argument.
    ''' </summary>
    Public Function OrderExit(aCode As String, aMarket As String, aNum As Integer, a執行 As String, aValue As Double, a取引区分 As String, a逆指値発動後指値 As Double, a注文期限 As String, ByRef OUT状態 As String) As Integer Implements IClassOkasanE.OrderExit
        RunJob("OrderExit", Function() OrderExitT(aCode, aMarket, aNum, a執行, aValue, a取引区分, a逆指値発動後指値, a注文期限))
        OUT状態 = mess
        Return result
    End Function

    ''' <summary>
    ''' Every failure of OrderAllCancelT leaves its text in mess, while success leaves mess empty or
    ''' at "成功".
    ''' </summary>
    Public Function OrderAllCancel(aMode As Integer, ByRef OUT状態 As String) As Boolean Implements IClassOkasanE.OrderAllCancel
        RunJob("OrderAllCancel", Function() OrderAllCancelT(aMode))
        OUT状態 = mess
        ' Under Option Compare Text these = tests compare as text rather than binary. For example,
        ' mess "成功" gives True, and any failure text gives False.
        Return mess = "" OrElse mess = "成功"
    End Function

    ''' <summary>
    ''' Plist is returned as the worker left it, so an early exit from GetPositionListT yields
    ''' whatever rows were built before the exit. The status text comes separately through OUT状態.
    ''' </summary>
    Public Function GetPositionList(ByRef OUT状態 As String) As String Implements IClassOkasanE.GetPositionList
        RunJob("GetPositionList", Function() GetPositionListT())
        OUT状態 = mess
        Return Plist
    End Function

#Region "IClassOkasanE: ClassBase の共通メンバー"
    ''' <summary>
    ''' Each I_ member forwards to the ClassBase member with the same name. Because they are
    ''' Private, they can be reached only through an IClassOkasanE reference.
    ''' </summary>
    Private Sub I_ClrDebugPrint() Implements IClassOkasanE.ClrDebugPrint
        ClrDebugPrint()
    End Sub
    Private Sub I_DebugPrint(mess As String) Implements IClassOkasanE.DebugPrint
        DebugPrint(mess)
    End Sub
    ''' <summary>
    ''' These two overloads map the interface's two DebugPrint signatures onto ClassBase, and the
    ''' second argument is passed through unchanged.
    ''' </summary>
    Private Sub I_DebugPrint(mess As String, dummy As String) Implements IClassOkasanE.DebugPrint
        DebugPrint(mess, dummy)
    End Sub
    ''' <summary>
    ''' result is ByRef here and in the ClassBase call, so the caller's variable receives whatever
    ''' GetDebugPrint writes into it.
    ''' </summary>
    Private Sub I_GetDebugPrint(ByRef result As String) Implements IClassOkasanE.GetDebugPrint
        GetDebugPrint(result)
    End Sub
    Private Sub I_SetOptionSleep(ms As Integer) Implements IClassOkasanE.SetOptionSleep
        SetOptionSleep(ms)
    End Sub
    Private Sub I_SetOptionMultiEdge(flag As Boolean) Implements IClassOkasanE.SetOptionMultiEdge
        SetOptionMultiEdge(flag)
    End Sub
    Private Sub I_SetOptionIEView(flag As Boolean) Implements IClassOkasanE.SetOptionIEView
        SetOptionIEView(flag)
    End Sub
    Private Sub I_SetOptionTimeout(ms As Integer) Implements IClassOkasanE.SetOptionTimeout
        SetOptionTimeout(ms)
    End Sub
    Private Sub I_SetOptionslipnum(n As Integer) Implements IClassOkasanE.SetOptionslipnum
        SetOptionslipnum(n)
    End Sub
    Private Sub I_SetOptionslipunit(unit As String) Implements IClassOkasanE.SetOptionslipunit
        SetOptionslipunit(unit)
    End Sub
    Private Sub I_SetOptionslipShikkoukubun(kubun As String) Implements IClassOkasanE.SetOptionslipShikkoukubun
        SetOptionslipShikkoukubun(kubun)
    End Sub
    Private Sub I_SetOptionTestmode(flag As Boolean) Implements IClassOkasanE.SetOptionTestmode
        SetOptionTestmode(flag)
    End Sub
    Private Sub I_SetOptionKISEISOTI(flag As Boolean) Implements IClassOkasanE.SetOptionKISEISOTI
        SetOptionKISEISOTI(flag)
    End Sub
    Private Sub I_SetOptionYORYOKUAbort(flag As Boolean) Implements IClassOkasanE.SetOptionYORYOKUAbort
        SetOptionYORYOKUAbort(flag)
    End Sub
    ''' <summary>
    ''' The setters below pass their argument straight through, so any range or value rules are
    ''' applied only in ClassBase.
    ''' </summary>
    Private Sub I_SetOptionMonexFurikae(furikae As String) Implements IClassOkasanE.SetOptionMonexFurikae
        SetOptionMonexFurikae(furikae)
    End Sub
    Private Sub I_SetDownLoadFolder(Path As String) Implements IClassOkasanE.SetDownLoadFolder
        SetDownLoadFolder(Path)
    End Sub
    Private Sub I_SetOptionSashinejidouchousei(flag As Boolean) Implements IClassOkasanE.SetOptionSashinejidouchousei
        SetOptionSashinejidouchousei(flag)
    End Sub
    Private Sub I_SetAutoLogoutMode(mode As Integer) Implements IClassOkasanE.SetAutoLogoutMode
        SetAutoLogoutMode(mode)
    End Sub
    Private Sub I_SetOptionDialogSkip(flag As Boolean) Implements IClassOkasanE.SetOptionDialogSkip
        SetOptionDialogSkip(flag)
    End Sub
    Private Sub I_SetOptionNyousatsuRyoukin(flag As Boolean) Implements IClassOkasanE.SetOptionNyousatsuRyoukin
        SetOptionNyousatsuRyoukin(flag)
    End Sub
    Private Sub I_SetOptionOrderVisualConfirm(flag As Boolean) Implements IClassOkasanE.SetOptionOrderVisualConfirm
        SetOptionOrderVisualConfirm(flag)
    End Sub
    Private Sub I_Excelを手前に設定() Implements IClassOkasanE.Excelを手前に設定
        Excelを手前に設定()
    End Sub
    ''' <summary>
    ''' Getmessage and last_message are separate ClassBase calls, and each returns its own value
    ''' without change.
    ''' </summary>
    Private Function I_Getmessage() As String Implements IClassOkasanE.Getmessage
        Return Getmessage()
    End Function
    Private Function I_last_message() As String Implements IClassOkasanE.last_message
        Return last_message()
    End Function
    Private Function I_GetVersion() As String Implements IClassOkasanE.GetVersion
        Return GetVersion()
    End Function
    ''' <summary>
    ''' The flag is forwarded unchanged.
    ''' </summary>
    Private Sub I_DebugMsgBox_PupupCtrl(popupdisable As Boolean) Implements IClassOkasanE.DebugMsgBox_PupupCtrl
        DebugMsgBox_PupupCtrl(popupdisable)
    End Sub
    Private Sub I_DebugMsgBox_MailCtrl(mailenable As Boolean) Implements IClassOkasanE.DebugMsgBox_MailCtrl
        DebugMsgBox_MailCtrl(mailenable)
    End Sub
    ''' <summary>
    ''' aURL is forwarded to SetResultURL without any change.
    ''' </summary>
    Private Sub I_SetResultURL(aURL As String) Implements IClassOkasanE.SetResultURL
        SetResultURL(aURL)
    End Sub
    ''' <summary>
    ''' Close is exposed only through the interface and forwards to ClassBase.Close with no work of
    ''' its own.
    ''' </summary>
    Private Sub I_Close() Implements IClassOkasanE.Close
        Close()
    End Sub
#End Region

End Class
