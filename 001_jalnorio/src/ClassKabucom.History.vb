' Scrapes the trade history pages of a brokerage site through a browser automation object and
' turns them into a CSV file. GetTradeHistory sets the date bounds in the class fields sStart,
' sStart1 and sEnd and makes sure the browser is logged in. It then runs a fixed pipeline over the
' shared meisai table: GetRirekiList, GetDetailList, PreMatching, TradeMatching and Historylist.
' GetRirekiList steps through the period choices on the cash and margin pages and passes each
' result page to GetmeisaiList, which appends one row per trade and follows next-page links. The
' scraping stages report failure only by putting 失敗 into OUT状態, and each caller tests for it
' before going on.
Option Compare Text
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class ClassKabucom
	Inherits ClassBase
	''' <summary>
	''' Returns the path of a CSV file with the matched history between aStart and aEnd, or an empty
	''' string on failure with the reason in OUT状態. Both dates are YYYYMMDD integers, and 0 leaves
	''' that end open. aMode picks the pages read: 0 reads both, 1 only cash, 2 only margin.
	''' </summary>
	Public Function GetTradeHistory(ByVal aStart As Integer, ByVal aEnd As Integer, ByVal aMode As Integer, ByRef OUT状態 As String) As String
		
		On Error GoTo ErrorHandler
		
		DebugPrint(Me.GetType.FullName, "Log.txt")
		
		' Cleared first so that a timeout recorded during Login below can be told apart from a
		' plain login error.
		timeout_flag = 0
		
		DebugPrint("TradeHistory   R:D001", "Log.txt")
		
		GetTradeHistory = ""
		
		' GetmeisaiList reads the class field sStart as the lower bound for margin rows, so it
		' must be set before GetRirekiList runs.
		sStart = aStart.ToString
		Dim y As Integer = aStart \ 10000
		Dim m As Integer = (aStart Mod 10000) \ 100
		Dim d As Integer = aStart Mod 100
		If aStart = 0 Then
			sStart1 = sStart
		Else
			' sStart1 moves the start back p_period months for cash rows and keeps the day.
			' Example: aStart 20230215 with p_period 3 gives y 2023, m 2, d 15; since 2 - 3 < 1,
			' the result is 2022*10000 + 11*100 + 15 = 20221115. With aStart 0 both bounds stay
			' "0", which every 8-digit date string compares at or above.
			If m - p_period < 1 Then
				sStart1 = CStr((y - 1) * 10000 + (m - p_period + 12) * 100 + d)
			Else
				sStart1 = CStr(y * 10000 + (m - p_period) * 100 + d)
			End If
		End If
		If aEnd = 0 Then
			' An open end becomes "99999999", which is above any 8-digit date.
			sEnd = "99999999"
		Else
			sEnd = aEnd.ToString
		End If
		
		Dim oDoc As MSHTML.HTMLDocument
		
		' Any error while probing the current document is ignored. A page whose URL lacks "kabu"
		' drops the browser object, which forces the logout and login below.
		On Error Resume Next
		oDoc = ObjIE_auKabucom.Document
		If InStr(oDoc.url, "kabu", CompareMethod.Text) = 0 Then
			ObjIE_auKabucom = Nothing
		End If
		On Error GoTo 0
		
		On Error GoTo ErrorHandler
		If ObjIE_auKabucom Is Nothing Or IsDBNull(ObjIE_auKabucom) Then
			Logout()
			If Login() = False Then
				' A failed Login ends the method with an empty result. timeout_flag, zeroed above,
				' decides which failure text is reported.
				If timeout_flag = 0 Then
					Excelを手前に設定()
					DebugMsgBox("エラーが発生しました。接続リセットをお試しください", CInt(MsgBoxStyle.Critical) + &H40000, "")
					OUT状態 = "失敗(ログインエラー)"
				Else
					OUT状態 = "失敗(IE TimeOut)"
				End If
				GetTradeHistory = ""
				Exit Function
			End If
		End If
		
		
		' Returns to the site's top page before GetRirekiList looks for its history link.
		' IE_CompleteM returning 1 means the page did not finish loading in time.
		ObjIE_auKabucom.Navigate(kurlpass & "kabu.co.jp/Light/Default.asp", 4)
		If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
			DebugPrint("GetTradeHistory R:002", "Log.txt")
			OUT状態 = "失敗(IE TimeOut)"
			Exit Function
		End If
		System.Threading.Thread.Sleep(m_option_sleep)
		
		DebugPrint("TradeHistory   R:D003", "Log.txt")
		' The scraping stages signal failure only through 失敗 in OUT状態, so this substring test is
		' the only stop check between them.
		GetRirekiList(meisai, aMode, OUT状態)
		If InStr(OUT状態, "失敗", CompareMethod.Text) > 0 Then
			GetTradeHistory = ""
			Exit Function
		End If
		
		DebugPrint("TradeHistory   R:D004", "Log.txt")
		GetDetailList(meisai, OUT状態)
		If InStr(OUT状態, "失敗", CompareMethod.Text) > 0 Then
			GetTradeHistory = ""
			Exit Function
		End If
		
		DebugPrint("TradeHistory   R:D0041", "Log.txt")
		
		Dim errmsg As String = ""
		Dim errorId As String = ""
		
		
		DebugPrint("GetTradeHistory R:005", "Log.txt")
		' The matching stages report through errmsg instead. A non-empty message jumps to
		' ErrorReturn, which logs the stage name in place of the method name.
		PreMatching(meisai, errmsg)
		If errmsg <> "" Then
			errorId = "PreMatching"
			GoTo ErrorReturn
		End If
		
		DebugPrint("GetTradeHistory R:006", "Log.txt")
		TradeMatching(meisai, OutTbl, aStart, aEnd, errmsg)
		If errmsg <> "" Then
			errorId = "TradeMatching"
			GoTo ErrorReturn
		End If
		
		DebugPrint("GetTradeHistory R:007", "Log.txt")
		' Historylist yields the CSV text. It is written to disk, and the return value is then
		' replaced by the file path.
		GetTradeHistory = Historylist(OutTbl, aStart, aEnd)
		
		Dim g As String
		Dim objWriter As System.IO.StreamWriter
		
		DebugPrint("GetTradeHistory R:008", "Log.txt")
		' GetTempFileName creates an empty .tmp file to reserve a unique name. The data goes to
		' the same name with .csv, and the placeholder .tmp is deleted afterwards.
		Dim gTmp As String = System.IO.Path.GetTempFileName
		g = gTmp.Replace(".tmp", ".csv")
		objWriter = New System.IO.StreamWriter(g)
		
		'書き込み
		objWriter.Write(GetTradeHistory)
		'StreamWriterを閉じる
		objWriter.Close()
		System.IO.File.Delete(gTmp)
		
		GetTradeHistory = g
		
		On Error GoTo 0
		Exit Function
		
ErrorHandler: 
		DebugPrint("GetTradeHistory R:009", "Log.txt")
		PutErrorMessage(System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.Name, Me.last_message, Err.Description, OUT状態)
		On Error GoTo 0
		Exit Function
		
ErrorReturn: 
		DebugPrint("GetTradeHistory R:010", "Log.txt")
		GetTradeHistory = ""
		PutErrorMessage(System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.FullName, errorId, Me.last_message, errmsg, OUT状態)
		On Error GoTo 0
		Exit Function
	End Function
	
	''' <summary>
	''' Fills meisai from the history pages and keeps the row count in i. GetmeisaiList advances i
	''' through its ByRef argument, so cash rows come first and margin rows are appended after them.
	''' The filled rows are then sorted by meisaisort.
	''' </summary>
	Public Sub GetRirekiList(ByRef meisai(,) As String, ByVal aMode As Integer, ByRef OUT状態 As String)
		On Error GoTo ErrorHandler
		
		DebugPrint(Me.GetType.FullName, "Log.txt")
		
		DebugPrint("GetRirekiList   R:D001", "Log.txt")
		
		Dim oDoc As MSHTML.HTMLDocument
		oDoc = ObjIE_auKabucom.Document
		
		Dim htmlCol1 As MSHTML.IHTMLElementCollection
		Dim htmlCol0 As MSHTML.IHTMLElementCollection
		Dim oAncr As MSHTML.HTMLAnchorElement
		Dim oLink As mshtml.HTMLLinkElement
		Dim r As Integer
		Dim er() As String
		Dim i As Integer
		Dim j As Integer
		Dim k As Integer
		Dim m As Integer
		Dim n As Integer
		Dim buf As String
		Dim num As String
		Dim tr() As String, td() As String
		Dim iTable As MSHTML.HTMLTable
		Dim oTD As mshtml.IHTMLElement
		Dim sCol() As String
		Dim sStart As String
		Dim sEnd As String
		Dim sWork As String
		Dim e As String
		Dim strMaxPeriod As String
		Dim aSelect As MSHTML.HTMLSelectElement
		Dim es As MSHTML.HTMLInputElement
		Dim wf As String
		Dim pos As Integer
		Dim sw As Integer
		
		' findtag gives the index r into oDoc.all, which is used to reach and click the history
		' link.
		findtag(oDoc, "a", "innertext", "取引履歴", 0, r)
		oAncr = oDoc.all.item(r)
		oAncr.click()
		
		If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
			OUT状態 = "失敗(IE TimeOut)"
			DebugPrint("GetRiekiList R:002", "Log.txt")
			Exit Sub
		End If
		System.Threading.Thread.Sleep(m_option_sleep)
		oDoc = ObjIE_auKabucom.Document
		
		findtag(oDoc, "select", "outerhtml", "name=PeriodType", 0, r)
		
		aSelect = oDoc.all.item(r)
		
		FindKaisu(aSelect.outerHTML, "<option")
		
		Dim iSel As Integer
		' iSel comes from the option list of the PeriodType select and bounds both period loops.
		' Period k is chosen by setting the value "Year" & (k - 1), so Year0 is tried first.
		iSel = FindKaisu(aSelect.outerHTML, "すべて</option>")
		
		DebugPrint("GetRirekiList   R:D003", "Log.txt")
		i = 0
		n = 0
		
		If aMode = 0 Or aMode = 1 Then
			For k = 1 To iSel
				' The document is fetched again on each pass because every click replaces it.
				oDoc = ObjIE_auKabucom.Document
				aSelect = oDoc.getElementsByName("PeriodType.Value").item(0)
				wf = "Year" & (k - 1)
				
				aSelect.value = wf
				findtag(oDoc, "input", "outerhtml", "value=選択", 0, r)
				
				es = oDoc.all.item(r)
				es.click()
				
				If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
					OUT状態 = "失敗(IE TimeOut)"
					DebugPrint("GetRiekiList R:004", "Log.txt")
					Exit Sub
				End If
				System.Threading.Thread.Sleep(m_option_sleep)
				GetmeisaiList(meisai, i, OUT状態, n)
				If InStr(OUT状態, "失敗", CompareMethod.Text) > 0 Then
					Exit Sub
				End If
				
				' The loop ends early only when the n passed as esw comes back as 1.
				If n = 1 Then
					Exit For
				End If
			Next 
		End If
		
		'すべての期間でのループ
		n = 0
		
		DebugPrint("GetRirekiList   R:D005", "Log.txt")
		
		' Opens the margin page from whatever page is loaded at this point and walks the same
		' period values. i is not reset, so these rows follow the cash rows.
		If aMode = 0 Or aMode = 2 Then
			oDoc = ObjIE_auKabucom.Document
			findtag(oDoc, "a", "innertext", "信用取引", 0, r)
			oAncr = oDoc.all.item(r)
			oAncr.click()
			
			If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
				OUT状態 = "失敗(IE TimeOut)"
				DebugPrint("GetRiekiList R:006", "Log.txt")
				Exit Sub
			End If
			System.Threading.Thread.Sleep(m_option_sleep)
			
			For k = 1 To iSel
				oDoc = ObjIE_auKabucom.Document
				aSelect = oDoc.getElementsByName("PeriodType.Value").item(0)
				wf = "Year" & (k - 1)
				
				aSelect.value = wf
				findtag(oDoc, "input", "outerhtml", "value=選択", 0, r)
				
				es = oDoc.all.item(r)
				es.click()
				
				If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
					OUT状態 = "失敗(IE TimeOut)"
					DebugPrint("GetRiekiList R:007", "Log.txt")
					Exit Sub
				End If
				System.Threading.Thread.Sleep(m_option_sleep)
				GetmeisaiList(meisai, i, OUT状態, n)
				If InStr(OUT状態, "失敗", CompareMethod.Text) > 0 Then
					Exit Sub
				End If
				
				DebugPrint("GetRiekiList R:008", "Log.txt")
				If n = 1 Then
					Exit For
				End If
				
			Next 
			DebugPrint("GetRiekiList R:009", "Log.txt")
		End If
		
		DebugPrint("GetRiekiList R:010", "Log.txt")
		For Each e In meisai
		Next 
		
		
		DebugPrint("GetRiekiList R:011", "Log.txt")
		' i is the last filled row index, so meisaisort sees exactly the rows added here.
		meisaisort(meisai, i)
		
		On Error GoTo 0
		
		DebugPrint("GetRiekiList R:012", "Log.txt")
		Exit Sub
		
ErrorHandler: 
		DebugPrint("GetRiekiList R:013", "Log.txt")
		PutErrorMessage(System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.Name, Me.last_message, Err.Description, OUT状態)
		On Error GoTo 0
	End Sub
	
	''' <summary>
	''' Appends the trades on the current result page, and on each page reached through a next-page
	''' link, using m as the index of the last row written. The page heading decides whether rows
	''' are read as cash or margin.
	''' </summary>
	Public Sub GetmeisaiList(ByRef meisai(,) As String, ByRef m As Integer, ByRef OUT状態 As String, ByRef esw As Integer)
		On Error GoTo ErrorHandler
		
		DebugPrint(Me.GetType.FullName, "Log.txt")
		
		timeout_flag = 0
		
		DebugPrint("GetmeisaiList   R:D001", "Log.txt")
		
		Dim oDoc As MSHTML.HTMLDocument
		Dim htmlCol1 As MSHTML.IHTMLElementCollection
		Dim htmlCol0 As MSHTML.IHTMLElementCollection
		Dim oAncr As MSHTML.HTMLAnchorElement
		Dim oLink As mshtml.HTMLLinkElement
		Dim r As Integer
		Dim er() As String
		Dim i As Integer
		Dim j As Integer
		Dim k As Integer
		Dim n As Integer
		Dim buf As String
		Dim bid As String
		
		Dim num As String
		
		Dim tr() As String, td() As String, tx() As String
		Dim iTable As MSHTML.HTMLTable
		Dim oTD As mshtml.IHTMLElement
		
		Dim obj As Object
		Dim rc1 As String
		Dim sCol() As String
		Dim sCol1() As String
		Dim sEnd As String
		Dim sWork As String
		
		Dim e As Object
		 Dim eStrings() As String
		
		Dim tData As String
		
		Dim c As Integer
		Dim m2 As Integer
		
		Dim strPeriod As String
		Dim strDummy As String
		Dim str0 As String
		Dim strMaxPeriod As String
		Dim wf As String
		Dim lCols As Integer
		Dim iCol As Integer
		Dim iSw As Integer
		Dim wi As Integer
		Dim ws() As String
		Dim sShare As String
		Dim sTax As String
		Dim sTkin As String
		Dim sRsu As String
		Dim sdays As String
		Dim sdaye As String
		Dim sShare2 As String
		Dim aTable As MSHTML.HTMLTable
		Dim sEnd1 As String
		Dim sCol2(,) As String
		Dim sCol3(,) As String
		Dim sw As Integer
		Dim iCols1 As Integer
		Dim jW2 As Integer
		Dim jW3 As Integer
		Dim iw As Integer
		Dim iPos As Integer
		Dim iPos2 As Integer
		Dim prnttype As String
		
		' Per-page buffers filled by GetTableCells. sCol2 holds cell text, sCol3 supplies the
		' detail link path from column 9, and iCols1 is the row count.
		ReDim sCol2(1000, 20)
		ReDim sCol3(1000, 20)
		
		oDoc = ObjIE_auKabucom.Document
		
		If InStr(oDoc.body.outerHTML, "国内株式 お取引履歴照会", CompareMethod.Text) <> 0 Then
			prnttype = "現物"
		Else
			prnttype = "信用"
		End If
		
		Do
			iTable = Nothing
			' The trade table is the one whose trimmed text starts with 約定日受渡日. If none matches,
			' the last table scanned is left in iTable.
			For Each e In oDoc.getElementsByTagName("table")
				iTable = e
				If VB.Left(trimx(iTable.innerText, 0), 6) = "約定日受渡日" Then
					Exit For
				End If
			Next e
			
			GetTableCells(iTable.innerHTML, sCol2, sCol3, iCols1)
			
			' Rows 2 through iCols1 - 1 are read as trades.
			For i = 2 To iCols1 - 1
				sWork = sCol2(i, 1)
				strPeriod = ""
				strDummy = "("
				iSw = 1
				iw = 0
				iPos = 0
				' The date text before "(" has its slashes removed and is compared with the bounds
				' as a string. For 8-digit dates text order matches date order, so "20221031" <
				' "20221115".
				strMaxPeriod = Replace(Cutoff(sWork, strPeriod, strDummy, iSw, iPos, iw), "/", "")
				
				' The first row older than the bound ends the whole sub, so later rows and any
				' further pages are never read. Cash pages use the widened bound sStart1, margin
				' pages use sStart.
				If prnttype = "現物" Then
					If strMaxPeriod >= sStart1 Then
					Else
						Exit Sub
					End If
				Else
					If strMaxPeriod < sStart Then
						Exit Sub
					End If
				End If
				
				' m is advanced before writing, so with a starting value of 0 the first row lands
				' at index 1.
				m = m + 1
				meisai(m, 1) = Cutoff(sCol2(i, 2), "(", "/", 1, 0, 0)
				meisai(m, 2) = Cutoff(sCol2(i, 2), "/", ")", 1, 0, 0)
				meisai(m, 3) = Cutoff(sCol2(i, 2), "?", "?", 1, 0, 0)
				' For cash rows, a buy puts its date in column 4, price in 10, quantity in 14 and
				' the amount as a negative value in 15. A sell puts its date in 5, price in 11,
				' quantity in 16 and the amount as a positive value in 17. Column 8 is always 買建
				' and column 12 is "1".
				If prnttype = "現物" Then
					If sCol2(i, 3) = "買" Then
						meisai(m, 4) = Replace(Cutoff(sCol2(i, 1), "", "(", 1, 0, 0), "/", "")
						meisai(m, 5) = ""
						meisai(m, 10) = Cutoff(Replace(trimx(sCol2(i, 4), 0), ",", "", 1, -1, CompareMethod.Text), "?", "円", 1, 0, 0)
						meisai(m, 11) = ""
						
					Else
						meisai(m, 4) = ""
						meisai(m, 5) = Replace(Cutoff(sCol2(i, 1), "", "(", 1, 0, 0), "/", "")
						meisai(m, 10) = ""
						meisai(m, 11) = Cutoff(Replace(trimx(sCol2(i, 4), 0), ",", "", 1, -1, CompareMethod.Text), "?", "円", 1, 0, 0)
						
					End If
					
					meisai(m, 6) = ""
					meisai(m, 7) = "現物"
					meisai(m, 8) = "買建"
					meisai(m, 9) = Cutoff(Replace(trimx(sCol2(i, 4), 0), ",", "", 1, -1, CompareMethod.Text), "", "株", 1, 0, 0)
					meisai(m, 12) = "1"
					meisai(m, 13) = ""
					
					If sCol2(i, 3) = "買" Then
						meisai(m, 14) = meisai(m, 9)
						meisai(m, 15) = "-" & Replace(Replace(Replace(trimx(sCol2(i, 5), 0), ",", ""), "?", ""), "円", "")
					Else
						meisai(m, 16) = meisai(m, 9)
						meisai(m, 17) = Replace(Replace(Replace(trimx(sCol2(i, 5), 0), ",", ""), "?", ""), "円", "")
					End If
				Else
					' An opening margin trade (新規 in column 4) puts its date in column 4 and its
					' own side in column 8. A closing trade puts its date in 5 and flips the side,
					' so a closing 売 is recorded against a 買建 position, and it keeps the detail
					' link in column 13.
					If InStr(sCol2(i, 4), "新規", CompareMethod.Text) <> 0 Then
						meisai(m, 4) = Replace(Cutoff(sCol2(i, 1), "", "(", 1, 0, 0), "/", "")
						meisai(m, 5) = Cutoff(Replace(trimx(sCol2(i, 4), 0), ",", "", 1, -1, CompareMethod.Text), "?", "円", 1, 0, 0)
						If sCol2(i, 3) = "買" Then
							meisai(m, 8) = "買建"
						Else
							meisai(m, 8) = "売建"
						End If
						meisai(m, 10) = Cutoff(Replace(trimx(sCol2(i, 5), 0), ",", "", 1, -1, CompareMethod.Text), "?", "円", 1, 0, 0)
						meisai(m, 11) = ""
						
					Else
						meisai(m, 5) = Replace(Cutoff(sCol2(i, 1), "", "(", 1, 0, 0), "/", "")
						If sCol2(i, 3) = "売" Then
							meisai(m, 8) = "買建"
						Else
							meisai(m, 8) = "売建"
						End If
						
						meisai(m, 11) = Cutoff(Replace(trimx(sCol2(i, 5), 0), ",", "", 1, -1, CompareMethod.Text), "?", "円", 1, 0, 0)
						' Removing "amp;" turns the HTML-encoded "&amp;" in the link back into
						' "&".
						meisai(m, 13) = Replace(kurlpass & "kabu.co.jp" & sCol3(i, 9), "amp;", "")
					End If
					
					meisai(m, 6) = ""
					meisai(m, 7) = "信用"
					meisai(m, 9) = Cutoff(Replace(trimx(sCol2(i, 5), 0), ",", "", 1, -1, CompareMethod.Text), "", "株", 1, 0, 0)
					meisai(m, 12) = "2"
					' Column 12 is "2" and the quantity always goes to 16. Column 17 takes column
					' 6 negated when that column contains 円, otherwise column 7 as is, and is left
					' unset when neither does.
					meisai(m, 16) = meisai(m, 9)
					If InStr(sCol2(i, 6), "円", CompareMethod.Text) > 0 Then
						meisai(m, 17) = "-" & Replace(Replace(Replace(trimx(sCol2(i, 6), 0), ",", ""), "?", ""), "円", "")
					ElseIf InStr(sCol2(i, 7), "円", CompareMethod.Text) > 0 Then 
						meisai(m, 17) = Replace(Replace(Replace(trimx(sCol2(i, 7), 0), ",", ""), "?", ""), "円", "")
					End If
					
				End If
			Next 
			
			DebugPrint("GetmeisaiList   R:D002", "Log.txt")
			' The first anchor whose text contains 次の is treated as the next-page link. n is
			' cleared on each pass, so the loop ends on a page without such a link.
			n = 0
			oAncr = Nothing
			For Each e In oDoc.getElementsByTagName("a")
				oAncr = e
				
				If InStr(oAncr.innerText, "次の", CompareMethod.Text) > 0 Then
					n = 1
					Exit For
				End If
			Next e
			
			If n = 1 Then
				oAncr.click()
				If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
					OUT状態 = "失敗(IE TimeOut)"
					DebugPrint("GetmeisaiList R:003", "Log.txt")
					Exit Sub
				End If
				' The document is read again after the click so that the next pass parses the new
				' page.
				oDoc = ObjIE_auKabucom.Document
			Else
				Exit Do
			End If
			
			DebugPrint("GetmeisaiList   R:D004", "Log.txt")
		Loop 
		
		'ループをぬけます
		
		DebugPrint("GetmeisaiList   R:D005", "Log.txt")
		
		On Error GoTo 0
		
		DebugPrint("GetmeisaiList   R:D006", "Log.txt")
		
		Exit Sub
		
ErrorHandler: 
		DebugPrint("GetmeisaiList   R:D007", "Log.txt")
		
		PutErrorMessage(System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodInfo.GetCurrentMethod.Name, Me.last_message, Err.Description, OUT状態)
		On Error GoTo 0
		Exit Sub
		
	End Sub
End Class
