' Logs out of the account: if a user id and password are set, it may initialize the browser, loads
' a blank page and waits, then closes the form and blanks matching entries in Accounts. FinishSWL
' is set to 1 however it exits.
Option Compare Text
Option Explicit On
Option Strict On
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class ClassRakutenUS
    Inherits ClassBase
    Implements IClassRakutenUS

    Public Async Function logoutT() As Task

        DebugPrint("ClassRakuten:LogoutT R:000", "Log.txt")

        Try

            ' An empty user id or password skips closing the form and clearing accounts.
            If m_userid = "" Then GoTo EXIT_PROC
            If m_pass = "" Then GoTo EXIT_PROC

            '**[SVSform使用化]2023.10.10
            If AssignForm("楽天", m_userid, m_pass, m_meigi, Me) = True Then
                Await InitializeAsync()
            End If

            view2.CoreWebView2.Navigate("about:blank")
            Await EdgeComplete("", m_option_timeout, 0)

        Catch ex As Exception
            ' Any failure is logged; the form is still closed and the account cleared.
            DebugPrint("ClassRakuten:LogoutT R:900 " & ex.Message, "Log.txt")
        End Try
        Form.Close()

        If Accounts IsNot Nothing Then
            For i As Integer = 1 To Accounts.Count
                ' Option Compare Text makes this comparison case-insensitive, and every matching
                ' entry is blanked.
                If Accounts(i - 1) = account Then
                    Accounts(i - 1) = ""
                End If
            Next
        End If

EXIT_PROC:
        ' Reached on both the early-exit path and the normal path.
        FinishSWL = 1

    End Function

End Class
