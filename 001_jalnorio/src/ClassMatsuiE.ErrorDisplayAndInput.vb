' Reads and drives modal dialogs in the page hosted by the shared view2 WebView2 control.
' Check_ErrorDisplay reports an error through the class fields errmess and result. InputKB types a
' string by clicking on-screen key tiles.
Option Compare Text

Imports System.Web
Imports jalnorio.ModuleUnion
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Win32
Imports Newtonsoft.Json

Partial Public Class ClassMatsuiE
    Inherits ClassBase

    Private Delegate Function D_EnumChildWindowsProc(hWnd As IntPtr, lParam As IntPtr) As IntPtr

    Public Async Function Check_ErrorDisplay() As Task

        System.Threading.Thread.Sleep(m_option_sleep)

        txt = Await view2.ExecuteScriptAsync("document.querySelector('div.common-modal-title').innerText;")
        txt = Trimt(txt)

        ' If the title has no error word, errmess is cleared and result is left unchanged.
        If InStr(txt, "エラー", CompareMethod.Text) = 0 Then
            errmess = ""
            Exit Function
        End If

        txt = Await view2.ExecuteScriptAsync("document.querySelector('div.common-modal-contents').innerText;")

        txt = Trimt(txt)

        ' A result equal to the literal text "null" counts as no message, the same as an empty
        ' one.
        If txt <> "null" And txt <> "" Then
            result = 0
            errmess = txt
        Else
            errmess = ""
        End If

    End Function

    Public Async Function InputKB(pswd As String, id As String) As Task

        Dim i As Integer
        Dim sb As Text.StringBuilder

        Dim maxlen As Integer

        Dim bu As String

        maxlen = Len(pswd)

        Await view2.ExecuteScriptAsync(
            "document.querySelector('" & id & "').click();")

        ' Gives the key tiles time to appear after the field is clicked.
        System.Threading.Thread.Sleep(1000)

        For i = 1 To maxlen

            bu = Mid(pswd, i, 1)

            sb = New Text.StringBuilder

            Do

                sb.Length = 0
                sb.AppendLine("sw=0;")
                sb.AppendLine("es=document.querySelector('div.common-modal-contents');")
                sb.AppendLine("imax=es.querySelectorAll('div').length;")
                sb.AppendLine("for (let i = 0; i < imax; i++)")
                sb.AppendLine("{")
                sb.AppendLine("  e=es.querySelectorAll('div')[i];")
                sb.AppendLine("  cls=e.className;")
                sb.AppendLine("  str=e.innerText;")
                ' The character is JavaScript-encoded so quotes or backslashes in pswd cannot
                ' break the string literal. The tile's class must be exactly letter or character.
                sb.AppendLine("  if(str=='" & HttpUtility.JavaScriptStringEncode(bu) & "' && (cls=='letter' || cls=='character')) {")
                sb.AppendLine("    sw=1;")
                sb.AppendLine("    e.click();")
                sb.AppendLine("    break;")
                sb.AppendLine("  }")
                sb.AppendLine("}")
                sb.AppendLine("sw;")

                ' The script's final expression sw is the returned value. A "1" means a tile was
                ' clicked, so the loop ends. Otherwise it polls again every 100 ms, with no retry
                ' limit.
                If Await view2.ExecuteScriptAsync(sb.ToString()) = "1" Then Exit Do

                System.Threading.Thread.Sleep(100)

            Loop

        Next

    End Function

End Class
