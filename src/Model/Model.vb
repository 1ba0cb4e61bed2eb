Namespace Global.Model

    ''' <summary>
    ''' Pedido lido do site (getOrder, BLL.PedidoSite.LerXML): cabeçalho, cliente, endereços e itens.
    ''' </summary>
    Public Class Pedido
        ''' <summary>
        ''' LerXML copies this into número of every line it builds, so the header and its lines
        ''' share the order number.
        ''' </summary>
        Public Property número As Integer
        Public Property lançamento As Integer
        Public Property produto As String
        Public Property Descrição As String
        Public Property referência As String
        ''' <summary>
        ''' LerXML never sets vendedor, so it stays 0 unless the caller assigns it before
        ''' AtualizarEstoque writes it to the movimento row.
        ''' </summary>
        Public Property vendedor As Integer
        Public Property custo As Decimal
        Public Property data As Date
        ''' <summary>
        ''' Kept as the text sent by the site, separate from data; AtualizarEstoque writes it
        ''' unchanged into the movimento Hora column.
        ''' </summary>
        Public Property hora As String
        Public Property Situação As String
        Public Property Pagto As String
        Public Property TipoPagamento As String
        Public Property Parcelas As Integer
        ''' <summary>
        ''' Taken as sent by the site; LerXML does not recompute it from the lines.
        ''' </summary>
        Public Property TotalDoPedido As Decimal
        Public Property desconto As Decimal
        Public Property Operação As String
        Public Property Transporte As String
        Public Property Condição As String
        Public Property Anotações As String
        ''' <summary>
        ''' Defaults to an empty string, which LerXML replaces with the obs text, or with an empty
        ''' string when the element is missing.
        ''' </summary>
        Public Property obs As String = ""
        Public Property SeuPedido As String
        Public Property flag As String
        Public Property PerIcms As Decimal
        Public Property ValIcms As Decimal
        Public Property PerIpi As Decimal
        Public Property ValIpi As Decimal
        Public Property DatadeEntrega As Date
        Public Property DataAlteração As Date
        Public Property Requisição As String
        Public Property EtiquetaCorreio As String
        Public Property Lote As String
        Public Property EstoqueGarmevio As Decimal
        Public Property nome As String
        Public Property email As String
        Public Property Fone1 As String
        Public Property Fone2 As String
        Public Property EndEntrega As String = ""
        Public Property NomeEntrega As String
        Public Property RgEntrega As String
        Public Property CPFEntrega As String
        Public Property RuaEntrega As String
        Public Property NumeroEntrega As String
        Public Property ComplementoEntrega As String
        Public Property BairroEntrega As String
        Public Property CidadeEntrega As String
        Public Property CepEntrega As String
        Public Property EstadoEntrega As String
        ''' <summary>
        ''' Each Pedido starts with its own empty Clientes; its CodigoCliente stays 0 until
        ''' assigned, and AtualizarEstoque sends it as CliFor.
        ''' </summary>
        Public Property ModelCliente As New Clientes
        Public Property ModelEndereço As New Enderecos
        ''' <summary>
        ''' List order follows lançamento, with any freight line last.
        ''' </summary>
        Public Property ModelItensDoPedido As New List(Of ItensDoPedido)
    End Class

    ''' <summary>
    ''' One order line; the freight line that LerXML adds has an empty produto, qte 1 and Descrição
    ''' "Frete".
    ''' </summary>
    Public Class ItensDoPedido
        Public Property número As Integer
        Public Property lançamento As Integer
        Public Property produto As String
        Public Property CodBarras As String
        Public Property Descrição As String
        ''' <summary>
        ''' Decimal, so fractional quantities survive; AtualizarEstoque adds it to produtos.saídas
        ''' and subtracts it from EstoqueGarmevio.
        ''' </summary>
        Public Property qte As Decimal
        Public Property valor As Decimal
        Public Property NCM As String
        Public Property CEST As String
        Public Property CST As String
        Public Property Peso As Decimal
        ''' <summary>
        ''' Stock before the sale; AtualizarEstoque computes the store stock as this minus qte,
        ''' clamped at 0. LerXML leaves it at 0.
        ''' </summary>
        Public Property EstoqueGarmevio As Decimal
        Public Property EstoqueFalta As Decimal
        Public Property Linha As String
        Public Property Setor As String
        Public Property Marca As String
        Public Property NomeLocal As String
    End Class

    ''' <summary>
    ''' ConsultarPorCgcCpf fills only CodigoCliente, RazaoSocial and Email; LerXML fills
    ''' RazaoSocial, Email, CgcCpf, Pessoa and Rg_inscr.
    ''' </summary>
    Public Class Clientes
        Public Property CodigoCliente As Integer
        Public Property RazaoSocial As String
        Public Property Pessoa As String
        Public Property CgcCpf As String
        Public Property Rg_inscr As String
        Public Property classificação As String
        Public Property sexo As String
        Public Property nascto As String
        ''' <summary>
        ''' Starts as an empty string, while the other text properties of this class start as
        ''' Nothing.
        ''' </summary>
        Public Property anotações As String = ""
        Public Property Cadastro As Date
        Public Property seguimento As String
        Public Property Situação As String
        Public Property Representante As Integer
        Public Property Sobrenome As String
        Public Property profissão As String
        Public Property UltCompra As String
        Public Property Email As String
        Public Property Regiao As String
        Public Property LimiteCredito As Decimal
        Public Property correspondência As String
        Public Property emailnfe As String
        Public Property suframa As String
    End Class

    ''' <summary>
    ''' Endereço residencial do cliente (enderecos, codigo 1).
    ''' </summary>
    Public Class Enderecos
        Public Property Rua As String
        Public Property Numero As String
        Public Property Complemento As String
        Public Property Bairro As String
        Public Property Cidade As String
        Public Property CEP As String
        Public Property Estado As String
    End Class

    ''' <summary>
    ''' Has no members, and is a separate type from BLL.BLL.Movimento.
    ''' </summary>
    Public Class Movimento
    End Class

End Namespace
