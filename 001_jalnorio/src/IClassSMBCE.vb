' Declares a COM-visible, dual contract for an order session: credentials, login, entry and exit
' orders with aトリガー-prefixed fields, bulk cancellation, position listing, a debug log and option
' setters. Integer and Boolean return values carry outcomes. Status text is written back into the
' caller's variable through the ByRef status parameter of each order and cancel method.
Imports System.Runtime.InteropServices
Imports System.Security.Permissions

<ComVisible(True)> _
Public Interface IClassSmbcE
  Function Login() As Integer
  Sub Logout()
  Sub SetUserInfo(ByVal id As String, _
                  ByVal pass As String, _
                  ByVal pin As String, _
                  ByVal meigi As String)
  ''' <summary>
  ''' Thirteen required parameters, where aNum is a Double rather than the Integer used in the other
  ''' shown interfaces. A quantity such as 0.5 therefore reaches the implementation unrounded, and
  ''' an integer argument is widened to Double. The three aトリガー values sit between a逆指値発動後指値 and
  ''' a注文期限.
  ''' </summary>
  Function OrderEntry(ByVal aCode As String, _
                      ByVal aMarket As String, _
                      ByVal aNum As Double, _
                      ByVal a執行 As String, _
                      ByVal aValue As Double, _
                      ByVal a取引区分 As String, _
                      ByVal a逆指値発動後指値 As Double, _
                      ByVal aトリガー対象 As String, _
                      ByVal aトリガー方向 As String, _
                      ByVal aトリガー値幅 As Double, _
                      ByVal a注文期限 As String, _
                      ByVal a口座 As String, _
                      ByRef out状態 As String) As Integer

  ''' <summary>
  ''' Twelve parameters: OrderEntry's list without a口座. aNum is also a Double here.
  ''' </summary>
  Function OrderExit(ByVal aCode As String, _
                     ByVal aMarket As String, _
                     ByVal aNum As Double, _
                     ByVal a執行 As String, _
                     ByVal aValue As Double, _
                     ByVal a取引区分 As String, _
                     ByVal a逆指値発動後指値 As Double, _
                     ByVal aトリガー対象 As String, _
                     ByVal aトリガー方向 As String, _
                     ByVal aトリガー値幅 As Double, _
                     ByVal a注文期限 As String, _
                     ByRef OUT状態 As String) As Integer

  ''' <summary>
  ''' Returns Boolean, which reaches COM callers as VARIANT_BOOL, so true is -1.
  ''' </summary>
  Function OrderAllCancel(ByVal aMode As Integer, _
                          ByRef OUT状態 As String) As Boolean

  Function GetPositionList(ByRef OUT状態 As String) As String
  Sub ClrDebugPrint()
  Sub DebugPrint(ByVal mess As String)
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
