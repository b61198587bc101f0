' Closes an existing holding by driving the shared Internet Explorer session through the broker's
' web pages: it sells a cash holding, or bulk-closes a margin position. OrderExitSP first makes
' sure ObjIE_livestarPCN is on the trading site and logged in, and normalises the market,
' account-type and execution inputs through the Conv helpers. It then walks from the home page to
' the cash sell or margin close menu, searches by code, and pages through the holdings table to
' click the matching row. On the order form it fills the quantity, order type, prices and expiry,
' presses confirm, enters the PIN and presses order. After each click it re-reads the browser's
' Document, and it reports through OUT状態 and a return value of 1 for success, 0 or -1 for
' order-level rejections, and -2 for session, timeout or page failures. Option Compare Text makes
' every = and InStr comparison in this file case-insensitive, so "OCO" also matches "oco".
Option Compare Text

Partial Public Class ClassLivestarPCN : Inherits ClassBase
    ''' <summary>
    ''' The sign of aNum picks which margin position is closed, and its absolute value is the
    ''' quantity. a逆指値発動後指値 and a子2逆指値発動後指値 greater than zero mean a limit price after the trigger;
    ''' otherwise the market-after-trigger choice is clicked. aキャッシュクリア runs the browser cache clear
    ''' at three points. OUT状態 receives the human-readable outcome.
    ''' </summary>
    Public Function OrderExitSP(ByVal aCode As String _
                              , ByVal aMarket As String _
                              , ByVal aNum As Integer _
                              , ByVal a執行 As String _
                              , ByVal aValue As Double _
                              , ByVal a取引区分 As String _
                              , ByVal a逆指値発動後指値 As Double _
                              , ByVal a注文種別 As String _
                              , ByVal a子1執行 As String _
                              , ByVal a子1Value As Double _
                              , ByVal a子1逆指値発動後指値 As Double _
                              , ByVal a子2Value As Double _
                              , ByVal a子2逆指値発動後指値 As Double _
                              , ByVal a注文期限 As String _
                              , ByVal aキャッシュクリア As Boolean _
                                                 , ByRef OUT状態 As String _
                                                 ) As Integer
        ' Until later handlers change it, any runtime error jumps to ERR_LABEL, which logs the
        ' error and returns -2.
        On Error GoTo ERR_LABEL
        ' Each DebugPrint writes a checkpoint tag (R:000, R:001 …) to Log.txt, so the last tag in
        ' the log shows how far a run got.
        DebugPrint(Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, "Log.txt")
        ' Cleared here so that when Login fails below, a nonzero value left by the login code can
        ' be reported as an IE timeout rather than a login error.
        timeout_flag = 0    'L_Exitのタイムアウト用

        DebugPrint(Reflection.MethodBase.GetCurrentMethod().Name + "   R:000", "Log.txt")
        Dim retv As Integer = 0
        OrderExitSP = retv
        ' Resume Next lets a dead or closed browser object fail harmlessly here; the session is
        ' then discarded and rebuilt below instead of jumping to ERR_LABEL.
        On Error Resume Next
        Dim mess As String
        Dim objDoc As MSHTML.HTMLDocument
        objDoc = ObjIE_livestarPCN.Document
        ' If the current page is not on the expected trading site, the browser is closed and set
        ' to Nothing so that the login block below creates a fresh session.
        If InStr(LCase(objDoc.url), "sbineotrade") = 0 Then
            ObjIE_livestarPCN.Quit()
            ObjIE_livestarPCN = Nothing
        Else
            ' Home is clicked twice, re-reading Document after each click. If the second click
            ' does not return 1, or the page shows system-error text, the session is treated as
            ' broken and discarded.
            TagClick(objDoc, "ホーム", retv, OUT状態)
            objDoc = ObjIE_livestarPCN.Document
            TagClick(objDoc, "ホーム", retv, OUT状態)
            objDoc = ObjIE_livestarPCN.Document
            If retv <> 1 Or InStr(objDoc.body.innerText, "システムエラー") > 0 Then
                ObjIE_livestarPCN.Quit()
                ObjIE_livestarPCN = Nothing
            End If
        End If
        On Error GoTo 0

        On Error Resume Next
        ' Runs only when the session was discarded above or never existed. Logout comes first so
        ' stale state is cleared before Login.
        If IsNothing(ObjIE_livestarPCN) Then
            Logout()        'キャッシュクリアを入れるケースも考慮し、ログオフは実施する
            If Login() = False Then
                ' The failure text is chosen in order: the important-notice flag set during login,
                ' then the timeout flag, then a plain login error. Each of these returns -2.
                If 重要事項_flag = 1 Then
                    OUT状態 = "失敗(要重要事項確認)"
                Else
                    If timeout_flag = 0 Then
                        OUT状態 = "失敗(ログインエラー)"
                    Else
                        OUT状態 = "失敗(IE TimeOut)"
                    End If
                End If
                retv = -2
                GoTo EXIT_LABEL
            End If
        End If

        ' From here on, unexpected errors go to ERR_LABEL again.
        On Error GoTo ERR_LABEL
        DebugPrint(Reflection.MethodBase.GetCurrentMethod().Name + "   R:001", "Log.txt")
        objDoc = ObjIE_livestarPCN.Document
        ' The accepted results are "t", "q" or empty. Because of Option Compare Text, "T" or "Q"
        ' would also pass. Anything else fails with -1 before any page is touched.
        aMarket = ConvMarketCode(aMarket)
        If aMarket <> "t" And _
           aMarket <> "q" And _
           aMarket <> "" _
        Then
            retv = -1
            Excelを手前に設定()
            OUT状態 = "失敗(取引市場が不正です)"
            GoTo EXIT_LABEL
        End If
        ' "無期限" is folded into "一般" so that the margin row match later looks for text such as
        ' "売建一般".
        a取引区分 = Conv取引区分(a取引区分)
        If a取引区分 = "無期限" Then a取引区分 = "一般"
        ' The converted execution value decides which order-type tab is chosen further down.
        a執行 = Conv執行条件(a執行, True)
        If IsNothing(aValue) = True Then
            aValue = 0
        End If
        Dim ObjinputField As MSHTML.HTMLInputElement
        Dim objAnchor As MSHTML.HTMLAnchorElement
        Dim objSelect As MSHTML.HTMLSelectElement
        Dim objTable As MSHTML.HTMLTable
        Dim objTr As MSHTML.HTMLTableRow
        Dim objTd As MSHTML.HTMLTableCell
        Dim tgtName As String
        Dim cnt3 As Long
        Dim 建て As String
        ' A positive quantity closes a short position (売建) and zero or a negative one closes a
        ' long position (買建). For example, aNum = -300 with 一般 looks for a row containing "買建一般"
        ' and orders 300 shares.
        If aNum > 0 Then
            建て = "売建"
        Else
            建て = "買建"
        End If


        On Error Resume Next
        ' Resume Next makes a Nothing browser (for example after a failed re-login attempt)
        ' produce a -2 connection error here rather than an exception.
        If IsNothing(ObjIE_livestarPCN) = True Then
            OUT状態 = "失敗(接続エラー)"
            retv = -2
            Excelを手前に設定()
            DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or &H40000, "")
            GoTo EXIT_LABEL
        End If

        DebugPrint(Reflection.MethodBase.GetCurrentMethod().Name + "   R:002", "Log.txt")


        On Error Resume Next
        If IsNothing(ObjIE_livestarPCN.Document) = True Then
            OUT状態 = "失敗(接続エラー)"
            retv = -2
            Excelを手前に設定()
            DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or &H40000, "")
            GoTo EXIT_LABEL
        End If

        ' Navigation expects to start from the top menu. If its breadcrumb text is missing, home
        ' is clicked once more, followed by the configured pause before re-reading the page.
        If InStr(objDoc.body.innerText, "HOME > トップメニュー") = 0 Then
            TagClick(objDoc, "ホーム", retv, OUT状態)
            If retv <> 1 Then
                GoTo EXIT_LABEL
            End If
            Threading.Thread.Sleep(m_option_sleep)
            objDoc = ObjIE_livestarPCN.Document
        End If

        ' Unread mandatory documents block trading. This branch has no GoTo: it skips the whole
        ' Else block and falls through to EXIT_LABEL with -2.
        If InStr(objDoc.body.innerText, "現在、未読の事前交付書面があります。") > 0 Or
           InStr(objDoc.body.innerText, "未閲覧の重要なお知らせおよび「未確認」の重要なお知らせがございます。") > 0 Then
            OUT状態 = "失敗(未読の事前交付書面あり)"
            retv = -2
        Else
            ' Duplicate-login and double-start pages both mean the server dropped this session, so
            ' each triggers a logout and a fresh login, and Document is re-read afterwards.
            If InStr(objDoc.body.innerHTML, "重複ログイン") <> 0 Then
                Logout()
                If Login() = False Then
                    retv = -2
                    OUT状態 = "失敗(ログインエラー)"
                    GoTo EXIT_LABEL
                End If
                objDoc = ObjIE_livestarPCN.Document
            End If

            If InStr(objDoc.body.innerHTML, "二重起動を検知") <> 0 Then
                Logout()
                If Login() = False Then
                    retv = -2
                    OUT状態 = "失敗(ログインエラー)"
                    GoTo EXIT_LABEL
                End If
                objDoc = ObjIE_livestarPCN.Document
            End If

            On Error GoTo 0
            On Error GoTo ERR_LABEL
            ' The cash path needs the cash menu link followed by the sell-order link. The margin
            ' path needs the margin menu followed by the close-order link. A missing menu is
            ' reported as a likely maintenance window with -2.
            If a取引区分 = "現物" Then
                If InStr(objDoc.body.innerHTML, "現物取引") = 0 Then
                    retv = -2
                    OUT状態 = "失敗 (現物取引エラー)"
                    Excelを手前に設定()
                    DebugMsgBox("現物取引メニューに移動できません。メンテナンス時間の可能性があります。処理を中断します。", MsgBoxStyle.Critical Or &H40000, "")
                    GoTo EXIT_LABEL
                Else
                    TagClick(objDoc, "現物取引", retv, OUT状態)
                    If retv <> 1 Then
                        GoTo EXIT_LABEL
                    End If
                    objDoc = ObjIE_livestarPCN.Document
                    TagClick(objDoc, "売却注文", retv, OUT状態)
                    If retv <> 1 Then
                        GoTo EXIT_LABEL
                    End If
                End If
            Else
                If InStr(objDoc.body.innerHTML, "信用取引") = 0 Then
                    retv = -2
                    OUT状態 = "失敗 (信用取引エラー)"
                    Excelを手前に設定()
                    DebugMsgBox("信用取引メニューに移動できません。信用口座が開設されていない、もしくはメンテナンス時間の可能性があります。詳細はhttp://support.example/marginをご覧ください。", MsgBoxStyle.Critical Or &H40000, "")
                    GoTo EXIT_LABEL
                End If
                TagClick(objDoc, "信用取引", retv, OUT状態)
                If retv <> 1 Then
                    GoTo EXIT_LABEL
                End If
                objDoc = ObjIE_livestarPCN.Document
                TagClick(objDoc, "返済注文", retv, OUT状態)
                If retv <> 1 Then
                    GoTo EXIT_LABEL
                End If
            End If
            objDoc = ObjIE_livestarPCN.Document

            ' Batch-processing text on the resulting page stops the order with -2 before any input
            ' is made.
            If InStr(objDoc.body.innerHTML, "バッチ処理中のため") <> 0 Then
                retv = -2
                OUT状態 = "失敗(バッチ処理中)"
                Excelを手前に設定()
                DebugMsgBox("現在、バッチ処理中のためお取扱できません。", MsgBoxStyle.OkOnly, "")
                GoTo EXIT_LABEL
            End If

            ' 建て玉の無い銘柄の発注を試みた場合
            On Error Resume Next
            ' A missing error_display element raises an error that Resume Next swallows, leaving
            ' mess as Nothing. In VB, Nothing compares equal to "", so only real error text fails
            ' the order, with 0.
            mess = objDoc.getElementById("error_display").innerText
            On Error GoTo 0
            If mess <> "" Then
                retv = 0
                OUT状態 = "失敗(" + mess + ")"
                GoTo EXIT_LABEL
            End If

            ' ----------------------
            Dim 発注対象 As String
            ' The prefix "eq" (cash) or "mr" (margin) is put in front of every form field name
            ' below, for example "eq_odqt" or "mr_clodqt".
            If a取引区分 = "現物" Then
                発注対象 = "eq"
            Else
                発注対象 = "mr"
            End If
            ' ----------------------

            DebugPrint(Reflection.MethodBase.GetCurrentMethod().Name + "   R:004", "Log.txt")
            ' Polls until the code-entry field exists, pumping DoEvents so the browser can keep
            ' loading. It gives up with -2 once more than m_option_timeout milliseconds of
            ' TickCount have passed.
            start_tick = Environment.TickCount
            Do While objDoc.getElementsByName(発注対象 + "_spdcd").length = 0
                If m_option_timeout < (Environment.TickCount - start_tick) Then
                    retv = -2
                    OUT状態 = "失敗 (取引画面表示でタイムアウトが発生しました)"
                    GoTo EXIT_LABEL
                End If
                System.Windows.Forms.Application.DoEvents()
            Loop
            ObjinputField = objDoc.all.item(発注対象 + "_spdcd")(0)
            ObjinputField.value = aCode
            ' Tries the image search button first and falls back to a "検索" link. The method aborts
            ' only when both clicks fail.
            TagClick(objDoc, "btnH_searchov.gif", retv, OUT状態)
            If retv <> 1 Then
                TagClick(objDoc, "検索", retv, OUT状態)
                If retv <> 1 Then
                    GoTo EXIT_LABEL
                End If
            End If

            DebugPrint(Reflection.MethodBase.GetCurrentMethod().Name + "   R:004-1", "Log.txt")
            Dim cnt2 As Long = 0
            objTable = Nothing
            ' Each pass re-reads the page and takes the second table whose trimmed text starts
            ' with a "コード" header as the holdings list. Its first row is the header and is skipped
            ' through cnt3 = 1.
            Do
                objDoc = ObjIE_livestarPCN.Document
                cnt2 = 0

                For Each objTable In objDoc.getElementsByTagName("TABLE")
                    If InStr(Left(Trim(objTable.innerText), 3), "コード") > 0 Then
                        cnt2 += 1
                        If cnt2 = 2 Then
                            Exit For
                        End If

                    End If
                Next
                cnt3 = 0
                Dim flag As Integer = 1
                For Each obj In objTable.all
                    If obj.tagname = "TR" Then
                        objTr = obj
                        cnt3 += 1
                        If cnt3 = 1 Then
                            Continue For
                        End If

                        ' For cash holdings, the first data row that has a sell link is used,
                        ' because the search already narrowed the list to aCode. For margin, the
                        ' row text must also contain side plus account type, for example "売建一般",
                        ' before its bulk-close link is clicked.
                        If a取引区分 = "現物" Then
                            For Each obj2 In objTr.all
                                If obj2.tagname = "A" Then
                                    objAnchor = obj2
                                    If InStr(objAnchor.outerHTML, "売却") > 0 Then
                                        objAnchor.click()
                                        ' IE_CompleteL returning 1 is treated as a timeout, which
                                        ' aborts with -2. The pause afterwards gives a slow server
                                        ' time to finish rendering before the form is read.
                                        If IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000) = 1 Then
                                            DebugPrint(Reflection.MethodBase.GetCurrentMethod().Name + " R:005", "Log.txt")
                                            DebugMsgBox("売却画面表示でタイムアウトが発生しました。", MsgBoxStyle.Critical Or &H40000, "")
                                            retv = -2
                                            OUT状態 = "失敗(IE TimeOut)"
                                            GoTo EXIT_LABEL
                                        End If
                                        System.Threading.Thread.Sleep(m_option_sleep) 'サーバー遅い対策
                                        GoTo HOSYU2
                                    End If
                                End If
                            Next
                        Else
                            If InStr(objTr.innerText, 建て & a取引区分) > 0 Then

                                For Each obj2 In objTr.all
                                    If obj2.tagname = "A" Then
                                        objAnchor = obj2
                                        If InStr(objAnchor.outerHTML, "一括返済") > 0 Then
                                            objAnchor.click()
                                            If IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000) = 1 Then
                                                DebugPrint(Reflection.MethodBase.GetCurrentMethod().Name + " R:006", "Log.txt")
                                                DebugMsgBox("返済画面表示でタイムアウトが発生しました。", MsgBoxStyle.Critical Or &H40000, "")
                                                retv = -2
                                                OUT状態 = "失敗(IE TimeOut)"
                                                GoTo EXIT_LABEL
                                            End If
                                            System.Threading.Thread.Sleep(m_option_sleep) 'サーバー遅い対策
                                            flag = 0
                                            GoTo HOSYU2
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next
                ' When no row on this page matched, the "次" (next) link is clicked. The loop
                ' repeats while that click returns 1, so it ends when there is no further page.
                If flag = 0 Then
                    GoTo HOSYU2
                Else
                    TagClick(objDoc, "次", retv, OUT状態)
                End If
            Loop While retv = 1

            DebugPrint(Reflection.MethodBase.GetCurrentMethod().Name + "   R:006-1", "Log.txt")
            ' All pages were scanned without a matching holding, which is an order-level failure
            ' (0) rather than a session failure.
            retv = 0
            OUT状態 = "失敗(該当する建て玉が見つかりません。)"
            GoTo EXIT_LABEL

' Reached only after a holding's sell or close link was clicked and its form has loaded.
HOSYU2:
            objDoc = ObjIE_livestarPCN.Document
            Dim PSI2 As New ProcessStartInfo
            ' Clears the browser's stored data through the Internet Options control panel entry
            ' and waits for it to finish before touching the form. The same block is repeated
            ' before confirm and before the final order.
            If aキャッシュクリア = True Then
                DebugPrint(Reflection.MethodBase.GetCurrentMethod().Name + "   キャッシュクリア00", "Log.txt")
                PSI2.FileName = "RunDll32"
                PSI2.Arguments = "InetCpl.cpl,ClearMyTracksByProcess 9"
                ' コンソール・ウィンドウを開かない
                PSI2.CreateNoWindow = True
                ' シェル機能を使用しない
                PSI2.UseShellExecute = False
                ' アプリケーションの起動
                Dim pip As Process = Process.Start(PSI2)
                ' 起動したアプリケーションの終了を待つ
                pip.WaitForExit()
                pip.Dispose()
            End If
            ' Cash uses a single quantity field and margin takes the first of a named collection.
            ' Str(300) gives " 300", and Trim removes the sign space, so aNum = -300 is entered as
            ' "300".
            If a取引区分 = "現物" Then
                ObjinputField = objDoc.all.item(発注対象 + "_odqt")
                ObjinputField.value = Trim(Str(Math.Abs(aNum)))
            Else
                ObjinputField = objDoc.all.item(発注対象 + "_clodqt")(0)
                ObjinputField.value = Trim(Str(Math.Abs(aNum)))
            End If

            DebugPrint(Reflection.MethodBase.GetCurrentMethod().Name + "   R:007", "Log.txt")

            ' These page-text checks catch rejections that appear as soon as the form opens: wrong
            ' trading unit, no preferred market, outside trading hours, and a regulated stock (the
            ' last returns 0 instead of -2).
            If InStr(objDoc.body.innerHTML, "売買単位が正しく") <> 0 Then
                retv = -2
                OUT状態 = "失敗(売買単位不正。分割の可能性有)"
                GoTo EXIT_LABEL
            End If

            If InStr(objDoc.body.innerHTML, "優先市場が") <> 0 Then
                retv = -2
                OUT状態 = "失敗(市場の設定無し)"
                GoTo EXIT_LABEL
            End If

            If InStr(objDoc.body.innerHTML, "受付時間外") <> 0 Then
                retv = -2
                DebugMsgBox("受付時間外です。", MsgBoxStyle.Exclamation Or &H40000, "")
                OUT状態 = "失敗(受付時間外)"
                GoTo EXIT_LABEL
            End If

            If InStr(objDoc.body.innerHTML, "現在当社規制により取引が制限されています") <> 0 Then
                retv = 0
                OUT状態 = "失敗(規制銘柄)"
                GoTo EXIT_LABEL
            End If

            ' An OCO exit requires child 1 to be either 指値 or 不成. This check runs before any tab
            ' is clicked, so invalid input leaves the form untouched.
            If a注文種別 = "OCO" Then
                If a子1執行 = "指値" Or
                   a子1執行 = "不成" _
                Then
                Else
                    retv = 0
                    OUT状態 = "失敗(子1執行が指値/不成以外)"
                    DebugMsgBox("執行が指値/不成以外です。 = " + a子1執行, MsgBoxStyle.Exclamation Or &H40000, "")
                    GoTo EXIT_LABEL
                End If
            End If

            ' OCO takes priority over the execution value. Otherwise stop orders map to the S or M
            ' tab, and every other execution uses the normal-order tab.
            If LCase(a注文種別) = "oco" Then
                tgtName = "OCO注文"
            ElseIf a執行 = "逆指" Then
                tgtName = "逆指値S"
            ElseIf a執行 = "逆指M" Then
                tgtName = "逆指値M"
            Else
                tgtName = "通常注文"
            End If

            ' The tab is the first TD whose text equals tgtName exactly. If none matches, nothing
            ' is clicked and the form stays as it is.
            For Each objTd In objDoc.getElementsByTagName("TD")
                If objTd.innerText = tgtName Then
                    objTd.click()
                    If IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000) = 1 Then
                        DebugMsgBox("注文種別選択でタイムアウトが発生しました。", MsgBoxStyle.Critical Or &H40000, "")
                        retv = -2
                        OUT状態 = "失敗(IE TimeOut)"
                        GoTo EXIT_LABEL
                    End If
                    System.Threading.Thread.Sleep(m_option_sleep) 'サーバー遅い対策
                    objDoc = ObjIE_livestarPCN.Document
                    Exit For
                End If
            Next

            DebugPrint(Reflection.MethodBase.GetCurrentMethod().Name + "   R:008", "Log.txt")
            Dim 執行区分 As String
            ' Under the normal-order tab, the execution name is mapped to the option value of the
            ' execution select, with 不成 and 指成 sharing one value. An unlisted execution leaves the
            ' select set to "".
            Select Case tgtName
                Case "通常注文"
                    執行区分 = ""
                    Select Case a執行
                        Case "成行"
                            執行区分 = "10"
                        Case "寄成"
                            執行区分 = "30"
                        Case "引成"
                            執行区分 = "40"
                        Case "指値"
                            執行区分 = "11"
                        Case "寄指"
                            執行区分 = "31"
                        Case "引指"
                            執行区分 = "41"
                        Case "不成"
                            執行区分 = "71"
                        Case "指成"
                            執行区分 = "71"
                    End Select
                    objSelect = objDoc.all.item(発注対象 + "_ecop_limit")
                    objSelect.value = 執行区分
                    ' Only the limit-type executions also receive a price; market-type executions
                    ' leave the price field alone.
                    If a執行 = "指値" Or
                       a執行 = "寄指" Or
                       a執行 = "引指" Or
                       a執行 = "不成" Or
                       a執行 = "指成" Then
                        ObjinputField = objDoc.all.item(発注対象 + "_lpr_limit")
                        ObjinputField.value = trimx(Str(aValue), 0)
                    End If
                ' The trigger price goes into one of two known field names, and -2 is returned if
                ' neither exists. An after-trigger limit greater than zero selects the second
                ' execution radio and fills its price; otherwise the first _edttp_x radio is
                ' clicked.
                Case "逆指値S"
                    DebugPrint(Reflection.MethodBase.GetCurrentMethod().Name + "   R:009", "Log.txt")
                    ObjinputField = objDoc.all.item(発注対象 + "_sodcpr_stop")
                    If IsNothing(ObjinputField) Then
                        ObjinputField = objDoc.all.item(発注対象 + "_stopdcpr")
                    End If
                    If IsNothing(ObjinputField) Then
                        retv = -2
                        OUT状態 = "失敗(逆指値Sエラー:HTMLコード変化)"
                        GoTo EXIT_LABEL
                    End If
                    ObjinputField.value = trimx(Str(aValue), 0)
                    If Not IsNothing(a逆指値発動後指値) And a逆指値発動後指値 > 0 Then
                        ObjinputField = objDoc.all.item(発注対象 + "_ecop_stop")(1)
                        ObjinputField.click()
                        ObjinputField = objDoc.all.item(発注対象 + "_lpr_stop")
                        ObjinputField.value = trimx(Str(a逆指値発動後指値), 0)  '発動後指値
                    Else
                        ObjinputField = objDoc.all.item(発注対象 + "_edttp_x")(0)
                        ObjinputField.click()
                    End If
                ' Cash and margin forms use different field names here (uppercase "MIT" for cash,
                ' lowercase for margin), so every lookup branches on the account type.
                Case "逆指値M"
                    DebugPrint(Reflection.MethodBase.GetCurrentMethod().Name + "   R:0111", "Log.txt")
                    If a取引区分 = "現物" Then
                        ObjinputField = objDoc.all.item(発注対象 + "_MITodcpr")
                        ObjinputField.value = trimx(Str(aValue), 0)
                    Else
                        ObjinputField = objDoc.all.item(発注対象 + "_sodcpr_mit")
                        ObjinputField.value = trimx(Str(aValue), 0)
                    End If

                    If Not IsNothing(a逆指値発動後指値) And a逆指値発動後指値 > 0 Then
                        If a取引区分 = "現物" Then
                            ObjinputField = objDoc.all.item(発注対象 + "_ecop_MIT")(1)
                            ObjinputField.click()
                            ObjinputField = objDoc.all.item(発注対象 + "_lpr_MIT")
                            ObjinputField.value = trimx(Str(a逆指値発動後指値), 0)  '発動後指値
                        Else
                            ObjinputField = objDoc.all.item(発注対象 + "_ecop_mit")(1)
                            ObjinputField.click()
                            ObjinputField = objDoc.all.item(発注対象 + "_lpr_mit")
                            ObjinputField.value = trimx(Str(a逆指値発動後指値), 0)  '発動後指値
                        End If
                    Else
                        If a取引区分 = "現物" Then
                            ObjinputField = objDoc.all.item(発注対象 + "_ecop_MIT")(0)
                            ObjinputField.click()
                        Else
                            ObjinputField = objDoc.all.item(発注対象 + "_ecop_stop")(0)
                            ObjinputField.click()
                        End If
                    End If
                ' Child 1's execution selects radio 0 (指値) or 1 (不成) and its price goes into the
                ' limit field. Child 2's trigger price uses _wodcpr_oco, or _wodcpr when that is
                ' missing.
                Case "OCO注文"
                    If a子1執行 = "指値" Then
                        ObjinputField = objDoc.all.item(発注対象 + "_ecop_oco")(0)
                        ObjinputField.click()
                    ElseIf a子1執行 = "不成" Then
                        ObjinputField = objDoc.all.item(発注対象 + "_ecop_oco")(1)
                        ObjinputField.click()
                    Else
                        OUT状態 = "失敗(子1執行が指値/不成以外)"
                        DebugMsgBox("子1執行が指値/不成以外です。 = " + a子1執行, MsgBoxStyle.Exclamation Or &H40000, "")
                        GoTo EXIT_LABEL
                    End If
                    ObjinputField = objDoc.all.item(発注対象 + "_lpr_wlimit")
                    ObjinputField.value = trimx(Str(a子1Value), 0)

                    ObjinputField = objDoc.all.item(発注対象 + "_wodcpr_oco")
                    If ObjinputField Is Nothing Then
                        ObjinputField = objDoc.all.item(発注対象 + "_wodcpr")
                    End If
                    ObjinputField.value = trimx(Str(a子2Value), 0)

                    ' A child-2 after-trigger value greater than zero selects the second radio and
                    ' fills its price. Zero or less falls back to the first radio.
                    If IsNumeric(a子2逆指値発動後指値) Then
                        If 0 < a子2逆指値発動後指値 Then
                            ObjinputField = objDoc.all.item(発注対象 + "_wecop_oco")(1)
                            ObjinputField.click()
                            ObjinputField = objDoc.all.item(発注対象 + "_wpr_oco")
                            ObjinputField.value = trimx(Str(a子2逆指値発動後指値), 0)  '発動後指値
                        Else
                            ObjinputField = objDoc.all.item(発注対象 + "_wecop_oco")(0)
                            ObjinputField.click()
                        End If
                    Else
                        ObjinputField = objDoc.all.item(発注対象 + "_wecop_oco")(0)
                        ObjinputField.click()
                    End If
                ' Reports an execution value the form cannot express, returning 0 after showing a
                ' message box.
                Case Else
                    DebugPrint(Reflection.MethodBase.GetCurrentMethod().Name + "   R:013", "Log.txt")
                    retv = 0
                    OUT状態 = "失敗(不正な執行)"
                    DebugMsgBox("不正な「執行」です。サポート窓口(http://support.example/inq/)へお問い合わせ下さい。(" & a執行 & ")", MsgBoxStyle.Exclamation Or &H40000, "")
                    GoTo EXIT_LABEL
            End Select

            DebugPrint(Reflection.MethodBase.GetCurrentMethod().Name + "   R:014", "Log.txt")
            ' When FindKaisu reports more than one occurrence of the _ttp_x name in the page HTML,
            ' the first _ttp_x input and the first _edttp_x input are both checked. Errors are
            ' ignored only while searching for the first of them.
            Dim Kaisu As Integer = FindKaisu(objDoc.body.innerHTML, 発注対象 + "_ttp_x")
            If Kaisu > 1 Then
                On Error Resume Next
                For Each ObjinputField In objDoc.getElementsByTagName("input")
                    If ObjinputField.name = 発注対象 + "_ttp_x" Then
                        ObjinputField.checked = True
                        Exit For
                    End If
                Next
                On Error GoTo ERR_LABEL
                DebugPrint(Reflection.MethodBase.GetCurrentMethod().Name + "   R:015", "Log.txt")
                For Each ObjinputField In objDoc.getElementsByTagName("input")
                    If ObjinputField.name = 発注対象 + "_edttp_x" Then
                        ObjinputField.checked = True
                        Exit For
                    End If
                Next
            End If

            ' With an expiry given, an OCO with child 1 at 不成 is refused with -1 before the page
            ' is touched. Otherwise the _edttp_x radio whose value is 2 is clicked and the expiry
            ' text is written into idNormal_text3.
            If a注文期限 <> "" Then
                If a注文種別 = "OCO" And a子1執行 = "不成" Then
                    retv = -1
                    OUT状態 = "失敗(注文期限設定不可注文)"
                    GoTo EXIT_LABEL
                End If

                For Each ObjinputField In objDoc.getElementsByName(発注対象 + "_edttp_x")
                    If ObjinputField.value = 2 Then
                        ObjinputField.click()
                        Exit For
                    End If
                Next
                ObjinputField = objDoc.getElementById("idNormal_text3")
                ObjinputField.value = a注文期限
            End If

            DebugPrint(Reflection.MethodBase.GetCurrentMethod().Name + "   R:016", "Log.txt")
            ' The confirm button has a different id on the cash and margin forms. It is looked up
            ' before the cache clear and clicked afterwards.
            If a取引区分 = "現物" Then
                ObjinputField = objDoc.getElementById("btnA_order_confirm")
            Else
                ObjinputField = objDoc.getElementById("confirm_button")
            End If

            If aキャッシュクリア = True Then
                DebugPrint(Reflection.MethodBase.GetCurrentMethod().Name + "   キャッシュクリア01", "Log.txt")
                PSI2.FileName = "RunDll32"
                PSI2.Arguments = "InetCpl.cpl,ClearMyTracksByProcess 9"
                ' コンソール・ウィンドウを開かない
                PSI2.CreateNoWindow = True
                ' シェル機能を使用しない
                PSI2.UseShellExecute = False
                ' アプリケーションの起動
                Dim pip As Process = Process.Start(PSI2)
                ' 起動したアプリケーションの終了を待つ
                pip.WaitForExit()
                pip.Dispose()
            End If

            ObjinputField.click()
            ' IE_CompleteL result 1 is handled as a timeout and 2 as an error, both returning -2.
            ' Any other result continues to the confirmation page.
            cnt3 = IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000)
            If cnt3 = 1 Then
                DebugPrint(Reflection.MethodBase.GetCurrentMethod().Name + " R:017", "Log.txt")
                DebugMsgBox("注文確認ボタン押下でタイムアウトが発生しました。", MsgBoxStyle.Critical Or &H40000, "")
                retv = -2
                OUT状態 = "失敗(注文確認ボタン押下でタイムアウト)"
                GoTo EXIT_LABEL
            ElseIf cnt3 = 2 Then
                DebugMsgBox("注文確認ボタン押下でエラーが発生しました。", MsgBoxStyle.Critical Or &H40000, "")
                retv = -2
                OUT状態 = "失敗(注文確認ボタン押下エラー)"
                GoTo EXIT_LABEL
            End If
            System.Threading.Thread.Sleep(m_option_sleep) 'サーバー遅い対策
            objDoc = ObjIE_livestarPCN.Document

            DebugPrint(Reflection.MethodBase.GetCurrentMethod().Name + "   R:018", "Log.txt")
            ' The confirmation page repeats server-side validation messages. Trading hours returns
            ' -2, while expiry, unit, price-band, tick, quantity and length errors return -1, each
            ' with its own status text.
            If InStr(objDoc.body.innerHTML, "受付時間外") <> 0 Then
                retv = -2
                OUT状態 = "失敗(受付時間外)"
                DebugMsgBox("受付時間外です。", MsgBoxStyle.Exclamation Or &H40000, "")
                GoTo EXIT_LABEL
            End If
            If InStr(objDoc.body.innerHTML, "寄付/引け/不成/IOC注文の場合、有効期間で「当日中」以外を指定できません") <> 0 Then
                retv = -1
                OUT状態 = "失敗(注文期限設定不可注文)"
                GoTo EXIT_LABEL
            End If

            If InStr(objDoc.body.innerHTML, "注文期限の指定が正しくありません") <> 0 Then
                retv = -1
                OUT状態 = "失敗(注文期限不正)"
                GoTo EXIT_LABEL
            End If

            If InStr(objDoc.body.innerHTML, "売買単位が正しくありません") <> 0 Then
                retv = -1
                OUT状態 = "失敗(売買単位不正。分割の可能性有)"
                GoTo EXIT_LABEL
            End If

            If InStr(objDoc.body.innerHTML, "注文単価が値幅の範囲を超えています") <> 0 Then
                retv = -1
                OUT状態 = "失敗(指値が制限値幅の範囲外)"
                GoTo EXIT_LABEL
            End If

            If InStr(objDoc.body.innerHTML, "注文単価の呼値が正しくありません") <> 0 Then
                retv = -1
                OUT状態 = "失敗(注文単価の呼値不正)"
                GoTo EXIT_LABEL
            End If

            If InStr(objDoc.body.innerHTML, "注文株数を正しく入力してください") <> 0 Then
                retv = -1
                OUT状態 = "失敗(株数が数字以外)"
                GoTo EXIT_LABEL
            End If

            If InStr(objDoc.body.innerHTML, "注文単価の文字数が不正です") <> 0 Then
                retv = -1
                OUT状態 = "失敗(注文単価の文字数が不正)"
                GoTo EXIT_LABEL
            End If

            If InStr(objDoc.body.innerHTML, "逆指値用発注条件単価の文字数が不正です") <> 0 Then
                retv = -1
                OUT状態 = "失敗(逆指値用発注条件単価の文字数が不正)"
                GoTo EXIT_LABEL
            End If

            If InStr(objDoc.body.innerHTML, "注文期限の指定が正しくありません。") <> 0 Then
                retv = -1
                OUT状態 = "失敗(注文期限の指定が正しくありません)"
                GoTo EXIT_LABEL
            End If

            ' The PIN field exists only on a real confirmation page. Without it, the error_display
            ' text becomes the reason, and the preset "発注条件エラー" stays when that element is
            ' missing.
            If IsNothing(objDoc.all.item("aa_pw")) Then
                mess = "発注条件エラー"
                On Error Resume Next
                mess = objDoc.getElementById("error_display").innerText
                On Error GoTo 0
                retv = -1
                OUT状態 = "失敗(" + mess + ")"
                GoTo EXIT_LABEL
            End If

            DebugPrint(Reflection.MethodBase.GetCurrentMethod().Name + " R:019", "Log.txt")
            ' Test mode stops after confirmation, before the PIN is entered, and reports 1 so the
            ' whole flow can be checked without placing an order.
            If m_option_Testmode <> 0 Then
                DebugPrint(Reflection.MethodBase.GetCurrentMethod().Name + " R:020", "Log.txt")
                retv = 1
                OUT状態 = "テスト成功"
                GoTo EXIT_LABEL
            End If

            DebugPrint(Reflection.MethodBase.GetCurrentMethod().Name + " R:021", "Log.txt")


            If aキャッシュクリア = True Then
                DebugPrint(Reflection.MethodBase.GetCurrentMethod().Name + "   キャッシュクリア02", "Log.txt")
                PSI2.FileName = "RunDll32"
                PSI2.Arguments = "InetCpl.cpl,ClearMyTracksByProcess 9"
                ' コンソール・ウィンドウを開かない
                PSI2.CreateNoWindow = True
                ' シェル機能を使用しない
                PSI2.UseShellExecute = False
                ' アプリケーションの起動
                Dim pip As Process = Process.Start(PSI2)
                ' 起動したアプリケーションの終了を待つ
                pip.WaitForExit()
                pip.Dispose()
            End If

            ' Set before submission; the timeout and error branches and the final result check
            ' below overwrite it.
            OUT状態 = "成功"

            ' The stored PIN is typed in, then the first link whose HTML contains "注文する" is
            ' clicked. If no such link exists, nothing is clicked and the wait below still runs.
            ObjinputField = objDoc.all.item("aa_pw")
            ObjinputField.value = m_pin

            For Each objAnchor In objDoc.getElementsByTagName("A")
                If InStr(objAnchor.outerHTML, "注文する") > 0 Then
                    objAnchor.click()
                    Exit For
                End If
            Next
            cnt3 = IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000)
            If cnt3 = 1 Then
                DebugPrint(Reflection.MethodBase.GetCurrentMethod().Name + " R:022", "Log.txt")
                DebugMsgBox("注文ボタン押下でタイムアウトが発生しました。", MsgBoxStyle.Critical Or &H40000, "")
                retv = -2
                OUT状態 = "失敗(注文ボタン押下でタイムアウト)"
                GoTo EXIT_LABEL
            ElseIf cnt3 = 2 Then
                DebugPrint(Reflection.MethodBase.GetCurrentMethod().Name + " R:023", "Log.txt")
                DebugMsgBox("注文ボタン押下でエラーが発生しました。", MsgBoxStyle.Critical Or &H40000, "")
                retv = -2
                OUT状態 = "失敗(注文ボタン押下エラー)"
                GoTo EXIT_LABEL
            End If

            System.Threading.Thread.Sleep(m_option_sleep) 'サーバー遅い対策
            objDoc = ObjIE_livestarPCN.Document
            ' The acceptance text on the result page is the only success signal (1). Otherwise the
            ' status defaults to 0, is raised to -1 for a unit error or -2 for a wrong PIN, and
            ' any non-empty error_display text replaces the status message.
            cnt3 = InStr(objDoc.body.innerHTML, "ご注文を承りました")
            If cnt3 <> 0 And IsNothing(cnt3) = False Then
                retv = 1
                OUT状態 = "成功"
                DebugPrint(Reflection.MethodBase.GetCurrentMethod().Name + " R:024", "Log.txt")

            Else

                DebugPrint(Reflection.MethodBase.GetCurrentMethod().Name + " R:025", "Log.txt")
                retv = 0
                OUT状態 = "失敗(発注確認エラー)"
                cnt3 = InStr(objDoc.body.innerHTML, "売買単位が正しくありません")
                If cnt3 <> 0 Then
                    retv = -1
                    OUT状態 = "失敗(売買単位不正。分割の可能性有)"
                End If

                'ログインのタイミングでパスワードが誤っていることには気づいているはず
                '万一このケースになる時は、午前2時台にセッションが勝手に切れた場合や
                'ログガー終了が呼ばれたケース等
                cnt3 = InStr(objDoc.body.innerHTML, "取引暗証番号が正しくありません")
                If cnt3 <> 0 Then
                    retv = -2
                    OUT状態 = "失敗(取引暗証番号NG)"
                    DebugMsgBox("取引暗証番号が正しくありません。処理を中断します。", MsgBoxStyle.Critical Or &H40000, "")
                End If

                If IsNothing(objDoc.getElementById("error_display")) = False Then
                    mess = "発注確認エラー"
                    On Error Resume Next
                    mess = objDoc.getElementById("error_display").innerText
                    On Error GoTo 0

                    If mess <> "" Then
                        OUT状態 = "失敗(" & mess & ")"
                    End If
                End If
            End If
        End If

' Every normal path, success or failure, ends here with the configured pause before retv is
' returned.
EXIT_LABEL:
        DebugPrint(Reflection.MethodBase.GetCurrentMethod().Name + "   R:026", "Log.txt")
        System.Threading.Thread.Sleep(m_option_sleep) 'サーバー遅い対策
        OrderExitSP = retv

        On Error GoTo 0
        Exit Function
' Unexpected errors pass the type name, method name, last_message() and Err.Description to
' PutErrorMessage together with OUT状態, and always return -2.
ERR_LABEL:
        PutErrorMessage(Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName,
                        Reflection.MethodBase.GetCurrentMethod().Name,
                        last_message(),
                        Err.Description, OUT状態)

        On Error GoTo 0
        retv = -2
        OrderExitSP = retv
        Exit Function

    End Function

End Class
