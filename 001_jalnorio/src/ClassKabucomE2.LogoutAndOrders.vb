' Drives an embedded WebView2 browser through a broker's web pages to log out, to open an order
' page, and to close a held position by filling in and submitting its sell or repayment form. Each
' routine binds the shared form and browser through AssignForm with the stored user id, password
' and name, and calls InitializeAsync only when that call returns True. Every page step navigates
' or clicks, then awaits EdgeComplete before reading the body back through ExecuteScriptAsync, so
' each text check runs against the page just loaded. Outcomes go out through the shared result,
' mess, ReturnCd, FinishSW and FinishSWL fields rather than return values. Option Compare Text
' makes plain = comparisons, such as the market letters, ignore case.
Option Compare Text

Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms


Partial Public Class ClassKabucomE2
    Inherits ClassBase
    Implements IClassKabucomE2

    ''' <summary>
    ''' Logs out only when credentials are stored, the current URL is on the site's domain and the
    ''' page shows the logout text. After a logout it closes the form and blanks each Accounts entry
    ''' equal to account. FinishSWL is set to 1 on every way out.
    ''' </summary>
    Public Async Function logoutT() As Task

        Call DebugPrint("ClassKabucomE2::LogoutT R:000", "Log.txt")
        Try
            ' An empty user id or password skips straight to RR91, which only sets FinishSWL.
            If m_userid = "" Then GoTo RR91
            If m_pass = "" Then GoTo RR91

            ' When AssignForm returns False, InitializeAsync is skipped and the page already
            ' loaded is read as it is.
            If AssignForm("三菱UFJ eスマート証券", m_userid, m_pass, m_meigi, Me) = False Then GoTo RR

            Await InitializeAsync()

RR:

            ' ExecuteScriptAsync hands the HTML back JSON-encoded; after ConvHTML, all double
            ' quotes are stripped so the InStr checks below match plain text.
            Dim view As String = Replace(ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;")), ControlChars.Quote, "")
            Dim url As String = view2.CoreWebView2.Source
            ' Both conditions must hold; a page off the domain or without ログアウト is treated as not
            ' logged in, and nothing is navigated.
            If InStr(url, ".kabu.co.jp/", CompareMethod.Text) = 0 Or InStr(view, "ログアウト", CompareMethod.Text) = 0 Then
                GoTo RR91
            End If

            ' The cutoff result is joined to the domain and the LogOut.asp path to give the
            ' address navigated to.
            url = cutoff(url, "", ".kabu.co.jp/") & ".kabu.co.jp/Members/LogOut.asp"

            view2.CoreWebView2.Navigate(url)

            ' The page is stopped and the form closed only after EdgeComplete returns for 確認文.
            Await EdgeComplete(確認文)

            view2.Stop()
            Form.Close()

        Catch ex As Exception
            DebugPrint("ClassKabucomE2::logoutTT R:099", "Log.txt")
            ' An exception jumps straight to RR91, so the form-close and account blanking below
            ' are not reached on that path.
            GoTo RR91
        End Try

        Form.Close()
        ' Matching entries are set to "" rather than removed, so the list keeps its count and
        ' positions. Indexes run 0 to cnt-1, and an empty list makes no passes.
        If Accounts IsNot Nothing Then
            Dim cnt As Integer = Accounts.Count()
            For ii As Integer = 1 To cnt
                If Accounts(ii - 1) = account Then Accounts(ii - 1) = ""
            Next
        End If

RR91:
        ' Marks the logout as finished on every path, including missing credentials and
        ' exceptions.
        FinishSWL = 1
    End Function

    ''' <summary>
    ''' Prepares the browser for an order. After binding the form, it checks whether a home page is
    ''' showing; if so, it works out an order-page URL from the current one, navigates there, waits
    ''' for 該当社名, and reports through result and mess.
    ''' </summary>
    Public Async Function OrderEntryT(
                   ByVal aCode,
                   ByVal aMarket,
                   ByVal aNum,
                   ByVal a執行,
                   ByVal aValue,
                   ByVal a取引区分,
                   ByVal a発動後指値,
                   ByVal aトリガー対象,
                   ByVal aトリガー,
       ByVal aトリガー方向,
                   ByVal a追跡指値基準,
                   ByVal a時間指定,
                   ByVal a時間指定執行,
                   ByVal a時間指定指値,
                   ByVal a取消時間,
                   ByVal aUターン執行,
                   ByVal aUターン指値,
                   ByVal aUターントリガー対象,
                   ByVal aUターントリガー,
                   ByVal aUターントリガー方向,
                   ByVal aUターン発動後執行,
                   ByVal aUターン発動後指値,
                   ByVal aUターン指値基準,
                   ByVal aUターン追跡指値基準,
                   ByVal aUターン追跡指値方向,
                   ByVal aUターン追跡指値補正値,
                   ByVal a注文期限,
                  ByVal a口座) As Task

        Dim array(5) As Integer
        Dim str As String
        Dim url As String = ""
        Dim cnt As Integer
        Dim cnt2 As Integer
        Dim sw As Boolean
        Dim sdt As Date
        Dim edt As Date
        Dim window_title As String = ""
        Dim 遷移元URL As String
        Dim 遷移先URL As String
        Dim i As Integer

        Call DebugPrint("ClassKabucomE2::OrderEntryT:R000")
        '   最初に画面の初期化・その売買での初期処理
        If m_userid = "" Then GoTo TTRR91
        If m_pass = "" Then GoTo TTRR91

        If AssignForm("三菱UFJ eスマート証券", m_userid, m_pass, m_meigi, Me) = False Then GoTo TTRR

        Await InitializeAsync()
TTRR:
        ' Stops any load in progress so Source and DocumentTitle describe a settled page.
        view2.Stop()

        '   ホームが表示された場合は注文や訂正には行かねば
        url = view2.CoreWebView2.Source
        Call DebugPrint("ClassKabucomE2::OrderEntryT R001")
        遷移元URL = url
        遷移先URL = url
        window_title = view2.CoreWebView2.DocumentTitle()

        ' cnt is the position of Members/Home.asp in the URL, or of Members/MobileHome.asp when
        ' the first is absent. It is zero when neither appears: the block is then skipped and
        ' 遷移先URL stays the current URL.
        cnt = IIf(InStr(url, "Members/Home.asp", CompareMethod.Text) = 0, _
                    InStr(url, "Members/MobileHome.asp", CompareMethod.Text), _
                    InStr(url, "Members/Home.asp", CompareMethod.Text))

        If cnt > 0 Then
            sw = True
            sdt = DateTime.Now
            str = ""
            Call DebugPrint("ClassKabucomE2::OrderEntryT R012")

Yahoo1:
            遷移先URL = url
            ' When the browser has no source yet, the code waits for a load and re-reads the URL
            ' before using it as the source.
            If view2.Source = Nothing Then
                Await EdgeComplete(確認文)
                url = view2.CoreWebView2.Source
            End If

            遷移元URL = url

            Call DebugPrint("ClassKabucomE2::OrderEntryT R014 遷移元:" & 遷移元URL)

            ' Code 1001 sets a fixed destination and passes it, with the source URL, market and
            ' str, to an exchange helper whose return is kept in str.
            If aCode = "1001" Then
                遷移先URL = "https://trade.smbcnikko.co.jp/Tradeweb/tw/jp/trade/ORD0212SET"
                str = NikkoExchange(遷移元URL, 遷移先URL, aCode, aMarket, str)
            Else
                ' 日興のログイン後の処理
                Call DebugPrint("ClassKabucomE2::OrderEntryT R016")
                ' Other codes run the three input helpers in turn. The destination is first
                ' rebuilt from the source URL with /ORD0212SET; it is then replaced by each
                ' helper's return, so the awaited third helper decides it.
                Await Yahooinput1T()

                遷移先URL = "https://trade.nikkoeasy.co.jp/Tradeweb/tw/jp/trade/ORD0212"
                遷移先URL = cutoff(遷移元URL, "", "/ORD0111") & "/ORD0212SET"
                遷移先URL = Yahooinput2T(遷移元URL, 遷移先URL, aMarket)
                遷移先URL = Await Yahooinput3T(遷移元URL, 遷移先URL)

            End If

            Call DebugPrint("ClassKabucomE2::OrderEntryT R050")
        End If
        Call DebugPrint("ClassKabucomE2::OrderEntryT R090")

        ' For a String, <> Nothing compares against the empty string, so both Nothing and "" skip
        ' the navigation while the wait below still runs.
        If 遷移先URL <> Nothing Then ModuleUnion.view2.CoreWebView2.Navigate(遷移先URL)
MTTRR61:
        Call DebugPrint("ClassKabucomE2::OrderEntryT R600 遷移先URL:" & 遷移先URL)
        ' A ReturnCd of 1 after this wait counts as the order page appearing; any other value is
        ' reported as a timeout with result 0.
        Await ModuleUnion.EdgeComplete("該当社名")
        If ReturnCd = 1 Then
            result = 1
            mess = "成功"
        Else
            result = 0
            mess = "TimeOut(注文画面表示)"
        End If
MTTRR91:
        ' Copies FinishSWL into the 発注完了 field of the position entry before signalling completion.
        With map_position(i, 0)
            .発注完了 = FinishSWL
        End With
        FinishSW = 1
        ' Exit Function here means the TTRR91 block below is reached only by its GoTo.
        Exit Function

TTRR91:

        ' Missing credentials give result -1, then jump back to MTTRR91 so the completion flags
        ' are still set.
        Call DebugPrint("ClassKabucomE2::OrderEntryT R099")
        result = -1
        mess = "失敗(ログイン情報未設定)"
        GoTo MTTRR91
    End Function

    ''' <summary>
    ''' Closes a position: a cash holding on its sell page, a margin position on its repayment page,
    ''' both reached from the stock's detail page. The sign of aNum picks the side (negative buys
    ''' back a short). result and mess: 1 success, or test mode stopped at the confirmation page; 0
    ''' no such position, a bad execution or expiry, or the site refused the order; -1 a bad market
    ''' or a condition the site rejects; -2 a stop (login, page, password, exception). FinishSW is
    ''' set on every exit.
    ''' </summary>
    Public Async Function OrderExitT(aCode, aMarket, aNum, a執行, aValue, a取引区分, a発動後指値, aトリガー対象, aトリガー,
                                     aトリガー方向, a追跡指値基準, a時間指定, a時間指定執行, a時間指定指値, a取消時間, a注文期限) As Task
        Dim st As Integer
        Dim strMK As String
        Dim strMKNM As String
        Dim sideText As String
        Dim s2 As String
        Dim str As String

        DebugPrint("ClassKabucomE2::OrderExitT R:000", "Log.txt")

        ' InitializeAsync runs only when AssignForm returns True; otherwise the existing browser
        ' page is used.
        If AssignForm("三菱UFJ eスマート証券", m_userid, m_pass, m_meigi, Me) = True Then
            Await InitializeAsync()
        End If

        Try
            ' The market letter gives the site's Market parameter and the short name in the
            ' position rows; an empty market sends 0 and matches rows on "code/" alone.
            aMarket = ConvMarketCode(aMarket)
            ' With Option Compare Text, upper-case letters match here as well; any letter not
            ' listed stops with result -1 before any navigation.
            If aMarket = "t" Or aMarket = "q" Then
                strMKNM = "東京"
                strMK = "1"
            ElseIf aMarket = "o" Then
                strMKNM = "大阪"
                strMK = "2"
            ElseIf aMarket = "n" Then
                strMKNM = "名古"
                strMK = "3"
            ElseIf aMarket = "f" Then
                strMKNM = "福岡"
                strMK = "4"
            ElseIf aMarket = "s" Then
                strMKNM = "札幌"
                strMK = "5"
            ElseIf aMarket = "" Then
                strMKNM = ""
                strMK = "0"
            Else
                result = -1
                mess = "失敗(取引市場が不正です)"
                GoTo EXIT_SUB
            End If

            a取引区分 = Conv取引区分(a取引区分)
            ' A day-trade type stops with result 0 before any page is requested.
            If a取引区分 = "1日" Then
                result = 0
                mess = "エラー(ブラウザ版では日計り非対応)"
                GoTo EXIT_SUB
            End If
            a執行 = Conv執行条件(a執行, True)
            ' A missing price becomes 0 so the Str() calls and the zero checks below always have a
            ' number.
            If IsNothing(aValue) Then aValue = 0
            If IsNothing(a発動後指値) Then a発動後指値 = 0
            ' The side cell of the position row reads 買 for a short (bought back) and 売 for a long.
            sideText = IIf(aNum < 0, "買", "売")

            ' Login is judged only when the form is visible: no login-screen text and a URL on the
            ' site's domain. A hidden form always goes through LoginT.
            If Form.Visible = True Then
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                If InStr(html, "お客様ログイン画面", CompareMethod.Text) = 0 And InStr(view2.CoreWebView2.Source, ".kabu.co.jp/", CompareMethod.Text) > 0 Then
                    st = 1 'ログイン済み
                End If
            End If
            If st = 0 Then
                DebugPrint("ClassKabucomE2::OrderExitT R:001", "Log.txt")
                Await LoginT()
                ' LoginT reports through ReturnCd; anything but 1 ends with result -2, and mess is
                ' not set here.
                If ReturnCd <> 1 Then
                    result = -2
                    GoTo EXIT_SUB
                End If
                Await Sleep(m_option_sleep)
            End If

            DebugPrint("ClassKabucomE2::OrderExitT R:002", "Log.txt")
            s2 = cutoff(view2.CoreWebView2.Source, "", "kabu.co.jp", 1, 0, 0)
            ' The detail page is opened on the current host, with the code URL-escaped and the
            ' market number from above; code 7203 on market o gives StockCode=7203&Market=2.
            view2.CoreWebView2.Navigate(s2 & "kabu.co.jp/Light/TradeTool/StockDetail.asp?StockCode=" & Uri.EscapeDataString(aCode) & "&Market=" & strMK)
            Await EdgeComplete(確認文, 0, 0)
            Await Sleep(m_option_sleep)
            html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
            ' This no-data text means the code and market pair has no detail page, so the run
            ' stops with -2 and a dialog.
            If InStr(html, "選択された条件に該当するデータはありません", CompareMethod.Text) > 0 Then
                result = -2
                mess = "失敗(銘柄指定エラー)"
                DebugMsgBox("対象銘柄がありません", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                GoTo EXIT_SUB
            End If

            ' The first link to the cash sell list or to the margin repayment list is followed.
            str = IIf(a取引区分 = "現物", "stocks/stock/position/selllist", "stocks/margin/position/paymentlist")
            ' The script lower-cases each href and clicks the first link that contains the
            ' fragment. If none matches, nothing is clicked, and the heading checks below end in
            ' 建玉なし.
            Await view2.ExecuteScriptAsync("(function(h){var a=Array.from(document.getElementsByTagName('a')).find(function(e){return (e.href||'').toLowerCase().indexOf(h)>=0;});if(a)a.click();})('" & str & "');")
            Await EdgeComplete(確認文, 0, 0)
            Await Sleep(m_option_sleep)
            html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))

            DebugPrint("ClassKabucomE2::OrderExitT R:003", "Log.txt")
            ' st is reused here as the found-position flag.
            st = 0
            If a取引区分 = "現物" Then
                ' On the cash sell page a position is a cell holding "(code)".
                If InStr(html, "<b>売却方法設定</b>", CompareMethod.Text) > 0 And InStr(html, "(" & aCode & ")", CompareMethod.Text) > 0 Then st = 1
            Else
                ' On the position selection page, the view is first switched to per-stock display,
                ' and the row is then searched on the reloaded page.
                If InStr(html, "<b>建玉選択</b>", CompareMethod.Text) > 0 Then
                    Await DispatchByText("a", "[銘柄毎(一括返済)の表示に切替]", 1)
                    Await EdgeComplete(確認文, 0, 0)
                    Await Sleep(m_option_sleep)
                    ' The row holding "code/market name", a side cell reading sideText and 制度 or 一般
                    ' in the seventh cell after the code cell: its first 返済 link is clicked.
                    str = Await view2.ExecuteScriptAsync("(function(code,side,kind){var rows=Array.from(document.getElementsByTagName('tr'));" &
                        "for(var r=0;r<rows.length;r++){var c=Array.from(rows[r].cells);var i=c.findIndex(function(td){return td.innerHTML.indexOf(code)>=0;});" &
                        "if(i<0||!c.slice(i+1).some(function(td){return td.innerText.trim()===side;})||!c[i+7]||c[i+7].innerText.trim()!==kind)continue;" &
                        "var a=Array.from(rows[r].getElementsByTagName('a')).find(function(e){return e.innerHTML.indexOf('返済')>=0;});" &
                        "if(a){a.click();return 'clicked';}}return 'missing';})('" &
                        System.Web.HttpUtility.JavaScriptStringEncode(aCode & "/" & strMKNM) & "','" & sideText & "','" & IIf(a取引区分 = "制度", "制度", "一般") & "');")
                    ' ExecuteScriptAsync returns the script's string JSON-quoted, so "clicked"
                    ' arrives with its quotes. For example, code 7203, market o and aNum -100 look
                    ' for "7203/大阪" with side 買.
                    If str = """clicked""" Then
                        Await EdgeComplete(確認文, 0, 0)
                        Await Sleep(m_option_sleep)
                        html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
                    End If
                End If
                ' A position counts as found only if the repayment settings heading is showing,
                ' whether or not the click above happened.
                If InStr(html, "<b>返済方法設定</b>", CompareMethod.Text) > 0 Then st = 1
            End If
            If st = 0 Then
                DebugPrint("ClassKabucomE2::OrderExitT R:004", "Log.txt")
                result = 0
                mess = "建玉なし"
                GoTo EXIT_SUB
            End If

            ' Prices are pulled into the day's band the order page shows as "1,234円～1,534円".
            If m_option_指値自動調整 Then
                ' The first price band in the page is used. "1,234円～1,534円" gives 1534 as group 2
                ' and 1234 as group 1, and the upper bound is passed first.
                Dim band = System.Text.RegularExpressions.Regex.Match(html, "([\d,]+)円～([\d,]+)円")
                If band.Success Then
                    指値自動調整(aValue, a執行, aNum, Replace(band.Groups(2).Value, ",", ""), Replace(band.Groups(1).Value, ",", ""))
                    指値自動調整(a発動後指値, a執行, aNum, Replace(band.Groups(2).Value, ",", ""), Replace(band.Groups(1).Value, ",", ""))
                End If
            End If

            ' Each execution type is a list of (action, field, value) for SetAutoOrderFieldAsync,
            ' which throws when a control is missing. Only the quantity's magnitude is entered.
            Dim price As String = Trim(Str(aValue))
            Dim after As String = Trim(Str(a発動後指値))
            Dim f As New List(Of String())
            ' -300 is entered as "300"; the side is fixed by the row chosen, not by this field.
            f.Add({"input", "Quantity.Value", Trim(Str(Math.Abs(aNum)))})
            Select Case a執行
                Case "成行"
                    f.Add({"radio", "WebOrderType.Value", "NARIYUKI"})
                Case "寄成", "引成"
                    f.Add({"radio", "WebOrderType.Value", "OTHERORDER"})
                    ' 寄成 pairs NariyukiYori with the ZENBA session, and 引成 pairs NariyukiHike with
                    ' GOBA.
                    f.Add({"select", "OtherOrderType.OtherOrderType.Value", IIf(a執行 = "寄成", "NariyukiYori", "NariyukiHike")})
                    f.Add({"radio", "OtherOrderType.TradingSession.CommonSelect.Value", IIf(a執行 = "寄成", "ZENBA", "GOBA")})
                Case "指値"
                    f.Add({"radio", "WebOrderType.Value", "SASHINE"})
                    f.Add({"input", "Sashine.OrderPrice", price})
                Case "寄指", "引指", "指成", "不成"
                    f.Add({"radio", "WebOrderType.Value", "OTHERORDER"})
                    ' 寄指 maps to SashineYori and 引指 to SashineHike, while 指成 and 不成 both map to
                    ' SashineFunari. Only 寄指 uses the ZENBA session.
                    f.Add({"select", "OtherOrderType.OtherOrderType.Value", IIf(a執行 = "寄指", "SashineYori", IIf(a執行 = "引指", "SashineHike", "SashineFunari"))})
                    f.Add({"input", "OtherOrderType.OrderPrice", price})
                    f.Add({"radio", "OtherOrderType.TradingSession.CommonSelect.Value", IIf(a執行 = "寄指", "ZENBA", "GOBA")})
                Case "逆指"
                    ' A sell (positive quantity) triggers at or above the price, a buy below it; a
                    ' zero post-trigger price sends a market order after the trigger.
                    f.Add({"radio", "WebOrderType.Value", "GYAKUSASHINE"})
                    f.Add({"select", "GyakuSashine.TriggerPriceType.Value", "Stock"})
                    f.Add({"input", "GyakuSashine.TriggerPrice", price})
                    f.Add({"select", "GyakuSashine.UnderOrOver.Value", IIf(aNum > 0, "Over", "Under")})
                    f.Add({"radio", "GyakuSashine.AfterHitConditions.AfterHitFrontOrderType.Value", IIf(a発動後指値 <> 0, "SASHINE", "NARIYUKI")})
                    If a発動後指値 <> 0 Then f.Add({"input", "GyakuSashine.AfterHitConditions.AfterHitPrice", after})
                Case "Ｗ指値成行", "Ｗ指値", "Ｗ指値指値", "W指値成行", "W指値", "W指値指値", "Ｗ指値不成", "W指値不成"
                    ' 不成 keeps the limit until the close (後場) and takes the trigger price as the
                    ' post-trigger price when none is given; the others end at market for the 成行
                    ' variant or a zero post-trigger price.
                    Dim w As String = IIf(InStr(a執行, "不成") > 0, "Funari", "Sashine")
                    f.Add({"radio", "WebOrderType.Value", "WSASHINE"})
                    f.Add({"radio", "WSashine.SubPriceCondition.Value", UCase(w)})
                    f.Add({"input", "WSashine." & w & ".BeforeTriggerHitPrice", price})
                    If w = "Funari" Then f.Add({"radio", "WSashine.FunariTradingSession.CommonSelect.Value", "GOBA"})
                    ' 日経平均 maps to Nk225 and TOPIX to Topix; any other target is Stock. The
                    ' direction is Over only for 以上.
                    f.Add({"select", "WSashine." & w & ".TriggerPriceType.Value", IIf(aトリガー対象 = "日経平均", "Nk225", IIf(aトリガー対象 = "TOPIX", "Topix", "Stock"))})
                    f.Add({"input", "WSashine." & w & ".TriggerPrice", Trim(Str(aトリガー))})
                    f.Add({"select", "WSashine." & w & ".UnderOrOver.Value", IIf(aトリガー方向 = "以上", "Over", "Under")})
                    If w = "Funari" Then
                        f.Add({"input", "WSashine.Funari.AfterHitPrice", IIf(a発動後指値 = 0, Trim(Str(aトリガー)), after)})
                    ElseIf InStr(a執行, "成行") > 0 Or a発動後指値 = 0 Then
                        f.Add({"radio", "WSashine.SashineAfterHitOrderType.Value", "NARIYUKI"})
                    Else
                        f.Add({"radio", "WSashine.SashineAfterHitOrderType.Value", "SASHINE"})
                        f.Add({"input", "WSashine.Sashine.AfterHitPrice", after})
                    End If
                ' An unrecognised execution stops with result 0 and a dialog before any field is
                ' filled.
                Case Else
                    DebugPrint("ClassKabucomE2::OrderExitT R:005", "Log.txt")
                    result = 0
                    mess = "失敗(不正な執行)"
                    DebugMsgBox("不正な「執行」です。(" & a執行 & ")", MsgBoxStyle.Exclamation Or vbOKOnly, "")
                    GoTo EXIT_SUB
            End Select

            ' An expiry applies only to these types; the others, or no expiry, are day orders.
            If a注文期限 = "" Or (a執行 <> "成行" And a執行 <> "指値" And a執行 <> "逆指" And a執行 <> "Ｗ指値" And a執行 <> "Ｗ指値指値" And a執行 <> "Ｗ指値指成行") Then
                f.Add({"radio", "TimeLimitType.Value", "TOUJITU"})
            Else
                f.Add({"radio", "TimeLimitType.Value", "SHITEI"})
            End If
            ' Fields are set in the order they were added; a missing control throws into the Catch
            ' below.
            For Each x In f
                Await SetAutoOrderFieldAsync(x(0), "InputModel." & x(1), x(2))
            Next
            ' The expiry list is touched only when SHITEI was chosen.
            If a注文期限 <> "" And f.Last()(2) = "SHITEI" Then
                ' The first expiry option holding a注文期限 once its slashes are dropped is chosen.
                str = Await view2.ExecuteScriptAsync("(function(d){var s=document.getElementsByName('InputModel.ExpireDate.Value')[0];" &
                    "var o=s&&Array.from(s.options).find(function(o){return o.value.replace(/\//g,'').indexOf(d)>=0;});" &
                    "if(!o)return 'missing';s.value=o.value;s.dispatchEvent(new Event('change',{bubbles:true}));return 'ok';})('" &
                    System.Web.HttpUtility.JavaScriptStringEncode(a注文期限) & "');")
                ' Any reply but the JSON string "ok", such as "missing", stops with result 0.
                If str <> """ok""" Then
                    result = 0
                    mess = "失敗(期間指定エラー)"
                    GoTo EXIT_SUB
                End If
            End If

            DebugPrint("ClassKabucomE2::OrderExitT R:006", "Log.txt")
            ' B3 sends the form to the confirmation page; nothing is ordered yet.
            Await view2.ExecuteScriptAsync("e=document.querySelector('input[name=""B3""]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Await EdgeComplete(確認文, 0, 0)
            Await Sleep(m_option_sleep)
            html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))

            ' Only the confirmation heading goes on; each known error text has its own message.
            If InStr(html, IIf(a取引区分 = "現物", "<b>売却確認画面</b>", "<b>返済確認画面</b>"), CompareMethod.Text) = 0 Then
                ' Each row holds the text to find, its result code and its message. Rows are tried
                ' in order and the first match wins; for example, 呼値エラー gives 0 and 失敗(呼値エラー).
                Dim errs(,) As String = {{"即座に市場に発注されてしまいますので", "-1", "失敗(即ビンゴエラー)"},
                                         {"入力内容が正しくありません。", "-1", ""},
                                         {"指定株価が時価または、", "-1", "失敗(即時約定逆指値)"},
                                         {"数量は単位株の倍数で入力して下さい。", "-1", "失敗(売買単位不正)"},
                                         {"値幅制限エラー", "0", "失敗(値幅制限エラー)"},
                                         {"呼値エラー", "0", "失敗(呼値エラー)"},
                                         {"指定株価が時価or基準値以下", "0", "失敗(指定株価が時価or基準値以下)"}}
                ' These defaults stand when no row matches.
                result = 0
                mess = "失敗(発注条件指定エラー)"
                For n As Integer = 0 To errs.GetUpperBound(0)
                    If InStr(html, errs(n, 0), CompareMethod.Text) > 0 Then
                        result = CInt(errs(n, 1))
                        mess = errs(n, 2)
                        Exit For
                    End If
                Next
                ' The site's own validation message, from the summary box.
                If mess = "" Then
                    ' Only an empty message reaches here, from the 入力内容 row (result -1). The
                    ' summary box's text is used, or 入力データエラー4 when the box is absent or empty.
                    str = cutoff(html, "<div Class=""validation-summary-errors"">", "<", 1, 0, 0)
                    mess = IIf(str <> "", "失敗(" & str & ")", "失敗(入力データエラー4)")
                End If
                GoTo EXIT_SUB
            End If

            ' Test mode ends at the confirmation page with result 1, before the password is
            ' entered or anything is submitted.
            If m_option_Testmode Then
                DebugPrint("ClassKabucomE2::OrderExitT R:007", "Log.txt")
                result = 1
                mess = "テスト成功"
                GoTo EXIT_SUB
            End If

            ' The password field is named differently on the cash and margin confirmation pages.
            If Await SetOrderPasswordAsync(IIf(a取引区分 = "現物", "InputSellModel.PasswordForm.Password", "InputModel.PasswordForm.Password")) = False Then
                result = -2
                GoTo EXIT_SUB
            End If
            ' The second B3 click submits the order; the wait targets the 受付番号 text that a placed
            ' order shows.
            Await view2.ExecuteScriptAsync("e=document.querySelector('input[name=""B3""]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Await EdgeComplete("受付番号", 0, 0)
            Await Sleep(m_option_sleep)
            html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))

            DebugPrint("ClassKabucomE2::OrderExitT R:008", "Log.txt")
            ' Only the thank-you text means the order is placed; a wrong password stops with a dialog.
            If InStr(html, "ご注文ありがとうございました", CompareMethod.Text) > 0 Then
                result = 1
                mess = "成功"
            ElseIf InStr(html, "パスワードが間違っています", CompareMethod.Text) > 0 Then
                result = -2
                mess = "失敗(取引暗証番号不正)"
                DebugMsgBox("取引暗証番号が間違っています", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
            Else
                result = 0
                mess = "失敗(0005)"
            End If

        Catch ex As Exception
            DebugPrint("ClassKabucomE2::OrderExitT R:099", "Log.txt")
            ' ReturnCd is set to 8 and mess comes from HandleOrderException; result keeps whatever
            ' value it held when the exception was raised.
            ReturnCd = 8
            mess = HandleOrderException("OrderExitT", "手仕舞い処理", ex, True, True)
        End Try
' Every path, including exceptions, ends here.
EXIT_SUB:
        DebugPrint("ClassKabucomE2::OrderExitT R:010", "Log.txt")
        ' FinishSW is raised after every path, so a caller polling it sees completion even after
        ' an exception.
        FinishSW = 1
    End Function


End Class
