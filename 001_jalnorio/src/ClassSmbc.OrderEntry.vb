' Places one stock order by driving the Internet Explorer window held in objIE_smbc through the
' broker's web order pages, and reports the outcome as an integer plus a status text in out状態. It
' first checks the existing browser and discards it if the page looks stale, then logs in again if
' no browser is left. It returns to the top page, opens the spot or margin order screen, can clamp
' prices to the limit range read from the page, fills the fields and submits to the confirmation
' page. Unless test mode is on, it then presses the final order button and checks for the
' completion heading. Shared state includes objIE_smbc, ErrCD, errsw, inisw, ret, mess, top_url,
' 確認文 and the m_option_ settings. Option Compare Text makes the = and Select Case string
' comparisons here case-insensitive, so a market code "T" matches "t".
Option Compare Text
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.VisualBasic.Constants
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports MSHTML
Imports SHDocVw
Imports System.Text.RegularExpressions
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class ClassSmbc
    Inherits ClassBase


#Region "発注"


    ''' <summary>
    ''' Return codes: 1 success (or test success), 0 order refused or not supported, -1 bad input or
    ''' instrument, -2 login, page or runtime failure. The sign of aNum picks the direction: 0 or
    ''' more is a buy and a negative value is a sell, and only its absolute value is sent as the
    ''' quantity. aValue is the limit price or the stop trigger price. a逆指値発動後指値 is the limit used
    ''' after a stop triggers, and 0 there means market. The ByVal parameters are rewritten freely
    ''' during normalisation and clamping.
    ''' </summary>
    Public Function OrderEntry(ByVal aCode As String, ByVal aMarket As String, ByVal aNum As Integer, ByVal a執行 As String, ByVal aValue As Double, ByVal a取引区分 As String, ByVal a逆指値発動後指値 As Double, ByVal a注文期限 As String, ByVal a口座 As String, ByRef out状態 As String) As Integer 'OrderEntry R:
        ' A runtime error outside the Resume Next sections jumps to error_handler, which returns
        ' -2.
        On Error GoTo error_handler
        DebugPrint(Me.GetType.FullName, "Log.txt")
        ' ErrCD is cleared first so that a code left over from an earlier call is not read as this
        ' call's login failure at the ErrCD checks below.
        ErrCD = 0

        ' The R:nnn tags mark progress points in Log.txt, each with intrvl() appended, so a trace
        ' shows how far an order got.
        DebugPrint("OrderEntry R:000 " & intrvl(), "Log.txt")
        OrderEntry = 0

        Dim cmdName As String
        Dim sijo As String
        Dim i As Integer

        Dim htmlObj As MSHTML.HTMLDocument
        ' The browser check runs under Resume Next, so a missing or dead browser object does not
        ' reach error_handler. What matters from this block is whether objIE_smbc ends up cleared.
        On Error Resume Next
        htmlObj = objIE_smbc.Document
        ' If the loaded page URL lacks the expected site text, the window is closed and objIE_smbc
        ' is set to Nothing, which sends control into the login path below.
        If InStr(htmlObj.url, "smbc", CompareMethod.Text) = 0 Then
            DebugPrint("OrderEntry R:000-1 " & intrvl(), "Log.txt")
            objIE_smbc.Quit()
            objIE_smbc = Nothing
        Else
            DebugPrint("OrderEntry R:000-2 " & intrvl(), "Log.txt")
            ' SendKeys types into whichever window has focus, so the browser is brought to the
            ' foreground first.
            Call SetForegroundWindow(objIE_smbc.HWND)
            ' i runs from 1 until it passes 10, so ENTER is sent ten times, with DoEvents pumping
            ' messages after each press.
            i = 1
            Do
                System.Windows.Forms.SendKeys.SendWait("{ENTER}")
                System.Windows.Forms.Application.DoEvents()
                i = i + 1
            Loop Until i > 10
            ' The code clicks the anchor whose alt text is トップ to go back to the top page. If
            ' anchorButtonClick sets errsw to 1, the browser is discarded.
            Call anchorButtonClick(htmlObj, "alt", "トップ", errsw)
            If errsw = 1 Then
                DebugPrint("OrderEntry R:000-3 " & intrvl(), "Log.txt")
                objIE_smbc.Quit()
                objIE_smbc = Nothing
            Else
                ' A truthy result while waiting for the お客様へのお知らせ page also discards the browser.
                ' The 10, 10000 arguments are the same ones passed to every wait in this method.
                If IE_CompleteM(objIE_smbc, "お客様へのお知らせ", 10, 10000) Then
                    DebugPrint("OrderEntry R:000-4 " & intrvl(), "Log.txt")
                    objIE_smbc.Quit()
                    objIE_smbc = Nothing
                Else
                End If
            End If
        End If
        ' GoTo 0 ends the Resume Next mode, and the next line re-arms error_handler for the rest
        ' of the method.
        On Error GoTo 0
        On Error GoTo error_handler

        DebugPrint("OrderEntry R:001 " & intrvl(), "Log.txt")

        ' This branch runs when no browser existed or when the check above discarded it. Logout
        ' followed by Login rebuilds the session. VB's Or evaluates both operands here.
        If objIE_smbc Is Nothing Or IsDBNull(objIE_smbc) = True Then
            DebugPrint("OrderEntry R:001-1 " & intrvl(), "Log.txt")

            Logout()
            If Login() = False Then
                ' The ErrCD value left by Login picks the status text. Any other ErrCD leaves
                ' out状態 unchanged, but the call still returns -2.
                If ErrCD = 1 Then
                    out状態 = "ログイン失敗(IE TimeOut)"
                ElseIf ErrCD = 2 Then
                    out状態 = "ログイン失敗(画面表示エラー)"
                ElseIf ErrCD = 3 Then
                    out状態 = "ログイン失敗(ID/PW不正)"
                ElseIf ErrCD = 9 Then
                    out状態 = "ログイン失敗(システムエラー)"
                End If
                OrderEntry = -2
                GoTo exit_transaction
            End If
        End If

        ' The document is re-read after the possible re-login so that htmlObj refers to the
        ' current browser's page.
        htmlObj = objIE_smbc.Document

        errsw = 0
        ' inisw works as a one-shot flag. The connection check runs when it is 1 and clears it
        ' only on success, so after a failure the next call checks again.
        If inisw = 1 Then
            DebugPrint("OrderEntry R:002 " & intrvl(), "Log.txt")
            Call smbc接続チェック(errsw)
            If errsw = 1 Then
                DebugPrint("OrderEntry R:002-1 " & intrvl(), "Log.txt")
                OrderEntry = -2
                Call Excelを手前に設定()
                Call DebugMsgBox("エラーが発生しました。接続リセットをお試しください", CType(MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground Or &H40000, MsgBoxStyle), "")
                GoTo exit_transaction
            End If
            inisw = 0
        End If


        ' The flag 4 passed to Navigate is navNoReadFromCache, so the top page is fetched fresh.
        ' IE_CompleteL then waits for 確認文, where ret 1 means a timeout and ret 2 means a display
        ' failure. Both failures use Exit Function, which skips the final sleep at
        ' exit_transaction.
        If htmlObj.url <> top_url Then
            DebugPrint("OrderEntry R:003 " & intrvl(), "Log.txt")
            objIE_smbc.Navigate(top_url, 4)

            ret = IE_CompleteL(objIE_smbc, 確認文, 10, 10000)

            If ret = 1 Then
                DebugPrint("OrderEntry R:003-1 " & intrvl(), "Log.txt")
                Call DebugMsgBox("取引画面表示でタイムアウトが発生しました。", CType(MsgBoxStyle.Critical Or &H40000, MsgBoxStyle), "")
                OrderEntry = -2
                out状態 = "失敗(取引画面表示でタイムアウト発生)"
                Exit Function
            ElseIf ret = 2 Then
                DebugPrint("OrderEntry R:003-2 " & intrvl(), "Log.txt")
                Call DebugMsgBox("取引画面表示処理に失敗しました｡", CType(MsgBoxStyle.Critical Or &H40000, MsgBoxStyle), "")
                OrderEntry = -2
                out状態 = "失敗(取引画面表示)"
                Exit Function
            End If
            ' Pauses m_option_sleep milliseconds after the page loads. The same pause follows
            ' every later page transition.
            Thread.Sleep(m_option_sleep)
        End If

        ' This interim status is what PutErrorMessage receives if a runtime error occurs before a
        ' final status is set.
        out状態 = "処理中"

        DebugPrint("OrderEntry R:004 " & intrvl(), "Log.txt")
        ' The converted code selects the page's market value. For example, "" gives Y, t or q
        ' gives 1, n gives 3, f gives 4 and s gives 5. Any other code returns -1 before any field
        ' is touched.
        aMarket = ConvMarketCode(aMarket)
        If aMarket = "" Then
            sijo = "Y"
        ElseIf aMarket = "t" Or aMarket = "q" Then
            sijo = "1"
        ElseIf aMarket = "n" Then
            sijo = "3"
        ElseIf aMarket = "f" Then
            sijo = "4"
        ElseIf aMarket = "s" Then
            sijo = "5"
        Else
            OrderEntry = -1
            out状態 = "失敗(市場指定エラー)"
            GoTo exit_transaction
        End If

        ' Both conversions turn the caller's wording into the names compared below: 現物, 制度, 逆指 and
        ' the execution names in the Select Case.
        a取引区分 = Conv取引区分(a取引区分)
        a執行 = Conv執行条件(a執行, True)
        If IsDBNull(aValue) Or IsNothing(aValue) Then
            aValue = 0
        End If

        DebugPrint("OrderEntry R:004-0 " & intrvl(), "Log.txt")
        Dim Btn As MSHTML.HTMLAnchorElement
        ' Spot orders use the 買い注文 link. Margin orders use 新規買付 when aNum >= 0 and 新規売付 when aNum
        ' < 0. For example, aNum = -200 opens a new margin sell. If no link matches, nothing is
        ' clicked and the wait below decides the outcome.
        If a取引区分 = "現物" Then
            For Each Btn In htmlObj.getElementsByTagName("a")
                If Btn.innerText = "買い注文" Then
                    DebugPrint("OrderEntry R:004-1 " & intrvl(), "Log.txt")
                    Btn.click()
                    Exit For
                End If
            Next
        Else
            If aNum >= 0 Then
                For Each Btn In htmlObj.getElementsByTagName("a")
                    If Btn.innerText = "新規買付" Then
                        DebugPrint("OrderEntry R:004-2 " & intrvl(), "Log.txt")
                        Btn.click()
                        Exit For
                    End If
                Next
            Else
                For Each Btn In htmlObj.getElementsByTagName("a")
                    If Btn.innerText = "新規売付" Then
                        DebugPrint("OrderEntry R:004-3 " & intrvl(), "Log.txt")
                        Btn.click()
                        Exit For
                    End If
                Next
            End If
        End If

        ' Here and at every later wait, IE_CompleteM returning 1 is treated as a failed page load
        ' and ends the call with -2.
        If IE_CompleteM(objIE_smbc, 確認文, 10, 10000) = 1 Then
            DebugPrint("OrderEntry R:004-4 " & intrvl(), "Log.txt")
            OrderEntry = -2
            out状態 = "失敗(注文画面表示エラー)"
            Exit Function
        Else
        End If

        Thread.Sleep(m_option_sleep)

        Dim hd As MSHTML.HTMLHeadElement
        ' Proceeds only if the first h1 contains 注文入力. Otherwise the message shown is the text of
        ' the last td with class err01_bg01, or the generic text if there is none.
        hd = htmlObj.getElementsByTagName("h1").item(0)
        If InStr(hd.innerText, "注文入力", CompareMethod.Text) = 0 Then
            DebugPrint("OrderEntry R:004-5 " & intrvl(), "Log.txt")
            mess = "注文画面に進めません。画面の表示内容を確認してください。"
            For Each td In htmlObj.getElementsByTagName("td")
                If td.classname = "err01_bg01" Then
                    mess = td.innertext
                End If
            Next

            Call DebugMsgBox(mess, CType(MsgBoxStyle.Critical Or &H40000, MsgBoxStyle), "")
            OrderEntry = -2
            out状態 = "失敗(注文不可)"
            Exit Function
        End If

        DebugPrint("OrderEntry R:005 " & intrvl(), "Log.txt")

        ' 逆指 opens the stop-order tab and every other execution type opens the normal-order tab.
        ' If neither link is found, the current form is used as is.
        If a執行 = "逆指" Then
            For Each Btn In htmlObj.getElementsByTagName("a")
                If Btn.innerText = "逆指値注文" Then
                    DebugPrint("OrderEntry R:005-1 " & intrvl(), "Log.txt")
                    Btn.click()
                    IE_CompleteM(objIE_smbc, 確認文, 10, 10000)
                    If IE_CompleteM(objIE_smbc, 確認文, 10, 10000) = 1 Then
                        DebugPrint("OrderEntry R:005-2 " & intrvl(), "Log.txt")
                        OrderEntry = -2
                        out状態 = "失敗(逆指画面表示エラー)"
                        Exit Function
                    End If
                    Thread.Sleep(m_option_sleep)
                    Exit For
                End If
            Next
        Else
            For Each Btn In htmlObj.getElementsByTagName("a")
                If Btn.innerText = "通常注文" Then
                    Btn.click()
                    DebugPrint("OrderEntry R:005-3 " & intrvl(), "Log.txt")
                    IE_CompleteM(objIE_smbc, 確認文, 10, 10000)
                    If IE_CompleteM(objIE_smbc, 確認文, 10, 10000) = 1 Then
                        DebugPrint("OrderEntry R:005-4 " & intrvl(), "Log.txt")
                        OrderEntry = -2
                        out状態 = "失敗(通常注文画面表示エラー)"
                        Exit Function
                    End If
                    Thread.Sleep(m_option_sleep)
                    Exit For
                End If
            Next
        End If

        DebugPrint("OrderEntry R:006 " & intrvl(), "Log.txt")

        Dim inputnode As MSHTML.HTMLInputElement
        Dim lowerLimit As Double
        Dim upperLimit As Double
        Dim pos As Integer
        Dim rangeHtml As String
        Dim rx As Regex
        Dim matches As MatchCollection
        Dim hit As Match
        Dim lowerText As String
        Dim upperText As String

        ' Price auto-adjust runs only when m_option_指値自動調整 is on and at least one price is
        ' non-zero. It submits the form with the code and kakaku = -1, then reads the limit range
        ' that appears after the 制限値幅 marker on the resulting page.
        If m_option_指値自動調整 And ((Not IsDBNull(aValue) And aValue <> 0) Or (Not IsDBNull(a逆指値発動後指値) And a逆指値発動後指値 <> 0)) Then
            DebugPrint("OrderEntry R:006-1 " & intrvl(), "Log.txt")
            For Each inputnode In htmlObj.getElementsByTagName("input")
                If inputnode.name = "meigCd" Then
                    inputnode.value = aCode
                    Exit For
                End If
            Next
            For Each inputnode In htmlObj.getElementsByTagName("input")
                If inputnode.name = "kakaku" Then
                    inputnode.value = "-1"
                    Exit For
                End If
            Next
            For Each inputnode In htmlObj.getElementsByTagName("input")
                If inputnode.name = "execUrl" Then
                    inputnode.click()
                    Exit For
                End If
            Next

            If IE_CompleteM(objIE_smbc, 確認文, 10, 10000) = 1 Then
                DebugPrint("OrderEntry R:006-2 " & intrvl(), "Log.txt")
                OrderEntry = -2
                out状態 = "失敗(注文処理エラー)"
                Exit Function
            End If
            Thread.Sleep(m_option_sleep)

            DebugPrint("OrderEntry R:006-3 " & intrvl(), "Log.txt")
            ' The defaults 0 and 999999999 stay in force when the marker or a bound is missing, so
            ' clamping on that side effectively never fires.
            lowerLimit = 0
            upperLimit = 999999999
            DebugPrint("OrderEntry R:006-4 " & intrvl(), "Log.txt")
            ' Searching starts at the marker so that txt_b01 spans earlier on the page are not
            ' matched.
            pos = InStr(htmlObj.body.innerHTML, "- 制限値幅 -<br>", CompareMethod.Text)
            If pos <> 0 Then
                rangeHtml = Mid(htmlObj.body.innerHTML, pos, htmlObj.body.innerHTML.Length - pos)
                DebugPrint("OrderEntry R:006-5 " & intrvl(), "Log.txt")
                ' Lowercase and uppercase tag spellings are both tried because innerHTML may
                ' report tags in either case. For example, <span class="txt_b01">1,050</span> 以上
                ' becomes 1050 once the comma and tags are removed, which gives lowerLimit = 1050.
                rx = New Regex("<span class=""txt_b01"">.*</span> 以上")
                matches = rx.Matches(rangeHtml)
                If matches.Count = 0 Then
                    rx = New Regex("<SPAN CLASS=""TXT_B01"">.*</SPAN> 以上")
                    matches = rx.Matches(rangeHtml)
                End If
                If matches.Count > 0 Then
                    hit = matches(0)
                    lowerText = hit.Value.Replace(",", "")
                    lowerText = lowerText.Replace("<span class=""txt_b01"">", "")
                    lowerText = lowerText.Replace("</span> 以上", "")
                    lowerText = lowerText.Replace("<SPAN CLASS=""TXT_B01"">", "")
                    lowerText = lowerText.Replace("</SPAN> 以上", "")
                    lowerLimit = Double.Parse(lowerText)
                End If
                DebugPrint("OrderEntry R:006-6 " & intrvl(), "Log.txt")
                rx = New Regex("以上　/　<span class=""txt_b01"">.*</span> 以下")
                matches = rx.Matches(rangeHtml)
                If matches.Count = 0 Then
                    rx = New Regex("以上　/　<SPAN CLASS=""TXT_B01"">.*</SPAN> 以下")
                    matches = rx.Matches(rangeHtml)
                End If
                DebugPrint("OrderEntry R:006-7 " & intrvl(), "Log.txt")
                If matches.Count > 0 Then
                    hit = matches(0)
                    upperText = hit.Value.Replace(",", "")
                    upperText = upperText.Replace("以上　/　<span class=""txt_b01"">", "")
                    upperText = upperText.Replace("</span> 以下", "")
                    upperText = upperText.Replace("以上　/　<SPAN CLASS=""TXT_B01"">", "")
                    upperText = upperText.Replace("</SPAN> 以下", "")
                    upperLimit = Double.Parse(upperText)
                End If
                DebugPrint("OrderEntry R:006-8 " & intrvl(), "Log.txt")
                ' aValue is clamped by direction and order type. Whenever a price lies on the side
                ' that cannot fill at the limit, it becomes 0 and a執行 becomes 成行, which turns the
                ' order into a market order.
                If Not IsDBNull(aValue) And aValue <> 0 Then
                    If aNum >= 0 Then
                        ' Buy stop, with a range of 1050–1250: a trigger of 1300 becomes 1250, and
                        ' a trigger of 1000 turns the order into market with aValue 0.
                        If a執行 = "逆指" Then
                            If Not IsDBNull(upperLimit) Then
                                If upperLimit < aValue Then
                                    aValue = upperLimit
                                ElseIf aValue < lowerLimit Then
                                    aValue = 0
                                    If a執行 = "寄指" Then
                                        a執行 = "寄成"
                                    Else
                                        a執行 = "成行"
                                    End If
                                End If
                            End If
                        Else
                            ' Buy limit, with a range of 1050–1250: a price of 1300 turns into
                            ' market (寄成 if it was 寄指), and a price of 1000 is raised to 1050.
                            If Not (IsDBNull(upperLimit) Or IsDBNull(lowerLimit)) Then
                                If upperLimit < aValue Then
                                    aValue = 0
                                    If a執行 = "寄指" Then
                                        a執行 = "寄成"
                                    Else
                                        a執行 = "成行"
                                    End If
                                ElseIf aValue < lowerLimit Then
                                    aValue = lowerLimit
                                End If
                            End If
                        End If
                    End If
                    If aNum < 0 Then
                        ' Sell stop, with a range of 1050–1250: a trigger of 1300 turns into
                        ' market, and a trigger of 1000 is raised to 1050.
                        If a執行 = "逆指" Then
                            If Not (IsDBNull(upperLimit) Or IsDBNull(lowerLimit)) Then
                                If upperLimit < aValue Then
                                    aValue = 0
                                    If a執行 = "寄指" Then
                                        a執行 = "寄成"
                                    Else
                                        a執行 = "成行"
                                    End If
                                ElseIf aValue < lowerLimit Then
                                    aValue = lowerLimit
                                End If
                            End If
                        Else
                            ' Sell limit, with a range of 1050–1250: a price of 1300 is lowered to
                            ' 1250, and a price of 1000 turns into market.
                            If Not IsDBNull(upperLimit) Then
                                If upperLimit < aValue Then
                                    aValue = upperLimit
                                ElseIf aValue < lowerLimit Then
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
                End If
                DebugPrint("OrderEntry R:006-9 " & intrvl(), "Log.txt")
                ' The post-trigger limit is clamped separately. For a buy, above the upper bound
                ' it becomes 0 and below the lower bound it becomes the lower bound. For a sell,
                ' above the upper bound it becomes the upper bound and below the lower bound it
                ' becomes 0. A result of 0 makes the stop branch below choose nariSasiKbn value 2.
                If Not IsDBNull(a逆指値発動後指値) And a逆指値発動後指値 <> 0 Then
                    If aNum >= 0 Then
                        If upperLimit < a逆指値発動後指値 Then
                            a逆指値発動後指値 = 0
                        ElseIf a逆指値発動後指値 < lowerLimit Then
                            a逆指値発動後指値 = lowerLimit
                        End If
                    End If
                    If aNum < 0 Then
                        If upperLimit < a逆指値発動後指値 Then
                            a逆指値発動後指値 = upperLimit
                        ElseIf a逆指値発動後指値 < lowerLimit Then
                            a逆指値発動後指値 = 0
                        End If
                    End If
                End If
            End If
        End If

        DebugPrint("OrderEntry R:007 " & intrvl(), "Log.txt")

        ' The code field is filled here on every path, whether or not the adjust step already
        ' filled it.
        For Each inputnode In htmlObj.getElementsByTagName("input")
            If inputnode.name = "meigCd" Then
                inputnode.value = aCode
                Exit For
            End If
        Next

        Dim Rb As MSHTML.HTMLInputElement

        ' The market field name differs by order type: spot pages use sijo and margin pages use
        ' sijyoKbn. For spot, GoTo Rc skips the sijyoKbn test, so only sijo is ever set.
        For Each Rb In htmlObj.getElementsByTagName("input")
            If a取引区分 = "現物" Then
                If Rb.name = "sijo" Then
                    Rb.value = sijo
                    Exit For
                Else
                    GoTo Rc
                End If
            End If
            If Rb.name = "sijyoKbn" Then
                Rb.value = sijo
                Exit For
            End If
Rc:
        Next

        DebugPrint("OrderEntry R:008 " & intrvl(), "Log.txt")
        Dim celNodes As MSHTML.HTMLTableCell

        ' A spot order with a negative quantity is rejected with -1, since the spot path here only
        ' buys.
        If a取引区分 = "現物" Then
            If aNum < 0 Then
                OrderEntry = -1
                out状態 = "失敗 (現物で売り建て指示)"
                GoTo exit_transaction
            Else
                For Each inputnode In htmlObj.getElementsByTagName("input")
                    If inputnode.name = "suryo" Then
                        ' Str(300) yields " 300" with a leading space for the sign, and Trim
                        ' removes it. Math.Abs maps aNum = -300 to "300" on the margin path.
                        inputnode.value = Trim(Str(Math.Abs(aNum)))
                        Exit For
                    End If
                Next
            End If
        Else
            Dim bd As String
            ' The body is lowercased, passed through trimx and stripped of double quotes, so
            ' name=sinyotorikbn matches whether or not the page quoted the attribute. When that
            ' input exists, the element with id seido (制度) or ippan (any other type) is clicked.
            bd = Replace(trimx(LCase(htmlObj.body.innerHTML), 0), Chr(34), "", 1, , CompareMethod.Text)
            If InStr(bd, "name=sinyotorikbn", CompareMethod.Text) <> 0 Then
                If a取引区分 = "制度" Then
                    htmlObj.getElementById("seido").click()
                Else
                    htmlObj.getElementById("ippan").click()
                End If
            Else
                ' Without the selector, the page's table text must show the requested type:
                ' 6ヶ月(制度信用) for 制度 or 3年(一般信用) otherwise. A mismatch returns 0.
                Dim kakunin As Integer
                kakunin = 0
                If a取引区分 = "制度" Then
                    For Each celNodes In htmlObj.getElementsByTagName("td")
                        If InStr(celNodes.innerText, "6ヶ月(制度信用)", CompareMethod.Text) > 0 Then
                            kakunin = 1
                            Exit For
                        End If
                    Next
                    If kakunin = 0 Then
                        OrderEntry = 0
                        out状態 = "失敗(制度信用は扱いません)"
                        GoTo exit_transaction
                    End If
                Else
                    For Each celNodes In htmlObj.getElementsByTagName("td")
                        If InStr(celNodes.innerText, "3年(一般信用)", CompareMethod.Text) > 0 Then
                            kakunin = 1
                            Exit For
                        End If
                    Next
                    If kakunin = 0 Then
                        OrderEntry = 0
                        out状態 = "失敗(一般信用は扱いません)"
                        GoTo exit_transaction
                    End If
                End If
            End If
            For Each inputnode In htmlObj.getElementsByTagName("input")
                If inputnode.name = "suryo" Then
                    inputnode.value = Trim(Str(Math.Abs(aNum)))
                    Exit For
                End If
            Next
        End If

        DebugPrint("OrderEntry R:009 " & intrvl(), "Log.txt")

        ' Maps each execution name to the name of the radio input to click. 不成 and 指成 share cnd15.
        ' 逆指 gets an empty name, which routes to the stop fields below. Unknown names return 0 and
        ' show a message.
        Select Case a執行
            Case "成行"
                cmdName = "cnd17"
            Case "寄成"
                cmdName = "cnd11"
            Case "引成"
                cmdName = "cnd12"
            Case "指値"
                cmdName = "cnd16"
            Case "寄指"
                cmdName = "cnd13"
            Case "引指"
                cmdName = "cnd14"
            Case "不成"
                cmdName = "cnd15"
            Case "指成"
                cmdName = "cnd15"
            Case "逆指"
                cmdName = ""
            Case Else
                OrderEntry = 0
                out状態 = "失敗(不正な執行)"
                Call Excelを手前に設定()
                Call DebugMsgBox("不正な「執行」です。サポート窓口(http://support.example/inq/)へお問い合わせ下さい。(" & a執行 & ")", MsgBoxStyle.Exclamation, "")
                GoTo exit_transaction
        End Select

        If cmdName <> "" Then
            For Each Rb In htmlObj.getElementsByTagName("input")
                If Rb.name = cmdName Then
                    Rb.click()
                    Exit For
                End If
            Next

            ' Only the priced execution types write aValue into kakaku. Market types leave the
            ' field as the page had it.
            If (a執行 = "指値") Or (a執行 = "寄指") Or (a執行 = "引指") Or (a執行 = "不成") Or (a執行 = "指成") Then
                For Each Rb In htmlObj.getElementsByTagName("input")
                    If Rb.name = "kakaku" Then
                        Rb.value = aValue.ToString
                        Exit For
                    End If
                Next
            End If
        Else
            ' Every trgKbn input met before trgKBkakaku is clicked, and the loop stops once the
            ' trigger price is written. This depends on trgKbn coming before trgKBkakaku in
            ' document order.
            For Each Rb In htmlObj.getElementsByTagName("input")
                If Rb.name = "trgKbn" Then
                    Rb.click()
                End If
                If Rb.name = "trgKBkakaku" Then
                    Rb.value = aValue.ToString
                    Exit For
                End If
            Next
            ' For a positive post-trigger limit, each nariSasiKbn input before kakaku is clicked,
            ' so for a radio group the last one before kakaku stays selected, and the limit is
            ' written. Zero or less selects the nariSasiKbn option with value 2.
            If a逆指値発動後指値 > 0 Then
                For Each Rb In htmlObj.getElementsByTagName("input")
                    If Rb.name = "nariSasiKbn" Then
                        Rb.click()
                    End If
                    If Rb.name = "kakaku" Then
                        Rb.value = a逆指値発動後指値.ToString
                        Exit For
                    End If
                Next
            Else
                For Each Rb In htmlObj.getElementsByTagName("input")
                    If Rb.name = "nariSasiKbn" And Rb.value = "2" Then
                        Rb.click()
                        Exit For
                    End If
                Next
            End If

        End If


        ' yukokikan is set to 1 when a注文期限 is empty or 当日, and to 4 for any other text. This
        ' applies only to 指値 and 逆指. Every other execution type is forced to 1.
        If (a執行 = "指値") Or (a執行 = "逆指") Then
            '逆指 or 指値
            If a注文期限 = "" Or a注文期限 = "当日" Then
                RadioClick(htmlObj, "yukokikan", "1", errsw)
            Else
                RadioClick(htmlObj, "yukokikan", "4", errsw)
            End If
        Else
            RadioClick(htmlObj, "yukokikan", "1", errsw)
        End If

        DebugPrint("OrderEntry R:010 " & intrvl(), "Log.txt")
        ' The kozaKbnSinyo radio takes 1 for 特定, 0 for 一般 and 3 for NISA. Only the 特定 case checks
        ' errsw and returns 0 on failure. Any other a口座 value leaves the page's selection
        ' untouched.
        If a口座 = "特定" Then
            RadioClick(htmlObj, "kozaKbnSinyo", "1", errsw)
            If errsw = 1 Then
                DebugPrint("OrderEntry R:010-1", "Log.txt")
                OrderEntry = 0
                out状態 = "失敗(口座指定エラー)"
                GoTo exit_transaction
            Else
            End If
        ElseIf a口座 = "一般" Then
            RadioClick(htmlObj, "kozaKbnSinyo", "0", errsw)
        ElseIf a口座 = "NISA" Then
            RadioClick(htmlObj, "kozaKbnSinyo", "3", errsw)
        End If

        DebugPrint("OrderEntry R:011 " & intrvl(), "Log.txt")
        ' Clicking execUrl submits the filled form to the confirmation page.
        For Each Rb In htmlObj.getElementsByTagName("input")
            If Rb.name = "execUrl" Then
                Rb.click()
                Exit For
            End If
        Next

        If IE_CompleteM(objIE_smbc, 確認文, 10, 10000) = 1 Then
            DebugPrint("OrderEntry R:011-1 " & intrvl(), "Log.txt")
            OrderEntry = -2
            out状態 = "失敗(注文処理エラー)"
            Exit Function
        Else
        End If

        Thread.Sleep(m_option_sleep)

        ' The expected confirmation heading is 注文確認 for spot and 内容確認 for margin. If it is found,
        ' the result is 1 so far and control goes on to the final step.
        hd = htmlObj.getElementsByTagName("h1").item(0)
        If a取引区分 = "現物" Then
            ret = InStr(hd.innerText, "注文確認", CompareMethod.Text)
        Else
            ret = InStr(hd.innerText, "内容確認", CompareMethod.Text)
        End If

        If ret <> 0 And IsDBNull(ret) = False Then
            DebugPrint("OrderEntry R:011-2 " & intrvl(), "Log.txt")
            OrderEntry = 1
            out状態 = "成功"
        Else
            ' Otherwise the known page messages are tested in order, and the first one found sets
            ' the code and status. Out of hours, account mismatch and the confirmation-check text
            ' give -2. Market, unit, price-limit and tick errors give -1. Restrictions give 0.
            OrderEntry = 0
            ret = InStr(htmlObj.body.innerHTML, "取引受付時間外です。", CompareMethod.Text)

            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("OrderEntry R:011-3 " & intrvl(), "Log.txt")
                OrderEntry = -2
                out状態 = "失敗(受付時間外)"
                GoTo exit_transaction
            End If

            ret = InStr(htmlObj.body.innerHTML, "選択した市場で取り扱われていないか、日興イージートレードではお取扱いできない銘柄です。", CompareMethod.Text)

            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("OrderEntry R:011-4 " & intrvl(), "Log.txt")
                OrderEntry = -1
                out状態 = "失敗(市場エラーまたは非取扱銘柄)"
                GoTo exit_transaction
            End If


            ret = InStr(htmlObj.body.innerHTML, "数量が単位株数になっていません。", CompareMethod.Text)

            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("OrderEntry R:011-5 " & intrvl(), "Log.txt")
                OrderEntry = -1
                out状態 = "失敗(売買単位不正)"
                GoTo exit_transaction
            End If

            ret = InStr(htmlObj.body.innerHTML, "ご指定の注文単価は値幅制限を超えています。", CompareMethod.Text)

            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("OrderEntry R:011-6 " & intrvl(), "Log.txt")
                OrderEntry = -1
                out状態 = "失敗(値幅制限エラー)"
                GoTo exit_transaction
            End If

            ret = InStr(htmlObj.body.innerHTML, "指値が呼び値の単位未満になっています。。", CompareMethod.Text)

            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("OrderEntry R:011-7 " & intrvl(), "Log.txt")
                OrderEntry = -1
                out状態 = "失敗(呼値エラー)"
                GoTo exit_transaction
            End If

            ret = InStr(htmlObj.body.innerHTML, "想定建玉金額が新規建可能額を超えています。", CompareMethod.Text)

            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("OrderEntry R:011-8 " & intrvl(), "Log.txt")
                ' With m_option_余力不足時中断 on, insufficient funds returns -2 instead of -1. The same
                ' rule applies at the two later funds checks.
                If m_option_余力不足時中断 = True Then
                    OrderEntry = -2
                Else
                    OrderEntry = -1
                End If
                out状態 = "失敗(信用余力不足)"
                GoTo exit_transaction
            End If

            ret = InStr(htmlObj.body.innerHTML, "指定の内容は買付可能額を超えているためお取扱できません。", CompareMethod.Text)

            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("OrderEntry R:011-9 " & intrvl(), "Log.txt")
                If m_option_余力不足時中断 = True Then
                    OrderEntry = -2
                Else
                    OrderEntry = -1
                End If
                out状態 = "失敗(購買余力不足)"
                GoTo exit_transaction
            End If

            ret = InStr(htmlObj.body.innerHTML, "新規買建停止銘柄のため、信用新規買建は行えません", CompareMethod.Text)

            If ret <> 0 Then
                DebugPrint("OrderEntry R:011-10 " & intrvl(), "Log.txt")
                OrderEntry = 0
                out状態 = "失敗(信用新規買建禁止)"
                GoTo exit_transaction
            End If

            ret = InStr(htmlObj.body.innerHTML, "ご注文の銘柄は当社の規制により取引を制限しております", CompareMethod.Text)

            If ret <> 0 Then
                DebugPrint("OrderEntry R:011-11 " & intrvl(), "Log.txt")
                OrderEntry = 0
                out状態 = "失敗(規制銘柄)"
                GoTo exit_transaction
            End If

            ret = InStr(htmlObj.body.innerHTML, "ご指定の銘柄は非貸借銘柄のため売り禁止です。", CompareMethod.Text)

            If ret <> 0 Then
                DebugPrint("OrderEntry R:011-12 " & intrvl(), "Log.txt")
                OrderEntry = 0
                out状態 = "失敗(信用新規売建禁止)"
                GoTo exit_transaction
            End If


            ' Order matters. This longer form, with spaces and 。, is tested before the shorter
            ' 取引規制中です further down, so a page with the long form reports 信用制限 rather than 取引規制.
            ret = InStr(htmlObj.body.innerHTML, " ご注文の銘柄は取引規制中です 。", CompareMethod.Text)

            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("OrderEntry R:011-13 " & intrvl(), "Log.txt")
                OrderEntry = 0
                out状態 = "失敗(信用制限)"
                GoTo exit_transaction
            End If


            ret = InStr(htmlObj.body.innerHTML, "寄付後に執行条件寄付", CompareMethod.Text)

            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("OrderEntry R:011-14 " & intrvl(), "Log.txt")
                OrderEntry = 0
                out状態 = "失敗(寄付後に寄付注文)"
                GoTo exit_transaction
            End If

            ret = InStr(htmlObj.body.innerHTML, "トリガー価格（株価）が値幅制限を超えています", CompareMethod.Text)

            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("OrderEntry R:01-15 " & intrvl(), "Log.txt")
                OrderEntry = 0
                out状態 = "失敗(逆指値が値幅制限外)"
                GoTo exit_transaction
            End If

            ret = InStr(htmlObj.body.innerHTML, "ご注文の銘柄は取引規制中です", CompareMethod.Text)

            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("OrderEntry R:011-16 " & intrvl(), "Log.txt")
                OrderEntry = 0
                out状態 = "失敗(取引規制)"
                GoTo exit_transaction
            End If

            ' This shorter text, without 。, is only reached when the earlier check of the same
            ' sentence with 。 did not match.
            ret = InStr(htmlObj.body.innerHTML, "想定建玉金額が新規建可能額を超えています", CompareMethod.Text)

            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("OrderEntry R:011-17 " & intrvl(), "Log.txt")
                If m_option_余力不足時中断 = True Then
                    OrderEntry = -2
                Else
                    OrderEntry = -1
                End If
                out状態 = "失敗(余力不足)"
                GoTo exit_transaction
            End If

            ret = InStr(htmlObj.body.innerHTML, "一般口座のお客様が特定口座を選択することはできません", CompareMethod.Text)

            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("OrderEntry R:011-18 " & intrvl(), "Log.txt")
                OrderEntry = -2
                out状態 = "失敗(口座指定エラー)"
                GoTo exit_transaction
            End If

            ' The を確認・理解しました text comes with a message asking the user to place one order by hand
            ' before retrying, and it returns -2.
            ret = InStr(htmlObj.body.innerHTML, "を確認・理解しました", CompareMethod.Text)

            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("OrderEntry R:011-19 " & intrvl(), "Log.txt")
                OrderEntry = -2
                out状態 = "失敗(チェック)"
                DebugMsgBox("チェックが必要な表示がブラウザ上で出ている可能性があります。一度手動での発注を行ってから再度当ツールでの発注をお試しください。", MsgBoxStyle.OkOnly, "")
                GoTo exit_transaction
            End If

            ret = InStr(htmlObj.body.innerHTML, "一般信用売建の対象外", CompareMethod.Text)

            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("OrderEntry R:011-20 " & intrvl(), "Log.txt")
                OrderEntry = 0
                out状態 = "失敗(一般信用売建不可)"
                GoTo exit_transaction
            End If

            ' In the fallback, Resume Next keeps a missing body or cell from reaching the handler.
            ' The status wraps the last err01_bg01 text or the default text, and the return code
            ' stays 0 from the assignment above.
            On Error Resume Next
            mess = "ブラウザ(IE)をご確認下さい"
            For Each td In htmlObj.getElementsByTagName("td")
                If td.classname = "err01_bg01" Then
                    mess = td.innertext
                End If
            Next
            DebugPrint("OrderEntry R:011-20 " & intrvl(), "Log.txt")
            out状態 = "失敗(" & mess & ")"

            GoTo exit_transaction

        End If

        ' Debug 処理 Start
        DebugPrint("OrderEntry R:012 " & intrvl(), "Log.txt")
        ' Test mode stops at the confirmation page and returns 1 with テスト成功 without pressing the
        ' final button, so no order is placed.
        If m_option_Testmode = True Then
            DebugPrint("OrderEntry R:020-1 " & intrvl(), "Log.txt")
            OrderEntry = 1
            out状態 = "テスト成功"
        Else
            out状態 = "成功"
            ' The final submit is the input whose alt text is 注文する. The status is preset to 成功
            ' before the click.
            For Each Rb In htmlObj.getElementsByTagName("input")
                If Rb.alt = "注文する" Then
                    Rb.click()
                    Exit For
                End If
            Next

            If IE_CompleteM(objIE_smbc, 確認文, 10, 10000) = 1 Then
                DebugPrint("OrderEntry R:020-2 " & intrvl(), "Log.txt")
                OrderEntry = -2
                out状態 = "失敗(注文処理エラー)"
                Exit Function
            Else
            End If

            Thread.Sleep(m_option_sleep)

            DebugPrint("OrderEntry R:021 " & intrvl(), "Log.txt")
            hd = htmlObj.getElementsByTagName("h1").item(0)
            ' A 受付完了 heading returns 1. Otherwise the status holds the last err01_bg01 cell text,
            ' or the fixed text 0015 when no such cell exists, and the call returns 0.
            ret = InStr(hd.innerText, "受付完了", CompareMethod.Text)
            If ret <> 0 And IsDBNull(ret) = False Then
                DebugPrint("OrderEntry R:021-1 " & intrvl(), "Log.txt")
                OrderEntry = 1
                out状態 = "成功"
            Else
                DebugPrint("OrderEntry R:021-2 " & intrvl(), "Log.txt")
                mess = "0015"
                For Each td In htmlObj.getElementsByTagName("td")
                    If td.classname = "err01_bg01" Then
                        mess = td.innertext
                    End If
                Next
                out状態 = "失敗(" & mess & ")"
                OrderEntry = 0
            End If
        End If
        ' Debug 処理 End

exit_transaction:
        ' This is the common exit for the GoTo exit_transaction paths and pauses m_option_sleep
        ' first. The Exit Function paths above skip it.
        DebugPrint("OrderEntry R:022 " & intrvl(), "Log.txt")
        On Error GoTo 0
        Thread.Sleep(m_option_sleep)

        On Error GoTo 0
        Exit Function

error_handler:
        ' Passes the type name, method name, last_message, Err.Description and out状態 to
        ' PutErrorMessage, then returns -2 for any trapped runtime error.
        Call PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message, Err.Description, out状態)
        DebugPrint("OrderEntry R:023 " & intrvl(), "Log.txt")
        On Error GoTo 0
        OrderEntry = -2
        Exit Function

    End Function

#End Region


End Class
