Imports System.Configuration
Imports System.Text.RegularExpressions

''' <summary>
''' Test database rows, NF-e XML text and the run of the built program under mono.
''' </summary>
Module Base
    ''' <summary>
    ''' Root folder for the test run, read from the test project's config. Limpa deletes and
    ''' rebuilds it, and every path below is built on it.
    ''' </summary>
    Public ReadOnly pasta As String = ConfigurationManager.AppSettings("caminho")

    ''' <summary>
    ''' Every value of every row, joined with "|".
    ''' </summary>
    Function Consulta(sql As String) As String
        Dim valores As New List(Of String)
        Using conexao = ConexaoDB.GetConnection()
            conexao.Open()
            Using r = ConexaoDB.getReader(conexao, sql)
                While r.Read()
                    For c = 0 To r.FieldCount - 1
                        ' Concatenating with "" turns DBNull into an empty string, so a null
                        ' column still takes its place between the separators.
                        valores.Add(r(c) & "")
                    Next
                End While
            End Using
        End Using
        ' A single string covers all rows and columns. Order is whatever the SQL gives, so
        ' asserting queries need ORDER BY when they return more than one row.
        Return String.Join("|", valores)
    End Function

    ''' <summary>
    ''' Empty tables and folders, with licensee 7 and one product of the brand.
    ''' </summary>
    Sub Limpa()
        ' RESTART IDENTITY resets the serial ids, so the first invoice inserted in a test gets id
        ' 1. GeraPedidosAutomaticosLigaItensDaNotaAoPedido relies on that.
        executaNonQuery("TRUNCATE licensed, licensed_filiais, product, sim_cfop_de_para_dev, chaves_xml, client, invoice, invoice_item, " &
                "invoice_validation, orders, order_item, invoice_orders, invoice_item_order_item RESTART IDENTITY")
        ' Licensee 7, with CNPJ 12345678000199 and token tok7, is the one most tests emit from,
        ' send to or pass to the program.
        executaNonQuery("INSERT INTO licensed (id, name, cnpj, token) VALUES (7, 'Licenciado Sete', '12345678000199', 'tok7')")
        ' This EAN is the brand product that the tests' eans list holds and their kept items
        ' carry.
        executaNonQuery("INSERT INTO product (ean) VALUES ('7890000000011')")
        If Directory.Exists(pasta) Then Directory.Delete(pasta, True)
        Directory.CreateDirectory(pasta & "/XMLs Importar")
        Directory.CreateDirectory(pasta & "/Logs")
    End Sub

    Function NovoLog() As String
        Dim arquivo = pasta & "/Logs/teste.txt"
        File.WriteAllText(arquivo, "")
        Return arquivo
    End Function

    ''' <summary>
    ''' The key is 44 characters: the fixed 25-character prefix, then n padded with zeros to 19
    ''' digits. Chave(1) ends in eighteen zeros and a 1.
    ''' </summary>
    Function Chave(n As Integer) As String
        Return "3525031234567800019955001" & n.ToString.PadLeft(19, "0"c)
    End Function

    ''' <summary>
    ''' Every item has quantity 4, discount 10.00, ICMS 18.00, IPI 1.50, PIS 1.00 and COFINS 2.00.
    ''' partilha goes right after the ICMS block. The 10.00 over 4 units is where the tests'
    ''' expected discount of 2.5 comes from.
    ''' </summary>
    Function Item(ean As String, nome As String, valor As String, Optional cfop As String = "5102", Optional partilha As String = "") As String
        Return "<det><prod><cProd>P</cProd><cEAN>" & ean & "</cEAN><xProd>" & nome & "</xProd><CFOP>" & cfop & "</CFOP><qCom>4.0000</qCom><vUnCom>" & valor &
               "</vUnCom><vDesc>10.00</vDesc></prod><imposto><ICMS><ICMS00><orig>0</orig><vICMS>18.00</vICMS></ICMS00></ICMS>" & partilha &
               "<IPI><IPITrib><vIPI>1.50</vIPI></IPITrib></IPI><PIS><PISAliq><vPIS>1.00</vPIS></PISAliq></PIS><COFINS><COFINSAliq><vCOFINS>2.00</vCOFINS></COFINSAliq></COFINS></imposto></det>"
    End Function

    ''' <summary>
    ''' The content of infNFe, emitted on 2025-03-10 to a destination named Acme Ltd.
    ''' </summary>
    Function Corpo(emit As String, destino As String, itens As String, Optional uf As String = "SP") As String
        ' destino is inserted raw before xNome, so passing "" gives a destination with no document
        ' tag. The freight is 5.00 and modFrete is 0.
        Return "<ide><nNF>10</nNF><mod>55</mod><serie>1</serie><dhEmi>2025-03-10T10:00:00-03:00</dhEmi></ide><emit><CNPJ>" & emit & "</CNPJ></emit><dest>" & destino &
               "<xNome>Acme Ltd</xNome><enderDest><xLgr>Rua A</xLgr><nro>1</nro><xBairro>Centro</xBairro><xMun>Campinas</xMun><UF>" & uf & "</UF><CEP>13000000</CEP></enderDest></dest>" &
               itens & "<total><ICMSTot><vFrete>5.00</vFrete></ICMSTot></total><transp><modFrete>0</modFrete></transp><infAdic><infCpl>obs</infCpl></infAdic>"
    End Function

    Function Nfe(n As Integer, emit As String, destino As String, itens As String, Optional uf As String = "SP") As String
        ' Wraps the body in nfeProc with the NF-e namespace, and sets infNFe's Id to "NFe"
        ' followed by the key.
        Return "<nfeProc versao=""4.00"" xmlns=""http://www.portalfiscal.inf.br/nfe""><NFe><infNFe versao=""4.00"" Id=""NFe" & Chave(n) & """>" &
               Corpo(emit, destino, itens, uf) & "</infNFe></NFe></nfeProc>"
    End Function

    ''' <summary>
    ''' Runs the built program in a folder of its own, with LOCAL at a port where nothing listens,
    ''' so that it falls back to REMOTO, the test database. Returns what it printed.
    ''' </summary>
    Function RodaPrograma() As String
        Dim destino = Path.Combine(Path.GetTempPath(), "GeraInvoiceSIMPorXML.Exe")
        If Directory.Exists(destino) Then Directory.Delete(destino, True)
        Directory.CreateDirectory(destino)
        ' The test output folder holds the program's dependencies as DLLs. The program assembly
        ' itself is added by its location.
        For Each arquivo In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll").Append(GetType(ConexaoDB).Assembly.Location)
            File.Copy(arquivo, Path.Combine(destino, Path.GetFileName(arquivo)))
        Next
        Dim config = File.ReadAllText(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
        ' Only LOCAL's port changes, from 5432 to 1. REMOTO keeps the test database. ${1} is
        ' written with braces because "$11" would be read as a reference to group 11.
        File.WriteAllText(Path.Combine(destino, "GeraInvoiceSIMPorXML.exe.config"), Regex.Replace(config, "(name=""LOCAL"" connectionString=""[^""]*Port=)5432", "${1}1"))
        Dim inicio As New System.Diagnostics.ProcessStartInfo("mono", """" & Path.Combine(destino, "GeraInvoiceSIMPorXML.exe") & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .StandardOutputEncoding = Text.Encoding.UTF8}
        Using programa = System.Diagnostics.Process.Start(inicio)
            ' Output is read asynchronously before the wait. A full redirected pipe would
            ' otherwise block the child while the test waits for it to exit.
            Dim saida = programa.StandardOutput.ReadToEndAsync()
            ' A run longer than 60 seconds is killed, and the exit-code check then fails the test.
            If Not programa.WaitForExit(60000) Then programa.Kill()
            Assert.Equal(0, programa.ExitCode)
            Return saida.Result
        End Using
    End Function
End Module
