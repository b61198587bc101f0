' Places a waitlist application for one IPO security by driving a browser session through a
' trading web site. It returns "成功" on success, or an empty string with the reason in aErr. It
' reuses the ObjIE_smbc browser and logs in again when that browser is missing or showing another
' site. It then follows a fixed chain of pages: top page, application list, the matching row's
' link, an optional prospectus question, a confirmation checkbox, the entry page, the account-type
' choice, the confirmation page and the final submit. Each click is followed by IE_Complete and a
' pause of m_option_sleep, so the next lookup reads the page that has just loaded.
Option Compare Text
Option Explicit On

Imports SHDocVw
Imports MSHTML

Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms

Partial Public Class ClassSmbc
    Inherits ClassBase

    ''' <summary>
    ''' Only a区分 equal to "IPO" goes on; under Option Compare Text the check ignores case. aCode is
    ''' matched against what cutoff takes from a row's first cell using "/". a預り区分 chooses the
    ''' account radio button by containing 特定, 一般 or NISA.
    ''' </summary>
    Public Function OrderHoketsuIPOPO(ByVal a区分 As String,
                                      ByVal aCode As String,
                                      ByVal a預り区分 As String,
                                      ByRef aErr As String) As String

        On Error GoTo err_exit
        Dim ndoc As MSHTML.HTMLDocument
        Dim nhref As HTMLAnchorElement
        Dim hTextBoxElement As HTMLInputElement
        Dim nRengouList As IHTMLTableSection
        Dim nRengouListRow As IHTMLTableRow
        Dim nRengouListCell As IHTMLTableCell

        Dim bln_find As Boolean
        Dim tbl_no As Integer

        Dim wstr As String
        Dim wstr_sr As String

        Dim kbn_url As String

        ErrCD = 0
        OrderHoketsuIPOPO = ""
        aErr = ""

        If a区分 <> "IPO" Then
            aErr = "区分コードエラー"
            Exit Function
        End If

        DebugPrint("OrderHoketsuIPOPO R:000 " & intrvl(), "Log.txt")
        ' Reading Document or url can raise when the browser object is stale, so errors are
        ' ignored here. A page outside the trading host also drops ObjIE_smbc, which forces the
        ' login path below.
        On Error Resume Next
        ndoc = ObjIE_smbc.Document
        If (InStr(ndoc.url, "trade.smbcnikko.co.jp", CompareMethod.Text) = 0) Then
            ObjIE_smbc = Nothing
        End If
        On Error GoTo 0

        On Error GoTo err_exit
        ' If Login fails while ErrCD is still 0, it is reported as a login error with a message
        ' box. A nonzero ErrCD is reported as a timeout instead.
        If ObjIE_smbc Is Nothing Or IsDBNull(ObjIE_smbc) Then
            Logout()
            If Not Login() Then
                If Me.ErrCD = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbCritical + vbOKOnly + &H40000, "")
                    OrderHoketsuIPOPO = ""
                    aErr = "失敗(ログインエラー)"
                    Exit Function
                Else
                    OrderHoketsuIPOPO = ""
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If
        End If

        Dim iRet As Integer = 0
        ' inisw works as a run-once flag. The connection check runs only while it is 1, and the
        ' flag is cleared only after the check passes (iRet not 1).
        If inisw = 1 Then
            smbc接続チェック(iRet)
            If iRet = 1 Then
                Excelを手前に設定()
                DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbCritical + vbOKOnly + &H40000, "")
                OrderHoketsuIPOPO = ""
                aErr = "失敗(接続エラー)"
                Exit Function
            End If
            inisw = 0
        End If

        ndoc = ObjIE_smbc.Document
        DebugPrint("OrderHoketsuIPOPO R:001 " & intrvl(), "Log.txt")

        ' The top page is loaded only when the browser is elsewhere. IE_CompleteM returning 1 is
        ' treated as a timeout.
        If ndoc.url <> top_url Then
            ObjIE_smbc.Navigate(top_url, 4)
            If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
                DebugPrint("OrderHoketsuIPOPO R:0021 " & intrvl(), "Log.txt")
                aErr = "失敗(IE TimeOut)"
                Exit Function
            End If
            Thread.Sleep(m_option_sleep)
        End If
        ndoc = ObjIE_smbc.Document

        ' Only an anchor whose text exactly matches this label is clicked. If none matches,
        ' nothing is clicked and the later steps read whatever page is current.
        For Each nhref In ndoc.getElementsByTagName("a")
            If nhref.innerText = "申告状況一覧・申告取消・募集申込" Then
                nhref.click()
                Exit For
            End If
        Next

        IE_Complete(ObjIE_smbc, 0, 0)
        Thread.Sleep(m_option_sleep)

        DebugPrint("OrderHoketsuIPOPO   R:D004 " & intrvl(), "Log.txt")
        ndoc = ObjIE_smbc.Document
        ' Looks for the table body whose text, with line breaks removed, starts with the
        ' code/market header. Errors from elements without innerText are ignored during this
        ' search.
        On Error Resume Next
        nRengouList = Nothing
        For Each nRengouList In ndoc.getElementsByTagName("tbody")
            If Left(Replace(nRengouList.innerText, vbCrLf, ""), 6) = "コード/市場" Then
                Exit For
            End If
        Next
        On Error GoTo err_exit

        ' Rows are counted from 1. Rows 1 and 2 are skipped and only rows 3, 5, 7 and so on are
        ' read, so the even rows between them are never inspected. Cell 0 holds the code, and cell
        ' 7 holds the action text and link.
        bln_find = False
        tbl_no = 0
        DebugPrint("OrderHoketsuIPOPO   R:D005 " & intrvl(), "Log.txt")
        For Each nRengouListRow In nRengouList.getElementsByTagName("tr")

            tbl_no = tbl_no + 1

            If tbl_no > 2 And (tbl_no Mod 2) = 1 Then
                wstr_sr = ""
                kbn_url = ""
                nRengouListCell = nRengouListRow.getElementsByTagName("td").item(0)
                wstr = nRengouListCell.innerText
                wstr_sr = cutoff(wstr, "", "/", 1, 0, 0)
                nRengouListCell = nRengouListRow.getElementsByTagName("td").item(7)
                kbn_url = Trim(Replace(nRengouListCell.innerText, vbCrLf, ""))

                ' A row qualifies only if its code matches and cell 7 contains 補欠申込. The first
                ' qualifying row wins, and the first anchor in that cell is clicked.
                If wstr_sr = aCode And InStr(kbn_url, "補欠申込") <> 0 Then
                    nhref = nRengouListCell.getElementsByTagName("a").item(0)
                    nhref.click()
                    IE_Complete(ObjIE_smbc, 0, 0)
                    Thread.Sleep(m_option_sleep)
                    bln_find = True
                    Exit For
                End If
            End If
        Next

        DebugPrint("OrderHoketsuIPOPO   R:D006 " & intrvl(), "Log.txt")
        If bln_find = False Then
            OrderHoketsuIPOPO = ""
            aErr = "失敗(補欠申込無し)"
            Exit Function
        End If

        ndoc = ObjIE_smbc.Document
        DebugPrint("OrderHoketsuIPOPO   R:D006-1 " & intrvl(), "Log.txt")
        ' When the prospectus-restriction notice is shown, the first element named ninsyAns is
        ' clicked. The answer is then sent through the input whose alt is 回答する.
        If InStr(ndoc.body.innerText, "この銘柄につきましては、目論見書の閲覧に制限が設けられています。以下の質問について「はい」、「いいえ」のいずれかを選択してご回答ください") <> 0 Then
            hTextBoxElement = ndoc.getElementsByName("ninsyAns").Cast(Of Object).ElementAtOrDefault(0)
            hTextBoxElement.click()
            IE_Complete(ObjIE_smbc, 0, 0)
            Thread.Sleep(m_option_sleep)
            For Each hTextBoxElement In ndoc.getElementsByTagName("input")
                If hTextBoxElement.alt = "回答する" Then
                    hTextBoxElement.click()
                    IE_Complete(ObjIE_smbc, 0, 0)
                    Thread.Sleep(m_option_sleep)
                    Exit For
                End If
            Next
        End If

        ndoc = ObjIE_smbc.Document
        DebugPrint("OrderHoketsuIPOPO   R:D007 " & intrvl(), "Log.txt")
        ' Ticks the confirmCheck box, then clicks the input whose alt is 内容入力 to reach the entry
        ' page.
        For Each hTextBoxElement In ndoc.getElementsByTagName("input")
            If hTextBoxElement.name = "confirmCheck" Then
                hTextBoxElement.click()
                IE_Complete(ObjIE_smbc, 0, 0)
                Thread.Sleep(m_option_sleep)
                Exit For
            End If
        Next

        DebugPrint("OrderHoketsuIPOPO   R:D007-1 " & intrvl(), "Log.txt")
        For Each hTextBoxElement In ndoc.getElementsByTagName("input")
            If hTextBoxElement.alt = "内容入力" Then
                hTextBoxElement.click()
                IE_Complete(ObjIE_smbc, 0, 0)
                Thread.Sleep(m_option_sleep)
                Exit For
            End If
        Next

        ndoc = ObjIE_smbc.Document
        DebugPrint("OrderHoketsuIPOPO R:008 " & intrvl(), "Log.txt")
        ' Maps the account type to a tokuteiKbn value: 特定 gives "1", 一般 gives "0" and NISA gives
        ' "3". The checks run per input, so if a預り区分 contains several keywords, the first matching
        ' radio in the document is the one clicked. If none matches, no radio is clicked.
        For Each hTextBoxElement In ndoc.getElementsByTagName("input")
            If InStr(a預り区分, "特定") <> 0 And hTextBoxElement.name = "tokuteiKbn" And hTextBoxElement.value = "1" Then
                hTextBoxElement.click()
                IE_Complete(ObjIE_smbc, 0, 0)
                Thread.Sleep(m_option_sleep)
                Exit For
            End If
            If InStr(a預り区分, "一般") <> 0 And hTextBoxElement.name = "tokuteiKbn" And hTextBoxElement.value = "0" Then
                hTextBoxElement.click()
                IE_Complete(ObjIE_smbc, 0, 0)
                Thread.Sleep(m_option_sleep)
                Exit For
            End If
            '##Add Start 2023/6/13 NISA口座による入力
            If InStr(a預り区分, "NISA") <> 0 And hTextBoxElement.name = "tokuteiKbn" And hTextBoxElement.value = "3" Then
                hTextBoxElement.click()
                IE_Complete(ObjIE_smbc, 0, 0)
                Thread.Sleep(m_option_sleep)
                Exit For
            End If
            '##Add End 2023/6/13 NISA口座による入力
        Next

        DebugPrint("OrderHoketsuIPOPO R:009 " & intrvl(), "Log.txt")
        For Each hTextBoxElement In ndoc.getElementsByTagName("input")
            If hTextBoxElement.alt = "申込内容確認" Then
                hTextBoxElement.click()
                IE_Complete(ObjIE_smbc, 0, 0)
                Thread.Sleep(m_option_sleep)
                Exit For
            End If
        Next

        ndoc = ObjIE_smbc.Document
        ' The confirmation page is searched for the purchase-limit message. If it is present, the
        ' function stops with that specific reason and an empty result.
        ret = InStr(ndoc.body.innerText, "ご指定の内容は買付可能額を超えているためお取扱できません")
        If ret > 0 Then
            DebugPrint("OrderHoketsuIPOPO R:009-1 " & intrvl(), "Log.txt")
            aErr = "失敗(買付可能額を超えています)"
            Exit Function
        End If


        DebugPrint("OrderHoketsuIPOPO R:010 " & intrvl(), "Log.txt")
        ' The final submit input, whose alt is 補欠申込, must exist; if it is missing, the same
        ' failure reason as a missing row is returned. Success is reported right after this click,
        ' without reading the resulting page.
        bln_find = False
        For Each hTextBoxElement In ndoc.getElementsByTagName("input")
            If hTextBoxElement.alt = "補欠申込" Then
                hTextBoxElement.click()
                IE_Complete(ObjIE_smbc, 0, 0)
                Thread.Sleep(m_option_sleep)
                bln_find = True
                Exit For
            End If
        Next
        If bln_find = False Then
            OrderHoketsuIPOPO = ""
            aErr = "失敗(補欠申込無し)"
            Exit Function
        End If

        OrderHoketsuIPOPO = "成功"
        Exit Function

' Logs the class name, method name, last_message and Err.Description through PutErrorMessage, then
' clears ObjIE_smbc so the next call starts from a fresh login.
err_exit:
        OrderHoketsuIPOPO = ""
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name, last_message, Err.Description, aErr)
        On Error GoTo 0
        ObjIE_smbc = Nothing

    End Function

End Class
