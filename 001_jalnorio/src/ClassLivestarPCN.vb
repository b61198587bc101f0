' Signs in to a brokerage web account by driving Internet Explorer through COM automation, and
' closes that session again. Login copies the shared credentials into globals and validates them,
' then reuses a live browser or starts a new one. A new browser loads the login page, gets the
' account and password inputs filled, has the submit button clicked, and the resulting page text
' decides success. Logout quits the browser and clears the shared reference, so the next Login
' starts a new browser. Option Compare Text makes the string comparisons below, such as m_userid =
' "", case-insensitive.
Option Compare Text

Imports System.Runtime.InteropServices
Imports System.Web
Imports Microsoft.Web.WebView2.Core

Imports Excel = Microsoft.Office.Interop.Excel

Imports Conv = jalnorio.class_text

Partial Public Class ClassLivestarPCN
    Inherits ClassBase

    ''' <summary>
    ''' Set to 1 when a page wait times out and to 0 when a page fails for another reason; both
    ''' Login and Logout reset it first.
    ''' </summary>
    Dim timeout_flag As Integer
    ''' <summary>
    ''' Set to 1 only when the page after sign-in shows the important-notice confirmation; Login
    ''' resets it, Logout does not.
    ''' </summary>
    Dim 重要事項_flag As Integer
    '------------------------------------------------------------------------------
    Dim livestar_top As String
    Dim ret As Integer
    '------------------------------------------------------------------------------
    <DllImport("wininet.dll", EntryPoint:="DeleteUrlCacheEntryA", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Shared Function DeleteUrlCacheEntry(<[In]> <MarshalAs(UnmanagedType.LPStr)> ByVal lpszUrlName As String) As UInteger
    End Function

    ''' <summary>
    ''' Shared by all instances; when m_userid or m_pass is empty, Login types the temporary
    ''' credentials instead.
    ''' </summary>
    Protected Shared m_userid As String = ""
    Protected Shared m_pass As String = ""
    Protected Shared m_pin As String = ""

    Protected Shared mess As String = ""

    Protected Shared m_Genbutsu_Url As String = ""
    Protected Shared m_Shinyou_Url As String = ""

    Dim meisai(10000, 17) As String
    Dim OutTbl(10000, 11) As String


    Dim start_tick As Int32

    Public Function Login() As Boolean
        On Error GoTo Label_Error

        DebugPrint(Me.GetType().FullName, "Log.txt")

        'IEの自動化に必要なタイムアウトエラー発生を示す変数（グローバル変数）を初期化する。
        timeout_flag = 0
        '重要事項
        重要事項_flag = 0

        DebugPrint("Login   R:000", "Log.txt")

        'ユーザー名、パスワードセット
        g_livestar_username = m_userid
        g_livestar_password = m_pass
        g_livestar_pincode = m_pin

        'ユーザー名、パスワードチェック
        If CheckLogininfo("livestar") = False Then
            g_is_exec = False

            Return False

        End If

        DebugPrint("Login   R:001", "Log.txt")

        ' Set early so that, when a browser session already exists, the whole sign-in block is
        ' skipped and Login reports success without signing in again.
        Login = True

        ' Reading Document on a dead browser may raise an error, which is ignored here; a Nothing
        ' document marks a leftover browser, which is dropped so a fresh one is created below.
        On Error Resume Next
            If IsNothing(ObjIE_livestarPCN.Document) = True Then
                '正常に切断されずにＩＥが残っている場合一旦閉じる
            ObjIE_livestarPCN = Nothing
        End If
        On Error GoTo Label_Error

        If (ObjIE_livestarPCN Is Nothing) Or (IsDBNull(ObjIE_livestarPCN)) Then

            ' With Resume Next active, a CreateObject failure does not reach Label_Error, so the
            ' result is checked directly and Login returns False.
            On Error Resume Next
            '新規にIEを立ち上げる(20161128)
            ObjIE_livestarPCN = CType(CreateObject("InternetExplorer.application", ""), SHDocVw.InternetExplorer)

            If IsDBNull(ObjIE_livestarPCN) = True Or ObjIE_livestarPCN Is Nothing = True Then
                '値が開放されてない状態をなくす
                Login = False

                Excelを手前に設定()

                DebugMsgBox("ログインでCreateObject(""InternetExplorer.application"")に失敗しました。接続リセットをお試しください。", vbCritical + vbMsgBoxSetForeground, "")

                Exit Function
            End If

            On Error GoTo Label_Error

            'ログインする
            '-------------------------------------------------------------------

            ObjIE_livestarPCN.Visible = m_option_ieview

            DebugPrint("Login   R:002", "Log.txt")

            Dim ret As Integer

            ObjIE_livestarPCN.Navigate("https://snt01.sbineotrade.jp/webbroker3/44/pc/WEB3AccountLogin.jsp", 4)

            '画面が遷移するまでの間、ウェイトをかける
            ret = IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000)

            ' As handled here, IE_CompleteL returns 1 on timeout and 2 on another failure; any
            ' other value lets the sign-in continue.
            If ret = 1 Then
                'タイムアウトエラーが発生した場合
                DebugMsgBox("ログイン画面の表示でタイムアウトが発生しました。", vbCritical + vbMsgBoxSetForeground, "")
                timeout_flag = 1
                Return False
            ElseIf ret = 2 Then
                DebugMsgBox("ログイン画面の表示に失敗しました。", vbCritical + vbMsgBoxSetForeground, "")
                timeout_flag = 0
                Return False
            End If

            Threading.Thread.Sleep(m_option_sleep)

            DebugPrint("Login   R:003", "Log.txt")

            Dim d As MSHTML.HTMLDocument
            d = ObjIE_livestarPCN.Document

            DebugPrint("Login   R:004", "Log.txt")

            ''メッセージを取得
            Dim t0 As Integer
            Dim body As MSHTML.HTMLBody
            body = d.body
            ' A maintenance notice on the login page aborts the run, clears any temporary
            ' credentials and closes the browser.
            t0 = InStr(body.innerHTML, "システムメンテナンスのご案内", vbTextCompare)
            If (t0 <> 0) And (Not IsNothing(t0)) Then
                'システムメンテナンス中
                Excelを手前に設定()
                DebugMsgBox("システムメンテナンス中のため処理を中断します｡", vbCritical + vbMsgBoxSetForeground, "")

                ''仮ユーザー名、パスワードが使用されていた場合、削除する
                Call ModuleUnion.ClearTmpLogininfo("livestar")
                Logout()

                Return False
            End If

            '"--- テキストボックスに値を設定 ------------------------------------------"
            Dim To_As_Link As MSHTML.HTMLInputElement
            ' The loop stops at the password input, so an account input placed after it in the
            ' page would stay empty.
            For Each To_As_Link In d.getElementsByTagName("input")
                If To_As_Link.name = "aa_accdcd" And To_As_Link.type = "text" Then
                    If IsNothing(m_userid) = True Or m_userid = "" Then
                        To_As_Link.value = g_livestar_tmp_username
                    Else
                        To_As_Link.value = m_userid
                    End If
                End If
                If To_As_Link.name = "lg_pw" And To_As_Link.type = "password" Then
                    If IsNothing(m_pass) = True Or m_pass = "" Then
                        To_As_Link.value = g_livestar_tmp_password
                    Else
                        To_As_Link.value = m_pass
                    End If
                    Exit For
                End If
            Next
            '"------------------------------------------ ログインボタンをクリック ---"
            For Each To_As_Link In d.getElementsByTagName("input")
                ' Only the first input with id "exec" is clicked, which submits the form.
                If To_As_Link.id = "exec" Then
                    To_As_Link.click()
                    Exit For
                End If
            Next

            '画面が遷移するまでの間、ウェイトをかける
            ret = IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000)

            If ret = 1 Then
                'タイムアウトエラーが発生した場合
                DebugMsgBox("ログイン画面でタイムアウトが発生しました。", vbCritical + vbMsgBoxSetForeground, "")
                timeout_flag = 1
                Return False
            ElseIf ret = 2 Then
                ' A result of 2 after submitting gets one more wait; only a second timeout or
                ' failure aborts the sign-in.
                ret = IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000)
                If ret = 1 Then
                    'タイムアウトエラーが発生した場合
                    DebugMsgBox("ライブスター証券へのログインでタイムアウトが発生しました。", vbCritical + vbMsgBoxSetForeground, "")
                    timeout_flag = 1
                    Return False
                ElseIf ret = 2 Then
                    DebugMsgBox("ライブスター証券へのログインに失敗しました｡", vbCritical + vbMsgBoxSetForeground, "")
                    timeout_flag = 0
                    Return False
                End If
                '-----------------------------------------------------------------------
                Threading.Thread.Sleep(m_option_sleep)
            End If

            ' On the retry path this is the second sleep, so the page gets two sleep intervals
            ' before it is read.
            Threading.Thread.Sleep(m_option_sleep)
            '-----------------------------------------------------------------------
            DebugPrint("Login   R:005", "Log.txt")
            ' The document is read again because the navigation after the click replaced the one
            ' read before it.
            d = ObjIE_livestarPCN.Document

            '重要事項
            t0 = InStr(d.body.innerHTML, "重要事項確認画面", vbTextCompare)
            ' The important-notice page needs confirmation by the user, so the session is closed
            ' and the flag lets the caller tell this case apart from other failures.
            If (t0 <> 0) And (Not IsNothing(t0)) Then
                DebugPrint("Login   R:005-1", "Log.txt")
                重要事項_flag = 1
                Logout()
                Return False
            End If


            '----------------------------
            t0 = InStr(d.body.innerHTML, "お客様へのご連絡", vbTextCompare)
            ' This text on the page after sign-in is the only success test; any other page is
            ' treated as a failed sign-in.
            If (t0 <> 0) And (Not IsNothing(t0)) Then
                DebugPrint("Login   R:006", "Log.txt")
                Login = True
            Else
                DebugPrint("Login   R:0072", "Log.txt")
                Dim t As String = ""
                ' If the error_display element is missing, the lookup error is ignored, t stays ""
                ' and the generic message is shown.
                On Error Resume Next
                t = d.getElementById("error_display").innerText
                On Error GoTo Label_Error

                If t <> "" Then
                    DebugMsgBox("ライブスター証券へのログインに失敗しました｡" & vbCrLf & t, vbCritical + vbMsgBoxSetForeground, "")
                Else
                    DebugMsgBox("ライブスター証券へのログインに失敗しました｡", vbCritical + vbMsgBoxSetForeground, "")
                End If
                Logout()
                Return False
            End If
        End If

        DebugPrint("Login   R:008", "Log.txt")

        Exit Function

Label_Error:
        ' Turning error trapping off first means that an error raised during cleanup goes to the
        ' caller and does not re-enter this handler.
        On Error GoTo 0
        DebugPrint("Login   R:009", "Log.txt")

        DebugMsgBox("ライブスター証券へのログインに失敗しました｡", vbCritical + vbMsgBoxSetForeground, "")

        Call ModuleUnion.ClearTmpLogininfo("livestar")
        Login = False

        Logout()

    End Function

    ''' <summary>
    ''' Waits for the current page to finish, quits the browser and clears the shared reference;
    ''' errors are ignored so a half-closed browser is still released.
    ''' </summary>
    Public Sub Logout()
        DebugPrint(Me.GetType().FullName, "Log.txt")

        'IEの自動化に必要なタイムアウトエラー発生を示す変数（グローバル変数）を初期化する。
        timeout_flag = 0


        'ログアウトする
        If ObjIE_livestarPCN IsNot Nothing And Not IsNothing(ObjIE_livestarPCN) And Not IsDBNull(ObjIE_livestarPCN) Then
            On Error Resume Next
            ' The wait result is ignored; it only gives a pending navigation time to finish before
            ' Quit.
            IE_CompleteL(ObjIE_livestarPCN, 確認文, 10, 10000)
            If ObjIE_livestarPCN IsNot Nothing Then
                ObjIE_livestarPCN.Quit()
            End If
            Threading.Thread.Sleep(m_option_sleep)
            On Error GoTo 0
        End If

        ' The reference is cleared even when Quit failed or no browser existed, so the next Login
        ' creates a new one.
        ObjIE_livestarPCN = Nothing

    End Sub

   End Class
