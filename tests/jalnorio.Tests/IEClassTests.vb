Imports System.Threading.Tasks

' Internet Explorer 世代のクラス: IE の代役 (stubs/InternetExplorer) の上で。代役のページは空なので、
' ログイン欄を探すクラスはすぐ失敗し、目印 (確認文) を待つクラスは 10 秒でタイムアウトする。
Public Class IEClassTests

    ' kabu.com のクラスはログイン欄がないとき手入力用に、LivestarPCN はログインのタイムアウト後も
    ' ブラウザーを残すので、テストごとに手放す
    Public Sub New()
        ' xUnit creates a new instance for each test, so this constructor resets the shared
        ' browser globals before every test. It also turns off debug message boxes, which keeps a
        ' failing step from waiting for a click.
        g_debugmsgbox_pupupdisable = True
        ObjIE_auKabucom = Nothing
        ObjIE_auKabucomPC = Nothing
        ObjIE_livestarPCN = Nothing
    End Sub

    ''' <summary>
    ''' The broker is returned as Object, so later calls bind late. This lets one helper serve
    ''' classes whose method signatures differ. Unlike Prepared, test mode is set off and only three
    ''' credentials are stored.
    ''' </summary>
    Private Shared Function Account(Of T As {ClassBase, New})() As Object
        Dim c As Object = New T
        c.SetOptionTestmode(False)
        c.SetUserInfo("user1", "pass1", "1234")
        Return c
    End Function

    ' ログイン欄のないページ: ログインは失敗してブラウザーを閉じる
    <Fact>
    Public Sub Login_fails_on_a_page_without_the_login_form()
        Assert.False(Account(Of ClassOkasan)().Login())
        ' Only the Okasan and GMO globals are checked for release. The two kabu.com browsers are
        ' cleared by the constructor of the next test.
        Assert.Null(ObjIE_okasan)
        Assert.False(Account(Of ClassGMO)().Login())
        Assert.Null(ObjIE_GMO)
        Assert.False(Account(Of ClassKabucom)().Login())
        Assert.False(Account(Of ClasskabucomPC)().Login())
    End Sub

    ' 目印を 10 秒待つログイン: 並べて走らせる。どれもタイムアウトで失敗し、ブラウザーを手放す
    <Fact>
    Public Sub Login_times_out_when_the_page_never_shows_its_marker()
        Dim classes As Object() = {Account(Of ClassSBI)(), Account(Of ClassTachibana)(), Account(Of ClassSmbc)(),
                                   Account(Of ClassLivestarPCN)(), Account(Of ClassMatsuiPCOneDay)()}
        ' Each login runs on its own task, so the five 10-second waits overlap. CBool converts the
        ' late-bound result, and t.Result waits for each login to finish.
        Dim logins = classes.Select(Function(c) Task.Run(Function() CBool(c.Login()))).ToArray()
        Assert.All(logins, Sub(t) Assert.False(t.Result))
        ' LivestarPCN is not checked because its browser stays open after the timeout.
        Assert.Null(ObjIE_SBI)
        Assert.Null(ObjIE_Tachibana)
        Assert.Null(ObjIE_smbc)
        Assert.Null(ObjIE_MatsuiPCOneDay)
    End Sub

    ' 注文はまずログインする: そのタイムアウトを OUT状態 で知らせる
    <Fact>
    Public Sub OrderEntry_reports_the_login_timeout()
        ' Each task passes its own element of st ByRef, so the five jobs never write the same
        ' slot.
        Dim st(4) As String
        Dim jobs = {
            Task.Run(Function() CInt(Account(Of ClassSBI)().OrderEntry("7203", "東証", 100, "成行", 0, "現物", 0, "", "", st(0)))),
            Task.Run(Function() CInt(Account(Of ClassSmbc)().OrderEntry("7203", "東証", 100, "成行", 0, "現物", 0, "", "", st(1)))),
            Task.Run(Function() CInt(Account(Of ClassTachibana)().OrderEntrySP("7203", "東証", 100, "成行", 0, "現物", 0, "", 0, "", "", st(2)))),
            Task.Run(Function() CInt(Account(Of ClassLivestarPCN)().OrderEntrySP("7203", "東証", 100, "成行", 0, "現物", 0, "", "", 0, 0, 0, 0, "", "", False, st(3)))),
            Task.Run(Function() CInt(Account(Of ClassMatsuiPCOneDay)().OrderEntrySP("7203", "東証", 100, "成行", 0, "現物", 0, 0, 0, 0, 0, "", st(4))))}
        ' All five return -2. SBI and SMBC word the state as ログイン失敗(IE TimeOut), and the other
        ' three as 失敗(IE TimeOut).
        Assert.All(jobs, Sub(t) Assert.Equal(-2, t.Result))
        Assert.Equal({"ログイン失敗(IE TimeOut)", "ログイン失敗(IE TimeOut)", "失敗(IE TimeOut)", "失敗(IE TimeOut)", "失敗(IE TimeOut)"}, st)
    End Sub

    ' 岡三はログイン失敗の後も検索ページへ戻ろうとし (exit_hhhhh)、閉じたブラウザーでエラー処理 (err1) に入る
    <Fact>
    Public Sub Order_jobs_report_a_failed_login()
        Dim state As String = Nothing
        ' Okasan order jobs end with the generic error text. GMO and Kabucom report ログインエラー
        ' instead. The shared state is overwritten by each call before it is checked.
        Assert.Equal(-2, Account(Of ClassOkasan)().OrderEntry("7203", "東証", 100, "成行", 0, "現物", 0, "", "", state))
        Assert.StartsWith("予期しないエラーが発生しました。", state)
        Assert.Equal(-2, Account(Of ClassOkasan)().OrderExit("7203", "東証", 100, "成行", 0, "現物", 0, "", state))
        Assert.StartsWith("予期しないエラーが発生しました。", state)
        Assert.Equal(-2, Account(Of ClassGMO)().OrderEntry("7203", "東証", 100, "成行", 0, "現物", 0, "", "", state))
        Assert.Equal("ログインエラー", state)
        Assert.Equal(-2, Account(Of ClassGMO)().OrderExit("7203", "東証", 100, "成行", 0, "現物", 0, "", state))
        Assert.Equal("ログインエラー", state)
        Assert.Equal(-2, Account(Of ClassKabucom)().OrderEntrySP("7203", "東証", 100, "成行", 0, "現物", 0, "", 0, "", "", "", "", 0, 0, "", 0, 0, "", 0, "", "", "", 0, "", "", state))
        Assert.Equal("ログインエラー", state)
        ' OrderIPOPO returns an empty string and wraps the login error in 失敗(...).
        Assert.Equal("", Account(Of ClasskabucomPC)().OrderIPOPO("IPO", "7203", 100, 1000, 0, state))
        Assert.Equal("失敗(ログインエラー)", state)
    End Sub

    <Fact>
    Public Sub Lists_and_cancels_report_a_failed_login()
        Dim state As String = Nothing
        ' Okasan's list and cancel wrap the login error in 失敗(...). GMO's list reports it bare.
        Assert.Equal("", Account(Of ClassOkasan)().GetPositionList(state))
        Assert.Equal("失敗(ログインエラー)", state)
        Assert.False(Account(Of ClassOkasan)().OrderAllCancel(0, state))
        Assert.Equal("失敗(ログインエラー)", state)
        Assert.Equal("", Account(Of ClassGMO)().GetPositionList(state))
        Assert.Equal("ログインエラー", state)
    End Sub

    ' 立花: 市場と口座はページより先に調べる
    <Theory>
    <InlineData("大阪", "", "失敗(市場指定エラー)")>
    <InlineData("", "", "失敗(市場が指定されていません)")>
    <InlineData("東証", "NISA", "失敗(口座指定エラー)")>
    Public Sub Tachibana_OrderEntrySP_refuses_bad_input_before_the_page(market As String, kouza As String, expected As String)
        Dim state As String = Nothing
        ' These calls return -1, not the -2 of the login-timeout paths above.
        Assert.Equal(-1, Account(Of ClassTachibana)().OrderEntrySP("7203", market, 100, "成行", 0, "信用", 0, "", 0, "", kouza, state))
        Assert.Equal(expected, state)
    End Sub

    <Fact>
    Public Sub Tachibana_OrderExitSP_and_OrderRenzoku_refuse_a_bad_market()
        Dim state As String = Nothing
        Assert.Equal(-1, Account(Of ClassTachibana)().OrderExitSP("7203", "大阪", 100, "成行", 0, "信用", 0, "", 0, "", state))
        Assert.Equal("失敗(市場指定エラー)", state)
        ' OrderRenzoku is refused on the parent market 大阪 even though the child market is 東証.
        Assert.Equal(-1, Account(Of ClassTachibana)().OrderRenzoku("7203", "大阪", 100, "", "信用", "7203", "東証", 100, "成行", 0, "返済", state))
        Assert.Equal("失敗(市場指定エラー)", state)
    End Sub

    ' 利用者が閉じたブラウザーは手放して (CheckObjIE) 開き直し、公開ページを読む
    <Fact>
    Public Sub Okasan_GetIPOPOInfo_opens_a_closed_browser_again()
        ' The browser object is quit before it is stored, so GetIPOPOInfo receives an ObjIE_okasan
        ' that is already closed.
        Dim closed As Object = CreateObject("InternetExplorer.Application")
        closed.Quit()
        ObjIE_okasan = closed
        Dim err As String = Nothing
        ' The return value is 銘柄無し, and err carries the same text inside 失敗(...).
        Assert.Equal("銘柄無し", Account(Of ClassOkasan)().GetIPOPOInfo("IPO", err))
        Assert.Equal("失敗(銘柄無し)", err)
    End Sub

    ' 申込数などの桁区切りを外して比べる
    <Fact>
    Public Sub Okasan_getstatus_reads_quantities_with_thousands_separators()
        ' With the separator removed, the first quantity is read as 1000 and compared with 100,
        ' which gives 一部当選.
        Assert.Equal("一部当選", New ClassOkasan().getstatus("1,000", "100", "--"))
    End Sub

    ' 立会外分売の取得もまずログインする: そのタイムアウトを aErr で知らせる
    <Fact>
    Public Sub LivestarPCN_GetTachiaigaibunbaiInfo_reports_the_login_timeout()
        Dim err As String = Nothing
        ' The result is empty, and err matches the login-timeout text of the order jobs.
        Assert.Equal("", Account(Of ClassLivestarPCN)().GetTachiaigaibunbaiInfo(err))
        Assert.Equal("失敗(IE TimeOut)", err)
    End Sub

End Class
