' Drives an open broker web session through the mshtml document model to cancel outstanding orders
' and to collect trade history. OrderAllCancel and GetTradeHistory each first check that the
' shared browser object still shows the expected site, logging in again when it does not. They
' then navigate by clicking anchors found by their text and wait with IE_CompleteL before reading
' the next document. GetTradeHistory hands off to GetRirekiList, which fills in the search form,
' runs the query and fills the shared meisai table; matching routines then build OutTbl and the
' text that is written to a temporary CSV. Failures come back through the ByRef OUT状態 string, most
' of them beginning with 失敗, which GetTradeHistory checks for after GetRirekiList.
Option Compare Text
Option Explicit On
Imports System.IO
Imports mshtml
Imports System.Threading

Partial Public Class ClassLivestarPCN
    Inherits ClassBase
    ''' <summary>
    ''' Marker text passed to IE_CompleteL as what a loaded page must contain before scraping
    ''' continues.
    ''' </summary>
    Private Const 確認文 As String = "Copyright(C)"

    ''' <summary>
    ''' Cancels open orders by repeatedly opening the order list, clicking the first eligible cancel
    ''' link, entering the PIN and confirming, until no cancel link remains. aMode chooses the
    ''' passes: 0 runs both, 1 and 3 only the first list, and 2 only the list behind the second
    ''' 注文訂正/取消 link. Mode 3 also skips rows whose sixth cell is 買付 or 売却. The result is True only
    ''' when i_kesu ends at 0.
    ''' </summary>
    Public Function OrderAllCancel(ByVal aMode As Integer, ByRef OUT状態 As String) As Boolean
        Dim ObjHTML As HTMLDocument
        Dim objID As Integer
        On Error GoTo L1
        OUT状態 = ""
        ' Cleared so that the timeout branch below reflects only a timeout from the Login call
        ' made here.
        timeout_flag = 0
        DebugPrint("OrderAllCancel R:000", "Log.txt")
        OrderAllCancel = True
        ' In test mode nothing is clicked, and the caller gets False with the reason in OUT状態.
        If m_option_Testmode Then
            Call Excelを手前に設定()
            Call DebugMsgBox("テスト中のため取り消し処理しません", MsgBoxStyle.OkOnly, "")
            OrderAllCancel = False
            OUT状態 = "失敗(テスト中のため取り消し処理しません)"
            Exit Function
        End If
        ' Errors are suppressed while probing the browser, since the object may already be closed.
        ' A browser not on the expected host, or one whose home click fails or lands on a system
        ' error page, is quit and dropped so the next block logs in afresh.
        On Error Resume Next
        ObjHTML = ObjIE_livestarPCN.Document
        If InStr(ObjHTML.url, "sbineotrade.jp", vbTextCompare) = 0 Then
            ObjIE_livestarPCN.Quit()
            ObjIE_livestarPCN = Nothing
        Else
            Call TagClick(ObjHTML, "ホーム", objID, OUT状態)
            ObjHTML = ObjIE_livestarPCN.Document
            If objID <> 1 Or InStr(ObjHTML.body.innerText, "システムエラー", vbTextCompare) > 0 Then ObjIE_livestarPCN.Quit() : ObjIE_livestarPCN = Nothing
        End If
        On Error GoTo L1
        ' With no browser, Logout clears any earlier session before Login. On failure, 重要事項_flag
        ' and timeout_flag, which are shared with Login, choose the message, and the notice case
        ' takes precedence over the timeout case.
        If ObjIE_livestarPCN Is Nothing Or IsDBNull(ObjIE_livestarPCN) Then
            Logout()
            If Not Login() Then
                If 重要事項_flag = 1 Then
                    OUT状態 = "失敗(要重要事項確認)"
                Else
                    If timeout_flag = 0 Then
                        OUT状態 = "失敗(ログインエラー)"
                    Else
                        OUT状態 = "失敗(IE TimeOut)"
                    End If
                End If
                OrderAllCancel = False
                Exit Function
            End If
        End If
        ObjHTML = ObjIE_livestarPCN.Document
        ' The anchor searches below assume the top menu, so from any other page the home link is
        ' followed first. A failed click (objID other than 1) aborts with OUT状態 as TagClick left
        ' it.
        If InStr(ObjHTML.body.innerText, "HOME > トップメニュー", vbTextCompare) = 0 Then
            Call TagClick(ObjHTML, "ホーム", objID, OUT状態)
            If objID <> 1 Then
                OrderAllCancel = False
                Exit Function
            End If
            Thread.Sleep(m_option_sleep)
            ObjHTML = ObjIE_livestarPCN.Document
        End If
        ' Unread pre-contract documents or unconfirmed notices block trading, so cancelling is
        ' refused rather than attempted.
        If InStr(ObjHTML.body.innerText, "現在、未読の事前交付書面があります。", vbTextCompare) > 0 Or InStr(ObjHTML.body.innerText, "未閲覧の重要なお知らせおよび「未確認」の重要なお知らせがございます。", vbTextCompare) > 0 Then
            OUT状態 = "失敗(未読の事前交付書面あり)"
            OrderAllCancel = False
            Exit Function
        End If
        ' During the site's batch window orders cannot be handled, so the user is shown a message
        ' and False is returned.
        If InStr(ObjHTML.body.innerHTML, "バッチ処理中のため", vbTextCompare) <> 0 Then
            OUT状態 = "失敗(バッチ処理中)"
            Call Excelを手前に設定()
            Call DebugMsgBox("現在、バッチ処理中のためお取扱できません。", MsgBoxStyle.OkOnly, "")
            OrderAllCancel = False
            Exit Function
        End If
        Dim ObjInpE As HTMLInputElement
        Dim objAE1 As HTMLAnchorElement
        Dim objTR As HTMLTableRow
        Dim objTD As HTMLTableCell
        Dim HtmlString As String
        Dim i_cnt, i_kesu As Integer
        If aMode = 0 Or aMode = 1 Or aMode = 3 Then
            ' Each pass of this loop cancels at most one order: reopen the list, click the first
            ' matching cancel link, fill in the PIN and confirm. For example, with three
            ' cancellable orders the loop runs four times; the fourth pass finds no link, leaves
            ' i_kesu at 0 and exits.
            While True
                ' Reopens the order correction/cancel list on each pass, because the previous pass
                ' ended on the result page.
                For Each objAE1 In ObjHTML.getElementsByTagName("A")
                    If InStr(objAE1.outerHTML, "注文訂正/取消", vbTextCompare) > 0 Then
                        Call objAE1.click()
                        If IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000) = 1 Then
                            Call DebugMsgBox("注文訂正/取消でタイムアウトが発生しました。", 16 + 262144, "")
                            OUT状態 = "失敗(IE TimeOut)"
                            OrderAllCancel = False
                            Exit Function
                        End If
                        ObjHTML = ObjIE_livestarPCN.Document
                        Exit For
                    End If
                Next
                i_kesu = 0
                For Each objAE1 In ObjHTML.getElementsByTagName("A")
                    ' Quotes are stripped and the text lower-cased so that both alt="取消" and
                    ' alt=取消 match; anchors without it are not cancel links.
                    If InStr(LCase(Replace(objAE1.outerHTML, """", "")), "alt=取消", vbTextCompare) = 0 Then
                        Continue For
                    End If
                    ' The anchor sits inside a cell of the order row, so two parents up is the
                    ' row, and its sixth td (index 5) holds the trade type tested for mode 3.
                    objTR = objAE1.parentElement.parentElement
                    objTD = objTR.getElementsByTagName("td").item(5)
                    If aMode = 3 And (objTD.innerText = "買付" Or objTD.innerText = "売却") Then
                        Continue For
                    End If
                    If aMode = 2 And objTD.innerText = "分売" Then
                        Continue For
                    End If
                    ' Set before the click so that, if the later confirmation fails, the jump to
                    ' L0 reports False.
                    i_kesu = 1
                    Call objAE1.click()
                    ' IE_CompleteL results are read as 1 for a timeout and 2 for an error page;
                    ' any other value lets the cancel continue.
                    ret = IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000)
                    If ret = 1 Then
                        Call DebugPrint("OrderEntry R:020", "Log.txt")
                        Call DebugMsgBox("取消ボタン押下でタイムアウトが発生しました。", 16 + 262144, "")
                        objID = -2
                        OUT状態 = "失敗(取消ボタン押下でタイムアウト)"
                        OrderAllCancel = False
                        Exit Function
                    ElseIf ret = 2 Then
                        Call DebugMsgBox("取消ボタン押下でエラーが発生しました。", 16 + 262144, "")
                        objID = -2
                        OUT状態 = "失敗(取消ボタン押下エラー)"
                        OrderAllCancel = False
                        Exit Function
                    End If
                    Thread.Sleep(m_option_sleep)
                    ObjHTML = ObjIE_livestarPCN.Document
                    Exit For
                Next
                If i_kesu = 0 Then
                    Exit While
                End If
                ' The trading PIN field aa_pw on the confirmation page is filled from m_pin before
                ' the confirm button is pressed.
                For Each ObjInpE In ObjHTML.getElementsByTagName("INPUT")
                    If ObjInpE.name = "aa_pw" Then
                        ObjInpE.value = m_pin
                        Exit For
                    End If
                Next
                ' On success the loop goes round again. A wrong-PIN page stops at once. Any other
                ' page takes its message from the error_display element, falling back to 取消エラー
                ' when that element is absent, and then jumps to L0, so the second list is
                ' skipped.
                Call TagClick(ObjHTML, "取消する", objID, OUT状態)
                ObjHTML = ObjIE_livestarPCN.Document
                HtmlString = ObjHTML.body.innerHTML
                If InStr(HtmlString, "取消注文を承りました", vbTextCompare) <> 0 Then
                    Call DebugPrint("OrderAllCancel R:003", "Log.txt")
                Else
                    If InStr(HtmlString, "取引暗証番号が正しくありません", vbTextCompare) <> 0 Then
                        Call DebugPrint("OrderAllCancel R:002", "Log.txt")
                        Call DebugMsgBox("取消処理でタイムアウトが発生しました。", 16 + 262144, "")
                        Call Excelを手前に設定()
                        OrderAllCancel = False
                        OUT状態 = "取引暗証番号が正しくないため注文全取消ができませんでした。"
                        Exit Function
                    Else
                        mess = "取消エラー"
                        On Error Resume Next
                        mess = ObjHTML.getElementById("error_display").innerText
                        On Error GoTo 0
                        OUT状態 = "失敗(" & mess & ")"
                    End If
                    GoTo L0
                End If
            End While
        End If

        ' Runs the same cycle on the list behind the second 注文訂正/取消 anchor, without filtering by
        ' trade type. A failure other than a wrong PIN leaves this loop with i_kesu still 1, so
        ' the result is False.
        If aMode = 0 Or aMode = 2 Then
            While True
                i_cnt = 0
                For Each objAE1 In ObjHTML.getElementsByTagName("A")
                    If InStr(objAE1.outerHTML, "注文訂正/取消", vbTextCompare) > 0 Then
                        i_cnt = i_cnt + 1
                        ' Only the second matching anchor is clicked, and the counter is reset on
                        ' each pass so the same link is chosen every time.
                        If i_cnt = 2 Then
                            Call objAE1.click()
                            ret = IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000)
                            If ret = 1 Then
                                Call DebugPrint("OrderEntry R:020", "Log.txt")
                                Call DebugMsgBox("注文訂正/取消ボタン押下でタイムアウトが発生しました。", 16 + 262144, "")
                                OUT状態 = "失敗(注文訂正/取消ボタン押下でタイムアウト)"
                                OrderAllCancel = False
                                Exit Function
                            ElseIf ret = 2 Then
                                Call DebugMsgBox("注文訂正/取消ボタン押下でエラーが発生しました。", 16 + 262144, "")
                                OUT状態 = "失敗(注文訂正/取消ボタン押下エラー)"
                                OrderAllCancel = False
                                Exit Function
                            End If
                            Thread.Sleep(m_option_sleep)
                            ObjHTML = ObjIE_livestarPCN.Document
                            Exit For
                        End If
                    End If
                Next
                i_kesu = 0
                For Each objAE1 In ObjHTML.getElementsByTagName("A")
                    If InStr(LCase(Replace(objAE1.outerHTML, """", "")), "alt=取消", vbTextCompare) = 0 Then
                        Continue For
                    End If
                    i_kesu = 1
                    Call objAE1.click()
                    ret = IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000)
                    If ret = 1 Then
                        Call DebugPrint("OrderEntry R:020", "Log.txt")
                        Call DebugMsgBox("取消ボタン押下でタイムアウトが発生しました。", 16 + 262144, "")
                        OUT状態 = "失敗(取消ボタン押下でタイムアウト)"
                        OrderAllCancel = False
                        Exit Function
                    ElseIf ret = 2 Then
                        Call DebugMsgBox("取消ボタン押下でエラーが発生しました。", 16 + 262144, "")
                        OUT状態 = "失敗(取消ボタン押下エラー)"
                        OrderAllCancel = False
                        Exit Function
                    End If
                    Thread.Sleep(m_option_sleep)
                    ObjHTML = ObjIE_livestarPCN.Document
                    Exit For
                Next
                If i_kesu = 0 Then
                        Exit While
                End If
                For Each ObjInpE In ObjHTML.getElementsByTagName("INPUT")
                    If ObjInpE.name = "aa_pw" Then
                        ObjInpE.value = m_pin
                        Exit For
                    End If
                Next

                Call TagClick(ObjHTML, "取消する", objID, OUT状態)
                ObjHTML = ObjIE_livestarPCN.Document
                HtmlString = ObjHTML.body.innerHTML
                If InStr(HtmlString, "取消注文を承りました", vbTextCompare) <> 0 Then
                    Call DebugPrint("OrderAllCancel R:003", "Log.txt")
                Else
                    HtmlString = ObjHTML.body.innerHTML
                    If InStr(HtmlString, "取引暗証番号が正しくありません", vbTextCompare) <> 0 Then
                        Call DebugPrint("OrderAllCancel R:002", "Log.txt")
                        Call Excelを手前に設定()
                        OrderAllCancel = False
                        OUT状態 = "取引暗証番号が正しくないため注文全取消ができませんでした。"
                        Exit Function
                    Else
                        mess = "取消エラー"
                        On Error Resume Next
                        mess = ObjHTML.getElementById("error_display").innerText
                        On Error GoTo 0
                        OUT状態 = "失敗(" & mess & ")"
                    End If
                    Exit While
                End If
            End While
        End If
' A path that reaches here after a cancel failure leaves i_kesu at 1 and keeps its failure message;
' otherwise it reports success and clears OUT状態.
L0:
        OrderAllCancel = (i_kesu = 0)
        If i_kesu = 0 Then OUT状態 = ""
        On Error GoTo 0
        ' This closing message box appears on every path that reaches L0, whether the cancel
        ' succeeded or failed.
        Call DebugMsgBox("取り消し処理終了", 262144, "")
        Exit Function
L1:
        ' Any runtime error raised under On Error GoTo L1 lands here. PutErrorMessage receives the
        ' class and method names, last_message, the error text and OUT状態.
        Call PutErrorMessage(System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.Name, last_message, Err.Description, OUT状態)
        On Error GoTo 0
        OrderAllCancel = False
    End Function
    ''' <summary>
    ''' Returns the path of a temporary CSV holding the history text for aStart to aEnd, or an empty
    ''' string on any failure. After the session check, GetRirekiList fills meisai, PreMatching and
    ''' TradeMatching turn it into OutTbl, and Historylist renders the text. A non-empty
    ''' matchMessage from either matcher jumps to L1 with that stage's name.
    ''' </summary>
    Public Function GetTradeHistory(ByVal aStart As Integer, ByVal aEnd As Integer, ByVal aMode As Integer, ByRef OUT状態 As String) As String
        On Error GoTo L0
        Call DebugPrint([GetType].FullName, "Log.txt")
        timeout_flag = 0
        Call DebugPrint("TradeHistory   R:D001", "Log.txt")
        Dim strArray(7) As String
        GetTradeHistory = ""
        Dim ObjHTML As HTMLDocument
        On Error Resume Next
        ObjHTML = ObjIE_livestarPCN.Document
        ' Same browser probe as in OrderAllCancel, but without the home-page click; a browser on
        ' any other host is quit so that Login runs.
        If InStr(ObjHTML.url, "sbineotrade.jp", vbTextCompare) = 0 Then ObjIE_livestarPCN.Quit() : ObjIE_livestarPCN = Nothing
        On Error GoTo L0
        If ObjIE_livestarPCN Is Nothing Or IsDBNull(ObjIE_livestarPCN) Then
            If Not Login() Then
                If 重要事項_flag = 1 Then
                    OUT状態 = "失敗(要重要事項確認)"
                Else
                    If timeout_flag = 0 Then
                        ' On a login failure that was not a timeout, the current page is inspected
                        ' to tell an unread notice apart from a general login error.
                        ObjHTML = ObjIE_livestarPCN.Document
                        Call Excelを手前に設定()
                        If InStr(ObjHTML.body.innerText, "未閲覧の重要なお知らせおよび「未確認」の重要なお知らせがございます。", vbTextCompare) > 0 Then
                            OUT状態 = "失敗(未読の事前交付書面あり)"
                        Else
                            Call DebugMsgBox("エラーが発生しました。接続リセットをお試しください", 16 + 262144, "")
                            OUT状態 = "失敗(ログインエラー)"
                        End If
                    Else
                        OUT状態 = "失敗(IE TimeOut)"
                    End If
                End If
                Call Logout()
                Exit Function
            End If
        End If
        Call DebugPrint("TradeHistory   R:D002", "Log.txt")
        ' GetRirekiList reports trouble only through OUT状態, so that text is searched for 失敗 to
        ' stop before matching.
        Call GetRirekiList(meisai, aMode, OUT状態)
        If InStr(OUT状態, "失敗") > 0 Then
            GetTradeHistory = ""
            Exit Function
        End If
        Call DebugPrint("TradeHistory   R:D003", "Log.txt")
        Dim matchMessage As String = ""
        Dim matchTrace As String
        matchTrace = ""
        Call DebugPrint("GetTradeHistory R:004", "Log.txt")
        Call PreMatching(meisai, matchMessage)
        If matchMessage <> "" Then
            matchTrace = "PreMatching"
            GoTo L1
        End If
        Call DebugPrint("GetTradeHistory R:005", "Log.txt")
        Call TradeMatching(meisai, OutTbl, aStart, aEnd, matchMessage)
        If matchMessage <> "" Then
            matchTrace = "TradeMatching"
            GoTo L1
        End If
        Call DebugPrint("GetTradeHistory R:006", "Log.txt")
        GetTradeHistory = Historylist(OutTbl, aStart, aEnd)
        Call DebugPrint("GetTradeHistory R:007", "Log.txt")
        '仮ファイル作成
        Dim strOutFile1 As String
        Dim sw1 As System.IO.StreamWriter
        ' GetTempFileName creates a zero-byte .tmp file, which is removed once its name is taken.
        ' The CSV is written under the same name with a .csv extension.
        Dim strTmpFile1 As String = System.IO.Path.GetTempFileName
        strOutFile1 = strTmpFile1.Replace(".tmp", ".csv")
        File.Delete(strTmpFile1)
        ' StreamWriter opened on a path writes UTF-8 without a byte-order mark and replaces any
        ' existing file.
        sw1 = New StreamWriter(strOutFile1)
        sw1.Write(GetTradeHistory)
        sw1.Close()
        ' The caller receives the file path, not the history text itself.
        GetTradeHistory = strOutFile1
        On Error GoTo 0
        Exit Function
L0:
        Call PutErrorMessage(System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.Name, last_message, Err.Description, OUT状態)
        On Error GoTo 0
        GetTradeHistory = ""
        Exit Function
' L1 records the failing stage name in place of the method name, and the matcher's message in
' place of Err.Description.
L1:
        GetTradeHistory = ""
        Call PutErrorMessage(System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.FullName, matchTrace, last_message, matchMessage, OUT状態)
        On Error GoTo 0
        Exit Function
    End Function
    ''' <summary>
    ''' Opens the trade history page, sets the search form, runs the search and fills meisai through
    ''' GetmeisaiList, then sorts the rows with meisaisort. Failures set OUT状態 and return early,
    ''' leaving meisai as the earlier calls left it.
    ''' </summary>
    Public Sub GetRirekiList(ByRef meisai(,) As String, ByVal aMode As Integer, ByRef OUT状態 As String)
        On Error GoTo L0
        Call DebugPrint([GetType].FullName, "Log.txt")
        Dim objHT As HTMLDocument
        objHT = ObjIE_livestarPCN.Document
        Call DebugPrint("GetRirekiList   R:D001", "Log.txt")
        Dim objAE1 As HTMLAnchorElement
        Dim objSE As HTMLSelectElement
        Dim HtmlString As String
        ' Only a 取引履歴 anchor with an onclick handler is clicked, and the first one found is used.
        For Each objAE1 In objHT.getElementsByTagName("a")
            If InStr(objAE1.innerHTML, "取引履歴") > 0 Then
                HtmlString = objAE1.onclick.ToString
                If 0 < HtmlString.Length Then
                    objAE1.click()
                    Exit For
                End If
            End If
        Next
        ' Waits for the page announcing that trade history can be queried, with different limits
        ' from the other waits.
        If IE_CompleteL(ObjIE_livestarPCN, "取引履歴が照会できます", 10, 10) = 1 Then
            OUT状態 = "失敗(IE TimeOut)"
            Exit Sub
        End If
        Thread.Sleep(m_option_sleep)
        objHT = ObjIE_livestarPCN.Document
        Dim cnt_th As Integer
        Dim Yyyy As String

        ' Each SELECT is matched by name: the year gets the first listed option, th_stmm and
        ' th_stdd get 01, and th_cmtp maps aMode 0, 1 and 2 to B, C and D. Any other aMode leaves
        ' th_cmtp at the page default.
        For Each objSE In objHT.getElementsByTagName("SELECT")
            If objSE.name = "th_styy" Then
                ' Quotes are removed so the option markup reads as <option value=...>. cutoff is
                ' then given that head, the tail ">" and the count 1, and its result becomes the
                ' selected year.
                Yyyy = Replace(objSE.innerHTML, """", "")
                Dim head As String = "<option value="
                Dim tail As String = ">"
                Dim getcount As Integer = 1
                Dim startPoint As Integer = 0
                Dim endPoint As Integer = 0
                Yyyy = cutoff(Yyyy, head, tail, getcount, startPoint, endPoint)
                objSE.value = Yyyy
            End If

            If objSE.name = "th_stmm" Then
                objSE.value = "01"
            End If
            If objSE.name = "th_stdd" Then
                objSE.value = "01"
            End If

            If objSE.name = "th_cmtp" Then
                If aMode = 0 Then
                    objSE.value = "B"
                ElseIf aMode = 1 Then
                    objSE.value = "C"
                ElseIf aMode = 2 Then
                    objSE.value = "D"
                End If
            End If
        Next

        ' The search is triggered by the first anchor whose markup contains 検索.
        For Each objAE1 In objHT.getElementsByTagName("a")
            If InStr(objAE1.innerHTML, "検索") > 0 Then
                objAE1.click()
                Exit For
            End If
        Next
        If IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000) = 1 Then
            OUT状態 = "失敗(IE TimeOut)"
            Exit Sub
        End If
        Thread.Sleep(m_option_sleep)
        ' cnt_th starts at 0 and is handed to GetmeisaiList and then, with meisai, to meisaisort.
        cnt_th = 0
        Call DebugPrint("GetRirekiList   R:D002", "Log.txt")
        Call GetmeisaiList(meisai, cnt_th, aMode, OUT状態)
        If InStr(OUT状態, "失敗") > 0 Then
            Exit Sub
        End If
        Call DebugPrint("GetRirekiList   R:D003", "Log.txt")
        Call meisaisort(meisai, cnt_th)
        On Error GoTo 0
        Exit Sub
L0:
        Call PutErrorMessage(System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.Name, last_message, Err.Description, OUT状態)
        On Error GoTo 0
        Exit Sub
    End Sub

End Class
