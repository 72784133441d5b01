Imports System.IO
Imports MySql.Data.MySqlClient
Imports System.Xml

Public Class TorneRoImportador

    ' Armazena os comandos SQL
    Private sqlCommand As String

    ' Commanand agrupa consulta e parametros
    Private command As MySqlCommand
    ' Conexao com a base de dados
    Private conn As New MySqlConnection
    ''' <summary>
    ''' One shared reader for all queries. Each function closes it before issuing another command on
    ''' conn.
    ''' </summary>
    Private DataReader As MySqlDataReader

    'Trace
    Dim Trace As New Debug

    'Matriz de erros
    Private Shared MatrizEventos As DataTable
    Dim Coluna As DataColumn
    ''' <summary>
    ''' Shared scratch row used by the three Insert methods.
    ''' </summary>
    Dim Registro As DataRow

    'Matriz de equipamentos nao cadastrados
    Private Shared MatrizEquip As DataTable


    'Matriz de Contadores
    Private Shared MatrizContadores As DataTable

    Dim ServerDB As String
    Dim Usuario As String
    Dim Senha As String
    Dim LocalUpload As String
    Dim LocalStorage As String

    'Timer para acionar importacoes
    Dim Ciclo As New System.Timers.Timer

    Protected Overrides Sub OnStart(ByVal args() As String)
        Trace.TraceLog("TorneRoImportador", "Iniciando serviço...", True)

        '======================================================================
        '== Carrega a matriz de erros
        '== Esta é carregada apenas uma vez na inicialização do serviço
        '== E esvaziada no inicio de cada processamento de um novo arquivo
        '======================================================================
        MatrizEventos = New DataTable
        Coluna = New DataColumn
        Coluna.DataType = Type.GetType("System.String")
        Coluna.ColumnName = "ARQUIVO"
        MatrizEventos.Columns.Add(Coluna)
        Coluna = New DataColumn
        Coluna.DataType = Type.GetType("System.Int32")
        Coluna.ColumnName = "DOCID"
        MatrizEventos.Columns.Add(Coluna)
        Coluna = New DataColumn
        Coluna.DataType = Type.GetType("System.String")
        Coluna.ColumnName = "TIPO"
        MatrizEventos.Columns.Add(Coluna)
        Coluna = New DataColumn
        Coluna.DataType = Type.GetType("System.String")
        Coluna.ColumnName = "LOG"
        MatrizEventos.Columns.Add(Coluna)
        Coluna = New DataColumn
        Coluna.DataType = Type.GetType("System.String")
        Coluna.ColumnName = "DATA"
        MatrizEventos.Columns.Add(Coluna)

        '======================================================================
        '== Carrega a matriz com os equipamentos nao cadastrados
        '== Esta é carregada para uso no processamento de cada arquivo CAD
        '== E esvaziada no ao fim cada processamento de um novo arquivo CAD
        '======================================================================
        MatrizEquip = New DataTable
        Coluna = New DataColumn
        Coluna.DataType = Type.GetType("System.Int32")
        Coluna.ColumnName = "LINHA"
        MatrizEquip.Columns.Add(Coluna)
        Coluna = New DataColumn
        Coluna.DataType = Type.GetType("System.Int32")
        Coluna.ColumnName = "DOCID"
        MatrizEquip.Columns.Add(Coluna)
        Coluna = New DataColumn
        Coluna.DataType = Type.GetType("System.String")
        Coluna.ColumnName = "CLIENTE"
        MatrizEquip.Columns.Add(Coluna)
        Coluna = New DataColumn
        Coluna.DataType = Type.GetType("System.String")
        Coluna.ColumnName = "FABRICANTE"
        MatrizEquip.Columns.Add(Coluna)
        Coluna = New DataColumn
        Coluna.DataType = Type.GetType("System.String")
        Coluna.ColumnName = "MODELO"
        MatrizEquip.Columns.Add(Coluna)
        Coluna = New DataColumn
        Coluna.DataType = Type.GetType("System.String")
        Coluna.ColumnName = "SERIAL"
        MatrizEquip.Columns.Add(Coluna)
        Coluna = New DataColumn
        Coluna.DataType = Type.GetType("System.String")
        Coluna.ColumnName = "LEITURA"
        MatrizEquip.Columns.Add(Coluna)

        '======================================================================
        '== Carrega a matriz com os contadores a serem processados
        '== Esta é carregada para uso no processamento de cada arquivo CAD
        '== E esvaziada no ao fim cada processamento de um novo arquivo CAD
        '======================================================================
        MatrizContadores = New DataTable
        Coluna = New DataColumn
        Coluna.DataType = Type.GetType("System.Int32")
        Coluna.ColumnName = "LINHA"
        MatrizContadores.Columns.Add(Coluna)
        Coluna = New DataColumn
        Coluna.DataType = Type.GetType("System.Int32")
        Coluna.ColumnName = "DOCID"
        MatrizContadores.Columns.Add(Coluna)
        Coluna = New DataColumn
        Coluna.DataType = Type.GetType("System.String")
        Coluna.ColumnName = "CLIENTE"
        MatrizContadores.Columns.Add(Coluna)
        Coluna = New DataColumn
        Coluna.DataType = Type.GetType("System.String")
        Coluna.ColumnName = "SERIAL"
        MatrizContadores.Columns.Add(Coluna)
        Coluna = New DataColumn
        Coluna.DataType = Type.GetType("System.String")
        Coluna.ColumnName = "DATA"
        MatrizContadores.Columns.Add(Coluna)
        Coluna = New DataColumn
        Coluna.DataType = Type.GetType("System.Int32")
        Coluna.ColumnName = "TOTALMONO"
        MatrizContadores.Columns.Add(Coluna)
        Coluna = New DataColumn
        Coluna.DataType = Type.GetType("System.Int32")
        Coluna.ColumnName = "TOTALCOLOR"
        MatrizContadores.Columns.Add(Coluna)
        Coluna = New DataColumn
        Coluna.DataType = Type.GetType("System.Int32")
        Coluna.ColumnName = "LIFE"
        MatrizContadores.Columns.Add(Coluna)
        Coluna = New DataColumn
        Coluna.DataType = Type.GetType("System.Int32")
        Coluna.ColumnName = "SCAN"
        MatrizContadores.Columns.Add(Coluna)

        ' Interval in milliseconds: 2000 = 2 seconds between the end of one pass and the start of
        ' the next.
        Ciclo.Interval = 2000
        AddHandler Ciclo.Elapsed, AddressOf Rotina
        Ciclo.Start()

        Trace.TraceLog("TorneRoImportador", "Serviço iniciado!", True)

    End Sub

    Protected Overrides Sub OnStop()

        Trace.TraceLog("TorneRoImportador", "Finalizando serviço...", True)
        MatrizContadores.Dispose()
        MatrizEquip.Dispose()
        MatrizEventos.Dispose()

        Ciclo.Stop()
        Ciclo.Dispose()
        Trace.TraceLog("TorneRoImportador", "Serviço finalizado!", True)

    End Sub

    '=================================================================================================
    '== Rotina principal do serviço, acionado a cada 2 segundos via Timer
    '== 1º Carrega dados de configuração
    '== 2º Chama procedimentos Principais
    '=================================================================================================
    Public Sub Rotina()
        ' The timer is stopped for the whole pass and restarted at the end, so a slow pass never
        ' overlaps the next Elapsed event. The 2-second interval counts from the end of one pass,
        ' not from its start.
        Ciclo.Stop()
        Trace.TraceLog("TorneRoImportador", "Iniciando rotina...", True)
        If LoadConfig.Equals(True) Then
            'Sempre que possível inizar a rotina deve ser pelo processamento de documentos de cadastro.
            Importar_Equipamento()
            Importar_Contadores()
        End If
        Trace.TraceLog("TorneRoImportador", "Rotina finalizada!", True)
        Ciclo.Start()
    End Sub

    '=================================================================================================
    '== Importar Contadores
    '=================================================================================================
    Public Sub Importar_Contadores()

        Try

            '=================================================
            '== Busca por arquivos com leituras a serem importadas
            '=================================================
            Trace.TraceLog("TorneRoImportador", "Procurando por arquivos de importação de contadores...", True)

            Dim ListaArquivos As New ArrayList
            ListaArquivos.Clear()

            'Lista multiplas pastas de upload separadas por ponto e virgula (;)
            Dim Pastas() As String = LocalUpload.Split(";")

            For Each DirUpload In Pastas
                Trace.TraceLog("TorneRoImportador", "Procurando por arquivos de importação de contadores em " & DirUpload, True)
                ' Every entry must be an existing folder. A missing folder or an empty entry, such
                ' as one from a trailing ';', throws and ends the pass before any file is
                ' processed. A three-letter pattern such as *.cnt also matches longer extensions
                ' that start with cnt.
                ListaArquivos.AddRange(Directory.GetFiles(DirUpload, "*.cnt"))
            Next

            '=================================================
            '== Processa cada arquivo encontrado
            '=================================================
            For Each Arquivo In ListaArquivos

                Trace.TraceLog("TorneRoImportador", "============================================", True)
                Trace.TraceLog("TorneRoImportador", "Processando arquivo: " & Path.GetFileName(Arquivo), True)

                '=================================================
                '== Carrega caracteristicas do arquivo
                '=================================================
                Dim DadosArquivo() As String = Path.GetFileNameWithoutExtension(Arquivo).Split("_")
                ' The file name must be <dealer database>_<DocID>. For example, loja01_125.cnt
                ' gives Revenda "loja01" and DocID 125. A name without '_' or with a non-numeric
                ' second part throws here, and the outer Catch ends the pass for all remaining
                ' files.
                Dim Revenda As String = DadosArquivo(0).Trim
                Dim DocID As Integer = DadosArquivo(1).Trim
                Dim ArquivoNome As String = Path.GetFileName(Arquivo)
                ' Taken once per file, so every parsing event of the file carries the same time.
                ' Events from the database checks use the time they occur.
                Dim DataImportacao As String = Format(Date.Now, "yyyy-MM-dd HH:mm:ss")


                '=================================================
                '== Abre conexao com banco de dados da revenda
                '=================================================
                If OpenConn(Revenda).Equals(False) Then
                    'Se a conexão falhar entao vai pro próximo arquivo
                    Continue For
                End If

                '=================================================
                '== A partir deste ponto o arquivo pode ser processado e é necessário manter
                '== conexao com banco para atualizacao do status e log do arquivo
                '=================================================
                'Altera o status do DOC para processando
                UpdateDoc(DocID, "Processando...")

                '=================================================
                '== Esvazia a matriz com as linhas com erros
                '=================================================
                Trace.TraceLog("TorneRoImportador", "Limpando MatrizEventos", True)
                ' The event table is shared by both import types and every file. It must be
                ' emptied per file, because its row count decides the final status of the
                ' document.
                MatrizEventos.Rows.Clear()
                Trace.TraceLog("TorneRoImportador", "MatrizEventos.Rows.Count: " & MatrizEventos.Rows.Count, True)

                '=================================================
                '== Carrega a matriz com as linhas com para cadastro de contadores
                '== Esvazia a matriz para carregar o proximo conjunto de contadores
                '=================================================
                Trace.TraceLog("TorneRoImportador", "Limpando MatrizContadores", True)
                MatrizContadores.Rows.Clear()
                Trace.TraceLog("TorneRoImportador", "MatrizContadores.Rows.Count: " & MatrizContadores.Rows.Count, True)

                Dim Linha As Integer = 1
                Dim Lista As New ArrayList

                '=================================================
                '== Carrega lista com conteudo do arquivo
                '== Qualquer erro ao carregar o arquivo é inserifo em log
                '=================================================
                Lista.AddRange(CarregaArquivo(Arquivo, Revenda, DocID))
                Trace.TraceLog("TorneRoImportador", "Percorrendo lista. Itens: " & Lista.Count, True)

                '=================================================
                '== Percorre a lista com o conteudo do arquivo
                '== Cada linha deve conter o seguinte formato:
                '== CLIENTE;SERIAL;DATA;MONO;COLOR;TOTAL;SCAN
                '=================================================
                For Each Item In Lista
                    Trace.TraceLog("TorneRoImportador", "Lendo linha: " & Item, True)

                    '=================================================
                    '== Um erro durante o carregamento das informações do arquivo
                    '== gera um conjunto de linhas adicionais que iniciam com a tag #Error#
                    '=================================================
                    If Item.ToString.StartsWith("#Error#") Then
                        ' The marker is "#Error#;<message>". Only the text up to the next ';'
                        ' becomes the event, so a message containing ';' is cut there.
                        Dim ErrorLog() As String = Item.ToString.Split(";")

                        'Registra o evento em log
                        InsertMatrizEventos(DocID, ArquivoNome, DataImportacao, ErrorLog(1), "CONTADORES")
                        Trace.TraceLog("TorneRoImportador", Item, True)
                        Exit For
                    End If


                    '=================================================
                    '== Valida o cabeçalho do arquivo
                    '== Qualquer erro no cabecalho deve encerrar o processamento do arquivo
                    '=================================================
                    Try

                        ' The header is checked before the skip test below and again on every
                        ' item. A wrong header stops the loop at the first item, before any data
                        ' row is read, so nothing from the file is imported.
                        Dim Header() As String = Lista(0).ToString.Split(";")
                        If Not Header(0).ToUpper.Trim = "CLIENTE" Then
                            'Registra o evento em log
                            InsertMatrizEventos(DocID, ArquivoNome, DataImportacao, "Cabeçalho da coluna CLIENTE diferente do esperado.", "CONTADORES")
                            Trace.TraceLog("TorneRoImportador", "Cabeçalho da coluna CLIENTE diferente do esperado.", True)
                            Exit For
                        End If
                        If Not Header(1).ToUpper.Trim = "SERIAL" Then
                            'Registra o evento em log
                            InsertMatrizEventos(DocID, ArquivoNome, DataImportacao, "Cabeçalho da coluna SERIAL diferente do esperado.", "CONTADORES")
                            Trace.TraceLog("TorneRoImportador", "Cabeçalho da coluna SERIAL diferente do esperado.", True)
                            Exit For
                        End If
                        If Not Header(2).ToUpper.Trim = "DATA" Then
                            'Registra o evento em log
                            InsertMatrizEventos(DocID, ArquivoNome, DataImportacao, "Cabeçalho da coluna DATA diferente do esperado.", "CONTADORES")
                            Trace.TraceLog("TorneRoImportador", "Cabeçalho da coluna DATA diferente do esperado.", True)
                            Exit For
                        End If
                        ' Header values were lowercased by CarregaArquivo, hence the ToUpper
                        ' before comparing. All seven names must appear in this exact order; extra
                        ' columns after SCAN are ignored.
                        If Not Header(3).ToUpper.Trim = "MONO" Then
                            'Registra o evento em log
                            InsertMatrizEventos(DocID, ArquivoNome, DataImportacao, "Cabeçalho da coluna MONO diferente do esperado.", "CONTADORES")
                            Trace.TraceLog("TorneRoImportador", "Cabeçalho da coluna MONO diferente do esperado.", True)
                            Exit For
                        End If
                        If Not Header(4).ToUpper.Trim = "COLOR" Then
                            'Registra o evento em log
                            InsertMatrizEventos(DocID, ArquivoNome, DataImportacao, "Cabeçalho da coluna COLOR diferente do esperado.", "CONTADORES")
                            Trace.TraceLog("TorneRoImportador", "Cabeçalho da coluna COLOR diferente do esperado.", True)
                            Exit For
                        End If
                        If Not Header(5).ToUpper.Trim = "TOTAL" Then
                            'Registra o evento em log
                            InsertMatrizEventos(DocID, ArquivoNome, DataImportacao, "Cabeçalho da coluna TOTAL diferente do esperado.", "CONTADORES")
                            Trace.TraceLog("TorneRoImportador", "Cabeçalho da coluna TOTAL diferente do esperado.", True)
                            Exit For
                        End If
                        If Not Header(6).ToUpper.Trim = "SCAN" Then
                            'Registra o evento em log
                            InsertMatrizEventos(DocID, ArquivoNome, DataImportacao, "Cabeçalho da coluna SCAN diferente do esperado.", "CONTADORES")
                            Trace.TraceLog("TorneRoImportador", "Cabeçalho da coluna SCAN diferente do esperado.", True)
                            Exit For
                        End If

                    Catch ex As Exception
                        'Registra o evento em log
                        InsertMatrizEventos(DocID, ArquivoNome, DataImportacao, "Falha ao processar cabeçalho do arquivo de importação. " & ex.Message, "CONTADORES")
                        Trace.TraceLog("TorneRoImportador", "Falha ao processar cabeçalho do arquivo de importação. " & ex.Message, True)
                        Exit For
                    End Try

                    '=================================================
                    '== Percorre a lista e faz a validação e importacao das linhas
                    '== Ignora qualquer linha contendo o termo "CLIENTE"
                    '== Qualquer linha com problema na validação deve ser gravada em log
                    '=================================================
                    Try

                        '=================================================
                        '== Ignora linhas com o cabecalho
                        '== A linha de cabecalho deve constar no arquivo como:
                        '== CLIENTE;SERIAL;DATA;MONO;COLOR;TOTAL;SCAN
                        '=================================================
                        If Item.ToString.ToUpper.Contains("CLIENTE") And Item.ToString.ToUpper.Contains("TOTAL") Then
                            Continue For
                        End If

                        '=================================================
                        '== Controle de erro na validação da linha
                        '== Valor TRUE significa que a linha não é valida
                        '=================================================
                        Dim ValidadcaoLinha As Boolean = False

                        ' A line with fewer than seven fields throws IndexOutOfRangeException at a
                        ' Campos index. The outer Catch logs it as an error on that line, and the
                        ' next line is processed.
                        Dim Campos() As String = Item.ToString.Split(";")
                        Dim Cliente As String = Campos(0).ToUpper.Trim
                        Dim Serial As String = Campos(1).ToUpper.Trim
                        Dim Data As String = ""
                        Dim Mono As Integer = 0
                        Dim Color As Integer = 0
                        Dim Total As Integer = 0
                        Dim Scan As Integer = 0

                        '=================================================
                        '== Valida as informações principais da linha 
                        '== Cliente e Serial não podem ser vazios 
                        '=================================================
                        If Cliente.Trim.Equals("") Then
                            'Registra o evento em log
                            InsertMatrizEventos(DocID, ArquivoNome, DataImportacao, "Erro na linha: " & Linha & " Coluna: CLIENTE - Cliente não pode ser vazio", "CONTADORES")
                            Trace.TraceLog("TorneRoImportador", "Erro na linha: " & Linha & " Coluna: CLIENTE - Cliente não pode ser vazio", True)
                            Continue For
                        End If

                        If Serial.Trim.Equals("") Then
                            'Registra o evento em log
                            InsertMatrizEventos(DocID, ArquivoNome, DataImportacao, "Erro na linha: " & Linha & " Coluna: SERIAL - Serial não pode ser vazio", "CONTADORES")
                            Trace.TraceLog("TorneRoImportador", "Erro na linha: " & Linha & " Coluna: SERIAL - Serial não pode ser vazio", True)
                            Continue For
                        End If

                        '=================================================
                        '== Valida data, deve ser do formato YYYY-MM-DD
                        '=================================================
                        Try
                            ' CDate parses with the culture of the service account, so any date
                            ' text it accepts passes. The value is then normalised to yyyy-MM-dd
                            ' HH:mm:ss, the format stored in contador and compared against
                            ' equipamento.atualizacao.
                            Data = Format(CDate(Campos(2).ToUpper.Trim), "yyyy-MM-dd HH:mm:ss")
                        Catch ex As Exception
                            'Registra o evento em log
                            InsertMatrizEventos(DocID, ArquivoNome, DataImportacao, "Erro na linha: " & Linha & " Coluna: DATA - " & ex.Message, "CONTADORES")
                            Trace.TraceLog("TorneRoImportador", "Erro na linha: " & Linha & " Coluna: DATA - " & ex.Message, True)
                            ValidadcaoLinha = True
                        End Try

                        If ValidadcaoLinha.Equals(True) Then
                            'Valor True signifca que a linha tina informação incorreta e deve ser ignorada
                            Continue For
                        End If

                        '=================================================
                        '== Valida contadores. Apenas valor inteiro é aceito para contadores.
                        '=================================================
                        Try
                            ' Values outside the Int32 range throw OverflowException and reject
                            ' the row like non-numeric text.
                            Mono = CInt(Campos(3).ToUpper.Trim)
                        Catch ex As Exception
                            'Registra o evento em log
                            InsertMatrizEventos(DocID, ArquivoNome, DataImportacao, "Erro na linha: " & Linha & " Coluna: MONO - " & ex.Message, "CONTADORES")
                            Trace.TraceLog("TorneRoImportador", "Erro na linha: " & Linha & " Coluna: MONO - " & ex.Message, True)
                            ValidadcaoLinha = True
                        End Try

                        If ValidadcaoLinha.Equals(True) Then
                            'Valor True signifca que a linha tina informação incorreta e deve ser ignorada
                            Continue For
                        End If

                        Try
                            Color = CInt(Campos(4).ToUpper.Trim)
                        Catch ex As Exception
                            'Registra o evento em log
                            InsertMatrizEventos(DocID, ArquivoNome, DataImportacao, "Erro na linha: " & Linha & " Coluna: COLOR - " & ex.Message, "CONTADORES")
                            Trace.TraceLog("TorneRoImportador", "Erro na linha: " & Linha & " Coluna: COLOR - " & ex.Message, True)
                            ValidadcaoLinha = True
                        End Try

                        If ValidadcaoLinha.Equals(True) Then
                            'Valor True signifca que a linha tina informação incorreta e deve ser ignorada
                            Continue For
                        End If

                        Try
                            Total = CInt(Campos(5).ToUpper.Trim)
                        Catch ex As Exception
                            'Registra o evento em log
                            InsertMatrizEventos(DocID, ArquivoNome, DataImportacao, "Erro na linha: " & Linha & " Coluna: TOTAL - " & ex.Message, "CONTADORES")
                            Trace.TraceLog("TorneRoImportador", "Erro na linha: " & Linha & " Coluna: TOTAL - " & ex.Message, True)
                            ValidadcaoLinha = True
                        End Try

                        If ValidadcaoLinha.Equals(True) Then
                            'Valor True signifca que a linha tina informação incorreta e deve ser ignorada
                            Continue For
                        End If

                        Try
                            Scan = CInt(Campos(6).ToUpper.Trim)
                        Catch ex As Exception
                            'Registra o evento em log
                            InsertMatrizEventos(DocID, ArquivoNome, DataImportacao, "Erro na linha: " & Linha & " Coluna: SCAN - " & ex.Message, "CONTADORES")
                            Trace.TraceLog("TorneRoImportador", "Erro na linha: " & Linha & " Coluna: SCAN - " & ex.Message, True)
                            ValidadcaoLinha = True
                        End Try

                        If ValidadcaoLinha.Equals(True) Then
                            'Valor True signifca que a linha tina informação incorreta e deve ser ignorada
                            Continue For
                        End If

                        ' Only TOTAL must be positive. Zero in MONO, COLOR or SCAN is accepted
                        ' here and skipped later by Valida_Contador.
                        If Total < 1 Then
                            'Registra o evento em log
                            InsertMatrizEventos(DocID, ArquivoNome, DataImportacao, "Erro na linha: " & Linha & " Coluna: TOTAL - Total não poder ser igual/menor do que 0", "CONTADORES")
                            Trace.TraceLog("TorneRoImportador", "Erro na linha: " & Linha & " Coluna: TOTAL - Total não poder ser igual/menor do que 0", True)
                            'Valor True signifca que a linha tina informação incorreta e deve ser ignorada
                            ValidadcaoLinha = True
                            Continue For
                        End If

                        ' Rows are only collected here. All database checks run after the whole
                        ' file is read, so a database failure never stops the parsing of later
                        ' lines.
                        InsertMatrizContador(DocID, Linha, Cliente, Serial, Data, Mono, Color, Total, Scan)

                    Catch ex As Exception
                        'Registra o evento em log
                        InsertMatrizEventos(DocID, ArquivoNome, DataImportacao, "Erro na linha " & Linha & ". " & ex.Message, "CONTADORES")
                        Trace.TraceLog("TorneRoImportador", "Erro na linha " & Linha & ". " & ex.Message, True)
                    Finally
                        ' Finally also runs on Continue For, so every item, including skipped and
                        ' rejected ones, advances Linha and line numbers in events match the file.
                        Linha += 1
                    End Try
                Next

                '=================================================
                '== Realiza o processamento da lista de contadores
                '== Conforme as seguinte etapas:
                '== 1º Valida Cliente
                '== 2º Valida Serial (Equipamento/Produto)
                '== 3º Valida e importa o contador
                '=================================================
                Trace.TraceLog("TorneRoImportador", ">>MatrizContadores.Rows.Count: " & MatrizContadores.Rows.Count, True)
                For Each Contador In MatrizContadores.Rows

                    Trace.TraceLog("TorneRoImportador", ">> " & Contador("DOCID") & "|" & Contador("LINHA") & "|" & Contador("CLIENTE") & "|" & Contador("SERIAL") & "|" & Contador("DATA") & "|" & Contador("TOTALMONO") & "|" & Contador("TOTALCOLOR") & "|" & Contador("LIFE") & "|" & Contador("SCAN"), True)

                    '1º Valida Cliente
                    Dim IDCliente As Integer = Valida_Cliente_Ativo(Contador("CLIENTE"), Revenda, Contador("DOCID"), "", Contador("LINHA"), "CONTADORES")

                    ' Only a positive id continues; 0, -1 and -2 have already recorded their own
                    ' event in MatrizEventos.
                    If IDCliente > 0 Then
                        '2º Valida Serial (Equipamento/Produto)
                        Dim IDDevice As Integer = Valida_Device(IDCliente, Contador("SERIAL"), Revenda, DocID, "", Contador("LINHA"), Contador("DATA"))

                        If IDDevice > 0 Then

                            '2.1º Importa contador "LIFE"
                            Valida_Contador(IDCliente, IDDevice, Contador("LIFE"), "life", Revenda, Contador("DOCID"), "", Contador("LINHA"), Contador("DATA"))

                            '2.2º Importa contador "TOTALMONO"
                            Valida_Contador(IDCliente, IDDevice, Contador("TOTALMONO"), "totalmono", Revenda, Contador("DOCID"), "", Contador("LINHA"), Contador("DATA"))

                            '2.3º Importa contador "TOTALCOLOR"
                            Valida_Contador(IDCliente, IDDevice, Contador("TOTALCOLOR"), "totalcolor", Revenda, Contador("DOCID"), "", Contador("LINHA"), Contador("DATA"))

                            '2.4º Importa contador "SCAN"
                            Valida_Contador(IDCliente, IDDevice, Contador("SCAN"), "scan", Revenda, Contador("DOCID"), "", Contador("LINHA"), Contador("DATA"))

                        End If
                    End If

                Next

                '=================================================
                '== Insere registros de log gerados durante a importação
                '=================================================
                Trace.TraceLog("TorneRoImportador", ">> MatrizEventos.Rows.Count: " & MatrizEventos.Rows.Count, True)
                For Each Erro In MatrizEventos.Rows
                    Trace.TraceLog("TorneRoImportador", ">> " & Erro("DOCID") & "|" & Erro("ARQUIVO") & "|" & Erro("TIPO") & "|" & Erro("DATA") & "|" & Erro("LOG"), True)
                    ' Only DOCID and LOG reach the database. ARQUIVO, TIPO and DATA are only
                    ' traced, and ARQUIVO is empty for events raised by the Valida_ and Cadastro_
                    ' functions, which receive "".
                    InsertLog(Erro("DOCID"), Erro("LOG"))
                Next


                '=================================================
                '== Finaliza o processamento do arquivo
                '== Atualiza o status do Doc para "OK" ou "Falha"
                '=================================================
                'Finaliza o processamento do arquivo e salva alterações

                If MatrizEventos.Rows.Count > 0 Then
                    UpdateDoc(DocID, "Processado com Falha")
                Else
                    UpdateDoc(DocID, "Processado com Sucesso")
                End If


            Next

        Catch ex As Exception
            Trace.TraceLog("TorneRoImportador", "Falha ao executar Importar_Contadores(). " & ex.Message, True)
        End Try
    End Sub

    '=================================================================================================
    '== Insere conteudo a MatrizContadores
    '== Os campos: DOCID, Linha e Cliente são utilizados para gerar log em caso de erro
    '== Contadores: life, totalmono, totalcolor e scan são definidos durante a insercao para facilitar processamento futuro
    '=================================================================================================
    Public Sub InsertMatrizContador(ByVal DocID As Integer, ByVal Linha As Integer, ByVal Cliente As String, ByVal Serial As String, ByVal Data As String, ByVal Mono As Integer, ByVal Color As Integer, ByVal Total As Integer, ByVal Scan As Integer)
        Try
            Trace.TraceLog("TorneRoImportador", "Inserindo registro na MatrizContadores...", True)

            Registro = MatrizContadores.NewRow
            Registro.Item("DOCID") = DocID
            Registro.Item("LINHA") = Linha
            Registro.Item("CLIENTE") = Cliente
            Registro.Item("SERIAL") = Serial
            Registro.Item("DATA") = Data
            'Dados do contador
            Registro.Item("LIFE") = Total
            Registro.Item("TOTALCOLOR") = Color
            Registro.Item("TOTALMONO") = Mono
            Registro.Item("SCAN") = Scan

            MatrizContadores.Rows.Add(Registro)
            Trace.TraceLog("TorneRoImportador", "BLZA!", True)
        Catch ex As Exception
            Trace.TraceLog("TorneRoImportador", "Falha ao inserir na MatrizContadores. " & ex.Message, True)
        End Try
    End Sub

    '=================================================================================================
    '== Insere conteudo a MatrizEquip
    '=================================================================================================
    Public Sub InsertMatrizEquip(ByVal DocID As Integer, ByVal Linha As Integer, ByVal Cliente As String, ByVal Serial As String, ByVal Modelo As String, ByVal Fabricante As String, ByVal Leitura As String)
        Try
            Trace.TraceLog("TorneRoImportador", "Inserindo registro na MatrizEquip...", True)
            Registro = MatrizEquip.NewRow
            Registro.Item("DOCID") = DocID
            Registro.Item("LINHA") = Linha
            Registro.Item("CLIENTE") = Cliente
            Registro.Item("SERIAL") = Serial
            Registro.Item("MODELO") = Modelo
            Registro.Item("FABRICANTE") = Fabricante
            ' LEITURA holds the parse time of the row, not a date from the file, and becomes
            ' atualizacao and data_entrada of a new device.
            Registro.Item("LEITURA") = Leitura

            MatrizEquip.Rows.Add(Registro)
            Trace.TraceLog("TorneRoImportador", "BLZA!", True)
        Catch ex As Exception
            Trace.TraceLog("TorneRoImportador", "Falha ao inserir na MatrizEquip. " & ex.Message, True)
        End Try
    End Sub

    '=================================================================================================
    '== Insere conteudo a matriz de erros
    '=================================================================================================
    Public Sub InsertMatrizEventos(ByVal DocID As Integer, ByVal Arquivo As String, ByVal Data As String, ByVal Log As String, ByVal Tipo As String)
        Try
            Trace.TraceLog("TorneRoImportador", "Inserindo registro na MatrizEventos...", True)
            Registro = MatrizEventos.NewRow
            Registro.Item("DOCID") = DocID
            Registro.Item("ARQUIVO") = Arquivo
            Registro.Item("TIPO") = Tipo
            Registro.Item("DATA") = Data
            Registro.Item("LOG") = Log
            MatrizEventos.Rows.Add(Registro)
            Trace.TraceLog("TorneRoImportador", "BLZA!", True)
        Catch ex As Exception
            Trace.TraceLog("TorneRoImportador", "Falha ao inserir na MatrizEventos. " & ex.Message, True)
        End Try
    End Sub

    Public Function LoadConfigOld() As Boolean

        Try
            Trace.TraceLog("TorneRoImportador", "Carregando configurações...", True)
            Dim doc As XmlDocument = New XmlDocument()
            doc.Load(My.Application.Info.DirectoryPath & "\Importador.xml")

            ServerDB = doc.SelectSingleNode("MPS").SelectSingleNode("DB").InnerText
            Usuario = doc.SelectSingleNode("MPS").SelectSingleNode("USER").InnerText
            Senha = doc.SelectSingleNode("MPS").SelectSingleNode("PASS").InnerText
            LocalUpload = doc.SelectSingleNode("MPS").SelectSingleNode("PASTA_UPLOAD").InnerText
            LocalStorage = doc.SelectSingleNode("MPS").SelectSingleNode("PASTA_STORAGE").InnerText

            Return True

        Catch ex As Exception
            Trace.TraceLog("TorneRoImportador", "Falha ao carregar configurações. " & ex.Message, True)
            Return False
        End Try
    End Function

    Public Function LoadConfig() As Boolean

        Try
            ' Read again on every cycle, so registry changes take effect without restarting the
            ' service. A value missing under an existing key yields "0".
            ServerDB = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\DOCSERVICE\MPS", "DatabaseServer", "0")
            Usuario = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\DOCSERVICE\MPS", "DatabaseUser", "0")
            Senha = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\DOCSERVICE\MPS", "DatabasePass", "0")
            LocalUpload = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\DOCSERVICE\MPS", "TorneRoImportadorLocalUpload", "0")
            LocalStorage = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\DOCSERVICE\MPS", "TorneRoImportadorLocalStorage", "0")

            Trace.TraceLog("TorneRoImportador", "ServerDB: " & ServerDB, True)
            Trace.TraceLog("TorneRoImportador", "Usuario: " & Usuario, True)
            Trace.TraceLog("TorneRoImportador", "Senha: ****", True)
            ' LocalUpload may hold several folders separated by ';'.
            Trace.TraceLog("TorneRoImportador", "LocalUpload: " & LocalUpload, True)
            Trace.TraceLog("TorneRoImportador", "LocalStorage: " & LocalStorage, True)


            Return True

        Catch ex As Exception
            Trace.TraceLog("TorneRoImportador", "Falha ao carregar configurações. " & ex.Message, True)
            Return False
        End Try
    End Function

    '=================================================================================================
    '== Abre conexao com banco de dados
    '== Em caso de falha retorna False
    '== Em caso de sucesso retorna True
    '=================================================================================================
    Public Function OpenConn(ByVal Revenda As String) As Boolean
        Try

            Try
                ' One connection is reused for every file. It is closed first so it can be pointed
                ' at another dealer's database, since each dealer has its own.
                conn.Close()
            Catch ex As Exception
                Trace.TraceLog("TorneRoImportador", "Falha ao fechar conexão com banco antes de tentar abrir a mesma. " & ex.Message, True)
            End Try

            Trace.TraceLog("TorneRoImportador", "server=" & ServerDB.ToLower & ";uid=" & Usuario.ToLower & ";pwd=****;database=" & Revenda.ToLower, True)
            ' The database name is the dealer prefix from the file name, lowercased. The password
            ' appears only in this string and is masked in the trace above.
            Dim Builder As New MySqlConnectionStringBuilder("server=" & ServerDB.ToLower & ";uid=" & Usuario.ToLower & ";pwd=" & Senha)
            Builder.Database = Revenda.ToLower
            conn.ConnectionString = Builder.ConnectionString
            conn.Open()
            Trace.TraceLog("TorneRoImportador", "Base aberta!", True)

            Trace.TraceLog("TorneRoImportador", "Conn State: " & conn.State, True)

            Return True

        Catch ex As Exception
            Trace.TraceLog("TorneRoImportador", "Falha ao tentar abrir conexão. " & ex.Message, True)
            Try
                conn.Close()

            Catch exa As Exception
                Trace.TraceLog("TorneRoImportador", "Falha ao fechar conexão após erro na tentativa de abrir a mesma. " & exa.Message, True)
            End Try
            Return False

        End Try
    End Function

    '=================================================================================================
    '== Atualiza registro de importação
    '== Parametros: ID do doc e Status
    '=================================================================================================
    Public Function UpdateDoc(ByVal DocID As Integer, ByVal Status As String) As Boolean

        Try
            Trace.TraceLog("TorneRoImportador", "Atualizando status da importação...", True)
            command = New MySqlCommand("UPDATE fechamento_arq_import SET status=@Status, data_processamento=@DataProc WHERE id_fechamento_arq_import=@DocID", conn)
            command.Parameters.AddWithValue("@Status", Status)
            command.Parameters.AddWithValue("@DataProc", Format(Date.Now, "yyyy-MM-dd HH:mm:ss"))
            command.Parameters.AddWithValue("@DocID", DocID)
            Trace.TraceLog("TorneRoImportador", "Registros atualizados: " & command.ExecuteNonQuery(), True)

            Return True
        Catch ex As Exception
            Trace.TraceLog("TorneRoImportador", "Falha ao atualizar status. " & ex.Message, True)
            Return False
        End Try
    End Function

    '=================================================================================================
    '== Atualiza registro de importação
    '== Parametros: ID do doc e local para download
    '=================================================================================================
    Public Function UpdateFileStorage(ByVal DocID As Integer, ByVal Local As String) As Boolean

        Try
            Trace.TraceLog("TorneRoImportador", "Atualizando caminho para download do arquivo...", True)
            command = New MySqlCommand("UPDATE fechamento_arq_import SET arquivo_download=@local WHERE id_fechamento_arq_import=@DocID", conn)
            command.Parameters.AddWithValue("@local", Local)
            command.Parameters.AddWithValue("@DocID", DocID)
            Trace.TraceLog("TorneRoImportador", "Registros atualizados: " & command.ExecuteNonQuery(), True)

            Return True
        Catch ex As Exception
            Trace.TraceLog("TorneRoImportador", "Falha ao atualizar caminho de download. " & ex.Message, True)
            Return False
        End Try
    End Function

    '=================================================================================================
    '== Insere log de arquivo
    '== Parametros: ID do doc e LOG
    '=================================================================================================
    Public Function InsertLog(ByVal DocID As Integer, ByVal Log As String) As Boolean

        Try
            Trace.TraceLog("TorneRoImportador", "Inserindo log de importação...", True)
            command = New MySqlCommand("INSERT INTO fechamento_arq_import_log (doc_id,log) VALUES (@DocID,@Log)", conn)
            command.Parameters.AddWithValue("@Log", Log)
            command.Parameters.AddWithValue("@DocID", DocID)
            Trace.TraceLog("TorneRoImportador", "Registros inseridos: " & command.ExecuteNonQuery(), True)

            Return True
        Catch ex As Exception
            Trace.TraceLog("TorneRoImportador", "Falha ao inserir log de importação. " & ex.Message, True)
            Return False
        End Try
    End Function

    '=================================================================================================
    '== Valida status de cliente no banco de dados
    '== Parametros: Cliente, Revenda, ID do doc, Arquivo, Linha e Tipo de importacao
    '== Retorno:
    '== Cliente ativo = ID do cliente
    '== Cliente inexistente = 0
    '== Cliente desativado = -1
    '== Falha na consulta = -2
    '=================================================================================================
    Public Function Valida_Cliente_Ativo(ByVal Cliente As String, ByVal Revenda As String, ByVal DocID As Integer, ByVal Arquivo As String, ByVal Linha As Integer, ByVal ImportTipo As String) As Integer

        Try
            Dim ClienteStatus As String = "?"
            Dim ClienteID As Integer = 0

            Trace.TraceLog("TorneRoImportador", "Verificando o cadastro do Cliente: " & Cliente & " | Revenda: " & Revenda, True)
            sqlCommand = "SELECT * FROM cliente WHERE nome = @Cliente"
            command = New MySqlCommand(sqlCommand, conn)
            command.Parameters.AddWithValue("@Cliente", Cliente.ToUpper)
            DataReader = command.ExecuteReader
            If DataReader.HasRows = True Then
                While DataReader.Read
                    ClienteStatus = DataReader("status").ToString
                    ' If several clients share the name, the loop leaves the values of the last
                    ' row read.
                    ClienteID = CInt(DataReader("id_cliente").ToString)
                End While
                DataReader.Close()
            Else
                DataReader.Close()
            End If


            ' A status other than "a" or "i" matches no Case. The function then ends returning 0
            ' without recording an event. Callers only continue when the result is above 0.
            Select Case ClienteStatus
                Case "?"
                    Trace.TraceLog("TorneRoImportador", "Cliente " & Cliente & " não está cadastro para a revenda " & Revenda, True)
                    'Registra o evento em log
                    InsertMatrizEventos(DocID, Arquivo, Format(Date.Now, "yyyy-MM-dd HH:mm:ss"), "Erro na linha: " & Linha & " Coluna: CLIENTE - Cliente (" & Cliente & ") não cadastrado.", ImportTipo)
                    Return 0
                Case "a"
                    Trace.TraceLog("TorneRoImportador", "Cliente " & Cliente & " com cadastro ativo na revenda " & Revenda, True)
                    Return ClienteID
                Case "i"
                    Trace.TraceLog("TorneRoImportador", "Cliente " & Cliente & " com cadastro inativo na revenda " & Revenda, True)
                    'Registra o evento em log
                    InsertMatrizEventos(DocID, Arquivo, Format(Date.Now, "yyyy-MM-dd HH:mm:ss"), "Erro na linha: " & Linha & " Coluna: CLIENTE - Cliente (" & Cliente & ") desativado.", ImportTipo)
                    Return -1
            End Select

        Catch ex As Exception
            Trace.TraceLog("TorneRoImportador", "Falha ao executar consulta de Status de Cliente. " & ex.Message, True)
            InsertMatrizEventos(DocID, Arquivo, Format(Date.Now, "yyyy-MM-dd HH:mm:ss"), "Falha ao executar consulta de Status de Cliente. " & ex.Message, ImportTipo)
            Return -2
        End Try

    End Function
    '=================================================================================================
    '== Valida cadastro de serial
    '== Parametros: Id do Cliente, Serial, Revenda, Doc Id, Arquivo, Linha e DATA
    '== Se não estiver cadastrado para a revenda o resultado é zero
    '== Esta rotina não cadatra device, apenas valida!
    '=================================================================================================
    Public Function Valida_Device(ByVal ClienteID As Integer, ByVal Serial As String, ByVal Revenda As String, ByVal DocID As Integer, ByVal Arquivo As String, ByVal Linha As Integer, ByVal Leitura As String) As Integer

        Try
            Dim DeviceStatus As String = "i"
            Dim DeviceID As Integer = 0
            Dim DeviceTipoCad As String = "auto"
            Dim DeviceAtualizacao As String = ""

            Trace.TraceLog("TorneRoImportador", "Verificando o cadastro do Serial: " & Serial & " | Revenda: " & Revenda, True)
            sqlCommand = "SELECT * FROM equipamento WHERE numero_serie=@Serial AND cliente_id_cliente=@ClienteID"
            command = New MySqlCommand(sqlCommand, conn)
            command.Parameters.AddWithValue("@Serial", Serial)
            command.Parameters.AddWithValue("@ClienteID", ClienteID)
            DataReader = command.ExecuteReader
            If DataReader.HasRows = True Then
                While DataReader.Read
                    DeviceStatus = DataReader("ativa").ToString
                    DeviceID = CInt(DataReader("id_equipamento").ToString)
                    DeviceTipoCad = DataReader("tipo_cad").ToString
                    DeviceAtualizacao = DataReader("atualizacao").ToString
                End While
                DataReader.Close()
            Else
                DataReader.Close()
            End If

            ' Valida_Device only checks. A serial missing for this client rejects the row; it is
            ' never created from a counter file.
            If DeviceID.Equals(0) = True Then
                Trace.TraceLog("TorneRoImportador", "Serial " & Serial & " não está cadastro.", True)
                'Registra o evento em log
                InsertMatrizEventos(DocID, Arquivo, Format(Date.Now, "yyyy-MM-dd HH:mm:ss"), "Erro na linha: " & Linha & " Coluna: SERIAL - Serial (" & Serial & ") não cadastrado.", "CONTADORES")
                Return 0
            Else
                '==================================================
                '== Serial já cadastrado. Verificar condicao para aceite das leituras:
                '== 1. Cadastro ativo
                '== 2. Cadastro nao esta definido como auto
                '== 3. Data da leitura não é anterior à ultima atualizacao
                '==================================================

                If DeviceStatus.Equals("i") Then
                    Trace.TraceLog("TorneRoImportador", "Serial " & Serial & " desativado.", True)
                    'Registra o evento em log
                    InsertMatrizEventos(DocID, Arquivo, Format(Date.Now, "yyyy-MM-dd HH:mm:ss"), "Erro na linha: " & Linha & " Coluna: SERIAL - Serial (" & Serial & ") desativado.", "CONTADORES")
                    Return 0
                End If

                ' Devices registered as "auto" are collected by the agent and take no readings
                ' from files. Devices created by Cadastro_Device are 'manual', so they pass this
                ' check.
                If DeviceTipoCad.Equals("auto") Then
                    Trace.TraceLog("TorneRoImportador", "Serial " & Serial & " com coleta via agente.", True)
                    'Registra o evento em log
                    InsertMatrizEventos(DocID, Arquivo, Format(Date.Now, "yyyy-MM-dd HH:mm:ss"), "Erro na linha: " & Linha & " Coluna: SERIAL - Serial (" & Serial & ") com coleta via agente.", "CONTADORES")
                    Return 0
                End If

                ' A reading dated before the device's last update is rejected for all four
                ' counters of the row. An empty atualizacao makes CDate throw, which lands in the
                ' Catch, and the row is rejected with a query-failure event.
                If CDate(DeviceAtualizacao) > CDate(Leitura) Then
                    Trace.TraceLog("TorneRoImportador", "Data " & Leitura & " é mais antiga que a ultima registrada " & DeviceAtualizacao, True)
                    'Registra o evento em log
                    InsertMatrizEventos(DocID, Arquivo, Format(Date.Now, "yyyy-MM-dd HH:mm:ss"), "Erro na linha: " & Linha & " Coluna: DATA - Data (" & Leitura & ") é mais antiga que a ultima leitura registrada (" & Format(CDate(DeviceAtualizacao), "yyyy-MM-dd HH:mm:ss") & ").", "CONTADORES")
                    Return 0
                End If

                'Se nao entrou em nenhuma ficao acima então está tudo certo para processar com os contadores deste produto.
                Return DeviceID

            End If

        Catch ex As Exception
            Trace.TraceLog("TorneRoImportador", "Falha ao executar consulta de Serial. " & ex.Message, True)
            InsertMatrizEventos(DocID, Arquivo, Format(Date.Now, "yyyy-MM-dd HH:mm:ss"), "Falha ao executar consulta de serial. " & ex.Message, "CONTADORES")
            Return 0
        End Try

    End Function

    '=================================================================================================
    '== Esta rotina carrega o arquivo de importação em uma lista
    '== A primeira linha do arquivo deve conter a indicação das colunas.
    '== Cada item da lista contém uma linha do arquivo. 
    '== Parametros: Arquivo, Revenda e DocID
    '=================================================================================================
    Public Function CarregaArquivo(ByVal Arquivo As String, ByVal Revenda As String, ByVal DocID As Integer) As ArrayList

        Trace.TraceLog("TorneRoImportador", "Carregando arquivo de importação...", True)
        Dim Lista As New ArrayList
        Lista.Clear()

        Dim FileReader As StreamReader = Nothing
        Try
            ' StreamReader detects UTF-8 or a byte order mark and otherwise decodes as UTF-8.
            FileReader = New StreamReader(Arquivo)

            Dim Linha As String = FileReader.ReadLine()

            ' In VB, comparing a String with Nothing treats Nothing as "". So an empty line ends
            ' the read just like end of file, and any lines after it are ignored. A line of only
            ' spaces does not end the read; it is added as "" after Trim.
            While Linha <> Nothing

                ' Every line is lowercased here. Callers uppercase fields before use, so client,
                ' serial, maker and model are always stored and compared in upper case, and the
                ' original case from the file is lost.
                Lista.Add(Linha.Trim.ToLower)

                Linha = FileReader.ReadLine()

            End While

            FileReader.Close()

            Trace.TraceLog("TorneRoImportador", "BLZA!", True)

        Catch ex As Exception
            Trace.TraceLog("TorneRoImportador", "Falha ao carregar arquivo de importação. " & ex.Message, True)
            ' On a read failure the partial lines are dropped. The list then holds only the
            ' #Error# marker, so callers process no rows from a half-read file.
            Lista.Clear()

            ' Garante que a falha seja registrada
            Lista.Add("#Error#;Falha ao carregar arquivo de importação. " & ex.Message)

            Try
                FileReader.Close()

            Catch er As Exception
                Trace.TraceLog("TorneRoImportador", "Falha ao encerrar StreamReader. " & er.Message, True)
            End Try

        End Try

        '=================================================
        '== Move arquivo de importacao para storage
        '== Storage+Revenda+Data+Nome do arquivo+Data e hora
        '== Arquivos aqui relacionado foram devidamente processados, 
        '== Sendo assim, por tal condição o arquivo será mantido e movido para storage
        '=================================================
        Try
            ' The move runs whether or not the read succeeded, and before any row is imported.
            ' Once moved, the file is not picked up again, even if the pass fails later. If the
            ' move itself fails, the file stays in the upload folder and is read again on the next
            ' cycle.
            Trace.TraceLog("TorneRoImportador", "Movendo arquivo de importação para storage... ", True)

            ' The path is relative to LocalStorage:
            ' Revenda\yyyy-MM-dd\<name>_yyyyMMdd_HHmmss.<ext>. For example, loja01_125.cnt becomes
            ' loja01\<today>\loja01_125_<timestamp>.cnt. The timestamp suffix keeps a re-uploaded
            ' file with the same name from colliding in the same day folder.
            Dim LocalArquivo As String = Revenda & "\" & Format(Date.Now, "yyyy-MM-dd") & "\" & Path.GetFileNameWithoutExtension(Arquivo) & "_" & Format(Date.Now, "yyyyMMdd_HHmmss") & Path.GetExtension(Arquivo)
            Dim LocalDestino As String = LocalStorage & "\" & LocalArquivo

            If Directory.Exists(Path.GetDirectoryName(LocalDestino)).Equals(False) Then
                'Cliente não possui pasta em storage, então cria!
                Directory.CreateDirectory(Path.GetDirectoryName(LocalDestino))
            End If

            My.Computer.FileSystem.MoveFile(Arquivo, LocalDestino)

            ' Only the part under LocalStorage is saved, with forward slashes, as the download
            ' path for the document.
            UpdateFileStorage(DocID, LocalArquivo.Replace("\", "/"))

        Catch ex As Exception
            Trace.TraceLog("TorneRoImportador", "Falha ao mover arquivo de importação para storage. " & ex.Message, True)
        End Try


        Return Lista

    End Function


    '=================================================================================================
    '== Valida leitura de contador.
    '== Parametros: Id do Cliente, Id do Device, Contador, Descr, Revenda, Doc ID, Arquivo, Linha e DATA
    '== 1. Se o contador informado é zero então descarta a leitura
    '== 2. Se o contador informado for menor do que o registrado então:
    '== gera o erro abaixo e descarta a leitura.
    '== 3. Se a data a ser registrada é mais antiga do que fora registrada anteriormente
    '== gera o erro abaixo e descarta a leitura
    '== Esta rotina insere o contador
    '=================================================================================================
    Public Function Valida_Contador(ByVal ClienteID As Integer, ByVal DeviceID As Integer, ByVal Contador As Integer, ByVal Descr As String, ByVal Revenda As String, ByVal DocID As Integer, ByVal Arquivo As String, ByVal Linha As Integer, ByVal Leitura As String) As Boolean

        Try
            Dim ContadorAntDATA As String = ""
            Dim ContadorAnt As Integer = 0
            Dim ContadorID As Integer = 0
            Dim ContadorTipo As String = "print"

            ' Only the "scan" description is typed as scan; life, totalmono and totalcolor are all
            ' stored with tipo "print".
            If Descr.ToLower.Equals("scan") Then
                ContadorTipo = "scan"
            End If

            ' A zero counter is skipped and still reported as success, so an empty MONO, COLOR or
            ' SCAN column never logs an error or touches the tables.
            If Contador.Equals(0) Then
                Trace.TraceLog("TorneRoImportador_Valida_Contador", "Contador " & Descr & "= 0. Leitura descartada!", True)
                Return True
            End If


            Trace.TraceLog("TorneRoImportador_Valida_Contador", "Validando o contador " & Descr & " | Revenda: " & Revenda, True)
            sqlCommand = "SELECT id_contador, contador, data FROM contador_prod WHERE cliente_id_cliente=@ClienteID AND equipamento_id_equipamento=@DeviceID AND descricao=@Descr"
            command = New MySqlCommand(sqlCommand, conn)
            command.Parameters.AddWithValue("@ClienteID", ClienteID)
            command.Parameters.AddWithValue("@DeviceID", DeviceID)
            command.Parameters.AddWithValue("@Descr", Descr.ToLower)
            DataReader = command.ExecuteReader

            ' The reader must be closed on both branches before the INSERT or UPDATE commands
            ' below run on the same connection.
            If DataReader.HasRows = True Then
                While DataReader.Read
                    ContadorID = CInt(DataReader("id_contador").ToString)
                    ContadorAnt = CInt(DataReader("contador").ToString)
                    ContadorAntDATA = DataReader("data").ToString
                End While
                DataReader.Close()
            Else
                DataReader.Close()
            End If

            ' No previous reading for this client, device and description. The value is written
            ' both as the current value (contador_prod) and as the first history row (contador),
            ' and the device date is moved to the reading date.
            If ContadorID.Equals(0) Then

                Trace.TraceLog("TorneRoImportador_Valida_Contador", "Inserindo dados em tabela contador_prod", True)
                'Cadastra o contador informado
                sqlCommand = "INSERT INTO contador_prod (tipo, descricao, contador, data, cliente_id_cliente, equipamento_id_equipamento) VALUES (@Tipo, @Descr, @Contador, @Data, @IdCliente, @IdDevice)"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@Tipo", ContadorTipo)
                command.Parameters.AddWithValue("@Descr", Descr.ToLower)
                command.Parameters.AddWithValue("@Contador", Contador)
                command.Parameters.AddWithValue("@Data", Leitura)
                command.Parameters.AddWithValue("@IdCliente", ClienteID)
                command.Parameters.AddWithValue("@IdDevice", DeviceID)
                Trace.TraceLog("TorneRoImportador_Valida_Contador", "Registros afetados: " & command.ExecuteNonQuery(), True)


                Trace.TraceLog("TorneRoImportador_Valida_Contador", "Inserindo dados em tabela contador", True)
                'Cadastra o contador informado por historico
                sqlCommand = "INSERT INTO contador (tipo, descricao, contador, data, cliente_id_cliente, equipamento_id_equipamento) VALUES (@Tipo, @Descr, @Contador, @Data, @IdCliente, @IdDevice)"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@Tipo", ContadorTipo)
                command.Parameters.AddWithValue("@Descr", Descr.ToLower)
                command.Parameters.AddWithValue("@Contador", Contador)
                command.Parameters.AddWithValue("@Data", Leitura)
                command.Parameters.AddWithValue("@IdCliente", ClienteID)
                command.Parameters.AddWithValue("@IdDevice", DeviceID)
                Trace.TraceLog("TorneRoImportador_Valida_Contador", "Registros afetados: " & command.ExecuteNonQuery(), True)

                Trace.TraceLog("TorneRoImportador_Valida_Contador", "Atualizando data do inventário...", True)
                sqlCommand = "UPDATE equipamento SET atualizacao=@Data WHERE cliente_id_cliente=@IdCliente AND id_equipamento=@IdDevice"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@Data", Leitura)
                command.Parameters.AddWithValue("@IdCliente", ClienteID)
                command.Parameters.AddWithValue("@IdDevice", DeviceID)
                Trace.TraceLog("TorneRoImportador_Valida_Contador", "Registros afetados: " & command.ExecuteNonQuery(), True)

                'Se o codigo chegou aqui é porque não existia contador anterior para comparação
                Return True
            End If

            'Neste ponto pode se dizer que o contador já contem informações anteriores que podem ser comparadas com atual.
            If ContadorID > 0 Then
                ' A counter below the stored one is rejected before the date is checked, and
                ' nothing is written for it. Example: stored 1500, file 1400, giving an event and
                ' no change.
                If Contador < ContadorAnt Then
                    Trace.TraceLog("TorneRoImportador_Valida_Contador", "Erro na linha: " & Linha & " Contador " & Descr & "(" & Contador & ") informado é inferior ao utlimo registrado (" & ContadorAnt & ").", True)
                    'Registra o evento em log
                    InsertMatrizEventos(DocID, Arquivo, Format(Date.Now, "yyyy-MM-dd HH:mm:ss"), "Erro na linha: " & Linha & " Contador " & Descr & "(" & Contador & ") informado é inferior ao utlimo registrado (" & ContadorAnt & ").", "CONTADORES")
                    Return False
                End If

                ' Checked after the value, so a lower counter is always reported as a value error
                ' even when its date is also older.
                If CDate(Leitura) < CDate(ContadorAntDATA) Then
                    Trace.TraceLog("TorneRoImportador_Valida_Contador", "Erro na linha: " & Linha & " Data (" & Leitura & ") informada é inferior a ultima registrada (" & Format(CDate(ContadorAntDATA), "yyyy-MM-dd HH:mm:ss") & ").", True)
                    'Registra o evento em log
                    InsertMatrizEventos(DocID, Arquivo, Format(Date.Now, "yyyy-MM-dd HH:mm:ss"), "Erro na linha: " & Linha & " Data (" & Leitura & ") informada é inferior a ultima registrada (" & Format(CDate(ContadorAntDATA), "yyyy-MM-dd HH:mm:ss") & ").", "CONTADORES")
                    Return False
                End If

                ' From here the reading is accepted. contador_prod always holds only the latest
                ' value per client, device and description, and equipamento.atualizacao moves to
                ' the reading date. This date is what Valida_Device compares later rows against.
                Trace.TraceLog("TorneRoImportador_Valida_Contador", "Atualizando dados de em tabela contador_prod", True)
                'Atualiza o registro anterior com o contador informado
                sqlCommand = "UPDATE contador_prod SET contador=@Contador, data=@Leitura WHERE id_contador=@IdDB"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@IdDB", ContadorID)
                command.Parameters.AddWithValue("@Contador", Contador)
                command.Parameters.AddWithValue("@Leitura", Leitura)
                Trace.TraceLog("TorneRoImportador_Valida_Contador", "Registros afetados: " & command.ExecuteNonQuery(), True)

                Trace.TraceLog("TorneRoImportador_Valida_Contador", "Atualizando data do inventário...", True)
                sqlCommand = "UPDATE equipamento SET atualizacao=@Data WHERE cliente_id_cliente=@IdCliente AND id_equipamento=@IdDevice"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@Data", Leitura)
                command.Parameters.AddWithValue("@IdCliente", ClienteID)
                command.Parameters.AddWithValue("@IdDevice", DeviceID)
                Trace.TraceLog("TorneRoImportador_Valida_Contador", "Registros afetados: " & command.ExecuteNonQuery(), True)

                'Para manter o historico de contador
                If CDate(Leitura) = CDate(ContadorAntDATA) And Contador.Equals(ContadorAnt) = True Then
                    'Se a data da leitura e o contador forem iguais ao ultimo contador registrado, então
                    'não é necessario criar um novo registro, bastatava apenas atualizar a data no cadastro do equipamento, realizado anteriormente.
                    Return True
                End If

                ' Same date with a higher value overwrites that day's history row instead of
                ' adding a second one, so history keeps one row per device, description and date.
                ' Example: stored 1500 on day D, file 1600 on day D, giving the row for D = 1600.
                If CDate(Leitura) = CDate(ContadorAntDATA) And Contador > ContadorAnt Then
                    'Se a data da leitura for igual a do ultimo contador registrado mas o total for maior
                    'então deve manter apenas o ulitmo total, atualizando o contador no ultimo registro.
                    Trace.TraceLog("TorneRoImportador_Valida_Contador", "Atualizando dados de em tabela contador", True)
                    sqlCommand = "UPDATE contador SET contador=@Contador WHERE data=@Leitura AND equipamento_id_equipamento=@DeviceID AND descricao=@Descr"
                    command = New MySqlCommand(sqlCommand, conn)
                    command.Parameters.AddWithValue("@DeviceID", DeviceID)
                    command.Parameters.AddWithValue("@Contador", Contador)
                    command.Parameters.AddWithValue("@Leitura", Leitura)
                    command.Parameters.AddWithValue("@Descr", Descr.ToLower)

                    Trace.TraceLog("TorneRoImportador_Valida_Contador", "Registros afetados: " & command.ExecuteNonQuery(), True)
                    Return True
                End If

                ' A later date adds a new history row. Example: stored 1500 on day D, file 1600 on
                ' day D+1, giving contador rows for D and D+1.
                Trace.TraceLog("TorneRoImportador_Valida_Contador", "Inserindo dados em tabela contador", True)
                'Neste ponto a leitura é aceita. Então o contador pode ser registrado
                'Cadastra o contador informado por historico
                sqlCommand = "INSERT INTO contador (tipo, descricao, contador, data, cliente_id_cliente, equipamento_id_equipamento) VALUES (@Tipo, @Descr, @Contador, @Data, @IdCliente, @IdDevice)"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@Tipo", ContadorTipo)
                command.Parameters.AddWithValue("@Descr", Descr.ToLower)
                command.Parameters.AddWithValue("@Contador", Contador)
                command.Parameters.AddWithValue("@Data", Leitura)
                command.Parameters.AddWithValue("@IdCliente", ClienteID)
                command.Parameters.AddWithValue("@IdDevice", DeviceID)
                Trace.TraceLog("TorneRoImportador_Valida_Contador", "Registros afetados: " & command.ExecuteNonQuery(), True)

            End If

            Return True
        Catch ex As Exception
            Trace.TraceLog("TorneRoImportador_Valida_Contador", "Falha ao executar consulta de contador. " & ex.Message, True)
            InsertMatrizEventos(DocID, Arquivo, Format(Date.Now, "yyyy-MM-dd HH:mm:ss"), "Falha ao executar consulta de contador. " & ex.Message, "CONTADORES")
            Return False
        End Try

    End Function

    '=================================================================================================
    '== Importar Equipamentos
    '=================================================================================================
    Public Sub Importar_Equipamento()
        Trace.TraceLog("TorneRoImportador", "Procurando por arquivos de importação de equipamentos...", True)

        Try
            Dim ListaArquivos As New ArrayList
            ListaArquivos.Clear()
            Dim Pastas() As String = LocalUpload.Split(";")
            For Each DirUpload In Pastas
                Trace.TraceLog("TorneRoImportador", "Procurando por arquivos de importação de equipamentos em " & DirUpload, True)
                ListaArquivos.AddRange(Directory.GetFiles(DirUpload, "*.cad"))
            Next
            For Each Arquivo In ListaArquivos

                Trace.TraceLog("TorneRoImportador", "============================================", True)
                Trace.TraceLog("TorneRoImportador", "Processando arquivo: " & Path.GetFileName(Arquivo), True)

                Dim DadosArquivo() As String = Path.GetFileNameWithoutExtension(Arquivo).Split("_")
                Dim Revenda As String = DadosArquivo(0).Trim
                ' The same file-name rule as for counter files applies: <dealer
                ' database>_<DocID>.cad, and a name that does not parse ends the pass.
                Dim DocID As Integer = DadosArquivo(1).Trim
                Dim ArquivoNome As String = Path.GetFileName(Arquivo)
                Dim DataImportacao As String = Format(Date.Now, "yyyy-MM-dd HH:mm:ss")

                If OpenConn(Revenda).Equals(False) Then
                    'Se a conexão falhar entao vai pro próximo arquivo
                    Continue For
                End If

                '=======================================================
                '== Dados de Conexao para processamento do arquivo capturado
                '=======================================================
                'Altera o status do DOC para processando
                UpdateDoc(DocID, "Processando...")

                'Esvazia a matriz com as linhas com erros
                Trace.TraceLog("TorneRoImportador", "Limpando MatrizEventos", True)
                MatrizEventos.Rows.Clear()
                Trace.TraceLog("TorneRoImportador", "MatrizEventos.Rows.Count: " & MatrizEventos.Rows.Count, True)

                Trace.TraceLog("TorneRoImportador", "Limpando MatrizEquip", True)
                MatrizEquip.Rows.Clear()
                Trace.TraceLog("TorneRoImportador", "MatrizEquip.Rows.Count: " & MatrizEquip.Rows.Count, True)


                Dim Linha As Integer = 1
                Dim Lista As New ArrayList

                'Carrega lista com conteudo do arquivo
                'Qualquer erro ao carregar o arquivo é inserifo em log
                Lista.AddRange(CarregaArquivo(Arquivo, Revenda, DocID))

                Trace.TraceLog("TorneRoImportador", "Percorrendo lista. Itens: " & Lista.Count, True)

                'Percorre a lista e faz a validação e importacao das linhas
                For Each Item In Lista

                    Trace.TraceLog("TorneRoImportador", "Lendo linha: " & Item, True)

                    '=================================================
                    '== Um erro durante o carregamento das informações do arquivo
                    '== gera um conjunto de linhas adicionais que iniciam com a tag #Error#
                    '=================================================
                    If Item.ToString.StartsWith("#Error#") Then
                        Dim ErrorLog() As String = Item.ToString.Split(";")

                        'Registra o evento em log
                        InsertMatrizEventos(DocID, ArquivoNome, DataImportacao, ErrorLog(1), "INVENTARIO")
                        Trace.TraceLog("TorneRoImportador", Item, True)
                        Exit For
                    End If


                    Try

                        ' Only the first four columns are checked, in this order; any columns
                        ' after SERIAL are ignored.
                        Dim Header() As String = Lista(0).ToString.Split(";")

                        If Not Header(0).ToUpper.Trim = "CLIENTE" Then
                            'Registra o evento em log
                            InsertMatrizEventos(DocID, ArquivoNome, DataImportacao, "Cabeçalho da coluna CLIENTE diferente do esperado.", "INVENTARIO")
                            Trace.TraceLog("TorneRoImportador", "Cabeçalho da coluna CLIENTE diferente do esperado.", True)
                            Exit For
                        End If
                        If Not Header(1).ToUpper.Trim = "FABRICANTE" Then
                            'Registra o evento em log
                            InsertMatrizEventos(DocID, ArquivoNome, DataImportacao, "Cabeçalho da coluna FABRICANTE diferente do esperado.", "INVENTARIO")
                            Trace.TraceLog("TorneRoImportador", "Cabeçalho da coluna FABRICANTE diferente do esperado.", True)
                            Exit For
                        End If
                        If Not Header(2).ToUpper.Trim = "MODELO" Then
                            'Registra o evento em log
                            InsertMatrizEventos(DocID, ArquivoNome, DataImportacao, "Cabeçalho da coluna MODELO diferente do esperado.", "INVENTARIO")
                            Trace.TraceLog("TorneRoImportador", "Cabeçalho da coluna MODELO diferente do esperado.", True)
                            Exit For
                        End If
                        If Not Header(3).ToUpper.Trim = "SERIAL" Then
                            'Registra o evento em log
                            InsertMatrizEventos(DocID, ArquivoNome, DataImportacao, "Cabeçalho da coluna SERIAL diferente do esperado.", "INVENTARIO")
                            Trace.TraceLog("TorneRoImportador", "Cabeçalho da coluna SERIAL diferente do esperado.", True)
                            Exit For
                        End If
                    Catch ex As Exception
                        'Registra o evento em log
                        InsertMatrizEventos(DocID, ArquivoNome, DataImportacao, "Falha ao processar cabeçalho do arquivo de importação. " & ex.Message, "INVENTARIO")
                        Trace.TraceLog("TorneRoImportador", "Falha ao processar cabeçalho do arquivo de importação. " & ex.Message, True)
                        Exit For
                    End Try

                    Try

                        ' Any line containing both words is skipped as a header, not only the
                        ' first. Linha still advances through Finally.
                        If Item.ToString.ToUpper.Contains("CLIENTE") And Item.ToString.ToUpper.Contains("SERIAL") Then
                            Continue For
                        End If

                        Dim ValidadcaoLinha As Boolean = False

                        Dim Campos() As String = Item.ToString.Split(";")
                        Dim Cliente As String = Campos(0).ToUpper.Trim
                        Dim Fabricante As String = Campos(1).ToUpper.Trim
                        Dim Modelo As String = Campos(2).ToUpper.Trim
                        Dim Serial As String = Campos(3).ToUpper.Trim

                        '=================================================
                        '== Valida os campos da linha
                        '== Nenhum campo pode ser vazio
                        '=================================================
                        If Cliente.Trim.Equals("") Then
                            'Registra o evento em log
                            InsertMatrizEventos(DocID, ArquivoNome, DataImportacao, "Erro na linha: " & Linha & " Coluna: CLIENTE - Cliente não pode ser vazio", "INVENTARIO")
                            Trace.TraceLog("TorneRoImportador", "Erro na linha: " & Linha & " Coluna: CLIENTE - Cliente não pode ser vazio", True)
                            Continue For
                        End If

                        If Fabricante.Trim.Equals("") Then
                            'Registra o evento em log
                            InsertMatrizEventos(DocID, ArquivoNome, DataImportacao, "Erro na linha: " & Linha & " Coluna: FABRICANTE - Serial não pode ser vazio", "INVENTARIO")
                            Trace.TraceLog("TorneRoImportador", "Erro na linha: " & Linha & " Coluna: FABRICANTE - Serial não pode ser vazio", True)
                            Continue For
                        End If

                        If Modelo.Trim.Equals("") Then
                            'Registra o evento em log
                            InsertMatrizEventos(DocID, ArquivoNome, DataImportacao, "Erro na linha: " & Linha & " Coluna: MODELO - Serial não pode ser vazio", "INVENTARIO")
                            Trace.TraceLog("TorneRoImportador", "Erro na linha: " & Linha & " Coluna: MODELO - Serial não pode ser vazio", True)
                            Continue For
                        End If

                        If Serial.Trim.Equals("") Then
                            'Registra o evento em log
                            InsertMatrizEventos(DocID, ArquivoNome, DataImportacao, "Erro na linha: " & Linha & " Coluna: SERIAL - Serial não pode ser vazio", "INVENTARIO")
                            Trace.TraceLog("TorneRoImportador", "Erro na linha: " & Linha & " Coluna: SERIAL - Serial não pode ser vazio", True)
                            Continue For
                        End If

                        'Se o codigo chegou até aqui é porque a linha contém dados validos de leitura

                        '=================================================
                        '== Insere registro de equipamento em matriz para analise de exitencia em banco 
                        '=================================================
                        InsertMatrizEquip(DocID, Linha, Cliente, Serial, Modelo, Fabricante, Format(Date.Now, "yyyy-MM-dd HH:mm:ss"))

                    Catch ex As Exception
                        'Registra o evento em log
                        InsertMatrizEventos(DocID, ArquivoNome, DataImportacao, "Erro na linha " & Linha & ". " & ex.Message, "INVENTARIO")
                        Trace.TraceLog("TorneRoImportador", "Erro na linha " & Linha & ". " & ex.Message, True)
                    Finally
                        Linha += 1
                    End Try
                Next


                '=================================================
                '== Realiza o processamento da lista de equipamentos
                '== Conforme as seguinte etapas:
                '== 1º Valida Cliente
                '== 2º Valida ou insere Fabricante
                '== 3º Valida ou insere Modelo
                '== 4º Valida ou insere Serial (Equipamento/Produto)
                '=================================================
                Trace.TraceLog("TorneRoImportador", ">>MatrizEquip.Rows.Count: " & MatrizEquip.Rows.Count, True)
                For Each Equip In MatrizEquip.Rows

                    Trace.TraceLog("TorneRoImportador", ">> " & Equip("DOCID") & "|" & Equip("LINHA") & "|" & Equip("CLIENTE") & "|" & Equip("FABRICANTE") & "|" & Equip("MODELO") & "|" & Equip("SERIAL"), True)

                    '1º Valida Cliente
                    Dim IDCliente As Integer = Valida_Cliente_Ativo(Equip("CLIENTE"), Revenda, Equip("DOCID"), "", Equip("LINHA"), "INVENTARIO")

                    ' Maker and model are looked up or created before the device, because the
                    ' device insert needs the model id and the model insert needs the maker id.
                    If IDCliente > 0 Then
                        '2º Valida Fabricante
                        Dim IDFabricante As Integer = Cadastro_Fabricante(Equip("DOCID"), ArquivoNome, Equip("LINHA"), Equip("FABRICANTE"))

                        If IDFabricante > 0 Then
                            '3º Valida Modelo
                            Dim IDModelo As Integer = Cadastro_Modelo(Equip("DOCID"), ArquivoNome, Equip("LINHA"), IDFabricante, Equip("MODELO"))

                            ' A duplicate serial is recorded as an event by Cadastro_Device, which
                            ' marks the whole document "Processado com Falha". Other rows in the
                            ' file are still registered.
                            If IDModelo > 0 Then
                                '4º Cadastra Serial/Device
                                Cadastro_Device(IDCliente, Equip("SERIAL"), Equip("CLIENTE"), Equip("DOCID"), "", Equip("LINHA"), Format(CDate(Equip("LEITURA")), "yyyy-MM-dd HH:mm:ss"), IDModelo, Equip("MODELO"), Equip("FABRICANTE"))
                            End If
                        End If

                    End If

                Next

                '=================================================
                '== Insere registros de log gerados durante a importação
                '=================================================
                Trace.TraceLog("TorneRoImportador", ">> MatrizEventos.Rows.Count: " & MatrizEventos.Rows.Count, True)
                For Each Erro In MatrizEventos.Rows
                    Trace.TraceLog("TorneRoImportador", ">> " & Erro("DOCID") & "|" & Erro("ARQUIVO") & "|" & Erro("TIPO") & "|" & Erro("DATA") & "|" & Erro("LOG"), True)
                    InsertLog(Erro("DOCID"), Erro("LOG"))
                Next


                '=================================================
                '== Finaliza o processamento do arquivo
                '== Atualiza o status do Doc para "OK" ou "Falha"
                '=================================================
                'Finaliza o processamento do arquivo e salva alterações

                If MatrizEventos.Rows.Count > 0 Then
                    UpdateDoc(DocID, "Processado com Falha")
                Else
                    UpdateDoc(DocID, "Processado com Sucesso")
                End If
            Next

        Catch ex As Exception
            Trace.TraceLog("TorneRoImportador", "Falha ao executar Importar_Equipamento(). " & ex.Message, True)
        End Try
    End Sub

    '=================================================================================================
    '== Cadastro de Device
    '== Parametros: Id do Cliente, Serial, Cliente, Doc Id, arquivo, Linha, DATA, Model_Id, Modelo e Fabricante
    '== Caso o número de série ainda não esteja cadastrado então esta rotina realizar o registro
    '== Caso o já exista então deve retornar o ID
    '=================================================================================================
    Public Function Cadastro_Device(ByVal ClienteID As Integer, ByVal Serial As String, ByVal Cliente As String, ByVal DocID As Integer, ByVal Arquivo As String, ByVal Linha As Integer, ByVal Leitura As String, ByVal Modelo_ID As Integer, ByVal Modelo As String, ByVal Fabricante As String) As Integer

        Try
            Dim DeviceID As Integer = 0

            Trace.TraceLog("TorneRoImportador", "Verificando o cadastro do Serial: " & Serial & " | Cliente: " & Cliente, True)
            sqlCommand = "SELECT * FROM equipamento WHERE numero_serie=@Serial AND cliente_id_cliente=@ClienteID"
            command = New MySqlCommand(sqlCommand, conn)
            command.Parameters.AddWithValue("@Serial", Serial)
            command.Parameters.AddWithValue("@ClienteID", ClienteID)
            DataReader = command.ExecuteReader
            If DataReader.HasRows = True Then
                While DataReader.Read
                    DeviceID = CInt(DataReader("id_equipamento").ToString)
                End While
                DataReader.Close()
            Else
                DataReader.Close()
            End If

            ' DeviceID is not read back after the insert, so this returns 0 for a new device and
            ' the existing id for a duplicate serial. The caller ignores the return value.
            If DeviceID.Equals(0) = True Then
                'Se não existir faz o cadastro
                Trace.TraceLog("TorneRoImportador", "Inserindo o cadastro do Serial: " & Serial & " | Cliente: " & Cliente, True)
                ' A new device starts active ('a'), with tipo_cad 'manual' and atualizacao and
                ' data_entrada both set to the import time. Counter readings dated before the time
                ' the .cad file was imported are therefore rejected by Valida_Device.
                sqlCommand = "INSERT INTO equipamento 
                                (nome_equipamento, numero_serie, ativa, contrato, fabricante, modelo, atualizacao, cliente_id_cliente, id_modelo, new_equip, data_entrada, tipo_cad) 
                                VALUES (@NomeEquip,@Serial,'a','a',@Fabricante,@Modelo,@Atualizacao,@ClienteID,@ModeloID,1,@Atualizacao,'manual')"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@Serial", Serial)
                command.Parameters.AddWithValue("@ClienteID", ClienteID)
                command.Parameters.AddWithValue("@NomeEquip", Modelo)
                command.Parameters.AddWithValue("@Fabricante", Fabricante)
                command.Parameters.AddWithValue("@Modelo", Modelo)
                command.Parameters.AddWithValue("@ModeloID", Modelo_ID)
                command.Parameters.AddWithValue("@Atualizacao", Leitura)
                Trace.TraceLog("TorneRoImportador", "Registros inseridos: " & command.ExecuteNonQuery(), True)
            Else
                Trace.TraceLog("TorneRoImportador", "Serial " & Serial & " já cadastrado.", True)
                'Serial já cadastrado para o cliente! ERRO
                'Registra o evento em log
                InsertMatrizEventos(DocID, Arquivo, Format(Date.Now, "yyyy-MM-dd HH:mm:ss"), "Erro na linha: " & Linha & ". Serial (" & Serial & ") já cadastrado para cliente " & Cliente, "INVENTARIO")

            End If

            'Retorno ID para chamadas posteriores
            Return DeviceID

        Catch ex As Exception
            Trace.TraceLog("TorneRoImportador", "Falha ao executar consulta de Serial. " & ex.Message, True)
            InsertMatrizEventos(DocID, Arquivo, Format(Date.Now, "yyyy-MM-dd HH:mm:ss"), "Falha ao executar consulta de serial. " & ex.Message, "INVENTARIO")
            Return 0
        End Try

    End Function

    '=================================================================================================
    '== Validar Modelo
    '== Parametros: Doc Id, Arquivo, Linha, ID Fabricante e Modelo
    '== Caso o modelo que ainda não esteja cadastrado então esta rotina realizar o registro
    '== Caso o já exista então deve retornar o ID
    '=================================================================================================
    Public Function Cadastro_Modelo(ByVal DocID As Integer, ByVal Arquivo As String, ByVal Linha As Integer, ByVal Vendor_ID As Integer, ByVal Modelo As String) As Integer

        Try
            Dim Model_ID As Integer = 0

            Trace.TraceLog("TorneRoImportador", "Verificando o cadastro do Modelo: " & Modelo, True)
            sqlCommand = "SELECT * FROM modelo WHERE modelo=@Modelo AND id_fabricante=@Vendor_ID"
            command = New MySqlCommand(sqlCommand, conn)
            command.Parameters.AddWithValue("@Modelo", Modelo)
            command.Parameters.AddWithValue("@Vendor_ID", Vendor_ID)
            DataReader = command.ExecuteReader
            If DataReader.HasRows = True Then
                While DataReader.Read
                    Model_ID = CInt(DataReader("id").ToString)
                End While

            End If
            ' The reader is closed before the INSERT. MySQL Connector/NET allows only one open
            ' reader per connection, and every query in this class shares conn.
            DataReader.Close()

            '== Se o modelo não estiver cadastrado entao faz o cadastro
            If Model_ID.Equals(0) = True Then
                Trace.TraceLog("TorneRoImportador", "Cadastrando Modelo: " & Modelo, True)
                sqlCommand = "INSERT INTO modelo (id_fabricante, modelo) VALUES (@Vendor_ID, @Modelo)"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@Modelo", Modelo)
                command.Parameters.AddWithValue("@Vendor_ID", Vendor_ID)
                command.ExecuteNonQuery()
                ' LastInsertedId is a Long and is narrowed to Integer here; the same holds for the
                ' maker id below.
                Model_ID = command.LastInsertedId

                Trace.TraceLog("TorneRoImportador", "ID para " & Modelo & ": " & Model_ID, True)

            Else

                Trace.TraceLog("TorneRoImportador", "Modelo " & Modelo & " já cadastrado.", True)

            End If
            'Retorna o ID para insercao do equipamento
            Return Model_ID

        Catch ex As Exception
            Trace.TraceLog("TorneRoImportador", "Falha ao executar consulta de Modelo. " & ex.Message, True)
            InsertMatrizEventos(DocID, Arquivo, Format(Date.Now, "yyyy-MM-dd HH:mm:ss"), "Falha ao executar consulta de Modelo. " & ex.Message, "INVENTARIO")
            Return 0
        End Try

    End Function

    '=================================================================================================
    '== Validar Fabricante
    '== Parametros: Doc Id, Arquivo, Linha e Fabricante
    '== Caso o fabricante que ainda não esteja cadastrado então esta rotina realizar o registro
    '== Caso o já exista então deve retornar o ID
    '=================================================================================================
    Public Function Cadastro_Fabricante(ByVal DocID As Integer, ByVal Arquivo As String, ByVal Linha As Integer, ByVal Fabricante As String) As Integer

        Try
            Dim Vendor_ID As Integer = 0

            Trace.TraceLog("TorneRoImportador", "Verificando o cadastro do Fabricante: " & Fabricante, True)
            sqlCommand = "SELECT * FROM fabricante WHERE fabricante=@Fabricante"
            command = New MySqlCommand(sqlCommand, conn)
            command.Parameters.AddWithValue("@Fabricante", Fabricante)
            DataReader = command.ExecuteReader
            If DataReader.HasRows = True Then
                While DataReader.Read
                    Vendor_ID = CInt(DataReader("id_fabricante").ToString)
                End While

            End If
            DataReader.Close()

            '== Se o fabricante não estiver cadastrado entao faz o cadastro
            If Vendor_ID.Equals(0) = True Then
                Trace.TraceLog("TorneRoImportador", "Cadastrando fabricante " & Fabricante & "...", True)
                sqlCommand = "INSERT INTO fabricante (fabricante) VALUES (@Fabricante)"
                command = New MySqlCommand(sqlCommand, conn)
                command.Parameters.AddWithValue("@Fabricante", Fabricante)
                command.ExecuteNonQuery()
                Vendor_ID = command.LastInsertedId

                Trace.TraceLog("TorneRoImportador", "ID para " & Fabricante & ": " & Vendor_ID, True)

            Else

                Trace.TraceLog("TorneRoImportador", "Fabricante " & Fabricante & " já cadastrado.", True)

            End If

            'Retorna o ID para insercao do modelo
            Return Vendor_ID

        Catch ex As Exception
            Trace.TraceLog("TorneRoImportador", "Falha ao executar consulta de modelo. " & ex.Message, True)
            InsertMatrizEventos(DocID, Arquivo, Format(Date.Now, "yyyy-MM-dd HH:mm:ss"), "Falha ao executar consulta de fabricante. " & ex.Message, "INVENTARIO")
            Return 0
        End Try

    End Function

End Class
