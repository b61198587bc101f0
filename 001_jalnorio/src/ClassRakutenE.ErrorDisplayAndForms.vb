' Drives a brokerage order page inside a WebView2 control by running JavaScript on it: it reads
' error text, sets the order's expiry and account type, and builds order-list URLs from the
' session ID. The methods share class fields (view2, txt, errmess, result, session_id). Failure is
' reported by leaving errmess non-empty rather than by throwing.
Option Compare Text
Option Strict Off
Imports System.Security.Cryptography
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class ClassRakutenE
  Inherits ClassBase

#Region "エラーメッセージの取得"
  Public Async Function Check_ErrorDisplay() As Task
    ' The script's result comes back as JSON text, so a missing message is compared as the literal
    ' string "null".
    txt = Await view2.CoreWebView2.ExecuteScriptAsync("var e=document.getElementById('err_msg');e.innerText;")
    If txt <> "null" Then
      result = ResultMode.Err
      ' These remove the two-character JSON escapes \n and \t and the surrounding quotes, not real
      ' line breaks.
      txt = Replace(txt, "\n", "", , , vbTextCompare)
      txt = Replace(txt, "\t", "", , , vbTextCompare)
      txt = Replace(txt, """", "", , , vbTextCompare)
      errmess = txt
      ' Return here so the popup check below cannot clear the message just found.
      Return
    Else
      errmess = ""
    End If
    ' If neither element has text, errmess ends empty and result is left unchanged.
    txt = Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('#msgpop_id > div > div > div > div.msgpop-content > span').innerText;")
    If txt <> "null" Then
      result = ResultMode.Err
      txt = Replace(txt, "\n", "", , , vbTextCompare)
      txt = Replace(txt, "\t", "", , , vbTextCompare)
      txt = Replace(txt, """", "", , , vbTextCompare)
      errmess = txt
    Else
      errmess = ""
    End If
  End Function
#End Region

#Region "期間指定"
  Public Async Function 期間指定(ByVal 注文期限 As String, ByVal 種類 As Integer) As Task

    errmess = ""
    Dim strid As String
    Dim setid As String
    ' 種類 picks the control ids for a normal order or a set order.
    If 種類 = Order_Shurui.注文 Then
      strid = "execCondCd"
      setid = "ordValDate"
    Else
      strid = "setExecCondCd"
      setid = "setOrdValDate"
    End If
    ' An empty value or 本日中 selects option 1, 今週中 selects 2, and a numeric value selects 5 and
    ' then searches the date list.
    If 注文期限 = "" Or 注文期限 = "本日中" Then
      Await view2.ExecuteScriptAsync("document.querySelector('#" & strid & "').value=1;")
      Await view2.ExecuteScriptAsync("document.querySelector('#" & strid & "').onchange();")
    ElseIf 注文期限 = "今週中" Then
      Await view2.ExecuteScriptAsync("document.querySelector('#" & strid & "').value=2;")
      Await view2.ExecuteScriptAsync("document.querySelector('#" & strid & "').onchange();")
    ElseIf IsNumeric(注文期限) Then
      Await view2.ExecuteScriptAsync("document.querySelector('#" & strid & "').value=5;")
      Await view2.ExecuteScriptAsync("document.querySelector('#" & strid & "').onchange();")
      ' Pauses after onchange before the date options are read.
      Await Sleep(10)
      Dim i As Integer
      Dim amax As Integer
      amax = CInt(Await view2.ExecuteScriptAsync("document.querySelectorAll('select[name=" & setid & "]>option').length;"))
      For i = 1 To amax
        txt = Await view2.ExecuteScriptAsync("document.querySelector('select[name=" & setid & "]>option:nth-child(" & i & ")').value;")
        ' Mid starts at character 2 to skip the opening JSON quote, then keeps 8 characters once
        ' hyphens are removed.
        txt = Mid(Replace(txt, "-", "", , , vbTextCompare), 2, 8)
        If 注文期限 = txt Then
          Await view2.ExecuteScriptAsync("document.querySelector('select[name=" & setid & "]>option:nth-child(" & i & ")').selected=true;")
          Exit For
        End If
      Next i
      ' With no match the loop leaves i at amax + 1, which also covers an empty list (amax = 0).
      If i > amax Then
        errmess = "失敗(指定できない注文期限)"
      End If
    Else
      errmess = "失敗(期間指定エラー)"
    End If
  End Function
#End Region


#Region "口座指定"
  Public Async Function 口座指定(ByVal 口座 As String) As Task

    errmess = ""
#Region "口座選択"
    Form.Activate()
    ' An empty account keeps the page's current choice, and any unlisted value only sets errmess.
    Select Case 口座
      Case ""
      Case "特定"
        Await view2.ExecuteScriptAsync("document.querySelector('#special').click();")
      Case "一般"
        Await view2.ExecuteScriptAsync("document.querySelector('#general').click();")
      Case "NISA", "NISA成長枠", "nisa"
        Await view2.ExecuteScriptAsync("document.querySelector('#isaGrowth').click();")
      Case Else
        errmess = "失敗(口座エラー)"
    End Select
#End Region
  End Function
#End Region

#Region "注文確認画面処理実行"
  '注文確認画面処理実行
  Public Async Function order_confirm() As Task
    ErrCd = 0
    ' The session ID is taken from the current URL, or from the body HTML if the URL has none.
    session_id = cutoff(view2.CoreWebView2.Source, "SessionID=", "?", 1, 0, 0)
    If session_id = "" Then
      html = ConvHTML(Await view2.CoreWebView2.ExecuteScriptAsync("document.querySelector('body').innerHTML;"))
      session_id = cutoff(html, "SessionID=", "?eventtype", 1, 0, 0)
    End If
    ' Both list URLs reuse the same session ID, one for spot orders and one for margin orders.
    m_Genbutsu_Url = "https://member.rakuten-sec.co.jp/app/ord_jp_stk_req_lst.do;BV_SessionID=" & session_id & "?eventType=init&gmn=J&smn=05&lmn=01&fmn=01"
    m_Shinyou_Url = "https://member.rakuten-sec.co.jp/app/ord_jp_mgn_req_lst.do;BV_SessionID=" & session_id & "?eventType=init&gmn=J&smn=05&lmn=01&fmn=03"

  End Function
#End Region

  Private Delegate Function D_EnumChildWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As IntPtr
End Class
