' Scrapes the account's cash and margin positions, and cancels pending orders, by driving a shared
' browser object through the broker's web pages. Both public functions first check that the
' browser is still on the broker's site, and log in again if it is not. They then navigate, wait
' for the page to finish loading, pause for a set time, and reread the document before touching
' it. Results and failures are reported through OUT状態. Under Option Compare Text, every InStr call
' and every string equality test in this file ignores case.
Option Compare Text

Imports System.Threading
Imports System.Runtime.InteropServices
Imports SHDocVw
Imports MSHTML
Imports System.Web
Imports Microsoft.VisualBasic.Logging
Imports System.CodeDom
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.ConstrainedExecution
Imports System.Security.Permissions
Imports Microsoft.Win32.SafeHandles
Imports System.Web.UI

Partial Public Class ClassKabucom
    Inherits jalnorio.ClassBase

    ''' <summary>
    ''' Returns the edited position list, or an empty string on any failure, with the reason left in
    ''' OUT状態.
    ''' </summary>
    Public Function GetPositionList(ByRef OUT状態 As String) As String
        On Error GoTo 61000

        DebugPrint(Me.GetType().FullName, "Log.txt")
        ' timeout_flag is cleared here so that after a failed Login() its value shows whether the
        ' failure was a timeout or a login error.
        OUT状態 = "" : timeout_flag = 0

        Dim code As String : code = ""

        DebugPrint("GetPositionList R:000", "Log.txt")

        Dim document As MSHTML.HTMLDocument

        ' Errors are ignored while probing the browser, so a closed or missing browser leads on to
        ' the Nothing check and a fresh login instead of the error handler.
        On Error Resume Next
        document = ObjIE_auKabucom.Document
        If InStr(document.url, "kabu") = 0 Then
            ObjIE_auKabucom = Nothing
        End If
        If IsNothing(ObjIE_auKabucom) = True Then
            Logout()
            If Login() = False Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, "")
                    code = ""
                    OUT状態 = "ログインエラー"
                    Return code
                Else
                    code = ""
                    OUT状態 = "失敗(IE TimeOut)"
                    Return code
                End If
            End If
        End If
        On Error GoTo 0

        ' From here on, any runtime error, including a failed Integer.Parse or an out-of-range
        ' array index, jumps to the handler, which closes the browser.
        On Error GoTo 61000

        document = ObjIE_auKabucom.Document
        Dim a As HTMLAnchorElement
        Dim ielement As MSHTML.IHTMLElement

        Dim j As Integer : j = 0

        DebugPrint("GetPositionList R:001", "Log.txt")

        Dim k, m As String
        Dim strings As String
        ' Rows are indexed from 1 by the running row counter and columns 1 to 8 hold code, market,
        ' name, quantity, account kind, side, an empty field and price. A row index above 1000
        ' raises an error and goes to the handler.
        Dim strList(1000, 8) As String

        DebugPrint("GetPositionList R:002", "Log.txt")

        ' Every navigation is followed by a wait in which a return of 1 from IE_CompleteM is
        ' treated as a timeout, then a sleep, then a fresh read of Document, because the old
        ' document object no longer reflects the page.
        ObjIE_auKabucom.Navigate(kurlpass & "kabu.co.jp/Light/account/accountstatus/AccountStatus.asp", 4)
        If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
            DebugPrint("GetPositionList R:003", "Log.txt")
            code = ""
            OUT状態 = "失敗(IE TimeOut)"
            Return code
        End If
        Thread.Sleep(m_option_sleep)
        document = ObjIE_auKabucom.Document

        Dim strTarget As String

        strTarget = document.body.innerHTML
        Dim pstart As String = "1-"
        Dim pend As String = "件／"
        Dim id As String

        ' The value cutoff returns between "1-" and "件／" is taken as the page size and builds the
        ' exact text of the next-page link. For example, a result of "1,000" becomes 1000 and the
        ' link text "次の1000件".
        Dim len As String = cutoff(strTarget, pstart, pend, 1)
        If len <> "" Then
            Dim len2 As Integer = Integer.Parse(Replace(Trim(len), ",", ""))
            id = "次の" & len2 & "件"
        Else
            id = "次の件"
        End If

        ' ct_s is set once the header cell of the position table has been seen, ct_s2 while inside
        ' a visible row, ct0 counts cells within the row and ct2 counts rows across all pages.
        Dim ct0 As Integer = 0
        Dim ct As Integer : ct = 0
        Dim ct2 As Integer : ct2 = 0
        Dim ct_s As Integer : ct_s = 0
        Dim ct_s2 As Integer : ct_s2 = 0

        Dim count As Integer : count = 0

        ' Each pass scans one page of results, then follows the next-page link until the page no
        ' longer contains that link text.
        While True
            count = document.all.length - 1
            For ct = 0 To count
                ielement = document.all.item(ct)
                If LCase$(ielement.tagName) = "td" Then
                    strings = trimx(ielement.innerText, 0)
                    ' The header cell must start with this text. Only after it is found are rows
                    ' treated as data.
                    If InStr(strings, "銘柄(コード)本決算/中間決算") = 1 Then
                        ct_s = 1
                    End If
                End If
                If ct_s = 1 And LCase$(ielement.tagName) = "tr" Then
                    ' Rows hidden with display:none are skipped entirely. ct_s2 is cleared, so
                    ' their cells are not read.
                    If InStr(trimx(ielement.outerHTML, 0), "display:none") = 0 Then
                        ct_s2 = 1
                        ct2 = ct2 + 1
                        ct0 = 0
                        j = ct2
                    Else
                        ct_s2 = 0
                    End If
                End If

                If ct_s2 = 1 And LCase$(ielement.tagName) = "td" Then
                    ct0 = ct0 + 1
                    strings = trimx(ielement.innerText, 1)
                    ' The first cell is read only to detect the empty-result message. In that case
                    ' the row just counted is taken back and the scan of this page stops.
                    If ct0 = 1 Then
                        If InStr(strings, "該当するお取引情報はございません。") Then
                            ct2 = ct2 - 1
                            j = ct2
                            Exit For
                        Else
                            ' Any other first cell is ignored by jumping past the column handling,
                            ' but the table-end check below still runs.
                            GoTo NEXT9
                        End If
                    ElseIf ct0 = 2 Then
                        ' Cell 2 carries the name and the code in parentheses. The part before "("
                        ' goes to the name column and the part inside the parentheses to the code
                        ' column. Cash holdings get no market, and are fixed as 現物 and 買建.
                        k = cutoff(strings, "", "(", 1)
                        m = cutoff(strings, "(", ")", 1)
                        strList(j, 1) = m
                        strList(j, 2) = ""
                        strList(j, 3) = k
                        strList(j, 5) = "現物"
                        strList(j, 6) = "買建"
                        strList(j, 7) = ""
                    ElseIf ct0 = 3 Then
                        strList(j, 4) = cutoff(strings, "", "株", 1)
                    ElseIf ct0 = 4 Then
                        ' The price is taken between two "円" markers of the cell text.
                        strList(j, 8) = cutoff(strings, "円", "円", 1)
                    End If
                End If
NEXT9:
                ' Elements in document.all come in source order, so the first table element after
                ' the header marks where parsing of this page stops.
                If ct_s = 1 And LCase$(ielement.tagName) = "table" Then
                    Exit For
                End If
            Next

            If InStr(LCase$(document.body.innerHTML), LCase$(id)) = 0 Then
                Exit While
            End If

            ' The flags are cleared so the next page must show its header again before any row is
            ' read. ct2 is kept, so rows from later pages append below earlier ones.
            ct_s = 0
            ct_s2 = 0

            ' Only an anchor whose text equals the expected next-page label exactly is clicked,
            ' and only the first such anchor.
            For Each a In document.getElementsByTagName("a")
                If a.innerText = id Then
                    a.click()
                    If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
                        DebugPrint("GetPositionList R:004", "Log.txt")
                        code = ""
                        OUT状態 = "失敗(IE TimeOut)"
                        Return code
                    End If
                    Thread.Sleep(m_option_sleep)
                    document = ObjIE_auKabucom.Document
                    Exit For
                End If
            Next

        End While

        DebugPrint("GetPositionList R:005", "Log.txt")

        ' The margin positions page is parsed the same way. ct2 and j carry over, so margin rows
        ' follow the cash rows in strList.
        ObjIE_auKabucom.Navigate(kurlpass & "kabu.co.jp/Light/Account/Accountstatus/AccountStatusMargin.asp", 4)
        If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
            DebugPrint("GetPositionList R:006", "Log.txt")
            code = ""
            OUT状態 = "失敗(IE TimeOut)"
            Return code
        End If
        Thread.Sleep(m_option_sleep)
        document = ObjIE_auKabucom.Document

        ' A page showing zero of zero entries skips margin parsing altogether, leaving only the
        ' cash rows.
        If InStr(LCase$(document.body.innerHTML), "0件／0件") = 0 Then

            strTarget = document.body.innerHTML
            Dim pstart_2 As String = "1-"
            Dim pend_2 As String = "件／"
            Dim id_2 As String

            Dim len_2 As String = cutoff(strTarget, pstart_2, pend_2, 1)
            If len_2 <> "" Then
                Dim len2_2 As Integer = Integer.Parse(Replace(Trim(len_2), ",", ""))
                id_2 = "次の" & len2_2 & "件"
            Else
                id_2 = "次の件"
            End If

            ct0 = 0
            ct_s = 0
            ct_s2 = 0

            While True
                count = document.all.length - 1
                For ct = 0 To count
                    ielement = document.all.item(ct)
                    If LCase$(ielement.tagName) = "td" Then
                        strings = trimx(ielement.innerText, 0)
                        ' The margin table's header differs from the cash table's and includes the
                        ' market inside the parentheses.
                        If InStr(strings, "銘柄(コード/市場)") = 1 Then
                            ct_s = 1
                        End If
                    End If

                    If ct_s = 1 And LCase$(ielement.tagName) = "tr" Then
                        If InStr(trimx(ielement.outerHTML, 0), "display:none") = 0 Then
                            ct_s2 = 1
                            ct2 = ct2 + 1
                            ct0 = 0
                            j = ct2
                        Else
                            ct_s2 = 0
                        End If
                    End If

                    If ct_s2 = 1 And LCase$(ielement.tagName) = "td" Then
                        ct0 = ct0 + 1
                        strings = trimx(ielement.innerText, 1)
                        ' Cell 2 splits as name before "(", code between "(" and "/", and market
                        ' between "/" and ")".
                        If ct0 = 2 Then
                            k = cutoff(strings, "", "(", 1)
                            m = cutoff(strings, "(", "/", 1)
                            Dim p As String = cutoff(strings, "/", ")", 1)

                            ' Known exchange names are shortened to their two-character form. Any
                            ' other market text is stored unchanged.
                            If InStr(p, "東京") > 0 Then
                                p = "東証"
                            ElseIf InStr(p, "名古") > 0 Then
                                p = "名証"
                            ElseIf InStr(p, "福岡") > 0 Then
                                p = "福証"
                            ElseIf InStr(p, "札幌") > 0 Then
                                p = "札証"
                            End If
                            strList(j, 1) = m
                            strList(j, 2) = p
                            strList(j, 3) = k
                        ElseIf ct0 = 3 Then
                            ' The side column is the cell text with "建" appended.
                            strList(j, 6) = strings & "建"
                        ElseIf ct0 = 5 Then
                            strList(j, 4) = cutoff(strings, "", "株", 1)
                        ElseIf ct0 = 6 Then
                            strList(j, 8) = cutoff(strings, "円", "円", 1)
                        ElseIf ct0 = 9 Then
                            If strings = "制度" Then
                                strList(j, 5) = "制度"
                            Else
                                strList(j, 5) = "無期限"
                            End If
                            strList(j, 7) = ""
                        End If
                    End If

                    If ct_s = 1 And LCase$(ielement.tagName) = "table" Then
                        Exit For
                    End If
                Next

                If InStr(LCase$(document.body.innerHTML), LCase$(id_2)) = 0 Then
                    Exit While
                End If

                ct_s = 0
                ct_s2 = 0

                For Each a In document.getElementsByTagName("a")
                    If a.innerText = id_2 Then
                        a.click()
                        If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
                            DebugPrint("GetPositionList R:007", "Log.txt")
                            code = ""
                            OUT状態 = "失敗(IE TimeOut)"
                            Return code
                        End If
                        Thread.Sleep(m_option_sleep)
                        document = ObjIE_auKabucom.Document
                        Exit For
                    End If
                Next

            End While

        End If

        ' j holds the index of the last row filled, counting cash and margin together, and is
        ' passed to editlist with the array to build the returned text.
        code = editlist(j, strList)
        On Error GoTo 0
        Return code

61000:
        ' Logs the failure through PutErrorMessage, which receives OUT状態 by reference.
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName,
                        System.Reflection.MethodBase.GetCurrentMethod.Name,
                        last_message, Err.Description, OUT状態)
        On Error GoTo 0

        ' The browser is closed and released, so the next call starts with a fresh login.
        ObjIE_auKabucom.Quit()
        ObjIE_auKabucom = Nothing
        code = ""
        Return code
    End Function

    ''' <summary>
    ''' aMode 1 cancels only cash orders, 2 only margin orders, and any other value both. Returns
    ''' False on test mode, login failure, timeout, an unexpected page or an error.
    ''' </summary>
    Public Function OrderAllCancel(
        aMode As Integer, ByRef OUT状態 As String) As Boolean

        On Error GoTo 61000

        DebugPrint(Me.GetType().FullName, "Log.txt")
        OUT状態 = "" : timeout_flag = 0

        DebugPrint("OrderAllCancel R:000", "Log.txt")

        Dim code As Boolean
        Dim ct As Integer

        ' Cancel links are stored from index 1 upward, and index 0 is never used. ct is shared by
        ' both order lists, and an index above the array bound raises an error that goes to the
        ' handler.
        Dim url(10240) As String
        ct = 0
        code = True

        ' In test mode nothing is navigated or cancelled, and the call reports failure.
        If m_option_Testmode Then
            Excelを手前に設定()
            DebugMsgBox("テスト中のため取り消し処理しません", MsgBoxStyle.OkOnly, "")
            code = False
            OUT状態 = "失敗(テスト中のため取り消し処理しません)"
            Return code
        End If

        Dim document As MSHTML.HTMLDocument

        On Error Resume Next
        document = ObjIE_auKabucom.Document
        If InStr(document.url, "kabu") = 0 Then
            ObjIE_auKabucom = Nothing
        End If
        On Error GoTo 0

        On Error GoTo 61000

        ' A browser released by the probe above, or never created, forces a logout and a fresh
        ' login.
        If ObjIE_auKabucom Is Nothing Or IsDBNull(ObjIE_auKabucom) Then
            Logout()
            If Login() = False Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, "")
                End If
                OUT状態 = "失敗(ログインエラー)"
                code = False
                Return code
            End If
        End If

        DebugPrint("OrderAllCancel R:001", "Log.txt")

        document = ObjIE_auKabucom.Document

        Dim inp As MSHTML.HTMLInputElement
        Dim a As HTMLAnchorElement
        Dim mode As Integer
        mode = 0

        ' mode 0 is the cash order list and mode 1 the margin order list. A list excluded by aMode
        ' is skipped through NEXT1.
        For mode = 0 To 1
            If mode = 0 And aMode <> 2 Then
                ObjIE_auKabucom.Navigate(kurlpass & "kabu.co.jp/Light/Trade/KabuEdit/EStockSelect.asp", 4)
            ElseIf mode = 1 And aMode <> 1 Then
                ObjIE_auKabucom.Navigate(kurlpass & "kabu.co.jp/Light/Trade/MarginEdit/EMarginSelect.asp", 4)
            Else
                GoTo NEXT1
            End If
            If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
                DebugPrint("OrderAllCancel R:002", "Log.txt")
                code = False
                OUT状態 = "失敗(IE TimeOut)"
                Return code
            End If
            Thread.Sleep(m_option_sleep)
            document = ObjIE_auKabucom.Document

            DebugPrint("OrderAllCancel R:003", "Log.txt")

            ' If the order-status heading is missing, the page is not the expected list and the
            ' whole cancellation is abandoned before any order is touched.
            If InStr(document.body.innerHTML, "お客様の現在のご注文状況です") = 0 Then
                Excelを手前に設定()
                DebugMsgBox("エラーが発生しました。取消処理を中断します", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, "")
                OUT状態 = "失敗(エラーが発生)"
                code = False
                Return code
            End If

            While True

                ' The no-orders message ends paging for this list.
                If InStr(document.body.innerHTML, "現在、お客様の取引情報は有りません。") Then
                    Exit While
                End If

                ' All cancel links are collected first. Their pages are opened only after both
                ' lists have been paged through, so paging never starts from a cancel form.
                For Each a In document.getElementsByTagName("a")
                    If a.innerText = "[取消]" Then
                        ct = ct + 1
                        url(ct) = a.href
                    End If
                Next

                Dim acc As Integer : acc = 0
                ' Unlike GetPositionList, any anchor whose text contains "次の" counts as the
                ' next-page link, and the first one is clicked.
                For Each a In document.getElementsByTagName("a")
                    If InStr(a.innerText, "次の") > 0 Then
                        acc = 1
                        a.click()
                        If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
                            DebugPrint("OrderAllCancel R:004", "Log.txt")
                            code = False
                            OUT状態 = "失敗(IE TimeOut)"
                            Return code
                        End If
                        Thread.Sleep(m_option_sleep)
                        document = ObjIE_auKabucom.Document
                        Exit For
                    End If
                Next
                ' When no next-page link was clicked, the list is exhausted.
                If acc = 0 Then
                    Exit While
                End If

            End While

NEXT1:
        Next
        DebugPrint("OrderAllCancel R:005", "Log.txt")

        ' Each collected link opens a cancel form that is submitted in turn, and one timeout ends
        ' the run with False.
        If ct > 0 Then

            Dim j As Integer
            For j = 1 To ct

                ObjIE_auKabucom.Navigate(url(j), 4)
                If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
                    DebugPrint("OrderAllCancel R:006", "Log.txt")
                    code = False
                    OUT状態 = "失敗(IE TimeOut)"
                    Return code
                End If
                Thread.Sleep(m_option_sleep)
                document = ObjIE_auKabucom.Document

                ' The password field is filled only when the page lacks the marker showing that
                ' the password is being omitted.
                If InStr(document.body.innerHTML, "【パスワード省略中】") = 0 Then
                    inp = CType(document.all.item("InputModel.PasswordForm.Password"), MSHTML.HTMLInputElement)
                    inp.value = g_kabucom_password
                End If

                ' The element named "Update" is clicked to submit the cancellation.
                inp = CType(document.all.item("Update"), MSHTML.HTMLInputElement)
                inp.click()
                If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
                    DebugPrint("OrderAllCancel R:007", "Log.txt")
                    code = False
                    OUT状態 = "失敗(IE TimeOut)"
                    Return code
                End If
                Thread.Sleep(m_option_sleep)

            Next
        End If

        DebugPrint("OrderAllCancel R:008", "Log.txt")
        Excelを手前に設定()
        ' Finding no cancel links is reported to the user but still returns True.
        If ct = 0 Then
            DebugMsgBox("取消し可能な注文データが見つかりませんでした。", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, "")
        Else
            DebugMsgBox("取り消し処理終了", MsgBoxStyle.OkOnly, "")
        End If
        On Error GoTo 0
        Return code

61000:
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName,
                        System.Reflection.MethodBase.GetCurrentMethod.Name,
                        last_message, Err.Description, OUT状態)
        On Error GoTo 0

        code = False
        Return code
    End Function

    ''' <summary>
    ''' Stores the cash and margin order-list addresses, built from kurlpass, in the two member
    ''' fields. These are the same pages OrderAllCancel opens.
    ''' </summary>
    Public Sub order_confirm()

        Dim document As MSHTML.HTMLDocument
        document = ObjIE_auKabucom.Document

        m_Genbutsu_Url = kurlpass & "kabu.co.jp/light/Trade/KabuEdit/EStockSelect.asp"
        m_Shinyou_Url = kurlpass + "kabu.co.jp/Light/Trade/MarginEdit/EMarginSelect.asp"

    End Sub

End Class
