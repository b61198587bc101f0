' ClassSbiE の各ジョブ (IClassSbiE 経由): ブラウザーに触れる前に終わる道と、ページを読めないときの道
Public Class ClassSbiETests

    ''' <summary>
    ''' NewSbi runs Prepared and then SetUserInfo with the same user. NewSbi("") therefore gives a
    ''' broker with no form assigned and empty credentials. The optional sbi argument lets a
    ''' subclass such as StaleText be prepared the same way.
    ''' </summary>
    Private Shared Function NewSbi(Optional user As String = "sbi-user", Optional sbi As ClassSbiE = Nothing) As IClassSbiE
        Dim broker As IClassSbiE = Prepared(If(sbi, New ClassSbiE), "SBI", user)
        broker.SetUserInfo(user, "pass", "1234", "")
        Return broker
    End Function

    <Fact>
    Public Sub Logout_without_user_id_ends_at_once()
        Dim sbi = NewSbi("")
        sbi.Logout()
        ' The whole last_message string is compared, so both the method tag and the result part
        ' must match exactly.
        Assert.Equal("ClassSbiE::LogoutT R:000", sbi.last_message())
    End Sub

    <Theory>
    <InlineData(0, "東証", "現物", "", "エラー(株数が0)")>
    <InlineData(100, "東証", "現物", "IFD", "失敗(注文種別指定エラー)")>
    <InlineData(100, "大阪", "現物", "", "失敗(取引市場が不正です)")>
    <InlineData(100, "PTS", "無期限", "", "失敗(PTSでは無期限信用取引は不可)")>
    <InlineData(100, "東証", "先物", "", "失敗(指定できない取引区分)")>
    Public Sub OrderExit_refuses_bad_input_before_the_page(num As Integer, market As String, kubun As String, kind As String, expected As String)
        Dim state As String = Nothing
        ' Each row breaks exactly one input, and the other arguments stay those of a plain market
        ' order. OrderExit returns -1 and writes its reason to state.
        Assert.Equal(-1, NewSbi().OrderExit("7203", market, num, "成行", 0, kubun, 0, kind, "", 0, 0, 0, 0, "", False, state))
        Assert.Equal(expected, state)
    End Sub

    <Theory>
    <InlineData("", 100, "失敗(銘柄コードが空白)")>
    <InlineData("7203", 0, "エラー(株数が0)")>
    Public Sub OrderEntry_refuses_an_order_without_code_or_quantity(code As String, num As Integer, expected As String)
        Dim state As String = Nothing
        Assert.Equal(-1, NewSbi().OrderEntry(code, "東証", num, "成行", 0, "現物", "", 0, "", "", 0, "", 0, 0, "", 0, "", "", "特定", False, state))
        Assert.Equal(expected, state)
    End Sub

    ' 割り当て済みフォームのブラウザーは起動していないので、ページを読むところで例外になる
    <Fact>
    Public Sub OrderAllCancel_reports_failure_when_the_page_cannot_be_read()
        Dim state As String = Nothing
        ' OrderAllCancel does not return an error code. It reports false, and the message comes
        ' back only through the ByRef state.
        Assert.False(NewSbi().OrderAllCancel(0, state))
        Assert.StartsWith("予期しないエラーが発生しました。", state)
    End Sub

    <Fact>
    Public Sub GetPositionList_hands_back_the_error_in_OUT状態()
        Dim state As String = Nothing
        Assert.Equal("", NewSbi().GetPositionList(state))
        Assert.StartsWith("予期しないエラーが発生しました。", state)
    End Sub

    ' 前のページの文字 (txt) が買付余力として返らない
    <Fact>
    Public Sub GetBuyingPower_after_an_error_hands_back_no_stale_text()
        ' StaleText fills txt before the call. An empty result shows that the failed page read
        ' does not hand that planted text back as buying power.
        Assert.Equal("", NewSbi(sbi:=New StaleText("1,000,000")).GetBuyingPower())
    End Sub

    Private Class StaleText
        Inherits ClassSbiE
        Public Sub New(text As String)
            ' txt is the inherited field this test fills with a value that must not come back out
            ' of GetBuyingPower.
            txt = text
        End Sub
    End Class

End Class
