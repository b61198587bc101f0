' Internet Explorer 世代のクラス: IE の代役 (stubs/InternetExplorer) の上で、ページが目印を出さないときの道と入力チェック
Public Class IEClassTests

    Public Sub New()
        g_debugmsgbox_pupupdisable = True
    End Sub

    ' 代役のページにはログイン欄がないので、ログインは失敗しブラウザーを閉じる
    <Fact>
    Public Sub Okasan_Login_fails_on_a_page_without_the_login_form()
        Dim okasan As New ClassOkasan
        okasan.SetUserInfo("okasan-user", "pass", "1234")
        Assert.False(okasan.Login())
        Assert.Null(ObjIE_okasan)
    End Sub

End Class
