Imports System.ServiceModel
Imports System.ServiceModel.Channels

''' <summary>
''' Service reference to the data service at &lt;Commander.URL&gt;/Servico.svc, in its plainest form.
''' </summary>
Namespace DranolixServico

    ''' <summary>
    ''' WCF takes the SOAP action and message element names from this interface's name, its method
    ''' names and its parameter names, so renaming any of them changes the messages, which must
    ''' still match what the service expects.
    ''' </summary>
    <ServiceContract()>
    Public Interface IServico

        ''' <summary>
        ''' Returns the result of byFonte in the format that Recordset.SetXMLDecompress reads.
        ''' </summary>
        <OperationContract()>
        Function OpenClient(byUsuario As String, bySenha As String, byEmpresa As Integer, byGuid As Guid, byFonte As String, byTabela As String, byBase As String, byOpcao As Integer) As Byte()

        ''' <summary>
        ''' Without IsOneWay, this Sub is still request-reply: the caller waits for the service to
        ''' finish, and a fault comes back as an exception.
        ''' </summary>
        <OperationContract()>
        Sub ExecuteClient(byUsuario As String, bySenha As String, byEmpresa As Integer, byGuid As Guid, byFonte As String, byTabela As String, byBase As String, byOpcao As Integer)

    End Interface

    ''' <summary>
    ''' The only constructor takes the binding and address from the caller, so this client reads no
    ''' endpoint from a configuration file.
    ''' </summary>
    Public Class ServicoClient
        Inherits ClientBase(Of IServico)
        Implements IServico

        Public Sub New(byBinding As Binding, byEndereco As EndpointAddress)
            MyBase.New(byBinding, byEndereco)
        End Sub

        ''' <summary>
        ''' Each call passes its arguments unchanged to the ClientBase channel, which opens on first
        ''' use, and returns the bytes exactly as received.
        ''' </summary>
        Public Function OpenClient(byUsuario As String, bySenha As String, byEmpresa As Integer, byGuid As Guid, byFonte As String, byTabela As String, byBase As String, byOpcao As Integer) As Byte() Implements IServico.OpenClient
            Return Channel.OpenClient(byUsuario, bySenha, byEmpresa, byGuid, byFonte, byTabela, byBase, byOpcao)
        End Function

        Public Sub ExecuteClient(byUsuario As String, bySenha As String, byEmpresa As Integer, byGuid As Guid, byFonte As String, byTabela As String, byBase As String, byOpcao As Integer) Implements IServico.ExecuteClient
            Channel.ExecuteClient(byUsuario, bySenha, byEmpresa, byGuid, byFonte, byTabela, byBase, byOpcao)
        End Sub

    End Class

End Namespace
