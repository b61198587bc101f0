Option Compare Text

Imports System.Threading
Imports Newtonsoft.Json

Partial Module ModuleUnion

#Region "入力・待機関数 (ClassMonexE.OrderEntryT)"
    ' The helpers below act on the current view2. Those called without Await run their script
    ' while pumping messages, since a WebView2 answers on the thread that waits for it. Each one
    ' picks, among the elements the selector matches from index i on (0 first), the n-th (1 first)
    ' that passes its test.

    ' timeGetTime of the last click, input or key sent to the page; WaitMinMilliSecond counts from it.
    Private m_lastAction As Long

    ''' <summary>Waits for the task while pumping messages and hands back its result.</summary>
    Friend Function PumpUntilDone(Of T)(task As Task(Of T)) As T
        Do Until task.IsCompleted
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Return task.Result
    End Function

    Private Function RunScript(script As String) As String
        Return PumpUntilDone(view2.ExecuteScriptAsync(script))
    End Function

    ' Runs the script on the chosen element (held in e) and hands back what it returns as text: ""
    ' when no element was chosen or it returns null. acts marks the time of an action on the page.
    Private Function RunOnElement(selector As String, i As Integer, n As Integer, test As String, script As String,
                                  Optional acts As Boolean = True) As String
        Dim ret As String = RunScript("(()=>{const e=[...document.querySelectorAll(" & JsonConvert.ToString(selector) & ")]" &
            ".slice(" & i & ").filter(" & test & ")[" & (n - 1) & "];if(!e)return [];return [(()=>{" & script & "})()];})();")
        Dim found = JsonConvert.DeserializeObject(Of List(Of String))(ret)
        If found Is Nothing OrElse found.Count = 0 Then Return ""
        If acts Then m_lastAction = timeGetTime()
        Return If(found(0), "")
    End Function

    Private Const CLICK_E As String = "e.dispatchEvent(new MouseEvent('click',{bubbles:true,cancelable:true,view:window}));"
    Private Const CHANGE_E As String = "e.dispatchEvent(new Event('input',{bubbles:true}));e.dispatchEvent(new Event('change',{bubbles:true}));"

    ''' <summary>
    ''' Clicks the element and returns the value of its attribute after the click ("" when the
    ''' element or the attribute is missing).
    ''' </summary>
    Public Function DispatchByHtml(selector As String, attribute As String, Optional i As Integer = 0, Optional n As Integer = 1) As String
        Return RunOnElement(selector, i, n, "e=>true", CLICK_E & "return e.getAttribute(" & JsonConvert.ToString(attribute) & ");")
    End Function

    ''' <summary>Clicks the element whose value is value and returns that value.</summary>
    Public Function DispatchByValue(selector As String, value As String, Optional i As Integer = 0, Optional n As Integer = 1) As String
        Return RunOnElement(selector, i, n, "e=>e.value==" & JsonConvert.ToString(value), CLICK_E & "return e.value;")
    End Function

    ''' <summary>
    ''' Clicks the radio button whose label contains text and returns its value.
    ''' </summary>
    Public Function DispatchByRadioLike(selector As String, text As String, Optional i As Integer = 0, Optional n As Integer = 1) As String
        Return RunOnElement(selector, i, n,
            "e=>((e.labels&&e.labels.length?e.labels[0]:e.parentElement)||e).innerText.includes(" & JsonConvert.ToString(text) & ")",
            "e.checked=true;" & CLICK_E & CHANGE_E & "return e.value;")
    End Function

    ''' <summary>
    ''' Writes text into the field as its value, leaves the focus there and returns the value the
    ''' field then holds.
    ''' </summary>
    Public Function DirectInput(selector As String, text As String, Optional i As Integer = 0, Optional n As Integer = 1) As String
        Return RunOnElement(selector, i, n, "e=>true", "e.focus();e.value=" & JsonConvert.ToString(text) & ";" & CHANGE_E & "return e.value;")
    End Function

    ''' <summary>The value of the first element the selector matches; setting it fires change.</summary>
    Public Property Value(selector As String) As String
        Get
            Return RunOnElement(selector, 0, 1, "e=>true", "return e.value;", False)
        End Get
        Set(text As String)
            RunOnElement(selector, 0, 1, "e=>true", "e.value=" & JsonConvert.ToString(text) & ";" & CHANGE_E & "return e.value;")
        End Set
    End Property

    ''' <summary>Sends keys (SendKeys notation, e.g. "{tab}") to the page's focused element.</summary>
    Public Sub SendKey(keys As String)
        view2.Focus()
        SendKeys.SendWait(keys)
        m_lastAction = timeGetTime()
    End Sub

    ''' <summary>Waits until the script's condition is true or ms have passed.</summary>
    Public Async Function WaitHtmlCompleteTimeout(js As String, ms As Integer) As Task
        Dim start As Long = timeGetTime()
        Do Until Await view2.ExecuteScriptAsync(js) = "true" OrElse timeGetTime() - start > ms
            Await Sleep(100)
        Loop
    End Function

    Public Async Function WaitHtmlComplete(js As String) As Task
        Await WaitHtmlCompleteTimeout(js, ClassBase.m_option_timeout)
    End Function

    Public Async Function WaitLoadComplete() As Task
        Await WaitHtmlComplete("document.readyState==='complete'")
    End Function

    ''' <summary>Waits until at least ms have passed since the last action on the page.</summary>
    Public Async Function WaitMinMilliSecond(ms As Integer) As Task
        Dim rest As Long = ms - (timeGetTime() - m_lastAction)
        If rest > 0 Then Await Sleep(rest)
    End Function
#End Region

End Module
