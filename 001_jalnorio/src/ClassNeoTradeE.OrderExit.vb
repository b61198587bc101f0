' Automates closing an existing stock position through the broker's web pages shown in a WebView2
' control. OrderExitT first normalises its inputs. It then logs in or returns to the home page,
' opens the sell list (cash) or the repay list (margin), and picks the holding by code. It fills
' quantity, execution, prices and expiry by injecting JavaScript, then steps through the
' confirmation and PIN pages. It reports through the shared fields result and mess instead of a
' return value: 1 means success or test mode, 0 means nothing done or a page error, -1 means
' rejected input or order, and -2 means abort. Option Compare Text makes =, Select Case and InStr
' without a compare argument case-insensitive.
Option Compare Text

Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json
Imports System.Threading

Partial Public Class ClassNeoTradeE
    Inherits ClassBase


    ''' <summary>
    ''' Parameters are untyped and late bound, so numbers and strings arrive as Object. aNum is
    ''' signed: for margin its sign chooses which position row is closed, and its absolute value is
    ''' the quantity typed. The method reports only through result, mess, ReturnCd and FinishSW, so
    ''' callers read those after awaiting the Task.
    ''' </summary>
    Async Function OrderExitT(ByVal aCode, ByVal aMarket, ByVal aNum, ByVal a執行, ByVal aValue, ByVal a取引区分, ByVal a逆指値発動後指値, ByVal a注文種別, ByVal a子1執行, ByVal a子1Value, ByVal a子1逆指値発動後指値, ByVal a子2Value, ByVal a子2逆指値発動後指値, ByVal a注文期限, ByVal aキャッシュクリア) As Task
        DebugPrint("ClassNeoTradeE::OrderExitT R:000", "Log.txt")
        ' InitializeAsync is awaited only when AssignForm returns True; otherwise the existing
        ' view2 is used as it is.
        If AssignForm("ネオトレード", m_userid, m_pass, m_meigi, Me) Then Await InitializeAsync()

        ' Reset up front so early exits never carry values over from a previous call. The
        ' exception handler sets mess but not result, so on that path result keeps whatever value
        ' it last had.
        result = 0
        mess = ""

        ' A zero quantity is rejected before any page is touched. Negative values pass because the
        ' sign carries the position side.
        If aNum = 0 Then
            mess = "エラー(株数が0)"
            result = -1
            GoTo endsyori
        End If

        '市場
        aMarket = ConvMarketCode(aMarket)
        ' After ConvMarketCode, only "t", "q" or an empty string pass; with text comparison "T" or
        ' "Q" also pass. Any other value fails with -1, and Excelを手前に設定 is called on this path
        ' only.
        If (aMarket <> "t" And aMarket <> "q" And aMarket <> "") Then
            result = -1
            Excelを手前に設定()
            mess = "失敗(取引市場が不正です)"
            GoTo endsyori
        End If

        '取引区分
        a取引区分 = Conv取引区分(a取引区分)

        '執行
        Dim 執行元 = a執行
        ' 執行元 keeps the caller's original text because the code selection for auction and 不成
        ' orders looks for 強制 in it. vbNarrow folds full-width characters, so a full-width ＩＯＣ指
        ' matches the "IOC指" cases later.
        a執行 = StrConv(Conv執行条件(a執行, True), vbNarrow)

        '注文種別
        a注文種別 = Conv注文種別(a注文種別)

        '発注値段
        If IsNothing(aValue) Then
            ' A missing price becomes 0 so the Str calls and auto-adjust routines below get a
            ' number; market executions never write it to the page.
            aValue = 0
        End If

        Try
            ' A hidden form is treated as not logged in. LoginT runs and control jumps to R0002,
            ' which skips the home-button step. Any ReturnCd other than 1 after LoginT ends with
            ' -2.
            If Form.Visible = False Then
                DebugPrint("ClassNeoTradeE::OrderExitT R:001", "Log.txt")
                Await LoginT()
                If ReturnCd = 8 Then
                    result = -2
                    GoTo endsyori
                ElseIf ReturnCd <> 1 Then
                    result = -2
                    GoTo endsyori
                End If
                Await Sleep(m_option_sleep)
                GoTo R0002
            End If

            'ログイン
            If InStr(view2.CoreWebView2.Source, "https://snt01.sbineotrade.jp/webbroker3") > 0 Then
                '取引パネルにいればホームに戻る
                DebugPrint("ClassNeoTradeE::OrderExitT R:002", "Log.txt")
                ' When the page is already on the order site, clicking the home image's parent
                ' link resets navigation so the menu images used next exist. Clicks here and below
                ' are synthetic MouseEvents dispatched on the element or its parent.
                Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""ホーム""]');e=e.parentElement;" &
                "var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await EdgeComplete("Copyright(C)", 0, 0)

            Else
                ' Any other page means the session is not on the order site, so a full login runs
                ' instead.
                DebugPrint("ClassNeoTradeE::OrderExitT R:003", "Log.txt")
                Await LoginT()
                If ReturnCd = 8 Then
                    result = -2
                    GoTo endsyori
                ElseIf ReturnCd <> 1 Then
                    result = -2
                    GoTo endsyori
                End If
                Await Sleep(m_option_sleep)
            End If
R0002:

            ' The stopwatch bounds the menu loop by m_option_timeout milliseconds. It is restarted
            ' for the PIN loop later, so each loop gets its own budget.
            Dim sw As Stopwatch = Stopwatch.StartNew()
            ' Each pass clicks the sell menu (cash) or repay menu (margin) again. It leaves only
            ' when the heading 売却一覧 or 返済一覧 is in the HTML. The timeout is checked only after a
            ' full pass, so at least one click and wait always happen.
            While True
                If a取引区分 = "現物" Then
                    DebugPrint("ClassNeoTradeE::OrderExitT R:004", "Log.txt")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""売却注文""]');e=e.parentElement;" &
        "var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Else
                    DebugPrint("ClassNeoTradeE::OrderExitT R:004-1", "Log.txt")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""返済注文""]');e=e.parentElement;" &
        "var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                End If
                DebugPrint("ClassNeoTradeE::OrderExitT R:004-1", "Log.txt")
                Await EdgeComplete("_pdcd", 0, 0)
                Await EdgeComplete("Copyright(C)", 0, 0)
                Await Sleep(m_option_sleep)

                ' ClearCache can set ReturnCd. A value of 8 with an error shown on the page is
                ' treated as maintenance and aborts with -2. A value of 8 with no error shown just
                ' retries the loop.
                ClearCache(aキャッシュクリア)
                If ReturnCd = 8 Then
                    Await Check_ErrorDisplay()
                    If errmess <> "" Then
                        If InStr(errmess, "バッチ処理中のため") > 0 Then
                            mess = "失敗(バッチ処理中)"
                        Else
                            mess = "失敗(" & errmess & ")"
                        End If
                        result = -2
                        DebugMsgBox("注文メニューに移動できません。メンテナンス時間の可能性があります。処理を中断します。", MsgBoxStyle.Critical Or 262144, "")
                        GoTo endsyori
                    End If
                ElseIf ReturnCd = 9 Then
                    ' ReturnCd 9 ends with -2 and a timeout message instead of retrying.
                    result = -2
                    mess = "TimeOut(注文画面表示)"
                    GoTo endsyori
                End If

                ' ExecuteScriptAsync returns the script's last value JSON-encoded, so the body
                ' HTML arrives as a quoted JSON string and goes through ConvHTML before the InStr
                ' checks.
                html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))

                If a取引区分 = "現物" Then
                    DebugPrint("ClassNeoTradeE::OrderExitT R:004-2", "Log.txt")
                    ' InStr returns a 1-based position or 0, so any match converts to True and
                    ' leaves the loop.
                    If InStr(html, "売却一覧") Then Exit While
                Else
                    DebugPrint("ClassNeoTradeE::OrderExitT R:004-3", "Log.txt")
                    If InStr(html, "返済一覧") Then Exit While
                End If
                ' Timing out here yields -1, unlike the ReturnCd exits above, which abort with -2.
                If m_option_timeout < sw.ElapsedMilliseconds Then
                    DebugPrint("ClassNeoTradeE::GetPositionList R:004-4", "Log.txt")
                    mess = "失敗(取引画面を表示 timeout)"
                    result = -1
                    GoTo endsyori
                End If
            End While

            ' mode is the field-name prefix, eq for cash and mr for margin, and every element name
            ' below is built from it.
            Dim s As String
            DebugPrint("ClassNeoTradeE::OrderExitT R:005-1", "Log.txt")
            Dim mode As String
            If a取引区分 = "現物" Then
                mode = "eq"
                ' The code is put inside a single-quoted JavaScript literal, so it is passed
                ' through EscapeJavaScriptString first.
                Await view2.ExecuteScriptAsync("document.getElementsByName('eq_spdcd')[0].value='" + EscapeJavaScriptString(CStr(aCode)) + "';")
                Await Sleep(m_option_sleep)
            Else
                mode = "mr"
                Await view2.ExecuteScriptAsync("document.getElementsByName('mr_spdcd')[0].value='" + EscapeJavaScriptString(CStr(aCode)) + "';")
                Await Sleep(m_option_sleep)
            End If
            ' Searching filters the list to that code, and the result page is checked for a
            ' displayed error before any row is chosen.
            Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""検索""]');e=e.parentElement;" &
        "var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Await EdgeComplete("Copyright(C)", 0, 0)
            Await Sleep(m_option_sleep)
            Await Check_ErrorDisplay()

            ' A page error after the search ends with 0, the same value used when no matching
            ' holding exists.
            If errmess <> "" Then
                DebugPrint("ClassNeoTradeE::OrderExitT R:005-2", "Log.txt")
                DebugPrint(mess, "Log.txt")
                mess = "失敗(" & errmess & ")"
                result = 0
                GoTo endsyori
            End If

            DebugPrint("ClassNeoTradeE::OrderExitT R:005-3", "Log.txt")
            html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
            ' The no-data notice after searching ends with 0 and 返済可能銘柄無し.
            If InStr(html, "表示可能なデータはありません") Then
                DebugPrint("ClassNeoTradeE::OrderExitT R:005-4", "Log.txt")
                mess = "失敗(返済可能銘柄無し)"
                result = 0
                GoTo endsyori
            End If

            If a取引区分 = "現物" Then
                DebugPrint("ClassNeoTradeE::OrderExitT R:006", "Log.txt")
                html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
                ' For cash, the list is checked for the sale button image by file name. Only then
                ' is the first image with alt 売却 clicked, so with several rows the first one is
                ' taken.
                If InStr(html, "btnC_sale.gif") Then
                    Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""売却""]');e=e.parentElement;" &
            "var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await EdgeComplete("copyright", 0, 0)
                    Await Sleep(m_option_sleep)
                Else
                    result = 0
                    mess = "失敗(該当銘柄なし/既に発注済)"
                    GoTo endsyori
                End If
            Else
                DebugPrint("ClassNeoTradeE::OrderExitT R:007", "Log.txt")
                Dim a執行元 As String
                ' For margin, the row is chosen by its text: a positive aNum looks for 売建 and a
                ' negative one for 買建. For example, aNum = -200 with 制度 clicks the first 一括返済 row
                ' that contains 買建 followed later by 制度, and 200 is typed as the quantity.
                If aNum > 0 Then
                    a執行元 = "売建"
                Else
                    a執行元 = "買建"
                End If

                Dim a信用区分 As String
                ' Any trade type other than 制度 searches for 一般, so every non-cash value except 制度
                ' is handled as 一般.
                If a取引区分 = "制度" Then
                    a信用区分 = "制度"
                Else
                    a信用区分 = "一般"
                End If

                js.Length = 0

                ' The script walks every img and treats the grandparent of the button's link as
                ' the row. The credit type must appear at or after the side label (indexOf from
                ' p). Only the first match is clicked, and the final isw makes the script's value
                ' 1 if a click happened and 0 otherwise.
                js.AppendLine("isw=0;")
                js.AppendLine("for (let i = 0; i < document.getElementsByTagName('img').length; i++)")
                js.AppendLine("{")
                js.AppendLine("  m=document.getElementsByTagName('img')[i];")
                js.AppendLine("  if(m.alt=='一括返済') {")
                js.AppendLine("    var e=m.parentElement;")
                js.AppendLine("    var txt=e.parentElement.parentElement.innerText;")
                js.AppendLine("    var p=txt.indexOf('" & a執行元 & "');")
                js.AppendLine("    if(p>=0){var q=txt.indexOf('" & a信用区分 & "',p);if(q>=0){isw=1;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);break;}}")
                js.AppendLine("  }")
                js.AppendLine("}")
                js.AppendLine("isw;")

                ' The returned JSON text "1" is compared with 1 through late binding. Any other
                ' value, including no matching row, ends with 0.
                Dim n As Object = Await view2.ExecuteScriptAsync(js.ToString)
                If n = 1 Then
                    Await EdgeComplete("copyright", 0, 0)
                    Await Sleep(m_option_sleep)
                Else
                    DebugPrint("ClassNeoTradeE::OrderExitT R:007-1", "Log.txt")
                    result = 0
                    mess = "失敗(該当銘柄なし/既に発注済)"
                    GoTo endsyori
                End If
            End If
            'エラーの確認
            Await Check_ErrorDisplay()
            ' Opening the order form can itself show an error, which ends with 0 before any field
            ' is filled.
            If errmess <> "" Then
                DebugPrint("ClassNeoTradeE::OrderExitT R:008", "Log.txt")
                mess = "失敗(" & errmess & ")"
                result = 0
                GoTo endsyori
            End If
            DebugPrint("ClassNeoTradeE::OrderExitT R:009", "Log.txt")

            '指値の自動調整を行う
            If m_option_指値自動調整 Then
                ' If the page text cannot be parsed, these defaults stay and leave that side of
                ' the range effectively open; the adjust routines are still called.
                Dim 下限値 As Double = 0                 '制限値幅の下値
                Dim 上限値 As Double = 999999999         '制限値幅の上値

                ' innerText also comes back JSON-encoded, so it is wrapped in quotes and tabs
                ' appear as the two characters backslash-t.
                txt = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")

                Dim n As Integer
                Dim ch1, s1, s2 As String

                'ネオトレの画面に制限値幅が掲載されており、正確な数値を取得できる
                'サンプル　100,00,135\,00,850 - 2,359,832
                n = InStr(txt, "制限値幅", vbTextCompare)
                ' n, the position of 制限値幅, is passed to cutoff for both the lower and the upper
                ' read.
                s2 = (cutoff(txt, "制限値幅", "円", n, 0, 0))
                ' In Visual Basic "\t" is a literal backslash and t, which removes the escaped
                ' tabs left by the JSON encoding.
                s2 = Replace(s2, "\t", "", 1, -1, vbTextCompare)
                ' The last remaining character becomes ch1 and is removed everywhere in both bound
                ' strings, not only at the end.
                ch1 = Right(s2, 1)
                s2 = Replace(s2, ch1, "", 1, -1, vbTextCompare)

                s2 = Trim(Trimz(s2))
                s2 = Replace(s2, ",", "", 1, -1, vbTextCompare)
                s2 = Replace(s2, """", "", 1, -1, vbTextCompare)

                ' Only a numeric result replaces the default, so a failed parse keeps 0 as the
                ' lower bound.
                If IsNumeric(s2) Then
                    下限値 = CDbl(s2)
                End If

                ' The upper bound is read from the text between the tilde and 円, again starting
                ' from n.
                s1 = (cutoff(txt, "～", "円", n, 0, 0))
                s1 = Replace(s1, ch1, "", 1, -1, vbTextCompare)

                s1 = Trim(Trimz(s1))
                s1 = Replace(s1, ",", "", 1, -1, vbTextCompare)
                s1 = Replace(s1, """", "", 1, -1, vbTextCompare)

                ' A non-numeric upper value likewise keeps 999999999.
                If IsNumeric(s1) Then
                    上限値 = CDbl(s1)
                End If

                'ネオトレは市場注文もWeb経由で受け付けるので、必ず制限値幅がチェックされる。条件を拡大
                Select Case a執行
                    ' Limit-style executions go through 指値自動調整, and 逆指 through the stop variant,
                    ' which also adjusts the post-trigger price. Both receive CInt(aNum) with its
                    ' sign kept. Executions not listed, such as market ones, are not adjusted.
                    Case "指値", "寄指", "引指", "指成", "不成", "IOC指"
                        指値自動調整(aValue, a執行, CInt(aNum), 上限値, 下限値)
                    Case "逆指"
                        逆指値自動調整(aValue, a逆指値発動後指値, a執行, CInt(aNum), 上限値, 下限値)
                End Select
                'OCOの場合、子1が優先だが、微調整となり片方は薄い確率
                If a注文種別 = "OCO" Then
                    Dim s逆指 As String = ""
                    ' OCO自動調整 gets both child prices. When it sets s逆指, the order becomes a single
                    ' order with that execution and a注文種別 is cleared, so the OCO branches below
                    ' are skipped.
                    OCO自動調整(a子1Value, a子2Value, a子2逆指値発動後指値, s逆指, CInt(aNum), 上限値, 下限値)
                    If s逆指 <> "" Then
                        a執行 = s逆指
                        a注文種別 = ""
                    End If
                End If
            End If

            '数量の入力
            DebugPrint("ClassNeoTradeE::OrderExitT R:009-1", "Log.txt")
            If a取引区分 = "現物" Then
                ' Str puts a leading space before non-negative numbers, hence the Trim. The
                ' absolute value is typed because the sign only selected the row. Cash and margin
                ' forms use different field ids.
                Await view2.ExecuteScriptAsync("document.querySelector('#eq_odqt').value='" & Trim(Str(Math.Abs(aNum))) & "';")
                Await Sleep(m_option_sleep)
            Else
                Await view2.ExecuteScriptAsync("document.querySelector('#mr_clodqt').value='" & Trim(Str(Math.Abs(aNum))) & "';")
                Await Sleep(m_option_sleep)
            End If
            If a注文種別 = "OCO" Then
                DebugPrint("ClassNeoTradeE::OrderExitTR:009-2", "Log.txt")
                ' An OCO order can only be built when child 1 is 指値 or 不成. Any other value
                ' fails with -1.
                If a子1執行 <> "指値" AndAlso a子1執行 <> "不成" Then
                    result = -1
                    mess = "失敗(子1執行が指値/不成以外)"
                    GoTo endsyori
                End If
            End If

            '発注条件を選択する
            Dim 逆指値種類 As String
            Dim 注文タイプ As String
            ' The order type picks a label for the Select below and the id of the tab to click.
            ' IFD and IFDO get labels that the later Select has no case for, so they end at Case
            ' Else with -1 after their tab was clicked.
            Select Case LCase(a注文種別)
                Case "oco"
                    逆指値種類 = "OCO注文"
                    注文タイプ = "UseOCO"

                Case "ifd"
                    逆指値種類 = "IFD注文"
                    注文タイプ = "UseIFD"

                Case "ifdo"
                    逆指値種類 = "IFDO注文"
                    注文タイプ = "UseIFDO"

                Case Else
                    ' Without a compound type, 逆指 and 逆指M select the stop and if-touched tabs, and
                    ' every other execution stays on the normal form.
                    If a執行 = "逆指" Then
                        逆指値種類 = "逆指値S"
                        注文タイプ = "UseStop"
                    ElseIf a執行 = "逆指M" Then
                        逆指値種類 = "逆指値M"
                        注文タイプ = "UseMIT"
                    Else
                        逆指値種類 = "通常注文"
                        注文タイプ = "UseNomal"
                    End If
            End Select

            '選択を入れる
            If 注文タイプ <> "UseNomal" Then
                ' The normal form needs no click. Every other type clicks its tab by id and waits
                ' for the reload before fields are filled.
                Await view2.ExecuteScriptAsync("e=document.getElementById('" & 注文タイプ & "');" &
        "var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await EdgeComplete("copyright", 0, 0)
                Await Sleep(m_option_sleep)
            End If

            DebugPrint("ClassNeoTradeE::OrderExitT R:010", "Log.txt")
            Select Case 逆指値種類
                Case "通常注文"
                    DebugPrint("ClassNeoTradeE::OrderExitT R:010-1", "Log.txt")
                    '(1)通常の注文の場合
                    '発注条件の注文単価を設定する
                    s = ""
                    ' s is the condition code passed to SetEcopLimitAsync. Closing-auction and 不成
                    ' variants pick one of two codes depending on whether 執行元 contains 強制. An
                    ' execution not listed leaves s empty.
                    Select Case a執行
                        Case "成行"
                            s = "010"
                        Case "寄成"
                            s = "030"
                        Case "引成", "大引成"
                            If InStr(執行元, "強制") Then
                                s = "040"
                            Else
                                s = "140"
                            End If
                        Case "IOC成"
                            s = "090"
                        Case "指値"
                            s = "011"
                        Case "寄指"
                            s = "031"
                        Case "引指", "大引指"
                            If InStr(執行元, "強制") Then
                                s = "041"
                            Else
                                s = "141"
                            End If
                        Case "不成", "大不成", "指成"
                            If InStr(執行元, "強制") Then
                                s = "071"
                            Else
                                s = "271"
                            End If
                        Case "IOC指"
                            s = "081"
                    End Select

                    Await SetEcopLimitAsync(mode, s, a執行, "OrderExitT")

                    ' Only limit-style executions write a price, so market ones leave the limit
                    ' field untouched.
                    If a執行 = "指値" Or a執行 = "寄指" Or a執行 = "引指" Or a執行 = "大引指" Or a執行 = "不成" Or a執行 = "大不成" Or a執行 = "指成" Or a執行 = "IOC指" Then
                        Await view2.ExecuteScriptAsync("document.getElementsByName('" & mode & "_lpr_limit')[0].value='" & trimx(Str(aValue), 0) & "';")
                    End If

                Case "逆指値S"
                    '(2)逆指値sの場合
                    DebugPrint("ClassNeoTradeE::OrderExitT R:010-2", "Log.txt")
                    ' The trigger price field name differs between the cash and margin forms.
                    If a取引区分 = "現物" Then
                        '①売買区分＝現物の場合
                        '所定の項目に任意入力する
                        Await view2.ExecuteScriptAsync("document.getElementsByName('" & mode & "_stopdcpr')[0].value='" & trimx(Str(aValue), 0) & "';")

                    Else
                        '②売買区分＝信用取引の場合
                        '所定の項目に任意入力する
                        '<input type="text" id="mr_sodcpr_stop">
                        Await view2.ExecuteScriptAsync("document.getElementsByName('" & mode & "_sodcpr_stop')[0].value='" & trimx(Str(aValue), 0) & "';")
                    End If
                    '逆指値の発動後の指値　空白ならば逆指値は成行
                    If Not (IsNothing(a逆指値発動後指値)) And (a逆指値発動後指値 > 0) Then
                        '逆指値発動条件で逆指値（指値）を入力
                        Await view2.ExecuteScriptAsync("e=document.getElementsByName('" & mode & "_ecop_stop')[1];" &
             "var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        ' Radio index 1 of _ecop_stop is clicked before its price field is filled.
                        ' The Else branch clicks index 0, market after trigger, which is also
                        ' taken when the post-trigger price is 0 or less.
                        Await view2.ExecuteScriptAsync("document.getElementsByName('" & mode & "_lpr_stop')[0].value='" & trimx(Str(a逆指値発動後指値), 0) & "';")
                    Else
                        '逆指値発動後の逆指値単価は成行
                        '<input type="radio" name="eq_ecop_stop" value="100" id="EQ_OM">
                        '<input type="radio" name="mr_ecop_stop" value="170" id="SAO">
                        Await view2.ExecuteScriptAsync("e=document.getElementsByName('" & mode & "_ecop_stop')[0];" &
            "var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    End If

                    '　３条件
                    '　＞		<input type="radio" name="eq_ecop_stop" value="100" id="EQ_OM">
                    '　＞		<input type="radio" name="mr_ecop_stop" value="170" id="SAO">
                    '　＞
                    '　＞		<input type="radio" name="eq_ecop_stop" value="105" id="EQ_OZ">
                    '　＞		<input type="radio" name="mr_ecop_stop" value="174" id="SAZ">
                    '　＞
                    '　＞		<input type="radio" name="eq_ecop_stop" value="110" id="EQ_OH">
                    '　＞		<input type="radio" name="mr_ecop_stop" value="178" id="SAH">

                Case "逆指値M"
                    ' 逆指値M mirrors the stop case with _mit field names and the same index 0 or 1
                    ' choice for market or limit after the trigger.
                    DebugPrint("ClassNeoTradeE::OrderExitT R:011", "Log.txt")
                    If a取引区分 = "現物" Then
                        Await view2.ExecuteScriptAsync("document.getElementsByName('" & mode & "_MITodcpr')[0].value='" & trimx(Str(aValue), 0) & "';")
                    Else

                        '所定の項目に任意入力する
                        Await view2.ExecuteScriptAsync("document.getElementsByName('" & mode & "_sodcpr_mit')[0].value='" & trimx(Str(aValue), 0) & "';")

                    End If
                    ' A post-trigger price above 0 selects index 1 and fills _lpr_mit; otherwise
                    ' index 0 is clicked.
                    If Not (IsNothing(a逆指値発動後指値)) And (a逆指値発動後指値 > 0) Then
                        Await view2.ExecuteScriptAsync("e=document.getElementsByName('" & mode & "_ecop_mit')[1];" &
            "var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        Await view2.ExecuteScriptAsync("document.getElementsByName('" & mode & "_lpr_mit')[0].value='" & trimx(Str(a逆指値発動後指値), 0) & "';")

                    Else
                        Await view2.ExecuteScriptAsync("e=document.getElementsByName('" & mode & "_ecop_mit')[0];" &
            "var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    End If

                Case "OCO注文"
                    '(4)OCO注文の場合
                    DebugPrint("ClassNeoTradeE::OrderExitT R:012", "Log.txt")
                    ' Child 1 picks radio index 0 for 指値 or index 1 for 不成. The check before the
                    ' tab click already rejects other values.
                    If a子1執行 = "指値" Then
                        '発注条件 指値
                        '<input type="radio" name="eq_ecop_oco" value="0" id="EQ_CP">
                        Await view2.ExecuteScriptAsync("e=document.getElementsByName('" & mode & "_ecop_oco')[0];" &
            "var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    ElseIf a子1執行 = "不成" Then
                        '発注条件 不成
                        Await view2.ExecuteScriptAsync("e=document.getElementsByName('" & mode & "_ecop_oco')[1];" &
            "var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Else
                        result = -1
                        mess = "失敗(子1執行が指値/不成以外)"
                        GoTo endsyori
                    End If
                    '利食い注文
                    'Type="text" name="eq_lpr_wlimit" value="16,605" maxlength="8" style="text-align:right;
                    Await view2.ExecuteScriptAsync("document.getElementsByName('" & mode & "_lpr_wlimit')[0].value='" & trimx(Str(a子1Value), 0) & "';")

                    '逆指値（指値）
                    If a取引区分 = "現物" Then
                        '①売買区分＝現物の場合
                        Await view2.ExecuteScriptAsync("document.getElementsByName('" & mode & "_wodcpr')[0].value='" & trimx(Str(a子2Value), 0) & "';")
                    Else
                        '②売買区分＝信用取引の場合
                        Await view2.ExecuteScriptAsync("document.getElementsByName('" & mode & "_wodcpr_oco')[0].value='" & trimx(Str(a子2Value), 0) & "';")
                    End If
                    ' Child 2's post-trigger price must be numeric and above 0 to select index 1
                    ' and fill the cash or margin price field. An empty or non-numeric value falls
                    ' to index 0.
                    If IsNumeric(a子2逆指値発動後指値) Then
                        If 0 < a子2逆指値発動後指値 Then
                            Await view2.ExecuteScriptAsync("e=document.getElementsByName('" & mode & "_wecop_oco')[1];" &
                "var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                            If a取引区分 = "現物" Then
                                '①売買区分＝現物の場合
                                Await view2.ExecuteScriptAsync("document.getElementsByName('" & mode & "_wpr')[0].value='" & trimx(Str(a子2逆指値発動後指値), 0) & "';")
                            Else
                                '②売買区分＝信用取引の場合
                                Await view2.ExecuteScriptAsync("document.getElementsByName('" & mode & "_wpr_oco')[0].value='" & trimx(Str(a子2逆指値発動後指値), 0) & "';")
                            End If
                        Else
                            Await view2.ExecuteScriptAsync("e=document.getElementsByName('" & mode & "_wecop_oco')[0];" &
                "var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        End If
                    Else
                        Await view2.ExecuteScriptAsync("e=document.getElementsByName('" & mode & "_wecop_oco')[0];" &
            "var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    End If

                ' IFD, IFDO and any unrecognised label end here with -1.
                Case Else
                    DebugPrint("ClassNeoTradeE::OrderExitT R:013", "Log.txt")
                    result = -1
                    mess = "失敗(不正な執行)"
                    GoTo endsyori
            End Select

            DebugPrint("ClassNeoTradeE::OrderExitT R:014", "Log.txt")
            ' An empty expiry leaves the page's period choice untouched. OCO with a 不成 child is
            ' refused up front. Other orders click index 1 of _edttp_x and type the date into
            ' idNormal_text3, and the page's messages below catch combinations it refuses.
            If a注文期限 <> "" Then
                If (a注文種別 = "OCO") And (a子1執行 = "不成") Then
                    result = -1
                    mess = "失敗(注文期限設定不可注文)"
                    GoTo endsyori
                End If
                '（有効期間：注文期限を入力）
                Await view2.ExecuteScriptAsync("e=document.getElementsByName('" & mode & "_edttp_x')[1];" &
            "var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Await view2.ExecuteScriptAsync("document.getElementById('idNormal_text3').value='" & trimx(a注文期限, 0) & "';")
            End If

            'パスワードを入力する前の確認書画面
            DebugPrint("ClassNeoTradeE::OrderExitT R:014-1", "Log.txt")
            ' Cash and margin confirmation buttons have different ids.
            If a取引区分 = "現物" Then
                Await view2.ExecuteScriptAsync("e=document.getElementById('btnA_order_confirm');" &
            "var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Else
                '（発注内容をご確認の上、パスワードを入力し[注文する]を押してください）
                Await view2.ExecuteScriptAsync("e=document.getElementById('confirm_button');" &
            "var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            End If

            '（取引暗証番号を入力し(注文する)ボタンをクリック）
            Await EdgeComplete("copyright", 0, 0)
            Await Sleep(m_option_sleep)

            ' ClearCache runs again once the confirmation page has loaded, as it does after the
            ' menu click and after each submission.
            ClearCache(aキャッシュクリア)

            DebugPrint("ClassNeoTradeE::OrderExitT R:014-2", "Log.txt")
            html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
            ' The confirmation page is scanned for known broker messages in this order, and the
            ' first match decides the result. Out of hours aborts with -2 and a message box; most
            ' other messages give -1.
            If InStr(html, "受付時間外") <> 0 Then
                result = -2
                mess = "失敗(受付時間外)"
                DebugMsgBox("受付時間外です。", MsgBoxStyle.Exclamation, "")
                GoTo endsyori
            End If

            If InStr(html, "現在当社ではお取扱しておりません") <> 0 Then
                result = -1
                mess = "失敗(取り扱い無し)"
                GoTo endsyori

            End If
            If InStr(html, "この銘柄は売建ができません") <> 0 Then
                result = -1
                mess = "失敗(売り禁)"
                GoTo endsyori
            End If

            If InStr(html, "寄付/引け/不成/IOC注文の場合、有効期間で「当日中」以外を指定できません") Then
                result = -1
                mess = "失敗(注文期限設定不可注文)"
                GoTo endsyori
            End If

            If InStr(html, "注文期限の指定が正しくありません") Then
                result = -1
                mess = "失敗(注文期限不正)"
                GoTo endsyori
            End If

            If InStr(html, "売買単位が正しくありません") Then
                result = -1
                mess = "失敗(売買単位不正。分割の可能性有)"
                GoTo endsyori
            End If

            If InStr(html, "注文単価が値幅の範囲を超えています") Then
                result = -1
                mess = "失敗(指値が制限値幅の範囲外)"
                GoTo endsyori
            End If

            If InStr(html, "注文単価の呼値が正しくありません") Then
                result = -1
                mess = "失敗(注文単価の呼値不正)"
                GoTo endsyori
            End If

            If InStr(html, "注文株数を正しく入力してください") Then
                result = -1
                mess = "失敗(株数が数字以外)"
                GoTo endsyori
            End If

            If InStr(html, "注文単価の文字数が不正です") Then
                result = -1
                mess = "失敗(注文単価の文字数が不正)"
                GoTo endsyori
            End If

            If InStr(html, "逆指値用発注条件単価の文字数が不正です") Then
                result = -1
                mess = "失敗(逆指値用発注条件単価の文字数が不正)"
                GoTo endsyori
            End If

            ' A margin shortage gives -2 only when m_option_余力不足時中断 is set, otherwise -1. The same
            ' rule is applied again after submission.
            If InStr(html, "新規建余力が不足しています") Then
                If m_option_余力不足時中断 Then
                    result = -2
                Else
                    result = -1
                End If
                mess = "失敗(余力不足)"
                GoTo endsyori
            End If

            If InStr(html, "注文期限の指定が正しくありません。") Then
                result = -1
                mess = "失敗(注文期限の指定が正しくありません)"
                GoTo endsyori
            End If

            If InStr(html, "現在当社規制により取引が制限されています") Then
                result = -1
                mess = "失敗(規制銘柄)"
                GoTo endsyori
            End If

            'パスワードを入れても良いか
            Await Check_ErrorDisplay()
            ' Any other displayed error ends with 0 before the PIN is entered.
            If errmess <> "" Then
                result = 0
                mess = "失敗(" & errmess & ")"
                GoTo endsyori
            End If

            ' ★注文直前目視確認（最後のチェックポイント）
            DebugPrint("ClassNeoTradeE::OrderExitT R:015", "Log.txt")
            If m_option_OrderVisualConfirm Then
                DebugPrint("ClassNeoTradeE::OrderExitT 注文目視確認", "Log.txt")
                ' When enabled, a False result from ConfirmOrderVisualAsync aborts with -2 before
                ' the PIN is typed, so nothing is submitted.
                If Not Await ConfirmOrderVisualAsync(32) Then
                    DebugPrint("ClassNeoTradeE::OrderExitT 注文目視確認キャンセル", "Log.txt")
                    mess = "中断(注文目視確認キャンセル)"
                    result = -2
                    GoTo endsyori
                End If
            End If

            ' Test mode stops at the PIN page and reports 1 without typing the PIN or clicking
            ' submit.
            If m_option_Testmode Then
                result = 1
                mess = "テスト成功"
            Else
                mess = "失敗(注文処理)"
                Dim ch1 As Integer
                ' Restarting gives the submission loop a full m_option_timeout measured from here.
                sw.Restart()
                ' Each pass types the PIN and clicks 注文する again, so a page matching none of the
                ' checks leads to another click. The loop ends only on the success text, a listed
                ' failure, a displayed error or the timeout.
                While True
                    'パスワード入力
                    Await view2.ExecuteScriptAsync("document.getElementsByName('aa_pw')[0].value='" + EscapeJavaScriptString(m_pin) + "';")

                    '「発注」をクリックします
                    Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""注文する""]');e=e.parentElement;" &
            "var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await EdgeComplete("copyright", 0, 0)
                    Await Sleep(m_option_sleep)

                    ClearCache(aキャッシュクリア)

                    html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))

                    ' Success is recognised only by the acceptance text in the HTML.
                    ch1 = InStr(html, "ご注文を承りました")
                    If ch1 <> 0 And Not IsNothing(ch1) Then
                        DebugPrint("ClassNeoTradeE::OrderExitT R:016", "Log.txt")
                        result = 1
                        mess = "成功"
                        GoTo endsyori
                    End If
                    ' result is set to 0 before the failure checks, so the error and timeout exits
                    ' below report 0 unless a check changes it.
                    result = 0
                    ch1 = InStr(html, "新規建余力が不足しています")
                    If ch1 <> 0 Then
                        DebugPrint("ClassNeoTradeE::OrderExitT R:016-1", "Log.txt")
                        mess = "失敗(余力不足)"
                        If m_option_余力不足時中断 Then
                            result = -2
                        Else
                            result = -1
                        End If
                        GoTo endsyori
                    End If
                    ch1 = InStr(html, "売買単位が正しくありません")
                    If ch1 <> 0 Then
                        DebugPrint("ClassNeoTradeE::OrderExitT R:016-2", "Log.txt")
                        result = -1
                        mess = "失敗(売買単位不正。分割の可能性有)"
                        GoTo endsyori
                    End If

                    ' A wrong PIN aborts with -2 and a message box instead of retrying with the
                    ' same PIN.
                    ch1 = InStr(html, "取引暗証番号が正しくありません")
                    If ch1 <> 0 Then
                        DebugPrint("ClassNeoTradeE::OrderExitT R:016-3", "Log.txt")
                        result = -2
                        mess = "失敗(取引暗証番号NG)"
                        DebugMsgBox("取引暗証番号が正しくありません。処理を中断します。", MsgBoxStyle.Critical Or 262144, "")
                        GoTo endsyori
                    End If

                    Await Check_ErrorDisplay()
                    If errmess <> "" Then
                        DebugPrint("ClassNeoTradeE::OrderExitT R:016-4", "Log.txt")
                        DebugPrint(errmess, "Log.txt")
                        mess = "失敗(" & errmess & ")"
                        result = 0
                        GoTo endsyori
                    End If

                    DebugPrint("ClassNeoTradeE::OrderExitT R:016-5", "Log.txt")
                    ' Exceeding the budget ends with 0 and a timeout message.
                    If m_option_timeout < sw.ElapsedMilliseconds Then
                        DebugPrint("ClassNeoTradeE::OrderExitT R:016-10", "Log.txt")
                        mess = "失敗(注文処理 timeout)"
                        result = 0
                        GoTo endsyori
                    End If
                    DebugPrint("ClassNeoTradeE::OrderExitT R:016-11", "Log.txt")
                End While
            End If
        Catch ex As Exception
            ' Any exception sets ReturnCd to 8 and takes mess from HandleOrderException. The
            ' function returns directly, which skips the endsyori log line, but FinishSW is still
            ' set to 1.
            DebugPrint("ClassNeoTradeE::OrderExitT R:018", "Log.txt")
            ReturnCd = 8
            mess = HandleOrderException("OrderExitT", "手仕舞い処理", ex, True, True)
            FinishSW = 1
            Exit Function
        End Try
endsyori:
        ' Every GoTo and the test-mode path end here. Together with the exception path, this means
        ' FinishSW becomes 1 on every exit.
        DebugPrint("ClassNeoTradeE::OrderExitT R:019", "Log.txt")
        FinishSW = 1
    End Function

End Class
