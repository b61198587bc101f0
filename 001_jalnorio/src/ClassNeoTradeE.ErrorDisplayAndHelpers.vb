Option Compare Text

Imports System.Runtime.InteropServices
Imports System.Threading.Tasks
Imports System.Web
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json


Partial Public Class ClassNeoTradeE
    Inherits ClassBase
    Implements IClassNeoTradeE

    Private Delegate Function D_EnumChildWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As IntPtr

    Public Async Function Check_ErrorDisplay() As Task
        txt = Await view2.CoreWebView2.ExecuteScriptAsync(
            "var e=document.getElementById('error_display');e.innerText;")
        If txt = Nothing Then
            errmess = ""
        Else
            '"などを削除
            txt = Replace(txt, """", "")
            ' A JSON result of null or an empty string means no error text is shown.
            If txt <> "" And txt <> "null" Then
                ' result is set to 0 only when error text is found; otherwise it is left
                ' unchanged.
                result = 0
                txt = Replace(txt, "\t", "")
                txt = Replace(txt, "\n", "")
                txt = Replace(txt, """", "")
                errmess = txt
            Else
                errmess = ""
            End If
        End If
    End Function
    Public Async Function EdgeCompleteN(Optional keyword As String = "", Optional Timeout1 As Integer = 0, Optional Timeout2 As Integer = 2000) As Task
        Dim h_source, txt As Object
        Dim s1 As Long
        If Timeout1 = 0 Then
            Timeout1 = m_option_timeout
        End If
        h_source = view2.CoreWebView2.Source
        txt = Await view2.CoreWebView2.ExecuteScriptAsync(
            "var e=document.querySelector('body');e.outerHTML;")
        ' The load wait runs only if the URL changed while the script ran; 1 means loaded, 9 means
        ' Timeout1 expired.
        If h_source <> view2.CoreWebView2.Source Then
            Await Task.Run(Sub()
                               If condition.Wait(Timeout1) = True Then
                                   ReturnCd = 1
                               Else
                                   ReturnCd = 9
                               End If
                           End Sub)
        End If
        'ページロード完了にはしばらく時間がかかる？
        Await Sleep(500)
        s1 = timeGetTime()
        If keyword = "" Then Return
        Do
            txt = Await view2.CoreWebView2.ExecuteScriptAsync(
            "var e=document.querySelector('body');e.outerHTML;")
            ' The script result arrives JSON-encoded, so tabs appear as the two characters \t and
            ' text is quoted; both are stripped before matching. Option Compare Text makes the
            ' keyword match case-insensitive.
            If InStr(Replace(Replace(ConvHTML(txt), "\t", ""), """", ""), keyword) > 0 Then
                ReturnCd = 1
                Exit Do
            End If
            ' Timeout2 is in milliseconds; 8 means the keyword never appeared.
            If timeGetTime - s1 > Timeout2 Then
                ReturnCd = 8
                Exit Do
            End If
        Loop
    End Function

    ''' <summary>
    ''' EdgeCompleteN's wait for a page load. Nothing resets it, so that wait passes at once and
    ''' EdgeCompleteN's own pause and keyword loop do the waiting.
    ''' </summary>
    Private ReadOnly condition As New Threading.ManualResetEventSlim(True)

    ''' <summary>
    ''' With aキャッシュクリア, clears the browser's disk cache so the next pages come fresh from the
    ''' site (the order pages must not show a cached state). A failure leaves ReturnCd 8.
    ''' </summary>
    Private Sub ClearCache(aキャッシュクリア As Boolean)
        If Not aキャッシュクリア Then Return
        DebugPrint("ClassNeoTradeE::CashClear", "Log.txt")
        Try
            view2.CoreWebView2.Profile.ClearBrowsingDataAsync(CoreWebView2BrowsingDataKinds.DiskCache)
        Catch ex As Exception
            DebugPrint("ClassNeoTradeE::CashClear " & ex.Message, "Log.txt")
            ReturnCd = 8
        End Try
    End Sub

    ''' <summary>
    ''' Selects the execution code (010 成行, 011 指値, 271 不成 ...) in the order form's
    ''' {mode}_ecop_limit list; an execution without a code leaves the list as the page has it.
    ''' </summary>
    Private Async Function SetEcopLimitAsync(mode As String, time As String, a執行 As String, caller As String) As Task
        DebugPrint("ClassNeoTradeE::" & caller & " ecop_limit=" & time & " 執行=" & a執行, "Log.txt")
        If time = "" Then Return
        Await view2.ExecuteScriptAsync("document.getElementsByName('" & mode & "_ecop_limit')[0].value='" & time & "';")
    End Function

End Class
