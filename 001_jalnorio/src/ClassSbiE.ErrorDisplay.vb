' Reads the server-error messages visible on the WebView2 page into errmess, or clears errmess
' when none show.
Option Compare Text
Imports Microsoft.Web.WebView2.Core

Partial Public Class ClassSbiE
    Inherits ClassBase
    Implements IClassSbiE

    Public Async Function Check_ErrorDisplay() As Task
        ' Skips messages whose box has seeds-hide, display none or visibility hidden, so only
        ' visible errors count.
        Dim js As String = "(() => {
  const list = Array.from(document.querySelectorAll('.seeds-server-error p'));

  const msgs = list
    .map(p => {
        const box = p.closest('.seeds-server-error');
        if (!box) return '';
        if (box.classList.contains('seeds-hide')) return '';
        const cs = getComputedStyle(box);
        if (cs.display === 'none' || cs.visibility === 'hidden') return '';
        return p.textContent.trim();
    })
    .filter(x => x);

  return msgs.join('\n');
})()"
        ' ExecuteScriptAsync returns JSON, so a string result arrives wrapped in quotes.
        Me.txt = Await view2.CoreWebView2.ExecuteScriptAsync(js)
        Me.txt = Replace(Me.txt, Chr(34), "")
        ' Under Option Compare Text this test ignores case.
        If Me.txt <> "" And Me.txt <> "null" Then
            Me.errmess = "失敗(" & Me.txt & ")"
        Else
            Me.errmess = ""
        End If
    End Function
End Class
