Imports Xunit

''' <summary>
''' Checks one pass of the supply-change mail service against a local database. Prepara builds a
''' reseller base and clears the shared mail queue, Rotina runs, and Fila reads back what was
''' queued. The expected results set the rules: a final level of 20 or more counts as premature, and
''' normal changes are mailed only when notificar_todas_trocas is 'sim'. The client gets its own
''' copy, changes older than seven days are skipped, and alerta_mail 's' stops a change from being
''' mailed twice.
''' </summary>
Public Class SupplyChangeTests

    ' A reseller base t010_trocas listed in bases.txt beside the exe (xunit may run a shadow copy),
    ' after a base that does not exist: one client, one device, one
    ' toner, config with premature threshold 20; one spl_view row and one spl_change row per level
    ' and age (days ago) given.
    Private Sub Prepara(notificarTodas As String, ParamArray trocas()() As Integer)
        RegistroBanco("ALBEBEX\MPS")
        Registro("ALBEBEX\MPS", "TorneRoSupplyChangeDebug", "False")
        ' The missing base is listed first, so the expected mails show that the pass still reaches
        ' t010_trocas after it.
        IO.File.WriteAllText(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Global.TorneRoSupplyChange.TorneRoSupplyChange).Assembly.Location), "bases.txt"), "t010_falta" & vbLf & "t010_trocas" & vbLf)
        Executa("", IO.File.ReadAllText(IO.Path.Combine(Raiz, "database", "enviar_email.sql")))
        ' Only @t010.example addresses are removed, so mails from earlier runs stop counting and
        ' other rows in the shared queue are left alone.
        Executa("enviar_email", "DELETE FROM contato WHERE email LIKE '%@t010.example'")
        NovoBanco("t010_trocas")
        Executa("t010_trocas", "INSERT INTO config (troca_prematura, email_troca_normal, email_troca_prematura, notificar_cliente, notificar_todas_trocas) VALUES (20, 'normal@t010.example', 'prem@t010.example', 'sim', '" & notificarTodas & "');
            INSERT INTO cliente (nome, razao_social, email) VALUES ('CLIENTE A', 'Cliente A Ltda', 'cli@t010.example');
            INSERT INTO equipamento (nome_equipamento, numero_serie, modelo, cliente_id_cliente) VALUES ('IMP1', 'S1', 'M404', 1);
            INSERT INTO tipo_material (tipo) VALUES ('Toner');
            INSERT INTO item (id_tipo_material, cor, part_number, capacidade) VALUES (1, 'Preto', 'CF258A', 3000)")
        For Each t In trocas
            ' LAST_INSERT_ID ties each spl_change row to the spl_view row just inserted, and the
            ' level is used as the supply serial.
            Executa("t010_trocas", "INSERT INTO spl_view (id_cliente, id_equipamento, spl_serial, spl_first_date, spl_last_date, spl_date_end, spl_level_in, spl_level, spl_id_item) VALUES (1, 1, 'C" & t(0) & "', NOW() - INTERVAL 30 DAY, NOW(), NOW(), 100, " & t(0) & ", 1);
                INSERT INTO spl_change (id_change, date_change) VALUES (LAST_INSERT_ID(), NOW() - INTERVAL " & t(1) & " DAY)")
        Next
    End Sub

    Private Function Fila() As String
        ' Returns the mails as email|subject|body joined by '#', sorted by email and then subject,
        ' or '' when none. The raised group_concat_max_len keeps long bodies from being cut off.
        Return Escalar("enviar_email", "SET SESSION group_concat_max_len = 65536; SELECT IFNULL(GROUP_CONCAT(email, '|', assunto, '|', texto ORDER BY email, assunto SEPARATOR '#'), '') FROM contato WHERE email LIKE '%@t010.example'").ToString
    End Function

    <Fact>
    Public Sub RotinaFilaTrocaPrematuraUmaVez()
        ' One change at level 25, a day old, with normal changes not notified, so only the two
        ' premature mails are expected.
        Prepara("nao", {25, 1})
        Dim servico As New Global.TorneRoSupplyChange.TorneRoSupplyChange
        servico.Rotina()
        Assert.Equal(2L, Escalar("enviar_email", "SELECT COUNT(*) FROM contato WHERE email IN ('prem@t010.example', 'cli@t010.example')"))
        Assert.Contains("prem@t010.example|Alerta de Troca Prematura | Cliente: CLIENTE A (Cliente A Ltda)|", Fila())
        Assert.Equal("s", Escalar("t010_trocas", "SELECT alerta_mail FROM spl_change"))
        ' The change is now flagged, so a second pass must queue nothing more.
        servico.Rotina()
        Assert.Equal(2L, Escalar("enviar_email", "SELECT COUNT(*) FROM contato WHERE email LIKE '%@t010.example'"))
    End Sub

    <Fact>
    Public Sub PrematuraNormalClienteEJanelaDeSeteDias()
        ' 20 is the threshold itself (premature); 5 is normal; 30 is 8 days old.
        Prepara("sim", {20, 1}, {5, 2}, {30, 8})
        Executa("t010_trocas", "UPDATE config SET assunto_troca_normal = 'Troca normal', corpo_troca_prematura = 'tornero'")
        Dim servico As New Global.TorneRoSupplyChange.TorneRoSupplyChange
        servico.Rotina()
        ' Sorting gives cli@ premature, cli@ normal, normal@, then prem@. The level-5 change
        ' reaches normal@ because notificar_todas_trocas is 'sim', and the 8-day-old change adds
        ' nothing.
        Dim mails As String() = Fila().Split("#"c)
        Assert.Equal(4, mails.Length)
        Assert.StartsWith("cli@t010.example|Alerta de Troca Prematura | EQUIPAMENTO: IMP1", mails(0))
        Assert.Contains("Carga Final: 20%", mails(0))
        Assert.StartsWith("cli@t010.example|Troca normal|Identificamos uma troca de material.", mails(1))
        Assert.Contains("Carga Final: 5%", mails(1))
        Assert.StartsWith("normal@t010.example|Troca normal|", mails(2))
        Assert.StartsWith("prem@t010.example|Alerta de Troca Prematura | Cliente: CLIENTE A (Cliente A Ltda)|Identificamos uma troca que consideramos como PREMATURA.", mails(3))
        Assert.DoesNotContain("Carga Final: 30%", Fila())
        ' The old change is skipped without being flagged: its alerta_mail stays NULL.
        Assert.Equal(1L, Escalar("t010_trocas", "SELECT COUNT(*) FROM spl_change WHERE alerta_mail IS NULL AND date_change < NOW() - INTERVAL 7 DAY"))
    End Sub

End Class
