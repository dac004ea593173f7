''' <summary>
''' Holds eight public String fields with no logic; each starts as Nothing until assigned.
''' </summary>
Public Class EnderecoCliente
    Public cnpj As String
    Public nomeCliente As String
    Public rua As String
    Public telefone As String
    Public estado As String
    Public bairro As String
    Public cidade As String
    Public cep As String
End Class
