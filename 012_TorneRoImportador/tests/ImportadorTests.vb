Imports Xunit

Public Class ImportadorTests

    ' One pass as the service runs it: OnStart builds the in-memory tables and starts the timer,
    ' the pass is called directly, and OnStop stops the timer before it fires.
    Private Class Servico
        Inherits Global.TorneRoImportador.TorneRoImportador
        Sub Passar()
            OnStart(Nothing)
            Rotina()
            OnStop()
        End Sub
    End Class

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with empty folders.
    ''' </summary>
    Private ReadOnly Upload As String = NovaPasta("012-upload")
    Private ReadOnly Storage As String = NovaPasta("012-storage")

    ' Reseller t012rev: client ACME active, VELHA inactive, documents 1 and 2 uploaded.
    Public Sub New()
        RegistroBanco("DOCSERVICE\MPS")
        Registro("DOCSERVICE\MPS", "TorneRoImportadorLocalUpload", Upload, "TorneRoImportadorLocalStorage", Storage)
        NovoBanco("t012rev")
        ' Client 1 is the active ACME and client 2 the inactive VELHA. The two Enviado rows take
        ' ids 1 and 2, matching the _1 and _2 file names.
        Executa("t012rev", "INSERT INTO cliente (nome, status) VALUES ('ACME', 'a'), ('VELHA', 'i'); INSERT INTO fechamento_arq_import (status) VALUES ('Enviado'), ('Enviado')")
    End Sub

    Private Sub Arquivo(nome As String, ParamArray linhas() As String)
        IO.File.WriteAllLines(IO.Path.Combine(Upload, nome), linhas)
    End Sub

    Private Function Doc(id As Integer) As String
        ' Logs are sorted and joined after the status, so a document with no errors reads "status
        ' # ".
        Return Escalar("t012rev", "SELECT CONCAT(status, ' # ', (SELECT IFNULL(GROUP_CONCAT(log ORDER BY log SEPARATOR ' # '), '') FROM fechamento_arq_import_log WHERE doc_id = " & id & ")) FROM fechamento_arq_import WHERE id_fechamento_arq_import = " & id)
    End Function

    Private Sub Equipamento(serial As String, atualizacao As String)
        Executa("t012rev", "INSERT INTO equipamento (numero_serie, cliente_id_cliente, tipo_cad, atualizacao) VALUES ('" & serial & "', 1, 'manual', '" & atualizacao & "')")
    End Sub

    <Fact>
    Public Sub ImportaEquipamentosEGuardaOArquivo()
        Arquivo("t012rev_1.cad", "CLIENTE;FABRICANTE;MODELO;SERIAL", "Acme;HP;LaserJet M404;sn100")
        Call New Servico().Passar()
        ' The client is matched and the serial and model are stored in upper case. The unknown
        ' model and manufacturer are created for the new device.
        Assert.Equal("SN100|a|manual|1|LASERJET M404|HP", Escalar("t012rev", "SELECT CONCAT_WS('|', e.numero_serie, e.ativa, e.tipo_cad, e.cliente_id_cliente, m.modelo, f.fabricante) FROM equipamento e JOIN modelo m ON m.id = e.id_modelo JOIN fabricante f ON f.id_fabricante = m.id_fabricante"))
        Assert.Equal("Processado com Sucesso # ", Doc(1))
        Dim guardado As String = Escalar("t012rev", "SELECT arquivo_download FROM fechamento_arq_import WHERE id_fechamento_arq_import = 1")
        Assert.StartsWith("t012rev/" & Format(Date.Now, "yyyy-MM-dd") & "/t012rev_1_", guardado)
        Assert.True(IO.File.Exists(IO.Path.Combine(Storage, guardado)))
        Assert.Empty(IO.Directory.GetFiles(Upload))
    End Sub

    <Fact>
    Public Sub ImportaContadores()
        Equipamento("SN100", "2024-01-01")
        ' The date is read day first: 02/01/2024 becomes 2 January, as the checks below show.
        Arquivo("t012rev_1.cnt", "CLIENTE;SERIAL;DATA;MONO;COLOR;TOTAL;SCAN", "Acme;sn100;02/01/2024 10:00:00;1000;200;1200;50")
        Call New Servico().Passar()
        For Each tabela As String In {"contador_prod", "contador"}
            ' Each reading writes one row per counter to both tables: TOTAL as life, MONO and
            ' COLOR as print, SCAN as scan.
            Assert.Equal("life=1200 print,scan=50 scan,totalcolor=200 print,totalmono=1000 print", Escalar("t012rev", "SELECT GROUP_CONCAT(CONCAT(descricao, '=', contador, ' ', tipo) ORDER BY descricao) FROM " & tabela & " WHERE data = '2024-01-02 10:00:00'"))
        Next
        Assert.Equal(New Date(2024, 1, 2, 10, 0, 0), Escalar("t012rev", "SELECT atualizacao FROM equipamento"))
        Assert.Equal("Processado com Sucesso # ", Doc(1))
    End Sub

    <Fact>
    Public Sub CadastroComCabecalhoErradoClienteInativoOuSerialRepetido()
        Equipamento("SN100", "2024-01-01")
        ' SERIAL and MODELO are swapped in the header, so the file is rejected with only the
        ' header error and no device is added.
        Arquivo("t012rev_1.cad", "CLIENTE;FABRICANTE;SERIAL;MODELO", "Acme;HP;sn300;X")
        Arquivo("t012rev_2.cad", "CLIENTE;FABRICANTE;MODELO;SERIAL", "Acme;HP;M404;sn100", "Velha;HP;M404;sn200")
        Call New Servico().Passar()
        Assert.Equal(1L, Escalar("t012rev", "SELECT COUNT(*) FROM equipamento"))
        Assert.Equal("Processado com Falha # Cabeçalho da coluna MODELO diferente do esperado.", Doc(1))
        ' Row 2's serial already exists, even though it is for the same client, and row 3's client
        ' is inactive. Each bad row adds its own log line.
        Assert.Equal("Processado com Falha # Erro na linha: 2. Serial (SN100) já cadastrado para cliente ACME # Erro na linha: 3 Coluna: CLIENTE - Cliente (VELHA) desativado.", Doc(2))
    End Sub

    <Fact>
    Public Sub ContadorMenorOuSerialDesconhecido()
        Equipamento("SN100", "2024-01-01")
        Executa("t012rev", "INSERT INTO contador_prod (tipo, descricao, contador, data, cliente_id_cliente, equipamento_id_equipamento) VALUES ('print', 'life', 1500, '2024-01-01', 1, 1)")
        ' The first row's total of 1400 is below the stored life of 1500, and the second names an
        ' unknown serial.
        Arquivo("t012rev_1.cnt", "CLIENTE;SERIAL;DATA;MONO;COLOR;TOTAL;SCAN", "Acme;sn100;02/01/2024;0;0;1400;0", "Acme;sn999;02/01/2024;0;0;10;0")
        Call New Servico().Passar()
        Assert.Equal("1500", Escalar("t012rev", "SELECT GROUP_CONCAT(contador) FROM contador_prod"))
        ' A rejected row writes none of its counters, even the zero ones, to either table.
        Assert.Equal(0L, Escalar("t012rev", "SELECT COUNT(*) FROM contador"))
        Assert.Equal("Processado com Falha # Erro na linha: 2 Contador life(1400) informado é inferior ao utlimo registrado (1500). # Erro na linha: 3 Coluna: SERIAL - Serial (SN999) não cadastrado.", Doc(1))
    End Sub

End Class
