' The calling program's part for sending an order's status: Exemplo.exe urlServicoDados numComanda
Imports CentralDranolix.Net
Imports EnvioWhatsApp

Module Programa

    Sub Main(byArgumentos As String())
        Dim vCommander As New Commander With {.URL = byArgumentos(0)}
        Dim vResposta As ResponseBase = Enviar(New EnvioStatusPedido(CDbl(byArgumentos(1)), vCommander)).GetAwaiter().GetResult()
        Console.WriteLine("success: " & vResposta.success)
        Console.WriteLine("message: " & vResposta.message)
    End Sub

    Private Async Function Enviar(byEnvio As EnvioStatusPedido) As Task(Of ResponseBase)
        Return Await byEnvio.EnviarMensagem()
    End Function

End Module
