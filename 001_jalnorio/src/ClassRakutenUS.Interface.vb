Option Compare Text

''' <summary>
''' The members Excel calls through IClassRakutenUS: the user info, the jobs (each runs its worker
''' through ClassBase.RunJob) and the shared members, which forward to ClassBase.
''' </summary>
Partial Public Class ClassRakutenUS
    Inherits ClassBase
    Implements IClassRakutenUS

    ' The footer text EdgeComplete waits for (the same site as ClassRakuten).
    Private Const 確認文 As String = "商号等"

    ''' <summary>
    ''' These credentials are Shared, so every instance of the class reads the same values. logoutT
    ''' skips its work when m_userid or m_pass is empty, m_meigi goes to AssignForm, and
    ''' OrderAllCancelT types m_pin into the password field.
    ''' </summary>
    Protected Shared m_userid As String = ""
    Protected Shared m_pass As String = ""
    Protected Shared m_pin As String = ""
    Protected Shared m_meigi As String = ""

    ' BV_SessionID of the signed-in session and the order list pages built from it (order_confirm).
    Protected Shared session_id As String = ""
    ''' <summary>
    ''' Both stay empty until order_confirm runs. Genbutsu holds the ord_jp_stk_req_lst page and
    ''' Shinyou holds the ord_jp_mgn_req_lst page, each carrying the current session_id.
    ''' </summary>
    Protected Shared m_Genbutsu_Url As String = ""
    Protected Shared m_Shinyou_Url As String = ""

    ''' <summary>
    ''' The fields are Shared, so calling this on any instance replaces the credentials for all
    ''' instances. Call it before Logout or any job, or logoutT finds the user id empty and only
    ''' sets FinishSWL.
    ''' </summary>
    Public Sub SetUserInfo(id As String, pass As String, pin As String, meigi As String) Implements IClassRakutenUS.SetUserInfo
        m_userid = id
        m_pass = pass
        m_pin = pin
        m_meigi = meigi
    End Sub

    ''' <summary>
    ''' Login and Logout pass True as RunJob's third argument, while the order and list jobs leave
    ''' it out. The return value is ReturnCd, read after RunJob returns, so it is whatever LoginT
    ''' last left there.
    ''' </summary>
    Public Function Login() As Integer Implements IClassRakutenUS.Login
        RunJob("Login", Function() LoginT(), True)
        Return ReturnCd
    End Function

    ''' <summary>
    ''' Logout returns nothing to the caller. logoutT signals completion through FinishSWL rather
    ''' than FinishSW.
    ''' </summary>
    Public Sub Logout() Implements IClassRakutenUS.Logout
        RunJob("Logout", Function() logoutT(), True)
    End Sub

    ''' <summary>
    ''' Both outputs are read from shared state after RunJob returns. The status text comes from
    ''' mess and the return code from result, so they reflect the last values OrderEntryT wrote.
    ''' </summary>
    Public Function OrderEntry(aTicker As String, aNum As Integer, a執行 As String, aValue As Double, a取引区分 As String, a逆指値発動後執行 As String, a逆指値発動後指値 As Double, a注文期限 As String, a預かり区分 As String, a決済方法 As String, ByRef OUT状態 As String) As Integer Implements IClassRakutenUS.OrderEntry
        RunJob("OrderEntry", Function() OrderEntryT(aTicker, aNum, a執行, aValue, a取引区分, a逆指値発動後執行, a逆指値発動後指値, a注文期限, a預かり区分, a決済方法))
        OUT状態 = mess
        Return result
    End Function

    ''' <summary>
    ''' This works the same way as OrderEntry but runs OrderExitT with the same ten arguments.
    ''' </summary>
    Public Function OrderExit(aTicker As String, aNum As Integer, a執行 As String, aValue As Double, a取引区分 As String, a逆指値発動後執行 As String, a逆指値発動後指値 As Double, a注文期限 As String, a預かり区分 As String, a決済方法 As String, ByRef OUT状態 As String) As Integer Implements IClassRakutenUS.OrderExit
        RunJob("OrderExit", Function() OrderExitT(aTicker, aNum, a執行, aValue, a取引区分, a逆指値発動後執行, a逆指値発動後指値, a注文期限, a預かり区分, a決済方法))
        OUT状態 = mess
        Return result
    End Function

    ''' <summary>
    ''' OrderAllCancelT starts mess at "成功" and replaces it on every failure.
    ''' </summary>
    Public Function OrderAllCancel(aMode As Integer, ByRef OUT状態 As String) As Boolean Implements IClassRakutenUS.OrderAllCancel
        ' aMode is passed through unchanged. With 0, 1 or 2 it selects the A, S or M order-type
        ' option before the 取消 buttons are collected.
        RunJob("OrderAllCancel", Function() OrderAllCancelT(aMode))
        OUT状態 = mess
        Return mess = "成功"
    End Function

    ''' <summary>
    ''' Plist is returned as the job left it, while mess is reported separately through OUT状態.
    ''' </summary>
    Public Function GetPositionList(ByRef OUT状態 As String) As String Implements IClassRakutenUS.GetPositionList
        RunJob("GetPositionList", Function() GetPositionListT())
        OUT状態 = mess
        Return Plist
    End Function

    ''' <summary>
    ''' One line of a cell's text as GetTableCells leaves it (a &lt;br&gt; is a line break): the
    ''' index-th non-empty line from 0, trimmed, or "" past the last.
    ''' </summary>
    Private Shared Function GetItem(cellText As String, index As Integer) As String
        ' The text is split on vbLf only, then each piece is trimmed and empty pieces are dropped.
        ' For example, " A " & vbLf & vbLf & "B" gives {"A", "B"}, so index 1 returns "B" and
        ' index 2 returns "". index must be 0 or more, because a negative value passes the check
        ' and then fails on the array access.
        Dim items = Split(cellText, vbLf).Select(Function(s) Trim(s)).Where(Function(s) s <> "").ToArray()
        If index < items.Length Then Return items(index)
        Return ""
    End Function

#Region "IClassRakutenUS: ClassBase の共通メンバー"
    ''' <summary>
    ''' Each wrapper below is Private, so outside code can reach it only through IClassRakutenUS.
    ''' Each one forwards its arguments unchanged to the ClassBase member of the same name and
    ''' returns that member's result where there is one.
    ''' </summary>
    Private Sub I_ClrDebugPrint() Implements IClassRakutenUS.ClrDebugPrint
        ClrDebugPrint()
    End Sub
    Private Sub I_DebugPrint(mess As String) Implements IClassRakutenUS.DebugPrint
        DebugPrint(mess)
    End Sub
    ''' <summary>
    ''' This is the two-argument overload. The code here calls DebugPrint with "Log.txt" as the
    ''' second argument.
    ''' </summary>
    Private Sub I_DebugPrint(mess As String, dummy As String) Implements IClassRakutenUS.DebugPrint
        DebugPrint(mess, dummy)
    End Sub
    Private Sub I_GetDebugPrint(ByRef result As String) Implements IClassRakutenUS.GetDebugPrint
        GetDebugPrint(result)
    End Sub
    Private Sub I_SetOptionSleep(ms As Integer) Implements IClassRakutenUS.SetOptionSleep
        SetOptionSleep(ms)
    End Sub
    Private Sub I_SetOptionMultiEdge(flag As Boolean) Implements IClassRakutenUS.SetOptionMultiEdge
        SetOptionMultiEdge(flag)
    End Sub
    Private Sub I_SetOptionIEView(flag As Boolean) Implements IClassRakutenUS.SetOptionIEView
        SetOptionIEView(flag)
    End Sub
    Private Sub I_SetOptionTimeout(ms As Integer) Implements IClassRakutenUS.SetOptionTimeout
        SetOptionTimeout(ms)
    End Sub
    Private Sub I_SetOptionslipnum(n As Integer) Implements IClassRakutenUS.SetOptionslipnum
        SetOptionslipnum(n)
    End Sub
    Private Sub I_SetOptionslipunit(unit As String) Implements IClassRakutenUS.SetOptionslipunit
        SetOptionslipunit(unit)
    End Sub
    Private Sub I_SetOptionslipShikkoukubun(kubun As String) Implements IClassRakutenUS.SetOptionslipShikkoukubun
        SetOptionslipShikkoukubun(kubun)
    End Sub
    Private Sub I_SetOptionTestmode(flag As Boolean) Implements IClassRakutenUS.SetOptionTestmode
        SetOptionTestmode(flag)
    End Sub
    Private Sub I_SetOptionKISEISOTI(flag As Boolean) Implements IClassRakutenUS.SetOptionKISEISOTI
        SetOptionKISEISOTI(flag)
    End Sub
    Private Sub I_SetOptionYORYOKUAbort(flag As Boolean) Implements IClassRakutenUS.SetOptionYORYOKUAbort
        SetOptionYORYOKUAbort(flag)
    End Sub
    Private Sub I_SetOptionMonexFurikae(furikae As String) Implements IClassRakutenUS.SetOptionMonexFurikae
        SetOptionMonexFurikae(furikae)
    End Sub
    Private Sub I_SetDownLoadFolder(Path As String) Implements IClassRakutenUS.SetDownLoadFolder
        SetDownLoadFolder(Path)
    End Sub
    Private Sub I_SetOptionSashinejidouchousei(flag As Boolean) Implements IClassRakutenUS.SetOptionSashinejidouchousei
        SetOptionSashinejidouchousei(flag)
    End Sub
    Private Sub I_SetAutoLogoutMode(mode As Integer) Implements IClassRakutenUS.SetAutoLogoutMode
        SetAutoLogoutMode(mode)
    End Sub
    Private Sub I_SetOptionDialogSkip(flag As Boolean) Implements IClassRakutenUS.SetOptionDialogSkip
        SetOptionDialogSkip(flag)
    End Sub
    Private Sub I_SetOptionNyousatsuRyoukin(flag As Boolean) Implements IClassRakutenUS.SetOptionNyousatsuRyoukin
        SetOptionNyousatsuRyoukin(flag)
    End Sub
    Private Sub I_SetOptionOrderVisualConfirm(flag As Boolean) Implements IClassRakutenUS.SetOptionOrderVisualConfirm
        SetOptionOrderVisualConfirm(flag)
    End Sub
    ''' <summary>
    ''' This forwards to ClassBase with no arguments and returns nothing.
    ''' </summary>
    Private Sub I_Excelを手前に設定() Implements IClassRakutenUS.Excelを手前に設定
        Excelを手前に設定()
    End Sub
    Private Function I_Getmessage() As String Implements IClassRakutenUS.Getmessage
        Return Getmessage()
    End Function
    Private Function I_last_message() As String Implements IClassRakutenUS.last_message
        Return last_message()
    End Function
    Private Function I_GetVersion() As String Implements IClassRakutenUS.GetVersion
        Return GetVersion()
    End Function
    Private Sub I_DebugMsgBox_PupupCtrl(popupdisable As Boolean) Implements IClassRakutenUS.DebugMsgBox_PupupCtrl
        DebugMsgBox_PupupCtrl(popupdisable)
    End Sub
    Private Sub I_DebugMsgBox_MailCtrl(mailenable As Boolean) Implements IClassRakutenUS.DebugMsgBox_MailCtrl
        DebugMsgBox_MailCtrl(mailenable)
    End Sub
    Private Sub I_SetResultURL(aURL As String) Implements IClassRakutenUS.SetResultURL
        SetResultURL(aURL)
    End Sub
    ''' <summary>
    ''' Close goes only to ClassBase.Close. The form closing and the Accounts cleanup happen in
    ''' logoutT, not here.
    ''' </summary>
    Private Sub I_Close() Implements IClassRakutenUS.Close
        Close()
    End Sub
#End Region

End Class
