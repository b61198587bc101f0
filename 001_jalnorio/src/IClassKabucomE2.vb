''' <summary>
''' Declares a COM-visible contract for a broker-automation client with the same login, cancel,
''' position, debug-buffer and option members as the other client interfaces. Its order calls carry
''' much longer argument lists for triggers, time-specified orders and the Uターン group. Status text
''' comes back through a ByRef OUT状態 argument next to each Integer, Boolean or String result. Member
''' order defines the dual-interface layout that early-bound COM callers compile against, so members
''' must not be reordered and new ones belong at the end.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
Public Interface IClassKabucomE2

    Function Login() As Integer
    Sub Logout()
    Sub SetUserInfo(ByVal id As String, ByVal pass As String, ByVal pin As String, ByVal meigi As String)

    ''' <summary>
    ''' Parameters sit in fixed positional groups: the base order values, then the trigger block
    ''' (aトリガー対象 to a追跡指値基準), then the time-specified block (a時間指定 to a取消時間), then the Uターン block,
    ''' then a注文期限, a口座 and OUT状態. COM callers pass these by position, so inserting or reordering
    ''' any of them breaks every caller.
    ''' </summary>
    Function OrderEntry(ByVal aCode As String, _
                        ByVal aMarket As String, _
                        ByVal aNum As Integer, _
                        ByVal a執行 As String, _
                        ByVal aValue As Double, _
                        ByVal a取引区分 As String, _
                        ByVal a発動後指値 As Double, _
                        ByVal aトリガー対象 As String, _
                        ByVal aトリガー As Double, _
                        ByVal aトリガー方向 As String, _
                        ByVal a追跡指値基準 As String, _
                        ByVal a時間指定 As String, _
                        ByVal a時間指定執行 As String, _
                        ByVal a時間指定指値 As Double, _
                        ByVal a取消時間 As Integer, _
                        ByVal aUターン執行 As String, _
                        ByVal aUターン指値 As Double, _
                        ByVal aUターントリガー対象 As String, _
                        ByVal aUターントリガー As Double, _
                        ByVal aUターントリガー方向 As String, _
                        ByVal aUターン発動後執行 As String, _
                        ByVal aUターン発動後指値 As Double, _
                        ByVal aUターン指値基準 As String, _
                        ByVal aUターン追跡指値基準 As String, _
                        ByVal aUターン追跡指値方向 As String, _
                        ByVal aUターン追跡指値補正値 As Double, _
                        ByVal a注文期限 As String, _
                        ByVal a口座 As String, _
                    ByRef OUT状態 As String _
                        ) As Integer

    ''' <summary>
    ''' OrderExit matches OrderEntry up to a取消時間 but has none of the Uターン parameters and no a口座, so
    ''' it ends with a注文期限 and then OUT状態.
    ''' </summary>
    Function OrderExit(ByVal aCode As String, _
                        ByVal aMarket As String, _
                        ByVal aNum As Integer, _
                        ByVal a執行 As String, _
                        ByVal aValue As Double, _
                        ByVal a取引区分 As String, _
                        ByVal a発動後指値 As Double, _
                        ByVal aトリガー対象 As String, _
                        ByVal aトリガー As Double, _
                        ByVal aトリガー方向 As String, _
                        ByVal a追跡指値基準 As String, _
                        ByVal a時間指定 As String, _
                        ByVal a時間指定執行 As String, _
                        ByVal a時間指定指値 As Double, _
                        ByVal a取消時間 As Integer, _
                        ByVal a注文期限 As String, _
                    ByRef OUT状態 As String _
                        ) As Integer

    Function OrderAllCancel(ByVal aMode As Integer, ByRef OUT状態 As String) As Boolean

    ''' <summary>
    ''' The list comes back as the String result, while OUT状態 carries a separate status to the
    ''' caller by reference.
    ''' </summary>
    Function GetPositionList(ByRef OUT状態 As String) As String

    Sub ClrDebugPrint()
    Sub DebugPrint(ByVal mess As String)
    ''' <summary>
    ''' COM has no overloading, so interop exports this overload under a decorated name such as
    ''' DebugPrint_2; dummy only separates the signatures.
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
