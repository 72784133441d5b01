' Windows service that, on a timer, finds every database on the configured MySQL server and lists
' equipment whose last reading is exactly a configured number of days old. It writes each list to
' a CSV under a per-database folder and queues an e-mail row that points at it. Rotina drives each
' cycle: it reloads settings from the registry, refills BasesMps, then calls BuscaDispositivos for
' each database unless a marker file named after the previous day already exists there.
' BuscaDispositivos runs two threshold queries over the shared CONN and converts each reader with
' ObterTabela, while SetMail inserts the mail through its own CONNmail and then writes that
' marker. KeyDay, the server settings and CONN are fields shared by all these methods, so
' CarregaConfiguracoes must run before any connection is opened.
#Region "REFERENCIAS"

Imports System.ServiceProcess
Imports System.Threading
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.IO
#End Region

Public Class BrabeNia

#Region " CONEXÃO COM O BANCO "

    ''' <summary>
    ''' CONN is a single connection reused for the server-wide listing and then for each database in
    ''' turn, each time by rewriting its ConnectionString.
    ''' </summary>
    Private DR As MySqlDataReader
    Private CMD As MySqlCommand
    Private CONN As New MySqlConnection

    ''' <summary>
    ''' Kept apart from CONN so SetMail can open the mail database while CONN is still open on the
    ''' monitored database, which BuscaDispositivos reuses for its second query.
    ''' </summary>
    Private DRmail As MySqlDataReader
    Private CMDmail As MySqlCommand
    Private CONNmail As New MySqlConnection

    Private Trace As New Debug
    ''' <summary>
    ''' Read from the registry each cycle and passed as the log flag for the detailed
    ''' database-listing messages, while most other messages pass True.
    ''' </summary>
    Private TraceWrite As Boolean
    Private Servidor As String = String.Empty
    Private Porta As Integer = 3306
    Private Usuario As String = String.Empty
    Private Senha As String = String.Empty

    ''' <summary>
    ''' Root folder for output; CSVs and the daily marker files go under
    ''' root\AlertaEquipamento\database name.
    ''' </summary>
    Private ReportToSendFolder As String = String.Empty
    ''' <summary>
    ''' One timer drives all work: the first tick comes 5 s after start, then every 10 minutes
    ''' counted from the end of each cycle, because Rotina disables it while running.
    ''' </summary>
    Private Ciclo As New System.Timers.Timer

    'controle
    Private KeyDay As String
    ''' <summary>
    ''' Names of every database returned by SHOW DATABASES, cleared and refilled by BuscarBancosMps
    ''' each cycle; no filter is applied, so system schemas are included too.
    ''' </summary>
    Private BasesMps As New ArrayList

#End Region

#Region " INICIALIZAÇÃO DO SERVIÇO "

    ''' <summary>
    ''' Only arms the timer; configuration and database access wait for the first Rotina tick, so
    ''' the service start returns without touching MySQL.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        'inicia o serviço
        Trace.TraceLog("BrabeNia", "Iniciando serviço...", True)
        'agenda o ciclo
        Ciclo.Interval = 5000
        ' Elapsed is raised on a thread-pool thread, so Rotina runs off the service control
        ' thread.
        AddHandler Ciclo.Elapsed, AddressOf Rotina
        Ciclo.Enabled = True
        'serviço iniciado
        Trace.TraceLog("BrabeNia", "Serviço iniciado!", True)
    End Sub

    Protected Overrides Sub OnStop()
        'encerra o serviço
        Trace.TraceLog("BrabeNia", "Finalizando serviço...", True)
        'para o cliclo
        Ciclo.Stop()
        ' Stop ends further ticks; a cycle already inside Rotina is not interrupted by this.
        Ciclo.Dispose()
        'serviço finalizado
        Trace.TraceLog("BrabeNia", "Serviço finalizado!", True)
    End Sub

    ''' <summary>
    ''' Reloads every setting from the registry on each cycle, so edits take effect within one cycle
    ''' without restarting the service; missing values fall back to the defaults given, e.g. port
    ''' 3306 and debug off. Returns False only when reading or converting a value throws, which
    ''' makes Rotina skip the whole cycle.
    ''' </summary>
    Function CarregaConfiguracoes() As Boolean
        Try
            'carrega as configurações
            Trace.TraceLog("BrabeNia_" & KeyDay, "Carregando configurações...", True)
            Servidor = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "DatabaseServer", String.Empty)
            ' GetValue returns Object and the assignment converts it implicitly, so a non-numeric
            ' port (or a non-Boolean debug flag below) throws here and lands in the Catch.
            Porta = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "DatabasePort", 3306)
            Usuario = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "DatabaseUser", String.Empty)
            Senha = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "DatabasePass", String.Empty)
            TraceWrite = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "BrabeNiaDebug", False)
            ReportToSendFolder = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "TorneRoServiceRoot", "")
            'gera log
            Trace.TraceLog("BrabeNia_" & KeyDay, "SERVIDOR: " & Servidor, True)
            Trace.TraceLog("BrabeNia_" & KeyDay, "PORTA: " & Porta, True)
            Trace.TraceLog("BrabeNia_" & KeyDay, "USER: " & Usuario, True)
            ' The password is never written to the log, only a fixed mask.
            Trace.TraceLog("BrabeNia_" & KeyDay, "SENHA: ********", True)
            Trace.TraceLog("BrabeNia_" & KeyDay, "TRACEWRITE: " & TraceWrite, True)
            Trace.TraceLog("BrabeNia_" & KeyDay, "REPORTROOT: " & ReportToSendFolder, True)
            'ok
            Return True
        Catch ex As Exception
            'erro
            Trace.TraceLog("BrabeNia_" & KeyDay, "Falha ao carregar configurações. " & ex.Message, True)
            Return False
        End Try
    End Function

#End Region

#Region " CICLO DE EXECUÇÃO "

    ''' <summary>
    ''' Runs once per timer tick. KeyDay is yesterday's date as yyyy-MM-dd, so every cycle on a
    ''' given day reports on the day that just ended and uses the same KeyDay for its log name and
    ''' marker files; the marker check then skips databases already done. A failed settings load or
    ''' database listing ends the cycle early, but the timer is still rearmed at the end.
    ''' </summary>
    Sub Rotina()
        'desabilita o ciclo
        Ciclo.Enabled = False
        'seta chaves de controle
        KeyDay = Format(DateAdd(DateInterval.Day, -1, Date.Today), "yyyy-MM-dd")
        'ciclo principal
        Try
            'carrega configurações
            If CarregaConfiguracoes.Equals(False) Then Exit Try
            'busca por bases mps
            If BuscarBancosMps.Equals(False) Then Exit Try
            'busca por dispositivos sem leituras
            For Each MpsDb In BasesMps
                'separador
                Trace.TraceLog("BrabeNia_" & KeyDay, "==================", True)
                'log de troca de banco
                Trace.TraceLog("BrabeNia_" & KeyDay, "Processando banco " & MpsDb, True)
                'cria pasta de log
                If Directory.Exists(ReportToSendFolder & "\AlertaEquipamento\" & MpsDb).Equals(False) Then
                    'cria pasta
                    Directory.CreateDirectory(ReportToSendFolder & "\AlertaEquipamento\" & MpsDb)
                End If
                'verifica se ja executou no dia
                If File.Exists(ReportToSendFolder & "\AlertaEquipamento\" & MpsDb & "\" & KeyDay).Equals(False) Then
                    'busca por dispositivos sem dados
                    BuscaDispositivos(MpsDb, KeyDay)
                Else
                    'aviso
                    Trace.TraceLog("BrabeNia_" & KeyDay, "Banco já processado, só amanhã!", True)
                End If
            Next
            'separador
            Trace.TraceLog("BrabeNia_" & KeyDay, "==================", True)
        Catch ex As Exception
            ' An exception from folder creation or the marker check stops the loop for the
            ' remaining databases; they are tried again on the next cycle, since no marker exists
            ' for them.
            Trace.TraceLog("BrabeNia_" & KeyDay, "Falha ao executar rotina. " & ex.Message, True)
        End Try
        'faz nova chamada após 10 min
        Ciclo.Interval = 600000
        ' Interval is set before re-enabling, so after the first 5 s tick every later cycle starts
        ' 10 minutes after the previous one finished, whether it succeeded or not.
        Ciclo.Enabled = True
    End Sub

#End Region

#Region " BUSCA BANCOS MPS "

    ''' <summary>
    ''' Lists all databases visible to the configured user, with no database selected in the
    ''' connection string, and stores their names in BasesMps. On any failure it calls FechaConexao
    ''' and returns False, and the cycle is skipped; an empty result still returns True, leaving
    ''' nothing to process.
    ''' </summary>
    Function BuscarBancosMps() As Boolean
        'limpa lista de bancos
        BasesMps.Clear()
        'busca por todos os bancos de monitoramento
        Try
            'log
            Trace.TraceLog("BrabeNia_" & KeyDay, "Buscando por bases de dados no SGBD " & Servidor, TraceWrite)
            'faz a conexao para buscar por todos os bancos
            Trace.TraceLog("BrabeNia_" & KeyDay, "Abrindo conexão com " & Servidor, TraceWrite)
            ' Server and user are lower-cased; the password is passed as read.
            CONN.ConnectionString = "server=" & Servidor.ToLower & ";port=" & Porta & ";uid=" & Usuario.ToLower & ";pwd=" & Senha
            CONN.Open()
            Trace.TraceLog("BrabeNia_" & KeyDay, "Conexão aberta!", TraceWrite)
            CMD = New MySqlCommand("Show Databases", CONN)
            ' SHOW DATABASES returns a single column named Database, which is read by name below.
            DR = CMD.ExecuteReader
            'verifica o retorno
            Trace.TraceLog("BrabeNia_" & KeyDay, "Obtendo relação das bases:", TraceWrite)
            If DR.HasRows = True Then
                While DR.Read
                    BasesMps.Add(DR("Database").ToString)
                    'escreve log
                    Trace.TraceLog("BrabeNia_" & KeyDay, DR("Database").ToString, TraceWrite)
                End While
            End If
            'fecha reader
            DR.Close()
            'fecha conexao
            CONN.Close()
            Trace.TraceLog("BrabeNia_" & KeyDay, "Conexão encerrada!", TraceWrite)
            ' The reader is closed before the connection, leaving CONN closed for AbreConexao.
            Return True
        Catch ex As Exception
            'fecha conexao
            FechaConexao()
            'erro na operacao
            Trace.TraceLog("BrabeNia_" & KeyDay, "Falha ao carregar as bases de mps. " & ex.Message, True)
            Return False
        End Try
    End Function

#End Region

#Region " ROTINA DE CONEXÃO "

    ''' <summary>
    ''' Closes only CONN and only when it is open; CONNmail is handled inside SetMail. It logs
    ''' success even when nothing was open.
    ''' </summary>
    Sub FechaConexao()
        Try
            If CONN.State.Equals(ConnectionState.Open) Then
                CONN.Close()
            End If
            Trace.TraceLog("BrabeNia_" & KeyDay, "Conexão com o banco encerrada.", True)
        Catch erro As Exception
            Trace.TraceLog("BrabeNia_" & KeyDay, "Falha ao encerrar conexão com o banco. " & erro.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reuses the shared CONN with the database name appended to the connection string. The caller
    ''' must close CONN first, because ADO.NET rejects changing ConnectionString on an open
    ''' connection. On failure it logs, closes CONN if open and returns False, so the caller skips
    ''' that database.
    ''' </summary>
    Public Function AbreConexao(ByVal Banco As String) As Boolean
        'abre a conexao especifica de cada servidor mps
        Try
            'conecta ao servidor
            Trace.TraceLog("BrabeNia_" & KeyDay, "Abrindo conexão com o banco " & Banco, True)
            CONN.ConnectionString = "server=" & Servidor.ToLower & ";port=" & Porta & ";uid=" & Usuario.ToLower & ";pwd=" & Senha & ";database=" & Banco
            CONN.Open()
            'conexao realizada
            Trace.TraceLog("BrabeNia_" & KeyDay, "Conexão aberta!", True)
            Return True
        Catch ex As Exception
            FechaConexao()
            Trace.TraceLog("BrabeNia_" & KeyDay, "Falha ao abrir conexão com o banco " & Banco & ". " & ex.Message, True)
            Return False
        End Try
    End Function

#End Region

#Region " BUSCA DISPOSITIVOS SEM LEITURA "

    Sub BuscaDispositivos(ByVal db As String, ByVal dia As String)
        'busca por todos os dispositivos sem leitura no numero de dias configurado
        Try
            'checa conexao
            If CONN.State.Equals(ConnectionState.Open) Then CONN.Close()
            'conecta
            If AbreConexao(db).Equals(True) Then
                'busca por todos os dispositivos que estao no primeiro aviso
                Trace.TraceLog("BrabeNia_" & KeyDay, "Buscando por equipamentos que se enquadram no primeiro alerta...", True)
                'busca
                CMD = New MySqlCommand("SELECT 
	                                        cliente.nome as CLIENTE,
                                            IFNULL(site.nome_site,'-') as SITE,
                                            equipamento.fabricante as FABRICANTE,
                                            equipamento.modelo as MODELO,
                                            equipamento.numero_serie as SERIAL,
                                            equipamento.nome_equipamento as NOME_DISPOSITIVO,
                                            IFNULL(equipamento.patrimonio,'-') as PATRIMONIO,
                                            equipamento.endereco as ENDERECO,
                                            equipamento.atualizacao as LEITURA,
                                            TIMESTAMPDIFF(DAY,equipamento.atualizacao,CONCAT(@dia,' 23:59:59')) as DIAS_SEM_LEITURA,
                                            IFNULL(config.primeiro_aviso,0) as CONFIG,
                                            IFNULL(config.email_notificacao,'') as EMAIL
                                        FROM
	                                        equipamento
                                        JOIN
	                                        config
                                        LEFT JOIN
	                                        site
                                            ON equipamento.site_id_site=site.id_site
                                        LEFT JOIN
	                                        cliente
                                            ON equipamento.cliente_id_cliente=cliente.id_cliente
                                        WHERE
	                                        equipamento.ativa = 'a' AND 
                                            equipamento.contrato = 'a' AND 
                                            cliente.status = 'a' AND 
                                            IFNULL(config.primeiro_aviso,0) > 0 AND 
                                            IFNULL(config.primeiro_aviso,0) = TIMESTAMPDIFF(DAY,equipamento.atualizacao,CONCAT(@dia,' 23:59:59'))", CONN)
                ' config is joined with no ON clause, so each equipment row is paired with every
                ' config row. The cliente.status test in WHERE drops equipment with no client,
                ' despite the LEFT JOIN. A NULL atualizacao never matches, since TIMESTAMPDIFF
                ' then yields NULL, and a threshold of 0 or NULL disables the alert.
                CMD.Parameters.AddWithValue("@dia", dia)
                'processa
                Dim tbl As DataTable = ObterTabela(CMD.ExecuteReader)
                ' With zero rows, no file or mail is produced for this alert.
                Trace.TraceLog("BrabeNia_" & KeyDay, "Equipamentos encontrados no primeiro alerta: " & tbl.Rows.Count, True)
                If tbl.Rows.Count > 0 Then
                    'itera
                    Dim diasAviso As Integer = 0
                    Dim dest As String = ""
                    Dim assu As String = ""
                    'inicia arquivo
                    Dim _file As String = ReportToSendFolder & "\AlertaEquipamento\" & db & "\Equipamentos_Sem_Dados_Aviso_" & Format(Date.Now, "yyyyMMddHHmmss") & ".csv"
                    ' StreamWriter on a path creates or overwrites the file; the name carries the
                    ' time to the second.
                    Dim wstream As New StreamWriter(_file)
                    ' The ten header fields match the values written per row; each value has ';'
                    ' and ',' removed so it cannot add columns, and CONFIG and EMAIL are not
                    ' written.
                    wstream.WriteLine("CLIENTE;SITE;FABRICANTE;MODELO;SERIAL;NOME_DISPOSITIVO;PATRIMONIO;ENDERECO;LEITURA;DIAS_SEM_LEITURA")
                    'le os resultados
                    For Each row In tbl.Rows
                        'concatena as linhas de leitura
                        wstream.WriteLine( _
                         row("CLIENTE").ToString.Replace(";", "").Replace(",", "") & _
                         ";" & _
                         row("SITE").ToString.Replace(";", "").Replace(",", "") & _
                         ";" & _
                         row("FABRICANTE").ToString.Replace(";", "").Replace(",", "") & _
                         ";" & _
                         row("MODELO").ToString.Replace(";", "").Replace(",", "") & _
                         ";" & _
                         row("SERIAL").ToString.Replace(";", "").Replace(",", "") & _
                         ";" & _
                         row("NOME_DISPOSITIVO").ToString.Replace(";", "").Replace(",", "") & _
                         ";" & _
                         row("PATRIMONIO").ToString.Replace(";", "").Replace(",", "") & _
                         ";" & _
                         row("ENDERECO").ToString.Replace(";", "").Replace(",", "") & _
                         ";" & _
                         Format(CDate(row("LEITURA")), "yyyy-MM-dd HH:mm:ss") & _
                         ";" & _
                         row("DIAS_SEM_LEITURA").ToString.Replace(";", "").Replace(",", ""))
                        ' CONFIG and EMAIL come from config and are the same on every row when
                        ' config holds one row, so the last row's values serve as the threshold
                        ' and address for the whole file.
                        diasAviso = row("CONFIG")
                        dest = row("EMAIL")
                    Next
                    'finaliza arquivo
                    wstream.Close()
                    'prepara e-mail
                    assu = "DOC|MPS - ALERTA DE EQUIPAMENTOS SEM LEITURA [" & diasAviso & " DIA(S)]"
                    ' Without an address the CSV stays on disk, but nothing is queued and no
                    ' marker is written. The path queued as attachment has doubled backslashes
                    ' collapsed: a root of "D:\Rel\" gives "D:\Rel\\AlertaEquipamento\...", which
                    ' is stored as "D:\Rel\AlertaEquipamento\...". The leading "\\" of a network
                    ' share root is kept.
                    If dest <> "" Then
                        'envia e-mail
                        SetMail(dest, assu, _file.Substring(0, 1) & _file.Substring(1).Replace("\\", "\"), db)
                    Else
                        'sem email
                        Trace.TraceLog("BrabeNia_" & KeyDay, "Sem e-mail cadastrado!", True)
                    End If
                End If
                'aguarda
                System.Threading.Thread.Sleep(1500)
                'busca por todos os dispositivos que estao no segundo aviso
                Trace.TraceLog("BrabeNia_" & KeyDay, "Buscando por equipamentos que se enquadram no segundo alerta...", True)
                'busca
                CMD = New MySqlCommand("SELECT 
	                                        cliente.nome as CLIENTE,
                                            IFNULL(site.nome_site,'-') as SITE,
                                            equipamento.fabricante as FABRICANTE,
                                            equipamento.modelo as MODELO,
                                            equipamento.numero_serie as SERIAL,
                                            equipamento.nome_equipamento as NOME_DISPOSITIVO,
                                            IFNULL(equipamento.patrimonio,'-') as PATRIMONIO,
                                            equipamento.endereco as ENDERECO,
                                            equipamento.atualizacao as LEITURA,
                                            TIMESTAMPDIFF(DAY,equipamento.atualizacao,CONCAT(@dia,' 23:59:59')) as DIAS_SEM_LEITURA,
                                            IFNULL(config.segundo_aviso,0) as CONFIG,
                                            IFNULL(config.email_notificacao,'') as EMAIL
                                        FROM
	                                        equipamento
                                        JOIN
	                                        config
                                        LEFT JOIN
	                                        site
                                            ON equipamento.site_id_site=site.id_site
                                        LEFT JOIN
	                                        cliente
                                            ON equipamento.cliente_id_cliente=cliente.id_cliente
                                        WHERE
	                                        equipamento.ativa = 'a' AND 
                                            equipamento.contrato = 'a' AND 
                                            cliente.status = 'a' AND 
                                            IFNULL(config.segundo_aviso,0) > 0 AND 
                                            IFNULL(config.segundo_aviso,0) = TIMESTAMPDIFF(DAY,equipamento.atualizacao,CONCAT(@dia,' 23:59:59'))", CONN)
                ' The same query with segundo_aviso runs on CONN, which is still open, because
                ' ObterTabela closed the first reader.
                CMD.Parameters.AddWithValue("@dia", dia)
                'processa
                Dim tbl2 As DataTable = ObterTabela(CMD.ExecuteReader)
                Trace.TraceLog("BrabeNia_" & KeyDay, "Equipamentos encontrados no primeiro alerta: " & tbl2.Rows.Count, True)
                ' This second pass runs even when the first alert already queued a mail and wrote
                ' the day's marker; the marker only stops later cycles.
                If tbl2.Rows.Count > 0 Then
                    'itera
                    Dim diasAviso As Integer = 0
                    Dim dest As String = ""
                    Dim assu As String = ""
                    'inicia arquivo
                    Dim _file As String = ReportToSendFolder & "\AlertaEquipamento\" & db & "\Equipamentos_Sem_Dados_Aviso_" & Format(Date.Now, "yyyyMMddHHmmss") & ".csv"
                    ' The 1.5 s pause before this query makes this timestamped name differ from
                    ' the first alert's file, so that file is not overwritten.
                    Dim wstream As New StreamWriter(_file)
                    wstream.WriteLine("CLIENTE;SITE;FABRICANTE;MODELO;SERIAL;NOME_DISPOSITIVO;PATRIMONIO;ENDERECO;LEITURA;DIAS_SEM_LEITURA")
                    'le os resultados
                    For Each row In tbl2.Rows
                        'concatena as linhas de leitura
                        wstream.WriteLine( _
                         row("CLIENTE").ToString.Replace(";", "").Replace(",", "") & _
                         ";" & _
                         row("SITE").ToString.Replace(";", "").Replace(",", "") & _
                         ";" & _
                         row("FABRICANTE").ToString.Replace(";", "").Replace(",", "") & _
                         ";" & _
                         row("MODELO").ToString.Replace(";", "").Replace(",", "") & _
                         ";" & _
                         row("SERIAL").ToString.Replace(";", "").Replace(",", "") & _
                         ";" & _
                         row("NOME_DISPOSITIVO").ToString.Replace(";", "").Replace(",", "") & _
                         ";" & _
                         row("PATRIMONIO").ToString.Replace(";", "").Replace(",", "") & _
                         ";" & _
                         row("ENDERECO").ToString.Replace(";", "").Replace(",", "") & _
                         ";" & _
                         Format(CDate(row("LEITURA")), "yyyy-MM-dd HH:mm:ss") & _
                         ";" & _
                         row("DIAS_SEM_LEITURA").ToString.Replace(";", "").Replace(",", ""))
                        diasAviso = row("CONFIG")
                        dest = row("EMAIL")
                    Next
                    'finaliza arquivo
                    wstream.Close()
                    'prepara e-mail
                    assu = "DOC|MPS - ALERTA DE EQUIPAMENTOS SEM LEITURA [" & diasAviso & " DIA(S)]"
                    ' Both alerts use the same subject format, told apart only by the day count in
                    ' brackets, e.g. [3 DIA(S)] versus [7 DIA(S)].
                    If dest <> "" Then
                        'envia e-mail
                        SetMail(dest, assu, _file.Substring(0, 1) & _file.Substring(1).Replace("\\", "\"), db)
                    Else
                        'sem email
                        Trace.TraceLog("BrabeNia_" & KeyDay, "Sem e-mail cadastrado!", True)
                    End If
                End If
            End If
        Catch ex As Exception
            ' CONN is closed here only on failure; on success it stays open until the next
            ' BuscaDispositivos closes it before reopening.
            Trace.TraceLog("BrabeNia_" & KeyDay, "Falha na rotina que busca maquinas sem dados. " & ex.Message, True)
            FechaConexao()
        End Try
    End Sub

#End Region

#Region " CONVERTE DataReader para DataTable "

    ''' <summary>
    ''' Copies a reader into a DataTable: first the columns from the schema table, then every row.
    ''' It closes the reader at the end, because a MySQL connection allows only one open reader at a
    ''' time.
    ''' </summary>
    Public Function ObterTabela(ByVal reader As MySqlDataReader) As DataTable
        Dim dtSchema As DataTable = reader.GetSchemaTable
        Dim dt As New DataTable
        For Each row As DataRow In dtSchema.Rows
            ' A column name that is already present is skipped, keeping the first one.
            If Not dt.Columns.Contains(row.Item("ColumnName")) Then
                Dim col As New DataColumn
                col.ColumnName = row.Item("ColumnName").ToString
                ' The uniqueness, nullability and read-only flags are copied from the result's
                ' schema.
                col.Unique = Convert.ToBoolean(row.Item("IsUnique"))
                col.AllowDBNull = Convert.ToBoolean(row.Item("AllowDbNull"))
                col.ReadOnly = Convert.ToBoolean(row.Item("IsReadOnly"))
                dt.Columns.Add(col)
            End If
        Next
        While reader.Read
            Dim row As DataRow = dt.NewRow
            For i As Integer = 0 To dt.Columns.Count - 1
                ' Cells are filled by position, so the i-th table column takes the i-th reader
                ' field.
                row.Item(i) = reader.GetValue(i)
            Next
            dt.Rows.Add(row)
        End While
        ' Closing here lets BuscaDispositivos issue its next command on CONN.
        reader.Close()
        Return dt
    End Function

#End Region

#Region " GRAVA MAIL NO BANCO "

    ''' <summary>
    ''' Queues a mail by inserting a row into contato in the enviar_email database. The body is
    ''' fixed text, and the attachment is only the CSV path. After a successful insert it writes an
    ''' empty marker file named KeyDay in the database folder, which makes Rotina skip that database
    ''' for the rest of the day. A failed insert is logged and leaves no marker, so the database is
    ''' processed again, with new CSVs, on the next cycle.
    ''' </summary>
    Sub SetMail(ByVal Destinatario As String, _
                ByVal Assunto As String, _
                ByVal Anexo As String, ByVal Db As String)
        Try
            'checa conexao
            If CONNmail.State.Equals(ConnectionState.Open) Then CONNmail.Close()
            'conecta
            Trace.TraceLog("BrabeNia_" & KeyDay, "Abrindo conexão com o banco de e-mails...", True)
            ' Uses the same server credentials as CONN, but is fixed to the enviar_email database.
            CONNmail.ConnectionString = "server=" & Servidor.ToLower & ";port=" & Porta & ";uid=" & Usuario.ToLower & ";pwd=" & Senha & ";database=enviar_email"
            CONNmail.Open()
            'conexao realizada
            Trace.TraceLog("BrabeNia_" & KeyDay, "Conexão aberta!", True)
            'cria um registro na tabela de email para o agente de e-mails fazer o disparo
            CMDmail = New MySqlCommand("INSERT INTO contato (nome, email, assunto, texto, data_envio, remetente, anexo) VALUES (@nome, @email, @assunto, @texto, @data_envio, @remetente, @anexo)", CONNmail)
            CMDmail.Parameters.AddWithValue("@nome", "DOC|MPS")
            CMDmail.Parameters.AddWithValue("@email", Destinatario)
            CMDmail.Parameters.AddWithValue("@assunto", Assunto)
            CMDmail.Parameters.AddWithValue("@texto", "Alerta de equipamentos sem leituras. Detalhes em arquivo anexo.")
            ' data_envio is today's date in yyyy-MM-dd form, not KeyDay.
            CMDmail.Parameters.AddWithValue("@data_envio", Format(Date.Now, "yyyy-MM-dd"))
            CMDmail.Parameters.AddWithValue("@remetente", "alertas@mps.example")
            CMDmail.Parameters.AddWithValue("@anexo", Anexo)
            CMDmail.ExecuteNonQuery()
            'fecha a conexão
            CONNmail.Close()
            'cria o arquivo de controle
            Try
                ' Errors here are ignored. The mail is already queued, but without the marker the
                ' next cycle processes and queues this database again.
                Dim wstream As New StreamWriter(ReportToSendFolder & "\AlertaEquipamento\" & Db & "\" & KeyDay)
                wstream.WriteLine()
                wstream.Close()
            Catch ex As Exception
            End Try
        Catch ex As Exception
            ' If the insert fails, CONNmail may stay open; the next SetMail closes it before
            ' reconnecting.
            Trace.TraceLog("BrabeNia_" & KeyDay, "Falha ao setar email. " & ex.Message, True)
        End Try
    End Sub

#End Region

End Class
