' Places one stock order by driving an Internet Explorer session through a brokerage web order
' form, and reports the outcome as a return code plus a status text in out状態. OrderEntry reuses or
' rebuilds the shared ObjIE_GMO browser through Logout and Login, then searches the stock code. It
' reads the price-limit band and warning notices from the order page, fills in market, account,
' trade type, order type, side, quantity, prices and expiry, and submits with the PIN in m_pin.
' After each page action it waits with IE_CompleteM, where a result of 1 ends the call as a
' timeout, and then sleeps m_option_sleep. Option Compare Text makes the plain = and InStr
' comparisons here case-insensitive, so an account value of "nisa" still matches "NISA".
Option Compare Text

Imports System.Threading

Partial Public Class ClassGMO
    Inherits ClassBase

    ''' <summary>
    ''' The sign of aNum picks the side: below zero sells, zero or above buys, and Math.Abs(aNum) is
    ''' the quantity. aValue is the limit or trigger price, where 0 means no price. a逆指値発動後指値 is the
    ''' limit used once a stop triggers, where 0 means a market order after the trigger. Returns 1
    ''' on success or test success. Returns 0 or -1 when this particular order cannot be placed, and
    ''' -2 for login, timeout, connection, time-window or PIN problems.
    ''' </summary>
    Public Function OrderEntry(ByVal aCode As String, ByVal aMarket As String, ByVal aNum As Integer, ByVal a執行 As String,
    ByVal aValue As Double, ByVal a取引区分 As String, ByVal a逆指値発動後指値 As Double, ByVal a注文期限 As String, ByVal a口座 As String,
    ByRef out状態 As String) As Integer
        ' Until error handling is switched to Resume Next below, any runtime error jumps to err,
        ' which returns -2.
        On Error GoTo err

        DebugPrint(Me.GetType().FullName, "Log.txt")

        Dim ret As Integer
        Dim clickret As Integer
        Dim i As Integer = 0

        ' timeout_flag is shared class state; clearing it here means a nonzero value seen after
        ' Login below comes from this call.
        timeout_flag = 0

        If Not IsNumeric(a逆指値発動後指値) Then a逆指値発動後指値 = 0.0

        DebugPrint("OrderEntry   R:D001", "Log.txt")

        ' Failures while reading the current document are ignored, for example when ObjIE_GMO is
        ' Nothing or its window has gone.
        On Error Resume Next
        Dim objDoc As MSHTML.HTMLDocument = ObjIE_GMO.Document

        ' If the browser is not on the brokerage domain, the reference is dropped so that the
        ' block below logs out and logs in again.
        If InStr(LCase(objDoc.url), "sec.com", CompareMethod.Text) = 0 Then
            ObjIE_GMO = Nothing
        End If
        On Error Resume Next

        If IsNothing(ObjIE_GMO) Then

            Logout()

            If Not Login() Then
                ' A nonzero timeout_flag marks an IE timeout during Login; only other login
                ' failures show the reset message box.
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbOKOnly + vbCritical + vbMsgBoxSetForeground, "")
                    out状態 = "ログインエラー"
                Else
                    out状態 = "失敗(IE TimeOut)"
                End If

                i = -2
                OrderEntry = i
                Exit Function
            End If

        End If

        ' From here on, unexpected errors go to err again rather than being skipped.
        On Error GoTo err
        DebugPrint("OrderEntry   R:D002", "Log.txt")

        ' Later comparisons depend on these converted codes, for example aMarket "t" or "q" and
        ' a執行 values such as 逆指, 成行 or 寄指.
        aMarket = ConvMarketCode(aMarket)
        a取引区分 = Conv取引区分(a取引区分)
        a執行 = Conv執行条件(a執行, True)

        If IsNothing(aValue) Or IsDBNull(aValue) Then aValue = 0.0

        ' This status stays in place until a later step either fails or succeeds.
        out状態 = "処理中"

        DebugPrint("OrderEntry   R:D003", "Log.txt")

        ' Login is called for every order, even right after the reconnect above; a failure goes to
        ' ENDROUTE with -2.
        If Not Login() Then
            i = -2
            out状態 = "失敗(ログイン失敗)"
            DebugPrint("rderEntry   R:D0031", "Log.txt")
            GoTo ENDROUTE
        End If


        DebugPrint("OrderEntry   R:D004", "Log.txt")

        On Error Resume Next

        ' Navigation flag 4 asks IE not to read the page from its cache. The code then expects a
        ' page that has the searchKey box.
        ObjIE_GMO.Navigate("https://www.click-sec.com/redirect/sso.html?/loginweb/sso-redirect?s=01&p=01", 4)

        ' The larger third argument is used here and after submit, where a full page load is
        ' expected; in-page clicks later use 10.
        ret = IE_CompleteM(ObjIE_GMO, "", 500, 10)

        If ret = 1 Then
            i = -2
            out状態 = "失敗(IE TimeOut)"
            OrderEntry = i
            Exit Function
        End If

        Thread.Sleep(m_option_sleep)

        ' A missing document after navigation counts as a connection error (-2) and asks the user
        ' to reset the connection.
        If IsNothing(ObjIE_GMO.Document) Then
            out状態 = "失敗(接続エラー)"
            DebugPrint("rderEntry   R:D0041", "Log.txt")
            i = -2
            Excelを手前に設定()
            DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbOKOnly + vbCritical + vbMsgBoxSetForeground, "")

            GoTo ENDROUTE

        End If

        objDoc = ObjIE_GMO.Document
        DebugPrint("Login   R:005", "Log.txt")

        Dim bodyContent As String = LCase(objDoc.Body.innerHTML)

        ' A maintenance notice on the page stops the order with -2.
        If InStr(bodyContent, "メンテナンス時間中のため", CompareMethod.Text) Then
            i = -2
            out状態 = "失敗(メンテナンス時間中)"
            Excelを手前に設定()
            DebugMsgBox("メンテナンス時間中です。", MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, "")
            GoTo ENDROUTE
        End If


        Dim tryingcount As Integer
        DebugPrint("OrderEntry   R:D005-1", "Log.txt")

        ' Checks for the search box up to five times, waiting and sleeping between attempts,
        ' because the page may still be building.
        For tryingcount = 1 To 5
            If Not IsNothing(objDoc.getElementById("searchKey")) Then
                Exit For
            End If

            ret = IE_CompleteM(ObjIE_GMO, "", 10, 10)
            If ret = 1 Then
                i = -2
                out状態 = "失敗(IE TimeOut)"
                OrderEntry = i
                Exit Function
            End If

            Thread.Sleep(m_option_sleep)
        Next

        DebugPrint("OrderEntry   R:D005-2", "Log.txt")

        If IsNothing(objDoc.getElementById("searchKey")) Then
            i = -2
            Excelを手前に設定()
            DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbOKOnly + vbCritical + vbMsgBoxSetForeground, "")

            GoTo ENDROUTE
        End If

        DebugPrint("OrderEntry   R:D005-3", "Log.txt")

        Dim objInput As MSHTML.HTMLInputElement
        ' The stock code is typed into the search box and the search button is clicked; the
        ' resulting page should be that stock's order page.
        objInput = objDoc.all.item("searchKey")
        objInput.value = aCode

        objDoc.getElementById("meigaraSearchButton").click()

        ret = IE_CompleteM(ObjIE_GMO, "", 10, 10)

        If ret = 1 Then
            i = -2
            out状態 = "失敗(IE TimeOut)"
            OrderEntry = i
            Exit Function
        End If

        Thread.Sleep(m_option_sleep)

        ' Errors from here through submission go to err and return -2.
        On Error GoTo err
        DebugPrint("OrderEntry   R:D006", "Log.txt")

        '銘柄検索結果
        If InStr(objDoc.body.innerHTML, "該当件数", CompareMethod.Text) <> 0 Then

            ' A hit count appears when the search shows a list of results instead of opening a
            ' single stock's order page, so the stock is treated as unsupported (-1).
            out状態 = "失敗(未対応銘柄)"
            DebugPrint("OrderEntry   R:D007", "Log.txt")
            i = -1

            GoTo ENDROUTE

        End If

        ' An explicit "no matching stock" message gives the same -1 result.
        If InStr(objDoc.body.innerHTML, "該当する銘柄は見つかりませんでした", CompareMethod.Text) <> 0 Then


            out状態 = "失敗(未対応銘柄)"
            DebugPrint("OrderEntry   R:D007-1", "Log.txt")
            i = -1

            GoTo ENDROUTE
        End If


        '注意
        'ゲット関数は全てのタグをさがすのではなく、直下にあるタグしか取得できない
        'ただしタグは指定しなくてもいい
        Dim objForm As MSHTML.HTMLFormElement

        ' Without orderForm, nothing can be filled in, so this counts as a connection error (-2).
        objForm = objDoc.getElementById("orderForm")

        If objForm Is Nothing Then
            DebugPrint("OrderEntry   R:D008", "Log.txt")
            out状態 = "失敗(接続エラー)"
            i = -2
            Excelを手前に設定()
            DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbOKOnly + vbCritical + vbMsgBoxSetForeground, "")

            GoTo ENDROUTE
        End If

        DebugPrint("OrderEntry   R:D009", "Log.txt")
        ' Prices are adjusted into the daily limit band only when the option is on and at least
        ' one of the two prices is nonzero.
        If m_option_指値自動調整 And _
            ((Not IsDBNull(aValue) And aValue <> 0.0) Or (Not IsDBNull(a逆指値発動後指値) And a逆指値発動後指値 <> 0.0)) Then

            DebugPrint("OrderEntry   R:D009-1", "Log.txt")
            '規制内値段への自動調整

            Dim min As Double
            '下限
            Dim max As Double
            '上限
            min = 0.0
            ' These defaults leave prices unchanged when the band text cannot be parsed.
            max = 999999999.0

            DebugPrint("OrderEntry   R:D009-2", "Log.txt")
            'GMO 
            Dim i値幅 As Integer

            i値幅 = InStr(objDoc.body.innerHTML, "値幅", CompareMethod.Text)

            Dim Tarea As String
            ' Tarea holds the body from the first "値幅" onward, so the first regex matches below
            ' fall on the limit band.
            Tarea = Mid(objDoc.body.innerHTML, i値幅, objDoc.body.innerHTML.Length - i値幅)
            DebugPrint("OrderEntry   R:D009-3", "Log.txt")

            Dim r As System.Text.RegularExpressions.Regex
            Dim m As System.Text.RegularExpressions.MatchCollection
            Dim mc As System.Text.RegularExpressions.Match
            Dim res As String
            DebugPrint("OrderEntry   R:D009-3-1", "Log.txt")
            ' Lower bound: the match runs from ">" to " ～". For ">1,200 ～", the commas are removed
            ' to give ">1200 ～" (7 chars), and Mid from position 2 for 5 chars gives "1200 ",
            ' which parses to 1200.
            r = New System.Text.RegularExpressions.Regex(">.* ～")
            DebugPrint("OrderEntry   R:D009-3-2", "Log.txt")
            m = r.Matches(Tarea)
            If 0 < m.Count Then
                mc = m.Item(0)
                res = mc.Value.Replace(",", "")
                DebugPrint("OrderEntry   R:D009-3-3", "Log.txt")
                min = Double.Parse(Mid(res, 2, Len(res) - 1 - 1))
            End If
            DebugPrint("OrderEntry   R:D009-3-4", "Log.txt")
            ' Upper bound: for " ～ 1,500<s", removing commas gives " ～ 1500<s" (9 chars), and Mid
            ' from position 3 for 9-2-2=5 chars gives " 1500", which trims to 1500.
            r = New System.Text.RegularExpressions.Regex(" ～ .*<s")
            DebugPrint("OrderEntry   R:D009-4", "Log.txt")
            m = r.Matches(Tarea)
            If m.Count = 0 Then
                ' Regex matching is case-sensitive, so an upper-case tag is tried when the
                ' lower-case pattern finds nothing.
                r = New System.Text.RegularExpressions.Regex(" ～ .*<S")
                m = r.Matches(Tarea)
            End If
            DebugPrint("OrderEntry   R:D009-5", "Log.txt")
            If 0 < m.Count Then
                mc = m.Item(0)
                res = mc.Value.Replace(",", "")
                max = Double.Parse(Trim(Mid(res, 1 + Len(" ～"), Len(res) - Len(" ～") - Len("<s"))))
            End If

            DebugPrint("OrderEntry   R:D009-2", "Log.txt")

            If Not IsDBNull(aValue) And aValue <> 0.0 Then

                ' Buy side. The rules depend on whether the order is a stop (逆指) or not.
                If 0 <= aNum Then


                    ' -- 買い注文の適正化

                    If (a執行 = "逆指") Then
                        '逆指の制限値幅オーバー調整
                        '執行条件が逆指値の場合
                        If IsDBNull(max) Then GoTo POST逆指値上限調整
                        ' Buy stop: a trigger above the upper limit is capped at max. A trigger
                        ' below min turns the order into a market order with price 0.
                        If max < aValue Then
                            '上限オーバー
                            '上限値に調整
                            aValue = max
                        ElseIf aValue < min Then
                            aValue = 0.0
                            If a執行 = "寄指" Then
                                a執行 = "寄成"
                            Else
                                a執行 = "成行"
                            End If
                        End If
                    Else
                        '指値 逆指値以外の場合

                        If IsDBNull(max) Or IsDBNull(min) Then GoTo POST逆指値上限調整
                        ' Buy limit with a band of 1200 to 1500: a price of 1600 becomes 成行 with
                        ' aValue 0 (寄指 becomes 寄成), and a price of 1100 is raised to 1200.
                        If max < aValue Then
                            '上限オーバー
                            '逆指値 発動後指値の場合 成行注文 変更
                            aValue = 0.0
                            If a執行 = "寄指" Then
                                a執行 = "寄成"
                            Else
                                a執行 = "成行"
                            End If
                        ElseIf aValue < min Then
                            '下限下回り
                            '下限値に調整
                            aValue = min
                        End If

                    End If

                End If
POST逆指値上限調整:

                ' Sell side mirrors the buy rules. A stop above max becomes a market order, and a
                ' stop below min is raised to min. A limit above max is capped at max, and a limit
                ' below min becomes a market order.
                If aNum < 0 Then
                    'A 制限値幅下限・上限内に入っている場合
                    If (a執行 = "逆指") Then
                        '逆指値下限･上限調整
                        '下限調整
                        If IsDBNull(max) Or IsDBNull(min) Then GoTo POST下限逆指値上限調整
                        '範囲オーバー
                        If max < aValue Then
                            '上限オーバー
                            '逆指値 発動後指値の場合 成行注文 変更
                            aValue = 0.0
                            If a執行 = "寄指" Then
                                a執行 = "寄成"
                            Else
                                a執行 = "成行"
                            End If

                        ElseIf aValue < min Then
                            '下限下回り
                            '下限値に調整
                            aValue = min
                        End If
                    Else
                        '指値 逆指値以外の場合

                        If IsDBNull(max) Then GoTo POST下限逆指値上限調整
                        If max < aValue Then
                            '大きいほうが上限値
                            '上限値に調整
                            aValue = max
                        ElseIf aValue < min Then
                            '小さい方が下限値
                            aValue = 0.0
                            If a執行 = "寄指" Then
                                a執行 = "寄成"
                            Else
                                a執行 = "成行"
                            End If
                        End If

                    End If

                End If

            End If

POST下限逆指値上限調整:
            DebugPrint("OrderEntry   R:D009-3", "Log.txt")

            ' The post-trigger limit gets the same band treatment. For a buy with a band of 1200
            ' to 1500, 1600 becomes 0, which later means market after trigger, and 1100 becomes
            ' 1200. For a sell, 1600 becomes 1500 and 1100 becomes 0.
            If Not IsDBNull(a逆指値発動後指値) And a逆指値発動後指値 <> 0.0 Then
                If 0 <= aNum Then
                    If max < a逆指値発動後指値 Then
                        '上限オーバー
                        '逆指値 発動後指値の場合 成行注文 変更
                        a逆指値発動後指値 = 0.0
                    ElseIf a逆指値発動後指値 < min Then
                        '下限下回り
                        '下限値に調整
                        a逆指値発動後指値 = min
                    End If
                End If

                If aNum < 0 Then

                    If max < a逆指値発動後指値 Then
                        '大きいほうが上限値
                        '上限値に調整
                        a逆指値発動後指値 = max
                    ElseIf a逆指値発動後指値 < min Then
                        '小さい方が下限値
                        a逆指値発動後指値 = 0.0
                    End If
                End If
            End If
        End If
        DebugPrint("OrderEntry   R:D0091", "Log.txt")

        '規制措置
        Dim ipos As Integer
        Dim iend As Integer
        ' Looks for the list of regulatory measures on this stock; the user is asked about it only
        ' when m_option_規制措置 is on.
        ipos = InStr(objDoc.body.innerHTML, "この銘柄の規制措置一覧</a>", CompareMethod.Text)

        If ipos <> 0 And m_option_規制措置 Then

            ' If the div form of the heading exists, the list is read from there instead of from
            ' the link text.
            Dim iposDiv As Integer = InStr(objDoc.body.innerHTML, "この銘柄の規制措置一覧</div>", CompareMethod.Text)
            If iposDiv <> 0 Then ipos = iposDiv

            ' The list ends at the first "</ul>" after the heading; with no closing tag, no prompt
            ' is shown and the order goes on.
            iend = InStr(ipos, objDoc.body.innerHTML, "</ul>", CompareMethod.Text)

            If iend <> 0 Then

                Dim regArea$
                regArea = Mid$(objDoc.body.innerHTML, ipos, iend - ipos)

                Dim 規制内容() As String
                規制内容 = Split(GetSandwichedStringList(regArea, "<li>", "</li>"), ",")

                Dim k As Integer
                Dim abuf As String
                ' The prompt names the stock and market, then lists each <li> item on its own line
                ' after cdataconv.
                abuf = aCode & aMarket & ":この銘柄には規制措置がありますが仕掛け発注しますか？" & vbCrLf
                For k = 0 To UBound(規制内容)
                    abuf = abuf & cdataconv(規制内容(k)) & vbCrLf

                Next k

                Excelを手前に設定()
                ' Answering No skips this order with -1; Yes goes on with placing it.
                If vbNo = DebugMsgBox(abuf, vbYesNo Or vbMsgBoxSetForeground, "規制措置あり") Then
                    out状態 = "規制措置スキップ"
                    i = -1
                    GoTo ENDROUTE
                End If
            End If
        End If

        DebugPrint("OrderEntry   R:D0092", "Log.txt")

        '公開買付期間中
        ipos = InStr(objDoc.body.innerHTML, "公開買付期間中", CompareMethod.Text)

        ' A tender-offer-period notice asks the user whether to place the order anyway; No returns
        ' -1.
        If ipos <> 0 Then
            Excelを手前に設定()
            If vbNo = DebugMsgBox(aCode & aMarket & ":公開買付期間中ですが仕掛け発注しますか？", vbYesNo Or vbMsgBoxSetForeground, "公開買付期間中") Then
                out状態 = "公開買付期間スキップ"
                i = -1
                GoTo ENDROUTE
            End If

        End If

        '整理銘柄
        ipos = InStr(objDoc.body.innerHTML, "整理銘柄", CompareMethod.Text)

        ' A stock marked for delisting (整理銘柄) gets the same Yes/No prompt; No returns -1.
        If ipos <> 0 Then
            Excelを手前に設定()
            If vbNo = DebugMsgBox(aCode & aMarket & ":整理銘柄ですが仕掛け発注しますか？", vbYesNo Or vbMsgBoxSetForeground, "整理銘柄") Then
                out状態 = "整理銘柄スキップ"
                i = -1
                GoTo ENDROUTE
            End If
        End If

        '市場区分のセット
        DebugPrint("OrderEntry   R:D010", "Log.txt")

        Dim objSelect As MSHTML.HTMLSelectElement

        ' Both "t" and "q" choose option "001" in MarketCode, but only when the page offers it. An
        ' empty aMarket leaves the page's default, and any other value fails with -1.
        If aMarket = "t" Then

            If InStr(objDoc.body.InnerHTML, "value=""001"">東証") <> 0 Then

                objSelect = objDoc.getElementById("MarketCode")
                objSelect.value = "001"

            End If

        ElseIf aMarket = "q" Then

            If InStr(objDoc.body.InnerHTML, "value=""001"">東証") <> 0 Then

                objSelect = objDoc.getElementById("MarketCode")
                objSelect.value = "001"

            End If


        ElseIf aMarket <> "" Then
            DebugPrint("OrderEntry R:0101", "Log.txt")
            i = -1
            Excelを手前に設定()
            out状態 = "失敗(取引市場が不正です)"
            GoTo ENDROUTE
        End If

        ' The normal order-type toggle is clicked, and the page is allowed to settle, before the
        ' fields below are filled.
        objInput = objDoc.getElementById("leaveOrderTypeToggleNormal")
        objInput.click()

        ret = IE_CompleteM(ObjIE_GMO, "", 10, 10)

        If ret = 1 Then
            i = -2
            out状態 = "失敗(IE TimeOut)"
            OrderEntry = i
            Exit Function
        End If

        Thread.Sleep(m_option_sleep)

        '口座設定
        DebugPrint("OrderEntry   R:D011", "Log.txt")

        ' Account radio values "1", "2" and "3" are set through RadioClick. For 特定 and NISA, a
        ' clickret of 1 ends the order with 0. Any other a口座 leaves the form's current choice.
        If a口座 = "一般" Then

            RadioClick(objDoc, "kouzaToggle", "1", clickret)

        ElseIf a口座 = "特定" Then

            RadioClick(objDoc, "kouzaToggle", "2", clickret)
            If clickret = 1 Then
                DebugPrint("OrderEntry R:020", "Log.txt")
                i = 0
                out状態 = "失敗(口座指定エラー)"
                GoTo ENDROUTE
            End If
        ElseIf a口座 = "NISA" Then
            RadioClick(objDoc, "kouzaToggle", "3", clickret)
            If clickret = 1 Then
                DebugPrint("OrderEntry R:020", "Log.txt")
                i = 0
                out状態 = "失敗(口座指定エラー)"
                GoTo ENDROUTE
            End If
        End If


        '取引区分設定

        Dim qtext As String

        ' The order of checks matters: text containing 現物 wins first, then 無期限 maps to 一般信用, and
        ' anything else, such as "制度信用", maps to 制度.
        If (InStr(a取引区分, "現物", CompareMethod.Text) > 0) Then

            qtext = "現物"

        ElseIf (InStr(a取引区分, "無期限", CompareMethod.Text) > 0) Then

            qtext = "一般信用"

        Else

            qtext = "制度"

        End If

        Dim result As Boolean

        result = False

        Dim objlabel As MSHTML.HTMLLabelElement

        ' Clicks the first label whose text contains qtext. If none matches, the call returns 0 at
        ' once without passing through ENDROUTE.
        For Each objlabel In objDoc.getElementsByTagName("label")
            If (InStr(objlabel.innerText, qtext)) > 0 Then
                objlabel.click()
                result = True
                Exit For
            End If
        Next

        If result = False Then
            i = 0
            out状態 = "失敗(取引区分無効)"
            OrderEntry = i
            Exit Function
        End If


        ret = IE_CompleteM(ObjIE_GMO, "", 10, 10)

        If ret = 1 Then
            i = -2
            out状態 = "失敗(IE TimeOut)"
            OrderEntry = i
            Exit Function
        End If

        Thread.Sleep(m_option_sleep)


        '執行区分

        Dim 注文タイプ As String

        ' Only stop orders use the 逆指値 label; every other execution kind uses 通常.
        If a執行 = "逆指" Then
            注文タイプ = "逆指値"
        Else
            注文タイプ = "通常"
        End If

        result = False

        For Each objlabel In objDoc.getElementsByTagName("label")
            If (InStr(objlabel.innerText, 注文タイプ)) > 0 Then
                objlabel.click()
                result = True
                Exit For
            End If
        Next

        If result = False Then
            i = 0
            out状態 = "失敗(注文タイプ無効)"
            OrderEntry = i
            Exit Function
        End If

        '売り買い

        ret = IE_CompleteM(ObjIE_GMO, "", 10, 10)

        If ret = 1 Then
            i = -2
            out状態 = "失敗(IE TimeOut)"
            OrderEntry = i
            Exit Function
        End If

        Thread.Sleep(m_option_sleep)

        Dim 売買 As String

        ' Side comes from the sign of aNum. The first label containing 売 or 買 is clicked, and
        ' there is no failure check if none is found.
        If aNum < 0 Then
            DebugPrint("OrderEntry   R:D012", "Log.txt")
            売買 = "売"
        Else
            売買 = "買"
        End If

        For Each objlabel In objDoc.getElementsByTagName("label")
            If (InStr(objlabel.innerText, 売買)) > 0 Then
                objlabel.click()
                Exit For
            End If
        Next

        ret = IE_CompleteM(ObjIE_GMO, "", 10, 10)

        If ret = 1 Then
            i = -2
            out状態 = "失敗(IE TimeOut)"
            OrderEntry = i
            Exit Function
        End If

        Thread.Sleep(m_option_sleep)


        objInput = objDoc.getElementById("jyuchuuSuuryo")
        ' Str puts a leading space before a positive number, so Trim is needed. For example, aNum
        ' = -300 gives "300".
        objInput.value = Trim(Str(Math.Abs(aNum)))


        If a執行 <> "逆指" Then

            ' Market-type executions click marketOrder instead of filling limitPrice.
            If a執行 = "成行" Or a執行 = "寄成" Or a執行 = "引成" Then

                objDoc.getElementById("marketOrder").click()

                ret = IE_CompleteM(ObjIE_GMO, "", 10, 10)

                If ret = 1 Then
                    i = -2
                    out状態 = "失敗(IE TimeOut)"
                    OrderEntry = i
                    Exit Function
                End If

                Thread.Sleep(m_option_sleep)

            Else

                ' Limit-type executions put aValue, possibly adjusted above, into limitPrice.
                objInput = objDoc.all.item("limitPrice")
                objInput.value = Trim(Str(aValue))

            End If

            Dim 執行 As String
            執行 = ""

            ' Maps the execution code to a label text. 指値 and 成行 map to an empty string, so no
            ' extra label is clicked for them.
            If a執行 = "寄成" Or a執行 = "寄指" Then
                執行 = "寄付"

            ElseIf a執行 = "引成" Or a執行 = "引指" Then
                執行 = "引け"

            ElseIf a執行 = "不成" Or a執行 = "指成" Then
                執行 = "指成"

            ElseIf a執行 = "ＩＯＣ成" Or a執行 = "ＩＯＣ指" Then
                執行 = "IOC"

            End If

            If 執行 <> "" Then
                For Each objlabel In objDoc.getElementsByTagName("label")
                    If (InStr(objlabel.innerText, 執行)) > 0 Then
                        objlabel.click()
                        Exit For
                    End If
                Next

                ret = IE_CompleteM(ObjIE_GMO, "", 10, 10)

                If ret = 1 Then
                    i = -2
                    out状態 = "失敗(IE TimeOut)"
                    OrderEntry = i
                    Exit Function
                End If

                Thread.Sleep(m_option_sleep)
            End If

        Else

            ' For a stop order, aValue is the trigger price. A buy triggers on a rise (Above) and
            ' a sell on a fall (Below).
            objInput = objDoc.all.item("triggerPrice")
            objInput.value = Trim(Str(aValue))

            If aNum < 0 Then
                objInput = objDoc.getElementById("triggerVectorToggleBelow")
                objInput.click()

            Else
                objInput = objDoc.getElementById("triggerVectorToggleAbove")
                objInput.click()
            End If


            '逆指の場合一旦成約行を軸にする
            ret = IE_CompleteM(ObjIE_GMO, "", 10, 10)

            If ret = 1 Then
                i = -2
                out状態 = "失敗(IE TimeOut)"
                OrderEntry = i
                Exit Function
            End If

            Thread.Sleep(m_option_sleep)

            ' A post-trigger limit of 0, including one zeroed by the band adjustment, makes the
            ' order go to market after the trigger.
            If IsNothing(a逆指値発動後指値) Or a逆指値発動後指値 = 0.0 Then
                objInput = objDoc.getElementById("marketOrder")
                objInput.click()

                '逆指の場合一旦成約行を軸にする
                ret = IE_CompleteM(ObjIE_GMO, "", 10, 10)

                If ret = 1 Then
                    i = -2
                    out状態 = "失敗(IE TimeOut)"
                    OrderEntry = i
                    Exit Function
                End If

                Thread.Sleep(m_option_sleep)
            Else
                ' With a post-trigger limit, the IOC label is clicked unless m_option_slip執行区分 is
                ' 指値, in which case the jump to DOIOC skips it.
                objInput = objDoc.getElementById("limitPrice")
                objInput.value = Trim(Str(a逆指値発動後指値))

                If m_option_slip執行区分 = "指値" Then GoTo DOIOC
                For Each objlabel In objDoc.getElementsByTagName("label")
                    If (InStr(objlabel.innerText, "ＩＯＣ")) > 0 Then
                        objlabel.click()
                        Exit For
                    End If
                Next

                ret = IE_CompleteM(ObjIE_GMO, "", 10, 10)

                If ret = 1 Then
                    i = -2
                    out状態 = "失敗(IE TimeOut)"
                    OrderEntry = i
                    Exit Function
                End If

                Thread.Sleep(m_option_sleep)
            End If


        End If

DOIOC:
        ' An expiry date is entered only for 指値 or 逆指 orders. If the band adjustment switched the
        ' order to 成行, no date is set.
        If a注文期限 <> "" And (a執行 = "指値" Or a執行 = "逆指") Then
            objInput = objDoc.getElementById("invalidDateToggleShitei")
            objInput.click()

            objInput = objDoc.getElementById("designatedDate")
            ' おそらく期間は有効期限は休日を指定できません。
            objInput.value = a注文期限

        End If

        DebugPrint("OrderEntry   R:D013", "Log.txt")

        ' The PIN comes from m_pin; a wrong PIN is detected only from the messages after submit.
        objInput = objDoc.getElementById("pinCode")
        objInput.value = Me.m_pin

        ' After this click and the long wait, a single orderButton click below submits the order;
        ' no separate confirmation page is handled.
        objDoc.getElementById("omitConfirm").click()

        ret = IE_CompleteM(ObjIE_GMO, "", 500, 10)

        If ret = 1 Then
            i = -2
            out状態 = "失敗(IE TimeOut)"
            OrderEntry = i
            Exit Function
        End If

        Thread.Sleep(m_option_sleep)

        DebugPrint("OrderEntry   R:D014", "Log.txt")

        ' Test mode stops with the form filled but not submitted, and returns 1 with テスト成功.
        If (m_option_Testmode) Then
            DebugPrint("OrderEntry   R:D0141", "Log.txt")
            i = 1
            out状態 = "テスト成功"
        Else

            ' A provisional status; the completion check below may overwrite it.
            out状態 = "成功"

            Dim objButton As MSHTML.HTMLButtonElement

            objButton = objDoc.getElementById("orderButton")
            objButton.click()

            Thread.Sleep(m_option_sleep)

            ret = IE_CompleteM(ObjIE_GMO, "", 10, 10)

            If ret = 1 Then
                i = -2
                out状態 = "失敗(IE TimeOut)"
                OrderEntry = i
                Exit Function
            End If

            '正常終了判定
            '注文内容を確認する

            Thread.Sleep(m_option_sleep)

            DebugPrint("OrderEntry   R:D015", "Log.txt")

            ipos = InStr(objDoc.body.innerHTML, "id=""orderPanelCompleteArea"" hidden=", CompareMethod.Text)

            ' The completion area carries a hidden attribute until the order is accepted, so not
            ' finding that text means success.
            If ipos = 0 And Not IsDBNull(ipos) Then
                DebugPrint("OrderEntry   R:D016", "Log.txt")
                i = 1
                out状態 = "成功"
            Else
                DebugPrint("OrderEntry   R:D017", "Log.txt")
                ' A generic failure is set first. Each message check below may overwrite i and the
                ' status, so the last match in this sequence decides the result.
                i = 0
                out状態 = "失敗(その他のエラー:稀に発注が成功している場合がありますので確認をお願い致します。)"
                ipos = InStr(objDoc.body.innerHTML, "取引区分を指定してください", CompareMethod.Text)
                If ipos <> 0 Then
                    i = 0
                    out状態 = "失敗(取引区分指定失敗)"
                    DebugPrint("OrderEntry   R:D017-0-1", "Log.txt")
                    Excelを手前に設定()
                End If

                ipos = InStr(objDoc.body.innerHTML, "同一銘柄で売り買い双方", CompareMethod.Text)
                If ipos <> 0 Then
                    i = -1
                    out状態 = "失敗(相対取引)"
                    DebugPrint("OrderEntry   R:D017-0-2", "Log.txt")
                    Excelを手前に設定()
                End If

                ipos = InStr(objDoc.body.innerHTML, "同一銘柄での売り買い双方", CompareMethod.Text)
                If ipos <> 0 Then
                    i = -1
                    out状態 = "失敗(相対取引)"
                    DebugPrint("OrderEntry   R:D017-0-3", "Log.txt")
                    Excelを手前に設定()
                End If

                ipos = InStr(objDoc.body.innerHTML, "市場が注文を受け付けて", CompareMethod.Text)

                If ipos <> 0 Then
                    ' Messages about market hours, server load, PIN errors and order-time windows
                    ' set -2 rather than -1.
                    i = -2
                    out状態 = "失敗(受付時間外)"
                    DebugPrint("OrderEntry   R:D017-0", "Log.txt")
                    Excelを手前に設定()
                End If

                ipos = InStr(objDoc.body.innerHTML, "ただいま、システムは大変込み合っております。", CompareMethod.Text)

                If ipos <> 0 Then
                    i = -2
                    out状態 = "失敗(サーバー混雑中)"
                    DebugPrint("OrderEntry   R:D017-1", "Log.txt")
                    DebugMsgBox("ただいまサーバーが大変込み合っています。時間をおいてから再度お試し下さい。", vbOKOnly + vbCritical + vbMsgBoxSetForeground, "")
                    Excelを手前に設定()
                End If


                ipos = InStr(objDoc.body.innerHTML, "信用新規売が可能な銘柄ではありません", CompareMethod.Text)

                If ipos <> 0 Then
                    i = -1
                    out状態 = "失敗(売り禁)"
                    DebugPrint("OrderEntry   R:D018", "Log.txt")
                    Excelを手前に設定()
                End If


                ipos = InStr(objDoc.body.innerHTML, "数量が銘柄の取引単位に従っていません", CompareMethod.Text)

                If ipos <> 0 Then
                    i = -1
                    out状態 = "失敗(取引単位NG)"
                    DebugPrint("OrderEntry   R:D019", "Log.txt")
                    Excelを手前に設定()
                    DebugMsgBox(aCode & ":数量が銘柄の取引単位に従っていません。翌日分割/単元変更される銘柄の可能性があります。", vbCritical, "")
                End If

                ipos = InStr(objDoc.body.innerHTML, "指値が呼値単位でありません", CompareMethod.Text)

                If ipos <> 0 Then
                    i = -1
                    out状態 = "失敗(呼値単位NG)"
                    DebugPrint("OrderEntry   R:D020)", "Log.txt")
                    Excelを手前に設定()
                    DebugMsgBox("指値条件が呼値単位でありません。", vbOKOnly + vbCritical + vbMsgBoxSetForeground, "")
                End If

                ipos = InStr(objDoc.body.innerHTML, "逆指値条件が呼値単位でありません", CompareMethod.Text)

                If ipos <> 0 Then
                    i = -1
                    out状態 = "失敗(呼値単位NG)"
                    DebugPrint("OrderEntry   R:D021", "Log.txt")
                    Excelを手前に設定()
                    DebugMsgBox("逆指値条件が呼値単位でありません。", vbOKOnly + vbCritical + vbMsgBoxSetForeground, "")
                End If

                ipos = InStr(objDoc.body.innerHTML, "逆指値条件に即時執行する条件は指定", CompareMethod.Text)

                If ipos <> 0 Then
                    i = -1
                    out状態 = "失敗(逆指し即時執行)"
                    DebugPrint("OrderEntry   R:D022", "Log.txt")
                    Excelを手前に設定()
                    DebugMsgBox("GMOクリック証券では逆指値条件に即時執行する条件は指定できません。指値欄を空欄にして成り行きとするか、即時執行とならない逆指値に調整して再度お試し下さい。", vbOKOnly + vbCritical + vbMsgBoxSetForeground, "")
                End If

                ipos = InStr(objDoc.body.innerHTML, "ただいまの時間は注文を", CompareMethod.Text)

                If ipos <> 0 Then
                    i = -2
                    out状態 = "失敗(注文不可時間)"
                    DebugPrint("OrderEntry   R:D023", "Log.txt")
                    Excelを手前に設定()
                    DebugMsgBox("ただいまの時間は注文を受け付けておりません｡処理を中断します。", vbOKOnly + vbCritical + vbMsgBoxSetForeground, "")
                End If

                ipos = InStr(objDoc.body.innerHTML, "取引暗証番号の不正入力", CompareMethod.Text)

                If ipos <> 0 Then
                    i = -2
                    out状態 = "失敗(取引暗証番号NG)"
                    DebugPrint("OrderEntry   R:D024", "Log.txt")
                    Excelを手前に設定()
                    DebugMsgBox("取引暗証番号の不正入力が、規定回数を超えたためロックされています。処理を中断します。", vbOKOnly + vbCritical + vbMsgBoxSetForeground, "")
                End If

                ipos = InStr(objDoc.body.innerHTML, "取引暗証番号が正しくありません", CompareMethod.Text)

                If ipos <> 0 Then
                    i = -2
                    out状態 = "失敗(取引暗証番号NG)"
                    DebugPrint("OrderEntry   R:D025", "Log.txt")
                    Excelを手前に設定()
                    DebugMsgBox("取引暗証番号が正しくありません。処理を中断します。不正入力が規定回数を超えるとロックされてしまいますのでご注意下さい。", vbOKOnly + vbCritical + vbMsgBoxSetForeground, "")
                End If

                ipos = InStr(objDoc.body.innerHTML, "信用新規規制されています", CompareMethod.Text)

                ' These two checks change only the status text, so i keeps the 0 set above.
                If ipos <> 0 Then
                    out状態 = "失敗(信用新規規制)"
                    DebugPrint("OrderEntry   R:D026", "Log.txt")

                End If

                ipos = InStr(objDoc.body.innerHTML, "制度信用取引が可能な銘柄ではありません。", CompareMethod.Text)

                If ipos <> 0 Then
                    out状態 = "失敗(制度信用不可)"
                    DebugPrint("OrderEntry   R:D027", "Log.txt")
                End If

                ipos = InStr(objDoc.body.innerHTML, "保証金現金が不足しているためお受けできません。", CompareMethod.Text)

                If ipos <> 0 Then
                    ' A shortage of margin or funds returns -2 when m_option_余力不足時中断 is on, and -1
                    ' otherwise.
                    If m_option_余力不足時中断 Then
                        i = -2
                    Else
                        i = -1
                    End If
                    out状態 = "失敗(保証金現金不足)"
                    DebugPrint("OrderEntry   R:D027-1", "Log.txt")
                End If


                ipos = InStr(objDoc.body.innerHTML, "信用新規建余力が不足しているためお受けできません。", CompareMethod.Text)

                If ipos <> 0 Then
                    If m_option_余力不足時中断 Then
                        i = -2
                    Else
                        i = -1
                    End If
                    out状態 = "失敗(信用新規建余力不足)"
                    DebugPrint("OrderEntry   R:D028", "Log.txt")
                End If


                ipos = InStr(objDoc.body.innerHTML, "指値が制限値幅の範囲でありません。", CompareMethod.Text)

                If ipos <> 0 Then
                    i = -1
                    out状態 = "失敗(指値が制限値幅の範囲外)"
                    DebugPrint("OrderEntry   R:D029", "Log.txt")
                End If

                ipos = InStr(objDoc.body.innerHTML, "逆指値が制限値幅の範囲でありません。", CompareMethod.Text)

                If ipos <> 0 Then
                    i = -1
                    out状態 = "失敗(逆指値が制限値幅の範囲外)"
                    DebugPrint("OrderEntry   R:D030", "Log.txt")
                End If


                ipos = InStr(objDoc.body.innerHTML, "現物買付余力が不足しているか", CompareMethod.Text)

                If ipos <> 0 Then
                    i = -1
                    out状態 = "失敗(現物買付余力不足or日計り取引による差金決済取引に該当)"
                    DebugPrint("OrderEntry   R:D0032", "Log.txt")
                End If


                ipos = InStr(objDoc.body.innerHTML, "立会時間中に執行区分「寄付」", CompareMethod.Text)

                If ipos <> 0 Then
                    i = -1
                    out状態 = "失敗(立会時間中に執行区分「寄付」)"
                    DebugPrint("OrderEntry   R:D033", "Log.txt")
                End If


                ipos = InStr(objDoc.body.innerHTML, "対当売買になるような", CompareMethod.Text)

                If ipos <> 0 Then
                    i = -1
                    out状態 = "失敗(対当売買)"
                    DebugPrint("OrderEntry   R:D035", "Log.txt")
                End If

                ipos = InStr(objDoc.body.innerHTML, "立会時間中に執行区分「寄付」", CompareMethod.Text)

                If ipos <> 0 Then

                    i = -1
                    out状態 = "失敗(立会中に寄付)"
                    DebugPrint("OrderEntry   R:D036", "Log.txt")
                End If

                ipos = InStr(objDoc.body.innerHTML, "有効期限は休日を指定できません。", CompareMethod.Text)
                If ipos <> 0 Then
                    i = -1
                    out状態 = "失敗(有効期限は休日を指定できません。)"
                    DebugPrint("OrderEntry   R:D036", "Log.txt")
                End If

                ipos = InStr(objDoc.body.innerHTML, "有効期限の指定日はYYYYMMDDの形式で入力してください", CompareMethod.Text)
                If ipos <> 0 Then
                    i = -1
                    out状態 = "失敗(有効期限がYYYYMMDD以外)"
                    DebugPrint("OrderEntry   R:D036-1", "Log.txt")
                End If

                ipos = InStr(objDoc.body.innerHTML, "一般信用売の新規取引を停止", CompareMethod.Text)
                If ipos <> 0 Then
                    i = 0
                    out状態 = "失敗(一般信用売停止中)"
                    DebugPrint("OrderEntry   R:D036-2", "Log.txt")
                End If


                ' When no known message matched, the page is given one more wait and a sleep five
                ' times as long, and then checked again. The result is success or -1, and the
                ' generic text stays in place on failure.
                If out状態 = "失敗(その他のエラー:稀に発注が成功している場合がありますので確認をお願い致します。)" Then

                    ret = IE_CompleteM(ObjIE_GMO, "", 10, 10)

                    If ret = 1 Then
                        i = -2
                        out状態 = "失敗(IE TimeOut)"
                        OrderEntry = i
                        Exit Function
                    End If

                    Thread.Sleep(m_option_sleep * 5)

                    ipos = InStr(objDoc.body.innerHTML, "id=""orderPanelCompleteArea"" hidden=", CompareMethod.Text)

                    If ipos = 0 And Not IsDBNull(ipos) Then
                        DebugPrint("OrderEntry   R:D036-3", "Log.txt")
                        i = 1
                        out状態 = "成功"
                    Else
                        DebugPrint("OrderEntry   R:D036-4", "Log.txt")
                        i = -1
                        Excelを手前に設定()
                    End If

                End If

            End If
        End If

' Early failures after login, and the normal end of an order, both arrive here, so the session
' value is refreshed from whatever page is showing.
ENDROUTE:

        DebugPrint("OrderEntry   R:D037", "Log.txt")


        Dim tempURL As String

        ' cutoff takes the current URL, the trading host prefix and "/", and the result becomes
        ' session_GMO.
        tempURL = objDoc.url
        'clickセッション確定
        session_GMO = cutoff(tempURL, "https://kabu.click-sec.com/", "/", 1, 0, 0)


        ' Margin and cash order-history URLs are built from the same session value and share the
        ' same path.
        m_Shinyou_Url = "https://kabu.click-sec.com/" & session_GMO & "/kabu/findOrderHistories.do"
        m_Genbutsu_Url = "https://kabu.click-sec.com/" & session_GMO & "/kabu/findOrderHistories.do"

        On Error GoTo 0
        Thread.Sleep(m_option_sleep)

        ' i holds the code chosen along the way: 1, 0, -1 or -2.
        OrderEntry = i
        Exit Function

' Any untrapped error returns -2 and passes the class name, method name, last_message(), the error
' text and the current status to PutErrorMessage.
err:
        i = -2
        OrderEntry = i
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, last_message(), Err.Description, out状態)
        On Error GoTo 0
    End Function
End Class
