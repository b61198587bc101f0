' Places a US stock order by driving a brokerage order page inside the WebView2 control view2. It
' checks the order arguments and makes sure the session is logged in and foreign trading is
' authorised. It then opens the spot or margin buy/sell page, fills each field by focusing it with
' a script and typing with SendKeys, submits, and sorts the resulting page text into an outcome.
' The outcome goes into the shared fields result and mess: 1 means success, -1 a failure of this
' order, -2 a failure of login, page, password or timeout, and 0 a market order given an expiry.
' FinishSW is set to 1 on every exit path; ReturnCd, set by LoginT and EdgeComplete, decides most
' branches.
Option Compare Text
Option Strict Off
Imports Microsoft
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System
Imports System.Net.Mail
Imports System.Runtime
Imports System.Threading
Imports System.Web

Partial Public Class ClassSBIUS
    Inherits ClassBase
    Implements IClassSBIUS

    ' // 発注
    Public Async Function OrderEntryT(ByVal aTicker, ByVal aNum, ByVal a執行, ByVal aValue, ByVal a取引区分, ByVal a逆指値発動後執行, ByVal a逆指値発動後指値, ByVal a注文期限, ByVal a預かり区分, ByVal a決済方法) As Task
        DebugPrint("OrderEntryT R:000", "Log.txt")
        ' When AssignForm returns True, InitializeAsync runs before any use of view2; the form is
        ' activated in both cases.
        If AssignForm("SBI", m_userid, m_pass, m_meigi, Me) Then
            Await InitializeAsync()
        End If
        Form.Activate()
        ' result starts at -1, so an early exit that sets no code of its own reports a plain
        ' failure.
        result = -1
        ' // 注文データ
        If a執行 <> "指値" And a執行 <> "成行" And a執行 <> "逆指" Then
            mess = "失敗(執行区分エラー)"
            result = -1
            GoTo OrderEntry_Exit
        End If
        If a取引区分 <> "現物" And a取引区分 <> "信用" And a取引区分 <> "制度" Then
            mess = "失敗(取引区分エラー)"
            result = -1
            GoTo OrderEntry_Exit
        End If
        If a執行 = "逆指" And a逆指値発動後執行 <> "指値" And a逆指値発動後執行 <> "成行" Then
            mess = "失敗(逆指値発動後執行区分エラー)"
            result = -1
            GoTo OrderEntry_Exit
        End If
        ' An empty account type is allowed; in that case neither account radio button is clicked
        ' further down.
        If a預かり区分 <> "" And a預かり区分 <> "一般" And a預かり区分 <> "特定" Then
            mess = "失敗(取引区分エラー)"
            result = -1
            GoTo OrderEntry_Exit
        End If
        ' Only spot orders need a settlement method; for margin orders a決済方法 is never checked or
        ' used.
        If a取引区分 = "現物" And a決済方法 <> "外貨決済" And a決済方法 <> "円貨決済" Then
            mess = "失敗(決済方法エラー)"
            result = -1
            GoTo OrderEntry_Exit
        End If
        ' The trade password is typed into the page later, so an empty one is rejected up front
        ' with -2 instead of failing on the confirmation page.
        If m_pin = "" Then
            mess = "失敗(取引パスワードが空白)"
            result = -2
            GoTo OrderEntry_Exit
        End If
        mess = ""
        ' A null or Nothing price becomes 0 so that Math.Abs and Str work on it below; market
        ' orders never type the price.
        If IsDBNull(aValue) = True OrElse aValue = Nothing Then
            aValue = 0
        End If
        Try
            DebugPrint("OrderEntryT R:001", "Log.txt")
            Dim loggedIn As Integer = 0
            Dim html As String
            ' The page is checked for an existing login only while the form is visible; a hidden
            ' form always goes through LoginT.
            If Form.Visible Then
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                If IsSbiLoggedInHtml(view2.CoreWebView2.Source, html) Then
                    loggedIn = 1
                End If
            End If
            If loggedIn = 0 Then
                DebugPrint("OrderEntryT R:002", "Log.txt")
                Await LoginT()
                ' LoginT reports through ReturnCd: -1, 8 and 9 end the order with -2, and any
                ' other value continues.
                If ReturnCd = -1 Then result = -2 : GoTo OrderEntry_Exit
                If ReturnCd = 8 Then
                    mess = "失敗(" & errmess & ")"
                    result = -2
                    GoTo OrderEntry_Exit
                End If
                If ReturnCd = 9 Then
                    mess = "失敗(IE TimeOut)"
                    result = -2
                    GoTo OrderEntry_Exit
                End If
                Thread.Sleep(m_option_sleep)
            End If
            ' // 外国証券取引開始画面
            Dim foreignAuthReady As Boolean = Await EnsureForeignTradeAuthAsync()
            If Not foreignAuthReady Then
                result = -2
                GoTo OrderEntry_Exit
            End If
            Thread.Sleep(m_option_sleep)
            Form.Activate()
            DebugPrint("OrderEntryT R:003", "Log.txt")
            ' Spot orders always open the buy page. Margin orders open the buy page when aNum > 0
            ' and the sell page otherwise, including 0. For example, aNum = -100 on margin opens
            ' the sell page, and 100 is typed as the quantity because of Math.Abs.
            If a取引区分 = "現物" Then
                view2.CoreWebView2.Navigate(BuildTradeUrl(SBIUS_SPOT_TRADE_URL, "buy", aTicker))
            ElseIf aNum > 0 Then
                view2.CoreWebView2.Navigate(BuildTradeUrl(SBIUS_MARGIN_TRADE_URL, "buy", aTicker))
            Else
                view2.CoreWebView2.Navigate(BuildTradeUrl(SBIUS_MARGIN_TRADE_URL, "sell", aTicker))
            End If
            ' ReturnCd from this wait is not checked; the body text and the input check below
            ' decide whether the page is usable.
            Await EdgeComplete(確認文, 20000, 0)
            Thread.Sleep(m_option_sleep)

            html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
            If InStr(html, "本画面はメンテナンス中となります", CompareMethod.Text) > 0 Then
                mess = "失敗(メンテナンス中  )"
                result = -1
                GoTo OrderEntry_Exit
            End If

            ' The page counts as an order form only if both the trade password box and a spot or
            ' margin quantity input exist. The script returns "1" or "0" as text, which CInt turns
            ' into a number.
            Dim isOrderPage As String = Await view2.ExecuteScriptAsync("document.querySelector('input#trade-password') && (document.querySelector('div#trade-input input') || document.querySelector('div#trade-margin-input input')) ? 1 : 0;")
            If CInt(isOrderPage) = 0 Then
                mess = "失敗(注文画面表示)"
                result = -2
                GoTo OrderEntry_Exit
            End If
            DebugPrint("OrderEntryT R:004", "Log.txt")
            ' SendKeys sends keystrokes to the active window, so the form is activated before
            ' every typed value.
            Form.Activate()
            ' // 株数
            If a取引区分 = "現物" Then
                Await view2.ExecuteScriptAsync("document.querySelectorAll('div#trade-input input')[0].focus();")
            Else
                Await view2.ExecuteScriptAsync("document.querySelectorAll('div#trade-margin-input input')[0].focus();")
            End If
            ' Str puts a leading space before a positive number and Trim removes it. For example,
            ' -100 becomes 100, then " 100", and "100" is what gets typed.
            SendKeys.SendWait(Trim(Str(Math.Abs(aNum))))
            Thread.Sleep(m_option_sleep)
            ' // 値段
            If a執行 = "成行" Then
                Await view2.ExecuteScriptAsync("document.querySelector('input#market').click();")
            ElseIf a執行 = "指値" Then
                Await view2.ExecuteScriptAsync("document.querySelector('input#limit').click();")
                Thread.Sleep(m_option_sleep)
                Form.Activate()
                Await view2.ExecuteScriptAsync("document.querySelectorAll('div#order-form-price-selector input')[1].focus();")
                SendKeys.SendWait(Trim(Str(Math.Abs(aValue))))
                Thread.Sleep(m_option_sleep)
            ElseIf a執行 = "逆指" Then
                ' After stop-price is chosen, the selector must show six inputs. The count is read
                ' up to 10 times, with retry_cnt going from 1 to 10 and a sleep after each miss.
                ' Fewer than six ends the order with -2; more than six is accepted.
                Await view2.ExecuteScriptAsync("document.querySelector('input#stop-price').click();")
                Thread.Sleep(m_option_sleep)
                Dim inputCount As Integer = 0
                Dim retry_cnt As Integer = 1
OrderEntry_Retry2:
                ' ExecuteScriptAsync returns the count as JSON text; with Option Strict Off it is
                ' converted to Integer when assigned.
                inputCount = Await view2.ExecuteScriptAsync("document.querySelectorAll('div#order-form-price-selector input').length;")
                If inputCount <> 6 Then
                    Thread.Sleep(m_option_sleep)
                    retry_cnt = retry_cnt + 1
                    If retry_cnt <= 10 Then
                        GoTo OrderEntry_Retry2
                    End If
                End If
                If inputCount < 6 Then
                    mess = "失敗(システﾑ入力エラー)"
                    result = -2
                    GoTo OrderEntry_Exit
                End If
                ' In both stop variants the trigger price aValue goes into input index 3. Only the
                ' limit variant also types the post-trigger limit a逆指値発動後指値 into index 5.
                If a逆指値発動後執行 = "成行" Then
                    Await view2.ExecuteScriptAsync("document.querySelector('input#stop-price-market').click();")
                    Form.Activate()
                    Await view2.ExecuteScriptAsync("document.querySelectorAll('div#order-form-price-selector input')[3].focus();")
                    SendKeys.SendWait(Trim(Str(Math.Abs(aValue))))
                    Thread.Sleep(m_option_sleep)
                ElseIf a逆指値発動後執行 = "指値" Then
                    Await view2.ExecuteScriptAsync("document.querySelector('input#stop-price-limit').click();")
                    Form.Activate()
                    Await view2.ExecuteScriptAsync("document.querySelectorAll('div#order-form-price-selector input')[3].focus();")
                    SendKeys.SendWait(Trim(Str(Math.Abs(aValue))))
                    Thread.Sleep(m_option_sleep)
                    Form.Activate()
                    ' // 逆指値発動後指値価格
                    Await view2.ExecuteScriptAsync("document.querySelectorAll('div#order-form-price-selector input')[5].focus();")
                    SendKeys.SendWait(Trim(Str(Math.Abs(a逆指値発動後指値))))
                    Thread.Sleep(m_option_sleep)
                End If
            End If
            ' An empty expiry selects today. Otherwise the value is read as YYYYMMDD, reshaped to
            ' YYYY/MM/DD with Mid, and typed into the date picker. A market order given an expiry
            ' exits with result 0 before anything is submitted.
            If a注文期限 = "" Then
                Await view2.ExecuteScriptAsync("document.querySelector('input#today').click();")
            ElseIf a執行 <> "成行" Then
                Await view2.ExecuteScriptAsync("document.querySelector('input#specified').click();")
                Dim a注文期限_年月日 As String = Mid(a注文期限, 1, 4) & "/" & Mid(a注文期限, 5, 2) & "/" & Mid(a注文期限, 7, 2)
                Form.Activate()
                Await view2.ExecuteScriptAsync("document.querySelector('div.react-datepicker__input-container input').focus();")
                SendKeys.SendWait(a注文期限_年月日)
                Thread.Sleep(m_option_sleep)
            ElseIf a執行 = "成行" Then
                mess = "失敗(成行で期限指定はできません)"
                result = 0
                GoTo OrderEntry_Exit
            End If
            ' The account and settlement radio buttons are clicked only for the exact values
            ' accepted above; other values leave the page defaults in place.
            If a預かり区分 = "一般" Then
                Await view2.ExecuteScriptAsync("document.querySelector('#general').click();")
            ElseIf a預かり区分 = "特定" Then
                Await view2.ExecuteScriptAsync("document.querySelector('#specific').click();")
            End If

            If a取引区分 = "現物" Then
                If a決済方法 = "外貨決済" Then
                    Await view2.ExecuteScriptAsync("document.querySelector('#foreign').click();")
                ElseIf a決済方法 = "円貨決済" Then
                    Await view2.ExecuteScriptAsync("document.querySelector('#yen').click();")
                End If
            End If

            Form.Activate()
            ' // 取引パスワード
            Await view2.ExecuteScriptAsync("e=document.querySelector('input#trade-password');e.focus();")
            ' SendKeys treats + ^ % ~ ( ) { } [ ] as control syntax, so the regex wraps each of
            ' them in braces to type it literally. For example, "a+b" is sent as "a{+}b".
            SendKeys.SendWait(System.Text.RegularExpressions.Regex.Replace(m_pin, "[+^%~(){}\[\]]", "{$0}"))
            Thread.Sleep(m_option_sleep)
            Await DisableOrderConfirmOmitAsync()
            DebugPrint("OrderEntryT R:005", "Log.txt")

            ' // 注文ボタン
            Await view2.ExecuteScriptAsync("document.querySelector('button#password-button').click();")
            Thread.Sleep(m_option_sleep)

            ' If the extra authentication step does not complete, the order ends with -2.
            If Not Await WaitTradeAdditionalAuthAsync("OrderEntryT") Then
                result = -2
                GoTo OrderEntry_Exit
            End If

            ' // 確認画面判定 テスト

            Await EdgeComplete("注文発注", 0, 0)
            If ReturnCd = 9 Then
                mess = "Timeout(注文確認画面表示)"
                result = -2
                GoTo OrderEntry_Exit
            End If
            ' Errors are matched against known page messages in a fixed order. If none matches,
            ' the error text from GetSbiUsErrorTextAsync is tried, then the first text-danger div,
            ' and last a generic input error.
            If ReturnCd = 8 Then
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                html = ConvHTML(html)
                ' Shortages of buying power, deposit, holdings or margin capacity give -1. When
                ' m_option_余力不足時中断 is set, they give -2 and show a message box instead.
                If InStr(html, "買付余力が不足", CompareMethod.Text) > 0 Then
                    DebugPrint("OrderEntry   R:D007", "Log.txt")
                    result = -1
                    mess = "失敗(買付余力不足)"
                    If m_option_余力不足時中断 = True Then
                        DebugMsgBox("買付余力不足のため中断します。", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "")
                        result = -2
                    Else
                        result = -1
                    End If
                    GoTo OrderEntry_Exit
                End If
                If InStr(html, "受入保証金が不足", CompareMethod.Text) > 0 Then
                    DebugPrint("OrderEntry   R:D007-1", "Log.txt")
                    result = -1
                    mess = "失敗(受入保証金不足)"
                    If m_option_余力不足時中断 = True Then
                        DebugMsgBox("受入保証金不足のため中断します。", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "")
                        result = -2
                    Else
                        result = -1
                    End If
                    GoTo OrderEntry_Exit
                End If
                If InStr(html, "預り残高が不足", CompareMethod.Text) > 0 Then
                    DebugPrint("OrderEntry   R:D008", "Log.txt")
                    mess = "失敗(預り残高不足)" ' //  現引・現渡関連
                    If m_option_余力不足時中断 = True Then
                        DebugMsgBox("信用新規建余力不足のため中断します。", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "")
                        result = -2
                    Else
                        result = -1
                    End If
                    GoTo OrderEntry_Exit
                End If
                If InStr(html, "信用建余力が不足", CompareMethod.Text) > 0 Or InStr(html, "現金担保が不足", CompareMethod.Text) > 0 Then
                    DebugPrint("OrderEntry   R:D008", "Log.txt")
                    mess = "失敗(余力不足)"
                    If m_option_余力不足時中断 = True Then
                        DebugMsgBox("信用新規建余力不足のため中断します。", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "")
                        result = -2
                    Else
                        result = -1
                    End If
                    GoTo OrderEntry_Exit
                End If
                ' An unavailable margin stock or a wrong trade password always gives -2. The
                ' password case also shows a foreground critical message box.
                If InStr(html, "ご指定の銘柄では信用取引のご注文を受付できません", CompareMethod.Text) > 0 Then
                    DebugPrint("OrderEntry   R:D009", "Log.txt")
                    mess = "失敗(信用取引不可)"
                    result = -2
                    GoTo OrderEntry_Exit
                End If
                If InStr(html, "取引パスワードが正しくありません", CompareMethod.Text) > 0 Then
                    DebugPrint("OrderEntry   R:D010", "Log.txt")
                    mess = "失敗(取引パスワードが違います)"
                    DebugMsgBox("取引パスワードが正しくありません。処理を中断します。", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly Or MsgBoxStyle.MsgBoxSetForeground, "")
                    result = -2
                    GoTo OrderEntry_Exit
                End If
                ' The missing-field messages for quantity, price, stop condition, stop price, stop
                ' limit and period are input errors of this order, so each gives -1.
                If InStr(html, "数量をご入力ください", CompareMethod.Text) > 0 Then
                    DebugPrint("OrderEntry   R:D011", "Log.txt")
                    mess = "失敗(数量指定エラー)"
                    result = -1
                    GoTo OrderEntry_Exit
                End If
                If InStr(html, "価格をご入力ください", CompareMethod.Text) > 0 Then
                    DebugPrint("OrderEntry   R:D012", "Log.txt")
                    mess = "失敗(価格指定エラー)"
                    result = -1
                    GoTo OrderEntry_Exit
                End If
                If InStr(html, "逆指値注文の執行条件(指値・成行)をご選択ください", CompareMethod.Text) > 0 Then
                    DebugPrint("OrderEntry R:012", "Log.txt")
                    mess = "失敗(逆指値注文の執行条件エラー)"
                    result = -1
                    GoTo OrderEntry_Exit
                End If
                If InStr(html, "逆指値注文を執行する条件価格をご入力ください", CompareMethod.Text) > 0 Then
                    DebugPrint("OrderEntry   R:D014", "Log.txt")
                    mess = "失敗(逆指値格指定エラー)"
                    result = -1
                    GoTo OrderEntry_Exit
                End If
                If InStr(html, "逆指値注文の指値価格をご入力ください", CompareMethod.Text) > 0 Then
                    DebugPrint("OrderEntry   R:D015", "Log.txt")
                    mess = "失敗(逆指値発動後指値指定エラー)"
                    result = -1
                    GoTo OrderEntry_Exit
                End If
                If InStr(html, "期間をご入力ください", CompareMethod.Text) > 0 Then
                    DebugPrint("OrderEntry   R:D016", "Log.txt")
                    mess = "失敗(期間指定エラー)"
                    result = -1
                    GoTo OrderEntry_Exit
                End If
                errmess = Await GetSbiUsErrorTextAsync()
                If errmess <> "" Then
                    result = -1
                    mess = "失敗(" & errmess & ")"
                    GoTo OrderEntry_Exit
                End If
                Dim p1 As Integer
                ' The position of the first text-danger div is passed to cutoff with the
                ' delimiters > and <, and the text it returns becomes the failure message.
                p1 = InStr(html, "<div class=text-danger", CompareMethod.Text)
                If p1 > 0 Then
                    result = -1
                    mess = "失敗(" & cutoff(html, ">", "<", p1, 0, 0) & ")"
                Else
                    result = -1
                    mess = "失敗(注文入力エラー)"
                End If
                GoTo OrderEntry_Exit
            End If
            ' When visual confirmation is on, declining it cancels the order with -2 before
            ' anything is submitted.
            If m_option_OrderVisualConfirm Then
                DebugPrint("ClassSBIUS::OrderEntryT 注文目視確認", "Log.txt")
                If Not Await ConfirmOrderVisualAsync(32) Then
                    DebugPrint("ClassSBIUS::OrderEntryT 注文目視確認キャンセル", "Log.txt")
                    mess = "中断(注文目視確認キャンセル)"
                    result = -2
                    GoTo OrderEntry_Exit
                End If
            End If

OrderEntry_Jump1:
            ' Test mode stops at the confirmation page and reports result 1 without clicking the
            ' final submit button.
            If m_option_Testmode Then
                DebugPrint("OrderEntryT R:020", "Log.txt")
                result = 1
                mess = "テスト成功"
                GoTo OrderEntry_Jump2
            Else
                DebugPrint("OrderEntryT R:021", "Log.txt")
            End If

            ' mess is set to success ahead of submission; every failure branch below overwrites
            ' it.
            mess = "成功"

            ' If the final submit button cannot be clicked, this is reported as an order timeout
            ' with -2.
            If Not Await ClickOrderSubmitAsync() Then
                mess = "Timeout(注文発注)"
                result = -2
                GoTo OrderEntry_Exit
            End If

            ' Waits for the order-accepted text. ReturnCd 1 is success, 8 takes the page error
            ' text or a generic order error with -1, and 9 is a timeout with -2.
            Await EdgeComplete("注文を受付いたしました", 0, 0)
            If ReturnCd = 1 Then
                DebugPrint("OrderEntryT R:022", "Log.txt")
                mess = "成功"
                result = 1
                GoTo OrderEntry_Jump2

            ElseIf ReturnCd = 8 Then
                DebugPrint("OrderEntryT R:023", "Log.txt")
                errmess = Await GetSbiUsErrorTextAsync()
                If errmess <> "" Then
                    result = -1
                    mess = "失敗(" & errmess & ")"
                    GoTo OrderEntry_Exit
                End If
                result = -1
                mess = "失敗(注文発注エラー)"
                GoTo OrderEntry_Exit

            ElseIf ReturnCd = 9 Then
                DebugPrint("OrderEntryT R:024", "Log.txt")
                mess = "Timeout(注文発注)"
                result = -2
                GoTo OrderEntry_Exit
            End If

OrderEntry_Jump2:

        Catch ex As Exception
            DebugPrint("OrderEntryT R:999", "Log.txt")
            ReturnCd = 8
            mess = HandleOrderException("OrderEntryT", "発注処理", ex, True, True)
            Me.FinishSW = 1
            Exit Function
        End Try

' This shared exit is reached by every early GoTo and, through OrderEntry_Jump2, by normal
' completion; it marks the call as finished with FinishSW = 1.
OrderEntry_Exit:
        DebugPrint("OrderEntryT R:900", "Log.txt")
        Me.FinishSW = 1

    End Function

End Class
