' Automates IPO book-building on the brokerage site by driving a logged-in browser session through
' its menus and reading or filling the HTML it returns. The three public methods share the browser
' held in ObjIE_Rakuten; each one first re-logs in when that browser is gone, then follows the
' same click path: domestic stocks, order, new listings, then the book-building list. OrderIPOPO
' finds one stock's row and submits a demand declaration. GetIPOPOSubscribeStatus turns the list
' table into "code,status" lines. OrderAllCancelIPOPO follows every cancel link on that list.
' Option Compare Text makes every = and InStr below case-insensitive.
Option Compare Text
Imports mshtml
Imports System.Threading
Imports VB = Microsoft.VisualBasic

Partial Public Class ClassRakuten
    Inherits ClassBase

    ''' <summary>
    ''' Reset to 0 at the start of each method. After a failed Login, zero is reported as a login
    ''' error and nonzero as a browser timeout, so a stale value would give the wrong message.
    ''' </summary>
    Private ErrCd As Integer

    ''' <summary>
    ''' Declares demand for stock aCode with a株数 shares at price avalue, where 0 picks the second
    ''' price option. It returns "成功" on success, or "" with the reason in aErr. The flow is: check
    ''' the session, navigate to the list, find the row, click 参加, accept terms, fill the form,
    ''' confirm, check the page text, then submit with the PIN unless test mode is on.
    ''' </summary>
    Public Function OrderIPOPO(ByVal a区分 As String, ByRef aCode As String, a株数 As Integer, avalue As Double, aIPOPoint As Integer, ByRef aErr As String) As String
        On Error GoTo Err_section
        ErrCd = 0
        OrderIPOPO = ""
        aErr = ""
        ' Option Compare Text makes this accept "ipo" or "Ipo" as well.
        If a区分 <> "IPO" Then
            aErr = "区分コードエラー"
            Exit Function
        End If

        Dim I As Integer
        Dim K As Integer
        Dim L As Integer
        Dim id As Integer
        Dim m As Integer
        Dim i1 As Integer
        Dim S As String
        Dim S1 As String
        Dim iTable As Integer
        Dim sMsg As String
        Dim iCount As Integer
        Dim myRet As Integer
        Dim myURL As String
        Dim myHref(100) As String
        Dim todouhuken As String
        Dim 銘柄 As String

        DebugPrint("OrderIPOPO R:000", "Log.txt")
        ' If the current page's URL lacks the site marker, the browser is dropped so the check
        ' below logs in again. Resume Next also lets a missing browser or document fall through to
        ' that path, because S stays empty and InStr returns 0.
        On Error Resume Next
        Dim oIE001 As MSHTML.HTMLDocument
        oIE001 = ObjIE_Rakuten.Document
        S = oIE001.url
        iTable = InStr(S, "rakuten-sec", vbTextCompare)
        If iTable = 0 Then
            ObjIE_Rakuten = Nothing
        End If
        On Error GoTo 0

        On Error GoTo Err_section

        ' Or evaluates both sides; IsDBNull on Nothing is False, so only the Is Nothing test
        ' decides here. Logout runs before Login so each retry starts from a fresh session.
        If ObjIE_Rakuten Is Nothing Or IsDBNull(ObjIE_Rakuten) Then
            Call Logout()
            If Login() = False Then
                If ErrCd = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")

                    OrderIPOPO = ""
                    aErr = "失敗(ログインエラー)"
                    Exit Function

                Else    'ErrCd=1
                    OrderIPOPO = ""
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If
        End If

        Dim oHref001 As MSHTML.HTMLAnchorElement
        Dim oInput001 As MSHTML.HTMLInputElement
        Dim oSelect001 As MSHTML.HTMLSelectElement
        Dim Option001 As MSHTML.HTMLOptionElement
        Dim Option002 As MSHTML.HTMLOptionElement
        Dim oTable001 As MSHTML.HTMLTable
        Dim oTR001 As MSHTML.HTMLTableRow
        Dim oTD001 As MSHTML.HTMLTableCell
        Dim oLI001 As MSHTML.HTMLLIElement = Nothing

        Dim icount2 As Integer
        Dim icount3 As Integer
        Dim icount4 As Integer
        Dim flagord As Integer
        Dim flagtorihikityu As Integer
        Dim flagcode As Integer
        Dim flagmosikomi As Integer
        Dim str_obj As String
        Dim str_val As String
        Dim num As Integer
        Dim code As String
        Dim path As String
        Dim goukeigaku As Double
        Dim avalue_math As Double

        ''''''''''''''''''''''''''''''''''''''''''''''''
        ' 国内株式メニュー
        ''''''''''''''''''''''''''''''''''''''''''''''''
        DebugPrint("OrderIPOPO R:001", "Log.txt")
        ' Each menu is reached by matching the link's visible text exactly, so a wording change on
        ' the site leaves the click undone and the next step searches the wrong page. IE_Complete
        ' waits for the load, and the one-second sleeps give menus time to render.
        oIE001 = ObjIE_Rakuten.Document
        oLI001 = oIE001.getElementById("gmenu_domestic_stock")

        For Each oHref001 In oLI001.getElementsByTagName("a")
            If oHref001.innerText = "国内株式" Then
                oHref001.click()
                Exit For
            End If
        Next

        IE_Complete(ObjIE_Rakuten, 0, 0)

        ''''''''''''''''''''''''''''''''''''''''''''''''
        ' 注文メニュー
        ''''''''''''''''''''''''''''''''''''''''''''''''
        Thread.Sleep(1000)
        oLI001 = oIE001.getElementById("nav-sub-menu-order-arrow")

        For Each oHref001 In oLI001.getElementsByTagName("a")
            If oHref001.innerText = "注文" Then
                oHref001.click()
                Exit For
            End If
        Next


        IE_Complete(ObjIE_Rakuten, 0, 0)


        ''''''''''''''''''''''''''''''''''''''''''''''''
        ' 新規公開株式メニュー
        ''''''''''''''''''''''''''''''''''''''''''''''''
        Thread.Sleep(1000)
        For Each oHref001 In oIE001.getElementsByTagName("a")
            If oHref001.innerText = "新規公開株式" Then
                oHref001.click()
                Exit For
            End If
        Next

        IE_Complete(ObjIE_Rakuten, 0, 0)

        ''''''''''''''''''''''''''''''''''''''''''''''''
        ' ブックビル参加・購入メニュー
        ''''''''''''''''''''''''''''''''''''''''''''''''
        Thread.Sleep(1000)
        For Each oHref001 In oIE001.getElementsByTagName("a")
            If oHref001.innerText = "ブックビル参加・購入" Then
                oHref001.click()
                IE_Complete(ObjIE_Rakuten, 0, 0)
                Exit For
            End If
        Next

        DebugPrint("OrderIPOPO  R:D002", "Log.txt")

        ' icount and iCount are the same variable, since VB names ignore case. It is zeroed here
        ' so a missing price select later still counts as "no price chosen".
        icount = 0
        Dim icount5 As Integer
        flagord = 0
        flagtorihikityu = 0
        flagmosikomi = 0
        flagcode = 0
        oTable001 = Nothing
        ' The listing table is recognised by its text starting with 銘柄 once line breaks are
        ' removed. After Exit For, oTable001 keeps the matched table; if nothing matches, flagord
        ' stays 0 and the call fails.
        For Each oTable001 In oIE001.getElementsByTagName("table")
            S = VB.Left(Replace(oTable001.innerText, vbCrLf, ""), 2)
            If S = "銘柄" Then
                DebugPrint("OrderIPOPO R:003", "Log.txt")
                flagord = 1

                Exit For
            End If
        Next
        If flagord = 0 Then
            OrderIPOPO = ""
            aErr = "失敗(取扱中のＩＰＯ銘柄がありません)"
            Exit Function
        End If

        DebugPrint("OrderIPOPO R:004", "Log.txt")
        icount4 = 0
        flagtorihikityu = 0
        oTR001 = Nothing
        oTD001 = Nothing

        ' Row 1 is the header and is skipped. The code is the last four characters of the first
        ' cell. For example, a cell reading "Example Corp" + CRLF + "1234" becomes "Example
        ' Corp1234", whose right four are "1234". flagtorihikityu records that at least one data
        ' row exists, so "no IPOs listed" and "code not found" are reported separately.
        For Each oTR001 In oTable001.getElementsByTagName("tr")
            icount4 = icount4 + 1
            If icount4 > 1 Then
                flagtorihikityu = 1
                oTD001 = oTR001.getElementsByTagName("td").item(0)
                S = VB.Right(Replace(oTD001.innerText, vbCrLf, ""), 4)
                If S = aCode Then
                    flagcode = 1
                    Exit For
                End If
            End If
        Next
        DebugPrint("OrderIPOPO R:005", "Log.txt")
        If flagtorihikityu = 0 Then
            OrderIPOPO = ""
            aErr = "失敗(取扱中のＩＰＯ銘柄がありません)"
            Exit Function
        End If

        If flagcode = 0 Then
            OrderIPOPO = ""
            aErr = "失敗(銘柄コードが見つかりません)"
            Exit Function
        End If

        ' icount4 is the 1-based count of the matched row, and item() is 0-based. A match on the
        ' second data row gives icount4 = 3, which is item(2), the same row.
        oTR001 = oTable001.getElementsByTagName("tr").item(icount4 - 1)
        oHref001 = Nothing
        ' Only a 参加 link inside the matched row counts. When the loop exits early, oHref001 still
        ' holds that link for the click below.
        For Each oHref001 In oTR001.getElementsByTagName("a")
            If oHref001.innerText = "参加" Then
                flagmosikomi = 1
                Exit For
            End If
        Next
        DebugPrint("OrderIPOPO R:006", "Log.txt")
        If flagmosikomi = 0 Then
            OrderIPOPO = ""
            aErr = "失敗(指定銘柄の需要申告を受け付けていません)"
            Exit Function
        End If

        oHref001.click()
        ' IE_CompleteM returning 1 is treated as a timeout. The extra m_option_sleep pause
        ' follows, because the page must settle before its inputs are searched.
        If IE_CompleteM(ObjIE_Rakuten, 確認文, 10, 10000) = 1 Then
            OrderIPOPO = ""
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        Thread.Sleep(m_option_sleep)
        DebugPrint("OrderIPOPO R:007", "Log.txt")

        ' The terms page is optional. If no 同意する button exists, the loop ends without clicking and
        ' the flow continues on the current page.
        For Each oInput001 In oIE001.getElementsByTagName("input")
            If Trim(oInput001.value) = "同意する" Then
                oInput001.click()
                If IE_CompleteM(ObjIE_Rakuten, 確認文, 10, 10000) = 1 Then
                    OrderIPOPO = ""
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                Else
                    Exit For
                End If
            End If
        Next
        ' The quantity goes into the first input named "value", and the Integer is converted to
        ' text on assignment.
        For Each oInput001 In oIE001.getElementsByTagName("input")
            If oInput001.name = "value" Then
                oInput001.value = a株数
                Exit For
            End If
        Next
        ' With avalue 0 the second option is chosen. Otherwise the price must equal an option's
        ' text exactly in the form "#,# 円". For example, 1500 becomes "1,500 円", and 1500.4 also
        ' becomes "1,500 円" because "#,#" shows no decimals. A price not offered leaves icount at
        ' 0.
        For Each oSelect001 In oIE001.getElementsByTagName("select")
            If oSelect001.name = "price" Then
                i1 = oSelect001.getElementsByTagName("option").length
                icount = 0
                If avalue = 0 Then
                    Option002 = oSelect001.getElementsByTagName("option").item(1)
                    Option002.selected = True
                    icount = 1
                Else
                    str_val = avalue.ToString("#,#") & " 円"
                    For Each Option001 In oSelect001.getElementsByTagName("option")
                        If Option001.innerText = str_val Then
                            Option001.selected = True
                            icount = 1
                            Exit For
                        End If
                    Next
                End If
            End If
        Next

        If icount = 0 Then
            OrderIPOPO = ""
            aErr = "失敗(指定できない発注額です。)"
            Exit Function
        End If

        For Each oInput001 In oIE001.getElementsByTagName("input")
            ' The confirm button's value includes full-width spaces and must match them exactly.
            If oInput001.value = "　　確　認　　" Then
                oInput001.click()
                If IE_CompleteM(ObjIE_Rakuten, 確認文, 10, 10000) = 1 Then
                    OrderIPOPO = ""
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                Else
                    Exit For
                End If
            End If
        Next


        ' After confirmation, the page text is checked for the site's own validation messages, so
        ' each known rejection maps to its own aErr. The final check needs the acceptance wording;
        ' without it, anything else on the page is a generic failure.
        iCount = InStr(oIE001.body.innerText, "数量は、単元株数で割りきれる数値を入力してください", vbTextCompare)
        If iCount > 0 Then
            OrderIPOPO = ""
            aErr = "失敗(申告数量が申込株数単位になっていません)"
            Exit Function
        End If

        iCount = InStr(oIE001.body.innerText, "価格を選択してください", vbTextCompare)
        If iCount > 0 Then
            OrderIPOPO = ""
            aErr = "失敗(価格を選択してください)"
            Exit Function
        End If


        iCount = InStr(oIE001.body.innerText, "ブックビルディング参加申込を受け付けます", vbTextCompare)
        If iCount = 0 Then
            OrderIPOPO = ""
            aErr = "失敗(申込内容を確認ください)"
            Exit Function
        End If


        DebugPrint("OrderIPOPO R:008", "Log.txt")
        ' In test mode the PIN is never entered and the order is never sent, yet the method still
        ' returns "成功" once the confirm page has passed the checks.
        If m_option_Testmode = False Then
            DebugPrint("OrderIPOPO R:009", "Log.txt")
            ' The PIN goes into the first element named password, and the element with id sbm
            ' submits. Success is judged only by the completed-acceptance wording on the result
            ' page.
            oInput001 = oIE001.getElementsByName("password").item(0)
            oInput001.value = g_rakuten_pincode
            oInput001 = oIE001.getElementById("sbm")
            oInput001.click()
            IE_Complete(ObjIE_Rakuten, 0, 0)

            DebugPrint("OrderIPOPO R:010", "Log.txt")
            iCount = InStr(oIE001.body.innerText, "ブックビルディング参加申込を受け付けました", vbTextCompare)
            If iCount = 0 Then
                OrderIPOPO = ""
                aErr = "失敗(申込内容を確認ください)"
                Exit Function
            End If
            DebugPrint("OrderIPOPO R:011", "Log.txt")
        End If

        OrderIPOPO = "成功"
        Exit Function

' Any runtime error lands here. The handler returns "" and logs through PutErrorMessage. It also
' drops the browser so the next call's Nothing check forces a fresh login.
Err_section:
        OrderIPOPO = ""
        PutErrorMessage(Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, Reflection.MethodBase.GetCurrentMethod().Name, last_message, Err.Description, aErr)
        On Error GoTo 0
        ObjIE_Rakuten = Nothing

        Exit Function

    End Function
    ''' <summary>
    ''' Returns one "code,status" line, ending in CRLF, for each listed IPO already joined. It
    ''' returns "" when the list table is missing. Unlike OrderIPOPO, a missing table leaves aErr
    ''' empty, so callers see an empty result rather than an error.
    ''' </summary>
    Public Function GetIPOPOSubscribeStatus(ByVal a区分 As String, ByRef aErr As String) As String
        On Error GoTo Err_section

        GetIPOPOSubscribeStatus = ""
        ErrCd = 0
        aErr = ""
        If a区分 <> "IPO" Then
            aErr = "区分コードエラー"
            Exit Function
        End If

        Dim I As Integer
        Dim S As String
        Dim S1 As String
        Dim Index As Integer
        Dim Knum As Integer
        Dim Dnum As Integer
        Dim Tnum As Integer
        Dim m As Integer

        Dim iCount As Integer
        Dim oHref001 As MSHTML.HTMLAnchorElement
        Dim oTable001 As MSHTML.HTMLTable
        Dim oTR001 As MSHTML.HTMLTableRow

        DebugPrint("GetIPOPOSubscribeStatus R:000", "Log.txt")
        ' CheckObjIE runs in place of the URL check in OrderIPOPO; the session is then checked the
        ' same way below.
        CheckObjIE(ObjIE_Rakuten)
        On Error GoTo Err_section

        If ObjIE_Rakuten Is Nothing Or IsDBNull(ObjIE_Rakuten) Then
            Call Logout()
            If Login() = False Then
                If ErrCd = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")

                    GetIPOPOSubscribeStatus = ""
                    aErr = "失敗(ログインエラー)"
                    Exit Function

                Else    'ErrCd=1
                    GetIPOPOSubscribeStatus = ""
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If
        End If

        DebugPrint("GetIPOPOSubscribeStatus R:001", "Log.txt")

        Dim 注文合計 As Double
        Dim 現引き合計 As Double
        Dim 現渡し合計 As Double
        Dim 年間受渡予定代金 As Double
        Dim 必要委託保証金額 As Double
        Dim 今日の損失額 As Double
        Dim 取引中業務関連 As Double

        Dim oIE001 As MSHTML.HTMLDocument

        oIE001 = ObjIE_Rakuten.Document
        Dim oLI001 As MSHTML.HTMLLIElement = Nothing
        oLI001 = oIE001.getElementById("gmenu_domestic_stock")

        For Each oHref001 In oLI001.getElementsByTagName("a")
            If oHref001.innerText = "国内株式" Then
                oHref001.click()
                Exit For
            End If
        Next

        IE_Complete(ObjIE_Rakuten, 0, 0)

        ''''''''''''''''''''''''''''''''''''''''''''''''
        ' 注文メニュー
        ''''''''''''''''''''''''''''''''''''''''''''''''
        Thread.Sleep(1000)
        oLI001 = oIE001.getElementById("nav-sub-menu-order-arrow")

        For Each oHref001 In oLI001.getElementsByTagName("a")
            If oHref001.innerText = "注文" Then
                oHref001.click()
                Exit For
            End If
        Next


        IE_Complete(ObjIE_Rakuten, 0, 0)
        Thread.Sleep(1000)

        DebugPrint("GetIPOPOSubscribeStatus   R:D002", "Log.txt")

        For Each oHref001 In oIE001.getElementsByTagName("a")
            If oHref001.innerText = "新規公開株式" Then
                oHref001.click()
                Exit For
            End If
        Next

        IE_Complete(ObjIE_Rakuten, 0, 0)
        Thread.Sleep(1000)


        DebugPrint("GetIPOPOSubscribeStatus   R:D003", "Log.txt")
        For Each oHref001 In oIE001.getElementsByTagName("a")
            If oHref001.innerText = "ブックビル参加・購入" Then
                oHref001.click()
                IE_Complete(ObjIE_Rakuten, 0, 0)
                Exit For
            End If
        Next

        DebugPrint("GetIPOPOSubscribeStatus   R:D004", "Log.txt")

        ' The table is found the same way as in OrderIPOPO, by its text starting with 銘柄, and the
        ' first match is used.
        iCount = 0
        oTable001 = Nothing
        For Each oTable001 In oIE001.getElementsByTagName("table")
            S = VB.Left(Replace(oTable001.innerText, vbCrLf, ""), 2)
            If S = "銘柄" Then
                iCount = 1
                Exit For
            End If
        Next
        If iCount = 0 Then
            GetIPOPOSubscribeStatus = ""
            Exit Function
        End If
        DebugPrint("GetIPOPOSubscribeStatus   R:D005", "Log.txt")
        Dim iIndex As Integer = 0


        Dim myReturnValue As String
        Dim code As String
        Dim name As String
        Dim 参加 As String
        Dim 購入申込 As String
        Dim 入札 As String
        Dim 結果 As String
        Dim ステータス As String = ""


        ' The header row is skipped. Rows where cutoff yields an empty code from the first cell
        ' are ignored. Cells 4, 6 and 8 are 0-based indexes, which are the fifth, seventh and
        ' ninth columns.
        For Each oTR001 In oTable001.getElementsByTagName("tr")
            iIndex += 1

            If iIndex > 1 Then
                Dim str As String = CType(oTR001.getElementsByTagName("td").item(0), HTMLTableCell).innerText

                code = cutoff(str, vbCrLf, "", 1, 0, 0)
                If code <> "" Then
                    参加 = CType(oTR001.getElementsByTagName("td").item(4), HTMLTableCell).innerText
                    購入申込 = CType(oTR001.getElementsByTagName("td").item(6), HTMLTableCell).innerText
                    入札 = CType(oTR001.getElementsByTagName("td").item(8), HTMLTableCell).innerText
                    ' 未参加の場合は出力しない
                    If InStr(参加, "未参加", vbTextCompare) = 0 Then
                        ステータス = ""

                        ' A bid column other than "-" wins outright. After that, 未購入 in either
                        ' column beats 申込済, and the purchase column is checked before the
                        ' participation column. For example, participation "申込済" with purchase "-"
                        ' and bid "-" gives "需要申告申込済", and the line is "1234,需要申告申込済". If nothing
                        ' matches, the line is "1234," with an empty status.
                        If 入札 <> "-" Then
                            ステータス = 入札
                        Else
                            If InStr(購入申込, "未購入", vbTextCompare) > 0 Then
                                ステータス = "未購入"
                            ElseIf InStr(参加, "未購入", vbTextCompare) > 0 Then
                                ステータス = "未購入"
                            ElseIf InStr(購入申込, "申込済", vbTextCompare) > 0 Then
                                ステータス = "購入申込済"
                            ElseIf InStr(参加, "申込済", vbTextCompare) > 0 Then
                                ステータス = "需要申告申込済"
                            End If
                        End If

                        GetIPOPOSubscribeStatus = GetIPOPOSubscribeStatus & code _
                                                    & "," & ステータス _
                                                    & vbCrLf
                    End If
                End If
                DebugPrint("GetIPOPOSubscribeStatus   R:D006", "Log.txt")
            End If
        Next

        On Error GoTo 0

        Exit Function

' Errors return "" and are logged. Unlike the other two methods, this handler keeps the browser
' reference.
Err_section:
        GetIPOPOSubscribeStatus = ""
        PutErrorMessage(Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, Reflection.MethodBase.GetCurrentMethod().Name, last_message, Err.Description, aErr)
        On Error GoTo 0
    End Function
    ''' <summary>
    ''' Cancels every book-building entry that shows a 取消 link. It returns True after visiting them
    ''' all, or False with aErr set. No result page is checked, so True means each link was opened
    ''' without a runtime error, not that each cancel took effect.
    ''' </summary>
    Public Function OrderAllCancelIPOPO(ByVal a区分 As String, ByRef aErr As String) As Boolean


        On Error GoTo Err_section

        OrderAllCancelIPOPO = False
        ErrCd = 0
        aErr = ""
        If a区分 <> "IPO" Then
            aErr = "区分コードエラー"
            Exit Function
        End If

        Dim I As Integer
        Dim K As Integer
        Dim L As Integer
        Dim id As Integer
        Dim m As Integer
        Dim i1 As Integer
        Dim S As String
        Dim S1 As String
        Dim iTable As Integer
        Dim iCount As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim jj As Integer
        Dim str_obj As String
        Dim num As Integer
        Dim path As String
        Dim yositu As Double
        Dim gausu As Double
        Dim goukei As Double
        Dim bd As Double
        Dim sd As Double
        Dim yt As Double
        Dim date1 As String
        Dim time1 As String
        Dim ftime As String
        Dim flagord As Integer
        Dim flagtorihikityu As Integer
        Dim flagcode As Integer
        Dim flagmosikomi As Integer
        Dim yoyaku As Integer
        Dim myURL As String
        Dim myHref(100) As String
        Dim todouhuken As String
        Dim myRetuenValue As String
        Dim 取消Array(100) As String


        DebugPrint("OrderAllCancelIPOPO R:000", "Log.txt")

        CheckObjIE(ObjIE_Rakuten)
        On Error GoTo Err_section

        If ObjIE_Rakuten Is Nothing Or IsDBNull(ObjIE_Rakuten) Then
            Call Logout()
            If Login() = False Then
                If ErrCd = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")

                    OrderAllCancelIPOPO = False
                    aErr = "失敗(ログインエラー)"
                    Exit Function

                Else    'ErrCd=1
                    OrderAllCancelIPOPO = False
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If
        End If

        DebugPrint("OrderAllCancelIPOPO R:001", "Log.txt")

        Dim oIE001 As MSHTML.HTMLDocument
        Dim oHref001 As MSHTML.HTMLAnchorElement
        Dim oInput001 As MSHTML.HTMLInputElement
        oIE001 = ObjIE_Rakuten.Document

        Dim oLI001 As MSHTML.HTMLLIElement = Nothing
        oLI001 = oIE001.getElementById("gmenu_domestic_stock")

        For Each oHref001 In oLI001.getElementsByTagName("a")
            If oHref001.innerText = "国内株式" Then
                oHref001.click()
                Exit For
            End If
        Next

        IE_Complete(ObjIE_Rakuten, 0, 0)

        ''''''''''''''''''''''''''''''''''''''''''''''''
        ' 注文メニュー
        ''''''''''''''''''''''''''''''''''''''''''''''''
        Thread.Sleep(1000)
        oLI001 = oIE001.getElementById("nav-sub-menu-order-arrow")

        For Each oHref001 In oLI001.getElementsByTagName("a")
            If oHref001.innerText = "注文" Then
                oHref001.click()
                Exit For
            End If
        Next


        IE_Complete(ObjIE_Rakuten, 0, 0)


        ''''''''''''''''''''''''''''''''''''''''''''''''
        ' 新規公開株式メニュー
        ''''''''''''''''''''''''''''''''''''''''''''''''
        Thread.Sleep(1000)
        For Each oHref001 In oIE001.getElementsByTagName("a")
            If oHref001.innerText = "新規公開株式" Then
                oHref001.click()
                Exit For
            End If
        Next

        IE_Complete(ObjIE_Rakuten, 0, 0)

        ''''''''''''''''''''''''''''''''''''''''''''''''
        ' ブックビル参加・購入メニュー
        ''''''''''''''''''''''''''''''''''''''''''''''''
        Thread.Sleep(1000)
        For Each oHref001 In oIE001.getElementsByTagName("a")
            If oHref001.innerText = "ブックビル参加・購入" Then
                oHref001.click()
                IE_Complete(ObjIE_Rakuten, 0, 0)
                Exit For
            End If
        Next

        ''''''''''''''''''''''''''''''''''''''''''''''''
        ' 取消リンク選択
        ''''''''''''''''''''''''''''''''''''''''''''''''
        DebugPrint("OrderAllCancelIPOPO   R:D002", "Log.txt")

        ' The hrefs are saved as strings before any navigation, because leaving the page replaces
        ' the anchors being enumerated. Storage starts at index 1 and the array's upper bound is
        ' 100. A 101st link raises an index error, which the handler turns into False.
        i = 0
        For Each oHref001 In oIE001.getElementsByTagName("a")
            If oHref001.innerText = "取消" Then
                i = i + 1                   '取消リンク数カウント
                取消Array(i) = oHref001.href    '取消リンクを保存
            End If
        Next

        DebugPrint("OrderAllCancelIPOPO  R:D004", "Log.txt")

        Dim iii As Integer
        iii = i

        ' With no cancel links there is nothing to do. This returns False with aErr 取消無, so
        ' callers must tell this apart from a real failure by aErr.
        If i = 0 Then
            aErr = "取消無"
            OrderAllCancelIPOPO = False
            Exit Function
        End If

        ' Each cancel page is loaded directly from its saved href. The PIN goes into the first
        ' password field, then the first input whose value contains 参加取消 is clicked. If no such
        ' button exists, the loop moves on to the next link silently.
        For m = 1 To iii
            ObjIE_Rakuten.Navigate(取消Array(m))
            IE_Complete(ObjIE_Rakuten, 0, 0)
            oInput001 = oIE001.getElementsByName("password").item(0)
            oInput001.value = g_rakuten_pincode

            DebugPrint("OrderAllCancelIPOPO R:005", "Log.txt")
            For Each oInput001 In oIE001.getElementsByTagName("input")
                If InStr(oInput001.value, "参加取消", vbTextCompare) > 0 Then
                    oInput001.click()
                    IE_Complete(ObjIE_Rakuten, 0, 0)
                    Exit For
                End If
            Next
        Next

        DebugPrint("OrderAllCancelIPOPO R:006", "Log.txt")
        OrderAllCancelIPOPO = True

        Exit Function

' Failure returns False, logs the error, and drops the browser so the next call logs in again.
Err_section:
        OrderAllCancelIPOPO = False
        PutErrorMessage(Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, Reflection.MethodBase.GetCurrentMethod().Name, last_message, Err.Description, aErr)
        On Error GoTo 0
        ObjIE_Rakuten = Nothing


    End Function

End Class
