' Places one stock order by driving the broker's web pages in the WebView2 control held in
' ModuleUnion. It handles margin, cash and odd-lot orders, with optional stop, stop-plus-normal
' and attached closing orders. OrderEntryT checks and converts its arguments, tests whether the
' page is already logged in, searches the stock, opens the order form, fills side, term, market,
' quantity, price, account and closing fields, enters the PIN, confirms and submits. The outcome
' travels through shared state: ModuleUnion.result and ModuleUnion.mess carry it,
' ModuleUnion.ReturnCd is read after page waits, and errmess is read after Check_ErrorDisplay,
' 口座指定 and 期間指定. Labelled GoTo jumps give the retries and the single exit at 終了処理, and Option
' Compare Text makes the string comparisons, InStr and Like here ignore case.
Option Compare Text
Option Explicit On
Imports System.Web
Imports System.Math
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json

Partial Public Class ClassRakutenE
    Inherits ClassBase
    Implements IClassRakutenE

    ''' <summary>
    ''' aNum is signed and only its absolute value is typed as the quantity. a取引区分, a執行 and aMarket
    ''' are converted through ModuleUnion before use, and a non-empty a返済執行 attaches a closing
    ''' order. Nothing is returned: callers read ModuleUnion.result, which is 1 on success and 0, -1
    ''' or -2 on failure, together with ModuleUnion.mess.
    ''' </summary>
    Public Async Function OrderEntryT(ByVal aCode As Object, ByVal aMarket As Object, ByVal aNum As Object, ByVal a執行 As Object, ByVal aValue As Object, ByVal a取引区分 As Object, ByVal a逆指値発動後指値 As Object, ByVal a逆指通常逆指値 As Object, ByVal a逆指通常逆指方向 As Object, ByVal a注文期限 As Object, ByVal a口座 As Object, ByVal a返済執行 As Object, ByVal a返済Value As Object, ByVal a返済注文期限 As Object, ByVal aSOR As Object) As Task
        Dim url As String
        Dim 入力値 As String
        Dim ログイン As Integer
        Dim 画面 As Object
        Dim sw As Stopwatch
        Dim 市場名 As String
        Dim 市場数 As Integer
        Dim i As Integer
        ' リトライ counts passes of the odd-lot quantity and price input loops and is reset to 0
        ' before each loop.
        Dim リトライ As Object
        ' DBリトライ counts confirm re-sends after the DB error text appears, starting from 1.
        Dim DBリトライ As Integer
        Dim html As String

        ' When AssignForm returns True, InitializeAsync is awaited before any script is sent to
        ' the browser.
        If ModuleUnion.AssignForm("楽天", m_userid, m_pass, m_meigi, Me) Then
            Await ModuleUnion.InitializeAsync()
        End If
        ' This check reads the raw, unconverted 執行 and runs before the 再試行 label, so a jump back
        ' to 再試行 does not repeat it.
        If a取引区分 = "単元未満株" AndAlso (a執行 <> "指値" And a執行 <> "成行") Then
            ModuleUnion.result = 0
            ModuleUnion.mess = "失敗(単元未満株は指値/成行のみ有効)"
            Excelを手前に設定()
            GoTo 終了処理
        End If
再試行:
        DebugPrint("ClassRakutenE::OrderEntryT R:000", "Log.txt")
        ' These values are reset on every pass, including the jumps back from the odd-lot quantity
        ' check and from the cross-trade retry, so an earlier attempt's outcome does not carry
        ' over.
        ModuleUnion.result = 1
        ModuleUnion.mess = ""
        ' A zero quantity is rejected with -1 before anything touches the browser.
        If aNum = 0 Then
            ModuleUnion.mess = "エラー(株数が0)"
            ModuleUnion.result = -1
            GoTo 終了処理
        End If
        ' aCode is used as a string here, and only four characters pass. For example, 1234 passes
        ' and 12345 fails with result 0.
        If aCode.length <> 4 Then
            ModuleUnion.mess = "失敗(銘柄コードが4桁以外)"
            ModuleUnion.result = 0
            GoTo 終了処理
        End If
        市場名 = ""
        ' After conversion, t and q both map to 東証 and n maps to 名証. SOR also selects 東証, which is
        ' the label searched for in the market list later. Any other non-empty code fails with -1.
        aMarket = ModuleUnion.ConvMarketCode(aMarket)
        If aMarket <> "" Then
            If aMarket = "t" Or aMarket = "q" Then
                市場名 = "東証"
            ElseIf aMarket = "n" Then
                市場名 = "名証"
            ElseIf UCase(aMarket) = "SOR" Then
                市場名 = "東証"
            Else
                ModuleUnion.result = -1
                ModuleUnion.mess = "失敗(取引市場が不正です)"
                GoTo 終了処理
            End If
        Else
            ' This check uses the raw 取引区分 because the conversion happens on the next step.
            If a取引区分 <> "現物" And a取引区分 <> "単元未満株" Then
                ModuleUnion.result = -1
                ModuleUnion.mess = "失敗(取引市場が指定されていません)"
                GoTo 終了処理
            End If
        End If
        ' From here on, a取引区分 holds the converted value, which is compared against 現物, 単元未満株, 制度,
        ' 無期限, 14日 and 1日 below.
        a取引区分 = ModuleUnion.Conv取引区分(a取引区分)
        If a執行 <> "強制不成" Then
            ' The converted name is what the later Select Case and the auto-adjust calls match
            ' against.
            a執行 = ModuleUnion.Conv執行条件(a執行, True)
        End If
        ' A DBNull or empty price becomes 0, so a market order with a blank price still has a
        ' number for Str() and the comparisons below.
        If IsDBNull(aValue) OrElse (aValue = Nothing) Then
            aValue = 0
        End If
        If IsNothing(aValue) Then
            aValue = 0
        End If
        DebugPrint("ClassRakutenE::OrderEntryT R:001", "Log.txt")

        ' An exception anywhere in the browser phase lands in the Catch at the end. The Catch sets
        ' ReturnCd to 8 and leaves through Exit Function instead of 終了処理.
        Try
            ログイン = 0
            ' The session is only taken as logged in when the form is visible, the body lacks the
            ' login prompt and the current URL is on the member host.
            If ModuleUnion.Form.Visible Then
                ' ExecuteScriptAsync returns a JSON-encoded string, but InStr still finds plain
                ' text inside it.
                html = Await ModuleUnion.view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                url = ModuleUnion.view2.CoreWebView2.Source
                If InStr(html, "ログインIDとパスワードを入力して、ログインしてください") = 0 And InStr(url, "https://member.rakuten-sec.co.jp/") > 0 Then
                    ログイン = 1
                End If
            End If
            ' Even when the page looks logged in, the stock search is run, and the text 最低売買代金 on
            ' the result page confirms the session. Without that text, ログイン is cleared and the
            ' full login path runs.
            If ログイン = 1 Then
                ' EscapeJavaScriptString keeps the code from breaking out of the single-quoted
                ' script literal.
                Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('#search-stock-01').value='" + ModuleUnion.EscapeJavaScriptString(aCode) + "';")
                ' A synthetic click event is dispatched on the search button. EdgeComplete is then
                ' awaited, and a sleep of m_option_sleep ms lets the page settle before its text
                ' is read.
                Await ModuleUnion.view2.ExecuteScriptAsync("e=document.querySelector('#searchStockFormSearchBtn');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await ModuleUnion.EdgeComplete("", 0, 0)
                Await ModuleUnion.Sleep(m_option_sleep)
                If InStr(Await ModuleUnion.view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;"), "最低売買代金") = 0 Then
                    ログイン = 0
                End If
            End If
            If ログイン = 0 Then
                DebugPrint("ClassRakutenE::OrderEntryT R:002", "Log.txt")
                ' LoginT reports through ReturnCd. The values 8, 9 and -1 abort with result -2
                ' before any search is made.
                Await LoginT()
                If ModuleUnion.ReturnCd = 8 Then
                    ModuleUnion.result = -2
                    GoTo 終了処理
                End If
                If ModuleUnion.ReturnCd = 9 Or ModuleUnion.ReturnCd = -1 Then
                    ModuleUnion.result = -2
                    GoTo 終了処理
                End If
                Await ModuleUnion.Sleep(m_option_sleep)
                ' After login the same search is repeated, so both paths reach the stock page in
                ' the same state.
                Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('#search-stock-01').value='" + ModuleUnion.EscapeJavaScriptString(aCode) + "';")
                Await ModuleUnion.view2.ExecuteScriptAsync("e=document.querySelector('#searchStockFormSearchBtn');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await ModuleUnion.EdgeComplete("", 0, 0)
                Await ModuleUnion.Sleep(m_option_sleep)
            End If
            ' These ReturnCd checks apply to whichever search ran last, from either branch above.
            If ModuleUnion.ReturnCd = 8 Then
                DebugPrint("ClassRakutenE::OrderEntryT R:002-1", "Log.txt")
                ModuleUnion.mess = "システムエラー(銘柄画面表示) 1"
                ModuleUnion.result = 0
                GoTo 終了処理
            End If
            If ModuleUnion.ReturnCd = 9 Then
                DebugPrint("ClassRakutenE::OrderEntryT R:002-2", "Log.txt")
                ModuleUnion.mess = "Timeout(銘柄画面表示)"
                ModuleUnion.result = 0
                GoTo 終了処理
            End If
            ' errmess is read after Check_ErrorDisplay. The no-matching-stock text is mapped to a
            ' fixed message, and any other text is wrapped in 失敗(...).
            Await Check_ErrorDisplay()
            If errmess <> "" Then
                If InStr(errmess, "該当する銘柄はありませんでした") > 0 Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:002-3", "Log.txt")
                    ModuleUnion.mess = "失敗(該当銘柄なし)"
                Else
                    DebugPrint("ClassRakutenE::OrderEntryT R:002-4", "Log.txt")
                    ModuleUnion.mess = "失敗(" & errmess & ")"
                End If
                ModuleUnion.result = 0
                GoTo 終了処理
            End If
            DebugPrint("ClassRakutenE::OrderEntryT R:003", "Log.txt")
            ' sw times the polling for the order form. It is restarted later for the confirm
            ' retries and for the acceptance polling.
            sw = New Stopwatch()
            sw.Restart()
画面表示:
            ' The polling branch below re-enters here. Each pass activates the form and clicks the
            ' entry link again.
            ModuleUnion.Form.Activate()
            ' Cash orders open a dropdown, and 100 ms later, inside the page, the 単元株 買い注文 link is
            ' clicked. Optional chaining turns a missing element into a no-op instead of a script
            ' error.
            If a取引区分 = "現物" Then
                DebugPrint("ClassRakutenE::OrderEntryT R:003-1", "Log.txt")
                Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('button.pcmm_frctnl-menu-dpdn-btn')?.click();setTimeout(()=>{[...document.querySelectorAll('a.pcmm_frctnl-dpdn__link')].find(a=>a.textContent.trim()==='単元株 買い注文')?.click();},100);")
                Await ModuleUnion.EdgeComplete("", 0, 0)
                Await ModuleUnion.Sleep(m_option_sleep)
            ElseIf a取引区分 = "単元未満株" Then
                DebugPrint("ClassRakutenE::OrderEntryT R:003-1-1", "Log.txt")
                ' For odd lots the buy link must be found, and the entry form is checked again
                ' by IsRakutenKabuminiEntryFormAsync after loading.
                If Not Await ClickRakutenKabuminiBuyLinkAsync() Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:003-1-1-E", "Log.txt")
                    ModuleUnion.mess = "失敗(かぶミニ指定不可)"
                    ModuleUnion.result = -1
                    GoTo 終了処理
                End If
                ' EdgeCompleteE is given the #orderValueInput selector, the field the odd-lot
                ' quantity is later typed into.
                Await ModuleUnion.EdgeCompleteE("#orderValueInput", 0, 0)
                Thread.Sleep(m_option_sleep)
            Else
                DebugPrint("ClassRakutenE::OrderEntryT R:003-2", "Log.txt")
                ' Margin orders use the linkBuyNew entry. Buy or sell is chosen later on the form
                ' itself.
                Await ModuleUnion.view2.ExecuteScriptAsync("document.getElementById('linkBuyNew')?.click();")
                Await ModuleUnion.EdgeComplete("", 0, 0)
                Await ModuleUnion.Sleep(m_option_sleep)
            End If
            ' When ReturnCd is 8 after opening the form, a page error is looked for first.
            ' Otherwise the message says the order type may be unsupported and names the converted
            ' 取引区分.
            If ModuleUnion.ReturnCd = 8 Then
                DebugPrint("ClassRakutenE::OrderEntryT R:003-3-1", "Log.txt")
                Await Check_ErrorDisplay()
                If errmess <> "" Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:003-3-2", "Log.txt")
                    ModuleUnion.mess = "失敗(" & errmess & ")"
                    ModuleUnion.result = 0
                    GoTo 終了処理
                End If
                DebugPrint("ClassRakutenE::OrderEntryT R:003-3-3", "Log.txt")
                ModuleUnion.mess = "失敗(取引画面以降失敗 指定注文に非対応の可能性あり 取引区分=" + a取引区分 + ")"
                ModuleUnion.result = 0
                GoTo 終了処理
            End If
            If ModuleUnion.ReturnCd = 9 Then
                DebugPrint("ClassRakutenE::OrderEntryT R:003-4", "Log.txt")
                ModuleUnion.mess = "Timeout(銘柄画面表示)"
                ModuleUnion.result = 0
                GoTo 終了処理
            End If
            画面 = Await ModuleUnion.view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
            If a取引区分 = "単元未満株" Then
                If Not Await IsRakutenKabuminiEntryFormAsync() Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:003-1-1-F", "Log.txt")
                    ModuleUnion.mess = "失敗(かぶミニ指定不可)"
                    ModuleUnion.result = -1
                    GoTo 終了処理
                End If
            End If
            ' ただいまの時間 marks an out-of-hours page, which ends with -1 without polling.
            If InStr(画面, "ただいまの時間") <> 0 Then
                ModuleUnion.mess = "失敗(時間外)"
                ModuleUnion.result = -1
                GoTo 終了処理
            End If
            ' The order form is recognised by its price-ladder hint text.
            If InStr(画面, "値段をクリックすると注文の価格欄に反映され") = 0 Then
                If InStr(画面, "該当する銘柄はありませんでした") = 0 Then
                    ' Polls for the order form, reopening it on each pass, until
                    ' m_option_timeout milliseconds have passed since sw started. A page showing "no
                    ' matching stock" skips polling and falls through to the error check
                    ' below.
                    If m_option_timeout >= sw.ElapsedMilliseconds Then
                        GoTo 画面表示
                    End If
                    DebugPrint("ClassRakutenE::OrderEntryT R:003-5", "Log.txt")
                    ModuleUnion.DebugMsgBox("注文画面に遷移でタイムアウトが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    ModuleUnion.mess = "timeout(注文画面に遷移)"
                    ModuleUnion.result = -2
                    GoTo 終了処理
                End If
            End If
            Await Check_ErrorDisplay()
            If errmess <> "" Then
                If InStr(errmess, "該当する銘柄はありませんでした") > 0 Then
                    ModuleUnion.mess = "失敗(該当銘柄なし)"
                Else
                    ModuleUnion.mess = "失敗(" & errmess & ")"
                End If
                ModuleUnion.result = 0
                GoTo 終了処理
            End If
            DebugPrint("ClassRakutenE::OrderEntryT R:004", "Log.txt")
            ' With auto-adjust on, the price-limit range printed on the form is parsed and passed
            ' with the order values to the ModuleUnion adjusters. The prices typed afterwards are
            ' whatever these variables hold once the calls return.
            If m_option_指値自動調整 Then
                txt = Await ModuleUnion.view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                ' For a segment such as ：1,000～1,500, removing commas and JSON quotes gives
                ' ：1000～1500. The two cutoff calls below then split it at ： and ～, giving 下限 1000
                ' and 上限 1500. If a part does not parse, CDbl throws and the Catch handles it.
                txt = ModuleUnion.cutoff(txt, "値幅制限", "円", 1, 0, 0)
                If txt <> "" Then
                    txt = Trim(ModuleUnion.Trimz(txt))
                    txt = Replace(txt, ",", "")
                    txt = Replace(txt, """", "")
                    Dim 下限 As Double = CDbl(ModuleUnion.cutoff(txt, "：", "～", 1, 0, 0))
                    Dim 上限 As Double = CDbl(ModuleUnion.cutoff(txt, "～", "", 1, 0, 0))
                    ' The adjuster is chosen by the converted 執行: the plain limit variants, 逆指, or
                    ' 逆指通常. Market variants skip adjustment.
                    Select Case a執行
                        Case "指値", "寄指", "引指", "指成", "不成", "大引不成", "強制不成"
                            ModuleUnion.指値自動調整(aValue, a執行, aNum, 上限, 下限)
                        Case "逆指"
                            ModuleUnion.逆指値自動調整(aValue, a逆指値発動後指値, a執行, aNum, 上限, 下限)
                        Case "逆指通常"
                            ModuleUnion.OCO自動調整(aValue, a逆指通常逆指値, a逆指値発動後指値, a執行, aNum, 上限, 下限)
                    End Select
                    ' A closing price is adjusted only when it is set and is not a 値幅 type. It is
                    ' adjusted as the opposite side with an empty 執行, so buying 100 adjusts the
                    ' closing order as -100.
                    If a返済Value <> 0 And InStr(a返済執行, "値幅") = 0 Then
                        Dim 返済執行 As Object = ""
                        ModuleUnion.指値自動調整(a返済Value, 返済執行, aNum * -1, 上限, 下限)
                    End If
                End If
            End If
            DebugPrint("ClassRakutenE::OrderEntryT R:003", "Log.txt")
            ' The stop and stop-plus-normal tabs are opened by their link text before the side and
            ' price fields are set.
            If a執行 = "逆指" Then
                Await ModuleUnion.Anchor_click_byText("逆指値")
                Await ModuleUnion.EdgeComplete("", 0, 0)
            ElseIf a執行 = "逆指通常" Then
                Await ModuleUnion.Anchor_click_byText("逆指値付通常")
                Await ModuleUnion.EdgeComplete("", 0, 0)
            End If
            ' This short pause comes after any tab switch and before the form fields are touched.
            Await ModuleUnion.Sleep(100)
            DebugPrint("ClassRakutenE::OrderEntryT R:005", "Log.txt")
            ' Side and margin-term radios are only set for margin orders. Cash and odd-lot orders
            ' skip this whole block.
            If a取引区分 <> "現物" And a取引区分 <> "単元未満株" Then
                ' The sign of aNum selects the side: positive is buy, negative is sell. Zero
                ' was already rejected at the start.
                If aNum > 0 Then
                    ' Each radio is set by clicking its label. DoEvents and a sleep let the page
                    ' react before the checked value is read back, and the JSON result is unquoted
                    ' with Trim on the double-quote character.
                    Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('label[for=""buy""]').click();")
                    Application.DoEvents()
                    Thread.Sleep(m_option_sleep)
                    ' A buy must leave tradeType at 3, and a sell must leave it at 1 in the branch
                    ' below. Any other value aborts with result 0.
                    If (Await ModuleUnion.view2.ExecuteScriptAsync(vbCrLf & "document.querySelector('input[name=""tradeType""]:checked')?.value" & vbCrLf)).Trim(""""c) <> "3" Then
                        ModuleUnion.mess = "失敗(買建無効)"
                        ModuleUnion.result = 0
                        GoTo 終了処理
                    End If
                Else
                    Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('label[for=""sell""]').click();")
                    Application.DoEvents()
                    Thread.Sleep(m_option_sleep)
                    If (Await ModuleUnion.view2.ExecuteScriptAsync(vbCrLf & "document.querySelector('input[name=""tradeType""]:checked')?.value" & vbCrLf)).Trim(""""c) <> "1" Then
                        ModuleUnion.mess = "失敗(売建無効)"
                        ModuleUnion.result = 0
                        GoTo 終了処理
                    End If
                End If
                ' After Conv取引区分, a margin order must be one of 制度, 無期限, 14日 or 1日. Any other
                ' value fails in the Else below before quantity or price is touched.
                If a取引区分 = "制度" Then
                    ' Each term clicks its label and then requires a specific mgnMaturityCd: 制度
                    ' needs 1, 無期限 2, 14日 4 and 1日 5.
                    Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('label[for=""system_6m""]').click();")
                    Application.DoEvents()
                    Thread.Sleep(m_option_sleep)
                    If (Await ModuleUnion.view2.ExecuteScriptAsync(vbCrLf & "document.querySelector('input[name=""mgnMaturityCd""]:checked')?.value" & vbCrLf)).Trim(""""c) <> "1" Then
                        ModuleUnion.mess = "失敗(制度(6ヵ月)が無効)"
                        ModuleUnion.result = 0
                        GoTo 終了処理
                    End If
                ElseIf a取引区分 = "無期限" Then
                    Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('label[for=""general_3y""]').click();")
                    Application.DoEvents()
                    Thread.Sleep(m_option_sleep)
                    If (Await ModuleUnion.view2.ExecuteScriptAsync(vbCrLf & "document.querySelector('input[name=""mgnMaturityCd""]:checked')?.value" & vbCrLf)).Trim(""""c) <> "2" Then
                        ModuleUnion.mess = "失敗(一般(無期限)が無効)"
                        ModuleUnion.result = 0
                        GoTo 終了処理
                    End If
                ElseIf a取引区分 = "14日" Then
                    Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('label[for=""general_14d""]').click();")
                    Application.DoEvents()
                    Thread.Sleep(m_option_sleep)
                    If (Await ModuleUnion.view2.ExecuteScriptAsync(vbCrLf & "document.querySelector('input[name=""mgnMaturityCd""]:checked')?.value" & vbCrLf)).Trim(""""c) <> "4" Then
                        ModuleUnion.mess = "失敗(一般(14日)が無効)"
                        ModuleUnion.result = 0
                        GoTo 終了処理
                    End If
                ElseIf a取引区分 = "1日" Then
                    Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('label[for=""general_1d""]').click();")
                    Application.DoEvents()
                    Thread.Sleep(m_option_sleep)
                    If (Await ModuleUnion.view2.ExecuteScriptAsync(vbCrLf & "document.querySelector('input[name=""mgnMaturityCd""]:checked')?.value" & vbCrLf)).Trim(""""c) <> "5" Then
                        ModuleUnion.mess = "失敗(一般(1日)が無効)"
                        ModuleUnion.result = 0
                        GoTo 終了処理
                    End If
                Else
                    ModuleUnion.mess = "失敗(取引区分エラー)"
                    ModuleUnion.result = 0
                    GoTo 終了処理
                End If
            End If
            ' The market list is only touched for an explicit, non-SOR market. An empty market
            ' is allowed only for cash and odd-lot orders, as checked at the start.
            If aMarket <> "" And aSOR = False Then
                市場数 = CInt(Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelectorAll('select[name=""selMarketCd""]>option').length;"))
                ' CInt turns the JSON count into a number. With no options, the market step is
                ' skipped without error.
                If 0 < 市場数 Then
                    ' Options are matched by visible text using 1-based nth-child. If nothing
                    ' matches, the For loop leaves i at 市場数 + 1. For example 3 options with no
                    ' match leave i = 4, which the check after the loop detects.
                    For i = 1 To 市場数
                        txt = Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('select[name=""selMarketCd""]>option:nth-child(" & i & ")').innerText;")
                        ' innerText comes back JSON-quoted, so the quotes are removed before
                        ' comparing with 市場名.
                        If 市場名 = Replace(txt, """", "") Then
                            Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('select[name=""selMarketCd""]>option:nth-child(" & i & ")').selected=true;")
                            Exit For
                        End If
                    Next
                    If i > 市場数 Then
                        ModuleUnion.mess = "失敗(市場コードエラー)"
                        ModuleUnion.result = 0
                        GoTo 終了処理
                    End If
                End If
            End If
            ' With SOR off, both SOR controls are clicked. With SOR on, they are left as the page
            ' loaded them.
            If aSOR = False Then
                Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('#ordSetSorFlag').click();")
                Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('#chkboxSorKbn').click();")
            End If
            If a取引区分 <> "単元未満株" Then
                ' Str puts a leading space before positive numbers, which Trim removes. For
                ' example, aNum -300 becomes 300 through Abs, then Str gives " 300", and the field
                ' receives 300.
                Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('#orderValue').value='" + Trim(Str(Math.Abs(aNum))) + "';")
            Else
                リトライ = 0
数量入力:
                ' The odd-lot field is filled with SendKeys, which types into whatever window has
                ' focus. That is why the form is activated and the input focused first.
                ModuleUnion.Form.Activate()
                Await ModuleUnion.view2.ExecuteScriptAsync("e=document.querySelector('#orderValueInput');e.focus();")
                SendKeys.SendWait(Trim(Str(Math.Abs(aNum))))
                Thread.Sleep(m_option_sleep)
                入力値 = Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('#orderValueInput').value")
                入力値 = Replace(入力値, """", "")
                ' A read-back longer than expected means the keys were appended to earlier input.
                ' For example, aNum 5 read back as 55 restarts the whole order from 再試行 instead of
                ' retyping.
                If Len(Trim(Str(Math.Abs(aNum)))) < Len(入力値) Then
                    GoTo 再試行
                End If
                ' Any other mismatch retypes without clearing, for up to ten passes in all. After
                ' the tenth, the flow continues without another check.
                If Trim(Str(Math.Abs(aNum))) <> 入力値 Then
                    リトライ = リトライ + 1
                    If リトライ < 10 Then
                        GoTo 数量入力
                    End If
                End If
            End If
            DebugPrint("ClassRakutenE::OrderEntryT R:006", "Log.txt")
            If a取引区分 <> "単元未満株" Then
                ' For normal forms, the converted 執行 selects the price type and execCondCd. Market
                ' variants pick options by nth-child position, while limit variants set the
                ' select's value.
                Select Case a執行
                    Case "成行", "寄成", "引成"
                        Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('input#priceMarket').checked=true;")
                        ' 寄成 selects the fourth option and 引成 the fifth. Plain 成行 leaves the
                        ' select as loaded.
                        If a執行 = "寄成" Then
                            Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('select[name=""execCondCd""]>option:nth-child(4)').selected=true;")
                        ElseIf a執行 = "引成" Then
                            Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('select[name=""execCondCd""]>option:nth-child(5)').selected=true;")
                        End If
                    ' 強制不成 arrives here unconverted, because the start skips Conv執行条件 for it.
                    Case "指値", "寄指", "引指", "不成", "指成", "大引不成", "強制不成"
                        Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('input#priceLimit').checked=true;")
                        ' Str always writes a period as the decimal point, whatever the locale, so
                        ' 1234.5 is typed as 1234.5.
                        Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('#marketOrderPrice').value='" + Trim(Str(aValue)) + "';")
                        If a執行 = "寄指" Then
                            Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('select[name=""execCondCd""]').value=3;")
                        ElseIf a執行 = "引指" Then
                            Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('select[name=""execCondCd""]').value=4;")
                        ElseIf a執行 = "強制不成" Then
                            Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('select[name=""execCondCd""]').value=7;")
                        ElseIf a執行 = "不成" Or a執行 = "指成" Then
                            Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('select[name=""execCondCd""]').value=6;")
                        ElseIf a執行 = "大引不成" Then
                            Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('select[name=""execCondCd""]').value=6;")
                        End If
                    Case "逆指"
                        ' A plain stop types aValue as the trigger price. A buy ticks stopUp and a
                        ' sell ticks stopDown.
                        Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('#stopCondPrice').value='" + Trim(Str(aValue)) + "';")
                        If aNum > 0 Then
                            Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('#stopUp').checked = true;")
                        Else
                            Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('#stopDown').checked = true;")
                        End If
                        ' A positive post-trigger limit selects the first stopOrderKbn radio and
                        ' types that price. Zero or less selects the second radio with no price.
                        If a逆指値発動後指値 > 0 Then
                            Await ModuleUnion.view2.ExecuteScriptAsync("document.getElementsByName('stopOrderKbn')[0].checked = true;")
                            Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('#stopPrice').value='" + Trim(Str(a逆指値発動後指値)) + "';")
                        Else
                            Await ModuleUnion.view2.ExecuteScriptAsync("document.getElementsByName('stopOrderKbn')[1].checked = true;")
                        End If
                    Case "逆指通常"
                        ' A positive aValue gives the normal part a limit price through the first
                        ' marketOrderKbn radio. Otherwise the second radio is chosen and no price
                        ' is typed.
                        If aValue > 0 Then
                            Await ModuleUnion.view2.ExecuteScriptAsync("document.getElementsByName('marketOrderKbn')[0].checked = true;")
                            Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('#marketOrderPrice').value='" + Trim(Str(aValue)) + "';")
                        Else
                            Await ModuleUnion.view2.ExecuteScriptAsync("document.getElementsByName('marketOrderKbn')[1].checked = true;")
                        End If
                        Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('#stopCondPrice').value='" + Trim(Str(a逆指通常逆指値)) + "';")
                        ' The trigger direction follows a逆指通常逆指方向 when it is 以上 or 以下. When it is
                        ' empty, the direction follows the side: a sell with no direction picks
                        ' the second stopCondKbn radio. Any other text sets neither radio.
                        If (a逆指通常逆指方向 = "" And aNum > 0) Or a逆指通常逆指方向 = "以上" Then
                            Await ModuleUnion.view2.ExecuteScriptAsync("document.getElementsByName('stopCondKbn')[0].checked = true;")
                        ElseIf (a逆指通常逆指方向 = "" And aNum < 0) Or a逆指通常逆指方向 = "以下" Then
                            Await ModuleUnion.view2.ExecuteScriptAsync("document.getElementsByName('stopCondKbn')[1].checked = true;")
                        End If
                        If a逆指値発動後指値 > 0 Then
                            Await ModuleUnion.view2.ExecuteScriptAsync("document.getElementsByName('stopOrderKbn')[0].checked = true;")
                            Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('#stopPrice').value='" + Trim(Str(a逆指値発動後指値)) + "';")
                        Else
                            Await ModuleUnion.view2.ExecuteScriptAsync("document.getElementsByName('stopOrderKbn')[1].checked = true;")
                        End If
                    ' Any 執行 not listed fails with result 0 and a message box that shows the
                    ' value.
                    Case Else
                        ModuleUnion.result = 0
                        ModuleUnion.mess = "失敗(不正な執行)"
                        Excelを手前に設定()
                        ModuleUnion.DebugMsgBox("不正な「執行」です。サポート窓口(http://www.support.example/inq/)へお問い合わせ下さい。(" + a執行 + ")", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                        GoTo 終了処理
                End Select
                DebugPrint("ClassRakutenE::OrderEntryT R:007", "Log.txt")
                ' Expiry is skipped for 1日 margin orders. 期間指定 runs only for 指値, 逆指 and 逆指通常 with
                ' a limit price, but errmess is checked in every case inside this block.
                If a注文期限 <> "" And a取引区分 <> "1日" Then
                    If a執行 = "指値" Or a執行 = "逆指" Or (a執行 = "逆指通常" And aValue > 0) Then
                        Await 期間指定(a注文期限, Order_Shurui.注文)
                    End If
                    If errmess <> "" Then
                        DebugPrint("ClassRakutenE::OrderEntryT R:011-1", "Log.txt")
                        ModuleUnion.result = 0
                        ModuleUnion.mess = errmess
                        GoTo 終了処理
                    End If
                End If
            Else
                ' The odd-lot form can say that limit orders are currently unavailable. In that
                ' case 指値 fails, and other 執行 values click no price type here.
                txt = Await ModuleUnion.view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")
                If InStr(txt, "指値はリアルタイム取引時間のみ選択可能です") > 0 Then
                    If a執行 = "指値" Then
                        ModuleUnion.result = 0
                        ModuleUnion.mess = "失敗(指値はリアルタイム取引時間のみ選択可能です)"
                        Excelを手前に設定()
                        GoTo 終了処理
                    End If
                ElseIf a執行 = "指値" Then
                    ' Odd-lot limits must be whole numbers. 1234.5 Mod 1 is 0.5 and is rejected,
                    ' while 1234 Mod 1 is 0 and passes.
                    If aValue Mod 1 <> 0 Then
                        DebugPrint("ClassRakutenE::OrderEntryT R:020-1, Log.txt")
                        ModuleUnion.result = -1
                        ModuleUnion.mess = "失敗(単元未満株で小数点以下の指値は指定できません)"
                        GoTo 終了処理
                    End If
                    ' Limit is selected by a dispatched click before the price field is focused
                    ' and typed into.
                    Await ModuleUnion.view2.ExecuteScriptAsync("e=document.querySelector('input#priceLimit');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Thread.Sleep(m_option_sleep)
                    リトライ = 0
価格入力:
                    ModuleUnion.Form.Activate()
                    Await ModuleUnion.view2.ExecuteScriptAsync("e=document.querySelector('#lessUnitMarketOrderPriceInput');e.focus();")
                    Thread.Sleep(m_option_sleep)
                    ' The price is typed with SendKeys and read back. On a mismatch, 価格消去 empties
                    ' the field one backspace at a time and 価格入力 retypes it, for up to ten tries
                    ' before failing with result 0.
                    SendKeys.SendWait(Trim(Str(Math.Abs(aValue))))
                    Thread.Sleep(m_option_sleep)
                    入力値 = Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('#lessUnitMarketOrderPriceInput').value;")
                    入力値 = Replace(入力値, """", "")
                    If Trim(Str(Math.Abs(aValue))) <> 入力値 Then
                        リトライ = リトライ + 1
                        If リトライ < 10 Then
価格消去:
                            入力値 = Replace(Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('#lessUnitMarketOrderPriceInput').value;"), """", "")
                            ' Each erase pass re-reads the field, so backspaces continue until the
                            ' unquoted value is empty.
                            If 入力値 = "" Then
                                GoTo 価格入力
                            End If
                            SendKeys.SendWait("{BS}")
                            GoTo 価格消去
                        End If
                        DebugPrint("ClassRakutenE::OrderEntryT R:021, Log.txt")
                        ModuleUnion.result = 0
                        ModuleUnion.mess = "失敗(指値入力でエラーが発生しました)"
                        GoTo 終了処理
                    End If
                Else
                    ' Every odd-lot 執行 other than 指値 is sent as a market order by clicking
                    ' priceMarket.
                    Await ModuleUnion.view2.ExecuteScriptAsync("e=document.querySelector('input#priceMarket');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Thread.Sleep(m_option_sleep)
                End If
            End If
            DebugPrint("ClassRakutenE::OrderEntryT R:012", "Log.txt")
            ' 口座指定 receives a口座. A non-empty errmess afterwards fails the order with result 0.
            Await 口座指定(a口座)
            If errmess <> "" Then
                DebugPrint("ClassRakutenE::OrderEntryT R:012-1", "Log.txt")
                ModuleUnion.result = 0
                ModuleUnion.mess = "失敗(" & errmess & ")"
                GoTo 終了処理
            End If
            DebugPrint("ClassRakutenE::OrderEntryT R:008", "Log.txt")
            ' A non-empty 返済執行 enables the attached closing order through doSetOrder. Otherwise
            ' dontDoSetOrder is clicked instead.
            If a返済執行 <> "" Then
                Await ModuleUnion.view2.ExecuteScriptAsync("e=document.querySelector('input#doSetOrder');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await ModuleUnion.Sleep(m_option_sleep)
                ' Limit-type closing orders tick setPriceLimit and type a返済Value. setExecCondCd is
                ' then chosen by value: 寄指 3, 引指 4, 強制不成 and 通常不成 7, 不成 6, and 1 for plain 指値
                ' unless a closing expiry is given.
                If a返済執行 = "指値" Or a返済執行 = "寄指" Or a返済執行 = "引指" Or a返済執行 = "不成" Or a返済執行 = "通常不成" Or a返済執行 = "強制不成" Then
                    Await ModuleUnion.view2.ExecuteScriptAsync("document.getElementById('setPriceLimit').checked = true;")
                    Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('input[name=""setOrderPrice""]').value='" + Trim(Str(a返済Value)) + "';")
                    If a返済執行 = "寄指" Then
                        Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('select#setExecCondCd>option[value=""3""]').selected=true;")
                    ElseIf a返済執行 = "引指" Then
                        Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('select#setExecCondCd>option[value=""4""]').selected=true;")
                    ElseIf a返済執行 = "強制不成" Or a返済執行 = "通常不成" Then
                        Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('select#setExecCondCd>option[value=""7""]').selected=true;")
                    ElseIf a返済執行 = "不成" Then
                        Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('select#setExecCondCd>option[value=""6""]').selected=true;")
                    ElseIf a返済注文期限 <> "" And a取引区分 <> "1日" Then
                        Await 期間指定(a返済注文期限, Order_Shurui.返済注文)
                    Else
                        Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('select#setExecCondCd>option[value=""1""]').selected=true;")
                    End If
                    Await ModuleUnion.Sleep(100)
                ElseIf a返済執行 = "値幅" Or a返済執行 = "寄値幅" Or a返済執行 = "引値幅" Or a返済執行 = "不成値幅" Or a返済執行 = "強制不成値幅" Then
                    If a取引区分 = "現物" Then
                        ModuleUnion.result = 0
                        ModuleUnion.mess = "失敗(現物のときは値幅指定できません)"
                        Excelを手前に設定()
                        GoTo 終了処理
                    End If
                    ' The short pause after ticking profitMargin comes before the price field is
                    ' written.
                    Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('input#profitMargin').checked = true;")
                    Await ModuleUnion.Sleep(100)
                    Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('input#profitMarginPrice').value='" + Trim(Str(a返済Value)) + "';")
                    If a返済執行 = "寄値幅" Then
                        Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('select#setExecCondCd>option[value=""3""]').selected=true;")
                    ElseIf a返済執行 = "引値幅" Then
                        Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('select#setExecCondCd>option[value=""4""]').selected=true;")
                    ElseIf a返済執行 = "強制不成値幅" Then
                        Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('select#setExecCondCd>option[value=""7""]').selected=true;")
                    ElseIf a返済執行 = "不成値幅" Then
                        Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('select#setExecCondCd>option[value=""6""]').selected=true;")
                    End If
                Else
                    ModuleUnion.result = 0
                    ModuleUnion.mess = "失敗(不正なUターン執行)"
                    Excelを手前に設定()
                    GoTo 終了処理
                End If
                DebugPrint("ClassRakutenE::OrderEntryT R:009", "Log.txt")
                ' Closing expiry is skipped for 1日 margin orders, and a failure here reports a
                ' fixed message instead of errmess.
                If a返済注文期限 <> "" And a取引区分 <> "1日" Then
                    Await 期間指定(a返済注文期限, Order_Shurui.返済注文)
                    If errmess <> "" Then
                        ModuleUnion.result = 0
                        ModuleUnion.mess = "失敗(期間指定エラー)"
                        GoTo 終了処理
                    End If
                End If
            Else
                Await ModuleUnion.view2.ExecuteScriptAsync("e=document.querySelector('input#dontDoSetOrder');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await ModuleUnion.Sleep(m_option_sleep)
            End If
            DebugPrint("ClassRakutenE::OrderEntryT R:010", "Log.txt")
            ' sw is restarted so the confirm retry window is measured from this point.
            sw.Restart()
確認再試行:
            ' The PIN is written into the password field. For odd-lot orders the form is activated
            ' and the field focused first.
            If a取引区分 <> "単元未満株" Then
                Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('input[name=""password""]').value='" & ModuleUnion.EscapeJavaScriptString(m_pin) & "';")
                Await ModuleUnion.Sleep(100)
            Else
                ModuleUnion.Form.Activate()
                Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('input[name=""password""]').focus();")
                Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('input[name=""password""]').value='" & ModuleUnion.EscapeJavaScriptString(m_pin) & "';")
                Await ModuleUnion.Sleep(100)
            End If
            If a取引区分 <> "単元未満株" Then
                Await ModuleUnion.view2.ExecuteScriptAsync("e=document.querySelector('input[value=""注文内容を確認する""]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Else
                ' The odd-lot confirm button is found through DispatchByText1 by a text pattern on
                ' a button. Normal forms use the input whose value is that text.
                Await ModuleUnion.DispatchByText1("button", "*注文内容を確認する*", 1)
            End If
            Await ModuleUnion.EdgeComplete("", 0, 0)
            Await ModuleUnion.Sleep(m_option_sleep)
            ' An error or timeout while confirming ends with -2 after a message box.
            If ModuleUnion.ReturnCd = 8 Then
                ModuleUnion.DebugMsgBox("注文内容確認でエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                ModuleUnion.mess = "失敗(注文内容確認でエラー発生)"
                ModuleUnion.result = -2
                GoTo 終了処理
            End If
            If ModuleUnion.ReturnCd = 9 Then
                ModuleUnion.DebugMsgBox("注文内容確認でタイムアウトが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                ModuleUnion.mess = "timeout(注文内容確認)"
                ModuleUnion.result = -2
                GoTo 終了処理
            End If
            txt = Await ModuleUnion.view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")
            ' An out-of-hours page after confirming ends with -1, the same as on the form.
            If InStr(txt, "ただいまの時間") <> 0 Then
                ModuleUnion.mess = "失敗(時間外)"
                ModuleUnion.result = -1
                GoTo 終了処理
            End If
            If InStr(txt, "恐れ入りますが、再度操作してください。") <> 0 Then
                ' The page asked for the operation to be repeated. PIN entry and confirm are
                ' redone until m_option_timeout passes, measured from the sw.Restart before 確認再試行.
                If m_option_timeout >= sw.ElapsedMilliseconds Then
                    GoTo 確認再試行
                End If
                DebugPrint("ClassRakutenE::OrderEntryT R:010-1", "Log.txt")
                ModuleUnion.DebugMsgBox("注文内容確認でタイムアウトが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                ModuleUnion.mess = "timeout(注文内容確認)"
                ModuleUnion.result = -2
                GoTo 終了処理
            End If
            ' The page is read again for the DB error text. When it is found, the PIN and confirm
            ' steps are re-sent.
            txt = Await ModuleUnion.view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")
            ret = InStr(txt, "ＤＢエラーです。")
            If ret <> 0 And Not IsDBNull(ret) Then
                DebugPrint("ClassRakutenE::OrderEntryT R:011", "Log.txt")
                ' DBリトライ starts at 1 and rises after each re-send that still shows the error. The
                ' fifth such re-send makes it 6, which ends the loop. If the text clears sooner,
                ' the flow goes on to the result check.
                DBリトライ = 1
DB再試行:
                ModuleUnion.Form.Activate()
                Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('input[name=""password""]').focus();")
                Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('input[name=""password""]').value='" & ModuleUnion.EscapeJavaScriptString(m_pin) & "';")
                Await ModuleUnion.Sleep(100)
                If a取引区分 <> "単元未満株" Then
                    Await ModuleUnion.view2.ExecuteScriptAsync("e=document.querySelector('input[value=""注文内容を確認する""]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Else
                    Await ModuleUnion.DispatchByText1("button", "*注文内容を確認する*", 1)
                End If
                Await ModuleUnion.EdgeComplete("", 0, 0)
                Await ModuleUnion.Sleep(m_option_sleep)
                txt = Await ModuleUnion.view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")
                ret = InStr(txt, "ＤＢエラーです。")
                If ret <> 0 Then
                    DBリトライ = DBリトライ + 1
                    If DBリトライ <= 5 Then
                        GoTo DB再試行
                    End If
                End If
                If DBリトライ > 5 Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:012", "Log.txt")
                    ModuleUnion.DebugMsgBox("注文内容確認でＤＢエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    ModuleUnion.result = 0
                    ModuleUnion.mess = "失敗(ＤＢエラー)"
                    GoTo 終了処理
                End If
            End If
            DebugPrint("ClassRakutenE::OrderEntryT R:013", "Log.txt")
            html = ModuleUnion.ConvHTML(Await ModuleUnion.view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
            ret = InStr(html, "注　文")
            If ret <> 0 And Not IsDBNull(ret) Then
                DebugPrint("ClassRakutenE::OrderEntryT R:014", "Log.txt")
                ' result 1 is provisional here. Visual confirmation and the submit step below can
                ' still change it.
                ModuleUnion.result = 1
                ModuleUnion.mess = "成功"
            Else
                ModuleUnion.result = 0
                ' A cross-trade warning on a 成行 order restarts the whole entry from 再試行 as 寄成.
                ' Because 寄成 is not 成行, this happens at most once. Any other 執行 fails with -1.
                ret = InStr(html, "クロス取引になる可能性")
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:015-2", "Log.txt")
                    If a執行 = "成行" Then
                        a執行 = "寄成"
                        GoTo 再試行
                    End If
                    ModuleUnion.result = -1
                    ModuleUnion.mess = "失敗(クロス取引制限)"
                    GoTo 終了処理
                End If
                ' When the script yields no value, WebView2 returns the text null, so only a real
                ' popup message is examined.
                txt = Await ModuleUnion.view2.ExecuteScriptAsync("document.querySelector('#msgpop_id').innerText;")
                If txt <> "null" Then
                    ' Shortfall wording gives -2 when m_option_余力不足時中断 is on and -1 otherwise. Any
                    ' other popup text is returned inside 失敗(...).
                    If InStr(txt, "円以内で発注可能な") <> 0 Or InStr(txt, "円不足しています") <> 0 Or InStr(txt, "不足額") <> 0 Then
                        DebugPrint("ClassRakutenE::OrderEntryT R:015", "Log.txt")
                        If m_option_余力不足時中断 Then
                            ModuleUnion.result = -2
                        Else
                            ModuleUnion.result = -1
                        End If
                        ModuleUnion.mess = "失敗(余力不足)"
                        GoTo 終了処理
                    End If
                    DebugPrint("ClassRakutenE::OrderEntryT R:015-1", "Log.txt")
                    ModuleUnion.result = -1
                    ModuleUnion.mess = "失敗(" & txt & ")"
                    GoTo 終了処理
                End If
                DebugPrint("ClassRakutenE::OrderEntryT R:016", "Log.txt")
                ' The checks from here match known rejection texts in order, and the first match
                ' sets result and message. The shortfall texts follow the same -2 or -1 option as
                ' the popup check.
                ret = InStr(html, "東証は取引時間外")
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:016-0", "Log.txt")
                    ModuleUnion.result = -2
                    ModuleUnion.mess = "失敗(東証時間外)"
                    GoTo 終了処理
                End If
                ret = InStr(html, "値幅制限を越えています")
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:016-1", "Log.txt")
                    ModuleUnion.result = -1
                    ModuleUnion.mess = "失敗(値幅制限エラー)"
                    GoTo 終了処理
                End If
                ret = InStr(html, "信用新規売建は行えません")
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:016-2", "Log.txt")
                    ModuleUnion.result = -1
                    ModuleUnion.mess = "失敗(売建不可)"
                    GoTo 終了処理
                End If
                ret = InStr(html, "注文数量が発注時の売建可能数量を超えています")
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:016-3", "Log.txt")
                    ModuleUnion.result = -1
                    ModuleUnion.mess = "失敗(売建不可)"
                    GoTo 終了処理
                End If
                ret = InStr(html, "円不足しています(手数料は含まれておりません")
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:016-4", "Log.txt")
                    If m_option_余力不足時中断 Then
                        ModuleUnion.result = -2
                    Else
                        ModuleUnion.result = -1
                    End If
                    ModuleUnion.mess = "失敗(余力不足)"
                    GoTo 終了処理
                End If
                ' This and the later credit and purchase shortfall checks also show a message box
                ' when the option is on.
                ret = InStr(html, "受入保証金が30万円下回っているため、新規建てできません")
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:016-5", "Log.txt")
                    If m_option_余力不足時中断 Then
                        ModuleUnion.DebugMsgBox("信用新規建余力不足のため中断します。", MsgBoxStyle.Exclamation, "")
                        ModuleUnion.result = -2
                    Else
                        ModuleUnion.result = -1
                    End If
                    ModuleUnion.mess = "失敗(余力不足)"
                    GoTo 終了処理
                End If
                ret = InStr(html, "信用区分（弁済期限）が選択されていません")
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:016-6", "Log.txt")
                    ModuleUnion.result = -1
                    ModuleUnion.mess = "失敗(指定できない信用区分)"
                    GoTo 終了処理
                End If
                ' A wrong PIN always gives -2 with a message box, regardless of options.
                ret = InStr(html, "暗証番号が間違っています。再入力してください。")
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:016-7", "Log.txt")
                    ModuleUnion.DebugMsgBox("取引暗証番号が正しくありません。処理を中断します。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    ModuleUnion.result = -2
                    ModuleUnion.mess = "失敗(暗証番号エラー)"
                    GoTo 終了処理
                End If
                ret = InStr(html, "数量は、売買単位で割りきれる数値を入力してください。")
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:016-8", "Log.txt")
                    ModuleUnion.result = -1
                    ModuleUnion.mess = "失敗(売買単位不正)"
                    GoTo 終了処理
                End If
                ret = InStr(html, "値幅制限値以内で指定してください。")
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:016-9", "Log.txt")
                    ModuleUnion.result = -1
                    ModuleUnion.mess = "失敗(値幅制限エラー)"
                    GoTo 終了処理
                End If
                ret = InStr(html, "価格の刻みが正しくありません。")
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:016-10", "Log.txt")
                    ModuleUnion.result = -1
                    ModuleUnion.mess = "失敗(呼値エラー)"
                    GoTo 終了処理
                End If
                ret = InStr(html, "お客様の信用余力が不足しております。")
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:016-11", "Log.txt")
                    If m_option_余力不足時中断 Then
                        ModuleUnion.DebugMsgBox("信用新規建余力不足のため中断します。", MsgBoxStyle.Exclamation, "")
                        ModuleUnion.result = -2
                    Else
                        ModuleUnion.result = -1
                    End If
                    ModuleUnion.mess = "失敗(信用余力不足)"
                    GoTo 終了処理
                End If
                ret = InStr(html, "お客様の信用新規建余力が不足して")
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:016-12", "Log.txt")
                    If m_option_余力不足時中断 Then
                        ModuleUnion.DebugMsgBox("買付余力不足のため中断します。", MsgBoxStyle.Exclamation, "")
                        ModuleUnion.result = -2
                    Else
                        ModuleUnion.result = -1
                    End If
                    ModuleUnion.mess = "失敗(信用余力不足)"
                    GoTo 終了処理
                End If
                ret = InStr(html, "の購買余力が不足しています。")
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:016-13", "Log.txt")
                    If m_option_余力不足時中断 Then
                        ModuleUnion.DebugMsgBox("購買余力不足のため中断します。", MsgBoxStyle.Exclamation, "")
                        ModuleUnion.result = -2
                    Else
                        ModuleUnion.result = -1
                    End If
                    ModuleUnion.mess = "失敗(購買余力不足)"
                    GoTo 終了処理
                End If
                ' Stock-level trading restrictions end with result 0 instead of -1.
                ret = InStr(html, "新規買建停止銘柄のため、信用新規買建は行えません")
                If ret <> 0 Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:016-14", "Log.txt")
                    ModuleUnion.result = 0
                    ModuleUnion.mess = "失敗(信用新規買建禁止)"
                    GoTo 終了処理
                End If
                ret = InStr(html, "非貸借銘柄のため、ご指定の銘柄の売建は行えません")
                If ret <> 0 Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:016-15", "Log.txt")
                    ModuleUnion.result = 0
                    ModuleUnion.mess = "失敗(信用新規売建禁止)"
                    GoTo 終了処理
                End If
                ret = InStr(html, "この銘柄のお取引は制限されています")
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:016-16", "Log.txt")
                    ModuleUnion.result = 0
                    ModuleUnion.mess = "失敗(信用制限)"
                    GoTo 終了処理
                End If
                ret = InStr(html, "ご指定の銘柄は、信用取引ができません")
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:016-16", "Log.txt")
                    ModuleUnion.result = 0
                    ModuleUnion.mess = "失敗(信用取引不可)"
                    GoTo 終了処理
                End If
                ret = InStr(html, "寄付後に執行条件寄付す")
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:016-17", "Log.txt")
                    ModuleUnion.result = 0
                    ModuleUnion.mess = "失敗(寄付後に寄付注文)"""
                    GoTo 終了処理
                End If
                ret = InStr(html, "セット注文を受付できません")
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:016-18", "Log.txt")
                    ModuleUnion.result = -1
                    ModuleUnion.mess = "失敗(セット注文できない条件)"
                    GoTo 終了処理
                End If
                ' The * wildcards in Like let any quantity text and surrounding markup sit between
                ' the fixed phrases.
                If html Like "*入力された数量*は単元株のため、「通常取引画面」から注文できます*" Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:016-18", "Log.txt")
                    ModuleUnion.result = -1
                    ModuleUnion.mess = "失敗(株数が単元株以上)"
                    GoTo 終了処理
                End If
                ret = InStr(html, "ただいまの時間、単元未満株注文は受付しておりません")
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:016-18", "Log.txt")
                    ModuleUnion.result = -1
                    ModuleUnion.mess = "失敗(注文時間外 単元未満株)"
                    GoTo 終了処理
                End If
                ' When no known text matched, any page error from Check_ErrorDisplay is reported
                ' before the generic message.
                Await Check_ErrorDisplay()
                If errmess <> "" Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:016-19", "Log.txt")
                    ModuleUnion.mess = "失敗(" & errmess & ")"
                    ModuleUnion.result = 0
                    GoTo 終了処理
                End If
                ' result is still 0 from the Else above when no known message matched.
                ModuleUnion.mess = "失敗(発注条件指定エラー)"
                GoTo 終了処理
            End If
            DebugPrint("ClassRakutenE::OrderEntryT R:017", "Log.txt")
            ' When visual confirmation is enabled, it runs after the confirmation page and before
            ' submit, and cancelling gives -2.
            If m_option_OrderVisualConfirm Then
                DebugPrint("ClassRakutenE::OrderEntryT 注文目視確認", "Log.txt")
                If Not Await ConfirmOrderVisualAsync(32) Then
                    DebugPrint("ClassRakutenE::OrderEntryT 注文目視確認キャンセル", "Log.txt")
                    ModuleUnion.mess = "中断(注文目視確認キャンセル)"
                    ModuleUnion.result = -2
                    GoTo 終了処理
                End If
            End If
            ' In test mode the order stops at the confirmation page without being submitted, and
            ' the result is 1 with テスト成功.
            If m_option_Testmode Then
                DebugPrint("ClassRakutenE::OrderEntryT R:017-1", "Log.txt")
                ModuleUnion.result = 1
                ModuleUnion.mess = "テスト成功"
            Else
                ' The order is submitted by a dispatched click on input#sbm, followed by a page
                ' wait and a sleep.
                Await ModuleUnion.view2.ExecuteScriptAsync("e=document.querySelector('input#sbm');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await ModuleUnion.EdgeComplete("", 0, 0)
                Await ModuleUnion.Sleep(m_option_sleep)
                If ModuleUnion.ReturnCd = 8 Then
                    ModuleUnion.DebugMsgBox("注文処理でエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    ModuleUnion.mess = "注文処理でエラー"
                    GoTo 終了処理
                End If
                If ModuleUnion.ReturnCd = 9 Then
                    ModuleUnion.DebugMsgBox("注文処理でタイムアウトが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    ModuleUnion.mess = "注文処理でタイムアウト"
                    GoTo 終了処理
                End If
                DebugPrint("ClassRakutenE::OrderEntryT R:018", "Log.txt")
                ' sw is restarted so the acceptance polling gets its own m_option_timeout window.
                sw.Restart()
結果確認:
                html = ModuleUnion.ConvHTML(Await ModuleUnion.view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
                ' The accepted text means success. Otherwise, a page error ends the order with its
                ' text, and with neither the page is re-read until the timeout.
                ret = InStr(html, "注文を受け付けました")
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassRakutenE::OrderEntryT R:019", "Log.txt")
                    ModuleUnion.result = 1
                    ModuleUnion.mess = "成功"
                Else
                    Await Check_ErrorDisplay()
                    If errmess <> "" Then
                        DebugPrint("ClassRakutenE::OrderEntryT R:019-1", "Log.txt")
                        ModuleUnion.mess = "失敗(" & errmess & ")"
                        GoTo 終了処理
                    End If
                    If m_option_timeout >= sw.ElapsedMilliseconds Then
                        GoTo 結果確認
                    End If
                    DebugPrint("ClassRakutenE::OrderEntryT R:019-2", "Log.txt")
                    ' After the timeout the result is 0. Since the submit click has already been
                    ' sent, the message warns that the order may still have gone through.
                    ModuleUnion.result = 0
                    ModuleUnion.mess = "失敗(0005) ※注文が成功している可能性もあります"
                End If
            End If
        Catch ex As Exception
            ' The Catch sets ReturnCd to 8 and takes mess from HandleOrderException, then leaves
            ' directly. It sets FinishSW itself because 終了処理 is skipped.
            DebugPrint("ClassRakutenE::OrderEntryT R:021", "Log.txt")
            ModuleUnion.ReturnCd = 8
            ModuleUnion.mess = HandleOrderException("OrderEntryT", "発注処理", ex, True, True)
            FinishSW = 1
            Exit Function
        End Try
終了処理:
        ' Every GoTo 終了処理 lands here. result and mess keep the values set before the jump, and
        ' FinishSW = 1 is the last step.
        DebugPrint("ClassRakutenE::OrderEntryT R:022", "Log.txt")
        FinishSW = 1
    End Function

End Class
