' Drives a browser session on the brokerage site through an MSHTML document, to cancel open orders
' and to export trade history. Both public functions first check that the held browser object
' still shows the site. If it does not, they log out and log in again, and timeout_flag, read
' after a failed Login, decides whether OUT状態 reports a login error or a timeout. OrderAllCancel
' scrapes cancel links from the order history page and submits each one with the PIN.
' GetTradeHistory calls GetRirekiList to fill the shared meisai table, runs PreMatching and
' TradeMatching into OutTbl, and writes the Historylist text to a temporary CSV whose path it
' returns.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class ClassGMO
    Inherits ClassBase

    ''' <summary>
    ''' aMode picks which orders to cancel: 0 takes every order, 1 only those whose trade type
    ''' equals 現物, and 2 only those whose trade type contains 信用. The result is False after a login
    ''' failure, a page-load timeout or a runtime error, and OUT状態 carries the status text.
    ''' </summary>
    Public Function OrderAllCancel(ByVal aMode As Integer, ByRef OUT状態 As String) As Boolean
        On Error GoTo Err
        DebugPrint(Me.GetType().FullName(), "Log.txt")
        OUT状態 = ""
        timeout_flag = 0

        DebugPrint("OrderAllCancel   R:D000", "Log.txt")
        OrderAllCancel = True

        ' If reading the document fails, for example because there is no browser object, the error
        ' is skipped, so only a readable URL lacking the site text clears ObjIE_GMO and forces the
        ' login below.
        On Error Resume Next
        Dim ObjDoc As MSHTML.HTMLDocument
        ObjDoc = ObjIE_GMO.Document
        If InStr(LCase(ObjDoc.url), "sec.com") = 0 Then
            ObjIE_GMO = Nothing
        End If
        On Error GoTo 0

        On Error Resume Next
        If IsNothing(ObjIE_GMO) Then
            Logout()
            If Login() = False Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbCritical + vbOKOnly + CType(&H40000, MsgBoxStyle), "")
                    OrderAllCancel = False
                    OUT状態 = "ログインエラー"
                    Exit Function
                End If
                OrderAllCancel = False
                OUT状態 = "失敗(IE TimeOut)"
                Exit Function
            End If
        End If
        On Error GoTo Err

        ObjDoc = ObjIE_GMO.Document
        ' The session segment is cut from the current URL with cutoff and then inserted as a path
        ' segment in the history URL built further down.
        session_GMO = cutoff(ObjDoc.url, "https://kabu.click-sec.com/", "/", 1, 0, 0)
        DebugPrint("OrderAllCancel   R:D001", "Log.txt")

        Threading.Thread.Sleep(m_option_sleep)

        On Error Resume Next
        If IsNothing(ObjIE_GMO.Document) Then
            Excelを手前に設定()
            DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbCritical + vbOKOnly + CType(&H40000, MsgBoxStyle), "")
            Exit Function
        End If
        On Error GoTo Err

        ObjDoc = ObjIE_GMO.Document

        DebugPrint("OrderAllCancel   R:D002", "Log.txt")
        ' Navigate flag 4 is navNoReadFromCache, so the history page is fetched fresh rather than
        ' served from the cache.
        ObjIE_GMO.Navigate("https://kabu.click-sec.com/" & session_GMO & "/kabu/findOrderHistories.do", 4)
        ' A result of 1 from IE_CompleteM is treated as a failed load and ends with False.
        If 1 = IE_CompleteM(ObjIE_GMO, "", 10, 10) Then
            OrderAllCancel = False
            Exit Function
        End If
        Threading.Thread.Sleep(m_option_sleep)

        Dim strHTML As String
        ObjDoc = ObjIE_GMO.Document
        strHTML = ObjDoc.body.innerHTML
        Dim sTmp As String
        sTmp = LCase(strHTML)

        DebugPrint("OrderAllCancel   R:D003", "Log.txt")

        If InStr(sTmp, "メンテナンス時間中のため") <> 0 Then
            Excelを手前に設定()
            DebugMsgBox("メンテナンス時間中です。", vbCritical + vbOKOnly + CType(&H40000, MsgBoxStyle), "")
            Exit Function
        End If

        Dim pos As Integer

        ' These checks only confirm that the history heading is followed by a quoted link; the
        ' positions are reset before the scan.
        pos = InStr(sTmp, "注文履歴")
        If pos = 0 Then
            Excelを手前に設定()
            DebugMsgBox("注文履歴ページが開けません｡", vbOKOnly, "")
            Exit Function
        End If
        pos = InStr(pos, sTmp, "<li><a href=""")
        If pos = 0 Then
            Excelを手前に設定()
            DebugMsgBox("注文履歴ページが開けません｡", vbOKOnly, "")
            Exit Function
        End If
        pos = pos + Len("<li><a href=""")
        Dim pos2 As Integer
        pos2 = InStr(pos, sTmp, """")
        If pos2 = 0 Then
            Excelを手前に設定()
            DebugMsgBox("注文履歴ページが開けません｡", vbOKOnly, "")
            Exit Function
        End If

        DebugPrint("OrderAllCancel   R:D004", "Log.txt")
        On Error GoTo Err
        DebugPrint("OrderAllCancel   R:D004-1", "Log.txt")
        Dim Select11 As MSHTML.HTMLSelectElement

        ' Setting the filter controls and clicking search reloads the page, which is why the
        ' document is read again after the wait.
        Select11 = ObjDoc.getElementById("displayStatus")
        Select11.value = "1"

        Select11 = ObjDoc.getElementById("displayNumber")
        Select11.value = "-1"

        Dim Input11 As MSHTML.HTMLButtonElement
        Input11 = ObjDoc.getElementById("searchButton")
        Input11.click()
        If 1 = IE_CompleteM(ObjIE_GMO, "", 10, 10) Then
            OrderAllCancel = False
            Exit Function
        End If
        Threading.Thread.Sleep(m_option_sleep)

        DebugPrint("OrderAllCancel   R:D004-2", "Log.txt")

        ObjDoc = ObjIE_GMO.Document
        strHTML = ObjDoc.body.innerHTML
        sTmp = LCase(strHTML)

        pos = 1
        pos2 = 1
        ' aID holds indices 0 to 1024; a 1026th matching order would raise an index error and jump
        ' to Err.
        Dim aID(1024) As String
        Dim aCount As Integer = 0
        Dim sTmp2 As String

        DebugPrint("OrderAllCancel   R:D005", "Log.txt")
        Do While (True)
            ' sTmp is lowercase but the pattern is mixed case. This still matches because Option
            ' Compare Text makes InStr case-insensitive.
            pos = InStr(pos2, sTmp, "orderCancel")
            If pos = 0 Then
                Exit Do
            End If
            pos = InStr(pos, sTmp, "href=""")

            If pos = 0 Then
                Exit Do
            End If
            pos = pos + Len("href=""")

            pos2 = InStr(pos, sTmp, """")
            If pos2 = 0 Then
                Exit Do
            End If
            ' Offsets found in the lowercase copy are applied to strHTML because LCase keeps every
            ' character in place, so the cancel link keeps its original letter case.
            sTmp2 = Mid(strHTML, pos, pos2 - pos)
            sTmp2 = Trim(sTmp2)
            sTmp2 = Replace(sTmp2, vbLf, "")

            ' The trade type is the text between the next torihikiKbn element's '>' and the
            ' following '<'. pos2 ends there, so the next pass searches after this row.
            pos = InStr(pos, sTmp, "id=""torihikiKbn")
            pos = InStr(pos, sTmp, ">") + 1

            pos2 = InStr(pos, sTmp, "<")
            Dim 取引区分 As String
            取引区分 = Mid(strHTML, pos, pos2 - pos)
            取引区分 = trimx(取引区分, 0)

            ' And binds tighter than Or. With aMode 1, a type of 信用買 fails the 現物 test and is
            ' skipped; with aMode 2 the same text passes because InStr finds 信用; aMode 0 accepts
            ' every row.
            If aMode = 0 Or aMode = 1 And 取引区分 = "現物" Or aMode = 2 And InStr(取引区分, "信用") > 0 Then
                aID(aCount) = sTmp2
                aCount = aCount + 1
            End If
        Loop


        DebugPrint("OrderAllCancel   R:D006", "Log.txt")
        ' In test mode the links are collected but nothing is submitted.
        If m_option_Testmode = True Then
            Excelを手前に設定()
            DebugMsgBox("テスト中のため取り消し処理しません", vbOKOnly, "")
            Exit Function
        End If

        For j As Integer = 0 To aCount - 1

            ObjIE_GMO.Navigate(aID(j), 4)
            If 1 = IE_CompleteM(ObjIE_GMO, "", 10, 10) Then
                OrderAllCancel = False
                Exit Function
            End If
            Threading.Thread.Sleep(m_option_sleep)

            On Error Resume Next

            Dim i As Integer
            ' The confirmation page is polled up to five times for the PIN field. If the field
            ' never appears, setting its value fails and control goes to Err, leaving the
            ' remaining links unprocessed.
            For i = 1 To 5
                ObjDoc = ObjIE_GMO.Document
                If Not (IsNothing(ObjDoc.getElementById("pinCode"))) Then Exit For
                Threading.Thread.Sleep(m_option_sleep)
            Next


            On Error GoTo Err

            Dim Input12 As MSHTML.HTMLInputElement
            Input12 = ObjDoc.getElementById("pinCode")
            Input12.value = m_pin
            ObjDoc.getElementById("orderButton").click()

            ' The submit is given a much larger wait limit than the page loads.
            If 1 = IE_CompleteM(ObjIE_GMO, "", 500, 10) Then
                OrderAllCancel = False
                Exit Function
            End If
            Threading.Thread.Sleep(m_option_sleep)
            ObjDoc = ObjIE_GMO.Document

            Dim pos_pin As Integer
            ' A wrong PIN stops the whole loop, so no further submissions add to the site's
            ' failed-entry count.
            pos_pin = InStr(ObjDoc.body.innerHTML, "取引暗証番号が正しくありません")
            If pos_pin <> 0 Then
                Excelを手前に設定()
                DebugMsgBox("取引暗証番号が正しくありません。処理を中断します。不正入力が規定回数を超えるとロックされてしまいますのでご注意下さい。", vbCritical + vbOKOnly + CType(&H40000, MsgBoxStyle), "")
                Exit Function
            End If
            pos_pin = InStr(ObjDoc.body.innerHTML, "受付時間外")
            If pos_pin <> 0 Then
                Excelを手前に設定()
                DebugMsgBox("受付時間外です。", vbCritical + vbOKOnly + CType(&H40000, MsgBoxStyle), "")
                Exit Function
            End If

        Next

        DebugPrint("OrderAllCancel   R:D007", "Log.txt")
        Excelを手前に設定()
        ' A zero count means either that no cancel links matched aMode or that the page had none.
        If aCount = 0 Then
            DebugMsgBox("取消し可能な注文データが見つかりませんでした。", vbCritical + vbOKOnly + CType(&H40000, MsgBoxStyle), "")
        Else
            DebugMsgBox("取り消し処理終了", CType(&H40000, MsgBoxStyle), "")
        End If
        On Error GoTo 0
        Exit Function

Err:
        ' PutErrorMessage receives OUT状態 by reference so it can set the status text.
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message, Err.Description, OUT状態)
        OrderAllCancel = False
        On Error GoTo 0

    End Function

    ''' <summary>
    ''' Returns the path of a CSV file, or an empty string on failure. aStart and aEnd are passed
    ''' unchanged to TradeMatching and Historylist.
    ''' </summary>
    Public Function GetTradeHistory(ByVal aStart As Integer, ByVal aEnd As Integer, ByVal aMode As Integer, ByRef OUT状態 As String) As String
        On Error GoTo Err
        DebugPrint(Me.GetType().FullName(), "Log.txt")
        timeout_flag = 0
        DebugPrint("GetTradeHistory R:001", "Log.txt")
        GetTradeHistory = ""
        On Error Resume Next
        Dim ObjDoc As MSHTML.HTMLDocument
        ObjDoc = ObjIE_GMO.Document
        ' Option Compare Text makes this InStr case-insensitive.
        If InStr(ObjDoc.url, "kabu") = 0 Then
            ObjIE_GMO = Nothing
        End If
        On Error GoTo Err
        If ObjIE_GMO Is Nothing Or IsDBNull(ObjIE_GMO) Then
            Logout()
            If Login() = False Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()

                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbCritical + vbOKOnly + CType(&H40000, MsgBoxStyle), "")
                    OUT状態 = "ログインエラー"
                    Exit Function
                End If
                OUT状態 = "失敗(IE TimeOut)"
                Exit Function
            End If
        End If

        DebugPrint("GetTradeHistory R:002", "Log.txt")
        ' meisai is a class field. It is filled here and then read by both matching steps, so this
        ' call must come first. Any status containing 失敗 stops the export.
        GetRirekiList(meisai, aMode, OUT状態)
        If InStr(OUT状態, "失敗") > 0 Then
            Exit Function
        End If
        DebugPrint("GetTradeHistory R:003", "Log.txt")

        Dim errstr1 As String = ""
        Dim sErrType As String = ""
        DebugPrint("GetTradeHistory R:004", "Log.txt")
        ' PreMatching and TradeMatching report problems by leaving text in errstr1. Err2 logs that
        ' text together with the stage name.
        PreMatching(meisai, errstr1)
        If errstr1 <> "" Then
            sErrType = "PreMatching"
            GoTo Err2
        End If

        DebugPrint("GetTradeHistory R:005", "Log.txt")
        TradeMatching(meisai, OutTbl, aStart, aEnd, errstr1)
        If errstr1 <> "" Then
            sErrType = "TradeMatching"
            GoTo Err2
        End If

        DebugPrint("GetTradeHistory R:006", "Log.txt")
        ' Historylist returns the CSV text; the function's return value is replaced with the file
        ' path below.
        GetTradeHistory = Historylist(OutTbl, aStart, aEnd)
        DebugPrint("GetTradeHistory R:007", "Log.txt")
        Dim aTempFileName As String
        Dim sw As System.IO.StreamWriter
        ' GetTempFileName creates an empty .tmp file to reserve a unique name. That file is
        ' deleted and the name is reused with a .csv extension.
        aTempFileName = System.IO.Path.GetTempFileName()
        System.IO.File.Delete(aTempFileName)
        aTempFileName = aTempFileName.Replace(".tmp", ".csv")
        sw = New System.IO.StreamWriter(aTempFileName)
        sw.Write(GetTradeHistory)
        sw.Close()
        GetTradeHistory = aTempFileName
        DebugPrint("GetTradeHistory R:008", "Log.txt")

        Exit Function
Err:
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message, Err.Description, OUT状態)
        On Error GoTo 0
        Exit Function

' Err2 clears the result so callers get an empty path, and it logs the failing stage name with the
' text the stage left in errstr1.
Err2:
        GetTradeHistory = ""
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, sErrType, last_message, errstr1, OUT状態)
        On Error GoTo 0
        Exit Function

    End Function

    ''' <summary>
    ''' Opens the execution history, sets the start date three months back, searches, then lets
    ''' GetmeisaiList fill meisai and report the row count used by meisaisort. Timeouts set OUT状態 to
    ''' a 失敗 status, which GetTradeHistory checks.
    ''' </summary>
    Public Sub GetRirekiList(ByRef meisai(,) As String, ByVal aMode As Integer, ByRef OUT状態 As String)
        On Error GoTo Err
        DebugPrint(Me.GetType().FullName(), "Log.txt")
        DebugPrint("GetRirekiList   R:D001", "Log.txt")

        timeout_flag = 0
        Dim ObjDoc As MSHTML.HTMLDocument
        ObjDoc = ObjIE_GMO.Document

        Dim Link As MSHTML.HTMLAnchorElement

        Threading.Thread.Sleep(m_option_sleep)

        Dim ElementCollection As MSHTML.IHTMLElementCollection
        ElementCollection = ObjDoc.getElementsByTagName("a")

        ' Only the first anchor whose text equals 約定履歴 is clicked. If none matches, nothing is
        ' clicked and the wait below runs on the current page.
        For Each Link In ElementCollection
            If Link.innerText = "約定履歴" Then
                Link.click()
                DebugPrint("GetRirekiList   R:D002", "Log.txt")
                Exit For
            End If
        Next

        DebugPrint("GetRirekiList   R:D003", "Log.txt")
        If 1 = IE_CompleteM(ObjIE_GMO, "", 10, 10) Then
            OUT状態 = "失敗(IE TimeOut)"
            DebugPrint("GetRirekiList   R:D004", "Log.txt")
            Exit Sub
        End If
        Threading.Thread.Sleep(m_option_sleep)

        Dim sDate As String
        ' DateAdd moves back by calendar months and clamps the day to the target month's length,
        ' so the 31st three months after a 30-day month becomes the 30th. The result is formatted
        ' as yyyyMMdd.
        sDate = DateAdd("m", -3, Now).ToString("yyyyMMdd")


        Dim Input11 As MSHTML.HTMLInputElement
        DebugPrint("GetRirekiList   R:D005", "Log.txt")
        ObjDoc = ObjIE_GMO.Document
        ' document.all finds the control by either id or name.
        Input11 = ObjDoc.all.item("displaySpanFrom")
        DebugPrint("GetRirekiList   R:D006", "Log.txt")

        Input11.value = sDate


        Dim Input12 As MSHTML.HTMLButtonElement
        Input12 = ObjDoc.getElementById("searchButton")
        DebugPrint("GetRirekiList   R:D007", "Log.txt")
        Input12.click()
        If 1 = IE_CompleteM(ObjIE_GMO, "", 10, 10) Then
            OUT状態 = "失敗(IE TimeOut)"
            Exit Sub
        End If
        Threading.Thread.Sleep(m_option_sleep)

        DebugPrint("GetRirekiList   R:D008", "Log.txt")
        Dim aKaisu As Integer
        ' aKaisu is filled by GetmeisaiList and tells meisaisort how many rows to sort.
        GetmeisaiList(meisai, aMode, aKaisu, OUT状態)
        If InStr(OUT状態, "失敗") > 0 Then
            Exit Sub
        End If
        meisaisort(meisai, aKaisu)
        On Error GoTo 0
        Exit Sub
Err:
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message, Err.Description, OUT状態)
        On Error GoTo 0

    End Sub

End Class
