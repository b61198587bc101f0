' Reads the outcome of pages driven through a WebView2 view and hosts the popups a passkey sign-in
' opens. The check routines run page script through ExecuteScriptAsync, whose results come back
' JSON-encoded, so each one strips quotes and treats "null" as no message before setting result,
' ReturnCd, errmess or Out状態. EdgeCompleteJ polls until the page matches, a message appears or the
' timeout passes. TachibanaPasskeyPopup is attached to a CoreWebView2 and turns popup requests
' from the allowed hosts into child forms, which Dispose closes. Text compare mode makes the
' string equality tests here case-insensitive.
Option Compare Text

Imports System.Net.Security

Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Web.HttpUtility
Imports System.Windows.Forms
Imports Newtonsoft.Json.Linq


Partial Public Class ClassTachibanaE
    Inherits ClassBase

    Private Delegate Function D_EnumChildWindowsProc(hWnd As IntPtr, lParam As IntPtr) As IntPtr


    '********************************************************************************
    '   Check_ErrorDisplay エラー表示エリア
    '********************************************************************************    
    Async Function Check_ErrorDisplay() As Task
        ' ExecuteScriptAsync returns the value JSON-encoded, so an empty area comes back as two
        ' quote characters and strips to "".
        txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.getElementById('errorMessageArea');" &
                                                            "e.innerText;")
        ' Only a real message sets result to 0; with no message result keeps whatever value it
        ' already had.
        If Replace(txt, ControlChars.Quote, "") <> "" And txt <> "null" Then
            result = 0
            errmess = "失敗(" & Replace(txt, ControlChars.Quote, "") & ")"
        Else
            errmess = "失敗(-)"
        End If
    End Function

    '********************************************************************************
    '   EdgeCompleteJ Waitの呼び出し
    '********************************************************************************
    Async Function EdgeCompleteJ(Optional keyword As String = "") As Task
        ' The waits are measured in timeGetTime milliseconds and compared with m_option_timeout.
        Await Sleep(100)                           ' これ入れないであれこれ動かない
        Dim t1 As Long = timeGetTime()
        ' The loop runs the two scripts back to back with no pause between rounds.
        Do
            Dim s As String = Await view2.CoreWebView2.ExecuteScriptAsync("e=document.querySelector('body');" &
                                                                          "e.outerHTML;")
            txt = Await view2.CoreWebView2.ExecuteScriptAsync("e=document.getElementById('errorMessageArea').innerText;")
            ' A keyword match is tested first, so a page that both matches and shows a message
            ' returns 1, not 8.
            If CompareHTML(s, keyword) = True Then
                ReturnCd = 1
                errmess = ""
                Exit Do
            ElseIf txt <> ControlChars.Quote + ControlChars.Quote And txt <> "null" Then
                ReturnCd = 8
                errmess = Replace(txt, ControlChars.Quote, "")
                Exit Do
            ElseIf timeGetTime() - t1 > m_option_timeout Then
                ReturnCd = 9
                errmess = "timeout"
                Exit Do
            End If
        Loop
    End Function

    '********************************************************************************
    '   Error_Check1 / Error_Check2 エラーメッセージエリアの判定
    '********************************************************************************
    ''' <summary>
    ''' Reads the errorMessageArea text (as ExecuteScriptAsync hands it back, JSON-quoted) of the
    ''' confirmation page after the order button: result 1 when no message is shown and the order
    ''' may go on, else ClassTachibana.ErrorMessageResult1's.
    ''' </summary>
    Private Sub Error_Check1(errorText As String, ByRef result As Integer, ByRef Out状態 As String)
        Dim areaText As String = ErrorAreaText(errorText)
        result = 1
        If areaText <> "" Then ClassTachibana.ErrorMessageResult1(areaText, result, Out状態)
    End Sub

    ''' <summary>
    ''' Reads the errorMessageArea text after 注文発注: any message gives -1 (受付時間外 named),
    ''' none gives 1.
    ''' </summary>
    Private Sub Error_Check2(errorText As String, ByRef result As Integer, ByRef Out状態 As String)
        Dim areaText As String = ErrorAreaText(errorText)
        result = 1
        If areaText = "" Then Exit Sub
        ' For example, "只今の時間帯は受付できません。" gives "失敗(受付時間外)" and result -1, while any other text is
        ' passed through unchanged.
        Out状態 = If(InStr(areaText, "只今の時間帯は受付できません") > 0, "失敗(受付時間外)", areaText)
        result = -1
    End Sub

    ''' <summary>
    ''' The message text of an ExecuteScriptAsync result: quotes and the escaped line breaks and
    ''' tabs dropped, "null" (no area) as "".
    ''' </summary>
    Private Shared Function ErrorAreaText(errorText As String) As String
        If errorText Is Nothing OrElse errorText = "null" Then Return ""
        ' The \n and \t removed are the two-character JSON escapes, not real control characters.
        ' For example, the raw result "残高不足\n" becomes 残高不足.
        Return Trim(Replace(Replace(Replace(errorText, ControlChars.Quote, ""), "\n", ""), "\t", ""))
    End Function

    ''' <summary>
    ''' The share count of a position row's text: the first number written before 株 (1,500株
    ''' gives 1500); 0 when the row names none.
    ''' </summary>
    Private Function GetKabusu(rowText As String) As Integer
        ' Only the first match counts, and spaces may come between the number and 株. Nothing is
        ' read as "".
        Dim m = Text.RegularExpressions.Regex.Match(If(rowText, ""), "([0-9,]+)\s*株")
        ' A number too large for Integer makes CInt throw OverflowException.
        Return If(m.Success, CInt(Replace(m.Groups(1).Value, ",", "")), 0)
    End Function

    '********************************************************************************
    '   パスキーログイン中の画面・フォーム・ブラウザープロセスの終了
    '********************************************************************************
    ' LoginT's wait loop itself sees the view or form go away and ends with -2; these only log.
    Private Sub PasskeyViewDisposed(sender As Object, e As EventArgs)
        DebugPrint("ClassTachibanaE::LoginT R:PASSKEY-VIEW-DISPOSED", "Log.txt")
    End Sub

    Private Sub PasskeyFormClosed(sender As Object, e As FormClosedEventArgs)
        DebugPrint("ClassTachibanaE::LoginT R:PASSKEY-FORM-CLOSED reason=" & e.CloseReason.ToString, "Log.txt")
    End Sub

    Private Sub PasskeyProcessFailed(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2ProcessFailedEventArgs)
        DebugPrint("ClassTachibanaE::LoginT R:PASSKEY-PROCESS-FAILED kind=" & e.ProcessFailedKind.ToString & " reason=" & e.Reason.ToString, "Log.txt")
    End Sub

    ' Windows' WebAuthn API (webauthn.dll), read by LoginT's passkey diagnostics.
    <DllImport("webauthn.dll")>
    Private Shared Function WebAuthNGetApiVersionNumber() As UInteger
    End Function

    ''' <summary>
    ''' Returns an HRESULT; the availability flag comes back through the ByRef argument, marshalled
    ''' as a 4-byte Win32 BOOL.
    ''' </summary>
    <DllImport("webauthn.dll")>
    Private Shared Function WebAuthNIsUserVerifyingPlatformAuthenticatorAvailable(<MarshalAs(UnmanagedType.Bool)> ByRef pbIsUserVerifyingPlatformAuthenticatorAvailable As Boolean) As Integer
    End Function

End Class

' パスキー認証 popup（Edge → WebView2 渡し）
Friend NotInheritable Class TachibanaPasskeyPopup
    Implements IDisposable

    ''' <summary>
    ''' owner is the parent of every popup form; log receives short tags and exception type names
    ''' only.
    ''' </summary>
    Private ReadOnly owner As Form
    Private ReadOnly log As Action(Of String)
    ''' <summary>
    ''' Each CoreWebView2 whose NewWindowRequested event is hooked; Dispose unhooks them.
    ''' </summary>
    Private ReadOnly registrations As New List(Of Microsoft.Web.WebView2.Core.CoreWebView2)
    Private ReadOnly popups As New List(Of Form)
    ''' <summary>
    ''' Set once by Dispose. After that Attach and NewWindow do nothing.
    ''' </summary>
    Private stopped As Boolean

    Public Sub New(owner As Form, log As Action(Of String))
        Me.owner = owner
        Me.log = log
    End Sub

    Private Shared Function Trusted(value As String) As Boolean
        Dim u As System.Uri = Nothing
        ' Needs an absolute https URI on the default port whose host is exactly one of the two
        ' names. For example, an address with :8443 or a subdomain of either host is rejected.
        Return System.Uri.TryCreate(value, System.UriKind.Absolute, u) AndAlso
            u.Scheme = "https" AndAlso
            u.IsDefaultPort AndAlso
            (u.Host = "tr2.e-shiten.jp" OrElse
            u.Host = "tachibanet.spotpath.cloud")
    End Function

    Public Sub Attach(core As Microsoft.Web.WebView2.Core.CoreWebView2)
        ' The Contains check stops a second subscription, which would make NewWindow run twice for
        ' each request.
        If Me.stopped OrElse Me.registrations.Contains(core) Then Return
        AddHandler core.NewWindowRequested, AddressOf NewWindow
        Me.registrations.Add(core)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Dispose may be called more than once; only the first call unhooks the events and closes
        ' the popups.
        If Me.stopped Then Return
        Me.stopped = True
        For Each core In Me.registrations
            Try
                RemoveHandler core.NewWindowRequested, AddressOf NewWindow
            Catch ex As Exception
                Me.log.Invoke("PASSKEY-POPUP-CLEANUP " & ex.GetType().Name)
            End Try
        Next
        Me.registrations.Clear()
        For Each form In Me.popups
            ' Forms the user already closed stay in the list, so disposed ones are skipped.
            If Not form.IsDisposed Then form.Close()
        Next
        Me.popups.Clear()
    End Sub

    Private Async Sub NewWindow(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2NewWindowRequestedEventArgs)
        Dim source As Microsoft.Web.WebView2.Core.CoreWebView2 = CType(sender, Microsoft.Web.WebView2.Core.CoreWebView2)
        ' Requests that fail these checks return without setting Handled, so WebView2 treats them
        ' as it would with no handler.
        If Me.stopped OrElse Not Trusted(source.Source) OrElse
            (e.Uri <> "about:blank" AndAlso Not Trusted(e.Uri)) Then Return
        ' The deferral keeps the request pending across the awaits below, until e.NewWindow is set
        ' in this handler.
        Dim deferral = e.GetDeferral()
        Dim form As Form = Nothing
        Try
            Me.log.Invoke("PASSKEY-POPUP-REQUEST target=" & If(e.Uri = "about:blank", "about:blank", New System.Uri(e.Uri).Host))
            form = New Form() With {.Text = "立花証券 パスキー認証", .Width = 1000, .Height = 800}
            Dim view = New Microsoft.Web.WebView2.WinForms.WebView2() With {.Dock = DockStyle.Fill}
            form.Controls.Add(view)
            Me.popups.Add(form)
            form.Show(Me.owner)
            ' The popup view is built on the opener's environment so that its CoreWebView2 can be
            ' handed back as e.NewWindow.
            Await view.EnsureCoreWebView2Async(source.Environment)
            ' Dispose or a user close can happen during the await. Marking the request handled
            ' without a NewWindow then drops the popup.
            If Me.stopped OrElse form.IsDisposed Then
                e.Handled = True
                Return
            End If
            ' Hooking the popup too means windows it opens in turn go through the same checks.
            Attach(view.CoreWebView2)
            If Me.stopped OrElse form.IsDisposed Then
                e.Handled = True
                Return
            End If
            ' A window.close() in the popup page closes the hosting form.
            AddHandler view.CoreWebView2.WindowCloseRequested, Sub(s As Object, args As Object) form.Close()
            e.NewWindow = view.CoreWebView2
            e.Handled = True
            Me.log.Invoke("PASSKEY-POPUP-ATTACHED")
        Catch ex As Exception
            Me.log.Invoke("PASSKEY-POPUP-SETUP-ERROR " & ex.GetType().Name)
            If form IsNot Nothing AndAlso Not form.IsDisposed Then
                form.Close()
            End If
        Finally
            Try
                ' Completed on every path, including the early returns and failures, so the
                ' request never stays pending.
                deferral.Complete()
            Catch ex As Exception
                Me.log.Invoke("PASSKEY-POPUP-DEFERRAL-ERROR " & ex.GetType().Name)
            End Try
        End Try
    End Sub
End Class
