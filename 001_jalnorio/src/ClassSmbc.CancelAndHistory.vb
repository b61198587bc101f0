' Automates an Internet Explorer session on the brokerage site to cancel open orders and to export
' trade history. OrderAllCancel and GetTradeHistory both start the same way: they check that the
' class-level browser ObjIE_smbc is still on the site, and if it is not they quit it, set it to
' Nothing, and then Logout and Login again. OrderAllCancel first pages through one or two order
' lists, collecting every cancel link into an array. Only after that does it visit each link and
' press its cancel button. GetTradeHistory chains GetRirekiList, PreMatching, TradeMatching and
' Historylist over the shared meisai and OutTbl, then writes the result to a CSV file. Option
' Compare Text makes the = and <> tests on page text and URLs case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.Win32
#If Not NOIE Then
Imports SHDocVw
Imports MSHTML
#End If

Partial Public Class ClassSmbc
    Inherits ClassBase


    ''' <summary>
    ''' aMode 0 scans both order sections, 1 only the section after the "買い注文" link, and 2 only the
    ''' section after the "新規買付" link. Any other value collects nothing, still shows the end message
    ''' and returns True. OUT状態 gets a Japanese status on the failures that set one; some wait
    ''' failures return False with it still empty.
    ''' </summary>
    Function OrderAllCancel(aMode As Integer, ByRef OUT状態 As String) As Boolean
        Dim MeisaiCntall As Integer
        On Error GoTo Labend
        DebugPrint(Me.GetType.FullName, "Log.txt")

        ' Cleared first so that a successful run leaves the caller an empty status.
        OUT状態 = ""

        ErrCD = 0

        DebugPrint("OrderAllCancel R:000 " & intrvl(), "Log.txt")

        OrderAllCancel = True

        Dim i As Integer
        ' Links are stored from index 1 because i is incremented before each store, so i also ends
        ' up as the link count. More than 1024 links in total would raise an index error, which
        ' Labend turns into a False return.
        Dim sURL(1024) As String

        i = 0


        ' Test mode returns before the browser is touched, so no order can be cancelled.
        If m_option_Testmode Then
            DebugPrint("OrderAllCancel R:000-1 " & intrvl(), "Log.txt")
            Excelを手前に設定()
            DebugMsgBox("テスト中のため取り消し処理しません", MsgBoxStyle.OkOnly, "")
            OrderAllCancel = False
            OUT状態 = "失敗(テスト中のため取り消し処理しません)"
            Return False
        End If

        ' Errors are ignored here because the browser may already be closed or unresponsive. The
        ' only outcome that matters is whether ObjIE_smbc ends up Nothing, which forces a fresh
        ' login below.
        On Error Resume Next

        Dim doc As HTMLDocument = ObjIE_smbc.Document

        If InStr(doc.url, "smbc", CompareMethod.Text) = 0 Then
            DebugPrint("OrderAllCancel R:000-2 " & intrvl(), "Log.txt")
            ObjIE_smbc.Quit()
            ObjIE_smbc = Nothing
        Else
            ' Going back to the top page tests whether the session is alive. An errsw of 1, or not
            ' seeing "お客様へのお知らせ" within the wait, counts as a dead session.
            Call anchorButtonClick(doc, "alt", "トップ", errsw)
            Select Case errsw
                Case 1
                    DebugPrint("OrderAllCancel R:000-3 " & intrvl(), "Log.txt")
                    ObjIE_smbc.Quit()
                    ObjIE_smbc = Nothing
                Case Else
                    If IE_CompleteM(ObjIE_smbc, "お客様へのお知らせ", 10, 10000) <> 0 Then
                        DebugPrint("OrderAllCancel R:000-4 " & intrvl(), "Log.txt")
                        ObjIE_smbc.Quit()
                        ObjIE_smbc = Nothing
                    End If
            End Select
        End If

        Dim Obj As MSHTML.HTMLAnchorElement
        Dim Obj1 As MSHTML.HTMLInputElement

        On Error GoTo 0
        DebugPrint("OrderAllCancel R:001 " & intrvl(), "Log.txt")
        On Error GoTo Labend
        ' Each known ErrCD from Login maps to its own status text. Any other code returns False
        ' with OUT状態 left empty.
        If ObjIE_smbc Is Nothing Or IsDBNull(ObjIE_smbc) Then
            Logout()
            If Login() = False Then

                If ErrCD = 1 Then
                    DebugPrint("OrderAllCancel R:001-1 " & intrvl(), "Log.txt")
                    OUT状態 = "ログイン失敗(IE TimeOut)"

                ElseIf ErrCD = 2 Then
                    DebugPrint("OrderAllCancel R:001-2 " & intrvl(), "Log.txt")
                    OUT状態 = "ログイン失敗(画面表示エラー)"

                ElseIf ErrCD = 3 Then
                    DebugPrint("OrderAllCancel R:001-3 " & intrvl(), "Log.txt")
                    OUT状態 = "ログイン失敗(ID/PW不正)"

                ElseIf ErrCD = 4 Then
                    DebugPrint("OrderAllCancel R:001-4 " & intrvl(), "Log.txt")
                    OUT状態 = "ログイン失敗(サービス停止中)"

                ElseIf ErrCD = 9 Then
                    DebugPrint("OrderAllCancel R:001-5 " & intrvl(), "Log.txt")
                    OUT状態 = "ログイン失敗(システムエラー)"
                End If

                OrderAllCancel = False
                Return False
            End If
        End If

        DebugPrint("OrderAllCancel R:002 " & intrvl(), "Log.txt")
        ' Read again because Login may have replaced the browser object.
        doc = ObjIE_smbc.Document

        errsw = 0
        ' The connection check runs only while inisw is 1 and clears it on success, so later calls
        ' skip it. A failure leaves inisw at 1, so the next call checks again.
        If inisw = 1 Then
            Call smbc接続チェック(errsw)
            If errsw = 1 Then
                DebugPrint("GetPositionList R:002-1 " & intrvl(), "Log.txt")
                Excelを手前に設定()
                DebugMsgBox("エラーが発生しました。接続リセットをお試しください", CType(&H40000, MsgBoxStyle) Or MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.Critical, "")
                OUT状態 = "接続エラー"
                OrderAllCancel = False
                Exit Function
            End If
            inisw = 0
        End If

        DebugPrint("GetPositionList R:003 " & intrvl(), "Log.txt")

        If aMode = 0 Or aMode = 1 Then
            DebugPrint("OrderAllCancel R:002 " & intrvl(), "Log.txt")
            ' On any page other than top_url, the code first waits for 確認文. From the status texts,
            ' ret 1 is a timeout and ret 2 is a display error.
            If doc.url <> top_url Then
                ret = IE_CompleteL(ObjIE_smbc, 確認文, 10, 10000)
                If ret = 1 Then
                    DebugPrint("OrderAllCancel R:003-1 " & intrvl(), "Log.txt")
                    OUT状態 = "失敗(取引画面表示でタイムアウト発生)"
                    OrderAllCancel = False
                    Return False
                ElseIf ret = 2 Then
                    DebugPrint("OrderAllCancel R:003-2 " & intrvl(), "Log.txt")
                    OUT状態 = "失敗(取引画面表示でエラー発生)"
                    OrderAllCancel = False
                    Return False
                End If

                Thread.Sleep(m_option_sleep)
            End If


            DebugPrint("OrderAllCancel R:004 " & intrvl(), "Log.txt")
            Dim kVal As Integer
            kVal = doc.all.length
            Dim sw As Integer
            sw = 0
            ' sw makes the code pick only the "注文約定一覧・取消・訂正" link that comes after "買い注文" in
            ' document order, so a same-named link earlier in the page is skipped. If no match is
            ' found, doc stays on the current page and the cancel scan runs there.
            For Each Obj In doc.getElementsByTagName("a")
                If Obj.innerText = "買い注文" Then
                    sw = 1
                End If
                If sw = 1 And Obj.innerText = "注文約定一覧・取消・訂正" Then
                    DebugPrint("OrderAllCancel R:004-1 " & intrvl(), "Log.txt")
                    Obj.click()
                    If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
                        DebugPrint("GetPositionList R:004-2 " & intrvl(), "Log.txt")
                        OrderAllCancel = False
                        Return False
                    End If
                    Thread.Sleep(m_option_sleep)
                    doc = ObjIE_smbc.Document
                    Exit For
                End If
            Next
            DebugPrint("OrderAllCancel R:005 " & intrvl(), "Log.txt")
            ' Each pass takes every "取消" link on the page, then follows the first link containing
            ' "次の". Pages holding 2, 2 and 1 cancel links yield i = 5, and the loop ends on the
            ' page with no "次の" link.
            Do
                MeisaiCntall = 0
                For Each Obj In doc.getElementsByTagName("a")
                    If Obj.innerText = "取消" Then
                        sw = 1
                        i = i + 1
                        sURL(i) = Obj.href
                    End If
                Next

                For Each Obj In doc.getElementsByTagName("a")
                    If InStr(Obj.innerText, "次の", CompareMethod.Text) > 0 Then
                        MeisaiCntall = 1
                        Obj.click()
                        If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
                            DebugPrint("OrderAllCancel R:005-1 " & intrvl(), "Log.txt")
                            OrderAllCancel = False
                            Return False
                        End If
                        Thread.Sleep(m_option_sleep)
                        doc = ObjIE_smbc.Document
                        Exit For
                    End If
                Next

            Loop While MeisaiCntall <> 0
        End If

        DebugPrint("GetPositionList R:006 " & intrvl(), "Log.txt")
        ' The browser is sent back to top_url explicitly because the first section may have left
        ' it on a list page. Flag 4 asks IE not to read from its cache.
        If aMode = 0 Or aMode = 2 Then
            ObjIE_smbc.Navigate(top_url, 4)
            ret = IE_CompleteL(ObjIE_smbc, 確認文, 10, 10000)
            If ret = 1 Then
                DebugPrint("OrderAllCancel R:006-1 " & intrvl(), "Log.txt")
                OrderAllCancel = False
                OUT状態 = "失敗(取引画面表示でタイムアウト発生)"
                Return False
            ElseIf ret = 2 Then
                DebugPrint("OrderAllCancel R:006-2 " & intrvl(), "Log.txt")
                OrderAllCancel = False
                OUT状態 = "失敗(取引画面表示でエラー発生)"
                Return False
            End If
            Thread.Sleep(m_option_sleep)
            doc = ObjIE_smbc.Document

            DebugPrint("GetPositionList R:007 " & intrvl(), "Log.txt")
            ' This sw is a separate variable from the one in the first section, because each is
            ' scoped to its own If block.
            Dim sw As Integer
            sw = 0
            For Each Obj In doc.getElementsByTagName("a")
                If Obj.innerText = "新規買付" Then
                    sw = 1
                End If
                If sw = 1 And Obj.innerText = "注文約定一覧・取消・訂正" Then
                    DebugPrint("OrderAllCancel R:007-1 " & intrvl(), "Log.txt")
                    Obj.click()
                    If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
                        DebugPrint("GetPositionList R:007-2 " & intrvl(), "Log.txt")
                        OrderAllCancel = False
                        Return False
                    End If
                    Thread.Sleep(m_option_sleep)
                    doc = ObjIE_smbc.Document
                    Exit For
                End If
            Next

            DebugPrint("OrderAllCancel R:008 " & intrvl(), "Log.txt")
            Do
                MeisaiCntall = 0
                ' i is not reset, so in mode 0 these links are appended after the first section's
                ' links.
                For Each Obj In doc.getElementsByTagName("a")
                    If Obj.innerText = "取消" Then
                        DebugPrint("GetPositionList R:008-1 " & intrvl(), "Log.txt")
                        sw = 1
                        i = i + 1
                        sURL(i) = Obj.href
                    End If
                Next
                For Each Obj In doc.getElementsByTagName("a")
                    If InStr(Obj.innerText, "次の", CompareMethod.Text) > 0 Then
                        MeisaiCntall = 1
                        Obj.click()
                        If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
                            DebugPrint("GetPositionList R:008-2 " & intrvl(), "Log.txt")
                            OrderAllCancel = False
                            Return False
                        End If
                        Thread.Sleep(m_option_sleep)
                        doc = ObjIE_smbc.Document
                        Exit For
                    End If
                Next

            Loop While MeisaiCntall <> 0
        End If

        Dim y As Integer
        DebugPrint("OrderAllCancel R:009 " & intrvl(), "Log.txt")
        ' Cancellation starts only after both lists are fully collected, so the links are followed
        ' in page order. A page without the "注文を取り消す" button is passed over silently. Any failure
        ' stops the remaining links, but orders already cancelled stay cancelled.
        For y = 1 To i
            ObjIE_smbc.Navigate(sURL(y), 4)

            ret = IE_CompleteL(ObjIE_smbc, 確認文, 10, 10000)
            If ret = 1 Then
                DebugPrint("OrderAllCancel R:009-1 " & intrvl(), "Log.txt")
                OrderAllCancel = False
                OUT状態 = "失敗(取消画面表示でタイムアウト発生)"
                Return False
            ElseIf ret = 2 Then
                DebugPrint("OrderAllCancel R:009-2 " & intrvl(), "Log.txt")
                OrderAllCancel = False
                OUT状態 = "失敗(取消画面表示でエラー発生)"
                Return False
            End If
            Thread.Sleep(m_option_sleep)
            doc = ObjIE_smbc.Document
            For Each Obj1 In doc.getElementsByTagName("input")
                If Obj1.alt = "注文を取り消す" Then
                    Obj1.click()
                    If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
                        DebugPrint("OrderAllCancel R:009-3 " & intrvl(), "Log.txt")
                        OrderAllCancel = False
                        Return False
                    End If
                    Exit For
                End If
            Next
        Next

        DebugPrint("OrderAllCancel R:010 " & intrvl(), "Log.txt")
        Excelを手前に設定()
        DebugMsgBox("取り消し処理終了.", CType(&H40000, MsgBoxStyle), "")

        On Error GoTo 0
        Return True

' Reached from any runtime error raised while On Error GoTo Labend is active. It reports the class
' and method name with the last message, then returns False.
Labend:
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, last_message(), Err.Description, OUT状態)

        On Error GoTo 0
        DebugPrint("GetPositionList R:011 " & intrvl(), "Log.txt")

        OrderAllCancel = False
    End Function

    ''' <summary>
    ''' Returns the path of a CSV file on success and "" on any failure. aMode goes to
    ''' GetRirekiList, and aStart and aEnd bound both TradeMatching and Historylist.
    ''' </summary>
    Function GetTradeHistory(ByVal aStart As Integer, ByVal aEnd As Integer, aMode As Integer, ByRef OUT状態 As String) As String
        On Error GoTo Labend
        DebugPrint(Me.GetType.FullName, "Log.txt")

        ErrCD = 0

        DebugPrint("TradeHistory   R:D001" & intrvl(), "Log.txt")
        Dim LineCode(7) As String

        GetTradeHistory = ""


        On Error Resume Next

        Dim doc As HTMLDocument = ObjIE_smbc.Document

        ' This host check is stricter than the "smbc" check used for cancelling. Here the old
        ' browser is closed and released.
        If InStr(doc.url, "trade.smbcnikko.co.jp", CompareMethod.Text) = 0 Then
            ObjIE_smbc.Quit()
            ObjIE_smbc = Nothing
        End If
        On Error GoTo 0
        On Error GoTo Labend

        ' A login timeout (ErrCD 1) returns without a dialog. Every other login failure shows the
        ' reset message box first.
        If ObjIE_smbc Is Nothing Or IsDBNull(ObjIE_smbc) Then
            Logout()
            If Login() = False Then
                If ErrCD = 1 Then
                    OUT状態 = "失敗(IE TimeOut)"
                    Return GetTradeHistory
                End If
                Excelを手前に設定()
                DebugMsgBox("エラーが発生しました。接続リセットをお試しください", CType(&H40000, MsgBoxStyle) Or MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.Critical, "")
                OUT状態 = "失敗(ログインエラー)"
                Return GetTradeHistory
            End If
        End If

        DebugPrint("TradeHistory   R:D002 " & intrvl(), "Log.txt")
        ' GetRirekiList reports failure only through OUT状態, so the code tests that text for "失敗"
        ' rather than a return value.
        Call GetRirekiList(meisai, aMode, OUT状態)
        DebugPrint("TradeHistory   R:D0021 行×列=" & meisai.Length, "Log.txt")

        If InStr(OUT状態, "失敗", CompareMethod.Text) > 0 Then
            GetTradeHistory = ""
            Return GetTradeHistory
        End If

        DebugPrint("TradeHistory   R:D003 " & intrvl(), "Log.txt")

        Dim eMsg As String = ""
        Dim eFunc As String = ""
        DebugPrint("GetTradeHistory R:004 " & intrvl(), "Log.txt")
        ' PreMatching and TradeMatching report errors through eMsg. Labmsg logs the stage name in
        ' place of this method's name.
        Call PreMatching(meisai, eMsg)
        If eMsg <> "" Then
            eFunc = "PreMatching"
            GoTo Labmsg
        End If

        DebugPrint("GetTradeHistory R:005 " & intrvl(), "Log.txt")
        Call TradeMatching(meisai, OutTbl, aStart, aEnd, eMsg)
        If eMsg <> "" Then
            eFunc = "TradeMatching"
            GoTo Labmsg
        End If

        DebugPrint("GetTradeHistory R:006 " & intrvl(), "Log.txt")
        ' The return variable briefly holds the CSV text. After the file is written it is replaced
        ' by the file path.
        GetTradeHistory = Historylist(OutTbl, aStart, aEnd)

        DebugPrint("GetTradeHistory R:007 " & intrvl(), "Log.txt")
        ' GetTempFileName creates an empty .tmp file, and the CSV is written to the same name with
        ' .csv in its place, so C:\Temp\tmpA1B2.tmp becomes C:\Temp\tmpA1B2.csv and the .tmp file
        ' is then deleted.
        Dim tmpPath As String = System.IO.Path.GetTempFileName
        Dim outputPath As String = tmpPath.Replace(".tmp", ".csv")
        System.IO.File.Delete(tmpPath)
        ' StreamWriter(path) writes UTF-8 and replaces any file already at that path.
        Dim sw As New System.IO.StreamWriter(outputPath)
        sw.Write(GetTradeHistory)
        sw.Close()

        GetTradeHistory = outputPath

        On Error GoTo 0

        Exit Function

Labend:
        ' Clears the result and releases the writer if it was opened, so the caller gets "" and no
        ' file handle stays open.
        GetTradeHistory = ""
        If sw IsNot Nothing Then sw.Dispose()
        Call PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, last_message(), Err.Description, OUT状態)

        On Error GoTo 0
        Exit Function

' Reached only through GoTo from a matching stage. The result is cleared, so the caller sees "" as
' for any other failure.
Labmsg:
        GetTradeHistory = ""
        Call PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, eFunc, last_message(), eMsg, OUT状態)

        On Error GoTo 0
    End Function


End Class
