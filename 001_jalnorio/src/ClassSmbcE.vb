' Places one stock order on the broker's web trading site by driving an embedded WebView2 browser
' with injected JavaScript. It checks and splits the quantity and maps the market and execution
' codes to form values. It then reuses an open session or logs in, opens the cash, odd-lot or
' margin entry form, fills it, asks for confirmation and, unless test mode stops it, places the
' order. Each navigation is followed by EdgeComplete and a Sleep of m_option_sleep so the page has
' loaded before the next script runs. The outcome goes into the shared fields result and mess, and
' the normal exit through err1 sets FinishSW to 1.
Option Compare Text
Option Strict Off
Imports System.Threading.Tasks
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.VisualBasic.FileIO
Imports System.Drawing.Imaging

Partial Public Class ClassSmbcE
    Inherits ClassBase


    ''' <summary>
    ''' aNum is signed: positive means buy and negative means sell on the margin path. aValue is the
    ''' limit or trigger price. The a-prefixed strings select trade type, condition, trigger
    ''' settings, expiry and account. Nothing is returned; callers read result, mess, ReturnCd and
    ''' FinishSW.
    ''' </summary>
    Public Async Function OrderEntryT(aCode, aMarket, aNum, a執行, aValue, a取引区分, a逆指値発動後指値, aトリガー対象, aトリガー方向, aトリガー値幅, a注文期限, a口座) As Task

        DebugPrint("ClassSmbcE::OrderEntryT R:000", "Log.txt")

        ' When AssignForm reports False, the jump to err skips InitializeAsync, and execution
        ' continues with the quantity checks below as it does on success.
        If AssignForm("SMBC", m_userid, m_pass, m_meigi, Me) = False Then GoTo err

        Await InitializeAsync()
err:

        ' Stays 0 unless an already logged-in trading page is detected; 0 means LoginT must run
        ' before navigating.
        Dim f_async As Integer
        Dim moji As String
        Dim suuru As Integer '処理用数量（小数点付き数量の場合小数点以下を落とす）
        Dim su1, su2 As String '購入数量調査用テンポラリ

        Dim shijyono As String
        Dim numStr As String
        Dim url As String
        Dim tyouseiTopKakaku As Double
        Dim bottomKakaku As Double

        ' Splits the quantity text at the decimal point into the whole part su1 and the fraction
        ' part su2, following what the cutoff comments below describe. For example, 12.5 gives su1
        ' "12" and su2 "5", and 100 gives su1 "100" and su2 "". A negative quantity keeps its sign
        ' in su1, so suuru is negative for sell orders.
        numStr = CStr(aNum)
        If InStr(numStr, ".", CompareMethod.Text) = 0 Then
            su1 = numStr
            su2 = ""
        Else
            su1 = cutoff(CStr(aNum), "", ".", 1, 0, 0) '数量の小数点より前の部分を取得
            su2 = cutoff(numStr, ".", "", 1, 0, 0) '数量の小数点より後ろの部分を取得
        End If
        suuru = CInt(su1)
        ' The five-character prefix test matches the plain odd-lot type and its 前場 and 後場
        ' variants. It runs on the caller's raw value, before Conv取引区分 converts it at the Conv取引区分
        ' call further down.
        If Left(a取引区分, 5) = "単元未満株" Then
            ' Odd-lot orders allow up to five fraction digits. Every other trade type rejects any
            ' fraction except "0", so 12.5 with a unit trade type ends here with result -1.
            If Len(su2) > 5 Then
                mess = "エラー(株数の小数点以下の桁数が5ケタ超"
                result = -1
                GoTo err1
            End If
        Else
            If su2 <> "" And su2 <> "0" Then
                mess = "エラー(株数が整数以外)"
                result = -1
                GoTo err1
            End If
        End If


        ' Reached only when the checks above passed, so a validation failure keeps its -1 instead
        ' of being reset to 1 here.
        result = 1 '1:成功 0:失敗 -1:ロジックNG -2:その他エラー
        mess = ""

        ' suuru keeps only the whole part, so an odd-lot quantity such as 0.5 gives su1 "0" and is
        ' rejected here as zero shares.
        If suuru = 0 Then
            mess = "エラー(株数が0)"
            result = -1
            GoTo err1
        End If

        ' Maps the converted market letter to the form's market value. An empty market gives "Y",
        ' and "t" and "q" share the same value. Any letter not listed fails with result -1 before
        ' the browser is touched.
        aMarket = ConvMarketCode(aMarket)
        If aMarket = "" Then
            shijyono = "Y"
        ElseIf aMarket = "t" Or aMarket = "q" Then
            shijyono = "1"
        ElseIf aMarket = "n" Then
            shijyono = "3"
        ElseIf aMarket = "f" Then
            shijyono = "4"
        ElseIf aMarket = "s" Then
            shijyono = "5"
        Else
            result = -1
            mess = "失敗(市場指定エラー)"
            GoTo err1
        End If

        a取引区分 = Conv取引区分(a取引区分)
        a執行 = Conv執行条件(a執行, True)


        ' A missing price becomes 0, so CStr(aValue) later writes "0" into the price fields rather
        ' than failing.
        If IsDBNull(aValue) Or IsNothing(aValue) Then aValue = 0

        Try


            ' A session counts as reusable only when the form is visible, the page body lacks the
            ' login prompt text, and the current URL is on the trading host.
            If Form.Visible Then
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                url = view2.CoreWebView2.Source
                If InStr(html, "お客様ログイン", CompareMethod.Text) = 0 And InStr(url, "https://trade.smbcnikko.co.jp/", CompareMethod.Text) > 0 Then  'https://trade.smbcnikko.co.jp/ 日興イージートレードがオープンしている場合
                    f_async = 1
                End If
            End If

            '新規売、新規買
            If f_async = 1 Then

                DebugPrint("ClassSmbcE::OrderEntryT R:0001", "Log.txt")
                ' Clicks the parent element of the image whose alt text is お取引 by dispatching a
                ' synthetic click event, not by calling click().
                Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""お取引""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await EdgeComplete(確認文, 0, 0)

                Await Sleep(m_option_sleep)

                url = view2.CoreWebView2.Source
                ' If the reused session did not reach the trading guide page, f_async drops back
                ' to 0 and the login branch below runs instead.
                If InStr(url, "syohin/torihikiguide", CompareMethod.Text) = 0 Then f_async = 0

            End If

            If f_async = 0 Then
                DebugPrint("ClassSmbcE::OrderEntryT R:002", "Log.txt")
                ' LoginT reports its outcome through ReturnCd. The codes 8 and 9 both abort with
                ' result -2 and keep whatever mess LoginT left.
                Await LoginT()

                If ReturnCd = 8 Then
                    result = -2
                    GoTo err1
                ElseIf ReturnCd = 9 Then
                    result = -2
                    GoTo err1
                End If

                Await Sleep(m_option_sleep)

                Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""お取引""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
            End If

            ' The first and second links with this text on the trading page are taken as the cash
            ' and margin order-list URLs. Their hrefs are kept in fields from the PUrl value that
            ' GetHrefByText sets.
            Await GetHrefByText("a", "注文約定一覧・取消・訂正", 1)
            m_Genbutsu_Url = PUrl
            Await GetHrefByText("a", "注文約定一覧・取消・訂正", 2)
            m_Shinyou_Url = PUrl

            ' Opens the entry form for the trade type. Each branch waits for a page text that
            ' appears only on that form: 買付可能額 for cash and odd-lot, and 新規建可能額 for margin.
            If a取引区分 = "現物" Then
                Await DispatchByText("a", "買い注文", 1)
                Await EdgeComplete("買付可能額", 0, 0)
                Await Sleep(m_option_sleep)

            ElseIf Left(a取引区分, 5) = "単元未満株" Then

                ' Odd-lot orders use a dedicated helper to find their buy link. If no link is
                ' found, the order stops with result -2.
                If Await DispatchSmbcKinkabuBuyOrderLinkAsync() = False Then
                    result = -2
                    mess = "失敗(単元未満株買い注文リンクなし)"
                    GoTo err1
                End If

                Await EdgeComplete("買付可能額", 0, 0)
                Await Sleep(m_option_sleep)

            Else
                ' On margin the sign of the whole-part quantity picks the form: positive opens new
                ' buy and negative opens new sell.
                If suuru > 0 Then
                    Await DispatchByText("a", "新規買付", 1)
                    Await EdgeComplete("新規建可能額", 0, 0)
                    Await Sleep(m_option_sleep)
                Else
                    Await DispatchByText("a", "新規売付", 1)
                    Await EdgeComplete("新規建可能額", 0, 0)
                    Await Sleep(m_option_sleep)
                End If

            End If

            ' The body HTML is read again after navigation. The code field meigCd is the marker
            ' that an order entry form, not a notice page, is now showing.
            html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))

            If InStr(html, "meigCd", CompareMethod.Text) = 0 Then

                DebugPrint("ClassSmbcE::OrderEntryT R:003", "Log.txt")

                ' A page asking the user to read documents gets its own message. Any other page
                ' without the form is reported as needing a check in the browser. Both end with
                ' result -2.
                If InStr(html, "書面の閲覧が必要です", CompareMethod.Text) Then
                    result = -2
                    mess = "失敗(要書面確認)"
                    DebugMsgBox("書面の閲覧が必要な状態です。別途ブラウザでSMBC日興証券HPにログインしてご確認下さい。", MsgBoxStyle.OkOnly, "")
                Else

                    result = -2
                    mess = "失敗(要Edge画面確認)"
                    DebugMsgBox("確認が必要な状態になっている可能性がございます。別途ブラウザでSMBC日興証券HPにログインしてご確認下さい。", MsgBoxStyle.OkOnly, "")

                End If

                GoTo err1
            End If


            If Left(a取引区分, 5) = "単元未満株" Then

                Dim kinkabuInputState As String
                ' The helper must return the exact string "ok". Any other state is logged with its
                ' value and ends with result -2.
                kinkabuInputState = Await GetSmbcKinkabuEntryInputStateAsync()

                If kinkabuInputState <> "ok" Then
                    DebugPrint("ClassSmbcE::OrderEntryT kinkabu input state=" & kinkabuInputState, "Log.txt")
                    result = -2
                    mess = "失敗(単元未満株注文入力画面表示)"
                    GoTo err1
                End If

                '注文画面の場合
                Await view2.ExecuteScriptAsync("document.getElementsByName('meigCd')[0].value='" + aCode + "';")
                ' Selects the second toriSiteiKbn option, and the whole and fraction parts go into
                ' two separate quantity inputs. For 12.5 the fields get "12" and "5".
                Await view2.ExecuteScriptAsync("document.getElementsByName('toriSiteiKbn')[1].click();")
                Await view2.ExecuteScriptAsync("document.getElementsByName('toriOdrSuNyu1')[0].value='" & su1 & "';")
                Await view2.ExecuteScriptAsync("document.getElementsByName('toriOdrSuNyu2')[0].value='" & su2 & "';")

                ' The plain odd-lot type and 前場 pick the first session option and 後場 the second.
                ' Any other odd-lot variant leaves the session choice as the page set it.
                If a取引区分 = "単元未満株前場" Or a取引区分 = "単元未満株" Then
                    Await view2.ExecuteScriptAsync("document.getElementsByName('baSiteiKbn')[0].click();")
                ElseIf a取引区分 = "単元未満株後場" Then
                    Await view2.ExecuteScriptAsync("document.getElementsByName('baSiteiKbn')[1].click();")

                End If
            Else

                '情報を送ってからポストバックを発動
                Await view2.ExecuteScriptAsync("document.getElementsByName('meigCd')[0].value='" + aCode + "';")
                ' Setting the code alone does not load the stock's details. Clicking updataUrl
                ' posts the form back, and the refreshed page carries the price-limit text read
                ' below.
                Await view2.ExecuteScriptAsync("e=document.getElementsByName('updataUrl')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)


                ' Reads the daily price-limit range so the price can be pulled inside it. If a
                ' bound cannot be parsed, the defaults 0 and 999999999 leave that side effectively
                ' unlimited.
                If m_option_指値自動調整 Then
                    bottomKakaku = 0
                    tyouseiTopKakaku = 999999999
                    ' ExecuteScriptAsync returns the text JSON-encoded, so line breaks arrive as
                    ' the two characters backslash and n, and the whole value is wrapped in double
                    ' quotes. That is why "\n" is used as a delimiter and quotes are stripped
                    ' below.
                    txt = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")

                    ' Keeps the text between 制限値幅 and 以下 and removes both half-width and
                    ' full-width spaces. Following the cutoff comments above, a segment such as
                    ' \n1,200以上/1,800 gives a lower bound of 1200 from the part before 以上 and an
                    ' upper bound of 1800 from the part after the slash.
                    txt = Replace(Replace(cutoff(txt, "制限値幅", "以下", 1, 0, 0), " ", ""), "　", "")

                    moji = cutoff(txt, "\n", "以上", 1, 0, 0)


                    moji = Trim(Trimz(moji))
                    moji = Replace(moji, ",", "", 1, -1, CompareMethod.Text)
                    moji = Replace(moji, """", "", 1, -1, CompareMethod.Text)
                    If IsNumeric(moji) Then
                        bottomKakaku = CDbl(moji)   '取得した2番目の数字を下側として渡す
                    End If


                    moji = cutoff(txt, "/", "", 1, 0, 0)
                    moji = Trim(Trimz(moji))
                    moji = Replace(moji, ",", "", 1, -1, CompareMethod.Text)
                    moji = Replace(moji, """", "", 1, -1, CompareMethod.Text)
                    If IsNumeric(moji) Then
                        tyouseiTopKakaku = CDbl(moji)   '取得した数字を上側として渡す
                    End If

                    ' Only limit-type conditions get the adjustment. A stop order is adjusted only
                    ' when its trigger is the stock price, because the open and previous-close
                    ' triggers set a price width rather than a price.
                    Select Case a執行
                        Case "指値", "寄指", "引指", "指成", "不成"

                            指値自動調整(aValue, a執行, aNum, tyouseiTopKakaku, bottomKakaku)

                        Case "逆指"

                            If aトリガー対象 = "" Or aトリガー対象 = "株価" Then
                                逆指値自動調整(aValue, a逆指値発動後指値, a執行, aNum, tyouseiTopKakaku, bottomKakaku)
                            End If
                    End Select


                End If

                ' Stop orders are entered on a separate tab. It must be opened before the trigger
                ' fields below are written, because those inputs come from that tab.
                If a執行 = "逆指" Then
                    Await DispatchByText("a", "逆指値注文", 1)
                    Await EdgeComplete(確認文, 0, 0)
                    Await Sleep(m_option_sleep)

                End If


                ' The market selector is named differently on the cash form and the margin form,
                ' so the same value goes into sijo or sijyoKbn.
                If a取引区分 = "現物" Then
                    Await view2.ExecuteScriptAsync("document.getElementsByName('sijo')[0].value='" & shijyono & "';")
                Else
                    Await view2.ExecuteScriptAsync("document.getElementsByName('sijyoKbn')[0].value='" & shijyono & "';")
                End If

                ' Only the 制度 and 無期限 margin types check a radio. For other types the page default
                ' stays in place.
                If a取引区分 = "制度" Then
                    Await view2.ExecuteScriptAsync("document.querySelector('input#seido').checked = true;")
                ElseIf a取引区分 = "無期限" Then
                    Await view2.ExecuteScriptAsync("document.querySelector('input#ippan').checked = true;")
                End If
                ' Str puts a leading space before a positive number, so Trim is needed. Abs
                ' removes the sign, so a sell of -200 is written as "200", since direction was
                ' already chosen by the form opened earlier.
                Await view2.ExecuteScriptAsync("document.getElementsByName('suryo')[0].value='" & Trim(Str(Math.Abs(aNum))) & "';")

                ' Maps the execution condition to the name of the radio element to click. 不成 and
                ' 指成 share cnd15, and 逆指 maps to an empty name that routes to the trigger branch
                ' below. An unknown condition ends with result 0.
                Select Case a執行
                    Case "成行"
                        moji = "cnd17"
                    Case "寄成"
                        moji = "cnd11"
                    Case "引成"
                        moji = "cnd12"
                    Case "指値"
                        moji = "cnd16"
                    Case "寄指"
                        moji = "cnd13"
                    Case "引指"
                        moji = "cnd14"
                    Case "不成"
                        moji = "cnd15"
                    Case "指成"
                        moji = "cnd15"
                    Case "逆指"
                        moji = ""
                    Case Else
                        result = 0
                        mess = "失敗(不正な執行)"
                        GoTo err1
                End Select

                If moji <> "" Then
                    Await view2.ExecuteScriptAsync("e=document.getElementsByName('" & moji & "')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

                    ' Only the limit-type conditions write a price. Market conditions leave kakaku
                    ' as the page left it.
                    If a執行 = "指値" Or a執行 = "寄指" Or a執行 = "引指" Or a執行 = "不成" Or a執行 = "指成" Then
                        Await view2.ExecuteScriptAsync("document.getElementsByName('kakaku')[0].value='" & CStr(aValue) & "';")
                    End If

                Else
                    ' An empty or 株価 trigger sets a price trigger from aValue. Any other trigger
                    ' switches to the width mode and needs a valid target, direction and width,
                    ' otherwise it ends with result -1.
                    If aトリガー対象 = "" Or aトリガー対象 = "株価" Then
                        Await view2.ExecuteScriptAsync("document.querySelector('input#trkb').checked = true;")
                        Await view2.ExecuteScriptAsync("document.getElementsByName('trgKBkakaku')[0].value='" & CStr(aValue) & "';")

                    Else
                        Await view2.ExecuteScriptAsync("e=document.querySelector('input#trhz');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        If aトリガー対象 = "始値" Then
                            Await view2.ExecuteScriptAsync("document.querySelector('select#trgHZComb').value='1';")
                        ElseIf aトリガー対象 = "前日比" Then
                            Await view2.ExecuteScriptAsync("document.querySelector('select#trgHZComb').value='2';")
                        Else
                            result = -1
                            mess = "失敗(トリガー対象不正)"
                            GoTo err1
                        End If

                        ' The direction sets two selects to the same value: "1" for 以上 and "2" for
                        ' 以下.
                        If aトリガー方向 = "以上" Then
                            Await view2.ExecuteScriptAsync("document.querySelector('select#trgPMComb').value='1';")
                            Await view2.ExecuteScriptAsync("document.querySelector('select#trgJougeComb').value='1';")
                        ElseIf aトリガー方向 = "以下" Then
                            Await view2.ExecuteScriptAsync("document.querySelector('select#trgPMComb').value='2';")
                            Await view2.ExecuteScriptAsync("document.querySelector('select#trgJougeComb').value='2';")
                        Else
                            result = -1
                            mess = "失敗(トリガー方向不正)"
                            GoTo err1
                        End If
                        Await view2.ExecuteScriptAsync("document.getElementsByName('trgHZkakaku')[0].value='" & CStr(aトリガー値幅) & "';")
                    End If


                    ' A nonzero after-trigger price turns the triggered order into a limit order
                    ' at that price. A zero price makes it a market order.
                    If Not (a逆指値発動後指値 = 0) Then
                        Await view2.ExecuteScriptAsync("document.querySelector('input#sasi').checked = true;")
                        Await view2.ExecuteScriptAsync("document.getElementsByName('kakaku')[0].value='" & CStr(a逆指値発動後指値) & "';")
                        Await view2.ExecuteScriptAsync("document.querySelector('input#snasi').checked = true;")
                    Else
                        Await view2.ExecuteScriptAsync("document.querySelector('input#nari').checked = true;")
                    End If
                End If


                ' Only 指値 and 逆指 choose an expiry; every other condition is forced to today only.
                ' A sell with a 無期限 trade type and a non-today expiry checks konsy, and the given
                ' expiry value is not written.
                If a執行 = "指値" Or a執行 = "逆指" Then

                    If a注文期限 = "" Or a注文期限 = "当日" Then
                        Await view2.ExecuteScriptAsync("document.querySelector('input#tojit').checked = true;")
                    ElseIf aNum < 0 And a取引区分 = "無期限" Then
                        Await view2.ExecuteScriptAsync("document.querySelector('input#konsy').checked = true;")
                    Else
                        Await view2.ExecuteScriptAsync("document.querySelector('input#kikansite').checked = true;")
                        'select stbiを変更する
                        html = Await view2.ExecuteScriptAsync("document.querySelector('select#stbi').outerHTML;")
                        ' The expiry is written only if its text appears somewhere in the select's
                        ' HTML. This is a substring test on the markup, not an exact match on an
                        ' option value. Otherwise the order ends with result -1.
                        If InStr(html, a注文期限, CompareMethod.Text) > 0 Then
                            Await view2.ExecuteScriptAsync("document.querySelector('select#stbi').value='" & CStr(a注文期限) & "';")
                        Else
                            result = -1
                            mess = "失敗(注文期限不正)"
                            GoTo err1
                        End If
                    End If
                Else
                    Await view2.ExecuteScriptAsync("document.querySelector('input#tojit').checked = true;")
                End If

            End If

            DebugPrint("ClassSmbcE::OrderEntryT R:010 ", "Log.txt")

            ' Cash and odd-lot forms use the ids toku, ip and nisa, while margin forms use l and
            ' k. Any other account value, NISA included on margin, leaves the page's selection
            ' unchanged.
            If a取引区分 = "現物" Or Left(a取引区分, 5) = "単元未満株" Then
                If a口座 = "特定" Then
                    Await view2.ExecuteScriptAsync("document.querySelector('input#toku').checked = true;")
                ElseIf a口座 = "一般" Then
                    Await view2.ExecuteScriptAsync("document.querySelector('input#ip').checked = true;")
                ElseIf a口座 = "NISA" Then
                    Await view2.ExecuteScriptAsync("document.querySelector('input#nisa').checked = true;")
                End If
            Else
                If a口座 = "特定" Then
                    Await view2.ExecuteScriptAsync("document.querySelector('input#l').checked = true;")
                ElseIf a口座 = "一般" Then
                    Await view2.ExecuteScriptAsync("document.querySelector('input#k').checked = true;")
                End If
            End If
            Await CheckKofuAsync() '交付確認

            ' Submits the form to the confirmation step. The presence of the 注文する button on the
            ' next page is the only success test here.
            Await view2.ExecuteScriptAsync("e=document.querySelector('input[alt=""注文内容を確認する""]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

            Await EdgeComplete(確認文, 0, 0)

            Await Sleep(m_option_sleep)

            ' The count comes back from the script as numeric text, so CInt converts it. Zero
            ' means the site showed an error page instead.
            If CInt(Await view2.ExecuteScriptAsync("document.querySelectorAll('input[alt=""注文する""]').length;")) <> 0 Then
                DebugPrint("ClassSmbcE::OrderEntryT R:011-2 ", "Log.txt")
                result = 1
                mess = "成功"
            Else
                ' The page texts below are checked in order and the first match sets result and
                ' mess. The later checks for ご注文の銘柄は取引規制中です and 想定建玉金額が新規建可能額を
                ' 超えています are looser forms of earlier ones, and catch the same texts without the
                ' trailing full stop or leading space.
                result = 0

                txt = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")

                ' The first three checks set result -2, -1 and -1. Only the out-of-hours case also
                ' shows a message box.
                ret = InStr(txt, "取引受付時間外です。", CompareMethod.Text)
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassSmbcE::OrderEntryT R:011-3 ", "Log.txt")
                    DebugMsgBox("受付時間外のため、中断します", MsgBoxStyle.Exclamation, "")
                    result = -2
                    mess = "失敗(受付時間外)"
                    GoTo err1
                End If

                ret = InStr(txt, "選択した市場で取り扱われていないか、日興イージートレードではお取扱いできない銘柄です。", CompareMethod.Text)
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassSmbcE::OrderEntryT R:011-4 ", "Log.txt")
                    result = -1
                    mess = "失敗(市場エラーまたは非取扱銘柄)"
                    GoTo err1
                End If

                ret = InStr(txt, "数量が単位株数になっていません。", CompareMethod.Text)
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassSmbcE::OrderEntryT R:011-5 ", "Log.txt")
                    result = -1
                    mess = "失敗(売買単位不正)"
                    GoTo err1
                End If


                ret = InStr(txt, "ご指定の注文単価は値幅制限を超えています。", CompareMethod.Text)
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassSmbcE::OrderEntryT R:011-6 ", "Log.txt")
                    result = -1
                    mess = "失敗(値幅制限エラー)"
                    GoTo err1
                End If

                ret = InStr(txt, "指値が呼び値の単位未満になっています。。", CompareMethod.Text)
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassSmbcE::OrderEntryT R:011-7 ", "Log.txt")
                    result = -1
                    mess = "失敗(呼値エラー)"
                    GoTo err1
                End If


                ret = InStr(txt, "想定建玉金額が新規建可能額を超えています。", CompareMethod.Text)
                If ret <> 0 And Not IsDBNull(ret) Then '信用新規買付余力不足
                    DebugPrint("ClassSmbcE::OrderEntryT R:011-8 ", "Log.txt")
                    ' The option decides whether a shortfall in buying power is a hard stop with
                    ' result -2 and a message box, or an ordinary logic failure with result -1.
                    If m_option_余力不足時中断 Then
                        DebugMsgBox("信用新規建余力不足のため中断します。", MsgBoxStyle.Exclamation, "")
                        result = -2
                    Else
                        result = -1
                    End If

                    mess = "失敗(信用余力不足)"
                    GoTo err1               '中止

                End If

                ret = InStr(txt, "指定の内容は買付可能額を超えているためお取扱できません。", CompareMethod.Text)
                If ret <> 0 And Not IsDBNull(ret) Then '現物買付余力不足
                    DebugPrint("ClassSmbcE::OrderEntryT R:011-9 ", "Log.txt")
                    If m_option_余力不足時中断 Then
                        DebugMsgBox("買付余力不足のため中断します。", MsgBoxStyle.Exclamation, "")
                        result = -2
                    Else
                        result = -1
                    End If

                    mess = "失敗(購買余力不足)"
                    GoTo err1
                End If
                ret = InStr(txt, "新規買建停止銘柄のため、信用新規買建は行えません", CompareMethod.Text)
                If ret <> 0 Then
                    DebugPrint("ClassSmbcE::OrderEntryT R:011-10 ", "Log.txt")
                    result = 0
                    mess = "失敗(信用新規買建禁止)"
                    GoTo err1
                End If

                ret = InStr(txt, "ご注文の銘柄は当社の規制により取引を制限しております", CompareMethod.Text)
                If ret <> 0 Then
                    DebugPrint("ClassSmbcE::OrderEntryT R:011-11 ", "Log.txt")
                    result = 0
                    mess = "失敗(規制銘柄)"
                    GoTo err1
                End If

                ret = InStr(txt, "ご指定の銘柄は非貸借銘柄のため売り禁止です。", CompareMethod.Text)
                If ret <> 0 Then
                    DebugPrint("ClassSmbcE::OrderEntryT R:011-12 ", "Log.txt")
                    result = 0
                    mess = "失敗(信用新規売建禁止)"
                    GoTo err1
                End If

                ret = InStr(txt, " ご注文の銘柄は取引規制中です 。", CompareMethod.Text)
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassSmbcE::OrderEntryT R:011-13 ", "Log.txt")
                    result = 0
                    mess = "失敗(信用制限)"
                    GoTo err1
                End If


                ret = InStr(txt, "寄付後に執行条件寄付", CompareMethod.Text)
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassSmbcE::OrderEntryT R:011-14 ", "Log.txt")
                    result = 0
                    mess = "失敗(寄付後に寄付注文)"
                    GoTo err1
                End If

                ret = InStr(txt, "トリガー価格（株価）が値幅制限を超えています", CompareMethod.Text)
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassSmbcE::OrderEntryT R:01-15 ", "Log.txt")
                    result = 0
                    mess = "失敗(逆指値が値幅制限外)"
                    GoTo err1
                End If

                ret = InStr(txt, "ご注文の銘柄は取引規制中です", CompareMethod.Text)
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassSmbcE::OrderEntryT R:011-16 ", "Log.txt")
                    result = 0
                    mess = "失敗(取引規制)"
                    GoTo err1
                End If

                ret = InStr(txt, "想定建玉金額が新規建可能額を超えています", CompareMethod.Text)
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassSmbcE::OrderEntryT R:011-17 ", "Log.txt")
                    If m_option_余力不足時中断 Then
                        result = -2
                    Else
                        result = -1
                    End If
                    mess = "失敗(余力不足)"
                    GoTo err1

                End If

                ret = InStr(txt, "一般口座のお客様が特定口座を選択することはできません", CompareMethod.Text)
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassSmbcE::OrderEntryT R:011-18 ", "Log.txt")
                    DebugMsgBox("一般口座のお客様が特定口座を選択することはできません。処理を中断します。", MsgBoxStyle.Exclamation, "")
                    result = -2
                    mess = "失敗(口座指定エラー)"
                    GoTo err1

                End If

                ' Text containing を確認・理解しました means the site wants a confirmation checkbox that
                ' this code does not tick, so the order stops with result -2.
                ret = InStr(txt, "を確認・理解しました", CompareMethod.Text)
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassSmbcE::OrderEntryT R:011-19 ", "Log.txt")
                    result = -2
                    mess = "失敗(チェック)"
                    DebugMsgBox("チェックが必要な表示がブラウザ上で出ている可能性があります。一度手動での発注を行ってから再度当ツールでの発注をお試しください。", MsgBoxStyle.OkOnly, "")
                    GoTo err1
                End If

                ret = InStr(txt, "金額が100円未満の注文を行うことはできません", CompareMethod.Text)
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassSmbcE::OrderEntryT R:011-20 ", "Log.txt")
                    result = -2
                    mess = "失敗(金額が100円未満の注文はできません)"
                    GoTo err1
                End If
                ret = InStr(txt, "ご指定の銘柄は金額・株数指定取引の取扱対象銘柄ではありません", CompareMethod.Text)
                If ret <> 0 And Not IsDBNull(ret) Then
                    DebugPrint("ClassSmbcE::OrderEntryT R:011-21 ", "Log.txt")
                    result = -2
                    mess = "失敗(取扱対象でない銘柄)"
                    GoTo err1
                End If

                ' When no known text matched, Check_ErrorDisplay fills errmess, which becomes the
                ' detail in mess while result stays 0.
                Await Check_ErrorDisplay()

                DebugPrint("ClassSmbcE::OrderEntryT R:011-22 ", "Log.txt")

                mess = "失敗(" & errmess & ")"
                GoTo err1

            End If


            ' The trading PIN is escaped before being placed in the script, so quotes or
            ' backslashes in it do not break the string literal.
            Await view2.ExecuteScriptAsync("document.querySelector('#padInput').value='" & EscapeJavaScriptString(m_pin) & "';")

            DebugPrint("ClassSmbcE::OrderEntryT R:012 ", "Log.txt")
            If m_option_OrderVisualConfirm Then

                DebugPrint("ClassSmbcE::OrderEntryT 注文目視確認", "Log.txt")
                ' If the user declines the on-screen check, nothing is submitted and the order
                ' ends with result -2.
                If Not Await ConfirmOrderVisualAsync(32) Then
                    DebugPrint("ClassSmbcE::OrderEntryT 注文目視確認キャンセル", "Log.txt")
                    mess = "中断(注文目視確認キャンセル)"
                    result = -2
                    GoTo err1
                End If
            End If



            ' Test mode stops after the confirmation page is filled, without clicking the final
            ' button. It reports result 1, then falls past End Try into err1 like the other paths.
            If m_option_Testmode Then
                DebugPrint("ClassSmbcE::OrderEntryT R:020-1 ", "Log.txt")
                result = 1

                mess = "テスト成功"
                GoTo ending
            End If
            mess = "成功"

            ' mess is set to 成功 before the final click, but the completion check below overwrites
            ' it with the real outcome.
            Await view2.ExecuteScriptAsync("e=document.querySelector('input[alt=""注文する""]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")


            Await EdgeComplete(確認文, 0, 0)


            Await Sleep(m_option_sleep)

            DebugPrint("ClassSmbcE::OrderEntryT R:021 ", "Log.txt")

            txt = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;")

            ' The completion page is recognised by 受付完了 in the body HTML. Otherwise
            ' Check_ErrorDisplay supplies the reason when it finds one, and a generic order-error
            ' message is used when it does not, both with result 0.
            ret = InStr(txt, "受付完了", CompareMethod.Text)
            If ret <> 0 And Not IsDBNull(ret) Then
                DebugPrint("ClassSmbcE::OrderEntryT R:021-1 ", "Log.txt")
                result = 1
                mess = "成功"

            Else


                Await Check_ErrorDisplay()

                If Not (errmess = "") Then
                    mess = "失敗(" & errmess & ")"
                    result = 0
                    GoTo err1
                End If


                mess = "失敗(注文エラー)"
                result = 0
            End If


ending:
        Catch ex As Exception

            ' Any exception from the browser calls ends up here. It sets ReturnCd to 8, takes mess
            ' from HandleOrderException, and sets FinishSW itself, because Exit Function skips
            ' err1.
            DebugPrint("ClassSmbcE::OrderEntryT R:021", "Log.txt")

            ReturnCd = 8 'internal error
            mess = HandleOrderException("OrderEntryT", "発注処理", ex, True, True)
            FinishSW = 1
            Exit Function

        End Try

err1:
        ' Every non-exception path, whether success, test mode or failure, arrives here, and
        ' FinishSW 1 tells callers the order attempt has finished.
        DebugPrint("ClassSmbcE::OrderEntryT R:022", "Log.txt")
        FinishSW = 1
    End Function

End Class
