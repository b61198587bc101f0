' Drives an embedded WebView2 browser through a brokerage web site to export two CSV listings,
' cash holdings and then margin positions, and merges them into the tab-separated Plist string.
' GetPositionListT first makes sure a logged-in page is showing, either by reusing the open member
' page or by calling LoginT, and jumps to ErrLabel when ReturnCd holds a failure code. Each export
' is started by script clicks, found as the newest matching file in the user's Downloads folder,
' parsed, appended to Plist and then deleted. The method reports through the shared fields
' ReturnCd, mess, Plist and FinishSW rather than through a return value. Option Compare Text makes
' InStr and the string comparisons below case-insensitive.
Option Compare Text

Imports System.IO

Partial Public Class ClassMatsuiE
    Inherits ClassBase
    Implements IClassMatsuiE

    Public Async Function GetPositionListT() As Task
        Dim Plist1() As String
        Dim rowCount As Integer
        Dim DownloadDir As String
        Dim i As Integer
        Dim Rec As Integer
        Dim recces() As String
        Dim ps As Integer

        rowCount = 0
        ' Only indexes 1 to 6 of Plist1 are filled, one per output field.
        ReDim Plist1(7)

        DebugPrint("ClassMatsuiE::GetPositionList R:000", "Log.txt")

        ' When AssignForm returns True, the browser is initialized before any page is touched.
        If AssignForm("松井", m_userid, m_pass, m_meigi, Me) Then
            Await ModuleUnion.InitializeAsync()
        End If

        ' The folder is derived from the Documents path by dropping its last segment, so
        ' C:\Users\a\Documents becomes C:\Users\a\Downloads\.
        DownloadDir = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        i = InStrRev(DownloadDir, "\")
        DownloadDir = Left(DownloadDir, i - 1) & "\Downloads\"

        mess = ""
        Plist = ""

        Try

            ' A visible form already on the member URL only needs the stock trading menu; any
            ' other state goes through LoginT.
            If Form.Visible = True Then
                '既にログインしている場合
                If InStr(view2.CoreWebView2.Source, "https://trade.matsui.co.jp/mgap/member") > 0 Then
                    DebugPrint("ClassMatsuiE::GetPositionListT R:002", "Log.txt")
                    Await ModuleUnion.ClickByText("li", "株式取引", 1)

                    Await ModuleUnion.EdgeComplete("", 0, 0)

                    System.Threading.Thread.Sleep(m_option_sleep)

                    ' If the menu navigation left ReturnCd at 8, LoginT is tried once before the
                    ' failure checks below.
                    If ReturnCd = 8 Then
                        Await LoginT()

                    End If

                Else

                    DebugPrint("ClassMatsuiE::GetPositionListT R:003", "Log.txt")
                    Await LoginT()

                End If
            Else

                DebugPrint("ClassMatsuiE::GetPositionListT R:001", "Log.txt")
                Await LoginT()

            End If

            ' ReturnCd values 8, 9, -1 and -2 stop the run; any other value goes on to the
            ' exports.
            If ReturnCd = 8 Then
                DebugPrint("ClassMatsuiE::GetPositionListT R:004", "Log.txt")
                GoTo ErrLabel
            End If

            If ReturnCd = 9 Or ReturnCd = -1 Or ReturnCd = -2 Then
                DebugPrint("ClassMatsuiE::GetPositionListT R:005", "Log.txt")
                GoTo ErrLabel
            End If

            '現物売（残高照会）
            System.Threading.Thread.Sleep(m_option_sleep)

            DebugPrint("ClassMatsuiE::GetPositionListT R:006", "Log.txt")
            Await ModuleUnion.ClickByText("div", "現物売（残高照会）", 1)
            Await EdgeComplete("", 0, 0)

            System.Threading.Thread.Sleep(m_option_sleep)
            ' Clear, execute and CSV output are clicked in that order with pauses between them, so
            ' the export follows a freshly run query; Thread.Sleep blocks the calling thread for
            ' m_option_sleep milliseconds.
            Await view2.ExecuteScriptAsync("document.querySelector('#spot-balance-clear-btn').click();")
            System.Threading.Thread.Sleep(m_option_sleep)
            Await view2.ExecuteScriptAsync("document.querySelector('#spot-balance-exec-btn').click();")
            System.Threading.Thread.Sleep(m_option_sleep)
            Await view2.ExecuteScriptAsync("document.querySelector('div#spot-balance-csv-out-btn').click();")
            ' The fixed one-second wait is all the time the download gets before the folder scan
            ' below.
            System.Threading.Thread.Sleep(1000)

            DebugPrint("ClassMatsuiE::GetPositionListT R:007", "Log.txt")

            ' latestFile is not reset before the margin scan, so a margin CSV is taken only if it
            ' is newer than the chosen spot file.
            Dim latestFile As DateTime
            latestFile = DateTime.MinValue
            Dim DLfile As String = ""

            ' The newest file whose path contains spotbalance wins, so older exports left in
            ' Downloads are ignored.
            For Each csvFile As String In IO.Directory.GetFiles(DownloadDir, "*.csv")
                If InStr(csvFile, "spotbalance") > 0 Then
                    DebugPrint("ClassMatsuiE::GetPositionListT R:008", "Log.txt")
                    Dim updateTime As DateTime = FileDateTime(csvFile)
                    If updateTime > latestFile Then
                        latestFile = updateTime
                        DLfile = csvFile
                    End If
                End If
            Next csvFile

            If DLfile <> "" Then
                Using sr As New System.IO.StreamReader(DLfile, System.Text.Encoding.GetEncoding("Shift-JIS"))
                ' Rows and columns are stored from index 1, and row 1 holds the CSV header.
                Dim objRec(9000, 30) As Object
                Rec = 0

                Do While sr.Peek() > -1
                    Rec = Rec + 1
                    If Rec > 9000 Then
                        Exit Do
                    End If
                    ' The line "1234","ABC","100" becomes "1234@ABC@100", which splits into "1234,
                    ' ABC and 100" and, once the quotes are stripped, into 1234, ABC and 100 in
                    ' columns 1 to 3.
                    recces = Split(Replace(Replace(sr.ReadLine(), """,""", "@"), ",", "@"), "@")
                    For ps = 1 To recces.Length
                        objRec(Rec, ps) = Replace(recces(ps - 1), """", "")
                    Next
                Loop
                Dim Rec2 As Integer = Rec
                DebugPrint("ClassMatsuiE::GetPositionListT R:009", "Log.txt")
                Plist = ""
                ' Starting at row 2 skips the header. A spot row takes CSV columns 1, 2 and 6,
                ' with field 2 left empty and fixed texts in fields 5 and 6.
                For Rec = 2 To Rec2
                    Plist1(1) = objRec(Rec, 1)
                    Plist1(2) = ""
                    Plist1(3) = objRec(Rec, 2)
                    Plist1(4) = objRec(Rec, 6)
                    Plist1(5) = "現物"
                    Plist1(6) = "買建"
                    ' rowCount counts rows across both exports, so CRLF goes before every row
                    ' except the very first.
                    rowCount = rowCount + 1
                    If rowCount > 1 Then
                        Plist = Plist & vbCrLf
                    End If

                    For ps = 1 To 6
                        ' Every field, including the last, is followed by a tab.
                        Plist = Plist & Plist1(ps) & vbTab
                    Next ps
                Next Rec
                End Using
                ' Deleting the export means a later run whose download fails finds no file and
                ' reports an error, rather than reading this one again.
                File.Delete(DLfile)
            Else
                DebugPrint("ClassMatsuiE::GetPositionListT R:009-1", "Log.txt")
                ' 262144 (&H40000) is the Win32 MB_TOPMOST flag, which keeps the box in front.
                DebugMsgBox("現物の銘柄一覧が取得できませんでした。再度お試し下さい。", MsgBoxStyle.Critical Or CType(262144, MsgBoxStyle), "")
                ' A missing spot file ends the run before the margin export, with Plist emptied.
                ReturnCd = -1
                mess = "失敗(現物銘柄一覧取得)"
                Plist = ""
                GoTo ErrLabel
            End If

            '信用返済（建玉照会）
            DebugPrint("ClassMatsuiE::GetPositionListT R:010", "Log.txt")
            Await ModuleUnion.ClickByText("div", "信用返済（建玉照会）", 1)
            Await EdgeComplete("", 0, 0)

            System.Threading.Thread.Sleep(m_option_sleep)

            DebugPrint("ClassMatsuiE::GetPositionListT R:011", "Log.txt")
            ' The summary radio is chosen and its filter cleared before the query runs, so the
            ' margin CSV holds the summary view.
            Await view2.ExecuteScriptAsync("document.querySelector('div#margin-position-summary-radio').click();")
            Await EdgeComplete("", 0, 0)
            System.Threading.Thread.Sleep(m_option_sleep)

            Await view2.ExecuteScriptAsync("document.querySelector('#margin-position-summary-grid > div.common-paging-area > div.filters > div:nth-child(2) > div.clear-btn').click();")

            System.Threading.Thread.Sleep(m_option_sleep)

            Await view2.ExecuteScriptAsync("document.querySelector('#margin-position-summary-exec-btn').click();")

            System.Threading.Thread.Sleep(m_option_sleep)

            Await view2.ExecuteScriptAsync("document.querySelector('div#margin-position-csv-out-btn').click();")

            System.Threading.Thread.Sleep(1000)

            ' Only DLfile is reset here, which keeps the spot file from being reused as the margin
            ' file.
            DLfile = ""

            For Each csvFile As String In IO.Directory.GetFiles(DownloadDir, "*.csv")
                If InStr(csvFile, "marginposition") > 0 Then
                    DebugPrint("ClassMatsuiE::GetPositionListT R:012", "Log.txt")
                    Dim updateTime As DateTime = FileDateTime(csvFile)
                    If updateTime > latestFile Then
                        latestFile = updateTime
                        DLfile = csvFile
                    End If
                End If
            Next csvFile

            If DLfile <> "" Then
                Using sr As New System.IO.StreamReader(DLfile, System.Text.Encoding.GetEncoding("Shift-JIS"))
                Dim objRec(9000, 30) As Object
                Rec = 0

                Do While sr.Peek() > -1
                    Rec = Rec + 1
                    If Rec > 9000 Then
                        Exit Do
                    End If
                    recces = Split(Replace(Replace(sr.ReadLine(), """,""", "@"), ",", "@"), "@")
                    For ps = 1 To recces.Length
                        objRec(Rec, ps) = Replace(recces(ps - 1), """", "")
                    Next
                Loop

                Dim Rec2 As Integer = Rec
                DebugPrint("ClassMatsuiE::GetPositionListT R:013", "Log.txt")

                ' Seido is set outside the row loop, so a row that matches none of the three cases
                ' keeps the previous row's value, or an empty string on the first row.
                Dim Seido As String = ""
                Dim Goki As String = ""
                For Rec = 2 To Rec2
                    ' Select Case True takes the first case that holds, so 半年 is checked before 無期
                    ' and the one-day forms.
                    Select Case True
                        Case InStr(cutoff(objRec(Rec, 5), "(", ")", 1, 0, 0), "半年") <> 0
                            Seido = "制度"
                        Case InStr(cutoff(objRec(Rec, 5), "(", ")", 1, 0, 0), "無期") <> 0
                            Seido = "無期限"
                        Case InStr(cutoff(objRec(Rec, 5), "(", ")", 1, 0, 0), "1日") <> 0 Or InStr(cutoff(objRec(Rec, 5), "(", ")", 1, 0, 0), "一日") <> 0
                            Seido = "1日"
                    End Select
                    ' Goki is the text that cutoff returns for column 5 with an empty start marker
                    ' and "(" as the end marker.
                    Goki = cutoff(objRec(Rec, 5), "", "(", 1, 0, 0)

                    ' A margin row takes columns 1, 3, 2 and 6 of the CSV, then the derived Seido
                    ' and Goki.
                    Plist1(1) = objRec(Rec, 1)
                    Plist1(2) = objRec(Rec, 3)
                    Plist1(3) = objRec(Rec, 2)
                    Plist1(4) = objRec(Rec, 6)
                    Plist1(5) = Seido
                    Plist1(6) = Goki
                    rowCount = rowCount + 1
                    If rowCount > 1 Then
                        Plist = Plist & vbCrLf
                    End If
                    For ps = 1 To 6
                        Plist = Plist & Plist1(ps) & vbTab
                    Next ps
                Next Rec
                End Using
                File.Delete(DLfile)
            Else
                DebugPrint("ClassMatsuiE::GetPositionListT R:013-1", "Log.txt")
                DebugMsgBox("信用の銘柄一覧が取得できませんでした。再度お試し下さい。", MsgBoxStyle.Critical Or CType(262144, MsgBoxStyle), "")
                ReturnCd = -1
                mess = "失敗(信用銘柄一覧取得)"
                Plist = ""
                GoTo ErrLabel
            End If
            DebugPrint("ClassMatsuiE::GetPositionListT R:014", "Log.txt")

        Catch ex As Exception
            DebugPrint("ClassMatsuiE::GetPositionList R:080", "Log.txt")
            ' Any exception is reported as ReturnCd 8, with the text built by HandleOrderException
            ' kept in mess.
            ReturnCd = 8
            mess = HandleOrderException("GetPositionListT", "建玉取得", ex, False, True)
        End Try
' Success, the failure jumps and the Catch block all arrive here, so the cleanup below runs on
' every path that gets this far.
ErrLabel:

        DebugPrint("ClassMatsuiE::GetPositionList R:090", "Log.txt")

        Dim js As String
        js = "document.querySelector('div.common-modal-ok-btn').outerHTML;"

        ' ExecuteScriptAsync returns JSON text, and the modal OK button is clicked only when that
        ' text is not null.
        If Await view2.ExecuteScriptAsync(js) <> "null" Then

            'OKボタンが残っている場合は押す
            js = "document.querySelector('div.common-modal-ok-btn').click();"

            Await view2.ExecuteScriptAsync(js)
            System.Threading.Thread.Sleep(m_option_sleep)

        End If

        ' FinishSW is set to 1 last, after any leftover modal has been dismissed.
        FinishSW = 1

    End Function

End Class
