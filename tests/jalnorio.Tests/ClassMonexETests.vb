' ClassMonexE の各ジョブ (IClassMonexE 経由): ブラウザーに触れる前に終わる道と、ページを読めないときの道
Public Class ClassMonexETests

    Private Shared Function NewMonex(Optional user As String = "monex-user") As IClassMonexE
        Dim monex As IClassMonexE = Prepared(New ClassMonexE, "マネックス", user)
        monex.SetUserInfo(user, "pass", "1234", "")
        Return monex
    End Function

    <Fact>
    Public Sub Logout_without_user_id_ends_at_once()
        Dim monex = NewMonex("")
        ' An empty user id makes LogoutT end at once with R:000.
        monex.Logout()
        Assert.Equal("ClassMonexE::LogoutT R:000", monex.last_message())
    End Sub

    ' 注文画面を読めないまま終わった発注は、結果不明 (-2) とその理由を返す
    <Fact>
    Public Sub OrderEntry_reports_an_unknown_outcome_when_the_page_cannot_be_read()
        Dim state As String = Nothing
        ' The return is -2 rather than -1, and the reason still reaches OUT状態.
        Assert.Equal(-2, NewMonex().OrderEntry("7203", "東証", 100, "成行", 0, "現物", "国内株式", 0, "", "", 0, "100", "成行", 0, "", 0, "", 0, "", False, state))
        Assert.StartsWith("予期しないエラーが発生しました。", state)
    End Sub

    <Fact>
    Public Sub OrderExit_refuses_an_unknown_market_before_the_page()
        Dim state As String = Nothing
        ' 香港 maps to no known market, so the exit is refused with -1 before any page is read.
        Assert.Equal(-1, NewMonex().OrderExit("7203", "香港", 100, "成行", 0, "現物", "", 0, "", "", 0, "", "", 0, "", 0, "", 0, "", False, state))
        Assert.Equal("失敗(取引市場が不正です)", state)
    End Sub

    <Fact>
    Public Sub OrderAllCancel_reports_failure_when_the_page_cannot_be_read()
        Dim state As String = Nothing
        ' The cancel failure is a plain False with the reason in OUT状態.
        Assert.False(NewMonex().OrderAllCancel(0, state))
        Assert.StartsWith("予期しないエラーが発生しました。", state)
    End Sub

    <Fact>
    Public Sub GetPositionList_hands_back_the_error_in_OUT状態()
        Dim state As String = Nothing
        ' Failure is an empty string with the error in OUT状態.
        Assert.Equal("", NewMonex().GetPositionList(state))
        Assert.StartsWith("予期しないエラーが発生しました。", state)
    End Sub

    ' 返済の市場名は名前の一部 (東証、大証、名証) か略号の完全一致で決まり、どれでもなければそのまま
    <Theory>
    <InlineData("東証プライム", "t")>
    <InlineData("マザーズ", "t")>
    <InlineData("大証", "o")>
    <InlineData("JQ", "q")>
    <InlineData("JQスタンダード", "JQスタンダード")>
    <InlineData("ジャスダック", "q")>
    <InlineData("名証", "n")>
    <InlineData("F", "f")>
    <InlineData("札証", "s")>
    Public Sub ConvMarketCode_monex_maps_market_names(market As String, expected As String)
        ' "東証プライム" contains 東証 and maps to t. "JQスタンダード" is not exactly JQ and contains none of
        ' the three names, so it comes back unchanged. "マザーズ", "ジャスダック", "F" and "札証" show the
        ' other exact matches.
        Assert.Equal(expected, ConvMarketCode_monex(market))
    End Sub

End Class
