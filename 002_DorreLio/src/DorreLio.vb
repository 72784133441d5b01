' A Windows service polls every few seconds and, on each pass, works through per-dealer folders of
' reading files under a configured root. A single timer callback runs three steps in a fixed order
' under one lock: a re-read step, then the .xml readings, then the .vol readings. The two reading
' steps share one MySQL connection and one set of class-level fields, so they cannot overlap. Each
' dealer gets the connection opened for it and closed again before the next dealer. Stopping takes
' the same lock, so it waits for a running pass to end.
Imports System.IO
Imports MySql.Data.MySqlClient
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class DorreLio
    Inherits System.ServiceProcess.ServiceBase
    ''' <summary>
    ''' Calls pass True as the third argument for start, stop, error, per-dealer count and timing
    ''' lines, and TraceWrite for the step-by-step detail.
    ''' </summary>
    Dim Trace As Debug = New Debug
    Dim ServerDB As String
    Dim Usuario As String
    Dim Senha As String

    Dim command As MySqlCommand
    ''' <summary>
    ''' One connection is shared by every dealer and both reading steps; OpenConn and conn.Close
    ''' bracket each dealer's batch.
    ''' </summary>
    Dim conn As New MySqlConnection
    Dim DataReader As MySqlDataReader
    Dim sqlCommand As String
    Dim TraceWrite As Boolean
    Dim Revenda As String
    Dim Cliente As String
    Dim ClienteStatus As String
    Dim ClienteID As Integer
    Dim Leitura As String
    Dim Modelo As String
    Dim Brand As String
    Dim DeviceSerial As String
    Dim SupplyType As String
    Dim SupplyColor As String
    Dim SupplyPageCounter As Integer
    Dim SupplySerial As String
    Dim SupplyLoad As Integer
    Dim SupplyDescr As String
    Dim EstoqueID As Integer
    Dim EquipamentoID As Integer
    Dim EquipamentoStatus As String
    Dim ModeloID As Integer
    Dim SuprimentoTipoID As Integer
    Dim SuprimentoItemID As Integer
    Dim SuprimentoVolume As Integer
    ''' <summary>
    ''' Checked before each file; when True the process ends at once through End, skipping the close
    ''' and logging that follow.
    ''' </summary>
    Dim DerrubaServico As Boolean = False
    Dim Acao As String = String.Empty
    Dim Spl_Control_ID As Integer
    Dim Spl_Serial As String
    Dim Spl_First_Date As DateTime
    Dim Spl_Last_Date As DateTime
    Dim Spl_First_Count As Integer
    Dim Spl_Last_Count As Integer
    Dim Spl_Coverage As Double
    Dim Spl_Date_End As DateTime
    Dim Spl_Level_In As Integer
    Dim Spl_Level As Integer
    Dim Spl_Printed_Pages As Integer
    Dim Spl_Id_Item As Integer
    Dim PreDebito As Integer
    Dim PosDebito As Integer
    Dim SplEstoqueID As Integer
    Dim PesoHist As Integer
    Dim PesoProd As Integer
    ''' <summary>
    ''' The Elapsed handler runs on a pool thread, which is why Executar and OnStop both lock
    ''' TravaPassagem.
    ''' </summary>
    Dim ClockSpl As System.Timers.Timer = New System.Timers.Timer
    Dim Parando As Boolean = False
    Dim TravaPassagem As New Object
    Dim SplVolControl As Boolean
    ''' <summary>
    ''' Reset to zero at the start of every pass in Executar.
    ''' </summary>
    Dim ContadorRegistroLog As Integer
    Dim DiscoRoot As String
    Private components As System.ComponentModel.IContainer

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        Trace.TraceLog("TorneRoSupplyService", "Iniciando Serviço...", True)
        ClockSpl.Interval = 5000
        ' The lambda drops the sender and event arguments and just calls Executar.
        AddHandler ClockSpl.Elapsed, Sub() Executar()
        ClockSpl.Enabled = True
        Trace.TraceLog("TorneRoSupplyService", "Serviço iniciado!", True)
    End Sub
    Protected Overrides Sub OnStop()
        Trace.TraceLog("TorneRoSupplyService", "Finalizando Serviço...", True)
        ' Taking the lock here makes stopping wait until a running pass has released it, so the
        ' connection is not closed mid-batch.
        SyncLock TravaPassagem
            ' Set inside the lock so that any Elapsed callback still queued returns at its first
            ' check instead of starting a new pass.
            Parando = True
            ClockSpl.Enabled = False
            ClockSpl.Dispose()
            conn.Close()
        End SyncLock
        Trace.TraceLog("TorneRoSupplyService", "Serviço finalizado!", True)
    End Sub
    Public Sub Executar()
        SyncLock TravaPassagem
            If Parando Then Return
            ' The timer stays off for the whole pass so ticks do not queue up behind the lock
            ' while files are processed.
            ClockSpl.Enabled = False
            ContadorRegistroLog = 0
            Try
                ' When LoadConfig returns False nothing is processed, but the timer is still
                ' re-armed below, so it is tried again on the next pass.
                If LoadConfig.Equals(True) Then
                    Releitura_SPL_INFO()
                    SuprimentoChip()
                    SuprimentoProducao()
                End If
            Catch ex As Exception
                Trace.TraceLog("TorneRoSupplyService", "Erro durante o processamento: " & ex.ToString, True)
            End Try
            ' This sleep comes before the 5000 ms interval restarts, so the next pass starts about
            ' 10 seconds after this one ends (5 s sleep plus 5 s interval).
            Threading.Thread.Sleep(5000)
            ClockSpl.Enabled = True
        End SyncLock
    End Sub
    ''' <summary>
    ''' Runs the same three steps in an endless loop with a 5 s pause, but without the lock, the
    ''' stop flag or the exception handling of Executar.
    ''' </summary>
    Public Sub Executar_bkp()
        While (1)
            Releitura_SPL_INFO()
            SuprimentoChip()
            SuprimentoProducao()
            Threading.Thread.Sleep(5000)
        End While
    End Sub

    ''' <summary>
    ''' Handles *.vol readings for every dealer folder and passes True as the last argument to
    ''' Tramite; SuprimentoChip follows the same path for *.xml files.
    ''' </summary>
    Public Sub SuprimentoProducao()
        Trace.TraceLog("TorneRoSupplyService_Proc", "Iniciando o processamento dos arquivos de suprimentos", TraceWrite)
        Dim Revendas As New ArrayList
        Revendas.Clear()
        Dim Discos = Directory.GetDirectories(DiscoRoot & "\PROC")
        Dim y As Integer
        Trace.TraceLog("TorneRoSupplyService_Proc", "Carregando diretorios de Revendas...", TraceWrite)
        For y = 0 To Discos.Count - 1
            ' Splitting on both separators leaves the folder name as the last element, e.g. a path
            ' ending in "\PROC\Alfa" gives "Alfa".
            Dim Dir = Discos(y).Split("\"c, "/"c)
            ' A dealer is skipped while a file with exactly its folder name exists under IGNORAR.
            If File.Exists(DiscoRoot & "\IGNORAR\" & Dir(Dir.Count - 1)).Equals(False) Then
                Revendas.Add(Dir(Dir.Count - 1))
                Trace.TraceLog("TorneRoSupplyService_Proc", Dir(Dir.Count - 1), TraceWrite)
            End If
        Next
        Dim w As Integer
        For w = 0 To Revendas.Count - 1
            Trace.TraceLog("TorneRoSupplyService_Proc", "================================================================================", TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_Proc", "Processando a revenda " & Revendas(w), True)
            ' The lower-cased name is used for the connection and the log file names.
            ' The path and the logs of progress and timing keep the folder's own case.
            Revenda = Revendas(w).ToString.ToLower()
            Dim Inicio As DateTime = DateTime.Now
            Dim Fila_Load As New ArrayList
            Fila_Load.Clear()
            Trace.TraceLog("TorneRoSupplyService_Proc", "Carregando leituras...", TraceWrite)
            Fila_Load.AddRange(Directory.GetFiles(DiscoRoot & "\PROC\" + Revendas(w), "*.vol"))
            ' ArrayList.Sort uses the default string comparer, so files are handled in name order
            ' rather than in the order GetFiles returns them.
            Fila_Load.Sort()
            If Fila_Load.Count > 0 Then
                Trace.TraceLog("TorneRoSupplyService_Proc", Fila_Load.Count & " leituras para processar", True)
                Trace.TraceLog("TorneRoSupplyService_Proc", "Abrindo conexão...", TraceWrite)
                OpenConn(Revenda)
                Trace.TraceLog("TorneRoSupplyService_Proc", "Conn.State: " & conn.State.ToString, TraceWrite)
                ' Pesos and the file loop only run on an open connection; otherwise the failure
                ' goes to the dealer's own log and the close below still runs.
                If conn.State.Equals(ConnectionState.Open) Then
                    Pesos()
                    Dim Loop_Rotina As Integer = 0
                    Dim z As Integer
                    For z = 0 To Fila_Load.Count - 1
                        ' Counted before the cap check, so the file at z = 20000 is still
                        ' processed and at most 20001 files are handled per dealer per pass.
                        Loop_Rotina += 1 'Files PROC++
                        If DerrubaServico.Equals(True) Then End
                        ' Tramite is called with the class-level fields, so it receives whatever
                        ' values they hold once Abrir_Leitura returns True; a False result skips
                        ' the file.
                        If Abrir_Leitura(Fila_Load(z)).Equals(True) Then
                            Register_Log("Processando Suprimentos", Revendas(w), Fila_Load.Count, z, Cliente)
                            Tramite(Cliente, Leitura, Modelo, Brand, DeviceSerial, SupplyType, SupplyColor, SupplyPageCounter, SupplySerial, SupplyLoad, Fila_Load(z), True)
                        End If
                        ' Ends this dealer's batch early; the remaining files are left in the
                        ' folder.
                        If Loop_Rotina > 20000 Then
                            Trace.TraceLog("TorneRoSupplyService_MaxFilesFila", "Teto de " & Loop_Rotina & " de " & Fila_Load.Count & " atingido para " & Revenda, True)
                            Exit For
                        End If
                    Next
                Else
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "A conexão não está aberta!" & Chr(13) & "Conn.State: " & conn.State.ToString, True)
                End If
                Trace.TraceLog("TorneRoSupplyService_Proc", "Fechando conexão...", TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "================================================================================", TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Fechando conexão...", TraceWrite)
                ' Closed after every dealer that had files, whether or not it opened, so the next
                ' OpenConn starts from a closed connection.
                conn.Close()
                Trace.TraceLog("TorneRoSupplyService_Proc", "Conn.State: " & conn.State.ToString, TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Conn.State: " & conn.State.ToString, TraceWrite)
            Else
                Trace.TraceLog("TorneRoSupplyService_Proc", "Sem leituras para processar...", TraceWrite)

            End If
            ' Inicio is taken before the folder is listed, so dealers with no files also get a
            ' timing line.
            Trace.TraceLog("TorneRoSupplyService_Proc", "Revenda " & Revendas(w) & " processada em " & Tempo_Exec(Inicio), True)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "================================================================================", TraceWrite)
        Next
    End Sub

    ''' <summary>
    ''' Runs before SuprimentoProducao in each pass and differs from it only in reading *.xml files
    ''' and passing False as the last argument to Tramite.
    ''' </summary>
    Public Sub SuprimentoChip()
        Trace.TraceLog("TorneRoSupplyService_Proc", "Iniciando o processamento dos arquivos de suprimentos", TraceWrite)
        Dim Revendas As New ArrayList
        Revendas.Clear()
        Dim Discos = Directory.GetDirectories(DiscoRoot & "\PROC")
        Dim y As Integer
        Trace.TraceLog("TorneRoSupplyService_Proc", "Carregando diretorios de Revendas...", TraceWrite)
        For y = 0 To Discos.Count - 1
            Dim Dir = Discos(y).Split("\"c, "/"c)
            ' The same IGNORAR check as for *.vol files, so one marker file excludes the dealer
            ' from both steps.
            If File.Exists(DiscoRoot & "\IGNORAR\" & Dir(Dir.Count - 1)).Equals(False) Then
                Revendas.Add(Dir(Dir.Count - 1))
                Trace.TraceLog("TorneRoSupplyService_Proc", Dir(Dir.Count - 1), TraceWrite)
            End If
        Next
        Dim w As Integer
        For w = 0 To Revendas.Count - 1
            Trace.TraceLog("TorneRoSupplyService_Proc", "================================================================================", TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_Proc", "Processando a revenda " & Revendas(w), True)
            ' Overwrites the field SuprimentoProducao also sets; both steps depend on the lock in
            ' Executar to keep it consistent.
            Revenda = Revendas(w).ToString.ToLower()
            Dim Inicio As DateTime = DateTime.Now
            Dim Fila_Load As New ArrayList
            Fila_Load.Clear()
            Trace.TraceLog("TorneRoSupplyService_Proc", "Carregando leituras...", TraceWrite)
            Fila_Load.AddRange(Directory.GetFiles(DiscoRoot & "\PROC\" + Revendas(w), "*.xml"))
            Fila_Load.Sort()
            If Fila_Load.Count > 0 Then
                Trace.TraceLog("TorneRoSupplyService_Proc", Fila_Load.Count & " leituras para processar", True)
                Trace.TraceLog("TorneRoSupplyService_Proc", "Abrindo conexão...", TraceWrite)
                OpenConn(Revenda)
                Trace.TraceLog("TorneRoSupplyService_Proc", "Conn.State: " & conn.State.ToString, TraceWrite)
                If conn.State.Equals(ConnectionState.Open) Then
                    Pesos()
                    Dim Loop_Rotina As Integer = 0
                    Dim z As Integer
                    For z = 0 To Fila_Load.Count - 1
                        Loop_Rotina += 1 'Files PROC++
                        ' An End here stops the process before the xml batch's connection is
                        ' closed.
                        If DerrubaServico.Equals(True) Then End
                        If Abrir_Leitura(Fila_Load(z)).Equals(True) Then
                            Register_Log("Processando Suprimentos", Revendas(w), Fila_Load.Count, z, Cliente)
                            ' False is the only argument that differs from the call in
                            ' SuprimentoProducao.
                            Tramite(Cliente, Leitura, Modelo, Brand, DeviceSerial, SupplyType, SupplyColor, SupplyPageCounter, SupplySerial, SupplyLoad, Fila_Load(z), False)
                        End If
                        ' The same 20001-file limit as the vol step applies to each dealer's xml
                        ' files.
                        If Loop_Rotina > 20000 Then
                            Trace.TraceLog("TorneRoSupplyService_MaxFilesFila", "Teto de " & Loop_Rotina & " de " & Fila_Load.Count & " atingido para " & Revenda, True)
                            Exit For
                        End If
                    Next
                Else
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "A conexão não está aberta!" & Chr(13) & "Conn.State: " & conn.State.ToString, True)
                End If
                Trace.TraceLog("TorneRoSupplyService_Proc", "Fechando conexão...", TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "================================================================================", TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Fechando conexão...", TraceWrite)
                ' The connection is closed again before the next dealer, and before
                ' SuprimentoProducao reopens it for the vol files.
                conn.Close()
                Trace.TraceLog("TorneRoSupplyService_Proc", "Conn.State: " & conn.State.ToString, TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Conn.State: " & conn.State.ToString, TraceWrite)
            Else
                Trace.TraceLog("TorneRoSupplyService_Proc", "Sem leituras para processar...", TraceWrite)

            End If
            Trace.TraceLog("TorneRoSupplyService_Proc", "Revenda " & Revendas(w) & " processada em " & Tempo_Exec(Inicio), True)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "================================================================================", TraceWrite)
        Next
    End Sub
End Class
