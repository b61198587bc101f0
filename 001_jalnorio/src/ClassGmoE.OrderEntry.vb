' Places one stock order by driving an embedded WebView2 page, injecting JavaScript to fill and
' submit the site's order form. The arguments are checked first, then a logged-in session is
' confirmed or restored through LoginT, the stock code is searched, and Yes/No prompts warn about
' regulated, tender-offer or 整理銘柄 issues. Every script depends on the page left by the one before
' it, so the calls must run in this order, and EdgeComplete or Sleep(m_option_sleep) separates
' page changes. Nothing is returned: the outcome is left in the shared fields result, mess,
' ReturnCd and FinishSW. After submitting, the page HTML is searched for known rejection texts,
' and each text maps to a result code and message.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Media
Imports System.Web
Imports Newtonsoft.Json
Imports Microsoft.Web
Imports System.Threading.Tasks


Partial Public Class ClassGmoE
    Inherits ClassBase
    Implements IClassGmoE

    ''' <summary>
    ''' Parameters are untyped, so under Option Strict Off each one is Object and is late-bound. The
    ''' function returns a bare Task and reports only through class fields.
    ''' </summary>
    Public Overloads Async Function OrderEntryT(aCode, aMarket, aNum, a執行, aValue, a取引区分, a逆指値発動後指値, a注文期限 _
            , a口座) As Task

        DebugPrint("ClassGmoE::OrderEntryT R:000", "Log.txt")

        ' When AssignForm returns True, InitializeAsync is awaited before any script touches
        ' view2, so the web view is ready for the calls that follow.
        If AssignForm("GMO", m_userid, m_pass, m_meigi, Me) Then
            Await InitializeAsync()
        End If

        ' This check runs on the raw market and execution text, before ConvMarketCode and
        ' Conv執行条件, and before result is reset on the next lines. InStr matches substrings, so for
        ' SOR "寄指" is rejected because it contains 寄, and "引成" is rejected because it contains 引.
        Select Case UCase(aMarket)
            Case "SOR"
                If InStr(a執行, "寄") <> 0 Or InStr(a執行, "引") <> 0 Or InStr(a執行, "不成") <> 0 Or InStr(a執行, "指成") <> 0 Then
                    mess = "エラー(SORでは指定できない執行(" & a執行 & "))"
                    result = -1
                    GoTo ExitOrder
                End If
        End Select

        ' 1 means the current page is already on the trading site and is assumed logged in. 0
        ' sends control through LoginT below.
        Dim FlgLogined As Integer = 0
        result = 1
        mess = ""

        ' A zero quantity stops the order. The sign of a nonzero aNum later chooses sell or buy,
        ' so only its absolute value becomes the share count.
        If aNum = 0 Then
            mess = "エラー(株数が0)"
            result = -1
            GoTo ExitOrder
        End If

        ' The market, trading class and execution type are normalised here. StrConv with vbNarrow
        ' makes the execution text half-width, so later Select Case labels such as "IOC指" match
        ' even if full-width letters were passed in.
        aMarket = ConvMarketCode(aMarket)
        a取引区分 = Conv取引区分(a取引区分)
        a執行 = StrConv(Conv執行条件(a執行, True), vbNarrow)
        ' A missing price becomes 0, so the string concatenations into the price scripts below
        ' always have a value to write.
        If IsNothing(aValue) = True Then
            aValue = 0
        End If


        Try

            ' The login state is probed only when the form is visible. A hidden form keeps
            ' FlgLogined at 0 and always goes through LoginT.
            If Form.Visible = True Then

                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                If InStr(view2.CoreWebView2.Source, "https://kabu.click-sec.com/", CompareMethod.Text) > 0 Then
                    FlgLogined = 1
                End If

            End If


            If FlgLogined = 1 Then

                DebugPrint("ClassGmoE::OrderEntryT R:0001", "Log.txt")

                Await DispatchByText("a", "株式", 1)

                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)

                ' Under Option Compare Text, Like is case-insensitive, and sec* accepts any path
                ' segment starting with sec. If the stock menu does not lead to the
                ' information-message list, the session is treated as expired.
                If view2.CoreWebView2.Source Like "https://kabu.click-sec.com/sec*/kabu/displayInformationMessageList.do" = False Then
                    FlgLogined = 0
                End If

            End If

            If FlgLogined = 0 Then

                DebugPrint("ClassGmoE::OrderEntryT R:002", "Log.txt")

                Await LoginT()

                ' ReturnCd values 8, 9, -1 and -2 left by LoginT all end the order with -2 before
                ' the form is touched.
                If ReturnCd = 8 Then
                    result = -2
                    GoTo ExitOrder
                End If

                If ReturnCd = 9 Or ReturnCd = -1 Or ReturnCd = -2 Then
                    result = -2
                    GoTo ExitOrder
                End If

                ' After a fresh login the same stock-menu navigation and waits are repeated, so
                ' both branches reach the same page before the order-history link is looked up.
                Await Sleep(m_option_sleep)
                Await DispatchByText("a", "株式", 1)
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
            End If
            ' GetHrefByText is expected to leave the found link in PUrl. Both the spot URL and the
            ' margin URL are then taken from that one value, so the spot and margin paths share a
            ' single page.
            Await GetHrefByText("a", "注文履歴（取消・変更）", 1)

            m_Genbutsu_Url = PUrl
            m_Shinyou_Url = PUrl

            DebugPrint("ClassGmoE::OrderEntry   R:D003", "Log.txt")

            ' The code is written into the search box as a single-quoted JavaScript literal. A
            ' synthetic MouseEvents click (bubbles false, cancelable true) is then dispatched on
            ' the search button instead of calling click().
            Await view2.ExecuteScriptAsync("document.querySelector('input#searchKey').value='" + aCode + "';")
            Await view2.ExecuteScriptAsync("e=document.querySelector('button#meigaraSearchButton');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

            Await EdgeComplete(確認文, 0, 0)
            Await Sleep(m_option_sleep)
            '銘柄検索データ内容エラー検出
            'エラーメッセージ一覧
            '※検索文字列に誤りがあります。
            '※お探ししている銘柄がございません。

            Await Check_ErrorDisplay()

            ' Check_ErrorDisplay fills errmess when the search page shows an error. A non-empty
            ' errmess ends the order with result 0 and wraps the page text in mess.
            If errmess <> "" Then

                result = 0
                mess = "失敗(" & errmess & ")"

                GoTo ExitOrder

            End If
            '寄付の指値が正常かの確認
            If m_option_指値自動調整 Then
                ' The board footer price range is read only when automatic limit adjustment is on.
                txt = Await view2.ExecuteScriptAsync("e=document.querySelector('dd#boardFooterPriceRange').innerText;")
                txt = Trimz(txt)
                ' The range text is cut at ～ and 円. For a range shown as 500～700円, first gets 500
                ' and last gets 700. Note that the adjusters receive them in the order last,
                ' first.
                Dim first As Double = cutoff(txt, "", "～", 1, 0, 0)
                Dim last As Double = cutoff(txt, "～", "円", 1, 0, 0)
                DebugPrint("ClassGmoE::OrderEntry   R:D004", "Log.txt")
                ' a執行 has already been converted and narrowed at this point. Only the listed limit
                ' types, and the stop type 逆指, are adjusted; market types pass through unchanged.
                Select Case a執行
                    Case "指値", "寄指", "引指", "指成", "不成", "IOC指"
                        指値自動調整(aValue, a執行, aNum, last, first)
                    Case "逆指"
                        逆指値自動調整(aValue, a逆指値発動後指値, a執行, aNum, last, first)
                End Select
            End If
            ' The body is read again after the search, because the warnings below are searched in
            ' the stock page's HTML.
            html = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;")
            html = ConvHTML(html)

            ' The regulation block starts at the link marker, or at the </div> marker when that
            ' form exists. It ends at the first </ul> after that start. For example, w2=100 and
            ' w1=400 give Mid(html, 100, 300), which stops just before </ul>.
            Dim w2 As Integer = InStr(html, "この銘柄の規制措置一覧</a>", CompareMethod.Text)
            ' The search in the next lines runs only when w2 is nonzero, so InStr is never given a
            ' start position of 0.
            If w2 <> 0 And m_option_規制措置 Then
                Dim w3 As Integer = InStr(html, "この銘柄の規制措置一覧</div>", CompareMethod.Text)
                If w3 <> 0 Then w2 = w3
                Dim w1 = InStr(w2, html, "</ul>", CompareMethod.Text)
                If w1 <> 0 Then
                    'テキスト取得
                    Dim data() As String = Split(GetSandwichedStringList(Mid(html, w2, w1 - w2), "<li>", "</li>"), ",")
                    Dim Buf As String = aCode & aMarket & ":この銘柄には規制措置がありますが仕掛け発注しますか？" & vbCrLf
                    For i = 0 To UBound(data)
                        Buf = Buf & cdataconv(data(i)) & vbCrLf
                    Next i
                    ' Excelを手前に設定 is called before each prompt in this section. Answering No ends
                    ' the order with result -1 and a skip message; Yes continues to the next
                    ' check.
                    Excelを手前に設定()
                    If DebugMsgBox(Buf, MsgBoxStyle.YesNo + MsgBoxStyle.MsgBoxSetForeground, "規制措置あり") = MsgBoxResult.No Then
                        mess = "規制措置スキップ"
                        result = -1
                        GoTo ExitOrder
                    End If
                End If
            End If
            '公開買付期間中なら
            DebugPrint("ClassGmoE::OrderEntry   R:D005", "Log.txt")
            ' InStr returns a position. Under Option Strict Off any nonzero position counts as
            ' True, so a match anywhere in the page triggers the prompt.
            If InStr(html, "公開買付期間中", CompareMethod.Text) Then
                Excelを手前に設定()
                If MsgBoxResult.No = DebugMsgBox(aCode & aMarket & ":公開買付期間中ですが仕掛け発注しますか？", MsgBoxStyle.YesNo + MsgBoxStyle.MsgBoxSetForeground, "公開買付期間中") Then
                    mess = "公開買付期間スキップ"
                    result = -1
                    GoTo ExitOrder
                End If
            End If
            '整理銘柄なら
            If InStr(html, "整理銘柄", CompareMethod.Text) Then
                Excelを手前に設定()
                If MsgBoxResult.No = DebugMsgBox(aCode & aMarket & ":整理銘柄ですが仕掛け発注しますか？", MsgBoxStyle.YesNo + MsgBoxStyle.MsgBoxSetForeground, "整理銘柄") Then
                    mess = "整理銘柄スキップ"
                    result = -1
                    GoTo ExitOrder
                End If
            End If

            DebugPrint("ClassGmoE::OrderEntry R:006", "Log.txt")

            ' Option Compare Text makes these Case labels case-insensitive, so the upper-cased "T"
            ' and "Q" match "t" and "q" and both write the same market value. An empty market
            ' leaves the page's field untouched. Any other code fails with -1 before anything is
            ' clicked.
            Select Case UCase(aMarket)
                Case "SOR"
                    Await view2.ExecuteScriptAsync("document.getElementById('marketCode').value='315';")
                Case "t"
                    Await view2.ExecuteScriptAsync("document.getElementById('marketCode').value='001';")
                Case "q"
                    Await view2.ExecuteScriptAsync("document.getElementById('marketCode').value='001';")
                Case Else
                    If aMarket <> "" Then
                        result = -1
                        mess = "失敗(取引市場が不正です)"
                        GoTo ExitOrder
                    End If
            End Select

            DebugPrint("ClassGmoE::OrderEntry R:007", "Log.txt")

            ' An account type other than the three listed clicks nothing, and the page's current
            ' toggle stays in effect.
            Select Case a口座
                Case "一般"
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input#kouzaToggleIppan');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Case "特定"
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input#kouzaToggleTokutei');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Case "NISA"
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input#kouzaToggleNisa');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            End Select

            DebugPrint("ClassGmoE::OrderEntry R:008", "Log.txt")

            '逆指なら
            If a執行 = "逆指" Then
                Await view2.ExecuteScriptAsync("e=document.querySelector('input#leaveOrderTypeToggleStopLimit');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await Sleep(m_option_sleep)
            End If

            DebugPrint("ClassGmoE::OrderEntry R:009", "Log.txt")

            ' Only 現物 and 無期限 are named. Every other value, including an empty one, selects the 制度
            ' toggle.
            Select Case a取引区分
                Case "現物"
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input#torihikiToggleGenbutsu');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Case "無期限"
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input#torihikiToggleMukigen');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Case Else
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input#torihikiToggleSeido');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            End Select

            DebugPrint("ClassGmoE::OrderEntry R:010", "Log.txt")

            ' A negative quantity clicks the sell toggle and a positive one clicks the buy toggle.
            If aNum < 0 Then

                Await view2.ExecuteScriptAsync("e=document.querySelector('input#baibaiToggleUri');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

            Else

                Await view2.ExecuteScriptAsync("e=document.querySelector('input#baibaiToggleKai');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

            End If

            ' Str puts a leading space before positive numbers, so for aNum = -300, Str(300) gives
            ' " 300" and Trim leaves "300".
            Await view2.ExecuteScriptAsync("document.querySelector('input#jyuchuuSuuryo').value='" & Trim(Str(Math.Abs(aNum))) & "';")


            DebugPrint("ClassGmoE::OrderEntry R:010", "Log.txt")

            ' Market-style types click marketOrder and leave the price empty. Limit-style types
            ' write aValue into limitPrice. The second script in each case picks the execution
            ' condition. 不成 and 指成 both use the same Sashinari toggle.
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
                    Await view2.ExecuteScriptAsync("document.querySelector('input#limitPrice').value='" & aValue & "';")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input#shikkouToggleNon');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Case "寄指"
                    Await view2.ExecuteScriptAsync("document.querySelector('input#limitPrice').value='" & aValue & "';")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input#shikkouToggleYori');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Case "引指"
                    Await view2.ExecuteScriptAsync("document.querySelector('input#limitPrice').value='" & aValue & "';")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input#shikkouToggleHike');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Case "不成"
                    Await view2.ExecuteScriptAsync("document.querySelector('input#limitPrice').value='" & aValue & "';")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input#shikkouToggleSashinari');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Case "指成"
                    Await view2.ExecuteScriptAsync("document.querySelector('input#limitPrice').value='" & aValue & "';")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input#shikkouToggleSashinari');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Case "IOC成行", "IOC成"
                    Await view2.ExecuteScriptAsync("document.querySelector('input#marketOrder').click();")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input#shikkouToggleIoc');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Case "IOC指"
                    Await view2.ExecuteScriptAsync("document.querySelector('input#limitPrice').value='" & aValue & "';")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input#shikkouToggleIoc');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                ' For a stop order aValue is the trigger price. A sell triggers at or below it and
                ' a buy triggers at or above it.
                Case "逆指"
                    Await view2.ExecuteScriptAsync("document.querySelector('input#triggerPrice').value='" & aValue & "';")
                    If aNum < 0 Then
                        Await view2.ExecuteScriptAsync("e=document.querySelector('input#triggerVectorToggleBelow');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Else
                        Await view2.ExecuteScriptAsync("e=document.querySelector('input#triggerVectorToggleAbove');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    End If

                    ' An after-trigger price of Nothing or 0 makes the triggered order a market
                    ' order. Any other value is written as its limit, and IOC is also selected
                    ' unless m_option_slip執行区分 is "指値".
                    If IsNothing(a逆指値発動後指値) Or a逆指値発動後指値 = 0 Then
                        Await view2.ExecuteScriptAsync("document.querySelector('input#marketOrder').click();")
                    Else
                        Await view2.ExecuteScriptAsync("document.querySelector('input#limitPrice').value='" & a逆指値発動後指値 & "';")
                        If m_option_slip執行区分 <> "指値" Then
                            Await view2.ExecuteScriptAsync("e=document.querySelector('input#shikkouToggleIoc');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        End If
                    End If
            End Select

            DebugPrint("ClassGmoE::OrderEntry R:011", "Log.txt")

            ' An expiry date is applied only to 指値 and 逆指 orders. For other types a注文期限 is
            ' ignored. The date is written exactly as passed; the site's YYYYMMDD and holiday
            ' rejections are caught in the checks after submitting.
            If a注文期限 <> "" And (a執行 = "指値" Or a執行 = "逆指") Then
                ' 20240122
                Await view2.ExecuteScriptAsync("e=document.querySelector('input#invalidDateToggleShitei');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await Sleep(m_option_sleep)
                Await view2.ExecuteScriptAsync("document.querySelector('input#designatedDate').value='" & a注文期限 & "';")
            End If

            DebugPrint("ClassGmoE::OrderEntry R:012", "Log.txt")

            ' The PIN is passed through EscapeJavaScriptString before it is placed inside the
            ' single-quoted script literal.
            Await view2.ExecuteScriptAsync("document.querySelector('input#pinCode').value='" & EscapeJavaScriptString(m_pin) & "';")

            DebugPrint("ClassGmoE::OrderEntry R:013", "Log.txt")

            ' After this click, the sleep gives the page time to react before the visual check or
            ' the submit.
            Await view2.ExecuteScriptAsync("e=document.getElementById('omitConfirm');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Await Sleep(m_option_sleep)

            ' When visual confirmation is on and ConfirmOrderVisualAsync(32) returns False,
            ' nothing is submitted and the order ends with result -2.
            If m_option_OrderVisualConfirm Then
                DebugPrint("ClassGmoE::OrderEntryT 注文目視確認", "Log.txt")
                If Not Await ConfirmOrderVisualAsync(32) Then
                    DebugPrint("ClassGmoE::OrderEntryT 注文目視確認キャンセル", "Log.txt")
                    mess = "中断(注文目視確認キャンセル)"
                    result = -2
                    GoTo ExitOrder
                End If
            End If

            ' Test mode fills the whole form but never clicks the confirm button, and reports
            ' success.
            If m_option_Testmode = True Then
                DebugPrint("ClassGmoE::OrderEntryT R:010", "Log.txt")
                result = 1
                mess = "テスト成功"
            Else

                mess = "成功"

                DebugPrint("ClassGmoE::OrderEntryT R:011", "Log.txt")
                ' The submit is a synthetic click on confirmOrderButton. EdgeCompleteS is then
                ' given the ids of the completion area and the message block to wait on.
                Await view2.ExecuteScriptAsync("e=document.querySelector('button#confirmOrderButton');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Await EdgeCompleteS("orderPanelCompleteArea", "messageBlock", 0)
                Await Sleep(m_option_sleep)


                DebugPrint("ClassGmoE::OrderEntryT R:012", "Log.txt")

                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                html = ConvHTML(html)
                ' All double quotes are stripped, so the attribute can be matched in its unquoted
                ' form "id=orderPanelCompleteArea hidden=".
                html = Replace(html, """", "")
                ret = InStr(html, "id=orderPanelCompleteArea hidden=", CompareMethod.Text)

                ' The order counts as successful only when the completion area no longer carries a
                ' hidden attribute. Otherwise the known rejection texts are tested in order, and
                ' the first match with a GoTo decides result and mess.
                If ret = 0 And IsDBNull(ret) = False Then
                    DebugPrint("ClassGmoE::OrderEntryT   R:D016", "Log.txt")
                    result = 1
                    mess = "成功"
                Else
                    ' Each rejection text maps to one result code. Time-of-day, server-busy and
                    ' PIN failures use -2. Order-specific rejections such as unit, tick size,
                    ' price range or opposite-side orders use -1. Margin-class and trading-class
                    ' refusals use 0.
                    ret = InStr(html, "取引区分を指定してください", CompareMethod.Text)
                    If ret <> 0 Then
                        result = 0
                        mess = "失敗(取引区分指定失敗)"
                        DebugPrint("ClassGmoE::OrderEntryT   R:D017-0-1", "Log.txt")
                        GoTo ExitOrder
                    End If

                    ret = InStr(html, "同一銘柄で売り買い双方", CompareMethod.Text)
                    If ret <> 0 Then
                        result = -1
                        mess = "失敗(相対取引)"
                        DebugPrint("ClassGmoE::OrderEntryT   R:D017-0-2", "Log.txt")
                        GoTo ExitOrder
                    End If
                    '20200212
                    '**同一銘柄での売り買い双方の成行注文は執行できません。
                    ret = InStr(html, "同一銘柄での売り買い双方", CompareMethod.Text)
                    If ret <> 0 Then
                        result = -1
                        mess = "失敗(相対取引)"
                        DebugPrint("ClassGmoE::OrderEntryT   R:D017-0-3", "Log.txt")
                        GoTo ExitOrder
                    End If

                    ' Like the PIN and busy-server cases, this one also shows a message box before
                    ' returning -2.
                    ret = InStr(html, "市場が注文を受け付けて", CompareMethod.Text)
                    If ret <> 0 Then
                        DebugMsgBox("受付時間外です。", MsgBoxStyle.Exclamation, "")
                        result = -2
                        mess = "失敗(受付時間外)"
                        DebugPrint("ClassGmoE::OrderEntryT   R:D017-0-4", "Log.txt")
                        GoTo ExitOrder
                    End If

                    ret = InStr(html, "ただいま、システムは大変込み合っております。", CompareMethod.Text)
                    If ret <> 0 Then
                        DebugMsgBox("サーバー混雑中のため中断します。", MsgBoxStyle.Exclamation, "")
                        result = -2
                        mess = "失敗(サーバー混雑中)"
                        DebugPrint("ClassGmoE::OrderEntryT   R:D017-1", "Log.txt")
                        GoTo ExitOrder
                    End If

                    ret = InStr(html, "信用新規売が可能な銘柄ではありません", CompareMethod.Text)
                    If ret <> 0 Then
                        result = -1
                        mess = "失敗(売り禁)"
                        DebugPrint("ClassGmoE::OrderEntryT   R:D018", "Log.txt")
                    End If

                    ret = InStr(html, "数量が銘柄の取引単位に従っていません", CompareMethod.Text)
                    If ret <> 0 Then
                        result = -1
                        mess = "失敗(取引単位NG)"
                        DebugPrint("ClassGmoE::OrderEntryT   R:D019", "Log.txt")
                        GoTo ExitOrder
                    End If

                    ret = InStr(html, "指値が呼値単位でありません", CompareMethod.Text)
                    If ret <> 0 Then
                        result = -1
                        mess = "失敗(呼値単位NG)"
                        DebugPrint("ClassGmoE::OrderEntryT   R:D020)", "Log.txt")

                        DebugMsgBox("指値条件が呼値単位でありません。", MsgBoxStyle.Critical Or CType(262144, MsgBoxStyle), "")
                        GoTo ExitOrder

                    End If

                    ret = InStr(html, "逆指値条件が呼値単位でありません", CompareMethod.Text)
                    If ret <> 0 Then
                        result = -1
                        mess = "失敗(呼値単位NG)"
                        DebugPrint("ClassGmoE::OrderEntryT   R:D021", "Log.txt")
                        GoTo ExitOrder
                    End If

                    ret = InStr(html, "逆指値条件に即時執行する条件は指定", CompareMethod.Text)
                    If ret <> 0 Then
                        result = -1
                        mess = "失敗(逆指し即時執行)"
                        DebugPrint("ClassGmoE::OrderEntryT   R:D022", "Log.txt")
                        GoTo ExitOrder
                    End If

                    ret = InStr(html, "ただいまの時間は注文を", CompareMethod.Text)
                    If ret <> 0 Then
                        DebugMsgBox("ただいまの時間は注文できません。", MsgBoxStyle.Exclamation, "")
                        result = -2
                        mess = "失敗(注文不可時間)"
                        DebugPrint("ClassGmoE::OrderEntryT   R:D023", "Log.txt")
                        GoTo ExitOrder
                    End If

                    ret = InStr(html, "取引暗証番号の不正入力", CompareMethod.Text)
                    If ret <> 0 Then
                        DebugMsgBox("取引暗証番号が正しくありません。処理を中断します。", MsgBoxStyle.Critical Or CType(262144, MsgBoxStyle), "")
                        result = -2
                        mess = "失敗(取引暗証番号NG)"
                        DebugPrint("ClassGmoE::OrderEntryT   R:D024", "Log.txt")
                        GoTo ExitOrder
                    End If
                    '20200212
                    '取引暗証番号が正しくありません
                    ret = InStr(html, "取引暗証番号が正しくありません", CompareMethod.Text)
                    If ret <> 0 Then
                        DebugMsgBox("取引暗証番号が正しくありません。処理を中断します。", MsgBoxStyle.Critical Or CType(262144, MsgBoxStyle), "")
                        result = -2
                        mess = "失敗(取引暗証番号NG)"
                        DebugPrint("ClassGmoE::OrderEntryT   R:D025", "Log.txt")
                        GoTo ExitOrder
                    End If

                    '20200212
                    ret = InStr(html, "信用新規規制されています", CompareMethod.Text)
                    If ret <> 0 Then
                        result = 0
                        mess = "失敗(信用新規規制)"
                        DebugPrint("ClassGmoE::OrderEntryT   R:D026", "Log.txt")
                        GoTo ExitOrder
                    End If
                    '20200212
                    ret = InStr(html, "取引区分（一般信用）は、選択できません", CompareMethod.Text)
                    If ret <> 0 Then
                        result = 0
                        mess = "失敗(一般信用不可)"
                        DebugPrint("ClassGmoE::OrderEntryT   R:D026-1", "Log.txt")
                        GoTo ExitOrder
                    End If
                    '20200212
                    ret = InStr(html, "制度信用取引が可能な銘柄ではありません。", CompareMethod.Text)
                    If ret <> 0 Then
                        result = 0
                        mess = "失敗(制度信用不可)"
                        DebugPrint("ClassGmoE::OrderEntryT   R:D027", "Log.txt")
                        GoTo ExitOrder
                    End If
                    '20210524
                    ret = InStr(html, "発注限度金額を超えています", CompareMethod.Text)
                    ' This and the next two shortage checks use m_option_余力不足時中断 to choose -2 over
                    ' -1. The 保証金 and 信用新規建余力 cases show a message box only when that option is
                    ' on.
                    If ret <> 0 Then
                        If m_option_余力不足時中断 = True Then
                            result = -2
                        Else
                            result = -1
                        End If
                        mess = "失敗(発注限度金額を超えています)"
                        DebugPrint("ClassGmoE::OrderEntryT   R:D027-1-0", "Log.txt")
                        GoTo ExitOrder
                    End If
                    ret = InStr(html, "保証金現金が不足しているためお受けできません。", CompareMethod.Text)
                    If ret <> 0 Then
                        If m_option_余力不足時中断 = True Then
                            DebugMsgBox("保証金現金不足のため中断します。", MsgBoxStyle.Exclamation, "")
                            result = -2
                        Else
                            result = -1
                        End If
                        mess = "失敗(保証金現金不足)"
                        DebugPrint("ClassGmoE::OrderEntryT   R:D027-1", "Log.txt")
                        GoTo ExitOrder
                    End If

                    ret = InStr(html, "信用新規建余力が不足", CompareMethod.Text)
                    If ret <> 0 Then
                        If m_option_余力不足時中断 = True Then
                            DebugMsgBox("信用新規建余力不足のため中断します。", MsgBoxStyle.Exclamation, "")
                            result = -2
                        Else
                            result = -1
                        End If
                        mess = "失敗(信用新規建余力不足)"
                        DebugPrint("ClassGmoE::OrderEntryT   R:D028", "Log.txt")
                        GoTo ExitOrder
                    End If
                    '20200219
                    ret = InStr(html, "指値が制限値幅の範囲でありません。", CompareMethod.Text)
                    If ret <> 0 Then
                        result = -1
                        mess = "失敗(指値が制限値幅の範囲外)"
                        DebugPrint("ClassGmoE::OrderEntryT   R:D029", "Log.txt")
                        GoTo ExitOrder
                    End If
                    '20200219
                    ret = InStr(html, "逆指値が制限値幅の範囲でありません。", CompareMethod.Text)
                    If ret <> 0 Then
                        result = -1
                        mess = "失敗(逆指値が制限値幅の範囲外)"
                        DebugPrint("ClassGmoE::OrderEntryT   R:D030", "Log.txt")
                        GoTo ExitOrder
                    End If

                    ret = InStr(html, "現物買付余力が不足しているか", CompareMethod.Text)
                    If ret <> 0 Then
                        result = -1
                        mess = "失敗(現物買付余力不足or日計り取引による差金決済取引に該当)"
                        DebugPrint("ClassGmoE::OrderEntryT   R:D0032", "Log.txt")
                        GoTo ExitOrder
                    End If

                    ret = InStr(html, "立会時間中に執行区分「寄付」", CompareMethod.Text)
                    If ret <> 0 Then
                        result = -1
                        mess = "失敗(立会時間中に執行区分「寄付」)"
                        DebugPrint("ClassGmoE::OrderEntryT   R:D033", "Log.txt")
                        GoTo ExitOrder
                    End If

                    ret = InStr(html, "対当売買になるような", CompareMethod.Text)
                    If ret <> 0 Then

                        '**対当売買になるような指値を指定することはできません。
                        result = -1
                        mess = "失敗(対当売買)"
                        DebugPrint("ClassGmoE::OrderEntryT   R:D035", "Log.txt")
                        GoTo ExitOrder

                    End If

                    '立会時間中に執行区分「寄付」を選択することはできません。
                    '**有効期限は休日を指定できません。 
                    '**有効期限の指定日はYYYYMMDDの形式で入力してください。 
                    ret = InStr(html, "立会時間中に執行区分「寄付」", CompareMethod.Text)
                    If ret <> 0 Then

                        '**立会時間中に執行区分「寄付」を選択することはできません。
                        result = -1
                        mess = "失敗(立会中に寄付)"
                        DebugPrint("ClassGmoE::OrderEntryT   R:D036", "Log.txt")
                        GoTo ExitOrder

                    End If
                    ret = InStr(html, "有効期限は休日を指定できません。", CompareMethod.Text)
                    If ret <> 0 Then

                        result = -1
                        mess = "失敗(有効期限は休日を指定できません。)"
                        DebugPrint("ClassGmoE::OrderEntryT   R:D036", "Log.txt")
                        GoTo ExitOrder

                    End If
                    ret = InStr(html, "有効期限の指定日はYYYYMMDDの形式で入力してください", CompareMethod.Text)
                    If ret <> 0 Then

                        result = -1
                        mess = "失敗(有効期限がYYYYMMDD以外)"
                        DebugPrint("ClassGmoE::OrderEntryT   R:D036-1", "Log.txt")
                        GoTo ExitOrder

                    End If
                    '**一般信用売の新規取引を停止しています。売側の取引については制度信用取引もしくは
                    ret = InStr(html, "一般信用売の新規取引を停止", CompareMethod.Text)
                    If ret <> 0 Then

                        result = 0
                        mess = "失敗(一般信用売停止中)"
                        DebugPrint("ClassGmoE::OrderEntryT   R:D036-2", "Log.txt")
                        GoTo ExitOrder

                    End If

                    ' If the message block is visible but none of the known texts matched, its
                    ' inner text is reported with result 0.
                    If (Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('div#messageBlock').hidden;")) = False Then

                        DebugPrint("ClassGmoE::OrderEntryT R:013", "Log.txt")
                        txt = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('div#messageBlock').innerText;")

                        result = 0
                        mess = "失敗(" & txt & ")"
                        GoTo ExitOrder
                    End If

                    '20200212

                    result = 0
                    mess = "失敗(その他のエラー:稀に発注が成功している場合がありますので確認をお願い致します。)"

                End If

            End If


        Catch ex As Exception
            ' Any exception inside the Try sets ReturnCd to 8 and takes mess from
            ' HandleOrderException. It then sets FinishSW and leaves directly, skipping the
            ' ExitOrder label.
            DebugPrint("ClassGmoE::OrderEntryT R:021", "Log.txt")
            ReturnCd = 8
            mess = HandleOrderException("OrderEntryT", "発注処理", ex, True, True)
            FinishSW = 1
            Exit Function
        End Try

' Every GoTo ExitOrder lands here with result and mess already set. FinishSW = 1 is the last thing
' done on this path.
ExitOrder:
        DebugPrint("ClassGmoE::OrderEntryT R:022", "Log.txt")
        FinishSW = 1

    End Function

End Class
