''' <summary>
''' Does what an Excel macro does with the jalnorio add-in, and no more: creates the SBI class by
''' its COM name, sets the options and the account, runs the job named on the command line and
''' prints its return value, OUT状態 and the debug text.
''' Usage: JalnorioExample.exe job [user pass pin]
'''   job: Login, Logout, OrderEntry, OrderExit, OrderAllCancel, GetPositionList, GetBuyingPower
''' </summary>
Module Program

    <STAThread>
    Sub Main(args As String())
        Dim job As String = If(args.Length > 0, args(0), "Login")
        Dim arg = Function(i As Integer) If(args.Length > i, args(i), "")

        Dim sbi As Object = CreateObject("jalnorio.ClassSbiE")
        sbi.SetOptionSleep(500)
        sbi.SetOptionTimeout(30000)
        sbi.SetOptionTestmode(True)
        sbi.SetOptionDialogSkip(True)
        sbi.SetOptionOrderVisualConfirm(False)
        sbi.SetUserInfo(arg(1), arg(2), arg(3), "")

        Dim ret As Object = ""
        Dim 状態 As String = ""
        Select Case job
            Case "Login"
                ret = sbi.Login()
            Case "Logout"
                sbi.Logout()
            Case "OrderEntry"
                ret = sbi.OrderEntry("7203", "東証", 100, "成行", 0, "現物", "", 0, "", "", 0, "", 0, 0, "", 0, "", "", "特定", False, 状態)
            Case "OrderExit"
                ret = sbi.OrderExit("7203", "東証", 100, "成行", 0, "現物", 0, "", "", 0, 0, 0, 0, "", False, 状態)
            Case "OrderAllCancel"
                ret = sbi.OrderAllCancel(0, 状態)
            Case "GetPositionList"
                ret = sbi.GetPositionList(状態)
            Case "GetBuyingPower"
                ret = sbi.GetBuyingPower()
            Case Else
                Console.WriteLine("unknown job: " & job)
                Return
        End Select

        Dim debugText As String = ""
        sbi.GetDebugPrint(debugText)
        Console.WriteLine("戻り値: " & CStr(ret))
        Console.WriteLine("OUT状態: " & 状態)
        Console.WriteLine("GetDebugPrint: " & debugText)
    End Sub

End Module
