' Logs the account out through a WebView2 page, then closes the form and blanks the account's
' entries in Accounts. The browser loop repeatedly clicks the logout link until the link is gone,
' the thank-you text appears, or the timeout passes. Option Compare Text makes the InStr matches
' case-insensitive.
Option Compare Text

Imports System.Threading
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Win32
Imports System.Web.HttpUtility
Imports Microsoft.Web.WebView2.WinForms
Imports System.Security.Cryptography
Imports Newtonsoft.Json

Partial Public Class ClassSBIUS
    Inherits ClassBase
    Implements IClassSBIUS

    Public Async Function logoutT() As Task
        DebugPrint("ClassSbiUS::LogoutT R:000", "Log.txt")

        Try
            ' An empty user id or password skips the form close and the Accounts cleanup, and only
            ' sets FinishSWL.
            If m_userid = "" Then GoTo Finish
            If m_pass = "" Then GoTo Finish
            If AssignForm("SBI", m_userid, m_pass, m_meigi, Me) Then
                Await InitializeAsync()
            End If

            If Form.Visible = True Then
                Dim sw = New Stopwatch()
                sw.Restart()
                Do
                    ' The script result comes back JSON-encoded, but substring matching on it
                    ' still works.
                    Me.html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                    If InStr(html, "ActionID=logout") = 0 Then
                        Exit Do
                    End If
                    Await view2.ExecuteScriptAsync("document.querySelector('a.slc-nav-link[href*=""ActionID=logout""]').click();")
                    Await EdgeComplete(確認文, 0, 0)
                    Await Task.Delay(m_option_sleep)

                    If InStr(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;"), "SBI証券をご利用いただきありがとうございました。") <> 0 Then
                        Exit Do
                    End If
                    ' Timeout is checked only after a click, so at least one attempt runs.
                    If m_option_timeout < sw.ElapsedMilliseconds Then
                        Exit Do
                    End If
                Loop
                view2.Stop()
                Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")

                Close()
            End If

        Catch ex As Exception
            ' An error also skips the form close and the Accounts cleanup.
            GoTo Finish
        End Try
        Form.Close()
        If Accounts IsNot Nothing Then
            ' Every matching entry is blanked, duplicates included.
            For i = 1 To Accounts.Count
                If Accounts(i - 1) = account Then Accounts(i - 1) = ""
            Next
        End If
Finish:
        FinishSWL = 1
    End Function

End Class
