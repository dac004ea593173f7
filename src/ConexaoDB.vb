Imports Npgsql

''' <summary>
''' Connections to the SIM database, named LOCAL and REMOTO in the config file.
''' </summary>
Module ConexaoDB
    ''' <summary>
    ''' A new, unopened connection: REMOTO when the form's probe of LOCAL failed, else LOCAL.
    ''' </summary>
    Public Function GetConnection() As NpgsqlConnection
        Dim nome As String = If(frmIntegracao.tipoConexao = "REMOTO", "REMOTO", "LOCAL")
        Return New NpgsqlConnection(ConfigurationManager.ConnectionStrings(nome).ConnectionString)
    End Function

    Public Sub executaNonQuery(sql As String)
        Using conexao As NpgsqlConnection = GetConnection()
            conexao.Open()
            Using cmd As New NpgsqlCommand(sql, conexao)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs on the caller's open connection; the caller closes the reader.
    ''' </summary>
    Public Function getReader(conexao As NpgsqlConnection, sql As String) As IDataReader
        Dim cmd As New NpgsqlCommand(sql, conexao)
        Return cmd.ExecuteReader()
    End Function
End Module
