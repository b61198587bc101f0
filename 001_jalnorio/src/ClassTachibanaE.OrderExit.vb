' Places an exit order for a cash or margin holding by driving a broker web page in a WebView2
' control: it checks the arguments, makes sure a session is open, opens the cash-sell or repayment
' menu, finds the holding, fills in the order form and submits it. All page work goes through
' injected JavaScript, and each step waits on EdgeComplete and Sleep before reading the page back.
' The outcome goes into the shared fields result and mess: 1 means accepted or test success, 0
' means no order (no holding, too few shares, timeout), -1 means bad arguments and -2 means login
' failure, cancellation or an exception. Every path sets FinishSW to 1 at the end. Option Compare
' Text makes the =, Like, Select Case and default InStr string comparisons below case-insensitive.
Option Compare Text

Imports System.Windows.Forms.VisualStyles.VisualStyleElement.StartPanel
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json.Linq

Partial Public Class ClassTachibanaE

    Inherits ClassBase
    Implements IClassTachibanaE
    ''' <summary>
    ''' A positive aNum closes a 売建 position and a negative one closes a 買建 position, and only its
    ''' absolute value is sent as the quantity. a執行, aMarket and a取引区分 are rewritten to their
    ''' converted forms along the way. aValue, a発動後指値 and aOCOValue are the prices, and a注文期限 is the
    ''' expiry, where "" or 当日 keeps the page default.
    ''' </summary>
    Public Async Function OrderExitT(aCode, aMarket, aNum, a執行, aValue, a取引区分, a発動後指値, aOCO執行, aOCOValue, a注文期限) As Task
        DebugPrint("ClassTachibanaE::OrderExitT R:000", "Log.txt")

        ' InitializeAsync runs only when AssignForm reports True, so the WebView is prepared
        ' before any script is injected.
        If AssignForm("立花", m_userid, m_pass, m_meigi, Me) = True Then
            Await InitializeAsync()
        End If

        Dim i As Object
        Dim sourceUrl As String

        mess = ""
        ' A zero quantity is rejected before the page is touched. Otherwise result starts at 0, so
        ' any early exit that sets nothing reports "no order".
        If aNum = 0 Then
            mess = "エラー(株数が0)"
            result = -1
            GoTo OrderExitExit
        Else
            result = 0
        End If

        Dim 逆指有り As String
        ' 逆指有り is the index of the form section used later for orderSuryou, orderExpireDay and
        ' secondPassword: "0" normal, "1" stop order, "2" OCO. It is taken from the raw a執行,
        ' before conversion.
        Select Case a執行
            Case "逆指"
                逆指有り = "1"
            Case "OCO"
                逆指有り = "2"
            Case Else
                逆指有り = "0"
        End Select


        Dim txtC As String = ""
        ' An empty market is accepted only for a cash (現物) exit, where txtC stays "" and the row
        ' pattern below then matches any market. Codes t and q both map to 東証, and any other
        ' unknown code fails with -1.
        aMarket = ConvMarketCode(aMarket)
        If aMarket = "" Then
            If a取引区分 = "現物" Then
                txtC = ""
            Else
                result = -1
                mess = "失敗(市場が指定されていません)"
                GoTo OrderExitExit
            End If
        Else
            If aMarket = "t" Or aMarket = "q" Then
                txtC = "東証"
            ElseIf aMarket = "n" Then
                txtC = "名証"
            ElseIf aMarket = "f" Then
                txtC = "福証"
            ElseIf aMarket = "s" Then
                txtC = "札商"
            Else
                result = -1
                mess = "失敗(市場指定エラー)"
                GoTo OrderExitExit
            End If
        End If
        ' An empty trade type after conversion falls back to 制度, which is also the fixed txtM used
        ' in the row pattern.
        a取引区分 = Conv取引区分(a取引区分)
        If a取引区分 = "" Then
            a取引区分 = "制度"
        End If
        Dim txtM As Object = "制度"
        Dim txtS As Object

        ' txtS is the position side text that the repayment row must contain, chosen by the sign
        ' of aNum.
        If aNum > 0 Then
            txtS = "売建"
        Else
            txtS = "買建"
        End If

        a執行 = Conv執行条件(a執行, True)

        ' Any spelling of OCO is normalised to "OCO", because the later Select Case and If tests
        ' compare against that literal.
        If a執行 = "ＯＣＯ" Or a執行 = "OCO" Or a執行 = "ｏｃｏ" Or a執行 = "oco" Then a執行 = "OCO"

        ' A null or DBNull price becomes 0, so the later "<> 0" tests and Str() calls see a
        ' number.
        If IsDBNull(aValue) = True Or IsNothing(aValue) = True Then
            aValue = 0
        End If

        Try
            Dim RetStr As String
            Dim RetCd As Integer
            Dim hani As Integer
            Dim 保有数 As Integer
            Dim j As Integer

            Dim BusyIndexX As Integer


            RetCd = 0

            ' The existing session is trusted only when the form is visible, the body lacks the
            ' login prompt text and the current URL is under the e-shiten host. Otherwise RetCd
            ' stays 0 and a fresh login follows.
            If Form.Visible = True Then

                RetStr = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                sourceUrl = view2.CoreWebView2.Source
                If InStr(RetStr, "e支店証券口座にログイン", vbTextCompare) = 0 And InStr(sourceUrl, "https://tr2.e-shiten.jp/", vbTextCompare) > 0 Then
                    RetCd = 1
                End If
            End If

            If RetCd = 1 Then

                DebugPrint("ClassTachibanaE::OrderExitT R:001", "Log.txt")

                ' The 株式 menu is opened by dispatching a synthetic click on the parent of its
                ' image. If 商品案内 is then missing from the page, the session is treated as lost and
                ' RetCd falls back to 0.
                Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""株式""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Await EdgeComplete(確認文, 0, 0)

                Await Sleep(m_option_sleep)

                RetStr = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                If InStr(RetStr, "商品案内", vbTextCompare) = 0 Then
                    RetCd = 0
                End If
            End If

            If RetCd = 0 Then

                DebugPrint("ClassTachibanaE::OrderRebzokuT R:002", "Log.txt")

                ' After a fresh login, the same 株式 menu click is repeated so both paths reach the
                ' same page before the order menu.
                Await LoginT()

                ' ReturnCd 8, 9, -1 and -2 from LoginT all abort with -2.
                If ReturnCd = ResultCode.ERROR_LOGIN Then
                    result = -2
                    GoTo OrderExitExit
                End If

                If ReturnCd = ResultCode.ERROR_LOGIN_TIMEOUT Or ReturnCd = -1 Or ReturnCd = -2 Then
                    result = -2
                    GoTo OrderExitExit
                End If


                Await Sleep(m_option_sleep)

                Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""株式""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Await EdgeComplete("商品案内", 0, 0)

                Await Sleep(m_option_sleep)

            End If

            ' Cash holdings use the 売付注文はこちら link. For margin, a missing 返済注文はこちら link ends the
            ' call with result 0 and an empty mess.
            If a取引区分 = "現物" Then

                DebugPrint("ClassTachibanaE::OrderExitT R:003", "Log.txt")

                Await DispatchByText("a", "売付注文はこちら", 1)

            Else

                RetStr = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                If InStr(RetStr, "返済注文はこちら", vbTextCompare) = 0 Then
                    GoTo OrderExitExit
                End If

                DebugPrint("ClassTachibanaE::OrderExitT R:004", "Log.txt")

                Await DispatchByText("a", "返済注文はこちら", 1)

            End If

            DebugPrint("ClassTachibanaE::OrderExitT R:005", "Log.txt")

            Await EdgeComplete("", 0, 0)

            Await Sleep(m_option_sleep)

            ' When ReturnCd is 8, Check_ErrorDisplay is consulted: any errmess aborts with -2 and
            ' a message box. When ReturnCd is 9, the call ends with result 0 as a display timeout.
            If ReturnCd = 8 Then

                DebugPrint("ClassTachibanaE::OrderExitT R:006", "Log.txt")

                Await Check_ErrorDisplay()

                If errmess = "" Then
                Else
                    mess = errmess
                    result = -2
                    DebugMsgBox("注文メニューに移動できません。メンテナンス時間の可能性があります。処理を中断します。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    GoTo OrderExitExit
                End If
            Else
                If ReturnCd = 9 Then
                    DebugPrint("ClassTachibanaE::OrderExitT R:007", "Log.txt")
                    result = 0
                    mess = "TimeOut(注文画面表示)"
                    GoTo OrderExitExit
                End If

            End If

            DebugPrint("ClassTachibanaE::OrderExitT R:008", "Log.txt")

            ' Backslashes are doubled before quotes are escaped, so the inserted \ is not escaped
            ' again. For example a'b becomes a\'b inside the single-quoted JavaScript literal.
            RetStr = Await view2.ExecuteScriptAsync("document.querySelector('input[name=""issueCode""]').value='" + Replace(Replace(CStr(aCode), "\", "\\"), "'", "\'") + "';")

            Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""実行""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

            Await EdgeComplete(確認文, 0, 0)

            Await Sleep(m_option_sleep)

            DebugPrint("ClassTachibanaE::OrderExitT R:010", "Log.txt")

            RetStr = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;")
            ' The "no data" text after the code search means nothing is held, so the call ends
            ' with result 0 rather than as an error.
            If InStr(ConvHTML(RetStr), "表示対象データはございません", CompareMethod.Text) > 0 Then

                DebugPrint("ClassTachibanaE::OrderExitT R:011", "Log.txt")

                result = 0
                If a取引区分 = "現物" Then
                    mess = "失敗(保有株式なし)"
                Else
                    mess = "失敗(保有建玉なし)"
                End If
                GoTo OrderExitExit
            End If

            If a取引区分 = "現物" Then

                DebugPrint("ClassTachibanaE::OrderExitT R:012", "Log.txt")

                Await DispatchByText("a", "売付", 1)

            Else

                DebugPrint("ClassTachibanaE::OrderExitT R:013", "Log.txt")

                ' The row count returns as JSON text and converts to an Integer on assignment. Row
                ' 1 is skipped as the header, and querySelectorAll is zero-based, so index hani-1
                ' reads row hani.
                j = Await view2.ExecuteScriptAsync("document.querySelectorAll('table.list.chrome tr').length;")
                保有数 = j

                For hani = 2 To 保有数

                    Me.txt = Await view2.ExecuteScriptAsync("document.querySelectorAll('table.list.chrome tr')[" & hani - 1 & "].innerText;")
                    ' Each value must appear in order in the row text. For example, code 7203 on
                    ' 東証 closing a 売建 position gives the pattern *7203*東証*売建*制度*.
                    If Me.txt Like "*" + CStr(aCode) + "*" + txtC + "*" + txtS + "*" + txtM + "*" Then
                        Exit For
                    End If
                Next

                ' If the loop finishes without Exit For, hani ends at 保有数+1, which marks that no
                ' row matched. A match instead leaves hani on the row whose link is clicked next.
                If hani > 保有数 Then

                    result = 0
                    If a取引区分 = "現物" Then
                        mess = "失敗(保有株式なし)"
                    Else
                        mess = "失敗(保有建玉なし)"
                    End If
                    GoTo OrderExitExit
                End If

                Await view2.ExecuteScriptAsync("e=document.querySelector('table.list.chrome tr:nth-child(" & hani & ") a');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

            End If

            DebugPrint("ClassTachibanaE::OrderExitT R:014", "Log.txt")

            Await EdgeComplete("コード/市場", 0, 0)

            Await Sleep(m_option_sleep)

            DebugPrint("ClassTachibanaE::OrderExitT R:015", "Log.txt")

            ' Price auto-adjustment runs only when the option is on and a price or a trigger-after
            ' price is non-zero. The bounds come from the DSPH cell.
            If m_option_指値自動調整 And ((IsDBNull(aValue) = False AndAlso aValue <> 0) OrElse (IsDBNull(a発動後指値) = False AndAlso a発動後指値 <> 0)) Then

                DebugPrint("ClassTachibanaE::OrderExitT R:016", "Log.txt")

                Dim dai, dao As Double

                ' dao is parsed from the cutoff ending at 円, and dai from the cutoff between ～ and
                ' 円, with commas and JSON quotes removed. A bound that does not parse keeps its
                ' default of 0 or 999999999, which leaves that side open.
                dai = 999999999
                dao = 0
                Me.txt = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('td#DSPH').innerText;")
                Dim tx As String
                tx = Me.txt
                tx = Replace(Replace(cutoff(tx, "", "円", 1, 0, 0), "\t", ""), """", "")
                tx = Trim(Trimz(tx))
                tx = Replace(tx, ",", "")
                tx = Replace(tx, """", "")
                If IsNumeric(tx) = True Then
                    dao = CDbl(tx)
                End If

                tx = Me.txt
                tx = cutoff(tx, "～", "円", 1, 0, 0)
                tx = Trim(Trimz(tx))
                tx = Replace(tx, ",", "")
                tx = Replace(tx, """", "")
                If IsNumeric(tx) = True Then
                    dai = CDbl(tx)
                End If

                ' Only the execution types listed here are adjusted. Market-type orders pass
                ' through with their prices untouched.
                Select Case a執行
                    Case "指値", "寄指", "引指", "指成", "不成"
                        Call 指値自動調整(aValue, a執行, aNum, dai, dao)
                    Case "逆指"
                        Call 逆指値自動調整(aValue, a発動後指値, a執行, aNum, dai, dao)
                    Case "OCO"
                        Call OCO自動調整(aValue, aOCOValue, a発動後指値, a執行, aNum, dai, dao)
                End Select
            End If

            ' Stop and OCO orders live on their own tabs (#tab2 and #tab3), which must be shown by
            ' clicking their images before those fields are filled.
            If a執行 = "逆指" Then

                DebugPrint("ClassTachibanaE::OrderExitT R:017", "Log.txt")

                Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""逆指値""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Await Sleep(m_option_sleep)

            ElseIf a執行 = "OCO" Then

                DebugPrint("ClassTachibanaE::OrderExitT R:018", "Log.txt")

                Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""通常+逆指値""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Await Sleep(m_option_sleep)

            End If

            DebugPrint("ClassTachibanaE::OrderExitT R:019", "Log.txt")

            Me.txt = Await view2.CoreWebView2.ExecuteScriptAsync("e=document.querySelector('body');e.innerText;")

            ' The available quantity is parsed from the 可能株数 text. A non-numeric result counts as
            ' 0, so any request then fails with 建玉不足 and result 0.
            i = cutoff(Me.txt, "可能株数:", "株", 1, 0, 0)

            If IsNumeric(i) Then
                保有数 = CInt(i)
            Else
                保有数 = 0
            End If

            DebugPrint("ClassTachibanaE::OrderExitT R:020", "Log.txt")

            If aNum = 0 Then
                mess = "失敗(数量が指定されていません。)"
                result = -1
                GoTo OrderExitExit
            End If

            If Math.Abs(aNum) > 保有数 Then
                mess = "失敗(建玉不足)"
                result = 0
                GoTo OrderExitExit
            End If

            Dim 一般数 As Integer

            一般数 = Math.Abs(aNum)
            ' A partial exit allocates the quantity across individual lots in the 個別 list, in row
            ' order. For example, a request for 300 with lots of 200 and 200 puts 200 on row 2 and
            ' 100 on row 3, then stops.
            If 一般数 < 保有数 Then

                DebugPrint("ClassTachibanaE::OrderExitT R:021", "Log.txt")

                Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""個別""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Await EdgeComplete("建日", 0, 0)

                Await Sleep(100)

                j = Await view2.ExecuteScriptAsync("document.querySelectorAll('#tategyokuList tr').length;")
                BusyIndexX = j

                For hani = 2 To BusyIndexX
                    Me.txt = Await view2.ExecuteScriptAsync("document.querySelector('#tategyokuList tr:nth-child(" & hani & ")>td:nth-child(4)').innerText;")
                    Dim 金額 As String = Me.txt
                    Dim 建玉詳細現物数 As Integer
                    ' The cell text comes back as a JSON string, so the lot size is cut from its
                    ' opening quote up to 株. A lot that does not parse counts as 0 and receives 0
                    ' shares.
                    Dim n As Object = cutoff(金額, """", "株", 1, 0, 0)
                    If IsNumeric(n) Then
                        建玉詳細現物数 = n
                    Else
                        建玉詳細現物数 = 0
                    End If

                    ' Field names use hani-1, so table row 2 maps to orderSuryouKobetu1 and
                    ' tatebiZyuni1. The priority field is set to the same number, and onchange is
                    ' fired after each value so the page recalculates.
                    Dim elemnam1 As String = "orderSuryouKobetu" & (hani - 1)
                    Dim elemnam2 As String = "tatebiZyuni" & (hani - 1)
                    If 一般数 > 建玉詳細現物数 Then
                        Await view2.ExecuteScriptAsync("document.getElementsByName('" & elemnam1 & "')[0].value='" & 建玉詳細現物数 & "';")
                        Await view2.ExecuteScriptAsync("document.getElementsByName('" & elemnam1 & "')[0].onchange();")

                        一般数 = 一般数 - 建玉詳細現物数
                    Else
                        Await view2.ExecuteScriptAsync("document.getElementsByName('" & elemnam1 & "')[0].value='" & 一般数 & "';")
                        Await view2.ExecuteScriptAsync("document.getElementsByName('" & elemnam1 & "')[0].onchange();")

                        一般数 = 0
                    End If
                    Await view2.ExecuteScriptAsync("document.getElementsByName('" & elemnam2 & "')[0].value='" & (hani - 1) & "';")
                    Await view2.ExecuteScriptAsync("document.getElementsByName('" & elemnam2 & "')[0].onchange();")

                    If 一般数 = 0 Then
                        Exit For
                    End If
                Next
            End If

            DebugPrint("ClassTachibanaE::OrderExitT R:022", "Log.txt")

            ' The total quantity is always written, even after lot allocation, into the
            ' orderSuryou field of the section chosen by 逆指有り.
            Await view2.ExecuteScriptAsync("document.getElementsByName('orderSuryou')[" & 逆指有り & "].value='" & Math.Abs(aNum) & "';")

            ' orderPriceKubun index 1 selects a market order and index 0 a limit order. The
            ' sikkouZyouken option position (1 to 4) picks the execution condition. Trim removes
            ' the leading space that Str puts before a positive number.
            Select Case a執行
                Case "成行"
                    Await view2.ExecuteScriptAsync("document.querySelectorAll('#tab1 input[name=""orderPriceKubun""]')[1].checked = true;")
                    Await view2.ExecuteScriptAsync("document.querySelector('#tab1 select[name=""sikkouZyouken""]>option:nth-child(1)').selected=true;")

                Case "寄成"
                    Await view2.ExecuteScriptAsync("document.querySelectorAll('#tab1 input[name=""orderPriceKubun""]')[1].checked = true;")
                    Await view2.ExecuteScriptAsync("document.querySelector('#tab1 select[name=""sikkouZyouken""]>option:nth-child(2)').selected=true;")

                Case "引成"
                    Await view2.ExecuteScriptAsync("document.querySelectorAll('#tab1 input[name=""orderPriceKubun""]')[1].checked = true;")
                    Await view2.ExecuteScriptAsync("document.querySelector('#tab1 select[name=""sikkouZyouken""]>option:nth-child(3)').selected=true;")

                Case "指値"
                    Await view2.ExecuteScriptAsync("document.querySelectorAll('#tab1 input[name=""orderPriceKubun""]')[0].checked = true;")
                    Await view2.ExecuteScriptAsync("document.querySelector('#tab1 input[name=""orderPrice""]').value = '" & Trim(Str(aValue)) & "';")
                    Await view2.ExecuteScriptAsync("document.querySelector('#tab1 select[name=""sikkouZyouken""]>option:nth-child(1)').selected=true;")

                Case "不成", "指成"
                    Await view2.ExecuteScriptAsync("document.querySelectorAll('#tab1 input[name=""orderPriceKubun""]')[0].checked = true;")
                    Await view2.ExecuteScriptAsync("document.querySelector('#tab1 input[name=""orderPrice""]').value = '" & Trim(Str(aValue)) & "';")
                    Await view2.ExecuteScriptAsync("document.querySelector('#tab1 select[name=""sikkouZyouken""]>option:nth-child(4)').selected=true;")

                Case "寄指"

                    Await view2.ExecuteScriptAsync("document.querySelectorAll('#tab1 input[name=""orderPriceKubun""]')[0].checked = true;")
                    Await view2.ExecuteScriptAsync("document.querySelector('#tab1 input[name=""orderPrice""]').value = '" & Trim(Str(aValue)) & "';")
                    Await view2.ExecuteScriptAsync("document.querySelector('#tab1 select[name=""sikkouZyouken""]>option:nth-child(2)').selected=true;")

                Case "引指"

                    Await view2.ExecuteScriptAsync("document.querySelectorAll('#tab1 input[name=""orderPriceKubun""]')[0].checked = true;")
                    Await view2.ExecuteScriptAsync("document.querySelector('#tab1 input[name=""orderPrice""]').value = '" & Trim(Str(aValue)) & "';")
                    Await view2.ExecuteScriptAsync("document.querySelector('#tab1 select[name=""sikkouZyouken""]>option:nth-child(3)').selected=true;")

                Case "逆指"
                    Await view2.ExecuteScriptAsync("document.querySelector('#tab2 input[name=""gyakusasiZyoukenPrice""]').value = '" & Trim(Str(aValue)) & "';")

                    ' A positive trigger-after price makes the stop a limit order at that price.
                    ' Otherwise the second price choice is checked and no price is written.
                    If a発動後指値 > 0 Then
                        Await view2.ExecuteScriptAsync("document.querySelectorAll('#tab2 input[name=""gyakusasiPriceKubun""]')[0].checked = true;")
                        Await view2.ExecuteScriptAsync("document.querySelector('#tab2 input[name=""gyakusasiOrderPrice""]').value = '" & Trim(Str(a発動後指値)) & "';")
                    Else
                        Await view2.ExecuteScriptAsync("document.querySelectorAll('#tab2 input[name=""gyakusasiPriceKubun""]')[1].checked = true;")
                    End If

                Case "OCO"
                    Await view2.ExecuteScriptAsync("document.querySelector('#tab3 input[name=""orderPrice""]').value = '" & Trim(Str(aValue)) & "';")

                    ' An empty OCO execution is treated as 指値. Only 指値 and 不成 are accepted, and
                    ' any other value fails with -1 after part of the form is already filled.
                    If aOCO執行 = "指値" Or aOCO執行 = "" Then
                        Await view2.ExecuteScriptAsync("document.querySelector('#tab3 select[name=""sikkouZyouken""]>option:nth-child(1)').selected=true;")

                    ElseIf aOCO執行 = "不成" Then
                        Await view2.ExecuteScriptAsync("document.querySelector('#tab3 select[name=""sikkouZyouken""]>option:nth-child(2)').selected=true;")

                    Else
                        result = -1
                        mess = "失敗(不正なOCO執行)"
                        GoTo OrderExitExit
                    End If

                    Await view2.ExecuteScriptAsync("document.querySelector('#tab3 input[name=""gyakusasiZyoukenPrice""]').value = '" & Trim(Str(aOCOValue)) & "';")

                    If a発動後指値 > 0 Then
                        Await view2.ExecuteScriptAsync("document.querySelectorAll('#tab3 input[name=""gyakusasiPriceKubun""]')[0].checked = true;")
                        Await view2.ExecuteScriptAsync("document.querySelector('#tab3 input[name=""gyakusasiOrderPrice""]').value = '" & Trim(Str(a発動後指値)) & "';")

                    Else
                        Await view2.ExecuteScriptAsync("document.querySelectorAll('#tab3 input[name=""gyakusasiPriceKubun""]')[1].checked = true;")
                    End If

                Case Else
                    result = -1
                    mess = "失敗(不正な執行)"
                    GoTo OrderExitExit
            End Select

            DebugPrint("ClassTachibanaE::OrderExitT R:023", "Log.txt")

            ' A blank or 当日 expiry leaves the page default. Any other value must equal one of the
            ' option values of the section's orderExpireDay select, with the JSON quotes removed,
            ' or the call fails with -1.
            If a注文期限 = "" Or a注文期限 = "当日" Then
                DebugPrint("ClassTachibanaE::OrderExitT R:024", "Log.txt")
                GoTo notspecified
            End If

            DebugPrint("ClassTachibanaE::OrderExitT R:025", "Log.txt")

            j = Await view2.ExecuteScriptAsync("document.querySelectorAll('select[name=""orderExpireDay""]')[" & 逆指有り & "].length;")
            BusyIndexX = j

            For hani = 1 To BusyIndexX
                Me.txt = Await view2.ExecuteScriptAsync("document.querySelectorAll('select[name=""orderExpireDay""]')[" & 逆指有り & "][" & (hani - 1) & "].value;")

                If a注文期限 = Replace(Me.txt, """", "") Then
                    Await view2.ExecuteScriptAsync("document.querySelectorAll('select[name=""orderExpireDay""]')[" & 逆指有り & "][" & (hani - 1) & "].selected=true;")
                    Exit For
                End If
            Next

            If hani > BusyIndexX Then
                result = -1
                mess = "失敗(注文期限エラー)"
                GoTo OrderExitExit
            End If

notspecified:

            DebugPrint("ClassTachibanaE::OrderExitT R:026", "Log.txt")

            ' The second password is escaped for a JavaScript string literal before injection.
            Await view2.ExecuteScriptAsync("document.getElementsByName('secondPassword')[" & 逆指有り & "].value = '" + EscapeJavaScriptString(ClassTachibanaE.m_pin) + "';")

            DebugPrint("ClassTachibanaE::OrderExitT R:027", "Log.txt")

            Me.txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")

            ' The three skipConfirmation controls are clicked only when their label text is on the
            ' page. Each click toggles the control.
            If InStr(Me.txt, "確認画面を省略する", vbTextCompare) > 0 Then
                Await view2.ExecuteScriptAsync("document.getElementsByName('skipConfirmation')[0].click();")

                Await view2.ExecuteScriptAsync("document.getElementsByName('skipConfirmation')[1].click();")

                Await view2.ExecuteScriptAsync("document.getElementsByName('skipConfirmation')[2].click();")

            End If

            DebugPrint("ClassTachibanaE::OrderExitT R:028", "Log.txt")

            ' The submit button id follows the order type, which matches the tab that was filled.
            Dim クラス As String = ""
            If a執行 = "逆指" Then
                クラス = "orderButtonB"
            ElseIf a執行 = "OCO" Then
                クラス = "orderButtonC"
            Else
                クラス = "orderButtonA"
            End If
            Await view2.ExecuteScriptAsync("document.querySelector('#" & クラス & "').click();")

            Await EdgeComplete(確認文, 0, 0)

            Await Sleep(m_option_sleep)

            DebugPrint("ClassTachibanaE::OrderExitT R:029", "Log.txt")

            ' The loop polls until the confirmation page text appears. An errorMessageArea that
            ' reads as an empty JSON string or null is treated as no error.
            Dim sw As Object = New Stopwatch
            sw.Restart()
            Do
                Me.txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")
                If InStr(Me.txt, "注文内容をご確認", vbTextCompare) Then

                    DebugPrint("ClassTachibanaE::OrderExitT R:030", "Log.txt")

                    Exit Do
                End If

                Me.errmess = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('#errorMessageArea').innerText;")

                If errmess <> """""" And errmess <> "null" Then
                    ' Error_Check1 fills result and mess from the page message. Any result other
                    ' than 1 ends the call with that result, and otherwise polling continues until
                    ' m_option_timeout.
                    Error_Check1(errmess, result, mess)
                    If result <> 1 Then

                        DebugPrint("ClassTachibanaE::OrderExitT R:031", "Log.txt")

                        GoTo OrderExitExit
                    End If
                End If

                If sw.ElapsedMilliseconds > m_option_timeout Then

                    DebugPrint("ClassTachibanaE::OrderExitT R:032", "Log.txt")

                    mess = "失敗(注文確認エラー)"
                    result = 0
                    GoTo OrderExitExit
                End If
            Loop

            ' With visual confirmation on, a cancel by the user aborts with -2 before anything is
            ' sent.
            If m_option_OrderVisualConfirm = True Then
                DebugPrint("ClassTachibanaE::OrderExitT 注文目視確認", "Log.txt")
                If Await ConfirmOrderVisualAsync(32) = False Then
                    DebugPrint("ClassTachibanaE::OrderExitT 注文目視確認キャンセル", "Log.txt")
                    mess = "中断(注文目視確認キャンセル)"
                    result = -2
                    GoTo OrderExitExit
                End If
            End If

            ' Test mode stops on the confirmation page and reports success without pressing 注文発注.
            If m_option_Testmode = True Then
                result = 1
                mess = "テスト成功"

                DebugPrint("ClassTachibanaE::OrderExitT R:033", "Log.txt")

                GoTo OrderExitExit
            End If

            DebugPrint("ClassTachibanaE::OrderExitT R:034", "Log.txt")

            sw.Restart()

            ' 注文発注 is clicked once. Each pass then checks for acceptance, an error or the timeout.
            Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""注文発注""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            ' Each pass waits for the page and checks for either acceptance wording. An error that
            ' Error_Check1 does not mark as 1 is reported with result 0.
            Do

                Await EdgeComplete(確認文, 0, 0)

                Await Sleep(m_option_sleep)

                Me.txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")

                If InStr(Me.txt, "受付ました", vbTextCompare) > 0 Or InStr(Me.txt, "受け付けました", vbTextCompare) > 0 Then

                    DebugPrint("ClassTachibanaE::OrderExitT R:035", "Log.txt")

                    result = 1
                    mess = "成功"
                    GoTo OrderExitExit
                Else
                    Me.errmess = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('#errorMessageArea').innerText;")
                    If errmess <> """""" And errmess <> "null" Then
                        Error_Check1(errmess, result, mess)
                        If result <> 1 Then

                            DebugPrint("ClassTachibanaE::OrderExitT R:036", "Log.txt")

                            result = 0
                            GoTo OrderExitExit
                        End If
                    End If
                End If

                If sw.ElapsedMilliseconds > m_option_timeout Then

                    DebugPrint("ClassTachibanaE::OrderExitT R:037", "Log.txt")

                    mess = "失敗(発注エラー)"
                    result = 0
                    GoTo OrderExitExit
                End If

            Loop


        Catch ex As Exception
            DebugPrint("ClassTachibanaE::OrderExitT R:098", "Log.txt")

            ' An exception sets ReturnCd to 8 and result to -2. The call then sets FinishSW
            ' itself, because Exit Function skips the OrderExitExit label.
            ReturnCd = 8
            mess = HandleOrderException("OrderExitT", "手仕舞い処理", ex, True, True)
            result = -2
            FinishSW = 1
            Exit Function
        End Try

' Every GoTo exit lands here with result and mess already set. The method returns nothing, so
' callers read those fields after FinishSW becomes 1.
OrderExitExit:
        DebugPrint("ClassTachibanaE::OrderExitT R:099", "Log.txt")

        FinishSW = 1
    End Function

End Class
