' Declares a COM-visible contract for one order session: credentials, login plus a preparation
' step, entry and exit orders, bulk cancellation, position listing, a debug log and option
' setters. The interface has no InterfaceType attribute, so it is exposed as dual and both
' late-bound and type-library clients can reach it. Results come back as Integer, Boolean or
' String return values. Each ByRef OUT状態 parameter writes a status string into the caller's
' variable. The interface itself imposes no order of calls.
Imports System.Runtime.InteropServices
Imports System.Security.Permissions

<ComVisible(True)> _
Public Interface IClassNeoTradeE
  Function Login() As Integer
  ''' <summary>
  ''' PrepareNeoTradeApi is the one member here with no counterpart in the other shown interfaces.
  ''' </summary>
  Function PrepareNeoTradeApi() As Integer
  Sub Logout()
  Sub SetUserInfo(ByVal id As String, ByVal pass As String, ByVal pin As String, ByVal meigi As String)
  ''' <summary>
  ''' None of the seventeen parameters is Optional, so a COM caller passing by position must supply
  ''' every one in this order. Inserting or reordering a parameter breaks existing callers.
  ''' </summary>
  Function OrderEntry(ByVal aCode As String, _
                      ByVal aMarket As String, _
                      ByVal aNum As Integer, _
                      ByVal a執行 As String, _
                      ByVal aValue As Double, _
                      ByVal a取引区分 As String, _
                      ByVal a逆指値発動後指値 As Double, _
                      ByVal a注文種別 As String, _
                      ByVal a子1執行 As String, _
                      ByVal a子1Value As Double, _
                      ByVal a子1逆指値発動後指値 As Double, _
                      ByVal a子2Value As Double, _
                      ByVal a子2逆指値発動後指値 As Double, _
                      ByVal a注文期限 As String, _
                      ByVal a口座 As String, _
                      ByVal aキャッシュクリア As Boolean, _
                      ByRef OUT状態 As String) As Integer
  ''' <summary>
  ''' Takes the same list as OrderEntry minus a口座, so it has sixteen parameters. An argument list
  ''' built for entry cannot be reused positionally here.
  ''' </summary>
  Function OrderExit(ByVal aCode As String, _
                     ByVal aMarket As String, _
                     ByVal aNum As Integer, _
                     ByVal a執行 As String, _
                     ByVal aValue As Double, _
                     ByVal a取引区分 As String, _
                     ByVal a逆指値発動後指値 As Double, _
                     ByVal a注文種別 As String, _
                     ByVal a子1執行 As String, _
                     ByVal a子1Value As Double, _
                     ByVal a子1逆指値発動後指値 As Double, _
                     ByVal a子2Value As Double, _
                     ByVal a子2逆指値発動後指値 As Double, _
                     ByVal a注文期限 As String, _
                     ByVal aキャッシュクリア As Boolean, _
                     ByRef OUT状態 As String) As Integer
  Function OrderAllCancel(ByVal aMode As Integer, ByRef OUT状態 As String) As Boolean
  Function GetPositionList(ByRef OUT状態 As String) As String
  Sub ClrDebugPrint()
  Sub DebugPrint(ByVal mess As String)
  ''' <summary>
  ''' COM cannot keep one name for overloads, so the type-library exporter publishes this second
  ''' DebugPrint under a decorated name such as DebugPrint_2. COM clients must call it by that name.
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
  ''' <summary>
  ''' Member order fixes the dual interface's vtable and dispatch layout. Reordering or inserting
  ''' members breaks clients compiled against an earlier type library, so new members belong at the
  ''' end.
  ''' </summary>
  Sub Close()
End Interface
