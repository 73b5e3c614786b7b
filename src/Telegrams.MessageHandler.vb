' Routes each incoming Telegram text from one user to the bot's menu actions: registration, login,
' account menus, balance and mutation queries, and a pending top-up step. The handler checks in a
' fixed order. Registration wins over everything, then exact menu captions. The stored step is
' tried only when no caption matched. Most account actions first check the shared
' Public_Var.Expired flag and send Expired_Message with the default keyboard instead of acting.
Imports Telegram.Bot
Imports Telegram.Bot.Args
Imports Telegram.Bot.Types.Enums
Imports Telegram.Bot.Types.InlineKeyboardButtons
Imports Telegram.Bot.Types.Payments
Imports Telegram.Bot.Types.ReplyMarkups

Partial Module Telegrams

    ''' <summary>
    ''' Compares msg against exact, case-sensitive captions in one ElseIf chain, so the order of the
    ''' branches decides which action runs. A caption typed while a step is pending, such as
    ''' "KEMBALI", runs its menu and the step branch is never reached. Text that matches nothing and
    ''' has no "Request IDPEL" step gets no reply.
    ''' </summary>
    Private Async Function MessageHandler(ByVal uid As String, ByVal msg As String) As Task

        ' The step is read before any branching, but only the final branch uses it.
        Dim STP As String = CEK_Steps(uid, "Steps")

        ' Registration comes first, so while this uid is the one registering, even "/start" is
        ' passed to REGISTER.
        If uid = Telegrams.RegisteringID Then '''Registrasi
            Await REGISTER()
        ElseIf msg = "/start" Or msg = "/restart" Or msg = "RESTART" Then '''Restart
            Await LOGIN(True)
        ElseIf msg = "KEMBALI" Then
            Await sendMessage(uid, "Silahkan pilih menu", RKM_Default)
        ElseIf msg = "INFO SAYA" Then
            ' This is a single flag in Public_Var, not a value looked up by uid, so its state
            ' comes from whatever last set it.
            If Public_Var.Expired = True Then
                Await sendMessage(uid, Expired_Message, RKM_Default)
            Else
                Await My_Info()
            End If
        ElseIf msg = "TABUNGAN" Then
            If Public_Var.Expired = True Then
                Await sendMessage(uid, Expired_Message, RKM_Default)
            Else
                Await sendMessage(uid, "Silahkan pilih menu", RKM_Tabungan)
            End If
        ElseIf msg = "SALDO TABUNGAN" Then
            If Public_Var.Expired = True Then
                Await sendMessage(uid, Expired_Message, RKM_Default)
            Else
                Await CEK_Saldo_Tabungan()
            End If
        ElseIf msg = "MUTASI TABUNGAN" Then
            If Public_Var.Expired = True Then
                Await sendMessage(uid, Expired_Message, RKM_Default)
            Else
                Await CEK_Mutasi_Tabungan()
            End If
        ElseIf msg = "MUTASI BULAN LALU" Then
            If Public_Var.Expired = True Then
                Await sendMessage(uid, Expired_Message, RKM_Default)
            Else
                Await CEK_Mutasi_Tabungan_LastMonth()
            End If
        ElseIf msg = "DEPOSITO" Then
            If Public_Var.Expired = True Then
                Await sendMessage(uid, Expired_Message, RKM_Default)
            Else
                Await sendMessage(uid, "Silahkan pilih menu", RKM_TBJ)
            End If
        ElseIf msg = "SALDO DEPOSITO" Then
            If Public_Var.Expired = True Then
                Await sendMessage(uid, Expired_Message, RKM_Default)
            Else
                Await CEK_Saldo_TBJ()
            End If
        ElseIf msg = "BUNGA DEPOSITO" Then
            If Public_Var.Expired = True Then
                Await sendMessage(uid, Expired_Message, RKM_Default)
            Else
                Await CEK_Mutasi_TBJ_Bunga()
            End If

        ElseIf msg = "TABUNGAN BERJANGKA" Then
            If Public_Var.Expired = True Then
                Await sendMessage(uid, Expired_Message, RKM_Default)
            Else
                Await sendMessage(uid, "Silahkan pilih menu", RKM_TBB)
            End If
        ElseIf msg = "SALDO TAB. BERJANGKA" Then
            If Public_Var.Expired = True Then
                Await sendMessage(uid, Expired_Message, RKM_Default)
            Else
                Await CEK_Saldo_TBB()
            End If
        ElseIf msg = "MUTASI TAB. BERJANGKA" Then
            If Public_Var.Expired = True Then
                Await sendMessage(uid, Expired_Message, RKM_Default)
            Else
                Await CEK_Mutasi_TBB()
            End If

        ElseIf msg = "RC/GIRO" Then
            If Public_Var.Expired = True Then
                Await sendMessage(uid, Expired_Message, RKM_Default)
            Else
                Await sendMessage(uid, "Silahkan pilih menu", RKM_RC)
            End If
        ElseIf msg = "SALDO RC/GIRO" Then
            If Public_Var.Expired = True Then
                Await sendMessage(uid, Expired_Message, RKM_Default)
            Else
                Await CEK_Saldo_RC()
            End If
        ElseIf msg = "MUTASI RC/GIRO" Then
            If Public_Var.Expired = True Then
                Await sendMessage(uid, Expired_Message, RKM_Default)
            Else
                Await CEK_Mutasi_RC()
            End If
        ElseIf msg = "MUTASI RC/GIRO BULAN LALU" Then
            If Public_Var.Expired = True Then
                Await sendMessage(uid, Expired_Message, RKM_Default)
            Else
                Await CEK_Mutasi_RC_LastMonth()
            End If

        ElseIf msg = "KREDIT" Then
            If Public_Var.Expired = True Then
                Await sendMessage(uid, Expired_Message, RKM_Default)
            Else
                Await sendMessage(uid, "Silahkan pilih menu", RKM_Kredit)
            End If
        ElseIf msg = "SALDO PINJAMAN" Then
            If Public_Var.Expired = True Then
                Await sendMessage(uid, Expired_Message, RKM_Default)
            Else
                Await CEK_Saldo_Pinjaman()
            End If
        ElseIf msg = "MUTASI PINJAMAN" Then
            If Public_Var.Expired = True Then
                Await sendMessage(uid, Expired_Message, RKM_Default)
            Else
                Await CEK_Mutasi_Pinjaman()
            End If
        ElseIf msg = "TAGIHAN" Then
            If Public_Var.Expired = True Then
                Await sendMessage(uid, Expired_Message, RKM_Default)
            Else
                Await CEK_Tunggakan_Pinjaman()
            End If
        ElseIf msg = "LAIN LAIN" Then
            If Public_Var.Expired = True Then
                Await sendMessage(uid, Expired_Message, RKM_Default)
            Else
                ' Every branch except E-COMMERCE sends a reply keyboard, so the user always gets a
                ' keyboard back. Here the reply is a "not available" notice with the default
                ' keyboard.
                Await sendMessage(uid, "Oops menu belum tersedia", RKM_Default)

            End If
        ElseIf msg = "DAFTAR" Then
            ' DAFTAR and LOGIN share one routine, and only the Boolean argument tells them apart.
            Await LOGIN(False)
        ElseIf msg = "LOGIN" Then
            Await LOGIN(True)

        ElseIf msg = "E-COMMERCE" Then
            ' Sent as inline buttons rather than a reply keyboard, so the user's choice comes back
            ' through the inline handling, not as a text message here.
            Await sendInlineMessage(uid, "Silahkan pilih menu", IRKM_ECommerce)

        ElseIf STP = "Request IDPEL" Then
            ' Steps, PulsaOP, Nominal, IDPEL, Harga, TBS_Rek, Tanggal, HPP, SaldoTBS
            Dim Data() As String = CEK_Steps(uid, "All").Split("#")
            ' The step record is split on "#" into the fields named above, so Data(1) is the
            ' operator and Data(2) the nominal used to find the product code.
            Dim cmdKode As New SqlClient.SqlCommand("SELECT Kode FROM MoPulPriceList WHERE Operator=@Operator AND Nominal=@Nominal", SQL_Conn.Open)
            cmdKode.Parameters.AddWithValue("@Operator", Data(1))
            cmdKode.Parameters.AddWithValue("@Nominal", Data(2))
            ' When no price-list row matches, ExecuteScalar returns Nothing, and that Nothing is
            ' what goes on as Kode.
            Dim Kode As String = cmdKode.ExecuteScalar
            ' The text the user typed is taken as the IDPEL and saved before the top-up runs. The
            ' top-up ID is uid followed by 15 timestamp digits (yyMMddHHmmssfff), so uid "777"
            ' gives an 18-character ID. Topup then gets Harga (4), HPP (7), TBS_Rek (5) and
            ' SaldoTBS (8), and its result string is written with the current time.
            Save_IDPel(uid, msg, "Topup", Kode)
            ' The provider's answer (message, SN, TR_ID, deposit) is for the operator's log.
            Logging(Now.ToString & ": " & Topup(uid & Format(Now, "yyMMddHHmmssfff"), msg, Kode, Data(1), Data(4), Data(7), Data(5), Data(8)))
        End If

    End Function

End Module
