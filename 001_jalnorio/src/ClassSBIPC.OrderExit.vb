' Places an OCO (one-cancels-the-other) closing order for an existing position by driving a
' logged-in Internet Explorer session through the brokerage pages with the mshtml DOM. OrderExitSP
' first checks or renews the session and validates and normalizes its arguments. It then finds the
' matching row in the cash-holdings or margin-position list, opens that row's exit form and
' switches it to OCO. It fills in the prices, expiry and PIN, then submits and confirms. Each page
' step waits with IE_CompleteM, IE_CompleteL or TagWait and sleeps m_option_sleep, and every
' failure sets out状態 and jumps to one of the shared exit labels at the end. Under Option Compare
' Text, comparisons with =, <> and Like in this file ignore case.
Option Compare Text
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.VisualBasic.FileIO
Imports mshtml
Imports System.Threading
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Imports System.Security.Permissions
Imports System.Buffers.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.CodeDom
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Partial Public Class ClassSBIPC
    Inherits ClassBase

    '20240610   1.77   ＯＣＯ追加

#Region "東京株式　処理関連"
    ''' <summary>
    ''' Returns 1 only when the completion text appears after placing the order. It returns -1 for
    ''' rejected arguments and some site messages, and -2 for login, page-load and runtime failures
    ''' and a few site messages. It returns 0 for other site rejections and in test mode. The sign
    ''' of aNum picks the position to close: -100 looks for a 買建 row and enters 100 shares, while a
    ''' positive count looks for 売建 and is refused for 現物.
    ''' </summary>
    Public Function OrderExitSP(aCode As String, aMarket As String, aNum As Integer, a注文種別 As String,
                               a子1執行 As String, a子1Value As Double,
                               a子2Value As Double, a子2逆指値発動後執行 As String, a子2逆指値発動後指値 As Double,
                               a取引区分 As String, a注文期限 As String, ByRef out状態 As String) As Integer
        '20240310 1.72 35A
        Dim retcd As Integer = 0
        Dim i As Integer
        ' Any runtime error outside the Resume Next block lands in errL, which returns -2 and
        ' reports the error.
        On Error GoTo errL
        ErrCD = 0
        DebugPrint("OrderExitSP R:000", "Log.txt")
        Dim rtv As Integer = 0
        With Me
            ' Sets the default return value before any early exit.
            OrderExitSP = rtv
            ' Errors in the session check below are ignored. Each failing path ends by quitting
            ' the browser and clearing ObjIE_SBIPC, which forces the login branch that follows.
            On Error Resume Next
            Dim dom As HTMLDocument = ObjIE_SBIPC.Document
            'タイムアウト対策
            If InStr(dom.url, ".sbisec.co.jp/ETGate/") = 0 Then
                DebugPrint("OrderExitSP R:000-1", "Log.txt")
                ObjIE_SBIPC.Quit() : ObjIE_SBIPC = Nothing '20220101
            Else
                ' Clicking the home link and waiting for a page containing お知らせ shows the session
                ' still responds; a failed click (retcd 1) or a wait failure drops the browser.
                anchorButtonClick(dom, "alt", "ホーム", retcd)
                If retcd = 1 Then
                    DebugPrint("OrderExitSP R:000-2", "Log.txt")
                    ObjIE_SBIPC.Quit() : ObjIE_SBIPC = Nothing '20220101
                Else
                    If IE_CompleteM(ObjIE_SBIPC, "お知らせ", 10, 10000) <> 0 Then
                        DebugPrint("OrderExitSP R:000-2", "Log.txt")
                        ObjIE_SBIPC.Quit() : ObjIE_SBIPC = Nothing '20220101
                    End If
                End If
            End If
            ' Restores normal error trapping once the tolerant session check is over.
            On Error GoTo 0
            On Error GoTo errL
            DebugPrint("OrderExitSP R:002", "Log.txt")
            ' A cleared browser triggers a fresh Logout and Login. ErrCD was reset at the top, and
            ' Login's code is turned into the matching status text.
            If ObjIE_SBIPC Is Nothing Or IsDBNull(ObjIE_SBIPC) = True Then
                DebugPrint("OrderExitSP R:002-1", "Log.txt")
                Call Logout()
                If Login() = False Then
                    DebugPrint("OrderExitSP R:002-2", "Log.txt")
                    If ErrCD = 1 Then
                        out状態 = "ログイン失敗(IE TimeOut)"
                    ElseIf ErrCD = 2 Then
                        out状態 = "ログイン失敗(画面表示エラー)"
                    ElseIf ErrCD = 3 Then
                        out状態 = "ログイン失敗(ID/PW不正)"
                    ElseIf ErrCD = 4 Then
                        out状態 = "ログイン失敗(サービス停止中)"
                    ElseIf ErrCD = 9 Then
                        out状態 = "ログイン失敗(システムエラー)"
                    End If
                    rtv = -2
                    GoTo errL2
                End If
            End If
            '20230121
            DebugPrint("OrderExitSP R:003", "Log.txt")
            dom = ObjIE_SBIPC.Document
            ' An unread important notice blocks the trading pages, so the user is told to log in
            ' by hand and the order is abandoned.
            If InStr(dom.body.outerHTML, "「未確認」の重要なお知らせがございます") <> 0 Then
                DebugPrint("OrderExitSP R:003-1", "Log.txt")
                DebugMsgBox("未確認の重要なお知らせがあるため正常にログインできませんでした。" & vbCrLf _
                            & "手動でログインし、重要なお知らせをご確認下さい。",
                                vbOKOnly + vbCritical + 262144, "")
                rtv = -2
                out状態 = "失敗(未確認の重要なお知らせ)"
                GoTo errL2
            End If
            '国内株式ページ　確認
            If TagWait(dom, "a", ">国内株式<", 3000) = False Then
                DebugPrint("OrderExitSP R:003-2", "Log.txt")
                rtv = -2
                out状態 = "失敗(国内株式タグなし)"
                GoTo errL2
            End If
            out状態 = "処理中"
            Dim c1T As String = ""
            Dim 取引種別 As String
            Dim search_val As String = ""
            Dim search_val2 As String = ""
            Dim market As String = ""
            Dim ToriKbn As String = ""
            Dim search_kbn As String = ""
            '売端　確認
            DebugPrint("OrderExitSP R:004", "Log.txt")
            ' Only OCO orders are handled here; both full-width and half-width spellings are
            ' accepted.
            If a注文種別 <> "ＯＣＯ" And a注文種別 <> "OCO" Then
                rtv = -1 : Call Excelを手前に設定()
                out状態 = "失敗(注文種別が不正です)"
                GoTo errL2
            End If
            aMarket = ConvMarketCode(aMarket) '20211221
            ' ConvMarketCode output picks the market name matched against margin rows. An empty
            ' market passes only for 現物, leaving market blank; cash rows are matched by code
            ' alone.
            If aMarket = "t" Or aMarket = "q" Then
                market = "東証"
            ElseIf aMarket = "n" Then
                market = "名証"
            ElseIf aMarket = "f" Then
                market = "福証"
            ElseIf aMarket = "" And a取引区分 = "現物" Then '20221214
            Else
                rtv = -1 : Call Excelを手前に設定()
                out状態 = "失敗(取引市場が不正です)"
                GoTo errL2
            End If
            ' Long labels are reduced to the short forms checked next. For example, any value
            ' containing 日計り becomes 1日 before validation.
            If InStr(a取引区分, "6ヶ月") > 0 Then
                a取引区分 = "制度"
            End If
            If InStr(a取引区分, "一般") > 0 Then
                a取引区分 = "無期限"
            End If
            If InStr(a取引区分, "日計り") > 0 Then
                a取引区分 = "1日"
            End If
            If a取引区分 <> "現物" And a取引区分 <> "制度" And a取引区分 <> "無期限" And a取引区分 <> "1日" Then
                rtv = -1 : Call Excelを手前に設定()
                out状態 = "失敗(指定できない取引区分)"
                GoTo errL2
            End If
            a取引区分 = Conv取引区分(a取引区分)
            ' ToriKbn is the text expected in a margin row; 制度 appears there as 6ヶ月, so it is
            ' mapped back.
            If a取引区分 = "制度" Then
                ToriKbn = "6ヶ月"
            Else
                ToriKbn = a取引区分
            End If
            If aNum < 0 Then
                取引種別 = "買建"
            Else
                取引種別 = "売建"
            End If
            ' A cash holding can only be closed by selling, so a positive count with 現物 is
            ' refused.
            If 取引種別 = "売建" And a取引区分 = "現物" Then
                rtv = -1 : Call Excelを手前に設定()
                out状態 = "失敗(現物で売り建て)"
                GoTo errL2
            End If
            'SBIPC 執行条件編集()　　20240610
            a子1執行 = StrConv(Conv執行条件(a子1執行, True), vbNarrow)
            a子2逆指値発動後執行 = StrConv(Conv執行条件(a子2逆指値発動後執行, True), vbNarrow)
            DebugPrint("OrderExitSP R:005", "Log.txt")
            Dim tr1 As HTMLTableRow = Nothing
            Dim td1 As HTMLTableCell = Nothing
            dom = ObjIE_SBIPC.Document
            anchorButtonClick(dom, "text", "国内株式", retcd)
            ' A result of 1 from the wait helper is treated as a timeout here and in every later
            ' check.
            If IE_CompleteL(ObjIE_SBIPC, "", 10, 10) = 1 Then
                DebugPrint("OrderExitSP R:005-1", "Log.txt")
                rtv = -2
                out状態 = "失敗(国内株式ページ表示でタイムアウト)"
                GoTo errL2
            End If
            Thread.Sleep(m_option_sleep)
            If TagWait(dom, "input", "name=stock_sec_code", 3000) = False Then
                DebugPrint("OrderExitSP R:005-2", "Log.txt")
                rtv = -2
                out状態 = "失敗(国内株式ページ表示エラー)"
                GoTo errL2
            End If
            '20240112
            Dim ancA As HTMLAnchorElement
            ' Stores the href of the first link whose text starts with 注文照会 in both URL fields.
            For Each ancA In dom.getElementsByTagName("a")
                If ancA.innerText Like "注文照会*" Then
                    m_Shinyou_Url = ancA.href
                    m_Genbutsu_Url = ancA.href
                    Exit For
                End If
            Next
            '売建（現物は保有株式、信用返済は信用一覧）から保有建玉のボタンクリック
            DebugPrint("OrderExitSP R:006", "Log.txt")
            ' cnt counts rows of class md-l-tr-04; the first such row is skipped as a header.
            ' match records whether a target row was found.
            Dim cnt As Integer = 0
            Dim match As Integer = 0
            If a取引区分 = "現物" Then
                DebugPrint("OrderExitSP R:007", "Log.txt")
                anchorButtonClick(dom, "text", "保有株式", retcd)
                If IE_CompleteM(ObjIE_SBIPC, "", 100, 10) = 1 Then
                    DebugPrint("OrderExitSP R:007-1", "Log.txt")
                    rtv = -2
                    out状態 = "失敗(保有株式ページ表示でタイムアウト)"
                    GoTo FinL
                End If
                Thread.Sleep(m_option_sleep)
                DebugPrint("OrderExitSP R:007-2", "Log.txt")
                ' In the holdings list, only the first line of the first cell is compared with
                ' aCode.
                For Each tr1 In dom.getElementsByTagName("tr")
                    If tr1.className = "md-l-tr-04" Then
                        cnt = cnt + 1
                        If cnt > 1 Then
                            td1 = tr1.getElementsByTagName("td").item(0) '銘柄、市場、銘柄コード
                            c1T = trimx(cutoff(td1.innerText, vbCrLf, "", 1, 0, 0), 0)
                            If c1T = aCode Then
                                DebugPrint("OrderExitSP R:007-3", "Log.txt")
                                match = 1
                                Exit For
                            End If
                        End If
                    End If
                Next
            Else
                DebugPrint("OrderExitSP R:008", "Log.txt")
                anchorButtonClick(dom, "text", "信用返済・現引現渡", retcd)
                If IE_CompleteM(ObjIE_SBIPC, "", 100, 10) = 1 Then
                    DebugPrint("OrderExitSP R:008-1", "Log.txt")
                    rtv = -2
                    out状態 = "失敗(信用返済一覧表示でタイムアウト)"
                    GoTo FinL
                End If
                Thread.Sleep(m_option_sleep)
                DebugPrint("OrderExitSP R:008-2", "Log.txt")
                For Each tr1 In dom.getElementsByTagName("tr")
                    If tr1.className = "md-l-tr-04" Then
                        cnt = cnt + 1
                        If cnt > 1 Then
                            ' The cell count tells which columns a margin row carries. A 10-cell
                            ' row holds code, side and market/type, while 9- and 8-cell rows hold
                            ' fewer leading cells.
                            Dim mlen As Integer = tr1.getElementsByTagName("td").length
                            '20230310
                            If mlen = 10 Then
                                td1 = tr1.getElementsByTagName("td").item(0) '銘柄、市場、銘柄コード、取引区分、現金/代用
                                c1T = trimx(cutoff(td1.innerText, vbCrLf, "", 1, 0, 0), 0)
                                td1 = tr1.getElementsByTagName("td").item(1) '売買
                                search_val = trimx(td1.innerText, 0)
                                td1 = tr1.getElementsByTagName("td").item(2) '約定年月日、約定数量、約定単価
                                search_val2 = trimx(cutoff(td1.innerText, "", vbCrLf, 1, 0, 0), 0)
                                search_kbn = trimx(cutoff(td1.innerText, vbCrLf, "", 1, 0, 0), 0)
                            ElseIf mlen = 9 Then
                                td1 = tr1.getElementsByTagName("td").item(0) '売買
                                search_val = trimx(td1.innerText, 0)
                                td1 = tr1.getElementsByTagName("td").item(1) '約定年月日、約定数量、約定単価
                                search_val2 = trimx(cutoff(td1.innerText, "", vbCrLf, 1, 0, 0), 0)
                                search_kbn = trimx(cutoff(td1.innerText, vbCrLf, "", 1, 0, 0), 0)
                            ElseIf mlen = 8 Then
                                td1 = tr1.getElementsByTagName("td").item(0) '約定年月日、約定数量、約定単価
                                search_val2 = trimx(cutoff(td1.innerText, "", vbCrLf, 1, 0, 0), 0)
                                search_kbn = trimx(cutoff(td1.innerText, vbCrLf, "", 1, 0, 0), 0)
                            End If
                            ' A margin row matches only when the code, the side from aNum, the
                            ' market and the trade type all agree.
                            If c1T = aCode And search_val = 取引種別 And search_val2 = market And search_kbn = ToriKbn Then
                                DebugPrint("OrderExitSP R:008-3", "Log.txt")
                                match = 1
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If
            DebugPrint("OrderExitSP R:009", "Log.txt")
            ' Exit For leaves tr1 on the matched row, and the exit link is searched in that row
            ' below.
            If match = 0 Then
                rtv = -1 : Call Excelを手前に設定()
                out状態 = "失敗(対象銘柄はありません)"
                GoTo errL2
            End If

            DebugPrint("OrderExitSP R:010", "Log.txt")
            match = 0
            ' The row's sell, close-sell or close-buy link opens the order form; the first link
            ' whose markup contains any of those words is clicked.
            For Each ancA In tr1.getElementsByTagName("a")
                If InStr(ancA.outerHTML, "売却") > 0 Or InStr(ancA.outerHTML, "返売") > 0 Or InStr(ancA.outerHTML, "返買") > 0 Then
                    DebugPrint("OrderExitSP R:010-1", "Log.txt")
                    ancA.click()
                    If IE_CompleteM(ObjIE_SBIPC, "", 100, 10) = 1 Then
                        DebugPrint("OrderExitSP R:010-2", "Log.txt")
                        rtv = -2
                        out状態 = "失敗(取引入力画面表示でタイムアウト)"
                        GoTo FinL
                    End If
                    Thread.Sleep(m_option_sleep)
                    Exit For
                End If
            Next

            DebugPrint("OrderExitSP R:011", "Log.txt")
            ' For cash, the OCO tab on the sell form is chosen directly and the absolute share
            ' count is entered.
            If a取引区分 = "現物" Then
                ancA = dom.getElementById("stocktype_oco")
                ancA.click()
                If IE_CompleteM(ObjIE_SBIPC, "", 10, 10) = 1 Then
                    DebugPrint("OrderExitSP R:011-1", "Log.txt")
                    rtv = -2
                    out状態 = "失敗(OCO入力画面表示でタイムアウト)"
                    GoTo FinL
                End If
                Thread.Sleep(m_option_sleep)
                If TagWait(dom, "input", "name=input_quantity", 3000) = False Then
                    DebugPrint("OrderExitSP R:011-2", "Log.txt")
                    rtv = -2
                    out状態 = "失敗(注文入力画面表示エラー)"
                    GoTo errL2
                End If
                Thread.Sleep(m_option_sleep)
                DebugPrint("OrderExitSP R:012", "Log.txt")
                InputData(dom, "name", "input_quantity", Math.Abs(aNum), retcd)
            Else
                ' For margin, the close-position page takes the quantity first, and the order form
                ' is reached through the 注文入力へ button.
                DebugPrint("OrderExitSP R:013", "Log.txt")
                If TagWait(dom, "input", "name=quantity_unify", 3000) = False Then
                    DebugPrint("OrderExitSP R:013-1", "Log.txt")
                    rtv = -2
                    out状態 = "失敗(返済建玉指定画面表示エラー)"
                    GoTo errL2
                End If
                Thread.Sleep(m_option_sleep)
                DebugPrint("OrderExitSP R:0134", "Log.txt")
                InputData(dom, "name", "quantity_unify", Math.Abs(aNum), retcd)
                InputButtonClick(dom, "value", "注文入力へ", retcd)
                DebugPrint("OrderExitSP R:015", "Log.txt")
                If IE_CompleteM(ObjIE_SBIPC, "", 10, 10) = 1 Then
                    DebugPrint("OrderExitSP R:015-1", "Log.txt")
                    rtv = -2
                    out状態 = "失敗(注文入力画面表示でタイムアウト)"
                    GoTo FinL
                Else
                    Thread.Sleep(m_option_sleep)
                    Dim h2 As HTMLHeadElement
                    h2 = dom.getElementsByTagName("h2").item(0)
                    ' If the heading is not 注文入力, only a missing-quantity message counts as a
                    ' failure. Any other page jumps to L20 and is judged by the quantity_unify
                    ' wait instead.
                    If Left(h2.innerText, 4) <> "注文入力" Then
                        If dom.body.innerText Like "株数を*正しく入力してください。" Then
                            DebugPrint("OrderExitSP R:015-2", "Log.txt")
                            rtv = 0
                            out状態 = "失敗(株数入力なし)"
                            GoTo FinL
                        Else
                            GoTo L20
                        End If
                    End If
                    Dim pa As HTMLParaElement
                    For Each pa In dom.getElementsByTagName("p")
                        ' On the order form, a red paragraph carries the site's error message, and
                        ' the first one found becomes the status.
                        If pa.className Like "fl01 fRed01*" Then
                            DebugPrint("OrderExitSP R:022-2", "Log.txt")
                            Dim mess As String = pa.innerText
                            DebugPrint("OrderExitSP R:015-3", "Log.txt")
                            rtv = 0 'NG
                            out状態 = "失敗(" & mess & ")"
                            GoTo FinL
                        End If
                    Next
L20:
                End If
                If TagWait(dom, "input", "name=quantity_unify", 3000) = False Then
                    DebugPrint("OrderExitSP R:015-4", "Log.txt")
                    rtv = -2
                    out状態 = "失敗(注文入力遷画面表示エラー)"
                    GoTo errL2
                End If
                Thread.Sleep(m_option_sleep)
                DebugPrint("OrderExitSP R:016", "Log.txt")
                ancA = dom.getElementById("stocktype_oco")
                ancA.click()
                If IE_CompleteM(ObjIE_SBIPC, "", 10, 10) = 1 Then
                    DebugPrint("OrderExitSP R:016-1", "Log.txt")
                    rtv = -2
                    out状態 = "失敗(OCO入力画面表示でタイムアウト)"
                    GoTo FinL
                End If
                Thread.Sleep(m_option_sleep)
                ' The OCO form is ready once its first price field exists.
                If TagWait(dom, "input", "name=oco1_input_price", 3000) = False Then
                    DebugPrint("OrderExitSP R:016-2", "Log.txt")
                    rtv = -2
                    out状態 = "失敗(OCO注文入力画面表示エラー)"
                    GoTo errL2
                End If
                Thread.Sleep(m_option_sleep)
            End If
            '入力画面
            DebugPrint("OrderExitSP R:017", "Log.txt")
            ' 指値 needs no selection, 不成 is picked from the list, and any other condition is
            ' refused.
            If a子1執行 = "指値" Then
            ElseIf a子1執行 = "不成" Then
                SelectItemT(dom, "oco1_sasine_condition", "不成", retcd)
            Else
                rtv = -1
                out状態 = "失敗(指定できないOCO1執行区分)"
                GoTo errL2
            End If
            DebugPrint("OrderExitSP R:018", "Log.txt")
            ' The first child's limit price and the second child's trigger price are entered in
            ' every accepted case.
            InputData(dom, "name", "oco1_input_price", a子1Value, retcd)
            InputData(dom, "name", "oco2_input_trigger_price", a子2Value, retcd)
            DebugPrint("OrderExitSP R:019", "Log.txt")
            ' After the trigger fires, the second child either uses the limit price a子2逆指値発動後指値 or
            ' goes to market; any other value is refused.
            If a子2逆指値発動後執行 = "指値" Then
                Dim rad As HTMLInputElement
                rad = dom.getElementById("sashine_oco")
                rad.click()
                InputData(dom, "name", "oco2_gsn_input_price", a子2逆指値発動後指値, retcd)
            ElseIf a子2逆指値発動後執行 = "成行" Then
                Dim rad As HTMLInputElement
                rad = dom.getElementById("nariyuki_oco")
                rad.click()
            Else
                rtv = -1
                out状態 = "失敗(指定できないOCO2逆指値発動後執行区分)"
                GoTo errL2
            End If
            ' With a 不成 first child, the hidden condition field of the second child is also set,
            ' so the submitted form carries it.
            If a子1執行 = "不成" Then
                Dim rad As HTMLInputElement
                rad = dom.getElementById("oco2_gsn_sasine_condition_hidden")
                rad.value = "F"
            End If

            '期限指定　
            DebugPrint("OrderExitSP R:020", "Log.txt")
            ' An empty a注文期限 means today only. Otherwise the date option is chosen and characters
            ' 3–8 of an eight-digit value are joined as "yy/mm/dd" to pick the list item; a
            ' missing item (retcd 1) fails the order.
            If a注文期限 = "" Then
                RadioClick(dom, "oco_selected_limit_in", "this_day", retcd)
            Else
                RadioClick(dom, "oco_selected_limit_in", "kikan", retcd)
                Dim mok As String = Mid(a注文期限, 3, 2) & "/" & Mid(a注文期限, 5, 2) & "/" & Mid(a注文期限, 7, 2)
                SelectItemT(dom, "oco_limit_in", mok, retcd)
                If retcd = 1 Then
                    DebugPrint("OrderExitSP R:020-1", "Log.txt")
                    rtv = 0
                    out状態 = "失敗(期間指定エラー)"
                    GoTo errL2
                End If
            End If
            'PIN
            InputData(dom, "name", "trade_pwd", m_pin, retcd)
            '実行
            DebugPrint("OrderExitSP R:021", "Log.txt")
            ' Submits the form; the confirmation page is expected next.
            ancA = dom.getElementById("botton1")
            ancA.click()
            If IE_CompleteM(ObjIE_SBIPC, "", 10, 10) = 1 Then
                DebugPrint("OrderExitSP R:021-1", "Log.txt")
                rtv = -2
                out状態 = "失敗(注文内容確認画面でタイムアウト)"
                GoTo FinL
            End If
            Thread.Sleep(m_option_sleep)
            DebugPrint("OrderExitSP R:022", "Log.txt")
            Dim om As String = ""
            Dim h2n As HTMLHeadElement
            match = 0
            ' Reaching the confirmation page is detected by an h2 heading starting with 注文確認.
            For Each h2n In dom.getElementsByTagName("h2")
                If h2n.innerText Like "注文確認*" Then
                    match = 1
                    DebugPrint("OrderExitSP R:022-1", "Log.txt")
                    Exit For
                End If
            Next
            If match = 0 Then
                Dim pa As HTMLParaElement
                ' Without a confirmation page, the last red paragraph on the page supplies the
                ' message that decides the status and return code.
                For Each pa In dom.getElementsByTagName("p")
                    If pa.className Like "fl01 fRed01*" Then
                        DebugPrint("OrderExitSP R:022-2", "Log.txt")
                        om = pa.innerText
                    End If
                Next
                ' Known messages map to fixed status texts. For example, a price outside the daily
                ' limit returns 0, while a wrong password or a recalculation-in-progress message
                ' returns -2.
                If InStr(om, "売買単位が誤っております") > 0 Then
                    DebugPrint("OrderExitSP R:022-3", "Log.txt")
                    out状態 = "失敗(売買単位NG)" : rtv = -1
                    DebugMsgBox(aCode & ":数量が銘柄の取引単位に従っていません。翌日分割/単元変更される銘柄の可能性があります。",
                                     vbOKOnly + vbCritical + 262144, "")
                ElseIf om Like "*株数*半角数字*入力*" Then
                    DebugPrint("OrderExitSP R:022-4", "Log.txt")
                    out状態 = "失敗(株数が数字以外)" : rtv = -1
                ElseIf InStr(om, "翌日基準値算出中") > 0 Then
                    DebugPrint("OrderExitSP R:022-5", "Log.txt")
                    out状態 = "失敗(翌日基準値算出中)" : rtv = -2
                    DebugMsgBox("翌日基準値算出中のためご注文を受け付けできません。",
                                     vbOKOnly + vbCritical + 262144, "")
                ElseIf InStr(om, "価格の入力が正しくありません") > 0 Then
                    DebugPrint("OrderExitSP R:022-6", "Log.txt")
                    out状態 = "失敗(指値注文の価格エラー)" : rtv = -1
                ElseIf InStr(om, "注文価格が制限値幅を超えています") > 0 Then
                    DebugPrint("OrderExitSP R:022-7", "Log.txt")
                    out状態 = "失敗(指値が制限値幅の範囲外)" : rtv = 0
                ElseIf InStr(om, "参照価格は当日の制限値幅の範囲内で設定してください") > 0 Then
                    DebugPrint("OrderExitSP R:022-8", "Log.txt")
                    out状態 = "失敗(逆指値が制限値幅の範囲外)" : rtv = 0
                ElseIf InStr(om, "呼値単位で入力されているかをご確認ください") > 0 Then
                    DebugPrint("OrderExitSP R:022-91", "Log.txt")
                    out状態 = "失敗(呼値単位エラー)" : rtv = -1
                ElseIf InStr(om, "IOC注文は取引所立会時間外の発注はできません") > 0 Then
                    DebugPrint("OrderExitSP R:022-10", "Log.txt")
                    out状態 = "失敗(IOC注文エラー)" : rtv = -1
                ElseIf InStr(om, "取引パスワードが間違って入力されています") > 0 Then
                    DebugPrint("OrderExitSP R:022-11", "Log.txt")
                    out状態 = "失敗(取引パスワードが違います)" : rtv = -2
                ElseIf InStr(om, "取引パスワードが入力されていません") > 0 Then
                    DebugPrint("OrderExitSP R:022-12", "Log.txt")
                    out状態 = "失敗(取引パスワードの入力なし)" : rtv = -2
                Else
                    DebugPrint("OrderExitSP R:022-13", "Log.txt")
                    out状態 = "失敗(" & om & ")" : rtv = 0
                End If
            Else
                ' In test mode the order is stopped at the confirmation page, so out状態 says テスト成功
                ' while the return value stays 0.
                If m_option_Testmode = True Then
                    DebugPrint("OrderExitSP R:023", "Log.txt")
                    out状態 = "テスト成功"
                Else
                    DebugPrint("OrderExitSP R:024", "Log.txt")
                    ' The first link whose markup contains 注文発注 places the order.
                    For Each ancA In dom.getElementsByTagName("a")
                        If InStr(ancA.outerHTML, "注文発注") > 0 Then
                            ancA.click()
                            Exit For
                        End If
                    Next
                    ' On a timeout the status is set, but the page text is still checked below, so
                    ' a later success or error message replaces it.
                    If IE_CompleteM(ObjIE_SBIPC, "", 100, 10) = 1 Then
                        DebugPrint("OrderExitSP R:024-1", "Log.txt")
                        rtv = -2
                        out状態 = "失敗(注文発注画面でタイムアウト"
                    End If
                    Thread.Sleep(m_option_sleep)
                    DebugPrint("OrderExitSP R:025", "Log.txt")
                    ' Success is decided only by the acceptance sentence in the page text;
                    ' otherwise the last red paragraph becomes the status and 0 is returned.
                    i = InStr(dom.body.innerText, "ご注文を受け付けました。")
                    If i > 0 Then
                        out状態 = "成功" : rtv = 1
                        DebugPrint("OrderExitSP R:026", "Log.txt")
                    Else
                        Dim pa As HTMLParaElement
                        For Each pa In dom.getElementsByTagName("p")
                            If pa.className Like "fl01 fRed01*" Then
                                out状態 = "失敗(" & pa.innerText & ")"
                            End If
                        Next
                        rtv = 0
                        DebugPrint("OrderExitSP R:027", "Log.txt")
                    End If
                End If
            End If
        End With
' errL2 logs and pauses before returning, while the timeout exits jump past it to FinL without the
' extra sleep.
errL2:
        DebugPrint("OrderExitSP  R:028", "Log.txt")
        Thread.Sleep(m_option_sleep)
FinL:
        OrderExitSP = rtv
        On Error GoTo 0
        Exit Function
' The handler reports the declaring type, method name, last_message, the error description and the
' current status through PutErrorMessage.
errL:
        DebugPrint("OrderExitSP R:029", "Log.txt")
        OrderExitSP = -2
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName,
            System.Reflection.MethodBase.GetCurrentMethod().Name, last_message, Err.Description, out状態)
        On Error GoTo 0
    End Function
#End Region

End Class
