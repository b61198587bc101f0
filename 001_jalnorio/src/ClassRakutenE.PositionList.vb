' Collects the account's spot holdings and margin positions from the broker's member web pages
' through a WebView2 browser and turns them into one tab-separated text in Plist. GetPositionListT
' first checks whether the browser already holds a logged-in session and calls LoginT when it does
' not. It then makes two passes, first the holdings list and then the margin position list, paging
' through each with a "next" link. Shared fields carry the results out: Plist holds the lines,
' mess and ReturnCd hold failures, and FinishSW is set to 1 at the end. Option Compare Text makes
' the file's = and <> string tests, such as the checks against "null", compare as text rather than
' binary.
Option Compare Text

Partial Public Class ClassRakutenE
    Inherits ClassBase

    ''' <summary>
    ''' Plist is rebuilt from empty on each call. Each output line holds OrderItem(1) to
    ''' OrderItem(6), each followed by a tab, so every line ends in a tab and OrderItem(7) never
    ''' reaches Plist. Lines are joined by CRLF, and imax_k counts the lines written over both
    ''' passes so that only the first line gets no leading CRLF.
    ''' </summary>
    Public Async Function GetPositionListT() As Task

        ' 建玉詳細一覧を取得（楽天証券） self::GetPositionListT [clsRakuten-only]
        '
        '   結果は Plist に設定（1行に 銘柄コード, Excel該当CD, 銘柄名, 保有数量, 保有区分, 売建区分 をタブ区切り）

        Dim OrderItem(7) As String

        Dim i As Integer
        Dim loginFlg As Integer
        Dim imax As Integer
        Dim ctr2 As Integer
        Dim ar() As String
        Dim ar2() As String
        Dim k As Integer
        Dim bzk As Integer
        Dim imax_k As Integer
        Dim buf As String
        Dim stbuf As String
        Dim tan_su As Integer
        Dim j_imax As Integer
        Dim sp_unit_su As Integer
        Dim ge_unit_su As Integer
        Dim rem_su As Integer
        Dim hold_su As Integer
        Dim bstrLocation As String

        Try
            ' When AssignForm returns True, the browser is initialized here, before any view2 call
            ' below.
            If AssignForm("楽天", m_userid, m_pass, m_meigi, Me) Then
                Await InitializeAsync()
            End If
            Me.Plist = ""

            'ログインIDとパスワードを入力して、ログインしてください
            loginFlg = 0
            ' The session counts as live only when three things hold: the form is visible, the
            ' page body lacks the login prompt text, and the current URL is on the member host.
            ' After that, clicking 国内株式 must land on a page whose text contains 国内株式トップ. Any
            ' failed test leaves loginFlg at 0, so LoginT runs. A hidden form always goes to
            ' LoginT.
            If Form.Visible = True Then
                'クローム版
                Dim body As String

                body = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                stbuf = view2.CoreWebView2.Source
                i = InStr(body, "ログインIDとパスワードを入力して、ログインしてください", CompareMethod.Text)
                If i = 0 And InStr(stbuf, "https://member.rakuten-sec.co.jp/", CompareMethod.Text) > 0 Then
                    loginFlg = 1
                End If
            End If

            If loginFlg = 1 Then
                '「国内株式」をクリック
                Await DispatchByText("a", "国内株式", 1)
                Await EdgeComplete("", 0, 0)
                Await Sleep(m_option_sleep)

                stbuf = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                If InStr(stbuf, "国内株式トップ", CompareMethod.Text) = 0 Then
                    loginFlg = 0
                End If
            End If

            'ログイン
            If loginFlg = 0 Then
                DebugPrint("ClassRakutenE::GetPositionListTT R:002", "Log.txt")
                ' LoginT reports through ReturnCd. The values 8, 9 and -1 skip both passes and go
                ' straight to gposout, leaving Plist empty.
                Await LoginT()
                'Error トラップ
                If ReturnCd = 8 OrElse ReturnCd = 9 OrElse ReturnCd = -1 Then
                    GoTo gposout
                End If
                Await Sleep(m_option_sleep)
            End If

            ' imax_k is reset once, before both passes, so the CRLF rule for Plist spans holdings
            ' lines and margin lines alike.
            imax_k = 0
            ' Pass 0 reads the holdings list and pass 1 reads the margin position list. A "null"
            ' row count in pass 0 jumps to gpos30 and ends only that pass.
            For ctr2 = 0 To 1

                If ctr2 = 0 Then

                    DebugPrint("ClassRakutenE::GetPositionListT R:003", "Log.txt")
                    '「保有商品一覧表示」へ
                    buf = "https://member.rakuten-sec.co.jp/app/ass_jp_stk_possess_lst.do;BV_SessionID=" & session_id & "?eventType=directInit&gmn=J&smn=01&lmn=01&fmn=01"
                    view2.CoreWebView2.Navigate(buf)
                    Await EdgeComplete("", 0, 0)
                    Await Sleep(m_option_sleep)
                    ' ReturnCd 9 after the page load is treated as a timeout. The function ends
                    ' with mess set and no further passes.
                    If ReturnCd = 9 Then
                        '失敗(タイムアウト)
                        mess = "TimeOut(保有商品一覧表示)"
                        GoTo gposout
                    End If

                    Await Check_ErrorDisplay()

                    ' Check_ErrorDisplay fills errmess, and any text there stops the whole
                    ' function. The batch-processing text maps to a fixed mess, and any other text
                    ' is wrapped as 失敗(...).
                    If errmess <> "" Then
                        If InStr(errmess, "バッチ処理中のため", CompareMethod.Text) > 0 Then
                            mess = "失敗(バッチ処理中)"
                        Else
                            mess = "失敗(" & errmess & ")"
                        End If
                        DebugMsgBox("保有商品一覧に移動できません。メンテナンス時間の可能性があります。処理を中断します。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                        GoTo gposout
                    End If

                    ' Each turn of this loop reads the three tables of the current page (特定口座,
                    ' 一般口座, 株式累投) and then tries the next-page link.
                    Do

                        '特定口座 行数
                        txt = Await view2.ExecuteScriptAsync("document.querySelectorAll('#poss-tbl-sp > tbody > tr').length;")
                        ' A "null" count jumps to gpos30, which also skips the 一般口座 and 株式累投
                        ' tables and any later pages of this pass.
                        If txt <> "null" Then
                            imax = CInt(txt)
                        Else
                            GoTo gpos30
                        End If
                        ' The loop reads rows nth-child(2) through nth-child(count-2), skipping
                        ' the first row and the last two. Example: 7 rows give imax 3, so k runs 0
                        ' to 3 and rows 2 to 5 are read. A count of 3 or fewer makes imax
                        ' negative, and no row is read.
                        imax = imax - 4

                        For k = 0 To imax

                            txt = Await view2.ExecuteScriptAsync("document.querySelector('#poss-tbl-sp > tbody > tr:nth-child(" & 2 + k & ")').innerText;")
                            ' innerText comes back as a JSON string literal, so line breaks and
                            ' tabs appear as the two-character sequences \n and \t. The quotes and
                            ' \n pairs are removed, and the cells are split on the literal \t
                            ' pair. Example: a row text A<tab>B<newline>C arrives as "A\tB\nC",
                            ' becomes A\tBC, and splits into A and BC.
                            txt = Replace(Replace(txt, Chr(34), ""), "\n", "")
                            ar = Split(txt, "\t")

                            buf = Await view2.ExecuteScriptAsync("document.querySelector('#poss-tbl-sp > tbody > tr:nth-child(" & 2 + k & ")').outerHTML;")
                            '個別詳細
                            stbuf = buf
                            ' sp_unit_su stays 1 unless the row HTML contains lessUnitBackFlag=8.
                            ' With a unit of 1 the whole holding counts as round lot, and no 単元未満株
                            ' line is written.
                            sp_unit_su = 1
                            If InStr(stbuf, "lessUnitBackFlag=8", CompareMethod.Text) > 0 Then
                                ' The href of the link inside the row's nested table is read, and
                                ' the quotes from the JSON result are stripped before navigating.
                                buf = Await view2.ExecuteScriptAsync("document.querySelector('#poss-tbl-sp > tbody > tr:nth-child(" & 2 + k & ") table a').href;")

                                buf = Replace(buf, Chr(34), "", 1, -1, CompareMethod.Text)
                                ' Reading the unit size leaves the list page. The browser goes
                                ' back to the same list page afterwards so that the next row
                                ' selector runs against the list.
                                view2.CoreWebView2.Navigate(buf)
                                Await EdgeComplete("", 0, 0)
                                Await Sleep(m_option_sleep)

                                '単元株数
                                stbuf = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                                ' The detail page text is also a JSON literal, so the search
                                ' marker uses the literal \t pair after 単元株数. A unit of 0 would
                                ' raise a division error in the split below, which the Catch turns
                                ' into ReturnCd 8.
                                sp_unit_su = CInt(cutoff(stbuf, "単元株数\t", "株", 1, 0, 0))

                                '「保有商品一覧表示」に戻る
                                view2.CoreWebView2.GoBack()
                                Await EdgeComplete("", 0, 0)
                                Await Sleep(m_option_sleep)
                            End If

                            ' Only rows whose second and third cells are non-empty produce output.
                            ' ar(1) is taken as the code, ar(2) as the name, and ar(5) holds the
                            ' quantity text ending in 株.
                            If ar(1) <> "" And ar(2) <> "" Then
                                hold_su = CInt(Trim(cutoff(ar(5), "", "株", 1, 0, 0)))

                                ' Integer division rounds the holding down to whole units, and Mod
                                ' gives the rest. Example: 250 shares with a unit of 100 give
                                ' tan_su 200 and rem_su 50, so two lines are written: 200 as 現物
                                ' and 50 as 単元未満株.
                                tan_su = (hold_su \ sp_unit_su) * sp_unit_su
                                rem_su = hold_su Mod sp_unit_su

                                '単元株
                                If tan_su > 0 Then
                                    OrderItem(1) = ar(1) '銘柄コード
                                    OrderItem(3) = ar(2) '銘柄名
                                    ' OrderItem(2) stays empty for holdings lines; only margin
                                    ' rows fill it.
                                    OrderItem(2) = ""
                                    OrderItem(4) = CStr(tan_su) '保有数量
                                    OrderItem(5) = "現物" '保有区分
                                    OrderItem(6) = "買建"  '売建区分
                                    OrderItem(7) = "" 'ロスカット
                                    ' imax_k is incremented before the test, so a CRLF goes before
                                    ' every line except the very first one in Plist.
                                    imax_k += 1
                                    If imax_k > 1 Then
                                        Plist = Plist & vbCrLf
                                    End If
                                    ' The loop stops at 6, so the OrderItem(7) value set above is
                                    ' not written.
                                    j_imax = 1
                                    Do While j_imax <= 6
                                        Plist = Plist & OrderItem(j_imax) & Chr(9)
                                        j_imax += 1
                                    Loop
                                End If
                                '単元未満株
                                If rem_su > 0 Then
                                    OrderItem(1) = ar(1) '銘柄コード
                                    OrderItem(3) = ar(2) '銘柄名
                                    OrderItem(2) = ""
                                    OrderItem(4) = CStr(rem_su) '保有数量
                                    OrderItem(5) = "単元未満株" '保有区分
                                    OrderItem(6) = "買建"  '売建区分
                                    OrderItem(7) = "" 'ロスカット
                                    imax_k += 1
                                    If imax_k > 1 Then
                                        Plist = Plist & vbCrLf
                                    End If
                                    j_imax = 1
                                    Do While j_imax <= 6
                                        Plist = Plist & OrderItem(j_imax) & Chr(9)
                                        j_imax += 1
                                    Loop
                                End If
                            End If

                        Next k

                        '一般口座 行数
                        txt = Await view2.ExecuteScriptAsync("document.querySelectorAll('#poss-tbl-ge > tbody > tr').length;")
                        If txt <> "null" Then
                            imax = CInt(txt)
                        Else
                            GoTo gpos30
                        End If
                        ' The 一般口座 table uses the same row window as 特定口座, rows 2 to count-2, so a
                        ' count of 3 or fewer reads nothing.
                        imax = imax - 4

                        For k = 0 To imax

                            txt = Await view2.ExecuteScriptAsync("document.querySelector('#poss-tbl-ge > tbody > tr:nth-child(" & 2 + k & ")').innerText;")
                            txt = Replace(Replace(txt, Chr(34), ""), "\n", "")
                            ar = Split(txt, "\t")

                            buf = Await view2.ExecuteScriptAsync("document.querySelector('#poss-tbl-ge > tbody > tr:nth-child(" & 2 + k & ")').outerHTML;") '個別詳細
                            ' Unlike the 特定口座 loop, the row HTML goes through ConvHTML before the
                            ' lessUnitBackFlag=8 test.
                            buf = ConvHTML(buf)
                            stbuf = buf
                            ' ge_unit_su has the same role as sp_unit_su in the 特定口座 loop. It defaults to
                            ' 1, so the whole holding is a round lot unless the detail page gives
                            ' a unit size.
                            ge_unit_su = 1
                            If InStr(stbuf, "lessUnitBackFlag=8", CompareMethod.Text) > 0 Then
                                buf = Await view2.ExecuteScriptAsync("document.querySelector('#poss-tbl-ge > tbody > tr:nth-child(" & 2 + k & ") table a').href;")
                                buf = Replace(buf, Chr(34), "", 1, -1, CompareMethod.Text)
                                view2.CoreWebView2.Navigate(buf)
                                Await EdgeComplete("", 0, 0)
                                Await Sleep(m_option_sleep)

                                '単元株数
                                stbuf = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                                ge_unit_su = CInt(cutoff(stbuf, "単元株数\t", "株", 1, 0, 0))

                                '「保有商品一覧表示」に戻る
                                view2.CoreWebView2.GoBack()
                                Await EdgeComplete("", 0, 0)
                                Await Sleep(m_option_sleep)
                            End If

                            If ar(1) <> "" And ar(2) <> "" Then
                                hold_su = CInt(Trim(cutoff(ar(5), "", "株", 1, 0, 0)))

                                ' Example: 1,000 shares with a unit of 100 give tan_su 1000 and
                                ' rem_su 0, so only the 現物 line is written.
                                tan_su = (hold_su \ ge_unit_su) * ge_unit_su
                                rem_su = hold_su Mod ge_unit_su

                                '単元株
                                If tan_su > 0 Then
                                    OrderItem(1) = ar(1) '銘柄コード
                                    OrderItem(3) = ar(2) '銘柄名
                                    OrderItem(2) = ""
                                    OrderItem(4) = CStr(tan_su) '保有数量
                                    OrderItem(5) = "現物" '保有区分
                                    OrderItem(6) = "買建"  '売建区分
                                    OrderItem(7) = "" 'ロスカット
                                    imax_k += 1
                                    If imax_k > 1 Then
                                        Plist = Plist & vbCrLf
                                    End If
                                    j_imax = 1
                                    Do While j_imax <= 6
                                        Plist = Plist & OrderItem(j_imax) & Chr(9)
                                        j_imax += 1
                                    Loop
                                End If
                                '単元未満株
                                If rem_su > 0 Then
                                    OrderItem(1) = ar(1) '銘柄コード
                                    OrderItem(3) = ar(2) '銘柄名
                                    OrderItem(2) = ""
                                    OrderItem(4) = CStr(rem_su) '保有数量
                                    OrderItem(5) = "単元未満株" '保有区分
                                    OrderItem(6) = "買建"  '売建区分
                                    OrderItem(7) = "" 'ロスカット
                                    imax_k += 1
                                    If imax_k > 1 Then
                                        Plist = Plist & vbCrLf
                                    End If
                                    j_imax = 1
                                    Do While j_imax <= 6
                                        Plist = Plist & OrderItem(j_imax) & Chr(9)
                                        j_imax += 1
                                    Loop
                                End If
                            End If

                        Next k

                        '株式累投 行数
                        txt = Await view2.ExecuteScriptAsync("document.querySelectorAll('#poss-tbl-gfn tr[align=""right""][style*=""page-break-inside: avoid""]').length;")
                        ' These rows are picked by their align and style attributes rather than by
                        ' position, so every matching row is read. The count minus 1 is the last
                        ' index for the zero-based [k] lookup. Example: 3 matches give k 0 to 2,
                        ' and 0 matches read nothing.
                        If txt <> "null" Then
                            imax = CInt(txt)
                        Else
                            GoTo gpos30
                        End If
                        imax = imax - 1

                        For k = 0 To imax

                            txt = Await view2.ExecuteScriptAsync("document.querySelectorAll('#poss-tbl-gfn tr[align=""right""][style*=""page-break-inside: avoid""]')[" & k & "].innerText;")
                            txt = Replace(Replace(txt, Chr(34), ""), "\n", "")
                            ar = Split(txt, "\t")

                            buf = Await view2.ExecuteScriptAsync("document.querySelectorAll('#poss-tbl-gfn tr[align=""right""][style*=""page-break-inside: avoid""]')[" & k & "].outerHTML;") '個別詳細

                            Dim gem_su As Integer

                            ' The unit is fixed at 100 for this table, with no detail-page visit.
                            ' Here the name comes from ar(3) and the quantity from ar(4). Example:
                            ' 130 shares give a 100-share 現物 line and a 30-share 単元未満株 line.
                            gem_su = 100
                            If ar(1) <> "" And ar(3) <> "" Then
                                hold_su = CInt(Trim(cutoff(ar(4), "", "株", 1, 0, 0)))
                                tan_su = (hold_su \ gem_su) * gem_su
                                rem_su = hold_su Mod gem_su

                                '単元株
                                If tan_su > 0 Then
                                    OrderItem(1) = ar(1) '銘柄コード
                                    OrderItem(3) = ar(3) '銘柄名
                                    OrderItem(2) = ""
                                    OrderItem(4) = CStr(tan_su) '保有数量
                                    OrderItem(5) = "現物" '保有区分
                                    OrderItem(6) = "買建"  '売建区分
                                    OrderItem(7) = "" 'ロスカット
                                    imax_k += 1
                                    If imax_k > 1 Then
                                        Plist = Plist & vbCrLf
                                    End If
                                    j_imax = 1
                                    Do While j_imax <= 6
                                        Plist = Plist & OrderItem(j_imax) & Chr(9)
                                        j_imax += 1
                                    Loop
                                End If
                                '単元未満株
                                If rem_su > 0 Then
                                    OrderItem(1) = ar(1) '銘柄コード
                                    OrderItem(3) = ar(3) '銘柄名
                                    OrderItem(2) = ""
                                    OrderItem(4) = CStr(rem_su) '保有数量
                                    OrderItem(5) = "単元未満株" '保有区分
                                    OrderItem(6) = "買建"  '売建区分
                                    OrderItem(7) = "" 'ロスカット
                                    imax_k += 1
                                    If imax_k > 1 Then
                                        Plist = Plist & vbCrLf
                                    End If
                                    j_imax = 1
                                    Do While j_imax <= 6
                                        Plist = Plist & OrderItem(j_imax) & Chr(9)
                                        j_imax += 1
                                    Loop
                                End If
                            End If

                        Next k

                        '次のページ
                        Await DispatchByText1("a", "次の*", 1)
                        ' A stat of 0 after the next-page dispatch ends the paging loop. Any other
                        ' value reads the three tables again from the top.
                        If stat = 0 Then
                            Exit Do
                        End If
                    Loop

                Else

                    '建玉一覧表示
                    Dim buf1 As Object
                    Dim buf2 As Object
                    Dim buf6 As Object

                    DebugPrint("ClassRakutenE::GetPositionListT R:004", "Log.txt")
                    ' Pass 1 loads the margin position summary, using the same session_id form as
                    ' the holdings URL.
                    buf = "https://member.rakuten-sec.co.jp/app/ass_mgn_dscr_sum.do;BV_SessionID=" & session_id & "?eventType=init&type=null&subType=null&local=null"
                    view2.CoreWebView2.Navigate(buf)
                    Await EdgeComplete("", 0, 0)
                    Await Sleep(m_option_sleep)

                    If ReturnCd = 9 Then
                        DebugPrint("ClassRakutenE::GetPositionListT R:004-1", "Log.txt")
                        '失敗(タイムアウト)
                        mess = "TimeOut(建玉一覧表示)"
                        GoTo gposout
                    End If

                    Await Check_ErrorDisplay()

                    ' In this pass, 該当する情報はありません is tolerated: with that text the code goes on to
                    ' read the tables. Any other error text aborts the whole function, as in pass
                    ' 0.
                    If errmess <> "" Then
                        '該当する情報はありません。
                        If (InStr(errmess, "該当する情報はありません", CompareMethod.Text) = 0) Then
                            If InStr(errmess, "バッチ処理中のため", CompareMethod.Text) > 0 Then
                                mess = "失敗(バッチ処理中)"
                            Else
                                mess = "失敗(" & errmess & ")"
                            End If
                            DebugMsgBox("建玉一覧に移動できません。メンテナンス時間の可能性があります。処理を中断します。" & vbCrLf & "err=" & errmess, MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
                            DebugPrint("ClassRakutenE::GetPositionListT R:004-2", "Log.txt")
                            GoTo gposout
                        End If
                    End If

                    ' bzk 0 reads special_table and bzk 1 reads general_table. A "null" count
                    ' jumps to gpos03, so only the current table is skipped.
                    For bzk = 0 To 1

                        bstrLocation = "special_table"
                        If bzk = 0 Then 'special_table id名
                            bstrLocation = "special_table"
                        Else
                            bstrLocation = "general_table"
                        End If

                        Do

                            txt = Await view2.ExecuteScriptAsync("document.querySelectorAll('#" & bstrLocation & " > tbody > tr').length;")
                            If txt <> "null" Then
                                imax = CInt(txt)
                            Else
                                DebugPrint("ClassRakutenE::GetPositionListT R:004-3", "Log.txt")
                                GoTo gpos03
                            End If
                            DebugPrint("ClassRakutenE::GetPositionListT R:004-4 imax=" & imax, "Log.txt")

                            ' Margin tables are read from row 1 to the last row, with no rows
                            ' skipped at either end.
                            For k = 1 To imax
                                buf = Await view2.ExecuteScriptAsync("document.querySelector('#" & bstrLocation & " > tbody > tr:nth-child(" & k & ") > td:nth-child(2)').innerText;")
                                ar2 = Split(Replace(buf, Chr(34), "", 1, -1, CompareMethod.Text), "\n")

                                OrderItem(1) = Trim(ar2(2))
                                OrderItem(3) = Trim(ar2(0))
                                OrderItem(2) = Trim(ar2(3)) 'Excel該当CD作成時使用

                                buf1 = Await view2.ExecuteScriptAsync("document.querySelector('#" & bstrLocation & " > tbody > tr:nth-child(" & k & ") > td:nth-child(3)').innerText;")
                                buf1 = Replace(buf1, Chr(34), "")
                                ' The third cell's text becomes the 売建区分 field, changed only by
                                ' removing quotes and trimming.
                                OrderItem(6) = Trim(buf1) '売建区分

                                buf2 = Await view2.ExecuteScriptAsync("document.querySelector('#" & bstrLocation & " > tbody > tr:nth-child(" & k & ") > td:nth-child(4)').innerText;")
                                buf2 = Replace(buf2, Chr(34), "")

                                ' Test order matters here. "1日" is a substring of "14日", so 14日
                                ' must be checked first. If no label matches, OrderItem(5) is left
                                ' empty.
                                If InStr(buf2, "制度", CompareMethod.Text) <> 0 Then
                                    OrderItem(5) = "制度"
                                ElseIf InStr(buf2, "無期限", CompareMethod.Text) <> 0 Then
                                    OrderItem(5) = "無期限"
                                ElseIf InStr(buf2, "6ヶ月", CompareMethod.Text) <> 0 Then
                                    OrderItem(5) = "6ヶ月"
                                ElseIf InStr(buf2, "14日", CompareMethod.Text) <> 0 Then
                                    OrderItem(5) = "14日"
                                ElseIf InStr(buf2, "1日", CompareMethod.Text) <> 0 Then
                                    OrderItem(5) = "1日"
                                Else
                                    OrderItem(5) = ""
                                End If

                                buf = Await view2.ExecuteScriptAsync("document.querySelector('#" & bstrLocation & " > tbody > tr:nth-child(" & k & ") > td:nth-child(5)').innerText;")
                                ar2 = Split(Replace(buf, Chr(34), "", 1, -1, CompareMethod.Text), "\n")
                                ' Only the first line of the fifth cell is kept. It goes to
                                ' OrderItem(4), the slot that holds the quantity in holdings
                                ' lines.
                                OrderItem(4) = Trim(ar2(0)) '残存期

                                buf6 = Await view2.ExecuteScriptAsync("document.querySelector('#" & bstrLocation & " > tbody > tr:nth-child(" & k & ") > td:nth-child(6)').innerText;")
                                buf6 = Replace(buf6, Chr(34), "")
                                ' OrderItem(7) is filled here but is not written to Plist.
                                OrderItem(7) = Trim(buf6) 'ロスカット

                                imax_k += 1
                                If imax_k > 1 Then
                                    Plist = Plist & vbCrLf
                                End If
                                j_imax = 1
                                Do While j_imax <= 6
                                    Plist = Plist & OrderItem(j_imax) & Chr(9)
                                    j_imax += 1
                                Loop

                            Next k

                            '次のページ
                            Await DispatchByText1("a", "次の*", 1)
                            If stat = 0 Then
                                Exit Do
                            End If

                        Loop

' gpos03 sits just before Next bzk, so a jump here moves on to general_table, or leaves pass 1
' after it.
gpos03:
                    Next bzk

                End If

' gpos30 sits just before Next ctr2, so a jump here from pass 0 still runs the margin pass.
gpos30:
            Next ctr2

        Catch ex As Exception
            ' Any exception in either pass lands here. ReturnCd becomes 8 and mess comes from
            ' HandleOrderException, while Plist keeps the lines already added.
            DebugPrint("ClassRakutenE::GetPositionListT R:007", "Log.txt")
            '失敗(エラー)
            ReturnCd = 8
            mess = HandleOrderException("GetPositionListT", "建玉取得", ex, False, True)
        End Try

gposout:
        ' gposout is reached on success, after an abort GoTo, and after the Catch, so FinishSW is
        ' set to 1 in each case.
        DebugPrint("ClassRakutenE::GetPositionListT R:008", "Log.txt")
        Me.FinishSW = 1

    End Function

End Class
