' Drives an order page shown in the view2 browser control by running injected JavaScript and
' reading the result back. The two click helpers search the page's buttons and submit inputs for
' exact label text, click the first match and report whether one was found. The other helpers
' clear the omit-check checkbox and collect the first visible error message, so callers can act
' and then inspect the outcome.
Partial Public Class ClassSBIUS
    Inherits ClassBase
    Implements IClassSBIUS

    Private Async Function ClickOrderCancelSubmitAsync() As Task(Of Boolean)
        Dim script As New System.Text.StringBuilder()
        script.AppendLine("(() => {")
        script.AppendLine("  const labels = ['注文取消', '取消実行', '取消する'];")
        script.AppendLine("  const buttons = Array.from(document.querySelectorAll('button,input[type=""button""],input[type=""submit""]'));")
        ' Buttons are matched by innerText and inputs by value, exactly after trimming, so a label
        ' with any extra text does not match; the first match in document order is clicked.
        script.AppendLine("  const target = buttons.find(e => labels.includes(((e.innerText || e.value || '') + '').trim()));")
        script.AppendLine("  if (!target) return 0;")
        script.AppendLine("  target.click();")
        script.AppendLine("  return 1;")
        script.AppendLine("})();")

        ' ExecuteScriptAsync returns the script result as JSON text, "1" or "0" here, so CInt
        ' parses it and True means a button was clicked.
        Return CInt(Await view2.ExecuteScriptAsync(script.ToString())) = 1
    End Function

    Private Async Function ClickOrderSubmitAsync() As Task(Of Boolean)
        Dim script As New System.Text.StringBuilder()
        script.AppendLine("(() => {")
        script.AppendLine("  const labels = ['注文発注'];")
        script.AppendLine("  const buttons = Array.from(document.querySelectorAll('button,input[type=""button""],input[type=""submit""]'));")
        script.AppendLine("  const target = buttons.find(e => labels.includes(((e.innerText || e.value || '') + '').trim()));")
        script.AppendLine("  if (!target) return 0;")
        script.AppendLine("  target.click();")
        script.AppendLine("  return 1;")
        script.AppendLine("})();")

        Return CInt(Await view2.ExecuteScriptAsync(script.ToString())) = 1
    End Function

    Private Async Function DisableOrderConfirmOmitAsync() As Task
        ' The checkbox is clicked rather than having checked set, so the page's own handlers run,
        ' and only when it is checked, leaving it unchecked; nothing happens if it is absent.
        Const script As String = "(() => { const e=document.querySelector('input#omit-check'); if(e && e.checked) e.click(); })();"
        Await view2.ExecuteScriptAsync(script)
    End Function

    Private Async Function GetSbiUsErrorTextAsync() As Task(Of String)
        Dim script As New System.Text.StringBuilder()
        script.AppendLine("(() => {")
        ' Selectors are tried in this order and the first element with non-empty text wins, so the
        ' specific classes take priority over the broad substring matches.
        script.AppendLine("  const selectors = ['.error-text', '.text-danger', '[class*=""error""]', '[class*=""Error""]', '[class*=""danger""]', '[role=""alert""]'];")
        script.AppendLine("  for (const selector of selectors) {")
        script.AppendLine("    for (const e of document.querySelectorAll(selector)) {")
        ' Runs of whitespace collapse to one space, so "Error\n  occurred" becomes "Error
        ' occurred"; elements with only whitespace are skipped.
        script.AppendLine("      const text = (e.innerText || e.textContent || '').replace(/\s+/g, ' ').trim();")
        script.AppendLine("      if (text) return text;")
        script.AppendLine("    }")
        script.AppendLine("  }")
        script.AppendLine("  return '';")
        script.AppendLine("})();")

        Return DecodeScriptString(Await view2.ExecuteScriptAsync(script.ToString()))
    End Function

End Class
