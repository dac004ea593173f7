''' <summary>
''' SQL literals and tolerant numeric conversions used across the program.
''' </summary>
Module GalrovioMod
    ''' <summary>
    ''' Quoted SQL literal, with quotes doubled. Nothing gives ''.
    ''' </summary>
    Public Function cSQLString(valor As String) As String
        Return "'" & (valor & "").Replace("'", "''") & "'"
    End Function

    Public Function cDateSQL(data As Date) As String
        Return "'" & data.ToString("yyyy-MM-dd") & "'"
    End Function

    Public Function cTimeStampSQL(data As Date) As String
        Return "'" & data.ToString("yyyy-MM-dd HH:mm:ss") & "'"
    End Function

    ''' <summary>
    ''' 0 for DBNull, Nothing or non-numeric text.
    ''' </summary>
    Public Function mCInt(valor As Object) As Integer
        If Not IsNumeric(valor) Then Return 0
        Return CInt(valor)
    End Function

    ''' <summary>
    ''' 0 for DBNull, Nothing or non-numeric text; text is read in the current culture.
    ''' </summary>
    Public Function mCDec(valor As Object) As Decimal
        If Not IsNumeric(valor) Then Return 0
        Return CDec(valor)
    End Function
End Module
