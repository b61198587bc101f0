' Cancels pending US stock orders by driving the broker's member pages in an embedded WebView2
' browser. OrderAllCancelT reuses the session when the visible page is already a member page, and
' otherwise calls LoginT. It then opens the US stock top page and the order inquiry page, filtered
' by aMode. For each button labeled 取消 it rebuilds a confirm URL from session_id and the button's
' query string, then visits each URL in turn, fills in the PIN and submits. ReturnCd, mess, result
' and FinishSW carry status between the awaited helpers and back to the caller.
Option Compare Text
Imports System.Threading
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.Threading.Tasks
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net.WebRequestMethods
Imports System.Web
Imports System.Data.SqlTypes
Imports System.Web.UI.WebControls
Imports System.Security.Cryptography.X509Certificates
Imports System.CodeDom.Compiler

Partial Public Class ClassRakutenUS
    Inherits ClassBase
    Implements IClassRakutenUS

    ''' <summary>
    ''' Reports through fields, not a return value: mess starts as the success text and is replaced
    ''' on errors, and result is set only on the early exits, to -2 or 0.
    ''' </summary>
    Public Async Function OrderAllCancelT(ByVal aMode As Integer) As Task
        Form.Activate()
        mess = "成功"
        DebugPrint("OrderAllCancelT R:000", "Log.txt")
        Try
            ' When AssignForm returns False, InitializeAsync is skipped and the existing browser
            ' is used as it stands.
            If AssignForm("楽天", m_userid, m_pass, m_meigi, Me) = False Then GoTo PAA0
            Await InitializeAsync()
PAA0:
            Dim loggedIn As Integer = 0

            ' loggedIn = 1 only if the form is visible, the page lacks the login prompt text and the
            ' source is under the member host. Otherwise LoginT runs.
            If Form.Visible Then
                Dim s As String = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                Dim srcUrl = view2.CoreWebView2.Source
                If InStr(s, "ログインIDとパスワードを入力して、ログインしてください", CompareMethod.Text) = 0 And InStr(srcUrl, "https://member.rakuten-sec.co.jp/", CompareMethod.Text) > 0 Then
                    loggedIn = 1
                End If
            End If

            If loggedIn = 1 Then
                Await DispatchByText("a", "米国株式", 1)
                Await EdgeComplete("米国株式トップ", 0, 0)
                Thread.Sleep(m_option_sleep)
                ' If opening the US stock top page fails, loggedIn drops to 0 and a full login follows.
                If ReturnCd <> 1 Then loggedIn = 0
            End If

            If loggedIn = 0 Then
                DebugPrint("OrderEntryT R:001", "Log.txt")
                Await LoginT()
                ' Login failures (ReturnCd 8, 9 or -1) end with result -2. The codes 8 and 9 after
                ' navigation end with result 0 and a specific message.
                If ReturnCd = 8 Then
                    result = -2
                    GoTo PABB
                End If
                If ReturnCd = 9 Or ReturnCd = -1 Then
                    result = -2
                    GoTo PABB
                End If
                Thread.Sleep(m_option_sleep)
                Await DispatchByText("a", "米国株式", 1)
                Await EdgeComplete("米国株式トップ", 0, 0)
                Thread.Sleep(m_option_sleep)
            End If

            ' ReturnCd here comes from the last EdgeComplete of the branch that ran; after a
            ' successful logged-in path it is 1, so neither check fires.
            If ReturnCd = 8 Then
                mess = "システムエラー(米国株式トップ表示)"
                result = 0
                GoTo PABB
            End If
            If ReturnCd = 9 Then
                mess = "Timeout(米国株式トップ表示)"
                result = 0
                GoTo PABB
            End If

            DebugPrint("OrderAllCancelT R:002", "Log.txt")
            Await DispatchByText("a", "注文照会（米国株）", 1)
            Await EdgeComplete(確認文, 0, 0)
            Thread.Sleep(m_option_sleep)
            ' aMode 0, 1 and 2 select order types A, S and M; any other value leaves the select as
            ' the page set it.
            If aMode = 0 Then
                Await view2.ExecuteScriptAsync("document.querySelector('select#orderType>option[value=""A""]').selected=true;")
            Else
                If aMode = 1 Then
                    Await view2.ExecuteScriptAsync("document.querySelector('select#orderType>option[value=""S""]').selected=true;")
                Else
                    If aMode = 2 Then
                        Await view2.ExecuteScriptAsync("document.querySelector('select#orderType>option[value=""M""]').selected=true;")
                    End If
                End If
            End If
            Await DispatchByText("button", "表示する", 1)
            Await EdgeComplete(確認文, 0, 0)
            Thread.Sleep(m_option_sleep)
            DebugPrint("OrderEntryT R:003", "Log.txt")
            ' Only slots 1 to k are filled, because k is incremented before each store, so index 0
            ' stays unused.
            Dim url(1000) As String

            ' session_id is the text between "SessionID=" and "?" in the current URL, and is
            ' spliced into every rebuilt confirm URL.
            session_id = cutoff(view2.CoreWebView2.Source, "SessionID=", "?", 1)
            Dim k As Integer = 0
            Dim buttonCount As Integer = 0
            Dim All As String

            ' With zero buttons the jump to PABA leaves k at 0, so the cancel loop below runs no
            ' iterations.
            buttonCount = CInt(Await view2.ExecuteScriptAsync("document.getElementsByTagName('button').length;"))
            If buttonCount <= 0 Then GoTo PABA
            For i = 1 To buttonCount
                ' ExecuteScriptAsync returns innerText as a JSON string literal, so the quotes are
                ' removed before the text is compared with 取消 under Option Compare Text.
                Me.txt = Await view2.ExecuteScriptAsync("document.getElementsByTagName('button')[" & Trim(CStr(i - 1)) & "].innerText;")
                Me.txt = Replace(Me.txt, """", "")
                If Me.txt = "取消" Then
                    k = k + 1
                    Dim buttonHtml As String = Await view2.ExecuteScriptAsync("document.getElementsByTagName('button')[" & Trim(CStr(i - 1)) & "].outerHTML;")
                    All = Replace(ConvHTML(buttonHtml), """", "")
                    ' This takes the query from "?" up to the next "'" and decodes &amp;. For
                    ' example, "?a=1&amp;b=2'" gives "?a=1&b=2".
                    Dim TokenNo As String = "?" & Replace(cutoff(All, "?", "'", 1), "&amp;", "&")
                    ' The confirm page a button points to decides the rebuilt URL here, and later
                    ' whether the submit control is a button or an input.
                    If InStr(All, "/app/ord_us_stk_correct_confirm.do;BV_SessionID=", CompareMethod.Text) > 0 Then
                        url(k) = "https://member.rakuten-sec.co.jp/app/ord_us_stk_correct_confirm.do;BV_SessionID=" & session_id & TokenNo
                    Else
                        If InStr(All, "/app/ord_us_stk_mgn_cancel_confirm.do;BV_SessionID", CompareMethod.Text) > 0 Then
                            url(k) = "https://member.rakuten-sec.co.jp/app/ord_us_stk_mgn_cancel_confirm.do;BV_SessionID=" & session_id & TokenNo
                        End If
                    End If
                End If
            Next
PABA:
            DebugPrint("OrderEntryT R:004", "Log.txt")
            Dim j As Integer

            ' Each pass navigates straight to a stored confirm URL, waits for the page containing
            ' 取消注文する, writes m_pin into the password field and submits, one order at a time.
            For j = 1 To k
                view2.CoreWebView2.Navigate(url(j))
                Await EdgeComplete("取消注文する", 0, 0)
                Thread.Sleep(1000)
                ' JsonConvert.SerializeObject turns the PIN into a quoted, escaped JavaScript
                ' string literal, so quotes or backslashes in it cannot break the script.
                Await view2.ExecuteScriptAsync("document.querySelector('input[name=""password""]').value=" & JsonConvert.SerializeObject(m_pin) & ";")
                Thread.Sleep(100)
                If InStr(url(j), "/app/ord_us_stk_correct_confirm.do;BV_SessionID=", CompareMethod.Text) > 0 Then
                    Await DispatchByHTML("button", "*取消注文する*", 1)
                Else
                    If InStr(url(j), "/app/ord_us_stk_mgn_cancel_confirm.do;BV_SessionID", CompareMethod.Text) > 0 Then
                        Await DispatchByHTML("input", "*取消注文する*", 1)
                    End If
                End If
                ' Waiting for the 確認文 page after each submit keeps the next navigation from
                ' cutting off the previous cancellation.
                Await EdgeComplete(確認文, 0, 0)
                Thread.Sleep(m_option_sleep)
            Next

        Catch ex As Exception
            DebugPrint("OrderAllCancelT R:999", "Log.txt")
            ' Any exception sets ReturnCd to 8 and lets HandleOrderException build mess, and
            ' result is left unchanged here.
            ReturnCd = 8
            mess = HandleOrderException("OrderAllCancelT", "注文取消処理", ex, True, True)
        End Try
PABB:
        DebugPrint("OrderAllCancelT R:900", "Log.txt")
        ' Every exit reaches this line, including the GoTo exits and the exception path, so
        ' FinishSW is always 1 when the method returns.
        FinishSW = 1
    End Function

End Class
