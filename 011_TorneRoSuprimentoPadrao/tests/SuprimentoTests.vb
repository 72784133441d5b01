Imports Xunit

''' <summary>
''' Checks the default-supply service against a scratch root and two databases. gestao holds the
''' material_padrao catalogue, and t011rev is a partner base. Each Rotine pass reads supply XML
''' files dropped in SPL_DATABASE into the catalogue and deletes them. It also copies active, shown
''' catalogue rows into partners that have spl_auto_cad on and whose model lacks an item_padrao row,
''' creating tipo_material, item, compatibilidade and item_padrao rows.
''' </summary>
Public Class SuprimentoTests

    ''' <summary>
    ''' The service reads this scratch folder as DorreLioRoot; it hides the module's source-tree
    ''' Raiz inside this class.
    ''' </summary>
    Private ReadOnly Raiz As String

    ' Partner t011rev (spl_auto_cad on): HP "LaserJet M404" with an active device, and HP "LaserJet
    ' M507" with an active device and a default supply already set up.
    Public Sub New()
        RegistroBanco("DOCSERVICE\MPS")
        Raiz = NovaPasta("011-raiz")
        IO.Directory.CreateDirectory(IO.Path.Combine(Raiz, "SPL_DATABASE"))
        Registro("DOCSERVICE\MPS", "DorreLioRoot", Raiz, "TorneRoSuprimentoPadraoDebug", "False")
        NovoBanco("gestao", "gestao.sql")
        NovoBanco("t011rev")
        Executa("t011rev", "INSERT INTO config (spl_auto_cad) VALUES (1); INSERT INTO cliente (nome) VALUES ('ACME');
            INSERT INTO fabricante (fabricante) VALUES ('HP'); INSERT INTO modelo (id_fabricante, modelo) VALUES (1, 'LaserJet M404'), (1, 'LaserJet M507');
            INSERT INTO equipamento (numero_serie, cliente_id_cliente, id_modelo) VALUES ('SN1', 1, 1), ('SN2', 1, 2);
            INSERT INTO item_padrao (id_tipo_item, id_item, id_modelo, cor) VALUES (9, 9, 2, 'black')")
    End Sub

    Private Sub Catalogo(modelo As String, ativo As Integer, exibir As Integer, cor As String)
        ' Values go in by column position. The catalogue model carries the manufacturer prefix
        ' ("HP LaserJet M404") while the partner's modelo row does not, and the checks still
        ' expect the two to match.
        Executa("gestao", "INSERT INTO material_padrao VALUES ('HP', 'HP " & modelo & "', 'Toner', '" & cor & "', 'CF258A', 3000, " & ativo & ", " & exibir & ")")
    End Sub

    <Fact>
    Public Sub LeituraEntraNoCatalogoUmaVez()
        Dim arquivo As String = IO.Path.Combine(Raiz, "SPL_DATABASE", "HP_HP LASERJET M404_TONER_BLACK.xml")
        ' The same reading is dropped and processed twice; each pass must delete the file, and the
        ' catalogue must still end with one row.
        For vez As Integer = 1 To 2
            IO.File.WriteAllText(arquivo, "<?xml version=""1.0""?><SINF><FABRICANTE>HP</FABRICANTE><MODELO>HP LaserJet M404</MODELO><TIPO>Toner</TIPO><COR>Black</COR><IMPORTADO>False</IMPORTADO></SINF>")
            Call New Global.TorneRoSuprimentoPadrao.TorneRoSuprimentoPadrao().Rotine()
            Assert.False(IO.File.Exists(arquivo))
        Next
        ' A catalogue row made from a reading starts inactive and hidden (0|0) and keeps the XML's
        ' casing.
        Assert.Equal("HP|HP LaserJet M404|Toner|Black|0|0", Escalar("gestao", "SELECT GROUP_CONCAT(CONCAT_WS('|', fabricante, modelo_equipamento, material_tipo, material_cor, ativo, exibir)) FROM material_padrao"))
    End Sub

    <Fact>
    Public Sub ParceiroRecebeSuprimentoPadrao()
        Catalogo("LaserJet M404", 1, 1, "Black")
        Call New Global.TorneRoSuprimentoPadrao.TorneRoSuprimentoPadrao().Rotine()
        Assert.Equal("Toner|Suprimentos|sim", Escalar("t011rev", "SELECT GROUP_CONCAT(CONCAT_WS('|', tipo, grupo, kb)) FROM tipo_material"))
        ' The item stores the colour in lower case, links to manufacturer 1 with quality original,
        ' and gets a material text built from the catalogue fields.
        Assert.Equal("1|black|CF258A|3000|1|original|HP| Toner| CF258A| 3000| original| Black| -", Escalar("t011rev", "SELECT GROUP_CONCAT(CONCAT_WS('|', id_tipo_material, cor, part_number, capacidade, id_fabricante, qualidade, material)) FROM item"))
        Assert.Equal("1|1", Escalar("t011rev", "SELECT GROUP_CONCAT(CONCAT_WS('|', id_item, id_modelo)) FROM compatibilidade"))
        ' Only model 1 gets a new default, because model 2's existing row (id 9) keeps M507 out.
        Assert.Equal("1|1|1|black|HP| Toner| CF258A| 3000| original| black| -", Escalar("t011rev", "SELECT CONCAT_WS('|', id_tipo_item, id_item, id_modelo, cor, nome_tipo_material) FROM item_padrao WHERE id_modelo = 1"))
    End Sub

    ' Inactive or hidden catalogue rows, a model already set up, and a partner without
    ' spl_auto_cad get nothing.
    <Fact>
    Public Sub SemCatalogoAtivoOuJaConfiguradoNadaMuda()
        ' An inactive M404 black, a hidden M404 cyan, and M507, which already has a default
        ' supply: none of these may reach a partner.
        Catalogo("LaserJet M404", 0, 1, "Black")
        Catalogo("LaserJet M404", 1, 0, "Cyan")
        Catalogo("LaserJet M507", 1, 1, "Black")
        ' This partner has spl_auto_cad 0 and no default for M507, so only that flag keeps the
        ' active, shown M507 row out.
        NovoBanco("t011off")
        Executa("t011off", "INSERT INTO config (spl_auto_cad) VALUES (0); INSERT INTO fabricante (fabricante) VALUES ('HP');
            INSERT INTO modelo (id_fabricante, modelo) VALUES (1, 'LaserJet M507'); INSERT INTO equipamento (numero_serie, cliente_id_cliente, id_modelo) VALUES ('SN3', 1, 1)")
        Call New Global.TorneRoSuprimentoPadrao.TorneRoSuprimentoPadrao().Rotine()
        For Each banco As String In {"t011rev", "t011off"}
            Assert.Equal(0L, Escalar(banco, "SELECT (SELECT COUNT(*) FROM item) + (SELECT COUNT(*) FROM compatibilidade) + (SELECT COUNT(*) FROM tipo_material)"))
        Next
        Assert.Equal(1L, Escalar("t011rev", "SELECT COUNT(*) FROM item_padrao"))
    End Sub

End Class
