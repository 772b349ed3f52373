' Wraps an HTTP API for a WhatsApp session: one HttpClient bound to a base address sends login,
' session start, status, send-message and session-close requests. Login posts the stored user's
' credentials and returns the raw response body. A token must be supplied through CarregarToken
' before the session calls, which attach it as a Bearer Authorization header just before sending
' and strip it once the response arrives. HTTP status codes are translated into ResponseBase
' values carrying a success flag, an optional EWhatsAppStatus and a Portuguese message, and
' exceptions are caught and turned into failure results rather than thrown.
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Net
Imports System.Text

Public Class WhatsAppService
#Region "Variáveis Privadas"
    '###################################################################################################################
    Private ReadOnly _httpClient As HttpClient
    ''' <summary>
    ''' Credentials serialized as the body of Login; fixed for the lifetime of the instance once the
    ''' constructor assigns it.
    ''' </summary>
    Private ReadOnly _whatsAppUser As WhatsAppUser = Nothing
    ''' <summary>
    ''' Bearer token copied into the Authorization header by UpdateTokenHttpClient; if still
    ''' Nothing, the header value is just "Bearer ".
    ''' </summary>
    Private _whatsAppToken As String
#End Region

#Region "Variáveis públicas"
    ''' <summary>
    ''' Shared, so a change here applies to every instance at once.
    ''' </summary>
    Public Shared HORAS_DURACAO_TOKEN As Integer = 12
#End Region


#Region "Construtores"
    '###################################################################################################################
    Public Sub New(byHttpAddress As System.Uri, byUsuario As WhatsAppUser)
        ' Every request path below is relative, so it is resolved against this base address; per
        ' Uri rules the base needs a trailing slash for the paths to be appended rather than
        ' replace its last segment.
        _httpClient = New HttpClient() With {
            .BaseAddress = byHttpAddress
        }
        _whatsAppUser = byUsuario
    End Sub
#End Region

#Region "Métodos Públicos"
    '###################################################################################################################
    Public Sub CarregarToken(byToken As String)
        _whatsAppToken = byToken
    End Sub
    '-------------------------------------------------------------------------------------------------------------------
    Public Function GetToken() As String
        Return _whatsAppToken
    End Function
    '-------------------------------------------------------------------------------------------------------------------
    Private Sub UpdateTokenHttpClient()
        ' Removing first keeps the header single-valued, because DefaultRequestHeaders.Add would
        ' otherwise append a second Authorization value when one is left over.
        RemoveTokenHttpClient()
        _httpClient.DefaultRequestHeaders.Add("Authorization", "Bearer " & _whatsAppToken)
    End Sub
    '-------------------------------------------------------------------------------------------------------------------
    Private Sub RemoveTokenHttpClient()
        _httpClient.DefaultRequestHeaders.Remove("Authorization")
    End Sub
    '-------------------------------------------------------------------------------------------------------------------
    Public Function GetWhatsAppUser() As WhatsAppUser
        Return _whatsAppUser
    End Function
    '-------------------------------------------------------------------------------------------------------------------
    Public Async Function VerificarStatusBool() As Task(Of Boolean)
        Dim rRetStatus = Await VerificarStatus()
        ' True only when the status call returns CONNECTED; failures and every other state give
        ' False.
        Return rRetStatus.status = EWhatsAppStatus.CONNECTED
    End Function
    '-------------------------------------------------------------------------------------------------------------------
    Public Async Function Login() As Task(Of String)
        Dim rJson = ""
        Dim rHttpRequest As Net.Http.HttpContent
        ' Newtonsoft serializes the public fields of WhatsAppUser (Id, Name, Password) into the
        ' JSON login body.
        rJson = JsonConvert.SerializeObject(_whatsAppUser)
        rHttpRequest = New StringContent(rJson, Encoding.UTF8, "application/json")
        Try
            Using rResponse As HttpResponseMessage = Await _httpClient.PostAsync("users/login", rHttpRequest)
                Dim rRetorno As String = Await rResponse.Content.ReadAsStringAsync()
                ' An empty string is the failure signal, both here for a non-success status and in
                ' the Catch for exceptions, so callers cannot tell the two apart.
                Return IIf(rResponse.IsSuccessStatusCode, rRetorno, "")
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function
    '-------------------------------------------------------------------------------------------------------------------
    Public Async Function NovaSessao() As Task(Of ResponseBase)
        ' The header lives on the shared client, so it is set right before each call and removed
        ' right after the response arrives.
        UpdateTokenHttpClient()
        Try
            Using rResponse As HttpResponseMessage = Await _httpClient.PostAsync("sessions/new", Nothing)
                RemoveTokenHttpClient()
                Dim rResponseContent As String = Await rResponse.Content.ReadAsStringAsync()
                ' The body is deserialized before the status is checked, so a body that cannot be
                ' parsed throws and is reported by the Catch as a connection error, whatever the
                ' status code.
                Dim rJsonObj As ResponseWhatsApp = JsonConvert.DeserializeObject(Of ResponseWhatsApp)(rResponseContent)
                ' Success codes map to session states: for example 202 Accepted gives success
                ' True, STARTING and "Carregando QrCode", while 409 Conflict means a session
                ' already exists and is reported as CONNECTED.
                Select Case rResponse.StatusCode
                    Case HttpStatusCode.OK
                        ' Only the 200 case passes the API's own message through to the caller.
                        Return New ResponseBase(True, EWhatsAppStatus.QRCODE, rJsonObj.message)
                    Case HttpStatusCode.Created
                        Return New ResponseBase(True, EWhatsAppStatus.STARTING, "Iniciando")
                    Case HttpStatusCode.Accepted
                        Return New ResponseBase(True, EWhatsAppStatus.STARTING, "Carregando QrCode")
                    Case HttpStatusCode.Conflict
                        Return New ResponseBase(True, EWhatsAppStatus.CONNECTED, "Conectado")
                    Case HttpStatusCode.BadRequest
                        Return New ResponseBase(False, "Parâmetros inválidos")
                    Case HttpStatusCode.Unauthorized
                        Return New ResponseBase(False, "Token inválido ou expirado")
                    Case HttpStatusCode.Forbidden
                        Return New ResponseBase(False, "Usuário sem permissão")
                    Case HttpStatusCode.InternalServerError
                        Return New ResponseBase(False, "Erro na API")
                    Case Else
                        Return New ResponseBase(False, "Erro desconhecido")
                End Select
            End Using
        Catch ex As Exception
            ' Unlike the HTTP error cases, a thrown exception also sets the status explicitly to
            ' CLOSED.
            Return New ResponseBase(False, EWhatsAppStatus.CLOSED, "Erro de conexão com a API do WhatsApp")
        End Try
    End Function
    '-------------------------------------------------------------------------------------------------------------------
    Public Async Function FecharSessao() As Task(Of Boolean)
        UpdateTokenHttpClient()
        Try
            Using rResponse As HttpResponseMessage = Await _httpClient.DeleteAsync("sessions/close")
                RemoveTokenHttpClient()
                ' Any 2xx response counts as closed; the body is not read.
                Return rResponse.IsSuccessStatusCode
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function
    '-------------------------------------------------------------------------------------------------------------------
    Public Async Function EnviarMensagem(byWhatsAppMessage As WhatsAppMessage) As Task(Of ResponseBase)
        UpdateTokenHttpClient()
        Dim rJson As String = JsonConvert.SerializeObject(byWhatsAppMessage)
        Dim rHttpRequest As Net.Http.HttpContent = New StringContent(rJson, Encoding.UTF8, "application/json")
        Try
            Using rResponse As HttpResponseMessage = Await _httpClient.PostAsync("sessions/sendMessage", rHttpRequest)
                RemoveTokenHttpClient()
                ' Every 2xx code returns success with an empty message, so the Select below only
                ' handles non-success codes.
                If rResponse.IsSuccessStatusCode Then
                    Return New ResponseBase(True, "")
                Else
                    Dim rMensagem As String
                    Select Case rResponse.StatusCode
                        Case HttpStatusCode.NoContent
                            rMensagem = "Mensagem não atende as especificações"
                        Case HttpStatusCode.NotAcceptable
                            rMensagem = "Sessão não conectada"
                        Case HttpStatusCode.PreconditionFailed
                            rMensagem = "Destinatário inválido"
                        Case HttpStatusCode.NotImplemented
                            rMensagem = "Status da sessão inválido"
                        Case HttpStatusCode.Unauthorized
                            rMensagem = "Token expirado"
                        Case HttpStatusCode.Forbidden
                            rMensagem = "Acesso restrito"
                        Case Else
                            rMensagem = "Erro desconhecido"
                    End Select
                    Return New ResponseBase(False, rMensagem)
                End If
            End Using
        Catch ex As Exception
            Return New ResponseBase(False, "Erro de conexão com a API do WhatsApp")
        End Try
    End Function
    '-------------------------------------------------------------------------------------------------------------------
    Public Async Function VerificarStatus() As Task(Of ResponseBase)
        UpdateTokenHttpClient()
        Try
            Using rResponse As HttpResponseMessage = Await _httpClient.GetAsync("sessions/status")
                RemoveTokenHttpClient()
                If rResponse.IsSuccessStatusCode = True Then
                    Dim rContent As String = Await rResponse.Content.ReadAsStringAsync()
                    Dim rJsonObj As ResponseWhatsApp = JsonConvert.DeserializeObject(Of ResponseWhatsApp)(rContent)
                    Dim rStatus = EWhatsAppStatus.CLOSED
                    ' Enum.TryParse accepts either a member name or its number, so "1" or
                    ' "CONNECTED" both yield CONNECTED; a value it cannot parse leaves the status
                    ' at CLOSED, which is also the enum's zero value.
                    System.Enum.TryParse(rJsonObj.success, rStatus)
                    Return New ResponseBase(True, rStatus, "")
                Else
                    Select Case rResponse.StatusCode
                        Case HttpStatusCode.BadRequest ' 400
                            Return New ResponseBase(False, "Parâmetros inválidos")
                        Case HttpStatusCode.Unauthorized ' 401
                            Return New ResponseBase(False, "Token inválido ou expirado")
                        Case HttpStatusCode.InternalServerError ' 500
                            ' A 500 from the status endpoint is read as a closed session rather
                            ' than an error, so the result still reports success.
                            Return New ResponseBase(True, EWhatsAppStatus.CLOSED, "")
                        Case HttpStatusCode.NotAcceptable ' 406
                            ' 406 is accepted as success but without an explicit status.
                            Return New ResponseBase(True, "")
                        Case HttpStatusCode.ServiceUnavailable ' 503
                            Return New ResponseBase(False, "Serviço temporáriamente indisponível")
                        Case Else
                            Return New ResponseBase(False, "Erro desconhecido")
                    End Select
                End If
            End Using
        Catch ex As Exception
            Return New ResponseBase(False, EWhatsAppStatus.CLOSED, "Erro de conexão com a API do WhatsApp")
        End Try
    End Function

#End Region
End Class
