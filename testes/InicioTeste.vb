Imports System.Windows.Forms
Imports Xunit
Imports PedidoSiteServer.PedidoSiteServerMódulo

Public Class InicioTeste
    Inherits Ambiente

    Public Sub New(ByVal servidores As Servidores)
        MyBase.New(servidores)
    End Sub

    <Fact>
    Public Sub AbreComONumeroDoStatusAGradeDosPedidosNaoLancadosEMonitorando()
        Executar("emp01", "update status set PedidoVenda = 1500;" &
            "insert into pedidos (número, lançamento, data, nome) values " &
            "(1400, 0, '2026-12-01 00:00:00', 'A'), (1401, 0, '2026-12-10 00:00:00', 'B'), (1401, 1, '2026-12-10 00:00:00', 'B'), (1399, 0, '2026-11-30 00:00:00', 'C')")

        NaJanela(
            Sub(janela)
                Assert.Equal("1500", janela.PedidoLojComm.Text)
                Assert.Contains("Local: " & Dados, janela.Text)
                ' The grid shows one row per order, since 1401 appears once despite its two lines,
                ' ordered by descending date: 1401, 1400, 1399.
                Assert.Equal({1401L, 1400L, 1399L}, janela.DataGridView1.Rows.Cast(Of DataGridViewRow)().Select(Function(l) CLng(l.Cells(0).Value)).ToArray())
                Assert.True(janela.Timer1.Enabled)
                ' Monitorar is disabled while monitoring is already running.
                Assert.False(janela.Monitorar.Enabled)
            End Sub)
    End Sub

    <Fact>
    Public Sub SemStatusLegivelAvisaEnviaEmailENaoMonitora()
        ' Dropping status makes the startup read of the last order fail.
        Executar("emp01", "drop table status")

        NaJanela(
            Sub(janela)
                Assert.Contains("Erro Durante Leitura do Último Pedido", janela.mensagens.Text)
                ' ws_erro is module-level state that the failed read sets to 1.
                Assert.Equal(1, ws_erro)
                Assert.False(janela.Timer1.Enabled)
                ' The e-mail arrives asynchronously, so its subject is awaited rather than checked
                ' at once.
                Assert.True(Esperar(Function() Servidores.Assuntos().Exists(Function(a) a.Contains("Lojcomm - Erro Durante Leitura do Último Pedido."))))
            End Sub)
    End Sub

End Class
