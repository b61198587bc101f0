' Automates an IPO purchase application on a brokerage web site by driving the Internet Explorer
' instance held in the shared field ObjIE_matsuiPC, clicking links, setting form inputs and
' navigating between pages. OrderYuusenIPOPO logs in again when no browser object is present, then
' opens the frame page cached in urlf and follows the stock-trading link. It then opens the IPO
' order list, clicks the apply link for the requested code, fills in the account type and share
' count, and submits. Finally it searches the open shell windows for the site's window before
' opening an account registration page. Each page step waits with IE_CompleteM and then sleeps
' m_option_sleep, and the session part taken from the current URL with cutoff is appended to each
' hand-built page address. Order2ndIPOPO returns a fixed string in both its result and aErr
' without touching the browser.
Option Compare Text
Option Strict Off
Option Explicit On

Imports mshtml
Imports SHDocVw
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Web

Partial Public Class ClassMatsuiPC
    Inherits ClassBase

    'Transfer internal flag  2015/12/05


    '======================================================================================
    '--------------------------------------------------------------------------------------

    Public Function OrderYuusenIPOPO(a区分 As String, aCode As String, a預り区分 As String, a株数 As String, ByRef aErr As String) As String
        Dim fDoc As MSHTML.HTMLDocument
        Dim mainPage As MSHTML.HTMLAnchorElement
        Dim myTable As MSHTML.HTMLTable
        Dim myTr As MSHTML.HTMLTableRow
        Dim myTd As MSHTML.HTMLTableCell
        Dim myInput As MSHTML.HTMLInputElement
        Dim myObject As Object
        Dim retcode As Integer
        Dim applyFlag As Boolean

        Dim wopen As SHDocVw.InternetExplorer
        Dim fDoc2 As SHDocVw.InternetExplorer
        Dim fDoc3 As MSHTML.HTMLDocument
        Dim w As Object
        Dim i As Object

        Dim flag As Integer

        Dim obj As Object

        retcode = 0

        ' Early exits leave the result as an empty string with the reason in aErr. A run that
        ' reaches the end returns retcode as text: "0" after the registration link step, "-1" when
        ' no apply link matched, and "-2" for the idle-cancel page or a trapped error. aErr is not
        ' cleared here, so on success it still holds whatever the caller passed in.
        OrderYuusenIPOPO = ""

        ' Under Option Compare Text this comparison ignores case, so "ipo" also passes; any other
        ' category fails before the browser is touched.
        If a区分 <> "IPO" Then
            aErr = "区分コードエラー"
            Exit Function
        End If

        DebugPrint("OrderYuusenIPOPO R:000", "Log.txt")

        CheckObjIE(ObjIE_matsuiPC) 'ADD 2018

        ' Except inside the window scan below, runtime errors jump to Err1, which logs them and
        ' returns "-2".
        On Error GoTo Err1

        DebugPrint("OrderIPOPO R:001", "Log.txt")

        ' When there is no browser object the session is rebuilt by Logout then Login. If Login
        ' fails, timeout_flag separates a login error, shown in a message box, from a browser
        ' timeout, and both return an empty string.
        If ObjIE_matsuiPC Is Nothing Or IsDBNull(ObjIE_matsuiPC) Then
            Logout()
            If Login() = False Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbCritical Or &H40000, "")
                    OrderYuusenIPOPO = "" : aErr = "失敗(ログインエラー)" : Exit Function
                Else
                    OrderYuusenIPOPO = "" : aErr = "失敗(IE TimeOut)" : Exit Function
                End If
            End If
        End If

        DebugPrint("OrderIPOPO R:002", "Log.txt")

        fDoc = ObjIE_matsuiPC.Document
        ' urlf is read from the first frame's src only while it is empty, so later calls reuse the
        ' cached address and the frame must exist on the first run.
        If urlf = "" Then urlf = fDoc.getElementsByTagName("frame").item(0).src

        DebugPrint("OrderIPOPO R:001", "Log.txt")

        ObjIE_matsuiPC.Navigate(urlf) 'ADD 2018

        ' A nonzero result from IE_CompleteM is reported as a browser timeout; the pause after it
        ' is m_option_sleep milliseconds.
        If IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000) <> 0 Then
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        Thread.Sleep(m_option_sleep)

        DebugPrint("OrderIPOPO R:002", "Log.txt")

        fDoc = ObjIE_matsuiPC.Document

        ' Clicks the first anchor whose text contains 株式取引, compared without case; if none
        ' matches, nothing is clicked and the wait below still runs on the current page.
        For Each mainPage In fDoc.getElementsByTagName("A")
            If InStr(mainPage.innerText, "株式取引", vbTextCompare) > 0 Then
                Call mainPage.click()
                Exit For
            End If
        Next


        '株式取引ボタン、押した事に

        'IE_CompleteM -- Again
        If IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000) <> 0 Then
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        Thread.Sleep(m_option_sleep)

        DebugPrint("OrderIPOPO R:003", "Log.txt")

        fDoc = ObjIE_matsuiPC.Document
        ' The session part is cut from the URL of the page now loaded, so this must follow the
        ' wait above; it is appended to the order-list address to open the IPO list directly.
        session_ID = cutoff(fDoc.url, ".jsp", "", 1, 0, 0)
        ipo_url = "https://www.deal.matsui.co.jp/servlet/ITS/stock/IpoOrderList" & session_ID

        ObjIE_matsuiPC.Navigate(ipo_url) 'ADD 2018

        ' The wait result is not checked here, so a slow load goes on to the checks below with
        ' whatever page is present.
        IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000)
        Thread.Sleep(m_option_sleep)

        fDoc = ObjIE_matsuiPC.Document

        ' If the page says the connection was cancelled after inactivity, retcode becomes -2 and a
        ' message is shown. The order steps are skipped, and the function falls through to return
        ' "-2" with aErr unchanged.
        myObject = InStr(fDoc.body.outerHTML, "接続がキャンセルされました。", vbTextCompare)
        If myObject <> 0 Then
            retcode = -2
            Excelを手前に設定()
            DebugMsgBox("しばらく操作が行われていなかったので、接続がキャンセルされました。接続リセットをお試しください。", vbCritical Or &H40000, "")
        Else
            myTable = Nothing
            ' Picks the first table whose trimmed text begins with 申込; the rows below are searched
            ' in that table.
            For Each myTable In fDoc.getElementsByTagName("TABLE")
                If Left(Trim(myTable.innerText), 2) = "申込" Then
                    Exit For
                End If
            Next
            applyFlag = False
            For Each myTr In myTable.getElementsByTagName("TR")
                ' Skips the header row beginning 申込数. In any other row the first cell must read
                ' exactly 申込する and the fourth cell must contain aCode as a substring before the
                ' first cell's link is clicked. Only the first matching row is used.
                If Left(Trim(myTr.innerText), 3) <> "申込数" Then
                    myTd = myTr.getElementsByTagName("TD")(0)

                    If myTd.innerText = "申込する" Then
                        myTd = myTr.getElementsByTagName("TD")(3)
                        If InStr(myTd.innerText, aCode) Then
                            myTd = myTr.getElementsByTagName("TD")(0)
                            myTd.getElementsByTagName("a")(0).click()
                            Call IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000)
                            Thread.Sleep(m_option_sleep)
                            applyFlag = True
                            Exit For
                        End If
                    End If
                End If
            Next

            ' The steps below fill the application form opened by the clicked link, using the
            ' document read once at the start of this block.
            If applyFlag Then
                fDoc = ObjIE_matsuiPC.Document

                ' Any account value containing 特定 picks spAccKbn_1, and every other value,
                ' including an empty string, picks spAccKbn_2; for example "特定口座" gives spAccKbn_1
                ' and "一般" gives spAccKbn_2.
                If InStr(a預り区分, "特定") Then
                    myInput = fDoc.getElementById("spAccKbn_1")
                Else
                    myInput = fDoc.getElementById("spAccKbn_2")
                End If
                Call myInput.click()
                Call IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000)
                Thread.Sleep(m_option_sleep)

                ' The share count is written as given to the first input named applyNominal; no
                ' range or number check is made here.
                For Each myInput In fDoc.getElementsByTagName("input")
                    If myInput.name = "applyNominal" Then
                        myInput.value = a株数
                        Call IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000)
                        Thread.Sleep(m_option_sleep)
                        Exit For
                    End If
                Next

                ' Clicking the first input named normaltyumon submits the form; the page that
                ' follows is not checked for an error message.
                For Each myInput In fDoc.getElementsByTagName("input")
                    If myInput.name = "normaltyumon" Then
                        myInput.click()
                        Call IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000)
                        Thread.Sleep(m_option_sleep)
                        Exit For
                    End If
                Next

                w = Nothing
                ' A new Internet Explorer instance is created and closed at once before the shell
                ' window list is read.
                wopen = New SHDocVw.InternetExplorer        '新しい空のwebブラウザー（ie）を用意する
                wopen.Quit()
                wopen = Nothing
                obj = CreateObject("Shell.Application")

                '------------------------------------------------------
                'タスクのタブ切り替え
                flag = 0
                flag = 0

                fDoc2 = Nothing
                ' Walks the shell windows from last to first, reading Windows.Item with a
                ' zero-based index (i - 1). It stops at the first HTML window whose title equals
                ' the expected site title and that has frames, keeps its second frame in fDoc3 and
                ' sets flag to 1. Windows with an empty title are skipped.
                For i = obj.Windows.Count To 1 Step -1
                    w = obj.Windows.Item(i - 1)
                    ' On Error Resume Next stays in force until the scan ends, so errors
                    ' inside the scan do not reach Err1.
                    On Error Resume Next
                    If TypeName(w.document) = "HTMLDocumentClass" Then
                        fDoc2 = w
                        If fDoc2.Document.title = "" Then GoTo NexTab
                        If fDoc2.Document.title = "松井証券" Then
                            If fDoc2.Document.getElementsByTagName("frame") Is Nothing Then GoTo NexTab
                            fDoc3 = fDoc2.Document.getElementsByTagName("frame").item(1)
                            flag = 1
                            DebugPrint("OrderIPOPO R:00111", "Log.txt")
                            Exit For
                        End If
                    End If
NexTab:
                Next i
                ' Restores the Err1 handler once the scan is over.
                On Error GoTo Err1

                DebugPrint("OrderIPOPO R:012", "Log.txt")

                ' No such window is treated as a blocked pop-up. A warning is shown unless
                ' g_option_ダイアログ非表示 is set, and the function returns an empty string with aErr
                ' set.
                If flag = 0 Then
                    If Not g_option_ダイアログ非表示 Then
                        MsgBox("ポップアップがブロックされている可能性があります。" & vbCr &
                           "ポップアップがブロックされている場合は" & vbCr &
                           "このサイトのポップアップブロックを外してから再試行してください。", vbCritical Or vbMsgBoxSetForeground Or &H40000)
                    End If
                    aErr = "ポップアップブロック"
                    Exit Function
                Else
                    ' The session part is cut again from fDoc's URL and appended to the account
                    ' list page address.
                    session_ID = cutoff(fDoc.url, ".jsp", "", 1, 0, 0)
                    ipo_url = "https://www.deal.matsui.co.jp/QC/buyChk/FormNoAccListView.jsp" & session_ID

                    ObjIE_matsuiPC.Navigate(ipo_url) 'ADD 2018

                    IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000)
                    Thread.Sleep(m_option_sleep)
                    fDoc = ObjIE_matsuiPC.Document

                    ' Clicks the first anchor whose href calls wopen for the registration page;
                    ' fDoc3 is then set to the browser's current document.
                    For Each mainPage In fDoc.getElementsByTagName("A")
                        If InStr(mainPage.href,
                                    "JavaScript:wopen('/QC/buyChk/AccLogRegBY.jsp;") > 0 Then
                            Call mainPage.click()
                            fDoc3 = ObjIE_matsuiPC.Document
                            Exit For
                        End If
                    Next

                End If
            Else
                ' With no matching apply link, aErr explains the failure and retcode -1 is
                ' returned as "-1".
                aErr = "失敗(申込リンク無し)"
                retcode = -1
            End If
        End If


        DebugPrint("OrderEntry R:029", "Log.txt")

        On Error GoTo 0

        Thread.Sleep(m_option_sleep)

        ' The Integer retcode becomes the String result through implicit conversion, which Option
        ' Strict Off allows; for example 0 becomes "0".
        OrderYuusenIPOPO = retcode

        On Error GoTo 0

        Exit Function

Err1:
        ' Logs the class and method names, last_message() and the error description through
        ' PutErrorMessage, passing aErr along, and then returns "-2".
        PutErrorMessage(System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodInfo.GetCurrentMethod().Name, last_message(), Err.Description, aErr)
        On Error GoTo 0
        retcode = -2

        OrderYuusenIPOPO = retcode

    End Function

    Public Function Order2ndIPOPO(a区分 As String, aCode As String, a株数 As Integer, a預り区分 As String, ByRef aErr As String) As String
        Dim fDoc As MSHTML.HTMLDocument
        Dim myAnchor As MSHTML.HTMLAnchorElement
        Dim myInput As MSHTML.HTMLInputElement
        Dim myTable As MSHTML.HTMLTable
        Dim myTr As MSHTML.HTMLTableRow
        Dim myTd As MSHTML.HTMLTableCell
        Dim flag As Integer
        Dim flag1 As Integer
        Dim flag2 As Integer
        Dim flag3 As Integer

        ' Both the result and aErr are set to 開発中 and the function exits at once, so callers
        ' always receive that string and no argument is checked.
        Order2ndIPOPO = "開発中"
        aErr = "開発中"
        Exit Function

        On Error GoTo Err1

        '2015/12/05 initialize of flag
        timeout_flag = 0

        Order2ndIPOPO = ""
        aErr = ""

        If a区分 <> "IPO" Then
            aErr = "区分コードエラー"
            Exit Function
        End If

        DebugPrint("Order2ndIPOPO R:000", "Log.txt")

        On Error Resume Next
        fDoc = ObjIE_matsuiPC.Document
        If InStr(LCase(fDoc.url), "matsui") = 0 Then
            ObjIE_matsuiPC = Nothing
            DebugPrint("Order2ndIPOPO R:000-1", "Log.txt")

        End If
        On Error GoTo 0

        On Error GoTo Err1
        If ObjIE_matsuiPC Is Nothing Or IsDBNull(ObjIE_matsuiPC) Then
            Logout()
            If Login() = False Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbCritical Or &H40000, "")
                    Order2ndIPOPO = "" : aErr = "失敗(ログインエラー)" : Exit Function
                Else
                    Order2ndIPOPO = "" : aErr = "失敗(IE TimeOut)" : Exit Function
                End If
            End If
        End If

        fDoc = ObjIE_matsuiPC.Document
        If urlf = "" Then urlf = fDoc.getElementsByTagName("frame").item(0).src
        DebugPrint("Order2ndIPOPO R:001", "Log.txt")

        ObjIE_matsuiPC.Visible = False

        ObjIE_matsuiPC.Navigate(urlf) 'ADD 2018

        If IE_CompleteM(ObjIE_matsuiPC, 確認文2, 10, 10000) <> 0 Then
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        Thread.Sleep(m_option_sleep)

        DebugPrint("Order2ndIPOPO R:002", "Log.txt")

        fDoc = ObjIE_matsuiPC.Document
        For Each myAnchor In fDoc.getElementsByTagName("A")
            If InStr(myAnchor.innerText, "株式取引", vbTextCompare) > 0 Then
                Call myAnchor.click()
                Exit For
            End If
        Next

        If IE_CompleteM(ObjIE_matsuiPC, 確認文2, 10, 10000) <> 0 Then
            Exit Function
        End If

        Thread.Sleep(m_option_sleep)
        DebugPrint("Order2ndIPOPO R:003", "Log.txt")

        session_ID = cutoff(fDoc.url, ".jsp", "", 1, 0, 0)
        ipo_url = "https://www.deal.matsui.co.jp/servlet/ITS/stock/IpoOrderList" & session_ID

        ObjIE_matsuiPC.Navigate(ipo_url) 'ADD 2018

        IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000)
        Thread.Sleep(m_option_sleep)

        ObjIE_matsuiPC.Visible = True
        '  申込＿IPO銘柄一覧取得ボタンを押しました。
        myTable = Nothing
        For Each myTd In fDoc.getElementsByTagName("td")

            If Replace(myTd.innerText, vbCrLf, "") = "申込" Then
                myTable = myTd.parentElement.parentElement.parentElement

                Exit For
            End If
        Next

        DebugPrint("Order2ndIPOPO R:004", "Log.txt")

        If InStr(myTable.innerText, "購入申し込み可能な銘柄はありません") > 0 Then

            aErr = "失敗(購入申込可能銘柄無し)"
            Exit Function

        Else
            flag1 = 0
            flag2 = 0
            flag3 = 0
            flag = 0
            DebugPrint("Order2ndIPOPO   R:D005", "Log.txt")

            myTr = Nothing
            For Each myTr In myTable.getElementsByTagName("tr")
                flag += 1
                If flag > 2 Then
                    flag1 = 1
                    myTd = myTr.getElementsByTagName("td").item(3)
                    If InStr(myTd.innerText, "]" & aCode) > 0 Then
                        flag2 = 1
                        myTd = myTr.getElementsByTagName("td").item(2)
                        If Left(Replace(myTr.innerText, vbCrLf, ""), 4) = "申込する" Then
                            flag3 = 1
                            myAnchor = myTr.getElementsByTagName("a").item(0)
                            myAnchor.click()
                            IE_Complete(ObjIE_matsuiPC, 0, 0)
                            Exit For
                        End If
                    End If
                End If
            Next

            DebugPrint("Order2ndIPOPO R:006", "Log.txt")

            ' 購入申込可能 申込するボタンが有るか？（２行目以降）
            ' 　　...無い　【失敗（購入申込受付中のＩＰＯ銘柄無し）】へ
            ' 有れば　該当するコードのところに申込するボタンが有るか？
            ' 　　...無い　【失敗（指定銘柄の購入申込を受け付けてない）】へ
            ' 指定銘柄に対し申込するボタンが有れば　申込する

            If flag1 = 0 Then
                aErr = "失敗(購入申込受付中のＩＰＯ銘柄無し)"
                Exit Function
            ElseIf flag2 = 0 Then
                aErr = "失敗(購入申込受付外)"
                Exit Function
            ElseIf flag3 = 0 Then
                aErr = "失敗(指定銘柄の購入申込を受け付けてない)"
                Exit Function
            End If

            DebugPrint("Order2ndIPOPO   R:D007", "Log.txt")

            For Each myInput In fDoc.getElementsByTagName("input")
                If InStr(myInput.innerText, "特定") > 0 Then
                    If a預り区分 = "特定" Then
                        DebugPrint("Order2ndIPOPO R:008", "Log.txt")
                        myInput.click()
                        Exit For
                    Else
                        Exit For
                    End If

                ElseIf InStr(myInput.innerText, "一般") > 0 Then
                    If a預り区分 = "一般" Then
                        DebugPrint("Order2ndIPOPO R:009", "Log.txt")
                        myInput.click()
                        Exit For
                    Else
                        Exit For
                    End If
                End If
            Next

            DebugPrint("Order2ndIPOPO   R:D010", "Log.txt")

            myInput = fDoc.getElementsByName("applyNominal").item(0)
            myInput.value = a株数

            DebugPrint("Order2ndIPOPO   R:D011", "Log.txt")

            myInput = fDoc.getElementsByName("normaltyumon").item(0)
            myInput.click()

            If InStr(fDoc.body.innerHTML, "注文数量をご確認ください") <> 0 Then
                aErr = "失敗(注文数量エラー)"
                Exit Function
            Else
                Order2ndIPOPO = "成功"
                Exit Function
            End If

        End If

        Exit Function
Err1:
        Order2ndIPOPO = ""
        PutErrorMessage(System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodInfo.GetCurrentMethod().Name, last_message(), Err.Description, aErr)
        On Error GoTo 0
        ObjIE_matsuiPC = Nothing
        Exit Function
    End Function


End Class
