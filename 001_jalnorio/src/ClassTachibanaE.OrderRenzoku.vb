' Places a follow-up order under an existing parent order by driving the broker's web pages in the
' WebView2 control view2, and reports the outcome through result and mess instead of a return
' value. The method checks the markets and the parent time, makes sure a session is open (logging
' in if needed), opens the continuous-order list and picks the parent row. It then opens the
' screen for the requested trade type and fills in code, market, quantity, price and PIN, clicks
' through to confirmation and places the order unless in test mode. Margin repayment takes its own
' path, which spreads the quantity over position rows. Every exit sets FinishSW to 1.
Option Compare Text

Imports jalnorio.ClassBase

Partial Public Class ClassTachibanaE
    Inherits ClassBase

    ''' <summary>
    ''' 連続注文処理
    ''' </summary>
    ''' <param name="aOyaCode">親銘柄コード</param>
    ''' <param name="aOyaMarket">親市場</param>
    ''' <param name="aOyaNum">親数量(負=売、正=買)</param>
    ''' <param name="aOyaDateTime">親注文日時</param>
    ''' <param name="aOya取引区分">親取引区分(制度信用, 一般信用, 現物)</param>
    ''' <param name="aCode">銘柄コード</param>
    ''' <param name="aMarket">市場</param>
    ''' <param name="aNum">数量(負=売、正=買)</param>
    ''' <param name="a執行">執行条件</param>
    ''' <param name="aValue">指値</param>
    ''' <param name="a取引区分">取引区分(制度新規, 制度返済, 一般新規, 一般返済, 現物)</param>
    Public Async Function OrderRenzokuT(ByVal aOyaCode As String, ByVal aOyaMarket As String, ByVal aOyaNum As Integer, ByVal aOyaDateTime As String, ByVal aOya取引区分 As String, ByVal aCode As String, ByVal aMarket As String, ByVal aNum As Integer, ByVal a執行 As String, ByVal aValue As Double, ByVal a取引区分 As String) As Task

        ' Every ExecuteScriptAsync result is JSON, so strings come back wrapped in double quotes.
        ' That is why the code strips quote characters and treats """""" (an empty JSON string) or
        ' "null" as an empty message area.
        Dim nst As String
        Dim url As String
        Dim priceText As String
        Dim loginnu As Integer
        Dim order市場 As String
        Dim rr As Integer
        Dim savest As Integer
        Dim saveyaxis As Integer
        Dim ymd As String
        Dim m As Double
        Dim k1 As Integer
        Dim k2 As Integer
        Dim lastkk As Integer
        Dim ShikakariPos(,) As Integer
        Dim StSw As System.Diagnostics.Stopwatch
        Dim kousin As Integer
        Dim kabusu As Integer
        Dim lastrow As Integer
        Dim sizyouCnt As Integer
        Dim Vol終了 As Integer
        Dim OrderBaibai As String
        Dim 信用区分 As String
        Dim oya市場 As String
        Dim rowindex As Integer
        Dim datestr As String

        DebugPrint("ClassTachibanaE::OrderRebzokuT R:000", "Log.txt")

        ' result and mess are not locals, and this method returns only a Task, so these two values
        ' are how a caller learns the outcome. They are cleared first so that an early GoTo Encl
        ' reports only this call's failure.
        mess = ""
        oya市場 = ""
        result = 0

        '親市場未指定の場合のエラーチェック
        Select Case ConvMarketCode(aOyaMarket)

            ' An empty market is allowed only for spot orders or when repaying a spot parent. oya市場
            ' then stays empty, so the parent-row patterns match any market.
            Case ""
                If a取引区分 = "現物" Or (a取引区分 = "返済" And aOya取引区分 = "現物") Then
                    oya市場 = ""
                Else
                    result = -1
                    mess = "失敗(市場が指定されていません)"
                    GoTo Encl
                End If
            Case "t", "q"
                oya市場 = "東証"
            Case "n"
                oya市場 = "名証"
            Case "f"
                oya市場 = "福証"
            Case "s"
                oya市場 = "札商"
            Case Else
                '市場指定エラー
                result = -1
                mess = "失敗(親市場指定エラー)"
                GoTo Encl

        End Select

        '子市場未指定の場合のエラーチェック
        order市場 = ""
        ' The child market is checked by the same rules as the parent. order市場 is later compared
        ' with the market drop-down and used in the position-row pattern, so an empty value skips
        ' the market choice.
        Select Case ConvMarketCode(aMarket)

            Case ""
                If a取引区分 = "現物" Or (a取引区分 = "返済" And aOya取引区分 = "現物") Then
                    order市場 = ""
                Else
                    result = -1
                    mess = "失敗(市場が指定されていません)"
                    GoTo Encl
                End If
            Case "t", "q"
                order市場 = "東証"
            Case "n"
                order市場 = "名証"
            Case "f"
                order市場 = "福証"
            Case "s"
                order市場 = "札商"
            Case Else
                '市場指定エラー
                result = -1
                mess = "失敗(市場指定エラー)"
                GoTo Encl
        End Select

        ' An empty result from the conversion falls back to "制度". This keeps the later InStr test
        ' for "制度" and the branch selection from seeing an empty type.
        a取引区分 = Conv取引区分(a取引区分)
        If a取引区分 = "" Then a取引区分 = "制度"
        信用区分 = "制度"
        ' OrderBaibai is used only in the repay branch's position pattern, and that branch sets it
        ' again from the same sign of aNum.
        If aNum > 0 Then
            OrderBaibai = "売建"
        Else
            OrderBaibai = "買建"
        End If

        '親注文時刻
        datestr = ""
        If aOyaDateTime <> "" Then
            ' The last three characters are dropped before parsing, so a value ending in ":ss"
            ' keeps only hour and minute. Minute-level comparison with the parent rows needs
            ' exactly that. A value that fails Date.TryParse ends the call with result -1.
            datestr = Left(aOyaDateTime, Len(aOyaDateTime) - 3)
            Dim da As Date
            If Date.TryParse(datestr, da) = False Then
                result = -1
                mess = "失敗(親注文の注文日時が不正です)"
                GoTo Encl
            End If
        End If

        a執行 = Conv執行条件(a執行, True)

        ' Four spellings are collapsed to the single token "OCO" so that later string comparisons
        ' only need to know one form.
        If a執行 = "ＯＣＯ" Or a執行 = "OCO" Or a執行 = "ｏｃｏ" Or a執行 = "oco" Then a執行 = "OCO"

        If IsDBNull(aValue) Or IsNothing(aValue) Then
            aValue = 0
        End If

        Try
            '連続注文画面起動
            loginnu = 0
            ' A session counts as open only when the form is visible, the body lacks the login
            ' prompt text and the current URL is on the trading host. Otherwise loginnu stays 0
            ' and the login path runs.
            If Form.Visible Then
                nst = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                url = view2.CoreWebView2.Source
                If InStr(nst, "e支店証券口座にログイン", CompareMethod.Text) = 0 And InStr(url, "https://tr2.e-shiten.jp/", CompareMethod.Text) > 0 Then
                    loginnu = 1
                End If
            End If

            ' When a session looks open, the 株式 link is clicked and the page must then show 商品案内.
            ' If it does not, loginnu is reset to 0 so the login path below runs as a fallback.
            If loginnu = 1 Then  '注文画面表示中の場合

                DebugPrint("ClassTachibanaE::OrderRebzokuT R:001", "Log.txt")
                '株式ボタンクリック
                nst = Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""株式""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)

                '確認
                nst = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                If InStr(nst, "商品案内", CompareMethod.Text) = 0 Then
                    loginnu = 0
                End If
            End If

            If loginnu = 0 Then
                'ログインID.パス入力画面の場合、自動入力
                DebugPrint("ClassTachibanaE::OrderRebzokuT R:002", "Log.txt")
                ' After LoginT, the same 株式 click is repeated and the wait targets 商品案内, so both
                ' paths reach the same menu before 連続注文 is opened.
                Await LoginT()
                ' LoginT reporting 8, 9, -1 or -2 ends the call with -2.
                If ReturnCd = ResultCode.ERROR_LOGIN Then
                    result = -2
                    GoTo Encl
                ElseIf ReturnCd = ResultCode.ERROR_LOGIN_TIMEOUT Or ReturnCd = -1 Or ReturnCd = -2 Then
                    result = -2
                    GoTo Encl
                End If
                Await Sleep(m_option_sleep)
                '株式ボタンクリック
                nst = Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""株式""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await EdgeComplete("商品案内", 0, 0)
                Await Sleep(m_option_sleep)
            End If

            '連続注文先に移動
            DebugPrint("ClassTachibanaE::OrderRebzokuT R:003", "Log.txt")
            ' The wait text 銘柄コードで絞り込み marks the continuous-order list. ReturnCd as left by the
            ' waits is then read: 8 means an error page may be shown and 9 means a timeout.
            nst = Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""連続注文""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Await EdgeComplete("銘柄コードで絞り込み", 0, 0)
            Await Sleep(m_option_sleep)

            If ReturnCd = 8 Then
                Await Check_ErrorDisplay()
                If errmess <> "" Then
                    mess = errmess
                    result = -2
                    GoTo Encl
                End If
            ElseIf ReturnCd = 9 Then
                result = -2
                mess = "TimeOut(注文画面表示)"
                GoTo Encl
            End If

            ' The code is escaped because it is placed inside a single-quoted JavaScript literal.
            ' The 実行 click then filters the list to that code.
            nst = Await view2.ExecuteScriptAsync("document.querySelector('input[name=""issueCode""]').value='" + EscapeJavaScriptString(aCode) + "';")

            '実行ボタンをクリック
            nst = Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""実行""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Await EdgeComplete(確認文, 0, 0)
            Await Sleep(m_option_sleep)

            'HTML取得
            nst = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;")
            ' url is reused here to hold the converted page HTML. The no-data text means nothing
            ' can take a child order, and the failure message depends on whether the child trade
            ' is spot.
            url = ConvHTML(nst)
            If InStr(url, "表示対象データはございません", CompareMethod.Text) > 0 Then
                result = -1
                If a取引区分 = "現物" Then
                    mess = "失敗(保有株式なし)"
                Else
                    mess = "失敗(保有建玉なし)"
                End If
                GoTo Encl
            End If

            ' savest holds the chosen table row (0 means none) and m holds the smallest minute gap
            ' found so far. Starting m at 99999 lets any row within that many minutes become the
            ' first candidate.
            savest = 0
            m = 99999.0
            ' The loop starts at row 2 because nth-child is 1-based and the first row is the
            ' heading. The 親/子 test below skips other heading rows that repeat inside the table.
            saveyaxis = CInt(Await view2.ExecuteScriptAsync("document.querySelectorAll('table.list tr').length;"))

            '適合するレコードを探す
            For rr = 2 To saveyaxis
                txt = Replace(Await view2.ExecuteScriptAsync("document.querySelector('table.list tr:nth-child(" & rr & ")').innerText;"), """", "")

                ' Like follows Option Compare Text, so these patterns match case-insensitively. An
                ' empty oya市場 leaves "**" in the pattern, which accepts any market.
                If Left(txt, 3) = "親/子" Then
                    'タイトル行
                ElseIf (aOya取引区分 = "現物" And aOyaNum < 0 And txt Like "*" & aOyaCode & "*" & oya市場 & "*売付*") OrElse
                       (aOya取引区分 = "現物" And aOyaNum > 0 And txt Like "*" & aOyaCode & "*" & oya市場 & "*買付*") OrElse
                       (aOya取引区分 = "制度新規" And aOyaNum > 0 And txt Like "*" & aOyaCode & "*" & oya市場 & "*新規買建*" & 信用区分 & "*") OrElse
                       (aOya取引区分 = "制度新規" And aOyaNum < 0 And txt Like "*" & aOyaCode & "*" & oya市場 & "*新規売建*" & 信用区分 & "*") OrElse
                       (aOya取引区分 = "制度返済" And aOyaNum > 0 And txt Like "*" & aOyaCode & "*" & oya市場 & "*売返済*" & 信用区分 & "*") OrElse
                       (aOya取引区分 = "制度返済" And aOyaNum < 0 And txt Like "*" & aOyaCode & "*" & oya市場 & "*買返済*" & 信用区分 & "*") Then
                    '親注文に該当する行
                    If aOyaDateTime = "" Then
                        ' With no parent time given, the first matching row wins and the search
                        ' stops.
                        savest = rr
                        Exit For
                    End If

                    '親注文時刻を分単位で比較
                    txt = Replace(Await view2.ExecuteScriptAsync("document.querySelector('table.list tr:nth-child(" & rr & ")>td:nth-child(12)').innerText;"), """", "")
                    ' Column 12 holds the order time. The first ten characters and characters 12
                    ' to 16 are joined with a space so that the value has the same minute
                    ' precision as datestr.
                    ymd = Left(txt, 10) & " " & Mid(txt, 12, 5)

                    ' The strict > keeps the earlier row on a tie. For example, gaps of 3, 1 and 1
                    ' minutes leave savest on the second row.
                    If m > Math.Abs(DateDiff("n", datestr, ymd)) Then
                        m = Math.Abs(DateDiff("n", datestr, ymd))
                        savest = rr
                    End If
                End If
            Next

            If savest = 0 Then
                result = -1
                If a取引区分 = "現物" Then
                    mess = "失敗(保有株式なし)"
                Else
                    mess = "失敗(保有建玉なし)"
                End If
                GoTo Encl
            End If

            txt = Await view2.ExecuteScriptAsync("e=document.querySelector('table.list tr:nth-child(" & savest & ") a').innerText;")

            ' The link text is compared in its JSON form, where the line break inside 子注文 登録
            ' arrives as the two characters backslash and n. Any other label means child orders
            ' are not being accepted, and the call stops with -2.
            If txt = """子注文\n登録""" Then
                '子注文登録
                nst = Await view2.ExecuteScriptAsync("e=document.querySelector('table.list tr:nth-child(" & savest & ") a');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await EdgeComplete("取引種類選択", 0, 0)
                Await Sleep(m_option_sleep)
            Else
                DebugMsgBox("連続注文受付停止中です。中断します。", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, "")
                result = -2
                mess = "失敗(連続注文受付停止中)"
                GoTo Encl
            End If

            'HTML取得
            txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")

            ' From here loginnu no longer means login state. It records which order screen was
            ' opened: 1 spot-parent repay, 2 margin-parent repay, 3 spot buy, 4 spot sell, 5
            ' margin new and 6 margin repay. The code below dispatches on that number.
            If a取引区分 = "返済" Then
                '返済
                If aOya取引区分 = "現物" Then
                    loginnu = 1
                    Await DispatchByText("a", "現物取引売付＞", 1)
                    Await EdgeComplete("コード/市場", 0, 0)
                    Await Sleep(m_option_sleep)
                ElseIf aOya取引区分 = "制度新規" Then
                    loginnu = 2
                    Await DispatchByText("a", "信用取引返済＞", 1)
                    ' After the repay link, the first link in a td.lst cell is clicked to open the
                    ' order form for the parent's position.
                    nst = Await view2.ExecuteScriptAsync("e=document.querySelector('td.lst a');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await EdgeComplete("コード/市場", 0, 0)

                    Await Sleep(m_option_sleep)
                End If

            ElseIf a取引区分 = "現物" Then
                If aNum > 0 Then
                    '現物買
                    loginnu = 3
                    Await DispatchByText("a", "現物取引買付＞", 1)
                    Await EdgeComplete("コード/市場", 0, 0)
                    Await Sleep(m_option_sleep)
                ElseIf aNum < 0 Then
                    '現物売
                    loginnu = 4
                    If aOya取引区分 = "現物" Then
                        Await DispatchByText("a", "現物取引売付＞", 2)
                        Await EdgeComplete("銘柄コードで絞り込み", 0, 0)
                        Await Sleep(m_option_sleep)
                    Else
                        Await DispatchByText("a", "現物取引売付＞", 1)
                        Await EdgeComplete("銘柄コードで絞り込み", 0, 0)
                        Await Sleep(m_option_sleep)
                    End If
                End If
            ElseIf InStr(a取引区分, "制度", CompareMethod.Text) > 0 Then
                If a取引区分 = "制度新規" Then
                    ' 信用新規・新規建て
                    loginnu = 5
                    Await DispatchByText("a", "信用取引新規建て＞", 1)
                    Await EdgeComplete("コード/市場", 0, 0)
                    Await Sleep(m_option_sleep)
                ElseIf a取引区分 = "制度返済" Then
                    ' 信用返済
                    loginnu = 6
                    If aOya取引区分 = "制度" Then
                        Await DispatchByText("a", "信用取引返済＞", 2)
                        Await EdgeComplete("銘柄コードで絞り込み", 0, 0)
                        Await Sleep(m_option_sleep)
                    Else
                        Await DispatchByText("a", "信用取引返済＞", 1)
                        Await EdgeComplete("銘柄コードで絞り込み", 0, 0)
                        Await Sleep(m_option_sleep)
                    End If
                End If
            End If

            ' Screens 1 to 5 share the common form filling below, while 6 goes to the separate
            ' repay branch. Codes 3 and 5 must search the code and choose the market first, and
            ' code 4 must pick a held stock from a list.
            If loginnu <> 6 Then
                If loginnu = 3 Then
                    'コード入力
                    nst = Await view2.ExecuteScriptAsync("document.getElementsByName('searchIssueCode')[0].value='" + EscapeJavaScriptString(aCode) + "';")
                    Await Sleep(m_option_sleep)
                    '検索クリック
                    nst = Await view2.ExecuteScriptAsync("e=document.querySelector('input#RS_Search');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await EdgeComplete("コード/市場", 0, 0)
                    Await Sleep(m_option_sleep)

                    'エラーがないか
                    txt = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('div#errorMessageArea').innerText;")
                    ' Any non-empty error text after the search stops the call. The message for an
                    ' unsupported stock is shortened and any other message is passed on inside
                    ' 失敗(...).
                    If txt <> """""" Then
                        If InStr(txt, "ご指定の銘柄は弊社ではお取扱いできません", CompareMethod.Text) > 0 Then
                            mess = "失敗(取扱のない銘柄です)"
                        Else
                            mess = "失敗(" & txt & ")"
                        End If
                        result = -1
                        GoTo Encl
                    End If
                    ' The market is chosen by matching option text with order市場. If no option
                    ' matches, the loop ends with rr one past the count, which the test after the
                    ' loop catches. For example, with 3 options and no match rr is 4; with 0
                    ' options rr is 1 and the call still fails.
                    If order市場 <> "" Then
                        'HTMLから取得
                        txt = Await view2.ExecuteScriptAsync("document.querySelectorAll('select[name=""sizyouC""]>option').length;")
                        Vol終了 = CInt(txt)  '選択肢の数
                        For rr = 1 To Vol終了
                            txt = Await view2.ExecuteScriptAsync("document.querySelector('select[name=""sizyouC""]>option:nth-child(" & rr & ")').innerText;")
                            If order市場 = Replace(txt, """", "") Then
                                txt = Await view2.ExecuteScriptAsync("document.querySelector('select[name=""sizyouC""]>option:nth-child(" & rr & ")').selected=true;")
                                Exit For
                            End If
                        Next
                        If rr > Vol終了 Then
                            mess = "失敗(市場指定エラー)"
                            result = -1
                            GoTo Encl
                        End If
                    End If

                ElseIf loginnu = 4 Then
                    ' The spot-sell screen lists holdings. The code is filtered, the no-data text
                    ' is checked, and then a 売付 link opens the order form.
                    nst = Await view2.ExecuteScriptAsync("document.querySelector('input[name=""issueCode""]').value='" + EscapeJavaScriptString(aCode) + "';")

                    '実行ボタンをクリック
                    nst = Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""実行""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await EdgeComplete(確認文, 0, 0)
                    Await Sleep(m_option_sleep)

                    'HTML取得
                    nst = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;")
                    If InStr(ConvHTML(nst), "表示対象データはございません", CompareMethod.Text) > 0 Then
                        result = -1
                        If a取引区分 = "現物" Then
                            mess = "失敗(保有株式なし)"
                        Else
                            mess = "失敗(保有建玉なし)"
                        End If
                        GoTo Encl
                    End If

                    Await DispatchByText1("a", "売付*", 1)
                    Await EdgeComplete("コード/市場", 0, 0)
                    Await Sleep(m_option_sleep)

                ElseIf loginnu = 5 Then
                    'コード入力
                    nst = Await view2.ExecuteScriptAsync("document.getElementsByName('searchIssueCode')[0].value='" + EscapeJavaScriptString(aCode) + "';")
                    Await Sleep(m_option_sleep)
                    '検索クリック
                    nst = Await view2.ExecuteScriptAsync("e=document.querySelector('input#RS_Search');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await EdgeComplete("コード/市場", 0, 0)
                    Await Sleep(m_option_sleep)

                    'エラーがないか
                    txt = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('div#errorMessageArea').innerText;")
                    If txt <> """""" Then
                        If InStr(txt, "ご指定の銘柄は弊社ではお取扱いできません", CompareMethod.Text) > 0 Then
                            mess = "失敗(取扱のない銘柄です)"
                        Else
                            mess = "失敗(" & txt & ")"
                        End If
                        result = -1
                        GoTo Encl
                    End If
                    If order市場 <> "" Then
                        'HTMLから取得
                        txt = Await view2.ExecuteScriptAsync("document.querySelectorAll('select[name=""sizyouC""]>option').length;")
                        Vol終了 = CInt(txt)  '選択肢の数
                        For rr = 1 To Vol終了
                            txt = Await view2.ExecuteScriptAsync("document.querySelector('select[name=""sizyouC""]>option:nth-child(" & rr & ")').innerText;")
                            If order市場 = Replace(txt, """", "") Then
                                txt = Await view2.ExecuteScriptAsync("document.querySelector('select[name=""sizyouC""]>option:nth-child(" & rr & ")').selected=true;")
                                Exit For
                            End If
                        Next
                        If rr > Vol終了 Then
                            mess = "失敗(市場指定エラー)"
                            result = -1
                            GoTo Encl
                        End If
                    End If

                    ' For a new margin order the sign of aNum picks the first or the second
                    ' baibaiBensaiKubun control.
                    If a取引区分 = "制度新規" Then
                        '売買区分
                        If aNum > 0 Then
                            nst = Await view2.ExecuteScriptAsync("e=document.getElementsByName('baibaiBensaiKubun')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        Else
                            nst = Await view2.ExecuteScriptAsync("e=document.getElementsByName('baibaiBensaiKubun')[1];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        End If
                    End If
                End If

                '数量入力
                If aNum = 0 Then
                    mess = "失敗(数量が指定されていません。)"
                    result = -1
                    GoTo Encl
                End If
                nst = Await view2.ExecuteScriptAsync("document.getElementsByName('orderSuryou')[0].value='" + Trim(Math.Abs(aNum)) + "';")

                ' The price band is read from the DSPH cell. The text before 円 becomes the lower
                ' bound and the text after ～ up to 円 becomes the upper bound, with commas and
                ' quotes removed. If a part is not numeric, the wide default 0 or 999999999 stays.
                ' Only the listed execution types are passed to the adjustment.
                If m_option_指値自動調整 And Not IsDBNull(aValue) And aValue <> 0 Then
                    Dim 下限値 As Double = 0
                    Dim 上限値 As Double = 999999999
                    '指値自動調整
                    txt = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('td#DSPH').innerText;")
                    priceText = Replace(Replace(cutoff(txt, "", "円", 1, 0, 0), "\t", ""), """", "")
                    priceText = Trim(Trimz(priceText))
                    priceText = Replace(priceText, ",", "")
                    priceText = Replace(priceText, """", "")
                    If IsNumeric(priceText) Then
                        下限値 = CDbl(priceText)
                    End If
                    priceText = cutoff(txt, "～", "円", 1, 0, 0)
                    priceText = Trim(Trimz(priceText))
                    priceText = Replace(priceText, ",", "")
                    priceText = Replace(priceText, """", "")
                    If IsNumeric(priceText) Then
                        上限値 = CDbl(priceText)
                    End If

                    Select Case a執行
                        Case "指値", "寄指", "引指", "指成", "不成"
                            指値自動調整(aValue, a執行, aNum, 上限値, 下限値)
                    End Select
                End If

                ' orderPriceKubun index 1 is market order and index 0 is limit with orderPrice.
                ' Indexes 2 and 3 carry value_highlow and a sikkouZyouken option, and are offered
                ' only on the two repay screens (loginnu 1 or 2). Any other combination fails with
                ' 不正な執行.
                If a執行 = "成行" Then
                    nst = Await view2.ExecuteScriptAsync("document.querySelectorAll('input[name=""orderPriceKubun""]')[1].checked = true;")
                ElseIf a執行 = "指値" Then
                    nst = Await view2.ExecuteScriptAsync("document.querySelectorAll('input[name=""orderPriceKubun""]')[0].checked = true;")
                    nst = Await view2.ExecuteScriptAsync("document.querySelector('input[name=""orderPrice""]').value = '" + Trim(Str(aValue)) + "';")
                ElseIf (loginnu = 1 Or loginnu = 2) And (a執行 = "+指値" Or a執行 = "＋指値") Then
                    nst = Await view2.ExecuteScriptAsync("document.querySelectorAll('input[name=""orderPriceKubun""]')[2].checked = true;")
                    nst = Await view2.ExecuteScriptAsync("document.querySelector('input[name=""value_highlow""]').value = '" + Trim(Str(aValue)) + "';")
                    nst = Await view2.ExecuteScriptAsync("document.querySelector('select[name=""sikkouZyouken""]>option:nth-child(2)').selected=true;")
                ElseIf (loginnu = 1 Or loginnu = 2) And (a執行 = "-指値" Or a執行 = "－指値") Then
                    nst = Await view2.ExecuteScriptAsync("document.querySelectorAll('input[name=""orderPriceKubun""]')[3].checked = true;")
                    nst = Await view2.ExecuteScriptAsync("document.querySelector('input[name=""value_highlow""]').value = '" + Trim(Str(aValue)) + "';")
                    nst = Await view2.ExecuteScriptAsync("document.querySelector('select[name=""sikkouZyouken""]>option:nth-child(1)').selected=true;")
                Else
                    result = -1
                    mess = "失敗(不正な執行)"
                    GoTo Encl
                End If

                DebugPrint("ClassTachibanaE::OrderRebzokuT R:004", "Log.txt")

                ' The second password is escaped for the same single-quoted literal reason as the
                ' stock code.
                nst = Await view2.ExecuteScriptAsync("document.getElementsByName('secondPassword')[0].value = '" + EscapeJavaScriptString(m_pin) + "';")

                'HTML取得
                txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")
                ' The skip-confirmation box is clicked only when its label is on the page, since
                ' the control may not exist otherwise.
                If InStr(txt, "確認画面を省略する", CompareMethod.Text) > 0 Then
                    '確認画面を省略する
                    nst = Await view2.ExecuteScriptAsync("document.getElementsByName('skipConfirmation')[0].click();")
                End If

                'swはストップウォッチです。
                StSw = New System.Diagnostics.Stopwatch()
                StSw.Restart()
' Clicking 次へ is retried until the confirmation text appears. A non-empty error area is handed to
' Error_Check1, and the call stops unless that leaves result at 1. Retries end once the elapsed
' time passes m_option_timeout, which is compared with milliseconds.
loop12:
                DebugPrint("ClassTachibanaE::OrderRebzokuT R:004-1", "Log.txt")
                '次へをクリック
                nst = Await view2.ExecuteScriptAsync("document.querySelector('#orderButtonA').click();")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)

                'HTML取得
                txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")

                If InStr(txt, "注文内容をご確認", CompareMethod.Text) <> 0 Then
                    DebugPrint("ClassTachibanaE::OrderRebzokuT R:004-2", "Log.txt")
                    'ループを終了する
                Else
                    '注文入力画面のエラーメッセージを取得
                    errmess = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('#errorMessageArea').innerText;")

                    If errmess <> """""" And errmess <> "null" Then
                        Error_Check1(errmess, result, mess)
                        If result <> 1 Then
                            DebugPrint("ClassTachibanaE::OrderRebzokuT R:004-3", "Log.txt")
                            GoTo Encl
                        End If
                    End If

                    If m_option_timeout < StSw.ElapsedMilliseconds Then
                        DebugPrint("ClassTachibanaE::OrderRebzokuT R:004-4", "Log.txt")
                        mess = "失敗(注文確認エラー)"
                        result = -1
                        GoTo Encl
                    End If

                    GoTo loop12
                End If

                DebugPrint("ClassTachibanaE::OrderRebzokuT R:005", "Log.txt")
                ' Test mode stops on the confirmation screen with a success result, so nothing is
                ' sent.
                If m_option_Testmode Then
                    result = 1
                    mess = "テスト成功"

                Else
                    '注文発注
                    nst = Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""注文発注""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                    Await EdgeComplete(確認文, 0, 0)
                    Await Sleep(m_option_sleep)

                    'HTML取得
                    DebugPrint("ClassTachibanaE::OrderRebzokuT R:006", "Log.txt")
                    txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")

                    ' The exact acceptance text sets result to 1 and falls through to mess = 成功.
                    ' Any other page starts the polling loop below.
                    If InStr(txt, "に受け付けました。親注文が全部成立となった後、発注されます。", CompareMethod.Text) > 0 Then
                        DebugPrint("ClassTachibanaE::OrderRebzokuT R:007", "Log.txt")
                        result = 1
                    Else
                        DebugPrint("ClassTachibanaE::OrderRebzokuT R:009", "Log.txt")
                        'timeoutチェック
                        'swはストップウォッチです。
                        StSw.Restart()
' Each pass reads the page again without clicking 注文発注 a second time. The timeout counts from
' the restart just above.
loop20:
                        Await EdgeComplete(確認文, 0, 0)
                        Await Sleep(m_option_sleep)

                        'HTML取得
                        DebugPrint("ClassTachibanaE::OrderRebzokuT R:009-1", "Log.txt")
                        txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")

                        If InStr(txt, "受付ました", CompareMethod.Text) > 0 Or InStr(txt, "受け付けました", CompareMethod.Text) > 0 Then
                            DebugPrint("ClassTachibanaE::OrderRebzokuT R:009-2", "Log.txt")
                            result = 1
                            mess = "成功"
                            GoTo Encl
                        Else
                            errmess = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('#errorMessageArea').innerText;")

                            If errmess <> """""" And errmess <> "null" Then
                                Error_Check1(errmess, result, mess)
                                If result <> 1 Then
                                    DebugPrint("ClassTachibanaE::OrderRebzokuT R:009-3", "Log.txt")
                                    GoTo Encl
                                End If
                            End If

                            If m_option_timeout < StSw.ElapsedMilliseconds Then
                                DebugPrint("ClassTachibanaE::OrderRebzokuT R:009-4", "Log.txt")
                                mess = "失敗(発注エラー)"
                                result = -1
                                GoTo Encl
                            End If

                            GoTo loop20
                        End If
                    End If
                    '正常
                    mess = "成功"
                    DebugPrint("ClassTachibanaE::OrderRebzokuT R:010", "Log.txt")

                End If

            ElseIf loginnu = 6 Then
                '信用返済
                DebugPrint("ClassTachibanaE::OrderRebzokuT R:020", "Log.txt")
                ' ShikakariPos row k1 (from 1, index 0 unused) holds a table row index in column 1
                ' and the quantity to repay from it in column 2, for at most 100 rows.
                ReDim ShikakariPos(100, 2)
                ' A zero child quantity is rejected here, because this branch never reaches the
                ' quantity check used by the other screens.
                If aNum > 0 Then
                    OrderBaibai = "売建"
                ElseIf aNum < 0 Then
                    OrderBaibai = "買建"
                Else
                    result = -1
                    mess = "失敗(子取引の数量が指定されていません)"
                    GoTo Encl
                End If
                信用区分 = "制度"

                ' k2 is the quantity still to be spread over position rows, and it counts down
                ' toward 0.
                k2 = Math.Abs(aNum)
                nst = Await view2.ExecuteScriptAsync("document.querySelector('input[name=""issueCode""]').value='" + EscapeJavaScriptString(aCode) + "';")

                '実行ボタンをクリック
                nst = Await view2.ExecuteScriptAsync("es=document.querySelectorAll('img[alt=""実行""]');e=es[1].parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Await EdgeCompleteJ("銘柄コードで絞り込み")
                Await Sleep(m_option_sleep)

                'エラーメッセージを取得
                DebugPrint("ClassTachibanaE::OrderRebzokuT R:021", "Log.txt")
                errmess = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.getElementById('errorMessageArea');e.innerText;")

                ' Any error text ends the call, and the no-data message is reported as the child
                ' having no position.
                If errmess <> """""" And errmess <> "null" Then
                    If InStr(errmess, "表示対象データはございません", CompareMethod.Text) > 0 Then
                        mess = "失敗(子取引の建玉なし)"
                    Else
                        mess = "失敗(" & errmess & ")"
                    End If
                    result = -1
                    GoTo Encl
                End If

                DebugPrint("ClassTachibanaE::OrderRebzokuT R:022", "Log.txt")
                lastrow = CInt(Await view2.ExecuteScriptAsync("document.querySelectorAll('tr').length;"))

                txt = Await view2.ExecuteScriptAsync("document.querySelectorAll('tr')[0].innerText;")
                txt = Await view2.ExecuteScriptAsync("document.querySelectorAll('tr')[1].innerText;")

                k1 = 0
                ' Rows with 13 cells are position rows. A match on code, market, direction and
                ' credit type sets loginnu to 1 and a miss sets it to 0. The value holds for the
                ' rows that follow until the next 13-cell row, so only 返済 rows under a matching
                ' position receive quantity.
                For rowindex = 1 To lastrow
                    sizyouCnt = CInt(Await view2.ExecuteScriptAsync("document.querySelectorAll('tr:nth-child(" & rowindex & ") td').length;"))

                    txt = Await view2.ExecuteScriptAsync("document.querySelectorAll('tr')[" & rowindex - 1 & "].innerText;")

                    If sizyouCnt = 13 Then
                        If txt Like "*" & aCode & "*" & order市場 & "*" & OrderBaibai & "*" & 信用区分 & "*" Then
                            '建て玉
                            kabusu = Me.GetKabusu(txt)

                            ' A matching position smaller than the child quantity fails at once.
                            ' So for any matching position, kabusu is at least |aNum|.
                            If kabusu < Math.Abs(aNum) Then
                                result = -1
                                mess = "失敗(子取引の建て玉不足)"
                                GoTo Encl
                            End If

                            loginnu = 1
                        Else
                            loginnu = 0
                        End If
                    End If

                    If loginnu = 1 And InStr(txt, "返済", CompareMethod.Text) > 0 Then
                        k1 = k1 + 1
                        ShikakariPos(k1, 1) = rowindex

                        ' Each 返済 row takes as much of k2 as kabusu allows. For example, with aNum
                        ' 300 and kabusu 500, the first row gets 300, k2 becomes 0 and the scan
                        ' stops.
                        If k2 >= kabusu Then
                            ShikakariPos(k1, 2) = kabusu
                            k2 = k2 - kabusu
                        Else
                            ShikakariPos(k1, 2) = k2
                            k2 = 0
                        End If

                        If k2 = 0 Then
                            Exit For
                        End If
                    End If
                Next

                DebugPrint("ClassTachibanaE::OrderRebzokuT R:023", "Log.txt")
                ' No allocated row, or quantity left over after the scan, both mean there is not
                ' enough position to repay.
                If k1 = 0 Then
                    result = -1
                    mess = "失敗(子取引の建て玉不足)"
                    GoTo Encl
                End If
                If k2 > 0 Then
                    result = -1
                    mess = "失敗(子取引の建て玉不足)"
                    GoTo Encl
                End If

                DebugPrint("ClassTachibanaE::OrderRebzokuT R:024", "Log.txt")
                ' Each allocated row is ordered in turn. A failure on any row jumps to Encl, so
                ' the rows before it may already have been placed.
                lastkk = k1
                For k1 = 1 To lastkk

                    DebugPrint("ClassTachibanaE::OrderRebzokuT R:0254", "Log.txt")
                    rowindex = ShikakariPos(k1, 1)
                    kousin = ShikakariPos(k1, 2)

                    ' This script leaves the row's first link in the page-global variable e. The
                    ' click script on the next line uses that e without looking it up, so the two
                    ' calls must run in this order.
                    txt = Await view2.ExecuteScriptAsync("tr=document.getElementsByTagName('tr')[" & rowindex - 1 & "];e=tr.getElementsByTagName('a')[0];e.innerText;")

                    nst = Await view2.ExecuteScriptAsync("tr=document.getElementsByTagName('tr')[" & rowindex - 1 & "];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                    Await EdgeComplete("コード/市場", 0, 0)

                    Await Sleep(m_option_sleep)

                    nst = Await view2.ExecuteScriptAsync("document.getElementsByName('orderSuryou')[0].value='" & Trim(Str(Math.Abs(kousin))) & "';")

                    '執行条件
                    Select Case a執行
                        Case "成行"
                            nst = Await view2.ExecuteScriptAsync("document.querySelectorAll('input[name=""orderPriceKubun""]')[1].checked = true;")
                        Case "指値"
                            nst = Await view2.ExecuteScriptAsync("document.querySelectorAll('input[name=""orderPriceKubun""]')[0].checked = true;")
                            nst = Await view2.ExecuteScriptAsync("document.querySelector('input[name=""orderPrice""]').value = '" + Trim(Str(aValue)) + "';")
                        Case Else
                            result = -1
                            mess = "失敗(不正な執行)"
                            GoTo Encl
                    End Select

                    nst = Await view2.ExecuteScriptAsync("document.getElementsByName('secondPassword')[0].value = '" + EscapeJavaScriptString(m_pin) + "';")

                    '確認を省略する場合にクリック
                    'HTML取得
                    txt = Await view2.CoreWebView2.ExecuteScriptAsync("e=document.querySelector('body');e.innerText;")
                    If InStr(txt, "確認画面を省略する", CompareMethod.Text) > 0 Then
                        nst = Await view2.ExecuteScriptAsync("document.getElementsByName('skipConfirmation')[0].click();")
                    End If

                    '次へをクリック
                    nst = Await view2.ExecuteScriptAsync("document.querySelector('#orderButtonA').click();")

                    Await EdgeComplete(確認文, 0, 0)
                    Await Sleep(m_option_sleep)

                    DebugPrint("ClassTachibanaE::OrderRebzokuT R:026", "Log.txt")
                    errmess = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.getElementById('errorMessageArea');e.innerText;")
                    ' Errors after 次へ go through Error_Check1 and errors after 注文発注 go through
                    ' Error_Check2. Either one can end the loop, and result is set to 1 again for
                    ' each row that succeeds.
                    If errmess <> """""" And errmess <> "null" Then
                        Error_Check1(errmess, result, mess)
                        If result <> 1 Then
                            GoTo Encl
                        End If
                    End If

                    DebugPrint("ClassTachibanaE::OrderRebzokuT R:027", "Log.txt")
                    If m_option_Testmode Then
                        result = 1
                        mess = "テスト成功"
                    Else
                        '注文発注
                        nst = Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""注文発注""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        Await EdgeComplete(確認文, 0, 0)
                        Await Sleep(m_option_sleep)

                        'エラー応答
                        DebugPrint("ClassTachibanaE::OrderRebzokuT R:028", "Log.txt")
                        errmess = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.getElementById('errorMessageArea');e.innerText;")
                        If errmess <> """""" And errmess <> "null" Then
                            Error_Check2(errmess, result, mess)
                            If result <> 1 Then
                                GoTo Encl
                            End If
                        End If

                        result = 1
                        mess = "成功"
                    End If

                Next
            End If

        Catch ex As Exception
            ' On an exception ReturnCd is set to 8 and mess takes HandleOrderException's text.
            ' FinishSW is set here because Exit Function skips the Encl label.
            DebugPrint("ClassTachibanaE::OrderRebzokuT R:098", "Log.txt")
            ReturnCd = 8
            mess = HandleOrderException("OrderRenzokuT", "連続注文処理", ex, True, True)

            FinishSW = 1
            Exit Function
        End Try

' Every GoTo target ends here, and FinishSW is set to 1 whatever the result.
Encl:
        DebugPrint("ClassTachibanaE::OrderRebzokuT R:099", "Log.txt")
        FinishSW = 1

    End Function


End Class
