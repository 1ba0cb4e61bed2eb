Imports System.IO
Imports Xunit

Public Class JanelaTeste
    Inherits Ambiente

    Public Sub New(ByVal servidores As Servidores)
        MyBase.New(servidores)
    End Sub

    <Fact>
    Public Sub PararPausarReativarEOsTimersComandamOMonitoramento()
        NaJanela(
            Sub(janela)
                ' Pausar switches Timer1 off and starts Timer3, and Verificarpagos is enabled only
                ' while the pause lasts.
                janela.Pausar.PerformClick()
                Assert.False(janela.Timer1.Enabled)
                Assert.True(janela.Timer3.Enabled)
                Assert.True(janela.Verificarpagos.Enabled)
                Assert.Contains("Sistema Pausado por 30 Minutos", janela.mensagens.Text)

                ' Shortening Timer3 to 100 ms lets the resume fire during the test; its tick
                ' re-enables Timer1 and disables both itself and Verificarpagos.
                janela.Timer3.Interval = 100
                Assert.True(Esperar(Function() janela.Timer1.Enabled))
                Assert.False(janela.Timer3.Enabled)
                Assert.False(janela.Verificarpagos.Enabled)
                Assert.Contains("Reiniciando Monitoramento, Pedido LojComm: 1000", janela.mensagens.Text)

                janela.Parar.PerformClick()
                Assert.False(janela.Timer1.Enabled)
                ' Timer2 likewise restarts Timer1 when it ticks and then turns itself off.
                janela.Timer2.Interval = 100
                janela.Timer2.Enabled = True
                Assert.True(Esperar(Function() janela.Timer1.Enabled))
                Assert.False(janela.Timer2.Enabled)
            End Sub)
    End Sub

    <Fact>
    Public Sub AtualizarRecarregaAGrade()
        NaJanela(
            Sub(janela)
                Assert.Equal(0, janela.DataGridView1.Rows.Count)
                ' A row inserted after the window loaded appears only after Atualizar reloads the
                ' grid.
                Executar("emp01", "insert into pedidos (número, lançamento, data) values (1500, 0, '2026-12-10 00:00:00')")
                janela.Atualizar.PerformClick()
                Assert.Equal(1500L, janela.DataGridView1.Rows(0).Cells(0).Value)
            End Sub)
    End Sub

    <Fact>
    Public Sub AtualizarLojCommGravaNoStatusONumeroDaCaixa()
        NaJanela(
            Sub(janela)
                janela.Parar.PerformClick()
                ' The spaces around the number do not stop the save, since status ends up holding
                ' 2500.
                janela.PedidoLojComm.Text = " 2500 "
                Responder("OK")
                janela.AtualizarLojComm.PerformClick()
            End Sub)

        Assert.Equal(2500L, Valor("select PedidoVenda from status"))
    End Sub

    <Fact>
    Public Sub ExcluirPedidoApagaAsLinhasDoPedidoSoDepoisDaConfirmacao()
        Executar("emp01", "insert into pedidos (número, lançamento) values (3000, 0), (3000, 1), (3001, 0)")

        NaJanela(
            Sub(janela)
                janela.Parar.PerformClick()
                janela.PedidoLojComm.Text = "3000"
                ' Answering No to the confirmation leaves all three rows in place.
                Responder("No")
                janela.ExcluirPedido.PerformClick()
                Assert.Equal(3L, Valor("select count(*) from pedidos"))

                ' Yes confirms and OK dismisses the notice; every line of order 3000 is removed
                ' while order 3001 is left alone.
                Responder("Yes", "OK")
                janela.ExcluirPedido.PerformClick()
                Assert.Contains("Pedido Excluído: 3000", janela.mensagens.Text)
                Assert.Equal({"3001|0"}, Linhas("select número, lançamento from pedidos"))

                ' Com a caixa vazia não há pedido a excluir: nada roda e nada é avisado.
                janela.PedidoLojComm.Text = ""
                ' Assert.Single shows that the queued answer was never consumed; clearing it keeps
                ' it from reaching a later dialog.
                Dim respostas As Queue(Of String) = Responder("OK")
                janela.ExcluirPedido.PerformClick()
                Assert.Single(respostas)
                respostas.Clear()
            End Sub)
    End Sub

    <Fact>
    Public Sub ComOBancoIndisponivelExcluirEAtualizarLojCommAvisamSoOErro()
        NaJanela(
            Sub(janela)
                janela.Parar.PerformClick()
                ' Renaming the database file makes every later database access fail.
                File.Move(Path.Combine(Dados, "emp01.mdb"), Path.Combine(Dados, "emp01.bak"))

                ' Two OKs are queued but only one is used, so just the error is shown and no
                ' success notice.
                Dim respostas As Queue(Of String) = Responder("OK", "OK")
                janela.AtualizarLojComm.PerformClick()
                Assert.Single(respostas)
                respostas.Clear()

                ' Yes passes the confirmation and one OK dismisses the error, leaving the second
                ' OK unused.
                respostas = Responder("Yes", "OK", "OK")
                janela.ExcluirPedido.PerformClick()
                Assert.Single(respostas)
                respostas.Clear()
                Assert.DoesNotContain("Pedido Excluído", janela.mensagens.Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub PausarLojaTrocaOIconeAvisaENaoDeixaAsDuasPausadas()
        NaJanela(
            Sub(janela)
                ' Pausing store 1 switches its icon to Play and logs the pause.
                janela.PausarLoja1.PerformClick()
                Assert.True(MesmaImagem(PedidoSiteServer.My.Resources.Play, janela.PausarLoja1.Image))
                Assert.Contains("Loja1 Pausado", janela.mensagens.Text)

                ' Pausing store 2 resumes store 1, so the two stores are never paused at the same
                ' time.
                janela.PausarLoja2.PerformClick()
                Assert.True(MesmaImagem(PedidoSiteServer.My.Resources.Pausar, janela.PausarLoja1.Image))
                Assert.True(MesmaImagem(PedidoSiteServer.My.Resources.Play, janela.PausarLoja2.Image))
                Assert.Contains("Loja2 Pausada -> Loja1 Monitorando", janela.mensagens.Text)

                ' A second click resumes store 2 and restores its pause icon.
                janela.PausarLoja2.PerformClick()
                Assert.True(MesmaImagem(PedidoSiteServer.My.Resources.Pausar, janela.PausarLoja2.Image))
                Assert.Contains("Loja2 Monitorando", janela.mensagens.Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub FecharAJanelaSemOBotaoSairERecusado()
        NaJanela(
            Sub(janela)
                ' Closing without Sair shows a message, answered with OK, and cancels the close,
                ' so the form stays visible and is not disposed.
                Responder("OK")
                janela.Close()
                Assert.True(janela.Visible)
                Assert.False(janela.IsDisposed)
            End Sub)
    End Sub

End Class
