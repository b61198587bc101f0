' ClassSmbcE の各ジョブ (IClassSmbcE 経由): ブラウザーに触れる前に終わる道と、ページを読めないときの道
Public Class ClassSmbcETests

    ''' <summary>
    ''' Prepared assigns a form only for a non-empty user. NewSmbc("") gives a broker with no form
    ''' but still stores empty credentials through SetUserInfo.
    ''' </summary>
    Private Shared Function NewSmbc(Optional user As String = "123-4567890") As IClassSmbcE
        Dim smbc As IClassSmbcE = Prepared(New ClassSmbcE, "SMBC", user)
        smbc.SetUserInfo(user, "pass", "1234", "")
        Return smbc
    End Function

    ' ユーザーIDがなければブラウザーを開かずに失敗 (各ジョブはこれで止まる)
    <Fact>
    Public Sub Login_without_user_id_fails_at_once()
        ' Login returns 8 for an empty user id.
        Assert.Equal(8, NewSmbc("").Login())
    End Sub

    <Fact>
    Public Sub Logout_without_user_id_ends_at_once()
        Dim smbc = NewSmbc("")
        smbc.Logout()
        Assert.Equal("ClassSmbcE::LogoutT R:000", smbc.last_message())
    End Sub

    ' 数量は単元未満株だけ小数 (5桁まで) を取る
    <Theory>
    <InlineData(0, "東証", "現物", "エラー(株数が0)")>
    <InlineData(1.5, "東証", "現物", "エラー(株数が整数以外)")>
    <InlineData(0.123456, "東証", "単元未満株", "エラー(株数の小数点以下の桁数が5ケタ超")>
    <InlineData(100, "PTS", "現物", "失敗(市場指定エラー)")>
    Public Sub OrderEntry_refuses_bad_input_before_the_page(num As Double, market As String, kubun As String, expected As String)
        Dim state As String = Nothing
        ' num is a Double, so fractional rows reach the checks. 1.5 is refused for 現物. For 単元未満株,
        ' 0.123456 has six decimal places, one more than the five allowed.
        Assert.Equal(-1, NewSmbc().OrderEntry("7203", market, num, "成行", 0, kubun, 0, "", "", 0, "", "特定", state))
        Assert.Equal(expected, state)
    End Sub

    <Theory>
    <InlineData(0, "東証", "現物", "エラー(株数が0)")>
    <InlineData(100, "名証", "制度", "失敗(取引市場が不正です)")>
    <InlineData(100, "東証", "単元未満株", "失敗(前場/後場を指定してください)")>
    Public Sub OrderExit_refuses_bad_input_before_the_page(num As Double, market As String, kubun As String, expected As String)
        Dim state As String = Nothing
        ' The rows cover a zero quantity, an unsupported market, and a 単元未満株 exit that names no
        ' 前場/後場. Each is refused with -1.
        Assert.Equal(-1, NewSmbc().OrderExit("7203", market, num, "成行", 0, kubun, 0, "", "", 0, "", state))
        Assert.Equal(expected, state)
    End Sub

    ' 割り当て済みフォームのブラウザーは起動していないので、ページを読むところで例外になる
    <Fact>
    Public Sub OrderAllCancel_reports_failure_when_the_page_cannot_be_read()
        Dim state As String = Nothing
        ' The browser of the assigned form never started, so the page read throws. The cancel
        ' reports false with the generic error prefix.
        Assert.False(NewSmbc().OrderAllCancel(0, state))
        Assert.StartsWith("予期しないエラーが発生しました。", state)
    End Sub

    <Fact>
    Public Sub GetPositionList_hands_back_the_error_in_OUT状態()
        Dim state As String = Nothing
        ' A failed list returns an empty string, and the error comes back only through state.
        Assert.Equal("", NewSmbc().GetPositionList(state))
        Assert.StartsWith("予期しないエラーが発生しました。", state)
    End Sub

End Class
