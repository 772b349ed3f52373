''' <summary>
''' An order's status, from the database through the data service to the gateway's outbox.
''' </summary>
Public Class EnvioStatusPedidoTestes

    ''' <summary>
    ''' This is the dash rule that the message puts between its blocks, 26 en dashes long.
    ''' </summary>
    Private ReadOnly SEPARADOR As String = StrDup(26, "–")

    ''' <summary>
    ''' Settings, the customer (phone "(11) 3333-4444, (11) 5555-6666", who agreed to messages) and the
    ''' products Pizza (1) and Suco (2).
    ''' </summary>
    Public Sub New()
        ' xUnit builds a new instance for each test, so every test starts from this data; the
        ' phone field holds two numbers, and when no contact row exists only the first is used,
        ' with country code 55, as the till delivery test shows.
        Configurar()
        glBanco.Executar("INSERT INTO Forcli (Codigo, Fone, Endereco, NumeroEndereco, Bairro, Cidade, UF, CEP, AutorizaSMSFidelizacao)
                          VALUES (1, ?, 'Rua A', '10', 'Centro', 'Canoas', 'RS', '92000-000', 1)", "(11) 3333-4444, (11) 5555-6666")
        glBanco.Executar("INSERT INTO Produto (Codigo, Nome) VALUES (1, ?), (2, ?)", "Pizza", "Suco")
        glBanco.Executar("INSERT INTO TouchObservacao (Codigo, Nome) VALUES (1, ?), (2, ?)", "Calabresa", "Bacon")
    End Sub

    ''' <summary>
    ''' Controle is the order number times ten (201 gives 2010), which is the key the fee and
    ''' discount rows use; TeleEntrega 3 and FormaPgto 4 point at delivery and payment options that
    ''' a test may add.
    ''' </summary>
    Private Sub Tele(byNum As Double, byStatus As Integer, byOrigem As Integer, Optional byEndereco As Integer = 0, Optional byMotivo As String = "")
        glBanco.Executar("INSERT INTO ComandaTeleEntrega (ComandaTeleEntrega, Controle, StatusPedido, Origem, MotivoRecusa, Nome, Cliente, Endereco, TeleEntrega, FormaPgto)
                          VALUES (?, ?, ?, ?, ?, 'Ana Paula', 1, ?, 3, 4)", byNum, byNum * 10, byStatus, byOrigem, byMotivo, byEndereco)
    End Sub

    ''' <summary>
    ''' An item's Controle is the order's Controle plus the product code (order 201, product 1 gives
    ''' 2011), and the observation rows reference it; the table name decides where the items are
    ''' stored.
    ''' </summary>
    Private Sub Item(byTabela As String, byNum As Double, byProduto As Integer, byQuantidade As Double, byValor As Decimal, Optional byObs As String = "")
        glBanco.Executar("INSERT INTO " & byTabela & " (Controle, Comanda, Produto, Quantidade, ValorUnitario, Observacao) VALUES (?, ?, ?, ?, ?, ?)",
                         byNum * 10 + byProduto, byNum, byProduto, byQuantidade, byValor, byObs)
    End Sub

    ''' <summary>
    ''' Builds the sender for one order number and sends it; the sent text is then read back with
    ''' Saida.
    ''' </summary>
    Private Function Enviar(byNum As Double) As Task(Of ResponseBase)
        Return New EnvioStatusPedido(byNum, NovoCommander()).EnviarMensagem()
    End Function

    <Fact>
    Public Async Function Delivery_DoSiteEnviaAMensagemInteiraEGuardaOToken() As Task
        ' The message goes to the latest contact whose number is not empty, written as +55 plus
        ' DDD and digits, so the middle row wins.
        glBanco.Executar("INSERT INTO Contato (OrigemTabela, OrigemCodigo, DDD, Fone, DataAlt) VALUES
                          ('Forcli', 1, '51', '91111-1111', '2026-01-01'), ('Forcli', 1, '51', '92222-2222', '2026-06-01'), ('Forcli', 1, '51', '', '2026-12-01')")
        glBanco.Executar("INSERT INTO Endereco (Codigo, Endereco, NumeroEndereco, Bairro, EnderecoComplemento, Cidade, UF, CEP)
                          VALUES (7, 'Av. Brasil', '500', 'Floresta', '', 'Porto Alegre', 'RS', '90000-000')")
        ' AbrirQrCode on the payment option adds the PIX line to the message.
        glBanco.Executar("INSERT INTO TouchTeleEntregaOpcoes (Codigo, Nome, AbrirQrCode) VALUES (4, 'PIX', 1)")
        ' Type 0 is the delivery fee, 1 is the discount and 2 is the voucher, all for Controle
        ' 2010.
        glBanco.Executar("INSERT INTO ComandaTeleEntregaDescontoAcrescimo (ControleTeleEntrega, Tipo, Valor) VALUES (2010, 0, 7.5), (2010, 1, -5), (2010, 2, -10)")
        Tele(201, StatusPedido.Confirmado, OrigemPedido.ComandaDelivery, 7)
        Item("Comanda", 201, 1, 2, 40, "Bem assada")
        Item("Comanda", 201, 2, 1, 8)
        ' On item 2011, observation 2 with type 0 becomes an additional charged 6 per unit, and
        ' observation 1 with type 1 is listed as a flavor line; products total 2 × (40 + 6) + 8 =
        ' 100, and the grand total is 100 + 7.5 − 5 − 10 = 92.5.
        glBanco.Executar("INSERT INTO ComandaItemObservacao (ControleComanda, ObservacaoCodigo, Qtde, ValorSomSub, Tipo) VALUES (2011, 2, 1, 6, 0), (2011, 1, 1, 0, 1)")

        Dim vResposta As ResponseBase = Await Enviar(201)

        Assert.True(vResposta.success, vResposta.message)
        Assert.Equal(String.Join(vbCrLf, {
            "Para: +5551922222222",
            "🔔 Olá, Ana!", "",
            "Gostaríamos de informar que seu pedido [201] *acabou de ser confirmado!* ✅ 😋", "",
            "📝 *Resumo do Pedido* 📝",
            " └ 2 x Pizza (R$ 40,00 cada)",
            "      _Obs.:_ Bem assada",
            "     1 x Calabresa",
            "     ⭐ _Adicionais:_ ",
            "          ➕ Bacon (R$ 6,00)",
            SEPARADOR,
            " └ 1 x Suco (R$ 8,00)", "",
            SEPARADOR,
            "💳 *Forma de Pagamento:* PIX",
            "Caso ainda não tenha feito o pagamento, nosso PIX é: " & PIX,
            "💵 *Total produtos:* R$ 100,00",
            "🛵 *Tele entrega:* R$ 7,50",
            "🏷 *Desconto:* R$ -5,00",
            "🏷 *Vale:* R$ -10,00",
            "💰 *TOTAL:* R$ 92,50",
            SEPARADOR, "",
            "📍 *Endereço de entrega* ",
            "Av. Brasil, 500 - Floresta - Porto Alegre - RS - CEP: 90000-000", "",
            "📱 Acompanhe seu pedido pelo link: ",
            "👉 https://delivery.loja.com.br/Usuario/Pedidos/ ",
            StrDup(40, "="), ""}), Saida())
        ' A new client reuses the token that the send saved, which shows the token is still valid
        ' at the gateway.
        Dim vApi As New WhatsAppService(glURLGateway, Nothing)
        vApi.CarregarToken(New EnvioStatusPedido(NovoCommander()).BuscarTokenComanda())
        Assert.True(Await vApi.VerificarStatusBool())
    End Function

    <Fact>
    Public Async Function Delivery_DoCaixaTemFreteDaOpcaoEFoneDoCliente() As Task
        ' With no fee rows for the order, the fee comes from delivery option 3 (8), giving 40 + 8
        ' = 48; with no contacts the phone is the client's first number, and address 0 falls back
        ' to the client's own address.
        glBanco.Executar("INSERT INTO TouchTeleEntregaOpcoes (Codigo, Nome, Valor) VALUES (3, 'Tele Centro', 8)")
        Tele(202, StatusPedido.SaiuEntrega, OrigemPedido.ComandaTouch)
        Item("Comanda", 202, 1, 1, 40)

        Assert.True((Await Enviar(202)).success)
        Dim vSaida As String = Saida()
        Assert.StartsWith("Para: +551133334444" & vbCrLf, vSaida)
        Assert.Contains("*acabou de sair para a entrega!*", vSaida)
        Assert.Contains("*Tele entrega:* R$ 8,00" & vbCrLf & "💰 *TOTAL:* R$ 48,00", vSaida)
        Assert.Contains("Rua A, 10 - Centro - Canoas - RS - CEP: 92000-000", vSaida)
        ' For this status and origin, neither the order summary nor the tracking link is written.
        Assert.DoesNotContain("Resumo do Pedido", vSaida)
        Assert.DoesNotContain("Acompanhe", vSaida)
    End Function

    <Fact>
    Public Async Function VemBuscar_SemEnderecoFreteNemTotal() As Task
        glBanco.Executar("INSERT INTO ComandaVemBuscar (ComandaVemBuscar, Controle, StatusPedido, Nome, Cliente) VALUES (301, 3010, ?, 'Bruno', 1)", StatusPedido.AguardandoRetirada)
        Item("Comanda", 301, 2, 1, 8)

        Assert.True((Await Enviar(301)).success)
        Dim vSaida As String = Saida()
        Assert.Contains("🔔 Olá, Bruno!" & vbCrLf, vSaida)
        Assert.Contains("*está aguardando sua retirada!*", vSaida)
        ' A pickup message stops after the products total, with no fee, total or address block.
        Assert.Contains("💵 *Total produtos:* R$ 8,00" & vbCrLf & SEPARADOR & vbCrLf & vbCrLf & StrDup(40, "="), vSaida)
    End Function

    <Fact>
    Public Async Function Itens_DaRecusadaOuDoHistorico() As Task
        ' Pizza is stored in Comanda and Suco in ComandaRecusada; a refused order reads only the
        ' refused table, so the total is 3 × 8 = 24.
        Tele(203, StatusPedido.Recusado, OrigemPedido.ComandaDelivery, 7, "Fora da área")
        glBanco.Executar("INSERT INTO Contato (OrigemTabela, OrigemCodigo, DDD, Fone) VALUES ('Forcli', 1, '51', '91111-1111')")
        glBanco.Executar("INSERT INTO Endereco (Codigo, Endereco, NumeroEndereco, Bairro, Cidade, UF, CEP) VALUES (7, 'Av. Brasil', '500', 'Floresta', 'Porto Alegre', 'RS', '90000-000')")
        Item("Comanda", 203, 1, 1, 40)
        Item("ComandaRecusada", 203, 2, 3, 8)
        glBanco.Executar("INSERT INTO ComandaVemBuscar (ComandaVemBuscar, Controle, StatusPedido, Cliente) VALUES (302, 3020, ?, 1)", StatusPedido.Confirmado)
        Item("ComandaHistorico", 302, 1, 1, 40)

        Assert.True((Await Enviar(203)).success)
        Dim vSaida As String = Saida()
        Assert.Contains("infelizmente *foi recusado* ❌ pelo motivo (Fora da área)", vSaida)
        Assert.Contains(" └ 3 x Suco (R$ 8,00 cada)", vSaida)
        ' No delivery option 3 is added in this test, so the fee shows as GRÁTIS.
        Assert.Contains("*Tele entrega:* GRÁTIS" & vbCrLf & "💰 *TOTAL:* R$ 24,00" & vbCrLf & SEPARADOR & vbCrLf & vbCrLf & StrDup(40, "="), vSaida)
        Assert.DoesNotContain("Pizza", vSaida)

        ' A pickup order whose items are only in ComandaHistorico still lists them; with quantity
        ' 1 the price carries no "cada".
        Assert.True((Await Enviar(302)).success)
        Assert.Contains(" └ 1 x Pizza (R$ 40,00)", Saida())
    End Function

    <Fact>
    Public Async Function Falhas_CadaUmaComSuaResposta() As Task
        ' Order 303 has a NULL status, so its message cannot be built; 304 is valid and serves the
        ' later cases.
        glBanco.Executar("INSERT INTO ComandaVemBuscar (ComandaVemBuscar, Controle, StatusPedido, Cliente) VALUES (303, 3030, NULL, 1), (304, 3040, 1, 1)")
        Item("Comanda", 303, 1, 1, 40)
        Item("Comanda", 304, 1, 1, 40)
        ' A separate login closes the session, so the first send of 304 fails on session
        ' availability; the two NovaSessao calls that follow move the session through STARTING and
        ' QRCODE.
        Dim vApi As New WhatsAppService(glURLGateway, New WhatsAppUser With {.Name = "COMANDA", .Password = "senha1"})
        vApi.CarregarToken(Await vApi.Login())
        Await vApi.FecharSessao()
        Dim vFechada As ResponseBase = Await Enviar(304)
        Await vApi.NovaSessao()
        Await vApi.NovaSessao()

        Assert.Equal("Sessão de envio do WhatsApp indisponível para o envio das mensagens", vFechada.message)
        Assert.Equal("Não foi possível gerar a mensagem de envio do WhatsApp - Entre em contato com o suporte da Dranolix", (Await Enviar(303)).message)
        ' Order 305 exists in no table.
        Assert.Equal("Não foi possível carregar as informações da comanda para o envio WhatsApp - Entre em contato com o suporte da Dranolix", (Await Enviar(305)).message)

        ' Removing the stored token and pointing the gateway URL at a wrong path makes the fresh
        ' login fail.
        glBanco.Executar("DELETE FROM ComandaConfig WHERE Chave = 'API_WHATSAPP_TOKEN'")
        glBanco.Executar("UPDATE WhatsappConfig SET URL = ?", glURLGateway.ToString() & "nada/")
        Assert.Equal("Não foi possível carregar o token de comunicação com a API de Envio do WhatsApp", (Await Enviar(304)).message)

        glBanco.Executar("DELETE FROM WhatsappConfig")
        Assert.Equal("API WhatsApp não configurada - Contate o suporte Dranolix para realizar a configuração do WhatsApp", (Await Enviar(304)).message)

        ' A phone with no digits fails validation before anything is sent.
        glBanco.Executar("UPDATE Forcli SET Fone = '(  ) -'")
        Assert.Equal("Telefone do cliente inválido para o envio do WhatsApp", (Await Enviar(304)).message)

        ' Each of these two would otherwise reach the phone's answer.
        glBanco.Executar("UPDATE Forcli SET AutorizaSMSFidelizacao = 0")
        Dim vSemAutorizacao As ResponseBase = Await Enviar(304)
        glBanco.Executar("UPDATE Forcli SET AutorizaSMSFidelizacao = 1")
        glBanco.Executar("UPDATE ComandaConfig SET Dado = '0' WHERE Chave = 'PC_utilizar_API_WhatsApp'")
        Dim vDesligada As ResponseBase = Await Enviar(304)
        ' success False with an empty message marks these as silent skips rather than errors, and
        ' the final check shows that the outbox stayed empty through every case.
        Assert.Equal({False, False}, {vSemAutorizacao.success, vDesligada.success})
        Assert.Equal({"", ""}, {vSemAutorizacao.message, vDesligada.message})
        Assert.Equal("", Saida())
    End Function

End Class
