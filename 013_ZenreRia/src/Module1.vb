' Runs a console batch loop that drains XML files dropped into per-reseller folders and records
' them in a MySQL database named after each folder. Executar scans each subfolder, opens the
' shared connection through OpenConn and hands inventory, counter and agent files to the matching
' validation and recording functions, deleting, keeping or moving each file by their result. All
' functions share one module-level connection, command and reader, so each query closes its reader
' before the next command runs. LoadConfig must fill the settings before OpenConn runs or any path
' is built. Counter readings are also kept as small per-day XML files under a second root, which
' decide whether a new reading is recorded.
Imports System.IO
Imports System.Xml
Imports MySql.Data.MySqlClient
Imports Microsoft.VisualBasic.FileIO

Module Module1

    ''' <summary>
    ''' Single connection reused for every reseller database; OpenConn closes it and points it at
    ''' the folder's database, and every query function in the module runs on it.
    ''' </summary>
    Dim conn As New MySqlConnection
    Dim Log As New Debug

    ''' <summary>
    ''' Shared scratch state: every query function overwrites these three, so no function may leave
    ''' the reader open or rely on their values across a call to another function.
    ''' </summary>
    Dim sqlCommand As String
    Dim command As MySqlCommand
    Dim DataReader As MySqlDataReader

    'Variáveis de configuração
    Dim ServerDB As String
    Dim Usuario As String
    Dim Senha As String
    ''' <summary>
    ''' Work root read from the registry; the input folder named in Main and the INCONSIST folder
    ''' both live directly under it.
    ''' </summary>
    Dim HDD As String
    ''' <summary>
    ''' Root of the per-device counter files written by WriteCntFile; CaminhoDentroDaBase rejects
    ''' any counter path that resolves outside it.
    ''' </summary>
    Dim DiscoApont As String
    ''' <summary>
    ''' Registry debug flag, passed to TraceLog for the detailed messages.
    ''' </summary>
    Dim TraceWrite As Boolean

    ''' <summary>
    ''' Reads one folder name from standard input, taken relative to the work root, then runs the
    ''' full scan 10001 times: cicle is 0 to 10000 before each pass, and the check after the
    ''' increment stops once it reaches 10001.
    ''' </summary>
    Sub Main()
        Dim path As String = Console.ReadLine()
        Console.WriteLine(String.Format("Vou ler {0}", path))
        Dim cicle As Integer = 0
        Do
            Executar(path)
            cicle = cicle + 1
        Loop While cicle <= 10000
    End Sub

    ''' <summary>
    ''' One full pass over the reseller folders under the work root. Settings are reloaded from the
    ''' registry at the start of each pass, so a changed value takes effect on the next pass.
    ''' </summary>
    Public Sub Executar(ByVal path As String)
        Console.Clear()
        ' Without settings no path or connection string can be built, so the pass is abandoned and
        ' Main simply calls again.
        If LoadConfig().Equals(False) Then Exit Sub
        ' Example: work root X and input P give X\P, whose direct subfolders are one per reseller.
        Dim MainDir As String = HDD & "\" & path
        Console.WriteLine(String.Format("PATH: {0}", MainDir))
        ' Missing folders are created here so GetDirectories and the later File.Move into
        ' INCONSIST do not fail on an absent folder.
        If Directory.Exists(MainDir).Equals(False) Then
            Directory.CreateDirectory(MainDir)
            Log.TraceLog("TorneRoService", "Criado diretório 'PROC'", True)
        End If
        If Directory.Exists(HDD & "\INCONSIST").Equals(False) Then
            Directory.CreateDirectory(HDD & "\INCONSIST")
            Log.TraceLog("TorneRoService", "Criado diretório 'INCONSIST'", True)
        End If
        Try
            Log.TraceLog("TorneRoService", "Iniciando ciclo", TraceWrite)
            Dim aDirs As New ArrayList
            aDirs.Clear()
            ' GetDirectories is not recursive, so only direct subfolders of the input folder are
            ' treated as resellers.
            aDirs.AddRange(Directory.GetDirectories(MainDir))
            Dim aDirs_ac As New ArrayList
            aDirs_ac.Clear()
            For Each Dir As Object In aDirs
                aDirs_ac.Add(Dir)
            Next
            For i_ac As Integer = 0 To aDirs_ac.Count - 1
                ' Folders whose full path contains this marker, in any letter case, are skipped
                ' entirely; since the whole path is tested, the marker in the input folder name
                ' itself would skip every subfolder.
                If aDirs_ac(i_ac).ToString.ToLower.Contains("2d3l3t3") Then
                    Log.TraceLog("TorneRoService", "Pulando diretório " & aDirs_ac(i_ac), True)
                    Continue For
                End If
                Log.TraceLog("TorneRoService", "Lendo diretório " & aDirs_ac(i_ac), True)
                Try
                    Dim aINVFiles As New ArrayList
                    Dim aCNTFiles As New ArrayList
                    Dim aAGTFiles As New ArrayList
                    ' The last path segment is the reseller name; it must equal the first child of
                    ' each file's root element and, lowercased, names the database OpenConn opens.
                    Dim aPath As String() = aDirs_ac(i_ac).ToString.Split("\"c, "/"c)
                    Dim Revenda As String = aPath(aPath.Count - 1)
                    aINVFiles.Clear()
                    aCNTFiles.Clear()
                    aAGTFiles.Clear()
                    ' A file named LOCK in the folder holds the whole folder back for this pass;
                    ' its files are left untouched until the LOCK file is gone.
                    If File.Exists(aDirs_ac(i_ac) & "\LOCK").Equals(False) Then
                        Log.TraceLog("TorneRoService", "Verificando diretorio " & aDirs_ac(i_ac), TraceWrite)
                        ' Each list is fixed at this moment, so files arriving while the pass runs
                        ' wait for the next pass.
                        aINVFiles.AddRange(Directory.GetFiles(CType(aDirs_ac(i_ac), String), "INV_*.xml"))
                        aCNTFiles.AddRange(Directory.GetFiles(CType(aDirs_ac(i_ac), String), "CNT_*.xml"))
                        aAGTFiles.AddRange(Directory.GetFiles(CType(aDirs_ac(i_ac), String), "SRV_*.xml"))
                        Console.WriteLine(String.Format("{0} Total Inventario: {1}", Revenda, aINVFiles.Count))
                        Console.WriteLine(String.Format("{0} Total Contadores: {1}", Revenda, aCNTFiles.Count))
                        Console.WriteLine(String.Format("{0} Total Agentes: {1}", Revenda, aAGTFiles.Count))
                        ' A connection is opened only when at least one file waits, so empty
                        ' folders cost no database round trip.
                        If aINVFiles.Count + aCNTFiles.Count + aAGTFiles.Count > 0 Then
                            ' If the database cannot be opened, every file stays where it is and
                            ' is tried again on the next pass.
                            If OpenConn(Revenda.ToLower).Equals(True) Then

                                '************************************************************
                                '** INICIO DO PROCESSAMENTO DOS ARQUIVOS DE INVENTARIO *******
                                '************************************************************
                                Dim INV_Count_Files As Integer = 0

                                ' Inventory runs before counters in the same pass because the
                                ' counter step only records devices that already exist and are
                                ' active, which a new device's inventory insert provides.
                                For i_INV As Integer = 0 To aINVFiles.Count - 1
                                    Try
                                        Dim docINV As New XmlDocument
                                        docINV.Load(aINVFiles(i_INV))
                                        ' Fields are read by position among the root's children,
                                        ' so the producer must emit them in exactly this order:
                                        ' reseller, customer, reading time, brand, model, serial,
                                        ' firmware, uptime, status, location, contact, address,
                                        ' host, color, type. A missing child throws and sends the
                                        ' file to the catch below.
                                        Dim INV_Revenda As String = docINV.SelectSingleNode("MPS").ChildNodes(0).InnerText
                                        Dim INV_Cliente As String = docINV.SelectSingleNode("MPS").ChildNodes(1).InnerText
                                        Dim INV_Leitura As String = docINV.SelectSingleNode("MPS").ChildNodes(2).InnerText
                                        Dim INV_Brand As String = docINV.SelectSingleNode("MPS").ChildNodes(3).InnerText
                                        Dim INV_Modelo As String = docINV.SelectSingleNode("MPS").ChildNodes(4).InnerText
                                        Dim INV_Serial As String = docINV.SelectSingleNode("MPS").ChildNodes(5).InnerText
                                        Dim INV_FW As String = docINV.SelectSingleNode("MPS").ChildNodes(6).InnerText
                                        Dim INV_UpTime As String = docINV.SelectSingleNode("MPS").ChildNodes(7).InnerText
                                        Dim INV_Status As String = docINV.SelectSingleNode("MPS").ChildNodes(8).InnerText
                                        Dim INV_Local As String = docINV.SelectSingleNode("MPS").ChildNodes(9).InnerText
                                        Dim INV_Contato As String = docINV.SelectSingleNode("MPS").ChildNodes(10).InnerText
                                        Dim INV_Endereco As String = docINV.SelectSingleNode("MPS").ChildNodes(11).InnerText
                                        Dim INV_Host As String = docINV.SelectSingleNode("MPS").ChildNodes(12).InnerText
                                        Dim INV_Color As String = docINV.SelectSingleNode("MPS").ChildNodes(13).InnerText
                                        Dim INV_Type As String = docINV.SelectSingleNode("MPS").ChildNodes(14).InnerText
                                        Dim INV_Origem As String = ""
                                        Dim HostAgent As String = ""
                                        Try
                                            ' Both trailing elements are optional: if
                                            ' SEARCHPROTOCOL is absent the missing node throws and
                                            ' both stay empty; if only HOSTAGENT is absent the
                                            ' protocol is kept. An empty protocol later turns the
                                            ' origin filter off.
                                            INV_Origem = docINV.SelectSingleNode("MPS").SelectSingleNode("SEARCHPROTOCOL").InnerText
                                            HostAgent = docINV.SelectSingleNode("MPS").SelectSingleNode("HOSTAGENT").InnerText
                                        Catch ex As Exception
                                        End Try

                                        Log.TraceLogTrack(String.Format("{0}\{1}", INV_Cliente, INV_Serial), String.Format("{0} | {1} | {2} | {3}", INV_Modelo, INV_Endereco, INV_Leitura, INV_Host), TraceWrite)
                                        ' Strips the brand prefix for the model catalogue, e.g.
                                        ' brand B and model "B 200" give "200"; the full model
                                        ' text is still what is stored on the device row.
                                        Dim INV_Modelo_Cad As String = INV_Modelo.Replace(INV_Brand & " ", "")
                                        ' A serial ending in a dot loses every dot, not only the
                                        ' last one, e.g. "AB.12." becomes "AB12".
                                        If INV_Serial.EndsWith(".") Then INV_Serial = INV_Serial.Replace(".", "").Trim

                                        ' Case-sensitive comparison with the folder name; any
                                        ' mismatch moves the file aside instead of writing to this
                                        ' database.
                                        If INV_Revenda.Equals(Revenda) Then

                                            'Validação de Cliente
                                            '+--------------------------+--------------------------------------------+
                                            '|   Retorno   |   Função   |                   Detalhe                   |
                                            '|-------------|------------|---------------------------------------------|
                                            '|      > 0    |   OK       |   Retorna ID do Cliente                     |
                                            '|        0    |   DISCARD  |   Cliente não consta cadastrado no sistema  |
                                            '|    -1       |   DISCARD  |   Cliente existe, mas está inativo          |
                                            '|     -2      |   FAIL     |   Falha ao consultar cliente                |
                                            '+--------------------------+--------------------------------------------+
                                            Dim rtnCliente As Integer = Valida_Cliente_Ativo(INV_Cliente, INV_Revenda)
                                            ' A positive result is the customer id, used as the
                                            ' foreign key of the device row.
                                            If rtnCliente > 0 Then
                                                'Verificação e cadastro do Modelo
                                                '+--------------------------+--------------------------------------------+
                                                '|   Retorno   |   Função   |                   Detalhe                   |
                                                '|-------------|------------|---------------------------------------------|
                                                '|      > 0    |   OK       |   Retorna ID do Modelo                      |
                                                '|     -1       |   FAIL     |   Falha no processo de cadastro de modelo   |
                                                '+--------------------------+--------------------------------------------+
                                                Dim rtnModel As Integer = Cadastro_Modelos(INV_Modelo_Cad.Trim, INV_Brand, INV_Revenda.ToLower)
                                                ' A model id of -1 leaves the file untouched, so it
                                                ' is tried again on the next pass.
                                                If rtnModel > 0 Then
                                                    ' False means a database step failed and the file is
                                                    ' kept; True also covers deliberate discards such as
                                                    ' out-of-window dates, ERROR values and origin
                                                    ' rules, so those files are deleted as well.
                                                    If Inventario_Equipamento_Valida_Origem(INV_Revenda, INV_Cliente, rtnCliente, rtnModel, INV_Brand, INV_Modelo, INV_Serial, INV_Leitura, INV_FW, INV_UpTime, INV_Status, INV_Local, INV_Contato, INV_Endereco, INV_Host, INV_Color, INV_Type, INV_Origem, HostAgent).Equals(True) Then
                                                        File.Delete(aINVFiles(i_INV))
                                                    End If
                                                End If
                                            Else
                                                ' Unknown (0) and inactive (-1) customers discard
                                                ' the file; a query failure (-2) matches neither
                                                ' test, so the file stays and is retried next pass.
                                                If rtnCliente.Equals(0) Then File.Delete(aINVFiles(i_INV))
                                                If rtnCliente.Equals(-1) Then File.Delete(aINVFiles(i_INV))
                                            End If
                                        Else
                                            Log.TraceLog("TorneRoService", "Este arquivo, aparentemente, não pertence a esta revenda", True)
                                            Log.TraceLog("TorneRoService", "Revenda Diretório: " & System.IO.Path.GetDirectoryName(aDirs_ac(i_ac)), TraceWrite)
                                            Log.TraceLog("TorneRoService", "Revenda Arquivo: " & INV_Revenda, TraceWrite)
                                            Log.TraceLog("TorneRoService", "Movendo para pasta de inconsistências", TraceWrite)
                                            ' Example: INV_7.xml holding reseller A, found in
                                            ' folder B, becomes INCONSIST\INV_7.A.B.xml; only the
                                            ' last slash-separated segment of the file's reseller
                                            ' value is kept. A move that throws, e.g. because that
                                            ' name already exists, lands in the catch below, which
                                            ' deletes the source file.
                                            File.Move(aINVFiles(i_INV), HDD & "\INCONSIST\" & System.IO.Path.GetFileNameWithoutExtension(aINVFiles(i_INV)) & "." & System.IO.Path.GetFileName(INV_Revenda.Replace("\", "/")) & "." & Revenda & ".xml")
                                        End If
                                    Catch ex As Exception
                                        ' Any parse, conversion or I/O error for this file ends
                                        ' here and the file is deleted, so a malformed file is
                                        ' dropped after one attempt instead of blocking the
                                        ' folder.
                                        Log.TraceLog("TorneRoService", "Falha ao carregar arquivo de inventário " & aINVFiles(i_INV), True)
                                        Log.TraceLog("TorneRoService", ex.Message, True)
                                        Try
                                            ' A failed delete is swallowed, leaving the file in
                                            ' place for the next pass.
                                            My.Computer.FileSystem.DeleteFile(aINVFiles(i_INV))
                                        Catch ex1 As Exception
                                        End Try
                                    End Try
                                    ' Counted whether the file succeeded, failed or was moved.
                                    INV_Count_Files = INV_Count_Files + 1
                                    ' After the 5001st file the loop stops for most resellers,
                                    ' leaving the rest for later passes; the three resellers
                                    ' listed below log the limit and keep going with no cap.
                                    If INV_Count_Files > 5000 Then
                                        Log.TraceLog("TorneRoService_" & Revenda, "Limite de arquivo de inventário atingido. 50000/" & aINVFiles.Count, True)
                                        If Revenda.Equals("JALREBEX") OrElse Revenda.Equals("TALROTRA") OrElse Revenda.Equals("DIGITAL") Then
                                            Log.TraceLog("TorneRoService_" & Revenda, "Toca o baile!", True)
                                        Else
                                            Exit For
                                        End If
                                    End If
                                Next
                                '************************************************************
                                '** INICIO DO PROCESSAMENTO DOS ARQUIVOS DE CONTADOR *******
                                '************************************************************
                                Dim CNT_Count_Files As Integer = 0

                                For i_CNT As Integer = 0 To aCNTFiles.Count - 1
                                    Try
                                        Dim docCNT As New XmlDocument
                                        docCNT.Load(aCNTFiles(i_CNT))
                                        ' Counter files share the MPS root but have seven
                                        ' positional children: reseller, customer, reading time,
                                        ' serial, type, description and value.
                                        Dim CNT_Revenda As String = docCNT.SelectSingleNode("MPS").ChildNodes(0).InnerText
                                        Dim CNT_Cliente As String = docCNT.SelectSingleNode("MPS").ChildNodes(1).InnerText
                                        Dim CNT_Leitura As String = docCNT.SelectSingleNode("MPS").ChildNodes(2).InnerText
                                        Dim CNT_Serial As String = docCNT.SelectSingleNode("MPS").ChildNodes(3).InnerText
                                        Dim CNT_Tipo As String = docCNT.SelectSingleNode("MPS").ChildNodes(4).InnerText
                                        Dim CNT_Descr As String = docCNT.SelectSingleNode("MPS").ChildNodes(5).InnerText
                                        ' Implicit conversion: a non-numeric value throws, and the
                                        ' catch below deletes the file.
                                        Dim CNT_Valor As Integer = docCNT.SelectSingleNode("MPS").ChildNodes(6).InnerText
                                        Dim CNT_Origem As String = ""
                                        Dim HostAgent As String = ""
                                        Try
                                            CNT_Origem = docCNT.SelectSingleNode("MPS").SelectSingleNode("SEARCHPROTOCOL").InnerText
                                            HostAgent = docCNT.SelectSingleNode("MPS").SelectSingleNode("HOSTAGENT").InnerText
                                        Catch ex As Exception
                                        End Try

                                        If CNT_Serial.EndsWith(".") Then CNT_Serial = CNT_Serial.Replace(".", "").Trim

                                        If CNT_Revenda.Equals(Revenda) Then

                                            ' Counters reuse the customer check but skip the model
                                            ' step, since they only attach to a device row that
                                            ' inventory created.
                                            Dim rtnCliente As Integer = Valida_Cliente_Ativo(CNT_Cliente, CNT_Revenda)
                                            If rtnCliente > 0 And CNT_Valor > 0 Then
                                                ' CDate turns the reading time into a date; an
                                                ' unparsable value throws into the catch below and
                                                ' the file is deleted.
                                                If Inventario_Contadores_File_Apont_Valida_Origem(CNT_Revenda.Trim, CNT_Cliente.Trim, rtnCliente, CNT_Serial.Trim, CDate(CNT_Leitura), CNT_Tipo.Trim, CNT_Descr.Trim, CNT_Valor, CNT_Origem, HostAgent).Equals(True) Then
                                                    File.Delete(aCNTFiles(i_CNT))
                                                End If
                                            Else
                                                If rtnCliente.Equals(0) Then File.Delete(aCNTFiles(i_CNT))
                                                If rtnCliente.Equals(-1) Then File.Delete(aCNTFiles(i_CNT))
                                                ' A zero or negative value of an active customer is
                                                ' not recorded either.
                                                If rtnCliente > 0 Then File.Delete(aCNTFiles(i_CNT))
                                            End If


                                        Else
                                            Log.TraceLog("TorneRoService", "Este arquivo, aparentemente, não pertence a esta revenda", True)
                                            Log.TraceLog("TorneRoService", "Revenda Diretório: " & System.IO.Path.GetDirectoryName(aCNTFiles(i_CNT)), TraceWrite)
                                            Log.TraceLog("TorneRoService", "Revenda Arquivo: " & CNT_Revenda, TraceWrite)
                                            Log.TraceLog("TorneRoService", "Movendo para pasta de inconsistências", TraceWrite)
                                            File.Move(aCNTFiles(i_CNT), HDD & "\INCONSIST\" & System.IO.Path.GetFileNameWithoutExtension(aCNTFiles(i_CNT)) & "." & System.IO.Path.GetFileName(CNT_Revenda.Replace("\", "/")) & "." & Revenda & ".xml")
                                        End If
                                    Catch ex As Exception
                                        Log.TraceLog("TorneRoService", "Falha ao carregar arquivo de inventário " & aCNTFiles(i_CNT), True)
                                        Log.TraceLog("TorneRoService", ex.Message, True)
                                        Try
                                            My.Computer.FileSystem.DeleteFile(aCNTFiles(i_CNT))
                                        Catch ex1 As Exception
                                        End Try
                                    End Try
                                    CNT_Count_Files = CNT_Count_Files + 1
                                    ' Same 5001-file cut-off as inventory, but only the two listed
                                    ' resellers are exempt, and the limit message is logged only
                                    ' when the loop actually stops.
                                    If CNT_Count_Files > 5000 Then
                                        If Revenda.Equals("TALROTRA") Or Revenda.Equals("DIGITAL") Then
                                            'Não será considerado limite para estas revendas: a primeira por ser a mais carregada
                                            'do sistema e a segunda para não perder dados de contador na produção
                                        Else
                                            Log.TraceLog("TorneRoService_" & Revenda, "Limite de arquivo de contadores atingido. 50000/" & aCNTFiles.Count, True)
                                            Exit For
                                        End If
                                    End If
                                Next

                                '************************************************************
                                '** INICIO DO PROCESSAMENTO DOS ARQUIVOS DE INVENTARIO DE AGENTES *******
                                '************************************************************
                                Dim AGT_Count_Files As Integer = 0

                                For i_AGT As Integer = 0 To aAGTFiles.Count - 1
                                    Try
                                        Dim docAGT As New XmlDocument
                                        docAGT.Load(aAGTFiles(i_AGT))
                                        ' Agent files use a different root, SRV, with eight
                                        ' positional children: reseller, customer, reading time,
                                        ' host name, OS, address, domain and main version; the
                                        ' address is the sixth child yet is passed after the
                                        ' domain below.
                                        Dim AGT_Revenda As String = docAGT.SelectSingleNode("SRV").ChildNodes(0).InnerText
                                        Dim AGT_Cliente As String = docAGT.SelectSingleNode("SRV").ChildNodes(1).InnerText
                                        Dim AGT_Leitura As String = docAGT.SelectSingleNode("SRV").ChildNodes(2).InnerText
                                        Dim AGT_HostName As String = docAGT.SelectSingleNode("SRV").ChildNodes(3).InnerText
                                        Dim AGT_OS As String = docAGT.SelectSingleNode("SRV").ChildNodes(4).InnerText
                                        Dim AGT_Endereco As String = docAGT.SelectSingleNode("SRV").ChildNodes(5).InnerText
                                        Dim AGT_Domain As String = docAGT.SelectSingleNode("SRV").ChildNodes(6).InnerText
                                        Dim AGT_MainVer As String = docAGT.SelectSingleNode("SRV").ChildNodes(7).InnerText

                                        If AGT_Revenda.Equals(Revenda) Then

                                            ' Agents need only an active customer; no device or
                                            ' model lookup is involved.
                                            Dim rtnCliente As Integer = Valida_Cliente_Ativo(AGT_Cliente, AGT_Revenda)
                                            If rtnCliente > 0 Then
                                                ' Only a database failure returns False and keeps
                                                ' the file; out-of-window dates and readings not
                                                ' newer than the stored one return True and the file
                                                ' is deleted.
                                                If Inventario_Agentes(AGT_Revenda.Trim, AGT_Cliente.Trim, CDate(AGT_Leitura.Trim), AGT_HostName.Trim, AGT_OS.Trim, AGT_Domain.Trim, AGT_Endereco.Trim, AGT_MainVer.Trim).Equals(True) Then
                                                    File.Delete(aAGTFiles(i_AGT))
                                                End If
                                            Else
                                                If rtnCliente.Equals(0) Then File.Delete(aAGTFiles(i_AGT))
                                                If rtnCliente.Equals(-1) Then File.Delete(aAGTFiles(i_AGT))
                                            End If
                                        Else
                                            Log.TraceLog("TorneRoService", "Este arquivo, aparentemente, não pertence a esta revenda", True)
                                            Log.TraceLog("TorneRoService", "Revenda Diretório: " & System.IO.Path.GetDirectoryName(aAGTFiles(i_AGT)), TraceWrite)
                                            Log.TraceLog("TorneRoService", "Revenda Arquivo: " & AGT_Revenda, TraceWrite)
                                            Log.TraceLog("TorneRoService", "Movendo para pasta de inconsistências", TraceWrite)
                                            File.Move(aAGTFiles(i_AGT), HDD & "\INCONSIST\" & System.IO.Path.GetFileNameWithoutExtension(aAGTFiles(i_AGT)) & "." & System.IO.Path.GetFileName(AGT_Revenda.Replace("\", "/")) & "." & Revenda & ".xml")
                                        End If
                                    Catch ex As Exception
                                        Log.TraceLog("TorneRoService", "Falha ao carregar arquivo de inventário de agente " & aAGTFiles(i_AGT), True)
                                        Log.TraceLog("TorneRoService", ex.Message, True)
                                        Try
                                            My.Computer.FileSystem.DeleteFile(aAGTFiles(i_AGT))
                                        Catch ex1 As Exception
                                        End Try
                                    End Try
                                    AGT_Count_Files = AGT_Count_Files + 1
                                    ' Unlike the other two kinds, this limit ends the whole pass,
                                    ' so reseller folders not yet visited wait for the next pass.
                                    If AGT_Count_Files > 5000 Then
                                        Log.TraceLog("TorneRoService_" & Revenda, "Limite de arquivo de agentes atingido. 50000/" & aAGTFiles.Count, True)
                                        Exit Sub
                                    End If
                                Next
                            End If
                            ' Reached only when the connection was opened for this folder;
                            ' OpenConn also closes it before any reuse.
                            conn.Close()
                        End If
                    End If
                Catch ex As Exception
                    ' A failure in one folder is logged and the loop carries on with the next
                    ' folder.
                    Log.TraceLog("TorneRoService_Error_Level_2", ex.Message, True)
                End Try
            Next
        Catch ex As Exception
            ' Catches failures while listing the input folder itself; the pass then ends and Main
            ' starts the next one.
            Log.TraceLog("TorneRoService_Error_Level_1", ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Points the shared connection at the database named after the reseller and opens it. Returns
    ''' False on any failure after forcing the connection closed, which Executar treats as skipping
    ''' this folder until the next pass.
    ''' </summary>
    Public Function OpenConn(ByVal Revenda As String) As Boolean
        Try
            Try
                ' Closed first because ConnectionString cannot be changed on an open connection;
                ' closing a connection that is already closed does nothing.
                conn.Close()
            Catch ex As Exception
                ' A failing close is logged and ignored so the reopen is still attempted.
                Log.TraceLog("TorneRoService_OpenConn_Force_Close", ex.Message, True)
            End Try
            ' The traced copy masks the password; the real string below carries it.
            Log.TraceLog("TorneRoService", "server=" & ServerDB.ToLower & ";uid=" & Usuario.ToLower & ";pwd=****" & ";database=" & Revenda.ToLower, TraceWrite)
            ' Server, user and database names are lowercased; the password is used exactly as
            ' stored.
            conn.ConnectionString = "server=" & ServerDB.ToLower & ";uid=" & Usuario.ToLower & ";pwd=" & Senha & ";database=" & Revenda.ToLower
            conn.Open()
            Log.TraceLog("TorneRoService", "Base aberta!", TraceWrite)
            Log.TraceLog("TorneRoService", "Conn State: " & conn.State, TraceWrite)
            Return True
        Catch ex As Exception
            Log.TraceLog("TorneRoService_OpenConnFailure", ex.Message, True)
            Try
                conn.Close()
            Catch ex2 As Exception
                Log.TraceLog("TorneRoService_OpenConnFailure_Force_Close", ex2.Message, True)
            End Try
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads all settings from one fixed key under HKEY_LOCAL_MACHINE; a missing value falls back
    ''' to the given default, "0" for strings and False for the debug flag. Returns False only if
    ''' reading or converting throws, which makes Executar abandon the pass.
    ''' </summary>
    Public Function LoadConfig() As Boolean
        Try
            Log.TraceLog("TorneRoService", "Carregando configurações...", True)
            ServerDB = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "DatabaseServer", "0")
            Usuario = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "DatabaseUser", "0")
            Senha = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "DatabasePass", "0")
            ' Implicit conversion of the registry value to Boolean; a value that cannot convert
            ' throws and the whole load fails.
            TraceWrite = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "TorneRoServiceDebug", False)
            HDD = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "TorneRoServiceRoot", "0")
            DiscoApont = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ALBEBEX\MPS", "TorneRoServiceApont", "0")

            ' Every setting except the password is logged as loaded, so a wrong registry value
            ' shows up in the trace.
            Log.TraceLog("TorneRoService", "ServerDB: " & ServerDB, True)
            Log.TraceLog("TorneRoService", "User: " & Usuario, True)
            Log.TraceLog("TorneRoService", "Pass: ****", True)
            Log.TraceLog("TorneRoService", "Disco de Trabalho: " & HDD, True)
            Log.TraceLog("TorneRoService", "Disco de Apontamento: " & DiscoApont, True)
            Log.TraceLog("TorneRoService", "Trace: " & TraceWrite, True)
            Log.TraceLog("TorneRoService", "=================================" & vbCr, True)
            Return True
        Catch ex As Exception
            Log.TraceLog("TorneRoService", "Falha ao carregar configurações. " & ex.Message, True)
            Log.TraceLog("TorneRoService", "=================================" & vbCr, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds or creates the manufacturer, then finds or creates the model under it, and returns the
    ''' model id or -1. Each lookup is repeated after its insert to read the id the database
    ''' assigned; when several rows match, the last one read wins.
    ''' </summary>
    Public Function Cadastro_Modelos(ByVal Modelo As String, ByVal Brand As String, ByVal Revenda As String) As Integer
        Log.TraceLog("TorneRoService", "Iniciando a função Cadastro_Modelos para Revenda: " & Revenda & " | Modelo: " & Modelo & " | Brand: " & Brand, TraceWrite)
        Try
            Dim _id_fabricante As Integer = -1
            Dim _id_modelo As Integer = -1

            Log.TraceLog("TorneRoService", "Verificando se o fabricante " & Brand & " está cadastrado", TraceWrite)
            sqlCommand = "SELECT * FROM fabricante WHERE fabricante = @Brand"
            command = New MySqlCommand(sqlCommand, conn)
            command.Parameters.AddWithValue("@Brand", Brand)
            DataReader = command.ExecuteReader

            ' The reader is closed in both branches before the next command, because the
            ' connection allows only one open reader at a time.
            If DataReader.HasRows Then
                While DataReader.Read
                    ' The id is converted through its text form, so any numeric column type
                    ' converts the same way.
                    _id_fabricante = CType(DataReader.Item("id_fabricante").ToString(), Int32)
                End While
                DataReader.Close()
                Log.TraceLog("TorneRoService", "ID para o fabricante " & Brand & ": " & _id_fabricante, TraceWrite)
            Else
                DataReader.Close()
                Log.TraceLog("TorneRoService", "Fabricante " & Brand & " não está cadastrado. Iniciando o cadastro...", TraceWrite)
                sqlCommand = "INSERT INTO fabricante(fabricante) VALUES(@Brand)"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@Brand", Brand)
                command.ExecuteNonQuery()
                Log.TraceLog("TorneRoService", "Efetuado o cadastro para o fabricante " & Brand, TraceWrite)
                'Realizando uma nova verificação de ID
                Log.TraceLog("TorneRoService", "Realizando uma nova consulta...", TraceWrite)
                sqlCommand = "SELECT * FROM fabricante WHERE fabricante = @Brand"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@Brand", Brand)
                DataReader = command.ExecuteReader
                If DataReader.HasRows Then
                    While DataReader.Read
                        _id_fabricante = CType(DataReader.Item("id_fabricante").ToString(), Int32)
                    End While
                    DataReader.Close()
                    Log.TraceLog("TorneRoService", "ID para o fabricante " & Brand & ": " & _id_fabricante, TraceWrite)
                Else
                    DataReader.Close()
                    Log.TraceLog("TorneRoService", "Não foi localizado ID para " & Brand, TraceWrite)
                    ' With no manufacturer id the model step below is skipped and -1 is returned.
                    _id_fabricante = -1
                End If
            End If
            If _id_fabricante > 0 Then
                Log.TraceLog("TorneRoService", "Verificando se o modelo " & Modelo & " está cadastrado", TraceWrite)
                ' The model is looked up by name alone, so an existing row with this name is
                ' returned whatever its manufacturer.
                sqlCommand = "SELECT * FROM modelo WHERE modelo = @Modelo"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@Modelo", Modelo)
                DataReader = command.ExecuteReader

                If DataReader.HasRows Then
                    While DataReader.Read
                        _id_modelo = CType(DataReader.Item("id").ToString(), Int32)
                    End While
                    DataReader.Close()
                Else
                    DataReader.Close()
                    Log.TraceLog("TorneRoService", "Modelo " & Modelo & " não está cadastrado. Iniciando o cadastro...", TraceWrite)
                    sqlCommand = "INSERT INTO modelo(id_fabricante, modelo, imagem) VALUES(@BrandID, @Modelo, @Imagem)"
                    command = New MySqlCommand(sqlCommand, conn)
                    command.Parameters.AddWithValue("@BrandID", _id_fabricante)
                    command.Parameters.AddWithValue("@Modelo", Modelo)
                    ' A fixed placeholder goes into the image column for auto-created models.
                    command.Parameters.AddWithValue("@Imagem", "imagem")
                    command.ExecuteNonQuery()
                    Log.TraceLog("TorneRoService", "Efetuado o cadastro para o modelo " & Modelo, TraceWrite)
                    'Realizando uma nova verificação de ID
                    Log.TraceLog("TorneRoService", "Realizando uma nova consulta...", TraceWrite)
                    sqlCommand = "SELECT * FROM modelo WHERE modelo = @Modelo"
                    command = New MySqlCommand(sqlCommand, conn)
                    command.Parameters.AddWithValue("@Modelo", Modelo)
                    DataReader = command.ExecuteReader
                    If DataReader.HasRows Then
                        While DataReader.Read
                            _id_modelo = CType(DataReader.Item("id").ToString(), Int32)
                        End While
                        DataReader.Close()
                    Else
                        DataReader.Close()
                        Log.TraceLog("TorneRoService", "Não foi localizado ID para " & Modelo, TraceWrite)
                        _id_modelo = -1
                    End If
                End If
            End If
            Return _id_modelo
        Catch ex As Exception
            ' Any database error returns -1, which leaves the inventory file for the next pass.
            Log.TraceLog("TorneRoService", "Falha na função Cadastro_Modelos", TraceWrite)
            Log.TraceLog("TorneRoService", ex.Message, TraceWrite)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Looks up the customer by upper-cased name in the current reseller database; the reseller
    ''' argument only appears in log text, since OpenConn has already chosen the database.
    ''' </summary>
    Public Function Valida_Cliente_Ativo(ByVal Cliente As String, ByVal Revenda As String) As Integer
        ' Sistema com bases separadas por revenda
        ' Esta validação deve verificar se o cliente esta registrado ou não e se o cadastro NÂO está desabilitado
        ' O retorno desta função executa 4 casos: 
        '+--------------------------+--------------------------------------------+
        '|   Retorno   |   Função   |                   Detalhe                   |
        '|-------------|------------|---------------------------------------------|
        '|      > 0    |   OK       |   Retorna ID do Cliente                     |
        '|        0    |   DISCARD  |   Cliente não existe no sistema             |
        '|    -1       |   DISCARD  |   Cliente está desativado no sistema        |
        '|     -2      |   FAIL     |   Falha ao consultar cliente                |
        '+--------------------------+--------------------------------------------+

        Try
            ' The question mark means no row was read, telling an absent customer apart from one
            ' whose status column is set.
            Dim Cliente_Status As String = "?"
            Dim _return As Integer = 0
            Log.TraceLog("TorneRoService", "Verificando o cadastro do Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)

            ' The input is upper-cased before matching; whether case matters beyond that depends
            ' on the column's collation.
            sqlCommand = "SELECT * FROM cliente WHERE nome = @Cliente"
            command = New MySqlCommand(sqlCommand, conn)
            command.Parameters.AddWithValue("@Cliente", Cliente.ToUpper)
            DataReader = command.ExecuteReader

            If DataReader.HasRows Then
                ' If several customers share the name, the last row read decides both status and
                ' id.
                While DataReader.Read
                    Cliente_Status = DataReader.Item("status").ToString()
                    _return = CType(DataReader.Item("id_cliente").ToString(), Int32)
                End While
                DataReader.Close()
            Else
                DataReader.Close()
            End If
            ' Status 'a' returns the id and 'n' returns -1; the comparison is case-sensitive.
            Select Case Cliente_Status
                Case "?"
                    Log.TraceLog("TorneRoService", "Cliente " & Cliente & " não está cadastro para a revenda " & Revenda, TraceWrite)
                    Return 0
                Case "a"
                    Log.TraceLog("TorneRoService", "Cliente " & Cliente & " com cadastro ativo na revenda " & Revenda, TraceWrite)
                    Return _return
                Case "n"
                    Log.TraceLog("TorneRoService", "Cliente " & Cliente & " com cadastro inativo na revenda " & Revenda, TraceWrite)
                    Return -1
                Case Else
            End Select
        Catch ex As Exception
            Log.TraceLog("TorneRoService_Status_Cliente", "Falha ao executar consulta de Status de Cliente", True)
            Log.TraceLog("TorneRoService_Status_Cliente", "Revenda: " & Revenda & " | Cliente: " & Cliente, True)
            ' -2 makes every caller keep the file for the next pass.
            Return -2
        End Try
    End Function

    ''' <summary>
    ''' Returns False only when a database step throws; every discard path returns True so the
    ''' caller deletes the file.
    ''' </summary>
    Public Function Inventario_Equipamento_Valida_Origem(ByVal Revenda As String, ByVal Cliente As String, ByVal Cliente_ID As Integer, ByVal Model_Id As Integer, ByVal Brand As String, _
                                                         ByVal Modelo As String, ByVal Serial As String, ByVal Leitura As String, ByVal Firmware As String, ByVal UpTime As String, _
                                                         ByVal Status As String, ByVal Local As String, ByVal Contato As String, ByVal Endereco As String, ByVal Host As String, _
                                                         ByVal Color As String, ByVal Type As String, ByVal SearchProtocol As String, ByVal HostAgent As String) As Boolean
        ' Sistema com bases separadas por revenda
        ' Esta função deve:
        ' 1. Verificar se o equipamento esta cadastrado.
        '   a. Caso sim
        '       -- Atualizar o cadastro com as informações mais recentes
        '   b. Caso não
        '       -- Inserir este equipamento na base de dados

        ' +--------------------------+--------------------------------------------+
        ' |   Retorno   |   Função   |                   Detalhe                     |
        ' |-------------|------------|------------------------------------------------|
        ' |     true    |   OK       |   Inventário realizado com sucesso             |
        ' |    false    |   FAIL     |   Falha na execução do processo de inventário  |
        ' +-------------+------------+------------------------------------------------+

        ' Criação da variável Min_Date_Cntr
        Dim Min_Date_Cntr As Date = CType("2017-01-01 00:00:00", Date)
        ' The window excludes the fixed lower bound and runs up to one day past the server clock,
        ' e.g. a reading stamped 23 hours ahead passes and one 25 hours ahead is discarded.
        Dim Max_Date_Cntr As Date = Date.Now.AddDays(1)

        ' Converted before the ERROR check and outside the Try, so an unparsable reading time
        ' throws to Executar, whose catch deletes the file.
        Dim Leitura_Date As Date = CType(Leitura, Date)

        ' Devices reporting ERROR as serial or model are logged and discarded without touching the
        ' database.
        If Serial.Equals("ERROR") Or Modelo.Equals("ERROR") Then
            Log.TraceLog("_TorneRoService_Leitura_ERROR", "Arquivo de Inventário com valor ERROR no modelo ou serial. Revenda=" & Revenda & " Cliente=" & Cliente & " Endereço=" & Endereco, True)
            Return True
        End If

        ' Both bounds are checked before any database access.
        If Leitura_Date > Min_Date_Cntr And Leitura_Date <= Max_Date_Cntr Then
            Try
                Dim Device_Id As Integer = -1
                ' Last_Leitura holds the incoming reading time; Last_Attempt receives the stored
                ' update time below.
                Dim Last_Leitura As Date = CType(Leitura, Date)
                Dim Last_Attempt As Date
                Dim Ativa As String = ""
                Dim LastEndereco As String = String.Empty
                Dim DeviceSts As String = "R"
                Dim DeviceOrigem As Integer = 0

                Log.TraceLog("TorneRoService", "Verificando o cadastro do Equipamento: " & Serial & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                ' A NULL excluido reads as 'R', so only an explicit 'T', in any case, later allows
                ' reactivation.
                sqlCommand = "SELECT id_equipamento, atualizacao, ativa, endereco, IFNULL(excluido,'R') as sts_del, origem FROM equipamento WHERE numero_serie = @Serial and cliente_id_cliente = @ClienteId"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@Serial", Serial.Trim)
                command.Parameters.AddWithValue("@ClienteId", Cliente_ID)
                DataReader = command.ExecuteReader

                If DataReader.HasRows Then
                    While DataReader.Read
                        ' The device is keyed by serial plus customer id; with several matches the
                        ' last row read wins.
                        Device_Id = CType(DataReader.Item("id_equipamento").ToString(), Int32)
                        Last_Attempt = CType(DataReader.Item("atualizacao").ToString(), DateTime)
                        Ativa = DataReader.Item("ativa").ToString()
                        LastEndereco = DataReader.Item("endereco").ToString()
                        DeviceSts = DataReader.Item("sts_del").ToString()
                        DeviceOrigem = CType(DataReader.Item("origem").ToString(), Int32)
                    End While
                Else
                    ' 0 selects the insert branch at the end of the method.
                    Device_Id = 0
                End If
                DataReader.Close()

                'Validação origem dados - Este processo é utilizado por algumas revendas para descarte de informações
                If Device_Id > 0 And SearchProtocol <> "" Then
                    If DeviceOrigem.Equals(1) And SearchProtocol.ToLower.Equals("network") Then
                        Log.TraceLog("DISCARD_ORIGEM", String.Format("{0}|{1}|{2} - Descarte de log INV. Definido no MPS como {3}", Cliente, Serial, SearchProtocol, DeviceOrigem), True)
                        Return True
                    ElseIf DeviceOrigem.Equals(2) And SearchProtocol.ToLower.Equals("usb") Then
                        Log.TraceLog("DISCARD_ORIGEM", String.Format("{0}|{1}|{2} - Descarte de log INV. Definido no MPS como {3}", Cliente, Serial, SearchProtocol, DeviceOrigem), True)
                        Return True
                    End If
                End If

                'Cadastro de Equipmento ativo
                If Device_Id > 0 And Ativa.Equals("a") Then
                    ' Only a reading newer than the stored update time rewrites the row, so an
                    ' older file that arrives later leaves the row as it is and is still deleted.
                    If Last_Leitura > Last_Attempt Then
                        Log.TraceLog("TorneRoService", "Atualizando o cadastro do Equipamento: " & Serial & " ID: " & Device_Id & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                        Log.TraceLog("TorneRoService", "Comparando Data do Arquivo (" & Last_Leitura & ") com Data_Banco (" & Last_Attempt & ") = " & Date.Compare(Last_Leitura, Last_Attempt), TraceWrite)
                        ' tipo_cad is set to 'auto' on each automatic update, and the serial is
                        ' rewritten in its trimmed form.
                        sqlCommand = "UPDATE equipamento SET atualizacao=@Leitura, fabricante=@Brand, modelo=@Modelo, numero_serie=@Serial, firmware=@Firmware, powerup=@UpTime, " & _
                                "status=@Status, endereco=@Endereco, hostname=@Host, cor=@Color, id_modelo=@ModelId, tipo=@Type, tipo_cad='auto' WHERE id_equipamento=@DeviceId"
                        command = New MySqlCommand(sqlCommand, conn)
                        command.Parameters.AddWithValue("@Leitura", Last_Leitura)
                        command.Parameters.AddWithValue("@Brand", Brand)
                        command.Parameters.AddWithValue("@Modelo", Modelo)
                        command.Parameters.AddWithValue("@Serial", Serial.Trim)
                        command.Parameters.AddWithValue("@Firmware", Firmware.Trim)
                        command.Parameters.AddWithValue("@UpTime", UpTime)
                        command.Parameters.AddWithValue("@Status", Status)
                        command.Parameters.AddWithValue("@Endereco", Endereco)
                        command.Parameters.AddWithValue("@Host", Host)
                        command.Parameters.AddWithValue("@Color", Color)
                        command.Parameters.AddWithValue("@Type", Type)
                        command.Parameters.AddWithValue("@ModelId", Model_Id)
                        command.Parameters.AddWithValue("@DeviceId", Device_Id)
                        command.ExecuteNonQuery()
                        Log.TraceLog("TorneRoService", "Atualizado o cadastro do Equipamento: " & Serial & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                        ' The old address is the one read before this update, which lets IpChange
                        ' record the move.
                        IpChange(Device_Id, LastEndereco, Endereco, Format(Last_Leitura, "yyyy-MM-dd HH:mm:ss"))
                    End If
                End If

                'Cadastro de Equipmento Inativo
                If Device_Id > 0 And Ativa.Equals("i") Then
                    ' An inactive device is reactivated by a fresh reading only when its excluido
                    ' flag is 'T'; any other inactive device is left unchanged and the file is
                    ' still deleted.
                    If DeviceSts.ToUpper.Equals("T") Then
                        If Last_Leitura > Last_Attempt Then
                            Log.TraceLog("TorneRoService", "Atualizando o cadastro do Equipamento: " & Serial & " ID: " & Device_Id & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                            Log.TraceLog("TorneRoService", "Comparando Data do Arquivo (" & Last_Leitura & ") com Data_Banco (" & Last_Attempt & ") = " & Date.Compare(Last_Leitura, Last_Attempt), TraceWrite)
                            ' Same update as for active devices, plus ativa='a'.
                            sqlCommand = "UPDATE equipamento SET atualizacao=@Leitura, fabricante=@Brand, modelo=@Modelo, numero_serie=@Serial, firmware=@Firmware, powerup=@UpTime, " & _
                                    "status=@Status, endereco=@Endereco, hostname=@Host, cor=@Color, id_modelo=@ModelId, tipo=@Type, tipo_cad='auto', ativa='a' WHERE id_equipamento=@DeviceId"
                            command = New MySqlCommand(sqlCommand, conn)
                            command.Parameters.AddWithValue("@Leitura", Last_Leitura)
                            command.Parameters.AddWithValue("@Brand", Brand)
                            command.Parameters.AddWithValue("@Modelo", Modelo)
                            command.Parameters.AddWithValue("@Serial", Serial.Trim)
                            command.Parameters.AddWithValue("@Firmware", Firmware.Trim)
                            command.Parameters.AddWithValue("@UpTime", UpTime)
                            command.Parameters.AddWithValue("@Status", Status)
                            command.Parameters.AddWithValue("@Endereco", Endereco)
                            command.Parameters.AddWithValue("@Host", Host)
                            command.Parameters.AddWithValue("@Color", Color)
                            command.Parameters.AddWithValue("@Type", Type)
                            command.Parameters.AddWithValue("@ModelId", Model_Id)
                            command.Parameters.AddWithValue("@DeviceId", Device_Id)
                            command.ExecuteNonQuery()
                            Log.TraceLog("TorneRoService_Reativado", "Atualizado o cadastro do Equipamento: " & Serial & " | Cliente: " & Cliente & " | Revenda: " & Revenda, True)
                            IpChange(Device_Id, LastEndereco, Endereco, Format(Last_Leitura, "yyyy-MM-dd HH:mm:ss"))
                        End If
                    End If
                End If

                'Inserção de Equipmento ainda não cadastrado
                If Device_Id.Equals(0) Then
                    Log.TraceLog("TorneRoService", "Inserindo o cadastro do Equipamento: " & Serial & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                    'Quando inserido um novo equipamento é necessario tb incluir o Modelo_id correspondente evitando utilizar o nome do modelo
                    sqlCommand = "INSERT INTO equipamento (nome_equipamento, numero_serie, endereco, ativa, contrato, " & _
                                    "status, powerup, fabricante, modelo, firmware, atualizacao, hostname, cor, tipo, cliente_id_cliente, " & _
                                    "tipo_cad, id_modelo, data_entrada) VALUES " & _
                                    "(@Nome,@Serial,@End,'a','a',@Status,@Up,@Brand,@Model,@FW,@Leitura,@Host,@Cor,@Tipo,@ClienteId,'auto',@ModelId, @dataEntrada)"
                    command = New MySqlCommand(sqlCommand, conn)
                    command.Parameters.AddWithValue("@Nome", Modelo.Trim)
                    command.Parameters.AddWithValue("@Serial", Serial.Trim)
                    command.Parameters.AddWithValue("@End", Endereco)
                    command.Parameters.AddWithValue("@Status", Status)
                    command.Parameters.AddWithValue("@Up", UpTime)
                    command.Parameters.AddWithValue("@Brand", Brand.Trim)
                    command.Parameters.AddWithValue("@Model", Modelo.Trim)
                    command.Parameters.AddWithValue("@FW", Firmware.Trim)
                    ' The reading goes in as the original text here, whereas the update branches
                    ' pass the parsed date.
                    command.Parameters.AddWithValue("@Leitura", Leitura)
                    command.Parameters.AddWithValue("@Host", Host.Trim)
                    command.Parameters.AddWithValue("@Cor", Color)
                    command.Parameters.AddWithValue("@Tipo", Type)
                    command.Parameters.AddWithValue("@ClienteId", Cliente_ID)
                    command.Parameters.AddWithValue("@ModelId", Model_Id)
                    command.Parameters.AddWithValue("@dataEntrada", Leitura)
                    command.ExecuteNonQuery()
                    Log.TraceLog("TorneRoService", "Efetuado cadastro do Equipamento: " & Serial & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                End If
                ' Reached for every device state, including those where nothing was written.
                Return True
            Catch ex As Exception
                ' The reader may still be open if the failure came during the lookup; closing it
                ' keeps the shared connection usable for the next file.
                If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close()
                Log.TraceLog("TorneRoService_Inventario_Equipamento", "Falha ao executar Inventario_Equipamento", True)
                Log.TraceLog("TorneRoService_Inventario_Equipamento", "Revenda: " & Revenda & " | Cliente: " & Cliente, True)
                Log.TraceLog("TorneRoService_Inventario_Equipamento", ex.Message, True)
                Return False
            End Try
        Else
            Log.TraceLog("TorneRoService_Range_DateTime", "Esta leitura de inventário foi descartada pois não se enquadrada no range considerado valido pelo sistema", True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Revenda: " & Revenda, True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Cliente: " & Cliente, True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Serial: " & Serial, True)
            ' Out-of-window readings count as handled, so the caller deletes their files.
            Return True
        End If
    End Function

    ''' <summary>
    ''' Records a counter drop as a notification header plus a detail row. The header id is not
    ''' taken from the insert but found again by matching type, date, customer and both 'nao' flags;
    ''' when several headers match, the last row read wins. Each of the three steps logs its own
    ''' failure and the next still runs, but the detail is written only when an id was found.
    ''' </summary>
    Public Sub Insert_Reset_Counters(ByVal Revenda As String, ByVal Cliente As String, ByVal Serial As String, ByVal Device_Id As Integer, _
                                     ByVal Contador_Nome As String, ByVal Data_Anterior As Date, ByVal Data_Posterior As Date, _
                                     ByVal Contador_Anterior As Integer, ByVal Contador_Posterior As Integer, ByVal Cliente_Id As Integer)
        Dim last_id As Integer = 0
        Log.TraceLog("TorneRoService", "Inserindo evento de reset de contadores para : " & Serial & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
        'Primeiro inserir na tabela NOTIFICACAO e obter o ID
        Try
            ' The notification is dated with the new reading time and starts with both flags set
            ' to 'nao'.
            sqlCommand = "INSERT INTO notificacao (tipo, data_notificacao, id_cliente, visto, desabilitar) VALUES " & _
                                    "(@Tipo, @dtaNot, @CliId, 'nao', 'nao')"
            command = New MySqlCommand(sqlCommand, conn)
            command.Parameters.AddWithValue("@Tipo", "Queda de Contador")
            command.Parameters.AddWithValue("@dtaNot", Data_Posterior)
            command.Parameters.AddWithValue("@CliId", Cliente_Id)
            command.ExecuteNonQuery()
        Catch ex As Exception
            Log.TraceLog("TorneRoService_Reset_Counters", "Falha ao executar Insert_Reset_Counters [Tabela Notificacao]", True)
            Log.TraceLog("TorneRoService_Reset_Counters", "Revenda: " & Revenda & " | Cliente: " & Cliente, True)
            Log.TraceLog("TorneRoService_Reset_Counters", ex.Message, True)
        End Try

        'Depois, se a inserção de certo, obter o Id criados para gravar a tabela notificacao_contador
        Try
            sqlCommand = "SELECT * FROM notificacao WHERE tipo=@Tipo AND data_notificacao=@dtaNot AND id_cliente=@CliId AND visto='nao' AND desabilitar='nao'"
            command = New MySqlCommand(sqlCommand, conn)
            command.Parameters.AddWithValue("@Tipo", "Queda de Contador")
            command.Parameters.AddWithValue("@dtaNot", Data_Posterior)
            command.Parameters.AddWithValue("@CliId", Cliente_Id)
            DataReader = command.ExecuteReader
            If DataReader.HasRows Then
                While DataReader.Read
                    last_id = CType(DataReader.Item("id").ToString(), Int32)
                End While
            End If
            DataReader.Close()
        Catch ex As Exception
            Log.TraceLog("TorneRoService_Reset_Counters", "Falha ao executar Insert_Reset_Counters [Tabela Notificacao 'SELECT']", True)
            Log.TraceLog("TorneRoService_Reset_Counters", "Revenda: " & Revenda & " | Cliente: " & Cliente, True)
            Log.TraceLog("TorneRoService_Reset_Counters", ex.Message, True)
        End Try

        'Agora sim, realizar o insert dos dados na tabela notificacao_contador
        If last_id > 0 Then
            Try
                sqlCommand = "INSERT INTO notificacao_contador (id_notificacao, id_equipamento, descricao, data_anterior, " & _
                                                             "contador_anterior, data_posterior, contador_posterior, id_cliente) VALUES " & _
                                                             "(@IdNotifica, @DeviceId, @Descr, @DtaA, @ContA, @DtaP, @ContP, @CliId)"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@IdNotifica", last_id)
                command.Parameters.AddWithValue("@DeviceId", Device_Id)
                command.Parameters.AddWithValue("@Descr", Contador_Nome.Trim)
                ' The previous date and value come from the last counter file, the current ones
                ' from the incoming reading.
                command.Parameters.AddWithValue("@DtaA", Data_Anterior)
                command.Parameters.AddWithValue("@ContA", Contador_Anterior)
                command.Parameters.AddWithValue("@DtaP", Data_Posterior)
                command.Parameters.AddWithValue("@ContP", Contador_Posterior)
                command.Parameters.AddWithValue("@CliId", Cliente_Id)
                command.ExecuteNonQuery()
            Catch ex As Exception
                Log.TraceLog("TorneRoService_Reset_Counters", "Falha ao executar Insert_Reset_Counters [Tabela notificaco_contador]", True)
                Log.TraceLog("TorneRoService_Reset_Counters", "Revenda: " & Revenda & " | Cliente: " & Cliente, True)
                Log.TraceLog("TorneRoService_Reset_Counters", ex.Message, True)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Upserts one agent row keyed by customer, host name and domain, keeping only the newest
    ''' reading. Returns False only on a database error; out-of-window and older readings return
    ''' True and are discarded by the caller.
    ''' </summary>
    Public Function Inventario_Agentes(ByVal Revenda As String, ByVal Cliente As String, ByVal Leitura As Date, ByVal HostName As String, _
                                       ByVal OS As String, ByVal Domain As String, ByVal Endereco As String, ByVal MainVer As String) As Boolean
        Dim Min_Date_Cntr As Date = CType("2017-01-01 00:00:00", Date)
        Dim Max_Date_Cntr As Date = Date.Now.AddDays(1)
        Dim Leitura_Date As Date = Leitura

        ' Same window as the inventory path, with the same fixed lower bound and one day of leeway
        ' past now.
        If Leitura_Date > Min_Date_Cntr And Leitura_Date <= Max_Date_Cntr Then
            Try
                Dim Last_Leitura As Date = Leitura
                Dim Id_Info As Integer = 0
                Dim Sql_Action As String = ""
                Dim Prev_Leitura As Date
                ' Agents are matched on the customer name text, not the customer id.
                sqlCommand = "SELECT * FROM agentes WHERE cliente = @Cliente and hostname = @Host and dominio = @Domain"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@Cliente", Cliente)
                command.Parameters.AddWithValue("@Host", HostName)
                command.Parameters.AddWithValue("@Domain", Domain)
                DataReader = command.ExecuteReader
                If DataReader.HasRows Then
                    While DataReader.Read
                        Id_Info = CType(DataReader.Item("id").ToString(), Int32)
                        Prev_Leitura = CType(DataReader.Item("leitura").ToString(), DateTime)
                    End While
                    ' An existing row is rewritten only when this reading is strictly newer; an
                    ' equal or older one leaves Sql_Action empty and nothing is written.
                    If Date.Compare(Last_Leitura, Prev_Leitura) > 0 Then
                        Sql_Action = "UPDATE"
                    End If
                Else
                    ' No matching agent yet: the row is inserted with the status column left to
                    ' its default.
                    Sql_Action = "INSERT"
                End If
                DataReader.Close()

                If Sql_Action.Equals("UPDATE") Then
                    ' The update also clears status to NULL.
                    sqlCommand = "UPDATE agentes SET cliente=@Cliente, leitura=@Leitura, hostname=@Host, os=@OS, dominio=@Domain, endereco=@Endereco, mainver=@MainVer, status=NULL " & _
                                    " WHERE id=@ID"
                    command = New MySqlCommand(sqlCommand, conn)
                    command.Parameters.AddWithValue("@ID", Id_Info)
                    command.Parameters.AddWithValue("@Cliente", Cliente)
                    command.Parameters.AddWithValue("@Leitura", Leitura)
                    command.Parameters.AddWithValue("@Host", HostName)
                    command.Parameters.AddWithValue("@OS", OS)
                    command.Parameters.AddWithValue("@Domain", Domain)
                    command.Parameters.AddWithValue("@Endereco", Endereco)
                    command.Parameters.AddWithValue("@MainVer", MainVer)
                    command.ExecuteNonQuery()
                End If
                If Sql_Action.Equals("INSERT") Then
                    sqlCommand = "INSERT INTO agentes(cliente,leitura,hostname,os,dominio,endereco,mainver) VALUES(@Cliente,@Leitura,@Host,@OS,@Domain,@Endereco,@MainVer)"
                    command = New MySqlCommand(sqlCommand, conn)
                    command.Parameters.AddWithValue("@Cliente", Cliente)
                    command.Parameters.AddWithValue("@Leitura", Leitura)
                    command.Parameters.AddWithValue("@Host", HostName)
                    command.Parameters.AddWithValue("@OS", OS)
                    command.Parameters.AddWithValue("@Domain", Domain)
                    command.Parameters.AddWithValue("@Endereco", Endereco)
                    command.Parameters.AddWithValue("@MainVer", MainVer)
                    command.ExecuteNonQuery()
                End If
                Return True
            Catch ex As Exception
                Log.TraceLog("TorneRoService_Inventario_Contadores", "Falha ao executar Inventario_Contadores", True)
                Log.TraceLog("TorneRoService_Inventario_Contadores", "Revenda: " & Revenda & " | Cliente: " & Cliente, True)
                Log.TraceLog("TorneRoService_Inventario_Contadores", ex.Message, True)
                Return False
            End Try
        Else
            Log.TraceLog("TorneRoService_Range_DateTime", "Esta leitura de Invnetário de agente foi descartada pois não se enquadrada no range considerado valido pelo sistema", True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Revenda: " & Revenda, True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Cliente: " & Cliente, True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Servidor: " & HostName, True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Endereco: " & Endereco, True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Leitura: " & Leitura, True)
            Log.TraceLog("TorneRoService_Range_DateTime", "MainVersion: " & MainVer, True)
            Return True
        End If

    End Function

    ''' <summary>
    ''' Records one counter reading both as a per-day XML file under the counter root and as a row
    ''' in contador, using the existing files to decide whether the reading is recorded. Returns
    ''' False only when a database or file step throws, keeping the source file for the next pass;
    ''' every discard returns True.
    ''' </summary>
    Public Function Inventario_Contadores_File_Apont_Valida_Origem(ByVal Revenda As String, ByVal Cliente As String, ByVal Cliente_ID As Integer, ByVal Serial As String, ByVal Leitura As DateTime, _
                                                        ByVal Tipo As String, ByVal Contador As String, ByVal Valor As Integer, ByVal SearchProtocol As String, ByVal HostAgent As String) As Boolean
        ' Sistema com bases separadas por revenda
        ' Esta função deve:
        ' 1. Efetuar a escrita no arquivo xml e na pasta de apontamentos, separando por diretórios

        ' Criação da variável Min_Date_Cntr
        Dim Min_Date_Cntr As Date = CType("2023-01-01 00:00:00", Date)
        ' Counters use their own, later fixed lower bound, with the same one day of leeway past
        ' now.
        Dim Max_Date_Cntr As Date = Date.Now.AddDays(1)

        Dim Leitura_Date As Date = Leitura

        'Definição do caminho completo para o diretório e arquivo de apontamento
        Dim Caminho As String = DiscoApont & "\" & Revenda & "\" & Cliente & "\" & Serial.Trim
        ' Example: root R, reseller V, customer C, serial S and counter PB give
        ' R\V\C\S\PB_<reading day>.xml, so each device keeps at most one file per counter per day.
        Dim CompletePath As String = Caminho & "\" & Contador.ToUpper & "_" & Format(Leitura, "yyyy-MM-dd") & ".xml"

        If Leitura_Date > Min_Date_Cntr And Leitura_Date <= Max_Date_Cntr Then
            Try
                Dim Device_Id As Integer
                Dim LS_Data As DateTime
                Dim Ativa As String = ""
                Dim Start As DateTime = DateTime.Now
                Dim DeviceOrigem As Integer = 0

                Log.TraceLog("TorneRoService", "Consultando ID para o serial: " & Serial, TraceWrite)
                ' Carregar o ID do equipamento, se existir, ja que é necessário garantir o lançamento caso o contador tenha sido reiniciado
                sqlCommand = "SELECT * FROM equipamento WHERE numero_serie = @Serial and cliente_id_cliente = @ClienteId"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@Serial", Serial.Trim)
                command.Parameters.AddWithValue("@ClienteId", Cliente_ID)
                DataReader = command.ExecuteReader

                If DataReader.HasRows Then
                    While DataReader.Read
                        Device_Id = CType(DataReader.Item("id_equipamento").ToString(), Int32)
                        Ativa = DataReader.Item("ativa").ToString()
                        DeviceOrigem = CType(DataReader.Item("origem").ToString(), Int32)
                    End While
                Else
                    Device_Id = 0
                End If
                DataReader.Close()

                ' Time spent on the device lookup is traced per reseller and serial.
                Dim Fim As DateTime = DateTime.Now
                Dim Resultado As TimeSpan = Fim.Subtract(Start)
                Log.TraceLog(Revenda & "_" & Serial & "_Contador", "Tempo de consulta ID e STATUS: " & Resultado.TotalMilliseconds.ToString, TraceWrite)


                'Validação origem dados - Este processo é utilizado por algumas revendas para descarte de informações
                If Device_Id > 0 And SearchProtocol <> "" Then
                    ' Same origin filter as the inventory path.
                    If DeviceOrigem.Equals(1) And SearchProtocol.ToLower.Equals("network") Then
                        Log.TraceLog("DISCARD_ORIGEM", String.Format("{0}|{1}|{2} - Descarte de log CNT. Definido no MPS como {3}", Cliente, Serial, SearchProtocol, DeviceOrigem), True)
                        Return True
                    ElseIf DeviceOrigem.Equals(2) And SearchProtocol.ToLower.Equals("usb") Then
                        Log.TraceLog("DISCARD_ORIGEM", String.Format("{0}|{1}|{2} - Descarte de log CNT. Definido no MPS como {3}", Cliente, Serial, SearchProtocol, DeviceOrigem), True)
                        Return True
                    End If
                End If


                ' Readings for unknown or inactive devices are only logged and still return True,
                ' so the counter file is deleted.
                If Device_Id > 0 And Ativa.Equals("a") Then

                    ' Customer, serial and counter name come from the input file and may hold
                    ' relative segments; a path that resolves outside the counter root is rejected
                    ' and the reading discarded.
                    If CaminhoDentroDaBase(DiscoApont, CompletePath).Equals(False) Then
                        Log.TraceLog("TorneRoService_Inventario_Contadores", "Caminho de apontamento fora do disco de apontamento. Revenda: " & Revenda & " | Cliente: " & Cliente & " | Serial: " & Serial & " | Contador: " & Contador, True)
                        Return True
                    End If

                    ' Iniciando Processo de apontamento de arquivos
                    Start = DateTime.Now

                    'Efetuar a escrita do XML para o diretório de apontamentos e gravação BD
                    If System.IO.Directory.Exists(Caminho).Equals(False) Then
                        System.IO.Directory.CreateDirectory(Caminho)
                    End If

                    Dim aXMLFiles As New ArrayList
                    aXMLFiles.Clear()
                    ' The ISO date in each name sorts lexically in date order, so after Sort the
                    ' last entry is this counter's most recent day file.
                    aXMLFiles.AddRange(System.IO.Directory.GetFiles(Caminho, Contador.ToUpper & "_????-??-??.xml"))
                    aXMLFiles.Sort()
                    If aXMLFiles.Count > 0 Then
                        Dim cntValue As Integer = 0
                        Dim docCNT As New XmlDocument
                        docCNT.Load(aXMLFiles(aXMLFiles.Count - 1))
                        ' The previous file's first child holds the time and the second the value,
                        ' as WriteCntFile writes them; both are converted implicitly.
                        LS_Data = docCNT.SelectSingleNode("MPS").ChildNodes(0).InnerText
                        cntValue = docCNT.SelectSingleNode("MPS").ChildNodes(1).InnerText

                        ' More than 239 whole minutes, i.e. at least four hours, since the last
                        ' recorded reading makes this a new data point. Example: last at 08:00 and
                        ' new at 11:59 gives 239 and falls to the Else; new at 12:00 gives 240 and
                        ' is recorded here.
                        If DateDiff(DateInterval.Minute, LS_Data, Leitura) > 239 Then

                            'Marcar o dia da leitura para reprocessamento da dashboard
                            Dim status_grid As String = Reproc_Dashboard(Format(Leitura, "yyyy-MM-dd"))
                            Log.TraceLog("TorneRoService_DashUpdate", "Apontamento de data para reprocessamento de dashboard para revenda: " & Revenda & " Cliente: " & Cliente, TraceWrite)
                            Log.TraceLog("TorneRoService_DashUpdate", "Resultado: ", TraceWrite)

                            'Verificação se o contador lido caiu em relação ao último apontado para registrar uma notificação
                            'A variável Valor traz o valor apurado no XML de contador
                            'A variável CntValue traz o último valor apontado registrado
                            If cntValue > 0 And Valor < cntValue And Leitura > LS_Data Then
                                ' VB's / divides as floating point and the Integer assignment
                                ' rounds. Example: 700 after 1000 gives 70, below 71, so a drop is
                                ' notified; 710 gives 71 and is not.
                                Dim PercentualAtual As Integer = (Valor / cntValue) * 100
                                If PercentualAtual < 71 Then
                                    Log.TraceLog("TorneRoService", "O contador atual representa " & PercentualAtual & "% em relação ao ultimo contador para o serial: " & Serial & " | Cliente: " & Cliente & " | Revenda: " & Revenda, TraceWrite)
                                    ' Previous time and value come from the last file, the new
                                    ' ones from this reading; Cliente_ID links the notification to
                                    ' the customer.
                                    Insert_Reset_Counters(Revenda.Trim, Cliente.Trim, Serial.Trim, Device_Id, Contador.Trim, LS_Data, Leitura, cntValue, Valor, Cliente_ID)
                                End If
                            End If

                            ' Overwrites the file for the reading's day if one exists, so that
                            ' file always holds the day's latest recorded reading.
                            WriteCntFile(Format(Leitura, "yyyy-MM-dd HH:mm:ss"), Valor, CompletePath)
                            sqlCommand = "INSERT INTO contador (descricao, tipo, contador, data, cliente_id_cliente, equipamento_id_equipamento) VALUES " & _
                                                "(@Descricao, @Tipo, @Contador, @Data, @ClienteId, @DeviceId)"
                            command = New MySqlCommand(sqlCommand, conn)
                            command.Parameters.AddWithValue("@Descricao", Contador.Trim)
                            command.Parameters.AddWithValue("@Tipo", Tipo.Trim)
                            command.Parameters.AddWithValue("@Contador", Valor)
                            command.Parameters.AddWithValue("@Data", Leitura)
                            command.Parameters.AddWithValue("@ClienteId", Cliente_ID)
                            command.Parameters.AddWithValue("@DeviceId", Device_Id)
                            command.ExecuteNonQuery()
                            'Execução de tabela de reports de segunda camada
                            Contadores_Producao(Cliente_ID, Device_Id, Contador.Trim, Tipo.Trim, Leitura, Valor)
                            ' The reseller is passed only for naming the error log.
                            OneCounterPerDay(Cliente_ID, Device_Id, Contador.Trim, Tipo.Trim, Leitura, Valor, Revenda)
                        Else
                            'Dentro do intervalo, apenas grava se ainda não houver arquivo de apontamento para o dia
                            If System.IO.File.Exists(CompletePath).Equals(False) Then
                                WriteCntFile(Format(Leitura, "yyyy-MM-dd HH:mm:ss"), Valor, CompletePath)
                                sqlCommand = "INSERT INTO contador (descricao, tipo, contador, data, cliente_id_cliente, equipamento_id_equipamento) VALUES " & _
                                            "(@Descricao, @Tipo, @Contador, @Data, @ClienteId, @DeviceId)"
                                command = New MySqlCommand(sqlCommand, conn)
                                command.Parameters.AddWithValue("@Descricao", Contador.Trim)
                                command.Parameters.AddWithValue("@Tipo", Tipo.Trim)
                                command.Parameters.AddWithValue("@Contador", Valor)
                                command.Parameters.AddWithValue("@Data", Leitura)
                                command.Parameters.AddWithValue("@ClienteId", Cliente_ID)
                                command.Parameters.AddWithValue("@DeviceId", Device_Id)
                                command.ExecuteNonQuery()
                            End If
                        End If
                    Else
                        ' First reading for this counter on this device: recorded unconditionally.
                        WriteCntFile(Format(Leitura, "yyyy-MM-dd HH:mm:ss"), Valor, CompletePath)
                        sqlCommand = "INSERT INTO contador (descricao, tipo, contador, data, cliente_id_cliente, equipamento_id_equipamento) VALUES " & _
                                            "(@Descricao, @Tipo, @Contador, @Data, @ClienteId, @DeviceId)"
                        command = New MySqlCommand(sqlCommand, conn)
                        command.Parameters.AddWithValue("@Descricao", Contador.Trim)
                        command.Parameters.AddWithValue("@Tipo", Tipo.Trim)
                        command.Parameters.AddWithValue("@Contador", Valor)
                        command.Parameters.AddWithValue("@Data", Leitura)
                        command.Parameters.AddWithValue("@ClienteId", Cliente_ID)
                        command.Parameters.AddWithValue("@DeviceId", Device_Id)
                        command.ExecuteNonQuery()
                        'Execução de tabela de reports de segunda camada
                        Contadores_Producao(Cliente_ID, Device_Id, Contador.Trim, Tipo.Trim, Leitura, Valor)
                        OneCounterPerDay(Cliente_ID, Device_Id, Contador.Trim, Tipo.Trim, Leitura, Valor, Revenda)
                    End If

                    ' Finalizando processo de apontamento de arquivos
                    Fim = DateTime.Now
                    Resultado = Fim.Subtract(Start)
                    Log.TraceLog(Revenda & "_" & Serial & "_Contador", "Tempo de operacao HDD Full: " & Resultado.TotalMilliseconds.ToString, TraceWrite)

                Else
                    Log.TraceLog("TorneRoService", "Esta leitura foi desconsiderada por não haver cadastro para o Serial ou o mesmo estar desabilitado no inventário!", TraceWrite)
                    Log.TraceLog("TorneRoService", "Serial: " & Serial, TraceWrite)
                    Log.TraceLog("TorneRoService", "Cliente: " & Cliente, TraceWrite)
                    Log.TraceLog("TorneRoService", "Revenda: " & Revenda, TraceWrite)
                    Log.TraceLog("TorneRoService", "Device_Id/Ativa: " & Device_Id & "/" & Ativa, TraceWrite)
                End If
                ' Also the result for unknown devices and origin discards.
                Return True
            Catch ex As Exception
                ' Same reader cleanup as the inventory path, for a failure during the device
                ' lookup.
                If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close()
                Log.TraceLog("TorneRoService_Inventario_Contadores", "Falha ao executar Inventario_Contadores", True)
                Log.TraceLog("TorneRoService_Inventario_Contadores", "Revenda: " & Revenda & " | Cliente: " & Cliente, True)
                Log.TraceLog("TorneRoService_Inventario_Contadores", ex.Message, True)
                Return False
            End Try
        Else
            Log.TraceLog("TorneRoService_Range_DateTime", "Esta leitura de contador foi descartada pois não se enquadrada no range considerado valido pelo sistema", True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Revenda: " & Revenda, True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Cliente: " & Cliente, True)
            Log.TraceLog("TorneRoService_Range_DateTime", "Serial: " & Serial, True)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Resolves both paths, including .. segments, and checks the target starts with the base plus
    ''' a separator, ignoring case. Example: base C:\base and target C:\base\a\..\..\x.xml resolve
    ''' to C:\base\ and C:\x.xml, giving False; the trailing separator also keeps C:\base2\f.xml
    ''' from passing.
    ''' </summary>
    Private Function CaminhoDentroDaBase(ByVal Base As String, ByVal Caminho As String) As Boolean
        Dim baseFull As String = System.IO.Path.GetFullPath(Base & "\")
        Dim caminhoFull As String = System.IO.Path.GetFullPath(Caminho)
        Return caminhoFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Writes a two-element XML file with the reading time and value, creating or overwriting
    ''' FileName; a value of zero or below writes nothing and still returns True.
    ''' Inventario_Contadores reads the file back expecting LEITURA first and VALOR second.
    ''' </summary>
    Public Function WriteCntFile(ByVal Leitura As String, ByVal Valor As Integer, ByVal FileName As String) As Boolean
        If Valor > 0 Then
            Try
                Log.TraceLog("TorneRoService", "Escrevendo XML de Arquivo de apontamento", TraceWrite)

                Dim xmlWrite As New XmlTextWriter(FileName, Nothing)
                xmlWrite.WriteStartDocument()
                xmlWrite.Formatting = System.Xml.Formatting.Indented
                xmlWrite.WriteStartElement("MPS")
                xmlWrite.WriteElementString("LEITURA", Leitura)
                xmlWrite.WriteElementString("VALOR", CType(Valor, String))
                xmlWrite.WriteEndElement()
                ' Close ends the document and flushes it to disk.
                xmlWrite.Close()
                Return True
            Catch ex As Exception
                Log.TraceLog("TorneRoService", "Falha ao escrever XML de apontamento", True)
                Log.TraceLog("TorneRoService", ex.StackTrace, True)
                Return False
            End Try
        Else
            ' Callers in this module pass only positive values, because Executar filters out
            ' counters of zero or below earlier.
            Log.TraceLog("TorneRoService", "Arquivo " & FileName & " possui valor do contador igual a 0", TraceWrite)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Sets the day's dashboard_update row to status N, inserting it when absent. Returns "OK", or
    ''' the exception message instead of throwing, after closing the shared reader if the lookup
    ''' failed.
    ''' </summary>
    Public Function Reproc_Dashboard(ByVal Dia As String) As String
        Try
            Dim comando As String = String.Empty
            sqlCommand = "SELECT * FROM dashboard_update WHERE dia = @dia"
            command = New MySqlCommand(sqlCommand, conn)
            command.Parameters.AddWithValue("@dia", Dia)
            DataReader = command.ExecuteReader
            If DataReader.HasRows Then
                comando = "update"
            Else
                comando = "insert"
            End If
            DataReader.Close()
            If comando.Equals("update") Then
                ' Only status effectively changes; dia is set to the value it is matched on.
                sqlCommand = "UPDATE dashboard_update SET dia=@dia, status=@status WHERE dia=@dia"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@dia", Dia)
                command.Parameters.AddWithValue("@status", "N")
                command.ExecuteNonQuery()
            End If
            If comando.Equals("insert") Then
                sqlCommand = "INSERT INTO dashboard_update (dia, status) VALUES (@dia, @status)"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@dia", Dia)
                command.Parameters.AddWithValue("@status", "N")
                command.ExecuteNonQuery()
            End If
            Return "OK"
        Catch ex As Exception
            Try
                DataReader.Close()
            Catch ex1 As Exception
            End Try
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Records an address change for a device in ip_change. Nothing is written when the address is
    ''' unchanged, the table is absent from this reseller's database, or the new address is not an
    ''' IP literal, such as a host name. Returns False only if a step throws; callers here ignore
    ''' the result.
    ''' </summary>
    Public Function IpChange(ByVal idEquipamento As Integer, ByVal enderecoOld As String, ByVal enderecoNew As String, ByVal leitura As String) As Boolean
        Try
            ' Plain string comparison: any textual difference, including case or spacing, counts
            ' as a change.
            If enderecoOld <> enderecoNew Then
                If TemTabela("ip_change").Equals(False) Then
                    Return True
                End If
                If isIP(enderecoNew).Equals(False) Then
                    Return True
                End If
                sqlCommand = "INSERT INTO ip_change (id_equipamento, endereco_old, endereco_new, data_change) VALUES (@idEquip, @old, @new, @data)"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@idEquip", idEquipamento)
                command.Parameters.AddWithValue("@old", enderecoOld)
                command.Parameters.AddWithValue("@new", enderecoNew)
                command.Parameters.AddWithValue("@data", leitura)
                command.ExecuteNonQuery()
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks whether the current database has a table by this name through SHOW TABLES LIKE with
    ''' the name as parameter; any error counts as absent.
    ''' </summary>
    Public Function TemTabela(ByVal Tabela As String) As Boolean
        Dim _return As Boolean = False
        Try
            command = New MySqlCommand("show tables like @tabela", conn)
            command.Parameters.AddWithValue("@tabela", Tabela)
            DataReader = command.ExecuteReader
            If DataReader.HasRows Then
                _return = True
            Else
                Log.TraceLog("Debugando", "Este banco não possui a tabele " & Tabela, TraceWrite)
            End If
            DataReader.Close()
            Return _return
        Catch ex As Exception
            Log.TraceLog("Debugando", "Falha ao consultar tabela.", TraceWrite)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Accepts any string that IPAddress.TryParse accepts, IPv4 or IPv6; the parameter is untyped,
    ''' so a value is converted at run time and a conversion failure returns False.
    ''' </summary>
    Public Function isIP(ByVal Endereco) As Boolean
        Try
            Dim _ipAddress As System.Net.IPAddress
            Return System.Net.IPAddress.TryParse(Endereco, _ipAddress)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Keeps one row per device, counter description and day in contador_resumo, holding the day's
    ''' latest recorded reading. data_ref is the reading's day at midnight, e.g. a reading at 14:30
    ''' gets 00:00 of that same day; the update runs first and the insert follows only when it
    ''' reports zero rows.
    ''' </summary>
    Public Sub OneCounterPerDay(ByVal ID_Cliente As Integer, ByVal ID_Equip As Integer, ByVal Desc As String, ByVal Tipo As String, ByVal DataHora As DateTime, ByVal Contador As Integer, ByVal Revenda As String)
        Try
            sqlCommand = "UPDATE contador_resumo SET data = @data, contador = @contador, data_update = @dtupdate WHERE data_ref = @dataref AND equipamento_id_equipamento = @id_equipamento AND descricao = @descr"
            command = New MySqlCommand(sqlCommand, conn)
            command.Parameters.AddWithValue("@data", Format(DataHora, "yyyy-MM-dd HH:mm:ss"))
            command.Parameters.AddWithValue("@contador", Contador)
            command.Parameters.AddWithValue("@dtupdate", Format(Date.Now, "yyyy-MM-dd HH:mm:ss"))
            command.Parameters.AddWithValue("@dataref", Format(DataHora, "yyyy-MM-dd 00:00:00"))
            command.Parameters.AddWithValue("@descr", Desc)
            command.Parameters.AddWithValue("@id_equipamento", ID_Equip)
            Dim regs As Integer = command.ExecuteNonQuery()
            command.Dispose()
            If regs.Equals(0) Then
                sqlCommand = "INSERT INTO `contador_resumo`(`tipo`, `descricao`, `data`, `contador`, `cliente_id_cliente`, `equipamento_id_equipamento`, `data_ref`, `data_update`) VALUES (@tipo,@descr,@data,@contador,@idcliente,@id_equipamento,@dataref,@dtupdate)"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@tipo", Tipo)
                command.Parameters.AddWithValue("@descr", Desc)
                command.Parameters.AddWithValue("@data", Format(DataHora, "yyyy-MM-dd HH:mm:ss"))
                command.Parameters.AddWithValue("@contador", Contador)
                command.Parameters.AddWithValue("@idcliente", ID_Cliente)
                command.Parameters.AddWithValue("@id_equipamento", ID_Equip)
                command.Parameters.AddWithValue("@dataref", Format(DataHora, "yyyy-MM-dd 00:00:00"))
                command.Parameters.AddWithValue("@dtupdate", Format(Date.Now, "yyyy-MM-dd HH:mm:ss"))
                command.ExecuteNonQuery()
                command.Dispose()
                Log.TraceLog("OneCounterPerDay", "Contador inserido. ID_EQUIP/DATA/DATAREF/DESCR/CONTADOR: " & ID_Equip & "/" & Format(DataHora, "yyyy-MM-dd HH:mm:ss") & "/" & Format(DataHora, "yyyy-MM-dd 00:00:00") & "/" & Desc & "/" & Contador, TraceWrite)
            End If
        Catch ex As MySql.Data.MySqlClient.MySqlException
            Log.TraceLog("TorneRoService" & Revenda, "OneCounterPerDay(). Erro na operação. " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps a single latest-value row per customer, device and counter description in
    ''' contador_prod, updating it if found and inserting it otherwise. Returns "OK", or the
    ''' exception message instead of throwing.
    ''' </summary>
    Public Function Contadores_Producao(ByVal ID_Cliente As Integer, ByVal ID_Equip As Integer, ByVal Desc As String, ByVal Tipo As String, ByVal DataHora As DateTime, ByVal Contador As Integer) As String
        Try
            Dim comando As String = String.Empty
            ' The date plays no part in the match, so the table holds one value per counter
            ' regardless of day.
            sqlCommand = "SELECT * FROM contador_prod WHERE cliente_id_cliente=@Cliente AND equipamento_id_equipamento=@Equip AND descricao=@Descr"
            command = New MySqlCommand(sqlCommand, conn)
            command.Parameters.AddWithValue("@Cliente", ID_Cliente)
            command.Parameters.AddWithValue("@Equip", ID_Equip)
            command.Parameters.AddWithValue("@Descr", Desc)
            DataReader = command.ExecuteReader
            If DataReader.HasRows Then
                comando = "update"
            Else
                comando = "insert"
            End If
            DataReader.Close()
            If comando.Equals("update") Then
                sqlCommand = "UPDATE contador_prod SET tipo=@Tipo, " & _
                        "contador=@Contador, data=@Data WHERE cliente_id_cliente=@ClienteId AND equipamento_id_equipamento=@DeviceId AND descricao=@Descricao"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@Descricao", Desc)
                command.Parameters.AddWithValue("@Tipo", Tipo)
                command.Parameters.AddWithValue("@Contador", Contador)
                command.Parameters.AddWithValue("@Data", DataHora)
                command.Parameters.AddWithValue("@ClienteId", ID_Cliente)
                command.Parameters.AddWithValue("@DeviceId", ID_Equip)
                command.ExecuteNonQuery()
            End If
            If comando.Equals("insert") Then
                sqlCommand = "INSERT INTO contador_prod (descricao, tipo, contador, data, cliente_id_cliente, equipamento_id_equipamento) VALUES " & _
                        "(@Descricao, @Tipo, @Contador, @Data, @ClienteId, @DeviceId)"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@Descricao", Desc)
                command.Parameters.AddWithValue("@Tipo", Tipo)
                command.Parameters.AddWithValue("@Contador", Contador)
                command.Parameters.AddWithValue("@Data", DataHora)
                command.Parameters.AddWithValue("@ClienteId", ID_Cliente)
                command.Parameters.AddWithValue("@DeviceId", ID_Equip)
                command.ExecuteNonQuery()
            End If
            Return "OK"
        Catch ex As Exception
            Try
                DataReader.Close()
            Catch ex1 As Exception
            End Try
            Return ex.Message
        End Try
    End Function


End Module
