' STAND-IN: the store's data service and the WhatsApp gateway, which can't be had here, in one small
' program for 127.0.0.1. See ServicoDados.vb and Gateway.vb.

Public Module Programa

    ''' <summary>
    ''' Servidor.exe portaServico arquivo.db portaGateway [dados.sql]
    ''' </summary>
    Public Sub Main(byArgumentos As String())
        If byArgumentos.Length < 3 Then
            Console.Error.WriteLine("Uso: Servidor.exe portaServico arquivo.db portaGateway [dados.sql]")
            Environment.Exit(1)
        End If

        Dim vBanco As New BancoDados(byArgumentos(1), If(byArgumentos.Length > 3, byArgumentos(3), ""))
        Iniciar(vBanco, CInt(byArgumentos(0)), CInt(byArgumentos(2)))
        Console.WriteLine("Serviço de dados em http://127.0.0.1:{0}/Servico.svc, gateway em http://127.0.0.1:{1}/, saída em {2}",
                          byArgumentos(0), byArgumentos(2), vBanco.CaixaDeSaida)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Starts both services on 127.0.0.1 over the same database.
    ''' </summary>
    Public Sub Iniciar(byBanco As BancoDados, byPortaServico As Integer, byPortaGateway As Integer)
        ServicoDados.Iniciar(byBanco, byPortaServico)
        Dim vGateway As New Gateway(byBanco, byPortaGateway)
    End Sub

End Module
