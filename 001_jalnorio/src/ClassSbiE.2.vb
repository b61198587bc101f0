Option Compare Text

Imports System.Threading

Partial Public Class ClassSbiE
    Inherits ClassBase
    Implements IClassSbiE

    ''' <summary>
    ''' SBI：ログアウト（非同期）
    ''' </summary>
    ''' <returns></returns>
    Public Async Function logoutT() As Task

        ' Every exit below ends at eend, so FinishSWL is set even when the user ID or password
        ' is empty or an exception is caught.
        DebugPrint("ClassSbiE::LogoutT R:000", "Log.txt")

        Try
            ' Without credentials the form is neither closed nor removed from Accounts; only
            ' FinishSWL is set.
            If m_userid = "" Then
                GoTo eend
            End If

            If m_pass = "" Then
                GoTo eend
            End If

            If AssignForm("SBI", m_userid, m_pass, m_meigi, Me) Then
                Await InitializeAsync()
            End If

            ' A hidden form skips the page logout and cache clearing but still reaches
            ' Form.Close and the Accounts cleanup.
            If Form.Visible = False Then
                GoTo cend
            End If

            Dim は_1 As Stopwatch = New Stopwatch
            は_1.Restart()
            ' The loop ends when the page has no logout link, when the thank-you text appears,
            ' or when m_option_timeout is exceeded. The timeout is checked only after a click,
            ' so a page already without the link exits on the first pass.
            Do While True
                html = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")

                If InStr(html, "ActionID=logout") = 0 Then
                    Exit Do
                End If
                Await view2.ExecuteScriptAsync("document.querySelector('a.slc-nav-link[href*=""ActionID=logout""]').click();")
                Await EdgeComplete(確認文, 0, 0)

                '違った場合に帰れる。
                Thread.Sleep(m_option_sleep)
                Dim body As String = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                Dim aa As Integer = InStr(body, "SBI証券をご利用いただきありがとうございました。", CompareMethod.Text)
                If aa <> 0 Then
                    Exit Do
                End If
                If m_option_timeout < は_1.ElapsedMilliseconds Then
                    Exit Do
                End If
            Loop

            view2.Stop() 'これでページの読み込みを中止します。フォームは閉じません。
            Await view2.CoreWebView2.CallDevToolsProtocolMethodAsync("Network.clearBrowserCache", "{}")
            Close()
cend:
        Catch ex As Exception
            ' A failure skips Form.Close and the Accounts cleanup.
            GoTo eend
        End Try

        Form.Close()

        Dim n As Integer
        ' Matching entries are blanked rather than removed, so Count and the positions of
        ' other accounts stay unchanged. Nothing happens when Accounts is empty.
        If Accounts IsNot Nothing Then
            For n = 1 To Accounts.Count
                If Accounts(n - 1) = account Then
                    Accounts(n - 1) = ""
                End If
            Next
        End If

eend:
        FinishSWL = 1

    End Function

    ''' <summary>
    ''' SBI：注文（非同期）
    ''' </summary>
    ''' <param name="aCode"></param>
    ''' <param name="aMarket"></param>
    ''' <param name="aNum"></param>
    ''' <param name="a執行"></param>
    ''' <param name="aValue"></param>
    ''' <param name="a取引区分"></param>
    ''' <param name="a逆指値発動後執行"></param>
    ''' <param name="a逆指値発動後指値"></param>
    ''' <param name="a注文種別"></param>
    ''' <param name="a子1執行"></param>
    ''' <param name="a子1Value"></param>
    ''' <param name="a子1逆指値発動後執行"></param>
    ''' <param name="a子1逆指値発動後指値"></param>
    ''' <param name="a子2Value"></param>
    ''' <param name="a子2逆指値発動後執行"></param>
    ''' <param name="a子2逆指値発動後指値"></param>
    ''' <param name="a注文期限"></param>
    ''' <param name="a子注文期限"></param>
    ''' <param name="a口座"></param>
    ''' <param name="aSOR"></param>
    ''' <returns></returns>
    Public Async Function OrderEntryT(aCode As Object, aMarket As Object, aNum As Object, a執行 As Object, aValue As Object, a取引区分 As Object,
                            a逆指値発動後執行 As Object, a逆指値発動後指値 As Object,
                            a注文種別 As Object,
                            a子1執行 As Object, a子1Value As Object,
                            a子1逆指値発動後執行 As Object,
                            a子1逆指値発動後指値 As Object, a子2Value As Object,
                            a子2逆指値発動後執行 As Object,
                            a子2逆指値発動後指値 As Object, a注文期限 As Object,
                            a子注文期限 As Object, a口座 As Object, aSOR As Object) As Task
        Try
            DebugPrint("DoFuncE:SBI")
            Dim onetwo As Integer = 0

            Dim 指値 As Double = 0
            Dim 逆指値 As Double = 0
            Dim 子1指値 As Double = 0
            Dim 子1逆指値 As Double = 0
            Dim 子2指値 As Double = 0
            Dim 子2逆指値 As Double = 0

            Dim 発注 As String


            Dim 売 As Object
            Dim 買 As Object

            Dim 逆指値方法 As Object
            Dim 子1逆指値方法 As Object
            Dim 子2逆指値方法 As Object

            発注 = AssignForm("SBI", m_userid, m_pass, m_meigi, Me)

            ' A non-empty result from AssignForm means the existing browser is reused without
            ' initialisation.
            If 発注 = "" Then
                Await InitializeAsync()
            End If

            ' A market containing "ねい" selects the buy path and resets aMarket to 1. Anything
            ' else sells. a執行 is then reduced to one of four fixed strings, so later checks
            ' see only those values.
            If InStr(aMarket, "ねい") > 0 Then
                onetwo = 2
                aMarket = 1
                If InStr(a執行, "指", CompareMethod.Text) > 0 Then
                    a執行 = "指値買"
                Else
                    a執行 = "成行買"
                End If
            Else
                onetwo = 1
                If InStr(a執行, "指", CompareMethod.Text) > 0 Then
                    a執行 = "指値売"
                Else
                    a執行 = "成行売"
                End If
            End If

            ' When WaitStatus returns True no order page is opened and nothing is sent.
            If WaitStatus(発注, aCode, com_Value(aNum), "SBI") = True Then
                Exit Function
            End If


            ' Prices stay 0 unless a stop order is requested.
            If InStr(a執行, "指") > 0 Then '指

                If InStr(a注文種別, "逆") > 0 Then '逆指値
                    逆指値 = CDbl(aValue)   'コード発動のため逆指値は必要
                    指値 = CDbl(a逆指値発動後指値)
                    逆指値方法 = "LST"
                End If
            Else
                If InStr(a執行, "逆") > 0 Then '逆指値
                    逆指値 = CDbl(aValue)   'コード発動のため逆指値は必要
                    指値 = CDbl(a逆指値発動後指値)
                    逆指値方法 = "MKT" 'オンライン専用指定
                End If
            End If

            If InStr(a子1執行, "指") > 0 Then '指

                If InStr(a子1執行, "逆") > 0 Then '逆指値
                    子1逆指値 = CDbl(a子1Value)   'コード発動のため逆指値は必要
                    子1指値 = CDbl(a子1逆指値発動後指値)
                    子1逆指値方法 = "LST"
                End If
            Else
                If InStr(a子1執行, "逆") > 0 Then '逆指値
                    子1逆指値 = CDbl(a子1Value)   'コード発動のため逆指値は必要
                    子1指値 = CDbl(a子1逆指値発動後指値)
                    子1逆指値方法 = "MKT" 'オンライン専用指定
                End If
            End If

            ' Both second-child prices are always converted with CDbl. An empty string throws
            ' InvalidCastException, which the Catch turns into warning(False). Nothing
            ' converts to 0.
            If InStr(a子2逆指値発動後執行, "指") > 0 Then '指
                子2逆指値 = CDbl(a子2Value)   'コード発動のため逆指値は必要
                子2指値 = CDbl(a子2逆指値発動後指値)
                子2逆指値方法 = "LST"
            Else
                子2逆指値 = CDbl(a子2Value)   'コード発動のため逆指値は必要
                子2指値 = CDbl(a子2逆指値発動後指値)
                子2逆指値方法 = "MKT" 'オンライン専用指定
            End If

            Select Case (onetwo)
                Case 1 '売
                    DebugPrint("DoFuncE:SBI 売")

                    売 = Await tagGetAStatus売T(発注)
                    買 = Await tagGetAStatus買T(発注)

                    ' Both forms receive code and num, but only the sell form is opened and
                    ' submitted.
                    Await Class_AFunc.SetvalueT(売, "code", aCode)
                    Await Class_AFunc.SetvalueT(買, "code", aCode)
                    Await Class_AFunc.SetvalueT(売, "num", aNum)
                    Await Class_AFunc.SetvalueT(買, "num", aNum)

                    Await OpenT(売)

                    Await SetMarketT(売, 売, "sor", aSOR)
                    Await Class_AFunc.SetvalueT(売, "num4", a口座)   '一般

                    ' The third argument, 1 for sell and 2 for buy, matches onetwo.
                    Await SetsexT(売, aMarket, 1)

                    Await 執行指値T(売, 指値, 逆指値, 逆指値方法, 子1指値, 子1逆指値, 子1逆指値方法, 子2指値, 子2逆指値, 子2逆指値方法)

                    ' Both forms are disposed, including the one that was never opened.
                    If Not 売 Is Nothing Then 売.Dispose()
                    If Not 買 Is Nothing Then 買.Dispose()
                Case 2
                    DebugPrint("DoFuncE:SBI 買")

                    売 = Await tagGetAStatus売T(発注)
                    買 = Await tagGetAStatus買T(発注)

                    Await Class_AFunc.SetvalueT(売, "code", aCode)
                    Await Class_AFunc.SetvalueT(買, "code", aCode)
                    Await Class_AFunc.SetvalueT(売, "num", aNum)
                    Await Class_AFunc.SetvalueT(買, "num", aNum)

                    Await OpenT(買)

                    Await SetMarketT(買, 買, "sor", aSOR)
                    Await Class_AFunc.SetvalueT(買, "num4", a口座)   '一般

                    Await SetsexT(買, aMarket, 2)

                    Await 執行指値T(買, 指値, 逆指値, 逆指値方法, 子1指値, 子1逆指値, 子1逆指値方法, 子2指値, 子2逆指値, 子2逆指値方法)

                    If Not 売 Is Nothing Then 売.Dispose()
                    If Not 買 Is Nothing Then 買.Dispose()
            End Select

            ' Reached after either branch. It is skipped only when an exception occurs.
            cancel_button(発注)

        Catch ex As Exception
            warning(False)
        End Try
    End Function

End Class
