' Reads an NF-e invoice XML into a NotaFiscal with the recipient address, emitter and recipient
' documents, header fields and per-item taxes, and maps a filled NotaFiscal onto the integration
' invoice DTO. Both import functions take the same path. They load the XML and save a temp copy,
' then read the address and resolve the parties, falling back to a client lookup or a synthetic
' code. Next they detect returns through the CFOP mapping table, count the det elements, and
' filter and fill the items. importarXML uses namespace-aware navigator queries, and its ICMS
' helpers depend on fPegaICMS naming the item's ICMS group; importarXMLModelo2 reads unqualified
' paths and leaves ICMS values at zero. The client lookups and getCFOPDevolucao all share the
' module-level strSQL field.
Imports System.IO
Imports Npgsql
Imports System.Xml


Module modIntegracao
    ''' <summary>
    ''' Holds the SQL text of the most recent query built in this module; every query overwrites it
    ''' right before use, so it carries nothing between calls.
    ''' </summary>
    Dim strSQL As String
    ''' <summary>
    ''' Builds a NotaFiscal from unqualified paths under infNFe, wrapping optional lookups in
    ''' Try/Catch because SelectSingleNode returns Nothing for a missing element and reading
    ''' InnerText on it then throws. Required elements have no Try, so their absence ends the import
    ''' with an exception. Returns Nothing when a return note has a kept item whose CFOP has no
    ''' mapping; icms, st and icmsDeson of kept items are always 0 here.
    ''' </summary>
    Public Function importarXMLModelo2(xmlText As String, chave As String, listaEans As List(Of String), arquivo As String, idLicenciado As Integer, ByVal maiorSequenciaExp As Integer, ByVal dicFiliais As Dictionary(Of String, String), ByVal devolucao As Boolean, ByVal cnpjLicenciado As String) As NotaFiscal
        Dim document As New XmlDocument()
        document.LoadXml(xmlText)

        ' Writes a copy of the parsed invoice to importaxml.xml in the temp folder; each call
        ' overwrites the same file, and a failure to write raises out before any field is read.
        document.Save(Path.GetTempPath() + "importaxml.xml")

        ' Implicit conversion of the dhEmi text to Date; text the conversion cannot read throws
        ' here, ahead of every other field.
        Dim dataEmissao As Date = document.SelectSingleNode("infNFe/ide/dhEmi").InnerText

        Dim endereco As New EnderecoCliente
        endereco.rua = document.SelectSingleNode("infNFe/dest/enderDest/xLgr").InnerText
        ' Street and number are joined with a comma and space, e.g. a street followed by 120 gives
        ' "street, 120"; the complement is appended the same way only when present.
        endereco.rua = endereco.rua + ", " + document.SelectSingleNode("infNFe/dest/enderDest/nro").InnerText
        Try
            ' A missing xCpl makes InnerText throw, and the empty Catch keeps the address without
            ' a complement.
            endereco.rua = endereco.rua + ", " + document.SelectSingleNode("infNFe/dest/enderDest/xCpl").InnerText
        Catch ex As Exception

        End Try

        endereco.bairro = document.SelectSingleNode("infNFe/dest/enderDest/xBairro").InnerText
        endereco.cidade = document.SelectSingleNode("infNFe/dest/enderDest/xMun").InnerText
        endereco.estado = document.SelectSingleNode("infNFe/dest/enderDest/UF").InnerText
        Try
            ' The phone is optional; when fone is absent telefone keeps the value EnderecoCliente
            ' starts with.
            endereco.telefone = document.SelectSingleNode("infNFe/dest/enderDest/fone").InnerText
        Catch ex As Exception

        End Try
        endereco.cep = document.SelectSingleNode("infNFe/dest/enderDest/CEP").InnerText
        Try
            ' The address document is the CNPJ, or the CPF when there is no CNPJ element; if
            ' neither exists the Catch itself throws and the import stops.
            endereco.cnpj = document.SelectSingleNode("infNFe/dest/CNPJ").InnerText
        Catch ex As Exception
            endereco.cnpj = document.SelectSingleNode("infNFe/dest/CPF").InnerText
        End Try


        endereco.nomeCliente = document.SelectSingleNode("infNFe/dest/xNome").InnerText

        Dim nota As New NotaFiscal
        nota.chave = chave
        nota.endereco = endereco
        Try
            ' The emitter document follows the same CNPJ-then-CPF fallback, and also throws when
            ' both are missing.
            nota.cnpjEmit = document.SelectSingleNode("infNFe/emit/CNPJ").InnerText
        Catch ex As Exception
            nota.cnpjEmit = document.SelectSingleNode("infNFe/emit/CPF").InnerText
        End Try

        ' The recipient document for the note is the CNPJ, then the CPF. When both are absent, a
        ' foreign client is looked up by name, and failing that a synthetic code is built.
        Try
            nota.cnpjDest = document.SelectSingleNode("infNFe/dest/CNPJ").InnerText
        Catch ex As Exception
            Try
                nota.cnpjDest = document.SelectSingleNode("infNFe/dest/CPF").InnerText
            Catch ex1 As Exception
                Dim cnpjDest As String = ""
                Using conn As NpgsqlConnection = GetConnection()
                    conn.Open()
                    ' Looks for a client with state EX whose upper-cased corporate name equals the
                    ' upper-cased recipient name; if several rows match, the loop keeps the last
                    ' one's inscription.
                    strSQL = "SELECT inscription FROM client WHERE state='EX' AND UPPER(corporatename)=" & cSQLString(UCase(endereco.nomeCliente))
                    Using reader = getReader(conn, strSQL)
                        While reader.Read
                            cnpjDest = reader("inscription") & ""
                        End While
                    End Using
                End Using
                If cnpjDest <> "" Then
                    nota.cnpjDest = cnpjDest
                Else

                    ' Synthetic recipient code: 9999, then the licensee id padded to two digits,
                    ' then the sequence padded to eight. With idLicenciado 7 and maiorSequenciaExp
                    ' 123 this gives 99990700000123; PadLeft never truncates, so an id of 100 adds
                    ' one digit.
                    nota.cnpjDest = "9999" & idLicenciado.ToString.PadLeft(2, "0") & maiorSequenciaExp.ToString.PadLeft(8, "0")
                End If
            End Try
        End Try

        ' The branch code is taken from the emitter document before the return swap below, so it
        ' always reflects the note's original emitter.
        If dicFiliais.ContainsKey(nota.cnpjEmit) Then
            nota.filial = dicFiliais(nota.cnpjEmit)
        End If

        ' A note between the licensee's own establishments is treated as a return when the first
        ' item's CFOP has a mapping. Each side counts if it is a known branch or the licensee
        ' CNPJ. This test can only turn devolucao on, never clear a True passed in, and being
        ' ByVal the caller's flag is untouched.
        If dicFiliais.ContainsKey(nota.cnpjEmit) Or nota.cnpjEmit = cnpjLicenciado Then
            If dicFiliais.ContainsKey(nota.cnpjDest) Or nota.cnpjDest = cnpjLicenciado Then
                Dim sCFOP As String = ""
                ' Only det[1] decides; the CFOPs of the other items play no part in this test.
                sCFOP = document.SelectSingleNode("infNFe/det[1]/prod/CFOP").InnerText & ""
                If getCFOPDevolucao(sCFOP) <> "" Then
                    devolucao = True
                End If
            End If
        End If

        nota.numeroNota = document.SelectSingleNode("infNFe/ide/nNF").InnerText
        nota.modeloNota = document.SelectSingleNode("infNFe/ide/mod").InnerText
        nota.serie = document.SelectSingleNode("infNFe/ide/serie").InnerText
        nota.dataEmissao = document.SelectSingleNode("infNFe/ide/dhEmi").InnerText

        ' A dhEmi with a time part is cut to its first 19 characters, the date and time to the
        ' second, so any time-zone suffix is dropped; the Substring call needs at least 19
        ' characters.
        If (nota.dataEmissao.Contains("T")) Then
            nota.dataEmissao = nota.dataEmissao.ToString.Substring(0, 19)
        End If

        ' For a return, the emitter and recipient documents are swapped, so cnpjDest ends up
        ' holding the party that issued the note.
        If devolucao = True Then
            Dim cnpj As String = nota.cnpjDest
            nota.cnpjDest = nota.cnpjEmit
            nota.cnpjEmit = cnpj
        End If

        nota.modFrete = document.SelectSingleNode("infNFe/transp/modFrete").InnerText

        ' A modFrete text of 1 maps to F in this local and anything else to C; nota.modFrete keeps
        ' the raw XML value.
        Dim modFrete = "C"
        If nota.modFrete = "1" Then
            modFrete = "F"
        End If

        Try
            nota.cnpjTransp = document.SelectSingleNode("infNFe/transp/transporta/CNPJ").InnerText
        Catch ex As Exception
        End Try
        Try
            nota.infAdicional = document.SelectSingleNode("infNFe/infAdic/infCpl").InnerText
        Catch ex As Exception
        End Try

        ' Decimal points become commas before mCDec, e.g. 15.90 becomes 15,90; every monetary and
        ' quantity field below gets the same step.
        nota.valorFrete = mCDec(document.SelectSingleNode("infNFe/total/ICMSTot/vFrete").InnerText.ToString().Replace(".", ","))

        Dim Parar As Boolean = False
        Dim i As Integer = 0
        Dim prodNome As String = ""
        ' Counts det elements by probing det[1], det[2], and so on until xProd is missing. With
        ' three items the probe fails at 4 and i steps back to 3, so max is the item count, and 0
        ' for a note without items.
        While Not Parar
            i += 1

            Try
                prodNome = document.SelectSingleNode("infNFe/det[" & i & "]/prod/xProd").InnerText & ""

            Catch ex As Exception
                Parar = True
                i -= 1
            End Try
        End While

        Dim max As Integer = i

        Dim bTemItemGalrovio As Boolean = False
        Dim bItemGalrovio As Boolean = False
        ' Each det index is visited once, and item.sequencia keeps the XML position even when
        ' earlier items are skipped, so kept items can have gaps in their sequences.
        For i = 1 To max
            Dim item As New NotaFiscalItem
            item.sequencia = i
            bItemGalrovio = False
            item.ean = document.SelectSingleNode("infNFe/det[" & i & "]/prod/cEAN").InnerText & ""
            ' An EAN listed in listaEans makes the item match whatever its name says.
            If listaEans.Contains(item.ean) Then
                bItemGalrovio = True
                bTemItemGalrovio = True
            End If

            item.valor = mCDec(document.SelectSingleNode("infNFe/det[" & i & "]/prod/vUnCom").InnerText.ToString().Replace(".", ","))
            item.nomeProduto = document.SelectSingleNode("infNFe/det[" & i & "]/prod/xProd").InnerText & ""

            ' Kept when the name contains GALROVIO in any letter case or the EAN is in listaEans.
            ' Rejected items are logged and not added.
            If Not UCase(item.nomeProduto) Like "*GALROVIO*" And Not bItemGalrovio Then
                ' A rejected item only adds a log line for the file, and the loop moves on to the
                ' next index.
                frmIntegracao.incrementaLog(arquivo, "Nota " + nota.numeroNota + " Item " + i.ToString + " Código: " + item.codigo + " EAN " + item.ean + " Nome: " + item.nomeProduto + " não foi considerado como item Galrovio" & vbNewLine)
            Else


                bTemItemGalrovio = True


                Dim sICMS As String = fPegaICMS(document, i)

                item.quantidade = mCDec(Replace(document.SelectSingleNode("infNFe/det[" & i & "]/prod/qCom").InnerText, ".", ","))
                item.cfop = document.SelectSingleNode("infNFe/det[" & i & "]/prod/CFOP").InnerText & ""
                ' In a return, each kept item's CFOP is replaced by its mapped return CFOP. One
                ' unmapped CFOP logs, shows an error box and aborts the whole import with Nothing,
                ' discarding the items already read.
                If devolucao = True Then
                    Dim CFOPOrigem = item.cfop
                    item.cfop = getCFOPDevolucao(item.cfop)
                    If (item.cfop & "") = "" Then
                        frmIntegracao.incrementaLog(arquivo, "Nota " + nota.numeroNota + " Cfop " + CFOPOrigem + " não foi configurado um de - para cfop de devolução de cliente." + vbNewLine)
                        MsgBox("Nota " + nota.numeroNota + " Cfop " + CFOPOrigem + " não foi configurado um de - para cfop de devolução de cliente.", vbCritical)
                        Return Nothing
                    End If
                End If
                Try
                    ' COFINS is read from COFINSAliq with a fallback to COFINSOutr; if neither
                    ' exists the fallback throws and the import stops.
                    item.cofins = mCDec(Replace(document.SelectSingleNode("infNFe/det[" & i & "]/imposto/COFINS/COFINSAliq/vCOFINS").InnerText, ".", ","))
                Catch ex As Exception
                    item.cofins = mCDec(Replace(document.SelectSingleNode("infNFe/det[" & i & "]/imposto/COFINS/COFINSOutr/vCOFINS").InnerText, ".", ","))
                End Try
                Try
                    ' The discount is optional, and a missing vDesc leaves desconto at its initial
                    ' value.
                    item.desconto = mCDec(Replace(document.SelectSingleNode("infNFe/det[" & i & "]/prod/vDesc").InnerText, ".", ","))
                Catch ex As Exception

                End Try

                item.icms = 0
                item.st = 0
                item.icmsDeson = 0
                ' vIPI under IPITrib has no Try here, so an item without it makes the import
                ' throw.
                item.ipi = mCDec(Replace(document.SelectSingleNode("infNFe/det[" & i & "]/imposto/IPI/IPITrib/vIPI").InnerText, ".", ","))

                Try
                    ' PIS uses the same two-group fallback as COFINS, and throws when neither
                    ' group is present.
                    item.pis = mCDec(Replace(document.SelectSingleNode("infNFe/det[" & i & "]/imposto/PIS/PISAliq/vPIS").InnerText, ".", ","))
                Catch ex As Exception
                    item.pis = mCDec(Replace(document.SelectSingleNode("infNFe/det[" & i & "]/imposto/PIS/PISOutr/vPIS").InnerText, ".", ","))
                End Try

                Try
                    ' Other charges are optional, like the discount.
                    item.outros = mCDec(Replace(document.SelectSingleNode("infNFe/det[" & i & "]/prod/vOutro").InnerText, ".", ","))
                Catch ex As Exception

                End Try

                ' Only items that passed the name or EAN filter reach the note.
                nota.itens.Add(item)

            End If

        Next


        Return nota
    End Function

    ''' <summary>
    ''' Namespace-aware version of the import. Each lookup checks the navigator result for Nothing
    ''' instead of catching, and most optional numbers default to 0. ICMS, ICMS-ST and ICMS relief
    ''' values are filled through the pegaValor helpers. Returns Nothing under the same
    ''' unmapped-return-CFOP condition as importarXMLModelo2.
    ''' </summary>
    Public Function importarXML(xmlText As String, chave As String, listaEans As List(Of String), arquivo As String, idLicenciado As Integer, ByVal maiorSequenciaExp As Integer, ByVal dicFiliais As Dictionary(Of String, String), ByVal devolucao As Boolean, ByVal cnpjLicenciado As String) As NotaFiscal

        Dim document As New XmlDocument()
        document.LoadXml(xmlText)
        ' Overwrites the same temp copy that importarXMLModelo2 writes.
        document.Save(Path.GetTempPath() + "importaxml.xml")


        'aqui pego informações ALÉM do XML, essas informações estão na consulta da nota da receita
        'Essas informações não estão no XML, então eu preciso passar para o XML pegar elas
        Dim nav As XPath.XPathNavigator
        ' All later queries run through this single navigator over the whole document, and the //
        ' prefix lets them find infNFe whether it is the root or nested in a wrapper.
        nav = document.CreateNavigator()

        Dim node As XPath.XPathNavigator
        Dim ns As New XmlNamespaceManager(document.NameTable)
        '
        ' adição do namspace "ns"
        '
        ns.AddNamespace("nfeProc", "http://www.portalfiscal.inf.br/nfe")
        ' Protocol status lives under protNFe; when it is absent, node is Nothing, and the Try
        ' below leaves both status and reason empty.
        node = nav.SelectSingleNode("//nfeProc:protNFe/nfeProc:infProt/nfeProc:cStat", ns)

        'adição de variavel para pegar valores da nota
        Dim mCStatNota As String = ""
        Dim mXMotivoNota As String = ""

        Try
            'pega status da nota
            mCStatNota = node.InnerXml.ToString

            'pega motivo
            node = nav.SelectSingleNode("//nfeProc:protNFe/nfeProc:infProt/nfeProc:xMotivo", ns)
            mXMotivoNota = node.InnerXml.ToString

        Catch ex As Exception

        End Try

        'find and select each node
        Dim ns1 As New XmlNamespaceManager(document.NameTable)

        ' adição do namspace "ns"

        ns1.AddNamespace("nfe", "http://www.portalfiscal.inf.br/nfe")

        ' ns1 maps the prefix nfe to the same namespace URI that ns maps to nfeProc; every
        ' remaining query uses ns1.
        node = nav.SelectSingleNode("//nfe:infNFe", ns1)

        'VERSÃO DO XML INFINFE
        Dim mVersaoNFE As String = ""

        Try
            ' A missing infNFe leaves node as Nothing, and the Catch keeps the version empty.
            mVersaoNFE = node.GetAttribute("versao", "")

        Catch ex As Exception

        End Try

        Dim endereco As New EnderecoCliente

        ' Street, number, neighbourhood, city, state and recipient name are required: a missing
        ' element leaves node as Nothing, and InnerXml throws outside any Try.
        node = nav.SelectSingleNode("//nfe:infNFe/nfe:dest/nfe:enderDest/nfe:xLgr", ns1)
        endereco.rua = node.InnerXml.ToString()

        node = nav.SelectSingleNode("//nfe:infNFe/nfe:dest/nfe:enderDest/nfe:nro", ns1)
        endereco.rua = endereco.rua + ", " + node.InnerXml.ToString()

        node = nav.SelectSingleNode("//nfe:infNFe/nfe:dest/nfe:enderDest/nfe:xCpl", ns1)
        Try
            If node IsNot Nothing Then
                ' An empty complement element is ignored, so no trailing comma is added to the
                ' street.
                If (node.InnerXml.ToString() & "") <> "" Then

                    endereco.rua = endereco.rua + ", " + node.InnerXml.ToString()
                End If
            End If
        Catch ex As Exception

        End Try


        node = nav.SelectSingleNode("//nfe:infNFe/nfe:dest/nfe:enderDest/nfe:xBairro", ns1)
        endereco.bairro = node.InnerXml.ToString()

        node = nav.SelectSingleNode("//nfe:infNFe/nfe:dest/nfe:enderDest/nfe:xMun", ns1)
        endereco.cidade = node.InnerXml.ToString()

        node = nav.SelectSingleNode("//nfe:infNFe/nfe:dest/nfe:enderDest/nfe:UF", ns1)
        endereco.estado = node.InnerXml.ToString()

        node = nav.SelectSingleNode("//nfe:infNFe/nfe:dest/nfe:enderDest/nfe:fone", ns1)
        Try
            If node IsNot Nothing Then
                endereco.telefone = node.InnerXml.ToString()
            End If
        Catch ex As Exception

        End Try

        node = nav.SelectSingleNode("//nfe:infNFe/nfe:dest/nfe:enderDest/nfe:CEP", ns1)
        Try
            endereco.cep = node.InnerXml.ToString()
        Catch ex As Exception

        End Try

        ' Unlike the note's recipient document below, the address document prefers the CPF and
        ' reads the CNPJ only when no CPF text was stored.
        node = nav.SelectSingleNode("//nfe:infNFe/nfe:dest/nfe:CPF", ns1)
        Try
            If node IsNot Nothing Then
                endereco.cnpj = node.InnerXml.ToString()
            End If
        Catch ex As Exception

        End Try
        If endereco.cnpj = "" Then
            node = nav.SelectSingleNode("//nfe:infNFe/nfe:dest/nfe:CNPJ", ns1)
            Try
                endereco.cnpj = node.InnerXml.ToString()
            Catch ex As Exception

            End Try
        End If



        node = nav.SelectSingleNode("//nfe:infNFe/nfe:dest/nfe:xNome", ns1)
        endereco.nomeCliente = node.InnerXml.ToString()

        Dim nota As New NotaFiscal
        nota.chave = chave
        nota.endereco = endereco
        node = nav.SelectSingleNode("//nfe:infNFe/nfe:emit/nfe:CNPJ", ns1)
        ' The emitter is read as a CNPJ only, so an emitter without a CNPJ element throws here.
        nota.cnpjEmit = node.InnerXml.ToString()
        node = nav.SelectSingleNode("//nfe:infNFe/nfe:dest/nfe:CNPJ", ns1)
        If node Is Nothing Then
            node = nav.SelectSingleNode("//nfe:infNFe/nfe:dest/nfe:CPF", ns1)
        End If
        ' A recipient with neither document, or with a document starting with seven zeros, is
        ' resolved the same way. The code first looks for a client with state EX and the same
        ' upper-cased name, and otherwise builds the synthetic 9999 code.
        If node Is Nothing OrElse node.InnerXml.ToString Like "0000000*" Then
            Dim cnpjDest As String = ""
            Using conn As NpgsqlConnection = GetConnection()
                conn.Open()
                strSQL = "SELECT inscription FROM client WHERE state='EX' AND UPPER(corporatename)=" & cSQLString(UCase(endereco.nomeCliente))
                Using reader = getReader(conn, strSQL)
                    While reader.Read
                        cnpjDest = reader("inscription") & ""
                    End While
                End Using
            End Using
            If cnpjDest <> "" Then
                nota.cnpjDest = cnpjDest
            Else
                ' Same layout as in importarXMLModelo2, e.g. 7 and 123 give 99990700000123.
                nota.cnpjDest = "9999" & idLicenciado.ToString.PadLeft(2, "0") & maiorSequenciaExp.ToString.PadLeft(8, "0")
            End If
        Else
            nota.cnpjDest = node.InnerXml.ToString()
        End If


        ' The branch is again taken before the return swap, from the original emitter.
        If dicFiliais.ContainsKey(nota.cnpjEmit) Then
            nota.filial = dicFiliais(nota.cnpjEmit)
        End If

        ' Return detection works as in importarXMLModelo2; a missing det[1] CFOP is looked up as
        ' an empty string and counts as a return only if the mapping table holds a row for it.
        If dicFiliais.ContainsKey(nota.cnpjEmit) Or nota.cnpjEmit = cnpjLicenciado Then
            If dicFiliais.ContainsKey(nota.cnpjDest) Or nota.cnpjDest = cnpjLicenciado Then
                Dim sCFOP As String = ""
                node = nav.SelectSingleNode("//nfe:infNFe/nfe:det[1]/nfe:prod/nfe:CFOP", ns1)
                If node IsNot Nothing Then
                    sCFOP = node.InnerXml
                Else
                    sCFOP = ""
                End If

                If getCFOPDevolucao(sCFOP) <> "" Then
                    devolucao = True
                End If
            End If
        End If

        node = nav.SelectSingleNode("//nfe:infNFe/nfe:ide/nfe:nNF", ns1)
        nota.numeroNota = node.InnerXml.ToString()
        node = nav.SelectSingleNode("//nfe:infNFe/nfe:ide/nfe:mod", ns1)
        nota.modeloNota = node.InnerXml.ToString()
        node = nav.SelectSingleNode("//nfe:infNFe/nfe:ide/nfe:serie", ns1)
        nota.serie = node.InnerXml.ToString()
        node = nav.SelectSingleNode("//nfe:infNFe/nfe:ide/nfe:dhEmi", ns1)
        nota.dataEmissao = node.InnerXml.ToString()

        If (nota.dataEmissao.Contains("T")) Then
            nota.dataEmissao = nota.dataEmissao.ToString.Substring(0, 19)
        End If

        ' The exit or entry date is optional and, when longer than 9 characters, is cut to its
        ' first 10, the date part; getNotaDTOFromXML falls back to the emission date when this
        ' text is not a date.
        node = nav.SelectSingleNode("//nfe:infNFe/nfe:ide/nfe:dhSaiEnt", ns1)
        If node IsNot Nothing Then
            nota.dataSaida = node.InnerXml.ToString()
            If Len(nota.dataSaida) > 9 Then
                nota.dataSaida = nota.dataSaida.Substring(0, 10)
            End If
        End If
        If devolucao = True Then
            Dim cnpj As String = nota.cnpjDest
            nota.cnpjDest = nota.cnpjEmit
            nota.cnpjEmit = cnpj
        End If

        node = nav.SelectSingleNode("//nfe:infNFe/nfe:transp/nfe:modFrete", ns1)
        ' modFrete is required; a missing element throws here.
        nota.modFrete = node.InnerXml.ToString()

        Dim modFrete = "C"
        If nota.modFrete = "1" Then
            modFrete = "F"
        End If

        node = nav.SelectSingleNode("//nfe:infNFe/nfe:transp/nfe:transporta/nfe:CNPJ", ns1)
        If node IsNot Nothing Then
            nota.cnpjTransp = node.InnerXml.ToString()
        End If


        node = nav.SelectSingleNode("//nfe:infNFe/nfe:infAdic/nfe:infCpl", ns1)
        If node IsNot Nothing Then

            nota.infAdicional = node.InnerXml.ToString()
        End If

        node = nav.SelectSingleNode("//nfe:infNFe/nfe:total/nfe:ICMSTot/nfe:vFrete", ns1)
        ' The freight total is required and gets the same dot-to-comma step as the item values.
        nota.valorFrete = mCDec(node.InnerXml.ToString().Replace(".", ","))

        Dim Parar As Boolean = False
        Dim i As Integer = 0
        ' Counts det elements by probing det[i] until xProd is missing, then steps i back, so max
        ' is the item count.
        While Not Parar
            i += 1

            node = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & i & "]/nfe:prod/nfe:xProd", ns1)
            If node Is Nothing Then
                Parar = True
                i -= 1
            End If
        End While

        Dim max As Integer = i

        Dim bTemItemGalrovio As Boolean = False
        Dim bItemGalrovio As Boolean = False
        For i = 1 To max
            Dim item As New NotaFiscalItem
            item.sequencia = i
            node = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & i & "]/nfe:prod/nfe:cEAN", ns1)
            ' The name and EAN filter and the low-value skip run only when the item has a cEAN
            ' element; an item without cEAN goes straight to the tax reading and is added.
            If node IsNot Nothing Then
                ' The EAN and the name are trimmed, so surrounding whitespace does not prevent a
                ' listaEans match.
                item.ean = node.InnerXml.Trim

                ' Reset for each item, so a match on an earlier item does not carry over to later
                ' ones.
                bItemGalrovio = False
                If listaEans.Contains(item.ean) Then
                    bItemGalrovio = True
                    bTemItemGalrovio = True
                End If

                node = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & i & "]/nfe:prod/nfe:vUnCom", ns1)
                If node IsNot Nothing Then
                    item.valor = mCDec(node.InnerXml.ToString().Replace(".", ","))
                Else
                    item.valor = 0
                End If

                node = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & i & "]/nfe:prod/nfe:xProd", ns1)
                If node IsNot Nothing Then
                    item.nomeProduto = node.InnerXml.Trim
                End If

                node = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & i & "]/nfe:prod/nfe:cProd", ns1)
                If node IsNot Nothing Then
                    item.codigo = node.InnerXml.Trim
                End If

                ' An item is kept when its name contains GALROVIO in any letter case or its EAN is
                ' in listaEans. Otherwise it is only logged and skipped.
                If Not UCase(item.nomeProduto) Like "*GALROVIO*" And Not bItemGalrovio Then
                    frmIntegracao.incrementaLog(arquivo, "Nota " + nota.numeroNota + " Item " + i.ToString + " Código: " + item.codigo + " EAN " + item.ean + " Nome: " + item.nomeProduto + " não foi considerado como item Galrovio" & vbNewLine)
                    ' Continue For skips the rest of the body, so a filtered item is never added.
                    Continue For
                End If


                bTemItemGalrovio = True


                ' Items with an empty EAN or one of the two listed EANs are dropped silently when
                ' their unit value is under 0.5; e.g. 0.30 is skipped and 0.50 is kept.
                If String.IsNullOrEmpty(item.ean) Or item.ean = "7909370097609" Or item.ean = "7909370097388" Then
                    If Convert.ToDouble(CDec(Replace(item.valor, ".", ","))) < 0.5 Then
                        Continue For
                    End If
                End If


            End If

            ' Returns the suffix of the ICMS group under imposto/ICMS, e.g. 00 for ICMS00, which
            ' the three pegaValor helpers splice into their paths.
            Dim sICMS As String = fPegaICMS(document, i)

            node = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & i & "]/nfe:prod/nfe:qCom", ns1)
            If node IsNot Nothing Then
                item.quantidade = mCDec(Replace(node.InnerXml.ToString(), ".", ","))
            Else
                item.quantidade = 0
            End If


            node = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & i & "]/nfe:prod/nfe:CFOP", ns1)
            If node IsNot Nothing Then
                item.cfop = node.InnerXml
            Else
                item.cfop = ""
            End If

            If devolucao = True Then
                Dim CFOPOrigem = item.cfop
                item.cfop = getCFOPDevolucao(item.cfop)
                ' A return item with no mapped CFOP logs, shows an error box and abandons the
                ' whole note, as in importarXMLModelo2.
                If (item.cfop & "") = "" Then
                    frmIntegracao.incrementaLog(arquivo, "Nota " + nota.numeroNota + " Cfop " + CFOPOrigem + " não foi configurado um de - para cfop de devolução de cliente." + vbNewLine)
                    MsgBox("Nota " + nota.numeroNota + " Cfop " + CFOPOrigem + " não foi configurado um de - para cfop de devolução de cliente.", vbCritical)
                    Return Nothing
                End If
            End If

            ' COFINS comes from COFINSAliq, then COFINSOutr, and is 0 when both are absent.
            node = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & i & "]/nfe:imposto/nfe:COFINS/nfe:COFINSAliq/nfe:vCOFINS", ns1)
            If node IsNot Nothing Then
                item.cofins = mCDec(Replace(node.InnerXml.ToString(), ".", ","))
            Else
                node = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & i & "]/nfe:imposto/nfe:COFINS/nfe:COFINSOutr/nfe:vCOFINS", ns1)
                If node IsNot Nothing Then
                    item.cofins = mCDec(Replace(node.InnerXml.ToString(), ".", ","))
                Else
                    item.cofins = 0
                End If

            End If

            node = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & i & "]/nfe:prod/nfe:vDesc", ns1)
            If node IsNot Nothing Then
                item.desconto = mCDec(Replace(node.InnerXml.ToString(), ".", ","))
            Else
                item.desconto = 0
            End If

            ' The node argument serves only as scratch inside the helpers. pegaValorICMS returns
            ' its sum already converted from a Double, so it skips the dot-to-comma step that the
            ' ST and relief texts receive.
            item.icms = mCDec(pegaValorICMS(sICMS, node, nav, i, ns1))
            item.st = mCDec(Replace(pegaValorICMSST(sICMS, node, nav, i, ns1), ".", ","))
            item.icmsDeson = mCDec(Replace(pegaValorICMSDeson(sICMS, node, nav, i, ns1), ".", ","))

            ' IPI is 0 when the item has no IPITrib/vIPI.
            node = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & i & "]/nfe:imposto/nfe:IPI/nfe:IPITrib/nfe:vIPI", ns1)
            If node IsNot Nothing Then
                item.ipi = mCDec(Replace(node.InnerXml.ToString(), ".", ","))
            Else
                item.ipi = 0
            End If

            ' PIS follows the same two-group fallback to 0 as COFINS.
            node = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & i & "]/nfe:imposto/nfe:PIS/nfe:PISAliq/nfe:vPIS", ns1)
            If node IsNot Nothing Then
                item.pis = mCDec(Replace(node.InnerXml.ToString(), ".", ","))
            Else
                node = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & i & "]/nfe:imposto/nfe:PIS/nfe:PISOutr/nfe:vPIS", ns1)
                If node IsNot Nothing Then
                    item.pis = mCDec(Replace(node.InnerXml.ToString(), ".", ","))
                Else
                    item.pis = 0
                End If
            End If

            node = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & i & "]/nfe:prod/nfe:vOutro", ns1)
            If node IsNot Nothing Then
                item.outros = mCDec(Replace(node.InnerXml.ToString(), ".", ","))
            Else
                item.outros = 0
            End If

            ' vUnCom is read again here, so items that had no cEAN, and skipped the first read,
            ' still get a unit value.
            node = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & i & "]/nfe:prod/nfe:vUnCom", ns1)
            If node IsNot Nothing Then
                item.valor = mCDec(Replace(node.InnerXml.ToString(), ".", ","))
            Else
                item.valor = 0
            End If


            nota.itens.Add(item)
        Next

        Return nota

    End Function


    ''' <summary>
    ''' Returns the return CFOP mapped to cfopDe in sim_cfop_de_para_dev, or an empty string when no
    ''' row matches, which callers treat as "no mapping". With several rows, the last one read wins.
    ''' Each call opens its own connection, so a return note costs one query per kept item plus the
    ''' detection query.
    ''' </summary>
    Public Function getCFOPDevolucao(cfopDe As String) As String
        Dim cfopPara As String = ""
        Using conn As NpgsqlConnection = GetConnection()
            conn.Open()
            strSQL = "SELECT cfop_para FROM sim_cfop_de_para_dev WHERE cfop_de=" & cSQLString(cfopDe)
            Using reader = getReader(conn, strSQL)
                While reader.Read
                    cfopPara = reader("cfop_para") & ""
                End While
                reader.Close()
            End Using

        End Using
        Return cfopPara
    End Function

    ''' <summary>
    ''' Maps a filled NotaFiscal onto the integration invoice DTO. Every Specified flag is set to
    ''' True so the serializer emits the date and numeric fields even when they are zero.
    ''' </summary>
    Function getNotaDTOFromXML(nota As NotaFiscal, token As String) As SimMasterIntegration.invoiceDTO
        Dim notaMi As New SimMasterIntegration.invoiceDTO
        notaMi.eletronicKey = nota.chave
        notaMi.clientInscriptionOnClient = nota.cnpjDest
        notaMi.carrierInscriptionOnClient = nota.cnpjTransp
        ' dataEmissao is the trimmed dhEmi text; assigning it to the DTO date relies on implicit
        ' string-to-date conversion.
        notaMi.date = nota.dataEmissao
        notaMi.dateSpecified = True

        ' The outgoing date is the exit date when it parses as a date, and otherwise the emission
        ' date.
        If IsDate(nota.dataSaida) Then
            notaMi.outgoingDate = nota.dataSaida
        Else
            notaMi.outgoingDate = notaMi.date
        End If
        notaMi.outgoingDateSpecified = True

        notaMi.complementarInfo = nota.infAdicional
        notaMi.additionalInfo = nota.infAdicional

        notaMi.model = nota.modeloNota
        notaMi.cifFob = nota.modFrete
        notaMi.number = nota.numeroNota
        notaMi.serie = nota.serie
        notaMi.filialCode = nota.filial
        notaMi.freightValue = mCDec(nota.valorFrete)
        notaMi.freightValueSpecified = True
        notaMi.paymentConditionNameOnClient = 0
        ' The invoice id joins token, key, recipient document and series with colons; each item id
        ' appends its 1-based position, e.g. ending in :1, :2.
        notaMi.integrationId = String.Concat(token, ":", nota.chave, ":", nota.cnpjDest, ":", nota.serie)
        Dim index As Integer = 0
        For Each item In nota.itens
            ' The items array grows by one per item, and the new item is stored in its last slot;
            ' index is incremented first, so positions start at 1.
            Array.Resize(notaMi.items, index + 1)
            index += 1

            Dim miItem As New SimMasterIntegration.invoiceItemDTO
            miItem.integrationId = String.Concat(token, ":", nota.chave, ":", nota.cnpjDest, ":", nota.serie, ":", index)
            ' The client-side id is the note number, EAN and position joined by colons, e.g.
            ' 123:EAN:1.
            miItem.clientSystemId = nota.numeroNota & ":" & item.ean & ":" & index
            miItem.cfopCode = item.cfop
            miItem.cofins = mCDec(item.cofins) 'Carrega o valor do COFINS
            ' The discount is sent per unit: a 10.00 line discount on 4 units gives 2.5.
            miItem.discount = mCDec(item.desconto) / mCDec(item.quantidade) 'Carrega o valor do desconto.

            miItem.productEanOnClient = item.ean
            miItem.icms = mCDec(item.icms) 'Carrega o valor do ICMS
            miItem.suframaValue = mCDec(item.icmsDeson) 'Carrega o valor do ICMS Desonerado
            miItem.ipi = mCDec(item.ipi) 'Carrega o valor do IPI
            miItem.pis = mCDec(item.pis) 'Carrega o valor do PIS
            miItem.amount = mCDec(item.quantidade) 'Carrega a quantidade de produtos
            miItem.icmss = mCDec(item.st) 'Carrega o valor do Icms de Substituição.
            miItem.unitValue = mCDec(item.valor) 'Carrega o valor unitário do produto.

            miItem.cofinsSpecified = True
            miItem.amountSpecified = True
            miItem.discountSpecified = True
            miItem.icmsSpecified = True
            miItem.icmssSpecified = True
            miItem.ipiSpecified = True
            miItem.pisSpecified = True
            miItem.suframaValueSpecified = True
            miItem.unitValueSpecified = True

            notaMi.items(notaMi.items.Length - 1) = miItem
        Next

        Return notaMi
    End Function

    ''' <summary>
    ''' Sums the item's vICMS from the group named by sICMS with vICMSUFDest, vICMSUFRemet and
    ''' vFCPUFDest from ICMSUFDest, each defaulting to 0. Val reads dot decimals, so 18.00 + 5.00 +
    ''' 0 + 1.00 gives 24, and the Double is then converted back to a string. When vICMS is absent,
    ''' it counts as 0 and the interstate values are still added.
    ''' </summary>
    Function pegaValorICMS(sICMS As String, node As XPath.XPathNavigator, xpathNav As XPath.XPathNavigator, i As Integer, ns As XmlNamespaceManager) As String

        Dim vICMS As String = "0"
        Dim vICMSUFDest As String = "0"
        Dim vICMSUFRemet As String = "0"
        Dim vFCPUFDest As String = "0"
        Dim vTotalTribut As Double = 0.0
        Try
            node = xpathNav.SelectSingleNode("//nfe:infNFe/nfe:det[" & i & "]/nfe:imposto/nfe:ICMS/nfe:ICMS" & sICMS & "/nfe:vICMS", ns)
            If node IsNot Nothing Then
                vICMS = node.InnerXml

                node = xpathNav.SelectSingleNode("//nfe:infNFe/nfe:det[" & i & "]/nfe:imposto/nfe:ICMSUFDest/nfe:vICMSUFDest", ns)
                If node IsNot Nothing Then
                    vICMSUFDest = node.InnerXml
                End If

                node = xpathNav.SelectSingleNode("//nfe:infNFe/nfe:det[" & i & "]/nfe:imposto/nfe:ICMSUFDest/nfe:vICMSUFRemet", ns)
                If node IsNot Nothing Then
                    vICMSUFRemet = node.InnerXml
                End If

                node = xpathNav.SelectSingleNode("//nfe:infNFe/nfe:det[" & i & "]/nfe:imposto/nfe:ICMSUFDest/nfe:vFCPUFDest", ns)
                If node IsNot Nothing Then
                    vFCPUFDest = node.InnerXml
                End If
                vTotalTribut = Val(vICMS) + Val(vICMSUFDest) + Val(vICMSUFRemet) + Val(vFCPUFDest)
                vICMS = vTotalTribut
            Else
                vICMS = "0"
                'devemos pegar outras informações de tributação da venda interestadual
                'Esses impostos não entram no valor de compra do cliente.

                node = xpathNav.SelectSingleNode("//nfe:infNFe/nfe:det[" & i & "]/nfe:imposto/nfe:ICMSUFDest/nfe:vICMSUFDest", ns)
                If node IsNot Nothing Then
                    vICMSUFDest = node.InnerXml
                End If

                node = xpathNav.SelectSingleNode("//nfe:infNFe/nfe:det[" & i & "]/nfe:imposto/nfe:ICMSUFDest/nfe:vICMSUFRemet", ns)
                If node IsNot Nothing Then
                    vICMSUFRemet = node.InnerXml
                End If

                node = xpathNav.SelectSingleNode("//nfe:infNFe/nfe:det[" & i & "]/nfe:imposto/nfe:ICMSUFDest/nfe:vFCPUFDest", ns)
                If node IsNot Nothing Then
                    vFCPUFDest = node.InnerXml
                End If
                vTotalTribut = Val(vICMS) + Val(vICMSUFDest) + Val(vICMSUFRemet) + Val(vFCPUFDest)
                vICMS = vTotalTribut
            End If
            Return vICMS

        Catch ex As Exception
            ' Any error is written to the console, and the value held so far is returned.
            Console.WriteLine(ex.Message)
            Return vICMS
        End Try
    End Function

    ''' <summary>
    ''' Returns the raw vICMSST text of the item's ICMS group, or 0 when it is absent or the query
    ''' fails; the caller applies the dot-to-comma step.
    ''' </summary>
    Function pegaValorICMSST(sICMS As String, node As XPath.XPathNavigator, xpathNav As XPath.XPathNavigator, i As Integer, ns As XmlNamespaceManager) As String

        Dim vICMSST As String = "0"

        Try

            node = xpathNav.SelectSingleNode("//nfe:infNFe/nfe:det[" & i & "]/nfe:imposto/nfe:ICMS/nfe:ICMS" & sICMS & "/nfe:vICMSST", ns)

            If node IsNot Nothing Then
                vICMSST = node.InnerXml
            Else
                vICMSST = "0"
            End If
            Return vICMSST
        Catch ex As Exception
            vICMSST = "0"
            Return vICMSST

        End Try

    End Function

    ''' <summary>
    ''' Returns the raw vICMSDeson text of the item's ICMS group, or 0 when it is absent or the
    ''' query fails; the caller converts it to a decimal.
    ''' </summary>
    Function pegaValorICMSDeson(sICMS As String, node As XPath.XPathNavigator, xpathNav As XPath.XPathNavigator, i As Integer, ns As XmlNamespaceManager) As String

        Dim vICMSDeson As String = "0"

        Try
            node = xpathNav.SelectSingleNode("//nfe:infNFe/nfe:det[" & i & "]/nfe:imposto/nfe:ICMS/nfe:ICMS" & sICMS & "/nfe:vICMSDeson", ns)
            If node IsNot Nothing Then
                vICMSDeson = node.InnerXml
            Else
                vICMSDeson = "0"
            End If
            Return vICMSDeson
        Catch ex As Exception
            vICMSDeson = "0"
            Return vICMSDeson
        End Try

    End Function

    ''' <summary>
    ''' Names the ICMS groups present for item number item by probing orig under eleven group
    ''' elements: 00 through 90, SN201 and SN900. Normally a single group exists and its suffix is
    ''' returned, e.g. 00. Several found are joined with ; in the listed order, e.g. 10;90, and none
    ''' gives an empty string.
    ''' </summary>
    Function fPegaICMS(ByVal xmlDoc As XmlDocument, ByVal item As Integer) As String


        'find and select each node
        Dim ns As New XmlNamespaceManager(xmlDoc.NameTable)

        ' adição do namspace "ns"

        ns.AddNamespace("nfe", "http://www.portalfiscal.inf.br/nfe")
        Dim nav As XPath.XPathNavigator
        nav = xmlDoc.CreateNavigator()

        Dim oCST00, oCST10, oCST20, oCST30, oCST40, oCST51, oCST60, oCST70, oCST90, oCSTSN201, oCSTSN900 As XPath.XPathNavigator
        Dim sICMS As String = ""

        oCST00 = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & item & "]/nfe:imposto/nfe:ICMS/nfe:ICMS00/nfe:orig", ns)
        oCST10 = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & item & "]/nfe:imposto/nfe:ICMS/nfe:ICMS10/nfe:orig", ns)
        oCST20 = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & item & "]/nfe:imposto/nfe:ICMS/nfe:ICMS20/nfe:orig", ns)
        oCST30 = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & item & "]/nfe:imposto/nfe:ICMS/nfe:ICMS30/nfe:orig", ns)
        oCST40 = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & item & "]/nfe:imposto/nfe:ICMS/nfe:ICMS40/nfe:orig", ns)
        oCST51 = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & item & "]/nfe:imposto/nfe:ICMS/nfe:ICMS51/nfe:orig", ns)
        oCST60 = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & item & "]/nfe:imposto/nfe:ICMS/nfe:ICMS60/nfe:orig", ns)
        oCST70 = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & item & "]/nfe:imposto/nfe:ICMS/nfe:ICMS70/nfe:orig", ns)
        oCST90 = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & item & "]/nfe:imposto/nfe:ICMS/nfe:ICMS90/nfe:orig", ns)
        oCSTSN201 = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & item & "]/nfe:imposto/nfe:ICMS/nfe:ICMSSN201/nfe:orig", ns)
        oCSTSN900 = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & item & "]/nfe:imposto/nfe:ICMS/nfe:ICMSSN900/nfe:orig", ns)

        If Not oCST00 Is Nothing Then
            sICMS = "00"
        End If
        If Not oCST10 Is Nothing Then
            sICMS = IIf(sICMS.Trim = "", "10", sICMS + ";10")
        End If
        If Not oCST20 Is Nothing Then
            sICMS = IIf(sICMS.Trim = "", "20", sICMS + ";20")
        End If
        If Not oCST30 Is Nothing Then
            sICMS = IIf(sICMS.Trim = "", "30", sICMS + ";30")
        End If
        If Not oCST40 Is Nothing Then
            sICMS = IIf(sICMS.Trim = "", "40", sICMS + ";40")
        End If

        If Not oCST51 Is Nothing Then
            sICMS = IIf(sICMS.Trim = "", "51", sICMS + ";51")
        End If
        If Not oCST60 Is Nothing Then
            sICMS = IIf(sICMS.Trim = "", "60", sICMS + ";60")
        End If
        If Not oCST70 Is Nothing Then
            sICMS = IIf(sICMS.Trim = "", "70", sICMS + ";70")
        End If
        If Not oCST90 Is Nothing Then
            sICMS = IIf(sICMS.Trim = "", "90", sICMS + ";90")
        End If

        If Not oCSTSN201 Is Nothing Then
            sICMS = IIf(sICMS.Trim = "", "SN201", sICMS + ";SN201")
        End If
        If Not oCSTSN900 Is Nothing Then
            sICMS = IIf(sICMS.Trim = "", "SN900", sICMS + ";SN900")
        End If

        Return sICMS

    End Function

    ''' <summary>
    ''' Runs the same probe as fPegaICMS, but on vICMSDeson, so it names only the groups that carry
    ''' an ICMS relief value, in the same order and ; format.
    ''' </summary>
    Function fPegaICMSDeson(ByVal xmlDoc As XmlDocument, ByVal item As Integer) As String


        'find and select each node
        Dim ns As New XmlNamespaceManager(xmlDoc.NameTable)

        ' adição do namspace "ns"

        ns.AddNamespace("nfe", "http://www.portalfiscal.inf.br/nfe")
        Dim nav As XPath.XPathNavigator
        nav = xmlDoc.CreateNavigator()

        Dim oCST00, oCST10, oCST20, oCST30, oCST40, oCST51, oCST60, oCST70, oCST90, oCSTSN201, oCSTSN900 As XPath.XPathNavigator
        Dim sICMS As String = ""

        oCST00 = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & item & "]/nfe:imposto/nfe:ICMS/nfe:ICMS00/nfe:vICMSDeson", ns)
        oCST10 = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & item & "]/nfe:imposto/nfe:ICMS/nfe:ICMS10/nfe:vICMSDeson", ns)
        oCST20 = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & item & "]/nfe:imposto/nfe:ICMS/nfe:ICMS20/nfe:vICMSDeson", ns)
        oCST30 = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & item & "]/nfe:imposto/nfe:ICMS/nfe:ICMS30/nfe:vICMSDeson", ns)
        oCST40 = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & item & "]/nfe:imposto/nfe:ICMS/nfe:ICMS40/nfe:vICMSDeson", ns)
        oCST51 = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & item & "]/nfe:imposto/nfe:ICMS/nfe:ICMS51/nfe:vICMSDeson", ns)
        oCST60 = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & item & "]/nfe:imposto/nfe:ICMS/nfe:ICMS60/nfe:vICMSDeson", ns)
        oCST70 = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & item & "]/nfe:imposto/nfe:ICMS/nfe:ICMS70/nfe:vICMSDeson", ns)
        oCST90 = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & item & "]/nfe:imposto/nfe:ICMS/nfe:ICMS90/nfe:vICMSDeson", ns)
        oCSTSN201 = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & item & "]/nfe:imposto/nfe:ICMS/nfe:ICMSSN201/nfe:vICMSDeson", ns)
        oCSTSN900 = nav.SelectSingleNode("//nfe:infNFe/nfe:det[" & item & "]/nfe:imposto/nfe:ICMS/nfe:ICMSSN900/nfe:vICMSDeson", ns)

        If Not oCST00 Is Nothing Then
            sICMS = "00"
        End If
        If Not oCST10 Is Nothing Then
            sICMS = IIf(sICMS.Trim = "", "10", sICMS + ";10")
        End If
        If Not oCST20 Is Nothing Then
            sICMS = IIf(sICMS.Trim = "", "20", sICMS + ";20")
        End If
        If Not oCST30 Is Nothing Then
            sICMS = IIf(sICMS.Trim = "", "30", sICMS + ";30")
        End If
        If Not oCST40 Is Nothing Then
            sICMS = IIf(sICMS.Trim = "", "40", sICMS + ";40")
        End If

        If Not oCST51 Is Nothing Then
            sICMS = IIf(sICMS.Trim = "", "51", sICMS + ";51")
        End If
        If Not oCST60 Is Nothing Then
            sICMS = IIf(sICMS.Trim = "", "60", sICMS + ";60")
        End If
        If Not oCST70 Is Nothing Then
            sICMS = IIf(sICMS.Trim = "", "70", sICMS + ";70")
        End If
        If Not oCST90 Is Nothing Then
            sICMS = IIf(sICMS.Trim = "", "90", sICMS + ";90")
        End If

        If Not oCSTSN201 Is Nothing Then
            sICMS = IIf(sICMS.Trim = "", "SN201", sICMS + ";SN201")
        End If
        If Not oCSTSN900 Is Nothing Then
            sICMS = IIf(sICMS.Trim = "", "SN900", sICMS + ";SN900")
        End If

        Return sICMS

    End Function
End Module
