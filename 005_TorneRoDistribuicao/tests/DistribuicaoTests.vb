Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text
Imports Xunit

''' <summary>
''' Tests drive the distribution service one step at a time over a private work tree. Servico points
''' every root setting into a new folder and lets Config load it. Each test then plants zipped or
''' encrypted inputs in DIST\SENDER or DIST\TEMP\REV_MPS_1, calls one processing sub, and asserts
''' where the outputs land and that the inputs are gone. The Pasta field is the shared state, so
''' Servico must run before Entrada or any path built from Pasta. The Rijndael and Des helpers build
''' inputs in the two cipher formats the assertions expect the service to read back.
''' </summary>
Public Class DistribuicaoTests

    ''' <summary>
    ''' Set by Servico and read by Entrada and the assertions; each test passes its own folder name,
    ''' so no two tests share files.
    ''' </summary>
    Private Pasta As String

    ' Settings for a fresh work tree, then the service's own Config (as OnStart runs it).
    Private Function Servico(nome As String) As Global.TorneRoDistribuicao.TorneRoDistribuicao
        Pasta = NovaPasta(nome)
        ' Every root the service reads (DIST, SVC, PJA, DL, STO) lies under Pasta, so each output
        ' path asserted below can be built from Pasta alone.
        Registro("ALBEBEX\MPS", "TorneRoDistribuicaoDebug", "False", "TorneRoDistribuicaoRoot", Pasta & "/DIST", "TorneRoServiceRoot", Pasta & "/SVC",
                 "PrintJobAccountingRoot", Pasta & "/PJA", "DorreLioRoot", Pasta & "/DL", "StorageRoot", Pasta & "/STO")
        Dim s As New Global.TorneRoDistribuicao.TorneRoDistribuicao
        ' Config must succeed before any _Sub call; asserting it here stops the test at the
        ' settings instead of at a later, less clear path error.
        Assert.True(s.Config())
        Return s
    End Function

    ' A file as an unpacked package leaves it: DIST\TEMP\<package>\<nome>.
    Private Function Entrada(nome As String) As String
        ' CreateDirectory does nothing when the folder already exists, so Entrada can be called
        ' several times in one test.
        Directory.CreateDirectory(Path.Combine(Pasta, "DIST", "TEMP", "REV_MPS_1"))
        Return Path.Combine(Pasta, "DIST", "TEMP", "REV_MPS_1", nome)
    End Function

    ' One INV/CNT line as the agent writes it: Rijndael over UTF-16, key and IV from the placeholders, Base64.
    Private Function Rijndael(texto As String) As String
        ' Rfc2898DeriveBytes hands out successive bytes, so the first GetBytes(16) call gives the
        ' key and the second gives the IV; swapping the calls would swap the values.
        Dim pdb As New Rfc2898DeriveBytes("PASSWORD_PLACEHOLDER", Encoding.ASCII.GetBytes("SALT_PLACEHOLDER"))
        Dim b As Byte() = Encoding.Unicode.GetBytes(texto)
        Return Convert.ToBase64String(New RijndaelManaged().CreateEncryptor(pdb.GetBytes(16), pdb.GetBytes(16)).TransformFinalBlock(b, 0, b.Length))
    End Function

    ' A whole SINF/SRV/PJA file: DES CBC with the placeholder key as key and IV.
    Private Sub Des(arquivo As String, texto As String)
        ' DES needs exactly 8 key bytes, and this 8-character ASCII string gives them; the same
        ' bytes serve as the IV.
        Dim k As Byte() = Encoding.ASCII.GetBytes("CHANGEME")
        Dim b As Byte() = Encoding.UTF8.GetBytes(texto)
        ' The whole file is raw ciphertext with no Base64, unlike the per-line Rijndael records;
        ' the provider's defaults are CBC with PKCS7 padding.
        File.WriteAllBytes(arquivo, New DESCryptoServiceProvider().CreateEncryptor(k, k).TransformFinalBlock(b, 0, b.Length))
    End Sub

    <Fact>
    Public Sub PacotesSaoExtraidosEGuardados()
        Dim s = Servico("t005-zip")
        Dim sender As String = Path.Combine(Pasta, "DIST", "SENDER")
        ' The Using must end before the File.Copy below, because disposing the archive writes its
        ' central directory; copying an open archive would give an unreadable zip.
        Using z = ZipFile.Open(Path.Combine(sender, "REV_MPS_1.zip"), ZipArchiveMode.Create)
            z.CreateEntry("INV_1.mps")
        End Using
        ' SEMTIPO.zip has the same valid content, so only its name, which has no "_", sends it to
        ' ZIP_ERROR.
        File.Copy(Path.Combine(sender, "REV_MPS_1.zip"), Path.Combine(sender, "SEMTIPO.zip"))
        ' Plain text under a .zip name, so extraction fails.
        File.WriteAllText(Path.Combine(sender, "REV_MPS_2.zip"), "corrompido")
        s.Descompactar_Sub()
        Dim hoje As String = Format(Now, "yyyy-MM-dd")
        Assert.True(File.Exists(Path.Combine(Pasta, "DIST", "TEMP", "REV_MPS_1", "INV_1.mps")))
        ' The package name REV_MPS_1 yields the REV\MPS folders, and the stored copy's name gets
        ' "-M-" plus a variable suffix, hence the wildcard.
        Assert.Single(Directory.GetFiles(Path.Combine(Pasta, "STO", "RECEBIDOS", "REV", "MPS", hoje), "REV_MPS_1-M-*.zip"))
        ' A bad archive and a name without "_" (no type) both go to ZIP_ERROR unextracted.
        Assert.Equal(2, Directory.GetFiles(Path.Combine(Pasta, "STO", "RECEBIDOS", "ZIP_ERROR", hoje)).Length)
        ' Every archive leaves SENDER, whether it was extracted, stored or rejected.
        Assert.Empty(Directory.GetFiles(sender))
        ' Only REV_MPS_1 has a TEMP folder; the rejected archives leave none behind.
        Assert.Single(Directory.GetDirectories(Path.Combine(Pasta, "DIST", "TEMP")))
    End Sub

    <Fact>
    Public Sub InventarioGeraUmXmlPorLinha()
        Dim s = Servico("t005-inv")
        Dim inv As String = Entrada("INV_1.mps")
        ' Three records, a line that does not decrypt, and one whose reseller would leave PROC.
        File.WriteAllLines(inv, {Rijndael("REV,CLI,01/05/2024 10:00:00,HP,M1,S1,1,2,OK,L,C,E,H,MONO,LASER"), "QUJDRA==",
                                 Rijndael("REV,CLI,01/05/2024 10:00:00,HP,M1,S2,1,2,OK,L,C,E,H,MONO,LASER,SNMP,AG"),
                                 Rijndael("..,CLI,01/05/2024 10:00:00,HP,M1,S9,1,2,OK,L,C,E,H,MONO,LASER"),
                                 Rijndael("REV,CLI,01/05/2024 10:00:00,HP,M1,S3,1,2,OK,L,C,E,H,MONO,LASER")})
        s.Inventario_Sub()
        Dim xmls As String() = Directory.GetFiles(Path.Combine(Pasta, "SVC", "PROC", "REV"), "INV_*.xml")
        ' Only the three records whose first field is REV produce XML; the undecryptable line and
        ' the ".." line produce none.
        Assert.Equal(3, xmls.Length)
        ' The reading "01/05/2024" is read day first, so it becomes 1 May (2024-05-01). All three
        ' files share this reading, so checking whichever file GetFiles lists first is enough.
        Assert.Equal("2024-05-01 10:00:00", Xml.Linq.XDocument.Load(xmls(0)).Root.Element("LEITURA").Value)
        Assert.Empty(Directory.GetFiles(Path.Combine(Pasta, "SVC"), "*.xml", SearchOption.AllDirectories).Where(Function(f) Not f.Contains("REV")))
        ' The input file is deleted even though some of its lines failed.
        Assert.False(File.Exists(inv))
    End Sub

    <Fact>
    Public Sub ContadoresGeramUmXmlPorLinha()
        Dim s = Servico("t005-cnt")
        Dim cnt As String = Entrada("CNT_1.mps")
        ' The second record stops after the value, without the last two fields of the first, so
        ' those trailing fields are optional.
        File.WriteAllLines(cnt, {Rijndael("REV,CLI,01/05/2024 10:00:00,S1,MONO,total,1500,SNMP,AG"), Rijndael("REV,CLI,01/05/2024 10:00:00,S1,MONO,pb,1200")})
        s.Contadores_Sub()
        Dim xmls As String() = Directory.GetFiles(Path.Combine(Pasta, "SVC", "PROC", "REV"), "CNT_*.xml")
        Assert.Equal(2, xmls.Length)
        ' The file name ends in _<serial>_<counter name> with the name upper-cased ("total"
        ' becomes TOTAL), and VALOR carries the count.
        Assert.Contains(xmls, Function(f) f.EndsWith("_S1_TOTAL.xml") AndAlso Xml.Linq.XDocument.Load(f).Root.Element("VALOR").Value = "1500")
        Assert.False(File.Exists(cnt))
    End Sub

    <Fact>
    Public Sub SuprimentosVaoParaOParceiroNoDorreLio()
        Dim s = Servico("t005-sinf")
        Des(Entrada("SINF_REV_1.mps"), "<SINF>1</SINF>")
        Des(Entrada("SINF_.._2.mps"), "<SINF>2</SINF>")
        s.Suprimentos_Sub()
        ' The segment between the underscores (REV in SINF_REV_1) picks DL\PARTNER\REV; the
        ' content is decrypted and the extension becomes .xml.
        Assert.Equal("<SINF>1</SINF>", File.ReadAllText(Path.Combine(Pasta, "DL", "PARTNER", "REV", "SINF_REV_1.xml")))
        ' Just one SINF_ file remains in the whole tree, the output: both inputs are removed and
        ' the ".." one yields nothing.
        Assert.Single(Directory.GetFiles(Pasta, "SINF_*", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub AgentesVaoParaOProcDaRevenda()
        Dim s = Servico("t005-srv")
        Des(Entrada("SRV_REV-1-2.mps"), "<SRV>1</SRV>")
        Des(Entrada("SRV_..-3-4.mps"), "<SRV>2</SRV>")
        s.Agentes_Sub()
        ' The reseller is the text between "_" and the first "-", and the file keeps its name
        ' apart from the .xml extension.
        Assert.Equal("<SRV>1</SRV>", File.ReadAllText(Path.Combine(Pasta, "SVC", "PROC", "REV", "SRV_REV-1-2.xml")))
        Assert.Single(Directory.GetFiles(Pasta, "SRV_*", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub BilhetagemVaiParaOTempDoPja()
        Dim s = Servico("t005-pja")
        Des(Entrada("PJA_1.cpja"), "<PJA>1</PJA>")
        File.WriteAllText(Entrada("PJA_2.cpja"), "nao cifrado")
        s.Bilhetagem_Sub()
        Assert.Equal("<PJA>1</PJA>", File.ReadAllText(Path.Combine(Pasta, "PJA", "TEMP", "PJA_1.xml")))
        ' The unencrypted PJA_2 fails decryption yet is still removed from DIST, with no output
        ' asserted for it.
        Assert.Empty(Directory.GetFiles(Path.Combine(Pasta, "DIST"), "*.cpja", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub LimpezaApagaPastasSemMps()
        Dim s = Servico("t005-clean")
        ' Only the presence of an .mps file matters to the cleaner, not its content.
        File.WriteAllText(Entrada("INV_1.mps"), "")
        Directory.CreateDirectory(Path.Combine(Pasta, "DIST", "TEMP", "VAZIA", "SUB"))
        ' A package holding only print jobs still has something to process.
        Directory.CreateDirectory(Path.Combine(Pasta, "DIST", "TEMP", "REV_PJA_2"))
        File.WriteAllText(Path.Combine(Pasta, "DIST", "TEMP", "REV_PJA_2", "PJA_2.cpja"), "")
        s.Cleaner_DIST_Sub()
        ' Sorting the names makes the comparison independent of directory listing order; VAZIA,
        ' which holds only an empty subfolder, is gone.
        Assert.Equal({"REV_MPS_1", "REV_PJA_2"}, Directory.GetDirectories(Path.Combine(Pasta, "DIST", "TEMP")).Select(Function(d) Path.GetFileName(d)).OrderBy(Function(d) d))
    End Sub

End Class
