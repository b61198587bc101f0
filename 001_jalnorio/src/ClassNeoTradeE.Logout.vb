' Logs out of the site shown in a WebView2 browser form. logoutT checks stored credentials,
' initializes the browser when AssignForm returns True, verifies the logged-in page, clicks logout
' by script, waits, closes the form and blanks this account in Accounts; every path ends with
' FinishSWL set to 1.
Option Compare Text
Option Strict Off
Option Explicit On
Imports System.Threading.Tasks
Imports System.Threading.Thread

Partial Public Class ClassNeoTradeE
    Inherits ClassBase
    Implements IClassNeoTradeE


#Region "ログアウト"
    Async Function logoutT() As Task
        Call DebugPrint("ClassNeoTradeE::LogoutT R:000", "Log.txt")
        Try
            If m_userid = "" Then
                GoTo LogoutFinish
            End If
            If m_pass = "" Then
                GoTo LogoutFinish
            End If

            If AssignForm("ネオトレード", m_userid, m_pass, m_meigi, Me) Then
                Await InitializeAsync()
            End If
            If Form.Visible = True Then
                Try
                    Dim html = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;")
                    Dim htmlstring As String
                    ' Quotes are stripped so the alt check matches quoted or unquoted attributes.
                    htmlstring = Replace(ConvHTML(html), """", "", , , CompareMethod.Text)
                    ' Without the expected host and a logout image, no logout is attempted.
                    If InStr(view2.CoreWebView2.Source, "/snt01.sbineotrade.jp/", CompareMethod.Text) = 0 Or
                        InStr(htmlstring, "alt=ログアウト", CompareMethod.Text) = 0 Then
                        GoTo LogoutFinish
                    End If

                    ' The synthetic click targets the image's parent element, not the image.
                    Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""ログアウト""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                    Await EdgeComplete("", 0, 0)
                Catch ex As Exception
                    GoTo LogoutFinish
                End Try
                view2.Stop()

                Form.Close()
            End If
        Catch ex As Exception
            GoTo LogoutFinish
        End Try
        Form.Close()

        If Not Accounts Is Nothing Then
            For i As Integer = 1 To Accounts.Count
                If Accounts(i - 1) = account Then
                    ' Blanking rather than removing keeps list indices unchanged.
                    Accounts(i - 1) = ""
                End If
            Next
        End If

' Empty credentials, an unexpected page or any exception jump here, skipping the account clearing.
LogoutFinish:
        Me.FinishSWL = 1
    End Function

#End Region

End Class
