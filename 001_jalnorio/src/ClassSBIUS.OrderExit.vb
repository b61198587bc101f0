' Closes a US-stock position through an embedded WebView2 page: it sells spot holdings, or it
' repays margin positions. First it checks the string arguments and the trading PIN. Then it makes
' sure the session is logged in and authorised, opens the sell or repayment page, and fills the
' form by focusing elements with script and typing with SendKeys. After that it submits to the
' confirmation page, optionally pauses for a visual check or stops in test mode, and places the
' order. Outcomes go into the shared fields result, mess and FinishSW, and helper calls such as
' LoginT and EdgeComplete report through ReturnCd. Option Compare Text makes the = and <> checks
' on the argument strings compare as case-insensitive text.
Option Compare Text

Imports System.Diagnostics.CodeAnalysis
Imports System.Linq.Expressions
Imports System.Runtime.CompilerServices
Imports System.Web
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json

Partial Public Class ClassSBIUS
    Inherits ClassBase
    Implements IClassSBIUS
    ''' <summary>
    ''' Parameters are untyped, so they bind late. The sign of aNum chooses the margin side
    ''' (positive means "buy", zero or negative means "sell"), and its absolute value is the
    ''' quantity typed: for -100, Str(Math.Abs(-100)) gives " 100" and Trim sends "100".
    ''' </summary>
    Public Async Function OrderExitT(ByVal aTicker, ByVal aNum, ByVal a執行, ByVal aValue, ByVal a取引区分, ByVal a逆指値発動後執行, ByVal a逆指値発動後指値, ByVal a注文期限, ByVal a預かり区分, ByVal a決済方法) As Task
        DebugPrint("OrderExitT R:000", "Log.txt")
        '初期設定
        If AssignForm("SBI", m_userid, m_pass, m_meigi, Me) Then
            Await InitializeAsync()
        End If
        Form.Activate()
        ' -1 is the value left in place if no later branch assigns another result.
        result = -1
        '条件のチェック
        If a執行 <> "指値" And a執行 <> "成行" And a執行 <> "逆指" Then
            mess = "失敗(執行区分エラー)"
            result = 0
            GoTo Exit_Sub
        End If
        If a取引区分 <> "現物" And a取引区分 <> "信用" And a取引区分 <> "制度" Then
            mess = "失敗(取引区分エラー)"
            result = 0
            GoTo Exit_Sub
        End If
        ' The stop-order follow-up type is checked only for stop orders ("逆指"). It must be limit
        ' or market, because the form has a separate radio button for each.
        If a執行 = "逆指" And a逆指値発動後執行 <> "指値" And a逆指値発動後執行 <> "成行" Then
            mess = "失敗(逆指値発動後執行区分エラー)"
            result = 0
            GoTo Exit_Sub
        End If
        ' An empty account type is accepted and means that neither the general nor the specific
        ' account radio button is clicked later.
        If a預かり区分 <> "" And a預かり区分 <> "一般" And a預かり区分 <> "特定" Then
            mess = "失敗(取引区分エラー)"
            result = 0
            GoTo Exit_Sub
        End If
        ' A settlement method (foreign currency or yen) is required only for spot sales, which
        ' matches the settlement step further down that runs only for spot.
        If a取引区分 = "現物" And a決済方法 <> "外貨決済" And a決済方法 <> "円貨決済" Then
            mess = "失敗(取引区分エラー)"
            result = 0
            GoTo Exit_Sub
        End If
        ' Without a trading PIN the order cannot be confirmed, so the method stops with -2 before
        ' opening any page.
        If m_pin = "" Then
            mess = "失敗(取引パスワードが空白)"
            result = -2
            GoTo Exit_Sub
        End If
        '通常の処理
        mess = ""
        '値段
        If IsDBNull(aValue) OrElse aValue = vbNullString Then
            aValue = 0
        End If
        Try
            Dim retry_cnt As Integer
            Dim LoginSW As Integer = 0
            Dim InnerHTML As String
            ' The login state is read from the live page only while the form is visible; a hidden
            ' form always goes through LoginT.
            If Form.Visible Then
                InnerHTML = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                Dim url As String = view2.CoreWebView2.Source
                    If IsSbiLoggedInHtml(url, InnerHTML) Then
                        LoginSW = 1
                    End If
            End If
            If LoginSW = 0 Then
                Await LoginT()
                ' ReturnCd from LoginT decides whether to continue: -1, 8 (with errmess) and 9
                ' (timeout) all end with -2. Any other code pauses for m_option_sleep and carries
                ' on.
                If ReturnCd = -1 Then result = -2 : GoTo Exit_Sub
                Select Case ReturnCd
                Case 8
                    mess = "失敗(" & errmess & ")"
                    result = -2
                    GoTo Exit_Sub
                Case 9
                    mess = "失敗(IE TimeOut)"
                    result = -2
                    GoTo Exit_Sub
                Case Else
                    Threading.Thread.Sleep(m_option_sleep)
                End Select
            End If

            ' The extra authorisation for foreign trading must succeed before any order page is
            ' opened.
            If Not Await EnsureForeignTradeAuthAsync() Then
                result = -2
                GoTo Exit_Sub
            End If
            Threading.Thread.Sleep(m_option_sleep)
            DebugPrint("OrderExitT R:001", "Log.txt")

            ' Spot sale path: it opens the sell page for the ticker, rejects maintenance or
            ' insufficient holdings with -1, and checks that the form exists before typing the
            ' quantity.
            If a取引区分 = "現物" Then
                view2.CoreWebView2.Navigate(BuildTradeUrl(SBIUS_SPOT_TRADE_URL, "sell", aTicker))
                Await EdgeComplete(確認文, 20000, 0)

                '売り数
                Threading.Thread.Sleep(m_option_sleep)
                InnerHTML = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
                If InStr(InnerHTML, "本画面はメンテナンス中となります", CompareMethod.Text) > 0 Then
                    mess = "失敗(メンテナンス中)"
                    result = -1
                    GoTo Exit_Sub
                End If
                If InStr(InnerHTML, "預り残高が不足しております。保有証券、発注状況を再度ご確認ください", CompareMethod.Text) > 0 Then
                    mess = "失敗(預り残高が不足)"
                    result = -1
                    GoTo Exit_Sub
                End If
                ' The script returns 1 only when both the trade-password input and the quantity
                ' input exist. The string result is converted with CInt.
                Dim isInputExists = Await view2.ExecuteScriptAsync("document.querySelector('input#trade-password') && document.querySelector('div#trade-input input') ? 1 : 0;")
                If CInt(isInputExists) = 0 Then
                    mess = "失敗(注文画面表示)"
                    result = -2
                    GoTo Exit_Sub
                End If

                ' SendKeys types into whichever window has focus, so the form is activated before
                ' every focus-then-type step.
                Form.Activate()
                DebugPrint("OrderExitT R:001", "Log.txt")
                Form.Activate()

                ' The first input under trade-input is the quantity field that receives the typed
                ' absolute quantity.
                Await view2.ExecuteScriptAsync("document.querySelectorAll('div#trade-input input')[0].focus();")
                SendKeys.SendWait(Trim(Str(Math.Abs(aNum))))
                Threading.Thread.Sleep(m_option_sleep)
            ElseIf a取引区分 = "信用" Or a取引区分 = "制度" Then
                view2.CoreWebView2.Navigate(SBIUS_MARGIN_ASSETS_URL)
                Await EdgeComplete(確認文, 20000, 0)
                '売り数
                Threading.Thread.Sleep(m_option_sleep)
                Dim HTML = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                InnerHTML = ConvHTML(HTML)
                If InStr(InnerHTML, "本画面はメンテナンス中となります", CompareMethod.Text) > 0 Or InStr(InnerHTML, "メンテナンス中となります", CompareMethod.Text) > 0 Then
                    mess = "失敗(メンテナンス中)"
                    result = -1
                    GoTo Exit_Sub
                End If
                Form.Activate()
                '売買区分
                Dim tradeKind = If(aNum > 0, "buy", "sell")
                If Not Await OpenMarginRepaymentAsync(aTicker, tradeKind) Then
                    mess = "失敗(該当建玉無し)"
                    result = 0
                    GoTo Exit_Sub
                End If
                '建玉数
                Await EdgeComplete(確認文, 10000, 0)
                Threading.Thread.Sleep(m_option_sleep)
                DebugPrint("OrderExitT R:003", "Log.txt")
                ' After the repayment screen loads, its visible text is checked again for the
                ' maintenance notice, which gives -2 on this path.
                HTML = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                If InStr(HTML, "メンテナンス中となります", CompareMethod.Text) <> 0 Then
                    mess = "失敗(メンテナンス中)"
                    result = -2
                    GoTo Exit_Sub
                End If
                ' Both options are clicked before the quantity field is searched for. If
                ' FocusMarginQuantityInputAsync finds no field, the method ends with -2.
                Await view2.ExecuteScriptAsync("document.querySelector('input#collective').click();")
                Await view2.ExecuteScriptAsync("document.querySelector('input#open_date_asc').click();")

                Form.Activate()
                If Not Await FocusMarginQuantityInputAsync() Then
                    mess = "失敗(返済数量入力欄なし)"
                    result = -2
                    GoTo Exit_Sub
                End If
                SendKeys.SendWait(Trim(Str(Math.Abs(aNum))))
                Threading.Thread.Sleep(m_option_sleep)

            End If
            DebugPrint("OrderExitT R:004", "Log.txt")
            '値
            If a執行 = "成行" Then
                Await view2.ExecuteScriptAsync("document.querySelector('input#market').click();")
            ElseIf a執行 = "指値" Then
                Await view2.ExecuteScriptAsync("document.querySelector('input#limit').click();")
                Threading.Thread.Sleep(m_option_sleep)
                Form.Activate()
                ' For a limit order, the second input in the price selector holds the limit price.
                Await view2.ExecuteScriptAsync("document.querySelectorAll('div#order-form-price-selector input')[1].focus();")
                SendKeys.SendWait(Trim(Str(Math.Abs(aValue))))
                Threading.Thread.Sleep(m_option_sleep)
            ElseIf a執行 = "逆指" Then
                '逆指発動後条件
                Await view2.ExecuteScriptAsync("document.querySelector('input#stop-price').click();")
                Threading.Thread.Sleep(m_option_sleep)
                ' The stop-order form must show six price inputs. The loop queries at most ten
                ' times: retry_cnt starts at 1, each miss sleeps and adds one, and it exits once
                ' the count exceeds 10. Only fewer than six inputs aborts with -2.
                Dim inputCount As Integer = 0
                retry_cnt = 1
                Do
                    inputCount = CInt(Await view2.ExecuteScriptAsync("document.querySelectorAll('div#order-form-price-selector input').length;"))
                    If inputCount <> 6 Then
                        Threading.Thread.Sleep(m_option_sleep)
                        retry_cnt += 1
                        If retry_cnt > 10 Then
                            Exit Do
                        End If
                    Else
                        Exit Do
                    End If
                Loop
                If inputCount < 6 Then
                    mess = "失敗(システﾑ入力エラー)"
                    result = -2
                    GoTo Exit_Sub
                End If
                If a逆指値発動後執行 = "成行" Then
                    Await view2.ExecuteScriptAsync("document.querySelector('input#stop-price-market').click();")
                    Form.Activate()
                    ' The fourth price input takes the trigger price, aValue, for both follow-up
                    ' types. The limit follow-up also fills the sixth input with the price used
                    ' after the trigger.
                    Await view2.ExecuteScriptAsync("document.querySelectorAll('div#order-form-price-selector input')[3].focus();")
                    SendKeys.SendWait(Trim(Str(Math.Abs(aValue))))
                    Threading.Thread.Sleep(m_option_sleep)
                ElseIf a逆指値発動後執行 = "指値" Then
                    Await view2.ExecuteScriptAsync("document.querySelector('input#stop-price-limit').click();")
                    Form.Activate()
                    Await view2.ExecuteScriptAsync("document.querySelectorAll('div#order-form-price-selector input')[3].focus();")
                    SendKeys.SendWait(Trim(Str(Math.Abs(aValue))))
                    Threading.Thread.Sleep(m_option_sleep)
                    '指値部分
                    Form.Activate()
                    Await view2.ExecuteScriptAsync("document.querySelectorAll('div#order-form-price-selector input')[5].focus();")
                    SendKeys.SendWait(Trim(Str(Math.Abs(a逆指値発動後指値))))
                    Threading.Thread.Sleep(m_option_sleep)
                End If
            End If
            ' An empty expiry selects a day order. Any other value is read as YYYYMMDD and typed
            ' into the date picker as YYYY/MM/DD. Because market orders cannot take a date, a
            ' market order with an expiry is rejected with result 0.
            If a注文期限 = "" Then
                Await view2.ExecuteScriptAsync("document.querySelector('input#today').click();")
            ElseIf a執行 <> "成行" Then
                Await view2.ExecuteScriptAsync("document.querySelector('input#specified').click();")

                Dim myDate As String = Mid(a注文期限, 1, 4) & "/" & Mid(a注文期限, 5, 2) & "/" & Mid(a注文期限, 7, 2)
                Form.Activate()
                Await view2.ExecuteScriptAsync("document.querySelector('div.react-datepicker__input-container input').focus();")
                SendKeys.SendWait(myDate)
                Threading.Thread.Sleep(m_option_sleep)
            ElseIf a執行 = "成行" Then
                mess = "失敗(成行で期限指定はできません)"
                result = 0
                GoTo Exit_Sub
            End If
            '預貸区分
            If a預かり区分 = "一般" Then
                Await view2.ExecuteScriptAsync("document.querySelector('#general').click();")
            ElseIf a預かり区分 = "特定" Then
                Await view2.ExecuteScriptAsync("document.querySelector('#specific').click();")
            End If
            '決済方法
            If a取引区分 = "現物" Then
                If a決済方法 = "外貨決済" Then
                    Await view2.ExecuteScriptAsync("document.querySelector('#foreign').click();")
                ElseIf a決済方法 = "円貨決済" Then
                    Await view2.ExecuteScriptAsync("document.querySelector('#yen').click();")
                End If
            End If

            '取引パスワード
            Form.Activate()
            Await view2.ExecuteScriptAsync("e=document.querySelector('input#trade-password');e.focus();")
            ' The regex wraps the SendKeys special characters + ^ % ~ ( ) { } [ ] in braces, so
            ' they are typed literally. For example, "a+b" is sent as "a{+}b".
            SendKeys.SendWait(System.Text.RegularExpressions.Regex.Replace(m_pin, "[+^%~(){}\[\]]", "{$0}"))
            Threading.Thread.Sleep(m_option_sleep)

            ' This runs after the password is typed and before the button is clicked, so its
            ' change to the form is in place when the confirmation page is requested.
            Await DisableOrderConfirmOmitAsync()

            Await view2.ExecuteScriptAsync("document.querySelector('button#password-button').click();")
            Threading.Thread.Sleep(m_option_sleep)

            ' Any additional authentication raised by the password step must finish, or the method
            ' ends with -2.
            If Not Await WaitTradeAdditionalAuthAsync("OrderExitT") Then
                result = -2
                GoTo Exit_Sub
            End If

            ' After waiting for the confirmation page, ReturnCd 9 means timeout (-2). ReturnCd 8
            ' means the page stayed on input with an error. Any other code moves on to
            ' confirmation.
            Await EdgeComplete("注文発注", 0, 0)
            If ReturnCd = 9 Then
                'TimeOut
                DebugPrint("OrderExitT R:005", "Log.txt")
                mess = "Timeout(注文確認画面表示)"
                result = -2
                GoTo Exit_Sub
            ElseIf ReturnCd = 8 Then
                ' Known validation messages are checked in order and the first match wins. A wrong
                ' password also shows a message box and ends with -2; the others end with -1.
                InnerHTML = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))

                If InStr(InnerHTML, "取引パスワードが正しくありません", CompareMethod.Text) > 0 Then
                    DebugPrint("OrderExitT R:008", "Log.txt")
                    mess = "失敗(取引パスワードが違います)"
                    DebugMsgBox("取引パスワードが正しくありません。処理を中断します。", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, "")
                    result = -2
                    GoTo Exit_Sub
                End If

                If InStr(InnerHTML, " 売却可能株数を超えています", CompareMethod.Text) > 0 Then
                    DebugPrint("OrderExitT R:009", "Log.txt")
                    mess = "失敗(売却可能株数を超過)"
                    result = -1
                    GoTo Exit_Sub
                End If
                If InStr(InnerHTML, "数量をご入力ください", CompareMethod.Text) > 0 Then
                    DebugPrint("OrderExitT R:009", "Log.txt")
                    mess = "失敗(数量指定エラー)"
                    result = -1
                    GoTo Exit_Sub
                End If
                If InStr(InnerHTML, "価格をご入力ください", CompareMethod.Text) > 0 Then
                    DebugPrint("OrderExitT R:010", "Log.txt")
                    mess = "失敗(価格指定エラー)"
                    result = -1
                    GoTo Exit_Sub
                End If
                If InStr(InnerHTML, "逆指値注文を執行する条件価格をご入力ください", CompareMethod.Text) > 0 Then
                    DebugPrint("OrderExitT R:011", "Log.txt")
                    mess = "失敗(逆指値格指定エラー)"
                    result = -1
                    GoTo Exit_Sub
                End If
                If InStr(InnerHTML, "逆指値注文の執行条件(指値・成行)をご選択ください", CompareMethod.Text) > 0 Then
                    DebugPrint("OrderExitT R:012", "Log.txt")
                    mess = "失敗(逆指値注文の執行条件エラー)"
                    result = -1
                    GoTo Exit_Sub
                End If
                If InStr(InnerHTML, "逆指値注文の指値価格をご入力ください", CompareMethod.Text) > 0 Then
                    DebugPrint("OrderExitT R:013", "Log.txt")
                    mess = "失敗(逆指値発動後指値指定エラー)"
                    result = -1
                    GoTo Exit_Sub
                End If
                If InStr(InnerHTML, "期間をご入力ください", CompareMethod.Text) > 0 Then
                    DebugPrint("OrderExitT R:014", "Log.txt")
                    mess = "失敗(期間指定エラー)"
                    result = -1
                    GoTo Exit_Sub
                End If
                DebugPrint("OrderExitT R:015", "Log.txt")
                ' When no known message matched, the helper's error text is used first. Failing
                ' that, the text between the first ">" and the next "<" after a text-danger div is
                ' used, and otherwise a generic input error.
                errmess = Await GetSbiUsErrorTextAsync()
                If errmess <> "" Then
                    result = -1
                    mess = "失敗(" & errmess & ")"
                    GoTo Exit_Sub
                Else
                    Dim startpos = InStr(InnerHTML, "<div class=text-danger", CompareMethod.Text)
                    If startpos > 0 Then
                        result = -1
                        mess = "失敗(" & cutoff(InnerHTML, ">", "<", startpos, 0, 0) & ""
                    Else
                        result = -1
                        mess = "失敗(注文入力エラー)"
                    End If
                End If
                GoTo Exit_Sub
            End If
            ' The optional visual check pauses on the confirmation page, and cancelling ends with
            ' -2 without submitting.
            If m_option_OrderVisualConfirm Then
                DebugPrint("ClassSBIUS::OrderExitT 注文目視確認", "Log.txt")
                If Not Await ConfirmOrderVisualAsync(32) Then
                    DebugPrint("ClassSBIUS::OrderExitT 注文目視確認キャンセル", "Log.txt")
                    mess = "中断(注文目視確認キャンセル)"
                    result = -2
                    GoTo Exit_Sub
                End If
            End If
            'テストモード
            If m_option_Testmode Then
                DebugPrint("OrderExitT R:014", "Log.txt")
                result = 1
                mess = "テスト成功"
                GoTo Exit_Sub
            End If
            DebugPrint("OrderExitT R:015", "Log.txt")
            mess = "成功"

            ' Submission is clicked only after all earlier checks have passed. A failed click is
            ' reported as a timeout.
            If Not Await ClickOrderSubmitAsync() Then
                mess = "Timeout(注文発注)"
                result = -2
                GoTo Exit_Sub
            End If
            ' ReturnCd 1 means the acceptance page appeared (result 1). ReturnCd 8 reads the page
            ' error text (-1), and 9 is a timeout (-2).
            Await EdgeComplete("注文を受付いたしました", 0, 0)
            If ReturnCd = 1 Then
                mess = "成功"
                result = 1
                GoTo Exit_Sub
            ElseIf ReturnCd = 8 Then
                DebugPrint("OrderExitT R:016", "Log.txt")
                errmess = Await GetSbiUsErrorTextAsync()
                If errmess <> "" Then
                    result = -1
                    mess = "失敗(" & errmess & ")"
                    GoTo Exit_Sub
                Else
                    result = -1
                    mess = "失敗(注文発注エラー)"
                    GoTo Exit_Sub
                End If
            ElseIf ReturnCd = 9 Then
                'TimeOut
                DebugPrint("OrderExitT R:017", "Log.txt")
                mess = "Timeout(注文発注)"
                result = -2
                GoTo Exit_Sub
            End If
        Catch ex As Exception
            DebugPrint("OrderExitT R:999", "Log.txt")
            ReturnCd = 8
            mess = HandleOrderException("OrderExitT", "手仕舞い処理", ex, True, True)
            FinishSW = 1
            Exit Function
        End Try
' Every GoTo Exit_Sub lands here. FinishSW = 1 marks completion on this path, as it does in the
' exception path.
Exit_Sub:
        DebugPrint("OrderExitT R:900", "Log.txt")
        FinishSW = 1
    End Function
End Class
