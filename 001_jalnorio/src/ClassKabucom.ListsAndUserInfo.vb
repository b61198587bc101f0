' Drives the shared browser control to fill in columns of a 17-column string table, posts two
' stored URLs to a result page, and stores three login values. GetDetailList copies the caller's
' rows into a working array. It then opens each row's link and follows every detail link on that
' page, writing one output row per link back into the caller's array. Option Compare Text makes
' the label matches below case-insensitive. Option Strict Off lets the element lookups and
' conversions bind late.
Option Compare Text
Option Strict Off
Option Explicit On
Imports MSHTML
Imports System.Globalization
Partial Public Class ClassKabucom
    Inherits ClassBase

    ''' <summary>
    ''' A row with no link in column 13, or whose column 5 sorts before sStart, is copied through
    ''' unchanged. Every other row is replaced by the rows built from its detail links, and a page
    ''' with no detail link yields no output row. On a load timeout, meisai becomes the working
    ''' copy, which includes any columns 4, 9 and 10 already filled.
    ''' </summary>
    Public Sub GetDetailList(ByRef meisai(,) As String, ByRef OUT状態 As String)

        Dim pgs As Long
        Dim dataArray(,) As String

        Dim xtmp, xtmp2 As String
        Dim instance As HTMLDocument
        Dim objcoll As IHTMLElementCollection
        Dim e As MSHTML.IHTMLElement
        Dim dts As MSHTML.HTMLTableCell
        Dim ats As HTMLAnchorElement
        Dim ss As String
        Dim ss1 As String
        Dim c As Long
        Dim i1 As Integer

        Dim k As Long
        Dim code As String
        Dim dtss As String
        Dim oDate As DateTime
        Dim x1 As Long
        Dim y1 As Long
        Dim i3 As Long
        Dim i4 As Long

        Dim ss2 As String

        DebugPrint(Me.GetType.FullName, "Log.txt")
        DebugPrint("GetDetailList   R:D001", "Log.txt")
        instance = ObjIE_auKabucom.Document
        ReDim dataArray(10000, 17)
        On Error GoTo L0

        ' Variant(1番目の)配列コピー
        i1 = 1
        ' The copy stops at the first row whose column 1 is empty or after 10000 rows, and it
        ' clears meisai so the rows can be written back as output. A failure puts the copy back
        ' into meisai, so the caller keeps every input row.
        Do Until meisai(i1, 1) = ""
            For k = 1 To 17
                dataArray(i1, k) = meisai(i1, k)
                meisai(i1, k) = ""
            Next
            i1 = i1 + 1
            If i1 > 10000 Then
                Exit Do
            End If
        Loop

        ObjIE_auKabucom.Visible = True

        ' pgs is the number of rows copied, and i1 is reused from here as the last output row
        ' written.
        pgs = i1 - 1

        i1 = 0
        For c = 1 To pgs

            '注文状況の入力
            If dataArray(c, 13) = "" Or (dataArray(c, 13) <> "" And dataArray(c, 5) < sStart) Then
                i1 = i1 + 1
                For i3 = 1 To 17
                    meisai(i1, i3) = dataArray(c, i3)
                Next
            Else
                ObjIE_auKabucom.Navigate(dataArray(c, 13))
                If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
                    OUT状態 = "失敗(IE TimeOut)"
                    DebugPrint("GetDetailList R:002", "Log.txt")
                    meisai = dataArray
                    Exit Sub
                End If
                instance = ObjIE_auKabucom.Document

                xtmp = instance.getElementsByTagName("td").length
                x1 = 0
                ' x1 ends as the index of the first cell whose text starts with the details label,
                ' or as the cell count if no cell does.
                For Each dts In instance.getElementsByTagName("td")
                    If Left(dts.innerText, 5) = "▼建玉詳細" Then
                        Exit For
                    End If
                    x1 = x1 + 1
                Next

                y1 = 0
                i3 = 0
                ' i3 counts the detail links, and y1 is the number of anchors before the first of
                ' them. The i4-th link is later taken to be anchor y1 + i4 - 1, so the links must
                ' be consecutive.
                For Each ats In instance.getElementsByTagName("a")
                    If ats.innerText = "[詳細]" Then
                        i3 = i3 + 1
                    End If
                    If i3 = 0 Then
                        y1 = y1 + 1
                    End If
                Next

                i4 = 0
                ' x1 moves one past the label and then five cells per link. With the label at cell
                ' 20, three links read their share counts from cells 26, 31 and 36.
                x1 = x1 + 1
                For i4 = 1 To i3

                    ' Each link after the first needs the listing page back, because the previous
                    ' click left it, and the document is re-read since the old reference belongs
                    ' to the detail page.
                    If i4 > 1 Then
                        ObjIE_auKabucom.GoBack()
                        If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
                            OUT状態 = "失敗(IE TimeOut)"
                            DebugPrint("GetDetailList R:003", "Log.txt")
                            meisai = dataArray
                            Exit Sub
                        End If
                        instance = ObjIE_auKabucom.Document
                    End If
                    x1 = x1 + 5
                    dts = instance.getElementsByTagName("td").item(x1)
                    dataArray(c, 9) = Replace(dts.innerText, ",", "")
                    dataArray(c, 9) = cutoff(dataArray(c, 9), "", "株", 1, 0, 0)

                    ats = instance.getElementsByTagName("a").item(y1 + i4 - 1)

                    ats.click()
                    If IE_CompleteM(ObjIE_auKabucom, "", 10, 10) = 1 Then
                        OUT状態 = "失敗(IE TimeOut)"
                        DebugPrint("GetDetailList R:004", "Log.txt")
                        meisai = dataArray
                        Exit Sub
                    End If
                    instance = ObjIE_auKabucom.Document

                    Dim i5 As Long
                    i5 = 0
                    ' i5 is the index of the cell starting with 約定日. The date is read from the
                    ' next cell and the yen amount from the cell twelve after the label.
                    For Each dts In instance.getElementsByTagName("td")
                        If Left(dts.innerText, 3) = "約定日" Then
                            Exit For
                        End If
                        i5 = i5 + 1
                    Next

                    dts = instance.getElementsByTagName("td").item(i5 + 1)
                    ' CDate parses with the current culture, but the stored value is always eight
                    ' digits in year, month, day order.
                    oDate = CDate(dts.innerText)
                    dtss = oDate.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
                    dataArray(c, 4) = dtss

                    dts = instance.getElementsByTagName("td").item(i5 + 12)
                    dataArray(c, 10) = Replace(trimx(dts.innerText, 0), ",", "")
                    dataArray(c, 10) = cutoff(dataArray(c, 10), "", "円", 1, 0, 0)

                    ' Every detail link appends its own row. An input row with three links becomes
                    ' three output rows that differ only in columns 4, 9 and 10.
                    i1 = i1 + 1

                    For j As Integer = 1 To 17
                        meisai(i1, j) = dataArray(c, j)
                    Next
                Next
            End If
        Next
        DebugPrint("GetDetailList   R:D005", "Log.txt")
        On Error GoTo 0
        Exit Sub
' Any runtime error lands here and is passed to PutErrorMessage with this method's names. The
' caller's array is then replaced by the working copy.
L0:
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, last_message, Err.Description, OUT状態)
        meisai = dataArray
        On Error GoTo 0
    End Sub
    ''' <summary>
    ''' Returns an empty string in every case.
    ''' </summary>
    Public Function GetShortStockList() As String

        Return ""
    End Function
    Public Sub JumpOrderComplatePage()

        Dim x As Long
        Dim xtmp As String
        Dim Flags As Object
        Dim PostData() As Byte
        Dim Headers As Object
        Dim TargetFrameName As Object
        Dim instance As HTMLDocument
        Dim objcoll As IHTMLElementCollection

        On Error GoTo L0
        DebugPrint(Me.GetType.FullName, "Log.txt")
        ' Without a browser object nothing is sent.
        If ObjIE_auKabucom Is Nothing Or IsDBNull(ObjIE_auKabucom) Then
            Exit Sub
        End If

        If ObjIE_auKabucom.Busy Then
        End If

        ' From here on, a failing statement is skipped and execution continues with the next one.
        On Error Resume Next
        DebugPrint("JumpOrderComplatePage_kabucom R:001", "Log.txt")

        Dim xtmp1 As String
        Dim xtmp2 As String
        Dim xRst As String
        xtmp1 = RESUTPHP_URL
        Headers = "Content-Type: application/x-www-form-urlencoded " & vbCrLf
        ' Appending "" turns an unset URL into an empty string before escaping, so both fields are
        ' always present in the body.
        xtmp2 = "company=" & "kabucom" & "&url=" & Uri.EscapeDataString(m_Shinyou_Url & "") & "&url2=" & Uri.EscapeDataString(m_Genbutsu_Url & "")
        ' The URLs are percent-escaped, so the form body is plain ASCII.
        PostData = System.Text.Encoding.ASCII.GetBytes(xtmp2)

        ' The body is posted only when the target equals the base address; otherwise the page is
        ' requested with the header and no body. Flag 4 tells the browser not to read the page
        ' from its cache.
        If xtmp1 = RESUTPHP_URL_BASE Then
            ObjIE_auKabucom.Navigate(xtmp1, 4, vbNullString, PostData, Headers)
        Else
            ObjIE_auKabucom.Navigate(xtmp1, 4, Nothing, Nothing, Headers)
        End If
        IE_Complete(ObjIE_auKabucom, 0, 0)
        ' After the load wait, the thread pauses a further m_option_sleep milliseconds.
        Threading.Thread.Sleep(m_option_sleep)
        DebugPrint("JumpOrderComplatePage_kabucom R:002", "Log.txt")
' An error raised before the Resume Next line jumps here and ends the method without any report.
L0:
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Only stores the three values; nothing is checked or sent here.
    ''' </summary>
    Public Sub SetUserInfo(ByVal id As String, ByVal pass As String, ByVal pin As String)
        ClassKabucom.m_userid = id
        ClassKabucom.m_pass = pass
        ClassKabucom.m_pin = pin
    End Sub

End Class
