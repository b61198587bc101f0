' Drives clicks in the page hosted by view2 by injecting JavaScript. The script finds an element
' of a tag by exact inner text or by its outer HTML, then fires a synthetic click. Results come
' back through the shared fields stat and TagNo, and EdgeCompleteS reports through ReturnCd which
' keyword appeared. Option Compare Text makes InStr and Like in this file ignore case.
Option Compare Text

Imports jalnorio.SeleniumBasic
Imports System.Collections.Concurrent
Imports System.Text
Imports Microsoft.SqlServer.Server
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Threading
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft

Partial Module ModuleUnion

    ''' <summary>
    ''' Clicks the nth element with text txt until next_txt appears in the body HTML, making at most
    ''' six attempts. The body is checked before each click, so if next_txt is already present it
    ''' returns True without clicking.
    ''' </summary>
    Async Function DispatchByTextA(tag As String, txt As String, next_txt As String, Optional waitms As Integer = 5000, Optional n As Integer = 1) As Task(Of Boolean)
        Dim i As Object
        For i = 0 To 5
            Dim body As String = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            If InStr(body, next_txt) <> 0 Then
                Exit For
            End If
            Await DispatchByText(tag, txt, n)
            Await Sleep(waitms)
            Await EdgeComplete("", 0, 0)
        Next
        ' i reaches 6 only when no attempt saw next_txt, so one last body check decides the
        ' result.
        If i > 5 Then
            Dim lastBody As String = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            If InStr(lastBody, next_txt) = 0 Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' The nth a element whose innerText equals txt is clicked only if its href is non-empty. The
    ''' script returns that href.
    ''' </summary>
    Async Function DispatchByTextA(txt As String, Optional n As Integer = 1) As Task

        Dim i As Integer
        Dim oword As Object
        oword = "a"
        stat = 0
        ' Retries up to eleven times, 500 ms apart, so a link that renders late can still be
        ' found. If none is found, stat stays 0.
        For i = 0 To 10
            Dim sb As New StringBuilder

            sb.Length = 0
            sb.AppendLine("sw=0;no=0;i=0;href=""""")
            sb.AppendLine("for (i = 0; i < document.getElementsByTagName('" + oword + "').length; i++)")
            sb.AppendLine("{")
            sb.AppendLine("    e=document.getElementsByTagName('" + oword + "')[i];")
            sb.AppendLine("    if(e.innerText=='" & EscapeJavaScriptString(txt) & "') {")
            sb.AppendLine("        no=no+1;")
            sb.AppendLine("        if(no=='" & n & "') {")
            sb.AppendLine("            href=e.href;")
            sb.AppendLine("            break;")
            sb.AppendLine("        }")
            sb.AppendLine("    }")
            sb.AppendLine("}")
            sb.AppendLine("if ( href!=="""" )")
            sb.AppendLine("{")
            sb.AppendLine(Dispatch)
            sb.AppendLine("}")
            sb.AppendLine("href;")
            Dim ret As String = Await view2.ExecuteScriptAsync(sb.ToString)
            ' ExecuteScriptAsync returns the result JSON-encoded, so an empty href comes back as
            ' two quote characters. Removing that pair leaves an empty string only when nothing
            ' was clicked.
            If Replace(ret, """""", "", 1, -1, Microsoft.VisualBasic.CompareMethod.Text) <> "" Then
                stat = 1
                Exit For
            Else
                Await Task.Delay(500)
            End If
        Next
    End Function



    ''' <summary>
    ''' For tag "a" this uses the retrying, href-checked path. For any other tag it makes one
    ''' attempt, and the script's sw value (1 if clicked, 0 if not) becomes stat.
    ''' </summary>
    Async Function DispatchByText(tag As String, txt As String, Optional n As Integer = 1) As Task
        If tag = "a" Then
            Await DispatchByTextA(txt, n)
        Else
            stat = 0
            Dim sb As New StringBuilder

            sb.AppendLine("sw=0;no=0;i=0")
            sb.AppendLine("for (i = 0; i < document.getElementsByTagName('" & tag & "').length; i++)")
            sb.AppendLine("{")
            sb.AppendLine("    e=document.getElementsByTagName('" & tag & "')[i];")
            sb.AppendLine("    if(e.innerText=='" & EscapeJavaScriptString(txt) & "') {")
            sb.AppendLine("        no=no+1;")
            sb.AppendLine("        if(no=='" & n & "') {")
            sb.AppendLine("            sw=1;")
            sb.AppendLine("            break;")
            sb.AppendLine("        }")
            sb.AppendLine("    }")
            sb.AppendLine("}")
            sb.AppendLine("if ( sw==1 )")
            sb.AppendLine("{")
            sb.AppendLine(Dispatch)
            sb.AppendLine("}")
            sb.AppendLine("sw;")
            Dim ret As String = Await view2.ExecuteScriptAsync(sb.ToString)
            stat = CInt(ret)
        End If
    End Function

    ''' <summary>
    ''' Reads each element's outerHTML in a separate script call and clicks the nth one whose HTML
    ''' matches the Like pattern kw.
    ''' </summary>
    Async Function DispatchByHTML(tag As String, kw As String, Optional n As Integer = 1) As Task
        Dim i As Integer
        Dim j As Integer
        Dim count As Integer
        stat = 0
        ' Double quotes are removed from both the pattern and the HTML, so attribute quoting does
        ' not affect the match.
        kw = Replace(kw, """", "")
        Dim ret As String = Await view2.ExecuteScriptAsync("document.getElementsByTagName('" & tag & "').length;")
        count = CInt(ret)
        If count > 0 Then
            For j = 1 To count
                Dim rethtml As String = Await view2.ExecuteScriptAsync("document.getElementsByTagName('" & tag & "')[" & Trim(j - 1) & "].outerHTML;")
                If Replace(ConvHTML(rethtml), """", "") Like kw Then
                    i = i + 1
                    If i = n Then Exit For
                End If
            Next
        End If
        ' After Exit For, j is the 1-based position of the match. A finished loop leaves j at
        ' count + 1, and no elements leaves it at 0; both skip the click. For example, if count is
        ' 3 and the second element is the nth match, index 1 is clicked.
        If j >= 1 And j <= count Then
            Await view2.ExecuteScriptAsync("e=document.getElementsByTagName('" & tag & "')[" & Trim(j - 1) & "];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            stat = 1
        End If
    End Function
    Public TagNo As Integer
    ' Dispatch*/Click*がクリックしたら1
    Public stat As Integer
    ' スクリプト変数 e の要素をクリックするスクリプト
    Public Const Dispatch As String = "var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);"
    ''' <summary>
    ''' Searches like DispatchByText but does not click. The script returns the match index or -1.
    ''' </summary>
    Async Function FindTagByText(tag As String, txt As String, Optional n As Integer = 1) As Task
        Dim sb As New StringBuilder
        stat = 0
        sb.AppendLine("sw=0;no=0;result=0;")
        sb.AppendLine("for (let i = 0; i < document.getElementsByTagName('" & tag & "').length; i++)")
        sb.AppendLine("{")
        sb.AppendLine("    e=document.getElementsByTagName('" & tag & "')[i];")
        sb.AppendLine("    if(e.innerText=='" & EscapeJavaScriptString(txt) & "') {")
        sb.AppendLine("        no=no+1;")
        sb.AppendLine("        if(no=='" & n & "') {")
        sb.AppendLine("            sw=1;result=i;")
        sb.AppendLine("            break;")
        sb.AppendLine("        }")
        sb.AppendLine("    }")
        sb.AppendLine("}")
        sb.AppendLine("if (sw == 0) {")
        sb.AppendLine(" -1;")
        sb.AppendLine("}else{")
        sb.AppendLine(" result;")
        sb.AppendLine("}")
        Dim ret As String = Await view2.ExecuteScriptAsync(sb.ToString)
        TagNo = CInt(ret)
        ' After a miss TagNo is reset to 0, which is also the first element's index, so callers
        ' must check stat.
        If TagNo >= 0 Then
            stat = 1
        Else
            TagNo = 0
        End If
    End Function

    ''' <summary>
    ''' Sets ReturnCd to 1 when keyword1 matches and to 2 when keyword2 matches. It sets 8 once more
    ''' than Timeout milliseconds (measured by timeGetTime) have passed. keyword1 is tested first,
    ''' so it wins when both keywords appear.
    ''' </summary>
    Async Function EdgeCompleteS(keyword1 As String, Optional keyword2 As String = "", Optional Timeout As Integer = 0) As Task
        Dim Start2 As Long
        Dim body As String
        ReturnCd = 1
        If Timeout = 0 Then
            Timeout = ClassBase.m_option_timeout
        End If
        Await Sleep(500)

        Start2 = timeGetTime()
        Do While True
            body = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            If CompareHTML(body, keyword1) Then
                ReturnCd = 1
            ElseIf (keyword2 <> "") And CompareHTML(body, keyword2) Then
                ReturnCd = 2
            ElseIf (timeGetTime() - Start2) > Timeout Then
                ReturnCd = 8
            Else
                ' When nothing has matched and time remains, the body is read again at once, with
                ' no pause.
                Continue Do
            End If
            Exit Do
        Loop
    End Function

End Module
