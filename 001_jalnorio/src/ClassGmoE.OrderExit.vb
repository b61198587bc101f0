' Places a closing stock order by driving an embedded WebView2 browser through the broker's order
' page. Inputs are checked and normalized first, then the page is reached through the existing
' session or through LoginT. The symbol is searched, each order field is filled or clicked with
' injected JavaScript, and the order is submitted unless a visual check cancels it or test mode
' stops it. The page text is then matched against known messages to set result and mess. result is
' 1 for success, 0 for a rejected or unclear order, -1 for bad input and -2 for an abort. Option
' Compare Text makes the =, <>, Like and default InStr comparisons below case-insensitive.
Option Compare Text

Partial Public Class ClassGmoE
    Inherits ClassBase

    ''' <summary>
    ''' The sign of aNum picks the side: negative sells, anything else buys. Only its absolute value
    ''' is typed as the quantity. aValue is the limit or trigger price, and a逆指値発動後指値 is the limit
    ''' used once a stop triggers.
    ''' </summary>
    Public Async Function OrderExitT(aCode As Object, aMarket As Object, aNum As Object, a執行 As Object, aValue As Object, a取引区分 As Object, a逆指値発動後指値 As Object, a注文期限 As Object) As Task

        Dim ok As Integer

        DebugPrint("ClassGmoE::OrderExitT R:000", "Log.txt")

        ' result starts at 1 and mess starts empty, so any exit that doesn't overwrite them
        ' reports the earlier values.
        result = 1
        mess = ""

        ' If AssignForm fails, the jump skips only InitializeAsync and validation still runs. The
        ' later ok check then finds no usable page and goes to LoginT.
        If Not AssignForm("GMO", m_userid, m_pass, m_meigi, Me) Then GoTo bye1
        Await InitializeAsync()

bye1:
        ' For an SOR market, any execution text containing 寄, 引, 不成 or 指成 is rejected before
        ' conversion. For example, "寄指" fails with -1.
        If UCase(aMarket) = "SOR" AndAlso (InStr(CStr(a執行), "寄") <> 0 Or InStr(CStr(a執行), "引") <> 0 Or InStr(CStr(a執行), "不成") <> 0 Or InStr(CStr(a執行), "指成") <> 0) Then
            mess = "エラー(SORでは指定できない執行(" & a執行 & "))"
            result = -1     '復帰値
            GoTo bye
        End If

        ' A zero quantity can't pick a side or a size, so it is refused here, before any page
        ' work.
        If aNum = 0 Then
            mess = "エラー(株数が0)"
            result = -1     '復帰値
            GoTo bye
        End If

        '市場名の整備
        aMarket = ConvMarketCode(CStr(aMarket))

        ' After conversion only "t", "q" or an empty code is accepted. Any other market calls
        ' Excelを手前に設定 and fails with -1.
        If aMarket <> "t" And aMarket <> "q" And aMarket <> "" Then
            result = -1     '復帰値
            Excelを手前に設定()
            mess = "失敗(取引市場が不正です)"
            GoTo bye
        End If

        a取引区分 = Conv取引区分(CStr(a取引区分))

        ' The converted condition is narrowed to half-width characters, so labels such as "IOC指"
        ' match the Case strings below exactly.
        a執行 = StrConv(Conv執行条件(CStr(a執行), True), vbNarrow)
        ' A missing price becomes 0, which the later checks read as "no limit price".
        If IsNothing(aValue) Then aValue = 0

        ' Any exception from here on goes to the Catch, which sets ReturnCd to 8 and leaves
        ' without passing through bye.
        Try
            ' The live session is reused only when the form is visible and the browser is already
            ' on the broker's host. Otherwise ok stays 0 and a login follows.
            If Form.Visible Then
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                If InStr(view2.CoreWebView2.Source, "https://kabu.click-sec.com/") > 0 Then
                    ok = 1
                End If
            End If

            If ok = 1 Then
                DebugPrint("ClassGmoE::OrderEntryT R:0001", "Log.txt")

                ' A link with text "株式" is clicked. If the page that loads doesn't match the
                ' information-message-list pattern (the * in Like stands for any path segment), ok
                ' is reset so the login path runs.
                Await DispatchByText("a", "株式", 1)
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)

                If Not view2.CoreWebView2.Source Like "https://kabu.click-sec.com/sec*/kabu/displayInformationMessageList.do" Then
                    ok = 0
                End If
            End If

            ' This path is reached when the session couldn't be reused or the menu click landed on
            ' an unexpected page. After LoginT it repeats the same "株式" navigation.
            If ok = 0 Then
                DebugPrint("ClassGmoE::OrderEntryT R:002", "Log.txt")

                Await LoginT()

                ' A LoginT return code of 8, 9, -1 or -2 aborts with -2 and leaves the login's text
                ' in mess.
                If ReturnCd = 8 Then result = -2 : GoTo bye
                If ReturnCd = 9 Or ReturnCd = -1 Or ReturnCd = -2 Then result = -2 : GoTo bye

                Await Sleep(m_option_sleep)
                Await DispatchByText("a", "株式", 1)

                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
            End If

            ' The link text for order history is looked up here. Afterwards both the cash and
            ' margin URL fields take PUrl.
            Await GetHrefByText("a", "注文履歴（取消・変更）", 1)

            m_Genbutsu_Url = PUrl
            m_Shinyou_Url = PUrl

            cutoff(view2.CoreWebView2.Source, "https://kabu.click-sec.com/", "/", 1, 0, 0)

            DebugPrint("ClassGmoE::OrderExitT   R:D003", "Log.txt")

            ' The symbol code is escaped before it is put inside the single-quoted JavaScript
            ' literal, so quotes in the code can't end the string early.
            Await view2.ExecuteScriptAsync("document.querySelector('input#searchKey').value='" & EscapeJavaScriptString(Convert.ToString(aCode)) & "';")

            ' A short pause lets the input value settle before the search button is clicked.
            Await Sleep(100)
            ' The click is a synthetic MouseEvents event (bubbles false, cancelable true) sent to
            ' the search button. The same pattern is used for every toggle below.
            Await view2.ExecuteScriptAsync("e=document.querySelector('button#meigaraSearchButton');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

            Await EdgeComplete(確認文, 0, 0)
            Await Sleep(m_option_sleep)
            ' Check_ErrorDisplay fills errmess. Any text it finds after the symbol search ends the
            ' call with -1.
            Await Check_ErrorDisplay()
            If errmess <> "" Then
                result = -1
                mess = "失敗(" & errmess & ")"
                GoTo bye
            End If

            ' Auto-adjustment runs only when the option is on and there is a nonzero limit price
            ' or post-trigger price. The footer text is split at "～" and "円": "1000～1500円" gives
            ' 下限値 = 1000 and 上限値 = 1500. Non-numeric text makes CDbl throw, which ends in the
            ' Catch.
            If m_option_指値自動調整 And ((Not IsDBNull(aValue) And aValue <> 0) Or (Not IsDBNull(a逆指値発動後指値) And a逆指値発動後指値 <> 0)) Then
                ' Both names are declared As Double in this single Dim.
                Dim 下限値, 上限値 As Double
                txt = Await view2.ExecuteScriptAsync("e=document.querySelector('dd#boardFooterPriceRange').innerText;")
                txt = Trimz(txt)
                下限値 = CDbl(cutoff(txt, "", "～", 1, 0, 0))
                上限値 = CDbl(cutoff(txt, "～", "円", 1, 0, 0))
                DebugPrint("ClassGmoE::OrderExitT   R:D004-1", "Log.txt")
                ' Limit-style conditions use the plain limit adjustment, and 逆指 adjusts both
                ' trigger and post-trigger prices. Market conditions match neither Case and are
                ' left unchanged.
                Select Case a執行
                    Case "指値", "寄指", "引指", "指成", "不成", "IOC指"
                        指値自動調整(aValue, a執行, CInt(aNum), 上限値, 下限値)
                    Case "逆指"
                        逆指値自動調整(aValue, a逆指値発動後指値, a執行, CInt(aNum), 上限値, 下限値)
                End Select
            End If

            ' For a stop order the stop-limit order type is toggled first, with a pause, before
            ' side, type and price fields are set.
            If a執行 = "逆指" Then
                Await view2.ExecuteScriptAsync("e=document.querySelector('input#leaveOrderTypeToggleStopLimit');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await Sleep(m_option_sleep)
            End If

            ' 現物 and 無期限 have their own toggles. Any other converted trading type falls to the
            ' Seido toggle.
            If a取引区分 = "現物" Then
                Await view2.ExecuteScriptAsync("e=document.querySelector('input#torihikiToggleGenbutsu');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

            ElseIf a取引区分 = "無期限" Then
                Await view2.ExecuteScriptAsync("e=document.querySelector('input#torihikiToggleMukigen');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Else
                Await view2.ExecuteScriptAsync("e=document.querySelector('input#torihikiToggleSeido');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

            End If

            If aNum < 0 Then
                Await view2.ExecuteScriptAsync("e=document.querySelector('input#baibaiToggleUri');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Else
                Await view2.ExecuteScriptAsync("e=document.querySelector('input#baibaiToggleKai');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            End If


            ' Every non-cash trading type also clicks hensaiToggle. Cash orders skip it.
            If a取引区分 <> "現物" Then

                Await view2.ExecuteScriptAsync("e=document.querySelector('input#hensaiToggle');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            End If

            ' Str gives a leading space for non-negative numbers, which Trim removes. For example,
            ' aNum = -100 writes "100", while the sell side was already chosen above.
            Await view2.ExecuteScriptAsync("document.querySelector('input#jyuchuuSuuryo').value='" & Trim(Str(Math.Abs(aNum))) & "';")

            ' Market-style conditions click marketOrder, and limit-style ones write aValue into
            ' limitPrice. Each then picks its execution toggle. 不成 and 指成 share the Sashinari
            ' toggle. A condition that matches no Case fills no price field at all.
            Select Case a執行
                Case "成行"
                    Await view2.ExecuteScriptAsync("document.querySelector('input#marketOrder').click();")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input#shikkouToggleNon');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Case "寄成"
                    Await view2.ExecuteScriptAsync("document.querySelector('input#marketOrder').click();")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input#shikkouToggleYori');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Case "引成"
                    Await view2.ExecuteScriptAsync("document.querySelector('input#marketOrder').click();")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input#shikkouToggleHike');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Case "指値"
                    Await view2.ExecuteScriptAsync("document.querySelector('input#limitPrice').value='" & CStr(aValue) & "';")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input#shikkouToggleNon');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Case "寄指"
                    Await view2.ExecuteScriptAsync("document.querySelector('input#limitPrice').value='" & CStr(aValue) & "';")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input#shikkouToggleYori');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Case "引指"
                    Await view2.ExecuteScriptAsync("document.querySelector('input#limitPrice').value='" & CStr(aValue) & "';")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input#shikkouToggleHike');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Case "不成"
                    Await view2.ExecuteScriptAsync("document.querySelector('input#limitPrice').value='" & CStr(aValue) & "';")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input#shikkouToggleSashinari');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Case "指成"
                    Await view2.ExecuteScriptAsync("document.querySelector('input#limitPrice').value='" & CStr(aValue) & "';")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input#shikkouToggleSashinari');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Case "IOC成行", "IOC成"
                    Await view2.ExecuteScriptAsync("document.querySelector('input#marketOrder').click();")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input#shikkouToggleIoc');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Case "IOC指"
                    Await view2.ExecuteScriptAsync("document.querySelector('input#limitPrice').value='" & CStr(aValue) & "';")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input#shikkouToggleIoc');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                ' For a stop order aValue is the trigger price. A sell triggers below it and a buy
                ' triggers above it.
                Case "逆指"
                    Await view2.ExecuteScriptAsync("document.querySelector('input#triggerPrice').value='" & CStr(aValue) & "';")

                    If aNum < 0 Then
                        Await view2.ExecuteScriptAsync("e=document.querySelector('input#triggerVectorToggleBelow');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Else
                        Await view2.ExecuteScriptAsync("e=document.querySelector('input#triggerVectorToggleAbove');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                    End If

                    ' With no post-trigger price, or a price of 0, the stop becomes a market
                    ' order. Otherwise that price goes into limitPrice, and the IOC toggle is
                    ' added unless m_option_slip執行区分 is "指値".
                    If (IsNothing(a逆指値発動後指値) Or a逆指値発動後指値 = 0) Then
                        Await view2.ExecuteScriptAsync("document.querySelector('input#marketOrder').click();")

                    Else
                        Await view2.ExecuteScriptAsync("document.querySelector('input#limitPrice').value='" & CStr(a逆指値発動後指値) & "';")

                        If m_option_slip執行区分 <> "指値" Then Await view2.ExecuteScriptAsync("e=document.querySelector('input#shikkouToggleIoc');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                    End If
            End Select

            ' An expiry date is applied only for 指値 and 逆指 orders with a non-empty a注文期限. The date
            ' toggle needs a pause before designatedDate can be filled.
            If a注文期限 <> "" And (a執行 = "指値" Or a執行 = "逆指") Then
                Await view2.ExecuteScriptAsync("e=document.querySelector('input#invalidDateToggleShitei');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await Sleep(m_option_sleep)
                Await view2.ExecuteScriptAsync("document.querySelector('input#designatedDate').value='" & EscapeJavaScriptString(CStr(a注文期限)) & "';")
            End If

            ' The trading PIN is escaped the same way as the symbol code before it goes into the
            ' script.
            Await view2.ExecuteScriptAsync("document.querySelector('input#pinCode').value='" & EscapeJavaScriptString(m_pin) & "';")

            ' omitConfirm is clicked after all fields are set and before the pause that precedes
            ' submission.
            Await view2.ExecuteScriptAsync("e=document.getElementById('omitConfirm');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

            Await Sleep(m_option_sleep)

            ' 注文目視確認処理
            If m_option_OrderVisualConfirm Then
                DebugPrint("ClassGmoE::OrderExitT 注文目視確認", "Log.txt")
                If Not Await ConfirmOrderVisualAsync(32) Then
                    DebugPrint("ClassGmoE::OrderExitT 注文目視確認キャンセル", "Log.txt")
                    mess = "中断(注文目視確認キャンセル)"
                    result = -2
                    GoTo bye
                End If
            End If

            ' In test mode the form is completely filled but confirmOrderButton is never clicked.
            ' The call reports 1 with "テスト成功".
            If m_option_Testmode Then
                DebugPrint("ClassGmoE::OrderExitT R:010", "Log.txt")

                result = 1           '復帰値
                mess = "テスト成功"

                GoTo bye
            End If


            ' mess is set to "成功" ahead of the result checks. Each failure branch below overwrites
            ' it.
            mess = "成功"

            DebugPrint("ClassGmoE::OrderExitT R:011", "Log.txt")

            Await view2.ExecuteScriptAsync("e=document.querySelector('button#confirmOrderButton');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

            ' After the confirm click, the code waits on the completion area and the message
            ' block, the two places where the page reports the outcome.
            Await EdgeCompleteS("orderPanelCompleteArea", "messageBlock", 0)

            Await Sleep(m_option_sleep)

            DebugPrint("ClassGmoE::OrderExitT R:012", "Log.txt")

            ' The body HTML is captured once through ConvHTML, and every text search below runs
            ' against that copy.
            html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))

            ' A visible messageBlock means the broker rejected the order. Its inner text, as the
            ' JSON-encoded string from ExecuteScriptAsync with quotes included, becomes the
            ' failure message with result 0.
            If CObj(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('div#messageBlock').hidden;")) = False Then
                DebugPrint("ClassGmoE::OrderExitT   R:013", "Log.txt")

                txt = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('div#messageBlock').innerText;")

                result = 0           '復帰値
                mess = "失敗(" & txt & ")"
                GoTo bye
            Else

                ' Success is read from the markup. If the completion area no longer carries a
                ' hidden attribute, InStr returns 0 and the order counts as placed.
                ret = InStr(html, "id=""orderPanelCompleteArea"" hidden=", vbTextCompare)

                If ret = 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassGmoE::OrderExitT   R:D016", "Log.txt")

                    result = 1           '復帰値
                    mess = "成功"
                    GoTo bye
                End If

                DebugPrint("ClassGmoE::OrderExitT   R:D017", "Log.txt")

                ' Known broker messages are tested in a fixed order, and the first match decides.
                ' Timing, server load and PIN problems give -2, so the caller stops. Quantity,
                ' price-step, price-range and expiry problems give -1, as errors in this one
                ' order.
                ret = InStr(html, "取引区分を指定してください", vbTextCompare)
                If ret <> 0 Then
                    result = 0           '復帰値
                    mess = "失敗(取引区分指定失敗)"
                    DebugPrint("ClassGmoE::OrderExitT   R:D017-0-1", "Log.txt")
                    GoTo bye
                End If

                ' An order outside accepting hours shows a message box before it aborts with -2.
                ret = InStr(html, "市場が注文を受け付けて", vbTextCompare)
                If ret <> 0 Then
                    DebugMsgBox("受付時間外です。中断します", vbExclamation, "")
                    result = -2           '復帰値
                    mess = "失敗(受付時間外)"
                    DebugPrint("ClassGmoE::OrderExitT   R:D017-0", "Log.txt")

                    GoTo bye
                End If

                ret = InStr(html, "ただいま、システムは大変込み合っております。", vbTextCompare)
                If ret <> 0 Then
                    DebugMsgBox("サーバー混雑中のため中断します。", vbExclamation, "")
                    result = -2           '復帰値
                    mess = "失敗(サーバー混雑中)"
                    DebugPrint("ClassGmoE::OrderExitT   R:D017-1", "Log.txt")

                    GoTo bye
                End If

                ' A quantity that breaks the symbol's trading unit fails with -1. The page already
                ' holds the filled form, so nothing is retried.
                ret = InStr(html, "数量が銘柄の取引単位に従っていません", vbTextCompare)
                If ret <> 0 Then
                    result = -1     '復帰値
                    mess = "失敗(取引単位NG)"

                    DebugPrint("ClassGmoE::OrderExitT   R:D019", "Log.txt")

                    GoTo bye
                End If

                ' A limit price off the tick size is the only -1 case here that also shows a
                ' critical message box.
                ret = InStr(html, "指値が呼値単位でありません", vbTextCompare)
                If ret <> 0 Then
                    result = -1     '復帰値
                    mess = "失敗(呼値単位NG)"
                    DebugPrint("ClassGmoE::OrderExitT   R:D020)", "Log.txt")

                    DebugMsgBox("指値条件が呼値単位でありません。", vbCritical + &H40000, "")

                    GoTo bye
                End If

                ret = InStr(html, "逆指値条件が呼値単位でありません", vbTextCompare)
                If ret <> 0 Then
                    result = -1     '復帰値
                    mess = "失敗(呼値単位NG)"
                    DebugPrint("ClassGmoE::OrderExitT   R:D021", "Log.txt")

                    GoTo bye
                End If

                ret = InStr(html, "逆指値条件に即時執行する条件は指定", vbTextCompare)
                If ret <> 0 Then
                    result = -1     '復帰値
                    mess = "失敗(逆指し即時執行)"
                    DebugPrint("ClassGmoE::OrderExitT   R:D022", "Log.txt")

                    GoTo bye
                End If


                ret = InStr(html, "ただいまの時間は注文を", vbTextCompare)
                If ret <> 0 Then
                    result = -2     '復帰値
                    mess = "失敗(注文不可時間)"
                    DebugPrint("ClassGmoE::OrderExitT   R:D023", "Log.txt")

                    GoTo bye
                End If

                ' Two different PIN wordings are checked, and both abort with the same message box
                ' and -2.
                ret = InStr(html, "取引暗証番号の不正入力", vbTextCompare)
                If ret <> 0 Then
                    DebugMsgBox("取引暗証番号が正しくありません。処理を中断します。", vbCritical + &H40000, "")
                    result = -2     '復帰値
                    mess = "失敗(取引暗証番号NG)"
                    DebugPrint("ClassGmoE::OrderExitT   R:D024", "Log.txt")

                    GoTo bye
                End If

                ret = InStr(html, "取引暗証番号が正しくありません", vbTextCompare)
                If ret <> 0 Then
                    DebugMsgBox("取引暗証番号が正しくありません。処理を中断します。", vbCritical + &H40000, "")
                    result = -2     '復帰値
                    mess = "失敗(取引暗証番号NG)"
                    DebugPrint("ClassGmoE::OrderExitT   R:D025", "Log.txt")

                    GoTo bye
                End If

                ' The limit-price and trigger-price range errors are reported separately so the
                ' caller can tell which price was out of range.
                ret = InStr(html, "指値が制限値幅の範囲でありません。", vbTextCompare)
                If ret <> 0 Then
                    result = -1     '復帰値
                    mess = "失敗(指値が制限値幅の範囲外)"

                    DebugPrint("ClassGmoE::OrderExitT   R:D029", "Log.txt")

                    GoTo bye
                End If

                ret = InStr(html, "逆指値が制限値幅の範囲でありません。", vbTextCompare)
                If ret <> 0 Then
                    result = -1     '復帰値
                    mess = "失敗(逆指値が制限値幅の範囲外)"

                    DebugPrint("ClassGmoE::OrderExitT   R:D030", "Log.txt")

                    GoTo bye
                End If

                ret = InStr(html, "立会時間中に執行区分「寄付」", vbTextCompare)
                If ret <> 0 Then
                    result = -1     '復帰値
                    mess = "失敗(立会時間中に執行区分「寄付」)"
                    DebugPrint("ClassGmoE::OrderExitT   R:D033", "Log.txt")

                    GoTo bye
                End If

                ret = InStr(html, "立会時間中に執行区分「寄付」", vbTextCompare)
                If ret <> 0 Then
                    result = -1     '復帰値
                    mess = "失敗(立会中に寄付)"

                    DebugPrint("ClassGmoE::OrderExitT   R:D036", "Log.txt")

                    GoTo bye
                End If

                ret = InStr(html, "有効期限は休日を指定できません。", vbTextCompare)
                If ret <> 0 Then
                    result = -1     '復帰値
                    mess = "失敗(有効期限は休日を指定できません。)"

                    DebugPrint("ClassGmoE::OrderExitT   R:D036", "Log.txt")

                    GoTo bye
                End If


                ' This matches the page's complaint about the expiry format. a注文期限 itself is
                ' passed through with no format check.
                ret = InStr(html, "有効期限の指定日はYYYYMMDDの形式で入力してください", vbTextCompare)
                If ret <> 0 Then
                    result = -1     '復帰値
                    mess = "失敗(有効期限がYYYYMMDD以外)"

                    DebugPrint("ClassGmoE::OrderExitT   R:D036-1", "Log.txt")

                    GoTo bye
                End If

                '失敗-その他の理由

                Await Check_ErrorDisplay()

                If errmess <> "" Then
                    result = 0     '復帰値
                    mess = "失敗(" & errmess & ")"
                    GoTo bye
                End If
                ' As a last resort the result is 0 with a warning that the order may still have
                ' gone through. Success and failure couldn't be told apart.
                result = 0     '復帰値
                mess = "失敗(その他のエラー:稀に発注が成功している場合がありますので確認をお願い致します。)"

            End If

        Catch ex As Exception
            DebugPrint("ClassGmoE::OrderExitT R:021", "Log.txt")

            ' ReturnCd 8 marks a failure during ordering. HandleOrderException builds mess from
            ' the exception, and FinishSW is set here because Exit Function skips bye.
            ReturnCd = 8
            mess = HandleOrderException("OrderExitT", "手仕舞い処理", ex, True, True)
            FinishSW = 1
            Exit Function
        End Try

' Every jump to bye and the fall-through from the Try end here. FinishSW = 1 marks the order run
' as finished for whatever polls it.
bye:
        DebugPrint("ClassGmoE::OrderExitT R:022", "Log.txt")
        FinishSW = 1

    End Function
End Class
