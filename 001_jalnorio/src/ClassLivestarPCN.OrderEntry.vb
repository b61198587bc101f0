Option Compare Text
Imports System.Runtime.InteropServices
Imports System.Threading
Imports mshtml
Imports WinForm = System.Windows.Forms
Partial Public Class ClassLivestarPCN  : Inherits ClassBase


    'SP証券
    Public Overloads Function OrderEntrySP(aCode As String, aMarket As String, aNum As Integer, a執行 As String,
                                   aValue As Double, a取引区分 As String, a逆指値発動後指値 As Double, a注文種別 As String,
                                   a子1執行 As String, a子1Value As Double, a子1逆指値発動後指値 As Double, a子2Value As Double, a子2逆指値発動後指値 As Double,
                                   a注文期限 As String, a口座 As String, aキャッシュクリア As Boolean, ByRef OUT状態 As String) As Integer '成功1 失敗0


        ' Drives the trading page from the menu through code entry, quote refresh, order form,
        ' confirmation and PIN entry. The result is 1 on success or test success. 0 is used for
        ' stock-level refusals. -1 is used for order input the site rejected or the user skipped.
        ' -2 is used for session, timeout, out-of-hours and unexpected errors. OUT状態 carries the
        ' status text.
        On Error GoTo CatchErr

        ' Each step below writes an R: marker to Log.txt. This first entry records the runtime
        ' type name, so the markers that follow can be tied to the object that wrote them.
        DebugPrint(Me.GetType().FullName, "Log.txt")

        ' This is reset so the message chosen after a failed login reflects only this call.
        timeout_flag = 0
        DebugPrint("OrderEntry   R:000", "Log.txt")

        '*-----------------------*
        '*    SP証券注文入力     *
        '*-----------------------*

        Dim htmlDoc As mshtml.HTMLDocument
        Dim htmlInput As HTMLInputElement
        ' htmlSelect takes the select elements for execution codes. Assigning .value picks the
        ' option whose value equals the code written.
        Dim htmlSelect As HTMLSelectElement
        ' Td is used only to find the order-type tab by the exact text of its cell.
        Dim Td As HTMLTableCell
        ' HtmlA is used only to find the final 注文する link on the confirmation page.
        Dim HtmlA As HTMLAnchorElement

        ' i is both the result code and the ByRef result of TagClick. Each TagClick call
        ' overwrites it with 1 or -2 before the checks that follow read it.
        Dim i As Integer = 0
        Dim s As String
        ' iStatus records how the quote refresh wait ended: 1 means the quantity field is enabled,
        ' 2 means an error message is shown, and 9 means neither appeared.
        Dim iStatus As Integer
        ' m holds the IE_CompleteL return after each click. Later it is reused for InStr positions
        ' on the result page.
        Dim m As Integer
        ' This is the start tick for the two polling loops. Environment.TickCount counts
        ' milliseconds, so the elapsed time is a plain subtraction.
        Dim aStartTime As Integer
        ' ll is passed to RadioClick for the account radios, and it is checked only after the 特定
        ' selection.
        Dim ll As Integer

        ' The result starts at 0, so the early Exit Function paths that skip CatchFin return 0
        ' with the page's error text in OUT状態.
        OrderEntrySP = i

        ' If the page cannot be read, is not on the broker site, cannot return home, or shows a
        ' system error, the browser is dropped so the block below logs in again.
        On Error Resume Next
        ' Errors in this block are ignored, so a browser whose document cannot be read does not
        ' end the call here.
        htmlDoc = ObjIE_livestarPCN.Document
        ' LCase together with CompareMethod.Text makes the host test case-insensitive. A page on
        ' any other site counts as a lost session, and the browser is closed.
        If InStr(LCase(htmlDoc.url), "sbineotrade.jp", CompareMethod.Text) = 0 Then
            ObjIE_livestarPCN.Quit()
            ObjIE_livestarPCN = Nothing
        Else
            ' Going home also tests whether the session still answers. TagClick sets i to 1 only
            ' after a completed click, so a missing link, a timeout or an error each forces a
            ' fresh login.
            TagClick(htmlDoc, "ホーム", i, OUT状態)
            If i <> 1 Or InStr(htmlDoc.body.innerText, "システムエラー", CompareMethod.Text) > 0 Then
                ObjIE_livestarPCN.Quit()
                ObjIE_livestarPCN = Nothing
            End If
        End If
        On Error GoTo 0

        ' Resume Next stays on through the login, so an error raised inside Logout or Login is not
        ' routed to CatchErr. Only Login's False return is acted on.
        On Error Resume Next
        ' The browser is Nothing here either because it was never created or because one of the
        ' checks above released it.
        If IsNothing(ObjIE_livestarPCN) Then
            ' In this method, Logout is called before every Login attempt, including the
            ' duplicate-login paths further down.
            Logout()
            If Not Login() Then
                '重要事項がある場合はメッセージを変える
                If 重要事項_flag = 1 Then
                    OUT状態 = "失敗(要重要事項確認)"
                Else
                    ' timeout_flag was zeroed at the start and TagClick only ever resets it to 0,
                    ' so a nonzero value here comes from the Logout or Login just run.
                    If timeout_flag = 0 Then
                        OUT状態 = "失敗(ログインエラー)"
                    Else
                        OUT状態 = "失敗(IE TimeOut)"
                    End If
                End If
                ' -2 marks a session failure. The caller receives it through CatchFin, after the
                ' usual sleep.
                i = -2
                GoTo CatchFin
            End If
        End If
        On Error GoTo CatchErr


        '*-----------------------*
        '*    SP証券 注文入力     *
        '*-----------------------*

        DebugPrint("OrderEntry   R:001", "Log.txt")

        ' The document is read again because a login above may have replaced the browser.
        htmlDoc = ObjIE_livestarPCN.Document


        ''市場コード
        aMarket = ConvMarketCode(aMarket)
        ' After conversion only "t", "q" or an empty market is accepted.
        If aMarket <> "t" And aMarket <> "q" And aMarket <> "" Then
            '**//aMarketが空白か東証か名証
            i = -1
            Excelを手前に設定()
            ' The market is checked before any page navigation, so a bad market returns -1 without
            ' a single click on the site.
            OUT状態 = "失敗(取引市場が不正です)"
            GoTo CatchFin
        End If


        '**取引区分**
        a取引区分 = Conv取引区分(a取引区分)

        '**執行条件**
        a執行 = Conv執行条件(a執行, True)

        '**値段**
        If IsNothing(aValue) Then aValue = 0


        ' From here to the notice checks, errors are ignored, so a failing property read does not
        ' jump to CatchErr.
        On Error Resume Next

        ' This check and the next catch a browser or document that is still missing after the
        ' login block. Both return -2 with a connection error and a dialog.
        If IsNothing(ObjIE_livestarPCN) Then
            OUT状態 = "失敗(接続エラー)"
            i = -2
            Excelを手前に設定()
            DebugMsgBox("エラーが発生しました。接続リセットをお試しください")
            GoTo CatchFin
        End If

        DebugPrint("OrderEntry   R:003", "Log.txt")

        On Error Resume Next


        ' A browser object can exist without a loaded document. That case is reported the same way
        ' as a missing browser.
        If IsNothing(ObjIE_livestarPCN.Document) Then
            OUT状態 = "失敗(接続エラー)"
            i = -2
            Excelを手前に設定()
            DebugMsgBox("エラーが発生しました。接続リセットをお試しください")
            GoTo CatchFin
        End If

        ' The trade menus are reached from the top menu, so the code goes home first when the page
        ' is elsewhere.
        If InStr(htmlDoc.body.innerText, "HOME > トップメニュー", CompareMethod.Text) = 0 Then
            ' TagClick rewrites i, so a failed home click returns its own -2 and status text
            ' through CatchFin.
            TagClick(htmlDoc, "ホーム", i, OUT状態)
            If i <> 1 Then GoTo CatchFin
            ' The pause gives the top menu time to settle before its text is searched for notices.
            Thread.Sleep(m_option_sleep)
        End If

        '事前書面
        If InStr(htmlDoc.body.innerText, "現在、未読の事前交付書面があります。", CompareMethod.Text) > 0 Or
        InStr(htmlDoc.body.innerText, "未閲覧の重要なお知らせおよび「未確認」の重要なお知らせがございます。", CompareMethod.Text) > 0 Then
            ' Unread pre-contract documents or important notices stop the call with -2 before any
            ' trade menu is opened.
            OUT状態 = "失敗(未読の事前交付書面あり)"
            i = -2
            GoTo CatchFin
        End If

        ' InStr returns a position, and VB treats any nonzero position as True, so any occurrence
        ' of the text triggers a fresh login.
        If InStr(htmlDoc.body.innerHTML, "重複ログイン", CompareMethod.Text) Then
            Logout()
            If Not Login() Then
                OUT状態 = "失敗(ログインエラー)"
                i = -2
                GoTo CatchFin
            End If
            ' After the new login the document is read again, since the old htmlDoc belongs to the
            ' previous browser.
            htmlDoc = ObjIE_livestarPCN.Document
        End If

        If InStr(htmlDoc.body.innerHTML, "二重起動を検知", CompareMethod.Text) Then
            Logout()
            If Not Login() Then
                OUT状態 = "失敗(ログインエラー)"
                i = -2
                GoTo CatchFin
            End If
            htmlDoc = ObjIE_livestarPCN.Document
        End If

        ' Error trapping is fully off for the error_display read. A failure there is raised to the
        ' caller instead of going to CatchErr.
        On Error GoTo 0

        ' A message already shown by the site ends the call with 0, skipping CatchFin and its
        ' sleep.
        If Not (htmlDoc.getElementById("error_display") Is Nothing) Then
            mess = htmlDoc.getElementById("error_display").innerText
            If mess <> "" Then
                OUT状態 = "失敗(" & mess & ")"
                Exit Function
            End If
        End If

        ' CatchErr is active again for menu navigation and form filling. A COM error from here on
        ' returns -2 with PutErrorMessage's text, except inside the short Resume Next sections.
        On Error GoTo CatchErr
        ' Cash orders use the cash menu and margin orders use the margin menu. If the menu link is
        ' missing the call returns -2 without clicking.
        If a取引区分 = "現物" Then
            DebugPrint("OrderEntry R:005", "Log.txt")

            ' The menu text is searched in the HTML first. A page without the link then gets a
            ' specific message and dialog, instead of TagClick's generic tag-not-found status.
            If (InStr(htmlDoc.body.innerHTML, "現物取引", CompareMethod.Text) = 0) Then
                i = -2
                OUT状態 = "失敗 (現物取引エラー)"
                Excelを手前に設定()
                DebugMsgBox("現物取引メニューに移動できません。メンテナンス時間の可能性があります。処理を中断します。")
                GoTo CatchFin
            End If

            ' TagClick matches 現物取引 anywhere in an anchor's outerHTML, such as in image alt text,
            ' and clicks only the first hit.
            TagClick(htmlDoc, "現物取引", i, OUT状態)
            If i <> 1 Then GoTo CatchFin

        Else

            DebugPrint("OrderEntry R:006", "Log.txt")

            If (InStr(htmlDoc.body.innerHTML, "信用取引", CompareMethod.Text) = 0) Then
                i = -2
                OUT状態 = "失敗 (信用取引エラー)"
                Excelを手前に設定()
                DebugMsgBox("信用取引メニューに移動できません。信用口座が開設されていない、もしくはメンテナンス時間の可能性があります。詳細はhttp://goo.gl/QT6Uvをご覧ください。")
                GoTo CatchFin
            End If

            TagClick(htmlDoc, "信用取引", i, OUT状態)
            If i <> 1 Then GoTo CatchFin

        End If

        ' The batch message is checked after the menu click, on the page that the menu led to.
        If InStr(htmlDoc.body.innerHTML, "バッチ処理中のため", CompareMethod.Text) Then
            OUT状態 = "失敗(バッチ処理中)"
            i = -2
            Excelを手前に設定()
            DebugMsgBox("現在、バッチ処理中のためお取扱できません。")
            GoTo CatchFin
        End If

        ' error_display is checked a second time because the trade menu page can show its own
        ' message. A non-empty one again returns 0 without passing through CatchFin.
        If Not (htmlDoc.getElementById("error_display") Is Nothing) Then
            mess = htmlDoc.getElementById("error_display").innerText
            If mess <> "" Then
                OUT状態 = "失敗(" & mess & ")"
                Exit Function
            End If
        End If


        ' This prefix is put in front of every form field name that follows, for example "eq_pdcd"
        ' or "mr_odqt".
        Dim objのTHISページ名 As String
        ' 現物 maps to the eq prefix. Every other converted 取引区分, including each margin kind, maps
        ' to mr.
        If a取引区分 = "現物" Then
            objのTHISページ名 = "eq"
        Else
            objのTHISページ名 = "mr"
        End If

        ' The loop waits for the code field for at most m_option_timeout milliseconds. DoEvents
        ' keeps the browser processing while it waits.
        aStartTime = Environment.TickCount
        ' getElementsByName is queried on each pass, so the loop ends as soon as the code field
        ' appears in the live document.
        Do While htmlDoc.getElementsByName(objのTHISページ名 & "_pdcd").length = 0
            ' If m_option_timeout is 0, the loop fails as soon as one millisecond passes without
            ' the field.
            If m_option_timeout < Environment.TickCount - aStartTime Then
                i = -2
                OUT状態 = "失敗 (取引画面表示でタイムアウトが発生しました)"
                GoTo CatchFin
            End If
            WinForm.Application.DoEvents()
        Loop

        ' One ProcessStartInfo is reused for up to three cache clears, in this order: before code
        ' entry, before the confirm click, and before the PIN is typed.
        Dim sbinet2 As ProcessStartInfo = New ProcessStartInfo()
        Dim Prs2 As Process
        '実質
        If aキャッシュクリア Then
            DebugPrint("OrderEntry   キャッシュクリア00", "Log.txt")
            sbinet2.FileName = "RunDll32"
            ' RunDll32 runs the Internet Options entry point ClearMyTracksByProcess with the flag
            ' value as written. No window is created, and no shell is used.
            sbinet2.Arguments = "InetCpl.cpl,ClearMyTracksByProcess 9"
            sbinet2.CreateNoWindow = True
            sbinet2.UseShellExecute = False
            Prs2 = System.Diagnostics.Process.Start(sbinet2)
            ' WaitForExit blocks until the clearing process ends, so the form is not touched while
            ' it runs.
            Prs2.WaitForExit()
            Prs2.Dispose()
        End If

        '注文入力画面が表示されていることを確認
        DebugPrint("OrderEntry   R:007", "Log.txt")


        'ここでIEエラーが発生します
        If IsNothing(CType(htmlDoc.forms, System.Collections.IEnumerable).Cast(Of Object).ElementAtOrDefault(0)) Then
            ' A page with no form at all returns 0, not -2, with the fixed R:004 status.
            i = 0
            OUT状態 = "失敗 (R:004)"
            GoTo CatchFin
        End If

        ' Entering the code and clicking 時価更新 loads the stock, which enables the quantity field.
        htmlInput = htmlDoc.all.item(objのTHISページ名 & "_pdcd").item(0)
        ' The code field is the first element named with the prefix and _pdcd, for example eq_pdcd
        ' for cash. It receives the caller's code unchanged.
        htmlInput.value = aCode
        ' TagClick looks for 時価更新 in anchor markup. A missing button, a timeout or an error sets i
        ' to -2 and ends the call.
        TagClick(htmlDoc, "時価更新", i, OUT状態)

        If i <> 1 Then GoTo CatchFin

        ''応答待ちループ
        iStatus = 9 'タイムアウト
        aStartTime = Environment.TickCount
        ' The loop polls for at most 10000 ms. Success is a quantity field without the disabled
        ' attribute, and failure is text in error_display. If neither appears, iStatus stays 9,
        ' which means timeout.
        Do Until aStartTime + 10000 < Environment.TickCount

            ' error_display is checked before the quantity field, so a page that shows both an
            ' error and an enabled field counts as an error.
            If Not (htmlDoc.getElementById("error_display") Is Nothing) Then
                If htmlDoc.getElementById("error_display").innerText <> "" Then
                    iStatus = 2 'エラー
                    Exit Do
                End If
            End If


            If Not (htmlDoc.getElementById(objのTHISページ名 & "_odqt") Is Nothing) Then
                ' The field counts as ready only when its markup has no disabled= text. Finding
                ' the element is not enough.
                If InStr(htmlDoc.getElementById(objのTHISページ名 & "_odqt").outerHTML, "disabled=", CompareMethod.Text) = 0 Then
                    iStatus = 1
                    Exit Do
                End If
            End If
        Loop

        ' The empty branch is the success case. Execution continues past End If to fill in the
        ' form.
        If iStatus = 1 Then
            '成功
        ElseIf iStatus = 2 Then
            ' 非取扱銘柄 gives 0 with a specific status. Any other error text gives 0 with that text
            ' placed inside 失敗().
            If InStr(htmlDoc.body.innerHTML, "非取扱銘柄", CompareMethod.Text) Then
                i = 0
                OUT状態 = "失敗(非取扱い銘柄)"
                GoTo CatchFin
            Else
                ' With Resume Next, an unreadable error_display leaves mess holding whatever value
                ' it had before.
                On Error Resume Next
                mess = htmlDoc.getElementById("error_display").innerText

                i = 0
                OUT状態 = "失敗(" & mess & ")"
                GoTo CatchFin

            End If
        ElseIf iStatus = 9 Then
            OUT状態 = "失敗(時価更新の応答なし)"
            Excelを手前に設定()
            i = -2
            DebugMsgBox("時価更新の応答がありません。処理を中断します。")
            GoTo CatchFin
        End If

        ' On margin orders the radio follows the sign of the quantity. A positive quantity picks
        ' idradio1-1 for 無期限 and idradio1-0 otherwise. Zero or a negative quantity picks
        ' idradio2-2.
        If a取引区分 <> "現物" Then
            '執行（建玉の決済のみ）
            If aNum > 0 Then
                ' a取引区分 holds the converted value, so this compares against the output of
                ' Conv取引区分, not the caller's text.
                If a取引区分 = "無期限" Then
                    htmlInput = htmlDoc.getElementById("idradio1-1")
                Else
                    htmlInput = htmlDoc.getElementById("idradio1-0")
                End If
            Else
                htmlInput = htmlDoc.getElementById("idradio2-2")
            End If
            ' If no element has the chosen id, htmlInput is Nothing and the click raises an error,
            ' which CatchErr turns into -2.
            htmlInput.click()
        End If

        '**数量**
        htmlInput = htmlDoc.all.item(objのTHISページ名 & "_odqt")
        ' The sign of aNum only picks the radio above, and the page gets the absolute value. Str
        ' puts a leading space before positive numbers, so Trim is needed: Str(300) is " 300", and
        ' aNum = -300 is sent as "300".
        htmlInput.value = Trim(Str(System.Math.Abs(aNum)))
        '信用で「売買単位が正しくありません。」の場合、立会外売買と判定する
        '手動オーダーでは「売建はできません。」と表示されておかしい

        DebugPrint("OrderEntry   R:008", "Log.txt")


        ' These checks read the page after the quantity is entered. The first matching message
        ' wins, so keep the order when adding one.
        If InStr(htmlDoc.body.innerHTML, "売買単位が正しく", CompareMethod.Text) <> 0 Then
            ' None of these branches jumps. Each one falls past the End If of this chain and
            ' straight into CatchFin with its code.
            i = -2
            OUT状態 = "失敗(売買単位不正。分割の可能性有)"
        ElseIf InStr(htmlDoc.body.innerHTML, "上場されておりません", CompareMethod.Text) <> 0 Then
            i = -2
            OUT状態 = "失敗(上場されてない)"
        ElseIf InStr(htmlDoc.body.innerHTML, "優先市場が", CompareMethod.Text) <> 0 Then
            i = -2
            OUT状態 = "失敗(市場の設定無し)"

        ElseIf InStr(htmlDoc.body.innerHTML, "受付時間外", CompareMethod.Text) <> 0 Then
            ' Out-of-hours is the only case in this group that also shows a dialog.
            i = -2
            DebugMsgBox("受付時間外です。", vbExclamation Or CType(&H40000, MsgBoxStyle))
            OUT状態 = "失敗(受付時間外)"
        ElseIf InStr(htmlDoc.body.innerHTML, "この銘柄は売建ができません", CompareMethod.Text) <> 0 Then
            ' Stock-level refusals such as a short-selling ban, regulation or no 制度信用 return 0.
            ' The unit, listing, market and hours problems above return -2.
            i = 0
            OUT状態 = "失敗(売り禁)"

        ElseIf InStr(htmlDoc.body.innerHTML, "現在当社規制により取引が制限されています", CompareMethod.Text) <> 0 Then
            i = 0
            OUT状態 = "失敗(規制銘柄)"
        ElseIf InStr(htmlDoc.body.innerHTML, "この銘柄は制度信用の選択ができません", CompareMethod.Text) <> 0 Then
            i = 0
            OUT状態 = "失敗(制度信用不可)"

        ElseIf InStr(htmlDoc.body.innerHTML, "現在当社ではお取扱しておりません", CompareMethod.Text) <> 0 Then
            ' 取扱い無し returns -1 here, unlike the other stock refusals in this chain, which return
            ' 0.
            i = -1
            OUT状態 = "失敗(取り扱い無し)"
        Else

            ' The user is asked before ordering a stock with delisting information unless dialogs
            ' are suppressed. Answering No returns -1 with a skip status.
            If InStr(htmlDoc.body.innerHTML, "上場廃止情報あり", CompareMethod.Text) <> 0 Then
                ' Excel is brought to the front even when dialogs are suppressed, because this
                ' call comes before the check of g_option_ダイアログ非表示.
                Excelを手前に設定()
                If g_option_ダイアログ非表示 = False Then
                    ' The prompt joins the code and the converted market. For example, code 1234
                    ' with market t reads 1234t.
                    If MsgBox(aCode & aMarket & ":上場廃止情報がありますが発注しますか？", vbYesNo Or vbMsgBoxSetForeground, "注意！上場廃止") = vbNo Then
                        i = -1
                        OUT状態 = "スキップ(上場廃止)"
                        GoTo CatchFin
                    End If
                End If
            End If

            ' Option Compare Text makes this match ignore case, so "oco" also reaches the child-1
            ' check.
            If a注文種別 = "OCO" Then
                DebugPrint("OrderEntry R:009", "Log.txt")

                ' An OCO accepts only 指値 or 不成 for child 1.
                If a子1執行 <> "指値" And a子1執行 <> "不成" Then
                    i = -1
                    OUT状態 = "失敗(子1執行が指値/不成以外)"
                    DebugMsgBox("執行が指値/不成以外です。 = " & a子1執行, vbExclamation Or CType(&H40000, MsgBoxStyle))
                    GoTo CatchFin
                End If
            End If

            '**発注条件**
            If LCase(a注文種別) = "oco" Then
                ' s is the exact label text of the order-type tab. The TD loop below clicks any
                ' cell whose text equals it.
                s = "OCO注文"
            ElseIf LCase(a注文種別) = "ifd" Then
                s = "IFD注文"
            ElseIf LCase(a注文種別) = "ifdo" Then
                s = "IFDO注文"
            ElseIf a執行 = "逆指" Then
                ' Only a plain 逆指 selects tab S. The M variants are tested next and select tab M.
                s = "逆指値S"
            ElseIf StrConv(a執行, vbNarrow, 0) = "逆指M" Or StrConv(a執行, vbNarrow, 0) = "逆指Ｍ" Or StrConv(a執行, vbNarrow, 0) = "逆指ｍ" Then
                s = "逆指値M"
            Else
                s = "通常注文"
            End If

            ' Every TD whose text equals s is clicked, and each click is followed by a wait. The
            ' loop does not stop at the first match.
            For Each Td In htmlDoc.getElementsByTagName("TD")
                If Td.innerText = s Then
                    Td.click()
                    ' The waits treat 1 as a timeout and 2 as an error, and any other value lets
                    ' the order continue.
                    m = IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000)

                    If m = 1 Then
                        DebugPrint("OrderEntry R:020", "Log.txt")
                        DebugMsgBox("注文種別選択でタイムアウトが発生しました。")
                        i = -2
                        OUT状態 = "失敗(注文種別選択でタイムアウト)"
                        GoTo CatchFin
                    ElseIf m = 2 Then
                        DebugMsgBox("注文種別選択でエラーが発生しました。")
                        i = -2
                        OUT状態 = "失敗(注文種別選択エラー)"
                        GoTo CatchFin
                    End If
                    Thread.Sleep(m_option_sleep)
                End If
            Next

            Dim objのTHISページ名_101 As String
            objのTHISページ名_101 = ""


            DebugPrint("OrderEntry R:010", "Log.txt")

            Select Case s
                Case "通常注文"
                    ''**執行**
                    Select Case a執行
                        ' These are the option values of the execution select. 不成 and 指成 share the
                        ' same value.
                        Case "成行"
                            objのTHISページ名_101 = "10"
                        Case "寄成"
                            objのTHISページ名_101 = "30"
                        Case "引成"
                            objのTHISページ名_101 = "40"
                        Case "指値"
                            objのTHISページ名_101 = "11"
                        Case "寄指"
                            objのTHISページ名_101 = "31"
                        Case "引指"
                            objのTHISページ名_101 = "41"
                        Case "不成"
                            objのTHISページ名_101 = "71"
                        Case "指成"
                            objのTHISページ名_101 = "71"
                        ' An unknown execution leaves the code empty, and the empty string is
                        ' still written to the select.
                        Case Else
                    End Select
                    ' For cash orders this addresses eq_ecop_limit, and for margin orders
                    ' mr_ecop_limit.
                    htmlSelect = htmlDoc.all.item(objのTHISページ名 & "_ecop_limit")
                    htmlSelect.value = objのTHISページ名_101

                    ' Only limit-type executions carry a price, and market-type ones leave the
                    ' price field as the page has it.
                    If a執行 = "指値" Or a執行 = "寄指" Or a執行 = "引指" Or a執行 = "不成" Or a執行 = "指成" Then
                        htmlInput = htmlDoc.all.item(objのTHISページ名 & "_lpr_limit")
                        ' Str(1500) gives " 1500" with a leading space, so the price passes
                        ' through trimx before it reaches the field.
                        htmlInput.value = trimx(Str(aValue))
                    End If
                    'aValueが空欄だったら失敗せず、パリティ側でエラーチェックで止めてもらう。1円以下を出す可能性を排除

                    '**値段**
                Case "逆指値S"
                    DebugPrint("OrderEntry R:011", "Log.txt")
                    ' In tab S, aValue is the trigger price, not a limit price.
                    htmlInput = htmlDoc.all.item(objのTHISページ名 & "_sodcpr_stop")
                    htmlInput.value = trimx(Str(aValue))

                    ''逆指値発動後指値
                    If Not IsNothing(a逆指値発動後指値) And a逆指値発動後指値 > 0 Then
                        htmlInput = htmlDoc.all.item(objのTHISページ名 & "_ecop_stop")(1)
                        htmlInput.click()

                        htmlInput = htmlDoc.all.item(objのTHISページ名 & "_lpr_stop")
                        htmlInput.value = trimx(Str(a逆指値発動後指値))

                    Else
                        htmlInput = htmlDoc.all.item(objのTHISページ名 & "_edttp_x")(0)
                        htmlInput.click()
                    End If

                    '**発注条件**

                Case "逆指値M"

                    DebugPrint("OrderEntry R:0111", "Log.txt")

                    ' Tab M uses the same trigger logic as tab S with _mit fields. Here both radio
                    ' choices come from _ecop_mit.
                    htmlInput = htmlDoc.all.item(objのTHISページ名 & "_sodcpr_mit")
                    htmlInput.value = trimx(Str(aValue))

                    ''逆指値発動後指値
                    If Not IsNothing(a逆指値発動後指値) And a逆指値発動後指値 > 0 Then
                        htmlInput = htmlDoc.all.item(objのTHISページ名 & "_ecop_mit")(1)
                        htmlInput.click()

                        htmlInput = htmlDoc.all.item(objのTHISページ名 & "_lpr_mit")
                        htmlInput.value = trimx(Str(a逆指値発動後指値))

                    Else
                        htmlInput = htmlDoc.all.item(objのTHISページ名 & "_ecop_mit")(0)
                        htmlInput.click()
                    End If

                Case "OCO注文"
                    '**執行（子1）**
                    DebugPrint("OrderEntry R:012", "Log.txt")
                    ' Child 1 is the limit leg. 指値 picks item(0) and 不成 picks item(1) of
                    ' _ecop_oco.
                    If a子1執行 = "指値" Then
                        htmlInput = htmlDoc.all.item(objのTHISページ名 & "_ecop_oco")(0)
                        htmlInput.click()
                    ElseIf a子1執行 = "不成" Then
                        htmlInput = htmlDoc.all.item(objのTHISページ名 & "_ecop_oco")(1)
                        htmlInput.click()
                    Else
                        OUT状態 = "失敗(子1執行が指値/不成以外)"
                        DebugMsgBox("子1執行が指値/不成以外です。 = " & a子1執行)
                        GoTo CatchFin
                    End If

                    ''**値段（子1）**
                    htmlInput = htmlDoc.all.item(objのTHISページ名 & "_lpr_wlimit")
                    ' Child 1's price goes to _lpr_wlimit, and child 2's trigger price goes to
                    ' _wodcpr_oco.
                    htmlInput.value = trimx(Str(a子1Value))

                    htmlInput = htmlDoc.all.item(objのTHISページ名 & "_wodcpr_oco")
                    htmlInput.value = trimx(Str(a子2Value))

                    ' IsNumeric is true for any Double, so only the sign decides. For example, 0
                    ' selects item(0), while 5 selects item(1) and writes 5 to _wpr_oco.
                    If IsNumeric(a子2逆指値発動後指値) Then
                        If 0 < a子2逆指値発動後指値 Then
                            htmlInput = htmlDoc.all.item(objのTHISページ名 & "_wecop_oco")(1)
                            htmlInput.click()
                            htmlInput = htmlDoc.all.item(objのTHISページ名 & "_wpr_oco")
                            htmlInput.value = trimx(Str(a子2逆指値発動後指値))

                        Else
                            htmlInput = htmlDoc.all.item(objのTHISページ名 & "_wecop_oco")(0)
                            htmlInput.click()
                        End If
                    Else
                        htmlInput = htmlDoc.all.item(objのTHISページ名 & "_wecop_oco")(0)
                        htmlInput.click()
                    End If


                Case "IFD注文"

                    DebugPrint("OrderEntry R:013", "Log.txt")

                    ''IFD注文(executionCondition_1 : 1、executionCondition_11 : 2)が選択されていると想定する

                    ''**執行**
                    objのTHISページ名_101 = ""
                    Select Case a執行
                        Case "成行"
                            objのTHISページ名_101 = "10"
                        Case "寄成"
                            objのTHISページ名_101 = "30"
                        Case "引成"
                            objのTHISページ名_101 = "40"
                        Case "指値"
                            objのTHISページ名_101 = "11"
                        Case "寄指"
                            objのTHISページ名_101 = "31"
                        Case "引指"
                            objのTHISページ名_101 = "41"
                        Case "不成"
                            objのTHISページ名_101 = "71"
                        Case "指成"
                            objのTHISページ名_101 = "71"
                        Case Else
                    End Select
                    ' IFD reaches the parent select by id, _ecop_ifd, while the normal order used
                    ' the all collection.
                    htmlSelect = htmlDoc.getElementById(objのTHISページ名 & "_ecop_ifd")
                    htmlSelect.value = objのTHISページ名_101

                    ''**値段**
                    If a執行 = "指値" Or a執行 = "寄指" Or a執行 = "引指" Or a執行 = "不成" Or a執行 = "指成" Then
                        htmlInput = htmlDoc.getElementById(objのTHISページ名 & "_lpr_ifd")
                        htmlInput.value = trimx(Str(aValue))
                    End If

                    ''**逆指値**
                    If a執行 = "逆指" Then
                        ''逆指値**
                        htmlInput = htmlDoc.getElementById(objのTHISページ名 & "_ecop_ifd1")
                        ' For a stop parent, _ecop_ifd1 switches the parent to the stop form
                        ' before its trigger price is written to _sodcpr_ifd.
                        htmlInput.click()
                        htmlInput = htmlDoc.getElementById(objのTHISページ名 & "_sodcpr_ifd")
                        htmlInput.value = trimx(Str(aValue))

                        ''逆指値発動後指値
                        If Not IsNothing(a逆指値発動後指値) And a逆指値発動後指値 > 0 Then
                            htmlInput = htmlDoc.all.item(objのTHISページ名 & "_ecop_s_ifd")(1)
                            htmlInput.click()

                            htmlInput = htmlDoc.all.item(objのTHISページ名 & "_lpr_s_ifd")
                            htmlInput.value = trimx(Str(a逆指値発動後指値))

                        Else
                            htmlInput = htmlDoc.all.item(objのTHISページ名 & "_ecop_s_ifd")(0)
                            htmlInput.click()
                        End If

                    End If

                    ''**執行（子1）**
                    Dim s子1執行 As String
                    ' Removing 値幅 lets 値幅指値 use the same option code as 指値: 値幅指値 becomes 指値, which
                    ' maps to "11". The branch below then decides whether the price is absolute or
                    ' a width.
                    s子1執行 = a子1執行
                    s子1執行 = s子1執行.Replace("値幅", "")

                    Dim ss子1執行 As String

                    ss子1執行 = ""
                    ' After the removal, 値幅寄指 maps to 31 like 寄指, and each other width form maps
                    ' like its plain name.
                    Select Case s子1執行
                        Case "成行"
                            ss子1執行 = "10"
                        Case "寄成"
                            ss子1執行 = "30"
                        Case "引成"
                            ss子1執行 = "40"
                        Case "指値"
                            ss子1執行 = "11"
                        Case "寄指"
                            ss子1執行 = "31"
                        Case "引指"
                            ss子1執行 = "41"
                        Case "不成"
                            ss子1執行 = "71"
                        Case "指成"
                            ss子1執行 = "71"
                        Case Else
                    End Select

                    DebugPrint("OrderEntry R:014", "Log.txt")
                    ' A plain limit-type child uses the absolute price radio and the _lpr_ifd_c
                    ' price.
                    If a子1執行 = "指値" Or a子1執行 = "寄指" Or a子1執行 = "引指" Or a子1執行 = "不成" Or a子1執行 = "指成" Then

                        htmlSelect = htmlDoc.getElementById(objのTHISページ名 & "_ecop_ifd_c")
                        htmlSelect.value = ss子1執行

                        ' The absolute form's radio is clicked by id. The width branch below takes
                        ' item(1) of the radios with the same name.
                        htmlInput = htmlDoc.getElementById(objのTHISページ名 & "_lpr_ifd_c_r")
                        htmlInput.click()
                        htmlInput = htmlDoc.getElementById(objのTHISページ名 & "_lpr_ifd_c")
                        htmlInput.value = trimx(Str(a子1Value))

                    ElseIf a子1執行 = "値幅指値" Or a子1執行 = "値幅寄指" Or a子1執行 = "値幅引指" Or a子1執行 = "値幅不成" Or a子1執行 = "値幅指成" Then

                        htmlSelect = htmlDoc.getElementById(objのTHISページ名 & "_ecop_ifd_c")
                        htmlSelect.value = ss子1執行

                        ' Item(1) of the same-named radio group switches child 1 to the width
                        ' form, which is read from _lpr_ifd_pav1.
                        htmlInput = htmlDoc.getElementsByName(objのTHISページ名 & "_lpr_ifd_c_r").item(1)
                        htmlInput.click()
                        htmlInput = htmlDoc.getElementById(objのTHISページ名 & "_lpr_ifd_pav1")
                        ' A width of zero or less is rejected before any value is written.
                        If a子1Value <= 0 Then
                            DebugPrint("OrderEntry R:014-1", "Log.txt")
                            i = -1
                            OUT状態 = "失敗(子1指値が不正)"
                            GoTo CatchFin
                        End If
                        htmlInput.value = trimx(a子1Value)

                    ElseIf a子1執行 = "逆指" Then

                        ''逆指値**
                        htmlInput = htmlDoc.getElementById(objのTHISページ名 & "_ecop_ifd_c1")
                        ' A stop child 1 uses _ecop_ifd_c1 and the trigger field _sodcpr_ifd_c.
                        ' Its after-trigger limit is handled like the parent's.
                        htmlInput.click()
                        htmlInput = htmlDoc.getElementById(objのTHISページ名 & "_sodcpr_ifd_c")
                        htmlInput.value = trimx(Str(a子1Value))

                        ''逆指値発動後指値
                        If IsNumeric(a子1逆指値発動後指値) And 0 < a子1逆指値発動後指値 Then
                            htmlInput = htmlDoc.getElementsByName(objのTHISページ名 & "_ecop_s_ifd_c").item(1)
                            htmlInput.click()

                            htmlInput = htmlDoc.getElementById(objのTHISページ名 & "_lpr_s_ifd_c")
                            htmlInput.value = trimx(Str(a子1逆指値発動後指値))
                        Else
                            htmlInput = htmlDoc.getElementsByName(objのTHISページ名 & "_ecop_s_ifd_c").item(0)
                            htmlInput.click()
                        End If

                    End If

                    '**発注条件**

                Case "IFDO注文"
                    ' IFDO shares the parent fields of IFD, _ecop_ifd and _lpr_ifd, and adds child
                    ' fields ending in ifdo.
                    DebugPrint("OrderEntry R:014", "Log.txt")
                    ''IFDO注文(executionCondition_1 : 1、executionCondition_11 : 2)が選択されていると想定する

                    ''**執行**
                    objのTHISページ名_101 = ""
                    Select Case a執行
                        Case "成行"
                            objのTHISページ名_101 = "10"
                        Case "寄成"
                            objのTHISページ名_101 = "30"
                        Case "引成"
                            objのTHISページ名_101 = "40"
                        Case "指値"
                            objのTHISページ名_101 = "11"
                        Case "寄指"
                            objのTHISページ名_101 = "31"
                        Case "引指"
                            objのTHISページ名_101 = "41"
                        Case "不成"
                            objのTHISページ名_101 = "71"
                        Case "指成"
                            objのTHISページ名_101 = "71"
                        Case Else
                    End Select
                    htmlSelect = htmlDoc.getElementById(objのTHISページ名 & "_ecop_ifd")
                    htmlSelect.value = objのTHISページ名_101

                    ''**値段**
                    If a執行 = "指値" Or a執行 = "寄指" Or a執行 = "引指" Or a執行 = "不成" Or a執行 = "指成" Then
                        htmlInput = htmlDoc.getElementById(objのTHISページ名 & "_lpr_ifd")
                        htmlInput.value = trimx(Str(aValue))

                        ''**逆指値**
                    ElseIf a執行 = "逆指" Then
                        htmlInput = htmlDoc.getElementById(objのTHISページ名 & "_ecop_ifd1")
                        htmlInput.click()
                        htmlInput = htmlDoc.getElementById(objのTHISページ名 & "_sodcpr_ifd")
                        htmlInput.value = trimx(Str(aValue))

                        If Not IsNothing(a逆指値発動後指値) And a逆指値発動後指値 > 0 Then
                            htmlInput = htmlDoc.all.item(objのTHISページ名 & "_ecop_s_ifd")(1)
                            htmlInput.click()

                            htmlInput = htmlDoc.all.item(objのTHISページ名 & "_lpr_s_ifd")
                            htmlInput.value = trimx(Str(a逆指値発動後指値))
                        Else
                            htmlInput = htmlDoc.all.item(objのTHISページ名 & "_ecop_s_ifd")(0)
                            htmlInput.click()
                        End If
                    End If

                    ''**執行（子1）**
                    Dim s子1執行用 As String
                    Dim s執行101 As String

                    s子1執行用 = a子1執行
                    s子1執行用 = s子1執行用.Replace("値幅", "")
                    s執行101 = ""
                    ' For IFDO child 1 only 指値 and 不成 get an option code, and any other name
                    ' leaves it empty.
                    Select Case s子1執行用
                        Case "指値"
                            s執行101 = "11"
                        Case "不成"
                            s執行101 = "71"
                        Case Else
                    End Select

                    ' Only plain 指値 and 不成 take the absolute form, and 値幅指値 and 値幅不成 take the
                    ' width form. Any other child-1 name fills no child field.
                    If a子1執行 = "指値" Or a子1執行 = "不成" Then
                        htmlSelect = htmlDoc.getElementById(objのTHISページ名 & "_ecop_ifdo")
                        htmlSelect.value = s執行101

                        htmlInput = htmlDoc.getElementById(objのTHISページ名 & "_lpr_ifdo_r")
                        htmlInput.click()
                        htmlInput = htmlDoc.getElementById(objのTHISページ名 & "_lpr_ifdo")
                        htmlInput.value = trimx(Str(a子1Value))
                        ' In the absolute form, _wodcpr_ifdo receives child 2's trigger price.
                        htmlInput = htmlDoc.getElementById(objのTHISページ名 & "_wodcpr_ifdo")
                        htmlInput.value = trimx(Str(a子2Value))

                        ' A positive after-trigger limit for child 2 picks item(1) and fills its
                        ' price. Zero or less picks item(0).
                        If a子2逆指値発動後指値 > 0 Then
                            htmlInput = htmlDoc.getElementsByName(objのTHISページ名 & "_wecop_ifdo").item(1)
                            htmlInput.click()
                            htmlInput = htmlDoc.getElementById(objのTHISページ名 & "_wpr_ifdo")
                            htmlInput.value = trimx(Str(a子2逆指値発動後指値))
                        Else
                            htmlInput = htmlDoc.getElementsByName(objのTHISページ名 & "_wecop_ifdo").item(0)
                            htmlInput.click()
                        End If


                    ElseIf a子1執行 = "値幅指値" Or a子1執行 = "値幅不成" Then

                        htmlSelect = htmlDoc.getElementById(objのTHISページ名 & "_ecop_ifdo")
                        htmlSelect.value = s執行101

                        ' item(1) of the _lpr_ifdo_r radios switches child 1 to the width form.
                        htmlInput = htmlDoc.getElementsByName(objのTHISページ名 & "_lpr_ifdo_r").item(1)
                        htmlInput.click()
                        ' In the width form child 1 goes into pav2 and child 2 into pav1, so the
                        ' order of these two fields matters.
                        htmlInput = htmlDoc.getElementById(objのTHISページ名 & "_lpr_ifdo_pav2")
                        htmlInput.value = trimx(Str(a子1Value))
                        htmlInput = htmlDoc.getElementById(objのTHISページ名 & "_lpr_ifdo_pav1")
                        ' In the width form only pav1 and pav2 are filled. No after-trigger radio
                        ' is clicked for child 2.
                        htmlInput.value = trimx(Str(a子2Value))

                    End If


                Case Else
                    DebugPrint("OrderEntry R:015", "Log.txt")
                    i = 0
                    OUT状態 = "失敗(不正な執行)"
                    DebugMsgBox("不正な「執行」です。サポート窓口(http://www.support.example/inq/)へお問い合わせ下さい。(" & a執行 & ")", vbExclamation Or CType(&H40000, MsgBoxStyle))
                    GoTo CatchFin
            End Select

            '**口座** 2019/8/16時点で選択されない場合が発生する
            '動作
            DebugPrint("OrderEntry   R:016", "Log.txt")

            ''ラジオボタンクリック
            ll = 0

            ' With no account given, both radios are clicked and "1" is clicked last, so it ends
            ' selected.
            If a口座 = "" Then
                '自動選択
                RadioClick(htmlDoc, objのTHISページ名 & "_ttp_x", "0", ll)
                RadioClick(htmlDoc, objのTHISページ名 & "_ttp_x", "1", ll)
            ElseIf a口座 = "特定" Then
                ' ll = 1 is treated as an account selection error, and only for 特定.
                RadioClick(htmlDoc, objのTHISページ名 & "_ttp_x", "1", ll)
                If ll = 1 Then
                    DebugPrint("OrderEntry R:020", "Log.txt")
                    i = 0
                    OUT状態 = "失敗(口座指定エラー)"
                    GoTo CatchFin
                End If
                ''口座指定
            ElseIf a口座 = "一般" Then
                ' 一般 selects radio 0 without checking ll. Any other 口座 text leaves the radios as
                ' the page set them.
                RadioClick(htmlDoc, objのTHISページ名 & "_ttp_x", "0", ll)
            End If

            ''**注文期限**

            If a注文期限 <> "" Then
                ' An OCO with a 不成 child cannot take a term, so the call returns -1 before the
                ' page is asked.
                If a注文種別 = "OCO" And a子1執行 = "不成" Then
                    i = -1
                    OUT状態 = "失敗(注文期限設定不可注文)"
                    GoTo CatchFin
                End If
                ' date2 switches the term to a typed date, and idNormal_text3 gets the caller's
                ' text without trimming.
                htmlInput = htmlDoc.getElementById("date2")
                htmlInput.click()
                htmlInput = htmlDoc.getElementById("idNormal_text3")
                htmlInput.value = a注文期限
            Else
                ' An empty term selects date1 instead of a typed date.
                htmlInput = htmlDoc.getElementById("date1")
                htmlInput.click()
            End If

            ''信用取引の場合はもう一つある
            If objのTHISページ名 = "eq" Then
            End If

            If a注文期限 <> "" Then
                htmlInput = htmlDoc.getElementById("date2")
                htmlInput.click()
                htmlInput = htmlDoc.all.item("idNormal_text3")
                htmlInput.value = trimx(a注文期限)
            End If

            '**注文確認ボタン押下**
            DebugPrint("OrderEntry   R:017", "Log.txt")

            ' Cash and margin pages use different confirm button ids.
            If a取引区分 = "現物" Then
                ' htmlInput now holds the confirm button. The optional cache clear below runs
                ' between finding the button and clicking it.
                htmlInput = htmlDoc.getElementById("btnA_order_confirm")
            Else
                htmlInput = htmlDoc.getElementById("confirm_button")
            End If

            If aキャッシュクリア Then
                DebugPrint("OrderEntry   キャッシュクリア01", "Log.txt")
                sbinet2.FileName = "RunDll32"
                sbinet2.Arguments = "InetCpl.cpl,ClearMyTracksByProcess 9"
                sbinet2.CreateNoWindow = True
                sbinet2.UseShellExecute = False
                Prs2 = System.Diagnostics.Process.Start(sbinet2)
                Prs2.WaitForExit()
                Prs2.Dispose()
            End If


            ' This click submits the filled form. The checks that follow search htmlDoc.body, the
            ' same document reference used for the form.
            htmlInput.click()

            m = IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000)

            If m = 1 Then
                DebugPrint("OrderEntry R:017-1", "Log.txt")
                DebugMsgBox("注文確認ボタン押下でタイムアウトが発生しました。")
                i = -2
                OUT状態 = "失敗(注文確認ボタン押下でタイムアウト)"
                GoTo CatchFin
            ElseIf m = 2 Then
                DebugPrint("OrderEntry R:017-2", "Log.txt")

                DebugMsgBox("注文確認ボタン押下でエラーが発生しました。")
                i = -2
                OUT状態 = "失敗(注文確認ボタン押下エラー)"
                GoTo CatchFin
            End If

            ' The pause lets the confirmation page render before its text is searched.
            Thread.Sleep(m_option_sleep)

            DebugPrint("OrderEntry   R:018", "Log.txt")

            ' Messages on the confirmation step are checked in order and the first match wins.
            If InStr(htmlDoc.body.innerHTML, "受付時間外", CompareMethod.Text) <> 0 Then
                i = -2
                OUT状態 = "失敗(受付時間外)"
                DebugMsgBox("受付時間外です。", vbExclamation Or CType(&H40000, MsgBoxStyle))
            ElseIf InStr(htmlDoc.body.innerHTML, "現在当社ではお取扱しておりません", CompareMethod.Text) <> 0 Then
                ' 取扱い無し gives -1 here, as it does in the checks after quantity entry.
                i = -1
                OUT状態 = "失敗(取り扱い無し)"
            ElseIf InStr(htmlDoc.body.innerHTML, "この銘柄は売建ができません", CompareMethod.Text) <> 0 Then
                i = 0
                OUT状態 = "失敗(売り禁)"
            ElseIf InStr(htmlDoc.body.innerHTML, "寄付/引け/不成/IOC注文の場合、有効期間で「当日中」以外を指定できません", CompareMethod.Text) <> 0 Then
                i = -1
                OUT状態 = "失敗(注文期限設定不可注文)"
            ElseIf InStr(htmlDoc.body.innerHTML, "注文期限の指定が正しくありません", CompareMethod.Text) <> 0 Then
                i = -1
                OUT状態 = "失敗(注文期限不正)"
            ElseIf InStr(htmlDoc.body.innerHTML, "売買単位が正しくありません", CompareMethod.Text) <> 0 Then
                ' A unit error at this step gives -1, unlike the same check after quantity entry,
                ' which gives -2.
                i = -1
                OUT状態 = "失敗(売買単位不正。分割の可能性有)"
            ElseIf InStr(htmlDoc.body.innerHTML, "注文単価が値幅の範囲を超えています", CompareMethod.Text) <> 0 Then
                i = -1
                OUT状態 = "失敗(指値が制限値幅の範囲外)"
            ElseIf InStr(htmlDoc.body.innerHTML, "注文単価の呼値が正しくありません", CompareMethod.Text) <> 0 Then
                i = -1
                OUT状態 = "失敗(注文単価の呼値不正)"
            ElseIf InStr(htmlDoc.body.innerHTML, "注文株数を正しく入力してください", CompareMethod.Text) <> 0 Then
                i = -1
                OUT状態 = "失敗(株数が数字以外)"
            ElseIf InStr(htmlDoc.body.innerHTML, "注文単価の文字数が不正です", CompareMethod.Text) <> 0 Then
                i = -1
                OUT状態 = "失敗(注文単価の文字数が不正)"
            ElseIf InStr(htmlDoc.body.innerHTML, "逆指値用発注条件単価の文字数が不正です", CompareMethod.Text) <> 0 Then
                i = -1
                OUT状態 = "失敗(逆指値用発注条件単価の文字数が不正)"
            ElseIf InStr(htmlDoc.body.innerHTML, "新規建余力が不足しています", CompareMethod.Text) <> 0 Then
                ' A shortage of margin returns -2 when m_option_余力不足時中断 is set and -1 otherwise.
                If m_option_余力不足時中断 Then
                    i = -2
                Else
                    i = -1
                End If
                OUT状態 = "失敗(余力不足)"
            ElseIf InStr(htmlDoc.body.innerHTML, "注文期限の指定が正しくありません。", CompareMethod.Text) <> 0 Then
                i = -1
                OUT状態 = "失敗(注文期限の指定が正しくありません)"
            ElseIf InStr(htmlDoc.body.innerHTML, "現在当社規制により取引が制限されています", CompareMethod.Text) <> 0 Then
                ' Regulation, refusal of 制度信用 and the はご指定いただけません message all share the 規制銘柄
                ' status with code 0.
                i = 0
                OUT状態 = "失敗(規制銘柄)"
            ElseIf InStr(htmlDoc.body.innerHTML, "この銘柄は制度信用の選択ができません", CompareMethod.Text) <> 0 Then
                i = 0
                OUT状態 = "失敗(規制銘柄)"
            ElseIf InStr(htmlDoc.body.innerHTML, "はご指定いただけません", CompareMethod.Text) <> 0 Then
                i = 0
                OUT状態 = "失敗(規制銘柄)"
            ElseIf IsNothing(htmlDoc.all.item("aa_pw")) Then
                ' A missing aa_pw field is treated as a rejected order. mess starts as 発注条件エラー and
                ' is replaced by the error_display text when that can be read.
                mess = "発注条件エラー"

                On Error Resume Next
                mess = htmlDoc.getElementById("error_display").innerText
                On Error GoTo 0

                i = -1
                OUT状態 = "失敗(" & mess & ")"
            Else
                '**ここから発注確認画面**
                'aa_pwが空いたら発注確認画面

                DebugPrint("OrderEntry   R:019", "Log.txt")

                ' Test mode reports success without entering the PIN or pressing the order link.
                If m_option_Testmode = True Then
                    i = 1
                    OUT状態 = "テスト成功"
                Else

                    '注文確認キャッシュクリア
                    If aキャッシュクリア Then
                        ' The third cache clear runs only in live mode, after the confirmation
                        ' checks and before the PIN is typed.
                        DebugPrint("OrderEntry   キャッシュクリア02", "Log.txt")
                        sbinet2.FileName = "RunDll32"
                        sbinet2.Arguments = "InetCpl.cpl,ClearMyTracksByProcess 9"
                        sbinet2.CreateNoWindow = True
                        sbinet2.UseShellExecute = False
                        Prs2 = System.Diagnostics.Process.Start(sbinet2)
                        Prs2.WaitForExit()
                        Prs2.Dispose()
                    End If
                    '*-----------------------*
                    '*   4:注文発注確認画面  *
                    '*-----------------------*
                    OUT状態 = "成功"
                    ' aa_pw receives m_pin. OUT状態 is already 成功 before the click and is
                    ' overwritten on any failure below.
                    htmlInput = htmlDoc.all.item("aa_pw")
                    htmlInput.value = m_pin
                    '**注文ボタン押下

                    For Each HtmlA In htmlDoc.getElementsByTagName("A")
                        ' The first anchor whose markup contains 注文する is clicked. If there is
                        ' none, nothing is clicked, and the wait and page checks still run.
                        If InStr(HtmlA.outerHTML, "注文する", CompareMethod.Text) > 0 Then
                            HtmlA.click()
                            Exit For
                        End If

                    Next

                    m = IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000)

                    If m = 1 Then
                        DebugPrint("OrderEntry R:020", "Log.txt")
                        DebugMsgBox("注文ボタン押下でタイムアウトが発生しました。")
                        i = -2
                        OUT状態 = "失敗(注文ボタン押下でタイムアウト)"
                        GoTo CatchFin
                    ElseIf m = 2 Then
                        DebugPrint("OrderEntry R:020-1", "Log.txt")
                        DebugMsgBox("注文ボタン押下でエラーが発生しました。")
                        i = -2
                        OUT状態 = "失敗(注文ボタン押下エラー)"
                        GoTo CatchFin
                    End If

                    Thread.Sleep(m_option_sleep)

                    ''注文発注完了
                    m = InStr(htmlDoc.body.innerHTML, "ご注文を承りました", CompareMethod.Text)
                    ' m is the InStr position, so any nonzero value means the acceptance text is
                    ' on the page, and the call returns 1.
                    If m <> 0 And IsNothing(m) = False Then
                        DebugPrint("OrderEntry R:021", "Log.txt")
                        i = 1
                        OUT状態 = "成功"
                    Else
                        ' The return code keeps the value from the last matching check below. The
                        ' status text always ends as the error_display text, or 発注確認エラー when that
                        ' element cannot be read.
                        DebugPrint("OrderEntry R:021-1", "Log.txt")
                        ' i starts at 0, so a rejection with none of the known messages returns 0.
                        ' For a page with both 余力不足 and a wrong PIN, i ends as -2 from the PIN
                        ' check.
                        i = 0
                        m = InStr(htmlDoc.body.innerHTML, "新規建余力が不足しています", CompareMethod.Text)
                        If m <> 0 Then
                            OUT状態 = "失敗(余力不足)"
                            If m_option_余力不足時中断 Then
                                i = -2
                            Else
                                i = -1
                            End If
                        End If

                        m = InStr(htmlDoc.body.innerHTML, "売買単位が正しくありません", CompareMethod.Text)
                        If m <> 0 Then
                            i = -1
                            OUT状態 = "失敗(売買単位不正。分割の可能性有)"
                        End If

                        ' A wrong trading PIN returns -2 and shows a message.
                        m = InStr(htmlDoc.body.innerHTML, "取引暗証番号が正しくありません", CompareMethod.Text)
                        If m <> 0 Then
                            i = -2
                            OUT状態 = "失敗(取引暗証番号NG)"
                            DebugMsgBox("取引暗証番号が正しくありません。処理を中断します。")
                        End If

                        ' mess starts with a fixed text, so a missing error_display still gives a
                        ' readable status.
                        mess = "発注確認エラー"

                        On Error Resume Next
                        mess = htmlDoc.getElementById("error_display").innerText
                        On Error GoTo 0

                        OUT状態 = "失敗(" & mess & ")"


                    End If
                End If
            End If

        End If

' Every path through here waits m_option_sleep before returning i.
CatchFin:

        DebugPrint("OrderEntry   R:022", "Log.txt")

        ' This sleep runs on every exit through CatchFin, failures included, before the result is
        ' returned.
        Thread.Sleep(m_option_sleep)
        ' i is the only source of the result here. Each failing step set it before jumping, and a
        ' full success set it to 1.
        OrderEntrySP = i
        On Error GoTo 0
        Exit Function
' Any error reaching this handler is reported and the call returns -2.
CatchErr:

        ' PutErrorMessage receives the declaring class and method names, last_message,
        ' Err.Description and OUT状態.
        Call PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName,
            System.Reflection.MethodBase.GetCurrentMethod().Name,
            last_message,
            Err.Description,
            OUT状態)


        On Error GoTo 0
        i = -2

        OrderEntrySP = i

    End Function

End Class
