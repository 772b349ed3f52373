''' <summary>
''' Represents one order line: a quantity, product text, a unit value, notes and a list of
''' ComandaItemAdicional. Its read-only total adds each add-on's own total to the unit value and
''' multiplies the result by the quantity.
''' </summary>
Public Class ComandaItem
    Private _controle As Double
    Private _quantidade As Double
    Private _produto As String
    Private _valor As Decimal
    Private _observacao As String
    ''' <summary>
    ''' Starts as Nothing. GetSetValorTotal calls Sum on it, so reading the total before a list is
    ''' assigned throws. An empty list adds nothing.
    ''' </summary>
    Private _adicionaisItens As List(Of ComandaItemAdicional)

    Public Property GetSetControle() As Double
        Get
            Return _controle
        End Get
        Set(ByVal value As Double)
            _controle = value
        End Set
    End Property

    Public Property GetSetQuantidade() As Double
        Get
            Return _quantidade
        End Get
        Set(ByVal value As Double)
            _quantidade = value
        End Set
    End Property

    Public Property GetSetProduto() As String
        Get
            Return _produto
        End Get
        Set(ByVal value As String)
            _produto = value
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
            ' Add-ons are priced per unit of the item. For example, quantity 2, value 30.00 and
            ' add-ons totalling 5.00 give 2 × 35.00 = 70.00.
            Return _quantidade * (_valor + _adicionaisItens.Sum(Function(x) x.GetSetValorTotal))
        End Get
    End Property

    Public Property GetSetAdicionalItem() As List(Of ComandaItemAdicional)
        Get
            Return _adicionaisItens
        End Get
        Set(ByVal value As List(Of ComandaItemAdicional))
            _adicionaisItens = value
        End Set
    End Property

    Public Property GetSetObservacao() As String
        Get
            Return _observacao
        End Get
        Set(ByVal value As String)
            _observacao = value
        End Set
    End Property
End Class
