' Drives a shared Internet Explorer session through a broker's web pages to submit, list and
' cancel IPO demand declarations. Each of the three functions accepts only the category "IPO" and
' rebuilds the login when the shared browser object is missing. Each then reopens the cached top
' frame address (urlf), clicks the stock-trading link, and opens the IPO list page using the
' session part cut from the current URL. Each then locates the table holding the
' declaration-acceptance header cell and walks its rows past the first two. Results come back as a
' return value plus a message in the ByRef aErr; Option Compare Text makes the string equality
' tests here, including the category check, case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On
Imports SHDocVw
Imports MSHTML
Partial Public Class ClassMatsuiPC
    Inherits ClassBase
    '-------------------------------------------------------------------------------
    '   松井証券　PC版
    '-------------------------------------------------------------------------------

    '-------------------------------------------------------------------------------
    '   定数定義
    '-------------------------------------------------------------------------------

    '-------------------------------------------------------------------------------
    '   変数定義
    '-------------------------------------------------------------------------------
    Public Function OrderIPOPO(ByVal a区分 As String,
                               ByRef aCode As String,
                               ByVal a株数 As Integer,
                               ByVal avalue As Double,
                               ByVal aIPOPoint As Integer,
                               ByRef aErr As String) As String
        On Error GoTo err
        ' timeout_flag is cleared on entry, so a nonzero value seen after Login can only have been
        ' set during this call.
        timeout_flag = 0
        OrderIPOPO = ""
        aErr = ""
        ' Any other category returns an empty string with a category error and touches no browser
        ' state.
        If a区分 <> "IPO" Then
            aErr = "区分コードエラー"
            Exit Function
        End If
        Call DebugPrint("OrderIPOPO R:000", "Log.txt")
        Dim doc As HTMLDocument

        ' Errors are suppressed while probing the existing browser, so an unreadable document does
        ' not reach err. If the loaded page's address lacks the site marker, the browser object is
        ' dropped, which forces the fresh login below.
        On Error Resume Next
        doc = ObjIE_matsuiPC.Document
        If InStr(LCase(doc.url), "matsui", vbTextCompare) = 0 Then
            ObjIE_matsuiPC = Nothing
            Call DebugPrint("OrderIPOPO R:001", "Log.txt")
        End If
        On Error GoTo 0
        ' The normal handler is restored for everything after the probe.
        On Error GoTo err
        ' A missing browser object means no live session. Logout then Login rebuilds it. A failed
        ' Login is reported as a timeout when timeout_flag was raised, and otherwise as a login
        ' error after a message box.
        If ObjIE_matsuiPC Is Nothing Or IsDBNull(ObjIE_matsuiPC) = True Then
            Call Logout()
            If Login() = False Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    Call DebugMsgBox("エラーが発生しました。接続リセットをお試しください", CType(262160, MsgBoxStyle), "")
                    OrderIPOPO = ""
                    aErr = "失敗(ログインエラー)"
                    Exit Function
                Else
                    OrderIPOPO = ""
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If
        End If

        doc = ObjIE_matsuiPC.Document
        ' urlf is a shared field, filled once from the first frame's src while still empty. All
        ' three functions and later calls then reuse it.
        If urlf = "" Then urlf = doc.getElementsByTagName("frame").item(0).src
        Call DebugPrint("OrderIPOPO R:001", "Log.txt")

        ' The browser stays hidden during the navigation steps and is shown again once the IPO
        ' list has loaded.
        ObjIE_matsuiPC.Visible = False

        ObjIE_matsuiPC.Navigate(urlf)
        ' A nonzero result from IE_CompleteM is treated as a timeout and ends the call with aErr
        ' set; the browser is left as it is.
        If IE_CompleteM(ObjIE_matsuiPC, 確認文2, 10, 10000) <> 0 Then
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        Call DebugPrint("OrderIPOPO R:002", "Log.txt")
        doc = ObjIE_matsuiPC.Document
        Dim ohtml As HTMLAnchorElement
        ' Only the first anchor whose text contains the stock-trading label is clicked. If none
        ' matches, the code still waits and carries on from the current page.
        For Each ohtml In doc.getElementsByTagName("A")
            If InStr(ohtml.innerText, "株式取引", vbTextCompare) > 0 Then
                ohtml.Click()
                Exit For
            End If
        Next
        If IE_CompleteM(ObjIE_matsuiPC, 確認文2, 10, 10000) <> 0 Then
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        Call DebugPrint("OrderIPOPO R:003", "Log.txt")
        ' The session part is cut from the current address around ".jsp" and appended to the IPO
        ' list servlet path, so the list opens in the same session.
        session_ID = cutoff(doc.url, ".jsp", "", 1, 0, 0)
        ipo_url = "https://www.deal.matsui.co.jp/servlet/ITS/stock/IpoDescList" & session_ID
        ObjIE_matsuiPC.Navigate(ipo_url)
        ' The result of this wait is not checked, so the table search below runs on whatever page
        ' is loaded.
        IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000)
        System.Threading.Thread.Sleep(m_option_sleep)

        ObjIE_matsuiPC.Visible = True

        Dim oTable As HTMLTable
        Dim otds As HTMLTableCell
        ' The table is found through its header cell, whose text with line breaks removed must
        ' equal the acceptance label exactly. Three parent steps lead from that cell through the
        ' row and row group to the table. If no cell matches, oTable stays Nothing and the next
        ' access raises, ending in err.
        For Each otds In doc.getElementsByTagName("td")
            If Replace(otds.innerText, vbCrLf, "") = "申告受付" Then
                oTable = otds.parentElement.parentElement.parentElement
                Exit For
            End If
        Next
        Call DebugPrint("OrderIPOPO R:004", "Log.txt")
        ' An explicit no-listings notice in the table is reported with the same message as a table
        ' with no data rows.
        If InStr(oTable.innerText, "現在取扱っている新規公開銘柄はありません。", vbTextCompare) > 0 Then
            aErr = "失敗(取扱中のＩＰＯ銘柄がありません)"
            Exit Function
        End If

        ' flag2, flag3 and flag4 record how far the row search got: any data row seen, a row for
        ' the requested code, and that row offering a declare link. They are checked in that order
        ' after the loop, so aErr names the first step that failed.
        Dim priceText As String
        priceText = ""
        Dim count As Integer
        Dim flag2 As Integer
        Dim flag3 As Integer
        Dim flag4 As Integer
        count = 0
        flag2 = 0
        flag3 = 0
        flag4 = 0

        Dim otr As HTMLTableRow

        Dim t3 As String
        Dim idx As Integer

        For Each otr In oTable.getElementsByTagName("tr")

            count = count + 1
            ' The first two rows are headers and are skipped.
            If count > 2 Then
                flag2 = 1
                otds = otr.getElementsByTagName("td").item(1)

                ' The code is matched as text following a closing bracket in the second cell, so
                ' "]1234" matches aCode "1234". The test is a substring search, so a longer code
                ' starting with the same digits also matches.
                If (InStr(otds.innerText, "]" & aCode, vbTextCompare) > 0) Then
                    flag3 = 1

                    otds = otr.getElementsByTagName("td").item(2)
                    ' priceText is the part cutoff takes from the third cell around the range sign
                    ' "～", with commas removed, so "1,200" becomes "1200". It is used as the bid
                    ' price when avalue is 0.
                    t3 = cutoff(otds.innerText, "～", "", 1, 0, 0)

                    priceText = Replace(t3, ",", "", vbTextCompare)
                    ' The row qualifies only when its text, with line breaks removed, begins with
                    ' the four-character declare label. The first anchor in that row is then
                    ' clicked and the search stops.
                    If Left(Replace(otr.innerText, vbCrLf, ""), 4) = "申告する" Then
                        flag4 = 1

                        Dim declareLink As HTMLAnchorElement

                        '若干 マトリックスが異なっているので フラグを設定する
                        declareLink = otr.getElementsByTagName("a").item(0)
                        declareLink.Click()
                        IE_Complete(ObjIE_matsuiPC, 0, 0)
                        Exit For
                    End If
                End If
            End If
        Next
        Call DebugPrint("OrderIPOPO R:005", "Log.txt")
        If flag2 = 0 Then
            aErr = "失敗(取扱中のＩＰＯ銘柄がありません)"
            Exit Function
        End If
        If flag3 = 0 Then
            aErr = "失敗(銘柄コードが見つかりません)"
            Exit Function
        End If
        If flag4 = 0 Then
            aErr = "失敗(指定銘柄の需要申告を受け付けていません)"
            Exit Function
        End If
        Dim okx As HTMLInputElement

        Call DebugPrint("OrderIPOPO R:006", "Log.txt")
        ' Fields are filled in document order. The loop stops at orderNominal, so orderPrc is set
        ' only if it appears before the quantity field. A zero avalue means the list price is
        ' used; any other value is converted to text through late binding and stripped of commas.
        For Each okx In doc.getElementsByTagName("input")
            If okx.name = "orderPrc" Then
                If avalue = 0 Then
                    okx.value = priceText
                Else
                    okx.value = avalue
                End If
                okx.value = Replace(okx.value, ",", "")
            End If
            If okx.name = "orderNominal" Then
                okx.value = a株数
                Exit For
            End If
        Next
        ' Both branches of the wait leave the loop, so the confirm button is clicked once and the
        ' wait result does not change what follows. The page-text checks below decide the outcome.
        For Each okx In doc.getElementsByTagName("input")
            If okx.name = "kakuBotton" Then
                okx.Click()
                If IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000) = 0 Then
                    Exit For
                Else
                    Exit For
                End If
            End If

        Next
        Call DebugPrint("OrderIPOPO R:007", "Log.txt")
        ' The resulting page is classified by searching its body text. A quantity error is checked
        ' first, then a limit-price error, split into out-of-range, bad tick size and a generic
        ' fallback. Finally the confirmation heading must be present, and its absence counts as
        ' failure.
        idx = InStr(doc.body.innerText, "数量エラー", vbTextCompare)
        If idx > 0 Then
            aErr = "失敗(申告数量が申込株数単位になっていません)"
            Exit Function
        End If
        idx = InStr(doc.body.innerText, "指値エラー", vbTextCompare)
        If idx > 0 Then
            If InStr(doc.body.innerText, "仮条件の範囲内でご注文ください", vbTextCompare) > 0 Then
                aErr = "価格が仮条件の範囲外です。)"
                Exit Function
            End If

            If InStr(doc.body.innerText, "正しい呼び値で注文してください", vbTextCompare) > 0 Then
                aErr = "失敗(価格は刻み値の倍数で入力して下さい。)"
                Exit Function
            End If
            aErr = "失敗(指定できない発注額です。)"
            Exit Function

        End If
        idx = InStr(doc.body.innerText, "需要申告確認", vbTextCompare)
        If idx = 0 Then
            aErr = "失敗(申込内容を確認ください)"
            Exit Function
        End If
        Call DebugPrint("OrderIPOPO R:008", "Log.txt")

        ' In test mode the function stops at the confirmation page and still returns the success
        ' string, so nothing is submitted.
        If Not m_option_Testmode Then
            Dim ohtmlx As HTMLInputElement

            Call DebugPrint("OrderIPOPO R:009", "Log.txt")
            ' The stored PIN is written into the pinNo field before the submit input, found by its
            ' alt text, is clicked.
            ohtmlx = doc.getElementById("pinNo")
            ohtmlx.value = g_matsui_pincode

            For Each ohtmlx In doc.getElementsByTagName("input")
                If ohtmlx.alt = "申告する" Then
                    ohtmlx.Click()
                    If IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000) = 0 Then
                        Exit For
                    Else
                        Exit For
                    End If
                End If
            Next
            Call DebugPrint("OrderIPOPO R:010", "Log.txt")

            ' Only the acceptance message on the final page counts as success; otherwise aErr asks
            ' the caller to check the order.
            idx = InStr(doc.body.innerText, "需要申告を受付けました", vbTextCompare)
            If idx = 0 Then
                aErr = "失敗(申込内容を確認ください)"
                Exit Function
            End If
            Call DebugPrint("OrderIPOPO R:011", "Log.txt")
        End If
        OrderIPOPO = "成功"
        Exit Function
' On an unexpected error the result is an empty string and the details go to PutErrorMessage. The
' error state is then cleared, and errors from Quit are ignored. The browser is set to Nothing, so
' the next call of any function logs in again.
err:
        OrderIPOPO = ""
        Call PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName,
                             System.Reflection.MethodBase.GetCurrentMethod.Name,
                             last_message,
                             Err.Description,
                             aErr)
        On Error GoTo 0
        On Error GoTo -1
        On Error Resume Next
        ObjIE_matsuiPC.Quit()
        On Error GoTo 0
        ObjIE_matsuiPC = Nothing
    End Function
    ''' <summary>
    ''' Returns one line per listed IPO whose value cell is not a dash, formatted as name, comma,
    ''' value and CRLF. An empty result can mean no listings, a validation failure, or an error.
    ''' </summary>
    Public Function GetIPOPOSubscribeStatus(ByVal a区分 As String,
                                    ByRef aErr As String) As String
        On Error GoTo err

        GetIPOPOSubscribeStatus = ""

        timeout_flag = 0
        aErr = ""
        If a区分 <> "IPO" Then
            aErr = "区分コードエラー"
            Exit Function
        End If
        Call DebugPrint("GetIPOPOSubscribeStatus R:000", "Log.txt")
        ' The shared browser is passed to CheckObjIE and then goes through the same
        ' missing-browser login path as OrderIPOPO.
        Call CheckObjIE(ObjIE_matsuiPC)
        On Error GoTo err
        If ObjIE_matsuiPC Is Nothing Or IsDBNull(ObjIE_matsuiPC) = True Then
            Call Logout()
            If Login() = False Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    Call DebugMsgBox("エラーが発生しました。接続リセットをお試しください", CType(262160, MsgBoxStyle), "")
                    GetIPOPOSubscribeStatus = ""
                    aErr = "失敗(ログインエラー)"
                    Exit Function
                Else
                    GetIPOPOSubscribeStatus = ""
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If
        End If
        Call DebugPrint("GetIPOPOSubscribeStatus R:001", "Log.txt")
        Dim doc As HTMLDocument

        doc = ObjIE_matsuiPC.Document
        If urlf = "" Then urlf = doc.getElementsByTagName("frame").item(0).src
        Call DebugPrint("GetIPOPOSubscribeStatus R:002", "Log.txt")

        ObjIE_matsuiPC.Visible = False

        ObjIE_matsuiPC.Navigate(urlf)
        If IE_CompleteM(ObjIE_matsuiPC, 確認文2, 10, 10000) <> 0 Then
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        Call DebugPrint("GetIPOPOSubscribeStatus R:003", "Log.txt")
        doc = ObjIE_matsuiPC.Document
        Dim ohtml As HTMLAnchorElement
        For Each ohtml In doc.getElementsByTagName("A")
            If InStr(ohtml.innerText, "株式取引", vbTextCompare) > 0 Then
                ohtml.Click()
                Exit For
            End If
        Next
        ' The waits after the link click and after the list navigation are not checked here.
        IE_CompleteM(ObjIE_matsuiPC, 確認文2, 10, 10000)
        System.Threading.Thread.Sleep(m_option_sleep)

        Call DebugPrint("GetIPOPOSubscribeStatus R:004", "Log.txt")
        session_ID = cutoff(doc.url, ".jsp", "", 1, 0, 0)
        ipo_url = "https://www.deal.matsui.co.jp/servlet/ITS/stock/IpoDescList" & session_ID
        ObjIE_matsuiPC.Navigate(ipo_url)
        IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000)
        System.Threading.Thread.Sleep(m_option_sleep)

        ObjIE_matsuiPC.Visible = True

        Dim oTable As HTMLTable
        Dim otds As HTMLTableCell
        For Each otds In doc.getElementsByTagName("td")
            If Replace(otds.innerText, vbCrLf, "") = "申告受付" Then
                oTable = otds.parentElement.parentElement.parentElement
                Exit For
            End If
        Next
        Call DebugPrint("GetIPOPOSubscribeStatus R:005", "Log.txt")
        Dim meigaraName As String
        Dim meigaraNum As String
        Dim count As Integer
        meigaraName = ""
        meigaraNum = ""
        count = 0

        ' No listings returns an empty string with aErr left empty; the order function sets an
        ' error text in the same case.
        If InStr(oTable.innerText, "現在取扱っている新規公開銘柄はありません。", vbTextCompare) > 0 Then
            GetIPOPOSubscribeStatus = ""
            Exit Function
        End If
        Dim otr As HTMLTableRow

        ' Each IPO spans two rows after the two header rows. Odd counts (3, 5, …) carry the name,
        ' taken by cutoff from the second cell using "]" and the line break as delimiters. The
        ' following even row carries the value in its third cell. Rows 3 and 4 therefore yield one
        ' line, and a value of "－" drops that IPO.
        For Each otr In oTable.getElementsByTagName("tr")
            count = count + 1
            If count > 2 Then
                If count Mod 2 = 1 Then
                    otds = otr.getElementsByTagName("td").item(1)
                    meigaraName = cutoff(otds.innerText, "]", vbCrLf, 1, 0, 0)

                Else
                    otds = otr.getElementsByTagName("td").item(2)
                    meigaraNum = otds.innerText
                    If meigaraNum <> "－" Then
                        GetIPOPOSubscribeStatus = GetIPOPOSubscribeStatus & meigaraName & "," & meigaraNum & vbCrLf
                    End If

                End If
            End If
        Next
        Call DebugPrint("GetIPOPOSubscribeStatus R:007", "Log.txt")

        Exit Function

' This handler only logs; it leaves the browser open, unlike the order and cancel functions.
err:
        GetIPOPOSubscribeStatus = ""
        Call PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName,
                     System.Reflection.MethodBase.GetCurrentMethod.Name,
                     last_message,
                     Err.Description,
                     aErr)
        On Error GoTo 0
    End Function
    ''' <summary>
    ''' Cancels every pending declaration on the IPO list by following each cancel link in turn.
    ''' When there are none it returns False with "取消無" in aErr.
    ''' </summary>
    Public Function OrderAllCancelIPOPO(ByVal a区分 As String,
                                ByRef aErr As String) As Boolean
        '************************************************************
        '   取消し
        '************************************************************
        On Error GoTo err
        OrderAllCancelIPOPO = False
        timeout_flag = 0
        aErr = ""
        If a区分 <> "IPO" Then
            aErr = "区分コードエラー"
            Exit Function
        End If
        Call DebugPrint("OrderAllCancelIPOPO R:000", "Log.txt")
        Call CheckObjIE(ObjIE_matsuiPC)
        On Error GoTo err
        If ObjIE_matsuiPC Is Nothing Or IsDBNull(ObjIE_matsuiPC) = True Then
            Call Logout()
            If Login() = False Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    Call DebugMsgBox("エラーが発生しました。接続リセットをお試しください", CType(262160, MsgBoxStyle), "")
                    OrderAllCancelIPOPO = False
                    aErr = "失敗(ログインエラー)"
                    Exit Function
                Else
                    OrderAllCancelIPOPO = False
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If
        End If
        Dim doc As HTMLDocument

        Call DebugPrint("OrderAllCancelIPOPO R:001", "Log.txt")
        doc = ObjIE_matsuiPC.Document
        If urlf = "" Then urlf = doc.getElementsByTagName("frame").item(0).src
        Call DebugPrint("OrderAllCancelIPOPO R:001", "Log.txt")

        ObjIE_matsuiPC.Visible = False

        ObjIE_matsuiPC.Navigate(urlf)
        If IE_CompleteM(ObjIE_matsuiPC, 確認文2, 10, 10000) <> 0 Then
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        Call DebugPrint("OrderAllCancelIPOPO R:002", "Log.txt")
        doc = ObjIE_matsuiPC.Document
        Dim ohtml As HTMLAnchorElement
        For Each ohtml In doc.getElementsByTagName("A")
            If InStr(ohtml.innerText, "株式取引", vbTextCompare) > 0 Then
                ohtml.Click()
                Exit For
            End If
        Next
        If IE_CompleteM(ObjIE_matsuiPC, 確認文2, 10, 10000) <> 0 Then
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        System.Threading.Thread.Sleep(m_option_sleep)

        Call DebugPrint("OrderAllCancelIPOPO R:003", "Log.txt")
        session_ID = cutoff(doc.url, ".jsp", "", 1, 0, 0)
        ipo_url = "https://www.deal.matsui.co.jp/servlet/ITS/stock/IpoDescList" & session_ID
        ObjIE_matsuiPC.Navigate(ipo_url)
        IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000)
        System.Threading.Thread.Sleep(m_option_sleep)

        ObjIE_matsuiPC.Visible = True
        Dim x As String
        Dim i1 As Integer
        Dim cnt As Integer
        Dim canAry() As String
        Dim canCnt As Integer

        Dim oa As HTMLAnchorElement

        Call DebugPrint("OrderAllCancelIPOPO   R:D004", "Log.txt")
        ' canAry is used from index 1. Slot 0 stays empty and slots 1 to 100 hold link addresses,
        ' so a 101st cancel link raises an index error and goes to err.
        ReDim canAry(100)
        canCnt = 0
        ' Link addresses are collected first, so each cancellation can be reached by navigating
        ' directly to its saved href. Only links whose text equals the cancel label are taken.
        For Each oa In doc.getElementsByTagName("a")
            If oa.innerText = "取消する" Then
                canCnt = canCnt + 1
                canAry(canCnt) = oa.href
            End If
        Next

        Call DebugPrint("OrderAllCancelIPOPO  R:D005", "Log.txt")
        cnt = canCnt
        If cnt = 0 Then

            aErr = "取消無"
            Exit Function
        Else
            ' Each link opens a confirmation page where the PIN is entered and the first input
            ' whose alt text contains the cancel label is clicked. The result page is not
            ' inspected, so True only means every link was visited without a runtime error.
            For i1 = 1 To cnt

                x = canAry(i1)

                ObjIE_matsuiPC.Navigate(x)
                IE_Complete(ObjIE_matsuiPC, 0, 0)
                Dim ohtmlx As HTMLInputElement
                Dim okx As HTMLInputElement

                ohtmlx = doc.getElementById("pinNo")
                ohtmlx.value = g_matsui_pincode
                Call DebugPrint("OrderAllCancelIPOPO R:006", "Log.txt")
                For Each okx In doc.getElementsByTagName("input")
                    If InStr(okx.alt, "取消する", vbTextCompare) > 0 Then
                        okx.Click()
                        IE_Complete(ObjIE_matsuiPC, 0, 0)
                        Exit For
                    End If
                Next
            Next
        End If
        Call DebugPrint("OrderAllCancelIPOPO R:007", "Log.txt")
        OrderAllCancelIPOPO = True
        Exit Function

' As in OrderIPOPO, the browser is quit and cleared so the next call logs in again.
err:

        OrderAllCancelIPOPO = False
        Call PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName,
                             System.Reflection.MethodBase.GetCurrentMethod.Name,
                             last_message,
                             Err.Description,
                             aErr)
        On Error GoTo 0
        On Error GoTo -1
        On Error Resume Next
        ObjIE_matsuiPC.Quit()
        On Error GoTo 0
        ObjIE_matsuiPC = Nothing


    End Function

End Class
