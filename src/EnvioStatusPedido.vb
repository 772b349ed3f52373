''' <summary>
''' Builds a WhatsApp notice about an order's status and sends it to the customer. EnviarMensagem
''' drives the whole path: CarregarGls loads shared global settings, CarregarComanda fills fComanda
''' from the delivery or pickup tables along with its items and add-ons, GerarMensagemWhatsApp turns
''' fComanda into text, and EnvioAutomaticoAPI sends it through WhatsAppService. The text is
''' assembled with %0A for line breaks and %2b for plus signs, and these are turned back into CRLF
''' and + only just before sending. The API session token is cached in ComandaConfig so that later
''' sends can skip logging in.
''' </summary>
Public Class EnvioStatusPedido

    ''' <summary>
    ''' Emoji fragments concatenated into the message text. They are ReadOnly instance fields, so
    ''' each instance holds its own copy of the same values.
    ''' </summary>
    Public ReadOnly Icon_Pedido As String = "📝"
    Public ReadOnly Icon_Hamburguer As String = "🍔"
    Public ReadOnly Icon_Mais As String = "➕"
    Public ReadOnly Icon_Cartao As String = "💳"
    Public ReadOnly Icon_Endereco As String = "🏠"
    Public ReadOnly Icon_Celular As String = "📱"
    Public ReadOnly Icon_Fome As String = "😋"
    Public ReadOnly Icon_Aviso As String = "🔔"
    Public ReadOnly Icon_Confirmado As String = "✅"
    Public ReadOnly Icon_Estrela As String = "⭐"
    Public ReadOnly Icon_Saco_Dinheiro As String = "💰"
    Public ReadOnly Icon_Local As String = "📍"
    Public ReadOnly Icon_Apontar As String = "👉"
    ''' <summary>
    ''' These icons are built at construction time from code points with Char.ConvertFromUtf32.
    ''' Icon_Chef joins two code points with ChrW(8205) into one sequence.
    ''' </summary>
    Public ReadOnly Icon_Chef As String = Char.ConvertFromUtf32(129489) & ChrW(8205) & Char.ConvertFromUtf32(127859)
    Public ReadOnly Icon_Moto As String = Char.ConvertFromUtf32(128757)
    Public ReadOnly Icon_Caixa As String = Char.ConvertFromUtf32(128230)
    Public ReadOnly Icon_Erro As String = Char.ConvertFromUtf32(10060)
    Public ReadOnly Icon_Desconto As String = Char.ConvertFromUtf32(127991)
    Public ReadOnly Icon_Troco As String = Char.ConvertFromUtf32(128260)
    Public ReadOnly Icon_Nota As String = Char.ConvertFromUtf32(128181)
    Public ReadOnly Icon_Dinheiro_Voando As String = Char.ConvertFromUtf32(128184)

    ''' <summary>
    ''' Line breaks are built as this escape and turned into CRLF only in EnvioAutomaticoAPI.
    ''' </summary>
    Private Const QUEBRAR_LINHA_WHATSAPP As String = "%0A"

    ''' <summary>
    ''' Only CarregarComanda creates this, and BuscaComandaItem then adds the items and product
    ''' total. Every message-building method reads it, so it must be loaded before
    ''' GerarMensagemWhatsApp or GerarItensMensagemWhatsApp runs.
    ''' </summary>
    Private fComanda As Comanda
    ''' <summary>
    ''' The order number that every loading query filters on. Because it is ReadOnly, only the
    ''' second constructor sets it; with the first constructor it stays 0.
    ''' </summary>
    Private ReadOnly fNumComanda As Double

    ''' <summary>
    ''' Sets the shared glCommander and points the service layer at the commander's URL plus
    ''' /Servico.svc, which OpenService and ExecuteService use afterwards. fNumComanda stays 0 with
    ''' this overload, so the order queries would run with 0.
    ''' </summary>
    Sub New(ByVal byCommander As CentralDranolix.Net.Commander)
        glCommander = byCommander
        CarregarURL(glCommander.URL + "/Servico.svc")
    End Sub

    ''' <summary>
    ''' Stores the order number the loading queries filter on, then does the same setup as the other
    ''' constructor.
    ''' </summary>
    Sub New(ByVal byComanda As Double, ByVal byCommander As CentralDranolix.Net.Commander)
        fNumComanda = byComanda
        glCommander = byCommander
        CarregarURL(glCommander.URL + "/Servico.svc")
    End Sub

    ''' <summary>
    ''' Reads settings into global variables that later steps use: the WhatsApp on/off flag, the PIX
    ''' key shown in messages and the delivery site link. A failed query exits early and leaves the
    ''' remaining globals as they were.
    ''' </summary>
    Private Sub CarregarGls()
        Dim sSql As String

        Dim rTemp As New CentralDranolix.Net.Recordset

        ' Reads every key/value row for Operador 0, the same operator value that GravaTokenComanda
        ' writes for the token rows.
        sSql = "SELECT Chave, Dado FROM ComandaConfig WHERE Operador = 0"
        If OpenService(rTemp, sSql, "ComandaConfig", DB_GERAL, 0, True) = False Then Exit Sub

        Dim vConfig As New Dictionary(Of String, String)

        ' Dictionary.Add throws on a repeated Chave. Nothing here catches it, so the exception
        ' propagates out of EnviarMensagem.
        While rTemp.EOF = False

            vConfig.Add(rTemp.Fields("Chave"), rTemp.Fields("Dado"))

            rTemp.MoveNext()
        End While

        Dim vValor As String = ""
        ' An absent key leaves the matching global untouched. The flag becomes True only when Dado
        ' is exactly "1", so values such as "true" or " 1" count as off.
        If vConfig.TryGetValue("PC_utilizar_API_WhatsApp", vValor) Then
            glUtilizarAPIWhatsApp = vValor = "1"
        End If

        If vConfig.TryGetValue("PC_chavePixEnvioMensagemWhats", vValor) Then
            glChavePixEnvioMensagemWhats = vValor
        End If

        'Carregar o Site de Delivery:
        sSql = "SELECT Chave, Dado FROM DeliveryConfig WHERE Chave <> 'BANNER' AND Chave <> 'Cidade'"
        ' If this second query fails, the two ComandaConfig values have already been applied, but
        ' glDeliveryLinkSite keeps its previous value.
        If OpenService(rTemp, sSql, "DeliveryConfig", DB_GERAL, 0, True) = False Then Exit Sub

        ' The dictionary is reused, so it is cleared before the DeliveryConfig rows go in,
        ' otherwise keys from the first table would remain.
        vConfig.Clear()
        While rTemp.EOF = False

            vConfig.Add(rTemp.Fields("Chave"), rTemp.Fields("Dado"))

            rTemp.MoveNext()
        End While
        If vConfig.TryGetValue("DeliveryLinkSite", vValor) Then
            glDeliveryLinkSite = vValor
        End If


    End Sub

    ''' <summary>
    ''' Picks one of three SELECTs depending on where the order lives. All three return the same
    ''' column aliases, so the single Comanda initializer below can read any of them. Returns False
    ''' on a query failure, a missing row, missing items or any exception, and EnviarMensagem turns
    ''' that into a support message.
    ''' </summary>
    Private Function CarregarComanda() As Boolean
        Try

            Dim rTemp As New CentralDranolix.Net.Recordset
            Dim vSql As String

            'Buscar da Tele Entrega:
            If RetornaComandaComandaTeleEntregaComandaVemBuscar(fNumComanda).TeleEntrega > 0 Then

                'Faz a consulta via Tele-Entrega;
                If BuscaOrigemComandaTeleEntrega(fNumComanda) = OrigemPedido.ComandaDelivery Then

                    ' TipoEntrega is 1 when Tele.Endereco is 0, and 0 otherwise. Nome keeps the
                    ' text up to and including the first space, so "Maria Silva" gives "Maria ";
                    ' the appended space keeps a one-word name whole. Fone is the client's latest
                    ' non-empty Contato row, formatted "(DDD) number". The address uses the
                    ' client's own address when Endereco is 0, and becomes [NÃO LOCALIZADO] when
                    ' the concatenation is NULL. Tipo 1, 0 and 2 feed ValorCondPgto, ValorFrete
                    ' and ValorValeCredito; each is 0 when its row is missing.
                    vSql = "SELECT Tele.Controle, 
                        Tele.StatusPedido, 
                        CASE WHEN Tele.Endereco = 0 THEN 1 ELSE 0 END AS TipoEntrega, 
                        Tele.Origem,
                        Tele.MotivoRecusa, 
                        SUBSTRING(Tele.Nome, 1, CHARINDEX(' ', Tele.Nome + ' ', 1)) AS Nome, 
                        (SELECT TOP 1 ('(' + Contato.DDD + ') ' + Fone) FROM Contato WHERE OrigemTabela = 'Forcli' AND Fone NOT LIKE '' AND OrigemCodigo = ISNULL(Forcli.Codigo, 0) ORDER BY DataAlt DESC) AS Fone, 
                        ISNULL((CASE Tele.Endereco WHEN 0 THEN
	                        Forcli.Endereco + ', ' + Forcli.NumeroEndereco + ' - ' + Forcli.Bairro + 
	                        CASE WHEN ISNULL(Forcli.EnderecoComplemento, '') <> '' THEN ', ' + Forcli.EnderecoComplemento ELSE '' END + ' - ' + Forcli.Cidade + ' - ' + Forcli.UF + ' - CEP: ' + Forcli.CEP
                        ELSE
	                        Endereco.Endereco + ', ' + Endereco.NumeroEndereco + ' - ' + Endereco.Bairro + CASE WHEN ISNULL(Endereco.EnderecoComplemento, '') <> '' THEN ', ' + Endereco.EnderecoComplemento ELSE '' END
	                        + ' - ' + Endereco.Cidade + ' - ' + Endereco.UF + ' - CEP: ' + Endereco.CEP 
                        END), '[NÃO LOCALIZADO]') AS Endereco,
                        ISNULL(Pgto.Nome, '') AS FormaPgto,
                        ISNULL(Pgto.AbrirQrCode, 0) AS EnviarLinkPix,
                        ISNULL((SELECT Valor FROM ComandaTeleEntregaDescontoAcrescimo WHERE ControleTeleEntrega = Tele.Controle AND Tipo = 1), 0) AS ValorCondPgto,
                        ISNULL((SELECT Valor FROM ComandaTeleEntregaDescontoAcrescimo WHERE ControleTeleEntrega = Tele.Controle AND Tipo = 0), 0) AS ValorFrete,
                        ISNULL((SELECT Valor FROM ComandaTeleEntregaDescontoAcrescimo WHERE ControleTeleEntrega = Tele.Controle AND Tipo = 2), 0) AS ValorValeCredito, 
                        0 AS FreteGratis, 
                        ISNULL(Tele.Observacao, '') AS Observacao, 
                        ISNULL(Forcli.AutorizaSMSFidelizacao, 0) AS ClienteAutorizaEnvio, 
                        Tele.ValorParaTroco 
                        FROM ComandaTeleEntrega AS Tele 
                        LEFT JOIN TouchTeleEntregaOpcoes AS TeleOpt ON Tele.TeleEntrega = TeleOpt.Codigo 
                        LEFT JOIN Forcli ON Tele.Cliente = forcli.Codigo 
                        LEFT JOIN Endereco ON Tele.Endereco = Endereco.Codigo 
                        LEFT JOIN TouchTeleEntregaOpcoes AS Pgto ON Tele.FormaPgto = Pgto.Codigo 
                        WHERE Tele.ComandaTeleEntrega = " & fNumComanda
                Else

                    ' Here TipoEntrega comes from TeleOpt.Retirar, Fone is Forcli.Fone,
                    ' ValorCondPgto and ValorValeCredito are fixed at 0, and FreteGratis is read
                    ' from the order. TeleOpt joins on either Entrega or TeleEntrega, so more than
                    ' one row can come back; only the first row is read below.
                    vSql = "SELECT Tele.Controle, 
                            Tele.StatusPedido, 
                            ISNULL(TeleOpt.Retirar, 0) AS TipoEntrega, 
                            Tele.Origem, 
                            Tele.MotivoRecusa, 
                            SUBSTRING(Tele.Nome, 1, CHARINDEX(' ', Tele.Nome + ' ', 1)) AS Nome, 
                            ISNULL(Forcli.Fone, '') AS Fone, 
                            ISNULL((CASE Tele.Endereco WHEN 0 THEN
	                            Forcli.Endereco + ', ' + Forcli.NumeroEndereco + ' - ' + Forcli.Bairro + 
	                            CASE WHEN ISNULL(Forcli.EnderecoComplemento, '') <> '' THEN ', ' + Forcli.EnderecoComplemento ELSE '' END + ' - ' + Forcli.Cidade + ' - ' + Forcli.UF + ' - CEP: ' + Forcli.CEP
                            ELSE
	                            Endereco.Endereco + ', ' + Endereco.NumeroEndereco + ' - ' + Endereco.Bairro + CASE WHEN ISNULL(Endereco.EnderecoComplemento, '') <> '' THEN ', ' + Endereco.EnderecoComplemento ELSE '' END
	                            + ' - ' + Endereco.Cidade + ' - ' + Endereco.UF + ' - CEP: ' + Endereco.CEP 
                            END), '[NÃO LOCALIZADO]') AS Endereco, 
                            ISNULL(Pgto.Nome, '') AS FormaPgto, 
                            ISNULL(Pgto.AbrirQrCode, 0) AS EnviarLinkPix, 
                            0 AS ValorCondPgto,
                            ISNULL(TeleOpt.Valor, 0) AS ValorFrete, 
                            0 AS ValorValeCredito,
                            ISNULL(Tele.FreteGratis, 0) AS FreteGratis, 
                            ISNULL(Tele.Observacao, '') AS Observacao, 
                            ISNULL(Forcli.AutorizaSMSFidelizacao, 0) AS ClienteAutorizaEnvio, 
                            Tele.ValorParaTroco 
                            FROM ComandaTeleEntrega AS Tele 
                            LEFT JOIN TouchTeleEntregaOpcoes AS TeleOpt ON Tele.Entrega = TeleOpt.Codigo OR Tele.TeleEntrega = TeleOpt.Codigo 
                            LEFT JOIN Forcli ON Tele.Cliente = forcli.Codigo 
                            LEFT JOIN Endereco ON Tele.Endereco = Endereco.Codigo 
                            LEFT JOIN TouchTeleEntregaOpcoes AS Pgto ON Tele.FormaPgto = Pgto.Codigo 
                            WHERE Tele.ComandaTeleEntrega = " & fNumComanda

                End If

            Else 'Buscar da Vem Buscar

                ' Pickup orders have no address, payment or fees, so those columns are constants.
                ' TipoEntrega is fixed at 1, and a NULL StatusPedido becomes 0.
                vSql = "SELECT Buscar.Controle, 
                        ISNULL(Buscar.StatusPedido, 0) AS StatusPedido, 
                        1 AS TipoEntrega, 
                        0 AS Origem, 
                        '' AS MotivoRecusa, 
                        SUBSTRING(Buscar.Nome, 1, CHARINDEX(' ', Buscar.Nome + ' ', 1)) AS Nome, 
                        ISNULL(Forcli.Fone, '') AS Fone, 
					    '' AS Endereco, 
                        '' AS FormaPgto, 
                        0 AS EnviarLinkPix,  
                        0 AS ValorCondPgto,
                        0 AS ValorFrete,
                        0 AS ValorValeCredito,
                        0 AS FreteGratis,
                        ISNULL(Buscar.Observacao, '') AS Observacao, 
                        ISNULL(Forcli.AutorizaSMSFidelizacao, 0) AS ClienteAutorizaEnvio, 
                        0 AS ValorParaTroco 
					    FROM ComandaVemBuscar Buscar
					    LEFT JOIN Forcli ON Buscar.Cliente = Forcli.Codigo
					    WHERE Buscar.ComandaVemBuscar = " & fNumComanda

            End If

            If OpenService(rTemp, vSql, "Comanda", DB_GERAL, 0, False) = False Then
                Return False

            Else

                ' No row means the number is not in the table that was chosen.
                If rTemp.EOF Then
                    Return False
                End If

                ' Replace removes every space from Nome, which drops the trailing space the SQL
                ' leaves. Each field value is assigned straight to a typed property; a value that
                ' cannot be converted throws and ends in the Catch below.
                fComanda = New Comanda With {.GetSetNumComanda = fNumComanda,
                                             .GetSetControle = rTemp.Fields("Controle"),
                                             .GetSetStatus = rTemp.Fields("StatusPedido"),
                                             .GetSetTipoEntrega = rTemp.Fields("TipoEntrega"),
                                             .GetSetOrigemComanda = rTemp.Fields("Origem"),
                                             .GetSetMotivoRecusa = rTemp.Fields("MotivoRecusa"),
                                             .GetSetNome = rTemp.Fields("Nome").ToString().Replace(" ", ""),
                                             .GetSetTelefone = rTemp.Fields("Fone"),
                                             .GetSetEndereco = rTemp.Fields("Endereco"),
                                             .GetSetFormaPgto = rTemp.Fields("FormaPgto"),
                                             .GetSetEnviarLinkPix = rTemp.Fields("EnviarLinkPix"),
                                             .GetSetValorCondPgto = rTemp.Fields("ValorCondPgto"),
                                             .GetSetValorFrete = rTemp.Fields("ValorFrete"),
                                             .GetSetValorValeCredito = rTemp.Fields("ValorValeCredito"),
                                             .GetSetFreteGratis = rTemp.Fields("FreteGratis"),
                                             .GetSetObservacao = rTemp.Fields("Observacao"),
                                             .GetSetClienteAutorizaEnvio = rTemp.Fields("ClienteAutorizaEnvio"),
                                             .GetSetValorParaTroco = rTemp.Fields("ValorParaTroco")}

                ' Items are loaded only after fComanda exists, because BuscaComandaItem reads its
                ' status and writes its item list and product total.
                If BuscaComandaItem() = False Then
                    Return False
                End If

                Return True

            End If

        Catch ex As Exception
            ' Every exception in the load path, including ones from the helper lookups called
            ' above, is reported only as False.
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Returns the cached API token only while it is younger than
    ''' WhatsAppService.HORAS_DURACAO_TOKEN hours. The age is measured against the database server's
    ''' GETDATE(), not the local clock. A failed query or missing row returns an empty string, which
    ''' EnvioAutomaticoAPI treats as a cue to log in again.
    ''' </summary>
    Public Function BuscarTokenComanda() As String

        Dim sSQL As String
        Dim rTemp As New CentralDranolix.Net.Recordset

        'Verifica se token ainda é válido;
        Dim vToken As String = ""
        sSQL = "SELECT Dado FROM ComandaConfig WHERE Chave = 'API_WHATSAPP_TOKEN'"
        If OpenService(rTemp, sSQL, "ComandaConfig", DB_GERAL, 0, True) Then
            If Not rTemp.EOF Then

                Dim dtDataCapturaToken As Date
                ' The stored token is held aside and is used only if the date check below passes.
                Dim vTokenGravado As String = rTemp.Fields("Dado")

                sSQL = "SELECT Dado FROM ComandaConfig WHERE Chave = 'API_WHATSAPP_DATE'"

                If OpenService(rTemp, sSQL, "ComandaConfig", DB_GERAL, 0, True) Then
                    If Not rTemp.EOF Then
                        ' Dado must convert to a Date. If it cannot, the conversion throws, and
                        ' this method does not catch it.
                        dtDataCapturaToken = rTemp.Fields("Dado")

                        sSQL = "SELECT GETDATE() AS DataHora"
                        If OpenService(rTemp, sSQL, "ComandaConfig", DB_GERAL, 0, True) Then
                            If Not rTemp.EOF Then

                                ' With a 12-hour lifetime as an example, a token saved at 08:00 is
                                ' reused through 20:00 inclusive and rejected from 20:01, on the
                                ' server clock.
                                If CDate(rTemp.Fields("DataHora")) <= dtDataCapturaToken.AddHours(WhatsAppService.HORAS_DURACAO_TOKEN) Then
                                    vToken = vTokenGravado
                                End If

                            End If
                        End If

                    End If
                End If

            End If
        End If

        ' A stored token that is blank or only whitespace is treated the same as no token.
        If String.IsNullOrWhiteSpace(vToken) Then Return ""

        Return vToken

    End Function

    ''' <summary>
    ''' Replaces the cached token and its capture time as two delete-then-insert pairs, each sent
    ''' through its own ExecuteService call. If the API_WHATSAPP_DATE row is missing afterwards,
    ''' BuscarTokenComanda returns empty and the next send logs in again.
    ''' </summary>
    Public Sub GravaTokenComanda(ByVal byToken As String)
        Dim rTemp As New CentralDranolix.Net.Recordset

        'Grava Token
        rTemp.Clear()
        rTemp.Add("Operador", 0, CentralDranolix.Net.Recordset.TP.tpInteger)
        rTemp.Add("Dado", byToken, CentralDranolix.Net.Recordset.TP.tpCharacter)
        rTemp.Add("Chave", "API_WHATSAPP_TOKEN", CentralDranolix.Net.Recordset.TP.tpCharacter)
        glCommander.AtribuirDataOperador(rTemp)
        ' The old row is deleted first so the key stays unique. CarregarGls relies on this,
        ' because its dictionary Add rejects repeated Chave values among the Operador 0 rows.
        ExecuteService("DELETE FROM ComandaConfig WHERE Chave = 'API_WHATSAPP_TOKEN'", DB_GERAL, Guid.NewGuid())
        ExecuteService("INSERT INTO ComandaConfig " & rTemp.Insert(False), DB_GERAL, Guid.NewGuid())

        'Grava Data
        rTemp.Clear()
        rTemp.Add("Operador", 0, CentralDranolix.Net.Recordset.TP.tpInteger)
        ' Dado is given the text GETDATE() typed as tpInteger rather than tpCharacter, the same
        ' type used for the numeric Operador. BuscarTokenComanda later compares this value with
        ' the server's GETDATE().
        rTemp.Add("Dado", "GETDATE()", CentralDranolix.Net.Recordset.TP.tpInteger)
        rTemp.Add("Chave", "API_WHATSAPP_DATE", CentralDranolix.Net.Recordset.TP.tpCharacter)
        glCommander.AtribuirDataOperador(rTemp)
        ExecuteService("DELETE FROM ComandaConfig WHERE Chave = 'API_WHATSAPP_DATE'", DB_GERAL, Guid.NewGuid())
        ExecuteService("INSERT INTO ComandaConfig " & rTemp.Insert(False), DB_GERAL, Guid.NewGuid())
    End Sub

    ''' <summary>
    ''' Reads the API base address from WhatsappConfig in the WEBMESSAGES database, taking the first
    ''' row returned. Nothing means the API is not configured; a malformed URL string makes the Uri
    ''' constructor throw.
    ''' </summary>
    Public Function BuscaHttpAddressBase() As Uri
        Dim rTemp As New CentralDranolix.Net.Recordset
        Dim vSql As String

        'Verifica se esta configurado o WhatsAppAdmin
        vSql = "SELECT URL FROM WEBMESSAGES..WhatsappConfig"
        If OpenService(rTemp, vSql, "WhatsappConfig", DB_GERAL, 0, False) = False Then
            Return Nothing

        Else

            If rTemp.EOF Then
                Return Nothing
            End If

            Return New Uri(rTemp.Fields("URL"))
        End If

    End Function

    ''' <summary>
    ''' Chooses the non-admin API user: COMANDA when MultiSession is on, otherwise GERAL. Returns
    ''' Nothing when either table cannot be read or has no matching row, and EnvioAutomaticoAPI
    ''' reports that as an unconfigured API.
    ''' </summary>
    Public Function BuscaUsuarioWhatsAppComanda() As WhatsAppUser
        Dim rTemp As New CentralDranolix.Net.Recordset
        Dim ClnUser As WhatsAppUser = Nothing
        Dim vSql As String

        vSql = "SELECT MultiSession FROM WEBMESSAGES..WhatsappConfig"
        If OpenService(rTemp, vSql, "WhatsappConfig", DB_GERAL, 0, False) Then
            If Not rTemp.EOF Then

                Dim MultiSession As Boolean = rTemp.Fields("MultiSession")

                ' The text that IIf returns is placed into the SQL, and it can only be one of the
                ' two fixed names.
                vSql = String.Format("SELECT TOP 1 UserID, Nome, Senha FROM WEBMESSAGES..WhatsappUsers WHERE Nome = '{0}' AND Admin = 0",
                                     IIf(MultiSession, "COMANDA", "GERAL"))
                If OpenService(rTemp, vSql, "WhatsappUsers", DB_GERAL, 0, False) Then
                    If Not rTemp.EOF Then

                        ClnUser = New WhatsAppUser() With {.Id = rTemp.Fields("UserID"),
                                                           .Name = rTemp.Fields("Nome"),
                                                           .Password = rTemp.Fields("Senha")}

                    End If
                End If

            End If
        End If

        Return ClnUser

    End Function

    ''' <summary>
    ''' Builds the full text for the current status of fComanda, using %0A as the line break and
    ''' WhatsApp's *bold* and _italic_ markers. Any status outside the six handled below returns an
    ''' empty string, which EnviarMensagem reports as a failure.
    ''' </summary>
    Private Function GerarMensagemWhatsApp() As String

        Dim vMensagem As String = ""

        Dim vMensagemHeader As String = Icon_Aviso & " Olá"

        ' Uses the first name already trimmed in SQL. An empty name gives just "Olá" with no
        ' comma.
        If Not fComanda.GetSetNome = "" Then
            vMensagemHeader &= ", " & fComanda.GetSetNome & "!"
        End If
        vMensagemHeader &= QUEBRAR_LINHA_WHATSAPP & QUEBRAR_LINHA_WHATSAPP
        vMensagemHeader &= "Gostaríamos de informar que seu pedido [" & fComanda.GetSetNumComanda() & "] "

        ' Each handled status appends its own phrase after the order number. For Recusado the
        ' reason is shown in parentheses; it is always empty for pickup orders, whose query
        ' returns '' for MotivoRecusa.
        Select Case fComanda.GetSetStatus()

            Case StatusPedido.Confirmado
                vMensagemHeader &= "*acabou de ser confirmado!* " & Icon_Confirmado & " " & Icon_Fome

            Case StatusPedido.EmProducao
                vMensagemHeader &= "*está sendo preparado!* " & Icon_Chef

            Case StatusPedido.AguardandoRetirada
                vMensagemHeader &= "*está aguardando sua retirada!* " & Icon_Caixa

            Case StatusPedido.SaiuEntrega
                vMensagemHeader &= "*acabou de sair para a entrega!* " & Icon_Moto

            Case StatusPedido.Recusado
                vMensagemHeader &= "infelizmente *foi recusado* " & Icon_Erro & " pelo motivo (" & fComanda.GetSetMotivoRecusa() & ")"

            Case StatusPedido.Cancelado
                vMensagemHeader &= "infelizmente *foi cancelado* " & Icon_Erro

            Case Else
                Return vMensagem

        End Select

        vMensagemHeader &= QUEBRAR_LINHA_WHATSAPP & QUEBRAR_LINHA_WHATSAPP

        'Resumo do Pedido:
        Dim vItens As String = GerarItensMensagemWhatsApp(fComanda.GetSetStatus = StatusPedido.Confirmado Or
                                                          fComanda.GetSetStatus = StatusPedido.Recusado)

        If Not vItens = "" Then
            vMensagemHeader &= vItens & QUEBRAR_LINHA_WHATSAPP
        End If
        If Not fComanda.GetSetObservacao = "" Then
            vMensagemHeader &= Icon_Pedido & " Obs.: " & fComanda.GetSetObservacao & QUEBRAR_LINHA_WHATSAPP
        End If

        ' A 26-character rule separates the summary and observation from the payment block; the
        ' item list uses the same width between items.
        vMensagemHeader &= StrDup(26, "–") & QUEBRAR_LINHA_WHATSAPP

        If Not fComanda.GetSetFormaPgto = "" Then
            vMensagemHeader &= Icon_Cartao & " *Forma de Pagamento:* " & fComanda.GetSetFormaPgto & QUEBRAR_LINHA_WHATSAPP
        End If

        ' The PIX line needs both the payment option's AbrirQrCode flag and a non-empty global PIX
        ' key from CarregarGls.
        If fComanda.GetSetEnviarLinkPix() And Not glChavePixEnvioMensagemWhats = "" Then
            vMensagemHeader &= "Caso ainda não tenha feito o pagamento, nosso PIX é: " & glChavePixEnvioMensagemWhats & QUEBRAR_LINHA_WHATSAPP
        End If

        ' Change is shown for any nonzero ValorParaTroco. Pickup orders always carry 0, so they
        ' never show it.
        If Not fComanda.GetSetValorParaTroco = 0 Then
            vMensagemHeader &= Icon_Dinheiro_Voando & " *Troco para:* R$ " & Format(fComanda.GetSetValorParaTroco, "###,###,##0.00") & QUEBRAR_LINHA_WHATSAPP
        End If

        ' Total produtos is the sum that BuscaComandaItem computed from each item's
        ' GetSetValorTotal.
        vMensagemHeader &= Icon_Nota & " *Total produtos:* R$ " & Format(fComanda.GetSetValorProdutos(), "###,###,##0.00") & QUEBRAR_LINHA_WHATSAPP

        ' The TOTAL line appears only when at least one line below adds to the breakdown: a
        ' tele-entrega fee line (even when it prints GRÁTIS), a payment adjustment or a credit
        ' voucher.
        Dim blnTotal As Boolean = False

        If fComanda.GetSetTipoEntrega() = TipoEntrega.TeleEntrega Then
            blnTotal = True
            ' The fee line checks only GetSetValorFrete; a zero value prints GRÁTIS.
            If fComanda.GetSetValorFrete() = 0 Then
                vMensagemHeader &= Icon_Moto & " *Tele entrega:* GRÁTIS" & QUEBRAR_LINHA_WHATSAPP
            Else
                vMensagemHeader &= Icon_Moto & " *Tele entrega:* R$ " & Format(fComanda.GetSetValorFrete(), "###,###,##0.00") & QUEBRAR_LINHA_WHATSAPP
            End If
        End If

        ' The sign picks the label: a positive value prints Acréscimo and a negative one prints
        ' Desconto. The amount keeps its sign, so -5 appears as R$ -5.00 with the current
        ' culture's separators.
        If Not fComanda.GetSetValorCondPgto = 0 Then
            blnTotal = True
            vMensagemHeader &= Icon_Desconto
            If fComanda.GetSetValorCondPgto > 0 Then
                vMensagemHeader &= " *Acréscimo:* "
            Else
                vMensagemHeader &= " *Desconto:* "
            End If
            vMensagemHeader &= "R$ " & Format(fComanda.GetSetValorCondPgto(), "###,###,##0.00") & QUEBRAR_LINHA_WHATSAPP
        End If

        If Not fComanda.GetSetValorValeCredito = 0 Then
            blnTotal = True
            vMensagemHeader &= Icon_Desconto
            ' This line formats with ToMoneyFormat instead of Format, and no R$ prefix is added
            ' here.
            vMensagemHeader &= " *Vale:* " & fComanda.GetSetValorValeCredito.ToMoneyFormat() & QUEBRAR_LINHA_WHATSAPP
        End If

        If blnTotal Then
            vMensagemHeader &= Icon_Saco_Dinheiro & " *TOTAL:* R$ " & Format(fComanda.GetSetValorTotal(), "###,###,##0.00") & QUEBRAR_LINHA_WHATSAPP
        End If

        vMensagemHeader &= StrDup(26, "–") & QUEBRAR_LINHA_WHATSAPP

        ' Cancelled and refused orders stop after the totals, so they get neither the address nor
        ' the tracking link.
        If fComanda.GetSetStatus() = StatusPedido.Cancelado Or fComanda.GetSetStatus() = StatusPedido.Recusado Then
            Return vMensagemHeader
        End If

        If fComanda.GetSetTipoEntrega() = TipoEntrega.TeleEntrega Then

            vMensagemHeader &= QUEBRAR_LINHA_WHATSAPP & Icon_Local & " *Endereço de entrega* " & QUEBRAR_LINHA_WHATSAPP
            vMensagemHeader &= fComanda.GetSetEndereco & QUEBRAR_LINHA_WHATSAPP

        End If

        ' The tracking link is added for every origin except ComandaTouch, and only when a site
        ' link is configured. The trailing slash is appended to the global itself, so it stays in
        ' place for later messages in the same process.
        If (fComanda.GetSetOrigemComanda() <> OrigemPedido.ComandaTouch) AndAlso Not glDeliveryLinkSite = "" Then

            If glDeliveryLinkSite(glDeliveryLinkSite.Length - 1) <> "/" Then
                glDeliveryLinkSite &= "/"
            End If

            vMensagemHeader &= QUEBRAR_LINHA_WHATSAPP & Icon_Celular & " Acompanhe seu pedido pelo link: " & QUEBRAR_LINHA_WHATSAPP & Icon_Apontar & " " & glDeliveryLinkSite
            ' Delivery-site orders point to Usuario/Pedidos/, and any other non-touch origin
            ' points to Pedidos/ListarPedidos/. The path is appended directly after the site link.
            If fComanda.GetSetOrigemComanda() = OrigemPedido.ComandaDelivery Then
                vMensagemHeader &= "Usuario/Pedidos/ "
            Else
                vMensagemHeader &= "Pedidos/ListarPedidos/ "
            End If

        End If

        Return vMensagemHeader

    End Function

    ''' <summary>
    ''' Builds the item summary by walking fComanda's items and their add-ons. The text is returned
    ''' only when byRetornarString is True; otherwise the same work is done and an empty string
    ''' comes back.
    ''' </summary>
    Private Function GerarItensMensagemWhatsApp(ByVal byRetornarString As Boolean) As String

        Dim vMensagem As String = ""
        Dim vTotalProdutos As Decimal = 0
        Dim vNumItem As Integer = 1
        Dim vResumoRetorno As String = ""

        ' An order without items returns empty, so the caller adds no summary block.
        If fComanda.GetSetItensComanda().Count = 0 Then Return vResumoRetorno

        vMensagem &= Icon_Pedido & " *Resumo do Pedido* " & Icon_Pedido & QUEBRAR_LINHA_WHATSAPP

        For Each oItemComanda As ComandaItem In fComanda.GetSetItensComanda()

            Dim blnFirst As Boolean = True
            ' The indent for sub-lines is the quantity's digit count plus 4. A quantity of 12
            ' gives 2 + 4 = 6 spaces, and 1.5 gives 3 + 4 = 7.
            Dim vEspacoSabor As Integer = Len(oItemComanda.GetSetQuantidade().ToString()) + 4

            ' A rule goes between items but not before the first one; vNumItem is used only for
            ' this test.
            If vNumItem <> 1 Then
                vMensagem &= StrDup(26, "–") & QUEBRAR_LINHA_WHATSAPP
            End If
            vNumItem += 1

            vMensagem &= " └ " & oItemComanda.GetSetQuantidade() & " x " & oItemComanda.GetSetProduto()

            ' The unit price is shown only when it is positive, with "cada" when the quantity
            ' exceeds 1. For example, 2 units at 15 add "(R$ 15.00 cada)" with the current
            ' culture's separators.
            If oItemComanda.GetSetValor() > 0 Then
                vTotalProdutos += oItemComanda.GetSetValor * oItemComanda.GetSetQuantidade()
                vMensagem &= String.Format(" (R$ {0}", Format(oItemComanda.GetSetValor(), "###,###,##0.00"))
                If oItemComanda.GetSetQuantidade > 1 Then
                    vMensagem &= " cada"
                End If
                vMensagem &= ")"
            End If

            vMensagem &= QUEBRAR_LINHA_WHATSAPP

            If Not oItemComanda.GetSetObservacao() = "" Then
                vMensagem &= StrDup(vEspacoSabor, " ") & " _Obs.:_ " & oItemComanda.GetSetObservacao() & QUEBRAR_LINHA_WHATSAPP
            End If

            ' Items without add-ons skip the inner loop. blnFirst starts True again for each item
            ' because it is declared inside the outer loop.
            If oItemComanda.GetSetAdicionalItem().Count = 0 Then Continue For
            For Each oAdicionalItem As ComandaItemAdicional In oItemComanda.GetSetAdicionalItem()

                Dim vMsnAdicional As String = ""

                ' The Adicionais header is written once per item, before its first non-flavour
                ' entry. Rows arrive sorted by Tipo descending, and from that point the indent
                ' doubles, so 6 spaces become 12 for the remaining entries.
                If oAdicionalItem.GetSetIsSabor = False And blnFirst Then
                    vMsnAdicional &= StrDup(vEspacoSabor, " ") & Icon_Estrela & " _Adicionais:_ " & QUEBRAR_LINHA_WHATSAPP
                    vEspacoSabor *= 2
                    blnFirst = False
                End If

                vMsnAdicional &= StrDup(vEspacoSabor, " ")
                ' Flavours are prefixed with their quantity, extras with the plus icon.
                If oAdicionalItem.GetSetIsSabor = True Then
                    vMsnAdicional &= oAdicionalItem.GetSetQuantidade() & " x "
                Else
                    vMsnAdicional &= Icon_Mais & " "
                End If

                vMsnAdicional &= oAdicionalItem.GetSetAdicional()

                ' An add-on's price is also shown only when it is positive, with "cada" when the
                ' add-on quantity exceeds 1.
                If oAdicionalItem.GetSetValor() > 0 Then
                    vTotalProdutos += oAdicionalItem.GetSetValor * oAdicionalItem.GetSetQuantidade * oItemComanda.GetSetQuantidade
                    vMsnAdicional &= String.Format(" (R$ {0}", Format(oAdicionalItem.GetSetValor(), "###,###,##0.00"))
                    If oAdicionalItem.GetSetQuantidade > 1 Then
                        vMsnAdicional &= " cada"
                    End If
                    vMsnAdicional &= ")"
                End If

                vMensagem &= vMsnAdicional & QUEBRAR_LINHA_WHATSAPP

            Next

        Next

        If byRetornarString Then
            vResumoRetorno = vMensagem
        End If

        Return vResumoRetorno

    End Function

    ''' <summary>
    ''' Loads the order's item lines and each line's add-ons, stores them in fComanda, and sets
    ''' GetSetValorProdutos to the sum of each item's GetSetValorTotal. The [Comanda] placeholder is
    ''' swapped for the refused or cancelled table when the status matches. Returns False only when
    ''' a query fails or no table has lines for the order.
    ''' </summary>
    Private Function BuscaComandaItem() As Boolean

        Dim rTemp As New CentralDranolix.Net.Recordset
        Dim vListaComandaItem As New List(Of ComandaItem)

        Dim vSql As String = "SELECT Comanda.Controle, Comanda.Quantidade, Comanda.ValorUnitario, Produto.Nome, Comanda.Observacao  
                FROM [Comanda] 
                LEFT JOIN Produto ON Produto.Codigo = Comanda.Produto
                WHERE Comanda.Comanda = " & fNumComanda
        Dim vFinalSql As String

        If fComanda.GetSetStatus() = StatusPedido.Recusado Then
            vFinalSql = vSql.Replace("[Comanda]", "[ComandaRecusada] AS Comanda")
        ElseIf fComanda.GetSetStatus() = StatusPedido.Cancelado Then
            vFinalSql = vSql.Replace("[Comanda]", "[ComandaCancelada] AS Comanda")
        Else
            vFinalSql = vSql
        End If

        'Buscar a Comanda na tabela de recusada/cancelada ativa para somente depois buscar no histórico
        If OpenService(rTemp, vFinalSql, "Comanda", DB_GERAL, 0, False) = False Then
            Return False
        End If

        ' An empty first result, from whichever table was chosen, triggers a second lookup in
        ' ComandaHistorico.
        If rTemp.EOF() Then

            vFinalSql = vSql.Replace("[Comanda]", "[ComandaHistorico] AS Comanda")
            If OpenService(rTemp, vFinalSql, "Comanda", DB_GERAL, 0, False) = False Then
                Return False
            End If

            If rTemp.EOF() Then
                Return False
            End If
        End If

        While rTemp.EOF = False

            ' BuscaComandaItemAdicional runs its own query for each row, so there is one extra
            ' query per item line.
            vListaComandaItem.Add(New ComandaItem With {.GetSetControle = rTemp.Fields("Controle"),
                                                        .GetSetProduto = rTemp.Fields("Nome"),
                                                        .GetSetValor = rTemp.Fields("ValorUnitario"),
                                                        .GetSetQuantidade = rTemp.Fields("Quantidade"),
                                                        .GetSetObservacao = rTemp.Fields("Observacao"),
                                                        .GetSetAdicionalItem = BuscaComandaItemAdicional(rTemp.Fields("Controle"))})

            rTemp.MoveNext()
        End While

        fComanda.GetSetItensComanda = vListaComandaItem
        ' This sum is the value the message prints as Total produtos.
        fComanda.GetSetValorProdutos = fComanda.GetSetItensComanda().Sum(Function(x As ComandaItem) x.GetSetValorTotal())

        Return True

    End Function

    ''' <summary>
    ''' Returns the add-ons and flavours of one item line, ordered by Tipo descending. The result is
    ''' set to the empty list first, so an empty result gives an empty list rather than Nothing.
    ''' </summary>
    Private Function BuscaComandaItemAdicional(ByVal byControle As Double) As List(Of ComandaItemAdicional)

        Dim rTemp As New CentralDranolix.Net.Recordset
        Dim vListaAdicionais As New List(Of ComandaItemAdicional)

        BuscaComandaItemAdicional = vListaAdicionais

        Dim sSql As String = String.Format("SELECT Obs.Nome, Item.Qtde, Item.ValorSomSub, Item.Tipo AS IsSabor FROM ComandaItemObservacao AS Item
                LEFT JOIN TouchObservacao AS Obs ON Obs.Codigo = item.ObservacaoCodigo
                WHERE ControleComanda = {0} 
                ORDER BY Item.Tipo DESC ", byControle)

        ' The OpenService result is not checked here; what follows depends only on rTemp.EOF.
        OpenService(rTemp, sSql, "ComandaItemObservacao", DB_GERAL, 0, True)

        If rTemp.EOF Then
            Exit Function
        End If

        While rTemp.EOF = False

            ' Plus signs in add-on names become %2b, and EnvioAutomaticoAPI turns them back into +
            ' right before sending.
            vListaAdicionais.Add(New ComandaItemAdicional With {.GetSetAdicional = rTemp.Fields("Nome").ToString().Replace("+", "%2b"),
                                                                .GetSetQuantidade = rTemp.Fields("Qtde"),
                                                                .GetSetValor = rTemp.Fields("ValorSomSub"),
                                                                .GetSetIsSabor = rTemp.Fields("IsSabor")})

            rTemp.MoveNext()
        End While

        Return vListaAdicionais

    End Function

    ''' <summary>
    ''' Looks the number up in both order tables in a single batch. Each column holds the number
    ''' itself when found and 0 when not. The final SELECT has no FROM, so it returns exactly one
    ''' row even when neither table matches. CarregarComanda only tests whether TeleEntrega is
    ''' greater than 0.
    ''' </summary>
    Public Function RetornaComandaComandaTeleEntregaComandaVemBuscar(ByVal byComanda As Double) As ComandaTipo

        Dim rTemp As New CentralDranolix.Net.Recordset

        Dim sSql As String

        sSql = "Declare @ComandaTeleEntrega float; "
        sSql &= "Declare @ComandaVemBuscar float; "
        sSql &= "Declare @Comanda float; "
        sSql &= "Set @Comanda = " & byComanda & " "
        sSql &= "Select @ComandaTeleEntrega = ComandaTeleEntrega from ComandaTeleEntrega where ComandaTeleEntrega = @Comanda "
        sSql &= "Select @ComandaVemBuscar = ComandaVemBuscar from ComandaVemBuscar where ComandaVemBuscar = @Comanda "
        sSql &= "Select Isnull(@ComandaTeleEntrega, 0) As ComandaTeleEntrega, Isnull(@ComandaVemBuscar, 0) As ComandaVemBuscar "

        OpenService(rTemp, sSql, "ComandaTeleEntrega", DB_GERAL, 0, True)

        Return New ComandaTipo With {.TeleEntrega = rTemp.Fields("ComandaTeleEntrega"),
                                     .VemBuscar = rTemp.Fields("ComandaVemBuscar")}

    End Function

    ''' <summary>
    ''' Defaults to OrigemPedido.ComandaTouch when no row matches, and otherwise returns the stored
    ''' Origem. CarregarComanda uses the result to choose between its two tele-entrega queries.
    ''' </summary>
    Public Function BuscaOrigemComandaTeleEntrega(ByVal byComandaTeleEntrega As Double) As OrigemPedido

        BuscaOrigemComandaTeleEntrega = OrigemPedido.ComandaTouch

        Dim rTemp As New CentralDranolix.Net.Recordset

        OpenService(rTemp, "select Origem from ComandaTeleEntrega where ComandaTeleEntrega = " & byComandaTeleEntrega, "ComandaTeleEntrega", DB_GERAL, 0, True)

        If rTemp.EOF = False Then
            BuscaOrigemComandaTeleEntrega = rTemp.Fields("Origem")
        End If

        Return BuscaOrigemComandaTeleEntrega

    End Function


    ''' <summary>
    ''' Entry point for sending, with a fixed order of steps. Globals must load before the on/off
    ''' check, and the order must load before the consent, phone and message steps, which all read
    ''' fComanda. An empty text in the response marks a silent skip (feature off or no consent);
    ''' other failures carry a message for the user.
    ''' </summary>
    Public Async Function EnviarMensagem() As Task(Of ResponseBase)

        Call CarregarGls()
        ' With the feature off, nothing else is queried.
        If Not glUtilizarAPIWhatsApp Then Return New ResponseBase(False, "")
        If Not CarregarComanda() Then Return New ResponseBase(False, "Não foi possível carregar as informações da comanda para o envio WhatsApp - Entre em contato com o suporte da Dranolix")

        ' Consent comes from Forcli.AutorizaSMSFidelizacao. An order with no matching client reads
        ' as 0, so it is logged and skipped.
        If fComanda.GetSetClienteAutorizaEnvio() = False Then
            glCommander.GravarLog("Cliente não autorizou o envio de mensagens via WhatsApp - Comanda: " & fComanda.GetSetNumComanda(), True, "", "")
            Return New ResponseBase(False, "") 'Cliente não autorizou.
        End If

        Dim vFone As String = fComanda.GetSetTelefone()
        ' Only the first of several comma-separated phones is used. For "(DD) NNNN-NNNN,
        ' NNNN-NNNN" the part before the comma is kept, and SoNumeros then reduces it to digits.
        If vFone.Contains(",") Then
            vFone = vFone.Substring(0, vFone.IndexOf(","c))
        End If

        vFone = glCommander.SoNumeros(vFone, "")
        ' A phone with no digits left after cleaning stops the send.
        If vFone = "" Then
            Return New ResponseBase(False, "Telefone do cliente inválido para o envio do WhatsApp")
        End If

        ' An empty message comes from a status that has no text.
        Dim vMensagem As String = GerarMensagemWhatsApp()
        If vMensagem = "" Then Return New ResponseBase(False, "Não foi possível gerar a mensagem de envio do WhatsApp - Entre em contato com o suporte da Dranolix")

        Return Await EnvioAutomaticoAPI(vMensagem, vFone)

    End Function

    ''' <summary>
    ''' Resolves the API user and base URL, gets a token (cached or fresh), confirms the session is
    ''' up, and then sends. Each missing prerequisite returns a failure response before any further
    ''' call to the API.
    ''' </summary>
    Private Async Function EnvioAutomaticoAPI(ByVal byMensagem As String, ByVal byFone As String) As Task(Of ResponseBase)

        Dim vUser As WhatsAppUser = BuscaUsuarioWhatsAppComanda()
        If vUser Is Nothing Then Return New ResponseBase(False, "API WhatsApp não configurada - Contate o suporte Dranolix para realizar a configuração do WhatsApp")

        Dim vURL As Uri = BuscaHttpAddressBase()
        If vURL Is Nothing Then Return New ResponseBase(False, "API WhatsApp não configurada - Contate o suporte Dranolix para realizar a configuração do WhatsApp")

        Dim Api As New WhatsAppService(vURL, vUser)

        ' A cached token skips Login. Otherwise Login runs and its result is saved with
        ' GravaTokenComanda before use, even when empty; BuscarTokenComanda later treats an empty
        ' stored token as none.
        Dim vToken As String = BuscarTokenComanda()

        If Not vToken = "" Then
            Api.CarregarToken(vToken)

        Else

            vToken = Await Api.Login()

            'Grava em banco de dados
            GravaTokenComanda(vToken)

            Api.CarregarToken(vToken)

        End If

        ' This is reached with an empty token only after Login returned nothing, because
        ' BuscarTokenComanda never returns a blank token.
        If vToken = "" Then Return New ResponseBase(False, "Não foi possível carregar o token de comunicação com a API de Envio do WhatsApp")

        ' The session check runs on every send, including right after a fresh login.
        If Not Await Api.VerificarStatusBool() Then
            Return New ResponseBase(False, "Sessão de envio do WhatsApp indisponível para o envio das mensagens")
        End If

        ' The markers are decoded here, at the last step: each %0A becomes CRLF and each %2b
        ' becomes +. The number is the digits-only phone prefixed with +55.
        Dim ClnMsg As New WhatsAppMessage() With {.Number = "+55" & byFone,
                                                  .Text = byMensagem.Replace(QUEBRAR_LINHA_WHATSAPP, vbCrLf).Replace("%2b", "+")}

        ' The API's response is handed back unchanged to the caller of EnviarMensagem.
        Return Await Api.EnviarMensagem(ClnMsg)

    End Function

End Class
