''' <summary>
''' Represents one add-on of an item, with a quantity, text, a unit value and a flag. Its total is
''' quantity times value, and ComandaItem adds that total into its per-unit price.
''' </summary>
Public Class ComandaItemAdicional
    Private _quantidade As Double
    Private _adicional As String
    Private _valor As Decimal
    ''' <summary>
    ''' Stored only. The total treats flagged and unflagged entries the same way.
    ''' </summary>
    Private _isSabor As Boolean

    Public Property GetSetQuantidade() As Double
        Get
            Return _quantidade
        End Get
        Set(ByVal value As Double)
            _quantidade = value
        End Set
    End Property

    Public Property GetSetAdicional() As String
        Get
            Return _adicional
        End Get
        Set(ByVal value As String)
            _adicional = value
        End Set
    End Property

    Public Property GetSetValor() As Decimal
        Get
            Return _valor
        End Get
        Set(ByVal value As Decimal)
            _valor = value
        End Set
    End Property

    Public ReadOnly Property GetSetValorTotal() As Decimal
        Get
            ' For example, 3 × 1.50 = 4.50. A zero quantity gives zero, so that entry drops out of
            ' the item total.
            Return _quantidade * _valor
        End Get
    End Property

    Public Property GetSetIsSabor() As Boolean
        Get
            Return _isSabor
        End Get
        Set(ByVal value As Boolean)
            _isSabor = value
        End Set
    End Property
End Class
