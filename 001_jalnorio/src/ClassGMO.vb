' Drives an Internet Explorer COM instance through a broker's single sign-on page so that later
' code can reach the order-history pages under a per-session path. Login reuses the shared
' ObjIE_GMO browser when it still has a document, otherwise it creates one, signs out any earlier
' session, fills the user ID and password fields and clicks the login button. It then reads the
' landing page to decide success, store session_GMO and build the two order-history URLs. Logout
' signs out, quits the browser and clears ObjIE_GMO, and Login calls it on most failure paths.
' Each wait is bounded by IE_CompleteM plus fixed sleeps of m_option_sleep.
Option Compare Text
Option Explicit On
Imports System.Web
Imports mshtml
Imports SHDocVw
Imports System.Runtime.InteropServices
Imports System.Threading

Partial Public Class ClassGMO
    Inherits ClassBase


    ''' <summary>
    ''' Set only when a login succeeds, from the landing page URL. It forms the path segment inside
    ''' m_Shinyou_Url and m_Genbutsu_Url.
    ''' </summary>
    Private Shared session_GMO As String

#Region " インターネット・エクスプローラー・キャッシュクリア処置 "
    'ファイルのキャッシュを削除する
    Private Declare Ansi Function DeleteUrlCacheEntry Lib "wininet.dll" Alias "DeleteUrlCacheEntryA" (ByVal lpszUrlName As String) As UInteger
#End Region

    ''' <summary>
    ''' Login copies these three into the g_gmo_* globals before validating them with
    ''' CheckLogininfo.
    ''' </summary>
    Protected Shared m_userid As String = ""
    Protected Shared m_pass As String = ""
    Protected Shared m_pin As String = ""

    Protected Shared mess As String = ""

    ''' <summary>
    ''' Both URLs are rebuilt on each successful fresh login and keep their old values when a login
    ''' fails.
    ''' </summary>
    Protected Shared m_Genbutsu_Url As String = ""
    Protected Shared m_Shinyou_Url As String = ""

    ' タイムアウト判定フラグ
    Private timeout_flag As Integer

#Region "ログイン処理"
    ''' <summary>
    ''' Returns False on bad credentials, timeout, maintenance notice, missing form fields or an
    ''' unrecognised landing page. It returns True both after a fresh successful login and when a
    ''' live browser already exists, because that path skips the login steps entirely.
    ''' </summary>
    Public Function Login() As Boolean
        On Error GoTo L0

        Dim url As String
        Dim i As Integer
        Dim s_cnt As Integer
        Dim objHTMLInputElement As HTMLInputElement
        Dim objHTMLButtonElement As HTMLButtonElement
        Dim objHTMLDocument As HTMLDocument

#Region "Log & TimeOut Form Hide & Create "
        Call DebugPrint(Me.GetType.FullName, "Log.txt")

        timeout_flag = 0
        DebugPrint("Login   R:000", "Log.txt")

        g_gmo_username = m_userid
        g_gmo_password = m_pass
        g_gmo_pincode = m_pin

        ' Fails before any browser work, so no browser is created for invalid stored credentials.
        If CheckLogininfo("gmo") = False Then
            Login = False
            Exit Function
        End If

        DebugPrint("Login   R:001", "Log.txt")
        ' Default result. The reuse branch below never changes it.
        Login = True

        ' Reading Document on a browser that has been closed can raise an error. Resume Next keeps
        ' that from jumping to L0, and the object is dropped so a new browser is created.
        On Error Resume Next
        If IsNothing(ObjIE_GMO.Document) Then
            ObjIE_GMO = Nothing
        End If

        On Error GoTo L0
        DebugPrint("Login   R:001-0-1", "Log.txt")

        If ObjIE_GMO Is Nothing Or IsDBNull(ObjIE_GMO) Then

            DebugPrint("Login   R:001-1", "Log.txt")
            On Error Resume Next
            ObjIE_GMO = CreateObject("InternetExplorer.application")

            If ObjIE_GMO Is Nothing Or IsDBNull(ObjIE_GMO) Then

                Login = False
                Excelを手前に設定()
                DebugMsgBox("ログインでCreateObject(""InternetExplorer.application"")に失敗しました。接続リセットをお試しください。", vbCritical Or &H40000, "")
                Exit Function
            End If
            On Error GoTo L0

            ObjIE_GMO.Visible = m_option_IeView

            DebugPrint("Login   R:001-2", "Log.txt")
            ' Signing out first makes the login page show the form rather than an existing
            ' session.
            ObjIE_GMO.Navigate("https://sec-sso.click-sec.com/loginweb/sso-logout", 4)
            If IE_CompleteM(ObjIE_GMO, "", 10, 10) = 1 Then
                timeout_flag = 1
                Login = False
                Exit Function
            End If

            Threading.Thread.Sleep(m_option_sleep)

            DebugPrint("Login   R:002", "Log.txt")
            ObjIE_GMO.Navigate("https://sec-sso.click-sec.com/loginweb/", 4)

            If IE_CompleteM(ObjIE_GMO, "", 10, 10) = 1 Then
                timeout_flag = 1
                Login = False
                Exit Function
            End If

            Threading.Thread.Sleep(m_option_sleep)

            On Error Resume Next
            ' If the loop finishes without Exit For, i ends at 11. That is why the test below uses
            ' i > 10 to mean "no document after 10 tries".
            For i = 1 To 10
                DebugPrint("Login   R:002-1", "Log.txt")

                If Not IsNothing(ObjIE_GMO.Document) Then
                    Exit For
                End If
                Threading.Thread.Sleep(m_option_sleep)
            Next i
            On Error GoTo L0

            If i > 10 Then
                Excelを手前に設定()
                DebugMsgBox("エラーが発生しました。接続リセットをお試しください。", vbCritical Or &H40000, "")
                Logout()
                Login = False
                Exit Function
            End If

            objHTMLDocument = ObjIE_GMO.Document

            DebugPrint("Login   R:003", "Log.txt")

            On Error Resume Next
            ' Waits up to 5 sleeps for the user ID label. If it never appears, the code carries on
            ' and relies on the field checks below.
            For i = 1 To 5
                If InStr(objHTMLDocument.body.innerHTML, "ユーザーID", CompareMethod.Text) > 0 Then
                    Exit For
                End If
                Threading.Thread.Sleep(m_option_sleep)
            Next
            On Error GoTo L0
            DebugPrint("Login   R:004", "Log.txt")
            ' A maintenance notice on the login page stops the attempt without calling Logout, so
            ' the browser stays open.
            s_cnt = InStr(objHTMLDocument.body.innerHTML, "メンテナンスのお知らせ", CompareMethod.Text)
            If s_cnt <> 0 And IsDBNull(s_cnt) = False Then

                Excelを手前に設定()
                DebugMsgBox("メンテナンス中のためログインできません。", vbCritical Or &H40000, "")
                Login = False
                Exit Function
            End If

            ' Both form fields must exist before any value is written. Otherwise the casts below
            ' would fail and jump to L0.
            If IsNothing(objHTMLDocument.all.item("j_username")) Then

                Excelを手前に設定()
                DebugMsgBox("エラーが発生しました。接続リセットをお試しください。", vbCritical Or &H40000, "")
                Logout()
                Login = False
                Exit Function

            End If

            DebugPrint("Login   R:005", "Log.txt")

            If IsNothing(objHTMLDocument.all.item("j_password")) Then

                Excelを手前に設定()
                DebugMsgBox("エラーが発生しました。接続リセットをお試しください。", vbCritical Or &H40000, "")
                Logout()
                Login = False
                Exit Function

            End If

            DebugPrint("Login   R:006", "Log.txt")

            objHTMLInputElement = objHTMLDocument.all.item("j_username")
            objHTMLInputElement.value = g_gmo_username

            objHTMLInputElement = objHTMLDocument.all.item("j_password")
            objHTMLInputElement.value = g_gmo_password

            ' An empty main credential is replaced by the temporary one. For example, an empty
            ' g_gmo_username fills the field from g_gmo_tmp_username instead.
            If IsNothing(g_gmo_username) = True Or g_gmo_username = "" Then
                objHTMLInputElement = objHTMLDocument.all.item("j_username")
                objHTMLInputElement.value = g_gmo_tmp_username
            End If

            If IsNothing(g_gmo_password) = True Or g_gmo_password = "" Then
                objHTMLInputElement = objHTMLDocument.all.item("j_password")
                objHTMLInputElement.value = g_gmo_tmp_password
            End If


            If IE_CompleteM(ObjIE_GMO, "", 10, 10) = 1 Then
                timeout_flag = 1
                Login = False
                Exit Function
            End If

            Threading.Thread.Sleep(m_option_sleep)

            ' Only the first button whose name is LoginForm is clicked. If none matches, nothing
            ' is submitted and the landing-page checks below decide the result.
            For Each objHTMLButtonElement In objHTMLDocument.getElementsByTagName("button")
                'name属性が"LoginForm"の
                'ボタンを探す
                If objHTMLButtonElement.name = "LoginForm" Then
                    objHTMLButtonElement.click()
                    DebugPrint("Login   R:0061", "Log.txt")
                    Exit For
                End If
            Next
            Threading.Thread.Sleep(m_option_sleep)

            ' Uses a much larger first argument than the other waits, giving the post-login
            ' redirect more time.
            If IE_CompleteM(ObjIE_GMO, "", 500, 10) = 1 Then
                timeout_flag = 1
                Login = False
                Exit Function
            End If

            Threading.Thread.Sleep(m_option_sleep)

            DebugPrint("Login   R:007", "Log.txt")

            On Error Resume Next
            ' Document is re-read on each pass because the submit replaced the page that
            ' objHTMLDocument held.
            For i = 1 To 10
                DebugPrint("Login   R:008", "Log.txt")

                objHTMLDocument = ObjIE_GMO.Document
                If Not IsNothing(objHTMLDocument.body) Then
                    Exit For
                End If
                Threading.Thread.Sleep(m_option_sleep)
            Next
            On Error GoTo L0

            If i > 10 Then

                Excelを手前に設定()
                DebugMsgBox("エラーが発生しました。接続リセットをお試しください。", vbCritical Or &H40000, "")
                Logout()
                Login = False
                Exit Function

            End If

            ' Success is judged only by the word for stocks appearing anywhere in the landing page
            ' markup.
            s_cnt = InStr(objHTMLDocument.body.outerHTML, "株式", CompareMethod.Text)
            If s_cnt <> 0 And IsDBNull(s_cnt) = False Then
                DebugPrint("Login   R:008", "Log.txt")

                Login = True

                url = objHTMLDocument.url

                ' Takes the path segment after the site prefix of the landing URL and keeps it for
                ' the history URLs.
                session_GMO = cutoff(url, "https://kabu.click-sec.com/", "/", 1, 0, 0)

                m_Shinyou_Url = "https://kabu.click-sec.com/" & session_GMO & "/kabu/findOrderHistories.do"
                m_Genbutsu_Url = "https://kabu.click-sec.com/" & session_GMO & "/kabu/findOrderHistories.do"


            Else
                DebugPrint("Login   R:009", "Log.txt")
                ' A confirmation notice clears the temporary credentials but skips Logout, leaving
                ' the page open for the user to work through.
                s_cnt = InStr(objHTMLDocument.body.innerHTML, "ご確認をお願いいたします", CompareMethod.Text)
                If s_cnt <> 0 And IsDBNull(s_cnt) = False Then


                    Excelを手前に設定()
                    DebugMsgBox("ご確認事項があります。すべて確認を行なった後、「接続リセット」を行なってください。", vbCritical Or &H40000, "")
                    ClearTmpLogininfo("GMO")
                Else
                    Excelを手前に設定()
                    DebugMsgBox("GMOクリック証券へのログインに失敗しました｡", vbCritical Or &H40000, "")
                    ClearTmpLogininfo("GMO")

                    Logout()

                End If
                Login = False
            End If


        Else
            DebugPrint("Login   R:001-0-2", "Log.txt")
        End If
#End Region

        On Error GoTo 0

        DebugPrint("Login   R:010", "Log.txt")

        Exit Function

' Any untrapped error lands here: it reports failure, clears the temporary credentials and tears
' the browser down through Logout.
L0:
        On Error GoTo 0

        DebugPrint("Login R:011", "Log.txt")
        Login = False

        Excelを手前に設定()
        DebugMsgBox("GMOクリック証券へのログインに失敗しました｡", vbCritical Or &H40000, "")

        ClearTmpLogininfo("GMO")

        Logout()

    End Function


#End Region

#Region "ログアウト"
    ''' <summary>
    ''' Safe to call with no browser, since it then only clears ObjIE_GMO. Login calls it after most
    ''' failures.
    ''' </summary>
    Public Sub Logout()
        Call DebugPrint(Me.GetType.FullName, "Log.txt")


        DebugPrint("Logout R:001", "Log.txt")

        ' Errors during sign-out are ignored under Resume Next so that Quit and the final reset
        ' still run.
        If Not ObjIE_GMO Is Nothing And Not IsNothing(ObjIE_GMO) And Not IsDBNull(ObjIE_GMO) Then

            DebugPrint("Logout R:002", "Log.txt")
            On Error Resume Next

            ObjIE_GMO.Navigate("https://sec-sso.click-sec.com/loginweb/sso-logout", 4)
            ' On a sign-out timeout the browser is quit and released at once, skipping the sleeps.
            If IE_CompleteM(ObjIE_GMO, "", 10, 10) = 1 Then
                ObjIE_GMO.Quit()
                ObjIE_GMO = Nothing
                Exit Sub
            End If

            Threading.Thread.Sleep(m_option_sleep)

            DebugPrint("Logout R:003", "Log.txt")
            ObjIE_GMO.Quit()
            Threading.Thread.Sleep(m_option_sleep)
            DebugPrint("Logout R:004", "Log.txt")

            On Error GoTo 0
        End If

        DebugPrint("Logout R:005", "Log.txt")
        ' Cleared on every path through the sub, so the next Login always creates a fresh browser.
        ObjIE_GMO = Nothing

    End Sub
#End Region


    ''' <summary>
    ''' VB upper bounds are inclusive, so this holds 10001 rows of 18 columns, and OutTbl holds
    ''' 10001 rows of 12.
    ''' </summary>
    Private meisai(10000, 17) As String 'フリーアクセス取引履歴 他1
    Private OutTbl(10000, 11) As String

End Class
