' Places a stock order by driving a web trading page in an embedded WebView2 browser, filling and
' submitting the order form step by step. OrderEntryT checks its inputs, reuses the existing
' browser session or logs in, opens the order menu, and searches the issue. It then picks the
' market, the margin side, quantity, price and execution type, expiry and account, enters the PIN,
' and polls first for the confirmation screen and then for the acceptance text. The outcome is
' reported through the shared fields result and mess; ReturnCd, errmess, txt and FinishSW are also
' shared with the helper calls. Every path ends at the ERR9 or ERR99 labels, which mark the call
' as finished.
Option Compare Text
Option Explicit On

Partial Public Class ClassTachibanaE
    Inherits ClassBase


    ''' <summary>
    ''' Returns only a Task; callers read result and mess. Observed result values are 1 for success
    ''' or test success, 0 for a timeout on the order screen or some page-side refusals, -1 for bad
    ''' input or a timeout, and -2 for login, maintenance, cancel or exception cases. aNum is a
    ''' signed quantity: for margin ("制度") trades a positive value takes the buy side and a negative
    ''' one the sell side, and its absolute value is what gets typed in.
    ''' </summary>
    Public Async Function OrderEntryT(
        ByVal aCode As Object,
        ByVal aMarket As Object,
        ByVal aNum As Object,
        ByVal a執行 As Object,
        ByVal aValue As Object,
        ByVal a取引区分 As Object,
        ByVal a発動後指値 As Object,
        ByVal aOCO執行 As Object,
        ByVal aOCOValue As Object,
        ByVal a注文期限 As Object,
        ByVal a口座 As Object) As Task

        Dim num As Integer
        Dim groupnum As Integer
        ' pp2 and pp hold the two prices scraped from the quote cell; pp starts at 999999999 and
        ' pp2 at 0, so a value that fails to parse keeps its default.
        Dim pp As Double
        Dim pp2 As Double
        Dim s As String
        Dim num2 As Integer
        ' Set to 1 only when the current page already shows a logged-in session that reached the
        ' stock menu; 0 forces the login path.
        Dim Findcnt As Integer
        ' Has two roles: first a "0"/"1"/"2" index picking which tab's form fields (quantity,
        ' expiry, PIN) to address, later the id of the submit button for that tab.
        Dim sb As String

        Dim sw As Stopwatch

        Dim destname As String

        DebugPrint("ClassTachibanaE::OrderEntryT R:000", "Log.txt")

        ' When AssignForm returns False, InitializeAsync is skipped and the code carries on with
        ' whatever browser state exists.
        If AssignForm("立花", m_userid, m_pass, m_meigi, Me) = False Then GoTo Continue1
        Await InitializeAsync()
Continue1:

        mess = ""
        ' Zero quantity is rejected before any browser work, because the quantity sign also picks
        ' the margin side further down.
        If aNum = 0 Then
            mess = "エラー(株数が0)"
            result = -1
            GoTo ERR9
        End If
        result = 0

        ' The form index is taken from a執行 as passed in, before Conv執行条件 normalizes it. "逆指" maps
        ' to the second form (tab2) and "OCO" to the third (tab3); anything else maps to the first
        ' (tab1).
        Select Case a執行
            Case "逆指"
                sb = "1"
            Case "OCO"
                sb = "2"
            Case Else
                sb = "0"
        End Select

        destname = ""

        aMarket = ConvMarketCode(aMarket)

        ' An empty market code is accepted only for cash ("現物") trades. destname then stays empty,
        ' so the market-selection step later is skipped and the page default is kept.
        If aMarket = "" Then
            If a取引区分 = "現物" Then
                destname = ""
            Else
                result = -1
                mess = "失敗(市場が指定されていません)"
                GoTo ERR9
            End If
        ElseIf aMarket = "t" Or aMarket = "q" Then
            destname = "東証"
        ElseIf aMarket = "n" Then
            destname = "名証"
        ElseIf aMarket = "f" Then
            destname = "福証"
        ElseIf aMarket = "s" Then
            destname = "札商"
        Else
            result = -1
            mess = "失敗(市場指定エラー)"
            GoTo ERR9
        End If

        ' An empty trade type after conversion is treated as standard margin, so the margin-side
        ' step runs for it.
        a取引区分 = Conv取引区分(a取引区分)
        If a取引区分 = "" Then
            a取引区分 = "制度"
        End If
        a執行 = Conv執行条件(a執行, True)

        ' Folds full-width and lowercase spellings into "OCO" so the later Select Case and tab
        ' choice match a single form.
        If a執行 = "ＯＣＯ" Or a執行 = "OCO" Or a執行 = "ｏｃｏ" Or a執行 = "oco" Then a執行 = "OCO"
        If IsDBNull(aValue) Or IsNothing(aValue) Then
            aValue = 0
        End If
        ' Only "特定", "一般" or empty are allowed; empty leaves the account radio on the page
        ' default.
        If a口座 <> "特定" And a口座 <> "一般" And a口座 <> "" Then
            result = -1
            mess = "失敗(口座指定エラー)"
            GoTo ERR9
        End If

        Try

            Findcnt = 0

            ' The session is reused only if the form is visible, the page body lacks the login
            ' prompt text and the current URL is on the trading host. Otherwise Findcnt stays 0
            ' and a full login follows.
            If Form.Visible = True Then
                Dim buf As String
                buf = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                s = view2.CoreWebView2.Source
                If InStr(buf, "e支店証券口座にログイン", CompareMethod.Text) = 0 And InStr(s, "https://tr2.e-shiten.jp/", CompareMethod.Text) > 0 Then
                    Findcnt = 1
                End If
            End If

            ' Clicks the parent of the stock image link to open the stock menu. If the menu text
            ' "商品案内" does not appear, the session is treated as stale and the login path runs
            ' instead.
            If Findcnt = 1 Then

                DebugPrint("ClassTachibanaE::OrderEntryT R:0001", "Log.txt")

                Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""株式""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)

                Dim buf As String
                buf = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                If InStr(buf, "商品案内", CompareMethod.Text) = 0 Then
                    Findcnt = 0
                End If
            End If

            If Findcnt = 0 Then

                DebugPrint("ClassTachibanaE::OrderEntryT R:002", "Log.txt")

                ' A login failure or login timeout, or a ReturnCd of -1 or -2, ends the call with
                ' result -2 before any order field is touched.
                Await LoginT()
                If ReturnCd = ResultCode.ERROR_LOGIN Then
                    result = -2
                    GoTo ERR9
                ElseIf ReturnCd = ResultCode.ERROR_LOGIN_TIMEOUT Or ReturnCd = -1 Or ReturnCd = -2 Then
                    result = -2
                    GoTo ERR9
                End If

                Await Sleep(m_option_sleep)

                Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""株式""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Await EdgeComplete("商品案内", 0, 0)

                Await Sleep(m_option_sleep)
            End If

            ' Cash trades enter through the buy-order link and margin trades through the
            ' new-position link. Both should lead to a page containing the PIN label, which
            ' EdgeComplete waits for next.
            If a取引区分 = "現物" Then

                DebugPrint("ClassTachibanaE::OrderEntryT R:003", "Log.txt")

                Await DispatchByText("a", "買付注文はこちら", 1)

            Else

                DebugPrint("ClassTachibanaE::OrderEntryT R:004", "Log.txt")

                Await DispatchByText("a", "新規建て注文はこちら", 1)


            End If
            Await Sleep(m_option_sleep)
            Await EdgeComplete("暗証番号", 0, 0)

            ' After the wait, ReturnCd 8 triggers a check of the page's error display. Only a
            ' non-empty errmess aborts, with result -2 and a modal message; with an empty errmess
            ' the code goes on. ReturnCd 9 ends with result 0 and a timeout message.
            If ReturnCd = 8 Then
                Await Check_ErrorDisplay()
                If errmess <> "" Then
                    If InStr(errmess, "バッチ処理中のため", CompareMethod.Text) > 0 Then
                        mess = "失敗(バッチ処理中)"
                    Else
                        mess = errmess
                    End If
                    result = -2
                    DebugMsgBox("注文メニューに移動できません。メンテナンス時間の可能性があります。処理を中断します。", CType(vbCritical + &H40000, MsgBoxStyle), "")
                    GoTo ERR9
                End If
            ElseIf ReturnCd = 9 Then
                result = 0
                mess = "TimeOut(注文画面表示)"
                GoTo ERR9
            End If

            DebugPrint("ClassTachibanaE::OrderEntryT R:005", "Log.txt")

            view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

            ' The issue code is escaped before it is placed inside the JavaScript string literal,
            ' so quotes in aCode cannot break the script.
            Await view2.ExecuteScriptAsync("document.getElementsByName('searchIssueCode')[0].value='" + EscapeJavaScriptString(CStr(aCode)) + "';")

            Await Sleep(m_option_sleep)

            ' Retry counter for the issue search. The search is clicked again while the market
            ' dropdown has no options, up to six clicks in all. For example, num2 reaches 6 after
            ' the sixth empty result and the code continues anyway.
            num2 = 0
RetryStock:
            Await view2.ExecuteScriptAsync("e=document.querySelector('input#RS_Search');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

            Await EdgeComplete(確認文, 0, 0)
            Await Sleep(m_option_sleep)

            Dim outstrings As String
            outstrings = Await view2.ExecuteScriptAsync("document.querySelectorAll('select[name=""sizyouC""]>option').length;")
            ' ExecuteScriptAsync returns a JSON-encoded result; for a number this is its plain
            ' text, which converts straight into the Integer.
            num = outstrings
            If num <= 0 Then
                num2 = num2 + 1
                If num2 <= 5 Then
                    GoTo RetryStock
                End If
            End If

            ' Price auto-adjustment runs only when the option is on and either the main price or
            ' the after-trigger price is non-zero; market-type executions fall through the Select
            ' without adjustment.
            If m_option_指値自動調整 And ((IsDBNull(aValue) = False AndAlso aValue <> 0) OrElse (IsDBNull(a発動後指値) = False AndAlso a発動後指値 <> 0)) Then

                pp2 = 0
                pp = 999999999

                ' Reads the quote cell text. The number before the first "円" becomes pp2, and the
                ' number between "～" and "円" becomes pp. JSON quotes, tabs and thousands
                ' separators are stripped before the IsNumeric check.
                txt = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('td#DSPH').innerText;")
                s = cutoff(txt, "", "円", 1, 0, 0)

                s = Replace(Replace(s, "\t", ""), """", "")
                s = Trim(Trimz(s))
                s = Replace(s, ",", "")
                s = Replace(s, """", "")

                If IsNumeric(s) Then
                    pp2 = s
                End If


                s = cutoff(txt, "～", "円", 1, 0, 0)

                s = Trim(Trimz(s))
                s = Replace(s, ",", "")
                s = Replace(s, """", "")

                If IsNumeric(s) Then
                    pp = s
                End If

                ' The scraped prices and the order values go to one of three adjustment helpers,
                ' chosen by the normalized execution type.
                Select Case a執行
                    Case "指値", "寄指", "引指", "指成", "不成"

                        指値自動調整(aValue, a執行, aNum, pp, pp2)

                    Case "逆指"

                        逆指値自動調整(aValue, a発動後指値, a執行, aNum, pp, pp2)

                    Case "OCO"

                        OCO自動調整(aValue, aOCOValue, a発動後指値, a執行, aNum, pp, pp2)

                End Select

            End If

            DebugPrint("ClassTachibanaE::OrderEntryT R:006", "Log.txt")

            ' Walks the market dropdown options (nth-child is 1-based) and selects the first whose
            ' text, with its JSON quotes removed, equals destname. DoEvents and a 100 ms pause run
            ' between reads.
            If destname <> "" Then
                outstrings = Await view2.ExecuteScriptAsync("document.querySelectorAll('select[name=""sizyouC""]>option').length;")
                num = outstrings

                groupnum = num

                For num2 = 1 To groupnum

                    txt = Await view2.ExecuteScriptAsync("document.querySelector('select[name=""sizyouC""]>option:nth-child(" & num2 & ")').innerText;")

                    System.Windows.Forms.Application.DoEvents()
                    Await Sleep(100)

                    If destname = Replace(txt, """", "") Then

                        outstrings = Await view2.ExecuteScriptAsync("document.querySelector('select[name=""sizyouC""]>option:nth-child(" & num2 & ")').selected=true;")

                        Exit For
                    End If

                Next


                ' When no option matches, the For loop leaves num2 at groupnum + 1, so the test
                ' fails. For example, with 3 options num2 ends at 4 > 3, and with 0 options it
                ' ends at 1 > 0; either way the result is 0 with a market error.
                If num2 > num Then
                    mess = "失敗(市場指定エラー)"
                    result = 0
                    GoTo ERR9
                End If

            End If

            DebugPrint("ClassTachibanaE::OrderEntryT R:007", "Log.txt")

            ' Stop and OCO orders need their own tab, opened by clicking the parent of the tab's
            ' image; plain orders stay on tab1.
            If a執行 = "逆指" Then
                outstrings = Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""逆指値""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Await EdgeComplete(確認文, 0, 0)

                Await Sleep(m_option_sleep)
            ElseIf a執行 = "OCO" Then
                outstrings = Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""通常+逆指値""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Await EdgeComplete(確認文, 0, 0)

                Await Sleep(m_option_sleep)
            End If


            DebugPrint("ClassTachibanaE::OrderEntryT R:008", "Log.txt")

            ' For standard margin only, the wanted side must be offered on the page. A buy checks
            ' for the 6-month margin buy label and clicks the first side radio. A sell reads a
            ' span at a fixed table position and clicks its fourth radio. A missing label ends
            ' with result 0.
            If a取引区分 = "制度" Then
                If aNum > 0 Then
                    txt = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                    If InStr(txt, "新規買建/制度信用(6ヶ月)", CompareMethod.Text) > 0 Then
                        outstrings = Await view2.ExecuteScriptAsync("document.getElementsByName('baibaiBensaiKubun')[0].click();")
                    Else
                        DebugPrint("ClassTachibanaE::OrderEntryT R:008-1", "Log.txt")
                        result = 0
                        mess = "失敗(制度買建不可)"
                        GoTo ERR9
                    End If
                Else

                    txt = Await view2.ExecuteScriptAsync("document.querySelector('#tab1 > form > table > tbody > tr:nth-child(4) > td > p > span.blue_text').innerText")
                    If InStr(txt, "新規売建/制度信用(6ヶ月)", CompareMethod.Text) > 0 Then

                        outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#tab1 > form > table > tbody > tr:nth-child(4) > td > p > input[type=radio]:nth-child(4)').click()")

                    Else
                        DebugPrint("ClassTachibanaE::OrderEntryT R:008-2", "Log.txt")
                        result = 0
                        mess = "失敗(制度売建不可)"
                        GoTo ERR9
                    End If

                End If
            End If


            DebugPrint("ClassTachibanaE::OrderEntryT R:009", "Log.txt")

            If aNum = 0 Then
                mess = "失敗(数量が指定されていません。)"
                result = -1
                GoTo ERR9
            End If
            ' Str puts a leading space before non-negative numbers, which Trim removes. For
            ' example, aNum = -200 gives "200" in the quantity field of form sb.
            outstrings = Await view2.ExecuteScriptAsync("document.getElementsByName('orderSuryou')[" & sb & "].value='" & Trim(Str(Math.Abs(aNum))) & "';")

            DebugPrint("ClassTachibanaE::OrderEntryT R:011", "Log.txt")

            ' On tab1, market-type orders check price-kind radio [1] and limit-type orders check
            ' [0] and fill the price. The condition dropdown option is 1 for plain, 2 for opening,
            ' 3 for closing, and 4 for "不成"/"指成".
            Select Case a執行

                Case "成行"

                    outstrings = Await view2.ExecuteScriptAsync("document.querySelectorAll('#tab1 input[name=""orderPriceKubun""]')[1].checked = true;")
                    outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#tab1 select[name=""sikkouZyouken""]>option:nth-child(1)').selected=true;")

                Case "寄成"

                    outstrings = Await view2.ExecuteScriptAsync("document.querySelectorAll('#tab1 input[name=""orderPriceKubun""]')[1].checked = true;")
                    outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#tab1 select[name=""sikkouZyouken""]>option:nth-child(2)').selected=true;")

                Case "引成"

                    outstrings = Await view2.ExecuteScriptAsync("document.querySelectorAll('#tab1 input[name=""orderPriceKubun""]')[1].checked = true;")
                    outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#tab1 select[name=""sikkouZyouken""]>option:nth-child(3)').selected=true;")

                Case "指値"

                    outstrings = Await view2.ExecuteScriptAsync("document.querySelectorAll('#tab1 input[name=""orderPriceKubun""]')[0].checked = true;")
                    outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#tab1 input[name=""orderPrice""]').value = '" & Trim(Str(aValue)) & "';")
                    outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#tab1 select[name=""sikkouZyouken""]>option:nth-child(1)').selected=true;")

                Case "不成", "指成"
                    outstrings = Await view2.ExecuteScriptAsync("document.querySelectorAll('#tab1 input[name=""orderPriceKubun""]')[0].checked = true;")
                    outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#tab1 input[name=""orderPrice""]').value = '" & Trim(Str(aValue)) & "';")
                    outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#tab1 select[name=""sikkouZyouken""]>option:nth-child(4)').selected=true;")


                Case "寄指"

                    outstrings = Await view2.ExecuteScriptAsync("document.querySelectorAll('#tab1 input[name=""orderPriceKubun""]')[0].checked = true;")
                    outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#tab1 input[name=""orderPrice""]').value = '" & Trim(Str(aValue)) & "';")
                    outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#tab1 select[name=""sikkouZyouken""]>option:nth-child(2)').selected=true;")

                Case "引指"

                    outstrings = Await view2.ExecuteScriptAsync("document.querySelectorAll('#tab1 input[name=""orderPriceKubun""]')[0].checked = true;")
                    outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#tab1 input[name=""orderPrice""]').value = '" & Trim(Str(aValue)) & "';")
                    outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#tab1 select[name=""sikkouZyouken""]>option:nth-child(3)').selected=true;")

                ' On tab2, aValue is the trigger price. A positive a発動後指値 selects the limit radio
                ' and fills the post-trigger price; otherwise the second price-kind radio is
                ' checked and no post-trigger price is written.
                Case "逆指"

                    outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#tab2 input[name=""gyakusasiZyoukenPrice""]').value = '" & Trim(Str(aValue)) & "';")

                    If a発動後指値 > 0 Then
                        outstrings = Await view2.ExecuteScriptAsync("document.querySelectorAll('#tab2 input[name=""gyakusasiPriceKubun""]')[0].checked = true;")
                        outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#tab2 input[name=""gyakusasiOrderPrice""]').value = '" & Trim(Str(a発動後指値)) & "';")
                    Else
                        outstrings = Await view2.ExecuteScriptAsync("document.querySelectorAll('#tab2 input[name=""gyakusasiPriceKubun""]')[1].checked = true;")
                    End If

                ' On tab3, aValue is the limit price, and aOCO執行 picks condition option 1 when it
                ' is "指値" or empty and option 2 for "不成". Any other value ends with -1. aOCOValue
                ' is the trigger price.
                Case "OCO"
                    outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#tab3 input[name=""orderPrice""]').value = '" & Trim(Str(aValue)) & "';")
                    If aOCO執行 = "指値" Or aOCO執行 = "" Then
                        outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#tab3 select[name=""sikkouZyouken""]>option:nth-child(1)').selected=true;")
                    ElseIf aOCO執行 = "不成" Then
                        outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#tab3 select[name=""sikkouZyouken""]>option:nth-child(2)').selected=true;")
                    Else
                        result = -1
                        mess = "失敗(不正なOCO執行)"
                        GoTo ERR9
                    End If

                    outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#tab3 input[name=""gyakusasiZyoukenPrice""]').value = '" & Trim(Str(aOCOValue)) & "';")

                    If a発動後指値 > 0 Then

                        outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#tab3 input[name=""gyakusasiPriceKubun""]').checked = true;")
                        outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#tab3 input[name=""gyakusasiOrderPrice""]').value = '" & Trim(Str(a発動後指値)) & "';")

                    Else
                        ' Without a positive post-trigger price, two radios at fixed table
                        ' positions on tab3 are clicked instead of filling a price.
                        outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#tab3 > form > table > tbody > tr:nth-child(6) > td > p > span:nth-child(7) > input[type=radio]').click();")
                        outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#tab3 > form > table > tbody > tr:nth-child(7) > td > p > span:nth-child(7) > input[type=radio]').click();")
                    End If

                ' An execution type not listed above, after normalization, ends with result -1
                ' before anything is submitted.
                Case Else
                    result = -1
                    mess = "失敗(不正な執行)"
                    GoTo ERR9

            End Select

            DebugPrint("ClassTachibanaE::OrderEntryT R:011-1", "Log.txt")

            ' An empty expiry or "当日" keeps the page default. Otherwise the options of the form's
            ' expiry select are scanned by 0-based index and matched on their value with JSON
            ' quotes removed.
            If a注文期限 = "" Or a注文期限 = "当日" Then
            Else
                outstrings = Await view2.ExecuteScriptAsync("document.querySelectorAll('select[name=""orderExpireDay""]')[" & sb & "].length;")
                num = outstrings

                groupnum = num

                For num2 = 1 To groupnum

                    txt = Await view2.ExecuteScriptAsync("document.querySelectorAll('select[name=""orderExpireDay""]')[" & sb & "][" & (num2 - 1) & "].value;")

                    If a注文期限 = Replace(txt, """", "") Then

                        outstrings = Await view2.ExecuteScriptAsync("document.querySelectorAll('select[name=""orderExpireDay""]')[" & sb & "][" & (num2 - 1) & "].selected=true;")
                        Exit For
                    End If

                Next
                ' Same end-of-loop test as the market search: with 5 options and no match, num2 is
                ' 6 > 5, giving result -1.
                If num2 > num Then
                    result = -1
                    mess = "失敗(注文期限エラー)"
                    GoTo ERR9
                End If

            End If

            DebugPrint("ClassTachibanaE::OrderEntryT R:013", "Log.txt")

            ' The chosen account radio is clicked on all three tabs, so whichever form gets
            ' submitted carries it.
            If a口座 = "" Then
            ElseIf a口座 = "特定" Then
                outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#tab1 > form > table > tbody > tr:nth-child(8) > td > p > input[type=radio]:nth-child(1)').click();")
                outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#tab2 > form > table > tbody > tr:nth-child(7) > td > p > input[type=radio]:nth-child(1)').click();")
                outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#tab3 > form > table > tbody > tr:nth-child(9) > td > p > input[type=radio]:nth-child(1)').click();")
            ElseIf a口座 = "一般" Then
                outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#tab1 > form > table > tbody > tr:nth-child(8) > td > p > input[type=radio]:nth-child(2)').click();")
                outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#tab2 > form > table > tbody > tr:nth-child(7) > td > p > input[type=radio]:nth-child(2)').click();")
                outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#tab3 > form > table > tbody > tr:nth-child(9) > td > p > input[type=radio]:nth-child(2)').click();")
            End If

            ' The PIN is escaped the same way as the issue code and written into the PIN field of
            ' form sb.
            outstrings = Await view2.ExecuteScriptAsync("document.getElementsByName('secondPassword')[" & sb & "].value = '" + EscapeJavaScriptString(m_pin) + "';")

            DebugPrint("ClassTachibanaE::OrderEntryT R:014", "Log.txt")

            txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")

            ' When the page offers the skip-confirmation option, the first three skipConfirmation
            ' elements are each clicked once.
            If InStr(txt, "確認画面を省略する", CompareMethod.Text) > 0 Then
                outstrings = Await view2.ExecuteScriptAsync("document.getElementsByName('skipConfirmation')[0].click();")
                outstrings = Await view2.ExecuteScriptAsync("document.getElementsByName('skipConfirmation')[1].click();")
                outstrings = Await view2.ExecuteScriptAsync("document.getElementsByName('skipConfirmation')[2].click();")
            End If

            DebugPrint("ClassTachibanaE::OrderEntryT R:015", "Log.txt")

            ' sb is reused here as the submit button id; every index-based lookup on it has
            ' already run above.
            If a執行 = "逆指" Then
                sb = "orderButtonB"
            ElseIf a執行 = "OCO" Then
                sb = "orderButtonC"
            Else
                sb = "orderButtonA"
            End If

            outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#" & sb & "').click();")

            Await EdgeComplete(確認文, 0, 0)

            Await Sleep(m_option_sleep)

            ' Times the wait for the confirmation screen against m_option_timeout, in
            ' milliseconds.
            sw = New Stopwatch()
            sw.Restart()

RetryOrder:

            ' Polls for the confirmation heading. Until it appears, any error text shown is passed
            ' to Error_Check1, and the code stops unless that leaves result at 1. Otherwise it
            ' re-clicks the submit button until the timeout gives result -1.
            txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")

            If InStr(txt, "注文内容をご確認", CompareMethod.Text) <> 0 Then
                DebugPrint("ClassTachibanaE::OrderEntryT R:015-1", "Log.txt")
            Else
                errmess = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('#errorMessageArea').innerText;")
                ' An empty element text comes back from ExecuteScriptAsync as the JSON string ""
                ' and a missing element as null; both mean no error is shown.
                If errmess <> """""" And errmess <> "null" Then
                    Error_Check1(errmess, result, mess)
                    If result <> 1 Then
                        DebugPrint("ClassTachibanaE::OrderEntryT R:015-2", "Log.txt")
                        GoTo ERR9
                    End If
                End If

                If m_option_timeout < sw.ElapsedMilliseconds Then
                    DebugPrint("ClassTachibanaE::OrderEntryT R:015-3", "Log.txt")
                    mess = "失敗(注文確認エラー)"
                    result = -1
                    GoTo ERR9
                End If
                outstrings = Await view2.ExecuteScriptAsync("document.querySelector('#" & sb & "').click();")

                Await EdgeComplete("", 0, 0)

                Await Sleep(m_option_sleep)
                GoTo RetryOrder
            End If

            If m_option_OrderVisualConfirm Then
                DebugPrint("ClassTachibanaE::OrderEntryT 注文目視確認", "Log.txt")
                ' With visual confirmation enabled, a refusal from the user stops before the final
                ' submit with result -2.
                If Await ConfirmOrderVisualAsync(32) = False Then
                    DebugPrint("ClassTachibanaE::OrderEntryT 注文目視確認キャンセル", "Log.txt")
                    mess = "中断(注文目視確認キャンセル)"
                    result = -2
                    GoTo ERR9
                End If
            End If

            ' Test mode stops at the confirmation screen with result 1, so the final order button
            ' is never clicked.
            If m_option_Testmode Then
                result = 1
                mess = "テスト成功"
                DebugPrint("ClassTachibanaE::OrderEntryT R:016", "Log.txt")
                GoTo ERR9
            End If

            ' Restarts the stopwatch so the final-submit phase gets its own full timeout budget.
            sw.Restart()

            DebugPrint("ClassTachibanaE::OrderEntryT R:017", "Log.txt")

            ' The final order link is clicked once; the RetryOrder2 loop below only waits and
            ' polls and does not click again.
            outstrings = Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""注文発注""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

RetryOrder2:
            Await EdgeComplete("", 0, 0)

            Await Sleep(m_option_sleep)

            txt = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
            ' Either of two spellings of the acceptance message counts as success.
            If InStr(txt, "受付ました", CompareMethod.Text) > 0 Or InStr(txt, "受け付けました", CompareMethod.Text) > 0 Then
                DebugPrint("ClassTachibanaE::OrderEntryT R:017-0", "Log.txt")
                result = 1
                mess = "成功"
                GoTo ERR9
            End If

            errmess = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('#errorMessageArea').innerText;")
            ' As in the confirmation loop, an error shown after submission ends the call unless
            ' Error_Check1 leaves result at 1; the error text is also logged.
            If errmess <> """""" And errmess <> "null" Then
                Error_Check1(errmess, result, mess)
                If result <> 1 Then
                    DebugPrint(errmess, "Log.txt")
                    DebugPrint("ClassTachibanaE::OrderEntryT R:017-1", "Log.txt")

                    GoTo ERR9
                End If
            End If

            ' With neither acceptance nor a blocking error before the timeout, the call ends with
            ' result -1.
            If m_option_timeout < sw.ElapsedMilliseconds Then
                DebugPrint("ClassTachibanaE::OrderEntryT R:017-2", "Log.txt")
                mess = "失敗(発注エラー)"
                result = -1
                GoTo ERR9
            End If
            GoTo RetryOrder2

        Catch ex As Exception
            ' An exception sets ReturnCd to 8 and result to -2, and builds mess from the
            ' exception. It sets FinishSW itself and jumps to ERR99, so the R:099 log line is
            ' skipped.
            DebugPrint("ClassTachibanaE::OrderEntryT R:098", "Log.txt")
            ReturnCd = 8
            mess = HandleOrderException("OrderEntryT", "発注処理", ex, True, True)
            result = -2
            FinishSW = 1
            GoTo ERR99
        End Try

' Common exit for every normal and early-failure path; FinishSW is set to 1 here after result and
' mess are already final.
ERR9:

        DebugPrint("ClassTachibanaE::OrderEntryT R:099", "Log.txt")
        FinishSW = 1
ERR99:
    End Function

End Class
