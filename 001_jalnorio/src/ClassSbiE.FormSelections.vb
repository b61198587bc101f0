' Drives a brokerage web page inside a WebView2 control by injecting JavaScript and reading back
' the JSON-encoded results. The helpers pick a term date, an account-type radio, a payment-limit
' radio, and the margin position matching a stock, market and trade type. KikanSitei and
' KouzaSitei report through ErrCd (0 success, 1 failure), and the others return a Boolean. Option
' Compare Text makes the =, InStr and Select Case string tests here case-insensitive.
Option Compare Text

Imports System.Threading
Imports System.Web
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json

Partial Public Class ClassSbiE
    Inherits ClassBase


    Private Delegate Function D_EnumChildWindowsProc(hWnd As IntPtr, lParam As IntPtr) As IntPtr


    ''' <summary>
    ''' An empty kigen clicks the first element named nm1. Otherwise kigen is expected as eight
    ''' digits: characters 3–4, 5–6 and 7–8 are joined with slashes, so 12345678 becomes 34/56/78.
    ''' </summary>
    Public Async Function KikanSitei(nm1 As String, nm2 As String, kigen As String) As Task
        ErrCd = 0
        If kigen = "" Then
            Await view2.ExecuteScriptAsync("e=document.getElementsByName('" & nm1 & "')[0];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
            Exit Function
        End If

        kigen = Mid(kigen, 3, 2) & "/" & Mid(kigen, 5, 2) & "/" & Mid(kigen, 7, 2)

        ' The returned HTML is JSON-quoted, but InStr only needs the yy/mm/dd text to appear
        ' anywhere in it, for example as an option value.
        Me.html = Await view2.ExecuteScriptAsync("document.getElementsByName('" & nm2 & "')[0].outerHTML;")

        If InStr(Me.html, kigen) > 0 Then

            ' The third element named nm1 is clicked before the option is chosen. Setting selected
            ' from script does not fire a change event.
            Await view2.ExecuteScriptAsync("e=document.getElementsByName('" & nm1 & "')[2];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")

            Await view2.ExecuteScriptAsync("document.querySelector('select[name=""" & nm2 & """]>option[value=""" & kigen & """]').selected=true;")
        Else
            ' The date is not among the options, so nothing on the page is touched.
            ErrCd = 1
        End If
    End Function

    Public Async Function KouzaSitei(kz As String) As Task
        Dim i As Integer

        Dim kekka As Integer = 0
        ' N is the last index. Inputs are looked up again by index on each pass, so the page must
        ' keep its inputs unchanged while the loop runs.
        Dim N As Integer = CInt(Await view2.ExecuteScriptAsync("document.getElementsByTagName('input').length;")) - 1
        For i = 0 To N
            Me.txt = Await view2.ExecuteScriptAsync("document.getElementsByTagName('input')[" & i & "].parentElement.innerText;")

            ' An empty kz accepts either account. A 特定 match clicks and stops, while a 一般 match
            ' keeps scanning. With inputs [一般, 特定], both are clicked and 特定 ends up chosen.
            If (kz = "" Or kz = "特定") AndAlso InStr(Me.txt, "特定預り") > 0 Then
                Await view2.ExecuteScriptAsync("e=document.getElementsByTagName('input')[" & i & "];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                kekka = 1
                Exit For
            ElseIf (kz = "" Or kz = "一般") AndAlso InStr(Me.txt, "一般預り") > 0 Then
                Await view2.ExecuteScriptAsync("e=document.getElementsByTagName('input')[" & i & "];var evt = document.createEvent('MouseEvents');evt.initEvent('click', false, true);e.dispatchEvent(evt);")
                kekka = 1
            End If
        Next
        ' An empty kz counts as success even when nothing matched. A named kz must have clicked an
        ' input.
        If kekka = 1 Or (kekka = 0 And kz = "") Then
            ErrCd = 0
        Else
            ErrCd = 1
        End If
    End Function

    ''' <summary>
    ''' The display terms 1日 and 無期限 are mapped to 日計り and 一般. An unknown term returns False without
    ''' touching the page.
    ''' </summary>
    Public Async Function SelectPaymentLimitAsync(name As String, Tkubun As String, num As Integer) As Task(Of Boolean)
        Dim kubun As String

        If Tkubun = "1日" Then Tkubun = "日計り"
        If Tkubun = "無期限" Then Tkubun = "一般"
        DebugPrint("SelectPaymentLimitAsync name=" & name, "Log.txt")
        DebugPrint("SelectPaymentLimitAsync Tkubun=" & Tkubun, "Log.txt")
        DebugPrint("SelectPaymentLimitAsync num=" & num, "Log.txt")
        ' --- Optionごとの処理 ---
        Select Case Tkubun
            Case "制度"
                kubun = "6" ' 制度信用

            Case "一般"
                ' A positive num picks 9, and zero or a negative num picks C.
                kubun = If(0 < num, "9", "C") ' 保証金現金等(含新出口) / 保証金現金皆減

            Case "日計り"
                kubun = "D" ' 日計り信用
            Case Else
                Return False
        End Select

        ' --- 該当するラジオボタンをクリック ---
        Await view2.ExecuteScriptAsync(
            $"document.querySelector('input[name=""{name}""][value=""{kubun}""]').click();"
        )

        ' The UI pumps messages, then sleeps m_option_sleep milliseconds on this thread, so the
        ' click can apply before the single check.
        Application.DoEvents()
        Thread.Sleep(ClassBase.m_option_sleep)

        ' --- 即時チェック（1回だけ） ---
        Dim value = Await view2.ExecuteScriptAsync(
            $"document.querySelector('input[name=""{name}""]:checked')?.value"
        )

        ' 選択できていればTrueを返す
        Return value.Trim(""""c) = kubun
    End Function

    ''' <summary>
    ''' CheckItem can settle the position from the link alone. CheckItemCodeKubun is a gate before
    ''' reading the row. aIndex must be the link's position among all anchors on the page, so that
    ''' closest() finds that link's row.
    ''' </summary>
    Public Async Function CheckItemByRowAsync(aIndex As Integer, href As String, acode As String, aMarket As String, a取引区分 As String) As Task(Of Boolean)
        If CheckItem(href, acode, aMarket, a取引区分) Then
            Return True
        ElseIf Not CheckItemCodeKubun(href, acode, a取引区分) Then
            Return False
        End If

        Dim js = "(() => { " &
            "const a = document.getElementsByTagName('a')[" & aIndex & "]; " &
            "const row = a ? a.closest('li.seeds-table-row, tr, .seeds-table-row') : null; " &
            "return row ? Array.from(row.querySelectorAll('.width-market')).map(e => e.innerText.replace(/\s+/g, ' ').trim()).join('|') : ''; " &
            "})()"

        Dim t As String = Await view2.ExecuteScriptAsync(js)
        ' The script result is a JSON string literal, so its quotes and any escaped newline or tab
        ' sequences are removed before matching.
        t = Replace(t, """", "")
        t = Replace(t, "\n", " ")
        t = Replace(t, "\t", " ")

        Return CheckItemMarketText(t, aMarket, a取引区分)
    End Function

    '-----------------------------------------------------------------------------
    ' 信用返済：返済リンク (href) と行の市場欄から建玉を選ぶ
    '-----------------------------------------------------------------------------

    ''' <summary>
    ''' The payment_limit values of a trade type on SBI's margin pages: 6 制度, 9 and C 一般(無期限),
    ''' D 日計り(1日).
    ''' </summary>
    Private Shared Function PaymentLimits(a取引区分 As String) As String()
        Select Case a取引区分
            Case "制度" : Return {"6"}
            Case "無期限" : Return {"9", "C"}
            Case "1日" : Return {"D"}
        End Select
        ' An unknown trade type gives no values, so any payment_limit on the link fails the check.
        Return {}
    End Function

    ''' <summary>
    ''' The query of a repayment link as name/value pairs; the JSON quotes ExecuteScriptAsync puts
    ''' around it are dropped.
    ''' </summary>
    Private Shared Function HrefQuery(href As String) As Specialized.NameValueCollection
        Dim h As String = Replace(href, """", "")
        ' A link without ? yields an empty collection, so no code can be found.
        Return System.Web.HttpUtility.ParseQueryString(If(InStr(h, "?") > 0, Mid(h, InStr(h, "?") + 1), ""))
    End Function

    ''' <summary>
    ''' True when the link names the stock (any query value equal to the code) and, where it
    ''' carries a payment_limit, one of the trade type's values.
    ''' </summary>
    Private Shared Function CheckItemCodeKubun(href As String, acode As String, a取引区分 As String) As Boolean
        Dim q = HrefQuery(href)
        ' The key name does not matter: any query value equal to the trimmed code counts.
        Dim codeFound As Boolean = q.AllKeys.Any(Function(k) q(k) = Trim(acode))
        Dim limit As String = q("payment_limit")
        ' A link without payment_limit passes on the code alone.
        Return codeFound AndAlso (limit Is Nothing OrElse PaymentLimits(a取引区分).Contains(limit))
    End Function

    ''' <summary>
    ''' True when the link alone settles the position: code, payment_limit and market (TKY, NGY,
    ''' FKO, SPR; any market when none is asked). Otherwise the row's market text decides.
    ''' </summary>
    Private Shared Function CheckItem(href As String, acode As String, aMarket As String, a取引区分 As String) As Boolean
        Dim q = HrefQuery(href)
        ' Without payment_limit the link cannot decide, and the caller falls back to the row text.
        If q("payment_limit") Is Nothing OrElse Not CheckItemCodeKubun(href, acode, a取引区分) Then Return False
        If aMarket = "" Then Return True
        Dim code As String = ""
        Select Case aMarket
            Case "東証" : code = "TKY"
            Case "名証" : code = "NGY"
            Case "福証" : code = "FKO"
            Case "札証" : code = "SPR"
        End Select
        ' An unlisted market name gives False, and the caller then checks the row's market text.
        Return code <> "" AndAlso q.AllKeys.Any(Function(k) q(k) = code)
    End Function

    ''' <summary>
    ''' The row's market cells (joined by |, e.g. 東証 6ヶ月) name the asked market (any when none
    ''' is asked) and the trade type's term: 6ヶ月 for 制度, 無期限, 1日.
    ''' </summary>
    Private Shared Function CheckItemMarketText(t As String, aMarket As String, a取引区分 As String) As Boolean
        If aMarket <> "" AndAlso InStr(t, aMarket) = 0 Then Return False
        ' 制度 is searched as 6ヶ月, and other types are searched literally. For example, 東証|6ヶ月 with
        ' 東証 and 制度 gives True.
        Return InStr(t, If(a取引区分 = "制度", "6ヶ月", a取引区分)) > 0
    End Function
End Class
