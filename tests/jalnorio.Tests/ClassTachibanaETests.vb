' ClassTachibanaE の各ジョブ (IClassTachibanaE 経由): ブラウザーに触れる前に終わる道と、ブラウザーが起動できないときの道
Public Class ClassTachibanaETests

    ' hidden: フォームを隠すとジョブはログインから始め、そこでブラウザーを起動できずに止まる
    Private Shared Function NewTachibana(Optional user As String = "tachibana-user", Optional hidden As Boolean = False) As IClassTachibanaE
        Dim t As IClassTachibanaE = Prepared(New ClassTachibanaE, "立花", user)
        t.SetUserInfo(user, "pass", "1234", "")
        ' Hiding happens after SetUserInfo, so the credentials are already stored. Nothing in
        ' these tests shows the form again.
        If hidden Then ModuleUnion.Form.Hide()
        Return t
    End Function

    <Fact>
    Public Sub Logout_without_user_id_ends_at_once()
        Dim t = NewTachibana("")
        t.Logout()
        Assert.Equal("ClassTachibanaE::LogoutT R:000", t.last_message())
    End Sub

    <Fact>
    Public Sub Login_hands_back_8_when_the_browser_cannot_start()
        ' When the browser cannot start, Login returns 8, the same value the SMBC test expects for
        ' a missing user id.
        Assert.Equal(8, NewTachibana(hidden:=True).Login())
    End Sub

    <Theory>
    <InlineData(0, "東証", "現物", "特定", -1, "エラー(株数が0)")>
    <InlineData(100, "", "制度", "特定", -1, "失敗(市場が指定されていません)")>
    <InlineData(100, "大証", "現物", "特定", -1, "失敗(市場指定エラー)")>
    <InlineData(100, "東証", "現物", "NISA", -1, "失敗(口座指定エラー)")>
    Public Sub OrderEntry_refuses_bad_input_before_the_page(num As Integer, market As String, kubun As String, account As String, code As Integer, expected As String)
        Dim state As String = Nothing
        ' The expected return is a row parameter, though every row expects -1. In the NISA row,
        ' market and quantity are valid, so only the account check fails.
        Assert.Equal(code, NewTachibana().OrderEntry("7203", market, num, "成行", 0, kubun, 0, "", 0, "", account, state))
        Assert.Equal(expected, state)
    End Sub

    <Fact>
    Public Sub OrderEntry_stops_with_minus_2_when_the_login_fails()
        Dim state As String = Nothing
        ' A failed login stops the order with -2 and a state starting with システムエラー(. Bad input
        ' gives -1 instead.
        Assert.Equal(-2, NewTachibana(hidden:=True).OrderEntry("7203", "東証", 100, "成行", 0, "現物", 0, "", 0, "", "特定", state))
        Assert.StartsWith("システムエラー(", state)
    End Sub

    <Theory>
    <InlineData(0, "東証", "現物", "エラー(株数が0)")>
    <InlineData(100, "", "制度", "失敗(市場が指定されていません)")>
    <InlineData(100, "大証", "制度", "失敗(市場指定エラー)")>
    Public Sub OrderExit_refuses_bad_input_before_the_page(num As Integer, market As String, kubun As String, expected As String)
        Dim state As String = Nothing
        ' An empty market and an unknown market such as 大証 are both refused, each with its own
        ' message.
        Assert.Equal(-1, NewTachibana().OrderExit("7203", market, num, "成行", 0, kubun, 0, "", 0, "", state))
        Assert.Equal(expected, state)
    End Sub

    <Theory>
    <InlineData("大証", "東証", "", "失敗(親市場指定エラー)")>
    <InlineData("東証", "", "", "失敗(市場が指定されていません)")>
    <InlineData("東証", "東証", "13:60:00", "失敗(親注文の注文日時が不正です)")>
    Public Sub OrderRenzoku_refuses_bad_input_before_the_page(oyaMarket As String, market As String, oyaTime As String, expected As String)
        Dim state As String = Nothing
        ' The rows break the parent market, then the child market, then the parent order time.
        ' 13:60:00 has minute 60 and is refused as an invalid time.
        Assert.Equal(-1, NewTachibana().OrderRenzoku("7203", oyaMarket, 100, oyaTime, "制度新規", "7203", market, -100, "成行", 0, "返済", state))
        Assert.Equal(expected, state)
    End Sub

    <Fact>
    Public Sub OrderAllCancel_reports_failure_when_the_login_fails()
        Dim state As String = Nothing
        ' Cancel reports false and carries the login error in state.
        Assert.False(NewTachibana(hidden:=True).OrderAllCancel(0, state))
        Assert.StartsWith("システムエラー(", state)
    End Sub

    ' 注文確認画面のメッセージ: 余力不足は SetOptionYORYOKUAbort のとき中断 (-2)、でなければこの注文だけの失敗 (-1)
    <Theory>
    <InlineData("第二暗証番号が誤っています。", False, -2, "失敗(第二暗証番号不正)")>
    <InlineData("この銘柄の買付可能額は10,000円不足しているため、このご注文はお受けできません。", True, -2, "失敗(買付余力不足)")>
    <InlineData("この銘柄の買付可能額は10,000円不足しているため、このご注文はお受けできません。", False, -1, "失敗(買付余力不足)")>
    <InlineData("ただいま混み合っております。", False, 0, "失敗(ただいま混み合っております。)")>
    Public Sub The_confirmation_message_decides_the_order_result(message As String, abortOnShortFunds As Boolean, code As Integer, expected As String)
        ' Only SetOptionYORYOKUAbort is called on the instance; the message is judged by the
        ' shared ClassTachibana.ErrorMessageResult1. The option set here must therefore be visible
        ' to that shared method.
        Dim t As New ClassTachibanaE
        ' result starts at 1, so every row proves that the message overwrote it.
        Dim result As Integer = 1
        Dim state As String = ""
        t.SetOptionYORYOKUAbort(abortOnShortFunds)
        Try
            ClassTachibana.ErrorMessageResult1(message, result, state)
        Finally
            ' The Finally block puts the option back to False, so a row run with True does not
            ' change other tests.
            t.SetOptionYORYOKUAbort(False)
        End Try
        ' The short-funds message gives -2 with the option on and -1 with it off. The busy message
        ' gives 0, with the message text itself inside 失敗(...).
        Assert.Equal(code, result)
        Assert.Equal(expected, state)
    End Sub

    <Fact>
    Public Sub GetPositionList_hands_back_no_list_when_the_login_fails()
        Dim state As String = Nothing
        ' The list comes back empty, and the login error comes back through state.
        Assert.Equal("", NewTachibana(hidden:=True).GetPositionList(state))
        Assert.StartsWith("システムエラー(", state)
    End Sub

End Class
