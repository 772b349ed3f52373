' STAND-IN: the store's data service (<URL>/Servico.svc), which can't be had here. It answers the two
' operations of src's service reference over BasicHttpBinding on 127.0.0.1 and runs their SQL on the
' SQLite file of BancoDados. The service's sign-in (user and password) is not rebuilt or checked.
'
' Format of what OpenClient returns (CentralDranolix.Net's Recordset stand-in reads it): the UTF-8
' bytes of a Base64 text; that text holds, GZip-compressed, the XML of a DataSet with one table,
' written with its schema so that the column types are kept.
Imports System.IO
Imports System.IO.Compression
Imports System.ServiceModel
Imports System.Text
Imports EnvioWhatsApp.DranolixServico

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, IncludeExceptionDetailInFaults:=True)>
Public Class ServicoDados
    Implements IServico

#Region "Variáveis Privadas"
    '###################################################################################################################
    Private ReadOnly fBanco As BancoDados
#End Region

#Region "Construtores"
    '###################################################################################################################
    Private Sub New(byBanco As BancoDados)
        fBanco = byBanco
    End Sub
#End Region

#Region "Métodos Públicos"
    '###################################################################################################################
    ''' <summary>
    ''' Serves the database at http://127.0.0.1:byPorta/Servico.svc: Mono's listener tells paths by
    ''' letter case, so the endpoint takes the whole port and any address.
    ''' </summary>
    Public Shared Sub Iniciar(byBanco As BancoDados, byPorta As Integer)
        Dim vHost As New ServiceHost(New ServicoDados(byBanco))
        Dim vBinding As New BasicHttpBinding With {.MaxReceivedMessageSize = Integer.MaxValue, .MaxBufferSize = Integer.MaxValue}
        vHost.AddServiceEndpoint(GetType(IServico), vBinding, "http://127.0.0.1:" & byPorta & "/")
        vHost.Open()
        For Each vDispatcher As Dispatcher.ChannelDispatcher In vHost.ChannelDispatchers
            vDispatcher.Endpoints(0).AddressFilter = New Dispatcher.MatchAllMessageFilter()
        Next
    End Sub
    '-------------------------------------------------------------------------------------------------------------------
    Public Function OpenClient(byUsuario As String, bySenha As String, byEmpresa As Integer, byGuid As Guid, byFonte As String, byTabela As String, byBase As String, byOpcao As Integer) As Byte() Implements IServico.OpenClient
        Dim vDataSet As New DataSet("Dados")
        vDataSet.Tables.Add(fBanco.ExecutarTSql(byFonte, byTabela))
        Using vMemoria As New MemoryStream
            Using vGZip As New GZipStream(vMemoria, CompressionMode.Compress)
                vDataSet.WriteXml(vGZip, XmlWriteMode.WriteSchema)
            End Using
            Return Encoding.UTF8.GetBytes(Convert.ToBase64String(vMemoria.ToArray()))
        End Using
    End Function
    '-------------------------------------------------------------------------------------------------------------------
    Public Sub ExecuteClient(byUsuario As String, bySenha As String, byEmpresa As Integer, byGuid As Guid, byFonte As String, byTabela As String, byBase As String, byOpcao As Integer) Implements IServico.ExecuteClient
        fBanco.ExecutarTSql(byFonte, byTabela)
    End Sub
#End Region
End Class
