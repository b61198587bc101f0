' Automates the off-floor distribution (立会外分売) pages of a brokerage site by driving the shared
' Internet Explorer session in ObjIE_Rakuten through MSHTML DOM clicks. Both public functions
' first check that the session still points at the site, logging out and in again if not. They
' then walk the same menu path (国内株式, 注文, 立会外分売), waiting after each click with IE_CompleteM plus
' a one-second sleep and re-reading Document, because each click replaces the page.
' GetTachiaigaibunbaiInfo scrapes the application and schedule tables into CSV-like text, while
' OrderTachiaigaibunbai finds a stock code there, fills and confirms the application form and,
' outside test mode, submits it with the PIN. The error handlers and JumpIPOPOConfirmationPage set
' ObjIE_Rakuten to Nothing, which forces the next call through Login; Option Compare Text makes =,
' Left and InStr comparisons text-based.
Option Compare Text

Partial Public Class ClassRakuten
    Inherits ClassBase

    ''' <summary>
    ''' Passed as the text argument to every IE_CompleteM wait in this file; a return value of 1
    ''' from those waits is reported as a timeout.
    ''' </summary>
    Private Const 確認文 As String = "商号等"

    ''' <summary>
    ''' Acts only when a区分 equals "IPO", compared case-insensitively under Option Compare Text. It
    ''' clicks the first anchor whose text contains ブックビル参加 and waits for the page. Resume Next
    ''' swallows any DOM error so the remaining lines still run.
    ''' </summary>
    Public Sub JumpIPOPOConfirmationPage(ByVal a区分 As String)

        'エラー処理開始
        On Error Resume Next

        If a区分 <> "IPO" Then
            Exit Sub
        End If

        DebugPrint("JumpIPOPOConfirmationPage R:000", "Log.txt")

        Dim obj1 As MSHTML.HTMLDocument

        obj1 = ObjIE_Rakuten.Document

        Dim e As MSHTML.HTMLAnchorElement

        For Each e In obj1.getElementsByTagName("a")
            If InStr(e.innerText, "ブックビル参加") > 0 Then
                e.click()
                IE_Complete(ObjIE_Rakuten, 0, 0)
                Exit For
            End If
        Next

        DebugPrint("JumpIPOPOConfirmationPage R:002", "Log.txt")

        ' Clearing the shared session makes the next GetTachiaigaibunbaiInfo or
        ' OrderTachiaigaibunbai call take its Logout/Login path before navigating.
        ObjIE_Rakuten = Nothing

        'エラー処理復帰
        On Error GoTo 0

    End Sub


    ''' <summary>
    ''' Returns one block per table data row, each headed by a "■■■" line and followed by
    ''' "label,value" lines joined with vbCrLf. It returns "銘柄無し" when neither table has data rows,
    ''' and "" with aErr set when login or a page wait fails.
    ''' </summary>
    Public Function GetTachiaigaibunbaiInfo(ByRef aErr As String) As String

        'エラー処理開始
        On Error GoTo ErrHandler

        ' Reset here so that, after a failed Login, a value still 0 is reported as a login error
        ' and anything else as a timeout.
        ErrCd = 0
        Dim r As Integer
        Dim n As Integer
        Dim i As Integer
        Dim obj1 As MSHTML.HTMLDocument
        Dim obj2 As MSHTML.HTMLAnchorElement
        Dim objt As MSHTML.HTMLTable
        Dim objtr As MSHTML.HTMLTableRow
        Dim objtd As MSHTML.HTMLTableCell
        Dim rslt As String
        Dim rslt2 As String
        Dim objListCol As MSHTML.HTMLLIElement = Nothing
        Dim a1 As Integer, b1 As Integer

        GetTachiaigaibunbaiInfo = ""
        aErr = ""

        DebugPrint("GetTachiaigaibunbaiInfo R:000", "Log.txt")

        'エラー無視
        On Error Resume Next

        ' Under Resume Next a missing or broken session does not raise; if the current URL lacks
        ' the site's host text, the session is dropped so the re-login branch below runs.
        obj1 = ObjIE_Rakuten.Document

        If InStr(obj1.url, "rakuten-sec") = 0 Then
            ObjIE_Rakuten = Nothing
        End If

        'エラー処理復帰
        On Error GoTo 0

        'エラー処理開始
        On Error GoTo ErrHandler

        If ObjIE_Rakuten Is Nothing Or IsDBNull(ObjIE_Rakuten) Then

            ' Logout runs before Login so the re-login starts from a fresh state whether the
            ' session was cleared or pointed elsewhere.
            Logout()

            If Not Login() Then

                If ErrCd = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbCritical Or CType(&H40000, MsgBoxStyle), "")
                    GetTachiaigaibunbaiInfo = ""
                    aErr = "失敗(ログインエラー)"
                    Exit Function

                Else
                    GetTachiaigaibunbaiInfo = ""
                    aErr = "失敗(IE TimeOut)"
                    Exit Function

                End If

            End If

        End If

        ' r is only passed by reference to anchorButtonClick; its value is not inspected
        ' afterwards.
        r = 0

        DebugPrint("GetTachiaigaibunbaiInfo R:001", "Log.txt")

        obj1 = ObjIE_Rakuten.Document
        ' If the menu element is not found, objListCol is Nothing and the For Each raises, so
        ' control goes to ErrHandler.
        objListCol = obj1.getElementById("gmenu_domestic_stock")
        For Each obj2 In objListCol.GetElementsByTagName("a")
            If obj2.innerText = "国内株式" Then
                obj2.Click()
                Exit For
            End If
        Next

        'IE Complete
        If IE_CompleteM(ObjIE_Rakuten, 確認文, 10, 10000) = 1 Then
            GetTachiaigaibunbaiInfo = ""
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If

        ' Extra fixed pause after the wait, before the new Document is read.
        System.Threading.Thread.Sleep(1000)

        obj1 = ObjIE_Rakuten.Document
        objListCol = obj1.getElementById("nav-sub-menu-order-arrow")
        For Each obj2 In objListCol.GetElementsByTagName("a")
            If obj2.innerText = "注文" Then
                obj2.Click()
                Exit For
            End If
        Next

        'IE Complete
        IE_Complete(ObjIE_Rakuten, 0, 0)

        'IE Complete
        If IE_CompleteM(ObjIE_Rakuten, 確認文, 10, 10000) = 1 Then
            GetTachiaigaibunbaiInfo = ""
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If

        System.Threading.Thread.Sleep(1000)

        obj1 = ObjIE_Rakuten.Document
        anchorButtonClick(obj1, "text", "立会外分売", r)

        'IE Complete
        If IE_CompleteM(ObjIE_Rakuten, 確認文, 10, 10000) = 1 Then
            GetTachiaigaibunbaiInfo = ""
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If

        System.Threading.Thread.Sleep(1000)

        obj1 = ObjIE_Rakuten.Document
        ' a1 counts rows so the first row, the header, is skipped. It is not reset between
        ' matching tables in this loop. b1 becomes 1 for any data row in either table and decides
        ' the "銘柄無し" result.
        a1 = 0
        b1 = 0

        For Each objt In obj1.getElementsByTagName("table")
            ' The application table is recognised by the first four characters of its trimmed
            ' text.
            If Left(trimx(objt.innerText, 0), 4) = "申込銘柄" Then
                For Each objtr In objt.getElementsByTagName("tr")
                    a1 = a1 + 1
                    If a1 > 1 Then
                        b1 = 1
                        ' Cells are zero-based and cell 0 is not read here. Cell 1 holds the name
                        ' on its first line and "code market" on the next. For "Name\r\n1234
                        ' Market", the three cutoff calls give Name, 1234 and Market.
                        objtd = objtr.getElementsByTagName("td").item(1)
                        rslt = Trim(objtd.innerText)
                        rslt2 = cutoff(rslt, "", vbCrLf, 1, 0, 0)
                        ' Values that may contain commas, such as names, prices and quantities,
                        ' are wrapped in double quotes so they stay one field.
                        GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo & "■■■" & vbCrLf & "銘柄名,""" & rslt2 & """" & vbCrLf
                        GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo & "銘柄コード," & cutoff(Trim(objtd.innerText), vbCrLf, " ", 1, 0, 0) & vbCrLf
                        GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo & "市場," & cutoff(Trim(objtd.innerText), " ", "", 1, 0, 0) & vbCrLf
                        objtd = objtr.getElementsByTagName("td").item(2)
                        rslt = Trim(objtd.innerText)
                        rslt2 = cutoff(rslt, "", vbCrLf, 1, 0, 0)
                        GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo & "分売実施日," & rslt2 & vbCrLf
                        ' The price is taken from the text after a blank line (two vbCrLf) in cell
                        ' 2, while the date is the text before the first line break.
                        GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo & "分売価格［円］,""" & cutoff(Trim(objtd.innerText), vbCrLf & vbCrLf, "", 1, 0, 0) & """" & vbCrLf
                        objtd = objtr.getElementsByTagName("td").item(3)
                        GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo & "前日終値［円］,""" & Trim(objtd.innerText) & """" & vbCrLf
                        objtd = objtr.getElementsByTagName("td").item(4)
                        GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo & "割引率,""" & Trim(objtd.innerText) & """" & vbCrLf
                        objtd = objtr.getElementsByTagName("td").item(5)
                        ' Cell 5 carries two values: the unit quantity before the line break and
                        ' the upper limit after it.
                        rslt = Trim(objtd.innerText)
                        rslt2 = cutoff(rslt, "", vbCrLf, 1, 0, 0)
                        GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo & "申込単位数量,""" & rslt2 & """" & vbCrLf
                        rslt = Trim(objtd.innerText)
                        rslt2 = cutoff(rslt, vbCrLf, "", 1, 0, 0)
                        GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo & "申込上限数量,""" & rslt2 & """" & vbCrLf
                        objtd = objtr.getElementsByTagName("td").item(6)
                        GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo & "分売数量,""" & Trim(objtd.innerText) & """" & vbCrLf
                        objtd = objtr.getElementsByTagName("td").item(7)
                        ' Cell 7 splits the same way: the start date on the first line and the end
                        ' date and time after the break.
                        rslt = Trim(objtd.innerText)
                        rslt2 = cutoff(rslt, "", vbCrLf, 1, 0, 0)
                        GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo & "受付開始日," & rslt2 & vbCrLf
                        GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo & "受付終了日時," & cutoff(Trim(objtd.innerText), vbCrLf, "", 1, 0, 0) & vbCrLf
                    End If
                Next

            End If
        Next

        ' Reset so the schedule table's header row is skipped too. b1 is kept, so rows from either
        ' table count.
        a1 = 0

        For Each objt In obj1.getElementsByTagName("table")
            ' In the schedule table the stock cell is item 0. Its rows yield a planned date and 業種
            ' instead of price and acceptance fields.
            If Left(trimx(objt.innerText, 0), 9) = "銘柄分売実施予定日" Then
                For Each objtr In objt.getElementsByTagName("tr")
                    a1 = a1 + 1
                    If a1 > 1 Then
                        b1 = 1
                        objtd = objtr.getElementsByTagName("td").item(0)

                        rslt = Trim(objtd.innerText)
                        rslt2 = cutoff(rslt, "", vbCrLf, 1, 0, 0)
                        GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo & "■■■" & vbCrLf & "銘柄名,""" & rslt2 & """" & vbCrLf
                        GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo & "銘柄コード," & cutoff(Trim(objtd.innerText), vbCrLf, " ", 1, 0, 0) & vbCrLf
                        GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo & "市場," & cutoff(Trim(objtd.innerText), " ", "", 1, 0, 0) & vbCrLf
                        objtd = objtr.getElementsByTagName("td").item(1)
                        GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo & "分売実施予定日," & Trim(objtd.innerText) & vbCrLf
                        objtd = objtr.getElementsByTagName("td").item(2)
                        rslt = Trim(objtd.innerText)
                        rslt2 = cutoff(rslt, "", vbCrLf, 1, 0, 0)
                        GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo & "申込単位数量,""" & rslt2 & """" & vbCrLf
                        rslt = Trim(objtd.innerText)
                        rslt2 = cutoff(rslt, vbCrLf, "", 1, 0, 0)
                        GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo & "申込上限数量,""" & rslt2 & """" & vbCrLf
                        objtd = objtr.getElementsByTagName("td").item(3)
                        GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo & "分売数量,""" & Trim(objtd.innerText) & """" & vbCrLf
                        objtd = objtr.getElementsByTagName("td").item(4)
                        GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo & "業種," & Trim(objtd.innerText) & vbCrLf
                    End If

                Next

            End If
        Next

        If b1 = 0 Then
            GetTachiaigaibunbaiInfo = "銘柄無し"
        End If

        aErr = ""

        Exit Function

' Returns "" and reports through PutErrorMessage with this class and method name taken by
' reflection. It then drops the session so the next call logs in again.
ErrHandler:
        GetTachiaigaibunbaiInfo = ""

        PutErrorMessage(System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodInfo.GetCurrentMethod().Name, last_message, Err.Description, aErr)

        'エラー処理復帰
        On Error GoTo 0
        ObjIE_Rakuten = Nothing

    End Function

    ''' <summary>
    ''' Returns "成功" after a real submission and "テスト成功" when m_option_Testmode stops at the
    ''' confirmation page. Otherwise it returns "" with the reason in aErr. Flags: c1 means the
    ''' application table has rows, d1 means aCode matched there, e1 means its 申込 link was clicked,
    ''' f1 means the schedule table has rows, and b1 means aCode matched in the schedule.
    ''' </summary>
    Public Function OrderTachiaigaibunbai(ByVal aCode As String, ByVal a株数 As Integer, ByRef aErr As String) As String

        'エラー処理開始
        On Error GoTo ErrHandler

        Dim b As Integer
        Dim p As String
        Dim r As Integer
        Dim obj1 As MSHTML.HTMLDocument
        Dim obj2 As MSHTML.HTMLAnchorElement
        Dim obj3 As MSHTML.HTMLInputElement
        Dim objt As MSHTML.HTMLTable
        Dim objtr As MSHTML.HTMLTableRow
        Dim objtd As MSHTML.HTMLTableCell
        Dim obj4 As MSHTML.HTMLSpanElement

        Dim rslt As String
        Dim objListCol As MSHTML.HTMLLIElement = Nothing
        Dim a1 As Integer, b1 As Integer, c1 As Integer, d1 As Integer, e1 As Integer, f1 As Integer

        OrderTachiaigaibunbai = ""
        ErrCd = 0
        aErr = ""

        DebugPrint("ordertachiaigaibunbai R:000", "Log.txt")

        'エラー無視
        On Error Resume Next

        obj1 = ObjIE_Rakuten.Document

        If InStr(obj1.url, "rakuten-sec") = 0 Then
            ObjIE_Rakuten = Nothing
        End If

        'エラー処理復帰
        On Error GoTo 0

        'エラー処理開始
        On Error GoTo ErrHandler

        If ObjIE_Rakuten Is Nothing Or IsDBNull(ObjIE_Rakuten) Then

            Logout()

            If Not Login() Then

                If ErrCd = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbCritical Or CType(&H40000, MsgBoxStyle), "")
                    OrderTachiaigaibunbai = ""
                    aErr = "失敗(ログインエラー)"
                    Exit Function

                Else
                    OrderTachiaigaibunbai = ""
                    aErr = "失敗(IE TimeOut)"
                    Exit Function

                End If

            End If

        End If

        r = 0

        DebugPrint("ordertachiaigaibunbai R:001", "Log.txt")

        obj1 = ObjIE_Rakuten.Document
        objListCol = obj1.getElementById("gmenu_domestic_stock")
        For Each obj2 In objListCol.GetElementsByTagName("a")
            If obj2.innerText = "国内株式" Then
                obj2.Click()
                Exit For
            End If
        Next

        'IE Complete
        If IE_CompleteM(ObjIE_Rakuten, 確認文, 10, 10000) = 1 Then
            OrderTachiaigaibunbai = ""
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If

        System.Threading.Thread.Sleep(1000)

        obj1 = ObjIE_Rakuten.Document
        objListCol = obj1.getElementById("nav-sub-menu-order-arrow")
        For Each obj2 In objListCol.GetElementsByTagName("a")
            If obj2.innerText = "注文" Then
                obj2.Click()
                Exit For
            End If
        Next

        'IE Complete
        If IE_CompleteM(ObjIE_Rakuten, 確認文, 10, 10000) = 1 Then
            OrderTachiaigaibunbai = ""
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If

        System.Threading.Thread.Sleep(1000)

        obj1 = ObjIE_Rakuten.Document
        anchorButtonClick(obj1, "text", "立会外分売", r)

        'IE Complete
        If IE_CompleteM(ObjIE_Rakuten, 確認文, 10, 10000) = 1 Then
            OrderTachiaigaibunbai = ""
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If

        System.Threading.Thread.Sleep(1000)

        obj1 = ObjIE_Rakuten.Document
        a1 = 0
        c1 = 0
        d1 = 0
        e1 = 0
        f1 = 0
        b1 = 0

        For Each objt In obj1.getElementsByTagName("table")
            If Left(trimx(objt.innerText, 0), 4) = "申込銘柄" Then
                For Each objtr In objt.getElementsByTagName("tr")
                    a1 = a1 + 1
                    If a1 > 1 Then
                        c1 = 1
                        objtd = objtr.getElementsByTagName("td").item(1)
                        rslt = objtd.innerText
                        ' The code is the text between the first line break and the space in cell
                        ' 1, compared with aCode under Option Compare Text.
                        If cutoff(rslt, vbCrLf, " ", 1, 0, 0) = aCode Then
                            d1 = 1
                            objtd = objtr.getElementsByTagName("td").item(0)
                            ' Cell 0 of the matched row carries the row's status; 申込済 there ends
                            ' the call before anything is clicked.
                            If InStr(objtd.innerText, "申込済", vbTextCompare) > 0 Then
                                OrderTachiaigaibunbai = ""
                                aErr = "失敗(申込済)"
                                Exit Function
                            End If

                            ' Only the row's first anchor is considered, and it is clicked only if
                            ' its text is exactly 申込. Otherwise e1 stays 0 and the later check
                            ' reports that applications are not being accepted.
                            obj2 = objtr.getElementsByTagName("a").item(0)

                            If obj2 IsNot Nothing AndAlso obj2.innerText = "申込" Then

                                obj2.Click()

                                'IE Complete
                                If IE_CompleteM(ObjIE_Rakuten, 確認文, 10, 10000) = 1 Then
                                    OrderTachiaigaibunbai = ""
                                    aErr = "失敗(IE TimeOut)"
                                    Exit Function
                                End If

                                System.Threading.Thread.Sleep(1000)
                                ' The form page replaces the list, so obj1 is re-read here before
                                ' the heading check below uses it.
                                obj1 = ObjIE_Rakuten.Document
                                e1 = 1
                                Exit For
                            End If

                        End If
                    End If
                Next

                ' d1 is set as soon as the code matches, with or without a link, so the search
                ' stops at the first matching table.
                If d1 = 1 Then
                    Exit For
                End If

            End If
        Next

        ' The schedule table is searched only when the code was not in the application table, to
        ' tell "not yet open" apart from "not handled".
        If d1 = 0 Then

            a1 = 0

            For Each objt In obj1.getElementsByTagName("table")
                If Left(trimx(objt.innerText, 0), 9) = "銘柄分売実施予定日" Then
                    For Each objtr In objt.getElementsByTagName("tr")
                        a1 = a1 + 1
                        If a1 > 1 Then
                            f1 = 1
                            objtd = objtr.getElementsByTagName("td").item(0)
                            rslt = objtd.innerText
                            If cutoff(rslt, vbCrLf, " ", 1, 0, 0) = aCode Then
                                b1 = 1
                                Exit For
                            End If
                        End If
                    Next

                End If
            Next

        End If

        ' The order of checks matters. If the code is only in the schedule, the result is 申込受付前.
        ' If neither table has rows, it is 取扱中の銘柄なし. If the code matched but no link was clicked,
        ' it is 現在申込を受付けていません. If rows exist but the code matches nowhere, it is 指定銘柄の取扱なし.
        If b1 = 1 Then
            OrderTachiaigaibunbai = ""
            aErr = "失敗(申込受付前)"
            Exit Function
        End If

        If c1 = 0 And f1 = 0 Then
            OrderTachiaigaibunbai = ""
            aErr = "失敗(取扱中の銘柄なし)"
            Exit Function
        ElseIf d1 = 1 And e1 = 0 Then
            OrderTachiaigaibunbai = ""
            aErr = "失敗(現在申込を受付けていません)"
            Exit Function
        ElseIf d1 = 0 And b1 = 0 Then
            OrderTachiaigaibunbai = ""
            aErr = "失敗(指定銘柄の取扱なし)"
            Exit Function
        End If

        ' The form page is confirmed by its heading text before any field is filled.
        b = InStr(obj1.body.innerText, "立会外分売（分売申込 / 受付）")
        If b = 0 Then
            OrderTachiaigaibunbai = ""
            aErr = "失敗(申込画面遷移エラー)"
            Exit Function
        End If

        ' The requested share count goes into the input named appValue.
        InputData(obj1, "name", "appValue", a株数, r)

        ' Clicks the first element named accountCd. If there is none, obj3 is Nothing and the
        ' click raises into ErrHandler.
        obj3 = obj1.getElementsByName("accountCd").item(0)
        obj3.Click()

        For Each obj3 In obj1.getElementsByTagName("input")
            ' The button value contains a full-width space; Trim removes only outer spaces, so
            ' that inner space must match exactly.
            If Trim(obj3.value) = "確　認" Then
                obj3.Click()
                Exit For
            End If
        Next

        'IE Complete
        If IE_CompleteM(ObjIE_Rakuten, 確認文, 10, 10000) = 1 Then
            OrderTachiaigaibunbai = ""
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If

        System.Threading.Thread.Sleep(1000)

        obj1 = ObjIE_Rakuten.Document
        ' Known validation messages on the result page are mapped to specific reasons before the
        ' generic checks.
        b = InStr(obj1.body.innerText, "数量は、売買単位で割りきれる数値を入力してください")
        If b > 0 Then
            OrderTachiaigaibunbai = ""
            aErr = "失敗(単元エラー)"
            Exit Function
        End If

        b = InStr(obj1.body.innerText, "申込上限数量以下の数値を入力してください")
        If b > 0 Then
            OrderTachiaigaibunbai = ""
            aErr = "失敗(最大上限数量オーバー)"
            Exit Function
        End If

        b = InStr(obj1.body.innerText, "お客様の買付余力が不足しています")
        If b > 0 Then
            OrderTachiaigaibunbai = ""
            aErr = "失敗(資金不足)"
            Exit Function
        End If

        p = ""

        ' p keeps the text of the last span with id err_msg, because the loop does not exit. It is
        ' used only when the confirmation heading is missing.
        For Each obj4 In obj1.getElementsByTagName("span")
            If obj4.id = "err_msg" Then
                p = obj4.innerText
            End If
        Next

        b = InStr(obj1.body.innerText, "立会外分売（分売申込 / 確認）")
        If b = 0 Then
            If p <> "" Then
                OrderTachiaigaibunbai = ""
                aErr = "失敗(" & p & ")"
                Exit Function
            End If

            OrderTachiaigaibunbai = ""
            aErr = "失敗(注文条件エラー)"
            Exit Function
        End If

        ' In test mode the flow ends at the confirmation page, with no PIN entered and nothing
        ' submitted.
        If m_option_Testmode = False Then

            InputData(obj1, "name", "password", g_rakuten_pincode, r)

            For Each obj3 In obj1.getElementsByTagName("input")
                If Trim(obj3.value) = "申　込" Then
                    obj3.Click()
                    Exit For
                End If
            Next

            'IE Complete
            If IE_CompleteM(ObjIE_Rakuten, 確認文, 10, 10000) = 1 Then
                OrderTachiaigaibunbai = ""
                aErr = "失敗(IE TimeOut)"
                Exit Function
            End If

            System.Threading.Thread.Sleep(1000)

            obj1 = ObjIE_Rakuten.Document
            b = InStr(obj1.body.innerText, "暗証番号が間違っています。")
            If b > 0 Then
                OrderTachiaigaibunbai = ""
                aErr = "失敗(暗証番号エラー)"
                Exit Function
            End If

            p = ""

            For Each obj4 In obj1.getElementsByTagName("span")
                If obj4.id = "err_msg" Then
                    p = obj4.innerText
                End If
            Next

            ' Success is judged only by the acceptance sentence in the page body. Without it, a
            ' shown err_msg text is returned, or else a generic acceptance error.
            b = InStr(obj1.body.innerText, "立会外分売申込を受け付けました")
            If b = 0 Then
                If p <> "" Then
                    OrderTachiaigaibunbai = ""
                    aErr = "失敗(" & p & ")"
                    Exit Function
                End If

                OrderTachiaigaibunbai = ""
                aErr = "失敗(申込受付エラー)"
                Exit Function
            End If

            b = InStr(obj1.body.innerText, "立会外分売申込を受け付けました")
            If b = 0 Then
                OrderTachiaigaibunbai = ""
                aErr = "失敗(申込受付エラー)"
                Exit Function
            End If
            OrderTachiaigaibunbai = "成功"

        Else
            OrderTachiaigaibunbai = "テスト成功"
        End If

        Exit Function

' Same cleanup as in GetTachiaigaibunbaiInfo: empty result, an error report via PutErrorMessage,
' and the session dropped so the next call logs in again.
ErrHandler:
        OrderTachiaigaibunbai = ""

        PutErrorMessage(System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodInfo.GetCurrentMethod().Name, last_message, Err.Description, aErr)

        'エラー処理復帰
        On Error GoTo 0
        ObjIE_Rakuten = Nothing

    End Function

    Public Function OrderAllCancelTachiaigaibunbai(ByRef aErr As String) As Boolean

        Dim r As Integer
        Dim obj1 As MSHTML.HTMLDocument
        Dim obj2 As MSHTML.HTMLAnchorElement

        OrderAllCancelTachiaigaibunbai = False

    End Function

End Class
