' Keeps supply-replacement records and forecasts for the service. One member rewrites the newest
' spl_view row of an equipment/item pair, two insert rows into spl_change, one projects when the
' current supply runs out, and two estimate print coverage in percent. All database members reuse
' the shared conn, command, sqlCommand and DataReader fields, so they must run one at a time on
' that one connection, and each reassigns command before use. Coverage and end-date math share one
' scale: remaining volume times 0.05 gives usable amount, and coverage is a percent, so
' Data_Termino divides Cobertura by 100. Failures inside each Try block are logged under the
' Revenda log name and turned into fallback return values.
Imports MySql.Data.MySqlClient
Imports System.IO.Ports
Imports System.Timers

Partial Public Class DorreLio
    Inherits System.ServiceProcess.ServiceBase

    ' Instanciando componentes uteis

    ' Instanciando variaveis e tabelas de tabela

    Public Function Ultima_Leitura_SplView_Bkp(SuprimentoItemID As Integer, EquipamentoID As Integer, Spl_Last_Date As Date, Spl_Last_Count As Integer, Spl_Coverage As Double, Spl_Date_End As Date, Spl_Printed_Pages As Integer) As Integer
        ' Returns the id of the updated row, 0 when no spl_view row exists for the pair (nothing
        ' is updated), or -1 when any step throws. Callers can therefore tell "no history" apart
        ' from "database failure" by the sign.
        Dim LastID As Integer
        Try
            Dim ID As Integer = 0
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Buscando ultimo ID de registro deste suprimento na spl_view para registro de troca", TraceWrite)

            ' Start time for Tempo_Exec, which reports the elapsed time in the final log line.
            Dim timer_proc As Date = Date.Now

            ' The subquery finds the latest spl_last_date for the pair. The outer filter repeats
            ' the pair so that rows of other equipment sharing that timestamp are excluded. Each
            ' placeholder appears twice but is bound once.
            sqlCommand = "SELECT * FROM spl_view WHERE spl_last_date IN (SELECT MAX(spl_last_date) FROM spl_view WHERE id_equipamento = @idEquipamento AND spl_id_item = @supplyItemID) AND id_equipamento = @idEquipamento AND spl_id_item = @supplyItemID"
            command = New MySqlCommand(sqlCommand, conn)

            command.Parameters.AddWithValue("@supplyItemID", SuprimentoItemID)
            command.Parameters.AddWithValue("@idEquipamento", EquipamentoID)
            DataReader = command.ExecuteReader()
            If DataReader.HasRows Then
                ' If several rows tie on the latest date, the loop keeps overwriting ID, so the
                ' last row read wins; the id text is converted implicitly to Integer.
                While DataReader.Read()
                    ID = DataReader.Item("id").ToString
                End While
            End If
            ' The reader must be closed before the UPDATE below runs, because a MySQL connection
            ' rejects a second command while a reader is still open on it.
            DataReader.Close()

            ' Atualizando contador, data zero e coberturano item maxID
            If ID > 0 Then

                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Atualizando ultimo ID de registro deste suprimento na spl_view para registro de troca", TraceWrite)

                ' Only the row found above is changed, keyed by its primary id, and only these
                ' five columns are overwritten.
                sqlCommand = "UPDATE spl_view SET spl_last_date=@LastDate, spl_last_count=@LastCount, spl_coverage=@Cover, spl_date_end=@DateEnd, spl_printed_pages=@Pages WHERE id=@LastID"

                command = New MySqlCommand(sqlCommand, conn)

                command.Parameters.AddWithValue("@LastID", ID)
                command.Parameters.AddWithValue("@LastDate", Spl_Last_Date)
                command.Parameters.AddWithValue("@LastCount", Spl_Last_Count)
                command.Parameters.AddWithValue("@Cover", Spl_Coverage)
                command.Parameters.AddWithValue("@DateEnd", Spl_Date_End)
                command.Parameters.AddWithValue("@Pages", Spl_Printed_Pages)
                command.ExecuteNonQuery()

                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Registro ID: " & ID & " atualizado!", TraceWrite)

            End If

            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "ID retornado: " & ID & " (" & Tempo_Exec(timer_proc) & ")", TraceWrite)

            LastID = ID

        Catch ex As Exception
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Falha ao consultar ultimo ID de registro 'Ultima_Leitura_SplView()'", TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, ex.Message, TraceWrite)
            ' -1 is also returned when the row was found but the UPDATE itself failed.
            LastID = -1
        End Try
        Return LastID
    End Function

    ''' <summary>
    ''' Inserts one spl_change row, then runs Validacao_Trocas for the same ChangeID, but only once
    ''' the insert has succeeded. date_change comes from Spl_Data_Leitura_Novo_Material; the
    ''' Spl_Last_Date argument is not used. Logging goes to a separate change log named with Revenda
    ''' upper-cased and is written regardless of TraceWrite.
    ''' </summary>
    Public Function Registra_Troca(ChangeID As Integer, Spl_Last_Date As Date, Origem As String, EstoqueID As Integer, SuprimentoItemID As Integer, Spl_Data_Leitura_Novo_Material As Date) As Boolean
        Dim Registrado As Boolean
        Try

            Trace.TraceLog("TorneRoSupplyService_Registro_Troca_" & Revenda.ToUpper, "Registrando troca em spl_change", True)
            Trace.TraceLog("TorneRoSupplyService_Registro_Troca_" & Revenda.ToUpper, "Change ID: " & ChangeID, True)

            sqlCommand = "INSERT INTO spl_change (id_change, date_change, origem, id_estoque, id_item, pre_debito, pos_debito, date_proc) VALUES (@idChange, @dateChange, @origem, @idEstoque, @idItem, @pre, @pos, @proc)"

            command = New MySqlCommand(sqlCommand, conn)

            command.Parameters.AddWithValue("@idChange", ChangeID)
            command.Parameters.AddWithValue("@dateChange", Spl_Data_Leitura_Novo_Material)
            command.Parameters.AddWithValue("@origem", Origem)
            command.Parameters.AddWithValue("@idEstoque", EstoqueID)
            command.Parameters.AddWithValue("@idItem", SuprimentoItemID)
            ' pre_debito and pos_debito come from the shared PreDebito and PosDebito fields, so
            ' the caller must set them for this change before calling.
            command.Parameters.AddWithValue("@pre", PreDebito)
            command.Parameters.AddWithValue("@pos", PosDebito)
            ' date_proc records when the service processed the change, separate from date_change.
            command.Parameters.AddWithValue("@proc", DateTime.Now)
            command.ExecuteNonQuery()

            Trace.TraceLog("TorneRoSupplyService_Registro_Troca_" & Revenda.ToUpper, "Troca registrada!", True)
            ' Because this call sits inside the Try, an exception from it makes the function
            ' return False even though the spl_change row has already been inserted.
            Validacao_Trocas(ChangeID)

            Registrado = True
        Catch ex As Exception
            Trace.TraceLog("TorneRoSupplyService_Registro_Troca_" & Revenda.ToUpper, "Falha ao registrar troca Registra_Troca()", True)
            Trace.TraceLog("TorneRoSupplyService_Registro_Troca_" & Revenda.ToUpper, ex.Message, True)
            Registrado = False
        End Try
        Return Registrado
    End Function

    ''' <summary>
    ''' Runs the same insert as Registra_Troca, with three differences: date_change is
    ''' Spl_Last_Date, nothing runs after the insert, and success messages use the main log gated by
    ''' TraceWrite. Failures are logged unconditionally. Returns True on success and False on any
    ''' exception.
    ''' </summary>
    Public Function Registra_Troca_2021_01_31(ChangeID As Integer, Spl_Last_Date As Date, Origem As String, EstoqueID As Integer, SuprimentoItemID As Integer) As Boolean
        Dim Registrado As Boolean
        Try

            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Registrando troca em spl_change", TraceWrite)

            sqlCommand = "INSERT INTO spl_change (id_change, date_change, origem, id_estoque, id_item, pre_debito, pos_debito, date_proc) VALUES (@idChange, @dateChange, @origem, @idEstoque, @idItem, @pre, @pos, @proc)"

            command = New MySqlCommand(sqlCommand, conn)

            command.Parameters.AddWithValue("@idChange", ChangeID)
            command.Parameters.AddWithValue("@dateChange", Spl_Last_Date)
            command.Parameters.AddWithValue("@origem", Origem)
            command.Parameters.AddWithValue("@idEstoque", EstoqueID)
            command.Parameters.AddWithValue("@idItem", SuprimentoItemID)
            command.Parameters.AddWithValue("@pre", PreDebito)
            command.Parameters.AddWithValue("@pos", PosDebito)
            command.Parameters.AddWithValue("@proc", DateTime.Now)
            command.ExecuteNonQuery()

            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Troca registrada!", TraceWrite)

            Registrado = True
        Catch ex As Exception
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Falha ao registrar troca Registra_Troca()", True)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, ex.Message, True)
            Registrado = False
        End Try
        Return Registrado
    End Function

    ''' <summary>
    ''' Projects the date the supply will run out from its own print rate. When Media_Historica
    ''' gives a lifetime, that estimate is blended with it using the PesoProd/PesoHist weights. With
    ''' less than one hour in production or no pages printed, it returns Spl_Date_End unchanged. If
    ''' the remaining pages are fewer than one hour's output, it returns one hour after the reading.
    ''' Any exception also returns Spl_Date_End.
    ''' </summary>
    Public Function Data_Termino(Spl_First_Date As Date, Leitura As Date, PaginasImpressas As Integer, SuprimentoVolume As Integer, SupplyLevel As Integer, Cobertura As Double, Spl_Date_End As Date, DeviceID As Integer, SupplyTipo As String, SupplyCor As String) As Date

        Dim DataNova As Date

        Try
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Iniciando calculo de Data de Termino...", TraceWrite)

            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "DataEntrada: " & Format(Spl_First_Date, "yyyy-MM-dd HH:mm:ss"), TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "DataLeitura: " & Format(Leitura, "yyyy-MM-dd HH:mm:ss"), TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Pages Printed: " & PaginasImpressas, TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Level: " & SupplyLevel, TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Cobertura: " & Cobertura, TraceWrite)

            ' Validações Anteriores a execução do calculo da cobertura
            ' Ao menos 1 hora em produção

            ' Driver de producao do suprimento
            ' 1- Separar as horas da DataInicio de producao até a DataLeitura
            Dim Horas_em_Producao As Integer = DateDiff(DateInterval.Hour, Spl_First_Date, Leitura)  ' Horas completas
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Horas em produçao: " & Horas_em_Producao, TraceWrite)
            ' Fetched before the guard below, so it is queried even when the calculation is
            ' skipped. It is used as the number of hours from Spl_First_Date to the end of a
            ' supply.
            Dim Horas_historico As Integer = Media_Historica(DeviceID, SupplyTipo, SupplyCor)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Horas médias (historico) em produçao: " & Horas_historico, TraceWrite)

            ' Both conditions protect the rate division from a zero divisor and from a rate built
            ' on no pages.
            If Horas_em_Producao >= 1 And PaginasImpressas > 0 Then

                ' 2- Verificar a quantidade de paginas por hora em media no periodo que o suprimento analizado e utilizado
                Dim Pages_Per_Hour As Integer = PaginasImpressas / Horas_em_Producao
                ' The division yields a Double that is rounded to Integer with banker's rounding,
                ' so 5 pages in 2 hours gives 2 and 1 page in 3 hours gives 0. The floor of 1
                ' keeps the later division by Pages_Per_Hour from failing.
                If Pages_Per_Hour <= 0 Then
                    Pages_Per_Hour = 1
                End If

                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Paginas por Hora: " & Pages_Per_Hour, TraceWrite)
                ' --------- Pages_Per_Hour explicacao resultado ---------
                ' PaginasImpressas = 5
                ' Horas_em_Producao = 1
                ' Pages_Per_Hour > 5
                ' So imprimi 5 paginas por hora... 
                ' Pages_Per_Hour < 1
                ' Imprimiu 5 paginas em 2 horas, ou seja, 2,5 paginas para cada uma... 
                ' Então MEDIA fica 2,5 páginas por hora...
                ' Durante estas 2 horas este mesmo volume foi consumido...
                ' (Pages_Per_Hour) 5 páginas = 2 horas
                ' (Pages_Per_Hour) 1 pagina = x horas
                ' x horas = 1 * 2 / 5 = 0,4 horas para imprimir uma pagina...
                ' 0,4 horas = 24 minutos para imprimir uma página com base nas ultimas 2 horas e sua media de uso...
                ' --------------------

                ' 3- Verificar, a partir do volume do cartucho e nivel, quantas paginas ainda serão impressas com base na cobertura...
                Dim Supply_Volume As Integer = SuprimentoVolume * (SupplyLevel / 100)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Volume restante: " & Supply_Volume, TraceWrite)

                ' Remaining usable amount is remaining volume times 0.05. For example, volume 1000
                ' at level 50 gives 500, and times 0.05 that is 25.
                Dim Spl_vol_paginas As Double = Supply_Volume * 0.05
                ' Dividing by coverage as a fraction gives pages: 25 / (5 / 100) = 500 pages at
                ' Cobertura 5. A Cobertura of 0 makes the quotient non-finite, its Integer
                ' conversion throws, and the catch returns Spl_Date_End.
                Dim Spl_Pages_Remaining As Integer = Spl_vol_paginas / (Cobertura / 100)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Paginas restantes com cobertura " & Cobertura & ": " & Spl_Pages_Remaining, TraceWrite)

                ' Verificação de requisitos
                ' SSL_Pages_Remaining >= Pages_Per_Hour
                If Spl_Pages_Remaining >= Pages_Per_Hour Then

                    ' 4. Depois verificar, a partir destas paginas, quantas horas serão gastas ao consumir TODO o material (considerando o metodo 2.)
                    Dim Pages_Remaining_Time As Integer = Spl_Pages_Remaining / Pages_Per_Hour
                    ' Continuing the example, 500 pages at 10 pages per hour gives 50 hours, so
                    ' this estimate is the reading time plus 50 hours. It stays the result when no
                    ' historical average exists.
                    DataNova = DateAdd(DateInterval.Hour, Pages_Remaining_Time, Leitura)
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Horas Restantes: " & Pages_Remaining_Time, TraceWrite)
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Paginas restantes: " & Spl_Pages_Remaining, TraceWrite)
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Paginas/Hora: " & Pages_Per_Hour, TraceWrite)
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Data estimada para o fim com base no consumo deste material individualmente: " & Format(DataNova, "yyyy-MM-dd HH:mm:ss") & " . Horas restantes: " & Pages_Remaining_Time, TraceWrite)

                    ' Adicionando media historica do equipamento para ponderar o final do material...
                    If Horas_historico > 0 Then
                        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Aplicando calculo de ponderada para estimar final do material. Atual peso = " & PesoProd & " / Historico peso = " & PesoHist, TraceWrite)

                        ' The historical end is Spl_First_Date plus the average lifetime. The
                        ' hours left from the reading to that end are negative when the supply has
                        ' already outlived the average.
                        Dim Data_fim_historica As Date = DateAdd(DateInterval.Hour, Horas_historico, Spl_First_Date)
                        Dim Horas_Restantes_historica As Integer = DateDiff(DateInterval.Hour, Leitura, Data_fim_historica)
                        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Pelo histórico, este material termina em: " & Format(Data_fim_historica, "yyyy-MM-dd HH:mm:ss") & " . Horas restantes: " & Horas_Restantes_historica, TraceWrite)

                        ' Takes a weighted average of both remaining-hour figures, rounded to
                        ' Integer. With 50 own hours, 30 historical hours and equal weights, it
                        ' gives (50 + 30) / 2 = 40 hours.
                        Dim Horas_medias As Integer = (Pages_Remaining_Time * PesoProd + Horas_Restantes_historica * PesoHist) / (PesoProd + PesoHist)
                        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Total de horas para o fim pela ponderada: " & Horas_medias, TraceWrite)

                        DataNova = DateAdd(DateInterval.Hour, Horas_medias, Leitura)

                        ' A negative weighted result, caused by a large negative historical
                        ' remainder, would put the end before the reading, so the own-rate
                        ' estimate replaces it.
                        If DataNova < Leitura Then
                            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Previsão ponderada ficou menor que a data da propria leitura. Ficará apenas com a previsão do material atual.", TraceWrite)

                            DataNova = DateAdd(DateInterval.Hour, Pages_Remaining_Time, Leitura)
                        End If
                    Else
                        ' 4. Depois verificar, a partir destas paginas, quantas horas serão gastas ao consumir TODO o material (considerando o metodo 2.)
                        DataNova = DateAdd(DateInterval.Hour, Pages_Remaining_Time, Leitura)
                    End If

                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Nova Data FInal: " & Format(DataNova, "yyyy-MM-dd HH:mm:ss"), TraceWrite)
                Else
                    ' Todos os requisitos não foram atendidos - Retornando dados sem atualização
                    DataNova = DateAdd(DateInterval.Hour, 1, Leitura)
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Pré-requisitos não alcançados para efetuar o calculo. (Paginas restantes < Paginas/Hora)", TraceWrite)
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Paginas restantes: " & Spl_Pages_Remaining, TraceWrite)
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Paginas/Hora: " & Pages_Per_Hour, TraceWrite)
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Data estimada para o fim: " & DataNova, TraceWrite)
                End If

            Else
                ' Todos os requisitos não foram atendidos - Retornando dados sem atualização
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Pré-requisitos não alcançados para efetuar o calculo", TraceWrite)
                DataNova = Spl_Date_End
            End If

            Data_Termino = DataNova
        Catch ex As Exception
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Falha ao processar Data de Termino", TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, ex.Message, TraceWrite)
            Data_Termino = Spl_Date_End
        End Try

    End Function

    ''' <summary>
    ''' Estimates coverage in percent by comparing how far the level dropped since Spl_Level_In with
    ''' how many pages were counted since Spl_First_Count. It returns 5 when there was no drop, no
    ''' new pages, or an error, and caps the result at 100. Example: volume 1000 gives 10 per level
    ''' point; a drop from 80 to 60 uses 200, times 0.05 is 10, and over 400 pages that is 10 / 400
    ''' * 100 = 2.5.
    ''' </summary>
    Public Function Cobertura_Old(SuprimentoVolume As Integer, Spl_Level_In As Integer, SupplyLevel As Integer, Spl_First_Count As Integer, SupplyPageCounter As Integer) As Double

        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Calculando Área de Cobertura...", TraceWrite)
        ' A reported level of 0 or below is clamped to 1, so a fully emptied supply counts its
        ' drop from Spl_Level_In as one point smaller.
        If SupplyLevel <= 0 Then
            SupplyLevel = 1
        End If
        Dim CoverageArea As Double
        Try
            If (Spl_Level_In - SupplyLevel) > 0 And (SupplyPageCounter - Spl_First_Count) > 0 Then

                ' Existe uma demanda para produzir. Quanto de cobertura tive entre o nivel inicial e o atual e como se espaçou em paginas...

                Dim Supply_Mililiters_Per_Level As Integer = SuprimentoVolume / 100
                ' The per-level volume above is rounded to Integer, so a volume of 250 gives 2 per
                ' point (2.5 rounds to even). Cobertura keeps the fraction instead.
                Dim Supply_Volume_Used_Mililiters As Integer = Supply_Mililiters_Per_Level * (Spl_Level_In - SupplyLevel)
                Dim Supply_Volume_Used_In_Grams As Double = Supply_Volume_Used_Mililiters * 0.05
                CoverageArea = ((Supply_Volume_Used_In_Grams) / (SupplyPageCounter - Spl_First_Count)) * 100
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Área de Cobertura: " & CoverageArea, TraceWrite)
            Else
                ' Não houve consumo entre a primeira leitura e a ultima leitura do suprimento. Retornando nivel padrão
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Requisitos minimos de uso ainda nao atingidos. Retornando padrão de 5%", TraceWrite)
                CoverageArea = 5
            End If
        Catch ex As Exception
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Erro no calculo de area. Retornando padrão de 5%", TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, ex.Message, TraceWrite)
            CoverageArea = 5
        End Try

        ' Values above 100 arise when a large drop spans few pages: volume 1000 with a 20-point
        ' drop over 5 pages gives 10 / 5 * 100 = 200, which is capped to 100.
        If CoverageArea > 100 Then
            CoverageArea = 100
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Área de Cobertura ajustado para o teto de " & CoverageArea, TraceWrite)
        End If

        Cobertura_Old = CoverageArea

    End Function
    ''' <summary>
    ''' Uses the same formula as Cobertura_Old, with three differences: the fallback is
    ''' Cobertura_Historica's value instead of a fixed 5, the per-level volume is kept as a Double,
    ''' and the calculation is skipped when the level equals Nivel_Anterior's value. The history and
    ''' previous-level lookups run outside the Try, so errors raised there are not caught in this
    ''' function.
    ''' </summary>
    Public Function Cobertura(SuprimentoVolume As Integer, Spl_Level_In As Integer, SupplyLevel As Integer, Spl_First_Count As Integer, SupplyPageCounter As Integer, DeviceID As Integer, SupplyTipo As String, SupplyColor As String) As Double

        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Calculando Área de Cobertura...", TraceWrite)
        Dim CoverageArea As Double = Cobertura_Historica(DeviceID, SupplyTipo, SupplyColor)
        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Cobertura Histórica: " & CoverageArea, TraceWrite)

        Dim OldLevel As Integer = Nivel_Anterior(DeviceID, SupplyTipo, SupplyColor)

        ' The clamp runs before the comparison with OldLevel, so a reading of 0 is compared as 1.
        If SupplyLevel < 1 Then
            SupplyLevel = 1
        End If

        Try
            If (Spl_Level_In - SupplyLevel) > 0 And (SupplyPageCounter - Spl_First_Count) > 0 Then

                ' Existe uma demanda para produzir. Quanto de cobertura tive entre o nivel inicial e o atual e como se espaçou em paginas...
                If OldLevel.Equals(SupplyLevel) Then
                    ' This early Return leaves before the 100 cap below, so an unchanged level
                    ' returns the historical value as it is.
                    Return CoverageArea
                Else

                    ' Kept as a Double, so a volume of 250 gives 2.5 per point and no precision is
                    ' lost before the coverage division.
                    Dim Supply_Mililiters_Per_Level As Double = SuprimentoVolume / 100
                    Dim Supply_Volume_Used_Mililiters As Double = Supply_Mililiters_Per_Level * (Spl_Level_In - SupplyLevel)
                    Dim Supply_Volume_Used_In_Grams As Double = Supply_Volume_Used_Mililiters * 0.05
                    CoverageArea = ((Supply_Volume_Used_In_Grams) / (SupplyPageCounter - Spl_First_Count)) * 100
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Área de Cobertura: " & CoverageArea, TraceWrite)
                End If
            Else
                ' Não houve consumo entre a primeira leitura e a ultima leitura do suprimento. Retornando nivel padrão ou o ultimo valor de cobertura calculado

                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Requisitos minimos de uso ainda nao atingidos. Retornando padrão de 5% ou valor de média historica.", TraceWrite)

            End If
        Catch ex As Exception
            ' CoverageArea is not reset here, so the historical value is returned on error.
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Erro no calculo de area. Retornando padrão de 5% ou valor de média historica", TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, ex.Message, TraceWrite)
        End Try

        ' On the paths that reach it, the cap applies to both the historical fallback and the
        ' computed value.
        If CoverageArea > 100 Then
            CoverageArea = 100
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Área de Cobertura ajustado para o teto de " & CoverageArea, TraceWrite)
        End If

        Cobertura = CoverageArea

    End Function

End Class
