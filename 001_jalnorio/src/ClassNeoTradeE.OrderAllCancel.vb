' Cancels every outstanding order on the broker's web site by driving a WebView2 page with
' injected JavaScript. OrderAllCancelT first makes sure a logged-in session exists. It then opens
' the cash and/or margin order-correction screens and, on each, repeatedly clicks the first cancel
' link, enters the trading PIN and confirms until no cancel links remain. After each navigation,
' EdgeComplete sets ReturnCd, which decides whether to go on; a failure leaves a reason in mess
' and stops the run. Option Compare Text makes the InStr checks below case-insensitive.
Option Compare Text

Imports System.Threading
Imports System.Web
Imports System.Windows.Forms
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.VisualBasic
Imports Newtonsoft.Json

Partial Public Class ClassNeoTradeE
    Inherits ClassBase

    Implements IClassNeoTradeE


    ''' <summary>
    ''' aMode selects the screens: 0 means cash then margin, 2 means margin only, and any other
    ''' value means cash only. For example, with aMode = 1 the i = 0 pass handles cash, and the i =
    ''' 1 pass fails the (aMode = 0) Or (aMode = 2) test and reaches Continue For.
    ''' </summary>
    Public Async Function OrderAllCancelT(ByVal aMode As Integer) As Task
        DebugPrint("ClassNeoTradeE::OrderAllCancelT R:000", "Log.txt")

        Try
            ' When AssignForm returns True, the WebView2 control is initialized here before any
            ' script is run on view2.
            If AssignForm("ネオトレード", m_userid, m_pass, m_meigi, Me) Then
                Await InitializeAsync()  '2020.08.11
            End If

            ' A hidden form is treated as having no session, so a full login is done, and ReturnCd
            ' 1 is the only login result accepted.
            If form.Visible = False Then '非表示の時はログイン処理をする
                DebugPrint("ClassNeoTradeE::OrderAllCancelT R:001", "Log.txt")

                Await LoginT()
                If ReturnCd = 8 Then
                    mess = "ログインエラー"
                    DebugMsgBox("ログインに失敗しました。再度お試し下さい。", MsgBoxStyle.OkOnly, "")
                    Exit Try
                ElseIf ReturnCd <> 1 Then
                    mess = "ログインエラー"
                    DebugMsgBox("ログインに失敗しました。再度お試し下さい。", MsgBoxStyle.OkOnly, "")
                    Exit Try
                End If
                Await Sleep(m_option_sleep)
            Else
                DebugPrint("ClassNeoTradeE::OrderAllCancelT R:002", "Log.txt")

                ' If the visible browser is already on the webbroker3 pages, the session is reused
                ' by clicking the Home image's parent element with a synthetic MouseEvent; any
                ' other page falls back to LoginT.
                If InStr(view2.CoreWebView2.Source, "https://snt01.sbineotrade.jp/webbroker3") > 0 Then
                    '2021.12.02
                    Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""ホーム""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    ' EdgeComplete waits for the given text to appear on the page; ReturnCd 8 and
                    ' 9 both abort the run here.
                    Await EdgeComplete("copyright", 0, 0)
                    If ReturnCd = 8 Then
                        DebugMsgBox("処理中にタイムアウトで失敗しました。再度お試し下さい。", MsgBoxStyle.OkOnly, "")
                        Exit Try
                    ElseIf ReturnCd = 9 Then
                        DebugMsgBox("処理中にタイムアウトで失敗しました。再度お試し下さい。", MsgBoxStyle.OkOnly, "")
                        Exit Try
                    End If
                Else
                    Await LoginT()
                    If ReturnCd = 8 Then
                        mess = "ログインエラー"
                        DebugMsgBox("ログインに失敗しました。再度お試し下さい。", MsgBoxStyle.OkOnly, "")
                        Exit Try
                    ElseIf ReturnCd <> 1 Then
                        mess = "ログインエラー"
                        DebugMsgBox("ログインに失敗しました。再度お試し下さい。", MsgBoxStyle.OkOnly, "")
                        Exit Try
                    End If

                    Await Sleep(m_option_sleep)
                End If
            End If

            ' i = 0 is the cash-order screen and i = 1 the margin-order screen; both use the same
            ' menu image alt and are told apart by index, es[0] or es[1].
            For i As Integer = 0 To 1
10:
                If i = 0 Then
                    If aMode = 2 Then
                        Continue For
                    End If
                    '現物注文訂正・取消画面に移動
                    DebugPrint("ClassNeoTradeE::OrderAllCancelT R:003", "Log.txt")

                    '2021.12.02
                    Await view2.ExecuteScriptAsync("es=document.querySelectorAll('img[alt=""注文訂正/取消""]');e=es[0].parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    ' On ReturnCd 8 the page's error display is read into errmess. A
                    ' batch-processing message gets a fixed reason, any other message is copied
                    ' into mess, and an empty errmess is reported as a timeout.
                    Await EdgeComplete("_spdcd", 0, 0)
                    If ReturnCd = 8 Then
                        Await Check_ErrorDisplay()
                        If errmess <> "" Then
                            If InStr(errmess, "バッチ処理中のため") > 0 Then
                                mess = "失敗(バッチ処理中)"
                            Else
                                mess = "失敗(" & errmess & ")"
                            End If
                            DebugMsgBox("注文訂正・取消メニューに移動できません。メンテナンス時間の可能性があります。処理を中断します。", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, "")
                            Exit Try
                        Else
                            mess = "失敗(現物注文訂正・取消画面表示)"
                            DebugMsgBox("処理中にタイムアウトで失敗しました。再度お試し下さい。", MsgBoxStyle.OkOnly, "")
                            Exit Try
                        End If
                    ElseIf ReturnCd = 9 Then
                        ' This ReturnCd 9 branch sets mess and stops without showing a dialog,
                        ' unlike the other branches.
                        mess = "TimeOut(現物注文訂正・取消画面表示)"
                        Exit Try
                    End If
                    Await Sleep(m_option_sleep)
                ElseIf (aMode = 0) Or (aMode = 2) Then
                    '信用注文訂正・取消画面に移動
                    DebugPrint("ClassNeoTradeE::OrderAllCancelT R:004", "Log.txt")

                    '2021.12.02
                    Await view2.ExecuteScriptAsync("es=document.querySelectorAll('img[alt=""注文訂正/取消""]');e=es[1].parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await EdgeComplete("copyright", 0, 0)
                    If ReturnCd = 8 Then
                        mess = "失敗(信用注文訂正・取消画面表示)"
                        DebugMsgBox("処理中にタイムアウトで失敗しました。再度お試し下さい。", MsgBoxStyle.OkOnly, "")
                        Exit Try
                    ElseIf ReturnCd = 9 Then
                        mess = "TimeOut(信用注文訂正・取消画面表示)"
                        DebugMsgBox("処理中にタイムアウトで失敗しました。再度お試し下さい。", MsgBoxStyle.OkOnly, "")
                        Exit Try
                    End If
                    Await Sleep(m_option_sleep)
                Else
                    ' aMode values other than 0 and 2 skip the margin pass.
                    Continue For
                End If

                ' ExecuteScriptAsync returns the script result as a JSON string, e.g. "3". The
                ' late-bound comparison with 0 converts it to a number, so "0" sends control to
                ' the Else branch for this screen.
                Dim cnt As Object = Await view2.ExecuteScriptAsync("document.querySelectorAll('img[alt=""取消""]').length;")
                If (cnt > 0) Then
                    DebugPrint("ClassNeoTradeE::OrderAllCancelT R:005", "Log.txt")

                    '2021.12.02
                    Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""取消""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    ' Clicking the first cancel link opens a confirmation page, and aa_pw is the
                    ' name of its PIN field, which is filled in next.
                    Await EdgeComplete("aa_pw", 0, 0)
                    If ReturnCd = 8 Then
                        Await Check_ErrorDisplay()
                        If errmess <> "" Then
                            If InStr(errmess, "バッチ処理中のため") > 0 Then
                                mess = "失敗(バッチ処理中)"
                            Else
                                mess = "失敗(" & errmess & ")"
                            End If
                            DebugMsgBox("注文メニューに移動できません。メンテナンス時間の可能性があります。処理を中断します。", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, "")
                            Exit Try
                        Else
                            mess = "失敗(信用注文訂正・取消画面表示)"
                            DebugMsgBox("処理中にタイムアウトで失敗しました。再度お試し下さい。", MsgBoxStyle.OkOnly, "")
                            Exit Try
                        End If
                    ElseIf ReturnCd = 9 Then
                        mess = "TimeOut(信用注文訂正・取消画面表示)"
                        DebugMsgBox("処理中にタイムアウトで失敗しました。再度お試し下さい。", MsgBoxStyle.OkOnly, "")
                        Exit Try
                    End If
                    Await Sleep(m_option_sleep)

                    '2021.12.02

                    Await view2.ExecuteScriptAsync("document.getElementsByName('aa_pw')[0].value='" + EscapeJavaScriptString(m_pin) + "';")
                    ' The PIN was inserted through EscapeJavaScriptString so that quotes in m_pin
                    ' stay inside the injected string literal. This click submits the
                    ' cancellation, and the following wait looks for the acceptance text.
                    Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""取消する""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                    Await EdgeComplete("取消注文を承りました", 0, 0)
                    DebugPrint("ClassNeoTradeE::OrderAllCancelT R:006", "Log.txt")

                    If ReturnCd = 8 Then
                        Await Check_ErrorDisplay()
                        If errmess <> "" Then
                            ' A wrong trading PIN is reported with a dedicated reason; other error
                            ' texts are copied into mess as they are.
                            If InStr(errmess, "取引暗証番号が正しくありません") > 0 Then
                                mess = "失敗(取引暗証番号が正しくないため注文全取消ができませんでした。)"
                            Else
                                mess = "失敗(" & errmess & ")"
                            End If
                            DebugMsgBox("注文取消しでエラーが発生しました。処理を中断します。", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, "")
                            Exit Try
                        Else
                            mess = "失敗(注文取消)"
                            DebugMsgBox("処理中にタイムアウトで失敗しました。再度お試し下さい。", MsgBoxStyle.OkOnly, "")
                            Exit Try
                        End If
                    ElseIf ReturnCd = 9 Then
                        mess = "TimeOut(信用注文訂正・取消画面表示)"
                        DebugMsgBox("処理中にタイムアウトで失敗しました。再度お試し下さい。", MsgBoxStyle.OkOnly, "")
                        Exit Try
                    End If
                    Await Sleep(m_option_sleep)

                    ' Jumps back to the label at the top of the loop body with i unchanged, so the
                    ' same list screen is reopened from the menu and the next remaining order is
                    ' cancelled. For example, three orders give three cancellations and a fourth
                    ' visit that finds zero links.
                    GoTo 10
                Else
                    ' No cancel links remain on this screen, so the For loop moves on to the next
                    ' i.
                    DebugPrint("ClassNeoTradeE::OrderAllCancelT R:007", "Log.txt")

                    '何もしない
                End If
            Next
        Catch ex As Exception
            DebugPrint("ClassNeoTradeE::OrderAllCancelT R:008", "Log.txt")

            ' Any exception ends the whole run with ReturnCd 8, and the message built by
            ' HandleOrderException is shown to the user.
            ReturnCd = 8
            mess = HandleOrderException("OrderAllCancelT", "注文取消処理", ex, True, False)
            DebugMsgBox(mess, MsgBoxStyle.OkOnly, "")
        End Try

        DebugPrint("ClassNeoTradeE::OrderAllCancelT R:009", "Log.txt")

        ' Reached after success, after every Exit Try and after the Catch, so FinishSW becomes 1
        ' whatever the outcome.
        FinishSW = 1

    End Function

End Class
