' Drives an Internet Explorer instance through COM to sign in to a brokerage web site, and closes
' that browser again. Login either reuses the shared browser in ObjIE_smbc while it still has a
' document, or creates a new one. It then opens the login page, fills the account and password
' fields from the shared or temporary credentials, submits the form, and judges the result by text
' in the returned page. On success it follows the trading link, stores that page's address in
' top_url and calls order_confirm. Failures show a message box and set ErrCD, and Logout quits the
' browser.
Option Compare Text
Imports SHDocVw
Imports MSHTML
Imports System.Runtime.InteropServices
Partial Public Class ClassSmbc
    Inherits ClassBase

    Private Declare Function DeleteUrlCacheEntry Lib "wininet.dll" Alias "DeleteUrlCacheEntryA" (ByVal lpszUrlName As String) As UInteger

    Private Declare Function SelectIeTab Lib "IeTabCtrl.dll" (ByVal hWnd As Long, ByVal Index As Long) As Long

    Private Shared top_url As String
    Private inisw As Integer = 1
    Private ErrCD As Integer
    ''' <summary>
    ''' Upper bounds are inclusive in Visual Basic, so meisai has 10001 rows of 18 columns and
    ''' OutTbl has 10001 rows of 12.
    ''' </summary>
    Private meisai(10000, 17) As String
    Private OutTbl(10000, 11) As String
    Private 現物SW As Integer = 0
    Private 信用SW As Integer = 0
    ''' <summary>
    ''' Each of these tables holds 1001 entries, indexed 0 to 1000.
    ''' </summary>
    Private C_tbl(1000) As String
    Private M_tbl(1000) As String
    Private BS_tbl(1000) As String
    Private k_tbl(1000) As String
    Private S_tbl(1000) As Integer
    Private URL_tbl(1000) As String
    Private tmax As Integer = 0
    Private start_tick As Long = 0
    Private ret As Integer
    Private errsw As Integer

    ''' <summary>
    ''' These are Shared, so every instance sees the same credentials. Login copies them into the
    ''' g_smbc_ globals before CheckLogininfo validates them.
    ''' </summary>
    Protected Shared m_userid As String = ""
    Protected Shared m_pass As String = ""
    Protected Shared m_pin As String = ""
    Protected Shared mess As String = ""
    Protected Shared m_Genbutsu_Url As String = ""
    Protected Shared m_Shinyou_Url As String = ""

    Public Function Login() As Boolean
        On Error GoTo L0
        DebugPrint(Me.GetType.FullName, "Log.txt")
        start_tick = DateTime.Now.Ticks
        ' ErrCD values used here are 0 for none, 1 for timeout, 2 for a page or site failure, 3
        ' for rejected or missing login data, and 9 for browser creation or unexpected errors.
        ErrCD = 0

        DebugPrint("Login   R:000 " & intrvl(), "Log.txt")

        ''ユーザーIDをグローバルにコピー
        g_smbc_username = m_userid
        ''パスワードをグローバルにコピー
        g_smbc_password = m_pass
        ''ピンコードをグローバルにコピー
        g_smbc_pincode = m_pin

        ' Missing login information stops the attempt before any browser work and also clears
        ' g_is_exec.
        If Not CheckLogininfo("smbc") Then
            g_is_exec = False
            ErrCD = 3
            Login = False
            Exit Function
        End If

        DebugPrint("Login   R:001 " & intrvl(), "Log.txt")

        Login = True

        ' Reading Document on a browser that has been closed can raise an error. Errors are
        ' ignored here so that such a browser is dropped and recreated below.
        On Error Resume Next

        If IsNothing(ObjIE_smbc.Document) Then
            DebugPrint("Login   R:001-1 " & intrvl(), "Log.txt")
            ObjIE_smbc = Nothing
        End If

        On Error GoTo L0

        ' When a usable browser remains, the whole sign-in block is skipped and Login returns
        ' True, reusing the existing session.
        If ObjIE_smbc Is Nothing Or IsDBNull(ObjIE_smbc) Then
            DebugPrint("Login   R:001-2 " & intrvl(), "Log.txt")

            On Error Resume Next
            ObjIE_smbc = CreateObject("InternetExplorer.application")

            ' A failed CreateObject is only noticed here because errors are being ignored. The
            ' user is told to try a connection reset.
            If IsDBNull(ObjIE_smbc) Then
                DebugPrint("Login   R:001-3 " & intrvl(), "Log.txt")
                Login = False
                ErrCD = 9

                Excelを手前に設定()
                DebugMsgBox("ログインでCreateObject(""InternetExplorer.application"")に失敗しました。接続リセットをお試しください。",
                             vbCritical + vbMsgBoxSetForeground + CType(&H40000, MsgBoxStyle))
                Exit Function
            End If

            On Error GoTo L0

            DebugPrint("Login   R:002 " & intrvl(), "Log.txt")

            '操作中のIEを表示する対応
            ObjIE_smbc.Visible = m_option_ieview


            ObjIE_smbc.Navigate("https://trade.smbcnikko.co.jp/Login/0/login/ipan_web/hyoji/", 4)

            ' An IE_CompleteL result of 1 is handled as a timeout and 2 as a failure. Other values
            ' continue. Only this first timeout also calls Logout to quit the browser; later
            ' failures just drop the reference.
            ret = IE_CompleteL(ObjIE_smbc, 確認文, 10, 10000)
            If ret = 1 Then
                '時間切が発生
                DebugPrint("Login   R:002-1 " & intrvl(), "Log.txt")
                DebugMsgBox("ログイン画面表示でタイムアウトが発生しました。", vbCritical + CType(&H40000, MsgBoxStyle))
                ClearTmpLogininfo("smbc")
                Logout()
                ErrCD = 1
                Login = False
                Exit Function
            ElseIf ret = 2 Then
                DebugPrint("Login   R:002-2 " & intrvl(), "Log.txt")
                DebugMsgBox("ログイン画面の表示に失敗しました。", vbCritical + CType(&H40000, MsgBoxStyle))
                ErrCD = 2
                ObjIE_smbc = Nothing
                Login = False
                Exit Function
            End If

            Threading.Thread.Sleep(m_option_sleep)

            Dim ihtml As MSHTML.HTMLDocument
            Dim fname As MSHTML.HTMLAnchorElement
            Dim iText As MSHTML.HTMLInputElement
            Dim i As Integer

            ihtml = ObjIE_smbc.Document

            DebugPrint("Login   R:003 " & intrvl(), "Log.txt")
            On Error Resume Next
            ' Polls up to five times, sleeping between tries, until the koza1 lookup returns
            ' something. Lookup errors are ignored.
            For i = 1 To 5
                If Not IsNothing(ihtml.getElementsByName("koza1")) Then
                    Exit For
                End If
                Threading.Thread.Sleep(m_option_sleep)
            Next

            On Error GoTo L0
            DebugPrint("Login   R:004 " & intrvl(), "Log.txt")

            ' Example: the user id "123-4567890" puts "123" in koza1. InStr finds the hyphen at 4,
            ' so koza2 gets Mid from position 5 with length 11 - 4 = 7, which is "4567890".
            ' Without a hyphen koza2 is left untouched. An empty shared id or password falls back
            ' to the temporary values.
            For Each iText In ihtml.getElementsByTagName("input")
                If iText.name = "koza1" Then
                    If IsNothing(m_userid) Or m_userid = "" Then
                        iText.value = Left(g_smbc_tmp_username, 3)
                    Else
                        iText.value = Left(m_userid, 3)
                    End If
                End If
                If iText.name = "koza2" Then
                    If IsNothing(m_userid) Or m_userid = "" Then
                        Dim ip As Object
                        ip = InStr(g_smbc_tmp_username, "-")
                        If ip <> 0 Then
                            iText.value = Mid(g_smbc_tmp_username, ip + 1, Len(g_smbc_tmp_username) - ip)
                        End If
                    Else
                        Dim ip As Object
                        ip = InStr(m_userid, "-")
                        If ip <> 0 Then
                            iText.value = Mid(m_userid, ip + 1, Len(m_userid) - ip)
                        End If
                    End If

                End If
                If iText.name = "passwd" Then
                    If IsNothing(m_pass) Or m_pass = "" Then
                        iText.value = g_smbc_tmp_password
                    Else
                        iText.value = m_pass
                    End If
                    ' The scan stops at passwd, so only fields that come before it in document
                    ' order get filled.
                    Exit For
                End If
            Next

            DebugPrint("Login   R:005 " & intrvl(), "Log.txt")

            ' Submits the form by clicking the first input whose alt text is ログイン.
            For Each iText In ihtml.getElementsByTagName("input")
                If iText.alt = "ログイン" Then
                    iText.click()
                    Exit For
                End If
            Next

            ret = IE_CompleteL(ObjIE_smbc, 確認文, 10, 10000)
            If ret = 1 Then
                '時間切が発生
                DebugPrint("Login   R:005-1 " & intrvl(), "Log.txt")
                ErrCD = 1
                DebugMsgBox("ログイン処理でタイムアウトが発生しました。", vbCritical + CType(&H40000, MsgBoxStyle))
                ClearTmpLogininfo("smbc")
                ObjIE_smbc = Nothing
                Login = False
                Exit Function
            ElseIf ret = 2 Then
                DebugPrint("Login   R:005-2 " & intrvl(), "Log.txt")
                DebugMsgBox("ログイン処理に失敗しました｡", vbCritical + CType(&H40000, MsgBoxStyle))
                ErrCD = 2
                ObjIE_smbc = Nothing
                Login = False
                Exit Function
            End If

            Threading.Thread.Sleep(m_option_sleep)
            ' The document is read again because the submit loaded a new page.
            ihtml = ObjIE_smbc.Document

            DebugPrint("Login   R:006 " & intrvl(), "Log.txt")

            ' Finding the account-number label counts as success. Otherwise the page text selects
            ' the error message and code, and an unmatched page is reported as an unsupported
            ' course.
            If InStr(ihtml.body.outerHTML, "口座番号：", vbTextCompare) <> 0 Then
                DebugPrint("Login   R:006-1 " & intrvl(), "Log.txt")
                Login = True
            Else
                Excelを手前に設定()
                If InStr(ihtml.body.outerHTML, "支店コード、口座番号またはパスワードに誤りがあります", vbTextCompare) <> 0 Then
                    DebugPrint("Login   R:006-2 " & intrvl(), "Log.txt")
                    ErrCD = 3
                    DebugMsgBox("支店コード、口座番号またはパスワードに誤りがあります", vbCritical + CType(&H40000, MsgBoxStyle))
                ElseIf InStr(ihtml.body.outerHTML, "システムメンテナンスのため、現在、本サービスをご利用いただくことができません", vbTextCompare) <> 0 Then
                    DebugPrint("Login   R:006-3 " & intrvl(), "Log.txt")
                    ErrCD = 2
                    DebugMsgBox("システムメンテナンスのため利用不可", vbCritical + CType(&H40000, MsgBoxStyle))
                Else
                    DebugPrint("Login   R:006-4 " & intrvl(), "Log.txt")
                    DebugMsgBox("当ツールはダイレクトコース専用です。", vbCritical + CType(&H40000, MsgBoxStyle))
                    ErrCD = 2
                End If
                ClearTmpLogininfo("smbc")
                ObjIE_smbc = Nothing
                Login = False
                Exit Function
            End If

            DebugPrint("Login   R:007 " & intrvl(), "Log.txt")

            ' A second check requires the logout button image path to appear in the page. Any
            ' nonzero InStr position counts as true.
            ret = InStr(ihtml.body.innerHTML, "/rsc/image/header/btn_logout_off.gif", vbTextCompare)
            If ret Then
                Login = True
                ' Clicks the first link whose inner HTML contains お取引 to reach the trading page.
                For Each fname In ihtml.getElementsByTagName("a")
                    Dim hr As String
                    hr = fname.href
                    If InStr(fname.innerHTML, "お取引", vbTextCompare) > 0 Then
                        fname.click()
                        Exit For
                    End If
                Next

                ret = IE_CompleteL(ObjIE_smbc, 確認文, 10, 10000)
                If ret = 1 Then
                    '時間切が発生
                    DebugPrint("Login   R:007-1 " & intrvl(), "Log.txt")
                    ErrCD = 1
                    DebugMsgBox("ログイン処理でタイムアウトが発生しました。", vbCritical + CType(&H40000, MsgBoxStyle))
                    ClearTmpLogininfo("smbc")
                    ObjIE_smbc = Nothing
                    Login = False
                    Exit Function
                ElseIf ret = 2 Then
                    DebugPrint("Login   R:007-2 " & intrvl(), "Log.txt")
                    DebugMsgBox("ログイン処理に失敗しました｡", vbCritical + CType(&H40000, MsgBoxStyle))
                    ErrCD = 2
                    ObjIE_smbc = Nothing
                    Login = False
                    Exit Function
                End If

                Threading.Thread.Sleep(m_option_sleep)
                ihtml = ObjIE_smbc.Document

                ' top_url is Shared, so the address of the trading page is kept for all instances
                ' before order_confirm runs.
                top_url = ihtml.url

                Call order_confirm()

            Else
                DebugPrint("Login   R:007-3 " & intrvl(), "Log.txt")
                Excelを手前に設定()

                DebugMsgBox("ログインに失敗しました｡", vbCritical + CType(&H40000, MsgBoxStyle))
                ClearTmpLogininfo("smbc")
                ObjIE_smbc = Nothing
                ErrCD = 2
                Login = False
                Exit Function
            End If

        End If

        ' Reached both after a fresh sign-in and when an existing browser is reused.
        DebugPrint("Login   R:008 " & intrvl(), "Log.txt")

        Login = True

        On Error GoTo 0
        Exit Function

' Handler for unexpected errors raised while On Error GoTo L0 is active. It discards the browser
' and the temporary login data.
L0:
        DebugPrint("Login   R:009 " & intrvl(), "Log.txt")
        DebugMsgBox("ログイン処理でシステムエラーが発生しました｡", vbCritical + CType(&H40000, MsgBoxStyle))
        ClearTmpLogininfo("smbc")
        ObjIE_smbc = Nothing
        ErrCD = 9
        Login = False
        On Error GoTo 0

    End Function


    ''' <summary>
    ''' Quits the shared browser if one is held, ignoring errors from a browser that is already
    ''' gone, and waits m_option_sleep. It always clears ObjIE_smbc, so the next Login creates a
    ''' fresh instance.
    ''' </summary>
    Public Sub Logout()

        DebugPrint(Me.GetType.FullName, "Log.txt")

        ErrCD = 0

        '処理中の初期化処理
        If Not ObjIE_smbc Is Nothing And Not IsNothing(ObjIE_smbc) And Not IsDBNull(ObjIE_smbc) Then
            On Error Resume Next
            ObjIE_smbc.Quit()       'IEを終了する
            Threading.Thread.Sleep(m_option_sleep)
            On Error GoTo 0
        End If
        ObjIE_smbc = Nothing
    End Sub

End Class
