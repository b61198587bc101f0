' Keeps one browser form per brokerage account and provides the price arithmetic and text
' normalizing that order code needs. AssignForm fills the module fields Form, view2 and account
' from three parallel collections, Accounts, Forms and View2s, which share one slot index.
' UnAssignForm and AssignFormAllClose free a slot by blanking its account key, and callers must
' run AssignForm before touching Form or view2. The price helpers share one tick table:
' IZA_TICKRANGE rounds both prices with IZA_PRICENORMAL and counts steps with IZA_TICKPRICE, while
' the band clamps chain from OCO to stop to plain limit. Option Compare Text makes string equality
' and InStr here case-insensitive.
Option Compare Text

Imports Microsoft.Web.WebView2
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json

Partial Module ModuleUnion

    '口座ごとに並列実行しているとき、最後にフォームが閉じられたかどうかを示す。
    '元々の目的は、口座数に見合うだけのフォームが開かれるまで、並列実行終了を待つことであった。
    Public g_is_exec As Boolean

    ''' <summary>
    ''' Account keys in the form company:userid:meigi, one per slot and aligned with Forms and
    ''' View2s; an empty key marks a slot free for reuse.
    ''' </summary>
    Public Accounts() As String

    ' 口座ごとに作成する注文フォーム
    Public Forms As List(Of Form)
    ''' <summary>
    ''' WebView2 of each slot, taken from the slot's FormEdge when it is created.
    ''' </summary>
    Public View2s As List(Of WebView2)

    Public account As String

    ' 現在の口座のフォームとWebView2 (AssignFormが設定する)
    Public Form As FormEdge
    Public view2 As WebView2

    ' 注文結果 1:完了またはテストモード 0:サイトで拒否 -1:入力誤り・該当なし
    ' -2:中断 (ログイン、暗証番号、タイムアウト、確認取消、例外)
    Public result As Integer
    ' ジョブがOUT状態に返す状態文字列
    Public mess As String = ""
    ' 処理・ログインの戻りコード 1:正常 -1:失敗(表示済み) -2:中断 8:エラー 9:タイムアウト
    Public ReturnCd As Integer
    Public errmess As String = ""

    ''' <summary>
    ''' Sets Form, view2 and account for this account. An open form of the account is reused and
    ''' False returned. Otherwise a FormEdge is made in a free slot (blank account or disposed
    ''' form) or a new one, and True returned so the caller runs InitializeAsync. Unless
    ''' m_option_MultiEdge is on, other accounts' forms are closed first; unless m_option_ieview
    ''' is on, the form opens minimized.
    ''' </summary>
    Public Function AssignForm(company As String, userid As String, pass As String, meigi As String, obj As ClassBase) As Boolean
        ' The key joins three parts with colons, and under Option Compare Text "ABC:u1:x" and
        ' "abc:U1:X" count as the same account.
        account = company & ":" & userid & ":" & meigi
        ' All three collections are created together on first use, so that one index addresses the
        ' same account in each of them.
        If Accounts Is Nothing Then
            Accounts = New String() {}
            Forms = New List(Of Form)
            View2s = New List(Of WebView2)
        End If

        Dim slot As Integer = -1
        ' Bounded by the shorter collection, so a slot missing from either one is never read.
        For i As Integer = 0 To Math.Min(Accounts.Length, Forms.Count) - 1
            Dim open As Boolean = Forms(i) IsNot Nothing AndAlso Not Forms(i).IsDisposed
            If open AndAlso Accounts(i) = account Then
                Form = Forms(i)
                view2 = View2s(i)
                obj.DebugPrint("AssignForm: account=" & account & " index=" & i.ToString, "Log.txt")
                Return False
            End If
            ' Clearing another account here blanks Accounts(i), so the check below can pick this
            ' same slot in the same pass.
            If open AndAlso Accounts(i) <> "" AndAlso Not ClassBase.m_option_MultiEdge Then
                UnAssignForm(Accounts(i), obj)
            End If
            ' The first slot that is blank, never filled or holds a disposed form wins; later free
            ' slots are ignored.
            If slot < 0 AndAlso (Accounts(i) = "" OrElse Forms(i) Is Nothing OrElse Forms(i).IsDisposed) Then
                slot = i
            End If
        Next

        ' No free slot was found, so all three collections grow by one together. With slots 0 and
        ' 1 busy, slot becomes 2 and Accounts grows to length 3.
        If slot < 0 Then
            slot = Accounts.Length
            ReDim Preserve Accounts(slot)
            Forms.Add(Nothing)
            View2s.Add(Nothing)
        ElseIf Forms(slot) IsNot Nothing AndAlso Not Forms(slot).IsDisposed Then
            ' 口座が外された後も開いているフォームは作り直す
            Forms(slot).Close()
        End If

        Form = New FormEdge
        ' Set before Show so the window first appears minimized rather than at normal size.
        If Not ClassBase.m_option_ieview Then Form.WindowState = FormWindowState.Minimized
        Form.Show()
        ' view2 is read from the new form only after it has been shown.
        view2 = Form.view2
        Accounts(slot) = account
        Forms(slot) = Form
        View2s(slot) = view2
        obj.DebugPrint("AssignForm: account=" & account & " index=" & slot.ToString & " new", "Log.txt")
        ' True tells the caller that this WebView2 is new and still needs its one-time setup.
        Return True
    End Function

    ''' <summary>
    ''' Closes every form, stops every WebView2 and clears every account slot.
    ''' </summary>
    Public Sub AssignFormAllClose(obj As ClassBase)
        ' Nothing has been assigned yet, so there is nothing to close.
        If Accounts Is Nothing Then Exit Sub
        For i As Integer = 0 To Math.Min(Accounts.Length, Forms.Count) - 1
            If View2s(i) IsNot Nothing AndAlso Not View2s(i).IsDisposed Then
                Try
                    ' Wrapped in Try so that one failing control does not stop the remaining slots
                    ' from being closed.
                    View2s(i).Stop()
                Catch ex As Exception
                    obj.DebugPrint("AssignFormAllClose: WebView2 Stop失敗 " & ex.Message, "Log.txt")
                End Try
            End If
            If Forms(i) IsNot Nothing AndAlso Not Forms(i).IsDisposed Then Forms(i).Close()
            ' The list entries stay in place; a blank key together with a disposed form lets
            ' AssignForm reuse the slot.
            Accounts(i) = ""
        Next
    End Sub

    ''' <summary>
    ''' Parameters are untyped and late-bound, and this account shadows the module field. Accounts
    ''' must already have been created by AssignForm. Only the first matching slot is freed.
    ''' </summary>
    Public Sub UnAssignForm(account, obj)

        For i As Integer = 0 To Math.Min(Accounts.Length, Forms.Count) - 1
            If Accounts(i) = account Then
                obj.DebugPrint("UnAssignForm: 対象アカウント発見 index=" & i.ToString, "Log.txt")
                'サインイン済みウインドウを閉じる
                Dim f As Object = Forms(i)
                If f IsNot Nothing Then
                    If f.IsDisposed = False Then
                        ' Forms may be closed from a parallel per-account thread, so the Close
                        ' call is marshalled to the form's own thread when needed.
                        If f.InvokeRequired Then
                            f.Invoke(Sub() f.Close())
                        Else
                            f.Close()
                        End If
                    End If
                End If

                ' WebView2を停止
                Dim w As Object = View2s(i)
                If w IsNot Nothing Then
                    Try
                        ' A Stop failure is logged and swallowed, so the slot is still released
                        ' below.
                        w.Stop()
                    Catch ex As Exception
                        obj.DebugPrint("UnAssignForm: WebView2 Stop失敗 " & ex.Message, "Log.txt")
                    End Try
                End If
                Accounts(i) = ""
                obj.DebugPrint("UnAssignForm: account=" & account & " を解除しました。", "Log.txt")
                Exit For
            End If
        Next
    End Sub


    ''' <summary>
    ''' 環境設定オプション
    ''' </summary>
    ''' <returns></returns>
    Function CreateEnv()
        Try
            Dim Environments As New CoreWebView2EnvironmentOptions
            ' Passes a Chromium feature switch to every WebView2 that uses this environment.
            Environments.AdditionalBrowserArguments = "--enable-features=WebAuthenticationUseNativeWinApi"

            ' Uses a fixed user-data folder and blocks on .Result until the environment exists. On
            ' failure a message is shown and Nothing is returned, so callers must check for
            ' Nothing.
            CreateEnv = CoreWebView2Environment.CreateAsync(Nothing, "C:\dalriBex\WebView2", Environments).Result

        Catch ex As Exception
            MessageBox.Show(ex.ToString, "CoreWebView2Environmentエラー")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 株価を値幅だけ進める
    ''' </summary>
    ''' <param name="aValue">現在の株価</param>
    ''' <param name="aLevel">値幅</param>
    ''' <returns>aValue>0なら進んだ株価</returns>
    ''' <remarks>進んだ結果が０未満ならば０を返す</remarks>
    Function IZA_TICKPRICE(ByVal aValue As Int64, ByVal aLevel As Int64) As Int64
        Dim direction As Int64

        '値幅が０でない場合
        If aLevel <> 0 Then
            '値幅の対象が下なら
            direction = 1
            ' A negative aLevel steps down and a positive one steps up; zero returns aValue
            ' unchanged.
            If aLevel < 0 Then direction = -1
            '値幅が対象の変化数だけ繰り返す
            aLevel = Math.Abs(aLevel)
            ' Each pass moves one tick, and the tick is chosen from the current price (from the
            ' price just below it when stepping down), so a run
            ' that crosses a band boundary switches tick size. For example, 2999 up two steps
            ' gives 3000 and then 3005, while 3000 down one step gives 2999.
            Do Until aLevel <= 0
                aLevel -= 1
                ' Stepping down, the price is lowered by one before the band lookup and raised
                ' back at the bottom. For example, 5000 down one becomes 4999, drops 5 to 4994 and
                ' ends at 4995.
                If direction < 0 Then aValue -= 1
                ' Each step adds the tick of the current band, so an off-tick price keeps its
                ' offset: 3002 up one gives 3007.
                If aValue < 3000 Then
                    aValue += 1 * direction
                ElseIf aValue < 5000 Then
                    aValue += 5 * direction
                ElseIf aValue < 30000 Then
                    aValue += 10 * direction
                ElseIf aValue < 50000 Then
                    aValue += 50 * direction
                ElseIf aValue < 300000 Then
                    aValue += 100 * direction
                ElseIf aValue < 500000 Then
                    aValue += 500 * direction
                ElseIf aValue < 3000000 Then
                    aValue += 1000 * direction
                ElseIf aValue < 5000000 Then
                    aValue += 5000 * direction
                ElseIf aValue < 30000000 Then
                    aValue += 10000 * direction
                ElseIf aValue < 50000000 Then
                    aValue += 50000 * direction
                Else
                    aValue += 100000 * direction
                End If
                If direction < 0 Then aValue += 1

                ' A downward run stops at 0. For example, 1 down three steps gives 0 after the
                ' first step, and the second step goes below zero and is pinned to 0.
                If aValue < 0 Then
                    aValue = 0
                    Exit Do
                End If
            Loop
        End If

        IZA_TICKPRICE = aValue
    End Function

    ''' <summary>
    ''' Pulls a price into the day's band [lower, upper], for a buy (qty &gt; 0) or a sell (qty &lt;
    ''' 0) alike: 1200 in 900..1100 becomes 1100. A price of 0 (market) and a bound of 0 (not
    ''' read) are left alone, and exec is not changed.
    ''' </summary>
    Sub 指値自動調整(ByRef price, ByRef exec, qty, upper, lower)
        If Val(price) = 0 Then Exit Sub
        ' Upper is applied before lower, so with an inverted band the lower bound wins: 1200 with
        ' upper 1000 and lower 1100 ends at 1100. The result replaces the caller's value with the
        ' number produced by Val.
        If Val(upper) > 0 And Val(price) > Val(upper) Then price = Val(upper)
        If Val(lower) > 0 And Val(price) < Val(lower) Then price = Val(lower)
    End Sub

    ''' <summary>
    ''' A stop order: the trigger and the limit after it are pulled into the band as in 指値自動調整.
    ''' </summary>
    Sub 逆指値自動調整(ByRef trigger, ByRef afterLimit, ByRef exec, qty, upper, lower)
        指値自動調整(trigger, exec, qty, upper, lower)
        指値自動調整(afterLimit, exec, qty, upper, lower)
    End Sub

    ''' <summary>
    ''' An OCO order: the limit, the stop trigger and the stop's limit are pulled into the band as in
    ''' 指値自動調整.
    ''' </summary>
    Sub OCO自動調整(ByRef limit, ByRef stopTrigger, ByRef stopLimit, ByRef exec, qty, upper, lower)
        指値自動調整(limit, exec, qty, upper, lower)
        逆指値自動調整(stopTrigger, stopLimit, exec, qty, upper, lower)
    End Sub

    ''' <summary>
    ''' Both prices are rounded up onto the tick grid, then one is stepped from the lower price
    ''' until it reaches the higher. The result is the smallest count n for which
    ''' IZA_TICKPRICE(lower, n) is at least the higher price, whatever the order of the arguments.
    ''' </summary>
    Function IZA_TICKRANGE(ByVal aValue As Int64, ByVal bValue As Int64) As Int64
        ' 呼値における値幅を返す。

        'ある株価とそれを呼値で進めた株価の何ステップ進んでいるかを計算する
        Dim av As Long, bv As Long
        Dim tmpLevel As Int64

        av = IZA_PRICENORMAL(aValue)
        bv = IZA_PRICENORMAL(bValue)
        If av = bv Then
            tmpLevel = 0
        ElseIf av < bv Then
            'ａ＜ｂの場合
            tmpLevel = 1
            ' Each pass recomputes IZA_TICKPRICE from scratch, so the cost grows with the square
            ' of the distance. Example: 2999 to 3010 reaches 3000, 3005 and 3010, giving 3.
            Do
                If bv <= IZA_TICKPRICE(av, tmpLevel) Then Exit Do
                tmpLevel += 1
            Loop
        ElseIf av > bv Then
            'ａ＞ｂの場合
            tmpLevel = 1
            Do
                If av <= IZA_TICKPRICE(bv, tmpLevel) Then Exit Do
                tmpLevel += 1
            Loop
        End If
        IZA_TICKRANGE = tmpLevel
    End Function

    Function IZA_PRICENORMAL(ByVal aValue As Int64) As Int64
        'ある株価を呼値にそろえる（切り上げ）
        If aValue < 3000 Then

        ElseIf aValue < 5000 Then
            ' Integer division truncates, so adding tick-1 first turns the truncation into
            ' rounding up.
            aValue = ((aValue + 4) \ 5) * 5
        ElseIf aValue < 30000 Then
            aValue = ((aValue + 9) \ 10) * 10
        ElseIf aValue < 50000 Then
            aValue = ((aValue + 49) \ 50) * 50
        ElseIf aValue < 300000 Then
            aValue = ((aValue + 99) \ 100) * 100
        ElseIf aValue < 500000 Then
            aValue = ((aValue + 499) \ 500) * 500
        ElseIf aValue < 3000000 Then
            aValue = ((aValue + 999) \ 1000) * 1000
        ElseIf aValue < 5000000 Then
            aValue = ((aValue + 4999) \ 5000) * 5000
        ElseIf aValue < 30000000 Then
            aValue = ((aValue + 9999) \ 10000) * 10000
        ElseIf aValue < 50000000 Then
            aValue = ((aValue + 49999) \ 50000) * 50000
        Else
            aValue = ((aValue + 99999) \ 100000) * 100000
        End If
        IZA_PRICENORMAL = aValue
    End Function

    Function IZA_CUTKABU(ByVal aValue As Int64) As Int64
        Dim firstChar As String
        Dim lastChar As String
        firstChar = Left(aValue.ToString, 1)
        lastChar = Right(aValue.ToString, 1)
        If firstChar = "+" Or firstChar = "-" Then
            If lastChar = "株" Then
                aValue = Int32.Parse(Replace(Mid(aValue.ToString, 2, Len(aValue.ToString) - 2), ",", ""))
            End If
        End If

        IZA_CUTKABU = aValue
    End Function

    ''' <summary>
    ''' Uses the same band table as IZA_TICKPRICE and IZA_PRICENORMAL, so a change to the bands must
    ''' be made in all three. For example, 3000 gives 5, and any negative price gives 0.
    ''' </summary>
    Function IZA_TICK(ByVal aValue As Int64) As Int64
        '株価から値幅をとる
        If aValue < 3000 Then
            IZA_TICK = 1
        ElseIf aValue < 5000 Then
            IZA_TICK = 5
        ElseIf aValue < 30000 Then
            IZA_TICK = 10
        ElseIf aValue < 50000 Then
            IZA_TICK = 50
        ElseIf aValue < 300000 Then
            IZA_TICK = 100
        ElseIf aValue < 500000 Then
            IZA_TICK = 500
        ElseIf aValue < 3000000 Then
            IZA_TICK = 1000
        ElseIf aValue < 5000000 Then
            IZA_TICK = 5000
        ElseIf aValue < 30000000 Then
            IZA_TICK = 10000
        ElseIf aValue < 50000000 Then
            IZA_TICK = 50000
        Else
            IZA_TICK = 100000
        End If
        If aValue < 0 Then
            IZA_TICK = 0
        End If
    End Function

    Function ConvMarketCode(ByVal aMarket As String) As String
        'データベース保存用の市場コードに変換する。
        '例：東証一部　→　t
        ConvMarketCode = aMarket
        ' Branches are tried in order, so a name containing 東証 maps to t before any other rule is
        ' checked. Unmatched text is returned as given.
        If InStr(aMarket, "東証") <> 0 Or aMarket = "マザーズ" Or aMarket = "ﾏｻﾞｰｽﾞ" Or LCase(aMarket) = "t" Then
            ConvMarketCode = "t"
        ElseIf InStr(aMarket, "大証") <> 0 Or LCase(aMarket) = "o" Then
            ConvMarketCode = "o"
        ElseIf LCase(aMarket) = "jasdaq" Or InStr(LCase(aMarket), "jq") > 0 Or LCase(aMarket) = "q" Or InStr(aMarket, "ジャスダック") > 0 Or InStr(aMarket, "ｼﾞｬｽﾀﾞｯｸ") > 0 Then
            ConvMarketCode = "q"
        ElseIf InStr(aMarket, "名証") <> 0 Or LCase(aMarket) = "n" Then
            ConvMarketCode = "n"
        ElseIf LCase(aMarket) = "福証" Or LCase(aMarket) = "f" Then
            ConvMarketCode = "f"
        ElseIf LCase(aMarket) = "札証" Or LCase(aMarket) = "s" Then
            ConvMarketCode = "s"
        End If
    End Function

    Public Function ConvMarketCode_monex(ByVal aMarket As String) As String
        ConvMarketCode_monex = aMarket
        If InStr(aMarket, "東証") <> 0 Or aMarket = "マザーズ" Or
            aMarket = "ﾏｻﾞｰｽﾞ" Or LCase(aMarket) = "t" Then
            ConvMarketCode_monex = "t"
        ElseIf InStr(aMarket, "大証") <> 0 Or LCase(aMarket) = "o" Then
            ConvMarketCode_monex = "o"
        ElseIf LCase(aMarket) = "jasdaq" Or LCase(aMarket) = "jq" Or LCase(aMarket) = "q" Or
                InStr(aMarket, "ジャスダック") > 0 Or InStr(aMarket, "ｼﾞｬｽﾀﾞｯｸ") > 0 Then
            ConvMarketCode_monex = "q"
        ElseIf InStr(aMarket, "名証") <> 0 Or LCase(aMarket) = "n" Then
            ConvMarketCode_monex = "n"
        ElseIf LCase(aMarket) = "福証" Or LCase(aMarket) = "f" Then
            ConvMarketCode_monex = "f"
        ElseIf LCase(aMarket) = "札証" Or LCase(aMarket) = "s" Then
            ConvMarketCode_monex = "s"
        End If
    End Function
    Function Conv取引区分(ByVal a取引区分 As String) As String
        'データベース保存用の取引区分文字列に統一。但し保存対象外の場合は空文字を返す。
        Conv取引区分 = a取引区分
        ' A Nothing string equals "" in VB, so both the Nothing and empty cases give "". Text that
        ' matches no rule below is returned as given.
        If IsNothing(a取引区分) Or a取引区分 = "" Then
            Conv取引区分 = ""
        ElseIf a取引区分 = "現物" Then
            Conv取引区分 = "現物"
        ElseIf InStr(a取引区分, "無期限") <> 0 Or InStr(a取引区分, "一般") <> 0 Then
            Conv取引区分 = "無期限"
        ElseIf InStr(a取引区分, "日計") <> 0 Then
            Conv取引区分 = "1日"
        ElseIf InStr(a取引区分, "1日") <> 0 Or InStr(a取引区分, "１日") <> 0 Or InStr(a取引区分, "一日") <> 0 Then
            Conv取引区分 = "1日"
        ElseIf a取引区分 = "制度" Or a取引区分 = "信用" Or InStr(a取引区分, "6ヶ月") <> 0 Or InStr(a取引区分, "６ヶ月") <> 0 Or InStr(a取引区分, "６ケ月") <> 0 Or InStr(a取引区分, "6ヵ月") <> 0 Or InStr(a取引区分, "６カ月") <> 0 Then
            Conv取引区分 = "制度"
        ElseIf InStr(a取引区分, "14日") <> 0 Or InStr(a取引区分, "１４日") <> 0 Then
            Conv取引区分 = "14日"
        End If
    End Function
    Function Conv執行条件(ByVal a執行条件 As String, ByVal aConvNoChar As Boolean) As String
        '文字種の統一と文字なしを成行に統一する
        'aConvNoCharはTrueなら文字なし→成行に変換、Falseなら文字なしを返す。
        '戻り値は統一後の文字列
        a執行条件 = UCase(StrConv(a執行条件, vbWide))
        Conv執行条件 = a執行条件
        ' Only when aConvNoChar is True does empty input become 成行, and that path skips the
        ' replacements. When it is False, empty input stays empty.
        If aConvNoChar And a執行条件 = "" Then
            a執行条件 = "成行"
        Else
            '例　成り→成
            a執行条件 = Replace(a執行条件, "成り", "成")
            a執行条件 = Replace(a執行条件, "行き", "行")
            a執行条件 = Replace(a執行条件, "寄り", "寄")
            a執行条件 = Replace(a執行条件, "付き", "付")
            a執行条件 = Replace(a執行条件, "引け", "引")
            a執行条件 = Replace(a執行条件, "指し", "指")

            a執行条件 = Replace(a執行条件, "寄付", "寄")
            a執行条件 = Replace(a執行条件, "消し", "消")
            a執行条件 = Replace(a執行条件, "寄付き", "寄")

            a執行条件 = Replace(a執行条件, "引成行", "引成")
            a執行条件 = Replace(a執行条件, "寄成行", "寄成")
            a執行条件 = Replace(a執行条件, "引指値", "引指")
            a執行条件 = Replace(a執行条件, "寄指値", "寄指")
            a執行条件 = Replace(a執行条件, "終日", "指値")
            a執行条件 = Replace(a執行条件, "指成", "不成")
            a執行条件 = Replace(a執行条件, "ツイン", "Ｗ")

            a執行条件 = UCase(a執行条件)
        End If


        '例　指は指値に展開
        If a執行条件 = "指" Then
            a執行条件 = "指値"
        End If
        ' Runs after 指し has become 指, so "逆指し値" also ends as "逆指".
        If InStr(a執行条件, "逆指値") > 0 Then
            a執行条件 = Replace(a執行条件, "逆指値", "逆指")
        End If
        If a執行条件 = "日計" Then
            a執行条件 = "日計り"
        End If
        ' Every occurrence of 強制 is removed, wherever it appears in the text.
        If InStr(a執行条件, "強制") > 0 Then
            a執行条件 = Replace(a執行条件, "強制", "")
        End If

        If InStr(a執行条件, "ＩＯＣ") <> 0 Then
            a執行条件 = Replace(a執行条件, "ＩＯＣ", "IOC")
        End If

        Conv執行条件 = a執行条件
    End Function


    'マクロから参照されるためPublic... 取引列名にセットしておく
    Function Conv注文種別(ByVal a注文種別 As String) As String

        Dim w As String
        ' Both half-width and full-width spellings are accepted, and Option Compare Text also lets
        ' "ifd" match. Empty input gives "", and any other non-empty text gives ERROR.
        w = Trim(a注文種別)
        Conv注文種別 = ""

        If w = "IFDO" Or w = "ＩＦＤＯ" Then
            Conv注文種別 = "IFDO"
        ElseIf w = "IFD" Or w = "ＩＦＤ" Then
            Conv注文種別 = "IFD"
        ElseIf w = "OCO" Or w = "ＯＣＯ" Then
            Conv注文種別 = "OCO"
        ElseIf w <> "" Then
            Conv注文種別 = "ERROR"
        End If

    End Function


    Function Searchデータ開始列ラベル行() As Boolean
        ' Always reports success without any search being made.
        Searchデータ開始列ラベル行 = True
    End Function

    Function Search状態列位置() As Boolean
        ' Always reports failure without any search being made.
        Search状態列位置 = False
    End Function

    Sub ListClear(ByVal is_head_erase As Boolean)
    End Sub

    Sub Excelを手前に設定()
    End Sub

    Sub Search基本情報位置()
    End Sub

    Function Check基本情報() As Boolean
        ' Acts as a busy guard: the first caller sets g_is_exec and gets True, and later calls
        ' show a warning and get False until g_is_exec is reset elsewhere.
        If Not IsNothing(g_is_exec) And g_is_exec = True Then
            Call DebugMsgBox("処理中です。", MsgBoxStyle.Exclamation, "")
            Check基本情報 = False
        Else
            g_is_exec = True
            Check基本情報 = True
        End If
    End Function


End Module
