Option Compare Text

Imports System.Threading.Tasks
Imports Microsoft.VisualBasic.CallType
Imports System.Web

Partial Public Class ClassOkasanE
    Inherits ClassBase
    Implements IClassOkasanE


    Private Delegate Function D_EnumChildWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As IntPtr

    ''' <summary>
    ''' Reads the page's error_display text through WebView2; a non-empty message sets result to 0
    ''' and fills errmess, otherwise errmess is cleared.
    ''' </summary>
    Public Async Function Check_ErrorDisplay() As Task
        txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.getElementById('error_display');e.innerText;")
        ' The script result is JSON-encoded, so an empty text comes back as two quote characters;
        ' stripping them lets that case count as empty.
        If (Replace(txt, """", "") <> "") Then
            result = 0
            ' The JSON escapes \t and \n arrive as literal backslash sequences and are dropped
            ' here rather than decoded.
            txt = Replace(txt, "\t", "")
            txt = Replace(txt, "\n", "")
            txt = Replace(txt, """", "")
            errmess = txt
        Else
            errmess = ""
        End If
    End Function

End Class
