' Scrapes the broker's web order list for off-floor distribution (分売) orders and returns one text
' line per order with its state, through the shared browser object ObjIE_matsuiPC. A stale or
' foreign page clears that object, which forces a Logout/Login before scraping. The steps must run
' in order: open the frame source, click the stock-trading link, then build the order-list address
' from the session suffix, waiting for each load. The frame source (urlf) and session_ID are kept
' in shared state. SetUserInfo stores credentials in shared fields.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Threading
Imports mshtml

Partial Public Class ClassMatsuiPC
	Inherits ClassBase
	
	''' <summary>
	''' Shared, so one SetUserInfo call sets these for every instance, and the last call wins.
	''' </summary>
	Protected Shared m_userid As String
	Protected Shared m_pass As String
	
	Private Delegate Function D_EnumChildWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As IntPtr
	
	Public Function GetTachiaigaibunbaiSubscribeStatus(ByRef aErr As String) As String '立会外分売申込状況取得関数
		
		Dim i As Integer
		Dim j As Integer
		Dim s As String
		Dim max_uri As String
		
		Dim doc1 As MSHTML.HTMLDocument
		
		Dim aDOC1x As Object
		
		Dim listTDx As MSHTML.HTMLTableCell
		
		Dim aURL As String
		
		Dim list表 As MSHTML.HTMLTable
		Dim list行 As MSHTML.HTMLTableRow
		
		Dim kakuteisu As String
		Dim kakuteisu2 As String
		Dim jyouhou As String
		
		Dim TorihikiW As String
		Dim Torihiki As String
		
		Dim torihiki_day As String
		
		GetTachiaigaibunbaiSubscribeStatus = ""
		
		On Error GoTo Error48
		
		timeout_flag = 0
		
		DebugPrint("GetTachiaigaibunbaiSubscribeStatus R:000", "Log.txt")
		
' If reading the document fails, aURL stays empty, InStr gives 0 and the object is cleared, so any
' unreadable page also leads to a fresh login.
dns:
		On Error Resume Next
		On Error Resume Next
		
		doc1 = ObjIE_matsuiPC.Document
		aURL = LCase(doc1.url)
		If InStr(aURL, "matsui") = 0 Then
			ObjIE_matsuiPC = Nothing
		End If
		
		On Error GoTo 0
		
dns2:
		On Error Resume Next
		
		If IsNothing(ObjIE_matsuiPC) Then
			Call Logout()
			
			If Login() = False Then
				If timeout_flag = 0 Then
					aErr = "失敗(ログインエラー)"
				Else
					Call DebugMsgBox("タイムアウトエラーが発生しました。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
					aErr = "失敗(IE TimeOut)"
					Exit Function
				End If
			End If
		End If
		
		On Error GoTo 0
		
		On Error GoTo Error48
		
		DebugPrint("GetTachiaigaibunbaiSubscribeStatus R:001", "Log.txt")
		
		doc1 = ObjIE_matsuiPC.Document
		
		'株式取引ボタンを押下
		
		list表 = Nothing
		
		' The first frame's source is cached, so later calls skip this lookup and reuse it as the
		' start page.
		If urlf = "" Then
			urlf = doc1.getElementsByTagName("frame").item(0).src
		End If
		
		'Visible = Falseにする（他のVisible = True）な場所は全てリトライルーチンの中で実行している事を確認済
		ObjIE_matsuiPC.Visible = False
		ObjIE_matsuiPC.Navigate(urlf)
		
		' A nonzero result from IE_CompleteM is treated as a load timeout, and the method returns
		' an empty string.
		If IE_CompleteM(ObjIE_matsuiPC, 確認文2, 10, 10000) <> 0 Then
			aErr = "失敗(IE TimeOut)"
			Exit Function
		End If
		
		Thread.Sleep(m_option_sleep)
		
		doc1 = ObjIE_matsuiPC.Document
		' Only the first link whose text contains 株式取引 is clicked. If none matches, no click
		' happens and the next wait runs against the current page.
		For Each aDOC1x In doc1.getElementsByTagName("A")
			If InStr(aDOC1x.innerText, "株式取引") > 0 Then
				aDOC1x.click()
				Exit For
			End If
		Next
		
		DebugPrint("GetTachiaigaibunbaiSubscribeStatus R:002", "Log.txt")
		
		If IE_CompleteM(ObjIE_matsuiPC, 確認文2, 10, 10000) <> 0 Then
			aErr = "失敗(IE TimeOut)"
			Exit Function
		End If
		
		Thread.Sleep(m_option_sleep)
		
		doc1 = ObjIE_matsuiPC.Document
		' The text cutoff takes from the URL around .jsp is appended to the order-list servlet
		' path, so the same session carries over.
		session_ID = cutoff(doc1.url, ".jsp", "", 1, 0, 0)
		max_uri = "https://www.deal.matsui.co.jp/servlet/ITS/stock/StkOrderLst" & session_ID
		ObjIE_matsuiPC.Navigate(max_uri)
		
		If IE_CompleteM(ObjIE_matsuiPC, 確認文, 10, 10000) <> 0 Then
			aErr = "失敗(IE TimeOut)"
			Exit Function
		End If
		
		Thread.Sleep(m_option_sleep)
		
		DebugPrint("GetTachiaigaibunbaiSubscribeStatus R:003", "Log.txt")
		
		ObjIE_matsuiPC.Visible = True
		
		doc1 = ObjIE_matsuiPC.Document
		i = InStr(doc1.body.outerHTML, "接続がキャンセルされました。")
		If Not i = 0 Then
			Call Excelを手前に設定()
			Call DebugMsgBox("しばらく操作が行われていなかったので、接続がキャンセルされました。接続リセットをお試しください。", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
			Exit Function
		End If
		
		i = InStr(doc1.body.outerHTML, "注文照会")
		If i = 0 Then
			Call Excelを手前に設定()
			Call DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or CType(&H40000, MsgBoxStyle), "")
			Exit Function
		End If
		
		DebugPrint("GetTachiaigaibunbaiSubscribeStatus R:004", "Log.txt")
		
		i = 0
		For Each listTDx In doc1.getElementsByTagName("Td")
			
			' REM 情報要素として定義
			s = trimx(listTDx.innerText, 0)
			' The 訂正取消 header cell marks the order table. Three parent steps go from the cell
			' through the row and body up to the table.
			If s = "訂正取消" Then
				list表 = listTDx.parentElement.parentElement.parentElement
				i = 1
				Exit For
			End If
		Next 
		
		' No table found is returned as an empty result with an empty aErr, the same as having no
		' distribution orders.
		If i = 0 Then
			aErr = ""
			Exit Function
		End If
		
		j = 0
		For Each list行 In list表.getElementsByTagName("tr")
			j = j + 1
			' j > 1 skips the header row, and the placeholder row that says there are no orders is
			' ignored.
			If j > 1 And list行.innerText <> "株式注文はありません。" Then
				
				'Torihiki：データを取得する切り口を指定する
				listTDx = list行.getElementsByTagName("td").item(3)
				TorihikiW = Trim(listTDx.innerText)
				If cutoff(TorihikiW, "", vbNewLine, 1, 0, 0) = "分売" Then
					
					listTDx = list行.getElementsByTagName("td").item(2)
					TorihikiW = Trim(listTDx.innerText)
					kakuteisu = cutoff(TorihikiW, "]", "", 1, 0, 0)
					
					listTDx = list行.getElementsByTagName("td").item(9)
					TorihikiW = Trim(listTDx.innerText)
					Torihiki = TorihikiW
					
					listTDx = list行.getElementsByTagName("td").item(5)
					' The ordered quantity has commas and line breaks removed, so 1,000 becomes
					' 1000 and can be compared with the executed count.
					Torihiki_day = Replace(Replace(Trim(listTDx.innerText), ",", ""), vbNewLine, "")
					
					listTDx = list行.getElementsByTagName("td").item(10)
					kakuteisu2 = Replace(Trim(listTDx.innerText), ",", "")
					jyouhou = cutoff(kakuteisu2, "", "株", 1, 0, 0)
					
					' 受付済 is tested first, so an accepted order is reported as 申込中 with its
					' ordered quantity. Rows that are 取消済 add nothing.
					If InStr(Torihiki, "受付済") > 0 Then
						Torihiki = "申込中"
						
						GetTachiaigaibunbaiSubscribeStatus = GetTachiaigaibunbaiSubscribeStatus & (kakuteisu & "," & Torihiki & "," & Torihiki_day & "株" & vbNewLine)
					ElseIf InStr(Torihiki, "取消済") > 0 Then
					ElseIf Torihiki = "失効" Then
						
						GetTachiaigaibunbaiSubscribeStatus = GetTachiaigaibunbaiSubscribeStatus & (kakuteisu & "," & Torihiki & vbNewLine)
					ElseIf Torihiki_day = jyouhou Then
						Torihiki = "約定済"
						
						GetTachiaigaibunbaiSubscribeStatus = GetTachiaigaibunbaiSubscribeStatus & (kakuteisu & "," & Torihiki & "," & jyouhou & "株" & vbNewLine)
					Else
						Torihiki = "部分約定"
						
						GetTachiaigaibunbaiSubscribeStatus = GetTachiaigaibunbaiSubscribeStatus & (kakuteisu & "," & Torihiki & "," & jyouhou & "/" & Torihiki_day & "株" & vbNewLine)
					End If
					
				End If
				
			End If
			
		Next 
		
		DebugPrint("GetTachiaigaibunbaiSubscribeStatus R:005", "Log.txt")
		
		aErr = ""
		
		Exit Function
		
' Any runtime error gives an empty result and a reported message. It also clears the browser
' object, so the next call logs in again.
Error48:
		
		GetTachiaigaibunbaiSubscribeStatus = ""
		Call PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, Last_message, Err.Description, aErr)
		
		On Error GoTo 0
		ObjIE_matsuiPC = Nothing
		Exit Function
		
	End Function
	
	''' <summary>
	''' Overwrites the shared credential fields.
	''' </summary>
	Public Sub SetUserInfo(ByVal id As String, ByVal pass As String, ByVal pin As String)
		
		m_userid = id
		m_pass = pass
		m_pin = pin
		
	End Sub
	
End Class
