' ClassSBIUS の各ジョブ (IClassSBIUS 経由): ブラウザーに触れる前に終わる道と、ページを読めないときの道
Public Class ClassSBIUSTests

    ''' <summary>
    ''' The pin parameter lets a case blank the trading password while keeping the user id.
    ''' </summary>
    Private Shared Function NewSbiUs(Optional user As String = "sbius-user", Optional pin As String = "1234") As IClassSBIUS
        Dim sbi As IClassSBIUS = Prepared(New ClassSBIUS, "SBI", user)
        sbi.SetUserInfo(user, "pass", pin, "")
        Return sbi
    End Function

    <Fact>
    Public Sub Logout_without_user_id_ends_at_once()
        Dim sbi = NewSbiUs("")
        sbi.Logout()
        ' The logged prefix spells the class as "ClassSbiUS". The test fixes that exact text.
        Assert.Equal("ClassSbiUS::LogoutT R:000", sbi.last_message())
    End Sub

    <Theory>
    <InlineData("IOC", "現物", "", "", "円貨決済", "1234", -1, "失敗(執行区分エラー)")>
    <InlineData("成行", "先物", "", "", "円貨決済", "1234", -1, "失敗(取引区分エラー)")>
    <InlineData("逆指", "信用", "IOC", "", "", "1234", -1, "失敗(逆指値発動後執行区分エラー)")>
    <InlineData("成行", "現物", "", "NISA", "円貨決済", "1234", -1, "失敗(取引区分エラー)")>
    <InlineData("成行", "現物", "", "特定", "", "1234", -1, "失敗(決済方法エラー)")>
    <InlineData("成行", "信用", "", "", "", "", -2, "失敗(取引パスワードが空白)")>
    Public Sub OrderEntry_refuses_bad_input_before_the_page(exec As String, kubun As String, afterStop As String, azukari As String, kessai As String, pin As String, code As Integer, expected As String)
        Dim state As String = Nothing
        ' The cases and codes match the ClassRakutenUS table: each broken rule gives -1, and only
        ' the blank password gives -2.
        Assert.Equal(code, NewSbiUs(pin:=pin).OrderEntry("AAPL", 10, exec, 0, kubun, afterStop, 0, "", azukari, kessai, state))
        Assert.Equal(expected, state)
    End Sub

    <Theory>
    <InlineData("IOC", "1234", 0, "失敗(執行区分エラー)")>
    <InlineData("成行", "", -2, "失敗(取引パスワードが空白)")>
    Public Sub OrderExit_refuses_bad_input_before_the_page(exec As String, pin As String, code As Integer, expected As String)
        Dim state As String = Nothing
        ' Unlike entry, an IOC exit is refused with 0, not -1, while a blank password still gives
        ' -2.
        Assert.Equal(code, NewSbiUs(pin:=pin).OrderExit("AAPL", 10, exec, 0, "現物", "", 0, "", "", "円貨決済", state))
        Assert.Equal(expected, state)
    End Sub

    ' 割り当て済みフォームのブラウザーは起動していないので、ページを読むところで例外になる
    <Fact>
    Public Sub OrderAllCancel_reports_failure_when_the_page_cannot_be_read()
        Dim state As String = Nothing
        ' The cancel failure is a plain False with the reason in OUT状態.
        Assert.False(NewSbiUs().OrderAllCancel(0, state))
        Assert.StartsWith("予期しないエラーが発生しました。", state)
    End Sub

    <Fact>
    Public Sub GetPositionList_hands_back_the_error_in_OUT状態()
        Dim state As String = Nothing
        ' Failure is an empty string with the error in OUT状態.
        Assert.Equal("", NewSbiUs().GetPositionList(state))
        Assert.StartsWith("予期しないエラーが発生しました。", state)
    End Sub

    <Fact>
    Public Sub GetBuyingPower_hands_back_the_error()
        ' GetBuyingPower has no OUT状態, so its return string carries the error text itself.
        Assert.StartsWith("システムエラー(", NewSbiUs().GetBuyingPower())
    End Sub

End Class
