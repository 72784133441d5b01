Imports Xunit

''' <summary>
''' Tests the supply-level notifier by invoking its shared Main against three databases and reading
''' the messages it queues in enviar_email. Prepara builds supplies at the given levels under a 20%
''' threshold for one client, with the last supply already flagged notified. Each queued message
''' carries a CSV attachment under the attachments folder, and a second Main queues nothing because
''' the supplies it reported are flagged notified.
''' </summary>
Public Class SupplyNotifyTests

    ' The three databases Main names; zalsatia gets a client notified at 20% on site Matriz (two
    ' addresses in one row), one device there and one supply per level given (the last one already
    ' notified).
    Private Function Prepara(ParamArray niveis() As Integer) As String
        Dim anexos As String = NovaPasta("009-anexos")
        RegistroBanco("ALBEBEX\MPS")
        Registro("ALBEBEX\MPS", "SupplyNotifyAnexos", anexos)
        Executa("", IO.File.ReadAllText(IO.Path.Combine(Raiz, "database", "enviar_email.sql")))
        Executa("enviar_email", "DELETE FROM contato WHERE email LIKE '%@nivel.example'")
        ' All three databases Main opens must exist, but only zalsatia gets data.
        For Each banco In {"zalsatia", "jalvator", "prinenix"}
            NovoBanco(banco)
        Next
        Executa("zalsatia", "INSERT INTO cliente (nome) VALUES ('CLIENTE A');
            INSERT INTO site (nome_site) VALUES ('Matriz');
            INSERT INTO equipamento (nome_equipamento, numero_serie, endereco, modelo, cliente_id_cliente, site_id_site) VALUES ('IMP1', 'S1', '10.0.0.1', 'M404', 1, 1);
            INSERT INTO notificacao_suprimento (id_cliente, porcentagem) VALUES (1, 20);
            INSERT INTO notificacao_suprimento_email VALUES (1, 1, 'T009@Nivel.example; outro@nivel.example')")
        For i As Integer = 0 To niveis.Length - 1
            ' spl_last_date is fixed so its text can be matched in the CSV, and only the last
            ' level gets spl_notified = 1.
            Executa("zalsatia", "INSERT INTO spl_prod (id_cliente, id_equipamento, spl_first_date, spl_last_date, spl_date_end, spl_level, tipo, cor, spl_notified) VALUES (1, 1, NOW(), '2026-01-02 03:04:05', NOW(), " & niveis(i) & ", 'Toner', 'Cor" & niveis(i) & "', " & If(i = niveis.Length - 1, 1, 0) & ")")
        Next
        Return anexos
    End Function

    Private Sub Main()
        ' Main is Shared and takes no parameters, so it is invoked with no target and no
        ' arguments.
        Reflection.Assembly.Load("TorneRoSupplyNotify").GetType("TorneRoSupplyNotify.TorneRoSupplyNotify").GetMethod("Main").Invoke(Nothing, Nothing)
    End Sub

    <Fact>
    Public Sub MainFilaAlertaComCsvUmaVez()
        ' Level 10 is under 20 and not notified, while 5 is already notified, so only Cor10 should
        ' be reported.
        Dim anexos As String = Prepara(10, 5)
        Main()
        Assert.Equal(1L, Escalar("enviar_email", "SELECT COUNT(*) FROM contato WHERE email = 't009@nivel.example'"))
        Dim anexo As String = Escalar("enviar_email", "SELECT anexo FROM contato WHERE email = 't009@nivel.example'")
        ' The path is the attachments root, then the database, then the lower-cased address, then
        ' the file prefix.
        Assert.StartsWith(IO.Path.Combine(anexos, "zalsatia", "t009@nivel.example", "AlertaNivelSuprimentos_"), anexo)
        Assert.Contains("Matriz;IMP1;M404;S1;10.0.0.1;Toner;Cor10;10;2026-01-02 03:04:05", IO.File.ReadAllText(anexo))
        Assert.Contains(">Cor10</td>", Escalar("enviar_email", "SELECT texto FROM contato WHERE email = 't009@nivel.example'"))
        Main()
        Assert.Equal(1L, Escalar("enviar_email", "SELECT COUNT(*) FROM contato WHERE email = 't009@nivel.example'"))
    End Sub

    <Fact>
    Public Sub SoNoLimiteOuAbaixoEAindaNaoNotificados()
        ' 20 equals the threshold and qualifies, 21 and 50 are above it, and 5 is already
        ' notified.
        Prepara(20, 21, 50, 5)
        Main()
        Dim linhas As String() = IO.File.ReadAllLines(Escalar("enviar_email", "SELECT anexo FROM contato WHERE email = 't009@nivel.example'"))
        ' A header plus the single Cor20 line.
        Assert.Equal(2, linhas.Length)
        Assert.Contains(";Cor20;20;", linhas(1))
        ' After the run Cor20 is flagged as notified, leaving only 21 and 50 unflagged.
        Assert.Equal("21,50", Escalar("zalsatia", "SELECT GROUP_CONCAT(spl_level ORDER BY spl_level) FROM spl_prod WHERE spl_notified = 0"))
    End Sub

End Class
