' Places a closing order on a broker's US stock site by driving an embedded WebView2 browser. A
' cash holding is sold when a取引区分 is 現物, and a margin position is repaid for 信用 and 制度. OrderExitT
' checks its arguments, makes sure a logged-in session reaches the US stock top page (calling
' LoginT when it cannot), fills the order form through injected JavaScript, submits to the
' confirmation page, and maps known page messages to an outcome. The outcome is reported through
' the shared fields result (1 success, 0 failure, -1 rejected argument or order, -2 abort) and
' mess, while ReturnCd is read after each awaited navigation helper. Option Compare Text makes the
' string comparisons, InStr calls and Like patterns here case-insensitive.
Option Compare Text

Imports System.Text.RegularExpressions
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json
Imports System.Threading
Imports System.Windows.Forms

Partial Public Class ClassRakutenUS
    Inherits ClassBase
    '------------------------------------------------------------------
    '   CLASS:ClassRakutenUS SUB:OrderExitT
    '------------------------------------------------------------------
    Public Async Function OrderExitT(
             ByVal aTicker As Object,      ' トレードコード
             ByVal aNum As Object,         ' 発注株数
             ByVal a執行 As Object,        ' 執行： "指値" or "成行" or "逆指"
             ByVal aValue As Object,        ' 指定価格
             ByVal a取引区分 As Object,     ' 取引区分: "現物", "信用", "制度"
             ByVal a逆指値発動後執行 As Object, ' 逆指値発動後執行: "指値" or "成行", IF aExec = "逆指" の時のみ
             ByVal a逆指値発動後指値 As Object, ' 逆指値発動後指値: Int, IF aExec = "逆指" の時のみ
             ByVal a注文期限 As Object,       ' 注文期限: YYYYMMDD
             ByVal a預かり区分 As Object,    ' 預かり区分: "一般", "特定", 省略の場合 "特定"
             ByVal a決済方法 As Object      ' 決済方法: "外貨決済", "円貨決済"
    ) As Task
        ' The DebugPrint markers R:xxx trace progress into Log.txt, so the last marker logged
        ' shows how far a failed run got. R:900 marks the normal exit and R:999 the exception
        ' path.
        Call DebugPrint("OrderExitT R:000", "Log.txt")
        ' The Do ... Loop While (0) runs exactly once. Any failure can leave with Exit Do and
        ' still reach the closing log line and FinishSW = 1.
        Do
            ' When AssignForm returns True, InitializeAsync is awaited before the shared form and
            ' its browser are used.
            If ModuleUnion.AssignForm("楽天", m_userid, m_pass, m_meigi, Me) Then
                Await ModuleUnion.InitializeAsync()
            End If

            ' An empty account type defaults to 特定 before validation, so the account check below
            ' only rejects unknown non-empty values.
            If a預かり区分 = "" Then
                a預かり区分 = "特定"
            End If
            ModuleUnion.Form.Activate()
            Call DebugPrint("OrderExitT R:009", "Log.txt")
            ' All argument checks run before any page is touched, and each rejected value ends the
            ' run with result -1.
            If a執行 <> "指値" And a執行 <> "成行" And a執行 <> "逆指" Then
                mess = "失敗(執行区分エラー)"
                result = -1
                Exit Do
            End If
            If a取引区分 <> "現物" And a取引区分 <> "信用" And a取引区分 <> "制度" Then
                mess = "失敗(取引区分エラー)"
                result = -1
                Exit Do
            End If
            ' The post-trigger execution type is required only when a執行 is 逆指; for 指値 and 成行 its
            ' value is ignored.
            If a執行 = "逆指" And a逆指値発動後執行 <> "指値" And a逆指値発動後執行 <> "成行" Then
                mess = "失敗(逆指値発動後執行区分エラー)"
                result = -1
                Exit Do
            End If
            If a預かり区分 <> "" And a預かり区分 <> "一般" And a預かり区分 <> "特定" Then
                mess = "失敗(取引区分エラー)"
                result = -1
                Exit Do
            End If
            ' Only cash sales must name a currency. For margin repayments an empty value stays
            ' empty and any other value is replaced with 外貨決済. The payment radios further down are
            ' clicked only for 現物.
            If a取引区分 = "現物" And a決済方法 <> "外貨決済" And a決済方法 <> "円貨決済" Then
                mess = "失敗(決済方法エラー)"
                result = -1
                Exit Do
            End If
            If a取引区分 = "信用" And (a決済方法 <> "外貨決済" And a決済方法 <> "") Then
                a決済方法 = "外貨決済"
            End If
            If a取引区分 = "制度" And (a決済方法 <> "外貨決済" And a決済方法 <> "") Then
                a決済方法 = "外貨決済"
            End If
            ' Without the trading PIN the confirmation step cannot be filled, so the run aborts
            ' with -2 before any navigation.
            If m_pin = "" Then
                mess = "失敗(取引パスワードが空白)"
                result = -2
                Exit Do
            End If

            Try
                Call DebugPrint("OrderExitT R:001", "Log.txt")
                Dim url As String
                Dim loggedIn As Integer
                Dim response As String

                ' A session counts as live only when the form is visible, the body lacks the login
                ' prompt text, and the browser is on the member site. Otherwise loggedIn stays 0
                ' and LoginT runs.
                loggedIn = 0
                If ModuleUnion.Form.Visible Then
                    response = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                    url = view2.CoreWebView2.Source
                    If InStr(response, "ログインIDとパスワードを入力して、ログインしてください") = 0 And InStr(url, "https://member.rakuten-sec.co.jp/") > 0 Then
                        loggedIn = 1
                    End If
                End If
                ' A session that looks live is still tested by opening the domestic stock top. If
                ' the body text lacks 国内株式トップ, the session is treated as expired and a new login
                ' follows.
                If loggedIn = 1 Then
                    Await DispatchByText("a", "国内株式", 1)
                    Await EdgeComplete(確認文, 0, 0)
                    Thread.Sleep(m_option_sleep)
                    If InStr(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;"), "国内株式トップ") = 0 Then
                        loggedIn = 0
                    End If
                End If
                If loggedIn = 0 Then
                    Call DebugPrint("OrderExitT R:002", "Log.txt")
                    Await LoginT()
                    ' ReturnCd 8 and 9 are the error and timeout codes, as the messages further
                    ' down show, and -1 a failed login. All abort with -2 here.
                    If ReturnCd = 8 Then
                        result = -2
                        Exit Do
                    End If
                    If ReturnCd = 9 Or ReturnCd = -1 Then
                        result = -2
                        Exit Do
                    End If
                    Thread.Sleep(m_option_sleep)
                End If
                ' result is preset to success here, and every later failure branch overwrites it
                ' before Exit Do.
                result = 1
                mess = ""
                ' A missing price becomes 0, so Str(aValue) in the price fields below always has a
                ' number to format.
                If IsDBNull(aValue) OrElse (aValue = Nothing) Then
                    aValue = 0
                End If
                If IsNothing(aValue) Then
                    aValue = 0
                End If
                Call DebugPrint("OrderExitT R:003", "Log.txt")

                ' The login check is repeated while navigating to the US stock top. Any ReturnCd
                ' other than 1 from that EdgeComplete counts as not logged in.
                loggedIn = 0
                If ModuleUnion.Form.Visible Then

                    response = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                    url = view2.CoreWebView2.Source
                    If InStr(response, "ログインIDとパスワードを入力して、ログインしてください") = 0 And InStr(url, "https://member.rakuten-sec.co.jp/") > 0 Then
                        loggedIn = 1
                    End If
                End If
                If loggedIn = 1 Then
                    Await DispatchByText("a", "米国株式", 1)
                    Await EdgeComplete("米国株式トップ", 0, 0)
                    Thread.Sleep(m_option_sleep)
                    If ReturnCd <> 1 Then
                        loggedIn = 0
                    End If
                End If
                ' After a fresh login the US stock top is opened again, so the ReturnCd checks
                ' that follow judge the last navigation to that page whichever branch ran. Error
                ' and timeout there end with result 0.
                If loggedIn = 0 Then
                    Call DebugPrint("OrderExitT R:004", "Log.txt")
                    Await LoginT()
                    If ReturnCd = 8 Then
                        result = -2
                        Exit Do
                    End If
                    If ReturnCd = 9 Or ReturnCd = -1 Then
                        result = -2
                        Exit Do
                    End If
                    Thread.Sleep(m_option_sleep)
                    Await DispatchByText("a", "米国株式", 1)
                    Await EdgeComplete("米国株式トップ", 0, 0)
                    Thread.Sleep(m_option_sleep)
                End If
                If ReturnCd = 8 Then
                    mess = "システムエラー(米国株式トップ表示)"
                    result = 0
                    Exit Do
                End If
                If ReturnCd = 9 Then
                    mess = "Timeout(米国株式トップ表示)"
                    result = 0
                    Exit Do
                End If
                ModuleUnion.Form.Activate()
                Call DebugPrint("OrderExitT R:005", "Log.txt")
                ' Cash holdings are sold from the 売り注文 screen, while 信用 and 制度 go through the
                ' margin repayment screen. Both paths end on an order form that the execution-type
                ' step then fills.
                If a取引区分 = "現物" Then
                    Await DispatchByText("button", "売り注文", 1)
                    Await EdgeComplete(確認文, 0, 0)
                    Thread.Sleep(m_option_sleep)
                    ' The holdings radio follows a預かり区分: 特定 selects one group, and anything else
                    ' (only 一般 passes validation) selects the other.
                    If a預かり区分 = "特定" Then
                        Await view2.ExecuteScriptAsync("document.querySelector('#radio-group-2').click();")
                    Else
                        Await view2.ExecuteScriptAsync("document.querySelector('#radio-group-3').click();")
                    End If
                    If a決済方法 = "外貨決済" Then
                        Await view2.ExecuteScriptAsync("document.querySelector('#currency-yen').click();")
                    Else
                        Await view2.ExecuteScriptAsync("document.querySelector('#currency-dollar').click();")
                    End If
                    txt = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                    ' This text means the chosen account has nothing to sell, so the run ends with
                    ' result 0.
                    If InStr(txt, "該当する情報はありません") > 0 Then
                        mess = "失敗(該当銘柄なし)"
                        result = 0
                        Exit Do
                    End If
                    Dim selector As String
                    If a預かり区分 = "特定" Then
                        selector = "#specific-account tbody>tr"
                    Else
                        selector = "#general-account tbody>tr"
                    End If
                    Dim rowMax As Integer
                    ' ExecuteScriptAsync returns JSON text, so the row count arrives as a number
                    ' string and is converted on assignment. innerText values arrive quoted, which
                    ' is why the quotes are stripped before the second cell is compared with
                    ' aTicker.
                    rowMax = Await view2.ExecuteScriptAsync("document.querySelectorAll('" & selector & "').length;")
                    Dim row As Integer
                    ' The loop stops at the first row whose second cell equals aTicker. If none
                    ' matches, row ends at rowMax + 1; for example 3 rows give row = 4, which the
                    ' check below reports as not found. With 0 rows the loop never runs, and row =
                    ' 1 still exceeds rowMax.
                    For row = 1 To rowMax
                        response = Await view2.ExecuteScriptAsync("document.querySelector('" & selector & ":nth-child(" & Trim(Str(row)) & ")').innerText;")
                        If Replace(Await view2.ExecuteScriptAsync("document.querySelector('" & selector & ":nth-child(" & Trim(Str(row)) & ") > td:nth-child(2)').innerText;"), """", "") = aTicker Then
                            Exit For
                        End If
                    Next
                    If row > rowMax Then
                        mess = "失敗(該当銘柄なし)"
                        result = 0
                        Exit Do
                    End If
                    ' The matched row's button receives a synthetic non-bubbling, cancelable
                    ' MouseEvents click, and then the order form is awaited.
                    Await view2.ExecuteScriptAsync("e=document.querySelector('" & selector & ":nth-child(" & Trim(Str(row)) & ")>td>button');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await EdgeComplete(確認文, 0, 0)
                    Thread.Sleep(m_option_sleep)
                    ' The quantity field always receives the absolute value of aNum. Str puts a
                    ' leading space before non-negative numbers, and Trim removes it.
                    Await view2.ExecuteScriptAsync("e=document.querySelector('#orderValueInput');e.value='" & Trim(Str(Math.Abs(aNum))) & "';")
                    Thread.Sleep(m_option_sleep)
                Else
                    '----------------------------------------------------------------------------------
                    '返済処理
                    Await DispatchByText("button", "信用返済", 1)
                    Await EdgeComplete(確認文, 0, 0)
                    Thread.Sleep(m_option_sleep)
                    ' JsonConvert.SerializeObject turns the ticker into a quoted, escaped
                    ' JavaScript string literal, so quotes in the ticker cannot break the injected
                    ' script.
                    Await view2.ExecuteScriptAsync("document.querySelector('input[name=""textDscrCdNm""]').value=" & JsonConvert.SerializeObject(aTicker) & ";")
                    ' Account options are chosen by their position in the select: option 2 for 特定
                    ' and option 3 for 一般.
                    If a預かり区分 = "特定" Then
                        Await view2.ExecuteScriptAsync("document.querySelector('select[name=""accountCd""]>option:nth-child(2)').selected=true;")
                    ElseIf a預かり区分 = "一般" Then
                        Await view2.ExecuteScriptAsync("document.querySelector('select[name=""accountCd""]>option:nth-child(3)').selected=true;")
                    End If
                    ' The sign of aNum picks which side of the position is repaid. The quantity
                    ' itself is used as an absolute value further on.
                    If aNum < 0 Then
                        Await view2.ExecuteScriptAsync("document.querySelector('select#cmbPositionKbn').value='3';") '売建返済(買い)
                    Else
                        Await view2.ExecuteScriptAsync("document.querySelector('select#cmbPositionKbn').value='1';") '買建返済(売り)
                    End If
                    ' The search form is submitted directly rather than through a button, and the
                    ' result list is then awaited.
                    Await view2.ExecuteScriptAsync("document.getElementsByName('OrdUsMgnPositionForm')[0].submit();")
                    Await EdgeComplete(確認文, 0, 0)
                    Thread.Sleep(m_option_sleep)

                    Dim hoYutei_num As Integer
                    txt = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                    ' An empty search result means no matching position exists, so nothing is
                    ' repaid and result is 0.
                    If InStr(txt, "該当する情報はありません") > 0 Then
                        mess = "失敗(該当銘柄なし)"
                        result = 0
                        Exit Do
                    End If
                    '----------------------------------------------------------------------------------
                    '★保有数取得
                    Await DispatchByText("button", "返済", 1)
                    Await EdgeComplete(確認文, 0, 0)
                    Thread.Sleep(m_option_sleep)
                    Dim max回数 As String
                    ' Each open position occupies two table rows, and its quantity sits in the
                    ' second cell of the even row. The loop therefore runs over row count \ 2,
                    ' reads row 2 × cnt, and writes into the zero-based input #priceTempDisp(cnt -
                    ' 1).
                    max回数 = Await view2.ExecuteScriptAsync("document.querySelectorAll('tbody.pcmm-margin-us__table--tbody > tr').length;")

                    hoYutei_num = max回数
                    Dim 残株数 As Integer
                    残株数 = Math.Abs(aNum) '注文株数
                    ' The requested quantity is spread over the positions in page order, and each
                    ' one is filled until the quantity is used up. For example, aNum = -150 with
                    ' positions of 100 and 80 shares gives 100 to the first (50 left) and 50 to
                    ' the second, and the loop exits with 0 left. An equal remainder also takes
                    ' the Else branch and exits.
                    For cnt As Integer = 1 To hoYutei_num \ 2
                        txt = Await view2.ExecuteScriptAsync("document.querySelector('tbody.pcmm-margin-us__table--tbody > tr:nth-child(" & (2 * cnt) & ") > td:nth-child(2)').innerText;")
                        Dim open_num As Integer
                        ' The cell text arrives quoted and with the 株 suffix, for example "100株",
                        ' so both are removed before the number is assigned.
                        open_num = Replace(Replace(txt, "株", ""), """", "")
                        If 残株数 > open_num Then
                            ModuleUnion.Form.Activate()
                            Await view2.ExecuteScriptAsync("e=document.querySelector('#priceTempDisp" + CStr(cnt - 1) + "');e.focus();e.value='" & Trim(open_num) & "';")
                            Thread.Sleep(m_option_sleep)
                            残株数 = 残株数 - open_num
                        Else
                            ModuleUnion.Form.Activate()
                            Await view2.ExecuteScriptAsync("e=document.querySelector('#priceTempDisp" + CStr(cnt - 1) + "');e.focus();e.value='" & Trim(残株数) & "';")
                            Thread.Sleep(m_option_sleep)
                            残株数 = 0
                            Exit For
                        End If
                    Next
                    ' A remainder means the listed positions cannot cover aNum, so the order is
                    ' not placed and result is 0.
                    If 残株数 > 0 Then
                        mess = "失敗(返済数量が建玉数を超えています)"
                        result = 0
                        Exit Do
                    End If
                End If
                ' Cash orders choose the execution type through radios with ids. Margin orders use
                ' the marketOrderKbn group by index: 0 for limit, 1 for market and 2 for stop.
                Select Case a執行
                Case "成行"
                    If a取引区分 = "現物" Then
                        Await view2.ExecuteScriptAsync("e=document.querySelector('#price-market');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Else

                        ModuleUnion.Form.Activate()
                        Await view2.ExecuteScriptAsync("e=document.getElementsByName('marketOrderKbn')[1];e.focus();var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    End If
                Case "指値"
                    If a取引区分 = "現物" Then
                        Await view2.ExecuteScriptAsync("e=document.querySelector('#price-limit');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        Thread.Sleep(m_option_sleep)
                        ' For a limit order aValue is the price. Str formats it with a period as
                        ' the decimal separator whatever the locale, and Trim drops its leading
                        ' space. The field is written three times with a pause after each write.
                        Await view2.ExecuteScriptAsync("e=document.querySelector('#orderPriceInput');e.value='" & Trim(Str(aValue)) & "';")
                        Thread.Sleep(m_option_sleep)
                        Await view2.ExecuteScriptAsync("e=document.querySelector('#orderPriceInput');e.value='" & Trim(Str(aValue)) & "';")
                        Thread.Sleep(m_option_sleep)
                        Await view2.ExecuteScriptAsync("e=document.querySelector('#orderPriceInput');e.value='" & Trim(Str(aValue)) & "';")
                    Else
                        ModuleUnion.Form.Activate()
                        Await view2.ExecuteScriptAsync("e=document.getElementsByName('marketOrderKbn')[0];e.focus();var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        Thread.Sleep(m_option_sleep)
                        Await view2.ExecuteScriptAsync("e=document.querySelector('#marketOrderPriceInput');e.focus();e.value='" & Trim(Str(aValue)) & "';")
                        Thread.Sleep(m_option_sleep)
                        Await view2.ExecuteScriptAsync("e=document.querySelector('#marketOrderPriceInput');e.focus();e.value='" & Trim(Str(aValue)) & "';")
                        Thread.Sleep(m_option_sleep)
                        Await view2.ExecuteScriptAsync("e=document.querySelector('#marketOrderPriceInput');e.focus();e.value='" & Trim(Str(aValue)) & "';")
                    End If
                    Thread.Sleep(m_option_sleep)
                Case "逆指"
                    If a取引区分 = "現物" Then
                        Await view2.ExecuteScriptAsync("e=document.querySelector('#price-limit-rev');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        Thread.Sleep(m_option_sleep)
                    Else
                        ModuleUnion.Form.Activate()
                        Await view2.ExecuteScriptAsync("e=document.getElementsByName('marketOrderKbn')[2];e.focus();var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        Thread.Sleep(m_option_sleep)
                    End If

                    ModuleUnion.Form.Activate()
                    ' For a stop order aValue is the trigger price. After the trigger,
                    ' stopOrderKbn index 0 makes a limit order at a逆指値発動後指値, and index 1 makes a
                    ' market order.
                    Await view2.ExecuteScriptAsync("e=document.querySelector('#stopCondPriceInput');e.focus();e.value='" & Trim(Str(aValue)) & "';")
                    Thread.Sleep(m_option_sleep)
                    If a逆指値発動後執行 = "指値" Then
                        ModuleUnion.Form.Activate()
                        Await view2.ExecuteScriptAsync("e=document.getElementsByName('stopOrderKbn')[0];e.focus();var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        Thread.Sleep(m_option_sleep)
                        ModuleUnion.Form.Activate()
                        Await view2.ExecuteScriptAsync("e=document.querySelector('#stopPriceInput');e.focus();e.value='" & Trim(Str(a逆指値発動後指値)) & "';")
                        Thread.Sleep(m_option_sleep)
                    Else
                        ModuleUnion.Form.Activate()
                        Await view2.ExecuteScriptAsync("e=document.getElementsByName('stopOrderKbn')[1];e.focus();var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        Thread.Sleep(m_option_sleep)
                    End If
                ' An execution type outside the three cases shows a critical message box and ends
                ' with result 0.
                Case Else
                    result = 0
                    mess = "失敗(不正な執行)"
                    Call Excelを手前に設定()
                    Call DebugMsgBox("不正な「執行」です。" & _
                                    "サポート窓口(http://support.example/inq/)へお問い合わせ下さい。(" & _
                                    a執行 & ")", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    Exit Do
                End Select
                Call DebugPrint("OrderExitT R:007", "Log.txt")
                ' An expiry is applied only to limit and stop orders with a numeric a注文期限. Any
                ' other non-empty value only records a message in errmess, and the order continues
                ' without an expiry.
                If a注文期限 <> "" Then
                    If (a執行 = "指値" Or a執行 = "逆指") And IsNumeric(a注文期限) Then
                        Dim max As Integer
                        ' The options are scanned for one whose value matches a注文期限. Each value
                        ' comes back JSON-quoted, so after the hyphens are removed, Mid(…, 2, 8)
                        ' skips the opening quote and turns a value shaped YYYY-MM-DD into
                        ' YYYYMMDD. cnt > max after the loop means no option matched, and result
                        ' becomes 0.
                        max = Await view2.ExecuteScriptAsync("document.querySelectorAll('select[name=ordValDate]>option').length;")
                        Dim cnt As Integer
                        cnt = 1
                        Do While cnt <= max
                            txt = Await view2.ExecuteScriptAsync("document.querySelector('select[name=ordValDate]>option:nth-child(" & cnt & ")').value;")
                            txt = Mid(Replace(txt, "-", ""), 2, 8)
                            If a注文期限 = txt Then
                                Await view2.ExecuteScriptAsync("document.querySelector('select[name=ordValDate]>option:nth-child(" & cnt & ")').selected=true;")
                                Exit Do
                            End If
                            cnt = cnt + 1
                        Loop
                        If cnt > max Then
                            Call DebugPrint("OrderExitT R:010", "Log.txt")
                            result = 0
                            mess = "失敗(失敗(指定できない注文期限)"
                            Exit Do
                        End If
                        If a取引区分 = "成行" Then
                            Call DebugPrint("OrderExitT R:011", "Log.txt")
                            result = 0
                            mess = "失敗(成行では注文期限を指定不可)"
                            Exit Do
                        End If
                    Else
                        errmess = "失敗(期間指定エラー)"
                    End If
                End If

                Call DebugPrint("OrderExitT R:012", "Log.txt")
                ' The payment currency radio is set only for cash sales, after the price and
                ' expiry.
                If a取引区分 = "現物" Then
                    If a決済方法 = "円貨決済" Then
                        Await view2.ExecuteScriptAsync("document.querySelector('input#payment-method--yen').click();")
                    ElseIf a決済方法 = "外貨決済" Then
                        Await view2.ExecuteScriptAsync("document.querySelector('input#payment-method--dollar').click();")
                    End If
                End If
                '★取引ｽﾊﾟﾜｰﾄﾞ入力
                ModuleUnion.Form.Activate()
                ' The PIN is inserted as a serialized JSON string literal, so any quote or
                ' backslash in it stays inside the string. The pause after it is a fixed 100 ms
                ' and does not use m_option_sleep.
                Await view2.ExecuteScriptAsync("e=document.querySelector('input[name=""password""]');e.focus();e.value=" & JsonConvert.SerializeObject(m_pin) & ";")
                Thread.Sleep(100)
                ' The submit control differs by screen: the parent of #orderSubmit for cash orders
                ' and its grandparent for margin orders. Either way the code waits for the
                ' confirmation text 受け付けます.
                If a取引区分 = "現物" Then
                    txt = Await view2.ExecuteScriptAsync("e=document.querySelector('#orderSubmit');e=e.parentElement;e.outerHTML;")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('#orderSubmit');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await EdgeComplete("受け付けます", 0, 0)
                Else
                    txt = Await view2.ExecuteScriptAsync("e=document.querySelector('#orderSubmit').parentElement;e.outerHTML;")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('#orderSubmit').parentElement.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await EdgeComplete("受け付けます", 0, 0)
                End If
                ' A timeout on the confirmation page shows a message box and aborts with -2.
                If ReturnCd = 9 Then
                    Call DebugMsgBox("注文内容確認でタイムアウトが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    mess = "timeout(注文内容確認)"
                    result = -2
                    Exit Do
                End If
                ' After an error result, the page is searched for the DB error text, and only that
                ' case triggers the resubmit loop. Any other error falls through to the message
                ' parsing below.
                If ReturnCd = 8 Then
                    txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")
                    ret = InStr(txt, "ＤＢエラーです。")
                    If ret <> 0 And Not (IsDBNull(ret)) Then
                        Call DebugPrint("OrderExitT R:013", "Log.txt")
                        Dim retry_cnt As Integer
                        retry_cnt = 1
                        ' Re-enters the PIN and resubmits up to five times while the page shows
                        ' the DB error text. retry_cnt reaches 6 only when all five attempts still showed
                        ' it.
                        Do While retry_cnt <= 5
                            Await view2.ExecuteScriptAsync("document.querySelector('input[name=""password""]').focus();")
                            Await view2.ExecuteScriptAsync("document.querySelector('input[name=""password""]').value=" & JsonConvert.SerializeObject(m_pin) & ";")
                            Thread.Sleep(100)
                            If a取引区分 = "現物" Then
                                txt = Await view2.ExecuteScriptAsync("e=document.querySelector('#orderSubmit');e=e.parentElement;e.outerHTML;")
                                Await view2.ExecuteScriptAsync("e=document.querySelector('#orderSubmit');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                                Await EdgeComplete("受け付けます", 0, 0)
                            Else
                                txt = Await view2.ExecuteScriptAsync("e=document.querySelector('#orderSubmit').parentElement;e.outerHTML;")
                                Await view2.ExecuteScriptAsync("e=document.querySelector('#orderSubmit').parentElement.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                                Await EdgeComplete("受け付けます", 0, 0)
                            End If
                            txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")
                            ret = InStr(txt, "ＤＢエラーです。")
                            If ret = 0 Then
                                Exit Do
                            End If
                            retry_cnt = retry_cnt + 1
                        Loop
                        If retry_cnt > 5 Then
                            Call DebugPrint("OrderExitT R:014", "Log.txt")
                            Call DebugMsgBox("注文内容確認でＤＢエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                            result = 0
                            mess = "失敗(ＤＢエラー)"
                            Exit Do
                        End If
                    End If
                End If
                Call DebugPrint("OrderExitT R:015", "Log.txt")
                ' url is reused to hold the ConvHTML result of the body HTML. The text 受け付けます。
                ' means the confirmation step was reached, and result becomes 1.
                response = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                url = ConvHTML(response)
                ret = InStr(url, "受け付けます。")
                If ret <> 0 And Not (IsDBNull(ret)) Then
                    Call DebugPrint("OrderExitT R:016", "Log.txt")
                    result = 1
                    mess = "成功"
                Else
                    result = 0
                    ' Otherwise the popup #usmsgpop is read first, and the string "null" is taken
                    ' to mean no popup. Texts about the order or a shortage map to 余力不足, and
                    ' m_option_余力不足時中断 decides between abort (-2) and failing only this order
                    ' (-1). Any other popup text is returned in mess with -1.
                    txt = Await view2.ExecuteScriptAsync("document.querySelector('#usmsgpop').innerText;")
                    If txt <> "null" Then
                        If InStr(txt, "ご指定の注文は") <> 0 Or InStr(txt, "不足しています") <> 0 Then
                            Call DebugPrint("OrderExitT R:015", "Log.txt")
                            If m_option_余力不足時中断 = True Then
                                result = -2
                            Else
                                result = -1
                            End If
                            mess = "失敗(余力不足)"
                        Else
                            Call DebugPrint("OrderExitT R:017", "Log.txt")
                            result = -1
                            mess = "失敗(" + txt + ")"
                        End If
                        Exit Do
                    End If
                    ' With no popup, known validation texts are matched in turn. A wrong PIN
                    ' aborts with -2, quantity and price format errors give -1, and a missing
                    ' price or limit gives 0. The Like pattern uses * wildcards in place of the
                    ' share counts in the message.
                    ret = InStr(url, "暗証番号が間違っています。再入力してください。")
                    If ret <> 0 And Not (IsDBNull(ret)) Then
                        Call DebugPrint("OrderExitT R:018", "Log.txt")
                        Call DebugMsgBox("取引暗証番号が正しくありません。処理を中断します。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                        result = -2
                        mess = "失敗(暗証番号エラー)"
                        Exit Do
                    End If
                    If url Like "*注文可能な株数は*株です。*株以内で入力してください*" Then
                        Call DebugPrint("OrderExitT R:019", "Log.txt")
                        result = -1
                        mess = "失敗(数量指定エラー)"
                        Exit Do
                    End If
                    ret = InStr(url, "数量は、半角数字８桁以内で入力してください")
                    If ret <> 0 And Not (IsDBNull(ret)) Then
                        Call DebugPrint("OrderExitT R:020", "Log.txt")
                        result = -1
                        mess = "失敗(数量指定エラー)"
                        Exit Do
                    End If
                    ret = InStr(url, "価格は、整数8桁以内、小数2桁以内の半角数字で入力してください")
                    If ret <> 0 And Not (IsDBNull(ret)) Then
                        Call DebugPrint("OrderExitT R:021", "Log.txt")
                        result = -1
                        mess = "失敗(価格指定エラー)"
                        Exit Do
                    End If
                    ret = InStr(url, "価格を入力してください")
                    If ret <> 0 And Not (IsDBNull(ret)) Then
                        Call DebugPrint("OrderExitT R:022", "Log.txt")
                        result = 0
                        mess = "失敗(価格指定エラー)"
                        Exit Do
                    End If
                    ret = InStr(url, "指値を指定してください")
                    If ret <> 0 And Not (IsDBNull(ret)) Then
                        Call DebugPrint("OrderExitT R:0221", "Log.txt")
                        result = 0
                        mess = "失敗(価格指定エラー)"
                        Exit Do
                    End If
                    ' A page that matches none of these falls back to Check_ErrorDisplay, and
                    ' errmess is read after it returns. An empty errmess yields a generic
                    ' condition error, and in both cases the order is not submitted and result
                    ' stays 0.
                    Await Check_ErrorDisplay()
                    If errmess <> "" Then
                        Call DebugPrint("OrderExitT R:021", "Log.txt")
                        mess = "失敗(" & errmess & ")"
                        Exit Do
                    Else
                        mess = "失敗(発注条件指定エラー)"
                        Exit Do
                    End If
                End If
                Call DebugPrint("OrderExitT R:022", "Log.txt")
                '-----------------------------------------------------
                'Oder Check
                '-----------------------------------------------------
                If m_option_OrderVisualConfirm Then
                    Call DebugPrint("ClassRakutenUS::OrderExitT 注文目視確認", "Log.txt")
                    If Not Await ConfirmOrderVisualAsync(32) Then
                        Call DebugPrint("ClassRakutenUS::OrderExitT 注文目視確認キャンセル", "Log.txt")
                        mess = "中断(注文目視確認キャンセル)"
                        result = -2
                        Exit Do
                    End If
                End If
                ' Test mode reports success at this point, so every step up to the confirmation
                ' page runs but the final submit is never clicked.
                If m_option_Testmode Then
                    Call DebugPrint("OrderExitT R:023", "Log.txt")
                    result = 1
                    mess = "テスト成功"
                    Exit Do
                End If
                ' The final submit is another synthetic click, on the inner span of #sbm for cash
                ' orders and on #sbm itself for margin orders. The page is then expected to show
                ' 受け付けました.
                If a取引区分 = "現物" Then
                    Await view2.ExecuteScriptAsync("e=document.querySelector('#sbm>span');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Else
                    Await view2.ExecuteScriptAsync("e=document.querySelector('#sbm');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                End If
                Await EdgeComplete("受け付けました", 0, 0)
                Thread.Sleep(m_option_sleep)
                ' An error or timeout after the final click ends with result 0 and a message box,
                ' rather than the -2 abort used on the confirmation page.
                If ReturnCd = 8 Then
                    Call DebugMsgBox("注文処理でエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    mess = "注文処理でエラー"
                    result = 0
                    Exit Do
                End If
                If ReturnCd = 9 Then
                    Call DebugMsgBox("注文処理でタイムアウトが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    mess = "注文処理でタイムアウト"
                    result = 0
                    Exit Do
                End If
                Call DebugPrint("OrderExitT R:024", "Log.txt")
                response = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                url = ConvHTML(response)
                ' Success requires を受け付けました in the converted page text. Otherwise
                ' Check_ErrorDisplay supplies the reason, and when it finds none the message warns
                ' that the order may still have been accepted.
                ret = InStr(url, "を受け付けました")
                If ret <> 0 And Not (IsDBNull(ret)) Then
                    Call DebugPrint("OrderExitT R:025", "Log.txt")
                    result = 1
                    mess = "成功"
                Else
                    Await Check_ErrorDisplay()
                    If errmess <> "" Then
                        Call DebugPrint("OrderExitT R:026", "Log.txt")
                        result = 0
                        mess = "失敗(" & errmess & ")"
                    Else
                        Call DebugPrint("OrderExitT R:027", "Log.txt")
                        result = 0
                        mess = "失敗(0005)" & " ※注文が成功している可能性もあります"
                    End If
                End If
            Catch ex As Exception
                ' Any exception sets ReturnCd to 8 and lets HandleOrderException build mess. It
                ' then sets FinishSW and returns directly, so the R:900 log line is skipped.
                Call DebugPrint("OrderExitT R:999", "Log.txt")
                ReturnCd = 8
                mess = HandleOrderException("OrderExitT", "手仕舞い処理", ex, True, True)
                FinishSW = 1
                Exit Function
            End Try
        Loop While (0)
        ' Every Exit Do lands here. FinishSW = 1 is set both on this path and on the exception
        ' path.
        Call DebugPrint("OrderExitT R:900", "Log.txt")
        FinishSW = 1
    End Function

End Class
