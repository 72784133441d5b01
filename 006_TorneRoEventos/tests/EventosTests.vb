Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text
Imports Xunit

''' <summary>
''' Tests run the events service from start to stop against a fresh reseller database and a
''' temporary Receive folder. Preparar must come first: it sets Pasta, writes the settings and
''' creates client CLI with devices S1 and S2. Evtz then writes packages into Receive, and the
''' nested Servico starts the service in its constructor and stops it on Dispose, so each Using
''' block is one full service lifetime around Rotina. Assertions count eventos rows and check that
''' no files remain.
''' </summary>
Public Class EventosTests

    Private Const Banco As String = "t006evt"
    Private Pasta As String

    ' The service as started: OnStart builds the event table and the timers; Dispose runs OnStop.
    Private Class Servico
        Inherits Global.TorneRoEventos.TorneRoEventos
        Sub New()
            ' OnStart is protected, so only a subclass can call it; the start arguments are not
            ' used here, hence Nothing.
            OnStart(Nothing)
        End Sub
        Protected Overrides Sub Dispose(disposing As Boolean)
            ' OnStop runs before the base Dispose so the service stops while its component is
            ' still intact.
            OnStop()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    ' Settings, work folders and the reseller database with one active client (CLI) and device (S1).
    Private Sub Preparar(nome As String)
        Pasta = NovaPasta(nome)
        RegistroBanco("ALBEBEX\MPS")
        Registro("ALBEBEX\MPS", "TorneRoEventosReceive", Pasta & "/Receive", "TorneRoEventosRoot", Pasta & "/Root", "TorneRoEventosDebug", "True")
        Directory.CreateDirectory(Pasta & "/Receive")
        NovoBanco(Banco)
        ' S1 and S2 are inserted in that order; the filters below take S1 as id_equipamento 1.
        Executa(Banco, "INSERT INTO cliente (nome) VALUES ('CLI'); INSERT INTO equipamento (numero_serie, cliente_id_cliente) VALUES ('S1', 1), ('S2', 1)")
    End Sub

    ' An .evtz as the agent sends it: a zip holding <entrada>, the event XML encrypted with DES, key and IV taken from the key string as Cripto takes them.
    Private Sub Evtz(entrada As String, serial As String, ParamArray descricoes() As String)
        Dim x As String = "<EVT><CLIENTE>CLI</CLIENTE><SERIAL>" & serial & "</SERIAL><LEITURA>2024-05-01 10:00:00</LEITURA><EVENTOS>" & descricoes.Length & "</EVENTOS>"
        For i As Integer = 1 To descricoes.Length
            ' The 1-based index fills the tag suffix and the severity, group and code values, so
            ' the second event has code 2; TIMER "10:00:0{0}" is a valid time only up to 9 events.
            x &= String.Format("<SEVERITY_{0}>{0}</SEVERITY_{0}><GROUP_{0}>{0}</GROUP_{0}><CODE_{0}>{0}</CODE_{0}><DESCRIPTION_{0}>{1}</DESCRIPTION_{0}><TIMER_{0}>10:00:0{0}</TIMER_{0}>", i, descricoes(i - 1))
        Next
        ' Left takes the first 8 characters, as Cripto.DecryptFile does, so key and IV match what
        ' the service decrypts with.
        Dim k As Byte() = Encoding.ASCII.GetBytes(Left("<CHAVE_CRIPTO>", 8))
        Dim b As Byte() = Encoding.UTF8.GetBytes(x & "</EVT>")
        Dim c As Byte() = New DESCryptoServiceProvider().CreateEncryptor(k, k).TransformFinalBlock(b, 0, b.Length)
        ' The single entry is named like the inner .evtc file; Using closes the entry stream and
        ' then the archive before Rotina reads it.
        Using z = ZipFile.Open(Path.Combine(Pasta, "Receive", entrada & ".evtz"), ZipArchiveMode.Create), s = z.CreateEntry(entrada).Open()
            s.Write(c, 0, c.Length)
        End Using
    End Sub

    Private Function Eventos(Optional filtro As String = "1") As Integer
        ' The default filter "1" makes the clause WHERE 1, which counts every row.
        Return CInt(Escalar(Banco, "SELECT COUNT(*) FROM eventos WHERE " & filtro))
    End Function

    <Fact>
    Public Sub EvtzChegaAoBanco()
        Preparar("t006-evtz")
        Evtz("T006EVT_S1_1.evtc", "S1", "Toner baixo", " ")
        Using s As New Servico
            s.Rotina()
        End Using
        Assert.Equal(2, Eventos("id_equipamento=1"))
        Assert.Equal("Não Informado", Escalar(Banco, "SELECT descr FROM eventos WHERE code=2"))
        Assert.Empty(Directory.GetFiles(Pasta, "*.*", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub NoEvtLimpaESerialDesconhecidoNaoGrava()
        Preparar("t006-noevt")
        ' Three earlier rows, two on S1 and one on S2, so the clearing asserted below is visible.
        Executa(Banco, "INSERT INTO eventos (id_cliente, id_equipamento, data_proc) VALUES (1, 1, NOW()), (1, 1, NOW()), (1, 2, NOW())")
        Evtz("T006EVT_S1_2.evtc", "S1", "NO-EVT")
        Evtz("T006EVT_S2_2.evtc", "S2")
        ' S9 has no device row, so its events must not be written.
        Evtz("T006EVT_S9_1.evtc", "S9", "Toner baixo")
        Using s As New Servico
            s.Rotina()
        End Using
        Assert.Equal(0, Eventos("id_equipamento=1"))
        ' EVENTOS 0 clears S2's row as well.
        Assert.Equal(0, Eventos())
        Assert.Empty(Directory.GetFiles(Pasta, "*.xml", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub NomesInvalidosSaoDescartados()
        Preparar("t006-nomes")
        Evtz("SEMSERIAL.evtc", "S1", "Toner baixo")
        ' One name has no "_" and so no serial part; the other has ".." where the reseller part
        ' would be.
        Evtz(".._S1.evtc", "S1", "Toner baixo")
        Using s As New Servico
            s.Rotina()
        End Using
        Assert.Equal(0, Eventos())
        Assert.Empty(Directory.GetFiles(Pasta, "*.*", SearchOption.AllDirectories))
        Assert.Empty(Directory.GetDirectories(Path.Combine(Pasta, "Root", "PROC")))
    End Sub

    <Fact>
    Public Sub LimpezaApagaEventosProcessadosHaMaisDeUmDia()
        Preparar("t006-clear")
        Directory.CreateDirectory(Path.Combine(Pasta, "Root", "PROC", "T006EVT"))
        Executa(Banco, "INSERT INTO eventos (id_cliente, id_equipamento, data_proc) VALUES (1, 1, NOW() - INTERVAL 2 DAY), (1, 1, NOW() - INTERVAL 1 HOUR)")
        Using s As New Servico
            ' ClearLogs is called directly, without Rotina, so LoadConfig must run first to load
            ' the settings it uses.
            s.LoadConfig()
            s.ClearLogs()
        End Using
        ' The row two days old is deleted and the one an hour old is kept.
        Assert.Equal(1, Eventos("data_proc > NOW() - INTERVAL 1 DAY"))
        Assert.Equal(1, Eventos())
    End Sub

End Class
