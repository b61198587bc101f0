Option Compare Text

Imports System.IO
Imports System.Text

Partial Public Class ClassSBIUS
    Inherits ClassBase
    Implements IClassSBIUS

    ''' <summary>
    ''' 保有株式一覧での返済リンクから返済画面を開く
    ''' </summary>
    Private Async Function OpenMarginRepaymentAsync(ticker As String, tradeType As String) As Task(Of Boolean)
        Dim script As New StringBuilder
        script.AppendLine("(() => {")
        ' Backslashes must be doubled before quotes are escaped. Otherwise the backslash added for
        ' a quote would be doubled too, and the quote would end the script string.
        script.AppendLine("  const ticker = '" & Replace(Replace(ticker, "\", "\\"), "'", "\'") & "'.toUpperCase();")
        script.AppendLine("  const tradeType = '" & Replace(Replace(tradeType, "\", "\\"), "'", "\'") & "';")
        script.AppendLine("  const links = Array.from(document.querySelectorAll('a[href]'));")
        script.AppendLine("  const target = links.find(a => {")
        script.AppendLine("    const href = a.href || '';")
        script.AppendLine("    const row = a.closest('li.table-row,[role=""row""],tr');")
        script.AppendLine("    const text = ((row ? row.innerText : a.innerText) || '').replace(/\s+/g, ' ').trim().toUpperCase();")
        script.AppendLine("    return href.indexOf('/repayment') >= 0")
        ' Ticker and text are both upper-cased. A link counts if either its href or the text of
        ' its row contains the ticker.
        script.AppendLine("      && (href.toUpperCase().indexOf('SECURITIES=' + ticker) >= 0 || text.indexOf(ticker) >= 0)")
        ' The type is also matched in its URL-encoded form, "type%3D", because the parameter can
        ' sit inside an encoded nested URL.
        script.AppendLine("      && (href.indexOf('type=' + tradeType) >= 0 || href.indexOf('type%3D' + tradeType) >= 0);")
        script.AppendLine("  });")
        script.AppendLine("  if (!target) return 0;")
        script.AppendLine("  target.click();")
        script.AppendLine("  return 1;")
        script.AppendLine("})();")
        ' The script returns the JSON number 1 or 0, so CInt reads it directly.
        Return CInt(Await view2.ExecuteScriptAsync(script.ToString)) = 1
    End Function

    ''' <summary>
    ''' 数量入力欄にフォーカスを与える
    ''' </summary>
    Private Async Function FocusMarginQuantityInputAsync() As Task(Of Boolean)
        Dim script As New StringBuilder
        script.AppendLine("(() => {")
        script.AppendLine("  const inputs = Array.from(document.querySelectorAll('input'));")
        script.AppendLine("  const target = document.querySelector('input#quantity-input-stockCount')")
        script.AppendLine("    || inputs.find(e => /quantity|stockCount|数量|株数/.test([e.id, e.name, e.placeholder, e.getAttribute('aria-label')].join(' ')));")
        script.AppendLine("  if (!target) return 0;")
        script.AppendLine("  target.focus();")
        script.AppendLine("  return 1;")
        script.AppendLine("})();")
        Return CInt(Await view2.ExecuteScriptAsync(script.ToString)) = 1
    End Function

    ''' <summary>
    ''' 指定モードの注文取消リンクを収集する　0:全て 1:現物 2:信用
    ''' </summary>
    Private Async Function GetOrderCancelHrefsAsync(aMode As Integer) As Task(Of String)
        Dim script As New StringBuilder
        script.AppendLine("(() => {")
        ' aMode is inserted as a numeric literal. Any value other than 0, 1 or 2 matches no link.
        script.AppendLine("  const mode = " & aMode & ";")
        script.AppendLine("  const matchMode = href => {")
        script.AppendLine("    if (mode === 0) return true;")
        script.AppendLine("    const h = href.toLowerCase();")
        script.AppendLine("    if (mode === 1) return h.indexOf('spot') >= 0;")
        script.AppendLine("    if (mode === 2) return h.indexOf('margin') >= 0;")
        script.AppendLine("    return false;")
        script.AppendLine("  };")
        script.AppendLine("  const hrefs = [];")
        script.AppendLine("  for (const a of document.querySelectorAll('a[href]')) {")
        script.AppendLine("    const href = a.href || '';")
        script.AppendLine("    if (href.toLowerCase().indexOf('/cancel') >= 0 && matchMode(href)) hrefs.push(href);")
        script.AppendLine("  }")
        ' The Set drops duplicate links and keeps first-seen order. The links are returned as a
        ' single newline-separated string.
        script.AppendLine("  return Array.from(new Set(hrefs)).join('\n');")
        script.AppendLine("})();")
        ' ExecuteScriptAsync returns the result JSON-encoded, so the quoted string must be
        ' decoded. With no links, the result is empty.
        Return DecodeScriptString(Await view2.ExecuteScriptAsync(script.ToString))
    End Function

    ''' <summary>
    ''' いま画面にある「次へ」リンクを押す
    ''' </summary>
    Private Async Function ClickNextOrderReferPageAsync() As Task(Of Boolean)
        Dim script As New StringBuilder
        script.AppendLine("(() => {")
        script.AppendLine("  const candidates = Array.from(document.querySelectorAll('a,button,input[type=""button""],input[type=""submit""]'));")
        ' Only an exact "次へ" label matches. innerText covers links and buttons, value covers input
        ' buttons, and disabled controls are skipped.
        script.AppendLine("  const target = candidates.find(e => ((e.innerText || e.value || '') + '').replace(/\s+/g, ' ').trim() === '次へ' && !e.disabled);")
        script.AppendLine("  if (!target) return 0;")
        script.AppendLine("  target.click();")
        script.AppendLine("  return 1;")
        script.AppendLine("})();")
        Return CInt(Await view2.ExecuteScriptAsync(script.ToString)) = 1
    End Function

    'SBI取引時追加認証の待機
    Private Async Function WaitTradeAdditionalAuthAsync(logPrefix As String) As Task(Of Boolean)
        Dim dlgTimeout As Integer
        Dim sw As Stopwatch

        sw = New Stopwatch

        ' Waits at least 180000 ms (3 minutes), even when the configured timeout is shorter.
        dlgTimeout = System.Math.Max(m_option_timeout, 180000)

        ' The stopwatch starts before the dialog, so time the user spends with the dialog open
        ' counts toward the timeout.
        sw.Restart()

        Try
            If InStr(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"), "普段と「異なる環境からの操作」が検知されました", CompareMethod.Text) = 0 Then
                Return True
            End If

            DebugPrint(logPrefix & " 取引時追加認証", "Log.txt")

            DebugMsgBox("恐れ入りますがこのダイアログを閉じてから、取引時追加認証の手続きをお願い致します", MsgBoxStyle.OkOnly, "")

            ' The timeout is checked only between polls, so a wait can run up to one sleep
            ' interval past it.
            While InStr(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"), "普段と「異なる環境からの操作」が検知されました", CompareMethod.Text) <> 0

                If dlgTimeout < sw.ElapsedMilliseconds Then
                    mess = "失敗(取引時追加認証タイムアウト)"
                    Return False
                End If

                Await Sleep(m_option_sleep)

                ' DoEvents keeps the form responsive while polling.
                Application.DoEvents()

            End While

            ' Once the warning is gone, waits for the following page to finish loading before
            ' continuing.
            Await EdgeComplete(確認文, 0, 0)

            Return True
        Catch ex As Exception
            ' Any exception while waiting counts as a failure and sets mess.
            DebugPrint(logPrefix & " 取引時追加認証-例外", "Log.txt")

            mess = "失敗(取引時追加認証)"

            Return False
        End Try

    End Function

    '外国株式取引の電話番号認証が必要であれば完了まで待機する
    Private Async Function EnsureForeignTradeAuthAsync() As Task(Of Boolean)
        Dim url As String
        Dim sw As Stopwatch
        Dim loginTimeout As Integer
        Dim loginDialogDisplayed As Boolean
        Dim html As String
        Dim src As String

        url = "https://www.sbisec.co.jp/ETGate/?_ControlID=WPLETsmR001Control&_PageID=WPLETsmR001Sdtl23&_ActionID=NoActionID&_DataStoreID=DSWPLETsmR001Control&OutSide=on&getFlg=on&path=foreign%2Ftrade%2Fspot%2Fus"
        view2.CoreWebView2.Navigate(url)
        Await EdgeComplete(確認文, 20000, 0)
        Await Sleep(m_option_sleep)

        sw = New Stopwatch

        loginDialogDisplayed = False
        loginTimeout = System.Math.Max(m_option_timeout, 180000)

        sw.Restart()

        Do
            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            src = view2.CoreWebView2.Source

            ' Authentication is finished only when neither phrase is on the page and the URL is
            ' not under /foreign/trade/auth.
            If InStr(html, "第三者による不正取引を防ぐため", CompareMethod.Text) = 0 And
               InStr(html, "認証用電話番号", CompareMethod.Text) = 0 And
               InStr(src, "/foreign/trade/auth", CompareMethod.Text) = 0 Then
                Return True
            End If

            ' The dialog is shown once. Later passes only poll until the page changes or the
            ' timeout passes.
            If Not loginDialogDisplayed Then
                DebugPrint("ClassSbiUS::EnsureForeignTradeAuthAsync R:電話番号認証", "Log.txt")
                DebugMsgBox("外国株式取引の電話番号認証が必要です。認証後、このダイアログを閉じてください。", MsgBoxStyle.OkOnly, "")
                loginDialogDisplayed = True
            End If
            'タイムアウトであれば終了する
            If loginTimeout < sw.ElapsedMilliseconds Then
                mess = "失敗(外国株式電話番号認証タイムアウト)"
                Return False
            End If

            Await Sleep(m_option_sleep)

            Application.DoEvents()

        Loop

    End Function

End Class
