' Automates a WebView2 session on the brokerage site by running JavaScript in the page and reading
' back what the scripts return. Navigation to the margin position list tries three routes in turn:
' the current page, two link texts, then a direct URL. After each wait it reads the shared
' ModuleUnion.ReturnCd, where 1 means success. The other functions inspect the DOM: one clicks the
' fractional-share buy link, one checks the order-entry form, one extracts position rows, and one
' detects a repayment link. ExecuteScriptAsync hands back JSON, so string results are decoded and
' boolean results are compared with the literal true.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Partial Public Class ClassSmbcE
    Inherits ClassBase
    Implements IClassSmbcE

    ''' <summary>
    ''' Tries the cheapest route first and returns True once ReturnCd reads 1. The html field is
    ''' overwritten with the current body markup as a side effect.
    ''' </summary>
    Private Async Function NavigateToShinyoTategyokuPage() As Task(Of Boolean)
        Try
            html = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;")

            ' When the body already holds the page title text, nothing is clicked. ReturnCd is
            ' still set to 1 so callers that read it see the same success as the other routes.
            If ModuleUnion.CompareHTML(html, "信用取引 - 建玉一覧") Then
                ModuleUnion.ReturnCd = 1
                Return True
            End If

            ' The two spellings differ only in the middle dots. Each one is clicked in turn, and
            ' the loop leaves as soon as ReturnCd reads 1 after the wait.
            Dim htmlPatterns() As String = {"建玉一覧（返済・現引・現渡）", "建玉一覧（返済現引現渡）"}
            For Each htmlPattern In htmlPatterns
                Await DispatchByText("a", htmlPattern, 1)
                Await EdgeComplete("信用取引 - 建玉一覧", 0, 0)
                Await Sleep(m_option_sleep)

                If ModuleUnion.ReturnCd = 1 Then
                    Return True
                End If
            Next

            ' The direct URL load is the last resort. The result is whatever ReturnCd holds after
            ' this wait.
            view2.CoreWebView2.Navigate("https://trade.smbcnikko.co.jp/OpenInterest/0/sinyo/tatehensai/hyji")
            Await EdgeComplete("信用取引 - 建玉一覧", 0, 0)
            Await Sleep(m_option_sleep)

            Return (ModuleUnion.ReturnCd = 1)
        Catch ex As Exception
            ' 8 marks the exception path, so callers can tell it apart from a plain failure to
            ' reach the page.
            ModuleUnion.ReturnCd = 8
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The script visits anchors whose whitespace-stripped text is exactly 買い注文. For each, it
    ''' checks the link and up to four ancestors for kink or the product words, and rejects any that
    ''' mention 転換社債 or CB. It clicks the first link that passes. Every candidate adds a line to a
    ''' log kept on window, trimmed to 1200 characters, and the log is returned after a clicked: or
    ''' missing: prefix.
    ''' </summary>
    Private Async Function DispatchSmbcKinkabuBuyOrderLinkAsync() As Task(Of Boolean)
        Dim script As String = "(function(){
    function clean(s){return (s||'').replace(/\s+/g,'').trim();}
    function contextOf(e){
        var p=e;
        for(var i=0;i<4&&p;i++){
            var t=clean(p.innerText||'');
            var h=(p.outerHTML||'');
            if(t.indexOf('金額・株数指定取引')>=0||t.indexOf('キンカブ')>=0||h.indexOf('kink')>=0||h.indexOf('kinkbodr')>=0){return p;}
            p=p.parentElement;
        }
        return e;
    }
    var links=Array.prototype.slice.call(document.getElementsByTagName('a'));
    var logs=[];
    var target=null;
    for(var i=0;i<links.length;i++){
        var e=links[i];
        var text=clean(e.innerText||e.textContent||'');
        if(text!=='買い注文'){continue;}
        var ctx=contextOf(e);
        var href=e.href||'';
        var html=e.outerHTML||'';
        var ctxText=clean(ctx.innerText||'');
        var ctxHtml=ctx.outerHTML||'';
        var all=(href+' '+html+' '+ctxText+' '+ctxHtml);
        var reject=all.indexOf('転換社債')>=0||all.indexOf('CB')>=0||all.indexOf('ＣＢ')>=0;
        var accept=all.indexOf('kink')>=0||all.indexOf('kinkbodr')>=0||all.indexOf('金額・株数指定取引')>=0||all.indexOf('キンカブ')>=0;
        logs.push(i+':'+href+':'+ctxText.substr(0,80)+':accept='+accept+':reject='+reject);
        if(accept&&!reject){
            target=e;
            break;
        }
    }
    window.__smbcKinkabuBuyLinkLog=logs.join('|').substr(0,1200);
    if(!target){return 'missing:' + window.__smbcKinkabuBuyLinkLog;}
    target.scrollIntoView({block:'center',inline:'center'});
    target.dispatchEvent(new MouseEvent('click',{bubbles:true,cancelable:true,view:window}));
    return 'clicked:' + window.__smbcKinkabuBuyLinkLog;
})();"
        Dim result As String = Await view2.CoreWebView2.ExecuteScriptAsync(script)
        result = DecodeJsStringResult(result)
        DebugPrint("ClassSmbcE::" & "DispatchSmbcKinkabuBuyOrderLinkAsync" & " " & result, "Log.txt")
        ' Both prefixes are eight characters long, so Left$ of 8 tells a click from a miss.
        Return Left$(result, 8) = "clicked:"
    End Function

    ''' <summary>
    ''' Returns ok, or missing:fieldName:url followed by the first 120 characters of the body text.
    ''' toriSiteiKbn must have at least two elements, such as a pair of choices, to count as
    ''' present.
    ''' </summary>
    Private Async Function GetSmbcKinkabuEntryInputStateAsync() As Task(Of String)
        Dim script As String = "(function(){
    var meig=document.getElementsByName('meigCd');
    var sitei=document.getElementsByName('toriSiteiKbn');
    var su1=document.getElementsByName('toriOdrSuNyu1');
    var body=(document.body&&document.body.innerText)||'';
    if(meig.length===0){return 'missing:meigCd:' + location.href + ':' + body.substr(0,120);}
    if(sitei.length<2){return 'missing:toriSiteiKbn:' + location.href + ':' + body.substr(0,120);}
    if(su1.length===0){return 'missing:toriOdrSuNyu1:' + location.href + ':' + body.substr(0,120);}
    return 'ok';
})();"
        Dim result As String = Await view2.CoreWebView2.ExecuteScriptAsync(script)
        Return DecodeJsStringResult(result)
    End Function

    ''' <summary>
    ''' Returns one line per position, with eight tab-separated fields: code, market, name,
    ''' quantity, term, side, an empty field, and average price. It returns an empty string when no
    ''' table has both headers. When matching tables are nested, target.contains keeps the innermost
    ''' one. Rows made only of TH cells, or with fewer than 10 cells, are skipped. For example, a
    ''' code cell whose first line is 1234／東 gives code 1234 and market 東証. A quantity of 1,000株
    ''' becomes 1000, and zero or negative quantities drop the row. The side check looks for 売
    ''' before 買, and any 無 in the term cell yields 無期限.
    ''' </summary>
    Private Async Function GetSmbcShinyoPositionListByDom() As Task(Of String)
        Dim script As String = "(function(){
    function clean(s){ return (s||'').replace(/\u00a0/g,' ').replace(/\r/g,'').replace(/\t/g,' ').trim(); }
    function sanitize(s){ return clean(s).replace(/\n/g,' ').replace(/\s{2,}/g,' ').trim(); }
    function norm(s){ return clean(s).replace(/\s+/g,'').replace(/\//g,'／'); }
    var tables = Array.from(document.querySelectorAll('table'));
    var target = null;
    for(var i=0;i<tables.length;i++){
        var txt = norm(tables[i].innerText || '');
        if(txt.indexOf('コード／市場')>=0 && txt.indexOf('取引指示')>=0){
            if(!target || target.contains(tables[i])){ target = tables[i]; }
        }
    }
    if(!target){ return ''; }

    var out = [];
    var rows = Array.from(target.rows);
    for(var r=0;r<rows.length;r++){
        var tr = rows[r];
        var tds = tr.cells;
        if(Array.from(tds).every(function(cell){return cell.tagName==='TH';})){ continue; }
        if(!tds || tds.length < 10){ continue; }

        var codeCell = clean(tds[0].innerText || '');
        var sideCell = clean(tds[1].innerText || '');
        var kigenCell = clean(tds[3].innerText || '');
        var qtyCell = clean(tds[5].innerText || '');
        var avgCell = clean(tds[6].innerText || '');

        var codeMatch = codeCell.match(/(?:^|[\s（(])([0-9][0-9A-Z]{3})(?=$|[\s／/）)])/i);
        if(!codeMatch){ continue; }
        var code = codeMatch[1].toUpperCase();

        var firstLine = (codeCell.split('\n')[0] || '').trim();
        var mkt = '';
        if(firstLine.indexOf('/')>=0){
            mkt = firstLine.split('/')[1].trim();
        }else if(firstLine.indexOf('／')>=0){
            mkt = firstLine.split('／')[1].trim();
        }
        if(mkt !== '' && mkt.indexOf('証') < 0){ mkt = mkt + '証'; }

        var nameLines = codeCell.split('\n').map(function(x){return x.trim();}).filter(function(x){return x!=='';});
        var name = '';
        if(nameLines.length >= 2){ name = nameLines[nameLines.length - 1]; }

        var qty = (qtyCell.split('\n')[0] || '').replace(/[^0-9\-]/g,'');
        if(!/^-?\d+$/.test(qty)){ continue; }
        if(parseInt(qty,10) <= 0){ continue; }

        var tkb = '';
        if(kigenCell.indexOf('制度') >= 0){
            tkb = '制度';
        }else if(kigenCell.indexOf('無期限') >= 0 || kigenCell.indexOf('無') >= 0){
            tkb = '無期限';
        }else{
            tkb = kigenCell;
        }

        var side = '';
        if(sideCell.indexOf('売') >= 0){
            side = '売建';
        }else if(sideCell.indexOf('買') >= 0){
            side = '買建';
        }
        if(side !== '買建' && side !== '売建'){ continue; }

        var avg = (avgCell.split('\n')[0] || '').replace(/[^0-9\.\-]/g,'');
        if(avg === '---'){ avg = ''; }

        var line = [
            sanitize(code),
            sanitize(mkt),
            sanitize(name),
            sanitize(qty),
            sanitize(tkb),
            sanitize(side),
            '',
            sanitize(avg)
        ].join('\t');
        out.push(line);
    }
    return out.join('\n');
})();"
        Dim result As String = Await view2.CoreWebView2.ExecuteScriptAsync(script)
        ' ExecuteScriptAsync returns the script's string JSON-quoted, so it is decoded before
        ' callers split it on tabs and newlines.
        Return DecodeJsStringResult(result)
    End Function

    ''' <summary>
    ''' Unlike the position reader, this takes the first matching table, not the innermost. It
    ''' reports whether any anchor in that table reads exactly 返済.
    ''' </summary>
    Private Async Function HasSmbcShinyoHensaiActionByDom() As Task(Of Boolean)
        Dim script As String = "(function(){
    function clean(s){ return (s||'').replace(/\u00a0/g,' ').replace(/\r/g,'').trim(); }
    function norm(s){ return clean(s).replace(/\s+/g,'').replace(/\//g,'／'); }
    var tables = Array.from(document.querySelectorAll('table'));
    var target = null;
    for(var i=0;i<tables.length;i++){
        var txt = norm(tables[i].innerText || '');
        if(txt.indexOf('コード／市場')>=0 && txt.indexOf('取引指示')>=0){
            target = tables[i];
            break;
        }
    }
    if(!target){ return false; }
    var links = Array.from(target.querySelectorAll('a'));
    for(var k=0;k<links.length;k++){
        if(clean(links[k].innerText || '') === '返済'){
            return true;
        }
    }
    return false;
})();"
        Dim result As String = Await view2.CoreWebView2.ExecuteScriptAsync(script)
        ' A boolean script value comes back as the JSON text true or false, so a plain string
        ' comparison is enough.
        Return Trim(result) = "true"
    End Function

End Class
