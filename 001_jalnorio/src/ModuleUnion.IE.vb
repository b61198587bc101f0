Option Compare Text

Imports System.Text.RegularExpressions
Imports System.Threading
Imports MSHTML
Imports SHDocVw

''' <summary>
''' The Internet Explorer generation's shared pieces: the browser each IE class drives, and the page
''' helpers they call. The last ByRef argument of a helper is its error flag: 0 done, 1 failure.
''' </summary>
Partial Module ModuleUnion

    ' 各IEクラスが操作するブラウザー (Loginで作成、失敗・Logoutで Nothing)
    Public ObjIE_SBI As SHDocVw.InternetExplorer
    Public ObjIE_okasan As SHDocVw.InternetExplorer
    Public ObjIE_Tachibana As SHDocVw.InternetExplorer
    Public ObjIE_GMO As SHDocVw.InternetExplorer
    Public ObjIE_auKabucom As SHDocVw.InternetExplorer
    Public ObjIE_auKabucomPC As SHDocVw.InternetExplorer
    Public ObjIE_smbc As SHDocVw.InternetExplorer
    Public ObjIE_livestarPCN As SHDocVw.InternetExplorer
    Public ObjIE_MatsuiPCOneDay As SHDocVw.InternetExplorer

    Declare Function SetForegroundWindow Lib "user32" (ByVal hWnd As Integer) As Boolean

    ''' <summary>
    ''' Waits for objIE to finish loading (not Busy, READYSTATE_COMPLETE), polling every intrvl ms,
    ''' then, when 確認文 is given, for the page text to contain it. Returns 0 when loaded and 1 on
    ''' timeout: the marker is waited for up to timeout ms; the load itself up to m_option_timeout
    ''' ms, or timeout when that is larger.
    ''' </summary>
    Public Function IE_CompleteM(ByVal objIE As SHDocVw.InternetExplorer, Optional ByVal 確認文 As String = "", Optional ByVal intrvl As Integer = 10, Optional ByVal timeout As Integer = 10000) As Integer
        Dim start As Long = timeGetTime()
        Do While objIE.Busy Or objIE.ReadyState <> tagREADYSTATE.READYSTATE_COMPLETE
            If timeGetTime() - start > Math.Max(timeout, ClassBase.m_option_timeout) Then Return 1
            Application.DoEvents()
            Thread.Sleep(intrvl)
        Loop
        If 確認文 = "" Then Return 0

        start = timeGetTime()
        Do Until InStr(objIE.Document.body.innerText, 確認文) > 0
            If timeGetTime() - start > timeout Then Return 1
            Application.DoEvents()
            Thread.Sleep(intrvl)
        Loop
        Return 0
    End Function

    ''' <summary>
    ''' IE_CompleteM that also tells a failed page apart: 2 when the page cannot be read or is IE's
    ''' own error page (res://), 1 on timeout, 0 when loaded.
    ''' </summary>
    Public Function IE_CompleteL(ByVal objIE As SHDocVw.InternetExplorer, Optional ByVal 確認文 As String = "", Optional ByVal intrvl As Integer = 10, Optional ByVal timeout As Integer = 10000) As Integer
        Try
            Dim ret As Integer = IE_CompleteM(objIE, 確認文, intrvl, timeout)
            If objIE.LocationURL Like "res://*" Then Return 2
            Return ret
        Catch ex As Exception
            Return 2
        End Try
    End Function

    ''' <summary>
    ''' Waits for the page to load, with no marker. 0 for intrvl takes 10 ms; with a timeout of 0
    ''' the load is waited for up to m_option_timeout ms, as IE_CompleteM does.
    ''' </summary>
    Public Function IE_Complete(ByVal objIE As SHDocVw.InternetExplorer, ByVal intrvl As Integer, ByVal timeout As Integer) As Integer
        Return IE_CompleteM(objIE, "", If(intrvl = 0, 10, intrvl), timeout)
    End Function

    ''' <summary>
    ''' Sets objIE to Nothing when its window is gone (closed by the user or Quit), so the caller
    ''' logs in again.
    ''' </summary>
    Public Sub CheckObjIE(ByRef objIE As SHDocVw.InternetExplorer)
        If objIE Is Nothing Then Exit Sub
        Try
            If objIE.Document Is Nothing Then objIE = Nothing
        Catch ex As Exception
            objIE = Nothing
        End Try
    End Sub

    ' fld "name": the first element of that name; "ID": the element of that id
    Private Function FindElement(htdoc As HTMLDocument, fld As String, kw As String) As IHTMLElement
        If fld = "name" Then Return htdoc.getElementsByName(kw).item(0)
        If fld = "ID" Then Return htdoc.getElementById(kw)
        Return Nothing
    End Function

    ''' <summary>
    ''' Sets the value of the input found by name or ID (fld) kw. errsw is 1 when there is none.
    ''' </summary>
    Public Sub InputData(ByVal htdoc As HTMLDocument, ByVal fld As String, ByVal kw As String, ByVal data As String, ByRef errsw As Integer)
        Dim kw_input As HTMLInputElement = FindElement(htdoc, fld, kw)
        errsw = If(kw_input Is Nothing, 1, 0)
        If errsw = 0 Then kw_input.value = data
    End Sub

    ''' <summary>
    ''' Clicks the input or button found by name or ID (fld) kw. errsw is 1 when there is none.
    ''' </summary>
    Public Sub InputButtonClick(ByVal htdoc As HTMLDocument, ByVal fld As String, ByVal kw As String, ByRef errsw As Integer)
        Dim kw_button As IHTMLElement = FindElement(htdoc, fld, kw)
        errsw = If(kw_button Is Nothing, 1, 0)
        If errsw = 0 Then kw_button.click()
    End Sub

    ''' <summary>
    ''' Clicks the input named nm whose value is kw (a radio button). errsw is 1 when there is none.
    ''' </summary>
    Public Sub RadioClick(ByVal htdoc As HTMLDocument, ByVal nm As String, ByVal kw As String, ByRef errsw As Integer)
        errsw = 1
        For Each kw_input As HTMLInputElement In htdoc.getElementsByName(nm)
            If kw_input.value = kw Then
                kw_input.click()
                errsw = 0
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Selects, in the select named nm, the option whose value is kw. errsw is 1 when that select
    ''' or option is missing.
    ''' </summary>
    Public Sub SelectItem(ByVal htdoc As HTMLDocument, ByVal nm As String, ByVal kw As String, ByRef errsw As Integer)
        SelectOption(htdoc, nm, kw, False, errsw)
    End Sub

    ''' <summary>
    ''' SelectItem by the option's text instead of its value.
    ''' </summary>
    Public Sub SelectItemT(ByVal htdoc As HTMLDocument, ByVal nm As String, ByVal kw As String, ByRef errsw As Integer)
        SelectOption(htdoc, nm, kw, True, errsw)
    End Sub

    Private Sub SelectOption(htdoc As HTMLDocument, nm As String, kw As String, byText As Boolean, ByRef errsw As Integer)
        errsw = 1
        Dim kw_sl As HTMLSelectElement = htdoc.getElementsByName(nm).item(0)
        If kw_sl Is Nothing Then Exit Sub
        For Each kw_opt As HTMLOptionElement In kw_sl.getElementsByTagName("option")
            If If(byText, Trim(kw_opt.text), kw_opt.value) = kw Then
                kw_opt.selected = True
                errsw = 0
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clicks the first link whose image has alt text kw (fld "alt") or whose own text is kw (fld
    ''' "text"). errsw is 1 when there is none.
    ''' </summary>
    Public Sub anchorButtonClick(ByVal htdoc As HTMLDocument, ByVal fld As String, ByVal kw As String, ByRef errsw As Integer)
        errsw = 1
        For Each anchor As HTMLAnchorElement In htdoc.getElementsByTagName("a")
            Dim hit As Boolean = fld = "text" And Trim(anchor.innerText) = kw
            If fld = "alt" Then
                For Each img As IHTMLElement In anchor.getElementsByTagName("img")
                    hit = hit Or img.alt = kw
                Next
            End If
            If hit Then
                anchor.click()
                errsw = 0
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Waits up to ms for an element of tag whose outerHTML contains txt (e.g. "name=UserName").
    ''' </summary>
    Public Function TagWait(ByVal htdoc As HTMLDocument, ByVal tag As String, ByVal txt As String, ByVal ms As Integer) As Boolean
        Dim start As Long = timeGetTime()
        Do
            For Each ele As IHTMLElement In htdoc.getElementsByTagName(tag)
                If InStr(ele.outerHTML, txt) > 0 Then Return True
            Next
            Application.DoEvents()
            Thread.Sleep(10)
        Loop While timeGetTime() - start < ms
        Return False
    End Function

    ''' <summary>
    ''' Finds the first element of tag, from document position (sourceIndex) start on, whose
    ''' property fld ("innertext", "outerhtml" ...) contains kw, and puts its position in idx (the
    ''' index for document.all.item), or -1 when there is none.
    ''' </summary>
    Public Sub findtag(ByVal htdoc As HTMLDocument, ByVal tag As String, ByVal fld As String, ByVal kw As String, ByVal start As Integer, ByRef idx As Integer)
        idx = -1
        For Each ele As IHTMLElement In htdoc.getElementsByTagName(tag)
            If ele.sourceIndex >= start AndAlso InStr(CallByName(ele, fld, CallType.Get), kw) > 0 Then
                idx = ele.sourceIndex
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' The value of the n-th (from 0) option in a select's outerHTML, "" when there are fewer.
    ''' </summary>
    Public Function OptionValue(ByVal html As String, ByVal n As Integer) As String
        Dim m = Regex.Matches(html, "<option[^>]*?\svalue=(""([^""]*)""|([^\s>]*))", RegexOptions.IgnoreCase)
        If n < 0 Or n >= m.Count Then Return ""
        Return m(n).Groups(2).Value & m(n).Groups(3).Value
    End Function

    ''' <summary>
    ''' The IE classes' error report: shows the class, method, the last trace point and the error,
    ''' and hands the same text back in OUT状態.
    ''' </summary>
    Public Sub PutErrorMessage(ByVal className As String, ByVal methodName As String, ByVal lastMessage As String, ByVal description As String, ByRef OUT状態 As String)
        OUT状態 = "予期しないエラーが発生しました。" & vbCrLf &
                  "クラス" & vbTab & className & vbCrLf &
                  "メソッド" & vbTab & methodName & vbCrLf &
                  "場所" & vbTab & lastMessage & vbCrLf &
                  "詳細" & vbTab & description
        DebugMsgBox(OUT状態, MsgBoxStyle.Critical Or CType(262144, MsgBoxStyle), "")
    End Sub

End Module
