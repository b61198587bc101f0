' Drives an Internet Explorer window showing a document-reference frame. It waits for the download
' notification bar and hands its accessible object to Clickopen_GMO, then closes the first process
' whose window title contains .pdf. Next it navigates to the inner frame's document URL and clicks
' a confirmation or close link before quitting the browser. If FindWnd1 sets errsw to 1, the
' routine stops at once; a stalled download also sets it to 1, but the routine still runs to the
' end.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.IO.Path
Imports Microsoft.Web.WebView2.Core

Partial Public Class ClassMonex
	Inherits ClassBase

	Private IID_Iaccessible As System.Guid

	Public Sub CheckPDF_Monex(ByVal murlpass As String,
								  ByRef errsw As Integer)

		Dim objBrowser As SHDocVw.InternetExplorer = Nothing
		Dim link As Object
		Dim frame As MSHTML.HTMLFrameElement

		System.Threading.Thread.Sleep(1000)

		FindWnd1("pc/ITS/frame/FraAcDocRefer.jsp?", objBrowser, errsw)
		If errsw = 1 Then
			objBrowser = Nothing
			Exit Sub
		End If

		Dim doc8 As MSHTML.HTMLDocument
		doc8 = objBrowser.Document

		Dim nCnt As Integer
		Dim st As Integer
		Dim hwnd, hwnd_dload As Integer
		DebugPrint("CheckPDF_Monex R:0001", "Log.txt")
		Dim nowt As Object = System.Environment.TickCount
		hwnd = objBrowser.HWND
		st = 0
		' st works as a small state machine. 0 means it is waiting for the bar, 1 means the bar
		' was found, and 3 means a PDF window was closed. For example, if the bar appears at 400
		' ms and no PDF window shows up by 10000 ms, the message is shown and errsw becomes 1.
		Do Until st = 3
			If st = 0 Then
				hwnd_dload = FindWindowEx(hwnd, 0, "Frame Notification Bar", vbNullString)

				If hwnd_dload Then
					st = 1
					System.Threading.Thread.Sleep(100)
					Dim hwnd_dload2 As Integer = FindWindowEx(hwnd_dload, 0, "DirectUIHWND", vbNullString)

#Disable Warning BC42016 ' 暗黙的な変換 'Integer' から 'IntPtr' です。
					Dim pUnk As Object = Nothing
					' -4 is OBJID_CLIENT, so this asks for the client-area accessible object of
					' the bar's inner window.
					AccessibleObjectFromWindow(hwnd_dload2, -4, IID_Iaccessible, pUnk)

					If Not IsNothing(pUnk) Then
						Call Clickopen_GMO(pUnk, st)
					End If
#Enable Warning BC42016 ' 暗黙的な変換 'Integer' から 'IntPtr' です。

				End If

			End If

			DebugPrint("CheckPDF_Monex R:0002", "Log.txt")
			' Every pass scans all processes. The match on .pdf ignores case, and only the first
			' matching window is closed.
			For Each p As System.Diagnostics.Process In System.Diagnostics.Process.GetProcesses()
				If p.MainWindowTitle.Length Then
					If InStr(p.MainWindowTitle, ".pdf", CompareMethod.Text) > 0 Then
						p.CloseMainWindow()
						st = 3
						Exit For
					End If
				End If
			Next

			DebugPrint("CheckPDF_Monex R:0003", "Log.txt")
			' nowt is taken once before the loop, so both timeouts count from the start and not
			' from when st changed.
			If st = 0 And 1000 < System.Environment.TickCount - nowt Then
				Exit Do
			End If
			DebugPrint("CheckPDF_Monex R:0004", "Log.txt")
			If st = 1 And 10000 < System.Environment.TickCount - nowt Then
				'ダウンロードが停止している
				If g_option_ダイアログ非表示 = False Then
					MsgBox("ポップアップがブロックされている可能性があります。" & vbCr &
						   "ポップアップがブロックされたというメッセージが出ている場合は" &
						   vbCr & "このサイトのポップアップブロックを外してから再試行してください。", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground)
				End If
				errsw = 1
				Exit Do
			End If

		Loop
		System.Threading.Thread.Sleep(100)

		DebugPrint("CheckPDF_Monex R:0005", "Log.txt")
		For Each frame In doc8.getElementsByTagName("frame")
			If InStr(frame.src, "customer/DocRefer?", CompareMethod.Text) > 0 Then
				Dim gurl As String = frame.src

				'プロパティを示す文字列を調べる
				If InStr(gurl, murlpass, CompareMethod.Text) = 0 Then
					'なかったらくっつける
					gurl = murlpass & gurl
				End If
				objBrowser.Navigate(gurl)
				Exit For
			End If
		Next

		DebugPrint("CheckPDF_Monex R:0006", "Log.txt")

		' DoEvents keeps messages flowing so the navigation can finish while this loop spins.
		While objBrowser.Busy = True Or objBrowser.ReadyState <> SHDocVw.tagREADYSTATE.READYSTATE_COMPLETE
			System.Windows.Forms.Application.DoEvents()
		End While

		System.Threading.Thread.Sleep(1000)
		Dim crnt As Object = 0

		' Any runtime error clears the error state and jumps back to L0 to retry. crnt counts the
		' attempts, so after eleven of them the clicks are skipped and the browser is quit.
		On Error GoTo L0
L0:
		On Error GoTo -1
		On Error GoTo L0
		If 10 < crnt Then

		Else

			crnt += 1
			' A result of 1 jumps to L999, which skips Quit and leaves the browser open.
			If IE_CompleteM(objBrowser, "", 10, 10) = 1 Then
				GoTo L999
			End If

			System.Threading.Thread.Sleep(1000)
			DebugPrint("CheckPDF_Monex R:0007", "Log.txt")
			doc8 = objBrowser.Document
			For Each link In doc8.getElementsByTagName("a")
				If InStr(link.outerhtml, "確認しました", CompareMethod.Text) > 0 Then
					DebugPrint("CheckPDF_Monex R:0007-1", "Log.txt")
					link.click()

					If IE_CompleteM(objBrowser, "", 10, 10) = 1 Then
						GoTo L999
					End If

					System.Threading.Thread.Sleep(2000)
					Exit For
				ElseIf InStr(link.outerhtml, "閉じる", CompareMethod.Text) > 0 Then
					DebugPrint("CheckPDF_Monex R:0007-2", "Log.txt")
					link.click()
					System.Threading.Thread.Sleep(2000)
					Exit For
				End If
			Next

		End If

		' Errors from Quit are ignored so the reference is still released.
		On Error Resume Next
		objBrowser.Quit()

		objBrowser = Nothing

		On Error GoTo 0

L999:

	End Sub

	Private Delegate Function D_EnumChildWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As IntPtr

End Class
