Imports Xunit

''' <summary>
''' Tests the missing-readings alert against a database configured for a first alert at 2 days and a
''' second at 5. Prepara builds one device per day count, named D&lt;days&gt;, and puts the last one
''' on an inactive client. Results are read from the contato queue in the enviar_email database,
''' which is cleared for the test address first, so Fila counts only rows queued by the current
''' test.
''' </summary>
Public Class BrabeNiaTests

    ' Database t008_alerta (first alert at 2 days, second at 5) with one device per number of days
    ' without readings, counted to the end of yesterday; the last one belongs to an inactive client.
    ' Returns the report root.
    Private Function Prepara(ParamArray dias() As Integer) As String
        Dim pasta As String = NovaPasta("008-alerta")
        RegistroBanco("ALBEBEX\MPS")
        Registro("ALBEBEX\MPS", "TorneRoServiceRoot", pasta, "BrabeNiaDebug", "False")
        ' The enviar_email schema script runs with no database selected, then old queue rows for
        ' the test address are removed.
        Executa("", IO.File.ReadAllText(IO.Path.Combine(Raiz, "database", "enviar_email.sql")))
        Executa("enviar_email", "DELETE FROM contato WHERE email = 't008@alerta.example'")
        NovoBanco("t008_alerta")
        Executa("t008_alerta", "INSERT INTO config (primeiro_aviso, segundo_aviso, email_notificacao) VALUES (2, 5, 't008@alerta.example');
            INSERT INTO cliente (nome, status) VALUES ('CLIENTE A', 'a'), ('CLIENTE B', 'i');
            INSERT INTO site (nome_site) VALUES ('Matriz')")
        For i As Integer = 0 To dias.Length - 1
            ' The last update is set to 08:00 on the day dias(i)+1 days ago; for 2 that is three
            ' days back, which the date-counting shown in BuscaDispositivos treats as 2 days
            ' before yesterday's end. The index i makes each address distinct, and the last device
            ' gets client 2, which is inactive.
            Executa("t008_alerta", "INSERT INTO equipamento (nome_equipamento, numero_serie, endereco, cliente_id_cliente, site_id_site, atualizacao) VALUES ('IMP', 'D" & dias(i) & "', '10.0.0." & i & "', " & If(i = dias.Length - 1, 2, 1) & ", 1, CONCAT(CURDATE() - INTERVAL " & dias(i) + 1 & " DAY, ' 08:00:00'))")
        Next
        Return pasta
    End Function

    Private Function Fila() As Long
        Return Escalar("enviar_email", "SELECT COUNT(*) FROM contato WHERE email = 't008@alerta.example'")
    End Function

    <Fact>
    Public Sub RotinaFilaAlertaComCsvUmaVezPorDia()
        ' Two devices at 2 days, the second on the inactive client, so one message should be
        ' queued, for the first device only.
        Dim pasta As String = Prepara(2, 2)
        Dim servico As New Global.BrabeNia.BrabeNia
        servico.Rotina()
        Assert.Equal(1L, Fila())
        Dim anexo As String = Escalar("enviar_email", "SELECT anexo FROM contato WHERE email = 't008@alerta.example'")
        Assert.Contains(";D2;IMP;-;10.0.0.0;", IO.File.ReadAllText(anexo))
        ' A folder named for yesterday marks the day as handled; the second Rotina below finds it
        ' and queues nothing.
        Assert.True(IO.File.Exists(IO.Path.Combine(pasta, "AlertaEquipamento", "t008_alerta", Format(Date.Today.AddDays(-1), "yyyy-MM-dd"))))
        servico.Rotina()
        Assert.Equal(1L, Fila())
    End Sub

    <Fact>
    Public Sub PrimeiroESegundoAvisoSoNosSeusDias()
        ' 3 days matches neither alert, 2 and 5 each match one, and the final 2 is on the inactive
        ' client.
        Dim pasta As String = Prepara(2, 3, 5, 2)
        ' The report folder is created here because BuscaDispositivos is called directly, without
        ' Rotina.
        IO.Directory.CreateDirectory(IO.Path.Combine(pasta, "AlertaEquipamento", "t008_alerta"))
        ' The root written as a network share, \\tmp\..., which Mono maps to the same folder.
        Dim compartilhada As String = "\" & pasta.Replace("/", "\")
        Registro("ALBEBEX\MPS", "TorneRoServiceRoot", compartilhada)
        Dim servico As New Global.BrabeNia.BrabeNia
        ' CarregaConfiguracoes must run before BuscaDispositivos, which takes the database and the
        ' reference day (yesterday).
        servico.CarregaConfiguracoes()
        servico.BuscaDispositivos("t008_alerta", Format(Date.Today.AddDays(-1), "yyyy-MM-dd"))
        Assert.Equal(2L, Fila())
        Dim primeiro As String = Escalar("enviar_email", "SELECT anexo FROM contato WHERE email = 't008@alerta.example' AND assunto LIKE '%[2 DIA(S)]'")
        Dim segundo As String = Escalar("enviar_email", "SELECT anexo FROM contato WHERE email = 't008@alerta.example' AND assunto LIKE '%[5 DIA(S)]'")
        ' The attachment path keeps the share form with backslashes, as the root was written.
        Assert.StartsWith(compartilhada & "\AlertaEquipamento\", primeiro)
        Assert.StartsWith(compartilhada & "\AlertaEquipamento\", segundo)
        ' A header plus one device line: the inactive client's D2 is left out.
        Assert.Equal(2, IO.File.ReadAllLines(primeiro).Length)
        Assert.Contains(";D2;", IO.File.ReadAllText(primeiro))
        Assert.Equal(2, IO.File.ReadAllLines(segundo).Length)
        Assert.Contains(";D5;", IO.File.ReadAllText(segundo))
    End Sub

End Class
