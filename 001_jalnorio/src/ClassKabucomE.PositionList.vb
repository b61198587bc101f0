' Collects the account's stock positions by driving the WebView2 browser on FormE and scraping
' page HTML into Plist. Plist holds one tab-separated row per position, with rows joined by CRLF.
' It reuses a live session if the home page shows the quote board, and otherwise calls LoginT
' first. It then reads two screens in turn, the sell-order list for cash holdings and the
' margin-repayment list, following next-page links on each. Failures set result, mess or ReturnCd,
' and every exit passes through example99, which sets FinishSW.
Imports System.Threading
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.Web.WebView2
Imports Microsoft.Web.WebView2.Core
Partial Public Class ClassKabucomE
    Inherits ClassBase
    Implements IClassKabucomE
    Public Async Function GetPositionListT() As Task
        Dim ssw As Integer
        Dim res As String
        Dim url As String
        Dim strArray(8) As String
        Dim i As Integer
        Dim ii As Integer
        Dim fsw As Integer
        Dim jj As Integer
        Dim m As Integer
        Dim d As Object
        Dim n As Integer
        DebugPrint("ClassKabucomE::GetPositionList R:000", "Log.txt")

        ' Clearing mess and Plist first means a run that fails early leaves an empty list, not the
        ' previous run's rows.
        mess = ""

        ' 初期化
        Plist = ""
        ' ***************************************
        Try
            If FormE.Visible = True Then
                ' The session counts as usable only if the body lacks the login-screen text and
                ' the URL still lies on the site's domain. If FormE is hidden, ssw stays 0 and
                ' login is forced.
                html = Await FormE.view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                url = FormE.view2.CoreWebView2.Source
                If InStr(html, "お客様ログイン画面", CompareMethod.Text) = 0 And InStr(url, ".kabu.co.jp/", CompareMethod.Text) > 0 Then
                    ssw = 1
                End If
            End If
            If ssw = 1 Then
                DebugPrint("ClassKabucomE::GetPositionList R:002", "Log.txt")
                ' Even an apparently live session is sent Home and checked for the quote-board
                ' text, so an expired page falls through to LoginT.
                Await FormE.DispatchByText("a", "ホーム", 1)
                Await FormE.EdgeComplete("footer", 0, 0)
                Await Sleep(m_option_sleep)
                html = ConvHTML(Await FormE.view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
                ' ***************************************
                If InStr(html, "株価ボード", CompareMethod.Text) = 0 Then
                    ssw = 0
                End If
            End If
            If ssw = 0 Then
                Await LoginT()
                ' Login codes 8, 9 and -1 all give result -2 and skip straight to example99
                ' without touching mess.
                If ReturnCd = 8 Then result = -2 : GoTo example99
                If ReturnCd = 9 Then result = -2 : GoTo example99
                If ReturnCd = -1 Then result = -2 : GoTo example99
                Await Sleep(m_option_sleep)
            End If
            ' ***************************************
            For ii = 0 To 1
' Re-entry point for every page. GoTo example03 keeps ii unchanged, so the same screen's branch
' runs again after a next-page click.
example03:
                If ii = 0 Then
                    DebugPrint("ClassKabucomE::GetPositionList R:003", "Log.txt")
                    Await FormE.DispatchByText("a", "売注文", 1)
                    Await FormE.EdgeComplete("", 0, 0)
                    Await Sleep(m_option_sleep)
                    ' ***************************************
                    If ReturnCd = 8 Then result = -2 : mess = "失敗(売注文画面表示)" : GoTo example99
                    If ReturnCd = 9 Then result = 0 : mess = "TimeOut(売注文画面表示)" : GoTo example99
                    ' ***************************************
                Else
                    DebugPrint("ClassKabucomE::GetPositionList R:004", "Log.txt")
                    Await FormE.DispatchByText("a", "信用返済", 1)
                    Await FormE.EdgeComplete("footer", 0, 0)
                    Await Sleep(m_option_sleep)
                    ' ***************************************
                    If ReturnCd = 8 Then
                        result = -2
                        mess = "失敗(返済注文画面表示)"
                        GoTo example99
                    End If
                    If ReturnCd = 9 Then result = 0 : mess = "TimeOut(返済注文画面表示)" : GoTo example99
                End If
                ' ***************************************
                res = Await FormE.view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")
                html = ConvHTML(Await FormE.view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
                ' A screen with the no-transactions text is not parsed; control goes Home and
                ' moves on to the next ii.
                If InStr(html, "お客様の取引情報はありません", CompareMethod.Text) > 0 Then
                    GoTo example69
                End If
                i = 0
                Do Until False
                    If ii = 0 Then
                        ' Each position block starts at an "id=listt" marker. Searching from i + 1
                        ' moves past the previous match, and the loop ends when no marker remains.
                        i = InStr(i + 1, html, "id=listt", CompareMethod.Text)
                        If i = 0 Then Exit Do
                        ' ***************************************
                        i = InStr(i + 1, html, "<a", CompareMethod.Text)
                        ' The anchor text, with spaces removed, is split by cutoff into the part
                        ' inside the parentheses (strArray(1)) and the part before "("
                        ' (strArray(3)).
                        txt = cutoff(html, ">", "<", i, m, n)
                        txt = Replace(txt, " ", "", 1, -1, CompareMethod.Text)
                        strArray(1) = cutoff(txt, "(", ")", 1, 0, 0)
                        strArray(2) = ""
                        strArray(3) = cutoff(txt, "", "(", 1, 0, 0)
                        ' Cash rows have fixed type and side values, and strArray(2) is blanked
                        ' because the array carries over between rows.
                        strArray(5) = "現物"
                        strArray(6) = "買建"
                        ' ***************************************
                        i = InStr(i, html, "保有株数", CompareMethod.Text)
                        ' Each value is the text of the first cell after its label, and each
                        ' search starts from the current i. A missing label makes i 0, the next
                        ' InStr then throws, and the Catch reports a system error.
                        i = InStr(i, html, "<td", CompareMethod.Text)
                        txt = cutoff(html, ">", "<", i, m, n)
                        txt = Replace(txt, "株", "", 1, -1, CompareMethod.Text)
                        strArray(4) = txt
                        ' ***************************************
                        d = i
                        i = InStr(i, html, "買付単価", CompareMethod.Text)
                        If i = 0 Then
                            i = InStr(CInt(d), html, "平均取得単価", CompareMethod.Text)
                        End If
                        i = InStr(i, html, "<td", CompareMethod.Text)
                        txt = cutoff(html, ">", "<", i, m, n)
                        txt = Replace(txt, "円", "", 1, -1, CompareMethod.Text)
                        txt = Replace(txt, ",", "", 1, -1, CompareMethod.Text)
                        txt = Trim(txt)
                        strArray(8) = txt
                    Else
                        i = InStr(i + 1, html, "id=listt", CompareMethod.Text)
                        If i = 0 Then Exit Do
                        ' ***************************************
                        i = InStr(i + 1, html, "<a", CompareMethod.Text)
                        txt = cutoff(html, ">", "<", i, m, n)
                        txt = Replace(txt, " ", "", 1, -1, CompareMethod.Text)
                        ' Margin anchor text can include line breaks, so CR and LF are stripped to
                        ' make the "(x/y)" pattern contiguous. The part before "/" goes to
                        ' strArray(1) and the part after it to strArray(2).
                        txt = Replace(Replace(txt, Chr(13), "", 1, -1, CompareMethod.Text), Chr(10), "", 1, -1, CompareMethod.Text)
                        strArray(1) = cutoff(txt, "(", "/", 1, 0, 0)
                        strArray(3) = cutoff(txt, "", "(", 1, 0, 0)
                        strArray(2) = cutoff(txt, "/", ")", 1, 0, 0)
                        ' ***************************************
                        i = InStr(i, html, "売買", CompareMethod.Text)
                        i = InStr(i, html, "<td", CompareMethod.Text)
                        txt = cutoff(html, ">", "<", i, m, n)
                        ' The side cell's text is stored with "建" appended.
                        strArray(6) = txt & "建"
                        i = InStr(i, html, "数量", CompareMethod.Text)
                        i = InStr(i, html, "<td", CompareMethod.Text)
                        txt = cutoff(html, ">", "<", i, m, n)
                        txt = Replace(txt, "株", "", 1, -1, CompareMethod.Text)
                        strArray(4) = txt
                        i = InStr(i, html, "建玉単価", CompareMethod.Text)
                        i = InStr(i, html, "<td", CompareMethod.Text)
                        txt = cutoff(html, ">", "<", i, m, n)
                        txt = Replace(txt, "円", "", 1, -1, CompareMethod.Text)
                        txt = Replace(txt, ",", "", 1, -1, CompareMethod.Text)
                        txt = Trim(txt)
                        strArray(8) = txt
                        i = InStr(i, html, "信用", CompareMethod.Text)
                        i = InStr(i, html, "<td", CompareMethod.Text)
                        txt = cutoff(html, ">", "<", i, m, n)
                        strArray(5) = txt
                    End If
                    ' ***************************************

                    fsw = fsw + 1
                    ' fsw counts rows across both screens and all pages, so CRLF goes only before
                    ' the second and later rows. Every field, including the never-assigned
                    ' strArray(7), is followed by a tab. Two rows give "a1…a8⇥CRLF b1…b8⇥".
                    If fsw > 1 Then Plist = Plist & Chr(13) & Chr(10)
                    For jj = 1 To 8
                        Plist = Plist & strArray(jj) & vbTab
                    Next
                Loop
                DebugPrint("ClassKabucomE::GetPositionList R:006", "Log.txt")
                ' res is the body text captured before parsing. Unless PageCheck returns 1, this
                ' screen is finished; otherwise the ">" link is clicked and parsing repeats.
                If PageCheck(res) <> 1 Then GoTo example69
                Await FormE.DispatchByText("a", ">", 1)
                Await FormE.EdgeComplete("footer", 0, 0)
                Await Sleep(m_option_sleep)
                GoTo example03
example69:
                ' Returning Home after each screen lets the next iteration's menu link be found
                ' from a known page.
                Await FormE.DispatchByText("a", "ホーム", 1)
                Await FormE.EdgeComplete("footer", 0, 0)
                Await Sleep(m_option_sleep)
            Next
            ' ***************************************
        Catch ex As Exception
            DebugPrint("ClassKabucomE::GetPositionList R:007", "Log.txt")
            ' Any exception inside the Try leaves ReturnCd at 8 and puts the exception text in
            ' mess. result is left as it was.
            ReturnCd = 8
            mess = "システムエラー(" & ex.Message & ")"
        End Try
example99:
        DebugPrint("ClassKabucomE::GetPositionList R:008", "Log.txt")
        ' Every path reaches this label, whether by a GoTo, the Catch or normal completion of both
        ' screens.
        FinishSW = 1
    End Function
End Class
