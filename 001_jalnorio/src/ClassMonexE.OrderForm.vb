' Drives an order form shown in the WebView2 control view2 by running small JavaScript snippets
' and reading back their string results. Each helper runs one script through ExecuteScriptAsync,
' which returns a JSON-encoded string. The helper passes that reply through ConvHTML and strips
' its double quotes, so callers compare plain tokens such as none, sijo, checked or missing.
' Option Compare Text makes those comparisons case-insensitive. The readiness poll reports which
' form variant is present, the select helpers return missing when their element is absent, and the
' list and detail helpers only report state.
Option Compare Text

Imports System.Security.Cryptography
Imports System.Web
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json

Partial Public Class ClassMonexE
    Inherits ClassBase
    Implements IClassMonexE

    Private Async Function WaitMonexOrderFormReadyAsync() As Task(Of String)
        Dim ret As String = ""
        ' Polls up to 20 times with a 100 ms pause after each miss, so the wait is about two
        ' seconds plus script time. If every poll says none, none is returned.
        For i = 1 To 20
            ret = Await GetMonexOrderFormStateAsync()
            If ret <> "none" Then Return ret
            Await Sleep(100)
        Next
        Return ret
    End Function

    Private Async Function GetMonexOrderFormStateAsync() As Task(Of String)
        Dim ret As String
        ' Checks in priority order, so a page that has select#sijo reports sijo even when the SOR
        ' checkbox or tyukakuButton also exists.
        ret = Await view2.ExecuteScriptAsync("(function(){if(document.querySelector('select#sijo'))return 'sijo';if(document.querySelector('input#sorcheck1'))return 'sor';if(document.getElementsByName('tyukakuButton').length>0)return 'button';return 'none';})()")
        ret = Replace(ConvHTML(ret), """", "")
        Return ret
    End Function

    Private Async Function SelectMonexSorAsync(ByVal targetSor As Boolean) As Task(Of String)
        Dim ret As String
        Dim value As String = If(targetSor, "true", "false")
        ' Clicks only when the current state differs from the target, because a click toggles the
        ' box. The input and change events let page listeners react. A reply such as
        ' checked=true,disabled=false,before=false shows whether anything changed.
        ret = Await view2.ExecuteScriptAsync("(function(target){var e=document.querySelector('input#sorcheck1');if(!e)return 'missing';var before=e.checked;if(target && !e.checked)e.click();if(!target && e.checked)e.click();e.dispatchEvent(new Event('input',{bubbles:true}));e.dispatchEvent(new Event('change',{bubbles:true}));return 'checked=' + e.checked + ',disabled=' + e.disabled + ',before=' + before;})(" & value & ")")
        ret = Replace(ConvHTML(ret), """", "")
        Return ret
    End Function

    Private Async Function SelectMonexMarketAsync(ByVal marketValue As String) As Task(Of String)
        Dim ret As String
        ' If marketValue matches no option, the browser leaves the select with an empty value, so
        ' the returned string is empty rather than the requested value.
        ret = Await view2.ExecuteScriptAsync("(function(value){var s=document.querySelector('select#sijo');if(!s)return 'missing';s.value=value;s.dispatchEvent(new Event('input',{bubbles:true}));s.dispatchEvent(new Event('change',{bubbles:true}));return s.value;})('" & marketValue & "');")
        ret = Replace(ConvHTML(ret), """", "")
        Return ret
    End Function

    Private Async Function SelectMonexTradeTypeAsync(ByVal id As String) As Task(Of String)
        Dim ret As String = ""

        For i = 1 To 8
            ' Setting checked=true after click() makes sure the box ends up checked even if the
            ' click toggled an already ticked checkbox off.
            ret = Await view2.ExecuteScriptAsync("(function(id){var e=document.getElementById(id);if(!e)return 'missing';if(e.disabled)return 'disabled';e.click();e.checked=true;e.dispatchEvent(new Event('input',{bubbles:true}));e.dispatchEvent(new Event('change',{bubbles:true}));return e.checked ? 'checked' : 'unchecked';})('" & id & "');")
            ret = Replace(ConvHTML(ret), """", "")
            If ret = "checked" Then
                ' Waits 300 ms and re-reads the state, returning only if page scripts left the box
                ' checked. Otherwise it retries, up to 8 attempts or about 3.2 s in the worst
                ' case, and returns the last state seen.
                Await Sleep(300)
                ret = Await GetMonexTradeTypeStateAsync(id)
                If ret = "checked" Then Return ret
            End If
            Await Sleep(100)
        Next
        Return ret
    End Function

    Private Async Function GetMonexTradeTypeStateAsync(ByVal id As String) As Task(Of String)
        Dim ret As String
        ret = Await view2.ExecuteScriptAsync("(function(id){var e=document.getElementById(id);if(!e)return 'missing';if(e.disabled)return 'disabled';return e.checked ? 'checked' : 'unchecked';})('" & id & "');")
        ret = Replace(ConvHTML(ret), """", "")
        Return ret
    End Function

    Private Async Function GetMonexTradeTypeListStateAsync() As Task(Of String)
        Dim ret As String
        ' Reports t1 to t9 joined by |, each as id:missing or, for example,
        ' t3:name=x,checked=false,disabled=true,value=2, capped at 1000 characters.
        ret = Await view2.ExecuteScriptAsync("(function(){var ids=['t1','t2','t3','t4','t5','t6','t7','t8','t9'];var r=[];for(var i=0;i<ids.length;i++){var e=document.getElementById(ids[i]);if(!e){r.push(ids[i] + ':missing');}else{r.push(ids[i] + ':name=' + (e.name||'') + ',checked=' + e.checked + ',disabled=' + e.disabled + ',value=' + (e.value||''));}}return r.join('|');})()")
        ret = Replace(ConvHTML(ret), """", "")
        If Len(ret) > 1000 Then ret = Left(ret, 1000)
        Return ret
    End Function

    Private Async Function GetMonexTradeTypeDetailStateAsync() As Task(Of String)
        Dim ret As String
        ' Also reports type and a label, taken from a matching label[for] element or else from the
        ' parent's text, with whitespace collapsed. The quote stripping below also removes any
        ' double quotes inside the label text.
        ret = Await view2.ExecuteScriptAsync("(function(){var ids=['t1','t2','t3','t4','t5','t6','t7','t8','t9'];var r=[];for(var i=0;i<ids.length;i++){var e=document.getElementById(ids[i]);if(!e){r.push(ids[i]+':missing');continue;}var label='';var l=document.querySelector('label[for=""' + ids[i] + '""]');if(l)label=l.innerText;else if(e.parentElement)label=e.parentElement.innerText;label=(label||'').replace(/\s+/g,' ').trim();r.push(ids[i]+':name='+(e.name||'')+',type='+(e.type||'')+',value='+(e.value||'')+',checked='+e.checked+',disabled='+e.disabled+',label='+label);};return r.join('|');})()")
        ret = Replace(ConvHTML(ret), """", "")
        If Len(ret) > 2000 Then ret = Left(ret, 2000)
        Return ret
    End Function

End Class
