' Helpers that drive the WebView2 control view2: they wait for pages by polling the body HTML for
' a keyword or a CSS selector for an element, and click links or elements by their text.
' InitializeAsync has to run first, because every other call reaches view2.CoreWebView2 or its
' scripts. The wait methods leave ReturnCd at 1 on success or 8 on timeout, EdgeCompleteE also
' stores its last elapsed poll time in tm, and DispatchByText1 sets stat to 1 only after it
' clicks. Option Compare Text makes the <>, InStr and Like comparisons here case-insensitive.
Option Compare Text

Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports System.Web
Imports System.Windows.Forms
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Http
Imports System.Net.Http.Headers

Partial Module ModuleUnion

#Region "DOM basic function 2023-01-01"
    ' EdgeCompleteEの経過ミリ秒
    Public tm As Long

    ''' <summary>
    ''' A millisecond counter; callers subtract two readings.
    ''' </summary>
    Public Function timeGetTime() As Long
        ' Stopwatch ticks are divided by ticks per millisecond, so a frequency of 10,000,000 gives
        ' 10,000 ticks per ms; the absolute value means nothing, only differences do.
        Return Stopwatch.GetTimestamp() \ (Stopwatch.Frequency \ 1000)
    End Function

    ''' <summary>
    ''' Undoes the JSON escaping of &lt;, &gt;, &amp; and double quotes in what ExecuteScriptAsync
    ''' returns. Callers strip \t, \n and the outer quotes themselves.
    ''' </summary>
    Public Function ConvHTML(s As String) As String
        s = Replace(s, "\u003C", "<", , , CompareMethod.Text)
        s = Replace(s, "\u003E", ">", , , CompareMethod.Text)
        s = Replace(s, "\u0026", "&", , , CompareMethod.Text)
        Return Replace(s, "\""", """")
    End Function

    ''' <summary>
    ''' True when html contains kw, ignoring case.
    ''' </summary>
    Public Function CompareHTML(html As String, kw As String) As Boolean
        ' InStr returns a 1-based position or 0, so an empty kw would count as a match.
        Return InStr(html, kw, CompareMethod.Text) > 0
    End Function

    ''' <summary>
    ''' Escapes text for a '...' literal in a script.
    ''' </summary>
    Public Function EscapeJavaScriptString(s As String) As String
        Return HttpUtility.JavaScriptStringEncode(s)
    End Function

    Public Async Function InitializeAsync() As Task

        ' WebView Initialize -----------------------
        If view2.CoreWebView2 Is Nothing Then
            ' Runs only once; if CreateEnv gives Nothing, WebView2 falls back to its default
            ' environment.
            Dim env = CreateEnv()
            If env IsNot Nothing Then
                Await view2.EnsureCoreWebView2Async(env)
            Else
                Await view2.EnsureCoreWebView2Async()
            End If
        End If


    End Function
    ' ページ読み終わりまで待機 (本来のセレクタオプションで使うべきオプション引数) 2023-01-01 (ほとんど使われることはないはず)
    Public Async Function EdgeComplete(Optional keyword As String = "",
                                       Optional ByVal Timeout1 As Integer = 0,
                                       Optional ByVal Timeout2 As Integer = 0) As Task

        Dim WaitTimeout As Integer
        Dim WTS As Long
        WaitTimeout = Timeout1
        ReturnCd = 1

        If WaitTimeout = 0 Then WaitTimeout = ClassBase.m_option_timeout
        ' Defaults: for m_option_timeout 10000, the navigation wait is 10000 ms and the polling
        ' limit is 5000 ms.
        If Timeout2 = 0 Then Timeout2 = ClassBase.m_option_timeout * 0.5

        Dim src = view2.CoreWebView2.Source
        ' The script result is thrown away; the round trip only gives navigation time to change
        ' Source.
        Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

        ' The full WaitTimeout is spent only when the URL changed during that round trip.
        If src <> view2.CoreWebView2.Source Then
            Await Sleep(WaitTimeout)
        End If
        Await Sleep(500)
        ' The clock starts after the fixed waits, so Timeout2 limits only the polling below.
        WTS = timeGetTime
        ' With no keyword the method ends here with ReturnCd 1.
        If keyword = "" Then Exit Function
RETURN_TOP:
        ' There is no delay between polls, so the loop issues script calls back to back until the
        ' keyword appears or Timeout2 ms pass.
        Dim strHtml = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

        If CompareHTML(strHtml, keyword) Then
            ReturnCd = 1
        Else
            If timeGetTime - WTS > Timeout2 Then
                ReturnCd = 8   '2023-07-17
                Exit Function
            End If
            GoTo RETURN_TOP
        End If


    End Function
    ' ページ読み終わりまで待機 (新しいセレクタオプション) 2023-01-01
    Public Async Function EdgeCompleteE(Selector As String,
                                       Optional ByVal Timeout1 As Integer = 0,
                                       Optional ByVal Timeout2 As Integer = 0) As Task
        Dim WaitTimeout As Integer
        Dim WTS As Long
        WaitTimeout = Timeout1
        ReturnCd = 1

        If WaitTimeout = 0 Then WaitTimeout = ClassBase.m_option_timeout
        If Timeout2 = 0 Then Timeout2 = ClassBase.m_option_timeout * 0.5

        Dim src = view2.CoreWebView2.Source
        Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

        If src <> view2.CoreWebView2.Source Then
            Await Sleep(WaitTimeout)
        End If
        Await Sleep(500)
        WTS = timeGetTime
        If Selector = "" Then Exit Function
RETURN_TOP:

        ' Any result other than the text null counts as found.
        Dim strHtml = Await view2.CoreWebView2.ExecuteScriptAsync("e=document.querySelector('" & Selector & "');e.outerHTML;")
        If strHtml <> "null" Then
            ReturnCd = 1
        Else
            ' tm keeps the elapsed time of the latest failed poll, so it still holds a value after
            ' a timeout.
            tm = timeGetTime - WTS
            If timeGetTime - WTS > Timeout2 Then
                ReturnCd = 8
                Exit Function
            End If
            GoTo RETURN_TOP
        End If

    End Function
    ' NOWAIT 2022.08.21
    Public Async Function Sleep(ms As Integer) As Task
        ' Task.Delay lets callers wait without blocking the UI thread.
        Await Task.Delay(ms)
    End Function
    '----------------------------------
    Public Async Function Anchor_click_byText(ByVal txt As String) As Task
        Dim js As New StringBuilder
        ' document.links covers a and area elements that have an href.
        js.AppendLine("for (let i = 0; i < document.links.length; i++)")
        js.AppendLine("{")
        js.AppendLine("  str=document.links[i].innerText")
        ' Only an exact text match is clicked, and only the first one.
        js.AppendLine("  if(str=='" & EscapeJavaScriptString(txt) & "') {")
        js.AppendLine("    document.links[i].click();")
        js.AppendLine("    break;")
        js.AppendLine("  }")
        js.AppendLine("}")
        Await view2.ExecuteScriptAsync(js.ToString)

    End Function

    '--------------------------------------------------------------------------------
    '   ROOTからエレメントを取得 基本運用はDispatchByText3を使用する
    '-------------------------------------------------------------------------------
    Public Async Function DispatchByText1(ByVal tag As String,
                                          ByVal kw As String,
                                          Optional ByVal n As Integer = 1) As Task
        Dim i As Integer = 0
        Dim cnt As Integer
        Dim strVal As String
        Dim tagCnt As Integer

        cnt = 0
        stat = 0

        ' Quotes are stripped from both kw and each innerText result, which comes back as a quoted
        ' JSON string, before the Like test; kw works as a Like pattern with * ? # and [].
        kw = Replace(kw, ControlChars.Quote, "")
        strVal = Await view2.ExecuteScriptAsync("document.getElementsByTagName('" & tag & "').length;")

        tagCnt = strVal

        If tagCnt <= 0 Then Exit Function

        ' i is 1-based and the element index is i-1; with n=2 and matches at elements 0 and 3, the
        ' loop exits with i=4 and element 3 is clicked.
        For i = 1 To tagCnt
            strVal = Await view2.ExecuteScriptAsync("document.getElementsByTagName('" & tag & "')[" & Trim(i - 1) & "].innerText;")
            strVal = Replace(strVal, ControlChars.Quote, "")
            If strVal Like kw Then
                cnt += 1
                If cnt = n Then Exit For
            End If
        Next
        ' With no nth match the loop leaves i at tagCnt+1, so nothing is clicked and stat stays 0.
        If i > tagCnt Then Exit Function

        ' The synthetic click does not bubble (false) and is cancelable (true).
        Await view2.ExecuteScriptAsync("e=document.getElementsByTagName('" & tag & "')[" & Trim(i - 1) & "];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
        stat = 1

    End Function

#End Region

End Module
