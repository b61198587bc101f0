' ClassKabucomE2 の各ジョブ (IClassKabucomE2 経由): ブラウザーに触れる前に終わる道と、ページを読めないときの道
Public Class ClassKabucomE2Tests

    Private Shared Function NewKabucom(Optional user As String = "kabucom-user") As IClassKabucomE2
        Dim kabucom As IClassKabucomE2 = Prepared(New ClassKabucomE2, "三菱UFJ eスマート証券", user)
        kabucom.SetUserInfo(user, "pass", "1234", "")
        Return kabucom
    End Function

    ' ログインの途中で例外になったら、先に入れた成功 (1) ではなく失敗を返す
    <Fact>
    Public Sub Login_that_cannot_read_the_page_is_not_a_success()
        ' The test pins the exact value 8. Any change to the code Login returns on an exception
        ' fails here.
        Assert.Equal(8, NewKabucom().Login())
    End Sub

    <Fact>
    Public Sub Logout_without_user_id_ends_at_once()
        Dim kabucom = NewKabucom("")
        ' With an empty user id, LogoutT writes R:000 and returns without touching the browser.
        kabucom.Logout()
        Assert.Equal("ClassKabucomE2::LogoutT R:000", kabucom.last_message())
    End Sub

    <Fact>
    Public Sub OrderEntry_without_user_id_reports_it()
        Dim state As String = Nothing
        ' All the order fields are valid here, so the refusal comes from the empty user id alone.
        Assert.Equal(-1, NewKabucom("").OrderEntry("7203", "東証", 100, "成行", 0, "現物", 0, "", 0, "", "", "", "", 0, 0,
                                                  "", 0, "", 0, "", "", 0, "", "", "", 0, "", "特定", state))
        Assert.Equal("失敗(ログイン情報未設定)", state)
    End Sub

    <Theory>
    <InlineData("PTS", "現物", -1, "失敗(取引市場が不正です)")>
    <InlineData("東証", "日計り", 0, "エラー(ブラウザ版では日計り非対応)")>
    Public Sub OrderExit_refuses_bad_input_before_the_page(market As String, kubun As String, expectedResult As Integer, expected As String)
        Dim state As String = Nothing
        ' PTS is refused with -1, but 日計り is refused with 0. A refusal is not always -1, so
        ' callers must read OUT状態 as well.
        Assert.Equal(expectedResult, NewKabucom().OrderExit("7203", market, 100, "成行", 0, kubun, 0, "", 0, "", "", "", "", 0, 0, "", state))
        Assert.Equal(expected, state)
    End Sub

    ' 割り当て済みフォームのブラウザーは起動していないので、ページを読むところで例外になる
    <Fact>
    Public Sub OrderAllCancel_reports_failure_when_the_page_cannot_be_read()
        Dim state As String = Nothing
        ' Cancel failure is reported as False, with the exception message in OUT状態.
        Assert.False(NewKabucom().OrderAllCancel(0, state))
        Assert.StartsWith("予期しないエラーが発生しました。", state)
    End Sub

    <Fact>
    Public Sub GetPositionList_hands_back_the_error_in_OUT状態()
        Dim state As String = Nothing
        ' An empty string plus a message in OUT状態 marks the failure.
        Assert.Equal("", NewKabucom().GetPositionList(state))
        Assert.StartsWith("予期しないエラーが発生しました。", state)
    End Sub

End Class
