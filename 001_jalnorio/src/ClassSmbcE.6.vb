Option Compare Text
Option Strict Off
Option Explicit On
Imports Newtonsoft.Json.Linq
Imports System.Security.Cryptography

Partial Public Class ClassSmbcE
    Inherits ClassBase
    Implements IClassSmbcE

    Private Delegate Function D_EnumChildWindowsProc(hWnd As IntPtr, lParam As IntPtr) As IntPtr
    Public Async Function Check_ErrorDisplay() As Task
        txt = Await ModuleUnion.view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('td.err01_bg01').innerText;")
        ' Results arrive as JSON text; "null" means no error cell text.
        If Me.txt <> "null" Then
            ModuleUnion.result = -1
            ' JSON escapes tabs and newlines as backslash sequences; strip those and the
            ' surrounding quotes.
            Me.txt = Replace(Me.txt, "\t", "")
            Me.txt = Replace(Me.txt, "\n", "")
            Me.txt = Replace(Me.txt, """", "")
            ModuleUnion.errmess = Me.txt
        Else
            ModuleUnion.errmess = ""
        End If
    End Function

End Class
