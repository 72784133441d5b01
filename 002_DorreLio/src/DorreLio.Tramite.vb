' Processes one printer supply reading that arrives as an XML file path plus values already
' extracted from it, and loads the service configuration and working folders. Tramite passes the
' reading through nested checks: equipment registration, the bypass and volume-control flags,
' active client and equipment status, supply registration, last stored reading, date order and
' minimum interval. A surviving reading either goes to a zero-load path that updates the database
' directly, or to a per-brand handler. Many of the values it tests (ClienteID, EquipamentoID,
' Acao, Spl_Last_Date, Spl_First_Count and others) are class fields, not parameters, so the
' Valida_* calls and the state they leave behind decide what each later check sees.
Imports System.IO
Imports System.Xml
Imports MySql.Data.MySqlClient

Partial Public Class DorreLio
    Inherits System.ServiceProcess.ServiceBase

#Region "Var"

    'Variaveis Equipamento

    'Variaveis Suprimento

#End Region

#Region "Processa Suprimento"
    ''' <summary>
    ''' Entry point for one reading. ArquivoXml is the file's path: it is deleted on rejection or
    ''' after a successful zero-load update, handed to another method on the other paths, and left
    ''' untouched when Valida_Cadastro_Suprimento or Valida_Ultima_Leitura_Banco returns False. The
    ''' ByPassControlSpl = True branch and the SplVolControl = False branch hold identical logic, so
    ''' a change to one must be copied to the other.
    ''' </summary>
    Public Sub Tramite(Cliente As String, Leitura As String, Modelo As String, Brand As String, DeviceSerial As String, _
                           SupplyType As String, SupplyColor As String, SupplyPageCounter As Integer, SupplySerial As String, _
                           SupplyLoad As Integer, ArquivoXml As String, ByPassControlSpl As Boolean)

        ' Start time for the elapsed-time entry logged at the very end, which is written on every
        ' path, including when the equipment check fails.
        Dim TempoExec As Date = Date.Now()
        ' Everything below runs only when this returns True. The fields tested next (ClienteID,
        ' ClienteStatus, EquipamentoID, EquipamentoStatus, SplVolControl) are shared class state
        ' read after this call, so their values must match this device and client by the time it
        ' returns.
        If Valida_Cadastro_Equipamento(DeviceSerial, Cliente).Equals(True) Then

            'Verifica se devem ser processados apenas equipamentos com leituras por chip
            If ByPassControlSpl.Equals(True) Then

                ' Both lines log the two flags that chose this branch, under a separate log name
                ' with the "_SPL_VOL" suffix, and they follow the configurable TraceWrite flag.
                Trace.TraceLog("_TorneRoSupplyService_" & Revenda & "_SPL_VOL", "ByPassControlSpl: " & ByPassControlSpl, TraceWrite)
                Trace.TraceLog("_TorneRoSupplyService_" & Revenda & "_SPL_VOL", "Controle Volume: " & SplVolControl, TraceWrite)

                'Verifica se o equipamento esta com cadastro ativo
                If ClienteID > 0 And ClienteStatus.Equals("a") And EquipamentoID > 0 And EquipamentoStatus.Equals("a") Then

                    'Verifica se o suprimento ja esta cadastrado
                    If Valida_Cadastro_Suprimento(ArquivoXml).Equals(True) Then

                        'Verifica se é a primeira leitura deste equipamento
                        If Valida_Ultima_Leitura_Banco(SuprimentoItemID, EquipamentoID).Equals(True) And SuprimentoItemID > 0 Then
                            ' Acao is a field, not a parameter, so its value must be current for
                            ' this supply before this test. An exact match on "Primeiro Registro"
                            ' stores the reading as the supply's first record and skips all date
                            ' and counter checks.
                            If Acao.Equals("Primeiro Registro") Then
                                'Sinaliza como primeiro registro do suprimento no banco
                                Inserir_Primeiro_Registro(ArquivoXml)
                            Else
                                'Verifica se a leitura atual é mais recente ue a ultima registrada
                                If CDate(Leitura) > Spl_Last_Date Then

                                    'Verifica se a leitura atual é inferior a leitura anterior
                                    'Situação caracteristica de queda de contador
                                    If SupplyLoad.Equals(0) Then

                                        ' These three values feed Atualiza_Suprimento_Prod. Each
                                        ' branch below assigns all of them before that call.
                                        Dim Perf_Cobertura As Double
                                        Dim DataTermino As Date
                                        ' Ln_vida is the number of pages printed since the
                                        ' supply's first recorded counter.
                                        Dim Ln_vida As Integer

                                        ' A page counter lower than the supply's first counter is
                                        ' treated as a counter drop, so the history is rebased
                                        ' instead of producing a negative page count.
                                        If SupplyPageCounter < Spl_First_Count Then

                                            ' Counter-drop details go to a dedicated log with True
                                            ' in place of TraceWrite, so these entries do not
                                            ' depend on the debug flag.
                                            Trace.TraceLog("Queda_Contador_" & Revenda, "*******************************", True)
                                            Trace.TraceLog("Queda_Contador_" & Revenda, "Modelo: " & Modelo, True)
                                            Trace.TraceLog("Queda_Contador_" & Revenda, "Serial: " & DeviceSerial, True)
                                            Trace.TraceLog("Queda_Contador_" & Revenda, "Leitura: " & Leitura, True)
                                            Trace.TraceLog("Queda_Contador_" & Revenda, "SupplyTipo: " & SupplyType, True)
                                            Trace.TraceLog("Queda_Contador_" & Revenda, "SupplyColor: " & SupplyColor, True)
                                            Trace.TraceLog("Queda_Contador_" & Revenda, "SupplyDescr: " & SupplyDescr, True)
                                            Trace.TraceLog("Queda_Contador_" & Revenda, "SupplySerial: " & SupplySerial, True)
                                            Trace.TraceLog("Queda_Contador_" & Revenda, "Primeiro Contador: " & Spl_First_Count, True)
                                            Trace.TraceLog("Queda_Contador_" & Revenda, "Contador desta Leitura: " & SupplyPageCounter, True)

                                            ' Rebase the first counter to one below the current
                                            ' one so that Ln_vida comes out as exactly 1. For
                                            ' example, with a first counter of 5000 and a reading
                                            ' of 1200, Spl_First_Count becomes 1199 and Ln_vida
                                            ' becomes 1200 - 1199 = 1.
                                            Spl_First_Count = SupplyPageCounter - 1
                                            Ln_vida = SupplyPageCounter - Spl_First_Count
                                            ' After a counter drop there is no valid page span to
                                            ' compute coverage from, so the stored coverage and
                                            ' end date are carried over unchanged.
                                            Perf_Cobertura = Spl_Coverage
                                            DataTermino = Spl_Date_End
                                            ' The supply's start date and starting level restart
                                            ' at this reading. SupplyLoad is always 0 on this
                                            ' path, so Spl_Level_In becomes 0.
                                            Spl_First_Date = CDate(Leitura)
                                            Spl_Level_In = SupplyLoad
                                        Else
                                            ' Normal case: pages printed since the first counter.
                                            ' For example, a first counter of 5000 and a reading
                                            ' of 8000 gives Ln_vida = 3000.
                                            Ln_vida = SupplyPageCounter - Spl_First_Count
                                            ' Coverage is computed from the supply volume, the
                                            ' starting and current levels, the two counters and
                                            ' the device and supply identity, then rounded to 2
                                            ' decimal places. The rounded value is the one passed
                                            ' to Data_Termino and stored.
                                            Perf_Cobertura = Cobertura(SuprimentoVolume, Spl_Level_In, SupplyLoad, Spl_First_Count, SupplyPageCounter, EquipamentoID, SupplyType, SupplyColor)
                                            Perf_Cobertura = Math.Round(Perf_Cobertura, 2)
                                            ' The end date depends on the coverage computed just
                                            ' above, so these two calls must stay in this order.
                                            ' The stored Spl_Date_End is passed in as well.
                                            DataTermino = Data_Termino(Spl_First_Date, Leitura, Ln_vida, SuprimentoVolume, SupplyLoad, Perf_Cobertura, Spl_Date_End, EquipamentoID, SupplyType, SupplyColor)
                                        End If

                                        ' The final argument is False on both zero-load paths. The
                                        ' XML file is deleted only when the update returns True.
                                        ' On False it stays where it is, and nothing else is done
                                        ' with it here.
                                        If Atualiza_Suprimento_Prod(ClienteID, Spl_Control_ID, EquipamentoID, SupplySerial, Spl_First_Date, Leitura, Spl_First_Count, SupplyPageCounter, Perf_Cobertura, DataTermino, Spl_Level_In, SupplyLoad, Ln_vida, SuprimentoItemID, SupplyType, SupplyColor, False).Equals(True) Then
                                            Try
                                                ' Failure to delete is caught and logged, so a
                                                ' locked or missing file does not stop the method,
                                                ' and the elapsed-time log still runs.
                                                My.Computer.FileSystem.DeleteFile(ArquivoXml)
                                                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Leitura descartada!", TraceWrite)
                                            Catch ex As Exception
                                                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Falha ao descartar leitura. " & ex.Message, TraceWrite)
                                            End Try
                                        End If
                                    Else
                                        'Verifica se existe intervalo mais de 30 minutos entre a utlima leitura registrada e a data e hora
                                        'atual do XML
                                        If DateDiff(DateInterval.Minute, Spl_Last_Date, CDate(Leitura)) > 29 Then

                                            'LOG para analise no futuro
                                            Trace.TraceLeituras(Revenda, Cliente, DeviceSerial, SupplyType, SupplyColor, _
                                                                SupplyLoad, Leitura, SupplyPageCounter)



                                            ' The brand is upper-cased and trimmed before
                                            ' matching, so case and surrounding spaces do not
                                            ' matter. Exactly one brand literal gets its own
                                            ' handler, and every other value, including an empty
                                            ' string, falls through to Padrao. Both handlers
                                            ' receive only the file path.
                                            Select Case Brand.ToUpper.Trim
                                                Case "XEROX"
                                                    'O Metodo Padrao permanece neste momento para as leituras da Xerox
                                                    Xerox(ArquivoXml)
                                                Case Else
                                                    'Demais Fabricantes utilizarão deste metodo
                                                    Padrao(ArquivoXml)
                                            End Select
                                        Else
                                            ' Readings closer than 30 minutes to the last stored
                                            ' one are deleted, not kept for later.
                                            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Leitura será descartada, pois não respeita intervalo minimo de 30 minutos entre leituras.", TraceWrite)
                                            Try
                                                My.Computer.FileSystem.DeleteFile(ArquivoXml)
                                                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Leitura descartada!", TraceWrite)
                                            Catch ex As Exception
                                                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Falha ao descartar leitura. " & ex.Message, TraceWrite)
                                            End Try
                                        End If
                                    End If
                                Else
                                    ' The comparison above is strictly greater, so a reading dated
                                    ' exactly at Spl_Last_Date is also treated as old and deleted.
                                    ' CDate throws if Leitura cannot be parsed as a date, and
                                    ' nothing inside Tramite catches that.
                                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Leitura será descartada, pois é mais antiga do que a ultima registrada.", TraceWrite)
                                    Try
                                        My.Computer.FileSystem.DeleteFile(ArquivoXml)
                                        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Leitura descartada!", TraceWrite)
                                    Catch ex As Exception
                                        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Falha ao descartar leitura. " & ex.Message, TraceWrite)
                                    End Try
                                End If
                            End If
                        End If
                    End If
                Else
                    ' Reached when any of the four registration tests fails: a zero or negative
                    ' ID, or a status other than the lowercase "a". The file is then deleted.
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Esta leitura será descartada, pois itens acima não atendem requisitos de cadastro ativo.", TraceWrite)
                    Try
                        ' Deletion errors are logged with the exception message and otherwise
                        ' ignored.
                        My.Computer.FileSystem.DeleteFile(ArquivoXml)
                        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Arquivo descartado.", TraceWrite)
                    Catch ex As Exception
                        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Arquivo nõ pode ser descartado. " & ex.Message, TraceWrite)
                    End Try
                End If
            Else
                'Verifica se o equipamento NÃO é controle de volumetria (poder ser processado)
                If SplVolControl.Equals(False) Then

                    ' From here to the matching Else, the steps repeat the ByPassControlSpl branch
                    ' line for line. This branch is entered when the bypass flag is False and the
                    ' equipment is not under volume control.
                    Trace.TraceLog("_TorneRoSupplyService_" & Revenda & "_SPL_VOL", "ByPassControlSpl: " & ByPassControlSpl, TraceWrite)
                    Trace.TraceLog("_TorneRoSupplyService_" & Revenda & "_SPL_VOL", "Controle Volume: " & SplVolControl, TraceWrite)

                    'Verifica se o equipamento esta com cadastro ativo
                    If ClienteID > 0 And ClienteStatus.Equals("a") And EquipamentoID > 0 And EquipamentoStatus.Equals("a") Then

                        'Verifica se o suprimento ja esta cadastrado
                        If Valida_Cadastro_Suprimento(ArquivoXml).Equals(True) Then


                            'Verifica se é a primeira leitura deste equipamento
                            If Valida_Ultima_Leitura_Banco(SuprimentoItemID, EquipamentoID).Equals(True) And SuprimentoItemID > 0 Then
                                ' The same first-record test as in the bypass branch, driven by
                                ' the shared Acao field.
                                If Acao.Equals("Primeiro Registro") Then
                                    'Sinaliza como primeiro registro do suprimento no banco
                                    Inserir_Primeiro_Registro(ArquivoXml)
                                Else
                                    'Verifica se a leitura atual é mais recente ue a ultima registrada
                                    If CDate(Leitura) > Spl_Last_Date Then

                                        'Verifica se a leitura atual é inferior a leitura anterior
                                        'Situação caracteristica de queda de contador
                                        If SupplyLoad.Equals(0) Then

                                            ' As in the bypass branch, these three values are
                                            ' filled on either counter path and then stored.
                                            Dim Perf_Cobertura As Double
                                            Dim DataTermino As Date
                                            Dim Ln_vida As Integer

                                            ' Counter-drop detection, matching the bypass branch:
                                            ' a current counter below the first counter triggers a
                                            ' rebase.
                                            If SupplyPageCounter < Spl_First_Count Then

                                                ' The counter-drop log again passes True rather than
                                                ' TraceWrite.
                                                Trace.TraceLog("Queda_Contador_" & Revenda, "*******************************", True)
                                                Trace.TraceLog("Queda_Contador_" & Revenda, "Modelo: " & Modelo, True)
                                                Trace.TraceLog("Queda_Contador_" & Revenda, "Serial: " & DeviceSerial, True)
                                                Trace.TraceLog("Queda_Contador_" & Revenda, "Leitura: " & Leitura, True)
                                                Trace.TraceLog("Queda_Contador_" & Revenda, "SupplyTipo: " & SupplyType, True)
                                                Trace.TraceLog("Queda_Contador_" & Revenda, "SupplyColor: " & SupplyColor, True)
                                                Trace.TraceLog("Queda_Contador_" & Revenda, "SupplyDescr: " & SupplyDescr, True)
                                                Trace.TraceLog("Queda_Contador_" & Revenda, "SupplySerial: " & SupplySerial, True)
                                                Trace.TraceLog("Queda_Contador_" & Revenda, "Primeiro Contador: " & Spl_First_Count, True)
                                                Trace.TraceLog("Queda_Contador_" & Revenda, "Contador desta Leitura: " & SupplyPageCounter, True)

                                                ' Rebases so that Ln_vida equals 1, keeps the stored
                                                ' coverage and end date, and restarts the start date
                                                ' and level at this reading.
                                                Spl_First_Count = SupplyPageCounter - 1
                                                Ln_vida = SupplyPageCounter - Spl_First_Count
                                                Perf_Cobertura = Spl_Coverage
                                                DataTermino = Spl_Date_End
                                                Spl_First_Date = CDate(Leitura)
                                                Spl_Level_In = SupplyLoad
                                            Else
                                                ' The normal page span and the coverage and end-date
                                                ' calculation, in the same order as the bypass
                                                ' branch, because Data_Termino uses the rounded
                                                ' coverage.
                                                Ln_vida = SupplyPageCounter - Spl_First_Count
                                                Perf_Cobertura = Cobertura(SuprimentoVolume, Spl_Level_In, SupplyLoad, Spl_First_Count, SupplyPageCounter, EquipamentoID, SupplyType, SupplyColor)
                                                Perf_Cobertura = Math.Round(Perf_Cobertura, 2)
                                                DataTermino = Data_Termino(Spl_First_Date, Leitura, Ln_vida, SuprimentoVolume, SupplyLoad, Perf_Cobertura, Spl_Date_End, EquipamentoID, SupplyType, SupplyColor)
                                            End If

                                            ' The file is deleted only after a successful update,
                                            ' so a False result leaves the file in place.
                                            If Atualiza_Suprimento_Prod(ClienteID, Spl_Control_ID, EquipamentoID, SupplySerial, Spl_First_Date, Leitura, Spl_First_Count, SupplyPageCounter, Perf_Cobertura, DataTermino, Spl_Level_In, SupplyLoad, Ln_vida, SuprimentoItemID, SupplyType, SupplyColor, False).Equals(True) Then
                                                Try
                                                    My.Computer.FileSystem.DeleteFile(ArquivoXml)
                                                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Leitura descartada!", TraceWrite)
                                                Catch ex As Exception
                                                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Falha ao descartar leitura. " & ex.Message, TraceWrite)
                                                End Try
                                            End If
                                        Else
                                            'Verifica se existe intervalo mais de 30 minutos entre a utlima leitura registrada e a data e hora
                                            'atual do XML
                                            If DateDiff(DateInterval.Minute, Spl_Last_Date, CDate(Leitura)) > 29 Then

                                                'LOG para analise no futuro
                                                Trace.TraceLeituras(Revenda, Cliente, DeviceSerial, SupplyType, SupplyColor, _
                                                                    SupplyLoad, Leitura, SupplyPageCounter)


                                                ' Brand dispatch identical to the bypass branch:
                                                ' trimmed and upper-cased, with one special-cased
                                                ' literal and Padrao for everything else.
                                                Select Case Brand.ToUpper.Trim
                                                    Case "XEROX"
                                                        'O Metodo Padrao permanece neste momento para as leituras da Xerox
                                                        Xerox(ArquivoXml)
                                                    Case Else
                                                        'Demais Fabricantes utilizarão deste metodo
                                                        Padrao(ArquivoXml)
                                                End Select
                                            Else
                                                ' A reading inside the minimum interval is deleted.
                                                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Leitura será descartada, pois não respeita intervalo minimo de 30 minutos entre leituras.", TraceWrite)
                                                Try
                                                    My.Computer.FileSystem.DeleteFile(ArquivoXml)
                                                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Leitura descartada!", TraceWrite)
                                                Catch ex As Exception
                                                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Falha ao descartar leitura. " & ex.Message, TraceWrite)
                                                End Try
                                            End If
                                        End If
                                    Else
                                        ' A reading not newer than the last stored one is deleted.
                                        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Leitura será descartada, pois é mais antiga do que a ultima registrada.", TraceWrite)
                                        Try
                                            My.Computer.FileSystem.DeleteFile(ArquivoXml)
                                            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Leitura descartada!", TraceWrite)
                                        Catch ex As Exception
                                            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Falha ao descartar leitura. " & ex.Message, TraceWrite)
                                        End Try
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' Inactive or unregistered client or equipment: the reading is deleted.
                        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Esta leitura será descartada, pois itens acima não atendem requisitos de cadastro ativo.", TraceWrite)
                        Try
                            My.Computer.FileSystem.DeleteFile(ArquivoXml)
                            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Arquivo descartado.", TraceWrite)
                        Catch ex As Exception
                            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Arquivo nõ pode ser descartado. " & ex.Message, TraceWrite)
                        End Try
                    End If
                Else

                    'Log de Identificação de equipamento que ainda é processado pela antiga metodologia
                    'de calculo levando em consideração a volumentria
                    Trace.TraceLog("__TorneRoSupplyService_" & Revenda & "_SPL_VOL", "Equipamento que recebeu leitura via chip, mas está definido como controle de volumetria.", True)
                    ' Equipment under volume control that is not bypassed is not evaluated here.
                    ' Its identifiers and both flags go to a dedicated log with True, and the file
                    ' is handed to MoveLeituras_Vol.
                    Trace.TraceLog("__TorneRoSupplyService_" & Revenda & "_SPL_VOL", "Cliente: " & Cliente, True)
                    Trace.TraceLog("__TorneRoSupplyService_" & Revenda & "_SPL_VOL", "Modelo: " & Modelo, True)
                    Trace.TraceLog("__TorneRoSupplyService_" & Revenda & "_SPL_VOL", "Serial: " & DeviceSerial, True)
                    Trace.TraceLog("__TorneRoSupplyService_" & Revenda & "_SPL_VOL", "ByPassControlSpl: " & ByPassControlSpl, True)
                    Trace.TraceLog("__TorneRoSupplyService_" & Revenda & "_SPL_VOL", "Controle Volume: " & SplVolControl, True)

                    ' The file path, reseller, client and serial are passed on, and this method
                    ' neither deletes nor checks the file afterwards.
                    MoveLeituras_Vol(ArquivoXml, Revenda, Cliente, DeviceSerial)

                    Trace.TraceLog("__TorneRoSupplyService_" & Revenda & "_SPL_VOL", "=========================================", True)
                End If
            End If
        End If
        ' Runs after every branch, including the case where the equipment check at the top failed,
        ' and logs the time elapsed since TempoExec.
        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Tempo total desta operação: " & Tempo_Exec(TempoExec), TraceWrite)

    End Sub
#End Region

#Region "Carrega XML de Configuração"
    ''' <summary>
    ''' Reads the database connection settings, the working root folder and the trace flag from the
    ''' local machine registry, then makes sure the working folder tree exists under that root. It
    ''' returns True on success. Any exception is logged and turned into False, so callers must
    ''' check the result rather than expect an exception.
    ''' </summary>
    Public Function LoadConfig() As Boolean
        ' Every step, including the registry reads, sits inside this Try, so an error anywhere
        ' ends with False and leaves whatever fields were already assigned.
        Try
            Trace.TraceLog("TorneRoSupplyService_LoadConfig", "Carregando configurações...", True)

            'Pega valores do Registro
            DiscoRoot = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\DOCSERVICE\MPS", "DorreLioRoot", "0")
            ' Registry.GetValue returns the given default when the value name is absent. For a
            ' missing DorreLioRoot, DiscoRoot becomes "0" and the folders below are created as
            ' "0\TEMP" and so on, relative to the process's current directory.
            ServerDB = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\DOCSERVICE\MPS", "DatabaseServer", "0")
            Usuario = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\DOCSERVICE\MPS", "DatabaseUser", "0")
            ' The password is read here but masked as asterisks in the log below.
            Senha = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\DOCSERVICE\MPS", "DatabasePass", "0")
            ' The default here is False. TraceWrite is then passed as the write flag of most log
            ' calls in Tramite.
            TraceWrite = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\DOCSERVICE\MPS", "DorreLioDebug", False)

            'Cria estruturas de pastas
            Trace.TraceLog("TorneRoSupplyService_LoadConfig", "Disco de trabalho: " & DiscoRoot, True)
            ' These lines pass True, so the configuration log is written even when TraceWrite is
            ' False.
            Trace.TraceLog("TorneRoSupplyService_LoadConfig", "ServerDB: " & ServerDB, True)
            Trace.TraceLog("TorneRoSupplyService_LoadConfig", "Usuário: " & Usuario, True)
            ' The password value itself is never written to the log.
            Trace.TraceLog("TorneRoSupplyService_LoadConfig", "Senha: ********", True)
            Trace.TraceLog("TorneRoSupplyService_LoadConfig", "TraceWrite: " & TraceWrite, True)
            ' Tramite and other processing rely on the folders below existing under DiscoRoot.
            Trace.TraceLog("TorneRoSupplyService_LoadConfig", "Criando estrutura de diretórios...", True)

            ' Directory.CreateDirectory also builds missing parent folders and does nothing when
            ' the folder already exists, so each Exists check only skips a call.
            If IO.Directory.Exists(DiscoRoot & "\TEMP").Equals(False) Then
                IO.Directory.CreateDirectory(DiscoRoot & "\TEMP")
            End If

            If IO.Directory.Exists(DiscoRoot & "\PROC").Equals(False) Then
                IO.Directory.CreateDirectory(DiscoRoot & "\PROC")
            End If

            ' "NAO LIDOS" is created before its subfolders, although CreateDirectory would also
            ' create it as a parent of any of them.
            If IO.Directory.Exists(DiscoRoot & "\NAO LIDOS").Equals(False) Then
                IO.Directory.CreateDirectory(DiscoRoot & "\NAO LIDOS")
            End If

            ' Each NAO LIDOS subfolder is a separate category of reading that was not processed.
            If IO.Directory.Exists(DiscoRoot & "\NAO LIDOS\ERROR").Equals(False) Then
                IO.Directory.CreateDirectory(DiscoRoot & "\NAO LIDOS\ERROR")
            End If

            If IO.Directory.Exists(DiscoRoot & "\NAO LIDOS\DATE-TIME").Equals(False) Then
                IO.Directory.CreateDirectory(DiscoRoot & "\NAO LIDOS\DATE-TIME")
            End If

            If IO.Directory.Exists(DiscoRoot & "\NAO LIDOS\ZERO-COUNTER").Equals(False) Then
                IO.Directory.CreateDirectory(DiscoRoot & "\NAO LIDOS\ZERO-COUNTER")
            End If

            If IO.Directory.Exists(DiscoRoot & "\NAO LIDOS\STATUS-3").Equals(False) Then
                IO.Directory.CreateDirectory(DiscoRoot & "\NAO LIDOS\STATUS-3")
            End If
            If IO.Directory.Exists(DiscoRoot & "\NAO LIDOS\CARGA-ZERO").Equals(False) Then
                IO.Directory.CreateDirectory(DiscoRoot & "\NAO LIDOS\CARGA-ZERO")
            End If

            ' IGNORAR sits directly under the root, not under NAO LIDOS.
            If IO.Directory.Exists(DiscoRoot & "\IGNORAR").Equals(False) Then
                IO.Directory.CreateDirectory(DiscoRoot & "\IGNORAR")
            End If


            ' Reached only when every registry read and folder creation succeeded.
            Return True

        Catch ex As Exception
            ' The message and the exception text are both logged with True, so they appear
            ' whatever the trace setting.
            Trace.TraceLog("TorneRoSupplyService_LoadConfig", "Falha ao carregar configurações", True)
            Trace.TraceLog("TorneRoSupplyService_LoadConfig", ex.Message, True)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Older loader with the same contract as LoadConfig: it returns True on success, or logs the
    ''' error and returns False. It reads settings from CONFIG.xml in the application folder instead
    ''' of the registry, and creates the folder tree under the application folder. It does not
    ''' assign DiscoRoot.
    ''' </summary>
    Public Function LoadConfigOld() As Boolean
        Try
            Trace.TraceLog("TorneRoSupplyService_LoadConfig", "Carregando configurações...", True)
            'Informações de Acesso Ao XML
            Dim xmlConfig As New XmlDocument
            ' A missing or malformed CONFIG.xml throws here, and the Catch below turns that into
            ' False.
            xmlConfig.Load(My.Application.Info.DirectoryPath & "\CONFIG.xml")

            ' Expects a root element MPS with SERVERDB, USUARIO, SENHA and TRACE children. If any
            ' node is absent, SelectSingleNode returns Nothing and reading InnerText throws, which
            ' also ends in False.
            ServerDB = xmlConfig.SelectSingleNode("MPS").SelectSingleNode("SERVERDB").InnerText
            Usuario = xmlConfig.SelectSingleNode("MPS").SelectSingleNode("USUARIO").InnerText
            Senha = xmlConfig.SelectSingleNode("MPS").SelectSingleNode("SENHA").InnerText
            ' TRACE text is converted to a Boolean on assignment. Text such as "True" or "False"
            ' converts, while other text throws and is caught below.
            TraceWrite = xmlConfig.SelectSingleNode("MPS").SelectSingleNode("TRACE").InnerText
            ' These values are logged with True, and the password is masked as in LoadConfig.
            Trace.TraceLog("TorneRoSupplyService_LoadConfig", "ServerDB: " & ServerDB, True)
            Trace.TraceLog("TorneRoSupplyService_LoadConfig", "Usuário: " & Usuario, True)
            Trace.TraceLog("TorneRoSupplyService_LoadConfig", "Senha: ********", True)
            Trace.TraceLog("TorneRoSupplyService_LoadConfig", "TraceWrite: " & TraceWrite, True)


            'Cria estrutura de pastas necessarias
            Trace.TraceLog("TorneRoSupplyService_LoadConfig", "Criando estrutura de diretórios...", True)
            ' The same folder layout as LoadConfig, rooted at the executable's directory instead
            ' of DiscoRoot.
            If Directory.Exists(My.Application.Info.DirectoryPath & "\TEMP").Equals(False) Then
                Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\TEMP")
            End If

            If Directory.Exists(My.Application.Info.DirectoryPath & "\PROC").Equals(False) Then
                Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\PROC")
            End If

            ' The parent "NAO LIDOS" folder comes first, followed by its categorised subfolders.
            If Directory.Exists(My.Application.Info.DirectoryPath & "\NAO LIDOS").Equals(False) Then
                Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\NAO LIDOS")
            End If

            If Directory.Exists(My.Application.Info.DirectoryPath & "\NAO LIDOS\ERROR").Equals(False) Then
                Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\NAO LIDOS\ERROR")
            End If

            If Directory.Exists(My.Application.Info.DirectoryPath & "\NAO LIDOS\DATE-TIME").Equals(False) Then
                Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\NAO LIDOS\DATE-TIME")
            End If

            If Directory.Exists(My.Application.Info.DirectoryPath & "\NAO LIDOS\ZERO-COUNTER").Equals(False) Then
                Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\NAO LIDOS\ZERO-COUNTER")
            End If

            If Directory.Exists(My.Application.Info.DirectoryPath & "\NAO LIDOS\STATUS-3").Equals(False) Then
                Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\NAO LIDOS\STATUS-3")
            End If
            If Directory.Exists(My.Application.Info.DirectoryPath & "\NAO LIDOS\CARGA-ZERO").Equals(False) Then
                Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\NAO LIDOS\CARGA-ZERO")
            End If

            ' IGNORAR again sits directly under the root folder.
            If Directory.Exists(My.Application.Info.DirectoryPath & "\IGNORAR").Equals(False) Then
                Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\IGNORAR")
            End If


            ' Returns True only when the XML was read and every folder exists.
            Return True

        Catch ex As Exception
            ' Load and folder errors are logged with the exception message, and the method returns
            ' False.
            Trace.TraceLog("TorneRoSupplyService_LoadConfig", "Falha ao carregar configurações", True)
            Trace.TraceLog("TorneRoSupplyService_LoadConfig", ex.Message, True)
            Return False
        End Try
    End Function
#End Region

End Class
