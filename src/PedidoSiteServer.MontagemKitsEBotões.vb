' Recomputes the stock of each active kit from its components, then sends it to the web store and
' writes it to the local produtos table; the file also holds several button handlers.
' VerificarMontagemKits walks the active kits from the orders database and reads each kit's
' components. It looks up each component's stock in produtos over the second connection and keeps
' the smallest per-kit count. The connections, readers, command and SQL text are fields of the
' form, so each method reassigns them before use and closes the connections afterwards. The
' handlers confirm and start a full price update, store the typed LojComm order number, restart
' the monitoring timers and read the highest order number into the text box.
Imports System.Data.OleDb
Imports System.Net.Mail
Partial Public Class PedidoSiteServer
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' For each kit the result is how many kits the components can supply: the minimum, over its
    ''' components, of usable stock divided by the component's quantity in the kit. Failures in
    ''' opening, component lookup, site sending and local update are emailed, shown in mensagens and
    ''' logged.
    ''' </summary>
    Private Sub VerificarMontagemKits()
        Dim kit As String = ""
        Dim Estoque As Decimal = 0
        Dim EstoqueMens As Decimal = 0
        Dim Qtdekit As Decimal = 0
        Dim QtdeItem As String
        Dim Primeira As Boolean = True
        Dim EstoqueKit As Decimal = 0

        MeuLog.log(" ", App_Path() + "Pedidositelog.dat")
        Me.mensagens.Text = Me.mensagens.Text + Now + " - Montagem de Kits" & vbCrLf
        MeuLog.log(Now + " - Montagem de Kits " + Err.Description, App_Path() + "Pedidositelog.dat")

        ' Only kits whose ativa column holds the text 'true' are read. The reader uses
        ' CloseConnection, so closing it at the end also closes ConexaoPedidos.
        Me.MySql = " select * from Kits where ativa ='true' "
        ConexaoPedidos = New System.Data.OleDb.OleDbConnection(Me.connectionStringPedidos)
        Me.cmd = New System.Data.OleDb.OleDbCommand(Me.MySql, ConexaoPedidos)

        Try
            If ConexaoPedidos.State = ConnectionState.Closed Then ConexaoPedidos.Open()
            cmd.CommandTimeout = 0
            MyDrKits = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            ' The product connection is opened once, before the loop, for every component lookup
            ' and kit update below. If either open fails, the catch reports it and leaves without
            ' processing any kit.
            If ConexaoGarmevio.State = ConnectionState.Closed Then ConexaoGarmevio.Open()
        Catch ex As Exception
            EnviarEmail(" ", "Lojcomm - Ocorreram Erros Durante Abertura de Conexão em Verificar montagem Kits. " + Err.Description, " ", " ", MailPriority.High, "", "")
            Me.mensagens.Text = Me.mensagens.Text + Now + " - *** " + "Ocorreram Erros Durante Abertura de Conexão em Verificar montagem Kits." + Err.Description + vbCrLf
            MeuLog.log(Now + " - *** " + "Ocorreram Erros Durante Abertura de Conexão em Verificar montagem Kits. " + Err.Description, App_Path() + "Pedidositelog.dat")
            If ConexaoPedidos.State = ConnectionState.Open Then ConexaoPedidos.Close()
            Exit Sub
        End Try

        If MyDrKits.HasRows Then

            While MyDrKits.Read()

                kit = MyDrKits("codpro")

                MeuLog.log(" ", App_Path() + "Pedidositelog.dat")
                Me.mensagens.Text = Me.mensagens.Text + Now + " - Lendo Kit: " + kit & vbCrLf
                MeuLog.log(Now + " - Lendo Kit:  " + kit, App_Path() + "Pedidositelog.dat")
                QtdeItem = 0

                ' OleDb binds ? placeholders by position, so the parameter name is only a label.
                Me.MySql = " select * from KitsItens where codKit=?"
                Me.cmd = New System.Data.OleDb.OleDbCommand(Me.MySql, ConexaoPedidos)
                Me.cmd.Parameters.AddWithValue("@codKit", kit)
                If ConexaoPedidos.State = ConnectionState.Closed Then ConexaoPedidos.Open()
                cmd.CommandTimeout = 0
                MyDrKitsItens = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                ' Reset per kit so the minimum is taken only over this kit's components, and a kit
                ' with no component read sends 0, not the previous kit's stock.
                Primeira = True
                EstoqueKit = 0

                While MyDrKitsItens.Read()

                    Me.mensagens.Text = Me.mensagens.Text + Now + " - Lendo Item: " & MyDrKitsItens("codpro") & vbCrLf
                    MeuLog.log(Now + " - Lendo Item: " & MyDrKitsItens("codpro"), App_Path() + "Pedidositelog.dat")

                    ' Component stock comes from produtos in the second database, keyed by the
                    ' component's codpro.
                    Me.MySql = " select estoque_codigo,estoque_custoMédio,estoque_anterior,entradas,saídas,estoque_minimo,estoque_reserva  from produtos where estoque_codigo=?"
                    Me.cmd = New System.Data.OleDb.OleDbCommand(Me.MySql, ConexaoGarmevio)
                    Me.cmd.Parameters.AddWithValue("@estoque_codigo", MyDrKitsItens("codpro").ToString())
                    Try
                        cmd.CommandTimeout = 0
                        MyDr = cmd.ExecuteReader(CommandBehavior.CloseConnection)

                        If MyDr.Read Then
                            ' Current stock is opening stock plus entries minus exits, e.g. 10 + 5
                            ' - 3 = 12.
                            Estoque = MyDr("estoque_anterior") + MyDr("entradas") - MyDr("saídas")
                            Qtdekit = MyDrKitsItens("qtde")
                            Me.mensagens.Text = Me.mensagens.Text + Now + " - Estoque Item: " + "Anterior: " & MyDr("estoque_anterior") & " Entradas: " & MyDr("entradas") & " Saídas: " & MyDr("saídas") & " Qtde no Kit: " & MyDrKitsItens("qtde") & " Estoque = " & Estoque & vbCrLf
                            MeuLog.log(Now + " - Estoque Item: " + "Anterior: " & MyDr("estoque_anterior") & " Entradas: " & MyDr("entradas") & " Saídas: " & MyDr("saídas") & " Qtde no Kit: " & MyDrKitsItens("qtde") & " Estoque = " & Estoque, App_Path() + "PedidositelogPagos.dat")

                            ' When the reserve is below current stock, both minimum and reserve
                            ' are held back and the result is floored at 0: stock 12, minimum 4
                            ' and reserve 2 give 6. Otherwise only the reserve is removed and no
                            ' floor is applied, so stock 12 with reserve 15 gives -3, and the kit
                            ' stock can then be negative.
                            If MyDr("estoque_reserva") < Estoque Then
                                Estoque = Estoque - MyDr("estoque_minimo") - MyDr("estoque_reserva")
                                If Estoque < 0 Then Estoque = 0
                            Else
                                Estoque = Estoque - MyDr("estoque_reserva")
                            End If

                            ' Decimal division keeps fractions: 6 units at 2 per kit gives 3,
                            ' while 7 would give 3.5. A qtde of 0 throws DivideByZeroException,
                            ' which the catch below reports, and that component then leaves
                            ' EstoqueKit unchanged.
                            EstoqueMens = Estoque / Qtdekit

                            ' The first component found seeds the minimum, and later ones can only
                            ' lower it. A component with no produtos row is skipped, so a kit
                            ' whose components all lack rows keeps 0.
                            If Primeira Then
                                EstoqueKit = EstoqueMens
                                Primeira = False
                            End If

                            If EstoqueMens < EstoqueKit Then
                                EstoqueKit = EstoqueMens
                            End If

                            Me.mensagens.Text = Me.mensagens.Text + Now + " - Estoque Item: " & MyDrKitsItens("codpro") & " = " & EstoqueKit & vbCrLf
                            MeuLog.log(Now + " - Estoque Item: " & MyDrKitsItens("codpro") & " = " & EstoqueKit, App_Path() + "PedidositelogPagos.dat")
                        End If

                    Catch ex As Exception
                        ' A failure for one component is reported and the loop goes on to the next
                        ' component, so the kit stock rests on the remaining ones.
                        EnviarEmail(" ", "Lojcomm - Ocorreram Erros Durante Verificação Do Estoque do Kit (VerificarMontagemKits) : " & MyDrKitsItens("codpro") & ", Do Pedido: " & PedidoModel.número & ". " & Err.Description, " ", " ", MailPriority.High, "", "")
                        Me.mensagens.Text = Me.mensagens.Text + Now + " - *** " + "Erro Durante Verificação do Estoque do Kit: " & MyDrKitsItens("codpro") & ", Do Pedido: " & PedidoModel.número & ". " & vbCrLf
                        MeuLog.log(Now + " - *** " + "Erro Durante Verificação do Estoque do Kit: " & MyDrKitsItens("codpro") & ", Do Pedido: " & PedidoModel.número & ". ", App_Path() + "Pedidositelog.dat")
                    Finally
                    End Try

                End While

                'atualizaçao do estoque

                Try

                    ' A blank kit code is neither sent nor written, and its computed stock is
                    ' dropped.
                    If Trim(kit) <> "" Then

                        Me.mensagens.Text = Me.mensagens.Text + Now + " - Atualizando Estoque no Site do Produto: " + kit + " Estoque: " + CStr(EstoqueKit) & vbCrLf

                        MeuLog.log(Now + " - Atualizando Estoque no Site do Produto: " + kit + " Estoque: " + CStr(EstoqueKit), App_Path() + "Pedidositelog.dat")

                        Try

                            ' If Fu_le_Meuini returns N, in either letter case, for these
                            ' arguments, the site is not updated; any other value sends the kit
                            ' stock. The local produtos update below runs either way.
                            If UCase(Fu_le_Meuini("Geral", "AtualizarEstoqueKit", 3)) = "N" Then
                            Else
                                Me.OctopusServer.setStock(BLL.PedidoSite.WebserviceToken, kit, EstoqueKit)
                            End If

                        Catch ex As Exception
                            ' A failed site call is reported but does not stop the local update
                            ' that follows.
                            EnviarEmail(" ", "Lojcomm - Ocorreram Erros Durante Envio do Estoque Para o Site (VerificarMontagemKits), Produto: " + kit + ", Do Pedido: " & PedidoModel.número & ". " + Err.Description, " ", " ", MailPriority.High, "", "")
                            Me.mensagens.Text = Me.mensagens.Text + Now + " - *** " + " Ocorreram Erros Durante Atualização do Estoque do Kit no Site : " + kit + ", Do Pedido: " & PedidoModel.número & ". "
                            MeuLog.log(Now + " - *** " + " Ocorreram Erros Durante Atualização do Estoque do Kit no Site : " + kit + ", Do Pedido: " & PedidoModel.número & ". ", App_Path() + "Pedidositelog.dat")
                        End Try

                        Me.mensagens.Text = Me.mensagens.Text + Now + " - Atualizando Estoque no Produto: " + kit + " Estoque: " + CStr(EstoqueKit) & vbCrLf
                        MeuLog.log(Now + " - Atualizando Estoque no Produto: " + kit + " Estoque: " + CStr(EstoqueKit), App_Path() + "Pedidositelog.dat")

                        ' Resets the kit's own produtos row so its opening stock equals the
                        ' computed kit stock and entries and exits start from 0. Placeholders bind
                        ' in order, stock first and then code, and the stock goes as text from
                        ' CStr, which uses the current culture's decimal separator.
                        MySql = " update produtos set estoque_anterior=? , entradas='0',saídas='0' where estoque_codigo=?"
                        cmd4 = New System.Data.OleDb.OleDbCommand(MySql, ConexaoGarmevio)
                        cmd4.Parameters.AddWithValue("@estoque_anterior", CStr(EstoqueKit))
                        cmd4.Parameters.AddWithValue("@estoque_codigo", kit)

                        ' Reopened if closed, so the update can still run when an earlier step
                        ' left the connection closed.
                        If ConexaoGarmevio.State = ConnectionState.Closed Then
                            ConexaoGarmevio.Open()
                        End If
                        Try
                            cmd4.CommandTimeout = 0
                            cmd4.ExecuteNonQuery()
                        Catch ex As Exception
                            EnviarEmail(" ", "Lojcomm - Ocorreram Erros Durante Atualização do Estoque do Kit no Garmevio (VerificarMontagemKits), Produto : " + kit + ", Do Pedido: " & PedidoModel.número & ". " + Err.Description, " ", " ", MailPriority.High, "", "")
                            Me.mensagens.Text = Me.mensagens.Text + Now + " - *** " + " Ocorreram Erros Durante Atualização do Estoque do Kit no Garmevio : " + kit + ", Do Pedido: " & PedidoModel.número & ". " + vbCrLf
                            MeuLog.log(Now + " - *** " + " Ocorreram Erros Durante Atualização do Estoque do Kit no Garmevio : " + kit + ", Do Pedido: " & PedidoModel.número & ". ", App_Path() + "Pedidositelog.dat")

                        End Try
                    End If
                Catch ex As Exception
                    ' Catches failures the inner blocks do not handle, such as reopening the
                    ' product connection, and then moves on to the next kit.
                    EnviarEmail(" ", "Lojcomm - Ocorreram Erros Durante Envio do Estoque do Kit (VerificarMontagemKits), Produto : " + kit + ", Do Pedido: " & PedidoModel.número & ". " + Err.Description, " ", " ", MailPriority.High, "", "")
                    Me.mensagens.Text = Me.mensagens.Text + Now + " - *** " + "Erro Durante Envio do Estoque do Kit: " + kit + ", Do Pedido: " & PedidoModel.número & ". " + vbCrLf
                    MeuLog.log(Now + " - *** " + "Erro Durante Envio do Estoque do Kit: " + kit + ", Do Pedido: " & PedidoModel.número & ". ", App_Path() + "Pedidositelog.dat")
                Finally

                End Try

            End While
        End If

        MeuLog.log(Now + " - Verificação de Kits Concluido.", App_Path() + "Pedidositelog.dat")
        MeuLog.log(" ", App_Path() + "Pedidositelog.dat")
        ' The item reader is assigned only inside the kit loop, so it is checked for Nothing
        ' before closing.
        If MyDrKitsItens IsNot Nothing Then MyDrKitsItens.Close()
        MyDrKits.Close()
        If ConexaoGarmevio.State = ConnectionState.Open Then ConexaoGarmevio.Close()
        If ConexaoPedidos.State = ConnectionState.Open Then ConexaoPedidos.Close()

    End Sub

    Private Sub AtualizarPreçosGeral_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AtualizarPreçosGeral.Click

        ' Answering No leaves with nothing changed; any other answer starts the full update.
        If MsgBox("Atenção!! Esta Rotina Atualiza Todos os Preços do Site, e Poderá Levar Muito Tempo, Confirma ?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
            Exit Sub
        End If

        ATualizarPreçosNoSiteGeral("0", 0)

    End Sub

    ''' <summary>
    ''' Writes the number typed in PedidoLojComm into UltimoPedido. The update has no WHERE, so
    ''' every row of status gets the value. A new connection is made on each call and closed in
    ''' Finally even after a failure.
    ''' </summary>
    Private Sub AtualizarLojComm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        MySql = " update status set UltimoPedido = ?"
        ConexaoPedidos = New System.Data.OleDb.OleDbConnection(Me.connectionStringPedidos)
        cmd = New System.Data.OleDb.OleDbCommand(MySql, ConexaoPedidos)
        cmd.Parameters.AddWithValue("@UltimoPedido", Me.PedidoLojComm.Text)

        Try
            If ConexaoPedidos.State = ConnectionState.Closed Then cmd.Connection.Open()
            cmd.CommandTimeout = 0
            cmd.ExecuteNonQuery()
            MsgBox("Número do Pedido LojComm, Atualizado.")

        Catch ex As Exception
            MsgBox("Erro Durante Atualização do Status do Último Pedido Lojcomm. ")
        Finally
            ConexaoPedidos.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Puts the form back into the monitoring state: of the buttons set here, only Parar and Pausar
    ''' stay enabled. Timer1 runs, Timer3 stops and the progress bar range is reset to 0 to 100,
    ''' with no database work done.
    ''' </summary>
    Private Sub Reativar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Reativar.Click

        Me.mensagens.Text = Me.mensagens.Text + Now + " - Reiniciando Monitoramento, Pedido LojComm: " + Me.PedidoLojComm.Text + " Pedido Loja2: " + Me.PedidoLoja2.Text + vbCrLf
        MeuLog.log(Now + " - Reiniciando Monitoramento, Pedido LojComm: " + Me.PedidoLojComm.Text + " Pedido Loja2: " + Me.PedidoLoja2.Text, App_Path() + "Pedidositelog.dat")

        Me.Monitorar.Enabled = False
        Me.Parar.Enabled = True
        Me.Pausar.Enabled = True
        Me.Sair.Enabled = False
        Me.Verificarpagos.Enabled = False
        Me.AtualizarPreçosGeral.Enabled = False
        Me.Timer1.Enabled = True
        Me.Timer3.Enabled = False
        Me.ToolStripProgressBar1.Minimum = 0
        Me.ToolStripProgressBar1.Maximum = 100

    End Sub

    Private Sub ÚltimoPedidoSite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Reads over the ConexaoPedidos connection already held by the form; no connection is
        ' created here.
        Me.MySql = " select max(número) as Máximo from pedidos"
        Me.cmd = New System.Data.OleDb.OleDbCommand(Me.MySql, ConexaoPedidos)

        Try
            If ConexaoPedidos.State = ConnectionState.Closed Then ConexaoPedidos.Open()
            cmd.CommandTimeout = 0
            MyDr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            ' When pedidos is empty, max returns null. Any error here is discarded and the box
            ' keeps its previous text; the connection is closed either way.
            If MyDr.Read Then Me.PedidoLojComm.Text = MyDr("máximo")
        Catch ex As Exception
        Finally
            ConexaoPedidos.Close()
        End Try

    End Sub

End Class
