' Reads a broker's US stock holdings, margin positions and buying power by driving a WebView2
' browser. Each fetch routine first checks whether the visible page already shows a logged-in
' session and calls LoginT if not. It then confirms foreign-trade authentication, navigates to an
' assets or wallet page and runs an injected script that scrapes the table rows. Results go into
' shared fields rather than return values: Plist holds the position lines, mess holds the buying
' power or an error text, ReturnCd and result carry status codes, and both fetch routines set
' FinishSW to 1 on the way out. Option Compare Text makes the string comparisons here
' case-insensitive.
Option Compare Text

Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json
Imports System.Data.OleDb
Imports System.Runtime.InteropServices.ComTypes
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Forms
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Xml.Serialization

Partial Public Class ClassSBIUS
    Inherits ClassBase
    Implements IClassSBIUS


#Region "定数"
#End Region

#Region "変数"

#End Region

#Region "機能"

    ''' <summary>
    ''' Fills Plist with one line per holding, stock rows first and margin rows after them. Each
    ''' line has nine tab-separated fields: ticker, empty, name, quantity, 現物 or 信用, side, two
    ''' empties, price. A login or authentication failure sets result to -2 and ends the routine
    ''' early.
    ''' </summary>
    Async Function GetPositionListT() As Task

        DebugPrint("GetPositionList R:000", "Log.txt")
        ' When AssignForm returns True, InitializeAsync runs before view2 is used below.
        If AssignForm("SBI", m_userid, m_pass, m_meigi, Me) = True Then
            Await InitializeAsync()
        End If

        Form.Activate()
        ' Both are cleared up front, so a failed run leaves no position text from an earlier call.
        mess = ""
        Plist = ""


        Try
            Dim loggedIn As Integer = 0

            ' The current page is checked only when the form is visible; a hidden form always goes
            ' through LoginT.
            If Form.Visible Then
                Dim html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                Dim url As String = view2.CoreWebView2.Source

                If IsSbiLoggedInHtml(url, html) Then
                    loggedIn = 1
                End If
            End If

            If loggedIn = 0 Then

                Await LoginT()
                ' LoginT reports through ReturnCd. The values -1, 8 and 9 each abort with result
                ' -2, and 8 and 9 also set mess.
                If ReturnCd = -1 Then result = -2 : Exit Try

                If ReturnCd = 8 Then
                    mess = "失敗(" & errmess & ")"
                    result = -2
                    Exit Try
                End If

                If ReturnCd = 9 Then
                    mess = "失敗(IE TimeOut)"
                    result = -2
                    Exit Try

                End If

                ' Thread.Sleep blocks the calling thread for m_option_sleep milliseconds, unlike
                ' the awaits around it.
                Thread.Sleep(m_option_sleep)


            End If


            ' Runs even when the session was already logged in, so every fetch passes this check.
            If Await EnsureForeignTradeAuthAsync() = False Then
                result = -2
                Exit Try
            End If

            Thread.Sleep(m_option_sleep)

            DebugPrint("GetPositionList R:00１", "Log.txt")

            view2.CoreWebView2.Navigate(SBIUS_STOCK_ASSETS_URL)
            ' Awaited so the scraping script below runs against the loaded stock assets page.
            Await EdgeComplete(確認文, 20000, 0)

            Thread.Sleep(m_option_sleep)

            Dim pageScript As New System.Text.StringBuilder()
            pageScript.AppendLine("(() => {")
            pageScript.AppendLine("  const clean = s => (s || '').replace(/\r/g, '').replace(/\s+/g, ' ').trim();")
            ' Keeps only digits, dots and minus signs, so "1,234.50 USD" becomes "1234.50".
            pageScript.AppendLine("  const number = s => clean(s).replace(/[^0-9.\-]/g, '');")
            pageScript.AppendLine("  const cell = (row, label) => { const e = row.querySelector('[data-label=""' + label + '""]'); return clean(e ? e.innerText : ''); };")
            ' Tries the data-label names in order and returns the first non-empty cell text, or ''
            ' if none match.
            pageScript.AppendLine("  const firstCell = (row, labels) => { for (const label of labels) { const v = cell(row, label); if (v) return v; } return ''; };")
            pageScript.AppendLine("  const rows = [];")
            pageScript.AppendLine("  for (const row of document.querySelectorAll('li.table-row')) {")
            pageScript.AppendLine("    const text = clean(row.innerText);")
            ' Skips empty rows and the currency summary rows that start with 米ドル or 日本円.
            pageScript.AppendLine("    if (!text || text.indexOf('米ドル') === 0 || text.indexOf('日本円') === 0) continue;")
            pageScript.AppendLine("    if (text.indexOf('現在、お客様のお預り情報はございません') >= 0) continue;")
            pageScript.AppendLine("    const codeEl = row.querySelector('[data-security-code]');")
            ' The data-security-code attribute is preferred. Failing that, the first standalone
            ' word of one to six capitals in the row text is used, so "AAPL Apple Inc 10" yields
            ' "AAPL".
            pageScript.AppendLine("    const ticker = codeEl ? clean(codeEl.getAttribute('data-security-code')) : ((text.match(/\b[A-Z]{1,6}\b/) || [''])[0]);")
            pageScript.AppendLine("    if (!ticker) continue;")
            pageScript.AppendLine("    const qty = number(firstCell(row, ['保有数量', '数量']));")
            pageScript.AppendLine("    const price = number(firstCell(row, ['参考単価', '取得単価', '平均取得単価']));")
            ' Rows with no quantity are dropped, so a header-like row with a ticker but no 保有数量 or
            ' 数量 cell never reaches Plist.
            pageScript.AppendLine("    if (!qty) continue;")
            pageScript.AppendLine("    const nameEl = row.querySelector('a.text-link');")
            ' Without a link element, the name is the row text with the ticker, quantity, USD/円/%
            ' amounts and the words 買付, 売却 and 注文 removed.
            pageScript.AppendLine("    const name = nameEl ? clean(nameEl.innerText) : clean(text.replace(ticker, '').replace(qty, '').replace(/[0-9,.]+\s*(USD|円|%)/g, '').replace(/買付|売却|注文/g, ''));")
            pageScript.AppendLine("    rows.push([ticker, '', name, number(qty), '現物', '買建', '', '', number(price)].join('\t'));")
            pageScript.AppendLine("  }")
            pageScript.AppendLine("  return rows.join('\n');")
            pageScript.AppendLine("})();")
            ' ExecuteScriptAsync returns the script's value JSON-encoded, so it passes through
            ' DecodeScriptString before being stored.
            Plist = DecodeScriptString(Await view2.ExecuteScriptAsync(pageScript.ToString()))
            DebugPrint("GetPositionList R:002", "Log.txt")


            view2.CoreWebView2.Navigate(SBIUS_MARGIN_ASSETS_URL)
            Await EdgeComplete(確認文, 20000, 0)

            Thread.Sleep(m_option_sleep)

            DebugPrint("GetPositionList R:004", "Log.txt")

            Dim marginPageScript As New System.Text.StringBuilder()
            marginPageScript.AppendLine("(() => {")
            marginPageScript.AppendLine("  const clean = s => (s || '').replace(/\r/g, '').replace(/\s+/g, ' ').trim();")
            marginPageScript.AppendLine("  const number = s => clean(s).replace(/[^0-9.\-]/g, '');")
            marginPageScript.AppendLine("  const cell = (row, label) => { const e = row.querySelector('[data-label=""' + label + '""]'); return clean(e ? e.innerText : ''); };")
            marginPageScript.AppendLine("  const firstCell = (row, labels) => { for (const label of labels) { const v = cell(row, label); if (v) return v; } return ''; };")
            marginPageScript.AppendLine("  const rows = [];")
            marginPageScript.AppendLine("  for (const row of document.querySelectorAll('li.table-row')) {")
            marginPageScript.AppendLine("    const text = clean(row.innerText);")
            marginPageScript.AppendLine("    if (!text || text.indexOf('現在、お客様の建玉情報はございません') >= 0) continue;")
            ' Margin rows may carry the ticker in data-ga-ticker instead of data-security-code.
            marginPageScript.AppendLine("    const codeEl = row.querySelector('[data-security-code], [data-ga-ticker]');")
            marginPageScript.AppendLine("    const ticker = codeEl ? clean(codeEl.getAttribute('data-security-code') || codeEl.getAttribute('data-ga-ticker')) : ((text.match(/\b[A-Z]{1,6}\b/) || [''])[0]);")
            marginPageScript.AppendLine("    if (!ticker) continue;")
            marginPageScript.AppendLine("    const qty = number(firstCell(row, ['建玉数量', '数量', '保有数量']));")
            marginPageScript.AppendLine("    const price = number(firstCell(row, ['建単価', '参考単価', '平均建単価', '取得単価']));")
            marginPageScript.AppendLine("    const sideText = firstCell(row, ['売買', '建区分']) || text;")
            ' The side is 売建 when the 売買 or 建区分 cell contains 売. When neither cell exists, the
            ' whole row text is checked; anything else counts as 買建.
            marginPageScript.AppendLine("    const side = sideText.indexOf('売') >= 0 ? '売建' : '買建';")
            marginPageScript.AppendLine("    if (!qty) continue;")
            marginPageScript.AppendLine("    const nameEl = row.querySelector('a.text-link');")
            marginPageScript.AppendLine("    const name = nameEl ? clean(nameEl.innerText) : clean(text.replace(ticker, '').replace(qty, '').replace(/[0-9,.]+\s*(USD|円|%)/g, '').replace(/買建|売建|返済|注文/g, ''));")
            marginPageScript.AppendLine("    rows.push([ticker, '', name, number(qty), '信用', side, '', '', number(price)].join('\t'));")
            marginPageScript.AppendLine("  }")
            marginPageScript.AppendLine("  return rows.join('\n');")
            marginPageScript.AppendLine("})();")
            Dim marginText As String = DecodeScriptString(Await view2.ExecuteScriptAsync(marginPageScript.ToString()))
            ' A CRLF is added only when both parts are non-empty, so Plist never starts or ends
            ' with a blank line.
            If marginText <> "" Then
                If Plist <> "" Then Plist &= vbCrLf
                Plist &= marginText
            End If


            DebugPrint("GetPositionList R:005", "Log.txt")

        Catch ex As Exception

            DebugPrint("GetPositionList R:999", "Log.txt")

            ' If the margin step throws, Plist can still hold the stock rows gathered before it.
            ReturnCd = 8
            mess = HandleOrderException("GetPositionListT", "建玉取得", ex, False, True)

        End Try


        DebugPrint("GetPositionList R:008", "Log.txt")
        ' Set after both success and failure, since it sits outside the Try.
        FinishSW = 1


    End Function

    ''' <summary>
    ''' Looks for the first element with class 'fl01 fRed01 bold'. When the script yields the JSON
    ''' text null, errmess is cleared. Otherwise result becomes -1 and errmess gets the text with
    ''' the escaped tabs, escaped newlines and quotes removed.
    ''' </summary>
    Async Function Check_ErrorDisplay() As Task

        txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.getElementsByClassName('fl01 fRed01 bold')[0];e.innerText;")
        If Not Replace(txt, Chr(34), "") = "null" Then
            result = -1
            txt = Replace(txt, "\t", "")
            txt = Replace(txt, "\n", "")
            txt = Replace(txt, Chr(34), "")
            errmess = txt
        Else
            errmess = ""
        End If

    End Function
    ''' <summary>
    ''' Puts the buying power as plain number text into mess, or an error text on failure. Unlike
    ''' GetPositionListT, it neither calls AssignForm nor activates the form, and it leaves result
    ''' untouched.
    ''' </summary>
    Async Function GetBuyingPowerT() As Task

        Dim buyingPower As String


        buyingPower = ""

        Try
            Dim loggedIn As Integer = 0

            If Form.Visible Then
                Dim html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                Dim url As String = view2.CoreWebView2.Source

                If IsSbiLoggedInHtml(url, html) Then
                    loggedIn = 1
                End If
            End If

            If loggedIn = 0 Then

                Await LoginT()

                ' ReturnCd values 8 and -1 both map to the same login error text.
                If ReturnCd = 8 Or ReturnCd = -1 Then
                    errmess = "失敗(ログインエラー)"
                    mess = errmess
                    Exit Try
                End If

                If ReturnCd = 9 Then
                    errmess = "失敗(IE TimeOut)"
                    mess = errmess
                    Exit Try
                End If

                Thread.Sleep(m_option_sleep)


            End If


            If Await EnsureForeignTradeAuthAsync() = False Then
                ' On an authentication failure the routine leaves with buyingPower still empty.
                Exit Try
            End If


            Thread.Sleep(m_option_sleep)

            ' Cleared only after login and authentication succeed, so the early exits above keep
            ' their error texts in mess.
            mess = ""
            errmess = ""

            view2.CoreWebView2.Navigate(SBIUS_WALLET_URL)
            Await EdgeComplete(確認文, 20000, 0)

            Thread.Sleep(m_option_sleep)


            Dim balancePageScript As New System.Text.StringBuilder()
            balancePageScript.AppendLine("(() => {")
            balancePageScript.AppendLine("  const clean = s => (s || '').replace(/\r/g, '').replace(/\s+/g, ' ').trim();")
            balancePageScript.AppendLine("  const rows = Array.from(document.querySelectorAll('li.table-row')).map(row => clean(row.innerText));")
            ' Prefers the first row that starts with 買付余力 and mentions USD, then any row that
            ' starts with 買付余力. With neither, the script returns ''.
            balancePageScript.AppendLine("  const row = rows.find(s => s.indexOf('買付余力') === 0 && s.indexOf('USD') >= 0) || rows.find(s => s.indexOf('買付余力') === 0);")
            balancePageScript.AppendLine("  if (!row) return '';")
            ' Takes the first number in the row, with an optional USD or 円 suffix, then strips the
            ' commas and suffix: "買付余力 12,345.67 USD" gives "12345.67".
            balancePageScript.AppendLine("  const values = Array.from(row.matchAll(/-?[0-9][0-9,]*(?:\.[0-9]+)?\s*(?:USD|円)?/g)).map(m => m[0]);")
            balancePageScript.AppendLine("  if (values.length > 0) return values[0].replace(/,/g, '').replace(/\s*(USD|円)/g, '');")
            balancePageScript.AppendLine("  return '';")
            balancePageScript.AppendLine("})();")
            buyingPower = DecodeScriptString(Await view2.ExecuteScriptAsync(balancePageScript.ToString()))
            mess = buyingPower


        Catch ex As Exception

            DebugPrint("ClassSBIUS::GetBuyingPowerT R:007", "Log.txt")

            ' The exception message goes into both errmess and mess, so a caller reading mess sees
            ' the error instead of a number.
            errmess = "システムエラー(" & ex.Message & ")"
            mess = errmess
            Exit Try
        End Try
        FinishSW = 1
        If mess = "" Then mess = buyingPower

    End Function

#End Region
End Class
