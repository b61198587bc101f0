' Cancels open stock orders on the brokerage site by driving the WebView2 browser. It confirms or
' re-establishes a login, then visits the spot order correction page and, in some modes, the
' margin order page. On each page it filters the order list, reads the order table, clicks the
' first cancel link, enters the trading PIN and submits, then reloads the same page so orders are
' cancelled one at a time until no cancel link is left. The counter i selects the page for each
' pass, and ReturnCd, errmess, mess and stat are shared with the awaited helpers. Option Compare
' Text makes the InStr text checks case-insensitive.
Option Compare Text

Imports System.Runtime
Imports System.Threading
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class ClassRakutenE
    Inherits ClassBase

    '----------------------------------------------------------------------------
    '　機能：注文全取消
    '　引数：aMode　[Mode]0:成行売り
    '　　　　　　　 1:成行買い
    '　　　　　　　 2:全取消
    '　　　　　　　 3:ログインテスト
    '　　　　　　　 4:成行表示のみ（入力なし）
    '----------------------------------------------------------------------------
    Public Async Function OrderAllCancelT(ByVal aMode As Integer) As Task

        Dim loginFlg As Integer
        Dim i As Integer
        ' GetTableCells fills d and k from the order table at finish2, and nd is passed to it as
        ' well; each array's bounds are 0 to 1000 by 0 to 20.
        Dim d(1000, 20) As String
        Dim k(1000, 20) As String
        Dim nd As Integer
        Dim html As String

        DebugPrint("ClassRakutenE::OrderAllCancelT R:000", "Log.txt")

        Try
            If AssignForm("楽天", m_userid, m_pass, m_meigi, Me) = True Then
                Await InitializeAsync()
            End If

            loginFlg = 0

            ' A hidden form skips this check and leaves loginFlg at 0, so LoginT runs. Logged in
            ' means the page body lacks the login prompt and the current source is on the member
            ' site.
            If Form.Visible = True Then
                'フォームが見えている場合はログインチェック
                If InStr(Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;"), "ログインIDとパスワードを入力して、ログインしてください") = 0 And InStr(view2.CoreWebView2.Source, "https://member.rakuten-sec.co.jp/") > 0 Then
                    'ログインされている場合
                    loginFlg = 1
                End If
            End If

            ' An existing session must also reach the domestic stock top page. If that heading
            ' text is missing, the session is treated as lost and a fresh login follows.
            If loginFlg = 1 Then
                'ボタンを押して国内株式メニューに遷移する
                Await DispatchByText("a", "国内株式", 1)

                Await EdgeComplete("", 0, 0)

                Await Sleep(m_option_sleep)

                If InStr(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;"), "国内株式トップ") = 0 Then
                    loginFlg = 0
                End If
            End If

            If loginFlg = 0 Then
                DebugPrint("ClassRakutenE::OrderExitT R:002", "Log.txt")
                Await LoginT()
                ' Code 8 is a failure, 9 a timeout and -1 a failed login. All skip every
                ' cancellation but still reach GetEnd, so FinishSW is set.
                If ReturnCd = 8 Then
                    GoTo GetEnd
                ElseIf ReturnCd = 9 Or ReturnCd = -1 Then
                    GoTo GetEnd
                End If

                Await Sleep(m_option_sleep)
            End If

            ' i counts finished passes: 0 is the spot order page, 1 is the margin page, and 2 ends
            ' the loop. It advances only at finish, which is reached when no cancel link remains
            ' or when the mode skips a page.
            i = 0

Start3:

            If i <> 0 Then
                GoTo Start21
            End If

            ' Mode 2 skips the spot page entirely, and finish raises i to 1, so the next pass goes
            ' to the margin page.
            If aMode = 2 Then
                GoTo finish
            End If

            DebugPrint("ClassRakutenE::OrderAllCancelT R:003", "Log.txt")
            '現物訂正・取消画面に遷移
            view2.CoreWebView2.Navigate(m_Genbutsu_Url) 'ページ初期化 　→　遷移

            Await EdgeComplete("", 0, 0)

            Await Sleep(m_option_sleep)

            If aMode = 1 Then '買いの場合は単位に1を入れる
                Await view2.ExecuteScriptAsync("document.querySelector('#orderLessUnitCd').value='1';")
            End If

            If aMode = 4 Then '表示のみの場合は単位に2を入れる
                Await view2.ExecuteScriptAsync("document.querySelector('#orderLessUnitCd').value='2';")
            End If

            ' Setting the status filter to X and pressing the search button reloads the list with
            ' that filter before the table is read.
            Await view2.ExecuteScriptAsync("document.querySelector('#orderStatus').value='X';")
            Await view2.ExecuteScriptAsync("document.querySelector('input.roll').click();")

            Await EdgeComplete("", 0, 0)
            Await Sleep(m_option_sleep)

            ' A failure with no error text on screen does not stop processing, and the table is
            ' still read. Only a displayed error or a timeout aborts the run.
            If ReturnCd = 8 Then
                Await Check_ErrorDisplay()
                If errmess = "" Then
                Else
                    If InStr(errmess, "バッチ処理中のため") > 0 Then
                        mess = "失敗(バッチ処理中)"
                    Else
                        mess = "失敗(" & errmess & ")"
                    End If
                    DebugMsgBox(
                        "注文訂正・取消メニューに移動できません。メンテナンス時間の可能性があります。処理を中断します。",
                        MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground,
                        "")
                    GoTo GetEnd
                End If
            ElseIf ReturnCd = 9 Then
                mess = "TimeOut(現物注文訂正・取消画面表示)"
                GoTo GetEnd
            End If

            ' After the spot page, control jumps past the margin section straight to reading the
            ' table.
            GoTo finish2

Start21:
            ' Only modes 0 and 2 visit the margin page. For example, mode 1 finishes pass 0 on the
            ' spot page, arrives here with i=1, goes to finish, and exits with i=2.
            If aMode <> 0 And Not (aMode = 2) Then
                GoTo finish
            End If

            DebugPrint("ClassRakutenE::OrderAllCancelT R:004", "Log.txt")

            '信用訂正・取消画面に遷移
            view2.CoreWebView2.Navigate(m_Shinyou_Url) 'ページ初期化 　→　遷移

            Await EdgeComplete("", 0, 0)
            Await Sleep(m_option_sleep)

            If ReturnCd = 8 Then
                mess = "失敗(信用注文訂正・取消画面表示)"
                GoTo GetEnd
            ElseIf ReturnCd = 9 Then
                mess = "TimeOut(信用注文訂正・取消画面表示)"
                GoTo GetEnd
            End If

            '全件取消し
            Await view2.ExecuteScriptAsync("document.querySelector('#orderStatus').value='X';")

            Await view2.ExecuteScriptAsync("document.querySelector('input.roll').click();")

            Await EdgeComplete("", 0, 0)

            Await Sleep(m_option_sleep)

finish2:

            ' ExecuteScriptAsync returns its result JSON-encoded, so the markup arrives as a
            ' quoted string with escapes, and the literal \t sequences are stripped after
            ' ConvHTML. Only the first element with this class is read.
            html = Await view2.ExecuteScriptAsync("document.getElementsByClassName('tbl-data-padding3')[0].outerHTML")

            '注文テーブルの内容を変数（オーダー内容）にセット
            TableHTML = Replace(ConvHTML(html), "\t", "")
            GetTableCells(TableHTML, d, k, nd)

            'キャンセルボタンを押す
            DebugPrint("ClassRakutenE::OrderAllCancelT R:005", "Log.txt")
            ' One cancel link is clicked per pass. When stat is zero after this step, the PIN
            ' entry is skipped and control falls to finish.
            Await DispatchByText("a", "取消", 1)
            If stat <> 0 Then
                'パスワードを入力し、執行ボタンをクリック
                Await EdgeComplete("password", 0, 0)
                Await Sleep(m_option_sleep)
                If ReturnCd = 8 Then
                    Await Check_ErrorDisplay()
                    If errmess = "" Then
                        mess = "失敗(信用注文訂正・取消画面表示)"
                    Else
                        If InStr(errmess, "バッチ処理中のため") > 0 Then
                            mess = "失敗(バッチ処理中)"
                        Else
                            mess = "失敗(" & errmess & ")"
                        End If
                        DebugMsgBox(
                            "注文メニューに移動できません。メンテナンス時間の可能性があります。処理を中断します。",
                            MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground,
                            "")
                    End If
                    GoTo GetEnd
                ElseIf ReturnCd = 9 Then
                    mess = "TimeOut(信用注文訂正・取消画面表示)"
                    GoTo GetEnd
                Else
                    ' The PIN is escaped so that quotes or backslashes in it cannot end the
                    ' JavaScript string literal early.
                    Await view2.ExecuteScriptAsync("document.getElementsByName('password')[0].value='" + EscapeJavaScriptString(m_pin) + "';")

                    'パスワード設定
                    '　↓
                    '執行ボタンクリック
                    Await view2.ExecuteScriptAsync("e=document.querySelector('input#sbm');" +
                                                   "var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    ' After this wait, both a success and a failure with no error shown return to
                    ' Start3 with i unchanged. The same page is then reloaded and the next order
                    ' cancelled, repeating until no cancel link remains.
                    Await EdgeComplete("受け付けました", 0, 0)

                    Await Sleep(m_option_sleep)

                    DebugPrint("ClassRakutenE::OrderAllCancelT R:006", "Log.txt")
                    If ReturnCd = 8 Then
                        Await Check_ErrorDisplay()
                        If errmess = "" Then
                            '表示がない場合は取消の失敗ではない
                            '再表示
                            GoTo Start3
                        Else
                            If InStr(errmess, "取引暗証番号が正しくありません") > 0 Then
                                mess = "失敗(取引暗証番号が正しくないため注文全取消ができませんでした。)"
                            Else
                                mess = "失敗(" & errmess & ")"
                            End If
                            DebugMsgBox(
                                "注文取消しでエラーが発生しました。処理を中断します。",
                                MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground,
                                "")
                            GoTo GetEnd
                        End If
                    ElseIf ReturnCd = 9 Then
                        mess = "TimeOut(信用注文訂正・取消画面表示)"
                        GoTo GetEnd
                    Else
                        GoTo Start3
                    End If
                End If
            End If

finish:
            ' Example: mode 0 with two spot orders cancels both through Start3 loops at i=0, then
            ' arrives here with no link left and i becomes 1, which leads to the margin page. Once
            ' its orders are gone, i becomes 2 and the Try block ends.
            i = i + 1

            '2度同じページに来たらぬける
            If i <= 1 Then
                GoTo Start3
            End If

        Catch ex As Exception
            DebugPrint("ClassRakutenE::OrderAllCancelT R:008", "Log.txt")
            ' The exception path records failure code 8 and the message built by
            ' HandleOrderException, then falls through to GetEnd.
            ReturnCd = 8
            mess = HandleOrderException("OrderAllCancelT", "注文取消処理", ex, True, True)

        End Try

GetEnd:
        DebugPrint("ClassRakutenE::OrderAllCancelT R:009", "Log.txt")

        ' FinishSW is set here after success, after an abort through GetEnd, and after the
        ' exception path alike.
        FinishSW = 1

    End Function

End Class
