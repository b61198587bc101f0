' Provides the shared base for the job classes. Option setters write Shared fields that every
' instance reads. DebugPrint fills a text buffer that callers fetch and clear. Order errors are
' made safe for logging and appended to a daily trace file. RunJob starts an asynchronous worker
' and pumps Windows messages on the calling thread until a done flag is set or the task ends; a
' faulted task goes through HandleOrderTaskFault to HandleOrderException, which logs it, builds a
' user message and may show a dialog. Option Compare Text makes string comparisons in this file,
' such as = and InStrRev, case-insensitive.
Option Compare Text
Imports System.Drawing
Imports System.Windows.Forms

Public Class ClassBase
    Implements IClassBase

    'D01 クラス初期化
    'D02 ＩＥ関連

    Public Const JALNORIO_VRESION = "jalnorio.dll : ver 1.3.56 build 20261114-171509"

    Public Const READYSTATE_COMPLETE As Integer = 4

    ''' <summary>
    ''' Shared and writable so that SetResultURL can redirect every instance at once. The constant
    ''' below holds the same initial text.
    ''' </summary>
    Public Shared RESUTPHP_URL As String = "https://www.results.example/result.php"
    Public Const RESUTPHP_URL_BASE = "https://www.results.example/result.php"

    ''' <summary>
    ''' These options are Shared. A setter called through any instance (Me.field) changes the value
    ''' that all instances in the process see.
    ''' </summary>
    Public Shared m_option_sleep As Integer ' ServerTime変化待ちミリ秒
    Public Shared m_option_timeout As Integer ' 応答（この時間が経っても前のタブから動かない）時間
    Public Shared m_option_ieview As Boolean ' IEの表示

    Public Shared m_option_Testmode As Boolean ' テストモード
    Public Shared m_option_slipnum As Integer ' スリッページ数
    Public Shared m_option_slipunit As String ' スリッページ単位
    Public Shared m_option_slip執行区分 As String ' スリッページ
    Public Shared m_option_規制措置 As Boolean ' 規制措置
    Public Shared m_option_指値自動調整 As Boolean '指値自動調整
    Public Shared m_option_余力不足時中断 As Boolean '余力不足中断
    Public Shared m_option_monex売却代金振替先 As String ' monex売却代金振替先
    Public Shared m_option_AutoLogoutMode As Integer '終了時ログアウト方法　-1,0,1:固定ログアウトモード無効、ログアウトしない、ログアウトする　　2:自動ログアウト有効
    Public Shared m_option_入札料金 As Boolean '入札料金を初期値にする
    Public Shared m_option_OrderVisualConfirm As Boolean 'Edge注文前目視確認
    Public Shared m_Path As String

    Public Shared m_option_MultiEdge As Boolean 'オプション

    ''' <summary>
    ''' One buffer is shared by all instances. DebugPrint either appends to it or replaces it,
    ''' depending on DiagnosticEnabled.
    ''' </summary>
    Protected Shared m_output_mess As String = ""

    ' ページ本文・テキストの作業領域
    Protected html As String
    Protected txt As String
    Protected ret As Object
    Protected TableHTML As String
    Protected js As New System.Text.StringBuilder
    ' GetPositionListの結果 (項目はタブ区切り、行はCRLF区切り)
    Protected Plist As String = ""
    ' 作業が終わると1 (FinishSWL: LoginT/logoutT、FinishSW: その他)
    Protected FinishSW As Integer
    Protected FinishSWL As Integer
    Protected FinishEdgeEnvResult As Integer
    Protected ErrCd As Integer

    ' Me.errmess と ModuleUnion.errmess は同じ値
    Protected Property errmess As String
        Get
            ' There is no backing field. Every instance reads and writes the single module-level
            ' value, so error text left by one job is still visible to the next.
            Return ModuleUnion.errmess
        End Get
        Set(value As String)
            ModuleUnion.errmess = value
        End Set
    End Property

    ''' <summary>
    ''' The common part of a job member: clears mess and result and the worker's done flag
    ''' (FinishSWL for LoginT/logoutT, FinishSW otherwise), starts the worker and pumps messages
    ''' until the flag is 1 or the task has ended (Excel calls on its STA thread and WebView2 needs
    ''' that thread's message loop, so the task is not waited on), then reports a faulted task.
    ''' The caller then hands back its own value (ReturnCd, result, Plist, mess ...).
    ''' </summary>
    Protected Sub RunJob(methodName As String, worker As Func(Of Threading.Tasks.Task), Optional login As Boolean = False)
        mess = ""
        result = 0
        ' Only the flag that the loop below watches is reset. The other flag keeps whatever value
        ' it last had.
        If login Then FinishSWL = 0 Else FinishSW = 0
        Dim t As Threading.Tasks.Task = worker()
        ' The loop also ends on t.IsCompleted, so a worker that returns or faults without setting
        ' the flag does not keep the caller waiting.
        Do Until If(login, FinishSWL, FinishSW) = 1 OrElse t.IsCompleted
            Application.DoEvents()
            ' Sleeping 1 ms between DoEvents calls keeps the wait from spinning the CPU at full
            ' speed.
            Threading.Thread.Sleep(1)
        Loop
        ' A login worker that faulted has not signed in, whatever ReturnCd it set before.
        If HandleOrderTaskFault(t, methodName, "worker") And login Then ReturnCd = 8
    End Sub
    ''' <summary>
    ''' This caps the debug buffer at 65536 characters. DebugPrint keeps the newest tail when the
    ''' buffer grows past it.
    ''' </summary>
    Private Const DIAGNOSTIC_BUFFER_LIMIT As Integer = 65536
    Private Const ORDER_TRACE_DIRECTORY As String = "C:\izaRSSAddin\logs"
    Private Const ORDER_TRACE_FILE_PREFIX As String = "izarss_order_trace_"
    ''' <summary>
    ''' Every successful log write removes trace files whose last write time is more than 7 days
    ''' before now.
    ''' </summary>
    Private Const ORDER_TRACE_RETENTION_DAYS As Integer = 7
    ''' <summary>
    ''' The value is read once, when the type is initialized. Changing the environment variable
    ''' later has no effect for the life of the process.
    ''' </summary>
    Friend Shared ReadOnly DiagnosticEnabled As Boolean = ReadDiagnosticEnabled()
    Private Shared ReadOnly m_orderTraceLock As New Object()

    ''' <summary>
    ''' Only the exact text "1" turns diagnostics on. "0", an unset variable (Nothing) and any other
    ''' value all leave them off.
    ''' </summary>
    Private Shared Function ReadDiagnosticEnabled() As Boolean
        Dim value = Environment.GetEnvironmentVariable("IZARSS_DIAGNOSTICS")
        If value = "1" Then
            Return True
        End If
        If value = "0" Then
            Return False
        End If
        Return False
    End Function

    ''' <summary>
    ''' The file name uses the local date at the moment of the call. Entries written after midnight
    ''' go to a new file, and a dialog message names the file for the day it was built.
    ''' </summary>
    Friend Shared Function GetOrderTracePath() As String
        Return IO.Path.Combine(ORDER_TRACE_DIRECTORY, ORDER_TRACE_FILE_PREFIX & DateTime.Now.ToString("yyyyMMdd") & ".log")
    End Function

    ''' <summary>
    ''' Turns CR, LF and tab into spaces so that each trace entry stays on one line. It then masks
    ''' the values of sensitive keys and truncates the text; maxLength is raised to at least 1.
    ''' Example: "user_id: 42, pin=1234" becomes "user_id:&lt;redacted&gt;, pin=&lt;redacted&gt;". A
    ''' value matches up to a comma, semicolon, whitespace or ')', or is a whole quoted string. A
    ''' 3000-character text with maxLength 2048 gives 2048 characters plus "...", so the result can
    ''' be up to 3 characters longer than maxLength.
    ''' </summary>
    Friend Shared Function SanitizeOrderTraceText(value As String, Optional maxLength As Integer = 2048) As String
        If maxLength < 1 Then
            maxLength = 1
        End If

        If String.IsNullOrEmpty(value) Then
            Return ""
        End If

        Try
            Dim result = value.Replace(ControlChars.Cr, " ").Replace(ControlChars.Lf, " ").Replace(ControlChars.Tab, " ")
            result = System.Text.RegularExpressions.Regex.Replace(result, "\b(password|passwd|pass|pin|token|secret|access[_-]?token|refresh[_-]?token|username|user[_-]?id|account[_-]?id)\s*([=:])\s*(""[^""]*""|'[^']*'|[^,;\s\)]+)", "$1$2<redacted>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            If result.Length > maxLength Then
                result = result.Substring(0, maxLength) & "..."
            End If
            Return result
        Catch
            Dim result = value.Replace(ControlChars.Cr, " ").Replace(ControlChars.Lf, " ").Replace(ControlChars.Tab, " ")
            If result.Length > maxLength Then
                result = result.Substring(0, maxLength) & "..."
            End If
            Return result
        End Try
    End Function

    ''' <summary>
    ''' Wraps the value in double quotes and turns any inner double quote into a single quote, so a
    ''' field cannot end early. For example, He said "no" becomes "He said 'no'". Nothing and ""
    ''' both become "".
    ''' </summary>
    Private Shared Function QuoteOrderTraceField(value As String, maxLength As Integer) As String
        Dim result = SanitizeOrderTraceText(value, maxLength).Replace("""", "'")
        Return """" & result & """"
    End Function

    ''' <summary>
    ''' Runs inside m_orderTraceLock after each append. It checks only files matching the prefix and
    ''' *.log. The first IO error ends the pass silently, so some old files may remain until the
    ''' next write.
    ''' </summary>
    Private Shared Sub CleanupOrderTraceFiles()
        Try
            Dim oldestAllowed = DateTime.Now.AddDays(-ORDER_TRACE_RETENTION_DAYS)
            For Each item In IO.Directory.GetFiles(ORDER_TRACE_DIRECTORY, ORDER_TRACE_FILE_PREFIX & "*.log")
                If IO.File.GetLastWriteTime(item) < oldestAllowed Then
                    IO.File.Delete(item)
                End If
            Next
        Catch
            ' Cleanup is best-effort. It must not interfere with order processing.
        End Try
    End Sub

    ''' <summary>
    ''' Builds one line of space-separated key=value pairs, with each text field quoted and capped
    ''' (message 2048, details 8192, the others 256). The hresult field appears only when it is
    ''' nonzero, as 8 hex digits; -1, for example, prints as hresult=0xFFFFFFFF.
    ''' </summary>
    Friend Shared Sub WriteOrderDiagnosticLog(className As String, methodName As String, phase As String,
                                              errorType As String, errorMessage As String, hresult As Integer,
                                              details As String)
        Try
            Dim logPath = GetOrderTracePath()
            Dim hresultText = ""
            If hresult <> 0 Then
                hresultText = " hresult=0x" & hresult.ToString("X8")
            End If
            ' The round-trip "o" format with the invariant culture records local time with its UTC
            ' offset.
            Dim message = "ts=" & DateTimeOffset.Now.ToString("o", Globalization.CultureInfo.InvariantCulture) &
                          " level=ERROR" &
                          " event=order.exception" &
                          " message=" & QuoteOrderTraceField(errorMessage, 2048) &
                          " class=" & QuoteOrderTraceField(className, 256) &
                          " method=" & QuoteOrderTraceField(methodName, 256) &
                          " phase=" & QuoteOrderTraceField(phase, 256) &
                          " type=" & QuoteOrderTraceField(errorType, 256) &
                          hresultText &
                          " details=" & QuoteOrderTraceField(details, 8192)

            ' The lock serializes the directory creation, the append and the cleanup across
            ' threads. Any failure in them is swallowed by the Catch below.
            SyncLock m_orderTraceLock
                IO.Directory.CreateDirectory(ORDER_TRACE_DIRECTORY)
                IO.File.AppendAllText(logPath, message & Environment.NewLine, System.Text.Encoding.UTF8)
                CleanupOrderTraceFiles()
            End SyncLock
        Catch
            ' Logging must not interfere with order processing.
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing exception is still recorded, with a placeholder type and message and hresult 0, so
    ''' no hresult field is written.
    ''' </summary>
    Friend Shared Sub WriteOrderExceptionLog(className As String, methodName As String, phase As String, ex As Exception)
        If ex Is Nothing Then
            WriteOrderDiagnosticLog(className, methodName, phase, "System.Exception", "例外情報なし", 0, "")
            Return
        End If

        WriteOrderDiagnosticLog(className, methodName, phase, ex.GetType().FullName, ex.Message, ex.HResult, ex.ToString())
    End Sub

    ''' <summary>
    ''' Writes the full ex.ToString() to the trace file but puts only the message, cut to 512
    ''' characters, into the user text. When resultUnknown is True it sets result to -2 and adds a
    ''' warning not to reorder. The text is returned even when showDialog is False, so callers such
    ''' as HandleOrderTaskFault can store it in mess.
    ''' </summary>
    Protected Function HandleOrderException(methodName As String, phase As String, ex As Exception,
                                            Optional resultUnknown As Boolean = False,
                                            Optional showDialog As Boolean = True) As String
        If resultUnknown Then
            result = -2
        End If

        Dim typeName = "System.Exception"
        Dim rawMessage = "例外情報なし"
        If ex IsNot Nothing Then
            typeName = ex.GetType().FullName
            rawMessage = ex.Message
        End If

        WriteOrderExceptionLog(Me.GetType().FullName, methodName, phase, ex)

        Dim detail = SanitizeOrderTraceText(rawMessage, 512)
        If String.IsNullOrEmpty(detail) Then
            detail = "詳細なし"
        End If

        Dim message = "予期しないエラーが発生しました。" & ControlChars.CrLf &
                      "クラス" & ControlChars.Tab & SanitizeOrderTraceText(Me.GetType().FullName, 256) & ControlChars.CrLf &
                      "メソッド" & ControlChars.Tab & SanitizeOrderTraceText(methodName, 256) & ControlChars.CrLf &
                      "場所" & ControlChars.Tab & SanitizeOrderTraceText(phase, 256) & ControlChars.CrLf &
                      "エラー" & ControlChars.Tab & SanitizeOrderTraceText(typeName, 256) & ControlChars.CrLf &
                      "詳細" & ControlChars.Tab & detail & ControlChars.CrLf
        If resultUnknown Then
            message &= "注文結果が不明なため、再発注せず注文履歴をご確認ください。" & ControlChars.CrLf
        End If
        message &= "詳細ログ" & ControlChars.Tab & GetOrderTracePath()

        If showDialog Then
            DebugMsgBox(message, MsgBoxStyle.Critical Or CType(262144, MsgBoxStyle), "")
        End If
        Return message
    End Function

    ''' <summary>
    ''' Returns False, and does nothing, when the task is Nothing, still running, finished normally
    ''' or canceled. task.Exception is an AggregateException, so the logged type is
    ''' System.AggregateException, and the inner exceptions show up only in the details field,
    ''' through ToString.
    ''' </summary>
    Protected Function HandleOrderTaskFault(task As Threading.Tasks.Task,
                                            methodName As String,
                                            phase As String,
                                            Optional resultUnknown As Boolean = False,
                                            Optional showDialog As Boolean = True) As Boolean
        If task Is Nothing OrElse Not task.IsFaulted Then
            Return False
        End If

        Dim ex As Exception = task.Exception
        If ex Is Nothing Then
            ex = New Exception("非同期処理が異常終了しました。")
        End If

        mess = HandleOrderException(methodName, phase, ex, resultUnknown, showDialog)
        Return True
    End Function

    Sub ClrDebugPrint()
        m_output_mess = ""
    End Sub

    ''' <summary>
    ''' With diagnostics on, each line is appended. With them off, the buffer holds only the latest
    ''' line. The buffer is then trimmed to its last 65536 characters: at 70000 characters, the
    ''' first 4464 are dropped.
    ''' </summary>
    Sub DebugPrint(mess As String)

        Dim output As String = mess + vbCrLf
        If DiagnosticEnabled Then
            m_output_mess = m_output_mess + output
        Else
            m_output_mess = output
        End If

        If m_output_mess.Length > DIAGNOSTIC_BUFFER_LIMIT Then
            m_output_mess = m_output_mess.Substring(m_output_mess.Length - DIAGNOSTIC_BUFFER_LIMIT)
        End If
    End Sub

    ''' <summary>
    ''' The second argument is not used. Output always goes through the one-argument overload.
    ''' </summary>
    Sub DebugPrint(mess As String, dummy As String)
        If DiagnosticEnabled Then
            DebugPrint(mess)
        Else
            DebugPrint(mess)
        End If
    End Sub

    ''' <summary>
    ''' The buffer is handed back only when diagnostics are on, but it is cleared in either case.
    ''' </summary>
    Sub GetDebugPrint(ByRef result As String)
        result = If(DiagnosticEnabled, m_output_mess, "")
        m_output_mess = ""
    End Sub

    Sub SetOptionSleep(ms As Integer)
        Me.m_option_sleep = ms
    End Sub

    Sub SetOptionMultiEdge(flag As Boolean)
        Me.m_option_MultiEdge = flag
    End Sub

    Sub SetOptionIEView(flag As Boolean)
        Me.m_option_ieview = flag
    End Sub

    Sub SetOptionTimeout(ms As Integer)
        Me.m_option_timeout = ms
    End Sub

    Sub SetOptionslipnum(n As Integer)
        Me.m_option_slipnum = n
    End Sub

    Sub SetOptionslipunit(unit As String)
        Me.m_option_slipunit = unit
    End Sub

    Sub SetOptionslipShikkoukubun(kubun As String)
        Me.m_option_slip執行区分 = kubun
    End Sub

    Sub SetOptionTestmode(flag As Boolean)
        Me.m_option_Testmode = flag
    End Sub

    Sub SetOptionKISEISOTI(flag As Boolean)
        Me.m_option_規制措置 = flag
    End Sub

    Sub SetOptionYORYOKUAbort(flag As Boolean)
        Me.m_option_余力不足時中断 = flag
    End Sub

    Sub SetOptionMonexFurikae(furikae As String)
        Me.m_option_monex売却代金振替先 = furikae
    End Sub


    Sub SetDownLoadFolder(Path As String)
        Me.m_Path = Path
    End Sub

    Sub SetOptionSashinejidouchousei(flag As Boolean)
        Me.m_option_指値自動調整 = flag
    End Sub

    ' -1 set auto log out mode enable
    '0-> do not logout
    '1-> logout
    Sub SetAutoLogoutMode(mode As Integer)
        Me.m_option_AutoLogoutMode = mode
    End Sub


    ''' <summary>
    ''' Sets both globals, so skipping dialogs also disables DebugMsgBox popups.
    ''' DebugMsgBox_PupupCtrl can later change the popup flag alone.
    ''' </summary>
    Sub SetOptionDialogSkip(flag As Boolean)
        g_option_ダイアログ非表示 = flag
        g_debugmsgbox_pupupdisable = flag
    End Sub

    Sub SetOptionNyousatsuRyoukin(flag As Boolean)
        Me.m_option_入札料金 = flag
    End Sub

    Sub SetOptionOrderVisualConfirm(flag As Boolean)
        Me.m_option_OrderVisualConfirm = flag
    End Sub
    Sub Excelを手前に設定()

    End Sub

    ''' <summary>
    ''' Shows a modeless, always-on-top window and polls for its answer instead of calling
    ''' ShowDialog. Button height is at least 24: a request for 16 gives 24-pixel buttons in a
    ''' 48-pixel panel. The result is True only for OK. Cancel, Esc and the title-bar close all give
    ''' False.
    ''' </summary>
    Protected Async Function ConfirmOrderVisualAsync(Optional buttonHeight As Integer = 32) As Task(Of Boolean)
        Dim buttonHeightClipped As Integer = Math.Max(24, buttonHeight)  ' 下限制限（例）
        Dim tcs = New Threading.Tasks.TaskCompletionSource(Of DialogResult)()

        Dim dlg = New Form With {
            .Text = "注文目視確認",
            .StartPosition = FormStartPosition.CenterScreen,
            .FormBorderStyle = FormBorderStyle.FixedDialog,
            .MaximizeBox = False,
            .MinimizeBox = False,
            .ClientSize = New Size(460, 160),
            .TopMost = True
        }

        Dim lbl = New Label With {
            .Text = "注文を目視確認して問題なければOKをクリックしてください",
            .TextAlign = ContentAlignment.MiddleCenter,
            .Dock = DockStyle.Fill
        }

        Dim buttonPanel = New FlowLayoutPanel With {
            .Dock = DockStyle.Bottom,
            .Height = buttonHeightClipped + 24,
            .FlowDirection = FlowDirection.RightToLeft,
            .Padding = New Padding(0, 10, 12, 0)
        }

        Dim btnOk = New Button With {
            .Text = "OK",
            .Width = 90,
            .Height = buttonHeightClipped,
            .AutoSize = False,
            .Padding = New Padding(0, 4, 0, 0),
            .TextAlign = ContentAlignment.MiddleCenter,
            .UseCompatibleTextRendering = True
        }
        AddHandler btnOk.Click, Sub()
                                    ' TrySetResult lets the first answer win. After OK, dlg.Close
                                    ' raises FormClosed, whose Cancel is then ignored.
                                    tcs.TrySetResult(DialogResult.OK)
                                    dlg.Close()
                                End Sub

        Dim btnCancel = New Button With {
            .Text = "キャンセル",
            .Width = 90,
            .Height = buttonHeightClipped,
            .AutoSize = False,
            .Padding = Padding.Empty,
            .TextAlign = ContentAlignment.MiddleCenter,
            .UseCompatibleTextRendering = True
        }
        AddHandler btnCancel.Click, Sub()
                                        tcs.TrySetResult(DialogResult.Cancel)
                                        dlg.Close()
                                    End Sub

        buttonPanel.Controls.Add(btnOk)
        buttonPanel.Controls.Add(btnCancel)

        dlg.Controls.Add(lbl)
        dlg.Controls.Add(buttonPanel)
        ' With these set, Enter chooses OK and Esc chooses Cancel.
        dlg.AcceptButton = btnOk
        dlg.CancelButton = btnCancel
        ' FormClosed covers closing from the title bar, which sets no result otherwise. It also
        ' disposes the form on every path.
        AddHandler dlg.FormClosed, Sub()
                                       tcs.TrySetResult(DialogResult.Cancel)
                                       dlg.Dispose()
                                   End Sub

        dlg.Show()
        dlg.Activate()

        ' Awaiting Task.Delay and calling DoEvents keep the caller's thread responsive while the
        ' window waits for input.
        While Not tcs.Task.IsCompleted
            Await Task.Delay(100)
            Application.DoEvents()
        End While

        ' Result does not block here, because the loop exits only after the task has completed.
        Return tcs.Task.Result = DialogResult.OK
    End Function

    ''' <summary>
    ''' Unlike GetDebugPrint, this returns the buffer whatever DiagnosticEnabled is, and leaves it
    ''' uncleared.
    ''' </summary>
    Function Getmessage() As String
        Return m_output_mess
    End Function

    ''' <summary>
    ''' Finds the last CRLF and the CRLF before it, and returns the text between them. For a buffer
    ''' holding "a" plus CRLF, last is 2, before_last is 0, and Mid returns "a".
    ''' </summary>
    Function last_message() As String
        Dim last, before_last As Integer

        last = InStrRev(m_output_mess, vbCrLf)
        before_last = InStrRev(m_output_mess, vbCrLf, last - 1)
        Return Mid(m_output_mess, before_last + 1, last - before_last - 1)
    End Function

    Function GetVersion() As String
        Return JALNORIO_VRESION
    End Function

    ' Call debugmsgbox
    Sub DebugMsgBox_PupupCtrl(popupdisable As Boolean)
        g_debugmsgbox_pupupdisable = popupdisable
    End Sub

    Sub DebugMsgBox_MailCtrl(mailenable As Boolean)
        g_debugmsgbox_mailenable = mailenable
    End Sub

    ' Result log URL chang
    Sub SetResultURL(aURL As String)
        ' Replaces the Shared URL, so every instance's JumpOrderComplatePageBase posts to the new
        ' address.
        RESUTPHP_URL = aURL
    End Sub

    ''' <summary>
    ''' Acts only while Form is visible, and stops view2 before the form is closed.
    ''' </summary>
    Sub Close()
        If Form.Visible Then
            view2.Stop()
            Form.Close()
        End If
    End Sub

    Sub AllClose() Implements IClassBase.AllClose
        AssignFormAllClose(Me)
    End Sub

    ''' <summary>
    ''' Runs only while Form is visible. It takes the browser's current source URL and passes it to
    ''' cutoff, then posts a form-urlencoded body to RESUTPHP_URL as a browser navigation. After
    ''' that it awaits EdgeComplete and pauses for m_option_sleep ms.
    ''' </summary>
    Async Function JumpOrderComplatePageBase() As Task
        If Form.Visible Then
            DebugPrint(Me.GetType.FullName, "Log.txt")

            ' go to complate page
            Dim complate_url As String = view2.CoreWebView2.Source
            Dim host As String = ""
            Dim ka As String = "kabu.co.jp"
            Dim cutStart As Integer
            Dim cutEnd As Integer
            cutoff(complate_url, host, ka, 1, cutStart, cutEnd)

            ' 結果ログ入力
            ' post analytics data to result.php
            Dim m_company As String = System.Web.HttpUtility.UrlEncode("")
            Dim m_mess As String = System.Web.HttpUtility.UrlEncode("")
            Dim url As String = RESUTPHP_URL
            ' CreateWebResourceRequest takes headers as CRLF-terminated lines, so the content type
            ' is written as one such line.
            Dim postheader As String = "Content-Type: application/x-www-form-urlencoded " + vbCrLf
            Dim postdata As String = "company=kabucome&url=" + m_company + "&url2=" + m_mess
            Dim req As Microsoft.Web.WebView2.Core.CoreWebView2WebResourceRequest
            ' The body is the UTF-8 bytes of postdata, supplied as a stream to the browser's
            ' request.
            req = view2.CoreWebView2.Environment.CreateWebResourceRequest(url, "POST", New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(postdata)), postheader)
            view2.CoreWebView2.NavigateWithWebResourceRequest(req)

            Await EdgeComplete("footer", 0, 0)

            ' IEが閉じるのを防ぐ
            Threading.Thread.Sleep(m_option_sleep)

        End If

    End Function


End Class
