''' <summary>
''' What EnvioStatusPedido reads and writes through the data service.
''' </summary>
Public Class DadosTestes

    <Fact>
    Public Sub Token_GravadoVoltaEVenceDepoisDeHorasDuracao()
        Configurar()
        Dim vEnvio As New EnvioStatusPedido(NovoCommander())

        ' A second write replaces the first, so only the latest token is read back.
        vEnvio.GravaTokenComanda("token-1")
        vEnvio.GravaTokenComanda("token-2")
        Assert.Equal("token-2", vEnvio.BuscarTokenComanda())

        ' Moving the token's saved time back by one hour more than HORAS_DURACAO_TOKEN makes the
        ' stored token count as expired, so the next read returns an empty string.
        glBanco.Executar("UPDATE ComandaConfig SET Dado = ? WHERE Chave = 'API_WHATSAPP_DATE'",
                         Now.AddHours(-WhatsAppService.HORAS_DURACAO_TOKEN - 1).ToString("yyyy-MM-dd HH:mm:ss"))
        Assert.Equal("", vEnvio.BuscarTokenComanda())
    End Sub

    <Fact>
    Public Sub Gateway_EnderecoEUsuarioPorMultiSession()
        Configurar()
        Dim vId As Guid = Guid.NewGuid()
        ' The UPDATE below matches only a non-admin COMANDA row, so the admin row inserted here
        ' keeps its random id; the asserted id shows that the lookup returns the non-admin user.
        glBanco.Executar("INSERT INTO WhatsappUsers (UserID, Nome, Senha, Admin) VALUES (?, 'COMANDA', 'admin', 1)", Guid.NewGuid())
        glBanco.Executar("UPDATE WhatsappUsers SET UserID = ? WHERE Nome = 'COMANDA' AND Admin = 0", vId)
        Dim vEnvio As New EnvioStatusPedido(NovoCommander())

        Assert.Equal(glURLGateway, vEnvio.BuscaHttpAddressBase())
        Dim vUser As WhatsAppUser = vEnvio.BuscaUsuarioWhatsAppComanda()
        Assert.Equal({vId.ToString(), "COMANDA", "senha1"}, {vUser.Id.ToString(), vUser.Name, vUser.Password})

        ' With MultiSession off, the lookup returns the GERAL user instead of COMANDA.
        glBanco.Executar("UPDATE WhatsappConfig SET MultiSession = 0")
        Assert.Equal("GERAL", vEnvio.BuscaUsuarioWhatsAppComanda().Name)

        ' With no WhatsappConfig row, both lookups yield Nothing rather than raising.
        glBanco.Executar("DELETE FROM WhatsappConfig")
        Assert.Null(vEnvio.BuscaHttpAddressBase())
        Assert.Null(vEnvio.BuscaUsuarioWhatsAppComanda())

        ' A SQL error comes back as a fault and takes OpenService's Catch.
        glBanco.Executar("ALTER TABLE WhatsappConfig RENAME TO WhatsappConfigAntiga")
        ' The Finally restores the table name even when the assert fails.
        Try
            Assert.Null(vEnvio.BuscaHttpAddressBase())
        Finally
            glBanco.Executar("ALTER TABLE WhatsappConfigAntiga RENAME TO WhatsappConfig")
        End Try
    End Sub

    <Fact>
    Public Sub TipoEOrigem_PelaTabelaQueGuardaOPedido()
        Configurar()
        glBanco.Executar("INSERT INTO ComandaTeleEntrega (ComandaTeleEntrega, Controle, Origem) VALUES (?, ?, ?)", 11, 1, OrigemPedido.ComandaDelivery)
        glBanco.Executar("INSERT INTO ComandaVemBuscar (ComandaVemBuscar, Controle) VALUES (?, ?)", 12, 2)
        Dim vEnvio As New EnvioStatusPedido(NovoCommander())

        ' Each number is resolved by the table that holds it: the delivery order fills only
        ' TeleEntrega and the pickup order fills only VemBuscar, each with its own number.
        Dim vTele As ComandaTipo = vEnvio.RetornaComandaComandaTeleEntregaComandaVemBuscar(11)
        Dim vBuscar As ComandaTipo = vEnvio.RetornaComandaComandaTeleEntregaComandaVemBuscar(12)
        Assert.Equal({11.0, 0.0, 0.0, 12.0}, {vTele.TeleEntrega, vTele.VemBuscar, vBuscar.TeleEntrega, vBuscar.VemBuscar})
        Assert.Equal(OrigemPedido.ComandaDelivery, vEnvio.BuscaOrigemComandaTeleEntrega(11))
        ' An order that is not in ComandaTeleEntrega comes back as ComandaTouch.
        Assert.Equal(OrigemPedido.ComandaTouch, vEnvio.BuscaOrigemComandaTeleEntrega(12))
    End Sub

End Class
