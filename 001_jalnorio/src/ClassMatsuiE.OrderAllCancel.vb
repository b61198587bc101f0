' Cancels open stock orders on the broker's order-list page by driving the WebView2 browser,
' optionally limited by aMode to cash rows (1) or margin rows (2), with 0 taking both. First it
' makes sure a session is usable: it logs in if the form is hidden or the page is off the member
' area, or, from the member area, opens the stock-trading menu and logs in again if that wait
' returns code 8. Then it opens the list, sets its filter, reads the page count and walks every
' row of every page. Each row that still has a cancel button is cancelled in turn: click cancel,
' enter the PIN, submit, wait for the acceptance text, then go back to the list. State is shared
' through the fields ReturnCd, errmess, mess and FinishSW. Option Compare Text makes the InStr and
' string comparisons here case-insensitive.
Option Compare Text

Imports System.Web
Imports Microsoft.Web.WebView2.Core
Imports System.Threading
Imports Newtonsoft.Json

Partial Public Class ClassMatsuiE
    Inherits ClassBase
    Implements IClassMatsuiE

    '--------------------------------------------------------------------------
    '　注文全取消処理
    '　aMode
    '   0:指定なし
    '   1:現物のみ
    '   2:信用のみ
    '--------------------------------------------------------------------------
    Public Async Function OrderAllCancelT(ByVal aMode As Integer) As Task

StartApp:
        DebugPrint("ClassMatsuiE::OrderAllCancelT R:000", "Log.txt")

        ' One stopwatch times both polling loops of a cancelled row, so the wait for the list
        ' after going back gets only the time left over from the confirmation wait.
        Dim sw As Stopwatch
        Dim i_count As Integer

        ' Holds the kind of the current row, 1 for cash and 2 for margin, which is compared with
        ' aMode.
        Dim mode As Integer
        Dim pagemax As Integer
        Dim page As Integer
        Dim imax As Integer

        Try

            If AssignForm("松井", m_userid, m_pass, m_meigi, Me) Then
                Await InitializeAsync()
            End If

            '-------------------------------------------------------------------------------------
            ' 起動直後でFormが非表示の場合の対応
            '-------------------------------------------------------------------------------------
            If Form.Visible = False Then

                DebugPrint("ClassMatsuiE::OrderAllCancelT R:001", "Log.txt")

                'ログイン処理
                Await LoginT()

            Else
                '-------------------------------------------------------------------------------------
                ' Timeoutした場合の対応
                '-------------------------------------------------------------------------------------
                If InStr(ModuleUnion.view2.CoreWebView2.Source, "https://trade.matsui.co.jp/mgap/member") > 0 Then

                    ' The page is still inside the member area, so the session may be alive and
                    ' the stock-trading menu is used instead of a full login.
                    DebugPrint("ClassMatsuiE::OrderAllCancelT R:002", "Log.txt")

                    '株式取引　クリック
                    Await ClickByText("li", "株式取引", 1) ' ←まだstockorderlistじゃない
                    ' ReturnCd, checked just below, is what this page wait leaves behind.
                    Await EdgeComplete("", 0, 0)

                    'Timeoutが発生した場合、[人気銘柄ランキング]に移ってしまうことがあるので、"ネットトレード(株式取引)"ページをもう一度読み込みなおす
                    Thread.Sleep(m_option_sleep)
                    If ReturnCd = 8 Then
                        'ログイン処理
                        Await LoginT()
                    End If

                Else

                    DebugPrint("ClassMatsuiE::OrderAllCancelT R:003", "Log.txt")

                    'ログイン処理
                    Await LoginT()

                End If

            End If

            ' A login that ends with code 8, 9, -1 or -2 stops the run before the order list is
            ' opened.
            If ReturnCd = 8 Then
                DebugPrint("ClassMatsuiE::OrderAllCancelT R:004", "Log.txt")
                GoTo FinishApp
            ElseIf ReturnCd = 9 Or ReturnCd = -1 Or ReturnCd = -2 Then
                DebugPrint("ClassMatsuiE::OrderAllCancelT R:005", "Log.txt")
                GoTo FinishApp
            End If

            Thread.Sleep(m_option_sleep)

            DebugPrint("ClassMatsuiE::OrderAllCancelT R:006", "Log.txt")

            ' 一覧ページに移動
            Await view2.ExecuteScriptAsync("document.querySelector('div#drop-down-stock-trade-top div[data-page=""stock-order-list""]').click();")
            ' The text passed to the wait is the label carried by list rows; the same marker is
            ' used after a page turn and after going back to recognise the list.
            Await EdgeComplete("訂正", 0, 0)
            Thread.Sleep(m_option_sleep)

            'エラーが発生しているか
            Await Check_ErrorDisplay()
            ' Check_ErrorDisplay fills errmess; any text there ends the run before a single order
            ' is touched.
            If errmess <> "" Then
                mess = "失敗(" & errmess & ")"
                GoTo FinishApp
            End If

            ' 一覧ページの絞込み区分を設定する
            Await view2.ExecuteScriptAsync("document.querySelector('select#search-select').value='4';")
            Thread.Sleep(m_option_sleep)

            ' The whole body is read once, only to find the page count in the pager.
            html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;"))

            ' The count is the text between the pager markers: a pager showing [1/3] as spans
            ' gives 3, so pages 1 to 3 are visited.
            pagemax = cutoff(html, "<span>1</span>/<span>", "</span>]", 1, 0, 0)

            DebugPrint("ClassMatsuiE::OrderAllCancelT R:007", "Log.txt")

            page = 1
            ' The page counter starts at 1, so a page count of 0 skips the loop and no order is
            ' cancelled.
            Do Until page > pagemax

                ' The number of rows is read again on every page, because pages can hold different
                ' numbers of rows.
                imax = Await view2.ExecuteScriptAsync("document.querySelectorAll('div#stock-order-grid-body>div').length;")
                For i = 0 To imax - 1

                    DebugPrint("ClassMatsuiE::OrderAllCancelT R:008", "Log.txt")

                    '行のデータをすべて取得
                    html = ConvHTML(Await view2.ExecuteScriptAsync("document.querySelectorAll('div#stock-order-grid-body>div')[" & i & "].outerHTML;"))

                    '「現物」があればモード=1、なければモード=2
                    If InStr(html, ">現物<") > 0 Then
                        mode = 1
                    Else
                        mode = 2
                    End If

                    ' With aMode 1, a margin row (mode 2) is passed over; with aMode 0, every row
                    ' is considered.
                    If aMode = 0 Or aMode = mode Then

                        DebugPrint("ClassMatsuiE::OrderAllCancelT R:009", "Log.txt")

                        '------------------------------------------------------------------------------------
                        'まずはキャンセルボタンがあるか確認する
                        '（直前に取消処理を行った影響で、その直後に自分を参照してしまい、
                        '　キャンセル済みの状態を獲得してしまい、全取消が失敗するため）
                        '------------------------------------------------------------------------------------
                        If InStr(html, "common-label-cancel") = 0 Then
                            GoTo CancelContinue
                        End If

                        'キャンセルクリック
                        Await view2.ExecuteScriptAsync("es=document.querySelectorAll('div#stock-order-grid-body>div')[" & i & "];es.querySelector('div.common-label-cancel').click();")
                        ' Waits for the confirmation screen that shows the order about to be
                        ' cancelled.
                        Await EdgeComplete("発注中の注文内容", 0, 0)
                        Thread.Sleep(m_option_sleep)

                        '暗証番号入力
                        Await Me.InputKB(m_pin, "div#password-box span.common-key-link.js-keyboard")
                        '取消注文入力
                        Thread.Sleep(m_option_sleep)
                        Await view2.ExecuteScriptAsync("document.querySelector('div#stock-order-cancel-btn').click();")
                        Await EdgeComplete("", 0, 0)
                        ' Code 8 after submitting is a failure; the page's own error message is
                        ' preferred, and the generic failure text is used only when none is shown.
                        If ReturnCd = 8 Then
                            Await Check_ErrorDisplay()
                            If errmess <> "" Then
                                mess = "失敗(" & errmess & ")"
                                GoTo FinishApp
                            End If
                            DebugPrint("ClassMatsuiE::OrderAllCancelT R:011", "Log.txt")
                            mess = "失敗(取消処理)"
                            GoTo FinishApp
                        ElseIf ReturnCd = 9 Then
                            DebugPrint("ClassMatsuiE::OrderAllCancelT R:012", "Log.txt")
                            mess = "Timeout(取消処理)"
                            GoTo FinishApp
                        End If
                        Thread.Sleep(m_option_sleep)

                        '----------------------------------------------------------------------------------
                        ' エラーチェック最後
                        '----------------------------------------------------------------------------------
                        sw = New Stopwatch
                        ' The stopwatch is restarted for each cancelled row, so each row gets a
                        ' full m_option_timeout.
                        sw.Restart()
                        i_count = 0
                        ' Polls the page until its visible text holds both the acceptance phrase
                        ' and the link to the order inquiry. Reaching the timeout only ends the
                        ' wait: the run goes on to the next row without reporting a failure.
                        Do While True

                            ' SUCCESS    : 下記の注文を受け付けました。注文照会へ…
                            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                            txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.innerText;")

                            '暗証番号入力ミス：取引暗証番号を入力してください。
                            If InStr(html, "取引暗証番号を入力してください") <> Nothing Then
                                ' A prompt for the trading PIN here means the PIN was rejected.
                                ' This path returns directly, skipping FinishApp, so it sets
                                ' FinishSW itself.
                                DebugPrint("ClassMatsuiE::OrderAllCancelT R:013-2", "Log.txt")
                                view2.Stop()
                                Form.Close()
                                ' Closing the form leaves it hidden, so the next run takes the
                                ' login branch again; this run ends as a failure.
                                mess = "失敗(取引暗証番号)"
                                FinishSW = 1
                                Exit Function
                            End If

                            Dim tmpsu As Integer
                            Dim tmpsu2 As Integer
                            tmpsu = 0
                            tmpsu2 = 0
                            tmpsu = InStr(txt, "注文を受け付けました")
                            tmpsu2 = InStr(txt, "注文照会へ")
                            ' Both phrases must be found; either one alone keeps the loop polling.
                            If tmpsu <> 0 And IsNothing(tmpsu) = False And tmpsu2 <> 0 And IsNothing(tmpsu2) = False Then
                                DebugPrint("ClassMatsuiE::OrderAllCancelT R:013-1", "Log.txt")
                                Exit Do
                            Else
                                ' Timeout example: with m_option_timeout at 10000, polling stops
                                ' once more than 10000 ms have passed since the restart.
                                If m_option_timeout < sw.ElapsedMilliseconds Then
                                    DebugPrint("ClassMatsuiE::OrderAllCancelT R:013-3", "Log.txt")
                                    Exit Do
                                End If
                            End If

                        Loop

                        DebugPrint("ClassMatsuiE::OrderAllCancelT R:014", "Log.txt")

                        '戻るボタンをクリック
                        view2.GoBack()
                        ' After going back, waits for the list marker to reappear, so that the
                        ' next row index is read from the list and not from the result page.
                        Do While True

                            '一覧画面かを確認する
                            html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                            ' A missing marker is judged against the same stopwatch, so with 10000
                            ' ms allowed and 4000 ms already used, about 6000 ms remain here.
                            If Not InStr(html, "訂正") = Nothing Then
                                DebugPrint("ClassMatsuiE::OrderAllCancelT R:014-1", "Log.txt")
                                Exit Do
                            Else
                                If m_option_timeout < sw.ElapsedMilliseconds Then
                                    DebugPrint("ClassMatsuiE::OrderAllCancelT R:014-2", "Log.txt")
                                    Exit Do
                                End If
                            End If

                        Loop
                        Thread.Sleep(m_option_sleep)

                        DebugPrint("ClassMatsuiE::OrderAllCancelT R:015", "Log.txt")

                    End If
CancelContinue:
                Next

                ' Next is clicked on every page but the last; the page counter rises either way,
                ' which ends the loop after page pagemax.
                If page <> pagemax Then

                    DebugPrint("ClassMatsuiE::OrderAllCancelT R:016", "Log.txt")

                    '次頁クリック
                    Await view2.ExecuteScriptAsync("document.querySelector('div.common-page-next').click();")
                    Await EdgeComplete("訂正", 0, 0)
                    Thread.Sleep(m_option_sleep)
                End If
                page = page + 1
            Loop

        Catch ex As Exception
            DebugPrint("ClassMatsuiE::OrderAllCancelT R:080", "Log.txt")
            ' The message HandleOrderException returns becomes the run's result, and control then
            ' falls through to FinishApp.
            mess = HandleOrderException("OrderAllCancelT", "注文取消処理", ex, True, True)
        End Try

' Every exit but the PIN stop comes here, including errors and the exception handler.
FinishApp:

        DebugPrint("ClassMatsuiE::OrderAllCancelT R:090", "Log.txt")

        ' ExecuteScriptAsync returns the JSON text null when the selector matches nothing, so the
        ' OK button is clicked only when a modal is open.
        If Await view2.ExecuteScriptAsync("document.querySelector('div.common-modal-ok-btn').outerHTML;") <> "null" Then
            Await view2.ExecuteScriptAsync("document.querySelector('div.common-modal-ok-btn').click();")
            Thread.Sleep(m_option_sleep)
        End If
        ' Completion is signalled to the caller through FinishSW on every path through FinishApp.
        FinishSW = 1

    End Function

End Class
