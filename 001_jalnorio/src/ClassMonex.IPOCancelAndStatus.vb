' Drives an already open Internet Explorer session on a securities site to cancel IPO/PO
' applications, list their lottery status, and read off-floor distribution (立会外分売) offerings. Each
' public method first checks that the shared ObjIE_monex still shows a page on the expected
' domain, clears it otherwise, and logs out and back in when it is gone. Each method then moves
' through the site by clicking anchors found by their text, waiting with IE_CompleteM and sleeping
' m_option_sleep after every page change before rereading the document. Results come back as
' CRLF-separated comma text or a Boolean, with failure text in aErr and errors routed through
' PutErrorMessage.
Option Compare Text
Option Strict Off
Option Explicit On

Imports jalnorio.Constants
Imports System.Threading
Imports SHDocVw
Partial Public Class ClassMonex
    Inherits ClassBase

    ''' <summary>
    ''' Cancels every application that has a 取消 link on the lottery status page. Returns True only
    ''' after each cancel page has been submitted and has finished loading. A False result with an
    ''' empty aErr means that login or an early page wait failed.
    ''' </summary>
    Public Function OrderAllCancelIPOPO(a区分 As String, ByRef aErr As String) As Boolean
        On Error GoTo gError
        Dim m, n As Integer
        Dim doc As MSHTML.HTMLDocument
        Dim y1 As MSHTML.HTMLAnchorElement
        Dim E As MSHTML.HTMLInputElement
        Dim r() As String  'はじめのR() は取消一覧の配列

        OrderAllCancelIPOPO = False

        ' timeout_flag is reset here, so any nonzero value seen after Login below comes from this
        ' call's login attempt.
        timeout_flag = 0    'クリア
        aErr = ""

        If a区分 <> "IPO" Then
            aErr = "区分コードエラー"
            Exit Function
        End If

        DebugPrint("OrderAllCancelIPOPO R:000", "Log.txt")

        'ログインチェックが必要？・・・・いるよね

        On Error Resume Next            '次の行が エラーのときは無視される 'エラー処理はしないことの宣言
        ' Errors are ignored for these two statements. Both a browser object that no longer
        ' answers and one that has left the expected domain end up cleared, and the relogin block
        ' below handles them.
        doc = ObjIE_monex.Document
        If InStr(doc.url, "monex.co.jp", CompareMethod.Text) = 0 Then
            ObjIE_monex = Nothing
        End If
        On Error GoTo 0            'エラー処理の解除'普通のエラー処理を有効にする

        On Error GoTo gError


        '20240208
        If ObjIE_monex Is Nothing Or IsDBNull(ObjIE_monex) Then
            Logout()
            If Login() = False Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbOKOnly + vbCritical + &H40000, "")
                End If
                Exit Function
            End If
        End If

        DebugPrint("OrderAllCancelIPOPO R:0011", "Log.txt")


        doc = ObjIE_monex.Document
        ' Menu links are matched by their exact visible text. If none matches, nothing is clicked
        ' and the wait below still runs on the current page.
        For Each y1 In doc.getElementsByTagName("a")
            If y1.innerText = "新規公開株（IPO）／公募・売出（PO）" Then
                y1.click()
                Exit For
            End If
        Next

        ' IE_CompleteM returning 1 is treated as failure and ends the method with False.
        If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then
            Exit Function
        End If
        Call Thread.Sleep(m_option_sleep)
        doc = ObjIE_monex.Document

        '抽選の状況確認・購入'をクリック
        For Each y1 In doc.getElementsByTagName("a")
            ' The match uses InStr on innerHTML, so the link may wrap the text in extra markup.
            If InStr(y1.innerHTML, "抽選の状況確認・購入") <> 0 Then
                y1.click()
                Exit For
            End If
        Next

        If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then
            Exit Function
        End If
        Call Thread.Sleep(m_option_sleep)
        doc = ObjIE_monex.Document

        '取消一覧
        ReDim r(100)
        n = 0
        For Each y1 In doc.getElementsByTagName("a")
            If y1.innerText = "取消" Then                           '変更　２２１４
                n = n + 1
                r(n) = y1.href          'URLを格納
            End If
        Next

        '取消を繰り返し実行
        If n = 0 Then
            aErr = "取消無"
            OrderAllCancelIPOPO = False
            Exit Function
        End If

        ' Each cancel page is loaded in turn. If a later wait times out, the cancellations already
        ' submitted stay done and the method still returns False.
        For m = 1 To n
            ObjIE_monex.Navigate(r(m))

            If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then
                Exit Function
            End If
            Call Thread.Sleep(m_option_sleep)
            doc = ObjIE_monex.Document

            ''pinNo   入力するpin
            For Each E In doc.getElementsByTagName("input")
                If E.name = "pinNo" Then
                    E.value = g_monex_pincode
                    Exit For
                End If
            Next

            '証正内容確認・取消実行
            For Each E In doc.getElementsByTagName("input")
                ' The submit button is identified by its value text, not by its name.
                If E.value = "証正内容確認・取消実行" Then
                    E.click()
                    Exit For
                End If
            Next

            If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then
                aErr = "失敗(IE TimeOut)"
                DebugPrint(aErr, "Log.txt")
                Exit Function
            End If
        Next m



        OrderAllCancelIPOPO = True
        Exit Function

' Any runtime error lands here and is logged. ObjIE_monex is then dropped, so the next call goes
' through a fresh login.
gError:
        OrderAllCancelIPOPO = False
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message, Err.Description, aErr)
        On Error GoTo 0
        ObjIE_monex = Nothing

    End Function

    ''' <summary>
    ''' Walks to the lottery status page and returns one "name,status" line per application, joined
    ''' with CRLF. An empty string comes back for a wrong a区分, a failed login or wait, a missing
    ''' table, or any of the three notice texts below. An empty result alone therefore does not mean
    ''' there are no applications.
    ''' </summary>
    Public Function GetIPOPOSubscribeStatus(a区分 As String, ByRef aErr As String) As String

        Dim j As Integer
        Dim z As String
        Dim D As String
        Dim doc As MSHTML.HTMLDocument

        Dim y1 As MSHTML.HTMLAnchorElement
        Dim table, table_exists As MSHTML.HTMLTable
        Dim tr1 As MSHTML.HTMLTableRow
        Dim td2, td3 As MSHTML.HTMLTableCell

        On Error GoTo gError

        GetIPOPOSubscribeStatus = ""    ''新規公開株（IPO）／公募・売出（PO）
        timeout_flag = 0    'クリア
        aErr = ""

        If a区分 <> "IPO" Then
            aErr = "区分コードエラー"
            GetIPOPOSubscribeStatus = ""
            Exit Function
        End If

        DebugPrint("GetIPOPOSubscribeStatus R:0010", "Log.txt")

        'ログインチェックが必要？・・・・いるよね

        On Error Resume Next            '次の行が エラーのときは無視される 'エラー処理はしないことの宣言
        doc = ObjIE_monex.Document
        If InStr(doc.url, "monex.co.jp", CompareMethod.Text) = 0 Then
            ObjIE_monex = Nothing
        End If
        On Error GoTo 0            'エラー処理の解除'普通のエラー処理を有効にする

        On Error GoTo gError

        '20240208
        If ObjIE_monex Is Nothing Or IsDBNull(ObjIE_monex) Then
            Logout()
            If Login() = False Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbOKOnly + vbCritical + &H40000, "")
                End If
                Exit Function
            End If
        End If

        DebugPrint("GetIPOPOSubscribeStatus R:003", "Log.txt")


        '申し込みで使えそうだ

        doc = ObjIE_monex.Document
        For Each y1 In doc.getElementsByTagName("a")
            If y1.innerText = "新規公開株（IPO）／公募・売出（PO）" Then
                y1.click()
                Exit For
            End If
        Next

        If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then
            Exit Function
        End If
        Call Thread.Sleep(m_option_sleep)
        doc = ObjIE_monex.Document
        DebugPrint("GetIPOPOSubscribeStatus R:004", "Log.txt")
        For Each y1 In doc.getElementsByTagName("a")
            If InStr(y1.innerHTML, "抽選の状況確認・購入") <> 0 Then
                DebugPrint("GetIPOPOSubscribeStatus R:0041", "Log.txt")
                y1.click()
                Exit For
            End If
        Next

        If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then
            Exit Function
        End If

        Call Thread.Sleep(m_option_sleep)
        doc = ObjIE_monex.Document
        table = Nothing
        Dim flag As Integer = 0
        DebugPrint("GetIPOPOSubscribeStatus R:005", "Log.txt")

        ' The status table is the first table whose text starts with CRLF and then 銘柄名. That
        ' prefix is 2 + 3 = 5 characters, which is why Left takes 5.
        For Each table_exists In doc.getElementsByTagName("table")
            If Left(table_exists.innerText, 5) = vbCrLf & "銘柄名" Then    '申し込み後
                DebugPrint("GetIPOPOSubscribeStatus R:0051", "Log.txt")
                flag = 1
                table = table_exists
                Exit For
            End If
        Next

        If flag = 0 Then
            Exit Function
        End If

        DebugPrint("GetIPOPOSubscribeStatus R:006", "Log.txt")
        ' These notices appear inside the table when there is nothing to report. Returning here
        ' keeps the notice rows from being parsed as entries.
        If InStr(table.innerText, "申告及び約定は１件もありません") > 0 Then
            Exit Function
        End If
        If InStr(table.innerText, "需要申告、購入申込はありません") > 0 Then
            Exit Function
        End If

        If InStr(table.innerText, "現在取扱っている公募・売出し銘柄はありません") > 0 Then
            Exit Function
        End If

        j = 0
        ' Rows 1 and 2 are headers and each entry spans two rows, so only rows 3, 5, 7 and so on
        ' are read. Row 3 gives the first entry and row 5 the second. The name comes from the
        ' row's first th passed through cutoff, and the status from the fifth td (index 4),
        ' trimmed.
        For Each tr1 In table.getElementsByTagName("tr")
            j = j + 1
            If j > 2 And (j Mod 2) = 1 Then  'modで奇数行
                td2 = tr1.getElementsByTagName("th").item(0)
                z = cutoff(td2.innerText, vbCrLf, " ", 1, 0, 0)
                td3 = tr1.getElementsByTagName("td").item(4)
                D = Trim(td3.innerText)
                'リターン値は カンマ区切り
                GetIPOPOSubscribeStatus = GetIPOPOSubscribeStatus & z & "," & D & vbCrLf
            End If
        Next tr1

        Exit Function

' Unlike the other two methods, this error path keeps ObjIE_monex. The return value keeps whatever
' lines were built before the error.
gError:
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message, Err.Description, aErr)
        On Error GoTo 0

    End Function

    ''' <summary>
    ''' Opens the stock trading menu, then the distribution list, and builds one text block per
    ''' offering found. Each block starts with a ■■■ line followed by label,value lines. When no
    ''' 分売予定日 header exists, the result is 銘柄無し.
    ''' </summary>
    Public Function GetTachiaigaibunbaiInfo(ByRef aErr As String) As String

        Dim doc As MSHTML.HTMLDocument
        Dim y As MSHTML.HTMLAnchorElement

        Dim tr1 As MSHTML.HTMLTableRow
        Dim div As MSHTML.HTMLDivElement
        Dim table As Object
        Dim td2, td3 As MSHTML.HTMLTableCell

        Dim s As String

        On Error GoTo gError

        GetTachiaigaibunbaiInfo = ""    ''立会外分売
        timeout_flag = 0    'クリア

        DebugPrint(" GetTachiaigaibunbaiInfo R:001", "Log.txt")

        'ログインチェックが必要？・・・・いるよね

        On Error Resume Next            '次の行が エラーのときは無視される 'エラー処理はしないことの宣言
        doc = ObjIE_monex.Document
        If InStr(doc.url, "monex.co.jp", CompareMethod.Text) = 0 Then
            ObjIE_monex = Nothing
        End If
        On Error GoTo 0            'エラー処理の解除'普通のエラー処理を有効にする

        On Error GoTo gError

        '20240208
        If ObjIE_monex Is Nothing Or IsDBNull(ObjIE_monex) Then
            Logout()
            ' A failed login is split by timeout_flag here. A value of 0 shows the message box and
            ' gives the login error text; any nonzero value gives the timeout text without a box.
            If Login() = False Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbOKOnly + vbCritical + &H40000, "")
                    aErr = "失敗(ログインエラー)"
                    GetTachiaigaibunbaiInfo = ""
                    Exit Function
                Else
                    GetTachiaigaibunbaiInfo = ""
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If
        End If

        DebugPrint(" GetTachiaigaibunbaiInfo R:0011", "Log.txt")

        doc = ObjIE_monex.Document

        For Each y In doc.getElementsByTagName("a")
            If InStr(y.innerHTML, "株式取引") <> 0 Then
                y.click()
                Exit For
            End If
        Next

        If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then
            GetTachiaigaibunbaiInfo = ""
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If

        Call Thread.Sleep(m_option_sleep)
        doc = ObjIE_monex.Document

        For Each div In doc.getElementsByTagName("div")
            'div .innerTextが 互換性モードの場合 "立会外分売"  文書モード=ＩＥ１１　の場合   vbCrLf & "立会外分売" & vbCrLf
            If Left(trimx(div.innerText, 0), 7) = "立会外分売一覧" Then
                y = div.getElementsByTagName("a").item(0)
                y.click()
                Exit For
            End If
        Next

        If IE_CompleteM(ObjIE_monex, "", 10, 10) = 1 Then
            GetTachiaigaibunbaiInfo = ""
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        Call Thread.Sleep(m_option_sleep)
        doc = ObjIE_monex.Document


        DebugPrint(" GetTachiaigaibunbaiInfo R:002", "Log.txt")

        table = Nothing
        td2 = Nothing
        Dim flag As Integer = 0

        ' The loop does not stop at the first match. Several offerings on one page give several
        ' blocks, in page order.
        For Each td2 In doc.getElementsByTagName("th")
            If trimx(td2.innerText, 0) = "分売予定日" Then '見つかった
                flag = 1
                ' The header's parent is its row, and the grandparent holds all the rows of that
                ' offering.
                table = td2.parentElement.parentElement
                'td2に含まれる table を特定する
                tr1 = table.getElementsByTagName("tr").item(0)
                td3 = tr1.getElementsByTagName("td").item(0)
                ' Only the name goes through trimx; every other field uses Trim.
                s = trimx(td3.innerText, 0)
                GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo & "■■■" & vbCrLf & "銘柄名," & s & vbCrLf

                tr1 = table.getElementsByTagName("tr").item(1)
                td3 = tr1.getElementsByTagName("td").item(0)
                s = Trim(td3.innerText)
                GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo & "分売予定日," & s & vbCrLf

                tr1 = table.getElementsByTagName("tr").item(2)
                td3 = tr1.getElementsByTagName("td").item(0)
                s = Trim(td3.innerText)
                GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo & "申込受付期間," & s & vbCrLf

                tr1 = table.getElementsByTagName("tr").item(3)
                td3 = tr1.getElementsByTagName("td").item(0)
                s = Trim(td3.innerText)
                ' Values from here on are wrapped in double quotes so that a comma inside them
                ' does not split the line. For example, a price text of 1,000円 stays a single
                ' field.
                GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo & "分売の前営業日終値,""" & s & """" & vbCrLf

                tr1 = table.getElementsByTagName("tr").item(4)
                td3 = tr1.getElementsByTagName("td").item(0)
                s = Trim(td3.innerText)
                GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo & "分売価格（割引率）,""" & s & """" & vbCrLf


                tr1 = table.getElementsByTagName("tr").item(1)
                td3 = tr1.getElementsByTagName("td").item(1)
                s = Trim(td3.innerText)
                GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo & "分売数量,""" & s & """" & vbCrLf

                tr1 = table.getElementsByTagName("tr").item(2)
                td3 = tr1.getElementsByTagName("td").item(1)
                s = Trim(td3.innerText)
                GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo & "申込数単位,""" & s & """" & vbCrLf

                tr1 = table.getElementsByTagName("tr").item(3)
                td3 = tr1.getElementsByTagName("td").item(1)
                s = Trim(td3.innerText)
                GetTachiaigaibunbaiInfo = GetTachiaigaibunbaiInfo & "申込上限,""" & s & """" & vbCrLf
            End If
        Next td2

        If flag = 0 Then
            GetTachiaigaibunbaiInfo = "銘柄無し"
        End If

        aErr = ""

        Exit Function

' Errors are logged and the browser object is dropped, forcing a new login on the next call.
' Blocks built before the error remain in the return value.
gError:
        DebugPrint("GetTachiaigaibunbaiInfo R:003", "Log.txt")
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message, Err.Description, aErr)
        On Error GoTo 0

        ObjIE_monex = Nothing

    End Function

End Class
