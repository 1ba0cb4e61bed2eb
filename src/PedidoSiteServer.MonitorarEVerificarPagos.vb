' Checks and updates order status for this server form. It moves site orders still 'EM ANÁLISE' to
' 'PAGO' or 'ENVIADO PARA TRANSPORTADORA' from the OctopusWs2 web service, marks a paid order in
' the database behind connectionStringGarmevio (the logs call it Walleg), works out a delivery
' date, and computes stock shortage for a product. Routines pass data through shared form fields
' instead of return values: MySql, cmd, the connections, MyDr, PedidoModel, DataEntrega and
' EstoqueFalta are overwritten on each call, so a caller must read a result before the next
' routine runs. Each routine logs to Pedidositelog.dat, and many failures also send mail through
' EnviarEmail. Everything runs on the UI thread, with Application.DoEvents keeping the form
' responsive.
Imports System
Imports System.Net.Mail
Imports System.Data.OleDb
Imports PedidoSiteServer.PedidoSiteServerMódulo
Imports PedidoSiteServer.PedidoSite.OctopusWs2
Imports BLL
Imports Model

Partial Public Class PedidoSiteServer
    Inherits System.Windows.Forms.Form

    Public connectionStringWalleg As String
    ''' <summary>
    ''' Only orders that are not yet lançados, are still 'EM ANÁLISE', are at least six days old and
    ''' have a número below 90000000 get their status looked up again on the web service.
    ''' </summary>
    Private Sub Verificar_EmAnalise()     ''' Verificar Pedidos Em Analise()   > A cada 6 dias  -  Verificando Pedidos > 5 dias
        'Verificando Pedidos > 5 dias
        DataEntrega = DateAdd("d", -6, Today)    'Lojcomm 25/07/2016
        ' The cutoff is built into the SQL as a dd/MM/yyyy text literal. It is inclusive, so an
        ' order placed exactly six days ago is selected.
        MySql = " select * from pedidos where  lançamento=0 " _
             & " and situação='EM ANÁLISE' " _
             & " and data <='" & Format(DataEntrega, "dd/MM/yyyy") & "' and número < 90000000" _
             & " order by número "      'para pedido de site
        Conexao = New OleDbConnection(connectionStringPedidos)
        cmd = New OleDbCommand(MySql, Conexao)
        Application.DoEvents()
        Try
            If Conexao.State = ConnectionState.Closed Then Conexao.Open()
            cmd.CommandTimeout = 0
            MyDr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            mensagens.Text = mensagens.Text & Now & " - Verificando Pedidos em Análise." & vbCrLf
            MeuLog.log(Now & " - Verificando Pedidos em Análise.", App_Path() & "Pedidositelog.dat")
            Dim Ped As New PedidoSite.OctopusWs2.OctopusWs2
            ' A second connection is opened because Conexao stays busy with the open reader MyDr.
            ' The update commands inside the loop run on this connection instead.
            Conexao2 = New OleDbConnection(connectionStringPedidos)
            cmd = New OleDbCommand(MySql, Conexao2)
            If Conexao2.State = ConnectionState.Open Then Conexao2.Close()
            cmd.Connection.Open()
            While MyDr.Read 'Para cada registro
                'atualizando status
                Try
                    ' Any failure in the web call or in parsing the XML for one order is caught by
                    ' the outer per-order Catch. That order is reported and the loop continues
                    ' with the next row.
                    PedidoModel = pedidoBll.LerXML(Ped.getOrder(BLL.PedidoSite.WebserviceToken, CInt(Trim(MyDr.Item("número")))))  'lê o pedido e atribui a classe
                    ' Any other remote status leaves the local row unchanged, so the order stays
                    ' 'EM ANÁLISE' and is selected again on the next run.
                    If Trim(PedidoModel.Situação) = "PAGO" Or Trim(PedidoModel.Situação) = "ENVIADO PARA TRANSPORTADORA" Then
                        MySql = " update pedidos set situação='" & Trim(PedidoModel.Situação) & "' where número=" & Trim(MyDr.Item("número"))
                        mensagens.Text = mensagens.Text & Now & " - Atualizando Status do Pedido: " & Trim(MyDr.Item("número")) & vbCrLf
                        MeuLog.log(Now & " - Atualizando Status do Pedido: " & Trim(MyDr.Item("número")), App_Path() & "Pedidositelog.dat")
                        Try
                            ' cmd is bound to Conexao2 at this point. Only its text is swapped for
                            ' the update, which is built from the status returned by the service.
                            cmd.CommandText = MySql
                            cmd.CommandTimeout = 0
                            cmd.ExecuteNonQuery()
                        Catch ex As Exception
                            EnviarEmail(" ", "Lojcomm - Ocorreram Erros Durante Alteração do Status em Verificar Em Análise do Pedido: " & MyDr.Item("número") & " " & Err.Description, " ", "", MailPriority.High, "", "")
                            mensagens.Text = mensagens.Text & Now & " - *** Ocorreram Erros Durante Alteração do Status em Verificar Em Análise do Pedido: " & MyDr.Item("número") & " " & Err.Description & vbCrLf
                            MeuLog.log(Now & " - *** Ocorreram Erros Durante Alteração do Status em Verificar Em Análise do Pedido: " & MyDr.Item("número") & " " & Err.Description, App_Path() & "Pedidositelog.dat")
                        Finally
                        End Try
                    End If
                Catch ex As Exception
                    EnviarEmail(" ", "Lojcomm - Ocorreram Erros Durante Alteração do Status em Verificar Em Análise do Pedido: " & MyDr.Item("número") & " " & Err.Description, " ", "", MailPriority.High, "", "")
                    mensagens.Text = mensagens.Text & Now & " - *** Ocorreram Erros Durante Alteração do Status em Verificar Em Análise do Pedido: " & MyDr.Item("número") & " " & Err.Description & vbCrLf
                    MeuLog.log(Now & " - *** Ocorreram Erros Durante Alteração do Status em Verificar Em Análise do Pedido: " & MyDr.Item("número") & " " & Err.Description, App_Path() & "Pedidositelog.dat")
                End Try
            End While
        Catch ex As Exception
            EnviarEmail(" ", "Lojcomm - Erro Verificando Pedidos Em Análise: " & Err.Description, " ", "", MailPriority.High, "", "")
            mensagens.Text = mensagens.Text & Now & " - *** Erro Verificando Pedidos Em Analise:  " & Err.Description & vbCrLf
            MeuLog.log(Now & " - *** Erro Verificando Pedidos Em Analise: " & Err.Description, App_Path() & "Pedidositelog.dat")
        Finally
        End Try
        'encerrando conexão
        Try
            ' Closing Conexao also ends the reader opened with CommandBehavior.CloseConnection.
            If Conexao.State = ConnectionState.Open Then Conexao.Close()
            If Conexao2.State = ConnectionState.Open Then Conexao2.Close()
        Catch ex As Exception
            mensagens.Text = mensagens.Text & Now & " - *** Erro Encerrando Conexão, após Verificar Em Análise.  " & Err.Description & vbCrLf
            MeuLog.log(Now & " - *** Erro Encerrando Conexão, após Verificar Em Análise. " & Err.Description, App_Path() & "Pedidositelog.dat")
        End Try
        ' This is reset after every run, whether or not errors occurred above.
        ws_erro = 0   'inicializa negativo  
        mensagens.Text = mensagens.Text & Now & " - Concluiu Verificar Pedidos em Análise." & vbCrLf
        MeuLog.log(Now & " - Concluiu Verificar Pedidos em Análise.", App_Path() & "Pedidositelog.dat")
    End Sub
    ''' <summary>
    ''' Marks the order as processed in the Garmevio/Walleg database with status '5' and
    ''' statuspedido '02'. It then computes DataEntrega from the weekday of PedidoModel.data. That
    ''' order must already be loaded into PedidoModel, because this method does not load it.
    ''' </summary>
    Private Sub Processar_pedido_Pago(ByVal Numped As Object)
        Application.DoEvents()
        mensagens.Text = mensagens.Text & Now & " - Modificando Status do Pedido Pago no Walleg, Número: " & Numped & vbCrLf
        MeuLog.log(Now & " - Modificando Status do Pedido Pago no Walleg, Número: " & Numped, App_Path() & "Pedidositelog.dat")
        'modificando o status dos pedidos para processados que já marcamos como pagos no sistema acima
        MySql = " update pedidos set status= '5' ,statuspedido='02'" _
             & "  where  número=" & Numped
        ' Numped is concatenated straight into the update. A failed update is only logged, and the
        ' date calculation below still runs.
        ConexaoGarmevio = New OleDbConnection(connectionStringGarmevio)
        cmd.CommandTimeout = 0
        cmd = New OleDbCommand(MySql, ConexaoGarmevio)
        Try
            If ConexaoGarmevio.State = ConnectionState.Closed Then cmd.Connection.Open()
            cmd.CommandTimeout = 0
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            mensagens.Text = mensagens.Text & Now & " - *** Ocorreram Erros Durante Alteração do status do pedido no Walleg. " & Err.Description & vbCrLf
            MeuLog.log(Now & " - *** Ocorreram Erros Durante Alteração do status do pedido no Walleg. " & Err.Description, App_Path() & "Pedidositelog.dat")
        Finally
            If ConexaoGarmevio.State = ConnectionState.Open Then ConexaoGarmevio.Close()
        End Try
        Dim Dias As Integer
        ' The "dd" key only decides whether the "boleto" key is used. If "boleto" is not numeric,
        ' Val gives 0 and Dias becomes 0.
        If Val(Fu_le_Meuini("Geral", "dd", 3)) > 0 Then
            Dias = CInt(Val(Fu_le_Meuini("Geral", "boleto", 3)))
        Else
            Dias = 3   '3 dias
        End If

        ' Every date is counted from Today, and the order's weekday only adds days. With Dias at
        ' 3, an order placed on a Thursday, Friday or Saturday gets Today plus 5, a Sunday order
        ' Today plus 4, and a Monday order Today plus 3.
        If PedidoModel.data.DayOfWeek = DayOfWeek.Monday Then ' 3 dias para segunda é dia 2 que será "hoje"
            DataEntrega = DateAdd("d", Dias, Today)
        ElseIf PedidoModel.data.DayOfWeek = DayOfWeek.Thursday Then 'data da compra - Dia 2 pois hoje será segunda
            DataEntrega = DateAdd("d", Dias + 2, Today)
        ElseIf PedidoModel.data.DayOfWeek = DayOfWeek.Friday Then 'data da compra 
            DataEntrega = DateAdd("d", Dias + 2, Today)
        ElseIf PedidoModel.data.DayOfWeek = DayOfWeek.Saturday Then 'data da compra                  '17/09/2016
            DataEntrega = DateAdd("d", Dias + 2, Today)
        ElseIf PedidoModel.data.DayOfWeek = DayOfWeek.Sunday Then 'data da compra                   '17/09/2016
            DataEntrega = DateAdd("d", Dias + 1, Today)
        Else     'todos os demais dias,      
            ' Tuesday and Wednesday orders land here and get Today plus Dias. The result is left
            ' in DataEntrega for the caller.
            DataEntrega = DateAdd("d", Dias, Today)
        End If
    End Sub

    ''' <summary>
    ''' Sets EstoqueFalta to how much of Qtde the product cannot cover. Available stock is
    ''' estoque_anterior plus entradas, minus saídas, minus estoque_minimo.
    ''' </summary>
    Private Sub Le_produto(ByVal CodPro As String, ByVal Qtde As Decimal)
        EstoqueFalta = 0
        MySql = " select estoque_codigo,estoque_anterior,entradas,saídas,estoque_minimo from produtos" _
              & " where  estoque_codigo=?"
        mensagens.Text = mensagens.Text & Now & " - Verificando Falta de Estoque Walleg, Produto: " & Trim(CodPro) & vbCrLf
        MeuLog.log(Now & " - Verificando Falta de Estoque Walleg, Produto: " & Trim(CodPro), App_Path() & "Pedidositelog.dat")
        ConexaoGarmevio = New OleDbConnection(connectionStringGarmevio)
        cmd = New OleDbCommand(MySql, ConexaoGarmevio)
        cmd.Parameters.AddWithValue("?", Trim(CodPro))
        Try
            If ConexaoGarmevio.State = ConnectionState.Closed Then cmd.Connection.Open()
            cmd.CommandTimeout = 0
            MydrPro = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            If MydrPro.Read() Then
                ' Example: anterior 10, entradas 5, saídas 9, mínimo 2 gives 4 available.
                EstoqueFalta = (MydrPro.Item("estoque_anterior") + MydrPro.Item("entradas")) - MydrPro.Item("saídas") - MydrPro.Item("estoque_minimo")
                ' With less than one unit available, fractional stock included, the whole
                ' requested quantity counts as missing.
                If EstoqueFalta < 1 Then
                    EstoqueFalta = Qtde
                Else
                    ' With 4 available and Qtde 7, the shortage is (4 - 7) * -1 = 3. With Qtde 4
                    ' or less, the shortage is 0.
                    If EstoqueFalta - Qtde < 0 Then
                        EstoqueFalta = (EstoqueFalta - Qtde) * -1
                    Else
                        EstoqueFalta = 0
                    End If
                End If
            Else
                ' When the product is not found, EstoqueFalta keeps the 0 set at the start, so
                ' callers see no shortage. Only the mail and the log report the problem.
                EnviarEmail(" ", "Lojcomm - Produto Não Encontrado, Falta Não Atualizada: " & CodPro, "", "", MailPriority.High, "", "")
                mensagens.Text = mensagens.Text & Now & " -  Produto Não Encontrado, Falta Não Atualizada: " & CodPro & " " & Err.Description
                MeuLog.log(Now & " -  Produto Não Encontrado, Falta Não Atualizada: " & CodPro & " " & Err.Description, App_Path() & "Pedidositelog.dat")
            End If
        Catch ex As Exception
            EnviarEmail(" ", "Lojcomm - Erro Lendo Produto ( Faltas ) : " & CodPro, "", "", MailPriority.High, "", "")
            mensagens.Text = mensagens.Text & Now & " - *** Erro Lendo Produto ( Faltas ) : " & CodPro & " " & Err.Description
            MeuLog.log(Now & " - *** Erro Lendo Produto ( Faltas ) : " & CodPro & " " & Err.Description, App_Path() & "Pedidositelog.dat")
        Finally
            ' Closing the reader also closes ConexaoGarmevio because of CloseConnection. Clearing
            ' MydrPro lets the next call start without a stale reader.
            If MydrPro IsNot Nothing Then MydrPro.Close()
            MydrPro = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Starts periodic monitoring. It locks Sair, Verificarpagos and AtualizarPreçosGeral so that
    ''' they cannot run while Timer1 is active.
    ''' </summary>
    Private Sub Monitorar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Monitorar.Click
        MeuLog.log(" ", App_Path() & "Pedidositelog.dat")
        mensagens.Text = mensagens.Text & Now & " - Iniciando Monitoramento. " & vbCrLf
        MeuLog.log(Now & " - Iniciando Monitoramento. ", App_Path() & "Pedidositelog.dat")
        Monitorar.Enabled = False
        Parar.Enabled = True
        Pausar.Enabled = True
        Sair.Enabled = False
        Verificarpagos.Enabled = False
        AtualizarPreçosGeral.Enabled = False
        ' The work done on each tick lives in the Timer1 handler, and the progress bar is prepared
        ' for a 0 to 100 range.
        Timer1.Enabled = True
        ToolStripProgressBar1.Minimum = 0
        ToolStripProgressBar1.Maximum = 100
    End Sub

    Private Sub Sair_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Sair.Click
        MeuLog.log(Now & " - Encerrando PedidoSiteServer", App_Path() & "Pedidositelog.dat")
        ' End terminates the process right after the form is disposed, so no further events or
        ' timer ticks run.
        Me.Dispose()
        End  'finaliza o aplicativo
    End Sub
    ''' <summary>
    ''' Undoes everything Monitorar_Click set: it stops Timer1, re-enables the locked buttons and
    ''' clears the progress bar.
    ''' </summary>
    Private Sub Parar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Parar.Click
        mensagens.Text = mensagens.Text & Now & " - Monitoramento Interrompido. " & vbCrLf
        MeuLog.log(Now & " - Monitoramento Interrompido. ", App_Path() & "Pedidositelog.dat")
        Monitorar.Enabled = True
        Parar.Enabled = False
        Pausar.Enabled = False
        Sair.Enabled = True
        Verificarpagos.Enabled = True
        AtualizarPreçosGeral.Enabled = True
        Timer1.Enabled = False
        ToolStripProgressBar1.ProgressBar.Value = 0
    End Sub
    ''' <summary>
    ''' Runs a one-off check of orders still waiting for payment. It always finishes by restarting
    ''' monitoring, even if monitoring was stopped before the click.
    ''' </summary>
    Private Sub Verificarpagos_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Verificarpagos.Click
        ' Stopping the timer first keeps a tick from starting during this loop. Parar re-enables
        ' Monitorar and Verificarpagos, so the two lines below lock them again.
        Parar.PerformClick()
        Monitorar.Enabled = False
        Verificarpagos.Enabled = False
        Me.Cursor = Cursors.WaitCursor
        Application.DoEvents()
        MeuLog.log(" ", App_Path() & "Pedidositelog.dat")
        mensagens.Text = mensagens.Text & Now & " - Verificando Pedidos = Aguardando Pagamento." & vbCrLf
        MeuLog.log(Now & " - Verificando Pedidos = Aguardando Pagamento.", App_Path() & "Pedidositelog.dat")
        ' '00' in StatusPedido marks orders still waiting for payment. The rows come from the
        ' Garmevio database, not from connectionStringPedidos.
        MySql = " select número, lançamento,statuspedido    from pedidos   " _
               & " where  lançamento=0  and StatusPedido='00' " _
               & " order by número"
        Conexao = New OleDbConnection(connectionStringGarmevio)
        cmd = New OleDbCommand(MySql, Conexao)
        ' Numped keeps the last number read, so the error mail can name the order being handled
        ' when the failure happened.
        Dim Numped As String = ""
        Try
            If Conexao.State = ConnectionState.Closed Then Conexao.Open()
            cmd.CommandTimeout = 0
            MyDr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            While MyDr.Read
                Numped = MyDr.Item("número")
                mensagens.Text = mensagens.Text & Now & " - Verificando Pedido: " & Numped & vbCrLf
                MeuLog.log(Now & " - Verificando Pedido: " & Numped, App_Path() & "Pedidositelog.dat")
                Application.DoEvents()
                ' An exception escaping this call ends the whole loop through the Catch below, so
                ' the orders after it are skipped on this run.
                Verificar_Pedido_Site(Numped)
            End While
        Catch ex As Exception
            RotinaVerificarPagos = False
            EnviarEmail(" ", "Lojcomm - Erro Verificando Pedidos Pagos: " & Trim(Numped), " ", "", MailPriority.High, "", "")
            mensagens.Text = mensagens.Text & Now & " - *** Erro Verificando Pedidos Pagos. " & Err.Description
            MeuLog.log(Now & " - *** Erro Verificando Pedidos Pagos. " & Err.Description, App_Path() & "Pedidositelog.dat")
        Finally
            ' RotinaVerificarPagos is cleared in the Catch, in the Finally and again after the
            ' Try, so it ends False on every path.
            RotinaVerificarPagos = False
            If MyDr IsNot Nothing Then MyDr.Close()
            MyDr = Nothing
            mensagens.Text = mensagens.Text & Now & " - Concluiu Verificação de Pedidos Pagos. " & vbCrLf
            MeuLog.log(Now & " - Concluiu Verificação de Pedidos Pagos. ", App_Path() & "Pedidositelog.dat")
        End Try
        RotinaVerificarPagos = False
        Me.Cursor = Cursors.Default
        Monitorar.Enabled = True
        Verificarpagos.Enabled = True
        ' The click only takes effect because Monitorar was re-enabled on the line above. It turns
        ' the timer back on.
        Monitorar.PerformClick()
    End Sub

End Class
