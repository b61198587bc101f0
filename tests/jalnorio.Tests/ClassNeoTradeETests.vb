' ClassNeoTradeE の各ジョブ (IClassNeoTradeE 経由): ブラウザーに触れる前に終わる道と、ブラウザーが起動できないときの道
Public Class ClassNeoTradeETests

    ' hidden: フォームを隠すとジョブはログインから始め、そこでブラウザーを起動できずに止まる
    Private Shared Function NewNeo(Optional user As String = "neo-user", Optional hidden As Boolean = False) As IClassNeoTradeE
        ' Each test builds a new instance. The user name is the only thing that varies.
        Dim n As IClassNeoTradeE = Prepared(New ClassNeoTradeE, "ネオトレード", user)
        n.SetUserInfo(user, "pass", "1234", "")
        ' Hide acts on the form shared through ModuleUnion, so it lasts past this instance.
        If hidden Then ModuleUnion.Form.Hide()
        Return n
    End Function

    <Fact>
    Public Sub Logout_without_user_id_ends_at_once()
        Dim n = NewNeo("")
        n.Logout()
        ' An empty user id makes LogoutT end at once with R:000.
        Assert.Equal("ClassNeoTradeE::LogoutT R:000", n.last_message())
    End Sub

    <Fact>
    Public Sub Login_hands_back_minus_2_when_the_browser_cannot_start()
        ' When the browser cannot start, Login returns -2, the code the later tests expect as the
        ' login failure.
        Assert.Equal(-2, NewNeo(hidden:=True).Login())
    End Sub

    ' PrepareNeoTradeApi はログインの失敗をそのまま返し、API 起動ボタンには進まない
    <Fact>
    Public Sub PrepareNeoTradeApi_hands_back_the_login_failure()
        ' The -2 passes through unchanged, so a caller sees the same code from Login and from
        ' PrepareNeoTradeApi.
        Assert.Equal(-2, NewNeo(hidden:=True).PrepareNeoTradeApi())
    End Sub

    <Theory>
    <InlineData(0, "東証", "エラー(株数が0)")>
    <InlineData(100, "名証", "失敗(取引市場が不正です)")>
    Public Sub OrderEntry_refuses_bad_input_before_the_page(num As Integer, market As String, expected As String)
        Dim state As String = Nothing
        ' A zero quantity and the 名証 market are both refused with -1 before any page is read.
        Assert.Equal(-1, NewNeo().OrderEntry("7203", market, num, "成行", 0, "現物", 0, "", "", 0, 0, 0, 0, "", "特定", False, state))
        Assert.Equal(expected, state)
    End Sub

    <Fact>
    Public Sub OrderExit_refuses_a_zero_quantity()
        Dim state As String = Nothing
        ' Exit applies the same zero-quantity check as entry.
        Assert.Equal(-1, NewNeo().OrderExit("7203", "東証", 0, "成行", 0, "現物", 0, "", "", 0, 0, 0, 0, "", False, state))
        Assert.Equal("エラー(株数が0)", state)
    End Sub

    ' ログインの失敗 (-2) で止まり、注文ページには進まない
    <Fact>
    Public Sub OrderAllCancel_stops_at_a_failed_login()
        Dim state As String = Nothing
        Assert.False(NewNeo(hidden:=True).OrderAllCancel(0, state))
        ' The same login failure shows here as the fixed text "ログインエラー", not as the system-error
        ' text that GetPositionList gives.
        Assert.Equal("ログインエラー", state)
    End Sub

    ' ログインの失敗 (-2) で止まり、その理由を OUT状態 に返す。建玉ページには進まない
    <Fact>
    Public Sub GetPositionList_stops_at_a_failed_login()
        Dim state As String = Nothing
        Assert.Equal("", NewNeo(hidden:=True).GetPositionList(state))
        ' The failed login leaves an empty list, and its reason starts with "システムエラー(".
        Assert.StartsWith("システムエラー(", state)
    End Sub

End Class
