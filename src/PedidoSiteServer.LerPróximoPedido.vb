Imports System.ComponentModel
Imports Model
Imports System.Threading
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web.Services.Protocols
Imports System.Net.Mail
Imports BLL
Imports System.Net.Sockets

Partial Public Class PedidoSiteServer
    Inherits System.Windows.Forms.Form

    ' Set when the customer or a product of the order could not be written, so the order is read
    ' again on the next tick.
    Private PedidoComErro As Boolean

    ''' <summary>
    ''' Reads the order numbered one past PedidoLojComm from the web service into PedidoModel and
    ''' then runs the item total, customer and product checks. If the order is not found, cannot be
    ''' read or has a product error, the method leaves with Timer1 on and Timer2 off and the counter
    ''' unchanged, so the same number is tried again on the next tick. Otherwise the counter
    ''' advances and is saved.
    ''' </summary>
    Private Sub LerPróximoPedido() 'Lê próximo pedido não lido ainda... Guarda no Grid!
        ' A Manutencao setting of S, in any case, stops monitoring. Parar is enabled first because
        ' PerformClick on a disabled button raises no click, and Parar_Click is what turns Timer1
        ' off and resets the buttons.
        If UCase(Trim(Fu_le_Meuini("Geral", "Manutencao", 3))) = "S" Then
            Parar.Enabled = True
            Pausar.Enabled = True
            Parar.PerformClick()
            Timer1.Enabled = False
            Timer2.Enabled = False
            Timer3.Enabled = False

            mensagens.Text = mensagens.Text & Now & " - Monitoramento Interrompido, Para manutenção." & vbCrLf
            log(Now & " - Monitoramento Interrompido, Para manutenção.", App_Path() + "Pedidositelog.dat")
            Exit Sub
        End If

        Try
            ' VB adds the number to the text numerically, so a PedidoLojComm of 41 gives 42. Text
            ' that does not convert throws, and PróximoPedido keeps its previous value.
            PróximoPedido.Text = Trim(PedidoLojComm.Text + 1) 'Próximo Número de Pedido!!!
        Catch ex As Exception
            mensagens.Text = mensagens.Text & Now & " *** Erro Atualizando Próximo Pedido: " & PróximoPedido.Text & vbCrLf
            log(Now & " *** Erro Atualizando Próximo Pedido: " & PróximoPedido.Text, App_Path() + "Pedidositelog.dat")
        End Try
        Try
            ' New connection objects are built on every tick, so state from a previous order is
            ' not reused.
            ConexaoGarmevio = New OleDbConnection(connectionStringGarmevio)
            ConexaoMovto = New OleDbConnection(connectionStringMovto)
            ConexaoIbge = New OleDbConnection(ConnectionStringIbge)
        Catch ex As Exception
            mensagens.Text = mensagens.Text & Now & " *** Erro Iniciando Conexões " & vbCrLf
            log(Now & " *** Erro Iniciando Conexões", App_Path() + "Pedidositelog.dat")
        End Try
        If ConexaoGarmevio.State = ConnectionState.Open Then ConexaoGarmevio.Close()
        If ConexaoMovto.State = ConnectionState.Open Then ConexaoMovto.Close()
        If ConexaoIbge.State = ConnectionState.Open Then ConexaoIbge.Close()

        Cursor = Cursors.WaitCursor

        ' Parar and Pausar are disabled while the order is processed, because DoEvents below lets
        ' the form handle clicks during this work.
        Parar.Enabled = False
        Pausar.Enabled = False

        'Faz a leitura do pedido completo
        Dim data As New PedidoSite.OctopusWs2.OctopusWs2
        Try
            ' getOrder returns the order's XML and LerXML turns it into PedidoModel. A result of
            ' Nothing means the site has no such order yet.
            PedidoModel = pedidoBll.LerXML(data.getOrder(BLL.PedidoSite.WebserviceToken, PróximoPedido.Text))
            If PedidoModel Is Nothing Then
                Cursor = Cursors.Default
                mensagens.Text = mensagens.Text & Now & " - Pedido: " & PróximoPedido.Text & ", Não Encontrado no Site. (" & ws_ContaRegistros & ")" & vbCrLf
                log(Now & " - Pedido: " & PróximoPedido.Text & ", Não Encontrado no Site. (" & ws_ContaRegistros & ")", App_Path() + "Pedidositelog.dat")
                Parar.Enabled = True
                Pausar.Enabled = True
                Timer1.Enabled = True
                Timer2.Enabled = False
                Exit Sub
            End If
        Catch ex As Exception
            ' Any web service or XML failure is handled like a missing order: the counter is not
            ' advanced.
            mensagens.Text = mensagens.Text & Now & " - *** Erro Durante Captura de Pedidos (LerXML). " & Err.Description & vbCrLf
            log(Now & " - *** Erro Durante Captura de Pedidos (LerXML). " & Err.Description, App_Path() + "Pedidositelog.dat")
            Parar.Enabled = True
            Pausar.Enabled = True
            Timer1.Enabled = True
            Timer2.Enabled = False
            Exit Sub
        End Try
        Application.DoEvents()

        log(Now & " - " & "Verificar Total de Itens (" & PedidoModel.número & ") ", App_Path() + "Pedidositelog.dat")
        VerificarTotalItens()

        ' Cleared before the checks so that only failures in this order count.
        PedidoComErro = False
        log(Now & " - " & "Verificar Cliente (" & PedidoModel.ModelCliente.CgcCpf & ") ", App_Path() + "Pedidositelog.dat")
        Verificar_Cliente(PedidoModel.ModelCliente.CgcCpf)

        log(Now & " - " & "Verificar Produtos... ", App_Path() + "Pedidositelog.dat")
        Verificar_ProdutosSite(PedidoModel.número)

        Verificar_Produtos(PedidoModel.número)
        ' A product failure abandons the order before the counter moves, so the whole order is
        ' read again later.
        If PedidoComErro Then
            Cursor = Cursors.Default
            Parar.Enabled = True
            Pausar.Enabled = True
            Timer1.Enabled = True
            Timer2.Enabled = False
            Exit Sub
        End If

        ' A cancelled order skips VerificarPedidoGarmevio but still advances the counter below.
        If PedidoModel.Situação <> "CANCELADO" Then
            VerificarPedidoGarmevio(PedidoModel.número)
        End If
        If Imprimir.Checked = True Then
            Try
                ' ImprimirTodos is trimmed but not upper-cased, so only an upper-case S prints
                ' every order through Button4's click. Any other value prints only orders whose
                ' Situação is PAGO.
                If Trim(Fu_le_Meuini("Geral", "ImprimirTodos", 3)) = "S" Then
                    mensagens.Text = mensagens.Text & Now & " - " & "Imprimindo Pedido: " & PedidoModel.número & vbCrLf
                    log(Now & " - " & "Imprimindo Pedido: " & PedidoModel.número, App_Path() + "Pedidositelog.dat")
                    Button4.PerformClick()
                Else
                    If Trim(PedidoModel.Situação) = "PAGO" Then
                        mensagens.Text = mensagens.Text & Now & " - " & "Imprimindo Pedido Pago: " & PedidoModel.número & vbCrLf
                        log(Now & " - " & "Imprimindo Pedido Pago: " & PedidoModel.número, App_Path() + "Pedidositelog.dat")
                        ImprimirPedido()
                    End If
                End If
            Catch ex As Exception
                ' A printing failure is reported but does not stop the counter from advancing.
                EnviarEmail(" ", "Lojcomm - Erro Durante Impressão do Pedido: " & PedidoModel.número & " " & Err.Description, "", "", MailPriority.High, "", "")
                mensagens.Text = mensagens.Text & Now & "Erro Durante Impressão do Pedido: " & PedidoModel.número & " " & Err.Description & vbCrLf
                log(Now & " - Erro Durante Impressão do Pedido: " & PedidoModel.número & " " & Err.Description, App_Path() + "Pedidositelog.dat")
            End Try
        End If
        ' The counter advances only after the checks above, for example from 41 to 42, and the new
        ' number is saved as status.pedidovenda. If the update fails, the text box already holds
        ' the new number.
        PedidoLojComm.Text = PedidoLojComm.Text + 1 'Atualiza PedidoLojcomm
        MySql = " update status set pedidovenda = " & PedidoLojComm.Text
        Conexao = New OleDbConnection(connectionStringGarmevio)
        cmd = New OleDbCommand(MySql, Conexao)
        Try
            If Conexao.State = ConnectionState.Closed Then cmd.Connection.Open()
            cmd.CommandTimeout = 0 'Sem timeout devido ao grande volume de registros
            cmd.ExecuteNonQuery()
            log(Now & " - " & "Status do Último Pedido Lojcomm Atualizado: " & PedidoLojComm.Text, App_Path() + "Pedidositelog.dat")
            mensagens.Text = mensagens.Text & Now & " - " & "Status do Último Pedido Lojcomm Atualizado: " & PedidoLojComm.Text & vbCrLf
        Catch ex As Exception
            log(Now & " - " & "Erro Durante Atualização do Status do Último Pedido Lojcomm: " & PedidoLojComm.Text & " " & Err.Description, App_Path() + "Pedidositelog.dat")
            mensagens.Text = mensagens.Text & Now & " - " & "Erro Durante Atualização do Status do Último Pedido Lojcomm: " & PedidoLojComm.Text & " " & Err.Description & vbCrLf
            EnviarEmail(" ", "Lojcomm - " & "Erro Durante Atualização do Status do Último Pedido Lojcomm: " & PedidoLojComm.Text & " " & Err.Description, " ", " ", MailPriority.High, "", "")
        Finally
            If Conexao.State = ConnectionState.Open Then Conexao.Close()
        End Try

        mensagens.Text = mensagens.Text & Now & " - " & "Pedido Concluído - " & PedidoModel.número & vbCrLf
        log(Now & " - " & "Pedido Concluído - " & PedidoModel.número, App_Path() + "Pedidositelog.dat")
        log(" ", App_Path() + "Pedidositelog.dat")
        Cursor = Cursors.Default
        Parar.Enabled = True
        Pausar.Enabled = True

        ' The grid is refreshed only after an order has been completed.
        AtualizarGrid()

        'Próximo Pedido
        ws_ContaRegistros = ws_ContaRegistros + 1

        'fecha conexões
        If ConexaoPedidos.State = ConnectionState.Open Then ConexaoPedidos.Close()
        If ConexaoGarmevio.State = ConnectionState.Open Then ConexaoGarmevio.Close()
        If ConexaoMovto.State = ConnectionState.Open Then ConexaoMovto.Close()
        If ConexaoIbge.State = ConnectionState.Open Then ConexaoIbge.Close()

        ' Timer2 is turned off and Timer1 is turned on, as on the early exits, so the next order
        ' is read on Timer1's next tick.
        Timer2.Enabled = False
        Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' For each non-freight line, looks up the line's site product code as a barcode in produtos. A
    ''' match replaces the line's produto with the internal code. With no match, a new internal code
    ''' is taken and the product is inserted. The first failing line sets PedidoComErro.
    ''' </summary>
    Private Sub Verificar_Produtos(NúmeroDoPedido As Integer)
        mensagens.Text = mensagens.Text & Now & " - " & "Verificando Produtos: " & PedidoModel.número & vbCrLf
        log(Now & " - " & "Verificando Produtos: " & PedidoModel.número, App_Path() + "Pedidositelog.dat")

        ConexaoGarmevio = New OleDbConnection(connectionStringGarmevio)
        ConexaoPedidos = New OleDbConnection(connectionStringPedidos)
        Try
            Dim X As Integer
            For X = 0 To PedidoModel.ModelItensDoPedido.Count - 1
                ' Freight lines are skipped, as in VerificarKits.
                If PedidoModel.ModelItensDoPedido(X).Descrição = "Frete" Then Continue For
                MySql = " SELECT * FROM produtos WHERE estoque_codbarras= ?"
                cmd = New OleDbCommand(MySql, ConexaoGarmevio)
                cmd.Parameters.AddWithValue("?", Trim(PedidoModel.ModelItensDoPedido(X).produto))
                Try
                    If ConexaoGarmevio.State = ConnectionState.Closed Then cmd.Connection.Open()
                    cmd.CommandTimeout = 0 'Sem timeout devido ao grande volume de registros
                    ' With CloseConnection, closing MyDr also closes ConexaoGarmevio, which is why
                    ' the state is checked and the connection reopened on each pass.
                    MyDr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                    If Not MyDr.Read Then
                        ' The reader is closed before the helper calls, which also closes
                        ' ConexaoGarmevio.
                        MyDr.Close()
                        VerificarImpostoIBPT(Trim(PedidoModel.ModelItensDoPedido(X).NCM))
                        VerificarUltimoProduto()
                        ' The order of these two lines matters: the site code is copied into
                        ' CodBarras before produto is overwritten with CódigoProduto. Reversing
                        ' them would lose the site code.
                        PedidoModel.ModelItensDoPedido(X).CodBarras = PedidoModel.ModelItensDoPedido(X).produto
                        PedidoModel.ModelItensDoPedido(X).produto = CódigoProduto


                        ' The insert text is built in the shared MySql field before IncluirProduto
                        ' is called.
                        MySql = " insert into produtos(estoque_codigo,estoque_codbarras,estoque_referência,estoque_descrição,estoque_descrição2,"
                        MySql = MySql & "ncm,sittributária,estoque_unidade,tributo,tributoST,cest,estoque_tabela,estoque_pesoliq) values('"
                        MySql = MySql & CódigoProduto

                        ' CodBarras is Nothing here only when the line's site code was Nothing. In
                        ' that case, the new internal code is written as the barcode.
                        If PedidoModel.ModelItensDoPedido(X).CodBarras Is Nothing Then
                            MySql = MySql & "','" & Trim(PedidoModel.ModelItensDoPedido(X).produto)
                        Else
                            MySql = MySql & "','" & Trim(PedidoModel.ModelItensDoPedido(X).CodBarras)
                        End If

                        ' The description is split across two 65-character columns. A
                        ' 100-character description gives 65 and 35 characters, and text beyond
                        ' 130 characters is dropped. Mid returns an empty string when the start is
                        ' past the end.
                        MySql = MySql & "',' ','" & Mid(Trim(PedidoModel.ModelItensDoPedido(X).Descrição), 1, 65)
                        MySql = MySql & "','" & Mid(Trim(PedidoModel.ModelItensDoPedido(X).Descrição), 66, 65)
                        MySql = MySql & "','" & Trim(PedidoModel.ModelItensDoPedido(X).NCM)
                        MySql = MySql & "','" & Trim(PedidoModel.ModelItensDoPedido(X).CST) & " "
                        MySql = MySql & "','UN'"


                        ' Tributo and TributoST are shared fields, read as they stand after
                        ' VerificarImpostoIBPT and VerificarUltimoProduto have run.
                        MySql = MySql & ",'" & Tributo & "'"
                        MySql = MySql & ",'" & TributoST & "','"
                        MySql = MySql & Trim(PedidoModel.ModelItensDoPedido(X).CEST) & "','"
                        ' Price and weight are turned into text with the current culture's number
                        ' format.
                        MySql = MySql & PedidoModel.ModelItensDoPedido(X).valor & "','"
                        MySql = MySql & PedidoModel.ModelItensDoPedido(X).Peso & "'"
                        MySql = MySql & ")"

                        IncluirProduto(PedidoModel.ModelItensDoPedido(X).produto)

                    Else
                        ' For a known product, only produto is switched to the internal
                        ' estoque_codigo, and CodBarras is left as it was.
                        PedidoModel.ModelItensDoPedido(X).produto = CStr(MyDr.Item("estoque_codigo"))
                        MyDr.Close()
                    End If
                Catch ex As Exception
                    mensagens.Text = mensagens.Text & Now & " - *** Ocorreram Erros Durante Leitura do Produto: " & PedidoModel.ModelItensDoPedido(X).CodBarras & ", do Pedido: " & PróximoPedido.Text & ". " & Err.Description & vbCrLf
                    log(Now & " - *** Ocorreram Erros Durante Leitura do Produto: " & PedidoModel.ModelItensDoPedido(X).CodBarras & ", do Pedido: " & PróximoPedido.Text & ". " & Err.Description, App_Path() + "Pedidositelog.dat")
                    ' A failure on one line flags the whole order, and the loop still goes on to
                    ' the remaining lines.
                    PedidoComErro = True
                End Try
            Next
        Catch ex As Exception
            ' A failure outside the per-line handler is logged here and does not set
            ' PedidoComErro.
            mensagens.Text = mensagens.Text & Now & " - *** Ocorreram Erros Durante Leitura dos Produtos do Pedido: " & PróximoPedido.Text & ". " & Err.Description & vbCrLf
            log(Now & " - *** Ocorreram Erros Durante Leitura dos Produtos, do Pedido: " & PróximoPedido.Text & ". " & Err.Description, App_Path() + "Pedidositelog.dat")
        End Try
    End Sub

End Class
