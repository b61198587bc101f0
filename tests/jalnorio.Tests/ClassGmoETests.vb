' ClassGmoE の各ジョブ (IClassGmoE 経由): ブラウザーに触れる前に終わる道と、ページを読めないときの道
Public Class ClassGmoETests

    ' hidden: フォームを隠すとジョブはログインから始め、そこでブラウザーを起動できずに止まる
    Private Shared Function NewGmo(Optional user As String = "gmo-user", Optional hidden As Boolean = False) As IClassGmoE
        Dim gmo As IClassGmoE = Prepared(New ClassGmoE, "GMO", user)
        ' Each test builds a new instance. Only the user name varies, and an empty one is never
        ' used here.
        gmo.SetUserInfo(user, "pass", "1234", "")
        ' Hide acts on the form shared through ModuleUnion, not on gmo, so it lasts past this
        ' instance.
        If hidden Then ModuleUnion.Form.Hide()
        Return gmo
    End Function

    <Theory>
    <InlineData("SOR", 100, "寄成", "エラー(SORでは指定できない執行(寄成))")>
    <InlineData("東証", 0, "成行", "エラー(株数が0)")>
    Public Sub OrderEntry_refuses_bad_input_before_the_page(market As String, num As Integer, exec As String, expected As String)
        Dim state As String = Nothing
        ' Both cases are refused with -1 and a reason: 寄成 is not allowed with SOR, and a quantity
        ' of 0 is not allowed at all.
        Assert.Equal(-1, NewGmo().OrderEntry("7203", market, num, exec, 0, "現物", 0, "", "特定", state))
        Assert.Equal(expected, state)
    End Sub

    <Theory>
    <InlineData("SOR", 100, "引成", "エラー(SORでは指定できない執行(引成))")>
    <InlineData("東証", 0, "成行", "エラー(株数が0)")>
    <InlineData("名証", 100, "成行", "失敗(取引市場が不正です)")>
    Public Sub OrderExit_refuses_bad_input_before_the_page(market As String, num As Integer, exec As String, expected As String)
        Dim state As String = Nothing
        ' Exit also names a bad market (名証) before any page work, alongside the SOR and
        ' zero-quantity checks.
        Assert.Equal(-1, NewGmo().OrderExit("7203", market, num, exec, 0, "制度", 0, "", state))
        Assert.Equal(expected, state)
    End Sub

    ' 割り当て済みフォームのブラウザーは起動していないので、ページを読むところで例外になる
    <Fact>
    Public Sub OrderAllCancel_reports_failure_when_the_page_cannot_be_read()
        Dim state As String = Nothing
        ' Failure is a plain False. The exception text reaches the caller only through OUT状態.
        Assert.False(NewGmo().OrderAllCancel(0, state))
        Assert.StartsWith("予期しないエラーが発生しました。", state)
    End Sub

    <Fact>
    Public Sub GetPositionList_hands_back_the_error_in_OUT状態()
        Dim state As String = Nothing
        ' On failure the list comes back as an empty string, so callers must check OUT状態 to tell
        ' an error from an empty account.
        Assert.Equal("", NewGmo().GetPositionList(state))
        Assert.StartsWith("予期しないエラーが発生しました。", state)
    End Sub

    ' ログインの失敗 (-2) で止まり、建玉ページには進まない (隠したフォームを他のテストに残さないよう別のユーザーで)
    <Fact>
    Public Sub GetPositionList_stops_at_a_failed_login()
        Dim state As String = Nothing
        Assert.Equal("", NewGmo("gmo-hidden", hidden:=True).GetPositionList(state))
        ' A failed login gives the "システムエラー(" text rather than the unexpected-error text the page
        ' failures give.
        Assert.StartsWith("システムエラー(", state)
    End Sub

End Class
