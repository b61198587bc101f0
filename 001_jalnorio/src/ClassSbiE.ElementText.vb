' Reads values from the page shown in the WebView2 control `view2` by building small JavaScript
' functions and running them with ExecuteScriptAsync. One helper looks inside a row of a
' list-style table and matches a CSS selector there. The other two helpers always use the second
' `table.md-l-table-01` and index it by row and column. Every script result arrives JSON-encoded
' and is unwrapped before it is returned, so `view2` must be initialized before any call.
Option Compare Text

Imports System.Text
Imports System.Text.Encoding
Imports System.Web
Imports System.Threading.Tasks
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports Microsoft.Web.WebView2

Partial Public Class ClassSbiE
    Inherits ClassBase

    Implements IClassSbiE

    '========================================
    Private Async Function GetElementTextAsync(itemIndex As Integer, selector As String) As Task(Of String)

        ' `itemIndex` is zero-based. The script returns '' both when the row or element is missing
        ' and when the text is blank. For example, with 2 rows and `itemIndex` 2, `listItems[2]`
        ' is undefined, so `element` is null and the result is ''.
        Dim script As String = $"(function() {{ let listItems = document.querySelectorAll('ul.seeds-table[role=""table""] > li.seeds-table-row[role=""row""]'); console.log('listItems.length:', listItems.length); console.log('itemIndex:', {itemIndex}); let element = listItems[{itemIndex}] ? listItems[{itemIndex}].querySelector('{selector}') : null; console.log('element:', element); return (listItems.length > {itemIndex} && element ? element.innerText.trim() : ''); }})()"

        Dim result As String
        Try
            ' ExecuteScriptAsync returns the script value as JSON, so the text abc arrives as
            ' "abc", including the quotes.
            Dim resultString As String = Await view2.ExecuteScriptAsync(script)
            If Not String.IsNullOrEmpty(resultString) AndAlso resultString <> "null" Then
                ' Only the surrounding quotes are removed here. JSON escapes inside the text, such
                ' as \n, stay as literal backslash sequences, which differs from the deserializing
                ' helpers below.
                result = resultString.Trim(""""c)
            Else
                result = String.Empty
            End If
        Catch ex As Exception

            ' A thrown script error also yields an empty string, so it looks the same to callers
            ' as a missing element.
            Return String.Empty
        End Try
        Return result

    End Function
    '========================================

    Private Async Function GetElementInnerHTMLAsync(rowIndex As Integer, columnIndex As Integer) As Task(Of String)
        ' `rowIndex` counts tbody rows from 0, while `columnIndex` feeds nth-child and counts from
        ' 1. So (0, 1) reads the first cell of the first body row. Failures return Japanese
        ' message strings instead of throwing, and callers receive them as ordinary content.
        Dim script As String = $"
            (function() {{
              try {{
                // すべてのテーブルを取得
                var tables = document.querySelectorAll('table.md-l-table-01');

                // テーブルが存在するか確認
                if (!tables || tables.length === 0) {{
                  return 'テーブルが見つかりません';
                }}

                // 2番目のテーブルを選択 (インデックスは1)
                var table = tables[1];

                // 2番目のテーブルが存在するか確認
                if (!table) {{
                  return '2番目のテーブルが見つかりません';
                }}

                // 以降の処理は、テーブルが選択されたことを前提とする
                var tbody = table.querySelector('tbody');
                if (!tbody) return 'tbody要素が見つかりません';

                var rows = tbody.querySelectorAll('tr'); // tbody内のすべてのtr要素
                if (!rows || rows.length === 0) return '行が見つかりません';

                var row = rows[{rowIndex}];
                if (!row) return '指定された行が見つかりません';

                var selector = 'td:nth-child({columnIndex})';
                var element = row.querySelector(selector);
                if (!element) return '要素が見つかりません';

                return element.innerHTML;

              }} catch (e) {{
                return '取得エラー';
              }}
            }})();
        "
        Dim resultString As String = Await view2.ExecuteScriptAsync(script)

        ' This turns the JSON string literal back into plain text with its escapes resolved.
        Dim unicodeString As String = JsonConvert.DeserializeObject(Of String)(resultString)
        Dim shiftJIS As Encoding = Encoding.GetEncoding("Shift_JIS")
        ' The encode/decode round trip through Shift_JIS replaces any character that has no
        ' Shift_JIS mapping with the encoding's fallback character.
        Dim bytes As Byte() = shiftJIS.GetBytes(unicodeString)
        Return shiftJIS.GetString(bytes)

    End Function
    '========================================
    Private Async Function GetElementInnerTextAsync(rowIndex As Integer, columnIndex As Integer) As Task(Of String)
        ' This is identical to the HTML variant except that it returns innerText, so markup is
        ' dropped and rendered line breaks become newline characters.
        Dim script As String = $"
            (function() {{
              try {{
                // すべてのテーブルを取得
                var tables = document.querySelectorAll('table.md-l-table-01');

                // テーブルが存在するか確認
                if (!tables || tables.length === 0) {{
                  return 'テーブルが見つかりません';
                }}

                // 2番目のテーブルを選択 (インデックスは1)
                var table = tables[1];

                // 2番目のテーブルが存在するか確認
                if (!table) {{
                  return '2番目のテーブルが見つかりません';
                }}

                // 以降の処理は、テーブルが選択されたことを前提とする
                var tbody = table.querySelector('tbody');
                if (!tbody) return 'tbody要素が見つかりません';

                var rows = tbody.querySelectorAll('tr'); // tbody内のすべてのtr要素
                if (!rows || rows.length === 0) return '行が見つかりません';

                var row = rows[{rowIndex}];
                if (!row) return '指定された行が見つかりません';

                var selector = 'td:nth-child({columnIndex})';
                var element = row.querySelector(selector);
                if (!element) return '要素が見つかりません';

                return element.innerText;

              }} catch (e) {{
                return '取得エラー';
              }}
            }})();
        "
        Dim resultString As String = Await view2.ExecuteScriptAsync(script)

        ' This unescapes the JSON literal exactly as in the HTML variant.
        Dim unicodeString As String = JsonConvert.DeserializeObject(Of String)(resultString)
        Dim shiftJIS As Encoding = Encoding.GetEncoding("Shift_JIS")
        ' The same Shift_JIS round trip applies, so unmappable characters are replaced.
        Dim bytes As Byte() = shiftJIS.GetBytes(unicodeString)
        Return shiftJIS.GetString(bytes)

    End Function

End Class
