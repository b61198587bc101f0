' Cancels all open orders on a brokerage web site by driving the WebView2 browser control `view2`.
' It reuses an existing logged-in session or logs in through `LoginT`, then opens the stock menu.
' It walks the cash and margin order inquiry pages and submits each page's bulk-cancel form along
' with the second PIN. Outcomes go into the shared `ReturnCd`, `mess` and `errmess` fields.
' `FinishSW` is set to 1 at the end so a caller polling it knows the run has stopped.
Option Compare Text
Option Explicit On
Option Strict Off

Imports System.Threading
Imports jalnorio.ModuleUnion

Partial Public Class ClassTachibanaE
    Inherits ClassBase
    Implements IClassTachibanaE

    ' 一括キャンセル
    Public Async Function OrderAllCancelT(ByVal aMode As Integer) As Task

        ' `aMode` picks the categories. 0 runs both cash and margin, 2 runs margin only, and any
        ' other value runs cash only. For example, with 3 the cash pass runs and the margin pass
        ' is skipped.
        DebugPrint("ClassTachibanaE::OrderAllCancelT R:000", "Log.txt")

        ' `InitializeAsync` is awaited only when `AssignForm` reports True for this account.
        If AssignForm("立花", m_userid, m_pass, m_meigi, Me) Then      ' 立花用に初期化
            Await InitializeAsync()
        End If

        Try
            Dim topPage As Integer = 0
            Dim text As String = ""
            Dim sourceUrl As String = ""
            ' A hidden form leaves `topPage` at 0, which forces a fresh login below; only a
            ' visible form is inspected for an existing session.
            If Not Form.Visible Then

            Else
                text = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                sourceUrl = view2.CoreWebView2.Source
                ' The session counts as live when the page has no login prompt and the browser is
                ' already on the trading host. Either check failing leaves `topPage` at 0.
                If InStr(text, "e支店証券口座にログイン", CompareMethod.Text) = 0 And InStr(sourceUrl, "https://tr2.e-shiten.jp/", CompareMethod.Text) > 0 Then
                    topPage = 1
                End If
            End If
            If topPage = 1 Then          '取引タイトル画面の場合
                DebugPrint("ClassTachibanaE::OrderAllCancelT R:001", "Log.txt")
                ' The click event is dispatched on the parent of the image with the given alt
                ' text, not on the image itself. The same pattern is used for every menu button
                ' below.
                Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""株式""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await EdgeComplete(確認文, 0, 0)

                Await Sleep(m_option_sleep)
                ' The body text is checked for the product-guide marker. If it is missing, the
                ' assumed session is treated as stale and the login path runs instead.
                Dim pageText As String = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                If InStr(pageText, "商品案内", CompareMethod.Text) = 0 Then
                    topPage = 0
                End If
            End If

            If topPage = 0 Then
                DebugPrint("ClassTachibanaE::OrderAllCancelT R:002", "Log.txt")
                Await LoginT()
                ' Any login failure ends the run before any cancel is tried.
                If ReturnCd = ResultCode.ERROR_LOGIN Then
                    GoTo exit_trap
                End If

                ' A login timeout and the raw codes -1 and -2 also end the run, leaving `mess` as
                ' `LoginT` set it.
                If ReturnCd = ResultCode.ERROR_LOGIN_TIMEOUT Or ReturnCd = -1 Or ReturnCd = -2 Then
                    GoTo exit_trap
                End If

                Await Sleep(m_option_sleep)
                ' After a fresh login, the stock menu is opened the same way as on the
                ' reused-session path, so both paths reach the same page.
                Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""株式""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await EdgeComplete("商品案内", 0, 0)

                Await Sleep(m_option_sleep)

            End If
            Dim i As Integer = 0                            ' 取引種類ループ用

            ' Pass 0 handles cash orders and pass 1 handles margin orders. Each pass navigates to
            ' its inquiry/correct/cancel list before the shared cancel step at the loop's end.
            For i = 0 To 1

                If i = 0 Then
                    If aMode = 2 Then
                        Continue For
                    End If

                    '現物
                    DebugPrint("ClassTachibanaE::OrderAllCancelT R:003", "Log.txt")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""現物取引""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await EdgeComplete("コード/市場", 0, 0)
                    Await Sleep(m_option_sleep)
                    Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""照会、訂正、取消""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await EdgeComplete("銘柄コードで絞り込み", 0, 0)
                    Await Sleep(m_option_sleep)
                Else
                    If aMode <> 0 And Not aMode = 2 Then
                        Continue For
                    End If

                    '信用
                    DebugPrint("ClassTachibanaE::OrderAllCancelT R:004", "Log.txt")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""信用取引""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await EdgeComplete("コード/市場", 0, 0)
                    Await Sleep(m_option_sleep)
                    Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""照会/訂正/取消""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await EdgeComplete("銘柄コードで絞り込み", 0, 0)
                    Await Sleep(m_option_sleep)

                    ' Only the margin pass checks `ReturnCd` after navigating. An error screen
                    ' found there is turned into a user message, with the maintenance text mapped
                    ' to a fixed failure string.
                    If ReturnCd = ResultCode.ERROR_LOGIN Then
                        DebugPrint("ClassTachibanaE::OrderAllCancelT R:005", "Log.txt")
                        Await Check_ErrorDisplay()
                        If errmess <> "" Then
                            If InStr(errmess, "メンテナンス", vbTextCompare) > 0 Then
                                mess = "失敗(メンテナンス中)"
                            Else
                                mess = errmess
                            End If
                        Else
                            mess = "失敗(システムエラー)"
                        End If

                        Call DebugMsgBox("注文訂正・取消メニューに移動できません。メンテナンス時間の可能性があります。処理を中断します。", vbCritical + vbOKOnly + &H40000, "")
                        GoTo exit_trap
                    ElseIf ReturnCd = ResultCode.ERROR_LOGIN_TIMEOUT Then
                        DebugPrint("ClassTachibanaE::OrderAllCancelT R:006", "Log.txt")
                        mess = "TimeOut(信用注文訂正・取消画面表示)"
                        GoTo exit_trap
                    End If
                End If

                ' When the page has no `AllkessaiForm`, this category is passed over without
                ' submitting anything. Otherwise the form is posted and the PIN page is awaited.
                If CInt(Await view2.ExecuteScriptAsync("document.getElementsByName('AllkessaiForm').length;")) <> 0 Then
                    DebugPrint("ClassTachibanaE::OrderAllCancelT R:007", "Log.txt")
                    Await view2.ExecuteScriptAsync("document.getElementsByName('AllkessaiForm')[0].submit();")
                    Await EdgeComplete("暗証番号", 0, 0)
                    Await Sleep(m_option_sleep)
                    ' The PIN is escaped before being inserted into the script literal, so quotes
                    ' or backslashes in it cannot end the string early.
                    Await view2.ExecuteScriptAsync("document.getElementsByName('secondPassword')[0].value = '" + EscapeJavaScriptString(m_pin) + "';")
                    Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""注文一括取消""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    ' An empty wait text is passed here, so completion is judged without a page
                    ' marker. Any error is then read from `ReturnCd`.
                    Await EdgeComplete("", 0, 0)
                    Await Sleep(m_option_sleep)
                    DebugPrint("ClassTachibanaE::OrderAllCancelT R:009", "Log.txt")
                    If ReturnCd = ResultCode.ERROR_LOGIN Then
                        DebugPrint("ClassTachibanaE::OrderAllCancelT R:010", "Log.txt")
                        Await Check_ErrorDisplay()

                        ' When `ReturnCd` is `ERROR_LOGIN` but no error text is found, the loop
                        ' goes on to the next category instead of stopping.
                        If errmess = "" Then
                        Else
                            If InStr(errmess, "第二暗証番号が誤っています", vbTextCompare) > 0 Then
                                mess = "失敗(第二暗証番号が誤っているため注文全取消ができませんでした。)"
                            Else
                                mess = errmess
                            End If
                            Call DebugMsgBox("注文取消しでエラーが発生しました。処理を中断します。", vbCritical + vbOKOnly + &H40000, "")
                            GoTo exit_trap
                        End If

                    ElseIf ReturnCd = ResultCode.ERROR_LOGIN_TIMEOUT Then
                        DebugPrint("ClassTachibanaE::OrderAllCancelT R:0112", "Log.txt")
                        mess = "TimeOut(信用注文訂正・取消画面表示)"
                        GoTo exit_trap
                    End If
                End If
            Next i

        Catch ex As Exception
            DebugPrint("ClassTachibanaE::OrderAllCancelT R:098", "Log.txt")
            ' Any exception is reported as `ERROR_LOGIN`, with `mess` built by
            ' `HandleOrderException`, so callers see one failure code.
            ReturnCd = ResultCode.ERROR_LOGIN
            mess = HandleOrderException(NameOf(OrderAllCancelT), "注文取消処理", ex, True, True)
        End Try

exit_trap:
        DebugPrint("ClassTachibanaE::OrderAllCancelT R:099", "Log.txt")

        ' This line is reached after normal completion, after every `GoTo exit_trap`, and after
        ' the Catch handler.
        FinishSW = 1

    End Function


End Class
