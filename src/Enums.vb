''' <summary>
''' Codes stored by the store's database. A Module, so the enums resolve both as Enums.StatusPedido
''' and unqualified.
''' </summary>
Public Module Enums

    ''' <summary>
    ''' The queries give 1 for pickup.
    ''' </summary>
    Public Enum TipoEntrega
        TeleEntrega = 0
    End Enum

    Public Enum OrigemPedido
        ComandaTouch = 0
        ComandaDelivery = 1
    End Enum

    ''' <summary>
    ''' 0, the pickup default, has no name and gets the unknown-status answer.
    ''' </summary>
    Public Enum StatusPedido
        Confirmado = 1
        EmProducao = 2
        AguardandoRetirada = 3
        SaiuEntrega = 4
        Recusado = 5
        Cancelado = 6
    End Enum

End Module
