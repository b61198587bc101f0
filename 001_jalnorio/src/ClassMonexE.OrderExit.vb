' Closes an existing holding by scripting the broker's order pages inside a WebView2 browser. It
' logs in or returns to the member page, searches the brand code, and opens either the cash sell
' screen or the margin repayment list. It then fills the order form, passes the confirmation page,
' types the PIN on the on-screen keyboard when asked, and submits. Each step runs injected
' JavaScript, waits on the page through EdgeComplete, then reads the shared ReturnCd to decide
' whether to continue, repeat the search or jump to SKIP. The outcome goes out through the shared
' fields result and mess, and FinishSW is set to 1 on every exit. Option Compare Text makes = and
' Like comparisons here, such as Kubun = "現物" and the patterns over page HTML, ignore letter case.
Option Compare Text

Imports System.Web.UI
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq


Partial Public Class ClassMonexE

    Inherits ClassBase
    Implements IClassMonexE


    ''' <summary>
    ''' For margin positions the sign of HandleCnt chooses the side: negative closes 買建 rows,
    ''' positive closes 売建 rows, and the absolute value is the quantity typed in. result ends as 1
    ''' for success or test success and -1 for a rejected order. It ends as -2 for a login failure,
    ''' timeout, cancellation or a condition that stops the run, and 0 when the final page shows an
    ''' error reported by Check_ErrorDisplay. Callers read result and mess.
    ''' </summary>
    Public Overloads Async Function OrderExitT(ByVal BrandCode As String,
    ByVal 市場 As String,
    ByVal HandleCnt As Integer,
    ByVal OrderType1 As String,
    ByVal OrderPrice1 As Double,
    ByVal Kubun As String,
    ByVal 口座種類 As String,
    ByVal GyakuSasiPrice As Double,
    ByVal Hindoukbn As String,
    ByVal GyakuSasiTriger As String,
    ByVal GyakuPrice As Double,
    ByVal 決済単位 As String,
    ByVal 決済条件1 As String,
    ByVal OrderPrice2 As Double,
    ByVal HindouZyouken As String,
    ByVal 決済条件2 As Double,
    ByVal OrderType2 As String,
    ByVal 決済条件2OrderPrice As Double,
    ByVal JyouKen As String,
    ByVal SORFlag As Boolean
    ) As Task

        Dim 発注済売り建玉(1000, 20) As String
        Dim 発注済買い建玉(1000, 20) As String
        ' Like pattern built for each margin row from Kubun and ichiba2; it stays empty when Kubun
        ' is none of 制度, 無期限 or 1日.
        Dim st As String = ""

        DebugPrint(
            "ClassMonexE::OrderExitT R:000", "Log.txt")

        ' When AssignForm returns False, InitializeAsync is skipped, but the order flow still
        ' continues against whatever view2 already holds.
        If Not AssignForm(
        "マネックス", ClassMonexE.m_userid, ClassMonexE.m_pass, ClassMonexE.m_meigi, Me) Then
            GoTo SKIP_OBJECT
        End If

        Await InitializeAsync()

SKIP_OBJECT:
        ' result starts at 1 and mess empty; later steps overwrite them only when they reach a
        ' decision, so a path that never assigns them keeps these values.
        result = 1
        mess = ""

        市場 = ConvMarketCode_monex(市場)

        ' Order type and trade class are normalized before any comparison. 決済条件1, HindouZyouken
        ' and OrderType2 are converted only when given, so an empty value stays empty and later
        ' means that part is not used.
        Kubun = Conv取引区分(Kubun)
        OrderType1 = Conv執行条件(OrderType1, True)
        If 決済条件1 <> "" Then
            決済条件1 = Conv執行条件(決済条件1, True)
        End If
        If HindouZyouken <> "" Then
            HindouZyouken = Conv執行条件(HindouZyouken, True)
        End If
        If OrderType2 <> "" Then
            OrderType2 = Conv執行条件(OrderType2, True)
        End If
        If IsNothing(OrderPrice1) Or IsDBNull(OrderPrice1) Then
            OrderPrice1 = 0
        End If
        ' ichiba is the suffix expected after the code in the symbol link on the search-result
        ' list, and ichiba2 is the market name matched inside a margin row. Example: 市場 "n" gives
        ' links ending JP:<code>-NG and rows containing 名証. For SOR, ichiba stays empty, so the
        ' link pattern accepts any suffix. For an empty 市場, ichiba2 is also empty, so the 1日 row
        ' pattern becomes ** and matches every row.
        Dim ichiba As String
        ichiba = ""
        Dim ichiba2 As String
        ichiba2 = ""
        If 市場 = "t" Then
            ichiba2 = "東証"
            ichiba = "TS"
        ElseIf 市場 = "o" Then
            ichiba2 = "大証"
            ichiba = "TS"
        ElseIf 市場 = "n" Then
            ichiba2 = "名証"
            ichiba = "NG"
        ElseIf 市場 = "f" Then
            ichiba2 = "福証"
            ichiba = "FK"
        ElseIf 市場 = "s" Then
            ichiba2 = "札証"
            ichiba = "SP"
        ElseIf 市場 = "q" Then
            ichiba2 = "ＪＱ"
            ichiba = "TS"
        ElseIf 市場 = "JNX" Then
            ichiba2 = "JNX"
            ichiba = "TS"
        ElseIf UCase(市場) = "SOR" Then
            ichiba2 = "SOR"
        ElseIf 市場 = "" Then
            ichiba2 = ""
        Else
            ' Any other market code fails here before the browser is touched; the jump lands
            ' outside the Try, where only the trace and FinishSW follow.
            result = -1
            Excelを手前に設定()
            mess = "失敗(取引市場が不正です)"
            GoTo SKIP
        End If
        If IsNothing(OrderPrice1) Then
            OrderPrice1 = 0
        End If

        ' Every exception raised inside this block lands in the Catch below, including failed
        ' script calls, CInt on page text and the PIN key lookup.
        Try
            ' A hidden form is taken as not logged in, so LoginT runs; ReturnCd 8, 9 or -1 from it
            ' stops the order with -2.
            If Form.Visible = False Then
                DebugPrint(
                    "ClassMonexE::OrderExitT R:001", "Log.txt")
                Await LoginT()
                If ReturnCd = 8 Then
                    result = -2
                    GoTo SKIP
                ElseIf ReturnCd = 9 Or ReturnCd = -1 Then
                    result = -2
                    GoTo SKIP
                End If

                Await Sleep(m_option_sleep)

            Else
                DebugPrint(
                    "ClassMonexE::OrderExitT R:002", "Log.txt")
                ' With the form shown and the view already on the broker's domain, the session is
                ' reused by following the MY PAGE link; failing that link gives -2. Any other page
                ' gets a full login.
                If InStr(view2.CoreWebView2.Source, "monex.co.jp/", CompareMethod.Text) > 0 Then
                    If Await DispatchByTextA("a", "MY PAGE", "最終ログイン", m_option_sleep, 1) = False Then
                        mess = "失敗（MY PAGE移動失敗）"
                        result = -2
                        GoTo SKIP
                    End If
                Else
                    Await LoginT()
                    If ReturnCd = 8 Then
                        result = -2
                        GoTo SKIP
                    ElseIf ReturnCd = 9 Or ReturnCd = -1 Then
                        result = -2
                        GoTo SKIP
                    End If

                    Await Sleep(m_option_sleep)
                End If
            End If

' Retry restarts the search from the first product navigation link. The brand code is typed into
' the dscr field, and the image search button is pressed. EdgeCompleteS is given both the
' summary-page text and the result-list text.
Retry:
            Await view2.ExecuteScriptAsync("document.querySelector('#product_nav ul li:first-child a').click();")
            Await EdgeComplete("", 0, 0)

            Await view2.ExecuteScriptAsync("document.querySelector('input[name=""dscr""]').value='" & BrandCode & "';")
            Await view2.ExecuteScriptAsync("document.querySelector('input[type=""image""][value=""株価照会・銘柄検索""]').click();")
            Await EdgeCompleteS("個別銘柄 (サマリー)", "検索結果：", 0)

            If ReturnCd = 2 Then
                Await DispatchByHTML("a", "*/symbol/overview?symbol=JP:" & BrandCode & "-" & ichiba & "*", 1)

                Await EdgeComplete("個別銘柄 (サマリー)", 0, 0)
                System.Threading.Thread.Sleep(m_option_sleep)
            End If

            ' ReturnCd 8 is handled as a page that did not lead to the summary. A body still
            ' showing の検索結果 sends control back to Retry, and repeats for as long as that text
            ' keeps appearing. Otherwise a not-found text, an error from Check_ErrorDisplay, or a
            ' generic brand error sets mess, and the order ends with -1.
            If ReturnCd = 8 Then
                html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;"))
                If InStr(html, "の検索結果", CompareMethod.Text) > 0 Then
                    GoTo Retry
                End If
                If InStr(html, "一致する銘柄が見つかりませんでした", CompareMethod.Text) > 0 Then
                    mess = "失敗（該当銘柄なし）"
                Else
                    Await Check_ErrorDisplay()
                    If errmess <> "" Then
                        DebugPrint(
                      "ClassMonexE::OrderExit R:003", "Log.txt")
                        mess = "失敗(" & errmess & ")"
                    Else
                        mess = "失敗（銘柄指定エラー）"
                    End If
                End If
                result = -1
                GoTo SKIP

            ElseIf ReturnCd = 9 Then
                mess = "Timeout(銘柄指定）"
                result = -2
                GoTo SKIP
            End If
            System.Threading.Thread.Sleep(m_option_sleep)

            Dim retcount As Integer
            Dim i As Integer
            Dim retcount1 As Integer

            ' Cash and odd-lot holdings are sold from the holdings list; every other Kubun value
            ' takes the margin repayment path.
            If Kubun = "現物" Or Kubun = "単元未満株" Then

                DebugPrint(
                    "ClassMonexE::OrderExitT R:004", "Log.txt")

                ' Follows the 現物売 link from the summary to the holdings list. ReturnCd 8 there
                ' shows a possible-maintenance message box and stops with -2, as does a timeout
                ' without the box.
                Await EdgeComplete(">現物売<", 0, 0)

                Await DispatchByText("a", "現物売", 1)
                Await EdgeComplete("保有銘柄一覧", 0, 0)

                System.Threading.Thread.Sleep(m_option_sleep)

                If ReturnCd = 8 Then
                    result = -2
                    mess = "失敗(保有銘柄一覧画面表示)"
                    DebugMsgBox("保有銘柄一覧画面に移動できません。メンテナンス時間の可能性があります。処理を中断します。", 16 + 0 + 262144, "")
                    GoTo SKIP
                ElseIf ReturnCd = 9 Then
                    mess = "timeout(保有銘柄一覧画面表示)"
                    result = -2
                    GoTo SKIP
                End If

                ' Scans every anchor on the holdings list, one script call each, for the first 売却
                ' link whose href fits the class. 現物 needs StkSellOrder and 単元未満株 needs
                ' StkHakabuOrder. i counts from 1, while the DOM index is i - 1.
                retcount = CInt(Await view2.ExecuteScriptAsync("document.querySelectorAll('a').length;"))
                i = 1
                Do While i <= retcount
                    html = ConvHTML(Await view2.ExecuteScriptAsync("document.getElementsByTagName('a')[" & Trim(i - 1) & "].outerHTML;"))

                    ' And binds tighter than Or, so this reads as (現物 and 売却 and StkSellOrder) or
                    ' (単元未満株 and 売却 and StkHakabuOrder); the first anchor that fits wins.
                    If Kubun = "現物" And html Like "*>売却<*" And html Like "*/StkSellOrder?*" Or Kubun = "単元未満株" And html Like "*>売却<*" And html Like "*/StkHakabuOrder?*" Then
                        GoTo SKIP7
                    End If


                    i = i + 1
                Loop


SKIP7:
                ' A loop that ends without a match leaves i at retcount + 1, which this test turns
                ' into a not-found failure. The match is clicked by dispatching a synthetic
                ' MouseEvent, and EdgeComplete is then given tyukakuButton, the name of the form
                ' button pressed later.
                If i <= retcount Then
                    Await view2.ExecuteScriptAsync("e=document.getElementsByTagName('a')[" & Trim(i - 1) & "];" &
                        "var evt = document.createEvent('MouseEvents');" & "evt.initEvent('click', false, true);" & "e.dispatchEvent(evt);")

                    Await EdgeComplete("tyukakuButton", 0, 0)


                    System.Threading.Thread.Sleep(m_option_sleep)

                Else
                    mess = "失敗(該当銘柄なし)"
                    result = -1
                    GoTo SKIP

                End If

            Else

                DebugPrint("ClassMonexE::OrderExit R:005", "Log.txt")

                ' Follows the 信用返済 link to the position list and waits for its filter button text.
                ' ReturnCd 8 or 9 on that page stops with -2, in the same way as the cash path.
                Await EdgeComplete(">信用返済<", 0, 0)

                Await DispatchByText("a", "信用返済", 1)
                Await EdgeComplete("この条件で表示する", 0, 0)

                System.Threading.Thread.Sleep(m_option_sleep)
                If ReturnCd = 8 Then
                    result = -2
                    mess = "失敗(建玉一覧画面表示)"
                    DebugMsgBox("建玉一覧画面に移動できません。メンテナンス時間の可能性があります。処理を中断します。", 16 + 0 + 262144, "")
                    GoTo SKIP
                ElseIf ReturnCd = 9 Then
                    mess = "timeout(建玉一覧画面表示)"
                    result = -2
                    GoTo SKIP
                End If

                ' The methodKbn select is set from Kubun: 制度 gets '1', 無期限 '2' and 1日 '3'. Any
                ' other value leaves the select as the page loaded it.
                If Kubun = "制度" Then
                    Await view2.ExecuteScriptAsync("document.querySelector('select#methodKbn').value='1';")
                ElseIf Kubun = "無期限" Then
                    Await view2.ExecuteScriptAsync("document.querySelector('select#methodKbn').value='2';")
                ElseIf Kubun = "1日" Then
                    Await view2.ExecuteScriptAsync("document.querySelector('select#methodKbn').value='3';")
                End If

                System.Threading.Thread.Sleep(m_option_sleep)

                ' The row count includes the header row, so fewer than 2 rows means there is no
                ' position to close.
                retcount = CInt(Await view2.ExecuteScriptAsync("document.querySelectorAll('table.table-cmn_01.s-mb-10 tr').length;"))

                If retcount < 2 Then
                    mess = "失敗(該当銘柄なし)"
                    result = -1
                    GoTo SKIP
                Else
                    retcount1 = retcount
                End If

                i = 2

                Do While i <= retcount1
                    html = ConvHTML(Await view2.ExecuteScriptAsync("document.querySelector('table.table-cmn_01.s-mb-10 tr:nth-child(" & i & ")').outerHTML;"))

                    ' Scanning starts at nth-child(2) to pass the header. A row needs a 返済 link
                    ' and the side the sign asks for: HandleCnt < 0 takes 買建, and HandleCnt > 0
                    ' takes 売建. HandleCnt = 0 matches no row and ends in the not-found failure.
                    If HandleCnt < 0 And html Like "*>返済・*" And html Like "*買建*" Or HandleCnt > 0 And html Like "*>返済・*" And html Like "*売建*" Then

                        Dim r As Integer
                        Try
                            Dim temp() As String
                            ' Column 4 holds two numbers on separate lines. The script result is a
                            ' JSON string, so the newline arrives as the two characters backslash
                            ' and n, which is what Split uses after the quotes are removed.
                            ' Example: "500\n200" gives r = 300, so HandleCnt -400 skips this row
                            ' because 400 > 300.
                            temp = Split(Replace(Await view2.ExecuteScriptAsync("document.querySelector('#srchForm > div.side-floating-navi-wrap > table > tbody > tr:nth-child(" & i & ") > td:nth-child(4)').innerText"), """", ""), "\n")

                            r = CInt(temp(0)) - CInt(temp(1))

                        Catch ex As Exception
                            ' If column 4 does not yield two integers, r is set so large that the
                            ' quantity test does not reject the row.
                            r = 9999999
                        End Try
                        If Math.Abs(HandleCnt) > r Then
                            GoTo SKIP3
                        End If
                        ' The pattern ties the row to the margin class and the market. Example: 制度
                        ' with 東証 gives *（半年）*東証*, and 無期限 with an empty ichiba2 gives *一般**. A
                        ' row failing it is skipped.
                        If Kubun = "制度" Then
                            st = "*（半年）*" & ichiba2 & "*"
                        ElseIf Kubun = "無期限" Then
                            st = "*一般*" & ichiba2 & "*"
                        ElseIf Kubun = "1日" Then
                            st = "*" & ichiba2 & "*"
                        End If

                        If html Like st = False Then
                            GoTo SKIP3
                        End If

                        '建玉照会検索＆一覧をクリックしてページ遷移する
                        Await view2.ExecuteScriptAsync("document.querySelector('#srchForm > div.side-floating-navi-wrap > table > tbody > tr:nth-child(" & i & ") > td:nth-child(10) > a > span').click();")

                        ' The click on the row's column 10 link opens that position's order form.
                        ' The jump to SKIP4 keeps i on the chosen row, so the test below passes.
                        Await EdgeComplete("", 0, 0)

                        System.Threading.Thread.Sleep(m_option_sleep)

                        GoTo SKIP4
                    End If
SKIP3:
                    i = i + 1
                Loop
SKIP4:


                ' i past the row count means no row passed all of the side, quantity and
                ' class/market tests; the message lists those causes together.
                If i > retcount Then

                    mess = "失敗(該当銘柄なし/既に発注済/株数過大)"
                    result = -1
                    GoTo SKIP
                End If
            End If


            ' Odd-lot sales fill only the quantity and jump to SKIP5, skipping order type, price,
            ' validity and child-order sections. When the quantity field's HTML contains disable,
            ' allSale is clicked first; |HandleCnt| is then written either way.
            If Kubun = "単元未満株" Then
                DebugPrint(
                    "ClassMonexE::OrderExitT R:0051", "Log.txt")
                html = Await view2.ExecuteScriptAsync("document.getElementsByName('orderNominal')[0].outerHTML")

                If InStr(html, "disable", CompareMethod.Text) > 0 Then
                    Await view2.ExecuteScriptAsync("e=document.getElementsByName('allSale')[0];e.click();")

                    System.Threading.Thread.Sleep(m_option_sleep)
                End If

                Await view2.ExecuteScriptAsync("document.getElementsByName('orderNominal')[0].value='" & Math.Abs(HandleCnt) & "';")

                GoTo SKIP5

            Else
                DebugPrint(
                   "ClassMonexE::OrderExitT R:0052", "Log.txt")
                ' The entry form is chosen by whether a child order is wanted. 条件付注文 is used when
                ' 決済条件1 is empty, and リバース注文 when it is set. The child* fields further down are
                ' filled only in the second case.
                If 決済条件1 = "" Then
                    Await DispatchByText("a", "条件付注文", 1)
                    Await EdgeComplete("", 0, 0)
                    Await Sleep(m_option_sleep)
                Else
                    DebugPrint(
                     "ClassMonexE::OrderExitT R:006", "Log.txt")
                    'リバースと条件付注文をわける
                    Await DispatchByText("a", "リバース注文", 1)
                    Await EdgeComplete("", 0, 0)

                    Await Sleep(m_option_sleep)
                End If
            End If

            ' With automatic limit adjustment on, the price-range text is read from
            ' lowLmtPrcValueString. Assigning it to e makes the script's value that innerText,
            ' which returns as a quoted JSON string. Commas and quotes are removed, so
            ' "1,000円～1,400円" becomes 1000円～1400円 before cutoff cuts out the lower and upper
            ' bounds.
            If m_option_指値自動調整 = True Then
                txt = Await view2.ExecuteScriptAsync("e=document.querySelector('span#lowLmtPrcValueString').innerText;")

                txt = Trimt(Trimz(txt))
                txt = Replace(txt, ",", "")
                txt = Replace(txt, """", "")

                Dim 下限 As Double
                Dim 上限 As Double
                下限 = CDbl(cutoff(txt, "", "円", 1, 0, 0))
                上限 = CDbl(cutoff(txt, "～", "円", 1, 0, 0))

                DebugPrint(
                    "ClassMonexE::OrderExitT   R:D004", "Log.txt")

                ' Only priced order types are adjusted. Plain limit variants go through 指値自動調整.
                ' The stop order and the W orders use their own routines, and only when the
                ' trigger is the stock price, meaning Hindoukbn empty or 株価.
                Select Case OrderType1
                    Case "指値", "寄指", "引指", "指成", "不成", "ＩＯＣ指"
                        指値自動調整(OrderPrice1,
                            OrderType1, HandleCnt, 上限, 下限)

                    Case "逆指"
                        If Hindoukbn = "" Or Hindoukbn = "株価" Then
                            逆指値自動調整(GyakuPrice, GyakuSasiPrice,
                                OrderType1, HandleCnt,
                                上限, 下限)
                        End If

                    Case "Ｗ指値", "Ｗ指値指値", "Ｗ不成指値", "Ｗ指値不成", "Ｗ指値成行", "Ｗ不成成行"
                        If Hindoukbn = "" Or Hindoukbn = "株価" Then
                            OCO自動調整(OrderPrice1, GyakuPrice, GyakuSasiPrice,
                                OrderType1, HandleCnt,
                                上限, 下限)
                        End If

                End Select

            End If

            ' A click toggles the SOR checkbox, so SORFlag False flips its loaded state and True
            ' leaves it as the page loaded it.
            If SORFlag = False Then
                Await view2.ExecuteScriptAsync("document.querySelector('input#sorcheck1').click();")
            End If

            DebugPrint(
                    "ClassMonexE::OrderExitT R:007", "Log.txt")
            ' Cash orders take the quantity in orderNominal and margin orders in lumpNominal.
            ' Odd-lot orders never get here because of the SKIP5 jump.
            If Kubun = "現物" Then
                Await view2.ExecuteScriptAsync("document.getElementsByName('orderNominal')[0].value='" & Math.Abs(HandleCnt) & "';")
            Else
                Await view2.ExecuteScriptAsync("document.getElementsByName('lumpNominal')[0].value='" & Math.Abs(HandleCnt) & "';")
            End If

            ' The nariSasiKbn radio index follows the Case blocks. Index 0 is used by the 成行
            ' types, 1 by the limit types, 2 by 逆指 and 3 by the W types. The 寄, 引, ＩＯＣ, 指成 and 不成
            ' variants add one of the cnd checkboxes on top.
            Select Case OrderType1
                Case "成行"
                    DebugPrint(
                        "ClassMonexE::OrderExitT R:008", "Log.txt")

                    Await view2.ExecuteScriptAsync("document.getElementsByName('nariSasiKbn')[0].click();")

                Case "指値"
                    DebugPrint(
                        "ClassMonexE::OrderExitT R:009", "Log.txt")
                    Await view2.ExecuteScriptAsync("document.getElementsByName('nariSasiKbn')[1].click();")
                    Await view2.ExecuteScriptAsync("document.getElementsByName('orderPrc')[0].value='" & OrderPrice1 & "';")


                Case "寄成"
                    DebugPrint(
                        "ClassMonexE::OrderExitT R:010", "Log.txt")
                    Await view2.ExecuteScriptAsync("document.getElementsByName('nariSasiKbn')[0].click();")

                    Await view2.ExecuteScriptAsync("document.getElementsByName('cnd11')[0].click();")


                ' 引成 sets validDt to '2' here, and the validity block below sets it to 2 again for
                ' both 引成 and 引指.
                Case "引成"
                    DebugPrint(
                        "ClassMonexE::OrderExitT R:011", "Log.txt")
                    Await view2.ExecuteScriptAsync("document.getElementsByName('nariSasiKbn')[0].click();")
                    Await view2.ExecuteScriptAsync("ee=document.getElementsByName('cnd12')[0].click();")
                    Await view2.ExecuteScriptAsync("document.getElementsByName('validDt')[0].value='2';")

                Case "ＩＯＣ成"
                    DebugPrint(
                        "ClassMonexE::OrderExitT R:011-1", "Log.txt")
                    Await view2.ExecuteScriptAsync("document.getElementsByName('nariSasiKbn')[0].click();")
                    Await view2.ExecuteScriptAsync("document.getElementsByName('cnd17')[0].click();")

                Case "寄指"
                    DebugPrint(
                        "ClassMonexE::OrderExitT R:012", "Log.txt")
                    Await view2.ExecuteScriptAsync("document.getElementsByName('nariSasiKbn')[1].click();")

                    Await view2.ExecuteScriptAsync("document.getElementsByName('orderPrc')[0].value='" & OrderPrice1 & "';")

                    Await view2.ExecuteScriptAsync("document.getElementsByName('cnd13')[0].click();")

                Case "引指"
                    DebugPrint(
                        "ClassMonexE::OrderExitT R:013", "Log.txt")
                    Await view2.ExecuteScriptAsync("document.getElementsByName('nariSasiKbn')[1].click();")

                    Await view2.ExecuteScriptAsync("document.getElementsByName('orderPrc')[0].value='" & OrderPrice1 & "';")

                    Await view2.ExecuteScriptAsync("document.getElementsByName('cnd14')[0].click();")
                    Await view2.ExecuteScriptAsync("document.getElementsByName('validDt')[0].value='2';")


                Case "指成", "不成"
                    DebugPrint(
                        "ClassMonexE::OrderExitT R:014", "Log.txt")
                    Await view2.ExecuteScriptAsync("document.getElementsByName('nariSasiKbn')[1].click();")

                    Await view2.ExecuteScriptAsync("document.getElementsByName('orderPrc')[0].value='" & OrderPrice1 & "';")
                    Await view2.ExecuteScriptAsync("document.getElementsByName('cnd15')[0].click();")

                Case "ＩＯＣ指"
                    DebugPrint(
                        "ClassMonexE::OrderExitT R:015", "Log.txt")
                    Await view2.ExecuteScriptAsync("document.getElementsByName('nariSasiKbn')[1].click();")

                    Await view2.ExecuteScriptAsync("document.getElementsByName('orderPrc')[0].value='" & OrderPrice1 & "';")

                    Await view2.ExecuteScriptAsync("document.getElementsByName('cnd16')[0].click();")

                ' trgKabKbn index 1 is chosen for 日経平均, otherwise index 0. With no
                ' GyakuSasiTriger, the trigger price goes to gykTrgKakaku1. With a trigger given,
                ' gykTrgKbn2 gets '2' for 始値 or '3' for 前日比, and the sign of GyakuPrice sets
                ' gykTrgKbn3. Example: GyakuPrice -30 sets '2' and types 30, while 0 leaves
                ' gykTrgKbn3 untouched.
                Case "逆指"
                    DebugPrint(
                        "ClassMonexE::OrderExitT R:016", "Log.txt")
                    Await view2.ExecuteScriptAsync("document.getElementsByName('nariSasiKbn')[2].click();")
                    If Hindoukbn = "日経平均" Then
                        Await view2.ExecuteScriptAsync("document.getElementsByName('trgKabKbn')[1].click();")
                    Else
                        Await view2.ExecuteScriptAsync("document.getElementsByName('trgKabKbn')[0].click();")
                    End If

                    If GyakuSasiTriger = "" Then
                        Await view2.ExecuteScriptAsync("document.getElementsByName('trgKbn1')[0].click();")

                        Await view2.ExecuteScriptAsync("document.getElementsByName('gykTrgKakaku1')[0].value='" & Math.Abs(GyakuPrice) & "';")

                    Else
                        Await view2.ExecuteScriptAsync("document.getElementsByName('trgKbn1')[1].click();")
                        If GyakuSasiTriger = "始値" Then
                            Await view2.ExecuteScriptAsync("document.getElementsByName('gykTrgKbn2')[0].value='2';")
                        ElseIf GyakuSasiTriger = "前日比" Then
                            Await view2.ExecuteScriptAsync("document.getElementsByName('gykTrgKbn2')[0].value='3';")
                        End If

                        If GyakuPrice > 0 Then
                            Await view2.ExecuteScriptAsync("document.getElementsByName('gykTrgKbn3')[0].value='1';")

                        ElseIf GyakuPrice < 0 Then
                            Await view2.ExecuteScriptAsync("document.getElementsByName('gykTrgKbn3')[0].value='2';")

                        End If
                        Await view2.ExecuteScriptAsync("document.getElementsByName('gykTrgKakaku2')[0].value='" & Math.Abs(GyakuPrice) & "';")
                    End If

                    ' A positive GyakuSasiPrice makes the triggered order a limit at that price;
                    ' zero or a negative value selects index 0 with no price.
                    If GyakuSasiPrice > 0 Then
                        Await view2.ExecuteScriptAsync("document.getElementsByName('gykTrgNariSasiKbn')[1].click();")
                        Await view2.ExecuteScriptAsync("document.getElementsByName('gykKakaku')[0].value='" & Math.Abs(GyakuSasiPrice) & "';")

                    Else
                        Await view2.ExecuteScriptAsync("document.getElementsByName('gykTrgNariSasiKbn')[0].click();")

                    End If

                ' The W form reuses the stop form's radio groups at later indices: trgKabKbn 2 and
                ' 3 and trgKbn1 2 and 3, with wyk* field names. OrderPrice1 is its limit price,
                ' and a type containing 不成 also ticks cnd18.
                Case "Ｗ指値", "Ｗ指値指値", "Ｗ不成指値", "Ｗ指値不成", "Ｗ指値成行", "Ｗ不成成行"
                    DebugPrint(
                        "ClassMonexE::OrderExitT R:017", "Log.txt")
                    Await view2.ExecuteScriptAsync("document.getElementsByName('nariSasiKbn')[3].click();")

                    Await view2.ExecuteScriptAsync("document.getElementsByName('wykKakaku')[0].value='" & OrderPrice1 & "';")

                    If InStr(OrderType1, "不成") > 0 Then
                        Await view2.ExecuteScriptAsync("document.getElementsByName('cnd18')[0].click();")
                    End If

                    If Hindoukbn = "日経平均" Then
                        Await view2.ExecuteScriptAsync("document.getElementsByName('trgKabKbn')[3].click();")
                    Else
                        Await view2.ExecuteScriptAsync("document.getElementsByName('trgKabKbn')[2].click();")
                    End If

                    If GyakuSasiTriger = "" Then
                        Await view2.ExecuteScriptAsync("document.getElementsByName('trgKbn1')[2].click();")

                        Await view2.ExecuteScriptAsync("document.getElementsByName('wykTrgKakaku1')[0].value='" & Math.Abs(GyakuPrice) & "';")

                    Else
                        Await view2.ExecuteScriptAsync("document.getElementsByName('trgKbn1')[3].click();")

                        If GyakuSasiTriger = "始値" Then
                            Await view2.ExecuteScriptAsync("document.getElementsByName('wykTrgKbn2')[0].value='2';")

                        ElseIf GyakuSasiTriger = "前日比" Then
                            Await view2.ExecuteScriptAsync("document.getElementsByName('wykTrgKbn2')[0].value='3';")


                        End If

                        If GyakuPrice > 0 Then
                            Await view2.ExecuteScriptAsync("document.getElementsByName('wykTrgKbn3')[0].value='1';")

                        ElseIf GyakuPrice < 0 Then
                            Await view2.ExecuteScriptAsync("document.getElementsByName('wykTrgKbn3')[0].value='2';")

                        End If

                        Await view2.ExecuteScriptAsync("document.getElementsByName('wykTrgKakaku2')[0].value='" & Math.Abs(GyakuPrice) & "';")

                    End If

                    ' The two 成行-ending types choose index 0 after the trigger. The other four
                    ' choose index 1 and take |GyakuSasiPrice| as the post-trigger price.
                    If OrderType1 = "Ｗ指値成行" Or OrderType1 = "Ｗ不成成行" Then
                        Await view2.ExecuteScriptAsync("document.getElementsByName('wykTrgNariSasiKbn')[0].click();")

                    ElseIf OrderType1 = "Ｗ指値" Or OrderType1 = "Ｗ指値指値" Or OrderType1 = "Ｗ不成指値" Or OrderType1 = "Ｗ指値不成" Then
                        Await view2.ExecuteScriptAsync("document.getElementsByName('wykTrgNariSasiKbn')[1].click();")
                        Await view2.ExecuteScriptAsync("document.getElementsByName('wykTrgTseiKakaku')[0].value='" & Math.Abs(GyakuSasiPrice) & "';")

                    End If

                ' Any order type not listed, including an empty one, fails here before anything is
                ' submitted.
                Case Else
                    DebugPrint(
                        "ClassMonexE::OrderExitT R:019", "Log.txt")
                    result = -1
                    mess = "失敗(不正な執行)"
                    GoTo SKIP
            End Select

            ' Validity is written for these types: '0' when JyouKen is empty. For 現物, the select's
            ' HTML, with quotes stripped, must contain value=<JyouKen>, or the order fails. Margin
            ' orders get '3' whenever JyouKen is given.
            If OrderType1 = "" Or OrderType1 = "成行" Or OrderType1 = "指値" Or OrderType1 = "逆指" Or OrderType1 = "Ｗ指値" Or OrderType1 = "Ｗ指値指値" Or OrderType1 = "Ｗ指値成行" Then
                If JyouKen = "" Then

                    Await view2.ExecuteScriptAsync("document.getElementsByName('validDt')[0].value='0';")
                ElseIf Kubun = "現物" Then

                    html = Await view2.ExecuteScriptAsync("document.getElementsByName('validDt')[0].outerHTML;")
                    html = Replace(ConvHTML(html), """", "")

                    If InStr(html, "value=" & JyouKen, CompareMethod.Text) > 0 Then
                        Await view2.ExecuteScriptAsync("document.getElementsByName('validDt')[0].value='" & JyouKen & "';")


                    Else
                        result = -1
                        mess = "失敗(注文期限の指定が不正です)"
                        GoTo SKIP
                    End If
                Else
                    Await view2.ExecuteScriptAsync("document.getElementsByName('validDt')[0].value='3';")
                End If
            ElseIf OrderType1 = "引指" Or OrderType1 = "引成" Then
                Await view2.ExecuteScriptAsync("document.getElementsByName('validDt')[0].value=2;")
            End If

            ' The child order of a reverse order has its quantity set from |CInt(決済単位)|. A
            ' non-numeric 決済単位 makes CInt throw, and control goes to the Catch.
            If 決済条件1 = "" Then
            Else
                DebugPrint(
                    "ClassMonexE::OrderExitT R:020", "Log.txt")

                Await view2.ExecuteScriptAsync("document.getElementsByName('childOrderNominal')[0].value='" & Trim(Math.Abs(CInt(決済単位))) & "';")

                ' ± types write to the *Oya price fields and plain types to the ordinary ones.
                ' childNariSasiKbn index 0 is used for the ± limits, 1 for plain limits, 2 for
                ' stops and 3 for W. The 不成 and ＩＯＣ variants tick childCndOya15 or 16, or
                ' childCnd15 or 16.
                Select Case 決済条件1
                    Case "±指値", "±不成", "±ＩＯＣ指"

                        DebugPrint(
                            "ClassMonexE::OrderExitT R:021", "Log.txt")

                        Await view2.ExecuteScriptAsync("document.getElementsByName('childNariSasiKbn')[0].click();")
                        Await view2.ExecuteScriptAsync("document.getElementsByName('childOrderPrcOya')[0].value='" & OrderPrice2 & "';")

                        If 決済条件1 = "±不成" Then
                            Await view2.ExecuteScriptAsync("document.getElementsByName('childCndOya15')[0].click();")

                        ElseIf 決済条件1 = "±ＩＯＣ指" Then
                            Await view2.ExecuteScriptAsync("document.getElementsByName('childCndOya16')[0].click();")
                        End If
                    Case "指値", "不成", "ＩＯＣ指"

                        DebugPrint(
                            "ClassMonexE::OrderExitT R:022", "Log.txt")
                        Await view2.ExecuteScriptAsync("document.getElementsByName('childNariSasiKbn')[1].click();")

                        Await view2.ExecuteScriptAsync("document.getElementsByName('childOrderPrc')[0].value='" & OrderPrice2 & "';")


                        If 決済条件1 = "不成" Then
                            Await view2.ExecuteScriptAsync("document.getElementsByName('childCnd15')[0].click();")

                        ElseIf 決済条件1 = "ＩＯＣ指" Then
                            Await view2.ExecuteScriptAsync("document.getElementsByName('childCnd16')[0].click();")

                        End If
                    ' 逆指 selects trigger mode 0 and puts |決済条件2| in childGykTrgKakaku1; ±逆指
                    ' selects mode 1 and uses childGykTrgKakaku2. OrderType2 then chooses 成行, 指値
                    ' or ±指値 for the triggered child, priced with |決済条件2OrderPrice|. Any other
                    ' OrderType2 clicks nothing.
                    Case "逆指", "±逆指"

                        DebugPrint(
                            "ClassMonexE::OrderExitT R:023", "Log.txt")
                        Await view2.ExecuteScriptAsync("document.getElementsByName('childNariSasiKbn')[2].click();")

                        If 決済条件1 = "逆指" Then
                            Await view2.ExecuteScriptAsync("document.getElementsByName('childTrgKbn1')[0].click();")

                            Await view2.ExecuteScriptAsync("document.getElementsByName('childGykTrgKakaku1')[0].value='" & Math.Abs(決済条件2) & "';")

                        Else
                            Await view2.ExecuteScriptAsync("document.getElementsByName('childTrgKbn1')[1].click();")

                            Await view2.ExecuteScriptAsync("document.getElementsByName('childGykTrgKakaku2')[0].value='" & Math.Abs(決済条件2) & "';")

                        End If

                        If OrderType2 = "成行" Then
                            Await view2.ExecuteScriptAsync("document.getElementsByName('childGykTrgNariSasiKbn')[0].click();")

                        ElseIf OrderType2 = "指値" Then
                            Await view2.ExecuteScriptAsync("document.getElementsByName('childGykTrgNariSasiKbn')[1].click();")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('childGykKakaku')[0].value='" & Math.Abs(決済条件2OrderPrice) & "';")

                        ElseIf OrderType2 = "±指値" Then
                            Await view2.ExecuteScriptAsync("document.getElementsByName('childGykTrgNariSasiKbn')[2].click();")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('childGykKakakuOya')[0].value='" & Math.Abs(決済条件2OrderPrice) & "';")
                        End If


                    ' A ± in 決済条件1 selects the Oya price field, and for 不成 the childCnd19 box;
                    ' without ± it selects childWykKakaku and childCnd18. HindouZyouken equal to
                    ' 指値 after conversion picks trigger mode 2 with childWykTrgKakaku1. Anything
                    ' else picks mode 3 with childWykTrgKakaku2.
                    Case "Ｗ指値", "Ｗ不成", "±Ｗ指値", "±Ｗ不成"

                        DebugPrint(
                            "ClassMonexE::OrderExitT R:024", "Log.txt")
                        Await view2.ExecuteScriptAsync("document.getElementsByName('childNariSasiKbn')[3].click();")

                        If InStr(決済条件1, "±") > 0 Then
                            Await view2.ExecuteScriptAsync("document.getElementsByName('childWykTrgOrderPriceKbn')[0].click();")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('childWykKakakuOya')[0].value='" & OrderPrice2 & "';")


                            If InStr(決済条件1, "不成") > 0 Then
                                Await view2.ExecuteScriptAsync("document.getElementsByName('childCnd19')[0].click();")

                            End If
                        Else
                            Await view2.ExecuteScriptAsync("document.getElementsByName('childWykTrgOrderPriceKbn')[1].click();")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('childWykKakaku')[0].value='" & OrderPrice2 & "';")

                            If InStr(決済条件1, "不成") > 0 Then
                                Await view2.ExecuteScriptAsync("document.getElementsByName('childCnd18')[0].click();")

                            End If

                        End If

                        If HindouZyouken = "指値" Then
                            Await view2.ExecuteScriptAsync("document.getElementsByName('childTrgKbn1')[2].click();")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('childWykTrgKakaku1')[0].value='" & Math.Abs(決済条件2) & "';")
                        Else
                            Await view2.ExecuteScriptAsync("document.getElementsByName('childTrgKbn1')[3].click();")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('childWykTrgKakaku2')[0].value='" & Math.Abs(決済条件2) & "';")
                        End If

                        ' Unlike the stop child, any OrderType2 other than 成行 or 指値, empty
                        ' included, selects index 2 and fills the Oya price field.
                        If OrderType2 = "成行" Then
                            Await view2.ExecuteScriptAsync("document.getElementsByName('childWykTrgNariSasiKbn')[0].click();")
                        ElseIf OrderType2 = "指値" Then
                            Await view2.ExecuteScriptAsync("document.getElementsByName('childWykTrgNariSasiKbn')[1].click();")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('childWykTrgTseiKakaku')[0].value='" & Math.Abs(決済条件2OrderPrice) & "';")
                        Else
                            Await view2.ExecuteScriptAsync("document.getElementsByName('childWykTrgNariSasiKbn')[2].click();")
                            Await view2.ExecuteScriptAsync("document.getElementsByName('childWykTrgTseiKakakuOya')[0].value='" & Math.Abs(決済条件2OrderPrice) & "';")
                        End If

                    ' A 決済条件1 outside the listed forms fails here, after the parent order was
                    ' filled but before anything is submitted.
                    Case Else
                        DebugPrint(
                          "ClassMonexE::OrderExitT R:025", "Log.txt")
                        result = -1
                        mess = "失敗(不正な執行)"
                        GoTo SKIP
                End Select

            End If

            ' For margin orders, a setumeiKidokKbn control found anywhere in the body is clicked
            ' through a synthetic event. Lowercasing both sides makes the search ignore case.
            If Kubun = "現物" Then
            Else
                DebugPrint(
                    "ClassMonexE::OrderExitT R:026", "Log.txt")
                html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;"))
                If InStr(LCase(html), LCase("setumeiKidokKbn"), CompareMethod.Text) > 0 Then
                    Await view2.ExecuteScriptAsync("e=document.getElementsByName('setumeiKidokKbn')[0];" &
    "var evt = document.createEvent('MouseEvents');" & "evt.initEvent('click', false, true);" & "e.dispatchEvent(evt);")

                End If
            End If

            Await Sleep(m_option_sleep)

' Odd-lot orders rejoin here. If the button's value contains 確認画面省略, no confirmation page is
' opened here, and the later press of the same button is its first. Otherwise the button is
' pressed now, and a timeout stops with -2.
SKIP5:
            txt = Await view2.ExecuteScriptAsync("document.getElementsByName('tyukakuButton')[0].value;")
            If InStr(txt, "確認画面省略", CompareMethod.Text) = 0 Then
                Await view2.ExecuteScriptAsync("document.getElementsByName('tyukakuButton')[0].click();")
                Await EdgeComplete("", 0, 0)

                Await Sleep(m_option_sleep)
                If ReturnCd = 9 Then
                    result = -2
                    mess = "失敗(注文内容確認 TimeOut)"
                    GoTo SKIP
                End If

                html = Replace(ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;")), """", "")

                ' The confirmation page is recognized by its insider-trading statement, which sets
                ' a provisional success that the final page can still overturn. Without it, result
                ' is preset to -1 and the known error texts are tried in order. Only the
                ' not-accepting-orders text raises result to -2 and shows a message box, and every
                ' branch ends at SKIP.
                If InStr(html, "インサイダー取引に該当するものでないこと", CompareMethod.Text) Then
                    DebugPrint(
           "ClassMonexE::OrderExitT R:027", "Log.txt")
                    result = 1
                    mess = "成功"

                Else
                    result = -1
                    ret = InStr(html, "ただいまお取引を受付しておりません", CompareMethod.Text)
                    If ret <> 0 And IsDBNull(ret) = False Then
                        DebugPrint(
                     "ClassMonexE::OrderExitT R:028", "Log.txt")
                        result = -2
                        DebugMsgBox("ただいまの時間は注文を受け付けていません。中断します", 48 + 0 + 0, "")
                        mess = "失敗(受付時間外)"
                    Else
                        ret = InStr(html, "ご指定の銘柄は選択された市場で取り扱われておりません。", CompareMethod.Text)

                        If ret <> 0 And IsDBNull(ret) = False Then
                            result = -1
                            mess = "失敗(市場指定エラー)"
                        Else

                            ret = InStr(html, "数量が単位株数になっていません。", CompareMethod.Text)
                            If ret <> 0 And IsDBNull(ret) = False Then
                                DebugPrint(
                               "ClassMonexE::OrderExitT R:030", "Log.txt")
                                result = -1
                                mess = "失敗(売買単位不正)"
                            Else
                                ret = InStr(html, "制限値幅の範囲内でご注文ください", CompareMethod.Text)
                                If ret <> 0 And IsDBNull(ret) = False Then
                                    DebugPrint(
                                   "ClassMonexE::OrderExitT R:031", "Log.txt")
                                    mess = "失敗(値幅制限エラー)"
                                Else
                                    ret = InStr(html, "正しい呼値で注文してください", CompareMethod.Text)
                                    If ret <> 0 And IsDBNull(ret) = False Then
                                        DebugPrint(
                                         "ClassMonexE::OrderExitT R:0311", "Log.txt")
                                        mess = "失敗(呼値エラー)"
                                    Else

                                        ret = InStr(html, "この銘柄のお取引は制限されています", CompareMethod.Text)
                                        If ret <> 0 And IsDBNull(ret) = False Then
                                            DebugPrint(
                                            "ClassMonexE::OrderExitT R:035", "Log.txt")
                                            mess = "失敗(信用制限)"
                                        Else

                                            ret = InStr(html, "ご指定の銘柄は非貸借銘柄のため", CompareMethod.Text)
                                            If ret <> 0 And IsDBNull(ret) = False Then
                                                DebugPrint(
                                           "ClassMonexE::OrderExitT R:036", "Log.txt")
                                                mess = "失敗(売り禁)"
                                            Else
                                                ret = InStr(html, "ご指定の銘柄は取引規制中", CompareMethod.Text)
                                                If ret <> 0 And IsDBNull(ret) = False Then
                                                    DebugPrint(
                                               "ClassMonexE::OrderExitT R:037", "Log.txt")
                                                    mess = "失敗(取引規制中)"
                                                Else

                                                    ret = InStr(html, "逆指値の条件価格が値幅制限を超えています", CompareMethod.Text)
                                                    If ret <> 0 And IsDBNull(ret) = False Then
                                                        DebugPrint(
                                                   "ClassMonexE::OrderExitT R:038", "Log.txt")
                                                        mess = "失敗(値幅制限エラー)"
                                                    Else

                                                        ' CR and LF are stripped before this match, so the
                                                        ' IOC text is found even when the HTML breaks it
                                                        ' across lines.
                                                        ret = InStr(Replace(Replace(html, vbLf, "", 1, -1, CompareMethod.Text), vbCr, "", 1, -1, CompareMethod.Text), "ただいまＩＯＣのお取引を受付しておりません", CompareMethod.Text)
                                                        If ret <> 0 And IsDBNull(ret) = False Then
                                                            DebugPrint(
                                                               "ClassMonexE::OrderExitT R:039", "Log.txt")
                                                            mess = "失敗(ＩＯＣ注文受付時間外)"
                                                        Else
                                                            ret = InStr(Replace(Replace(html, vbLf, "", 1, -1, CompareMethod.Text), vbCr, "", 1, -1, CompareMethod.Text), "ただいまＩＯＣのお取引を受付しておりません", CompareMethod.Text)
                                                            If ret <> 0 And IsDBNull(ret) = False Then
                                                                DebugPrint(
                                                                   "ClassMonexE::OrderExit R:039-2", "Log.txt")
                                                                result = -1
                                                                mess = "失敗(ＩＯＣ注文受付時間外)"
                                                            Else
                                                                ret = InStr(Replace(Replace(html, vbLf, "", 1, -1, CompareMethod.Text), vbCr, "", 1, -1, CompareMethod.Text), "株数が無効です。売却可能株数をご確認ください。", CompareMethod.Text)
                                                                If ret <> 0 And IsDBNull(ret) = False Then
                                                                    DebugPrint(
                                                                       "ClassMonexE::OrderExit R:040", "Log.txt")
                                                                    result = -1
                                                                    mess = "失敗(売却可能数量を超えています)"
                                                                Else
                                                                    ' When no known text matched, errmess read after
                                                                    ' Check_ErrorDisplay supplies the message if
                                                                    ' non-empty, otherwise a generic condition error is
                                                                    ' used.
                                                                    Await Check_ErrorDisplay()
                                                                    If errmess <> "" Then
                                                                        DebugPrint(
                                                                       "ClassMonexE::OrderExitT R:040-1", "Log.txt")
                                                                        mess = "失敗(" & errmess & ")"

                                                                    Else

                                                                        mess = "失敗(発注条件指定エラー)"

                                                                    End If
                                                                    GoTo SKIP


                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    GoTo SKIP
                End If
            End If

            DebugPrint(
                "ClassMonexE::OrderExitT R:041", "Log.txt")

            ' The optional visual check stops the run with -2 when ConfirmOrderVisualAsync returns
            ' False, before the order is submitted.
            If m_option_OrderVisualConfirm Then
                DebugPrint(
                "ClassMonexE::OrderExitT 注文目視確認", "Log.txt")
                If Not Await ConfirmOrderVisualAsync(32) Then
                    DebugPrint(
                    "ClassMonexE::OrderExitT 注文目視確認キャンセル", "Log.txt")
                    mess = "中断(注文目視確認キャンセル)"
                    result = -2
                    GoTo SKIP
                End If
            End If


            ' mess is set to 成功 before submitting and is overwritten by any failure below. Test
            ' mode skips this whole block and never submits.
            If m_option_Testmode = False Then
                mess = "成功"

                Await view2.ExecuteScriptAsync("e=document.getElementsByName('tyukakuButton')[0];" &
    "var evt = document.createEvent('MouseEvents');" & "evt.initEvent('click', false, true);" & "e.dispatchEvent(evt);")

                Await EdgeComplete("", 0, 0)

                Await Sleep(m_option_sleep)

                If ReturnCd = 9 Then
                    result = -2
                    mess = "失敗(注文内容確認 TimeOut)"
                    GoTo SKIP
                End If

                ' With no pinNo field on the page, the script returns the text null, so PIN entry
                ' is skipped and the execute button is pressed straight away.
                html = Await view2.CoreWebView2.ExecuteScriptAsync("e=document.getElementsByName('pinNo')[0];e.outerHTML;")
                If html = "null" Then

                    GoTo SKIP8

                Else

                    'パスワード入力

                    Await view2.ExecuteScriptAsync("document.getElementsByName('pinNo')[0].focus();")
                    System.Threading.Thread.Sleep(100)

                    Await DispatchByText("a", "セキュリティキーボードで入力", 1)

                    System.Threading.Thread.Sleep(100)

                    ' Key labels are read from the page into a label-to-index map each time, so
                    ' typing follows whatever order the keys are drawn in. Example: keys reading
                    ' 7, 3, … give collection("3") = 1, so a 3 in the PIN clicks key index 1. A
                    ' repeated label makes Add throw, and a PIN character with no key makes the
                    ' lookup throw; both go to the Catch.
                    Await view2.ExecuteScriptAsync("document.getElementsByClassName('key_all')[0].click();")
                    Dim collection As New Dictionary(Of String, Integer)
                    Dim dretcount As Integer
                    dretcount = CInt(Await view2.ExecuteScriptAsync("document.getElementsByClassName('key_all').length;"))

                    Dim m As Integer
                    Dim n As String
                    m = 1

                    Do While m <= dretcount

                        n = Replace(Await view2.ExecuteScriptAsync("document.getElementsByClassName('key_all')[" & m - 1 & "].innerText;"), """", "")
                        collection.Add(n, m - 1)
                        m = m + 1
                    Loop

                    Dim pinketa As Integer
                    pinketa = Len(ClassMonexE.m_pin)
                    Dim c As String
                    Dim val As Integer

                    ' The keyboard link is followed again before typing. Each key click is then
                    ' followed by a 100 ms pause, one PIN character per iteration.
                    Await DispatchByText("a", "セキュリティキーボードで入力", 1)

                    System.Threading.Thread.Sleep(100)

                    m = 1

                    Do While m <= pinketa

                        c = Mid(ClassMonexE.m_pin, m, 1)
                        val = collection(c)

                        Await view2.ExecuteScriptAsync("document.getElementsByClassName('key_all')[" & val & "].click();")
                        System.Threading.Thread.Sleep(100)
                        m = m + 1
                    Loop


                End If

                '実行するボタン

SKIP8:
                ' The execute button is found by its value 実行する and clicked through a synthetic
                ' event. A timeout here gives -2 with the same message as the confirmation step.
                Await view2.ExecuteScriptAsync("e=document.querySelector('input[value=""実行する""]');" &
    "var evt = document.createEvent('MouseEvents');" & "evt.initEvent('click', false, true);" & "e.dispatchEvent(evt);")
                Await EdgeComplete("", 0, 0)

                Await Sleep(m_option_sleep)


                If ReturnCd = 9 Then
                    result = -2
                    mess = "失敗(注文内容確認 TimeOut)"
                    GoTo SKIP
                End If

                html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;"))

                ' Only the text ご注文を受け付けました on the resulting page confirms the order; every other
                ' outcome below jumps to SKIP.
                ret = 0
                ret = InStr(html, "ご注文を受け付けました", CompareMethod.Text)
                If ret <> 0 And IsDBNull(ret) = False Then
                    DebugPrint(
                        "ClassMonexE::OrderExitT R:042", "Log.txt")
                    result = 1
                    mess = "成功"

                Else
                    '余力を超えているとき

                    ret = InStr(html, "買付余裕額を超過する可能性があるためお客様の注文を受け付けることはできません", CompareMethod.Text)
                    ' For the margin-exceeded text, m_option_余力不足時中断 decides between stopping the
                    ' run with -2 and a message box, and failing only this order with -1.
                    If ret <> 0 And IsDBNull(ret) = False Then
                        DebugPrint(
                          "ClassMonexE::OrderExitT R:034", "Log.txt")
                        If m_option_余力不足時中断 = True Then
                            DebugMsgBox("買付余裕額を超過する可能性があるため中断します。", 48 + 0 + 0, "")
                            result = -2
                        Else
                            result = -1
                        End If

                        mess = "失敗(余力不足)"
                        GoTo SKIP
                    End If

                    ' A trading-password error always stops the run with -2, whatever the other
                    ' options say.
                    ret = InStr(html, "取引パスワードエラー", CompareMethod.Text)
                    If ret <> 0 And IsDBNull(ret) = False Then
                        DebugPrint(
                            "ClassMonexE::OrderExit R:0451", "Log.txt")
                        result = -2
                        mess = "失敗(取引パスワードエラー)"
                        GoTo SKIP
                    Else

                        ' Any other page: a message from Check_ErrorDisplay gives result 0, and no
                        ' message gives -1 with a generic error.
                        Await Check_ErrorDisplay()

                        If errmess <> "" Then
                            DebugPrint(
                              "ClassMonexE::OrderExitT R:040", "Log.txt")
                            mess = "失敗(" & errmess & ")"
                            result = 0

                        Else

                            mess = "失敗(発注条件指定エラー)"

                            result = -1
                        End If
                        GoTo SKIP

                    End If
                End If

            Else
                DebugPrint(
                       "ClassMonexE::OrderExitT R:044", "Log.txt")
                ' Test mode ends on the filled confirmation step, reporting 1 and テスト成功 without
                ' pressing the submit button.
                result = 1
                mess = "テスト成功"
                Await Sleep(m_option_sleep)
            End If

        Catch ex As Exception
            ' HandleOrderException, told the outcome is unknown, sets result to -2, whatever it held
            ' before the exception. This path leaves without passing SKIP.
            DebugPrint(
                 "ClassMonexE::OrderExitT R:021", "Log.txt")
            ' ReturnCd is set to 8, the same value the search and list steps treat as failure, and
            ' mess comes from HandleOrderException.
            ReturnCd = 8
            mess = HandleOrderException("OrderExitT", "手仕舞い処理", ex, True, True)

            FinishSW = 1
            Exit Function
        End Try

SKIP:
        ' Common exit for every path except the Catch: a trace line, then FinishSW = 1, with
        ' result and mess as last set.
        DebugPrint(
            "ClassMonexE::OrderExitT R:022", "Log.txt")

        FinishSW = 1

    End Function

End Class
