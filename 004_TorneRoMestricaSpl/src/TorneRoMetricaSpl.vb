' Runs as a Windows service that, on a timer, rebuilds per-equipment supply-change statistics in
' every MySQL database on a server that has an `spl_view` table. Each timer tick goes to Rotina,
' which reads connection settings from the registry (CarregaConfiguracoes) and lists the server's
' databases (BuscarBancosMps). For each database it reopens the connection (AbreConexao), checks
' tables (TemTabela), creates missing ones (CriarTabela) and refills `spl_history` (SplHistory).
' All of these share the single CONN, CMD and DR fields, so each step must close its reader before
' the next command runs. The Executar flag and the timer interval together decide when a pass
' happens.
Imports System.ServiceProcess
Imports MySql.Data.MySqlClient


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class TorneRoMetricaSpl
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' The reader, command and connection are shared by every method, and only one reader can be
    ''' open on the connection at a time, so each method closes DR before it returns on success.
    ''' </summary>
    Private DR As MySqlDataReader
    Private CMD As MySqlCommand
    Private CONN As New MySqlConnection
    ''' <summary>
    ''' The third TraceLog argument is True for milestones and errors, and TraceWrite for detail
    ''' lines, so detail output follows the registry debug switch.
    ''' </summary>
    Dim Trace As New Debug

    Dim TraceWrite As Boolean

    Dim Servidor As String = String.Empty
    Dim Porta As Integer = 3306
    Dim Usuario As String = String.Empty
    Dim Senha As String = String.Empty

    ''' <summary>
    ''' The first tick comes 5 seconds after start. Rotina later changes the interval to 1 hour
    ''' after a pass or 30 seconds while it waits.
    ''' </summary>
    Dim Ciclo As New Timers.Timer
    Dim BasesMps As New ArrayList
    ''' <summary>
    ''' Starts True, so the first tick runs a pass whatever the hour. After that, a pass runs only
    ''' on a tick that follows one where the hour was 22.
    ''' </summary>
    Dim Executar As Boolean = True

    ''' <summary>
    ''' DDL for the summary table that SplHistory truncates and refills. `media_cobertura`
    ''' DECIMAL(5,2) holds up to 999.99, which is enough because the query keeps only coverage below
    ''' 101.
    ''' </summary>
    Dim CriarTabelaSplHistory As String = "CREATE TABLE `spl_history` (
  `id` BIGINT UNSIGNED NOT NULL AUTO_INCREMENT,
  `id_equipamento` INT NOT NULL,
  `qtd_troca` INT NOT NULL,
  `tipo_material` VARCHAR(255) NOT NULL,
  `cor_material` VARCHAR(45) NOT NULL,
  `producao_total` INT NOT NULL,
  `media_material` INT NOT NULL,
  `media_cobertura` DECIMAL(5,2) NOT NULL,
  `media_dias` INT NOT NULL,
  `paginas_hora` INT NOT NULL,
  `proc` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (`id`),
  INDEX `ID_DEVICE` (`id_equipamento` ASC));"

    ''' <summary>
    ''' DDL run only when a database with `spl_view` lacks this table. `visto` defaults to 0.
    ''' </summary>
    Dim CriarTabelaSplLastChange As String = "CREATE TABLE `spl_last_change` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `id_spl_change` INT NOT NULL,
  `visto` TINYINT NOT NULL DEFAULT 0,
  `proc` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (`id`),
  INDEX `LAST_CHANGE` (`id_spl_change` ASC));"


    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub


    Protected Overrides Sub OnStart(ByVal args() As String)

        Trace.TraceLog("TorneRoMetricaSpl", "Iniciando serviço...", True)

        Ciclo.Interval = 5000
        ' The lambda drops the Elapsed event arguments. Timers.Timer raises Elapsed on a
        ' thread-pool thread, not the service thread.
        AddHandler Ciclo.Elapsed, Sub() Me.Rotina()
        Ciclo.Enabled = True

        Trace.TraceLog("TorneRoMetricaSpl", "Serviço iniciado!", True)

    End Sub

    Protected Overrides Sub OnStop()

        Trace.TraceLog("TorneRoMetricaSpl", "Finalizando serviço...", True)
        Ciclo.Enabled = False
        Ciclo.Dispose()
        Trace.TraceLog("TorneRoMetricaSpl", "Serviço finalizado!", True)

    End Sub


    Function CarregaConfiguracoes() As Boolean

        Try

            Trace.TraceLog("TorneRoMetricaSpl", "Carregando configurações...", True)
            ' Registry.GetValue returns the given default only when the value is missing under an
            ' existing key. The results are converted implicitly to String, Integer and Boolean on
            ' assignment.
            Servidor = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "DatabaseServer", "127.0.0.1")
            Porta = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "DatabasePort", 3306)
            Usuario = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "DatabaseUser", "root")
            Senha = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "DatabasePass", "<database-password>")
            TraceWrite = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "TorneRoMetricaSplDebug", False)

            Trace.TraceLog("TorneRoMetricaSpl", "SERVIDOR: " & Servidor, True)
            Trace.TraceLog("TorneRoMetricaSpl", "PORTA: " & CStr(Porta), True)
            Trace.TraceLog("TorneRoMetricaSpl", "USER: " & Usuario, True)
            Trace.TraceLog("TorneRoMetricaSpl", "SENHA: ********", True)
            Trace.TraceLog("TorneRoMetricaSpl", "TRACEWRITE: " & CStr(TraceWrite), True)

            Return True

        Catch ex As Exception

            Trace.TraceLog("TorneRoMetricaSpl", "Falha ao carregar configurações. " & ex.Message, True)
            Return False

        End Try

    End Function


    Sub FechaConexao()
        Try
            ' Closes only when the connection is open, so the method can be called at any time,
            ' including after a failed Open.
            If CONN.State.Equals(ConnectionState.Open) Then
                CONN.Close()
            End If
            Trace.TraceLog("TorneRoMetricaSpl", "Conexão com o banco encerrada.", True)
        Catch ex As Exception
            Trace.TraceLog("TorneRoMetricaSpl", "Falha ao encerrar conexão com o banco. " & ex.Message, True)
        End Try
    End Sub


    Function TemTabela(Tabela As String) As Boolean

        Dim ResultBool As Boolean = False

        Try
            ' SHOW TABLES LIKE treats the name as a LIKE pattern, so the underscore in names such
            ' as `spl_view` matches any single character. Any match counts as found.
            CMD = New MySqlCommand("show tables like @tabela", CONN)
            CMD.Parameters.AddWithValue("@tabela", Tabela)
            DR = CMD.ExecuteReader
            If DR.HasRows Then
                ResultBool = True
            Else
                Trace.TraceLog("TorneRoMetricaSpl", "Este base não possui a tabela " & Tabela, TraceWrite)
            End If
            DR.Close()
            Return ResultBool
        Catch ex As Exception
            Trace.TraceLog("TorneRoMetricaSpl", "Falha ao consultar existencia da tabela '" & Tabela & "'. " & ex.Message, True)
            ' An error also returns False, so Rotina then tries CREATE TABLE, which logs its own
            ' failure if the table exists.
            Return False
        End Try

    End Function


    Function AbreConexao(Banco As String) As Boolean

        Try
            Trace.TraceLog("TorneRoMetricaSpl", "", TraceWrite)
            Trace.TraceLog("TorneRoMetricaSpl", "Abrindo conexão com o banco " & Banco, TraceWrite)
            ' Server and user are lowercased and the password is left as is. The database name
            ' selects the target schema for every later unqualified statement.
            CONN.ConnectionString = "server=" & Servidor.ToLower & ";port=" & Porta & ";uid=" & Usuario.ToLower & ";pwd=" & Senha & ";database=" & Banco
            CONN.Open()
            Trace.TraceLog("TorneRoMetricaSpl", "Conexão aberta!", TraceWrite)
            Return True
        Catch ex As Exception
            ' Closes a half-opened connection so the next database can reuse CONN.
            FechaConexao()
            Trace.TraceLog("TorneRoMetricaSpl", "Falha ao abrir conexão com o banco " & Banco & ". " & ex.Message, True)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Builds a DataTable from the reader's schema, taking the uniqueness, null and read-only flags
    ''' from each schema row. It then copies every row by column ordinal and closes the reader
    ''' before returning.
    ''' </summary>
    Function ObterTabela(reader As MySqlDataReader) As DataTable
        Dim schemaTable As DataTable
        Dim dt As DataTable
        schemaTable = reader.GetSchemaTable
        dt = New DataTable

        For Each dataRow As DataRow In schemaTable.Rows
            If Not dt.Columns.Contains(CStr(dataRow.Item("ColumnName"))) Then
                Dim column As New DataColumn
                column.ColumnName = dataRow.Item("ColumnName").ToString
                column.Unique = Convert.ToBoolean(dataRow.Item("IsUnique"))
                column.AllowDBNull = Convert.ToBoolean(dataRow.Item("AllowDbNull"))
                column.ReadOnly = Convert.ToBoolean(dataRow.Item("IsReadOnly"))
                dt.Columns.Add(column)
            End If
        Next

        While (reader.Read())

            Dim row As DataRow = dt.NewRow

            For i As Integer = 0 To dt.Columns.Count - 1
                row(i) = reader.GetValue(i)
            Next

            dt.Rows.Add(row)
        End While

        reader.Close()
        Return dt

    End Function


    Function BuscarBancosMps() As Boolean

        ' Cleared first, so a failed listing leaves no database names from the previous pass.
        BasesMps.Clear()

        Try

            Trace.TraceLog("TorneRoMetricaSpl", "Buscando por bases de dados no SGBD " & Servidor, TraceWrite)

            Trace.TraceLog("TorneRoMetricaSpl", "Abrindo conexão com " & Servidor, TraceWrite)
            ' No database is named here, because SHOW DATABASES needs only a server-level
            ' connection.
            CONN.ConnectionString = "server=" & Servidor.ToLower & ";port=" & Porta & ";uid=" & Usuario.ToLower & ";pwd=" & Senha
            CONN.Open()
            Trace.TraceLog("TorneRoMetricaSpl", "Conexão aberta!", TraceWrite)

            CMD = New MySqlCommand("Show Databases", CONN)
            DR = CMD.ExecuteReader
            Trace.TraceLog("TorneRoMetricaSpl", "Obtendo relação das bases:", TraceWrite)

            If DR.HasRows Then
                Do While DR.Read
                    ' Every schema the user can see is added, including system ones. Later, only
                    ' those holding `spl_view` are processed.
                    BasesMps.Add(DR.Item("Database").ToString)
                    Trace.TraceLog("TorneRoMetricaSpl", DR.Item("Database").ToString, TraceWrite)
                Loop
            End If

            DR.Close()
            CONN.Close()
            Trace.TraceLog("TorneRoMetricaSpl", "Conexão encerrada!", TraceWrite)

            Return True

        Catch ex As Exception

            FechaConexao()
            Trace.TraceLog("TorneRoMetricaSpl", "Falha ao carregar as bases de mps. " & ex.Message, True)
            Return False

        End Try

    End Function


    Function CriarTabela(SqlQuery As String) As Boolean

        Try

            CMD = New MySqlCommand(SqlQuery, CONN)
            Dim Resultado As String = CMD.ExecuteNonQuery.ToString

            Trace.TraceLog("TorneRoMetricaSpl", "Result: " & Resultado, True)

            Return True

        Catch ex As Exception
            Trace.TraceLog("TorneRoMetricaSpl", "Falha ao criar tabela. " & ex.Message, True)
            Return False
        End Try

    End Function

    Sub Rotina()

        ' Stops the timer so a long pass cannot overlap the next tick. It is re-enabled at the end
        ' even after an exception, because the Catch swallows it.
        Ciclo.Enabled = False

        Try

            If Executar.Equals(True) Then

                If CarregaConfiguracoes.Equals(True) Then

                    If BuscarBancosMps.Equals(True) Then

                        For Each base In BasesMps

                            ' Closes the previous database's connection before AbreConexao
                            ' reassigns the connection string for this one.
                            FechaConexao()
                            Trace.TraceLog("TorneRoMetricaSpl", "==============================================", True)
                            Trace.TraceLog("TorneRoMetricaSpl", "Parceiro: " & base, True)

                            If AbreConexao(base).Equals(True) Then

                                If TemTabela("spl_view").Equals(True) Then

                                    'Verificar se já existe tabela
                                    If TemTabela("spl_last_change").Equals(False) Then
                                        Trace.TraceLog("TorneRoMetricaSpl", "Criando tabela 'spl_last_change'", True)
                                        CriarTabela(CriarTabelaSplLastChange)
                                    End If
                                    If TemTabela("spl_history").Equals(False) Then
                                        Trace.TraceLog("TorneRoMetricaSpl", "Criando tabela 'spl_history'", True)
                                        CriarTabela(CriarTabelaSplHistory)
                                    End If

                                    'Executar consulta de métrica por dispositivo
                                    SplHistory()

                                End If

                            End If

                        Next
                        FechaConexao()

                        ' One hour in milliseconds. If the hour check below then falls outside 22,
                        ' it overwrites this with 30 seconds.
                        Ciclo.Interval = 3600000
                        Executar = False

                    End If

                End If

            End If

            ' "HH" gives the 24-hour hour as two digits, converted implicitly to Integer. For
            ' example, 22:15 gives "22", which gives 22.
            Dim hora As Integer = Format(Date.Now, "HH")

            'Se está fora do(s) horário(s) pré-definido(s)
            If hora.Equals(22) Then

                ' Leaves the interval unchanged, so the next tick after the current interval runs
                ' a pass.
                Executar = True

            Else

                Trace.TraceLog("TorneRoMetricaSpl", "Não é hora de executar...", True)
                Executar = False
                Ciclo.Interval = 30000

            End If

        Catch exRotina As Exception
            Trace.TraceLog("TorneRoMetricaSplError", "Erro na sub Rotina. " & exRotina.Message, True)
        End Try

        Ciclo.Enabled = True

    End Sub


    Sub SplHistory()
        Trace.TraceLog("TorneRoMetricaSpl", "Executando consulta SplHistory....", True)
        ' TRUNCATE and INSERT go in one multi-statement command, so the table is rebuilt from
        ' scratch each pass. The inner query keeps changes with null status, printed pages above
        ' 0, coverage below 101 and active ('a') equipment. PAGINAS_HORA is pages divided by at
        ' least one day, then by 24, rounded up. For example, 4800 pages over 10 days gives 480
        ' per day, and 480 / 24 gives 20. A same-day change counts as 1 day, giving 200. The outer
        ' query groups by equipment, type and color. For example, 3 changes totalling 10000 pages
        ' give media_material CEIL(3333.33), which is 3334.
        Dim Query As String =
            "TRUNCATE spl_history;
INSERT INTO spl_history (id_equipamento, qtd_troca, tipo_material, cor_material, producao_total, media_material, media_cobertura, media_dias, paginas_hora)
SELECT 
 SB.ID_EQUIPAMENTO as id_equipamento, 
 COUNT(SB.TIPO_MATERIAL) AS qtd_troca,
 SB.TIPO_MATERIAL as tipo_material, 
 SB.COR_MATERIAL as cor_material, 
 SUM(SB.PRODUCAO) AS producao_total,
 CEIL(SUM(SB.PRODUCAO)/COUNT(SB.TIPO_MATERIAL)) AS media_material,
 TRUNCATE(AVG(SB.COBERTURA),2) AS media_cobertura,
 CEIL(AVG(SB.DIAS))AS media_dias,
 CEIL(AVG(SB.PAGINAS_HORA))AS paginas_hora 
FROM
(SELECT
 spl_view.id_equipamento AS ID_EQUIPAMENTO,
 equipamento.modelo AS MODELO_EQUIPAMENTO,
 equipamento.numero_serie AS SERIAL_EQUIPAMENTO,
 spl_change.id_change AS ID_TROCA,
 spl_view.spl_id_item AS ID_MATERIAL,
 tipo_material.tipo AS TIPO_MATERIAL,
 item.cor AS COR_MATERIAL, 
 spl_view.spl_coverage AS COBERTURA,
 spl_view.spl_printed_pages AS PRODUCAO,
 spl_view.spl_first_date AS DATA_ENTRADA,
 spl_change.date_change AS DATA_TROCA,
 DATEDIFF(spl_change.date_change,spl_view.spl_first_date) AS DIAS,
 CEIL((spl_view.spl_printed_pages/GREATEST(DATEDIFF(spl_change.date_change,spl_view.spl_first_date),1))/24) As PAGINAS_HORA
FROM
 spl_change
INNER JOIN spl_view ON spl_view.id=spl_change.id_change AND spl_change.status IS NULL AND spl_view.spl_printed_pages>0 AND spl_view.spl_coverage <101
INNER JOIN item ON spl_view.spl_id_item=item.id_item
INNER JOIN tipo_material ON item.id_tipo_material=tipo_material.id_tipo_material
INNER JOIN equipamento ON spl_view.id_equipamento=equipamento.id_equipamento AND equipamento.ativa='a'
ORDER BY spl_view.id_equipamento ASC,spl_change.id_change ASC) SB
GROUP BY SB.ID_EQUIPAMENTO, SB.TIPO_MATERIAL, SB.COR_MATERIAL
ORDER BY SB.ID_EQUIPAMENTO ASC"
        Try
            CMD = New MySqlCommand(Query, CONN)
            ' An error is only logged, so Rotina moves on to the next database.
            Dim Resultado As String = CMD.ExecuteNonQuery.ToString
            Trace.TraceLog("TorneRoMetricaSpl", "Result: " & Resultado, True)
        Catch ex As Exception
            Trace.TraceLog("TorneRoMetricaSpl", "Falha ao executar consulta SplHistory. " & ex.Message, True)
        End Try

    End Sub


    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' `components` is never filled by InitializeComponent, so this normally skips to the
            ' base Dispose.
            If disposing AndAlso (Not components Is Nothing) Then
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
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' Registers a single instance. ServiceBase.Run blocks until the service stops.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New TorneRoMetricaSpl}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'TorneRoMetricaSpl
        '
        Me.ServiceName = "TorneRoMetricaSpl"

    End Sub

End Class
