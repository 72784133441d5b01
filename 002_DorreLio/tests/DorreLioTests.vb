Imports System.IO
Imports Xunit

Public Class DorreLioTests

    Const Rev As String = "T002_Rev"
    Const Banco As String = "t002_rev"
    Private ReadOnly Servico As New Global.DorreLio.DorreLio
    ''' <summary>
    ''' Readings are placed relative to six hours ago, so offsets up to 6 stay at or before the time
    ''' the test runs.
    ''' </summary>
    Private ReadOnly Base As Date = Date.Now.AddHours(-6)
    Private Pasta As String

    ' A work folder, the settings pointing at it, and a reseller database with one device
    ' (DEV0001, model 3, stock 7) whose black toner is item 50 (10000 pages, 5 in stock).
    Private Sub Preparar(nome As String)
        Pasta = NovaPasta(nome)
        RegistroBanco("DOCSERVICE\MPS")
        ' The root folder setting points the service at this test's own folder, so each test reads
        ' and writes only its own TEMP, PROC and discard folders.
        Registro("DOCSERVICE\MPS", "DorreLioRoot", Pasta, "DorreLioDebug", "False")
        NovoBanco(Banco)
        Executa(Banco, "INSERT INTO cliente (id_cliente, nome, status) VALUES (1, 'CLIENTE UM', 'a');" &
                "INSERT INTO equipamento (id_equipamento, numero_serie, ativa, cliente_id_cliente, id_modelo, id_estoque) VALUES (10, 'DEV0001', 'a', 1, 3, 7);" &
                "INSERT INTO tipo_material (id_tipo_material, tipo) VALUES (2, 'Toner');" &
                "INSERT INTO item (id_item, id_tipo_material, capacidade) VALUES (50, 2, 10000);" &
                "INSERT INTO item_padrao (id_tipo_item, id_item, id_modelo, cor) VALUES (2, 50, 3, 'Black');" &
                "INSERT INTO estoque_suprimento (id_estoque, id_item, quantidade) VALUES (7, 50, 5);" &
                "INSERT INTO config (peso_hist, peso_prod) VALUES (30, 70)")
        ' LoadConfig runs after the inserts, so it sees the config row with its two weights.
        Servico.LoadConfig()
    End Sub

    ' A raw reading in TEMP, as 005 leaves it, taken "horas" after Base.
    Private Sub Sinf(nome As String, horas As Double, carga As Integer, serial As String, contador As Integer, Optional marca As String = "Brother")
        ' The date is written as dd/MM/yyyy in the invariant culture, so the text does not depend
        ' on the machine's culture settings.
        File.WriteAllText(Path.Combine(Pasta, "TEMP", nome & ".xml"), "<SINF><REVENDA>" & Rev & "</REVENDA><CLIENTE>CLIENTE UM</CLIENTE><ATUALIZACAO>" &
            Base.AddHours(horas).ToString("dd/MM/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "</ATUALIZACAO><MODELO>MX-500</MODELO><FABRICANTE>" & marca &
            "</FABRICANTE><DEVICESERIAL>DEV0001</DEVICESERIAL><SUPPLYTYPE>Toner</SUPPLYTYPE><SUPPLYCOLOR>Black</SUPPLYCOLOR><SUPPLYDESCR>TN-1</SUPPLYDESCR><SUPPLYPAGECOUNTER>" &
            contador & "</SUPPLYPAGECOUNTER><SUPPLYSERIAL>" & serial & "</SUPPLYSERIAL><SUPPLYLOAD>" & carga & "</SUPPLYLOAD></SINF>")
    End Sub

    ' One reading through the first two stages, as one pass runs them.
    Private Sub Le(horas As Double, carga As Integer, serial As String, contador As Integer)
        ' The file name includes the hour offset, so a new reading does not overwrite an earlier
        ' one still in TEMP.
        Sinf("SINF_" & horas, horas, carga, serial, contador)
        Servico.Releitura_SPL_INFO()
        Servico.SuprimentoChip()
    End Sub

    Private Function Arquivos(ParamArray partes() As String) As String()
        ' The search covers subfolders, so Arquivos("PROC") also counts files under the reseller
        ' folder below it.
        Return Directory.GetFiles(Path.Combine(Pasta, Path.Combine(partes)), "*", SearchOption.AllDirectories)
    End Function

    <Fact>
    Public Sub ExecutarLevaPrimeiraLeituraDoTempAoBanco()
        Preparar("002-executar")
        Sinf("SINF_1", 0, 80, "CART-A", 1000)
        Servico.Executar()
        ' The first reading reaches spl_prod with its serial, level and counter, and with coverage
        ' 5.
        Assert.Equal("CART-A|80|1000|5", Escalar(Banco, "SELECT CONCAT(spl_serial,'|',spl_level,'|',spl_last_count,'|',spl_coverage) FROM spl_prod"))
        Assert.Equal(1L, Escalar(Banco, "SELECT COUNT(*) FROM spl_view v JOIN spl_compare c ON c.spl_control_id = v.spl_control_id JOIN spl_control_id i ON i.spl_id = c.spl_control_id"))
        Assert.Empty(Arquivos("PROC"))
    End Sub

    <Fact>
    Public Sub TriagemEsperaLockESeparaForaDaJanelaEContadorZero()
        Preparar("002-triagem")
        Sinf("SINF_A", 0, 80, "CART-A", 1000)
        ' This reading is 213 days before Base, and SINF_C is 54 hours after it. The asserts below
        ' expect both in NAO LIDOS\DATE-TIME.
        Sinf("SINF_B", -24 * 213, 80, "CART-A", 1000)
        Sinf("SINF_C", 54, 80, "CART-A", 1000)
        Sinf("SINF_D", 0, 80, "CART-A", 0)
        File.WriteAllText(Path.Combine(Pasta, "TEMP", "SINF_E.xml"), "<SINF><REVENDA>" & Rev & "</REVENDA></SINF>")
        File.WriteAllText(Path.Combine(Pasta, "TEMP", "LOCK"), "")
        Servico.Releitura_SPL_INFO()
        ' While LOCK exists, the pass moves nothing: the five readings and the LOCK file all stay
        ' in TEMP.
        Assert.Equal(6, Arquivos("TEMP").Length)
        File.Delete(Path.Combine(Pasta, "TEMP", "LOCK"))
        Servico.Releitura_SPL_INFO()
        Assert.Empty(Arquivos("TEMP"))
        ' Only SINF_A reaches PROC. Its name is built from Base's date, the reseller in upper
        ' case, the client, the device serial, the type and the color.
        Assert.Equal(Base.ToString("yyyyMMdd") & "-020-T002_REV-CLIENTE UM-DEV0001-Toner-Black.xml", Path.GetFileName(Arquivos("PROC", Rev).Single))
        Assert.True(File.Exists(Path.Combine(Pasta, "SPL_DATABASE", "BROTHER_MX-500_TONER_BLACK.xml")))
        Assert.Equal(2, Arquivos("NAO LIDOS", "DATE-TIME").Length)
        Assert.Single(Arquivos("NAO LIDOS", "ZERO-COUNTER"))
        Assert.StartsWith("SINF_E.", Path.GetFileName(Arquivos("NAO LIDOS", "ERROR").Single))
    End Sub

    <Fact>
    Public Sub Carga100SoValeNaSegundaLeituraUmaHoraDepois()
        Preparar("002-carga100")
        Sinf("SINF_K1", 0, 100, "K-1", 2000, "Kyocera")
        Sinf("SINF_K2", 0.5, 100, "K-1", 2100, "Kyocera")
        Sinf("SINF_K3", 2, 100, "K-1", 2150, "Kyocera")
        Servico.Releitura_SPL_INFO()
        ' The two full-load readings at 0 h and 0.5 h are discarded, while the one at 2 h goes on
        ' to PROC.
        Assert.Equal({"SINF_K1.xml", "SINF_K2.xml"}, Arquivos("Descartadas").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Single(Arquivos("PROC", Rev))
        Sinf("SINF_K4", 3, 90, "K-1", 2200, "Kyocera")
        Servico.Releitura_SPL_INFO()
        Assert.Empty(Arquivos("Carga_100"))
    End Sub

    <Fact>
    Public Sub QuedaDeNivelRegra30MinutosETrocaComDebitoDeEstoque()
        Preparar("002-regras")
        ' With one unit in stock, the first change debits it to 0, and the later change at 6 h
        ' finds none.
        Executa(Banco, "UPDATE estoque_suprimento SET quantidade = 1")
        Sinf("SINF_0", 0, 80, "CART-A", 1000)
        Sinf("SINF_1", 1, 75, "CART-A", 1200)
        Le(2, 70, "CART-A", 1400)
        ' Coverage traced through Cobertura: 10000 / 100 = 100 per level. Levels 80 to 70 give
        ' 1000, and 1000 * 0.05 = 50. Over 1400 - 1000 = 400 pages, that is 50 / 400 * 100 = 12.5.
        Assert.Equal("70|400|12.5", Escalar(Banco, "SELECT CONCAT(spl_level,'|',spl_printed_pages,'|',spl_coverage) FROM spl_compare"))
        Assert.Equal(3L, Escalar(Banco, "SELECT COUNT(*) FROM spl_view"))
        ' This drop to 60 arrives 15 minutes after the previous reading. The asserts expect
        ' spl_prod to keep level 70 and PROC to end up empty.
        Le(2.25, 60, "CART-A", 1500)
        Assert.Equal(70, Escalar(Banco, "SELECT spl_level FROM spl_prod"))
        Assert.Empty(Arquivos("PROC"))
        Dim Controle As Object = Escalar(Banco, "SELECT spl_control_id FROM spl_compare")
        ' A new serial at level 100 records a change with origem 'sim', pre 1 and pos 0. Both
        ' spl_compare and spl_prod switch to CART-B under a new control id.
        Le(4, 100, "CART-B", 1500)
        Assert.Equal("sim|1|0|0|1", Escalar(Banco, "SELECT CONCAT(origem,'|',pre_debito,'|',pos_debito,'|',(SELECT quantidade FROM estoque_suprimento),'|',(SELECT COUNT(*) FROM spl_last_change)) FROM spl_change"))
        Assert.Equal("CART-B|100|CART-B|100", Escalar(Banco, "SELECT CONCAT(c.spl_serial,'|',c.spl_level,'|',p.spl_serial,'|',p.spl_level) FROM spl_compare c, spl_prod p WHERE c.spl_control_id = p.spl_control_id"))
        Assert.NotEqual(Controle, Escalar(Banco, "SELECT spl_control_id FROM spl_compare"))
        Le(5, 40, "CART-B", 2000)
        Le(6, 100, "CART-C", 2100)
        ' With stock at 0, the change to CART-C is recorded with origem 'nao', and the quantity
        ' stays 0.
        Assert.Equal("nao|0", Escalar(Banco, "SELECT CONCAT(origem,'|',(SELECT quantidade FROM estoque_suprimento)) FROM spl_change ORDER BY id DESC LIMIT 1"))
    End Sub

    ' A change that can't be recorded gives its unit back, and the kept reading debits once when
    ' it is recorded on the next pass.
    <Fact>
    Public Sub TrocaNaoRegistradaDevolveOEstoque()
        Preparar("002-troca")
        Le(0, 40, "CART-A", 1000)
        ' Without the spl_change table, the INSERT in Registra_Troca throws and that call returns
        ' False.
        Executa(Banco, "RENAME TABLE spl_change TO spl_change_off")
        Le(1, 100, "CART-B", 1100)
        Executa(Banco, "RENAME TABLE spl_change_off TO spl_change")
        ' This pass records the kept change once: 5 before, 4 after, and 4 left in stock.
        Servico.SuprimentoChip()
        Assert.Equal("sim|5|4|4", Escalar(Banco, "SELECT CONCAT(origem,'|',pre_debito,'|',pos_debito,'|',(SELECT quantidade FROM estoque_suprimento)) FROM spl_change"))
    End Sub

    ' 2.5 per level over 10 levels is 1.25 g over 400 pages.
    <Fact>
    Public Sub CoberturaComCapacidadeForaDasCentenas()
        Preparar("002-cobertura")
        Executa(Banco, "UPDATE item SET capacidade = 250")
        Sinf("SINF_0", 0, 80, "CART-A", 1000)
        Le(2, 70, "CART-A", 1400)
        ' 1.25 / 400 * 100 = 0.3125, read back here as 0.31. Cobertura_Old would round 2.5 per
        ' level to 2 and give 0.25 instead.
        Assert.Equal("0.31", Escalar(Banco, "SELECT CONCAT(spl_coverage) FROM spl_compare"))
    End Sub

    <Fact>
    Public Sub VolumetriaSoPelosArquivosVol()
        Preparar("002-vol")
        Executa(Banco, "UPDATE equipamento SET volumetria = 1")
        Sinf("SINF_V", 0, 60, "V-1", 3000)
        Servico.Releitura_SPL_INFO()
        Dim Arquivo As String = Arquivos("PROC", Rev).Single
        ' The copy with the .vol extension sits beside the reading in PROC. This is the file that
        ' SuprimentoProducao loads later.
        File.Copy(Arquivo, Path.ChangeExtension(Arquivo, ".vol"))
        Servico.SuprimentoChip()
        ' For a device with volumetria set, SuprimentoChip moves the reading to
        ' Descartadas\VOLUMETRIA and writes nothing to spl_prod.
        Assert.Single(Arquivos("Descartadas", "VOLUMETRIA"))
        Assert.Equal(0L, Escalar(Banco, "SELECT COUNT(*) FROM spl_prod"))
        Servico.SuprimentoProducao()
        Assert.Equal("V-1|60", Escalar(Banco, "SELECT CONCAT(spl_serial,'|',spl_level) FROM spl_prod"))
        Assert.Empty(Arquivos("PROC"))
    End Sub

End Class
