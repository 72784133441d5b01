' Re-reads supply readings saved as SINF*.xml files under DiscoRoot\TEMP and filters them by
' brand, date and counter rules. Each file is then rewritten as a per-revenda file under PROC,
' deleted, or moved into a NAO LIDOS subfolder named for the reason. The values read from each
' file pass through class-level fields (Revenda, Cliente, SupplyLoad and the rest), which
' Releitura_SPL_INFO and Abrir_Leitura overwrite per file, so the last file's values stay in them
' afterwards. CaminhoSob checks every folder or file path built from file content and throws when
' it resolves outside its base folder, and each caller's Catch turns that into a logged failure.
' Register_Log writes progress to ACTIVIT.xml on only one call in 201, and OpenConn opens the
' shared conn on a database named after the revenda.
Imports System.IO
Imports System.ServiceProcess
Imports System.Threading
Imports System.Timers
Imports System.Configuration.Install
Imports MySql.Data.MySqlClient
Imports System.Xml

Partial Public Class DorreLio
    Inherits System.ServiceProcess.ServiceBase

#Region "RE-WRITE SPL FILES"

    ''' <summary>
    ''' Does the whole pass only while TEMP\LOCK is absent; if the lock file exists, the call only
    ''' traces that it is waiting and touches no file.
    ''' </summary>
    Sub Releitura_SPL_INFO()

        If File.Exists(DiscoRoot & "\TEMP\LOCK").Equals(False) Then

            Trace.TraceLog("TorneRoSupplyService_Releitura_SPL_INFO", "Iniciando a releitura de arquivos de suprimentos", TraceWrite)

            ' Sorting makes files run in path-name order instead of whatever order the directory
            ' listing returns.
            Dim ArquivosLidos As New ArrayList
            ArquivosLidos.Clear()
            ArquivosLidos.AddRange(Directory.GetFiles(DiscoRoot & "\TEMP", "SINF*.xml"))
            ArquivosLidos.Sort()


            Trace.TraceLog("TorneRoSupplyService_Releitura_SPL_INFO", "Arquivos para re-escrever: " & ArquivosLidos.Count, TraceWrite)

            ' Because Register_Log throttles itself, this start marker and the per-file updates
            ' reach ACTIVIT.xml only on the calls that fall on its write cycle.
            Register_Log("Triagem", "-", ArquivosLidos.Count, 0, "-")

            For INF = 0 To ArquivosLidos.Count - 1

                Try
                    Dim xmlDoc As New XmlDocument
                    xmlDoc.Load(ArquivosLidos(INF))


                    ' A missing SINF child node makes SelectSingleNode return Nothing, and the
                    ' InnerText access then throws into the Catch below.
                    Revenda = xmlDoc.SelectSingleNode("SINF").SelectSingleNode("REVENDA").InnerText
                    Cliente = xmlDoc.SelectSingleNode("SINF").SelectSingleNode("CLIENTE").InnerText
                    Leitura = xmlDoc.SelectSingleNode("SINF").SelectSingleNode("ATUALIZACAO").InnerText

                    Modelo = xmlDoc.SelectSingleNode("SINF").SelectSingleNode("MODELO").InnerText
                    Brand = xmlDoc.SelectSingleNode("SINF").SelectSingleNode("FABRICANTE").InnerText
                    DeviceSerial = xmlDoc.SelectSingleNode("SINF").SelectSingleNode("DEVICESERIAL").InnerText
                    SupplyType = xmlDoc.SelectSingleNode("SINF").SelectSingleNode("SUPPLYTYPE").InnerText
                    SupplyColor = xmlDoc.SelectSingleNode("SINF").SelectSingleNode("SUPPLYCOLOR").InnerText
                    SupplyDescr = xmlDoc.SelectSingleNode("SINF").SelectSingleNode("SUPPLYDESCR").InnerText
                    SupplyPageCounter = xmlDoc.SelectSingleNode("SINF").SelectSingleNode("SUPPLYPAGECOUNTER").InnerText
                    SupplySerial = xmlDoc.SelectSingleNode("SINF").SelectSingleNode("SUPPLYSERIAL").InnerText
                    SupplyLoad = xmlDoc.SelectSingleNode("SINF").SelectSingleNode("SUPPLYLOAD").InnerText

                    ' After this mapping the marker serial becomes "-", which is not blank, so the
                    ' Lexmark discard rule below never applies to it.
                    If SupplySerial.Equals("NoSerialForTorneRo") Then SupplySerial = "-"

                    ' Runs for any brand before the brand rules, for example at a load of 85; its
                    ' result is not used here.
                    If SupplyLoad < 100 Then
                        Valida_100_Del(Revenda, Cliente, DeviceSerial, SupplyType, SupplyColor, Leitura, SupplyLoad)
                    End If

                    ' ToUpper makes the brand match case-insensitive, while Trim treats a serial
                    ' of spaces as blank.
                    If Brand.ToUpper.Equals("LEXMARK") And SupplySerial.Trim.Equals("") Then
                        If SupplyType.Equals("Drum/Photoconductor") Or SupplyType.Equals("Toner") Then
                            ' VB And does not short-circuit, so Valida_100_Ok is called even when
                            ' the load is not 100; the file is discarded only when the load is
                            ' exactly 100 and that call returns False.
                            If SupplyLoad.Equals(100) And Valida_100_Ok(Revenda, Cliente, DeviceSerial, SupplyType, SupplyColor, Leitura, SupplyPageCounter).Equals(False) Then
                                Trace.TraceLog("TorneRoSupplyService_Lexmark_Ignora_Leitura_100", "Leitura descartada, pois serial vazio e carga 100%. Arquivo: " & ArquivosLidos(INF), True)
                                MoveLeituras(ArquivosLidos(INF), Revenda, Cliente, DeviceSerial)
                                ' GoTo leaves the Try and jumps to NextINF, so the file is neither
                                ' rewritten nor deleted here but still counts in the progress log.
                                GoTo NextINF
                            End If
                        End If
                    End If

                    ' Unlike the Lexmark rule, this one checks neither serial nor supply type: any
                    ' Kyocera reading at exactly 100 that fails Valida_100_Ok is moved away.
                    If Brand.ToUpper.Equals("KYOCERA") And SupplyLoad.Equals(100) Then
                        If Valida_100_Ok(Revenda, Cliente, DeviceSerial, SupplyType, SupplyColor, Leitura, SupplyPageCounter).Equals(False) Then
                            Trace.TraceLog("TorneRoSupplyService_Kyocera_Ignora_Leitura_100", "Leitura descartada, pois serial vazio e carga 100%. Arquivo: " & ArquivosLidos(INF), True)
                            MoveLeituras(ArquivosLidos(INF), Revenda, Cliente, DeviceSerial)
                            GoTo NextINF
                        End If
                    End If

                    ' The brand match is case-sensitive here, and Replace strips every dot, not
                    ' only the trailing one: "AB.12." becomes "AB12".
                    If Brand.Equals("Samsung") And DeviceSerial.EndsWith(".") Then
                        DeviceSerial = DeviceSerial.Replace(".", "")
                    End If

                    ' Exact, case-sensitive match; the new client name also changes the PROC file
                    ' name written below.
                    If Cliente.Equals("DUPLIC") Then Cliente = "DUPLIC2"

                    ' The conversion follows the current culture, and a text that cannot be parsed
                    ' throws into the Catch, sending the file to NAO LIDOS\ERROR.
                    Dim LeituraDate As Date = CType(Leitura, Date)
                    ' Accepts readings newer than six months ago and no more than one day ahead. A
                    ' reading stamped seven months back, or two days ahead, goes to DATE-TIME,
                    ' while one two hours ahead passes.
                    If LeituraDate > Date.Now.AddMonths(-6) And LeituraDate <= Date.Now.AddDays(1) Then

                        ' A counter of zero or below routes the file to ZERO-COUNTER instead of
                        ' PROC.
                        If SupplyPageCounter > 0 Then

                            ' A load of -3 is deleted without writing anything. For other loads
                            ' the source is deleted only when Write_New_Spl_File returns True; on
                            ' False the file stays in TEMP and is read again on the next pass.
                            If Not SupplyLoad.Equals(-3) Then
                                If Write_New_Spl_File(Revenda, Cliente, Leitura, Modelo, Brand, DeviceSerial, SupplyType, SupplyColor, SupplyDescr, SupplyPageCounter, SupplySerial, SupplyLoad).Equals(True) Then
                                    File.Delete(ArquivosLidos(INF))
                                End If

                            Else
                                If SupplyLoad.Equals(-3) Then
                                    Trace.TraceLog("TorneRoSupplyService_Releitura_SPL_INFO", "Arquivo com carga -3", TraceWrite)
                                    Trace.TraceLog("TorneRoSupplyService_Releitura_SPL_INFO", "Arquivo: " & ArquivosLidos(INF), TraceWrite)
                                    File.Delete(ArquivosLidos(INF))
                                    Thread.Sleep(2)
                                End If

                            End If

                        Else
                            Trace.TraceLog("TorneRoSupplyService_Releitura_SPL_INFO", "Arquivo com contador 0", TraceWrite)
                            Trace.TraceLog("TorneRoSupplyService_Releitura_SPL_INFO", "Arquivo: " & ArquivosLidos(INF), TraceWrite)

                            ' Revenda, Cliente and DeviceSerial come from the file, so a value
                            ' such as "..\..\X" resolves outside ZERO-COUNTER; CaminhoSob then
                            ' throws and the file goes to ERROR instead.
                            Dim PastaZero As String = CaminhoSob(DiscoRoot & "\NAO LIDOS\ZERO-COUNTER", DiscoRoot & "\NAO LIDOS\ZERO-COUNTER\" & Revenda & "\" & Cliente & "\" & DeviceSerial)

                            If Directory.Exists(PastaZero).Equals(False) Then
                                Directory.CreateDirectory(PastaZero)
                            End If

                            ' The moved name keeps the original base name and adds a millisecond
                            ' timestamp, as in SINF_A.<yyyyMMddHHmmssfff>.xml. The 2 ms pause that
                            ' follows spaces consecutive moves onto different timestamps.
                            File.Move(ArquivosLidos(INF), PastaZero & "\" & Path.GetFileNameWithoutExtension(ArquivosLidos(INF)) & "." & Format(Date.Now, "yyyyMMddHHmmssfff") & ".xml")
                            Thread.Sleep(2)
                        End If

                    Else
                        Trace.TraceLog("TorneRoSupplyService_Releitura_SPL_INFO", "Arquivo com data de leitura fora do estabelecido", TraceWrite)
                        Trace.TraceLog("TorneRoSupplyService_Releitura_SPL_INFO", "Arquivo: " & ArquivosLidos(INF), TraceWrite)

                        ' Same layout and path check as the zero-counter branch, rooted at
                        ' DATE-TIME.
                        Dim PastaData As String = CaminhoSob(DiscoRoot & "\NAO LIDOS\DATE-TIME", DiscoRoot & "\NAO LIDOS\DATE-TIME\" & Revenda & "\" & Cliente & "\" & DeviceSerial)

                        If Directory.Exists(PastaData).Equals(False) Then
                            Directory.CreateDirectory(PastaData)
                        End If

                        File.Move(ArquivosLidos(INF), PastaData & "\" & Path.GetFileNameWithoutExtension(ArquivosLidos(INF)) & "." & Format(Date.Now, "yyyyMMddHHmmssfff") & ".xml")
                        Thread.Sleep(2)
                    End If


                Catch ex As Exception
                    Trace.TraceLog("TorneRoSupplyService_Releitura_SPL_INFO", "Erro ao ler arquivo " & ArquivosLidos(INF), TraceWrite)
                    Trace.TraceLog("TorneRoSupplyService_Releitura_SPL_INFO", ex.Message, TraceWrite)

                    ' Any failure in this iteration moves the input file to NAO LIDOS\ERROR. This covers a missing
                    ' node, a non-numeric counter or load, a date that cannot be parsed, a path
                    ' rejected by CaminhoSob and a failed move. If that move fails, the file stays in TEMP.
                    Try
                        ' This folder is not split by revenda, client or serial because those
                        ' fields may not have been read when the failure happened.
                        Dim PastaErroTemp As String = DiscoRoot & "\NAO LIDOS\ERROR"
                        If Directory.Exists(PastaErroTemp).Equals(False) Then Directory.CreateDirectory(PastaErroTemp)
                        File.Move(ArquivosLidos(INF), PastaErroTemp & "\" & Path.GetFileNameWithoutExtension(ArquivosLidos(INF)) & "." & Format(Date.Now, "yyyyMMddHHmmssfff") & ".xml")
                        Thread.Sleep(2)
                    Catch ex2 As Exception
                        Trace.TraceLog("TorneRoSupplyService_Releitura_SPL_INFO", "Falha ao mover arquivo com falha " & ArquivosLidos(INF), True)
                        Trace.TraceLog("TorneRoSupplyService_Releitura_SPL_INFO", ex2.Message, True)
                    End Try
                End Try
NextINF:
                ' Reached after every file, including discarded and failed ones; INF + 1 is the
                ' count of files handled so far.
                Register_Log("Triagem", "-", ArquivosLidos.Count, INF + 1, "-")

            Next

            ' Zeros and "-" mark the pass as finished, but like every call this one writes only on
            ' the throttle cycle.
            Register_Log("-", "-", 0, 0, "-")

            Trace.TraceLog("TorneRoSupplyService_Releitura_SPL_INFO", "Processo de re-escrita concluido!", TraceWrite)

        Else
            Trace.TraceLog("TorneRoSupplyService_Releitura_SPL_INFO", "Releitura de arquivos aguardando termino do processo de descompactaçao", TraceWrite)
        End If

    End Sub

#End Region

#Region "REGISTER_LOG"


    ''' <summary>
    ''' Writes at most one snapshot per 201 calls. From a counter of 0, calls 1 to 200 only count
    ''' up, call 201 resets the counter to 0 and writes, and call 402 writes next. The counter is
    ''' class-level, so the cycle carries over between passes.
    ''' </summary>
    Sub Register_Log(Processo As String, Revenda As String, Total As Integer, Posicao As Integer, Cliente As String)

        If ContadorRegistroLog < 200 Then
            ContadorRegistroLog += 1
            Exit Sub
        Else
            ContadorRegistroLog = 0
        End If


        Try
            ' Opening the writer by path replaces any existing ACTIVIT.xml, so the file always
            ' holds only the latest snapshot.
            Dim objTextWriter As New XmlTextWriter(DiscoRoot & "\ACTIVIT.xml", Nothing)
            objTextWriter.WriteStartDocument()
            objTextWriter.Formatting = Formatting.Indented
            objTextWriter.WriteStartElement("REG")

            objTextWriter.WriteElementString("PROC", Processo)
            objTextWriter.WriteElementString("REVENDA", Revenda)
            objTextWriter.WriteElementString("CLIENTE", Cliente)
            objTextWriter.WriteElementString("2PROC", Total)
            objTextWriter.WriteElementString("PROC", Posicao)
            objTextWriter.WriteElementString("TIME", Format(Date.Now, "yyyy-MM-dd HH:mm:ss"))


            objTextWriter.WriteEndElement()
            objTextWriter.Close()
        Catch ex As Exception
            Trace.TraceLog("TorneRoSupplyService_Register_Log", "Falha ao escrever de registro", True)
            Trace.TraceLog("TorneRoSupplyService_Register_Log", ex.Message, True)
        End Try

    End Sub
#End Region

#Region "WRITE NEW SPL FILE"

    ''' <summary>
    ''' Returns True only when the per-revenda reading file is written; a failed SPL_DATABASE write
    ''' is only traced. The CaminhoSob check on the revenda folder and the date conversion sit
    ''' outside both Try blocks, so their exceptions reach the caller.
    ''' </summary>
    Function Write_New_Spl_File(Revenda As String, Cliente As String, Leitura As String, Modelo As String, Brand As String, DeviceSerial As String, SupplyType As String, SupplyColor As String, SupplyDescr As String, SupplyPageCounter As Integer, SupplySerial As String, SupplyLoad As Integer) As Boolean

        Dim PastaRevenda As String = CaminhoSob(DiscoRoot & "\PROC", DiscoRoot & "\PROC\" & Revenda)
        If Directory.Exists(PastaRevenda).Equals(False) Then Directory.CreateDirectory(PastaRevenda)
        If Directory.Exists(DiscoRoot & "\SPL_DATABASE").Equals(False) Then Directory.CreateDirectory(DiscoRoot & "\SPL_DATABASE")


        Try
            ' The catalog key is built from upper-cased brand, model, type and color, with slashes
            ' removed. For example, brand " hp ", model "m1", type "Drum/Photoconductor" and color
            ' "Black" give HP_M1_DRUMPHOTOCONDUCTOR_BLACK.xml.
            Dim SplDatabase As String = CaminhoSob(DiscoRoot & "\SPL_DATABASE", DiscoRoot & "\SPL_DATABASE\" & Brand.Trim.ToUpper & "_" & Modelo.Trim.ToUpper & "_" & SupplyType.ToUpper.Replace("/", "") & "_" & SupplyColor.ToUpper.Replace("/", "") & ".xml")

            ' Written only when the file does not exist yet, so the first reading seen for a
            ' combination fixes its stored load, description, device and client.
            If File.Exists(SplDatabase).Equals(False) Then
                Dim objTextWriter As New XmlTextWriter(SplDatabase, Nothing)
                objTextWriter.WriteStartDocument()
                objTextWriter.Formatting = Formatting.Indented
                objTextWriter.WriteStartElement("SINF")

                objTextWriter.WriteElementString("FABRICANTE", Brand.Trim)
                objTextWriter.WriteElementString("MODELO", Modelo.Trim)
                objTextWriter.WriteElementString("TIPO", SupplyType)
                objTextWriter.WriteElementString("COR", SupplyColor)
                objTextWriter.WriteElementString("IMPORTADO", False)
                objTextWriter.WriteElementString("SPL-CARGA", SupplyLoad)
                objTextWriter.WriteElementString("SPL-DESCR", SupplyDescr)
                objTextWriter.WriteElementString("DEVICESERIAL", DeviceSerial)
                objTextWriter.WriteElementString("REVENDA", Revenda)
                objTextWriter.WriteElementString("CLIENTE", Cliente)

                objTextWriter.WriteEndElement()
                objTextWriter.Close()
            End If

        Catch ex As Exception
            Trace.TraceLog("TorneRoSupplyService_WriteNewSplFile", "Erro ao escrever arquivo SPL_DATABASE", True)
            Trace.TraceLog("TorneRoSupplyService_WriteNewSplFile", ex.Message, True)
        End Try

        Dim Data As Date = CType(Leitura, Date)
        ' The name holds only the reading day, not the time. A second reading of the same device,
        ' type and color on the same day, with the same Complemento_Carga result, gets the same
        ' name and replaces the earlier file.
        Dim NomeArquivo As String = Format(Data, "yyyyMMdd") & "-" & Complemento_Carga(SupplyLoad) & "-" & Revenda.ToUpper & "-" & Cliente.ToUpper & "-" & DeviceSerial.Trim & "-" & SupplyType.Replace("/", "") & "-" & SupplyColor.Replace("/", "") & ".xml"

        Try
            ' The file name includes Cliente and DeviceSerial, which can contain separators, so
            ' the full path is checked against PROC again.
            Dim objTextWriter As New XmlTextWriter(CaminhoSob(DiscoRoot & "\PROC", PastaRevenda & "\" & NomeArquivo), Nothing)
            objTextWriter.WriteStartDocument()
            objTextWriter.Formatting = Formatting.Indented
            objTextWriter.WriteStartElement("SINF")
            objTextWriter.WriteElementString("REVENDA", Revenda)
            objTextWriter.WriteElementString("CLIENTE", Cliente)
            objTextWriter.WriteElementString("LEITURA", Leitura)
            objTextWriter.WriteElementString("MODELO", Modelo.Trim)
            objTextWriter.WriteElementString("BRAND", Brand.Trim)
            objTextWriter.WriteElementString("DEVICESERIAL", DeviceSerial.Trim)
            objTextWriter.WriteElementString("SUPPLYTYPE", SupplyType)
            objTextWriter.WriteElementString("SUPPLYCOLOR", SupplyColor)
            objTextWriter.WriteElementString("SUPPLYDESCR", SupplyDescr)
            objTextWriter.WriteElementString("SUPPLYPAGECOUNTER", SupplyPageCounter)
            objTextWriter.WriteElementString("SUPPLYSERIAL", SupplySerial)
            objTextWriter.WriteElementString("SUPPLYLOAD", SupplyLoad)


            objTextWriter.WriteEndElement()
            objTextWriter.Close()

            Return True
        Catch ex As Exception
            Trace.TraceLog("TorneRoSupplyService_WriteNewSplFile", "Erro ao escrever novo arquivo SPL", True)
            Trace.TraceLog("TorneRoSupplyService_WriteNewSplFile", ex.Message, True)
            Return False
        End Try


    End Function

#End Region

#Region "ABRIR ARQUIVO LEITURA"

    ''' <summary>
    ''' Reads a reading file in the layout written by Write_New_Spl_File (LEITURA, BRAND) into the
    ''' class fields. Revenda is not read from the file, so the caller must set it first, because it
    ''' names the trace key and the error folder. Returns False, with the fields at their defaults,
    ''' when anything fails.
    ''' </summary>
    Function Abrir_Leitura(ArquivoXml) As Boolean
        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "================================================================================", TraceWrite)
        Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Lendo arquivo " & ArquivoXml, TraceWrite)

        Cliente = String.Empty
        Leitura = String.Empty
        Modelo = String.Empty
        Brand = String.Empty
        DeviceSerial = String.Empty
        SupplyType = String.Empty
        SupplyColor = String.Empty
        SupplyDescr = String.Empty
        SupplyPageCounter = Nothing
        SupplySerial = String.Empty
        ' -77 is the load left in place when no value has been read.
        SupplyLoad = -77

        ' Times only the XML load and field parsing; the elapsed time is traced after all fields
        ' are read.
        Dim StartTimer As Date = Date.Now

        Try


            Dim xmlDoc As New XmlDocument
            xmlDoc.Load(ArquivoXml)

            Cliente = xmlDoc.SelectSingleNode("SINF").SelectSingleNode("CLIENTE").InnerText
            Leitura = xmlDoc.SelectSingleNode("SINF").SelectSingleNode("LEITURA").InnerText
            Modelo = xmlDoc.SelectSingleNode("SINF").SelectSingleNode("MODELO").InnerText
            Brand = xmlDoc.SelectSingleNode("SINF").SelectSingleNode("BRAND").InnerText
            DeviceSerial = xmlDoc.SelectSingleNode("SINF").SelectSingleNode("DEVICESERIAL").InnerText
            SupplyType = xmlDoc.SelectSingleNode("SINF").SelectSingleNode("SUPPLYTYPE").InnerText
            SupplyColor = xmlDoc.SelectSingleNode("SINF").SelectSingleNode("SUPPLYCOLOR").InnerText
            SupplyDescr = xmlDoc.SelectSingleNode("SINF").SelectSingleNode("SUPPLYDESCR").InnerText
            SupplyPageCounter = xmlDoc.SelectSingleNode("SINF").SelectSingleNode("SUPPLYPAGECOUNTER").InnerText
            SupplySerial = xmlDoc.SelectSingleNode("SINF").SelectSingleNode("SUPPLYSERIAL").InnerText
            SupplyLoad = xmlDoc.SelectSingleNode("SINF").SelectSingleNode("SUPPLYLOAD").InnerText


            Dim time_Exec As String = Tempo_Exec(StartTimer)

            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Cliente: " & Cliente, TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Leitura: " & Leitura, TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Modelo: " & Modelo, TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Brand: " & Brand, TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "DeviceSerial: " & DeviceSerial, TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "SupplyType: " & SupplyType, TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "SupplyColor: " & SupplyColor, TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "SupplyDescr: " & SupplyDescr, TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "SupplyPageCounter: " & SupplyPageCounter, TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "SupplySerial: " & SupplySerial, TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "SupplyLoad: " & SupplyLoad, TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Tempo gasto nesta etapa: " & time_Exec, TraceWrite)

            Return True

        Catch ex As Exception
            ' Cleared again because some fields may already have been assigned before the
            ' exception.
            Cliente = String.Empty
            Leitura = String.Empty
            Modelo = String.Empty
            Brand = String.Empty
            DeviceSerial = String.Empty
            SupplyType = String.Empty
            SupplyColor = String.Empty
            SupplyDescr = String.Empty
            SupplyPageCounter = Nothing
            SupplySerial = String.Empty
            SupplyLoad = -77
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Falha ao ler arquivo " & ArquivoXml, TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, ex.Message, TraceWrite)

            Try
                ' Cliente and DeviceSerial were just cleared, so in effect failed files are
                ' grouped only under their Revenda folder.
                Dim PastaErro As String = CaminhoSob(DiscoRoot & "\NAO LIDOS\ERROR", DiscoRoot & "\NAO LIDOS\ERROR\" & Revenda & "\" & Cliente & "\" & DeviceSerial)
                If Directory.Exists(PastaErro).Equals(False) Then Directory.CreateDirectory(PastaErro)

                ' MoveFile without an overwrite flag throws if the target name exists, leaving the
                ' source in place and tracing the failure below.
                My.Computer.FileSystem.MoveFile(ArquivoXml, PastaErro & "\" & Path.GetFileNameWithoutExtension(ArquivoXml) & "." & Format(Date.Now, "yyyyMMddHHmmssfff") & ".xml")

            Catch ex2 As Exception
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Falha ao mover arquivo com falha" & ArquivoXml, TraceWrite)
                Trace.TraceLog("TorneRoSupplyService_" & Revenda, ex2.Message, TraceWrite)

            End Try

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Both paths are resolved to full form, and the base gets exactly one trailing separator, so
    ''' "D:\PROC" does not accept "D:\PROCESS\a". A path equal to the base with no trailing
    ''' separator is rejected too, while "D:\PROC\" passes. The comparison ignores case, and the
    ''' unnormalized path is returned as it was given.
    ''' </summary>
    Private Function CaminhoSob(Base As String, Caminho As String) As String
        Dim Raiz As String = Path.GetFullPath(Base).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        If Not Path.GetFullPath(Caminho).StartsWith(Raiz, StringComparison.OrdinalIgnoreCase) Then
            Throw New IOException("Caminho fora da pasta " & Base & ": " & Caminho)
        End If
        Return Caminho
    End Function

    ''' <summary>
    ''' Seconds with six decimals, formatted in the current culture: 1.5 s gives "1.500000
    ''' segundos", or "1,500000 segundos" under a comma-decimal culture.
    ''' </summary>
    Function Tempo_Exec(Start As Date) As String

        Try
            Dim timeSpan As TimeSpan = Date.Now.Subtract(Start)
            Return timeSpan.TotalSeconds.ToString("0.000000") & " segundos"

        Catch ex As Exception
            Return "Erro calculo segundos"

        End Try
    End Function

#End Region

#Region "ABRIR_BANCO_DE_DADOS"

    ''' <summary>
    ''' The database name is the lower-cased revenda, and the traced connection string masks the
    ''' password. conn is a shared field, so it must be closed before the next call; setting the
    ''' connection string of an open connection throws, and the method then returns False.
    ''' </summary>
    Function OpenConn(ByVal Revenda As String) As Boolean
        Try
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Abrindo conexão com a bade de dados...", TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "server=" & ServerDB.ToLower & ";uid=" & Usuario.ToLower & ";pwd=*****;database=" & Revenda.ToLower, TraceWrite)

            conn.ConnectionString = "server=" & ServerDB.ToLower & ";uid=" & Usuario.ToLower & ";pwd=" & Senha & ";database=" & Revenda.ToLower
            conn.Open()

            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Base de dados aberta!", TraceWrite)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Conn State: " & conn.State.ToString, TraceWrite)
            Return True
        Catch ex As Exception
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, "Falha ao abrir o banco de dados de " & Revenda, True)
            Trace.TraceLog("TorneRoSupplyService_" & Revenda, ex.Message, True)
            Return False
        End Try
    End Function


#End Region

End Class
