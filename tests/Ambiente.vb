Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports CentralDranolix.Net
Imports Servidor

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The stand-in server of stubs/, started once for all tests on free ports of 127.0.0.1 over a new
''' database, and the rows that most tests need.
''' </summary>
Public Module Ambiente
    Public ReadOnly glBanco As New BancoDados(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db"))
    Public ReadOnly glPortaServico As Integer = PortaLivre()
    Public ReadOnly glURLGateway As New Uri("http://127.0.0.1:" & PortaLivre() & "/")
    Public Const PIX As String = "pix@loja.com.br"

    Sub New()
        CultureInfo.DefaultThreadCurrentCulture = New CultureInfo("pt-BR")
        Programa.Iniciar(glBanco, glPortaServico, glURLGateway.Port)
    End Sub

    Private Function PortaLivre() As Integer
        Dim vListener As New TcpListener(IPAddress.Loopback, 0)
        vListener.Start()
        PortaLivre = CType(vListener.LocalEndpoint, IPEndPoint).Port
        vListener.Stop()
    End Function

    Public Function NovoCommander() As Commander
        Return New Commander With {.URL = "http://127.0.0.1:" & glPortaServico}
    End Function

    ''' <summary>
    ''' Empties every table and the outbox, then writes the settings: API on, the PIX key, the
    ''' delivery site, the gateway and its users COMANDA and GERAL.
    ''' </summary>
    Public Sub Configurar()
        For Each vTabela As DataRow In glBanco.Consultar("SELECT name FROM sqlite_master WHERE type = 'table'", "").Rows
            glBanco.Executar("DELETE FROM " & vTabela(0))
        Next
        File.Delete(glBanco.CaixaDeSaida)
        glBanco.Executar("INSERT INTO ComandaConfig (Operador, Chave, Dado) VALUES (0, ?, ?), (0, ?, ?)", "PC_utilizar_API_WhatsApp", "1", "PC_chavePixEnvioMensagemWhats", PIX)
        glBanco.Executar("INSERT INTO DeliveryConfig (Chave, Dado) VALUES (?, ?)", "DeliveryLinkSite", "https://delivery.loja.com.br")
        glBanco.Executar("INSERT INTO WhatsappConfig (URL, MultiSession) VALUES (?, 1)", glURLGateway.ToString())
        glBanco.Executar("INSERT INTO WhatsappUsers (UserID, Nome, Senha, Admin) VALUES (?, ?, ?, 0), (?, ?, ?, 0)",
                         Guid.NewGuid(), "COMANDA", "senha1", Guid.NewGuid(), "GERAL", "senha2")
    End Sub

    Public Function Saida() As String
        Return If(File.Exists(glBanco.CaixaDeSaida), File.ReadAllText(glBanco.CaixaDeSaida), "")
    End Function
End Module
