' Partial class of a Windows service that holds helper routines for supply readings, plus the
' process entry point. Valida_100_Ok and Valida_100_Del share one data.xml state file per
' reseller, client, serial, type and color. The first confirms a 100% load over time and the
' second discards that state. The query routines all reuse the class-level conn, sqlCommand,
' command and DataReader. Each closes the reader before returning, so calls must run one after
' another and never overlap on the same connection. They return defaults rather than raise errors,
' so callers always get a value.
Imports MySql.Data.MySqlClient
Imports System.Xml

Partial Public Class DorreLio
    Inherits System.ServiceProcess.ServiceBase

#Region " Funções e Funções Inline "

    ''' <summary>
    ''' Confirms a 100% load only after it holds across two calls. The first call stores Leitura and
    ''' Contador in data.xml and returns False. Each later call compares against the stored pair,
    ''' overwrites it with the current one, and returns True only if more than 59 minutes passed and
    ''' the counter rose by at least 20. For example, stored 10:00/1000 and current 11:05/1025 gives
    ''' 65 minutes and 25, so True. Because the file is always overwritten, a failed check at 10:30
    ''' moves the baseline to 10:30.
    ''' </summary>
    Public Function Valida_100_Ok(ByVal Revenda As String, _
                                  ByVal Cliente As String, _
                                  ByVal Serial As String, ByVal Tipo As String, ByVal Cor As String, _
                                  ByVal Leitura As String, ByVal Contador As Integer) As Boolean

        Try
            Trace.TraceLog("TorneRoSupplyService_Valida_100_OK_" + Revenda, "===============================================", True)
            Trace.TraceLog("TorneRoSupplyService_Valida_100_OK_" + Revenda, "Cliente: " + Cliente, True)
            Trace.TraceLog("TorneRoSupplyService_Valida_100_OK_" + Revenda, "Serial: " + Serial, True)
            Trace.TraceLog("TorneRoSupplyService_Valida_100_OK_" + Revenda, "Tipo: " + Tipo, True)
            Trace.TraceLog("TorneRoSupplyService_Valida_100_OK_" + Revenda, "Cor: " + Cor, True)

            ' Slashes are stripped only from Tipo and Cor so they cannot add folder levels.
            ' Valida_100_Del must build exactly the same path or the two methods will miss each
            ' other's file.
            Dim FullPath As String = DiscoRoot + "\Carga_100\" + Revenda + "\" + Cliente + "\" + Serial + "\" + Tipo.Replace("/", "").Replace("\", "") + "\" + Cor.Replace("/", "").Replace("\", "")
            ' CreateDirectory also creates any missing parent folders in the chain.
            If System.IO.Directory.Exists(FullPath).Equals(False) Then
                System.IO.Directory.CreateDirectory(FullPath)
            End If

            Dim Arquivo As String = FullPath + "\data.xml"
            If System.IO.File.Exists(Arquivo).Equals(False) Then
                ' With Nothing as the encoding, XmlTextWriter writes UTF-8. The file holds a
                ' single INFO root with LEITURA and CONTADOR children, which the Else branch reads
                ' back by those names.
                Dim XmlWriter As New System.Xml.XmlTextWriter(Arquivo, Nothing)
                XmlWriter.WriteStartDocument()
                ' Setting Formatting after WriteStartDocument still indents every element written
                ' afterwards.
                XmlWriter.Formatting = Xml.Formatting.Indented
                XmlWriter.WriteStartElement("INFO")
                XmlWriter.WriteElementString("LEITURA", Leitura)
                XmlWriter.WriteElementString("CONTADOR", CStr(Contador))
                XmlWriter.WriteEndElement()
                XmlWriter.Close()
                Trace.TraceLog("TorneRoSupplyService_Valida_100_OK_" + Revenda, "Primeiro registro. Retornando false.", True)
                Trace.TraceLog("TorneRoSupplyService_Valida_100_OK_" + Revenda, "Leitura: " + Leitura, True)
                Trace.TraceLog("TorneRoSupplyService_Valida_100_OK_" + Revenda, "Contador: " + CStr(Contador), True)
                Return False
            Else
                Dim DataFile As New XmlDocument
                DataFile.Load(Arquivo)

                ' LEITURA is stored as the caller's text, so CDate must be able to parse both
                ' stored and current values under the current culture. A missing node or an
                ' unparsable date ends in the Catch with False.
                Dim Leitura_Anterior As String = DataFile.SelectSingleNode("INFO").SelectSingleNode("LEITURA").InnerText
                Dim Contador_Anterior As Integer = CInt(DataFile.SelectSingleNode("INFO").SelectSingleNode("CONTADOR").InnerText)

                ' A counter that went backwards gives a negative Saldo, which always fails the
                ' check below.
                Dim Saldo As Integer = Contador - Contador_Anterior
                ' DateDiff in minutes counts minute boundaries crossed, so more than 59 means at
                ' least 60 boundaries. VB's And is not short-circuit, so both sides are evaluated.
                If DateAndTime.DateDiff(DateInterval.Minute, CDate(Leitura_Anterior), CDate(Leitura)) > 59 And Saldo > 19 Then
                    Trace.TraceLog("TorneRoSupplyService_Valida_100_OK_" + Revenda, "Carga de 100% válida.", True)
                    Trace.TraceLog("TorneRoSupplyService_Valida_100_OK_" + Revenda, "Leitura Atual: " + Leitura, True)
                    Trace.TraceLog("TorneRoSupplyService_Valida_100_OK_" + Revenda, "Contador Atual: " + CStr(Contador), True)
                    Trace.TraceLog("TorneRoSupplyService_Valida_100_OK_" + Revenda, "Leitura Anterior: " + Leitura_Anterior, True)
                    Trace.TraceLog("TorneRoSupplyService_Valida_100_OK_" + Revenda, "Contador Anterior: " + CStr(Contador_Anterior), True)

                    Dim XmlWriter As New System.Xml.XmlTextWriter(Arquivo, Nothing)
                    XmlWriter.WriteStartDocument()
                    XmlWriter.Formatting = Xml.Formatting.Indented
                    XmlWriter.WriteStartElement("INFO")
                    XmlWriter.WriteElementString("LEITURA", Leitura)
                    XmlWriter.WriteElementString("CONTADOR", CStr(Contador))
                    XmlWriter.WriteEndElement()
                    XmlWriter.Close()
                    Trace.TraceLog("TorneRoSupplyService_Valida_100_OK_" + Revenda, "DataFile atualizado!", True)

                    Return True
                Else
                    Trace.TraceLog("TorneRoSupplyService_Valida_100_OK_" + Revenda, "Intervalo inferior a 59 minutos de permanencia de carga ou saldo de contador < 20", True)
                    Trace.TraceLog("TorneRoSupplyService_Valida_100_OK_" + Revenda, "Leitura Atual: " + Leitura, True)
                    Trace.TraceLog("TorneRoSupplyService_Valida_100_OK_" + Revenda, "Contador Atual: " + CStr(Contador), True)
                    Trace.TraceLog("TorneRoSupplyService_Valida_100_OK_" + Revenda, "Leitura Anterior: " + Leitura_Anterior, True)
                    Trace.TraceLog("TorneRoSupplyService_Valida_100_OK_" + Revenda, "Contador Anterior: " + CStr(Contador_Anterior), True)

                    ' The baseline is replaced even when validation fails, so the next call
                    ' measures from this reading.
                    Dim XmlWriter As New System.Xml.XmlTextWriter(Arquivo, Nothing)
                    XmlWriter.WriteStartDocument()
                    XmlWriter.Formatting = Xml.Formatting.Indented
                    XmlWriter.WriteStartElement("INFO")
                    XmlWriter.WriteElementString("LEITURA", Leitura)
                    XmlWriter.WriteElementString("CONTADOR", CStr(Contador))
                    XmlWriter.WriteEndElement()
                    XmlWriter.Close()
                    Trace.TraceLog("TorneRoSupplyService_Valida_100_OK_" + Revenda, "DataFile atualizado!", True)

                    Return False
                End If
            End If

        Catch ex As Exception
            ' Any error gives the same False as an unconfirmed load, so callers cannot tell the
            ' two apart.
            Trace.TraceLog("TorneRoSupplyService_Valida_100_OK_" + Revenda, "Erro na Função. " + ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Clears the 100% state when a newer reading arrives. If data.xml exists and Leitura is not
    ''' later than the stored LEITURA, the file is kept and False is returned. Otherwise the file is
    ''' deleted, so the next Valida_100_Ok call starts again as a first record. Returns True when
    ''' the file was deleted and also when no file existed.
    ''' </summary>
    Public Function Valida_100_Del(ByVal Revenda As String, ByVal Cliente As String, ByVal Serial As String, ByVal Tipo As String, ByVal Cor As String, ByVal Leitura As String, ByVal Carga As Integer) As Boolean

        Try
            Dim FullPath As String = DiscoRoot + "\Carga_100\" + Revenda + "\" + Cliente + "\" + Serial + "\" + Tipo.Replace("/", "").Replace("\", "") + "\" + Cor.Replace("/", "").Replace("\", "")
            Dim Arquivo As String = FullPath + "\data.xml"

            If System.IO.File.Exists(Arquivo).Equals(True) Then
                Dim DataFile As New XmlDocument
                DataFile.Load(Arquivo)

                ' Uses <= so a reading with the same timestamp as the stored one counts as stale
                ' and leaves the file in place.
                If CDate(Leitura) <= CDate(DataFile.SelectSingleNode("INFO").SelectSingleNode("LEITURA").InnerText) Then
                    Trace.TraceLog("TorneRoSupplyService_Valida_100_DEL_" + Revenda, "===============================================", True)
                    Trace.TraceLog("TorneRoSupplyService_Valida_100_DEL_" + Revenda, "Cliente: " + Cliente, True)
                    Trace.TraceLog("TorneRoSupplyService_Valida_100_DEL_" + Revenda, "Serial: " + Serial, True)
                    Trace.TraceLog("TorneRoSupplyService_Valida_100_DEL_" + Revenda, "Tipo: " + Tipo, True)
                    Trace.TraceLog("TorneRoSupplyService_Valida_100_DEL_" + Revenda, "Cor: " + Cor, True)
                    Trace.TraceLog("TorneRoSupplyService_Valida_100_DEL_" + Revenda, "Leitura: " + Leitura, True)
                    Trace.TraceLog("TorneRoSupplyService_Valida_100_DEL_" + Revenda, "Carga: " + CStr(Carga), True)
                    Trace.TraceLog("TorneRoSupplyService_Valida_100_DEL_" + Revenda, "Leitura Inferior ao atual. " + DataFile.SelectSingleNode("INFO").SelectSingleNode("LEITURA").InnerText + ". Permanece com 100%", True)

                    Return False
                End If

                Trace.TraceLog("TorneRoSupplyService_Valida_100_DEL_" + Revenda, "Cliente: " + Cliente, True)
                Trace.TraceLog("TorneRoSupplyService_Valida_100_DEL_" + Revenda, "Serial: " + Serial, True)
                Trace.TraceLog("TorneRoSupplyService_Valida_100_DEL_" + Revenda, "Tipo: " + Tipo, True)
                Trace.TraceLog("TorneRoSupplyService_Valida_100_DEL_" + Revenda, "Cor: " + Cor, True)
                Trace.TraceLog("TorneRoSupplyService_Valida_100_DEL_" + Revenda, "Leitura: " + Leitura, True)
                Trace.TraceLog("TorneRoSupplyService_Valida_100_DEL_" + Revenda, "Carga: " + CStr(Carga), True)
                Trace.TraceLog("TorneRoSupplyService_Valida_100_DEL_" + Revenda, "Leitura mais atualizada. Suprimento mudou sua carga de 100% (" + DataFile.SelectSingleNode("INFO").SelectSingleNode("LEITURA").InnerText + ") para " + CStr(Carga) + "%", True)
                ' Deleting rather than rewriting means the next Valida_100_Ok call returns False
                ' and records a fresh baseline.
                System.IO.File.Delete(Arquivo)

            End If

            Return True
        Catch ex As Exception
            Trace.TraceLog("TorneRoSupplyService_Valida_100_DEL_" + Revenda, "Erro na Função. " + ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records a change ID in spl_last_change together with the current time. It expects conn to be
    ''' already open. Here Revenda is the class field, upper-cased for the log name.
    ''' </summary>
    Public Function Validacao_Trocas(ByVal ChangeID As Integer) As Boolean

        Try
            Trace.TraceLog("TorneRoSupplyService_Registro_Troca_" + Revenda.ToUpper, "Registrando troca em spl_last_change para analise posterior", True)
            Trace.TraceLog("TorneRoSupplyService_Registro_Troca_" + Revenda.ToUpper, "Change ID: " + CStr(ChangeID), True)

            sqlCommand = "INSERT INTO spl_last_change (id_spl_change, proc) VALUES (@idChange, @proc)"
            command = New MySqlCommand(sqlCommand, conn)
            command.Parameters.AddWithValue("@idChange", ChangeID)
            ' Now is the local clock of the machine running the service.
            command.Parameters.AddWithValue("@proc", Now)
            ' The affected row count is only logged, so True is returned even if zero rows were
            ' inserted.
            Dim ChangeRows As Integer = command.ExecuteNonQuery
            Trace.TraceLog("TorneRoSupplyService_Registro_Troca_" + Revenda.ToUpper, "Trocas inseridas=" + CStr(ChangeRows), True)

            Return True
        Catch ex As Exception
            ' The exception message is not included in this log line.
            Trace.TraceLog("TorneRoSupplyService_Registro_Troca_" + Revenda.ToUpper, "Falha ao registrar troca Valida_Trocas()", True)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the last stored spl_coverage for the device, type and color from spl_prod. It
    ''' returns 5.0 when no row matches; if several rows match, the last one read wins.
    ''' </summary>
    Public Function Cobertura_Historica(ByVal DeviceID As Integer, ByVal SupplyTipo As String, ByVal SupplyCor As String) As Double
        Dim SupplyCoverage As Double = 5.0

        Try
            Trace.TraceLog("TorneRoSupplyService_" + Revenda, "Buscando cobertura do registro anterior do material no respectivo equipamento...", TraceWrite)

            sqlCommand = "SELECT spl_coverage FROM spl_prod WHERE id_equipamento=@idEquip AND tipo=@SplTipo AND cor=@Cor"
            command = New MySqlCommand(sqlCommand, conn)
            command.Parameters.AddWithValue("@idEquip", DeviceID)
            command.Parameters.AddWithValue("@SplTipo", SupplyTipo)
            command.Parameters.AddWithValue("@Cor", SupplyCor)
            DataReader = command.ExecuteReader
            If DataReader.HasRows Then
                While DataReader.Read
                    ' The value goes through ToString and CDbl, which parses with the current
                    ' culture. A NULL becomes an empty string, fails conversion, and the Catch
                    ' returns the value held so far.
                    SupplyCoverage = CDbl(DataReader.Item("spl_coverage").ToString)
                End While
            End If
            ' The shared reader must be closed before conn can run another command; Catch does the
            ' same on failure.
            DataReader.Close()

            Return SupplyCoverage
        Catch ex As Exception
            Trace.TraceLog("TorneRoSupplyService_" + Revenda, "Falha ao buscar cobertura. " + ex.Message, TraceWrite)
            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close()
            Return SupplyCoverage
        End Try

    End Function

    ''' <summary>
    ''' Returns the last stored spl_level, or the sentinel -333 when no row matches or the query
    ''' fails. Callers should test for -333 before using the value as a level.
    ''' </summary>
    Public Function Nivel_Anterior(ByVal DeviceID As Integer, ByVal SupplyTipo As String, ByVal SupplyCor As String) As Integer
        Dim SupplyLevel As Integer = -333

        Try
            Trace.TraceLog("TorneRoSupplyService_" + Revenda, "Buscando nivel da ultima leitura...", TraceWrite)

            sqlCommand = "SELECT spl_level FROM spl_prod WHERE id_equipamento=@idEquip AND tipo=@SplTipo AND cor=@Cor"
            command = New MySqlCommand(sqlCommand, conn)
            command.Parameters.AddWithValue("@idEquip", DeviceID)
            command.Parameters.AddWithValue("@SplTipo", SupplyTipo)
            command.Parameters.AddWithValue("@Cor", SupplyCor)
            DataReader = command.ExecuteReader
            If DataReader.HasRows Then
                While DataReader.Read
                    ' A NULL or non-numeric spl_level makes CInt throw, so the sentinel or an
                    ' earlier row's value is returned.
                    SupplyLevel = CInt(DataReader.Item("spl_level").ToString)
                End While
            End If
            DataReader.Close()

            Return SupplyLevel
        Catch ex As Exception
            Trace.TraceLog("TorneRoSupplyService_" + Revenda, "Falha ao buscar nivel da ultima leitura. " + ex.Message, TraceWrite)
            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close()
            Return SupplyLevel
        End Try

    End Function

    ''' <summary>
    ''' Reads media_dias from spl_history and returns it in hours, for example 15 days becomes 360.
    ''' No row returns 0.
    ''' </summary>
    Public Function Media_Historica(ByVal DeviceID As Integer, ByVal SupplyTipo As String, ByVal SupplyCor As String) As Integer
        Dim SupplyHistory As Integer = 0

        Try
            Trace.TraceLog("TorneRoSupplyService_" + Revenda, "Buscando média histórica (dias) do material no respectivo equipamento...", TraceWrite)

            sqlCommand = "SELECT media_dias FROM spl_history WHERE id_equipamento=@idEquip AND tipo_material=@SplTipo AND cor_material=@Cor"
            command = New MySqlCommand(sqlCommand, conn)
            command.Parameters.AddWithValue("@idEquip", DeviceID)
            command.Parameters.AddWithValue("@SplTipo", SupplyTipo)
            command.Parameters.AddWithValue("@Cor", SupplyCor)
            DataReader = command.ExecuteReader
            If DataReader.HasRows Then
                While DataReader.Read
                    SupplyHistory = CInt(DataReader.Item("media_dias").ToString)
                End While
            End If

            DataReader.Close()

            Return SupplyHistory * 24
        Catch ex As Exception
            Trace.TraceLog("TorneRoSupplyService_" + Revenda, "Falha ao buscar média historica. " + ex.Message, TraceWrite)
            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close()
            ' On failure the value read so far is returned, or 0 if nothing was read.
            Return SupplyHistory
        End Try

    End Function

    ''' <summary>
    ''' Loads PesoHist and PesoProd from config, with the last row winning. If config has no rows
    ''' the fields keep their previous values. The two are expected to sum to 100: 70/30 is kept,
    ''' while 70/40 or any failure resets both to 50.
    ''' </summary>
    Public Sub Pesos()
        Try
            Trace.TraceLog("TorneRoSupplyService_" + Revenda, "Buscando pesos para analise de ponderada...", True)

            sqlCommand = "SELECT peso_hist, peso_prod FROM config"
            command = New MySqlCommand(sqlCommand, conn)
            DataReader = command.ExecuteReader
            If DataReader.HasRows Then
                While DataReader.Read
                    Me.PesoHist = CInt(DataReader.Item("peso_hist").ToString)
                    Me.PesoProd = CInt(DataReader.Item("peso_prod").ToString)
                End While
            End If
            DataReader.Close()

            Trace.TraceLog("TorneRoSupplyService_" + Revenda, "Peso Histórico: " + CStr(Me.PesoHist), True)
            Trace.TraceLog("TorneRoSupplyService_" + Revenda, "Peso Produção: " + CStr(Me.PesoProd), True)

            ' This check runs even when no row was read, so previously held weights are validated
            ' too.
            If Me.PesoHist + Me.PesoProd <> 100 Then
                Trace.TraceLog("TorneRoSupplyService_" + Revenda, "A soma dos pesos é diferente de 100. Ambos serão ajustados para 50/50", True)
                Me.PesoProd = 50
                Me.PesoHist = 50
            End If

        Catch ex As Exception
            Trace.TraceLog("TorneRoSupplyService_" + Revenda, "Falha ao buscar peso. Ambos serão ajustados para 50/50. " + ex.Message, True)
            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then DataReader.Close()
            Me.PesoProd = 50
            Me.PesoHist = 50

        End Try

    End Sub

    ''' <summary>
    ''' Returns 100 minus the load as a three-digit zero-padded string. For example 75 gives "025",
    ''' 95 gives "005" and 100 gives "000". Loads below 1 return "100" and loads above 100 return
    ''' "000".
    ''' </summary>
    Public Function Complemento_Carga(ByVal SupplyLoad As Integer) As String
        ' Computed before the range checks, but used only in the 1 to 100 branch.
        Dim Complemento As Integer = 100 - SupplyLoad

        If SupplyLoad < 1 Then
            Return "100"
        ElseIf SupplyLoad > 100 Then
            Return "000"
        Else
            ' Complemento lies between 0 and 99 here, so one or two padding zeros always yield
            ' three characters.
            If Complemento < 10 Then
                Return "00" & Complemento.ToString
            Else
                Return "0" & Complemento.ToString
            End If
        End If
    End Function

#End Region

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Designer components are released only on an explicit dispose, while the base service is
        ' disposed in every case via Finally.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' O ponto de entrada principal do processo
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        ' Each service instance in this array is handed to the Service Control Manager.
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' Mais de um NT Service pode ser executado em um processo. Para adicionar
        ' um serviço ao processo, altere a próxima linha para criar um segundo objeto
        ' de serviço.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New DorreLio}

        ' Run blocks until the services stop and works only when the process is started by the
        ' Service Control Manager.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Exigido pelo Windows Form Designer

    ' OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    ' Pode ser modificado usando o Windows Form Designer.  
    ' Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ServiceName = "DorreLio"
    End Sub

End Class
