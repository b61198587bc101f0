' 診断メッセージ、注文トレースの記録と二重実行の防止 (ClassBase.vb, ModuleUnion.vb)
Public Class ClassBaseTests

    <Fact>
    Public Sub Trace_text_is_redacted_flattened_and_cut()
        ' In this input the value after each key stops at the comma, the quoted value after the
        ' colon is taken whole along with the space before it, and the CR LF pair becomes two
        ' spaces, so the trace stays on one line.
        Assert.Equal("user password=<redacted>,x  token:<redacted>",
                     ClassBase.SanitizeOrderTraceText("user password=abc123,x" & vbCrLf & "token: 'zz'"))
        ' A quoted value that holds a space is replaced whole and the closing parenthesis is kept.
        ' The spaces around "=" in "Account_Id = 99" are dropped. Upper-case keys are caught as
        ' well as the lower-case ones on the line above.
        Assert.Equal("PIN=<redacted>) Account_Id=<redacted>;", ClassBase.SanitizeOrderTraceText("PIN=""1 2"") Account_Id = 99;"))
        ' 2051 is 2048 kept characters plus the three-dot marker seen on the next line.
        Assert.Equal(2051, ClassBase.SanitizeOrderTraceText(New String("a"c, 3000)).Length)
        ' A limit of 0 still keeps one character before the marker.
        Assert.Equal("a...", ClassBase.SanitizeOrderTraceText("abc", 0))
        ' Nothing comes back as an empty string and does not throw.
        Assert.Equal("", ClassBase.SanitizeOrderTraceText(Nothing))
    End Sub

    <Fact>
    Public Sub Trace_log_line()
        Dim path = ClassBase.GetOrderTracePath()
        ' mono の MONO_IOMAP はファイルを開くときだけ \ を / と読むので、その形のフォルダも用意する
        ' (Linux では実行フォルダの下にできる)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path).Replace("\"c, "/"c))
        ClassBase.WriteOrderExceptionLog("C", "M", "P", New Runtime.InteropServices.COMException("boom pin=1234 ""q""", -2147467259))
        ' The log is appended to, so only the last line belongs to this call.
        Dim line = IO.File.ReadAllLines(path).Last()
        Assert.StartsWith("ts=", line)
        ' The double quotes inside the message become single quotes so that the quoted field stays
        ' closed. The signed HRESULT -2147467259 is written as its unsigned hex form 0x80004005.
        Assert.Contains(" level=ERROR event=order.exception message=""boom pin=<redacted> 'q'"" class=""C"" method=""M"" phase=""P"" type=""System.Runtime.InteropServices.COMException"" hresult=0x80004005 details=""", line)
    End Sub

    <Fact>
    Public Sub DebugPrint_buffer()
        Dim b As New ClassBase
        b.ClrDebugPrint()
        b.DebugPrint("first")
        b.DebugPrint("second", "Log.txt")
        ' 診断が無効なら最後の1行だけを持つ
        Dim expected = If(ClassBase.DiagnosticEnabled, "first" & vbCrLf, "") & "second" & vbCrLf
        Assert.Equal(expected, b.Getmessage())
        ' last_message has no line end, unlike the buffer.
        Assert.Equal("second", b.last_message())
        Dim got As String = Nothing
        b.GetDebugPrint(got)
        Assert.Equal(If(ClassBase.DiagnosticEnabled, expected, ""), got)
        ' GetDebugPrint empties the buffer, so a second read gets nothing.
        Assert.Equal("", b.Getmessage())
    End Sub

    <Fact>
    Public Sub Check基本情報_lets_one_run_in()
        g_debugmsgbox_pupupdisable = True
        g_is_exec = False
        Try
            ' The first call sets g_is_exec and lets the job in. The second call sees the flag and
            ' refuses.
            Assert.True(Check基本情報())
            Assert.False(Check基本情報())
            Assert.True(g_is_exec)
        Finally
            ' Clearing the flag in Finally keeps a failed assert from blocking the jobs in every
            ' later test.
            g_is_exec = False
        End Try
    End Sub

End Class
