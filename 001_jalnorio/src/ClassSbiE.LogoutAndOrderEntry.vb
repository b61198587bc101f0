Option Compare Text

Imports System.Threading

Partial Public Class ClassSbiE
    Inherits ClassBase
    Implements IClassSbiE

    ''' <summary>
    ''' SBI：ログアウト（非同期）
    ''' </summary>
    ''' <returns></returns>
    Public Async Function logoutT() As Task

        ' Every exit below ends at eend, so FinishSWL is set even when the user ID or password
        ' is empty or an exception is caught.
        DebugPrint("ClassSbiE::LogoutT R:000", "Log.txt")

        Try
            ' Without credentials the form is neither closed nor removed from Accounts; only
            ' FinishSWL is set.
            If m_userid = "" Then
                GoTo eend
            End If

            If m_pass = "" Then
                GoTo eend
            End If

            If AssignForm("SBI", m_userid, m_pass, m_meigi, Me) Then
                Await InitializeAsync()
            End If

            ' A hidden form skips the page logout and cache clearing but still reaches
            ' Form.Close and the Accounts cleanup.
            If Form.Visible = False Then
                GoTo cend
            End If

            Dim sw As Stopwatch = New Stopwatch
            sw.Restart()
            ' The loop ends when the page has no logout link, when the thank-you text appears,
            ' or when m_option_timeout is exceeded. The timeout is checked only after a click,
            ' so a page already without the link exits on the first pass.
            Do While True
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                If InStr(html, "ActionID=logout") = 0 Then
                    Exit Do
                End If
                Await view2.ExecuteScriptAsync("document.querySelector('a.slc-nav-link[href*=""ActionID=logout""]').click();")
                Await EdgeComplete(確認文, 0, 0)

                '違った場合に帰れる。
                Thread.Sleep(m_option_sleep)
                Dim body As String = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                If InStr(body, "SBI証券をご利用いただきありがとうございました。", CompareMethod.Text) <> 0 Then
                    Exit Do
                End If
                If m_option_timeout < sw.ElapsedMilliseconds Then
                    Exit Do
                End If
            Loop

            view2.Stop() 'これでページの読み込みを中止します。フォームは閉じません。
            Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")
            Close()
cend:
        Catch ex As Exception
            ' A failure skips Form.Close and the Accounts cleanup.
            GoTo eend
        End Try

        Form.Close()

        Dim n As Integer
        ' Matching entries are blanked rather than removed, so Count and the positions of
        ' other accounts stay unchanged. Nothing happens when Accounts is empty.
        If Accounts IsNot Nothing Then
            For n = 1 To Accounts.Count
                If Accounts(n - 1) = account Then
                    Accounts(n - 1) = ""
                End If
            Next
        End If

eend:
        FinishSWL = 1

    End Function

    ''' <summary>
    ''' SBI：注文（非同期）
    ''' </summary>
    ''' <param name="aCode"></param>
    ''' <param name="aMarket"></param>
    ''' <param name="aNum"></param>
    ''' <param name="a執行"></param>
    ''' <param name="aValue"></param>
    ''' <param name="a取引区分"></param>
    ''' <param name="a逆指値発動後執行"></param>
    ''' <param name="a逆指値発動後指値"></param>
    ''' <param name="a注文種別"></param>
    ''' <param name="a子1執行"></param>
    ''' <param name="a子1Value"></param>
    ''' <param name="a子1逆指値発動後執行"></param>
    ''' <param name="a子1逆指値発動後指値"></param>
    ''' <param name="a子2Value"></param>
    ''' <param name="a子2逆指値発動後執行"></param>
    ''' <param name="a子2逆指値発動後指値"></param>
    ''' <param name="a注文期限"></param>
    ''' <param name="a子注文期限"></param>
    ''' <param name="a口座"></param>
    ''' <param name="aSOR"></param>
    ''' <returns></returns>
    Public Async Function OrderEntryT(aCode As Object, aMarket As Object, aNum As Object, a執行 As Object, aValue As Object, a取引区分 As Object,
                            a逆指値発動後執行 As Object, a逆指値発動後指値 As Object,
                            a注文種別 As Object,
                            a子1執行 As Object, a子1Value As Object,
                            a子1逆指値発動後執行 As Object,
                            a子1逆指値発動後指値 As Object, a子2Value As Object,
                            a子2逆指値発動後執行 As Object,
                            a子2逆指値発動後指値 As Object, a注文期限 As Object,
                            a子注文期限 As Object, a口座 As Object, aSOR As Object) As Task
        Try
            DebugPrint("DoFuncE:SBI")
            Dim onetwo As Integer = 0

            Dim 指値 As Double = 0
            Dim 逆指値 As Double = 0
            Dim 子1指値 As Double = 0
            Dim 子1逆指値 As Double = 0
            Dim 子2指値 As Double = 0
            Dim 子2逆指値 As Double = 0

            Dim newForm As Boolean


            Dim 売 As Object
            Dim 買 As Object

            Dim 逆指値方法 As Object
            Dim 子1逆指値方法 As Object
            Dim 子2逆指値方法 As Object

            newForm = AssignForm("SBI", m_userid, m_pass, m_meigi, Me)

            ' AssignForm gives True for a new form, whose browser must be started; otherwise the
            ' existing browser is reused without initialisation.
            If newForm Then
                Await InitializeAsync()
            End If

            ' A market containing "ねい" selects the buy path and resets aMarket to 1. Anything
            ' else sells. a執行 is then reduced to one of four fixed strings, so later checks
            ' see only those values.
            If InStr(aMarket, "ねい") > 0 Then
                onetwo = 2
                aMarket = 1
                If InStr(a執行, "指", CompareMethod.Text) > 0 Then
                    a執行 = "指値買"
                Else
                    a執行 = "成行買"
                End If
            Else
                onetwo = 1
                If InStr(a執行, "指", CompareMethod.Text) > 0 Then
                    a執行 = "指値売"
                Else
                    a執行 = "成行売"
                End If
            End If

            ' When WaitStatus returns True no order page is opened and nothing is sent.
            If WaitStatus(newForm, aCode, com_Value(aNum), "SBI") = True Then
                Exit Function
            End If


            ' Prices stay 0 unless a stop order is requested.
            If InStr(a執行, "指") > 0 Then '指

                If InStr(a注文種別, "逆") > 0 Then '逆指値
                    逆指値 = CDbl(aValue)   'コード発動のため逆指値は必要
                    指値 = CDbl(a逆指値発動後指値)
                    逆指値方法 = "LST"
                End If
            Else
                If InStr(a注文種別, "逆") > 0 Then '逆指値
                    逆指値 = CDbl(aValue)   'コード発動のため逆指値は必要
                    指値 = CDbl(a逆指値発動後指値)
                    逆指値方法 = "MKT" 'オンライン専用指定
                End If
            End If

            If InStr(a子1執行, "指") > 0 Then '指

                If InStr(a子1執行, "逆") > 0 Then '逆指値
                    子1逆指値 = CDbl(a子1Value)   'コード発動のため逆指値は必要
                    子1指値 = CDbl(a子1逆指値発動後指値)
                    子1逆指値方法 = "LST"
                End If
            Else
                If InStr(a子1執行, "逆") > 0 Then '逆指値
                    子1逆指値 = CDbl(a子1Value)   'コード発動のため逆指値は必要
                    子1指値 = CDbl(a子1逆指値発動後指値)
                    子1逆指値方法 = "MKT" 'オンライン専用指定
                End If
            End If

            ' Both second-child prices are always converted with CDbl. An empty string throws
            ' InvalidCastException, which the Catch turns into warning(False). Nothing
            ' converts to 0.
            If InStr(a子2逆指値発動後執行, "指") > 0 Then '指
                子2逆指値 = CDbl(a子2Value)   'コード発動のため逆指値は必要
                子2指値 = CDbl(a子2逆指値発動後指値)
                子2逆指値方法 = "LST"
            Else
                子2逆指値 = CDbl(a子2Value)   'コード発動のため逆指値は必要
                子2指値 = CDbl(a子2逆指値発動後指値)
                子2逆指値方法 = "MKT" 'オンライン専用指定
            End If

            Select Case (onetwo)
                Case 1 '売
                    DebugPrint("DoFuncE:SBI 売")

                    売 = Await tagGetAStatus売T(newForm)
                    買 = Await tagGetAStatus買T(newForm)

                    ' Both forms receive code and num, but only the sell form is opened and
                    ' submitted.
                    Await Class_AFunc.SetvalueT(売, "code", aCode)
                    Await Class_AFunc.SetvalueT(買, "code", aCode)
                    Await Class_AFunc.SetvalueT(売, "num", aNum)
                    Await Class_AFunc.SetvalueT(買, "num", aNum)

                    Await OpenT(売)

                    Await SetMarketT(売, 売, "sor", aSOR)
                    Await Class_AFunc.SetvalueT(売, "num4", a口座)   '一般

                    ' The third argument, 1 for sell and 2 for buy, matches onetwo.
                    Await SetsexT(売, aMarket, 1)

                    Await 執行指値T(売, 指値, 逆指値, 逆指値方法, 子1指値, 子1逆指値, 子1逆指値方法, 子2指値, 子2逆指値, 子2逆指値方法)

                    ' Both forms are disposed, including the one that was never opened.
                    If Not 売 Is Nothing Then 売.Dispose()
                    If Not 買 Is Nothing Then 買.Dispose()
                Case 2
                    DebugPrint("DoFuncE:SBI 買")

                    売 = Await tagGetAStatus売T(newForm)
                    買 = Await tagGetAStatus買T(newForm)

                    Await Class_AFunc.SetvalueT(売, "code", aCode)
                    Await Class_AFunc.SetvalueT(買, "code", aCode)
                    Await Class_AFunc.SetvalueT(売, "num", aNum)
                    Await Class_AFunc.SetvalueT(買, "num", aNum)

                    Await OpenT(買)

                    Await SetMarketT(買, 買, "sor", aSOR)
                    Await Class_AFunc.SetvalueT(買, "num4", a口座)   '一般

                    Await SetsexT(買, aMarket, 2)

                    Await 執行指値T(買, 指値, 逆指値, 逆指値方法, 子1指値, 子1逆指値, 子1逆指値方法, 子2指値, 子2逆指値, 子2逆指値方法)

                    If Not 売 Is Nothing Then 売.Dispose()
                    If Not 買 Is Nothing Then 買.Dispose()
            End Select

            ' Reached after either branch. It is skipped only when an exception occurs.
            cancel_button(newForm)

        Catch ex As Exception
            warning(False)
        Finally
            FinishSW = 1
        End Try
    End Function

    '-----------------------------------------------------------------------------
    ' OrderEntryT の部品：注文入力画面 (WPLETstT001Control) の片側を埋めて発注する
    '-----------------------------------------------------------------------------

    ''' <summary>
    ''' The quantity as whole shares: 1000, "1,000" and 1000.0 all give 1000; empty or
    ''' non-numeric gives 0.
    ''' </summary>
    Private Shared Function com_Value(value As Object) As Long
        Dim s As String = Replace(CStr(If(value, "")), ",", "")
        If Not IsNumeric(s) Then Return 0
        Return CLng(CDbl(s))
    End Function

    ''' <summary>
    ''' Waits until the browser shows the order-entry page of a live session, logging in first
    ''' when the form is new or shows no session. True stops the order before any page is filled:
    ''' no code, no quantity, a failed login or no order-entry page, with result and mess telling
    ''' why. The caller waits synchronously, so the page work runs while messages are pumped.
    ''' </summary>
    Private Function WaitStatus(newForm As Boolean, code As Object, num As Long, company As String) As Boolean
        If Trim(CStr(If(code, ""))) = "" Then
            result = -1
            mess = "失敗(銘柄コードが空白)"
            Return True
        End If
        If num <= 0 Then
            result = -1
            mess = "エラー(株数が0)"
            Return True
        End If
        Return Not PumpUntilDone(OpenOrderPageT(newForm, company))
    End Function

    Private Async Function OpenOrderPageT(newForm As Boolean, company As String) As Task(Of Boolean)
        Dim loggedIn As Boolean = False
        If Not newForm AndAlso Form.Visible Then
            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
            loggedIn = InStr(html, "お客様サイトへログイン") = 0 And InStr(view2.CoreWebView2.Source, "sbisec.co.jp") > 0
        End If
        If Not loggedIn Then
            Await LoginT()
            If ReturnCd <> 1 Then
                If mess = "" Then mess = "失敗(" & company & " ログイン)"
                result = -2
                Return False
            End If
        End If

        Await view2.ExecuteScriptAsync("document.querySelector('#domestic-global-nav')?.click();")
        Await EdgeComplete(確認文, 0, 0)
        Await Sleep(m_option_sleep)
        Await view2.ExecuteScriptAsync("document.querySelector('ul#domestic-local-nav a[href*=""WPLETstT001Control""]')?.click();")
        Await EdgeComplete(確認文, 0, 0)
        Await Sleep(m_option_sleep)
        If InStr(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;"), "注文入力") = 0 Then
            result = -2
            mess = "失敗(注文入力画面表示)"
            Return False
        End If
        Return True
    End Function

    Private Function tagGetAStatus売T(newForm As Boolean) As Task(Of Class_AFunc)
        Return Task.FromResult(New Class_AFunc(1))
    End Function

    Private Function tagGetAStatus買T(newForm As Boolean) As Task(Of Class_AFunc)
        Return Task.FromResult(New Class_AFunc(2))
    End Function

    ''' <summary>
    ''' Opens the side on the page (trade_kbn radio 0 現物買, 1 現物売) and writes the values it
    ''' already holds.
    ''' </summary>
    Private Async Function OpenT(a As Class_AFunc) As Task
        Await view2.ExecuteScriptAsync("document.getElementsByName('trade_kbn')[" & If(a.Side = 1, 1, 0) & "].checked = true;")
        a.IsOpen = True
        For Each name In a.Values.Keys.ToList()
            Await a.WriteT(name)
        Next
    End Function

    Private Async Function SetMarketT(a As Class_AFunc, b As Class_AFunc, name As String, value As Object) As Task
        Await Class_AFunc.SetvalueT(a, name, value)
        If b IsNot a Then
            Await Class_AFunc.SetvalueT(b, name, value)
        End If
    End Function

    ''' <summary>
    ''' Picks the market of the input_market list: a number picks that option by position (the
    ''' buy path's 1 is the first), a name or code (東証, t ...) the option whose text holds the
    ''' market's name; an empty market leaves the page's default.
    ''' </summary>
    Private Async Function SetsexT(a As Class_AFunc, market As Object, side As Integer) As Task
        DebugPrint("ClassSbiE::SetsexT side=" & side & " market=" & CStr(market), "Log.txt")
        Dim m As String = Trim(CStr(If(market, "")))
        If m = "" Then Exit Function
        If IsNumeric(m) Then
            Await view2.ExecuteScriptAsync("document.querySelector('select[name=""input_market""]>option:nth-child(" & CInt(m) & ")').selected=true;")
            Exit Function
        End If
        Select Case ConvMarketCode(m)
            Case "t", "q" : m = "東証"
            Case "n" : m = "名証"
            Case "f" : m = "福証"
            Case "s" : m = "札証"
        End Select
        Await view2.ExecuteScriptAsync("o=Array.from(document.querySelectorAll('select[name=""input_market""]>option')).find(o => o.innerText.includes('" & System.Web.HttpUtility.JavaScriptStringEncode(m) & "')); if (o) o.selected=true;")
    End Function

    ''' <summary>
    ''' Sets the execution condition of the open side and places the order. A trigger price makes
    ''' a stop order (after it: limit with LST, market with MKT), a price alone a limit order,
    ''' neither a market order. A second-child trigger price adds the OCO legs. Test mode stops on
    ''' the confirmation page with result 1; otherwise result is 1 once the page accepts the order.
    ''' </summary>
    Private Async Function 執行指値T(a As Class_AFunc, 指値 As Double, 逆指値 As Double, 逆指値方法 As Object,
                                  子1指値 As Double, 子1逆指値 As Double, 子1逆指値方法 As Object,
                                  子2指値 As Double, 子2逆指値 As Double, 子2逆指値方法 As Object) As Task
        If 逆指値 > 0 Then
            Await view2.ExecuteScriptAsync("document.getElementsByName('in_sasinari_kbn')[2].checked = true;")
            Await view2.ExecuteScriptAsync("document.getElementsByName('input_trigger_price')[0].value='" & 逆指値 & "';")
            If 逆指値方法 = "LST" Then
                Await view2.ExecuteScriptAsync("document.getElementsByName('gsn_sasinari_kbn')[0].checked = true;")
                Await view2.ExecuteScriptAsync("document.getElementsByName('gsn_input_price')[0].value='" & 指値 & "';")
            Else
                Await view2.ExecuteScriptAsync("document.getElementsByName('gsn_sasinari_kbn')[1].checked = true;")
            End If
        ElseIf 指値 > 0 Then
            Await view2.ExecuteScriptAsync("document.getElementsByName('in_sasinari_kbn')[0].checked = true;")
            Await view2.ExecuteScriptAsync("document.getElementsByName('input_price')[0].value='" & 指値 & "';")
        Else
            Await view2.ExecuteScriptAsync("document.getElementsByName('in_sasinari_kbn')[1].checked = true;")
        End If

        If 子2逆指値 > 0 Then
            Await view2.ExecuteScriptAsync("e=document.getElementById('stocktype_oco');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Await Sleep(m_option_sleep)
            Await view2.ExecuteScriptAsync("document.getElementById('oco_input_quantity').value='" & CStr(a.Values("num")) & "';")
            Await view2.ExecuteScriptAsync("document.getElementsByName('oco1_input_price')[0].value='" & If(子1指値 > 0, 子1指値, 子1逆指値) & "';")
            Await view2.ExecuteScriptAsync("document.getElementsByName('oco2_input_trigger_price')[0].value='" & 子2逆指値 & "';")
            If 子2逆指値方法 = "LST" Then
                Await view2.ExecuteScriptAsync("document.getElementsByName('oco2_gsn_sasinari_kbn')[0].checked = true;")
                Await view2.ExecuteScriptAsync("document.getElementsByName('oco2_gsn_input_price')[0].value='" & 子2指値 & "';")
            Else
                Await view2.ExecuteScriptAsync("document.getElementsByName('oco2_gsn_sasinari_kbn')[1].checked = true;")
            End If
        End If

        Await view2.ExecuteScriptAsync("document.getElementsByName('trade_pwd')[0].value='" & System.Web.HttpUtility.JavaScriptStringEncode(m_pin) & "';")
        Await view2.ExecuteScriptAsync("e = document.querySelector('#botton1');e.click();")
        Await EdgeComplete(確認文, 0, 0)
        Await Check_ErrorDisplay()
        If errmess <> "" Then
            result = -1
            mess = errmess
            Exit Function
        End If
        If ReturnCd = 8 Then
            result = -2
            mess = "Timeout(注文確認画面表示)"
            Exit Function
        End If
        If m_option_OrderVisualConfirm AndAlso Not Await ConfirmOrderVisualAsync(32) Then
            result = -2
            mess = "中断(注文目視確認キャンセル)"
            Exit Function
        End If
        If m_option_Testmode Then
            result = 1
            mess = "テスト成功"
            Exit Function
        End If

        Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""注文発注""]');a=e.parentElement;a.click();")
        Await EdgeComplete(確認文, 0, 0)
        html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
        If InStr(html, "注文を受け付けました") > 0 Or InStr(html, "注文完了") > 0 Then
            result = 1
            mess = "成功"
            Exit Function
        End If
        Await Check_ErrorDisplay()
        result = 0
        mess = If(errmess <> "", errmess, "失敗(注文受付)")
    End Function

    ''' <summary>
    ''' After the order run: an order that was not sent (test mode, a rejection) leaves its
    ''' confirmation page through the page's back button, so the next job starts on a clean form.
    ''' </summary>
    Private Sub cancel_button(newForm As Boolean)
        If result = 1 And Not m_option_Testmode Then Exit Sub
        view2.ExecuteScriptAsync("Array.from(document.querySelectorAll('a,button,input[type=""button""]')).find(e => ['戻る', '訂正する'].includes(((e.innerText || e.value || '') + '').trim()))?.click();")
    End Sub

    ''' <summary>
    ''' An error ended the order run. sent tells whether the order may already have gone out:
    ''' then its result is unknown (-2), else it failed (-1).
    ''' </summary>
    Private Sub warning(sent As Boolean)
        result = If(sent, -2, -1)
        mess = "失敗(発注処理エラー)"
        DebugMsgBox("発注処理でエラーが発生しました。" & If(sent, "注文履歴をご確認ください。", "注文は送信されていません。"), MsgBoxStyle.Exclamation, "")
    End Sub

End Class
