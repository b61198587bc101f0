' Closes a held stock position by driving the broker's member web pages in an embedded WebView2
' browser, using injected JavaScript, synthetic clicks and SendKeys typing. OrderExitT checks its
' arguments and reuses a live session or calls LoginT. Cash and odd-lot sales then pick a matching
' holding link from the holdings list, while margin closes search the position list and spread the
' quantity over the listed positions. The shared flow then sets the price and execution condition,
' expiry and PIN, opens the confirmation page (retrying on DB errors), submits, and polls for the
' acceptance text. Results go to the shared result and mess fields; exits through SubExit and the
' exception handler set FinishSW to 1, while success, test-mode and final-timeout paths jump
' straight to SubExit2. Option Compare Text makes =, <> and Like on strings case-insensitive here,
' so "nisa" and "NISA" compare equal.
Option Compare Text

Imports System.Threading

Partial Public Class ClassRakutenE
    Inherits ClassBase


    ''' <summary>
    ''' Arguments are Object and late-bound. aNum's sign matters: for margin it selects
    ''' cmbPositionKbn value 3 (negative) or 1 (positive), and for stop orders it picks the trigger
    ''' direction. Only its absolute value is entered as the quantity. aValue is the limit price or
    ''' the stop trigger, depending on a執行. a口座 filters the cash holdings search, and aSOR = False
    ''' toggles the SOR checkboxes. The outcome is reported through the result and mess fields, not
    ''' a return value.
    ''' </summary>
    Public Async Function OrderExitT(ByVal aCode As Object, ByVal aMarket As Object, ByVal aNum As Object, ByVal a執行 As Object, ByVal aValue As Object, ByVal a取引区分 As Object, ByVal a逆指値発動後指値 As Object, ByVal a逆指通常逆指値 As Object, ByVal a逆指通常逆指方向 As Object, ByVal a注文期限 As Object, ByVal a口座 As Object, ByVal aSOR As Object) As Task

        Dim html As String
        Dim buf As String
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer
        ' Holds the anchor count of the holdings page, used to scan for a matching order link.
        Dim number As Integer
        Dim s_url As String
        ' 下限 and 上限 hold the daily price band read from the order page, passed to the auto-adjust
        ' routines.
        Dim 下限 As Double
        Dim 上限 As Double

        ' mode取引区分 walks the account filters 1 (特定), 2 (一般) and 3 (NISA) between the start and
        ' stop bounds chosen from a口座.
        Dim mode取引区分 As Integer
        Dim mode取引区分_start As Integer
        Dim mode取引区分_stop As Integer

        ' Set to 1 only when an existing session looks usable, which skips LoginT.
        Dim loginFlg As Integer

        ' When AssignForm returns True, ModuleUnion is initialized before any page is touched.
        If AssignForm("楽天", m_userid, m_pass, m_meigi, Me) Then
            Await ModuleUnion.InitializeAsync()
        End If

        '単元未満株で a執行が「指値」「成行」以外の場合
        If a取引区分 = "単元未満株" AndAlso (a執行 <> "指値" And a執行 <> "成行") Then
            ' Odd-lot orders accept only 指値 or 成行; anything else fails with result 0 before any
            ' navigation.
            result = 0
            mess = "失敗(単元未満株は指値/成行のみ有効)"
            Excelを手前に設定()
            GoTo SubExit
        End If

' Re-entry point for the cross-trade case further down, where 成行 is changed to 寄成 and the whole
' flow, including session check and page navigation, runs again.
try_again:
        '株数が0の場合はエラー
        While aNum = 0
            mess = "エラー(株数が0)"
            result = -1
            GoTo SubExit
        End While

        DebugPrint("ClassRakutenE::OrderExitT R:009", "Log.txt")

        '銘柄コードのチェック
        If aCode.length <> 4 Then
            mess = "失敗(銘柄コードが4桁以外)"
            result = 0
            GoTo SubExit
        End If

        '取引市場
        aMarket = ConvMarketCode(aMarket)

        '現物以外は市場は東証でspkmを送る
        If a取引区分 <> "現物" And a取引区分 <> "単元未満株" Then
            ' For margin orders the converted market must be t, q or n, or SOR in any letter case;
            ' any other value fails with result -1.
            If aMarket <> "t" And aMarket <> "q" And aMarket <> "n" Then
                If UCase(aMarket) <> "SOR" Then
                    result = -1
                    Excelを手前に設定()
                    mess = "失敗(取引市場が不正です)"
                    GoTo SubExit
                End If
            End If
        End If

        '取引区分(信用･･･)
        a取引区分 = Conv取引区分(a取引区分)

        '執行条件
        If a執行 <> "強制不成" Then
            ' 強制不成 bypasses Conv執行条件 and is matched unchanged in the condition Select further
            ' down.
            a執行 = Conv執行条件(a執行, True)
        End If

        '指値がnull、DBNullの場合は0扱い
        If IsDBNull(aValue) OrElse (aValue = Nothing) Then
            ' Missing prices become 0 so that later Str, Mod and > comparisons on aValue have a
            ' number to work with.
            aValue = 0
        End If

        ' 指値がNothingの場合は0を設定
        If IsNothing(aValue) Then
            aValue = 0
        End If

        Try

            DebugPrint("ClassRakutenE::OrderExitT R:001", "Log.txt")

            '初期メニューが表示されている場合、閉じる
            loginFlg = 0
            ' The session is reused only when the form is visible, the login prompt text is
            ' absent, and the browser is already on the member site.
            If Form.Visible Then
                ' 任意のJavaScriptを実行して、body タグの outerHTML プロパティから HTML コードを取得する
                Dim htmlSource As String = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                s_url = view2.CoreWebView2.Source

                If InStr(htmlSource, "ログインIDとパスワードを入力して、ログインしてください", CompareMethod.Text) = 0 And InStr(s_url, "https://member.rakuten-sec.co.jp/", CompareMethod.Text) > 0 Then
                    loginFlg = 1
                End If
            End If

            ' A reusable session must also reach the 国内株式トップ page after clicking 国内株式; otherwise
            ' loginFlg drops back to 0 and a full login follows.
            If loginFlg = 1 Then
                Await DispatchByText("a", "国内株式", 1)
                Await EdgeComplete("", 0, 0)
                Await Sleep(m_option_sleep)
                If InStr(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;"), "国内株式トップ", CompareMethod.Text) = 0 Then
                    loginFlg = 0
                End If
            End If
            If loginFlg = 0 Then
                DebugPrint("ClassRakutenE::OrderExitT R:002", "Log.txt")
                Await LoginT()
                ' ReturnCd 8, 9 or -1 from LoginT means the login failed or timed out, reported as
                ' -2.
                If ReturnCd = 8 Then
                    result = -2
                    GoTo SubExit
                ElseIf ReturnCd = 9 Or ReturnCd = -1 Then
                    result = -2
                    GoTo SubExit
                End If

                'ログイン後に少し待つ必要があります
                Await Sleep(m_option_sleep)
            End If

            '現物の場合、保有株式一覧を開く
            If a取引区分 = "現物" Or a取引区分 = "単元未満株" Then
                DebugPrint("ClassRakutenE::OrderExitT R:003", "Log.txt")
                ' The session id is embedded in the URL path. EdgeComplete waits for the given
                ' page text before the search controls are used.
                s_url = "https://member.rakuten-sec.co.jp/app/ord_jp_stk_possess_lst.do;BV_SessionID=" & session_id & "?eventType=init&gmn=J&smn=05&lmn=01&fmn=03"
                view2.CoreWebView2.Navigate(s_url)
                Await EdgeComplete("現物取引（売り注文）", 0, 0)
                Await Sleep(m_option_sleep)

                ' 特定 maps to filter 1, 一般 to 2, and NISA成長枠/NISA to 3, while an empty account
                ' tries 1 through 3 in order. Any other value leaves both bounds at 0, so the loop
                ' runs once with no Case matched and searches with the account select unchanged.
                If a口座 = "特定" Then
                    mode取引区分_start = 1
                    mode取引区分_stop = 1
                ElseIf a口座 = "一般" Then
                    mode取引区分_start = 2
                    mode取引区分_stop = 2
                ElseIf a口座 = "NISA成長枠" Or a口座 = "NISA" Or a口座 = "nisa" Then
                    mode取引区分_start = 3
                    mode取引区分_stop = 3
                ElseIf a口座 = "" Then
                    mode取引区分_start = 1
                    mode取引区分_stop = 3
                End If

                ' Each pass sets the account select, runs the search and scans every anchor on the
                ' result page; the first qualifying link ends both loops.
                For mode取引区分 = mode取引区分_start To mode取引区分_stop
                    Select Case mode取引区分
                        Case 1
                            ' 口座区分を'特定'に設定
                            Await view2.ExecuteScriptAsync("document.querySelector('#accountCd').value='1';")

                        Case 2
                            ' 口座区分を'一般'に設定
                            Await view2.ExecuteScriptAsync("document.querySelector('#accountCd').value='0';")

                        Case 3
                            ' 口座区分を'NISA'に設定
                            Await view2.ExecuteScriptAsync("document.querySelector('#accountCd').value='5';")

                    End Select

                    ' Click the search button
                    Await DispatchByHTML("input", "*src=""/member/images/btn-search.gif""*", 1)
                    Await EdgeComplete("現物取引（売り注文）", 0, 0)
                    Await Sleep(m_option_sleep)
                    ' ExecuteScriptAsync returns JSON text, which is converted implicitly to the
                    ' integer anchor count.
                    number = Await view2.ExecuteScriptAsync("document.querySelectorAll('a').length;")
                    If number > 0 Then
                        ' A link qualifies when its href is an ord_jp_stk_new.do link for this
                        ' code, has a stockValue at least aNum, and carries lessUnitBackFlag=6 for
                        ' odd-lot sales or lacks it for cash sales.
                        For j = 1 To number
                            ' a要素のリンクURLを取得
                            s_url = Await view2.ExecuteScriptAsync("document.getElementsByTagName('a')[" & j - 1 & "].href;")

                            ' a要素のリンク元のタグ内容を取得
                            Dim tagContent As String = Await view2.ExecuteScriptAsync("document.getElementsByTagName('a')[" & j - 1 & "].innerText;")

                            If InStr(s_url, "app/ord_jp_stk_new.do;", CompareMethod.Text) > 0 Then

                                If InStr(s_url, "dscrCd=" & aCode, CompareMethod.Text) > 0 Then
                                    ' stockValue is cut from the href between "stockValue=" and
                                    ' "&". For example, "...stockValue=300&..." gives 300, so a
                                    ' request for 100 qualifies and one for 400 does not.
                                    If aNum <= CInt(cutoff(s_url, "stockValue=", "&", 1, 0, 0)) Then

                                        If (a取引区分 = "現物" And InStr(s_url, "lessUnitBackFlag=6", CompareMethod.Text) = 0) OrElse _
                                        (a取引区分 = "単元未満株" And InStr(s_url, "lessUnitBackFlag=6", CompareMethod.Text) > 0) Then
                                            Exit For
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If

                    ' A scan that finishes without Exit For leaves j at number + 1, so j <= number
                    ' means a link was found and the account loop stops too.
                    If j <= number Then
                        Exit For
                    End If
                Next

                ' The For loop ends with mode取引区分 one past the stop bound only when no account
                ' filter produced a match.
                If mode取引区分 > mode取引区分_stop Then
                    DebugPrint("ClassRakutenE::OrderExitT R:004", "Log.txt")
                    result = 0
                    mess = "失敗（売却可能銘柄無し)"
                    GoTo SubExit
                End If

                ' 要素をクリック
                Await view2.ExecuteScriptAsync("e=document.getElementsByTagName('a')[" & j - 1 & "];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Await EdgeComplete("orderValue", 0, 0)
                Await Sleep(m_option_sleep)

                ' 単元未満株の処理 原則「かぶミニ」から手仕舞い株式注文
                If a取引区分 = "単元未満株" Then
                    ' The script clicks the first list link whose text contains かぶミニ, but only
                    ' when its href is not javascript:void(0), pointer-events is not none and it
                    ' is not disabled or aria-disabled. It returns true only when it clicked.
                    Dim click_result As Object = Await view2.CoreWebView2.ExecuteScriptAsync("(()=>{const l=[...document.querySelectorAll('ul li a')].find(a=>a.textContent.includes('かぶミニ'));return l&&!/^\s*javascript:\s*void\(0\)/i.test(l.getAttribute('href')||'')&&getComputedStyle(l).pointerEvents!=='none'&&!l.hasAttribute('disabled')&&l.getAttribute('aria-disabled')!=='true'?(l.click(),true):false})();")
                    If click_result = False Then
                        DebugPrint("ClassRakutenE::OrderExitT R:004-E", "Log.txt")
                        mess = "失敗(かぶミニ指定不可)"
                        result = -1
                        GoTo SubExit
                    End If
                End If

            Else
                '信用の場合、保有建玉一覧を開く
                DebugPrint("ClassRakutenE::OrderExitT R:005", "Log.txt")
                ' Margin closes open the position list, then fill the code, margin type, maturity
                ' and position side before searching.
                s_url = "https://member.rakuten-sec.co.jp/app/ord_jp_mgn_position.do;BV_SessionID=" & session_id & "?eventType=init&gmn=J&smn=05&lmn=01&fmn=02"
                view2.CoreWebView2.Navigate(s_url)
                Await EdgeComplete("name=textDscrCdNm", 0, 0)
                Await Sleep(m_option_sleep)

                ' 銘柄コードをセット
                Await view2.ExecuteScriptAsync("document.getElementsByName('textDscrCdNm')[0].value='" & aCode & "';")

                ' 取引区分
                If a取引区分 = "制度" Then
                    ' 制度 sets cmbMarginType 0. 無期限 sets type 1 with cmbMaturity 3, and 1日 sets
                    ' type 1 with cmbMaturity 5. Any other label fails with result -1.
                    Await view2.ExecuteScriptAsync("document.querySelector('select#cmbMarginType').value='0';")
                ElseIf a取引区分 = "無期限" Then
                    Await view2.ExecuteScriptAsync("document.querySelector('select#cmbMarginType').value='1';")
                    Await view2.ExecuteScriptAsync("document.querySelector('#cmbMaturity').value='3';")
                ElseIf a取引区分 = "1日" Then
                    Await view2.ExecuteScriptAsync("document.querySelector('select#cmbMarginType').value='1';")
                    Await view2.ExecuteScriptAsync("document.querySelector('#cmbMaturity').value='5';")
                Else
                    DebugPrint("ClassRakutenE::OrderExitT R:006", "Log.txt")
                    result = -1
                    mess = "失敗(取引区分エラー)"
                    GoTo SubExit
                End If

                '売り建てか買い建てかを指定
                If aNum < 0 Then
                    ' A negative aNum selects cmbPositionKbn value 3, otherwise value 1.
                    Await view2.ExecuteScriptAsync("document.querySelector('select#cmbPositionKbn').value='3';")
                Else
                    Await view2.ExecuteScriptAsync("document.querySelector('select#cmbPositionKbn').value='1';")
                End If

                ' Click the search button
                Await DispatchByHTML("input", "*btn-search.gif*", 1)

                ' stat is read as the outcome of the preceding DispatchByHTML; False is reported
                ' as no position to repay, with result -1.
                If stat = False Then
                    DebugPrint("ClassRakutenE::OrderExitT R:007", "Log.txt")
                    result = -1
                    mess = "失敗（返済可能銘柄無し)"
                    GoTo SubExit
                End If

                Await EdgeComplete("", 0, 0)
                Await Sleep(m_option_sleep)
                ' 返済ボタンクリック
                Await DispatchByHTML("a", "*/member/images/btn-repayment-02.gif*", 1)
                If stat = False Then
                    DebugPrint("ClassRakutenE::OrderExitT R:008", "Log.txt")
                    result = -1
                    mess = "失敗（返済可能銘柄無し)"
                    GoTo SubExit
                End If
                Await EdgeComplete("repayValue", 0, 0)
                Await Sleep(m_option_sleep)
                txt = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                ' The repayment page can say the stock trading service is unavailable, which fails
                ' with result -1.
                If InStr(txt, "株式取引に関するサービスが利用できません") > 0 Then
                    DebugPrint("ClassRakutenE::OrderExitT R:008-1", "Log.txt")
                    result = -1
                    mess = "失敗（株式取引サービス停止中)"
                    GoTo SubExit
                End If

            End If

            ' Unit-share orders (cash and margin) check trading hours, read the price band,
            ' optionally auto-adjust prices, switch to the stop-order tabs and handle SOR; odd-lot
            ' orders take the Else branch.
            If a取引区分 <> "単元未満株" Then

                ' 単元株の売却処理
                txt = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                ' ただいまの時間 on the order page marks it as outside trading hours.
                If InStr(txt, "ただいまの時間") <> 0 Then
                    mess = "失敗(時間外)"
                    result = -1
                    GoTo SubExit
                End If
                ' The daily price band is read from the text between 値幅制限 and 円. After removing
                ' commas and quotes, the number between "：" and "～" goes to 下限 and the
                ' number after "～" goes to 上限. For example, "：1,000～1,400" gives 1000 and
                ' 1400.
                txt = cutoff(txt, "値幅制限", "円", 1, 0, 0)
                ' When the 値幅制限 text is not found, the page is treated as having no sellable
                ' holding, with result -1.
                If txt = Nothing Then
                    DebugPrint("ClassRakutenE::OrderExitT R:008-1", "Log.txt")
                    result = -1
                    mess = "失敗（売却可能銘柄無し)"
                    GoTo SubExit
                End If

                txt = Trim(Trimz(txt))
                txt = Replace(txt, ",", "")
                txt = Replace(txt, """", "")
                下限 = cutoff(txt, "：", "～", 1, 0, 0)
                上限 = cutoff(txt, "～", "", 1, 0, 0)
                ' Limit-style conditions, 逆指 and 逆指通常 each go to their own adjuster along with the
                ' price band. Market conditions are not adjusted, and nothing is adjusted when the
                ' option is off.
                If m_option_指値自動調整 Then
                    Select Case a執行
                        Case "指値", "寄指", "引指", "指成", "不成", "大引不成", "強制不成"
                            指値自動調整(aValue, a執行, aNum, 上限, 下限)
                        Case "逆指"
                            逆指値自動調整(aValue, a逆指値発動後指値, a執行, aNum, 上限, 下限)
                        Case "逆指通常"
                            OCO自動調整(aValue, a逆指通常逆指値, a逆指値発動後指値, a執行, aNum, 上限, 下限)
                    End Select
                End If

                ' Stop orders switch to their own tab; the wait looks for that tab's own anchor
                ' HTML, and other conditions stay on the default form.
                If a執行 = "逆指" Then
                    Await Anchor_click_byText("逆指値")
                    Await EdgeComplete("<a href=""#firstView"">逆指値</a>", 10, 0)
                ElseIf a執行 = "逆指通常" Then
                    Await Anchor_click_byText("逆指値付通常")
                    Await EdgeComplete("<a href=""#firstView"">逆指値付通常</a>", 10, 0)
                End If
                Await Sleep(100)

                ' Both SOR checkboxes are toggled by click, so the result depends on their state
                ' when the form loads.
                If aSOR = False Then
                    ' SOR制限を無効にする
                    Await view2.ExecuteScriptAsync("document.querySelector('#ordSetSorFlag').click();")
                    Await view2.ExecuteScriptAsync("document.querySelector('#chkboxSorKbn').click();")
                End If

            Else
                ' 単元未満株の売却処理
                ' 取引区分=単元未満株の処理
                txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")
                ' Outside real-time hours the odd-lot page shows this notice, and a 指値 order then
                ' fails with result 0.
                If InStr(txt, "指値はリアルタイム取引時間のみ選択可能です") > 0 Then
                    If a執行 = "指値" Then

                        result = 0
                        mess = "失敗(指値はリアルタイム取引時間のみ選択可能です)"
                        Excelを手前に設定()
                        GoTo SubExit

                    End If

                ElseIf a執行 = "指値" Then
                    ' 単元未満株の指値入力は、小数点以下が入力されているとエラーが発生するので検出処理を行う
                    If (aValue Mod 1) <> 0 Then
                        DebugPrint("ClassRakutenE::OrderExitT R:016, Log.txt")
                        result = -1
                        mess = "失敗(単元未満株で小数点以下の指値は指定できません)"
                        GoTo SubExit
                    End If


                    ' The price is typed with SendKeys rather than set through value, so the form
                    ' is activated and the field focused first, because keystrokes go to the
                    ' foreground window.
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input#priceLimit');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Thread.Sleep(m_option_sleep)

                    i = 0

' Retry point for price entry: each attempt types the price, reads the field back and compares it
' with the text that was sent.
txt0:
                    Form.Activate()
                    Await view2.ExecuteScriptAsync("e=document.querySelector('#lessUnitMarketOrderPriceInput');e.focus();")
                    Thread.Sleep(m_option_sleep)
                    ' Str puts a leading space before a positive number, so Trim is needed; for
                    ' example, Str(1500) is " 1500" and "1500" is typed.
                    SendKeys.SendWait(Trim(Str(Math.Abs(aValue))))
                    Thread.Sleep(m_option_sleep)

                    '指値を設定した結果、指値が空でないことを確認できれば、入った扱いとする
                    buf = Await view2.ExecuteScriptAsync("document.querySelector('#lessUnitMarketOrderPriceInput').value;")
                    buf = Replace(buf, """", "")
                    ' On a match, flow jumps past the market-price branch straight to quantity
                    ' entry.
                    If Trim(Str(Math.Abs(aValue))) = buf Then
                        GoTo set_num  'Ok
                    End If

                    ' 再試行処理の追加
                    i = i + 1
                    If i < 10 Then
                        ' The only way out of this inner loop is the field becoming empty, which
                        ' jumps back to txt0.
                        While True
                            buf = Replace(Await view2.ExecuteScriptAsync("document.querySelector('#lessUnitMarketOrderPriceInput').value;"), """", "")
                            If buf = "" Then
                                GoTo txt0
                            End If
                            SendKeys.SendWait("{BS}")
                        End While
                    End If

                    DebugPrint("ClassRakutenE::OrderExitT R:016-1, Log.txt")
                    result = 0
                    mess = "失敗(指値入力でエラーが発生しました)"
                    GoTo SubExit

                Else
                    ' Odd-lot orders other than 指値 select the market-price radio with a synthetic
                    ' click.
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input#priceMarket');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Thread.Sleep(m_option_sleep)
                End If

            End If

' Quantity entry, reached by fall-through or by the jump after a verified odd-lot price.
set_num:

            If a取引区分 = "現物" Then
                ' 現物取引の売却処理
                ' 数量
                ' 現物取引の手仕舞い画面では売って買うの選択ではなく、数量（常にプラス）を入力する
                Await view2.ExecuteScriptAsync("document.querySelector('#orderValue').value='" & Trim(Str(Math.Abs(aNum))) & "';")

            ElseIf a取引区分 = "単元未満株" Then

                ' 数量
                ' 単元未満株の場合はorderValueInputに数値を入れる
                form.Activate()
                ' The odd-lot quantity is also typed through SendKeys into the focused field, so
                ' the form was activated just before.
                Await view2.ExecuteScriptAsync("e=document.querySelector('#orderValueInput');e.focus();")
                SendKeys.SendWait(Trim(Str(Math.Abs(aNum))))
                Thread.Sleep(m_option_sleep)
                ' かぶミニを指定
                ' SOR指定をしない場合は、入力フォームが変更になった瞬間にSOR指定が解除されるので要注意(200826)
                Dim click_result As Object = Await view2.CoreWebView2.ExecuteScriptAsync("(()=>{const l=[...document.querySelectorAll('ul li a')].find(a=>a.textContent.includes('かぶミニ'));return l&&!/^\s*javascript:\s*void\(0\)/i.test(l.getAttribute('href')||'')&&getComputedStyle(l).pointerEvents!=='none'&&!l.hasAttribute('disabled')&&l.getAttribute('aria-disabled')!=='true'?(l.click(),true):false})();")
                If click_result = False Then
                    DebugPrint("ClassRakutenE::OrderExitT R:016-1-E", "Log.txt")
                    mess = "失敗(かぶミニ指定不可)"
                    result = -1
                    GoTo SubExit
                End If
            Else
                ' 数量
                ' 信用取引の場合、建玉ごとに返済数量を入力する
                j = Math.Abs(aNum)

                k = Await view2.ExecuteScriptAsync("document.getElementsByTagName('input').length;")
                If k > 0 Then
                    For i = 1 To k
                        buf = Await view2.ExecuteScriptAsync("document.getElementsByTagName('input')[" & i - 1 & "].outerHTML;")
                        buf = Replace(ConvHTML(buf), """", "")
                        ' ConvHTML is applied and quotes are removed before the Like match, so
                        ' both id="repayValue" and id=repayValue forms match.
                        If buf Like "*id=repayValue*" Then
                            txt = Await view2.ExecuteScriptAsync("document.getElementsByTagName('input')[" & i - 1 & "].parentElement.parentElement.parentElement.parentElement.parentElement.innerText;")

                            Dim avail_num As Integer

                            txt = Await view2.ExecuteScriptAsync("document.getElementsByTagName('input')[" & i - 1 & "].parentElement.parentElement.parentElement.parentElement.parentElement.innerText;")
                            ' The script result is JSON text, so line breaks and tabs arrive as
                            ' the two-character sequences \n and \t, which are removed here along
                            ' with spaces.
                            txt = Replace(Replace(Replace(txt, " ", ""), "\n", ""), "\t", "")

                            txt = cutoff(txt, "株/口", "株/口", 1, 0, 0)
                            ' When the text between the two 株/口 markers has a parenthesised part,
                            ' that amount is subtracted. For example, "500(200)" gives Val 500
                            ' minus Mid("500(200)", 5, 3) = "200", so 300 is available. Without
                            ' parentheses, the last character is dropped and the rest is
                            ' converted.
                            l = InStr(txt, "(")
                            If l <> 0 Then
                                avail_num = Val(txt) - Val(Mid(txt, l + 1, Len(txt) - (l + 1)))
                            Else
                                avail_num = Left(txt, Len(txt) - 1)
                            End If

                            ' Greedy fill example: to close 500 with rows offering 300 and 400,
                            ' the first gets 300 and j becomes 200, then the second gets 200 and
                            ' the loop exits.
                            If j <= avail_num Then
                                ' 利用可能数量以下の場合、返済数量を設定して終了
                                Await view2.ExecuteScriptAsync("document.getElementsByTagName('input')[" & i - 1 & "].value='" & j & "';")
                                Exit For
                            Else
                                ' 利用可能数量より多い場合、返済数量を設定し、繰り返し
                                Await view2.ExecuteScriptAsync("document.getElementsByTagName('input')[" & i - 1 & "].value='" & avail_num & "';")
                                j = j - avail_num
                            End If

                        End If
                    Next

                    ' The loop ran to the end without Exit For, so earlier rows may already hold
                    ' quantities but the total was not covered; this fails with result -1.
                    If i > k Then
                        DebugPrint("ClassRakutenE::OrderExitT R:009", "Log.txt")
                        result = -1
                        mess = "失敗（建玉が不足)"
                        GoTo SubExit
                    End If
                End If
            End If

            If a取引区分 <> "単元未満株" Then
                Select Case a執行
                    Case "成行", "寄成", "引成"
                        ' 呼値注意のエラーに対応(200903)
                        Await view2.ExecuteScriptAsync("document.querySelector('input#priceMarket').checked=true;")

                        '執行条件のプルダウンメニューを選択
                        If a執行 = "寄成" Then
                            Await view2.ExecuteScriptAsync("document.querySelector('select[name=""execCondCd""]>option:nth-child(4)').selected=true;")
                        ElseIf a執行 = "引成" Then
                            Await view2.ExecuteScriptAsync("document.querySelector('select[name=""execCondCd""]>option:nth-child(5)').selected=true;")
                        End If
                    Case "指値", "寄指", "引指", "指成", "不成", "大引不成", "強制不成"
                        '成行以外の場合、指値ラジオボタンon
                        Await view2.ExecuteScriptAsync("document.querySelector('input#priceLimit').checked=true;")

                        ' aValue goes into marketOrderPrice. 寄指 sets execCondCd 3, 引指 sets 4, 強制不成
                        ' sets 7, and 不成, 指成 and 大引不成 all set 6; plain 指値 keeps the default.
                        Await view2.ExecuteScriptAsync("document.querySelector('#marketOrderPrice').value='" & Trim(Str(aValue)) & "';")

                        '執行条件が指値以外の場合
                        ' 執行条件
                        If a執行 = "寄指" Then
                            Await view2.ExecuteScriptAsync("document.querySelector('select[name=""execCondCd""]').value=3;")
                        ElseIf a執行 = "引指" Then
                            Await view2.ExecuteScriptAsync("document.querySelector('select[name=""execCondCd""]').value=4;")
                        ElseIf a執行 = "強制不成" Then
                            Await view2.ExecuteScriptAsync("document.querySelector('select[name=""execCondCd""]').value=7;")
                        ElseIf a執行 = "不成" Or a執行 = "指成" Then
                            Await view2.ExecuteScriptAsync("document.querySelector('select[name=""execCondCd""]').value=6;")
                        ElseIf a執行 = "大引不成" Then  ' 大引不成は不成に相当
                            Await view2.ExecuteScriptAsync("document.querySelector('select[name=""execCondCd""]').value=6;")
                        End If
                    Case "逆指"

                        '逆指値条件の指定
                        Await view2.ExecuteScriptAsync("document.querySelector('#stopCondPrice').value='" & Trim(Str(aValue)) & "';")

                        If aNum > 0 Then
                            Await view2.ExecuteScriptAsync("document.querySelector('#stopUp').checked = true;")
                        Else
                            Await view2.ExecuteScriptAsync("document.querySelector('#stopDownp').checked = true;")
                        End If

                        ' 発動後指値
                        If a逆指値発動後指値 > 0 Then
                            Await view2.ExecuteScriptAsync("document.getElementsByName('stopOrderKbn')[0].checked = true;")
                            Await view2.ExecuteScriptAsync("document.querySelector('#stopPrice').value='" & Trim(Str(a逆指値発動後指値)) & "';")
                        Else
                            Await view2.ExecuteScriptAsync("document.getElementsByName('stopOrderKbn')[1].checked = true;")
                        End If

                    Case "逆指通常"

                        ' 指値が0より大きい場合は指値ラジオボタンをクリックします
                        If aValue > 0 Then
                            Await view2.ExecuteScriptAsync("document.getElementsByName('marketOrderKbn')[0].checked = true;")

                            ' マーケットオーダープライスの設定（指値）
                            Await view2.ExecuteScriptAsync("document.querySelector('#marketOrderPrice').value='" & Trim(Str(aValue)) & "';")
                        Else
                            Await view2.ExecuteScriptAsync("document.getElementsByName('marketOrderKbn')[1].checked = true;")
                        End If

                        ' 逆指値条件の指定
                        Await view2.ExecuteScriptAsync("document.querySelector('#stopCondPrice').value='" & Trim(Str(a逆指通常逆指値)) & "';")

                        ' 逆指値の発動条件：以上／以下
                        If (a逆指通常逆指方向 = "" And aNum > 0) Or a逆指通常逆指方向 = "以上" Then
                            Await view2.ExecuteScriptAsync("document.getElementsByName('stopCondKbn')[0].checked = true;")
                        ElseIf (a逆指通常逆指方向 = "" And aNum < 0) Or a逆指通常逆指方向 = "以下" Then
                            Await view2.ExecuteScriptAsync("document.getElementsByName('stopCondKbn')[1].checked = true;")
                        End If

                        ' 逆指値

                        If a逆指値発動後指値 > 0 Then
                            Await view2.ExecuteScriptAsync("document.getElementsByName('stopOrderKbn')[0].checked = true;")

                            ' マーケットオーダープライスの設定（逆指通常）
                            Await view2.ExecuteScriptAsync("document.querySelector('#stopPrice').value='" & Trim(Str(a逆指値発動後指値)) & "';")
                        Else
                            Await view2.ExecuteScriptAsync("document.getElementsByName('stopOrderKbn')[1].checked = true;")
                        End If

                    Case Else
                        ' Unknown execution conditions fail with result 0 and show a critical
                        ' message box.
                        result = 0
                        mess = "失敗(不正な執行)"

                        Excelを手前に設定()

                        DebugMsgBox("不正な「執行」です。サポート窓口(http://support.example/inq/)へお問い合わせ下さい。(" & a執行 & ")", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                        GoTo SubExit
                End Select

                DebugPrint("ClassRakutenE::OrderExitT R:010", "Log.txt")
                ' 有効期限　手仕舞い画面では表示されない
                If a注文期限 <> "" And a取引区分 <> "1日" Then
                    If a執行 = "指値" Or a執行 = "逆指" Or (a執行 = "逆指通常" And aValue > 0) Then
                        Await 期間指定(a注文期限, Order_Shurui.注文)
                    End If

                    'アンカークリック時に警告が出た場合
                    If errmess <> "" Then
                        DebugPrint("ClassRakutenE::OrderExitT R:011", "Log.txt")
                        result = 0
                        mess = "失敗(" & errmess & ")"
                        GoTo SubExit
                    End If
                End If
            End If

            ' pin
            ' テキストボックス内の値をクリアするには、テキストボックスをクリックする必要アリ
            If a取引区分 <> "単元未満株" Then
                ' The PIN is escaped before going into a single-quoted JavaScript string, so
                ' quotes or backslashes in it cannot break the script.
                Await view2.ExecuteScriptAsync("document.querySelector('input[name=""password""]').value='" & EscapeJavaScriptString(m_pin) & "';")
                Await Sleep(100)

            Else
                ' Odd-lot orders activate the form and focus the PIN field before setting its
                ' value.
                Form.Activate()
                Await view2.ExecuteScriptAsync("document.querySelector('input[name=""password""]').focus();")
                Await view2.ExecuteScriptAsync("document.querySelector('input[name=""password""]').value='" & EscapeJavaScriptString(m_pin) & "';")
                Await Sleep(100)

            End If

            If a取引区分 <> "単元未満株" Then
                ' Unit-share forms confirm through an input with that value; odd-lot forms use a
                ' button found by its text.
                Await view2.ExecuteScriptAsync("e=document.querySelector('input[value=""注文内容を確認する""]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Else
                Await DispatchByText1("button", "*注文内容を確認する*", 1)
            End If

            Await EdgeComplete("", 0, 0)
            Await Sleep(m_option_sleep)

            ' ReturnCd set by the preceding EdgeComplete is read here: 8 (error) and 9 (timeout)
            ' both end with result -2 and a message box.
            If ReturnCd = 8 Then
                DebugPrint("ClassRakutenE::OrderExitT R:013-1", "Log.txt")
                DebugMsgBox("注文内容確認でエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                mess = "失敗(注文内容確認でエラー発生)"
                result = -2
                GoTo SubExit

            ElseIf ReturnCd = 9 Then
                DebugPrint("ClassRakutenE::OrderExitT R:013-2", "Log.txt")
                DebugMsgBox("注文内容確認でタイムアウトが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                mess = "timeout(注文内容確認)"
                result = -2
                GoTo SubExit
            End If

            'DBエラーが発生した場合はリトライ
            txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")
            ' On a DB error the PIN is re-entered and confirmation is requested again. j starts at
            ' 1 and grows with each repeated error, so up to five resubmissions are made; a sixth
            ' error leaves j at 6 and the order fails with result 0.
            ret = InStr(txt, "ＤＢエラーです。")
            If ret <> 0 And Not IsDBNull(ret) Then
                DebugPrint("ClassRakutenE::OrderExitT R:014", "Log.txt")

                'リトライを繰り返してもエラーの場合は再度入力処理を行う
                j = 1

the_ret2_again:
                'DBエラーが発生した場合はリトライ

                If a取引区分 <> "単元未満株" Then
                    Await view2.ExecuteScriptAsync("document.querySelector('input[name=""password""]').value='" & EscapeJavaScriptString(m_pin) & "';")
                Else
                    Form.Activate()
                    Await view2.ExecuteScriptAsync("document.querySelector('input[name=""password""]').focus();")
                    Await view2.ExecuteScriptAsync("document.querySelector('input[name=""password""]').value='" & EscapeJavaScriptString(m_pin) & "';")
                End If
                Await Sleep(100)


                If a取引区分 <> "単元未満株" Then
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input[value=""注文内容を確認する""]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Else
                    Await DispatchByText1("button", "*注文内容を確認する*", 1)
                End If

                Await EdgeComplete("", 0, 0)
                Await Sleep(m_option_sleep)

                txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")
                ret = InStr(txt, "ＤＢエラーです。")
                If ret <> 0 Then
                    j = j + 1
                    If j <= 5 Then
                        GoTo the_ret2_again
                    End If
                End If

                If j > 5 Then
                    DebugPrint("ClassRakutenE::OrderExitT R:014-1", "Log.txt")
                    DebugMsgBox("注文内容確認でＤＢエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    result = 0
                    mess = "失敗(ＤＢエラー)"
                    GoTo SubExit
                End If

            End If

            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

            html = ConvHTML(html)
            ret = InStr(html, "注　文")

            If ret <> 0 And Not IsDBNull(ret) Then
                DebugPrint("ClassRakutenE::OrderExitT R:015-1", "Log.txt")
                result = 1
                mess = "成功"
                GoTo skip1
            Else
                result = 0
                DebugPrint("ClassRakutenE::OrderExitT R:015-2", "Log.txt")
                ' 何らかの注文失敗
                If InStr(html, "ただいまの時間") <> 0 Then
                    mess = "失敗(時間外)"
                    result = -1
                    GoTo SubExit
                End If

                ret = InStr(html, "クロス取引になる可能性")
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassRakutenE::OrderExitT R:016-20", "Log.txt")

                    ' A cross-trade warning on 成行 retries the whole flow as 寄成. Because 寄成 no
                    ' longer matches 成行, a second warning fails with result -1, so there is at
                    ' most one rerun.
                    If a執行 = "成行" Then
                        a執行 = "寄成"
                        GoTo try_again
                    Else
                        result = -1
                        mess = "失敗(クロス取引制限)"
                        GoTo SubExit
                    End If

                End If

                ret = InStr(html, "暗証番号が間違っています。再入力してください。")
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassRakutenE::OrderExitT R:016-7", "Log.txt")
                    ' A wrong PIN and the exchange being closed both report -2, unlike the input
                    ' errors that report -1.
                    result = -2
                    mess = "失敗(暗証番号エラー)"
                    GoTo SubExit
                End If

                ret = InStr(html, "東証は取引時間外")
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassRakutenE::OrderExitT R:016-8", "Log.txt")
                    result = -2
                    mess = "失敗(東証時間外)"
                    GoTo SubExit
                End If

                ' 数量をもっと0に近い値に設定するか、単元未満株取引を行うこと
                ret = InStr(html, "数量は、売買単位で割りきれる数値を入力してください。")
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassRakutenE::OrderExitT R:016-1", "Log.txt")
                    result = -1
                    mess = "失敗(売買単位不正)"
                    GoTo SubExit
                End If

                ret = InStr(html, "値幅制限値以内で指定してください。")
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassRakutenE::OrderExitT R:016-2", "Log.txt")
                    result = -1
                    mess = "失敗(値幅制限エラー)"
                    GoTo SubExit
                End If

                ret = InStr(html, "価格の刻みが正しくありません。")
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassRakutenE::OrderExitT R:016-3", "Log.txt")
                    result = -1
                    mess = "失敗(呼値エラー)"
                    GoTo SubExit
                End If

                ' The Like wildcards let the quantity appear between the fixed phrases; this fires
                ' when an odd-lot quantity reaches a full unit.
                If html Like "*入力された数量*は単元株のため、「通常取引画面」から注文できます*" Then
                    DebugPrint("ClassRakutenE::OrderExitT R:016-3-1", "Log.txt")
                    result = -1
                    mess = "失敗(株数が単元株以上)"
                    GoTo SubExit
                End If

                ' 単元未満株注文時刻内ならno_timeエラー。
                ret = InStr(html, "ただいまの時間、単元未満株は")
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassRakutenE::OrderExitT R:016-3-2", "Log.txt")
                    result = -1
                    mess = "失敗(注文時間外 単元未満株)"
                    GoTo SubExit
                End If

                ' Check_ErrorDisplay fills errmess from any other error shown on the page; if none
                ' is found, a generic condition-error message is used with result 0.
                Await Check_ErrorDisplay()
                If errmess <> "" Then
                    ' ここを通過した場合、上記で未捕捉のエラーが発生している。
                    DebugPrint("ClassRakutenE::OrderExitT R:016-4", "Log.txt")
                    mess = "失敗(" & errmess & ")"
                    GoTo SubExit
                End If
                mess = "失敗(発注条件指定エラー)"
                GoTo SubExit
            End If

skip1:
            DebugPrint("ClassRakutenE::OrderExitT R:017", "Log.txt")
            ' When visual confirmation is enabled, ConfirmOrderVisualAsync(32) returning False
            ' cancels before submission with result -2.
            If m_option_OrderVisualConfirm Then
                DebugPrint("ClassRakutenE::OrderExitT 注文目視確認", "Log.txt")
                If Not Await ConfirmOrderVisualAsync(32) Then
                    DebugPrint("ClassRakutenE::OrderExitT 注文目視確認キャンセル", "Log.txt")
                    mess = "中断(注文目視確認キャンセル)"
                    result = -2
                    GoTo SubExit
                End If
            End If

            ' テストモードの場合はここで終了
            If m_option_Testmode Then
                DebugPrint("ClassRakutenE::OrderExitT R:017-1", "Log.txt")
                result = 1
                mess = "テスト成功"
                GoTo SubExit2
            End If
            ' Submits the confirmed order through a synthetic click on the sbm input.
            Await view2.ExecuteScriptAsync("e=document.querySelector('input#sbm');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

            Await EdgeComplete("", 0, 0)
            Await Sleep(m_option_sleep)

            If ReturnCd = 8 Then
                DebugPrint("ClassRakutenE::OrderExitT R:017-2", "Log.txt")
                DebugMsgBox("注文処理でエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                mess = "注文処理でエラー"
                result = -2
                GoTo SubExit

            ElseIf ReturnCd = 9 Then
                DebugPrint("ClassRakutenE::OrderExitT R:017-3", "Log.txt")
                DebugMsgBox("注文処理でタイムアウトが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                mess = "注文処理でタイムアウト"
                result = -2
                GoTo SubExit
            End If

            ' The page is polled until the acceptance text appears, an error is shown, or
            ' m_option_timeout milliseconds pass. A timeout gives result 0 with a message that the
            ' order may still have gone through, and exits through SubExit2.
            Dim sw As New Stopwatch()
            sw.Restart()
            While True
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                html = ConvHTML(html)
                ret = InStr(html, "注文を受け付けました")
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassRakutenE::OrderExitT R:018", "Log.txt")
                    result = 1
                    mess = "成功"
                    GoTo SubExit2
                End If

                Await Check_ErrorDisplay()
                If errmess <> "" Then
                    DebugPrint("ClassRakutenE::OrderExitT R:018-1", "Log.txt")
                    result = -1
                    mess = "失敗(" & errmess & ")"
                    GoTo SubExit
                End If

                If m_option_timeout < sw.ElapsedMilliseconds Then
                    DebugPrint("ClassRakutenE::OrderExitT R:018-2", "Log.txt")
                    result = 0
                    mess = "失敗(0005) ※注文が成功している可能性もあります"
                    GoTo SubExit2
                End If
            End While

        Catch ex As Exception
            ' Any exception sets ReturnCd 8, result -2 and FinishSW 1, and takes its message from
            ' HandleOrderException.
            DebugPrint("ClassRakutenE::OrderExitT R:019", "Log.txt")
            ReturnCd = 8
            mess = HandleOrderException("OrderExitT", "手仕舞い処理", ex, True, True)
            result = -2
            FinishSW = 1
            GoTo SubExit2
        End Try

SubExit:
        ' Failure paths end here and set FinishSW to 1; SubExit2 is the common end that skips
        ' this.
        DebugPrint("ClassRakutenE::OrderExitT R:099", "Log.txt")
        FinishSW = 1
SubExit2:

    End Function

End Class
