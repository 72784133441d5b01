' A Windows service that, every five seconds, reloads its settings from the registry and pushes
' agent event files through a fixed pipeline. The pipeline moves .evtz files from the receive
' folder to Temp\Zip on the processing disk, extracts them as zip archives into Temp\Zip\Cript,
' and decrypts the .evtc files there into PROC\<client>\<serial> as .xml. It then loads each
' client's XML files into the eventos table of a MySQL database named after the lowercased client
' folder. Each stage rescans its own folder, so files left in place, such as ones still locked by
' the sender, are handled by a later cycle. A second timer purges rows processed more than a day
' earlier, and each timer handler disables its own timer while it runs so that a new cycle does
' not start during one in progress.
Imports MySql.Data.MySqlClient
Imports System.ServiceProcess.ServiceBase
Imports System.IO
Imports System.Xml

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class TorneRoEventos
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Ciclo drives Rotina and Ciclo_Clear drives ClearLogs. Both are System.Timers.Timer, so their
    ''' handlers run on thread-pool threads independently of each other.
    ''' </summary>
    Private Ciclo As New System.Timers.Timer
    Private Ciclo_Clear As New System.Timers.Timer
    ''' <summary>
    ''' Filled by LoadConfig at the start of every Rotina cycle; ClearLogs reads these fields
    ''' without reloading them.
    ''' </summary>
    Private SGDB, sgdbUser, sgdbSenha, localEvtz, discProc As String
    Private GravarTrace As Boolean
    ''' <summary>
    ''' Shared by dbOp across every XML file of one client, which all run over the single connection
    ''' CONN.
    ''' </summary>
    Private DR As MySqlDataReader
    Private CMD As MySqlCommand
    Private CONN As New MySqlConnection
    ''' <summary>
    ''' The schema is built once in OnStart and its rows are cleared for each XML file in dbOp, so
    ''' it only ever holds the events of the file being processed; Coluna and Registro are reused
    ''' for each column and row.
    ''' </summary>
    Private Metadados As DataTable
    Private Coluna As DataColumn
    Private Registro As DataRow
    ''' <summary>
    ''' Kept separate from the CONN objects so the purge, running on its own timer thread, does not
    ''' share the connection that dbOp is using.
    ''' </summary>
    Private DR_Clear As MySqlDataReader
    Private CMD_Clear As MySqlCommand
    Private CONN_Clear As New MySqlConnection
    ''' <summary>
    ''' Builds the Metadados schema before any timer is enabled, because the first Rotina cycle may
    ''' already need it in dbOp.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        TraceLog("TorneRoEventos", "Iniciando serviço...", True)
        Metadados = New DataTable
        Coluna = New DataColumn
        ' The first five columns are Int32 to take the CInt values that dbOp reads; TIME and
        ' DESCRIPTION stay strings, as read from the XML.
        Coluna.DataType = Type.GetType("System.Int32")
        Coluna.ColumnName = "ID_CLIENTE"
        Metadados.Columns.Add(Coluna)
        Coluna = New DataColumn
        Coluna.DataType = Type.GetType("System.Int32")
        Coluna.ColumnName = "ID_DEVICE"
        Metadados.Columns.Add(Coluna)
        Coluna = New DataColumn
        Coluna.DataType = Type.GetType("System.Int32")
        Coluna.ColumnName = "SEVERITY"
        Metadados.Columns.Add(Coluna)
        Coluna = New DataColumn
        Coluna.DataType = Type.GetType("System.Int32")
        Coluna.ColumnName = "GROUP"
        Metadados.Columns.Add(Coluna)
        Coluna = New DataColumn
        Coluna.DataType = Type.GetType("System.Int32")
        Coluna.ColumnName = "CODE"
        Metadados.Columns.Add(Coluna)
        Coluna = New DataColumn
        Coluna.DataType = Type.GetType("System.String")
        Coluna.ColumnName = "TIME"
        Metadados.Columns.Add(Coluna)
        Coluna = New DataColumn
        Coluna.DataType = Type.GetType("System.String")
        Coluna.ColumnName = "DESCRIPTION"
        Metadados.Columns.Add(Coluna)
        Metadados.Clear()
        ' 5000 ms is 5 s, and the first Rotina runs 5 s after start rather than immediately.
        Ciclo.Interval = 5000
        ' Elapsed supplies a sender and event arguments, while Rotina takes none; VB's relaxed
        ' delegate conversion allows this.
        AddHandler Ciclo.Elapsed, AddressOf Me.Rotina
        Ciclo.Enabled = True
        Ciclo_Clear.Interval = 1800000 '1800000/60/1000 =30 min
        ' The first purge comes thirty minutes after start. If configuration has not been loaded
        ' by then, discProc is Nothing and the folder scan throws inside ClearLogs' own Try.
        AddHandler Ciclo_Clear.Elapsed, AddressOf Me.ClearLogs
        Ciclo_Clear.Enabled = True
        TraceLog("TorneRoEventos", "Serviço iniciado!!", True)
    End Sub

    Protected Overrides Sub OnStop()
        TraceLog("TorneRoEventos", "Finalizando serviço...", True)
        ' Stop only prevents further Elapsed events; it does not wait for a handler that is
        ' already running.
        Ciclo.Stop()
        Ciclo.Dispose()
        Ciclo_Clear.Stop()
        Ciclo_Clear.Dispose()
        TraceLog("TorneRoEventos", "Serviço finalizado!", True)
    End Sub
    ''' <summary>
    ''' Called at the start of every cycle, so registry edits take effect on the next cycle without
    ''' restarting the service.
    ''' </summary>
    Function LoadConfig() As Boolean
        TraceLog("TorneRoEventos", "Carregando configurações...", True)
        Try
            ' GetValue returns the default "0" when the value is missing and Nothing when the key
            ' itself is missing. Neither case is checked here, so later folder or database steps
            ' fail inside Rotina's Try instead.
            SGDB = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "DatabaseServer", "0")
            sgdbUser = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "DatabaseUser", "0")
            sgdbSenha = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "DatabasePass", "0")
            localEvtz = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "TorneRoEventosReceive", "0")
            discProc = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "TorneRoEventosRoot", "0")
            ' The registry value is converted implicitly to Boolean; a value that cannot be
            ' converted throws, LoadConfig returns False and Rotina skips the cycle.
            GravarTrace = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "TorneRoEventosDebug", False)
            TraceLog("TorneRoEventos", "SGDB: " & SGDB, True)
            TraceLog("TorneRoEventos", "USER: " & sgdbUser, True)
            TraceLog("TorneRoEventos", "PSW: ********", True)
            TraceLog("TorneRoEventos", "Local Eventos: " & localEvtz, True)
            TraceLog("TorneRoEventos", "Disco Processamento: " & discProc, True)
            TraceLog("TorneRoEventos", "Gravar Logs: " & GravarTrace, True)
            TraceLog("TorneRoEventos", "Configurações OK!", True)
            Return True
        Catch ex As Exception
            TraceLog("TorneRoEventos", "Falha ao carregar configurações. " & ex.Message, True)
            Return False
        End Try
    End Function

    'Esta rotina para carregar as configurações não está mais sendo utilizada, pois os parâmetros estão no registro do Windows.
    Function LoadConfigOld() As Boolean
        TraceLog("TorneRoEventos", "Carregando configurações...", True)
        Try
            Dim Cfg As XmlDocument
            ' When the file is missing, writes a template with placeholder values and returns
            ' False, so a caller would skip work until the file has been edited.
            If File.Exists(My.Application.Info.DirectoryPath & "\TorneRoEventosConfig.xml").Equals(False) Then
                Dim Ts As New XmlTextWriter(My.Application.Info.DirectoryPath & "\TorneRoEventosConfig.xml", Nothing)
                Ts.WriteStartDocument()
                Ts.Formatting = Formatting.Indented
                Ts.WriteStartElement("CONFIG")
                Ts.WriteElementString("SGDB", "init")
                Ts.WriteElementString("USER", "sgdbUser")
                Ts.WriteElementString("PSW", "sgdbPsw")
                Ts.WriteElementString("LOCALEVTZ", "PastaChegada")
                Ts.WriteElementString("DISCPROC", "PastaProcessamento")
                Ts.WriteElementString("TRACE", False)
                Ts.WriteEndElement()
                Ts.Close()
                TraceLog("TorneRoEventos", "Ajuste as configurações do serviço!", True)
                Return False
            End If
            Cfg = New XmlDocument
            Cfg.Load(My.Application.Info.DirectoryPath & "\TorneRoEventosConfig.xml")
            SGDB = Cfg.SelectSingleNode("CONFIG").SelectSingleNode("SGDB").InnerText
            ' The "init" placeholder still being present means the template has not been edited.
            If SGDB.Equals("init") Then
                TraceLog("TorneRoEventos", "Ajuste as configurações do serviço!", True)
                Return False
            End If
            sgdbUser = Cfg.SelectSingleNode("CONFIG").SelectSingleNode("USER").InnerText
            sgdbSenha = Cfg.SelectSingleNode("CONFIG").SelectSingleNode("PSW").InnerText
            ' GetFullPath resolves a relative folder against the process's current directory.
            localEvtz = Path.GetFullPath(Cfg.SelectSingleNode("CONFIG").SelectSingleNode("LOCALEVTZ").InnerText)
            discProc = Path.GetFullPath(Cfg.SelectSingleNode("CONFIG").SelectSingleNode("DISCPROC").InnerText)
            GravarTrace = Cfg.SelectSingleNode("CONFIG").SelectSingleNode("TRACE").InnerText
            TraceLog("TorneRoEventos", "SGDB: " & SGDB, True)
            TraceLog("TorneRoEventos", "USER: " & sgdbUser, True)
            TraceLog("TorneRoEventos", "PSW: ********", True)
            TraceLog("TorneRoEventos", "Local Eventos: " & localEvtz, True)
            TraceLog("TorneRoEventos", "Disco Processamento: " & discProc, True)
            TraceLog("TorneRoEventos", "Gravar Logs: " & GravarTrace, True)
            TraceLog("TorneRoEventos", "Configurações OK!", True)
            Return True
        Catch ex As Exception
            TraceLog("TorneRoEventos", "Falha ao carregar configurações. " & ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' TraceWrite True always writes. Callers pass GravarTrace for detail lines and True for start,
    ''' stop and configuration lines. Each ServiceName gets its own file, so the purge writes to
    ''' TorneRoEventosClear.txt. Any I/O error is swallowed, so logging never stops a cycle.
    ''' </summary>
    Sub TraceLog(ServiceName As String, TraceInfo As String, TraceWrite As Boolean)
        Dim LogFileName As String = ServiceName & ".txt"
        ' Example line: "2024-01-02 13:45:07:123 - Serviço iniciado!!", with a colon before the
        ' milliseconds.
        Dim LogInfo As String = Format(Date.Now, "yyyy-MM-dd HH:mm:ss:fff") & " - " & TraceInfo
        If TraceWrite.Equals(True) Then
            Try
                ' Logs live under the application folder, not under discProc, so logging still
                ' works when configuration fails to load.
                If Directory.Exists(My.Application.Info.DirectoryPath & "\Logs\TorneRoEventos\").Equals(False) Then
                    Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\Logs\TorneRoEventos\")
                End If
                Dim sw As StreamWriter
                If File.Exists(My.Application.Info.DirectoryPath & "\Logs\TorneRoEventos\" & LogFileName).Equals(True) Then
                    Dim log As New FileInfo(My.Application.Info.DirectoryPath & "\Logs\TorneRoEventos\" & LogFileName)
                    ' When the file exceeds 20480000 bytes (about 19.5 MiB), the whole file is
                    ' deleted rather than rotated, and earlier lines are lost.
                    If (log.Length > 20480000) Then log.Delete()
                End If
                ' Creates an empty file first, so the append below always opens an existing file.
                If File.Exists(My.Application.Info.DirectoryPath & "\Logs\TorneRoEventos\" & LogFileName).Equals(False) Then
                    sw = New StreamWriter(My.Application.Info.DirectoryPath & "\Logs\TorneRoEventos\" & LogFileName)
                    sw.Close()
                End If
                If File.Exists(My.Application.Info.DirectoryPath & "\Logs\TorneRoEventos\" & LogFileName) Then
                    sw = New StreamWriter(My.Application.Info.DirectoryPath & "\Logs\TorneRoEventos\" & LogFileName, True)
                    sw.WriteLine(LogInfo)
                    sw.Close()
                End If
            Catch ex As Exception
                'Nada a fazer
            End Try
        End If
    End Sub

    Sub Rotina()
        TraceLog("TorneRoEventos", "Iniciando rotina...", GravarTrace)
        ' Re-enabling at the end restarts the 5 s count, so the interval runs from the end of one
        ' cycle to the start of the next, not from start to start.
        Ciclo.Enabled = False
        ' On a configuration failure the timer is restored and the cycle is skipped, so loading is
        ' retried every 5 s.
        If LoadConfig().Equals(False) Then Ciclo.Enabled = True : Exit Sub
        Try
            ' Recreated every cycle so the scans below do not throw on a first run or after the
            ' folders are removed. The receive folder is not created, so if it is missing the scan
            ' throws and the whole cycle ends in the catch.
            If Directory.Exists(discProc & "\PROC").Equals(False) Then Directory.CreateDirectory(discProc & "\PROC")
            If Directory.Exists(discProc & "\Temp\Zip").Equals(False) Then Directory.CreateDirectory(discProc & "\Temp\Zip")
            If Directory.Exists(discProc & "\Temp\Zip\Cript").Equals(False) Then Directory.CreateDirectory(discProc & "\Temp\Zip\Cript")

            'Validando se há arquivos na pasta de leitura
            TraceLog("TorneRoEventos", "Buscando por arquivos recebidos dos agentes '.evtz' em " & localEvtz, GravarTrace)
            Dim MvFiles As New ArrayList
            MvFiles.Clear()
            MvFiles.AddRange(Directory.GetFiles(localEvtz, "*.evtz"))
            ' Sorting makes each stage handle its files in name order.
            MvFiles.Sort()
            MoveFiles(MvFiles)

            'Validando se há arquivos .evtz no disco de processamento
            TraceLog("TorneRoEventos", "Buscando arquivos para descompactar em " & discProc & "\Temp\Zip", GravarTrace)
            Dim DecF As New ArrayList
            DecF.Clear()
            DecF.AddRange(Directory.GetFiles(discProc & "\Temp\Zip", "*.evtz"))
            DecF.Sort()
            Descompactando(DecF)

            'Validando se há arquivos .evtc no disco de processamento
            TraceLog("TorneRoEventos", "Buscando arquivos para descriptografar em " & discProc & "\Temp\Zip\Cript", GravarTrace)
            Dim DecysF As New ArrayList
            DecysF.Clear()
            DecysF.AddRange(Directory.GetFiles(discProc & "\Temp\Zip\Cript", "*.evtc"))
            DecysF.Sort()
            Descriptografando(DecysF)

            'Buscando por diretórios com eventos para processar
            TraceLog("TorneRoEventos", "Iniciando processamento de leituras em " & discProc & "\PROC", GravarTrace)
            Dim Folders As New ArrayList
            Folders.Clear()
            Dim Dir As String
            For Each Dir In Directory.GetDirectories(discProc & "\PROC")
                ' Keeps the last path segment as the client folder name, e.g. "D:\Proc\PROC\loja"
                ' gives "loja".
                Dim Arr() As String = Dir.Split("\"c, "/"c)
                Folders.Add(Arr(Arr.Count - 1))
            Next
            ProcessaLeituras(Folders)
            TraceLog("TorneRoEventos", "Rotina finalizada!", GravarTrace)
            TraceLog("TorneRoEventos", "", GravarTrace)
        Catch ex As Exception
            TraceLog("TorneRoEventos", "Falha na execução da rotina. " & ex.Message, GravarTrace)
            TraceLog("TorneRoEventos", "", GravarTrace)
        End Try
        Ciclo.Enabled = True
    End Sub

    ''' <summary>
    ''' Returns True whenever an exclusive read open fails. That covers a file still held by another
    ''' process, but also a missing file or denied access, so such files stay in the receive folder
    ''' for the next cycle.
    ''' </summary>
    Function isLocked(arquivo As String) As Boolean
        Dim file As New FileInfo(arquivo)
        Try
            Using stream As FileStream = file.Open(FileMode.Open, IO.FileAccess.Read, FileShare.None)
                stream.Close()
            End Using
        Catch ex As Exception
            Return True
        End Try
        Return False
    End Function
    Sub MoveFiles(mFiles As ArrayList)
        If mFiles.Count.Equals(0) Then
            TraceLog("TorneRoEventos", "Nenhum novo arquivo recebido.", GravarTrace)
            Exit Sub
        End If
        TraceLog("TorneRoEventos", "Identificado " & mFiles.Count & " novos arquivos recebidos.", GravarTrace)
        Try
            TraceLog("TorneRoEventos", "Movendo arquivos para disco de processamento " & discProc, GravarTrace)
            For Each file In mFiles
                If isLocked(file).Equals(False) Then
                    Try
                        TraceLog("TorneRoEventos", "Movendo " & file & " para " & discProc & "\Temp\Zip", GravarTrace)
                        ' Overwrite is True, so a file with the same name already in Temp\Zip is
                        ' replaced.
                        My.Computer.FileSystem.MoveFile(file, discProc & "\Temp\Zip\" & Path.GetFileName(file), True)
                        TraceLog("TorneRoEventos", "OK!", GravarTrace)
                    Catch ex As Exception
                        TraceLog("TorneRoEventos", "Falha ao mover arquivo. " & ex.Message, GravarTrace)
                    End Try
                End If
            Next
        Catch ex As Exception
            TraceLog("TorneRoEventos", "Falha na execução de MoveFiles(). " & ex.Message, GravarTrace)
        End Try
        ' Empties the caller's list; Rotina builds new lists each cycle.
        mFiles.Clear()
    End Sub

    Sub Descompactando(dFiles As ArrayList)
        If dFiles.Count.Equals(0) Then
            TraceLog("TorneRoEventos", "Nenhum arquivo para descompactar.", GravarTrace)
            Exit Sub
        End If
        TraceLog("TorneRoEventos", "Identificado " & dFiles.Count & " arquivos para descompactar.", GravarTrace)
        Try
            TraceLog("TorneRoEventos", "Inciando processo de descompactação...", GravarTrace)
            For Each file In dFiles
                Try
                    TraceLog("TorneRoEventos", "Descompactando " & file, GravarTrace)
                    ' Extracts into the sibling Cript folder, Temp\Zip\Cript, which is the folder
                    ' Descriptografando scans. This overload throws if an entry's file already
                    ' exists there, and any entries extracted before the failure remain.
                    System.IO.Compression.ZipFile.ExtractToDirectory(file, Path.GetDirectoryName(file) & "\Cript")
                    TraceLog("TorneRoEventos", "Descompactação OK!", GravarTrace)
                    TraceLog("TorneRoEventos", "Excluindo " & file, GravarTrace)
                    My.Computer.FileSystem.DeleteFile(file)
                    TraceLog("TorneRoEventos", "OK!", GravarTrace)
                Catch ex As Exception
                    TraceLog("TorneRoEventos", "Falha ao descompactar " & file & ". " & ex.Message, GravarTrace)
                    Try
                        TraceLog("TorneRoEventos", "Excluindo " & file, GravarTrace)
                        ' An archive that fails to extract is deleted, not retried.
                        My.Computer.FileSystem.DeleteFile(file)
                    Catch ex2 As Exception
                        TraceLog("TorneRoEventos", "Falha ao excluir " & file & ". " & ex2.Message, GravarTrace)
                    End Try
                End Try
            Next
            TraceLog("TorneRoEventos", "Descompactação concluida!", GravarTrace)
        Catch ex As Exception
            TraceLog("TorneRoEventos", "Falha na execução de Descompactando(). " & ex.Message, GravarTrace)
        End Try
        dFiles.Clear()
    End Sub
    Sub Descriptografando(cFiles As ArrayList)
        If cFiles.Count.Equals(0) Then
            TraceLog("TorneRoEventos", "Nenhum arquivo para descriptografar.", GravarTrace)
            Exit Sub
        End If
        TraceLog("TorneRoEventos", "Identificado " & cFiles.Count & " arquivos para descriptografar.", GravarTrace)
        Try
            TraceLog("TorneRoEventos", "Inciando processo de decifragem...", GravarTrace)
            For Each file In cFiles
                Try
                    TraceLog("TorneRoEventos", "Decifrando " & file, GravarTrace)
                    ' Example: "loja_ABC123_7.evtc" splits into "loja", "ABC123" and "7", giving
                    ' FolderProc discProc\PROC\loja\ABC123 and the output loja_ABC123_7.xml. A
                    ' name without "_" has only one part, so Partes(1) throws and the catch
                    ' deletes the file.
                    Dim Partes() As String = Path.GetFileNameWithoutExtension(file).Split("_")
                    Dim ClientName As String = Partes(0)
                    Dim DeviceSerial As String = Partes(1)
                    Dim FolderProc As String = discProc & "\PROC\" & ClientName & "\" & DeviceSerial
                    ' Both names must be a single path segment directly under their parent, so
                    ' values such as ".." or names containing a separator are rejected and the
                    ' file is deleted. The client folder name later becomes a database name.
                    If PastaFilha(discProc & "\PROC", ClientName).Equals(False) OrElse PastaFilha(discProc & "\PROC\" & ClientName, DeviceSerial).Equals(False) Then
                        Throw New IOException("Nome de arquivo inválido: " & Path.GetFileName(file))
                    End If
                    If Directory.Exists(FolderProc).Equals(False) Then Directory.CreateDirectory(FolderProc)
                    ' The output keeps the input's base name with an .xml extension, which is the
                    ' pattern ProcessaLeituras searches for.
                    Cripto.DecryptFile(file, FolderProc & "\" & Path.GetFileNameWithoutExtension(file) & ".xml", "<CHAVE_CRIPTO>")
                    TraceLog("TorneRoEventos", "Decifragem OK!", GravarTrace)
                    TraceLog("TorneRoEventos", "Excluindo " & file, GravarTrace)
                    My.Computer.FileSystem.DeleteFile(file)
                    TraceLog("TorneRoEventos", "OK!", GravarTrace)
                Catch ex As Exception
                    TraceLog("TorneRoEventos", "Falha ao decifrar " & file & ". " & ex.Message, GravarTrace)
                    Try
                        TraceLog("TorneRoEventos", "Excluindo " & file, GravarTrace)
                        My.Computer.FileSystem.DeleteFile(file)
                    Catch ex2 As Exception
                        TraceLog("TorneRoEventos", "Falha ao excluir " & file & ". " & ex2.Message, GravarTrace)
                    End Try
                End Try

            Next
        Catch ex As Exception
            TraceLog("TorneRoEventos", "Falha na execução de Descriptografando(). " & ex.Message, GravarTrace)
        End Try
        cFiles.Clear()
    End Sub

    Private Function PastaFilha(pai As String, nome As String) As Boolean
        ' Base is the normalized parent path without a trailing separator, so it can be compared
        ' with GetDirectoryName, which returns no trailing separator.
        Dim Base As String = Path.GetFullPath(pai).TrimEnd("\"c)
        Dim Alvo As String = Path.GetFullPath(pai & "\" & nome)
        ' GetFullPath collapses ".." first. For example, with parent D:\Proc\PROC, "..\x" resolves
        ' to D:\Proc\x, whose directory D:\Proc differs from the base, giving False; "a\b" has
        ' directory ...\PROC\a, also giving False. The comparison ignores case.
        Return String.Equals(Path.GetDirectoryName(Alvo), Base, StringComparison.OrdinalIgnoreCase)
    End Function
    Sub ProcessaLeituras(folders As ArrayList)
        If folders.Count.Equals(0) Then
            TraceLog("TorneRoEventos", "Nenhuma log para processar.", GravarTrace)
            folders.Clear()
            Exit Sub
        End If
        Try
            For Each folder In folders
                ' Passing True writes these lines even when GravarTrace is off.
                TraceLog("TorneRoEventos", "", True)
                TraceLog("TorneRoEventos", "Buscando logs de eventos em " & folder, True)
                Dim Logs As New ArrayList
                Logs.Clear()
                ' AllDirectories gathers the files from every serial subfolder of the client. The
                ' folder itself is never deleted, so an empty client folder still reaches dbOp,
                ' which only logs it.
                Logs.AddRange(Directory.GetFiles(discProc & "\PROC\" & folder, "*.xml", SearchOption.AllDirectories))
                Logs.Sort()
                ' The lowercased client folder name is used as the MySQL database name.
                dbOp(Logs, folder.ToString.ToLower)
            Next
        Catch ex As Exception
            TraceLog("TorneRoEventos", "Falha ao executar ProcessaLeituras(). " & ex.Message, GravarTrace)
        End Try
        folders.Clear()
    End Sub

    Sub dbOp(logs As ArrayList, Banco As String)
        If logs.Count.Equals(0) Then
            TraceLog("TorneRoEventos", "Nenhuma log para processar.", GravarTrace)
            logs.Clear()
            TraceLog("TorneRoEventos", "", True)
            Exit Sub
        End If
        Try
            TraceLog("TorneRoEventos", "Abrindo conexão com banco...", GravarTrace)
            Dim ConnBuilder As New MySqlConnectionStringBuilder
            ' Server and user are lowercased; the password is used as stored.
            ConnBuilder.Server = SGDB.ToLower
            ConnBuilder.UserID = sgdbUser.ToLower
            ConnBuilder.Password = sgdbSenha
            ConnBuilder.Database = Banco
            CONN.ConnectionString = ConnBuilder.ConnectionString
            ' If the connection cannot be opened, the outer catch logs and returns, and all of
            ' this client's files stay on disk for the next cycle.
            CONN.Open()
            TraceLog("TorneRoEventos", "Conexão ok!", GravarTrace)
            TraceLog("TorneRoEventos", logs.Count & " logs de eventos para processar", True)
            Dim TmpDB1 As Date = Date.Now
            For Each Xml As String In logs
                TraceLog("TorneRoEventos", "Lendo evento " & Xml, True)
                Metadados.Clear()
                Try
                    Dim EvtXml As New XmlDocument
                    EvtXml.Load(Xml)
                    ' The lookup uses the CLIENTE value inside the file, not the folder name. A
                    ' missing node makes SelectSingleNode return Nothing, the access throws, and
                    ' the catch deletes the file.
                    Dim Cliente As String = EvtXml.SelectSingleNode("EVT").SelectSingleNode("CLIENTE").InnerText
                    Dim DeviceSerial As String = EvtXml.SelectSingleNode("EVT").SelectSingleNode("SERIAL").InnerText.Trim
                    Dim dataLeitura As String = EvtXml.SelectSingleNode("EVT").SelectSingleNode("LEITURA").InnerText
                    ' Implicit conversion of the text; a non-numeric count throws and the file is
                    ' deleted by the catch.
                    Dim QtdEvt As Integer = EvtXml.SelectSingleNode("EVT").SelectSingleNode("EVENTOS").InnerText
                    Dim ClienteId As Integer = 0
                    Dim DeviceId As Integer = 0
                    'Início do processamento de dados no banco
                    TraceLog("TorneRoEventos", "Buscando dados sobre Cliente: " & Cliente & " | Equipamento: " & DeviceSerial, GravarTrace)
                    Dim TmpDB2 As Date = Date.Now
                    ' Matches only when both client and device are active. If several rows match,
                    ' the values of the last row read are kept.
                    CMD = New MySqlCommand("SELECT cliente.id_cliente, equipamento.id_equipamento FROM cliente, equipamento WHERE cliente.nome=@cliente AND cliente.status='a' and equipamento.cliente_id_cliente=cliente.id_cliente and equipamento.numero_serie=@numSerie and equipamento.ativa='a'", CONN)
                    CMD.Parameters.AddWithValue("@cliente", Cliente)
                    CMD.Parameters.AddWithValue("@numSerie", DeviceSerial)
                    DR = CMD.ExecuteReader
                    If DR.HasRows Then
                        While DR.Read
                            ClienteId = DR("id_cliente")
                            DeviceId = DR("id_equipamento")
                        End While
                    End If
                    ' The reader must be closed before the next command runs on CONN, since the
                    ' connection holds one open reader at a time.
                    DR.Close()
                    Dim TmpDB3 As TimeSpan = Date.Now - TmpDB2
                    ' An ID of 0 means no active client and device matched. The file is then
                    ' deleted below without any database change.
                    If ClienteId > 0 Then
                        'Construindo o DataTable Metadados
                        TraceLog("TorneRoEventos", "Tempo de banco com resultado: " & TmpDB3.TotalMilliseconds & " ms", GravarTrace)
                        TraceLog("TorneRoEventos", "Cliente ID: " & ClienteId, GravarTrace)
                        TraceLog("TorneRoEventos", "Equipamento ID: " & DeviceId, GravarTrace)
                        TraceLog("TorneRoEventos", "Carregando eventos do arquivo...", GravarTrace)
                        ' Reads SEVERITY_i, GROUP_i, CODE_i, DESCRIPTION_i and TIMER_i for i from
                        ' 1 to EVENTOS; with EVENTOS 3 these are the _1 to _3 nodes. With EVENTOS
                        ' 0 no rows are built, and the Else branch deletes the device's events and
                        ' inserts none.
                        For i As Integer = 1 To QtdEvt
                            Registro = Metadados.NewRow
                            Registro("ID_CLIENTE") = ClienteId
                            Registro("ID_DEVICE") = DeviceId
                            Registro("SEVERITY") = CInt(EvtXml.SelectSingleNode("EVT").SelectSingleNode("SEVERITY_" & i).InnerText)
                            Registro("GROUP") = CInt(EvtXml.SelectSingleNode("EVT").SelectSingleNode("GROUP_" & i).InnerText)
                            Registro("CODE") = CInt(EvtXml.SelectSingleNode("EVT").SelectSingleNode("CODE_" & i).InnerText)
                            Registro("DESCRIPTION") = EvtXml.SelectSingleNode("EVT").SelectSingleNode("DESCRIPTION_" & i).InnerText
                            Registro("TIME") = EvtXml.SelectSingleNode("EVT").SelectSingleNode("TIMER_" & i).InnerText
                            Metadados.Rows.Add(Registro)
                        Next
                        TraceLog("TorneRoEventos", "Eventos carregados!", GravarTrace)
                        'Processo de inserção/atualização de eventos no banco
                        'Como não é possível apagar todos os eventos do arquivo de configuração, o agente lê os eventos e envia o evento indicando NO-EVT, para que o TorneRo possa limpar os eventos antigos da base
                        If QtdEvt.Equals(1) AndAlso EvtXml.SelectSingleNode("EVT").SelectSingleNode("DESCRIPTION_1").InnerText.Equals("NO-EVT") Then
                            'Em caso de NO-EVT, significa que o dispositivo já não possui eventos. Os antigos serão eliminados do banco
                            TraceLog("TorneRoEventos", "Este é um evento sinalizando que não há eventos!", GravarTrace)
                            Dim TmpDB4 As Date = Date.Now
                            CMD = New MySqlCommand("DELETE FROM eventos WHERE id_cliente=@clienteId and id_equipamento=@deviceId", CONN)
                            CMD.Parameters.AddWithValue("@clienteId", ClienteId)
                            CMD.Parameters.AddWithValue("@deviceId", DeviceId)
                            CMD.ExecuteNonQuery()
                            Dim TmpDB5 As TimeSpan = Date.Now - TmpDB4
                            TraceLog("TorneRoEventos", "Eventos para este dispositivo excluidos do banco!", GravarTrace)
                            TraceLog("TorneRoEventos", "Esta operação de banco levou " & TmpDB5.TotalMilliseconds & " ms", GravarTrace)
                        Else
                            'Caso contrário, os eventos do equipamento serão eliminados para que os atualizados sejam incluídos novamente no banco
                            TraceLog("TorneRoEventos", "Eliminando eventos anteriores para este equipamento...", GravarTrace)
                            Dim TmpDB4 As Date = Date.Now
                            ' The delete and the inserts run as separate commands without a
                            ' transaction. If an insert fails part-way, the deletion and the rows
                            ' inserted so far remain, and the catch still deletes the file.
                            CMD = New MySqlCommand("DELETE FROM eventos WHERE id_cliente=@clienteId and id_equipamento=@deviceId", CONN)
                            CMD.Parameters.AddWithValue("@clienteId", ClienteId)
                            CMD.Parameters.AddWithValue("@deviceId", DeviceId)
                            CMD.ExecuteNonQuery()
                            Dim TmpDB5 As TimeSpan = Date.Now - TmpDB4
                            TraceLog("TorneRoEventos", "Eventos para este dispositivo excluidos do banco!", GravarTrace)
                            TraceLog("TorneRoEventos", "Esta operação de banco levou " & TmpDB5.TotalMilliseconds & " ms", GravarTrace)
                            TraceLog("TorneRoEventos", "Inserindo novos eventos...", GravarTrace)
                            Dim TmpDB6 As Date = Date.Now
                            For Each linha In Metadados.Rows
                                CMD = New MySqlCommand("INSERT INTO eventos (id_cliente, id_equipamento, severity, code, group_evt, time_evt, descr, data_evento, data_proc) VALUES " & _
                                                   "(@clienteId, @deviceId, @severity, @code, @grupo, @time, @descr, @dataevt, @dataproc)", CONN)
                                CMD.Parameters.AddWithValue("@clienteId", ClienteId)
                                CMD.Parameters.AddWithValue("@deviceId", DeviceId)
                                CMD.Parameters.AddWithValue("@severity", linha("SEVERITY"))
                                CMD.Parameters.AddWithValue("@code", linha("CODE"))
                                CMD.Parameters.AddWithValue("@grupo", linha("GROUP"))
                                CMD.Parameters.AddWithValue("@time", linha("TIME"))
                                ' InnerText is never Nothing, so only blank or whitespace
                                ' descriptions are replaced.
                                Dim Descr As String = linha("DESCRIPTION")
                                If Descr.Trim.Equals("") Then Descr = "Não Informado"
                                CMD.Parameters.AddWithValue("@descr", Descr)
                                ' The reading date is passed as the text found in LEITURA, without
                                ' conversion.
                                CMD.Parameters.AddWithValue("@dataevt", dataLeitura)
                                ' Written in the same "yyyy-MM-dd HH:mm:ss" form as ClearLogs'
                                ' cutoff, which compares against data_proc.
                                CMD.Parameters.AddWithValue("@dataproc", Format(Date.Now, "yyyy-MM-dd HH:mm:ss"))
                                CMD.ExecuteNonQuery()
                            Next
                            Dim TmpDB7 As TimeSpan = Date.Now - TmpDB6
                            TraceLog("TorneRoEventos", "Eventos inseridos!", GravarTrace)
                            TraceLog("TorneRoEventos", "Esta operação de banco levou " & TmpDB7.TotalMilliseconds & " ms", GravarTrace)
                        End If
                    Else
                        TraceLog("TorneRoEventos", "Tempo de banco sem resultado: " & TmpDB3.TotalMilliseconds & " ms", GravarTrace)
                        TraceLog("TorneRoEventos", "Equipamento/cliente não localizado ou podem estar desativados.", GravarTrace)
                    End If
                    TraceLog("TorneRoEventos", "Excluindo evento...", GravarTrace)
                    ' The file is deleted whether or not the device was found, so each XML is
                    ' processed once.
                    My.Computer.FileSystem.DeleteFile(Xml)
                    TraceLog("TorneRoEventos", "OK!", GravarTrace)
                Catch ex As Exception
                    ' Closes a reader left open by the failure, so CONN can run commands for the
                    ' next file.
                    If DR IsNot Nothing AndAlso DR.IsClosed.Equals(False) Then DR.Close()
                    TraceLog("TorneRoEventos", "Falha ao ler evento. " & ex.Message, GravarTrace)
                    TraceLog("TorneRoEventos", "Excluindo evento com erro...", GravarTrace)
                    ' If this delete throws, control goes to the outer catch, which closes the
                    ' connection; the remaining files are picked up next cycle.
                    My.Computer.FileSystem.DeleteFile(Xml)
                    TraceLog("TorneRoEventos", "OK", GravarTrace)
                End Try
            Next
            Dim TmpDB_Total As TimeSpan = Date.Now - TmpDB1
            TraceLog("TorneRoEventos", "Tempo de operação com transações de banco: " & TmpDB_Total.ToString(), GravarTrace)
            TraceLog("TorneRoEventos", "Fechando conexão...", GravarTrace)
            CONN.Close()
            TraceLog("TorneRoEventos", "Ok!", GravarTrace)
        Catch ex As Exception
            TraceLog("TorneRoEventos", "Falha ao executar dbOp(). " & ex.Message, GravarTrace)
            ' Closing here lets the next client's dbOp call reuse CONN with a new connection
            ' string.
            If CONN.State.Equals(ConnectionState.Open) Then CONN.Close()
        End Try
        TraceLog("TorneRoEventos", "", True)
        logs.Clear()
    End Sub

    Sub ClearLogs()
        ' Disabled during the purge and re-enabled at the end, so the thirty minutes count from
        ' the end of each run.
        Ciclo_Clear.Enabled = False
        ' Cutoff is one day before now. A run at 14:00 deletes rows whose data_proc is earlier
        ' than 14:00 on the previous day.
        Dim DtRef As String = Format(DateAdd(DateInterval.Day, -1, Date.Now), "yyyy-MM-dd HH:mm:ss")
        Try
            TraceLog("TorneRoEventosClear", "Iniciando limpeza de logs de evento com data de processamento inferiores a " & DtRef, GravarTrace)
            Dim Dir As String
            Dim Arr() As String
            Dim Banco As String
            ' Every folder under PROC is treated as a database, including empty ones. A folder
            ' with no matching database fails only in its own iteration.
            For Each Dir In Directory.GetDirectories(discProc & "\PROC")
                Arr = Dir.Split("\"c, "/"c)
                Banco = Arr(Arr.Count - 1)
                Try
                    TraceLog("TorneRoEventosClear", "Efetuando limpeza de logs de evento em " & Banco, GravarTrace)
                    TraceLog("TorneRoEventosClear", "Abrindo conexão...", GravarTrace)
                    Dim ConnBuilder As New MySqlConnectionStringBuilder
                    ConnBuilder.Server = SGDB.ToLower
                    ConnBuilder.UserID = sgdbUser.ToLower
                    ConnBuilder.Password = sgdbSenha
                    ' Lowercased to match the database name dbOp uses for the same folder.
                    ConnBuilder.Database = Banco.ToLower
                    CONN_Clear.ConnectionString = ConnBuilder.ConnectionString
                    CONN_Clear.Open()
                    TraceLog("TorneRoEventosClear", "Conexão OK!", GravarTrace)
                    TraceLog("TorneRoEventosClear", "Executando exclusão...", GravarTrace)
                    CMD_Clear = New MySqlCommand("DELETE FROM eventos WHERE data_proc < @dataRef", CONN_Clear)
                    CMD_Clear.Parameters.AddWithValue("@dataRef", DtRef)
                    CMD_Clear.ExecuteNonQuery()
                    TraceLog("TorneRoEventosClear", "Exclusão ok!", GravarTrace)
                    CONN_Clear.Close()
                Catch ex As Exception
                    TraceLog("TorneRoEventosClear", "Falha ao executar a limpeza. " & ex.Message, GravarTrace)
                    ' The connection is closed after a failure so the next folder can reopen
                    ' CONN_Clear with its own connection string.
                    If CONN_Clear.State.Equals(ConnectionState.Open) Then CONN_Clear.Close()
                End Try
            Next
        Catch ex As Exception
            TraceLog("TorneRoEventosClear", "Falha ao executar limpeza! " & ex.Message, GravarTrace)
            If CONN_Clear.State.Equals(ConnectionState.Open) Then CONN_Clear.Close()
        End Try
        Ciclo_Clear.Enabled = True
    End Sub

    ''' <summary>
    ''' Clean up any resources being used.
    ''' </summary>
    ''' <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
    ''' <remarks></remarks>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Releases any designer components, then always lets the base ServiceBase dispose.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' The main entry point for the process
    ''' </summary>
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        ' Main creates the service instance and hands it to the service control manager.
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New TorneRoEventos}

        ' Run blocks while the service runs; the service control manager calls OnStart and OnStop.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'TorneRoEventos
        '
        Me.ServiceName = "TorneRoEventos"

    End Sub

End Class
