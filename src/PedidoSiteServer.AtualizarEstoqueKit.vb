' For one order number, this reads the order's lines from the orders database and, for each line,
' adds the quantity to the product's outgoing total and records an 'S' movement. Three OleDb
' connections are opened at the start and kept in shared fields. The product and movement
' connections are closed after each statement and reopened for the next line. Every failure is
' emailed, appended to the mensagens box and logged to Pedidositelog.dat. A failure sets ws_erro
' to 1 instead of stopping the run, and the end of the method closes any connection still open.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Net.Dns
Imports Microsoft.Win32
Imports Model


Partial Public Class PedidoSiteServer
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Leaves ws_erro at 0 when every line was written and at 1 when any step failed.
    ''' </summary>
    Private Sub AtualizarEstoqueKit(ByVal NúmeroDoPedido As Integer)

        mensagens.Text = mensagens.Text & Now() & " - Atualizando Estoque Do Pedido com Kit: " & NúmeroDoPedido & vbCrLf
        MeuLog.log(Now() & " - Atualizando Estoque Do Pedido com Kit: " & NúmeroDoPedido, App_Path() & "Pedidositelog.dat")

        ' New connection objects replace the shared fields on each call.
        ConexaoProduto = New OleDbConnection(connectionStringGarmevio)
        ConexaoMovto = New OleDbConnection(connectionStringMovto)
        ConexaoPedidos = New OleDbConnection(connectionStringPedidos)

        ' A failure here is only reported. A closed orders connection makes ExecuteReader throw
        ' into the outer Catch, while the product and movement connections get another chance to
        ' open before each statement.
        Try
            If ConexaoPedidos.State = ConnectionState.Closed Then ConexaoPedidos.Open()
            If ConexaoProduto.State = ConnectionState.Closed Then ConexaoProduto.Open()
            If ConexaoMovto.State = ConnectionState.Closed Then ConexaoMovto.Open()
        Catch ex As Exception
            mensagens.Text = mensagens.Text & Now() & " - Abrindo Conexões, Pedido: " & NúmeroDoPedido & " " & Err.Description & vbCrLf
            MeuLog.log(Now() & " - Abrindo Conexões, Pedido: " & NúmeroDoPedido & " " & Err.Description, App_Path() & "Pedidositelog.dat")
        End Try

        ' Only lines whose lançamento is nonzero are read. The Integer order number is
        ' concatenated into the SQL text.
        MySql = " select número,produto,qte,valor,cliente,vendedor,data,hora,nome from pedidos where  lançamento <> 0 and número =" & NúmeroDoPedido
        cmd = New OleDbCommand(MySql, ConexaoPedidos)
        Try
            cmd.CommandTimeout = 0
            ' With CloseConnection, closing the reader also closes ConexaoPedidos.
            MydrPedido = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            ' A failed line sets ws_erro to 1 and the loop goes on with the next line.
            ws_erro = 0
            ' Each row is one order line. If no rows come back, nothing is written and ws_erro
            ' stays 0.
            While MydrPedido.Read

                'Atualizando Estoque do Produto - Pedido
                mensagens.Text = mensagens.Text & Now() & " - Atualizando Estoque no Garmevio, Pedido: " & NúmeroDoPedido & " Código: " & MydrPedido("produto") & vbCrLf
                MeuLog.log(Now() & " - Atualizando Estoque no Garmevio, Pedido: " & NúmeroDoPedido & " Código: " & MydrPedido("produto"), App_Path() & "Pedidositelog.dat")
                ' OleDb parameters bind by position, so the AddWithValue calls must follow the
                ' order of the ? marks: quantity first, then product code.
                MySql = " update produtos set saídas = saídas + ? where estoque_codigo=?"

                cmd = New OleDbCommand(MySql, ConexaoProduto)
                cmd.Parameters.AddWithValue("?", MydrPedido("qte") & "")
                cmd.Parameters.AddWithValue("?", MydrPedido("produto") & "")
                ' This reopen is needed from the second line onward, because the Finally below
                ' closes the connection after each update.
                If ConexaoProduto.State = ConnectionState.Closed Then Call cmd.Connection.Open()
                Try
                    cmd.CommandTimeout = 0
                    ' For example, a line with qte 3 adds 3 to saídas of the product row whose
                    ' estoque_codigo equals produto.
                    cmd.ExecuteNonQuery()
                    mensagens.Text = mensagens.Text & Now() & " - Estoque Atualizado " & NúmeroDoPedido & " Produto: " & Trim(MydrPedido("produto")) & vbCrLf
                    MeuLog.log(Now() & " - Estoque Atualizado " & NúmeroDoPedido & " Produto: " & Trim(MydrPedido("produto")), App_Path() & "Pedidositelog.dat")

                Catch Ex As Exception
                    Call EnviarEmail(" ", "Mivirio - Ocorreram Erros Durante Atualização do Estoque do Pedido: " & Trim(NúmeroDoPedido) & ", Produto: " & MydrPedido("produto") & " " & Err.Description, "", "", MailPriority.High, "", "")

                    mensagens.Text = mensagens.Text & Now() & " - *** Ocorreram Erros Durante Atualização do Estoque do Pedido: " & Trim(NúmeroDoPedido) & ", Produto: " & Trim(MydrPedido("produto")) & " " & Err.Description & vbCrLf
                    MeuLog.log(Now() & " - *** Ocorreram Erros Durante Atualização do Estoque do Pedido: " & Trim(NúmeroDoPedido) & ", Produto: " & Trim(MydrPedido("produto")) & " " & Err.Description, App_Path() & "Pedidositelog.dat")
                    ' The movement insert below is still attempted for this same line.
                    ws_erro = 1

                Finally
                    If ConexaoProduto.State = ConnectionState.Open Then
                        ConexaoProduto.Close()
                    End If
                End Try

                'Atualizando Movimento do Produto - Pedido
                mensagens.Text = mensagens.Text & Now() & " - Atualizando Movimento no Garmevio, Pedido: " & NúmeroDoPedido & " Código: " & Trim(MydrPedido("produto")) & vbCrLf
                MeuLog.log(Now() & " - Atualizando Movimento no Garmevio, Pedido: " & NúmeroDoPedido & " Código: " & Trim(MydrPedido("produto")), App_Path() & "Pedidositelog.dat")
                MySql = "INSERT INTO movimento (CodPro,Data,referência,tipo,CliFor,NumDoc,qte,Custo,ValUnitário,desconto,acrescimo,atualizado,vendedor,Hora,cliente)"
                ' Literal values fill referência with a blank, tipo with 'S', Custo, desconto and
                ' acrescimo with '0', and atualizado with 'S'. The nine ? marks map in order to
                ' CodPro, Data, CliFor, NumDoc, qte, ValUnitário, vendedor, Hora and cliente.
                MySql = MySql & " values (?,?,' ','S',?,?,?,'0',?,'0','0','S',?,?,?)"

                cmd = New OleDbCommand(MySql, ConexaoMovto)
                ' CodPro keeps only the first five characters of the product code, so "12345AB"
                ' becomes "12345".
                cmd.Parameters.AddWithValue("?", Mid(MydrPedido("produto"), 1, 5))
                cmd.Parameters.AddWithValue("?", MydrPedido("data") & "")
                ' CliFor receives the order's cliente field, while the cliente column further on
                ' receives the upper-cased nome.
                cmd.Parameters.AddWithValue("?", MydrPedido("cliente"))
                cmd.Parameters.AddWithValue("?", CStr(NúmeroDoPedido))
                cmd.Parameters.AddWithValue("?", MydrPedido("qte") & "")
                cmd.Parameters.AddWithValue("?", MydrPedido("valor") & "")
                cmd.Parameters.AddWithValue("?", MydrPedido("vendedor"))
                cmd.Parameters.AddWithValue("?", MydrPedido("hora") & "")
                cmd.Parameters.AddWithValue("?", UCase(MydrPedido("nome")))
                ' As with the stock update, this reopens the connection that the previous line's
                ' Finally closed.
                If ConexaoMovto.State = ConnectionState.Closed Then Call cmd.Connection.Open()
                Try
                    cmd.CommandTimeout = 0
                    cmd.ExecuteNonQuery()
                    mensagens.Text = mensagens.Text & Now() & " - Movimento Atualizado " & NúmeroDoPedido & " Produto: " & Trim(MydrPedido("produto")) & vbCrLf
                    MeuLog.log(Now() & " - Movimento Atualizado " & NúmeroDoPedido & " Produto: " & Trim(MydrPedido("produto")), App_Path() & "Pedidositelog.dat")

                Catch Ex As Exception
                    Call EnviarEmail(" ", "Mivirio - Ocorreram Erros Durante Atualização do Movimento do Pedido: " & Trim(NúmeroDoPedido) & ", Produto: " & Trim(MydrPedido("produto")) & " " & Err.Description, "", "", MailPriority.High, "", "")
                    mensagens.Text = mensagens.Text & Now() & " - *** Ocorreram Erros Durante Atualização do Movimento, Pedido: " & Trim(NúmeroDoPedido) & ", Produto: " & Trim(MydrPedido("produto")) & " " & Err.Description & vbCrLf
                    MeuLog.log(Now() & " - *** Ocorreram Erros Durante Atualização do Movimento, Pedido: " & Trim(NúmeroDoPedido) & ", Produto: " & Trim(MydrPedido("produto")) & " " & Err.Description, App_Path() & "Pedidositelog.dat")
                    ws_erro = 1
                Finally
                    If ConexaoMovto.State = ConnectionState.Open Then
                        ConexaoMovto.Close()
                    End If
                End Try
            End While

        Catch ex As Exception
            ' This is reached when the order query or reading fails, or when a call inside an
            ' inner Catch throws. Stock and movement rows already written for earlier lines stay
            ' in place, and the remaining lines are skipped.
            Call EnviarEmail(" ", "Mivirio - Erro Durante Abertura da Conexão Produto, Atualizando Estoque/Movimento: " & NúmeroDoPedido & " " & Err.Description, "", "", MailPriority.High, "", "")
            mensagens.Text = mensagens.Text & Now() & " - *** Erro Durante Abertura da Conexão Produto, Atualizando Estoque/Movimento: " & NúmeroDoPedido & " " & Err.Description
            MeuLog.log(Now() & " - *** Erro Durante Abertura da Conexão Produto, Atualizando Estoque/Movimento: " & NúmeroDoPedido & " " & Err.Description, App_Path() & "Pedidositelog.dat")
            ws_erro = 1
        End Try

        ' This final cleanup closes connections that an exception left open.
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

End Class
