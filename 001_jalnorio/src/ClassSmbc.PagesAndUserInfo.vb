' Automates an Internet Explorer session held in ObjIE_smbc on a brokerage site. Two test routines
' open the IPO listing, visit each detail link, answer a prospectus notice if one appears, click
' the prospectus link and finally quit the browser. Other members post to a result page, open the
' IPO application status list, store credentials, time log entries and read error cells. Most
' routines need ObjIE_smbc to hold a logged-in session; Test3 and Test4 log out and back in when
' it is Nothing. Option Compare Text makes `=`, `<=` and InStr without an explicit mode compare
' case-insensitively.
Option Compare Text

Imports mshtml
Imports SHDocVw
Imports System.Web.HttpUtility
Imports System.Threading
Imports System.Runtime.InteropServices


Partial Public Class ClassSmbc
    Inherits ClassBase

    ''' <summary>
    ''' ＩＰＯ申込テスト
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Test3()

        ' Any runtime error jumps to Err_Renamed, which logs it and returns without calling Quit,
        ' so the browser stays open on failure.
        On Error GoTo Err_Renamed

        ErrCD = 0
        Call DebugPrint("Test R:001 " & intrvl(), "Log.txt")
        ' `Or` evaluates both operands; when there is no session, logging out and then in rebuilds
        ' ObjIE_smbc before its Document is read.
        If ObjIE_smbc Is Nothing Or IsDBNull(ObjIE_smbc) Then
            Call Logout()
            Call Login()
        End If

        Dim dwnld_errsw As Integer = 0

        Dim htdoc As HTMLDocument = ObjIE_smbc.Document
        Call DebugPrint("Test R:002 " & intrvl(), "Log.txt")

        '取扱銘柄一覧をクリック 
        Dim ato As HTMLAnchorElement
        ' Only the first anchor whose text contains both phrases is clicked; if none matches, the
        ' wait below still runs on the current page.
        For Each ato In htdoc.getElementsByTagName("a")
            Call DebugPrint("Test   R:D003 " & intrvl(), "Log.txt")
            If InStr(ato.innerText, "取扱銘柄一覧・需要申告", CompareMethod.Text) > 0 And InStr(ato.innerText, "(新規公開株式)", CompareMethod.Text) > 0 Then
                ato.click()
                Exit For
            End If
        Next
        Call IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000)

        System.Threading.Thread.Sleep(m_option_sleep)

        Call DebugPrint("Test   R:D004 " & intrvl(), "Log.txt")

        ' The click replaced the page, so the document is fetched again before the detail links
        ' are collected.
        htdoc = ObjIE_smbc.Document

        ' Slots 1 to 500 are filled starting at 1, so slot 0 stays empty and a 501st detail link
        ' raises an index error that goes to the handler.
        Dim ipolist(500) As String      '公開価格決定後に詳細ボタンがでるため
        Dim ipocount As Integer = 0
        For Each ato In htdoc.getElementsByTagName("a")
            If InStr(ato.innerHTML, "詳細を見る", CompareMethod.Text) > 0 Then
                ipocount += 1
                ipolist(ipocount) = ato.href

            End If
        Next

        For seq As Integer = 1 To ipocount
            ' Flag 4 is navNoReadFromCache, so each detail page is fetched fresh.
            ObjIE_smbc.Navigate(ipolist(seq), 4)
            Call IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000)
            System.Threading.Thread.Sleep(m_option_sleep)

            htdoc = ObjIE_smbc.Document

            ' On the prospectus notice page, the element with id "yes" is clicked and then the
            ' first input whose markup contains the answer button text; a missing "yes" element
            ' raises an error handled by Err_Renamed.
            If InStr(htdoc.title, "新規公開株式 目論見書閲覧についてのご注意") > 0 Then
                htdoc.getElementById("yes").click()

                For Each ase As HTMLInputElement In htdoc.getElementsByTagName("input")
                    If InStr(ase.outerHTML, "回答する") > 0 Then
                        ase.click()
                        Call IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000)
                        Exit For
                    End If
                Next
            End If

            ' Answering the notice may load a new page, so the document is read again before
            ' looking for the prospectus link.
            htdoc = ObjIE_smbc.Document

            For Each ato In htdoc.getElementsByTagName("a")
                If InStr(ato.innerText, "届出目論見書", CompareMethod.Text) > 0 Then
                    ato.click()
                    System.Threading.Thread.Sleep(1000)
                    Call open_Dwnld(ObjIE_smbc, dwnld_errsw, 10000)
                    Call DebugPrint("testIPOPO R:012", "Log.txt")
                    System.Threading.Thread.Sleep(1000)
                    Exit For
                End If
            Next
            Dim filecheck As Integer = 0
            Dim waitcount As Integer = 0
            ' Polls all processes once a second, for up to ten seconds, until a window whose title
            ' contains ".pdf" is closed.
            Do While filecheck = 0 And waitcount < 10
                Dim allProcesses As Process() = Process.GetProcesses()
                For Each proc As Process In allProcesses
                    If proc.MainWindowTitle.Length <> 0 Then
                        If InStr(proc.MainWindowTitle, ".pdf", CompareMethod.Text) > 0 Then
                            Dim hwnd As System.IntPtr = proc.Handle
                            proc.CloseMainWindow()
                            filecheck = 1
                        End If
                    End If
                Next
                ' A pass that finds no PDF window counts one attempt; after ten such passes the
                ' loop gives up and moves to the next IPO. Every matching window found in one pass
                ' is closed.
                If filecheck = 0 Then
                    waitcount += 1
                    System.Threading.Thread.Sleep(1000)
                End If
            Loop
        Next

        ' After the last IPO the browser is quit and the reference cleared, so the next test call
        ' logs in again.
        ObjIE_smbc.Quit()
        ObjIE_smbc = Nothing
        On Error GoTo 0
        Exit Sub

Err_Renamed:
        ' The class and method names come from reflection, so this line can be copied between
        ' routines unchanged.
        Call PutErrorMessage(Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, Reflection.MethodBase.GetCurrentMethod().Name, last_message(), Err().Description, "")
        'GoTo Err_Renamed は付けない
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' ＩＰＯ申込テスト
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Test4()

        ' Runs the same navigation as Test3, but calls close_Dwnld after the prospectus click and
        ' does not poll for PDF windows.
        On Error GoTo Err_Renamed

        ErrCD = 0
        Call DebugPrint("Test R:001 " & intrvl(), "Log.txt")
        If ObjIE_smbc Is Nothing Or IsDBNull(ObjIE_smbc) Then
            Call Logout()
            Call Login()
        End If

        Dim dwnld_errsw As Integer = 0

        Dim htdoc As HTMLDocument = ObjIE_smbc.Document
        Call DebugPrint("Test R:002 " & intrvl(), "Log.txt")

        '取扱銘柄一覧をクリック 
        Dim ato As HTMLAnchorElement
        For Each ato In htdoc.getElementsByTagName("a")
            Call DebugPrint("Test   R:D003", "Log.txt")
            If InStr(ato.innerText, "取扱銘柄一覧・需要申告", CompareMethod.Text) > 0 And InStr(ato.innerText, "(新規公開株式)", CompareMethod.Text) > 0 Then
                ato.click()
                Exit For
            End If
        Next
        Call IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000)

        System.Threading.Thread.Sleep(m_option_sleep)

        Call DebugPrint("Test   R:D004 " & intrvl(), "Log.txt")

        htdoc = ObjIE_smbc.Document

        Dim ipolist(500) As String      '公開価格決定後に詳細ボタンがでるため
        Dim ipocount As Integer = 0
        For Each ato In htdoc.getElementsByTagName("a")
            If InStr(ato.innerHTML, "詳細を見る", CompareMethod.Text) > 0 Then
                ipocount += 1
                ipolist(ipocount) = ato.href

            End If
        Next

        For seq As Integer = 1 To ipocount
            ObjIE_smbc.Navigate(ipolist(seq), 4)
            Call IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000)
            System.Threading.Thread.Sleep(m_option_sleep)

            htdoc = ObjIE_smbc.Document

            If InStr(htdoc.title, "新規公開株式 目論見書閲覧についてのご注意") > 0 Then
                htdoc.getElementById("yes").click()

                For Each ase As HTMLInputElement In htdoc.getElementsByTagName("input")
                    If InStr(ase.outerHTML, "回答する") > 0 Then
                        ase.click()
                        Call IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000)
                        Exit For
                    End If
                Next
            End If

            htdoc = ObjIE_smbc.Document

            For Each ato In htdoc.getElementsByTagName("a")
                If InStr(ato.innerText, "届出目論見書", CompareMethod.Text) > 0 Then
                    ato.click()
                    System.Threading.Thread.Sleep(1000)
                    Call close_Dwnld(ObjIE_smbc, dwnld_errsw, 10000)
                    Call DebugPrint("testIPOPO R:012 " & intrvl(), "Log.txt")
                    System.Threading.Thread.Sleep(1000)
                    Exit For
                End If
            Next
        Next

        ObjIE_smbc.Quit()
        ObjIE_smbc = Nothing
        On Error GoTo 0
        Exit Sub

Err_Renamed:
        Call PutErrorMessage(Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, Reflection.MethodBase.GetCurrentMethod().Name, last_message(), Err().Description, "")
        'GoTo Err_Renamed は付けない
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Takes the year and month from yymmdd read as "YY?MM?DD" and the month and day from mmdd,
    ''' then picks the year for mmdd. Two-digit months compare correctly as strings. For example,
    ''' yymmdd "24/01/10" and mmdd "12/25" give year 2024; "12" &gt; "01", so the year drops to 2023
    ''' and the result is "20231225".
    ''' </summary>
    Public Function ymd(yymmdd As String, mmdd As String) As String
        Dim yyyy As Integer = 2000 + CInt(Left(yymmdd, 2))
        Dim mm As String = Mid(yymmdd, 4, 2)
        Dim dd As String = Right(yymmdd, 2)

        Dim kigen As Integer

        Dim mmdd1 As String = Left(mmdd, 2)
        Dim mmdd2 As String = Right(mmdd, 2)

        ' A month at or before the reference month is taken as being in the same year; a later
        ' month is taken as being in the previous year.
        If mmdd1 <= mm Then
            kigen = yyyy
        Else
            kigen = yyyy - 1
        End If

        ymd = CStr(kigen) & mmdd1 & mmdd2

    End Function
    Public Sub JumpOrderComplatePage()
        Call DebugPrint(MyClass.GetType.FullName, "Log.txt")

        ' Without a session there is nothing to navigate, so the routine returns before enabling
        ' Resume Next.
        If ObjIE_smbc Is Nothing Or IsDBNull(ObjIE_smbc) Then
            Exit Sub
        End If
        ' From here on, failures are skipped silently and the routine always returns normally.
        On Error Resume Next

        Call DebugPrint("JumpOrderComplatePage_smbc R:000 " & intrvl(), "Log.txt")

        Dim Url As String
        Url = RESUTPHP_URL
        Dim Header As Object
        Header = "Content-Type: application/x-www-form-urlencoded " + vbCrLf

        Dim cPostData As String
        cPostData = "company=smbc" & "&url=" & UrlEncode(m_Shinyou_Url) & "&url2=" & UrlEncode(m_Genbutsu_Url)

        Dim PostData As Object
        ' The URLs are encoded, so the body is plain ASCII.
        PostData = System.Text.Encoding.ASCII.GetBytes(cPostData)
        ' The form body is posted only when the URL equals RESUTPHP_URL_BASE; otherwise the page
        ' is requested with the header but no body.
        If Url = RESUTPHP_URL_BASE Then
            ObjIE_smbc.Navigate(Url, 4, Nothing, PostData, Header)
        Else
            ObjIE_smbc.Navigate(Url, 4, Nothing, Nothing, Header)
        End If
        Call IE_Complete(ObjIE_smbc, 0, 0)
        System.Threading.Thread.Sleep(m_option_sleep)

        Call DebugPrint("JumpOrderComplatePage_smbc R:002 " & intrvl(), "Log.txt")
        On Error GoTo 0
    End Sub

    Public Sub JumpIPOPOConfirmationPage(ByVal a区分 As String)
        ' Errors are ignored, so a missing session or a missing link simply leaves the browser
        ' where it is.
        On Error Resume Next
        If a区分 <> "IPO" Then
            Exit Sub
        End If

        Call DebugPrint("JumpIPOPOConfirmationPage_smbc R:000 " & intrvl(), "Log.txt")

        Dim htdoc As HTMLDocument
        Dim row As HTMLTableRow
        Dim ato As HTMLAnchorElement

        htdoc = ObjIE_smbc.Document

        For Each ato In htdoc.getElementsByTagName("a")
            ' The match is on the whole link text, not a substring, but it ignores case because of
            ' Option Compare Text.
            If ato.innerText = "需要申告・募集申込状況一覧" Then
                ato.click()
                Exit For
            End If

        Next
        Call IE_Complete(ObjIE_smbc, 0, 0)
        System.Threading.Thread.Sleep(m_option_sleep)

        Call DebugPrint("JumpOrderComplatePage_smbc R:002 " & intrvl(), "Log.txt")
        On Error GoTo 0
        ' The reference is dropped without calling Quit, so later routines see Nothing and Test3
        ' or Test4 will log in again.
        ObjIE_smbc = Nothing

    End Sub
    ''' <summary>
    ''' The credentials are only stored in fields here; nothing is sent until another routine reads
    ''' them.
    ''' </summary>
    Public Sub SetUserInfo(id As String, pass As String, pin As String)
        m_userid = id
        m_pass = pass
        m_pin = pin
    End Sub

    '時間チェック用

    Public Function intrvl()
        ' Returns the ticks (100 ns units) since the previous call and restarts the timer, so each
        ' log line shows the time since the last one; two calls 0.5 s apart return 5,000,000.
        intrvl = Now.Ticks - start_tick
        start_tick = Now.Ticks
    End Function

    ''' <summary>
    ''' Returns the text of the first table cell with class err01_bg01, or an empty string when the
    ''' page has no such cell.
    ''' </summary>
    Public Function CheckErrorMessage(htdoc As MSHTML.HTMLDocument) As String
        Dim td As MSHTML.HTMLTableCell
        'エラーかどうか調べる
        CheckErrorMessage = ""
        For Each td In htdoc.getElementsByTagName("td")
            If td.className = "err01_bg01" Then
                CheckErrorMessage = td.innerText
                Exit For
            End If
        Next
    End Function

End Class
