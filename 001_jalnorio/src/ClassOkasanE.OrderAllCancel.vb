' Cancels open stock orders on the Okasan online trading site by driving the WebView2 control
' view2, either all of them or only one kind selected by aMode. It first makes sure a logged-in
' page is shown, reusing a visible session or calling LoginT. It then walks the paged cancel list,
' storing each cancel link and a type code in parallel arrays. Only after the whole list is read
' does it open each stored link, enter the PIN and check the confirmation text. The outcome is
' reported through the shared result, mess, ReturnCd and FinishSW fields.
Option Compare Text

Imports System.Text
Imports System.Deployment.Internal.CodeSigning
Imports System.Threading
Imports Microsoft.VisualBasic.FileIO
Imports System.Web

Imports System
Imports System.Net.Http

Imports Newtonsoft
Imports Newtonsoft.Json
Imports System.Runtime.Serialization.Formatters.Binary
Imports jalnorio.ModuleUnion


Partial Public Class ClassOkasanE : Inherits ClassBase


    ''' <summary>
    ''' aMode 0 cancels every listed order, while 1, 2 or 4 cancels only orders classed as cash,
    ''' margin (new or closing) or 単未 respectively.
    ''' </summary>
    Public Async Function OrderAllCancelT(aMode As Integer) As Task
        Dim cancelUrls() As String
        Dim type() As Integer
        Dim cnt As Integer
        Dim bufSB As New StringBuilder
        Dim total As Integer
        Dim i As Integer
        Dim ino As Integer

        Me.DebugPrint("ClassOkasanE::OrderAllCancelT R:000", "Log.txt")
        Try
            ' Both arrays are 1-based because cnt is advanced before each store, so slot 0 stays
            ' unused; new Integer slots start at 0.
            ReDim cancelUrls(1000)
            ReDim type(1000)

            ' If AssignForm fails, InitializeAsync is skipped, but control still falls through to
            ' the form check at CancelExit.
            If Not ModuleUnion.AssignForm("岡三", m_userid, m_pass, m_meigi, Me) Then GoTo CancelExit
            Await ModuleUnion.InitializeAsync()

CancelExit:
            ' A hidden form is treated as having no session and gets a fresh login; a visible form
            ' already on the trading site is reused by clicking its 取引 link.
            If Not ModuleUnion.Form.Visible Then
                Me.DebugPrint("ClassOkasanE::AllCancelT R:002", "Log.txt")
                Await LoginT()
                ' LoginT codes 8 and 9, like any other failed login (another code, or a failure
                ' text left in mess), end the run with result -2 before any page is touched.
                If ReturnCd = 8 Then
                    result = -2
                    Exit Try
                ElseIf ReturnCd <> 1 Or mess <> "成功" Then
                    result = -2
                    Exit Try
                End If
                Thread.Sleep(m_option_sleep)
            Else
                Me.DebugPrint("ClassOkasanE::AllCancelT R:003", "Log.txt")
                If InStr(view2.CoreWebView2.Source, "https://trading.okasan-online.co.jp/web/") > 0 Then
                    Await view2.ExecuteScriptAsync("document.querySelector('a[title=""取引""]').click();")
                    Await EdgeComplete("現物買注文", 0, 0)
                    Thread.Sleep(m_option_sleep)
                Else
                    ' A visible form showing another page goes through the same login and the same
                    ' -2 exits as the hidden case.
                    Await LoginT()
                    If ReturnCd = 8 Then
                        result = -2
                        Exit Try
                    ElseIf ReturnCd <> 1 Or mess <> "成功" Then
                        result = -2
                        Exit Try
                    End If
                    Thread.Sleep(m_option_sleep)
                End If
            End If

            view2.CoreWebView2.Navigate("https://trading.okasan-online.co.jp/web/trdStkStkLstAction.do")
            Await EdgeComplete("注文取消・訂正", 0, 0)
            Thread.Sleep(m_option_sleep)
            cnt = 0
            Do While (True)
                ' ExecuteScriptAsync returns JSON text, which Visual Basic converts to Integer on
                ' assignment, so "3" becomes 3.
                total = Await view2.ExecuteScriptAsync("document.querySelectorAll('a[title=""取消""]').length;")
                If total = 0 Then Exit Do
                For i = 1 To total
                    cnt = cnt + 1
                    ' The href comes back as a quoted JSON string, and removing the quotes leaves
                    ' a plain URL for Navigate.
                    cancelUrls(cnt) = Replace(Await view2.ExecuteScriptAsync("e=document.querySelectorAll('a[title=""取消""]')[" & (i - 1) & "];e.href;"), """", "")

                    bufSB.Length = 0
                    bufSB.AppendLine("e=document.querySelectorAll('a[title=""取消""]')[" & (i - 1) & "];")
                    bufSB.AppendLine("e.parentElement.parentElement.parentElement.innerText")
                    ' The row text is taken from the link's third ancestor. An order with none of
                    ' these markers keeps type 0, so only aMode 0 cancels it.
                    txt = Await view2.ExecuteScriptAsync(bufSB.ToString)
                    If InStr(txt, "現物買") > 0 Or InStr(txt, "現物売") > 0 Then
                        type(cnt) = 1
                    ElseIf InStr(txt, "信新買") > 0 Or InStr(txt, "信新売") > 0 Or InStr(txt, "信返買") > 0 Or InStr(txt, "信返売") > 0 Then
                        type(cnt) = 2
                    ElseIf InStr(txt, "単未買") > 0 Or InStr(txt, "単未売") > 0 Then
                        type(cnt) = 4
                    End If

                Next

                ' The script clicks the first link whose text is 次へ and returns its index, or -1
                ' when no next page exists, which ends the collection loop.
                bufSB.Length = 0
                bufSB.AppendLine("var ino=-1")
                bufSB.AppendLine("for (let i = 0; i < document.links.length; i++)")
                bufSB.AppendLine("{")
                bufSB.AppendLine("  str=document.links[i].innerText")

                bufSB.AppendLine("  if(str=='次へ') {")
                bufSB.AppendLine("    document.links[i].click();")
                bufSB.AppendLine("    ino=i;")
                bufSB.AppendLine("    break;")
                bufSB.AppendLine("  }")
                bufSB.AppendLine("}")
                bufSB.AppendLine("ino;")
                ino = Await view2.ExecuteScriptAsync(bufSB.ToString)
                If ino = -1 Then Exit Do

                'ページング
                Await EdgeComplete("注文取消・訂正", 0, 0)
                Thread.Sleep(m_option_sleep)

            Loop
ReOrder:
            ' Orders are cancelled in the order they were collected. The first unconfirmed cancel
            ' ends the run, leaving later orders untouched; if nothing matches aMode, result keeps
            ' its earlier value.
            For i2 As Integer = 1 To cnt

                If aMode = 0 Or aMode = type(i2) Then

                    view2.CoreWebView2.Navigate(cancelUrls(i2))
                    Await EdgeComplete("注文取消", 0, 0)
                    Thread.Sleep(m_option_sleep)

                    ' The PIN is escaped before it is embedded in the single-quoted JavaScript
                    ' literal.
                    Await view2.ExecuteScriptAsync("document.getElementsByName('trhkPswd')[0].value='" & EscapeJavaScriptString(m_pin) & "';")

                    ' The accept button receives a synthetic MouseEvents click that does not
                    ' bubble and can be cancelled.
                    Await view2.ExecuteScriptAsync("e=document.getElementsByName('buttonAccept')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await EdgeComplete("", 0, 0)
                    Thread.Sleep(m_option_sleep)

                    html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
                    Me.DebugPrint("ClassOkasanE::OrderExitT R:032", "Log.txt")
                    ' Success is judged only by this confirmation sentence in the body HTML; InStr
                    ' returns 0 when it is absent.
                    ret = InStr(html, "下記の内容で、注文取消を受け付けました", CompareMethod.Text)
                    If ret <> 0 And Not IsDBNull(ret) Then
                        Me.DebugPrint("ClassOkasanE::OrderExitT R:034", "Log.txt")
                        result = 1
                        mess = "成功"
                    Else
                        Me.DebugPrint("ClassOkasanE::OrderExitT R:035", "Log.txt")
                        result = -2
                        mess = "失敗(0005)"
                        Exit Try
                    End If
                End If
            Next

        Catch ex As Exception
            Me.DebugPrint("ClassOkasanE::OrderAllCancelT R:008", "Log.txt")
            ' Any exception sets ReturnCd 8 and takes its message from HandleOrderException.
            ReturnCd = 8
            mess = HandleOrderException("OrderAllCancelT", "注文取消処理", ex, True, True)
        End Try
        Me.DebugPrint("ClassOkasanE::OrderAllCancelT R:009", "Log.txt")
        ' FinishSW is set after a normal finish, after any Exit Try and after a caught exception.
        Me.FinishSW = 1
    End Function


End Class
