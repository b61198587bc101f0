Option Compare Text
Option Explicit On
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net.Http


Partial Public Class ClassNeoTradeE
    Inherits ClassBase
    Implements IClassNeoTradeE

    Private Async Function ClickPasskeyLoginButtonByDevTools() As Task(Of Boolean)
        ' The three lookups are tried in order. The script returns '' when the button is absent or
        ' has zero size, so no click is attempted on a hidden element.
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
        ' ExecuteScriptAsync returns the script result as JSON, so a string comes back in quotes
        ' and stripping them leaves "x,y". An empty result becomes "" and an undefined result
        ' becomes "null".
        Dim kotae As String = Await view2.CoreWebView2.ExecuteScriptAsync(script)
        pointText = Replace(kotae, """", "")
        If pointText = "" Or pointText = "null" Then
            ClickPasskeyLoginButtonByDevTools = False
            Exit Function
        End If

        Dim parts() As String = Split(pointText, ",")
        If UBound(parts) < 1 Then
            ClickPasskeyLoginButtonByDevTools = False
            Exit Function
        End If

        ' Invariant culture matches the "." decimal that JavaScript emits. A comma-decimal locale
        ' would misparse "412.5" or write "412,5" into the JSON payload below.
        Dim pointX As Double = Double.Parse(parts(0), Globalization.CultureInfo.InvariantCulture)
        Dim pointY As Double = Double.Parse(parts(1), Globalization.CultureInfo.InvariantCulture)
        xText = pointX.ToString(Globalization.CultureInfo.InvariantCulture)
        yText = pointY.ToString(Globalization.CultureInfo.InvariantCulture)

        ' Move, press and release are sent as real input at viewport coordinates, in that order,
        ' so the page sees a complete left click at the button's centre.
        Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Input.dispatchMouseEvent", _
              "{""type"":""mouseMoved"",""x"":" & xText & ",""y"":" & yText & ",""button"":""none""}")
        Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Input.dispatchMouseEvent", _
              "{""type"":""mousePressed"",""x"":" & xText & ",""y"":" & yText & ",""button"":""left"",""clickCount"":1}")
        Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Input.dispatchMouseEvent", _
              "{""type"":""mouseReleased"",""x"":" & xText & ",""y"":" & yText & ",""button"":""left"",""clickCount"":1}")
        ClickPasskeyLoginButtonByDevTools = True
    End Function

    ''' <summary>
    ''' Returns "clicked", "multiple", "contract" or "missing". Frames are walked recursively, and a
    ''' frame whose contentDocument throws is skipped. The label search runs only when the specific
    ''' selectors match nothing.
    ''' </summary>
    Private Async Function ClickNeoTradeApiStartButtonAsync() As Task(Of String)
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
        ClickNeoTradeApiStartButtonAsync = Replace(kotae, """", "")
    End Function

    Private Async Function PrepareNeoTradeApiT() As Task
        Try
            ' A nonzero PrepareAbort overrides any login result with -1. Any login result other
            ' than 1 is passed through unchanged.
            Dim touConfirm As Integer = Login()
            If PrepareAbort <> 0 Then
                PrepareReturnCode = -1
                Exit Try
            End If
            If touConfirm <> 1 Then
                PrepareReturnCode = touConfirm
                Exit Try
            End If
            AttachExternalApiLauncher()
            Select Case Await ClickNeoTradeApiStartButtonAsync()
                Case "clicked"
                    ' Success is reported after a fixed 5 s pause.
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
        ' Set on every path, including exceptions, so PrepareFinished always marks completion.
        PrepareFinished = 1
    End Function

    Private Async Function StopOnLoginLockAsync() As Task(Of Boolean)
        Dim adviceRaw As String = Await view2.CoreWebView2.ExecuteScriptAsync( _
            "document.body ? document.body.innerText : ''")

        ' The body text arrives JSON-encoded and is unescaped before matching. LoginLockAdvice
        ' returning "" means no lock was found.
        Dim advice = LoginLockAdvice(JsonConvert.DeserializeObject(Of String)(adviceRaw))
        If advice = "" Then Return False

        ' Returning True with ReturnCd -1 lets the caller stop before any order or cancellation is
        ' sent.
        ReturnCd = -1
        mess = "失敗(" & advice & ")"
        DebugMsgBox(advice & vbCrLf & "ログイン処理を停止しました。注文・取消は送信していません。", MsgBoxStyle.OkOnly, "")
        Return True
    End Function

End Class
