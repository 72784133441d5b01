Imports System.ComponentModel
Imports System.Timers
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports Microsoft.Win32

''' <summary>
''' Windows service class that, on a one-second timer, moves XML drop files from per-partner folders
''' into each partner's MySQL database. The database methods all share the conn, command and
''' DataReader fields. They must therefore run one after another, and each must close its reader
''' before the next command is built. Executar drives them from the timer.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class TorneRoService
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Command text, command object and reader are class-level and shared by the database methods.
    ''' The MySQL connector allows one open reader per connection, so a reader left open makes the
    ''' next command on conn fail. That is why each query here closes the reader on both the rows
    ''' and the no-rows branch before moving on.
    ''' </summary>
    Dim sqlCommand As String
    Dim command As MySqlCommand
    ''' <summary>
    ''' One connection is reused for every partner. OpenConn closes it and points it at the database
    ''' named after the partner folder. Executar closes it again once that folder's file loops
    ''' finish.
    ''' </summary>
    Dim conn As New MySqlConnection
    Dim DataReader As MySqlDataReader
    ''' <summary>
    ''' Server, user and password come from the registry in LoadConfig. LoadConfig runs at the start
    ''' of each timer pass, so edited values take effect on the next pass without restarting the
    ''' service.
    ''' </summary>
    Dim ServerDB As String
    Dim Usuario As String
    Dim Senha As String
    ''' <summary>
    ''' Working root read from the registry. Its PROC subfolder holds one folder per partner with
    ''' incoming INV_, CNT_ and SRV_ files. INCONSIST receives files whose partner element does not
    ''' match their folder.
    ''' </summary>
    Dim HDD As String
    ''' <summary>
    ''' Root of the counter-file tree. Counter readings are mirrored as small XML files under
    ''' DiscoApont\partner\client\serial, and IsInsideApont checks built paths against this root.
    ''' </summary>
    Dim DiscoApont As String
    Dim Log As New Debug
    ''' <summary>
    ''' Debug flag read from the registry and passed to the detailed TraceLog calls. Startup, error
    ''' and discard messages pass a literal True instead.
    ''' </summary>
    Dim TraceWrite As Boolean
    ''' <summary>
    ''' Timer that drives Executar. The handler turns it off for the length of a pass and back on at
    ''' the end, which keeps passes from overlapping on the shared connection fields.
    ''' </summary>
    Dim Ciclo As New System.Timers.Timer

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Service start: wires the timer to Executar and starts it. The first pass begins about a
    ''' second later, and configuration is read at the top of each pass rather than here.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Inicio do serviço
        Log.TraceLog("TorneRoService", "Iniciando serviço...", True)
        ' Elapsed is raised on a thread-pool thread, not on the service control thread, so OnStart
        ' returns at once while the passes run in the background.
        AddHandler Ciclo.Elapsed, New ElapsedEventHandler(AddressOf Me.Executar)
        ' One second is the gap between passes, not a fixed schedule. Executar disables the timer
        ' on entry and re-enables it on exit, which restarts the countdown after each pass however
        ' long it took.
        Ciclo.Interval = 1000
        Ciclo.Start()
        Log.TraceLog("TorneRoService", "Serviço iniciado!!", True)
    End Sub

    ''' <summary>
    ''' Service stop: halts and disposes the timer. A pass already inside Executar is not
    ''' interrupted by this and carries on on its own thread.
    ''' </summary>
    Protected Overrides Sub OnStop()
        ' Finalização do serviço
        Log.TraceLog("TorneRoService", "Finalizando serviço...", True)
        Ciclo.Stop()
        Ciclo.Dispose()
        Log.TraceLog("TorneRoService", "Serviço finalizado!", True)
    End Sub

    ''' <summary>
    ''' One processing pass. It reloads configuration, makes sure PROC and INCONSIST exist, then
    ''' walks each partner folder under PROC. For a folder with no LOCK file and at least one INV_,
    ''' CNT_ or SRV_ file, it opens that partner's database, handles inventory, then counter, then
    ''' agent files, and closes the connection. A file is deleted when its handler succeeds or when
    ''' it is judged unusable. It is moved to INCONSIST when its partner element differs from the
    ''' folder, and left for the next pass when the handler returns False.
    ''' </summary>
    Sub Executar(ByVal source As Object, ByVal e As ElapsedEventArgs)
        ' Switched off first so the timer cannot start a second pass over the same fields while
        ' this one runs. It is switched back on as the last statement of the method.
        Ciclo.Enabled = False
        Dim ListR As ArrayList
        Dim List As ArrayList
        'Usando Ordem Alfabetica
        'Selecionando TODAS las Revendas  
        If (LoadConfig.Equals(False)) Then
        Else

            ' Reached only when LoadConfig returned True. Otherwise the pass does no work, still
            ' records '-' as the current partner and re-arms the timer. An exception escaping the
            ' per-folder handler lands in the outer catch and ends the folder walk for this pass.
            Try
                ' Both folders are created on demand under the configured root, so a fresh root
                ' works without setup. CreateDirectory also creates any missing parent folders.
                If Directory.Exists(HDD & "\PROC").Equals(False) Then
                    Directory.CreateDirectory(HDD & "\PROC")
                    Log.TraceLog("TorneRoService", "Criado diretório 'PROC'", True)
                End If

                If Directory.Exists(HDD & "\INCONSIST").Equals(False) Then
                    Directory.CreateDirectory(HDD & "\INCONSIST")
                    Log.TraceLog("TorneRoService", "Criado diretório 'INCONSIST'", True)
                End If

                Log.TraceLog("TorneRoService", "Iniciando ciclo", TraceWrite)
                List = New ArrayList
                List.Clear()
                ' GetDirectories returns only the immediate subfolders of PROC, and each one is
                ' treated as a partner named after its folder. Files placed directly in PROC are
                ' not read.
                List.AddRange(Directory.GetDirectories(HDD & "\PROC"))
                ListR = New ArrayList
                ListR.Clear()

                ' ListR is filled with the same paths as List; ListR is the list indexed below.
                For Each item In List
                    ListR.Add(item)
                Next

                For Posicao As Integer = 0 To ListR.Count - 1

                    ' Folders whose lowercased full path contains this marker text are skipped and
                    ' logged on each pass. The test runs on the whole path, so the marker anywhere
                    ' in the root itself would skip every partner folder.
                    If ListR(Posicao).ToString.ToLower.Contains("2d3l3t3") Then
                        Log.TraceLog("TorneRoService", "Pulando diretório " & ListR(Posicao), True)
                    Else
                        Log.TraceLog("TorneRoService", "Lendo diretório " & ListR(Posicao), True)

                        Try
                            Dim FileInv As New ArrayList
                            Dim FileCnt As New ArrayList
                            Dim FileSrv As New ArrayList
                            ' The partner name is the last path segment, split on either slash
                            ' style. For the folder <root>\PROC\R1 the array ends in R1, so
                            ' Revenda is R1 in its original case. It is later compared
                            ' case-sensitively with each file's first element.
                            Dim RevendaArray As String() = ListR(Posicao).ToString.Split("\"c, "/"c)
                            Dim Revenda As String = RevendaArray(RevendaArray.Count - 1)
                            FileInv.Clear()
                            FileCnt.Clear()
                            FileSrv.Clear()
                            'Fazendo consistencia sobre o inventario/arquivo/contador

                            ' Inserido verificação de lock
                            If File.Exists(ListR(Posicao) & "\LOCK").Equals(False) Then

                                ' Reached only when the folder holds no file named LOCK. While
                                ' such a file exists, the whole folder is skipped and looked at
                                ' again on the next pass.
                                Log.TraceLog("TorneRoService", "Verificando diretorio " & ListR(Posicao), TraceWrite)

                                ' Only these three prefixes with an .xml extension are collected,
                                ' and other files in the folder are ignored. GetFiles does not
                                ' promise an order, so files of one type are handled in whatever
                                ' order the file system returns.
                                FileInv.AddRange(Directory.GetFiles(ListR(Posicao), "INV_*.xml"))
                                FileCnt.AddRange(Directory.GetFiles(ListR(Posicao), "CNT_*.xml"))
                                FileSrv.AddRange(Directory.GetFiles(ListR(Posicao), "SRV_*.xml"))

                                ' The database is opened only when at least one file of any type
                                ' is waiting. An idle partner therefore costs a folder scan and
                                ' nothing more.
                                If (FileInv.Count + FileCnt.Count + FileSrv.Count) > 0 Then

                                    ' The lowercased folder name becomes the database name. If
                                    ' opening fails, all three loops are skipped, no file is
                                    ' touched, and the same files are tried again on the next
                                    ' pass.
                                    If OpenConn(Revenda.ToLower).Equals(True) Then

                                        ' Shared by the three loops and overwritten for each file.
                                        ' It carries the client id, 0, -1 or -2 returned by
                                        ' Valida_Cliente_Ativo.
                                        Dim ClienteAtivo As Integer
                                        Dim ModeloId As Integer
                                        ' Counts inventory files handled for this partner in this
                                        ' pass, whatever their outcome. The per-pass cap is
                                        ' checked against it after each file.
                                        Dim TotalInv As Integer = 0

                                        ' -------------------------------------- PARCEIRO PROCESS CODE START ----------------------------------------------

                                        For PosicaoInv = 0 To FileInv.Count - 1
                                            ' One Try per file. Any exception while loading,
                                            ' mapping or dispatching the file lands in the catch
                                            ' below, which logs and deletes the file, so a
                                            ' malformed file cannot block the folder.
                                            Try
                                                Dim IsValid As Boolean
                                                Dim InvDoc As New XmlDocument
                                                ' Load throws on a missing or badly formed file,
                                                ' which leads to the delete-on-failure path.
                                                InvDoc.Load(FileInv(PosicaoInv))

                                                'Mapeando Dados do Xml de Inventario
                                                Dim _Revenda As String = InvDoc.SelectSingleNode("MPS").ChildNodes(0).InnerText
                                                ' Fields are read by position under the MPS root,
                                                ' not by element name, so the producer must keep
                                                ' this exact order. An XML comment inside MPS would
                                                ' also count as a child node and shift every later
                                                ' field. A file with fewer children fails with a
                                                ' null reference at the first missing position.
                                                Dim _Cliente As String = InvDoc.SelectSingleNode("MPS").ChildNodes(1).InnerText
                                                Dim _Data As String = InvDoc.SelectSingleNode("MPS").ChildNodes(2).InnerText
                                                Dim _Fabricante As String = InvDoc.SelectSingleNode("MPS").ChildNodes(3).InnerText
                                                Dim _Modelo As String = InvDoc.SelectSingleNode("MPS").ChildNodes(4).InnerText
                                                Dim _Serial As String = InvDoc.SelectSingleNode("MPS").ChildNodes(5).InnerText
                                                Dim _Firmware As String = InvDoc.SelectSingleNode("MPS").ChildNodes(6).InnerText
                                                Dim _PowerUp As String = InvDoc.SelectSingleNode("MPS").ChildNodes(7).InnerText
                                                Dim _Status As String = InvDoc.SelectSingleNode("MPS").ChildNodes(8).InnerText
                                                Dim _Local As String = InvDoc.SelectSingleNode("MPS").ChildNodes(9).InnerText
                                                Dim _Contato As String = InvDoc.SelectSingleNode("MPS").ChildNodes(10).InnerText
                                                Dim _Endereco As String = InvDoc.SelectSingleNode("MPS").ChildNodes(11).InnerText
                                                Dim _Host As String = InvDoc.SelectSingleNode("MPS").ChildNodes(12).InnerText
                                                Dim _Color As String = InvDoc.SelectSingleNode("MPS").ChildNodes(13).InnerText
                                                Dim _Tipo As String = InvDoc.SelectSingleNode("MPS").ChildNodes(14).InnerText
                                                Dim _SearchProtocol As String = ""
                                                Dim _HostAgent As String = ""
                                                ' These two elements are optional and found by name.
                                                ' If SEARCHPROTOCOL is missing, the null node throws
                                                ' and both values stay empty. If only HOSTAGENT is
                                                ' missing, the protocol is kept and the agent stays
                                                ' empty. An empty protocol later turns the origin
                                                ' check off.
                                                Try
                                                    _SearchProtocol = InvDoc.SelectSingleNode("MPS").SelectSingleNode("SEARCHPROTOCOL").InnerText
                                                    _HostAgent = InvDoc.SelectSingleNode("MPS").SelectSingleNode("HOSTAGENT").InnerText
                                                Catch ex As Exception

                                                End Try

                                                ' Per-device trace keyed by client and serial. It is
                                                ' written before any normalization, so it shows the
                                                ' serial exactly as it arrived.
                                                Log.TraceLogTrack($"{_Cliente}\{_Serial}", $"{_Modelo} | {_Endereco} | {_Data} | {_Host}", TraceWrite)

                                                ' Removes the manufacturer name plus a space
                                                ' wherever it occurs in the model text. With
                                                ' manufacturer Brand and model Brand M20, the clean
                                                ' model is M20. The clean value is used only to find
                                                ' or create the model row; the unstripped model is
                                                ' stored on the device.
                                                Dim _Modelo_Clean As String = _Modelo.Replace(_Fabricante & " ", "")
                                                ' A serial ending in a dot loses every dot, not just
                                                ' the last one, and is then trimmed: AB.12. becomes
                                                ' AB12, while AB.12 is left unchanged. Counter files
                                                ' get the same rule, so both file types look up the
                                                ' same serial.
                                                If _Serial.EndsWith(".") Then
                                                    _Serial = _Serial.Replace(".", "").Trim
                                                End If
                                                'Descobrindo a revenda correta do Arquivo
                                                'Validando o resultados
                                                If _Revenda.Equals(Revenda) Then ' SERVICE
                                                    ' Looks up the client by upper-cased name in the
                                                    ' partner database opened above. A positive result
                                                    ' is the client id, 0 means unknown, -1 inactive and
                                                    ' -2 a failed query.
                                                    ClienteAtivo = Valida_Cliente_Ativo(_Cliente, _Revenda)
                                                    'Retorno 0...Não Existe. Retorno -1...Esta Cadastrado mais Desativado.
                                                    If ClienteAtivo > 0 Then
                                                        ' Gets or creates the manufacturer and model rows. A
                                                        ' result of -1 means a step failed; the device is
                                                        ' then not touched and the file stays for the next
                                                        ' pass.
                                                        ModeloId = Cadastro_Modelos(_Modelo_Clean.Trim(), _Fabricante, _Revenda.ToLower)
                                                        If ModeloId > 0 Then
                                                            ' The handler returns True when it stored the
                                                            ' reading and also when it deliberately discarded it
                                                            ' (ERROR value, out-of-window date, origin rule). It
                                                            ' returns False after an exception inside its Try.
                                                            ' Only True lets the file go.
                                                            IsValid = Inventario_Equipamento_Valida_Origem(_Revenda, _Cliente, ClienteAtivo, ModeloId, _Fabricante, _Modelo, _Serial, _Data, _Firmware, _PowerUp, _Status, _Local, _Contato, _Endereco, _Host, _Color, _Tipo, _SearchProtocol, _HostAgent)
                                                            If IsValid.Equals(True) Then
                                                                File.Delete(FileInv(PosicaoInv))
                                                            End If
                                                        End If
                                                    Else
                                                        ' Files for unknown (0) or inactive (-1) clients are
                                                        ' dropped without storing anything. A -2 query
                                                        ' failure matches neither test, so that file is kept
                                                        ' and retried.
                                                        If ClienteAtivo.Equals(0) Then
                                                            File.Delete(FileInv(PosicaoInv))
                                                        End If
                                                        If ClienteAtivo.Equals(-1) Then
                                                            File.Delete(FileInv(PosicaoInv))
                                                        End If
                                                    End If
                                                Else
                                                    ' The partner element names a different partner than
                                                    ' the folder does. The file is not processed here
                                                    ' but moved out of PROC so it is no longer picked
                                                    ' up.
                                                    Log.TraceLog("TorneRoService", "Este arquivo, aparentemente, não pertence a esta revenda", True)
                                                    Log.TraceLog("TorneRoService", "Revenda Diretório: " & Path.GetDirectoryName(ListR(Posicao)), TraceWrite)
                                                    Log.TraceLog("TorneRoService", "Revenda Arquivo: " & _Revenda, TraceWrite)
                                                    Log.TraceLog("TorneRoService", "Movendo para pasta de inconsistências", TraceWrite)
                                                    ' The target name joins the original base name, the
                                                    ' file's partner value cut to its last path segment,
                                                    ' and the folder partner. INV_7.xml saying Q2 inside
                                                    ' folder R1 becomes INCONSIST\INV_7.Q2.R1.xml.
                                                    ' Turning backslashes into slashes lets
                                                    ' Path.GetFileName drop any folder part of the
                                                    ' file's value. If the target already exists,
                                                    ' File.Move throws and the catch deletes the file
                                                    ' instead.
                                                    File.Move(FileInv(PosicaoInv), HDD & "\INCONSIST\" & Path.GetFileNameWithoutExtension(FileInv(PosicaoInv)) & "." & Path.GetFileName(_Revenda.Replace("\", "/")) & "." & Revenda & ".xml")
                                                End If
                                            Catch ex As Exception
                                                ' Any failure for this file ends here. The file is
                                                ' logged and deleted, so an unreadable or mistyped
                                                ' file is dropped rather than retried. A failed
                                                ' delete is swallowed, and the file then comes back
                                                ' on the next pass.
                                                Log.TraceLog("TorneRoService", "Falha ao carregar arquivo de inventário " & FileInv(PosicaoInv), True)
                                                Log.TraceLog("TorneRoService", ex.Message, True)
                                                Try
                                                    My.Computer.FileSystem.DeleteFile(FileInv(PosicaoInv))
                                                Catch ex2 As Exception

                                                End Try
                                            End Try
                                            ' Writes a registry heartbeat after each file with the
                                            ' time and the partner being worked on, so a stalled
                                            ' pass shows which partner it stopped in.
                                            SetLastCall(Revenda)
                                            TotalInv = TotalInv + 1
                                            ' The count is incremented before the test, so the cap
                                            ' trips after the 50,001st file. For most partners the
                                            ' loop ends there and the remaining files wait for a
                                            ' later pass.
                                            If TotalInv > 50000 Then
                                                Log.TraceLog("TorneRoService_" & Revenda, "Limite de arquivo de inventário atingido. 50000/" & FileInv.Count, True)
                                                ' For the three partners named here, the cap only
                                                ' logs, once for each file past the limit, and the
                                                ' loop runs to the end of the list.
                                                If Revenda.Equals("JALREBEX") OrElse Revenda.Equals("TALROTRA") OrElse Revenda.Equals("DIGITAL") Then
                                                    Log.TraceLog("TorneRoService_" & Revenda, "Toca o baile!", True)
                                                Else
                                                    Exit For
                                                End If
                                            End If
                                        Next

                                        ' Counters are handled after inventory. A device first
                                        ' seen in an INV_ file in this pass therefore already has
                                        ' its row when its readings are looked up, since readings
                                        ' for unknown serials are dropped.
                                        Dim TotalCnt As Integer = 0
                                        For PosicaoCnt = 0 To FileCnt.Count - 1
                                            Try
                                                Dim CntDoc As New XmlDocument
                                                ' Same load-and-map pattern as inventory, with seven
                                                ' positional fields: partner, client, date, serial,
                                                ' type, counter name and value.
                                                CntDoc.Load(FileCnt(PosicaoCnt))

                                                'Mapeando Dados do Xml de Contadores
                                                Dim _Revenda As String = CntDoc.SelectSingleNode("MPS").ChildNodes(0).InnerText
                                                Dim _Cliente As String = CntDoc.SelectSingleNode("MPS").ChildNodes(1).InnerText
                                                Dim __Data As String = CntDoc.SelectSingleNode("MPS").ChildNodes(2).InnerText
                                                Dim _Serial As String = CntDoc.SelectSingleNode("MPS").ChildNodes(3).InnerText
                                                Dim _Tipo As String = CntDoc.SelectSingleNode("MPS").ChildNodes(4).InnerText
                                                Dim _Contador As String = CntDoc.SelectSingleNode("MPS").ChildNodes(5).InnerText
                                                ' Implicit conversion of the text to Integer.
                                                ' Non-numeric text, or a number beyond Integer
                                                ' range, throws and the file is deleted by the catch
                                                ' below.
                                                Dim _Valor As Integer = CntDoc.SelectSingleNode("MPS").ChildNodes(6).InnerText
                                                Dim _SearchProtocol As String = ""
                                                Dim _HostAgent As String = ""
                                                ' Same optional lookup as for inventory; missing
                                                ' elements leave empty strings.
                                                Try
                                                    _SearchProtocol = CntDoc.SelectSingleNode("MPS").SelectSingleNode("SEARCHPROTOCOL").InnerText
                                                    _HostAgent = CntDoc.SelectSingleNode("MPS").SelectSingleNode("HOSTAGENT").InnerText
                                                Catch ex As Exception

                                                End Try

                                                If _Serial.EndsWith(".") Then
                                                    _Serial = _Serial.Replace(".", "").Trim
                                                End If

                                                Dim IsValid As Boolean

                                                'Descobrindo a revenda correta do Arquivo
                                                If _Revenda.Equals(Revenda) Then

                                                    ' Same client check as for inventory. The counter
                                                    ' handler is reached only for an active client whose
                                                    ' value is above zero.
                                                    ClienteAtivo = Valida_Cliente_Ativo(_Cliente, _Revenda)

                                                    If ClienteAtivo > 0 And _Valor > 0 Then
                                                        ' CDate parses the date text with the current
                                                        ' culture. Text it cannot parse throws here, and the
                                                        ' catch deletes the file. Partner, client, serial,
                                                        ' type and counter name are trimmed before use.
                                                        IsValid = Inventario_Contadores_File_Apont_Valida_Origem(_Revenda.Trim, _Cliente.Trim, ClienteAtivo, _Serial.Trim, CDate(__Data), _Tipo.Trim, _Contador.Trim, _Valor, _SearchProtocol, _HostAgent)
                                                        ' Only a True return releases the file. False, which
                                                        ' the handler gives after an exception, leaves the
                                                        ' file for the next pass.
                                                        If IsValid.Equals(True) Then
                                                            File.Delete(FileCnt(PosicaoCnt))
                                                        End If
                                                    Else
                                                        ' Unknown and inactive clients lose the file as for
                                                        ' inventory, while -2 again keeps it.
                                                        If ClienteAtivo.Equals(0) Then
                                                            File.Delete(FileCnt(PosicaoCnt))
                                                        End If
                                                        If ClienteAtivo.Equals(-1) Then
                                                            File.Delete(FileCnt(PosicaoCnt))
                                                        End If
                                                        ' A zero or negative value of an active client is not recorded either.
                                                        If ClienteAtivo > 0 Then
                                                            File.Delete(FileCnt(PosicaoCnt))
                                                        End If
                                                    End If
                                                Else

                                                    ' Mismatched partner element: same quarantine as for
                                                    ' inventory. The folder logged here is the partner
                                                    ' folder holding the file.
                                                    Log.TraceLog("TorneRoService", "Este arquivo, aparentemente, não pertence a esta revenda", True)
                                                    Log.TraceLog("TorneRoService", "Revenda Diretório: " & Path.GetDirectoryName(FileCnt(PosicaoCnt)), TraceWrite)
                                                    Log.TraceLog("TorneRoService", "Revenda Arquivo: " & _Revenda, TraceWrite)
                                                    Log.TraceLog("TorneRoService", "Movendo para pasta de inconsistências", TraceWrite)
                                                    File.Move(FileCnt(PosicaoCnt), HDD & "\INCONSIST\" & Path.GetFileNameWithoutExtension(FileCnt(PosicaoCnt)) & "." & Path.GetFileName(_Revenda.Replace("\", "/")) & "." & Revenda & ".xml")

                                                End If
                                            Catch ex As Exception
                                                ' Same delete-on-failure as for inventory, which
                                                ' also covers unparseable dates and values.
                                                Log.TraceLog("TorneRoService", "Falha ao carregar arquivo de inventário " & FileCnt(PosicaoCnt), True)
                                                Log.TraceLog("TorneRoService", ex.Message, True)
                                                Try
                                                    My.Computer.FileSystem.DeleteFile(FileCnt(PosicaoCnt))
                                                Catch ex2 As Exception

                                                End Try
                                            End Try
                                            ' Heartbeat after each counter file, as in the
                                            ' inventory loop.
                                            SetLastCall(Revenda)
                                            TotalCnt = TotalCnt + 1
                                            ' Same cap of 50,000 per pass. The two partners tested
                                            ' here keep going; for the rest, the message is logged
                                            ' once as the loop exits.
                                            If TotalCnt > 50000 Then
                                                If Revenda.Equals("TALROTRA") Or Revenda.Equals("DIGITAL") Then
                                                    'Do noting
                                                Else
                                                    Log.TraceLog("TorneRoService_" & Revenda, "Limite de arquivo de contadores atingido. 50000/" & FileCnt.Count, True)
                                                    Exit For
                                                End If
                                            End If
                                        Next

                                        ' Inversão de ordem de processamento Agente/Contador
                                        Dim TotalSrv As Integer = 0
                                        ' Agent files are handled last for the partner, with the
                                        ' same per-file Try and delete-on-failure pattern.
                                        For PosicaoAgente = 0 To FileSrv.Count - 1
                                            Try
                                                Dim AgentDoc As New XmlDocument
                                                AgentDoc.Load(FileSrv(PosicaoAgente))
                                                ' Agent files use the SRV root and eight positional
                                                ' fields: partner, client, reading date, host name,
                                                ' operating system, address, domain and version. The
                                                ' address comes before the domain in the file but
                                                ' after it in the call below.
                                                Dim _Revenda As String = AgentDoc.SelectSingleNode("SRV").ChildNodes(0).InnerText
                                                Dim _Cliente As String = AgentDoc.SelectSingleNode("SRV").ChildNodes(1).InnerText
                                                Dim _Leitura As String = AgentDoc.SelectSingleNode("SRV").ChildNodes(2).InnerText
                                                Dim _HostName As String = AgentDoc.SelectSingleNode("SRV").ChildNodes(3).InnerText
                                                Dim _OS As String = AgentDoc.SelectSingleNode("SRV").ChildNodes(4).InnerText
                                                Dim _Endereco As String = AgentDoc.SelectSingleNode("SRV").ChildNodes(5).InnerText
                                                Dim _Domain As String = AgentDoc.SelectSingleNode("SRV").ChildNodes(6).InnerText
                                                Dim _MainVersion As String = AgentDoc.SelectSingleNode("SRV").ChildNodes(7).InnerText

                                                'Descobrindo a revenda correta do Arquivo
                                                If _Revenda.Equals(Revenda) Then

                                                    ' Agent data is kept only for active clients. The
                                                    ' client id is not passed on, because agents are
                                                    ' stored by client name.
                                                    ClienteAtivo = Valida_Cliente_Ativo(_Cliente, _Revenda)

                                                    If ClienteAtivo > 0 Then
                                                        ' Values are trimmed, and the reading text is
                                                        ' converted to the Date parameter on the way in.
                                                        ' Unparseable text throws at this call and the catch
                                                        ' deletes the file.
                                                        Dim IsValid As Boolean = Inventario_Agentes(_Revenda.Trim, _Cliente.Trim, _Leitura.Trim, _HostName.Trim, _OS.Trim, _Domain.Trim, _Endereco.Trim, _MainVersion.Trim)
                                                        If IsValid.Equals(True) Then
                                                            File.Delete(FileSrv(PosicaoAgente))
                                                        End If
                                                    Else
                                                        If ClienteAtivo.Equals(0) Then
                                                            File.Delete(FileSrv(PosicaoAgente))
                                                        End If
                                                        If ClienteAtivo.Equals(-1) Then
                                                            File.Delete(FileSrv(PosicaoAgente))
                                                        End If
                                                    End If
                                                Else

                                                    Log.TraceLog("TorneRoService", "Este arquivo, aparentemente, não pertence a esta revenda", True)
                                                    Log.TraceLog("TorneRoService", "Revenda Diretório: " & Path.GetDirectoryName(FileSrv(PosicaoAgente)), TraceWrite)
                                                    Log.TraceLog("TorneRoService", "Revenda Arquivo: " & _Revenda, TraceWrite)
                                                    Log.TraceLog("TorneRoService", "Movendo para pasta de inconsistências", TraceWrite)
                                                    ' Same quarantine naming as the other two loops,
                                                    ' using the SRV_ file's base name.
                                                    File.Move(FileSrv(PosicaoAgente), HDD & "\INCONSIST\" & Path.GetFileNameWithoutExtension(FileSrv(PosicaoAgente)) & "." & Path.GetFileName(_Revenda.Replace("\", "/")) & "." & Revenda & ".xml")

                                                End If
                                            Catch ex As Exception
                                                ' A load or mapping failure deletes the agent file,
                                                ' as in the other loops.
                                                Log.TraceLog("TorneRoService", "Falha ao carregar arquivo de inventário de agente " & FileSrv(PosicaoAgente), True)
                                                Log.TraceLog("TorneRoService", ex.Message, True)
                                                Try
                                                    My.Computer.FileSystem.DeleteFile(FileSrv(PosicaoAgente))
                                                Catch ex2 As Exception

                                                End Try
                                            End Try
                                            SetLastCall(Revenda)
                                            TotalSrv = TotalSrv + 1
                                            ' Agents have no exempt partners: for every partner
                                            ' the loop stops after the 50,001st file.
                                            If TotalSrv > 50000 Then
                                                Log.TraceLog("TorneRoService_" & Revenda, "Limite de arquivo de agentes atingido. 50000/" & FileSrv.Count, True)
                                                Exit For
                                            End If
                                        Next

                                    End If
                                    ' Runs for each partner that had files, whether or not
                                    ' OpenConn succeeded, so the next partner starts from a closed
                                    ' connection.
                                    conn.Close()

                                End If
                            End If
                        Catch ex2 As Exception
                            ' A failure is confined to one partner folder: it is logged and the
                            ' loop moves to the next folder.
                            Log.TraceLog("TorneRoService_Error_Level_2", ex2.Message, True)
                        End Try
                    End If

                Next
            Catch ex As Exception
                ' Failure outside any single folder, such as creating or listing PROC. The
                ' remaining folders are skipped until the next pass.
                Log.TraceLog("TorneRoService_Error_Level_1", ex.Message, True)
            End Try
        End If

        ' Marks the service as idle between passes in the registry heartbeat.
        SetLastCall("-")
        ' Re-arms the timer; the next pass starts one interval from here.
        Ciclo.Enabled = True

    End Sub

    ''' <summary>
    ''' Points the shared connection at the partner's database and opens it. The previous connection
    ''' is closed first, and a close error is only logged. The connection string is rebuilt from the
    ''' values LoadConfig read, with the partner name as the database. True tells Executar to
    ''' process the folder. On failure the connection is closed again and False leaves every file
    ''' for the next pass.
    ''' </summary>
    Function OpenConn(ByVal Revenda As String) As Boolean
        Try
            conn.Close()
        Catch ex As Exception
            Log.TraceLog("TorneRoService_OpenConn_Force_Close", ex.Message, True)
        End Try
        Try
            ' Logs the connection string with the password masked; the real string is built on the
            ' next line.
            Log.TraceLog("TorneRoService", "server=" & ServerDB.ToLower & ";uid=" & Usuario.ToLower & ";pwd=********;database=" & Revenda.ToLower, TraceWrite)
            ' Server, user and database names are lowercased, and the password is used exactly as
            ' read from the registry.
            conn.ConnectionString = "server=" & ServerDB.ToLower & ";uid=" & Usuario.ToLower & ";pwd=" & Senha & ";database=" & Revenda.ToLower
            conn.Open()
            Log.TraceLog("TorneRoService", "Base aberta!", TraceWrite)
            Log.TraceLog("TorneRoService", "Conn State: " & conn.State, TraceWrite)
            Return True
        Catch ex As Exception
            Log.TraceLog("TorneRoService_OpenConnFailure", ex.Message, True)
            Try
                conn.Close()
            Catch ex2 As Exception
                Log.TraceLog("TorneRoService_OpenConnFailure_Force_Close", ex2.Message, True)
            End Try
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the same settings from CONFIG.xml in the application folder, by position under MPS:
    ''' server, user, password, trace flag and working root. It does not set the counter-file root.
    ''' A missing file, or one with fewer than five children, is logged and returns False.
    ''' </summary>
    Function LoadConfig_Original() As Boolean
        Try
            Log.TraceLog("TorneRoService", "Carregando configurações...", True)
            Dim Docconfig As New XmlDocument
            Docconfig.Load(My.Application.Info.DirectoryPath & "\CONFIG.xml")
            ServerDB = Docconfig.SelectSingleNode("MPS").ChildNodes(0).InnerText
            Usuario = Docconfig.SelectSingleNode("MPS").ChildNodes(1).InnerText
            Senha = Docconfig.SelectSingleNode("MPS").ChildNodes(2).InnerText
            ' The text is converted to Boolean implicitly, so it must read True or False. Other
            ' text throws and the method returns False.
            TraceWrite = Docconfig.SelectSingleNode("MPS").ChildNodes(3).InnerText
            HDD = Docconfig.SelectSingleNode("MPS").ChildNodes(4).InnerText
            Return True
        Catch ex As Exception
            Log.TraceLog("TorneRoService", "Falha ao carregar configurações", True)
            Log.TraceLog("TorneRoService", ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the settings for a pass from a registry key under HKEY_LOCAL_MACHINE\SOFTWARE and logs
    ''' them with the password masked. A missing value returns the given default, so an absent
    ''' setting becomes the text 0 (False for the trace flag) instead of failing. When the key
    ''' itself is absent, GetValue returns Nothing. Only an exception returns False, for example a
    ''' trace value that is not Boolean, and Executar then skips the pass.
    ''' </summary>
    Function LoadConfig() As Boolean
        Try
            Log.TraceLog("TorneRoService", "Carregando configurações...", True)
            ServerDB = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "DatabaseServer", "0")
            Usuario = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "DatabaseUser", "0")
            Senha = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "DatabasePass", "0")
            TraceWrite = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "TorneRoServiceDebug", False)
            HDD = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "TorneRoServiceRoot", "0")
            ' Root for the per-serial counter files written by the counter handlers.
            DiscoApont = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "TorneRoServiceApont", "0")
            Log.TraceLog("TorneRoService", "ServerDB: " & ServerDB, True)
            Log.TraceLog("TorneRoService", "User: " & Usuario, True)
            Log.TraceLog("TorneRoService", "Pass: ********", True)
            Log.TraceLog("TorneRoService", "Disco de Trabalho: " & HDD, True)
            Log.TraceLog("TorneRoService", "Disco de Apontamento: " & DiscoApont, True)
            Log.TraceLog("TorneRoService", "Trace: " & TraceWrite, True)
            Log.TraceLog("TorneRoService", "=================================" & vbCr, True)
            Return True
        Catch ex As Exception
            Log.TraceLog("TorneRoService", "Falha ao carregar configurações. " & ex.Message, True)
            Log.TraceLog("TorneRoService", "=================================" & vbCr, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the id of the model row for the given name, creating the manufacturer and the model
    ''' when they are missing. Each insert is followed by a fresh SELECT, because the INSERT does
    ''' not hand back the new key. The result is -1 when a row still cannot be found, when the
    ''' manufacturer id is not positive, or when a query throws.
    ''' </summary>
    Function Cadastro_Modelos(ByVal Modelo As String, ByVal Brand As String, ByVal Revenda As String) As Integer

        Log.TraceLog("TorneRoService", "Iniciando a função Cadastro_Modelos para Revenda: " & Revenda & " | Modelo: " & Modelo & " | Brand: " & Brand, TraceWrite)

        ' Starts at -1, so a manufacturer id that is not positive skips the model block and
        ' returns -1.
        Dim ModeloId As Integer = -1
        Try
            Dim FabricanteId As Integer = -1

            Log.TraceLog("TorneRoService", "Verificando se o fabricante " & Brand & " está cadastrado", TraceWrite)
            sqlCommand = "SELECT * FROM fabricante WHERE fabricante = @Brand"
            command = New MySqlCommand(sqlCommand, conn)
            command.Parameters.AddWithValue("@Brand", Brand)
            DataReader = command.ExecuteReader
            ' When several rows share the name, the loop keeps the id from the last row read.
            If DataReader.HasRows Then
                While DataReader.Read
                    FabricanteId = DataReader("id_fabricante").ToString
                End While
                DataReader.Close()
                Log.TraceLog("TorneRoService", "ID para o fabricante " & Brand & ": " & FabricanteId, TraceWrite)
            Else
                DataReader.Close()
                Log.TraceLog("TorneRoService", "Fabricante " & Brand & " não está cadastrado. Iniciando o cadastro...", TraceWrite)
                ' Insert, then re-select by name: the second query is what yields the id of the
                ' new manufacturer.
                sqlCommand = "INSERT INTO fabricante(fabricante) VALUES(@Brand)"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@Brand", Brand)
                command.ExecuteNonQuery()
                Log.TraceLog("TorneRoService", "Efetuado o cadastro para o fabricante " & Brand, TraceWrite)

                Log.TraceLog("TorneRoService", "Realizando uma nova consulta...", TraceWrite)
                sqlCommand = "SELECT * FROM fabricante WHERE fabricante = @Brand"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@Brand", Brand)
                DataReader = command.ExecuteReader
                If DataReader.HasRows Then
                    While DataReader.Read
                        FabricanteId = DataReader("id_fabricante").ToString
                    End While
                    DataReader.Close()
                    Log.TraceLog("TorneRoService", "ID para o fabricante " & Brand & ": " & FabricanteId, TraceWrite)
                Else
                    DataReader.Close()
                    Log.TraceLog("TorneRoService", "Não foi localizado ID para " & Brand, TraceWrite)
                    FabricanteId = -1
                End If
            End If

            If FabricanteId > 0 Then
                Log.TraceLog("TorneRoService", "Verificando se o modelo " & Modelo & " está cadastrado", TraceWrite)
                ' The model is matched on name alone, not on manufacturer. A name already stored
                ' under another manufacturer returns that existing id, and no new row is created.
                sqlCommand = "SELECT * FROM modelo WHERE modelo = @Modelo"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@Modelo", Modelo)
                DataReader = command.ExecuteReader
                If DataReader.HasRows Then
                    While DataReader.Read
                        ModeloId = DataReader("id").ToString()
                    End While
                    DataReader.Close()
                Else
                    DataReader.Close()
                    Log.TraceLog("TorneRoService", "Modelo " & Modelo & " não está cadastrado. Iniciando o cadastro...", TraceWrite)
                    ' A new model is tied to the manufacturer found above and gets the literal
                    ' text imagem as its image value.
                    sqlCommand = "INSERT INTO modelo(id_fabricante, modelo, imagem) VALUES(@BrandID, @Modelo, @Imagem)"
                    command = New MySqlCommand(sqlCommand, conn)
                    command.Parameters.AddWithValue("@BrandID", FabricanteId)
                    command.Parameters.AddWithValue("@Modelo", Modelo)
                    command.Parameters.AddWithValue("@Imagem", "imagem")
                    command.ExecuteNonQuery()
                    Log.TraceLog("TorneRoService", "Efetuado o cadastro para o modelo " & Modelo, TraceWrite)

                    Log.TraceLog("TorneRoService", "Realizando uma nova consulta...", TraceWrite)
                    sqlCommand = "SELECT * FROM modelo WHERE modelo = @Modelo"
                    command = New MySqlCommand(sqlCommand, conn)
                    command.Parameters.AddWithValue("@Modelo", Modelo)
                    DataReader = command.ExecuteReader
                    If DataReader.HasRows Then
                        While DataReader.Read
                            ModeloId = DataReader("id").ToString()
                        End While
                        DataReader.Close()
                    Else
                        DataReader.Close()
                        Log.TraceLog("TorneRoService", "Não foi localizado ID para " & Modelo, TraceWrite)
                        ModeloId = -1
                    End If
                End If
            End If

            Return ModeloId

        Catch ex As Exception
            ' A failed query returns -1, so the caller keeps the inventory file for another try.
            Log.TraceLog("TorneRoService", "Falha na função Cadastro_Modelos", TraceWrite)
            Log.TraceLog("TorneRoService", ex.Message, TraceWrite)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Looks up the client by name in the current partner database and turns its status into the
    ''' code the file loops act on: the client id for status a, -1 for n, 0 when no row exists, -2
    ''' when the query fails. Any other status falls through the Select to End Function, which
    ''' returns the Integer default 0, so the file is treated as unknown. The partner argument only
    ''' appears in log lines.
    ''' </summary>
    Function Valida_Cliente_Ativo(ByVal Cliente As String, ByVal Revenda As String) As Integer
        Try
            ' The question mark means no row was read; a row overwrites it with its stored status.
            Dim StatusCliente As String = "?"
            Dim CliID As Integer = 0
            Log.TraceLog("TorneRoService", "Verificando o cadastro do Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
            sqlCommand = "SELECT * FROM cliente WHERE nome = @Cliente"
            command = New MySqlCommand(sqlCommand, conn)
            ' The name taken from the file is sent upper-cased.
            command.Parameters.AddWithValue("@Cliente", Cliente.ToUpper)
            DataReader = command.ExecuteReader
            If DataReader.HasRows Then
                ' If several clients share the name, status and id come from the last row read.
                While DataReader.Read
                    StatusCliente = DataReader("status").ToString
                    CliID = DataReader("id_cliente").ToString
                End While
                DataReader.Close()
            Else
                DataReader.Close()
            End If
            Select Case StatusCliente
                Case "?"
                    Log.TraceLog("TorneRoService", "Cliente " & Cliente & " não está cadastro para a revenda " & Revenda, TraceWrite)
                    Return 0 'Cliente não cadastrado
                Case "a"
                    Log.TraceLog("TorneRoService", "Cliente " & Cliente & " com cadastro ativo na revenda " & Revenda, TraceWrite)
                    Return CliID 'Cliente Cadastrado e Ativo
                Case "n"
                    Log.TraceLog("TorneRoService", "Cliente " & Cliente & " com cadastro inativo na revenda " & Revenda, TraceWrite)
                    Return -1 'Cliente Cadastrado e Inativo
            End Select
        Catch ex As Exception
            Log.TraceLog("TorneRoService_Status_Cliente", "Falha ao executar consulta de Status de Cliente", True)
            Log.TraceLog("TorneRoService_Status_Cliente", "Revenda: " & Revenda & " | Cliente: " & Cliente, True)
            ' -2 matches none of the caller's delete tests, so the file waits for the next pass.
            Return -2
        End Try
    End Function

    ''' <summary>
    ''' Inventory handler without the origin filter. It applies the same ERROR check, date window
    ''' and lookup by serial and client id. It also updates active devices on newer readings,
    ''' reactivates inactive devices flagged deleted, and inserts unknown serials. This code matches
    ''' Inventario_Equipamento_Valida_Origem except for the origem column and the discard step.
    ''' </summary>
    Function Inventario_Equipamento(ByVal Revenda As String, ByVal Cliente As String, ByVal Cliente_ID As Integer,
                                    ByVal Model_Id As Integer, ByVal Brand As String, ByVal Modelo As String, ByVal Serial As String,
                                    ByVal Leitura As String, ByVal Firmware As String, ByVal UpTime As String, ByVal Status As String,
                                    ByVal Local As String, ByVal Contato As String, ByVal Endereco As String, ByVal Host As String,
                                    ByVal Color As String, ByVal Type As String) As Boolean
        Dim DataMinima As Date = "2017-01-01 00:00:00"
        Dim DataMaxima As Date = DateTime.Now.AddDays(1)
        ' Converted before the Try, so a date text that cannot be parsed throws out to the caller
        ' instead of returning False.
        Dim DataLeitura As Date = CDate(Leitura)
        If Serial.Equals("ERROR") Or Modelo.Equals("ERROR") Then
            Log.TraceLog("_TorneRoService_Leitura_ERROR", "Arquivo de Inventário com valor ERROR no modelo ou serial. Revenda=" & Revenda & " Cliente=" & Cliente & " Endereço=" & Endereco, True)
            Return True
        End If
        'Validação de data insert/update
        If DataLeitura > DataMinima And DataLeitura <= DataMaxima Then
            Try
                Dim DeviceID As Integer = -1 '0 Não existe. -1 Cadastro inativo. 
                Dim Leitura_Banco As Date
                Dim Ativa As String = ""
                Dim Endereco_Banco As String = String.Empty
                Dim Exc_Valor As String = "R"
                Log.TraceLog("TorneRoService", "Verificando o cadastro do Equipamento: " & Serial & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                ' IFNULL turns a NULL excluido into R, so only an explicit T counts as deleted in
                ' the reactivation test.
                sqlCommand = "SELECT id_equipamento, atualizacao, ativa, endereco, IFNULL(excluido,'R') as sts_del FROM equipamento WHERE numero_serie = @Serial and cliente_id_cliente = @ClienteId"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@Serial", Serial.Trim)
                command.Parameters.AddWithValue("@ClienteId", Cliente_ID)
                DataReader = command.ExecuteReader
                If DataReader.HasRows Then
                    While DataReader.Read
                        DeviceID = DataReader("id_equipamento").ToString
                        Leitura_Banco = DataReader("atualizacao").ToString
                        Ativa = DataReader("ativa").ToString
                        Endereco_Banco = DataReader("endereco").ToString
                        Exc_Valor = DataReader("sts_del").ToString
                    End While
                    DataReader.Close()
                Else
                    DeviceID = 0
                    DataReader.Close()
                End If
                'Atualizando o cadastro de Produtos
                'Verificando se o equipamento esta ativo para log e processamento
                If DeviceID > 0 And Ativa.Equals("a") Then
                    If CDate(Leitura) > Leitura_Banco Then 'UPDATE 2016-08-24
                        Log.TraceLog("TorneRoService", "Atualizando o cadastro do Equipamento: " & Serial & " ID: " & DeviceID & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                        Log.TraceLog("TorneRoService", "Comparando Data do Arquivo (" & CDate(Leitura) & ") com Data_Banco (" & Leitura_Banco & ") = " & Date.Compare(CDate(Leitura), Leitura_Banco), TraceWrite)
                        sqlCommand = "UPDATE equipamento SET atualizacao=@Leitura, fabricante=@Brand, modelo=@Modelo, numero_serie=@Serial, firmware=@Firmware, powerup=@UpTime, status=@Status, endereco=@Endereco, hostname=@Host, cor=@Color, id_modelo=@ModelId, tipo=@Type, tipo_cad='auto' WHERE id_equipamento=@DeviceId"
                        command = New MySqlCommand(sqlCommand, conn)
                        command.Parameters.AddWithValue("@Leitura", CDate(Leitura))
                        command.Parameters.AddWithValue("@Brand", Brand)
                        command.Parameters.AddWithValue("@Modelo", Modelo)
                        command.Parameters.AddWithValue("@Serial", Serial.Trim)
                        command.Parameters.AddWithValue("@Firmware", Firmware.Trim)
                        command.Parameters.AddWithValue("@UpTime", UpTime)
                        command.Parameters.AddWithValue("@Status", Status)
                        command.Parameters.AddWithValue("@Endereco", Endereco)
                        command.Parameters.AddWithValue("@Host", Host)
                        command.Parameters.AddWithValue("@Color", Color)
                        command.Parameters.AddWithValue("@Type", Type)
                        command.Parameters.AddWithValue("@ModelId", Model_Id)
                        command.Parameters.AddWithValue("@DeviceId", DeviceID)
                        command.ExecuteNonQuery()
                        Log.TraceLog("TorneRoService", "Atualizado o cadastro do Equipamento: " & Serial & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                        'Verificando mudança de IP
                        IpChange(DeviceID, Endereco_Banco, Endereco, Format(CDate(Leitura), "yyyy-MM-dd HH:mm:ss"))
                    End If
                End If

                'Verificando se o equipamento foi reativado
                If DeviceID > 0 And Ativa.Equals("i") Then
                    ' Inactive devices are updated only when excluido reads T in either case.
                    ' Others are left as they are, and the method still returns True.
                    If Exc_Valor.ToUpper.Equals("T") Then
                        If CDate(Leitura) > Leitura_Banco Then 'UPDATE 2016-08-24
                            Log.TraceLog("TorneRoService", "Atualizando o cadastro do Equipamento: " & Serial & " ID: " & DeviceID & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                            Log.TraceLog("TorneRoService", "Comparando Data do Arquivo (" & CDate(Leitura) & ") com Data_Banco (" & Leitura_Banco & ") = " & Date.Compare(CDate(Leitura), Leitura_Banco), TraceWrite)
                            sqlCommand = "UPDATE equipamento SET atualizacao=@Leitura, fabricante=@Brand, modelo=@Modelo, numero_serie=@Serial, firmware=@Firmware, powerup=@UpTime, status=@Status, endereco=@Endereco, hostname=@Host, cor=@Color, id_modelo=@ModelId, tipo=@Type, tipo_cad='auto', ativa='a' WHERE id_equipamento=@DeviceId"
                            command = New MySqlCommand(sqlCommand, conn)
                            command.Parameters.AddWithValue("@Leitura", CDate(Leitura))
                            command.Parameters.AddWithValue("@Brand", Brand)
                            command.Parameters.AddWithValue("@Modelo", Modelo)
                            command.Parameters.AddWithValue("@Serial", Serial.Trim)
                            command.Parameters.AddWithValue("@Firmware", Firmware.Trim)
                            command.Parameters.AddWithValue("@UpTime", UpTime)
                            command.Parameters.AddWithValue("@Status", Status)
                            command.Parameters.AddWithValue("@Endereco", Endereco)
                            command.Parameters.AddWithValue("@Host", Host)
                            command.Parameters.AddWithValue("@Color", Color)
                            command.Parameters.AddWithValue("@Type", Type)
                            command.Parameters.AddWithValue("@ModelId", Model_Id)
                            command.Parameters.AddWithValue("@DeviceId", DeviceID)
                            command.ExecuteNonQuery()
                            Log.TraceLog("TorneRoService_Reativado", "Atualizado o cadastro do Equipamento: " & Serial & " | Cliente: " & Cliente & " | Revenda: " & Revenda, True)
                            'Verificando mudança de IP
                            IpChange(DeviceID, Endereco_Banco, Endereco, Format(CDate(Leitura), "yyyy-MM-dd HH:mm:ss"))
                        End If
                    End If
                End If

                'Inserindo o equipamento no inventario
                If DeviceID.Equals(0) Then
                    Log.TraceLog("TorneRoService", "Inserindo o cadastro do Equipamento: " & Serial & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                    ' New devices are inserted active, with contrato 'a' and tipo_cad 'auto'.
                    sqlCommand = "INSERT INTO equipamento (nome_equipamento, numero_serie, endereco, ativa, contrato, status, powerup, fabricante, modelo, firmware, atualizacao, hostname, cor, tipo, cliente_id_cliente, tipo_cad, id_modelo, data_entrada) " & "VALUES (@Nome,@Serial,@End,'a','a',@Status,@Up,@Brand,@Model,@FW,@Leitura,@Host,@Cor,@Tipo,@ClienteId,'auto',@ModelId, @dataEntrada)"
                    command = New MySqlCommand(sqlCommand, conn)
                    command.Parameters.AddWithValue("@Nome", Modelo.Trim)
                    command.Parameters.AddWithValue("@Serial", Serial.Trim)
                    command.Parameters.AddWithValue("@End", Endereco)
                    command.Parameters.AddWithValue("@Status", Status)
                    command.Parameters.AddWithValue("@Up", UpTime)
                    command.Parameters.AddWithValue("@Brand", Brand.Trim)
                    command.Parameters.AddWithValue("@Model", Modelo.Trim)
                    command.Parameters.AddWithValue("@FW", Firmware.Trim)
                    command.Parameters.AddWithValue("@Leitura", Leitura)
                    command.Parameters.AddWithValue("@Host", Host.Trim)
                    command.Parameters.AddWithValue("@Cor", Color)
                    command.Parameters.AddWithValue("@Tipo", Type)
                    command.Parameters.AddWithValue("@ClienteId", Cliente_ID)
                    command.Parameters.AddWithValue("@ModelId", Model_Id)
                    command.Parameters.AddWithValue("@dataEntrada", Leitura)
                    command.ExecuteNonQuery()
                    Log.TraceLog("TorneRoService", "Efetuado cadastro do Equipamento: " & Serial & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                End If

                Return True
            Catch ex As Exception
                ' Closes a reader left open by a failed query, so the next command on the shared
                ' connection can run.
                If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close()
                Log.TraceLog("TorneRoService_Inventario_Equipamento", "Falha ao executar Inventario_Equipamento", True)
                Log.TraceLog("TorneRoService_Inventario_Equipamento", "Revenda: " & Revenda & " | Cliente: " & Cliente, True)
                Log.TraceLog("TorneRoService_Inventario_Equipamento", ex.Message, True)
                Return False
            End Try
        Else
            'Possivel leitura invalida. Registrar incidente e ignorar leitura.
            Log.TraceLog("TorneRoService_Range_DateTime", "Esta leitura de inventário foi descartada pois não se enquadrada no range considerado valido pelo sistema", True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Revenda: " & Revenda, True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Cliente: " & Cliente, True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Serial: " & Serial, True)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Stores one inventory reading for a device of an active client, returning True when the file
    ''' may be deleted and False after an exception in the Try. ERROR values and out-of-window dates
    ''' are logged and answered True without touching the database. Otherwise the device is looked
    ''' up by serial and client id, and origin rules may discard the reading. An active device is
    ''' updated when the reading is newer, an inactive device flagged deleted is updated and
    ''' reactivated, and an unknown serial is inserted.
    ''' </summary>
    Function Inventario_Equipamento_Valida_Origem(ByVal Revenda As String, ByVal Cliente As String, ByVal Cliente_ID As Integer,
                                    ByVal Model_Id As Integer, ByVal Brand As String, ByVal Modelo As String, ByVal Serial As String,
                                    ByVal Leitura As String, ByVal Firmware As String, ByVal UpTime As String, ByVal Status As String,
                                    ByVal Local As String, ByVal Contato As String, ByVal Endereco As String, ByVal Host As String,
                                    ByVal Color As String, ByVal Type As String, ByVal SearchProtocol As String, ByVal HostAgent As String) As Boolean
        ' Accepted window: strictly after the fixed minimum, and at most one day past the current
        ' time. A device clock up to a day ahead is tolerated, while a reading dated 25 hours
        ' ahead is rejected.
        Dim DataMinima As Date = "2017-01-01 00:00:00"
        Dim DataMaxima As Date = DateTime.Now.AddDays(1)
        ' CDate runs before the Try, so a date the current culture cannot parse throws out of this
        ' method, and the caller's catch deletes the file.
        Dim DataLeitura As Date = CDate(Leitura)
        ' The Or is not short-circuit, so both tests run. Either field equal to ERROR ends here
        ' with True, and the file is deleted without being recorded.
        If Serial.Equals("ERROR") Or Modelo.Equals("ERROR") Then
            Log.TraceLog("_TorneRoService_Leitura_ERROR", "Arquivo de Inventário com valor ERROR no modelo ou serial. Revenda=" & Revenda & " Cliente=" & Cliente & " Endereço=" & Endereco, True)
            Return True
        End If
        'Validação de data insert/update
        If DataLeitura > DataMinima And DataLeitura <= DataMaxima Then
            Try
                ' The initial -1 is overwritten on both reader branches: by the id of the matching
                ' row, or by 0 when none exists.
                Dim DeviceID As Integer = -1 '0 Não existe. -1 Cadastro inativo. 
                Dim Leitura_Banco As Date
                Dim Ativa As String = ""
                Dim Endereco_Banco As String = String.Empty
                Dim Exc_Valor As String = "R"
                ' Origin setting of the stored device, read from the origem column; it stays 0
                ' when no row is found.
                Dim OrigemCadastrada As Integer = 0
                Log.TraceLog("TorneRoService", "Verificando o cadastro do Equipamento: " & Serial & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                ' Device identity is serial plus client id, so the same serial under another
                ' client is a separate device.
                sqlCommand = "SELECT id_equipamento, atualizacao, ativa, endereco, IFNULL(excluido,'R') as sts_del, origem FROM equipamento WHERE numero_serie = @Serial and cliente_id_cliente = @ClienteId"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@Serial", Serial.Trim)
                command.Parameters.AddWithValue("@ClienteId", Cliente_ID)
                DataReader = command.ExecuteReader
                If DataReader.HasRows Then
                    While DataReader.Read
                        DeviceID = DataReader("id_equipamento").ToString
                        Leitura_Banco = DataReader("atualizacao").ToString
                        Ativa = DataReader("ativa").ToString
                        Endereco_Banco = DataReader("endereco").ToString
                        Exc_Valor = DataReader("sts_del").ToString
                        OrigemCadastrada = DataReader("origem").ToString
                    End While
                    DataReader.Close()
                Else
                    DeviceID = 0
                    DataReader.Close()
                End If

                ' The origin check runs only for known devices, and only when the file carried a
                ' search protocol. Files without SEARCHPROTOCOL pass this step.
                If (DeviceID > 0 And SearchProtocol <> "") Then
                    ' A device stored with origem 1 ignores readings found over the network, and
                    ' origem 2 ignores readings found over USB. The protocol comparison ignores
                    ' case. True is returned, so the caller deletes the discarded file. Any other
                    ' origem and protocol combination carries on.
                    If (OrigemCadastrada.Equals(1) And SearchProtocol.ToLower.Equals("network")) Then
                        'DISCARD
                        Log.TraceLog("DISCARD_ORIGEM", $"{Cliente}|{Serial}|{SearchProtocol} - Descarte de log INV. Definido no MPS como {OrigemCadastrada}", True)
                        Return True
                    End If
                    If (OrigemCadastrada.Equals(2) And SearchProtocol.ToLower.Equals("usb")) Then
                        'DISCARD
                        Log.TraceLog("DISCARD_ORIGEM", $"{Cliente}|{Serial}|{SearchProtocol} - Descarte de log INV. Definido no MPS como {OrigemCadastrada}", True)
                        Return True
                    End If
                End If

                'Atualizando o cadastro de Produtos
                'Verificando se o equipamento esta ativo para log e processamento
                If DeviceID > 0 And Ativa.Equals("a") Then
                    ' Only a reading later than the stored atualizacao rewrites the row, so a
                    ' late-arriving older file cannot overwrite newer data. An equal time changes
                    ' nothing either. With 10:00 stored, a 09:55 file leaves the row alone and a
                    ' 10:05 file updates it.
                    If CDate(Leitura) > Leitura_Banco Then 'UPDATE 2016-08-24
                        Log.TraceLog("TorneRoService", "Atualizando o cadastro do Equipamento: " & Serial & " ID: " & DeviceID & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                        Log.TraceLog("TorneRoService", "Comparando Data do Arquivo (" & CDate(Leitura) & ") com Data_Banco (" & Leitura_Banco & ") = " & Date.Compare(CDate(Leitura), Leitura_Banco), TraceWrite)
                        sqlCommand = "UPDATE equipamento SET atualizacao=@Leitura, fabricante=@Brand, modelo=@Modelo, numero_serie=@Serial, firmware=@Firmware, powerup=@UpTime, status=@Status, endereco=@Endereco, hostname=@Host, cor=@Color, id_modelo=@ModelId, tipo=@Type, tipo_cad='auto' WHERE id_equipamento=@DeviceId"
                        command = New MySqlCommand(sqlCommand, conn)
                        command.Parameters.AddWithValue("@Leitura", CDate(Leitura))
                        command.Parameters.AddWithValue("@Brand", Brand)
                        command.Parameters.AddWithValue("@Modelo", Modelo)
                        command.Parameters.AddWithValue("@Serial", Serial.Trim)
                        command.Parameters.AddWithValue("@Firmware", Firmware.Trim)
                        command.Parameters.AddWithValue("@UpTime", UpTime)
                        command.Parameters.AddWithValue("@Status", Status)
                        command.Parameters.AddWithValue("@Endereco", Endereco)
                        command.Parameters.AddWithValue("@Host", Host)
                        command.Parameters.AddWithValue("@Color", Color)
                        command.Parameters.AddWithValue("@Type", Type)
                        command.Parameters.AddWithValue("@ModelId", Model_Id)
                        command.Parameters.AddWithValue("@DeviceId", DeviceID)
                        command.ExecuteNonQuery()
                        ' After the update, IpChange compares the address stored before it with
                        ' the new one and records a change only when they differ.
                        Log.TraceLog("TorneRoService", "Atualizado o cadastro do Equipamento: " & Serial & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                        'Verificando mudança de IP
                        IpChange(DeviceID, Endereco_Banco, Endereco, Format(CDate(Leitura), "yyyy-MM-dd HH:mm:ss"))
                    End If
                End If

                'Verificando se o equipamento foi reativado
                If DeviceID > 0 And Ativa.Equals("i") Then
                    ' An inactive device is touched only when excluido reads T in either case.
                    ' Inactive devices with any other value, including NULL mapped to R, are left
                    ' alone, and the file is still answered True.
                    If Exc_Valor.ToUpper.Equals("T") Then
                        If CDate(Leitura) > Leitura_Banco Then 'UPDATE 2016-08-24
                            Log.TraceLog("TorneRoService", "Atualizando o cadastro do Equipamento: " & Serial & " ID: " & DeviceID & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                            Log.TraceLog("TorneRoService", "Comparando Data do Arquivo (" & CDate(Leitura) & ") com Data_Banco (" & Leitura_Banco & ") = " & Date.Compare(CDate(Leitura), Leitura_Banco), TraceWrite)
                            ' Same update as for active devices plus ativa='a', so a newer reading
                            ' brings the device back into service.
                            sqlCommand = "UPDATE equipamento SET atualizacao=@Leitura, fabricante=@Brand, modelo=@Modelo, numero_serie=@Serial, firmware=@Firmware, powerup=@UpTime, status=@Status, endereco=@Endereco, hostname=@Host, cor=@Color, id_modelo=@ModelId, tipo=@Type, tipo_cad='auto', ativa='a' WHERE id_equipamento=@DeviceId"
                            command = New MySqlCommand(sqlCommand, conn)
                            command.Parameters.AddWithValue("@Leitura", CDate(Leitura))
                            command.Parameters.AddWithValue("@Brand", Brand)
                            command.Parameters.AddWithValue("@Modelo", Modelo)
                            command.Parameters.AddWithValue("@Serial", Serial.Trim)
                            command.Parameters.AddWithValue("@Firmware", Firmware.Trim)
                            command.Parameters.AddWithValue("@UpTime", UpTime)
                            command.Parameters.AddWithValue("@Status", Status)
                            command.Parameters.AddWithValue("@Endereco", Endereco)
                            command.Parameters.AddWithValue("@Host", Host)
                            command.Parameters.AddWithValue("@Color", Color)
                            command.Parameters.AddWithValue("@Type", Type)
                            command.Parameters.AddWithValue("@ModelId", Model_Id)
                            command.Parameters.AddWithValue("@DeviceId", DeviceID)
                            command.ExecuteNonQuery()
                            Log.TraceLog("TorneRoService_Reativado", "Atualizado o cadastro do Equipamento: " & Serial & " | Cliente: " & Cliente & " | Revenda: " & Revenda, True)
                            'Verificando mudança de IP
                            IpChange(DeviceID, Endereco_Banco, Endereco, Format(CDate(Leitura), "yyyy-MM-dd HH:mm:ss"))
                        End If
                    End If
                End If

                'Inserindo o equipamento no inventario
                If DeviceID.Equals(0) Then
                    Log.TraceLog("TorneRoService", "Inserindo o cadastro do Equipamento: " & Serial & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                    ' New devices are inserted active, with the unstripped model as both name and
                    ' model, and the reading as both last update and entry date.
                    sqlCommand = "INSERT INTO equipamento (nome_equipamento, numero_serie, endereco, ativa, contrato, status, powerup, fabricante, modelo, firmware, atualizacao, hostname, cor, tipo, cliente_id_cliente, tipo_cad, id_modelo, data_entrada) " & "VALUES (@Nome,@Serial,@End,'a','a',@Status,@Up,@Brand,@Model,@FW,@Leitura,@Host,@Cor,@Tipo,@ClienteId,'auto',@ModelId, @dataEntrada)"
                    command = New MySqlCommand(sqlCommand, conn)
                    command.Parameters.AddWithValue("@Nome", Modelo.Trim)
                    command.Parameters.AddWithValue("@Serial", Serial.Trim)
                    command.Parameters.AddWithValue("@End", Endereco)
                    command.Parameters.AddWithValue("@Status", Status)
                    command.Parameters.AddWithValue("@Up", UpTime)
                    command.Parameters.AddWithValue("@Brand", Brand.Trim)
                    command.Parameters.AddWithValue("@Model", Modelo.Trim)
                    command.Parameters.AddWithValue("@FW", Firmware.Trim)
                    ' Here the reading goes in as the original text rather than the parsed Date,
                    ' so the database does the conversion.
                    command.Parameters.AddWithValue("@Leitura", Leitura)
                    command.Parameters.AddWithValue("@Host", Host.Trim)
                    command.Parameters.AddWithValue("@Cor", Color)
                    command.Parameters.AddWithValue("@Tipo", Type)
                    command.Parameters.AddWithValue("@ClienteId", Cliente_ID)
                    command.Parameters.AddWithValue("@ModelId", Model_Id)
                    command.Parameters.AddWithValue("@dataEntrada", Leitura)
                    command.ExecuteNonQuery()
                    Log.TraceLog("TorneRoService", "Efetuado cadastro do Equipamento: " & Serial & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                End If

                ' True covers stored, unchanged, inactive-and-not-deleted and unknown-update
                ' outcomes alike.
                Return True
            Catch ex As Exception
                ' The shared reader may still be open if the failure happened mid-query. Closing
                ' it keeps later commands on conn usable, and False keeps the inventory file for
                ' the next pass.
                If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close()
                Log.TraceLog("TorneRoService_Inventario_Equipamento", "Falha ao executar Inventario_Equipamento", True)
                Log.TraceLog("TorneRoService_Inventario_Equipamento", "Revenda: " & Revenda & " | Cliente: " & Cliente, True)
                Log.TraceLog("TorneRoService_Inventario_Equipamento", ex.Message, True)
                Return False
            End Try
        Else
            'Possivel leitura invalida. Registrar incidente e ignorar leitura.
            Log.TraceLog("TorneRoService_Range_DateTime", "Esta leitura de inventário foi descartada pois não se enquadrada no range considerado valido pelo sistema", True)
            ' Out-of-window readings are logged and answered True, so the caller deletes the file
            ' rather than retrying it.
            Log.TraceLog("TorneRoService_Range_DateTime", "Revenda: " & Revenda, True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Cliente: " & Cliente, True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Serial: " & Serial, True)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Counter handler that keeps history only in the contador table. It finds the active device,
    ''' then looks for a row of the same counter on the reading's calendar day, and either inserts
    ''' new rows or moves that day's row forward. A drop to a value that rounds to under 71 percent
    ''' of the previous one counts as a reset: a notification goes through Insert_Reset_Counters and
    ''' extra rows are added around the reading time.
    ''' </summary>
    Function Inventario_Contadores(ByVal Revenda As String, ByVal Cliente As String, ByVal Cliente_ID As Integer, ByVal Serial As String, ByVal Leitura As Date, ByVal Tipo As String, ByVal Contador As String, ByVal Valor As Integer) As Boolean
        ' Counter readings use a later minimum date than inventory and agent readings. The upper
        ' bound is again one day past the current time.
        Dim DataMinima As Date = "2023-01-01 00:00:00"
        Dim DataMaxima As Date = DateTime.Now.AddDays(1)
        Dim Banco_Contador As Date
        If Serial.Equals("ERROR") Then
            Log.TraceLog("_TorneRoService_Leitura_ERROR", "Arquivo de Inventário com valor ERROR no modelo ou serial. Revenda=" & Revenda & " Cliente=" & Cliente, True)
            Return True
        End If
        'Validação de data insert/update
        If Leitura > DataMinima And Leitura <= DataMaxima Then
            Try
                ' No initial value is needed, because both reader branches assign DeviceID before
                ' it is used.
                Dim DeviceID As Integer
                Dim ValorAnterior As Integer
                Dim Ativa As String = ""
                Dim TimerA As Date = DateTime.Now
                Log.TraceLog("TorneRoService", "Consultando ID para o serial: " & Serial, TraceWrite)
                sqlCommand = "SELECT * FROM equipamento WHERE numero_serie = @Serial and cliente_id_cliente = @ClienteId"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@Serial", Serial.Trim)
                command.Parameters.AddWithValue("@ClienteId", Cliente_ID)
                DataReader = command.ExecuteReader
                If DataReader.HasRows Then
                    While DataReader.Read
                        DeviceID = DataReader("id_equipamento").ToString
                        Ativa = DataReader("ativa").ToString
                    End While
                    DataReader.Close()
                Else
                    DeviceID = 0
                    DataReader.Close()
                End If
                Dim TimerB As Date = DateTime.Now
                Dim DiffA As TimeSpan = TimerB.Subtract(TimerA)
                Log.TraceLog(Revenda & "_" & Serial & "_Contador", "Tempo de consulta ID e STATUS: " & DiffA.TotalMilliseconds.ToString, TraceWrite)
                'Processando inventario de contadores
                If DeviceID > 0 And Ativa.Equals("a") Then
                    'Convertendo data para efetuar pesquisa BETWEEN
                    Dim Leitura_Ini As String
                    ' Day bounds for the BETWEEN search. A reading taken at 14:35 is searched from
                    ' 00:00:00 to 23:59:59 of its own date, with both ends inclusive.
                    Leitura_Ini = Format(Leitura, "yyyy-MM-dd") + " 00:00:00"
                    Dim Leitura_Fim As String
                    Leitura_Fim = Format(Leitura, "yyyy-MM-dd") + " 23:59:59"
                    'Definição das variaveis para comparação
                    Dim UpdateOrInsert As String = "NADA"
                    Dim ContId As Integer = 0
                    Dim ContValue As Integer = 0
                    TimerA = DateTime.Now
                    Log.TraceLog("TorneRoService", "Processando contador para: " & Serial, TraceWrite)
                    ' Same-day rows of this counter for the device, oldest first, so the loop
                    ' below ends holding the latest row of the day.
                    sqlCommand = "SELECT * FROM contador WHERE equipamento_id_equipamento=@DeviceID and descricao=@Descricao and data BETWEEN @Dta_Ini and @Dta_Fim ORDER BY data ASC"
                    command = New MySqlCommand(sqlCommand, conn)
                    command.Parameters.AddWithValue("@DeviceID", DeviceID)
                    command.Parameters.AddWithValue("@Descricao", Contador.Trim)
                    command.Parameters.AddWithValue("@Dta_Ini", Leitura_Ini)
                    command.Parameters.AddWithValue("@Dta_Fim", Leitura_Fim)
                    DataReader = command.ExecuteReader
                    If DataReader.HasRows Then
                        While DataReader.Read
                            ContId = DataReader("id_contador").ToString
                            Banco_Contador = DataReader("data").ToString
                            ContValue = DataReader("contador").ToString
                        End While
                        UpdateOrInsert = "UPDATE"
                    Else
                        UpdateOrInsert = "INSERT"
                    End If
                    DataReader.Close()
                    TimerB = DateTime.Now
                    DiffA = TimerB.Subtract(TimerA)
                    Log.TraceLog(Revenda & "_" & Serial & "_Contador", "Tempo de consulta BETWEEN: " & DiffA.TotalMilliseconds.ToString, TraceWrite)
                    ' No row exists for this day yet. The new reading is inserted, after a reset
                    ' check against the newest stored reading.
                    If UpdateOrInsert.Equals("INSERT") Then 'UPDATE/INSERT Contadores 2016-08-24
                        'verificar o ultimo contador.
                        'Comparar com o contador atual.
                        'Comparar a data do ultimo contador
                        Dim HasResetCounter As Boolean = True
                        Log.TraceLog("TorneRoService", "Não há contadores para a data de " & Format(Leitura, "yyyy-MM-dd"), TraceWrite)

                        TimerA = DateTime.Now
                        'Query que tras o último contador inserido independente da data
                        sqlCommand = "SELECT contador.contador, contador.data FROM contador WHERE contador.data IN (SELECT MAX(contador.data) FROM contador WHERE contador.equipamento_id_equipamento = @idEquipamento) AND contador.descricao = @nomeContador AND contador.equipamento_id_equipamento = @idEquipamento AND contador.tipo = @tipo"
                        ' The subquery takes the device's latest time across all its counters; the
                        ' outer filter then requires this counter name and type at that time. If
                        ' another counter owns the latest time, nothing is read and ValorAnterior
                        ' stays 0, which skips the reset check.
                        command = New MySqlCommand(sqlCommand, conn)
                        command.Parameters.AddWithValue("@idEquipamento", DeviceID)
                        command.Parameters.AddWithValue("@nomeContador", Contador)
                        command.Parameters.AddWithValue("@tipo", Tipo)
                        DataReader = command.ExecuteReader
                        If DataReader.HasRows Then
                            While DataReader.Read
                                ValorAnterior = DataReader("contador").ToString
                                Banco_Contador = DataReader("data").ToString
                            End While
                        End If
                        DataReader.Close()
                        TimerB = DateTime.Now
                        DiffA = TimerB.Subtract(TimerA)
                        Log.TraceLog(Revenda & "_" & Serial & "_Contador", "Tempo de consulta na operação INSERT SELECT MAX: " & DiffA.TotalMilliseconds.ToString, TraceWrite)
                        ' A reset needs a positive previous value, a smaller new value and a
                        ' reading newer than the stored one.
                        If ValorAnterior > 0 And Valor < ValorAnterior And Leitura > Banco_Contador Then
                            ' The division is floating point, and the result is rounded into an
                            ' Integer. Previous 10000 and new 6900 give 69, under 71, so a reset
                            ' is recorded. New 7100 gives 71 and the drop is ignored.
                            Dim CurrentMod As Integer = (Valor / ValorAnterior) * 100
                            If CurrentMod < 71 Then
                                Log.TraceLog("TorneRoService", "O contador atual representa " & CurrentMod & "% em relação ao ultimo contador para o serial: " & Serial & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                                ' The notification is written before the counter rows and its
                                ' outcome is not checked; Insert_Reset_Counters logs its own
                                ' failures.
                                Insert_Reset_Counters(Revenda.Trim, Cliente.Trim, Serial.Trim, DeviceID, Contador.Trim, Banco_Contador, Leitura, ValorAnterior, Valor, Cliente_ID)
                                sqlCommand = "INSERT INTO contador (descricao, tipo, contador, data, cliente_id_cliente, equipamento_id_equipamento) " & "VALUES (@Descricao, @Tipo, @Contador, @Data, @ClienteId, @DeviceId)"
                                command = New MySqlCommand(sqlCommand, conn)
                                command.Parameters.AddWithValue("@Descricao", Contador.Trim)
                                command.Parameters.AddWithValue("@Tipo", Tipo.Trim)
                                command.Parameters.AddWithValue("@Contador", Valor)
                                ' On a reset, the copy written here is dated one second before the
                                ' reading. HasResetCounter is then cleared, so no copy is added
                                ' two seconds after.
                                command.Parameters.AddWithValue("@Data", Leitura.AddSeconds(-1))
                                command.Parameters.AddWithValue("@ClienteId", Cliente_ID)
                                command.Parameters.AddWithValue("@DeviceId", DeviceID)
                                command.ExecuteNonQuery()
                                HasResetCounter = False
                            End If
                        End If
                        Log.TraceLog("TorneRoService", "Inserindo o contador do Equipamento: " & Serial & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                        ' Row at the reading time itself, written on both INSERT outcomes. For a
                        ' reading at 10:00:00 the rows end up at 09:59:59 and 10:00:00 after a
                        ' reset, or at 10:00:00 and 10:00:02 otherwise.
                        sqlCommand = "INSERT INTO contador (descricao, tipo, contador, data, cliente_id_cliente, equipamento_id_equipamento) " & "VALUES (@Descricao, @Tipo, @Contador, @Data, @ClienteId, @DeviceId)"
                        command = New MySqlCommand(sqlCommand, conn)
                        command.Parameters.AddWithValue("@Descricao", Contador.Trim)
                        command.Parameters.AddWithValue("@Tipo", Tipo.Trim)
                        command.Parameters.AddWithValue("@Contador", Valor)
                        command.Parameters.AddWithValue("@Data", Leitura)
                        command.Parameters.AddWithValue("@ClienteId", Cliente_ID)
                        command.Parameters.AddWithValue("@DeviceId", DeviceID)
                        command.ExecuteNonQuery()
                        Log.TraceLog("TorneRoService", "Efetuado cadastro de contador para serial: " & Serial & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                        ' Still True means no reset was detected, so the second copy goes two
                        ' seconds after the reading.
                        If HasResetCounter.Equals(True) Then
                            Log.TraceLog("TorneRoService", "Inserindo o contador do Equipamento: " & Serial & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                            sqlCommand = "INSERT INTO contador (descricao, tipo, contador, data, cliente_id_cliente, equipamento_id_equipamento) " & "VALUES (@Descricao, @Tipo, @Contador, @Data, @ClienteId, @DeviceId)"
                            command = New MySqlCommand(sqlCommand, conn)
                            command.Parameters.AddWithValue("@Descricao", Contador.Trim)
                            command.Parameters.AddWithValue("@Tipo", Tipo.Trim)
                            command.Parameters.AddWithValue("@Contador", Valor)
                            command.Parameters.AddWithValue("@Data", Leitura.AddSeconds(2))
                            command.Parameters.AddWithValue("@ClienteId", Cliente_ID)
                            command.Parameters.AddWithValue("@DeviceId", DeviceID)
                            command.ExecuteNonQuery()
                            Log.TraceLog("TorneRoService", "Efetuado cadastro de contador para serial: " & Serial & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                        End If
                    End If

                    If UpdateOrInsert.Equals("UPDATE") Then 'UPDATE/INSERT Contadores 2016-08-24
                        ' A row for the day already exists, so the reading is compared with its
                        ' date and value. An older or same-time reading changes nothing. A newer,
                        ' lower reading under 71 percent records a reset and adds rows, while a
                        ' newer, lower one at or above 71 percent changes nothing.
                        If Leitura > Banco_Contador And Valor < ContValue Then
                            ' Same rounding as in the INSERT branch, now against the latest value
                            ' stored for the day.
                            Dim CurrentMod As Integer = (Valor / ContValue) * 100
                            If CurrentMod < 71 Then
                                Log.TraceLog("TorneRoService", "O contador atual representa " & CurrentMod & "% em relação ao ultimo contador para o serial: " & Serial & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                                Insert_Reset_Counters(Revenda.Trim, Cliente.Trim, Serial.Trim, DeviceID, Contador.Trim, Banco_Contador, Leitura, ContValue, Valor, Cliente_ID)
                                Log.TraceLog("TorneRoService", "Inserindo o contador do Equipamento: " & Serial & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                                sqlCommand = "INSERT INTO contador (descricao, tipo, contador, data, cliente_id_cliente, equipamento_id_equipamento) " & "VALUES (@Descricao, @Tipo, @Contador, @Data, @ClienteId, @DeviceId)"
                                command = New MySqlCommand(sqlCommand, conn)
                                command.Parameters.AddWithValue("@Descricao", Contador.Trim)
                                command.Parameters.AddWithValue("@Tipo", Tipo.Trim)
                                command.Parameters.AddWithValue("@Contador", Valor)
                                'Removido o + 1 para inserir o contador + 1 segundos para essa tabela
                                'Alterado novamente. Agora será inserido o COUNTER com data anterior ao informado
                                command.Parameters.AddWithValue("@Data", Leitura.AddSeconds(-1))
                                command.Parameters.AddWithValue("@ClienteId", Cliente_ID)
                                command.Parameters.AddWithValue("@DeviceId", DeviceID)
                                command.ExecuteNonQuery()
                                Log.TraceLog("TorneRoService", "Efetuado cadastro de contador para serial: " & Serial & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                                ' Second copy at the reading time itself. With the
                                ' one-second-earlier row, this matches the reset layout of the
                                ' INSERT branch, while the day row found above keeps its old
                                ' value.
                                sqlCommand = "INSERT INTO contador (descricao, tipo, contador, data, cliente_id_cliente, equipamento_id_equipamento) " & "VALUES (@Descricao, @Tipo, @Contador, @Data, @ClienteId, @DeviceId)"
                                command = New MySqlCommand(sqlCommand, conn)
                                command.Parameters.AddWithValue("@Descricao", Contador.Trim)
                                command.Parameters.AddWithValue("@Tipo", Tipo.Trim)
                                command.Parameters.AddWithValue("@Contador", Valor)
                                command.Parameters.AddWithValue("@Data", Leitura)
                                command.Parameters.AddWithValue("@ClienteId", Cliente_ID)
                                command.Parameters.AddWithValue("@DeviceId", DeviceID)
                                command.ExecuteNonQuery()
                            End If
                        End If
                        ' A newer reading that is equal or higher rewrites the day row in place
                        ' with the new time and value, so a rising counter keeps a single row for
                        ' the day.
                        If Leitura > Banco_Contador And Valor >= ContValue Then
                            Log.TraceLog("TorneRoService", "Atualizando o contador ID: " & ContId & " do Equipamento: " & Serial & " ID: " & DeviceID & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                            sqlCommand = "UPDATE contador SET data=@Leitura, contador=@Valor WHERE id_contador=@RegId"
                            command = New MySqlCommand(sqlCommand, conn)
                            command.Parameters.AddWithValue("@Leitura", Leitura)
                            command.Parameters.AddWithValue("@Valor", Valor)
                            command.Parameters.AddWithValue("@RegId", ContId)
                            command.ExecuteNonQuery()
                            Log.TraceLog("TorneRoService", "Atualizado o contador do Equipamento: " & Serial & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)

                        End If
                    End If
                Else
                    ' Unknown or inactive devices end here with True, so the counter file is
                    ' removed without a row.
                    Log.TraceLog("TorneRoService", "Esta leitura foi desconsidera por não haver cadastro para o Serial ou o mesmo estar desabilitado no inventário!", TraceWrite)
                    Log.TraceLog("TorneRoService", "Serial: " & Serial, TraceWrite)
                    Log.TraceLog("TorneRoService", "Cliente: " & Cliente, TraceWrite)
                    Log.TraceLog("TorneRoService", "Revenda: " & Revenda, TraceWrite)
                    Log.TraceLog("TorneRoService", "Device_Id/Ativa: " & DeviceID & "/" & Ativa, TraceWrite)
                End If
                Return True
            Catch ex As Exception
                Log.TraceLog("TorneRoService_Inventario_Contadores", "Falha ao executar Inventario_Contadores", True)
                Log.TraceLog("TorneRoService_Inventario_Contadores", "Revenda: " & Revenda & " | Cliente: " & Cliente, True)
                Log.TraceLog("TorneRoService_Inventario_Contadores", ex.Message, True)
                Return False
            End Try
        Else
            'Possivel leitura invalida. Registrar incidente e ignorar leitura.
            Log.TraceLog("TorneRoService_Range_DateTime", "Esta leitura de contador foi descartada pois não se enquadrada no range considerado valido pelo sistema", True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Revenda: " & Revenda, True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Cliente: " & Cliente, True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Serial: " & Serial, True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Data_Leitura: " & Leitura, True)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Records a counter drop in two steps: a notificacao row for the client, then a
    ''' notificacao_contador row with the dates and values before and after. The new notification's
    ''' id is found by re-reading it by type, date and client with the unseen and enabled flags.
    ''' Each step has its own Try, so a failure is logged rather than raised, and the detail row is
    ''' skipped when no id is found.
    ''' </summary>
    Sub Insert_Reset_Counters(ByVal Revenda As String, ByVal Cliente As String, ByVal Serial As String, ByVal Device_Id As Integer, ByVal Contador_Nome As String, ByVal Data_Anterior As Date, ByVal Data_Posterior As Date, ByVal Contador_Anterior As Integer, ByVal Contador_Posterior As Integer, ByVal Cliente_Id As Integer)
        Log.TraceLog("TorneRoService", "Inserindo evento de reset de contadores para : " & Serial & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)

        Try
            sqlCommand = "INSERT INTO notificacao (tipo, data_notificacao, id_cliente, visto, desabilitar) VALUES (@Tipo, @dtaNot, @CliId, 'nao', 'nao')"
            command = New MySqlCommand(sqlCommand, conn)
            command.Parameters.AddWithValue("@Tipo", "Queda de Contador")
            ' The notification date is the time of the new, lower reading.
            command.Parameters.AddWithValue("@dtaNot", Data_Posterior)
            command.Parameters.AddWithValue("@CliId", Cliente_Id)
            command.ExecuteNonQuery()
        Catch ex As Exception
            Log.TraceLog("TorneRoService_Reset_Counters", "Falha ao executar Insert_Reset_Counters [Tabela Notificacao]", True)
            Log.TraceLog("TorneRoService_Reset_Counters", "Revenda: " & Revenda & " | Cliente: " & Cliente, True)
            Log.TraceLog("TorneRoService_Reset_Counters", ex.Message, True)
        End Try

        Dim NotificacaoId As Integer = 0

        Try
            sqlCommand = "SELECT * FROM notificacao WHERE tipo=@Tipo AND data_notificacao=@dtaNot AND id_cliente=@CliId AND visto='nao' AND desabilitar='nao'"
            command = New MySqlCommand(sqlCommand, conn)
            command.Parameters.AddWithValue("@Tipo", "Queda de Contador")
            command.Parameters.AddWithValue("@dtaNot", Data_Posterior)
            command.Parameters.AddWithValue("@CliId", Cliente_Id)
            DataReader = command.ExecuteReader
            If DataReader.HasRows Then
                While DataReader.Read
                    ' If an earlier unseen notification has the same type, date and client, the
                    ' last row read supplies the id.
                    NotificacaoId = DataReader("id").ToString
                End While
            End If
            DataReader.Close()
        Catch ex As Exception
            Log.TraceLog("TorneRoService_Reset_Counters", "Falha ao executar Insert_Reset_Counters [Tabela Notificacao 'SELECT']", True)
            Log.TraceLog("TorneRoService_Reset_Counters", "Revenda: " & Revenda & " | Cliente: " & Cliente, True)
            Log.TraceLog("TorneRoService_Reset_Counters", ex.Message, True)
        End Try
        ' 0 means the lookup failed or found nothing, and no detail row is written.
        If NotificacaoId > 0 Then
            Try
                sqlCommand = "INSERT INTO notificacao_contador (id_notificacao, id_equipamento, descricao, data_anterior, contador_anterior, data_posterior, contador_posterior, id_cliente) VALUES (@IdNotifica, @DeviceId, @Descr, @DtaA, @ContA, @DtaP, @ContP, @CliId)"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@IdNotifica", NotificacaoId)
                command.Parameters.AddWithValue("@DeviceId", Device_Id)
                command.Parameters.AddWithValue("@Descr", Contador_Nome.Trim)
                command.Parameters.AddWithValue("@DtaA", Data_Anterior)
                command.Parameters.AddWithValue("@ContA", Contador_Anterior)
                command.Parameters.AddWithValue("@DtaP", Data_Posterior)
                command.Parameters.AddWithValue("@ContP", Contador_Posterior)
                command.Parameters.AddWithValue("@CliId", Cliente_Id)
                command.ExecuteNonQuery()
            Catch ex As Exception
                Log.TraceLog("TorneRoService_Reset_Counters", "Falha ao executar Insert_Reset_Counters [Tabela notificaco_contador]", True)
                Log.TraceLog("TorneRoService_Reset_Counters", "Revenda: " & Revenda & " | Cliente: " & Cliente, True)
                Log.TraceLog("TorneRoService_Reset_Counters", ex.Message, True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Upserts one agent reading, keyed on client name, host name and domain, within the same date
    ''' window as inventory. A new key is inserted. An existing key is updated only when the file
    ''' date is newer than the stored leitura; older or equal readings leave Action empty and
    ''' nothing is written. These outcomes all return True, and False comes only from an exception
    ''' in the Try.
    ''' </summary>
    Function Inventario_Agentes(ByVal Revenda As String, ByVal Cliente As String, ByVal Leitura As Date, ByVal HostName As String, ByVal OS As String, ByVal Domain As String, ByVal Endereco As String, ByVal MainVer As String) As Boolean
        Dim DataMinima As Date = "2017-01-01 00:00:00"
        Dim DataMaxima As Date = DateTime.Now.AddDays(1)
        Dim Banco_Contador As Date
        'Validação de data insert/update
        If Leitura > DataMinima And Leitura <= DataMaxima Then
            Try
                Dim Data_Arquivo As Date
                Data_Arquivo = Leitura
                Dim ID As Integer = 0
                Dim Action As String = ""
                sqlCommand = "SELECT * FROM agentes WHERE cliente = @Cliente and hostname = @Host and dominio = @Domain"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@Cliente", Cliente)
                command.Parameters.AddWithValue("@Host", HostName)
                command.Parameters.AddWithValue("@Domain", Domain)
                DataReader = command.ExecuteReader
                If DataReader.HasRows Then
                    While DataReader.Read
                        ID = DataReader("id").ToString
                        Banco_Contador = DataReader("leitura").ToString
                    End While
                    ' Stored leitura 08:00: a file read at 07:30 leaves Action empty, while one at
                    ' 08:30 sets UPDATE.
                    If Data_Arquivo > Banco_Contador Then
                        Action = "UPDATE"
                    End If
                Else
                    Action = "INSERT"
                End If
                DataReader.Close()
                If Action.Equals("UPDATE") Then
                    ' An update also resets status to NULL. When duplicates exist, the id of the
                    ' last row read decides which row is rewritten.
                    sqlCommand = "UPDATE agentes SET cliente=@Cliente, leitura=@Leitura, hostname=@Host, os=@OS, dominio=@Domain, endereco=@Endereco, mainver=@MainVer, status=NULL  WHERE id=@ID"
                    command = New MySqlCommand(sqlCommand, conn)
                    command.Parameters.AddWithValue("@ID", ID)
                    command.Parameters.AddWithValue("@Cliente", Cliente)
                    command.Parameters.AddWithValue("@Leitura", Leitura)
                    command.Parameters.AddWithValue("@Host", HostName)
                    command.Parameters.AddWithValue("@OS", OS)
                    command.Parameters.AddWithValue("@Domain", Domain)
                    command.Parameters.AddWithValue("@Endereco", Endereco)
                    command.Parameters.AddWithValue("@MainVer", MainVer)
                    command.ExecuteNonQuery()
                End If
                If Action.Equals("INSERT") Then
                    sqlCommand = "INSERT INTO agentes(cliente,leitura,hostname,os,dominio,endereco,mainver) VALUES(@Cliente,@Leitura,@Host,@OS,@Domain,@Endereco,@MainVer)"
                    command = New MySqlCommand(sqlCommand, conn)
                    command.Parameters.AddWithValue("@Cliente", Cliente)
                    command.Parameters.AddWithValue("@Leitura", Leitura)
                    command.Parameters.AddWithValue("@Host", HostName)
                    command.Parameters.AddWithValue("@OS", OS)
                    command.Parameters.AddWithValue("@Domain", Domain)
                    command.Parameters.AddWithValue("@Endereco", Endereco)
                    command.Parameters.AddWithValue("@MainVer", MainVer)
                    command.ExecuteNonQuery()
                End If
                Return True
            Catch ex As Exception
                Log.TraceLog("TorneRoService_Inventario_Contadores", "Falha ao executar Inventario_Contadores", True)
                Log.TraceLog("TorneRoService_Inventario_Contadores", "Revenda: " & Revenda & " | Cliente: " & Cliente, True)
                Log.TraceLog("TorneRoService_Inventario_Contadores", ex.Message, True)
                Return False
            End Try
        Else
            'Possivel leitura invalida. Registrar incidente e ignorar leitura.
            Log.TraceLog("TorneRoService_Range_DateTime", "Esta leitura de Invnetário de agente foi descartada pois não se enquadrada no range considerado valido pelo sistema", True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Revenda: " & Revenda, True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Cliente: " & Cliente, True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Servidor: " & HostName, True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Endereco: " & Endereco, True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Leitura: " & Leitura, True)
            Log.TraceLog("TorneRoService_Range_DateTime", "MainVersion: " & MainVer, True)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Same counter-file handling as Inventario_Contadores_File_Apont_Valida_Origem, but without
    ''' the origin discard step and with a looser file pattern for finding the previous reading.
    ''' </summary>
    Function Inventario_Contadores_File_Apont(ByVal Revenda As String, ByVal Cliente As String, ByVal Cliente_ID As Integer, ByVal Serial As String, ByVal Leitura As Date, ByVal Tipo As String, ByVal Contador As String, ByVal Valor As Integer) As Boolean

        Dim DataMinima As Date = "2023-01-01 00:00:00"
        Dim DataMaxima As Date = DateTime.Now.AddDays(1)
        Dim Data_Banco As Date
        Dim PathApt As String = DiscoApont & "\" & Revenda & "\" & Cliente & "\" & Serial.Trim
        Dim FilePath As String = PathApt & "\" & Contador.ToUpper & "_" & Format(Leitura, "yyyy-MM-dd") & ".xml"
        ' Paths that resolve outside DiscoApont are logged and answered True, so the counter file
        ' is deleted.
        If IsInsideApont(PathApt).Equals(False) OrElse IsInsideApont(FilePath).Equals(False) Then
            Log.TraceLog("TorneRoService", "Caminho de apontamento fora do disco de apontamento. Revenda: " & Revenda & " | Cliente: " & Cliente & " | Serial: " & Serial, True)
            Return True
        End If
        'Validação de data insert/update
        If Leitura > DataMinima And Leitura <= DataMaxima Then
            Try
                Dim DeviceID As Integer
                Dim Ativa As String = ""
                Dim TimerA As Date = DateTime.Now
                Log.TraceLog("TorneRoService", "Consultando ID para o serial: " & Serial, TraceWrite)
                sqlCommand = "SELECT * FROM equipamento WHERE numero_serie = @Serial and cliente_id_cliente = @ClienteId"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@Serial", Serial.Trim)
                command.Parameters.AddWithValue("@ClienteId", Cliente_ID)
                DataReader = command.ExecuteReader
                If DataReader.HasRows Then
                    While DataReader.Read
                        DeviceID = DataReader("id_equipamento").ToString
                        Ativa = DataReader("ativa").ToString
                    End While
                    DataReader.Close()
                Else
                    DeviceID = 0
                    DataReader.Close()
                End If
                Dim TimerB As Date = DateTime.Now
                Dim DiffA As TimeSpan = TimerB.Subtract(TimerA)
                Log.TraceLog(Revenda & "_" & Serial & "_Contador", "Tempo de consulta ID e STATUS: " & DiffA.TotalMilliseconds.ToString, TraceWrite)
                'Processando inventario de contadores
                If DeviceID > 0 And Ativa.Equals("a") Then
                    TimerA = DateTime.Now
                    If Directory.Exists(PathApt).Equals(False) Then
                        Directory.CreateDirectory(PathApt)
                    End If
                    Dim List As ArrayList = New ArrayList
                    List.Clear()
                    ' Counter name followed by anything. For a counter called TOTAL, this also
                    ' picks up files of a counter such as TOTAL_COLOR, and after sorting one of
                    ' those may be taken as the latest file.
                    List.AddRange(Directory.GetFiles(PathApt, Contador.ToUpper & "*.xml"))
                    List.Sort()
                    If List.Count > 0 Then
                        Dim _Valor As Integer = 0
                        Dim _Doc As New XmlDocument
                        _Doc.Load(List(List.Count - 1))
                        Data_Banco = _Doc.SelectSingleNode("MPS").ChildNodes(0).InnerText
                        _Valor = _Doc.SelectSingleNode("MPS").ChildNodes(1).InnerText
                        ' Same four-hour rule as the origin-aware version: more than 239 whole
                        ' minutes since the last filed reading means a full record.
                        If DateDiff(DateInterval.Minute, Data_Banco, Leitura) > 239 Then
                            'Method InsertThe DataUpdate Day Here
                            Dim ResultadoDashboard = Reproc_Dashboard(Format(Leitura, "yyyy-MM-dd"))
                            Log.TraceLog("TorneRoService_DashUpdate", "Apontamento de data para reprocessamento de dashboard para revenda: " & Revenda & " Cliente: " & Cliente, TraceWrite)
                            Log.TraceLog("TorneRoService_DashUpdate", "Resultado: ", TraceWrite)
                            If _Valor > 0 And Valor < _Valor And Leitura > Data_Banco Then
                                Dim CurrentMod As Integer = (Valor / _Valor) * 100
                                If CurrentMod < 71 Then
                                    Log.TraceLog("TorneRoService", "O contador atual representa " & CurrentMod & "% em relação ao ultimo contador para o serial: " & Serial & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                                    Insert_Reset_Counters(Revenda.Trim, Cliente.Trim, Serial.Trim, DeviceID, Contador.Trim, Data_Banco, Leitura, _Valor, Valor, Cliente_ID)
                                End If
                            End If
                            WriteCntFile(Format(Leitura, "yyyy-MM-dd HH:mm:ss"), Valor, FilePath)
                            'Atualizando banco de dados SQL
                            sqlCommand = "INSERT INTO contador (descricao, tipo, contador, data, cliente_id_cliente, equipamento_id_equipamento) " & "VALUES (@Descricao, @Tipo, @Contador, @Data, @ClienteId, @DeviceId)"
                            command = New MySqlCommand(sqlCommand, conn)
                            command.Parameters.AddWithValue("@Descricao", Contador.Trim)
                            command.Parameters.AddWithValue("@Tipo", Tipo.Trim)
                            command.Parameters.AddWithValue("@Contador", Valor)
                            command.Parameters.AddWithValue("@Data", Leitura)
                            command.Parameters.AddWithValue("@ClienteId", Cliente_ID)
                            command.Parameters.AddWithValue("@DeviceId", DeviceID)
                            command.ExecuteNonQuery()
                            Contadores_Producao(Cliente_ID, DeviceID, Contador.Trim, Tipo.Trim, Leitura, Valor)
                            OneCounterPerDay(Cliente_ID, DeviceID, Contador.Trim, Tipo.Trim, Leitura, Valor, Revenda)
                        Else
                            If File.Exists(FilePath).Equals(False) Then
                                WriteCntFile(Format(Leitura, "yyyy-MM-dd HH:mm:ss"), Valor, FilePath)
                                'Atualizando banco de dados SQL
                                sqlCommand = "INSERT INTO contador (descricao, tipo, contador, data, cliente_id_cliente, equipamento_id_equipamento) " & "VALUES (@Descricao, @Tipo, @Contador, @Data, @ClienteId, @DeviceId)"
                                command = New MySqlCommand(sqlCommand, conn)
                                command.Parameters.AddWithValue("@Descricao", Contador.Trim)
                                command.Parameters.AddWithValue("@Tipo", Tipo.Trim)
                                command.Parameters.AddWithValue("@Contador", Valor)
                                command.Parameters.AddWithValue("@Data", Leitura)
                                command.Parameters.AddWithValue("@ClienteId", Cliente_ID)
                                command.Parameters.AddWithValue("@DeviceId", DeviceID)
                                command.ExecuteNonQuery()
                            End If
                        End If
                    Else
                        WriteCntFile(Format(Leitura, "yyyy-MM-dd HH:mm:ss"), Valor, FilePath)
                        'Atualizando banco de dados SQL
                        sqlCommand = "INSERT INTO contador (descricao, tipo, contador, data, cliente_id_cliente, equipamento_id_equipamento) " & "VALUES (@Descricao, @Tipo, @Contador, @Data, @ClienteId, @DeviceId)"
                        command = New MySqlCommand(sqlCommand, conn)
                        command.Parameters.AddWithValue("@Descricao", Contador.Trim)
                        command.Parameters.AddWithValue("@Tipo", Tipo.Trim)
                        command.Parameters.AddWithValue("@Contador", Valor)
                        command.Parameters.AddWithValue("@Data", Leitura)
                        command.Parameters.AddWithValue("@ClienteId", Cliente_ID)
                        command.Parameters.AddWithValue("@DeviceId", DeviceID)
                        command.ExecuteNonQuery()
                        Contadores_Producao(Cliente_ID, DeviceID, Contador.Trim, Tipo.Trim, Leitura, Valor)
                        OneCounterPerDay(Cliente_ID, DeviceID, Contador.Trim, Tipo.Trim, Leitura, Valor, Revenda)
                    End If
                    TimerB = DateTime.Now
                    DiffA = TimerB.Subtract(TimerA)
                    Log.TraceLog(Revenda & "_" & Serial & "_Contador", "Tempo de operacao HDD Full: " & DiffA.TotalMilliseconds.ToString, TraceWrite)
                Else
                    Log.TraceLog("TorneRoService", "Esta leitura foi desconsiderada por não haver cadastro para o Serial ou o mesmo estar desabilitado no inventário!", TraceWrite)
                    Log.TraceLog("TorneRoService", "Serial: " & Serial, TraceWrite)
                    Log.TraceLog("TorneRoService", "Cliente: " & Cliente, TraceWrite)
                    Log.TraceLog("TorneRoService", "Revenda: " & Revenda, TraceWrite)
                    Log.TraceLog("TorneRoService", "Device_Id/Ativa: " & DeviceID & "/" & Ativa, TraceWrite)
                End If
                Return True
            Catch ex As Exception
                Log.TraceLog("TorneRoService_Inventario_Contadores", "Falha ao executar Inventario_Contadores", True)
                Log.TraceLog("TorneRoService_Inventario_Contadores", "Revenda: " & Revenda & " | Cliente: " & Cliente, True)
                Log.TraceLog("TorneRoService_Inventario_Contadores", ex.Message, True)
                Return False
            End Try
        Else
            'Possivel leitura invalida. Registrar incidente e ignorar leitura.
            Log.TraceLog("TorneRoService_Range_DateTime", "Esta leitura de contador foi descartada pois não se enquadrada no range considerado valido pelo sistema", True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Revenda: " & Revenda, True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Cliente: " & Cliente, True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Serial: " & Serial, True)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Stores one counter reading for an active device. The latest reading is mirrored in a per-day
    ''' XML file under DiscoApont and in the contador, contador_prod and contador_resumo tables.
    ''' Out-of-root paths, out-of-window dates, unknown or inactive devices and origin-discarded
    ''' readings return True without storing anything. The newest day file decides the path: a
    ''' reading at least four hours after it is recorded in full, while a closer one is stored only
    ''' when its day has no file yet.
    ''' </summary>
    Function Inventario_Contadores_File_Apont_Valida_Origem(ByVal Revenda As String, ByVal Cliente As String, ByVal Cliente_ID As Integer, ByVal Serial As String, ByVal Leitura As Date, ByVal Tipo As String, ByVal Contador As String, ByVal Valor As Integer, ByVal SearchProtocol As String, ByVal HostAgent As String) As Boolean

        Dim DataMinima As Date = "2023-01-01 00:00:00"
        Dim DataMaxima As Date = DateTime.Now.AddDays(1)
        Dim Data_Banco As Date
        ' One folder per partner, client and trimmed serial. The day file name is the upper-cased
        ' counter name plus the reading date, so readings of one counter on one day share a file,
        ' and a later write replaces it.
        Dim PathApt As String = DiscoApont & "\" & Revenda & "\" & Cliente & "\" & Serial.Trim
        Dim FilePath As String = PathApt & "\" & Contador.ToUpper & "_" & Format(Leitura, "yyyy-MM-dd") & ".xml"
        ' Partner, client and serial come from the input file, so separators or .. segments in
        ' them could point the paths elsewhere. Both paths must resolve under DiscoApont;
        ' otherwise the reading is dropped with True and the file is deleted.
        If IsInsideApont(PathApt).Equals(False) OrElse IsInsideApont(FilePath).Equals(False) Then
            Log.TraceLog("TorneRoService", "Caminho de apontamento fora do disco de apontamento. Revenda: " & Revenda & " | Cliente: " & Cliente & " | Serial: " & Serial, True)
            Return True
        End If
        'Validação de data insert/update
        If Leitura > DataMinima And Leitura <= DataMaxima Then
            Try
                Dim DeviceID As Integer
                Dim Ativa As String = ""
                Dim TimerA As Date = DateTime.Now
                Log.TraceLog("TorneRoService", "Consultando ID para o serial: " & Serial, TraceWrite)
                sqlCommand = "SELECT * FROM equipamento WHERE numero_serie = @Serial and cliente_id_cliente = @ClienteId"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@Serial", Serial.Trim)
                command.Parameters.AddWithValue("@ClienteId", Cliente_ID)
                ' Stays 0 when the device has no row. origem is read together with the id and
                ' status for the discard step.
                Dim OrigemCadastrada As Integer = 0
                DataReader = command.ExecuteReader
                If DataReader.HasRows Then
                    While DataReader.Read
                        DeviceID = DataReader("id_equipamento").ToString
                        Ativa = DataReader("ativa").ToString
                        OrigemCadastrada = DataReader("origem").ToString
                    End While
                    DataReader.Close()
                Else
                    DeviceID = 0
                    DataReader.Close()
                End If

                Dim TimerB As Date = DateTime.Now
                Dim DiffA As TimeSpan = TimerB.Subtract(TimerA)
                Log.TraceLog(Revenda & "_" & Serial & "_Contador", "Tempo de consulta ID e STATUS: " & DiffA.TotalMilliseconds.ToString, TraceWrite)

                ' Same origin rule as for inventory: origem 1 drops network readings, origem 2
                ' drops USB readings, and a file without a protocol is not checked.
                If (DeviceID > 0 And SearchProtocol <> "") Then
                    If (OrigemCadastrada.Equals(1) And SearchProtocol.ToLower.Equals("network")) Then
                        'DISCARD
                        Log.TraceLog("DISCARD_ORIGEM", $"{Cliente}|{Serial}|{SearchProtocol} - Descarte de log CNT. Definido no MPS como {OrigemCadastrada}", True)
                        Return True
                    End If
                    If (OrigemCadastrada.Equals(2) And SearchProtocol.ToLower.Equals("usb")) Then
                        'DISCARD
                        Log.TraceLog("DISCARD_ORIGEM", $"{Cliente}|{Serial}|{SearchProtocol} - Descarte de log CNT. Definido no MPS como {OrigemCadastrada}", True)
                        Return True
                    End If
                End If

                'Processando inventario de contadores
                If DeviceID > 0 And Ativa.Equals("a") Then
                    TimerA = DateTime.Now
                    ' The per-serial folder is created on first use, including any missing parent
                    ' folders.
                    If Directory.Exists(PathApt).Equals(False) Then
                        Directory.CreateDirectory(PathApt)
                    End If
                    Dim List As ArrayList = New ArrayList
                    List.Clear()
                    ' The pattern is narrowed to the counter name, an underscore and a date-shaped
                    ' part, so counters whose names merely start with this one do not share its
                    ' files.
                    List.AddRange(Directory.GetFiles(PathApt, Contador.ToUpper & "_????-??-??.xml"))
                    ' ArrayList.Sort uses the default string comparison. With a shared prefix and
                    ' yyyy-MM-dd dates, the last entry is the most recent day.
                    List.Sort()
                    If List.Count > 0 Then
                        Dim _Valor As Integer = 0
                        Dim _Doc As New XmlDocument
                        ' The latest day file holds the last filed reading time and value. They
                        ' are read by position in the order WriteCntFile writes them: LEITURA
                        ' first, VALOR second.
                        _Doc.Load(List(List.Count - 1))
                        Data_Banco = _Doc.SelectSingleNode("MPS").ChildNodes(0).InnerText
                        _Valor = _Doc.SelectSingleNode("MPS").ChildNodes(1).InnerText
                        ' Four-hour rule: more than 239 whole minutes since the last filed
                        ' reading. With the last at 08:00, a reading at 11:59 gives 239 and goes
                        ' to the else branch, while 12:00 gives 240 and is recorded in full. A
                        ' reading older than the file gives a negative count and also goes to the
                        ' else branch.
                        If DateDiff(DateInterval.Minute, Data_Banco, Leitura) > 239 Then
                            'Method InsertThe DataUpdate Day Here
                            Dim ResultadoDashboard = Reproc_Dashboard(Format(Leitura, "yyyy-MM-dd"))
                            Log.TraceLog("TorneRoService_DashUpdate", "Apontamento de data para reprocessamento de dashboard para revenda: " & Revenda & " Cliente: " & Cliente, TraceWrite)
                            Log.TraceLog("TorneRoService_DashUpdate", "Resultado: ", TraceWrite)
                            ' Reset check against the last filed value, with the same rounding as
                            ' elsewhere: 6900 after 10000 is 69 percent and raises a notification.
                            ' The check does not change what is stored, and the lower value is
                            ' still written below.
                            If _Valor > 0 And Valor < _Valor And Leitura > Data_Banco Then
                                Dim CurrentMod As Integer = (Valor / _Valor) * 100
                                If CurrentMod < 71 Then
                                    Log.TraceLog("TorneRoService", "O contador atual representa " & CurrentMod & "% em relação ao ultimo contador para o serial: " & Serial & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                                    Insert_Reset_Counters(Revenda.Trim, Cliente.Trim, Serial.Trim, DeviceID, Contador.Trim, Data_Banco, Leitura, _Valor, Valor, Cliente_ID)
                                End If
                            End If
                            ' The day file is created or overwritten with this reading. The raw
                            ' row then goes into contador, and the latest-value and per-day
                            ' summaries are refreshed.
                            WriteCntFile(Format(Leitura, "yyyy-MM-dd HH:mm:ss"), Valor, FilePath)
                            'Atualizando banco de dados SQL
                            sqlCommand = "INSERT INTO contador (descricao, tipo, contador, data, cliente_id_cliente, equipamento_id_equipamento) " & "VALUES (@Descricao, @Tipo, @Contador, @Data, @ClienteId, @DeviceId)"
                            command = New MySqlCommand(sqlCommand, conn)
                            command.Parameters.AddWithValue("@Descricao", Contador.Trim)
                            command.Parameters.AddWithValue("@Tipo", Tipo.Trim)
                            command.Parameters.AddWithValue("@Contador", Valor)
                            command.Parameters.AddWithValue("@Data", Leitura)
                            command.Parameters.AddWithValue("@ClienteId", Cliente_ID)
                            command.Parameters.AddWithValue("@DeviceId", DeviceID)
                            command.ExecuteNonQuery()
                            Contadores_Producao(Cliente_ID, DeviceID, Contador.Trim, Tipo.Trim, Leitura, Valor)
                            OneCounterPerDay(Cliente_ID, DeviceID, Contador.Trim, Tipo.Trim, Leitura, Valor, Revenda)
                        Else
                            ' Within four hours of the last filed reading, a row is stored only
                            ' when this reading's day has no file yet, such as the first reading
                            ' after midnight. Otherwise the reading is dropped. The summaries are
                            ' not refreshed on this path.
                            If File.Exists(FilePath).Equals(False) Then
                                WriteCntFile(Format(Leitura, "yyyy-MM-dd HH:mm:ss"), Valor, FilePath)
                                'Atualizando banco de dados SQL
                                sqlCommand = "INSERT INTO contador (descricao, tipo, contador, data, cliente_id_cliente, equipamento_id_equipamento) " & "VALUES (@Descricao, @Tipo, @Contador, @Data, @ClienteId, @DeviceId)"
                                command = New MySqlCommand(sqlCommand, conn)
                                command.Parameters.AddWithValue("@Descricao", Contador.Trim)
                                command.Parameters.AddWithValue("@Tipo", Tipo.Trim)
                                command.Parameters.AddWithValue("@Contador", Valor)
                                command.Parameters.AddWithValue("@Data", Leitura)
                                command.Parameters.AddWithValue("@ClienteId", Cliente_ID)
                                command.Parameters.AddWithValue("@DeviceId", DeviceID)
                                command.ExecuteNonQuery()
                            End If
                        End If
                    Else
                        ' No day file exists yet for this counter. The reading is recorded in
                        ' full, as on the four-hour path but without the dashboard mark and the
                        ' reset check.
                        WriteCntFile(Format(Leitura, "yyyy-MM-dd HH:mm:ss"), Valor, FilePath)
                        'Atualizando banco de dados SQL
                        sqlCommand = "INSERT INTO contador (descricao, tipo, contador, data, cliente_id_cliente, equipamento_id_equipamento) " & "VALUES (@Descricao, @Tipo, @Contador, @Data, @ClienteId, @DeviceId)"
                        command = New MySqlCommand(sqlCommand, conn)
                        command.Parameters.AddWithValue("@Descricao", Contador.Trim)
                        command.Parameters.AddWithValue("@Tipo", Tipo.Trim)
                        command.Parameters.AddWithValue("@Contador", Valor)
                        command.Parameters.AddWithValue("@Data", Leitura)
                        command.Parameters.AddWithValue("@ClienteId", Cliente_ID)
                        command.Parameters.AddWithValue("@DeviceId", DeviceID)
                        command.ExecuteNonQuery()
                        Contadores_Producao(Cliente_ID, DeviceID, Contador.Trim, Tipo.Trim, Leitura, Valor)
                        OneCounterPerDay(Cliente_ID, DeviceID, Contador.Trim, Tipo.Trim, Leitura, Valor, Revenda)
                    End If
                    TimerB = DateTime.Now
                    DiffA = TimerB.Subtract(TimerA)
                    Log.TraceLog(Revenda & "_" & Serial & "_Contador", "Tempo de operacao HDD Full: " & DiffA.TotalMilliseconds.ToString, TraceWrite)
                Else
                    Log.TraceLog("TorneRoService", "Esta leitura foi desconsiderada por não haver cadastro para o Serial ou o mesmo estar desabilitado no inventário!", TraceWrite)
                    Log.TraceLog("TorneRoService", "Serial: " & Serial, TraceWrite)
                    Log.TraceLog("TorneRoService", "Cliente: " & Cliente, TraceWrite)
                    Log.TraceLog("TorneRoService", "Revenda: " & Revenda, TraceWrite)
                    Log.TraceLog("TorneRoService", "Device_Id/Ativa: " & DeviceID & "/" & Ativa, TraceWrite)
                End If
                ' True also covers readings dropped by the four-hour rule and unknown or inactive
                ' devices, so the caller deletes the file.
                Return True
            Catch ex As Exception
                ' Clears a reader left open by a failed query so later commands on conn can run.
                ' False keeps the counter file for the next pass.
                If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close()
                Log.TraceLog("TorneRoService_Inventario_Contadores", "Falha ao executar Inventario_Contadores", True)
                Log.TraceLog("TorneRoService_Inventario_Contadores", "Revenda: " & Revenda & " | Cliente: " & Cliente, True)
                Log.TraceLog("TorneRoService_Inventario_Contadores", ex.Message, True)
                Return False
            End Try
        Else
            'Possivel leitura invalida. Registrar incidente e ignorar leitura.
            Log.TraceLog("TorneRoService_Range_DateTime", "Esta leitura de contador foi descartada pois não se enquadrada no range considerado valido pelo sistema", True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Revenda: " & Revenda, True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Cliente: " & Cliente, True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Serial: " & Serial, True)
            Return True
        End If
    End Function


    ''' <summary>
    ''' Tells whether a path resolves to something strictly below the counter-file root. Both sides
    ''' go through Path.GetFullPath, which resolves . and .. segments, and the comparison ignores
    ''' case. An exception from an invalid path counts as outside.
    ''' </summary>
    Private Function IsInsideApont(ByVal Caminho As String) As Boolean
        Try
            ' The trailing separator stops a sibling from passing as the root: with root D:\apt,
            ' the path D:\apt2\x fails the prefix test against D:\apt\.
            Dim Base As String = Path.GetFullPath(DiscoApont & "\")
            Dim Alvo As String = Path.GetFullPath(Caminho)
            ' The length test rejects the root itself. DiscoApont\ alone resolves to exactly Base
            ' and returns False, while DiscoApont\R1 is longer and passes.
            Return Alvo.StartsWith(Base, StringComparison.OrdinalIgnoreCase) AndAlso Alvo.Length > Base.Length
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes a two-element XML file with the reading time and value, replacing any file of that
    ''' name. A zero or negative value is not written but still reported as True, so callers go on
    ''' to insert the database row. False is returned only when the write throws.
    ''' </summary>
    Function WriteCntFile(ByVal Leitura As String, ByVal Valor As Integer, ByVal FileName As String) As Boolean
        If Valor > 0 Then
            Try
                Log.TraceLog("TorneRoService", "Escrevendo XML de Arquivo de apontamento", TraceWrite)
                ' With a Nothing encoding, XmlTextWriter writes UTF-8 and leaves the encoding
                ' attribute out of the declaration. The file is created, or truncated if it
                ' exists.
                Dim xtw As XmlTextWriter = New XmlTextWriter(FileName, Nothing)
                xtw.WriteStartDocument()
                xtw.Formatting = Formatting.Indented
                xtw.WriteStartElement("MPS")
                ' Element order matters, because the counter handlers read LEITURA as child 0 and
                ' VALOR as child 1.
                xtw.WriteElementString("LEITURA", Leitura)
                xtw.WriteElementString("VALOR", Valor)
                xtw.WriteEndElement()
                xtw.Close()
                Return True
            Catch ex As Exception
                Log.TraceLog("TorneRoService", "Falha ao escrever XML de apontamento", True)
                Log.TraceLog("TorneRoService", ex.StackTrace, True)
                Return False
            End Try
        Else
            Log.TraceLog("TorneRoService", "Arquivo " & FileName & " possui valor do contador igual a 0", TraceWrite)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Flags one day, given as yyyy-MM-dd text, for dashboard reprocessing: its dashboard_update
    ''' row gets status N, and the row is inserted when the day has none. Returns OK, or the
    ''' exception message.
    ''' </summary>
    Function Reproc_Dashboard(ByVal Dia As String) As String
        Try

            Dim comando As String = String.Empty
            ' Seek for previous diay update
            sqlCommand = "SELECT * FROM dashboard_update WHERE dia = @dia"
            command = New MySqlCommand(sqlCommand, conn)
            command.Parameters.AddWithValue("@dia", Dia)
            DataReader = command.ExecuteReader()
            If (DataReader.HasRows()) Then
                comando = "update"
            Else : comando = "insert"
            End If
            DataReader.Close()
            ' Write the day Update.
            If (comando.Equals("update")) Then
                ' An existing row only has its status set back to N; the day value is rewritten
                ' with itself.
                sqlCommand = "UPDATE dashboard_update SET dia=@dia, status=@status WHERE dia=@dia"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@dia", Dia)
                command.Parameters.AddWithValue("@status", "N")
                command.ExecuteNonQuery()
            End If
            If (comando.Equals("insert")) Then
                sqlCommand = "INSERT INTO dashboard_update (dia, status) VALUES (@dia, @status)"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@dia", Dia)
                command.Parameters.AddWithValue("@status", "N")
                command.ExecuteNonQuery()
            End If
            Return "OK"
        Catch ex As Exception
            ' The reader may be open if the SELECT failed midway; an error while closing it is
            ' swallowed.
            Try : DataReader.Close() : Catch ex2 As Exception : End Try
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Keeps one contador_prod row per client, device and counter name, holding the latest recorded
    ''' value, type and time. The first call inserts the row and later calls overwrite it whatever
    ''' the time order. Returns OK, or the exception message.
    ''' </summary>
    Function Contadores_Producao(ByVal ID_Cliente As Integer, ByVal ID_Equip As Integer, ByVal Desc As String, ByVal Tipo As String,
                                 ByVal DataHora As Date, ByVal Contador As Integer) As String
        Try

            Dim comando As String = String.Empty
            ' Seek for previous diay update
            sqlCommand = "SELECT * FROM contador_prod WHERE cliente_id_cliente=@Cliente AND equipamento_id_equipamento=@Equip AND descricao=@Descr"
            command = New MySqlCommand(sqlCommand, conn)
            command.Parameters.AddWithValue("@Cliente", ID_Cliente)
            command.Parameters.AddWithValue("@Equip", ID_Equip)
            command.Parameters.AddWithValue("@Descr", Desc)
            DataReader = command.ExecuteReader()
            If (DataReader.HasRows()) Then
                comando = "update"
            Else : comando = "insert"
            End If
            DataReader.Close()
            ' Write the day Update.
            If (comando.Equals("update")) Then
                sqlCommand = "UPDATE contador_prod SET tipo=@Tipo, contador=@Contador, data=@Data WHERE cliente_id_cliente=@ClienteId AND equipamento_id_equipamento=@DeviceId AND descricao=@Descricao"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@Descricao", Desc)
                command.Parameters.AddWithValue("@Tipo", Tipo)
                command.Parameters.AddWithValue("@Contador", Contador)
                command.Parameters.AddWithValue("@Data", DataHora)
                command.Parameters.AddWithValue("@ClienteId", ID_Cliente)
                command.Parameters.AddWithValue("@DeviceId", ID_Equip)
                command.ExecuteNonQuery()
            End If
            If (comando.Equals("insert")) Then
                sqlCommand = "INSERT INTO contador_prod (descricao, tipo, contador, data, cliente_id_cliente, equipamento_id_equipamento) VALUES (@Descricao, @Tipo, @Contador, @Data, @ClienteId, @DeviceId)"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@Descricao", Desc)
                command.Parameters.AddWithValue("@Tipo", Tipo)
                command.Parameters.AddWithValue("@Contador", Contador)
                command.Parameters.AddWithValue("@Data", DataHora)
                command.Parameters.AddWithValue("@ClienteId", ID_Cliente)
                command.Parameters.AddWithValue("@DeviceId", ID_Equip)
                command.ExecuteNonQuery()
            End If
            Return "OK"
        Catch ex As Exception
            Try : DataReader.Close() : Catch ex2 As Exception : End Try
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Records an address change for a device in ip_change when the stored and new addresses
    ''' differ, the table exists in this database, and the new value parses as an IP address. The
    ''' time arrives as yyyy-MM-dd HH:mm:ss text. Returns True when nothing needed recording or the
    ''' row was written, and False after an exception.
    ''' </summary>
    Function IpChange(ByVal idEquipamento As Integer, ByVal enderecoOld As String, ByVal enderecoNew As String, ByVal leitura As String) As Boolean
        Try
            If (enderecoOld <> enderecoNew) Then
                ' Databases without an ip_change table skip the audit silently.
                If TemTabela("ip_change").Equals(False) Then
                    Return True
                End If
                '---- IP Valido ----
                If isIP(enderecoNew).Equals(False) Then
                    ' A new value that does not parse as an IPv4 or IPv6 address, such as a host
                    ' name or empty text, returns True with nothing written.
                    Return True
                End If
                sqlCommand = "INSERT INTO ip_change (id_equipamento, endereco_old, endereco_new, data_change) VALUES (@idEquip, @old, @new, @data)"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@idEquip", idEquipamento)
                command.Parameters.AddWithValue("@old", enderecoOld)
                command.Parameters.AddWithValue("@new", enderecoNew)
                command.Parameters.AddWithValue("@data", leitura)
                command.ExecuteNonQuery()

            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reports whether the current database has a table matching the given name, using the shared
    ''' command and reader. A failed query is logged and counted as absent.
    ''' </summary>
    Function TemTabela(ByVal Tabela As String) As Boolean
        Dim resposta As Boolean = False
        Try
            ' Verificando se há a tabela de IP Change
            command = New MySqlCommand("show tables like @tabela", conn)
            ' SHOW TABLES LIKE treats the parameter as a pattern. The underscore in ip_change
            ' matches any single character, so a table name differing only in that position also
            ' counts.
            command.Parameters.AddWithValue("@tabela", Tabela)
            DataReader = command.ExecuteReader
            If (DataReader.HasRows) Then
                resposta = True
            Else
                Log.TraceLog("Debugando", "Este banco não possui a tabele " & Tabela, TraceWrite)
            End If
            DataReader.Close()
            Return resposta
        Catch ex As Exception
            Log.TraceLog("Debugando", "Falha ao consultar tabela.", TraceWrite)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The parameter has no declared type, so it arrives as Object and is cast to String. A value
    ''' that cannot be cast throws and is answered False.
    ''' </summary>
    Function isIP(ByVal Endereco) As Boolean
        Try
            Dim Ip As Net.IPAddress
            Return Net.IPAddress.TryParse(CType(Endereco, String), Ip)

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes a heartbeat under a registry key below HKEY_LOCAL_MACHINE\SOFTWARE: the current local
    ''' time as yyyy-MM-dd HH:mm:ss and the name passed in, which is '-' between passes. Registry
    ''' errors, such as missing write rights, are logged and do not stop processing.
    ''' </summary>
    Sub SetLastCall(ByVal Parceiro As String)
        Try
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\TorneRoService", "TorneRoServiceLastCall", Format(DateTime.Now, "yyyy-MM-dd HH:mm:ss"), RegistryValueKind.String)
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\TorneRoService", "TorneRoServiceParceiro", Parceiro, RegistryValueKind.String)
        Catch ex As Exception
            Log.TraceLog("TorneRoService", ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Maintains one contador_resumo row per device, counter name and day. It first tries to update
    ''' the row whose data_ref is midnight of the reading's date, and inserts that row when the
    ''' update affected nothing. A reading at 14:35 targets data_ref 00:00:00 of that date, so later
    ''' readings the same day move data and contador forward.
    ''' </summary>
    Sub OneCounterPerDay(ByVal ID_Cliente As Integer, ByVal ID_Equip As Integer, ByVal Desc As String, ByVal Tipo As String,
                                 ByVal DataHora As Date, ByVal Contador As Integer, ByVal Revenda As String)
        Try
            sqlCommand = "UPDATE contador_resumo SET data = @data, contador = @contador, data_update = @dtupdate WHERE data_ref = @dataref AND equipamento_id_equipamento = @id_equipamento AND descricao = @descr"
            command = New MySqlCommand(sqlCommand, conn)
            command.Parameters.AddWithValue("@data", Format(DataHora, "yyyy-MM-dd HH:mm:ss"))
            command.Parameters.AddWithValue("@contador", Contador)
            command.Parameters.AddWithValue("@dtupdate", Format(DateTime.Now, "yyyy-MM-dd HH:mm:ss"))
            ' data_ref keeps the reading's date with the time forced to 00:00:00; this is the
            ' per-day key.
            command.Parameters.AddWithValue("@dataref", Format(DataHora, "yyyy-MM-dd 00:00:00"))
            command.Parameters.AddWithValue("@descr", Desc)
            command.Parameters.AddWithValue("@id_equipamento", ID_Equip)
            Dim Resultado As Integer = command.ExecuteNonQuery()
            command.Dispose()
            ' Zero affected rows is taken to mean the day row is missing. The insert then creates
            ' it, including the client id and type, which the update does not write.
            If (Resultado.Equals(0)) Then
                sqlCommand = "INSERT INTO `contador_resumo`(`tipo`, `descricao`, `data`, `contador`, `cliente_id_cliente`, `equipamento_id_equipamento`, `data_ref`, `data_update`) VALUES (@tipo,@descr,@data,@contador,@idcliente,@id_equipamento,@dataref,@dtupdate)"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@tipo", Tipo)
                command.Parameters.AddWithValue("@descr", Desc)
                command.Parameters.AddWithValue("@data", Format(DataHora, "yyyy-MM-dd HH:mm:ss"))
                command.Parameters.AddWithValue("@contador", Contador)
                command.Parameters.AddWithValue("@idcliente", ID_Cliente)
                command.Parameters.AddWithValue("@id_equipamento", ID_Equip)
                command.Parameters.AddWithValue("@dataref", Format(DataHora, "yyyy-MM-dd 00:00:00"))
                command.Parameters.AddWithValue("@dtupdate", Format(DateTime.Now, "yyyy-MM-dd HH:mm:ss"))
                command.ExecuteNonQuery()
                command.Dispose()
                Log.TraceLog("OneCounterPerDay", "Contador inserido. ID_EQUIP/DATA/DATAREF/DESCR/CONTADOR: " & ID_Equip & "/" & Format(DataHora, "yyyy-MM-dd HH:mm:ss") & "/" & Format(DataHora, "yyyy-MM-dd 00:00:00") & "/" & Desc & "/" & Contador, TraceWrite)
            Else
                ' Resultado = 1. Registro Alterado com Sucesso, Não sei sim da um update com resultado 1 pois pode estar inserindo o mesmo valor.
            End If
        Catch ex As MySqlException
            ' Only MySqlException is caught here. Other exception types reach the calling counter
            ' handler, whose catch returns False and keeps the counter file.
            Log.TraceLog("TorneRoService" & Revenda, "OneCounterPerDay(). Erro na operação. " & ex.Message(), True)
        End Try
    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' components may be Nothing here. MyBase.Dispose runs in Finally even if disposing the
        ' components throws.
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
    Shared Sub Main()
        ' Process entry point: builds the single service instance for the service control manager.
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New TorneRoService}

        ' Run blocks until the service stops; OnStart and OnStop are invoked through it.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'TorneRoService
        '
        Me.ServiceName = "TorneRoService"

    End Sub

End Class
