Option Compare Text

Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms


Partial Public Class ClassKabucomE2
    Inherits ClassBase
    Implements IClassKabucomE2

    Public Async Function logoutT() As Task

        Call DebugPrint("ClassKabucomE2::LogoutT R:000", "Log.txt")
        Try
            If m_userid = "" Then GoTo RR91
            If m_pass = "" Then GoTo RR91

            If AssignForm("三菱UFJ eスマート証券", m_userid, m_pass, m_meigi, Me) = False Then GoTo RR

            Await InitializeAsync()

RR:

            ' ExecuteScriptAsync returns the body HTML as a JSON-encoded string, so quote
            ' characters are removed before the text search below.
            Dim view As String = Replace(ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;")), ControlChars.Quote, "")
            Dim url As String = view2.CoreWebView2.Source
            ' Logout only proceeds on a kabu.co.jp page that shows the logout text; otherwise the
            ' stored account is left untouched.
            If InStr(url, ".kabu.co.jp/", CompareMethod.Text) = 0 Or InStr(view, "ログアウト", CompareMethod.Text) = 0 Then
                GoTo RR91
            End If

            ' The logout address ends in .kabu.co.jp/Members/LogOut.asp, with the part before it
            ' taken from the current URL.
            url = cutoff(url, "", ".kabu.co.jp/") & ".kabu.co.jp/Members/LogOut.asp"

            view2.CoreWebView2.Navigate(url)

            Await EdgeComplete(確認文)

            view2.Stop()
            Form.Close()

        Catch ex As Exception
            ' Any exception skips clearing the account but still sets FinishSWL.
            DebugPrint("ClassKabucomE2::logoutTT R:099", "Log.txt")
            GoTo RR91
        End Try

        Form.Close()
        If Accounts IsNot Nothing Then
            Dim cnt As Integer = Accounts.Count()
            ' Matching entries are blanked rather than removed, so the list keeps its length and
            ' positions.
            For ii As Integer = 1 To cnt
                If Accounts(ii - 1) = account Then Accounts(ii - 1) = ""
            Next
        End If

RR91:
        ' Every exit path, including early returns and failures, sets FinishSWL to 1.
        FinishSWL = 1
    End Function

    Public Async Function OrderEntryT(
                   ByVal aCode,
                   ByVal aMarket,
                   ByVal aNum,
                   ByVal a執行,
                   ByVal aValue,
                   ByVal a取引区分,
                   ByVal a発動後指値,
                   ByVal aトリガー対象,
                   ByVal aトリガー,
       ByVal aトリガー方向,
                   ByVal a追跡指値基準,
                   ByVal a時間指定,
                   ByVal a時間指定執行,
                   ByVal a時間指定指値,
                   ByVal a取消時間,
                   ByVal aUターン執行,
                   ByVal aUターン指値,
                   ByVal aUターントリガー対象,
                   ByVal aUターントリガー,
                   ByVal aUターントリガー方向,
                   ByVal aUターン発動後執行,
                   ByVal aUターン発動後指値,
                   ByVal aUターン指値基準,
                   ByVal aUターン追跡指値基準,
                   ByVal aUターン追跡指値方向,
                   ByVal aUターン追跡指値補正値,
                   ByVal a注文期限,
                  ByVal a口座) As Task

        Dim array(5) As Integer
        Dim str As String
        Dim url As String = ""
        Dim cnt As Integer
        Dim cnt2 As Integer
        Dim sw As Boolean
        Dim sdt As Date
        Dim edt As Date
        Dim window_title As String = ""
        Dim 遷移元URL As String
        Dim 遷移先URL As String
        Dim i As Integer

        Call DebugPrint("ClassKabucomE2::OrderEntryT:R000")
        '   最初に画面の初期化・その売買での初期処理
        If m_userid = "" Then GoTo TTRR91
        If m_pass = "" Then GoTo TTRR91

        If AssignForm("三菱UFJ eスマート証券", m_userid, m_pass, m_meigi, Me) = False Then GoTo TTRR

        Await InitializeAsync()
TTRR:
        view2.Stop()

        '   ホームが表示された場合は注文や訂正には行かねば
        url = view2.CoreWebView2.Source
        Call DebugPrint("ClassKabucomE2::OrderEntryT R001")
        遷移元URL = url
        遷移先URL = url
        window_title = view2.CoreWebView2.DocumentTitle()

        ' cnt is nonzero when the current page is either the desktop or the mobile member home
        ' page.
        cnt = IIf(InStr(url, "Members/Home.asp", CompareMethod.Text) = 0, _
                    InStr(url, "Members/MobileHome.asp", CompareMethod.Text), _
                    InStr(url, "Members/Home.asp", CompareMethod.Text))

        If cnt > 0 Then
            sw = True
            sdt = DateTime.Now
            str = ""
            Call DebugPrint("ClassKabucomE2::OrderEntryT R012")

Yahoo1:
            遷移先URL = url
            ' When no page is loaded yet, wait for one before taking its URL as the source.
            If view2.Source = Nothing Then
                Await EdgeComplete(確認文)
                url = view2.CoreWebView2.Source
            End If

            遷移元URL = url

            Call DebugPrint("ClassKabucomE2::OrderEntryT R014 遷移元:" & 遷移元URL)

            If aCode = "1001" Then
                遷移先URL = "https://trade.smbcnikko.co.jp/Tradeweb/tw/jp/trade/ORD0212SET"
                str = NikkoExchange(遷移元URL, 遷移先URL, aCode, aMarket, str)
            Else
                ' 日興のログイン後の処理
                Call DebugPrint("ClassKabucomE2::OrderEntryT R016")
                Await Yahooinput1T()

                遷移先URL = "https://trade.nikkoeasy.co.jp/Tradeweb/tw/jp/trade/ORD0212"
                遷移先URL = cutoff(遷移元URL, "", "/ORD0111") & "/ORD0212SET"
                遷移先URL = Yahooinput2T(遷移元URL, 遷移先URL, aMarket)
                遷移先URL = Await Yahooinput3T(遷移元URL, 遷移先URL)

            End If

            Call DebugPrint("ClassKabucomE2::OrderEntryT R050")
        End If
        Call DebugPrint("ClassKabucomE2::OrderEntryT R090")

        ' Off the home page, 遷移先URL still holds the current address, so this reloads the same
        ' page.
        If 遷移先URL <> Nothing Then ModuleUnion.view2.CoreWebView2.Navigate(遷移先URL)
MTTRR61:
        Call DebugPrint("ClassKabucomE2::OrderEntryT R600 遷移先URL:" & 遷移先URL)
        Await ModuleUnion.EdgeComplete("該当社名")
MTTRR91:
        ' i is never assigned, so this always writes row 0.
        With map_position(i, 0)
            .発注完了 = FinishSWL
        End With
        Exit Function

TTRR91:

        Call DebugPrint("ClassKabucomE2::OrderEntryT R099")
        GoTo MTTRR91
    End Function


End Class
