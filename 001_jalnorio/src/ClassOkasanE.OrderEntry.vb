' Places one stock order by driving a brokerage web page inside a WebView2 control. The method
' normalizes the inputs and makes sure a logged-in session is on the order menu. It then searches
' the stock code, opens the cash, odd-lot or margin order form, and fills quantity, execution
' condition, prices, expiry, margin type and account type before pressing confirm. The
' confirmation page text decides between success and one of many failure messages, and outside
' test mode the trading password is submitted and the acceptance page checked. The outcome is
' reported only through shared state: result, the mess text, and FinishSW, which both the normal
' end and the exception handler set to 1.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Microsoft.Web.WebView2
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.Web

Partial Public Class ClassOkasanE
    Inherits ClassBase
    Implements IClassOkasanE

    ''' <summary>
    ''' aNum is signed: its absolute value is the share count, and for margin orders a value of zero
    ''' or more selects a new buy while a negative value selects a new sell. aValue is the order or
    ''' trigger price. a逆指値発動後指値 is the limit price used after a stop triggers, where 0 means no
    ''' limit for plain 逆指. a注文期限 is honoured only for 指値 and 逆指. a口座 is "特定", "一般" or empty to
    ''' leave the account choice alone.
    ''' </summary>
    Async Function OrderEntryT(ByVal aCode, ByVal aMarket, ByVal aNum, ByVal a執行, ByVal aValue, ByVal a取引区分, ByVal a逆指値発動後指値, ByVal a注文期限, ByVal a口座) As Task

        DebugPrint("ClassOkasanE::OrderEntryT R:000", "Log.txt")

        ' When AssignForm returns True, the WebView is initialized here, before any script is run
        ' against view2 below.
        If AssignForm("岡三", m_userid, m_pass, m_meigi, Me) Then
            Await InitializeAsync()
        End If
        ' After conversion, only "t", "q" or an empty market is accepted. Any other value sets
        ' result to -1 and jumps straight to OrderEnd, skipping the whole browser sequence.
        aMarket = ConvMarketCode(aMarket)
        If Not (aMarket = "t" Or aMarket = "q" Or aMarket = "") Then
            DebugPrint("ClassOkasanE::OrderEntryT R:001", "Log.txt")
            result = -1
            Excelを手前に設定()
            mess = "失敗(市場不正)"
            GoTo OrderEnd
        End If

        ' The trading type and execution condition are converted to the exact texts that the
        ' branches below compare against, such as "現物", "単元未満株", "制度", "指値" and "逆指引成".
        a取引区分 = Conv取引区分(a取引区分)

        a執行 = Conv執行条件(a執行, True)
        ' A missing or DBNull price becomes 0, so later Trim calls and string building never see
        ' Nothing. For example, a 成行 order passed with no price still gets through.
        If IsNothing(aValue) Or IsDBNull(aValue) Then
            aValue = 0
        End If

        Dim i As Integer

        Try

            ' The loop body runs only once. Every branch ends in Exit While, the test-mode tail
            ' included, so Exit While works as a structured early exit to OrderEnd, carrying
            ' whatever result and mess were set just before it.
            While True
                ' A hidden form is treated as having no session, so LoginT runs first. A ReturnCd
                ' other than 1, or a mess other than "成功", ends the order with -2.
                If Not Form.Visible Then
                    DebugPrint("ClassOkasanE::OrderEntryT R:002", "Log.txt")
                    Await LoginT()
                    ' ReturnCd 8 from LoginT, like any other failed login (another code, or a
                    ' failure text left in mess), ends the order with -2.
                    If ReturnCd = 8 Then
                        result = -2
                        Exit While
                    ElseIf ReturnCd <> 1 Or mess <> "成功" Then
                        result = -2
                        Exit While
                    End If
                    ' Pauses for m_option_sleep milliseconds after each navigation, giving the
                    ' page time to settle before the next script touches it.
                    System.Threading.Thread.Sleep(m_option_sleep)
                Else

                    ' A visible form whose address is still inside the trading site only needs the
                    ' 取引 link clicked, followed by a wait for the cash-buy order page. Any other
                    ' address means the session was lost, so LoginT runs again with the same -2
                    ' rules.
                    DebugPrint("ClassOkasanE::OrderEntryT R:003", "Log.txt")
                    If InStr(view2.CoreWebView2.Source, "https://trading.okasan-online.co.jp/web/", CompareMethod.Text) > 0 Then
                        Await view2.ExecuteScriptAsync("document.querySelector('a[title=""取引""]').click();")
                        Await EdgeComplete("現物買注文", 0, 0)
                        System.Threading.Thread.Sleep(m_option_sleep)
                    Else
                        Await LoginT()
                        If ReturnCd = 8 Then
                            result = -2
                            Exit While
                        ElseIf ReturnCd <> 1 Or mess <> "成功" Then
                            result = -2
                            Exit While
                        End If
                        System.Threading.Thread.Sleep(m_option_sleep)
                    End If
                End If

                ' The stock code is escaped before it goes into the script literal. The search
                ' button then gets a synthetic MouseEvents click, and the wait is for the text
                ' ">現物買<" on the search result page.
                Await view2.ExecuteScriptAsync("document.getElementsByName('gmnyuMigrNyuryk')[0].value='" & EscapeJavaScriptString(aCode) & "';")
                Await view2.ExecuteScriptAsync("e=document.getElementsByName('buttonSearch')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await EdgeComplete(">現物買<", 0, 0)
                System.Threading.Thread.Sleep(m_option_sleep)


                '銘柄チェック 単一銘柄の場合は発注画面に、それ以外は銘柄選択画面に
                html = Replace(ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;")), """", "")
                ' The body HTML was stored with every double quote removed, so attribute tests
                ' below are written as title=現物買 without quotes. ReturnCd 8 after the search wait
                ' is handled as a failed search. A "no matching stock" page gives -1, and any
                ' other page uses the error text from Check_ErrorDisplay when there is one.
                If ReturnCd = 8 Then
                    If InStr(html, "対象銘柄はありません", CompareMethod.Text) <> 0 Then
                        mess = "失敗(対象銘柄なし)"
                        result = -1
                        Exit While
                    Else
                        Await Check_ErrorDisplay()
                        If Not errmess = "" Then
                            DebugPrint("ClassOkasanE::OrderEntryTT R:004", "Log.txt")
                            mess = "失敗(" & errmess & ")"
                        Else
                            mess = "失敗(銘柄検索)"
                        End If
                        result = -1
                        Exit While
                    End If
                End If

                ' Picks the order link. 現物 and 単元未満株 need their own link on the page or fail with
                ' -1. Any other trading type is margin, chosen by the sign of aNum. If the
                ' matching margin link is missing, nothing is clicked here, and the wait below
                ' decides the outcome.
                If a取引区分 = "現物" And InStr(html, "title=現物買", CompareMethod.Text) > 0 Then
                    DebugPrint("ClassOkasanE::OrderEntryT R:0041", "Log.txt")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('a[title=""現物買""]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                ElseIf a取引区分 = "現物" Then
                    result = -1 : mess = "失敗(現物買不可)"
                    Exit While
                ElseIf a取引区分 = "単元未満株" And InStr(html, "title=単未買", CompareMethod.Text) > 0 Then
                    DebugPrint("ClassOkasanE::OrderEntryT R:0042", "Log.txt")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('a[title=""単未買""]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                ElseIf a取引区分 = "単元未満株" Then
                    result = -1 : mess = "失敗(単未買不可)"
                    Exit While
                ElseIf aNum >= 0 And InStr(html, "title=信用新規買", CompareMethod.Text) > 0 Then
                    DebugPrint("ClassOkasanE::OrderEntryT R:005", "Log.txt")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('a[title=""信用新規買""]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                ElseIf aNum < 0 And InStr(html, "title=信用新規売", CompareMethod.Text) > 0 Then
                    DebugPrint("ClassOkasanE::OrderEntryT R:006", "Log.txt")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('a[title=""信用新規売""]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                End If

                Await EdgeComplete("注文確認画面へ", 0, 0)
                System.Threading.Thread.Sleep(m_option_sleep)

                ' If the wait for the 注文確認画面へ button ends with ReturnCd 8, the order form never
                ' opened. The method gives -2 and shows a message box saying processing stops,
                ' such as during maintenance hours.
                If ReturnCd = 8 Then
                    result = -2 : mess = "失敗(注文メニューに移動できません)"

                    DebugMsgBox("注文メニューに移動できません。メンテナンス時間の可能性があります。処理を中断します。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    Exit While
                End If


                '2022/3/12以降の仕様によるチェックBOX選択処理
                If a取引区分 = "単元未満株" Then
                    ' The odd-lot path only fills the quantity and clicks the tngnmmnKbTrhkDuiFlg
                    ' checkbox. Price, execution condition, expiry, margin type and account
                    ' handling are all skipped, and it continues at the common confirm step after
                    ' end_of_Web口座区分処理.
                    DebugPrint("ClassOkasanE::OrderEntryT R:007", "Log.txt")
                    ' Str gives a leading space for positive numbers, which Trim removes, and
                    ' Math.Abs drops the sign. For example, an aNum of -300 is written as "300".
                    Await view2.ExecuteScriptAsync("document.getElementsByName('chumnSuryu')[0].value='" & Trim(Str(Math.Abs(aNum))) & "';")
                    Await view2.ExecuteScriptAsync("e=document.getElementsByName('tngnmmnKbTrhkDuiFlg')[0].click();")
                Else

                    ' With automatic limit adjustment on, the order page text is read with commas
                    ' and quotes removed. The price limit range is then cut out around the (制限値幅)
                    ' label. The lower bound ends at ～, and the upper bound ends at 円, searched
                    ' from position n of the label.
                    If m_option_指値自動調整 Then

                        'まず注文画面情報を取得する
                        txt = Await view2.ExecuteScriptAsync("document.querySelector('body').innerText;")

                        txt = Trim(Trimz(txt))
                        txt = Replace(txt, ",", "")
                        txt = Replace(txt, """", "")
                        Dim n As Integer = InStr(txt, "(制限値幅)", CompareMethod.Text)
                        Dim min_price As Double = cutoff(txt, "(制限値幅)", "～", 1, 0, 0)
                        Dim max_price As Double = cutoff(txt, "～", "円", n, 0, 0)

                        DebugPrint("ClassOkasanE::OrderEntryT   R:D008", "Log.txt")

                        ' Only the limit-style conditions and plain 逆指 go through an adjuster.
                        ' 逆指引成, 逆指引指 and 逆指不成 are not adjusted. The prices written to the form
                        ' further down are whatever aValue and a逆指値発動後指値 hold after this step.
                        Select Case a執行
                            Case "指値", "寄指", "引指", "指成", "不成"
                                指値自動調整(aValue, a執行, aNum, max_price, min_price)
                            Case "逆指"
                                逆指値自動調整(aValue, a逆指値発動後指値, a執行, aNum, max_price, min_price)
                        End Select

                    End If

                    DebugPrint("ClassOkasanE::OrderEntryT R:009", "Log.txt")
                    ' The margin and cash paths write the quantity the same way as the odd-lot
                    ' path, always unsigned.
                    Await view2.ExecuteScriptAsync("document.getElementsByName('chumnSuryu')[0].value='" & Trim(Str(Math.Abs(aNum))) & "';")

                    DebugPrint("ClassOkasanE::OrderEntryT R:010", "Log.txt")

                    ' exeJuknKbn is a radio group. Index 0 is the limit group, whose variant goes
                    ' in selectA and whose price goes in chumnTnk. Index 1 is the market group,
                    ' whose variant goes in selectB. Index 2 is the stop group. The radio is
                    ' clicked before the select is set, so the select belongs to the active group.
                    Select Case a執行
                        Case "成行"
                            DebugPrint("ClassOkasanE::OrderEntryT R:011", "Log.txt")
                            Await view2.ExecuteScriptAsync("e=document.getElementsByName('exeJuknKbn')[1];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                            Await view2.ExecuteScriptAsync("document.querySelector('select#selectB').value='TSUUJOU';")

                        Case "寄成"
                            DebugPrint("ClassOkasanE::OrderEntryT R:012", "Log.txt")
                            Await view2.ExecuteScriptAsync("e=document.getElementsByName('exeJuknKbn')[1];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                            Await view2.ExecuteScriptAsync("document.querySelector('select#selectB').value='YORINARI';")

                        Case "引成"
                            DebugPrint("ClassOkasanE::OrderEntryT R:013", "Log.txt")
                            Await view2.ExecuteScriptAsync("e=document.getElementsByName('exeJuknKbn')[1];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                            Await view2.ExecuteScriptAsync("document.querySelector('select#selectB').value='HIKENARI';")

                        Case "指値"
                            DebugPrint("ClassOkasanE::OrderEntryT R:014", "Log.txt")
                            Await view2.ExecuteScriptAsync("e=document.getElementsByName('exeJuknKbn')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                            Await view2.ExecuteScriptAsync("document.querySelector('select#selectA').value='TSUUJOU';")
                            ' Under Option Strict Off, Trim turns the numeric price into a string,
                            ' which is escaped before being put in the script literal.
                            Await view2.ExecuteScriptAsync("document.getElementsByName('chumnTnk')[0].value='" & EscapeJavaScriptString(Trim(aValue)) & "';")

                        Case "寄指"
                            DebugPrint("ClassOkasanE::OrderEntryT R:015", "Log.txt")
                            Await view2.ExecuteScriptAsync("e=document.getElementsByName('exeJuknKbn')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                            Await view2.ExecuteScriptAsync("document.querySelector('select#selectA').value='YORISASHI';")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('chumnTnk')[0].value='" & EscapeJavaScriptString(Trim(aValue)) & "';")

                        Case "引指"
                            DebugPrint("ClassOkasanE::OrderEntryT R:016", "Log.txt")
                            Await view2.ExecuteScriptAsync("e=document.getElementsByName('exeJuknKbn')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                            Await view2.ExecuteScriptAsync("document.querySelector('select#selectA').value='HIKESASHI';")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('chumnTnk')[0].value='" & EscapeJavaScriptString(Trim(aValue)) & "';")

                        Case "不成"
                            DebugPrint("ClassOkasanE::OrderEntryT R:017", "Log.txt")
                            Await view2.ExecuteScriptAsync("e=document.getElementsByName('exeJuknKbn')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                            Await view2.ExecuteScriptAsync("document.querySelector('select#selectA').value='FUNARI';")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('chumnTnk')[0].value='" & EscapeJavaScriptString(Trim(aValue)) & "';")

                        Case "指成"
                            DebugPrint("ClassOkasanE::OrderEntryT R:018", "Log.txt")
                            Await view2.ExecuteScriptAsync("e=document.getElementsByName('exeJuknKbn')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                            Await view2.ExecuteScriptAsync("document.querySelector('select#selectA').value='FUNARI';")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('chumnTnk')[0].value='" & EscapeJavaScriptString(Trim(aValue)) & "';")

                        ' For every stop variant, the trigger price goes into limitorderC. The
                        ' trigger direction radio trgHtdJuknKbn is index 0 when aNum is zero or
                        ' more and index 1 when it is negative, matching the buy or sell side.
                        Case "逆指", "逆指引成", "逆指引指", "逆指不成"
                            DebugPrint("ClassOkasanE::OrderEntryT R:019", "Log.txt")
                            Await view2.ExecuteScriptAsync("e=document.getElementsByName('exeJuknKbn')[2];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                            Await view2.ExecuteScriptAsync("document.querySelector('input#limitorderC').value='" & EscapeJavaScriptString(Trim(aValue)) & "';")
                            If aNum >= 0 Then
                                Await view2.ExecuteScriptAsync("e=document.getElementsByName('trgHtdJuknKbn')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                            Else
                                Await view2.ExecuteScriptAsync("e=document.getElementsByName('trgHtdJuknKbn')[1];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                            End If
                            ' What happens after the trigger: tkshExeJuknKbn index 0 is a limit at
                            ' a逆指値発動後指値, and index 1 is the no-limit choice. For example, 逆指 with
                            ' a post-trigger price of 0 picks index 1. 逆指引成 picks index 1 and sets
                            ' selectG. 逆指引指 and 逆指不成 pick index 0 with the price and set selectF.
                            If a執行 = "逆指" Then
                                If a逆指値発動後指値 <> 0 Then
                                    Await view2.ExecuteScriptAsync("e=document.getElementsByName('tkshExeJuknKbn')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                                    Await view2.ExecuteScriptAsync("document.getElementsByName('tkshChumnTnk')[0].value='" & EscapeJavaScriptString(Trim(a逆指値発動後指値)) & "';")
                                Else
                                    Await view2.ExecuteScriptAsync("e=document.getElementsByName('tkshExeJuknKbn')[1];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                                End If
                            ElseIf a執行 = "逆指引成" Then
                                Await view2.ExecuteScriptAsync("e=document.getElementsByName('tkshExeJuknKbn')[1];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                                Await view2.ExecuteScriptAsync("document.querySelector('select#selectG').value='HIKENARI';")
                            ElseIf a執行 = "逆指引指" Then
                                Await view2.ExecuteScriptAsync("e=document.getElementsByName('tkshExeJuknKbn')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                                Await view2.ExecuteScriptAsync("document.getElementsByName('tkshChumnTnk')[0].value='" & EscapeJavaScriptString(Trim(a逆指値発動後指値)) & "';")
                                Await view2.ExecuteScriptAsync("document.querySelector('select#selectF').value='HIKESASHI';")
                            ElseIf a執行 = "逆指不成" Then
                                Await view2.ExecuteScriptAsync("e=document.getElementsByName('tkshExeJuknKbn')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                                Await view2.ExecuteScriptAsync("document.getElementsByName('tkshChumnTnk')[0].value='" & EscapeJavaScriptString(Trim(a逆指値発動後指値)) & "';")
                                Await view2.ExecuteScriptAsync("document.querySelector('select#selectF').value='FUNARI';")
                            End If

                        ' Any execution condition not listed above fails with -1 before expiry,
                        ' margin or account fields are touched.
                        Case Else
                            DebugPrint("ClassOkasanE::OrderEntryT R:020", "Log.txt")
                            result = -1 : mess = "失敗(執行条件不正)"
                            Exit While
                    End Select

                    ' An expiry date is accepted only for 指値 and 逆指. The third expiry radio is
                    ' clicked, and the date is written only if its text appears in the date
                    ' select's HTML, so it must match an offered option exactly. Otherwise the
                    ' order fails with -1.
                    If a注文期限 <> "" Then
                        If a執行 = "指値" Or a執行 = "逆指" Then
                            Await view2.ExecuteScriptAsync("e=document.getElementsByName('chumnKknEigyuYmdKbn')[2];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                            html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.getElementsByName('chumnKknEigyuYmd')[0].outerHTML;"))
                            If InStr(html, a注文期限, CompareMethod.Text) > 0 Then
                                Await view2.ExecuteScriptAsync("document.getElementsByName('chumnKknEigyuYmd')[0].value='" + EscapeJavaScriptString(a注文期限) + "';")
                            Else
                                result = -1
                                mess = "失敗(注文期限エラー 指定できない日付)"
                                Exit While
                            End If
                        Else
                            result = -1
                            mess = "失敗(注文期限エラー 指値/逆指以外は無効)"
                            Exit While
                        End If

                    End If


                    ' For margin orders, the cell after the 信用取引区分 header must contain the
                    ' requested type's text, or the order fails with -1. A radio is clicked only
                    ' when the cell holds an input, meaning a choice is offered. When only one
                    ' type is shown as text, it is accepted as is.
                    If a取引区分 <> "現物" Then


                        html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))

                        '信用取引区分取得
                        Dim pos As Integer = InStr(html, "<th>信用取引区分</th>", CompareMethod.Text)
                        html = cutoff(html, "<td>", "</td>", pos, 0, 0)
                        If InStr(html, a取引区分, CompareMethod.Text) > 0 Then
                            If InStr(html, "<input", CompareMethod.Text) > 0 Then
                                If a取引区分 = "制度" Then
                                    Await view2.ExecuteScriptAsync("document.querySelector('#TrdStkMgnBuyInputSnu_RadioS').click();")
                                ElseIf a取引区分 = "無期限" Then
                                    Await view2.ExecuteScriptAsync("document.querySelector('#TrdStkMgnBuyInputAzk_radioJ').click();")
                                End If
                            End If
                        Else
                            mess = "失敗(取引区分不正)"
                            result = -1
                            Exit While
                        End If

                    End If


                    ' ExecuteScriptAsync returns JSON text, so the length assigned to an Integer
                    ' relies on Option Strict Off conversion. Each returned value has its JSON
                    ' quotes stripped before it is compared with TOKUTEI or IPPAN.
                    If a口座 <> "" Then
                        '口座区分チェックボックス検索処理追加 2023/1/8
                        'チェックボックスのパラメータ name="tktiazkrKbn" が何番目にあるか探す
                        Dim fl As Integer = 0 : Dim length As Integer
                        length = Await view2.ExecuteScriptAsync("document.getElementsByName('tktiazkrKbn').length;")
                        ' With no account checkboxes on the page, account selection is skipped
                        ' entirely rather than treated as an error.
                        If length <= 0 Then GoTo end_of_Web口座区分処理
                        For i = 0 To length - 1
                            txt = Replace(Await view2.ExecuteScriptAsync("document.getElementsByName('tktiazkrKbn')[" & i & "].value;"), """", "")
                            If a口座 = "特定" And txt = "TOKUTEI" Then
                                Await view2.ExecuteScriptAsync("document.getElementsByName('tktiazkrKbn')[" & i & "].click();")
                                fl = 1
                            ElseIf a口座 = "一般" And txt = "IPPAN" Then
                                Await view2.ExecuteScriptAsync("document.getElementsByName('tktiazkrKbn')[" & i & "].click();")
                                fl = 1
                            End If
                        Next i
                        ' A requested account type that matched no checkbox gives -2, shows a
                        ' message box, and stops the processing.
                        If fl = 0 Then
                            DebugPrint("ClassOkasanE::OrderEntryT R:0201", "Log.txt")
                            result = -2 : mess = "失敗(口座区分不正)"
                            DebugMsgBox("口座区分に誤りがあります。処理を中断します。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                            Exit While
                        End If
                    End If

                End If
' The odd-lot path, the filled margin or cash form, and the no-checkbox case all join here for the
' common confirm step.
end_of_Web口座区分処理:

                ' A click toggles a checkbox, so each of these two flags must be clicked exactly
                ' once per order form.
                Await view2.ExecuteScriptAsync("document.getElementsByName('leverageMigrKknnFlg')[0].click();") 'レバレッジ抑制フラグ解除発注
                Await view2.ExecuteScriptAsync("document.getElementsByName('insiderKknnFlg')[0].click();") 'インサイダー登録外銘柄登録

                DebugPrint("ClassOkasanE::OrderEntryT R:021", "Log.txt")

                ' The confirm button is pressed and the wait uses no marker text. The resulting
                ' body HTML keeps its quotes and is checked for the password prompt that only the
                ' confirmation page shows.
                Await view2.ExecuteScriptAsync("e=document.getElementsByName('buttonConfirm')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await EdgeComplete("", 0, 0)
                System.Threading.Thread.Sleep(m_option_sleep)

                html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))


                If InStr(html, "取引パスワード」を入力し「注文発注」ボタンを押してください") <> 0 Then
                    DebugPrint("ClassOkasanE::OrderEntryT R:022", "Log.txt")
                    result = 1 : mess = "成功"
                Else
                    ' Without the password prompt, known error texts are tested in order, and the
                    ' first match sets mess. 受付時間外 gives -2 with a message box, 取引規制 gives 0, and
                    ' 売買単位 gives -1. The three shortage texts give -2 when m_option_余力不足時中断 is on,
                    ' otherwise -1. The other texts keep the 0 set here, and unmatched pages end
                    ' as 発注条件指定エラー.
                    result = 0

                    i = InStr(html, "指定された取引はただいま受付時間外のため、お取扱いできません。", CompareMethod.Text)
                    If i <> 0 Then
                        result = -2
                        DebugMsgBox("受付時間外のため、処理を中断します", MsgBoxStyle.Exclamation, "")
                        mess = "失敗(受付時間外)"
                        Exit While
                    End If
                    i = InStr(html, "該当の取引は規制されています", CompareMethod.Text)
                    If i <> 0 Then
                        DebugPrint("ClassOkasanE::OrderEntryT R:023", "Log.txt")
                        result = 0
                        mess = "失敗(取引規制)"
                        Exit While
                    End If
                    i = InStr(html, "株数は売買単位で入力してください。", CompareMethod.Text)
                    If i <> 0 Then
                        DebugPrint("ClassOkasanE::OrderEntryT R:024", "Log.txt")
                        result = -1
                        mess = "失敗(売買単位不正)"
                        Exit While
                    End If
                    i = InStr(html, "注文単価を入力してください", CompareMethod.Text)
                    If i <> 0 Then
                        DebugPrint("ClassOkasanE::OrderEntryT R:025", "Log.txt")
                        mess = "失敗(注文単価の指定なし)"
                        Exit While
                    End If
                    i = InStr(html, "単価は制限値幅の範囲内で入力してください", CompareMethod.Text)
                    If i <> 0 Then
                        DebugPrint("ClassOkasanE::OrderEntryT R:0251", "Log.txt")
                        mess = "失敗(値幅制限エラー)"
                        Exit While
                    End If
                    i = InStr(html, "価格は呼値単位で入力してください", CompareMethod.Text)
                    If i <> 0 Then
                        DebugPrint("ClassOkasanE::OrderEntryT R:026", "Log.txt")
                        mess = "失敗(呼値エラー)"
                        Exit While
                    End If
                    i = InStr(html, "保証金が不足しています", CompareMethod.Text)
                    If i <> 0 Then
                        DebugPrint("ClassOkasanE::OrderEntryT R:027", "Log.txt")
                        If m_option_余力不足時中断 Then
                            DebugMsgBox("保証金不足のため中断します。", vbExclamation, "")
                            result = -2
                        Else
                            result = -1
                        End If
                        mess = "失敗(保証金不足)"
                        Exit While
                    End If
                    i = InStr(html, "現金新規建余力が不足", CompareMethod.Text)
                    If i <> 0 Then
                        DebugPrint("ClassOkasanE::OrderEntryT R:027-1", "Log.txt")
                        If m_option_余力不足時中断 Then
                            DebugMsgBox("余力不足のため中断します。", vbExclamation, "")
                            result = -2
                        Else
                            result = -1
                        End If
                        mess = "失敗(余力不足)"
                        Exit While
                    End If
                    i = InStr(html, "買付余力が不足しています", CompareMethod.Text)
                    If i <> 0 Then
                        DebugPrint("ClassOkasanE::OrderEntryT R:028", "Log.txt")
                        If m_option_余力不足時中断 Then
                            DebugMsgBox("買付余力不足のため中断します。", vbExclamation, "")
                            result = -2
                        Else
                            result = -1
                        End If
                        mess = "失敗(買付余力不足)"
                        Exit While
                    End If
                    i = InStr(html, "この銘柄のお取引は制限されています", CompareMethod.Text)
                    If i <> 0 Then
                        DebugPrint("ClassOkasanE::OrderEntryT R:029", "Log.txt")
                        mess = "失敗(信用制限)"
                        Exit While
                    End If
                    i = InStr(html, "株数は単元数量未満で入力してください", CompareMethod.Text)
                    If i <> 0 Then
                        DebugPrint("ClassOkasanE::OrderEntryT R:0291", "Log.txt")
                        mess = "失敗(株数が単元数量以上)"
                        Exit While
                    End If
                    i = InStr(html, "指定された銘柄はお取扱いできません", CompareMethod.Text)
                    If i <> 0 Then
                        DebugPrint("ClassOkasanE::OrderEntryT R:0292", "Log.txt")
                        mess = "失敗(取扱対象でない銘柄)"
                        Exit While
                    End If

                    DebugPrint("ClassOkasanE::OrderEntryT R:030", "Log.txt")
                    mess = "失敗(発注条件指定エラー)"
                    Exit While

                End If

                ' 注文目視確認（省略可能オプション）
                If m_option_OrderVisualConfirm Then
                    ' With visual confirmation on, the user is asked before the password is
                    ' submitted. A negative answer ends with -2 and an interrupted message, so
                    ' nothing is sent.
                    DebugPrint("ClassOkasanE::OrderEntryT 注文目視確認", "Log.txt")
                    If Not Await ConfirmOrderVisualAsync(32) Then
                        DebugPrint("ClassOkasanE::OrderEntryT 注文目視確認キャンセル", "Log.txt")
                        mess = "中断(注文目視確認キャンセル)"
                        result = -2
                        Exit While
                    End If
                End If

                ' Outside test mode, the escaped m_pin is typed as the trading password and the
                ' accept button is pressed. Success is recognized only by the order-accepted text
                ' on the following page. Any other page fails with -1, using errmess from
                ' Check_ErrorDisplay when it is set.
                If Not m_option_Testmode Then

                    DebugPrint("ClassOkasanE::OrderEntryT R:031", "Log.txt")
                    Await view2.ExecuteScriptAsync("document.getElementsByName('trhkPswd')[0].value='" & EscapeJavaScriptString(m_pin) & "';")
                    Await view2.ExecuteScriptAsync("e=document.getElementsByName('buttonAccept')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await EdgeComplete("", 0, 0)
                    System.Threading.Thread.Sleep(m_option_sleep)


                    html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))


                    '成功
                    DebugPrint("ClassOkasanE::OrderEntryT R:032", "Log.txt")
                    i = InStr(html, "下記の内容で、ご注文を受け付けました", CompareMethod.Text)
                    If i <> 0 And Not IsDBNull(i) Then
                        DebugPrint("ClassOkasanE::OrderEntryT R:034", "Log.txt")
                        result = 1 : mess = "成功" : Exit While
                    Else
                        'エラー処理
                        DebugPrint("ClassOkasanE::OrderEntryT R:035", "Log.txt")
                        Await Check_ErrorDisplay()

                        If errmess <> "" Then
                            DebugPrint("ClassOkasanE::OrderEntryTT R:0351", "Log.txt")
                            mess = "失敗(" & errmess & ")"
                        Else
                            mess = "失敗(銘柄検索)"
                        End If
                        result = -1 : Exit While
                    End If

                End If

                ' Reached only in test mode. The order is filled and confirmed but never
                ' submitted, and this counts as result 1 with the message テスト成功.
                DebugPrint("ClassOkasanE::OrderEntryT R:036", "Log.txt")
                result = 1 : mess = "テスト成功"
                System.Threading.Thread.Sleep(m_option_sleep)
                Exit While

            End While

        Catch ex As Exception

            DebugPrint("ClassOkasanE::OrderEntryT R:040", "Log.txt")

            ' An exception inside the Try sets ReturnCd to 8, takes mess from
            ' HandleOrderException, and sets FinishSW itself, because Exit Function skips
            ' OrderEnd. result keeps whatever value it had when the exception was raised.
            ReturnCd = 8
            mess = HandleOrderException("OrderEntryT", "発注処理", ex, True, True)
            FinishSW = 1
            Exit Function

        End Try

' Reached by the market check's GoTo and by every Exit While, so FinishSW is set to 1 once for all
' of these endings.
OrderEnd:
        DebugPrint("ClassOkasanE::OrderEntryT R:041", "Log.txt")
        FinishSW = 1

    End Function

End Class
