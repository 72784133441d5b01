' Records printer supply readings in a MySQL database for a Windows service, by writing rows to
' the spl_compare, spl_view and spl_prod tables. Inserir_Primeiro_Registro handles the first
' reading of a supply: it writes identical starting rows to spl_compare and spl_view, then calls
' Atualiza_Suprimento_Prod, and deletes the source XML only when that call succeeds.
' Insere_Spl_View and Ultima_Leitura_SplView add or adjust spl_view rows. All methods share the
' class fields conn, command, sqlCommand and DataReader, so calls must not overlap, and each
' reader is closed before the next command runs on the same connection.
Imports System.ServiceProcess
Imports System.Math
Imports MySql.Data.MySqlClient
Imports DorreLio.My.Resources
Imports System.Net.Mail
Imports System.Security.Cryptography


Partial Public Class DorreLio
    Inherits ServiceBase

    'Objeto que representa um comando SQL
    'Objeto que representa uma conexão com o Banco de Dados
    'Objeto que pode ler uma linha de dados retornada pelo Banco de Dados
    'Ou seja, o resultado de uma consulta SQL
    'Variável para armazenar o comando SQL
    'Variável para armazenar o nome da revenda para pesquisas no DB
    'Variável para armazenar o ID do cliente
    'Variável para armazenar a string da tag (Leitura) de cada registro
    'Variavéis modelo de suprimento

    Public Sub Inserir_Primeiro_Registro(ByVal ArquivoXML As String)
        ' Relies on class fields that must already be filled for the current reading: Leitura,
        ' SupplyPageCounter, SupplyLoad, SupplySerial, SupplyColor, SupplyType, the item, type,
        ' equipment and client IDs, and an open conn; a new Spl_Control_ID is assigned before
        ' anything is written.
        Try

            'DEFINE UM CONTROL_ID PARA O SUPRIMENTO
            Spl_Control_ID = Set_Item_Life_ID()

            ' An empty trace line goes first so each supply's block stands apart in the trace
            ' written under the name "TorneRoSupplyService_" plus Revenda.
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "", TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Identificado que esta é a primeira leitura deste suprimento neste equipamento.", TraceWrite)
            ' Start time of this step, passed to Tempo_Exec in the final log line to report how
            ' long the step took.
            Dim TimerStart As DateTime = DateTime.Now

            'INSERT NA SPL_COMPARE
            sqlCommand = "INSERT INTO spl_compare (id_cliente, spl_control_id, id_equipamento, " _
            & "spl_serial, spl_first_date, spl_last_date, spl_first_count, spl_last_count, " _
            & "spl_coverage, spl_date_end, spl_level_in, spl_level, spl_printed_pages, " _
            & "spl_id_item, spl_id_tipo, spl_color) VALUES (@ClienteID, @Spl_Control_ID, @EquipamentoID, " _
            & "@Spl_Serial, @Spl_First_Date, @Spl_Last_Date, @Spl_First_Count, @Spl_Last_Count, " _
            & "@Spl_Coverage, @Spl_Date_End, @Spl_Level_In, @Spl_Level, @Spl_Printed_Pages, " _
            & "@SuprimentoItemID, @SuprimentoTipoID, @SupplyColor)"
            ' Replaces the shared command field; parameters are bound by name, so the order of the
            ' AddWithValue calls below does not matter.
            command = New MySqlCommand(sqlCommand, conn)

            command.Parameters.AddWithValue("@SuprimentoItemID", SuprimentoItemID)
            command.Parameters.AddWithValue("@EquipamentoID", EquipamentoID)
            command.Parameters.AddWithValue("@ClienteID", ClienteID)
            command.Parameters.AddWithValue("@Spl_Control_ID", Spl_Control_ID)
            command.Parameters.AddWithValue("@Spl_Serial", SupplySerial)
            ' Leitura is converted with CDate, which follows the current culture; an unparseable
            ' value throws here, before ExecuteNonQuery, so nothing is written to spl_compare and
            ' control goes to the outer Catch.
            command.Parameters.AddWithValue("@Spl_First_Date", CDate(Leitura))
            command.Parameters.AddWithValue("@Spl_Last_Date", CDate(Leitura))
            ' The first and last counts are both the current page counter, so on a first reading
            ' the pages printed are 0. That 0 is passed explicitly below.
            command.Parameters.AddWithValue("@Spl_First_Count", SupplyPageCounter)
            command.Parameters.AddWithValue("@Spl_Last_Count", SupplyPageCounter)
            ' Every first reading starts with a fixed coverage of 5, and the
            ' Atualiza_Suprimento_Prod call below passes the same value.
            command.Parameters.AddWithValue("@Spl_Coverage", 5)
            ' The expected end date is the reading date plus 35 days; a reading on day D gets D +
            ' 35, for example the 1st of a 31-day month gives the 5th of the month after next.
            command.Parameters.AddWithValue("@Spl_Date_End", DateAdd(DateInterval.Day, 35, CDate(Leitura)))
            ' The starting level and the current level are both the loaded amount reported in this
            ' first reading.
            command.Parameters.AddWithValue("@Spl_Level_In", SupplyLoad)
            command.Parameters.AddWithValue("@Spl_Level", SupplyLoad)
            command.Parameters.AddWithValue("@Spl_Printed_Pages", 0)
            command.Parameters.AddWithValue("@SuprimentoTipoID", SuprimentoTipoID)
            command.Parameters.AddWithValue("@SupplyColor", SupplyColor)

            ' Runs outside any transaction, so this row stays in spl_compare even if a later
            ' insert throws.
            command.ExecuteNonQuery()

            'INSERT NA SPL_VIEW
            sqlCommand = "INSERT INTO spl_view (id_cliente, spl_control_id, id_equipamento, " _
            & "spl_serial, spl_first_date, spl_last_date, spl_first_count, spl_last_count, " _
            & "spl_coverage, spl_date_end, spl_level_in, spl_level, spl_printed_pages, " _
            & "spl_id_item) VALUES (@ClienteID, @Spl_Control_ID, @EquipamentoID, " _
            & "@Spl_Serial, @Spl_First_Date, @Spl_Last_Date, @Spl_First_Count, @Spl_Last_Count, " _
            & "@Spl_Coverage, @Spl_Date_End, @Spl_Level_In, @Spl_Level, @Spl_Printed_Pages, " _
            & "@SuprimentoItemID)"
            ' The spl_view insert repeats the spl_compare values, but its column list has no type
            ' or color columns.
            command = New MySqlCommand(sqlCommand, conn)

            command.Parameters.AddWithValue("@SuprimentoItemID", SuprimentoItemID)
            command.Parameters.AddWithValue("@EquipamentoID", EquipamentoID)
            command.Parameters.AddWithValue("@ClienteID", ClienteID)
            command.Parameters.AddWithValue("@Spl_Control_ID", Spl_Control_ID)
            command.Parameters.AddWithValue("@Spl_Serial", SupplySerial)
            command.Parameters.AddWithValue("@Spl_First_Date", CDate(Leitura))
            command.Parameters.AddWithValue("@Spl_Last_Date", CDate(Leitura))
            command.Parameters.AddWithValue("@Spl_First_Count", SupplyPageCounter)
            command.Parameters.AddWithValue("@Spl_Last_Count", SupplyPageCounter)
            command.Parameters.AddWithValue("@Spl_Coverage", 5)
            command.Parameters.AddWithValue("@Spl_Date_End", DateAdd(DateInterval.Day, 35, CDate(Leitura)))
            command.Parameters.AddWithValue("@Spl_Level_In", SupplyLoad)
            command.Parameters.AddWithValue("@Spl_Level", SupplyLoad)
            command.Parameters.AddWithValue("@Spl_Printed_Pages", 0)
            command.Parameters.AddWithValue("@SuprimentoTipoID", SuprimentoTipoID)
            command.Parameters.AddWithValue("@SupplyColor", SupplyColor)

            ' If this insert throws, the spl_compare row above stays in place and the outer Catch
            ' logs the failure.
            command.ExecuteNonQuery()

            ' Sends the same starting values to spl_prod with Troca False, so an existing spl_prod
            ' row for this equipment, type and color is overwritten and id_pedido is left
            ' unchanged. The XML file is deleted only when this returns True.
            If Atualiza_Suprimento_Prod(ClienteID, Spl_Control_ID, EquipamentoID, SupplySerial, CDate(Leitura), CDate(Leitura), SupplyPageCounter, SupplyPageCounter, 5, DateAdd(DateInterval.Day, 35, CDate(Leitura)), SupplyLoad, SupplyLoad, 0, SuprimentoItemID, SupplyType, SupplyColor, False).Equals(True) Then
                Try
                    ' A failed deletion is logged here and not rethrown, so the "Inserida a
                    ' primeira leitura" line below is still written.
                    My.Computer.FileSystem.DeleteFile(ArquivoXML)
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Log excluida!", TraceWrite)
                Catch ex As Exception
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Falha ao excluir log. " & ex.Message, TraceWrite)
                End Try
            End If

            ' Reached even when Atualiza_Suprimento_Prod returned False, in which case the XML
            ' file is left on disk.
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Inserida a primeira leitura.", TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Tempo gasto nesta etapa: " & Tempo_Exec(TimerStart), TraceWrite)

        Catch ex As Exception
            ' Any exception from the inserts, the date conversion or the spl_prod call ends up
            ' here and is only logged; the XML file is kept because the deletion is skipped.
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Falha ao executar Inserir_Primeiro_Registro()", TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, ex.Message, TraceWrite)
        End Try
    End Sub

    ''' <summary>
    ''' Upserts spl_prod, keyed by equipment, type and color. A SELECT first decides whether to
    ''' UPDATE or INSERT. Troca True also clears id_pedido on update. It returns True when no
    ''' exception occurs and False after logging one. The Spl_* arguments are written as given, with
    ''' no recalculation.
    ''' </summary>
    Public Function Atualiza_Suprimento_Prod(ByVal ClienteID As Integer, _
                            ByVal Spl_Control_ID As Integer, _
                            ByVal EquipamentoID As Integer, _
                            ByVal SupplySerial As String, _
                            ByVal Spl_First_Date As Date, _
                            ByVal Spl_Last_Date As Date, _
                            ByVal Spl_First_Count As Integer, _
                            ByVal Spl_Last_Count As Integer, _
                            ByVal Spl_Coverage As Double, _
                            ByVal Spl_Date_End As Date, _
                            ByVal Spl_Level_In As Integer, _
                            ByVal Spl_Level As Integer, _
                            ByVal Spl_Printed_Pages As Integer, _
                            ByVal Spl_ID_Item As Integer, _
                            ByVal SupplyType As String, _
                            ByVal SupplyColor As String, _
                            ByVal Troca As Boolean) As Boolean
        ' Blank separator line, followed by the step title, in the same trace as the caller.
        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "", TraceWrite)
        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Atualizando tabela spl_prod...", TraceWrite)
        Try
            ' Starts empty and is set to exactly one of "UPDATE" or "INSERT" below, so exactly one
            ' of the three SQL branches runs.
            Dim Operation As String = ""

            'Encontra se ja existe um registro para este suprimento
            sqlCommand = "SELECT * FROM spl_prod WHERE id_equipamento=@EquipamentoID AND tipo=@SupplyType AND cor=@SupplyColor"
            ' The lookup uses the same three-column key as the later UPDATE's WHERE clause, so an
            ' update targets exactly the rows this SELECT found.
            command = New MySqlCommand(sqlCommand, conn)
            command.Parameters.AddWithValue("@EquipamentoID", EquipamentoID)
            command.Parameters.AddWithValue("@SupplyType", SupplyType)
            command.Parameters.AddWithValue("@SupplyColor", SupplyColor)
            ' Opens a reader on the shared connection; it must be closed before any other command
            ' runs on conn.
            DataReader = command.ExecuteReader()

            ' Only whether a row exists matters; no column is read. If several rows match, the
            ' UPDATE below changes all of them.
            If DataReader.HasRows Then
                Operation = "UPDATE"
            Else
                Operation = "INSERT"

            End If

            ' Closed before the UPDATE or INSERT, because the MySQL connector allows only one open
            ' reader per connection.
            DataReader.Close()

            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Operação: " & Operation, TraceWrite)

            'Verifica se a operação é de edição (UPDATE) ou inserção de um novo registro (INSERT)
            If Operation.Equals("UPDATE") And Troca.Equals(False) Then
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Troca: " & Troca, TraceWrite)

                ' The key columns equipment, type and color are also in the SET list, but they get
                ' the same values used in the WHERE, so the key stays the same.
                sqlCommand = "UPDATE spl_prod SET id_cliente=@ClienteID, spl_control_id=@Spl_Control_ID, " _
                             & "id_equipamento=@EquipamentoID, spl_serial=@Spl_Serial, " _
                             & "spl_first_date=@Spl_First_Date, spl_last_date=@Spl_Last_Date, " _
                             & "spl_first_count=@Spl_First_Count, spl_last_count=@Spl_Last_Count, " _
                             & "spl_coverage=@Spl_Coverage, spl_date_end=@Spl_Date_End, " _
                             & "spl_level_in=@Spl_Level_In, spl_level=@Spl_Level, " _
                             & "spl_printed_pages=@Spl_Printed_Pages, spl_id_item=@SuprimentoItemID, " _
                             & "tipo=@SupplyType, cor=@SupplyColor " _
                             & "WHERE id_equipamento=@EquipamentoID AND tipo=@SupplyType AND cor=@SupplyColor"

                command = New MySqlCommand(sqlCommand, conn)

                'Passa o valor de cada parâmetro
                command.Parameters.AddWithValue("@ClienteID", ClienteID)
                command.Parameters.AddWithValue("@Spl_Control_ID", Spl_Control_ID)
                command.Parameters.AddWithValue("@EquipamentoID", EquipamentoID)
                command.Parameters.AddWithValue("@Spl_Serial", SupplySerial)
                command.Parameters.AddWithValue("@Spl_First_Date", Spl_First_Date)
                command.Parameters.AddWithValue("@Spl_Last_Date", Spl_Last_Date)
                command.Parameters.AddWithValue("@Spl_First_Count", Spl_First_Count)
                command.Parameters.AddWithValue("@Spl_Last_Count", Spl_Last_Count)
                command.Parameters.AddWithValue("@Spl_Coverage", Spl_Coverage)
                command.Parameters.AddWithValue("@Spl_Date_End", Spl_Date_End)
                command.Parameters.AddWithValue("@Spl_Level_In", Spl_Level_In)
                command.Parameters.AddWithValue("@Spl_Level", Spl_Level)
                command.Parameters.AddWithValue("@Spl_Printed_Pages", Spl_Printed_Pages)
                command.Parameters.AddWithValue("@SuprimentoItemID", Spl_ID_Item)
                command.Parameters.AddWithValue("@SupplyType", SupplyType)
                command.Parameters.AddWithValue("@SupplyColor", SupplyColor)

                'Executa o comando
                command.ExecuteNonQuery()

                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Registro atualizado!", TraceWrite)
            End If


            ' Update on a supply change: identical to the branch above except that id_pedido is
            ' also set to NULL.
            If Operation.Equals("UPDATE") And Troca.Equals(True) Then
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Troca: " & Troca, TraceWrite)

                sqlCommand = "UPDATE spl_prod SET id_cliente=@ClienteID, spl_control_id=@Spl_Control_ID, " _
                              & "id_equipamento=@EquipamentoID, spl_serial=@Spl_Serial, " _
                              & "spl_first_date=@Spl_First_Date, spl_last_date=@Spl_Last_Date, " _
                              & "spl_first_count=@Spl_First_Count, spl_last_count=@Spl_Last_Count, " _
                              & "spl_coverage=@Spl_Coverage, spl_date_end=@Spl_Date_End, " _
                              & "spl_level_in=@Spl_Level_In, spl_level=@Spl_Level, " _
                              & "spl_printed_pages=@Spl_Printed_Pages, spl_id_item=@SuprimentoItemID, " _
                              & "tipo=@SupplyType, cor=@SupplyColor, id_pedido=NULL " _
                              & "WHERE id_equipamento=@EquipamentoID AND tipo=@SupplyType AND cor=@SupplyColor"
                command = New MySqlCommand(sqlCommand, conn)

                'Passa o valor de cada parâmetro
                command.Parameters.AddWithValue("@ClienteID", ClienteID)
                command.Parameters.AddWithValue("@Spl_Control_ID", Spl_Control_ID)
                command.Parameters.AddWithValue("@EquipamentoID", EquipamentoID)
                command.Parameters.AddWithValue("@Spl_Serial", SupplySerial)
                command.Parameters.AddWithValue("@Spl_First_Date", Spl_First_Date)
                command.Parameters.AddWithValue("@Spl_Last_Date", Spl_Last_Date)
                command.Parameters.AddWithValue("@Spl_First_Count", Spl_First_Count)
                command.Parameters.AddWithValue("@Spl_Last_Count", Spl_Last_Count)
                command.Parameters.AddWithValue("@Spl_Coverage", Spl_Coverage)
                command.Parameters.AddWithValue("@Spl_Date_End", Spl_Date_End)
                command.Parameters.AddWithValue("@Spl_Level_In", Spl_Level_In)
                command.Parameters.AddWithValue("@Spl_Level", Spl_Level)
                command.Parameters.AddWithValue("@Spl_Printed_Pages", Spl_Printed_Pages)
                command.Parameters.AddWithValue("@SuprimentoItemID", Spl_ID_Item)
                command.Parameters.AddWithValue("@SupplyType", SupplyType)
                command.Parameters.AddWithValue("@SupplyColor", SupplyColor)

                'Executa o comando
                command.ExecuteNonQuery()

                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Registro atualizado!", TraceWrite)
            End If

            ' A new row sets no id_pedido, so that column gets whatever default the table defines.
            If Operation.Equals("INSERT") Then
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Inserindo registro...", TraceWrite)

                sqlCommand = "INSERT INTO spl_prod (id_cliente, spl_control_id, id_equipamento, spl_serial, " _
                            & "spl_first_date, spl_last_date, spl_first_count, spl_last_count, " _
                            & "spl_coverage, spl_date_end, spl_level_in, spl_level, spl_printed_pages, " _
                            & "spl_id_item, tipo, cor) " _
                            & "VALUES (@ClienteID, @Spl_Control_ID, @EquipamentoID, @Spl_Serial, " _
                            & "@Spl_First_Date, @Spl_Last_Date, @Spl_First_Count, @Spl_Last_Count, " _
                            & "@Spl_Coverage, @Spl_Date_End, @Spl_Level_In, @Spl_Level, @Spl_Printed_Pages, " _
                            & "@SuprimentoItemID, @SupplyType, @SupplyColor)"
                command = New MySqlCommand(sqlCommand, conn)

                'Passa o valor de cada parâmetro
                command.Parameters.AddWithValue("@ClienteID", ClienteID)
                command.Parameters.AddWithValue("@Spl_Control_ID", Spl_Control_ID)
                command.Parameters.AddWithValue("@EquipamentoID", EquipamentoID)
                command.Parameters.AddWithValue("@Spl_Serial", SupplySerial)
                command.Parameters.AddWithValue("@Spl_First_Date", Spl_First_Date)
                command.Parameters.AddWithValue("@Spl_Last_Date", Spl_Last_Date)
                command.Parameters.AddWithValue("@Spl_First_Count", Spl_First_Count)
                command.Parameters.AddWithValue("@Spl_Last_Count", Spl_Last_Count)
                command.Parameters.AddWithValue("@Spl_Coverage", Spl_Coverage)
                command.Parameters.AddWithValue("@Spl_Date_End", Spl_Date_End)
                command.Parameters.AddWithValue("@Spl_Level_In", Spl_Level_In)
                command.Parameters.AddWithValue("@Spl_Level", Spl_Level)
                command.Parameters.AddWithValue("@Spl_Printed_Pages", Spl_Printed_Pages)
                command.Parameters.AddWithValue("@SuprimentoItemID", Spl_ID_Item)
                command.Parameters.AddWithValue("@SupplyType", SupplyType)
                command.Parameters.AddWithValue("@SupplyColor", SupplyColor)

                'Executa o comando
                command.ExecuteNonQuery()

                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Registro inserido!", TraceWrite)

            End If

            ' Also returned when an UPDATE changed no rows; a True result means only that no
            ' exception occurred.
            Return True

        Catch ex As Exception
            ' Failure lines pass True in place of TraceWrite for the last argument, unlike the
            ' progress lines above.
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Falha ao inserir/editar registro de suprimento em produçao 'Atualiza_Suprimento_Prod()'", True)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds one spl_view row from the given values and returns True, or logs the exception and
    ''' returns False. Unlike Inserir_Primeiro_Registro, it computes no defaults; the caller
    ''' supplies the dates, counts, coverage and levels.
    ''' </summary>
    Public Function Insere_Spl_View(ByVal ClienteID As Integer, _
                            ByVal Spl_Control_ID As Integer, _
                            ByVal EquipamentoID As Integer, _
                            ByVal SupplySerial As String, _
                            ByVal Spl_First_Date As Date, _
                            ByVal Spl_Last_Date As Date, _
                            ByVal Spl_First_Count As Integer, _
                            ByVal Spl_Last_Count As Integer, _
                            ByVal Spl_Coverage As Double, _
                            ByVal Spl_Date_End As Date, _
                            ByVal Spl_Level_In As Integer, _
                            ByVal Spl_Level As Integer, _
                            ByVal Spl_Printed_Pages As Integer, _
                            ByVal Spl_ID_Item As Integer, _
                            ByVal SuprimentoTipoID As Integer, _
                            ByVal SupplyColor As String) As Boolean
        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "", TraceWrite)
        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Inserindo registro na spl_view...", TraceWrite)
        Try

            sqlCommand = "INSERT INTO spl_view (id_cliente, spl_control_id, id_equipamento, " _
            & "spl_serial, spl_first_date, spl_last_date, spl_first_count, spl_last_count, " _
            & "spl_coverage, spl_date_end, spl_level_in, spl_level, spl_printed_pages, " _
            & "spl_id_item) VALUES (@ClienteID, @Spl_Control_ID, @EquipamentoID, " _
            & "@Spl_Serial, @Spl_First_Date, @Spl_Last_Date, @Spl_First_Count, @Spl_Last_Count, " _
            & "@Spl_Coverage, @Spl_Date_End, @Spl_Level_In, @Spl_Level, @Spl_Printed_Pages, " _
            & "@SuprimentoItemID)"
            ' Uses the shared command and conn fields, so it must not run while another method
            ' here still has a reader open.
            command = New MySqlCommand(sqlCommand, conn)

            command.Parameters.AddWithValue("@SuprimentoItemID", Spl_ID_Item)
            command.Parameters.AddWithValue("@EquipamentoID", EquipamentoID)
            command.Parameters.AddWithValue("@ClienteID", ClienteID)
            command.Parameters.AddWithValue("@Spl_Control_ID", Spl_Control_ID)
            command.Parameters.AddWithValue("@Spl_Serial", SupplySerial)
            command.Parameters.AddWithValue("@Spl_First_Date", Spl_First_Date)
            command.Parameters.AddWithValue("@Spl_Last_Date", Spl_Last_Date)
            command.Parameters.AddWithValue("@Spl_First_Count", Spl_First_Count)
            command.Parameters.AddWithValue("@Spl_Last_Count", Spl_Last_Count)
            command.Parameters.AddWithValue("@Spl_Coverage", Spl_Coverage)
            command.Parameters.AddWithValue("@Spl_Date_End", Spl_Date_End)
            command.Parameters.AddWithValue("@Spl_Level_In", Spl_Level_In)
            command.Parameters.AddWithValue("@Spl_Level", Spl_Level)
            command.Parameters.AddWithValue("@Spl_Printed_Pages", Spl_Printed_Pages)
            command.Parameters.AddWithValue("@SuprimentoTipoID", SuprimentoTipoID)
            command.Parameters.AddWithValue("@SupplyColor", SupplyColor)

            ' A single insert, so a failure leaves spl_view unchanged.
            command.ExecuteNonQuery()

            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Registro inserido!", TraceWrite)

            ' True means only that ExecuteNonQuery did not throw.
            Return True

        Catch ex As Exception
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Falha ao inserir registro de suprimento em spl_view 'Insere_Spl_View()'", True)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the newest spl_view row for this equipment and item and updates its closing values,
    ''' then returns that row's id. When no row exists for the item, it looks for the newest row of
    ''' an item with the same color and type on this equipment, and moves that row to the new item
    ''' ID. Returns 0 in that case, and -1 on an exception.
    ''' </summary>
    Public Function Ultima_Leitura_SplView(ByVal SuprimentoItemID As Integer, ByVal EquipamentoID As Integer, _
                                           ByVal Spl_Last_Date As Date, ByVal Spl_Last_Count As Integer, ByVal Spl_Coverage As Double, _
                                           ByVal Spl_Date_End As Date, ByVal Spl_Printed_Pages As Integer) As Integer
        Try

            ' 0 means no spl_view row was found for this equipment and item. It stays 0 after the
            ' reassignment branch below, so the caller cannot tell the two apart from the return
            ' value.
            Dim LastID As Integer = 0

            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Buscando ultimo ID de registro deste suprimento na spl_view para registro de troca", TraceWrite)

            ' Start time for Tempo_Exec in the final log line.
            Dim TimerBegin As DateTime = DateTime.Now

            'SELECT A ULTIMA LEITURA REGISTRADA
            sqlCommand = "SELECT * FROM spl_view WHERE spl_last_date IN (SELECT MAX(spl_last_date) " _
                        & "FROM spl_view WHERE id_equipamento = @idEquipamento " _
                        & "AND spl_id_item = @supplyItemID) AND " _
                        & "id_equipamento = @idEquipamento AND " _
                        & "spl_id_item = @supplyItemID"


            'Cria um objeto com uma instrução SQL
            command = New MySqlCommand(sqlCommand, conn)

            'Passando os valores de cada parâmetro
            command.Parameters.AddWithValue("@supplyItemID", SuprimentoItemID)
            ' @idEquipamento and @supplyItemID each appear twice in the SQL, in the subquery and
            ' in the outer filter, and one binding serves both.
            command.Parameters.AddWithValue("@idEquipamento", EquipamentoID)


            'Executa a instrução SQL
            DataReader = command.ExecuteReader()


            ' Several rows can share the maximum spl_last_date; the loop overwrites LastID on each
            ' row, so the id kept is from the last row the reader returns.
            If DataReader.HasRows Then

                'Lê cada linha do resultado
                While DataReader.Read()

                    'Pegando o valor de uma coluna pelo nome
                    LastID = CInt(DataReader("id").ToString())

                End While

            End If

            'Fecha o DataReader
            DataReader.Close()

            ' Only the closing fields change (last date, last count, coverage, end date and
            ' printed pages), so the first date, first count and starting level of the row stay as
            ' they were.
            If LastID > 0 Then

                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Atualizando ultimo ID de registro deste suprimento na spl_view para registro de troca", TraceWrite)

                'Atualiza a ultima leitura para recalculo de proporção caso haja realmente troca
                sqlCommand = "UPDATE spl_view SET spl_last_date=@LastDate, spl_last_count=@LastCount, spl_coverage=@Cover, spl_date_end=@DateEnd, spl_printed_pages=@Pages WHERE id=@LastID"
                ' Targets the row by primary key id, so exactly the row found above is changed.
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@LastID", LastID)
                command.Parameters.AddWithValue("@LastDate", Spl_Last_Date)
                command.Parameters.AddWithValue("@LastCount", Spl_Last_Count)
                command.Parameters.AddWithValue("@Cover", Spl_Coverage)
                command.Parameters.AddWithValue("@DateEnd", Spl_Date_End)
                command.Parameters.AddWithValue("@Pages", Spl_Printed_Pages)
                command.ExecuteNonQuery()

                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Registro ID: " & LastID & " atualizado!", TraceWrite)

            End If

            ' No spl_view row exists for this equipment and item. The code treats this as a
            ' possible part-number change and looks for the previous supply by color and type.
            If LastID.Equals(0) Then

                ' These lines go to a separate trace, whose name has "PN_Change" appended to the
                ' usual one.
                Trace.TraceLog("TorneRoSupplyService_" & Revenda & "PN_Change", "Uma provavel mudança de partnumber foi detectada...", TraceWrite)

                Trace.TraceLog("TorneRoSupplyService_" & Revenda & "PN_Change", "Buscando o tipo e cor do item ID: " & SuprimentoItemID, TraceWrite)

                ' Both start empty; they stay empty if the item has no matching tipo_material row,
                ' and then the reassignment below is skipped.
                Dim corItem As String = ""
                Dim tipoItem As String = ""

                sqlCommand = "SELECT item.cor as cor, tipo_material.tipo as tipo " _
                            & "FROM item INNER JOIN tipo_material ON item.id_tipo_material = tipo_material.id_tipo_material " _
                            & "WHERE item.id_item = @supplyItemID"

                'Cria um objeto com uma instrução SQL
                command = New MySqlCommand(sqlCommand, conn)

                'Passando os valores de cada parâmetro
                command.Parameters.AddWithValue("@supplyItemID", SuprimentoItemID)

                'Executa a instrução SQL
                DataReader = command.ExecuteReader()

                ' If more than one row were returned, the values of the last row read would be
                ' kept.
                If DataReader.HasRows Then

                    'Lê cada linha do resultado
                    While DataReader.Read()

                        corItem = DataReader("cor").ToString()
                        tipoItem = DataReader("tipo").ToString()

                    End While

                End If

                'Fecha o DataReader
                DataReader.Close()

                ' The color and type found are logged even when empty, which shows why the
                ' reassignment may be skipped.
                Trace.TraceLog("TorneRoSupplyService_" & Revenda & "PN_Change", "COR: " & corItem, TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda & "PN_Change", "TIPO: " & tipoItem, TraceWrite)

                ' Uses And, not AndAlso, so both comparisons are evaluated; the result is the same
                ' because both are simple string checks.
                If corItem <> "" And tipoItem <> "" Then

                    Trace.TraceLog("TorneRoSupplyService_" & Revenda & "PN_Change", "Buscando ultimo registro do antigo material para o equipamento ID: " & EquipamentoID, TraceWrite)

                    ' Stays 0 if no spl_view row on this equipment has an item with this color and
                    ' type.
                    Dim oldID As Integer = 0

                    'SELECT A ULTIMA LEITURA REGISTRADA
                    sqlCommand = "SELECT spl_view.*,item.cor, tipo_material.tipo FROM spl_view
                                    INNER JOIN item ON spl_view.spl_id_item = item.id_item
                                    INNER JOIN tipo_material ON item.id_tipo_material = tipo_material.id_tipo_material
                                    WHERE spl_view.id_equipamento=@idEquipamento AND item.cor=@Cor and tipo_material.tipo = @Tipo
                                    ORDER BY spl_view.spl_last_date DESC
                                    LIMIT 1"

                    'Cria um objeto com uma instrução SQL
                    command = New MySqlCommand(sqlCommand, conn)

                    'Passando os valores de cada parâmetro
                    command.Parameters.AddWithValue("@idEquipamento", EquipamentoID)
                    command.Parameters.AddWithValue("@Cor", corItem)
                    command.Parameters.AddWithValue("@Tipo", tipoItem)


                    'Executa a instrução SQL
                    DataReader = command.ExecuteReader()

                    ' ORDER BY spl_last_date DESC with LIMIT 1 returns at most one row, the newest
                    ' reading of any item sharing this color and type, which can include items
                    ' other than the old part number.
                    If DataReader.HasRows Then

                        'Lê cada linha do resultado
                        While DataReader.Read()

                            'Pegando o valor de uma coluna pelo nome
                            oldID = CInt(DataReader("id").ToString())

                        End While

                    End If

                    'Fecha o DataReader
                    DataReader.Close()

                    Trace.TraceLog("TorneRoSupplyService_" & Revenda & "PN_Change", "ID da SPL_VIEW para a ultima leitura do antigo item: " & oldID, TraceWrite)

                    Trace.TraceLog("TorneRoSupplyService_" & Revenda & "PN_Change", "Atualizando spl_item_id do registro ID " & oldID & " para " & SuprimentoItemID, TraceWrite)

                    'Atualiza o item do ultimo registro do antigo material
                    sqlCommand = "UPDATE spl_view SET spl_id_item = @itemID WHERE id = @LastID"
                    ' Changes only spl_id_item, so that row's dates, counts and levels now count
                    ' toward the new item's history.
                    command = New MySqlCommand(sqlCommand, conn)
                    command.Parameters.AddWithValue("@LastID", oldID)
                    command.Parameters.AddWithValue("@itemID", SuprimentoItemID)

                    ' ExecuteNonQuery returns the number of rows changed; the log shows 0 when
                    ' oldID matched no row.
                    Dim affectedLines As Integer = command.ExecuteNonQuery()

                    Trace.TraceLog("TorneRoSupplyService_" & Revenda & "PN_Change", "Linhas afetadas: " & affectedLines, TraceWrite)

                End If

            End If

            ' Logs the id that is returned, which is still 0 after a reassignment, along with the
            ' elapsed time.
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "ID retornado: " & LastID & " (" & Tempo_Exec(TimerBegin) & ")", TraceWrite)

            Return LastID
        Catch ex As Exception
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Falha ao consultar ultimo ID de registro 'Ultima_Leitura_SplView()'", TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, ex.Message, TraceWrite)
            ' -1 stands apart from 0, so a caller can tell a database failure from the case where
            ' no row was found.
            Return -1
        End Try
    End Function

End Class
