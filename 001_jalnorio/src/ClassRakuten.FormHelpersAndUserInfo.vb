' Drives a logged-in Internet Explorer session on the brokerage site to read the status of
' off-floor distribution (立会外分売) orders, and supplies helpers for order forms and page polling.
' GetTachiaigaibunbaiSubscribeStatus reuses ObjIE_Rakuten only while its document URL still
' contains the site's domain text; otherwise it logs out and logs in again. It then clicks through
' the menus, and after each click it waits with IE_CompleteM and sleeps one second. It turns the
' order table into one text line per order. The helpers report 0 for success and 1 for failure or
' timeout. The credentials are Shared, so every instance sees the latest SetUserInfo values.
Option Compare Text

Partial Public Class ClassRakuten
    Inherits ClassBase

    Private Delegate Function D_EnumChildWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As IntPtr
    ''' <summary>
    ''' Shared across all instances; the last call to SetUserInfo overwrites them for every caller.
    ''' </summary>
    Protected Shared m_userid As String
    Protected Shared m_pass As String
    Protected Shared m_pin As String

    Public Function GetTachiaigaibunbaiSubscribeStatus(ByRef aErr As String) As String

        Dim htdoc As MSHTML.HTMLDocument
        Dim i As Integer, n As Integer
        Dim anchor As MSHTML.HTMLAnchorElement
        Dim htTable As MSHTML.HTMLTable
        Dim htTR As MSHTML.HTMLTableRow
        Dim htTD As MSHTML.HTMLTableCell
        Dim Meigara As String

        Dim KabusuuJyochuya As String, KabusuuKakuteiya As String, Joukyou As String

        Dim htObj As MSHTML.HTMLLIElement = Nothing

        On Error GoTo Errtrap

        ErrCd = 0
        ' Every early timeout exit below relies on this empty result, so a failure never returns
        ' partial order lines.
        GetTachiaigaibunbaiSubscribeStatus = ""
        aErr = ""

        DebugPrint("GetTachiaigaibunbaiSubscribeStatus R:000", "Log.txt")


        ' Any error while reading the current document is ignored here; if the URL lacks the
        ' domain text, the browser object is cleared so the block below forces a fresh login.
        On Error Resume Next
        htdoc = ObjIE_Rakuten.Document
        If InStr(htdoc.url, "rakuten-sec", vbTextCompare) = 0 Then
            ObjIE_Rakuten = Nothing
        End If
        On Error GoTo 0

        On Error GoTo Errtrap

        If ObjIE_Rakuten Is Nothing Or IsDBNull(ObjIE_Rakuten) = True Then

            Logout()

            If Login() = False Then

                ' If Login failed without setting ErrCd, it is reported as a login error; a
                ' nonzero code is reported as a browser timeout.
                If ErrCd = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                    GetTachiaigaibunbaiSubscribeStatus = ""
                    aErr = "失敗(ログインエラー)"
                    Exit Function
                End If

                GetTachiaigaibunbaiSubscribeStatus = ""
                aErr = "失敗(IE TimeOut)"
                Exit Function
            End If

        End If

        n = 0

        DebugPrint("GetTachiaigaibunbaiSubscribeStatus R:001", "Log.txt")

        htdoc = ObjIE_Rakuten.Document

        ' If the menu element is missing, the resulting error jumps to Errtrap, which clears the
        ' browser object so the next call logs in again.
        htObj = htdoc.getElementById("gmenu_domestic_stock")

        For Each anchor In htObj.getElementsByTagName("a")
            If anchor.innerText = "国内株式" Then
                anchor.click()
                Exit For
            End If
        Next

        ' IE_CompleteM returning 1 is treated as a page-load timeout; the same check follows every
        ' navigation click below.
        If IE_CompleteM(ObjIE_Rakuten, 確認文, 10, 10000) = 1 Then
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If

        System.Threading.Thread.Sleep(1000)

        htdoc = ObjIE_Rakuten.Document
        htObj = htdoc.getElementById("nav-sub-menu-order-arrow")

        For Each anchor In htObj.getElementsByTagName("a")
            If anchor.innerText = "注文" Then
                anchor.click()
                Exit For
            End If
        Next

        If IE_CompleteM(ObjIE_Rakuten, 確認文, 10, 10000) = 1 Then
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If

        System.Threading.Thread.Sleep(1000)

        htdoc = ObjIE_Rakuten.Document
        ' 国内株式ーー立会外分売をクリック
        anchorButtonClick(htdoc, "text", "立会外分売", n)

        If IE_CompleteM(ObjIE_Rakuten, 確認文, 10, 10000) = 1 Then
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If

        System.Threading.Thread.Sleep(1000)

        htdoc = ObjIE_Rakuten.Document
        ' 国内株式ーー立会外分売ーー注文照会・取消をクリック
        anchorButtonClick(htdoc, "text", "注文照会・取消", n)

        If IE_CompleteM(ObjIE_Rakuten, 確認文, 10, 10000) = 1 Then
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If

        System.Threading.Thread.Sleep(1000)


        htdoc = ObjIE_Rakuten.Document
        ' 一覧表の分析

        i = 0

        ' Only tables whose trimmed text starts with 注文番号 are parsed; i is not reset per table, so
        ' only the very first row overall is skipped as a header.
        For Each htTable In htdoc.getElementsByTagName("table")
            If Left(trimx(htTable.innerText, 0), 4) = "注文番号" Then

                For Each htTR In htTable.getElementsByTagName("tr")

                    i = i + 1
                    If i > 1 Then

                        ' Cells are read by position: 1 is the status, 2 the name (cut at the line
                        ' break), and 4 the quantities.
                        htTD = htTR.getElementsByTagName("td").item(2)
                        Meigara = cutoff(htTD.innerText, vbCrLf, " ", 1, 0, 0)

                        htTD = htTR.getElementsByTagName("td").item(1)
                        Joukyou = Trim(htTD.innerText)

                        htTD = htTR.getElementsByTagName("td").item(4)
                        ' The same cell is cut with two different start markers, empty and vbCrLf,
                        ' both ending at " 株". This yields the ordered count and then the executed
                        ' count, with commas removed.
                        KabusuuJyochuya = Replace(trimx(cutoff(Trim(htTD.innerText), "", " 株", 1, 0, 0), 0), ",", "", 1, -1, vbTextCompare)
                        KabusuuKakuteiya = Replace(trimx(cutoff(Trim(htTD.innerText), vbCrLf, " 株", 1, 0, 0), 0), ",", "", 1, -1, vbTextCompare)

                        '  株数：　執行中なら執行中の数量 キャンセルしたら0
                        '  約定単価：　約定があればそこに平均単価
                        '  約定済数量：　約定があればそこに約定済数量
                        If Joukyou = "執行中" Then
                            Joukyou = "申込中"
                            GetTachiaigaibunbaiSubscribeStatus = GetTachiaigaibunbaiSubscribeStatus & Meigara & "," & Joukyou & "," & KabusuuJyochuya & "株" & vbCrLf
                        ElseIf InStr(Joukyou, "取消済", vbTextCompare) > 0 Then
                            ' 約定済数量=0
                        ElseIf Joukyou = "出来ず" Then
                            Joukyou = "失効"
                            GetTachiaigaibunbaiSubscribeStatus = GetTachiaigaibunbaiSubscribeStatus & Meigara & ",失効" & vbCrLf
                        Else
                            If KabusuuJyochuya = KabusuuKakuteiya Then
                                ' 全量約定
                                Joukyou = "約定済"
                                GetTachiaigaibunbaiSubscribeStatus = GetTachiaigaibunbaiSubscribeStatus & Meigara & "," & Joukyou & "," & KabusuuKakuteiya & "株" & vbCrLf
                            Else
                                ' 一部約定
                                Joukyou = "部分約定"
                                GetTachiaigaibunbaiSubscribeStatus = GetTachiaigaibunbaiSubscribeStatus & Meigara & "," & Joukyou & "," & KabusuuKakuteiya & "/" & KabusuuJyochuya & "株" & vbCrLf
                            End If

                        End If
                    End If

                Next

            End If
        Next

        aErr = ""
        Exit Function

Errtrap:

        ' Any runtime error discards the collected lines, logs the method name and message, and
        ' drops the browser object.
        GetTachiaigaibunbaiSubscribeStatus = ""

        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName _
                        , System.Reflection.MethodBase.GetCurrentMethod.Name _
                        , last_message _
                        , Err.Description, aErr)

        On Error GoTo 0
        ObjIE_Rakuten = Nothing
    End Function




    ''' <summary>
    ''' Sets the order-expiry dropdown. 種類 = 1 targets execCondCd/ordValDate, and any other value
    ''' targets the setExecCondCd/setOrdValDate pair. errsw returns 0 on success and 1 when the
    ''' value is unrecognised or no matching date option exists.
    ''' </summary>
    Public Sub 期間指定(ByVal htdoc As MSHTML.HTMLDocument, ByVal 注文期限 As String, _
                        ByVal 種類 As Integer, ByRef errsw As Integer)

        Dim SELECT1 As MSHTML.HTMLSelectElement = Nothing
        Dim option1 As MSHTML.HTMLOptionElement
        Dim execCondCd As String, ordValDate As String

        errsw = 0

        ' 期間指定

        If 種類 = 1 Then
            execCondCd = "execCondCd"  '期間指定
            ordValDate = "ordValDate"  ' 有効期限
        Else
            execCondCd = "setExecCondCd"  '期間指定
            ordValDate = "setOrdValDate"  ' 有効期限
        End If

        SELECT1 = htdoc.all.item(execCondCd)

        If 注文期限 = "" Or 注文期限 = "本日中" Then
            ' 本日中
            SELECT1.value = "1"
        ElseIf 注文期限 = "今週中" Then
            ' 今週中
            SELECT1.value = "2"
        ElseIf IsNumeric(注文期限) Then
            ' 期間指定

            SELECT1.value = "5"

            ' The pause gives the page time to react to the mode change before the date list is
            ' read.
            System.Threading.Thread.Sleep(m_option_sleep)

            SELECT1 = htdoc.all.item(ordValDate)

            For Each option1 In SELECT1.getElementsByTagName("option")

                If Replace(option1.value, "-", "", 1, -1, vbTextCompare) = 注文期限 Then
                    option1.selected = True
                    System.Threading.Thread.Sleep(m_option_sleep)
                    Exit Sub
                End If

            Next

            errsw = 1

        Else
            errsw = 1
        End If

    End Sub


    ''' <summary>
    ''' Selects the account radio button. Only "", 特定 and 一般 are accepted, and anything else leaves
    ''' errsw at 1. Only the first row whose text starts with 口座 is examined; if no such row exists,
    ''' errsw stays 1.
    ''' </summary>
    Public Sub 口座指定(ByVal htdoc As MSHTML.HTMLDocument, ByVal 口座 As String, ByRef errsw As Integer)

        Dim tr As MSHTML.HTMLTableRow


        errsw = 1

        If 口座 <> "" And 口座 <> "特定" And 口座 <> "一般" Then
            errsw = 1
            Exit Sub
        End If

        ' 口座をセット

        For Each tr In htdoc.getElementsByTagName("tr")
            If Left(trimx(tr.innerText, 0), 2) = "口座" Then
                ' When the row offers a 特定 label, input 0 is taken as 特定 and input 1 as 一般; an
                ' empty request succeeds without clicking.
                If InStr(trimx(tr.innerHTML, 0), ">特定<", vbTextCompare) > 0 Then

                    If 口座 = "特定" Then
                        CType(tr.getElementsByTagName("input").item(0), MSHTML.HTMLInputElement).click()
                        errsw = 0
                        Exit For
                    ElseIf 口座 = "一般" Then
                        CType(tr.getElementsByTagName("input").item(1), MSHTML.HTMLInputElement).click()
                        errsw = 0
                        Exit For
                    End If

                    errsw = 0
                    Exit For

                Else

                    ' Without a 特定 option, only a request for 特定 fails; 一般 or empty succeed
                    ' without any click.
                    If 口座 = "特定" Then
                        errsw = 1
                        Exit For
                    End If

                    errsw = 0
                    Exit For

                End If


            End If
        Next

    End Sub


    ''' <summary>
    ''' Polls until some anchor's outerHTML contains kw, returning 0, or until m_option_timeout
    ''' milliseconds pass, returning 1. Both sides are lowercased, stripped of double quotes and
    ''' narrowed to half-width. The loop spins without sleeping. Because Like is used, characters
    ''' such as ?, # or [ in kw act as wildcards.
    ''' </summary>
    Function WaitAnchorTag(ByVal htdoc As MSHTML.HTMLDocument, ByVal kw As String) As Integer

        Dim kw2 As String
        Dim c As MSHTML.HTMLAnchorElement
        Dim a As Integer

        kw2 = StrConv(Replace(LCase(kw), """", ""), vbNarrow)

        a = Environment.TickCount

        Do
            For Each c In htdoc.getElementsByTagName("a")

                If StrConv(Replace(LCase(c.outerHTML), """", ""), vbNarrow) Like "*" & kw2 & "*" Then
                    Return 0
                End If

            Next

            If m_option_timeout < (Environment.TickCount - a) Then
                Return 1
            End If

        Loop

    End Function

    Function WaitInputTag(ByVal htdoc As MSHTML.HTMLDocument, ByVal kw As String) As Integer

        Dim kw2 As String
        Dim c As MSHTML.HTMLInputElement
        Dim a As Integer

        kw2 = StrConv(Replace(LCase(kw), """", ""), vbNarrow)

        a = Environment.TickCount

        Do

            ' Behaves the same as WaitAnchorTag, but scans input elements instead of anchors.
            For Each c In htdoc.getElementsByTagName("Input")

                If StrConv(Replace(LCase(c.outerHTML), """", ""), vbNarrow) Like "*" & kw2 & "*" Then
                    Return 0
                End If

            Next

            If m_option_timeout < (Environment.TickCount - a) Then
                Return 1
            End If

        Loop

    End Function

    ''' <summary>
    ''' Stores the credentials in the Shared fields; the values are not checked.
    ''' </summary>
    Public Sub SetUserInfo(ByVal id As String, ByVal pass As String, ByVal pin As String)

        m_userid = id
        m_pass = pass
        m_pin = pin

    End Sub


End Class
