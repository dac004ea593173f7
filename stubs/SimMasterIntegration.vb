' Stand-in for the client of the SIM integration web service, which is not in the repository and
' cannot be had. It does the service's work on the program's own PostgreSQL database, through
' ConexaoDB, with the members that the program calls.
Imports Npgsql

Namespace SimMasterIntegration

    Public Class clientDTO
        Public inscription, integrationId, corporateName, street, neighborhood, city, state, phone As String
    End Class

    Public Class invoiceDTO
        Public integrationId, eletronicKey, clientInscriptionOnClient, carrierInscriptionOnClient As String
        Public [date], outgoingDate As Date
        Public dateSpecified, outgoingDateSpecified, freightValueSpecified As Boolean
        Public complementarInfo, additionalInfo, model, cifFob, number, serie, filialCode, paymentConditionNameOnClient As String
        Public freightValue As Decimal
        Public items() As invoiceItemDTO
    End Class

    Public Class invoiceItemDTO
        Public integrationId, clientSystemId, cfopCode, productEanOnClient As String
        Public amount, unitValue, discount, icms, icmss, ipi, pis, cofins, suframaValue As Decimal
        Public amountSpecified, unitValueSpecified, discountSpecified, icmsSpecified, icmssSpecified, ipiSpecified, pisSpecified, cofinsSpecified, suframaValueSpecified As Boolean
    End Class

    Public Class IntegrationClient

        ''' <summary>
        ''' Runs sql with valores as @p0, @p1... and returns the first column of the first row.
        ''' </summary>
        Private Function executa(conexao As NpgsqlConnection, sql As String, ParamArray valores() As Object) As Object
            Using cmd As New NpgsqlCommand(sql, conexao)
                For i As Integer = 0 To valores.Length - 1
                    cmd.Parameters.AddWithValue("p" & i, If(valores(i), DBNull.Value))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Function

        ''' <summary>
        ''' The licensee named by the token; an unknown token is refused.
        ''' </summary>
        Private Function getLicensedId(conexao As NpgsqlConnection, token As String) As Integer
            Dim id = executa(conexao, "SELECT id FROM licensed WHERE token=@p0", token)
            If id Is Nothing Then Throw New Exception("Token não autorizado: " & token)
            Return id
        End Function

        Public Sub syncronizeClients(token As String, clients() As clientDTO)
            Using conexao As NpgsqlConnection = ConexaoDB.GetConnection()
                conexao.Open()
                getLicensedId(conexao, token)
                For Each c In clients
                    Dim valores() As Object = {c.inscription, c.integrationId, c.corporateName, c.street, c.neighborhood, c.city, c.state, c.phone}
                    If executa(conexao, "SELECT count(*) FROM client WHERE inscription=@p0", c.inscription) = 0 Then
                        executa(conexao, "INSERT INTO client (inscription, integrationid, corporatename, street, neighborhood, city, state, phone, validated) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, false)", valores)
                    Else
                        executa(conexao, "UPDATE client SET integrationid=@p1, corporatename=@p2, street=@p3, neighborhood=@p4, city=@p5, state=@p6, phone=@p7 WHERE inscription=@p0", valores)
                    End If
                Next
            End Using
        End Sub

        Public Sub syncronizeInvoices(token As String, invoices() As invoiceDTO)
            Using conexao As NpgsqlConnection = ConexaoDB.GetConnection()
                conexao.Open()
                Dim licensedId = getLicensedId(conexao, token)
                For Each n In invoices
                    If executa(conexao, "SELECT count(*) FROM invoice WHERE integrationid=@p0", n.integrationId) > 0 Then Continue For
                    ' This stub stores date, outgoingDate and freightValue whatever dateSpecified,
                    ' outgoingDateSpecified and freightValueSpecified hold; in a proxy serialized
                    ' by XmlSerializer, a Specified flag left False keeps its value out of the
                    ' request, so the service never receives it.
                    Dim invoiceId = executa(conexao, "INSERT INTO invoice (licensed_id, integrationid, eletronickey, clientinscriptiononclient, carrierinscriptiononclient, date, outgoingdate, " &
                                            "complementarinfo, additionalinfo, model, ciffob, number, serie, filialcode, freightvalue, paymentconditionnameonclient, validated, forceorderautocreation) " &
                                            "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, false, false) RETURNING id",
                                            licensedId, n.integrationId, n.eletronicKey, n.clientInscriptionOnClient, n.carrierInscriptionOnClient, n.date, n.outgoingDate,
                                            n.complementarInfo, n.additionalInfo, n.model, n.cifFob, n.number, n.serie, n.filialCode, n.freightValue, n.paymentConditionNameOnClient)
                    For Each i In If(n.items, {})
                        ' The item values are likewise stored without looking at amountSpecified,
                        ' unitValueSpecified and the other Specified flags, which in an
                        ' XmlSerializer proxy leave a value out of the request while they are
                        ' False.
                        executa(conexao, "INSERT INTO invoice_item (invoice_id, integrationid, clientsystemid, cfopcode, producteanonclient, amount, unitvalue, discount, icms, icmss, ipi, pis, cofins, suframavalue) " &
                                "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13)",
                                invoiceId, i.integrationId, i.clientSystemId, i.cfopCode, i.productEanOnClient, i.amount, i.unitValue, i.discount, i.icms, i.icmss, i.ipi, i.pis, i.cofins, i.suframaValue)
                    Next
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Records a validation of the invoice. When order creation is forced and its client is
        ''' validated, creates an order with the invoice's items and links it to the invoice.
        ''' </summary>
        Public Sub revalidateInvoice(token As String, integrationId As String)
            Using conexao As NpgsqlConnection = ConexaoDB.GetConnection()
                conexao.Open()
                Dim licensedId = getLicensedId(conexao, token)
                Dim invoiceId = executa(conexao, "SELECT id FROM invoice WHERE integrationid=@p0 AND licensed_id=@p1", integrationId, licensedId)
                If invoiceId Is Nothing Then Throw New Exception("Nota não encontrada: " & integrationId)
                executa(conexao, "INSERT INTO invoice_validation (invoice_id, validated) VALUES (@p0, true)", invoiceId)
                If executa(conexao, "SELECT forceorderautocreation AND EXISTS (SELECT 1 FROM client c WHERE c.inscription=i.clientinscriptiononclient AND c.validated) FROM invoice i WHERE id=@p0", invoiceId) Then
                    Dim orderId = executa(conexao, "INSERT INTO orders (licensed_id, clientinscriptiononclient) SELECT licensed_id, clientinscriptiononclient FROM invoice WHERE id=@p0 RETURNING id", invoiceId)
                    executa(conexao, "INSERT INTO order_item (order_id, producteanonclient, amount) SELECT @p0, producteanonclient, amount FROM invoice_item WHERE invoice_id=@p1 ORDER BY id", orderId, invoiceId)
                    executa(conexao, "INSERT INTO invoice_orders (invoice_id, orders_id) VALUES (@p0, @p1)", invoiceId, orderId)
                    executa(conexao, "UPDATE invoice SET forceorderautocreation=false WHERE id=@p0", invoiceId)
                End If
            End Using
        End Sub
    End Class
End Namespace
