' Drives a browser session on a brokerage web site through its HTML DOM. It applies for an
' off-floor distribution (立会外分売) purchase and lists the status of such applications, and it also
' has menu-position and form helpers. Both main routines share ObjIE_livestarPCN. Each first drops
' a browser that is not on the expected host and logs in again. Each then clicks menu links found
' by their alt text, waits with IE_CompleteL, re-reads Document and checks the page text. Failures
' come back as an empty result, with a "失敗(...)" reason in aErr.
Option Compare Text

Imports SHDocVw
Imports MSHTML

Partial Public Class ClassLivestarPCN : Inherits ClassBase

  ''' <summary>
  ''' Returns "成功" once the site accepts the order, and "テスト成功" when m_option_Testmode stops it at
  ''' the confirmation page. Any failure returns "" with the reason in aErr. Steps run in a fixed
  ''' order: session check, cash menu, distribution list, the row for aCode, quantity entry,
  ''' confirmation, then PIN and submit.
  ''' </summary>
  Public Function OrderTachiaigaibunbai(aCode As String, a株数 As Integer, ByRef aErr As String) As String
    OrderTachiaigaibunbai = ""

    ' Cleared so that the check after a failed Login() does not see a value left over from an
    ' earlier call.
    timeout_flag = 0

    aErr = ""

    DebugPrint("OrderTachiaigaibunbai R:000", "Log.txt")

    ' Resume Next lets a missing or dead browser object fail quietly when Document or url is read.
    ' A page off the expected host quits the browser and sets it to Nothing, which forces the
    ' fresh login below.
    On Error Resume Next
    Dim htdoc As HTMLDocument
    htdoc = ObjIE_livestarPCN.Document
    If InStr(htdoc.url, "sbineotrade.jp") = 0 Then
      ObjIE_livestarPCN.Quit()
      ObjIE_livestarPCN = Nothing
    End If
    On Error GoTo 0

    On Error GoTo LABEL_NET_SECURITIES_ORDER_ERROR

    ' Login failure is split three ways: 重要事項_flag set, a timeout (timeout_flag nonzero), or any
    ' other error, which also shows a message box.
    If ObjIE_livestarPCN Is Nothing Or IsDBNull(ObjIE_livestarPCN) Then
      Logout()
      If Login() = False Then
        If 重要事項_flag = 1 Then
          OrderTachiaigaibunbai = ""
          aErr = "失敗(要重要事項確認)"
          Return OrderTachiaigaibunbai
        Else
          If timeout_flag = 0 Then
            Excelを手前に設定()
            DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbOKOnly + vbCritical + &H40000, "")
            OrderTachiaigaibunbai = ""
            aErr = "失敗(ログインエラー)"
            Return OrderTachiaigaibunbai
          Else
            OrderTachiaigaibunbai = ""
            aErr = "失敗(IE TimeOut)"
            Return OrderTachiaigaibunbai
          End If
        End If
      End If
    End If

    htdoc = ObjIE_livestarPCN.Document
    DebugPrint("OrderTachiaigaibunbai R:001", "Log.txt")

    Dim ahref As HTMLAnchorElement
    Dim input1 As HTMLInputElement
    Dim trobj As HTMLTableRow
    Dim tdobj As HTMLTableCell
        Dim i, j As Integer

    System.Threading.Thread.Sleep(1000)  'ログインしたけど株式現物になってないので

    ' Links are matched on "alt=..." in the outerHTML after trimx(...,0). If none matches, nothing
    ' is clicked and the wait below runs on the current page.
    For Each ahref In htdoc.getElementsByTagName("a")
      DebugPrint("OrderTachiaigaibunbai   R:D003", "Log.txt")
      If InStr(trimx(ahref.outerHTML, 0), "alt=現物取引") > 0 Then
        ahref.click()
        Exit For
      End If
    Next

    ' A result of 1 from IE_CompleteL is reported as a browser timeout. Each wait is followed by a
    ' pause and a fresh read of Document before the page is searched again.
    If IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000) = 1 Then
      DebugPrint("OrderTachiaigaibunbai R:004", "Log.txt")
      aErr = "失敗(IE TimeOut)"
      Return OrderTachiaigaibunbai
    End If
    System.Threading.Thread.Sleep(1000)
    htdoc = ObjIE_livestarPCN.Document

    For Each ahref In htdoc.getElementsByTagName("a")
      DebugPrint("OrderTachiaigaibunbai   R:D003", "Log.txt")
      If InStr(trimx(ahref.outerHTML, 0), "alt=立会外分売") > 0 Then
        ahref.click()
        Exit For
      End If
    Next

    If IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000) = 1 Then
      DebugPrint("OrderTachiaigaibunbai R:004", "Log.txt")
      aErr = "失敗(IE TimeOut)"
      Return OrderTachiaigaibunbai
    End If
    System.Threading.Thread.Sleep(m_option_sleep)
    htdoc = ObjIE_livestarPCN.Document

    ' This message means no issue is offered at all, as distinct from aCode simply not being
    ' listed.
    If InStr(htdoc.body.innerText, "現在取扱中の銘柄はございません") > 0 Then
      aErr = "失敗(取扱中の銘柄なし)"
      Return OrderTachiaigaibunbai
    End If

    ' i records how far matching got: 0 means no row starts with aCode, 1 means the row exists but
    ' has no buy link, 2 means the buy link was clicked. Only the first four characters of the row
    ' text are compared, e.g. aCode "1234" matches a row whose text begins "1234".
    i = 0
    For Each trobj In htdoc.getElementsByTagName("tr")
      If Left(trobj.innerText, 4) = aCode Then
        i = 1
        If InStr(trimx(trobj.outerHTML, 0), "alt=買付") > 0 Then
          ahref = CType(trobj.getElementsByTagName("a").item(0), HTMLAnchorElement)
          ahref.click()
          i = 2

          If IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000) = 1 Then
            DebugPrint("OrderTachiaigaibunbai R:004", "Log.txt")
            aErr = "失敗(IE TimeOut)"
            Return OrderTachiaigaibunbai
          End If
          System.Threading.Thread.Sleep(1000)
          Exit For
        Else
          ' Without a buy link, the ninth cell (index 8) decides: "終了" ends the call as closed,
          ' otherwise scanning goes on with i = 1. A row with fewer than nine cells raises an
          ' error that goes to the handler.
          tdobj = CType(trobj.getElementsByTagName("td").item(8), HTMLTableCell)
          If InStr(tdobj.innerText, "終了") > 0 Then
            aErr = "失敗(申込受付終了)"
            Return OrderTachiaigaibunbai
          End If
        End If
      End If
    Next

    If i = 0 Then
      aErr = "失敗(指定銘柄の取扱なし)"
      Return OrderTachiaigaibunbai
    End If

    If i = 1 Then
      aErr = "失敗(現在申込を受付けていません)"
      Return OrderTachiaigaibunbai
    End If

    ' These text checks run before any input is touched, so an already-placed application is
    ' reported as such rather than as a screen error.
    If InStr(htdoc.body.innerText, "ご指定の銘柄は、既に注文を受付けしています") > 0 Then
      aErr = "失敗(申込済)"
      Return OrderTachiaigaibunbai
    End If

    If InStr(htdoc.body.innerText, "注文入力（立会外分売）") = 0 Then
        aErr = "失敗(申込画面遷移エラー)"
        Return OrderTachiaigaibunbai
    End If

    ' The Integer share count is converted to text when assigned to the eq_odqt field. The confirm
    ' button then posts the form.
    input1 = htdoc.getElementById("eq_odqt")
    input1.value = a株数

    input1 = htdoc.getElementById("btnA_order_confirm")
    input1.click()

    If IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000) = 1 Then
        DebugPrint("OrderTachiaigaibunbai R:004", "Log.txt")
        aErr = "失敗(IE TimeOut)"
        Return OrderTachiaigaibunbai
    End If
    System.Threading.Thread.Sleep(1000)


    ' Known error messages are checked in this order, and the first one found sets aErr.
    j = InStr(htdoc.body.innerText, "取引パスワードが間違っています。再度ご入力下さい。")
    If j > 0 Then
      aErr = "失敗(暗証番号エラー)"
      Return OrderTachiaigaibunbai
    End If

    j = InStr(htdoc.body.innerText, "申込株数が、上限を超えています")
    If j > 0 Then
      aErr = "失敗(最大上限数量オーバー)"
      Return OrderTachiaigaibunbai
    End If

    j = InStr(htdoc.body.innerText, "売買単位が正しくありません")
    If j > 0 Then
      aErr = "失敗(単元エラー)"
      Return OrderTachiaigaibunbai
    End If

    j = InStr(htdoc.body.innerText, "当銘柄の買付可能額は")
    If j > 0 Then
      aErr = "失敗(資金不足)"
      Return OrderTachiaigaibunbai
    End If

    j = InStr(htdoc.body.innerText, "ご選択いただいた銘柄は既にお申し込み済みです")
    If j > 0 Then
      aErr = "失敗(申込済)"
      Return OrderTachiaigaibunbai
    End If

    ' If several spans have the id error_display, the last one's text wins. It is used only when
    ' the confirmation heading is missing, so a site message X becomes aErr "失敗(X)".
    Dim 設定ステータス As String = ""

    For Each kObj In htdoc.getElementsByTagName("span")
      If kObj.id = "error_display" Then
        設定ステータス = kObj.innerText
      End If
    Next

    j = InStr(htdoc.body.innerText, "立会外分売 買付 -確認-")
    If j = 0 Then
      If 設定ステータス <> "" Then
        aErr = "失敗(" + 設定ステータス + ")"
        Return OrderTachiaigaibunbai
      Else
        aErr = "失敗(注文条件エラー)"
        Return OrderTachiaigaibunbai
      End If
    End If

    ' In test mode no PIN is entered and nothing is submitted.
    If m_option_Testmode = False Then

      ' The PIN goes into the first element named aa_pw, and the 注文する link then submits the order.
      input1 = CType(htdoc.getElementsByName("aa_pw").item(0), HTMLInputElement)
      input1.value = g_livestar_pincode

      Dim k, l As Integer

      For Each ahref In htdoc.getElementsByTagName("a")
        DebugPrint("OrderTachiaigaibunbai   R:D003", "Log.txt")
        If InStr(trimx(ahref.outerHTML, 0), "alt=注文する") > 0 Then
          ahref.click()
          Exit For
        End If
      Next

      If IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000) = 1 Then
        DebugPrint("OrderTachiaigaibunbai R:004", "Log.txt")
        aErr = "失敗(IE TimeOut)"
        Return OrderTachiaigaibunbai
      End If
      System.Threading.Thread.Sleep(1000)

      k = InStr(htdoc.body.innerText, "取引暗証番号が正しくありません")
      If k > 0 Then
        aErr = "失敗(暗証番号エラー)"
        Return OrderTachiaigaibunbai
      End If

      Dim 確認ステータス As String = ""
      For Each kObj In htdoc.getElementsByTagName("span")
        If kObj.id = "error_display" Then
          確認ステータス = kObj.innerText
        End If
      Next

      ' Success requires the acceptance text. Without it, the error_display text or the generic
      ' 申込受付エラー becomes the reason.
      l = InStr(htdoc.body.innerText, "ご注文を承りました")
      If l = 0 Then
        If 確認ステータス <> "" Then
          aErr = "失敗(" + 確認ステータス + ")"
          Return OrderTachiaigaibunbai
        Else
          aErr = "失敗(申込受付エラー)"
          Return OrderTachiaigaibunbai
        End If
      End If

      DebugPrint("OrderTachiaigaibunbai R:016", "Log.txt")
      OrderTachiaigaibunbai = "成功"
      Return OrderTachiaigaibunbai
    Else
      DebugPrint("OrderTachiaigaibunbai R:017", "Log.txt")
      OrderTachiaigaibunbai = "テスト成功"
      Return OrderTachiaigaibunbai
    End If

    ' Keeps normal flow out of the error handler below.
    Exit Function
' Any runtime error after the handler was set lands here. The result is "", and the class name,
' method name, last_message, Err.Description and the current aErr are passed to PutErrorMessage.
' The browser is then dropped, so the next call logs in again.
LABEL_NET_SECURITIES_ORDER_ERROR:
  OrderTachiaigaibunbai = ""

  PutErrorMessage( _
      System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName, _
      System.Reflection.MethodBase.GetCurrentMethod.Name, _
      last_message, _
      Err.Description, _
      aErr _
    )

  On Error GoTo 0

  ObjIE_livestarPCN = Nothing

End Function

    Public Function OrderAllCancelTachiaigaibunbai(ByRef aErr As String) As Boolean
        Dim 結果 As Boolean

        Return 結果

    End Function

    ''' <summary>
    ''' Follows the same session recovery and cash-menu path, then opens the cash order inquiry. It
    ''' returns one CRLF-terminated line per distribution order. No error handler is set after the
    ''' session check, so runtime errors propagate to the caller.
    ''' </summary>
    Public Function GetTachiaigaibunbaiSubscribeStatus(ByRef aErr As String) As String
        GetTachiaigaibunbaiSubscribeStatus = ""

        timeout_flag = 0

        aErr = ""

        DebugPrint("GetTachiaigaibunbaiSubscribeStatus R:000", "Log.txt")

        On Error Resume Next
        Dim htdoc As HTMLDocument
        htdoc = ObjIE_livestarPCN.Document
        If InStr(htdoc.url, "sbineotrade.jp") = 0 Then
            ObjIE_livestarPCN.Quit()
            ObjIE_livestarPCN = Nothing
        End If
        On Error GoTo 0

        If ObjIE_livestarPCN Is Nothing Or IsDBNull(ObjIE_livestarPCN) Then
            Logout()
            If Login() = False Then
                If 重要事項_flag = 1 Then
                    GetTachiaigaibunbaiSubscribeStatus = ""
                    aErr = "失敗(要重要事項確認)"
                    Return GetTachiaigaibunbaiSubscribeStatus
                Else
                    If timeout_flag = 0 Then
                        Excelを手前に設定()
                        DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbOKOnly + vbCritical + &H40000, "")
                        GetTachiaigaibunbaiSubscribeStatus = ""
                        aErr = "失敗(ログインエラー)"
                        Return GetTachiaigaibunbaiSubscribeStatus
                    Else
                        GetTachiaigaibunbaiSubscribeStatus = ""
                        aErr = "失敗(IE TimeOut)"
                        Return GetTachiaigaibunbaiSubscribeStatus
                    End If
                End If
            End If
        End If

        htdoc = ObjIE_livestarPCN.Document
        DebugPrint("GetTachiaigaibunbaiSubscribeStatus R:001", "Log.txt")

        Dim ahref As HTMLAnchorElement
        Dim table1 As HTMLTable
        Dim trobj As HTMLTableRow
        Dim tdobj As HTMLTableCell
        Dim i, j As Integer
        Dim 銘柄, ステータス, 申込数, 約定数 As String

        System.Threading.Thread.Sleep(1000)

        For Each ahref In htdoc.getElementsByTagName("a")
            DebugPrint("GetTachiaigaibunbaiSubscribeStatus   R:D003", "Log.txt")
            If InStr(trimx(ahref.outerHTML, 0), "alt=現物取引") > 0 Then
                ahref.click()
                Exit For
            End If
        Next

        If IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000) = 1 Then
            DebugPrint("GetTachiaigaibunbaiSubscribeStatus R:004", "Log.txt")
            aErr = "失敗(IE TimeOut)"
            Return GetTachiaigaibunbaiSubscribeStatus
        End If
        System.Threading.Thread.Sleep(1000)
        htdoc = ObjIE_livestarPCN.Document

        For Each ahref In htdoc.getElementsByTagName("a")
            DebugPrint("GetTachiaigaibunbaiSubscribeStatus   R:D003", "Log.txt")
            If InStr(trimx(ahref.outerHTML, 0), "alt=注文照会（現物）") > 0 Then
                ahref.click()
                Exit For
            End If
        Next

        If IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000) = 1 Then
            DebugPrint("GetTachiaigaibunbaiSubscribeStatus R:004", "Log.txt")
            aErr = "失敗(IE TimeOut)"
            Return GetTachiaigaibunbaiSubscribeStatus
        End If
        System.Threading.Thread.Sleep(m_option_sleep)
        htdoc = ObjIE_livestarPCN.Document

        ' Only the first table with class reference_table is used. With no such table, the result
        ' is "" and aErr stays empty, the same as having no orders.
        i = 0
        For Each table1 In htdoc.getElementsByTagName("table")
            If table1.className = "reference_table" Then
                i = 1
                Exit For
            End If
        Next
        If i = 1 Then
            ' j counts every tr under the table. Only the 3rd, 5th, 7th and later odd rows are
            ' read, and a row is kept only if its sixth cell (index 5) contains 分売.
            j = 0
            For Each trobj In table1.getElementsByTagName("tr")
                j += 1
                If j > 1 And j Mod 2 = 1 Then
                    tdobj = CType(trobj.getElementsByTagName("td").item(5), HTMLTableCell)
                    If InStr(tdobj.innerText, "分売") > 0 Then

                        tdobj = CType(trobj.getElementsByTagName("td").item(0), HTMLTableCell)
                        銘柄 = tdobj.innerText

                        ' Thousands separators are removed and the text is trimmed before cutoff
                        ' is applied, so 申込数 and 約定数 can be compared as plain strings.
                        tdobj = CType(trobj.getElementsByTagName("td").item(7), HTMLTableCell)
                        申込数 = cutoff(Trim(Replace(tdobj.innerText, ",", "")), "", "株", 1, 0, 0)

                        tdobj = CType(trobj.getElementsByTagName("td").item(9), HTMLTableCell)
                        約定数 = cutoff(Trim(Replace(tdobj.innerText, ",", "")), "", "株", 1, 0, 0)

                        tdobj = CType(trobj.getElementsByTagName("td").item(10), HTMLTableCell)
                        ステータス = Trim(tdobj.innerText)

                        ' A status containing 受付中 is shown as 申込中 with the applied count, e.g.
                        ' "1234,申込中,100株". Exactly 失効 gets no count, and 取消完了 rows are left out.
                        ' Any other status becomes 約定済 when the applied and filled counts match,
                        ' otherwise 部分約定. For example, 300 applied and 100 filled gives
                        ' "1234,部分約定,100/300株".
                        If InStr(ステータス, "受付中") > 0 Then
                            ステータス = "申込中"
                            GetTachiaigaibunbaiSubscribeStatus = GetTachiaigaibunbaiSubscribeStatus + 銘柄 + "," + ステータス + "," + 申込数 + "株" + vbCrLf
                        ElseIf ステータス = "失効" Then
                            GetTachiaigaibunbaiSubscribeStatus = GetTachiaigaibunbaiSubscribeStatus + 銘柄 + "," + ステータス + vbCrLf
                        ElseIf InStr(ステータス, "取消完了") > 0 Then
                        Else
                            If 申込数 = 約定数 Then
                                ステータス = "約定済"
                                GetTachiaigaibunbaiSubscribeStatus = GetTachiaigaibunbaiSubscribeStatus + 銘柄 + "," + ステータス + "," + 約定数 + "株" + vbCrLf
                            Else
                                ステータス = "部分約定"
                                GetTachiaigaibunbaiSubscribeStatus = GetTachiaigaibunbaiSubscribeStatus + 銘柄 + "," + ステータス + "," + 約定数 + "/" + 申込数 + "株" + vbCrLf
                            End If
                        End If
                    End If
                End If
            Next
        End If
        Return GetTachiaigaibunbaiSubscribeStatus
    End Function

    ''' <summary>
    ''' Sends the browser to RESUTPHP_URL. Only when it equals RESUTPHP_URL_BASE is form data
    ''' posted, with company, url and url2 carrying the URL-escaped m_Shinyou_Url and
    ''' m_Genbutsu_Url. Flag 4 is navNoReadFromCache.
    ''' </summary>
    Public Sub JumpOrderComplatePage()
        Dim m_URLflag, m_PostDataArray, m_Header As Object
        Dim data, m_URL As String

        On Error GoTo LABEL_JumpOrderComplatePage_livestarPC_ERROR
        DebugPrint(Me.GetType().FullName, "Log.txt")

        If ObjIE_livestarPCN Is Nothing Or IsDBNull(ObjIE_livestarPCN) Then
            Exit Sub
        End If

        If ObjIE_livestarPCN.Busy = False Then
        End If

        ' From here on errors are ignored, so a failed navigation or wait just ends the sub.
        On Error Resume Next

        DebugPrint("JumpOrderComplatePage_livestarPC R:000", "Log.txt")

        m_URL = RESUTPHP_URL
        m_Header = "Content-Type: application/x-www-form-urlencoded " & vbCrLf
        ' Appending "" turns a Nothing URL into an empty string, since EscapeDataString throws on
        ' null.
        data = "company=" + "livestarpc" + "&url=" + System.Uri.EscapeDataString(m_Shinyou_Url & "") + "&url2=" + System.Uri.EscapeDataString(m_Genbutsu_Url & "")

        ' ASCII is enough here because EscapeDataString has already percent-encoded any non-ASCII
        ' characters.
        m_PostDataArray = System.Text.Encoding.ASCII.GetBytes(data)
        If m_URL = RESUTPHP_URL_BASE Then
            m_URLflag = 4
            ObjIE_livestarPCN.Navigate((m_URL), (m_URLflag), Nothing, (m_PostDataArray), (m_Header))
        Else
            ObjIE_livestarPCN.Navigate((m_URL), 4, Nothing, Nothing, (m_Header))
        End If

        'どのサイトにも属さないページ用のため
        IE_CompleteL(ObjIE_livestarPCN, "", 10, 10)

        System.Threading.Thread.Sleep(m_option_sleep)

        DebugPrint("JumpOrderComplatePage_livestarPC R:002", "Log.txt")

        Exit Sub

LABEL_JumpOrderComplatePage_livestarPC_ERROR:
        On Error GoTo 0
    End Sub
    ''' <summary>
    ''' Returns the zero-based index, among all anchors, of the first one whose text contains 株式現物,
    ''' e.g. 3 for the fourth anchor. With no match it returns the total anchor count.
    ''' </summary>
    Public Function livestarメインメニュー株式現物位置() As Integer
        Dim htdoc As MSHTML.HTMLDocument
        Dim ahref As MSHTML.HTMLAnchorElement

        htdoc = ObjIE_livestarPCN.Document

        Dim i As Integer
        i = 0
        For Each ahref In htdoc.getElementsByTagName("a")
            If InStr(ahref.innerText, "株式現物") > 0 Then
                Exit For
            End If
            i = i + 1
        Next

        livestarメインメニュー株式現物位置 = i
        Exit Function
    End Function


    ''' <summary>
    ''' Same scan as the 株式現物 lookup, for the first anchor containing 信用取引.
    ''' </summary>
    Public Function livestarメインメニュー信用取引位置() As Integer
        Dim htdoc As MSHTML.HTMLDocument
        Dim ahref As MSHTML.HTMLAnchorElement

        htdoc = ObjIE_livestarPCN.Document

        Dim i As Integer
        i = 0
        For Each ahref In htdoc.getElementsByTagName("a")
            If InStr(ahref.innerText, "信用取引") > 0 Then
                Exit For
            End If
            i = i + 1
        Next

        livestarメインメニュー信用取引位置 = i
        Exit Function
    End Function

    Sub SetUserInfo(id As String, pass As String, pin As String)
        m_userid = id
        m_pass = pass
        m_pin = pin
    End Sub

    ''' <summary>
    ''' Sets errsw to 0 and clicks only when the first element named nm whose value equals kw lacks
    ''' "disable" in its outerHTML. Under Option Compare Text that match ignores case. Otherwise
    ''' errsw stays 1 and nothing is clicked.
    ''' </summary>
    Sub RadioClick(htdoc As MSHTML.HTMLDocument, nm As String, kw As String, ByRef errsw As Integer)
        Dim input1 As MSHTML.HTMLInputElement = Nothing

        errsw = 1

        For Each input1 In htdoc.getElementsByName(nm)
            If input1.value = kw Then
                If InStr(input1.outerHTML, "disable") > 0 Then
                    errsw = 1
                Else
                    errsw = 0
                End If
                Exit For
            End If
        Next

        If errsw = 0 Then input1.click()
        Exit Sub
    End Sub

End Class
