' Applies supply-level rules to one device reading whose XML file is queued at ArquivoXml, then
' moves discarded reading files aside. Padrao and Xerox take the current reading (SupplyLoad,
' SupplyPageCounter, Leitura) and the stored supply state (Spl_Level, Spl_First_Count,
' Spl_First_Date, Spl_Level_In and others) from class members rather than parameters, so those
' members must hold this reading's values before either is called. Each rule either extends the
' current supply period through a chain of helper calls (Insere_Spl_View, Atualiza_Spl_Compare,
' Atualiza_Suprimento_Prod), each gated on the previous one returning True, or registers a
' replacement and opens a new period. The XML file is deleted only at the end of a successful
' chain, so a failed step leaves it in the queue.
Imports System.ServiceProcess
Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Mail

Partial Public Class DorreLio
    Inherits System.ServiceProcess.ServiceBase

#Region "Declarações"

#End Region


    ''' <summary>
    ''' Has two independent Ifs, not an If/ElseIf. The first records a reading whose level is the
    ''' same or lower. The second either registers a replacement or, in its ElseIf, deletes the file
    ''' of a reading that rose by 1 or 2 points.
    ''' </summary>
    Public Sub Padrao(ArquivoXml As String)

        ' Both inner branches first derive three values for the period that began at
        ' Spl_First_Count and Spl_First_Date: pages printed, coverage and projected end date.
        ' Every write call below then receives these same values.
        If SupplyLoad <= Spl_Level Then
            Dim Coverage As Double
            Dim Data_End As DateTime
            Dim Tot_Printed_Pages As Integer

            ' A counter lower than the period's first count means the device counter went
            ' backwards. The details go to a separate Queda_Contador log per Revenda, which passes
            ' True as the third argument where the other logs pass TraceWrite.
            If SupplyPageCounter < Spl_First_Count Then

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

                ' Example: first count 5000 and reading counter 120 give Spl_First_Count 119 and
                ' Tot_Printed_Pages 1, so the count is never zero or negative. Because these are
                ' class members, the write calls below receive the restarted period.
                Spl_First_Count = SupplyPageCounter - 1
                Tot_Printed_Pages = SupplyPageCounter - Spl_First_Count

                ' On a counter drop, Cobertura and Data_Termino are not called. The coverage and
                ' end date already stored are carried over instead of being computed from a
                ' one-page span.
                Coverage = Spl_Coverage
                Data_End = Spl_Date_End

                Spl_First_Date = Leitura
                Spl_Level_In = SupplyLoad

            Else
                Tot_Printed_Pages = SupplyPageCounter - Spl_First_Count
                ' Coverage is computed from the supply volume, the level drop from Spl_Level_In to
                ' SupplyLoad and the counter span. Example: counters 10000 to 12500 give
                ' Tot_Printed_Pages 2500. The value is rounded to two decimals before it is passed
                ' to Data_Termino and stored.
                Coverage = Math.Round(Cobertura(SuprimentoVolume, Spl_Level_In, SupplyLoad, Spl_First_Count, SupplyPageCounter, EquipamentoID, SupplyType, SupplyColor), 2)
                Data_End = Data_Termino(Spl_First_Date, Leitura, Tot_Printed_Pages, SuprimentoVolume, SupplyLoad, Coverage, Spl_Date_End, EquipamentoID, SupplyType, SupplyColor)
            End If

            ' An unchanged level only updates the existing comparison and production records; no
            ' new view row is inserted.
            If SupplyLoad.Equals(Spl_Level) = True Then

                If Atualiza_Spl_Compare(ClienteID, Spl_Control_ID, EquipamentoID, SupplySerial, Spl_First_Date, Leitura, Spl_First_Count, SupplyPageCounter, Coverage, Data_End, Spl_Level_In, SupplyLoad, Tot_Printed_Pages, SuprimentoItemID, SuprimentoTipoID, SupplyColor).Equals(True) Then

                    If Atualiza_Suprimento_Prod(ClienteID, Spl_Control_ID, EquipamentoID, SupplySerial, Spl_First_Date, Leitura, Spl_First_Count, SupplyPageCounter, Coverage, Data_End, Spl_Level_In, SupplyLoad, Tot_Printed_Pages, SuprimentoItemID, SupplyType, SupplyColor, False).Equals(True) Then

                        Try
                            ' A delete failure is only logged, and the records already written are
                            ' left as they are.
                            My.Computer.FileSystem.DeleteFile(ArquivoXml)
                            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Leitura descartada!", TraceWrite)

                        Catch ex As Exception
                            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Falha ao descartar leitura. " & ex.Message, TraceWrite)

                        End Try
                    End If
                End If

            Else

                ' A lower level adds a view row first. The comparison and production records are
                ' updated only after that insert returns True.
                If Insere_Spl_View(ClienteID, Spl_Control_ID, EquipamentoID, SupplySerial, Spl_First_Date, Leitura, Spl_First_Count, SupplyPageCounter, Coverage, Data_End, Spl_Level_In, SupplyLoad, Tot_Printed_Pages, SuprimentoItemID, SuprimentoTipoID, SupplyColor).Equals(True) Then

                    If Atualiza_Spl_Compare(ClienteID, Spl_Control_ID, EquipamentoID, SupplySerial, Spl_First_Date, Leitura, Spl_First_Count, SupplyPageCounter, Coverage, Data_End, Spl_Level_In, SupplyLoad, Tot_Printed_Pages, SuprimentoItemID, SuprimentoTipoID, SupplyColor).Equals(True) Then

                        If Atualiza_Suprimento_Prod(ClienteID, Spl_Control_ID, EquipamentoID, SupplySerial, Spl_First_Date, Leitura, Spl_First_Count, SupplyPageCounter, Coverage, Data_End, Spl_Level_In, SupplyLoad, Tot_Printed_Pages, SuprimentoItemID, SupplyType, SupplyColor, False).Equals(True) Then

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

        End If

        ' A rise of more than 2 points counts as a cartridge replacement. Example: stored 40, read
        ' 43 is a replacement, while read 42 falls to the ElseIf and the file is only deleted, with
        ' no records written.
        If SupplyLoad > Spl_Level And (SupplyLoad - Spl_Level) > 2 Then

            ' Stored and read level and date are logged before anything is changed, so each
            ' detected replacement can be traced.
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "", TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Identificado troca com base na comparação abaixo: ", TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Nivel DB: " & Spl_Level, TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Data DB: " & Format(Spl_Last_Date, "yyyy-MM-dd HH:mm:ss"), TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Nivel Leitura: " & SupplyLoad, TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Data Leitura: " & Leitura, TraceWrite)

            Dim SplViewID As Integer

            ' Ultima_Leitura_SplView receives the Spl_Last_* members, Spl_Coverage, Spl_Date_End
            ' and Spl_Printed_Pages. A result of zero or less skips the stock debit and the change
            ' record and leaves the file in the queue.
            SplViewID = Ultima_Leitura_SplView(SuprimentoItemID, EquipamentoID, Spl_Last_Date, Spl_Last_Count, Spl_Coverage, Spl_Date_End, Spl_Printed_Pages)

            If SplViewID > 0 Then

                Dim Estoque_Serial_Del As String

                ' The returned string is passed on to Registra_Troca. It is also compared with
                ' "sim" below to decide whether the debit must be reversed.
                Estoque_Serial_Del = Debita_Estoque(SuprimentoItemID, EstoqueID)

                If Registra_Troca(SplViewID, Spl_Last_Date, Estoque_Serial_Del, EstoqueID, SuprimentoItemID, Leitura).Equals(True) Then

                    Dim SpLCompareID As Integer

                    ' The new cartridge gets a fresh period ID, which replaces Spl_Control_ID in
                    ' the three writes that follow.
                    SpLCompareID = Set_Item_Life_ID()

                    Dim Data_End As DateTime

                    ' The projected end date is 35 days after the reading. CDate converts Leitura,
                    ' so Leitura must be convertible to a date under the current culture.
                    Data_End = DateAdd(DateInterval.Day, 35, CDate(Leitura))

                    ' The new period opens with start equal to end: same date, counter and level,
                    ' 0 pages and coverage 5. Here the comparison is written before the view row,
                    ' and the production call gets True as its last argument instead of False.
                    ' None of the three return values is checked, and the file is deleted
                    ' regardless.
                    Atualiza_Spl_Compare(ClienteID, SpLCompareID, EquipamentoID, SupplySerial, Leitura, Leitura, SupplyPageCounter, SupplyPageCounter, 5, Data_End, SupplyLoad, SupplyLoad, 0, SuprimentoItemID, SuprimentoTipoID, SupplyColor)
                    Insere_Spl_View(ClienteID, SpLCompareID, EquipamentoID, SupplySerial, Leitura, Leitura, SupplyPageCounter, SupplyPageCounter, 5, Data_End, SupplyLoad, SupplyLoad, 0, SuprimentoItemID, SuprimentoTipoID, SupplyColor)
                    Atualiza_Suprimento_Prod(ClienteID, SpLCompareID, EquipamentoID, SupplySerial, Leitura, Leitura, SupplyPageCounter, SupplyPageCounter, 5, Data_End, SupplyLoad, SupplyLoad, 0, SuprimentoItemID, SupplyType, SupplyColor, True)

                    Try
                        My.Computer.FileSystem.DeleteFile(ArquivoXml)

                        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Leitura descartada!", TraceWrite)

                    Catch ex As Exception
                        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Falha ao descartar leitura. " & ex.Message, TraceWrite)

                    End Try
                ElseIf Estoque_Serial_Del.Equals("sim") Then
                    ' The change was not recorded and the file stays for the next pass, which
                    ' debits again, so the unit goes back to the stock.
                    Estorna_Estoque()
                End If
            End If

        ElseIf SupplyLoad > Spl_Level Then

            ' Reached by a reading whose level rose but not enough to count as a replacement.
            ' Delete errors are ignored because the file may already be gone.
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "(SupplyLoad-Spl_Level>2) " & SupplyLoad & "-" & Spl_Level & "=" & SupplyLoad - Spl_Level, TraceWrite)

            Try
                My.Computer.FileSystem.DeleteFile(ArquivoXml)

                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Arquivo excluido da fila", TraceWrite)

            Catch ex As Exception
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Variant of Padrao. A level of exactly 100 only refreshes the production record. Any other
    ''' level follows Padrao's rules, except that a rise of 1 or 2 points does nothing at all:
    ''' nothing is logged, written or deleted, and the file stays in the queue.
    ''' </summary>
    Public Sub Xerox(ArquivoXml As String)

        ' This line is logged on every call, before any rule is chosen.
        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Regra de Negócio para: Xerox", TraceWrite)

        '---------------> REGRA TONER
        If SupplyLoad.Equals(100) = True Then

            '---------------XEROX

            Dim Coverage As Double
            Dim Data_End As DateTime
            Dim Tot_Printed_Pages As Integer

            ' The counter-drop handling is the same as in Padrao. It resets the period's first
            ' count, date and level and carries over the stored coverage and end date.
            If SupplyPageCounter < Spl_First_Count Then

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

                Spl_First_Count = SupplyPageCounter - 1
                Tot_Printed_Pages = SupplyPageCounter - Spl_First_Count

                Coverage = Spl_Coverage
                Data_End = Spl_Date_End

                Spl_First_Date = Leitura
                Spl_Level_In = SupplyLoad

            Else

                Tot_Printed_Pages = SupplyPageCounter - Spl_First_Count
                ' Coverage is rounded to two decimals before Data_Termino uses it, matching the
                ' value that is stored.
                Coverage = Math.Round(Cobertura(SuprimentoVolume, Spl_Level_In, SupplyLoad, Spl_First_Count, SupplyPageCounter, EquipamentoID, SupplyType, SupplyColor), 2)
                Data_End = Data_Termino(Spl_First_Date, Leitura, Tot_Printed_Pages, SuprimentoVolume, SupplyLoad, Coverage, Spl_Date_End, EquipamentoID, SupplyType, SupplyColor)

            End If

            ' At level 100 only Atualiza_Suprimento_Prod runs. No view row, comparison update or
            ' replacement check happens, so a reading at 100 never registers a change here, even
            ' if the stored level was lower.
            If Atualiza_Suprimento_Prod(ClienteID, Spl_Control_ID, EquipamentoID, SupplySerial, Spl_First_Date, Leitura, Spl_First_Count, SupplyPageCounter, Coverage, Data_End, Spl_Level_In, SupplyLoad, Tot_Printed_Pages, SuprimentoItemID, SupplyType, SupplyColor, False).Equals(True) Then

                Try
                    My.Computer.FileSystem.DeleteFile(ArquivoXml)
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Leitura descartada!", TraceWrite)

                Catch ex As Exception
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Falha ao descartar leitura. " & ex.Message, TraceWrite)

                End Try
            End If

            '----------

        Else

            '---------------FIM TONER

            '---------------> REGRA COLOR (ciano, magenta, amarelo, preto)

            If SupplyLoad <= Spl_Level Then
                'Xerox
                Dim Coverage As Double
                Dim Data_End As DateTime
                Dim Tot_Printed_Pages As Integer

                ' This is the same counter-drop check as in the toner branch. It rewrites the
                ' period members before the write calls read them.
                If SupplyPageCounter < Spl_First_Count Then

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

                    Spl_First_Count = SupplyPageCounter - 1
                    Tot_Printed_Pages = SupplyPageCounter - Spl_First_Count

                    Coverage = Spl_Coverage
                    Data_End = Spl_Date_End

                    Spl_First_Date = Leitura
                    Spl_Level_In = SupplyLoad

                Else
                    Tot_Printed_Pages = SupplyPageCounter - Spl_First_Count
                    Coverage = Math.Round(Cobertura(SuprimentoVolume, Spl_Level_In, SupplyLoad, Spl_First_Count, SupplyPageCounter, EquipamentoID, SupplyType, SupplyColor), 2)
                    Data_End = Data_Termino(Spl_First_Date, Leitura, Tot_Printed_Pages, SuprimentoVolume, SupplyLoad, Coverage, Spl_Date_End, EquipamentoID, SupplyType, SupplyColor)
                End If

                ' An equal level updates the comparison first, and then the production record only
                ' if that succeeded.
                If SupplyLoad.Equals(Spl_Level) = True Then

                    If Atualiza_Spl_Compare(ClienteID, Spl_Control_ID, EquipamentoID, SupplySerial, Spl_First_Date, Leitura, Spl_First_Count, SupplyPageCounter, Coverage, Data_End, Spl_Level_In, SupplyLoad, Tot_Printed_Pages, SuprimentoItemID, SuprimentoTipoID, SupplyColor).Equals(True) Then

                        If Atualiza_Suprimento_Prod(ClienteID, Spl_Control_ID, EquipamentoID, SupplySerial, Spl_First_Date, Leitura, Spl_First_Count, SupplyPageCounter, Coverage, Data_End, Spl_Level_In, SupplyLoad, Tot_Printed_Pages, SuprimentoItemID, SupplyType, SupplyColor, False).Equals(True) Then

                            Try
                                My.Computer.FileSystem.DeleteFile(ArquivoXml)
                                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Leitura descartada!", TraceWrite)

                            Catch ex As Exception
                                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Falha ao descartar leitura. " & ex.Message, TraceWrite)

                            End Try
                        End If
                    End If

                Else

                    ' A lower level inserts a view row, then updates the comparison and production
                    ' records. The file is deleted only after all three succeed.
                    If Insere_Spl_View(ClienteID, Spl_Control_ID, EquipamentoID, SupplySerial, Spl_First_Date, Leitura, Spl_First_Count, SupplyPageCounter, Coverage, Data_End, Spl_Level_In, SupplyLoad, Tot_Printed_Pages, SuprimentoItemID, SuprimentoTipoID, SupplyColor).Equals(True) Then

                        If Atualiza_Spl_Compare(ClienteID, Spl_Control_ID, EquipamentoID, SupplySerial, Spl_First_Date, Leitura, Spl_First_Count, SupplyPageCounter, Coverage, Data_End, Spl_Level_In, SupplyLoad, Tot_Printed_Pages, SuprimentoItemID, SuprimentoTipoID, SupplyColor).Equals(True) Then

                            If Atualiza_Suprimento_Prod(ClienteID, Spl_Control_ID, EquipamentoID, SupplySerial, Spl_First_Date, Leitura, Spl_First_Count, SupplyPageCounter, Coverage, Data_End, Spl_Level_In, SupplyLoad, Tot_Printed_Pages, SuprimentoItemID, SupplyType, SupplyColor, False).Equals(True) Then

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

                ' A rise of 2 points or less has no ElseIf here, unlike Padrao. The file is
                ' neither deleted nor logged and remains for the next pass.
                If SupplyLoad > Spl_Level And (SupplyLoad - Spl_Level) > 2 Then

                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "", TraceWrite)
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Identificado troca com base na comparação abaixo: ", TraceWrite)
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Nivel DB: " & Spl_Level, TraceWrite)
                    ' The date is concatenated without Format, so its text follows default
                    ' conversion rather than Padrao's fixed pattern.
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Data DB: " & Spl_Last_Date, TraceWrite)
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Nivel Leitura: " & SupplyLoad, TraceWrite)
                    Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Data Leitura: " & Leitura, TraceWrite)

                    Dim SplViewID As Integer

                    SplViewID = Ultima_Leitura_SplView(SuprimentoItemID, EquipamentoID, Spl_Last_Date, Spl_Last_Count, Spl_Coverage, Spl_Date_End, Spl_Printed_Pages)

                    If SplViewID > 0 Then

                        Dim Estoque_Serial_Del As String

                        ' As in Padrao, "sim" in the result is what later triggers Estorna_Estoque
                        ' if the change cannot be recorded.
                        Estoque_Serial_Del = Debita_Estoque(SuprimentoItemID, EstoqueID)

                        If Registra_Troca(SplViewID, Spl_Last_Date, Estoque_Serial_Del, EstoqueID, SuprimentoItemID, Leitura).Equals(True) Then

                            Dim SpLCompareID As Integer

                            SpLCompareID = Set_Item_Life_ID()

                            Dim Data_End As DateTime

                            ' The new period is opened with the same fixed values as in Padrao: 35
                            ' days ahead, coverage 5 and 0 pages, with the return values ignored.
                            Data_End = DateAdd(DateInterval.Day, 35, CDate(Leitura))

                            Atualiza_Spl_Compare(ClienteID, SpLCompareID, EquipamentoID, SupplySerial, Leitura, Leitura, SupplyPageCounter, SupplyPageCounter, 5, Data_End, SupplyLoad, SupplyLoad, 0, SuprimentoItemID, SuprimentoTipoID, SupplyColor)
                            Insere_Spl_View(ClienteID, SpLCompareID, EquipamentoID, SupplySerial, Leitura, Leitura, SupplyPageCounter, SupplyPageCounter, 5, Data_End, SupplyLoad, SupplyLoad, 0, SuprimentoItemID, SuprimentoTipoID, SupplyColor)
                            Atualiza_Suprimento_Prod(ClienteID, SpLCompareID, EquipamentoID, SupplySerial, Leitura, Leitura, SupplyPageCounter, SupplyPageCounter, 5, Data_End, SupplyLoad, SupplyLoad, 0, SuprimentoItemID, SupplyType, SupplyColor, True)

                            Try
                                My.Computer.FileSystem.DeleteFile(ArquivoXml)

                                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Leitura descartada!", TraceWrite)

                            Catch ex As Exception
                                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Falha ao descartar leitura. " & ex.Message, TraceWrite)

                            End Try
                        ElseIf Estoque_Serial_Del.Equals("sim") Then
                            ' The change was not recorded and the file stays for the next pass, which
                            ' debits again, so the unit goes back to the stock.
                            Estorna_Estoque()
                        End If
                    End If

                End If

            End If

        End If

        '------------------- FIM COLOR

    End Sub

    ''' <summary>
    ''' Moves a reading file to
    ''' DiscoRoot\Descartadas\&lt;Revenda&gt;\&lt;Cliente&gt;\&lt;Serial&gt;, replacing any file of
    ''' the same name there because the overwrite argument is True. The Revenda parameter hides the
    ''' class member of the same name that Padrao and Xerox use. Every exception is swallowed, so a
    ''' failed move leaves the file at its source with nothing logged.
    ''' </summary>
    Public Sub MoveLeituras(ByVal Arquivo As String, ByVal Revenda As String, ByVal Cliente As String, ByVal Serial As String)
        Try
            Dim DirPath As String

            ' The path is built by plain concatenation, so the argument values become folder names
            ' exactly as given.
            DirPath = DiscoRoot & "\Descartadas\" & Revenda & "\" & Cliente & "\" & Serial

            If System.IO.Directory.Exists(DirPath).Equals(False) Then
                ' CreateDirectory also creates any missing parent folders, so the whole chain
                ' under DiscoRoot appears on first use.
                System.IO.Directory.CreateDirectory(DirPath)
            End If

            My.Computer.FileSystem.MoveFile(Arquivo, DirPath & "\" & System.IO.Path.GetFileName(Arquivo), True)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Does the same as MoveLeituras, but under an extra VOLUMETRIA folder, keeping these files
    ''' apart from the other discarded readings. Errors are swallowed in the same way.
    ''' </summary>
    Public Sub MoveLeituras_Vol(ByVal Arquivo As String, ByVal Revenda As String, ByVal Cliente As String, ByVal Serial As String)
        Try
            Dim DirPath As String

            DirPath = DiscoRoot & "\Descartadas\VOLUMETRIA\" & Revenda & "\" & Cliente & "\" & Serial

            If System.IO.Directory.Exists(DirPath).Equals(False) Then
                System.IO.Directory.CreateDirectory(DirPath)
            End If

            ' The file keeps its original name, and an existing file with that name in the target
            ' folder is overwritten.
            My.Computer.FileSystem.MoveFile(Arquivo, DirPath & "\" & System.IO.Path.GetFileName(Arquivo), True)

        Catch ex As Exception

        End Try
    End Sub

End Class
