' Reads the account's positions from the brokerage web pages shown in the WebView2 control view2
' and builds Plist, a text of tab-separated lines with eight fields each. GetPositionListT first
' checks whether the page is logged in and calls LoginT when it is not. It then makes two passes.
' With comcnt at 0 it reads the cash holdings list row by row, and with comcnt at 1 it reads the
' margin list through an injected script whose JSON result is turned into StockData_Shinyo
' objects. Each pass follows the 次へ links page by page. Results and status go out through the
' shared fields Plist, mess, result, ReturnCd and FinishSW.
Option Compare Text
Option Explicit On
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json

Partial Public Class ClassSbiE
    Inherits ClassBase
    Implements IClassSbiE

    ''' <summary>
    ''' 建玉を取得します
    ''' </summary>
    Public Async Function GetPositionListT() As Task
        ' Errors not caught by the inner handlers land in the outer Catch below; the
        ' Exit_GetPositionListT label sits after End Try, so FinishSW is set whichever way the
        ' method ends.
        Try
            Dim loginSW As Integer
            Dim listItemsCount As Integer
            DebugPrint($"ClassSbiE::GetPositionListT R:000-S00", "Log.txt")
            ' When AssignForm returns True, InitializeAsync is awaited before anything below
            ' touches view2.
            If (AssignForm("SBI", m_userid, m_pass, m_meigi, Me) = True) Then
                Await InitializeAsync()
            End If

            ' Indexes 1 to 8 hold the eight fields of one output line, and index 0 is never used.
            ' The array lives across rows and both passes, so a field a pass never assigns keeps
            ' its earlier value. Index 7 stays Nothing during the cash pass, which VB string
            ' concatenation treats as an empty field.
            Dim plist_step2(8) As String      '追加
            ' Counts lines written across both passes, so a CRLF goes between lines but never
            ' before the first one.
            Dim rmcnt_step2 As Integer

            DebugPrint($"ClassSbiE::GetPositionListT R:000-S01", "Log.txt")
            ' Clearing these keeps text from an earlier call out of this call's result.
            mess = ""
            Plist = ""

        Dim sw As New Stopwatch()
        ' comcnt selects the pass: 0 for cash holdings, 1 for margin positions. It is raised after
        ' paging ends, and the method stops once it reaches 2.
        Dim comcnt As Integer = 0
RetryPosition:
            ' Each pass re-enters here, so login is checked again before the margin list is
            ' opened.
            DebugPrint($"ClassSbiE::GetPositionListT R:000-1", "Log.txt")
            loginSW = 0
            ' The page counts as logged in only if the form is visible, the body HTML lacks the
            ' login prompt text and the URL contains the site's domain. With a hidden form,
            ' loginSW stays 0 and LoginT runs.
            If Form.Visible Then
                DebugPrint($"ClassSbiE::GetPositionListT R:000-1-E", "Log.txt")
                Dim str = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.querySelector('body');e.outerHTML;")
                Dim URL = view2.CoreWebView2.Source
                If InStr(str, "お客様サイトへログイン", vbTextCompare) = 0 And InStr(URL, "sbisec.co.jp", vbTextCompare) > 0 Then
                    loginSW = 1
                End If
            End If
            If (loginSW = 1) Then
                ' Walks home, then domestic, then the local link whose href contains
                ' WPLETstT001Control, waiting after each click. The page text is then checked for
                ' 注文入力, and if it is missing the method falls back to the login path below.
                DebugPrint($"ClassSbiE::GetPositionListT R:000-02", "Log.txt")
                Await view2.ExecuteScriptAsync("document.querySelector('#home-global-nav')?.click();")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep) 'Pageが完全に表示されるまで待つ
                DebugPrint($"ClassSbiE::GetPositionListT R:000-02-01", "Log.txt")
                Await view2.ExecuteScriptAsync("const targetLink = document.querySelector('a#domestic-global-nav'); if (targetLink) { targetLink.click(); } else { console.error('Element with id ""domestic-global-nav"" not found.'); }")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep) 'Pageが完全に表示されるまで待つ
                DebugPrint($"ClassSbiE::GetPositionListT R:000-02-02", "Log.txt")
                Await view2.ExecuteScriptAsync("document.querySelector('ul#domestic-local-nav a[href*=""WPLETstT001Control""]').click();")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep) 'Pageが完全に表示されるまで待つ
                ' ExecuteScriptAsync returns its result JSON-encoded, so innerText arrives as a
                ' quoted, escaped string; InStr still finds the phrase inside it.
                Dim pagetext = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerText;")
                If InStr(pagetext, "注文入力", vbTextCompare) = 0 Then
                    loginSW = 0
                Else
                    loginSW = 1
                End If
            End If
            If (loginSW = 0) Then           'ログインしていない場合
                ' A ReturnCd of -1 or either failure code sets result to -2 and jumps straight to
                ' the exit. For the user-ID error, mess takes errmess; for the timeout, it takes a
                ' fixed message.
                DebugPrint($"ClassSbiE::GetPositionListT R:000-4", "Log.txt")
                Await LoginT()
                If ReturnCd = -1 Then result = -2 : GoTo Exit_GetPositionListT
                If ReturnCd = EnmReturnCode.IZA_RET_USERIDERR Then
                    mess = errmess
                    result = -2
                    GoTo Exit_GetPositionListT
                End If
                If ReturnCd = EnmReturnCode.IZA_RET_IETIMEOUT Then
                    mess = "失敗(IE TimeOut)"
                    result = -2
                    GoTo Exit_GetPositionListT
                End If
                Await Sleep(m_option_sleep)
                '2024.04.30追加
                DebugPrint($"ClassSbiE::OrderAllCancelT R:000-04-01", "Log.txt")
                ' After a fresh login this repeats the domestic and WPLETstT001Control clicks, so
                ' both login paths end on the same page before the list link is chosen.
                Await view2.ExecuteScriptAsync("document.querySelector('#domestic-global-nav').click();")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
                DebugPrint($"ClassSbiE::OrderAllCancelT R:000-04-02", "Log.txt")
                Await view2.ExecuteScriptAsync("document.querySelector('ul#domestic-local-nav a[href*=""WPLETstT001Control""]').click();")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep)
                '2024.04.30追加
            End If
            '建玉一覧へ
            If (comcnt = 0) Then
                ' Pass 0 clicks the nav link whose text includes 保有株式, and pass 1 the one that
                ' includes 信用返済・現引現渡. Because of ?., a missing link is simply not clicked, and the
                ' pass then reads whatever page is showing.
                DebugPrint($"ClassSbiE::GetPositionListT R:003", "Log.txt")
                Await view2.ExecuteScriptAsync("Array.from(document.querySelectorAll('a.slc-nav-link')).find(a=>a.textContent.trim().includes('保有株式'))?.click();")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep) 'Pageが完全に表示されるまで待つ
                sw.Restart()    '追加20240630
            Else
                DebugPrint($"ClassSbiE::GetPositionListT R:004", "Log.txt")
                Await view2.ExecuteScriptAsync("Array.from(document.querySelectorAll('a.slc-nav-link')).find(a=>a.textContent.trim().includes('信用返済・現引現渡'))?.click();")
                Await EdgeComplete(確認文, 0, 0)
                Await Sleep(m_option_sleep) 'Pageが完全に表示されるまで待つ
                sw.Restart()    '追加20240630
            End If

' Paging returns here after each 次へ click, so pass 0 recounts rows and pass 1 reruns the script on
' every new page.
NextPagePosition:
            If (comcnt = 0) Then
                ' Only direct li rows of the table are counted, which matches the row indexes
                ' passed to GetElementTextAsync. A count of 0 skips the row loop, and the method
                ' still goes on to paging.
                Dim listItemsCountStr = Await view2.ExecuteScriptAsync("document.querySelectorAll('ul.seeds-table[role=""table""] > li.seeds-table-row[role=""row""]').length;")
                listItemsCount = Integer.Parse(listItemsCountStr.Trim(""""c))
                DebugPrint($"ClassSbiE::GetPositionListT listItemsCount = {listItemsCount}", "Log.txt")
                DebugPrint($"ClassSbiE::GetPositionListT listItemsCountResult = {listItemsCountStr}", "Log.txt")
                DebugPrint($"ClassSbiE::GetPositionListT listItemsCount = {listItemsCount}", "Log.txt")
            End If

            ' In pass 0, an error outside the per-row Try is logged and the method still moves on
            ' to paging.
            Try
                Dim rno As Integer
                If (comcnt = 0) Then
                    For rno = 0 To listItemsCount - 1
                        Try
                        'プロファイル名
                        Dim namecode = Await GetElementTextAsync(rno, ".col-brand")

                        '建株数
                        Dim quantity = Await GetElementTextAsync(rno, ".col-hold")

                        '評価額
                        Dim price = Await GetElementTextAsync(rno, ".col-unit")

                        '評価額
                        Dim unit_price = Await GetElementTextAsync(rno, ".col-price")

                        Dim ratio = Await GetElementTextAsync(rno, ".col-profit-loss")

                        ' VB strings have no escapes, so "\n" here is the two-character sequence
                        ' backslash-n, not a line feed. The first part goes to field 3 and the
                        ' second to field 1.
                        Dim name = Split(namecode, "\n")
                        ' Keeps the first part of the price text and strips 円 and commas; for
                        ' example "1,234.5円" becomes "1234.5".
                        Dim name_price = Replace(Split(price, "\n")(0), "円", "")
                        name_price = Replace(name_price, ",", "")
                        name_price = Trim(name_price)
                        ' The quantity text "1,250株" becomes "1250".
                        Dim name_unit = Trim(Replace(Replace(Split(quantity, "\n")(0), "株", ""), ",", ""))
                        ' name needs at least two parts. A brand cell without the separator throws
                        ' here, and the Catch at the end of the loop body skips only that row.
                        plist_step2(1) = name(1)
                        plist_step2(2) = ""
                        plist_step2(3) = name(0)
                        ' In the cash pass, field 2 is always empty and field 6 is always 買建.
                        plist_step2(6) = "買建"
                        plist_step2(8) = name_price '約定単価

                        Dim stock_count As Integer = 0, single_stock As Integer = 0
                        Dim Multi_Of_100 As Integer = 0

                        ' CInt throws on an empty or non-numeric string, which also skips the row
                        ' through the Catch below.
                        stock_count = CInt(name_unit)
                        ' Splits the share count into round lots and a remainder. For 1250,
                        ' Multi_Of_100 is 1200 and single_stock is 50, giving a 現物 line of 1200
                        ' and a 単元未満株 line of 50. A count of 300 gives only the first line, 80
                        ' gives only the second, and 0 gives none.
                        Multi_Of_100 = (stock_count \ 100) * 100
                        single_stock = stock_count Mod 100

                        Debug.Print($"name_unit = {name_unit},stock_count = {stock_count}")
                        If Not (Multi_Of_100 = 0) Then
                            plist_step2(4) = CStr((Multi_Of_100))
                            plist_step2(5) = "現物"    '売買区分（買呼・・・）
                            rmcnt_step2 += 1
                            ' Every line except the very first of the call is preceded by CRLF.
                            If (rmcnt_step2 > 1) Then
                                Plist += vbCrLf
                            End If
                            ' Fields 1 to 8 are each followed by a tab, so every line ends with a
                            ' trailing tab.
                            For ii = 1 To 8
                                Plist += plist_step2(ii) + vbTab
                            Next
                        End If
                        If Not (single_stock = 0) Then
                            plist_step2(4) = CStr((single_stock))
                            plist_step2(5) = "単元未満株"    '売買区分（買呼・・・）
                            rmcnt_step2 += 1
                            If (rmcnt_step2 > 1) Then
                                Plist += vbCrLf
                            End If
                            For ii = 1 To 8
                                Plist += plist_step2(ii) + vbTab
                            Next
                        End If
                        Catch rowEx As Exception
                            DebugPrint("ClassSbiE::GetPositionListT R:003-E", "Log.txt")
                        End Try
                    Next
                End If
            Catch ex As Exception
                DebugPrint("ClassSbiE::GetPositionListT R:003-E", "Log.txt")
            End Try

            ' Only the margin pass uses the script; the cash pass has already read its rows above.
            If (comcnt <> 0) Then
JavaScript_Step_1:
                Dim js1 As String
                ' Defines extractStockData in the page's global scope. It returns one object per
                ' visible position row nested under each stock row, so one stock can yield several
                ' objects. Header rows and seeds-hide rows are skipped, and missing cells become
                ' 'N/A'. Quantity and price lose their commas, and profit loses its commas and
                ' plus signs.
                js1 = "
                            function extractStockData() {
                                const stockList = [];

                                // 銘柄全体を囲む行（ul.seeds-table の直接の子である li.seeds-table-row）を取得します。
                                // これにより、ネストされた内側の行を誤って取得するのを防ぎます。
                                // また、ヘッダー行（.seeds-table-header）は除外します。
                                const tableRows = document.querySelectorAll('ul.seeds-table > li.seeds-table-row:not(.seeds-table-header)');

                                tableRows.forEach(row => {
                                  // 銘柄名とコードは、この銘柄の全てのポジションで共通なので、最初に取得します。
                                  const codeElement = row.querySelector('.width-code');
                                  if (!codeElement) return;

                                  const nameLink = codeElement.querySelector('a.seeds-link');
                                  const codeDiv = codeElement.querySelector('div:last-child');
                                  if (!nameLink || !codeDiv) return;

                                  const stockName = nameLink.textContent.trim();
                                  const stockCode = codeDiv.textContent.trim();

                                  // 1つの銘柄内にある複数のポジション（買建/売建など）の行を取得します。
                                  const positionRows = row.querySelectorAll('.width-half > .seeds-table > li.seeds-table-row:not(.seeds-hide)');

                                  // 取得した各ポジションの行をループ処理します。
                                  positionRows.forEach(positionRow => {
                                    // ---- ここから下の処理は、positionRow を基準に情報を取得します ----

                                    // 売買区分を取得
                                    const tradeTypeElement = positionRow.querySelector('.width-trade .seeds-font-bold');
                                    const tradeType = tradeTypeElement ? tradeTypeElement.textContent.trim() : 'N/A';

                                    // 建株数を取得
                                    const countElement = positionRow.querySelector('.width-count');
                                    const quantityElement = countElement ? countElement.querySelector('.number-cell') : null;
                                    const quantity = quantityElement ? quantityElement.textContent.trim().replace(/,/g, '') : 'N/A';

                                    // 建単価を取得
                                    const priceElement = positionRow.querySelector('.width-price');
                                    // 元のコードのセレクタを活かし、positionRowを起点とします
                                    const unitPriceElement = priceElement ? priceElement.querySelector('div:first-child .seeds-inline') : null;
                                    const unitPrice = unitPriceElement ? unitPriceElement.textContent.trim().replace(/,/g, '') : 'N/A';

                                    // 評価損益を取得
                                    const profitElement = positionRow.querySelector('.width-profit');
                                    // 利益(seeds-text-buy)か損失(seeds-text-sell)かに関わらず取得できるようセレクタを修正
                                    const profitValueElement = profitElement ? profitElement.querySelector('.number-cell') : null;
                                    const profit = profitValueElement ? profitValueElement.textContent.trim().replace(/[,+]/g, '') : 'N/A';

                                    // 市場、期限を取得
                                    const marketElement = positionRow.querySelector('.width-market');
                                    // <br>タグをスペースに置換し、連続する空白を整理します
                                    const marketText = marketElement ? marketElement.innerHTML.trim().replace(/<br\s*\/?>/gi, ' ').replace(/\s+/g, ' ').trim() : 'N/A';

                                    // 建日、返済期限を取得
                                    const dateElement = positionRow.querySelector('.width-date');
                                    // 改行をスペースに置換し、連続する空白を整理します
                                    const dateText = dateElement ? dateElement.textContent.trim().replace(/\n/g, ' ').replace(/\s+/g, ' ').trim() : 'N/A';

                                    // 取得した情報をオブジェクトとしてstockListに追加
                                    stockList.push({
                                      stockName: stockName,
                                      stockCode: stockCode,
                                      tradeType: tradeType,
                                      quantity: quantity,
                                      unitPrice: unitPrice,
                                      profit: profit,
                                      market: marketText,
                                      date: dateText
                                    });
                                  });
                                });

                                return stockList;
                            }
                        "
                Try
                    ' The first call only defines the function. The second call's return value is
                    ' the array serialized as JSON, which Json.NET maps onto StockData_Shinyo by
                    ' property name.
                    Await view2.CoreWebView2.ExecuteScriptAsync(js1)
                    Dim resultJson As String = Await view2.CoreWebView2.ExecuteScriptAsync("extractStockData();")
                    ' JSON文字列をStockDataのリストに変換
                    Dim stockDataList = JsonConvert.DeserializeObject(Of List(Of StockData_Shinyo))(resultJson)

                    For Each item In stockDataList
                        ' This text came through JSON deserialization, so real line feeds separate
                        ' code and name here. brand(1) goes to field 1 and brand(0) to field 3. A
                        ' value without a line feed makes brand(1) throw, which ends this page's
                        ' remaining items through the Catch.
                        Dim brand = Split(item.stockCode, vbLf)
                        ' market had its br tags turned into spaces, so it usually comes back as a
                        ' single piece and is then split on spaces. For example, "東証 6ヶ月" gives
                        ' hold(0) "東証" for field 2 and hold(1) "6ヶ月" for field 5.
                        Dim hold As Object = ExtractTextFromHtml(item.market)
                        If hold.Count = 1 Then      'hold.count=1の時、前後に空白文字がないため追加
                            hold = CStr(hold(0)).Split(" ").ToList
                        End If
                        If Not hold.Count = 0 Then
                            plist_step2(1) = Trim(brand(1))
                            plist_step2(2) = Trim(hold(0))
                            plist_step2(3) = Trim(brand(0))
                            plist_step2(4) = Trim(item.quantity)    '建株数
                            plist_step2(5) = Trim(hold(1))    '売買区分（買呼・・・）
                            ' Two term texts are renamed: 1日 becomes 日計り and 6ヶ月 becomes 制度. Any
                            ' other text passes through unchanged.
                            If plist_step2(5) = "1日" Then
                                plist_step2(5) = "日計り"
                            End If
                            If plist_step2(5) = "6ヶ月" Then
                                plist_step2(5) = "制度"   '制度
                            End If
                            plist_step2(6) = Trim(item.tradeType)    '買・売
                            plist_step2(7) = ""    '未使用
                            plist_step2(8) = Trim(item.unitPrice)    '約定単価

                            rmcnt_step2 += 1
                            If (rmcnt_step2 > 1) Then       '最初の一回以外は改行を設定
                                Plist += vbCrLf
                            End If
                            For ii = 1 To 8
                                Plist += plist_step2(ii) + vbTab
                            Next
                        End If
                    Next
                Catch ex As Exception
                    DebugPrint("ClassSbiE::GetPositionListT R:004-E", "Log.txt")
                Exit_getData:
                End Try
            End If

            ' Builds a script that clicks the first link whose innerText is exactly 次へ and returns
            ' its index, or -1 if there is none. js is a shared StringBuilder, so setting Length
            ' to 0 clears text left by earlier scripts.
            DebugPrint($"ClassSbiE::GetPositionListT R:006", "Log.txt")
            js.Length = 0
            js.AppendLine("var ino=-1")
            js.AppendLine("for (let i = 0; i < document.links.length; i++)")
            js.AppendLine("{")
            js.AppendLine("  str=document.links[i].innerText")
            js.AppendLine("  if(str=='次へ') {")
            js.AppendLine("    document.links[i].click();")
            js.AppendLine("    ino=i;")
            js.AppendLine("    break;")
            js.AppendLine("  }")
            js.AppendLine("}")
            js.AppendLine("ino;")
            Dim ret As String = Await view2.ExecuteScriptAsync(js.ToString())
            ' -1 means no further page, so this pass ends. Otherwise the method waits for the new
            ' page and reads it through NextPagePosition.
            If CInt(ret) = -1 Then GoTo exit_nextpage_end
            Await EdgeComplete(確認文, 0, 0)
            Await Sleep(m_option_sleep) 'Pageが完全に表示されるまで待つ
            GoTo NextPagePosition
exit_nextpage_end:
            ' After pass 0, comcnt becomes 1 and control goes back to RetryPosition for the margin
            ' list. After pass 1 it becomes 2 and the method finishes.
            comcnt += 1
            If (comcnt <= 1) Then
                GoTo RetryPosition
            End If

        Catch e As Exception
            ' Any error reaching here reports as IZA_RET_USERIDERR with mess from
            ' HandleOrderException. Plist keeps whatever lines were gathered before the error.
            DebugPrint("ClassSbiE::GetPositionListT R:007", "Log.txt")
            DebugPrint(e.Message, "Log.txt")
            ReturnCd = EnmReturnCode.IZA_RET_USERIDERR
            mess = HandleOrderException("GetPositionListT", "建玉取得", e, False, True)
        End Try
Exit_GetPositionListT:
        ' Both normal completion and the login-failure jumps arrive here, so FinishSW is set to 1
        ' on every path.
        DebugPrint($"ClassSbiE::GetPositionListT R:008", "Log.txt")
        FinishSW = 1
    End Function

    ''' <summary>
    ''' The text pieces of an HTML fragment, one per run of text between tags, trimmed and with
    ''' entities decoded: 東証 and 6ヶ月 in two span tags give two pieces, plain text gives one.
    ''' </summary>
    Private Shared Function ExtractTextFromHtml(s As String) As List(Of String)
        Dim list As New List(Of String)
        ' If(s, "") turns Nothing into an empty list instead of an exception. Text with no tags at
        ' all comes back as one piece, which is the case the caller splits on spaces.
        For Each piece In System.Text.RegularExpressions.Regex.Split(If(s, ""), "<[^>]*>")
            piece = Trim(System.Web.HttpUtility.HtmlDecode(piece))
            If piece <> "" Then list.Add(piece)
        Next
        Return list
    End Function

End Class

''' <summary>
''' LoginT's failure codes in ReturnCd, as GetPositionListT reads them: 8 an error, 9 a timeout.
''' </summary>
Public Enum EnmReturnCode
    ''' <summary>
    ''' These are the values GetPositionListT compares ReturnCd against after LoginT.
    ''' </summary>
    IZA_RET_USERIDERR = 8
    IZA_RET_IETIMEOUT = 9
End Enum

''' <summary>
''' One margin position as extractStockData() in GetPositionListT returns it.
''' </summary>
Public Class StockData_Shinyo
    ''' <summary>
    ''' Property names must match the keys of the objects pushed in extractStockData for Json.NET to
    ''' fill them. date is bracketed because Date is a VB keyword.
    ''' </summary>
    Public Property stockName As String
    Public Property stockCode As String
    Public Property tradeType As String
    Public Property quantity As String
    Public Property unitPrice As String
    Public Property profit As String
    Public Property market As String
    Public Property [date] As String
End Class
