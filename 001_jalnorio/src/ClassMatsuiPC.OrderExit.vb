' Closes an existing cash holding or margin position by driving a browser through the broker's web
' order pages. The function first checks that the shared browser object is still on the broker's
' site and logs in again if it is not. It then reloads the frame page, opens the stock-trading
' link, and loads the holdings or margin list within the session. It filters that list by code,
' clicks the sell or repay link of a matching row, and fills quantity, execution condition, price
' and validity. It then submits for confirmation, enters the PIN and, outside test mode, places
' the order, waiting on IE_CompleteM and sleeping m_option_sleep after every page change.
Option Compare Text
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports MSHTML
Imports SHDocVw
Imports System.Reflection
Imports System.Threading
Imports System.Web
Partial Public Class ClassMatsuiPC
	Inherits ClassBase
	''' <summary>
	''' Closes a position by driving the browser page by page. Returns 1 when the order was placed
	''' (or test mode stopped at confirmation), 0 or -1 for refusals and bad input, and -2 for
	''' timeouts, session loss or runtime errors. out状態 carries the matching status text.
	''' </summary>
	Public Function OrderExitSP(ByVal aCode As String, ByVal aMarket As String, ByVal aNum As Integer, ByVal a執行 As String, ByVal aValue As Double, ByVal a取引区分 As String, ByVal a逆指値発動後指値 As Double, ByVal a追跡トリガー As Double, ByVal a追跡予約値段 As Double, ByVal a注文期限 As String, ByRef out状態 As String) As Integer
		' Unexpected runtime errors jump to EndWithError, which reports the error and returns -2.
		On Error GoTo EndWithError
		' Cleared so that a value of 1 seen after a failed Login cannot be left over from an
		' earlier call.
		timeout_flag = 0

		OrderExitSP = 0

		DebugPrint("OrderExit R:000", "Log.txt")
		Dim RET As Integer
		RET = 0

		Dim doccheck As HTMLDocument

		' Errors are suppressed while probing the browser; if the loaded URL lacks the site name
		' (case-insensitive), the reference is dropped so the login branch below reconnects.
		On Error Resume Next
		doccheck = ObjIE_matsuiPC.Document
		If InStr(LCase(doccheck.url), "matsui", vbTextCompare) = 0 Then
			ObjIE_matsuiPC = Nothing
			DebugPrint("OrderExit R:001", "Log.txt")
		End If

		On Error GoTo 0

		On Error Resume Next
		' A missing browser forces Logout then Login; a failed login returns -2, with the timeout
		' status text set only when timeout_flag is 1.
		If IsNothing(ObjIE_matsuiPC) Then
			Logout()
			If Login() = False Then
				If timeout_flag = 1 Then
					DebugMsgBox("タイムアウトエラーが発生しました。", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, "")
					out状態 = "失敗(IE TimeOut)"
				End If
				RET = -2
				GoTo Error_Exit_RET
			End If
		End If
		On Error GoTo 0


		On Error GoTo EndWithError
		Dim doc As HTMLDocument
		doc = ObjIE_matsuiPC.Document
		DebugPrint("OrderExit R:002", "Log.txt")
		' urlf caches the first frame's source URL, so it is read from the page once and reused by
		' later calls.
		If urlf = "" Then urlf = doc.getElementsByTagName("frame").item(0).src

		' The window stays hidden during the navigation steps and is shown again once the position
		' list has loaded.
		ObjIE_matsuiPC.Visible = False
		ObjIE_matsuiPC.Navigate(urlf)
		' A nonzero result from IE_CompleteM means the page did not finish loading in time, which
		' ends the call with -2.
		If IE_CompleteM(ObjIE_matsuiPC, 確認文2, 10, 10000) <> 0 Then
			out状態 = "失敗(IE TimeOut)"
			Return (-2)
		End If
		Thread.Sleep(m_option_sleep)

		DebugPrint("OrderExit R:003", "Log.txt")
		Dim o As HTMLAnchorElement
		' The first anchor whose text contains the stock-trading label is clicked, and its href is
		' kept in both the cash and margin URL fields.
		For Each o In doc.getElementsByTagName("A")
			If InStr(o.innerText, "株式取引", vbTextCompare) > 0 Then
				m_Genbutsu_Url = o.href
				m_Shinyou_Url = o.href
				o.click()
				Exit For
			End If
		Next

		If IE_CompleteM(ObjIE_matsuiPC, 確認文2, 10, 10000) <> 0 Then
			RET = -2
			out状態 = "失敗(IE TimeOut)"
			Return (RET)
		End If
		Thread.Sleep(m_option_sleep)

		DebugPrint("OrderExit R:004", "Log.txt")
		Dim comm_url As String
		Dim sKey As String
		' session_ID is cut from the current URL with cutoff and appended to the list URLs below,
		' so those pages open in the same session.
		session_ID = cutoff(doc.url, ".jsp", "", 1, 0, 0)

		Dim add_kikan As String
		add_kikan = ""

		' The trade kind picks the list page and the heading text expected on it; for margin
		' trades add_kikan holds the term label that a row must contain (half-year for 制度,
		' indefinite otherwise).
		If a取引区分 = "現物" Then
			comm_url = "https://www.deal.matsui.co.jp/servlet/ITS/stock/StkHavingList" & session_ID
			sKey = "現物売＜保有銘柄一覧＞"
		Else
			'信用 or 制度
			comm_url = "https://www.deal.matsui.co.jp/servlet/ITS/stock/MrgRefundList" & session_ID
			sKey = "信用返済＜建玉一覧＞"

			If a取引区分 = "制度" Then
				add_kikan = "（半年）"
			Else
				add_kikan = "（無期）"
			End If
		End If
		ObjIE_matsuiPC.Navigate(comm_url)
		If IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000) <> 0 Then
			out状態 = "失敗(IE TimeOut)"
			Return (-2)
		End If

		Thread.Sleep(m_option_sleep)

		ObjIE_matsuiPC.Visible = True

		Dim Sts As Integer
		Dim j As Long, k As Integer
		Dim H As HTMLTable, R As HTMLTableRow, C As HTMLTableCell
		' A "connection cancelled" page means the session expired, and a page without the expected
		' heading is unexpected; both return -2 and ask for a connection reset.
		Sts = InStr(doc.body.outerHTML, "接続がキャンセルされました。", vbTextCompare)

		DebugPrint("OrderExit R:005", "Log.txt")
		If Sts <> 0 Then
			RET = -2
			Excelを手前に設定()
			out状態 = "失敗(要接続リセット)"
			DebugMsgBox("しばらく操作が行われていなかったので、接続がキャンセルされました。接続リセットをお試しください。", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, "")
		ElseIf InStr(doc.body.outerHTML, sKey, vbTextCompare) = 0 Then
			'            リセットページでない
			DebugPrint("OrderExit R:006", "Log.txt")
			RET = -2
			Excelを手前に設定()
			out状態 = "失敗(要接続リセット)"
			DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, "")
		Else
			'次頁
			out状態 = "処理中"
			DebugPrint("OrderExit R:007", "Log.txt")
			' Only market codes t, q, n, f, s or an empty code pass after ConvMarketCode; any
			' other value returns -1.
			aMarket = ConvMarketCode(aMarket)
			If aMarket = "t" Or aMarket = "q" Then
			ElseIf aMarket = "n" Then
			ElseIf aMarket = "f" Then
			ElseIf aMarket = "s" Then
			ElseIf aMarket = "" Then
				''                取引市場省略
			Else
				RET = -1
				Excelを手前に設定()
				out状態 = "失敗(取引市場が不正です)"
				GoTo Error_Exit_RET
			End If

			' Both values are normalised before the string comparisons below, which match only the
			' converted forms.
			a取引区分 = Conv取引区分(a取引区分)
			a執行 = Conv執行条件(a執行, True)

			If IsNothing(aValue) Then
				aValue = 0
			End If

			' The search box has a different name on the holdings list and the margin list; the
			' code is typed there and the 更新 button reloads the filtered list.
			If a取引区分 = "現物" Then
				sKey = "searchDscrCD"
			Else
				sKey = "searchDscr"
			End If
			DebugPrint("OrderExit R:008", "Log.txt")
			Dim inp As HTMLInputElement
			inp = doc.all.item(sKey, Missing.Value)
			inp.value = aCode

			For Each inp In doc.getElementsByTagName("INPUT")
				If inp.alt = "更新" Then
					inp.click()
					Exit For
				End If
			Next
			If IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000) <> 0 Then
				RET = -2
				out状態 = "失敗(IE TimeOut)"
				Return (RET)
			End If
			Thread.Sleep(m_option_sleep)

			j = 0


			DebugPrint("OrderExit R:009", "Log.txt")
			Dim PositionKubun As String
			' The sign of aNum picks the side being closed: positive closes 売建 rows, zero or
			' negative closes 買建 rows, and Math.Abs(aNum) is the quantity, so aNum = -300 closes
			' 300 shares of a buy position.
			If aNum > 0 Then
				PositionKubun = "売建"
			Else
				PositionKubun = "買建"
			End If

			H = Nothing

			j = 0
			' The list table is the first one whose trimmed text begins with the account-type
			' heading; j makes the loop stop at that first match.
			For Each H In doc.getElementsByTagName("TABLE")
				If InStr(VB.Left(VB.Trim(H.innerText), 6), "注文口座区分", vbTextCompare) > 0 Then
					j = j + 1
					If j = 1 Then
						Exit For
					End If
				End If
			Next

			' No cash balance returns -1 with a message, while no margin positions returns 0 with
			' a status only.
			If InStr(H.innerText, "株式残高はありません。", vbTextCompare) > 0 Then
				RET = -1
				out状態 = "失敗(株式残高なし)"
				Excelを手前に設定()
				DebugMsgBox("株式残高がありません。", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, "")
			ElseIf InStr(H.innerText, "保有建玉がありません。", vbTextCompare) > 0 Then
				RET = 0
				out状態 = "失敗(保有建玉なし)"
			Else

				DebugPrint("OrderExit R:010", "Log.txt")
				k = 0
				' Every row qualifies for cash trades; a margin row must contain the side label
				' and the term label. The first 売 or 返済 link in a qualifying row is clicked and
				' jumps to ContinueMei, and falling out of the loop returns -1.
				For Each R In H.getElementsByTagName("TR")
					If (a取引区分 = "現物") Or ((InStr(R.innerText, PositionKubun, vbTextCompare) > 0 And InStr(R.outerHTML, add_kikan, vbTextCompare) > 0)) Then
						k = k + 1
						Dim A As HTMLAnchorElement
						For Each A In R.getElementsByTagName("A")
							If A.innerText = "売" Or A.innerText = "返済" Then
								A.click()
								If IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000) <> 0 Then
									RET = -2
									out状態 = "失敗(IE TimeOut)"
									Return (RET)
								End If
								Thread.Sleep(m_option_sleep)
								GoTo ContinueMei
							End If
						Next
					End If
				Next
				RET = -1
				out状態 = "失敗(該当建玉なし)"
				Excelを手前に設定()
				DebugMsgBox("該当する建区分の建玉がありません。", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground, "")
				GoTo Error_Exit_RET
ContinueMei:


				DebugPrint("OrderExit R:011", "Log.txt")
				' The order-entry page must appear after the click; otherwise the code choice is
				' treated as invalid and -1 is returned.
				If InStr(doc.body.outerHTML, "注文内容入力", vbTextCompare) > 0 Then
				Else
					'                銘柄指定エラー
					RET = -1
					out状態 = "失敗(銘柄指定エラー)"
					GoTo Error_Exit_RET
				End If

				Dim l執行フラグ As Integer
				Dim l残数量 As Integer
				Dim l約定数量 As Integer

				Dim t As Integer, q As Integer
				q = 0
				' l残数量 starts at the requested quantity and is spread across the position lots
				' below.
				l残数量 = Math.Abs(aNum)
				j = 0
				k = 0

				' Stop and trailing orders use their own entry form, reached through a link, and
				' that page must load before the fields are filled.
				If a執行 = "逆指" Then
					DebugPrint("OrderExit R:012", "Log.txt")
					For Each o In doc.getElementsByTagName("a")
						If o.innerText = "逆指値" Then
							o.click()
							Exit For
						End If
					Next

					If IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000) <> 0 Then
						RET = -2
						out状態 = "失敗(IE TimeOut)"
						Return (RET)
					End If
					Thread.Sleep(m_option_sleep)
				ElseIf a執行 = "追跡指値" Then
					DebugPrint("OrderExit R:013", "Log.txt")
					For Each o In doc.getElementsByTagName("a")
						If o.innerText = "追跡指値" Then
							o.click()
							Exit For
						End If
					Next

					If IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000) <> 0 Then
						RET = -2
						out状態 = "失敗(IE TimeOut)"
						Return (RET)
					End If
					Thread.Sleep(m_option_sleep)
				End If

				DebugPrint("OrderExit R:014", "Log.txt")
				' Cash orders take one quantity field; margin orders take a quantity per position
				' lot.
				If a取引区分 = "現物" Then
					For Each inp In doc.getElementsByTagName("INPUT")
						If inp.name = "orderNominal" Then
							inp.value = Str(Math.Abs(aNum))
							Exit For
						End If
					Next
				Else
					' Each row holding a nominal_ input is one lot; its first cell without the
					' side label is read as the lot size, and the lot gets the smaller of that and
					' the remainder. Example: 500 requested over lots of 300 and 400 fills 300
					' then 200, and the remainder reaches 0.
					For Each H In doc.getElementsByTagName("TABLE")
						If VB.Left(VB.Trim(H.innerText), 6) = "注文内容入力" Then Exit For
					Next

					For Each R In H.getElementsByTagName("TR")
						If InStr(Trim(R.innerHTML), "nominal_", vbTextCompare) = 0 Then
						Else
							''復元数量入力
							q = 0
							For Each C In R.getElementsByTagName("TD")
								If InStr(C.innerText, PositionKubun, vbTextCompare) > 0 Then
								Else
									If q = 0 Then
										t = Trim(C.innerText)
										If l残数量 > t Then
											l約定数量 = t
											l残数量 = l残数量 - t
										Else
											l約定数量 = l残数量
											l残数量 = 0
										End If
										q = 1
									End If
								End If
							Next
							For Each inp In R.getElementsByTagName("INPUT")
								If InStr(inp.name, "nominal_", vbTextCompare) > 0 Then
									inp.value = Trim(l約定数量)
								End If
							Next

							If l残数量 = 0 Then
								Exit For
							End If
						End If
					Next

					' Lots that sum to less than the requested quantity leave a remainder, which
					' returns -1 before anything is submitted.
					If l残数量 > 0 Then
						DebugPrint("OrderExit R:015", "Log.txt")
						RET = -1
						out状態 = "失敗(数量指定オーバー)"
						GoTo Error_Exit_RET
					End If
				End If

				DebugPrint("OrderExit R:016", "Log.txt")

				On Error Resume Next
				On Error GoTo EndWithError
				DebugPrint("OrderExit R:017", "Log.txt")
				' A stop order needs the triggerPrice field; its absence means the account cannot
				' place such orders, and 0 is returned.
				If InStr(doc.body.outerHTML, "triggerPrice", vbTextCompare) = 0 And a執行 = "逆指" Then
					RET = 0
					out状態 = "失敗 (逆指値・返済予約注文口座を開設してください。)"
				Else
					Dim inp1 As HTMLInputElement
					' Market variants tick orderNari and limit variants write aValue to orderPrc.
					' The execCondCD radio then sets timing: 0 plain, 2 at open, 3 at close, 1 for
					' 不成 and 指成, and 4 for IOC.
					Select Case a執行
						Case "成行"
							inp1 = doc.all.item("orderNari", Missing.Value)
							inp1.checked = True
							CType(doc.getElementById("execCondCD_0"), HTMLInputElement).click()
						Case "寄成"
							inp1 = doc.all.item("orderNari", Missing.Value)
							inp1.checked = True
							CType(doc.getElementById("execCondCD_2"), HTMLInputElement).click()
						Case "引成"
							inp1 = doc.all.item("orderNari", Missing.Value)
							inp1.checked = True
							CType(doc.getElementById("execCondCD_3"), HTMLInputElement).click()
						Case "指値"
							inp1 = doc.all.item("orderPrc", Missing.Value)
							inp1.value = Trim(aValue)
							CType(doc.getElementById("execCondCD_0"), HTMLInputElement).click()
						Case "寄指"
							inp1 = doc.all.item("orderPrc", Missing.Value)
							inp1.value = Trim(aValue)
							CType(doc.getElementById("execCondCD_2"), HTMLInputElement).click()
						Case "引指"
							inp1 = doc.all.item("orderPrc", Missing.Value)
							inp1.value = Trim(aValue)
							CType(doc.getElementById("execCondCD_3"), HTMLInputElement).click()
						Case "不成"
							inp1 = doc.all.item("orderPrc", Missing.Value)
							inp1.value = Trim(aValue)
							CType(doc.getElementById("execCondCD_1"), HTMLInputElement).click()
						Case "指成"
							inp1 = doc.all.item("orderPrc", Missing.Value)
							inp1.value = Trim(aValue)
							CType(doc.getElementById("execCondCD_1"), HTMLInputElement).click()
						Case "IOC"
							inp1 = doc.all.item("orderPrc", Missing.Value)
							inp1.value = Trim(aValue)
							CType(doc.getElementById("execCondCD_4"), HTMLInputElement).click()
						' The stop trigger is aValue; a nonzero a逆指値発動後指値 becomes the limit price
						' after triggering, and zero selects market after triggering.
						Case "逆指"
							inp1 = doc.all.item("triggerPrice", Missing.Value)
							inp1.value = Trim(aValue)
							If a逆指値発動後指値 <> 0 Then
								inp1 = doc.all.item("reserveOrderPrc", Missing.Value)
								inp1.value = Trim(a逆指値発動後指値)
							Else
								inp1 = doc.all.item("reserveOrderNari", Missing.Value)
								inp1.checked = True
							End If
						' A trailing order fills price and trigger; a positive reserve price is
						' entered, and zero or negative selects the market option instead.
						Case "追跡指値"
							inp1 = doc.all.item("orderPrc", Missing.Value)
							inp1.value = Trim(aValue)
							inp1 = doc.all.item("triggerPrice", Missing.Value)
							inp1.value = Trim(a追跡トリガー)
							If a追跡予約値段 > 0 Then
								inp1 = doc.all.item("reserveOrderPrc", Missing.Value)
								inp1.value = Trim(a追跡予約値段)
							Else
								inp1 = CType(doc.getElementById("reserveOrderNari_1"), HTMLInputElement)
								inp1.click()
							End If
						' An unknown execution leaves RET at 0 and ends with an invalid-execution
						' status.
						Case Else
							DebugPrint("OrderExit R:018", "Log.txt")
							out状態 = "失敗(不正な執行)"
							Excelを手前に設定()
							DebugMsgBox("不正な「執行」です。サポート窓口(http://www.support-desk.example/inq/)へお問い合わせ下さい。(" & a執行 & ")", vbExclamation, "")
							GoTo Error_Exit_RET
					End Select

					' Validity is set only for empty, 成行, 指値 and 逆指: 当日 picks validDt "0", any
					' other non-empty term picks "1", and empty keeps the page default.
					If a執行 = "" Or a執行 = "成行" Or a執行 = "指値" Or a執行 = "逆指" Then
						If a注文期限 = "当日" Then
							Call RadioClick(doc, "validDt", "0", l執行フラグ)
						ElseIf a注文期限 <> "" Then
							Call RadioClick(doc, "validDt", "1", l執行フラグ)
						End If
					End If

					For Each inp1 In doc.getElementsByTagName("INPUT")
						If inp1.alt = "注文確認" Then Exit For
					Next
					inp1.click()
					If IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000) <> 0 Then
						RET = -2
						out状態 = "失敗(IE TimeOut)"
						Return (RET)
					End If
					Thread.Sleep(m_option_sleep)

					' On the confirmation page, out-of-hours text returns -2. The confirmation
					' heading sets RET to 1 and continues. Known rejection texts map to -2 or -1,
					' and any other page ends with RET 0.
					Sts = InStr(doc.body.outerHTML, "時間外エラー", vbTextCompare)
					If Sts <> 0 Then
						DebugPrint("OrderExit R:019", "Log.txt")
						RET = -2
						out状態 = "失敗(時間外エラー)"
					Else
						Sts = InStr(doc.body.outerHTML, "注文条件確認", vbTextCompare)
						If Sts <> 0 Then
							DebugPrint("OrderExit R:020", "Log.txt")
							RET = 1
							out状態 = "成功"
						Else
							RET = 0

							Sts = InStr(doc.body.outerHTML, "ただいまこの市場での注文は受付けておりません。", vbTextCompare)
							If Sts <> 0 Then
								DebugPrint("OrderExit R:021", "Log.txt")
								RET = -2
								out状態 = "失敗(時間外エラー)"
								GoTo Error_Exit_RET
							End If

							Sts = InStr(doc.body.outerHTML, "株数が無効です。売買単位、数量をご確認ください。", vbTextCompare)
							If Sts <> 0 Then
								DebugPrint("OrderExit R:022", "Log.txt")
								RET = -1
								out状態 = "失敗(売買単位不正)"
								GoTo Error_Exit_RET
							End If

							Sts = InStr(doc.body.outerHTML, "制限値幅の範囲内でご注文ください。", vbTextCompare)
							If Sts <> 0 Then
								DebugPrint("OrderExit R:023", "Log.txt")
								RET = -1
								out状態 = "失敗(値幅制限エラー)"
								GoTo Error_Exit_RET
							End If

							Sts = InStr(doc.body.outerHTML, "ご入力の指値では発注できません。指値の刻み幅を確認してください。", vbTextCompare)
							If Sts <> 0 Then
								DebugPrint("OrderExit R:024", "Log.txt")
								RET = -1
								out状態 = "失敗(呼値エラー)"
								GoTo Error_Exit_RET
							End If

							out状態 = "失敗(発注条件指定エラー)"
							GoTo Error_Exit_RET
						End If

						' The PIN from m_pin is entered on the confirmation page; test mode stops
						' here, returning 1 without placing the order.
						inp = doc.all.item("pinNo", Missing.Value)
						inp.value = m_pin
						If m_option_Testmode = True Then
							RET = 1
							out状態 = "テスト成功"
							DebugPrint("OrderExit R:025", "Log.txt")
						Else
							' RET keeps 1 from the confirmation step unless the PIN error or a
							' missing completion text below changes it.
							out状態 = "成功"
							For Each inp In doc.getElementsByTagName("INPUT")
								If inp.alt = "注文する" Then
									Exit For
								End If
							Next
							inp.click()
							If IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000) <> 0 Then
								RET = -2
								out状態 = "失敗(IE TimeOut)"
								Return (RET)
							End If
							Thread.Sleep(m_option_sleep)

							DebugPrint("OrderExit R:026", "Log.txt")
							' After placing, a PIN error returns -2, the thank-you text keeps RET
							' at 1, and any other page sets RET to 0.
							Sts = InStr(doc.body.innerHTML, "取引暗証番号エラー", vbTextCompare)
							If Sts <> 0 Then
								DebugPrint("OrderExit R:027", "Log.txt")
								RET = -2
								out状態 = "失敗(取引暗証番号エラー)"
							Else
								Sts = InStr(doc.body.outerHTML, "ご注文ありがとうございました。", vbTextCompare)
								If Sts <> 0 Then
									DebugPrint("OrderExit R:028", "Log.txt")
									out状態 = "成功"
								Else
									RET = 0
									out状態 = "失敗(0017)"
								End If


							End If

						End If
					End If
				End If

			End If

		End If
' Paths that end with Return skip this shared exit, so they also skip its log line and final
' sleep.
Error_Exit_RET:

		DebugPrint("OrderExit R:029", "Log.txt")
		On Error GoTo 0
		Thread.Sleep(m_option_sleep)

		OrderExitSP = RET
		On Error GoTo 0
		Exit Function

' Reports the class name, method name, last_message() and the error description through
' PutErrorMessage, passing out状態, then returns -2.
EndWithError:
		PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, last_message(), Err.Description, out状態)
		On Error GoTo 0
		RET = -2
		OrderExitSP = RET
		Exit Function

	End Function

End Class
