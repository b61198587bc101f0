' Places a closing order, either a cash or fractional sale or a margin repayment, by scripting the
' trading web pages in a WebView2 control. It reports the outcome through the shared fields result
' and mess, and sets FinishSW when done. OrderExitT first validates the share count, market and
' trade type, then makes sure the trading menu is open, logging in through LoginT when it is not.
' It opens the order form by one of three routes, fills it by running JavaScript, optionally
' clamps prices to the page's price-limit range, and enters the PIN on the confirmation page. Most
' page steps await EdgeComplete and Sleep and then read ReturnCd, so those calls must keep that
' order. Failures jump to OrderExitT99, while the catch block sets ReturnCd to 8 and leaves before
' that label.
Option Compare Text
Option Strict Off
Option Explicit On
Imports System.Web
Imports Microsoft.Web.WebView2.Core
Imports System.Math
Imports System.Web.UI.WebControls
Imports System.Threading

Partial Public Class ClassSmbcE
    Inherits ClassBase

    ''' <summary>
    ''' The sign of aNum matters on the margin route: negative closes a long and positive closes a
    ''' short. The absolute value is what gets typed into the quantity fields. aValue is the limit
    ''' or trigger price, and a逆指値発動後指値 is the limit used once a stop fires, with 0 meaning market.
    ''' </summary>
    Public Async Function OrderExitT(aCode, aMarket, aNum, a執行, aValue, a取引区分,
                              a逆指値発動後指値, aトリガー対象, aトリガー方向, aトリガー値幅, a注文期限) As Task

        DebugPrint("ClassSmbcE::OrderExitT R:000", "Log.txt")

        ' InitializeAsync runs only when AssignForm returns True; otherwise the existing browser
        ' state is reused as it stands.
        If AssignForm("SMBC", m_userid, m_pass, m_meigi, Me) = True Then
            '－－－－－－－－処理実行前設定処理－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－
            Await InitializeAsync()
        End If

        '１－１　処理開始処理
        Dim 注文口 As String
        Dim cv As String
        Dim m_amari As String
        Dim m_num As Integer
        Dim m_page As Integer
        Dim u As String
        Dim i2 As Integer
        Dim si As Integer
        Dim sinyo As String
        Dim sss As String
        Dim 下限値 As Double
        Dim 上限値 As Double
        Dim s As String
        ' aNum is split at the decimal point into the whole-share text 注文口 and the fraction text
        ' m_amari. For example, 100 gives 注文口 "100" and an empty m_amari.
        cv = aNum
        If InStr(cv, ".", vbTextCompare) = 0 Then
            注文口 = cv
            m_amari = ""
        Else
            注文口 = cutoff(cv, "", ".", 1, 0, 0)
            m_amari = cutoff(cv, ".", "", 1, 0, 0)
        End If
        ' m_num holds whole shares only. Its sign survives here and is used later to choose the
        ' margin repayment kind.
        m_num = CInt(注文口)

        'm_amariは，口数が単元未満の発注の際に使用する
        If Left(a取引区分, 5) = "単元未満株" Then
            ' Fractional orders may carry at most five decimal digits, which go into their own
            ' form field later. Any other trade type must have no fraction, though a fraction of
            ' exactly "0" is accepted.
            If Len(m_amari) > 5 Then
                mess = "エラー(株数の小数点以下の桁数が5ケタ超"
                result = -1
                GoTo OrderExitT99 '終了
            End If
        ElseIf m_amari <> "" And m_amari <> "0" Then
            mess = "エラー(株数が整数以外)"
            result = -1
            GoTo OrderExitT99
        End If

        '１－２　注文処理
        result = 1 '初期設定
        mess = ""  '初期設定　エラーなし
        ' The zero check looks at m_num alone, so a fraction never makes up for a zero whole-share
        ' count.
        If m_num = 0 Then
            mess = "エラー(株数が0)"
            result = -1
            GoTo OrderExitT99
        End If

        ' After ConvMarketCode, only "t", "q" or an empty market may continue. Anything else fails
        ' with -1 and brings the spreadsheet window to the front.
        aMarket = ConvMarketCode(aMarket)
        If aMarket <> "t" And aMarket <> "q" And aMarket <> "" Then
            result = -1 '異常終了（内部的）
            Excelを手前に設定()
            mess = "失敗(取引市場が不正です)"
            GoTo OrderExitT99
        End If

        ' A bare fractional type is refused after conversion, because the fractional route needs
        ' the morning or afternoon session suffix to pick the baSiteiKbn radio button.
        a取引区分 = Conv取引区分(a取引区分)
        If a取引区分 = "単元未満株" Then
            result = -1
            mess = "失敗(前場/後場を指定してください)"
            GoTo OrderExitT99
        End If

        a執行 = Conv執行条件(a執行, True)
        ' A missing price becomes 0, which the later price-adjustment test reads as "no price
        ' given".
        If IsNothing(aValue) = True Then aValue = 0 '成行の場合は0を指定する

        Try
            '**************************************************************************
            'ページ判定
            '***************************************************************************
            If Form.Visible = True Then
                ' ExecuteScriptAsync returns its result JSON-encoded, so html holds a quoted
                ' string with escaped characters rather than raw markup.
                Me.html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                u = view2.CoreWebView2.Source

                If InStr(Me.html, "お客様ログイン", vbTextCompare) = 0 And InStr(u, "https://trade.smbcnikko.co.jp/", vbTextCompare) > 0 Then
                    m_page = 1 'お取引ページ
                End If

            End If
            ' Already signed in: the trading-menu image is clicked, and the landing address must
            ' contain syohin/torihikiguide. If it does not, m_page drops back to 0 so the login
            ' route runs as well.
            If m_page = 1 Then

                DebugPrint("ClassSmbcE::OrderExitT R:0001", "Log.txt")

                'お取引メニュー表示
                Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""お取引""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
                u = view2.CoreWebView2.Source

                'お取引メニューページかチェック
                If InStr(u, "syohin/torihikiguide", vbTextCompare) = 0 Then
                    m_page = 0
                End If
            End If
            If m_page = 0 Then
                'お取引メニューではない
                DebugPrint("ClassSmbcE::OrderExitT R:002", "Log.txt")
                ' LoginT reports through ReturnCd. Both 8 and 9 end the order with -2, before any
                ' order page is touched.
                Await LoginT()

                If ReturnCd = 8 Then
                    result = -2
                    GoTo OrderExitT99
                End If
                If ReturnCd = 9 Then
                    result = -2
                    GoTo OrderExitT99
                End If
                Await Sleep(m_option_sleep)

                'お取引メニュー表示
                Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""お取引""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
            End If

            ' GetHrefByText leaves its answer in the shared PUrl. That is why each call is
            ' followed at once by a copy: the first matching list link goes to m_Genbutsu_Url, the
            ' second to m_Shinyou_Url.
            Await GetHrefByText("a", "注文約定一覧・取消・訂正", 1)
            m_Genbutsu_Url = PUrl
            Await GetHrefByText("a", "注文約定一覧・取消・訂正", 2)
            m_Shinyou_Url = PUrl

            '手仕舞いページ展開
            If a取引区分 = "現物" Then
                DebugPrint("ClassSmbcE::OrderExitT R:003", "Log.txt")
                ' Cash route: the sell menu is opened, and the page is awaited until it shows the
                ' account balance text.
                Await DispatchByText("a", "売り注文", 1)

                Await EdgeComplete("口座残高", 0, 0)
                Await Sleep(m_option_sleep)

                ' The same ReturnCd mapping repeats after each wait: 8 gives result -2, and 9 is
                ' treated as a timeout with result 0.
                If ReturnCd = 8 Then
                    result = -2
                    mess = "失敗(保有株式一覧画面表示)"
                    GoTo OrderExitT99
                ElseIf ReturnCd = 9 Then
                    result = 0
                    mess = "失敗(保有株式一覧画面表示Timeout)"
                    GoTo OrderExitT99
                End If

                ' The anchors are walked one by one by index, because only a single element's
                ' outerHTML comes back per script call.
                i2 = CInt(Await view2.ExecuteScriptAsync("document.getElementsByTagName('a').length;"))
                If i2 > 0 Then
                    For si = 1 To i2
                        Me.html = Await view2.ExecuteScriptAsync("document.getElementsByTagName('a')[" & Trim(si - 1) & "].outerHTML;")
                        ' The literal \t sequences come from the JSON encoding of the script
                        ' result and are stripped before ConvHTML.
                        html = ConvHTML(Replace(html, "\t", ""))
                        ' A matching link must carry the sell caption, the cash sell path and the
                        ' stock code prefixed with 00. For example, aCode 1234 must appear as
                        ' meigCd=001234.
                        If InStr(html, ">売却<", vbTextCompare) > 0 And InStr(html, "/kbodr/", vbTextCompare) > 0 And InStr(html, "meigCd=00" & aCode, vbTextCompare) > 0 Then
                            Exit For
                        End If
                    Next
                End If

                ' When the loop runs to the end without Exit For, si finishes at i2 + 1. For
                ' example, with i2 = 3 and no match, si is 4 and this test fails into the "no
                ' holding" branch.
                If si <= i2 Then

                    ' Clicks are sent as synthetic MouseEvents dispatched on the element, the same
                    ' pattern used for every click in this method.
                    Await view2.ExecuteScriptAsync("e=document.getElementsByTagName('a')[" & Trim(si - 1) & "];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                    Await EdgeComplete("注文入力", 0, 0)
                    Await Sleep(m_option_sleep)

                    If ReturnCd = 8 Then
                        result = -2
                        mess = "失敗(注文入力画面表示)"
                        GoTo OrderExitT99
                    ElseIf ReturnCd = 9 Then
                        result = 0
                        mess = "失敗(注文入力画面表示Timeout)"
                        GoTo OrderExitT99
                    End If

                Else

                    result = -1   '銘柄がない場合は続行しない
                    mess = "失敗(保有銘柄なし)"
                    GoTo OrderExitT99

                End If
            ElseIf Left(a取引区分, 5) = "単元未満株" Then
                DebugPrint("ClassSmbcE::OrderExitT R:004", "Log.txt")
                ' Fractional route: it matches the cash route except that the sell link must point
                ' to the /kinkbodr/ path.
                Await DispatchByText("a", "売り注文", 1)

                Await EdgeComplete("口座残高", 0, 0)
                Await Sleep(m_option_sleep)

                If ReturnCd = 8 Then
                    result = -2
                    mess = "失敗(保有株式一覧画面表示)"
                    GoTo OrderExitT99
                ElseIf ReturnCd = 9 Then
                    result = 0
                    mess = "失敗(保有株式一覧画面表示Timeout)"
                    GoTo OrderExitT99
                End If

                i2 = CInt(Await view2.ExecuteScriptAsync("document.getElementsByTagName('a').length;"))
                If i2 > 0 Then
                    For si = 1 To i2
                        Me.html = Await view2.ExecuteScriptAsync("document.getElementsByTagName('a')[" & Trim(si - 1) & "].outerHTML;")
                        html = ConvHTML(Replace(html, "\t", ""))
                        If InStr(html, ">売却<", vbTextCompare) > 0 And
                                InStr(html, "/kinkbodr/", vbTextCompare) > 0 And
                                InStr(html, "meigCd=00" & aCode, vbTextCompare) > 0 Then
                            Exit For
                        End If
                    Next
                End If

                If si <= i2 Then
                    Await view2.ExecuteScriptAsync("e=document.getElementsByTagName('a')[" & Trim(si - 1) & "];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                    Await EdgeComplete("注文入力", 0, 0)
                    Await Sleep(m_option_sleep)

                    If ReturnCd = 8 Then
                        result = -2
                        mess = "失敗(注文入力画面表示)"
                        GoTo OrderExitT99
                    ElseIf ReturnCd = 9 Then
                        result = 0
                        mess = "失敗(注文入力画面表示Timeout)"
                        GoTo OrderExitT99
                    End If

                Else
                    result = -1   '銘柄がない場合は続行しない
                    mess = "失敗(保有銘柄なし)"
                    GoTo OrderExitT99
                End If

                ' Selecting the second toriSiteiKbn option and filling the whole and fractional
                ' share fields separately is all this route enters.
                Await view2.ExecuteScriptAsync("document.getElementsByName('toriSiteiKbn')[1].click();")
                Await view2.ExecuteScriptAsync("document.getElementsByName('toriOdrSuNyu1')[0].value='" & Trim(Str(Abs(m_num))) & "';")
                Await view2.ExecuteScriptAsync("document.getElementsByName('toriOdrSuNyu2')[0].value='" & m_amari & "';")

                If a取引区分 = "単元未満株前場" Then
                    Await view2.ExecuteScriptAsync("document.getElementsByName('baSiteiKbn')[0].click();")
                ElseIf a取引区分 = "単元未満株後場" Then
                    Await view2.ExecuteScriptAsync("document.getElementsByName('baSiteiKbn')[1].click();")
                End If
                ' The fractional route skips the execution, price and expiry steps entirely and
                ' goes straight to the confirmation step.
                GoTo chumon_kakunin_id

            Else
                DebugPrint("ClassSmbcE::OrderExitT R:005", "Log.txt")
                ' Margin route: if navigation fails, ReturnCd 8 and 9 keep their usual meaning,
                ' and any other failure still ends with -2.
                If Await NavigateToShinyoTategyokuPage() = False Then
                    If ReturnCd = 8 Then
                        result = -2
                        mess = "失敗(返済注文画面表示)"
                        GoTo OrderExitT99
                    ElseIf ReturnCd = 9 Then
                        result = 0
                        mess = "失敗(返済注文画面表示Timeout)"
                        GoTo OrderExitT99
                    End If
                    result = -2
                    mess = "失敗(返済注文画面表示)"
                    GoTo OrderExitT99
                End If

                ' The stock picker's text must contain aCode. A plain substring test is used here,
                ' without the 00 prefix the cash route needs.
                Me.txt = Await view2.ExecuteScriptAsync("document.querySelector('select[name=""refMeigCd""]').innerText")
                If InStr(txt, aCode) = 0 Then
                    result = 0
                    mess = "失敗(保有銘柄なし)"
                    GoTo OrderExitT99
                End If

                ' The change event is dispatched with bubbles so that the page's own listeners
                ' react to the new selection.
                Await view2.ExecuteScriptAsync("e=document.querySelector('select[name=""refMeigCd""]');e.value='" + aCode + "';e.dispatchEvent(new Event('change', {bubbles: true}));")

                Await Sleep(m_option_sleep)

                sinyo = ""
                ' The repayment kind comes from the trade type and the sign of m_num: 制度 gives "1"
                ' for negative and "2" for positive, and 無期限 gives "3" and "4". For example, 制度
                ' with -200 selects "1".
                If a取引区分 = "制度" And m_num < 0 Then
                    'ロングの返済
                    sinyo = "1"
                ElseIf a取引区分 = "制度" And m_num > 0 Then
                    'ショートの返済
                    sinyo = "2"
                ElseIf a取引区分 = "無期限" And m_num < 0 Then
                    'ロングの返済
                    sinyo = "3"
                ElseIf a取引区分 = "無期限" And m_num > 0 Then
                    'ショートの返済
                    sinyo = "4"
                End If

                Me.html = Await view2.ExecuteScriptAsync("document.querySelector('select[name=""refSinyoKbn""]').innerHTML")
                ' The option test looks for value=\" because the returned innerHTML is
                ' JSON-escaped, so quotes arrive preceded by a backslash.
                If InStr(html, "value=\""" & sinyo) = 0 Then
                    result = 0
                    mess = "失敗(保有銘柄なし)"
                    GoTo OrderExitT99
                End If

                Await view2.ExecuteScriptAsync("e=document.querySelector('select[name=""refSinyoKbn""]');e.value='" & sinyo & "';")

                ' This pause blocks the calling thread for m_option_sleep, unlike the awaited
                ' Sleep calls elsewhere in this method.
                System.Threading.Thread.Sleep(m_option_sleep)

                Me.html = Await view2.ExecuteScriptAsync("document.querySelectorAll('form')[1].outerHTML;")

                ' The second form on the page is submitted to load the position list filtered by
                ' stock and kind.
                Await view2.ExecuteScriptAsync("document.querySelectorAll('form')[1].submit();")

                Await EdgeComplete("信用建玉一覧", 0, 0)

                Await Sleep(m_option_sleep)

                ' If the DOM check finds no repay action, the body markup is searched for the
                ' repay caption as a fallback. Only when both miss does the order stop with 0.
                If Await HasSmbcShinyoHensaiActionByDom() = False Then
                    Me.html = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;")
                    html = ConvHTML(html)
                    If InStr(html, ">返済<", vbTextCompare) = 0 Then
                        result = 0
                        mess = "失敗(該当建玉なし／または返済注文済)"
                        GoTo OrderExitT99
                    End If
                End If

                '２つあるので上側を選択
                Await DispatchByText("a", "返済", 1)


                Await EdgeComplete("注文入力", 0, 0)

                Await Sleep(m_option_sleep)

                If ReturnCd = 8 Then
                    result = -2
                    mess = "失敗(注文入力画面表示)"
                    GoTo OrderExitT99
                ElseIf ReturnCd = 9 Then
                    result = 0
                    mess = "失敗(注文入力画面表示Timeout)"
                    GoTo OrderExitT99
                End If

            End If

            ' Price adjustment runs only when the option is on and either the limit price or the
            ' post-trigger price is nonzero, so market orders never reach it.
            If m_option_指値自動調整 = True And ((IsDBNull(aValue) = False And aValue <> 0) Or (IsDBNull(a逆指値発動後指値) = False And a逆指値発動後指値 <> 0)) Then
                下限値 = 0
                上限値 = 999999999

                ' The page text is cut to the price-limit section, and both half-width and
                ' full-width spaces are removed before the bounds are parsed.
                Me.txt = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")

                txt = Replace(Replace(cutoff(txt, "制限値幅", "以下", 1, 0, 0), " ", ""), "　", "")

                ' The text is JSON-encoded, so line breaks appear as the literal two characters
                ' \n. The lower bound is taken after one of them.
                s = cutoff(txt, "\n", "以上", 1, 0, 0)
                s = Trim(Trimz(s))
                s = Replace(s, ",", "")
                ' Commas and the JSON quote characters are removed so IsNumeric can accept the
                ' value. For example, a captured 2,500 becomes 2500.
                s = Replace(s, Chr(34), "")
                ' If parsing fails, the defaults stay in place: 0 for 下限値 and 999999999 for 上限値.
                If IsNumeric(s) Then
                    下限値 = CDbl(s)
                End If


                ' The upper bound is the text after the slash. Like the lower bound, it keeps its
                ' default when it does not parse.
                s = cutoff(txt, "/", "", 1, 0, 0)
                s = Trim(Trimz(s))
                s = Replace(s, ",", "")
                s = Replace(s, Chr(34), "")
                If IsNumeric(s) Then
                    上限値 = CDbl(s)
                End If

                ' Limit-type conditions use 指値自動調整 with the parsed range. Stop orders are adjusted
                ' only when the trigger is the stock price or is left blank.
                Select Case a執行
                    Case "指値", "寄指", "引指", "指成", "不成"
                        指値自動調整(aValue, a執行, m_num, 上限値, 下限値)
                    Case "逆指"
                        If aトリガー対象 = "" Or aトリガー対象 = "株価" Then
                            Call 逆指値自動調整(aValue, a逆指値発動後指値, a執行, m_num, 上限値, 下限値)
                        End If
                End Select
            End If

            ' Stop orders first switch to the stop-order tab, so the trigger fields used below
            ' exist on the page.
            If a執行 = "逆指" Then

                Await DispatchByText("a", "逆指値注文", 1)

                Await EdgeComplete(確認文, 0, 0)

                Await Sleep(m_option_sleep)

            End If

            ' The first hensaiSitei control is clicked for every route that reaches here.
            Await view2.ExecuteScriptAsync("e=document.getElementsByName('hensaiSitei')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

            Await Sleep(m_option_sleep)

            '売り(数量，単価)

            If a取引区分 = "現物" Then
                ' The cash form has a plain named quantity field. The margin form's #suryo field
                ' instead has its own onfocus and onblur handlers called around the assignment, so
                ' page logic bound to them runs as if the value had been typed.
                Await view2.ExecuteScriptAsync("document.getElementsByName('suryo')[0].value='" & Trim(Str(Abs(m_num))) & "';")
            Else
                Await view2.ExecuteScriptAsync("document.querySelector('#suryo').onfocus();")
                Await view2.ExecuteScriptAsync("document.querySelector('#suryo').value ='" & Trim(Str(Abs(m_num))) & "';")
                Await view2.ExecuteScriptAsync("document.querySelector('#suryo').onblur();")
                Await Sleep(m_option_sleep)
            End If

            ' Each execution condition maps to a form control name, and 不成 and 指成 share cnd15. An
            ' unlisted condition ends with 0 before anything is submitted.
            Select Case a執行

                Case "成行"
                    sss = "cnd17"
                Case "寄成"
                    sss = "cnd11"
                Case "引成"
                    sss = "cnd12"
                Case "指値"
                    sss = "cnd16"
                Case "寄指"
                    sss = "cnd13"
                Case "引指"
                    sss = "cnd14"
                Case "不成"
                    sss = "cnd15"
                Case "指成"
                    sss = "cnd15"
                Case "逆指"
                    sss = ""
                Case Else
                    result = 0
                    mess = "失敗(不正な執行)"
                    GoTo OrderExitT99
            End Select

            If sss <> "" Then

                Await view2.ExecuteScriptAsync("e=document.getElementsByName('" & sss & "')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                ' Only limit-type conditions write aValue into the price field. Market conditions
                ' leave it untouched.
                If a執行 = "指値" Or a執行 = "寄指" Or a執行 = "引指" Or a執行 = "不成" Or a執行 = "指成" Then
                    '指値の時
                    Await view2.ExecuteScriptAsync("document.getElementsByName('kakaku')[0].value='" & CStr(aValue) & "';")
                End If
            Else
                ' A price-based trigger checks trkb and puts aValue into the trigger price field.
                ' Other triggers switch to the trhz mode and use the combo boxes below.
                If aトリガー対象 = "" Or aトリガー対象 = "株価" Then
                    Await view2.ExecuteScriptAsync("document.querySelector('input#trkb').checked = true;")
                    Await view2.ExecuteScriptAsync("document.getElementsByName('trgKBkakaku')[0].value='" & CStr(aValue) & "';")

                Else
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input#trhz');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                    ' The trigger target maps to select value 1 for 始値 and 2 for 前日比. Any other
                    ' target ends with -1.
                    If aトリガー対象 = "始値" Then
                        Await view2.ExecuteScriptAsync("document.querySelector('select#trgHZComb').value='1';")
                    ElseIf aトリガー対象 = "前日比" Then
                        Await view2.ExecuteScriptAsync("document.querySelector('select#trgHZComb').value='2';")
                    Else
                        result = -1
                        mess = "失敗(トリガー対象不正)"
                        GoTo OrderExitT99
                    End If

                    ' The direction sets two selects to the same value: 1 for 以上 and 2 for 以下.
                    ' Anything else ends with -1.
                    If aトリガー方向 = "以上" Then
                        Await view2.ExecuteScriptAsync("document.querySelector('select#trgPMComb').value='1';")
                        Await view2.ExecuteScriptAsync("document.querySelector('select#trgJougeComb').value='1';")
                    ElseIf aトリガー方向 = "以下" Then
                        Await view2.ExecuteScriptAsync("document.querySelector('select#trgPMComb').value='2';")
                        Await view2.ExecuteScriptAsync("document.querySelector('select#trgJougeComb').value='2';")
                    Else
                        result = -1
                        mess = "失敗(トリガー方向不正)"
                        GoTo OrderExitT99
                    End If

                    Await view2.ExecuteScriptAsync("document.getElementsByName('trgHZkakaku')[0].value='" & CStr(aトリガー値幅) & "';")
                End If

                ' After the stop fires, a nonzero a逆指値発動後指値 places a limit at that price. Zero
                ' makes it a market order.
                If a逆指値発動後指値 <> 0 Then
                    Await view2.ExecuteScriptAsync("document.querySelector('input#sasi').checked = true;")
                    Await view2.ExecuteScriptAsync("document.getElementsByName('kakaku')[0].value='" & CStr(a逆指値発動後指値) & "';")
                    Await view2.ExecuteScriptAsync("document.querySelector('input#snasi').checked = true;")
                Else
                    Await view2.ExecuteScriptAsync("document.querySelector('input#nari').checked = true;")
                End If
            End If

            ' Only limit and stop orders honour a注文期限; every other condition is forced to same
            ' day. A dated expiry must already appear among the stbi options, or the order ends
            ' with -1.
            If a執行 = "指値" Or a執行 = "逆指" Then
                If a注文期限 = "" Or a注文期限 = "当日" Then
                    Await view2.ExecuteScriptAsync("document.querySelector('input#tojit').checked = true;")
                Else
                    Await view2.ExecuteScriptAsync("document.querySelector('input#kikansite').checked = true;")
                    Me.html = Await view2.ExecuteScriptAsync("document.querySelector('select#stbi').outerHTML;")
                    If InStr(html, a注文期限) > 0 Then
                        Await view2.ExecuteScriptAsync("document.querySelector('select#stbi').value='" & CStr(a注文期限) & "';")
                    Else
                        result = -1
                        mess = "失敗(注文期限不正)"
                        GoTo OrderExitT99
                    End If

                End If
            Else
                Await view2.ExecuteScriptAsync("document.querySelector('input#tojit').checked = true;")
            End If

' Both the full form route and the fractional route converge here for confirmation.
chumon_kakunin_id:
            Await CheckKofuAsync()

            ' The confirm button is clicked, the page is awaited, and then the PIN is entered.
            ' EscapeJavaScriptString keeps quotes in m_pin from breaking the script literal.
            Await view2.ExecuteScriptAsync("e=document.querySelector('input[alt=""注文内容を確認する""]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

            Await EdgeComplete(確認文, 0, 0)

            Await Sleep(m_option_sleep)

            Await view2.ExecuteScriptAsync("document.querySelector('#padInput').value='" & EscapeJavaScriptString(m_pin) & "';")

            ' The presence of at least one final order button is taken as reaching the
            ' confirmation page, which routes to chumon_success_id.
            i2 = CInt(Await view2.ExecuteScriptAsync("document.querySelectorAll('input[alt=""注文する""]').length;"))

            If i2 <> 0 Then
                DebugPrint("ClassSmbcE::OrderExitT R:011-2 ", "Log.txt")
                result = 1
                mess = "成功"
                GoTo chumon_success_id
            End If

            '注文失敗
            result = 0

            '注文失敗
            ret = InStr(txt, "取引受付時間外です。", vbTextCompare)

            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("ClassSmbcE::OrderExitT R:011-3 ", "Log.txt")
                result = -2
                mess = "失敗(受付時間外)"
                GoTo OrderExitT99
            End If
            ret = InStr(txt, "選択した市場で取り扱われていないか、日興イージートレードではお取扱いできない銘柄です。", vbTextCompare)

            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("ClassSmbcE::OrderExitT R:011-4 ", "Log.txt")
                result = -1
                mess = "失敗(市場エラーまたは非取扱銘柄)"
                GoTo OrderExitT99
            End If


            ret = InStr(txt, "数量が単位株数になっていません。", vbTextCompare)

            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("ClassSmbcE::OrderExitT R:011-5 ", "Log.txt")
                result = -1
                mess = "失敗(売買単位不正)"
                GoTo OrderExitT99
            End If

            ret = InStr(txt, "ご指定の注文単価は値幅制限を超えています。", vbTextCompare)

            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("ClassSmbcE::OrderExitT R:011-6 ", "Log.txt")
                result = -1
                mess = "失敗(値幅制限エラー)"
                GoTo OrderExitT99
            End If

            ret = InStr(txt, "指値が呼び値の単位未満になっています。。", vbTextCompare)

            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("ClassSmbcE::OrderExitT R:011-7 ", "Log.txt")
                result = -1
                mess = "失敗(呼値エラー)"
                GoTo OrderExitT99
            End If

            ret = InStr(txt, "想定建玉金額が新規建可能額を超えています。", vbTextCompare)

            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("ClassSmbcE::OrderExitT R:011-8 ", "Log.txt")
                ' With m_option_余力不足時中断 on, a shortage of buying power shows a message box and
                ' returns -2 instead of -1. The same rule applies to the cash shortage check
                ' below.
                If m_option_余力不足時中断 = True Then
                    DebugMsgBox("信用新規建余力不足のため中断します。", vbExclamation, "")
                    result = -2
                Else
                    result = -1
                End If
                mess = "失敗(信用余力不足)"
                GoTo OrderExitT99
            End If


            ret = InStr(txt, "指定の内容は買付可能額を超えているためお取扱できません。", vbTextCompare)

            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("ClassSmbcE::OrderExitT R:011-9 ", "Log.txt")
                If m_option_余力不足時中断 = True Then
                    DebugMsgBox("買付余力不足のため中断します。", vbExclamation, "")
                    result = -2
                Else
                    result = -1
                End If
                mess = "失敗(購買余力不足)"
                GoTo OrderExitT99
            End If

            ret = InStr(txt, "新規買建停止銘柄のため、信用新規買建は行えません", vbTextCompare)

            If ret <> 0 Then
                DebugPrint("ClassSmbcE::OrderExitT R:011-10 ", "Log.txt")
                result = 0
                mess = "失敗(信用新規買建禁止)"
                GoTo OrderExitT99
            End If

            ret = InStr(txt, "ご注文の銘柄は当社の規制により取引を制限しております", vbTextCompare)

            If ret <> 0 Then
                DebugPrint("ClassSmbcE::OrderExitT R:011-11 ", "Log.txt")
                result = 0
                mess = "失敗(規制銘柄)"
                GoTo OrderExitT99
            End If

            ret = InStr(txt, "ご指定の銘柄は非貸借銘柄のため売り禁止です。", vbTextCompare)

            If ret <> 0 Then
                DebugPrint("ClassSmbcE::OrderExitT R:011-12 ", "Log.txt")
                result = 0
                mess = "失敗(信用新規売建禁止)"
                GoTo OrderExitT99
            End If

            ret = InStr(txt, " ご注文の銘柄は取引規制中です 。", vbTextCompare)

            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("ClassSmbcE::OrderExitT R:011-13 ", "Log.txt")
                result = 0
                mess = "失敗(信用制限)"
                GoTo OrderExitT99
            End If


            '寄付後に執行条件寄付
            ret = InStr(txt, "寄付後に執行条件寄付", vbTextCompare)

            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("ClassSmbcE::OrderExitT R:011-14 ", "Log.txt")
                result = 0
                mess = "失敗(寄付後に寄付注文)"
                GoTo OrderExitT99
            End If

            ret = InStr(txt, "トリガー価格（株価）が値幅制限を超えています", vbTextCompare)

            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("ClassSmbcE::OrderExitT R:01-15 ", "Log.txt")
                result = 0
                mess = "失敗(逆指値が値幅制限外)"
                GoTo OrderExitT99
            End If

            ret = InStr(txt, "ご注文の銘柄は取引規制中です", vbTextCompare)

            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("ClassSmbcE::OrderExitT R:011-16 ", "Log.txt")
                result = 0
                mess = "失敗(取引規制)"
                GoTo OrderExitT99
            End If

            '一般口座のお客様が特定口座を選択することはできません
            ret = InStr(txt, "一般口座のお客様が特定口座を選択することはできません", vbTextCompare)

            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("ClassSmbcE::OrderExitT R:011-18 ", "Log.txt")
                DebugMsgBox("特定口座を選択することはできません。中断します。", vbExclamation, "")
                result = -2
                mess = "失敗(口座指定エラー)"
                GoTo OrderExitT99
            End If
            ret = InStr(txt, "を確認・理解しました", vbTextCompare)

            ' An acknowledgement prompt returns -2 and tells the user to place one order by hand
            ' first.
            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("ClassSmbcE::OrderExitT R:011-19 ", "Log.txt")
                result = -2
                mess = "失敗(チェック)"
                DebugMsgBox("チェックが必要な表示がブラウザ上で出ている可能性があります。一度手動での発注を行ってから再度当ツールでの発注をお試しください。", vbOKOnly, "")
                GoTo OrderExitT99
            End If

            '注文失敗
            ret = InStr(txt, "売却可能数量を超える注文は行えません", vbTextCompare)

            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("ClassSmbcE::OrderExitT R:011-20 ", "Log.txt")
                result = -2
                mess = "失敗(売却可能数量を超えています)"
                GoTo OrderExitT99
            End If
            ' When no known message matched, Check_ErrorDisplay fills errmess, which becomes the
            ' failure text while result stays 0.
            Await Check_ErrorDisplay()
            DebugPrint("ClassSmbcE::OrderExitT R:011-20 ", "Log.txt")
            mess = "失敗(" + errmess + ")"
            GoTo OrderExitT99
chumon_success_id:
            DebugPrint("ClassSmbcE::OrderExitT R:012 ", "Log.txt")
            ' With visual confirmation on, a False from ConfirmOrderVisualAsync stops before
            ' submission with -2.
            If m_option_OrderVisualConfirm = True Then
                DebugPrint("ClassSmbcE::OrderExitT 注文目視確認", "Log.txt")
                If Await ConfirmOrderVisualAsync(32) = False Then
                    DebugPrint("ClassSmbcE::OrderExitT 注文目視確認キャンセル", "Log.txt")
                    mess = "中断(注文目視確認キャンセル)"
                    result = -2
                    GoTo OrderExitT99
                End If
            End If


            ' Test mode reports success without pressing the final order button, so nothing is
            ' submitted.
            If m_option_Testmode = True Then
                DebugPrint("ClassSmbcE::OrderExitT R:020-1 ", "Log.txt")
                result = 1
                mess = "テスト成功"
                GoTo OrderExitT98
            End If

            mess = "成功"

            ' The final order button is clicked, and after the wait the body markup is read into
            ' txt for the completion check.
            Await view2.ExecuteScriptAsync("e=document.querySelector('input[alt=""注文する""]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

            Await EdgeComplete(確認文, 0, 0)
            Await Sleep(m_option_sleep)

            DebugPrint("ClassSmbcE::OrderExitT R:021 ", "Log.txt")
            Me.txt = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;")

            ' Success requires the acceptance-complete text on the result page. Otherwise
            ' Check_ErrorDisplay decides between a specific and a generic failure, both with
            ' result 0.
            ret = InStr(txt, "受付完了", vbTextCompare)

            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("ClassSmbcE::OrderExitT R:021-1 ", "Log.txt")
                result = 1
                mess = "成功"
                GoTo OrderExitT98
            End If

            Await Check_ErrorDisplay()
            If errmess <> "" Then
                mess = "失敗(" + errmess + ")"
                result = 0
                GoTo OrderExitT99
            End If

            mess = "失敗(注文エラー)"
            result = 0
' Success paths jump here, leave the Try block, and fall through to OrderExitT99.
OrderExitT98:
        Catch ex As Exception
            DebugPrint("ClassSmbcE::OrderExitT R:022", "Log.txt")
            ' On an exception, ReturnCd is set to 8 and mess comes from HandleOrderException.
            ' FinishSW is set here because Exit Function skips OrderExitT99.
            ReturnCd = 8
            mess = HandleOrderException("OrderExitT", "手仕舞い処理", ex, True, True)
            FinishSW = 1      '終了フラグ
            Exit Function
        End Try
' Every path except the exception reaches this label, so FinishSW is set once the order attempt
' ends.
OrderExitT99:
        DebugPrint("ClassSmbcE::OrderExitT R:023", "Log.txt")
        FinishSW = 1      '終了フラグ

    End Function

End Class
