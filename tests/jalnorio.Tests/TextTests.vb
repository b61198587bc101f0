' 文字列の切り出しと表の読み取り (ModuleUnion.TextAndMatching.vb, ModuleUnion.TablesAndDownloads.vb)
Public Class TextTests

    <Fact>
    Public Sub Cutoff_and_trims()
        Dim q1 As Integer, q2 As Integer
        ' q1 and q2 are ByRef outputs. Here they come back as 4 and 5.
        Assert.Equal("bc", cutoff("a[bc]d", "[", "]", 1, q1, q2))
        Assert.Equal(4, q1)
        Assert.Equal(5, q2)
        ' 大文字小文字を区別せずに探し、元の文字を返す
        Assert.Equal("Mid", cutoff("<B>Mid</b>", "<b>", "</B>"))
        ' An empty end mark returns everything after the start mark.
        Assert.Equal("cd", cutoff("abcd", "b", ""))
        ' When the end mark is missing, the result is empty and both positions are reset to 0.
        Assert.Equal("", cutoff("a[bc", "[", "]", 1, q1, q2))
        Assert.Equal(0, q1)
        Assert.Equal(0, q2)
        ' An empty match between adjacent marks still sets q2 above 0. This tells it apart from
        ' the not-found case.
        Assert.Equal("", cutoff("[]", "[", "]", 1, q1, q2))
        Assert.True(q2 > 0)

        ' trimx drops spaces, tabs, quotes and line breaks and lowercases the rest; a second
        ' argument of 1 keeps the case. Trimz also drops ? and the spaces inside quotes.
        Assert.Equal("ab", trimx(" A" & vbTab & """B""" & vbCrLf))
        Assert.Equal("AB", trimx(" A B", 1))
        Assert.Equal("ab", Trimz("a?b"))
        Assert.Equal("12", Trimz("""1 2"""))
    End Sub

    <Fact>
    Public Sub Table_cells_with_spans_and_links()
        Dim text(5, 5) As String
        Dim href(5, 5) As String
        Dim imax As Integer
        GetTableCells("<table><tbody>" &
                      "<tr><th rowspan=2>A</th><td>B&amp;b</td></tr>" &
                      "<tr><td>C</td></tr>" &
                      "<tr><td colspan=""2""><a href='/x?id=1'>D<br>E</a></td><td>F</td></tr>" &
                      "</tbody></table>", text, href, imax)
        ' imax counts the three tr rows. The rowspan fills the cell below with ↓↓↓, and the
        ' colspan fills the next cell with →→→, which pushes F to column 3. &amp; decodes to &, br
        ' becomes vbLf, and the link target goes to href.
        Assert.Equal(3, imax)
        Assert.Equal("A", text(1, 1))
        Assert.Equal("B&b", text(1, 2))
        Assert.Equal("↓↓↓", text(2, 1))
        Assert.Equal("C", text(2, 2))
        Assert.Equal("D" & vbLf & "E", text(3, 1))
        Assert.Equal("/x?id=1", href(3, 1))
        Assert.Equal("→→→", text(3, 2))
        Assert.Equal("F", text(3, 3))
        Assert.Equal("", text(4, 1))
    End Sub

    ' 行: 1 売り (5列目あり) 100株、2 同じ銘柄の買い 300株
    Private Shared Function Meisai(sellQty As String) As String(,)
        ' Rows 1 and 2 share code 1234 in column 3, and rows 3 to 10 have an empty column 3.
        Dim m(10, 17) As String
        For Each r In {1, 2}
            m(r, 1) = "2024" : m(r, 2) = "A" : m(r, 3) = "1234" : m(r, 4) = "20240101"
            m(r, 7) = "現物" : m(r, 8) = "買" : m(r, 10) = "x" : m(r, 12) = ""
        Next
        m(1, 5) = "20240105" : m(1, 9) = sellQty
        m(2, 5) = "" : m(2, 9) = "300"
        For r = 3 To 10
            m(r, 3) = ""
        Next
        Return m
    End Function

    <Fact>
    Public Sub PreMatching_leaves_open_position_first()
        Dim m = Meisai("100")
        Dim err As String = Nothing
        Assert.True(PreMatching(m, err))
        Assert.Equal("", err)
        ' 残り200株が保有中、その後に元の行
        Assert.Equal("1234", m(1, 3))
        ' Selling 100 of the 300 bought leaves 200 open. That row comes first, with 99999999 in
        ' column 5. The original sell and buy rows follow, each shifted down one.
        Assert.Equal("99999999", m(1, 5))
        Assert.Equal("200", m(1, 9))
        Assert.Equal("20240105", m(2, 5))
        Assert.Equal("100", m(2, 9))
        Assert.Equal("", m(3, 5))
        Assert.Equal("300", m(3, 9))

        ' 数値に見えて整数にならない株数はエラーで返る
        m = Meisai("1.5")
        ' 1.5 looks numeric but is not a whole number, so PreMatching returns false with a
        ' non-empty err.
        Assert.False(PreMatching(m, err))
        Assert.NotEqual("", err)
    End Sub

    ' 数百万円の信用の損益を数千株で按分しても桁あふれしない
    <Fact>
    Public Sub TradeMatching_spreads_a_large_margin_amount()
        Dim m(3, 17) As String
        m(1, 1) = "2024" : m(1, 3) = "1234" : m(1, 4) = "20240101" : m(1, 5) = "20240105"
        m(1, 7) = "信用" : m(1, 9) = "3000" : m(1, 16) = "3000" : m(1, 17) = "5000000"
        m(2, 3) = ""
        Dim outTbl(3, 11) As String
        Dim err As String = Nothing
        ' With 3000 shares and 5000000 as the amount, outTbl column 6 gets the full amount back
        ' and err stays empty.
        TradeMatching(m, outTbl, 0, 0, err)
        Assert.Equal("", err)
        Assert.Equal("5000000", outTbl(1, 6))
    End Sub

    ' 日付のない行は最後に並び、5列目の小数の単価でも並べ替えが止まらない
    <Fact>
    Public Sub Meisaisort_puts_rows_without_a_date_last()
        Dim m(3, 17) As String
        m(1, 3) = "1111" : m(1, 4) = "" : m(1, 5) = ""
        m(2, 3) = "2222" : m(2, 4) = "20240101" : m(2, 5) = ""
        m(3, 3) = "3333" : m(3, 4) = "20240101" : m(3, 5) = "1234.5"
        ' Sorting the three rows puts the dated row with an empty column 5 first, then the row
        ' with 1234.5, and the undated row last.
        meisaisort(m, 3)
        Assert.Equal({"2222", "3333", "1111"}, {m(1, 3), m(2, 3), m(3, 3)})
    End Sub

End Class
