''' <summary>
''' One test a job (the whole run, filing the XMLs, order generation), then the rules they rest on.
''' Each test starts from empty tables and folders.
''' </summary>
Public Class Testes
    ''' <summary>
    ''' Holds the EAN that Limpa inserts into product, passed to importarXML as the brand's EANs.
    ''' </summary>
    ReadOnly eans As New List(Of String) From {"7890000000011"}
    ''' <summary>
    ''' An empty branch map, for tests where neither party is a branch.
    ''' </summary>
    ReadOnly semFiliais As New Dictionary(Of String, String)
    ''' <summary>
    ''' The form's default instance, which the program runs and its modules call.
    ''' </summary>
    ReadOnly frmIntegracao As frmIntegracao = Global.GeraInvoiceSIMPorXML.My.MyProject.Forms.frmIntegracao

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from Limpa's tables and
    ''' folders.
    ''' </summary>
    Public Sub New()
        Limpa()
    End Sub

    <Fact>
    Public Sub ExecucaoCompletaArquivaEnviaNotasEConclui()
        ' Maps the return CFOP 5202 to 1202, which the return note's item is expected to carry.
        executaNonQuery("INSERT INTO sim_cfop_de_para_dev (cfop_de, cfop_para) VALUES ('5202', '1202')")
        File.WriteAllText(pasta & "/XMLs Importar/venda.xml", Nfe(1, "12345678000199", "<CNPJ>98765432000155</CNPJ>",
                          Item("7890000000011", "ESCOVA GALROVIO", "12.50") & Item("7891111111111", "PENTE OUTRA", "3.00")))
        File.WriteAllText(pasta & "/XMLs Importar/devolucao.xml", Nfe(2, "44444444000144", "<CNPJ>12345678000199</CNPJ>",
                          Item("7890000000011", "ESCOVA GALROVIO", "12.50", "5202")))

        Dim saida = RodaPrograma()

        Assert.EndsWith("Importação concluída", saida.TrimEnd())
        Assert.Empty(Directory.GetFiles(pasta & "/XMLs Importar"))
        ' Both files are filed under the year-and-month folder of their emission date, 2025-03-10,
        ' which gives 202503.
        Assert.Equal({"devolucao.xml", "venda.xml"}, Directory.GetFiles(pasta & "/XMLs Importados/202503").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Equal(Chave(1) & "|False|True|" & Chave(2) & "|True|True", Consulta("SELECT chave, devolucao, importado FROM chaves_xml ORDER BY chave"))
        ' The second item of the sale, with another EAN and no brand name, gives no invoice_item.
        ' Each note keeps only its brand item, and the return carries the mapped CFOP.
        Assert.Equal("98765432000155|5102|7890000000011|12.50|44444444000144|1202|7890000000011|12.50",
                     Consulta("SELECT n.clientinscriptiononclient, i.cfopcode, i.producteanonclient, i.unitvalue::text FROM invoice n JOIN invoice_item i ON i.invoice_id=n.id ORDER BY n.eletronickey"))
        ' Both counterparties become clients: the sale's destination and the return's emitter.
        Assert.Equal("44444444000144|98765432000155", Consulta("SELECT inscription FROM client ORDER BY inscription"))
    End Sub

    <Fact>
    Public Sub ExecucaoPulaNotaVaziaLeNotaSemNamespaceERegistraTokenDesconhecido()
        ' Licensee 3 has no token, so its note, a.xml, is expected to produce the error line and
        ' no invoice.
        executaNonQuery("INSERT INTO licensed (id, name, cnpj) VALUES (3, 'Sem Token', '33333333000133')")
        ' A stored key with an empty XML must be skipped without stopping the run.
        executaNonQuery("INSERT INTO chaves_xml (licensed_id, chave, data_emissao, xml, importado, devolucao) VALUES (7, 'vazia', '2025-03-10', '', false, false)")
        File.WriteAllText(pasta & "/XMLs Importar/a.xml", Nfe(1, "33333333000133", "<CNPJ>98765432000155</CNPJ>", Item("7890000000011", "GALROVIO", "12.50")))
        ' b.xml has no nfeProc, no namespace and no infAdic, and must still be read.
        File.WriteAllText(pasta & "/XMLs Importar/b.xml", "<infNFe Id=""NFe" & Chave(2) & """ versao=""4.00"">" &
                          Corpo("12345678000199", "<CNPJ>98765432000155</CNPJ>", Item("7890000000011", "GALROVIO", "12.50")).Replace("<infAdic><infCpl>obs</infCpl></infAdic>", "") & "</infNFe>")

        Dim saida = RodaPrograma()

        Assert.Contains("Erro ao gerar as notas.", saida)
        Assert.EndsWith("Importação concluída", saida.TrimEnd())
        ' Exactly one joined row is expected: b.xml under licensee 7, with IPI 1.50 and discount
        ' 2.5, which is 10.00 over 4 units.
        Assert.Equal(Chave(2) & "|7|98765432000155|1.50|2.5", Consulta("SELECT n.eletronickey, n.licensed_id, n.clientinscriptiononclient, i.ipi::text, i.discount::text FROM invoice n JOIN invoice_item i ON i.invoice_id=n.id"))
    End Sub

    <Fact>
    Public Sub ImportarChavesDeixaCnpjDesconhecidoEArquivaDevolucaoDeFilial()
        ' The branch CNPJ is stored with punctuation. The XMLs carry digits only, so the test
        ' expects the two forms to match.
        executaNonQuery("INSERT INTO licensed_filiais (licensed_id, codigo_filial, cnpj) VALUES (7, '002', '12.345.678/0002-80')")
        Dim desconhecida = Nfe(1, "11111111000111", "<CNPJ>22222222000122</CNPJ>", Item("7890000000011", "GALROVIO", "12.50"))
        File.WriteAllText(pasta & "/XMLs Importar/a.xml", desconhecida)
        File.WriteAllText(pasta & "/XMLs Importar/b.xml", Nfe(2, "44444444000144", "<CNPJ>12345678000280</CNPJ>", Item("7890000000011", "GALROVIO", "12.50")))
        Dim log = NovoLog()

        frmIntegracao.importarChaves(log)

        ' A note whose CNPJs match no licensee or branch is left unchanged in the import folder
        ' and logged.
        Assert.Equal(desconhecida, File.ReadAllText(pasta & "/XMLs Importar/a.xml"))
        Assert.Contains("Cnpj não encontrado: 11111111000111", File.ReadAllText(log))
        Assert.True(File.Exists(pasta & "/XMLs Importados/202503/b.xml"))
        ' The return from 44444444000144 to the branch is recorded under licensee 7 as a return,
        ' not yet imported.
        Assert.Equal(Chave(2) & "|7|True|False", Consulta("SELECT chave, licensed_id, devolucao, importado FROM chaves_xml"))
    End Sub

    <Fact>
    Public Sub GeraPedidosAutomaticosLigaItensDaNotaAoPedido()
        executaNonQuery("INSERT INTO client (inscription, validated, classification_id) VALUES ('C1', false, 5)")
        executaNonQuery("INSERT INTO invoice (licensed_id, integrationid, clientinscriptiononclient, date, forceorderautocreation) VALUES (7, 'I1', 'C1', '2024-05-01', false)")
        ' The items are inserted B then A. The assertion orders by EAN, so the link rows are
        ' checked regardless of insertion order.
        executaNonQuery("INSERT INTO invoice_item (invoice_id, producteanonclient, amount) VALUES (1, 'B', 3), (1, 'A', 2)")

        ' Invoice id 1 exists because RESTART IDENTITY reset the serial. forceorderautocreation
        ' starts false and the client is unvalidated.
        frmIntegracao.geraPedidosAutomaticos(7, NovoLog(), "tok7")

        Assert.Equal("A|2|A|2|B|3|B|3", Consulta("SELECT ii.producteanonclient, ii.amount, oi.producteanonclient, oi.amount FROM invoice_item_order_item l " &
                                                 "JOIN invoice_item ii ON ii.id=l.invoice_item_id JOIN order_item oi ON oi.id=l.orderitems_id ORDER BY 1"))
        ' Order generation must leave the client's validation flag and classification as they
        ' were.
        Assert.Equal("False|5", Consulta("SELECT validated, classification_id FROM client"))
    End Sub

    <Fact>
    Public Sub ImportarXMLMantemItensDaMarcaEDescartaSemEanBaratos()
        Dim log = NovoLog()
        Dim itens = Item("7890000000011", "PRODUTO X", "12.50") & Item("7892222222222", "Escova galrovio", "12.50") & Item("7893333333333", "OUTRA", "12.50") &
                    Item("", "GALROVIO BARATO", "0.30") & Item("", "GALROVIO", "0.60")

        Dim nota = importarXML(Nfe(1, "12345678000199", "<CNPJ>98765432000155</CNPJ>", itens), Chave(1), eans, log, 7, 1, semFiliais, False, "12345678000199")

        ' Item 1 is kept by its EAN and item 2 by its name, whatever the case. Item 5 has no EAN
        ' but a name with the brand at 0.60. Item 3, another EAN, is dropped, and so is item 4,
        ' with no EAN at 0.30.
        Assert.Equal({1, 2, 5}, nota.itens.Select(Function(i) i.sequencia))
        Assert.Contains("Item 3 Código: P EAN 7893333333333 Nome: OUTRA não foi considerado como item Galrovio", File.ReadAllText(log))
    End Sub

    <Fact>
    Public Sub ImportarXMLSomaPartilhaDoIcmsLeStEPegaCodigoDaFilial()
        executaNonQuery("INSERT INTO licensed_filiais (licensed_id, codigo_filial, cnpj) VALUES (7, '002', '12.345.678/0002-80')")
        Dim partilha = "<ICMSUFDest><vICMSUFDest>5.00</vICMSUFDest><vICMSUFRemet>0.50</vICMSUFRemet><vFCPUFDest>1.00</vFCPUFDest></ICMSUFDest>"

        Dim nota = importarXML(Nfe(1, "12345678000280", "<CNPJ>98765432000155</CNPJ>", Item("7890000000011", "GALROVIO", "12.50", "5102", partilha).Replace("</vICMS>", "</vICMS><vICMSST>3.25</vICMSST>")),
                               Chave(1), eans, NovoLog(), 7, 1, frmIntegracao.getFiliais(7), False, "12345678000199")

        Assert.Equal("002", nota.filial)
        ' ICMS 24.5 is 18.00 plus the sharing values 5.00, 0.50 and 1.00. The ST of 3.25 is
        ' injected after vICMS.
        Assert.Equal({24.5D, 3.25D}, {nota.itens(0).icms, nota.itens(0).st})
    End Sub

    <Fact>
    Public Sub ImportarXMLTrocaPartesDaNotaDoLicenciadoParaFilialComCfopDeDevolucao()
        executaNonQuery("INSERT INTO licensed_filiais (licensed_id, codigo_filial, cnpj) VALUES (7, '002', '12.345.678/0002-80')")
        executaNonQuery("INSERT INTO sim_cfop_de_para_dev (cfop_de, cfop_para) VALUES ('5202', '1202')")

        Dim nota = importarXML(Nfe(1, "12345678000199", "<CNPJ>12345678000280</CNPJ>", Item("7890000000011", "GALROVIO", "12.50", "5202")),
                               Chave(1), eans, NovoLog(), 7, 1, frmIntegracao.getFiliais(7), False, "12345678000199")

        ' When the licensee emits to its own branch, emitter and destination are swapped, and the
        ' return CFOP 5202 is mapped to 1202.
        Assert.Equal({"12345678000280", "12345678000199", "1202"}, {nota.cnpjEmit, nota.cnpjDest, nota.itens(0).cfop})
    End Sub

    <Fact>
    Public Sub ImportarXMLIdentificaDestinoNoExteriorPeloNomeOuPorInscricao9999()
        executaNonQuery("INSERT INTO client (inscription, corporatename, state) VALUES ('EX0001', 'ACME LTD', 'EX'), ('99990700000012', 'OUTRO', 'EX')")
        ' The destination has no document and UF EX, so the client is found by name or given a new
        ' inscription.
        Dim xml = Nfe(1, "12345678000199", "", Item("7890000000011", "GALROVIO", "12.50"), "EX")

        Dim achado = importarXML(xml, Chave(1), eans, NovoLog(), 7, frmIntegracao.getMaiorExp(7), semFiliais, False, "12345678000199")
        executaNonQuery("UPDATE client SET corporatename='OUTRA' WHERE inscription='EX0001'")
        Dim novo = importarXML(xml, Chave(1), eans, NovoLog(), 7, frmIntegracao.getMaiorExp(7), semFiliais, False, "12345678000199")

        ' The client name ACME LTD matches the XML's Acme Ltd regardless of case.
        Assert.Equal("EX0001", achado.cnpjDest)
        ' Once no name matches, the test expects the next number after the highest existing
        ' inscription of this kind, which here is 99990700000012.
        Assert.Equal("99990700000013", novo.cnpjDest)
    End Sub

    <Fact>
    Public Sub GetNotaDTOFromXMLMontaIdsDescontoPorUnidadeEDataDeSaida()
        Dim nota = importarXML(Nfe(1, "12345678000199", "<CNPJ>98765432000155</CNPJ>", Item("7890000000011", "GALROVIO", "12.50")),
                               Chave(1), eans, NovoLog(), 7, 1, semFiliais, False, "12345678000199")

        Dim dto = getNotaDTOFromXML(nota, "tok7")

        Dim id = "tok7:" & Chave(1) & ":98765432000155:1"
        ' The note's id is the token, the key, the destination CNPJ and 1, joined with colons. The
        ' item's id adds its sequence.
        Assert.Equal({id, id & ":1"}, {dto.integrationId, dto.items(0).integrationId})
        Assert.Equal(2.5D, dto.items(0).discount)
        ' The XML has no exit date, so the test expects the emission time, 10:00, without its
        ' offset.
        Assert.Equal(New Date(2025, 3, 10, 10, 0, 0), dto.outgoingDate)
    End Sub
End Class
