''' <summary>
''' Login credentials for the WhatsApp API, serialized as the body of WhatsAppService.Login.
''' </summary>
Public Class WhatsAppUser
#Region "Variáveis Publicas"
    '###################################################################################################################

    Public Id As Guid
    Public Name As String = ""
    Public Password As String = ""

#End Region
End Class
