''' <summary>
''' Declares a COM-visible contract for one broker-automation client: setting credentials, login and
''' logout, order entry and exit, bulk cancel, a position listing, a debug-text buffer, option
''' setters, message and version queries, and Close. Several members return a value and also pass a
''' status string back through a ByRef OUT状態 argument. Because this is exposed as a dual COM
''' interface, the order of members sets the layout that early-bound clients bind to, so new members
''' belong at the end.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
Public Interface IClassGmoE

    Function Login() As Integer
    Sub Logout()
    Sub SetUserInfo(ByVal id As String, ByVal pass As String, ByVal pin As String, ByVal meigi As String)

    ''' <summary>
    ''' OrderEntry takes a口座 as its last value argument before OUT状態, but OrderExit has the same
    ''' list without it, so the two calls are not interchangeable by position.
    ''' </summary>
    Function OrderEntry(ByVal aCode As String, _
                        ByVal aMarket As String, _
                        ByVal aNum As Integer, _
                        ByVal a執行 As String, _
                        ByVal aValue As Double, _
                        ByVal a取引区分 As String, _
                        ByVal a逆指値発動後指値 As Double, _
                        ByVal a注文期限 As String, _
                        ByVal a口座 As String, _
                    ByRef OUT状態 As String _
                        ) As Integer

    Function OrderExit(ByVal aCode As String, _
                        ByVal aMarket As String, _
                        ByVal aNum As Integer, _
                        ByVal a執行 As String, _
                        ByVal aValue As Double, _
                        ByVal a取引区分 As String, _
                        ByVal a逆指値発動後指値 As Double, _
                        ByVal a注文期限 As String, _
                    ByRef OUT状態 As String _
                        ) As Integer

    Function OrderAllCancel(ByVal aMode As Integer, ByRef OUT状態 As String) As Boolean

    Function GetPositionList(ByRef OUT状態 As String) As String

    Sub ClrDebugPrint()
    Sub DebugPrint(ByVal mess As String)
    ''' <summary>
    ''' COM has no overloading, so interop exports this second DebugPrint under a decorated name
    ''' such as DebugPrint_2; the dummy argument only tells the two signatures apart.
    ''' </summary>
    Sub DebugPrint(ByVal mess As String, ByVal dummy As String)
    Sub GetDebugPrint(ByRef result As String)

    Sub SetOptionSleep(ByVal ms As Integer)
    Sub SetOptionMultiEdge(ByVal flag As Boolean)
    Sub SetOptionIEView(ByVal flag As Boolean)
    Sub SetOptionTimeout(ByVal ms As Integer)
    Sub SetOptionslipnum(ByVal n As Integer)
    Sub SetOptionslipunit(ByVal unit As String)
    Sub SetOptionslipShikkoukubun(ByVal kubun As String)
    Sub SetOptionTestmode(ByVal flag As Boolean)
    Sub SetOptionKISEISOTI(ByVal flag As Boolean)
    Sub SetOptionYORYOKUAbort(ByVal flag As Boolean)
    Sub SetOptionMonexFurikae(ByVal furikae As String)
    Sub SetDownLoadFolder(ByVal Path As String)
    Sub SetOptionSashinejidouchousei(ByVal flag As Boolean)
    Sub SetAutoLogoutMode(ByVal mode As Integer)
    Sub SetOptionDialogSkip(ByVal flag As Boolean)
    Sub SetOptionNyousatsuRyoukin(ByVal flag As Boolean)
    Sub SetOptionOrderVisualConfirm(ByVal flag As Boolean)

    Sub Excelを手前に設定()
    Function Getmessage() As String
    Function last_message() As String

    Function GetVersion() As String

    Sub DebugMsgBox_PupupCtrl(ByVal popupdisable As Boolean)
    Sub DebugMsgBox_MailCtrl(ByVal mailenable As Boolean)
    Sub SetResultURL(ByVal aURL As String)

    Sub Close()

End Interface
