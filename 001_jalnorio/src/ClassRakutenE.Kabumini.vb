' Automates an order page in the embedded WebView2 browser with injected JavaScript: one method
' opens a dropdown menu and clicks an enabled fractional-share buy link, the other checks whether
' an order entry form is present. Both compare the script's JSON-serialized result with "true".
Option Compare Text
Imports System
Imports System.Web
Imports System.Net.Http
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json.Linq
Imports System.Threading.Thread
Imports Microsoft.Web.WebView2.Core
Partial Public Class ClassRakutenE
    Inherits ClassBase
    Implements IClassRakutenE

    Private Async Function ClickRakutenKabuminiBuyLinkAsync() As Task(Of Boolean)
        ' まずドロップダウンボタンを押してメニューを開く
        Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('button.pcmm_frctnl-menu-dpdn-btn')?.click();")
        ' Gives the opened menu time to render its links before they are queried.
        Await Sleep(300)

        ' 候補をデバッグ出力（disabled等の状態を確認）
        Const cScanJs As String = "(()=>{
  const links=[...document.querySelectorAll('ul li a, a.pcmm_frctnl-dpdn__link')];
  return links
    .filter(a=>(a.textContent||'').includes('かぶミニ') || (a.textContent||'').includes('単元未満'))
    .map((a,i)=>{
      const href=a.getAttribute('href')||'';
      const text=(a.textContent||'').replace(/\s+/g,' ').trim();
      return i + ':' + text + ':href=' + href + ':disabled=' + a.hasAttribute('disabled') + ':aria=' + (a.getAttribute('aria-disabled')||'') + ':pe=' + getComputedStyle(a).pointerEvents;
    }).join('|').substr(0,1200);
})()"
        ' Logs each candidate's href, disabled, aria-disabled and pointer-events state; the result
        ' arrives JSON-quoted and cut to 1200 characters.
        Dim scanResult As String = Await view2.CoreWebView2.ExecuteScriptAsync(cScanJs)
        DebugPrint("ClassRakutenE::ClickRakutenKabuminiBuyLinkAsync candidates=" & scanResult, "Log.txt")

        ' 「単元未満（かぶミニ）買い」リンクをクリック。href が javascript:void(0) のもの（disabled状態）は除外。
        Const cClickJs As String = "(()=>{
  const links=[...document.querySelectorAll('ul li a, a.pcmm_frctnl-dpdn__link')];
  const l=links.find(a=>{
    const text=(a.textContent||'').replace(/\s+/g,'');
    const href=a.getAttribute('href')||'';
    return text.includes('かぶミニ') && text.includes('買い')
      && href !== ''
      && !/^\s*javascript:\s*void\(0\)/i.test(href)
      && getComputedStyle(a).pointerEvents !== 'none'
      && !a.hasAttribute('disabled')
      && a.getAttribute('aria-disabled') !== 'true';
  });
  if(!l){return false;}
  l.click();
  return true;
})()"
        ' Skips links with an empty or javascript:void(0) href, no pointer events, or a disabled
        ' mark, so a greyed-out entry returns false instead of a useless click.
        Dim clickResult As String = Await view2.CoreWebView2.ExecuteScriptAsync(cClickJs)
        ' Any other result, such as null from a failing script, gives False.
        Return LCase(Trim(clickResult)) = "true"
    End Function

    Private Async Function IsRakutenKabuminiEntryFormAsync() As Task(Of Boolean)
        ' Finding either the quantity input or the market-price input counts as the form being
        ' shown.
        Const cJS As String = "(()=>{
  const hasLessUnitQty=!!document.querySelector('#orderValueInput');
  const hasLessUnitPrice=!!document.querySelector('#lessUnitMarketOrderPriceInput');
  return hasLessUnitQty || hasLessUnitPrice;
})()"
        Dim pageResult As String = Await view2.CoreWebView2.ExecuteScriptAsync(cJS)
        ' Logs the current URL with the result, showing which page was checked.
        DebugPrint("ClassRakutenE::IsRakutenKabuminiEntryFormAsync result=" & pageResult & " url=" & view2.CoreWebView2.Source, "Log.txt")
        Return LCase(Trim(pageResult)) = "true"
    End Function

End Class
