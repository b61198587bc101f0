' Drives the page in view2 by running JavaScript through ExecuteScriptAsync. ClickByText clicks
' the nth element of a tag whose text matches a Like pattern, and GetHrefByText stores in PUrl the
' href of the nth element whose text matches exactly. Both reset stat to 0 and set it to 1 only on
' success, so callers check stat after awaiting. Option Compare Text makes the Like test
' case-insensitive.
Option Compare Text
Imports System.Web.Script.Serialization
Imports Microsoft.Office.Interop.Excel
Imports System.Text
Imports Newtonsoft.Json
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json.Linq
Imports System.Web
Imports System.Threading.Tasks
Imports System.Runtime.CompilerServices

Partial Module ModuleUnion
#Region "SBI 追加関数 2024.06.02"
    ' GetHrefByTextが見つけたhref
    Public PUrl As String
    Public Async Function ClickByText(tag As String, kw As String, Optional n As Integer = 1) As Task
        Dim hits As Integer = 0
        stat = 0
        ' Escaping stops a quote in tag from closing the single-quoted JavaScript literal.
        tag = HttpUtility.JavaScriptStringEncode(tag)
        kw = Replace(kw, chr(34), "") 'kw前後の「"」削除
        ' ExecuteScriptAsync returns JSON text, and the count converts to Integer implicitly. With
        ' no such tag the result is 0, so the loop is skipped, rows stays 1 and nothing is
        ' clicked.
        Dim maxrows As Integer = Await view2.ExecuteScriptAsync("document.getElementsByTagName('" & tag & "').length;")
        Dim rows As Integer = 1
        If maxrows > 0 Then
            For rows = 1 To maxrows
                Dim [text] As String = Await view2.ExecuteScriptAsync("document.getElementsByTagName('" & tag & "')[" & Trim(rows - 1) & "].innerText;")
                Dim html As String = Await view2.ExecuteScriptAsync("document.getElementsByTagName('" & tag & "')[" & Trim(rows - 1) & "].outerHTML;")
                ' Results arrive JSON-quoted, so every double quote is stripped before the Like
                ' test, while escapes such as \n stay literal.
                [text] = Replace([text], chr(34), "") 'text前後の「"」削除
                If [text] Like kw Then
                    hits = hits + 1
                    If hits = n Then
                        Exit For
                    End If
                End If
            Next
        End If
        ' When the loop ends without an nth hit, rows is maxrows+1, so this test means the element
        ' was found. For example, with maxrows=3, n=2 and matches at indexes 0 and 2, the loop
        ' exits at rows=3 and element 2 is clicked.
        If rows <= maxrows Then
            Await view2.ExecuteScriptAsync("e=document.getElementsByTagName('" & tag & "')[" & Trim(rows - 1) & "];e.click();")
            stat = 1
        End If
    End Function
    Public Async Function GetHrefByText(tag As String, txt As String, Optional n As Integer = 1) As Task
        stat = 0
        tag = HttpUtility.JavaScriptStringEncode(tag)
        txt = HttpUtility.JavaScriptStringEncode(txt)
        Dim sb As StringBuilder = New StringBuilder
        sb.AppendLine("sw=0;no=0;")
        sb.AppendLine("for (let i = 0; i < document.getElementsByTagName('" & tag & "').length; i++)")
        sb.AppendLine("{")
        sb.AppendLine("    e=document.getElementsByTagName('" & tag & "')[i];")
        sb.AppendLine("    if(e.innerText=='" & txt & "') {")
        sb.AppendLine("        no=no+1;")
        ' Loose equality compares the number no with the quoted n, so 2=='2' holds.
        sb.AppendLine("        if(no=='" & n & "') {")
        sb.AppendLine("            sw=1;")
        sb.AppendLine("            break;")
        sb.AppendLine("        }")
        sb.AppendLine("    }")
        sb.AppendLine("}")
        sb.AppendLine("sw==1 ? e.href : '';")

        Dim url As String = Await view2.ExecuteScriptAsync(sb.ToString)
        ' An empty JSON string "" becomes empty once the quotes are stripped, which leaves stat at
        ' 0.
        PUrl = Replace(url, chr(34), "") 'url前後の「"」削除
        If PUrl <> "" Then stat = 1
    End Function
#End Region

    ''' <summary>
    ''' These are callback signatures that take a window handle and an lParam. They differ only in
    ''' return type, so each must match the native callback it is marshalled to.
    ''' </summary>
    Public Delegate Function D_EnumChildWindowsProc(hWnd As IntPtr, lParam As IntPtr) As IntPtr
    Public Delegate Function EnumWindowsDelegate(hWnd As IntPtr, lparam As IntPtr) As Boolean
End Module
