' Reads the page's message block text from the WebView2 view; if any remains after cleanup, stores
' it in errmess and sets result to 0, otherwise clears errmess.
Option Compare Text

Imports System.Security
Imports System.Web
Imports System.EventArgs
Imports System.Threading.Thread
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports Microsoft.Web.WebView2
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Imports System.Math
Imports Microsoft
Imports System.Runtime.InteropServices.ComTypes

Partial Public Class ClassGmoE
    Inherits ClassBase
    Implements IClassGmoE


    Public Async Function Check_ErrorDisplay() As Task

        ' The script result arrives JSON-encoded, with quotes and backslash escapes.
        txt = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('div#messageBlock').innerText;")

        ' Removes literal backslash pairs, quotes and spaces, e.g. "Bad id\n" becomes Badid.
        txt = Replace(txt, "\t", "")
        txt = Replace(txt, "\n", "")
        txt = Replace(txt, """", "")
        txt = Replace(txt, " ", "")

        If txt <> "" And txt <> "null" Then

            result = 0
            errmess = txt

        Else

            errmess = ""

        End If

    End Function

    Private Delegate Function D_EnumChildWindowsProc(hWnd As IntPtr, lParam As IntPtr) As IntPtr

End Class
