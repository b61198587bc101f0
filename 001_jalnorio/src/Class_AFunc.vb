Option Compare Text

''' <summary>
''' One side (売 or 買) of SBI's domestic order-entry page, as ClassSbiE.OrderEntryT fills it: the
''' values an order puts into the page's fields, kept under the worker's names (code, num, num4 for
''' the account, sor). SetvalueT keeps a value and, once OpenT has opened the side, writes it into
''' the page at once.
''' </summary>
Public Class Class_AFunc
    Implements IDisposable

    ''' <summary>
    ''' 1 sell, 2 buy, as the worker's onetwo.
    ''' </summary>
    Public ReadOnly Side As Integer
    Public ReadOnly Values As New Dictionary(Of String, Object)
    Public IsOpen As Boolean

    Public Sub New(side As Integer)
        Me.Side = side
    End Sub

    Public Shared Async Function SetvalueT(a As Class_AFunc, name As String, value As Object) As Task
        a.Values(name) = value
        If a.IsOpen Then
            Await a.WriteT(name)
        End If
    End Function

    ''' <summary>
    ''' Writes one kept value into its field of the page. An empty account leaves the page's choice.
    ''' </summary>
    Friend Async Function WriteT(name As String) As Task
        Dim value As String = System.Web.HttpUtility.JavaScriptStringEncode(CStr(Values(name)))
        Select Case name
            Case "code"
                Await view2.ExecuteScriptAsync("document.getElementsByName('stock_sec_code')[0].value='" & value & "';")
            Case "num"
                Await view2.ExecuteScriptAsync("document.getElementById('input_quantity').value='" & value & "';")
            Case "num4"
                If value <> "" Then
                    ' 一般 / 特定 pick the radio whose label reads 一般預り / 特定預り.
                    Await view2.ExecuteScriptAsync("Array.from(document.querySelectorAll('label')).find(l => l.innerText.includes('" & value & "預り'))?.click();")
                End If
            Case "sor"
                Await view2.ExecuteScriptAsync("e=document.querySelector('input#sor_check'); if (e) e.checked = " & LCase(CStr(CBool(Values(name)))) & ";")
        End Select
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Values.Clear()
        IsOpen = False
    End Sub
End Class
