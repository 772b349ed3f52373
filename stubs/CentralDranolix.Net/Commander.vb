' STAND-IN: the maker's shared library CentralDranolix.Net can't be had here. This class holds only
' the members that EnvioWhatsApp calls.

''' <summary>
''' The calling program's context: where the data service is and who is working.
''' </summary>
Public Class Commander
#Region "Variáveis Publicas"
    '###################################################################################################################
    Public Property URL As String = ""
    Public Property Usuario As Integer
#End Region

#Region "Métodos Públicos"
    '###################################################################################################################
    ''' <summary>
    ''' Writes the line, with the time, to the standard error.
    ''' </summary>
    Public Sub GravarLog(byTexto As String, byErro As Boolean, byOrigem As String, byDetalhe As String)
        Console.Error.WriteLine("{0:yyyy-MM-dd HH:mm:ss} {1}{2}", Now, IIf(byErro, "ERRO: ", ""), byTexto)
    End Sub
    '-------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' The text's digits, and the characters of byPermitidos.
    ''' </summary>
    Public Function SoNumeros(byTexto As String, byPermitidos As String) As String
        Return New String(byTexto.Where(Function(c) Char.IsDigit(c) OrElse byPermitidos.Contains(c)).ToArray())
    End Function
    '-------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Stamps the row being built with the change date, by the database's clock, and this user.
    ''' </summary>
    Public Sub AtribuirDataOperador(byRecordset As Recordset)
        byRecordset.Add("DataAlt", "GETDATE()", Recordset.TP.tpInteger)
        byRecordset.Add("Usuario", Usuario, Recordset.TP.tpInteger)
    End Sub
#End Region
End Class
