''' <summary>
''' WhatsAppService against the gateway stand-in.
''' </summary>
Public Class GatewayTestes

    ''' <summary>
    ''' Resets the data, logs in as COMANDA and loads whatever token comes back, an empty one
    ''' included, so callers can test both outcomes.
    ''' </summary>
    Private Async Function Conectar(bySenha As String) As Task(Of WhatsAppService)
        Configurar()
        Dim vApi As New WhatsAppService(glURLGateway, New WhatsAppUser With {.Name = "COMANDA", .Password = bySenha})
        vApi.CarregarToken(Await vApi.Login())
        Return vApi
    End Function

    <Fact>
    Public Async Function Login_TokenComSenhaCertaEVazioComErrada() As Task
        Dim vApi As WhatsAppService = Await Conectar("senha1")
        ' The right password yields a non-empty token that the gateway accepts.
        Assert.NotEqual("", vApi.GetToken())
        Assert.True(Await vApi.VerificarStatusBool())

        vApi = Await Conectar("errada")
        ' The wrong password yields an empty token, which the status check reports as invalid or
        ' expired.
        Assert.Equal("", vApi.GetToken())
        Dim vStatus As ResponseBase = Await vApi.VerificarStatus()
        Assert.Equal({False.ToString(), "Token inválido ou expirado"}, {vStatus.success.ToString(), vStatus.message})
    End Function

    <Fact>
    Public Async Function Sessao_FechadaAbreComQrCodeEJaConectada() As Task
        Dim vApi As WhatsAppService = Await Conectar("senha1")

        ' Once the session is closed, the status reads CLOSED, the boolean check returns False and
        ' sends are refused.
        Assert.True(Await vApi.FecharSessao())
        Dim vStatus As ResponseBase = Await vApi.VerificarStatus()
        Assert.Equal(EWhatsAppStatus.CLOSED, vStatus.status)
        Assert.False(Await vApi.VerificarStatusBool())
        Assert.Equal("Sessão não conectada", (Await vApi.EnviarMensagem(New WhatsAppMessage With {.Number = "+5551999990000", .Text = "x"})).message)

        ' Each NovaSessao call moves the session one step: STARTING, then QRCODE (with a message
        ' starting "QR-"), then CONNECTED.
        Dim vIniciando As ResponseBase = Await vApi.NovaSessao()
        Dim vQrCode As ResponseBase = Await vApi.NovaSessao()
        Dim vConectado As ResponseBase = Await vApi.NovaSessao()
        Assert.Equal({EWhatsAppStatus.STARTING, EWhatsAppStatus.QRCODE, EWhatsAppStatus.CONNECTED}, {vIniciando.status, vQrCode.status, vConectado.status})
        Assert.StartsWith("QR-", vQrCode.message)
        Assert.Equal("Conectado", vConectado.message)
        Assert.True(Await vApi.VerificarStatusBool())
    End Function

    <Fact>
    Public Async Function EnviarMensagem_VaiParaASaidaERecusaNumeroInvalido() As Task
        Dim vApi As WhatsAppService = Await Conectar("senha1")

        Dim vEnviada As ResponseBase = Await vApi.EnviarMensagem(New WhatsAppMessage With {.Number = "+5551999990000", .Text = "Olá" & vbCrLf & "mundo"})
        ' The number must be in +digits form, so the spaced one without a prefix is refused.
        Dim vRecusada As ResponseBase = Await vApi.EnviarMensagem(New WhatsAppMessage With {.Number = "51 99999-0000", .Text = "x"})

        Assert.True(vEnviada.success)
        Assert.Equal("Destinatário inválido", vRecusada.message)
        ' Only the accepted message reaches the outbox, as a Para line, then the text with its
        ' line break kept, then a line of 40 "=" signs.
        Assert.Equal("Para: +5551999990000" & vbCrLf & "Olá" & vbCrLf & "mundo" & vbCrLf & StrDup(40, "=") & vbCrLf, Saida())
    End Function

End Class
