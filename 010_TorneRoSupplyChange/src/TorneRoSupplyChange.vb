' Runs as a service that polls a list of MySQL databases for supply changes and queues alert mails
' for them. A timer calls Rotina every few seconds; each pass reloads the connection settings from
' the registry and the database names from bases.txt, then handles each base in turn. For one base
' it reads the unalerted changes of the last seven days, builds premature-change and, when
' enabled, normal-change messages in memory, inserts them into the contato table of the
' enviar_email database, and finally flags every fetched change so later passes skip it. One
' shared connection, command and set of table fields are reused across these steps, so the
' connection is closed before each switch of database. TraceLog writes a main log and one detail
' log per base.
Imports System.Data
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.IO
Imports System.Timers
Imports Microsoft.Win32
Imports System.Xml

Public Class TorneRoSupplyChange
    ''' <summary>
    ''' Drives Rotina through its Elapsed event. Rotina disables it at the start of a pass and
    ''' enables it again at the end, and re-enabling restarts the countdown, so the next pass begins
    ''' about 5 seconds after the previous one ends rather than on a fixed beat.
    ''' </summary>
    Private ClockSearch As New Timers.Timer
    ''' <summary>
    ''' Only wires up and starts the timer. Settings and bases are read at every pass instead of
    ''' here, so a change to the registry or to bases.txt takes effect on the next tick without
    ''' restarting the service.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        TraceLog("TorneRoSupplyChange", "Iniciando serviço...", True)
        ClockSearch.Interval = 5000
        AddHandler ClockSearch.Elapsed, AddressOf Rotina
        ClockSearch.Start()
        TraceLog("TorneRoSupplyChange", "Serviço iniciado!", True)
    End Sub

    ''' <summary>
    ''' Stop prevents further ticks but does not wait for a pass that is already running on a timer
    ''' thread.
    ''' </summary>
    Protected Overrides Sub OnStop()
        TraceLog("TorneRoSupplyChange", "Finalizando serviço...", True)
        ClockSearch.Stop()
        ClockSearch.Dispose()
        TraceLog("TorneRoSupplyChange", "Serviço finalizado!", True)
    End Sub

    ''' <summary>
    ''' Server, user and password, refreshed by LoadConfig on every pass and used to build all three
    ''' connection strings in Rotina.
    ''' </summary>
    Dim SGDB, sgdbUser, sgdbSenha As String

    ''' <summary>
    ''' Gates only the per-base detail logs; calls that pass True, such as the main log lines, are
    ''' written regardless.
    ''' </summary>
    Dim GravarTrace As Boolean

    ''' <summary>
    ''' Trimmed, lowercased database names, rebuilt by LoadBases at the start of each pass and
    ''' processed in file order.
    ''' </summary>
    Dim Bases As New ArrayList
    Dim DR As MySqlDataReader
    Dim CMD As MySqlCommand
    ''' <summary>
    ''' The single connection used by Rotina and by MarcarLido. It is repointed by assigning
    ''' ConnectionString, which the provider accepts only while the connection is closed, hence the
    ''' close before every reopen.
    ''' </summary>
    Dim CONN As New MySqlConnection
    ''' <summary>
    ''' Resultado holds the change rows of the base being processed and Emails the messages built
    ''' from them; both are replaced for each base.
    ''' </summary>
    Dim Resultado, Emails As DataTable
    Dim Coluna As DataColumn
    Dim Registro As DataRow

    ''' <summary>
    ''' Reads all four settings from one registry key, each falling back to "0" when the value is
    ''' absent. It returns False only when something throws, which makes Rotina re-enable the timer
    ''' and skip the whole pass.
    ''' </summary>
    Function LoadConfig() As Boolean
        TraceLog("TorneRoSupplyChange", "Carregando configurações...", True)
        Try
            'CARREGA AS CONFIGURAÇÕES PARA POSTERIOR ACESSO AO BANCO DE DADOS
            SGDB = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "DatabaseServer", "0")
            sgdbUser = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "DatabaseUser", "0")
            sgdbSenha = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "DatabasePass", "0")
            ' The registry value is converted to Boolean, so the "0" default or a stored 0 turns
            ' detail logging off and a nonzero number turns it on; a value that cannot be
            ' converted throws and this function returns False.
            GravarTrace = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "TorneRoSupplyChangeDebug", "0")

            TraceLog("TorneRoSupplyChange", "SGDB: " & SGDB, True)
            TraceLog("TorneRoSupplyChange", "USER: " & sgdbUser, True)
            ' The password is masked while server and user are logged in full.
            TraceLog("TorneRoSupplyChange", "PSW: ********", True)
            TraceLog("TorneRoSupplyChange", "Gravar Logs: " & GravarTrace, True)
            TraceLog("TorneRoSupplyChange", "Configurações OK!", True)
            Return True
        Catch ex As Exception
            TraceLog("TorneRoSupplyChange", "Falha ao carregar configurações. " & ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the same settings from an XML file next to the executable instead of the registry. On
    ''' first run it writes a template whose SGDB is "init" and returns False, and it keeps
    ''' returning False until SGDB holds something other than "init".
    ''' </summary>
    Function LoadConfigOld() As Boolean
        TraceLog("TorneRoSupplyChange", "Carregando configurações...", True)
        Try
            'VERIFICA SE O ARQUIVO DE CONFIGURAÇÕES ESTÁ NO DIR , SENÃO ESTIVER CRIA UM MODELO VAZIO/INICIAL 
            If File.Exists(My.Application.Info.DirectoryPath & "\TorneRoSupplyChangeConfig.xml").Equals(False) = True Then
                'ESCREVE O XML 
                Dim xmlObj As New XmlTextWriter(My.Application.Info.DirectoryPath & "\TorneRoSupplyChangeConfig.xml", Nothing)
                xmlObj.WriteStartDocument()
                xmlObj.Formatting = Formatting.Indented
                xmlObj.WriteStartElement("CONFIG")
                xmlObj.WriteElementString("SGDB", "init")
                xmlObj.WriteElementString("USER", "sgdbUser")
                xmlObj.WriteElementString("PSW", "sgdbPsw")
                ' The Boolean is written as the text "False", which the TRACE read below converts
                ' back to a Boolean.
                xmlObj.WriteElementString("TRACE", False)
                xmlObj.WriteEndElement()
                xmlObj.Close()
                TraceLog("TorneRoSupplyChange", "Ajuste as configurações do serviço!", True)
                Return False
            Else
                Dim XMLDoc As New XmlDocument
                XMLDoc.Load(My.Application.Info.DirectoryPath & "\TorneRoSupplyChangeConfig.xml")


                'CARREGA AS CONFIGURAÇÕES PARA POSTERIOR ACESSO AO BANCO DE DADOS
                SGDB = XMLDoc.SelectSingleNode("CONFIG").SelectSingleNode("SGDB").InnerText

                If SGDB.Equals("init") Then
                    TraceLog("TorneRoSupplyChange", "Ajuste as configurações do serviço!", True)
                    Return False
                End If
                sgdbUser = XMLDoc.SelectSingleNode("CONFIG").SelectSingleNode("USER").InnerText
                sgdbSenha = XMLDoc.SelectSingleNode("CONFIG").SelectSingleNode("PSW").InnerText
                GravarTrace = XMLDoc.SelectSingleNode("CONFIG").SelectSingleNode("TRACE").InnerText
                TraceLog("TorneRoSupplyChange", "SGDB: " & SGDB, True)
                TraceLog("TorneRoSupplyChange", "USER: " & sgdbUser, True)
                TraceLog("TorneRoSupplyChange", "PSW: ********", True)
                TraceLog("TorneRoSupplyChange", "Gravar Logs: " & GravarTrace, True)
                TraceLog("TorneRoSupplyChange", "Configurações OK!", True)
                Return True
            End If
        Catch ex As Exception
            TraceLog("TorneRoSupplyChange", "Falha ao carregar configurações. " & ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills Bases from bases.txt, one database name per line, skipping blank lines. A missing file
    ''' is logged yet still returns True, so the pass runs with zero bases. A name listed twice is
    ''' processed twice, and the second round finds nothing because the first has already flagged
    ''' its rows.
    ''' </summary>
    Function LoadBases() As Boolean
        ' Clearing first means a line removed from the file is no longer processed on the next
        ' pass.
        Bases.Clear()
        Try
            'REMOVE POSSÍVEIS REGISTROS ANTIGOS DO ARRAY
            If File.Exists(My.Application.Info.DirectoryPath & "\bases.txt") = True Then 'VERIFICA SE O ARQUIVO DE CONFIGURAÇÕES ESTÁ NO DIR
                Dim Leitor As New StreamReader(My.Application.Info.DirectoryPath & "\bases.txt")
                Dim LINHA As String
                LINHA = Leitor.ReadLine
                While LINHA IsNot Nothing
                    If LINHA.Trim <> "" Then Bases.Add(LINHA.Trim.ToLower)
                    LINHA = Leitor.ReadLine
                End While
                Leitor.Close()
            Else
                TraceLog("TorneRoSupplyChange", "Arquivo com as bases de dados não existe.", True)
            End If
            Return True
        Catch ex As Exception
            TraceLog("TorneRoSupplyChange", "Falha ao executar o carregamento das bases. " & ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Does nothing when TraceWrite is False. Each ServiceName gets its own file under
    ''' Logs\TorneRoSupplyChange, so each base writes to a separate log, and any I/O error is
    ''' swallowed so logging never stops a pass.
    ''' </summary>
    Sub TraceLog(ByVal ServiceName As String, TraceInfo As String, TraceWrite As Boolean)
        ' The log name becomes the file name, so Rotina's "TorneRoSupplyChange" and
        ' "TorneRoSupplyChange_" plus the base name each get their own file.
        Dim Arquivo As String = ServiceName & ".txt"
        ' The timestamp includes milliseconds (fff), keeping entries from the same second in
        ' order.
        Dim info As String = Format(DateTime.Now, "yyyy-MM-dd HH:mm:ss:fff") & " - " & TraceInfo
        If TraceWrite.Equals(True) Then
            Try
                If Directory.Exists(My.Application.Info.DirectoryPath & "\Logs\TorneRoSupplyChange\").Equals(False) Then 'se o diretório não existir, tenta crirá-lo.   
                    Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\Logs\TorneRoSupplyChange\")
                End If
                If File.Exists(My.Application.Info.DirectoryPath & "\Logs\TorneRoSupplyChange\" & Arquivo).Equals(True) Then 'testa se o arquivo existe dentro do diretório,
                    Dim infoReader As System.IO.FileInfo
                    infoReader = New System.IO.FileInfo(My.Application.Info.DirectoryPath & "\Logs\TorneRoSupplyChange\" & Arquivo)
                    ' 20480000 bytes is 20000 KiB. The file is deleted outright, not rotated, so
                    ' all earlier entries are lost and the next steps recreate it empty.
                    If infoReader.Length > 20480000 Then 'se for maior que ~20 Mb apaga o arquivo, ele sera criado posteriormente
                        infoReader.Delete()
                    End If
                End If
                ' Makes sure the file exists before the append below, whether it was never created
                ' or was just deleted for size.
                If File.Exists(My.Application.Info.DirectoryPath & "\Logs\TorneRoSupplyChange\" & Arquivo).Equals(False) Then 'testa se o arquivo existe dentro do diretório, 
                    'se o arquivo não existir, tenta criá-lo.
                    Dim objWriter As New System.IO.StreamWriter(My.Application.Info.DirectoryPath & "\Logs\TorneRoSupplyChange\" & Arquivo)
                    objWriter.Close()
                End If
                If File.Exists(My.Application.Info.DirectoryPath & "\Logs\TorneRoSupplyChange\" & Arquivo) Then
                    ' True opens the file for appending, so each call adds exactly one line at the
                    ' end.
                    Dim objWriter As New System.IO.StreamWriter(My.Application.Info.DirectoryPath & "\Logs\TorneRoSupplyChange\" & Arquivo, True)
                    objWriter.WriteLine(info)
                    objWriter.Close()
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' One polling pass. For each base the order is: open the base, fetch changes, build mails,
    ''' close; open enviar_email, insert mails, close; reopen the base and flag every fetched row.
    ''' Because flagging comes last, an exception anywhere earlier leaves the rows unflagged and
    ''' they are fetched and queued again on the next pass while still inside the seven-day window.
    ''' </summary>
    Sub Rotina()
        ' Without this a tick during a long pass would start a second Rotina on another thread,
        ' sharing CONN, CMD and the table fields.
        ClockSearch.Enabled = False 'PARA O CLOCK PARA EVITAR EXECUÇÕES DUPLICADAS
        'ROTINA ABAIXO
        If LoadConfig.Equals(False) = True Then
            ClockSearch.Enabled = True
            Exit Sub
        End If

        If LoadBases.Equals(False) = True Then
            ClockSearch.Enabled = True
            Exit Sub
        End If

        Try
            TraceLog("TorneRoSupplyChange", "Iniciando rotina buscando trocas...", True)
            TraceLog("TorneRoSupplyChange", "Total de bases: " & Bases.Count, True)
            ' Base comes out of the ArrayList as an Object and is concatenated straight into log
            ' file names and the connection string.
            For Each Base In Bases
                ' This inner Try makes a failing base get logged and skipped while the loop moves
                ' on to the next one.
                Try
                TraceLog("TorneRoSupplyChange", "=========================================================================", True)
                TraceLog("TorneRoSupplyChange", "Processando " & Base, True)

                ' A fresh table per base with five string columns; the insert loop reads these
                ' same column names back.
                Emails = New DataTable
                Emails.Clear()
                Coluna = New DataColumn
                Coluna.DataType = Type.GetType("System.String")
                Coluna.ColumnName = "NOME"
                Emails.Columns.Add(Coluna)
                Coluna = New DataColumn
                Coluna.DataType = Type.GetType("System.String")
                Coluna.ColumnName = "EMAIL"
                Emails.Columns.Add(Coluna)
                Coluna = New DataColumn
                Coluna.DataType = Type.GetType("System.String")
                Coluna.ColumnName = "ASSUNTO"
                Emails.Columns.Add(Coluna)
                Coluna = New DataColumn
                Coluna.DataType = Type.GetType("System.String")
                Coluna.ColumnName = "CORPO"
                Emails.Columns.Add(Coluna)
                Coluna = New DataColumn
                Coluna.DataType = Type.GetType("System.String")
                Coluna.ColumnName = "REMETENTE"
                Emails.Columns.Add(Coluna)


                TraceLog("TorneRoSupplyChange_" & Base, "Abrindo conexão com banco...", GravarTrace)
                ' The server and user are lowercased but the password is passed exactly as stored,
                ' and the base name becomes the database.
                CONN.ConnectionString = "server=" & SGDB.ToLower & ";uid=" & sgdbUser.ToLower & ";pwd=" & sgdbSenha & ";database=" & Base
                CONN.Open()
                TraceLog("TorneRoSupplyChange_" & Base, "Conexão OK", GravarTrace)

                ' Fetches changes newer than the cutoff whose alerta_mail is still null, limited
                ' to clients with status 'a' and equipment that is active and under contract.
                ' IFNULL turns missing addresses into the placeholder 'no_mail' that the mail
                ' loops test for, and the patrimony into '-'.
                CMD = New MySqlCommand("
                            SELECT
	                            spl_change.id as ID,
                                spl_change.id_change as ID_TROCA,
	                            spl_change.date_change as DATA_TROCA,
	                            spl_view.spl_first_date as ENTRADA,
	                            spl_view.spl_level_in as CARGA_INICIAL,
	                            spl_view.spl_level as CARGA_FINAL,
	                            spl_view.spl_printed_pages as PRODUCAO,
	                            spl_view.spl_coverage as COBERTURA,
                                spl_view.spl_serial as CHIP,
	                            cliente.nome as CLIENTE,
                                cliente.razao_social as RAZAO_SOCIAL,
	                            equipamento.nome_equipamento as EQUIPAMENTO,
	                            equipamento.fabricante as FABRICANTE,
	                            equipamento.modelo as MODELO,
	                            equipamento.numero_serie as NUMERO_SERIE,
	                            IFNULL(equipamento.patrimonio,'-') as PATRIMONIO,
	                            item.cor as COR_MATERIAL,
	                            item.part_number as PN_MATERIAL,
	                            item.capacidade as CAPACIDADE_MATERIAL,
	                            tipo_material.tipo as TIPO_MATERIAL,
	                            config.troca_prematura as TROCA_ANTECIPADA,
	                            IFNULL(config.email_troca_normal,'no_mail') as MAIL_TROCA_NORMAL,
	                            IFNULL(config.email_troca_prematura,'no_mail') as MAIL_TROCA_PREMATURA,
	                            config.notificar_cliente as NOTIFICAR_CLIENTE,
	                            IFNULL(cliente.email,'no_mail') as MAIL_CLIENTE,
	                            config.notificar_todas_trocas as NOTIFICAR_TUDO,
	                            config.assunto_troca_normal as ASSUNTO_NORMAL,
	                            config.assunto_troca_prematura as ASSUNTO_PREMATURA,
	                            config.corpo_troca_normal as CORPO_NORMAL,
	                            config.corpo_troca_prematura as CORPO_PREMATURA	
                            FROM
	                            spl_change,
	                            spl_view,
	                            cliente,
	                            equipamento,
	                            item,
	                            tipo_material,
	                            config
                            WHERE
	                            spl_change.date_change > @aPartirDe AND
	                            spl_change.alerta_mail is null AND
	                            spl_change.id_change = spl_view.id AND
	                            spl_view.id_cliente = cliente.id_cliente AND cliente.status = 'a' AND
	                            spl_view.id_equipamento = equipamento.id_equipamento AND equipamento.ativa = 'a' AND equipamento.contrato = 'a' AND
	                            spl_view.spl_id_item = item.id_item AND item.id_tipo_material = tipo_material.id_tipo_material
                ", CONN)
                ' The cutoff is seven days before now, sent as text: a pass at noon on a Thursday
                ' picks changes after noon of the previous Thursday. An unflagged change older
                ' than that is never picked up again.
                CMD.Parameters.AddWithValue("@aPartirDe", Format(DateAdd(DateInterval.Day, -7, DateTime.Now), "yyyy-MM-dd HH:mm:ss"))
                ' The reader is drained into a table and closed before the loop because MySQL
                ' allows one open reader per connection, and MarcarLido later runs UPDATEs on this
                ' same CONN.
                Resultado = ObterTabela(CMD.ExecuteReader)
                ' Logs the window and how many rows were fetched for this base.
                TraceLog("TorneRoSupplyChange_" & Base, "Registros de troca para o periodo entre " & Format(DateAdd(DateInterval.Day, -7, DateTime.Now), "yyyy-MM-dd HH:mm:ss") & " e " & Format(DateTime.Now, "yyyy-MM-dd HH:mm:ss") & ": " & Resultado.Rows.Count, GravarTrace)

                ' First loop, premature changes only. Each row can produce up to two messages: one
                ' to the configured staff address and one to the client.
                For Each troca In Resultado.Rows
                    ' A change counts as premature when the level left in the old supply is at or
                    ' above the configured threshold. With troca_prematura 20, a final level of 25
                    ' is premature and 10 is not. The notify-all test below is the exact complement, so a
                    ' row follows at most one branch.
                    If CInt(troca("CARGA_FINAL")) >= CInt(troca("TROCA_ANTECIPADA")) Then
                        ' The address must be neither the 'no_mail' placeholder nor blank after
                        ' trimming.
                        If troca("MAIL_TROCA_PREMATURA").ToString.Trim <> "no_mail" And troca("MAIL_TROCA_PREMATURA").ToString.Trim <> "" Then
                            'CONFIGURANDO O ASSUNTO
                            Dim SUBJECT_PREMATURE = troca("ASSUNTO_PREMATURA").ToString.Trim
                            ' A configured subject of "tornero" in any case, or a blank one,
                            ' selects the built-in subject.
                            If SUBJECT_PREMATURE.ToLower.Equals("tornero") Or SUBJECT_PREMATURE.Equals("") Then
                                ' The built-in subject names the client and its company name.
                                SUBJECT_PREMATURE = "Alerta de Troca Prematura | Cliente: " & troca("CLIENTE").ToString.Trim & " (" & troca("RAZAO_SOCIAL").ToString.Trim & ")"
                            End If
                            'CONFIGURANDO O CORPO
                            Dim BODY_PREMATURE = troca("CORPO_PREMATURA").ToString.Trim
                            If BODY_PREMATURE.Equals("") Or BODY_PREMATURE.ToLower.Equals("tornero") Then
                                BODY_PREMATURE = "Identificamos uma troca que consideramos como PREMATURA." & vbNewLine & "Abaixo segue detalhamento da mesma." & vbNewLine
                            End If
                            ' The detail block is appended to whichever body was chosen.
                            ' Convert.ToDateTime throws on a null date, which sends the whole base
                            ' to the catch below, so none of its mails are queued and none of its
                            ' rows are flagged on that pass.
                            BODY_PREMATURE = BODY_PREMATURE & vbNewLine &
                                "Cliente: " & troca("CLIENTE") & " (" & troca("RAZAO_SOCIAL").ToString.Trim & ")" & vbNewLine &
                                "Equipamento: " & troca("EQUIPAMENTO") & " (Modelo: " & troca("MODELO") & " Serial: " & troca("NUMERO_SERIE") & " Patrimonio: " & troca("PATRIMONIO") & ")" & vbNewLine &
                                "Tipo: " & troca("TIPO_MATERIAL") & vbNewLine &
                                "Part Number: " & troca("PN_MATERIAL") & vbNewLine &
                                "Cor: " & troca("COR_MATERIAL") & vbNewLine &
                                "Capacidade: " & troca("CAPACIDADE_MATERIAL") & vbNewLine &
                                "Data Entrada: " & Format(Convert.ToDateTime(troca("ENTRADA")), "yyyy-MM-dd HH:mm:ss") & vbNewLine &
                                "Carga Inicial: " & troca("CARGA_INICIAL") & "%" & vbNewLine &
                                "Data Troca: " & Format(Convert.ToDateTime(troca("DATA_TROCA")), "yyyy-MM-dd HH:mm:ss") & vbNewLine &
                                "Carga Final: " & troca("CARGA_FINAL") & "%" & vbNewLine &
                                "Pags. Impressas: " & troca("PRODUCAO") & vbNewLine &
                                "Cobertura: " & troca("COBERTURA") & "%" & vbNewLine &
                                "Serial Chip: " & troca("CHIP")

                            ' Registro is a shared field overwritten for every message; the sender
                            ' name and address are the same fixed values for every message built
                            ' here.
                            Registro = Emails.NewRow
                            Registro("NOME") = "DOC|MPS"
                            Registro("EMAIL") = troca("MAIL_TROCA_PREMATURA")
                            Registro("ASSUNTO") = SUBJECT_PREMATURE
                            Registro("CORPO") = BODY_PREMATURE
                            Registro("REMETENTE") = "doc360@albebex.com.br"
                            Emails.Rows.Add(Registro)

                        End If

                        ' The client copy is sent only when the flag holds exactly "sim"; its
                        ' subject names the equipment and its body leaves out the client line.
                        If troca("NOTIFICAR_CLIENTE").Equals("sim") Then
                            If troca("MAIL_CLIENTE") <> "no_mail" And troca("MAIL_CLIENTE").ToString.Trim <> "" Then

                                'CONFIGURANDO O ASSUNTO
                                Dim SUBJECT_PREMATURE = troca("ASSUNTO_PREMATURA").ToString.Trim
                                If SUBJECT_PREMATURE.ToLower.Equals("tornero") Or SUBJECT_PREMATURE.Equals("") Then
                                    SUBJECT_PREMATURE = "Alerta de Troca Prematura | EQUIPAMENTO: " & troca("EQUIPAMENTO") & " (Modelo: " & troca("MODELO") & " Serial: " & troca("NUMERO_SERIE")
                                End If

                                'CONFIGURANDO O CORPO
                                Dim BODY_PREMATURE = troca("CORPO_PREMATURA").ToString.Trim
                                ' Same fallback rule as the staff mail: blank or "tornero" selects
                                ' the built-in text, and the details are always appended after it.
                                If BODY_PREMATURE.Equals("") Or BODY_PREMATURE.ToLower.Equals("tornero") Then
                                    BODY_PREMATURE = "Identificamos uma troca que consideramos como PREMATURA." & vbNewLine & "Abaixo segue detalhamento da mesma." & vbNewLine
                                End If
                                BODY_PREMATURE = BODY_PREMATURE & vbNewLine &
                                    "Equipamento: " & troca("EQUIPAMENTO") & " (Modelo: " & troca("MODELO") & " Serial: " & troca("NUMERO_SERIE") & " Patrimonio: " & troca("PATRIMONIO") & ")" & vbNewLine &
                                    "Tipo: " & troca("TIPO_MATERIAL") & vbNewLine &
                                    "Part Number: " & troca("PN_MATERIAL") & vbNewLine &
                                    "Cor: " & troca("COR_MATERIAL") & vbNewLine &
                                    "Capacidade: " & troca("CAPACIDADE_MATERIAL") & vbNewLine &
                                    "Data Entrada: " & Format(Convert.ToDateTime(troca("ENTRADA")), "yyyy-MM-dd HH:mm:ss") & vbNewLine &
                                    "Carga Inicial: " & troca("CARGA_INICIAL") & "%" & vbNewLine &
                                    "Data Troca: " & Format(Convert.ToDateTime(troca("DATA_TROCA")), "yyyy-MM-dd HH:mm:ss") & vbNewLine &
                                    "Carga Final: " & troca("CARGA_FINAL") & "%" & vbNewLine &
                                    "Pags. Impressas: " & troca("PRODUCAO") & vbNewLine &
                                    "Cobertura: " & troca("COBERTURA") & "%" & vbNewLine &
                                    "Serial Chip: " & troca("CHIP")

                                ' Same row layout as the staff message, addressed to the client's
                                ' own e-mail.
                                Registro = Emails.NewRow
                                Registro("NOME") = "DOC|MPS"
                                Registro("EMAIL") = troca("MAIL_CLIENTE")
                                Registro("ASSUNTO") = SUBJECT_PREMATURE
                                Registro("CORPO") = BODY_PREMATURE
                                Registro("REMETENTE") = "doc360@albebex.com.br"
                                Emails.Rows.Add(Registro)


                            End If
                        End If

                    End If

                Next

                'ROTINA NOTIFICAR TODAS
                For Each troca In Resultado.Rows


                    ' Second loop, normal changes, and only when notify-all is "sim". With
                    ' threshold 20, a final level of 10 and notify-all "sim" yields a normal
                    ' alert, while the same change with notify-all "nao" yields nothing.
                    If CInt(troca("CARGA_FINAL")) < CInt(troca("TROCA_ANTECIPADA")) And troca("NOTIFICAR_TUDO").Equals("sim") Then

                        ' The staff copy uses the normal-change address, with the same placeholder
                        ' and blank checks as the premature branch.
                        If troca("MAIL_TROCA_NORMAL").ToString.Trim <> "no_mail" And troca("MAIL_TROCA_NORMAL").ToString.Trim <> "" Then
                            'CONFIGURANDO O ASSUNTO
                            Dim SUBJECT_NORMAL = troca("ASSUNTO_NORMAL").ToString.Trim
                            If SUBJECT_NORMAL.ToLower.Equals("tornero") Or SUBJECT_NORMAL.Equals("") Then
                                SUBJECT_NORMAL = "Alerta de Troca | Cliente: " & troca("CLIENTE").ToString.Trim & " (" & troca("RAZAO_SOCIAL").ToString.Trim & ")"
                            End If
                            'CONFIGURANDO O CORPO
                            Dim BODY_NORMAL = troca("CORPO_NORMAL").ToString.Trim
                            If BODY_NORMAL.Equals("") Or BODY_NORMAL.ToLower.Equals("tornero") Then
                                BODY_NORMAL = "Identificamos uma troca de material." & vbNewLine & "Abaixo segue detalhamento da mesma." & vbNewLine
                            End If
                            BODY_NORMAL = BODY_NORMAL & vbNewLine &
                                "Cliente: " & troca("CLIENTE") & " (" & troca("RAZAO_SOCIAL").ToString.Trim & ")" & vbNewLine &
                                "Equipamento: " & troca("EQUIPAMENTO") & " (Modelo: " & troca("MODELO") & " Serial: " & troca("NUMERO_SERIE") & " Patrimonio: " & troca("PATRIMONIO") & ")" & vbNewLine &
                                "Tipo: " & troca("TIPO_MATERIAL") & vbNewLine &
                                "Part Number: " & troca("PN_MATERIAL") & vbNewLine &
                                "Cor: " & troca("COR_MATERIAL") & vbNewLine &
                                "Capacidade: " & troca("CAPACIDADE_MATERIAL") & vbNewLine &
                                "Data Entrada: " & Format(Convert.ToDateTime(troca("ENTRADA")), "yyyy-MM-dd HH:mm:ss") & vbNewLine &
                                "Carga Inicial: " & troca("CARGA_INICIAL") & "%" & vbNewLine &
                                "Data Troca: " & Format(Convert.ToDateTime(troca("DATA_TROCA")), "yyyy-MM-dd HH:mm:ss") & vbNewLine &
                                "Carga Final: " & troca("CARGA_FINAL") & "%" & vbNewLine &
                                "Pags. Impressas: " & troca("PRODUCAO") & vbNewLine &
                                "Cobertura: " & troca("COBERTURA") & "%" & vbNewLine &
                                "Serial Chip: " & troca("CHIP")


                            Registro = Emails.NewRow
                            Registro("NOME") = "DOC|MPS"
                            Registro("EMAIL") = troca("MAIL_TROCA_NORMAL")
                            Registro("ASSUNTO") = SUBJECT_NORMAL
                            Registro("CORPO") = BODY_NORMAL
                            Registro("REMETENTE") = "doc360@albebex.com.br"
                            Emails.Rows.Add(Registro)

                        End If

                        ' Nested inside the notify-all test, so a client receives a normal-change
                        ' mail only when both notify-all and notify-client are "sim".
                        If troca("NOTIFICAR_CLIENTE").Equals("sim") Then
                            If troca("MAIL_CLIENTE") <> "no_mail" And troca("MAIL_CLIENTE").ToString.Trim <> "" Then
                                'CONFIGURANDO O ASSUNTO
                                Dim SUBJECT_NORMAL = troca("ASSUNTO_NORMAL").ToString.Trim
                                ' Same fallback as the other subjects: "tornero" in any case, or a
                                ' blank value, selects the built-in subject that names the
                                ' equipment.
                                If SUBJECT_NORMAL.ToLower.Equals("tornero") Or SUBJECT_NORMAL.Equals("") Then
                                    SUBJECT_NORMAL = "Alerta de Troca | EQUIPAMENTO: " & troca("EQUIPAMENTO") & " (Modelo: " & troca("MODELO") & " Serial: " & troca("NUMERO_SERIE")
                                End If
                                'CONFIGURANDO O CORPO
                                Dim BODY_NORMAL = troca("CORPO_NORMAL").ToString.Trim
                                If BODY_NORMAL.Equals("") Or BODY_NORMAL.ToLower.Equals("tornero") Then
                                    BODY_NORMAL = "Identificamos uma troca de material." & vbNewLine & "Abaixo segue detalhamento da mesma." & vbNewLine
                                End If
                                BODY_NORMAL = BODY_NORMAL & vbNewLine &
                                    "Equipamento: " & troca("EQUIPAMENTO") & " (Modelo: " & troca("MODELO") & " Serial: " & troca("NUMERO_SERIE") & " Patrimonio: " & troca("PATRIMONIO") & ")" & vbNewLine &
                                    "Tipo: " & troca("TIPO_MATERIAL") & vbNewLine &
                                    "Part Number: " & troca("PN_MATERIAL") & vbNewLine &
                                    "Cor: " & troca("COR_MATERIAL") & vbNewLine &
                                    "Capacidade: " & troca("CAPACIDADE_MATERIAL") & vbNewLine &
                                    "Data Entrada: " & Format(Convert.ToDateTime(troca("ENTRADA")), "yyyy-MM-dd HH:mm:ss") & vbNewLine &
                                    "Carga Inicial: " & troca("CARGA_INICIAL") & "%" & vbNewLine &
                                    "Data Troca: " & Format(Convert.ToDateTime(troca("DATA_TROCA")), "yyyy-MM-dd HH:mm:ss") & vbNewLine &
                                    "Carga Final: " & troca("CARGA_FINAL") & "%" & vbNewLine &
                                    "Pags. Impressas: " & troca("PRODUCAO") & vbNewLine &
                                    "Cobertura: " & troca("COBERTURA") & "%" & vbNewLine &
                                    "Serial Chip: " & troca("CHIP")


                                ' Same row layout as the other messages, addressed to the client's
                                ' e-mail.
                                Registro = Emails.NewRow
                                Registro("NOME") = "DOC|MPS"
                                Registro("EMAIL") = troca("MAIL_CLIENTE")
                                Registro("ASSUNTO") = SUBJECT_NORMAL
                                Registro("CORPO") = BODY_NORMAL
                                Registro("REMETENTE") = "doc360@albebex.com.br"
                                Emails.Rows.Add(Registro)

                            End If
                        End If

                    End If

                Next
                ' The base connection is closed here so its ConnectionString can be changed to the
                ' mail database.
                TraceLog("TorneRoSupplyChange_" & Base, "Finalizando conexão com base MPS.", GravarTrace)
                'FECHAR CONEXÃO
                If CONN.State.Equals(ConnectionState.Open) Then
                    CONN.Close()
                    TraceLog("TorneRoSupplyChange_" & Base, "Conexão finalizada!", GravarTrace)
                End If

                '################################################ INJETANDO EMAILS NO BD DE ENVIOS ##################################################################

                TraceLog("TorneRoSupplyChange_" & Base, "Abrindo conexão com o banco de envio de mail...", GravarTrace)
                ' Queued mails go to the enviar_email database on the same server with the same
                ' credentials. The connection must have been closed above first.
                CONN.ConnectionString = "server=" & SGDB.ToLower & ";uid=" & sgdbUser.ToLower & ";pwd=" & sgdbSenha & ";database=enviar_email"
                CONN.Open()
                TraceLog("TorneRoSupplyChange_" & Base, "Conexão OK!", GravarTrace)

                TraceLog("TorneRoSupplyChange_" & Base, "Iniciando inserção dos emails..", GravarTrace)
                ' Counts successful inserts. It is logged before each insert, so three successful
                ' rows log 0, 1 and 2 of 3.
                Dim cont As Integer = 0
                For Each envio In Emails.Rows
                    TraceLog("TorneRoSupplyChange_" & Base, "Inserindo " & cont & " de " & Emails.Rows.Count, GravarTrace)
                    Try
                        ' A new parameterized command for each row; data_envio receives only
                        ' today's date, without the time.
                        CMD = New MySqlCommand("INSERT INTO contato (nome, email, assunto, texto, data_envio, remetente) VALUES (@nome, @email, @assunto, @texto, @data_envio, @remetente)", CONN)
                        CMD.Parameters.AddWithValue("@nome", envio("NOME"))
                        CMD.Parameters.AddWithValue("@email", envio("EMAIL"))
                        CMD.Parameters.AddWithValue("@assunto", envio("ASSUNTO"))
                        CMD.Parameters.AddWithValue("@texto", envio("CORPO"))
                        CMD.Parameters.AddWithValue("@data_envio", Format(Date.Now, "yyyy-MM-dd"))
                        CMD.Parameters.AddWithValue("@remetente", envio("REMETENTE"))
                        CMD.ExecuteNonQuery()
                        cont = cont + 1
                    Catch ex As Exception
                        TraceLog("TorneRoSupplyChange_" & Base, "Erro ao inserir registro na tabela de email. " & ex.Message, GravarTrace)
                    End Try
                Next

                TraceLog("TorneRoSupplyChange_" & Base, "Finalizando conexão com base email.", GravarTrace)
                'FECHAR CONEXÃO
                If CONN.State.Equals(ConnectionState.Open) Then
                    CONN.Close()
                    TraceLog("TorneRoSupplyChange_" & Base, "Conexão finalizada!", GravarTrace)
                End If

                ' Every fetched row is marked, premature or not, only after the base's mails were
                ' queued, with CONN back on the fleet base. Once alerta_mail is set, the WHERE
                ' clause excludes the row from later passes.
                CONN.ConnectionString = "server=" & SGDB.ToLower & ";uid=" & sgdbUser.ToLower & ";pwd=" & sgdbSenha & ";database=" & Base
                ' Reopens the base named in this iteration, which MarcarLido needs since it issues
                ' its UPDATE on CONN.
                CONN.Open()
                For Each troca In Resultado.Rows
                    ' MarcarLido's result is not checked. A row whose update fails stays
                    ' unflagged, so it is fetched and its mails are queued again on the next pass
                    ' while it remains inside the seven-day window.
                    MarcarLido(troca("ID"), Base)
                Next
                If CONN.State.Equals(ConnectionState.Open) Then
                    CONN.Close()
                End If

                Catch ex As Exception
                    TraceLog("TorneRoSupplyChange", "Falha ao processar " & Base & ". " & ex.Message, True)
                    ' Closing here lets the next base assign its ConnectionString even when this
                    ' one failed midway.
                    If CONN.State.Equals(ConnectionState.Open) Then
                        CONN.Close()
                    End If
                End Try
            Next
            TraceLog("TorneRoSupplyChange", "=========================================================================", True)
            TraceLog("TorneRoSupplyChange", "Rotina finalizada!", True)
        Catch ex As Exception
            ' A failing base is logged inside the loop and the remaining bases still run, so
            ' only an exception outside a base's processing ends the pass here.
            TraceLog("TorneRoSupplyChange", "Falha ao executar rotina. " & ex.Message, True)
        End Try

        ' Closes CONN if an exception outside the per-base handling left it open, so the next pass
        ' can repoint it.
        TraceLog("TorneRoSupplyChange", "Validando CONN status...", True)
        If CONN.State.Equals(ConnectionState.Open) = True Then
            CONN.Close()
        End If

        TraceLog("TorneRoSupplyChange", "Reativando clock", True)
        ' Re-enabling restarts the 5-second countdown for the next pass.
        ClockSearch.Enabled = True
        TraceLog("TorneRoSupplyChange", "Fim.", True)
        'FIM DA ROTINA
    End Sub

    ''' <summary>
    ''' Copies a reader into a DataTable. Columns are built from the schema table by name, taking
    ''' its unique, null and read-only flags, and a name already present is not added again. No
    ''' DataType is set, so every column keeps DataColumn's default String type and values are
    ''' stored as text; Rotina therefore converts levels with CInt and dates with
    ''' Convert.ToDateTime. Values are copied by column position.
    ''' </summary>
    Public Function ObterTabela(ByVal dReader As MySqlDataReader) As DataTable

        'Cria a tabela de retorno.
        Dim Tabela As DataTable = dReader.GetSchemaTable
        Dim tabelaRetorno As New DataTable()
        For Each sRow As DataRow In Tabela.Rows
            If ((tabelaRetorno.Columns.Contains(CStr(sRow("ColumnName")))) = False) Then
                Dim column As DataColumn = New DataColumn()
                column.ColumnName = sRow("ColumnName").ToString()
                column.Unique = Convert.ToBoolean(sRow("IsUnique"))
                column.AllowDBNull = Convert.ToBoolean(sRow("AllowDbNull"))
                column.ReadOnly = Convert.ToBoolean(sRow("IsReadOnly"))
                tabelaRetorno.Columns.Add(column)
            End If
        Next
        'Lê cada linha do DataReader e gera uma DataRow.
        Do While dReader.Read
            Dim linhaNova As DataRow = tabelaRetorno.NewRow
            For i As Integer = 0 To tabelaRetorno.Columns.Count - 1
                ' GetValue yields DBNull for a null field, and storing it succeeds only where the
                ' schema marked the column as nullable.
                linhaNova(i) = dReader.GetValue(i)
            Next
            tabelaRetorno.Rows.Add(linhaNova)
        Loop
        'Fecha o DataReader e retorna o DataTable.
        dReader.Close()
        Return tabelaRetorno
    End Function

    ''' <summary>
    ''' Sets alerta_mail to 's' for a single spl_change id on CONN, which the caller must already
    ''' have opened on the right base; db is used only to pick the log file. Errors are logged, and
    ''' only to the detail log when GravarTrace is on, and reported by returning False.
    ''' </summary>
    Function MarcarLido(ByVal idChange As Integer, db As String) As Boolean
        Try
            TraceLog("TorneRoSupplyChange_" & db, "Marcando como lido...", GravarTrace)
            ' Once alerta_mail is no longer null, the fetch query's WHERE clause leaves this
            ' change out of every later pass.
            CMD = New MySqlCommand("UPDATE spl_change SET alerta_mail='s' where id = @idChange", CONN)
            CMD.Parameters.AddWithValue("@idChange", idChange)
            CMD.ExecuteNonQuery()
            TraceLog("TorneRoSupplyChange_" & db, "Sucesso!", GravarTrace)
            Return True
        Catch ex As Exception
            TraceLog("TorneRoSupplyChange_" & db, "Falha ao atualizar idChange: " & idChange & " (Function MarcarLido). " & ex.Message, GravarTrace)
            Return False
        End Try
    End Function


End Class
