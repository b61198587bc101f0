Option Compare Text


Partial Public Class ClassTachibanaE
    Inherits ClassBase

    Public Async Function logoutT() As Task

        DebugPrint("ClassTachibanaE::LogoutT R:000", "Log.txt")

        Try

            If m_userid = "" Then GoTo LogoutEnd
            If m_pass = "" Then GoTo LogoutEnd

            If AssignForm("立花", m_userid, m_pass, m_meigi, Me) = True Then

                Await InitializeAsync()

            End If

            Dim html As String

            html = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;")
            ' ExecuteScriptAsync returns a JSON string, so quotes are stripped before matching
            ' alt=ログアウト.
            html = Replace(ConvHTML(html), """", "")

            If InStr(view2.CoreWebView2.Source, "e-shiten.jp/e-shiten", vbTextCompare) = 0 Or InStr(html, "alt=ログアウト", CompareMethod.Text) = 0 Then

                Form.Close()
                GoTo LogoutEnd

            End If

            Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""ログアウト""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

            Await EdgeComplete("", 0, 0)

            view2.Stop()

            Form.Close()

        Catch ex As Exception

        End Try

        Form.Close()

        'ゲストモードリスト　アカウントカット　一応
        If Accounts IsNot Nothing Then

            For i = 1 To Accounts.Count

                If Accounts(i - 1) = account Then

                    ' Blanked rather than removed, so the list's length and positions stay
                    ' unchanged.
                    Accounts(i - 1) = ""

                End If

            Next

        End If

' Every exit, including empty credentials and exceptions, reaches here to signal completion. The
' credential jumps skip closing the form and clearing the account; the not-logged-in jump skips
' clearing the account.
LogoutEnd:
        FinishSWL = 1

    End Function

End Class
