''' <summary>
''' Declares a COM-visible contract for a broker-automation client. Entry and exit orders here share
''' one long signature that covers the account type, trigger and Uターン settings and an aSOR flag. The
''' remaining members match the sibling client interfaces: credentials and login, bulk cancel,
''' position listing, the debug-text buffer, option setters, message and version queries, and Close.
''' As a dual COM interface its member order is the binary layout that compiled clients depend on.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
Public Interface IClassMonexE

    Function Login() As Integer
    Sub Logout()
    Sub SetUserInfo(ByVal id As String, ByVal pass As String, ByVal pin As String, ByVal meigi As String)

    ''' <summary>
    ''' OrderEntry and OrderExit take identical parameter lists, so one caller-side argument builder
    ''' can feed either one. aUターンNum is a String, unlike the Integer aNum, and aSOR is the only
    ''' Boolean order input.
    ''' </summary>
    Function OrderEntry(ByVal aCode As String, _
                        ByVal aMarket As String, _
                        ByVal aNum As Integer, _
                        ByVal a執行 As String, _
                        ByVal aValue As Double, _
                        ByVal a取引区分 As String, _
                        ByVal a口座種類 As String, _
                        ByVal a発動後指値 As Double, _
                        ByVal aトリガー対象 As String, _
                        ByVal aトリガー指標 As String, _
                        ByVal aトリガー As Double, _
                        ByVal aUターンNum As String, _
                        ByVal aUターン執行 As String, _
                        ByVal aUターン指値 As Double, _
                        ByVal aUターントリガー執行 As String, _
                        ByVal aUターントリガー As Double, _
                        ByVal aUターン発動後執行 As String, _
                        ByVal aUターン発動後指値 As Double, _
                        ByVal a注文期限 As String, _
                        ByVal aSOR As Boolean, _
                    ByRef out状態 As String _
                        ) As Integer

    ''' <summary>
    ''' This has the same signature as OrderEntry, so at this interface only the method chosen tells
    ''' an exit apart from an entry.
    ''' </summary>
    Function OrderExit(ByVal aCode As String, _
                        ByVal aMarket As String, _
                        ByVal aNum As Integer, _
                        ByVal a執行 As String, _
                        ByVal aValue As Double, _
                        ByVal a取引区分 As String, _
                        ByVal a口座種類 As String, _
                        ByVal a発動後指値 As Double, _
                        ByVal aトリガー対象 As String, _
                        ByVal aトリガー指標 As String, _
                        ByVal aトリガー As Double, _
                        ByVal aUターンNum As String, _
                        ByVal aUターン執行 As String, _
                        ByVal aUターン指値 As Double, _
                        ByVal aUターントリガー執行 As String, _
                        ByVal aUターントリガー As Double, _
                        ByVal aUターン発動後執行 As String, _
                        ByVal aUターン発動後指値 As Double, _
                        ByVal a注文期限 As String, _
                        ByVal aSOR As Boolean, _
                    ByRef out状態 As String _
                        ) As Integer

    ''' <summary>
    ''' OrderAllCancel reports success as a Boolean, unlike Login and the order calls, which return
    ''' Integer, while OUT状態 carries status text back by reference.
    ''' </summary>
    Function OrderAllCancel(ByVal aMode As Integer, ByRef OUT状態 As String) As Boolean

    Function GetPositionList(ByRef OUT状態 As String) As String

    Sub ClrDebugPrint()
    Sub DebugPrint(ByVal mess As String)
    ''' <summary>
    ''' COM cannot overload, so interop exports this variant under a decorated name such as
    ''' DebugPrint_2; dummy only makes it distinct.
    ''' </summary>
    Sub DebugPrint(ByVal mess As String, ByVal dummy As String)
    ''' <summary>
    ''' The buffered debug text is handed back through the ByRef result argument rather than as a
    ''' return value.
    ''' </summary>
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
