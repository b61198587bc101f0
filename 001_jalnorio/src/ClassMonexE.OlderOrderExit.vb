' Option Compare Text makes the string comparisons here ignore case, so a code starting with "j"
' fails the "J" prefix test just as "J" does. The two private readers run script in the embedded
' browser view2 and return a short text summary of order-form fields. OrderExitT reads a shared
' registry value, checks the market kind and limit price, and narrows the SOR flag from settings
' and the code prefix. It then logs, pauses, samples the form many times through both readers, and
' pauses again, with ErrSyori carrying any failure message.
Option Compare Text

Partial Public Class ClassMonexE
    Inherits ClassBase
    Implements IClassMonexE


    ''' <summary>
    ''' Collects each input or select whose name (or else id) matches the pattern, skipping
    ''' unchecked radios and checkboxes, as "name=value#id=..#type=..#disabled=..", joined by "|".
    ''' </summary>
    Private Async Function GetMonexOrderFormValueStateAsync() As Task(Of String)


        Dim res As String

        ' 注文画面の input/select の値を取得する
        res = Await view2.ExecuteScriptAsync("(function(){var r=[];var es=document.querySelectorAll('input,select');" & _
            "for(var i=0;i<es.length;i++){var e=es[i];var n=e.name||e.id||'';if(!n)continue;" & _
            "if(e.type==='radio'||e.type==='checkbox'){if(!e.checked)continue;}" & _
            "if(!/(Kbn|kbn|KBN|sijo|sor|trade|Trade|tori|Tori|trg|Trg|spAcc|nariSasi)/.test(n))continue;" & _
            "r.push(n+'='+(e.value||'')+'#id='+(e.id||'')+'#type='+(e.type||e.tagName)+'#disabled='+e.disabled);}" & _
            "return r.join('|');})()")

        ' ExecuteScriptAsync returns the script result JSON-encoded, so the text arrives wrapped
        ' in quotes; it is passed through ConvHTML and every double quote is removed.
        res = Replace(ConvHTML(res), """", "")

        ' Long summaries are cut, so a 2500-character result keeps only its first 2000 characters.
        If Len(res) > 2000 Then res = Left(res, 2000)

        Return res

    End Function

    ''' <summary>
    ''' Reports the value of select#sijo, the checked and disabled state of input#sorcheck1
    ''' ("missing" when either is absent), and every checked radio as id=value.
    ''' </summary>
    Private Async Function GetMonexOrderInputStateAsync() As Task(Of String)

        Dim res As String

        res = Await view2.ExecuteScriptAsync("(function(){var s=document.querySelector('select#sijo');var sor=document.querySelector('input#sorcheck1');var checked=[];for(const e of document.querySelectorAll('input[type=radio]:checked'))checked.push((e.id||e.name||'?') + '=' + (e.value||''));return 'sijo=' + (s?s.value:'missing') + ',sor=' + (sor?('checked:' + sor.checked + '/disabled:' + sor.disabled):'missing') + ',radio=' + checked.join('|');})()")


        res = Replace(ConvHTML(res), """", "")
        ' Capped at 500 characters, the same way as the other reader.
        If Len(res) > 500 Then res = Left(res, 500)

        Return res

    End Function

    ''' <summary>
    ''' Returns after its validation with ErrSyori set on failure, or after the form sampling and
    ''' delays with ErrSyori left empty.
    ''' </summary>
    Public Async Function OrderExitT(aCode As String, aMarket As String, aNum As Integer _
                                         , a執行 As String _
                                         , aValue As Double _
                                         , a取引区分 As String _
                                         , a口座種類 As String _
                                         , a発動後指値 As Double _
                                         , aトリガー対象 As String _
                                         , aトリガー指標 As String _
                                         , aトリガー As Double _
                                         , aUターンNum As String _
                                         , aUターン執行 As String _
                                         , aUターン指値 As Double _
                                         , aUターントリガー執行 As String _
                                         , aUターントリガー As Double _
                                         , aUターン発動後執行 As String _
                                         , aUターン発動後指値 As Double _
                                         , a注文期限 As String _
                                         , aSOR As Boolean) As Task
        Dim Successed As Boolean
        Dim mStr As String
        Dim mCount As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim mCaptionSor As String
        Dim ms() As String
        Dim mkView As String
        Dim mNum As Integer
        Dim mDiv As Dictionary(Of String, Integer)
        Dim mKeepT As Integer
        Dim mStop As Integer
        Dim mSec As Integer
        Dim mOK As Boolean
        Dim mOrderCrs As Boolean
        Dim n As Integer


        ' ユーザー共通 動作定数初期化    
        n = 0
        ' The shared registry entry is read only when both the registry and the key exist; a
        ' missing entry or a zero after ConvInt falls back to mcUTurnMax.
        If Not (ClassCookie.ユーザー共通登録 Is Nothing) Then
            If Not (ClassCookie.ユーザー共通登録("Uターン注文数") Is Nothing) Then
                n = ClassCookie.ユーザー共通登録("Uターン注文数")
                n = ConvInt(n)
            End If
        End If
        If n = 0 Then n = mcUTurnMax


        ' Cleared first, so an empty ErrSyori after the call means no check stopped the run.
        ErrSyori = ""

        ' 実行種別チェック
        If aMarket <> "1" And aMarket <> "2" And aMarket <> "3" And aMarket <> "4" And aMarket <> "5" Then
            ' Only the single digits 1 to 5 pass; "6" or an empty string stops here with the value
            ' echoed in brackets.
            ErrSyori = "実行種別 値不正(digit=1|2|3|4|5):[" & aMarket & "]"
            Exit Function
        End If


        ' パラメータチェック
        If IsNumeric(aValue) = False Then
            ErrSyori = "指値が不正です value=[" & aValue & "]"
            Exit Function
        End If

        ' SOR確認 / SOR非対応市場は強制的に非SOR
        mOrderCrs = SetOrderCrs()
        ' Codes beginning with J or K clear the SetOrderCrs result.
        mOrderCrs = mOrderCrs And (Left(aCode, 1) <> "J" And Left(aCode, 1) <> "K") 'CrsSOR非対応市場銘柄
        ' aSOR stays True only if requested, the code does not start with "4", mOrderCrs holds and
        ' the foreign flag is off; for example, True with code "4123" becomes False.
        aSOR = aSOR And Left(aCode, 1) <> "4" 'CrsSOR非対応市場銘柄
        aSOR = aSOR And mOrderCrs
        aSOR = aSOR And 銘柄情報_外国銘柄 = False 'CrsSOR非対応市場銘柄

        ' SOR禁止案件あり 20230512
        If SetOrderSOR判定表示日 <= NowDate Then
            If (aSOR = True And 銘柄情報_外国銘柄 = True) Then
                ErrSyori = "一部発注OFF銘柄対象外(" & NowDate & " over)"
                Exit Function
            End If
        End If


        ' Marks entry to the order path in the test log, with the code appended.
        ModuleUnion.TestLog("CrawlerTheInvestor.vb ORDER_EXITT() START OK" & aCode)

        ' Waits two seconds, then lets queued UI messages run before the page is read.
        Await Task.Delay(2000)
        Application.DoEvents()


        ' Each call awaits its script before the next starts, and mStr keeps only the latest
        ' summary.
        mStr = Await GetMonexOrderFormValueStateAsync()


        mStr = Await GetMonexOrderInputStateAsync()


        mStr = Await GetMonexOrderInputStateAsync()


        mStr = Await GetMonexOrderInputStateAsync()


        mStr = Await GetMonexOrderFormValueStateAsync()
        mStr = Await GetMonexOrderFormValueStateAsync()
        mStr = Await GetMonexOrderInputStateAsync()

        mStr = Await GetMonexOrderInputStateAsync()

        mStr = Await GetMonexOrderFormValueStateAsync()

        mStr = Await GetMonexOrderInputStateAsync()

        mStr = Await GetMonexOrderFormValueStateAsync()

        mStr = Await GetMonexOrderInputStateAsync()


        mStr = Await GetMonexOrderInputStateAsync()


        mStr = Await GetMonexOrderInputStateAsync()


        mStr = Await GetMonexOrderInputStateAsync()


        mStr = Await GetMonexOrderInputStateAsync()


        mStr = Await GetMonexOrderFormValueStateAsync()


        mStr = Await GetMonexOrderFormValueStateAsync()


        mStr = Await GetMonexOrderFormValueStateAsync()

        ' Delays completion of the returned task by a further two seconds.
        Await Task.Delay(2000)

    End Function

End Class
