-- STAND-IN data: a small store for trying the example (README). The start command loads it into a
-- new database. Order 101 is a delivery from the POS, order 102 a pickup.
INSERT INTO ComandaConfig (Operador, Chave, Dado) VALUES (0, 'PC_utilizar_API_WhatsApp', '1');
INSERT INTO ComandaConfig (Operador, Chave, Dado) VALUES (0, 'PC_chavePixEnvioMensagemWhats', 'pix@lojaexemplo.com.br');
INSERT INTO DeliveryConfig (Chave, Dado) VALUES ('DeliveryLinkSite', 'https://pedidos.lojaexemplo.com.br');

INSERT INTO WhatsappConfig (URL, MultiSession) VALUES ('http://127.0.0.1:8082/', 1);
INSERT INTO WhatsappUsers (UserID, Nome, Senha, Admin) VALUES ('8f5e2c1a-3b4d-4e6f-9a0b-1c2d3e4f5a6b', 'COMANDA', 'senha-comanda', 0);

INSERT INTO Forcli (Codigo, Nome, Fone, Endereco, NumeroEndereco, Bairro, EnderecoComplemento, Cidade, UF, CEP, AutorizaSMSFidelizacao)
    VALUES (1, 'Maria Souza', '(51) 99876-5432', 'Rua das Flores', '120', 'Centro', 'Apto 3', 'Porto Alegre', 'RS', '90010-000', 1);
INSERT INTO TouchTeleEntregaOpcoes (Codigo, Nome, Valor, Retirar, AbrirQrCode) VALUES (1, 'Tele Centro', 8, 0, 0);
INSERT INTO TouchTeleEntregaOpcoes (Codigo, Nome, Valor, Retirar, AbrirQrCode) VALUES (2, 'PIX', 0, 0, 1);

INSERT INTO Produto (Codigo, Nome) VALUES (1, 'Pizza Grande');
INSERT INTO Produto (Codigo, Nome) VALUES (2, 'Refrigerante 2L');
INSERT INTO TouchObservacao (Codigo, Nome) VALUES (1, 'Calabresa');
INSERT INTO TouchObservacao (Codigo, Nome) VALUES (2, 'Borda recheada');

INSERT INTO ComandaTeleEntrega (ComandaTeleEntrega, Controle, StatusPedido, Origem, Nome, Cliente, Endereco, TeleEntrega, FormaPgto, FreteGratis, Observacao)
    VALUES (101, 1001, 1, 0, 'Maria Souza', 1, 0, 1, 2, 0, 'Sem cebola');
INSERT INTO Comanda (Controle, Comanda, Produto, Quantidade, ValorUnitario) VALUES (5001, 101, 1, 1, 45);
INSERT INTO Comanda (Controle, Comanda, Produto, Quantidade, ValorUnitario) VALUES (5002, 101, 2, 2, 12);
INSERT INTO ComandaItemObservacao (ControleComanda, ObservacaoCodigo, Qtde, ValorSomSub, Tipo) VALUES (5001, 1, 1, 0, 1);
INSERT INTO ComandaItemObservacao (ControleComanda, ObservacaoCodigo, Qtde, ValorSomSub, Tipo) VALUES (5001, 2, 1, 9, 0);

INSERT INTO ComandaVemBuscar (ComandaVemBuscar, Controle, StatusPedido, Nome, Cliente, Observacao) VALUES (102, 1002, 3, 'Maria Souza', 1, '');
INSERT INTO Comanda (Controle, Comanda, Produto, Quantidade, ValorUnitario) VALUES (5003, 102, 1, 1, 45);
