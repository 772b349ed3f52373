' STAND-IN: the WhatsApp gateway's REST API, which can't be had here, on http://127.0.0.1:porta/.
' Users are the WhatsappUsers rows of BancoDados; each has one session, CONNECTED at the start as if
' the phone were paired before. Messages are not sent: they go to the outbox file (CaixaDeSaida).
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports EnvioWhatsApp
Imports Newtonsoft.Json

Public Class Gateway
#Region "Variáveis Privadas"
    '###################################################################################################################
    Private ReadOnly fBanco As BancoDados
    Private ReadOnly fListener As New HttpListener
    ''' <summary>
    ''' Token to user name.
    ''' </summary>
    Private ReadOnly fTokens As New Dictionary(Of String, String)
    ''' <summary>
    ''' User name to session status; QRCODE while the session waits for its QR code to be asked.
    ''' </summary>
    Private ReadOnly fSessoes As New Dictionary(Of String, EWhatsAppStatus)
#End Region

#Region "Construtores"
    '###################################################################################################################
    Public Sub New(byBanco As BancoDados, byPorta As Integer)
        fBanco = byBanco
        fListener.Prefixes.Add("http://127.0.0.1:" & byPorta & "/")
        fListener.Start()
        Dim vThread As New Threading.Thread(AddressOf Atender) With {.IsBackground = True}
        vThread.Start()
    End Sub
#End Region

#Region "Métodos Privados"
    '###################################################################################################################
    Private Sub Atender()
        While fListener.IsListening
            Dim vContexto As HttpListenerContext = fListener.GetContext()
            Try
                Dim vCorpo As String
                Using vLeitor As New StreamReader(vContexto.Request.InputStream, Encoding.UTF8)
                    vCorpo = vLeitor.ReadToEnd()
                End Using
                Responder(vContexto, vContexto.Request.HttpMethod & " " & vContexto.Request.Url.AbsolutePath.Trim("/"c), vCorpo)
            Catch ex As Exception
                Escrever(vContexto, HttpStatusCode.InternalServerError, ex.Message)
            End Try
        End While
    End Sub
    '-------------------------------------------------------------------------------------------------------------------
    Private Sub Responder(byContexto As HttpListenerContext, byRota As String, byCorpo As String)
        If byRota = "POST users/login" Then
            Dim vUser As WhatsAppUser = JsonConvert.DeserializeObject(Of WhatsAppUser)(byCorpo)
            If fBanco.Consultar("SELECT Nome FROM WhatsappUsers WHERE Nome = ? AND Senha = ?", "", vUser.Name, vUser.Password).Rows.Count = 0 Then
                Escrever(byContexto, HttpStatusCode.Unauthorized)
                Return
            End If
            Dim vToken As String = Convert.ToBase64String(Guid.NewGuid().ToByteArray())
            SyncLock fTokens
                fTokens(vToken) = vUser.Name
            End SyncLock
            Escrever(byContexto, HttpStatusCode.OK, vToken)
            Return
        End If

        Dim vNome As String = Nothing
        Dim vAutorizacao As String = If(byContexto.Request.Headers("Authorization"), "")
        SyncLock fTokens
            If Not vAutorizacao.StartsWith("Bearer ") OrElse Not fTokens.TryGetValue(vAutorizacao.Substring(7), vNome) Then
                Escrever(byContexto, HttpStatusCode.Unauthorized)
                Return
            End If
        End SyncLock

        SyncLock fSessoes
            Dim vStatus As EWhatsAppStatus
            If Not fSessoes.TryGetValue(vNome, vStatus) Then vStatus = EWhatsAppStatus.CONNECTED

            Select Case byRota
                Case "POST sessions/new"
                    Select Case vStatus
                        Case EWhatsAppStatus.CONNECTED
                            Escrever(byContexto, HttpStatusCode.Conflict, "{}")
                        Case EWhatsAppStatus.CLOSED
                            fSessoes(vNome) = EWhatsAppStatus.QRCODE
                            Escrever(byContexto, HttpStatusCode.Created, "{}")
                        Case Else
                            ' Once handed out, the QR code counts as read by the phone.
                            fSessoes(vNome) = EWhatsAppStatus.CONNECTED
                            Escrever(byContexto, HttpStatusCode.OK, JsonConvert.SerializeObject(New ResponseWhatsApp With {.message = "QR-" & Guid.NewGuid().ToString("N")}))
                    End Select
                Case "GET sessions/status"
                    Escrever(byContexto, HttpStatusCode.OK, JsonConvert.SerializeObject(New ResponseWhatsApp With {.success = vStatus.ToString()}))
                Case "DELETE sessions/close"
                    fSessoes(vNome) = EWhatsAppStatus.CLOSED
                    Escrever(byContexto, HttpStatusCode.OK, "{}")
                Case "POST sessions/sendMessage"
                    Dim vMensagem As WhatsAppMessage = JsonConvert.DeserializeObject(Of WhatsAppMessage)(byCorpo)
                    If vStatus <> EWhatsAppStatus.CONNECTED Then
                        Escrever(byContexto, HttpStatusCode.NotAcceptable)
                    ElseIf Not Regex.IsMatch(vMensagem.Number, "^\+\d+$") Then
                        Escrever(byContexto, HttpStatusCode.PreconditionFailed)
                    Else
                        File.AppendAllText(fBanco.CaixaDeSaida, "Para: " & vMensagem.Number & vbCrLf & vMensagem.Text & vbCrLf & StrDup(40, "=") & vbCrLf)
                        Escrever(byContexto, HttpStatusCode.OK, "{}")
                    End If
                Case Else
                    Escrever(byContexto, HttpStatusCode.NotFound)
            End Select
        End SyncLock
    End Sub
    '-------------------------------------------------------------------------------------------------------------------
    Private Sub Escrever(byContexto As HttpListenerContext, byCodigo As HttpStatusCode, Optional byCorpo As String = "")
        Dim vBytes As Byte() = Encoding.UTF8.GetBytes(byCorpo)
        byContexto.Response.StatusCode = byCodigo
        byContexto.Response.ContentLength64 = vBytes.Length
        byContexto.Response.OutputStream.Write(vBytes, 0, vBytes.Length)
        byContexto.Response.Close()
    End Sub
#End Region
End Class
