''' <summary>
''' Holds two independent Double values, TeleEntrega and VemBuscar, behind plain get/set properties,
''' with no validation or interaction between them.
''' </summary>
Public Class ComandaTipo
    Private _TeleEntrega As Double
    Private _VemBuscar As Double

    Public Property TeleEntrega() As Double
        Get
            Return _TeleEntrega
        End Get
        Set(ByVal value As Double)
            _TeleEntrega = value
        End Set
    End Property

    Public Property VemBuscar() As Double
        Get
            Return _VemBuscar
        End Get
        Set(ByVal value As Double)
            _VemBuscar = value
        End Set
    End Property
End Class
