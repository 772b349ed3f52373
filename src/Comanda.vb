''' <summary>
''' Holds one order's data in private fields exposed through plain get/set properties, with no
''' validation and no constructor. Its only logic is GetSetValorTotal, which adds four stored
''' Decimal amounts. Products value, freight, payment-condition value and vale-credito are each set
''' on their own; none of them is derived from the item list. The GetSetFreteGratis flag and
''' GetSetValorParaTroco are stored only and never enter the total. ComandaItem and
''' ComandaItemAdicional compute their own totals separately.
''' </summary>
Public Class Comanda
    ''' <summary>
    ''' Identifiers are held as Double, so whole numbers stay exact only up to 2^53.
    ''' </summary>
    Private _numComanda As Double
    Private _controle As Double
    Private _tipoEntrega As Enums.TipoEntrega
    Private _origemComanda As Enums.OrigemPedido
    Private _status As Enums.StatusPedido
    Private _telefone As String
    Private _nome As String
    ''' <summary>
    ''' Nothing keeps this in step with the items' totals, so callers must update it whenever the
    ''' item list changes.
    ''' </summary>
    Private _valorProdutos As Decimal
    Private _valorFrete As Decimal
    Private _valorCondPgto As Decimal
    Private _valorValeCredito As Decimal
    Private _endereco As String
    ''' <summary>
    ''' Starts as Nothing because there is no constructor. A list must be assigned before any item
    ''' is added.
    ''' </summary>
    Private _itensComanda As List(Of ComandaItem)
    ''' <summary>
    ''' This flag does not zero _valorFrete or change the total, so callers must clear the freight
    ''' value themselves.
    ''' </summary>
    Private _freteGratis As Boolean
    Private _formaPgto As String
    Private _enviarLinkPix As Boolean
    Private _motivoRecusa As String
    Private _observacao As String
    Private _clienteAutorizaEnvio As Boolean
    ''' <summary>
    ''' Kept apart from the amounts summed in GetSetValorTotal, so it never changes the order total.
    ''' </summary>
    Private _valorParaTroco As Decimal

    Public Property GetSetNumComanda() As Double
        Get
            Return _numComanda
        End Get
        Set(ByVal value As Double)
            _numComanda = value
        End Set
    End Property

    Public Property GetSetControle() As Double
        Get
            Return _controle
        End Get
        Set(ByVal value As Double)
            _controle = value
        End Set
    End Property

    Public Property GetSetTipoEntrega() As Enums.TipoEntrega
        Get
            Return _tipoEntrega
        End Get
        Set(ByVal value As Enums.TipoEntrega)
            _tipoEntrega = value
        End Set
    End Property

    Public Property GetSetOrigemComanda() As Enums.OrigemPedido
        Get
            Return _origemComanda
        End Get
        Set(ByVal value As Enums.OrigemPedido)
            _origemComanda = value
        End Set
    End Property

    Public Property GetSetStatus() As Enums.StatusPedido
        Get
            Return _status
        End Get
        Set(ByVal value As Enums.StatusPedido)
            _status = value
        End Set
    End Property

    Public Property GetSetTelefone() As String
        Get
            Return _telefone
        End Get
        Set(ByVal value As String)
            _telefone = value
        End Set
    End Property

    Public Property GetSetNome() As String
        Get
            Return _nome
        End Get
        Set(ByVal value As String)
            _nome = value
        End Set
    End Property

    Public Property GetSetValorProdutos() As Decimal
        Get
            Return _valorProdutos
        End Get
        Set(ByVal value As Decimal)
            _valorProdutos = value
        End Set
    End Property

    ''' <summary>
    ''' Each amount is added with its stored sign, so a discount or credit only lowers the total if
    ''' it is stored as a negative value. For example, products 50.00, freight 8.00, payment
    ''' condition -2.50 and vale-credito 0 give 55.50. The property is read-only despite its name. A
    ''' Decimal overflow in the sum throws OverflowException.
    ''' </summary>
    Public ReadOnly Property GetSetValorTotal() As Decimal
        Get
            Return _valorProdutos + _valorFrete + _valorCondPgto + _valorValeCredito
        End Get
    End Property

    Public Property GetSetValorCondPgto() As Decimal
        Get
            Return _valorCondPgto
        End Get
        Set(ByVal value As Decimal)
            _valorCondPgto = value
        End Set
    End Property

    Public Property GetSetValorFrete() As Decimal
        Get
            Return _valorFrete
        End Get
        Set(ByVal value As Decimal)
            _valorFrete = value
        End Set
    End Property

    Public Property GetSetValorValeCredito() As Decimal
        Get
            Return _valorValeCredito
        End Get
        Set(ByVal value As Decimal)
            _valorValeCredito = value
        End Set
    End Property

    Public Property GetSetEndereco() As String
        Get
            Return _endereco
        End Get
        Set(ByVal value As String)
            _endereco = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the same list reference, so adding to or removing from it changes this
    ''' order's items directly.
    ''' </summary>
    Public Property GetSetItensComanda() As List(Of ComandaItem)
        Get
            Return _itensComanda
        End Get
        Set(ByVal value As List(Of ComandaItem))
            _itensComanda = value
        End Set
    End Property

    Public Property GetSetFreteGratis() As Boolean
        Get
            Return _freteGratis
        End Get
        Set(ByVal value As Boolean)
            _freteGratis = value
        End Set
    End Property

    Public Property GetSetFormaPgto() As String
        Get
            Return _formaPgto
        End Get
        Set(ByVal value As String)
            _formaPgto = value
        End Set
    End Property

    Public Property GetSetEnviarLinkPix() As Boolean
        Get
            Return _enviarLinkPix
        End Get
        Set(ByVal value As Boolean)
            _enviarLinkPix = value
        End Set
    End Property

    Public Property GetSetMotivoRecusa() As String
        Get
            Return _motivoRecusa
        End Get
        Set(ByVal value As String)
            _motivoRecusa = value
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

    Public Property GetSetClienteAutorizaEnvio() As Boolean
        Get
            Return _clienteAutorizaEnvio
        End Get
        Set(ByVal value As Boolean)
            _clienteAutorizaEnvio = value
        End Set
    End Property

    Public Property GetSetValorParaTroco() As Decimal
        Get
            Return _valorParaTroco
        End Get
        Set(ByVal value As Decimal)
            _valorParaTroco = value
        End Set
    End Property
End Class
