' Collects the account's holdings from the brokerage pages shown in a WebView2 control and writes
' them into Plist as tab-separated text, one line per position. The method first checks for a
' logged-in session using the page body, the URL and a My Page marker, and calls LoginT only when
' that check fails. It then reads cash holdings from the sell-order pages and margin positions
' from the repayment-order pages, following "next" links page by page. Both passes share i2 and
' Plist, so every row after the first is preceded by CRLF. FinishSW is set to 1 once the Try block
' ends, whether it ended normally or through the Catch.
Option Compare Text
Option Strict Off
Option Explicit On
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.Threading.Tasks
Imports System.Web
Partial Public Class ClassKabucomE2
    Inherits ClassBase
    Implements IClassKabucomE2
    ''' <summary>
    ''' Each output row has eight fields (code, market, name, quantity, account kind, side, unused,
    ''' price), and each field is followed by a tab, so a row ends with a trailing tab.
    ''' </summary>
    Public Async Function GetPositionListT() As Task
        Dim st As Integer
        Dim i As Integer
        Dim i2 As Integer
        Dim n As Integer
        Dim cn As Integer
        Dim unit As Integer
        Dim c2(,), ca2(,) As String
        Dim c(,), ca(,) As String

        ' i2 counts the rows emitted by both passes and decides whether a CRLF separator is needed
        ' before the next row.
        i2 = 0

        DebugPrint("ClassKabucomE2::GetIPositionListT:001", "Log.txt")

        ' AssignForm returning True means the browser form was newly bound, so WebView2 must be
        ' initialized before any script runs.
        If AssignForm("三菱UFJ eスマート証券", m_userid, m_pass, m_meigi, Me) = True Then

            Await InitializeAsync()
        End If
        ' Plist is cleared here so that a failed run leaves no rows from an earlier call.
        mess = ""
        Plist = ""

        Try

            ' An existing session is looked for only when the form is visible; otherwise st stays
            ' 0 and login is forced.
            If Form.Visible = True Then

                DebugPrint("ClassKabucomE2::GetIPositionListT R:002", "Log.txt")

                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                Dim url As String = view2.CoreWebView2.Source
                ' A session counts as live only if the login-screen text is absent and the URL is
                ' still on the brokerage domain.
                If InStr(html, "お客様ログイン画面", CompareMethod.Text) = 0 And InStr(url, ".kabu.co.jp/", CompareMethod.Text) > 0 Then
                    st = 1 'ログイン済み
                End If
            End If

            If st = 1 Then
                DebugPrint("ClassKabucomE2::GetIPositionListT R:003", "Log.txt")

                ' Opening My Page checks that the session really works; the page must contain
                ' "SearchWord", or st falls back to 0.
                Await DispatchByHTML("a", "*マイページ*", 1)

                Await EdgeComplete(確認文, 0, 0)


                Await Sleep(ClassBase.m_option_sleep)
                html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))
                If InStr(html, "SearchWord", CompareMethod.Text) = 0 Then
                    st = 0
                End If

            End If

            If st = 0 Then

                DebugPrint("ClassKabucomE2::GetIPositionListT R:004", "Log.txt")

                Await LoginT()

                ' ReturnCd values 8, 9 and -1 from LoginT all end the run with result -2.
                If ReturnCd = 8 Then
                    result = -2
                    GoTo EXIT_SUB
                ElseIf ReturnCd = 9 Or ReturnCd = -1 Then
                    result = -2
                    GoTo EXIT_SUB
                Else
                    Await Sleep(ClassBase.m_option_sleep)

                End If

            End If

            If Await AbortIfTabMenuMode() Then
                result = -2
                GoTo EXIT_SUB
            End If

            DebugPrint("ClassKabucomE2::GetIPositionListT R:005", "Log.txt")

            ' Cash holdings are listed on the sell-order page.
            Await DispatchByText("a", "売注文", 1)
            Await EdgeComplete(確認文, 0, 0)

            Await Sleep(ClassBase.m_option_sleep)


            ' Navigation errors (8) end with result -2, and the retry limit (9) is reported as a
            ' timeout with result 0. The same mapping is used again for the repayment page.
            If ReturnCd = 8 Then ' 8:error
                result = -2
                mess = "失敗(売注文画面表示)"
                GoTo EXIT_SUB
            ElseIf ReturnCd = 9 Then ' 9:回数制限
                result = 0 '0.TimeOut
                mess = "TimeOut(売注文画面表示)"
                GoTo EXIT_SUB
            End If


            Dim tx As String = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")

            html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))

            ' If the page has no transactions, the cash pass is skipped and the margin pass
            ' starts.
            If InStr(html, "該当するお取引情報はございません", CompareMethod.Text) > 0 Then
                ' No positions
                DebugPrint("ClassKabucomE2::GetIPositionListT R:006", "Log.txt")

                GoTo RPL_START
            Else

                DebugPrint("ClassKabucomE2::GetIPositionListT R:007", "Log.txt")

            End If

' Each page of the cash list comes back here. The arrays are sized again so that cells from the
' previous page cannot leak in.
POS_LOOP:
            ReDim ca2(1000, 20), c2(1000, 20)



            Dim tab As String = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('table.table1');e.outerHTML;"))
            DebugPrint("ClassKabucomE2::GetIPositionListT R:008", "Log.txt")


            ' GetTableCells2 fills c2 with cell text and ca2 with cell markup, and cn is the row
            ' count. Row 1 is the header, so fewer than 2 rows means there is no data.
            GetTableCells2(tab, c2, ca2, cn)

            If cn < 2 Then GoTo RPL_START

            i = 1
            Do
                DebugPrint("ClassKabucomE2::GetIPositionListT R:009", "Log.txt")

                i = i + 1
                If i > cn Then Exit Do

                ' Rows whose name column is blank or only spaces are skipped.
                If Replace(c2(i, 2), " ", "") = "" Then
                    ' skip
                Else
                    Dim prow(8) As String
                    txt = c2(i, 2)
                    ' The security code is the text between the brackets in column 2. The name is
                    ' the text before the opening bracket.
                    prow(1) = cutoff(txt, "(", ")", 1, 0, 0)
                    prow(2) = ""
                    prow(3) = Replace(trimx(cutoff(txt, "", "(", 1, 0, 0), 0), "?", "")
                    prow(6) = "買建"
                    ' The price is taken from the last "?" marker in column 4 up to "円".
                    prow(8) = trimx(cutoff(c2(i, 4), "?", "円", InStrRev(c2(i, 4), "?"), 0, 0), 0)

                    txt = GetTRHTML(tab, i)

                    Dim nk As Integer = 0 '売却
                    Dim ns As Integer = 0 'プチ売却
                    ' The action icons in column 8 tell which sell buttons exist. 売却 marks
                    ' full-unit shares and プチ売却 marks odd-lot shares, and a holding can have both.
                    If InStr(ca2(i, 8), "alt=売却", CompareMethod.Text) > 0 Then nk = 1
                    If InStr(ca2(i, 8), "alt=プチ売却", CompareMethod.Text) > 0 Then ns = 1

                    ' Anything in brackets after the quantity is dropped. The 株 suffix, "?" and
                    ' thousands commas are then removed, leaving a bare number.
                    If InStr(c2(i, 3), "(", CompareMethod.Text) > 0 Then
                        c2(i, 3) = cutoff(c2(i, 3), "", "(", 1, 0, 0)
                    End If
                    prow(4) = Trim(Replace(Replace(Replace(c2(i, 3), "株", ""), "?", ""), ",", ""))

                    Dim pr, tan As Double
                    pr = 0
                    tan = 0
                    ' When both buttons exist, the combined quantity must be split, so the
                    ' security's page is opened to read its trading unit.
                    If nk = 1 And ns = 1 Then '単元株と単元未満株の両方
                        Await DispatchByHTML("a", "*" & "trric=" & Uri.EscapeDataString(prow(1)) & "*", 1)
                        Await EdgeComplete(確認文, 0, 0)


                        Await Sleep(ClassBase.m_option_sleep)

                        html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))

                        ' The unit is the text between ">" and "株", searched from 10 characters
                        ' after the 売買単位 label.
                        unit = cutoff(html, ">", "株", InStr(html, "売買単位", CompareMethod.Text) + 10, 0, 0)
                        ' GoBack returns to the sell-order list so the following rows and the
                        ' pager still belong to the table read above.
                        view2.GoBack()
                        Await EdgeComplete(確認文, 0, 0)


                        Await Sleep(ClassBase.m_option_sleep)

                        pr = prow(4)
                        ' Full units are the quantity rounded down to a multiple of the unit. For
                        ' example, 250 shares with a unit of 100 give 200 現物 and 50 単元未満株, emitted
                        ' as two rows.
                        tan = Int(pr / unit) * unit
                        pr = pr - tan
                        prow(4) = tan
                        prow(5) = "現物"
                        i2 = i2 + 1
                        If i2 > 1 Then Plist = Plist & vbCrLf
                        For n = 1 To 8
                            Plist = Plist & prow(n) & vbTab
                        Next
                        prow(4) = pr
                        prow(5) = "単元未満株"
                        i2 = i2 + 1
                        If i2 > 1 Then Plist = Plist & vbCrLf
                        For n = 1 To 8
                            Plist = Plist & prow(n) & vbTab
                        Next

                    ElseIf nk = 1 Then '売
                        ' Only one kind of sell button means the whole quantity goes into a single
                        ' row of that kind.
                        prow(5) = "現物"
                        i2 = i2 + 1
                        If i2 > 1 Then Plist = Plist & vbCrLf
                        For n = 1 To 8
                            Plist = Plist & prow(n) & vbTab
                        Next
                    ElseIf ns = 1 Then
                        prow(5) = "単元未満株"
                        i2 = i2 + 1
                        If i2 > 1 Then Plist = Plist & vbCrLf
                        For n = 1 To 8
                            Plist = Plist & prow(n) & vbTab
                        Next
                    End If

                End If

            Loop

            DebugPrint("ClassKabucomE2::GetIPositionListT R:010", "Log.txt")

            ' ExecuteScriptAsync returns JSON, so the anchor count arrives as a string that is
            ' converted implicitly, and link text arrives with double quotes, which the Like
            ' patterns include.
            cn = Await view2.ExecuteScriptAsync("document.getElementsByTagName('a').length;")

            ' The first link whose text matches 次の…件 is clicked to load the next page. If none
            ' matches, the loop ends with i equal to cn and no jump is made.
            For i = 0 To cn - 1 Step 1 '次の件をクリックしてリストを更新、なければ終了
                txt = Await view2.ExecuteScriptAsync("document.getElementsByTagName('a')[" & i & "].innerText;")
                If txt Like Chr(34) & "次の*件" & Chr(34) Then
                    Await view2.ExecuteScriptAsync("document.getElementsByTagName('a')[" & i & "].click();")
                    Await EdgeComplete(確認文, 0, 0)
                    Await Sleep(ClassBase.m_option_sleep)

                    Exit For
                End If
            Next
            If i < cn Then GoTo POS_LOOP

            '返済注文
RPL_START:

            DebugPrint("ClassKabucomE2::GetIPositionListT R:012", "Log.txt")

            ' Margin positions are listed on the repayment-order page.
            Await DispatchByText("a", "返済注文", 1)
            Await EdgeComplete(確認文, 0, 0)

            Await Sleep(ClassBase.m_option_sleep)

            If ReturnCd = 8 Then ' 8:error
                result = -2
                mess = "失敗(返済注文画面表示)"
                GoTo EXIT_SUB
            ElseIf ReturnCd = 9 Then ' 9:回数制限
                result = 0 '0.TimeOut
                mess = "TimeOut(返済注文画面表示)"
                GoTo EXIT_SUB
            End If

            tx = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")

            html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"))

            If InStr(html, "該当するお取引情報はございません", CompareMethod.Text) > 0 Then
                GoTo EXIT_SUB
            End If


            ' The loop looks for the link that switches to the per-security (bulk repayment) view.
            ' i ends as the 1-based index of that link, or cn + 1 if it is missing.
            cn = Await view2.ExecuteScriptAsync("document.getElementsByTagName('a').length;")
            If cn <= 0 Then GoTo RPL_CLICK
            i = 1
            Do
                txt = Await view2.ExecuteScriptAsync("document.getElementsByTagName('a')[" & Trim(i - 1) & "].innerText;")
                txt = Replace(txt, Chr(34), "")
                If InStr(txt, "[銘柄毎(一括返済)の表示に切替]", CompareMethod.Text) > 0 Then
                    Exit Do
                End If

                i = i + 1
                If i > cn Then Exit Do

            Loop

RPL_CLICK:
            If i <= cn Then
                ' A synthetic MouseEvents click is dispatched on the matched link, and stat
                ' records that the switch was made.
                Await view2.ExecuteScriptAsync("e=document.getElementsByTagName('a')[" & Trim(i - 1) & "];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                stat = 1
            End If

            Await EdgeComplete(確認文, 0, 0)

            Await Sleep(ClassBase.m_option_sleep)

RPL_LOOP:
            ' Each page of the margin list comes back here, with fresh arrays.
            ReDim c(1000, 20), ca(1000, 20)
            Dim marginRow() As String


            ' Margin rows are in the second table.table1 on the page (index 1).
            Dim tab1 As String = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelectorAll('table.table1')[1];e.outerHTML;")

            ' Row cells are read from ca here; as in the cash pass, a row count below 2 means
            ' there is no data.
            GetTableCells(ConvHTML(tab1), ca, c, cn)

            If cn < 2 Then GoTo EXIT_SUB

            i = 1
RPL_LOOP1:
            i = i + 1
            If i > cn Then GoTo NEXT_ROWL

            If Replace(ca(i, 2), " ", "") = "" Then
                ' skip
                GoTo RPL_LOOP1
            Else

                ReDim marginRow(8)
                txt = ca(i, 2)
                ' Column 2 holds the name followed by (code/market). The code is the text between
                ' "(" and "/", and the market is between "/" and ")".
                marginRow(1) = cutoff(txt, "(", "/", 1, 0, 0)
                marginRow(3) = Replace(trimx(cutoff(txt, "", "(", 1, 0, 0), 0), "?", "")
                marginRow(2) = cutoff(txt, "/", ")", 1, 0, 0)

                ' The side is column 3 with "?" removed and 建 appended, taken before the bracketed
                ' part of column 3 is stripped.
                marginRow(6) = trimx(Replace(ca(i, 3), "?", ""), 0) & "建"

                If InStr(ca(i, 3), "(", CompareMethod.Text) > 0 Then
                    ca(i, 3) = cutoff(ca(i, 3), "", "(", 1, 0, 0)
                End If
                If InStr(ca(i, 5), "(", CompareMethod.Text) > 0 Then
                    ca(i, 5) = cutoff(ca(i, 5), "", "(", 1, 0, 0)
                End If
                marginRow(4) = Trim(Replace(Replace(Replace(ca(i, 5), "株", ""), "?", ""), ",", ""))

                ' The price is the last line of column 6 with 円 removed. The account kind comes
                ' from column 9.
                marginRow(8) = trimx(Replace(Mid(ca(i, 6), InStrRev(ca(i, 6), vbLf) + 1), "円", ""), 0)

                marginRow(5) = trimx(Replace(ca(i, 9), "?", ""), 0)
                i2 = i2 + 1
                If i2 > 1 Then Plist = Plist & vbCrLf
                For n = 1 To 8
                    Plist = Plist & marginRow(n) & vbTab
                Next
            End If
            GoTo RPL_LOOP1

NEXT_ROWL:

            DebugPrint("ClassKabucomE2::GetIPositionListT R:013", "Log.txt")

            ' The pager cell decides whether this was the last page. For a range such as x-y件／z件,
            ' the run stops when y equals the total z.
            cn = Await view2.ExecuteScriptAsync("document.getElementsByTagName('td').length;")
            For i = 0 To cn - 1 Step 1
                txt = Await view2.ExecuteScriptAsync("document.getElementsByTagName('td')[" & i & "].innerText;")

                If txt Like Chr(34) & "*-*件／*件" & Chr(34) Then
                    If cutoff(txt, "-", "件", 1, 0, 0) = cutoff(txt, "／", "件", 1, 0, 0) Then
                        GoTo EXIT_SUB
                    Else
                        ' A range cell that is not on the last page jumps past the second check,
                        ' which would otherwise also match the same text.
                        GoTo SKIP_RPLLOOP
                    End If
                End If

                ' When everything fits on one page (n件／z件), the run stops once n equals z.
                If txt Like Chr(34) & "*件／*件" & Chr(34) Then '全件表示の場合

                    If cutoff(txt, Chr(34), "件", 1, 0, 0) = cutoff(txt, "／", "件", 1, 0, 0) Then
                        GoTo EXIT_SUB
                    End If

                End If

SKIP_RPLLOOP:
            Next

            cn = Await view2.ExecuteScriptAsync("document.getElementsByTagName('a').length;")
            For i = 0 To cn - 1 Step 1
                txt = Await view2.ExecuteScriptAsync("document.getElementsByTagName('a')[" & i & "].innerText;")
                ' Otherwise the 次の…件 link is clicked, and the loop goes back to read the new page.
                ' With no such link the run ends.
                If txt Like Chr(34) & "次の*件" & Chr(34) Then
                    Await view2.ExecuteScriptAsync("document.getElementsByTagName('a')[" & i & "].click();")
                    Await EdgeComplete(確認文, 0, 0)
                    Await Sleep(ClassBase.m_option_sleep)
                    GoTo RPL_LOOP

                End If
            Next
            GoTo EXIT_SUB

EXIT_SUB:

        Catch ex As Exception


            DebugPrint("ClassKabucomE2::GetPositionListT R:099", "Log.txt")

            ' Any exception is reported as error 8, and HandleOrderException builds the message
            ' text.
            ReturnCd = 8
            mess = HandleOrderException("GetPositionListT", "建玉取得", ex, False, True)

        End Try
        DebugPrint("ClassKabucomE2::GetIPositionListT R:016", "Log.txt")

        ' FinishSW marks the call as finished for whoever is polling it.
        FinishSW = 1 '完了

    End Function

End Class
