' ClassRakutenE の各ジョブ (IClassRakutenE 経由): ブラウザーに触れる前に終わる道と、ページを読めないときの道
Public Class ClassRakutenETests

    Private Shared Function NewRakuten(Optional user As String = "rakuten-user") As IClassRakutenE
        Dim rakuten As IClassRakutenE = Prepared(New ClassRakutenE, "楽天", user)
        rakuten.SetUserInfo(user, "pass", "1234", "")
        Return rakuten
    End Function

    <Fact>
    Public Sub Logout_without_user_id_ends_at_once()
        Dim rakuten = NewRakuten("")
        rakuten.Logout()
        ' An empty user id makes LogoutT end at once with R:000.
        Assert.Equal("ClassRakutenE::LogoutT R:000", rakuten.last_message())
    End Sub

    <Theory>
    <InlineData("7203", "東証", 100, "逆指", "単元未満株", 0, "失敗(単元未満株は指値/成行のみ有効)")>
    <InlineData("7203", "東証", 0, "成行", "現物", -1, "エラー(株数が0)")>
    <InlineData("72030", "東証", 100, "成行", "現物", 0, "失敗(銘柄コードが4桁以外)")>
    <InlineData("7203", "大証", 100, "成行", "制度", -1, "失敗(取引市場が不正です)")>
    <InlineData("7203", "", 100, "成行", "制度", -1, "失敗(取引市場が指定されていません)")>
    Public Sub OrderEntry_refuses_bad_input_before_the_page(code As String, market As String, num As Integer, exec As String, kubun As String, expectedResult As Integer, expected As String)
        Dim state As String = Nothing
        ' The return code depends on the check that fails. The 単元未満株 execution limit and a
        ' five-digit code return 0, while a zero quantity, 大証 and an empty market return -1. An
        ' empty market gets its own text, separate from a bad one.
        Assert.Equal(expectedResult, NewRakuten().OrderEntry(code, market, num, exec, 0, kubun, 0, 0, "", "", "特定", "", 0, "", False, state))
        Assert.Equal(expected, state)
    End Sub

    <Theory>
    <InlineData("7203", "東証", 100, "逆指", "単元未満株", 0, "失敗(単元未満株は指値/成行のみ有効)")>
    <InlineData("7203", "東証", 0, "成行", "制度", -1, "エラー(株数が0)")>
    <InlineData("720", "東証", 100, "成行", "制度", 0, "失敗(銘柄コードが4桁以外)")>
    <InlineData("7203", "福証", 100, "成行", "制度", -1, "失敗(取引市場が不正です)")>
    Public Sub OrderExit_refuses_bad_input_before_the_page(code As String, market As String, num As Integer, exec As String, kubun As String, expectedResult As Integer, expected As String)
        Dim state As String = Nothing
        ' Exit uses the same checks: "720" has three digits and returns 0, while 福証 returns -1 as
        ' a bad market.
        Assert.Equal(expectedResult, NewRakuten().OrderExit(code, market, num, exec, 0, kubun, 0, 0, "", "", "特定", False, state))
        Assert.Equal(expected, state)
    End Sub

    ' 割り当て済みフォームのブラウザーは起動していないので、ページを読むところで例外になる
    <Fact>
    Public Sub OrderAllCancel_reports_failure_when_the_page_cannot_be_read()
        Dim state As String = Nothing
        ' The cancel failure is a plain False with the reason in OUT状態.
        Assert.False(NewRakuten().OrderAllCancel(0, state))
        Assert.StartsWith("予期しないエラーが発生しました。", state)
    End Sub

    <Fact>
    Public Sub GetPositionList_hands_back_the_error_in_OUT状態()
        Dim state As String = Nothing
        ' Failure is an empty string with the error in OUT状態.
        Assert.Equal("", NewRakuten().GetPositionList(state))
        Assert.StartsWith("予期しないエラーが発生しました。", state)
    End Sub

End Class
