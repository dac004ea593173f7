Namespace My
    ''' <summary>
    ''' The start: the main form is the default instance of frmIntegracao, whose Load does the whole run.
    ''' </summary>
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.GeraInvoiceSIMPorXML.frmIntegracao
        End Sub
    End Class
End Namespace
