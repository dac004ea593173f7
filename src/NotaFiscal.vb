''' <summary>
''' Plain data holder for a note read from its XML; unassigned fields stay Nothing.
''' </summary>
Public Class NotaFiscal
    Public chave As String
    Public endereco As EnderecoCliente
    Public cnpjEmit As String
    Public cnpjDest As String
    Public cnpjTransp As String
    Public filial As String
    Public numeroNota As String
    Public modeloNota As String
    Public serie As String
    Public dataEmissao As String
    Public dataSaida As String
    Public modFrete As String
    Public infAdicional As String
    Public valorFrete As Decimal
    Public itens As New List(Of NotaFiscalItem)
End Class

''' <summary>
''' Plain data holder for one item of a note.
''' </summary>
Public Class NotaFiscalItem
    Public sequencia As Integer
    Public codigo As String
    Public ean As String
    Public nomeProduto As String
    Public cfop As String
    Public quantidade As Decimal
    Public valor As Decimal
    Public desconto As Decimal
    Public icms As Decimal
    Public st As Decimal
    Public icmsDeson As Decimal
    Public ipi As Decimal
    Public pis As Decimal
    Public cofins As Decimal
    Public outros As Decimal
End Class
