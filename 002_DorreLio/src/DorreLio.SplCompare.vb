' Compares the newest supply readings for one piece of equipment against the baseline kept in
' spl_compare, which the code looks up by equipment, supply type and color. All queries run
' through the class-level connection conn and the shared command and DataReader members. The two
' validation functions find the baseline and load its values into the class-level Spl_* fields.
' When there is no baseline, they load the newest spl_view row for the item instead and insert it
' as a new baseline; the outcome is left in the class-level Acao. Atualiza_Spl_Compare overwrites
' matching baseline rows with values passed as arguments. The validation functions read
' SuprimentoTipoID, SupplyColor, ClienteID and Revenda from class members rather than parameters,
' so those must be set before calling them.
Imports DorreLio.Debug
Imports MySql.Data.MySqlClient
Imports System.Data.Common
Imports System.ServiceProcess
Imports System.Timers

Partial Public Class DorreLio

    Inherits System.ServiceProcess.ServiceBase


#Region "Valida_Ultima_Leitura_Banco_"

    ''' <summary>
    ''' Reads the spl_compare baseline for EquipamentoID and falls back to the newest spl_view row
    ''' for SuprimentoItemID when none exists. When a baseline does exist but is recorded under
    ''' another item, its spl_id_item is repointed to SuprimentoItemID. Returns True when every step
    ''' ran and False after logging any exception; what was found is left in Acao and the Spl_*
    ''' fields.
    ''' </summary>
    Public Function Valida_Ultima_Leitura_Banco_(ByVal SuprimentoItemID As Integer, EquipamentoID As Integer) As Boolean

        ' Acao is cleared first so a value from an earlier call cannot carry over. It stays empty
        ' when a baseline row exists, becomes Parear when spl_view supplies one, and becomes
        ' Primeiro Registro when neither table has a row.
        Acao = String.Empty

        Try

            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "", TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Buscando ultimo registro deste suprimento...", TraceWrite)

            ' Start time for the duration logged at the end. It is reset before the spl_view
            ' query, so in the fallback path only that later part is measured.
            Dim ExecTime As DateTime = DateTime.Now

            ' Only EquipamentoID comes from the arguments; type and color are class members. The
            ' item is not part of the filter, which is what lets the check further down spot a
            ' baseline recorded under a different item.
            Dim sqlCommand As String = "SELECT * FROM spl_compare WHERE id_equipamento=@EquipamentoID AND spl_id_tipo=@SuprimentoTipoID AND spl_color=@SupplyColor"

            command = New MySqlCommand(sqlCommand, conn)
            ' CommandTimeout is in seconds and applies only to this command; each later statement
            ' builds a new command that keeps the default timeout.
            command.CommandTimeout = 80
            command.Parameters.AddWithValue("@SuprimentoTipoID", SuprimentoTipoID)
            command.Parameters.AddWithValue("@EquipamentoID", EquipamentoID)
            command.Parameters.AddWithValue("@SupplyColor", SupplyColor)

            ' NoOldSplCompare chooses the spl_view fallback. The two ids hold the baseline row's
            ' id and item and stay 0 until a row is read.
            Dim NoOldSplCompare As Boolean = False
            Dim OldSplCompareId As Integer = 0
            Dim OldSplCompareIdItem As Integer = 0

            DataReader = command.ExecuteReader

            If DataReader.HasRows = True Then

                ' When several rows match, each pass overwrites the values, so they end up holding
                ' the last row returned. The query has no ORDER BY, so which row that is depends
                ' on the server.
                While DataReader.Read

                    ' The column is read as text and converted to Integer implicitly, which relies
                    ' on Option Strict Off. A NULL column yields an empty string, the conversion
                    ' throws, and control ends in the Catch.
                    OldSplCompareIdItem = DataReader("spl_id_item").ToString

                    OldSplCompareId = DataReader("id").ToString
                    ' These targets are class members, so the values outlive the call and feed the
                    ' insert and the value log below.
                    Spl_Control_ID = DataReader("spl_control_id").ToString
                    Spl_Serial = DataReader("spl_serial").ToString
                    Spl_First_Date = DataReader("spl_first_date").ToString
                    Spl_Last_Date = DataReader("spl_last_date").ToString
                    Spl_First_Count = DataReader("spl_first_count").ToString
                    Spl_Last_Count = DataReader("spl_last_count").ToString
                    Spl_Coverage = DataReader("spl_coverage").ToString
                    Spl_Date_End = DataReader("spl_date_end").ToString
                    Spl_Level_In = DataReader("spl_level_in").ToString
                    Spl_Level = DataReader("spl_level").ToString
                    Spl_Printed_Pages = DataReader("spl_printed_pages").ToString

                End While

            Else

                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Sem registros na spl_compare", TraceWrite)

                NoOldSplCompare = True

            End If

            ' The reader has to be closed before another command runs on conn, because a MySQL
            ' connection allows only one open reader at a time.
            DataReader.Close()

            If NoOldSplCompare.Equals(True) Then

                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Buscando ultimo registro deste suprimento na spl_view", TraceWrite)

                ExecTime = DateTime.Now

                ' The subquery finds the latest spl_last_date for this equipment and item. The
                ' outer conditions repeat both filters, so rows of other equipment sharing that
                ' timestamp are excluded. Example: rows at 10:00 and 12:00 leave only the 12:00
                ' rows; ties on that time return several rows and the loop keeps the last.
                sqlCommand = "SELECT * FROM spl_view WHERE spl_last_date IN (SELECT MAX(spl_last_date) FROM spl_view WHERE id_equipamento = @idEquipamento AND spl_id_item = @supplyItemID)" & " AND id_equipamento = @idEquipamento AND spl_id_item = @supplyItemID"

                command = New MySqlCommand(sqlCommand, conn)
                ' Each named parameter is added once and serves both places it appears in the
                ' statement.
                command.Parameters.AddWithValue("@supplyItemID", SuprimentoItemID)
                command.Parameters.AddWithValue("@idEquipamento", EquipamentoID)

                DataReader = command.ExecuteReader

                If DataReader.HasRows Then

                    While DataReader.Read

                        Spl_Control_ID = DataReader("spl_control_id").ToString
                        Spl_Serial = DataReader("spl_serial").ToString
                        Spl_First_Date = DataReader("spl_first_date").ToString
                        Spl_Last_Date = DataReader("spl_last_date").ToString
                        Spl_First_Count = DataReader("spl_first_count").ToString
                        Spl_Last_Count = DataReader("spl_last_count").ToString
                        Spl_Coverage = DataReader("spl_coverage").ToString
                        Spl_Date_End = DataReader("spl_date_end").ToString
                        Spl_Level_In = DataReader("spl_level_in").ToString
                        Spl_Level = DataReader("spl_level").ToString
                        Spl_Printed_Pages = DataReader("spl_printed_pages").ToString

                    End While

                    ' Parear marks that spl_view provided a row to seed a new baseline; the insert
                    ' further down runs only for this value.
                    Acao = "Parear"

                Else

                    ' With neither table holding data, nothing is inserted and the value log is
                    ' skipped.
                    Acao = "Primeiro Registro"

                End If

                DataReader.Close()

            End If

            ' Runs only when a baseline row was found; its stored item is compared with the item
            ' passed in.
            If NoOldSplCompare.Equals(False) Then

                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Validando se houve mudança no material atribuido em relação ao ultimo registro em spl_compare", TraceWrite)

                ' Example: a baseline stored with item 12 and a call with SuprimentoItemID 15
                ' differ, so the baseline row OldSplCompareId is repointed to 15. When the two ids
                ' match, the whole block is skipped.
                If OldSplCompareIdItem <> SuprimentoItemID Then

                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "***", TraceWrite)
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Foi detectado mudança de material atribuido!", TraceWrite)
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "SPL_ID_ITEM antigo: " & OldSplCompareIdItem, TraceWrite)
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "SPL_ID_ITEM novo: " & SuprimentoItemID, TraceWrite)

                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Atualizando SPL_ITEM ID em spl_compare...", TraceWrite)

                    ' Filtering on both the row id and the equipment limits the change to the
                    ' baseline just read; the affected count is only logged.
                    sqlCommand = "UPDATE spl_compare SET spl_id_item=@supplyItemID WHERE id=@Id AND id_equipamento=@idEquipamento"

                    command = New MySqlCommand(sqlCommand, conn)
                    command.Parameters.AddWithValue("@supplyItemID", SuprimentoItemID)
                    command.Parameters.AddWithValue("@idEquipamento", EquipamentoID)
                    command.Parameters.AddWithValue("@Id", OldSplCompareId)

                    Dim RowsAffected As Integer = command.ExecuteNonQuery()

                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Registros atualizados em spl_compare: " & RowsAffected, TraceWrite)

                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Atualizando SPL_ITEM ID no registro mais recente em spl_view...", TraceWrite)

                    Dim OldIdItem As Integer = 0

                    ' Finds the newest spl_view row that still carries the old item, because
                    ' OldSplCompareIdItem rather than the new item is bound to supplyItemID.
                    sqlCommand = "SELECT id FROM spl_view WHERE id_equipamento=@idEquipamento and spl_id_item=@supplyItemID ORDER BY spl_last_date DESC LIMIT 1"

                    command = New MySqlCommand(sqlCommand, conn)
                    command.Parameters.AddWithValue("@supplyItemID", OldSplCompareIdItem)
                    command.Parameters.AddWithValue("@idEquipamento", EquipamentoID)

                    DataReader = command.ExecuteReader

                    If DataReader.HasRows Then

                        While DataReader.Read()

                            ' Same implicit text-to-Integer conversion as above. OldIdItem stays 0
                            ' when nothing matches, and that value selects the second message
                            ' below.
                            OldIdItem = DataReader("id").ToString

                        End While

                    End If

                    DataReader.Close()

                    If OldIdItem > 0 Then

                        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "O ID " & OldIdItem & " será atualizado...", TraceWrite)

                    Else

                        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Não há registros anteriores na spl_view para esta leitura", TraceWrite)

                    End If

                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "***", TraceWrite)

                End If

            End If

            ' Inserts a new spl_compare row from the values loaded out of spl_view. It is keyed by
            ' the passed equipment and item plus the class-level ClienteID, SuprimentoTipoID and
            ' SupplyColor, so a later call with the same equipment, type and color finds it in the
            ' first query.
            If Acao.Equals("Parear") Then

                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Atualizando spl_compare com base no ultimo registro da spl_view", TraceWrite)

                'spl_compare - (id_cliente, spl_id_item, spl_id_tipo, spl_control_id, id_equipamento, spl_serial, spl_first_date, spl_last_date, spl_first_count, spl_last_count, spl_coverage, spl_date_end, spl_level_in, spl_level, spl_printed_pages)
                sqlCommand = "INSERT INTO spl_compare (id_cliente, spl_control_id, id_equipamento, spl_serial, spl_first_date, " & "spl_last_date, spl_first_count, spl_last_count, spl_coverage, spl_date_end, spl_level_in, spl_level, spl_printed_pages, " & "spl_id_item, spl_id_tipo, spl_color) VALUES (@ClienteID, @Spl_Control_ID, @EquipamentoID, @Spl_Serial, @Spl_First_Date, " & "@Spl_Last_Date, @Spl_First_Count, @Spl_Last_Count, @Spl_Coverage, @Spl_Date_End, @Spl_Level_In, @Spl_Level, @Spl_Printed_Pages, " & "@SuprimentoItemID, @SuprimentoTipoID, @SupplyColor)"

                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@SuprimentoItemID", SuprimentoItemID)
                command.Parameters.AddWithValue("@EquipamentoID", EquipamentoID)
                command.Parameters.AddWithValue("@ClienteID", ClienteID)
                command.Parameters.AddWithValue("@Spl_Control_ID", Spl_Control_ID)
                command.Parameters.AddWithValue("@Spl_Serial", Spl_Serial)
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

                command.ExecuteNonQuery()

                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "spl_compare atualizado!", TraceWrite)

            End If

            ' The loaded values are logged in both the baseline path, where Acao is empty, and the
            ' Parear path.
            If Acao <> "Primeiro Registro" Then

                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Spl_Control_ID: " & Spl_Control_ID, TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Spl_Serial: " & Spl_Serial, TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Spl_First_Date: " & Format(Spl_First_Date, "yyyy-MM-dd HH:mm:ss"), TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Spl_Last_Date: " & Format(Spl_Last_Date, "yyyy-MM-dd HH:mm:ss"), TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Spl_First_Count: " & Spl_First_Count, TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Spl_Last_Count: " & Spl_Last_Count, TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Spl_Coverage: " & Spl_Coverage, TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Spl_Date_End: " & Format(Spl_Date_End, "yyyy-MM-dd HH:mm:ss"), TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Spl_Level_In: " & Spl_Level_In, TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Spl_Level: " & Spl_Level, TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Spl_Printed_Pages: " & Spl_Printed_Pages, TraceWrite)

            End If

            ' Tempo_Exec receives the start time; its result is only written to the trace.
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Tempo gasto nesta etapa: " & Tempo_Exec(ExecTime), TraceWrite)

            ' True means the steps ran, not that a baseline was found; which case applied is
            ' recorded in Acao.
            Return True

        Catch ex As Exception

            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Falha em Valida_Ultima_Leitura_Banco", True)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, ex.Message, True)
            ' A failure while reading can leave the reader open. Closing it here keeps the shared
            ' connection usable for the next command.
            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close()
            Return False

        End Try

    End Function

#End Region

#Region "Valida_Ultima_Leitura_Banco"

    ''' <summary>
    ''' Performs the same lookup and seeding as Valida_Ultima_Leitura_Banco_ but skips the item
    ''' check, so a baseline row is used as found even when its spl_id_item differs from
    ''' SuprimentoItemID. For two Revenda values, the first query is also written to a separate _SQL
    ''' trace.
    ''' </summary>
    Public Function Valida_Ultima_Leitura_Banco(ByVal SuprimentoItemID As Integer, EquipamentoID As Integer) As Boolean

        Acao = String.Empty

        Try

            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "", TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Buscando ultimo registro deste suprimento...", TraceWrite)

            Dim ExecTime As DateTime = DateTime.Now

            Dim sqlCommand As String = "SELECT * FROM spl_compare WHERE id_equipamento=@EquipamentoID AND spl_id_tipo=@SuprimentoTipoID AND spl_color=@SupplyColor"

            command = New MySqlCommand(sqlCommand, conn)
            command.CommandTimeout = 80
            command.Parameters.AddWithValue("@SuprimentoTipoID", SuprimentoTipoID)
            command.Parameters.AddWithValue("@EquipamentoID", EquipamentoID)
            command.Parameters.AddWithValue("@SupplyColor", SupplyColor)

            ' Revenda is uppercased before the comparison, so any casing of the two names turns on
            ' the extra trace. A Revenda of Nothing throws here and ends in the Catch.
            If Revenda.ToUpper.Equals("DORLATIX") = True Or Revenda.ToUpper.Equals("RALRETO") = True Then
                ' The values are concatenated into this text only for the log; the command that
                ' actually runs still uses bound parameters.
                Trace.TraceLog("TorneRoSupplyService_" & Revenda & "_SQL", "SELECT * FROM spl_compare WHERE id_equipamento=" & EquipamentoID & " AND spl_id_tipo=" & SuprimentoTipoID & " AND spl_color=" & SupplyColor, True)
            End If

            Dim NoOldSplCompare As Boolean = False

            DataReader = command.ExecuteReader

            ' With a baseline present, Acao stays empty, so no insert happens and only the value
            ' log runs.
            If DataReader.HasRows Then

                While DataReader.Read

                    Spl_Control_ID = DataReader("spl_control_id").ToString
                    Spl_Serial = DataReader("spl_serial").ToString
                    Spl_First_Date = DataReader("spl_first_date").ToString
                    Spl_Last_Date = DataReader("spl_last_date").ToString
                    Spl_First_Count = DataReader("spl_first_count").ToString
                    Spl_Last_Count = DataReader("spl_last_count").ToString
                    Spl_Coverage = DataReader("spl_coverage").ToString
                    Spl_Date_End = DataReader("spl_date_end").ToString
                    Spl_Level_In = DataReader("spl_level_in").ToString
                    Spl_Level = DataReader("spl_level").ToString
                    Spl_Printed_Pages = DataReader("spl_printed_pages").ToString

                End While

            Else

                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Sem registros na spl_compare", TraceWrite)

                NoOldSplCompare = True

            End If

            DataReader.Close()

            If NoOldSplCompare.Equals(True) Then

                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Buscando ultimo registro deste suprimento na spl_view", TraceWrite)

                ExecTime = DateTime.Now

                ' Same newest-row lookup as in the variant above: latest spl_last_date for this
                ' equipment and item, with ties leaving the last row read.
                sqlCommand = "SELECT * FROM spl_view WHERE spl_last_date IN (SELECT MAX(spl_last_date) FROM spl_view WHERE id_equipamento = @idEquipamento AND spl_id_item = @supplyItemID)" & " AND id_equipamento = @idEquipamento AND spl_id_item = @supplyItemID"

                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@supplyItemID", SuprimentoItemID)
                command.Parameters.AddWithValue("@idEquipamento", EquipamentoID)

                DataReader = command.ExecuteReader

                If DataReader.HasRows Then

                    While DataReader.Read

                        Spl_Control_ID = DataReader("spl_control_id").ToString
                        Spl_Serial = DataReader("spl_serial").ToString
                        Spl_First_Date = DataReader("spl_first_date").ToString
                        Spl_Last_Date = DataReader("spl_last_date").ToString
                        Spl_First_Count = DataReader("spl_first_count").ToString
                        Spl_Last_Count = DataReader("spl_last_count").ToString
                        Spl_Coverage = DataReader("spl_coverage").ToString
                        Spl_Date_End = DataReader("spl_date_end").ToString
                        Spl_Level_In = DataReader("spl_level_in").ToString
                        Spl_Level = DataReader("spl_level").ToString
                        Spl_Printed_Pages = DataReader("spl_printed_pages").ToString

                    End While

                    Acao = "Parear"

                Else

                    Acao = "Primeiro Registro"

                End If

                DataReader.Close()

            End If

            ' Mirrors the insert above, including the class-level ClienteID, SuprimentoTipoID and
            ' SupplyColor used as keys.
            If Acao.Equals("Parear") Then

                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Atualizando spl_compare com base no ultimo registro da spl_view", TraceWrite)

                'spl_compare - (id_cliente, spl_id_item, spl_id_tipo, spl_control_id, id_equipamento, spl_serial, spl_first_date, spl_last_date, spl_first_count, spl_last_count, spl_coverage, spl_date_end, spl_level_in, spl_level, spl_printed_pages)
                sqlCommand = "INSERT INTO spl_compare (id_cliente, spl_control_id, id_equipamento, spl_serial, spl_first_date, " & "spl_last_date, spl_first_count, spl_last_count, spl_coverage, spl_date_end, spl_level_in, spl_level, spl_printed_pages, " & "spl_id_item, spl_id_tipo, spl_color) VALUES (@ClienteID, @Spl_Control_ID, @EquipamentoID, @Spl_Serial, @Spl_First_Date, " & "@Spl_Last_Date, @Spl_First_Count, @Spl_Last_Count, @Spl_Coverage, @Spl_Date_End, @Spl_Level_In, @Spl_Level, @Spl_Printed_Pages, " & "@SuprimentoItemID, @SuprimentoTipoID, @SupplyColor)"

                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@SuprimentoItemID", SuprimentoItemID)
                command.Parameters.AddWithValue("@EquipamentoID", EquipamentoID)
                command.Parameters.AddWithValue("@ClienteID", ClienteID)
                command.Parameters.AddWithValue("@Spl_Control_ID", Spl_Control_ID)
                command.Parameters.AddWithValue("@Spl_Serial", Spl_Serial)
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

                command.ExecuteNonQuery()

                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "spl_compare atualizado!", TraceWrite)

            End If

            If Acao <> "Primeiro Registro" Then

                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Spl_Control_ID: " & Spl_Control_ID, TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Spl_Serial: " & Spl_Serial, TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Spl_First_Date: " & Format(Spl_First_Date, "yyyy-MM-dd HH:mm:ss"), TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Spl_Last_Date: " & Format(Spl_Last_Date, "yyyy-MM-dd HH:mm:ss"), TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Spl_First_Count: " & Spl_First_Count, TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Spl_Last_Count: " & Spl_Last_Count, TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Spl_Coverage: " & Spl_Coverage, TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Spl_Date_End: " & Format(Spl_Date_End, "yyyy-MM-dd HH:mm:ss"), TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Spl_Level_In: " & Spl_Level_In, TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Spl_Level: " & Spl_Level, TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Spl_Printed_Pages: " & Spl_Printed_Pages, TraceWrite)

            End If

            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Tempo gasto nesta etapa: " & Tempo_Exec(ExecTime), TraceWrite)

            Return True

        Catch ex As Exception

            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Falha em Valida_Ultima_Leitura_Banco", True)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, ex.Message, True)
            ' Closing a reader left open by the failure keeps conn usable for the next command.
            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close()
            Return False

        End Try

    End Function

#End Region

#Region "Atualiza_Spl_Compare"

    ''' <summary>
    ''' Overwrites every spl_compare row for the given equipment, type and color with the passed
    ''' values. The parameters share names with class members used by the validation functions, so
    ''' inside this function those names mean the arguments, and the members are neither read nor
    ''' changed. Returns True even when no row matched, because the affected count is not checked,
    ''' and False only after a logged exception.
    ''' </summary>
    Public Function Atualiza_Spl_Compare(ByVal ClienteID As Integer,
                                         ByVal Spl_Control_ID As Integer,
                                         ByVal EquipamentoID As Integer,
                                         ByVal SupplySerial As String,
                                         ByVal Spl_First_Date As DateTime,
                                         ByVal Spl_Last_Date As DateTime,
                                         ByVal Spl_First_Count As Integer,
                                         ByVal Spl_Last_Count As Integer,
                                         ByVal Spl_Coverage As Double,
                                         ByVal Spl_Date_End As DateTime,
                                         ByVal Spl_Level_In As Integer,
                                         ByVal Spl_Level As Integer,
                                         ByVal Spl_Printed_Pages As Integer,
                                         ByVal Spl_ID_Item As Integer,
                                         ByVal SuprimentoTipoID As Integer,
                                         ByVal SupplyColor As String) As Boolean

        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "", TraceWrite)
        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Atualizando tabela spl_compare...", TraceWrite)

        Try

            ' sqlCommand is not declared in this function, so it refers to a member in class
            ' scope, unlike the locals of the same name above. The equipment, type and color are
            ' set to the values used in the WHERE clause, so they stay as they were.
            sqlCommand = "UPDATE spl_compare " &
                "SET id_cliente=@ClienteID, " &
                "spl_control_id=@Spl_Control_ID, " &
                "id_equipamento=@EquipamentoID, " &
                "spl_serial=@Spl_Serial, " &
                "spl_first_date=@Spl_First_Date, " &
                "spl_last_date=@Spl_Last_Date, " &
                "spl_first_count=@Spl_First_Count, " &
                "spl_last_count=@Spl_Last_Count, " &
                "spl_coverage=@Spl_Coverage, " &
                "spl_date_end=@Spl_Date_End, " &
                "spl_level_in=@Spl_Level_In, " &
                "spl_level=@Spl_Level, " &
                "spl_printed_pages=@Spl_Printed_Pages, " &
                "spl_id_item=@SuprimentoItemID, " &
                "spl_id_tipo=@SupplyType, " &
                "spl_color=@SupplyColor " &
                "WHERE id_equipamento=@EquipamentoID AND spl_id_tipo=@SupplyType AND spl_color=@SupplyColor"

            ' No CommandTimeout is set here, so this command keeps the default.
            command = New MySqlCommand(sqlCommand, conn)
            command.Parameters.AddWithValue("@ClienteID", ClienteID)
            command.Parameters.AddWithValue("@Spl_Control_ID", Spl_Control_ID)
            command.Parameters.AddWithValue("@EquipamentoID", EquipamentoID)
            command.Parameters.AddWithValue("@Spl_Serial", SupplySerial)
            ' Dates go in as DateTime and coverage as Double, so AddWithValue sends typed values
            ' rather than text.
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
            command.Parameters.AddWithValue("@SupplyType", SuprimentoTipoID)
            command.Parameters.AddWithValue("@SupplyColor", SupplyColor)

            command.ExecuteNonQuery()

            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Registro atualizado!", TraceWrite)

            Return True

        Catch ex As Exception
            ' No reader is opened in this function, so the Catch only logs the failure and returns
            ' False.
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Falha ao atualizar registro de suprimento em spl_compare 'Atualiza_Spl_Compare()'", True)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, ex.Message, True)
            Return False

        End Try

    End Function

#End Region

End Class
