' Places a closing order for an existing position by driving a shared Internet Explorer instance
' through the broker's web order screens. OrderExit first makes sure the browser holds a logged-in
' page and normalizes the market, trade-type and execution arguments. It then goes either to the
' cash holdings list or to the margin symbol search, fills the order form field by field and
' submits it with the stored PIN. After each navigation or click that reloads the page, it waits
' on IE_CompleteM and sleeps for m_option_sleep, and a timeout there returns -2 at once. The
' result page is scanned for known rejection texts, and on normal exit the session segment of the
' final URL is saved into the order-history URL fields.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Text.RegularExpressions
Imports SHDocVw

Partial Public Class ClassGMO
    Inherits ClassBase


    '*******************************************************************************
    '　機能：クロスにポジションを決済する関数
    '　引数：[I/ ]aCode      :銘柄コード
    '　　　：[I/ ]aMarket    :市場コード{""|"t"(default):東証,"q":SOR}
    '　　　：[I/ ]aNum       :数量（半角数字）ex."150", 売買区分は数量の符号(+:買建;-:売建)から自動判定
    '　　　：[I/ ]a執行      :執行条件{""(default):指値,"成行","寄成","引成","不成","ＩＯＣ成","寄指","引指","逆指","ＩＯＣ指"}
    '　　　：[I/ ]aValue     :指値or逆指値発動価格（半角数字）ex."5012"
    '　　　：[I/ ]a取引区分  :取引区分{"現物"|"saor(無期限)"|""|"seidoor(制度6ヶ月)"}
    '　　　：[I/ ]a逆指値発動後指値:逆指し値発動後の執行区分が指し値の時の指し値価格
    '　　　：[I/ ]a注文期限  :注文期限（yyyymmdd）
    '　　　：[ /O]Out状態    :実行結果ステータス
    '　戻値：1:成功
    '　　　：0:失敗（内容確認要）
    '　備考：
    '
    '*******************************************************************************
    Function OrderExit(ByVal aCode As String, ByVal aMarket As String, ByVal aNum As Integer, ByVal a執行 As String, ByVal aValue As Double, ByVal a取引区分 As String, ByVal a逆指値発動後指値 As Double, ByVal a注文期限 As String, ByRef Out状態 As String) As Integer

        ' Any unhandled error jumps to catch_err, which returns -2. Sections below switch to
        ' Resume Next and back, so the active error mode depends on the section. Return values
        ' used in the body are 1 for success or test success, 0 for an unclear failure, -1 for an
        ' order the site or the arguments rejected, and -2 for connection, timeout, PIN and
        ' unexpected errors.
        On Error GoTo catch_err

        DebugPrint(Me.GetType().FullName)

        ' Cleared before Login so that, if Login fails, a nonzero flag afterwards tells a browser
        ' timeout apart from an ordinary login error.
        timeout_flag = 0
        Dim R As Integer
        R = 0

        If Not IsNumeric(a逆指値発動後指値) Then
            a逆指値発動後指値 = 0
        End If

        ' Errors here, such as a browser reference whose document cannot be read, are ignored so
        ' the login block below can decide what to do.
        On Error Resume Next ' エラーが発生しても中断しない
        'ログアウト状態の時はログインする
        Dim objhtmldoc As MSHTML.HTMLDocument
        objhtmldoc = ObjIE_GMO.Document
        ' When the current page URL lacks the expected host fragment, the browser reference is
        ' discarded, which forces the logout and fresh login in the next block.
        If InStr(LCase(objhtmldoc.url), "sec.com", CompareMethod.Text) = 0 Then
            ObjIE_GMO = Nothing
        End If
        On Error GoTo 0 ' エラー捕捉機能を無効化

        On Error Resume Next
        ' A missing browser object means there is no usable session: log out, log in again and, on
        ' failure, return -2, with timeout_flag choosing between the timeout and login-error
        ' statuses.
        If IsNothing(ObjIE_GMO) Then
            Logout()
            If Login() = False Then
                If timeout_flag = 0 Then
                    Call Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbCritical Or CType(&H40000, MsgBoxStyle))
                    Out状態 = "ログインエラー"
                Else
                    Out状態 = "失敗(IE TimeOut)"
                End If
                R = -2
                OrderExit = R
                Exit Function
            End If
        End If

        On Error GoTo catch_err

        '画面操作前の項目チェック
        aMarket = ConvMarketCode(aMarket)
        ' The converted values drive every later string comparison, such as "t"/"q" for the market
        ' and "逆指" or "成行" for execution, so the branches below expect these converted forms.
        a取引区分 = Conv取引区分(a取引区分)
        a執行 = Conv執行条件(a執行, True)
        If IsNothing(aValue) Or IsDBNull(aValue) Then
            aValue = 0
        End If

        ' catch_err does not overwrite this status, so an unexpected error later leaves "処理中" for
        ' the caller and for PutErrorMessage.
        Out状態 = "処理中"
        Threading.Thread.Sleep(m_option_sleep)

        Dim objhtmlelement As MSHTML.HTMLInputElement
        Dim objHTMLAnchor As MSHTML.HTMLAnchorElement
        Dim objhtmlselect As MSHTML.HTMLSelectElement
        Dim objhtmlbutton As MSHTML.HTMLButtonElement
        Dim objhtmlLabel As MSHTML.HTMLLabelElement
        Dim objhtmlbody As MSHTML.HTMLBody
        Dim objHTMLDivElement As MSHTML.HTMLDivElement

        Dim i As Integer

        On Error Resume Next ' エラーが発生しても中断しない
        'ログイン状態チェック
        If IsNothing(ObjIE_GMO.Document) Then
            ' A browser object without a document means the connection is gone; this path goes to
            ' EndRoutine with -2 instead of retrying.
            Out状態 = "失敗(接続エラー)"
            DebugPrint("OrderExit  R:D001")
            R = -2
            Excelを手前に設定()
            DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbCritical Or CType(&H40000, MsgBoxStyle))
            GoTo EndRoutine

        End If

        On Error GoTo catch_err

        '表示初期位置
        ObjIE_GMO.Navigate("https://www.click-sec.com/redirect/sso.html?/loginweb/sso-redirect?s=01&p=01", 4)
        '遷移完了待ち
        If IE_CompleteM(ObjIE_GMO, "", 10, 10) = 1 Then
            ' The navigation above uses flag 4 (navNoReadFromCache), so the start page is fetched
            ' fresh. IE_CompleteM returning 1 is treated as a timeout; this and every later
            ' timeout branch exit directly and skip EndRoutine, so the session URL fields keep
            ' their previous values.
            R = -2
            Out状態 = "失敗(IE TimeOut)"
            OrderExit = R
            Exit Function
        End If
        Threading.Thread.Sleep(m_option_sleep)

        objhtmldoc = ObjIE_GMO.Document

        ' A maintenance notice in the page body aborts with -2 before any form field is touched.
        If InStr(LCase(objhtmldoc.body.innerHTML), "メンテナンス時間中のため", CompareMethod.Text) Then
            R = -2
            Out状態 = "失敗(メンテナンス時間中)"
            Call Excelを手前に設定()
            Call DebugMsgBox("メンテナンス時間中です。", vbCritical Or CType(&H40000, MsgBoxStyle))
            GoTo EndRoutine
        End If

        '注文エリア遷移
        If a取引区分 = "現物" Then

            ' cutoff takes the path segment right after the host in the post-redirect URL, and the
            ' holdings list page is addressed under that session segment.
            session_GMO = cutoff(objhtmldoc.url, "https://kabu.click-sec.com/", "/")
            ObjIE_GMO.Navigate("https://kabu.click-sec.com/" & session_GMO & "/kabu/genPositionList.do", 4)

            '遷移完了待ち
            If IE_CompleteM(ObjIE_GMO, "", 10, 10) = 1 Then
                R = -2
                Out状態 = "失敗(IE TimeOut)"
                OrderExit = R
                Exit Function
            End If
            Threading.Thread.Sleep(m_option_sleep)
            objhtmldoc = ObjIE_GMO.Document
            '銘柄コード入力
            objhtmlelement = objhtmldoc.getElementById("securityCode")
            ' The cash path filters the holdings list by code, then looks for a sell link on the
            ' result.
            objhtmlelement.value = aCode
            '検索ボタンクリック
            objhtmlbutton = objhtmldoc.getElementById("SearchButton")
            objhtmlbutton.click()


            '遷移完了待ち
            If IE_CompleteM(ObjIE_GMO, "", 10, 10) = 1 Then
                R = -2
                Out状態 = "失敗(IE TimeOut)"
                OrderExit = R
                Exit Function
            End If
            Threading.Thread.Sleep(m_option_sleep)
            objhtmldoc = ObjIE_GMO.Document

            Dim flag As Integer
            flag = 0
            ' The first anchor whose text, trimmed and with line feeds removed, equals exactly
            ' "売注文" is clicked, and flag records that one was found. If several holdings are
            ' listed, only the first matching link is used.
            For Each objHTMLAnchor In objhtmldoc.getElementsByTagName("A")
                Dim objtext
                objtext = Trim(objHTMLAnchor.innerText)
                objtext = Replace(objtext, vbLf, "")
                If objtext = "売注文" Then
                    flag = 1
                    objHTMLAnchor.click()
                    If IE_CompleteM(ObjIE_GMO, "", 10, 10) = 1 Then
                        R = -2
                        Out状態 = "失敗(IE TimeOut)"
                        OrderExit = R
                        Exit Function
                    End If
                    Threading.Thread.Sleep(m_option_sleep)
                    Exit For
                End If
            Next

            ' No sell link means no cash holding for this code; this is reported as an order-level
            ' failure (-1), not a connection error.
            If flag = 0 Then
                Out状態 = "失敗(保有株式なし)"
                R = -1
                GoTo EndRoutine
            End If
            objhtmldoc = ObjIE_GMO.Document
        Else
            '銘柄コード入力
            objhtmlelement = objhtmldoc.getElementById("searchKey")
            ' On the margin path, the symbol search box sits on the start page itself.
            objhtmlelement.value = aCode
            '検索ボタンクリック
            objhtmlbutton = objhtmldoc.getElementById("meigaraSearchButton")
            objhtmlbutton.click()

            '遷移完了待ち
            If IE_CompleteM(ObjIE_GMO, "", 10, 10) = 1 Then
                R = -2
                Out状態 = "失敗(IE TimeOut)"
                OrderExit = R
                Exit Function
            End If
            Threading.Thread.Sleep(m_option_sleep)
            objhtmldoc = ObjIE_GMO.Document

            ' "該当件数" appearing after the search means a result-count page came back instead of an
            ' order form, and this is reported as an unsupported symbol.
            If InStr(objhtmldoc.body.innerHTML, "該当件数", CompareMethod.Text) <> 0 Then
                Out状態 = "失敗(未対応銘柄)"
                DebugPrint("OrderExit  R:D002")
                R = -1
                GoTo EndRoutine
            End If
        End If

        '銘柄コード入力が出来てない場合
        If IsNothing(objhtmldoc.getElementById("searchKey")) Then

            ' Both paths must end on a page that still has the symbol search box and the search
            ' button. The order form steps below run only when both are present.
            Out状態 = "失敗(接続エラー)"
            DebugPrint("OrderExit  R:D003")
            R = -2
            Call Excelを手前に設定()
            Call DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbCritical Or CType(&H40000, MsgBoxStyle))

            '検索ボタンをクリックしてない場合
        ElseIf IsNothing(objhtmldoc.getElementById("meigaraSearchButton")) Then
            Out状態 = "失敗(接続エラー)"
            DebugPrint("OrderExit  R:D004")
            R = -2
            Call Excelを手前に設定()
            Call DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbCritical Or CType(&H40000, MsgBoxStyle))

            '該当件数が表示される場合
        Else

            ' Resume Next covers the price adjustment. A failed parse leaves Limit at 0 or Stop at
            ' 999999999, and that bound then never changes a price.
            On Error GoTo 0 ' エラー捕捉機能を無効化
            On Error Resume Next ' エラーが発生しても中断しない

            DebugPrint("OrderExit  R:D0052")

            ' Auto-adjustment runs only when the option is on and at least one of the two prices
            ' is nonzero. It reads the allowed price range shown on the form, then either pulls an
            ' out-of-range price to the edge of the range or turns the order into a market order.
            If m_option_指値自動調整 = True And ((Not IsDBNull(aValue) And aValue <> 0) Or (Not IsDBNull(a逆指値発動後指値) And a逆指値発動後指値 <> 0)) Then

                '1000円未満の場合のお見積りはLimitから抽出 「800 ～ 999 」
                Dim Limit, [Stop] As Integer
                ' These defaults are wide enough that, if the range text is not found, no
                ' comparison below changes a price.
                Limit = 0
                [Stop] = 999999999
                ' In a regex, "." does not match line breaks, so the match runs from a ">" up to "
                ' ～" on one line; the greedy ".*" reaches the last " ～" on that line.
                Dim MuRegEx As New Regex(">.* ～")
                Dim MuMatch As MatchCollection = MuRegEx.Matches(objhtmldoc.body.innerHTML)
                If 0 < MuMatch.Count Then
                    Dim objMatch As Match = MuMatch(0)
                    Dim objValue = objMatch.Value.Replace(",", "")
                    ' Example: ">800 ～" gives "800 " (Mid from position 2 for 4 chars), and
                    ' Integer.Parse accepts the trailing space, so Limit = 800. Commas are removed
                    ' first, so ">1,200 ～" gives 1200.
                    Limit = Integer.Parse(Mid(objValue, 2, Len(objValue) - 1 - 1))
                End If
                ' Regex matching is case-sensitive regardless of Option Compare Text, so the
                ' upper-case "<S" pattern is tried when the lower-case one finds nothing.
                MuRegEx = New Regex(" ～ .*<s")
                MuMatch = MuRegEx.Matches(objhtmldoc.body.innerHTML)
                If MuMatch.Count = 0 Then
                    MuRegEx = New Regex(" ～ .*<S")
                    MuMatch = MuRegEx.Matches(objhtmldoc.body.innerHTML)
                End If

                If 0 < MuMatch.Count Then
                    Dim objMatch As Match = MuMatch(0)
                    Dim objValue = objMatch.Value.Replace(",", "")
                    ' This skips the leading " ～" (2 chars) and drops the trailing "<s" (2 chars).
                    ' For example, " ～ 999<s" has length 8, Mid from 3 for 4 chars gives " 999",
                    ' and Trim turns it into 999.
                    [Stop] = Integer.Parse(Trim(Mid(objValue, 1 + Len(" ～"), Len(objValue) - Len(" ～") - Len("<s"))))
                End If

                ' Buy side (aNum >= 0, which later clicks the "買" label). With Limit 800 and Stop
                ' 999, a stop order with trigger 1050 becomes 999 and one at 750 becomes a market
                ' order with price 0. A plain limit at 1050 becomes 成行 at 0, and one at 750
                ' becomes 800.
                If ((Not IsDBNull(aValue)) And aValue <> 0) Then
                    If aNum >= 0 Then
                        If a執行 = "逆指" Then
                            If IsDBNull([Stop]) Then
                                GoTo pass1
                            End If
                            If [Stop] < aValue Then
                                aValue = [Stop]
                            ElseIf aValue < Limit Then
                                aValue = 0
                                If a執行 = "寄指" Then
                                    a執行 = "寄成"
                                Else
                                    a執行 = "成行"
                                End If
                            End If
                        Else
                            If IsDBNull([Stop]) Or IsDBNull(Limit) Then
                                GoTo pass1
                            End If
                            If [Stop] < aValue Then
                                aValue = 0
                                ' A limit-at-open order that falls above the range becomes a
                                ' market-at-open order, so the 寄付 timing chosen later is kept;
                                ' other limit types become 成行.
                                If a執行 = "寄指" Then
                                    a執行 = "寄成"
                                Else
                                    a執行 = "成行"
                                End If
                            ElseIf aValue < Limit Then
                                aValue = Limit
                            End If
                        End If
                    End If
pass1:
                    Call DebugPrint("OrderExit  R:D006")
                    ' Sell side mirrors the buy rules. With Limit 800 and Stop 999, a stop trigger
                    ' at 1050 becomes a market order and one at 750 becomes 800. A plain limit at
                    ' 1050 becomes 999, and one at 750 becomes a market order.
                    If aNum < 0 Then
                        If a執行 = "逆指" Then
                            If IsDBNull([Stop]) Or IsDBNull(Limit) Then
                                GoTo pass2
                            End If
                            If [Stop] < aValue Then
                                aValue = 0
                                If a執行 = "寄指" Then
                                    a執行 = "寄成"
                                Else
                                    a執行 = "成行"
                                End If
                            ElseIf aValue < Limit Then
                                aValue = Limit
                            End If
                        Else
                            If IsDBNull([Stop]) Then
                                GoTo pass2
                            End If
                            If [Stop] < aValue Then
                                aValue = [Stop]
                            ElseIf aValue < Limit Then
                                aValue = 0
                                If a執行 = "寄指" Then
                                    a執行 = "寄成"
                                Else
                                    a執行 = "成行"
                                End If
                            End If

                        End If
                    End If

                End If
pass2:
                Call DebugPrint("OrderExit  R:D007")
                ' The post-trigger limit follows the same pattern, and 0 later means market
                ' execution after the trigger. On the buy side 1050 becomes 0 and 750 becomes 800;
                ' on the sell side 1050 becomes 999 and 750 becomes 0.
                If ((Not IsDBNull(a逆指値発動後指値)) And a逆指値発動後指値 <> 0) Then
                    If aNum >= 0 Then
                        If [Stop] < a逆指値発動後指値 Then
                            a逆指値発動後指値 = 0
                        ElseIf a逆指値発動後指値 < Limit Then
                            a逆指値発動後指値 = Limit
                        End If
                    End If
                    If aNum < 0 Then
                        If [Stop] < a逆指値発動後指値 Then
                            a逆指値発動後指値 = [Stop]
                        ElseIf a逆指値発動後指値 < Limit Then
                            a逆指値発動後指値 = 0
                        End If
                    End If
                End If
            End If

            On Error GoTo catch_err

            DebugPrint("OrderExit  R:D008")
            '銘柄内部へ遷移
            If aMarket = "t" Then
                ' Both "t" and "q" select MarketCode "001", and only when the page offers that
                ' option; otherwise the form's current market stays. An empty market skips the
                ' selection, and any other value fails with -1.
                If InStr(objhtmldoc.body.innerHTML, "value=""001"">東証", CompareMethod.Text) <> 0 Then
                    objhtmlselect = objhtmldoc.getElementById("MarketCode")
                    objhtmlselect.value = "001"
                End If
            ElseIf aMarket = "q" Then
                If InStr(objhtmldoc.body.innerHTML, "value=""001"">東証", CompareMethod.Text) <> 0 Then
                    objhtmlselect = objhtmldoc.getElementById("MarketCode")
                    objhtmlselect.value = "001"
                End If
            ElseIf aMarket <> "" Then
                DebugPrint("OrderEntry R:0081")
                R = -1
                Call Excelを手前に設定()
                Out状態 = "失敗(取引市場が不正です)"
                GoTo EndRoutine
            End If

            '取引区分をクリック
            DebugPrint("OrderExit  R:D009")
            Dim msg As String
            ' The trade type is matched by keyword, and anything containing neither 現物 nor 無期限
            ' falls to "制度".
            If InStr(a取引区分, "現物", CompareMethod.Text) > 0 Then
                msg = "現物"
            ElseIf InStr(a取引区分, "無期限", CompareMethod.Text) > 0 Then
                msg = "一般信用"
            Else
                msg = "制度"
            End If

            ' Labels are searched in document order and the first one containing msg is clicked,
            ' so the keyword must not occur in an earlier label's text. If none matches, nothing
            ' is clicked and the flow continues.
            For Each objhtmlLabel In objhtmldoc.getElementsByTagName("label")
                If InStr(objhtmlLabel.innerText, msg, CompareMethod.Text) > 0 Then
                    objhtmlLabel.click()
                    Exit For
                End If
            Next

            '遷移完了待ち
            If IE_CompleteM(ObjIE_GMO, "", 10, 10) = 1 Then
                R = -2
                Out状態 = "失敗(IE TimeOut)"
                OrderExit = R
                Exit Function
            End If
            Threading.Thread.Sleep(m_option_sleep)

            '執行条件をクリック
            If a執行 = "逆指" Then
                ' Stop orders use the "逆指値" option; everything else, including market and timed
                ' orders, uses "通常".
                msg = "逆指値"
            Else
                msg = "通常"
            End If

            For Each objhtmlLabel In objhtmldoc.getElementsByTagName("label")
                If InStr(objhtmlLabel.innerText, msg, CompareMethod.Text) > 0 Then
                    objhtmlLabel.click()
                    Exit For
                End If
            Next

            '遷移完了待ち
            If IE_CompleteM(ObjIE_GMO, "", 10, 10) = 1 Then
                R = -2
                Out状態 = "失敗(IE TimeOut)"
                OrderExit = R
                Exit Function
            End If
            Threading.Thread.Sleep(m_option_sleep)

            '売買区分をクリック
            DebugPrint("OrderExit  R:D010")
            ' The sign of aNum alone picks the side: negative clicks "売", and zero or positive
            ' clicks "買".
            If aNum < 0 Then
                msg = "売"
            Else
                msg = "買"
            End If

            For Each objhtmlLabel In objhtmldoc.getElementsByTagName("label")
                If InStr(objhtmlLabel.innerText, msg, CompareMethod.Text) > 0 Then
                    objhtmlLabel.click()
                    Exit For
                End If
            Next

            '遷移完了待ち
            If IE_CompleteM(ObjIE_GMO, "", 10, 10) = 1 Then
                R = -2
                Out状態 = "失敗(IE TimeOut)"
                OrderExit = R
                Exit Function
            End If
            Threading.Thread.Sleep(m_option_sleep)

            '現引後個別指定がある場合
            DebugPrint("OrderExit  R:D011")
            ' For margin orders, the element hensaiToggle is polled with up to 11 lookups and a
            ' sleep after each miss. If it never appears, the order goes on without clicking it.
            If a取引区分 <> "現物" Then
                DebugPrint("OrderExit  R:D011-2")
                On Error Resume Next ' エラーが発生しても中断しない
                Dim timeout As Integer = 0
Loop1:
                objhtmlelement = objhtmldoc.getElementById("hensaiToggle")
                If objhtmlelement Is Nothing Then
                    Threading.Thread.Sleep(m_option_sleep)
                    timeout = timeout + 1
                    If timeout <= 10 Then
                        GoTo Loop1
                    End If
                Else
                    objhtmlelement.click()
                End If
                On Error GoTo catch_err

            End If

            '数量入力
            objhtmlelement = objhtmldoc.getElementById("jyuchuuSuuryo")
            ' Str puts a leading space before non-negative numbers, which Trim removes. Math.Abs
            ' drops the sign already used for the side, so -150 is entered as "150".
            objhtmlelement.value = Trim(Str(Math.Abs(aNum)))

            '値段選択
            DebugPrint("OrderExit  R:D012")
            ' For non-stop orders, market types click marketOrder and the rest fill limitPrice.
            ' Str formats a Double with "." as the decimal separator whatever the culture, so
            ' 5012.5 becomes "5012.5".
            If a執行 <> "逆指" Then
                If a執行 = "成行" Or a執行 = "寄成" Or a執行 = "引成" Then
                    objhtmldoc.getElementById("marketOrder").click()
                    '遷移完了待ち
                    If IE_CompleteM(ObjIE_GMO, "", 10, 10) = 1 Then
                        R = -2
                        Out状態 = "失敗(IE TimeOut)"
                        OrderExit = R
                        Exit Function
                    End If
                    Threading.Thread.Sleep(m_option_sleep)
                Else
                    objhtmlelement = objhtmldoc.all.item("limitPrice")
                    objhtmlelement.value = Trim(Str(aValue))

                End If
                '執行指定時
                Dim msg_s As String
                msg_s = ""
                ' The timing part of the execution condition maps to a label to click: 寄付 for
                ' opening, 引け for closing, 指成 for "不成"/"指成", and ＩＯＣ. Plain 指値 and 成行 click
                ' nothing extra.
                If a執行 = "寄成" Or a執行 = "寄指" Then
                    msg_s = "寄付"
                ElseIf a執行 = "引成" Or a執行 = "引指" Then
                    msg_s = "引け"
                ElseIf a執行 = "不成" Or a執行 = "指成" Then
                    msg_s = "指成"
                ElseIf a執行 = "ＩＯＣ成" Or a執行 = "ＩＯＣ指" Then
                    msg_s = "ＩＯＣ"
                End If
                If msg_s <> "" Then
                    For Each objhtmlLabel In objhtmldoc.getElementsByTagName("label")
                        If InStr(objhtmlLabel.innerText, msg_s, CompareMethod.Text) > 0 Then
                            objhtmlLabel.click()
                            Exit For
                        End If
                    Next

                    '遷移完了待ち
                    If IE_CompleteM(ObjIE_GMO, "", 10, 10) = 1 Then
                        R = -2
                        Out状態 = "失敗(IE TimeOut)"
                        OrderExit = R
                        Exit Function
                    End If
                    Threading.Thread.Sleep(m_option_sleep)
                End If
            Else
                ' For stop orders, the trigger price goes into triggerPrice, and the trigger
                ' direction is "below" for sells and "above" for buys.
                objhtmlelement = objhtmldoc.all.item("triggerPrice")
                objhtmlelement.value = Trim(Str(aValue))

                If aNum < 0 Then
                    objhtmlelement = objhtmldoc.getElementById("triggerVectorToggleBelow")
                    objhtmlelement.click()
                Else
                    objhtmlelement = objhtmldoc.getElementById("triggerVectorToggleAbove")
                    objhtmlelement.click()
                End If

                '遷移完了待ち
                If IE_CompleteM(ObjIE_GMO, "", 10, 10) = 1 Then
                    R = -2
                    Out状態 = "失敗(IE TimeOut)"
                    OrderExit = R
                    Exit Function
                End If
                Threading.Thread.Sleep(m_option_sleep)

                ' A post-trigger limit of 0, including one set to 0 by the adjustment above, makes
                ' the order execute at market once triggered.
                If IsNothing(a逆指値発動後指値) Or a逆指値発動後指値 = 0 Then
                    objhtmlelement = objhtmldoc.getElementById("marketOrder")
                    objhtmlelement.click()
                    '遷移完了待ち
                    If IE_CompleteM(ObjIE_GMO, "", 10, 10) = 1 Then
                        R = -2
                        Out状態 = "失敗(IE TimeOut)"
                        OrderExit = R
                        Exit Function
                    End If
                    Threading.Thread.Sleep(m_option_sleep)
                Else
                    objhtmlelement = objhtmldoc.getElementById("limitPrice")
                    objhtmlelement.value = Trim(Str(a逆指値発動後指値))
                    ' Any m_option_slip執行区分 other than "指値" switches the post-trigger limit to IOC
                    ' through shikkouToggleIoc.
                    If m_option_slip執行区分 = "指値" Then
                        '通常注文を使用する
                    Else
                        'IOC制限を使用する
                        objhtmlelement = objhtmldoc.getElementById("shikkouToggleIoc")
                        objhtmlelement.click()
                    End If
                End If

                ' ＩＯＣ conditions also click the first label containing "ＩＯＣ".
                If a執行 = "ＩＯＣ成" Or a執行 = "ＩＯＣ指" Then
                    For Each objhtmlLabel In objhtmldoc.getElementsByTagName("label")
                        If InStr(objhtmlLabel.innerText, "ＩＯＣ", CompareMethod.Text) > 0 Then
                            objhtmlLabel.click()
                            Exit For
                        End If
                    Next
                    '遷移完了待ち
                    If IE_CompleteM(ObjIE_GMO, "", 10, 10) = 1 Then
                        R = -2
                        Out状態 = "失敗(IE TimeOut)"
                        OrderExit = R
                        Exit Function
                    End If
                    Threading.Thread.Sleep(m_option_sleep)
                End If

            End If
            ' An expiry date is entered only for "指値" or "逆指". It is passed through unchanged, so
            ' it must already be in yyyymmdd form; the YYYYMMDD message check after submission
            ' catches other formats.
            If a注文期限 <> "" And (a執行 = "指値" Or a執行 = "逆指") Then
                objhtmlelement = objhtmldoc.getElementById("invalidDateToggleShitei")
                objhtmlelement.click()
                objhtmlelement = objhtmldoc.getElementById("designatedDate")
                objhtmlelement.value = a注文期限
            End If


            'PIN入力
            DebugPrint("OrderExit  R:D013")
            ' m_pin is written into the form and omitConfirm is clicked. The wait after it passes
            ' 500 instead of 10 to IE_CompleteM.
            objhtmlelement = objhtmldoc.getElementById("pinCode")
            objhtmlelement.value = m_pin

            objhtmldoc.getElementById("omitConfirm").click()

            '遷移完了待ち
            If IE_CompleteM(ObjIE_GMO, "", 500, 10) = 1 Then
                R = -2
                Out状態 = "失敗(IE TimeOut)"
                OrderExit = R
                Exit Function
            End If
            Threading.Thread.Sleep(m_option_sleep)

            ' In test mode the form is left filled, orderButton is never clicked, and the result
            ' is reported as success.
            If m_option_Testmode = True Then
                DebugPrint("OrderExit  R:D014")
                R = 1
                Out状態 = "テスト成功"
            Else
                DebugPrint("OrderExit  R:D015")
                objhtmlbutton = objhtmldoc.getElementById("orderButton")
                objhtmlbutton.click()
                Threading.Thread.Sleep(m_option_sleep)

                '遷移完了待ち
                If IE_CompleteM(ObjIE_GMO, "", 10, 10) = 1 Then
                    R = -2
                    Out状態 = "失敗(IE TimeOut)"
                    OrderExit = R
                    Exit Function
                End If
                Threading.Thread.Sleep(m_option_sleep)

                DebugPrint("OrderExit  R:D016")
                '成功画面判定
                objhtmlbody = objhtmldoc.body
                ' Success means the completion panel is not marked hidden: the search for its id
                ' followed by hidden= must find nothing (i = 0).
                i = InStr(objhtmlbody.innerHTML, "id=""orderPanelCompleteArea"" hidden=", CompareMethod.Text)
                If i = 0 And Not IsDBNull(i) Then
                    DebugPrint("OrderExit  R:D017")
                    '成功
                    R = 1
                    Out状態 = "成功"
                Else
                    DebugPrint("OrderExit  R:D018")
                    ' The default failure is R = 0 with "失敗(0002)". Each message check below runs
                    ' in turn, and later matches overwrite the R and Out状態 set by earlier ones.
                    ' Only the immediate-stop and PIN checks jump straight to EndRoutine.
                    R = 0
                    Out状態 = "失敗(0002)"

                    i = InStr(objhtmldoc.body.innerHTML, "同一銘柄で売り買い双方", CompareMethod.Text)
                    If i <> 0 Then
                        R = -1
                        Out状態 = "失敗(相対取引)"
                        DebugPrint("OrderExit  R:D018-0")
                        Call Excelを手前に設定()
                    End If

                    ' This second spelling of the opposite-side message maps to the same status.
                    i = InStr(objhtmldoc.body.innerHTML, "同一銘柄での売り買い双方", CompareMethod.Text)
                    If i <> 0 Then
                        R = -1
                        Out状態 = "失敗(相対取引)"
                        DebugPrint("OrderExit  R:D018-1")
                        Call Excelを手前に設定()
                    End If
                    i = InStr(objhtmldoc.body.innerHTML, "市場が注文を受け付けて", CompareMethod.Text)
                    If i <> 0 Then
                        R = -1
                        Out状態 = "失敗(受付時間外)"
                        DebugPrint("OrderExit  R:D018-2")
                        Call Excelを手前に設定()
                    End If
                    '売禁　の場合
                    i = InStr(objhtmldoc.body.innerHTML, "信用新規売が可能な銘柄ではありません", CompareMethod.Text)
                    If i <> 0 Then
                        R = -1
                        Out状態 = "失敗(売り禁)"
                        DebugPrint("OrderExit  R:D019")
                        Call Excelを手前に設定()
                    End If
                    '逆指値条件に即時執行する場合
                    i = InStr(objhtmldoc.body.innerHTML, "逆指値条件に即時執行", CompareMethod.Text)
                    If i <> 0 Then
                        R = -1
                        Out状態 = "失敗(逆指し即時執行)"
                        DebugPrint("OrderExit  R:D020")
                        Call Excelを手前に設定()
                        DebugMsgBox("逆指値条件に即時執行する条件は指定できません。現在値と逆指値条件をご確認ください。", vbCritical Or CType(&H40000, MsgBoxStyle))
                        GoTo EndRoutine
                    End If

                    'パスワード誤り　の場合
                    i = InStr(objhtmldoc.body.innerHTML, "取引暗証番号が正しくありません", CompareMethod.Text)
                    ' A wrong PIN returns -2 and stops at once instead of letting later checks
                    ' run.
                    If i <> 0 Then
                        R = -2
                        Out状態 = "失敗(取引暗証番号NG)"
                        DebugPrint("OrderExit  R:D021")
                        Call Excelを手前に設定()
                        DebugMsgBox("取引暗証番号が正しくありません。処理を中断します。不正入力が規定回数を超えるとロックされてしまいますのでご注意下さい。", vbCritical Or CType(&H40000, MsgBoxStyle))
                        GoTo EndRoutine
                    End If

                    i = InStr(objhtmldoc.body.innerHTML, "ただいまの時間は注文を", CompareMethod.Text)
                    If i <> 0 Then
                        R = -2
                        Out状態 = "失敗(注文不可時間)"
                        DebugPrint("OrderExit  R:D022")
                        Call Excelを手前に設定()
                        DebugMsgBox("ただいまの時間は注文を受け付けておりません｡処理を中断します。", vbCritical Or CType(&H40000, MsgBoxStyle))
                    End If
                    '=====================================================================
                    '失敗（0002）のままの場合
                    '数量が返済可能数量を超えています。
                    i = InStr(objhtmldoc.body.innerHTML, "数量が返済可能数量を超えています", CompareMethod.Text)
                    ' For quantity-exceeds messages, the margin repayment case gives -1. The cash
                    ' sale case gives 0, since its status also covers a close order that is
                    ' already pending.
                    If i <> 0 Then
                        R = -1
                        Out状態 = "失敗(返済可能数量超え)"
                        DebugPrint("OrderExit  R:D023")
                    End If
                    i = InStr(objhtmldoc.body.innerHTML, "数量が売却可能数量を超えています", CompareMethod.Text)
                    If i <> 0 Then
                        R = 0
                        Out状態 = "失敗(売却可能数量超えor返済注文済)"
                        DebugPrint("OrderExit  R:D024")
                    End If
                    i = InStr(objhtmldoc.body.innerHTML, "返済可能な建玉がありません", CompareMethod.Text)
                    If i <> 0 Then
                        R = 0
                        Out状態 = "失敗(返済可能建玉無し)"
                        DebugPrint("OrderExit  R:D025")
                    End If
                    i = InStr(objhtmldoc.body.innerHTML, "売却可能な保有株がありません", CompareMethod.Text)
                    If i <> 0 Then
                        R = 0
                        Out状態 = "失敗(返済可能建玉無し)"
                        DebugPrint("OrderExit  R:D026")
                    End If

                    '指し値が範囲外
                    i = InStr(objhtmldoc.body.innerHTML, "指値が制限値幅の範囲でありません。", CompareMethod.Text)
                    If i <> 0 Then
                        R = -1
                        Out状態 = "失敗(指値が制限値幅の範囲外)"
                        DebugPrint("OrderExit  R:D027")
                    End If

                    i = InStr(objhtmldoc.body.innerHTML, "逆指値が制限値幅の範囲でありません。", CompareMethod.Text)
                    If i <> 0 Then
                        R = -1
                        Out状態 = "失敗(逆指値が制限値幅の範囲外)"
                        DebugPrint("OrderExit  R:D028")
                    End If

                    i = InStr(objhtmldoc.body.innerHTML, "数量が銘柄の取引単位に従", CompareMethod.Text)
                    If i <> 0 Then
                        R = -1
                        Out状態 = "失敗(株数が取引単位になっていない)"
                        DebugPrint("OrderExit  R:D029")
                    End If

                    i = InStr(objhtmldoc.body.innerHTML, "対当売買になるような", CompareMethod.Text)
                    If i <> 0 Then
                        R = -1
                        Out状態 = "失敗(対当売買)"
                        DebugPrint("OrderExit  R:D030")
                    End If

                    i = InStr(objhtmldoc.body.innerHTML, "立会時間中に執行区分「寄付」", CompareMethod.Text)
                    If i <> 0 Then
                        R = -1
                        Out状態 = "失敗(立会中に寄付)"
                        DebugPrint("OrderExit  R:D031")
                    End If

                    i = InStr(objhtmldoc.body.innerHTML, "有効期限は休日を指定できません。", CompareMethod.Text)
                    If i <> 0 Then
                        R = -1
                        Out状態 = "失敗(有効期限は休日を指定できません。)"
                        DebugPrint("OrderExit  R:D031")
                    End If

                    i = InStr(objhtmldoc.body.innerHTML, "有効期限の指定日はYYYYMMDDの形式で入力してください", CompareMethod.Text)
                    If i <> 0 Then
                        R = -1
                        Out状態 = "失敗(有効期限がYYYYMMDD以外)"
                        DebugPrint("OrderExit   R:D0311")
                    End If
                    ' Whatever matched above, Out状態 is finally replaced by the messageBlock text
                    ' wrapped in "失敗(...)", with line feeds removed and trimmed. R keeps the code
                    ' from the last matching check.
                    objHTMLDivElement = objhtmldoc.getElementById("messageBlock")
                    Dim re_value
                    re_value = objHTMLDivElement.innerText
                    re_value = Replace(re_value, vbLf, "")
                    re_value = Trim(re_value)
                    Out状態 = "失敗(" & re_value & ")"
                    DebugPrint("OrderEntry   R:D0361")


                End If

            End If
            Threading.Thread.Sleep(m_option_sleep)

        End If

EndRoutine:


        ' This is reached on normal completion and on the failure jumps. The session segment is
        ' read again from the current URL, and both order-history fields are set to the same
        ' history page under it.
        session_GMO = cutoff(objhtmldoc.url, "https://kabu.click-sec.com/", "/")
        m_Shinyou_Url = "https://kabu.click-sec.com/" & session_GMO & "/kabu/findOrderHistories.do"
        m_Genbutsu_Url = "https://kabu.click-sec.com/" & session_GMO & "/kabu/findOrderHistories.do"

        OrderExit = R

        On Error GoTo 0

        Exit Function

catch_err:
        DebugPrint("OrderExit  R:D032")
        ' Unexpected errors return -2. PutErrorMessage receives the class name, the method name,
        ' last_message(), the error text and the last status set, such as "処理中".
        R = -2
        OrderExit = R

        Call PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, last_message(), Err.Description, Out状態)

        On Error GoTo 0

        Exit Function

    End Function

End Class
