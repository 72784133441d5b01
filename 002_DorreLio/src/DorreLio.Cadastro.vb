' Checks a device reading against the registration tables in MySQL and manages the stock and id
' records that follow from it. Valida_Cadastro_Equipamento loads equipment, stock, model and
' client ids into class fields. Valida_Cadastro_Suprimento then uses ModeloID, ClienteID,
' SupplyType and SupplyColor to resolve the consumable item, and deletes the reading file when
' none is found. Debita_Estoque takes one unit from a stock row and keeps that row in SplEstoqueID
' so Estorna_Estoque can return it, while Set_Item_Life_ID reserves a random id in spl_control_id.
' All methods share conn, command, sqlCommand and DataReader, so calls must not overlap, and on
' the normal path each reader is closed before the next query.
Imports System.ServiceProcess
Imports System.Security.Cryptography
Imports System.Configuration.Assemblies
Imports MySql.Data.MySqlClient

Partial Public Class DorreLio
    Inherits ServiceBase

    ''' <summary>
    ''' Fills the equipment and client fields for one serial and client name, and returns True
    ''' whenever the query ran, even if it found nothing. Callers must check EquipamentoID or
    ''' ClienteID for 0 to tell a missing registration apart from a match. It returns False only
    ''' when the query or a field conversion throws.
    ''' </summary>
    Public Function Valida_Cadastro_Equipamento(DeviceSerial As String, Cliente As String) As Boolean
        ' These are the "not found" sentinels: 0 for the equipment and client ids and -1 for stock
        ' and model. They are set before the query so a run with no rows never keeps the last
        ' device's values. SplVolControl is not reset here.
        EquipamentoID = 0
        EquipamentoStatus = String.Empty
        EstoqueID = -1
        ModeloID = -1
        ClienteID = 0
        ClienteStatus = String.Empty
        ' An empty message writes a blank separator line in this dealer's log.
        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "", TraceWrite)
        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Consultando dados do equipamento e cliente...", TraceWrite)

        Dim Tempo As DateTime = DateTime.Now
        Dim Tempo_Total As String = String.Empty

        Try
            ' The client is matched by name rather than by id, and the implicit join keeps only
            ' equipment rows that belong to that client. A serial registered under another client
            ' therefore returns no rows.
            sqlCommand = "SELECT equipamento.id_equipamento as EquipamentoID, equipamento.ativa as EquipamentoStatus, equipamento.id_estoque as EstoqueID, equipamento.id_modelo as ModeloID, equipamento.volumetria as SplVolControl, cliente.id_cliente as ClienteID, cliente.status as ClienteStatus FROM equipamento, cliente WHERE equipamento.numero_serie=@DeviceSerial AND cliente.nome=@Cliente AND cliente.id_cliente=equipamento.cliente_id_cliente"

            command = New MySqlCommand(sqlCommand, conn)
            ' Both inputs are trimmed, so stray spaces around the serial or the client name still
            ' match.
            command.Parameters.AddWithValue("@DeviceSerial", DeviceSerial.Trim)
            command.Parameters.AddWithValue("@Cliente", Cliente.Trim)

            DataReader = command.ExecuteReader()

            If DataReader.HasRows Then
                ' If several rows match, each one overwrites the fields and the last row read
                ' wins.
                Do While DataReader.Read()
                    EquipamentoID = DataReader("EquipamentoID").ToString
                    EquipamentoStatus = DataReader("EquipamentoStatus").ToString
                    ' Stock and model may legitimately be empty. If the column text cannot be
                    ' converted, for example the empty string from a NULL column, the catch keeps
                    ' the -1 sentinel instead of failing the whole lookup.
                    Try
                        EstoqueID = DataReader("EstoqueID").ToString
                    Catch ex As Exception
                        EstoqueID = -1
                    End Try
                    Try
                        ModeloID = DataReader("ModeloID").ToString
                    Catch ex As Exception
                        ModeloID = -1
                    End Try
                    ' These reads have no local guard, so a bad ClienteID, ClienteStatus or
                    ' SplVolControl sends control to the outer catch and the method returns False.
                    ClienteID = DataReader("ClienteID").ToString
                    ClienteStatus = DataReader("ClienteStatus").ToString
                    SplVolControl = DataReader("SplVolControl").ToString

                Loop
                ' Tempo_Total is only measured when rows came back, so the "no data" path logs an
                ' empty time at the end.
                Tempo_Total = Tempo_Exec(Tempo)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Consulta retornou os seguintes dados:", TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "EquipamentoID: " & EquipamentoID, TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "EquipamentoStatus: " & EquipamentoStatus, TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "EstoqueID: " & EstoqueID, TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "ModeloID: " & ModeloID, TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "ClienteID: " & ClienteID, TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "ClienteStatus: " & ClienteStatus, TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "ControleVolumetria: " & SplVolControl, TraceWrite)
            Else
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Consulta não retornou dados para o serial " & DeviceSerial, TraceWrite)
            End If
            DataReader.Close()
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Tempo gasto nesta etapa: " & Tempo_Total, TraceWrite)
            ' Reached on both the found and not-found paths.
            Return True
        Catch ex As Exception
            ' The fields are reset again because a failure part way through the loop could leave a
            ' mix of values from the new device and the sentinels.
            EquipamentoID = 0
            EquipamentoStatus = String.Empty
            EstoqueID = -1
            ModeloID = -1
            ClienteID = 0
            ClienteStatus = String.Empty
            ' Errors are logged with True instead of TraceWrite, so they are written regardless of
            ' the trace setting.
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Falha ao executar consulta. " & ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resolves the item for the current SupplyType and SupplyColor in three steps: type id, then
    ''' item id from the client exception table or the model default table, then item details. It
    ''' must run after Valida_Cadastro_Equipamento, because it reads ModeloID and ClienteID. It
    ''' returns True once an item id is known, even if its details row is missing.
    ''' </summary>
    Public Function Valida_Cadastro_Suprimento(ArquivoXml As String) As Boolean
        ' All three outputs start at 0 so later "> 0" and Equals(0) tests see only values found in
        ' this call.
        SuprimentoTipoID = 0
        SuprimentoItemID = 0
        SuprimentoVolume = 0
        Try

#Region "Identificação dos dados do suprimento"
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "", TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Obtendo os dados deste Suprimento|Cor: " & SupplyType & "|" & SupplyColor, TraceWrite)

            '--------------------------------------------------
            'Consultando tabela tipo_material pelo SupplyType
            '--------------------------------------------------
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Consultando TIPO...", TraceWrite)
            Dim Tempo As DateTime = DateTime.Now
            Dim Tempo_Total As String = String.Empty
            Dim SqlSuprimento As String
            SqlSuprimento = "SELECT * FROM tipo_material WHERE tipo=@SupplyType"
            command = New MySqlCommand(SqlSuprimento, conn)
            command.Parameters.AddWithValue("@SupplyType", SupplyType)
            ' If several rows share the type, the last id read wins. When no row matches,
            ' SuprimentoTipoID stays 0 and the branch below discards the reading.
            DataReader = command.ExecuteReader()
            If DataReader.HasRows Then
                Do While DataReader.Read
                    SuprimentoTipoID = DataReader("id_tipo_material").ToString
                Loop
                Tempo_Total = Tempo_Exec(Tempo)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "SuprimentoTipoID: " & SuprimentoTipoID & " (" & Tempo_Total & ")", TraceWrite)
            End If
            DataReader.Close()

            '----------------------------------------------------------------------------------
            'Consultando tabela item_padrao_excecao para idenficar o SuprimentoItemID
            '----------------------------------------------------------------------------------
            If SuprimentoTipoID > 0 Then
                ' The exception table is keyed by model, client, type and colour. A match there
                ' takes precedence, because the default lookup below only runs while the id is
                ' still 0.
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Consultando SuprimentoItemID em item_padrao_excecao", TraceWrite)
                Tempo = DateTime.Now
                SqlSuprimento = "SELECT * FROM item_padrao_excecao WHERE id_modelo=@modelID AND id_cliente=@clienteID AND id_tipo_item=@supplyTypeID AND cor=@color"
                command = New MySqlCommand(SqlSuprimento, conn)
                command.Parameters.AddWithValue("@modelID", ModeloID)
                command.Parameters.AddWithValue("@clienteID", ClienteID)
                command.Parameters.AddWithValue("@supplyTypeID", SuprimentoTipoID)
                command.Parameters.AddWithValue("@color", SupplyColor)
                DataReader = command.ExecuteReader()
                ' This time is taken right after ExecuteReader, so it covers executing the query
                ' but not reading the rows, unlike the type lookup.
                Tempo_Total = Tempo_Exec(Tempo)
                If DataReader.HasRows Then
                    Do While DataReader.Read
                        SuprimentoItemID = DataReader("id_item").ToString
                    Loop
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "SuprimentoItemID: " & SuprimentoItemID & " (" & Tempo_Total & ")", TraceWrite)
                End If
                DataReader.Close()

                '----------------------------------------------------------------------
                'Consultando tabela item_padrao para idenficar o SuprimentoItemID
                '----------------------------------------------------------------------
                If SuprimentoItemID.Equals(0) Then '...não encontrado como exceção, bucando como padrão
                    ' Reached only when no client-specific exception exists. The default table
                    ' below ignores the client and matches on model, type and colour alone.
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "SuprimentoItemID não identificado em item_padrao_excecao. (" & Tempo_Total & ")", TraceWrite)
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Consultando SuprimentoItemID em item_padrao", TraceWrite)
                    Tempo = DateTime.Now
                    SqlSuprimento = "SELECT * FROM item_padrao WHERE id_modelo=@modelID AND id_tipo_item=@supplyTypeID AND cor=@color"
                    command = New MySqlCommand(SqlSuprimento, conn)
                    command.Parameters.AddWithValue("@modelID", ModeloID)
                    command.Parameters.AddWithValue("@supplyTypeID", SuprimentoTipoID)
                    command.Parameters.AddWithValue("@color", SupplyColor)
                    DataReader = command.ExecuteReader()
                    Tempo_Total = Tempo_Exec(Tempo)
                    If DataReader.HasRows Then
                        Do While DataReader.Read
                            SuprimentoItemID = DataReader("id_item").ToString
                        Loop
                        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "SuprimentoItemID: " & SuprimentoItemID & " (" & Tempo_Total & ")", TraceWrite)
                    End If
                    DataReader.Close()
                End If

                '----------------------------------------------------------------------------------
                'Contultando os dados do $SuprimentoItemID
                '----------------------------------------------------------------------------------
                If SuprimentoItemID > 0 Then
                    ' Only SuprimentoVolume leaves this block; the Material values are locals that
                    ' are written to the log and then dropped.
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Consultando detalhes do item...", TraceWrite)
                    Dim MaterialCategoria As String = ""
                    Dim MaterialCor As String = ""
                    Dim MaterialPartNumber As String = ""
                    Dim MaterialDescription As String = ""
                    Dim MaterialQualidade As String = ""

                    Tempo = DateTime.Now
                    SqlSuprimento = "SELECT * FROM item WHERE id_item=@itemID"
                    command = New MySqlCommand(SqlSuprimento, conn)
                    command.Parameters.AddWithValue("@itemID", SuprimentoItemID)
                    DataReader = command.ExecuteReader()
                    If DataReader.HasRows Then
                        Do While DataReader.Read
                            ' The item's "capacidade" becomes SuprimentoVolume. If the row is
                            ' missing, SuprimentoVolume stays 0.
                            SuprimentoVolume = DataReader("capacidade").ToString
                            MaterialCategoria = DataReader("material").ToString
                            MaterialCor = DataReader("cor").ToString
                            MaterialPartNumber = DataReader("part_number").ToString
                            MaterialDescription = DataReader("descricao").ToString
                            MaterialQualidade = DataReader("qualidade").ToString
                        Loop
                        Tempo_Total = Tempo_Exec(Tempo)
                        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Dados do SuprimentoItemID: " & SuprimentoItemID & " (" & Tempo_Total & ")", TraceWrite)
                        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "VOLUMETRIA: " & SuprimentoVolume, TraceWrite)
                        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "MATERIAL: " & MaterialCategoria, TraceWrite)
                        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "PARTNUMBER: " & MaterialPartNumber, TraceWrite)
                        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "DESCR: " & MaterialDescription, TraceWrite)
                        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "COR: " & MaterialCor, TraceWrite)
                        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "QUALIDADE: " & MaterialQualidade, TraceWrite)
                    Else
                        ' The method still returns True here, so the stock debit and volume
                        ' control can proceed with the exception and default data already
                        ' resolved.
                        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Não foi localizado os dados do SuprimentoItemID " & SuprimentoItemID, TraceWrite)
                        '...não retornado pois pode ser nescessários os os dados de padrao e exceção para os debitos de estoque e controle de volumetria
                    End If
                    DataReader.Close()
                Else
                    ' With a known type but no item in either table, the reading file is deleted
                    ' so it is not processed again, and the method returns False.
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Item não atribuido. Leitura será descartada.", TraceWrite)
                    Try
                        ' A failed delete is only logged; the method still returns False and the
                        ' file stays on disk.
                        My.Computer.FileSystem.DeleteFile(ArquivoXml)
                        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Leitura descartada.", TraceWrite)
                    Catch ex As Exception
                        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Falha ao descartar leitura. " & ex.Message, TraceWrite)
                    End Try
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Retornado False em Valida_Cadastro_Suprimento", TraceWrite)
                    Return False
                End If
            Else
                ' An unknown supply type discards the reading in the same way as a missing item.
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Tipo não cadastrado. Leitura será descartada.", TraceWrite)
                Try
                    My.Computer.FileSystem.DeleteFile(ArquivoXml)
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Leitura descartada.", TraceWrite)
                Catch ex As Exception
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Falha ao descartar leitura. " & ex.Message, TraceWrite)
                End Try
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Retornado False em Valida_Cadastro_Suprimento", TraceWrite)
                Return False
            End If

#End Region


            ' Only reached when an item id was found, whether or not its details row exists.
            Return True
        Catch ex As Exception
            ' Any query failure lands here and is written to the shared Proc_Error log with the
            ' dealer and type, whichever of the four queries failed. The reading file is not
            ' deleted on this path.
            Trace.TraceLog("TorneRoSupplyService_Proc_Error", "Falha ao consultar ID de tipo de material", True)
            Trace.TraceLog("TorneRoSupplyService_Proc_Error", ex.Message, True)
            Trace.TraceLog("TorneRoSupplyService_Proc_Error", "Revenda: " & Revenda & " | Material: " & SupplyType, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes one unit of the item from the given stock and returns "sim" or "nao". The parameters
    ''' shadow the class fields SuprimentoItemID and EstoqueID. The log file name uses the Cliente
    ''' field, so that field must already be set. The row written stays in SplEstoqueID for
    ''' Estorna_Estoque.
    ''' </summary>
    Public Function Debita_Estoque(SuprimentoItemID As Integer, EstoqueID As Integer) As String

        ' Stays 0 when no stock row matches, which sends the method to the "nao" branch.
        Dim SplEstoqueQtd As Integer
        ' Both are reset so a "nao" result leaves PreDebito and PosDebito at 0. Only a successful
        ' debit sets them to the quantity before and after.
        PosDebito = 0
        PreDebito = 0

        ' The log name uses the Cliente field, not a parameter, so it must be set before this
        ' call.
        Trace.TraceLog("TorneRoSupplyService_" & Revenda & "_" & Cliente, "Executando debito de estoque", TraceWrite)
        Try

            sqlCommand = "SELECT * FROM estoque_suprimento WHERE id_item=@idMaterial AND id_estoque=@idEstoque"
            command = New MySqlCommand(sqlCommand, conn)
            command.Parameters.AddWithValue("@idMaterial", SuprimentoItemID)
            command.Parameters.AddWithValue("@idEstoque", EstoqueID)
            DataReader = command.ExecuteReader()


            If DataReader.HasRows Then
                ' If several rows match the item and stock, the last row's id and quantity are
                ' used.
                Do While DataReader.Read()
                    SplEstoqueID = DataReader("id_estoque_suprimento").ToString
                    SplEstoqueQtd = DataReader("quantidade").ToString
                Loop
            Else
                SplEstoqueQtd = 0
            End If
            DataReader.Close()

            ' Only a positive quantity is debited; zero or a negative balance leaves the row
            ' untouched. For example, a quantidade of 5 gives PreDebito 5, writes 4 to the row and
            ' sets PosDebito to 4.
            If SplEstoqueQtd > 0 Then
                PreDebito = SplEstoqueQtd
                SplEstoqueQtd -= 1
                ' The new balance is computed here from the value read above and written back as
                ' an absolute value, addressed by the row id kept in SplEstoqueID.
                sqlCommand = "UPDATE estoque_suprimento SET quantidade = @Saldo WHERE id_estoque_suprimento = @IdReg"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@IdReg", SplEstoqueID)
                command.Parameters.AddWithValue("@Saldo", SplEstoqueQtd)
                command.ExecuteNonQuery()
                PosDebito = SplEstoqueQtd
                Trace.TraceLog("TorneRoSupplyService_" & Revenda & "_" & Cliente, "Item debitado do estoque", TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda & "_" & Cliente, "Saldo do item no estoque: " & SplEstoqueQtd, TraceWrite)
                Return "sim"
            Else
                Trace.TraceLog("TorneRoSupplyService_" & Revenda & "_" & Cliente, "Item sem estoque!", TraceWrite)
                '...se não houver estoque fica continua a mesma FUNÇÃO
                Return "nao"
            End If

        Catch ex As Exception
            ' Closes a reader left open by a failure during the read, so the next query on the
            ' shared connection can open its own reader.
            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close()
            Trace.TraceLog("TorneRoSupplyService_" & Revenda & "_" & Cliente, "Falha ao executar operaçao de debito em estoque", True)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda & "_" & Cliente, ex.Message, True)
            ' A failure returns the same "nao" as an empty stock, so only the log tells the two
            ' apart.
            Return "nao"
        End Try

    End Function

    ''' <summary>
    ''' Gives back the unit that the last "sim" of Debita_Estoque took from the stock row it wrote.
    ''' </summary>
    Public Sub Estorna_Estoque()
        Try
            ' The increment is done in SQL against the current value, using the row id kept by the
            ' last successful Debita_Estoque. Each call adds one unit, so calling it twice for one
            ' debit returns two units.
            sqlCommand = "UPDATE estoque_suprimento SET quantidade = quantidade + 1 WHERE id_estoque_suprimento = @IdReg"
            command = New MySqlCommand(sqlCommand, conn)
            command.Parameters.AddWithValue("@IdReg", SplEstoqueID)
            command.ExecuteNonQuery()
        Catch ex As Exception
            ' A failure is only logged, and the caller gets no signal that the unit was not
            ' returned.
            Trace.TraceLog("TorneRoSupplyService_" & Revenda & "_" & Cliente, "Falha ao devolver o item ao estoque", True)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda & "_" & Cliente, ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns an id from Random.Next(1000000000, 2000000000), which gives values from 1000000000
    ''' up to 1999999999. The id is checked against spl_control_id and then inserted there, so a
    ''' stored id is not handed out again.
    ''' </summary>
    Public Function Set_Item_Life_ID() As Int32
        Dim Aleatorio As New Random()
        Dim SplID As Int32
        Dim SplBd As Int32
        Dim IDselect As String
        Dim IDinsert As String

        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Gerando ITEM LIFE ID para este suprimento", TraceWrite)

        '...gerando novo ITEM LIFE ID
        Try
            SplID = Aleatorio.Next(1000000000, 2000000000)

            ' SplBd controls the loop: it holds the candidate while a check is still needed and
            ' becomes 0 once the candidate is free. Since every candidate is positive, the lookup
            ' runs at least once.
            SplBd = SplID
            Do While SplBd > 0

                '...consulta se o ID ja existe no banco
                IDselect = "SELECT spl_id FROM spl_control_id WHERE spl_id = @NovoID"
                command = New MySqlCommand(IDselect, conn)
                command.Parameters.AddWithValue("@NovoID", SplID)
                DataReader = command.ExecuteReader()

                If DataReader.HasRows Then
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "ITEM LIFE ID  " & SplID & " já foi usado anteriormente", TraceWrite)
                    ' On a collision a new candidate is drawn and the loop checks it again.
                    SplID = Aleatorio.Next(1000000000, 2000000000)
                    SplBd = SplID
                Else
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "ITEM LIFE ID  " & SplID & " está disponivel", TraceWrite)
                    SplBd = 0
                End If
                DataReader.Close()

            Loop

            '...grava o novo ID no banco. MANTENHA AS LINHAS COMO ESTAO
            IDinsert = "INSERT INTO spl_control_id(spl_id) VALUES (@ItemLifeId)"
            ' Inserting the id reserves it, so later calls see it as used.
            command = New MySqlCommand(IDinsert, conn)
            command.Parameters.AddWithValue("@ItemLifeId", SplID)
            command.ExecuteNonQuery()
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "ITEM LIFE ID  " & SplID & " salvo no banco", TraceWrite)

        Catch ex As Exception
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Falha ao gerar ITEM LIFE ID para este suprimento", True)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, ex.Message, True)
            ' On any database failure a fresh random id is returned without being checked or
            ' stored, so it may repeat an existing id.
            SplID = Aleatorio.Next(1000000000, 2000000000)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Liberando sem consulta o ITEM LIFE ID " & SplID & " para este suprimento", True)
        End Try

        '...liberando para o uso
        Set_Item_Life_ID = SplID

    End Function

End Class
