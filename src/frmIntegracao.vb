' Runs one unattended batch when the form loads, in two phases that share one timestamped log
' file. In the first phase, NF-e XML files in the input folder are stored in chaves_xml and moved
' out by month. Then each licensee's pending keys are parsed through modIntegracao into NotaFiscal
' objects, turned into invoice and client DTOs, and sent to SimMasterIntegration.IntegrationClient
' in batches of up to 100. In the second phase, invoices without linked order items are
' revalidated so orders get generated, and their items are paired with the new order items. Every
' query helper writes the shared strSQL, and the helpers read lists that Load fills in a fixed
' order.
Imports System.Collections.Generic
Imports System.IO
Imports System.Xml
Imports Npgsql

Public Class frmIntegracao

    ''' <summary>
    ''' integraMaster sets status to "ok" after each successful batch. It replaces msgErro on
    ''' success and appends to it on failure.
    ''' </summary>
    Dim status, localErro, msgErro As String
    ''' <summary>
    ''' FormClosing only lets the form close when this is True; finalizar sets it.
    ''' </summary>
    Public quit As Boolean = False
    ''' <summary>
    ''' Shared by every query method: each one overwrites it before running its own query. A helper
    ''' called in the middle of building a statement, such as getMaiorExp inside importarChaves,
    ''' therefore replaces whatever the caller had stored there.
    ''' </summary>
    Dim strSQL As String = ""
    ''' <summary>
    ''' Root for Logs, "XMLs Importar" and "XMLs Importados", from the setting caminho.
    ''' </summary>
    Dim caminho As String = ConfigurationManager.AppSettings("caminho")
    ''' <summary>
    ''' Licensee id mapped to its token, filled by getLicenciados for the import phase and by
    ''' getLicenciadosPedido for the order phase.
    ''' </summary>
    Dim listaLicenciados As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Licensee id mapped to its name. It is looked up with every key of listaLicenciados, so a
    ''' missing id raises KeyNotFoundException. Its queries use the same filters as the id lists, or
    ''' looser ones, to avoid that.
    ''' </summary>
    Dim listaNomeLicenciados As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Licensee id mapped to its CNPJ, passed to the XML parsers as the licensee's own document
    ''' number.
    ''' </summary>
    Dim listaCNPJLicenciados As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Every product EAN, loaded once by getEans and handed to each XML parse.
    ''' </summary>
    Dim listaEans As New List(Of String)
    ''' <summary>
    ''' Keys of the licensee currently being processed whose chaves_xml row is flagged devolucao. It
    ''' is refilled per licensee by getChavesImportar.
    ''' </summary>
    Dim listaDevolucoes As New List(Of String)
    ''' <summary>
    ''' Set during Load to "LOCAL" if a test connection opens and to "REMOTO" if it throws.
    ''' </summary>
    Public Property tipoConexao As String = ""

    ''' <summary>
    ''' Runs the whole job, opens the log with the default application, and ends the process with
    ''' Environment.Exit(0), so the form's own events only matter while Load is still running. The
    ''' import phase and the order phase have separate Try blocks, so an exception that aborts the
    ''' first still lets the second run.
    ''' </summary>
    Private Sub frmIntegracao_Load(sender As Object, e As EventArgs) Handles MyBase.Load


        ' Tenta conexão local
        tipoConexao = "LOCAL"


        ' The probe connection is opened and disposed at once; a failure only changes tipoConexao
        ' and never stops the run.
        Try
            ' Tenta conectar
            Using conexao As NpgsqlConnection = ConexaoDB.GetConnection()
                conexao.Open()
            End Using

        Catch ex As Exception
            ' Se falhar, tenta conectar remotamente
            tipoConexao = "REMOTO"
        End Try

        Try
            ' CreateDirectory does nothing when the folder exists. If it fails, the WriteAllText
            ' below fails too, the log file never exists, and every incrementaLog call is silently
            ' skipped.
            System.IO.Directory.CreateDirectory(caminho & "\Logs")
        Catch ex As Exception
        End Try


        ' Now is turned into a string and passed through cTimeStampSQL, and quotes, colons and
        ' hyphens are stripped so the stamp can be part of the log file name.
        Dim dataHora As String = Now
        dataHora = GalrovioMod.cTimeStampSQL(dataHora).Replace("'", "").Replace(":", "").Replace("-", "")

        Dim arquivo As String = caminho & "\Logs\LogImportaXMLs " & dataHora & ".txt"
        Dim logInicial As String = "[" & Now & "] Inicialização" & vbCrLf
        Try
            ' Creating the file here is what lets incrementaLog write at all, since incrementaLog
            ' only appends to an existing file.
            System.IO.File.WriteAllText(arquivo, logInicial)
        Catch ex As Exception

        End Try

        Try

            incrementaLog(arquivo, "[" & Now & "] Busca eans cadastrados no SIM" & vbCrLf)

            ' Must run before any XML is parsed, because listaEans is passed into importarXML.
            getEans()

            incrementaLog(arquivo, "[" & Now & "] Leitura de arquivos a serem importados" & vbCrLf)

            Try
                ' An exception escaping importarChaves stops reading the remaining files.
                ' Processing still continues with whatever chaves_xml already holds.
                importarChaves(arquivo)
                incrementaLog(arquivo, "[" & Now & "] Arquivos importados com sucesso" & vbCrLf)

            Catch ex As Exception
                incrementaLog(arquivo, "[" & Now & "] Erro na leitura dos arquivos" & vbCrLf & "Erro: " & ex.Message & vbCrLf)
            End Try
            Dim dic As New Dictionary(Of String, String)

            incrementaLog(arquivo, "[" & Now & "] Buscando licenciados a serem processados" & vbCrLf)

            ' ****2 Buscar licenciados com xmls para processar
            listaLicenciados = getLicenciados()
            ' Both queries repeat the filters of getLicenciados, so they return the same licensee
            ' ids that the loop looks up below.
            listaNomeLicenciados = getNomeLicenciados()
            listaCNPJLicenciados = getCNPJLicenciados()

            incrementaLog(arquivo, "[" & Now & "] Iniciando processamento dos licenciados" & vbCrLf)
            Dim maiorExp As Integer = 0
            ' iterar sobre cada licenciado
            For Each licenciado In listaLicenciados
                ' Keys whose invoice already exists for this licensee are flagged importado before
                ' the pending keys are read, so getChavesImportar skips them.
                ConexaoDB.executaNonQuery("UPDATE chaves_xml set importado='t' WHERE chave IN (SELECT eletronickey FROM invoice WHERE licensed_id=" & licenciado.Key & ")")
                incrementaLog(arquivo, vbCrLf)
                incrementaLog(arquivo, "[" & Now & "] Licenciado: " & licenciado.Key & " - " & listaNomeLicenciados(licenciado.Key) & vbCrLf)
                incrementaLog(arquivo, "[" & Now & "] Buscando Filiais existentes: " & licenciado.Key & " - " & listaNomeLicenciados(licenciado.Key) & vbCrLf)
                ' Keys are branch CNPJs reduced to digits; values are branch codes. Both are
                ' passed to the XML parsers.
                Dim filiais As Dictionary(Of String, String) = getFiliais(licenciado.Key)

                ' ****3 Buscar filiais e suas chaves
                If filiais.Count = 0 Then
                    incrementaLog(arquivo, "[" & Now & "] Nenhuma filial encontrada " & licenciado.Key & " - " & listaNomeLicenciados(licenciado.Key) & vbCrLf)

                Else
                    incrementaLog(arquivo, "[" & Now & "] Filiais encontradas: " & licenciado.Key & " - " & listaNomeLicenciados(licenciado.Key) & vbCrLf)
                    For Each f In filiais
                        incrementaLog(arquivo, "[" & Now & "] Filial: " & f.Value & vbCrLf)
                    Next
                End If


                ' This must run before getChavesImportar, which appends this licensee's return
                ' keys to listaDevolucoes.
                listaDevolucoes.Clear()
                ' Maps each pending access key to its stored XML text.
                dic = getChavesImportar(licenciado.Key)

                ' ****4 Buscar xmls pendentes para integrar dos licenciados
                incrementaLog(arquivo, "[" & Now & "] Notas a processar: " & dic.Count & vbCrLf)

                ' ****5 baixar codigo de clientes do SIM

                maiorExp = getMaiorExp(licenciado.Key)

                ' notaFiscal and invoiceMaster are reset to Nothing at the top of each iteration,
                ' so these initial objects are only placeholders.
                Dim notaFiscal As New NotaFiscal
                Dim invoiceMaster As New SimMasterIntegration.invoiceDTO
                Dim invoices() As SimMasterIntegration.invoiceDTO

                Dim listaClientes As New List(Of String)
                Dim clients() As SimMasterIntegration.clientDTO
                Dim contadorClientes As Integer = 0
                Dim contadorInvoices As Integer = 0
                Dim totalNotas As Integer = 0
                ' Array.Resize on a Nothing array creates one of the given length. Both arrays
                ' therefore start empty, and invoices.Length is valid before the first note.
                Array.Resize(clients, contadorClientes)
                Array.Resize(invoices, contadorInvoices)
                Dim contadorInd As Integer = 0
                ' parear cada xml e preparar para integrar
                For Each item In dic
                    ' separar os xmls de acordo com o cnpj da filial
                    incrementaLog(arquivo, "[" & Now & "] Iniciando processamento da nota: " & item.Key & vbCrLf)
                    contadorInd += 1

                    ' Clearing these means an empty XML leaves notaFiscal as Nothing, and the note
                    ' is skipped instead of resending the previous one.
                    notaFiscal = Nothing
                    invoiceMaster = Nothing


                    incrementaLog(arquivo, "[" & Now & "] Iniciando leitura do xml" & vbCrLf)
                    Dim devolucao = False
                    If listaDevolucoes.Contains(item.Key) Then
                        devolucao = True
                    End If


                    ' Keys stored with an empty xml value are not parsed and produce no invoice.
                    If Not item.Value = "" Then

                        Try
                            notaFiscal = modIntegracao.importarXML(item.Value, item.Key, listaEans, arquivo, licenciado.Key, maiorExp, filiais, devolucao, listaCNPJLicenciados(licenciado.Key))
                        Catch ex As Exception
                            ' Any exception from the first parser retries the same XML with the
                            ' second layout. An exception from this one escapes to the outer Try
                            ' and ends the import phase for all remaining licensees.
                            notaFiscal = modIntegracao.importarXMLModelo2(item.Value, item.Key, listaEans, arquivo, licenciado.Key, maiorExp, filiais, devolucao, listaCNPJLicenciados(licenciado.Key))
                        End Try
                    End If

                    ' transformar erp interno para o sim
                    incrementaLog(arquivo, "[" & Now & "] XML processado." & vbCrLf)

                    If Not notaFiscal Is Nothing Then
                        ' maiorExp goes into each parse. When the destination starts with 9999,
                        ' the prefix importarChaves uses for generated foreign-client codes, the
                        ' counter is advanced so the next parse gets a higher number.
                        If notaFiscal.cnpjDest Like "9999*" Then
                            maiorExp += 1
                        End If
                        ' Notes whose parse produced no items are dropped.
                        If notaFiscal.itens.Count > 0 Then
                            invoiceMaster = getNotaDTOFromXML(notaFiscal, licenciado.Value)
                            If Not invoiceMaster Is Nothing Then

                                ' adicionar notas para integrar
                                Array.Resize(invoices, contadorInvoices + 1)
                                ' The array grows by one slot per accepted invoice, and
                                ' contadorInvoices always equals its length.
                                invoices(contadorInvoices) = invoiceMaster
                                contadorInvoices += 1

                                ' listar clientes das notas validar se cliente já existe
                                If Not listaClientes.Contains(invoiceMaster.clientInscriptionOnClient) Then
                                    Dim client = getClientXML(notaFiscal)
                                    If Not client Is Nothing Then
                                        Array.Resize(clients, contadorClientes + 1)
                                        clients(contadorClientes) = client
                                        listaClientes.Add(client.inscription)
                                        contadorClientes += 1
                                    End If

                                End If
                            End If

                        End If
                    End If

                    ' acumular 100 notas para sincronizar de uma vez
                    If invoices.Length >= 100 Then
                        ' totalNotas is the number of invoices already sent for this licensee and
                        ' dic.Count the total pending, used only for the progress log.
                        ' integraMaster catches its own errors, so a failed batch is still counted
                        ' and the loop goes on.
                        integraMaster(arquivo, invoices, clients, licenciado, totalNotas, dic.Count)

                        ' The batch is dropped after sending whether it succeeded or not, and both
                        ' arrays start empty again.
                        totalNotas += invoices.Length
                        contadorInvoices = 0
                        contadorClientes = 0
                        Array.Resize(clients, contadorClientes)
                        Array.Resize(invoices, contadorInvoices)
                    End If
                Next
                ' enviar notas remanescentes
                If Not invoices Is Nothing Then
                    ' Sends the last batch, which holds fewer than 100 invoices. It is skipped
                    ' when the count was an exact multiple of 100.
                    If invoices.Length > 0 Then
                        integraMaster(arquivo, invoices, clients, licenciado, totalNotas, dic.Count)
                    End If
                End If

                incrementaLog(arquivo, "[" & Now & "] Atualizando flag para remover notas importadas da fila" & vbCrLf)

                ' Only keys that now have an invoice row are flagged. Keys whose batch failed stay
                ' importado='f' and are picked up again on the next run.
                ConexaoDB.executaNonQuery("UPDATE chaves_xml set importado='t' WHERE chave IN (SELECT eletronickey FROM invoice WHERE licensed_id=" & licenciado.Key & ")")

                incrementaLog(arquivo, "[" & Now & "] Licenciado " & licenciado.Key & " - " & listaNomeLicenciados(licenciado.Key) & " concluído" & vbCrLf)

            Next
        Catch ex As Exception
            ' Reached on the first uncaught error, for example from the second XML parser or a
            ' lookup. No further licensee is processed in this phase.
            incrementaLog(arquivo, "[" & Now & "] Erro: " & ex.Message & vbCrLf & " saindo do laço de importação de notas" & vbCrLf)
        End Try
        incrementaLog(arquivo, vbCrLf)
        incrementaLog(arquivo, "[" & Now & "] Iniciando geração de pedidos." & vbCrLf)

        ' Unlike the import lists, this has no importado filter: it returns every licensee with
        ' stored XML in the last eight years, except ids 74 and 10. The name list below excludes
        ' only 74, so it covers every id here.
        listaLicenciados = getLicenciadosPedido()
        listaNomeLicenciados = getLicenciadosNomePedido()


        Try
            For Each licenciado In listaLicenciados
                incrementaLog(arquivo, vbCrLf)
                incrementaLog(arquivo, "[" & Now & "] Início do processamento do licenciado " & licenciado.Key & vbCrLf)

                ' Errors inside the per-invoice Try of geraPedidosAutomaticos are logged there.
                ' Anything else thrown ends this loop for the remaining licensees.
                geraPedidosAutomaticos(licenciado.Key, arquivo, licenciado.Value)

                incrementaLog(arquivo, "[" & Now & "] Geração de pedido do licenciado " & licenciado.Key & " - " & listaNomeLicenciados(licenciado.Key) & " concluida" & vbCrLf)
            Next
        Catch ex As Exception
            incrementaLog(arquivo, "[" & Now & "] " & "Erro: " & ex.Message & vbCrLf)

        End Try


        incrementaLog(arquivo, "[" & Now & "] Importação concluída" & vbCrLf)

        ' Abrir o txt com o log das operações
        Process.Start(arquivo)


        ' Sair do processo
        System.Environment.Exit(0)
    End Sub

    ''' <summary>
    ''' Sends a batch with the licensee's token: clients first, then invoices, in the same Try. If
    ''' syncronizeClients throws, the batch's invoices are not sent. The failure is logged and
    ''' appended to msgErro, with no retry. For example, a second batch of 100 out of 250 pending
    ''' logs "Progresso licenciado: 100 de 250".
    ''' </summary>
    Sub integraMaster(arquivo As String, invoicesDTO() As SimMasterIntegration.invoiceDTO, clientsDTO() As SimMasterIntegration.clientDTO, licenciado As KeyValuePair(Of Integer, String), atualLicenca As Integer, totalLicenca As Integer)
        incrementaLog(arquivo, "[" & Now & "] Importando notas para o SIM" & vbCrLf)

        incrementaLog(arquivo, "[" & Now & "] Progresso licenciado: " & atualLicenca & " de " & totalLicenca & vbCrLf)

        incrementaLog(arquivo, "[" & Now & "] Notas a serem importadas no SIM: " & invoicesDTO.Length & vbCrLf)
        Dim cliente As New SimMasterIntegration.IntegrationClient
        Try
            incrementaLog(arquivo, "[" & Now & "] Gerando clientes no SIM" & vbCrLf)
            cliente.syncronizeClients(licenciado.Value, clientsDTO)
            incrementaLog(arquivo, "[" & Now & "] Gerando notas no SIM" & vbCrLf)

            cliente.syncronizeInvoices(licenciado.Value, invoicesDTO)
            status = "ok"
            incrementaLog(arquivo, "[" & Now & "] Notas sincronizadas" & vbCrLf)
            msgErro = invoicesDTO.Length & " notas sincronizadas."
        Catch ex As Exception
            incrementaLog(arquivo, "[" & Now & "] Erro ao gerar as notas." & vbCrLf & "Erro: " & ex.Message & vbCrLf)
            msgErro += "Erro ao gerar invoice do licenciado: " & licenciado.Key & " - " & listaNomeLicenciados(licenciado.Key) & vbCrLf
        End Try
    End Sub

    ''' <summary>
    ''' Strips dots, slash and hyphen from each branch CNPJ. For example, "12.345.678/0001-90"
    ''' becomes key "12345678000190". A NULL CNPJ becomes "", and two branches with the same digits
    ''' make Add throw.
    ''' </summary>
    Function getFiliais(licensed_id As Integer) As Dictionary(Of String, String)
        Dim dic As New Dictionary(Of String, String)
        Using conexao As NpgsqlConnection = ConexaoDB.GetConnection
            conexao.Open()
            strSQL = "SELECT codigo_filial, cnpj FROM licensed_filiais WHERE licensed_id= " & licensed_id
            Using r As IDataReader = getReader(conexao, strSQL)
                While r.Read()
                    dic.Add((r("cnpj") & "").ToString.Replace(".", "").Replace("/", "").Replace("-", ""), r("codigo_filial") & "")
                End While
                r.Close()
            End Using
        End Using

        Return dic
    End Function

    ''' <summary>
    ''' Reloads the whole product table's EANs into the shared list; NULL values are stored as "".
    ''' </summary>
    Sub getEans()
        listaEans.Clear()

        Using conexao As NpgsqlConnection = ConexaoDB.GetConnection
            conexao.Open()
            strSQL = "SELECT ean FROM product"
            Using r As IDataReader = getReader(conexao, strSQL)
                While r.Read()
                    listaEans.Add(r("ean") & "")
                End While
                r.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Appends only when the file already exists and never creates it, so logging depends on the
    ''' initial write in Load having succeeded.
    ''' </summary>
    Sub incrementaLog(arquivo As String, texto As String)
        If File.Exists(arquivo) Then
            My.Computer.FileSystem.WriteAllText(arquivo, texto, True)
        End If
    End Sub

    ''' <summary>
    ''' Returns one entry per licensee that has pending keys. Pending means importado='f', a
    ''' non-null xml and an emission date within the last eight years, excluding licensee 74. The
    ''' value is the licensee's token from a correlated subquery.
    ''' </summary>
    Function getLicenciados() As Dictionary(Of Integer, String)
        Dim dic As New Dictionary(Of Integer, String)
        strSQL = "SELECT distinct(licensed_id), (SELECT token FROM licensed where id=licensed_id) as token FROM chaves_xml " & vbCrLf
        strSQL += " WHERE data_emissao>=" & cDateSQL(Today.AddYears(-8)) & vbCrLf
        strSQL = strSQL & " And licensed_id<>74" & vbCrLf
        strSQL = strSQL & "And xml Is Not NULL" & vbCrLf
        strSQL = strSQL & " And importado='f'"
        Using conexao As NpgsqlConnection = ConexaoDB.GetConnection
            conexao.Open()

            Using r As IDataReader = getReader(conexao, strSQL)
                While r.Read()
                    dic.Add(mCInt(r(0)), r(1) & "")
                End While
                r.Close()
            End Using
        End Using

        Return dic
    End Function

    ''' <summary>
    ''' Same filter as getLicenciados. The LEFT JOIN yields "" as the name when no licensed row
    ''' matches the id.
    ''' </summary>
    Function getNomeLicenciados() As Dictionary(Of Integer, String)
        Dim dic As New Dictionary(Of Integer, String)
        strSQL = "SELECT c.licensed_id, l.name FROM chaves_xml c" & vbCrLf
        strSQL = strSQL & " LEFT JOIN licensed l" & vbCrLf
        strSQL = strSQL & " ON l.id=c.licensed_id" & vbCrLf
        strSQL = strSQL & " WHERE c.data_emissao>=" & cDateSQL(Today.AddYears(-8)) & vbCrLf
        strSQL = strSQL & " And c.licensed_id<>74" & vbCrLf
        strSQL = strSQL & "And c.xml Is Not NULL" & vbCrLf
        strSQL = strSQL & " And c.importado='f'"
        strSQL = strSQL & " GROUP BY c.licensed_id, l.name"
        Using conexao As NpgsqlConnection = ConexaoDB.GetConnection
            conexao.Open()

            Using r As IDataReader = getReader(conexao, strSQL)
                While r.Read()
                    dic.Add(mCInt(r(0)), r(1) & "")
                End While
                r.Close()
            End Using
        End Using

        Return dic
    End Function

    ''' <summary>
    ''' Same filter as getLicenciados, returning the licensee's CNPJ, or "" when no licensed row
    ''' matches.
    ''' </summary>
    Function getCNPJLicenciados() As Dictionary(Of Integer, String)
        Dim dic As New Dictionary(Of Integer, String)
        strSQL = "SELECT c.licensed_id, l.cnpj FROM chaves_xml c" & vbCrLf
        strSQL = strSQL & " LEFT JOIN licensed l" & vbCrLf
        strSQL = strSQL & " ON l.id=c.licensed_id" & vbCrLf
        strSQL = strSQL & " WHERE c.data_emissao>=" & cDateSQL(Today.AddYears(-8)) & vbCrLf
        strSQL = strSQL & " And c.licensed_id<>74" & vbCrLf
        strSQL = strSQL & "And c.xml Is Not NULL" & vbCrLf
        strSQL = strSQL & " And c.importado='f'"
        strSQL = strSQL & " GROUP BY c.licensed_id, l.cnpj"

        Using conexao As NpgsqlConnection = ConexaoDB.GetConnection
            conexao.Open()

            Using r As IDataReader = getReader(conexao, strSQL)
                While r.Read()
                    dic.Add(mCInt(r(0)), r(1) & "")
                End While
                r.Close()
            End Using
        End Using

        Return dic
    End Function

    Function getMaiorExp(licensed_id As Integer) As Integer
        Dim exp As Integer = 0
        ' Matches generated codes "9999" + id padded to two digits + "0", with length 14 to 16,
        ' and takes the highest last-eight-characters value. For licensee 5 the pattern is
        ' '9999050%'. If the highest suffix is "00000041", mCInt gives 41 and the function returns
        ' 42. MAX compares text, which orders correctly here because every suffix has exactly
        ' eight characters.
        strSQL = "SELECT MAX(RIGHT(inscription, 8)) FROM client WHERE inscription like '9999" & licensed_id.ToString.PadLeft(2, "0"c) & "0%' AND length(inscription) IN (14,15,16)" & vbCrLf

        Using conexao As NpgsqlConnection = ConexaoDB.GetConnection
            conexao.Open()

            Using r As IDataReader = getReader(conexao, strSQL)
                While r.Read()
                    exp = mCInt(r(0))
                End While
                r.Close()
            End Using
        End Using
        ' The result is always one above the value read, so it is 1 when mCInt yields 0.
        Return exp + 1
    End Function

    ''' <summary>
    ''' Licensees for order generation: any stored XML in the last eight years, imported or not,
    ''' excluding ids 74 and 10.
    ''' </summary>
    Function getLicenciadosPedido() As Dictionary(Of Integer, String)
        Dim dic As New Dictionary(Of Integer, String)
        strSQL = "SELECT distinct(licensed_id), (SELECT token FROM licensed where id=licensed_id) as token FROM chaves_xml " & vbCrLf
        strSQL = strSQL & " WHERE data_emissao>=" & cDateSQL(Today.AddYears(-8)) & vbCrLf
        strSQL = strSQL & " And licensed_id NOT IN (74,10)" & vbCrLf
        strSQL = strSQL & "And xml Is Not NULL" & vbCrLf
        Using conexao As NpgsqlConnection = ConexaoDB.GetConnection
            conexao.Open()

            Using r As IDataReader = getReader(conexao, strSQL)
                While r.Read()
                    dic.Add(mCInt(r(0)), r(1) & "")
                End While
                r.Close()
            End Using
        End Using

        Return dic
    End Function

    ''' <summary>
    ''' DISTINCT applies to the id and name together. This list excludes only 74, so it also holds
    ''' every id returned by getLicenciadosPedido.
    ''' </summary>
    Function getLicenciadosNomePedido() As Dictionary(Of Integer, String)
        Dim dic As New Dictionary(Of Integer, String)
        strSQL = "SELECT distinct(c.licensed_id), l.name FROM chaves_xml c" & vbCrLf
        strSQL = strSQL & " LEFT JOIN licensed l" & vbCrLf
        strSQL = strSQL & " ON l.id=c.licensed_id" & vbCrLf
        strSQL = strSQL & " WHERE data_emissao>=" & cDateSQL(Today.AddYears(-8)) & vbCrLf
        strSQL = strSQL & " And licensed_id<>74" & vbCrLf
        strSQL = strSQL & "And xml Is Not NULL" & vbCrLf
        Using conexao As NpgsqlConnection = ConexaoDB.GetConnection
            conexao.Open()

            Using r As IDataReader = getReader(conexao, strSQL)
                While r.Read()
                    dic.Add(mCInt(r(0)), r(1) & "")
                End While
                r.Close()
            End Using
        End Using

        Return dic
    End Function

    ''' <summary>
    ''' Declared without a return type, so it returns Object holding the token string. The value
    ''' comes from the last matching row, or "" when none matches.
    ''' </summary>
    Function getTokenFromCnpj(cnpj As String)
        Dim token As String = ""
        strSQL = "SELECT token FROM licensed WHERE cnpj=" & cSQLString(cnpj)

        Using conexao As NpgsqlConnection = ConexaoDB.GetConnection
            conexao.Open()

            Using r As IDataReader = getReader(conexao, strSQL)
                While r.Read()
                    token = r("token") & ""
                End While
                r.Close()
            End Using
        End Using
        Return token
    End Function

    ''' <summary>
    ''' Uses the caller's already open connection. The licensee CNPJ is compared as stored, while
    ''' branch CNPJs are compared with hyphens, dots and slashes removed. The last matching row
    ''' wins, and 0 means no match.
    ''' </summary>
    Function getLicensedIdFromCnpj(cnpj As String, conexao As NpgsqlConnection) As Integer
        Dim licensed_id As Integer = 0
        strSQL = "SELECT id FROM licensed l LEFT JOIN licensed_filiais f ON l.id=f.licensed_id WHERE l.cnpj=" & cSQLString(cnpj) & " OR replace(replace(replace(f.cnpj, '-',''),'.',''),'/','')=" & cSQLString(cnpj)

        Using r As IDataReader = getReader(conexao, strSQL)
            While r.Read()
                licensed_id = mCInt(r("id"))
            End While
            r.Close()
        End Using
        Return licensed_id
    End Function


    ''' <summary>
    ''' Returns pending keys and their XML text for one licensee. As a side effect, it appends keys
    ''' flagged devolucao to listaDevolucoes. A boolean column concatenated with "" gives "True" or
    ''' "False", which is what the check compares against. A repeated chave would make Add throw.
    ''' </summary>
    Function getChavesImportar(licensed_id As Integer) As Dictionary(Of String, String)
        Dim dic As New Dictionary(Of String, String)
        strSQL = "SELECT chave, xml, devolucao FROM chaves_xml WHERE importado='f' " &
                 "AND data_emissao>=" & cDateSQL(Today.AddYears(-8)) & " " &
                 "AND licensed_id= " & licensed_id & "  " &
                 "AND xml IS Not NULL " &
                 "AND importado='f'"

        Using conexao As NpgsqlConnection = ConexaoDB.GetConnection
            conexao.Open()

            Using r As IDataReader = getReader(conexao, strSQL)
                While r.Read()
                    dic.Add(r("chave") & "", r("xml") & "")
                    If r("devolucao") & "" = "True" Then
                        listaDevolucoes.Add(r("chave") & "")
                    End If

                End While
                r.Close()
            End Using
        End Using

        Return dic
    End Function

    ''' <summary>
    ''' Declared without a return type, so it returns Nothing. For each invoice dated from the start
    ''' of 2022 that has an item without an order link, it clears the invoice's validations and
    ''' orders and flags it for automatic order creation. The client is temporarily marked
    ''' validated, the invoice is revalidated through the integration client, and the client is
    ''' restored. Items of the generated order are then linked to invoice items by sorted position,
    ''' and the invoice is revalidated again.
    ''' </summary>
    Function geraPedidosAutomaticos(licensed_id As Integer, arquivo As String, token As String)
        Dim lista As New Dictionary(Of String, String)
        Dim listaInvoiceIds As New Dictionary(Of String, String)
        Dim cliente As New SimMasterIntegration.IntegrationClient
        Using conexao As NpgsqlConnection = ConexaoDB.GetConnection()
            conexao.Open()
            incrementaLog(arquivo, "[" & Now & "] " & "Buscando relação de notas fiscais sem vinculo com pedido" & vbCrLf)

            strSQL = "SELECT inv.id, inv.integrationid, inv.clientinscriptiononclient FROM invoice inv" & vbCrLf
            strSQL = strSQL & " LEFT JOIN invoice_item i " & vbCrLf
            strSQL = strSQL & " ON inv.id=i.invoice_id " & vbCrLf
            strSQL = strSQL & " WHERE inv.licensed_id= " & licensed_id & vbCrLf
            strSQL = strSQL & " AND inv.date>= '2022-01-01'" & vbCrLf
            strSQL = strSQL & " AND i.id NOT IN (SELECT invoice_item_id FROM invoice_item_order_item WHERE invoice_item_id=i.id)" & vbCrLf
            strSQL = strSQL & " GROUP BY inv.id, inv.clientinscriptiononclient" & vbCrLf


            Using r As IDataReader = getReader(conexao, strSQL)
                While r.Read()
                    ' Both dictionaries are keyed by integrationid; a repeated integrationid makes
                    ' Add throw and ends order generation for this and later licensees.
                    lista.Add(r("integrationid") & "", r("clientinscriptiononclient") & "")
                    listaInvoiceIds.Add(r("integrationid") & "", r("id") & "")
                End While
                r.Close()
            End Using
            incrementaLog(arquivo, "[" & Now & "] Quantidade de itens encontrados: " & lista.Count & vbCrLf)

            ' One command object on the same connection is reused for every update, delete and
            ' insert below by swapping CommandText.
            Dim cmd As New NpgsqlCommand
            cmd.Connection = conexao
            Dim cont As Integer = 0

            For Each item In lista
                cont += 1
                Dim orderId As Integer = 0
                incrementaLog(arquivo, "[" & Now & "] " & "Iniciando processamento do item " & cont & vbCrLf)
                incrementaLog(arquivo, "[" & Now & "] " & "Invoice ID: " & listaInvoiceIds(item.Key) & " Cliente: " & item.Value & vbCrLf)
                ' Resetting validated and deleting old validation and invoice_orders rows means
                ' revalidation starts from scratch, and the orders_id read later can only come
                ' from the new run.
                strSQL = "UPDATE invoice inv set forceorderautocreation='t', validated='f' WHERE id=" & listaInvoiceIds(item.Key)
                cmd.CommandText = strSQL
                cmd.ExecuteNonQuery()
                strSQL = "DELETE FROM invoice_validation" & vbCrLf
                strSQL = strSQL & " WHERE invoice_id = " & listaInvoiceIds(item.Key) & vbCrLf
                cmd.CommandText = strSQL
                cmd.ExecuteNonQuery()

                strSQL = "DELETE FROM invoice_orders" & vbCrLf
                strSQL = strSQL & " WHERE invoice_id = " & listaInvoiceIds(item.Key) & vbCrLf
                cmd.CommandText = strSQL
                cmd.ExecuteNonQuery()

                incrementaLog(arquivo, "[" & Now & "] " & "Realizada limpeza de validações e marcação de item para geração de pedido." & vbCrLf)

                Dim clienteValidado = False
                ' Stays DBNull when no client row matches, so the restore below then writes NULL
                ' as classification_id.
                Dim classificacao As Object = DBNull.Value

                strSQL = "SELECT validated, classification_id FROM client WHERE inscription=" & cSQLString(item.Value)
                Using r As IDataReader = getReader(conexao, strSQL)
                    While r.Read()
                        classificacao = r("classification_id")

                        If Not IsDBNull(r("validated")) Then
                            ' The boolean column is compared to "True" through late binding. When
                            ' several rows match, the last one decides.
                            If r("validated") = "True" Then
                                clienteValidado = True
                            End If
                        End If
                    End While
                    r.Close()
                End Using
                If Not clienteValidado Then
                    ' A client not yet validated is marked validated, with classification_id 74,
                    ' only for the revalidation call. Afterwards, or when it fails, validated is
                    ' set back to 'f' and classification_id to the value read above.
                    strSQL = "UPDATE client set validated='t', classification_id=74 WHERE inscription=" & cSQLString(item.Value)
                    cmd.CommandText = strSQL
                    cmd.ExecuteNonQuery()
                End If
                ' Built before the Try so the catch can also use it. It runs only for clients that
                ' were not validated, so already validated clients are never changed.
                strSQL = "UPDATE client set validated='f', classification_id=@classificacao WHERE inscription=" & cSQLString(item.Value)
                Dim restauraCliente As New NpgsqlCommand(strSQL, conexao)
                restauraCliente.Parameters.AddWithValue("classificacao", classificacao)

                ' Errors from here on are logged, and the next invoice is still processed. The
                ' steps above this Try are outside it; if they throw, order generation ends for
                ' all remaining licensees.
                Try
                    incrementaLog(arquivo, "[" & Now & "] " & "Iniciando revalidaçào da nota e geração de pedido." & vbCrLf)

                    cliente.revalidateInvoice(token, item.Key)
                    incrementaLog(arquivo, "[" & Now & "] " & "Revalidação e geração finalizadas." & vbCrLf)
                    If Not clienteValidado Then
                        ' Runs right after revalidation, before the linking steps. If a later step
                        ' throws, the catch runs it again with the same values.
                        restauraCliente.ExecuteNonQuery()
                    End If

                    ' buscando order criado
                    strSQL = "SELECT orders_id FROM invoice_orders WHERE invoice_id=" & listaInvoiceIds(item.Key)
                    Using r As IDataReader = getReader(conexao, strSQL)
                        While r.Read()
                            ' Keeps the last orders_id found; 0 means no order was created, and
                            ' linking is skipped.
                            orderId = mCInt(r(0))
                        End While
                        r.Close()
                    End Using

                    incrementaLog(arquivo, "[" & Now & "] " & "Order id gerado: " & orderId & vbCrLf)

                    Dim listNota As New List(Of Integer)
                    If orderId > 0 Then
                        ' Both item lists are sorted by producteanonclient and then amount, so
                        ' positions are expected to correspond.
                        strSQL = "SELECT id FROM invoice_item WHERE invoice_id=" & listaInvoiceIds(item.Key) & " ORDER BY producteanonclient, amount"
                        Using r As IDataReader = getReader(conexao, strSQL)
                            While r.Read()
                                listNota.Add(mCInt(r("id")))
                            End While
                            r.Close()
                        End Using

                        Dim listOrder As New List(Of Integer)
                        strSQL = "SELECT id FROM order_item WHERE order_id=" & orderId & " ORDER BY producteanonclient, amount"
                        Using r As IDataReader = getReader(conexao, strSQL)
                            While r.Read()
                                listOrder.Add(mCInt(r("id")))
                            End While
                            r.Close()
                        End Using


                        Dim cont0 As Integer = 0
                        Dim dicParear As New Dictionary(Of Integer, Integer)
                        ' Pairs by position. For example, invoice items [11,12,13] and order items
                        ' [21,22,23] give 11→21, 12→22, 13→23. Extra order items are ignored. If
                        ' the order has fewer items, listOrder throws ArgumentOutOfRangeException,
                        ' which the catch below logs.
                        For Each i In listNota
                            dicParear.Add(i, listOrder(cont0))
                            cont0 += 1
                        Next

                        incrementaLog(arquivo, "[" & Now & "] " & "Iniciando amarração dos itens do pedido gerado com a nota fiscal" & vbCrLf)

                        For Each i As KeyValuePair(Of Integer, Integer) In dicParear
                            strSQL = "INSERT INTO invoice_item_order_item (invoice_item_id, orderitems_id) VALUES ( " & i.Key & "," & i.Value & ")"
                            cmd.CommandText = strSQL
                            cmd.ExecuteNonQuery()

                        Next
                        ' Revalidates a second time now that the invoice items are linked to order
                        ' items.
                        cliente.revalidateInvoice(token, item.Key)
                        incrementaLog(arquivo, "[" & Now & "] " & "Processo " & cont & " concluído." & vbCrLf)

                    End If
                Catch ex As Exception
                    incrementaLog(arquivo, "[" & Now & "] Erro: " & ex.Message & vbCrLf)
                    If Not clienteValidado Then
                        restauraCliente.ExecuteNonQuery()
                    End If
                End Try
            Next
        End Using
    End Function

    ''' <summary>
    ''' Both inscription and integrationId are set to the note's destination document. This is the
    ''' value listaClientes stores to avoid sending the same client twice.
    ''' </summary>
    Function getClientXML(nota As NotaFiscal) As SimMasterIntegration.clientDTO
        Dim client As New SimMasterIntegration.clientDTO
        client.city = nota.endereco.cidade
        client.corporateName = nota.endereco.nomeCliente
        client.inscription = nota.cnpjDest
        client.integrationId = nota.cnpjDest
        client.neighborhood = nota.endereco.bairro
        client.phone = nota.endereco.telefone
        client.state = nota.endereco.estado
        client.street = nota.endereco.rua

        Return client
    End Function

    ''' <summary>
    ''' Closing only hides the form until finalizar sets quit, so Application.Exit can then close
    ''' it.
    ''' </summary>
    Private Sub frmIntegracao_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If Not quit Then
            e.Cancel = True
            Me.Hide()
        End If
    End Sub

    ''' <summary>
    ''' Minimizing hides the form instead of leaving it in the taskbar.
    ''' </summary>
    Private Sub frmIntegracao_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        If Me.WindowState = FormWindowState.Minimized Then
            Me.Hide()

        End If
    End Sub

    Sub finalizar()
        quit = True
        Application.Exit()
    End Sub

    Private Sub frmIntegracao_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            Me.Hide()
        End If
    End Sub

    ''' <summary>
    ''' Reads every file in the "XMLs Importar" folder, whatever its extension. For each one, it
    ''' extracts the access key, emission date, emitter document and destination document, and finds
    ''' the licensee. It inserts the XML into chaves_xml with importado='f', then moves the file
    ''' into a year-month folder under "XMLs Importados" named from the emission date.
    ''' </summary>
    Sub importarChaves(arquivo As String)
        Using conexao As NpgsqlConnection = ConexaoDB.GetConnection

            conexao.Open()

            Dim listaArquivos As New List(Of String)
            Dim arquivoImportar As String
            Dim arquivos() As String = System.IO.Directory.GetFiles(caminho & "\XMLs Importar")
            For Each s In arquivos
                listaArquivos.Add(s)
            Next
            ' This folder is named from today's year and month. The files themselves are copied
            ' into folders named from each note's emission month.
            Dim destino = caminho & "\XMLs Importados\" & Today.Year.ToString & Today.Month.ToString.PadLeft(2, "0"c)

            If Not Directory.Exists(destino) Then
                System.IO.Directory.CreateDirectory(destino)
            End If

            For Each arquivoImportar In listaArquivos
                Try
                    Dim doc As New XmlDocument

                    doc.Load(arquivoImportar)

                    Dim xmlComoString As String = ""
                    ' Reserializes the loaded document into text for the xml column. Writing
                    ' through a StringWriter makes the XML declaration state utf-16 encoding.
                    Using sw As New StringWriter()
                        Using xmlWriter As XmlWriter = XmlWriter.Create(sw)
                            doc.WriteTo(xmlWriter)
                            xmlWriter.Flush()
                            xmlComoString = sw.GetStringBuilder().ToString()
                        End Using
                    End Using


                    Dim chave, cnpjEmpresa, cnpjFilial As String
                    Dim dataEmissao As Date
                    Dim navigator As XPath.XPathNavigator = doc.CreateNavigator()
                    Dim namespaces As New XmlNamespaceManager(doc.NameTable)
                    Dim selectedNode As XPath.XPathNavigator
                    Dim devolucao As String = "f"

                    Try
                        namespaces.AddNamespace("nfe", "http://www.portalfiscal.inf.br/nfe")

                        selectedNode = navigator.SelectSingleNode("//nfe:infNFe", namespaces)

                        ' The lowercased element text is split on double quotes, so piece 1 is the
                        ' first attribute's value. For `<infNFe versao="4.00" Id="...">`, piece 1
                        ' is "4.00", which is too short, so piece 3, the second attribute's value,
                        ' is used. The key is 44 characters taken after the first three.
                        If selectedNode.OuterXml.ToLower.Split("""")(1).Length >= 44 Then
                            chave = selectedNode.OuterXml.ToLower.Split("""")(1).Substring(3, 44)
                        Else
                            chave = selectedNode.OuterXml.ToLower.Split("""")(3).Substring(3, 44)
                        End If

                        selectedNode = navigator.SelectSingleNode("//nfe:infNFe/nfe:ide/nfe:dhEmi", namespaces)

                        ' The dhEmi text is converted to Date by implicit conversion.
                        dataEmissao = selectedNode.InnerXml.ToString

                        selectedNode = navigator.SelectSingleNode("//nfe:infNFe/nfe:emit/nfe:CNPJ", namespaces)

                        cnpjEmpresa = selectedNode.InnerXml.ToString
                        Try
                            Try
                                ' SelectSingleNode returns Nothing when the element is absent, so
                                ' reading InnerXml throws. That exception moves the search on to
                                ' CPF, and then to the foreign-address branch.
                                selectedNode = navigator.SelectSingleNode("//nfe:infNFe/nfe:dest/nfe:CNPJ", namespaces)
                                cnpjFilial = selectedNode.InnerXml.ToString

                            Catch exCnpj As Exception
                                selectedNode = navigator.SelectSingleNode("//nfe:infNFe/nfe:dest/nfe:CPF", namespaces)
                                cnpjFilial = selectedNode.InnerXml.ToString
                            End Try
                        Catch cnpjexe As Exception
                            ' Runs when the destination has neither CNPJ nor CPF. Only UF "EX"
                            ' assigns cnpjFilial; for any other UF it stays unset.
                            Dim est = navigator.SelectSingleNode("//nfe:infNFe/nfe:dest/nfe:enderDest/nfe:UF", namespaces).InnerXml.ToString
                            If est = "EX" Then
                                Dim cnpjExp As String = ""
                                Dim nomeCliente As String = navigator.SelectSingleNode("//nfe:infNFe/nfe:dest/nfe:xNome", namespaces).InnerXml.ToString()
                                ' Looks for a foreign client with the same uppercased corporate
                                ' name. If several match, the last one's inscription is used.
                                strSQL = "SELECT inscription FROM client WHERE state='EX' AND UPPER(corporatename)=" & GalrovioMod.cSQLString(UCase(nomeCliente))
                                Using rExp As IDataReader = getReader(conexao, strSQL)
                                    While rExp.Read
                                        cnpjExp = (rExp("inscription") & "")
                                    End While
                                End Using
                                If Not cnpjExp = "" Then
                                    cnpjFilial = cnpjExp
                                Else
                                    Dim licensedId = getLicensedIdFromCnpj(cnpjEmpresa, conexao)
                                    Dim expNumber = getMaiorExp(licensedId)
                                    ' Builds a new code, for example licensee 7 with next number
                                    ' 42 gives "99990700000042". If no licensee matches the
                                    ' emitter, the id part is "00".
                                    cnpjFilial = "9999" & licensedId.ToString.PadLeft(2, "0"c) & expNumber.ToString.PadLeft(8, "0"c)
                                End If
                            End If
                        End Try
                    Catch ex As Exception
                        ' Fallback for documents whose root is an infNFe element without the
                        ' namespace. The key is taken from the first quoted value of the whole
                        ' document, and any failure here escapes to the outer handler.
                        chave = doc.InnerXml.ToLower.Split("""")(1).Substring(3, 44)

                        dataEmissao = doc.SelectSingleNode("infNFe/ide/dhEmi").InnerText
                        cnpjEmpresa = doc.SelectSingleNode("infNFe/emit/CNPJ").InnerText
                        Try
                            cnpjFilial = doc.SelectSingleNode("infNFe/dest/CNPJ").InnerText
                        Catch exCnpj As Exception
                            cnpjFilial = doc.SelectSingleNode("infNFe/dest/CPF").InnerText
                        End Try

                    End Try
                    ' The emitter is tried first. If only the destination matches a licensee, the
                    ' note is stored as a return with devolucao='t'. If neither matches, the file
                    ' is logged and left in the input folder.
                    Dim licensed_id As Integer = getLicensedIdFromCnpj(cnpjEmpresa, conexao)
                    If licensed_id <= 0 Then
                        licensed_id = getLicensedIdFromCnpj(cnpjFilial, conexao)
                        devolucao = "t"
                        If licensed_id <= 0 Then
                            incrementaLog(arquivo, "[" & Now & "] Cnpj não encontrado: " & cnpjEmpresa & " na chave: " & chave & vbCrLf)
                            Continue For
                        End If
                    End If


                    ' Year followed by the two-digit emission month; for example, month 3 yields
                    ' the year followed by "03".
                    Dim ano_mes As String = dataEmissao.Year & dataEmissao.Month.ToString.PadLeft(2, "0"c)

                    Try
                        Try
                            System.IO.Directory.CreateDirectory(caminho & "\XMLs Importados\" & ano_mes)
                        Catch exCria As Exception

                        End Try
                        ' Stores the full file path as nome_arquivo and today as data_importado;
                        ' the row starts with importado='f'.
                        strSQL = "INSERT INTO chaves_xml (licensed_id, chave, data_importado, nome_arquivo, data_emissao, xml, importado, devolucao) " &
                                 "VALUES (" & licensed_id & "," & GalrovioMod.cSQLString(Trim(chave)) & "," & cDateSQL(Today) & "," & cSQLString(arquivoImportar) & "," & cDateSQL(dataEmissao) & "," & cSQLString(xmlComoString) & ", " &
                                 "'f', '" & devolucao & "')"

                        Using cmd As New NpgsqlCommand(strSQL, conexao)
                            cmd.ExecuteNonQuery()
                        End Using
                        Try
                            System.IO.Directory.CreateDirectory(caminho & "\XMLs Importados\" & ano_mes)
                        Catch exCria As Exception

                        End Try

                        ' The copy overwrites any same-named file in the month folder. The source
                        ' is deleted only after the insert and the copy both succeeded.
                        System.IO.File.Copy(arquivoImportar, caminho & "\XMLs Importados\" & ano_mes & "\" & Path.GetFileName(arquivoImportar), True)

                        System.IO.File.Delete(arquivoImportar)
                    Catch ex As Exception
                        ' An insert rejected with a message containing "DUPLICAR" is treated as an
                        ' already stored key, and the file is moved anyway. Other errors are logged
                        ' and leave it in the input folder.
                        If UCase(ex.Message) Like "*DUPLICAR*" Then
                            System.IO.File.Copy(arquivoImportar, caminho & "\XMLs Importados\" & ano_mes & "\" & Path.GetFileName(arquivoImportar), True)

                            System.IO.File.Delete(arquivoImportar)
                        Else
                            incrementaLog(arquivo, "[" & Now & "] Erro ao importar o arquivo " & arquivoImportar & ": " & ex.Message & vbCrLf)
                        End If
                    End Try
                Catch ex As Exception
                    ' Errors not handled above, such as a file that is not valid XML or an
                    ' unreadable key, stop the loop here and leave the remaining files for the
                    ' next run.
                    Throw ex
                End Try
            Next
        End Using

    End Sub
End Class
