' Drives an Internet Explorer automation object, ObjIE_auKabucom, to sign in to and out of the
' brokerage web site with stored credentials. Login reuses that shared browser while it still has
' a document; otherwise it creates a new one, opens the login page, fills and submits the form,
' and waits for a page containing "現物株式". The logged-in URL is passed through cutoff into
' kurlpass, which Logout puts in front of the logout path. Both methods reset timeout_flag on
' entry, and Logout always drops the browser reference. Option Compare Text makes the InStr page
' checks case-insensitive.
Option Compare Text
Partial Public Class ClassKabucom
    Inherits ClassBase

    Private Declare Function DeleteUrlCacheEntry Lib "wininet.dll" Alias "DeleteUrlCacheEntryA" ( _
        ByVal lpszUrlName As String) As UInteger

    ''' <summary>
    ''' Shared across instances, so every instance logs in with the same values; Login copies them
    ''' into the global credential variables before validating.
    ''' </summary>
    Protected Shared m_userid As String = ""
    Protected Shared m_pass As String = ""
    Protected Shared m_pin As String = ""
    Private Genbutsu_Url As String
    Private Shinyou_Url As String
    ''' <summary>
    ''' Set to 1 when a page wait in Login or Logout reports 1, and reset to 0 at the start of each.
    ''' </summary>
    Private timeout_flag As Integer
    Private sStart As String
    Private sStart1 As String
    Private sEnd As String
    Private p_period As Integer = 12 'デフォルトは一年

    Protected Shared mess As String = ""
    Protected Shared m_Genbutsu_Url As String = ""
    Protected Shared m_Shinyou_Url As String = ""

    ''' <summary>
    ''' Shared so that Logout can build the logout address from the URL of the last successful
    ''' login.
    ''' </summary>
    Shared kurlpass As String = ""
    Private Const m_LogFileName As String = "Log.txt"

    ''' <summary>
    ''' Upper bounds are inclusive in Visual Basic, so this is 10001 rows by 18 columns.
    ''' </summary>
    Dim meisai(,) As String = New String(10000, 17) {}
    Dim OutTbl(,) As String = New String(10000, 11) {}


    Public Function Login() As Boolean
        Dim objDom As MSHTML.HTMLDocument
        Dim objIn As MSHTML.HTMLInputElement
        Dim i, lngret As Integer

        On Error GoTo L0

        DebugPrint(Me.GetType.FullName, m_LogFileName)
        timeout_flag = 0

        'デバッグ用
        DebugPrint("Login R:000", m_LogFileName)
        g_kabucom_username = m_userid
        g_kabucom_password = m_pass
        g_kabucom_pincode = m_pin
        If CheckLogininfo("Kabucom") = False Then
            g_is_exec = False
            Return False
        End If


        DebugPrint("Login R:001", m_LogFileName)
        ' Set before the browser check, so a browser that still has a document skips the whole
        ' login block and returns True without signing in again.
        Login = True

        On Error Resume Next

        'IEのパスは有効？
        If IsNothing(ObjIE_auKabucom.Document) Then
            ObjIE_auKabucom = Nothing
        End If

        On Error GoTo L0

        'IEのオブジェクトは生きてる？
        If ObjIE_auKabucom Is Nothing Or IsDBNull(ObjIE_auKabucom) Then       'ブラウザの生存チェック
            DebugPrint("Login   R:001-1", m_LogFileName)
            On Error Resume Next
            ObjIE_auKabucom = CreateObject("InternetExplorer.Application")
            If ObjIE_auKabucom Is Nothing Or IsDBNull(ObjIE_auKabucom) Then
                Login = False
                Excelを手前に設定()
                DebugMsgBox("ログインでCreateObject(""InternetExplorer.application"")に失敗しました。接続リセットをお試しください。", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, "")
                Exit Function
            End If
            On Error GoTo L0

            ObjIE_auKabucom.Visible = m_option_ieview

            DebugPrint("Login R:002", m_LogFileName)

            DebugPrint("Login   R:002-1", m_LogFileName)
            ' Flag 4 asks Internet Explorer not to read the page from its cache.
            ObjIE_auKabucom.Navigate("https://s10.kabu.co.jp/_mem_bin/light/login.asp?/light/", 4)

            'ブラウザに手入力したら？
            If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
                DebugMsgBox("ログインエラーが発生しました。", MsgBoxStyle.OkOnly, "")
                ClearTmpLogininfo("Kabucom")
                Call Logout()
                timeout_flag = 1
                Return False
            End If

            System.Threading.Thread.Sleep(m_option_sleep)
            objDom = CType(ObjIE_auKabucom.Document, MSHTML.HTMLDocument)

            'ログイン画面
            DebugPrint("Login   R:002-2", m_LogFileName)
            On Error Resume Next
            ' Polls up to five times, sleeping m_option_sleep between tries; errors are ignored
            ' while the body may not exist yet.
            For i = 1 To 5                      '5秒待っても次の画面が出ない時は？

                'ページが表示されている？
                If InStr(objDom.body.innerHTML, "お客様ログイン画面") > 0 Then
                    Exit For
                End If
                System.Threading.Thread.Sleep(m_option_sleep)
            Next
            On Error GoTo L0

            'ログインエラー
            DebugPrint("Login R:003", m_LogFileName)
            lngret = InStr(objDom.body.innerHTML, "お客様ログイン画面")
            If (lngret <> 0) And Not IsDBNull(lngret) Then
            Else
                Excelを手前に設定()
                DebugMsgBox("ログインエラーが発生しました。", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, "")
                Return False
            End If

            'ログイン画面
            objIn = CType(objDom.all.item("SsLogonUser"), MSHTML.HTMLInputElement)
            objIn.value = g_kabucom_username

            objIn = CType(objDom.all.item("SsLogonPassword"), MSHTML.HTMLInputElement)
            objIn.value = g_kabucom_password

            ' When the stored username is empty, the temporary one is typed in its place; the
            ' password works the same way.
            If IsNothing(g_kabucom_username) Or g_kabucom_username = "" Then
                objIn = CType(objDom.all.item("SsLogonUser"), MSHTML.HTMLInputElement)
                objIn.value = g_kabucom_tmp_username
            End If
            If IsNothing(g_kabucom_password) Or g_kabucom_password = "" Then
                objIn = CType(objDom.all.item("SsLogonPassword"), MSHTML.HTMLInputElement)
                objIn.value = g_kabucom_tmp_password
            End If

            'クリックする
            DebugPrint("Login R:004", m_LogFileName)
            objIn = CType(objDom.all.item("submit1"), MSHTML.HTMLInputElement)
            objIn.click()

            ' The login counts as done only once the next page contains "現物株式"; a timeout logs out
            ' and sets timeout_flag.
            If IE_CompleteM(ObjIE_auKabucom, "現物株式", 500, 10) = 1 Then
                Call Logout()
                timeout_flag = 1
                Return False
            End If
            System.Threading.Thread.Sleep(m_option_sleep)


            'URLを取得
            objDom = CType(ObjIE_auKabucom.Document, MSHTML.HTMLDocument)
            Dim Kurl As String = objDom.url

            ' Logout prepends kurlpass to "kabu.co.jp/Members/LogOut.asp", so this value must end
            ' just before the "kabu" host part.
            kurlpass = cutoff(Kurl, "", "kabu", 1, 0, 0)

            DebugPrint("Login R:005", m_LogFileName)
            lngret = InStr(objDom.body.innerHTML, "現物株式")
            If (lngret <> 0) And Not IsDBNull(lngret) Then
                DebugPrint("Login R:006", m_LogFileName)
                Login = True
            Else
                DebugPrint("Login R:007", m_LogFileName)
                Excelを手前に設定()
                DebugMsgBox("カブドットコム証券へのログインに失敗しました｡", MsgBoxStyle.OkOnly, "")
                ClearTmpLogininfo("Kabucom")
                Call Logout()
                Login = False
            End If
        End If

        DebugPrint("Login R:008", m_LogFileName)

        Exit Function
' Any error raised while On Error GoTo L0 is active ends here, clears the temporary login data and
' closes the browser through Logout.
L0:
        On Error GoTo 0
        Login = False
        DebugPrint("Login R:009", m_LogFileName)
        DebugMsgBox("カブドットコム証券へのログインに失敗しました｡", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, "")
        ClearTmpLogininfo("kabucom")
        Call Logout()

    End Function


    Public Sub Logout()

        DebugPrint(Me.GetType.FullName, m_LogFileName)
        timeout_flag = 0

        ' Or and And evaluate every operand, so all three tests always run.
        If ((ObjIE_auKabucom IsNot Nothing) And (Not IsNothing(ObjIE_auKabucom)) And (Not IsDBNull(ObjIE_auKabucom))) Then

            On Error Resume Next


            ObjIE_auKabucom.Navigate(kurlpass & "kabu.co.jp/Members/LogOut.asp", 4)

            ' On a timeout the browser is quit at once, without the usual sleep.
            If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
                timeout_flag = 1
                ObjIE_auKabucom.Quit()
                ObjIE_auKabucom = Nothing
                Exit Sub
            End If
            System.Threading.Thread.Sleep(m_option_sleep)

            ObjIE_auKabucom.Quit()
            System.Threading.Thread.Sleep(m_option_sleep)
            On Error GoTo 0
        End If

        ' Always cleared, so the next Login creates a fresh browser.
        ObjIE_auKabucom = Nothing

    End Sub

End Class
