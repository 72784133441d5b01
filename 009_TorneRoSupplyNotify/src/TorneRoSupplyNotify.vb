' Scans a fixed list of MySQL databases for active supply-level notification rules and queues an
' alert e-mail for each rule recipient who has supplies at or below the rule's percentage. Main
' drives the flow: LoadConfig reads the server credentials from the registry, OpenConn points the
' shared conn at each database, ObterTabela buffers every query result into a DataTable, and
' SetMail writes a CSV attachment and inserts a mail row into the enviar_email database over
' connMail. The module-level command field is reused for every statement, so each command is
' disposed before the next one is built. TraceLog records each step in a text file beside the
' program.
Imports MySql.Data.MySqlClient

Module TorneRoSupplyNotify

    ''' <summary>
    ''' Filled by LoadConfig and joined by OpenConn and OpenConnMail into connection strings, so
    ''' LoadConfig must run before either connection is opened.
    ''' </summary>
    Private ServerDB As String
    Private Usuario As String
    Private Senha As String
    ''' <summary>
    ''' Root folder for the CSV attachments; SetMail nests a partner folder and a recipient folder
    ''' beneath it.
    ''' </summary>
    Private Repositorio As String

    ''' <summary>
    ''' conn is re-pointed at each scanned database in turn, while connMail stays separate so the
    ''' mail insert can run without moving conn off the database whose rules are still being read.
    ''' </summary>
    Private conn As New MySqlConnection
    Private connMail As New MySqlConnection

    ''' <summary>
    ''' Shared by every query in Main and SetMail; it is replaced and disposed around each
    ''' statement.
    ''' </summary>
    Private command As MySqlCommand
    Private DataReader As MySqlDataReader

    Sub Main()

        TraceLog("TorneRoSupplyNotify", "Iniciando rotina!", True)

        ' When the registry cannot be read, no database is scanned and only the closing log line
        ' is written.
        If LoadConfig() = True Then

            ' Each entry is used as a database name on the same server, and the databases are
            ' scanned in this order.
            Dim ambientes As New ArrayList

            ambientes.Add("zalsatia")
            ambientes.Add("jalvator")
            ambientes.Add("prinenix")

            For Each amb In ambientes

                TraceLog("TorneRoSupplyNotify", "Buscando por notificações em " & amb, True)

                ' A database that cannot be opened is skipped; the separator line is still logged
                ' and the loop moves on.
                If OpenConn(amb) = True Then

                    ' Each row is one active rule of an active client and supplies the client id,
                    ' the threshold percentage and the rule id used by every later query in this
                    ' loop.
                    Dim sSql As String = "SELECT 
                                                c.nome, ns.id_cliente, ns.porcentagem, ns.id_notificacao_suprimento
                                            FROM
                                                notificacao_suprimento ns,
                                                cliente c
                                            WHERE
                                                ns.id_cliente = c.id_cliente
                                                    AND c.status = 'a'
                                                    AND ns.status = 'a'"

                    command = New MySqlCommand(sSql, conn)
                    ' ObterTabela reads every row and closes the reader before returning, which is
                    ' needed because a MySQL connection allows only one open reader and the next
                    ' command runs on the same conn.
                    Dim dataTable = ObterTabela(command.ExecuteReader())
                    command.Dispose()

                    If dataTable.Rows.Count > 0 Then

                        For Each row In dataTable.Rows

                            ' Reset for each rule; a single failed recipient keeps the whole
                            ' rule's supplies unflagged.
                            Dim falhaEnvio As Boolean = False

                            '1. Buscando os email que receberão o email com o alerta
                            sSql = "SELECT DISTINCT (email) FROM notificacao_suprimento_email WHERE id_notificacao_suprimento = @id_notificacao_suprimento"
                            command = New MySqlCommand(sSql, conn)
                            command.Parameters.AddWithValue("@id_notificacao_suprimento", row("id_notificacao_suprimento"))
                            Dim dataTableEmail = ObterTabela(command.ExecuteReader())
                            command.Dispose()

                            ' With no e-mail rows no mail is queued, yet falhaEnvio stays False,
                            ' so the update below still runs for the rule.
                            If dataTableEmail.Rows.Count > 0 Then

                                ' An address that appears in more than one stored row ends up here
                                ' more than once and is queried and mailed once per occurrence.
                                Dim destinatarios = New ArrayList

                                For Each row2 In dataTableEmail.Rows

                                    ' One stored field may hold several addresses; commas become
                                    ' semicolons so both separators split alike, e.g. "X, Y;Z"
                                    ' splits into three trimmed, lower-cased entries.
                                    Dim email As String = row2("email").Replace(",", ";")

                                    If email.Contains(";") Then

                                        ' Empty pieces from leading, trailing or doubled
                                        ' separators are dropped.
                                        For Each endereco As String In email.Split(";")
                                            If endereco.Trim() <> "" Then
                                                destinatarios.Add(endereco.Trim.ToLower())
                                            End If
                                        Next

                                    Else
                                        ' A field without separators is taken whole, trimmed and
                                        ' lower-cased, which matches the LOWER and space stripping
                                        ' applied in the supply query below.
                                        destinatarios.Add(email.Trim.ToLower())
                                    End If

                                Next

                                For Each destinatario In destinatarios

                                    ' Selects the client's supplies that are at or below the
                                    ' threshold, not yet notified and on active equipment, limited
                                    ' to sites whose e-mail rows for this rule list this
                                    ' recipient. FIND_IN_SET matches against the stored field
                                    ' after lowering it, turning ';' into ',' and removing spaces,
                                    ' so a stored "X; Y" becomes "x,y" and the recipient "y" is
                                    ' found at position 2. The aliases become the column headers
                                    ' of the HTML body and the CSV.
                                    sSql = "SELECT 
                                                            s.nome_site AS Site,
                                                            eq.nome_equipamento AS Equipamento,
                                                            eq.modelo AS Modelo,
                                                            eq.numero_serie AS Numero_Serie,
                                                            eq.endereco AS Endereco_IP,
                                                            sp.tipo AS Suprimento,
                                                            sp.cor AS Cor,
                                                            sp.spl_level AS Nivel,
                                                            DATE_FORMAT(sp.spl_last_date, '%Y-%m-%d %H:%i:%s') AS Ultima_Leitura
                                                        FROM
                                                            spl_prod sp,
                                                            equipamento eq,
                                                            site s
                                                        WHERE
                                                            sp.id_equipamento = eq.id_equipamento
                                                                AND eq.site_id_site = s.id_site
                                                                AND eq.ativa = 'a'
                                                                AND sp.id_cliente = @id_cliente
                                                                AND sp.spl_level <= @porcentagem
                                                                AND sp.spl_notified = 0
                                                                AND eq.site_id_site IN (SELECT 
                                                                    id_site
                                                                FROM
                                                                    notificacao_suprimento_email
                                                                WHERE
                                                                    id_notificacao_suprimento = @id_notificacao_suprimento
                                                                        AND FIND_IN_SET(@email, REPLACE(REPLACE(LOWER(email), ';', ','), ' ', '')) > 0)
                                                        ORDER BY s.nome_site, eq.nome_equipamento ASC"

                                    command = New MySqlCommand(sSql, conn)
                                    command.Parameters.AddWithValue("@id_cliente", row("id_cliente"))
                                    command.Parameters.AddWithValue("@porcentagem", row("porcentagem"))
                                    command.Parameters.AddWithValue("@id_notificacao_suprimento", row("id_notificacao_suprimento"))
                                    command.Parameters.AddWithValue("@email", destinatario)
                                    ' Rows come ordered by site and then equipment name, and the
                                    ' mail body and attachment keep that order.
                                    Dim supplies = ObterTabela(command.ExecuteReader())
                                    command.Dispose()

                                    ' A recipient with no matching supplies gets no mail and does
                                    ' not count as a failure.
                                    If supplies.Rows.Count > 0 Then
                                        ' SetMail returns False only when an exception was caught
                                        ' inside it.
                                        If SetMail(supplies, destinatario, amb).Equals(False) Then falhaEnvio = True
                                    End If

                                Next

                            End If

                            ' The update runs after all recipients of this notification have been
                            ' queried, so each recipient's query still sees spl_notified = 0.
                            ' It is skipped when a mail could not be queued, so the next run retries.
                            If falhaEnvio Then Continue For
                            TraceLog("TorneRoSupplyNotify", "Setando notified = 1", True)

                            'Atualizando o campo spl_notifed = 1
                            sSql = "UPDATE spl_prod SET spl_notified = 1 WHERE id_cliente = @id_cliente AND spl_level <= @porcentagem"
                            TraceLog("TorneRoSupplyNotify", "SQL: " & vbCr & sSql, True)
                            ' The update filters only by client and threshold, so it covers every
                            ' supply row of the client at or below the percentage, whatever its
                            ' site or equipment status.
                            command = New MySqlCommand(sSql, conn)
                            command.Parameters.AddWithValue("@id_cliente", row("id_cliente"))
                            command.Parameters.AddWithValue("@porcentagem", row("porcentagem"))
                            ' Flagged rows are excluded by the spl_notified = 0 condition on later
                            ' runs.
                            command.ExecuteNonQuery()
                            command.Dispose()

                        Next

                    Else
                        ' sSql still holds the rule query here, so the next log line records the
                        ' exact statement that returned no rows.
                        TraceLog("TorneRoSupplyNotify", "Nenhuma notificação de suprimento ativa ou que possua os critérios minimos para " & amb, True)
                        TraceLog("TorneRoSupplyNotify", "SQL: " & vbCr & sSql, True)
                    End If

                End If

                TraceLog("TorneRoSupplyNotify", "=============================================================================", True)

            Next

        End If

        TraceLog("TorneRoSupplyNotify", "Rotina finalizada!", True)

    End Sub

    ''' <summary>
    ''' Reads the connection settings and attachment folder from the registry and returns False only
    ''' when an exception is raised; missing values fall back to "0" or to the program folder and
    ''' still return True.
    ''' </summary>
    Function LoadConfig() As Boolean

        Try

            TraceLog("TorneRoSupplyNotify", "Carregando configurações...", True)

            ' Registry.GetValue returns the supplied default when the value is absent under an
            ' existing key.
            ServerDB = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "DatabaseServer", "0")
            Usuario = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "DatabaseUser", "0")
            Senha = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "DatabasePass", "0")

            ' Attachments default to the program folder when no folder is configured.
            Repositorio = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "SupplyNotifyAnexos", My.Application.Info.DirectoryPath)

            TraceLog("TorneRoSupplyNotify", "ServerDB: " & ServerDB, True)
            TraceLog("TorneRoSupplyNotify", "Usuário: " & Usuario, True)
            ' The password is written to the log masked, never in clear.
            TraceLog("TorneRoSupplyNotify", "Senha: ********", True)
            TraceLog("TorneRoSupplyNotify", "Repositorio: " & Repositorio, True)

            Return True

        Catch ex As Exception
            TraceLog("TorneRoSupplyNotify", "Falha ao carregar configurações", True)
            TraceLog("TorneRoSupplyNotify", ex.Message, True)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Appends a timestamped line to Logs\TorneRoSupplyNotify\&lt;ServiceName&gt;.txt under the
    ''' program folder, creating the folder and file as needed.
    ''' </summary>
    Sub TraceLog(ServiceName As String, TraceInfo As String, TraceWrite As Boolean)

        ' Each service name gets its own file, and every line is prefixed with a millisecond
        ' timestamp.
        Dim psFilename As String = ServiceName & ".txt"
        Dim TracingFileTxt As String = Format$(Date.Now, "yyyy-MM-dd HH:mm:ss:fff") & " - " & TraceInfo

        ' Every caller in this module passes True, so all messages are written.
        If TraceWrite.Equals(True) Then
            Try
                If IO.Directory.Exists(My.Application.Info.DirectoryPath & "\Logs\TorneRoSupplyNotify").Equals(False) Then
                    IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\Logs\TorneRoSupplyNotify")
                End If

                Dim objStreamWriter As IO.StreamWriter
                If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\Logs\TorneRoSupplyNotify\" & psFilename).Equals(True) Then
                    Dim objFileInfo As New IO.FileInfo(My.Application.Info.DirectoryPath & "\Logs\TorneRoSupplyNotify\" & psFilename)
                    ' Once the file grows past 4096000 bytes it is deleted, so the log restarts
                    ' empty instead of growing without bound.
                    If objFileInfo.Length > 4096000 Then
                        objFileInfo.Delete()
                    End If
                End If
                ' Creates an empty file first, so the append below always finds an existing file.
                If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\Logs\TorneRoSupplyNotify\" & psFilename).Equals(False) Then
                    objStreamWriter = New IO.StreamWriter(My.Application.Info.DirectoryPath & "\Logs\TorneRoSupplyNotify\" & psFilename)
                    objStreamWriter.Close()
                End If
                If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\Logs\TorneRoSupplyNotify\" & psFilename) Then
                    ' The second argument opens the file for appending, so earlier lines are kept.
                    objStreamWriter = New IO.StreamWriter(My.Application.Info.DirectoryPath & "\Logs\TorneRoSupplyNotify\" & psFilename, True)
                    objStreamWriter.WriteLine(TracingFileTxt)
                    objStreamWriter.Close()
                End If
            Catch ex As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Closes the shared conn if it is not already closed, then rebuilds its connection string for
    ''' the given database, lower-casing the server, user and database but not the password. False
    ''' on any failure tells Main to skip that database.
    ''' </summary>
    Function OpenConn(banco As String) As Boolean

        Try

            ' Closing first is required because the connection string of an open MySqlConnection
            ' cannot be changed.
            If Not conn.State.Equals(ConnectionState.Closed) Then
                TraceLog("TorneRoSupplyNotify", "A conexão estava <> de closed", True)
                conn.Close()
            End If

        Catch ex As Exception
            TraceLog("TorneRoSupplyNotify", "Falha ao encerrar conexão: " & ex.Message, True)
            Return False
        End Try

        Try
            TraceLog("TorneRoSupplyNotify", "Abrindo conexão com a bade de dados...", True)
            ' The logged string masks the password; the real string is built on the next line.
            TraceLog("TorneRoSupplyNotify", "server=" & ServerDB.ToLower & ";uid=" & Usuario.ToLower & ";pwd=********" & ";database=" & banco.ToLower, True)
            conn.ConnectionString = "server=" & ServerDB.ToLower & ";uid=" & Usuario.ToLower & ";pwd=" & Senha & ";database=" & banco.ToLower
            conn.Open()
            TraceLog("TorneRoSupplyNotify", "Base de dados aberta!", True) : TraceLog("TorneRoSupplyNotify", "Conn State: " & conn.State.ToString, True)
            Return True
        Catch ex As Exception
            TraceLog("TorneRoSupplyNotify", "Falha ao abrir o banco de dados de " & banco, True)
            TraceLog("TorneRoSupplyNotify", ex.Message, True)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same steps as OpenConn, applied to connMail. SetMail does not check the result, so a failed
    ''' open surfaces when the insert executes and is caught there.
    ''' </summary>
    Function OpenConnMail(banco As String) As Boolean

        Try

            If Not connMail.State.Equals(ConnectionState.Closed) Then
                TraceLog("TorneRoSupplyNotify", "A conexão estava <> de closed", True)
                connMail.Close()
            End If

        Catch ex As Exception
            TraceLog("TorneRoSupplyNotify", "Falha ao encerrar conexão: " & ex.Message, True)
            Return False
        End Try

        Try
            TraceLog("TorneRoSupplyNotify", "Abrindo conexão com a bade de dados...", True)
            TraceLog("TorneRoSupplyNotify", "server=" & ServerDB.ToLower & ";uid=" & Usuario.ToLower & ";pwd=********" & ";database=" & banco.ToLower, True)
            connMail.ConnectionString = "server=" & ServerDB.ToLower & ";uid=" & Usuario.ToLower & ";pwd=" & Senha & ";database=" & banco.ToLower
            connMail.Open()
            TraceLog("TorneRoSupplyNotify", "Base de dados aberta!", True) : TraceLog("TorneRoSupplyNotify", "Conn State: " & connMail.State.ToString, True)
            Return True
        Catch ex As Exception
            TraceLog("TorneRoSupplyNotify", "Falha ao abrir o banco de dados de " & banco, True)
            TraceLog("TorneRoSupplyNotify", ex.Message, True)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Copies a reader into a DataTable: it defines columns from the reader's schema table, copies
    ''' each row's values by position, and closes the reader. A query with no rows yields a table
    ''' with its columns and zero rows.
    ''' </summary>
    Function ObterTabela(ByVal dReader As MySqlDataReader) As DataTable
        Dim schemaTable As DataTable = dReader.GetSchemaTable
        Dim dTable As New DataTable

        'Define as colunas dessa tabela temporária-------------
        For Each row As DataRow In schemaTable.Rows
            ' A repeated column name produces only one column.
            If Not dTable.Columns.Contains(row("ColumnName")) Then
                ' Só cria se não existir
                Dim col As New DataColumn()
                col.ColumnName = row("ColumnName").ToString()
                ' Uniqueness, nullability and read-only flags come from the schema row of each
                ' column.
                col.Unique = Convert.ToBoolean(row("IsUnique"))
                col.AllowDBNull = Convert.ToBoolean(row("AllowDbNull"))
                col.ReadOnly = Convert.ToBoolean(row("IsReadOnly"))
                dTable.Columns.Add(col)
            End If
        Next
        '------------------------------------------------------

        'Popula a tabela
        While dReader.Read
            Dim dRow As DataRow = dTable.NewRow

            For i As Integer = 0 To dTable.Columns.Count - 1
                ' Values are copied by ordinal, so DBNull values are stored as they are.
                dRow(i) = dReader.GetValue(i)
            Next

            dTable.Rows.Add(dRow)
        End While
        ' Closing here frees the connection for the next command.
        dReader.Close()
        '--------------------------------------------------------------
        Return dTable
    End Function

    ''' <summary>
    ''' Writes a comma-separated file with a header row of column names; commas inside values are
    ''' prefixed with a backslash and no quoting is applied. It logs and returns False on any I/O or
    ''' conversion error.
    ''' </summary>
    Public Function DataTableToCSV(ByVal dataTable As DataTable, ByVal outputFilePath As String) As Boolean

        Try

            Dim sb As New System.Text.StringBuilder()

            Dim columnNames As String = String.Join(",", dataTable.Columns.Cast(Of DataColumn)().Select(Function(col) col.ColumnName))
            sb.AppendLine(columnNames)

            ' Adiciona os dados
            For Each row As DataRow In dataTable.Rows
                Dim fields As String = String.Join(",", row.ItemArray.Select(Function(item) item.ToString().Replace(",", "\,")))
                sb.AppendLine(fields)
            Next

            ' Grava o CSV no arquivo
            System.IO.File.WriteAllText(outputFilePath, sb.ToString())

            Return True

        Catch ex As Exception
            TraceLog("TorneRoSupplyNotify", "Erro ao gerar CSV. " & ex.Message, True)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes a semicolon-separated file with a header row of column names. It is the writer
    ''' SetMail uses for attachments, and it returns False after logging when the file cannot be
    ''' written.
    ''' </summary>
    Public Function DataTableToCSV2(ByVal dataTable As DataTable, ByVal outputFilePath As String) As Boolean
        Try
            Dim sb As New System.Text.StringBuilder()

            ' Define o delimitador
            Dim delimiter As String = ";"

            ' Adiciona os nomes das colunas
            Dim columnNames As String = String.Join(delimiter, dataTable.Columns.Cast(Of DataColumn)().Select(Function(col) col.ColumnName))
            sb.AppendLine(columnNames)

            ' Adiciona os dados
            For Each row As DataRow In dataTable.Rows
                ' Only values that need it are quoted, so plain values stay bare and the columns
                ' still line up in a spreadsheet.
                Dim fields As String = String.Join(delimiter,
                                                   row.ItemArray.Select(Function(item)
                                                                            Dim value = item.ToString()

                                                                            ' Protege valores que contêm o delimitador ou quebras de linha
                                                                            If value.Contains("""") OrElse value.Contains(delimiter) OrElse value.Contains(vbCr) OrElse value.Contains(vbLf) Then
                                                                                ' Inner quotes are doubled before the value is
                                                                                ' wrapped, e.g. ab"c;d is written as "ab""c;d".
                                                                                value = $"""{value.Replace("""", """""")}"""
                                                                            End If
                                                                            Return value
                                                                        End Function))
                sb.AppendLine(fields)
            Next

            ' Grava o CSV no arquivo com codificação UTF-8
            System.IO.File.WriteAllText(outputFilePath, sb.ToString(), System.Text.Encoding.UTF8)

            Return True

        Catch ex As Exception
            TraceLog("TorneRoSupplyNotify", "Erro ao gerar CSV. " & ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Renders a bare bordered table: one header cell per column and one cell per value, using each
    ''' value's default text with no HTML escaping. On error it writes to the console and returns an
    ''' empty string.
    ''' </summary>
    Public Function DataTableToHTML(ByVal dataTable As DataTable) As String

        Try
            Dim sb As New System.Text.StringBuilder()

            ' Inicia a tabela HTML
            sb.AppendLine("<table border='1'>")

            ' Adiciona os cabeçalhos das colunas
            sb.AppendLine("  <thead>")
            sb.AppendLine("    <tr>")
            For Each column As DataColumn In dataTable.Columns
                sb.AppendLine($"      <th>{column.ColumnName}</th>")
            Next
            sb.AppendLine("    </tr>")
            sb.AppendLine("  </thead>")

            ' Adiciona as linhas de dados
            sb.AppendLine("  <tbody>")
            For Each row As DataRow In dataTable.Rows
                sb.AppendLine("    <tr>")
                For Each cell As Object In row.ItemArray
                    sb.AppendLine($"      <td>{cell}</td>")
                Next
                sb.AppendLine("    </tr>")
            Next
            sb.AppendLine("  </tbody>")

            ' Fecha a tabela HTML
            sb.AppendLine("</table>")

            Return sb.ToString()

        Catch ex As Exception
            ' Trate erros ou exceções
            Console.WriteLine($"Erro ao gerar HTML: {ex.Message}")
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Renders a complete HTML page with an embedded style block, a heading and the table. On error
    ''' it writes to the console and returns an empty string.
    ''' </summary>
    Public Function DataTableToModernHTML(ByVal dataTable As DataTable) As String

        Try
            Dim sb As New System.Text.StringBuilder()

            ' Estilização CSS embutida para melhorar a aparência da tabela
            sb.AppendLine("<!DOCTYPE html>")
            sb.AppendLine("<html lang='en'>")
            sb.AppendLine("<head>")
            sb.AppendLine("    <meta charset='UTF-8'>")
            sb.AppendLine("    <meta name='viewport' content='width=device-width, initial-scale=1.0'>")
            sb.AppendLine("    <title>alerta</title>")
            sb.AppendLine("    <style>")
            sb.AppendLine("        body { font-family: Arial, sans-serif; margin: 20px; background-color: #f4f4f9; color: #333; }")
            sb.AppendLine("        .table-container { overflow-x: auto; border: 1px solid #ddd; border-radius: 8px; background-color: #fff; box-shadow: 0 4px 8px rgba(0, 0, 0, 0.1); }")
            sb.AppendLine("        table { width: 100%; border-collapse: collapse; }")
            sb.AppendLine("        th, td { padding: 12px 15px; text-align: left; border: 1px solid #ddd; }")
            sb.AppendLine("        th { background-color: #007bff; color: white; }")
            sb.AppendLine("        tr:nth-child(even) { background-color: #f2f2f2; }")
            sb.AppendLine("        tr:hover { background-color: #f1f1f1; }")
            sb.AppendLine("    </style>")
            sb.AppendLine("</head>")
            sb.AppendLine("<body>")
            sb.AppendLine("    <h1>Suprimentos</h1>")
            sb.AppendLine("    <div class='table-container'>")
            sb.AppendLine("        <table>")

            ' Adiciona os cabeçalhos das colunas
            sb.AppendLine("            <thead>")
            sb.AppendLine("                <tr>")
            For Each column As DataColumn In dataTable.Columns
                sb.AppendLine($"                    <th>{column.ColumnName}</th>")
            Next
            sb.AppendLine("                </tr>")
            sb.AppendLine("            </thead>")

            ' Adiciona as linhas de dados
            sb.AppendLine("            <tbody>")
            For Each row As DataRow In dataTable.Rows
                sb.AppendLine("                <tr>")
                ' Cells are read by column index, so they follow the column order of the table.
                For i As Integer = 0 To dataTable.Columns.Count - 1
                    Dim cell As Object = row(i)

                    ' Formatação personalizada para a coluna "Ultima_Leitura"
                    If TypeOf cell Is DateTime Then
                        Dim formattedDate As String = CType(cell, DateTime).ToString("yyyy-MM-dd HH:mm:ss")
                        sb.AppendLine($"                    <td>{formattedDate}</td>")
                    Else
                        sb.AppendLine($"                    <td>{cell}</td>")
                    End If
                Next
                sb.AppendLine("                </tr>")
            Next
            sb.AppendLine("            </tbody>")

            ' Fecha a tabela HTML
            sb.AppendLine("        </table>")
            sb.AppendLine("    </div>")
            sb.AppendLine("</body>")
            sb.AppendLine("</html>")

            Return sb.ToString()

        Catch ex As Exception
            ' Trate erros ou exceções
            Console.WriteLine($"Erro ao gerar HTML: {ex.Message}")
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Builds the e-mail body used by SetMail: a greeting, the table with styles set on each cell,
    ''' and trailing line breaks. On error it writes to the console and returns an empty string.
    ''' </summary>
    Public Function DataTableToEmailHTML(ByVal dataTable As DataTable) As String

        Try
            Dim sb As New System.Text.StringBuilder()

            ' Estilização inline para compatibilidade com clientes de email
            sb.AppendLine("<html>")
            ' The greeting and intro line come before the table in every mail.
            sb.AppendLine("Olá,<br><br>")
            sb.AppendLine("Segue abaixo a tabela de suprimentos:<br><br>")
            sb.AppendLine("<table style='border-collapse: collapse; width: 100%; font-family: Arial, sans-serif;'>")

            ' Cabeçalho
            sb.AppendLine("    <thead>")
            sb.AppendLine("        <tr>")
            For Each column As DataColumn In dataTable.Columns
                sb.AppendLine($"            <th style='border: 1px solid #ddd; padding: 8px; background-color: #007bff; color: white; text-align: left;'>{column.ColumnName}</th>")
            Next
            sb.AppendLine("        </tr>")
            sb.AppendLine("    </thead>")

            ' Corpo da tabela
            sb.AppendLine("    <tbody>")
            For Each row As DataRow In dataTable.Rows
                sb.AppendLine("        <tr>")
                For i As Integer = 0 To dataTable.Columns.Count - 1
                    Dim cell As Object = row(i)

                    ' Formatação personalizada para a coluna "Ultima_Leitura"
                    If TypeOf cell Is DateTime Then
                        Dim formattedDate As String = CType(cell, DateTime).ToString("yyyy-MM-dd HH:mm:ss")
                        sb.AppendLine($"            <td style='border: 1px solid #ddd; padding: 8px;'>{formattedDate}</td>")
                    Else
                        sb.AppendLine($"            <td style='border: 1px solid #ddd; padding: 8px;'>{cell}</td>")
                    End If
                Next
                sb.AppendLine("        </tr>")
            Next
            sb.AppendLine("    </tbody>")

            sb.AppendLine("</table>")
            sb.AppendLine("<br><br>")

            Return sb.ToString()

        Catch ex As Exception
            Console.WriteLine($"Erro ao gerar HTML: {ex.Message}")
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Queues one alert for one recipient: it opens connMail, renders the HTML body, writes the CSV
    ''' attachment, and inserts a row into contato only when the CSV was written. The partner
    ''' argument is the scanned database name and is used only to build the attachment folder.
    ''' </summary>
    Function SetMail(supplies As DataTable, destinatario As String, partner As String) As Boolean

        Try

            TraceLog("TorneRoSupplyNotify", "Setando e-mails...", True)

            ' The connection is reopened on every call, so each mail uses a fresh connMail.
            OpenConnMail("enviar_email")

            Dim mailBody As String = DataTableToEmailHTML(supplies)
            Dim csvAttachFile As String

            ' CreateDirectory also creates any missing parent folders, so the partner and
            ' recipient levels are made in one call.
            If IO.Directory.Exists(Repositorio & "/" & partner & "/" & destinatario).Equals(False) Then
                IO.Directory.CreateDirectory(Repositorio & "/" & partner & "/" & destinatario)
            End If

            ' The file name carries the time down to the second and a unique suffix, and the folder
            ' is per partner and per recipient.
            csvAttachFile = Repositorio & "/" & partner & "/" & destinatario & "/AlertaNivelSuprimentos_" & Format$(Date.Now, "yyyyMMddHHmmss") & "_" & System.Guid.NewGuid().ToString("N") & ".csv"

            ' When the CSV cannot be written, no row is inserted.
            If DataTableToCSV2(supplies, csvAttachFile).Equals(True) Then

                ' One row holds the recipient, the fixed subject and name, the HTML body, the
                ' date, the sender and the attachment path.
                Dim sSql As String = "INSERT INTO contato (nome, email, assunto, texto, data_envio, remetente, anexo) VALUES('DOC|MPS',@email,'DOC|MPS - Alerta de Nivel de Suprimento',@texto,@data_envio,@remetente,@anexo)"
                command = New MySqlCommand(sSql, connMail)
                command.Parameters.AddWithValue("@email", destinatario)
                ' Single quotes become double quotes, so the attribute style='...' from
                ' DataTableToEmailHTML is stored as style="...".
                command.Parameters.AddWithValue("@texto", mailBody.Replace("'", """"))
                ' Only the date is stored, without the time of day.
                command.Parameters.AddWithValue("@data_envio", Format$(Date.Now, "yyyy-MM-dd"))
                command.Parameters.AddWithValue("@remetente", "notificacoes@mailer.example")
                ' The stored path is the same full path the CSV was written to.
                command.Parameters.AddWithValue("@anexo", csvAttachFile)
                command.ExecuteNonQuery()
                command.Dispose()

            End If

        Catch ex As Exception
            ' Errors are logged and not rethrown; False lets the caller go on to the next recipient
            ' and leave this notification's supplies unflagged.
            TraceLog("TorneRoSupplyNotify", "Falha ao setar e-mails. " & ex.Message, True)
            Return False
        End Try

        Return True
    End Function

End Module
