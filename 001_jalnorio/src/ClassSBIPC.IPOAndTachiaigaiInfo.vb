' Drives an Internet Explorer session held in ObjIE_SBIPC through a trading site's menus and reads
' the IPO/PO listing and an off-floor distribution (立会外分売) listing by scraping table cells. Each
' public function resets ErrCD and aErr and checks that the category is "IPO". It logs in again
' through Logout and Login when the browser object is gone, then clicks the 取引 anchor and the
' IPO・PO anchor. After each click it waits with IE_Complete, sleeps one second and re-reads
' Document, because the old reference still points at the previous page. Results come back as the
' return value plus the ByRef aErr text. Several paths quit or drop ObjIE_SBIPC, so the next call
' has to log in again.
Option Compare Text
Option Explicit On

Imports System.Threading
Imports mshtml
Imports SHDocVw


Partial Public Class ClassSBIPC
    Inherits ClassBase


    ''' <summary>
    ''' IPO/POの取消をすべて行う
    ''' </summary>
    ''' <param name="a区分">"IPO"のみ可</param>
    Public Function OrderAllCancelIPOPO(ByVal a区分 As String, ByRef aErr As String) As Boolean

        On Error GoTo err
        ' The result starts as False and is set to True only after every cancellation succeeds.
        OrderAllCancelIPOPO = False
        ' ErrCD is cleared here so that after a failed Login its value tells the two cases apart:
        ' 0 gives the login-error message box and aErr, and any other value gives the timeout
        ' text.
        ErrCD = 0
        aErr = ""

        ' Option Compare Text makes this comparison case-insensitive, so "ipo" also passes. Any
        ' other value returns False with the category error, before the browser is touched.
        If Not (a区分 = "IPO") Then
            aErr = "区分コードエラー"
            Exit Function
        End If
        DebugPrint("OrderAllCancelIPOPO R:000", "Log.txt")
        'オブジェクト存在for IE7対応
        Call ModuleUnion.CheckObjIE(ObjIE_SBIPC)

        On Error GoTo err
        If ObjIE_SBIPC Is Nothing Or IsDBNull(ObjIE_SBIPC) Then
            Logout()
            If Not Login() Then
                '手動でのログインの可能性があるため終了せず継続する
                If ErrCD = 0 Then
                    Call Excelを手前に設定()
                    Call DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbCritical Or vbOKOnly Or CType(&H40000, MsgBoxStyle), "")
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

        Dim 銘柄数 As Integer
        DebugPrint("GetIPOPOInfo R:001", "Log.txt")
        Dim doc As MSHTML.HTMLDocument
        doc = ObjIE_SBIPC.Document

        Dim oAnchorElement As MSHTML.HTMLAnchorElement
        Dim oTableCell As MSHTML.HTMLTableCell

        ' Quotes are stripped from innerHTML so that both title="取引" and title=取引 match, and only
        ' the first matching anchor is clicked. If none matches, nothing is clicked, and the later
        ' steps read whatever page is already loaded.
        For Each oAnchorElement In doc.getElementsByTagName("a")
            If InStr(Replace(oAnchorElement.innerHTML, """", ""), "title=取引") > 0 Then
                Call oAnchorElement.click()
                Exit For
            End If
        Next
        ' Each click is followed by the same three steps: wait, sleep one second, then fetch
        ' Document again. Without the re-fetch, the next search would run over the page from
        ' before the click.
        Call IE_Complete(ObjIE_SBIPC, 0, 0)
        Thread.Sleep(1000)
        doc = ObjIE_SBIPC.Document
        For Each oAnchorElement In doc.getElementsByTagName("a")
            ' The second hop needs both an inline TEXT-DECORATION style in the anchor's outer HTML
            ' and the exact text IPO・PO.
            If InStr(oAnchorElement.outerHTML, "TEXT-DECORATION") > 0 And oAnchorElement.innerText = "IPO・PO" Then
                Call oAnchorElement.click()
                Exit For
            End If
        Next

        Call IE_Complete(ObjIE_SBIPC, 0, 0)
        Thread.Sleep(1000)
        doc = ObjIE_SBIPC.Document
        '取消が必要なリンクを取得

        Dim ListAddress() As String
        ' Slots are filled from index 1 because cnt_ is incremented before each store, so slots 1
        ' to 100 can hold up to 100 cancel links. A 101st raises an index error that goes to err.
        ReDim ListAddress(100)
        Dim cnt_ As Integer
        cnt_ = 0

        For Each oTableCell In doc.getElementsByTagName("td")
            If oTableCell.innerText = "ブックビル期間" Then
                Dim oTable As MSHTML.HTMLTable
                Dim tgtTableCell As MSHTML.HTMLTableCell
                ' Each 期間 label cell marks one issue. Three parentElement steps (cell, row,
                ' section) reach the table that holds that issue's cells.
                oTable = oTableCell.parentElement.parentElement.parentElement
                ' Only an issue whose eighth cell (index 7) contains 取消 has the href of that
                ' cell's first anchor queued. Issues without it are skipped.
                tgtTableCell = oTable.getElementsByTagName("td").item(7)                'DOM取得済み対象行にある照会の列
                If InStr(tgtTableCell.innerHTML, "取消") > 0 Then
                    cnt_ = cnt_ + 1
                    oAnchorElement = tgtTableCell.getElementsByTagName("a").item(0)      '（有効であれば）
                    ListAddress(cnt_) = oAnchorElement.href
                End If
            End If
        Next oTableCell
        ' 銘柄数 stays 0 when no cancel link was queued. The function then returns False with 取消無, so
        ' False can also mean there was nothing to cancel.
        If cnt_ > 0 Then 銘柄数 = cnt_
        If 銘柄数 = 0 Then
            aErr = "取消無"
            OrderAllCancelIPOPO = False
            Exit Function
        End If


        Dim loopcnt As Integer
        ' Each queued link is opened with Navigate, in the order it was found. The trading
        ' password from g_sbi_pincode goes into tr_pass, and then cancel_btn is clicked.
        For loopcnt = 1 To 銘柄数
            '取消ページに移動
            ObjIE_SBIPC.Navigate(ListAddress(loopcnt))

            'タイムアウト、またはエラーとみなされた場合は終了
            If IE_CompleteM(ObjIE_SBIPC, "", 10, 10) = 1 Then
                DebugPrint("OrderAllCancelIPOPO R:004", "Log.txt")
                aErr = "失敗(IE TimeOut)"
                Exit Function
            End If
            Thread.Sleep(1000)
            doc = ObjIE_SBIPC.Document

            'パスワード入力
            CType(doc.getElementsByName("tr_pass").item(0), mshtml.HTMLInputElement).value = g_sbi_pincode
            CType(doc.getElementsByName("cancel_btn").item(0), mshtml.HTMLInputElement).click()

            If IE_CompleteM(ObjIE_SBIPC, "", 10, 10) = 1 Then
                DebugPrint("OrderAllCancelIPOPO R:004", "Log.txt")
                aErr = "失敗(IE TimeOut)"
                Exit Function
            Else
                Thread.Sleep(1000)
                doc = ObjIE_SBIPC.Document
                ' The page body decides the outcome. Either the wrong-password text or a missing
                ' acceptance text stops the loop at once, and cancellations already accepted for
                ' earlier issues are not undone.
                If InStr(doc.body.innerText, "取引パスワードが間違っています。再度ご入力下さい。") > 0 Then
                    aErr = "失敗(取引パスワードが間違っています)"
                    Exit Function
                ElseIf InStr(doc.body.innerText, "ブックビルディングの申込取消を受付いたしました") = 0 Then
                    aErr = "失敗(取消確認でエラーが発生しました)"
                    Exit Function
                End If
            End If
        Next loopcnt
        ' Reached only when every queued link ended with the acceptance text.
        OrderAllCancelIPOPO = True

        DebugPrint("OrderAllCancelIPOPO R:016", "Log.txt")
        Exit Function

' Any runtime error lands here. It is logged through PutErrorMessage with last_message and
' Err.Description, and the browser reference is dropped so the next call goes through Logout and
' Login.
err:
        OrderAllCancelIPOPO = False
        Call PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, last_message, Err.Description, aErr)
        On Error GoTo 0
        ObjIE_SBIPC = Nothing
        Exit Function

    End Function

    ''' <param name="a区分">"IPO"のみ可</param>
    Public Function GetIPOPOInfo(ByVal a区分 As String, ByRef aErr As String) As String

        ' Returns the full path of a new .csv file built from the IPO/PO listing. It returns 銘柄無し
        ' when no issue is listed and "" on category, login or runtime errors.
        On Error GoTo err
        GetIPOPOInfo = ""
        ErrCD = 0
        aErr = ""

        If Not (a区分 = "IPO") Then
            aErr = "区分コードエラー"
            Exit Function
        End If
        DebugPrint("GetIPOPOInfo R:000", "Log.txt")
        'オブジェクト存在for IE7対応
        Call ModuleUnion.CheckObjIE(ObjIE_SBIPC)

        On Error GoTo err
        If ObjIE_SBIPC Is Nothing Or IsDBNull(ObjIE_SBIPC) Then
            Logout()
            If Not Login() Then
                '手動でのログインの可能性があるため終了せず継続する
                If ErrCD = 0 Then
                    Call Excelを手前に設定()
                    Call DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbCritical Or vbOKOnly Or CType(&H40000, MsgBoxStyle), "")
                    GetIPOPOInfo = ""
                    aErr = "失敗(ログインエラー)"
                    Exit Function
                Else
                    GetIPOPOInfo = ""
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If
        End If

        DebugPrint("GetIPOPOInfo R:001", "Log.txt")
        Dim doc As MSHTML.HTMLDocument
        doc = ObjIE_SBIPC.Document

        Dim oAnchorElement As MSHTML.HTMLAnchorElement

        For Each oAnchorElement In doc.getElementsByTagName("a")
            If InStr(Replace(oAnchorElement.innerHTML, """", ""), "title=取引") > 0 Then
                Call oAnchorElement.click()
                Exit For
            End If
        Next
        Call IE_Complete(ObjIE_SBIPC, 0, 0)
        Thread.Sleep(1000)
        doc = ObjIE_SBIPC.Document
        For Each oAnchorElement In doc.getElementsByTagName("a")
            If InStr(oAnchorElement.outerHTML, "TEXT-DECORATION") > 0 And oAnchorElement.innerText = "IPO・PO" Then
                Call oAnchorElement.click()
                Exit For
            End If
        Next

        Call IE_Complete(ObjIE_SBIPC, 0, 0)
        Thread.Sleep(1000)
        doc = ObjIE_SBIPC.Document

        DebugPrint("GetIPOPOInfo   R:D004", "Log.txt")

        Dim List() As String
        ' List holds the text of every td on the page in document order, starting at index 1.
        ' Scrap holds the List index of each 期間 label, for up to 100 issues; going past 1000 cells
        ' or 100 labels raises an index error that goes to err.
        ReDim List(1000)
        Dim Scrap() As Integer
        ReDim Scrap(100)
        Dim cnt_ As Integer
        Dim scropcnt As Integer
        cnt_ = 0
        scropcnt = 0

        Dim oTd As HTMLTableCell
        oTd = Nothing

        For Each oTd In doc.getElementsByTagName("td")      '読み飛ばし行にtdが存在しないことが条件
            cnt_ = cnt_ + 1
            '検索しやすいよう重複列を1行にする。行頭に余計な情報が出力される可能性あり
            List(cnt_) = Replace(oTd.innerText, vbCrLf, "　")
            ' The label match is exact, so other cells that only contain 期間 inside longer text do
            ' not count.
            If oTd.innerText = "ブックビル期間" Then
                scropcnt = scropcnt + 1
                Scrap(scropcnt) = cnt_
            End If
        Next oTd
        Dim 銘柄数 As Integer
        銘柄数 = scropcnt

        If 銘柄数 = 0 Then
            '申込がない場合
            GetIPOPOInfo = "銘柄無し"
            aErr = "失敗(銘柄無し)"
            ' The browser is closed even when nothing is listed, so every call to this function
            ' ends the session.
            ObjIE_SBIPC.Quit()
            ObjIE_SBIPC = Nothing

            Exit Function
        End If

        'マッチしたすべての列について、同じ列数だけ下を見る
        Dim loopcnt As Integer
        For loopcnt = 1 To 銘柄数 '11列
            GetIPOPOInfo &= "■■■" & vbCrLf                           '**区切り
            Dim scrappoint As Integer
            ' The record layout is fixed around the label. For example, if the label is List(40),
            ' scrappoint is 37: the issue name is read from List(37), label/value pairs from
            ' List(40)/List(41) through List(60), and the text from List(61). List(38) and
            ' List(39) are never read.
            scrappoint = Scrap(loopcnt) - 3
            GetIPOPOInfo &= "銘柄," & List(scrappoint) & vbCrLf      '1
            GetIPOPOInfo &= List(scrappoint + 3) & "," & List(scrappoint + 4) & vbCrLf      '2
            GetIPOPOInfo &= List(scrappoint + 5) & "," & List(scrappoint + 6) & vbCrLf      '3
            ' Values for rows 4, 6 and the text row are wrapped in double quotes so that commas
            ' inside them stay in one CSV field. Other values are written unquoted.
            GetIPOPOInfo &= List(scrappoint + 7) & ",""" & List(scrappoint + 8) & """" & vbCrLf      '4
            GetIPOPOInfo &= List(scrappoint + 9) & "," & List(scrappoint + 10) & vbCrLf     '5
            GetIPOPOInfo &= List(scrappoint + 11) & ",""" & List(scrappoint + 12) & """" & vbCrLf     '6
            GetIPOPOInfo &= List(scrappoint + 13) & "," & List(scrappoint + 14) & vbCrLf     '7
            GetIPOPOInfo &= List(scrappoint + 15) & "," & List(scrappoint + 16) & vbCrLf     '8
            GetIPOPOInfo &= List(scrappoint + 17) & "," & List(scrappoint + 18) & vbCrLf     '---
            GetIPOPOInfo &= List(scrappoint + 19) & "," & List(scrappoint + 20) & vbCrLf     '---
            GetIPOPOInfo &= List(scrappoint + 21) & "," & List(scrappoint + 22) & vbCrLf     '---
            GetIPOPOInfo &= "テキスト,""" & List(scrappoint + 23) & """" & vbCrLf       '11
        Next loopcnt


        ' The browser is quit and released before the file is written, so writing the file does
        ' not depend on the session.
        ObjIE_SBIPC.Quit()
        ObjIE_SBIPC = Nothing

        '戻り値  ファイル名をフルパス＋拡張子で返す
        Dim Fname As String
        ' GetTempFileName creates an empty .tmp file. It is deleted and its name is reused with a
        ' .csv extension, so a fresh file is created at a unique path.
        Fname = IO.Path.GetTempFileName
        IO.File.Delete(Fname)
        Fname = Fname.Replace(".tmp", ".csv")
        ' The StreamWriter constructor that takes only a path writes UTF-8 and overwrites any
        ' existing file.
        Dim sw As New IO.StreamWriter(Fname)
        sw.Write(GetIPOPOInfo)
        sw.Close()

        ' The return value served as the text buffer up to here and is now replaced by the path.
        ' Callers receive the file name, not the listing text.
        GetIPOPOInfo = Fname

        DebugPrint("GetIPOPOInfo R:D005", "Log.txt")
        On Error GoTo 0
        Exit Function

err:
        GetIPOPOInfo = ""
        Call PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, last_message, Err.Description, aErr)
        On Error GoTo 0
        Exit Function

    End Function

    ''' <summary>
    ''' IPO/PO購入状況の取得
    ''' </summary>
    ''' <param name="a区分">"IPO"のみ可</param>
    Public Function GetIPOPOSubscribeStatus(ByVal a区分 As String, ByRef aErr As String) As String

        ' aErr is passed ByRef, so the caller sees the failure messages assigned to it below.
        On Error GoTo err
        ' Returns one "code,status" line per issue that has a status, joined with CrLf, or "" when
        ' none has one. When Login fails with a nonzero ErrCD, it returns "" and aErr stays empty.
        GetIPOPOSubscribeStatus = ""
        ErrCD = 0
        aErr = ""

        If Not (a区分 = "IPO") Then
            aErr = "区分コードエラー"
            Exit Function
        End If
        DebugPrint("GetIPOPOSubscribeStatus R:000", "Log.txt")
        'オブジェクト存在for IE7対応
        Call ModuleUnion.CheckObjIE(ObjIE_SBIPC)

        On Error GoTo err
        If ObjIE_SBIPC Is Nothing Or IsDBNull(ObjIE_SBIPC) Then
            Logout()
            If Not Login() Then
                '手動でのログインの可能性があるため終了せず継続する
                If ErrCD = 0 Then
                    Call Excelを手前に設定()
                    MsgBox("エラーが発生しました。接続リセットをお試しください", vbOKOnly Or vbCritical Or CType(&H40000, MsgBoxStyle))
                    GetIPOPOSubscribeStatus = ""
                    aErr = "失敗(ログインエラー)"
                    Exit Function
                Else
                    Exit Function
                End If
            End If
        End If

        DebugPrint("GetIPOPOInfo R:001", "Log.txt")
        Dim doc As MSHTML.HTMLDocument
        doc = ObjIE_SBIPC.Document

        Dim oAnchorElement As MSHTML.HTMLAnchorElement
        Dim oTableCell As MSHTML.HTMLTableCell

        For Each oAnchorElement In doc.getElementsByTagName("a")
            If InStr(Replace(oAnchorElement.innerHTML, """", ""), "title=取引") > 0 Then
                Call oAnchorElement.click()
                Exit For
            End If
        Next
        Call IE_Complete(ObjIE_SBIPC, 0, 0)
        Thread.Sleep(1000)
        doc = ObjIE_SBIPC.Document
        For Each oAnchorElement In doc.getElementsByTagName("a")
            If InStr(oAnchorElement.outerHTML, "TEXT-DECORATION") > 0 And oAnchorElement.innerText = "IPO・PO" Then
                Call oAnchorElement.click()
                Exit For
            End If
        Next

        Call IE_Complete(ObjIE_SBIPC, 0, 0)
        Thread.Sleep(1000)
        doc = ObjIE_SBIPC.Document
        '検索対象テーブルから購入だけを文字列に格納
        'Null禁則のため初期化が必要
        Dim 結果 As String = ""
        Dim cnt_ As Integer
        cnt_ = 0
        For Each oTableCell In doc.getElementsByTagName("td")
            If oTableCell.innerText = "ブックビル期間" Then
                Dim oTable As MSHTML.HTMLTable
                oTable = oTableCell.parentElement.parentElement.parentElement
                Dim 銘柄左 As String
                銘柄左 = oTable.getElementsByTagName("td").item(1).innerText
                Dim 左カッコ As Integer
                Dim 右カッコ As Integer
                左カッコ = InStrRev(銘柄左, "（")
                右カッコ = InStrRev(銘柄左, "）")
                Dim 株式 As String
                株式 = Mid(銘柄左, 左カッコ + 1, 右カッコ - 左カッコ - 1)
                Dim 申込状況 As String
                申込状況 = oTable.getElementsByTagName("td").item(13).innerText
                Dim 抽選結果 As String
                抽選結果 = oTable.getElementsByTagName("td").item(17).innerText
                Dim 購入状況 As String
                購入状況 = oTable.getElementsByTagName("td").item(23).innerText

                結果 = ""

                ' The order of the tests sets their priority: any purchase entry wins, then the
                ' lottery prefixes, then a pending application. For example, purchase "-" and
                ' lottery "落選" gives 落選. If all three cells are "-", no line is added.
                If 購入状況 <> "-" Then
                    結果 = "購入"
                ElseIf Left(抽選結果, 2) = "当選" And InStr(抽選結果, "補欠当選") > 0 Then
                    結果 = "当選/補欠当選"
                ElseIf Left(抽選結果, 2) = "当選" Then
                    結果 = "当選"
                ElseIf Left(抽選結果, 4) = "補欠当選" Then
                    結果 = "補欠当選"
                ElseIf Left(抽選結果, 2) = "落選" Then
                    結果 = "落選"
                ElseIf Left(抽選結果, 5) = "抽選対象外" Then
                    結果 = "抽選対象外"
                ElseIf 申込状況 <> "-" Then
                    結果 = "申込中"
                End If
                If 結果 <> "" Then
                    cnt_ = cnt_ + 1
                    ' The first matching issue is assigned without a leading CrLf, and later ones
                    ' are appended after a CrLf.
                    If cnt_ = 1 Then
                        GetIPOPOSubscribeStatus = 株式 & "," & 結果
                    Else
                        GetIPOPOSubscribeStatus &= vbCrLf & 株式 & "," & 結果
                    End If
                End If
            End If
        Next oTableCell
        DebugPrint("GetIPOPOSubscribeStatus R:016", "Log.txt")
        Exit Function
err:
        GetIPOPOSubscribeStatus = ""
        Call PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, last_message, Err.Description, aErr)
        On Error GoTo 0
        Exit Function

    End Function

    ''' <summary>
    ''' IPO/PO申込ページから申込確認ページへ遷移する
    ''' </summary>
    Public Sub JumpIPOPOConfirmationPage(ByVal a区分 As String)

        ' Resume Next lets every failure pass silently, including a missing map or area, and
        ' control still reaches the end. There the browser reference is dropped, so the next call
        ' logs in again. The 取引 anchor is clicked first, then the area of the tab_st image map
        ' with the matching alt text.
        On Error Resume Next
        'IPO/POの場合
        If a区分 <> "IPO" Then
            Exit Sub
        End If

        '注文入力前からの作業
        Dim doc As MSHTML.HTMLDocument
        doc = ObjIE_SBIPC.Document

        Dim oAnchorElement As MSHTML.HTMLAnchorElement
        For Each oAnchorElement In doc.getElementsByTagName("a")
            If InStr(Replace(oAnchorElement.innerHTML, """", ""), "title=取引") > 0 Then
                Call oAnchorElement.click()
                Exit For
            End If
        Next
        Call IE_Complete(ObjIE_SBIPC, 0, 0)
        Thread.Sleep(1000)
        doc = ObjIE_SBIPC.Document

        Dim oMapElement As MSHTML.HTMLMapElement
        oMapElement = Nothing
        Dim IPOButton As MSHTML.HTMLAreaElement
        For Each oMapElement In doc.getElementsByTagName("map")
            ' The search stops at the first map named tab_st, and the following loop looks only at
            ' that map's area elements.
            If oMapElement.name = "tab_st" Then Exit For
        Next oMapElement


        For Each IPOButton In oMapElement.getElementsByTagName("area")

            If IPOButton.alt = "新規上場　公募増資・売出" Then

                Call IPOButton.click()
                Call IE_Complete(ObjIE_SBIPC, 0, 0)

                Exit For

            End If

        Next IPOButton

        DebugPrint("JumpOrderComplatePage_SBIPC R: 002", "Log.txt")
        On Error GoTo 0
        ObjIE_SBIPC = Nothing

    End Sub


    ''' <summary>
    ''' 画面遷移テスト用
    ''' </summary>
    Public Sub test4()

        ' Logs in and repeats the clicks of JumpIPOPOConfirmationPage, with errors ignored. Unlike
        ' that method, it does not drop ObjIE_SBIPC at the end, so the session stays open.
        On Error Resume Next

        Login()

        Dim doc As MSHTML.HTMLDocument
        doc = ObjIE_SBIPC.Document

        Thread.Sleep(1000)

        DebugPrint("OrderIPOPO R:001", "Log.txt")

        Thread.Sleep(1000)

        DebugPrint("JumpOrderIPOPOConfirmationa注文種別_SBIPC R:000", "Log.txt")

        Dim oAnchorElement As MSHTML.HTMLAnchorElement
        For Each oAnchorElement In doc.getElementsByTagName("a")
            If InStr(Replace(oAnchorElement.innerHTML, """", ""), "title=取引") > 0 Then
                Call oAnchorElement.click()
                Exit For
            End If
        Next
        Call IE_Complete(ObjIE_SBIPC, 0, 0)
        Thread.Sleep(1000)

        Dim oMapElement As MSHTML.HTMLMapElement
        oMapElement = Nothing
        Dim IPOButton As MSHTML.HTMLAreaElement
        For Each oMapElement In doc.getElementsByTagName("map")
            If oMapElement.name = "tab_st" Then Exit For
        Next oMapElement


        For Each IPOButton In oMapElement.getElementsByTagName("area")

            If IPOButton.alt = "新規上場　公募増資・売出" Then

                Call IPOButton.click()
                Call IE_Complete(ObjIE_SBIPC, 0, 0)

                Exit For

            End If

        Next IPOButton

        DebugPrint("JumpOrderComplatea注文種別_SBIPC R: 002", "Log.txt")
        On Error GoTo 0

    End Sub

    ''' <summary>
    ''' aErr is passed ByRef, so the caller sees the failure messages set below as well as the
    ''' return value.
    ''' </summary>
    Public Function GetTachiaigaibunbaiInfo(ByRef aErr As String) As String

        ' Returns one ■■■ block per distribution offering, 銘柄無し when none is listed, and "" with
        ' aErr set on failure.
        GetTachiaigaibunbaiInfo = ""
        ErrCD = 0
        aErr = ""

        DebugPrint("GetTachiaigaibunbaiInfo R:000", "Log.txt")

        On Error Resume Next

        Dim 明細doc As MSHTML.HTMLDocument
        明細doc = ObjIE_SBIPC.Document
        ' A page outside the site's ETGate path is treated as a lost session: the reference is
        ' dropped so the check below forces a new login. The comparison ignores case, and errors
        ' while reading the document are skipped under Resume Next.
        If InStr(明細doc.url, "sbisec.co.jp/ETGate/", vbTextCompare) = 0 Then
            ObjIE_SBIPC = Nothing
        End If
        On Error GoTo 0

        On Error GoTo err
        If ObjIE_SBIPC Is Nothing Or IsDBNull(ObjIE_SBIPC) Then
            Logout()
            If Not Login() Then
                '手動でのログインの可能性があるため終了せず継続する
                If ErrCD = 0 Then
                    Call Excelを手前に設定()
                    Call DebugMsgBox("エラーが発生しました。接続リセットをお試しください", vbCritical Or vbOKOnly Or CType(&H40000, MsgBoxStyle), "")
                    GetTachiaigaibunbaiInfo = ""
                    aErr = "失敗(ログインエラー)"
                    Exit Function
                Else
                    GetTachiaigaibunbaiInfo = ""
                    aErr = "失敗(IE TimeOut)"
                    Exit Function
                End If
            End If
        End If

        Dim subcount As Integer
        subcount = 0

        Dim doc As MSHTML.HTMLDocument
        doc = ObjIE_SBIPC.Document

        DebugPrint("GetTachiaigaibunbaiInfo R:001", "Log.txt")

        Thread.Sleep(1000)

        ' subcount starts at 0 and is passed by reference to anchorButtonClick, together with the
        ' match kind "text" and the anchor text 立会外分売.
        Call anchorButtonClick(doc, "text", "立会外分売", subcount)

        ' Here any nonzero result from IE_CompleteM is treated as a timeout, and the function
        ' returns "" before scraping.
        If IE_CompleteM(ObjIE_SBIPC, "", 10, 10) > 0 Then
            GetTachiaigaibunbaiInfo = ""
            aErr = "失敗(IE TimeOut)"
            Exit Function
        End If

        Thread.Sleep(1000)
        doc = ObjIE_SBIPC.Document

        Dim oTable As MSHTML.HTMLTableSection
        Dim mainTable As MSHTML.HTMLTable
        Dim oTableCell As MSHTML.HTMLTableCell
        ' Each thead marks one offering, and its parent table supplies the values by fixed td
        ' index. The fields are written in the order date (1), prior close (3), price (5), shares
        ' (2), minimum (4), maximum (6), so the output order differs from the cell order.
        For Each oTable In doc.getElementsByTagName("thead")
            mainTable = oTable.parentElement
            GetTachiaigaibunbaiInfo &= "■■■" & vbCrLf
            ' The name is taken from the header text through cutoff, using " WEBサイト" as the
            ' marker.
            GetTachiaigaibunbaiInfo &= "銘柄名," & cutoff(oTable.innerText, "", " WEBサイト", 1, 0, 0) & vbCrLf
            oTableCell = mainTable.getElementsByTagName("td").item(1)
            GetTachiaigaibunbaiInfo &= "分売予定日," & oTableCell.innerText & vbCrLf
            oTableCell = mainTable.getElementsByTagName("td").item(3)
            GetTachiaigaibunbaiInfo &= "分売実施日前営業日終値,""" & oTableCell.innerText & """" & vbCrLf
            oTableCell = mainTable.getElementsByTagName("td").item(5)
            GetTachiaigaibunbaiInfo &= "分売価格（割引率）,""" & oTableCell.innerText & """" & vbCrLf
            oTableCell = mainTable.getElementsByTagName("td").item(2)
            GetTachiaigaibunbaiInfo &= "分売株数,""" & oTableCell.innerText & """" & vbCrLf
            oTableCell = mainTable.getElementsByTagName("td").item(4)
            GetTachiaigaibunbaiInfo &= "最低申込株数,""" & oTableCell.innerText & """" & vbCrLf
            oTableCell = mainTable.getElementsByTagName("td").item(6)
            GetTachiaigaibunbaiInfo &= "申込上限株数,""" & oTableCell.innerText & """" & vbCrLf
        Next oTable
        ' When the page has no thead, nothing was appended, and the function reports 銘柄無し instead
        ' of "".
        If GetTachiaigaibunbaiInfo = "" Then
            GetTachiaigaibunbaiInfo = "銘柄無し"
        End If
        aErr = ""

        Exit Function
' A runtime error returns "" and drops the browser reference, so the next call starts with a fresh
' login.
err:
        GetTachiaigaibunbaiInfo = ""
        Call PutErrorMessage(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name, last_message, Err.Description, aErr)
        On Error GoTo 0
        ObjIE_SBIPC = Nothing
        Exit Function
    End Function
End Class
