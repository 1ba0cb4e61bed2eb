' Records the stock outflow of the order already loaded in PedidoModel and prepares the state for
' reading the next order. AtualizarEstoque opens its own connections from the connection-string
' fields. For each item it adds the quantity to the product's outflow and inserts a movement row,
' reporting each failure by email, in the on-screen messages and in the log file. Timer1_Tick
' turns itself off, hands over to Timer2 and calls LerPróximoPedido. It then rebuilds those
' connection strings from the application folder and the ini folder setting, and advances the
' record counter and the progress bar.
Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.Web.Services
Imports System.ComponentModel


Partial Public Class PedidoSiteServer
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Works on the items of PedidoModel, so the model must be filled before the call.
    ''' NúmeroDoPedido appears only in the progress messages, while the error messages use
    ''' PedidoModel.número.
    ''' </summary>
    Private Sub AtualizarEstoque(NúmeroDoPedido As Integer)
        mensagens.Text = mensagens.Text + Now() + " - Atualizando Estoque Do Pedido: " & CStr(NúmeroDoPedido) & vbCrLf
        MeuLog.log(Now() + " - Atualizando Estoque Do Pedido: " & CStr(NúmeroDoPedido), App_Path() & "Pedidositelog.dat")
        ' These assignments replace the shared connection fields on every call, using whatever
        ' connection strings Timer1_Tick last set.
        ConexaoProduto = New System.Data.OleDb.OleDbConnection(connectionStringGarmevio)
        ConexaoMovto = New System.Data.OleDb.OleDbConnection(connectionStringMovto)
        ConexaoPedidos = New System.Data.OleDb.OleDbConnection(connectionStringPedidos)

        ' Any failure not caught by an inner Try, such as a connection that cannot open, ends the
        ' loop for the remaining items and sets ws_erro to 1. The closing steps after End Try
        ' still run.
        Try
            If ConexaoPedidos.State = ConnectionState.Closed Then
                ConexaoPedidos.Open()
            End If
            If ConexaoProduto.State = ConnectionState.Closed Then
                ConexaoProduto.Open()
            End If
            If ConexaoMovto.State = ConnectionState.Closed Then
                ConexaoMovto.Open()
            End If

            ' With an empty item list nothing is written, and only the completion messages are
            ' produced.
            For i = 0 To PedidoModel.ModelItensDoPedido.Count - 1 Step 1
                ' The comparison is exact and case-sensitive, so only items described as "Frete"
                ' get no outflow update and no movement row.
                If Me.PedidoModel.ModelItensDoPedido(i).Descrição = "Frete" Then
                    Continue For
                End If
                mensagens.Text = mensagens.Text + Now() + " - Atualizando Estoque no Garmevio, Pedido: " & CStr(NúmeroDoPedido) & " Código: " & Trim(PedidoModel.ModelItensDoPedido(i).produto) & vbCrLf
                MeuLog.log(Now() + " - Atualizando Estoque no Garmevio, Pedido: " & CStr(NúmeroDoPedido) & " Código: " & Trim(PedidoModel.ModelItensDoPedido(i).produto), App_Path() & "Pedidositelog.dat")
                ' OleDb matches "?" placeholders by position, so the parameters must be added in
                ' this order: quantity, then code. For example, qte 3 with product "ABC  " adds 3
                ' to saídas of the row whose estoque_codigo is "ABC".
                MySql = " update produtos set saídas = saídas + ? where estoque_codigo=?"
                cmd = New System.Data.OleDb.OleDbCommand(MySql, ConexaoProduto)
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelItensDoPedido(i).qte)
                cmd.Parameters.AddWithValue("?", Trim(PedidoModel.ModelItensDoPedido(i).produto))
                Try
                    ' A timeout of 0 lets the command wait with no time limit.
                    cmd.CommandTimeout = 0
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    EnviarEmail(" ", "Lojcomm - Ocorreram Erros Durante Atualização do Estoque do Pedido: " & Trim(CStr(PedidoModel.número)) & ", Produto: " & Trim(PedidoModel.ModelItensDoPedido(i).produto) & " " & Err.Description, "", "", MailPriority.High, "", "")
                    mensagens.Text = mensagens.Text + Now() + " - Ocorreram Erros Durante Atualização do Estoque do Pedido: " & Trim(CStr(PedidoModel.número)) & ", Produto: " & Trim(PedidoModel.ModelItensDoPedido(i).produto) & " " & Err.Description & vbCrLf
                    MeuLog.log(Now() + " - Ocorreram Erros Durante Atualização do Estoque do Pedido: " & Trim(CStr(PedidoModel.número)) & ", Produto: " & Trim(PedidoModel.ModelItensDoPedido(i).produto) & " " & Err.Description, App_Path() & "Pedidositelog.dat")
                Finally
                End Try

                mensagens.Text = mensagens.Text + Now() + " - Atualizando Movimento no Garmevio, Pedido: " & CStr(NúmeroDoPedido) & " Código: " & Trim(PedidoModel.ModelItensDoPedido(i).produto) & vbCrLf
                MeuLog.log(Now() + " - Atualizando Movimento no Garmevio, Pedido: " & CStr(NúmeroDoPedido) & " Código: " & Trim(PedidoModel.ModelItensDoPedido(i).produto), App_Path() & "Pedidositelog.dat")
                ' The statement has nine placeholders, filled in this order: CodPro, Data, CliFor,
                ' NumDoc, qte, ValUnitário, vendedor, Hora and cliente. referência, tipo 'S',
                ' Custo, desconto, acrescimo and atualizado 'S' are literals in the SQL.
                MySql = "INSERT INTO movimento (CodPro,Data,referência,tipo,CliFor,NumDoc,qte,Custo,ValUnitário,desconto,acrescimo,atualizado,vendedor,Hora,cliente)"
                MySql = MySql & " values (?,?,' ','S',?,"
                MySql = MySql & "?,?,'0',?,'0','0','S',?,"
                MySql = MySql & "?,?)"

                cmd = New System.Data.OleDb.OleDbCommand(MySql, ConexaoMovto)
                ' CodPro takes only the first five characters of the trimmed code, for example
                ' "1234567" becomes "12345". Shorter codes are kept whole.
                cmd.Parameters.AddWithValue("?", Mid(Trim(PedidoModel.ModelItensDoPedido(i).produto), 1, 5))
                cmd.Parameters.AddWithValue("?", PedidoModel.data)
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelCliente.CodigoCliente)
                cmd.Parameters.AddWithValue("?", CStr(PedidoModel.número))
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelItensDoPedido(i).qte)
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelItensDoPedido(i).valor)
                cmd.Parameters.AddWithValue("?", PedidoModel.vendedor)
                cmd.Parameters.AddWithValue("?", PedidoModel.hora)
                ' The customer name is stored in upper case.
                cmd.Parameters.AddWithValue("?", UCase(PedidoModel.nome))
                Try
                    cmd.CommandTimeout = 0
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    EnviarEmail(" ", "Lojcomm - Ocorreram Erros Durante Atualização do Movimento do Pedido: " & Trim(CStr(PedidoModel.número)) & ", Produto: " & Trim(PedidoModel.ModelItensDoPedido(i).produto) & " " & Err.Description, "", "", MailPriority.High, "", "")
                    mensagens.Text = mensagens.Text + Now() + " - Ocorreram Erros Durante Atualização do Movimento, Pedido: " & Trim(CStr(PedidoModel.número)) & ", Produto: " & Trim(PedidoModel.ModelItensDoPedido(i).produto) & " " & Err.Description & vbCrLf
                    MeuLog.log(Now() + " - Ocorreram Erros Durante Atualização do Movimento, Pedido: " & Trim(CStr(PedidoModel.número)) & ", Produto: " & Trim(PedidoModel.ModelItensDoPedido(i).produto) & " " & Err.Description, App_Path() & "Pedidositelog.dat")
                Finally

                End Try

                ' When the Geral/AtualizarEstoqueKit setting reads "N" in any case, the remaining
                ' steps for this item are skipped.
                If (UCase(Fu_le_Meuini("Geral", "AtualizarEstoqueKit", 3)) = "N") Then
                    Continue For
                End If

                ' The value is the item's EstoqueGarmevio minus the ordered quantity, floored at
                ' zero. For example, a stock of 2 and a quantity of 5 give -3, which is stored as
                ' 0.
                ws_EstoqueLoja = PedidoModel.ModelItensDoPedido(i).EstoqueGarmevio - PedidoModel.ModelItensDoPedido(i).qte
                If ws_EstoqueLoja < 0 Then
                    ws_EstoqueLoja = 0
                End If

                Try

                Catch ex As Exception
                    EnviarEmail(" ", "Lojcomm - Ocorreram Erros Durante Envio do Estoque para Loja: " & LerLoja & " , Pedido: " & Trim(CStr(PedidoModel.número)) & ", Produto: " & Trim(PedidoModel.ModelItensDoPedido(i).produto) & " " & Err.Description, "", "", MailPriority.High, "", "")
                    mensagens.Text = mensagens.Text + Now() + " - Ocorreram Erros Durante Envio do Estoque para Loja: " & LerLoja & " , Pedido: " & Trim(CStr(PedidoModel.número)) & ", Produto: " & Trim(PedidoModel.ModelItensDoPedido(i).produto) & " " & Err.Description & vbCrLf
                    MeuLog.log(Now() + " - Ocorreram Erros Durante Envio do Estoque para Loja: " & LerLoja & ", Pedido: " & Trim(CStr(PedidoModel.número)) & ", Produto: " & Trim(PedidoModel.ModelItensDoPedido(i).produto) & " " & Err.Description, App_Path() & "Pedidositelog.dat")
                Finally
                End Try
            Next
        Catch ex As Exception
            EnviarEmail(" ", "Lojcomm - Erro Durante Abertura da Conexão Produto, Atualizando Estoque/Movimento: " & CStr(NúmeroDoPedido) & " " & Err.Description, "", "", MailPriority.High, "", "")
            mensagens.Text = mensagens.Text + Now() + " - *** Erro Durante Abertura da Conexão Produto, Atualizando Estoque/Movimento: " & CStr(NúmeroDoPedido) & " " & Err.Description & vbCrLf
            MeuLog.log(Now() + " - *** Erro Durante Abertura da Conexão Produto, Atualizando Estoque/Movimento: " & CStr(NúmeroDoPedido) & " " & Err.Description, App_Path() & "Pedidositelog.dat")
            ws_erro = 1
        End Try

        ' The completion message is written even after the outer Catch has run.
        mensagens.Text = mensagens.Text + Now() + " - Concluido Envio de Estoque, Pedido: " & Trim(CStr(PedidoModel.número)) & vbCrLf
        MeuLog.log(Now() + " - Concluido Envio de Estoque, Pedido: " & Trim(CStr(PedidoModel.número)), App_Path() & "Pedidositelog.dat")
        ' Each connection is closed only if it is open, so a connection that failed to open causes
        ' no further error here.
        If ConexaoProduto.State = ConnectionState.Open Then
            ConexaoProduto.Close()
        End If
        If ConexaoMovto.State = ConnectionState.Open Then
            ConexaoMovto.Close()
        End If
        If ConexaoPedidos.State = ConnectionState.Open Then
            ConexaoPedidos.Close()
        End If
    End Sub

    ''' <summary>
    ''' Each tick reads one order and prepares the state for processing it.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

        ' Disabling Timer1 stops further ticks until it is re-enabled, and the work moves on to
        ' Timer2. The Parar and Pausar buttons are unavailable while this happens.
        Parar.Enabled = False
        Pausar.Enabled = False
        Me.Timer1.Enabled = False
        Me.Timer2.Enabled = True

        ' The flag is cleared before the next order is read.
        RotinaVerificarPagos = False

        LerPróximoPedido()

        ' The working databases are expected in the application folder.
        connectionStringWPedidos = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & App_Path() & "wpedidos.mdb"
        connectionStringWPedidosStatus = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & App_Path() & "wpedidosStatus.mdb"

        ' The shared databases live in the folder read from BancoDeDados/local, with a backslash
        ' added before the file name. For example, "C:\Dados" gives "C:\Dados\emp01.mdb", so the
        ' setting needs no trailing backslash.
        connectionStringGarmevio = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & Fu_le_Meuini("BancoDeDados", "local", 200) & "\emp01.mdb"

        connectionStringMovto = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & Fu_le_Meuini("BancoDeDados", "local", 200) & "\Movto01.mdb"
        ConnectionStringIbge = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & Fu_le_Meuini("BancoDeDados", "local", 200) & "\Ibge.mdb"
        ConnectionStringCEST = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & Fu_le_Meuini("BancoDeDados", "local", 200) & "\cest.mdb"

        ' Calling Close on an OleDb connection that is already closed has no effect, so these
        ' calls are valid whatever state the previous order left.
        ConexaoPedidos.Close()
        ConexaoGarmevio.Close()
        ConexaoMovto.Close()
        ConexaoIbge.Close()


        ' The count of ticks is shown in the Reg label.
        ws_ContaRegistros = ws_ContaRegistros + 1
        Me.Reg.Text = ws_ContaRegistros

        ' The bar advances 10 per tick: 0, 10, up to 100. Once the value is above 99 it is held at
        ' 100.
        If ToolStripProgressBar1.Value > 99 Then
            ToolStripProgressBar1.Value = 100
        Else
            ToolStripProgressBar1.Value = ToolStripProgressBar1.Value + 10
        End If

    End Sub

End Class
