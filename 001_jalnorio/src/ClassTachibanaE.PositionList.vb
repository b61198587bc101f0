' Reads the account's holdings from the broker's web pages by driving an embedded WebView2
' browser, and leaves them in the shared text field Plist as one tab-separated row per position.
' GetPositionListT first checks whether the page already shows a logged-in session and calls
' LoginT when it does not. It then makes two passes: pass 0 opens the stock screen and the
' sell-order list, and pass 1 opens the stock screen again and the repayment-order list. Each pass
' reads the list table page by page, following a "次のページ" link until there is none. Outcome is
' reported through ReturnCd and mess, and FinishSW is set to 1 once the Try block is left by any
' exit, including the Catch.
Option Compare Text
Imports Microsoft.Web.WebView2.Core
Imports System.Security.Cryptography
Imports System.Web
Imports System.Threading
Imports Newtonsoft.Json
Partial Public Class ClassTachibanaE
    Inherits ClassBase
    Implements IClassTachibanaE

    ''' <summary>
    ''' Returns no value; callers read Plist, mess and ReturnCd, and can poll FinishSW, which
    ''' becomes 1 only at the very end.
    ''' </summary>
    Public Async Function GetPositionListT() As Task        '建玉一覧取得
        Dim HTML As String, url As String
        Dim blnRet As Integer
        Const fncName As String = NameOf(GetPositionListT)

        ' GetTableCells fills these grids, and rows are read from index 2 up to out_top, so a
        ' table larger than 1001 rows or 21 columns does not fit.
        Dim b_table(1000, 20) As String
        Dim out_table(1000, 20) As String, out_top As Integer, i As Integer, j As Integer
        ' Only slots 1 to 6 of tate are written. count runs across both passes and every page, so
        ' only the first row of the whole run is written without a leading vbCrLf.
        Dim tate(7) As String, count As Integer
        Dim ino As Integer

        DebugPrint("ClassTachibanaE::GetPositionList R:000", "Log.txt")

        ' When AssignForm returns True, the browser control is set up with InitializeAsync before
        ' any script is run against it.
        If AssignForm("立花", m_userid, m_pass, m_meigi, Me) = True Then
            Await InitializeAsync()
        End If
        ' Both are cleared on each run because Plist is built below only by appending.
        mess = ""
        Plist = ""
        Try
            ' blnRet becomes 1 only when the form is visible, the body lacks the login prompt text
            ' and the URL is on the site's trading host; otherwise it keeps its default of 0 and
            ' the login path runs.
            If Form.Visible = True Then
                HTML = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                url = view2.CoreWebView2.Source
                If InStr(HTML, "e支店証券口座にログイン", CompareMethod.Text) = 0 And InStr(url, "https://tr2.e-shiten.jp/", CompareMethod.Text) > 0 Then
                    blnRet = 1
                End If
            End If
            If blnRet = 1 Then
                '建玉一覧取得
                DebugPrint("ClassTachibanaE::GetPositionList R:001", "Log.txt")

                ' Clicks the parent of the image whose alt text is 株式 by dispatching a synthetic
                ' click event; the same script opens the stock screen at each later step.
                Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""株式""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
                HTML = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                ' Even with an existing session, a stock screen without 商品案内 resets blnRet to 0 so
                ' that a fresh login follows.
                If InStr(HTML, "商品案内", CompareMethod.Text) = 0 Then
                    blnRet = 0
                End If
            End If
            If blnRet = 0 Then
                ' 株式(現物/信用)
                DebugPrint("ClassTachibanaE::GetPositionListT R:002", "Log.txt")

                Await LoginT()
                ' ReturnCd 8, 9, -1 and -2 all end the run. Exit Try skips to the end, where
                ' FinishSW is still set.
                If ReturnCd = ResultCode.ERROR_LOGIN Then
                    DebugMsgBox("ログインに失敗しました。再度お試しください。", MsgBoxStyle.OkOnly, "")
                    Exit Try
                ElseIf ReturnCd = ResultCode.ERROR_LOGIN_TIMEOUT Or ReturnCd = -1 Or ReturnCd = -2 Then
                    DebugMsgBox("ログインに失敗しました。再度お試しください。", MsgBoxStyle.OkOnly, "")
                    Exit Try
                End If
                ' After login, the stock screen is opened once and EdgeComplete waits for 商品案内
                ' before the two passes start.
                Await Sleep(m_option_sleep)
                Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""株式""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await EdgeComplete("商品案内", 0, 0)
                Await Sleep(m_option_sleep)

            End If
            ' 株式画面を複数回表示して、表示させないと保有一覧が取得できない問題を解決する。
            Dim sw As Object = New Stopwatch, i_kaisu As Integer

            Dim html3 As String

            ' 複数回実行
            For i_kaisu = 0 To 1
                ' Pass 0 covers the sell-order list, and pass 1 the repayment-order list; each
                ' fills the table loop below with different column rules.
                If i_kaisu = 0 Then
                    DebugPrint("ClassTachibanaE::GetPositionList R:003", "Log.txt")
                    ' ストップウォッチを開始する。
                    sw.Restart()
                    ' Clicking is repeated until the body HTML contains 商品案内 or the stopwatch
                    ' passes m_option_timeout milliseconds. With a timeout of 10000, a check at
                    ' 9,999 ms clicks again and a check at 10,001 ms ends the run.
                    Do While 1 = 1
                        Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""株式""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        Await EdgeComplete("", 0, 0)
                        ' スリープする
                        Await Sleep(m_option_sleep)

                        ' ReturnCd is checked after every wait: 8 is reported as a failure and 9
                        ' as a timeout, and both leave through Exit Try with mess set.
                        If ReturnCd = 8 Then
                            mess = "失敗(株式画面表示)"
                            DebugMsgBox("株式画面表示に失敗しました。再度お試しください。", MsgBoxStyle.OkOnly, "")
                            Exit Try
                        ElseIf ReturnCd = 9 Then
                            mess = "TimeOut(株式画面表示)"
                            DebugMsgBox("株式画面表示でタイムアウトしました。再度お試しください。", MsgBoxStyle.OkOnly, "")
                            Exit Try
                        Else
                            html3 = Await view2.CoreWebView2.ExecuteScriptAsync("e=document.querySelector('body');e.outerHTML;")
                            If InStr(html3, "商品案内", CompareMethod.Text) <> 0 Then
                                DebugPrint("ClassTachibanaE::GetPositionList R:003-1", "Log.txt")
                                Exit Do
                            Else
                                If m_option_timeout < sw.ElapsedMilliseconds Then
                                    DebugPrint("ClassTachibanaE::GetPositionList R:003-2", "Log.txt")
                                    mess = "失敗(株式画面表示)"
                                    DebugMsgBox("株式画面表示に失敗しました。再度お試しください。", MsgBoxStyle.OkOnly, "")
                                    Exit Try
                                End If
                            End If
                        End If
                    Loop

                    DebugPrint("ClassTachibanaE::GetPositionList R:003-3", "Log.txt")

                    ' Restarting gives the sell-order screen its own full timeout rather than what
                    ' the stock screen left over.
                    sw.Restart()

                    Do While 1 = 1
                        ' Clicks the anchor with this text. The target screen is recognised by the
                        ' filter box text 銘柄コードで絞り込み, not by its URL.
                        Await DispatchByText("a", "売付注文はこちら", 1)
                        Await EdgeComplete("", 0, 0)
                        ' スリープする

                        Await Sleep(m_option_sleep)


                        If ReturnCd = 8 Then
                            mess = "失敗(売却注文画面表示)"
                            DebugMsgBox("売却注文画面表示に失敗しました。再度お試しください。", MsgBoxStyle.OkOnly, "")
                            Exit Try
                        ElseIf ReturnCd = 9 Then
                            mess = "TimeOut(保有株式一覧(売却注文)"
                            DebugMsgBox("売却注文画面表示でタイムアウトしました。再度お試しください。", MsgBoxStyle.OkOnly, "")
                            Exit Try
                        Else
                            html3 = Await view2.CoreWebView2.ExecuteScriptAsync("e=document.querySelector('body');e.outerHTML;")

                            If InStr(html3, "銘柄コードで絞り込み", CompareMethod.Text) <> 0 Then
                                DebugPrint("ClassTachibanaE::GetPositionList R:003-4", "Log.txt")
                                Exit Do
                            Else
                                If m_option_timeout < sw.ElapsedMilliseconds Then
                                    DebugPrint("ClassTachibanaE::GetPositionList R:003-5", "Log.txt")
                                    mess = "失敗(売却注文画面表示)"
                                    DebugMsgBox("売却注文画面表示に失敗しました。再度お試しください。", MsgBoxStyle.OkOnly, "")
                                    Exit Try
                                End If
                            End If
                        End If
                    Loop
                Else
                    ' Same retry-until-商品案内 loop as pass 0, with its own log markers.
                    DebugPrint("ClassTachibanaE::GetPositionList R:004", "Log.txt")
                    sw.Restart()

                    Do While 1 = 1
                        Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""株式""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        Await EdgeComplete("", 0, 0)
                        ' スリープする
                        Await Sleep(m_option_sleep)

                        If ReturnCd = 8 Then
                            mess = "失敗(株式画面表示)"
                            DebugMsgBox("株式画面表示に失敗しました。再度お試しください。", MsgBoxStyle.OkOnly, "")
                            Exit Try
                        ElseIf ReturnCd = 9 Then
                            mess = "TimeOut(株式画面表示)"
                            DebugMsgBox("株式画面表示でタイムアウトしました。再度お試しください。", MsgBoxStyle.OkOnly, "")
                            Exit Try
                        Else
                            html3 = Await view2.CoreWebView2.ExecuteScriptAsync("e=document.querySelector('body');e.outerHTML;")
                            If InStr(html3, "商品案内", CompareMethod.Text) <> 0 Then
                                DebugPrint("ClassTachibanaE::GetPositionList R:004-1", "Log.txt")
                                Exit Do
                            Else
                                If m_option_timeout < sw.ElapsedMilliseconds Then
                                    DebugPrint("ClassTachibanaE::GetPositionList R:004-2", "Log.txt")
                                    mess = "失敗(株式画面表示)"
                                    DebugMsgBox("株式画面表示に失敗しました。再度お試しください。", MsgBoxStyle.OkOnly, "")
                                    Exit Try
                                End If
                            End If
                        End If
                    Loop
                    DebugPrint("ClassTachibanaE::GetPositionList R:004-3", "Log.txt")
                    sw.Restart()

                    ' When the stock screen shows no 返済注文はこちら link, Exit Try leaves the whole
                    ' method with only the pass 0 rows in Plist and without setting mess.
                    html3 = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                    If InStr(html3, "返済注文はこちら", CompareMethod.Text) <> 0 Then
                        Do While 1 = 1
                            Await DispatchByText("a", "返済注文はこちら", 1)
                            Await EdgeComplete("", 0, 0)
                            ' スリープする
                            Await Sleep(m_option_sleep)

                            If ReturnCd = 8 Then
                                mess = "失敗(返済注文画面表示)"
                                DebugMsgBox("返済注文画面表示に失敗しました。再度お試しください。", MsgBoxStyle.OkOnly, "")
                                Exit Try
                            ElseIf ReturnCd = 9 Then
                                mess = "TimeOut(返済注文画面表)"
                                DebugMsgBox("返済注文画面表示でタイムアウトしました。再度お試しください。", MsgBoxStyle.OkOnly, "")
                                Exit Try
                            Else
                                html3 = Await view2.CoreWebView2.ExecuteScriptAsync("e=document.querySelector('body');e.outerHTML;")
                                If InStr(html3, "銘柄コードで絞り込み", CompareMethod.Text) <> 0 Then
                                    DebugPrint("ClassTachibanaE::GetPositionList R:004-4", "Log.txt")
                                    Exit Do
                                Else
                                    If m_option_timeout < sw.ElapsedMilliseconds Then
                                        DebugPrint("ClassTachibanaE::GetPositionList R:004-5", "Log.txt")
                                        mess = "失敗(返済注文画面表示)"
                                        DebugMsgBox("返済注文画面表示に失敗しました。再度お試しください。", MsgBoxStyle.OkOnly, "")
                                        Exit Try
                                    End If
                                End If
                            End If
                        Loop
                    Else
                        Exit Try
                    End If
                End If

                ' One iteration per result page: read the table, append its rows, then follow the
                ' next-page link if one exists.
                Do
                    ' テーブルHTML取得
                    HTML = Await view2.ExecuteScriptAsync("document.querySelector('table.list.chrome').outerHTML;")
                    ' The script result comes back as JSON-quoted text, and ConvHTML turns it into
                    ' the TableHTML that GetTableCells splits into cells.
                    TableHTML = ConvHTML(HTML)
                    ' テーブル内のセル取得
                    GetTableCells(TableHTML, b_table, out_table, out_top)

                    '↓テスト用
                    DebugPrint("ClassTachibanaE::GetPositionList R:005", "Log.txt")
                    '↑テスト用


                    If i_kaisu = 0 Then
                        ' Rows from the sell-order list take columns 2, 4 and 5 (the last through
                        ' cutoff with "株"), and fields 5 and 6 are fixed to 現物 and 買建. Each row is
                        ' six fields, each followed by a tab, so every row ends with a tab.
                        For i = 2 To out_top
                            tate(1) = b_table(i, 2)
                            tate(2) = ""
                            tate(3) = b_table(i, 4)
                            tate(4) = cutoff(b_table(i, 5), "", "株", 1, 0, 0)
                            tate(5) = "現物"
                            tate(6) = "買建"

                            count += 1
                            If count > 1 Then
                                Plist = Plist & vbCrLf
                            End If
                            For j = 1 To 6
                                Plist = Plist & tate(j) & vbTab
                            Next
                        Next
                    Else
                        For i = 2 To out_top
                            ' Rows whose column 3 reads 明細 are skipped, and the rest take columns
                            ' 3, 4, 6, 9 and 7.
                            If b_table(i, 3) <> "明細" Then
                                tate(1) = b_table(i, 3)
                                tate(2) = b_table(i, 4)
                                tate(3) = b_table(i, 6)
                                tate(4) = cutoff(b_table(i, 9), "", "株", 1, 0, 0)
                                ' Fields 5 and 6 both come from column 7, with "?" given to cutoff
                                ' once as the second argument and once as the third.
                                tate(5) = cutoff(b_table(i, 7), "?", "", 1, 0, 0)
                                tate(6) = cutoff(b_table(i, 7), "", "?", 1, 0, 0)
                                count += 1
                                If count > 1 Then
                                    Plist = Plist & vbCrLf
                                End If
                                For j = 1 To 6
                                    Plist = Plist & tate(j) & vbTab
                                Next
                            End If
                        Next

                    End If


                    DebugPrint("ClassTachibanaE::GetPositionList R:006", "Log.txt")
                    ' js is a shared StringBuilder. It is emptied first so that the script holds
                    ' only the page-link search.
                    js.Length = 0

                    ' The script returns the index of the first link whose text includes 次のページ, or
                    ' -1 when no such link exists.
                    js.AppendLine("var ino=-1;")
                    js.AppendLine("for (let i = 0; i < document.links.length; i++)")
                    js.AppendLine("{")

                    js.AppendLine("  str=document.links[i].innerText;")
                    js.AppendLine("  if(str.includes('次のページ')) {")
                    js.AppendLine("    ino=i;")
                    js.AppendLine("    break;")
                    js.AppendLine("  }")
                    js.AppendLine("}")

                    js.AppendLine("ino;")

                    ' The script's value comes back as JSON text, such as "3" or "-1", and is
                    ' converted to Integer on assignment, so -1 ends paging for this pass.
                    ino = Await view2.ExecuteScriptAsync(js.ToString)
                    If ino = -1 Then
                        Exit Do
                    End If
                    ' Clicks the link at the index just found, then waits for the next page so
                    ' that the next iteration reads its table.
                    Await view2.ExecuteScriptAsync("e=document.links[" & ino & "];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await EdgeComplete("", 0, 0)
                    Await Sleep(m_option_sleep)
                Loop
            Next

        Catch ex As Exception
            DebugPrint("ClassTachibanaE::GetPositionList R:098", "Log.txt")
            ' Any exception is reported as ReturnCd 8, with a message built by
            ' HandleOrderException that is shown and logged.
            ReturnCd = 8
            mess = HandleOrderException(fncName, "建玉取得", ex, False, False)
            DebugMsgBox(mess, MsgBoxStyle.OkOnly, "")
            DebugPrint(mess)
        End Try
        DebugPrint("ClassTachibanaE::GetPositionList R:099", "Log.txt")
        ' Reached after every exit from the Try block, so waiting callers are always released,
        ' even after a failure.
        FinishSW = 1
    End Function


End Class
