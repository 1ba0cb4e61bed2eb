Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports PedidoSiteServer.PedidoSiteServerMódulo

Public Class VerificarPagosTeste
    Inherits Ambiente

    Public Sub New(ByVal servidores As Servidores)
        MyBase.New(servidores)
    End Sub

    <Fact>
    Public Sub PagoFicaProcessadoECanceladoComOperacao1OsOutrosFicamEOMonitoramentoVolta()
        Executar("emp01", "insert into pedidos (número, lançamento, Operação, status, statuspedido) values " &
            "(2001, 0, '1', '0', '00'), (2001, 1, '1', '0', '00'), (2002, 0, '2', '0', '00'), (2003, 0, '2', '0', '00'), (2004, 1, '2', '0', '00')")
        ' 2001 is published from the 1001 template with its date moved back one day, while the
        ' 1003 template feeds 2002 and 2004 and the 1004 template feeds 2003.
        PedidoNaLoja(1001, 2001, "<data>2026-12-14</data>", "<data>2026-12-13</data>")
        PedidoNaLoja(1003, 2002)
        PedidoNaLoja(1004, 2003)
        PedidoNaLoja(1003, 2004)

        NaJanela(
            Sub(janela)
                janela.Parar.PerformClick()
                janela.Verificarpagos.PerformClick()
                Assert.Contains("Concluiu Verificação de Pedidos Pagos", janela.mensagens.Text)
                ' Monitoring resumes after the check even though Parar was pressed first.
                Assert.True(janela.Timer1.Enabled)
                Assert.True(Impresso("2001 0-Servidor"))
                ' Pedido de domingo: os três dias de prazo, mais um.
                Assert.Equal(Today.AddDays(4), DataEntrega)
            End Sub)

        Assert.Equal({"2001|0|1|5|02", "2001|1|1|5|02", "2002|0|1|0|00", "2003|0|2|0|00", "2004|1|2|0|00"},
                     Linhas("select número, lançamento, Operação, status, statuspedido from pedidos order by número, lançamento"))
    End Sub

    <Fact>
    Public Sub ComOBancoIndisponivelAvisaEVoltaAMonitorar()
        NaJanela(
            Sub(janela)
                janela.Parar.PerformClick()
                ' Renaming the database file makes the check fail on its first access.
                File.Move(Path.Combine(Dados, "emp01.mdb"), Path.Combine(Dados, "emp01.bak"))
                janela.Verificarpagos.PerformClick()
                Assert.Contains("Erro Verificando Pedidos Pagos", janela.mensagens.Text)
                ' After the error the cursor is restored and Timer1 is re-enabled, so a failed
                ' check does not leave monitoring off.
                Assert.Equal(Cursors.Default, janela.Cursor)
                Assert.True(janela.Timer1.Enabled)
            End Sub)
    End Sub

End Class
