' Drives a page loaded in view2 by running script through ExecuteScriptAsync: it finds form
' elements by name or tag, fires synthetic click events on them and sets select options. Each
' public method reports its outcome only through the shared ErrCd field, 0 for success and 1 for
' no match. The shared html and txt fields hold the last text read back from the page. Text
' comparisons here ignore case.
Option Compare Text


Partial Public Class ClassSBIUS
    Inherits ClassBase
    Implements IClassSBIUS

    Private Delegate Function D_EnumChildWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As IntPtr


    Public Async Function KikanSitei(nm1 As String, nm2 As String, kigen As String) As Task
        ErrCd = 0
        ' With no deadline, the first element named nm1 is clicked and ErrCd stays 0.
        If kigen = "" Then
            Await view2.ExecuteScriptAsync("e=document.getElementsByName('" & nm1 & "')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Exit Function
        End If
        ' Takes characters 3–8 as yy/mm/dd pairs, so "12345678" becomes "34/56/78".
        kigen = Mid(kigen, 3, 2) & "/" & Mid(kigen, 5, 2) & "/" & Mid(kigen, 7, 2)
        html = Await view2.ExecuteScriptAsync("document.getElementsByName('" & nm2 & "')[0].outerHTML;")


        ' The third element named nm1 is clicked and the option selected only if the reformatted
        ' value appears in the select's HTML; otherwise ErrCd is 1.
        If InStr(html, kigen, CompareMethod.Text) > 0 Then
            Await view2.ExecuteScriptAsync("e=document.getElementsByName('" & nm1 & "')[2];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Await view2.ExecuteScriptAsync("document.querySelector('select[name=""" & nm2 & """]>option[value=""" & kigen & """]').selected=true;")
            Exit Function
        End If
        ErrCd = 1
    End Function

    Public Async Function KouzaSitei(kz As String) As Task
        Dim c As Integer
        Dim sts As Integer
        sts = 0
        c = CInt(Await view2.ExecuteScriptAsync("document.getElementsByTagName('input').length;"))
        For i = 0 To c - 1 Step 1
            txt = Await view2.ExecuteScriptAsync("document.getElementsByTagName('input')[" & i & "].parentElement.innerText;")
            ' A "特定預り" match clicks and stops the loop, while a "一般預り" match clicks and keeps
            ' scanning.
            If (kz = "" Or kz = "特定") AndAlso InStr(txt, "特定預り", CompareMethod.Text) > 0 Then
                Await view2.ExecuteScriptAsync("e=document.getElementsByTagName('input')[" & i & "];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                sts = 1
                Exit For
            ElseIf (kz = "" Or kz = "一般") AndAlso InStr(txt, "一般預り", CompareMethod.Text) > 0 Then
                Await view2.ExecuteScriptAsync("e=document.getElementsByTagName('input')[" & i & "];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                sts = 1
            End If
        Next
        ' And binds tighter than Or, so an empty kz always gives ErrCd 0, even when nothing
        ' matched.
        If sts = 1 Or sts = 0 And kz = "" Then
            ErrCd = 0
        Else
            ErrCd = 1
        End If
    End Function

    Public Async Function ShinyouKubun(nm As String, Tkubun As String) As Task
        Dim c As Integer
        Dim sts As Integer
        sts = 0
        If Tkubun = "1日" Then Tkubun = "日計り"

        c = CInt(Await view2.ExecuteScriptAsync("document.getElementsByName('" & nm & "').length;"))
        ' Every element whose label contains Tkubun is clicked, not only the first.
        For i = 0 To c - 1
            txt = Await view2.ExecuteScriptAsync("document.getElementsByName('" & nm & "')[" & i & "].parentElement.innerText;")

            If InStr(txt, Tkubun, CompareMethod.Text) > 0 Then
                Await view2.ExecuteScriptAsync("e=document.getElementsByName('" & nm & "')[" & i & "];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                sts = 1
            End If
        Next
        If sts = 1 Then
            ErrCd = 0
        Else
            ErrCd = 1
        End If
    End Function

End Class
