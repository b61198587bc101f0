' ClassMatsuiE の各ジョブ (IClassMatsuiE 経由): ブラウザーに触れる前に終わる道と、ページを読めないときの道
Public Class ClassMatsuiETests

    Private Shared Function NewMatsui(Optional user As String = "matsui-user") As IClassMatsuiE
        Dim matsui As IClassMatsuiE = Prepared(New ClassMatsuiE, "松井", user)
        matsui.SetUserInfo(user, "pass", "1234", "")
        Return matsui
    End Function

    <Fact>
    Public Sub Logout_without_user_id_ends_at_once()
        Dim matsui = NewMatsui("")
        matsui.Logout()
        ' An empty user id makes LogoutT end at once with R:000.
        Assert.Equal("ClassMatsuiE::LogoutT R:000", matsui.last_message())
    End Sub

    ' 信用の返済は市場で建玉を探すので、市場のない返済は建玉一覧を開く前に断る
    <Fact>
    Public Sub OrderExit_refuses_a_margin_exit_without_market()
        Dim state As String = Nothing
        ' Only the -1 is checked. A 現物 exit without a market is not covered.
        Assert.Equal(-1, NewMatsui().OrderExit("7203", "", 100, "成行", 0, "制度", 0, 0, 0, "", state))
    End Sub

    ' 割り当て済みフォームのブラウザーは起動していないので、ページを読むところで例外になる
    <Fact>
    Public Sub OrderEntry_reports_an_unknown_outcome_when_the_page_cannot_be_read()
        Dim state As String = Nothing
        ' A page failure gives -2, which keeps it apart from the -1 of refused input.
        Assert.Equal(-2, NewMatsui().OrderEntry("7203", "東証", 100, "成行", 0, "現物", 0, "", 0, 0, 0, 0, "", "", "特定", state))
        Assert.StartsWith("予期しないエラーが発生しました。", state)
    End Sub

    <Fact>
    Public Sub OrderAllCancel_reports_failure_when_the_page_cannot_be_read()
        Dim state As String = Nothing
        ' The cancel failure is a plain False with the reason in OUT状態.
        Assert.False(NewMatsui().OrderAllCancel(0, state))
        Assert.StartsWith("予期しないエラーが発生しました。", state)
    End Sub

End Class
