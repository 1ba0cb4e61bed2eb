Imports System.IO
Imports Xunit

Public Class LerXMLTeste

    <Fact>
    Public Sub PedidoDoSiteViraPedidoComItensFreteClienteEnderecosEParcelas()
        ' LerXML parses the sample XML text directly, without a database or the window.
        Dim pedido As Model.Pedido = New BLL.PedidoSite().LerXML(File.ReadAllText(Path.Combine(Ambiente.Programa, "pedidos", "1001.xml")))

        Assert.Equal(1001, pedido.número)
        Assert.Equal(New Date(2026, 12, 14), pedido.data)
        Assert.Equal("PAGO", pedido.Situação)
        Assert.Equal(2, pedido.Parcelas)
        Assert.Equal(50.8D, pedido.TotalDoPedido)
        Assert.Equal("12345678909", pedido.ModelCliente.CgcCpf)
        Assert.Equal("Maria da Silva", pedido.ModelCliente.RazaoSocial)
        ' The second phone is kept in its own field, apart from the customer record.
        Assert.Equal("21987654321", pedido.Fone2)
        Assert.Equal("Niterói", pedido.ModelEndereço.Cidade)
        ' The customer's city and the delivery city are kept apart.
        Assert.Equal("Rio de Janeiro", pedido.CidadeEntrega)
        ' Freight becomes a second item with description Frete, quantity 1 and value 15 after the
        ' product line.
        Assert.Equal(2, pedido.ModelItensDoPedido.Count)
        Assert.Equal("7891000100103", pedido.ModelItensDoPedido(0).produto)
        Assert.Equal(2D, pedido.ModelItensDoPedido(0).qte)
        Assert.Equal(18.9D, pedido.ModelItensDoPedido(0).valor)
        Assert.Equal("Frete", pedido.ModelItensDoPedido(1).Descrição)
        Assert.Equal(1D, pedido.ModelItensDoPedido(1).qte)
        Assert.Equal(15D, pedido.ModelItensDoPedido(1).valor)
    End Sub

    <Fact>
    Public Sub RespostaVaziaNaoEPedidoESemFreteNemParcelasFicaUmaParcela()
        ' An empty response gives Nothing rather than a pedido.
        Assert.Null(New BLL.PedidoSite().LerXML(""))

        ' Minimal XML with no installments, items or freight: Parcelas defaults to 1 and the item
        ' list stays empty.
        Dim pedido As Model.Pedido = New BLL.PedidoSite().LerXML("<pedido><numero>7</numero><data>2026-12-01</data><total>10</total></pedido>")
        Assert.Equal(1, pedido.Parcelas)
        Assert.Empty(pedido.ModelItensDoPedido)
    End Sub

End Class
