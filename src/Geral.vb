Imports System.Runtime.CompilerServices
Imports CentralDranolix.Net

''' <summary>
''' Holds process-wide state shared by the service helpers: glServico is only assigned by
''' CarregarURL, so CarregarURL must run before ExecuteService, ExclusaoService, or an OpenService
''' call without a timeout.
''' </summary>
Public Module Geral
    Public glServico As DranolixServico.ServicoClient
    Public glCommander As New Commander
    Public Const DB_GERAL = "GERAL" 'TITULO DO BANCO DE DADOS

    Public glDeliveryLinkSite As String
    Public glChavePixEnvioMensagemWhats As String
    Public glUtilizarAPIWhatsApp As Boolean
End Module

''' <summary>
''' Every field is a String, including success, so callers compare text rather than test a Boolean.
''' </summary>
Public Class ResponseWhatsApp
    Public message As String
    Public success As String
    Public [error] As String
End Class

Public Class ResponseBase
    Public success As Boolean
    Public message As String
    Public status As EWhatsAppStatus

    ''' <summary>
    ''' Without an explicit status, the response reports EWhatsAppStatus.CLOSED.
    ''' </summary>
    Public Sub New(bySuccess As Boolean, Optional byMessage As String = "")
        success = bySuccess
        message = byMessage
        status = EWhatsAppStatus.CLOSED
    End Sub

    Public Sub New(bySuccess As Boolean, byStatus As EWhatsAppStatus, Optional byMessage As String = "")
        success = bySuccess
        message = byMessage
        status = byStatus
    End Sub

End Class

Module Service

    Public Sub CarregarURL(byURL As String)
        ' Message, buffer and array limits are raised to Integer.MaxValue so that large results
        ' are not rejected by the binding's default quotas.
        Dim ob As New System.ServiceModel.BasicHttpBinding With {.MaxReceivedMessageSize = Integer.MaxValue, .MaxBufferSize = Integer.MaxValue}
        ob.ReaderQuotas.MaxArrayLength = Integer.MaxValue

        glServico = New DranolixServico.ServicoClient(ob, New System.ServiceModel.EndpointAddress(byURL))
    End Sub

    ''' <summary>
    ''' These credentials are sent as the first two arguments of every client call in this module.
    ''' </summary>
    Public Property GlUsr As String = "DranolixAPP"
    Public Property GlPwd As String = "<SERVICE_PASSWORD>"

    ''' <summary>
    ''' Runs the Exclusao procedure in the GERAL database under a fresh Guid, passing the base,
    ''' table, filter and current user. Quotes in the filter are doubled to keep it inside its
    ''' literal, so Nome = 'A' is sent as 'Nome = ''A'''. The result is whatever ExecuteService
    ''' returns.
    ''' </summary>
    Public Function ExclusaoService(byTabela As String, byWhere As String, Optional byBase As String = DB_GERAL) As Boolean
        Dim blSucesso As Boolean = True

        If Not ExecuteService(String.Format("EXEC GERAL.dbo.Exclusao '{0}', '{1}', '{2}', {3}", byBase, byTabela, byWhere.Replace("'", "''"), glCommander.Usuario), byBase, Guid.NewGuid) Then blSucesso = False

        Return blSucesso
    End Function

    ''' <summary>
    ''' Any exception is caught, shown in a warning box and logged with the command text, then False
    ''' is returned. Nothing is rethrown to the caller.
    ''' </summary>
    Public Function ExecuteService(source As String, database As String, guid As Guid) As Boolean
        Dim blSucesso As Boolean
        Try
            glServico.ExecuteClient(GlUsr, GlPwd, 0, guid, source, "", database, 0)
            blSucesso = True
        Catch ex As Exception
            MessageBox.Show("ExecuteService falhou: " & ex.Message.ToString, "Atenção", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            glCommander.GravarLog("ExecuteService falhou: " & ex.Message.ToString & " Source: " & source, True, "", "")
            blSucesso = False
        End Try

        Return blSucesso
    End Function

    ''' <summary>
    ''' A positive byTimeOut builds a one-off client with that send timeout in seconds against
    ''' glCommander.URL plus /servico.svc. For example, 30 gives TimeSpan(0, 0, 30). Otherwise the
    ''' shared glServico is used.
    ''' </summary>
    Public Function OpenService(tbl As Recordset, source As String, table As String, database As String, Optional byTimeOut As Integer = 0, Optional byMostrarMsgBoxErro As Boolean = True) As Boolean
        Dim blSucesso As Boolean
        Try
            Dim data As Byte()
            If byTimeOut > 0 Then
                Dim ob As New System.ServiceModel.BasicHttpBinding With {.MaxReceivedMessageSize = Integer.MaxValue, .MaxBufferSize = Integer.MaxValue}
                ob.ReaderQuotas.MaxArrayLength = Integer.MaxValue
                ob.SendTimeout = New TimeSpan(0, 0, byTimeOut)
                Dim vServico = New DranolixServico.ServicoClient(ob, New System.ServiceModel.EndpointAddress(glCommander.URL & "/servico.svc"))
                data = vServico.OpenClient(GlUsr, GlPwd, 0, Guid.NewGuid, source, table, database, 0)
                vServico.Close()
            Else
                data = glServico.OpenClient(GlUsr, GlPwd, 0, Guid.NewGuid, source, table, database, 0)
            End If

            ' A new empty DataTable replaces any earlier one before the returned bytes are
            ' converted to text and decompressed into it.
            tbl.DataTable = New DataTable With {.TableName = ""}
            tbl.SetXMLDecompress(tbl.GetString(data))
            blSucesso = True
        Catch ex As Exception
            If byMostrarMsgBoxErro Then
                MessageBox.Show("OpenService falhou: " & ex.Message.ToString, "Atenção", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            glCommander.GravarLog("OpenService falhou: " & ex.Message.ToString & "- Comando Executado: " & source, True, "", "")
            ' Setting EOF makes the failed recordset read as empty to callers.
            tbl.EOF = True
            blSucesso = False
        End Try

        Return blSucesso
    End Function

End Module

Public Class WhatsAppMessage
    ''' <summary>
    ''' Both fields start as empty strings rather than Nothing.
    ''' </summary>
    Public Number As String = ""
    Public Text As String = ""
End Class
