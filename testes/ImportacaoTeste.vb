Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Runs the window against orders published on the test servers, then checks what ends up in the
''' emp01 database, the print output and the mailed subjects.
''' </summary>
Public Class ImportacaoTeste
    Inherits Ambiente

    Public Sub New(ByVal servidores As Servidores)
        MyBase.New(servidores)
    End Sub

    <Fact>
    Public Sub PedidoPagoDeClienteEProdutoNovosEGravadoComParcelasEImpresso()
        ' Publishes order 1001 built from the 1001 template, applying each pair of strings as a
        ' replacement: two installments become three, and the delivery city and state change to SP
        ' so that the customer and delivery addresses differ.
        PedidoNaLoja(1001, 1001, "<parcelas>2</parcelas>", "<parcelas>3</parcelas>",
                     "<cidade>Rio de Janeiro</cidade>", "<cidade>São Paulo</cidade>", "<estado>RJ</estado>" & vbLf & "  </entrega>", "<estado>SP</estado>" & vbLf & "  </entrega>")
        ' Tax data is looked up by the product description; the assertion on produtos expects ncm
        ' copied as is and cest with its dots removed, so 17.096.00 becomes 1709600.
        Executar("emp01", "insert into produtosSite (Descrição, ncm, cest, cst) values ('CAFE TORRADO E MOIDO 500g', '09012100', '17.096.00', '000')")

        NaJanela(
            Sub(janela)
                Assert.True(Esperar(Function() janela.mensagens.Text.Contains("Pedido Concluído - 1001")))
                Assert.Equal("1001", janela.PedidoLojComm.Text)
                Assert.Equal(1001L, janela.DataGridView1.Rows(0).Cells(0).Value)
                Assert.True(Impresso("1001 0-Servidor"))
            End Sub)

        ' Status starts at 1000, as the other tests show, and advances to the imported order
        ' number.
        Assert.Equal(1001L, Valor("select PedidoVenda from status"))
        Assert.Equal({"1|MARIA DA SILVA|maria.silva@exemplo.com.br"}, Linhas("select codigoCliente, RazaoSocial, Email from clientes where CgcCpf = '12345678909'"))
        ' Code 1 is the customer's own address and code 2 is the delivery address, each with the
        ' municipality code of its city.
        Assert.Equal({"1|Rua Gavião Peixoto|Niterói|3303302", "2|Avenida Rio Branco|São Paulo|3550308"},
                     Linhas("select codigo, rua, cidade, codmunicípio from enderecos where codcli = 1 order by codigo"))
        ' Phones are stored as digits only, the customer phone first and the second phone after
        ' it.
        Assert.Equal({"1|2126101234", "2|21987654321"}, Linhas("select codigo, telefone from telefones where codcli = 1 order by codigo"))
        Assert.Equal({"00001|7891000100103|09012100|1709600|0,242|0,5"}, Linhas("select estoque_codigo, estoque_codbarras, ncm, cest, tributo, estoque_pesoliq from produtos"))
        Assert.Equal({"0||2|50,80|2,00|1|00", "1|00001|2|18,90|0|1|00", "2||1|15,00|0|1|00", "3|99999|1|0|2,00|1|00"},
                     Linhas("select lançamento, produto, qte, valor, desconto, cliente, statuspedido from pedidos where número = 1001 order by lançamento"))
        ' 50,80 em três: a última parcela leva o centavo que sobra.
        Assert.Equal({"1001|1|16,93", "1001|1|16,93", "1001|1|16,94"}, Linhas("select NumeroTitulo, IdCliente, Valor from recebimento"))
    End Sub

    <Fact>
    Public Sub PedidoQueNaoEstaNoSiteContinuaSendoProcurado()
        NaJanela(
            Sub(janela)
                ' Requiring the message at least twice shows that the timer keeps polling for the
                ' same missing order instead of stopping.
                Assert.True(Esperar(Function() Regex.Matches(janela.mensagens.Text, "Pedido: 1001, Não Encontrado no Site").Count >= 2))
                Assert.True(janela.Timer1.Enabled)
            End Sub)

        ' The number in status stays at 1000, so the same order is asked for again on the next
        ' poll.
        Assert.Equal(1000L, Valor("select PedidoVenda from status"))
    End Sub

    <Fact>
    Public Sub PedidoQueJaEstaEmPedidosNaoEGravadoDeNovoNemImpresso()
        ' A header row already present for 1001 makes the import treat the order as a duplicate.
        Executar("emp01", "insert into pedidos (número, lançamento, statuspedido) values (1001, 0, '00')")
        PedidoNaLoja(1001, 1001)

        NaJanela(
            Sub(janela)
                Assert.True(Esperar(Function() janela.mensagens.Text.Contains("Pedido Concluído - 1001")))
                Assert.Contains("Pedido: 1001, Já Consta No banco de Dados Garmevio", janela.mensagens.Text)
                Assert.DoesNotContain("Imprimindo Pedido: 1001.", janela.mensagens.Text)
            End Sub)

        ' Only the seeded row remains and no receivables are created, yet status still moves to
        ' 1001 so that polling goes on to the next order.
        Assert.Equal(1L, Valor("select count(*) from pedidos"))
        Assert.Equal(0L, Valor("select count(*) from recebimento"))
        Assert.Equal(1001L, Valor("select PedidoVenda from status"))
    End Sub

    <Fact>
    Public Sub ClienteJaCadastradoComCnpjComMascaraEAtualizadoSemDuplicar()
        ' With status at 1001, the next order read is 1002; customer 7 has a masked CNPJ, two
        ' addresses and one phone that the import must reuse.
        Executar("emp01", "update status set PedidoVenda = 1001;" &
            "insert into clientes (codigoCliente, RazaoSocial, CgcCpf, Email) values (7, 'BOA VISTA', '12.345.678/0001-95', 'antigo@boavista.com.br');" &
            "insert into enderecos (codcli, codigo, rua, numero) values (7, 1, 'Rua das Flores', '10'), (7, 2, 'Rua das Flores', '10');" &
            "insert into telefones (codcli, codigo, telefone) values (7, 1, '2100000000')")
        ' Adds a cep line to both address blocks of the 1002 template and moves the delivery to
        ' SP.
        PedidoNaLoja(1002, 1002, "<cidade>Rio de Janeiro</cidade>" & vbLf & "    <cep>20010-000</cep>" & vbLf & "    <estado>RJ</estado>" & vbLf & "  </entrega>",
                     "<cidade>São Paulo</cidade>" & vbLf & "    <cep>20010-000</cep>" & vbLf & "    <estado>SP</estado>" & vbLf & "  </entrega>")

        NaJanela(Sub(janela) Assert.True(Esperar(Function() janela.mensagens.Text.Contains("Pedido Concluído - 1002"))))

        ' The masked CNPJ is still matched: there is one row with code 7, and its name and e-mail
        ' are overwritten from the order.
        Assert.Equal({"7|MERCADO BOA VISTA LTDA|compras@boavista.com.br"}, Linhas("select codigoCliente, RazaoSocial, Email from clientes"))
        ' Addresses 1 and 2 are updated in place rather than appended, each taking number 100 and
        ' the municipality code of its own city.
        Assert.Equal({"1|100|3304557", "2|100|3550308"}, Linhas("select codigo, numero, codmunicípio from enderecos where codcli = 7 order by codigo"))
        ' Phone 1 is replaced and no second phone is added.
        Assert.Equal({"1|2122220000"}, Linhas("select codigo, telefone from telefones where codcli = 7"))
        Assert.Equal(7L, Valor("select cliente from pedidos where número = 1002 and lançamento = 0"))
    End Sub

    <Fact>
    Public Sub PedidoCanceladoNaoEGravadoMasONumeroAvanca()
        ' With status at 1002, the next order is 1003, published from the 1003 template, whose
        ' status is cancelled per the test name.
        Executar("emp01", "update status set PedidoVenda = 1002")
        PedidoNaLoja(1003, 1003)

        NaJanela(Sub(janela) Assert.True(Esperar(Function() janela.mensagens.Text.Contains("Pedido Concluído - 1003"))))

        ' The cancelled order leaves no rows, but the number still advances so that it is not read
        ' again.
        Assert.Equal(0L, Valor("select count(*) from pedidos"))
        Assert.Equal(1003L, Valor("select PedidoVenda from status"))
    End Sub

    <Fact>
    Public Sub EmManutencaoParaDeMonitorarSemLerPedidos()
        ' The maintenance flag in the ini file stops monitoring at its first check, before any
        ' order is read.
        EscreverIni("Manutencao=S")
        PedidoNaLoja(1001, 1001)

        NaJanela(
            Sub(janela)
                Assert.True(Esperar(Function() janela.mensagens.Text.Contains("Monitoramento Interrompido, Para manutenção.")))
                Assert.False(janela.Timer1.Enabled)
                ' Monitorar is left enabled so that monitoring can be resumed by hand.
                Assert.True(janela.Monitorar.Enabled)
            End Sub)

        Assert.Equal(0L, Valor("select count(*) from pedidos"))
        Assert.Equal(1000L, Valor("select PedidoVenda from status"))
    End Sub

    <Fact>
    Public Sub ComImprimirDesmarcadoOPedidoPagoNaoVaiParaAImpressao()
        ' ImprimirPedido=N makes the window start with the Imprimir box unchecked.
        EscreverIni("ImprimirPedido=N")
        PedidoNaLoja(1001, 1001)

        NaJanela(
            Sub(janela)
                Assert.False(janela.Imprimir.Checked)
                Assert.True(Esperar(Function() janela.mensagens.Text.Contains("Pedido Concluído - 1001")))
                Assert.DoesNotContain("Imprimindo Pedido", janela.mensagens.Text)
            End Sub)

        ' With printing off, the Impressoes file is never created.
        Assert.False(File.Exists(Impressoes))
    End Sub

    <Fact>
    Public Sub TotalQueNaoFechaComAsLinhasChegaPorEmail()
        ' An item price of 18.9025 makes the lines add up to 2 × 18.9025 + 15 − 2 = 50.805 against
        ' a stated total of 50.80; the order still concludes, and the divergence is reported by
        ' e-mail.
        PedidoNaLoja(1001, 1001, "<valor>18.90</valor>", "<valor>18.9025</valor>")

        NaJanela(
            Sub(janela)
                Assert.True(Esperar(Function() janela.mensagens.Text.Contains("Pedido Concluído - 1001")))
                Assert.True(Esperar(Function() Servidores.Assuntos().Contains("Lojcomm - Divergencia de Valores Na Leitura do Pedido: 1001")))
            End Sub)
    End Sub

    <Fact>
    Public Sub ProdutoQueNaoGravaDeixaOPedidoParaAProximaLeitura()
        ' A trigger that aborts every insert into produtos makes the product step fail.
        Executar("emp01", "create trigger bloqueio before insert on produtos begin select raise(abort, 'produtos bloqueado'); end")
        PedidoNaLoja(1001, 1001)

        NaJanela(
            Sub(janela)
                Assert.True(Esperar(Function() janela.mensagens.Text.Contains("Erros Durante Inclusão do Produto")))
                ' Nothing is written to pedidos and status keeps 1000, so the same order is
                ' retried on the next poll.
                Assert.Equal(0L, Valor("select count(*) from pedidos"))
                Assert.Equal(1000L, Valor("select PedidoVenda from status"))

                ' Once the trigger is dropped, a later poll imports the order.
                Executar("emp01", "drop trigger bloqueio")
                Assert.True(Esperar(Function() janela.mensagens.Text.Contains("Pedido Concluído - 1001")))
            End Sub)

        Assert.Equal("00001", Valor("select produto from pedidos where número = 1001 and lançamento = 1"))
        ' The two attempts leave a single customer, so the failed run did not duplicate it.
        Assert.Equal(1L, Valor("select count(*) from clientes"))
    End Sub

    <Fact>
    Public Sub SemOBancoIbgeOPedidoEGravadoComMunicipioZero()
        ' Without the Ibge database, the municipality lookup cannot run, yet the import must still
        ' complete.
        File.Delete(Path.Combine(Dados, "Ibge.mdb"))
        PedidoNaLoja(1001, 1001)

        NaJanela(Sub(janela) Assert.True(Esperar(Function() janela.mensagens.Text.Contains("Pedido Concluído - 1001"))))

        ' Both addresses are stored with municipality 0.
        Assert.Equal({"1|0", "2|0"}, Linhas("select codigo, codmunicípio from enderecos order by codigo"))
        Assert.Equal(1001L, Valor("select PedidoVenda from status"))
    End Sub

End Class
