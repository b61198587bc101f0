Option Compare Text

Imports System.Windows.Forms
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core

Imports Newtonsoft.Json
Partial Public Class ClassKabucomE2
    Inherits ClassBase

    ''' <summary>
    ''' A password of "PASSKEY" selects sign-in with the site's passkey button.
    ''' </summary>
    Private Function IsPasskeyLoginMode() As Boolean
        Return m_pass = "PASSKEY"
    End Function

    ''' <summary>
    ''' The trading password the order pages ask for: SetUserInfo's pin.
    ''' </summary>
    Private ReadOnly Property m_orderPassword As String
        Get
            Return m_pin
        End Get
    End Property

    ''' <summary>
    ''' The script SetAutoOrderFieldAsync runs on the order form. "radio" clicks the radio named
    ''' field whose value is value, "select" picks that option of the select named field, and any
    ''' other action types value into the input named field. Bubbling input and change events let
    ''' the page's scripts see it. The script answers 'ok', or 'missing' when the control or the
    ''' option is not on the page.
    ''' </summary>
    Private Function BuildAutoOrderFieldScript(action As String, field As String, value As String) As String
        Return "(function(action,field,value){" &
            "var e=Array.from(document.getElementsByName(field)).find(function(x){return action!=='radio'||x.value===value;});" &
            "if(!e)return 'missing';" &
            "if(action==='radio'){e.click();e.checked=true;}" &
            "else if(action==='select'){if(!Array.from(e.options).some(function(o){return o.value===value;}))return 'missing';e.value=value;}" &
            "else{Object.getOwnPropertyDescriptor(HTMLInputElement.prototype,'value').set.call(e,value);}" &
            "e.dispatchEvent(new Event('input',{bubbles:true}));" &
            "e.dispatchEvent(new Event('change',{bubbles:true}));" &
            "return 'ok';})('" & System.Web.HttpUtility.JavaScriptStringEncode(action) & "','" &
            System.Web.HttpUtility.JavaScriptStringEncode(field) & "','" &
            System.Web.HttpUtility.JavaScriptStringEncode(value) & "');"
    End Function

    ''' <summary>
    ''' The markup of one row of a table's HTML, counted from 1 as GetTableCells2 counts them
    ''' (header row included); "" past the last row.
    ''' </summary>
    Private Function GetTRHTML(tbl As String, row As Integer) As String
        Dim p As Integer = 1
        Dim p1 As Integer
        Dim p2 As Integer
        Dim tr As String = ""
        For n As Integer = 1 To row
            tr = cutoff(tbl, "<TR", "/TR>", p, p1, p2)
            If p2 = 0 Then Return ""
            p = p2
        Next
        Return tr
    End Function

    ''' <summary>
    ''' OrderEntryT's record of an order: 発注完了 is 1 once the order page was reached.
    ''' </summary>
    Private Structure 発注状況
        Public 発注完了 As Integer
    End Structure
    Private map_position(0, 0) As 発注状況

    ''' <summary>
    ''' For the index code (1001) the order page is reached by address alone: str with the address,
    ''' the code and the market as its query.
    ''' </summary>
    Private Function NikkoExchange(src As String, dst As String, code As String, market As String, str As String) As String
        DebugPrint("ClassKabucomE2::NikkoExchange 遷移元:" & src, "Log.txt")
        Return str & dst & "?meigCd=" & code & "&sijyo=" & ConvMarketCode(market)
    End Function

    ''' <summary>
    ''' After the login: waits until the page in hand has loaded.
    ''' </summary>
    Private Async Function Yahooinput1T() As Task
        Await EdgeComplete(確認文)
        Await Sleep(m_option_sleep)
    End Function

    ''' <summary>
    ''' The order page's address with the market as its query; the address alone when no market
    ''' is given.
    ''' </summary>
    Private Function Yahooinput2T(src As String, dst As String, market As String) As String
        DebugPrint("ClassKabucomE2::Yahooinput2T 遷移元:" & src, "Log.txt")
        If ConvMarketCode(market) = "" Then Return dst
        Return dst & "?sijyo=" & ConvMarketCode(market)
    End Function

    ''' <summary>
    ''' Waits for the page to settle and hands back the address to go to; Nothing when the page has
    ''' already left src by itself, so there is nowhere to go.
    ''' </summary>
    Private Async Function Yahooinput3T(src As String, dst As String) As Task(Of String)
        Await EdgeComplete(確認文)
        If view2.CoreWebView2.Source <> src Then Return Nothing
        Return dst
    End Function

    Private Async Function SetAutoOrderFieldAsync(action As String, field As String, value As String) As Task
        Dim result As Object = Await view2.ExecuteScriptAsync(BuildAutoOrderFieldScript(action, field, value))
        ' ExecuteScriptAsync returns the script's value as JSON, so a successful "ok" arrives with
        ' its quotes. Option Compare Text makes this comparison case-insensitive.
        If result <> """ok""" Then Throw New InvalidOperationException("注文条件の入力に失敗しました: " & result)
    End Function

    Private Async Function IsPullDownMenuMode() As Task(Of Boolean)
        Dim result As String = Await view2.ExecuteScriptAsync(
            "(()=>{const checked=document.querySelector('input[name=""PullDownMenuFlg""]:checked');if(checked)return checked.value==='1'?1:0;if(document.querySelectorAll('.PulldownMenuSpan,.PulldownMenuLv2,.PulldownMenuLv3').length>0)return 1;const hasHomeSearch=!!document.querySelector('input#SearchWord,input[name=""SearchWord""]');const hasTopMenu=[...document.querySelectorAll('img')].some(img=>(img.name||'').indexOf('nav_g_')===0||(img.alt||'')==='お取引');if(hasHomeSearch&&hasTopMenu)return 0;return 1;})()")
        ' The checked PullDownMenuFlg radio wins. Otherwise, pulldown menu classes mean pulldown
        ' mode, and the home search box plus the top nav image mean tab mode. Anything else is
        ' assumed to be pulldown (1).
        Return CInt(result) = 1
    End Function

    ''' <summary>
    ''' Returns True when the caller must stop. In that case mess is already set and the user has
    ''' been alerted.
    ''' </summary>
    Private Async Function AbortIfTabMenuMode() As Task(Of Boolean)
        If Await IsPullDownMenuMode() Then Return False

        mess = "中断(メニュー表示形式)"
        DebugMsgBox(メニュー表示形式エラー, vbOKOnly + vbMsgBoxSetForeground + vbCritical, "")
        Return True
    End Function

    Private Async Function SetOrderPasswordAsync(passwordFieldName As String) As Task(Of Boolean)
        ' Both values are escaped and wrapped in single quotes so they can be embedded as
        ' JavaScript string literals.
        Dim pw As String = "'" & System.Web.HttpUtility.JavaScriptStringEncode(m_orderPassword) & "'"
        Dim fn As String = "'" & System.Web.HttpUtility.JavaScriptStringEncode(passwordFieldName) & "'"
        ' Result codes: 1 set, 0 no field but the page shows password-omitted, -1 no form or no
        ' visible editable password input, -2 value not kept, -3 empty password, -4 passkey
        ' marker. The prototype value setter plus bubbling input/change events let page scripts
        ' see the new value.
        Dim script As String =
            "(function(fieldName,password){" &
            "var forms=Array.from(document.forms||[]);" &
            "var form=document.querySelector('form#form2');" &
            "if(!form||!form.querySelector('input[name=""B3""]'))form=forms.find(function(f){return f.querySelector('input[name=""B3""]');});" &
            "if(!form)return -1;" &
            "var input=Array.from(form.querySelectorAll('input')).find(function(e){return e.name===fieldName;});" &
            "if(!input)input=form.querySelector('input#Password');" &
            "if(!input){var bodyText=(document.body&&document.body.innerText)||'';if(bodyText.indexOf('パスワード省略中')>=0)return 0;return -1;}" &
            "if(!input||String(input.type).toLowerCase()!=='password'||input.disabled||input.readOnly||input.offsetParent===null)return -1;" &
            "if(password==='PASSKEY')return -4;" &
            "if(password.length===0)return -3;" &
            "var setter=Object.getOwnPropertyDescriptor(HTMLInputElement.prototype,'value');" &
            "if(setter&&setter.set)setter.set.call(input,password);else input.value=password;" &
            "input.dispatchEvent(new Event('input',{bubbles:true}));" &
            "input.dispatchEvent(new Event('change',{bubbles:true}));" &
            "return input.value===password?1:-2;})(" & fn & "," & pw & ");"

        Dim result As Integer
        Try
            result = CInt(Await view2.ExecuteScriptAsync(script))
        Catch ex As Exception
            DebugPrint("ClassKabucomE2::SetOrderPassword R:098", "Log.txt")
            mess = "失敗(注文パスワード設定エラー)"
            Return False
        End Try

        ' Only 0 and 1 count as success.
        Select Case result
            Case 0
                DebugPrint("ClassKabucomE2::SetOrderPassword R:001", "Log.txt")
                Return True
            Case 1
                DebugPrint("ClassKabucomE2::SetOrderPassword R:002", "Log.txt")
                Return True
            Case -3
                DebugPrint("ClassKabucomE2::SetOrderPassword R:003", "Log.txt")
                mess = "失敗(注文パスワード未設定)"
            Case -4
                DebugPrint("ClassKabucomE2::SetOrderPassword R:006", "Log.txt")
                mess = "失敗(パスキー認証用の識別子が注文パスワードに渡されました)"
            Case -2
                DebugPrint("ClassKabucomE2::SetOrderPassword R:004", "Log.txt")
                mess = "失敗(注文パスワード入力確認エラー)"
            Case Else
                DebugPrint("ClassKabucomE2::SetOrderPassword R:005", "Log.txt")
                mess = "失敗(注文パスワード欄を検出できません)"
        End Select
        Return False
    End Function

    Private Async Function ClickPasskeyLoginButtonByDevTools() As Task(Of Boolean)
        Dim coordsText As String = Await view2.CoreWebView2.ExecuteScriptAsync(
            "(()=>{" &
            "const btn=document.querySelector('button.passkey-begin-button.passkey-challenge-button')||[...document.querySelectorAll('button')].find(b=>b.textContent.includes('パスキーでログイン'));" &
            "if(!btn)return '';" &
            "btn.scrollIntoView({block:'center',inline:'center'});" &
            "const r=btn.getBoundingClientRect();" &
            "if(r.width<=0||r.height<=0)return '';" &
            "return (r.left+r.width/2)+','+(r.top+r.height/2);" &
            "})()")
        ' Removes the JSON quotes. A script result of '' or null ends up as "" or "null" here.
        coordsText = Replace(coordsText, """", "")
        If coordsText = "" Or coordsText = "null" Then Return False

        Dim parts() As String = Split(coordsText, ",")
        If UBound(parts) < 1 Then Return False

        ' Parsed and re-serialized with InvariantCulture so "120.5,340" yields 120.5 and 340 with
        ' '.' decimals in the DevTools JSON.
        Dim x As Double = Double.Parse(parts(0), Globalization.CultureInfo.InvariantCulture)
        Dim y As Double = Double.Parse(parts(1), Globalization.CultureInfo.InvariantCulture)
        Dim xText As String = x.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim yText As String = y.ToString(Globalization.CultureInfo.InvariantCulture)

        ' The coordinates are viewport pixels taken after scrollIntoView. Move, press and release
        ' are sent in the order a real click produces.
        Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync(
            "Input.dispatchMouseEvent",
            "{""type"":""mouseMoved"",""x"":" & xText & ",""y"":" & yText & ",""button"":""none""}")
        Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync(
            "Input.dispatchMouseEvent",
            "{""type"":""mousePressed"",""x"":" & xText & ",""y"":" & yText & ",""button"":""left"",""clickCount"":1}")
        Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync(
            "Input.dispatchMouseEvent",
            "{""type"":""mouseReleased"",""x"":" & xText & ",""y"":" & yText & ",""button"":""left"",""clickCount"":1}")
        ' True means only that the events were sent, not that login succeeded.
        Return True
    End Function

End Class
