' ブローカークラスのテストの準備 (各 Class*ETests が使う)
Friend Module TestAccount

    ' ダイアログを出さずテストモードで動かし、口座のフォームを先に割り当てておく: ジョブはそれを使い回し、
    ' ブラウザー (CreateEnv) を起動しない。ユーザーIDが空なら割り当てない
    Friend Function Prepared(Of T As ClassBase)(broker As T, company As String, user As String) As T
        ' The options are set before AssignForm, so the form assignment and every later job see
        ' dialogs skipped, test mode on and visual confirmation off.
        broker.SetOptionDialogSkip(True)
        broker.SetOptionTestmode(True)
        broker.SetOptionOrderVisualConfirm(False)
        If user <> "" Then AssignForm(company, user, "pass", "", broker)
        Return broker
    End Function

End Module
