' Drives an embedded WebView2 browser through a brokerage site to cancel the open orders in up to
' three order lists, chosen by aMode. It first makes sure the form and browser exist and checks
' whether the current page is already a logged-in trading page; if not, it logs in again. Each
' list is then walked page by page: a cancel link is followed, the stored PIN is typed in, the
' cancel button is clicked and the list is reopened. Outcomes go into the shared mess, result and
' ReturnCd fields, and FinishSW is set to 1 on every path.
Option Compare Text

Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json
Imports System.Web
Imports jalnorio.ModuleUnion
Partial Public Class ClassSmbcE
    Inherits ClassBase
    Implements IClassSmbcE

#Region "Method"

    ''' <summary>
    ''' aMode picks the lists: 1 runs only the cash list, 2 only the margin list and 4 only the
    ''' amount/share-specified list. Any other value, such as 0 or 3, matches none of the skip tests
    ''' and runs all three.
    ''' </summary>
    Public Async Function OrderAllCancelT(aMode As Integer) As Task
        ' i first serves as a session flag, where 0 means a login is needed and 1 means the
        ' session looks live. It is then reused as the For loop's section index.
        Dim i As Integer
        DebugPrint($"ClassSmbcE::OrderAllCancelT R:000", "Log.txt")
        Try
            If AssignForm("SMBC", m_userid, m_pass, m_meigi, Me) Then
                Await InitializeAsync()
            End If

            If Form.Visible Then
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                ' The session counts as live only when the body lacks the login prompt text and
                ' the current URL is on the trading site; otherwise i stays 0 and a login follows.
                If InStr(html, "お客様ログイン", vbTextCompare) = 0 And InStr(view2.CoreWebView2.Source, "https://trade.smbcnikko.co.jp/", vbTextCompare) > 0 Then
                    i = 1
                End If
            End If
            If i = 1 Then
                DebugPrint($"ClassSmbcE::OrderAllCancelT R:0001", "Log.txt")
                ' Dispatches a synthetic, non-bubbling click on the parent element of the trading
                ' menu image rather than on the image itself.
                Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""お取引""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
                ' If the click did not reach the trading guide page, the session has lapsed, so i
                ' is set back to 0 to force a login.
                If InStr(view2.CoreWebView2.Source, "syohin/torihikiguide", vbTextCompare) = 0 Then
                    i = 0
                End If
            End If
            If i = 0 Then
                DebugPrint($"ClassSmbcE::OrderAllCancelT R:002", "Log.txt")
                Await LoginT()
                ' A ReturnCd of 8 or 9 from the login ends the run with result -2 before any list
                ' is touched. Throughout this method, 8 is reported as an error and 9 as a
                ' timeout.
                If ReturnCd = 8 Then
                    result = -2
                    Exit Try
                End If
                If ReturnCd = 9 Then
                    result = -2
                    Exit Try
                End If
                Await Sleep(m_option_sleep)
                Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""お取引""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
            End If
            For i = 0 To 2
                Dim nextPage As Boolean = False
                ' Each pass reopens the list from the menu, unless it has just moved to the next
                ' page, and cancels one order. The loop ends
                ' only when the page shows neither a cancel link nor a next-page link.
                Do
                    ' Not nextPage keeps a pass that follows a page turn on the page just reached,
                    ' instead of reopening page one from the menu.
                    If i = 0 AndAlso Not nextPage Then
                        If aMode = 2 Or aMode = 4 Then
                            Exit Do
                        End If
                        DebugPrint($"ClassSmbcE::OrderAllCancelT R:003", "Log.txt")
                        Await DispatchByText("a", "注文約定一覧・取消・訂正", 1)
                        Await EdgeComplete("国内株式　注文約定状況", 0, 0)
                        Await Sleep(m_option_sleep)
                        ' If Check_ErrorDisplay fills errmess, that text is reported with result
                        ' -1; otherwise a generic failure with result -2 is reported. A timeout
                        ' below gives result 0.
                        If ReturnCd = 8 Then
                            Await Check_ErrorDisplay()
                            If errmess <> "" Then
                                mess = "失敗(" & errmess & ")"
                                result = -1
                            Else
                                mess = "失敗(現物注文約定一覧・取消・訂正画面遷移でエラー発生)"
                                result = -2
                            End If

                            DebugMsgBox("現物注文約定一覧・取消・訂正画面に移動できません。メンテナンス時間の可能性があります。処理を中断します。", vbOKOnly Or vbCritical Or CType(&H40000, MsgBoxStyle), "")
                            Exit Try
                        End If
                        If ReturnCd = 9 Then
                            result = 0
                            mess = "失敗(現物注文約定一覧・取消・訂正画面表示Timeout)"
                            Exit Try
                        End If
                    End If
                    If i = 1 AndAlso Not nextPage Then
                        If aMode = 1 Or aMode = 4 Then
                            Exit Do
                        End If
                        ' The margin list is reached from the trading menu and uses the second
                        ' matching link, so the menu is clicked first on every reopen.
                        Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""お取引""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        Await EdgeComplete(確認文, 0, 0)
                        Await Sleep(m_option_sleep)
                        DebugPrint($"ClassSmbcE::OrderAllCancelT R:004", "Log.txt")
                        Await DispatchByText1("a", "注文約定一覧・取消・訂正", 2)
                        Await EdgeComplete("信用取引 - 注文約定一覧・取消・訂正 -", 0, 0)
                        Await Sleep(m_option_sleep)
                        If ReturnCd = 8 Then
                            result = -2
                            mess = "失敗(信用注文約定一覧・取消・訂正画面表示でエラー発生)"
                            Exit Try
                        End If
                        If ReturnCd = 9 Then
                            result = 0
                            mess = "失敗(信用注文約定一覧・取消・訂正画面表示Timeout)"
                            Exit Try
                        End If
                    End If
                    If i = 2 AndAlso Not nextPage Then
                        If aMode = 1 Or aMode = 2 Then
                            Exit Do
                        End If
                        Await view2.ExecuteScriptAsync("e=document.querySelector('img[alt=""お取引""]');e=e.parentElement;var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        Await EdgeComplete(確認文, 0, 0)
                        Await Sleep(m_option_sleep)
                        DebugPrint($"ClassSmbcE::OrderAllCancelT R:005", "Log.txt")
                        Await DispatchByText("a", "注文約定一覧・取消", 2)
                        Await EdgeComplete("金額・株数指定取引 - 注文約定一覧・取消 -", 0, 0)
                        Await Sleep(m_option_sleep)
                        If ReturnCd = 8 Then
                            Await Check_ErrorDisplay()
                            If errmess <> "" Then
                                mess = "失敗(" & errmess & ")"
                                result = -1
                            Else
                                mess = "失敗(現物注文約定一覧・取消・訂正画面遷移でエラー発生)"
                                result = -2
                            End If

                            DebugMsgBox("現物注文約定一覧・取消・訂正画面に移動できません。メンテナンス時間の可能性があります。処理を中断します。", vbOKOnly Or vbCritical Or CType(&H40000, MsgBoxStyle), "")
                            Exit Try
                        End If
                        If ReturnCd = 9 Then
                            result = 0
                            mess = "失敗(現物注文約定一覧・取消・訂正画面表示Timeout)"
                            Exit Try
                        End If
                    End If
                    ' Cleared here so that only the single pass right after a page turn skips
                    ' reopening the list.
                    nextPage = False
                    Dim str As String
                    ' In the amount/share-specified list the per-order link reads "指示"; in the
                    ' other two lists it reads "取消".
                    If i = 2 Then
                        str = "指示"
                    Else
                        str = "取消"
                    End If
                    html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;"))
                    ' The match needs the exact link text between ">" and "</a>", so longer link
                    ' texts that merely contain the word are ignored.
                    If InStr(html, ">" & str & "</a>", vbTextCompare) > 0 Then

                        DebugPrint($"ClassSmbcE::OrderAllCancelT R:006", "Log.txt")
                        Await DispatchByText("a", str, 1)
                        Await EdgeComplete("内容確認", 0, 0)
                        Await Sleep(m_option_sleep)
                        If ReturnCd = 8 Then
                            mess = "失敗(取消画面表示でエラー発生)"
                            result = -2
                            DebugMsgBox("取消画面に移動できません。メンテナンス時間の可能性があります。処理を中断します。", vbOKOnly Or vbCritical Or CType(&H40000, MsgBoxStyle), "")
                            Exit Try
                        End If
                        If ReturnCd = 9 Then
                            result = 0
                            mess = "失敗(取消画面表示Timeout)"
                            Exit Try
                        End If

                        ' The PIN is escaped so that quotes or backslashes in it cannot break the
                        ' JavaScript string literal.
                        Await view2.ExecuteScriptAsync("document.querySelector('#padInput').value='" & EscapeJavaScriptString(m_pin) & "';")
                        html = Await view2.ExecuteScriptAsync("document.querySelector('input[alt=""注文を取り消す""]').outerHTML;")
                        Await view2.ExecuteScriptAsync("e=document.querySelector('input[alt=""注文を取り消す""]');var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                        Await EdgeComplete("注文の取消を受付", 0, 0)
                        Await Sleep(m_option_sleep)
                        DebugPrint($"ClassSmbcE::OrderAllCancelT R:007", "Log.txt")
                        If ReturnCd = 8 Then
                            mess = "失敗(注文取消しでエラー発生)"
                            result = -2
                            DebugMsgBox("注文取消しでエラーが発生しました。処理を中断します。", vbOKOnly Or vbCritical Or CType(&H40000, MsgBoxStyle), "")
                            Exit Try
                        End If
                        If ReturnCd = 9 Then
                            result = 0
                            mess = "失敗(注文取消しTimeout)"
                            Exit Try
                        End If
                        ' After a cancellation nextPage is False, so the next pass reopens this
                        ' section from the menu and rescans from page one. For example, with one
                        ' order on page two, the code scans page one, turns the page, cancels and
                        ' returns to page one. It then finds no cancel link or next link on either
                        ' page and exits.
                        Await DispatchByText("a", "注文約定一覧", 1)
                        Await EdgeComplete("注文約定状況", 0, 0)
                        Await Sleep(m_option_sleep)
                    Else
                        html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;"))
                        ' When no cancel link is present, a link whose text starts with "次の" means
                        ' more pages exist.
                        If InStr(html, ">次の", vbTextCompare) > 0 Then
                            DebugPrint($"ClassSmbcE::OrderAllCancelT R:008", "Log.txt")
                            nextPage = True
                            ' The next pass then reads this page without reopening the list.
                            Await DispatchByText1("a", "次の*", 1)
                            Await EdgeComplete(確認文, 0, 0)
                            Await Sleep(m_option_sleep)
                        Else
                            ' Neither link is present, so this section is finished and the For
                            ' loop moves on to the next one.
                            Exit Do
                        End If
                    End If
                Loop
            Next

        Catch ex As Exception
            DebugPrint($"ClassSmbcE::OrderAllCancelT R:009", "Log.txt")
            ' Any exception is reported as ReturnCd 8, with the message built by
            ' HandleOrderException.
            ReturnCd = 8
            mess = HandleOrderException("OrderAllCancelT", "注文取消処理", ex, True, True)
        End Try
        DebugPrint($"ClassSmbcE::OrderAllCancelT R:010", "Log.txt")
        ' Reached after normal completion, after every Exit Try and after a caught exception, so
        ' FinishSW is always 1 when the method returns.
        FinishSW = 1
    End Function


#End Region

End Class
