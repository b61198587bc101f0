' Collects the account's US stock holdings (cash and margin) from the broker's member site shown
' in a WebView2 control, and writes them into Me.Plist as tab-separated text rows.
' GetPositionListT first makes sure a logged-in page is showing, logging in again if needed. It
' then reads a multiplier value and pages through the holdings tables, and after that pages
' through the margin list, merging consecutive lots. State moves through shared fields: ReturnCd
' is read after page loads, stat after link clicks, errmess after error checks, and mess, result
' and FinishSW are set for the caller.
Option Compare Text
Option Explicit On
Option Strict Off

Partial Public Class ClassRakutenUS
    Inherits ClassBase
    Implements IClassRakutenUS

    ''' <summary>
    ''' The Task carries no value: the outcome is left in Plist, mess and result, and FinishSW is
    ''' set to 1 on every path that enters the Try block, including GoTo exits and caught
    ''' exceptions.
    ''' </summary>
    Public Async Function GetPositionListT() As Task

        Dim row As String()
        Dim Page_Stat As Integer
        Dim Str As String
        Dim i, col, row_cnt As Integer

        Dim t As String
        Dim TableArray(,) As String
        Dim TmpArray(,) As String
        Dim rowCount As Integer

        Dim heikin, heikin_w As Double
        Dim kosu As Integer
        Dim Rec_stockcode As String
        Dim Rec_torihiki As String
        Dim Rec_kosu As Integer
        Dim k, p As Integer

        Dim kawaserate As Double

        ' Only indexes 1 to 9 are used, giving nine output columns per holding; index 0 stays
        ' empty.
        ReDim row(9)
        DebugPrint("GetPositionList R:000", "Log.txt")

        '==== Assign & Batch check & Account Select ============================
        If AssignForm("楽天", m_userid, m_pass, m_meigi, Me) = True Then
            Await InitializeAsync()
        End If
        Form.Activate()
        '=====================================================================

        Try

            ' Plist is cleared first, so an early exit leaves only the rows gathered before it
            ' stopped.
            Me.Plist = ""
            Page_Stat = 0
            ' Page_Stat becomes 1 only when the form is visible, the page body has no login prompt
            ' and the URL is on the member domain; otherwise a fresh login follows.
            If Form.Visible = True Then
                Str = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                t = view2.CoreWebView2.Source
                If InStr(Str, "ログインIDとパスワードを入力して、ログインしてください", CompareMethod.Text) = 0 And InStr(t, "https://member.rakuten-sec.co.jp/", CompareMethod.Text) > 0 Then
                    Page_Stat = 1
                End If
            End If

            If Page_Stat = 1 Then
                Await DispatchByText("a", "米国株式", 1)
                Await EdgeComplete("米国株式トップ", 0, 0)

                System.Threading.Thread.Sleep(m_option_sleep)

                ' Any ReturnCd other than 1 after the page wait is treated as not reaching the US
                ' top page, which falls back to logging in.
                If ReturnCd <> 1 Then
                    Page_Stat = 0
                End If
            End If

            If Page_Stat = 0 Then
                DebugPrint("GetPositionList R:001", "Log.txt")
                Await LoginT()

                ' Login failures (ReturnCd 8, 9 or -1) set result to -2 and skip all scraping;
                ' mess is not set on this path.
                If ReturnCd = 8 Then
                    result = -2
                    GoTo fin_GetPositionListT
                End If
                If ReturnCd = 9 Or ReturnCd = -1 Then
                    result = -2
                    GoTo fin_GetPositionListT
                End If
                System.Threading.Thread.Sleep(m_option_sleep)

                Await DispatchByText("a", "米国株式", 1)
                Await EdgeComplete("米国株式トップ", 0, 0)

                System.Threading.Thread.Sleep(m_option_sleep)

            End If

            ' These checks apply to whichever navigation ran last, either the direct one or the
            ' one after logging in.
            If ReturnCd = 8 Then
                mess = "システムエラー(米国株式トップ表示)"
                result = 0
                GoTo fin_GetPositionListT
            End If
            If ReturnCd = 9 Then
                mess = "Timeout(米国株式トップ表示)"
                result = 0
                GoTo fin_GetPositionListT
            End If

            row_cnt = 0
            DebugPrint("GetPositionList R:002", "Log.txt")

            ' The session id is placed in the URL path, so it must already hold the current
            ' login's value.
            t = "https://member.rakuten-sec.co.jp/app/ass_us_possess_lst.do;BV_SessionID=" & session_id & "?eventType=directInit&gmn=J&smn=01&lmn=01&fmn=01"
            view2.CoreWebView2.Navigate(t)

            Await EdgeComplete(確認文, 0, 0)
            System.Threading.Thread.Sleep(m_option_sleep)

            Await Check_ErrorDisplay()
            ' Any error text on the page aborts the run; the batch-processing text gets a short
            ' fixed message, and other text is wrapped in the message as it is.
            If errmess <> "" Then
                If InStr(errmess, "バッチ処理中のため", CompareMethod.Text) > 0 Then
                    mess = "失敗(バッチ処理中)"
                Else
                    mess = "失敗(" & errmess & ")"
                End If
                DebugMsgBox("保有商品一覧に移動できません。メンテナンス時間の可能性があります。処理を中断します。", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, "")
                GoTo fin_GetPositionListT
            End If

            ' Get Dollar exchange Rate
            DebugPrint("GetPositionList R:003", "Log.txt")
            ' Clicks the element that holds the image titled 外貨 by sending a synthetic click
            ' event, rather than following a link.
            Await view2.ExecuteScriptAsync("img=document.querySelector('img[title=""外貨""]');e=img.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

            Await EdgeComplete(確認文, 0, 0)
            System.Threading.Thread.Sleep(m_option_sleep)

            ' ExecuteScriptAsync returns JSON, so the quotes are stripped; with Option Strict Off
            ' the text converts to Double, and non-numeric text throws into the Catch. Each price
            ' in column 9 is multiplied by this value to give column 8.
            kawaserate = Replace(Await view2.ExecuteScriptAsync("document.querySelector('#totalAppraisalPriceDataTop font').innerText;"), """", "")


            Do

                txt = Await view2.ExecuteScriptAsync("document.querySelectorAll('table').length;")

                ' A "null" count means the script found nothing, which ends the paging loop.
                If txt = "null" Then
                    Exit Do
                End If

                For i = 1 To CInt(txt)
                    txt = Await view2.ExecuteScriptAsync("document.querySelectorAll('table')[" & i & "].innerText;")

                    ' The JSON text holds literal \n and \t sequences, which are removed before
                    ' the header test; with Option Compare Text the Like match ignores case.
                    txt = Replace(Replace(Replace(txt, """", ""), "\n", ""), "\t", "")
                    If txt Like "注文銘柄保有数量*" Then

                        '●表の中身の読み込みと、不要なタグの削除
                        DebugPrint("GetPositionList R:004", "Log.txt")
                        TableHTML = ConvHTML(Await view2.ExecuteScriptAsync("document.querySelectorAll('table')[" & i & "].outerHTML;"))

                        '●ネストされたTABLE、TBODYを削除
                        TableHTML = RemoveNestTable(TableHTML)

                        '●CELLSの操作 表のセル一つ一つに対して処理 
                        '------------------------------------------------------
                        ReDim TableArray(1000, 20)
                        ReDim TmpArray(1000, 20)
                        Call GetTableCells(TableHTML, TableArray, TmpArray, rowCount)

                        ' Reads every other row starting at row 2, so rowCount 6 gives k = 2, 4, 6
                        ' and three holdings.
                        For k = 2 To rowCount Step 2

                            ' Pieces 0 and 1 of the same cell supply columns 1 and 3.
                            row(1) = GetItem(TableArray(k, 2), 0)

                            row(2) = ""              '金融
                            row(3) = GetItem(TableArray(k, 2), 1)
                            row(4) = GetItem(TableArray(k, 3), 1)
                            row(5) = "現物"
                            row(6) = "買建"
                            row(7) = ""
                            row(9) = GetItem(TableArray(k, 4), 1)
                            ' Column 8 is computed after column 9 because it depends on it; for
                            ' example, 12.5 with a multiplier of 150 gives "1875.0000".
                            row(8) = (CDbl(row(9)) * kawaserate).ToString("0.0000")

                            ' A line break goes before every row except the first, and each row
                            ' ends with a tab after column 9.
                            row_cnt += 1
                            If row_cnt > 1 Then
                                Me.Plist = Me.Plist & vbCrLf
                            End If
                            For col = 1 To 9
                                Me.Plist = Me.Plist & row(col) & vbTab
                            Next
                        Next
                    End If
                Next

                ' When no 次へ link is clicked, stat is 0 and the loop ends; otherwise the next page
                ' is loaded and scanned again.
                Await DispatchByText("a", "次へ", 1)

                If stat = 0 Then
                    Exit Do
                End If

                Await EdgeComplete(確認文, 0, 0)
                System.Threading.Thread.Sleep(m_option_sleep)

                DebugPrint("GetPositionList R:005", "Log.txt")
            Loop

            ' º信用
            '---------------------------------------------

            DebugPrint("GetPositionList R:   006", "Log.txt")

            t = "https://member.rakuten-sec.co.jp/app/ass_us_mgn_individual_lst.do;BV_SessionID=" & session_id & "?eventType=init&gmn=J&smn=01&lmn=01&fmn=01"
            view2.CoreWebView2.Navigate(t)

            Await EdgeComplete(確認文, 0, 0)
            System.Threading.Thread.Sleep(m_option_sleep)


            If ReturnCd = 8 Then
                mess = "システムエラー(建玉一覧表示)"
                GoTo fin_GetPositionListT
            End If
            If ReturnCd = 9 Then
                mess = "TimeOut(建玉一覧表示)"
                GoTo fin_GetPositionListT
            End If

            Await Check_ErrorDisplay()
            If errmess <> "" Then
                If InStr(errmess, "バッチ処理中のため", CompareMethod.Text) > 0 Then
                    mess = "失敗(バッチ処理中)"
                Else
                    mess = "失敗(" & errmess & ")"
                End If
                DebugMsgBox("建玉一覧に移動できません。メンテナンス時間の可能性があります。処理を中断します。", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, "")
                GoTo fin_GetPositionListT
            End If


            ' Each page has two tables, special (p = 1) and general (p = 2); Page_Stat is reused
            ' here to mark whether that table exists.
            Do
                For p = 1 To 2

                    DebugPrint("GetPositionList R:007", "Log.txt")

                    Page_Stat = 1

                    If p = 1 Then
                        ' º特定預り
                        Str = ConvHTML(Await view2.ExecuteScriptAsync("document.querySelector('#special_table table').outerHTML;"))
                    Else
                        ' º一般預り
                        Str = ConvHTML(Await view2.ExecuteScriptAsync("document.querySelector('#general_table table').outerHTML;"))
                    End If

                    '●表の中身の読み込みと、不要なタグの削除
                    If Str = "null" Then
                        Page_Stat = 0
                    End If

                    If Page_Stat = 1 Then
                        ' Running totals reset per table, so lots are merged only within one table
                        ' on one page.
                        Rec_kosu = 0
                        heikin = 0.0
                        ReDim TableArray(1000, 20)
                        ReDim TmpArray(1000, 20)
                        Call GetTableCells(Str, TableArray, TmpArray, rowCount)
                        For k = 2 To rowCount
                            DebugPrint("GetPositionList R:008", "Log.txt")

                            ' The code for row k and row k+1 passes through the same cutoff call,
                            ' so the comparison below matches like with like.
                            Rec_stockcode = cutoff(GetItem(TableArray(k, 2), 2), "", "&", 1, 0, 0)
                            Rec_torihiki = GetItem(TableArray(k, 3), 1)
                            kosu = GetItem(TableArray(k, 5), 1)
                            ' Weighted average price: 100 shares at 10.0 already held plus 50 at
                            ' 13.0 gives (1000 + 650) / 150 = 11.0, and kosu becomes 150.
                            heikin_w = ((Rec_kosu * heikin) + (kosu * GetItem(TableArray(k, 6), 1))) / (Rec_kosu + kosu)
                            kosu = Rec_kosu + kosu

                            ' Consecutive rows with the same code and trade type are merged; a row
                            ' is written only when the next row differs in either value.
                            If Rec_stockcode <> cutoff(GetItem(TableArray(k + 1, 2), 2), "", "&", 1, 0, 0) Or Rec_torihiki <> GetItem(TableArray(k + 1, 3), 1) Then
                                row(1) = Rec_stockcode
                                row(2) = ""
                                row(3) = GetItem(TableArray(k, 2), 1)

                                ' The summed quantity goes in column 4, and column 9 holds the
                                ' averaged price, not a single lot's price.
                                row(4) = kosu
                                row(5) = "信用"
                                row(6) = Rec_torihiki
                                row(7) = ""
                                row(9) = heikin_w.ToString("0.0000")
                                row(8) = (heikin_w * kawaserate).ToString("0.0000")

                                row_cnt += 1
                                If row_cnt > 1 Then
                                    Me.Plist = Me.Plist & vbCrLf
                                End If
                                For col = 1 To 9
                                    Me.Plist = Me.Plist & row(col) & vbTab
                                Next
                                ' The totals are reset after a row is written so that the next
                                ' group starts from zero.
                                Rec_kosu = 0
                                heikin = 0.0
                            Else
                                ' While the group continues, the running quantity and average
                                ' carry forward to the next row.
                                Rec_kosu = kosu
                                heikin = heikin_w
                            End If
                        Next

                    End If

                Next p

                ' Paging happens once per page, after both tables on it have been read, and uses
                ' the same stat test as the holdings loop.
                Await DispatchByText("a", "次へ", 1)
                If stat = 0 Then
                    Exit Do
                End If

                Await EdgeComplete(確認文, 0, 0)
                System.Threading.Thread.Sleep(m_option_sleep)
                DebugPrint("GetPositionList R:009", "Log.txt")
            Loop


        Catch ex As Exception
            DebugPrint("GetPositionList R:999", "Log.txt")

            ' Exceptions set ReturnCd to 8 and a message, and leave result unchanged; control then
            ' falls through to the finish label.
            ReturnCd = 8
            mess = HandleOrderException("GetPositionListT", "建玉取得", ex, False, True)
        End Try

fin_GetPositionListT:

        DebugPrint("GetPositionList R:900", "Log.txt")
        ' FinishSW = 1 tells the caller that the run has ended, whatever its outcome.
        FinishSW = 1

    End Function
End Class
