' Places a single stock order on the brokerage web site by driving an already-open Internet
' Explorer window through the MSHTML object model. OrderEntrySP first reuses or rebuilds the
' logged-in session, then searches for the stock code, opens the cash or margin order form and
' picks the execution tab. It fills quantity, price, stop conditions, expiry, account and an
' optional set order, enters the PIN, and reads the confirmation page. In test mode it stops
' there; otherwise it submits the order and checks the result. It returns 1, 0, FAIL or SYS_ERROR
' and writes a status text through OUT状態.
Option Compare Text

Partial Public Class ClassRakuten
    Inherits ClassBase

    ''' <summary>
    ''' Returns 1 on success (in test mode as well), SYS_ERROR on session, timeout or unexpected
    ''' runtime errors, and FAIL or 0 on the rejections listed below. The sign of aNum gives the
    ''' direction: in a margin order a positive value buys and zero or below sells, and only its
    ''' absolute value is typed as the quantity. The 返済 parameters describe an optional set order
    ''' that is attached when a返済執行 is not empty.
    ''' </summary>
    Function OrderEntrySP(aCode As String, aMarket As String, aNum As Integer, a執行 As String, aValue As Double, a取引区分 As String, a逆指値発動後指値 As Double, _
                          a逆指通常逆指値 As Double, a逆指通常逆指方向 As String, a注文期限 As String, a口座 As String, _
                          a返済執行 As String, a返済Value As Double, a返済注文期限 As String, ByRef OUT状態 As String) As Integer
リトライ:
        ' Sits after the retry label so that a jump back from the cross-trade check re-arms the
        ' handler and repeats the whole flow, including the session check.
        On Error GoTo ErrorHandler
        DebugPrint(Me.GetType().FullName, "Log.txt")
        ' ErrCd is cleared so that the login branch below reads only a code set during this call.
        ErrCd = 0

        Dim R As Integer
        Dim rtn As Integer
        Dim OrderEntry As Integer
        Dim IEDoc As MSHTML.HTMLDocument
        Dim HH As MSHTML.HTMLInputElement
        Dim BC As MSHTML.HTMLButtonElement
        Dim la As MSHTML.HTMLAnchorElement
        Dim SE As MSHTML.HTMLSelectElement
        Dim SP2 As MSHTML.HTMLSpanElement
        Dim aMarket_cond As String
        Dim LB As MSHTML.HTMLLabelElement
        Dim j As Integer


        DebugPrint("OrderEntrySP R:000", "Log.txt")
        OrderEntrySP = 0
        OrderEntry = 0
        ' Errors are ignored while the existing browser session is probed, because the IE object
        ' may be closed or stale. Any doubt leads to the session being discarded and rebuilt
        ' below.
        On Error Resume Next
        IEDoc = ObjIE_Rakuten.Document
        ' If the current page is not on the expected site, the browser is closed and set to
        ' Nothing, which forces a fresh login at the check that follows.
        If InStr(IEDoc.url, "rakuten-sec", CompareMethod.Text) = 0 Then
            DebugPrint("OrderEntrySP R:000-1", "Log.txt")
            ObjIE_Rakuten.Quit()
            ObjIE_Rakuten = Nothing
        Else
            ' The window is brought to the front first because SendKeys types into whichever
            ' window is in the foreground. Enter is then sent ten times while pumping messages.
            SetForegroundWindow(ObjIE_Rakuten.HWND)
            For i = 1 To 10
                SendKeys.SendWait("{ENTER}")
                Application.DoEvents()
            Next

            ' Clicks the site logo anchor (matched by its alt text) to return to the top page. rtn
            ' = 1 means the anchor was not found, so the session is treated as unusable.
            anchorButtonClick(IEDoc, "alt", "楽天証券", rtn)
            If rtn = 1 Then
                DebugPrint("OrderEntrySP R:000-2", "Log.txt")
                ObjIE_Rakuten.Quit()
                ObjIE_Rakuten = Nothing
            Else
                ' A nonzero result means the logged-in top page text did not appear in time, so
                ' the browser is dropped as well.
                If IE_CompleteM(ObjIE_Rakuten, "部店-お客様コード", 10, 10000) <> 0 Then
                    DebugPrint("OrderEntrySP R:000-3", "Log.txt")
                    ObjIE_Rakuten.Quit()
                    ObjIE_Rakuten = Nothing
                End If
            End If

        End If
        On Error GoTo 0
        ' From here on, any runtime error jumps to ErrorHandler and the call returns SYS_ERROR.
        On Error GoTo ErrorHandler
        DebugPrint("OrderEntrySP R:001", "Log.txt")
        ' Reached with Nothing only when one of the checks above dropped the session, or when no
        ' browser existed. Logout runs first so that Login starts from a clean state.
        If (ObjIE_Rakuten Is Nothing) Or (IsDBNull(ObjIE_Rakuten)) Then
            Logout()
            If Login() = False Then
                ' Turns the ErrCd left by a failed Login into a status text. For any other code,
                ' OUT状態 keeps the text it came in with, but the call still returns SYS_ERROR.
                If ErrCd = 1 Then
                    DebugPrint("OrderEntrySP R:001-1", "Log.txt")
                    OUT状態 = "ログイン失敗(IE TimeOut)"
                ElseIf ErrCd = 2 Then
                    DebugPrint("OrderEntrySP R:001-2", "Log.txt")
                    OUT状態 = "ログイン失敗(画面表示エラー)"
                ElseIf ErrCd = 3 Then
                    DebugPrint("OrderEntrySP R:001-3", "Log.txt")
                    OUT状態 = "ログイン失敗(ID/PW不正)"
                ElseIf ErrCd = 4 Then
                    DebugPrint("OrderEntrySP R:001-4", "Log.txt")
                    OUT状態 = "ログイン失敗(サービス停止中)"
                ElseIf ErrCd = 5 Then
                    DebugPrint("OrderEntrySP R:001-5", "Log.txt")
                    OUT状態 = "ログイン失敗(自動ログアウト設定に失敗)"
                ElseIf ErrCd = 9 Then
                    DebugPrint("OrderEntrySP R:001-9", "Log.txt")
                    OUT状態 = "ログイン失敗(システムエラー)"
                End If
                OrderEntry = SYS_ERROR
                GoTo OrderEntrySP_Exit
            End If
        End If

        OUT状態 = "処理中"
        ' The document is read again because Login may have replaced the browser object.
        IEDoc = ObjIE_Rakuten.Document
        Threading.Thread.Sleep(m_option_sleep)

        DebugPrint("OrderEntrySP R:002", "Log.txt")
        ' The normalised market code picks the value for the market drop-down on the order form:
        ' "t" and "q" give "1", "n" gives "3", and an empty code gives "0" and leaves the
        ' drop-down untouched. Any other code is rejected before the site is touched.
        aMarket = ConvMarketCode(aMarket)
        If (aMarket = "t") Or (aMarket = "q") Then
            aMarket_cond = "1"
        ElseIf aMarket = "n" Then
            aMarket_cond = "3"
        ElseIf aMarket = "" Then
            aMarket_cond = "0"
        Else
            OrderEntry = FAIL
            Excelを手前に設定()
            OUT状態 = "失敗(取引市場が不正です)"
            GoTo OrderEntrySP_Exit
        End If

        a取引区分 = Conv取引区分(a取引区分)
        a執行 = Conv執行条件(a執行, True)
        If (aValue = 0) Or (IsDBNull(aValue)) Then
            aValue = 0
        End If
        DebugPrint("OrderEntrySP R:002", "Log.txt")
        ' Busy-waits, pumping messages, until the stock search box exists. The wait is bounded by
        ' m_option_timeout milliseconds measured against Environment.TickCount.
        Start_Tick = Environment.TickCount
        While IEDoc.getElementById("search-stock-01") Is Nothing
            If (m_option_timeout < Environment.TickCount - Start_Tick) Then
                DebugPrint("OrderEntrySP R:002-1", "Log.txt")
                OrderEntry = SYS_ERROR
                OUT状態 = "失敗 (取引画面表示でタイムアウトが発生)"
                GoTo OrderEntrySP_Exit
            End If
            Application.DoEvents()
        End While

        HH = IEDoc.getElementById("search-stock-01")
        ' The code is typed directly into the search box and the search button is clicked by its
        ' id.
        HH.value = aCode
        Threading.Thread.Sleep(m_option_sleep)

        BC = IEDoc.getElementById("searchStockFormSearchBtn")
        BC.click()

        DebugPrint("OrderEntrySP R:003", "Log.txt")
        ' IE_CompleteL is read as returning 1 for a timeout and 2 for an error, going by the
        ' messages shown for each value. Any other value continues.
        R = IE_CompleteL(ObjIE_Rakuten, 確認文, 10, 10000)
        If R = 1 Then
            DebugPrint("OrderEntrySP R:003-1", "Log.txt")
            DebugMsgBox("銘柄検索でタイムアウトが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
            OrderEntry = SYS_ERROR
            OUT状態 = "銘柄検索でタイムアウト"
            GoTo OrderEntrySP_Exit
        ElseIf R = 2 Then
            DebugPrint("OrderEntrySP R:003-2", "Log.txt")
            DebugMsgBox("銘柄検索でエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
            OrderEntry = SYS_ERROR
            OUT状態 = "銘柄検索エラー"
            GoTo OrderEntrySP_Exit
        End If

        Threading.Thread.Sleep(m_option_sleep)

        DebugPrint("OrderEntrySP R:004", "Log.txt")
        ' The page body is scanned for a fixed phrase to tell whether no stock matched. The
        ' err_msg element covers other search failures, and its text is copied into the status.
        R = InStr(IEDoc.body.innerHTML, "該当する銘柄は存在しません")
        If R <> 0 Then
            DebugPrint("OrderEntrySP R:004-1", "Log.txt")
            OrderEntry = FAIL
            OUT状態 = "失敗(該当銘柄なし)"
            GoTo OrderEntrySP_Exit
        End If
        If IEDoc.getElementById("err_msg") IsNot Nothing Then
            mess = IEDoc.getElementById("err_msg").innerText()
            DebugPrint("OrderEntrySP R:004-2", "Log.txt")
            OrderEntry = FAIL
            OUT状態 = "失敗(" & mess & ")"
            GoTo OrderEntrySP_Exit
        End If

        ' A page that shows a paged result list ("X of Y shown") means the code matched more than
        ' one stock, so the order is abandoned with a return of 0.
        If IEDoc.body.innerHTML Like "*件中*件表示*" Then
            DebugPrint("OrderEntrySP R:004-3", "Log.txt")
            OrderEntry = 0
            OUT状態 = "失敗(銘柄指定エラー)"
            GoTo OrderEntrySP_Exit
        End If

        DebugPrint("OrderEntrySP R:005", "Log.txt")
        If (aMarket <> "") Then
            ' The option value is looked for in the select's inner HTML in both quoted and
            ' unquoted attribute form. The value is set only if such an option exists; otherwise
            ' the call fails with a market error.
            Dim aa As String = IEDoc.getElementById("marketCdForCmb").innerHTML
            Dim bb As String = "value=""" & aMarket_cond & """"
            Dim cc As String = "value=" & aMarket_cond
            If (InStr(aa, bb, CompareMethod.Text) > 1) Or (InStr(aa, cc, CompareMethod.Text) > 1) Then
                SE = IEDoc.getElementById("marketCdForCmb")
                SE.value = aMarket_cond
            Else
                DebugPrint("OrderEntrySP R:005-1", "Log.txt")
                OrderEntry = FAIL
                OUT状態 = "失敗(市場指定エラー)"
                GoTo OrderEntrySP_Exit
            End If
        End If

        DebugPrint("OrderEntrySP R:006", "Log.txt")
        ' Cash orders open the form by clicking the buy label by its id. Margin orders click the
        ' first anchor whose HTML contains the new-margin button image.
        If a取引区分 = "現物" Then
            For Each LB In IEDoc.getElementsByTagName("label")
                If LB.id = "label-buy-btn" Then
                    LB.click()
                    Exit For
                End If
            Next
        Else
            Dim fChk As Boolean = False
            For Each la In IEDoc.getElementsByTagName("a")
                If InStr(la.outerHTML, "btn-prc-jp-new-01.gif") <> 0 Then
                    la.click()
                    fChk = True
                    Exit For
                End If
            Next
            If fChk = False Then
                DebugPrint("OrderEntrySP R:006-1", "Log.txt")
                OrderEntry = 0
                OUT状態 = "失敗(信用新規NG)"
                ' Leaves the function directly here rather than through OrderEntrySP_Exit, so the
                ' closing log, sleep and order_confirm step are not run on this path.
                Exit Function
            End If
        End If


        R = IE_CompleteL(ObjIE_Rakuten, 確認文, 10, 10000)
        If R = 1 Then
            DebugPrint("OrderEntrySP R:006-2", "Log.txt")
            DebugMsgBox("取引画面表示でタイムアウトが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
            OrderEntry = SYS_ERROR
            OUT状態 = "取引画面表示でタイムアウト"
            GoTo OrderEntrySP_Exit
        ElseIf R = 2 Then
            DebugPrint("OrderEntrySP R:006-3", "Log.txt")
            DebugMsgBox("取引画面表示でエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
            OrderEntry = SYS_ERROR
            OUT状態 = "取引画面表示エラー"
            GoTo OrderEntrySP_Exit
        End If

        Threading.Thread.Sleep(m_option_sleep)

        DebugPrint("OrderEntrySP R:007", "Log.txt")
        ' Two text checks on the order form: a phrase that means the service is unavailable
        ' returns SYS_ERROR, and a missing "注文 / 受付" header means the form did not load, which
        ' returns 0.
        R = InStr(IEDoc.body.innerHTML, "に関するサービスが利用できません。")
        If (R <> 0) And (IsDBNull(R) = False) Then
            DebugPrint("OrderEntrySP R:007-1", "Log.txt")
            OrderEntry = SYS_ERROR
            OUT状態 = "失敗(受付時間外)"
            GoTo OrderEntrySP_Exit
        End If
        R = InStr(IEDoc.body.innerHTML, "注文 / 受付")
        If R = 0 Then
            DebugPrint("OrderEntrySP R:007-2", "Log.txt")
            OrderEntry = 0
            OUT状態 = "失敗(取引画面表示エラー)"
            GoTo OrderEntrySP_Exit
        End If

        Dim anchorNumber As Integer = 0

        Dim ButtonText As String
        ' The execution type picks which order tab is clicked: 逆指 opens the stop tab, 逆指通常 opens
        ' the stop-with-normal tab, and every other type opens the normal tab.
        If a執行 = "逆指" Then
            ButtonText = "逆指値"
        ElseIf a執行 = "逆指通常" Then
            ButtonText = "逆指値付通常"
        Else
            ButtonText = "通常"
        End If

        DebugPrint("OrderEntrySP R:008", "Log.txt")
        anchorButtonClick(IEDoc, "text", ButtonText, rtn)
        If rtn = 1 Then
            DebugPrint("OrderEntrySP R:008-1", "Log.txt")
            OrderEntry = SYS_ERROR
            OUT状態 = "失敗 (" & ButtonText & "タブがみつかりません)"
            GoTo OrderEntrySP_Exit
        End If
        IE_CompleteM(ObjIE_Rakuten, "", 10, 10)

        Threading.Thread.Sleep(m_option_sleep)

        DebugPrint("OrderEntrySP R:008-2", "Log.txt")
        Start_Tick = Environment.TickCount
        On Error Resume Next
        ' Polls until the chosen tab has been switched in. The loop ends when the anchor with the
        ' tab text no longer carries an onclick attribute, or when the first link on the page has
        ' none. Errors in the probes are ignored, and the wait is bounded by m_option_timeout.
        While True
            Dim Andfound As Integer = 0
            la = Nothing
            For Each la In IEDoc.getElementsByTagName("a")
                If la.innerText = ButtonText Then
                    Andfound = 1
                    Exit For
                End If
            Next
            If Andfound = 1 Then
                DebugPrint("OrderEntrySP R:008-3", "Log.txt")
                If InStr(la.outerHTML, "onclick") > 0 Then
                Else
                    Exit While
                End If
            End If
            If InStr(IEDoc.links(anchorNumber).outerHTML, "onclick") = 0 Then
                Exit While
            End If

            If (m_option_timeout < Environment.TickCount - Start_Tick) Then
                DebugPrint("OrderEntrySP R:008-4", "Log.txt")
                OrderEntry = SYS_ERROR
                OUT状態 = "失敗 (取引画面表示でタイムアウトが発生)"
                GoTo OrderEntrySP_Exit
            End If
            Threading.Thread.Sleep(m_option_sleep)
            Application.DoEvents()
        End While
        On Error GoTo ErrorHandler

        Threading.Thread.Sleep(m_option_sleep)
        DebugPrint("OrderEntrySP R:009", "Log.txt")
        If (a取引区分 = "現物") Then
            DebugPrint("OrderEntrySP R:009-1", "Log.txt")
            ' A cash order cannot open a short position, so a negative quantity is refused. For
            ' example, aNum = 500 is typed as "500", because Str gives " 500" and Trim removes the
            ' leading sign space.
            If aNum < 0 Then
                OrderEntry = FAIL
                OUT状態 = "失敗 (現物で売り建て指示)"
                GoTo OrderEntrySP_Exit
            End If
            HH = IEDoc.all.item("ordervalue")
            HH.value = Trim(Str(Math.Abs(aNum)))
            Threading.Thread.Sleep(m_option_sleep)
        Else
            ' A single pass over the inputs: it checks the trade-type radio that matches the sign
            ' of aNum ("3" when above zero, "1" otherwise) and the margin-term radio that matches
            ' a取引区分. It then writes the quantity and stops at the ordervalue input, so any radios
            ' placed after that input are never visited.
            For Each HH In IEDoc.getElementsByTagName("input")
                If LCase(HH.name) = "tradetype" Then
                    If (aNum > 0) And (HH.value = "3") Then
                        HH.checked = True
                        Threading.Thread.Sleep(m_option_sleep)
                    ElseIf (aNum <= 0) And (HH.value = "1") Then
                        HH.checked = True
                        Threading.Thread.Sleep(m_option_sleep)
                    End If
                ElseIf LCase(HH.name) = "mgnmaturitycd" Then
                    If ((a取引区分 = "制度") And (HH.value = "1")) Or _
                       ((a取引区分 = "無期限") And (HH.value = "2")) Or _
                       ((a取引区分 = "14日") And (HH.value = "4")) Or _
                       ((a取引区分 = "1日") And (HH.value = "5")) Then
                        ' A term radio whose parent span has the class "disabled" cannot be chosen
                        ' for this stock, so the order ends with a return of 0 instead of being
                        ' sent with the wrong term.
                        SP2 = HH.parentElement
                        If SP2.className <> "disabled" Then
                            DebugPrint("OrderEntrySP R:009-2", "Log.txt")
                            HH.click()
                            IE_CompleteM(ObjIE_Rakuten, "", 10, 10)
                            Threading.Thread.Sleep(m_option_sleep)
                        Else
                            DebugPrint("OrderEntrySP R:009-3", "Log.txt")
                            OrderEntry = 0
                            OUT状態 = "失敗 (取引区分指定エラー)"
                            GoTo OrderEntrySP_Exit
                        End If
                    End If
                ElseIf LCase(HH.name) = "ordervalue" Then
                    DebugPrint("OrderEntrySP R:009-4", "Log.txt")
                    HH.value = Trim(Str(Math.Abs(aNum)))
                    Threading.Thread.Sleep(m_option_sleep)
                    Exit For
                End If
            Next
        End If

        DebugPrint("OrderEntrySP R:010", "Log.txt")
        ' Market-type executions check the second marketOrderKbn radio and clear the price.
        ' Limit-type executions check the first radio and write aValue. The execCondCd drop-down
        ' then gets "3", "4", "6" or "7" for the listed variants, "1" for a plain order, or the
        ' expiry is set instead when an expiry is given and the term is not 1日. Str always writes
        ' "." as the decimal point, whatever the culture.
        Select Case a執行
            Case "成行", "寄成", "引成", ""
                HH = IEDoc.getElementsByName("marketOrderKbn").item(1)
                HH.checked = True
                HH = IEDoc.all.item("marketOrderprice")
                HH.value = ""
                Threading.Thread.Sleep(m_option_sleep)
                SE = IEDoc.all.item("execCondCd")
                If a執行 = "寄成" Then
                    SE.value = "3"
                ElseIf a執行 = "引成" Then
                    SE.value = "4"
                End If
            Case "指値", "寄指", "引指", "不成", "指成", "通常不成"
                HH = IEDoc.getElementsByName("marketOrderKbn").item(0)
                HH.checked = True
                HH = IEDoc.all.item("marketOrderprice")
                HH.value = Trim(Str(aValue))
                Threading.Thread.Sleep(m_option_sleep)
                SE = IEDoc.all.item("execCondCd")
                If a執行 = "寄指" Then
                    SE.value = "3"
                ElseIf a執行 = "引指" Then
                    SE.value = "4"
                ElseIf a執行 = "不成" Or a執行 = "指成" Then
                    SE.value = "6"
                ElseIf a執行 = "通常不成" Then
                    SE.value = "7"
                ElseIf (a注文期限 <> "") And (a取引区分 <> "1日") Then
                    期間指定(IEDoc, a注文期限, 2, rtn)
                Else
                    SE.value = "1"
                End If
            ' For a stop order, aValue is the trigger price and the sign of aNum picks the trigger
            ' direction. A positive a逆指値発動後指値 makes the order a limit order at that price once
            ' triggered; otherwise it becomes a market order.
            Case "逆指"
                HH = IEDoc.all.item("stopCondPrice")
                HH.value = Trim(Str(aValue))
                Threading.Thread.Sleep(m_option_sleep)
                If aNum > 0 Then
                    HH = IEDoc.getElementById("stopUp")
                    HH.checked = True
                Else
                    HH = IEDoc.getElementById("stopDown")
                    HH.checked = True
                End If
                If a逆指値発動後指値 > 0 Then
                    HH = IEDoc.getElementById("stopPriceLimit")
                    HH.checked = True
                    HH = IEDoc.all.item("stopPrice")
                    HH.value = Trim(Str(a逆指値発動後指値))
                    Threading.Thread.Sleep(m_option_sleep)
                Else
                    HH = IEDoc.getElementById("stopPriceMarket")
                    HH.checked = True
                End If

            Case "逆指通常"
                ' The normal part of the order is a limit at aValue when aValue is above zero, and
                ' a market order otherwise. The stop part uses a逆指通常逆指値 as its trigger price.
                If aValue > 0 Then
                    HH = IEDoc.getElementsByName("marketOrderKbn").item(0)
                    HH.checked = True
                    HH = IEDoc.all.item("marketOrderprice")
                    HH.value = Trim(Str(aValue))
                    Threading.Thread.Sleep(m_option_sleep)
                Else
                    HH = IEDoc.getElementsByName("marketOrderKbn").item(1)
                    HH.checked = True
                End If

                HH = IEDoc.all.item("stopCondPrice")
                HH.value = Trim(Str(a逆指通常逆指値))
                Threading.Thread.Sleep(m_option_sleep)

                ' And binds tighter than Or, so an explicit "以上" or "以下" wins, and the sign of
                ' aNum is used only when the direction is empty. With an empty direction and aNum
                ' = 0, neither direction radio is checked.
                If (a逆指通常逆指方向 = "") And (aNum > 0) Or (a逆指通常逆指方向 = "以上") Then
                    HH = IEDoc.getElementById("stopUp")
                    HH.checked = True
                ElseIf (a逆指通常逆指方向 = "") And (aNum < 0) Or (a逆指通常逆指方向 = "以下") Then
                    HH = IEDoc.getElementById("stopDown")
                    HH.checked = True
                End If
                If a逆指値発動後指値 > 0 Then
                    HH = IEDoc.getElementById("stopPriceLimit")
                    HH.checked = True
                    HH = IEDoc.all.item("stopPrice")
                    HH.value = Trim(Str(a逆指値発動後指値))
                    Threading.Thread.Sleep(m_option_sleep)
                Else
                    HH = IEDoc.getElementById("stopPriceMarket")
                    HH.checked = True
                End If

            ' Any execution type not handled above fails before anything is submitted, and Excel
            ' is brought back to the front before the message box appears.
            Case Else
                OrderEntry = 0
                OUT状態 = "失敗(不正な執行)"
                Excelを手前に設定()
                DebugMsgBox("不正な「執行」です。サポート窓口(http://www.support.example/inq/)へお問い合わせ下さい。(" & a執行 & ")", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                GoTo OrderEntrySP_Exit
        End Select

        DebugPrint("OrderEntrySP R:011", "Log.txt")
        If (a注文期限 <> "") And (a取引区分 <> "1日") Then
            ' By And/Or precedence this is true for 指値 or 逆指 regardless of aValue, and for 逆指通常
            ' only when aValue is above zero. rtn holds the result of whichever helper last set
            ' it.
            If (a執行 = "指値") Or (a執行 = "逆指") Or (a執行 = "逆指通常") And (aValue > 0) Then
                期間指定(IEDoc, a注文期限, 1, rtn)
            End If
            If rtn = 1 Then
                DebugPrint("OrderEntrySP R:011-1", "Log.txt")
                OrderEntry = 0
                OUT状態 = "失敗(期間指定エラー)"
                GoTo OrderEntrySP_Exit
            End If
        End If

        DebugPrint("OrderEntrySP R:012", "Log.txt")
        口座指定(IEDoc, a口座, rtn)
        If rtn = 1 Then
            DebugPrint("OrderEntrySP R:012-1", "Log.txt")
            OrderEntry = 0
            OUT状態 = "失敗(口座指定エラー)"
            GoTo OrderEntrySP_Exit
        End If

        DebugPrint("OrderEntrySP R:013", "Log.txt")
        ' A non-empty 返済執行 attaches a set order. Clicking doSetOrder shows the set-order fields;
        ' an empty value clicks dontDoSetOrder instead, so the form is always left in an explicit
        ' state.
        If a返済執行 <> "" Then
            HH = IEDoc.getElementById("doSetOrder")
            HH.click()

            IE_CompleteM(ObjIE_Rakuten, "", 10, 10)
            Threading.Thread.Sleep(m_option_sleep)

            ' Limit-type set orders use setPriceLimit with a返済Value as the price. The range-type
            ' (値幅) variants use profitMargin with a返済Value as the price width, and are refused for
            ' cash orders. The 寄, 引 and 不成 variants pick "3", "4" and "6" in setExecCondCd.
            If a返済執行 = "指値" Or a返済執行 = "寄指" Or a返済執行 = "引指" Or a返済執行 = "不成" Or a返済執行 = "通常不成" Then
                HH = IEDoc.getElementById("setPriceLimit")
                HH.checked = True
                HH = IEDoc.all.item("setOrderPrice")
                HH.value = Trim(Str(a返済Value))
                Threading.Thread.Sleep(m_option_sleep)

                If a返済執行 = "寄指" Then
                    SelectItem(IEDoc, "setExecCondCd", "3", rtn)
                ElseIf a返済執行 = "引指" Then
                    SelectItem(IEDoc, "setExecCondCd", "4", rtn)
                ElseIf a返済執行 = "不成" Then
                    SelectItem(IEDoc, "setExecCondCd", "6", rtn)
                ElseIf a返済執行 = "通常不成" Then
                    SelectItem(IEDoc, "setExecCondCd", "7", rtn)
                ElseIf (a注文期限 <> "") And (a取引区分 <> "1日") Then
                    期間指定(IEDoc, a注文期限, 2, rtn)
                Else
                    SelectItem(IEDoc, "setExecCondCd", "1", rtn)
                End If
                Threading.Thread.Sleep(m_option_sleep)
            ElseIf a返済執行 = "値幅" Or a返済執行 = "寄値幅" Or a返済執行 = "引値幅" Or a返済執行 = "不成値幅" Then
                If a取引区分 = "現物" Then
                    OrderEntry = 0
                    OUT状態 = "失敗(現物のときは値幅指定できません)"
                    Excelを手前に設定()
                    GoTo OrderEntrySP_Exit
                End If
                HH = IEDoc.getElementById("profitMargin")
                HH.checked = True
                Threading.Thread.Sleep(m_option_sleep)
                HH = IEDoc.all.item("profitMarginPrice")
                HH.value = Trim(Str(a返済Value))
                Threading.Thread.Sleep(m_option_sleep)

                If a返済執行 = "寄値幅" Then
                    SelectItem(IEDoc, "setExecCondCd", "3", rtn)
                ElseIf a返済執行 = "引値幅" Then
                    SelectItem(IEDoc, "setExecCondCd", "4", rtn)
                ElseIf a返済執行 = "不成値幅" Then
                    SelectItem(IEDoc, "setExecCondCd", "6", rtn)
                End If
            Else
                OrderEntry = 0
                OUT状態 = "失敗(不正なUターン執行)"
                Excelを手前に設定()
                GoTo OrderEntrySP_Exit
            End If

            ' The set order has its own expiry, skipped for the 1日 term in the same way as the
            ' main order.
            If (a返済注文期限 <> "") And (a取引区分 <> "1日") Then
                期間指定(IEDoc, a返済注文期限, 2, rtn)
                If rtn = 1 Then
                    OrderEntry = 0
                    OUT状態 = "失敗(期間指定エラー)"
                    GoTo OrderEntrySP_Exit
                End If
            End If
        Else
            HH = IEDoc.getElementById("dontDoSetOrder")
            HH.click()
            IE_CompleteM(ObjIE_Rakuten, "", 10, 10)
            Threading.Thread.Sleep(m_option_sleep)
        End If
        ' The trading PIN goes into the Password field, and the form is sent to the confirmation
        ' step through the input whose caption is the confirm-order text.
        HH = IEDoc.all.item("Password")
        HH.value = m_pin
        Threading.Thread.Sleep(m_option_sleep)

        For Each HH In IEDoc.getElementsByTagName("input")
            If HH.value = "注文内容を確認する" Then
                HH.click()
                Exit For
            End If
        Next

        DebugPrint("OrderEntrySP R:014", "Log.txt")
        R = IE_CompleteL(ObjIE_Rakuten, 確認文, 10, 10000)
        If R = 1 Then
            DebugPrint("OrderEntrySP R:014-1", "Log.txt")
            DebugMsgBox("注文内容確認でタイムアウトが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
            OrderEntry = SYS_ERROR
            OUT状態 = "注文内容確認でタイムアウト"
            GoTo OrderEntrySP_Exit
        ElseIf R = 2 Then
            DebugPrint("OrderEntrySP R:014-2", "Log.txt")
            DebugMsgBox("注文内容確認でエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
            OrderEntry = SYS_ERROR
            OUT状態 = "注文内容確認でエラー"
            GoTo OrderEntrySP_Exit
        End If
        Threading.Thread.Sleep(m_option_sleep)

        R = InStr(IEDoc.body.innerHTML, "ＤＢエラーです。")
        If (R <> 0) And (IsDBNull(R) = False) Then
            DebugPrint("OrderEntrySP R:014-3", "Log.txt")
            ' Each retry re-enters the PIN and presses the confirm button again, because the form
            ' is shown again with the error. If all five tries still show the error, the For loop
            ' leaves j at 6, which the j > 5 test below detects.
            For j = 1 To 5
                '数秒待つとＤＢエラーが回避されることがあるので、５回までリトライする
                HH = IEDoc.all.item("Password")
                HH.value = m_pin
                Threading.Thread.Sleep(m_option_sleep)
                For Each HH In IEDoc.getElementsByTagName("input")
                    If HH.value = "注文内容を確認する" Then
                        HH.click()
                        Exit For
                    End If
                Next
                IE_CompleteM(ObjIE_Rakuten, 確認文, 10, 10000)
                Threading.Thread.Sleep(m_option_sleep)
                R = InStr(IEDoc.body.innerHTML, "ＤＢエラーです。")
                If R = 0 Then
                    Exit For
                End If
            Next
            If j > 5 Then
                DebugPrint("OrderEntrySP R:014-6", "Log.txt")
                DebugMsgBox("注文内容確認でＤＢエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                OrderEntry = 0
                OUT状態 = "失敗(ＤＢエラー)"
                GoTo OrderEntrySP_Exit
            End If
        End If

        DebugPrint("OrderEntrySP R:015", "Log.txt")

        ' The acceptance phrase on the confirmation page means the order can be submitted, so
        ' control skips the error checks and goes to OrderSuccess.
        R = InStr(IEDoc.body.innerHTML, "受け付けます。")
        If (R <> 0) And (IsDBNull(R) = False) Then
            DebugPrint("OrderEntrySP R:015-1", "Log.txt")
            OrderEntry = 1
            OUT状態 = "成功"
            GoTo OrderSuccess
        End If
        OrderEntry = 0
        DebugPrint("OrderEntrySP R:015-4", "Log.txt")
        ' Only a plain market order (成行) is retried, switched to 寄成, by jumping back to the top,
        ' so at most one retry happens. Other execution types fail with a cross-trade status.
        R = InStr(IEDoc.body.innerHTML, "クロス取引になる可能性")
        If (R <> 0) And (IsDBNull(R) = False) Then
            DebugPrint("OrderEntrySP R:016-4", "Log.txt")
            If a執行 = "成行" Then
                a執行 = "寄成"
                GoTo リトライ
            End If
            OrderEntry = FAIL
            OUT状態 = "失敗(クロス取引制限)"
            GoTo OrderEntrySP_Exit
        End If

        ' Messages shown in the msgpop_id pop-up are checked before the page-text phrases. Balance
        ' shortages return SYS_ERROR when m_option_余力不足時中断 is set and FAIL otherwise, and any
        ' other pop-up text is returned as a FAIL status.
        Dim msgtext As Object = CType(IEDoc.getElementById("msgpop_id"), MSHTML.IHTMLDivElement)
        If (IsDBNull(msgtext) = False) And (IsNothing(msgtext) = False) Then
            If InStr(msgtext.innerText, "円以内で発注可能な") <> 0 Or
                InStr(msgtext.innerText, "円不足しています") <> 0 Then
                DebugPrint("OrderEntrySP R:015-2", "Log.txt")
                If (m_option_余力不足時中断) Then
                    OrderEntry = SYS_ERROR
                Else
                    OrderEntry = FAIL
                End If
                OUT状態 = "失敗(余力不足)"
                GoTo OrderEntrySP_Exit
            End If

            If InStr(msgtext.innerText, "刻みが正しくありません") <> 0 Then
                DebugPrint("OrderEntrySP R:015-2-2", "Log.txt")
                OrderEntry = FAIL
                OUT状態 = "失敗(指定した指値の刻みが不正)"
                GoTo OrderEntrySP_Exit
            End If

            If InStr(msgtext.innerText, "信用新規建余力が") <> 0 Or
                InStr(msgtext.innerText, "円必要です") <> 0 Then
                DebugPrint("OrderEntrySP R:015-2-3", "Log.txt")
                If (m_option_余力不足時中断) Then
                    OrderEntry = SYS_ERROR
                Else
                    OrderEntry = FAIL
                End If
                OUT状態 = "失敗(余力不足)"
                GoTo OrderEntrySP_Exit
            End If

            DebugPrint("OrderEntrySP R:015-3", "Log.txt")
            OrderEntry = FAIL
            OUT状態 = "失敗(" & msgtext.innerText & ")"
            GoTo OrderEntrySP_Exit
        End If

        DebugPrint("OrderEntrySP R:016", "Log.txt")
        ' The remaining body-text checks run in order and the first phrase found decides the
        ' result. Each maps to FAIL, 0 or SYS_ERROR as written; for example, a wrong PIN returns
        ' SYS_ERROR, and the balance phrases follow the same m_option_余力不足時中断 rule.
        R = InStr(IEDoc.body.innerHTML, "値幅制限を越えています")
        If (R <> 0) And (IsDBNull(R) = False) Then
            DebugPrint("OrderEntrySP R:016-1", "Log.txt")
            OrderEntry = FAIL
            OUT状態 = "失敗(値幅制限エラー)"
            GoTo OrderEntrySP_Exit
        End If
        R = InStr(IEDoc.body.innerHTML, "信用新規売建は行えません")
        If (R <> 0) And (IsDBNull(R) = False) Then
            DebugPrint("OrderEntrySP R:016-2", "Log.txt")
            OrderEntry = FAIL
            OUT状態 = "失敗(売建不可)"
            GoTo OrderEntrySP_Exit
        End If
        R = InStr(IEDoc.body.innerHTML, "注文数量が発注時の売建可能数量を超えています")
        If (R <> 0) And (IsDBNull(R) = False) Then
            DebugPrint("OrderEntrySP R:016-3", "Log.txt")
            OrderEntry = FAIL
            OUT状態 = "失敗(売建不可)"
            GoTo OrderEntrySP_Exit
        End If
        R = InStr(IEDoc.body.innerHTML, "円不足しています(手数料は含まれておりません")
        If (R <> 0) And (IsDBNull(R) = False) Then
            DebugPrint("OrderEntrySP R:016-4", "Log.txt")
            If (m_option_余力不足時中断) Then
                OrderEntry = SYS_ERROR
            Else
                OrderEntry = FAIL
            End If
            OUT状態 = "失敗(余力不足)"
            GoTo OrderEntrySP_Exit
        End If
        R = InStr(IEDoc.body.innerHTML, "受入保証金が30万円下回っているため、新規建てできません")
        If (R <> 0) And (IsDBNull(R) = False) Then
            DebugPrint("OrderEntrySP R:016-5", "Log.txt")
            If (m_option_余力不足時中断) Then
                OrderEntry = SYS_ERROR
            Else
                OrderEntry = FAIL
            End If
            OUT状態 = "失敗(余力不足)"
            GoTo OrderEntrySP_Exit
        End If
        R = InStr(IEDoc.body.innerHTML, "信用区分（弁済期限）が選択されていません")
        If (R <> 0) And (IsDBNull(R) = False) Then
            DebugPrint("OrderEntrySP R:016-6", "Log.txt")
            OrderEntry = FAIL
            OUT状態 = "失敗(指定できない信用区分)"
            GoTo OrderEntrySP_Exit
        End If
        R = InStr(IEDoc.body.innerHTML, "暗証番号が間違っています。再入力してください。")
        If (R <> 0) And (IsDBNull(R) = False) Then
            DebugPrint("OrderEntrySP R:016-7", "Log.txt")
            OrderEntry = SYS_ERROR
            OUT状態 = "失敗(暗証番号エラー)"
            GoTo OrderEntrySP_Exit
        End If

        R = InStr(IEDoc.body.innerHTML, "数量は、売買単位で割りきれる数値を入力してください。")
        If (R <> 0) And (IsDBNull(R) = False) Then
            DebugPrint("OrderEntrySP R:016-8", "Log.txt")
            OrderEntry = FAIL
            OUT状態 = "失敗(売買単位不正)"
            GoTo OrderEntrySP_Exit
        End If

        R = InStr(IEDoc.body.innerHTML, "値幅制限値以内で指定してください。")
        If (R <> 0) And (IsDBNull(R) = False) Then
            DebugPrint("OrderEntrySP R:016-9", "Log.txt")
            OrderEntry = FAIL
            OUT状態 = "失敗(値幅制限エラー)"
            GoTo OrderEntrySP_Exit
        End If
        R = InStr(IEDoc.body.innerHTML, "価格の刻みが正しくありません。")
        If (R <> 0) And (IsDBNull(R) = False) Then
            DebugPrint("OrderEntrySP R:016-10", "Log.txt")
            OrderEntry = FAIL
            OUT状態 = "失敗(呼値エラー)"
            GoTo OrderEntrySP_Exit
        End If
        R = InStr(IEDoc.body.innerHTML, "お客様の信用余力が不足しております。")
        If (R <> 0) And (IsDBNull(R) = False) Then
            DebugPrint("OrderEntrySP R:016-11", "Log.txt")
            If (m_option_余力不足時中断) Then
                OrderEntry = SYS_ERROR
            Else
                OrderEntry = FAIL
            End If
            OUT状態 = "失敗(信用余力不足)"
            GoTo OrderEntrySP_Exit
        End If
        R = InStr(IEDoc.body.innerHTML, "お客様の信用新規建余力が不足して")
        If (R <> 0) And (IsDBNull(R) = False) Then
            DebugPrint("OrderEntrySP R:016-12", "Log.txt")
            If (m_option_余力不足時中断) Then
                OrderEntry = SYS_ERROR
            Else
                OrderEntry = FAIL
            End If
            OUT状態 = "失敗(信用余力不足)"
            GoTo OrderEntrySP_Exit
        End If
        R = InStr(IEDoc.body.innerHTML, "の購買余力が不足しています。")
        If (R <> 0) And (IsDBNull(R) = False) Then
            DebugPrint("OrderEntrySP R:016-13", "Log.txt")
            If (m_option_余力不足時中断) Then
                OrderEntry = SYS_ERROR
            Else
                OrderEntry = FAIL
            End If
            OUT状態 = "失敗(購買余力不足)"
            GoTo OrderEntrySP_Exit
        End If
        R = InStr(IEDoc.body.innerHTML, "新規買建停止銘柄のため、信用新規買建は行えません")
        If (R <> 0) Then
            DebugPrint("OrderEntrySP R:016-14", "Log.txt")
            OrderEntry = 0
            OUT状態 = "失敗(信用新規買建禁止)"
            GoTo OrderEntrySP_Exit
        End If
        R = InStr(IEDoc.body.innerHTML, "非貸借銘柄のため、ご指定の銘柄の売建は行えません")
        If (R <> 0) Then
            DebugPrint("OrderEntrySP R:016-15", "Log.txt")
            OrderEntry = 0
            OUT状態 = "失敗(信用新規売建禁止)"
            GoTo OrderEntrySP_Exit
        End If
        R = InStr(IEDoc.body.innerHTML, "この銘柄のお取引は制限されています")
        If (R <> 0) And (IsDBNull(R) = False) Then
            DebugPrint("OrderEntrySP R:016-16", "Log.txt")
            OrderEntry = 0
            OUT状態 = "失敗(信用制限)"
            GoTo OrderEntrySP_Exit
        End If
        R = InStr(IEDoc.body.innerHTML, "寄付後に執行条件寄付す")
        If (R <> 0) And (IsDBNull(R) = False) Then
            DebugPrint("OrderEntrySP R:016-17", "Log.txt")
            OrderEntry = 0
            OUT状態 = "失敗(寄付後に寄付注文)"""
            GoTo OrderEntrySP_Exit
        End If
        R = InStr(IEDoc.body.innerHTML, "セット注文を受付できません")
        If (R <> 0) And (IsDBNull(R) = False) Then
            DebugPrint("OrderEntrySP R:016-18", "Log.txt")
            OrderEntry = FAIL
            OUT状態 = "失敗(セット注文できない条件)"
            GoTo OrderEntrySP_Exit
        End If
        ' If no known phrase matched, a non-empty err_msg text becomes the status; otherwise a
        ' generic order-condition error is reported. OrderEntry was already set to 0 before the
        ' pop-up checks.
        If IEDoc.getElementById("err_msg") IsNot Nothing Then
            DebugPrint("OrderEntrySP R:016-19", "Log.txt")
            mess = IEDoc.getElementById("err_msg").innerText()
            If mess <> "" Then
                OUT状態 = "失敗(" & mess & ")"
                GoTo OrderEntrySP_Exit
            End If
        End If
        OUT状態 = "失敗(発注条件指定エラー)"

        GoTo OrderEntrySP_Exit

OrderSuccess:

        DebugPrint("OrderEntrySP R:017", "Log.txt")
        ' Test mode stops before the final submit: it reports success, returns to the top page
        ' through the logo anchor, and exits with 1, so order_confirm still runs.
        If m_option_Testmode = True Then
            DebugPrint("OrderEntrySP R:017-1", "Log.txt")
            OrderEntry = 1
            OUT状態 = "テスト成功"
            anchorButtonClick(IEDoc, "alt", "楽天証券", rtn)
            IE_CompleteM(ObjIE_Rakuten, "", 10, 10)
            GoTo OrderEntrySP_Exit
        End If

        ' The real order is sent by clicking the input with id "sbm" on the confirmation page. The
        ' completion page must then contain the received-order phrase to count as success.
        For Each HH In IEDoc.getElementsByTagName("input")
            If HH.id = "sbm" Then
                HH.click()
                Exit For
            End If
        Next
        R = IE_CompleteL(ObjIE_Rakuten, 確認文, 10, 10000)
        If R = 1 Then
            DebugPrint("OrderEntrySP R:017-2", "Log.txt")
            DebugMsgBox("注文処理でタイムアウトが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
            OrderEntry = SYS_ERROR
            OUT状態 = "注文処理でタイムアウト"
            GoTo OrderEntrySP_Exit
        ElseIf R = 2 Then
            DebugPrint("OrderEntrySP R:017-3", "Log.txt")
            DebugMsgBox("注文処理でエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
            OrderEntry = SYS_ERROR
            OUT状態 = "注文処理でエラー"
            GoTo OrderEntrySP_Exit
        End If
        Threading.Thread.Sleep(m_option_sleep)

        DebugPrint("OrderEntrySP R:018", "Log.txt")
        R = InStr(IEDoc.body.innerHTML, "注文を受け付けました")
        If (R <> 0) And (IsDBNull(R) = False) Then
            DebugPrint("OrderEntrySP R:018-1", "Log.txt")
            GoTo OrderEntrySP_Success
        End If
        ' With no received-order phrase, a non-empty err_msg gives the status and the call returns
        ' 0.
        If IEDoc.getElementById("err_msg") IsNot Nothing AndAlso IEDoc.getElementById("err_msg").innerText() <> "" Then
            DebugPrint("OrderEntrySP R:018-2", "Log.txt")
            OrderEntry = 0
            mess = IEDoc.getElementById("err_msg").innerText()
            If mess <> "" Then
                OUT状態 = "失敗(" & mess & ")"
            End If
        Else
            DebugPrint("OrderEntrySP R:018-3", "Log.txt")
            OrderEntry = 0
            ' With no result text and no err_msg text, the outcome is unknown. The status warns that
            ' the order may already have been accepted.
            OUT状態 = "失敗(0005) ※注文が成功している可能性もあります"
        End If

        GoTo OrderEntrySP_Exit

OrderEntrySP_Success:

        DebugPrint("OrderEntrySP R:028", "Log.txt")
        OrderEntry = 1
        OUT状態 = "成功"

OrderEntrySP_Exit:
        DebugPrint("OrderEntrySP R:019", "Log.txt")
        Threading.Thread.Sleep(m_option_sleep)
        ' Every exit through this label copies OrderEntry into the return value. order_confirm
        ' runs only when the result is 1.
        OrderEntrySP = OrderEntry

        If OrderEntry = 1 Then
            order_confirm()
        End If

        On Error GoTo 0
        Exit Function

ErrorHandler:
        ' Any runtime error after the probing phase lands here. The call returns SYS_ERROR, and
        ' the error is reported together with the status reached so far in OUT状態.
        OrderEntry = SYS_ERROR
        OrderEntrySP = OrderEntry
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, last_message(), Err.Description, OUT状態)
        DebugPrint("OrderEntrySP R:020", "Log.txt")
        On Error GoTo 0
        Exit Function

    End Function
End Class
