Imports System.Globalization

Public Class ComandaTestes

    <Fact>
    Public Sub ValorTotal_SomaAdicionaisPorUnidadeEDescontoNegativo()
        ' pt-BR makes ToMoneyFormat use a dot for thousands and a comma for decimals, which is
        ' what the last two asserts expect.
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("pt-BR")
        Dim vItem As New ComandaItem With {.GetSetQuantidade = 2, .GetSetValor = 30D,
            .GetSetAdicionalItem = New List(Of ComandaItemAdicional) From {
                New ComandaItemAdicional With {.GetSetQuantidade = 1, .GetSetValor = 5D, .GetSetIsSabor = True},
                New ComandaItemAdicional With {.GetSetQuantidade = 3, .GetSetValor = 2.5D}}}
        Dim vComanda As New Comanda With {.GetSetItensComanda = New List(Of ComandaItem) From {vItem},
                                          .GetSetValorProdutos = vItem.GetSetValorTotal, .GetSetValorFrete = 8D,
                                          .GetSetValorCondPgto = -10D, .GetSetValorValeCredito = -1.25D}

        ' Additionals are priced per unit of the item, and the flavor one counts too: 2 × (30 + 1
        ' × 5 + 3 × 2.5) = 2 × 42.5 = 85.
        Assert.Equal(85D, vItem.GetSetValorTotal)
        ' Discount and voucher are stored as negative values and simply added: 85 + 8 − 10 − 1.25
        ' = 81.75.
        Assert.Equal(81.75D, vComanda.GetSetValorTotal)
        Assert.Equal("R$ 1.234,50", 1234.5D.ToMoneyFormat())
        Assert.Equal("R$ 0,00", 0D.ToMoneyFormat())
    End Sub

End Class
