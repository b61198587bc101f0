' ClassOkasanE の各ジョブ (IClassOkasanE 経由): ブラウザーに触れる前に終わる道と、ページを読めないときの道
Public Class ClassOkasanETests

    Private Shared Function NewOkasan(Optional user As String = "okasan-user") As IClassOkasanE
        Dim okasan As IClassOkasanE = Prepared(New ClassOkasanE, "岡三", user)
        okasan.SetUserInfo(user, "pass", "1234", "")
        Return okasan
    End Function

    <Fact>
    Public Sub Logout_without_user_id_ends_at_once()
        Dim okasan = NewOkasan("")
        okasan.Logout()
        ' An empty user id makes LogoutT end at once with R:000.
        Assert.Equal("ClassOkasanE::LogoutT R:000", okasan.last_message())
    End Sub

    ' 東京以外の市場は、注文画面に進まずに断る
    <Fact>
    Public Sub OrderEntry_refuses_a_market_outside_Tokyo()
        Dim state As String = Nothing
        ' Entry and exit refuse a non-Tokyo market with different texts. Callers matching on OUT状態
        ' must handle both.
        Assert.Equal(-1, NewOkasan().OrderEntry("7203", "名証", 100, "成行", 0, "現物", 0, "", "特定", state))
        Assert.Equal("失敗(市場不正)", state)
    End Sub

    <Fact>
    Public Sub OrderExit_refuses_a_market_outside_Tokyo()
        Dim state As String = Nothing
        ' 大証 on exit gets the longer "東証以外" text, while 名証 on entry got "市場不正".
        Assert.Equal(-1, NewOkasan().OrderExit("7203", "大証", 100, "成行", 0, "制度", 0, "", state))
        Assert.Equal("失敗(東証以外は扱っていません)", state)
    End Sub

    ' 割り当て済みフォームのブラウザーは起動していないので、ページを読むところで例外になる
    <Fact>
    Public Sub OrderAllCancel_reports_failure_when_the_page_cannot_be_read()
        Dim state As String = Nothing
        ' The cancel failure is a plain False with the reason in OUT状態.
        Assert.False(NewOkasan().OrderAllCancel(0, state))
        Assert.StartsWith("予期しないエラーが発生しました。", state)
    End Sub

    <Fact>
    Public Sub GetPositionList_hands_back_the_error_in_OUT状態()
        Dim state As String = Nothing
        ' Failure is an empty string with the error in OUT状態.
        Assert.Equal("", NewOkasan().GetPositionList(state))
        Assert.StartsWith("予期しないエラーが発生しました。", state)
    End Sub

End Class
