' Logs out of the brokerage site in the WebView2 form by clicking its logout link, then closes the
' form and blanks the matching account entry. Any failure, or a page that is not the logged-in
' site, jumps to LogoutEnd and leaves Accounts unchanged. FinishSWL is set on every path.
Option Compare Text
Imports System.Windows.Forms
Imports System.Web
Imports System.Threading.Thread
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft
Partial Public Class ClassGmoE
    Inherits ClassBase
    Implements IClassGmoE
    Async Function logoutT() As Task
        Try
            DebugPrint("ClassGmoE::LogoutT R:000", "Log.txt")
            'EdgeがnullならpassLoginPage表示(表示済みならPassする)
            If AssignForm("GMO", m_userid, m_pass, m_meigi, Me) = True Then
                Await InitializeAsync() 'EgdeBrowserのインスタンス生成設定
            End If
            If Form.Visible = True Then
                Try
                    Dim str As String
                    str = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;"))
                    ' Stripping quotes lets the check below find class="btn-logout" as
                    ' class=btn-logout.
                    str = Replace(str, """", "")

                    ' Under Option Compare Text, InStr ignores case.
                    If InStr(view2.CoreWebView2.Source, "kabu.click-sec.com/") = 0 Or InStr(str, "class=btn-logout") = 0 Then GoTo LogoutEnd
                    Await view2.ExecuteScriptAsync("e=document.querySelector('p.btn-logout>a');" & "var evt = document.createEvent('MouseEvents');" & "evt.initEvent('click', false, true);" & "e.dispatchEvent(evt);")
                    Await EdgeComplete("", 0, 0)
                    view2.Stop()
                    Form.Close()
                Catch
                    GoTo LogoutEnd
                End Try
            End If
        Catch
            GoTo LogoutEnd
        End Try
        Form.Close()
        ' Matching entries are blanked rather than removed, so indexes of other accounts stay
        ' valid.
        For i = 1 To Accounts.Count
            If Accounts(i - 1) = account Then Accounts(i - 1) = ""
        Next
LogoutEnd:
        FinishSWL = 1   'orderT()関数を終了させる
    End Function
End Class
