Imports System.Globalization
Imports System.Xml

Namespace Global.BLL

    ''' <summary>
    ''' Leitura dos pedidos do site. O documento que getOrder devolve é o XML descrito no README.
    ''' </summary>
    Public Class PedidoSite

        ''' <summary>
        ''' Token do web service da loja, em pedidos.ini ([WebService] Token).
        ''' </summary>
        Public Shared ReadOnly Property WebserviceToken As String
            Get
                ' The setting is read again on every access, since the getter keeps nothing
                ' between calls.
                Return Global.PedidoSiteServer.PedidoSiteServerMódulo.Fu_le_Meuini("WebService", "Token", 100)
            End Get
        End Property

        ''' <summary>
        ''' Monta o pedido a partir da resposta de getOrder. Resposta vazia é pedido não encontrado
        ''' (Nothing). O frete vira um item "Frete" de qte 1, e Parcelas é no mínimo 1.
        ''' </summary>
        Public Function LerXML(ByVal xml As String) As Model.Pedido
            ' Trim also turns Nothing into an empty string, so a Nothing or whitespace-only
            ' response also returns Nothing, and the caller must check for it.
            If Trim(xml) = "" Then Return Nothing

            Dim documento As New XmlDocument
            ' Malformed XML makes LoadXml throw an XmlException, which this method does not catch.
            documento.LoadXml(xml)
            Dim raiz As XmlElement = documento.DocumentElement
            Dim pedido As New Model.Pedido

            ' The order number and date are required: a missing or empty element gives an empty
            ' string, which CInt and Date.Parse both reject with an exception.
            pedido.número = CInt(Campo(raiz, "numero"))
            pedido.data = Date.Parse(Campo(raiz, "data"), CultureInfo.InvariantCulture)
            pedido.hora = Campo(raiz, "hora")
            pedido.Situação = Campo(raiz, "situacao")
            pedido.Pagto = Campo(raiz, "pagamento")
            pedido.TipoPagamento = Campo(raiz, "tipoPagamento")
            ' Valor gives a Decimal that CInt rounds to a whole number, and Math.Max lifts
            ' anything below 1: a missing parcelas gives 0 and becomes 1, while "3" stays 3.
            pedido.Parcelas = Math.Max(1, CInt(Valor(raiz, "parcelas")))
            pedido.TotalDoPedido = Valor(raiz, "total")
            pedido.Anotações = Campo(raiz, "anotacoes")
            pedido.obs = Campo(raiz, "obs")
            pedido.EtiquetaCorreio = Campo(raiz, "etiquetaCorreio")

            pedido.nome = Campo(raiz, "cliente/nome")
            pedido.email = Campo(raiz, "cliente/email")
            pedido.Fone1 = Campo(raiz, "cliente/fone1")
            pedido.Fone2 = Campo(raiz, "cliente/fone2")
            ' ModelCliente and ModelEndereço are created along with each Pedido, so their fields
            ' can be set here without a Nothing check.
            pedido.ModelCliente.RazaoSocial = pedido.nome
            pedido.ModelCliente.Email = pedido.email
            pedido.ModelCliente.CgcCpf = Campo(raiz, "cliente/cpfCnpj")
            pedido.ModelCliente.Pessoa = Campo(raiz, "cliente/pessoa")
            pedido.ModelCliente.Rg_inscr = Campo(raiz, "cliente/rg")

            pedido.ModelEndereço.Rua = Campo(raiz, "cliente/endereco/rua")
            pedido.ModelEndereço.Numero = Campo(raiz, "cliente/endereco/numero")
            pedido.ModelEndereço.Complemento = Campo(raiz, "cliente/endereco/complemento")
            pedido.ModelEndereço.Bairro = Campo(raiz, "cliente/endereco/bairro")
            pedido.ModelEndereço.Cidade = Campo(raiz, "cliente/endereco/cidade")
            pedido.ModelEndereço.CEP = Campo(raiz, "cliente/endereco/cep")
            pedido.ModelEndereço.Estado = Campo(raiz, "cliente/endereco/estado")

            pedido.NomeEntrega = Campo(raiz, "entrega/nome")
            pedido.RuaEntrega = Campo(raiz, "entrega/rua")
            pedido.NumeroEntrega = Campo(raiz, "entrega/numero")
            pedido.ComplementoEntrega = Campo(raiz, "entrega/complemento")
            pedido.BairroEntrega = Campo(raiz, "entrega/bairro")
            pedido.CidadeEntrega = Campo(raiz, "entrega/cidade")
            pedido.CepEntrega = Campo(raiz, "entrega/cep")
            pedido.EstadoEntrega = Campo(raiz, "entrega/estado")

            ' The path is relative to the root, so only item elements inside a top-level itens
            ' element count; with none, the order has no product lines.
            For Each no As XmlNode In raiz.SelectNodes("itens/item")
                Dim item As New Model.ItensDoPedido
                item.número = pedido.número
                ' Lines are numbered from 1 in document order, so three items get 1, 2 and 3, and
                ' a freight line added below gets 4.
                item.lançamento = pedido.ModelItensDoPedido.Count + 1
                item.produto = Campo(no, "codigo")
                item.Descrição = Campo(no, "descricao")
                item.qte = Valor(no, "qte")
                item.valor = Valor(no, "valor")
                pedido.ModelItensDoPedido.Add(item)
            Next

            ' Only a positive freight adds a line; a zero, missing or negative value adds none.
            ' AtualizarEstoque skips the line by its exact Descrição "Frete".
            If Valor(raiz, "frete") > 0 Then
                Dim frete As New Model.ItensDoPedido
                frete.número = pedido.número
                frete.lançamento = pedido.ModelItensDoPedido.Count + 1
                frete.produto = ""
                frete.Descrição = "Frete"
                frete.qte = 1
                frete.valor = Valor(raiz, "frete")
                pedido.ModelItensDoPedido.Add(frete)
            End If

            Return pedido
        End Function

        ''' <summary>
        ''' Takes the first node that matches the relative XPath and trims the text of all its
        ''' descendants; a missing node and an empty one both give an empty string.
        ''' </summary>
        Private Shared Function Campo(ByVal no As XmlNode, ByVal caminho As String) As String
            Dim achado As XmlNode = no.SelectSingleNode(caminho)
            If achado Is Nothing Then Return ""
            Return Trim(achado.InnerText)
        End Function

        ''' <summary>
        ''' Números do documento usam ponto decimal (12.50); campo ausente ou vazio vale 0.
        ''' </summary>
        Private Shared Function Valor(ByVal no As XmlNode, ByVal caminho As String) As Decimal
            Dim texto As String = Campo(no, caminho)
            If texto = "" Then Return 0
            ' Non-numeric text throws a FormatException. Because the invariant culture reads the
            ' comma as a group separator, "12,50" parses as 1250, not 12.5.
            Return Decimal.Parse(texto, CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
