Imports System.IO
Imports Xunit

Public Class AtualizarPrecosTeste
    Inherits Ambiente

    Public Sub New(ByVal servidores As Servidores)
        MyBase.New(servidores)
        ' Of the four seeded products, the test expects only 00010 and 00012 to be read and sent,
        ' so 00001 (promotion 1.5) and 00011 (promotion 0) are rows the general price update must
        ' leave out.
        Executar("emp01", "insert into produtos (estoque_codigo, estoque_promocao) values ('00001', 1.5), ('00010', 4.49), ('00011', 0), ('00012', 3.29)")
    End Sub

    <Fact>
    Public Sub DepoisDasDuasConfirmacoesEnviaCadaPrecoPromocionalEResume()
        NaJanela(
            Sub(janela)
                janela.Parar.PerformClick()
                ' Queues the answers for the two confirmation dialogs in the order they appear:
                ' the first to proceed and the second to accept the record count that is shown.
                Responder("Yes", "Yes")
                janela.AtualizarPreçosGeral.PerformClick()
                Assert.Contains("Atualização de Preços Geral, Registros Lidos: 2, Registros Alterados: 2", janela.mensagens.Text)
                Assert.Contains("Último Produto Alterado: 00012", janela.mensagens.Text)
                Assert.True(Esperar(Function() Servidores.Assuntos().Contains("Mivirio - Atualização de Preços Geral, Foram Lidos 2, Sendo: 2 Confirmados.")))
            End Sub)

        ' Each line is code;price;1 with a comma as the decimal separator, so a promotion of 4.49
        ' is written as 4,49.
        Assert.Equal({"00010;4,49;1", "00012;3,29;1"}, File.ReadAllLines(Path.Combine(Servidores.PastaLoja, "precos.txt")))
    End Sub

    <Fact>
    Public Sub RecusarAQuantidadeNaoEnviaNada()
        NaJanela(
            Sub(janela)
                janela.Parar.PerformClick()
                ' A No to the second question, the record count, must stop the command before the
                ' prices file is created.
                Responder("Yes", "No")
                janela.AtualizarPreçosGeral.PerformClick()
            End Sub)

        Assert.False(File.Exists(Path.Combine(Servidores.PastaLoja, "precos.txt")))
    End Sub

End Class
