' Places one US stock order through the embedded WebView2 browser by driving the brokerage's web
' pages with injected scripts. OrderEntryT first validates and normalizes its arguments. It then
' makes sure a session is logged in, calling LoginT when the current page does not look like a
' member page. Next it opens the cash-buy or margin-new order form, searches the ticker, and fills
' in quantity, price type, expiry, account, settlement and PIN before submitting to the
' confirmation page and, unless test mode is on, to the final acceptance page. Each navigation
' step is followed by EdgeComplete, whose outcome is read from the shared ReturnCd (this code
' treats 1 as reached, 8 as error and 9 as timeout), and the result goes out through the shared
' fields result and mess rather than a return value.
Option Compare Text
Option Strict Off
Option Explicit On
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Imports System.Web
Imports System.Security
Imports System.Threading
Imports jalnorio.My
Imports Newtonsoft.Json
Imports System.Threading.Tasks

Partial Public Class ClassRakutenUS
    Inherits ClassBase

    ''' <summary>
    ''' Every parameter is an untyped Object, so comparisons and arithmetic on them are late-bound
    ''' under Option Strict Off. The sign of aNum picks the side for margin orders and its absolute
    ''' value is the quantity. Callers read result: 1 for success or test success, 0 for page errors
    ''' and most timeouts, -1 for rejected input or a rejected order, and -2 for a blank PIN, a
    ''' failed login, a confirmation timeout, a wrong PIN, a cancelled visual check, or a shortage
    ''' when m_option_余力不足時中断 is set.
    ''' </summary>
    Public Async Function OrderEntryT(ByVal aTicker, ByVal aNum, ByVal a執行, ByVal aValue, ByVal a取引区分, ByVal a逆指値発動後執行, ByVal a逆指値発動後指値, ByVal a注文期限, ByVal a預かり区分, ByVal a決済方法) As Task
        Dim xStr_html As String
        Dim xUrl As String

        DebugPrint("OrderEntryT R:000", "Log.txt")

        ' InitializeAsync is awaited only when AssignForm returns True, so on the other path view2
        ' must already be usable.
        If AssignForm("楽天", m_userid, m_pass, m_meigi, Me) Then
            Await InitializeAsync()             'ブラウザの初期化
        End If

        Form.Activate()

        '異常値チェック
        If (a執行 <> "指値") And (a執行 <> "成行") And (a執行 <> "逆指") Then
            mess = "失敗(執行区分エラー)"
            result = -1
            GoTo function_exit
        End If

        If (a取引区分 <> "現物") And (a取引区分 <> "信用") And (a取引区分 <> "制度") Then
            mess = "失敗(取引区分エラー)"
            result = -1
            GoTo function_exit
        End If

        If (a執行 = "逆指") And (a逆指値発動後執行 <> "指値") And (a逆指値発動後執行 <> "成行") Then
            mess = "失敗(逆指値発動後執行区分エラー)"
            result = -1
            GoTo function_exit
        End If

        ' An empty account type passes here and is handed to 口座指定 unchanged.
        If (a預かり区分 <> "") And (a預かり区分 <> "一般") And (a預かり区分 <> "特定") Then
            mess = "失敗(取引区分エラー)"
            result = -1
            GoTo function_exit
        End If

        ' Cash orders must name a settlement method explicitly.
        If (a取引区分 = "現物") And (a決済方法 <> "外貨決済") And (a決済方法 <> "円貨決済") Then
            mess = "失敗(決済方法エラー)"
            result = -1
            GoTo function_exit
        End If

        ' For margin and 制度 orders any settlement other than 外貨決済 or empty is forced to 外貨決済: 円貨決済
        ' becomes 外貨決済, while empty stays empty and later leaves both settlement radios unclicked.
        If (a取引区分 = "信用") And ((a決済方法 <> "外貨決済") And (a決済方法 <> "")) Then
            a決済方法 = "外貨決済"
        End If

        If (a取引区分 = "制度") And ((a決済方法 <> "外貨決済") And (a決済方法 <> "")) Then
            a決済方法 = "外貨決済"
        End If

        ' The trading PIN is typed into the order form later, so a blank m_pin stops with -2
        ' before any order page is opened.
        If m_pin = "" Then
            mess = "失敗(取引パスワードが空白)"
            result = -2
            GoTo function_exit
        End If

        result = 1
        mess = ""

        ' A missing price (DBNull, or a value the late-bound comparison treats as equal to
        ' Nothing) becomes 0 so Str can format it when a price field is filled; IsNothing repeats
        ' the check for a null reference.
        If IsDBNull(aValue) OrElse (aValue = Nothing) Then
            aValue = 0
        End If

        If IsNothing(aValue) Then
            aValue = 0
        End If

        DebugPrint("OrderEntryT R:001", "Log.txt")

        Dim loggedIn As Integer

        Try

            ' loggedIn stays 0 unless the visible browser already shows a member page: the body
            ' HTML must lack the login prompt text and the current address must lie under the
            ' member site prefix. A hidden form is always treated as logged out.
            loggedIn = 0

            If Form.Visible Then

                ' ExecuteScriptAsync returns the HTML as a JSON-encoded string; only substring
                ' presence is tested, so the escaping does not affect the check.
                xStr_html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                xUrl = view2.CoreWebView2.Source
                If InStr(xStr_html, "ログインIDとパスワードを入力して、ログインしてください", CompareMethod.Text) = 0 And InStr(xUrl, "https://member.rakuten-sec.co.jp/", CompareMethod.Text) > 0 Then
                    loggedIn = 1
                End If
            End If

            ' An apparent session is still tested by navigating to the US stock top; any
            ' EdgeComplete result other than 1 falls back to a fresh login.
            If loggedIn = 1 Then
                Await DispatchByText("a", "米国株式", 1)
                Await EdgeComplete("米国株式トップ", 0, 0)
                ' Thread.Sleep blocks the calling thread for m_option_sleep milliseconds after
                ' each page step, unlike the awaited calls around it.
                Threading.Thread.Sleep(m_option_sleep)
                If ReturnCd <> 1 Then
                    loggedIn = 0
                End If
            End If

            If loggedIn = 0 Then

                DebugPrint("OrderEntryT R:002", "Log.txt")

                Await LoginT()

                ' A failed login returns -2, with the login's text in mess.
                If ReturnCd = 8 Then
                    result = -2
                    GoTo function_exit
                End If

                If ReturnCd = 9 Or ReturnCd = -1 Then
                    result = -2
                    GoTo function_exit
                End If

                Threading.Thread.Sleep(m_option_sleep)

                Await DispatchByText("a", "米国株式", 1)
                Await EdgeComplete("米国株式トップ", 0, 0)
                Threading.Thread.Sleep(m_option_sleep)

            End If

            ' These checks read ReturnCd from whichever top-page navigation ran last, the
            ' reused-session one or the post-login one.
            If ReturnCd = 8 Then
                mess = "システムエラー(米国株式トップ表示)"
                result = 0
                GoTo function_exit
            End If

            If ReturnCd = 9 Then
                mess = "Timeout(米国株式トップ表示)"
                result = 0
                GoTo function_exit
            End If

            DebugPrint("OrderEntryT R:003", "Log.txt")
            ' Cash orders open the buy form; both margin classes open the margin new-order form,
            ' whose side is chosen later from the sign of aNum. EdgeComplete waits for the text
            ' held in 確認文.
            If a取引区分 = "現物" Then
                Await DispatchByText("button", "買い注文", 1)
                Await EdgeComplete(確認文, 0, 0)
                Threading.Thread.Sleep(m_option_sleep)
            Else
                Await DispatchByText("button", "信用新規", 1)
                Await EdgeComplete(確認文, 0, 0)
                Threading.Thread.Sleep(m_option_sleep)
            End If

            ' The ticker is JavaScript-string encoded so quotes or backslashes in it cannot break
            ' the injected literal; the search should land on the order form, detected by its
            ' confirm-button text.
            Await view2.ExecuteScriptAsync("document.querySelector('input#kw').value='" & HttpUtility.JavaScriptStringEncode(CStr(aTicker)) & "';")
            Await view2.ExecuteScriptAsync("document.querySelector('button#pcmm-foreign-stock-sch-btn').click();")

            Await EdgeComplete("注文内容を確認する", 0, 0)
            Threading.Thread.Sleep(m_option_sleep)

            ' ReturnCd 8 is narrowed by page text into an unknown-ticker or outside-hours failure
            ' before falling back to a generic system error; all three return 0.
            If ReturnCd = 8 Then
                xStr_html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;"))
                If InStr(xStr_html, "検索条件に該当する米国株式銘柄情報は存在しません。", CompareMethod.Text) > 0 Then
                    mess = "失敗(該当銘柄なし)"
                    result = 0
                    GoTo function_exit
                End If
                If InStr(xStr_html, "現在、注文を受付しておりません", CompareMethod.Text) > 0 Then
                    mess = "失敗(注文受付時間外)"
                    result = 0
                    GoTo function_exit
                End If
                mess = "システムエラー(銘柄画面表示)"
                result = 0
                GoTo function_exit
            End If

            If ReturnCd = 9 Then
                mess = "Timeout(銘柄画面表示)"
                result = 0
                GoTo function_exit
            End If

            Form.Activate()

            DebugPrint("OrderEntryT R:004", "Log.txt")

            ' For margin orders a positive aNum clicks the first tradeType option and zero or
            ' negative clicks the second, then the page's own calContractedPrice is called so its
            ' computed amounts follow the change.
            If a取引区分 <> "現物" Then
                If aNum > 0 Then
                    Await view2.ExecuteScriptAsync("document.getElementsByName('tradeType')[0].click();calContractedPrice();")
                Else
                    Await view2.ExecuteScriptAsync("document.getElementsByName('tradeType')[1].click();calContractedPrice();")
                End If
            End If

            Form.Activate()

            If a取引区分 = "現物" Then
                ' Only the magnitude is typed: for aNum -10, Math.Abs gives 10, Str gives " 10"
                ' with its leading sign space, and Trim leaves "10". Cash and margin forms use
                ' different quantity inputs.
                Await view2.ExecuteScriptAsync("e=document.querySelector('#orderValueInput');e.focus();e.value='" & Trim(Str(Math.Abs(aNum))) & "';")
            Else
                Await view2.ExecuteScriptAsync("e=document.querySelector('#tradeAmountInput');e.focus();e.value='" & Trim(Str(Math.Abs(aNum))) & "';")
            End If

            System.Threading.Thread.Sleep(m_option_sleep)

            DebugPrint("OrderEntryT R:006", "Log.txt")

            ' Radio buttons are focused and then clicked by dispatching a synthetic non-bubbling,
            ' cancelable click event, while prices are written straight into the input values.
            Select Case a執行

                Case "成行"
                    Form.Activate()
                    Await view2.ExecuteScriptAsync("e=document.querySelector('#price-market');e.focus();var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Case "指値"
                    Form.Activate()
                    Await view2.ExecuteScriptAsync("e=document.querySelector('#price-limit');e.focus();var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    System.Threading.Thread.Sleep(m_option_sleep)

                    If a取引区分 = "現物" Then
                        Form.Activate()
                        ' Str always uses a period as decimal separator, so a price of 123.45 is
                        ' typed as "123.45" whatever the system culture.
                        Await view2.ExecuteScriptAsync("e=document.querySelector('#orderPriceInput');e.focus();e.value='" & Trim(Str(aValue)) & "';")
                    Else
                        Form.Activate()
                        Await view2.ExecuteScriptAsync("e=document.querySelector('#marketOrderPriceInput');e.focus();e.value='" & Trim(Str(aValue)) & "'")
                    End If
                    System.Threading.Thread.Sleep(m_option_sleep)

                ' For stop orders aValue is the trigger price; the post-trigger type then picks
                ' either a limit price from a逆指値発動後指値 or a market order.
                Case "逆指"
                    Form.Activate()
                    Await view2.ExecuteScriptAsync("e=document.querySelector('#price-limit-rev');e.focus();var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    System.Threading.Thread.Sleep(m_option_sleep)
                    Form.Activate()
                    Await view2.ExecuteScriptAsync("e=document.querySelector('#stopCondPriceInput');e.focus();e.value='" & Trim(Str(aValue)) & "';")
                    System.Threading.Thread.Sleep(m_option_sleep)

                    If a逆指値発動後執行 = "指値" Then
                        Form.Activate()
                        Await view2.ExecuteScriptAsync("e=document.querySelector('#price-limit-2');e.focus();var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        System.Threading.Thread.Sleep(m_option_sleep)

                        Form.Activate()
                        Await view2.ExecuteScriptAsync("e=document.querySelector('#stopPriceInput');e.focus();e.value='" & Trim(Str(a逆指値発動後指値)) & "';")
                        System.Threading.Thread.Sleep(m_option_sleep)
                    Else
                        Form.Activate()
                        Await view2.ExecuteScriptAsync("e=document.querySelector('#price-market-2');e.focus();var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        System.Threading.Thread.Sleep(m_option_sleep)
                    End If

                Case Else
                    result = 0
                    mess = "失敗(不正な執行)"
                    Call Excelを手前に設定()
                    Call DebugMsgBox("不正な「執行」です。サポート窓口(http://www.support.example/inq/)へお問い合わせ下さい。(" + a執行 + ")", vbCritical + vbMsgBoxSetForeground, "")
                    GoTo function_exit

            End Select
            '-----------------------------------------------------------------------------------------------------------------

            DebugPrint("OrderEntryT R:007", "Log.txt")

            Dim i As Integer
            Dim cnt As Integer

            ' An expiry is honored only for limit and stop orders given as a number; otherwise
            ' errmess is set here, and errmess is tested after 口座指定 runs.
            If (a注文期限 <> "") Then
                If (a執行 = "指値" Or a執行 = "逆指") And IsNumeric(a注文期限) Then

                    ' The option count arrives as JSON text such as "3", which CInt converts.
                    cnt = CInt(Await view2.ExecuteScriptAsync("document.querySelectorAll('select[name=ordValDate]>option').length;"))

                    For i = 1 To cnt
                        ' Each option value comes back as a JSON string including its quotes, so
                        ' removing hyphens and taking 8 characters from position 2 drops the
                        ' opening quote: a quoted YYYY-MM-DD value becomes YYYYMMDD, the form
                        ' a注文期限 must use. nth-child is 1-based, matching the loop start.
                        Me.txt = Await view2.ExecuteScriptAsync("document.querySelector('select[name=ordValDate]>option:nth-child(" & i & ")').value;")
                        Me.txt = Mid(Replace(Me.txt, "-", ""), 2, 8)

                        If a注文期限 = Me.txt Then
                            Await view2.ExecuteScriptAsync("document.querySelector('select[name=ordValDate]>option:nth-child(" & i & ")').selected=true;")
                            Exit For
                        End If

                    Next

                    ' When nothing matched, the For loop leaves i at cnt + 1, so i > cnt means not
                    ' found; with no options at all, cnt is 0, i is 1 and the order fails as well.
                    If i > cnt Then
                        DebugPrint("OrderEntryT R:008", "Log.txt")
                        result = 0
                        mess = "失敗(失敗(指定できない注文期限)"
                        GoTo function_exit

                    End If

                    If (a取引区分 = "成行") Then
                        DebugPrint("OrderEntryT R:009", "Log.txt")
                        result = 0
                        mess = "失敗(成行では注文期限を指定不可)"
                        GoTo function_exit

                    End If

                Else
                    errmess = "失敗(期間指定エラー)"

                End If
            End If

            '-----------------------------------------------------------------------------------------------------------------
            DebugPrint("OrderEntryT R:010", "Log.txt")

            ' errmess is also the channel for 口座指定's own failures; any non-empty value after the
            ' call ends the order with result 0.
            Await 口座指定(a預かり区分)
            If errmess <> "" Then
                DebugPrint("OrderEntryT R:0111", "Log.txt")
                result = 0
                mess = "失敗(" & errmess & ")"
                GoTo function_exit
            End If

            DebugPrint("OrderEntryT R:013", "Log.txt")

            '-----------------------------------------------------------------------------------------------------------------

            DebugPrint("OrderEntryT R:014", "Log.txt")

            ' 円貨決済 clicks the yen radio, 外貨決済 the dollar radio, and an empty value, possible only
            ' for margin orders, clicks neither and leaves the page's choice.
            If a決済方法 = "円貨決済" Then
                Await view2.ExecuteScriptAsync("document.querySelector('input#payment-method--yen').click();")

            Else
                If a決済方法 = "外貨決済" Then
                    Await view2.ExecuteScriptAsync("document.querySelector('input#payment-method--dollar').click();")
                End If

            End If

            '-----------------------------------------------------------------------------------------------------------------

            Form.Activate()
            ' The PIN is JavaScript-string encoded before it is placed in the script literal.
            Await view2.ExecuteScriptAsync("document.querySelector('input[name=""password""]').focus();")
            Await view2.ExecuteScriptAsync("document.querySelector('input[name=""password""]').value='" & HttpUtility.JavaScriptStringEncode(m_pin) & "';")


            '2021/7 --------------------------------------------------------------------------------
            Threading.Thread.Sleep(100)

            ' Before submitting, the visible page text is checked for the deposit shortage notice;
            ' m_option_余力不足時中断 decides between -2 and -1 for this and the other shortage exits.
            Me.txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")
            '----------------------------------------------------------------------------------------------

            If InStr(Me.txt, "受入保証金が不足", CompareMethod.Text) > 0 Then

                DebugPrint("OrderEntryT R:014-1", "Log.txt")

                If m_option_余力不足時中断 Then
                    result = -2
                Else
                    result = -1
                End If
                mess = "失敗(受入保証金不足)"
                GoTo function_exit

            End If

            ' Submitting should lead to the confirmation page, recognized by its acceptance text;
            ' a timeout there shows a dialog and returns -2.
            Await view2.ExecuteScriptAsync("e=document.querySelector('#orderSubmit');e.click();")
            Await EdgeComplete("受け付けます", 0, 0)
            Threading.Thread.Sleep(m_option_sleep)

            If ReturnCd = 9 Then
                Call DebugMsgBox("注文内容確認でタイムアウトが発生しました。", vbCritical + vbMsgBoxSetForeground, "")
                mess = "timeout(注文内容確認)"
                result = -2
                GoTo function_exit

            End If

            ' ReturnCd 8 here means the confirmation text never appeared. The page is checked
            ' first for the DB error retry, then for known messages. Every branch inside ends at
            ' function_exit unless a retry reaches the confirmation page.
            Dim retry_cnt As Integer
            '暗証番号不整合時、暗証番号を再入力してボタンを押す----------------------------------------------------------
            If ReturnCd = 8 Then
                Me.txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")
                Me.ret = InStr(Me.txt, "ＤＢエラーです。", CompareMethod.Text)
                If Me.ret <> 0 And IsDBNull(Me.ret) = False Then

                    DebugPrint("OrderEntryT R:015", "Log.txt")

                    ' The pin is re-entered and the form resubmitted while the DB error remains.
                    ' This runs for at most five resubmissions, after which retry_cnt is 6 and the order
                    ' fails.
                    retry_cnt = 1

RetryPin:
                    Await view2.ExecuteScriptAsync("document.querySelector('input[name=""password""]').focus();")
                    Await view2.ExecuteScriptAsync("document.querySelector('input[name=""password""]').value='" & HttpUtility.JavaScriptStringEncode(m_pin) & "';")
                    '2021/7 --------------------------------------------------------------------------------
                    Threading.Thread.Sleep(100)

                    ' The confirm button is found by its value attribute and clicked with a
                    ' synthetic event, then the acceptance text is awaited again.
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input[value=""注文内容を確認する""]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                    '相手が処理中の当社サーバーがダウンしています。恐れ入りますが、しばらく待って、数回、繰り返し操作してみて下さい。と言う画面が表示

                    Await EdgeComplete("受け付けます", 0, 0)
                    Threading.Thread.Sleep(m_option_sleep)

                    Me.txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")

                    ' Me.ret is recomputed from the freshly read page on each pass, so the loop
                    ' repeats only while the DB error notice persists.
                    Me.ret = InStr(Me.txt, "ＤＢエラーです。", CompareMethod.Text)

                    If Me.ret <> 0 Then
                        retry_cnt = retry_cnt + 1
                        If retry_cnt <= 5 Then GoTo RetryPin

                    End If

                    If retry_cnt > 5 Then

                        DebugPrint("OrderEntryT R:016", "Log.txt")

                        Call DebugMsgBox("注文内容確認でＤＢエラーが発生しました。", vbCritical + vbMsgBoxSetForeground, "")
                        result = 0
                        mess = "失敗(ＤＢエラー)"
                        GoTo function_exit

                    End If

                    ' With the notice gone, reaching the confirmation page (ReturnCd 1) jumps to
                    ' the ordering step; any other ReturnCd falls through to the checks below,
                    ' which read the page now shown.
                    If ReturnCd = 1 Then GoTo OrderConfirmed

                End If


                DebugPrint("OrderEntryT R:017", "Log.txt")
                xStr_html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
                ' result defaults to 0 for the checks below; branches that recognize a rejection
                ' replace it with -1 or -2.
                result = 0

                ' The message popup is read first; a missing popup yields the text "null", so only
                ' a real popup message is classified. Unrecognized popup text goes into mess as
                ' returned, still JSON-quoted.
                Me.txt = Await view2.ExecuteScriptAsync("document.querySelector('#usmsgpop').innerText;")

                If Me.txt <> "null" Then

                    If InStr(Me.txt, "ご指定の注文", CompareMethod.Text) <> 0 Or InStr(Me.txt, "不足しています", CompareMethod.Text) <> 0 Then
                        DebugPrint("OrderEntryT R:018", "Log.txt")
                        If m_option_余力不足時中断 Then
                            result = -2
                        Else
                            result = -1
                        End If
                        mess = "失敗(余力不足)"
                        GoTo function_exit

                    Else
                        If InStr(Me.txt, "受入保証金が不足", CompareMethod.Text) > 0 Then   '受入保証金不足時、処理を中止するか？
                            DebugPrint("OrderEntryT R:018-1", "Log.txt")

                            If m_option_余力不足時中断 Then
                                result = -2
                            Else
                                result = -1
                            End If
                            mess = "失敗(受入保証金不足)"
                            GoTo function_exit

                        End If
                        DebugPrint("OrderEntryT R:019", "Log.txt")

                        result = -1
                        mess = "失敗(" & Me.txt & ")"
                        GoTo function_exit
                    End If

                End If


                ' The converted page HTML is then matched against known rejection messages in a
                ' fixed order, and the first match decides result and mess. Only insufficient
                ' funds consults m_option_余力不足時中断, and only a wrong PIN returns -2
                ' unconditionally.
                Me.ret = InStr(xStr_html, "不足しています")
                If (Me.ret <> 0 And IsDBNull(Me.ret) = False) Then

                    DebugPrint("OrderEntryT R:020", "Log.txt")

                    If m_option_余力不足時中断 Then
                        Call DebugMsgBox("買付余力不足のため中断します。", vbExclamation, "")
                        result = -2
                    Else
                        result = -1
                    End If
                    mess = "失敗(余力不足)"
                    GoTo function_exit
                End If


                Me.ret = InStr(xStr_html, "ご指定の銘柄は、信用取引ができません")
                If (Me.ret <> 0 And IsDBNull(Me.ret) = False) Then

                    DebugPrint("OrderEntryT R:021", "Log.txt")

                    result = -1
                    mess = "失敗(信用取引できない銘柄)"
                    GoTo function_exit

                End If

                Me.ret = InStr(xStr_html, "当該銘柄の売建可能数量が不足しているため、信用新規売建注文を受付できません")
                If (Me.ret <> 0 And IsDBNull(Me.ret) = False) Then

                    DebugPrint("OrderEntryT R:022", "Log.txt")

                    result = -1
                    mess = "失敗(売建可能数量が不足のため新規売建不可)"
                    GoTo function_exit

                End If

                Me.ret = InStr(xStr_html, "この銘柄は売買規制されているため、新規買建注文の受付を停止しています")
                If (Me.ret <> 0 And IsDBNull(Me.ret) = False) Then

                    DebugPrint("OrderEntryT R:023", "Log.txt")

                    result = -1
                    mess = "失敗(売買規制により新規買建停止)"
                    GoTo function_exit

                End If


                Me.ret = InStr(xStr_html, "この銘柄は売買規制されているため、新規売建注文の受付を停止しています")
                If (Me.ret <> 0 And IsDBNull(Me.ret) = False) Then

                    DebugPrint("OrderEntryT R:024", "Log.txt")

                    result = -1
                    mess = "失敗(売買規制により新規売建停止)"
                    GoTo function_exit

                End If

                Me.ret = InStr(xStr_html, "信用新規売建注文の受付時間は19時から取引終了時までとなります")
                If (Me.ret <> 0 And IsDBNull(Me.ret) = False) Then

                    DebugPrint("OrderEntryT R:025", "Log.txt")

                    result = -1
                    mess = "失敗(新規売建受付時間外)"
                    GoTo function_exit

                End If

                Me.ret = InStr(xStr_html, "信用新規売建は行えません")
                If (Me.ret <> 0 And IsDBNull(Me.ret) = False) Then

                    DebugPrint("OrderEntryT R:026", "Log.txt")

                    result = -1
                    mess = "失敗(売建不可)"
                    GoTo function_exit

                End If

                Me.ret = InStr(xStr_html, "注文数量が発注時の売建可能数量を超えています")  '重要！！！！ 他社でも使えるエラーの為
                If (Me.ret <> 0 And IsDBNull(Me.ret) = False) Then

                    DebugPrint("OrderEntryT R:027", "Log.txt")

                    result = -1
                    mess = "失敗(売建不可)"
                    GoTo function_exit

                End If

                Me.ret = InStr(xStr_html, "暗証番号が間違っています。再入力してください。")
                If (Me.ret <> 0 And IsDBNull(Me.ret) = False) Then

                    DebugPrint("OrderEntryT R:028", "Log.txt")

                    Call DebugMsgBox("取引暗証番号が正しくありません。処理を中断します。", vbCritical + vbMsgBoxSetForeground, "")
                    result = -2
                    mess = "失敗(暗証番号エラー)"
                    GoTo function_exit

                End If

                Me.ret = InStr(xStr_html, "数量は、半角数字８桁以内で入力してください")
                If (Me.ret <> 0 And IsDBNull(Me.ret) = False) Then

                    DebugPrint("OrderEntryT R:029", "Log.txt")

                    result = -1
                    mess = "失敗(数量指定エラー)"
                    GoTo function_exit

                End If

                Me.ret = InStr(xStr_html, "価格は、整数8桁以内、小数2桁以内の半角数字で入力してください")
                If (Me.ret <> 0 And IsDBNull(Me.ret) = False) Then

                    DebugPrint("OrderEntryT R:030", "Log.txt")

                    result = -1
                    mess = "失敗(価格指定エラー)"
                    GoTo function_exit

                End If

                'エラー処理--------------------------------------------------------------------
                Me.ret = InStr(xStr_html, "価格を入力してください")
                ' Missing-price messages return 0 rather than the -1 used for the other input
                ' errors.
                If (Me.ret <> 0 And IsDBNull(Me.ret) = False) Then

                    DebugPrint("OrderEntryT R:031", "Log.txt")

                    result = 0
                    mess = "失敗(価格指定エラー)"
                    GoTo function_exit

                End If

                Me.ret = InStr(xStr_html, "指値を指定してください")
                If (Me.ret <> 0 And IsDBNull(Me.ret) = False) Then

                    DebugPrint("OrderEntryT R:0311", "Log.txt")

                    result = 0
                    mess = "失敗(価格指定エラー)"
                    GoTo function_exit

                End If

                ' Check_ErrorDisplay fills errmess from an error display on the page; result stays
                ' 0 from above.
                Await Check_ErrorDisplay()
                If errmess <> "" Then
                    '----------------------------------------------------------------------------
                    DebugPrint("OrderEntryT R:032", "Log.txt")

                    mess = "失敗(" & errmess & ")"
                    GoTo function_exit
                End If


                'エラー無し-----------------------------------------------------------------------
                mess = "失敗(発注条件指定エラー)"
                ' Reached when the confirmation page never appeared and no known message matched;
                ' result stays 0.
                GoTo function_exit

            End If

            '-----------------------------------------------------------------------------------
            '注文処理
            '-----------------------------------------------------------------------------------

OrderConfirmed:
            ' Both the direct path and a successful DB error retry arrive here with the
            ' confirmation page shown.
            DebugPrint("OrderEntryT R:033", "Log.txt")

            'ADD START 2019/11/08 目視確認機能
            ' === 確認ダイアログ ===
            If m_option_OrderVisualConfirm Then
                DebugPrint("ClassRakutenUS::OrderEntryT 注文目視確認", "Log.txt")

                ' When visual confirmation is on, a False answer from ConfirmOrderVisualAsync
                ' cancels with -2 before the final submit.
                If Await ConfirmOrderVisualAsync(32) = False Then
                    DebugPrint("ClassRakutenUS::OrderEntryT 注文目視確認キャンセル", "Log.txt")
                    mess = "中断(注文目視確認キャンセル)"
                    result = -2
                    GoTo function_exit
                End If

            End If
            'ADD E N D 2019/11/08 目視確認機能

            If m_option_Testmode Then ' === テストモードの場合はシミュレーション実施 ===

                ' Test mode stops at the confirmation page and reports success without the final
                ' click, so no order is sent.
                DebugPrint("OrderEntryT R:034", "Log.txt")

                result = 1
                mess = "テスト成功"

            Else

                ' The final submit button is clicked with a synthetic event and the completion
                ' text awaited; an error or timeout here shows a dialog and returns 0.
                Await view2.ExecuteScriptAsync("e=document.querySelector('#sbm');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Await EdgeComplete("受け付けました", 0, 0)
                Threading.Thread.Sleep(m_option_sleep)

                If ReturnCd = 8 Then
                    Call DebugMsgBox("注文処理でエラーが発生しました。", vbCritical + vbMsgBoxSetForeground, "")
                    mess = "注文処理でエラー"
                    result = 0
                    GoTo function_exit

                End If

                If ReturnCd = 9 Then
                    Call DebugMsgBox("注文処理でタイムアウトが発生しました。", vbCritical + vbMsgBoxSetForeground, "")
                    mess = "注文処理でタイムアウト"
                    result = 0
                    GoTo function_exit

                End If

                DebugPrint("OrderEntryT R:035", "Log.txt")
                ' The completion text is checked again in the converted HTML before success is
                ' reported.
                xStr_html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
                Me.ret = InStr(xStr_html, "受け付けました")
                If (Me.ret <> 0 And IsDBNull(Me.ret) = False) Then

                    DebugPrint("OrderEntryT R:036", "Log.txt")

                    result = 1
                    mess = "成功"
                    GoTo function_exit
                End If

                Await Check_ErrorDisplay()
                If errmess <> "" Then
                    '----------------------------------------------------------------------------
                    DebugPrint("OrderEntryT R:037", "Log.txt")

                    result = 0
                    mess = "失敗(" & errmess & ")"
                    GoTo function_exit
                End If

                DebugPrint("OrderEntryT R:038", "Log.txt")

                ' If neither the completion text nor an error display is found, the order state is
                ' unknown, as the message says, and result is 0.
                result = 0
                mess = "失敗(0005) ※注文が成功している可能性もあります"
                GoTo function_exit
            End If

        Catch ex As Exception
            ' === モジュール共通例外ハンドラで統一処理 ===
            DebugPrint("OrderEntryT R:999", "Log.txt")
            ' Any exception sets ReturnCd to 8, takes mess from HandleOrderException, sets
            ' FinishSW and returns directly, skipping the function_exit log line.
            ReturnCd = 8
            mess = HandleOrderException("OrderEntryT", "発注処理", ex, True, True)
            FinishSW = 1
            Exit Function

        End Try

        '-----------------------------------------------------------------------------------
function_exit:

        DebugPrint("OrderEntryT R:900", "Log.txt")

        ' FinishSW 1 marks completion on every normal exit; the exception path sets it itself.
        FinishSW = 1

    End Function

End Class
