' Drives an Internet Explorer automation object through a brokerage member site to list IPO
' offerings, place book-building and purchase applications, read their status and cancel them.
' Every routine works on one shared browser object held outside this class. Login creates and
' signs it in, Logout shuts it down, and every IPO routine except JumpIPOPOConfirmationPage calls
' CheckObjIE, then runs Logout followed by Login whenever that object is missing. Pages are
' reached by clicking anchors matched on text or href, waiting with IE_Complete or IE_CompleteM,
' and scanning the resulting HTML. Failure reasons go back through the ByRef aErr argument, and
' Option Compare Text makes the string comparisons case-insensitive.
Option Compare Text

Imports System.Web

Public Class ClasskabucomPC
    Inherits ClassBase

    Private Declare Function DeleteUrlCacheEntry Lib "wininet.dll" Alias "DeleteUrlCacheEntryA" (ByVal lpszUrlName As String) As UInteger

    ''' <summary>
    ''' These are Shared, so one SetUserInfo call sets the credentials for every instance; Login
    ''' copies them into the global credential fields before each sign-in.
    ''' </summary>
    Protected Shared m_userid As String = ""
    Protected Shared m_pass As String = ""
    Protected Shared m_pin As String = ""
    Protected Shared mess As String = ""

    Protected Shared m_Genbutsu_Url As String = ""
    Protected Shared m_Shinyou_Url As String = ""

    Private Genbutsu_Url As String
    Private Shinyou_Url As String

    ''' <summary>
    ''' Set to 1 when a browser wait in Login or Logout fails, and reset to 0 at the start of each
    ''' public routine; callers read it after a failed Login to choose between the timeout message
    ''' and the login-error message in aErr.
    ''' </summary>
    Private timeout_flag As Integer

    ''' <summary>
    ''' Login cuts this prefix from the URL of the page reached after sign-in, and Logout puts it in
    ''' front of the logout path. Because it is Shared it keeps the value from the last sign-in by
    ''' any instance, and it is empty before the first one.
    ''' </summary>
    Private Shared kurlpass As String = ""

    Private sStart As String
    Private sStart1 As String
    Private sEnd As String
    Private p_period As Integer = 12
    Private meisai(10000, 17) As String
    Private OutTbl(10000, 11) As String

    ''' <summary>
    ''' Only stores the values; nothing is checked until Login passes them to CheckLogininfo.
    ''' </summary>
    Public Sub SetUserInfo(ByVal id As String, ByVal pass As String, ByVal pin As String)
        m_userid = id
        m_pass = pass
        m_pin = pin
    End Sub

    ''' <summary>
    ''' After CheckLogininfo accepts the credentials, returns True at once if the shared browser
    ''' object already exists, without checking that it is still signed in. Only when no object
    ''' exists does it create one, fill the sign-in form and check the landing page. Any runtime
    ''' error jumps to L0, which reports the failure, clears the temporary login data and calls
    ''' Logout.
    ''' </summary>
    Public Function Login() As Boolean
        On Error GoTo L0

        ' Cleared first so that a 1 left from an earlier call cannot make a caller report a
        ' timeout.
        timeout_flag = 0

        DebugPrint("Login R:000", "Log.txt")
        g_kabucom_username = m_userid
        g_kabucom_password = m_pass
        g_kabucom_pincode = m_pin

        ' When the credentials are rejected, the global g_is_exec is cleared and no browser is
        ' opened.
        If CheckLogininfo("kabucom") = False Then
            g_is_exec = False
            Login = False
            Exit Function
        End If

        DebugPrint("Login R:001", "Log.txt")
        Login = True

        If ObjIE_auKabucomPC Is Nothing Or IsDBNull(ObjIE_auKabucomPC) Then
            ' Errors are suppressed only around CreateObject. A missing automation server then
            ' leaves the object as Nothing and shows the message below, instead of going to the
            ' generic L0 handler.
            On Error Resume Next
            ObjIE_auKabucomPC = CreateObject("InternetExplorer.Application")
            If ObjIE_auKabucomPC Is Nothing Or IsDBNull(ObjIE_auKabucomPC) Then
                Login = False
                Excelを手前に設定()
                DebugMsgBox("ログインでCreateObject(""InternetExplorer.application"")に失敗しました。接続リセットをお試しください。", vbCritical, "")
                Exit Function
            End If

            On Error GoTo L0
            ObjIE_auKabucomPC.Visible = m_option_ieview

            DebugPrint("Login R:002", "Log.txt")

            'ｶﾌﾞﾄﾞｯﾄｺﾑ証券にログイン
            ObjIE_auKabucomPC.Navigate("https://s10.kabu.co.jp/_mem_bin/members/login.asp?/members/", 4)
            ' A result of 1 from IE_CompleteM is handled as a failed wait. The temporary login
            ' data is cleared, the browser is shut down, and timeout_flag tells the caller it was
            ' a timeout.
            If IE_CompleteM(ObjIE_auKabucomPC, "", 10, 10) = 1 Then
                DebugMsgBox("ログインエラーが発生しました。", vbOKOnly, "")
                ClearTmpLogininfo("kabucom")
                Logout()
                timeout_flag = 1
                Login = False
                Exit Function
            End If
            System.Threading.Thread.Sleep(m_option_sleep)

            'ODIN.HTMLDocumentを取得する
            Dim objDOC As MSHTML.HTMLDocument
            Dim r As Integer
            Dim sRet As Integer
            objDOC = ObjIE_auKabucomPC.Document

            On Error Resume Next
            ' Polls up to five times for the sign-in label in the page body, sleeping
            ' m_option_sleep after each miss, and ignores errors while the body is not ready. With
            ' an m_option_sleep of 500 the loop waits at most five sleeps, or 2.5 seconds.
            For r = 1 To 5
                If InStr(objDOC.body.innerHTML, "ログイン", CompareMethod.Text) > 0 Then
                    Exit For
                End If
                System.Threading.Thread.Sleep(m_option_sleep)

            Next

            On Error GoTo L0

            DebugPrint("Login R:003", "Log.txt")
            ' The label is searched once more here because the loop ends the same way whether or
            ' not it found it.
            sRet = InStr(objDOC.body.innerHTML, "ログイン", CompareMethod.Text)
            If sRet <> 0 And IsDBNull(sRet) = False Then
            Else
                Excelを手前に設定()
                DebugMsgBox("ログインエラーが発生しました。", vbCritical, "")

                Login = False
                Exit Function
            End If

            'ｼｽﾃﾑID入力
            Dim elem As MSHTML.HTMLInputElement

            elem = objDOC.all.item("SsLogonUser")
            elem.value = g_kabucom_username
            'ﾊﾟｽﾜｰﾄﾞ入力
            elem = objDOC.all.item("SsLogonPassword")
            elem.value = g_kabucom_password

            ' If the global user name is empty, the form falls back to g_kabucom_tmp_username; the
            ' password below follows the same rule with g_kabucom_tmp_password.
            If IsNothing(g_kabucom_username) Or g_kabucom_username = "" Then
                elem = objDOC.all.item("SsLogonUser")
                elem.value = g_kabucom_tmp_username
            End If

            If IsNothing(g_kabucom_password) Or g_kabucom_password = "" Then
                elem = objDOC.all.item("SsLogonPassword")
                elem.value = g_kabucom_tmp_password
            End If

            DebugPrint("Login R:004", "Log.txt")
            ''ログイン画面へ

            elem = objDOC.getElementById("image1")
            ' Clicking image1 submits the form. The next wait, and the check after it, count
            ' sign-in as successful only when the cash-equity menu text appears.
            elem.click()

            If IE_CompleteM(ObjIE_auKabucomPC, "現物株式", 500, 10) = 1 Then
                Logout()
                timeout_flag = 1
                Login = False
                Exit Function
            End If

            System.Threading.Thread.Sleep(m_option_sleep)

            objDOC = ObjIE_auKabucomPC.Document
            ' Captured only after the post-login page has loaded, because Logout builds its URL
            ' from this value.
            kurlpass = cutoff(objDOC.url, "", "kabu", 1, 0, 0)

            DebugPrint("Login R:005", "Log.txt")
            sRet = InStr(objDOC.body.innerHTML, "現物株式", CompareMethod.Text)
            If sRet <> 0 And IsDBNull(sRet) = False Then

                DebugPrint("Login R:006", "Log.txt")
                Login = True
            Else
                DebugPrint("Login R:007", "Log.txt")
                Excelを手前に設定()
                DebugMsgBox("カブドットコム証券へのログインに失敗しました｡", vbOKOnly, "")
                ClearTmpLogininfo("kabucom")
                Logout()

                Login = False
            End If
        End If

        DebugPrint("Login R:008", "Log.txt")

        Exit Function
' Reached on any runtime error after On Error GoTo L0. On Error GoTo 0 comes first, so an error
' inside the cleanup calls below is not routed back here.
L0:
        On Error GoTo 0
        Login = False
        DebugPrint("Login R:009", "Log.txt")

        DebugMsgBox("カブドットコム証券へのログインに失敗しました｡", vbCritical, "")

        ClearTmpLogininfo("kabucom")
        Logout()

    End Function

    ''' <summary>
    ''' Navigates to the logout page, waits, then quits the browser, ignoring all errors. The shared
    ''' reference is cleared on every path, so the next routine that finds it Nothing will sign in
    ''' again.
    ''' </summary>
    Public Sub Logout()
        timeout_flag = 0

        If Not ObjIE_auKabucomPC Is Nothing And Not IsNothing(ObjIE_auKabucomPC) And Not IsDBNull(ObjIE_auKabucomPC) Then
            On Error Resume Next

            ' Uses the kurlpass prefix from the last successful Login.
            ObjIE_auKabucomPC.Navigate(kurlpass & "kabu.co.jp/Members/LogOut.asp", 4)
            ' On a failed wait the browser is still quit, and timeout_flag is set so that a
            ' routine calling Login can report a timeout.
            If IE_CompleteM(ObjIE_auKabucomPC, "", 10, 10) = 1 Then
                timeout_flag = 1
                ObjIE_auKabucomPC.Quit()
                ObjIE_auKabucomPC = Nothing
                Exit Sub
            End If
            System.Threading.Thread.Sleep(m_option_sleep)
            ObjIE_auKabucomPC.Quit()

            On Error GoTo 0
        End If
        ObjIE_auKabucomPC = Nothing
    End Sub

    ''' <summary>
    ''' Accepts only the category IPO, in any letter case. Opens the IPO selection list, takes the
    ''' first link of each listed offering, visits each detail page and turns its table1 rows into
    ''' label,value lines, then writes the text to a temporary .csv file and returns that file's
    ''' path. Returns 銘柄無し when no list is shown, and an empty string on a runtime error; in both
    ''' cases aErr gives the reason.
    ''' </summary>
    Public Function GetIPOPOInfo(ByVal a区分 As String, ByRef aErr As String) As String
        Dim libcnt As Integer
        Dim rowcnt As Integer
        Dim rowNo As Integer

        Dim strUrl() As String

        Dim objtable As MSHTML.HTMLTable
        Dim objrow As MSHTML.HTMLTableRow
        Dim objA As MSHTML.HTMLAnchorElement

        On Error GoTo L0

        timeout_flag = 0

        '   エラーコードの初期化
        GetIPOPOInfo = ""
        aErr = ""

        If a区分 <> "IPO" Then
            aErr = "区分コードエラー"
            Exit Function
        End If

        DebugPrint("GetIPOPOInfo R:000", "Log.txt")
        '   銘柄一覧を取得する
        '   IEオブジェクトの初期化
        CheckObjIE(ObjIE_auKabucomPC)

        On Error GoTo L0

        '   WEBにログインしていなければログイン
        If ObjIE_auKabucomPC Is Nothing Or IsDBNull(ObjIE_auKabucomPC) Then
            ' Logout runs before Login to drop any half-open browser. If Login fails,
            ' timeout_flag, set by Login or Logout, decides whether aErr reports a login error or
            ' a timeout.
            Logout()
            If Login() = False Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    ' 262144 is the MsgBoxSetForeground style value, added to vbCritical.
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", 262144 + vbCritical, "")
                    GetIPOPOInfo = ""
                    aErr = "失敗(ログインエラー)"
                    Exit Function
                Else
                    GetIPOPOInfo = ""
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If
        End If

        DebugPrint("GetIPOPOInfo R:001", "Log.txt")
        '　ODIN.HTMLDocumentを取得する
        Dim objDOC As MSHTML.HTMLDocument
        objDOC = ObjIE_auKabucomPC.Document

        ' Clicks the first anchor whose text is exactly IPO, then the link to the IPO stock
        ' selection list. If either is absent, the loop just ends and the code continues on the
        ' current page.
        For Each objA In objDOC.getElementsByTagName("a")
            If objA.innerText = "IPO" Then
                objA.click()
                Exit For
            End If
        Next objA

        IE_Complete(ObjIE_auKabucomPC, 0, 0)
        System.Threading.Thread.Sleep(1000)

        For Each objA In objDOC.getElementsByTagName("a")
            If objA.innerText = "新規公開株銘柄選択" Then
                objA.click()
                IE_Complete(ObjIE_auKabucomPC, 0, 0)
                Exit For
            End If
        Next

        DebugPrint("GetIPOPOInfo   R:D004", "Log.txt")
        '　対象銘柄を検索する
        rowNo = 0
        libcnt = 0

        ' Set to Nothing first so that the check below can detect a page that has no tables at
        ' all.
        objtable = Nothing
        For Each objtable In objDOC.getElementsByTagName("table")
            If objtable.className = "table1" Then Exit For
        Next

        ' Either a missing table or the no-transactions notice ends the run with 銘柄無し. The browser
        ' is quit, so the next call signs in afresh.
        If objtable Is Nothing Or InStr(objtable.innerText, "該当するお取引情報はございません。", CompareMethod.Text) > 0 Then
            GetIPOPOInfo = "銘柄無し"
            aErr = "失敗(銘柄無し)"

            ObjIE_auKabucomPC.Quit()
            ObjIE_auKabucomPC = Nothing

            Exit Function
        End If


        rowcnt = objtable.getElementsByTagName("tr").length


        ' Links are stored from index 1, so up to 100 fit; a 101st row raises an error that is
        ' handled at L0.
        ReDim strUrl(100)

        libcnt = 0

        ' Rows are read from item(2) in steps of two, which skips the first two rows and every
        ' second row after them. With 7 rows, rowNo takes the values 3 and 5, so item(2) and
        ' item(4) are read.
        For rowNo = 3 To rowcnt - 1 Step 2
            objrow = objtable.getElementsByTagName("tr").item(rowNo - 1)
            libcnt = libcnt + 1
            objA = objrow.getElementsByTagName("a").item(0)
            ' Only the first anchor in each selected row is taken as the offering's detail link.
            strUrl(libcnt) = objA.href
        Next

        Dim kensu As Integer

        kensu = libcnt

        GetIPOPOInfo = ""

        For libcnt = 1 To kensu
            ObjIE_auKabucomPC.Navigate(strUrl(libcnt))
            IE_Complete(ObjIE_auKabucomPC, 0, 0)
            objDOC = ObjIE_auKabucomPC.Document

            For Each objtable In objDOC.getElementsByTagName("table")
                If objtable.className = "table1" Then Exit For
            Next
            rowNo = 0
            ' Each detail page starts with a ■■■ separator line, so the caller can split the text
            ' by offering.
            GetIPOPOInfo = GetIPOPOInfo & "■■■" & vbNewLine

            For Each objrow In objtable.getElementsByTagName("tr")
                Dim s1, s2 As String
                rowNo = rowNo + 1
                ' The first cell is the label. A row without any td cell raises an error that is
                ' handled at L0.
                s1 = Trim(CType(objrow.getElementsByTagName("td").item(0), MSHTML.HTMLTableCell).innerText)
                GetIPOPOInfo = GetIPOPOInfo & s1 & ","
                ' For the homepage row, the link target is written instead of the cell text.
                If s1 = "ホームページ" Then
                    '   URLのみ取得
                    s2 = CType(objrow.getElementsByTagName("a").item(0), MSHTML.HTMLAnchorElement).href
                    GetIPOPOInfo = GetIPOPOInfo & s2 & vbNewLine
                Else
                    ' Example: a cell reading 1,000株 is written as "1,000株" in quotes. A cell that
                    ' spans two lines has its CRLF replaced by a full-width space before trimming.
                    s2 = CType(objrow.getElementsByTagName("td").item(1), MSHTML.HTMLTableCell).innerText
                    ' CRLF を置き換え
                    s2 = Trim(Replace(s2, vbCrLf, "　"))
                    ' , が入っている場合" " で囲む
                    If InStr(s2, ",") > 0 Then s2 = """" & s2 & """"
                    GetIPOPOInfo = GetIPOPOInfo & s2 & vbNewLine
                End If
            Next
        Next

        ' The browser is quit before the file is written, so the next call signs in again.
        ObjIE_auKabucomPC.Quit()
        ObjIE_auKabucomPC = Nothing

        Dim tmpfile As String
        ' GetTempFileName creates an empty file. It is deleted and only the extension is changed,
        ' so the StreamWriter creates the .csv file itself and writes UTF-8 text to it.
        tmpfile = System.IO.Path.GetTempFileName
        System.IO.File.Delete(tmpfile)
        tmpfile = tmpfile.Replace(".tmp", ".csv")

        Dim sw As New System.IO.StreamWriter(tmpfile)
        sw.Write(GetIPOPOInfo)
        sw.Close()
        GetIPOPOInfo = tmpfile

        DebugPrint("GetIPOPOInfo R:D005", "Log.txt")
        On Error GoTo 0
        Exit Function

' Any runtime error returns an empty string and passes the class name, method name, last message,
' error description and aErr to PutErrorMessage.
L0:
        GetIPOPOInfo = ""
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message(), Err.Description, aErr)
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Submits a purchase application for an offering that is open for purchase. It finds the
    ''' offering by aCode, opens its offer page, picks the account type, enters a株数, clicks through
    ''' the prospectus links, submits, enters the password and submits again. Returns 成功, or an
    ''' empty string with the reason in aErr.
    ''' </summary>
    Public Function Order2ndIPOPO(ByVal a区分 As String, ByVal aCode As String, ByVal a株数 As Integer, ByVal a預り区分 As String, ByRef aErr As String) As String
        On Error GoTo L0

        Dim objA As MSHTML.HTMLAnchorElement
        Dim objinput As MSHTML.HTMLInputElement
        Dim objspan As MSHTML.HTMLSpanElement

        Dim indexURL As String

        Dim start_ As Integer
        Dim end_ As Integer

        Dim flg As Boolean

        timeout_flag = 0

        '   エラーコードの初期化
        Order2ndIPOPO = ""
        aErr = ""

        If a区分 <> "IPO" Then
            aErr = "区分コードエラー"
            Exit Function
        End If

        DebugPrint("Order2ndIPOPO R:001", "Log.txt")
        '   IEオブジェクトの初期化
        CheckObjIE(ObjIE_auKabucomPC)

        '   WEBにログインしていなければログイン
        '  ODIN.HTMLDocumentを取得する
        Dim objDOC As MSHTML.HTMLDocument

        ' If the current page is outside the member area, the browser is quit, which forces the
        ' sign-in block below. Errors are ignored here because the browser may not exist yet.
        On Error Resume Next

        objDOC = ObjIE_auKabucomPC.Document
        If InStr(objDOC.url, "kabu.co.jp/members/", CompareMethod.Text) = 0 Then
            ObjIE_auKabucomPC.Quit()
            ObjIE_auKabucomPC = Nothing
        End If

        On Error GoTo 0
        On Error GoTo L0
        DebugPrint("Order2ndIPOPO R:002", "Log.txt")

        If ObjIE_auKabucomPC Is Nothing Or IsDBNull(ObjIE_auKabucomPC) Then
            Logout()
            If Login() = False Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", 262144 + vbCritical, "")
                    Order2ndIPOPO = ""
                    aErr = "失敗(ログインエラー)"
                    Exit Function
                Else
                    Order2ndIPOPO = ""
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If
        End If

        '　ODIN.HTMLDocumentを取得する
        objDOC = ObjIE_auKabucomPC.Document

        DebugPrint("Order2ndIPOPO R:003", "Log.txt")

        DebugPrint("Order2ndIPOPO R:004", "Log.txt")
        ' Navigation goes through the keyword search page, then the IPO selection page, then the
        ' IPO stock selection list. Each step waits for the page and then sleeps one more second.
        For Each objA In objDOC.getElementsByTagName("a")
            If InStr(objA.href, "/ap/pc/Stocks/Stock/Search/ByKeyword", CompareMethod.Text) Then
                objA.click()
                Exit For
            End If
        Next objA

        IE_Complete(ObjIE_auKabucomPC, 0, 0)
        System.Threading.Thread.Sleep(1000)
        For Each objA In objDOC.getElementsByTagName("a")
            If InStr(objA.href, "members/trade/ipo/iposelect.asp", CompareMethod.Text) Then
                DebugPrint("Order2ndIPOPO R:0041", "Log.txt")
                objA.click()
                Exit For
            End If
        Next
        IE_Complete(ObjIE_auKabucomPC, 0, 0)
        System.Threading.Thread.Sleep(1000)

        '申込売買方法選択
        DebugPrint("Order2ndIPOPO R:005", "Log.txt")
        For Each objA In objDOC.getElementsByTagName("a")
            If objA.innerText = "新規公開株銘柄選択" Then
                DebugPrint("OrderIPOPO R:0051", "Log.txt")
                objA.click()
                IE_Complete(ObjIE_auKabucomPC, 0, 0)
                Exit For
            End If
        Next


        '　対象銘柄を検索する
        DebugPrint("Order2ndIPOPO   R:D006", "Log.txt")
        indexURL = ""
        ' indexURL becomes the IPONo value that comes last before the code. Example: with aCode
        ' 1234 and HTML …IPONo=57">Name（1234/…, start_ points at 1234/ and InStrRev finds the last
        ' IPONo= before it. end_ then moves past those six characters and tmp_end is the next
        ' quote, so indexURL is 57.
        start_ = InStr(1, objDOC.body.innerHTML, aCode & "/", CompareMethod.Text)
        If start_ Then
            end_ = InStrRev(objDOC.body.innerHTML, "IPONo=", start_, CompareMethod.Text)
            If end_ Then
                end_ = end_ + Len("IPONo=")
                Dim tmp_end As Integer = InStr(end_, objDOC.body.innerHTML, """", CompareMethod.Text)
                If tmp_end Then
                    indexURL = Mid(objDOC.body.innerHTML, end_, tmp_end - end_)
                End If
            End If
        End If

        DebugPrint("Order2ndIPOPO   R:D007", "Log.txt")
        If indexURL = "" Then
            aErr = "失敗(銘柄無し)"
            Exit Function
        End If


        DebugPrint("Order2ndIPOPO   R:D008", "Log.txt")
        flg = False
        For Each objA In objDOC.getElementsByTagName("a")
            ' The offer link must contain the IPONo value just found; with no match the method
            ' stops with the no-application error.
            If InStr(objA.href, "/Offer/IO01101.asp?IPONo=" & indexURL, CompareMethod.Text) Then
                DebugPrint("Order2ndIPOPO   R:D009", "Log.txt")
                objA.click()
                IE_Complete(ObjIE_auKabucomPC, 0, 0)
                flg = True
                Exit For
            End If
        Next

        If flg = False Then
            aErr = "失敗(購入申込無し)"
            Exit Function
        End If

        '　申込売買区分選択
        DebugPrint("Order2ndIPOPO R:010", "Log.txt")
        '一般口座・特定口座の選択
        For Each objinput In objDOC.getElementsByTagName("input")
            If InStr(objinput.innerText, "特定", CompareMethod.Text) > 0 Then
                If a預り区分 = "特定" Then
                    DebugPrint("Order2ndIPOPO R:011", "Log.txt")
                    objinput.click()
                End If
                Exit For
            End If
            If InStr(objinput.innerText, "一般", CompareMethod.Text) > 0 Then
                If a預り区分 = "一般" Then
                    DebugPrint("Order2ndIPOPO R:012", "Log.txt")
                    objinput.click()
                End If
                Exit For
            End If
        Next

        '　申込の株数を指定する
        DebugPrint("Order2ndIPOPO   R:D013", "Log.txt")
        ' MoushikomiSuu is the first element with that name; if it is absent, the error is handled
        ' at L0.
        objinput = objDOC.getElementsByName("MoushikomiSuu").item(0)
        objinput.value = CStr(a株数)

        '目論見設定画面に遷移
        DebugPrint("Order2ndIPOPO   R:D014", "Log.txt")
        ' Every anchor is checked against both rules. The prospectus anchor is clicked and then
        ' the compliance span on the resulting page. Any anchor whose href contains .pdf is also
        ' clicked, so one anchor can be clicked twice.
        For Each objA In objDOC.getElementsByTagName("a")
            If objA.id = "mokuromisyo" Then
                DebugPrint("Order2ndIPOPO   R:D015-1", "Log.txt")
                objA.click()
                IE_Complete(ObjIE_auKabucomPC, 0, 0)

                System.Threading.Thread.Sleep(m_option_sleep)
                For Each objspan In objDOC.getElementsByTagName("span")
                    If objspan.innerText = "遵守する" Then
                        objspan.click()
                        IE_Complete(ObjIE_auKabucomPC, 0, 0)
                        System.Threading.Thread.Sleep(m_option_sleep)
                        Exit For
                    End If
                Next
            End If

            If InStr(objA.href.ToLower(), ".pdf", CompareMethod.Text) Then
                DebugPrint("Order2ndIPOPO   R:D015-2", "Log.txt")
                objA.click()
                IE_Complete(ObjIE_auKabucomPC, 0, 0)
                System.Threading.Thread.Sleep(m_option_sleep)
            End If
        Next

        DebugPrint("Order2ndIPOPO   R:D016", "Log.txt")
        ' The first B3 submit leads to the password step. The over-quantity and buying-power error
        ' texts are checked before going on.
        objinput = objDOC.getElementsByName("B3").item(0)
        objinput.click()
        IE_Complete(ObjIE_auKabucomPC, 0, 0)
        System.Threading.Thread.Sleep(m_option_sleep)
        If InStr(objDOC.body.innerHTML, "購入申込数量は購入申込株数上限以下で入力して下さい", CompareMethod.Text) <> 0 Then
            aErr = "失敗(株数超過)"
            Exit Function
        End If
        If InStr(objDOC.body.innerHTML, "前金商品買付可能額を確認してください", CompareMethod.Text) <> 0 Then
            aErr = "失敗(資金不足)"
            Exit Function
        End If

        DebugPrint("Order2ndIPOPO   R:D017", "Log.txt")
        ' The global sign-in password is also typed in as the trading password.
        objinput = objDOC.getElementsByName("Password").item(0)
        objinput.value = g_kabucom_password
        DebugPrint("Order2ndIPOPO   R:D018", "Log.txt")
        objinput = objDOC.getElementsByName("B3").item(0)
        objinput.click()
        IE_Complete(ObjIE_auKabucomPC, 0, 0)
        System.Threading.Thread.Sleep(m_option_sleep)
        If InStr(objDOC.body.innerHTML, "購入申込数量は購入申込株数上限以下で入力して下さい", CompareMethod.Text) <> 0 Then
            aErr = "失敗(株数超過)"
            Exit Function
        End If
        If InStr(objDOC.body.innerHTML, "パスワードが間違っています", CompareMethod.Text) <> 0 Then
            aErr = "失敗(パスワード不正)"
            Exit Function
        End If
        If InStr(objDOC.body.innerHTML, "パスワードを入力して下さい", CompareMethod.Text) <> 0 Then
            aErr = "失敗(パスワード不正)"
            Exit Function
        End If
        ' Success is reported when none of the checked error texts appear; no confirmation text is
        ' looked for.
        DebugPrint("Order2ndIPOPO   R:D019", "Log.txt")
        Order2ndIPOPO = "成功"
        Exit Function
' Besides reporting the error, this handler drops the shared browser reference without calling
' Quit, so the next call signs in again.
L0:
        Order2ndIPOPO = ""
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message(), Err.Description, aErr)
        On Error GoTo 0
        ObjIE_auKabucomPC = Nothing
        Exit Function
    End Function

    ''' <summary>
    ''' Places a book-building application for the offering with code aCode. It finds the offering
    ''' in the selection list, opens its application form, sets quantity and price, handles the
    ''' prospectus links and moves to the confirmation page. In test mode it stops there and reports
    ''' success. Otherwise it enters the password, submits, and requires the acceptance text.
    ''' </summary>
    Public Function OrderIPOPO(ByVal a区分 As String, ByRef aCode As String, ByVal a株数 As Integer, ByVal avalue As Double, ByVal aIPOPoint As Integer, ByRef aErr As String) As String
        On Error GoTo L0
        timeout_flag = 0

        Dim rowcnt As Integer
        Dim rowNo As Integer

        Dim objtable As MSHTML.HTMLTable
        Dim objrow As MSHTML.HTMLTableRow
        Dim objcell As MSHTML.HTMLTableCell
        Dim objA As MSHTML.HTMLAnchorElement
        Dim objinput As MSHTML.HTMLInputElement
        Dim objbtn As MSHTML.HTMLButtonElement

        Dim start_ As Integer
        Dim end_ As Integer

        Dim 判定フラグ As Integer

        '   エラーコードの初期化
        OrderIPOPO = ""
        aErr = ""

        If a区分 <> "IPO" Then
            aErr = "区分コードエラー"
            Exit Function
        End If


        '   IEオブジェクトの初期化
        DebugPrint("OrderIPOPO R:001", "Log.txt")
        CheckObjIE(ObjIE_auKabucomPC)

        '   WEBにログインしていなければログイン
        '  ODIN.HTMLDocumentを取得する
        Dim objDOC As MSHTML.HTMLDocument

        On Error Resume Next
        objDOC = ObjIE_auKabucomPC.Document
        If InStr(objDOC.url, "kabu.co.jp/members/", CompareMethod.Text) = 0 Then
            ObjIE_auKabucomPC.Quit()
            ObjIE_auKabucomPC = Nothing
        End If

        On Error GoTo 0
        On Error GoTo L0

        DebugPrint("OrderIPOPO R:002", "Log.txt")
        If ObjIE_auKabucomPC Is Nothing Or IsDBNull(ObjIE_auKabucomPC) Then
            Logout()
            If Login() = False Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", 262144 + vbCritical, "")
                    OrderIPOPO = ""
                    aErr = "失敗(ログインエラー)"
                    Exit Function
                Else
                    OrderIPOPO = ""
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If
        End If
        '　ODIN.HTMLDocumentを取得する
        objDOC = ObjIE_auKabucomPC.Document

        DebugPrint("OrderIPOPO R:003", "Log.txt")


        DebugPrint("OrderIPOPO R:004", "Log.txt")
        For Each objA In objDOC.getElementsByTagName("a")
            If InStr(objA.href, "/ap/pc/Stocks/Stock/Search/ByKeyword", CompareMethod.Text) Then
                objA.click()
                Exit For
            End If
        Next objA

        IE_Complete(ObjIE_auKabucomPC, 0, 0)
        System.Threading.Thread.Sleep(1000)
        For Each objA In objDOC.getElementsByTagName("a")
            If InStr(objA.href, "members/trade/ipo/iposelect.asp", CompareMethod.Text) Then
                DebugPrint("OrderIPOPO R:0041", "Log.txt")
                objA.click()
                Exit For
            End If
        Next
        IE_Complete(ObjIE_auKabucomPC, 0, 0)
        System.Threading.Thread.Sleep(1000)


        DebugPrint("OrderIPOPO R:005", "Log.txt")
        '申込売買方法選択
        For Each objA In objDOC.getElementsByTagName("a")
            If objA.innerText = "新規公開株銘柄選択" Then
                DebugPrint("OrderIPOPO R:0051", "Log.txt")
                objA.click()
                IE_Complete(ObjIE_auKabucomPC, 0, 0)
                Exit For
            End If
        Next


        '　対象銘柄を検索する
        DebugPrint("GetIPOPOInfo   R:D006", "Log.txt")
        rowNo = 0
        DebugPrint("OrderIPOPO R:007", "Log.txt")

        objtable = Nothing
        For Each objtable In objDOC.getElementsByTagName("table")
            If objtable.className = "table1" Then
                Exit For
            End If
        Next

        DebugPrint("OrderIPOPO R:008", "Log.txt")
        ' A missing table1 table or the no-transactions notice ends the run with the no-stock
        ' error.
        If objtable Is Nothing Or InStr(objtable.innerText, "該当するお取引情報はございません。", CompareMethod.Text) > 0 Then
            DebugPrint("OrderIPOPO R:0081", "Log.txt")
            aErr = "失敗(銘柄無し)"
            Exit Function
        End If

        rowcnt = objtable.getElementsByTagName("tr").length

        Dim indexURL As String
        indexURL = ""

        Dim 銘柄コード判定 As Integer
        Dim 銘柄コード一覧判定 As Integer
        Dim s As String

        銘柄コード判定 = 0
        銘柄コード一覧判定 = 0

        ' Reads every second row starting with the third. With rowcnt 9, rowNo takes 3, 5 and 7,
        ' so items 2, 4 and 6 are read. With rowcnt 3 or fewer the loop never runs, which is
        ' reported below as no IPO offerings being handled.
        For rowNo = 3 To rowcnt - 1 Step 2
            銘柄コード一覧判定 = 1
            objrow = objtable.getElementsByTagName("tr").item(rowNo - 1)
            objcell = objrow.getElementsByTagName("td").item(0)
            s = objcell.innerText
            ' The first cell's text is passed to cutoff with the （ and / markers, and the result
            ' must equal aCode exactly, ignoring case.
            s = cutoff(s, "（", "/", 1, 0, 0)
            If s = aCode Then
                銘柄コード判定 = 1
                ' indexURL keeps the IPONo= prefix. From cell HTML containing href="…?IPONo=57" it
                ' becomes IPONo=57, which is then matched inside the href of the application link.
                start_ = InStr(objcell.innerHTML, "IPONo=")
                end_ = InStr(start_, objcell.innerHTML, """", CompareMethod.Text)
                indexURL = Mid(objcell.innerHTML, start_, end_ - start_)
                Exit For
            End If
        Next

        If 銘柄コード一覧判定 = 0 Then
            DebugPrint("OrderIPOPO R:0082", "Log.txt")
            aErr = "失敗(取扱中のＩＰＯ銘柄がありません)"
            Exit Function
        End If
        If 銘柄コード判定 = 0 Then
            DebugPrint("OrderIPOPO R:0082", "Log.txt")
            aErr = "失敗(銘柄コードが見つかりません)"
            Exit Function
        End If

        '　該当するIPO案件のリンクをクリック
        objA = Nothing

        銘柄コード判定 = 0
        ' Among anchors that carry the book-building label, the first whose href contains indexURL
        ' is kept in objA and clicked after the loop.
        For Each objA In objDOC.getElementsByTagName("a")
            If InStr(objA.innerHTML, "ブックビル申込", CompareMethod.Text) > 0 Then
                If InStr(objA.href, indexURL, CompareMethod.Text) > 0 Then
                    DebugPrint("OrderIPOPO R:009", "Log.txt")
                    銘柄コード判定 = 1
                    Exit For
                End If
            End If
        Next
        If 銘柄コード判定 = 0 Then
            DebugPrint("OrderIPOPO R:0091", "Log.txt")
            aErr = "失敗(指定銘柄の需要申告を受け付けていません。)"
            Exit Function
        End If
        objA.click()

        If IE_CompleteM(ObjIE_auKabucomPC, "", 10, 10) = 1 Then
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If

        System.Threading.Thread.Sleep(m_option_sleep)

        '　申込の株数を指定する
        objinput = objDOC.getElementsByName("ShinkokuSuu").item(0)
        objinput.value = CStr(a株数)

        ' A price of 0 selects the first KakakuShitei option. Any other value selects the second
        ' option and writes CStr(avalue) into Kakaku.
        If avalue = 0 Then
            DebugPrint("OrderIPOPO R:0101", "Log.txt")
            objinput = objDOC.getElementsByName("KakakuShitei").item(0)
            objinput.click()
        Else
            DebugPrint("OrderIPOPO R:0102", "Log.txt")
            objinput = objDOC.getElementsByName("KakakuShitei").item(1)
            objinput.click()
            objinput = objDOC.getElementsByName("Kakaku").item(0)
            objinput.value = CStr(avalue)

        End If


        '目論見設定画面に遷移
        For Each objrow In objDOC.getElementsByTagName("tr")
            ' Rows whose text begins with the four characters 目論見書 hold the prospectus links in
            ' their second cell. Each link is clicked; after one second, the second button on the
            ' current document is clicked if it exists, with errors ignored.
            If Left(objrow.innerText, 4) = "目論見書" Then
                DebugPrint("OrderIPOPO R:012", "Log.txt")
                objcell = objrow.getElementsByTagName("td").item(1)
                For Each objA In objcell.getElementsByTagName("a")
                    objA.click()
                    System.Threading.Thread.Sleep(1000)
                    On Error Resume Next
                    objDOC = ObjIE_auKabucomPC.Document
                    objbtn = objDOC.getElementsByTagName("button").item(1)
                    If objbtn Is Nothing Then
                    Else
                        objbtn.click()
                    End If
                    On Error GoTo L0
                    DebugPrint("OrderIPOPO R:0121", "Log.txt")
                    System.Threading.Thread.Sleep(1000)
                Next

            End If
        Next

        '   入力確認へ
        For Each objinput In objDOC.getElementsByTagName("input")
            ' The confirmation button is the first input whose alt text mentions the confirmation
            ' screen.
            If InStr(objinput.alt, "確認画面へ", CompareMethod.Text) > 0 Then
                DebugPrint("OrderIPOPO R:013", "Log.txt")
                objinput.click()
                Exit For

            End If
        Next

        If IE_CompleteM(ObjIE_auKabucomPC, "", 10, 10) = 1 Then
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If

        System.Threading.Thread.Sleep(m_option_sleep)

        ' ==> Error
        判定フラグ = InStr(objDOC.body.innerText, "１銘柄につき２件以上の需要申告はお取扱できません", CompareMethod.Text)
        If 判定フラグ > 0 Then
            DebugPrint("OrderIPOPO R:0141", "Log.txt")
            aErr = "失敗(１銘柄につき２件以上の需要申告はできません)"
            Exit Function
        End If

        ' ==> Error
        判定フラグ = InStr(objDOC.body.innerText, "数量は申込株数単位の倍数で入力して下さい", CompareMethod.Text)
        If 判定フラグ > 0 Then
            DebugPrint("OrderIPOPO R:0142", "Log.txt")
            aErr = "失敗(申告数量が申込株数単位になっていません)"

            Exit Function
        End If
        ' <==

        ' ==> Error
        判定フラグ = InStr(objDOC.body.innerText, "株式買付可能額を確認してください", CompareMethod.Text)
        If 判定フラグ > 0 Then
            DebugPrint("OrderIPOPO R:0143", "Log.txt")
            aErr = "失敗(買付可能額を超えています)"

            Exit Function
        End If
        ' <==

        ' ==> Error
        判定フラグ = InStr(objDOC.body.innerText, "価格は、仮条件の範囲内で指定してください", CompareMethod.Text)
        If 判定フラグ > 0 Then
            DebugPrint("OrderIPOPO R:0144", "Log.txt")
            aErr = "失敗(価格が仮条件の範囲外です)"

            Exit Function
        End If
        ' <==

        ' ==> Error
        判定フラグ = InStr(objDOC.body.innerText, "価格は刻み値の倍数で入力して下さい", CompareMethod.Text)
        If 判定フラグ > 0 Then
            aErr = "失敗(価格が刻み値の倍数に一致しません)"

            Exit Function
        End If
        ' <==

        ' ==> Error
        判定フラグ = InStr(objDOC.body.innerText, "以下の内容をご確認ください。", CompareMethod.Text)
        If 判定フラグ > 0 Then
            DebugPrint("OrderIPOPO R:015", "Log.txt")
            aErr = "失敗(申込内容を確認ください)"

            Exit Function
        End If
        ' <==

        If m_option_Testmode = False Then
            DebugPrint("OrderIPOPO R:016", "Log.txt")
            For Each objinput In objDOC.getElementsByTagName("input")
                If objinput.name = "Password" Then
                    objinput.value = g_kabucom_password
                End If
            Next
            DebugPrint("OrderIPOPO R:017", "Log.txt")
            objinput = objDOC.getElementsByName("B3").item(0)
            objinput.click()
            If IE_CompleteM(ObjIE_auKabucomPC, "", 10, 10) = 1 Then
                aErr = "失敗(IE TimeOut)"
                Exit Function
            End If
            DebugPrint("OrderIPOPO R:018", "Log.txt")

            ' Only the acceptance text counts as success. Otherwise a wrong-password notice gives
            ' the password error, and any other page gives the generic error text.
            If InStr(objDOC.body.innerText, "ブックビルディングを受付しました") = 0 Then
                OrderIPOPO = ""

                ' ==> Error
                If InStr(objDOC.body.innerText, "パスワードが間違っています", CompareMethod.Text) > 0 Then
                    aErr = "失敗(パスワードエラー)"
                    Exit Function
                Else
                    aErr = "失敗(取消エラー)"
                    Exit Function
                End If
            End If
            ' <==
        End If

        OrderIPOPO = "成功"

        Exit Function
' Besides reporting the error, this handler drops the shared browser reference without calling
' Quit, so the next call signs in again.
L0:
        OrderIPOPO = ""
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message(), Err.Description, aErr)
        On Error GoTo 0

        ObjIE_auKabucomPC = Nothing
        Exit Function
    End Function

    ''' <summary>
    ''' Opens the IPO application inquiry page and returns one code,status line for each row of
    ''' class m b2 in the table1 table. Statuses are shortened, and lottery-result rows are resolved
    ''' into lost, partly won or won by opening their detail page. Returns an empty string when the
    ''' page shows no transactions or when an error occurs.
    ''' </summary>
    Public Function GetIPOPOSubscribeStatus(ByVal a区分 As String, ByRef aErr As String) As String
        On Error GoTo L0

        ' エラーコードの初期化
        GetIPOPOSubscribeStatus = ""
        timeout_flag = 0

        aErr = ""

        If a区分 <> "IPO" Then
            aErr = "区分コードエラー"
            Exit Function
        End If

        DebugPrint("GetIPOPOSubscribeStatus R:000", "Log.txt")

        '   IEオブジェクトの初期化
        CheckObjIE(ObjIE_auKabucomPC)

        On Error GoTo L0

        '   WEBにログインしていなければログイン
        If ObjIE_auKabucomPC Is Nothing Or IsDBNull(ObjIE_auKabucomPC) Then
            Logout()
            If Login() = False Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", 262144 + vbCritical, "")
                    GetIPOPOSubscribeStatus = ""
                    aErr = "失敗(ログインエラー)"
                    Exit Function
                Else
                    GetIPOPOSubscribeStatus = ""
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If
        End If

        DebugPrint("GetIPOPOSubscribeStatus R:001", "Log.txt")
        Dim objDOC As MSHTML.HTMLDocument
        objDOC = ObjIE_auKabucomPC.Document

        Dim objtable As MSHTML.HTMLTable
        Dim objrow As MSHTML.HTMLTableRow
        Dim objcell As MSHTML.HTMLTableCell
        Dim objA As MSHTML.HTMLAnchorElement

        Dim i As Integer

        '---------------------------------------------------------------------------------------
        For Each objA In objDOC.getElementsByTagName("a")
            If objA.innerText = "IPO" Then
                objA.click()
                Exit For
            End If
        Next objA

        IE_Complete(ObjIE_auKabucomPC, 0, 0)
        System.Threading.Thread.Sleep(1000)
        For Each objA In objDOC.getElementsByTagName("a")
            If objA.innerText = "新規公開株申込照会" Then
                objA.click()
                IE_Complete(ObjIE_auKabucomPC, 0, 0)
                Exit For
            End If
        Next

        DebugPrint("GetIPOPOInfo   R:D004", "Log.txt")

        ' This path returns an empty string with aErr also empty, the same as a list with no
        ' application rows.
        If InStr(objDOC.body.innerText, "該当するお取引情報はございません", CompareMethod.Text) > 0 Then
            Exit Function
        End If

        ' Indexed from 1, so a 101st application row raises an error that is handled at L0.
        Dim BCode(100) As String
        Dim BStatus(100) As String
        Dim br_URL(100) As String
        Dim kensu As Integer

        kensu = 0

        DebugPrint("GetIPOPOSubscribeStatus R:002", "Log.txt")
        GetIPOPOSubscribeStatus = ""
        For Each objtable In objDOC.getElementsByTagName("table")
            If objtable.className = "table1" Then
                DebugPrint("GetIPOPOSubscribeStatus R:003", "Log.txt")
                For Each objrow In objtable.getElementsByTagName("tr")
                    If objrow.className = "m b2" Then
                        kensu = kensu + 1
                        DebugPrint("GetIPOPOSubscribeStatus R:003", "Log.txt")
                        objcell = objrow.getElementsByTagName("td").item(0)
                        ' The code is first cut using the （ marker, then using the marker with a
                        ' space before it. If neither gives four characters the code becomes 0000
                        ' and no status is read, so that row's line ends with an empty status.
                        BCode(kensu) = cutoff(objcell.innerText, "（", "/", 1, 0, 0)
                        If Len(BCode(kensu)) <> 4 Then
                            BCode(kensu) = cutoff(objcell.innerText, " （", "/", 1, 0, 0)
                        End If
                        If Len(BCode(kensu)) <> 4 Then
                            BCode(kensu) = "0000"
                        Else
                            objcell = objrow.getElementsByTagName("td").item(5)
                            ' The status is the sixth cell's text up to its first line break. Only
                            ' 抽選結果 rows store that cell's first link for the lookup below.
                            BStatus(kensu) = cutoff(objcell.innerText, "", vbCrLf, 1, 0, 0)
                            If BStatus(kensu) = "抽選結果" Then
                                objA = objcell.getElementsByTagName("a").item(0)
                                br_URL(kensu) = objA.href
                            End If
                        End If

                    End If
                Next
                Exit For
            End If
        Next
        ' Both book-building states are shortened and both purchase states stay as they are. Any
        ' other status stays unchanged unless a lottery link was stored for it.
        For i = 1 To kensu
            If BStatus(i) = "ブックビル申込済" Then
                BStatus(i) = "申込済"
            ElseIf BStatus(i) = "ブックビル取消済" Then
                BStatus(i) = "取消済"
            ElseIf BStatus(i) = "購入申込可" Then
                BStatus(i) = "購入申込可"
            ElseIf BStatus(i) = "購入申込済" Then
                BStatus(i) = "購入申込済"
            ElseIf br_URL(i) <> "" Then
                ' A row with a detail link is treated as a lottery result, and that row's detail
                ' page is opened. br_URL is filled only for rows whose status read "抽選結果".
                ObjIE_auKabucomPC.Navigate(br_URL(i))
                Dim str2 As String
                Dim hoyu_kabu As String
                Dim kanou_kabu As String

                IE_Complete(ObjIE_auKabucomPC, 0, 0)
                System.Threading.Thread.Sleep(1000)
                objDOC = ObjIE_auKabucomPC.Document
                str2 = ""
                ' Takes the first row whose trimmed text starts with the 15-character lottery
                ' label; if no row matches, str2 holds the last row's text.
                For Each objrow In objDOC.getElementsByTagName("tr")
                    str2 = trimx(objrow.innerText, 0)
                    If Left(str2, 15) = "抽選結果（当選数/購入申込数）" Then Exit For
                Next
                ' Mid from position 16 drops the label. The won and applied share counts are then
                ' cut around the 株/ and 株 markers.
                str2 = Mid(str2, 16, 100)
                hoyu_kabu = cutoff(str2, "", "株/", 1, 0, 0)
                kanou_kabu = cutoff(str2, "株/", "株", 1, 0, 0)
                hoyu_kabu = hoyu_kabu.Trim()
                kanou_kabu = kanou_kabu.Trim()
                ' Example: a won count of 0 gives 落選. 100 won of 200 applied gives 一部当選, since 100
                ' < 200. 1,000 of 1,000 gives 当選, because the commas are removed before Val
                ' compares the numbers.
                If hoyu_kabu = "0" Then
                    BStatus(i) = "落選"
                ElseIf Val(Replace(hoyu_kabu, ",", "")) < Val(Replace(kanou_kabu, ",", "")) Then
                    BStatus(i) = "一部当選"
                Else
                    BStatus(i) = "当選"
                End If
            End If
            ' Lines follow page order, each one as code,status followed by a line break.
            GetIPOPOSubscribeStatus = GetIPOPOSubscribeStatus & BCode(i) & "," & BStatus(i) & vbNewLine

        Next

        DebugPrint("GetIPOPOSubscribeStatus R:016", "Log.txt")

        Exit Function
L0:
        GetIPOPOSubscribeStatus = ""
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message(), Err.Description, aErr)
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Cancels every book-building application listed on the inquiry page. Returns True only if
    ''' each cancellation went through. Returns False with 取消無 when there is nothing to cancel, and
    ''' False with the last failure in aErr otherwise.
    ''' </summary>
    Public Function OrderAllCancelIPOPO(ByVal a区分 As String, ByRef aErr As String) As Boolean
        Dim objA As MSHTML.HTMLAnchorElement

        On Error GoTo L0

        ' エラーコードの初期化
        OrderAllCancelIPOPO = False
        timeout_flag = 0

        aErr = ""

        If a区分 <> "IPO" Then
            aErr = "区分コードエラー"
            Exit Function
        End If

        DebugPrint("OrderAllCancelIPOPO R:000", "Log.txt")

        '   IEオブジェクトの初期化
        CheckObjIE(ObjIE_auKabucomPC)

        On Error GoTo L0

        '   WEBにログインしていなければログイン
        If ObjIE_auKabucomPC Is Nothing Or IsDBNull(ObjIE_auKabucomPC) Then
            Logout()
            If Login() = False Then
                If timeout_flag = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", 262144 + vbCritical, "")
                    OrderAllCancelIPOPO = False
                    aErr = "失敗(ログインエラー)"
                    Exit Function
                Else
                    OrderAllCancelIPOPO = False
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If
        End If
        Dim objDOC As MSHTML.HTMLDocument
        Dim objinput As MSHTML.HTMLInputElement

        objDOC = ObjIE_auKabucomPC.Document
        DebugPrint("OrderAllCancelIPOPO R:001", "Log.txt")
        '　ODIN.HTMLDocumentを取得する
        objDOC = ObjIE_auKabucomPC.Document

        '---------------------------------------------------------------------------------------

        For Each objA In objDOC.getElementsByTagName("a")
            If objA.innerText = "IPO" Then
                objA.click()
                Exit For
            End If
        Next objA

        IE_Complete(ObjIE_auKabucomPC, 0, 0)
        System.Threading.Thread.Sleep(1000)
        For Each objA In objDOC.getElementsByTagName("a")
            If objA.innerText = "新規公開株申込照会" Then
                objA.click()
                IE_Complete(ObjIE_auKabucomPC, 0, 0)
                Exit For
            End If
        Next


        Dim indexArray() As String
        Dim indexCount As Integer
        Dim indexCountMax As Integer

        DebugPrint("GetIPOPOInfo   R:D002", "Log.txt")
        ReDim indexArray(100)

        '   取消す案件をカウントし、URLを配列に格納
        indexCount = 0
        ' All cancel links are collected before any navigation replaces the page. Up to 100 fit,
        ' stored from index 1.
        For Each objA In objDOC.getElementsByTagName("a")
            If InStr(objA.innerHTML, "ブックビル取消", CompareMethod.Text) > 0 Then
                indexCount = indexCount + 1
                indexArray(indexCount) = objA.href
            End If
        Next objA
        indexCountMax = indexCount

        If indexCountMax = 0 Then
            aErr = "取消無"
            Return False
        End If

        DebugPrint("OrderAllCancelIPOPO R:003", "Log.txt")
        ' A refused cancellation does not stop the loop, and a later success does not clear aErr.
        ' Example: with three links and a wrong password on the second, the third is still tried
        ' and the result is False with the password error.
        For indexCount = 1 To indexCountMax
            '   該当するIPO案件を取消
            ObjIE_auKabucomPC.Navigate(indexArray(indexCount))
            ' A failed wait, by contrast, ends the whole run at once and leaves the remaining
            ' links untried.
            If IE_CompleteM(ObjIE_auKabucomPC, "", 10, 10) = 1 Then
                aErr = "失敗(IE TimeOut)"
                Exit Function
            End If
            objDOC = ObjIE_auKabucomPC.Document

            '   取消実行
            For Each objinput In objDOC.getElementsByTagName("input")
                If objinput.name = "Password" Then
                    objinput.value = g_kabucom_password
                End If
            Next

            DebugPrint("OrderIPOPO R:004", "Log.txt")
            objinput = objDOC.getElementsByName("update").item(0)
            objinput.click()
            ' The wait result is not checked here; the page is read in whatever state it is in.
            IE_CompleteM(ObjIE_auKabucomPC, "", 10, 10)
            objDOC = ObjIE_auKabucomPC.Document

            '   取消成功判定
            If InStr(objDOC.body.innerText, "以下の内容をご確認ください", CompareMethod.Text) > 0 Then
                OrderAllCancelIPOPO = False

                ' ==> Error
                If InStr(objDOC.body.innerText, "パスワードが間違っています", CompareMethod.Text) > 0 Then
                    aErr = "失敗(パスワードエラー)"
                Else
                    aErr = "失敗(取消エラー)"
                End If
            End If

        Next

        ' True requires aErr to be still empty after every link has been processed.
        If aErr = "" Then OrderAllCancelIPOPO = True
        Exit Function
L0:
        OrderAllCancelIPOPO = False
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message(), Err.Description, aErr)
        On Error GoTo 0

        ObjIE_auKabucomPC = Nothing
        Exit Function
    End Function

    ''' <summary>
    ''' Leaves the browser on the IPO stock selection list. Does nothing when no browser exists or
    ''' the category is not IPO. Errors during navigation are ignored, and control then runs into L0
    ''' even on success.
    ''' </summary>
    Public Sub JumpIPOPOConfirmationPage(ByVal a区分 As String)
        On Error GoTo L0

        DebugPrint(Me.GetType.FullName, "Log.txt")
        If ObjIE_auKabucomPC Is Nothing Or IsDBNull(ObjIE_auKabucomPC) Then
            Exit Sub
        End If
        Dim b As Boolean
        ' An error while reading Busy sends control to L0, which clears the reference.
        b = ObjIE_auKabucomPC.Busy

        On Error Resume Next

        ' Exit Sub here skips L0, so for a category other than IPO the browser reference is kept.
        If a区分 <> "IPO" Then
            Exit Sub
        End If


        DebugPrint("JumpIPOPOConfirmationPage_kabucomPC R:000", "Log.txt")
        Dim objDOC As MSHTML.HTMLDocument
        Dim objA As MSHTML.HTMLAnchorElement

        objDOC = ObjIE_auKabucomPC.Document

        For Each objA In objDOC.getElementsByTagName("a")
            If objA.innerText = "IPO" Then
                objA.click()
                Exit For
            End If
        Next objA

        IE_Complete(ObjIE_auKabucomPC, 0, 0)
        System.Threading.Thread.Sleep(1000)
        For Each objA In objDOC.getElementsByTagName("a")
            If objA.innerText = "新規公開株銘柄選択" Then
                objA.click()
                IE_Complete(ObjIE_auKabucomPC, 0, 0)
                Exit For
            End If
        Next

        DebugPrint("JumpOrderComplatePage_kabucomPC R:002", "Log.txt")

' Reached both after an error and by falling through, so on every path past the Busy read the
' shared reference is set to Nothing without Quit being called.
L0:
        On Error GoTo 0

        ObjIE_auKabucomPC = Nothing

    End Sub

End Class
