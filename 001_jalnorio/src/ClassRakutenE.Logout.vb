' Logs out by loading a blank page in the embedded browser, then closes the form and blanks this
' account's entries, with early exits that skip some of those steps.
Option Compare Text
Imports System.Web
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json

Partial Public Class ClassRakutenE
    Inherits ClassBase
    Implements IClassRakutenE

    'ログアウト
    Public Async Function logoutT() As Task
        DebugPrint("ClassRakutenE::LogoutT R:000", "Log.txt")
        Try
            ' A missing user ID or password skips the form and account cleanup and only sets
            ' FinishSWL.
            If m_userid = "" Then GoTo Final
            If m_pass = "" Then GoTo Final
            If AssignForm("楽天", m_userid, m_pass, m_meigi, Me) Then
                Await InitializeAsync()
            End If
            ' A hidden form is closed without navigating.
            If Form.Visible = False Then GoTo CloseForm
            Try
                view2.CoreWebView2.Navigate("about:blank")
                Await EdgeComplete("", m_option_timeout, 0)
            Catch ex As Exception
                ' A failed navigation or wait still closes the form and clears the account.
                GoTo CloseForm
            End Try
        Catch ex As Exception
            GoTo Final
        End Try
CloseForm:
        Form.Close()

        If Accounts IsNot Nothing Then
            ' The list is indexed from zero, so i - 1 covers every entry.
            For i = 1 To Accounts.Count()
                ' Matching entries are blanked, not removed, so the count and positions stay
                ' unchanged.
                If Accounts(i - 1) = account Then
                    Accounts(i - 1) = ""
                End If
            Next
        End If
Final:
        FinishSWL = 1
    End Function

End Class
