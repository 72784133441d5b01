' Runs as a timed service that, once soon after start and then hourly, reads database settings
' from the registry, lists the databases on a MySQL server and, for each one that has the dash_bi
' and dash_bi_tmp tables, rebuilds per-equipment daily production totals for every day still
' pending in dashboard_update. Rotina drives each cycle: CarregaConfiguracoes, then
' BuscarBancosMps, then per database FechaConexao, AbreConexao and TemTabela, then DashBIcalc for
' each pending day, which marks the day done through SetDayProcessed. All methods share one
' connection, one command and one reader held in fields, so each step must finish with its reader
' closed before the next starts.
Imports MySql.Data.MySqlClient

Public Class TorneRoDashBI

    ''' <summary>
    ''' DR and CMD are replaced by each query method rather than created locally. A MySQL connection
    ''' allows only one open reader at a time, so every reader here is closed before the next
    ''' command runs on CONN.
    ''' </summary>
    Dim DR As MySqlDataReader
    Dim CMD As MySqlCommand
    ''' <summary>
    ''' This one connection is reused for the server-wide database listing and then for each
    ''' database in turn. Its ConnectionString is rewritten before every open, and that is only
    ''' allowed while the connection is closed.
    ''' </summary>
    Dim CONN As New MySqlConnection

    Dim Trace As New Debug

    ''' <summary>
    ''' Reloaded from the registry on each cycle. It is passed to the log calls for detailed
    ''' progress messages, while milestones and failures pass True.
    ''' </summary>
    Dim TraceWrite As Boolean

    Dim Servidor As String = String.Empty
    ''' <summary>
    ''' The default of 3306 only matters before the first configuration load; CarregaConfiguracoes
    ''' overwrites it.
    ''' </summary>
    Dim Porta As Integer = 3306
    Dim Usuario As String = String.Empty
    Dim Senha As String = String.Empty
    ''' <summary>
    ''' Drives the whole service. Rotina turns it off on entry and back on at the end, so a slow
    ''' cycle never overlaps the next tick.
    ''' </summary>
    Dim Ciclo As New Timers.Timer
    ''' <summary>
    ''' Holds the database names for the current cycle. BuscarBancosMps clears and refills it, and
    ''' Rotina walks it.
    ''' </summary>
    Dim BasesMps As New ArrayList

    ''' <summary>
    ''' Processo inicial do serviço
    ''' </summary>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Trace.TraceLog("TorneRoDash_BI", "Iniciando serviço...", True)
        ' A one-second first interval makes the first cycle start almost right after startup.
        ' Rotina then changes the interval to one hour for every later tick.
        Ciclo.Interval = 1000
        ' Rotina takes no parameters. Visual Basic relaxed delegate conversion still lets it
        ' handle Elapsed.
        AddHandler Ciclo.Elapsed, AddressOf Rotina
        Ciclo.Enabled = True
        Trace.TraceLog("TorneRoDash_BI", "Serviço iniciado!", True)
    End Sub

    ''' <summary>
    ''' Processos finais do serviço
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub OnStop()
        Trace.TraceLog("TorneRoDash_BI", "Finalizando serviço...", True)
        ' Disabling the timer first stops new ticks. A Rotina call already running is not
        ' interrupted by these lines.
        Ciclo.Enabled = False
        Ciclo.Dispose()
        Trace.TraceLog("TorneRoDash_BI", "Serviço finalizado!", True)
    End Sub

    ''' <summary>
    ''' Closes the DB connection
    ''' </summary>
    Sub FechaConexao()
        Try
            ' Close is attempted only on an open connection, so calling this on a connection that
            ' is closed or was never opened just writes the log line.
            If CONN.State.Equals(ConnectionState.Open) Then
                CONN.Close()
            End If
            Trace.TraceLog("TorneRoDash_BI", "Conexão com o banco encerrada.", True)
        Catch ex As Exception
            Trace.TraceLog("TorneRoDash_BI", "Falha ao encerrar conexão com o banco. " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Checks whether the currently opened database holds a table matching the given name. The name
    ''' is sent as a LIKE pattern, and the result is True when at least one table name matches.
    ''' </summary>
    Function TemTabela(ByVal Tabela As String) As Boolean
        Dim retorno As Boolean = False

        Try

            CMD = New MySqlCommand("show tables like @tabela", CONN)
            CMD.Parameters.AddWithValue("@tabela", Tabela)
            DR = CMD.ExecuteReader()
            ' HasRows is True when at least one table name matches the pattern.
            If DR.HasRows Then
                retorno = True
            Else
                Trace.TraceLog("TorneRoDash_BI", "Este base não possui a tabela " & Tabela, TraceWrite)
            End If
            DR.Close()
            Return retorno
        Catch ex As Exception
            Trace.TraceLog("TorneRoDash_BI", "Falha ao consultar existencia da tabela '" & Tabela & "'. " & ex.Message, True)
            ' Any failure gives False, including a query on a connection that AbreConexao could
            ' not open. Rotina then skips that database.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Points the shared connection at one database and opens it. It returns False and closes the
    ''' connection on failure.
    ''' </summary>
    Public Function AbreConexao(ByVal Banco As String) As Boolean

        Try
            Trace.TraceLog("TorneRoDash_BI", "", TraceWrite)
            Trace.TraceLog("TorneRoDash_BI", "Abrindo conexão com o banco " & Banco, TraceWrite)
            ' Server and user are lowercased; password and database name are used as given. For
            ' example, server DBHOST, user Admin and database x become
            ' "server=dbhost;port=3306;uid=admin;pwd=...;database=x".
            CONN.ConnectionString = "server=" & Servidor.ToLower() & ";port=" & Porta & ";uid=" & Usuario.ToLower() & ";pwd=" & Senha & ";database=" & Banco
            CONN.Open()
            Trace.TraceLog("TorneRoDash_BI", "Conexão aberta!", TraceWrite)
            Return True
        Catch ex As Exception
            ' This closes whatever state the failed open left before logging, so the next database
            ' starts from a closed connection.
            Call FechaConexao()
            Trace.TraceLog("TorneRoDash_BI", "Falha ao abrir conexão com o banco " & Banco & ". " & ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Carrega configurações para conexão com o banco de dados
    ''' </summary>
    ''' <returns></returns>
    Function CarregaConfiguracoes() As Boolean
        ' Reads connection settings and the detailed-trace flag on every cycle, so registry
        ' changes take effect on the next hourly run without a restart.
        Try
            Trace.TraceLog("TorneRoDash_BI", "Carregando configurações...", True)
            ' GetValue returns the given default when the value name is missing, but returns
            ' Nothing when the key itself is missing. The assignments to Integer and Boolean
            ' depend on implicit conversion, so a non-numeric value raises an error that the Catch
            ' turns into False.
            Servidor = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "DatabaseServer", String.Empty)
            Porta = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "DatabasePort", 3306)
            Usuario = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "DatabaseUser", String.Empty)
            Senha = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "DatabasePass", String.Empty)
            TraceWrite = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "TorneRoDashBI", False)
            Trace.TraceLog("TorneRoDash_BI", "SERVIDOR: " & Servidor, True)
            Trace.TraceLog("TorneRoDash_BI", "PORTA: " & Porta, True)
            Trace.TraceLog("TorneRoDash_BI", "USER: " & Usuario, True)
            ' Only a fixed mask is logged for the password; the real value is never written.
            Trace.TraceLog("TorneRoDash_BI", "SENHA: ********", True)
            Trace.TraceLog("TorneRoDash_BI", "TRACEWRITE: " & TraceWrite, True)
            Return True
        Catch ex As Exception
            Trace.TraceLog("TorneRoDash_BI", "Falha ao carregar configurações. " & ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Obtem o schema da tabela resultante da consulta
    ''' </summary>
    ''' <param name="reader"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ObterTabela(ByVal reader As MySqlDataReader) As DataTable
        ' Copies the reader's column layout into a new DataTable and then loads every row. The
        ' rows are held in memory, so the reader can be closed before anything else runs on the
        ' connection.
        Dim schemaTable As DataTable = reader.GetSchemaTable()
        Dim tabelaResultado As DataTable = New DataTable()

        For Each row As DataRow In schemaTable.Rows
            ' A column name already added is skipped, so a second column with the same name gets
            ' no DataColumn.
            If Not tabelaResultado.Columns.Contains(row("ColumnName")) Then
                Dim column As DataColumn = New DataColumn()
                column.ColumnName = row("ColumnName").ToString()
                ' Unique, AllowDBNull and ReadOnly are copied from the schema and enforced by the
                ' DataTable. A loaded row that breaks Unique or AllowDBNull throws on Rows.Add.
                column.Unique = Convert.ToBoolean(row("IsUnique"))
                column.AllowDBNull = Convert.ToBoolean(row("AllowDbNull"))
                column.ReadOnly = Convert.ToBoolean(row("IsReadOnly"))
                tabelaResultado.Columns.Add(column)
            End If
        Next

        While (reader.Read())
            Dim novaLinha As DataRow = tabelaResultado.NewRow()
            For i As Integer = 0 To tabelaResultado.Columns.Count - 1
                ' Values are copied by position, so column i of the table takes field i of the
                ' current reader row.
                novaLinha(i) = reader.GetValue(i)
            Next
            tabelaResultado.Rows.Add(novaLinha)
        End While

        ' Closing here frees CONN for the next command. Rotina depends on this before DashBIcalc
        ' issues its own statements.
        reader.Close()

        Return tabelaResultado
    End Function

    ''' <summary>
    ''' Obtem lista de bases do banco de dados
    ''' </summary>
    ''' <returns></returns>
    Function BuscarBancosMps() As Boolean
        ' Lists every database on the server except a fixed set of system and named databases. The
        ' list is cleared first, so a failed call leaves it empty or partly filled and returns
        ' False.
        BasesMps.Clear()
        Try
            Trace.TraceLog("TorneRoDash_BI", "Buscando por bases de dados no SGBD " & Servidor, TraceWrite)

            Trace.TraceLog("TorneRoDash_BI", "Abrindo conexão com " & Servidor, TraceWrite)
            ' No database part is included, because Show Databases works at server level.
            CONN.ConnectionString = "server=" & Servidor.ToLower() & ";port=" & Porta & ";uid=" & Usuario.ToLower() & ";pwd=" & Senha
            CONN.Open()
            Trace.TraceLog("TorneRoDash_BI", "Conexão aberta!", TraceWrite)

            CMD = New MySqlCommand("Show Databases", CONN)
            DR = CMD.ExecuteReader()
            Trace.TraceLog("TorneRoDash_BI", "Obtendo relação das bases:", TraceWrite)
            If DR.HasRows Then
                While (DR.Read())
                    ' The empty branches are the exclusion list. A matching name falls through
                    ' without being added, and only names outside the list reach the Else.
                    If DR("Database").ToString.Equals("information_schema") Then
                    ElseIf DR("Database").ToString.Equals("enviar_email") Then
                    ElseIf DR("Database").ToString.Equals("gestao") Then
                    ElseIf DR("Database").ToString.Equals("login") Then
                    ElseIf DR("Database").ToString.Equals("mysql") Then
                    ElseIf DR("Database").ToString.Equals("performance_schema") Then
                    ElseIf DR("Database").ToString.Equals("sys") Then
                    Else
                        BasesMps.Add(DR("Database").ToString)
                        Trace.TraceLog("TorneRoDash_BI", DR("Database").ToString, TraceWrite)
                    End If
                End While
            End If
            DR.Close()
            ' Closing here leaves CONN closed, so Rotina can rewrite its connection string for the
            ' first database.
            CONN.Close()
            Trace.TraceLog("TorneRoDash_BI", "Conexão encerrada!", TraceWrite)
            Return True
        Catch ex As Exception
            Call FechaConexao()
            Trace.TraceLog("TorneRoDash_BI", "Falha ao carregar as bases de mps. " & ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs one full cycle. It stops the timer, reloads settings, lists databases and processes
    ''' pending days in each, then re-arms the timer for an hour, whether the work succeeded or not.
    ''' </summary>
    Sub Rotina()
        Ciclo.Enabled = False
        Dim Dia As String
        Dim TabelaDash As DataTable

        Trace.TraceLog("TorneRoDash_BI", "Iniciando rotina de calculos...", True)
        Try
            ' If settings or the database list fail, nothing is processed this cycle; the timer is
            ' still re-armed below.
            If CarregaConfiguracoes().Equals(True) Then
                If BuscarBancosMps().Equals(True) Then
                    For Each base In BasesMps
                        Trace.TraceLog("TorneRoDash_BI", "=============================================================================================", True)
                        Trace.TraceLog("TorneRoDash_BI", "Processando a base " & base, True)
                        ' The connection must be closed before AbreConexao can change its
                        ' connection string, so it is closed even when it is already expected to
                        ' be closed.
                        Call FechaConexao()
                        Call AbreConexao(base)
                        ' And does not short-circuit, so both table checks always run and each one
                        ' logs its own missing-table message.
                        If TemTabela("dash_bi").Equals(True) And TemTabela("dash_bi_tmp").Equals(True) Then
                            Trace.TraceLog("TorneRoDash_BI", "Buscando por datas pendentes de processamento...", True)

                            ' Every day whose status is not 'S' is pending. A NULL status is not
                            ' selected, because comparing NULL with <> gives NULL rather than
                            ' True. A missing dashboard_update table throws to the outer Catch,
                            ' which ends the cycle for the remaining databases too.
                            CMD = New MySqlCommand("SELECT dia FROM dashboard_update WHERE status <> 'S'", CONN)
                            ' The pending days are held in memory so the reader is already closed
                            ' when DashBIcalc runs its multi-statement command on the same
                            ' connection.
                            TabelaDash = (ObterTabela(CMD.ExecuteReader))

                            For Each rowTable In TabelaDash.Rows
                                ' dia is normalised to yyyy-MM-dd, the text that DashBIcalc and
                                ' SetDayProcessed compare against periodo and dia.
                                Dia = Format(CDate(rowTable("dia")), "yyyy-MM-dd")
                                Trace.TraceLog("TorneRoDash_BI", "Processando o dia " & Dia, True)
                                ' A failing day is logged inside DashBIcalc and the loop goes on.
                                ' That day keeps its pending status and is retried on the next
                                ' cycle.
                                Call DashBIcalc(Dia)
                            Next
                        End If
                        Call FechaConexao()
                        Trace.TraceLog("TorneRoDash_BI", "=============================================================================================", True)
                    Next
                    Trace.TraceLog("TorneRoDash_BI", "=============================================================================================", True)
                End If
            End If
        Catch ex As Exception
            ' Any exception that reaches here abandons the rest of this cycle, including any
            ' remaining databases.
            Trace.TraceLog("TorneRoDash_BI", "Falha ao executar rotina. " & ex.Message, True)
        End Try
        ' 60 × 60 × 1000 = 3,600,000 ms, so the next cycle starts one hour after this one ends.
        Ciclo.Interval = (60 * 60 * 1000)
        Ciclo.Enabled = True
    End Sub

    Public Sub SetDayProcessed(ByVal dia As String)

        Try

            ' Marks every dashboard_update row for that day as processed. Errors are logged and
            ' not raised, so DashBIcalc still counts the day as complete even if this update
            ' fails.
            CMD = New MySqlCommand("UPDATE dashboard_update SET status='S' WHERE dia = @dia", CONN)
            CMD.Parameters.AddWithValue("@dia", dia)
            CMD.ExecuteNonQuery()
            Trace.TraceLog("TorneRoDash_BI", "Atualizado o dia " & dia & " como processado.", True)

        Catch ex As Exception
            Trace.TraceLog("TorneRoDash_BI", "Falha ao atualizar registro de dia processado. " & ex.Message, True)
        End Try

    End Sub

    ''' <summary>
    ''' Função para calculo da produção em cada equipamento para cada dia
    ''' </summary>
    ''' <param name="dia"></param>
    Public Sub DashBIcalc(ByVal dia As String)

        ' Rebuilds the dash_bi rows for one day from contador_resumo readings, using a single
        ' batch of SQL statements on the open connection.
        Try

            Dim DataInicial As String = Format(CDate(dia), "yyyy-MM-dd 00:00:00")
            Dim DataFinal As String = Format(CDate(dia), "yyyy-MM-dd 23:59:59")
            ' For a day D, the reading window runs from D 00:00:00 to D 23:59:59. The
            ' starting-counter window covers the two previous days, from D-2 00:00:00 to D-1
            ' 23:59:59.
            Dim DataPreInicial As String = Format(CDate(dia).AddDays(-2), "yyyy-MM-dd 00:00:00")
            Dim DataPreFinal As String = Format(CDate(dia).AddDays(-1), "yyyy-MM-dd 23:59:59")

            Trace.TraceLog("TorneRoDash_BI", "Periodo em analise: " & DataInicial & " à " & DataFinal, True)
            ' For each equipment and description, production is the last count of the day minus a
            ' starting count. The starting count is the last reading in the two previous days, or
            ' the day's first reading if there is none. For example, 10,450 − 10,000 gives 450;
            ' with no earlier reading and a first reading of 10,300, it gives 150. A difference
            ' above 1,000,000 is stored as 0.
            Trace.TraceLog("TorneRoDash_BI", "Buscando contador inicial entre " & DataPreInicial & " e " & DataPreFinal, True)

            ' The statements run in order. The first empties dash_bi_tmp, the second fills it with
            ' one row per active equipment and counter description under an active client, the
            ' third deletes that day's dash_bi rows, and the fourth inserts the new totals.
            ' Because of the delete, re-running a day replaces its rows instead of duplicating
            ' them.
            CMD = New MySqlCommand("TRUNCATE dash_bi_tmp;
INSERT INTO
   dash_bi_tmp (ID_CLIENTE, ID_EQUIP, CLIENTE, SITE, FABRICANTE, MODELO, SERIAL, NOME_EQUIP, ENDERECO, PATRIMONIO, TIPO, DESCR, LEITURA_INICIAL, CONTADOR_INICIAL, LEITURA_FINAL, CONTADOR_FINAL, PRODUCAO, PERIODO) 
   SELECT
      final.ID_CLIENTE,
      final.ID_EQUIP,
      cliente.nome as CLIENTE,
      IFNULL(site.nome_site, '-') as SITE,
      equipamento.fabricante as FABRICANTE,
      equipamento.modelo as MODELO,
      equipamento.numero_serie as SERIAL,
      equipamento.nome_equipamento as NOME_EQUIP,
      equipamento.endereco as ENDERECO,
      IFNULL(equipamento.patrimonio, '-') as PATRIMONIO,
      final.TIPO,
      final.DESCR,
      IFNULL(inicial.LEITURA_INICIAL, final.LEITURA_INICIAL) as LEITURA_INICIAL,
      IFNULL(inicial.CONTADOR_INICIAL, final.CONTADOR_INICIAL) as CONTADOR_INICIAL,
      final.LEITURA_FINAL,
      final.CONTADOR_FINAL,
      IF((final.CONTADOR_FINAL - IFNULL(inicial.CONTADOR_INICIAL, final.CONTADOR_INICIAL)) > 1000000, 0, 
      (
         final.CONTADOR_FINAL - IFNULL(inicial.CONTADOR_INICIAL, final.CONTADOR_INICIAL)
      )
) as PRODUCAO,
      DATE_FORMAT(final.LEITURA_FINAL, '%Y-%m-%d') as PERIODO 
   FROM
      (
         select
            primeiro.tipo as TIPO,
            primeiro.cliente_id_cliente as ID_CLIENTE,
            primeiro.equipamento_id_equipamento as ID_EQUIP,
            primeiro.descricao as DESCR,
            primeiro.data as LEITURA_INICIAL,
            ultimo.data as LEITURA_FINAL,
            primeiro.contador as CONTADOR_INICIAL,
            ultimo.contador as CONTADOR_FINAL 
         from
            (
               select
                  p1.tipo,
                  p1.cliente_id_cliente,
                  p1.equipamento_id_equipamento,
                  p1.descricao,
                  p1.contador,
                  p1.data 
               from
                  contador_resumo p1 
                  inner join
                     (
                        select
                           p2.tipo,
                           p2.cliente_id_cliente,
                           p2.equipamento_id_equipamento,
                           p2.descricao,
                           p2.contador,
                           min(p2.data)as pleitura 
                        from
                           contador_resumo p2 
                        where
                           p2.data BETWEEN @inicio and @final 
                        group by
                           p2.equipamento_id_equipamento
                     )
                     p3 
                     on p3.pleitura = p1.data 
                     and p3.equipamento_id_equipamento = p1.equipamento_id_equipamento
            )
            as primeiro,
            (
               select
                  u1.tipo,
                  u1.cliente_id_cliente,
                  u1.equipamento_id_equipamento,
                  u1.descricao,
                  u1.contador,
                  u1.data 
               from
                  contador_resumo u1 
                  inner join
                     (
                        select
                           u2.tipo,
                           u2.cliente_id_cliente,
                           u2.equipamento_id_equipamento,
                           u2.descricao,
                           u2.contador,
                           max(u2.data)as uleitura 
                        from
                           contador_resumo u2 
                        where
                           u2.data BETWEEN @inicio and @final 
                        group by
                           u2.equipamento_id_equipamento
                     )
                     u3 
                     on u3.uleitura = u1.data 
                     and u3.equipamento_id_equipamento = u1.equipamento_id_equipamento
            )
            as ultimo 
         where
            primeiro.equipamento_id_equipamento = ultimo.equipamento_id_equipamento 
            and primeiro.descricao = ultimo.descricao
      )
      as final 
      left join
         (
            select
               p1.tipo as TIPO,
               p1.cliente_id_cliente as ID_CLIENTE,
               p1.equipamento_id_equipamento as ID_EQUIP,
               p1.descricao as DESCR,
               p1.contador as CONTADOR_INICIAL,
               p1.data as LEITURA_INICIAL 
            from
               contador_resumo p1 
               inner join
                  (
                     select
                        p2.tipo,
                        p2.cliente_id_cliente,
                        p2.equipamento_id_equipamento,
                        p2.descricao,
                        p2.contador,
                        max(p2.data)as pleitura 
                     from
                        contador_resumo p2 
                     where
                        p2.data BETWEEN @preinicio and @prefinal 
                     group by
                        p2.equipamento_id_equipamento
                  )
                  p3 
                  on p3.pleitura = p1.data 
                  and p3.equipamento_id_equipamento = p1.equipamento_id_equipamento
         )
         as inicial 
         ON final.ID_EQUIP = inicial.ID_EQUIP 
         AND final.DESCR = inicial.DESCR 
         AND final.TIPO = inicial.TIPO 
      inner join
         cliente 
         ON final.ID_CLIENTE = cliente.id_cliente 
         AND cliente.status = 'a' 
      inner join
         equipamento 
         ON final.ID_EQUIP = equipamento.id_equipamento 
         AND equipamento.ativa = 'a' 
         AND equipamento.contrato = 'a' 
      left join
         site 
         ON equipamento.site_id_site = site.id_site 
   ORDER BY
      final.ID_EQUIP ASC,
      final.DESCR;
DELETE
FROM
   dash_bi 
WHERE
   periodo = @dia;
INSERT INTO
   dash_bi (id_equipamento, id_cliente, periodo, total, copia, impressao, color, mono, scan) 
   SELECT
    ID_EQUIP as id_equipamento,
    ID_CLIENTE as id_cliente,
    PERIODO as periodo,
    SUM(CASE WHEN DESCR = 'life' THEN IF(PRODUCAO < 0, 0, PRODUCAO) ELSE 0 END) as total,
    SUM(CASE WHEN DESCR = 'copy' THEN IF(PRODUCAO < 0, 0, PRODUCAO) ELSE 0 END) as copia,
    SUM(CASE WHEN DESCR = 'life' THEN IF(PRODUCAO < 0, 0, PRODUCAO) ELSE 0 END) -
    SUM(CASE WHEN DESCR = 'copy' THEN IF(PRODUCAO < 0, 0, PRODUCAO) ELSE 0 END) as impressao,
    SUM(CASE WHEN DESCR = 'totalcolor' THEN IF(PRODUCAO < 0, 0, PRODUCAO) ELSE 0 END) as color,
    SUM(CASE WHEN DESCR = 'life' THEN IF(PRODUCAO < 0, 0, PRODUCAO) ELSE 0 END) -
    SUM(CASE WHEN DESCR = 'totalcolor' THEN IF(PRODUCAO < 0, 0, PRODUCAO) ELSE 0 END) as mono,
    SUM(CASE WHEN DESCR = 'scan' THEN IF(PRODUCAO < 0, 0, PRODUCAO) ELSE 0 END) as scan
FROM
    dash_bi_tmp
GROUP BY
    ID_EQUIP, ID_CLIENTE, PERIODO;", CONN)

            ' @dia matches periodo, which is DATE_FORMAT of the day's last reading and so has the
            ' same yyyy-MM-dd form.
            CMD.Parameters.AddWithValue("@dia", dia)
            CMD.Parameters.AddWithValue("@inicio", DataInicial)
            CMD.Parameters.AddWithValue("@final", DataFinal)
            CMD.Parameters.AddWithValue("@preinicio", DataPreInicial)
            CMD.Parameters.AddWithValue("@prefinal", DataPreFinal)
            ' The aggregation sums clamped values per equipment. Each negative PRODUCAO counts as
            ' 0 before the sums are taken. With life 500, copy 120, totalcolor 80 and scan 30, the
            ' totals are total 500, copia 120, impressao 380, color 80, mono 420 and scan 30.
            CMD.CommandTimeout = GetDbTimeOut()
            CMD.ExecuteNonQuery()
            Trace.TraceLog("TorneRoDash_BI", "Processamento para o dia " & dia & " concluido.", True)
            ' This is reached only when the whole batch ran without an exception, so a failed day
            ' stays pending.
            Call SetDayProcessed(dia)
        Catch ex As Exception
            Trace.TraceLog("TorneRoDash_BI", "Falha ao processar o dia " & dia & ". " & ex.Message, True)
        End Try

    End Sub

    ''' <summary>
    ''' Uses the same windows and statement order as DashBIcalc, but reads raw counters from the
    ''' contador table. dash_bi is built by left-joining the copy, totalcolor and scan rows onto
    ''' each 'life' row by equipment.
    ''' </summary>
    Public Sub DashBIcalc_bkp(ByVal dia As String)
        Try

            Dim DataInicial As String = Format(CDate(dia), "yyyy-MM-dd 00:00:00")
            Dim DataFinal As String = Format(CDate(dia), "yyyy-MM-dd 23:59:59")
            Dim DataPreInicial As String = Format(CDate(dia).AddDays(-2), "yyyy-MM-dd 00:00:00")
            Dim DataPreFinal As String = Format(CDate(dia).AddDays(-1), "yyyy-MM-dd 23:59:59")

            Trace.TraceLog("TorneRoDash_BI", "Periodo em analise: " & DataInicial & " à " & DataFinal, True)
            Trace.TraceLog("TorneRoDash_BI", "Buscando contador inicial entre " & DataPreInicial & " e " & DataPreFinal, True)

            ' Here equipment without a 'life' row gets no dash_bi row. Missing copy, color or scan
            ' rows count as 0, and the subtracted columns are also clamped at 0. For example, life
            ' 100 with copy 150 gives impressao 0.
            CMD = New MySqlCommand("TRUNCATE dash_bi_tmp;
INSERT INTO
   dash_bi_tmp (ID_CLIENTE, ID_EQUIP, CLIENTE, SITE, FABRICANTE, MODELO, SERIAL, NOME_EQUIP, ENDERECO, PATRIMONIO, TIPO, DESCR, LEITURA_INICIAL, CONTADOR_INICIAL, LEITURA_FINAL, CONTADOR_FINAL, PRODUCAO, PERIODO) 
   SELECT
      final.ID_CLIENTE,
      final.ID_EQUIP,
      cliente.nome as CLIENTE,
      IFNULL(site.nome_site, '-') as SITE,
      equipamento.fabricante as FABRICANTE,
      equipamento.modelo as MODELO,
      equipamento.numero_serie as SERIAL,
      equipamento.nome_equipamento as NOME_EQUIP,
      equipamento.endereco as ENDERECO,
      IFNULL(equipamento.patrimonio, '-') as PATRIMONIO,
      final.TIPO,
      final.DESCR,
      IFNULL(inicial.LEITURA_INICIAL, final.LEITURA_INICIAL) as LEITURA_INICIAL,
      IFNULL(inicial.CONTADOR_INICIAL, final.CONTADOR_INICIAL) as CONTADOR_INICIAL,
      final.LEITURA_FINAL,
      final.CONTADOR_FINAL,
      IF((final.CONTADOR_FINAL - IFNULL(inicial.CONTADOR_INICIAL, final.CONTADOR_INICIAL)) > 1000000, 0, 
      (
         final.CONTADOR_FINAL - IFNULL(inicial.CONTADOR_INICIAL, final.CONTADOR_INICIAL)
      )
) as PRODUCAO,
      DATE_FORMAT(final.LEITURA_FINAL, '%Y-%m-%d') as PERIODO 
   FROM
      (
         select
            primeiro.tipo as TIPO,
            primeiro.cliente_id_cliente as ID_CLIENTE,
            primeiro.equipamento_id_equipamento as ID_EQUIP,
            primeiro.descricao as DESCR,
            primeiro.data as LEITURA_INICIAL,
            ultimo.data as LEITURA_FINAL,
            primeiro.contador as CONTADOR_INICIAL,
            ultimo.contador as CONTADOR_FINAL 
         from
            (
               select
                  p1.tipo,
                  p1.cliente_id_cliente,
                  p1.equipamento_id_equipamento,
                  p1.descricao,
                  p1.contador,
                  p1.data 
               from
                  contador p1 
                  inner join
                     (
                        select
                           p2.tipo,
                           p2.cliente_id_cliente,
                           p2.equipamento_id_equipamento,
                           p2.descricao,
                           p2.contador,
                           min(p2.data)as pleitura 
                        from
                           contador p2 
                        where
                           p2.data BETWEEN @inicio and @final 
                        group by
                           p2.equipamento_id_equipamento
                     )
                     p3 
                     on p3.pleitura = p1.data 
                     and p3.equipamento_id_equipamento = p1.equipamento_id_equipamento
            )
            as primeiro,
            (
               select
                  u1.tipo,
                  u1.cliente_id_cliente,
                  u1.equipamento_id_equipamento,
                  u1.descricao,
                  u1.contador,
                  u1.data 
               from
                  contador u1 
                  inner join
                     (
                        select
                           u2.tipo,
                           u2.cliente_id_cliente,
                           u2.equipamento_id_equipamento,
                           u2.descricao,
                           u2.contador,
                           max(u2.data)as uleitura 
                        from
                           contador u2 
                        where
                           u2.data BETWEEN @inicio and @final 
                        group by
                           u2.equipamento_id_equipamento
                     )
                     u3 
                     on u3.uleitura = u1.data 
                     and u3.equipamento_id_equipamento = u1.equipamento_id_equipamento
            )
            as ultimo 
         where
            primeiro.equipamento_id_equipamento = ultimo.equipamento_id_equipamento 
            and primeiro.descricao = ultimo.descricao
      )
      as final 
      left join
         (
            select
               p1.tipo as TIPO,
               p1.cliente_id_cliente as ID_CLIENTE,
               p1.equipamento_id_equipamento as ID_EQUIP,
               p1.descricao as DESCR,
               p1.contador as CONTADOR_INICIAL,
               p1.data as LEITURA_INICIAL 
            from
               contador p1 
               inner join
                  (
                     select
                        p2.tipo,
                        p2.cliente_id_cliente,
                        p2.equipamento_id_equipamento,
                        p2.descricao,
                        p2.contador,
                        max(p2.data)as pleitura 
                     from
                        contador p2 
                     where
                        p2.data BETWEEN @preinicio and @prefinal 
                     group by
                        p2.equipamento_id_equipamento
                  )
                  p3 
                  on p3.pleitura = p1.data 
                  and p3.equipamento_id_equipamento = p1.equipamento_id_equipamento
         )
         as inicial 
         ON final.ID_EQUIP = inicial.ID_EQUIP 
         AND final.DESCR = inicial.DESCR 
         AND final.TIPO = inicial.TIPO 
      inner join
         cliente 
         ON final.ID_CLIENTE = cliente.id_cliente 
         AND cliente.status = 'a' 
      inner join
         equipamento 
         ON final.ID_EQUIP = equipamento.id_equipamento 
         AND equipamento.ativa = 'a' 
         AND equipamento.contrato = 'a' 
      left join
         site 
         ON equipamento.site_id_site = site.id_site 
   ORDER BY
      final.ID_EQUIP ASC,
      final.DESCR;
DELETE
FROM
   dash_bi 
WHERE
   periodo = @dia;
INSERT INTO
   dash_bi (id_equipamento, id_cliente, periodo, total, copia, impressao, color, mono, scan) 
   SELECT
      totalGeral.ID_EQUIP as id_equipamento,
      totalGeral.ID_CLIENTE as id_cliente,
      totalGeral.PERIODO as periodo,
      IF(totalGeral.PRODUCAO < 0, 0, totalGeral.PRODUCAO) as total,
      IF(IFNULL(totalCopia.PRODUCAO, 0) < 0, 0, IFNULL(totalCopia.PRODUCAO, 0)) as copia,
      IF(totalGeral.PRODUCAO - IFNULL(totalCopia.PRODUCAO, 0) < 0, 0, totalGeral.PRODUCAO - IFNULL(totalCopia.PRODUCAO, 0)) as impressao,
      IF(IFNULL(totalCL.PRODUCAO, 0) < 0, 0, IFNULL(totalCL.PRODUCAO, 0)) as color,
      IF(totalGeral.PRODUCAO - IFNULL(totalCL.PRODUCAO, 0) < 0, 0, totalGeral.PRODUCAO - IFNULL(totalCL.PRODUCAO, 0)) as mono,
      IF(IFNULL(totalScan.PRODUCAO, 0) < 0, 0, IFNULL(totalScan.PRODUCAO, 0))as scan 
   FROM
      (
         SELECT
            ID_EQUIP,
            ID_CLIENTE,
            PRODUCAO,
            PERIODO 
         FROM
            dash_bi_tmp 
         WHERE
            DESCR = 'life'
      )
      as totalGeral 
      LEFT JOIN
         (
            SELECT
               ID_EQUIP,
               ID_CLIENTE,
               PRODUCAO,
               PERIODO 
            FROM
               dash_bi_tmp 
            WHERE
               DESCR = 'copy'
         )
         as totalCopia 
         ON totalGeral.ID_EQUIP = totalCopia.ID_EQUIP 
      LEFT JOIN
         (
            SELECT
               ID_EQUIP,
               ID_CLIENTE,
               PRODUCAO,
               PERIODO 
            FROM
               dash_bi_tmp 
            WHERE
               DESCR = 'totalcolor'
         )
         as totalCL 
         ON totalGeral.ID_EQUIP = totalCL.ID_EQUIP 
      LEFT JOIN
         (
            SELECT
               ID_EQUIP,
               ID_CLIENTE,
               PRODUCAO,
               PERIODO 
            FROM
               dash_bi_tmp 
            WHERE
               DESCR = 'scan'
         )
         as totalScan 
         ON totalGeral.ID_EQUIP = totalScan.ID_EQUIP;", CONN)

            CMD.Parameters.AddWithValue("@dia", dia)
            CMD.Parameters.AddWithValue("@inicio", DataInicial)
            CMD.Parameters.AddWithValue("@final", DataFinal)
            CMD.Parameters.AddWithValue("@preinicio", DataPreInicial)
            CMD.Parameters.AddWithValue("@prefinal", DataPreFinal)
            ' The timeout is read from the registry again for each day processed.
            CMD.CommandTimeout = GetDbTimeOut()
            CMD.ExecuteNonQuery()
            Trace.TraceLog("TorneRoDash_BI", "Processamento para o dia " & dia & " concluido.", True)
            Call SetDayProcessed(dia)
        Catch ex As Exception
            Trace.TraceLog("TorneRoDash_BI", "Falha ao processar o dia " & dia & ". " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the command timeout in seconds, which is what MySqlCommand.CommandTimeout expects.
    ''' It uses the registry value when present and readable, and otherwise 60.
    ''' </summary>
    Function GetDbTimeOut() As Integer
        Dim retorno As Integer
        Const timeout As Integer = 60

        Try
            ' Carrega parametro: DataBase TimeOut
            retorno = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "DatabaseTimeOut", timeout)
            ' A missing value name yields the default of 60. A value that cannot be converted to
            ' Integer throws, and the Catch then falls back to the same 60.
            Trace.TraceLog("TorneRoDash_BI", "DataBase TimeOut: " & retorno, True)
            Return retorno
        Catch ex As Exception
            Trace.TraceLog("TorneRoDash_BI", "Falha ao obter Database Timeout. " & ex.Message, True)
            Trace.TraceLog("TorneRoDash_BI", "Default DataBase TimeOut: " & timeout, True)
            Return timeout
        End Try
    End Function

End Class
