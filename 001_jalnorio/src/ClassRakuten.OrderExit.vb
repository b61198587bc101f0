' Places a closing order on a brokerage web site, either selling held shares or repaying a margin
' position, by driving an Internet Explorer window through MSHTML. It checks or restores the
' login, navigates to the holdings list (cash) or the position search (margin), and selects the
' stock. It then fills quantity, price, execution condition, stop settings, expiry and PIN,
' confirms, and finally submits. Every page change is followed by IE_CompleteL or IE_CompleteM and
' m_option_sleep pauses, and the class shares session_id, m_pin, ErrCd and the browser object with
' its other members. Option Compare Text makes every "=" string test and default InStr in this
' file case-insensitive.
Option Compare Text
Imports System.Reflection
Imports System.Windows.Forms
Partial Public Class ClassRakuten
    Inherits ClassBase

#Region "スペシャルオーダー(返済)"
    ''' <summary>
    ''' Returns 1 on success, 0 for an ambiguous or soft failure, -1 when the order or its inputs
    ''' are rejected, and -2 for login, page display or runtime failures; OUT状態 receives the
    ''' matching status text. The sign of aNum selects the position side and the default stop
    ''' direction, and its absolute value is the quantity.
    ''' </summary>
    Public Function OrderExitSP(ByVal aCode As String, ByVal aMarket As String, ByVal aNum As Integer, ByVal a執行 As String, ByVal aValue As Double, ByVal a取引区分 As String, _
                          ByVal a逆指値発動後指値 As Double, ByVal a逆指通常逆指値 As Double, ByVal a逆指通常逆指方向 As String, ByVal a注文期限 As String, ByRef OUT状態 As String) As Integer

        ' Any runtime error not covered by a local Resume Next jumps to Err_Renamed, which forces
        ' -2 and logs the error text.
        On Error GoTo Err_Renamed
        DebugPrint(Me.GetType().FullName, "Log.txt")
        ' f発注済 records that an earlier pass of the outer loop has already submitted part of a
        ' margin repayment, so that failure texts at L4 are rewritten as partial failures.
        Dim lngReturn As Integer, f発注済 As Object, i As Integer, lngCounter As Integer
        f発注済 = False

        ' The outer loop normally runs once. It repeats only when the margin rows on the repayment
        ' page held less than the requested quantity, with aNum reduced to the remainder each
        ' time.
        Do

            ErrCd = 0
            ' The return value is reset to 0 at the start of each pass, so an early Exit Do
            ' without an explicit code still reports 0.
            lngReturn = 0 : OrderExitSP = lngReturn

            ' The "R:" tags written to Log.txt mark how far the flow got before it stopped.
            DebugPrint("OrderExitSP R:000", "Log.txt")
            ' The session probe tolerates a dead or detached browser object. Any failure inside it
            ' falls through, and the cases below discard the browser so that a fresh login
            ' follows.
            On Error Resume Next

            Dim objHTML As MSHTML.HTMLDocument
            objHTML = ObjIE_Rakuten.Document

            ' If the current page is not on the broker's domain, the session is treated as lost
            ' and the browser is closed.
            If InStr(objHTML.url, "rakuten-sec", CompareMethod.Text) = 0 Then
                DebugPrint("OrderExitSP R:000-1", "Log.txt")
                ObjIE_Rakuten.Quit()
                ObjIE_Rakuten = Nothing
            Else
                SetForegroundWindow(ObjIE_Rakuten.HWND)
                ' SendWait blocks until each Enter keystroke has been processed, and DoEvents lets
                ' this application's message queue run between the ten presses.
                For lngCounter = 1 To 10
                    SendKeys.SendWait("{ENTER}")
                    Application.DoEvents()
                Next
                ' anchorButtonClick reports a missing element by setting i to 1. If the home link
                ' cannot be clicked, or the customer-code text does not appear afterwards, the
                ' browser is discarded.
                anchorButtonClick(objHTML, "alt", "楽天証券", i)
                If i = 1 Then
                    DebugPrint("OrderExitSP R:000-2", "Log.txt")
                    ObjIE_Rakuten.Quit()
                    ObjIE_Rakuten = Nothing
                Else
                    If IE_CompleteM(ObjIE_Rakuten, "部店-お客様コード", 10, 10000) <> 0 Then
                        DebugPrint("OrderExitSP R:000-3", "Log.txt")
                        ObjIE_Rakuten.Quit()
                        ObjIE_Rakuten = Nothing
                    End If
                End If
            End If
            ' Restores normal error trapping after the tolerant probe section.
            On Error GoTo 0
            On Error GoTo Err_Renamed

            ' A discarded browser forces Logout followed by Login. Login reports its reason
            ' through ErrCd, and each known code becomes a status text while the result is always
            ' -2. An ErrCd value not listed leaves OUT状態 as the caller passed it.
            If ObjIE_Rakuten Is Nothing Or IsDBNull(ObjIE_Rakuten) Then
                Logout()
                If Login() = False Then
                    If ErrCd = 1 Then
                        DebugPrint("OrderExitSP R:000-4", "Log.txt")
                        OUT状態 = "ログイン失敗(IE TimeOut)"
                    ElseIf ErrCd = 2 Then
                        DebugPrint("OrderExitSP R:000-5", "Log.txt")
                        OUT状態 = "ログイン失敗(画面表示エラー)"
                    ElseIf ErrCd = 3 Then
                        DebugPrint("OrderExitSP R:000-6", "Log.txt")
                        OUT状態 = "ログイン失敗(ID/PW不正)"
                    ElseIf ErrCd = 4 Then
                        DebugPrint("OrderExitSP R:000-7", "Log.txt")
                        OUT状態 = "ログイン失敗(サービス停止中)"
                    ElseIf ErrCd = 5 Then
                        DebugPrint("OrderExitSP R:001-8", "Log.txt")
                        OUT状態 = "ログイン失敗(自動ログアウト設定に失敗)"
                    ElseIf ErrCd = 9 Then
                        DebugPrint("OrderExitSP R:000-9", "Log.txt")
                        OUT状態 = "ログイン失敗(システムエラー)"
                    End If
                    lngReturn = -2
                    Exit Do
                End If
            End If

            OUT状態 = "処理中"
            ' The document is read again because Login may have replaced the browser instance.
            objHTML = ObjIE_Rakuten.Document

            Dim strMarket As String, strTmp As String, lngTmp As Integer, strTmp2 As String
            Dim objSelect As MSHTML.HTMLSelectElement, objInfo As MSHTML.HTMLInputElement
            Dim objAnchor As MSHTML.HTMLAnchorElement, objTR As MSHTML.HTMLTableRow, objTd As MSHTML.HTMLTableCell
            Dim strTmp3 As String
            Dim lngReturn2 As Integer, lngCnt As Integer, lngLen As Integer
            Dim lngStock As Integer, idx As Integer

            DebugPrint("OrderExitSP R:001", "Log.txt")

            'マーケットコードの変換
            aMarket = ConvMarketCode(aMarket)

            '市場
            If aMarket = "t" Or aMarket = "q" Or LCase(aMarket) = "chi-x" Or LCase(aMarket) = "jnx" Then
                ' t, q, chi-x and jnx all map to market option "1" and n to "3". An empty market
                ' gives "0", which later skips market selection entirely, and any other value
                ' fails with -1 before any navigation happens.
                strMarket = "1"
            ElseIf aMarket = "n" Then
                strMarket = "3"
            ElseIf aMarket = "" Then
                strMarket = "0"
            Else
                lngReturn = -1
                Excelを手前に設定()
                OUT状態 = "失敗(取引市場が不正です)"
                Exit Do
            End If

            '取引区分
            a取引区分 = Conv取引区分(a取引区分)

            '執行条件
            a執行 = Conv執行条件(a執行, True)

            If aValue = 0 Or IsDBNull(aValue) Then aValue = 0

            DebugPrint("OrderExitSP R:001-1", "Log.txt")

            '国内株式をクリック 
            Start_Tick = System.Environment.TickCount
            ' Opens the domestic equity menu by its visible link text. Only an IE_CompleteL result
            ' above 1 aborts here; a result of 1, which means timeout in the checks below, is
            ' tolerated.
            For Each objAnchor In objHTML.getElementsByTagName("a")
                If objAnchor.innerText = "国内株式" Then
                    objAnchor.click()
                    Exit For
                End If
            Next

            If IE_CompleteL(ObjIE_Rakuten, 確認文, 10, 10000) > 1 Then
                DebugPrint("OrderExitSP R:001-2", "Log.txt")
                lngReturn = -2
                OUT状態 = "失敗 (取引画面が表示で来きません)"
                Exit Do
            End If

            Application.DoEvents()

            idx = 0


            ' Cash holdings path: the holdings list URL is built from session_id, and Navigate
            ' flag 4 (navNoReadFromCache) forces a fresh copy of the page.
            If a取引区分 = "現物" Then
                DebugPrint("OrderExitSP R:003", "Log.txt")
                strTmp3 = "https://member.rakuten-sec.co.jp/app/ord_jp_stk_possess_lst.do;BV_SessionID=" & session_id & "?eventType=init&gmn=J&smn=05&lmn=01&fmn=03"
                ObjIE_Rakuten.Navigate(strTmp3, 4)
                lngReturn2 = IE_CompleteL(ObjIE_Rakuten, 確認文, 10, 10000)
                ' IE_CompleteL returns 1 for timeout and 2 for a page error. Both abort with -2
                ' after a topmost message box (&H40000 is the MsgBoxStyle for system-modal,
                ' topmost boxes).
                If lngReturn2 = 1 Then
                    DebugPrint("OrderExitSP R:003-1", "Log.txt")
                    DebugMsgBox("売り注文画面表示でタイムアウトが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    OUT状態 = "売り注文画面表示でタイムアウト"
                    lngReturn = -2
                    Exit Do
                ElseIf lngReturn2 = 2 Then
                    DebugPrint("OrderExitSP R:003-2", "Log.txt")
                    DebugMsgBox("売り注文画面表示でエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    OUT状態 = "売り注文画面表示エラー"
                    lngReturn = -2
                    Exit Do
                End If
                System.Threading.Thread.Sleep(m_option_sleep)

                lngCnt = 0
                objAnchor = Nothing
                ' Searches for a new-order link whose href contains this stock code. lngCnt
                ' records the hit because objAnchor is left pointing at the matched element when
                ' the loop exits early.
                For Each objAnchor In objHTML.getElementsByTagName("a")
                    If InStr(objAnchor.href, "/app/ord_jp_stk_new.do", CompareMethod.Text) > 0 Then
                        If InStr(objAnchor.href, "dscrCd=" & aCode, CompareMethod.Text) > 0 Then
                            lngCnt = 1
                            Exit For
                        End If
                    End If
                Next

                ' No sell link for the code means there is nothing to sell, which gives -1.
                If lngCnt = 0 Then
                    DebugPrint("OrderExitSP R:004", "Log.txt")
                    lngReturn = -1
                    OUT状態 = "失敗（売却可能銘柄無し)"
                    Exit Do
                Else
                    DebugPrint("OrderExitSP R:005", "Log.txt")
                    objAnchor.click()
                    lngReturn2 = IE_CompleteL(ObjIE_Rakuten, 確認文, 10, 10000)
                    If lngReturn2 = 1 Then
                        DebugPrint("OrderExitSP R:005-1", "Log.txt")
                        DebugMsgBox("売却画面表示でタイムアウトが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                        OUT状態 = "売却画面表示でタイムアウト"
                        lngReturn = -2
                        Exit Do
                    ElseIf lngReturn2 = 2 Then
                        DebugPrint("OrderExitSP R:005-2", "Log.txt")
                        DebugMsgBox("売却画面表示でエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                        OUT状態 = "売却画面表示エラー"
                        lngReturn = -2
                        Exit Do
                    End If

                    System.Threading.Thread.Sleep(m_option_sleep)

                    ' The market select is set only if its option markup contains the wanted
                    ' value, in quoted or unquoted form. For example, strMarket "1" matches
                    ' value="1" or value=1; a missing option fails with -1.
                    If aMarket <> "" Then
                        strTmp2 = "value=""" & strMarket & """"
                        strTmp3 = "value=" & strMarket
                        strTmp = objHTML.getElementById("selMarketCd").innerHTML
                        If InStr(strTmp, strTmp2, CompareMethod.Text) > 1 Or InStr(strTmp, strTmp3, CompareMethod.Text) > 1 Then
                            objSelect = objHTML.getElementById("selMarketCd")
                            objSelect.value = strMarket
                        Else
                            DebugPrint("OrderExitSP R:005-3", "Log.txt")
                            lngReturn = -1
                            OUT状態 = "失敗(市場指定エラー)"
                            Exit Do
                        End If
                    End If
                End If
            Else    '信用
                ' Margin path: opens the position list, waits for the code input box (WaitInputTag
                ' returns 1 on failure), types the code and then narrows the search by margin
                ' type.
                DebugPrint("OrderExitSP R:006", "Log.txt")
                strTmp3 = "https://member.rakuten-sec.co.jp/app/ord_jp_mgn_position.do;BV_SessionID=" & session_id & "?eventType=init&gmn=J&smn=05&lmn=01&fmn=02"
                ObjIE_Rakuten.Navigate(strTmp3, 4)

                lngReturn2 = IE_CompleteL(ObjIE_Rakuten, 確認文, 10, 10000)
                If lngReturn2 = 1 Then
                    DebugPrint("OrderExitSP R:006-1", "Log.txt")
                    DebugMsgBox("返済注文画面表示でタイムアウトが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    OUT状態 = "返済注文画面表示でタイムアウト"
                    lngReturn = -2
                    Exit Do
                ElseIf lngReturn2 = 2 Then
                    DebugPrint("OrderExitSP R:006-2", "Log.txt")
                    DebugMsgBox("返済注文画面表示でエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    OUT状態 = "返済注文画面表示エラー"
                    lngReturn = -2
                    Exit Do
                End If
                System.Threading.Thread.Sleep(m_option_sleep)

                lngReturn2 = WaitInputTag(objHTML, "name=textDscrCdNm")
                If lngReturn2 = 1 Then
                    DebugPrint("OrderExitSP R:006-3", "Log.txt")
                    DebugMsgBox("返済注文画面表示でシステムエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    OUT状態 = "返済注文画面表示システムエラー"
                    lngReturn = -2
                    Exit Do
                End If
                System.Threading.Thread.Sleep(m_option_sleep)

                DebugPrint("OrderExitSP R:007", "Log.txt")
                objInfo = objHTML.all.item("textDscrCdNm")
                objInfo.value = aCode
                System.Threading.Thread.Sleep(m_option_sleep)


                DebugPrint("OrderExitSP R:009", "Log.txt")
                ' 制度 selects margin type "0", while 無期限, 14日 and 1日 select maturity "3", "4" and
                ' "5". Any other value, after Conv取引区分, fails with -1.
                If a取引区分 = "制度" Then
                    objSelect = objHTML.all.item("cmbMarginType")
                    objSelect.value = "0"
                ElseIf a取引区分 = "無期限" Then
                    objSelect = objHTML.all.item("cmbMaturity")
                    objSelect.value = "3"
                ElseIf a取引区分 = "14日" Then
                    objSelect = objHTML.all.item("cmbMaturity")
                    objSelect.value = "4"
                ElseIf a取引区分 = "1日" Then
                    objSelect = objHTML.all.item("cmbMaturity")
                    objSelect.value = "5"
                Else
                    DebugPrint("OrderExitSP R:009-1", "Log.txt")
                    lngReturn = -1
                    OUT状態 = "失敗(取引区分エラー)"
                    Exit Do
                End If

                ' A negative aNum selects position kind "3" and zero or positive selects "1", so
                ' the sign of the quantity picks which side of the position is searched.
                If aNum < 0 Then
                    objSelect = objHTML.all.item("cmbPositionKbn")
                    objSelect.value = "3"
                Else
                    objSelect = objHTML.all.item("cmbPositionKbn")
                    objSelect.value = "1"
                End If

                DebugPrint("OrderExitSP R:010", "Log.txt")
                ' The search button is found by its image file name. GoTo L4 leaves both the For
                ' Each and the Do on failure.
                For Each objInfo In objHTML.getElementsByTagName("input")
                    If InStr(objInfo.src, "btn-search.gif", CompareMethod.Text) > 0 Then
                        objInfo.click()
                        lngReturn2 = IE_CompleteL(ObjIE_Rakuten, 確認文, 10, 10000)
                        If lngReturn2 = 1 Then
                            DebugPrint("OrderExitSP R:0010-1", "Log.txt")
                            DebugMsgBox("信用返済銘柄検索でタイムアウトが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                            OUT状態 = "信用返済銘柄検索でタイムアウト"
                            lngReturn = -2
                            GoTo L4
                        ElseIf lngReturn2 = 2 Then
                            DebugPrint("OrderExitSP R:0010-2", "Log.txt")
                            DebugMsgBox("信用返済銘柄検索でエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                            OUT状態 = "銘柄検索エラー"
                            lngReturn = -2
                            GoTo L4
                        End If
                        System.Threading.Thread.Sleep(m_option_sleep)
                        Exit For
                    End If
                Next

                ' The "no matching information" text ends the call with 0 rather than -1.
                lngTmp = InStr(objHTML.body.innerHTML, "該当する情報はありません。")
                If lngTmp <> 0 Then
                    DebugPrint("OrderExitSP R:010-3", "Log.txt")
                    lngReturn = 0
                    OUT状態 = "失敗(銘柄指定エラー)"
                    Exit Do
                Else
                    ' After a second wait, the repayment button image must be present. If it is
                    ' missing, nothing is repayable (for example, it is already ordered) and the
                    ' result is -1; otherwise the first anchor that wraps the image is clicked.
                    lngReturn2 = IE_CompleteL(ObjIE_Rakuten, 確認文, 10, 10000)
                    If InStr(objHTML.body.innerHTML, "/member/images/btn-repayment-02.gif") = 0 Then
                        lngReturn = -1
                        OUT状態 = "失敗(返済注文済等で返済NG)"
                        Exit Do
                    Else
                        For Each objAnchor In objHTML.getElementsByTagName("a")
                            If InStr(objAnchor.innerHTML, "/member/images/btn-repayment-02.gif") > 0 Then
                                objAnchor.click()
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If

            ' Both paths meet here, waiting for the order entry page that the chosen link or
            ' button opened.
            lngReturn2 = IE_CompleteL(ObjIE_Rakuten, 確認文, 10, 10000)
            If lngReturn2 = 1 Then
                DebugPrint("OrderExitSP R:010-4", "Log.txt")
                DebugMsgBox("返済画面表示でタイムアウトが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                OUT状態 = "返済画面表示でタイムアウト"
                lngReturn = -2
                Exit Do
            ElseIf lngReturn2 = 2 Then
                DebugPrint("OrderExitSP R:010-5", "Log.txt")
                DebugMsgBox("返済画面表示でエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                OUT状態 = "返済画面表示エラー"
                lngReturn = -2
                Exit Do
            End If
            System.Threading.Thread.Sleep(m_option_sleep)

            DebugPrint("OrderExitSP R:011", "Log.txt")
            ' The "service unavailable" text is treated as outside trading hours, which gives -2.
            lngTmp = InStr(objHTML.body.innerHTML, "に関するサービスが利用できません。")
            If lngTmp <> 0 And IsDBNull(lngTmp) = False Then
                DebugPrint("OrderExitSP R:011-1", "Log.txt")
                lngReturn = -2
                OUT状態 = "失敗(受付時間外)"
                Exit Do
            End If

            ' The order/acceptance heading confirms that the entry form is really shown before any
            ' fields are written.
            lngTmp = InStr(objHTML.body.innerHTML, "注文 / 受付")
            If lngTmp = 0 Then
                DebugPrint("OrderExitSP R:011-2", "Log.txt")
                lngReturn = -1
                OUT状態 = "失敗(注文/受付エラー)"
                Exit Do
            End If
            idx = 0

            ' The execution condition picks the tab: 逆指 opens the stop tab, 逆指通常 opens the
            ' stop-with-normal tab, and every other condition opens the normal tab.
            If a執行 = "逆指" Then
                strTmp = "逆指値"
            ElseIf a執行 = "逆指通常" Then
                strTmp = "逆指値付通常"
            Else
                strTmp = "通常"
            End If

            DebugPrint("OrderExitSP R:012", "Log.txt")
            anchorButtonClick(objHTML, "text", strTmp, i)
            If i = 1 Then
                DebugPrint("OrderExitSP R:012-1", "Log.txt")
                lngReturn = -2
                OUT状態 = "失敗 (" & strTmp & "タブがみつかりません)"
                Exit Do
            Else

                IE_CompleteM(ObjIE_Rakuten, "", 10, 10)
                System.Threading.Thread.Sleep(m_option_sleep)

                ' Polls until the tab is active. The loop exits when the tab's own anchor or the
                ' first link on the page has no onclick attribute; otherwise it sleeps and retries
                ' until m_option_timeout milliseconds have passed since Start_Tick. Resume Next
                ' keeps elements that are not yet loaded from raising errors.
                Start_Tick = System.Environment.TickCount
                On Error Resume Next
                Do
                    lngCnt = 0
                    objAnchor = Nothing
                    For Each objAnchor In objHTML.getElementsByTagName("a")
                        If objAnchor.innerText = strTmp Then
                            lngCnt = 1
                            Exit For
                        End If
                    Next
                    If lngCnt = 1 Then
                        lngTmp = InStr(objAnchor.outerHTML, "onclick", CompareMethod.Text)
                        If lngTmp > 0 Then
                            DebugPrint("OrderExitSP R:012-2", "Log.txt")
                        Else
                            Exit Do
                        End If
                    End If

                    lngTmp = InStr(objHTML.links(idx).outerHTML, "onclick")
                    If lngTmp = 0 Then
                        Exit Do
                    Else
                        If m_option_timeout < (System.Environment.TickCount - Start_Tick) Then
                            DebugPrint("OrderExitSP R:012-3", "Log.txt")
                            lngReturn = -2
                            OUT状態 = "失敗 (取引画面表示でタイムアウトが発生)"
                            GoTo L4
                        End If
                        System.Threading.Thread.Sleep(m_option_sleep)
                        Application.DoEvents()
                    End If
                Loop
                On Error GoTo Err_Renamed
            End If

            System.Threading.Thread.Sleep(m_option_sleep)

            DebugPrint("OrderExitSP R:011", "Log.txt")

            If a取引区分 = "現物" Then
                objInfo = objHTML.all.item("ordervalue")
                ' Str puts a leading space before positive numbers and Trim removes it, so 500 is
                ' written as "500".
                objInfo.value = Trim(Str(Math.Abs(aNum)))
                System.Threading.Thread.Sleep(m_option_sleep)
            Else
                ' Margin quantity is spread across the repayValue rows in page order, each capped
                ' by that row's available quantity. The row is five ancestors above the input, and
                ' its second cell holds the quantity with commas removed ("1,200" becomes 1200).
                lngStock = Math.Abs(aNum)
                For Each objInfo In objHTML.getElementsByTagName("Input")
                    If InStr(objInfo.name, "repayValue0") > 0 Then
                        objTR = objInfo.parentElement.parentElement.parentElement.parentElement.parentElement
                        objTd = objTR.getElementsByTagName("td").item(1)
                        lngLen = CInt(Val(Replace(objTd.innerText, ",", "")))
                        ' For example, aNum -500 with rows of 300 and 400 fills 300 then 200,
                        ' leaving lngStock at 0. With only a 300 row, lngStock ends at 200, which
                        ' triggers a second pass at the bottom of the outer loop.
                        If lngStock <= lngLen Then
                            objInfo.value = CStr(lngStock)
                            System.Threading.Thread.Sleep(m_option_sleep)
                            lngStock = 0
                            Exit For
                        Else
                            objInfo.value = CStr(lngLen)
                            System.Threading.Thread.Sleep(m_option_sleep)
                            lngStock = lngStock - lngLen
                        End If
                    End If
                Next
            End If

            ' The inner loop refills the price section and reconfirms. It repeats only when the
            ' cross-trade warning turns 成行 into 寄成.
            Do
                Select Case a執行
                    ' Market orders check the second marketOrderKbn radio and clear the price.
                    ' execCondCd is set to "3" for 寄成 and "4" for 引成; plain 成行 or an empty
                    ' condition leaves the page default.
                    Case "成行", "寄成", "引成", ""
                        DebugPrint("OrderExitSP R:013", "Log.txt")
                        objInfo = objHTML.getElementsByName("marketOrderKbn").item(1)
                        objInfo.checked = True
                        System.Threading.Thread.Sleep(m_option_sleep)

                        objInfo = objHTML.all.item("marketOrderprice")
                        objInfo.value = ""
                        System.Threading.Thread.Sleep(m_option_sleep)

                        objSelect = objHTML.all.item("execCondCd")
                        If a執行 = "寄成" Then
                            objSelect.value = "3"
                        ElseIf a執行 = "引成" Then
                            objSelect.value = "4"
                        End If

                    ' Limit orders check the first radio and write aValue as the price. execCondCd
                    ' becomes "3" for 寄指, "4" for 引指 and "6" for 不成 or 指成, while 指値 keeps the
                    ' default.
                    Case "指値", "寄指", "引指", "不成", "指成"
                        objInfo = objHTML.getElementsByName("marketOrderKbn").item(0)
                        objInfo.checked = True
                        System.Threading.Thread.Sleep(m_option_sleep)

                        objInfo = objHTML.all.item("marketOrderprice")
                        objInfo.value = Trim(Str(aValue))
                        System.Threading.Thread.Sleep(m_option_sleep)

                        objSelect = objHTML.all.item("execCondCd")
                        If a執行 = "寄指" Then
                            objSelect.value = "3"
                        ElseIf a執行 = "引指" Then
                            objSelect.value = "4"
                        ElseIf a執行 = "不成" Or a執行 = "指成" Then
                            objSelect.value = "6"
                        End If

                    ' For a stop order, aValue is the trigger price. The direction is "up" only
                    ' for positive aNum, so zero or negative selects "down". After triggering, the
                    ' order is a limit at a逆指値発動後指値 when that value is positive, and a market
                    ' order otherwise.
                    Case "逆指"
                        DebugPrint("OrderExitSP R:014", "Log.txt")
                        objInfo = objHTML.all.item("stopCondPrice")
                        objInfo.value = Trim(Str(aValue))
                        System.Threading.Thread.Sleep(m_option_sleep)
                        If aNum > 0 Then
                            objInfo = objHTML.getElementById("stopUp")
                            objInfo.checked = True
                            System.Threading.Thread.Sleep(m_option_sleep)
                        Else
                            objInfo = objHTML.getElementById("stopDown")
                            objInfo.checked = True
                        End If
                        If a逆指値発動後指値 > 0 Then
                            objInfo = objHTML.getElementById("stopPriceLimit")
                            objInfo.checked = True
                            System.Threading.Thread.Sleep(m_option_sleep)
                            objInfo = objHTML.all.item("stopPrice")
                            objInfo.value = Trim(Str(a逆指値発動後指値))
                            System.Threading.Thread.Sleep(m_option_sleep)
                        Else
                            objInfo = objHTML.getElementById("stopPriceMarket")
                            objInfo.checked = True
                            System.Threading.Thread.Sleep(m_option_sleep)
                        End If

                    Case "逆指通常"
                        DebugPrint("OrderExitSP R:015", "Log.txt")
                        ' The normal part is a limit at aValue when aValue is positive, and a
                        ' market order otherwise.
                        If aValue > 0 Then
                            objInfo = objHTML.getElementsByName("marketOrderKbn").item(0)
                            objInfo.checked = True
                            System.Threading.Thread.Sleep(m_option_sleep)

                            objInfo = objHTML.all.item("marketOrderprice")
                            objInfo.value = Trim(Str(aValue))
                            System.Threading.Thread.Sleep(m_option_sleep)
                        Else
                            objInfo = objHTML.getElementsByName("marketOrderKbn").item(1)
                            objInfo.checked = True
                            System.Threading.Thread.Sleep(m_option_sleep)
                        End If

                        DebugPrint("OrderExitSP R:016", "Log.txt")
                        objInfo = objHTML.all.item("stopCondPrice")
                        objInfo.value = Trim(Str(a逆指通常逆指値))
                        System.Threading.Thread.Sleep(m_option_sleep)
                        ' And binds tighter than Or, so an explicit 以上 or 以下 always wins, and an
                        ' empty direction falls back to the sign of aNum. An empty direction with
                        ' aNum 0, or any other text, checks neither box.
                        If a逆指通常逆指方向 = "" And aNum > 0 Or a逆指通常逆指方向 = "以上" Then
                            objInfo = objHTML.getElementById("stopUp")
                            objInfo.checked = True
                            System.Threading.Thread.Sleep(m_option_sleep)
                        ElseIf a逆指通常逆指方向 = "" And aNum < 0 Or a逆指通常逆指方向 = "以下" Then
                            objInfo = objHTML.getElementById("stopDown")
                            objInfo.checked = True
                            System.Threading.Thread.Sleep(m_option_sleep)
                        End If
                        If a逆指値発動後指値 > 0 Then
                            objInfo = objHTML.getElementById("stopPriceLimit")
                            objInfo.checked = True
                            System.Threading.Thread.Sleep(m_option_sleep)
                            objInfo = objHTML.all.item("stopPrice")
                            objInfo.value = Trim(Str(a逆指値発動後指値))
                            System.Threading.Thread.Sleep(m_option_sleep)
                        Else
                            objInfo = objHTML.getElementById("stopPriceMarket")
                            objInfo.checked = True
                            System.Threading.Thread.Sleep(m_option_sleep)
                        End If

                    ' An unrecognised execution condition ends the call with 0 and shows the
                    ' offending value in a topmost message box.
                    Case Else
                        DebugPrint("OrderExitSP R:0018", "Log.txt")
                        lngReturn = 0
                        OUT状態 = "失敗(不正な執行)"
                        Excelを手前に設定()
                        DebugMsgBox("不正な「執行」です。サポート窓口(http://www.support.example/inq/)へお問い合わせ下さい。(" & a執行 & ")", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                        GoTo L4
                End Select

                DebugPrint("OrderExitSP R:019", "Log.txt")

                '期間指定可能時の設定
                If a注文期限 <> "" And a取引区分 <> "1日" Then
                    If a執行 = "指値" Or a執行 = "逆指" Or a執行 = "逆指通常" And aValue > 0 Then
                        期間指定(objHTML, a注文期限, 1, i)
                        If i = 1 Then
                            DebugPrint("OrderExitSP R:019-1", "Log.txt")
                            lngReturn = 0
                            OUT状態 = "失敗(期間指定エラー)"
                            GoTo L4
                        End If
                    End If
                End If

                'Pin入力　
                objInfo = objHTML.all.item("Password")
                objInfo.value = m_pin
                System.Threading.Thread.Sleep(m_option_sleep)

                '注文内容を確認する
                DebugPrint("OrderExitSP R:020", "Log.txt")
                ' The confirm button is found by its caption text and not by id.
                For Each objInfo In objHTML.getElementsByTagName("input")
                    If objInfo.value = "注文内容を確認する" Then
                        objInfo.click()
                        Exit For
                    End If
                Next

                lngReturn2 = IE_CompleteL(ObjIE_Rakuten, 確認文, 10, 10000)
                If lngReturn2 = 1 Then
                    DebugPrint("OrderExitSP R:020-1", "Log.txt")
                    DebugMsgBox("注文内容確認でタイムアウトが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    OUT状態 = "注文内容確認でタイムアウト"
                    lngReturn = -2
                    GoTo L4
                ElseIf lngReturn2 = 2 Then
                    DebugPrint("OrderExitSP R:020-2", "Log.txt")
                    DebugMsgBox("注文内容確認でエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    OUT状態 = "注文内容確認でエラー"
                    lngReturn = -2
                    GoTo L4
                End If

                System.Threading.Thread.Sleep(m_option_sleep)

                DebugPrint("OrderExitSP R:021", "Log.txt")

                ' On a DB error page, the PIN is refilled and confirm is clicked again, up to five
                ' times. A For loop that runs to its end leaves lngCounter at 6, so five
                ' consecutive DB errors fail with 0.
                lngTmp = InStr(objHTML.body.innerHTML, "ＤＢエラーです。")
                If lngTmp <> 0 And IsDBNull(lngTmp) = False Then
                    DebugPrint("OrderExitSP  R:021-1", "Log.txt")
                    For lngCounter = 1 To 5
                        objInfo = objHTML.all.item("Password")
                        objInfo.value = m_pin
                        System.Threading.Thread.Sleep(m_option_sleep)
                        For Each objInfo In objHTML.getElementsByTagName("input")
                            If objInfo.value = "注文内容を確認する" Then
                                objInfo.click()
                                Exit For
                            End If
                        Next

                        lngReturn2 = IE_CompleteL(ObjIE_Rakuten, 確認文, 10, 10000)
                        If lngReturn2 = 1 Then
                            DebugPrint("OrderExitSP  R:021-2", "Log.txt")
                            DebugMsgBox("注文内容確認でタイムアウトが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                            OUT状態 = "注文内容確認でタイムアウト"
                            lngReturn = -2
                            GoTo L4
                        ElseIf lngReturn2 = 2 Then
                            DebugPrint("OrderExitSP  R:021-3", "Log.txt")
                            DebugMsgBox("注文内容確認でエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                            OUT状態 = "注文内容確認でエラー"
                            lngReturn = -2
                            GoTo L4
                        End If

                        System.Threading.Thread.Sleep(m_option_sleep)
                        lngTmp = InStr(objHTML.body.innerHTML, "ＤＢエラーです。")
                        If lngTmp = 0 Then Exit For
                    Next

                    If lngCounter > 5 Then
                        DebugPrint("OrderExitSP  R:021-4", "Log.txt")
                        lngReturn = 0
                        OUT状態 = "失敗(ＤＢエラー)"
                        GoTo L4
                    End If
                End If

                DebugPrint("OrderExitSP  R:022", "Log.txt")

                ' The acceptance text on the confirmation page means the inputs were accepted; the
                ' inner loop then ends and submission follows.
                lngTmp = InStr(objHTML.body.innerHTML, "受け付けます。")
                If lngTmp <> 0 And IsDBNull(lngTmp) = False Then
                    DebugPrint("OrderExitSP  R:022-1", "Log.txt")
                    lngReturn = 1
                    OUT状態 = "成功"
                    Exit Do
                Else
                    lngReturn = 0
                    ' On a possible cross-trade warning, only 成行 is retried, as 寄成, through
                    ' another pass of the inner loop; any other condition fails with -1.
                    lngTmp = InStr(objHTML.body.innerHTML, "クロス取引になる可能性")
                    If lngTmp <> 0 And IsDBNull(lngTmp) = False Then
                        DebugPrint("OrderExitSP  R:022-1-1", "Log.txt")
                        If a執行 = "成行" Then
                            a執行 = "寄成"
                        Else
                            lngReturn = -1
                            OUT状態 = "失敗(クロス取引制限)"
                            GoTo L4
                        End If
                    Else
                        ' Known page messages are mapped to fixed texts: a wrong PIN gives -2,
                        ' while a lot-size, price-limit or tick-size error gives -1. Anything else
                        ' uses the err_msg element's text if it has any, or a generic condition
                        ' error.
                        lngTmp = InStr(objHTML.body.innerHTML, "暗証番号が間違っています。再入力してください。")
                        If lngTmp <> 0 And IsDBNull(lngTmp) = False Then
                            DebugPrint("OrderExitSP  R:022-2", "Log.txt")
                            lngReturn = -2
                            OUT状態 = "失敗(暗証番号エラー)"
                            GoTo L4
                        ElseIf InStr(objHTML.body.innerHTML, "数量は、売買単位で割りきれる数値を入力してください。") <> 0 Then
                            DebugPrint("OrderExitSP  R:022-3", "Log.txt")
                            lngReturn = -1
                            OUT状態 = "失敗(売買単位不正)"
                            GoTo L4
                        ElseIf InStr(objHTML.body.innerHTML, "値幅制限値以内で指定してください。") <> 0 Then
                            DebugPrint("OrderExitSP  R:022-4", "Log.txt")
                            lngReturn = -1
                            OUT状態 = "失敗(値幅制限エラー)"
                            GoTo L4
                        ElseIf InStr(objHTML.body.innerHTML, "価格の刻みが正しくありません。") <> 0 Then
                            DebugPrint("OrderExitSP  R:022-5", "Log.txt")
                            lngReturn = -1
                            OUT状態 = "失敗(呼値エラー)"
                            GoTo L4
                        Else
                            If Not objHTML.getElementById("err_msg") Is Nothing Then
                                mess = objHTML.getElementById("err_msg").innerText
                                If mess <> "" Then
                                    lngReturn = -1
                                    DebugPrint("OrderExitSP  R:022-6", "Log.txt")
                                    OUT状態 = "失敗(" & mess & ")"
                                    GoTo L4
                                End If
                            End If
                            DebugPrint("OrderExitSP  R:022-7", "Log.txt")
                            lngReturn = -1
                            OUT状態 = "失敗(発注条件指定エラー)"
                            GoTo L4
                        End If
                    End If
                End If
            Loop

            DebugPrint("OrderExitSP  R:023", "Log.txt")

            ' Test mode never clicks the final submit. It reports 1 with a test status, returns to
            ' the home page, and still reaches order_confirm at the end.
            If m_option_Testmode = True Then
                DebugPrint("OrderExitSP  R:023-1", "Log.txt")
                lngReturn = 1
                OUT状態 = "テスト成功"
                anchorButtonClick(objHTML, "alt", "楽天証券", i)
                IE_CompleteM(ObjIE_Rakuten, "", 10, 10)
            Else
                ' The final submit button is identified by id "sbm".
                For Each objInfo In objHTML.getElementsByTagName("input")
                    If objInfo.id = "sbm" Then
                        objInfo.click()
                        Exit For
                    End If
                Next

                lngReturn2 = IE_CompleteL(ObjIE_Rakuten, 確認文, 10, 10000)
                If lngReturn2 = 1 Then
                    DebugPrint("OrderExitSP  R:023-2", "Log.txt")
                    DebugMsgBox("注文処理でタイムアウトが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    OUT状態 = "注文処理でタイムアウト"
                    lngReturn = -2
                    Exit Do
                ElseIf lngReturn2 = 2 Then
                    DebugPrint("OrderExitSP  R:023-3", "Log.txt")
                    DebugMsgBox("注文処理でエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    OUT状態 = "注文処理でエラー"
                    lngReturn = -2
                    Exit Do
                End If

                System.Threading.Thread.Sleep(m_option_sleep)

                DebugPrint("OrderExitSP  R:024", "Log.txt")
                lngTmp = InStr(objHTML.body.innerHTML, "注文を受け付けました")
                If lngTmp <> 0 And IsDBNull(lngTmp) = False Then
                    DebugPrint("OrderExitSP  R:021-1", "Log.txt")
                    lngReturn = 1
                    OUT状態 = "成功"
                Else
                    lngTmp = InStr(objHTML.body.innerHTML, "注文を受け付けました")
                    If lngTmp <> 0 And IsDBNull(lngTmp) = False Then
                        DebugPrint("OrderExitSP  R:024-2", "Log.txt")
                        lngReturn = 1
                        OUT状態 = "成功"
                    Else
                        ' AndAlso skips the innerText read when err_msg is absent, and a non-empty
                        ' message ends the call with -1.
                        If Not objHTML.getElementById("err_msg") Is Nothing AndAlso objHTML.getElementById("err_msg").innerText <> "" Then
                            mess = objHTML.getElementById("err_msg").innerText
                            If mess <> "" Then
                                DebugPrint("OrderExitSP  R:024-3", "Log.txt")
                                lngReturn = -1
                                OUT状態 = "失敗(" & mess & ")"
                                Exit Do
                            End If
                        Else
                            ' This path returns 0 because the page showed neither the acceptance
                            ' text nor an error message after submit. The order may still have
                            ' gone through.
                            DebugPrint("OrderExitSP  R:024-4", "Log.txt")
                            lngReturn = 0
                            OUT状態 = "失敗(0005) ※注文が成功している可能性もあります"
                            Exit Do
                        End If
                    End If
                End If
            End If

            ' A second pass is needed only when some quantity was filled but not all of it.
            ' lngStock equal to the full quantity means no row was filled, and 0 means either
            ' everything fit or the cash path ran, so both cases end the loop. For example, -500
            ' with 200 left becomes aNum -200 and f発注済 True.
            If 0 < lngStock And Math.Abs(aNum) <> lngStock Then
                If aNum < 0 Then
                    aNum = lngStock * (-1)
                Else
                    aNum = lngStock
                End If
                f発注済 = True
            Else
                Exit Do
            End If

        Loop
' L4 collects the failure paths that GoTo reaches from inside nested loops.
L4:
        ' After a partial submission, "失敗(" in the status becomes "一部失敗(", so the caller can tell
        ' that part of the order went through.
        If f発注済 = True Then
            OUT状態 = Replace(OUT状態, "失敗(", "一部失敗(")
        End If
        DebugPrint("OrderExitSP R:025", "Log.txt")

        System.Threading.Thread.Sleep(m_option_sleep)

        OrderExitSP = lngReturn
        ' order_confirm runs only for a result of 1, which includes test mode.
        If lngReturn = 1 Then order_confirm()

        On Error GoTo 0
        Exit Function
' Any trapped runtime error reports -2 and passes the class name, method name, last_message(), the
' error description and the current status to PutErrorMessage.
Err_Renamed:
        lngReturn = -2
        OrderExitSP = lngReturn
        PutErrorMessage(MethodBase.GetCurrentMethod().DeclaringType.FullName, MethodBase.GetCurrentMethod().Name, last_message(), Err.Description, OUT状態)
        DebugPrint("OrderExitSP  R:026", "Log.txt")
        On Error GoTo 0
        Exit Function
    End Function
#End Region

End Class
