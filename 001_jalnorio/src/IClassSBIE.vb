' Declares a COM-visible, dual contract for an order session: credentials, login, entry and exit
' orders with a子1 and a子2 child groups, bulk cancellation, position listing, buying-power
' retrieval, a debug log and option setters. Entry and exit do not share a parameter list, so
' callers build them separately. Integer, Boolean and String return values carry results, and each
' ByRef OUT状態 parameter writes a status string into the caller's variable.
Imports System.Runtime.InteropServices
Imports System.Security.Permissions

<ComVisible(True)> _
Public Interface IClassSbiE
  Function Login() As Integer
  Sub Logout()
  Sub SetUserInfo(ByVal id As String,
                  ByVal pass As String,
                  ByVal pin As String,
                  ByVal meigi As String)
  ''' <summary>
  ''' Twenty-one required parameters. The parent, a子1 and a子2 groups each carry their own 逆指値発動後執行
  ''' String and 逆指値発動後指値 Double. a子注文期限 follows a注文期限, and a口座 and aSOR come last before OUT状態.
  ''' </summary>
  Function OrderEntry(ByVal aCode As String,
                      ByVal aMarket As String,
                      ByVal aNum As Integer,
                      ByVal a執行 As String,
                      ByVal aValue As Double,
                      ByVal a取引区分 As String,
                      ByVal a逆指値発動後執行 As String,
                      ByVal a逆指値発動後指値 As Double,
                      ByVal a注文種別 As String,
                      ByVal a子1執行 As String,
                      ByVal a子1Value As Double,
                      ByVal a子1逆指値発動後執行 As String,
                      ByVal a子1逆指値発動後指値 As Double,
                      ByVal a子2Value As Double,
                      ByVal a子2逆指値発動後執行 As String,
                      ByVal a子2逆指値発動後指値 As Double,
                      ByVal a注文期限 As String,
                      ByVal a子注文期限 As String,
                      ByVal a口座 As String,
                      ByVal aSOR As Boolean,
                      ByRef OUT状態 As String) As Integer
  ''' <summary>
  ''' Has sixteen parameters and does not mirror OrderEntry. It lacks every 逆指値発動後執行 field, a子注文期限
  ''' and a口座, so an entry argument list cannot be passed here positionally.
  ''' </summary>
  Function OrderExit(ByVal aCode As String,
                     ByVal aMarket As String,
                     ByVal aNum As Integer,
                     ByVal a執行 As String,
                     ByVal aValue As Double,
                     ByVal a取引区分 As String,
                     ByVal a逆指値発動後指値 As Double,
                     ByVal a注文種別 As String,
                     ByVal a子1執行 As String,
                     ByVal a子1Value As Double,
                     ByVal a子1逆指値発動後指値 As Double,
                     ByVal a子2Value As Double,
                     ByVal a子2逆指値発動後指値 As Double,
                     ByVal a注文期限 As String,
                     ByVal aSOR As Boolean,
                     ByRef OUT状態 As String) As Integer
  Function OrderAllCancel(ByVal aMode As Integer, ByRef OUT状態 As String) As Boolean
  Function GetPositionList(ByRef OUT状態 As String) As String
  ''' <summary>
  ''' Takes no arguments and returns its result as a String, so numeric use needs conversion by the
  ''' caller.
  ''' </summary>
  Function GetBuyingPower() As String
  Sub ClrDebugPrint()
  Sub DebugPrint(ByVal mess As String)
  ''' <summary>
  ''' The exporter gives this second overload a decorated COM name such as DebugPrint_2, because COM
  ''' names cannot be overloaded.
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
