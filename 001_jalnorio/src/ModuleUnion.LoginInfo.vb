Option Compare Text

Partial Module ModuleUnion

    ''' <summary>
    ''' ログイン情報確認
    ''' </summary>
    Public Function CheckLogininfo(company As String) As Boolean
        ' Stays True unless a password prompt comes back blank. A company name that matches no
        ' Case falls through every arm and returns True without any prompt.
        Dim bret As Boolean = True

        ' Option Compare Text makes these Case matches case-insensitive, so the mixed-case labels
        ' "Iwai", "Tokai" and "Tachibana" still match this lowercased value. Without that option
        ' those three arms could never be entered.
        Select Case LCase(company)
            ' Every arm follows the same order: user ID first, then password. Each prompts only
            ' when both the stored value and the _tmp value are empty. In VB string comparison
            ' Nothing = "" is True, so any one of the three tests already covers both Nothing and
            ' an empty string.
            Case "gmo"
                'ユーザー ID
                If IsNothing(g_gmo_username) Or
                    String.IsNullOrEmpty(g_gmo_username) Or
                    g_gmo_username = "" Then
                    ' A _tmp value entered in an earlier call is reused here. The user is asked at
                    ' most once per credential until something else clears it.
                    If IsNothing(g_gmo_tmp_username) Or
                        String.IsNullOrEmpty(g_gmo_tmp_username) Or
                        g_gmo_tmp_username = "" Then
                        ' InputBox returns "" both on Cancel and on OK with an empty field, so the
                        ' check below cannot tell them apart. Whitespace-only input is not treated
                        ' as blank and passes.
                        g_gmo_tmp_username = InputBox("ユーザーID(ログイン名)を入力して下さい", "ログイン ユーザー名入力 ")
                        ' Only the _tmp value is written. The stored g_gmo_username is left as it
                        ' was.
                        If g_gmo_tmp_username = "" Then
                            ' The blank result is already in g_gmo_tmp_username when this runs, so
                            ' that field stays empty and the next call for gmo asks for the user
                            ' ID again instead of reusing anything. The message text means
                            ' "Cancelled".
                            DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                            bret = False
                            ' Exit Function returns the function's implicit result, which is never
                            ' assigned and so is False. The bret assignment above never reaches
                            ' the caller, but the caller gets False either way. The password
                            ' prompt is skipped.
                            Exit Function
                        End If
                    End If
                End If
                'パスワード
                If IsNothing(g_gmo_password) Or
                    String.IsNullOrEmpty(g_gmo_password) Or
                    g_gmo_password = "" Then
                    ' Reached only once a user ID is available, either stored or just entered.
                    If IsNothing(g_gmo_tmp_password) Or
                        String.IsNullOrEmpty(g_gmo_tmp_password) Or
                        g_gmo_tmp_password = "" Then
                        ' InputBox blocks until its dialog closes, so this prompt appears only
                        ' after the user-ID step is finished. The typed value stays in
                        ' g_gmo_tmp_password after the call returns, and a later call for gmo
                        ' finds it non-empty and opens no dialog.
                        g_gmo_tmp_password = InputBox("ログインパスワードを入力して下さい", "ログイン パスワード入力")
                        ' This is the same blank test as for the user ID. Cancel and OK on an
                        ' empty field both give "", and both count as a refusal.
                        If g_gmo_tmp_password = "" Then
                            ' A blank password does not undo the earlier step. Example: the user
                            ' types "abc" as the ID and then cancels here. This call returns
                            ' False, g_gmo_tmp_username keeps "abc", and the next call for gmo
                            ' asks only for the password.
                            DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                            ' There is no Exit Function here. Control leaves the Select, and
                            ' Return bret gives False.
                            bret = False
                        End If
                    End If
                End If
            'ＳＢＩ
            Case "sbi", "sbipc"
                'ユーザー ID
                If IsNothing(g_sbi_username) Or
                    String.IsNullOrEmpty(g_sbi_username) Or
                    g_sbi_username = "" Then
                    ' "sbi" and "sbipc" both read and write the g_sbi_* fields. A user ID typed
                    ' while checking "sbipc" therefore also satisfies a later check for "sbi", and
                    ' the other way round.
                    If IsNothing(g_sbi_tmp_username) Or
                        String.IsNullOrEmpty(g_sbi_tmp_username) Or
                        g_sbi_tmp_username = "" Then
                        ' The prompt asks for a user name, where the gmo arm asks for
                        ' "ユーザーID(ログイン名)". Only the label text differs; the value is kept and
                        ' tested the same way.
                        g_sbi_tmp_username = InputBox("ユーザーネームを入力して下さい", "ログイン ユーザー名入力")
                        If g_sbi_tmp_username = "" Then
                            DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                            bret = False
                            ' Leaving here skips the password block entirely. g_sbi_tmp_password
                            ' keeps whatever an earlier call left in it, and no password dialog
                            ' opens in this call.
                            Exit Function
                        End If
                    End If
                End If
                'パスワード
                If IsNothing(g_sbi_password) Or
                    String.IsNullOrEmpty(g_sbi_password) Or
                    g_sbi_password = "" Then
                    ' This test ignores how the user ID was obtained. If g_sbi_password already
                    ' holds a value, a freshly typed user ID is accepted with no password prompt.
                    ' If only g_sbi_tmp_password holds one from an earlier call, that value is
                    ' reused.
                    If IsNothing(g_sbi_tmp_password) Or
                        String.IsNullOrEmpty(g_sbi_tmp_password) Or
                        g_sbi_tmp_password = "" Then
                        g_sbi_tmp_password = InputBox("ログインパスワードを入力して下さい", "ログイン パスワード入力")
                        If g_sbi_tmp_password = "" Then
                            DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                            ' Worked case: company "SBIPC" becomes "sbipc" and lands in this arm.
                            ' With all four g_sbi_* fields empty, the user types "abc" for the ID
                            ' and then cancels the password. bret becomes False, Return bret hands
                            ' back False, and g_sbi_tmp_username still holds "abc".
                            bret = False
                        End If
                    End If
                End If
            ' The three livestar names share one set of credentials, as "sbi"/"sbipc" and
            ' "matsui"/"matsuie" do above and below.
            Case "livestar", "livestarpc", "livestarpcn"
                'ユーザー ID
                If IsNothing(g_livestar_username) Or
                    String.IsNullOrEmpty(g_livestar_username) Or
                    g_livestar_username = "" Then
                    ' All three livestar names share the g_livestar_* fields, so whichever of them
                    ' is checked first fills the fields for the other two.
                    If IsNothing(g_livestar_tmp_username) Or
                        String.IsNullOrEmpty(g_livestar_tmp_username) Or
                        g_livestar_tmp_username = "" Then
                        ' This arm uses the "ログインID" wording, as do the kabucom, okasan, monex and
                        ' rakuten arms. The gmo arm asks for an ID with a login-name hint, and
                        ' every other arm asks for a user name.
                        g_livestar_tmp_username = InputBox("ログインIDを入力して下さい", "ログイン ユーザー名入力")
                        If g_livestar_tmp_username = "" Then
                            DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                            bret = False
                            ' As in the other arms, returning here leaves g_livestar_tmp_username
                            ' empty, so a cancelled user ID never stores anything for this
                            ' company.
                            Exit Function
                        End If
                    End If
                End If
                'パスワード
                If IsNothing(g_livestar_password) Or
                    String.IsNullOrEmpty(g_livestar_password) Or
                    g_livestar_password = "" Then
                    If IsNothing(g_livestar_tmp_password) Or
                        String.IsNullOrEmpty(g_livestar_tmp_password) Or
                        g_livestar_tmp_password = "" Then
                        g_livestar_tmp_password = InputBox("ログインパスワードを入力して下さい", "ログイン パスワード入力")
                        If g_livestar_tmp_password = "" Then
                            DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                            ' Setting bret here is the livestar arm's only path to False through
                            ' Return bret. A refused user ID leaves through Exit Function instead.
                            bret = False
                        End If
                    End If
                End If
                '  カブドットコム
            Case "kabucom"
                'ユーザー ID
                If IsNothing(g_kabucom_username) Or
                    String.IsNullOrEmpty(g_kabucom_username) Or
                    g_kabucom_username = "" Then
                    ' Only "kabucom" reaches this arm, and no other company name touches the
                    ' g_kabucom_* fields.
                    If IsNothing(g_kabucom_tmp_username) Or
                        String.IsNullOrEmpty(g_kabucom_tmp_username) Or
                        g_kabucom_tmp_username = "" Then
                        g_kabucom_tmp_username = InputBox("ログインIDを入力して下さい", "ログイン ユーザー名入力")
                        If g_kabucom_tmp_username = "" Then
                            DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                            bret = False
                            Exit Function
                        End If
                    End If
                End If
                'パスワード
                If IsNothing(g_kabucom_password) Or
                    String.IsNullOrEmpty(g_kabucom_password) Or
                    g_kabucom_password = "" Then
                    If IsNothing(g_kabucom_tmp_password) Or
                        String.IsNullOrEmpty(g_kabucom_tmp_password) Or
                        g_kabucom_tmp_password = "" Then
                        g_kabucom_tmp_password = InputBox("ログインパスワードを入力して下さい", "ログイン パスワード入力")
                        If g_kabucom_tmp_password = "" Then
                            DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                            bret = False
                        End If
                    End If
                End If
            ' The okasan arm has no heading comment but keeps the shared order. The user ID comes
            ' first, then the password, and each is prompted only when both its stored field and
            ' its _tmp field are empty.
            Case "okasan"
                'ユーザー ID
                If IsNothing(g_okasan_username) Or
                    String.IsNullOrEmpty(g_okasan_username) Or
                    g_okasan_username = "" Then
                    If IsNothing(g_okasan_tmp_username) Or
                        String.IsNullOrEmpty(g_okasan_tmp_username) Or
                        g_okasan_tmp_username = "" Then
                        g_okasan_tmp_username = InputBox("ログインIDを入力して下さい", "ログイン ユーザー名入力")
                        If g_okasan_tmp_username = "" Then
                            DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                            bret = False
                            Exit Function
                        End If
                    End If
                End If
                'パスワード
                If IsNothing(g_okasan_password) Or
                    String.IsNullOrEmpty(g_okasan_password) Or
                    g_okasan_password = "" Then
                    If IsNothing(g_okasan_tmp_password) Or
                        String.IsNullOrEmpty(g_okasan_tmp_password) Or
                        g_okasan_tmp_password = "" Then
                        ' The password dialog has the same title and text in every arm, so nothing
                        ' in the dialog itself names the company it is for.
                        g_okasan_tmp_password = InputBox("ログインパスワードを入力して下さい", "ログイン パスワード入力")
                        If g_okasan_tmp_password = "" Then
                            DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                            bret = False
                        End If
                    End If
                End If
                'マネックス
            Case "monex"
                'ユーザー ID
                If IsNothing(g_monex_username) Or
                    String.IsNullOrEmpty(g_monex_username) Or
                    g_monex_username = "" Then
                    ' Suppose g_monex_username is empty but an earlier call filled
                    ' g_monex_tmp_username. This block then does nothing, and the call goes
                    ' straight to the password step without any dialog.
                    If IsNothing(g_monex_tmp_username) Or
                        String.IsNullOrEmpty(g_monex_tmp_username) Or
                        g_monex_tmp_username = "" Then
                        g_monex_tmp_username = InputBox("ログインIDを入力して下さい", "ログイン ユーザー名入力")
                        If g_monex_tmp_username = "" Then
                            DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                            bret = False
                            Exit Function
                        End If
                    End If
                End If
                'パスワード
                If IsNothing(g_monex_password) Or
                    String.IsNullOrEmpty(g_monex_password) Or
                    g_monex_password = "" Then
                    If IsNothing(g_monex_tmp_password) Or
                        String.IsNullOrEmpty(g_monex_tmp_password) Or
                        g_monex_tmp_password = "" Then
                        g_monex_tmp_password = InputBox("ログインパスワードを入力して下さい", "ログイン パスワード入力")
                        If g_monex_tmp_password = "" Then
                            DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                            bret = False
                        End If
                    End If
                End If
                'rakuten
            Case "rakuten"
                'ユーザー ID
                If IsNothing(g_rakuten_username) Or
                    String.IsNullOrEmpty(g_rakuten_username) Or
                    g_rakuten_username = "" Then
                    ' Take two calls in a row for "rakuten" with nothing stored. The first shows
                    ' both prompts and, if both are filled, returns True. The second finds both
                    ' _tmp fields non-empty and returns True without any dialog.
                    If IsNothing(g_rakuten_tmp_username) Or
                        String.IsNullOrEmpty(g_rakuten_tmp_username) Or
                        g_rakuten_tmp_username = "" Then
                        g_rakuten_tmp_username = InputBox("ログインIDを入力して下さい", "ログイン ユーザー名入力")
                        If g_rakuten_tmp_username = "" Then
                            DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                            bret = False
                            Exit Function
                        End If
                    End If
                End If
                'パスワード
                If IsNothing(g_rakuten_password) Or
                    String.IsNullOrEmpty(g_rakuten_password) Or
                    g_rakuten_password = "" Then
                    If IsNothing(g_rakuten_tmp_password) Or
                        String.IsNullOrEmpty(g_rakuten_tmp_password) Or
                        g_rakuten_tmp_password = "" Then
                        g_rakuten_tmp_password = InputBox("ログインパスワードを入力して下さい", "ログイン パスワード入力")
                        If g_rakuten_tmp_password = "" Then
                            DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                            bret = False
                        End If
                    End If
                End If
                ' 松井証券
            Case "matsui", "matsuie"
                'ユーザー ID
                If IsNothing(g_matsui_username) Or
                    String.IsNullOrEmpty(g_matsui_username) Or
                    g_matsui_username = "" Then
                    ' "matsui" and "matsuie" share the g_matsui_* fields, so one set of answers
                    ' serves both names.
                    If IsNothing(g_matsui_tmp_username) Or
                        String.IsNullOrEmpty(g_matsui_tmp_username) Or
                        g_matsui_tmp_username = "" Then
                        g_matsui_tmp_username = InputBox("ユーザーネームを入力して下さい", "ログイン ユーザー名入力")
                        If g_matsui_tmp_username = "" Then
                            DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                            bret = False
                            Exit Function
                        End If
                    End If
                End If
                'パスワード
                If IsNothing(g_matsui_password) Or
                    String.IsNullOrEmpty(g_matsui_password) Or
                    g_matsui_password = "" Then
                    If IsNothing(g_matsui_tmp_password) Or
                        String.IsNullOrEmpty(g_matsui_tmp_password) Or
                        g_matsui_tmp_password = "" Then
                        g_matsui_tmp_password = InputBox("ログインパスワードを入力して下さい", "ログイン パスワード入力")
                        If g_matsui_tmp_password = "" Then
                            DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                            bret = False
                        End If
                    End If
                End If
                ' SMBC日興証券
            Case "smbc"
                'ユーザー ID
                If IsNothing(g_smbc_username) Or
                    String.IsNullOrEmpty(g_smbc_username) Or
                    g_smbc_username = "" Then
                    ' Only "smbc" selects this arm, because the match is on the whole lowercased
                    ' string. LCase does not trim, so "smbc " with a trailing space matches no
                    ' label and returns True without a prompt.
                    If IsNothing(g_smbc_tmp_username) Or
                        String.IsNullOrEmpty(g_smbc_tmp_username) Or
                        g_smbc_tmp_username = "" Then
                        g_smbc_tmp_username = InputBox("ユーザーネームを入力して下さい", "ログイン ユーザー名入力")
                        If g_smbc_tmp_username = "" Then
                            DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                            bret = False
                            Exit Function
                        End If
                    End If
                End If
                'パスワード
                If IsNothing(g_smbc_password) Or
                    String.IsNullOrEmpty(g_smbc_password) Or
                    g_smbc_password = "" Then
                    If IsNothing(g_smbc_tmp_password) Or
                        String.IsNullOrEmpty(g_smbc_tmp_password) Or
                        g_smbc_tmp_password = "" Then
                        g_smbc_tmp_password = InputBox("ログインパスワードを入力して下さい", "ログイン パスワード入力")
                        If g_smbc_tmp_password = "" Then
                            DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                            bret = False
                        End If
                    End If
                End If
            ' The fields in this arm and in the mizuho, ando, nomura, Iwai, Tokai and Tachibana
            ' arms are spelled with a capital after g_. Visual Basic identifiers are
            ' case-insensitive, so that spelling does not change which variable is used. Option
            ' Compare Text affects only string comparisons.
            Case "daiwa"
                'ユーザー ID
                If IsNothing(g_Daiwa_username) Or
                    String.IsNullOrEmpty(g_Daiwa_username) Or
                    g_Daiwa_username = "" Then
                    If IsNothing(g_Daiwa_tmp_username) Or
                        String.IsNullOrEmpty(g_Daiwa_tmp_username) Or
                        g_Daiwa_tmp_username = "" Then
                        g_Daiwa_tmp_username = InputBox("ユーザーネームを入力して下さい", "ログイン ユーザー名入力")
                        If g_Daiwa_tmp_username = "" Then
                            DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                            bret = False
                            Exit Function
                        End If
                    End If
                End If
                'パスワード
                If IsNothing(g_Daiwa_password) Or
                    String.IsNullOrEmpty(g_Daiwa_password) Or
                    g_Daiwa_password = "" Then
                    If IsNothing(g_Daiwa_tmp_password) Or
                        String.IsNullOrEmpty(g_Daiwa_tmp_password) Or
                        g_Daiwa_tmp_password = "" Then
                        g_Daiwa_tmp_password = InputBox("ログインパスワードを入力して下さい", "ログイン パスワード入力")
                        If g_Daiwa_tmp_password = "" Then
                            DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                            bret = False
                        End If
                    End If
                End If
            ' The mizuho arm asks for a user name and a password exactly as the daiwa arm does. It
            ' writes only the g_Mizuho_tmp_* fields and never the stored g_Mizuho_username or
            ' g_Mizuho_password.
            Case "mizuho"
                'ユーザー ID
                If IsNothing(g_Mizuho_username) Or
                    String.IsNullOrEmpty(g_Mizuho_username) Or
                    g_Mizuho_username = "" Then
                    If IsNothing(g_Mizuho_tmp_username) Or
                        String.IsNullOrEmpty(g_Mizuho_tmp_username) Or
                        g_Mizuho_tmp_username = "" Then
                        g_Mizuho_tmp_username = InputBox("ユーザーネームを入力して下さい", "ログイン ユーザー名入力")
                        If g_Mizuho_tmp_username = "" Then
                            DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                            bret = False
                            Exit Function
                        End If
                    End If
                End If
                'パスワード
                If IsNothing(g_Mizuho_password) Or
                    String.IsNullOrEmpty(g_Mizuho_password) Or
                    g_Mizuho_password = "" Then
                    If IsNothing(g_Mizuho_tmp_password) Or
                        String.IsNullOrEmpty(g_Mizuho_tmp_password) Or
                        g_Mizuho_tmp_password = "" Then
                        g_Mizuho_tmp_password = InputBox("ログインパスワードを入力して下さい", "ログイン パスワード入力")
                        If g_Mizuho_tmp_password = "" Then
                            DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                            bret = False
                        End If
                    End If
                End If
            ' Like every arm, this one never compares the typed values with anything. Any
            ' non-blank text, even a single space, is accepted as the user ID or the password.
            Case "ando"
                'ユーザー ID
                If IsNothing(g_Ando_username) Or
                    String.IsNullOrEmpty(g_Ando_username) Or
                    g_Ando_username = "" Then
                    If IsNothing(g_Ando_tmp_username) Or
                        String.IsNullOrEmpty(g_Ando_tmp_username) Or
                        g_Ando_tmp_username = "" Then
                        g_Ando_tmp_username = InputBox("ユーザーネームを入力して下さい", "ログイン ユーザー名入力")
                        If g_Ando_tmp_username = "" Then
                            DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                            bret = False
                            Exit Function
                        End If
                    End If
                End If
                'パスワード
                If IsNothing(g_Ando_password) Or
                    String.IsNullOrEmpty(g_Ando_password) Or
                    g_Ando_password = "" Then
                    If IsNothing(g_Ando_tmp_password) Or
                        String.IsNullOrEmpty(g_Ando_tmp_password) Or
                        g_Ando_tmp_password = "" Then
                        g_Ando_tmp_password = InputBox("ログインパスワードを入力して下さい", "ログイン パスワード入力")
                        If g_Ando_tmp_password = "" Then
                            DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                            bret = False
                        End If
                    End If
                End If
            ' The "dmm" label is already lowercase, so it matches the LCase result with or without
            ' Option Compare Text.
            Case "dmm"
                'ユーザー ID
                If IsNothing(g_dmm_username) Or
                    String.IsNullOrEmpty(g_dmm_username) Or
                    g_dmm_username = "" Then
                    If IsNothing(g_dmm_tmp_username) Or
                        String.IsNullOrEmpty(g_dmm_tmp_username) Or
                        g_dmm_tmp_username = "" Then
                        g_dmm_tmp_username = InputBox("ユーザーネームを入力して下さい", "ログイン ユーザー名入力")
                        If g_dmm_tmp_username = "" Then
                            ' This arm and the Iwai, Tokai and Tachibana arms report cancellation
                            ' through MsgBox rather than DebugMsgBox. Keep that difference if the
                            ' arms are ever merged.
                            MsgBox("キャンセルされました")
                            bret = False
                            Exit Function
                        End If
                    End If
                End If
                'パスワード
                If IsNothing(g_dmm_password) Or
                    String.IsNullOrEmpty(g_dmm_password) Or
                    g_dmm_password = "" Then
                    If IsNothing(g_dmm_tmp_password) Or
                        String.IsNullOrEmpty(g_dmm_tmp_password) Or
                        g_dmm_tmp_password = "" Then
                        g_dmm_tmp_password = InputBox("ログインパスワードを入力して下さい", "ログイン パスワード入力")
                        ' A refused dmm password leaves g_dmm_tmp_username holding the ID typed in
                        ' this call, so the next dmm check shows only the password dialog.
                        If g_dmm_tmp_password = "" Then
                            MsgBox("キャンセルされました")
                            bret = False
                        End If
                    End If
                End If
            ' Each condition joins three tests with Or, which evaluates all of them every time.
            ' That is harmless here because IsNothing, String.IsNullOrEmpty and the = ""
            ' comparison all accept Nothing without throwing.
            Case "nomura"
                'ユーザー ID
                If IsNothing(g_Nomura_username) Or
                    String.IsNullOrEmpty(g_Nomura_username) Or
                    g_Nomura_username = "" Then
                    If IsNothing(g_Nomura_tmp_username) Or
                        String.IsNullOrEmpty(g_Nomura_tmp_username) Or
                        g_Nomura_tmp_username = "" Then
                        g_Nomura_tmp_username = InputBox("ユーザーネームを入力して下さい", "ログイン ユーザー名入力")
                        If g_Nomura_tmp_username = "" Then
                            DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                            bret = False
                            Exit Function
                        End If
                    End If
                End If
                'パスワード
                If IsNothing(g_Nomura_password) Or
                    String.IsNullOrEmpty(g_Nomura_password) Or
                    g_Nomura_password = "" Then
                    If IsNothing(g_Nomura_tmp_password) Or
                        String.IsNullOrEmpty(g_Nomura_tmp_password) Or
                        g_Nomura_tmp_password = "" Then
                        g_Nomura_tmp_password = InputBox("ログインパスワードを入力して下さい", "ログイン パスワード入力")
                        If g_Nomura_tmp_password = "" Then
                            DebugMsgBox("キャンセルされました", MsgBoxStyle.OkOnly, "")
                            bret = False
                        End If
                    End If
                End If
            ' Matches the lowercased "iwai" only because of Option Compare Text.
            Case "Iwai"
                'ユーザー ID
                If IsNothing(g_Iwai_username) Or
                    String.IsNullOrEmpty(g_Iwai_username) Or
                    g_Iwai_username = "" Then
                    ' The Iwai, Tokai and Tachibana arms fill their fields the same way as the
                    ' lowercase arms. They differ only in how the label is matched and in using
                    ' MsgBox for the cancel notice.
                    If IsNothing(g_Iwai_tmp_username) Or
                        String.IsNullOrEmpty(g_Iwai_tmp_username) Or
                        g_Iwai_tmp_username = "" Then
                        g_Iwai_tmp_username = InputBox("ユーザーネームを入力して下さい", "ログイン ユーザー名入力")
                        If g_Iwai_tmp_username = "" Then
                            MsgBox("キャンセルされました")
                            bret = False
                            Exit Function
                        End If
                    End If
                End If
                'パスワード
                If IsNothing(g_Iwai_password) Or
                    String.IsNullOrEmpty(g_Iwai_password) Or
                    g_Iwai_password = "" Then
                    If IsNothing(g_Iwai_tmp_password) Or
                        String.IsNullOrEmpty(g_Iwai_tmp_password) Or
                        g_Iwai_tmp_password = "" Then
                        g_Iwai_tmp_password = InputBox("ログインパスワードを入力して下さい", "ログイン パスワード入力")
                        If g_Iwai_tmp_password = "" Then
                            MsgBox("キャンセルされました")
                            bret = False
                        End If
                    End If
                End If
            ' Matches the lowercased "tokai" only because of Option Compare Text.
            Case "Tokai"
                ' The Tokai arm has no headings. This first block is the user-ID step and the
                ' second block is the password step, in the same order as every other arm.
                If IsNothing(g_Tokai_username) Or
                    String.IsNullOrEmpty(g_Tokai_username) Or
                    g_Tokai_username = "" Then
                    If IsNothing(g_Tokai_tmp_username) Or
                        String.IsNullOrEmpty(g_Tokai_tmp_username) Or
                        g_Tokai_tmp_username = "" Then
                        g_Tokai_tmp_username = InputBox("ユーザーネームを入力して下さい", "ログイン ユーザー名入力")
                        If g_Tokai_tmp_username = "" Then
                            MsgBox("キャンセルされました")
                            bret = False
                            Exit Function
                        End If
                    End If
                End If
                ' This is reached only when a Tokai user ID is available. It is either stored in
                ' g_Tokai_username or held in g_Tokai_tmp_username from this call or an earlier
                ' one.
                If IsNothing(g_Tokai_password) Or
                    String.IsNullOrEmpty(g_Tokai_password) Or
                    g_Tokai_password = "" Then
                    If IsNothing(g_Tokai_tmp_password) Or
                        String.IsNullOrEmpty(g_Tokai_tmp_password) Or
                        g_Tokai_tmp_password = "" Then
                        g_Tokai_tmp_password = InputBox("ログインパスワードを入力して下さい", "ログイン パスワード入力")
                        If g_Tokai_tmp_password = "" Then
                            MsgBox("キャンセルされました")
                            bret = False
                        End If
                    End If
                End If
                '立花
            Case "Tachibana"
                ' The "Tachibana" label above matches the lowercased "tachibana" only because of
                ' Option Compare Text.
                If IsNothing(g_Tachibana_username) Or
                    String.IsNullOrEmpty(g_Tachibana_username) Or
                    g_Tachibana_username = "" Then
                    ' Tachibana is the last arm. An empty or Nothing company matches no label here
                    ' or above, since no label is empty, so it goes to Return bret with True.
                    If IsNothing(g_Tachibana_tmp_username) Or
                        String.IsNullOrEmpty(g_Tachibana_tmp_username) Or
                        g_Tachibana_tmp_username = "" Then
                        g_Tachibana_tmp_username = InputBox("ユーザーネームを入力して下さい", "ログイン ユーザー名入力")
                        If g_Tachibana_tmp_username = "" Then
                            MsgBox("キャンセルされました")
                            bret = False
                            Exit Function
                        End If
                    End If
                End If
                ' This step runs in both cases that do not exit early: when a user ID was already
                ' stored, and when a non-blank one was just typed or kept from an earlier call.
                If IsNothing(g_Tachibana_password) Or
                    String.IsNullOrEmpty(g_Tachibana_password) Or
                    g_Tachibana_password = "" Then
                    If IsNothing(g_Tachibana_tmp_password) Or
                        String.IsNullOrEmpty(g_Tachibana_tmp_password) Or
                        g_Tachibana_tmp_password = "" Then
                        g_Tachibana_tmp_password = InputBox("ログインパスワードを入力して下さい", "ログイン パスワード入力")
                        If g_Tachibana_tmp_password = "" Then
                            MsgBox("キャンセルされました")
                            ' This is the last place bret can become False. After it the Select
                            ' ends and control reaches Return bret.
                            bret = False
                        End If
                    End If
                End If
        End Select

        ' True when both credentials were already present or both prompts were filled, or when no
        ' arm matched. False when the password prompt came back blank. A blank user ID never gets
        ' here.
        Return bret

    End Function

End Module
