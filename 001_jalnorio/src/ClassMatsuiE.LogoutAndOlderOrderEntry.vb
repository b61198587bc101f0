' Drives the broker's member site inside a WebView2 control, to log the session out and to fill
' in, confirm and record a stock order. Both routines need a user ID and password, call
' InitializeAsync when AssignForm returns True, and read the page body as HTML with double quotes
' stripped to tell which page is showing. Logout clicks the logout link and its OK modal, then
' blanks matching Accounts entries and sets FinishSWL to 1. The order routine moves to trade
' selection, enters the order, copies confirmation-table cells into the shared 取引 and JIKKOU_sijou
' fields, clears modals, returns to trade selection and then calls CheckIsOrderSuccess. Option
' Compare Text makes = and default InStr comparisons here case-insensitive.
Option Compare Text

Imports Newtonsoft.Json
Imports System.Runtime.InteropServices

Partial Public Class ClassMatsuiE
    Inherits ClassBase
    Implements IClassMatsuiE

    ''' <summary>
    ''' Every exit reaches LogoutEnd and sets FinishSWL to 1. Only a run that clicks through logout
    ''' without an exception closes the form again and clears Accounts; empty credentials, a
    ''' page-check failure or an exception skip both.
    ''' </summary>
    Public Async Function logoutT() As Task
        DebugPrint("ClassMatsuiE::LogoutT R:000", "Log.txt")

        Try
            If m_userid = "" Then
                GoTo LogoutEnd
            End If
            If m_pass = "" Then
                GoTo LogoutEnd
            End If

            If AssignForm("松井", m_userid, m_pass, m_meigi, Me) = True Then


                Await InitializeAsync()
            End If

            ' ExecuteScriptAsync returns the script result JSON-encoded, so double quotes are
            ' removed after ConvHTML so the text searches below work on bare text.
            html = Replace(ConvHTML(
                        Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;")), Chr(34), "")

            ' Logout goes ahead only when the browser is in the member area and the page shows a
            ' logout label; if either check fails, nothing is clicked.
            If InStr(view2.CoreWebView2.Source,
                     "https://trade.matsui.co.jp/mgap/member", vbTextCompare) = 0 Or
                InStr(html,
                     "ログアウト", vbTextCompare) = 0 Then GoTo LogoutEnd

            Await ClickByText("div", "ログアウト", 1)
            Await EdgeComplete("", 0, 0)
            ' Waits m_option_sleep milliseconds so the confirmation modal is in place before its
            ' OK button is clicked.
            System.Threading.Thread.Sleep(m_option_sleep)

            Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('div.common-modal-ok-btn').click();")
            view2.Stop()
            Form.Close()

        Catch ex As Exception
            GoTo LogoutEnd
        End Try

        Form.Close()

        If Accounts IsNot Nothing Then
            Dim i As Integer
            ' Indexes 0 to Count - 1 cover every entry. Each entry equal to account under text
            ' comparison becomes "", so duplicates all clear while the list keeps its length.
            For i = 1 To Accounts.Count
                If Accounts(i - 1) = account Then Accounts(i - 1) = ""
            Next
        End If

LogoutEnd:
        FinishSWL = 1

    End Function



    ' OrderEntryT is built from ClassMatsuiE.OrderEntry.vb, the complete copy; this older one stays out.
#If False Then
    ''' <summary>
    ''' Parameters are untyped and copied into w-prefixed locals. Only wMarket is reassigned, so the
    ''' a-prefixed originals keep the caller's values for the checks that use them.
    ''' </summary>
    Public Async Function OrderEntryT(aCode, aMarket, aNum,
                                                 a執行, aValue, a取引区分, a逆指値発動後指値, a子1執行,
                                                 a追跡トリガー, a追跡予約値段, a返済予約指値, a返済予約逆指値,
                                                 a注文期限, a返済注文期限, a口座) As Task


        Dim wCode As Object
        wCode = aCode

        Dim wNum As Object
        wNum = aNum

        Dim wMarket As Object
        wMarket = aMarket

        Dim w執行 As Object
        w執行 = a執行

        Dim wValue As Object
        wValue = aValue

        Dim w取引区分 As Object
        w取引区分 = a取引区分

        Dim w逆指値発動後指値 As Object
        w逆指値発動後指値 = a逆指値発動後指値

        Dim w子1執行 As Object
        w子1執行 = a子1執行

        Dim w追跡トリガー As Object
        w追跡トリガー = a追跡トリガー


        Dim w追跡予約値段 As Object
        w追跡予約値段 = a追跡予約値段

        Dim w返済予約指値 As Object
        w返済予約指値 = a返済予約指値

        Dim w返済予約逆指値 As Object
        w返済予約逆指値 = a返済予約逆指値

        Dim w注文期限 As Object
        w注文期限 = a注文期限

        Dim w返済注文期限 As Object
        w返済注文期限 = a返済注文期限


        Dim w口座 As Object
        w口座 = a口座

        Dim timeoutform As Object = Nothing

        Dim s As Stopwatch
        Dim time As Double
        Dim h0510 As String
        Dim wstr As String
        Dim failed As Boolean = False

        s = New Stopwatch
        s.Start()

        DebugPrint("ClassMatsuiE::OrderEntry R:000", "Log.txt")

        Try
            If m_userid = "" Then
                ' Exit Try only leaves the Try block. Reading the confirmation page, closing
                ' modals and CheckIsOrderSuccess below still run, with whatever html already held.
                Exit Try
            End If
            If m_pass = "" Then
                Exit Try
            End If


            If AssignForm("松井", m_userid, m_pass, m_meigi, Me) = True Then
                Await InitializeAsync()
            End If

            html = Replace(ConvHTML(
                       Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;")), Chr(34), "")

            ' Navigation happens only when the URL or the page text shows the browser is not on
            ' trade selection; it then waits through EdgeCompleteSWL before filling the form.
            If InStr(view2.CoreWebView2.Source,
                    my_matsuiURL(enumMatsui.取引選択), vbTextCompare) = 0 Or
               InStr(html,
                    "取引選択", vbTextCompare) = 0 Then

                Await JumpUrlMatsui(enumMatsui.取引選択)

                Await EdgeCompleteSWL("取引選択", OrderExpireSec)
            End If

            JIKKOU_sijou = ""
            Dim niniParam As String, niniValue As String
            niniParam = "新規注文"
            niniValue = "NEW"

            CheckALL_First()

            ' 通常注文
            html = Replace(ConvHTML(
                       Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;")), Chr(34), "")

            If m_option_matsui_短縮無効 = "1" Then
                ' 逆指値の有無
                ' 建市場区分 + 注文タイプ = String
                ' 例）東証c,価c,指c,成c,逆

                ' 市場(PTS)
                If m_option_matsui_PTS対象 = "1" Then
                    If wMarket = "東証" Then
                        wMarket = wMarket + "(PTS)"
                    End If
                End If

                niniParam = wMarket

                ' 市場(NXT)
                If m_option_matsui_NXT対象 = "1" Then
                    ' The test is exact equality, so NXT is added only while wMarket is still
                    ' plain 東証. For example, with PTS off and NXT on, niniParam becomes 東証(NXT);
                    ' with both on, it stays 東証(PTS).
                    If wMarket = "東証" Then
                        niniParam = niniParam + "(NXT)"
                    End If
                End If


                '取引区分
                ' 現物 = "c"
                wstr = ""
                If InStr(w取引区分, "現物") > 0 Then
                    wstr = "c"
                End If


                '執行
                '成行 = "s"
                '指値 = "l"
                '通常逆 = "n"
                '逆指値発動後指値 = "nl"
                wstr = wstr + ","
                ' 成行 is tested first, and the 指値 branch excludes 逆指値 because InStr on 指値 would
                ' also match 逆指値; swapping these tests would send stop orders down the limit path.
                If InStr(w執行, "成行") > 0 Then
                    wstr = wstr + "s"

                ElseIf InStr(w執行, "指値") > 0 AndAlso InStr(w執行, "逆指値") = 0 Then
                    wstr = wstr + "l"

                    ' 価格
                    wstr = wstr + CStr(wValue)

                ElseIf InStr(w執行, "逆指値") > 0 Then
                    wstr = wstr + "sn"

                    ' 価格
                    wstr = wstr + "," + CStr(wValue)

                End If

                '逆指値発動後指値
                If CStr(w逆指値発動後指値) <> "" Then
                    ' Worked example: 現物, 逆指値 at 1400 and a post-trigger limit of 1450 give
                    ' c,sn,1400,nl,1450, while 現物 指値 at 1500 with no post-trigger value gives
                    ' c,l1500.
                    wstr = wstr + ",nl"

                    wstr = wstr + "," + CStr(w逆指値発動後指値)

                End If


                niniValue = wstr
            End If

            If 新規注文 = "1" Then
                If m_option_matsui_短縮無効 = "1" Then


                    Dim id As Object
                    id = 指定順序(niniParam, niniValue)

                    ' 指定順序 gives a negative id when the entry cannot be applied; that aborts the
                    ' form filling.
                    If id >= 0 Then

                    Else
                        Exit Try
                    End If
                Else
                    If m_option_matsui_逆有効 = "1" Then
                        ' When the 逆有効 option is set, a False result from CheckChk逆順入力 aborts the
                        ' entry.
                        If CheckChk逆順入力(a執行, a逆指値発動後指値) = False Then
                            Exit Try
                        End If
                    End If

                    CheckRadioButtonSet取引区分(a取引区分)

                End If


                If Check制度() = False Then Exit Try

                Call Set追跡トリガー値(w追跡トリガー)

                CheckChk追跡予約(w追跡予約値段)


            Else

                ' This branch handles repayment orders, which set repayment condition, settlement
                ' order, price differences and post-condition choices instead of the new-order
                ' fields.
                CheckRadioButtonSet返済条件(返済条件)

                ' 証券fx返済注文で全クリック
                Await Click決済順序ByText("div", "決済順序")

                If CheckTextBox約定単価からの差額で返済(w返済予約指値, w返済予約逆指値) = False Then Exit Try

                CheckRadioButtonSet返済価格(返済価格)

                CheckRadioButtonSet条件成立後(条件成立後)

            End If


            時間T(time)


            '順番で指定できない場合はパスしてください 　初期
            Dim ini_順序通りに発注する As Boolean = False

            ' Only the exact value "0" turns the flag on; any other setting, including "", leaves
            ' BuyOrSell told False.
            If m_option_matsui_短縮無効 = "0" Then
                ini_順序通りに発注する = True
            End If

            Await BuyOrSell(w注文期限, ini_順序通りに発注する)

            ' 注文期限
            Await SetOrderExpire(w注文期限)


            Await CheckALL_Last()

            html = Replace(ConvHTML(
                Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;")), Chr(34), "")

        Catch ex As Exception

            ' On any exception the form is closed and failed is set, so html is re-read from the
            ' current page before the confirmation checks.
            Form.Close()
            failed = True

        End Try

        If failed Then
            html = Replace(ConvHTML(
                    Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;")), Chr(34), "")
        End If

        If 新規注文 = "1" Then
            ' Any of the three confirmation headings counts as reaching the confirm page;
            ' otherwise no trade fields are copied for a new order.
            If InStr(html, "発注内容確認") > 0 _
            Or InStr(html, "発注確認") > 0 _
            Or InStr(html, "注文確認") > 0 Then

                JIKKOU_hinban = ""

                取引B = view2.CoreWebView2.ExecuteScriptAsync(
                    "document.querySelectorAll('.div-trading-info-table-row-td-content')[9].innerText;")

                取引コード = view2.CoreWebView2.ExecuteScriptAsync(
                    "document.querySelectorAll('.div-trading-info-table-row-td-content')[0].innerText;")

                取引銘柄 = view2.CoreWebView2.ExecuteScriptAsync(
                    "document.querySelectorAll('.div-trading-info-table-row-td-content')[4].innerText;")

                取引執行 = ""
                Dim value As Object
                ' The execution cell has its quotes stripped so it can be compared with 成行 and
                ' searched for 指値.
                value = Replace(Await view2.CoreWebView2.ExecuteScriptAsync(
                        "document.querySelectorAll('.div-trading-info-table-row-td-content')[2].innerText;"), Chr(34), "")


                If value = "成行" Then
                    取引執行 = "成行"
                    取引A = ""
                    取引A1 = ""


                Else

                    If InStr(value, "指値") > 0 Then
                        取引執行 = "指値"

                    Else
                        取引執行 = "逆指値"

                    End If

                    取引A = Await view2.CoreWebView2.ExecuteScriptAsync(
                        "document.querySelectorAll('.div-trading-info-table-row-td-content')[3].innerText;")

                    JIKKOU_sijou = 取引A + JIKKOU_sijou

                    取引A1 = view2.CoreWebView2.ExecuteScriptAsync(
                        "document.querySelectorAll('.div-trading-info-table-row-td-content')[7].innerText;")

                End If

                ' The execution text goes in front, so a limit order whose cell 3 reads X yields
                ' JIKKOU_sijou of 指値 followed by a space and X.
                JIKKOU_sijou = value + " " + JIKKOU_sijou


            End If

        Else

            ' On the repayment confirm page the cells sit at other positions: 0 code, 3 name, 5 B,
            ' 2 exchange and 4 execution.
            If InStr(html, "返済確認") > 0 Or InStr(html, "返済内容確認") > 0 Then


                取引コード = view2.CoreWebView2.ExecuteScriptAsync(
                 "document.querySelectorAll('.div-trading-info-table-row-td-content')[0].innerText;")

                取引銘柄 = view2.CoreWebView2.ExecuteScriptAsync(
                        "document.querySelectorAll('.div-trading-info-table-row-td-content')[3].innerText;")


                取引B = view2.CoreWebView2.ExecuteScriptAsync(
                        "document.querySelectorAll('.div-trading-info-table-row-td-content')[5].innerText;")

                取引所 = view2.CoreWebView2.ExecuteScriptAsync(
                          "document.querySelectorAll('.div-trading-info-table-row-td-content')[2].innerText;")


                JIKKOU_sijou = Await view2.CoreWebView2.ExecuteScriptAsync(
                    "document.querySelectorAll('.div-trading-info-table-row-td-content')[4].innerText;")

                ' 取引C is read only when the execution text contains 指値, so a market repayment
                ' leaves it unchanged.
                If InStr(JIKKOU_sijou, "指値") > 0 Then
                    取引C = view2.CoreWebView2.ExecuteScriptAsync(
                      "document.querySelectorAll('.div-trading-info-table-row-td-content')[8].innerText;")
                End If

                取引D = view2.CoreWebView2.ExecuteScriptAsync(
                    "document.querySelectorAll('.div-trading-info-table-row-td-content')[7].innerText;")


            End If

        End If


        html = Replace(ConvHTML(
                        Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;")), Chr(34), "")


        ' Runs whenever the browser is not back on trade selection: leftover OK modals are
        ' dismissed before navigating, so they cannot block the jump.
        If InStr(view2.CoreWebView2.Source,
                 my_matsuiURL(enumMatsui.取引選択), vbTextCompare) = 0 Or
            InStr(html,
                 "取引選択", vbTextCompare) = 0 Then

            ' 全てのモーダルウィンドウを削除する
            s.Restart()
            Do
                ' The script result comes back as text, so the count is compared with "0". The
                ' loop ends once no OK buttons remain, or after m_option_timeout milliseconds when
                ' the clicks do not remove them.
                If Await view2.CoreWebView2.ExecuteScriptAsync("document.getElementsByClassName('common-modal-ok-btn').length;") = "0" Then Exit Do
                If m_option_timeout < s.ElapsedMilliseconds Then Exit Do
                Await view2.CoreWebView2.ExecuteScriptAsync("document.getElementsByClassName('common-modal-ok-btn')[0].click();")
            Loop

            Await JumpUrlMatsui(enumMatsui.取引選択)

            Await EdgeCompleteSWL("取引選択", OrderExpireSec)
        End If

        timeoutform = Form
        DebugPrint("")
        DebugPrint("Begin", "明細")
        DebugPrint("成功", "明細")
        ' Runs after every path, including early exits and exceptions, so the result check always
        ' follows the return to trade selection.
        Await CheckIsOrderSuccess()
        DebugPrint("Finish", "明細")

    End Function
#End If

End Class
