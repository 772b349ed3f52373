-- STAND-IN: the tables and columns that EnvioWhatsApp's queries name, from GERAL and WEBMESSAGES,
-- in one SQLite file. BancoDados runs it when the file is new.
CREATE TABLE ComandaConfig (Operador INT NOT NULL DEFAULT 0, Chave VARCHAR(100) NOT NULL, Dado VARCHAR(500), DataAlt DATETIME, Usuario INT);
CREATE TABLE DeliveryConfig (Chave VARCHAR(100) NOT NULL, Dado VARCHAR(500));

CREATE TABLE Forcli (Codigo INT PRIMARY KEY, Nome VARCHAR(100), Fone VARCHAR(100), Endereco VARCHAR(100), NumeroEndereco VARCHAR(20),
    Bairro VARCHAR(100), EnderecoComplemento VARCHAR(100), Cidade VARCHAR(100), UF VARCHAR(2), CEP VARCHAR(10), AutorizaSMSFidelizacao BIT NOT NULL DEFAULT 0);
CREATE TABLE Contato (OrigemTabela VARCHAR(20), OrigemCodigo INT, DDD VARCHAR(5), Fone VARCHAR(20), DataAlt DATETIME);
CREATE TABLE Endereco (Codigo INT PRIMARY KEY, Endereco VARCHAR(100), NumeroEndereco VARCHAR(20), Bairro VARCHAR(100),
    EnderecoComplemento VARCHAR(100), Cidade VARCHAR(100), UF VARCHAR(2), CEP VARCHAR(10));
CREATE TABLE TouchTeleEntregaOpcoes (Codigo INT PRIMARY KEY, Nome VARCHAR(100), Valor FLOAT, Retirar BIT NOT NULL DEFAULT 0, AbrirQrCode BIT NOT NULL DEFAULT 0);

CREATE TABLE ComandaTeleEntrega (ComandaTeleEntrega FLOAT NOT NULL, Controle FLOAT NOT NULL, StatusPedido INT NOT NULL DEFAULT 0,
    Origem INT NOT NULL DEFAULT 0, MotivoRecusa VARCHAR(200) NOT NULL DEFAULT '', Nome VARCHAR(100), Cliente INT, Endereco INT NOT NULL DEFAULT 0,
    TeleEntrega INT, Entrega INT, FormaPgto INT, FreteGratis BIT, Observacao VARCHAR(500), ValorParaTroco FLOAT NOT NULL DEFAULT 0);
CREATE TABLE ComandaTeleEntregaDescontoAcrescimo (ControleTeleEntrega FLOAT NOT NULL, Tipo INT NOT NULL, Valor FLOAT NOT NULL);
CREATE TABLE ComandaVemBuscar (ComandaVemBuscar FLOAT NOT NULL, Controle FLOAT NOT NULL, StatusPedido INT, Nome VARCHAR(100), Cliente INT, Observacao VARCHAR(500));

CREATE TABLE Produto (Codigo INT PRIMARY KEY, Nome VARCHAR(100) NOT NULL);
CREATE TABLE Comanda (Controle FLOAT NOT NULL, Comanda FLOAT NOT NULL, Produto INT, Quantidade FLOAT NOT NULL, ValorUnitario FLOAT NOT NULL, Observacao VARCHAR(500) NOT NULL DEFAULT '');
CREATE TABLE ComandaRecusada (Controle FLOAT NOT NULL, Comanda FLOAT NOT NULL, Produto INT, Quantidade FLOAT NOT NULL, ValorUnitario FLOAT NOT NULL, Observacao VARCHAR(500) NOT NULL DEFAULT '');
CREATE TABLE ComandaCancelada (Controle FLOAT NOT NULL, Comanda FLOAT NOT NULL, Produto INT, Quantidade FLOAT NOT NULL, ValorUnitario FLOAT NOT NULL, Observacao VARCHAR(500) NOT NULL DEFAULT '');
CREATE TABLE ComandaHistorico (Controle FLOAT NOT NULL, Comanda FLOAT NOT NULL, Produto INT, Quantidade FLOAT NOT NULL, ValorUnitario FLOAT NOT NULL, Observacao VARCHAR(500) NOT NULL DEFAULT '');
CREATE TABLE TouchObservacao (Codigo INT PRIMARY KEY, Nome VARCHAR(100) NOT NULL);
CREATE TABLE ComandaItemObservacao (ControleComanda FLOAT NOT NULL, ObservacaoCodigo INT, Qtde FLOAT NOT NULL, ValorSomSub FLOAT NOT NULL, Tipo INT NOT NULL);

-- WEBMESSAGES
CREATE TABLE WhatsappConfig (URL VARCHAR(200), MultiSession BIT NOT NULL DEFAULT 0);
CREATE TABLE WhatsappUsers (UserID UNIQUEIDENTIFIER NOT NULL, Nome VARCHAR(50) NOT NULL, Senha VARCHAR(50) NOT NULL, Admin BIT NOT NULL DEFAULT 0);
