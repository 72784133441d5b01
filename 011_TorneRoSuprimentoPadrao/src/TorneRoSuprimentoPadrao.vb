' Runs a timer-driven background service that keeps a catalogue of standard supply materials in
' step across XML reading files, a central material table and partner databases. On each timer
' tick Rotine stops the clock and reloads settings from the registry. It then upserts each pending
' XML reading into gestao.material_padrao, deleting the file once exactly one row is confirmed.
' Next it finds partner databases flagged for automatic registration and registers supply types,
' items, model compatibilities and default items in that order. The database methods share one
' connection, one command and one reader field, so they run one after another and each reader must
' be closed before the next query. Rotina follows a similar upsert path, but instead of
' registering partners it mirrors active and inactive materials into reference XML files on disk.
Imports System.Timers
Imports MySql.Data.MySqlClient
Imports System.Xml

Public Class TorneRoSuprimentoPadrao

    ''' <summary>
    ''' Drives the periodic work. The routines stop it when they start and restart it when they
    ''' finish, so the interval counts from the end of one run to the start of the next rather than
    ''' setting a fixed cadence.
    ''' </summary>
    Dim ClockSpl As New Timers.Timer
    ''' <summary>
    ''' Shared by the database methods, each of which assigns a new command to it. A helper called
    ''' partway through a method, such as GetIdTipo, replaces the caller's command, so callers build
    ''' their own command only after those helper calls return.
    ''' </summary>
    Dim command As MySqlCommand
    ''' <summary>
    ''' The single connection used by the queries. OpenConn and OpenDatabase1 reconfigure this same
    ''' object, OpenDatabase may dispose it and assign a new one, and CloseDatabase disposes it at
    ''' the end of each Rotine run.
    ''' </summary>
    Dim conn As New MySqlConnection
    ''' <summary>
    ''' Shared reader. The connection allows only one open reader at a time, so methods close it
    ''' before issuing another command on conn.
    ''' </summary>
    Dim DataReader As MySqlDataReader
    Dim Trace As New Debug


    '=== Config file data ============================================================================================================================================================
    Dim ServerDB As String
    Dim Usuario As String
    Dim Senha As String
    ''' <summary>
    ''' Set by LoadConfig. OpenConn passes it as the third argument of its connection traces, while
    ''' most other trace calls pass a literal True or False.
    ''' </summary>
    Dim TraceWrite As Boolean

    ''' <summary>
    ''' Names of partner databases that CarregaBancos selects on each Rotine run. The list is
    ''' cleared and rebuilt each time and left empty when listing fails.
    ''' </summary>
    Dim Parceiros As New ArrayList 'Lista de Base de dados
    ''' <summary>
    ''' Root folder read from the registry. Incoming readings are taken as *.xml files from its
    ''' SPL_DATABASE subfolder.
    ''' </summary>
    Dim DiscoSuprimentos As String 'Local físico de registros dos suprimentos



    ''' <summary>
    ''' Arms the timer for a first run 1.5 seconds after start. The longer interval between runs is
    ''' set only at the end of each routine.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Quando o serviço é iniciado, esse método é chamado.
        Trace.TraceLog(My.Application.Info.AssemblyName, "Iniciando serviço...", True)
        ClockSpl.Interval = 1500
        ' Elapsed is handled by Rotine, and System.Timers.Timer raises that event on a thread-pool
        ' thread rather than on the thread that started the service.
        AddHandler ClockSpl.Elapsed, AddressOf Me.Rotine
        ClockSpl.Start()
        Trace.TraceLog(My.Application.Info.AssemblyName, "Serviço iniciado!", True)

    End Sub

    ''' <summary>
    ''' Stops the timer before disposing it, so no further Elapsed events are raised once shutdown
    ''' begins.
    ''' </summary>
    Protected Overrides Sub OnStop()
        Trace.TraceLog(My.Application.Info.AssemblyName, "Finalizando serviço...", True)
        ClockSpl.Stop()
        ClockSpl.Dispose()

        Trace.TraceLog(My.Application.Info.AssemblyName, "Serviço finalizado!", True)
    End Sub

    ''' <summary>
    ''' Reloads the connection settings, debug flag and storage root from the registry and logs them
    ''' with the password masked. Both routines call it at the start of each run, so registry edits
    ''' take effect on the next cycle without a restart. Any exception is logged and reported as
    ''' False, which makes the caller skip that run's database work.
    ''' </summary>
    Public Function LoadConfig() As Boolean
        Try
            Trace.TraceLog(My.Application.Info.AssemblyName, "Carregando configurações...", True)
            ' Registry.GetValue returns the default "0" when the value name is missing under an
            ' existing key, and Nothing when the key itself is absent. Such values cause no error
            ' here; they fail only later, when a connection built from them is opened.
            ServerDB = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\DOCSERVICE\MPS", "DatabaseServer", "0")
            Usuario = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\DOCSERVICE\MPS", "DatabaseUser", "0")
            Senha = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\DOCSERVICE\MPS", "DatabasePass", "0")
            ' The stored value is converted implicitly to Boolean, and a missing value gives the
            ' default False.
            TraceWrite = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\DOCSERVICE\MPS", "TorneRoSuprimentoPadraoDebug", False)
            DiscoSuprimentos = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\DOCSERVICE\MPS", "DorreLioRoot", "0")

            Trace.TraceLog(My.Application.Info.AssemblyName, "ServerDB: " & ServerDB, True)
            Trace.TraceLog(My.Application.Info.AssemblyName, "Usuário: " & Usuario, True)
            ' Logs eight asterisks when a password is set and an empty string when it is not, so
            ' the log shows whether one exists without showing it.
            Trace.TraceLog(My.Application.Info.AssemblyName, "Senha: " & If(String.IsNullOrEmpty(Senha), "", "********"), True)
            Trace.TraceLog(My.Application.Info.AssemblyName, "TraceWrite: " & TraceWrite, True)
            Trace.TraceLog(My.Application.Info.AssemblyName, "Disco Suprimentos: " & DiscoSuprimentos, True)

            Return True
        Catch ex As Exception
            Trace.TraceLog(My.Application.Info.AssemblyName, "Falha ao carregar configurações", True)
            Trace.TraceLog(My.Application.Info.AssemblyName, ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the server, user, password and trace settings from CONFIG.xml in the application
    ''' folder, reading them under a root MPS element. It sets no storage root, so DiscoSuprimentos
    ''' keeps whatever value it already had.
    ''' </summary>
    Public Function LoadConfigOld() As Boolean
        Try
            Trace.TraceLog(My.Application.Info.AssemblyName, "Carregando configurações...", True)
            Dim Xml As New XmlDocument
            Xml.Load(My.Application.Info.DirectoryPath & "\CONFIG.xml")

            ' SelectSingleNode returns Nothing for a missing element, so an absent root or child
            ' raises a NullReferenceException that the Catch turns into False.
            ServerDB = Xml.SelectSingleNode("MPS").SelectSingleNode("SERVERDB").InnerText
            Usuario = Xml.SelectSingleNode("MPS").SelectSingleNode("USUARIO").InnerText
            Senha = Xml.SelectSingleNode("MPS").SelectSingleNode("SENHA").InnerText
            ' The TRACE text is converted to Boolean: "True" or "False" converts, while text that
            ' cannot be parsed throws and the load reports False.
            TraceWrite = Xml.SelectSingleNode("MPS").SelectSingleNode("TRACE").InnerText

            Trace.TraceLog(My.Application.Info.AssemblyName, "ServerDB: " & ServerDB, True)
            Trace.TraceLog(My.Application.Info.AssemblyName, "Usuário: " & Usuario, True)
            Trace.TraceLog(My.Application.Info.AssemblyName, "Senha: " & If(String.IsNullOrEmpty(Senha), "", "********"), True)
            Trace.TraceLog(My.Application.Info.AssemblyName, "TraceWrite: " & TraceWrite, True)

            Return True
        Catch ex As Exception
            Trace.TraceLog(My.Application.Info.AssemblyName, "Falha ao carregar configurações", True)
            Trace.TraceLog(My.Application.Info.AssemblyName, ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Upserts pending readings into material_padrao through a connection opened on the gestao
    ''' database, then mirrors that table to reference XML files. Active rows are written to files
    ''' and inactive rows have their file removed. The timer is restarted with a one-minute interval
    ''' whether or not the work succeeded.
    ''' </summary>
    Public Sub Rotina()
        ' Stopping the timer first keeps it from firing again while this run is still working.
        ClockSpl.Stop()
        Trace.TraceLog(My.Application.Info.AssemblyName, "Iniciando rotina...", True)
        Try

            '=== Carrega os materiais orginados de leituras  ======================================================================================================================
            Trace.TraceLog(My.Application.Info.AssemblyName, "Carregando materiais oriundos de leituras...", True)
            Dim TempList As New ArrayList
            TempList.Clear()
            ' The file list is taken before LoadConfig runs, so it uses the root loaded by an
            ' earlier call. Files that appear after this snapshot wait for the next run.
            TempList.AddRange(IO.Directory.GetFiles(DiscoSuprimentos & "\SPL_DATABASE", "*.xml"))
            Trace.TraceLog(My.Application.Info.AssemblyName, "Numero de leituras para processar: " & TempList.Count, True)

            Trace.TraceLog(My.Application.Info.AssemblyName, "Iniciando processamento...", True)

            ' When configuration cannot be loaded or the connection fails, the whole database
            ' phase is skipped and the reading files stay in place for the next run.
            If LoadConfig.Equals(True) Then
                ' Opens conn with gestao as the default database, which is why the SQL below names
                ' material_padrao without a schema.
                If OpenConn("gestao").Equals(True) Then
                    '=== Adiciona e atualiza itens na base ========================================================================================================================
                    For Each Leitura In TempList
                        Try
                            Trace.TraceLog(My.Application.Info.AssemblyName, "Inserindo/Atualizando...", True)

                            'Declara as variaveis
                            Dim xmlInsert As New XmlDocument
                            xmlInsert.Load(Leitura)
                            Dim oFabricante As String = xmlInsert.SelectSingleNode("SINF").SelectSingleNode("FABRICANTE").InnerText
                            Dim oModelo As String = xmlInsert.SelectSingleNode("SINF").SelectSingleNode("MODELO").InnerText
                            Dim oTipo As String = xmlInsert.SelectSingleNode("SINF").SelectSingleNode("TIPO").InnerText
                            Dim oCor As String = xmlInsert.SelectSingleNode("SINF").SelectSingleNode("COR").InnerText
                            Dim AfetadasUpdate As Integer

                            ' The UPDATE writes back the same values it filters on, so no column
                            ' changes. Its returned row count works as an existence check for this
                            ' fabricante/modelo/tipo/cor combination, which relies on the count
                            ' reporting matched rows rather than only rows whose values changed.
                            command = New MySqlCommand("UPDATE material_padrao 
                                                            SET 
                                                            fabricante=@fabricante,
                                                            modelo_equipamento=@modelo,
                                                            material_tipo=@tipo,
                                                            material_cor=@cor
                                                            WHERE
                                                            fabricante=@fabricante AND
                                                            modelo_equipamento=@modelo AND
                                                            material_tipo=@tipo AND
                                                            material_cor=@cor", conn)
                            command.Parameters.AddWithValue("@fabricante", oFabricante)
                            command.Parameters.AddWithValue("@modelo", oModelo)
                            command.Parameters.AddWithValue("@tipo", oTipo)
                            command.Parameters.AddWithValue("@cor", oCor)
                            AfetadasUpdate = command.ExecuteNonQuery()

                            Trace.TraceLog(My.Application.Info.AssemblyName, "Afetadas: " & AfetadasUpdate, True)

                            ' Zero matches means the combination is new. It is inserted, and
                            ' AfetadasUpdate is overwritten with the INSERT's count, normally 1.
                            If AfetadasUpdate.Equals(0) Then
                                command = New MySqlCommand("INSERT INTO material_padrao 
                                                            (fabricante,modelo_equipamento,material_tipo,material_cor)
                                                            VALUES (@fabricante,@modelo,@tipo,@cor)", conn)
                                command.Parameters.AddWithValue("@fabricante", oFabricante)
                                command.Parameters.AddWithValue("@modelo", oModelo)
                                command.Parameters.AddWithValue("@tipo", oTipo)
                                command.Parameters.AddWithValue("@cor", oCor)
                                AfetadasUpdate = command.ExecuteNonQuery()
                                Trace.TraceLog(My.Application.Info.AssemblyName, "Inserido com sucesso!", True)
                            Else
                                Trace.TraceLog(My.Application.Info.AssemblyName, "Atualizado com sucesso!", True)
                            End If

                            ' The reading file is deleted only when exactly one row was inserted
                            ' or matched. Example: two existing duplicate rows give a count of 2,
                            ' so the file stays and is processed again next run. An exception
                            ' anywhere in the Try also leaves the file for a retry.
                            If AfetadasUpdate.Equals(1) Then
                                My.Computer.FileSystem.DeleteFile(Leitura)
                            End If

                        Catch ex As Exception
                            Trace.TraceLog(My.Application.Info.AssemblyName, "Falha na operação de inserçao/atualização: " & ex.Message, True)
                        End Try
                        ' Pauses 100 ms after each file, including failed ones, so 50 readings add
                        ' about 5 seconds to the run.
                        System.Threading.Thread.Sleep(100)
                    Next

                    Trace.TraceLog(My.Application.Info.AssemblyName, "Iniciando espelhamento para disco de materiais cadastrados...", True)
                    ' Active rows of material_padrao are mirrored to reference XML files,
                    ' overwriting any earlier file for the same combination.
                    command = New MySqlCommand("SELECT * FROM material_padrao where ativo=1", conn)
                    DataReader = command.ExecuteReader()
                    If DataReader.HasRows Then
                        While DataReader.Read
                            Write_Reference_Xml(
                            DataReader("fabricante").ToString,
                            DataReader("modelo_equipamento").ToString,
                            DataReader("material_tipo").ToString,
                            DataReader("material_cor").ToString,
                            DataReader("material_pn").ToString,
                            DataReader("material_capacidade").ToString)
                        End While
                    End If
                    ' Closed before the next ExecuteReader because the connection accepts only one
                    ' open reader.
                    DataReader.Close()

                    Trace.TraceLog(My.Application.Info.AssemblyName, "Iniciando espelhamento e exclusão de suprimentos desativados", True)
                    ' Inactive rows are handled after active ones. When an active and an inactive
                    ' row share fabricante, modelo, tipo and cor, their shared file ends up
                    ' deleted.
                    command = New MySqlCommand("SELECT * FROM material_padrao where ativo=0", conn)
                    DataReader = command.ExecuteReader()
                    If DataReader.HasRows Then
                        While DataReader.Read
                            Delete_Reference_Xml(
                            DataReader("fabricante").ToString,
                            DataReader("modelo_equipamento").ToString,
                            DataReader("material_tipo").ToString,
                            DataReader("material_cor").ToString,
                            DataReader("material_pn").ToString,
                            DataReader("material_capacidade").ToString)
                        End While
                    End If
                    DataReader.Close()

                    '=============================================================================================================================================================
                    conn.Close()

                End If

            End If

            Trace.TraceLog(My.Application.Info.AssemblyName, "Finalizando rotina!", True)
        Catch ex As Exception
            Trace.TraceLog(My.Application.Info.AssemblyName, "Falha ao executar rotina: " & ex.Message, True)
        End Try

        Trace.TraceLog(My.Application.Info.AssemblyName, "====================", True)
        Trace.TraceLog(My.Application.Info.AssemblyName, "", True)

        ' 1000 * 60 = 60,000 ms, so the next run starts one minute after this one finishes.
        ClockSpl.Interval = (1000 * 60) 'Tempo de reinicio em milis
        ClockSpl.Start()
    End Sub

    ''' <summary>
    ''' Opens conn on the named database. A connection that is not closed is closed first and then
    ''' given a new connection string. Server, user and database name are lower-cased, while the
    ''' password is kept as given. Returns False, after logging, if either closing or opening fails.
    ''' </summary>
    Public Function OpenConn(banco As String) As Boolean
        '=== Encerra conexão se o database estiver aberto ================================================================================================================================
        Try
            If conn.State.Equals(ConnectionState.Closed) = False Then
                Trace.TraceLog(My.Application.Info.AssemblyName, "A conexão estava <> de closed", TraceWrite)
                conn.Close()
            End If
        Catch ex As Exception
            Trace.TraceLog(My.Application.Info.AssemblyName, "Falha ao encerrar conexão: " & ex.Message, TraceWrite)
            Return False
        End Try
        '=== Faz a abertura da conexão ===================================================================================================================================================

        Try
            Trace.TraceLog(My.Application.Info.AssemblyName, "Abrindo conexão com a bade de dados...", TraceWrite)
            ' The logged copy of the connection string masks the password; only the string
            ' assigned to ConnectionString carries it.
            Trace.TraceLog(My.Application.Info.AssemblyName, "server=" & ServerDB.ToLower & ";uid=" & Usuario.ToLower & ";pwd=********" & ";database=" & banco.ToLower, TraceWrite)
            conn.ConnectionString = "server=" & ServerDB.ToLower & ";uid=" & Usuario.ToLower & ";pwd=" & Senha & ";database=" & banco.ToLower
            conn.Open()
            Trace.TraceLog(My.Application.Info.AssemblyName, "Base de dados aberta!", TraceWrite)
            Trace.TraceLog(My.Application.Info.AssemblyName, "Conn State: " & conn.State.ToString, TraceWrite)
            Return True
        Catch ex As Exception
            Trace.TraceLog(My.Application.Info.AssemblyName, "Falha ao abrir o banco de dados de " & banco, True)
            Trace.TraceLog(My.Application.Info.AssemblyName, ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works like the overload above but puts no database in the connection string, so queries on
    ''' this connection must qualify each table with its schema.
    ''' </summary>
    Public Function OpenConn() As Boolean
        '=== Encerra conexão se o database estiver aberto ================================================================================================================================
        Try
            If conn.State.Equals(ConnectionState.Closed) = False Then
                Trace.TraceLog(My.Application.Info.AssemblyName, "A conexão estava <> de closed", TraceWrite)
                conn.Close()
            End If
        Catch ex As Exception
            Trace.TraceLog(My.Application.Info.AssemblyName, "Falha ao encerrar conexão: " & ex.Message, TraceWrite)
            Return False
        End Try
        '=== Faz a abertura da conexão ===================================================================================================================================================

        Try

            Trace.TraceLog(My.Application.Info.AssemblyName, "Abrindo conexão com o SGBD...", TraceWrite)
            Trace.TraceLog(My.Application.Info.AssemblyName, "server=" & ServerDB.ToLower & ";uid=" & Usuario.ToLower & ";pwd=********", TraceWrite)
            conn.ConnectionString = "server=" & ServerDB.ToLower & ";uid=" & Usuario.ToLower & ";pwd=" & Senha
            conn.Open()
            Trace.TraceLog(My.Application.Info.AssemblyName, "Conexão com SGBD aberta!", TraceWrite)
            Trace.TraceLog(My.Application.Info.AssemblyName, "Conn State: " & conn.State.ToString, TraceWrite)
            Return True

        Catch ex As Exception
            Trace.TraceLog(My.Application.Info.AssemblyName, "Falha ao abrir conexão com o SGBD.", True)
            Trace.TraceLog(My.Application.Info.AssemblyName, ex.Message, True)
            Return False
        End Try
    End Function


    '=== Cria, atualiza ou remove arquivo de reerencia ==================================================================================================================================

    Public Sub Write_Reference_Xml(Fabricante As String, Modelo_Equipamento As String, Material_Tipo As String, Material_Cor As String, Material_PN As String, Material_Capacidade As Integer)
        ' Writes one reference file per fabricante, modelo, tipo and cor, under the SPL_REFERENCE
        ' folder of the application directory rather than under DiscoSuprimentos. The file holds
        ' all six values inside a SINF root that uses the same element names as the incoming
        ' readings, plus PN and CAPACIDADE. Failures are logged with both paths instead of being
        ' raised.
        Dim oXML As String = ""
        Dim oXMLPath As String = ""
        Try

            ' Each path part passes through RemoveSpecialChars. Example: fabricante "Alfa", modelo
            ' "M200/dn", tipo "Toner" and cor "Preto" give
            ' SPL_REFERENCE\Alfa\M200dn\Toner_Preto.xml. Rows that differ only in PN or capacity
            ' share one file, and the last one written wins.
            oXMLPath = My.Application.Info.DirectoryPath & "\SPL_REFERENCE\" & RemoveSpecialChars(Fabricante) & "\" & RemoveSpecialChars(Modelo_Equipamento)
            If System.IO.Directory.Exists(oXMLPath).Equals(False) Then
                System.IO.Directory.CreateDirectory(oXMLPath)
            End If
            oXML = oXMLPath & "\" & RemoveSpecialChars(Material_Tipo) & "_" & RemoveSpecialChars(Material_Cor) & ".xml"

            ' Passing Nothing as the encoding makes XmlTextWriter write UTF-8, and opening by file
            ' name replaces any existing file of that name.
            Dim writer As New XmlTextWriter(oXML, Nothing)
            writer.WriteStartDocument()
            writer.Formatting = Formatting.Indented
            writer.WriteStartElement("SINF")
            writer.WriteElementString("FABRICANTE", Fabricante)
            writer.WriteElementString("MODELO", Modelo_Equipamento)
            writer.WriteElementString("TIPO", Material_Tipo)
            writer.WriteElementString("COR", Material_Cor)
            writer.WriteElementString("PN", Material_PN)
            writer.WriteElementString("CAPACIDADE", Material_Capacidade)
            writer.Close()

        Catch ex As Exception

            ' These failures are traced under the name Suprimento_Referencia rather than the
            ' assembly name, followed by both paths to show which file failed.
            Trace.TraceLog("Suprimento_Referencia", "Falha ao escrever arquivo de referencia. " & ex.Message, True)
            Trace.TraceLog("Suprimento_Referencia", "oXML: " & oXML, True)
            Trace.TraceLog("Suprimento_Referencia", "oXMLPath: " & oXMLPath, True)
            Trace.TraceLog("Suprimento_Referencia", "======================================================", True)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the reference file that Write_Reference_Xml produces for the same fabricante,
    ''' modelo, tipo and cor, deriving the path the same way. PN and capacity play no part in the
    ''' path. A missing file is not an error, and other failures are only logged.
    ''' </summary>
    Public Sub Delete_Reference_Xml(Fabricante As String, Modelo_Equipamento As String, Material_Tipo As String, Material_Cor As String, Material_PN As String, Material_Capacidade As Integer)
        Dim oXML As String = ""
        Dim oXMLPath As String = ""
        Try

            oXMLPath = My.Application.Info.DirectoryPath & "\SPL_REFERENCE\" & RemoveSpecialChars(Fabricante) & "\" & RemoveSpecialChars(Modelo_Equipamento)

            oXML = oXMLPath & "\" & RemoveSpecialChars(Material_Tipo) & "_" & RemoveSpecialChars(Material_Cor) & ".xml"

            If System.IO.File.Exists(oXML).Equals(True) Then
                My.Computer.FileSystem.DeleteFile(oXML)
            End If


        Catch ex As Exception

            Trace.TraceLog("Suprimento_Referencia", "Falha ao excluir arquivo de referencia. " & ex.Message, True)
            Trace.TraceLog("Suprimento_Referencia", "oXML: " & oXML, True)
            Trace.TraceLog("Suprimento_Referencia", "oXMLPath: " & oXMLPath, True)
            Trace.TraceLog("Suprimento_Referencia", "======================================================", True)
        End Try
    End Sub

    ''' <summary>
    ''' Strips the characters / \ | ? : * &lt; &gt; and the double quote, none of which Windows
    ''' accepts in a file name, so database values can serve as folder and file names. Example:
    ''' "M200/dn" becomes "M200dn". Values that differ only in these characters map to the same
    ''' name, and a Nothing argument raises an exception.
    ''' </summary>
    Public Function RemoveSpecialChars(Text As String) As String
        Return Text.Replace("/", "").Replace("\", "").Replace("|", "").Replace("?", "").Replace(":", "").Replace("*", "").Replace("<", "").Replace(">", "").Replace("""", "")
    End Function

    ''' <summary>
    ''' Timer handler for the main cycle. It reloads configuration and upserts pending readings into
    ''' gestao.material_padrao on a server-level connection. For the partner databases flagged for
    ''' automatic registration, it fetches the materials that fit their unassigned active models and
    ''' registers them. The connection is closed and disposed afterwards even when a step failed,
    ''' and the timer restarts with a 10-second interval.
    ''' </summary>
    Public Sub Rotine()
        ClockSpl.Stop()
        Trace.TraceLog(My.Application.Info.AssemblyName, "Iniciando rotina...", True)

        Try

            ' Configuration is loaded before the file list is taken, so the folder comes from the
            ' registry value current for this run.
            If LoadConfig.Equals(True) Then

                '=== Carrega os materiais orginados de leituras  ======================================================================================================================
                Trace.TraceLog(My.Application.Info.AssemblyName, "Carregando materiais oriundos de leituras...", True)
                Dim TempList As New ArrayList
                TempList.Clear()
                TempList.AddRange(IO.Directory.GetFiles(DiscoSuprimentos & "\SPL_DATABASE", "*.xml"))
                Trace.TraceLog(My.Application.Info.AssemblyName, "Numero de leituras para processar: " & TempList.Count, True)

                Trace.TraceLog(My.Application.Info.AssemblyName, "Iniciando processamento...", True)

                ' OpenDatabase connects without a default database, which is why each table below
                ' is qualified with gestao or a partner schema.
                If OpenDatabase.Equals(True) Then

                    '=== Adiciona e atualiza itens na base ========================================================================================================================
                    For Each Leitura In TempList
                        Try

                            ' The per-file traces here pass False as the third argument, whereas
                            ' the matching traces in Rotina pass True.
                            Trace.TraceLog(My.Application.Info.AssemblyName, "Inserindo/Atualizando...", False)

                            'Carrega arquivo .xml do item
                            Dim xmlInsert As New XmlDocument
                            xmlInsert.Load(Leitura)
                            Dim oFabricante As String = xmlInsert.SelectSingleNode("SINF").SelectSingleNode("FABRICANTE").InnerText
                            Dim oModelo As String = xmlInsert.SelectSingleNode("SINF").SelectSingleNode("MODELO").InnerText
                            Dim oTipo As String = xmlInsert.SelectSingleNode("SINF").SelectSingleNode("TIPO").InnerText
                            Dim oCor As String = xmlInsert.SelectSingleNode("SINF").SelectSingleNode("COR").InnerText
                            Dim AfetadasUpdate As Integer

                            ' Uses the same existence-check UPDATE as Rotina, fully qualified
                            ' because the connection has no default database. A count of 0 leads
                            ' to the INSERT below.
                            command = New MySqlCommand("UPDATE gestao.material_padrao 
                                                            SET 
                                                            gestao.material_padrao.fabricante=@fabricante,
                                                            gestao.material_padrao.modelo_equipamento=@modelo,
                                                            gestao.material_padrao.material_tipo=@tipo,
                                                            gestao.material_padrao.material_cor=@cor
                                                            WHERE
                                                            gestao.material_padrao.fabricante=@fabricante AND
                                                            gestao.material_padrao.modelo_equipamento=@modelo AND
                                                            gestao.material_padrao.material_tipo=@tipo AND
                                                            gestao.material_padrao.material_cor=@cor", conn)
                            command.Parameters.AddWithValue("@fabricante", oFabricante)
                            command.Parameters.AddWithValue("@modelo", oModelo)
                            command.Parameters.AddWithValue("@tipo", oTipo)
                            command.Parameters.AddWithValue("@cor", oCor)
                            AfetadasUpdate = command.ExecuteNonQuery()

                            Trace.TraceLog(My.Application.Info.AssemblyName, "Afetadas: " & AfetadasUpdate, False)

                            If AfetadasUpdate.Equals(0) Then
                                command = New MySqlCommand("INSERT INTO gestao.material_padrao
                                                            (gestao.material_padrao.fabricante,gestao.material_padrao.modelo_equipamento,gestao.material_padrao.material_tipo,gestao.material_padrao.material_cor)
                                                            VALUES (@fabricante,@modelo,@tipo,@cor)", conn)
                                command.Parameters.AddWithValue("@fabricante", oFabricante)
                                command.Parameters.AddWithValue("@modelo", oModelo)
                                command.Parameters.AddWithValue("@tipo", oTipo)
                                command.Parameters.AddWithValue("@cor", oCor)
                                AfetadasUpdate = command.ExecuteNonQuery()
                                Trace.TraceLog(My.Application.Info.AssemblyName, "Inserido com sucesso!", False)
                            Else
                                Trace.TraceLog(My.Application.Info.AssemblyName, "Atualizado com sucesso!", False)
                            End If

                            ' As in Rotina, the reading is removed only on a count of exactly 1.
                            ' No pause is taken between files in this loop.
                            If AfetadasUpdate.Equals(1) Then
                                My.Computer.FileSystem.DeleteFile(Leitura)
                            End If

                        Catch ex As Exception
                            Trace.TraceLog(My.Application.Info.AssemblyName, "Falha na operação de inserçao/atualização: " & ex.Message, True)
                        End Try
                    Next

                    '===== Inicio do cadstro Automático =======================================================================================================================
                    '=========================================================================================================================================================
                    '=== Inicia o processo de cadastro de cada banco =========================================================================================================
                    CarregaBancos()
                    ' CarregaBancos has just rebuilt Parceiros. Each partner is handled in its own
                    ' Try, so a failure in one database is logged and the loop moves on to the
                    ' next.
                    For Each Parceiro In Parceiros
                        Trace.TraceLog(My.Application.Info.AssemblyName, "====================", True)
                        Trace.TraceLog(My.Application.Info.AssemblyName, "Iniciando processo de cadastro automático para " & Parceiro.ToString.ToUpper, True)

                        '=== Carrega lista de itens disponíveis
                        Try

                            ' QueryMateriais builds the candidate query with the partner's schema
                            ' name substituted. ObterTabela reads the results fully into memory
                            ' and closes the reader, which frees the connection for the many
                            ' commands Cadastro_Material issues while it walks the table.
                            command = New MySqlCommand(QueryMateriais(Parceiro), conn)
                            Dim TabelaMateriais As DataTable = ObterTabela(command.ExecuteReader)
                            command.Dispose()
                            Trace.TraceLog(My.Application.Info.AssemblyName, "Total de materiais para compatibilizar: " & TabelaMateriais.Rows.Count, True)

                            ' An empty table means the partner's active models all have a default
                            ' item already, or no active material matches them, so nothing is
                            ' registered.
                            If TabelaMateriais.Rows.Count > 0 Then
                                Cadastro_Material(Parceiro, TabelaMateriais)
                            End If

                        Catch ex As Exception
                            Trace.TraceLog(My.Application.Info.AssemblyName, "Falha no processo de cadastro automático para " & Parceiro.ToString.ToUpper, True)
                            Trace.TraceLog(My.Application.Info.AssemblyName, ex.Message, True)
                        End Try
                    Next
                    Trace.TraceLog(My.Application.Info.AssemblyName, "====================", True)


                End If
            End If

            Trace.TraceLog(My.Application.Info.AssemblyName, "Finalizando rotina!", True)
        Catch ex As Exception
            Trace.TraceLog(My.Application.Info.AssemblyName, "Falha ao executar rotina: " & ex.Message, True)
        End Try

        ' Runs after the Try so the connection is released on success and on failure. The disposed
        ' connection reports Closed, so OpenDatabase builds a fresh one on the next run.
        CloseDatabase()

        Trace.TraceLog(My.Application.Info.AssemblyName, "====================", True)
        Trace.TraceLog(My.Application.Info.AssemblyName, "", True)

        ' 1000 * 10 = 10,000 ms between the end of this run and the start of the next.
        ClockSpl.Interval = (1000 * 10) 'Tempo de reinicio em milis
        ClockSpl.Start()
    End Sub


    '=== Cadastro de materiais ===============================================================================================================================
    '=========================================================================================================================================================

    '=== Nome de base de dados entre crases para uso em SQL
    Private Function NomeBancoSql(Nome As String) As String
        ' Wraps a database name in backticks for use as an SQL identifier, doubling any backtick
        ' inside it; Nothing becomes an empty name. Example: "a`b" becomes `a``b`. Callers insert
        ' the result by text replacement, since schema names cannot be passed as query parameters.
        Return "`" & If(Nome, "").Replace("`", "``") & "`"
    End Function

    '=== Carrega lista de itens disponíveis
    Public Function QueryMateriais(Parceiro As String) As String
        ' Pairs each active partner model that has no default item with every active, displayed
        ' standard material of the same vendor and model. The first derived table takes equipment
        ' with ativa = 'a' whose model id is absent from item_padrao, one row per model, and
        ' builds MODEL as vendor, space and model name. The join therefore needs
        ' modelo_equipamento to carry the vendor prefix: "Alfa" and "M200" give "Alfa M200". Each
        ' occurrence of the schema prefix in the text is replaced by the quoted partner name.
        Return "SELECT 
	compatibilizar.ID,
	compatibilizar.VENDOR,
	compatibilizar.SINGLE_MODEL,
	compatibilizar.MODEL,
	base_materiais.MAT_TIPO,
	base_materiais.MAT_COR,
	base_materiais.PN,
	base_materiais.CAPACIDADE
FROM
	(SELECT 
		j0nb0v1.equipamento.id_modelo AS ID,
			j0nb0v1.modelo.modelo AS SINGLE_MODEL,
			j0nb0v1.fabricante.fabricante AS VENDOR,
			CONCAT(j0nb0v1.fabricante.fabricante, ' ', j0nb0v1.modelo.modelo) AS MODEL
	FROM
		j0nb0v1.equipamento, j0nb0v1.modelo, j0nb0v1.fabricante
	WHERE
		j0nb0v1.equipamento.id_modelo NOT IN (SELECT 
				j0nb0v1.item_padrao.id_modelo
			FROM
				j0nb0v1.item_padrao
			GROUP BY j0nb0v1.item_padrao.id_modelo)
			AND j0nb0v1.equipamento.ativa = 'a'
			AND j0nb0v1.equipamento.id_modelo = j0nb0v1.modelo.id
			AND j0nb0v1.modelo.id_fabricante = j0nb0v1.fabricante.id_fabricante
	GROUP BY j0nb0v1.equipamento.id_modelo) AS compatibilizar,
	(SELECT 
		gestao.material_padrao.fabricante AS VENDOR,
			gestao.material_padrao.modelo_equipamento AS MODEL,
			gestao.material_padrao.material_tipo AS MAT_TIPO,
			gestao.material_padrao.material_cor AS MAT_COR,
			gestao.material_padrao.material_pn AS PN,
			gestao.material_padrao.material_capacidade AS CAPACIDADE
	FROM
		gestao.material_padrao
	WHERE
		gestao.material_padrao.ativo = 1
			AND gestao.material_padrao.exibir = 1) AS base_materiais
WHERE
	compatibilizar.VENDOR = base_materiais.VENDOR
		AND compatibilizar.MODEL = base_materiais.MODEL".Replace("j0nb0v1", NomeBancoSql(Parceiro))
    End Function

    ''' <summary>
    ''' Copies a reader's result into a DataTable so the reader can be closed before further
    ''' commands run on the shared connection. Columns are taken from the schema table in order, and
    ''' a name already added is skipped. Each row is then filled by position.
    ''' </summary>
    Public Function ObterTabela(ByVal reader As MySqlDataReader) As DataTable
        Dim tabelaEsquema As DataTable = reader.GetSchemaTable()
        Dim tabelaDestino As New DataTable

        ' Criamos as colunas no DataTable destino usando as propriedades no DataTable esquema
        For Each linha As DataRow In tabelaEsquema.Rows

            ' Verifique que a coluna não existe no DataTable destino
            If Not tabelaDestino.Columns.Contains(linha("ColumnName")) Then
                ' Adicionamos para o DataTable destino uma cópia da coluna com base nos dados do DataTable esquema
                Dim coluna As New DataColumn

                coluna.ColumnName = linha("ColumnName").ToString()
                ' The uniqueness, nullability and read-only flags come from the reader's schema
                ' rows, so the copied table enforces the same constraints.
                coluna.Unique = Convert.ToBoolean(linha("IsUnique"))
                coluna.AllowDBNull = Convert.ToBoolean(linha("AllowDbNull"))
                coluna.ReadOnly = Convert.ToBoolean(linha("IsReadOnly"))

                tabelaDestino.Columns.Add(coluna)

            End If
        Next

        ' Preenchemos o DataTable destino 
        While reader.Read()

            Dim novaLinha As DataRow = tabelaDestino.NewRow()

            ' Values are copied by ordinal, so the table column at index i receives the reader's
            ' field at index i.
            For intIndex As Integer = 0 To (tabelaDestino.Columns.Count - 1)

                novaLinha.Item(intIndex) = reader.GetValue(intIndex)

            Next

            tabelaDestino.Rows.Add(novaLinha)

        End While

        ' The reader is closed here, so callers must not use it after this call.
        reader.Close()
        Return tabelaDestino

    End Function

    ''' <summary>
    ''' Rebuilds Parceiros by listing the databases on the server and keeping those for which
    ''' EhPraCasdastrar returns True. The names are collected and the reader closed before any check
    ''' runs, because each check issues its own query on the same connection. On failure the list is
    ''' emptied, so no partner is processed this run.
    ''' </summary>
    Public Sub CarregaBancos()
        Trace.TraceLog(My.Application.Info.AssemblyName, "Carregando lista de base de dados de parceiros MPS", True)
        Dim TempoExec As DateTime = DateTime.Now
        Try

            Dim BancosSGBD As New ArrayList
            BancosSGBD.Clear()
            Parceiros.Clear()
            command = New MySqlCommand("Show Databases", conn)
            DataReader = command.ExecuteReader()
            If DataReader.HasRows Then
                While DataReader.Read
                    BancosSGBD.Add(DataReader("Database").ToString)
                End While
            End If
            DataReader.Close()
            command.Dispose()

            For Each Base In BancosSGBD

                If EhPraCasdastrar(Base).Equals(True) Then
                    Parceiros.Add(Base)
                End If
            Next

            Trace.TraceLog(My.Application.Info.AssemblyName, "Bases Carregadas: " & Parceiros.Count & " | Tempo gasto nesta etapa: " & Tempo_Exec(TempoExec), True)
        Catch ex As Exception
            DataReader.Close()
            command.Dispose()
            Trace.TraceLog(My.Application.Info.AssemblyName, "Falha na execução CarregaBancos(). " & ex.Message, True)
            Parceiros.Clear()
        End Try
    End Sub

    Public Function Tempo_Exec(Start As DateTime) As String
        Try
            ' Formats the elapsed milliseconds with six decimals using the current culture's
            ' separator; for example, 12.3456789 ms becomes "12.345679 ms".
            Return DateTime.Now.Subtract(Start).TotalMilliseconds.ToString("0.000000") & " ms"
        Catch ex As Exception
            Return "Erro calculo tempo. " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Opens a server-level connection, looping until the connection is found Closed. If it is open
    ''' or in another state, CloseDatabase is called and the loop tries again; once it is Closed,
    ''' the connection string is set, the connection opened and server details logged. A
    ''' MySqlException closes the connection and returns False, while other exception types
    ''' propagate to the caller.
    ''' </summary>
    Public Function OpenDatabase1()

        Trace.TraceLog(My.Application.Info.AssemblyName, "Abrindo conexão com o SGBD...", True)

        Do

            Try

                Trace.TraceLog(My.Application.Info.AssemblyName, "Status da conexão antes da abertura: " & conn.State.ToString, True)
                If conn.State.Equals(ConnectionState.Closed) = False Then
                    CloseDatabase()
                    Trace.TraceLog(My.Application.Info.AssemblyName, "Comando Close() efetuado. Executando nova tentativa...", True)
                Else
                    Trace.TraceLog(My.Application.Info.AssemblyName, "Estabelecendo conexão...", True)
                    conn.ConnectionString = "server=" & ServerDB.ToLower & ";uid=" & Usuario.ToLower & ";pwd=" & Senha
                    conn.Open()
                    Trace.TraceLog(My.Application.Info.AssemblyName, "SGBD Server: " & conn.DataSource, True)
                    Trace.TraceLog(My.Application.Info.AssemblyName, "SGBD Server Version: " & conn.ServerVersion, True)
                    Trace.TraceLog(My.Application.Info.AssemblyName, "SGBD Server Thread ID: " & conn.ServerThread, True)
                    Exit Do
                End If

            Catch ex As MySqlException
                Trace.TraceLog(My.Application.Info.AssemblyName, "Falha em OpenDatabase() : " & ex.Message, True)
                CloseDatabase()
                Return False
            End Try

        Loop
        Return True

    End Function

    ''' <summary>
    ''' Makes sure conn is open on the server without a default database. A missing, closed or
    ''' broken connection is disposed and replaced by a new one built from the current settings, so
    ''' a server or password changed in the registry is picked up, while a connection that is
    ''' already open is reused. Only MySqlException is caught and turned into False.
    ''' </summary>
    Public Function OpenDatabase() As Boolean

        Try
            '=== Cria nova estância de conexão caso esta esteja fechada ==========================================================================
            If conn Is Nothing OrElse conn.State = ConnectionState.Closed OrElse conn.State = ConnectionState.Broken Then
                conn?.Dispose()
                conn = New MySqlConnection("server=" & ServerDB.ToLower & ";uid=" & Usuario.ToLower & ";pwd=" & Senha)
            End If

            '=== Abre conexão caso esteja fechada ================================================================================================
            If Not conn.State = ConnectionState.Open Then
                conn.Open()
            End If

            Trace.TraceLog(My.Application.Info.AssemblyName, "SGBD Server: " & conn.DataSource, True)
            Return True

        Catch ex As MySqlException
            Trace.TraceLog(My.Application.Info.AssemblyName, "Falha em OpenDatabase(): " & ex.Message, True)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Closes and disposes conn, logging each step. A MySqlException during Close still disposes
    ''' the connection and returns False. Because conn is disposed rather than set to Nothing,
    ''' OpenDatabase replaces it before the next use.
    ''' </summary>
    Public Function CloseDatabase()
        Try
            Trace.TraceLog(My.Application.Info.AssemblyName, "Finalizando conexão...", True)
            conn.Close()
            Trace.TraceLog(My.Application.Info.AssemblyName, "Liberando recursos...", True)
            conn.Dispose()
        Catch ex As MySqlException
            Trace.TraceLog(My.Application.Info.AssemblyName, "Falha em CloseDatabase() : " & ex.Message, True)
            Trace.TraceLog(My.Application.Info.AssemblyName, "Liberando recursos...", True)
            conn.Dispose()
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Reports whether a database has automatic registration enabled, by reading spl_auto_cad from
    ''' its config table. When several rows exist the last one read decides, and no rows gives
    ''' False. A database without that table or column makes the query fail, which is logged and
    ''' reported as False, so CarregaBancos can probe every database on the server.
    ''' </summary>
    Public Function EhPraCasdastrar(parceiro As String) As Boolean
        Dim QueryParaValidar As String = "SELECT bancoparceiro.config.spl_auto_cad FROM bancoparceiro.config".Replace("bancoparceiro", NomeBancoSql(parceiro))
        Dim Sim As Boolean = False
        Try
            command = New MySqlCommand(QueryParaValidar, conn)
            DataReader = command.ExecuteReader()
            If DataReader.HasRows Then
                While DataReader.Read
                    ' The column value is converted implicitly to Boolean, so a NULL value raises
                    ' and ends in the Catch.
                    Sim = DataReader("spl_auto_cad")
                End While
            End If
            DataReader.Close()
            command.Dispose()

            Return Sim
        Catch ex As Exception
            Trace.TraceLog(My.Application.Info.AssemblyName, "Falha ao validar se o Cadastro Automático está ativo : " & ex.Message, True)
            DataReader.Close()
            command.Dispose()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Registers one partner's candidate materials in four dependent steps: types, items, model
    ''' compatibility, then default items. Each step reads ids created by the one before, so a step
    ''' that returns False stops the chain for this partner. SetarPadrao comes last because its
    ''' inserts take the models out of QueryMateriais on later runs.
    ''' </summary>
    Public Sub Cadastro_Material(Parceiro As String, MateriaisParaCadastro As DataTable)

        '=== Primeiro identificar se os tipos estão cadastrados para inicio do processo e carrega lista de tipos de suprimento =================================================
        Dim ListTipos As New ArrayList
        ListTipos.Clear()
        For Each LinhaTabela In MateriaisParaCadastro.Rows
            ' Collects distinct MAT_TIPO values. ArrayList.Contains compares with Equals, so
            ' strings that differ only in case count as separate types.
            If ListTipos.Contains(LinhaTabela("MAT_TIPO")).Equals(False) Then
                ListTipos.Add(LinhaTabela("MAT_TIPO"))
            End If
        Next

        '=== Verifica se os tipos estão cadastrados ==============================================================================================================================
        If CadastraTipos(Parceiro, ListTipos).Equals(True) Then

            '=== Em seguida, avaliar cada iten e cadastrar caso este não existas =================================================================================================
            If CadastraItens(Parceiro, MateriaisParaCadastro).Equals(True) Then

                '=== Após validação de itens, cadastrar a compatibilidade caso esta não exista ===================================================================================
                If SetCompatibilidade(Parceiro, MateriaisParaCadastro).Equals(True) Then

                    '=== Após definição de compatibilidade, cadastrar o suprimento como padrão caso este ainda não seja =================================================
                    SetarPadrao(Parceiro, MateriaisParaCadastro)
                End If
            End If
        End If

    End Sub

    '=== Cadastra/Valida se os tipos já estão cadastrados ================================================================================================================
    Public Function CadastraTipos(Parceiro As String, Tipos As ArrayList) As Boolean

        ' For each type, the UPDATE both checks for an existing row and sets grupo and kb to the
        ' fixed values, and a count of 0 leads to the INSERT. The counts of existing and new types
        ' are logged. An exception skips the remaining types and returns False, which stops
        ' Cadastro_Material for this partner.
        Trace.TraceLog(My.Application.Info.AssemblyName, "Validando cadastro de tipos...", True)
        Try
            '=== Faz o cadstro do tipo de cada material ====================================================================================================================
            Dim CountNewTipos As Integer = 0
            Dim CountTiposExiste As Integer = 0
            For Each Tipo In Tipos
                command = New MySqlCommand("UPDATE 
                                                parceiro.tipo_material 
                                            SET 
                                                parceiro.tipo_material.tipo=@tipo,
                                                parceiro.tipo_material.grupo='Suprimentos',
                                                parceiro.tipo_material.kb='sim'
                                            WHERE
                                                parceiro.tipo_material.tipo=@tipo".Replace("parceiro", NomeBancoSql(Parceiro)), conn)
                command.Parameters.AddWithValue("@tipo", Tipo)
                If command.ExecuteNonQuery.Equals(0) Then
                    command.Dispose()
                    command = New MySqlCommand("INSERT INTO 
                                                parceiro.tipo_material 
                                                (parceiro.tipo_material.tipo,parceiro.tipo_material.grupo,parceiro.tipo_material.kb) 
                                                VALUES
                                                (@tipo,'Suprimentos','sim')".Replace("parceiro", NomeBancoSql(Parceiro)), conn)
                    command.Parameters.AddWithValue("@tipo", Tipo)
                    ' Adds the INSERT's affected-row count rather than a literal 1, so the logged
                    ' figure reflects rows actually written.
                    CountNewTipos += command.ExecuteNonQuery()
                    command.Dispose()
                Else
                    command.Dispose()
                    CountTiposExiste += 1
                End If
            Next

            command.Dispose()
            Trace.TraceLog(My.Application.Info.AssemblyName, "Cadastro de tipos executado com sucesso!", True)
            Trace.TraceLog(My.Application.Info.AssemblyName, "Existentes: " & CountTiposExiste, True)
            Trace.TraceLog(My.Application.Info.AssemblyName, "Novos: " & CountNewTipos, True)

            Return True

        Catch ex As Exception
            command.Dispose()
            Trace.TraceLog(My.Application.Info.AssemblyName, "Falha ao validar cadastro dos tipos de material para " & Parceiro, True)
            Trace.TraceLog(My.Application.Info.AssemblyName, ex.Message, True)
            Return False
        End Try
    End Function

    '=== Cadastra ou valida se os itens já estão cadastrados ============================================================================================================
    Public Function CadastraItens(Parceiro As String, MateriaisParaCadastro As DataTable) As Boolean
        ' For each candidate row, looks up the partner's type and vendor ids, then checks for an
        ' 'original' item with the same type, color, part number, capacity and vendor, inserting
        ' one when none matches. A type or vendor that is not found gives id 0, which is used as
        ' is in both the check and the insert. A failure on any row ends the whole step with
        ' False.
        Trace.TraceLog(My.Application.Info.AssemblyName, "Validandando cadastro de materiais...", True)
        Try
            Dim CountNovos As Integer = 0
            Dim CountOriginais As Integer = 0
            For Each LinhaTabela In MateriaisParaCadastro.Rows
                '=== Define as variáveis  ===========================================================
                Dim ID As Integer = LinhaTabela("ID")
                ' These implicit conversions from the row's Object values raise on a NULL field,
                ' such as a material without PN or capacity, and that aborts the step for the
                ' partner.
                Dim VENDOR As String = LinhaTabela("VENDOR")
                Dim SINGLE_MODEL As String = LinhaTabela("SINGLE_MODEL")
                Dim TIPO As String = LinhaTabela("MAT_TIPO")
                Dim COR As String = LinhaTabela("MAT_COR")
                Dim PN As String = LinhaTabela("PN")
                Dim CAPACIDADE As Integer = LinhaTabela("CAPACIDADE")
                ' Both lookups replace the shared command, so they run before this method builds
                ' its own.
                Dim TipoID As Integer = GetIdTipo(Parceiro, TIPO)   'Obtem o ID do tipo
                Dim VendorID As Integer = GetIdVendor(Parceiro, VENDOR) 'Obtem o ID do fabricante
                '=== Cadastra os itens baseados no arquivo de carga ==================================
                command = New MySqlCommand("UPDATE 
                                                parceiro.item 
                                            SET 
                                                parceiro.item.id_tipo_material=@tipoid,
                                                parceiro.item.cor=@cor,
                                                parceiro.item.part_number=@pn,
                                                parceiro.item.capacidade=@capacidade,
                                                parceiro.item.id_fabricante=@idvendor,
                                                parceiro.item.qualidade='original'
                                            WHERE
                                                parceiro.item.id_tipo_material=@tipoid and
                                                parceiro.item.cor=@cor and
                                                parceiro.item.part_number=@pn and
                                                parceiro.item.capacidade=@capacidade and
                                                parceiro.item.id_fabricante=@idvendor and
                                                parceiro.item.qualidade='original'".Replace("parceiro", NomeBancoSql(Parceiro)), conn)
                command.Parameters.AddWithValue("@tipoid", TipoID)
                command.Parameters.AddWithValue("@cor", COR)
                command.Parameters.AddWithValue("@pn", PN)
                command.Parameters.AddWithValue("@capacidade", CAPACIDADE)
                command.Parameters.AddWithValue("@idvendor", VendorID)
                ' Zero matches means the item is missing. The insert stores cor lower-cased, and
                ' the later lookups in GetItemID also pass the color lower-cased.
                If command.ExecuteNonQuery.Equals(0) Then
                    command.Dispose()
                    command = New MySqlCommand("INSERT INTO 
                                                parceiro.item  
                                                (parceiro.item.id_tipo_material,
                                                parceiro.item.cor,
                                                parceiro.item.part_number,
                                                parceiro.item.capacidade,
                                                parceiro.item.id_fabricante,
                                                parceiro.item.qualidade,
                                                parceiro.item.cod_interno,
                                                parceiro.item.add_manual,
                                                parceiro.item.confianca,
                                                parceiro.item.material)
                                                VALUES
                                                (@tipoid,
                                                @cor,
                                                @pn,
                                                @capacidade,
                                                @idvendor,
                                                'original','-','sim','carga',@material)".Replace("parceiro", NomeBancoSql(Parceiro)), conn)
                    command.Parameters.AddWithValue("@tipoid", TipoID)
                    command.Parameters.AddWithValue("@cor", COR.ToLower)
                    command.Parameters.AddWithValue("@pn", PN)
                    command.Parameters.AddWithValue("@capacidade", CAPACIDADE)
                    command.Parameters.AddWithValue("@idvendor", VendorID)
                    ' Builds the material label from vendor, type, PN, capacity, the fixed quality
                    ' and suffix, with the color as given. Example: Alfa, Toner, X100, 3000, Preto
                    ' gives "Alfa| Toner| X100| 3000| original| Preto| -".
                    command.Parameters.AddWithValue("@material", String.Format("{0}| {1}| {2}| {3}| {4}| {5}| {6}", VENDOR, TIPO, PN, CAPACIDADE, "original", COR, "-"))
                    command.ExecuteNonQuery()
                    CountNovos = CountNovos + 1
                Else
                    command.Dispose()
                    CountOriginais = CountOriginais + 1
                End If

            Next

            Trace.TraceLog(My.Application.Info.AssemblyName, "Cadastro de materiais executado com sucesso!", True)
            Trace.TraceLog(My.Application.Info.AssemblyName, "Existentes: " & CountOriginais, True)
            Trace.TraceLog(My.Application.Info.AssemblyName, "Novos: " & CountNovos, True)
            Return True
        Catch ex As Exception
            Trace.TraceLog(My.Application.Info.AssemblyName, "Falha na validação para " & Parceiro, True)
            Trace.TraceLog(My.Application.Info.AssemblyName, ex.Message, True)
            Return False
        End Try

    End Function

    '=== GET ID TIPO =====================================================================================================================================================
    Public Function GetIdTipo(Parceiro As String, Tipo As String) As Integer
        ' Returns the partner's id for a type name: the last matching row when several exist, or 0
        ' when none matches or the query fails. Callers pass a 0 on to their own queries rather
        ' than stopping.
        Dim Id As Integer = 0
        Try
            command = New MySqlCommand("SELECT parceiro.tipo_material.id_tipo_material FROM parceiro.tipo_material WHERE parceiro.tipo_material.tipo=@tipo".Replace("parceiro", NomeBancoSql(Parceiro)), conn)
            command.Parameters.AddWithValue("@tipo", Tipo)
            DataReader = command.ExecuteReader()
            If DataReader.HasRows Then
                While DataReader.Read
                    Id = DataReader("id_tipo_material")
                End While
            End If
            DataReader.Close()
            command.Dispose()

            Return Id
        Catch ex As Exception
            command.Dispose()
            Trace.TraceLog(My.Application.Info.AssemblyName, "Falha ao consultar id do tipo em " & Parceiro, True)
            Trace.TraceLog(My.Application.Info.AssemblyName, ex.Message, True)
            Return 0
        End Try
    End Function

    '=== GET ID VENDOR ===================================================================================================================================================
    Public Function GetIdVendor(Parceiro As String, Vendor As String) As Integer
        ' Follows the same lookup pattern as GetIdTipo, on the fabricante table: the last match
        ' wins, and 0 is returned when the vendor is absent or the query fails.
        Dim Id As Integer = 0
        Try
            command = New MySqlCommand("SELECT parceiro.fabricante.id_fabricante FROM parceiro.fabricante WHERE parceiro.fabricante.fabricante=@vendor".Replace("parceiro", NomeBancoSql(Parceiro)), conn)
            command.Parameters.AddWithValue("@vendor", Vendor)
            DataReader = command.ExecuteReader()
            If DataReader.HasRows Then
                While DataReader.Read
                    Id = DataReader("id_fabricante")
                End While
            End If
            DataReader.Close()
            command.Dispose()
            Return Id
        Catch ex As Exception
            command.Dispose()
            Trace.TraceLog(My.Application.Info.AssemblyName, "Falha ao consultar id do tipo em " & Parceiro, True)
            Trace.TraceLog(My.Application.Info.AssemblyName, ex.Message, True)
            Return 0
        End Try
    End Function

    '=== Defini a compatibilidade cadastrada ============================================================================================================================
    Public Function SetCompatibilidade(Parceiro As String, MateriaisParaCadastro As DataTable) As Boolean
        ' Links each candidate model, identified by the row's ID, to its item in the
        ' compatibilidade table, adding the pair only when the existence-check UPDATE matches
        ' nothing. Rows whose item cannot be found are skipped without a log entry. The method
        ' returns False only when a query throws.
        Trace.TraceLog(My.Application.Info.AssemblyName, "Definindo a compatibilidade...", True)
        Try
            For Each LinhaTabela In MateriaisParaCadastro.Rows

                Dim TipoID As Integer = GetIdTipo(Parceiro, LinhaTabela("MAT_TIPO"))   'Obtem o ID do tipo
                Dim VendorID As Integer = GetIdVendor(Parceiro, LinhaTabela("VENDOR")) 'Obtem o ID do fabricante

                ' The color is lower-cased to match how CadastraItens stored new items.
                Dim ItemID As Integer = GetItemID(Parceiro, TipoID, LinhaTabela("MAT_COR").ToString.ToLower, LinhaTabela("PN"), VendorID, LinhaTabela("CAPACIDADE"))

                If ItemID > 0 Then
                    command = New MySqlCommand("UPDATE 
                                                    parceiro.compatibilidade
                                                SET
                                                    parceiro.compatibilidade.id_item=@iditem,
                                                    parceiro.compatibilidade.id_modelo=@idmodelo
                                                WHERE
                                                    parceiro.compatibilidade.id_item=@iditem and
                                                    parceiro.compatibilidade.id_modelo=@idmodelo".Replace("parceiro", NomeBancoSql(Parceiro)), conn)
                    command.Parameters.AddWithValue("@iditem", ItemID)
                    command.Parameters.AddWithValue("@idmodelo", LinhaTabela("ID"))
                    ' A count of 0 means this item and model pair is not linked yet.
                    If command.ExecuteNonQuery.Equals(0) Then
                        command = New MySqlCommand("INSERT INTO  
                                                    parceiro.compatibilidade
                                                    (parceiro.compatibilidade.id_item,
                                                    parceiro.compatibilidade.id_modelo)
                                                VALUES
                                                    (@iditem,
                                                    @idmodelo)".Replace("parceiro", NomeBancoSql(Parceiro)), conn)
                        command.Parameters.AddWithValue("@iditem", ItemID)
                        command.Parameters.AddWithValue("@idmodelo", LinhaTabela("ID"))
                        command.ExecuteNonQuery()
                        command.Dispose()
                    End If
                End If
            Next

            Return True
        Catch ex As Exception
            Trace.TraceLog(My.Application.Info.AssemblyName, "Falha ao definir compatibilidade para " & Parceiro, True)
            Trace.TraceLog(My.Application.Info.AssemblyName, ex.Message, True)
            Return False
        End Try
    End Function

    '=== Obtem o ID de Item ======================================================================================================================================================
    Public Function GetItemID(Parceiro As String, TipoID As Integer, Cor As String, PN As String, VendorID As Integer, Capacidade As Integer) As Integer
        ' Finds the id of the 'original' item that matches all five values, returning the last
        ' match, or 0 when none matches or the query fails. SetCompatibilidade and SetarPadrao
        ' treat 0 as a signal to skip the row.
        Trace.TraceLog(My.Application.Info.AssemblyName, "Buscando ID do item cadastrado...", True)
        Try
            Dim IdItem As Integer = 0
            command = New MySqlCommand("SELECT parceiro.item.id_item
                                        FROM
                                        parceiro.item
                                        WHERE
                                        parceiro.item.id_tipo_material=@tipoid and
                                        parceiro.item.cor=@cor and
                                        parceiro.item.part_number=@pn and
                                        parceiro.item.capacidade=@capacidade and
                                        parceiro.item.id_fabricante=@idvendor and
                                        parceiro.item.qualidade='original'".Replace("parceiro", NomeBancoSql(Parceiro)), conn)
            command.Parameters.AddWithValue("@tipoid", TipoID)
            command.Parameters.AddWithValue("@cor", Cor)
            command.Parameters.AddWithValue("@pn", PN)
            command.Parameters.AddWithValue("@capacidade", Capacidade)
            command.Parameters.AddWithValue("@idvendor", VendorID)
            DataReader = command.ExecuteReader()
            If DataReader.HasRows Then
                While DataReader.Read
                    IdItem = DataReader("id_item")
                End While
            End If
            DataReader.Close()
            command.Dispose()

            Return IdItem
        Catch ex As Exception
            Trace.TraceLog(My.Application.Info.AssemblyName, "Falha ao buscar id do item cadastrado.", True)
            Trace.TraceLog(My.Application.Info.AssemblyName, ex.Message, True)
            Return 0
        End Try
    End Function

    '=== Defini o suprimento padrão =============================================================================================================================================
    Public Sub SetarPadrao(Parceiro As String, MateriaisParaCadastro As DataTable)
        ' Marks each candidate item as the default for its model and color in item_padrao, adding
        ' a row only when no identical one exists, and logs how many rows were added. These rows
        ' are what make QueryMateriais exclude the model next time. A failure stops the remaining
        ' rows but is only logged.
        Trace.TraceLog(My.Application.Info.AssemblyName, "Iniciando o processo de definição do suprimento padrão...", True)
        Dim count As Integer = 0
        Try
            For Each LinhaTabela In MateriaisParaCadastro.Rows

                Dim TipoID As Integer = GetIdTipo(Parceiro, LinhaTabela("MAT_TIPO"))   'Obtem o ID do tipo
                Dim VendorID As Integer = GetIdVendor(Parceiro, LinhaTabela("VENDOR")) 'Obtem o ID do fabricante
                Dim ItemID As Integer = GetItemID(Parceiro, TipoID, LinhaTabela("MAT_COR").ToString.ToLower, LinhaTabela("PN"), VendorID, LinhaTabela("CAPACIDADE"))
                ' Rows without a registered item are skipped. Their model shows up again in later
                ' runs only if none of its rows received a default.
                If ItemID <= 0 Then Continue For

                command = New MySqlCommand("UPDATE 
                                                parceiro.item_padrao
                                            SET
                                               parceiro.item_padrao.id_tipo_item=@tipoid,
                                               parceiro.item_padrao.id_item=@iditem,
                                               parceiro.item_padrao.id_modelo=@idmodelo,
                                               parceiro.item_padrao.cor=@cor
                                            WHERE
                                               parceiro.item_padrao.id_tipo_item=@tipoid and
                                               parceiro.item_padrao.id_item=@iditem and
                                               parceiro.item_padrao.id_modelo=@idmodelo and
                                               parceiro.item_padrao.cor=@cor".Replace("parceiro", NomeBancoSql(Parceiro)), conn)
                command.Parameters.AddWithValue("@tipoid", TipoID)
                command.Parameters.AddWithValue("@iditem", ItemID)
                command.Parameters.AddWithValue("@idmodelo", LinhaTabela("ID"))
                command.Parameters.AddWithValue("@cor", LinhaTabela("MAT_COR").ToString.ToLower)

                ' Zero matches means this type, item, model and color combination is not yet a
                ' default, so it is inserted.
                If command.ExecuteNonQuery.Equals(0) Then
                    command.Dispose()
                    command = New MySqlCommand("INSERT INTO 
                                                parceiro.item_padrao
                                                (parceiro.item_padrao.id_tipo_item,
                                                 parceiro.item_padrao.id_item,
                                                 parceiro.item_padrao.id_modelo,
                                                 parceiro.item_padrao.cor,
                                                 parceiro.item_padrao.nome_tipo_material)
                                               VALUES
                                                (@tipoid,
                                                 @iditem,
                                                 @idmodelo,
                                                 @cor,
                                                 @nomeTipo)".Replace("parceiro", NomeBancoSql(Parceiro)), conn)
                    command.Parameters.AddWithValue("@tipoid", TipoID)
                    command.Parameters.AddWithValue("@iditem", ItemID)
                    command.Parameters.AddWithValue("@idmodelo", LinhaTabela("ID"))
                    command.Parameters.AddWithValue("@cor", LinhaTabela("MAT_COR").ToString.ToLower)
                    ' nome_tipo_material gets the same label format as the item's material column,
                    ' but here the color is lower-cased.
                    command.Parameters.AddWithValue("@nomeTipo", String.Format("{0}| {1}| {2}| {3}| {4}| {5}| {6}", LinhaTabela("VENDOR"), LinhaTabela("MAT_TIPO"), LinhaTabela("PN"), LinhaTabela("CAPACIDADE"), "original", LinhaTabela("MAT_COR").ToString.ToLower, "-"))
                    command.ExecuteNonQuery()
                    command.Dispose()
                    count = count + 1
                End If

            Next
            Trace.TraceLog(My.Application.Info.AssemblyName, "Numero de materiais definidos como padrão: " & count, True)
        Catch ex As Exception
            Trace.TraceLog(My.Application.Info.AssemblyName, "Falha ao setar padrão.", True)
            Trace.TraceLog(My.Application.Info.AssemblyName, ex.Message, True)
        End Try
    End Sub

End Class
