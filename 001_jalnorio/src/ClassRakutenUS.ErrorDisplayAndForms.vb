' Drives the brokerage order pages in a WebView2 control by running JavaScript through
' view2.ExecuteScriptAsync and reading the JSON-encoded results it returns. Results go into shared
' class fields: errmess holds a Japanese failure text or an empty string, txt is reused as scratch
' space, and result, ErrCd, session_id and the two order-list URLs are left for later steps.
' Check_ErrorDisplay, 期間指定 and 口座指定 set errmess on every path, so callers read it after each call.
Option Compare Text
Option Strict Off
Option Explicit On
Imports Microsoft.Web.WebView2.Core
Imports System.Threading
Imports System.Web
Imports Newtonsoft.Json

Partial Public Class ClassRakutenUS
    Inherits ClassBase


    Private Delegate Function D_EnumChildWindowsProc(hWnd As IntPtr, lParam As IntPtr) As IntPtr

    Public Async Function Check_ErrorDisplay() As Task
        txt = Await view2.ExecuteScriptAsync("document.querySelector('#form > div.pcmm-art.pcmm-art-errpnl.pcmm-art--link.pcmm--is-mb-40').innerText;")
        ' Any text other than the JSON null is treated as an error message. The literal
        ' backslash-n and backslash-t escapes and the surrounding quotes of the JSON string are
        ' then stripped.
        If txt <> "null" Then
            result = 0
            txt = Replace(txt, "\n", "")
            txt = Replace(txt, "\t", "")
            txt = Replace(txt, """", "")
            errmess = txt
        Else
            errmess = ""
        End If
    End Function

    Public Async Function 期間指定(注文期限 As String, 種類 As Integer) As Task
        Dim 画面 As String
        Dim 期限名 As String
        Dim i As Integer
        Dim num As Integer

        errmess = ""
        ' 種類 = 1 targets the main order fields; any other value targets the set-prefixed fields.
        If 種類 = 1 Then
            画面 = "execCondCd"
            期限名 = "ordValDate"
        Else
            画面 = "setExecCondCd"
            期限名 = "setOrdValDate"
        End If

        If 注文期限 = "" Or 注文期限 = "本日中" Then
            Await view2.ExecuteScriptAsync("document.querySelector('select[name=" + 画面 + "]').value='1';")

        ElseIf 注文期限 = "今週中" Then
            Await view2.ExecuteScriptAsync("document.querySelector('select[name=" + 画面 + "]').value='2';")

        ElseIf IsNumeric(注文期限) Then
            ' Value 5 switches to a chosen date, and the date list is then scanned for a match.
            Await view2.ExecuteScriptAsync("document.querySelector('select[name=" + 画面 + "]').value='5';")
            Thread.Sleep(10)
            num = Await view2.ExecuteScriptAsync("document.querySelectorAll('select[name=" + 期限名 + "]>option').length;")
            For i = 1 To num
                txt = Await view2.ExecuteScriptAsync("document.querySelector('select[name=" + 期限名 + "]>option:nth-child(" + CStr(i) + ")').value;")
                ' A quoted value such as "YYYY-MM-DD" loses its hyphens, and Mid then skips the
                ' opening quote, leaving YYYYMMDD.
                txt = Mid(Replace(txt, "-", ""), 2, 8)
                If 注文期限 = txt Then
                    Await view2.ExecuteScriptAsync("document.querySelector('select[name=" + 期限名 + "]>option:nth-child(" + CStr(i) + ")').selected=true;")
                    Exit For
                End If
            Next
            ' If the loop finishes without Exit For, i ends at num + 1. This also covers an empty
            ' list, where num is 0 and i is 1.
            If i > num Then
                errmess = "失敗(指定できない注文期限)"
            End If
        Else
            errmess = "失敗(期間指定エラー)"
        End If
    End Function

    Public Async Function 口座指定(口座 As String) As Task
        Dim num As Integer
        Dim i As Integer
        Dim 指定文字列 As String
        errmess = ""
        指定文字列 = ""
        ' An empty 口座 leaves 指定文字列 empty, so only a radio button with an empty value would be
        ' clicked. No match sets no error.
        If 口座 <> "" And 口座 <> "特定" And 口座 <> "一般" Then
            errmess = "失敗(口座エラー)"
            Exit Function
        ElseIf 口座 = "特定" Then
            指定文字列 = "1"
        ElseIf 口座 = "一般" Then
            指定文字列 = "0"
        End If
        num = Await view2.ExecuteScriptAsync("document.getElementsByName('accountCd').length;")
        For i = 1 To num
            txt = Await view2.ExecuteScriptAsync("document.getElementsByName('accountCd')[" + CStr(i - 1) + "].value;")
            txt = Replace(txt, """", "")
            If txt = 指定文字列 Then
                ' A synthetic click event is dispatched so the page's own click handlers run.
                Await view2.ExecuteScriptAsync("e=document.getElementsByName('accountCd')[" + CStr(i - 1) + "];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Exit For
            End If
        Next
    End Function

    Public Async Function order_confirm() As Task
        ErrCd = 0
        ' The session ID is taken from the current URL first. The body HTML is used as a fallback.
        session_id = cutoff(view2.CoreWebView2.Source, "SessionID=", "?", 1, 0, 0)
        If session_id = "" Then
            html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerHTML;"))
            session_id = cutoff(html, "SessionID=", "?eventtype", 1, 0, 0)
        End If
        m_Genbutsu_Url = "https://member.rakuten-sec.co.jp/app/ord_jp_stk_req_lst.do;BV_SessionID=" + session_id + "?eventType=init&gmn=J&smn=05&lmn=01&fmn=01"
        m_Shinyou_Url = "https://member.rakuten-sec.co.jp/app/ord_jp_mgn_req_lst.do;BV_SessionID=" + session_id + "?eventType=init&gmn=J&smn=05&lmn=01&fmn=03"
    End Function

End Class
