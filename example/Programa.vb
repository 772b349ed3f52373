' The calling program's part for sending an order's status: Exemplo.exe urlServicoDados numComanda
Imports CentralDranolix.Net
Imports EnvioWhatsApp

Module Programa

    Sub Main(byArgumentos As String())
        Dim vCommander As New Commander With {.URL = byArgumentos(0)}
        Dim vResposta As ResponseBase = New EnvioStatusPedido(CDbl(byArgumentos(1)), vCommander).EnviarMensagem().GetAwaiter().GetResult()
        Console.WriteLine("success: " & vResposta.success)
        Console.WriteLine("message: " & vResposta.message)
    End Sub

End Module
