' Drives an embedded WebView2 browser through a brokerage web site, either to log out or to enter
' one order and then log out. Both methods read the page body with ExecuteScriptAsync and click
' the logout link only when the view's address contains the checked domain and the page shows a
' logout link. OrderEntryT steps through the order form in a fixed order: pick the trade page,
' type the code, set the credit type, set the execution type, price and quantity, then go to
' confirmation. Each page step waits for load, for the reload button and for a target element
' before moving on. Finished accounts are blanked in the shared Accounts list, and FinishSWL or
' FinishSW reports that the method has completed. Option Compare Text makes the = comparisons,
' InStr and Select Case matching below compare as text rather than binary.
Option Compare Text


Partial Public Class ClassMonexE
    Inherits ClassBase
    Implements IClassMonexE

    ' 実装クラス_ログアウト
    Public Async Function logoutT() As Task
        Dim tmphtml As String
        DebugPrint("ClassMonexE::LogoutT R:000", "Log.txt")
        Try
            ' An empty user ID or password jumps straight to LogoutEnd, so the form stays open and
            ' the account stays in Accounts; only FinishSWL is set.
            If m_userid = "" Then GoTo LogoutEnd
            If m_pass = "" Then GoTo LogoutEnd
            ' InitializeAsync runs only when AssignForm returns True; otherwise the existing view2
            ' is read as it is.
            If AssignForm("マネックス", m_userid, m_pass, m_meigi, Me) Then
                Await InitializeAsync()
            End If

            ' ExecuteScriptAsync returns its result JSON-encoded; after ConvHTML, the remaining
            ' double quotes are stripped so that InStr can match tag text.
            tmphtml = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;"))
            tmphtml = Replace(tmphtml, """", "")

            ' Both checks must pass: the address must contain the domain and the body must have
            ' the exact text ">ログアウト<" between tags. If either fails, the method leaves without
            ' closing anything.
            If InStr(view2.CoreWebView2.Source, "monex.co.jp") = 0 Or InStr(tmphtml, ">ログアウト<") = 0 Then GoTo LogoutEnd

            Await DispatchByText("a", "ログアウト", 1)  'ログアウト

            Await EdgeComplete("", 0, 0)
            view2.Stop()
            Form.Close()
        Catch ex As Exception
            ' Any exception in the Try also jumps to LogoutEnd, which skips the Form.Close below
            ' and the account removal.
            GoTo LogoutEnd
        End Try

        ' ＷＥＢブラウザを閉じて、口座種類リストから削除する
        Form.Close()
        If Accounts IsNot Nothing Then
            ' Accounts is indexed from zero, hence i - 1. Matching entries are set to "" rather
            ' than removed, so the positions of the other entries do not change, and every
            ' duplicate is blanked.
            For i = 1 To Accounts.Count
                If Accounts(i - 1) = account Then
                    Accounts(i - 1) = ""
                End If
            Next
        End If
LogoutEnd:
        ' Set on every path, early exits and exceptions included, so callers can poll it for
        ' completion.
        FinishSWL = 1
    End Function ' 実装クラス_ログアウト

    ' 実装クラス_発注入力（WEB対で例外）
    Public Async Function OrderEntryT(aCode As Object,
                         aMarket As Object,
                         aNum As Object,
                         a執行 As Object,
                         aValue As Object,
                         a取引区分 As Object,
                         a口座種類 As Object,
                         a発動後指値 As Object,
                         aトリガー対象 As Object,
                         aトリガー指標 As Object,
                         aトリガー As Object,
                         aUターンNum As Object,
                         aUターン執行 As Object,
                         aUターン指値 As Object,
                         aUターントリガー執行 As Object,
                         aUターントリガー As Object,
                         aUターン発動後執行 As Object,
                         aUターン発動後指値 As Object,
                         a注文期限 As Object,
                         aSor As Object) As Task
        Dim strCode As String,
         strMarket As String,
         strNum As String,
         str執行 As String,
         strValue As String,
         str取引区分 As String,
         str口座種類 As String,
         str発動後指値 As String,
         strトリガー対象 As String,
         strトリガー指標 As String,
         strトリガー As String,
         strUターンNum As String,
         strUターン執行 As String,
         strUターン指値 As String,
         strUターントリガー執行 As String,
         strUターントリガー As String,
         strUターン発動後執行 As String,
         strUターン発動後指値 As String,
         str注文期限 As String,
         strSor As String,
         strHtml As String
        Dim 新興 As Boolean, OrderBtn As Integer,
         inst As Integer, preinst As Integer, tmpinst As Integer,
         tmp As String
        ' ログアウトボタン、HTML
        Dim logoutBtn As Integer, tmphtml As String
        ' 口座種類選択カウンタ
        Dim Taccount As Dictionary(Of String, Integer),
         emcount As Integer, issucount As Integer, productcount As Integer
        ' result starts at 1 and is not changed later in this method; mess is filled only by the
        ' outer Catch.
        result = 1
        mess = ""
        Try
            DebugPrint("ClassMonexE::OrderEntryT R:000")
            ' These copies convert the Object arguments to String. A failed conversion lands in
            ' the outer Catch, which reports it and still removes the account.
            strCode = aCode
            strMarket = aMarket
            strNum = aNum
            str執行 = a執行
            strValue = aValue
            str取引区分 = a取引区分
            str口座種類 = a口座種類
            str発動後指値 = a発動後指値
            strトリガー対象 = aトリガー対象
            strトリガー指標 = aトリガー指標
            strトリガー = aトリガー
            strUターンNum = aUターンNum
            strUターン執行 = aUターン執行
            strUターン指値 = aUターン指値
            strUターントリガー執行 = aUターントリガー執行
            strUターントリガー = aUターントリガー
            strUターン発動後執行 = aUターン発動後執行
            strUターン発動後指値 = aUターン発動後指値
            str注文期限 = a注文期限
            strSor = aSor

            ' 初期値をセット
            '最初は非表示なので
            新興 = False
            Taccount = New Dictionary(Of String, Integer)
            emcount = 0
            issucount = 0
            productcount = 0

            'Monexの時の処理

            '以下、JQworksで作られたサイトではHTMLが更新されないための待機処理。
            Await WaitLoadComplete()
            ' Three-stage wait: page load, then the reload button exists, then the #bar6 class can
            ' be read or 5000 ms pass.
            Await WaitHtmlComplete("document.querySelector('#btn-reload') !== null")
            Await WaitHtmlCompleteTimeout("document.querySelector('input#bar6').getAttribute('class') !== null", 5000)

            '入力ボタンが表示されていなければ、何故か現物株式が即時売りになっているので、もう一度クリックして表示させる
            str取引区分 = DispatchByHtml("input#bar6", "class", 0, 1)
            ' If the #bar6 class text lacks ">> 売", index 0 is clicked and the same three waits
            ' repeat before the class is read again.
            If InStr(str取引区分, ">> 売")= 0 Then
                str取引区分 = DispatchByValue("input#bar6", 0) '現物株式買（成行）
                '以下、JQworksで作られたサイトではHTMLが更新されないための待機処理。
                Await WaitLoadComplete()
                Await WaitHtmlComplete("document.querySelector('#btn-reload') !== null")
                Await WaitHtmlCompleteTimeout("document.querySelector('input#bar6').getAttribute('class') !== null", 5000)
            End If
            str取引区分 = DispatchByHtml("input#bar6", "class", 0, 1)

            ' 画面のHTML読み込み
            strHtml = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;"))
            strHtml = Replace(strHtml, """", "")

            '取引ページを選択
            If InStr(str口座種類, "3ヶ月") = 0 Then
                Select Case str口座種類
                    Case "国内株式"
                        tmpinst = 0
                    Case "現物株式売（市場売却）"
                        tmpinst = 2
                    Case "（株）ネット証券"
                        tmpinst = 4
                End Select
                DispatchByValue("input#bar6", tmpinst) '現物株式、売る
            Else
                DispatchByValue("input#bar5", 0)
            End If

            '以下、JQworksで作られたサイトではHTMLが更新されないための待機処理。
            Await WaitLoadComplete()
            Await WaitHtmlComplete("document.querySelector('#btn-reload') !== null")
            Dim conditionScript = "document.querySelector('#main-contents').outerHTML.indexOf('" & strMarket & "') > -1"
            Await WaitHtmlCompleteTimeout("document.querySelector('#main-contents').outerHTML !== null", 5000)

            ' 銘柄を入れる
            tmp = DirectInput("input#txt-code", strCode)
            ' Tab moves focus out of the code box after typing, and the waits that follow expect
            ' the page to show the market text.
            SendKey("{tab}")

            '以下、JQworksで作られたサイトではHTMLが更新されないための待機処理。
            Await WaitLoadComplete()
            Await WaitHtmlComplete("document.querySelector('#btn-reload') !== null")
            conditionScript = "document.querySelector('#main-contents').outerHTML.indexOf('" & strMarket & "') > -1"
            ' The wait ends once strMarket appears in #main-contents, or after 5000 ms.
            Await WaitHtmlCompleteTimeout(conditionScript, 5000)

            ' 市場を確認し５秒経っていない場合は５秒になるまで待つ
            Await WaitMinMilliSecond(5000)

            ' Example: the select reads 0 and the account type contains 制度信用, so preinst = 0 and
            ' inst = 1, and the select is set to 1 and the page is awaited. If it already read 1,
            ' both are 1 and nothing is written.
            inst = Value("select#select-bar4")
            ' 信用
            If InStr(str口座種類, "制度信用") > 0 Then
                preinst = inst
                inst = 1
            ElseIf InStr(str口座種類, "一般信用") > 0 Then
                preinst = inst
                inst = 2
            End If

            If preinst <> inst Then
                Value("select#select-bar4") = inst

                '以下、JQworksで作られたサイトではHTMLが更新されないための待機処理。
                Await WaitLoadComplete()
                Await WaitHtmlComplete("document.querySelector('#btn-reload') !== null")
                conditionScript = "document.querySelector('#main-contents').innerHTML.indexOf('" & strMarket & "') > -1"
                Await WaitHtmlCompleteTimeout(conditionScript, 5000)
            End If


            ' strMarket is reused here. It becomes the first radio's value plus "（", so radio
            ' labels such as that value followed by "（指値" can be matched. Any execution type other
            ' than 指値 or 成行 leaves the radios untouched.
            strMarket = DispatchByHtml("input#radio-bar4", "value", 0, 1) & "（"
            Select Case strUターン執行
                Case "指値"
                    tmp = DispatchByRadioLike("input#radio-bar4", strMarket & "指値", 0, 1)
                Case "成行"
                    tmp = DispatchByRadioLike("input#radio-bar4", strMarket & "成行", 0, 1)
            End Select
            ' 指値の場合
            ' 指値を入る
            tmp = DirectInput("select#input-bar4", Format(aUターン指値, "#,###"), 0, 1)

            ' 入力数量を設定
            ' 数量を入る
            tmp =DirectInput("input#text-bar2", aUターンNum, 0, 1)
            ' 選択数量を設定
            tmp = DispatchByValue("input#select-bar2", 0, 0, 1)

            '以下、JQworksで作られたサイトではHTMLが更新されないための待機処理。
            Await WaitLoadComplete()
            Await WaitHtmlComplete("document.querySelector('#btn-reload') !== null")
            conditionScript = "document.querySelector('#main-contents').innerHTML.indexOf('" & strMarket & "') > -1"
            Await WaitHtmlCompleteTimeout(conditionScript, 5000)
            ' After the market text check, a further minimum of 3000 ms passes before the
            ' confirmation click.
            Await WaitMinMilliSecond(3000)

            '確認画面へ
            Try
                ' A failed click on the confirm button sets failureflg to "3", and the block below
                ' then tries the order button.
                OrderBtn = DispatchByHtml("input.next-btn", "order", 0, 1)
                Await WaitMinMilliSecond(2000) '普通に押せない
                Await EdgeComplete()
            Catch ex As Exception
                DebugPrint("確認画面へのボタンが取得できなかった fn ")
                failureflg = "3"
            End Try

            If failureflg = "3" Then
                ' 発注
                Try
                    DispatchByHtml("button#safeHtml(btnOrderOK.ID Is Nothing, " & "Nothing" & ", btnOrderOK.ID)", "ok-btn", 0, 1)
                    Await WaitMinMilliSecond(2000) '普通に押せない
                    Await EdgeComplete()
                    ' Cleared only when the order button click succeeds; on failure "3" remains
                    ' for whatever reads failureflg later.
                    failureflg = ""
                Catch ex As Exception
                    DebugPrint("発注ボタンが別の表示で見つからなかった。")
                End Try
            End If

            'ログアウト後の処理
            ' 画面のHTML読み込み
            tmphtml = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').outerHTML;"))
            tmphtml = Replace(tmphtml, """", "")
            ' Same two conditions as in logoutT. If either fails, a blocking message box asks the
            ' user to log off by hand.
            If InStr(view2.CoreWebView2.Source, "monex.co.jp") > 0 And
                InStr(tmphtml, ">ログアウト<") > 0 Then
                Await DispatchByText("a", "ログアウト") 'ログアウト
                Await EdgeComplete()
                view2.Stop()
                Form.Close()
            Else
                MsgBox("ログオフできませんでした。ログオフしてください。")
            End If

        Catch ex As Exception
            ' The handler's return value becomes mess. Execution continues to the account removal
            ' below.
            mess = HandleOrderException("OrderEntryT", "発注処理", ex, True, True)
        End Try

        ' アカウントリストから削除
        If Accounts IsNot Nothing Then
            ' Runs whether or not logout succeeded, even after a reported exception, unlike
            ' logoutT, which keeps the account listed on failure.
            For i = 1 To Accounts.Count
                If Accounts(i - 1) = account Then
                    Accounts(i - 1) = ""
                End If
            Next
        End If
        ' Order entry signals completion on FinishSW, separate from the FinishSWL set by logoutT.
        FinishSW = 1
    End Function ' 実装クラス_発注入力

#Region "メニュー_プロパティ(公開)"
#End Region

#Region "メニュー_メソッド(公開)"
#End Region

#Region "処理"
#End Region

End Class
