' Reads the warning paragraph's text from the page in the WebView2 control and stores it, cleaned,
' in errmess, setting result to 0 when a message is present.
Option Compare Text
Imports Microsoft.Win32
Imports Microsoft.Web.WebView2.Core
Imports System.Runtime.CompilerServices

Partial Public Class ClassMonexE
    Inherits ClassBase
    Implements IClassMonexE

    Private Delegate Function D_EnumChildWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As IntPtr

    Public Async Function Check_ErrorDisplay() As Task

        ' ExecuteScriptAsync returns the script's value JSON-encoded, so text comes back quoted,
        ' with tabs and newlines as literal \t and \n sequences.
        txt = Await view2.CoreWebView2.ExecuteScriptAsync("e=document.querySelector('p.ico-cmn-warning.s-pr-15');e.innerText;")

        txt = Replace(txt, Chr(34), "") 'ダブルクオート 文字
        ' An empty or "null" result counts as no warning; Option Compare Text makes the "null"
        ' check case-insensitive.
        If txt <> "" And txt <> "null" Then
            result = 0
            txt = Replace(txt, "\t", "") 'エラータブ
            txt = Replace(txt, "\n", "") 'エラー改行
            txt = Replace(txt, Chr(34), "") 'ダブルクオート 文字
            errmess = txt
        Else
            errmess = ""
        End If
    End Function
End Class
