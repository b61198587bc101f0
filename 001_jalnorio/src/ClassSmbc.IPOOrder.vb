' Drives an Internet Explorer session through the mshtml document model to submit and cancel IPO
' demand declarations on a broker's trading site. Both functions share the class-level browser
' object ObjIE_smbc, the inisw connection-check flag and the top_url start page. Each first makes
' sure a session exists, logging in again when the browser is gone, then returns to top_url and
' follows links found by their visible text. After every navigation it waits on IE_CompleteM and
' sleeps m_option_sleep. Results come back as a return value plus a ByRef error text, and any
' runtime error jumps to a handler that logs it through PutErrorMessage and drops ObjIE_smbc.
Option Compare Text
Option Strict Off
Option Explicit On
Imports System.Threading
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports mshtml
Imports SHDocVw

Partial Public Class ClassSmbc
    Inherits ClassBase


    ''' <summary>
    ''' Places one IPO demand declaration for aCode, asking for a株数 shares at the price option that
    ''' matches avalue. It returns "成功" once the site confirms acceptance, "テスト成功" when
    ''' m_option_Testmode stops at the confirmation page, and "" with aErr set on any failure.
    ''' Option Compare Text makes the a区分 check case-insensitive, so "ipo" is accepted too.
    ''' </summary>
    Public Function OrderIPOPO(ByVal a区分 As String,
                              ByRef aCode As String,
                              ByVal a株数 As Integer,
                              ByVal avalue As Double,
                              ByVal aIPOPoint As Integer,
                              ByRef aErr As String) As String

        On Error GoTo L1

        Dim buf As String
        Dim url As String
        Dim Hdoc As HTMLDocument
        Dim anc As HTMLAnchorElement
        Dim obj As HTMLInputElement
        Dim i As Integer
        Dim fl As Integer
        Dim fl2 As Integer
        Dim str As String
        Dim ows As String
        Dim hkaku As HTMLDivElement
        Dim hsel As HTMLSelectElement
        Dim hopt As HTMLOptionElement
        Dim co As Integer
        Dim frm As Integer
        Dim ck As String
        Dim ws As String
        Dim w As String
        Dim pn As Integer

        ' ErrCD is reset here so that, after a failed Login, its value alone decides which failure
        ' message is reported.
        ErrCD = 0
        OrderIPOPO = ""
        aErr = ""
        If a区分 <> "IPO" Then
            aErr = "区分コードエラー"
            Exit Function
        End If

        DebugPrint("OrderIPOPO R:000 " & intrvl(), "Log.txt")

        ' Reading the document fails if the browser has closed, and Resume Next lets that pass. A
        ' page on another host clears ObjIE_smbc, which sends the code into the login branch
        ' below.
        On Error Resume Next
        Hdoc = ObjIE_smbc.Document
        If InStr(Hdoc.url, "trade.smbcnikko.co.jp", CompareMethod.Text) = 0 Then
            ObjIE_smbc = Nothing
        End If
        On Error GoTo 0

        On Error GoTo L1
        ' With no browser left, the code logs out and in again. If Login fails, ErrCD = 0 shows a
        ' dialog and reports a login error, while any other value reports a timeout without a
        ' dialog.
        If ObjIE_smbc Is Nothing Or IsDBNull(ObjIE_smbc) Then
            Logout()
            If Login() = False Then
                If ErrCD = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground Or CType(&H40000, MsgBoxStyle), "")
                    OrderIPOPO = ""
                    aErr = "失敗(ログインエラー)"
                    Exit Function
                Else
                    OrderIPOPO = ""
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If
        End If
        Dim selif As Integer = 0
        ' inisw = 1 requests a one-time connection check. selif = 1 from smbc接続チェック aborts;
        ' otherwise the flag is cleared so later calls skip the check.
        If inisw = 1 Then
            smbc接続チェック(selif)
            If selif = 1 Then
                Excelを手前に設定()
                DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground Or CType(&H40000, MsgBoxStyle), "")
                OrderIPOPO = ""
                aErr = "失敗(接続エラー)"
                Exit Function
            Else
                inisw = 0
            End If
        End If

        Hdoc = ObjIE_smbc.Document
        DebugPrint("OrderIPOPO R:001 " & intrvl(), "Log.txt")

        ' Each order starts from top_url so that the menu link searched for next is on the page.
        ' IE_CompleteM returning 1 is treated as a timeout here and at every later wait.
        If Hdoc.url <> top_url Then
            ObjIE_smbc.Navigate(top_url, 4)
            If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
                DebugPrint("OrderIPOPO R:0021 " & intrvl(), "Log.txt")
                aErr = "失敗(IE TimeOut)"
                Exit Function
            End If
            Thread.Sleep(m_option_sleep)
        End If

        ' The IPO list link must contain both phrases in its text. If none matches, nothing is
        ' clicked and the wait below runs on the current page.
        For Each anc In Hdoc.getElementsByTagName("a")
            DebugPrint("OrderIPOPO   R:D003 " & intrvl(), "Log.txt")
            If InStr(anc.innerText, "取扱銘柄一覧・需要申告", CompareMethod.Text) > 0 And
                    InStr(anc.innerText, "(新規公開株式)", CompareMethod.Text) > 0 Then
                anc.click()
                Exit For
            End If
        Next

        If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
            DebugPrint("OrderIPOPO R:004 " & intrvl(), "Log.txt")
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        Thread.Sleep(m_option_sleep)

        ' fl2 records whether any listing block (a div with class con_mrg04) exists, and fl
        ' whether one contains 【銘柄コード】 followed by aCode. Keeping both lets an empty list and an
        ' unknown code report different errors.
        fl = 0
        fl2 = 0
        hkaku = Nothing
        For Each hkaku In Hdoc.getElementsByTagName("div")
            If hkaku.className = "con_mrg04" Then
                fl2 = 1 'ありえなくはないが、日がわりで０行もありうる
                If InStr(hkaku.innerText, "【銘柄コード】" & aCode, CompareMethod.Text) > 0 Then
                    fl = 1
                    Exit For
                End If
            End If
        Next
        If fl2 = 0 Then
            aErr = "失敗(取扱中のＩＰＯ銘柄がありません)"
            Exit Function
        End If
        If fl = 0 Then
            aErr = "失敗(銘柄コードが見つかりません)"
            Exit Function
        End If

        ' A link in the matched block whose HTML contains 需要申告受付中 raises fl to 2. If fl is still 1
        ' after the loop, the issue is not taking declarations.
        anc = Nothing
        For Each anc In hkaku.getElementsByTagName("a")
            If InStr(anc.innerHTML, "需要申告受付中", CompareMethod.Text) > 0 Then
                fl = 2
                Exit For
            End If
        Next

        If fl = 1 Then
            aErr = "失敗(指定銘柄の需要申告を受け付けていません。)"
            Exit Function
        End If
        anc.click()

        If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
            DebugPrint("OrderIPOPO R:005 " & intrvl(), "Log.txt")
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        Thread.Sleep(m_option_sleep)
        ' The mcChk element is clicked before the 次へ button, which is found by its alt text.
        obj = Hdoc.getElementById("mcChk")
        obj.click()
        For Each obj In Hdoc.getElementsByTagName("input")
            If InStr(obj.alt, "次へ", CompareMethod.Text) > 0 Then
                obj.click()
                Exit For
            End If
        Next

        If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
            DebugPrint("OrderIPOPO R:006 " & intrvl(), "Log.txt")
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        Thread.Sleep(m_option_sleep)
        ' The site refuses a second declaration for the same issue. That page message is checked
        ' before the form is filled in.
        ret = InStr(Hdoc.body.innerText, "１銘柄につき２件以上の需要申告はお取扱できません", CompareMethod.Text)
        If ret > 0 Then
            aErr = "失敗(１銘柄につき２件以上の需要申告はできません)"
            Exit Function
        End If
        ' The quantity is entered as plain digits, for example a株数 100 becomes "100".
        obj = Hdoc.getElementsByName("snkokSu").item(0)
        obj.value = CStr(a株数)

        hsel = Hdoc.getElementsByName("snkokKakaku").item(0)
        fl = 0
        ' avalue 0 selects the option at index 1, the second in the list. Any other price is
        ' formatted with thousands separators and a trailing 円, so 1200 becomes "1,200円", and it
        ' must equal an option's text exactly or the order fails.
        If avalue = 0 Then
            hopt = hsel.getElementsByTagName("option").item(1)
            hopt.selected = True
            fl = 1
        Else
            ws = avalue.ToString("#,0") & "円"
            For Each hopt In hsel.getElementsByTagName("option")
                If hopt.innerText = ws Then
                    hopt.selected = True
                    fl = 1
                    Exit For
                End If
            Next
        End If
        If fl = 0 Then
            aErr = "失敗(指定できない発注額です。)"
            Exit Function
        End If
        DebugPrint("OrderIPOPO R:007 " & intrvl(), "Log.txt")
        ' The first div with class con_mrg02 is the one whose links are opened next.
        For Each hkaku In Hdoc.getElementsByTagName("div")
            If hkaku.className = "con_mrg02" Then
                Exit For
            End If
        Next

        DebugPrint("OrderIPOPO R:010 " & intrvl(), "Log.txt")
        ' Each link in that block other than 注意事項 is clicked in turn, and close_Dwnld runs after
        ' every click. A selif of 1 from close_Dwnld aborts with a PDF viewing error.
        For Each anc In hkaku.getElementsByTagName("a")
            If anc.innerText <> "注意事項" Then
                anc.click()
                Threading.Thread.Sleep(1000)

                DebugPrint("OrderIPOPO R:011-2 " & intrvl(), "Log.txt")
                close_Dwnld(ObjIE_smbc, selif, 10000)
                If selif = 1 Then
                    DebugMsgBox("処理を中止します。", MsgBoxStyle.OkOnly, "")
                    aErr = "失敗(ＰＤＦ閲覧エラー)"
                    Exit Function
                End If
                DebugPrint("OrderIPOPO R:012 " & intrvl(), "Log.txt")
                Threading.Thread.Sleep(1000)
            End If
        Next

        DebugPrint("OrderIPOPO R:013 " & intrvl(), "Log.txt")
        ' fl is written to the log so that a missing 実行 button shows up there. The page checks
        ' below decide the outcome.
        fl = 0
        For Each obj In Hdoc.getElementsByTagName("input")
            If obj.name = "実行" Then
                DebugPrint("OrderIPOPO R:013-1", "Log.txt")
                fl = 1
                obj.click()
                Exit For
            End If
        Next
        DebugPrint("OrderIPOPO R:013-2 " & CStr(fl), "Log.txt")

        If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
            DebugPrint("OrderIPOPO R:013-3  " & intrvl(), "Log.txt")
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        ' After the form is sent, two known rejection messages (quantity not in lot units, amount
        ' over buying power) map to their own errors. The confirmation page title must then be
        ' present before the code goes on.
        ret = InStr(Hdoc.body.innerText, "申告数量が申込株数単位になっていません", CompareMethod.Text)
        If ret > 0 Then
            DebugPrint("OrderIPOPO R:013-4  " & intrvl(), "Log.txt")
            aErr = "失敗(申告数量が申込株数単位になっていません)"
            Exit Function
        End If
        ret = InStr(Hdoc.body.innerText, "ご指定の内容は買付可能額を超えているためお取扱できません", CompareMethod.Text)
        If ret > 0 Then
            DebugPrint("OrderIPOPO R:013-5  " & intrvl(), "Log.txt")
            aErr = "失敗(買付可能額を超えています)"
            Exit Function
        End If

        ret = InStr(Hdoc.body.innerText, "新規公開株式 - 需要申告 内容確認 -", CompareMethod.Text)
        If ret = 0 Then
            DebugPrint("OrderIPOPO R:013-6  " & intrvl(), "Log.txt")
            aErr = "失敗(内容確認画面に遷移できません)"
            Exit Function
        End If
        DebugPrint("OrderIPOPO R:013-7  " & intrvl(), "Log.txt")

        ' In test mode the flow stops at the confirmation page without clicking 需要申告, so nothing
        ' is submitted. Otherwise success requires the acceptance message on the resulting page.
        If m_option_Testmode = False Then
            DebugPrint("OrderIPOPO R:014 " & intrvl(), "Log.txt")
            For Each obj In Hdoc.getElementsByTagName("input")
                If obj.alt = "需要申告" Then
                    obj.click()
                    Exit For
                End If
            Next
            If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
                DebugPrint("OrderIPOPO R:015 " & intrvl(), "Log.txt")
                aErr = "失敗(IE TimeOut)"
                Exit Function
            End If

            DebugPrint("OrderIPOPO R:016 " & intrvl(), "Log.txt")
            ret = InStr(Hdoc.body.innerText, "需要申告を受け付けました", CompareMethod.Text)
            If ret = 0 Then
                DebugPrint("OrderIPOPO R:013-6  " & intrvl(), "Log.txt")
                aErr = "失敗(需要申込が受け付けられませんでした)"
                Exit Function
            End If
        Else
            OrderIPOPO = "テスト成功"
            Exit Function
        End If

        OrderIPOPO = "成功"
        Exit Function
' Runtime errors land here. The return value is cleared, the error is logged with aErr, and
' ObjIE_smbc is dropped so that the next call's Nothing check leads to a fresh login.
L1:
        OrderIPOPO = ""
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, last_message(), Err.Description, aErr)
        On Error GoTo 0
        ObjIE_smbc = Nothing
    End Function

    '*** 申告の一括取消を行う。
    Public Function OrderAllCancelIPOPO(ByVal a区分 As String,
                                 ByRef aErr As String) As Boolean
        On Error GoTo L0
        Dim Hdoc As HTMLDocument
        Dim anc As HTMLAnchorElement
        Dim obj As HTMLInputElement
        Dim tbl As HTMLTable
        Dim enb As Integer
        Dim LDcnt As Integer
        Dim lval(1000) As String
        Dim i As Integer
        Dim enemax As Integer
        Dim str As String
        Dim url As String

        ' Returns True only after every cancel link has shown the acceptance message. It returns
        ' False with aErr "取消無" when the list holds no cancel links, and False on any failure.
        OrderAllCancelIPOPO = False

        ErrCD = 0
        aErr = ""
        If a区分 <> "IPO" Then
            aErr = "区分コードエラー"
            Exit Function
        End If

        DebugPrint("OrderAllCancelIPOPO R:000 " & intrvl(), "Log.txt")
        ' CheckObjIE runs on the shared browser before the Nothing test. Unlike OrderIPOPO, this
        ' function does not compare the page host itself.
        CheckObjIE(ObjIE_smbc)

        On Error GoTo L0
        If ObjIE_smbc Is Nothing Or IsDBNull(ObjIE_smbc) Then
            Logout()
            If Login() = False Then
                If ErrCD = 0 Then
                    Excelを手前に設定()
                    DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground Or CType(&H40000, MsgBoxStyle), "")
                    OrderAllCancelIPOPO = False
                    aErr = "失敗(ログインエラー)"
                    Exit Function
                Else
                    OrderAllCancelIPOPO = False
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If
        End If

        Dim selif As Integer = 0
        If inisw = 1 Then
            smbc接続チェック(selif)
            If selif = 1 Then
                Excelを手前に設定()
                DebugMsgBox("エラーが発生しました。接続リセットをお試しください", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground Or CType(&H40000, MsgBoxStyle), "")
                OrderAllCancelIPOPO = False
                aErr = "失敗(接続エラー)"
                Exit Function
            Else
                inisw = 0
            End If
        End If
        Hdoc = ObjIE_smbc.Document

        DebugPrint("OrderAllCancelIPOPO R:001 " & intrvl(), "Log.txt")

        If Hdoc.url <> top_url Then
            ObjIE_smbc.Navigate(top_url, 4)
            If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
                DebugPrint("OrderAllCancelIPOPO R:0021 " & intrvl(), "Log.txt")
                aErr = "失敗(IE TimeOut)"
                Exit Function
            End If
            Thread.Sleep(m_option_sleep)
        End If

        For Each anc In Hdoc.getElementsByTagName("a")
            DebugPrint("OrderAllCancelIPOPO  R:D003 " & intrvl(), "Log.txt")
            If InStr(anc.innerText, "申告状況一覧・申告取消・募集申込", CompareMethod.Text) > 0 Then
                anc.click()
                Exit For
            End If
        Next

        If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
            DebugPrint("OrderAllCancelIPOPO R:004 " & intrvl(), "Log.txt")
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If
        Thread.Sleep(m_option_sleep)

        ' The first table whose text, with line breaks removed, begins with コード/市場 is taken as the
        ' declaration list.
        enb = 0
        tbl = Nothing
        For Each tbl In Hdoc.getElementsByTagName("table")
            If Left(Replace(tbl.innerText, vbCrLf, ""), 6) = "コード/市場" Then
                enb = enb + 1
                If a区分 = "IPO" And enb = 1 Then
                    Exit For
                End If
            End If
        Next

        ' The href of every 申告取消 link is stored first, in lval starting at index 1, so each cancel
        ' page can be opened by URL after the list page has been left. Indices 1 to 1000 are
        ' available.
        LDcnt = 0
        For Each anc In tbl.getElementsByTagName("a")
            If anc.innerText = "申告取消" Then
                LDcnt = LDcnt + 1
                lval(LDcnt) = anc.href
            End If
        Next
        enemax = LDcnt

        ' Each cancel page is opened directly and its 注文を取り消す button is clicked. The first page
        ' that lacks the acceptance message ends the run with an error, and any links after it are
        ' not processed.
        If enemax > 0 Then
            For LDcnt = 1 To enemax
                ObjIE_smbc.Navigate(lval(LDcnt))
                If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
                    DebugPrint("OrderAllCancelIPOPO R:005 " & intrvl(), "Log.txt")
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If
                Thread.Sleep(m_option_sleep)
                For Each obj In Hdoc.getElementsByTagName("input")
                    If obj.alt = "注文を取り消す" Then
                        obj.click()
                        If IE_CompleteM(ObjIE_smbc, 確認文, 10, 10000) = 1 Then
                            DebugPrint("OrderAllCancelIPOPO R:006 " & intrvl(), "Log.txt")
                            aErr = "失敗(IE TimeOut)"
                            Exit Function
                        End If
                        Thread.Sleep(m_option_sleep)
                        ret = InStr(Hdoc.body.innerText, "需要申告の取消を受け付けました", CompareMethod.Text)
                        If ret <> 0 Then
                            Exit For
                        Else
                            aErr = "失敗(需要申告取消が受け付けられませんでした)"
                            Exit Function
                        End If
                    End If
                Next

            Next LDcnt
            Return True
        Else
            OrderAllCancelIPOPO = False
            aErr = "取消無"
            Exit Function
        End If

        Exit Function
' This handler works the same way as the one in OrderIPOPO: it returns False, logs the error and
' drops ObjIE_smbc.
L0:
        OrderAllCancelIPOPO = False
        PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, last_message(), Err.Description, aErr)
        On Error GoTo 0
        ObjIE_smbc = Nothing
    End Function
End Class
