' The jobs shared by 001 (TorneRoService) and 013 (ZenreRia): both import INV_, CNT_ and SRV_ files
' from PROC\<REVENDA> into database lower(<REVENDA>). Each test project derives one class that runs
' its program's own cycle; this file is compiled into both.
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each xUnit test gets a new instance, so the constructor gives every test its own folders,
''' database and ALBEBEX\MPS settings.
''' </summary>
Public MustInherit Class ImportacaoBase

    ''' <summary>
    ''' Banco, the lowercase reseller, names both the database and the root folder; Apont is the
    ''' folder given as TorneRoServiceApont, where counter day files are checked.
    ''' </summary>
    Protected ReadOnly Rev, Banco, Raiz, Pasta, Apont As String

    ' Runs one cycle of the program.
    Protected MustOverride Sub Executar()

    Protected Sub New(revenda As String)
        Rev = revenda
        Banco = revenda.ToLower
        Raiz = NovaPasta(Banco)
        Apont = NovaPasta(Banco & "-apont")
        RegistroBanco("ALBEBEX\MPS")
        Registro("ALBEBEX\MPS", "TorneRoServiceRoot", Raiz, "TorneRoServiceApont", Apont, "TorneRoServiceDebug", "False")
        Pasta = IO.Path.Combine(Raiz, "PROC", Rev)
        IO.Directory.CreateDirectory(Pasta)
        NovoBanco(Banco)
        ' Every file builder defaults to CLI (status 'a'); INATIVO (status 'n') shows that an
        ' inactive client's files are dropped.
        Executa(Banco, "INSERT INTO cliente (nome, status) VALUES ('CLI', 'a'), ('INATIVO', 'n')")
    End Sub

    ' Writes the files (pairs of name and content) into PROC\<REVENDA>, then runs one cycle.
    Private Sub Ciclo(ParamArray arquivos() As String)
        ' Arguments are name and content pairs, so an odd count throws; all files are written
        ' before one cycle reads them together.
        For i As Integer = 0 To arquivos.Length - 1 Step 2
            IO.File.WriteAllText(IO.Path.Combine(Pasta, arquivos(i)), arquivos(i + 1))
        Next
        Executar()
    End Sub

    Private Function Valor(sql As String) As String
        ' Convert.ToString gives an empty string for a null or DBNull result, such as GROUP_CONCAT
        ' over no rows, so assertions compare plain text.
        Return Convert.ToString(Escalar(Banco, sql))
    End Function

    ' Files as 005 writes them, read by position.
    Private Function Inv(data As String, endereco As String, Optional origem As String = "", Optional cliente As String = "CLI") As String
        Return $"<MPS><REVENDA>{Rev}</REVENDA><CLIENTE>{cliente}</CLIENTE><LEITURA>{data}</LEITURA><BRAND>ACME</BRAND><MODELO>ACME P100</MODELO><SERIAL>SN1</SERIAL><FIRMWARE>1.0</FIRMWARE><UPTIME>5</UPTIME><STATUS>ok</STATUS><LOCAL>L</LOCAL><CONTATO>C</CONTATO><ENDERECO>{endereco}</ENDERECO><HOST>h1</HOST><COLOR>mono</COLOR><TYPE>laser</TYPE><MACADDRESS>m</MACADDRESS><SEARCHPROTOCOL>{origem}</SEARCHPROTOCOL><HOSTAGENT>agt</HOSTAGENT></MPS>"
    End Function

    Private Function Cnt(data As String, contador As String, leitura As Integer, Optional origem As String = "") As String
        Return $"<MPS><REVENDA>{Rev}</REVENDA><CLIENTE>CLI</CLIENTE><LEITURA>{data}</LEITURA><SERIAL>SN1</SERIAL><TIPO>geral</TIPO><CONTADOR>{contador}</CONTADOR><VALOR>{leitura}</VALOR><SEARCHPROTOCOL>{origem}</SEARCHPROTOCOL><HOSTAGENT>agt</HOSTAGENT></MPS>"
    End Function

    Private Function Srv(data As String, versao As String) As String
        Return $"<SRV><REVENDA>{Rev}</REVENDA><CLIENTE>CLI</CLIENTE><LEITURA>{data}</LEITURA><HOSTNAME>srv1</HOSTNAME><OS>Linux</OS><ENDERECO>10.0.0.5</ENDERECO><DOMAIN>dom</DOMAIN><MAINVERSION>{versao}</MAINVERSION></SRV>"
    End Function

    <Fact>
    Public Sub InventarioCadastraAtualizaEReativaEquipamento()
        Ciclo("INV_1.xml", Inv("2025-03-10 08:00:00", "10.0.0.1"))
        Assert.Equal("ACME|P100|SN1|10.0.0.1", Valor("SELECT CONCAT_WS('|', f.fabricante, m.modelo, e.numero_serie, e.endereco) FROM equipamento e JOIN modelo m ON m.id = e.id_modelo JOIN fabricante f ON f.id_fabricante = m.id_fabricante"))
        Ciclo("INV_2.xml", Inv("2025-03-09 08:00:00", "10.0.0.9"))
        Ciclo("INV_3.xml", Inv("2025-03-11 08:00:00", "10.0.0.2"))
        ' With the row inactive and deleted, the next newer reading must bring the same row back
        ' as 'a', as the single-row result shows.
        Executa(Banco, "UPDATE equipamento SET ativa = 'i', excluido = 'T'")
        Ciclo("INV_4.xml", Inv("2025-03-12 08:00:00", "10.0.0.3"))
        Assert.Equal("a|10.0.0.3", Valor("SELECT GROUP_CONCAT(CONCAT_WS('|', ativa, endereco)) FROM equipamento"))
        Assert.Equal("10.0.0.1>10.0.0.2,10.0.0.2>10.0.0.3", Valor("SELECT GROUP_CONCAT(CONCAT(endereco_old, '>', endereco_new) ORDER BY data_change) FROM ip_change"))
        Assert.Empty(IO.Directory.GetFiles(Pasta))
    End Sub

    <Fact>
    Public Sub ContadoresGravamDiaLinhasENotificamQueda()
        Ciclo("INV_1.xml", Inv("2025-03-10 07:00:00", "10.0.0.1"))
        Ciclo("CNT_1.xml", Cnt("2025-03-10 08:00:00", "TOTAL", 1000))
        ' Five hours after 08:00 and below 71 % of 1000 (710), so 600 is stored as a new point and
        ' notified as a drop.
        Ciclo("CNT_2.xml", Cnt("2025-03-10 13:00:00", "TOTAL", 600))
        ' The day file sits under Apont\<REVENDA>\<cliente>\<serial>, is named <counter>_<date>,
        ' and must contain the 600 reading.
        Assert.Contains("<VALOR>600</VALOR>", IO.File.ReadAllText(IO.Path.Combine(Apont, Rev, "CLI", "SN1", "TOTAL_2025-03-10.xml")))
        Assert.Equal("1000,600", Valor("SELECT GROUP_CONCAT(contador ORDER BY data) FROM contador"))
        ' The comma join yields one item only if each of the three tables has exactly one row, so
        ' this also rules out duplicates there.
        Assert.Equal("600|600|N", Valor("SELECT GROUP_CONCAT(CONCAT_WS('|', p.contador, r.contador, d.status)) FROM contador_prod p, contador_resumo r, dashboard_update d"))
        Assert.Equal("Queda de Contador|1000|600", Valor("SELECT GROUP_CONCAT(CONCAT_WS('|', n.tipo, c.contador_anterior, c.contador_posterior)) FROM notificacao n JOIN notificacao_contador c ON c.id_notificacao = n.id"))
        Assert.Empty(IO.Directory.GetFiles(Pasta))
    End Sub

    ' Only a reading more than 239 minutes after the last day file of the same counter is a new
    ' point, and a drop below 71 % of it notifies; another counter whose name starts the same
    ' ("TOTAL COLOR") is not the previous reading.
    <Fact>
    Public Sub ContadorRespeita239MinutosE71PorCento()
        Ciclo("INV_1.xml", Inv("2025-03-10 02:00:00", "10.0.0.1"))
        Ciclo("CNT_1.xml", Cnt("2025-03-10 03:00:00", "TOTAL COLOR", 5000))
        ' Had TOTAL COLOR been taken as its previous reading, 1000 would be below 71 % of 5000
        ' (3550) and notify; the zero count below shows it was not.
        Ciclo("CNT_2.xml", Cnt("2025-03-10 08:00:00", "TOTAL", 1000))
        ' Exactly 239 minutes after 08:00, so it is no new point: 500 is neither stored nor
        ' notified.
        Ciclo("CNT_3.xml", Cnt("2025-03-10 11:59:00", "TOTAL", 500))
        ' 240 minutes after 08:00 and exactly 71 % of 1000, so it is stored without a
        ' notification.
        Ciclo("CNT_4.xml", Cnt("2025-03-10 12:00:00", "TOTAL", 710))
        Assert.Equal("0", Valor("SELECT COUNT(*) FROM notificacao"))
        ' 240 minutes after 12:00; 71 % of 710 is 504.1 and 497 falls below it, so the drop is
        ' measured from 710, not 1000.
        Ciclo("CNT_5.xml", Cnt("2025-03-10 16:00:00", "TOTAL", 497))
        Assert.Equal("1000,710,497", Valor("SELECT GROUP_CONCAT(contador ORDER BY data) FROM contador WHERE descricao = 'TOTAL'"))
        Assert.Equal("710|497", Valor("SELECT GROUP_CONCAT(CONCAT_WS('|', contador_anterior, contador_posterior)) FROM notificacao_contador"))
    End Sub

    <Fact>
    Public Sub AgentesCadastraEAtualiza()
        Ciclo("SRV_1.xml", Srv("2025-03-10 08:00:00", "1.0"))
        Ciclo("SRV_2.xml", Srv("2025-03-11 08:00:00", "2.0"))
        ' A single row with the second file's version and date shows the agent was updated in
        ' place.
        Assert.Equal("CLI|srv1|Linux|dom|10.0.0.5|2.0|2025-03-11 08:00:00", Valor("SELECT GROUP_CONCAT(CONCAT_WS('|', cliente, hostname, os, dominio, endereco, mainver, leitura)) FROM agentes"))
        Assert.Empty(IO.Directory.GetFiles(Pasta))
    End Sub

    <Fact>
    Public Sub ArquivoDeOutraRevendaVaiParaInconsist()
        ' Only the REVENDA text changes, so the files sit in this reseller's folder but claim
        ' OUTRA.
        Dim outra As Func(Of String, String) = Function(x) x.Replace("<REVENDA>" & Rev, "<REVENDA>OUTRA")
        Ciclo("INV_1.xml", outra(Inv("2025-03-10 08:00:00", "10.0.0.1")), "CNT_1.xml", outra(Cnt("2025-03-10 08:00:00", "TOTAL", 10)), "SRV_1.xml", outra(Srv("2025-03-10 08:00:00", "1.0")))
        For Each nome In {"INV_1", "CNT_1", "SRV_1"}
            ' The moved name is the original base name, then the reseller the file claims, then
            ' the folder's reseller.
            Assert.True(IO.File.Exists(IO.Path.Combine(Raiz, "INCONSIST", nome & ".OUTRA." & Rev & ".xml")), nome)
        Next
        Assert.Empty(IO.Directory.GetFiles(Pasta))
        Assert.Equal("0", Valor("SELECT (SELECT COUNT(*) FROM equipamento) + (SELECT COUNT(*) FROM agentes)"))
    End Sub

    <Fact>
    Public Sub ClienteInativoOuDesconhecidoEContadorZeroDescartamArquivo()
        ' INATIVO has status 'n' and NINGUEM is not in cliente; both files vanish without creating
        ' equipment.
        Ciclo("INV_1.xml", Inv("2025-03-10 08:00:00", "10.0.0.1", cliente:="INATIVO"), "INV_2.xml", Inv("2025-03-10 08:00:00", "10.0.0.1", cliente:="NINGUEM"))
        Assert.Empty(IO.Directory.GetFiles(Pasta))
        Assert.Equal("0", Valor("SELECT COUNT(*) FROM equipamento"))
        Ciclo("INV_3.xml", Inv("2025-03-10 08:00:00", "10.0.0.1"), "CNT_1.xml", Cnt("2025-03-10 09:00:00", "TOTAL", 0))
        Assert.Empty(IO.Directory.GetFiles(Pasta))
        Assert.Equal("0", Valor("SELECT COUNT(*) FROM contador"))
    End Sub

    ' origem 1 takes no network readings, origem 2 no usb readings.
    <Fact>
    Public Sub OrigemDescartaLeiturasDoOutroProtocolo()
        Ciclo("INV_1.xml", Inv("2025-03-10 08:00:00", "10.0.0.1"))
        Executa(Banco, "UPDATE equipamento SET origem = 1")
        ' Protocol names come in mixed case ('network', 'Network', 'USB', 'usb'), so the match
        ' ignores case.
        Ciclo("INV_2.xml", Inv("2025-03-11 08:00:00", "10.0.0.2", "network"), "CNT_1.xml", Cnt("2025-03-11 08:00:00", "TOTAL", 10, "Network"))
        Executa(Banco, "UPDATE equipamento SET origem = 2")
        Ciclo("INV_3.xml", Inv("2025-03-12 08:00:00", "10.0.0.3", "USB"), "CNT_2.xml", Cnt("2025-03-12 08:00:00", "TOTAL", 20, "usb"))
        Assert.Equal("10.0.0.1|0", Valor("SELECT CONCAT_WS('|', endereco, (SELECT COUNT(*) FROM contador)) FROM equipamento"))
        ' origem is still 2, so network readings are taken: the address moves and one counter is
        ' stored.
        Ciclo("INV_4.xml", Inv("2025-03-13 08:00:00", "10.0.0.4", "network"), "CNT_3.xml", Cnt("2025-03-13 08:00:00", "TOTAL", 30, "network"))
        Assert.Equal("10.0.0.4|1", Valor("SELECT CONCAT_WS('|', endereco, (SELECT COUNT(*) FROM contador)) FROM equipamento"))
        Assert.Empty(IO.Directory.GetFiles(Pasta))
    End Sub

End Class
