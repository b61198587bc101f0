' Drives a trading website through an embedded WebView2 browser, with public entry points that
' each run a worker through RunJob and then read results from shared fields (ReturnCd, mess,
' result, Plist). Credentials set by SetUserInfo are shared by every instance. PrepareNeoTradeApi
' logs in first, then finds and clicks the page's API start button and routes the custom URI
' launch it triggers to Windows. Page work is done by injected JavaScript whose JSON-encoded
' result is unquoted or deserialized on the .NET side. Option Compare Text makes this file's
' string comparisons, Select Case labels and InStr searches case-insensitive.
Option Compare Text
Option Explicit On
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net.Http


Partial Public Class ClassNeoTradeE
    Inherits ClassBase
    Implements IClassNeoTradeE

    ''' <summary>
    ''' Shared rather than per instance, so a SetUserInfo call on any instance changes the
    ''' credentials that every instance's login uses.
    ''' </summary>
    Protected Shared m_userid As String = "" 'ユーザーネーム
    Protected Shared m_pass As String = "" 'ログインパスワード
    Protected Shared m_pin As String = "" '取引パスワード
    Protected Shared m_meigi As String = "" '名義

    ' PrepareNeoTradeApi's state: PrepareAbort nonzero stops it after the login, PrepareFinished
    ' is 1 once its worker has ended, PrepareReturnCode is what the job hands back.
    Private PrepareAbort As Integer
    ''' <summary>
    ''' Set to 1 after the worker's Try block on every path, since Exit Try jumps past End Try to
    ''' that assignment.
    ''' </summary>
    Private PrepareFinished As Integer
    Private PrepareReturnCode As Integer

    ''' <summary>
    ''' Only stores the four values; nothing is checked or sent until a later job such as Login
    ''' reads them.
    ''' </summary>
    Public Sub SetUserInfo(id As String, pass As String, pin As String, meigi As String) Implements IClassNeoTradeE.SetUserInfo
        m_userid = id
        m_pass = pass
        m_pin = pin
        m_meigi = meigi
    End Sub

    Public Function Login() As Integer Implements IClassNeoTradeE.Login
        ' The value is not taken from RunJob; the caller reads ReturnCd once RunJob has returned,
        ' so the worker must leave its outcome there.
        RunJob("Login", Function() LoginT(), True)
        Return ReturnCd
    End Function

    ''' <summary>
    ''' Logs in and clicks the site's ネオトレAPI起動 button: 1 when it was clicked, the login's
    ''' ReturnCd when that failed, -1 otherwise.
    ''' </summary>
    Public Function PrepareNeoTradeApi() As Integer Implements IClassNeoTradeE.PrepareNeoTradeApi
        ' All three are reset before each run so a result left by an earlier call can't leak into
        ' this one; for example, a stale PrepareReturnCode of 1 would otherwise report success.
        PrepareAbort = 0
        PrepareFinished = 0
        PrepareReturnCode = 0
        RunJob("PrepareNeoTradeApi", Function() PrepareNeoTradeApiT())
        Return PrepareReturnCode
    End Function

    Public Sub Logout() Implements IClassNeoTradeE.Logout
        RunJob("Logout", Function() logoutT(), True)
    End Sub

    Public Function OrderEntry(aCode As String, aMarket As String, aNum As Integer, a執行 As String, aValue As Double, a取引区分 As String,
                               a逆指値発動後指値 As Double, a注文種別 As String, a子1執行 As String, a子1Value As Double,
                               a子1逆指値発動後指値 As Double, a子2Value As Double, a子2逆指値発動後指値 As Double,
                               a注文期限 As String, a口座 As String, aキャッシュクリア As Boolean,
                               ByRef OUT状態 As String) As Integer Implements IClassNeoTradeE.OrderEntry
        ' The arguments are captured by the lambda and passed on unchanged; the status text comes
        ' back through mess and the numeric outcome through result.
        RunJob("OrderEntry", Function() OrderEntryT(aCode, aMarket, aNum, a執行, aValue, a取引区分, a逆指値発動後指値, a注文種別, a子1執行, a子1Value,
                                                    a子1逆指値発動後指値, a子2Value, a子2逆指値発動後指値, a注文期限, a口座, aキャッシュクリア))
        OUT状態 = mess
        Return result
    End Function

    Public Function OrderExit(aCode As String, aMarket As String, aNum As Integer, a執行 As String, aValue As Double, a取引区分 As String,
                              a逆指値発動後指値 As Double, a注文種別 As String, a子1執行 As String, a子1Value As Double,
                              a子1逆指値発動後指値 As Double, a子2Value As Double, a子2逆指値発動後指値 As Double,
                              a注文期限 As String, aキャッシュクリア As Boolean, ByRef OUT状態 As String) As Integer Implements IClassNeoTradeE.OrderExit
        RunJob("OrderExit", Function() OrderExitT(aCode, aMarket, aNum, a執行, aValue, a取引区分, a逆指値発動後指値, a注文種別, a子1執行, a子1Value,
                                                  a子1逆指値発動後指値, a子2Value, a子2逆指値発動後指値, a注文期限, aキャッシュクリア))
        OUT状態 = mess
        Return result
    End Function

    ''' <summary>
    ''' The cancel worker sets mess where it stops on a failure, and ReturnCd 8 or 9 where a page
    ''' stopped it (a failed login leaves its own code); a login on the way leaves mess at 成功.
    ''' </summary>
    Public Function OrderAllCancel(aMode As Integer, ByRef OUT状態 As String) As Boolean Implements IClassNeoTradeE.OrderAllCancel
        RunJob("OrderAllCancel", Function() OrderAllCancelT(aMode))
        OUT状態 = mess
        ' Success needs both a blank or 成功 status and a ReturnCd other than 8 or 9, e.g. mess 成功
        ' with ReturnCd 0 gives True, while mess "" with ReturnCd 8 gives False. And and Or are
        ' not short-circuiting here, but every operand is a plain comparison.
        Return (mess = "" Or mess = "成功") And ReturnCd <> 8 And ReturnCd <> 9
    End Function

    Public Function GetPositionList(ByRef OUT状態 As String) As String Implements IClassNeoTradeE.GetPositionList
        ' The list is returned from Plist as the worker left it, and the status goes out through
        ' OUT状態 even when the list is empty.
        RunJob("GetPositionList", Function() GetPositionListT())
        OUT状態 = mess
        Return Plist
    End Function

#Region "IClassNeoTradeE: ClassBase の共通メンバー"
    ''' <summary>
    ''' Each member in this region forwards unchanged to the ClassBase member of the same name so
    ''' that callers holding only the interface can reach it.
    ''' </summary>
    Private Sub I_ClrDebugPrint() Implements IClassNeoTradeE.ClrDebugPrint
        ClrDebugPrint()
    End Sub
    Private Sub I_DebugPrint(mess As String) Implements IClassNeoTradeE.DebugPrint
        DebugPrint(mess)
    End Sub
    Private Sub I_DebugPrint(mess As String, dummy As String) Implements IClassNeoTradeE.DebugPrint
        DebugPrint(mess, dummy)
    End Sub
    Private Sub I_GetDebugPrint(ByRef result As String) Implements IClassNeoTradeE.GetDebugPrint
        GetDebugPrint(result)
    End Sub
    Private Sub I_SetOptionSleep(ms As Integer) Implements IClassNeoTradeE.SetOptionSleep
        SetOptionSleep(ms)
    End Sub
    Private Sub I_SetOptionMultiEdge(flag As Boolean) Implements IClassNeoTradeE.SetOptionMultiEdge
        SetOptionMultiEdge(flag)
    End Sub
    Private Sub I_SetOptionIEView(flag As Boolean) Implements IClassNeoTradeE.SetOptionIEView
        SetOptionIEView(flag)
    End Sub
    Private Sub I_SetOptionTimeout(ms As Integer) Implements IClassNeoTradeE.SetOptionTimeout
        SetOptionTimeout(ms)
    End Sub
    Private Sub I_SetOptionslipnum(n As Integer) Implements IClassNeoTradeE.SetOptionslipnum
        SetOptionslipnum(n)
    End Sub
    Private Sub I_SetOptionslipunit(unit As String) Implements IClassNeoTradeE.SetOptionslipunit
        SetOptionslipunit(unit)
    End Sub
    Private Sub I_SetOptionslipShikkoukubun(kubun As String) Implements IClassNeoTradeE.SetOptionslipShikkoukubun
        SetOptionslipShikkoukubun(kubun)
    End Sub
    Private Sub I_SetOptionTestmode(flag As Boolean) Implements IClassNeoTradeE.SetOptionTestmode
        SetOptionTestmode(flag)
    End Sub
    Private Sub I_SetOptionKISEISOTI(flag As Boolean) Implements IClassNeoTradeE.SetOptionKISEISOTI
        SetOptionKISEISOTI(flag)
    End Sub
    Private Sub I_SetOptionYORYOKUAbort(flag As Boolean) Implements IClassNeoTradeE.SetOptionYORYOKUAbort
        SetOptionYORYOKUAbort(flag)
    End Sub
    Private Sub I_SetOptionMonexFurikae(furikae As String) Implements IClassNeoTradeE.SetOptionMonexFurikae
        SetOptionMonexFurikae(furikae)
    End Sub
    Private Sub I_SetDownLoadFolder(Path As String) Implements IClassNeoTradeE.SetDownLoadFolder
        SetDownLoadFolder(Path)
    End Sub
    Private Sub I_SetOptionSashinejidouchousei(flag As Boolean) Implements IClassNeoTradeE.SetOptionSashinejidouchousei
        SetOptionSashinejidouchousei(flag)
    End Sub
    Private Sub I_SetAutoLogoutMode(mode As Integer) Implements IClassNeoTradeE.SetAutoLogoutMode
        SetAutoLogoutMode(mode)
    End Sub
    Private Sub I_SetOptionDialogSkip(flag As Boolean) Implements IClassNeoTradeE.SetOptionDialogSkip
        SetOptionDialogSkip(flag)
    End Sub
    Private Sub I_SetOptionNyousatsuRyoukin(flag As Boolean) Implements IClassNeoTradeE.SetOptionNyousatsuRyoukin
        SetOptionNyousatsuRyoukin(flag)
    End Sub
    Private Sub I_SetOptionOrderVisualConfirm(flag As Boolean) Implements IClassNeoTradeE.SetOptionOrderVisualConfirm
        SetOptionOrderVisualConfirm(flag)
    End Sub
    Private Sub I_Excelを手前に設定() Implements IClassNeoTradeE.Excelを手前に設定
        Excelを手前に設定()
    End Sub
    Private Function I_Getmessage() As String Implements IClassNeoTradeE.Getmessage
        Return Getmessage()
    End Function
    Private Function I_last_message() As String Implements IClassNeoTradeE.last_message
        Return last_message()
    End Function
    Private Function I_GetVersion() As String Implements IClassNeoTradeE.GetVersion
        Return GetVersion()
    End Function
    Private Sub I_DebugMsgBox_PupupCtrl(popupdisable As Boolean) Implements IClassNeoTradeE.DebugMsgBox_PupupCtrl
        DebugMsgBox_PupupCtrl(popupdisable)
    End Sub
    Private Sub I_DebugMsgBox_MailCtrl(mailenable As Boolean) Implements IClassNeoTradeE.DebugMsgBox_MailCtrl
        DebugMsgBox_MailCtrl(mailenable)
    End Sub
    Private Sub I_SetResultURL(aURL As String) Implements IClassNeoTradeE.SetResultURL
        SetResultURL(aURL)
    End Sub
    Private Sub I_Close() Implements IClassNeoTradeE.Close
        Close()
    End Sub
#End Region

    ''' <summary>
    ''' Clicks the passkey login image with synthetic DevTools mouse input rather than
    ''' element.click(), so the page receives a real pointer press and release. Returns False when
    ''' no visible button is found.
    ''' </summary>
    Private Async Function ClickPasskeyLoginButtonByDevTools() As Task(Of Boolean)
        ' The script tries three selectors in turn and returns the button's centre in viewport
        ' coordinates as "x,y", or '' when none matches or it has zero size; scrollIntoView runs
        ' first so that centre lies inside the viewport.
        Dim script As String = _
             "(()=>{const btn=document.querySelector('img[name=""login4""][alt=""パスキーでログイン""]')||" & _
             "document.querySelector('a[onclick*=""passkeyLogin""]')||" & _
             "[...document.querySelectorAll('img')].find(i=>(i.alt||'').includes('パスキーでログイン'));" & _
             "if(!btn)return '';" & _
             "btn.scrollIntoView({block:'center',inline:'center'});" & _
             "const r=btn.getBoundingClientRect();" & _
             "if(r.width<=0||r.height<=0)return '';" & _
             "return (r.left+r.width/2)+','+(r.top+r.height/2);})()"
        Dim xText As String
        Dim yText As String
        Dim pointText As String
        Dim kotae As String = Await view2.CoreWebView2.ExecuteScriptAsync(script)
        ' ExecuteScriptAsync returns the result JSON-encoded, e.g. "\"412.5,300\"", so stripping
        ' quotes leaves 412.5,300; an empty result becomes "" and a missing value "null", and both
        ' give False.
        pointText = Replace(kotae, """", "")
        If pointText = "" Or pointText = "null" Then
            Return False
        End If

        Dim parts() As String = Split(pointText, ",")
        ' Fewer than two parts means the text held no comma, so no point can be built.
        If UBound(parts) < 1 Then
            Return False
        End If

        ' Invariant culture keeps the decimal point from being read as a group separator under
        ' other locales, and formatting back the same way keeps the JSON numbers valid, e.g. 412.5
        ' stays 412.5 rather than 412,5.
        Dim pointX As Double = Double.Parse(parts(0), Globalization.CultureInfo.InvariantCulture)
        Dim pointY As Double = Double.Parse(parts(1), Globalization.CultureInfo.InvariantCulture)
        xText = pointX.ToString(Globalization.CultureInfo.InvariantCulture)
        yText = pointY.ToString(Globalization.CultureInfo.InvariantCulture)

        ' Move, press and release are sent in that order at the same point, the sequence a real
        ' left click produces; these viewport coordinates match what Input.dispatchMouseEvent
        ' expects.
        Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Input.dispatchMouseEvent", _
              "{""type"":""mouseMoved"",""x"":" & xText & ",""y"":" & yText & ",""button"":""none""}")
        Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Input.dispatchMouseEvent", _
              "{""type"":""mousePressed"",""x"":" & xText & ",""y"":" & yText & ",""button"":""left"",""clickCount"":1}")
        Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Input.dispatchMouseEvent", _
              "{""type"":""mouseReleased"",""x"":" & xText & ",""y"":" & yText & ",""button"":""left"",""clickCount"":1}")
        Return True
    End Function

    ''' <summary>
    ''' Returns one of clicked, multiple, contract or missing from the page script with JSON quotes
    ''' removed, so PrepareNeoTradeApiT can branch on plain text.
    ''' </summary>
    Private Async Function ClickNeoTradeApiStartButtonAsync() As Task(Of String)
        ' The script gathers the top document and, recursively, each frame whose contentDocument
        ' can be read; frames that throw are skipped. Visible links matching the known selectors
        ' are tried first, and only when none match does it fall back to any visible control whose
        ' whitespace-stripped label holds both ネオトレAPI and 起動. More than one candidate is refused
        ' rather than guessed. With none, the body text tells a missing button apart from an
        ' unfinished contract.
        Dim script As String = _
              "(()=>{const norm=s=>(s||'').replace(/\s/g,'');" & _
              "const visible=e=>{if(!e)return false;" & _
          "const s=e.ownerDocument.defaultView.getComputedStyle(e),r=e.getBoundingClientRect();" & _
          "return s.display!=='none'&&s.visibility!=='hidden'&&r.width>0&&r.height>0};" & _
              "const docs=[];const add=d=>{if(!docs.includes(d)){" & _
          "docs.push(d);" & _
          "[...d.querySelectorAll('iframe,frame')].forEach(f=>{" & _
          "try{if(f.contentDocument)add(f.contentDocument)}catch(x){}})}};" & _
              "add(document);" & _
          "const targets=[];for(const d of docs){" & _
          "d.querySelectorAll('a[onclick*=""subGoServiceFormExcel""],a[name=""excel_api""],img[name=""excel_api""]').forEach(n=>{" & _
          "const t=n.closest('a')||n;if(visible(t)&&!targets.includes(t))targets.push(t)})};" & _
          "const label=e=>norm((e.innerText||e.textContent||e.value||'')+' '+(e.alt||'')+' '+(e.title||'')+' '+(e.getAttribute('aria-label')||'')+' '+(e.getAttribute('name')||'')+' '+(e.getAttribute('href')||'')+' '+(e.getAttribute('onclick')||'')+' '+[...e.querySelectorAll('img')].map(i=>(i.alt||'')+' '+(i.src||'')).join(' '));" & _
          "if(!targets.length)for(const d of docs)[...d.querySelectorAll('a,button,input[type=button],input[type=submit],img,area')]" & _
          ".filter(visible).filter(e=>{const v=label(e);return v.includes('ネオトレAPI')&&v.includes('起動')})" & _
          ".forEach(n=>{const t=n.closest('a,button')||n;if(visible(t)&&!targets.includes(t))targets.push(t)});" & _
          "if(targets.length>1)return 'multiple';" & _
          "if(targets.length===1){targets[0].scrollIntoView({block:'center',inline:'center'});targets[0].click();return 'clicked'};" & _
          "let body='';for(const d of docs)body+=norm(d.body?d.body.innerText:'');" & _
          "if(body.includes('ネオトレAPI申込')||body.includes('利用同意書')||body.includes('利用申請'))return 'contract';return 'missing';})()"
        Dim kotae As String = Await view2.CoreWebView2.ExecuteScriptAsync(script)
        Return Replace(kotae, """", "")
    End Function

    Private Async Function PrepareNeoTradeApiT() As Task
        Try
            ' Runs the login as its own nested job; 1 is the only code treated as success here, so
            ' a login returning 0 makes this job return 0.
            Dim touConfirm As Integer = Login()
            If PrepareAbort <> 0 Then
                PrepareReturnCode = -1
                Exit Try
            End If
            If touConfirm <> 1 Then
                PrepareReturnCode = touConfirm
                Exit Try
            End If
            ' The handler must be in place before the click, because the click is what triggers
            ' the external launch.
            AttachExternalApiLauncher()
            Select Case Await ClickNeoTradeApiStartButtonAsync()
                Case "clicked"
                    ' Waits 5 seconds after the click before reporting 1.
                    Await Sleep(5000)
                    PrepareReturnCode = 1
                Case "contract"
                    mess = "失敗(ネオトレAPI契約未完了)"
                    DebugMsgBox("ネオトレAPI起動ボタンが見つかりません。ネオトレAPI for Excelの利用申請方法(https://www.sbineotrade.jp/tool/api/step_to_open.html)をご確認ください。" & vbCrLf & "注文は送信していません。", MsgBoxStyle.OkOnly, "")
                    PrepareReturnCode = -1
                Case "multiple"
                    mess = "失敗(ネオトレAPI起動ボタンが複数)"
                    DebugMsgBox("ネオトレAPI起動ボタンを特定できません。画面を確認して再度お試しください。", MsgBoxStyle.OkOnly, "")
                    PrepareReturnCode = -1
                ' Besides missing, any other text from the script ends here, so an unexpected
                ' result is treated as failure.
                Case Else
                    mess = "失敗(ネオトレAPI起動ボタン無し)"
                    DebugMsgBox("ネオトレAPI起動ボタンが見つかりません。ネオトレAPI for Excelの利用申請方法(https://www.sbineotrade.jp/tool/api/step_to_open.html)をご確認ください。" & vbCrLf & "注文は送信していません。", MsgBoxStyle.OkOnly, "")
                    PrepareReturnCode = -1
            End Select
        Catch ex As Exception
            mess = "失敗(ネオトレAPI起動処理)"
            DebugPrint("ClassNeoTradeE::PrepareNeoTradeApiT " & ex.Message, "Log.txt")
            DebugMsgBox("ネオトレAPI起動処理に失敗しました。画面を確認して再度お試しください。" & vbCrLf & "注文は送信していません。", MsgBoxStyle.OkOnly, "")
            PrepareReturnCode = -1
        End Try
        PrepareFinished = 1
    End Function

    ''' <summary>
    ''' Returns True and marks the job failed with ReturnCd -1 when the visible page text indicates
    ''' a locked login; False leaves ReturnCd and mess untouched.
    ''' </summary>
    Private Async Function StopOnLoginLockAsync() As Task(Of Boolean)
        Dim adviceRaw As String = Await view2.CoreWebView2.ExecuteScriptAsync( _
            "document.body ? document.body.innerText : ''")

        ' The script result is a JSON string literal, so it is deserialized rather than unquoted
        ' to restore escaped newlines and quotes. A page with no body yields "", which gives no
        ' advice.
        Dim advice = LoginLockAdvice(JsonConvert.DeserializeObject(Of String)(adviceRaw))
        If advice = "" Then Return False

        ReturnCd = -1
        mess = "失敗(" & advice & ")"
        DebugMsgBox(advice & vbCrLf & "ログイン処理を停止しました。注文・取消は送信していません。", MsgBoxStyle.OkOnly, "")
        Return True
    End Function

    ''' <summary>
    ''' Lets the ネオトレAPI起動 button start the locally installed API program: its launch through
    ''' a URI scheme from the broker's pages is logged and handed to Windows without WebView2's
    ''' prompt; launches from other pages keep the prompt. Added once per browser.
    ''' </summary>
    Private Sub AttachExternalApiLauncher()
        ' Removing first keeps at most one subscription however often the preparation runs;
        ' removing a handler that isn't attached does nothing.
        RemoveHandler view2.CoreWebView2.LaunchingExternalUriScheme, AddressOf LaunchExternalApi
        AddHandler view2.CoreWebView2.LaunchingExternalUriScheme, AddressOf LaunchExternalApi
    End Sub

    Private Sub LaunchExternalApi(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2LaunchingExternalUriSchemeEventArgs)
        ' Every launch request is logged, including the ones left to WebView2's default handling.
        DebugPrint("ClassNeoTradeE::LaunchExternalApi uri=" & e.Uri & " origin=" & e.InitiatingOrigin, "Log.txt")
        If Not e.InitiatingOrigin.EndsWith(".sbineotrade.jp", StringComparison.OrdinalIgnoreCase) Then Return
        ' Cancel stops WebView2's own handling, so the URI is started only once, by Process.Start.
        e.Cancel = True
        Process.Start(e.Uri)
    End Sub

    ''' <summary>
    ''' The advice to show when the page text tells that the account's login is locked (after too
    ''' many failed logins); "" when it does not.
    ''' </summary>
    Private Shared Function LoginLockAdvice(text As String) As String
        ' A null page text counts as not locked, matching the empty string.
        If text Is Nothing Then Return ""
        ' The first phrase found wins, and all of them lead to the same advice; under Option
        ' Compare Text, InStr compares as text.
        For Each lockText In {"ロックされています", "ロック中", "ログイン停止中", "ログインを停止"}
            If InStr(text, lockText) > 0 Then
                Return "ログインがロックされています。SBIネオトレード証券のお客様サポートにロック解除をご依頼ください"
            End If
        Next
        Return ""
    End Function

End Class
