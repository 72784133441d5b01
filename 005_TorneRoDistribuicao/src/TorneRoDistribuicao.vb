Imports System.ServiceProcess
Imports System.Xml
Imports System.IO
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO.Compression


''' <summary>
''' Windows service that moves incoming packages through a folder pipeline. ZIPs dropped in SENDER
''' are extracted into per-package folders under DIST. Separate timers then pick typed files out of
''' DIST, decrypt them, write the results to the MPS, supplies, agent and PJA destinations, and
''' delete each source file. A cleaner timer removes DIST folders that no longer hold .mps or .cpja
''' files. The handlers search for different name prefixes (INV_, CNT_, SINF_, SRV_, PJA_), so no
''' two of them pick up the same file.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class TorneRoDistribuicao
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Toggled by Rotina around its sequential pass; OnStop stops and disposes it together with the
    ''' other timers.
    ''' </summary>
    Private Ciclo As New System.Timers.Timer
    ''' <summary>
    ''' Each Ciclo_* timer is wired to one handler in OnStart. That handler disables its own timer
    ''' on entry and re-enables it on exit. Because re-enabling restarts the countdown, the interval
    ''' is measured from the end of one run to the next tick, and a long run does not overlap with
    ''' itself.
    ''' </summary>
    Private Ciclo_SPL As New System.Timers.Timer
    Private Ciclo_INV As New System.Timers.Timer
    Private Ciclo_CNT As New System.Timers.Timer
    Private Ciclo_AGT As New System.Timers.Timer
    Private Ciclo_Cleaner_DIST As New System.Timers.Timer
    Private Ciclo_Unzip As New System.Timers.Timer
    Private Ciclo_PJA As New System.Timers.Timer
    ''' <summary>
    ''' Stamp of the current Rotina pass in yyyyMMddHHmmssfff form, e.g. a time of 14:03:07.042 ends
    ''' in 140307042. It prefixes the Distribuidor_Metric lines written by the Descompactar,
    ''' Inventario, Contadores and Suprimentos functions.
    ''' </summary>
    Private Ciclo_ID As String
    ''' <summary>
    ''' Logging helper shared by every method. Call sites pass WriteLog as the third argument for
    ''' step-by-step detail, and True for start/stop messages, metrics and most failures.
    ''' </summary>
    Private Trace As New Debug
    ''' <summary>
    ''' Read from the registry in Config with a default of False, so detail logging stays off unless
    ''' the value is present and true.
    ''' </summary>
    Private WriteLog As Boolean
    ''' <summary>
    ''' SENDER is the inbound ZIP folder. DIST is the working area where packages are extracted and
    ''' where every processor searches recursively.
    ''' </summary>
    Private SENDER As String
    Private DIST As String
    ''' <summary>
    ''' Destination root for inventory, counter and agent output. Each kind goes into a per-REVENDA
    ''' subfolder, and IsInsideFolder checks that the generated paths stay beneath it.
    ''' </summary>
    Private MPS As String
    ''' <summary>
    ''' Output folder for decrypted PJA_ billing files; Bilhetagem_Sub creates it on demand.
    ''' </summary>
    Private PJA As String
    ''' <summary>
    ''' Supplies root. Suprimentos writes directly into it, while Suprimentos_Sub writes into the
    ''' PARTNER folder beside it, under its parent.
    ''' </summary>
    Private SPL As String
    ''' <summary>
    ''' Archive root for handled ZIPs: successful ones per REVENDA, TIPO and day, failed ones under
    ''' ZIP_ERROR or ERROR.
    ''' </summary>
    Private STORAGE As String
    ''' <summary>
    ''' Built from the same registry root as PJA, with \HISTORY appended; Config only logs it.
    ''' </summary>
    Private PJAPONT As String

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.

    End Sub

    'Service overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally guarantees that the ServiceBase cleanup runs even if disposing the designer
        ' component container throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Shared Sub Main()
        ' The array form lets several services share one process; only TorneRoDistribuicao is
        ' hosted here.
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New TorneRoDistribuicao}

        ' Run blocks until the service control manager has stopped every service in the array.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)

    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'TorneRoDistribuicao
        '
        Me.ServiceName = "TorneRoDistribuicao"
    End Sub

    ''' <summary>
    ''' Loads settings first because every handler builds its paths from the fields Config fills.
    ''' Only on success are the seven timers wired and enabled, with intervals from 1.5 s to 60 s.
    ''' Enabling a System.Timers.Timer only schedules its first Elapsed, so OnStart returns quickly
    ''' and the handlers later run on thread-pool threads, possibly at the same time as each other.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. This method should set things
        ' in motion so your service can do its work.
        Trace.TraceLog("Distribuidor", "Iniciando serviço...", True)
        ' On failure the Else branch executes End, which terminates the whole process at once
        ' instead of returning from OnStart.
        If Me.Config.Equals(True) Then
            'start code
            '-----------------------------------------------------------------------

            Ciclo_Unzip.Interval = (1000 * 1.5)
            ' Timers.Timer raises Elapsed with sender and event arguments; VB's relaxed delegate
            ' conversion lets the parameterless handler be attached directly.
            AddHandler Ciclo_Unzip.Elapsed, AddressOf Me.Descompactar_Sub
            Ciclo_Unzip.Enabled = True

            ' Inventory files are checked every 5 s of idle time.
            Ciclo_INV.Interval = (1000 * 5)
            AddHandler Ciclo_INV.Elapsed, AddressOf Me.Inventario_Sub
            Ciclo_INV.Enabled = True

            ' Counter files every 10 s.
            Ciclo_CNT.Interval = (1000 * 10)
            AddHandler Ciclo_CNT.Elapsed, AddressOf Me.Contadores_Sub
            Ciclo_CNT.Enabled = True

            ' Supplies files every 15 s.
            Ciclo_SPL.Interval = (1000 * 15)
            AddHandler Ciclo_SPL.Elapsed, AddressOf Me.Suprimentos_Sub
            Ciclo_SPL.Enabled = True

            ' Agent inventory files every 20 s.
            Ciclo_AGT.Interval = (1000 * 20)
            AddHandler Ciclo_AGT.Elapsed, AddressOf Me.Agentes_Sub
            Ciclo_AGT.Enabled = True

            ' After the processors delete a package's files, its emptied DIST folder waits for
            ' this 60 s tick to be removed.
            Ciclo_Cleaner_DIST.Interval = (1000 * 60) '60 Segundos
            AddHandler Ciclo_Cleaner_DIST.Elapsed, AddressOf Me.Cleaner_DIST_Sub
            Ciclo_Cleaner_DIST.Enabled = True

            ' PJA billing files every 13 s.
            Ciclo_PJA.Interval = (1000 * 13)
            AddHandler Ciclo_PJA.Elapsed, AddressOf Me.Bilhetagem_Sub
            Ciclo_PJA.Enabled = True

            '-----------------------------------------------------------------------

            Trace.TraceLog("Distribuidor", "Serviço Iniciado!", True)
        Else
            End
        End If
    End Sub

    ''' <summary>
    ''' Stops and disposes every timer, including Ciclo. Stop only prevents further ticks; it does
    ''' not wait for a handler that is already running on a thread-pool thread.
    ''' </summary>
    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
        Trace.TraceLog("Distribuidor", "Finalizando serviço...", True)
        Me.Ciclo.Stop()
        Me.Ciclo.Dispose()

        Me.Ciclo_Unzip.Stop()
        Me.Ciclo_Unzip.Dispose()

        Me.Ciclo_INV.Stop()
        Me.Ciclo_INV.Dispose()

        Me.Ciclo_CNT.Stop()
        Me.Ciclo_CNT.Dispose()

        Me.Ciclo_SPL.Stop()
        Me.Ciclo_SPL.Dispose()

        Me.Ciclo_AGT.Stop()
        Me.Ciclo_AGT.Dispose()

        Me.Ciclo_Cleaner_DIST.Stop()
        Me.Ciclo_Cleaner_DIST.Dispose()

        Me.Ciclo_PJA.Stop()
        Me.Ciclo_PJA.Dispose()

        Trace.TraceLog("Distribuidor", "Serviço finalizado!", True)
    End Sub

    ''' <summary>
    ''' Reads all settings from the service's registry key under HKEY_LOCAL_MACHINE. GetValue
    ''' returns the supplied default when a value is missing from the key. In that case a root
    ''' becomes "0", and the paths turn relative, such as 0\SENDER, resolved against the process's
    ''' current directory. The function returns False only when an exception occurs, for example
    ''' when a conversion fails or a directory cannot be created.
    ''' </summary>
    Function Config() As Boolean
        Trace.TraceLog("Distribuidor", "Carregando configurações...", True)
        'carrega configurações
        Try
            ' The registry object is converted to Boolean by VB's late conversion. The text true
            ' or false, or a number, converts; other text throws and makes Config fail.
            Me.WriteLog = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "TorneRoDistribuicaoDebug", False)
            ' SENDER and DIST share the TorneRoDistribuicaoRoot value and differ only in the
            ' SENDER and TEMP subfolders.
            Me.SENDER = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "TorneRoDistribuicaoRoot", "0") & "\SENDER"
            Me.DIST = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "TorneRoDistribuicaoRoot", "0") & "\TEMP"
            Me.MPS = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "TorneRoServiceRoot", "0") & "\PROC"
            ' PJA and PJAPONT share PrintJobAccountingRoot, with TEMP and HISTORY appended.
            Me.PJA = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "PrintJobAccountingRoot", "0") & "\TEMP"
            Me.SPL = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "DorreLioRoot", "0") & "\TEMP"
            Me.STORAGE = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "StorageRoot", "0") & "\RECEBIDOS"
            Me.PJAPONT = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "PrintJobAccountingRoot", "0") & "\HISTORY"

            ' These entries are forced on (True) so the resolved paths always appear in the log at
            ' start-up.
            Trace.TraceLog("Distribuidor", "Buscando por arquivos recebidos em: " & Me.SENDER, True)
            Trace.TraceLog("Distribuidor", "Diretorio de trabalho: " & Me.DIST, True)
            Trace.TraceLog("Distribuidor", "Enviar arquivos de MPS para: " & Me.MPS, True)
            Trace.TraceLog("Distribuidor", "Enviar arquivos de Supply para: " & Me.SPL, True)
            Trace.TraceLog("Distribuidor", "Enviar arquivos de PJA para: " & Me.PJA, True)
            Trace.TraceLog("Distribuidor", "Apontamento PJA: " & Me.PJAPONT, True)
            Trace.TraceLog("Distribuidor", "Local do storage: " & Me.STORAGE, True)


            ' Creates the five folders that handlers read from or write directly into. PJA is
            ' created by Bilhetagem_Sub, and the per-REVENDA, per-day and PARTNER subfolders are
            ' created by the handlers that use them.
            If System.IO.Directory.Exists(Me.SENDER).Equals(False) Then System.IO.Directory.CreateDirectory(Me.SENDER)
            If System.IO.Directory.Exists(Me.MPS).Equals(False) Then System.IO.Directory.CreateDirectory(Me.MPS)
            If System.IO.Directory.Exists(Me.DIST).Equals(False) Then System.IO.Directory.CreateDirectory(Me.DIST)
            If System.IO.Directory.Exists(Me.STORAGE).Equals(False) Then System.IO.Directory.CreateDirectory(Me.STORAGE)
            If System.IO.Directory.Exists(Me.SPL).Equals(False) Then System.IO.Directory.CreateDirectory(Me.SPL)

            Return True
        Catch ex As Exception
            Trace.TraceLog("Distribuidor", "Falha ao carregar configuraçoes. " & ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Alternative loader that reads the same fields from Distribuidor_Config.xml next to the
    ''' executable. It expects a root INFO element with DEBUG, SENDER, DIST, MPS, PJA, SPL, STORAGE
    ''' and PJAPONT children. A missing child makes SelectSingleNode return Nothing, so the
    ''' InnerText access throws and the function logs and returns False. Unlike Config, it creates
    ''' no directories.
    ''' </summary>
    Function Config_old() As Boolean
        Trace.TraceLog("Distribuidor", "Carregando configurações...", True)
        'carrega configurações
        Try
            Dim DistConfig As New XmlDocument

            DistConfig.Load(My.Application.Info.DirectoryPath & "\Distribuidor_Config.xml")

            ' The DEBUG text is converted to Boolean, so it must read true or false (or a number).
            Me.WriteLog = DistConfig.SelectSingleNode("INFO").SelectSingleNode("DEBUG").InnerText

            Me.SENDER = DistConfig.SelectSingleNode("INFO").SelectSingleNode("SENDER").InnerText
            Me.DIST = DistConfig.SelectSingleNode("INFO").SelectSingleNode("DIST").InnerText
            Me.MPS = DistConfig.SelectSingleNode("INFO").SelectSingleNode("MPS").InnerText
            Me.PJA = DistConfig.SelectSingleNode("INFO").SelectSingleNode("PJA").InnerText
            Me.SPL = DistConfig.SelectSingleNode("INFO").SelectSingleNode("SPL").InnerText
            Me.STORAGE = DistConfig.SelectSingleNode("INFO").SelectSingleNode("STORAGE").InnerText
            Me.PJAPONT = DistConfig.SelectSingleNode("INFO").SelectSingleNode("PJAPONT").InnerText


            Return True
        Catch ex As Exception
            Trace.TraceLog("Distribuidor", "Falha ao carregar configuraçoes. " & ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the unzip, inventory, counter and supplies steps one after another against SENDER and
    ''' DIST under one cycle id, with Ciclo disabled meanwhile. The Inventario, Contadores and
    ''' Suprimentos functions also toggle their own Ciclo_* timers, so this pass pauses those timers
    ''' and then re-enables them, even when a step fails. Agent and PJA files are not handled in
    ''' this pass.
    ''' </summary>
    Sub Rotina()
        Ciclo.Enabled = False
        ' A fresh id per pass ties together the metric lines of the four steps.
        Ciclo_ID = Format(DateTime.Now, "yyyyMMddHHmmssfff")

        Me.Descompactar(Me.SENDER, Ciclo_ID)
        Me.Inventario(Me.DIST, Ciclo_ID)
        Me.Contadores(Me.DIST, Ciclo_ID)
        Me.Suprimentos(Me.DIST, Ciclo_ID)

        Me.Ciclo.Enabled = True
    End Sub

    ''' <summary>
    ''' Handles only ZIPs whose name contains _MPS_ in SenderLocation. Unlike Descompactar_Sub, it
    ''' does not pause first and does not check for an existing extraction folder. Each file is
    ''' extracted to DIST\&lt;name without extension&gt;, archived under
    ''' STORAGE\PROCESSADAS\REVENDA\TIPO\&lt;yyyy-MM-dd&gt;, and an MPS\REVENDA folder is ensured.
    ''' The function returns False only when an exception reaches the outer Catch, such as a failure
    ''' to list the folder.
    ''' </summary>
    Function Descompactar(ByVal SenderLocation As String, ByVal CicloID As String) As Boolean
        Dim swcic As DateTime = DateTime.Now
        Dim ArquivosDecompactados As Integer = 0
        Try
            Trace.TraceLog("Distribuidor", "Carregando arquivos zip em " & SenderLocation, True)
            Dim ArquivosZip As New System.Collections.ArrayList

            ArquivosZip.Clear()

            ' GetFiles returns full paths, so each arquivo below is a complete path.
            ArquivosZip.AddRange(Directory.GetFiles(SenderLocation, "*_MPS_*.zip"))

            For Each arquivo In ArquivosZip
                Try
                    'extrair nome do clientes
                    'REVENDA_TIPO_dataHHmmss-fff-.zip
                    Dim INFO As String() = System.IO.Path.GetFileNameWithoutExtension(arquivo).Split("_")
                    Dim REVENDA As String = INFO(0)
                    Dim TIPO As String = INFO(1)

                    'descompacta
                    System.IO.Compression.ZipFile.ExtractToDirectory(arquivo, Me.DIST & "\" & System.IO.Path.GetFileNameWithoutExtension(arquivo))
                    ' The timestamp yyyyMMddHHmmss-fff is appended straight after the base name,
                    ' e.g. R1_MPS_0001<stamp>.zip. Overwrite is True, so an existing archive with
                    ' that name is replaced.
                    My.Computer.FileSystem.MoveFile(arquivo, Me.STORAGE & "\PROCESSADAS\" & REVENDA & "\" & TIPO & "\" & Format(DateTime.Now, "yyyy-MM-dd") & "\" & (System.IO.Path.GetFileNameWithoutExtension(arquivo) & Format(DateTime.Now, "yyyyMMddHHmmss-fff") & ".zip"), True)
                    If System.IO.Directory.Exists(Me.MPS & "\" & REVENDA).Equals(False) Then System.IO.Directory.CreateDirectory(Me.MPS & "\" & REVENDA)
                    ArquivosDecompactados = ArquivosDecompactados + 1
                Catch ex As Exception
                    Trace.TraceLog("Distribuidor_Zip_Error", "Falha ao descompactar arquivo " & arquivo & ex.Message, WriteLog)
                    ' This move in the Catch has no guard of its own. If it throws, the exception
                    ' leaves the loop through the outer Catch, the remaining listed files wait for
                    ' a later call, and the function returns False.
                    My.Computer.FileSystem.MoveFile(arquivo, Me.STORAGE & "\ERROR\" & Format(DateTime.Now, "yyyy-MM-dd") & "\" & (System.IO.Path.GetFileNameWithoutExtension(arquivo) & Format(DateTime.Now, "yyyyMMddHHmmss-fff") & ".zip"), True)
                End Try
            Next
            ' The condition uses the count of successful extractions, but the message reports
            ' ArquivosZip.Count, the number of files listed. The elapsed time is measured from
            ' swcic, taken on entry.
            If ArquivosDecompactados > 0 Then
                Trace.TraceLog("Distribuidor_Metric", CicloID & " | " & "Descompactados " & ArquivosZip.Count & " arquivos em " & DateTime.Now.Subtract(swcic).TotalSeconds.ToString("0.000000") & " segundos", True)
            End If

            Return True
        Catch ex As Exception
            Trace.TraceLog("Distribuidor_Zip_Error", "Falha ao carregar arquivos zip. " & ex.Message, True)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Timer handler that extracts every ZIP in SENDER. It lists and sorts the files, pauses 15 s,
    ''' then processes each file whose extraction folder DIST\&lt;name&gt; does not yet exist. A
    ''' processed file is extracted and archived under STORAGE\REVENDA\TIPO\&lt;yyyy-MM-dd&gt;, or
    ''' on failure moved to STORAGE\ZIP_ERROR\&lt;yyyy-MM-dd&gt;. The extracted files are what the
    ''' INV, CNT, SPL, AGT and PJA handlers later find in DIST.
    ''' </summary>
    Sub Descompactar_Sub()
        Me.Ciclo_Unzip.Enabled = False
        Dim swcic As DateTime = DateTime.Now
        Dim ArquivosDecompactados As Integer = 0
        Dim ArquivosCorrompidos As Integer = 0

        '1- Verificar se existem arquivos < carrega lista
        '2- Les diretorio até finalizar

        Try
            Trace.TraceLog("Distribuidor_ZIP", "Buscando por pacotes ZIP em " & Me.SENDER, Me.WriteLog)
            Dim ArquivosZip As New System.Collections.ArrayList

            ArquivosZip.Clear()
            ' Unlike Descompactar, every .zip is taken, not only names containing _MPS_.
            ArquivosZip.AddRange(Directory.GetFiles(Me.SENDER, "*.zip"))
            ' ArrayList.Sort uses the default string comparer, so files are processed in string
            ' order of their full paths.
            ArquivosZip.Sort()

            ' The list is taken before this 15 s pause, so files arriving during the pause wait
            ' for a later tick. With the timer disabled, each run therefore lasts at least 15 s
            ' plus the extraction time.
            Thread.Sleep(15000)

            If ArquivosZip.Count > 0 Then
                Trace.TraceLog("Distribuidor_Metric_ZIP", "=======================", True)
                Trace.TraceLog("Distribuidor_Metric_ZIP", "Arquivos para descompactar: " & ArquivosZip.Count, True)
            End If

            For Each arquivo In ArquivosZip
                ' The folder is named after the ZIP without its extension: R1_MPS_0001.zip goes to
                ' DIST\R1_MPS_0001. If that folder exists, the ZIP is skipped and stays in SENDER.
                ' Cleaner_DIST_Sub deletes DIST folders without .mps or .cpja files, so a skipped
                ' ZIP is extracted again on a later tick once its folder has gone.
                Dim PastaDecompactada As String = Me.DIST & "\" & System.IO.Path.GetFileNameWithoutExtension(arquivo)
                If System.IO.Directory.Exists(PastaDecompactada).Equals(False) Then
                    Try
                        ' A name with no underscore splits into one element, so INFO(1) throws.
                        ' The outer Catch then counts the file as corrupt and moves it to
                        ' ZIP_ERROR.
                        Dim INFO As String() = System.IO.Path.GetFileNameWithoutExtension(arquivo).Split("_")
                        'extrair nome do clientes
                        'REVENDA_TIPO_dataHHmmss-fff-.zip
                        Dim REVENDA As String = INFO(0)
                        Dim TIPO As String = INFO(1)
                        Try
                            ' ExtractToDirectory creates PastaDecompactada itself. A corrupt or
                            ' unreadable archive throws here and lands in the inner Catch.
                            System.IO.Compression.ZipFile.ExtractToDirectory(arquivo, PastaDecompactada)
                            Trace.TraceLog("Distribuidor_ZIP", "Arquivo " & arquivo & " extraido para " & PastaDecompactada, Me.WriteLog)
                            ArquivosDecompactados = ArquivosDecompactados + 1

                            ' Archive folder per reseller, type and day, e.g.
                            ' STORAGE\R1\MPS\<yyyy-MM-dd>.
                            Dim PathStorage As String = Me.STORAGE & "\" & REVENDA & "\" & TIPO & "\" & Format(DateTime.Now, "yyyy-MM-dd")

                            If System.IO.Directory.Exists(PathStorage).Equals(False) Then System.IO.Directory.CreateDirectory(PathStorage)
                            Trace.TraceLog("Distribuidor_ZIP", "Movendo arquivo para " & PathStorage, Me.WriteLog)
                            Try
                                ' The -M- plus 17-digit timestamp suffix gives repeated arrivals
                                ' of the same package different archive names. A failed move is
                                ' only logged: the ZIP stays in SENDER, and its existing
                                ' extraction folder makes later ticks skip it.
                                My.Computer.FileSystem.MoveFile(arquivo, (PathStorage & "\" & System.IO.Path.GetFileNameWithoutExtension(arquivo) & "-M-" & Format(DateTime.Now, "yyyyMMddHHmmssfff")) & ".zip")
                                Trace.TraceLog("Distribuidor_ZIP", "Arquivo movimentado para " & PathStorage, Me.WriteLog)
                            Catch ex As Exception
                                Trace.TraceLog("Distribuidor_ZIP_Error", "Falha ao movimentar arquivo que obteve sucesso na descompactação. " & ex.Message, True)
                            End Try

                        Catch ex As Exception
                            ' Extraction failed, so the file counts as corrupt. Moving it out of
                            ' SENDER means it is not listed again on the next tick.
                            ArquivosCorrompidos = ArquivosCorrompidos + 1
                            Trace.TraceLog("Distribuidor_ZIP_Error", "Falha ao decompactar arquivo zip. " & ex.Message, True)

                            Dim PathStorageZipError As String = Me.STORAGE & "\ZIP_ERROR\" & Format(DateTime.Now, "yyyy-MM-dd")
                            If System.IO.Directory.Exists(PathStorageZipError).Equals(False) Then System.IO.Directory.CreateDirectory(PathStorageZipError)

                            Try
                                My.Computer.FileSystem.MoveFile(arquivo, (PathStorageZipError & "\" & System.IO.Path.GetFileNameWithoutExtension(arquivo) & "-M-" & Format(DateTime.Now, "yyyyMMddHHmmssfff")) & ".zip")
                                Trace.TraceLog("Distribuidor_ZIP_Error", "Arquivo movimentado para " & PathStorageZipError, True)
                            Catch ex2 As Exception
                                Trace.TraceLog("Distribuidor_ZIP_Error", "Falha ao movimentar arquivo. " & ex2.Message, True)
                            End Try

                        End Try
                    Catch ex As Exception
                        ' Reached when the name cannot be split into REVENDA and TIPO, or when
                        ' creating the ZIP_ERROR folder fails inside the inner Catch. The file
                        ' goes to the same ZIP_ERROR day folder.
                        ArquivosCorrompidos = ArquivosCorrompidos + 1
                        Trace.TraceLog("Distribuidor_ZIP_Error", "Falha primária ao decompactar arquivo zip. " & ex.Message, True)
                        Dim PathStorageZipError As String = Me.STORAGE & "\ZIP_ERROR\" & Format(DateTime.Now, "yyyy-MM-dd")
                        If System.IO.Directory.Exists(PathStorageZipError).Equals(False) Then System.IO.Directory.CreateDirectory(PathStorageZipError)
                        Try
                            My.Computer.FileSystem.MoveFile(arquivo, (PathStorageZipError & "\" & System.IO.Path.GetFileNameWithoutExtension(arquivo) & "-M-" & Format(DateTime.Now, "yyyyMMddHHmmssfff")) & ".zip")
                            Trace.TraceLog("Distribuidor_ZIP_Error", "Arquivo movimentado para " & PathStorageZipError, True)
                        Catch ex2 As Exception
                            Trace.TraceLog("Distribuidor_ZIP_Error", "Falha ao movimentar arquivo. " & ex2.Message, True)
                        End Try
                    End Try
                End If
            Next

            ' Metrics are written only when the run found at least one ZIP, which keeps idle 1.5 s
            ' ticks out of the metric log.
            If ArquivosZip.Count > 0 Then
                Trace.TraceLog("Distribuidor_Metric_ZIP", "Descompactados " & ArquivosDecompactados & " arquivos ZIP em " & DateTime.Now.Subtract(swcic).TotalSeconds.ToString("0.000000") & " segundos", True)
                Trace.TraceLog("Distribuidor_Metric_ZIP", "Arquivos com erro: " & ArquivosCorrompidos, True)
                Try
                Catch ex As Exception
                    Trace.TraceLog("Distribuidor_Metric_ZIP_RegError", ex.Message, True)
                End Try


            End If
        Catch ex As Exception
            Trace.TraceLog("Distribuidor_ZIP", "Falha ao executar Descompactar_Sub. " & ex.Message, True)
        End Try

        ' Re-enabling here, after the outer Try, restarts the timer even when the run failed.
        Me.Ciclo_Unzip.Enabled = True
    End Sub

    ''' <summary>
    ''' Function form of the inventory step, used by Rotina. It scans DistLocation recursively for
    ''' INV_*.mps files, decrypts each Base64 line and passes the fields to WriteInvFile. The key
    ''' and IV are derived from a fixed password and salt, so they must match whatever produced
    ''' these files. ArquivosProcessados counts decrypted lines, not files.
    ''' </summary>
    Function Inventario(ByVal DistLocation As String, ByVal CicloID As String) As Boolean
        Me.Ciclo_INV.Enabled = False
        Dim swcic As DateTime = DateTime.Now
        Dim ArquivosProcessados As Integer = 0

        Trace.TraceLog("Distribuidor_INV", "Buscando por arquivos de Inventário... " & DistLocation, WriteLog)
        Try
            ' Rfc2898DeriveBytes is PBKDF2. Two successive GetBytes(16) calls continue the same
            ' derived stream, so the key is bytes 0-15 and the IV bytes 16-31. RijndaelManaged
            ' keeps its defaults of a 128-bit block, CBC mode and PKCS7 padding.
            Dim bSalt() As Byte = Encoding.ASCII.GetBytes("SALT_PLACEHOLDER")
            Dim pdb As New Rfc2898DeriveBytes("PASSWORD_PLACEHOLDER", bSalt)
            Dim alg As New RijndaelManaged
            alg.Key = pdb.GetBytes(16)
            alg.IV = pdb.GetBytes(16)

            Dim decryptedValue
            Dim bytesToBeDecrypted() As Byte
            Dim decryptedBytes() As Byte
            Dim QtdArquivos As Integer = 0
            ' SearchOption.AllDirectories reaches the per-package folders that the unzip step
            ' creates inside DIST.
            For Each file In Directory.GetFiles(DistLocation, "INV_*.mps", SearchOption.AllDirectories)
                Try
                    Dim Lines As String() = System.IO.File.ReadAllLines(file)

                    For Each line In Lines
                        Try
                            ' Each line is a self-contained ciphertext decrypted with a fresh
                            ' decryptor and the same IV. FromBase64String throws on invalid text,
                            ' and wrong padding throws during the read; both land in the line
                            ' Catch. The plaintext is read as UTF-16 little-endian
                            ' (Encoding.Unicode).
                            bytesToBeDecrypted = Convert.FromBase64String(line)
                            Using mstream As New IO.MemoryStream(bytesToBeDecrypted)
                                Using ms As New IO.MemoryStream
                                    Using cryptostream As New CryptoStream(mstream, alg.CreateDecryptor, CryptoStreamMode.Read)
                                        moveBytes(cryptostream, ms)
                                        decryptedBytes = ms.ToArray
                                        decryptedValue = Encoding.Unicode.GetString(decryptedBytes)
                                    End Using
                                End Using
                            End Using

                            'REVENDA,CLIENTE,DATAHORA exemplo 29/12/2015 11:31:00,BRAND,MODELO,SERIAL,Firmware,UpTime,STATUS,LocalName,Contact,Endereço,HostName,ColorType,DeviceType,MAC ADDRESS,SNMP VERSION no SNMP_V3
                            '0       1      2        3    4     5     6        7      8      9       10     11      12        13       14     15

                            Dim TXT As String() = decryptedValue.ToString.Split(",")

                            Dim Revenda As String = TXT(0).Trim
                            Dim Cliente As String = TXT(1).Trim
                            Dim Leitura As String = TXT(2).Trim
                            Dim Brand As String = TXT(3).Trim
                            Dim Modelo As String = TXT(4).Trim
                            Dim Serial As String = TXT(5).Trim
                            Dim Firmware As String = TXT(6).Trim
                            Dim UpTime As String = TXT(7).Trim
                            Dim Status As String = TXT(8).Trim
                            Dim Local As String = TXT(9).Trim
                            Dim Contato As String = TXT(10).Trim
                            Dim Endereco As String = TXT(11).Trim
                            Dim HostName As String = TXT(12).Trim
                            Dim ColorType As String = TXT(13).Trim
                            Dim DeviceType As String = TXT(14).Trim
                            ' MacAddress stays empty; index 15 is read as SearchProtocol and index
                            ' 16 as HostAgent. With 16 parts, SearchProtocol keeps its value and
                            ' HostAgent stays empty, because the empty Catch only absorbs the
                            ' missing index.
                            Dim MacAddress As String = ""
                            Dim SearchProtocol As String = ""
                            Dim HostAgent As String = ""
                            Try
                                SearchProtocol = TXT(15).Trim
                                HostAgent = TXT(16).Trim
                            Catch ex As Exception

                            End Try

                            ' The Boolean result is not checked, so the line is counted as
                            ' processed even when WriteInvFile returned False.
                            WriteInvFile(Revenda, Cliente, Leitura, Brand, Modelo, Serial, Firmware, UpTime, Status, Local, Contato, Endereco, HostName, ColorType, DeviceType, MacAddress, SearchProtocol, HostAgent)
                            ArquivosProcessados = ArquivosProcessados + 1

                        Catch ex As Exception
                            Trace.TraceLog("Distribuidor_Inv_Error", "Falha ao descriptografar linha de inventário. " & ex.Message, Me.WriteLog)
                            Trace.TraceLog("Distribuidor_Inv_Error", "Linha: " & line, Me.WriteLog)
                            Trace.TraceLog("Distribuidor_Inv_Error", "Arquivo: " & file, Me.WriteLog)
                        End Try
                        My.Computer.FileSystem.DeleteFile(file)
                        Trace.TraceLog("Distribuidor_INV", "Arquivo excluido!", Me.WriteLog)

                    Next
                Catch ex As Exception
                    Trace.TraceLog("Distribuidor_Inv_Error", "Falha ao ler arquivo de inventário " & file & ". " & ex.Message, True)
                    My.Computer.FileSystem.DeleteFile(file)
                    Trace.TraceLog("Distribuidor", "Arquivo excluido!", Me.WriteLog)
                End Try
                ' A 2 ms pause after every file spreads the disk work out.
                Thread.Sleep(2)
            Next
            If ArquivosProcessados > 0 Then
                Trace.TraceLog("Distribuidor_Metric", CicloID & " | " & "Descriptografados " & ArquivosProcessados & " arquivos INV em " & DateTime.Now.Subtract(swcic).TotalSeconds.ToString("0.000000") & " segundos", True)
            End If

            Me.Ciclo_INV.Enabled = True
            Return True
        Catch ex As Exception
            Trace.TraceLog("Distribuidor_INV", "Falha ao executar processamento de inventário. " & ex.Message, True)
            Me.Ciclo_INV.Enabled = True
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Timer form of the inventory step. It lists INV_*.mps under DIST once, then decrypts every
    ''' line of each file and writes one XML per line through WriteInvFile. A file is deleted after
    ''' its last line, or at once if it cannot be read. Failed lines are counted in
    ''' LinhasProcessadasErro without stopping the file, and unreadable files in
    ''' ArquivosProcessadosErro. Because the file is deleted either way, a failed line survives only
    ''' in the log entries written under the WriteLog flag.
    ''' </summary>
    Sub Inventario_Sub()
        Me.Ciclo_INV.Enabled = False
        Dim swcic As DateTime = DateTime.Now
        Dim ArquivosProcessados As Integer = 0
        Dim LinhasProcessadasErro As Integer = 0
        Dim ArquivosProcessadosErro As Integer = 0

        Trace.TraceLog("Distribuidor_INV", "Buscando por arquivos de Inventário... " & Me.DIST, Me.WriteLog)
        Try
            Dim bSalt() As Byte = Encoding.ASCII.GetBytes("SALT_PLACEHOLDER")
            Dim pdb As New Rfc2898DeriveBytes("PASSWORD_PLACEHOLDER", bSalt)
            Dim alg As New RijndaelManaged
            alg.Key = pdb.GetBytes(16)
            ' Same key and IV derivation as Inventario: bytes 0-15 of the PBKDF2 stream for the
            ' key, bytes 16-31 for the IV.
            alg.IV = pdb.GetBytes(16)

            Dim decryptedValue
            Dim bytesToBeDecrypted() As Byte
            Dim decryptedBytes() As Byte
            Dim ThreadSleepOffSet As Integer = 0


            Dim FilesCollection As New System.Collections.ArrayList
            FilesCollection.Clear()
            ' The file list is fixed for this run, so files extracted while it runs are left for
            ' the next tick.
            FilesCollection.AddRange(Directory.GetFiles(Me.DIST, "INV_*.mps", SearchOption.AllDirectories))

            If FilesCollection.Count > 0 Then
                Trace.TraceLog("Distribuidor_Metric_INV", "=======================", True)
                Trace.TraceLog("Distribuidor_Metric_INV", "Arquivos para processar: " & FilesCollection.Count, True)
            End If

            For Each file In FilesCollection
                ThreadSleepOffSet = ThreadSleepOffSet
                Try
                    Dim Lines As String() = System.IO.File.ReadAllLines(file)

                    For Each line In Lines
                        Try
                            ' The same per-line decryption as Inventario: Base64, then AES-sized
                            ' Rijndael in CBC mode, then UTF-16 text.
                            bytesToBeDecrypted = Convert.FromBase64String(line)
                            Using mstream As New IO.MemoryStream(bytesToBeDecrypted)
                                Using ms As New IO.MemoryStream
                                    Using cryptostream As New CryptoStream(mstream, alg.CreateDecryptor, CryptoStreamMode.Read)
                                        moveBytes(cryptostream, ms)
                                        decryptedBytes = ms.ToArray
                                        decryptedValue = Encoding.Unicode.GetString(decryptedBytes)
                                    End Using
                                End Using
                            End Using

                            'REVENDA,CLIENTE,DATAHORA exemplo 29/12/2015 11:31:00,BRAND,MODELO,SERIAL,Firmware,UpTime,STATUS,LocalName,Contact,Endereço,HostName,ColorType,DeviceType,MAC ADDRESS,SNMP VERSION no SNMP_V3
                            '0       1      2        3    4     5     6        7      8      9       10     11      12    13     14    15

                            Dim TXT As String() = decryptedValue.ToString.Split(",")

                            Dim Revenda As String = TXT(0).Trim
                            Dim Cliente As String = TXT(1).Trim
                            Dim Leitura As String = TXT(2).Trim
                            Dim Brand As String = TXT(3).Trim
                            Dim Modelo As String = TXT(4).Trim
                            Dim Serial As String = TXT(5).Trim
                            Dim Firmware As String = TXT(6).Trim
                            Dim UpTime As String = TXT(7).Trim
                            Dim Status As String = TXT(8).Trim
                            Dim Local As String = TXT(9).Trim
                            Dim Contato As String = TXT(10).Trim
                            Dim Endereco As String = TXT(11).Trim
                            Dim HostName As String = TXT(12).Trim
                            Dim ColorType As String = TXT(13).Trim
                            Dim DeviceType As String = TXT(14).Trim
                            Dim MacAddress As String = ""
                            Dim SearchProtocol As String = ""
                            Dim HostAgent As String = ""
                            Try
                                SearchProtocol = TXT(15).Trim
                                HostAgent = TXT(16).Trim
                            Catch ex As Exception

                            End Try

                            WriteInvFile(Revenda, Cliente, Leitura, Brand, Modelo, Serial, Firmware, UpTime, Status, Local, Contato, Endereco, HostName, ColorType, DeviceType, MacAddress, SearchProtocol, HostAgent)
                            ArquivosProcessados = ArquivosProcessados + 1

                        Catch ex As Exception
                            Trace.TraceLog("Distribuidor_Inv_Error", "Falha ao descriptografar linha de inventário. " & ex.Message, Me.WriteLog)
                            Trace.TraceLog("Distribuidor_Inv_Error", "Linha: " & line, Me.WriteLog)
                            Trace.TraceLog("Distribuidor_Inv_Error", "Arquivo: " & file, Me.WriteLog)
                            LinhasProcessadasErro = LinhasProcessadasErro + 1
                        End Try




                    Next
                    ' Deletion follows the line loop, so a file is removed only after every one of
                    ' its lines has been tried.
                    My.Computer.FileSystem.DeleteFile(file)
                    Trace.TraceLog("Distribuidor_INV", "Arquivo excluido!", Me.WriteLog)
                Catch ex As Exception
                    ArquivosProcessadosErro = ArquivosProcessadosErro + 1
                    Trace.TraceLog("Distribuidor_Inv_Error", "Falha ao ler arquivo de inventário " & file & ". " & ex.Message, True)
                    My.Computer.FileSystem.DeleteFile(file)
                    Trace.TraceLog("Distribuidor_INV", "Arquivo excluido!", Me.WriteLog)
                End Try
                ' Yields 1 ms after every twelfth file: ThreadSleepOffSet climbs from 0 to 11, and
                ' on the twelfth file it exceeds 10, so the thread sleeps and the offset resets to
                ' 0.
                If ThreadSleepOffSet > 10 Then
                    Thread.Sleep(1)
                    ThreadSleepOffSet = 0
                Else
                    ThreadSleepOffSet = ThreadSleepOffSet + 1
                End If

            Next
            ' Metrics are logged whenever files were listed, including the error counts, even if
            ' every file failed.
            If FilesCollection.Count > 0 Then
                Trace.TraceLog("Distribuidor_Metric_INV", "Descriptografados " & ArquivosProcessados & " arquivos INV em " & DateTime.Now.Subtract(swcic).TotalSeconds.ToString("0.000000") & " segundos", True)

                Trace.TraceLog("Distribuidor_Metric_INV", "Linhas com erro: " & LinhasProcessadasErro, True)
                Trace.TraceLog("Distribuidor_Metric_INV", "Arquivos com erro: " & ArquivosProcessadosErro, True)
            End If

        Catch ex As Exception
            Trace.TraceLog("Distribuidor_INV", "Falha ao executar processamento de inventário. " & ex.Message, True)
        End Try

        Me.Ciclo_INV.Enabled = True
    End Sub

    ''' <summary>
    ''' Function form of the counter step, used by Rotina. It decrypts CNT_*.mps lines the same way
    ''' as Inventario. Each line yields segment, customer, reading time, serial, type, counter name
    ''' and an integer value, which WriteCntFile stores. Every file is deleted after its loop
    ''' whether or not its lines decrypted.
    ''' </summary>
    Function Contadores(ByVal DistLocation As String, ByVal CicloID As String) As Boolean
        Me.Ciclo_CNT.Enabled = False
        Dim swcic As DateTime = DateTime.Now
        Dim LinhasProcessadas As Integer = 0
        Dim ArquivosProcessods As Integer = 0

        Trace.TraceLog("Distribuidor", "Buscando por arquivos de Contadores... " & DistLocation, Me.WriteLog)
        Try
            ' Same PBKDF2-derived key and IV as the inventory step, so both file kinds must come
            ' from the same encryption setup.
            Dim bSalt() As Byte = Encoding.ASCII.GetBytes("SALT_PLACEHOLDER")
            Dim pdb As New Rfc2898DeriveBytes("PASSWORD_PLACEHOLDER", bSalt)
            Dim alg As New RijndaelManaged
            alg.Key = pdb.GetBytes(16)
            alg.IV = pdb.GetBytes(16)

            Dim decryptedValue
            Dim bytesToBeDecrypted() As Byte
            Dim decryptedBytes() As Byte
            Dim QtdArquivos As Integer = 0

            For Each file In Directory.GetFiles(DistLocation, "CNT_*.mps", SearchOption.AllDirectories)
                Try
                    Dim Lines As String() = System.IO.File.ReadAllLines(file)

                    For Each line In Lines
                        Try
                            bytesToBeDecrypted = Convert.FromBase64String(line)
                            Using mstream As New IO.MemoryStream(bytesToBeDecrypted)
                                Using ms As New IO.MemoryStream
                                    Using cryptostream As New CryptoStream(mstream, alg.CreateDecryptor, CryptoStreamMode.Read)
                                        moveBytes(cryptostream, ms)
                                        decryptedBytes = ms.ToArray
                                        decryptedValue = Encoding.Unicode.GetString(decryptedBytes)
                                    End Using
                                End Using
                            End Using

                            ' Needs at least seven comma-separated parts; fewer throws, and the
                            ' line is logged as failed.
                            Dim TXT As String() = decryptedValue.ToString.Split(",")

                            Dim Segment As String = TXT(0).Trim
                            Dim Customer As String = TXT(1).Trim
                            Dim Leitura As String = TXT(2).Trim
                            Dim Serial As String = TXT(3).Trim
                            Dim Tipo As String = TXT(4).Trim
                            Dim Contador As String = TXT(5).Trim
                            ' The text is converted to Integer by VB's implicit conversion: "1500"
                            ' becomes 1500. Non-numeric text, or a value outside the Int32 range,
                            ' throws and fails the line.
                            Dim Valor As Integer = TXT(6).Trim

                            Dim SearchProtocol As String = ""
                            Dim HostAgent As String = ""
                            Try
                                SearchProtocol = TXT(7).Trim
                                HostAgent = TXT(8).Trim
                            Catch ex As Exception

                            End Try

                            ' A case-insensitive match on uniserv and usagecounter writes two
                            ' files with the same Valor. One uses the counter name life and the
                            ' other the original name. For example, Contador total with Valor 500
                            ' gives ..._LIFE.xml and ..._TOTAL.xml, each holding 500. And
                            ' evaluates both comparisons, which here gives the same result as
                            ' AndAlso.
                            If Segment.ToLower.Equals("uniserv") And Tipo.ToLower.Equals("usagecounter") Then
                                WriteCntFile(Segment, Customer, Leitura, Serial, Tipo, "life", Valor, SearchProtocol, HostAgent)
                                WriteCntFile(Segment, Customer, Leitura, Serial, Tipo, Contador, Valor, SearchProtocol, HostAgent)
                            Else
                                WriteCntFile(Segment, Customer, Leitura, Serial, Tipo, Contador, Valor, SearchProtocol, HostAgent)
                            End If
                            LinhasProcessadas = LinhasProcessadas + 1
                        Catch ex As Exception
                            Trace.TraceLog("Distribuidor_Cnt_Error", "Falha ao descriptografar linha de contador. " & ex.Message, True)
                            Trace.TraceLog("Distribuidor_Cnt_Error", "Linha: " & line, True)
                            Trace.TraceLog("Distribuidor_Cnt_Error", "Arquivo: " & file, True)
                        End Try
                    Next
                    ArquivosProcessods = ArquivosProcessods + 1
                Catch ex As Exception
                    Trace.TraceLog("Distribuidor_Cnt_Error", "Falha ao ler arquivo de contador " & file & ". " & ex.Message, True)
                End Try

                ' The delete sits outside the per-file Try. If it throws, control jumps to the
                ' outer Catch, the remaining files wait for a later run, and the function returns
                ' False.
                My.Computer.FileSystem.DeleteFile(file)
                Trace.TraceLog("Distribuidor", "Arquivo excluido!", Me.WriteLog)
                ' A 2 ms pause after each file, as in the other function-form steps.
                System.Threading.Thread.Sleep(2)
            Next

            If ArquivosProcessods > 0 Then
                Trace.TraceLog("Distribuidor_Metric", CicloID & " | " & "Descriptografados " & LinhasProcessadas & " linhas de CNT de  " & ArquivosProcessods & " arquivos em " & DateTime.Now.Subtract(swcic).TotalSeconds.ToString("0.000000") & " segundos", True)
            End If
            Me.Ciclo_CNT.Enabled = True
            Return True
        Catch ex As Exception
            Trace.TraceLog("Distribuidor", "Falha ao executar processamento de contadores. " & ex.Message, True)
            Me.Ciclo_CNT.Enabled = True
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Timer form of the counter step. It uses the same per-line decryption and parsing as
    ''' Contadores over a list of CNT_*.mps files taken once from DIST. It keeps separate counts for
    ''' failed lines and unreadable files, and yields 1 ms every twelfth file. Each file is deleted
    ''' after processing, even if some of its lines failed.
    ''' </summary>
    Sub Contadores_Sub()
        Me.Ciclo_CNT.Enabled = False
        Dim swcic As DateTime = DateTime.Now
        Dim LinhasProcessadas As Integer = 0
        Dim ArquivosProcessods As Integer = 0
        Dim LinhasProcessadasErro As Integer = 0
        Dim ArquivosProcessodsErro As Integer = 0

        Trace.TraceLog("Distribuidor", "Buscando por arquivos de Contadores... " & Me.DIST, Me.WriteLog)
        Try
            Dim bSalt() As Byte = Encoding.ASCII.GetBytes("SALT_PLACEHOLDER")
            Dim pdb As New Rfc2898DeriveBytes("PASSWORD_PLACEHOLDER", bSalt)
            Dim alg As New RijndaelManaged
            alg.Key = pdb.GetBytes(16)
            alg.IV = pdb.GetBytes(16)

            Dim decryptedValue
            Dim bytesToBeDecrypted() As Byte
            Dim decryptedBytes() As Byte
            Dim ThreadSleepOffSet As Integer = 0

            Dim FilesCollection As New System.Collections.ArrayList
            FilesCollection.Clear()
            FilesCollection.AddRange(Directory.GetFiles(Me.DIST, "CNT_*.mps", SearchOption.AllDirectories))

            If FilesCollection.Count > 0 Then
                Trace.TraceLog("Distribuidor_Metric_CNT", "=======================", True)
                Trace.TraceLog("Distribuidor_Metric_CNT", "Arquivos para processar: " & FilesCollection.Count, True)
            End If

            For Each file In FilesCollection
                ThreadSleepOffSet = ThreadSleepOffSet
                Try
                    Dim Lines As String() = System.IO.File.ReadAllLines(file)

                    For Each line In Lines
                        Try
                            bytesToBeDecrypted = Convert.FromBase64String(line)
                            Using mstream As New IO.MemoryStream(bytesToBeDecrypted)
                                Using ms As New IO.MemoryStream
                                    Using cryptostream As New CryptoStream(mstream, alg.CreateDecryptor, CryptoStreamMode.Read)
                                        moveBytes(cryptostream, ms)
                                        decryptedBytes = ms.ToArray
                                        decryptedValue = Encoding.Unicode.GetString(decryptedBytes)
                                    End Using
                                End Using
                            End Using

                            Dim TXT As String() = decryptedValue.ToString.Split(",")

                            Dim Segment As String = TXT(0).Trim
                            Dim Customer As String = TXT(1).Trim
                            Dim Leitura As String = TXT(2).Trim
                            Dim Serial As String = TXT(3).Trim
                            Dim Tipo As String = TXT(4).Trim
                            Dim Contador As String = TXT(5).Trim
                            Dim Valor As Integer = TXT(6).Trim

                            Dim SearchProtocol As String = ""
                            Dim HostAgent As String = ""
                            Try
                                SearchProtocol = TXT(7).Trim
                                HostAgent = TXT(8).Trim
                            Catch ex As Exception

                            End Try

                            ' The uniserv usagecounter case writes an extra life counter before
                            ' the named one; all other lines write a single file.
                            If Segment.ToLower.Equals("uniserv") And Tipo.ToLower.Equals("usagecounter") Then
                                WriteCntFile(Segment, Customer, Leitura, Serial, Tipo, "life", Valor, SearchProtocol, HostAgent)
                                WriteCntFile(Segment, Customer, Leitura, Serial, Tipo, Contador, Valor, SearchProtocol, HostAgent)
                            Else
                                WriteCntFile(Segment, Customer, Leitura, Serial, Tipo, Contador, Valor, SearchProtocol, HostAgent)
                            End If
                            LinhasProcessadas = LinhasProcessadas + 1
                        Catch ex As Exception
                            LinhasProcessadasErro = LinhasProcessadasErro + 1
                            Trace.TraceLog("Distribuidor_Cnt_Error", "Falha ao descriptografar linha de contador. " & ex.Message, True)
                            Trace.TraceLog("Distribuidor_Cnt_Error", "Linha: " & line, True)
                            Trace.TraceLog("Distribuidor_Cnt_Error", "Arquivo: " & file, True)
                        End Try
                    Next
                    ArquivosProcessods = ArquivosProcessods + 1
                Catch ex As Exception
                    ArquivosProcessodsErro = ArquivosProcessodsErro + 1
                    Trace.TraceLog("Distribuidor_Cnt_Error", "Falha ao ler arquivo de contador " & file & ". " & ex.Message, True)
                End Try
                ' Outside the per-file Try: a delete that throws ends the loop through the outer
                ' Catch, and the remaining files wait for the next tick.
                My.Computer.FileSystem.DeleteFile(file)
                Trace.TraceLog("Distribuidor", "Arquivo excluido!", Me.WriteLog)
                If ThreadSleepOffSet > 10 Then
                    Thread.Sleep(1)
                    ThreadSleepOffSet = 0
                Else
                    ThreadSleepOffSet = ThreadSleepOffSet + 1
                End If
            Next
            If FilesCollection.Count > 0 Then
                Trace.TraceLog("Distribuidor_Metric_CNT", "Descriptografados " & LinhasProcessadas & " linhas de CNT de  " & ArquivosProcessods & " arquivos em " & DateTime.Now.Subtract(swcic).TotalSeconds.ToString("0.000000") & " segundos", True)
                Trace.TraceLog("Distribuidor_Metric_CNT", "Linhas com erro: " & LinhasProcessadasErro, True)
                Trace.TraceLog("Distribuidor_Metric_CNT", "Arquivos com erro: " & ArquivosProcessodsErro, True)
            End If

        Catch ex As Exception
            Trace.TraceLog("Distribuidor", "Falha ao executar processamento de contadores. " & ex.Message, True)
        End Try
        Me.Ciclo_CNT.Enabled = True
    End Sub

    ''' <summary>
    ''' Variant of Contadores_Sub that decrypts and parses each line in two separate Try blocks. It
    ''' collects the decrypted lines of the current file in DESCRIPTEDLIST, which is cleared at the
    ''' start of each file. Parsing, counting, deletion and throttling follow Contadores_Sub.
    ''' </summary>
    Sub Contadores_Sub_New()
        Me.Ciclo_CNT.Enabled = False
        Dim swcic As DateTime = DateTime.Now
        Dim LinhasProcessadas As Integer = 0
        Dim ArquivosProcessods As Integer = 0
        Dim LinhasProcessadasErro As Integer = 0
        Dim ArquivosProcessodsErro As Integer = 0

        Trace.TraceLog("Distribuidor", "Buscando por arquivos de Contadores... " & Me.DIST, Me.WriteLog)
        Try
            Dim bSalt() As Byte = Encoding.ASCII.GetBytes("SALT_PLACEHOLDER")
            Dim decryptedValue As String = String.Empty
            Dim pdb As New Rfc2898DeriveBytes("PASSWORD_PLACEHOLDER", bSalt)
            Dim alg As New RijndaelManaged
            alg.Key = pdb.GetBytes(16)
            alg.IV = pdb.GetBytes(16)

            Dim bytesToBeDecrypted() As Byte
            Dim decryptedBytes() As Byte
            Dim ThreadSleepOffSet As Integer = 0

            Dim FilesCollection As New System.Collections.ArrayList
            FilesCollection.Clear()
            FilesCollection.AddRange(Directory.GetFiles(Me.DIST, "CNT_*.mps", SearchOption.AllDirectories))

            If FilesCollection.Count > 0 Then
                Trace.TraceLog("Distribuidor_Metric_CNT", "=======================", True)
                Trace.TraceLog("Distribuidor_Metric_CNT", "Arquivos para processar: " & FilesCollection.Count, True)
            End If
            ' Created once per run and cleared per file, so it only ever holds the lines of the
            ' file being processed.
            Dim DESCRIPTEDLIST As New ArrayList
            For Each file In FilesCollection
                ThreadSleepOffSet = ThreadSleepOffSet
                DESCRIPTEDLIST.Clear()

                Try
                    Dim Lines As String() = System.IO.File.ReadAllLines(file)

                    For Each line In Lines
                        Try
                            bytesToBeDecrypted = Convert.FromBase64String(line)
                            Using mstream As New IO.MemoryStream(bytesToBeDecrypted)
                                Using ms As New IO.MemoryStream
                                    Using cryptostream As New CryptoStream(mstream, alg.CreateDecryptor, CryptoStreamMode.Read)
                                        moveBytes(cryptostream, ms)
                                        decryptedBytes = ms.ToArray
                                        decryptedValue = Encoding.Unicode.GetString(decryptedBytes)
                                        DESCRIPTEDLIST.Add(decryptedValue)
                                    End Using
                                End Using
                            End Using
                        Catch ex As Exception

                        End Try

                        Try
                            Dim TXT As String() = decryptedValue.ToString.Split(",")

                            Dim Segment As String = TXT(0).Trim
                            Dim Customer As String = TXT(1).Trim
                            Dim Leitura As String = TXT(2).Trim
                            Dim Serial As String = TXT(3).Trim
                            Dim Tipo As String = TXT(4).Trim
                            Dim Contador As String = TXT(5).Trim
                            Dim Valor As Integer = TXT(6).Trim

                            Dim SearchProtocol As String = ""
                            Dim HostAgent As String = ""
                            Try
                                SearchProtocol = TXT(7).Trim
                                HostAgent = TXT(8).Trim
                            Catch ex As Exception

                            End Try

                            If Segment.ToLower.Equals("uniserv") And Tipo.ToLower.Equals("usagecounter") Then
                                WriteCntFile(Segment, Customer, Leitura, Serial, Tipo, "life", Valor, SearchProtocol, HostAgent)
                                WriteCntFile(Segment, Customer, Leitura, Serial, Tipo, Contador, Valor, SearchProtocol, HostAgent)
                            Else
                                WriteCntFile(Segment, Customer, Leitura, Serial, Tipo, Contador, Valor, SearchProtocol, HostAgent)
                            End If
                            LinhasProcessadas = LinhasProcessadas + 1
                        Catch ex As Exception
                            LinhasProcessadasErro = LinhasProcessadasErro + 1
                            Trace.TraceLog("Distribuidor_Cnt_Error", "Falha ao descriptografar linha de contador. " & ex.Message, True)
                            Trace.TraceLog("Distribuidor_Cnt_Error", "Linha: " & line, True)
                            Trace.TraceLog("Distribuidor_Cnt_Error", "Arquivo: " & file, True)
                        End Try
                    Next
                    ArquivosProcessods = ArquivosProcessods + 1
                Catch ex As Exception
                    ArquivosProcessodsErro = ArquivosProcessodsErro + 1
                    Trace.TraceLog("Distribuidor_Cnt_Error", "Falha ao ler arquivo de contador " & file & ". " & ex.Message, True)
                End Try
                My.Computer.FileSystem.DeleteFile(file)
                Trace.TraceLog("Distribuidor", "Arquivo excluido!", Me.WriteLog)
                If ThreadSleepOffSet > 10 Then
                    Thread.Sleep(1)
                    ThreadSleepOffSet = 0
                Else
                    ThreadSleepOffSet = ThreadSleepOffSet + 1
                End If
            Next
            If FilesCollection.Count > 0 Then
                Trace.TraceLog("Distribuidor_Metric_CNT", "Descriptografados " & LinhasProcessadas & " linhas de CNT de  " & ArquivosProcessods & " arquivos em " & DateTime.Now.Subtract(swcic).TotalSeconds.ToString("0.000000") & " segundos", True)
                Trace.TraceLog("Distribuidor_Metric_CNT", "Linhas com erro: " & LinhasProcessadasErro, True)
                Trace.TraceLog("Distribuidor_Metric_CNT", "Arquivos com erro: " & ArquivosProcessodsErro, True)
            End If
        Catch ex As Exception
            Trace.TraceLog("Distribuidor", "Falha ao executar processamento de contadores. " & ex.Message, True)
        End Try
        Me.Ciclo_CNT.Enabled = True
    End Sub

    ''' <summary>
    ''' Function form of the supplies step, used by Rotina. Each SINF_*.mps file under DistLocation
    ''' is one DES-encrypted document, decrypted as a whole into SPL\&lt;name&gt;.xml. The source is
    ''' deleted afterwards whether or not decryption worked, and LinhasProcessadas counts files
    ''' written without error.
    ''' </summary>
    Function Suprimentos(ByVal DistLocation As String, ByVal CicloID As String) As Boolean
        Me.Ciclo_SPL.Enabled = False
        Dim swcic As DateTime = DateTime.Now
        Dim LinhasProcessadas As Integer = 0

        Trace.TraceLog("Distribuidor", "Buscando por arquivos de Suprimentos... " & DistLocation, Me.WriteLog)
        Try
            Trace.TraceLog("Distribuidor", "Carregando DESCryptoServiceProvider()" & DistLocation, Me.WriteLog)
            ' DES requires an 8-byte key and IV, so both ASCII strings must encode to exactly 8
            ' bytes, or the setters throw and the whole run fails. The provider keeps its defaults
            ' of CBC mode and PKCS7 padding.
            Dim desencryption As New DESCryptoServiceProvider()
            desencryption.Key = ASCIIEncoding.ASCII.GetBytes("CHANGEME")
            desencryption.IV = ASCIIEncoding.ASCII.GetBytes("CHANGEME")

            Dim QtdArquivos As Integer = 0

            For Each file In Directory.GetFiles(DistLocation, "SINF_*.mps", SearchOption.AllDirectories)
                Try
                    ' The file is decrypted as a stream and read as text with StreamReader's
                    ' default UTF-8 decoding. StreamWriter writes it back as UTF-8 and overwrites
                    ' any existing file with the same name.
                    Dim fs As New FileStream(file, FileMode.Open, FileAccess.Read)
                    Dim decryptor As ICryptoTransform = desencryption.CreateDecryptor()
                    Dim crypStream As New CryptoStream(fs, decryptor, CryptoStreamMode.Read)
                    ' The output name is the input base name with .xml, e.g. SINF_R1-0001.mps
                    ' becomes SPL\SINF_R1-0001.xml. Files with equal names from different DIST
                    ' subfolders overwrite each other.
                    Dim temp As New StreamWriter(SPL & "\" & System.IO.Path.GetFileNameWithoutExtension(file) & ".xml")
                    Try
                        temp.Write((New StreamReader(crypStream).ReadToEnd))
                        temp.Flush()
                        temp.Close()
                        fs.Close()
                        LinhasProcessadas = LinhasProcessadas + 1
                    Catch ex As Exception
                        Trace.TraceLog("Distribuidor_SPL_error", "Try:3 - Falha ao descriptografar o arquivo " & file & ". " & ex.Message, True)
                        temp.Flush()
                        temp.Close()
                        fs.Close()
                    End Try

                Catch ex As Exception
                    Trace.TraceLog("Distribuidor_SPL_error", "Try:2 - Falha ao descriptografar o arquivo " & file & ". " & ex.Message, True)
                End Try
                ' The delete has its own Try, so a locked file is only logged and the loop moves
                ' on to the next one.
                Try
                    My.Computer.FileSystem.DeleteFile(file)
                Catch ex As Exception
                    Trace.TraceLog("Distribuidor_SPL_error", "Try:4 - Falha ao excluir arquivo. " & ex.Message, True)
                End Try
                Thread.Sleep(2)
            Next

            desencryption.Dispose()
            If LinhasProcessadas > 0 Then
                Trace.TraceLog("Distribuidor_Metric", CicloID & " | " & "Descriptografados " & LinhasProcessadas & " arquivos de SINV em " & DateTime.Now.Subtract(swcic).TotalSeconds.ToString("0.000000") & " segundos", True)
            End If

            Me.Ciclo_SPL.Enabled = True
            Return True
        Catch ex As Exception
            Trace.TraceLog("Distribuidor_SPL_error", "Try:1 - Falha ao Suprimentos. " & ex.Message, True)
            Me.Ciclo_SPL.Enabled = True
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Timer form of the supplies step. SINF_*.mps files are processed in sorted order and routed
    ''' per reseller into &lt;parent of SPL&gt;\PARTNER\&lt;revenda&gt;\ instead of SPL itself. The
    ''' reseller comes from the file name and is checked with IsInsideFolder before anything is
    ''' opened. Any failure, including that check, is logged, and the source file is deleted anyway.
    ''' </summary>
    Sub Suprimentos_Sub()
        Me.Ciclo_SPL.Enabled = False
        Dim swcic As DateTime = DateTime.Now
        Dim LinhasProcessadas As Integer = 0
        Dim LinhasProcessadasErro As Integer = 0

        Trace.TraceLog("Distribuidor_SPL", "Buscando por arquivos de Suprimentos... " & Me.DIST, Me.WriteLog)
        Try
            Trace.TraceLog("Distribuidor_SPL", "Carregando DESCryptoServiceProvider()" & Me.DIST, Me.WriteLog)
            Dim desencryption As New DESCryptoServiceProvider()
            desencryption.Key = ASCIIEncoding.ASCII.GetBytes("CHANGEME")
            desencryption.IV = ASCIIEncoding.ASCII.GetBytes("CHANGEME")

            Dim ThreadSleepOffSet As Integer = 0

            Dim FilesCollection As New System.Collections.ArrayList
            FilesCollection.Clear()
            FilesCollection.AddRange(Directory.GetFiles(Me.DIST, "SINF_*.mps", SearchOption.AllDirectories))
            FilesCollection.Sort()
            If FilesCollection.Count > 0 Then
                Trace.TraceLog("Distribuidor_Metric_SPL", "=======================", True)
                Trace.TraceLog("Distribuidor_Metric_SPL", "Arquivos para processar: " & FilesCollection.Count, True)
            End If

            For Each file In FilesCollection
                ThreadSleepOffSet = ThreadSleepOffSet
                Try
                    ' Underscores become dashes before the split: SINF_R1-0001.mps becomes
                    ' SINF-R1-0001, which splits into {SINF, R1, 0001} and gives revenda R1. A
                    ' name with nothing after SINF_ has no index 1, so it throws into the Catch
                    ' below.
                    Dim FileInfo As String() = Path.GetFileNameWithoutExtension(file).Replace("_", "-").Split("-")
                    Dim revenda As String = FileInfo(1)
                    ' With SPL = D:\X\TEMP, the parent is D:\X and the target is D:\X\PARTNER\R1\.
                    Dim PahSupplies As String = String.Format("{0}\PARTNER\{1}\", IO.Directory.GetParent(SPL).FullName, revenda)
                    ' Rejects a revenda that climbs out of PARTNER: revenda .. resolves to D:\X\
                    ' and fails the prefix test. The IOException reaches the Catch below, and the
                    ' file is then deleted without any output.
                    If Not IsInsideFolder(IO.Directory.GetParent(SPL).FullName & "\PARTNER", PahSupplies) Then Throw New IOException("Caminho fora do diretório de destino: " & PahSupplies)
                    Dim fs As New FileStream(file, FileMode.Open, FileAccess.Read)
                    Dim decryptor As ICryptoTransform = desencryption.CreateDecryptor()
                    Dim crypStream As New CryptoStream(fs, decryptor, CryptoStreamMode.Read)
                    ' CreateDirectory does nothing when the folder already exists, so it is safe
                    ' to call for every file.
                    IO.Directory.CreateDirectory(PahSupplies)
                    Dim temp As New StreamWriter(PahSupplies & System.IO.Path.GetFileNameWithoutExtension(file) & ".xml")
                    Try
                        temp.Write((New StreamReader(crypStream).ReadToEnd))
                        temp.Flush()
                        temp.Close()
                        fs.Close()
                        LinhasProcessadas = LinhasProcessadas + 1
                    Catch ex As Exception
                        Trace.TraceLog("Distribuidor_SPL_error", "Try:3 - Falha ao descriptografar o arquivo " & file & ". " & ex.Message, True)
                        temp.Flush()
                        temp.Close()
                        fs.Close()
                        LinhasProcessadasErro = LinhasProcessadasErro + 1
                    End Try
                Catch ex As Exception
                    Trace.TraceLog("Distribuidor_SPL_error", "Try:2 - Falha ao descriptografar o arquivo " & file & ". " & ex.Message, True)
                End Try
                Try
                    My.Computer.FileSystem.DeleteFile(file)
                Catch ex As Exception
                    Trace.TraceLog("Distribuidor_SPL_error", "Try:4 - Falha ao excluir arquivo. " & ex.Message, True)
                End Try
                If ThreadSleepOffSet > 10 Then
                    Thread.Sleep(1)
                    ThreadSleepOffSet = 0
                Else
                    ThreadSleepOffSet = ThreadSleepOffSet + 1
                End If
            Next
            desencryption.Dispose()
            ' Files that fail before decryption starts, such as name or path errors, are logged as
            ' Try:2 but are not included in LinhasProcessadasErro.
            If FilesCollection.Count > 0 Then
                Trace.TraceLog("Distribuidor_Metric_SPL", "Descriptografados " & LinhasProcessadas & " arquivos de SINV em " & DateTime.Now.Subtract(swcic).TotalSeconds.ToString("0.000000") & " segundos", True)
                Trace.TraceLog("Distribuidor_Metric_SPL", "Arquivos com erro: " & LinhasProcessadasErro, True)
            End If
        Catch ex As Exception
            Trace.TraceLog("Distribuidor_SPL_error", "Try:1 - Falha ao Suprimentos. " & ex.Message, True)
        End Try
        Me.Ciclo_SPL.Enabled = True
    End Sub
    ''' <summary>
    ''' Handles SRV_*.mps agent inventory files in the same whole-file DES way as the supplies
    ''' handler. Output goes to MPS\&lt;REVENDA&gt;\&lt;name&gt;.xml, with the reseller taken from
    ''' the file name and the path checked by IsInsideFolder. The source is deleted whether or not
    ''' it was decrypted.
    ''' </summary>
    Sub Agentes_Sub()
        Me.Ciclo_AGT.Enabled = False
        Dim swcic As DateTime = DateTime.Now
        Dim LinhasProcessadas As Integer = 0
        Dim LinhasProcessadasErro As Integer = 0

        Trace.TraceLog("Distribuidor_SRV", "Buscando por arquivos de Inventário de Agentes em " & Me.DIST, Me.WriteLog)
        Try
            Trace.TraceLog("Distribuidor_SRV", "Carregando DESCryptoServiceProvider()", Me.WriteLog)
            Dim desencryption As New DESCryptoServiceProvider()
            desencryption.Key = ASCIIEncoding.ASCII.GetBytes("CHANGEME")
            desencryption.IV = ASCIIEncoding.ASCII.GetBytes("CHANGEME")

            Dim ThreadSleepOffSet As Integer = 0

            Dim FilesCollection As New System.Collections.ArrayList
            FilesCollection.Clear()
            ' Recursive search over DIST, like the other processors; the list is fixed for this
            ' run.
            FilesCollection.AddRange(Directory.GetFiles(Me.DIST, "SRV_*.mps", SearchOption.AllDirectories))

            If FilesCollection.Count > 0 Then
                Trace.TraceLog("Distribuidor_Metric_SRV", "=======================", True)
                Trace.TraceLog("Distribuidor_Metric_SRV", "Arquivos para processar: " & FilesCollection.Count, True)
            End If

            For Each file In FilesCollection
                ThreadSleepOffSet = ThreadSleepOffSet
                Try
                    'SERVICOS_0028debca-d221-48e0-9af3-f7dfe6bbcc54-065fb053-18b9-423f-baf4-556be98d1473.xml
                    Dim FileX As String() = System.IO.Path.GetFileNameWithoutExtension(file).Replace("SRV_", "").Split("-")

                    Dim REVENDA As String = FileX(0)
                    Dim SaidaSrv As String = Me.MPS & "\" & REVENDA & "\" & System.IO.Path.GetFileNameWithoutExtension(file) & ".xml"
                    ' The same containment rule as the inventory and counter writers: a REVENDA of
                    ' .. would land beside MPS, so it is refused before the source is opened.
                    If Not IsInsideFolder(Me.MPS, SaidaSrv) Then Throw New IOException("Caminho fora do diretório de destino: " & SaidaSrv)
                    Directory.CreateDirectory(Path.GetDirectoryName(SaidaSrv))

                    Dim fs As New FileStream(file, FileMode.Open, FileAccess.Read)
                    Dim decryptor As ICryptoTransform = desencryption.CreateDecryptor()
                    Dim crypStream As New CryptoStream(fs, decryptor, CryptoStreamMode.Read)
                    ' Rebuilds the same path as SaidaSrv, so the checked path and the written path
                    ' match.
                    Dim temp As New StreamWriter(Me.MPS & "\" & REVENDA & "\" & System.IO.Path.GetFileNameWithoutExtension(file) & ".xml")
                    Try
                        temp.Write((New StreamReader(crypStream).ReadToEnd))
                        temp.Flush()
                        temp.Close()
                        fs.Close()
                        LinhasProcessadas = LinhasProcessadas + 1
                    Catch ex As Exception
                        Trace.TraceLog("Distribuidor_SRV_error", "Try:3 - Falha ao descriptografar o arquivo " & file & ". " & ex.Message, True)
                        temp.Flush()
                        temp.Close()
                        fs.Close()
                        LinhasProcessadasErro = LinhasProcessadasErro + 1
                    End Try
                Catch ex As Exception
                    Trace.TraceLog("Distribuidor_SRV_error", "Try:2 - Falha ao descriptografar o arquivo " & file & ". " & ex.Message, True)
                End Try

                Try
                    My.Computer.FileSystem.DeleteFile(file)
                Catch ex As Exception
                    Trace.TraceLog("Distribuidor_SRV_error", "Try:4 - Falha ao excluir arquivo. " & ex.Message, True)
                End Try
                ' Same every-twelfth-file 1 ms yield as the other timer handlers.
                If ThreadSleepOffSet > 10 Then
                    Thread.Sleep(1)
                    ThreadSleepOffSet = 0
                Else
                    ThreadSleepOffSet = ThreadSleepOffSet + 1
                End If
            Next

            desencryption.Dispose()
            If FilesCollection.Count > 0 Then
                Trace.TraceLog("Distribuidor_Metric_SRV", "Descriptografados " & LinhasProcessadas & " arquivos de SRV em " & DateTime.Now.Subtract(swcic).TotalSeconds.ToString("0.000000") & " segundos", True)
                Trace.TraceLog("Distribuidor_Metric_SRV", "Arquivos com erro: " & LinhasProcessadasErro, True)
            End If

        Catch ex As Exception
            Trace.TraceLog("Distribuidor_SRV_error", "Try:1 - Falha ao Suprimentos. " & ex.Message, True)
        End Try
        Me.Ciclo_AGT.Enabled = True
    End Sub

    ''' <summary>
    ''' Removes top-level folders of DIST that hold no .mps or .cpja files directly inside them. It
    ''' counts deletions, folders kept because they still have such content, and failures. Only each
    ''' folder's own files are checked: subfolders are not searched, and DeleteAllContents removes
    ''' them along with everything else.
    ''' </summary>
    Sub Cleaner_DIST_Sub()
        Me.Ciclo_Cleaner_DIST.Enabled = False
        Dim swcic As DateTime = DateTime.Now
        Dim QtdExcluidos As Integer = 0
        Dim QtdErro As Integer = 0
        Dim QtdConteudoTrue As Integer = 0

        Trace.TraceLog("Distribuidor_Cleaner_DIST", "Buscando por pastas vazias em " & Me.DIST, Me.WriteLog)
        Try
            'Deleta pasta se nao tiver conteudo
            Dim FolderCollection As New System.Collections.ArrayList
            FolderCollection.Clear()
            ' GetDirectories without a search option returns only the direct children of DIST,
            ' i.e. one folder per extracted package.
            FolderCollection.AddRange(Directory.GetDirectories(Me.DIST))

            If FolderCollection.Count > 0 Then
                Trace.TraceLog("Distribuidor_Metric_Cleaner_DIST", "=======================", True)
                Trace.TraceLog("Distribuidor_Metric_Cleaner_DIST", "Diretorios para exclusão: " & FolderCollection.Count, True)
            End If

            For Each folder In FolderCollection
                Try
                    ' Count here is the LINQ extension applied to the returned array. A folder
                    ' must lack both extensions to be deleted.
                    If Directory.GetFiles(folder, "*.mps").Count.Equals(0) AndAlso Directory.GetFiles(folder, "*.cpja").Count.Equals(0) Then
                        ' Removing a package folder also re-arms Descompactar_Sub for a ZIP of the
                        ' same name still waiting in SENDER, because its skip test checks for this
                        ' folder.
                        My.Computer.FileSystem.DeleteDirectory(folder, FileIO.DeleteDirectoryOption.DeleteAllContents)
                        QtdExcluidos = QtdExcluidos + 1
                    Else
                        QtdConteudoTrue = QtdConteudoTrue + 1
                    End If
                Catch ex As Exception
                    ' A folder that cannot be deleted, for example because a file in it is in use,
                    ' is retried on the next 60 s tick.
                    Trace.TraceLog("Distribuidor_Cleaner_DIST", "Falha ao exlcuir diretório " & folder & ". " & ex.Message, Me.WriteLog)
                    QtdErro = QtdErro + 1
                End Try
            Next

            If FolderCollection.Count > 0 Then
                Trace.TraceLog("Distribuidor_Metric_Cleaner_DIST", "Excluidos " & QtdExcluidos & " diretórios em  " & Me.DIST & " em " & DateTime.Now.Subtract(swcic).TotalSeconds.ToString("0.000000") & " segundos", True)
                Trace.TraceLog("Distribuidor_Metric_Cleaner_DIST", "Não foi possivel excluir por erro: " & QtdErro, True)
                Trace.TraceLog("Distribuidor_Metric_Cleaner_DIST", "Não foi possivel excluir por conteudo: " & QtdConteudoTrue, True)
            End If
        Catch ex As Exception
            Trace.TraceLog("Distribuidor_Cleaner_DIST_Error", "Falha ao executar Cleaner_DIST_Sub. " & ex.Message, True)
        End Try
        Me.Ciclo_Cleaner_DIST.Enabled = True
    End Sub

    ''' <summary>
    ''' Copies one stream to another in chunks until Read returns 0. For the CryptoStreams above,
    ''' that point is reached only after the last block has been decrypted and its padding removed.
    ''' bytes(2048) has 2049 elements because VB takes the upper bound, and each Read asks for at
    ''' most Length - 1 = 2048 bytes. A short read writes only its cb bytes.
    ''' </summary>
    Public Sub moveBytes(ByVal fonte As System.IO.Stream,
                         ByVal destino As System.IO.Stream)
        ' Initialize the bytes array with a byte read from the memory stream.
        Dim bytes(2048) As Byte

        Dim cb As Integer = fonte.Read(bytes, 0, bytes.Length - 1)
        While cb <> 0
            destino.Write(bytes, 0, cb)
            cb = fonte.Read(bytes, 0, bytes.Length - 1)
        End While

    End Sub

    ''' <summary>
    ''' Writes one inventory reading as
    ''' MPS\&lt;Revenda&gt;\INV_&lt;Revenda&gt;_&lt;Cliente&gt;_&lt;Serial&gt;_&lt;date&gt;.xml,
    ''' with one element per field under an MPS root. The reading time goes through TrataData, then
    ''' spaces become _ and colons become -, e.g. DD/MM/AAAA hh:mm:ss gives AAAA-MM-DD_hh-mm-ss.
    ''' Returns False when the path leaves MPS or the write fails. A malformed reading time throws
    ''' from TrataData straight to the caller.
    ''' </summary>
    Public Function WriteInvFile(ByVal Revenda As String, ByVal Cliente As String, ByVal Leitura As String, ByVal Brand As String, ByVal Modelo As String, ByVal Serial As String, ByVal Firmware As String, ByVal UpTime As String, ByVal Status As String, ByVal Local As String, ByVal Contato As String, ByVal Endereco As String, ByVal HostName As String, ByVal ColorType As String, ByVal DeviceType As String, ByVal MacAddress As String, ByVal SearchProtocol As String, ByVal HostAgent As String) As Boolean
        Dim DataHoraInv As String = TrataData(Leitura)
        Dim MPSspool As String = Me.MPS & "\" & Revenda & "\INV_" & Revenda & "_" & Cliente & "_" & Serial & "_" & DataHoraInv.Replace(" ", "_").Replace(":", "-") & ".xml"
        ' GetFullPath collapses .. segments, so a Revenda of .. would place the file beside MPS
        ' and is refused here.
        If Not IsInsideFolder(Me.MPS, MPSspool) Then
            Trace.TraceLog("Distribuidor", "Caminho de inventário fora do diretório MPS: " & MPSspool, Me.WriteLog)
            Return False
        End If
        If Directory.Exists(Path.GetDirectoryName(MPSspool)).Equals(False) Then Directory.CreateDirectory(Path.GetDirectoryName(MPSspool))
        ' The DUPLIC rename happens after the path has been built, so the file name keeps DUPLIC
        ' while the CLIENTE element receives DUPLIC2.
        If Revenda.Equals("DUPLIC") And Cliente.Equals("DUPLIC") Then
            Cliente = "DUPLIC2"
        End If
        Try
            Trace.TraceLog("Distribuidor", "Escrevendo arquivo de inventário de maquina...", Me.WriteLog)
            ' With Nothing as the encoding, XmlTextWriter writes UTF-8 and omits the encoding
            ' attribute. It creates the file, overwriting an earlier reading with the same name.
            Dim writer As New XmlTextWriter(MPSspool, Nothing)
            writer.WriteStartDocument()
            ' Set after WriteStartDocument, so the indentation applies to the elements written
            ' next.
            writer.Formatting = Formatting.Indented
            writer.WriteStartElement("MPS")
            writer.WriteElementString("REVENDA", Revenda)
            writer.WriteElementString("CLIENTE", Cliente)
            ' TrataData runs again on the same text, giving the date with its space and colons
            ' intact, e.g. AAAA-MM-DD hh:mm:ss.
            writer.WriteElementString("LEITURA", TrataData(Leitura))
            writer.WriteElementString("BRAND", Brand)
            writer.WriteElementString("MODELO", Modelo)
            writer.WriteElementString("SERIAL", Serial)
            writer.WriteElementString("FIRMWARE", Firmware)
            writer.WriteElementString("UPTIME", UpTime)
            writer.WriteElementString("STATUS", Status)
            writer.WriteElementString("LOCAL", Local)
            writer.WriteElementString("CONTATO", Contato)
            writer.WriteElementString("ENDERECO", Endereco)
            writer.WriteElementString("HOST", HostName)
            writer.WriteElementString("COLOR", ColorType)
            writer.WriteElementString("TYPE", DeviceType)
            writer.WriteElementString("MACADDRESS", MacAddress)
            writer.WriteElementString("SEARCHPROTOCOL", SearchProtocol)
            writer.WriteElementString("HOSTAGENT", HostAgent)


            writer.WriteEndElement()
            writer.Close()
            Return True
        Catch ex As Exception
            Trace.TraceLog("Distribuidor", "Falha ao excrever arquivo de inventário de maquina (WriteInvFile). " & ex.Message, Me.WriteLog)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one counter reading as
    ''' MPS\&lt;Revenda&gt;\CNT_&lt;Revenda&gt;_&lt;Cliente&gt;_&lt;date&gt;_&lt;Serial&gt;_&lt;CONTADOR&gt;.xml.
    ''' Only positive values produce a file; zero or negative returns True with nothing written,
    ''' although the folder is still created. A later reading with the same reseller, client, time,
    ''' serial and counter overwrites the earlier file.
    ''' </summary>
    Public Function WriteCntFile(ByVal Revenda As String, ByVal Cliente As String, ByVal Leitura As String, ByVal Serial As String, ByVal Tipo As String, ByVal Contador As String, ByVal Valor As Integer, ByVal SearchProtocol As String, ByVal HostAgent As String) As Boolean
        Dim DataHoraCtr As String = TrataData(Leitura)
        ' For example, Revenda R1, Cliente C1, reading DD/MM/AAAA hh:mm:ss, Serial S9 and Contador
        ' life give MPS\R1\CNT_R1_C1_AAAA-MM-DD_hh-mm-ss_S9_LIFE.xml.
        Dim MPSspool As String = Me.MPS & "\" & Revenda & "\CNT_" & Revenda & "_" & Cliente & "_" & DataHoraCtr.Replace(" ", "_").Replace(":", "-") & "_" & Serial & "_" & Contador.ToUpper & ".xml"
        If Not IsInsideFolder(Me.MPS, MPSspool) Then
            Trace.TraceLog("TorneRoFileDistributor", "Caminho de contador fora do diretório MPS: " & MPSspool, Me.WriteLog)
            Return False
        End If
        ' As in WriteInvFile, the rename comes after the path, so only the XML content shows
        ' DUPLIC2.
        If Revenda.Equals("DUPLIC") And Cliente.Equals("DUPLIC") Then
            Cliente = "DUPLIC2"
        End If
        If Directory.Exists(Path.GetDirectoryName(MPSspool)).Equals(False) Then Directory.CreateDirectory(Path.GetDirectoryName(MPSspool))
        ' A zero or negative reading is treated as a success so that callers count the line as
        ' processed.
        If Valor > 0 Then
            Try
                Trace.TraceLog("TorneRoFileDistributor", "Escrevendo arquivo de contador de maquina...", Me.WriteLog)
                Dim writer As New XmlTextWriter(MPSspool, Nothing)
                writer.WriteStartDocument()
                writer.Formatting = Formatting.Indented
                writer.WriteStartElement("MPS")
                writer.WriteElementString("REVENDA", Revenda)
                writer.WriteElementString("CLIENTE", Cliente)
                writer.WriteElementString("LEITURA", TrataData(Leitura))
                writer.WriteElementString("SERIAL", Serial)
                writer.WriteElementString("TIPO", Tipo)
                writer.WriteElementString("CONTADOR", Contador)
                ' The Integer is converted implicitly to text for this String overload, e.g. 500
                ' becomes "500".
                writer.WriteElementString("VALOR", Valor)
                writer.WriteElementString("SEARCHPROTOCOL", SearchProtocol)
                writer.WriteElementString("HOSTAGENT", HostAgent)
                writer.WriteEndElement()
                writer.Close()
                Return True
            Catch ex As Exception
                Trace.TraceLog("TorneRoFileDistributor", "Falha ao excrever arquivo de contador de maquina (WriteCntFile). " & ex.Message, Me.WriteLog)
                Return False
            End Try
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Reorders a day/month/year reading into year-month-day and keeps the time text unchanged:
    ''' "DD/MM/AAAA hh:mm:ss" becomes "AAAA-MM-DD hh:mm:ss". Only the first two space-separated
    ''' tokens are used, so a trailing AM/PM is dropped. Parts are neither padded nor validated, so
    ''' 1/2/AAAA becomes AAAA-2-1. Input without a space or without two slashes throws
    ''' IndexOutOfRangeException to the caller.
    ''' </summary>
    Public Function TrataData(ByVal DataHora As String) As String
        Dim DATA As String() = DataHora.Split(" ")
        Dim Hora As String = DATA(1).Trim
        Dim DATAINFO As String() = DATA(0).Trim.Split("/")

        Dim Ano As String = DATAINFO(2).Trim
        Dim Mes As String = DATAINFO(1).Trim
        Dim Dia As String = DATAINFO(0).Trim

        Return Ano & "-" & Mes & "-" & Dia & " " & Hora
    End Function

    ''' <summary>
    ''' Resolves both paths with GetFullPath, so .. segments and relative parts are collapsed before
    ''' the comparison. The base gets exactly one trailing separator. That stops D:\X\PROC from
    ''' matching D:\X\PROC2\a.xml, and it also means the base folder itself does not count as
    ''' inside. The comparison is ordinal and ignores case.
    ''' </summary>
    Private Function IsInsideFolder(ByVal baseFolder As String, ByVal target As String) As Boolean
        Dim basePath As String = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim fullTarget As String = Path.GetFullPath(target)
        Return fullTarget.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Decrypts PJA_*.cpja billing files found anywhere under DIST, in sorted order, into
    ''' PJA\&lt;name&gt;.xml, using the same DES setup as the other whole-file handlers. The PJA
    ''' folder is created when missing, since Config does not create it. Every source file is
    ''' deleted after its attempt, and per-file failures are logged and counted.
    ''' </summary>
    Sub Bilhetagem_Sub()
        Me.Ciclo_PJA.Enabled = False
        Dim swcic As DateTime = DateTime.Now
        Dim LinhasProcessadas As Integer = 0
        Dim LinhasProcessadasErro As Integer = 0

        Trace.TraceLog("Distribuidor_PJA", "Buscando por arquivos de bilhetagem... " & Me.DIST, Me.WriteLog)
        Try
            Trace.TraceLog("Distribuidor_PJA", "Carregando DESCryptoServiceProvider()" & Me.DIST, Me.WriteLog)
            Dim desencryption As New DESCryptoServiceProvider()
            desencryption.Key = ASCIIEncoding.ASCII.GetBytes("CHANGEME")
            desencryption.IV = ASCIIEncoding.ASCII.GetBytes("CHANGEME")

            Dim ThreadSleepOffSet As Integer = 0

            Dim FilesCollection As New System.Collections.ArrayList
            FilesCollection.Clear()
            ' .cpja is the second extension Cleaner_DIST_Sub treats as content, so folders holding
            ' these files are kept until this handler has deleted them.
            FilesCollection.AddRange(Directory.GetFiles(Me.DIST, "PJA_*.cpja", SearchOption.AllDirectories))
            FilesCollection.Sort()
            If FilesCollection.Count > 0 Then
                Trace.TraceLog("Distribuidor_Metric_PJA", "=======================", True)
                Trace.TraceLog("Distribuidor_Metric_PJA", "Arquivos para processar: " & FilesCollection.Count, True)
            End If

            For Each file In FilesCollection
                ThreadSleepOffSet = ThreadSleepOffSet
                Try
                    Dim PathPJA As String = Me.PJA
                    If Directory.Exists(PathPJA).Equals(False) Then Directory.CreateDirectory(PathPJA)
                    Dim fs As New IO.FileStream(file, IO.FileMode.Open, IO.FileAccess.Read)
                    Dim decryptor As ICryptoTransform = desencryption.CreateDecryptor()
                    Dim crypStream As New CryptoStream(fs, decryptor, CryptoStreamMode.Read)
                    ' All packages write into one flat PJA folder, so PJA_ files with equal base
                    ' names from different DIST subfolders overwrite each other.
                    Dim temp As New StreamWriter(PathPJA & "\" & System.IO.Path.GetFileNameWithoutExtension(file) & ".xml")
                    Try
                        temp.Write((New IO.StreamReader(crypStream).ReadToEnd))
                        temp.Flush()
                        temp.Close()
                        fs.Close()

                        LinhasProcessadas = LinhasProcessadas + 1
                    Catch ex As Exception
                        Trace.TraceLog("Distribuidor_PJA_error", "Try:3 - Falha ao descriptografar o arquivo " & file & ". " & ex.Message, True)
                        temp.Flush()
                        temp.Close()
                        fs.Close()
                        LinhasProcessadasErro = LinhasProcessadasErro + 1
                    End Try

                Catch ex As Exception
                    Trace.TraceLog("Distribuidor_PJA_error", "Try:2 - Falha ao descriptografar o arquivo " & file & ". " & ex.Message, True)
                End Try
                Try
                    My.Computer.FileSystem.DeleteFile(file)
                Catch ex As Exception
                    Trace.TraceLog("Distribuidor_PJA_error", "Try:4 - Falha ao excluir arquivo. " & ex.Message, True)
                End Try
                ' Same every-twelfth-file 1 ms yield as the other timer handlers.
                If ThreadSleepOffSet > 10 Then
                    Thread.Sleep(1)
                    ThreadSleepOffSet = 0
                Else
                    ThreadSleepOffSet = ThreadSleepOffSet + 1
                End If
            Next
            desencryption.Dispose()
            If FilesCollection.Count > 0 Then
                Trace.TraceLog("Distribuidor_Metric_PJA", "Descriptografados " & LinhasProcessadas & " arquivos de PJA em " & DateTime.Now.Subtract(swcic).TotalSeconds.ToString("0.000000") & " segundos", True)
                Trace.TraceLog("Distribuidor_Metric_PJA", "Arquivos com erro: " & LinhasProcessadasErro, True)
            End If
        Catch ex As Exception
            Trace.TraceLog("Distribuidor_PJA_error", "Try:1 - Falha ao Suprimentos. " & ex.Message, True)
        End Try
        Me.Ciclo_PJA.Enabled = True
    End Sub

End Class
