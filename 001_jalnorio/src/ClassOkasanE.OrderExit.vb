' Places a closing order for an existing stock position through the broker's web trading pages,
' driving a WebView2 browser (view2) with injected JavaScript. OrderExitT normalises its inputs,
' makes sure the browser is logged in and on the trading menu, and opens a sell page for cash or
' odd-lot shares, or a repayment page for margin positions; the sign of aNum chooses the margin
' direction. It then fills quantity, execution condition, prices, order deadline and margin kind,
' presses confirm, and reads the confirmation page's text to set result and mess. result is 1 on
' success, 0 or -1 on a refused order and -2 when the caller should stop. In test mode the run
' ends before the trading password is entered. Option Compare Text makes every string comparison
' and InStr call here case-insensitive.
Option Compare Text
Option Strict Off
Imports System.Threading.Thread
Imports System.Math
Imports System.Security.Cryptography
Imports Newtonsoft.Json

Partial Public Class ClassOkasanE
    Inherits ClassBase
    Implements IClassOkasanE

    '//********************************************************************************
    '//                    返済注文処理
    '//********************************************************************************
    Async Function OrderExitT(aCode As Object, aMarket As Object, aNum As Object, a執行 As Object, aValue As Object, a取引区分 As Object, ByVal a逆指値発動後指値 As Object, ByVal a注文期限 As Object) As Task

        ' i is reused: as the loop index for the lots and for the polling loop, as a text position
        ' passed to cutoff, and to hold InStr hit positions in the result checks.
        Dim i As Integer

        DebugPrint("ClassOkasanE::OrderExitT R:000", "Log.txt")
        ' The jump to OrderNotFound skips the dialog initialisation when AssignForm fails; the
        ' order steps still run after the label.
        If Not AssignForm("岡三", m_userid, m_pass, m_meigi, Me) Then GoTo OrderNotFound

        ' マルチモニタ対応の　ダイアログ表示を初期化
        Await InitializeAsync()

'******************************************************************************************************************************
OrderNotFound: '画面が見つからなかった場合
'******************************************************************************************************************************
        result = 0

        ' The normalised 取引区分 decides the page opened below: 現物 and 単元未満株 are sell pages, and 制度
        ' and 無期限 are margin repayment pages.
        a取引区分 = Conv取引区分(a取引区分)

        DebugPrint("ClassOkasanE::OrderExitT R:001", "Log.txt")
        ' Only the Tokyo codes t and q, or an empty market, are accepted; any other code ends the
        ' call with -1 before the browser is touched.
        aMarket = ConvMarketCode(aMarket)
        If Not (aMarket = "t" Or aMarket = "q" Or aMarket = "") Then
            DebugPrint("ClassOkasanE::OrderExitT R:002", "Log.txt")
            result = -1
            mess = "失敗(東証以外は扱っていません)"
            GoTo EndFunction
        End If

        ' The True argument converts the execution condition for a closing order; the Select Case
        ' further down handles only the strings this returns.
        a執行 = Conv執行条件(a執行, True) ' 返済発注
        ' 0円と空文字を市場価格扱いする
        If IsNothing(aValue) Or IsDBNull(aValue) Then
            aValue = 0
        End If

        Try
            ' A hidden form gets a full login. A visible form already on the trading site clicks
            ' the 取引 link to return to the order menu, and any other page logs in again. A failed
            ' login (ReturnCd other than 1, or a failure text left in mess) returns -2.
            If Not ModuleUnion.Form.Visible Then
                DebugPrint("ClassOkasanE::OrderExitT R:003", "Log.txt")
                ' ブラウザの表示＆ログイン状態の確認
                Await LoginT()
                If ReturnCd <> 1 OrElse mess <> "成功" Then
                    result = -2
                    GoTo EndFunction
                End If
                ' Every page change is followed by a pause of m_option_sleep, giving the page's
                ' scripts time to settle before the next injected script runs.
                Sleep(m_option_sleep)
            Else
                DebugPrint("ClassOkasanE::OrderExitT R:004", "Log.txt")
                ' On a page of the trading site, clicking the link titled 取引 returns to the order
                ' menu without a new login.
                If InStr(view2.CoreWebView2.Source, "https://trading.okasan-online.co.jp/web/", CompareMethod.Text) > 0 Then
                    Await view2.ExecuteScriptAsync("document.querySelector('a[title=""取引""]').click();")
                    Await EdgeComplete("現物買注文", 0, 0)
                    Sleep(m_option_sleep)
                Else
                    Await LoginT()
                    If ReturnCd <> 1 OrElse mess <> "成功" Then
                        result = -2
                        GoTo EndFunction
                    End If
                    Sleep(m_option_sleep)
                End If
            End If

            DebugPrint("ClassOkasanE::OrderExitT R:004", "Log.txt")

            '銘柄画面で検索する場合
            If a取引区分 = "現物" Then
                ' Cash shares are sold through the sell input page for the code, on the TOKYO
                ' market.
                view2.CoreWebView2.Navigate(
                    "https://trading.okasan-online.co.jp/web/trdStkActSelInputAction.do?migrCd=" & aCode &
                    "&trhkSjuKbn=" & "TOKYO")
                Await EdgeComplete("現物売注文", 0, 0)
                Sleep(m_option_sleep)
            ElseIf a取引区分 = "単元未満株" Then
                ' Odd-lot shares use their own sell page, on the YUUSEN market rather than TOKYO.
                view2.CoreWebView2.Navigate(
                    "https://trading.okasan-online.co.jp/web/trdStkOddSelInputAction.do?trhkSjuKbn=YUUSEN" &
                    "&migrCd=" & aCode
                )
                Await EdgeComplete("単元未満株売注文", 0, 0)
                Sleep(m_option_sleep)
            ElseIf aNum > 0 Then
                If a取引区分 = "制度" Then
                    view2.CoreWebView2.Navigate(
                        "https://trading.okasan-online.co.jp/web/trdStkRpyBuyInputAction.do?migrCd=" & aCode &
                        "&trhkSjuKbn=" & "TOKYO" & "&ttBibiKbn=URI&ippnSidSnyuKbn=SEIDO")
                ElseIf a取引区分 = "無期限" Then
                    view2.CoreWebView2.Navigate(
                        "https://trading.okasan-online.co.jp/web/trdStkRpyBuyInputAction.do?migrCd=" & aCode &
                        "&trhkSjuKbn=" & "TOKYO" & "&ttBibiKbn=URI&ippnSidSnyuKbn=IPPAN")
                End If
                Await EdgeComplete("信用返済買注文", 0, 0)
                Sleep(m_option_sleep)
            Else
                If a取引区分 = "制度" Then
                    view2.CoreWebView2.Navigate(
                        "https://trading.okasan-online.co.jp/web/trdStkRpySelInputAction.do?migrCd=" & aCode &
                        "&trhkSjuKbn=" & "TOKYO" & "&ttBibiKbn=KAI&ippnSidSnyuKbn=SEIDO")
                ElseIf a取引区分 = "無期限" Then
                    view2.CoreWebView2.Navigate(
                        "https://trading.okasan-online.co.jp/web/trdStkRpySelInputAction.do?migrCd=" & aCode &
                        "&trhkSjuKbn=" & "TOKYO" & "&ttBibiKbn=KAI&ippnSidSnyuKbn=IPPAN")
                End If
                Await EdgeComplete("信用返済売注文", 0, 0)
                Sleep(m_option_sleep)
            End If

            ' ConvHTML turns the script result into HTML text for the InStr checks that follow.
            html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;"))
            ' A ReturnCd of 8 after opening the order page is taken as a page error; the body text
            ' picks the message, and result stays 0 rather than -1.
            If ReturnCd = 8 Then
                If InStr(html, "選択された条件に該当するデータはありません", CompareMethod.Text) <> 0 Then
                    mess = "失敗(対象銘柄はありません)"
                ElseIf InStr(html, "指定された銘柄の現物預りがないため、お取引できません。", CompareMethod.Text) <> 0 Then
                    mess = "失敗(保有銘柄無し)"
                Else
                    mess = "失敗(銘柄指定エラー(売り禁など)"
                End If

                result = 0
                GoTo EndFunction
            End If

            ' 返済対象の株が無い
            If InStr(html, "指定された銘柄の現物預りがないため", CompareMethod.Text) <> 0 Then
                mess = "失敗(対象銘柄はありません)"
                result = 0
                GoTo EndFunction
            End If

            DebugPrint("ClassOkasanE::OrderExitT R:005", "Log.txt")
            ' The raw script result is enough here, because it is only searched for the name of
            ' the quantity field.
            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

            If a取引区分 = "現物" Then
                ' The page shows either an ippnChumnSuryu or a tktiChumnSuryu quantity field, and
                ' the one found in the HTML is filled with |aNum|. For example, aNum = -300 writes
                ' 300.
                If InStr(html, "ippnChumnSuryu", CompareMethod.Text) > 0 Then
                    Await view2.ExecuteScriptAsync(
                        "document.getElementsByName('ippnChumnSuryu')[0].value='" & Trim(Str(Abs(aNum))) & "';")
                Else
                    Await view2.ExecuteScriptAsync(
                        "document.getElementsByName('tktiChumnSuryu')[0].value='" & Trim(Str(Abs(aNum))) & "';")
                End If
            ElseIf a取引区分 = "単元未満株" Then
                If InStr(html, "ippnChumnSuryu", CompareMethod.Text) > 0 Then
                    Await view2.ExecuteScriptAsync(
                        "document.getElementsByName('ippnChumnSuryu')[0].value='" & Trim(Str(Abs(aNum))) & "';")
                Else
                    Await view2.ExecuteScriptAsync(
                        "document.getElementsByName('tktiChumnSuryu')[0].value='" & Trim(Str(Abs(aNum))) & "';")
                End If

                ' 無いことも無い
                Await view2.ExecuteScriptAsync("e=document.getElementsByName('tngnmmnKbTrhkDuiFlg')[0].click();")
                ' Odd-lot orders go straight to confirmation, so no execution condition, price,
                ' deadline or margin kind is set for them.
                GoTo OrderConfirm
            Else

                html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;"))

                ' FindKaisu's count of chumnSuryuList fields is the number of open lots on the
                ' repayment page; zero is treated as having no position.
                Dim nn As Integer = FindKaisu(html, "chumnSuryuList")

                If nn = 0 Or InStr(html, "該当銘柄の建玉はありません", CompareMethod.Text) <> 0 Then '建玉はありません
                    mess = "失敗(建玉無し)" : result = 0
                    GoTo EndFunction
                ElseIf nn > 0 Then
                    ' |aNum| is spread over the lots in page order, each lot taking up to its
                    ' maximum. With aNum = 500 and lots of 300 and 400, lot 0 gets 300 (cnt
                    ' becomes 200) and lot 1 gets 200, which ends the loop. Lots of 100 and 100
                    ' leave cnt at 300.
                    Dim cnt As Integer = Abs(aNum), total As Integer
                    For i = 0 To nn - 1
                        ' The maximum of lot i is read from the element with id max(i+1), because
                        ' the ids are 1-based while the field list is 0-based.
                        txt = Await view2.ExecuteScriptAsync("document.querySelector('#max" & i + 1 & "').innerText;")
                        total = CInt(trimx(txt, 0))
                        If total >= cnt Then '株数で足りる
                            Await view2.ExecuteScriptAsync(
                                "document.getElementsByName('chumnSuryuList')[" & i & "].value='" & cnt & "';")
                            cnt = 0 : Exit For
                        Else
                            Await view2.ExecuteScriptAsync(
                                "document.getElementsByName('chumnSuryuList')[" & i & "].value='" & total & "';")
                            cnt -= total
                        End If
                    Next

                    ' Anything left in cnt after all lots are filled is more than the position
                    ' holds; this fails with -1, and the lot fields stay filled but unsent.
                    If cnt > 0 Then '株数が足りない
                        mess = "失敗(返済数量が建玉数を超えています)" : result = -1
                        GoTo EndFunction
                    End If

                End If

            End If

            ' With automatic price adjustment enabled, the page's price-limit range is read and
            ' passed to the adjustment routine together with aValue.
            If m_option_指値自動調整 Then
                txt = Await view2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                txt = Trim(Trimz(txt))

                ' Commas and double quotes are removed so that values such as 1,100 convert to
                ' Double.
                txt = Replace(txt, ",", "", 1, -1, CompareMethod.Text)
                txt = Replace(txt, Chr(34), "", 1, -1, CompareMethod.Text)
                ' The lower bound is read from the text after (制限値幅) up to ～. The upper bound is
                ' read from after ～ up to 円, and the search starts at the (制限値幅) position so that
                ' an earlier ～ on the page is not used.
                i = InStr(txt, "(制限値幅)", CompareMethod.Text)
                Dim 制限幅下 As Double = cutoff(txt, "(制限値幅)", "～", 1, 0, 0)
                Dim 制限幅上 As Double = cutoff(txt, "～", "円", i, 0, 0)

                DebugPrint("ClassOkasanE::OrderExitT   R:D006", "Log.txt")
                ' Only the limit-style conditions and plain 逆指 are adjusted. The other stop
                ' variants and all market conditions keep the price they were given.
                Select Case a執行
                    Case "指値", "寄指", "引指", "指成", "不成"
                        指値自動調整(aValue, a執行, aNum, 制限幅上, 制限幅下)
                    Case "逆指"
                        逆指値自動調整(aValue, a逆指値発動後指値, a執行, aNum, 制限幅上, 制限幅下)
                End Select
            End If

            DebugPrint("ClassOkasanE::OrderExitT R:007", "Log.txt")

            ' 執行条件
            Select Case a執行
                ' Market conditions select the second exeJuknKbn radio and set selectB. The click
                ' is sent as a synthetic MouseEvent, so the page's own click handlers run.
                Case "成行"
                    DebugPrint("ClassOkasanE::OrderExitT R:011", "Log.txt")
                    Await view2.ExecuteScriptAsync(
                        "e=document.getElementsByName('exeJuknKbn')[1];" &
                        "var evt = document.createEvent('MouseEvents');" &
                        "evt.initEvent('click', false, true);" &
                        "e.dispatchEvent(evt);"
                    )
                    Await view2.ExecuteScriptAsync(
                        "document.querySelector('select#selectB').value='TSUUJOU';"
                    )
                Case "寄成"
                    DebugPrint("ClassOkasanE::OrderExitT R:012", "Log.txt")
                    Await view2.ExecuteScriptAsync(
                        "e=document.getElementsByName('exeJuknKbn')[1];" &
                        "var evt = document.createEvent('MouseEvents');" &
                        "evt.initEvent('click', false, true);" &
                        "e.dispatchEvent(evt);"
                    )
                    Await view2.ExecuteScriptAsync(
                        "document.querySelector('select#selectB').value='YORINARI';"
                    )
                Case "引成"
                    DebugPrint("ClassOkasanE::OrderExitT R:013", "Log.txt")
                    Await view2.ExecuteScriptAsync(
                        "e=document.getElementsByName('exeJuknKbn')[1];" &
                        "var evt = document.createEvent('MouseEvents');" &
                        "evt.initEvent('click', false, true);" &
                        "e.dispatchEvent(evt);"
                    )
                    Await view2.ExecuteScriptAsync(
                        "document.querySelector('select#selectB').value='HIKENARI';"
                    )

                ' Limit conditions select the first exeJuknKbn radio, set selectA to the session
                ' variant and write aValue into chumnTnk.
                Case "指値"

                    ' 指値(返済は買いから）
                    DebugPrint("ClassOkasanE::OrderExitT R:014", "Log.txt")
                    Await view2.ExecuteScriptAsync(
                        "e=document.getElementsByName('exeJuknKbn')[0];" &
                        "var evt = document.createEvent('MouseEvents');" &
                        "evt.initEvent('click', false, true);" &
                        "e.dispatchEvent(evt);"
                    )
                    Await view2.ExecuteScriptAsync(
                        "document.querySelector('select#selectA').value='TSUUJOU';"
                    )
                    Await view2.ExecuteScriptAsync(
                        "document.getElementsByName('chumnTnk')[0].value='" & Trim(aValue) & "';"
                    )

                Case "寄指"
                    ' 指値(返済は買いから）
                    DebugPrint("ClassOkasanE::OrderExitT R:015", "Log.txt")
                    Await view2.ExecuteScriptAsync(
                        "e=document.getElementsByName('exeJuknKbn')[0];" &
                        "var evt = document.createEvent('MouseEvents');" &
                        "evt.initEvent('click', false, true);" &
                        "e.dispatchEvent(evt);"
                    )
                    Await view2.ExecuteScriptAsync(
                        "document.querySelector('select#selectA').value='YORISASHI';"
                    )
                    Await view2.ExecuteScriptAsync(
                        "document.getElementsByName('chumnTnk')[0].value='" & Trim(aValue) & "';"
                    )

                Case "引指"
                    ' 指値(返済は買いから）
                    DebugPrint("ClassOkasanE::OrderExitT R:016", "Log.txt")
                    Await view2.ExecuteScriptAsync(
                        "e=document.getElementsByName('exeJuknKbn')[0];" &
                        "var evt = document.createEvent('MouseEvents');" &
                        "evt.initEvent('click', false, true);" &
                        "e.dispatchEvent(evt);"
                    )
                    Await view2.ExecuteScriptAsync(
                        "document.querySelector('select#selectA').value='HIKESASHI';"
                    )
                    Await view2.ExecuteScriptAsync(
                        "document.getElementsByName('chumnTnk')[0].value='" & Trim(aValue) & "';"
                    )

                Case "不成"
                    ' 指値(返済は買いから）
                    DebugPrint("ClassOkasanE::OrderExitT R:017", "Log.txt")
                    Await view2.ExecuteScriptAsync(
                        "e=document.getElementsByName('exeJuknKbn')[0];" &
                        "var evt = document.createEvent('MouseEvents');" &
                        "evt.initEvent('click', false, true);" &
                        "e.dispatchEvent(evt);"
                    )
                    Await view2.ExecuteScriptAsync(
                        "document.querySelector('select#selectA').value='FUNARI';"
                    )
                    Await view2.ExecuteScriptAsync(
                        "document.getElementsByName('chumnTnk')[0].value='" & Trim(aValue) & "';"
                    )

                ' 指値(返済指値)
                Case "指成"
                    ' 指値(返済は買いから）
                    DebugPrint("ClassOkasanE::OrderExitT R:018", "Log.txt")
                    ' 指成 sets FUNARI exactly as 不成 does above, so the two give the same form
                    ' state.
                    Await view2.ExecuteScriptAsync(
                        "e=document.getElementsByName('exeJuknKbn')[0];" &
                        "var evt = document.createEvent('MouseEvents');" &
                        "evt.initEvent('click', false, true);" &
                        "e.dispatchEvent(evt);"
                    )
                    Await view2.ExecuteScriptAsync(
                        "document.querySelector('select#selectA').value='FUNARI';"
                    )
                    Await view2.ExecuteScriptAsync(
                        "document.getElementsByName('chumnTnk')[0].value='" & Trim(aValue) & "';"
                    )

                ' Stop orders select the third exeJuknKbn radio and write aValue as the trigger
                ' price into limitorderC.
                Case "逆指", "逆指引成", "逆指引指", "逆指不成"
                    DebugPrint("ClassOkasanE::OrderExitT R:019", "Log.txt")
                    Await view2.ExecuteScriptAsync(
                        "e=document.getElementsByName('exeJuknKbn')[2];" &
                        "var evt = document.createEvent('MouseEvents');" &
                        "evt.initEvent('click', false, true);" &
                        "e.dispatchEvent(evt);"
                    )
                    Await view2.ExecuteScriptAsync(
                        "document.querySelector('input#limitorderC').value='" & Trim(aValue) & "';"
                    )
                    ' The trigger direction follows the sign of aNum: zero or positive selects the
                    ' first trgHtdJuknKbn radio, and negative selects the second.
                    If aNum >= 0 Then
                        Await view2.ExecuteScriptAsync(
                            "e=document.getElementsByName('trgHtdJuknKbn')[0];" &
                            "var evt = document.createEvent('MouseEvents');" &
                            "evt.initEvent('click', false, true);" &
                            "e.dispatchEvent(evt);"
                        )
                    Else
                        Await view2.ExecuteScriptAsync(
                            "e=document.getElementsByName('trgHtdJuknKbn')[1];" &
                            "var evt = document.createEvent('MouseEvents');" &
                            "evt.initEvent('click', false, true);" &
                            "e.dispatchEvent(evt);"
                        )
                    End If


                    Select Case a執行
                        Case "逆指"
                            ' For plain 逆指, a nonzero price after the trigger makes it a limit
                            ' (first tkshExeJuknKbn with tkshChumnTnk), and zero leaves it a
                            ' market order (second radio).
                            If a逆指値発動後指値 <> 0 Then
                                Await view2.ExecuteScriptAsync(
                                    "e=document.getElementsByName('tkshExeJuknKbn')[0];" &
                                    "var evt = document.createEvent('MouseEvents');" &
                                    "evt.initEvent('click', false, true);" &
                                    "e.dispatchEvent(evt);"
                                )
                                Await view2.ExecuteScriptAsync(
                                    "document.getElementsByName('tkshChumnTnk')[0].value='" & Trim(a逆指値発動後指値) & "';"
                                )
                            Else
                                Await view2.ExecuteScriptAsync(
                                    "e=document.getElementsByName('tkshExeJuknKbn')[1];" &
                                    "var evt = document.createEvent('MouseEvents');" &
                                    "evt.initEvent('click', false, true);" &
                                    "e.dispatchEvent(evt);"
                                )
                            End If
                        ' 逆指引成 is a market order after the trigger, closing-session only
                        ' (selectG).
                        Case "逆指引成"
                            Await view2.ExecuteScriptAsync(
                                "e=document.getElementsByName('tkshExeJuknKbn')[1];" &
                                "var evt = document.createEvent('MouseEvents');" &
                                "evt.initEvent('click', false, true);" &
                                "e.dispatchEvent(evt);"
                            )
                            Await view2.ExecuteScriptAsync(
                                    "document.querySelector('select#selectG').value='HIKENARI';"
                            )
                        ' 逆指引指 and 逆指不成 place a limit after the trigger at a逆指値発動後指値 and set the
                        ' session type in selectF.
                        Case "逆指引指"
                            Await view2.ExecuteScriptAsync(
                                "e=document.getElementsByName('tkshExeJuknKbn')[0];" &
                                "var evt = document.createEvent('MouseEvents');" &
                                "evt.initEvent('click', false, true);" &
                                "e.dispatchEvent(evt);"
                            )
                            Await view2.ExecuteScriptAsync(
                                "document.getElementsByName('tkshChumnTnk')[0].value='" & Trim(a逆指値発動後指値) & "';"
                            )
                            Await view2.ExecuteScriptAsync(
                                "document.querySelector('select#selectF').value='HIKESASHI';"
                            )
                        Case "逆指不成"
                            Await view2.ExecuteScriptAsync(
                                "e=document.getElementsByName('tkshExeJuknKbn')[0];" &
                                "var evt = document.createEvent('MouseEvents');" &
                                "evt.initEvent('click', false, true);" &
                                "e.dispatchEvent(evt);"
                            )
                            Await view2.ExecuteScriptAsync(
                                "document.getElementsByName('tkshChumnTnk')[0].value='" & Trim(a逆指値発動後指値) & "';"
                            )
                            Await view2.ExecuteScriptAsync(
                                "document.querySelector('select#selectF').value='FUNARI';"
                            )
                    End Select
                ' Any condition not handled above stops with -1 before the confirm button is
                ' pressed.
                Case Else
                    '如何なる場合もここまで来てはならない
                    DebugPrint("ClassOkasanE::OrderExitT R:020", "Log.txt")
                    result = -1 : mess = "失敗(不正な執行)"
                    GoTo EndFunction
            End Select

            ' An order deadline is accepted only for 指値 and 逆指. It selects the third
            ' chumnKknEigyuYmdKbn radio, and the date must already appear in the chumnKknEigyuYmd
            ' list's HTML, otherwise the call fails with -1.
            If a注文期限 <> "" Then

                If a執行 = "指値" Or a執行 = "逆指" Then
                    Await view2.ExecuteScriptAsync(
                        "e=document.getElementsByName('chumnKknEigyuYmdKbn')[2];" &
                        "var evt = document.createEvent('MouseEvents');" &
                        "evt.initEvent('click', false, true);" &
                        "e.dispatchEvent(evt);"
                    )

                    html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.getElementsByName('chumnKknEigyuYmd')[0].outerHTML;"))

                    If InStr(html, a注文期限, CompareMethod.Text) > 0 Then
                        Await view2.ExecuteScriptAsync(
                            "document.getElementsByName('chumnKknEigyuYmd')[0].value='" + a注文期限 + "';"
                        )
                    Else
                        result = -1
                        mess = "失敗(注文期限エラー 指定できない日付)"
                        GoTo EndFunction
                    End If
                Else
                    result = -1
                    mess = "失敗(注文期限エラー 指値/逆指以外は無効)"
                    GoTo EndFunction
                End If

            End If

            ' For margin orders, the table cell after the 信用取引区分 header must name the requested
            ' kind. If that cell holds an input, the matching radio is clicked; without one the
            ' kind is already fixed by the page.
            If a取引区分 <> "現物" Then
                html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
                i = InStr(html, "<th>信用取引区分</th>", CompareMethod.Text)
                html = cutoff(html, "<td>", "</td>", i, 0, 0)
                If InStr(html, a取引区分, CompareMethod.Text) > 0 Then
                    If InStr(html, "<input", CompareMethod.Text) > 0 Then
                        If a取引区分 = "制度" Then
                            Await view2.ExecuteScriptAsync(
                                "document.querySelector('input#TrdStkMgnBuyInputSnu_RadioS').click();"
                            )
                        ElseIf a取引区分 = "無期限" Then
                            Await view2.ExecuteScriptAsync(
                                "document.querySelector('input#TrdStkMgnBuyInputSnu_RadioJ').click();"
                            )
                        End If
                    Else
                        ' すでに選択されている
                    End If
                Else
                    mess = "失敗(取引区分エラー)" : result = -1 : GoTo EndFunction
                End If
            End If

' Both checkboxes are ticked for every order; the odd-lot path rejoins here.
OrderConfirm:
            ' レバレッジ口座切り替え
            Await view2.ExecuteScriptAsync(
                "document.getElementsByName('leverageMigrKknnFlg')[0].click();"
            )

            ' インサイダー
            Await view2.ExecuteScriptAsync(
                "document.getElementsByName('insiderKknnFlg')[0].click();"
            )

            DebugPrint("ClassOkasanE::OrderExitT R:021", "Log.txt")
            ' The confirm button is pressed the same way as the radios. If the form is accepted,
            ' the next page asks for the trading password.
            Await view2.ExecuteScriptAsync(
                "e=document.getElementsByName('buttonConfirm')[0];" &
                "var evt = document.createEvent('MouseEvents');" &
                "evt.initEvent('click', false, true);" &
                "e.dispatchEvent(evt);"
            )
            Await EdgeComplete("", 0, 0)
            Sleep(m_option_sleep)

            '画面遷移待ち
            For i = 0 To 5
                ' The password prompt is polled up to six times, 100 ms apart, because the
                ' confirmation page may render after EdgeComplete returns.
                html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
                If InStr(html, "取引パスワード」を入力し「注文発注」ボタンを押してください", CompareMethod.Text) <> 0 Then Exit For
                Sleep(100)
            Next

            ' The password prompt alone counts as success at this step; any other page is matched
            ' against the known error texts.
            If InStr(html, "取引パスワード」を入力し「注文発注」ボタンを押してください", CompareMethod.Text) <> 0 Then
                DebugPrint("ClassOkasanE::OrderExitT R:022", "Log.txt")
                result = 1 : mess = "成功"
            Else
                ' result starts at 0 here. The time-window error and, when m_option_余力不足時中断 is
                ' set, margin or buying-power shortages raise it to -2; most input errors use -1.
                ' The price and tick errors, and any unrecognised page, keep 0.
                result = 0
                i = InStr(html, "指定された取引はただいま受付時間外のため、お取扱いできません。", CompareMethod.Text)
                If i <> 0 Then
                    DebugMsgBox("受付時間外のため、中断します。", MsgBoxStyle.Exclamation, "")
                    result = -2 : mess = "失敗(受付時間外)" : GoTo EndFunction
                End If
                i = InStr(html, "該当の取引は規制されています", CompareMethod.Text)
                If i <> 0 Then
                    DebugPrint("ClassOkasanE::OrderExitT R:023", "Log.txt")
                    result = 0 : mess = "失敗(取引規制)" : GoTo EndFunction
                End If
                i = InStr(html, "株数は売買単位で入力してください。", CompareMethod.Text)
                If i <> 0 Then
                    DebugPrint("ClassOkasanE::OrderExitT R:024", "Log.txt")
                    result = -1 : mess = "失敗(売買単位不正)" : GoTo EndFunction
                End If
                i = InStr(html, "注文単価を入力してください", CompareMethod.Text)
                If i <> 0 Then
                    DebugPrint("ClassOkasanE::OrderExitT R:025", "Log.txt")
                    mess = "失敗(注文単価の指定なし)" : GoTo EndFunction
                End If

                i = InStr(html, "単価は制限値幅の範囲内で入力してください", CompareMethod.Text)
                If i <> 0 Then
                    DebugPrint("ClassOkasanE::OrderExitT R:0251", "Log.txt")
                    mess = "失敗(値幅制限エラー)" : GoTo EndFunction
                End If

                i = InStr(html, "価格は呼値単位で入力してください", CompareMethod.Text)
                If i <> 0 Then
                    DebugPrint("ClassOkasanE::OrderExitT R:026", "Log.txt")
                    mess = "失敗(呼値エラー)" : GoTo EndFunction
                End If
                i = InStr(html, "保証金が不足しています", CompareMethod.Text)
                If i <> 0 Then
                    DebugPrint("ClassOkasanE::OrderExitT R:027", "Log.txt")
                    ' With the stop option set, a shortage shows a message box and returns -2 so
                    ' that the caller halts; otherwise it is an ordinary -1 failure.
                    If m_option_余力不足時中断 Then
                        DebugMsgBox("保証金不足のため中断します。", MsgBoxStyle.Exclamation, "")
                        result = -2
                    Else
                        result = -1
                    End If
                    mess = "失敗(保証金不足)" : GoTo EndFunction
                End If
                i = InStr(html, "買付余力が不足しています", CompareMethod.Text)
                If i <> 0 Then
                    DebugPrint("ClassOkasanE::OrderExitT R:028", "Log.txt")
                    If m_option_余力不足時中断 Then
                        DebugMsgBox("買付余力不足のため中断します。", MsgBoxStyle.Exclamation, "")
                        result = -2
                    Else
                        result = -1
                    End If
                    mess = "失敗(余力不足)" : GoTo EndFunction
                End If
                i = InStr(html, "この銘柄のお取引は制限されています", CompareMethod.Text)
                If i <> 0 Then
                    DebugPrint("ClassOkasanE::OrderExitT R:029", "Log.txt")
                    result = -1 : mess = "失敗(信用制限)" : GoTo EndFunction
                End If
                i = InStr(html, "注文数量が売却可能数量を超え", CompareMethod.Text)
                If i <> 0 Then
                    DebugPrint("ClassOkasanE::OrderExitT R:029-1", "Log.txt")
                    result = -1 : mess = "失敗(株数過多)" : GoTo EndFunction
                End If
                i = InStr(html, "注文数量が返済可能数量を超", CompareMethod.Text)
                If i <> 0 Then
                    DebugPrint("ClassOkasanE::OrderExitT R:029-2", "Log.txt")
                    result = -1 : mess = "失敗(返済可能数量超え)" : GoTo EndFunction
                End If
                i = InStr(html, "売却可能な現物預りがありません", CompareMethod.Text)
                If i <> 0 Then
                    DebugPrint("ClassOkasanE::OrderExitT R:029-3", "Log.txt")
                    result = -1 : mess = "失敗(保有銘柄なし/売却可能数量超え)" : GoTo EndFunction
                End If

                i = InStr(html, "注文数量が売却可能数量を超えています", CompareMethod.Text)
                If i <> 0 Then
                    DebugPrint("ClassOkasanE::OrderExitT R:029-3", "Log.txt")
                    result = -1 : mess = "失敗(売却可能数量を超えています)" : GoTo EndFunction
                End If

                DebugPrint("ClassOkasanE::OrderExitT R:030", "Log.txt")
                ' A page with no prompt and none of the known error texts falls back to a generic
                ' failure that keeps result 0.
                mess = "失敗(発注条件指定エラー)" : GoTo EndFunction
            End If

            ' テストモードはここで終わり
            If m_option_OrderVisualConfirm Then
                DebugPrint("ClassOkasanE::OrderExitT 注文目視確認", "Log.txt")
                ' When visual confirmation is enabled and the user cancels, the order stops with
                ' -2 before the password is entered.
                If Not Await ConfirmOrderVisualAsync(32) Then
                    DebugPrint("ClassOkasanE::OrderExitT 注文目視確認キャンセル", "Log.txt")
                    mess = "中断(注文目視確認キャンセル)" : result = -2 : GoTo EndFunction
                End If
            End If

            ' In test mode the order stops at the confirmation page and reports テスト成功 without
            ' sending it.
            If Not m_option_Testmode Then

                DebugPrint("ClassOkasanE::OrderExitT R:031", "Log.txt")
                ' m_pin is escaped before it is placed inside the single-quoted JavaScript string,
                ' so quotes in the password cannot end the string early.
                Await view2.ExecuteScriptAsync(
                    "document.getElementsByName('trhkPswd')[0].value='" & EscapeJavaScriptString(m_pin) & "';"
                )

                Await view2.ExecuteScriptAsync(
                    "e=document.getElementsByName('buttonAccept')[0];" &
                    "var evt = document.createEvent('MouseEvents');" &
                    "evt.initEvent('click', false, true);" &
                    "e.dispatchEvent(evt);"
                )
                Await EdgeComplete("", 0, 0)
                Sleep(m_option_sleep)

                html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))

                DebugPrint("ClassOkasanE::OrderExitT R:032", "Log.txt")
                ' Success is recognised only by the acceptance text on the page shown after the
                ' order button.
                i = InStr(html, "下記の内容で、ご注文を受け付けました", CompareMethod.Text)
                If i <> 0 And Not IsDBNull(i) Then
                    DebugPrint("ClassOkasanE::OrderExitT R:034", "Log.txt")
                    result = 1 : mess = "成功"
                    GoTo EndFunction

                End If

                DebugPrint("ClassOkasanE::OrderExitT R:035", "Log.txt")
                ' Without the acceptance text, Check_ErrorDisplay is asked for a page error; a
                ' nonempty errmess goes into mess, otherwise a generic failure text is used, and
                ' result is 0 either way.
                Await Check_ErrorDisplay()

                If errmess <> "" Then

                    DebugPrint("ClassOkasanE::OrderEntryTT R:0351", "Log.txt")
                    mess = "失敗(" & errmess & ")"

                Else
                    mess = "失敗(銘柄検索)"
                End If

                result = 0
            Else
                DebugPrint("ClassOkasanE::OrderExitT R:036", "Log.txt")
                result = 1 : mess = "テスト成功" : Sleep(m_option_sleep)
            End If

        Catch ex As Exception
            DebugPrint("ClassOkasanE::OrderExitT R:037", "Log.txt")
            ' Any exception sets ReturnCd to 8 and FinishSW to 1 here, and then leaves directly,
            ' skipping EndFunction; mess holds the text returned by HandleOrderException.
            ReturnCd = 8
            mess = HandleOrderException("OrderExitT", "手仕舞い処理", ex, True, True)
            FinishSW = 1
            Exit Function
        End Try

EndFunction:
        DebugPrint("ClassOkasanE::OrderExitT R:038", "Log.txt")
        ' FinishSW is set to 1 on every path that ends at EndFunction, just as the exception
        ' handler does.
        FinishSW = 1
    End Function

End Class
