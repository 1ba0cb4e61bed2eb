' Checks whether an order number already exists in the pedidos table of the Garmevio database,
' reporting each step to the on-screen messages box and the log file. If a matching row is found,
' it flags the order with ws_erro = 1; otherwise it hands the order to GravarPedidoGarmevio while
' the lookup reader is still open. The SQL text, command, connection and reader are fields shared
' with the rest of the form.
Imports System.Data.OleDb

Partial Public Class PedidoSiteServer
    Inherits System.Windows.Forms.Form

    Private Sub VerificarPedidoGarmevio(ByVal NúmeroDoPedido As Integer)
        mensagens.Text += Now & " - Verificando Pedido: " & NúmeroDoPedido & ", no Banco de Dados Garmevio." & vbCrLf
        MeuLog.log(Now & " - Verificando Pedido: " & NúmeroDoPedido & ", no Banco de Dados Garmevio.", App_Path() & "Pedidositelog.dat")
        ' For example, order 1234 gives the query "select * from pedidos where número=1234".
        MySql = " select * from pedidos where número=" & NúmeroDoPedido
        ConexaoGarmevio = New OleDbConnection(Me.connectionStringGarmevio)
        cmd = New OleDbCommand(Me.MySql, ConexaoGarmevio)
        Try
            If ConexaoGarmevio.State = ConnectionState.Closed Then cmd.Connection.Open()
            cmd.CommandTimeout = 0
            ' Closing this reader also closes its connection, so the Close in Finally releases
            ' both, even after GravarPedidoGarmevio has put a new connection in ConexaoGarmevio.
            Me.MyDr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            ' Any matching row counts as a duplicate.
            If Me.MyDr.Read = True Then
                mensagens.Text += Now & " - Pedido: " & NúmeroDoPedido & ", Já Consta No banco de Dados Garmevio, Verificar." & vbCrLf
                MeuLog.log(Now & " - Pedido: " & NúmeroDoPedido & ", Já Consta No banco de Dados Garmevio, Verificar.", App_Path() & "Pedidositelog.dat")
                ' Only this path sets ws_erro here.
                ws_erro = 1
            Else
                GravarPedidoGarmevio(NúmeroDoPedido)
            End If
        Catch ex As Exception
            ' Errors are only reported, so ws_erro keeps its earlier value.
            mensagens.Text += Now & " - Pedido: " & NúmeroDoPedido & "  " & Err.Description & vbCrLf
            MeuLog.log(Now & " - Pedido: " & NúmeroDoPedido & "  " & Err.Description, App_Path() & "Pedidositelog.dat")
        Finally
            ' Runs on every path, including after errors.
            If MyDr IsNot Nothing Then MyDr.Close() : MyDr = Nothing
        End Try
    End Sub 'fim verificarpedidowalleg

End Class
