' Checks incoming site orders against the Pedidos database and validates their item totals before
' further processing. VerificarPedidoSite looks the order number up: a match raises ws_erro, sends
' an alert email and may advance the stored last-order counter, while a new order resets the
' shared totals. VerificarTotalItens then recomputes those totals from PedidoModel's items and
' flags a divergence through ws_erro. Both report every step to the mensagens box and to
' Pedidositelog.dat.
Imports System.Data.OleDb
Imports System
Imports System.Math
Imports BLL
Imports Model
Imports System.Data
Imports System.Net.Mail
Imports System.Xml.XPath
Imports System.ComponentModel

Partial Public Class PedidoSiteServer
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' ws_erro ends as 1 when a row with this number exists and 0 when none does; an exception
    ''' leaves it unchanged.
    ''' </summary>
    Private Sub VerificarPedidoSite(ByVal NúmeroDoPedido As Integer)
        mensagens.Text = mensagens.Text & Now & " - " & "Verificando Pedido no Banco de Dados Pedidos: " & PróximoPedido.Text & vbCrLf
        MeuLog.log(Now & " - " & "Verificando Pedido no Banco de Dados Pedidos: " & PróximoPedido.Text, App_Path() & "Pedidositelog.dat")

        ConexaoPedidos = New OleDb.OleDbConnection(connectionStringPedidos)

        ' The number is an Integer, so the concatenation yields a plain numeric literal in the
        ' SQL.
        MySql = " select * from pedidos where número=" & NúmeroDoPedido

        cmd = New OleDb.OleDbCommand(MySql, ConexaoPedidos)

        Try
            If ConexaoPedidos.State = ConnectionState.Closed Then
                cmd.Connection.Open()
            End If
            ' A timeout of 0 makes the command wait without limit.
            cmd.CommandTimeout = 0
            MyDr = cmd.ExecuteReader(CommandBehavior.CloseConnection)

            If MyDr.Read() Then
                mensagens.Text = mensagens.Text & Now & " - " & "*** Pedido: " & NúmeroDoPedido & ", Já Consta No banco de Dados Pedidos.mdb, Verificar." & vbCrLf
                MeuLog.log(Now & " - " & "*** Pedido: " & NúmeroDoPedido & ", Já Consta No banco de Dados Pedidos.mdb, Verificar.", App_Path() & "Pedidositelog.dat")
                EnviarEmail(" ", "Lojcomm - Pedido: " & NúmeroDoPedido & ", - Já Consta No banco de Dados Pedidos.mdb, Verificar.", " ", " ", MailPriority.High, "", "")
                ws_erro = 1
                If LerLoja = "1" Then
                    ' For store "1" the counter text is advanced by one, so "1500" becomes 1501;
                    ' text that CDbl cannot convert throws into the outer Catch.
                    Me.PedidoLojComm.Text = (CDbl(Me.PedidoLojComm.Text) + 1)
                    MySql = " update status set UltimoPedido = '" & Me.PedidoLojComm.Text & "'"
                End If

                ' A second connection is opened because the reader still holds the first. MySql
                ' holds the update only when LerLoja is "1"; otherwise it still holds the select
                ' built above.
                ConexaoPedidos = New OleDb.OleDbConnection(connectionStringPedidos) 'CONEXAO COM O BANDO DE DADOS PEDIDO
                cmd = New OleDb.OleDbCommand(MySql, ConexaoPedidos)
                Try
                    If ConexaoPedidos.State = ConnectionState.Closed Then
                        cmd.Connection.Open()
                    End If
                    cmd.CommandTimeout = 0
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    MeuLog.log(Now() & " - " & "Erro Durante Atualização do Status do Último Pedido, Loja: " & LerLoja & " " & Err.Description, App_Path() & "Pedidositelog.dat")
                    mensagens.Text = mensagens.Text & Now() & " - " & "Erro Durante Atualização do Status do Último Pedido, Loja: " & LerLoja & " " & Err.Description & vbCrLf
                    EnviarEmail(" ", "Lojcomm - Erro Durante Atualização do Status do Último Pedido, Loja: " & LerLoja & " " & Err.Description, " ", " ", MailPriority.High, "", "")
                Finally
                    MeuLog.log(Now & " - " & "Status do Último Pedido Atualizado, Loja : " & LerLoja, App_Path() & "Pedidositelog.dat")
                    mensagens.Text = mensagens.Text & Now & " - " & "Status do Último Pedido Atualizado, Loja : " & LerLoja & vbCrLf
                End Try
            Else
                ' A new order starts from zero totals. This is the only place
                ' ws_TotalItensDoPedido is reset, so the parameterless VerificarTotalItens
                ' accumulates onto it from here.
                ws_TotalDoPedido = 0
                ws_TotalItensDoPedido = 0
                ws_QteItens = 0
                ws_erro = 0
            End If

        Catch ex As Exception
            ' Errors are reported using the number held in PedidoModel.
            EnviarEmail(" ", "Lojcomm - Erro - Verificar_Pedido_Site do Pedido: " & PedidoModel.número & " " & Err.Description, " ", " ", MailPriority.High, "", "")
            mensagens.Text = mensagens.Text & Now & " - " & "*** Erro - Verificar_Pedido_Site do Pedido: " & PedidoModel.número & " " & Err.Description & vbCrLf
            MeuLog.log(Now & " - " & "*** Erro - Verificar_Pedido_Site do Pedido: " & PedidoModel.número & " " & Err.Description, App_Path() & "Pedidositelog.dat")
        Finally
            ' Closing the reader also closes the first connection, through CloseConnection.
            ' ConexaoPedidos is then the second connection, or the first when no reader was made.
            If MyDr IsNot Nothing Then
                MyDr.Close()
                MyDr = Nothing
            End If
            If ConexaoPedidos.State = ConnectionState.Open Then ConexaoPedidos.Close()
        End Try
    End Sub

    Private Sub VerificarTotalItens(ByVal NúmeroDoPedido As Integer)
        If Trim(Me.PedidoModel.Situação) = "AGUARDANDO PAGAMENTO" Then
            ' An order awaiting payment takes the value of the Geral/CodigoReserva setting; any
            ' other situation uses "1".
            Me.PedidoModel.Operação = (Val(Fu_le_Meuini("Geral", "CodigoReserva", 4)))
        Else
            Me.PedidoModel.Operação = "1"
        End If
    End Sub

    ''' <summary>
    ''' Runs the same Operação selection as the overload above, after checking that the item total
    ''' matches the order total plus the discount.
    ''' </summary>
    Private Sub VerificarTotalItens()
        mensagens.Text = mensagens.Text & Now & " - " & "Verificando Totais do Pedido: " & PróximoPedido.Text & vbCrLf
        MeuLog.log(Now & " - " & "Verificando Totais do Pedido: " & PróximoPedido.Text, App_Path() & "Pedidositelog.dat")

        ws_TotalDoPedido = 0
        ws_QteItens = 0

        For i As Integer = 0 To (PedidoModel.ModelItensDoPedido.Count - 1)
            ' The grand total includes freight lines.
            ws_TotalDoPedido += PedidoModel.ModelItensDoPedido(i).valor * PedidoModel.ModelItensDoPedido(i).qte
            ' Freight lines are left out of the item count and the item total. For example, 2×50
            ' plus a Frete line of 1×20 gives a total of 120, a count of 2 and an item total of
            ' 100.
            If PedidoModel.ModelItensDoPedido(i).Descrição = "Frete" Then
                Continue For
            End If
            ws_QteItens += PedidoModel.ModelItensDoPedido(i).qte
            ws_TotalItensDoPedido += PedidoModel.ModelItensDoPedido(i).valor * PedidoModel.ModelItensDoPedido(i).qte
        Next

        ws_erro = 0
        ' The discount is the recomputed total minus the site's total, rounded to two places. With
        ' 120 against 110, it is 10.00.
        PedidoModel.desconto = FormatNumber(ws_TotalDoPedido - PedidoModel.TotalDoPedido, 2)
        ' The check fails only when rounding changed the difference, for example a raw difference
        ' of 10.126 stored as 10.13.
        If ws_TotalDoPedido <> PedidoModel.desconto + PedidoModel.TotalDoPedido Then
            EnviarEmail(" ", "Lojcomm - Divergencia de Valores Na Leitura do Pedido: " & PedidoModel.número, " ", " ", MailPriority.High, "", "")
            mensagens.Text = mensagens.Text & Now & " - " & "*** Divergencia de Valores Na Leitura do Pedido: " & PedidoModel.número & vbCrLf
            MeuLog.log(Now & " - " & "*** Divergencia de Valores Na Leitura do Pedido: " & PedidoModel.número, App_Path() & "Pedidositelog.dat")
            ws_erro = 1

            ' On a divergence the shared reader is closed, but only while the connection is still
            ' open.
            If ConexaoPedidos.State = ConnectionState.Open Then
                MyDr.Close()
                MyDr = Nothing
            End If
        End If

        ws_TotalDoPedido = TrocaVirgula(ws_TotalDoPedido)
        If Trim(Me.PedidoModel.Situação) = "AGUARDANDO PAGAMENTO" Then
            Me.PedidoModel.Operação = (Val(Fu_le_Meuini("Geral", "CodigoReserva", 4)))
        Else
            Me.PedidoModel.Operação = "1"
        End If
    End Sub
End Class
