' Logs out of the Okasan online trading site in a WebView2 control, then closes the form and
' blanks matching account entries. With stored credentials it may first re-create the form and
' browser, then checks the page for a logout link and awaits the logout navigation. FinishSWL
' becomes 1 on every path, even after swallowed exceptions.
Option Compare Text

Partial Public Class ClassOkasanE
    Inherits ClassBase
    Implements IClassOkasanE

#Region "非同期処理(ログイン)"
#Region "ログアウト"
    Public Async Function logoutT() As Task
        DebugPrint("ClassOkasanE::LogoutT R:000", "Log.txt")
        Try
            Do While True
                '未知のエラーが起きそう
                If m_userid = "" Then Exit Try
                If m_pass = "" Then Exit Try
                If Not (AssignForm("岡三", m_userid, m_pass, m_meigi, Me)) Then Exit Do
                Await InitializeAsync()
                Exit Do
            Loop
            Dim html As String = Replace(ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;")), Chr(34), "")
            ' If the page is off the trading host or lacks a logout link, Exit Try again skips
            ' closing and clearing.
            Do While True
                '未知のエラーが起きそう
                If InStr(view2.CoreWebView2.Source, "trading.okasan-online.co.jp", vbTextCompare) = 0 Or
                InStr(html, ">ログアウト<", vbTextCompare) = 0 Then Exit Try
                Dim logoutDone As New TaskCompletionSource(Of Boolean)
                Dim onLogoutDone As EventHandler(Of Microsoft.Web.WebView2.Core.CoreWebView2NavigationCompletedEventArgs) =
                    Sub(s, e) logoutDone.TrySetResult(True)
                ' The handler is attached before Navigate so the completion event cannot be
                ' missed.
                AddHandler view2.CoreWebView2.NavigationCompleted, onLogoutDone
                view2.CoreWebView2.Navigate("https://trading.okasan-online.co.jp/web/cmnCauSysLgoAction.do")
                Await logoutDone.Task
                RemoveHandler view2.CoreWebView2.NavigationCompleted, onLogoutDone
                view2.Stop()
                Form.Close()
                Exit Do
            Loop

            Form.Close()
            If Accounts IsNot Nothing Then
                Dim index As Integer
                For index = 1 To Accounts.Count
                    ' Text comparison makes this case-insensitive, and matches are blanked rather
                    ' than removed, so indices stay stable.
                    If Accounts(index - 1) = account Then
                        Accounts(index - 1) = ""
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        FinishSWL = 1
    End Function
#End Region
#End Region
End Class
