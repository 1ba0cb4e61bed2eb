' Expands kit products in the current order and checks order lines against kit components.
' VerificarKits walks PedidoModel's lines and looks each product up in the active Kits table. For
' a kit, it appends one line per KitsItens component with a share of the kit line's value, updates
' each component's site stock through OctopusServer, then removes the kit line.
' VerificarItensNosKits only flags, through LeuKit and ws_erro, whether any line's product is
' listed as a kit component. Both share the class fields ConexaoPedidos, cmd and MyDrKits. Both
' log progress to the mensagens box and Pedidositelog.dat, and send an alert mail on errors.
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.Net.Dns
Imports System.Environment
Imports System.Data.OleDb
Imports System.Web.Services
Imports Microsoft.Win32
Imports System.Xml.Serialization
Imports BLL
Imports BLL.PedidoSite

Partial Public Class PedidoSiteServer
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Changes PedidoModel.ModelItensDoPedido in place, so callers see the expanded item list. It
    ''' leaves LeuKit True when at least one line was an active kit.
    ''' </summary>
    Private Sub VerificarKits()
        mensagens.Text = mensagens.Text & Now() & " - Verificando Kits no Pedido: " & PedidoModel.número & vbCrLf
        MeuLog.log(Now() & " - Verificando Kits no Pedido: " & PedidoModel.número, App_Path() & "Pedidositelog.dat")
        ' vBaixa holds the kit's reference value from the Kits row, and vlFatorKit holds the value
        ' computed for each component line.
        Dim vBaixa As Decimal = 0
        Dim vlFatorKit As Decimal = 0
        ' Reset so LeuKit reflects only the kits found in this call.
        LeuKit = False
        ' A fresh connection is built on every call. VerificarItensNosKits reuses this field
        ' without creating its own.
        ConexaoPedidos = New System.Data.OleDb.OleDbConnection(connectionStringPedidos)
        Application.DoEvents()
        ' The lines are walked from the last to the first, so component lines appended below are
        ' not themselves looked up as kits, and removing a kit line shifts no line still to come.
        For i As Int32 = PedidoModel.ModelItensDoPedido.Count - 1 To 0 Step -1
            'Ignorar se for frete.

            If PedidoModel.ModelItensDoPedido.Item(i).Descrição = "Frete" Then
                ' Jumps straight to Next, so freight lines are never queried as kits.
                GoTo pulardescontoefrete
            End If

            mensagens.Text = mensagens.Text & Now() & " - Localizando Produto na Tabela Kits, Item: " & PedidoModel.ModelItensDoPedido.Item(i).produto & vbCrLf
            MeuLog.log(Now() & " - Localizando Produto na Tabela Kits, Item: " & PedidoModel.ModelItensDoPedido(i).produto, App_Path() & "Pedidositelog.dat")
            ' OleDb binds "?" placeholders by position, so the parameter name given below is only
            ' a label.
            MySql = " select * from Kits where codpro = ? and ativa ='true'"
            cmd = New OleDbCommand(MySql, ConexaoPedidos)
            cmd.Parameters.AddWithValue("@codpro", PedidoModel.ModelItensDoPedido.Item(i).produto)
            Try
                ' Readers are opened with CloseConnection, and closing one also closes the
                ' connection. Every query therefore reopens it if needed.
                If ConexaoPedidos.State = ConnectionState.Closed Then ConexaoPedidos.Open()
                cmd.CommandTimeout = 0
                ' Only the first matching active kit row is used, even if several match.
                MyDrKits = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                If MyDrKits.Read() Then
                    mensagens.Text = mensagens.Text & Now() & " - Produto Localizado na Tabela Kits, Verificando Item: " & PedidoModel.ModelItensDoPedido.Item(i).produto & vbCrLf
                    MeuLog.log(Now() & " - Produto Localizado na Tabela Kits, Verificando Item: " & PedidoModel.ModelItensDoPedido.Item(i).produto, App_Path() & "Pedidositelog.dat")
                    vBaixa = MyDrKits("valor")
                    LeuKit = True
                    MySql = " select * from KitsItens where codkit = ?"
                    cmd = New OleDbCommand(MySql, ConexaoPedidos)
                    ' Components are keyed by the kit row's codpro, which is the same product code
                    ' as the order line.
                    cmd.Parameters.AddWithValue("@codkit", MyDrKits("codpro"))
                    If ConexaoPedidos.State = ConnectionState.Closed Then ConexaoPedidos.Open()
                    cmd.CommandTimeout = 0
                    MyDrKitsItens = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                    If MyDrKitsItens.HasRows Then
                        mensagens.Text = mensagens.Text & Now() & " - Localizou Produto na Tabela Itens, Lendo Componentes: " & PedidoModel.ModelItensDoPedido.Item(i).produto & vbCrLf
                        MeuLog.log(Now() & " - Localizou Produto na Tabela Itens, Lendo Componentes: " & PedidoModel.ModelItensDoPedido.Item(i).produto, App_Path() & "Pedidositelog.dat")
                    End If
                    While MyDrKitsItens.Read()
                        mensagens.Text = mensagens.Text & Now() & " - calculando Valor do Kit." & vbCrLf
                        MeuLog.log(Now() & " - Calculando valor do Kit.", App_Path() & "Pedidositelog.dat")
                        ' Per-unit component value. When vBaixa > 0, it becomes that value's
                        ' percentage of the kit reference, applied to the line's actual value.
                        ' Example: valor 30, Qtde 3 gives 10. With vBaixa 50 that is 20%, and a
                        ' line valor of 45 gives 9. When vBaixa is zero or negative, the per-unit
                        ' value from KitsItens is kept as is.
                        vlFatorKit = MyDrKitsItens("valor") / MyDrKitsItens("Qtde")
                        If vBaixa > 0 Then
                            vlFatorKit = ((vlFatorKit / vBaixa) * 100)
                            vlFatorKit = (vlFatorKit * PedidoModel.ModelItensDoPedido(i).valor) / 100
                        End If

                        ' A new line object is created per component row, so each appended line is
                        ' independent.
                        Dim ItemKit As New Model.ItensDoPedido
                        Try


                            mensagens.Text = mensagens.Text & Now() & " - Inserindo Item: " & MyDrKitsItens("codpro") & vbCrLf
                            MeuLog.log(Now() & " - Inserindo Item: " & MyDrKitsItens("codpro"), App_Path() & "Pedidositelog.dat")
                            ItemKit.número = PedidoModel.número
                            ItemKit.produto = MyDrKitsItens("codpro")
                            ItemKit.Descrição = Trim(MyDrKitsItens("Descricao"))
                            ItemKit.valor = vlFatorKit
                            ' Component quantity scales with the number of kits ordered: 2 per kit
                            ' × 3 kits = 6.
                            ItemKit.qte = MyDrKitsItens("Qtde") * PedidoModel.ModelItensDoPedido(i).qte
                        Catch ex As Exception
                            mensagens.Text = mensagens.Text & Now() & " - *** Ocorreram Erros Obtendo Dados do Produto: " & MyDrKitsItens("codpro") & ", Do Pedido: " & PedidoModel.número & ". " & vbCrLf
                            MeuLog.log(Now() & " - *** Ocorreram Erros Obtendo Dados do Produto: " & MyDrKitsItens("codpro") & ", Do Pedido: " & PedidoModel.número & ". ", App_Path() & "Pedidositelog.dat")
                            ' The item is still appended after this handler, carrying only the
                            ' fields set before the failure.
                            EnviarEmail(" ", "Mivirio - Ocorreram Erros Obtendo Dados do Produto: " & MyDrKitsItens("codpro") & ", Do Pedido: " & PedidoModel.número & ". ", " ", " ", MailPriority.High, "", "")
                        End Try

                        'Grava no Vetor Pedido.
                        mensagens.Text = mensagens.Text & Now() & " - Inserindo Item no Pedido, Produto: " & MyDrKitsItens("codpro") & vbCrLf
                        MeuLog.log(Now() & " - Inserindo Item no Pedido, Produto: " & MyDrKitsItens("codpro"), App_Path() & "Pedidositelog.dat")
                        ' Numbers the new line one past the current count, taken before the Add.
                        ItemKit.lançamento = PedidoModel.ModelItensDoPedido.Count + 1
                        ' Appended after index i, so the backward loop never reaches it.
                        PedidoModel.ModelItensDoPedido.Add(ItemKit)

                        'Atualizar estoque

                        Dim EstoqueKit As Decimal
                        Try
                            ' Reads the component's current stock from the site before subtracting
                            ' the order's use of it.
                            EstoqueKit = OctopusServer.getStock(BLL.PedidoSite.WebserviceToken, MyDrKitsItens("codpro"))
                        Catch ex As Exception
                            mensagens.Text = mensagens.Text & Now() & " - *** Ocorreram Erros Obtendo Estoque do Item do Kit: " & MyDrKitsItens("codpro") & ", Do Pedido: " & PedidoModel.número & ". "
                            MeuLog.log(Now() & " - *** Ocorreram Erros Obtendo Estoque do Item do Kit: " & MyDrKitsItens("codpro") & ", Do Pedido: " & PedidoModel.número & ". ", App_Path() & "Pedidositelog.dat")
                            EnviarEmail(" ", "Mivirio - Ocorreram Erros Obtendo Estoque do Item do Kit : " & MyDrKitsItens("codpro") & ", Do Pedido: " & PedidoModel.número & ". " & Err.Description, " ", " ", MailPriority.High, "", "")
                            ' Skips the stock write and continues with the next component row.
                            GoTo naoAtualizar
                        End Try
                        ' Subtracts the component's quantity for the kits ordered from the stock
                        ' read from the site.
                        ws_EstoqueLoja = EstoqueKit - MyDrKitsItens("qtde") * PedidoModel.ModelItensDoPedido(i).qte
                        Try
                            ' Setting AtualizarEstoqueKit in section Geral to "N", in any case,
                            ' stops the stock from being sent. The component line has already been
                            ' added by then.
                            If UCase(PedidoSiteServerMódulo.Fu_le_Meuini("Geral", "AtualizarEstoqueKit", 3)) = "N" Then GoTo naoAtualizar
                            mensagens.Text = mensagens.Text & Now() & " - Atualizando Estoque No Site (Kit) : " & MyDrKitsItens("codpro") & vbCrLf
                            MeuLog.log(Now() & " - Atualizando Estoque No Site (Kit) : " & MyDrKitsItens("codpro"), App_Path() & "Pedidositelog.dat")
                            OctopusServer.setStock(BLL.PedidoSite.WebserviceToken, MyDrKitsItens("codpro"), ws_EstoqueLoja)
                        Catch ex As Exception
                            EnviarEmail(" ", "Mivirio - Ocorreram Erros Durante Envio Do Estoque do Item do Kit : " & MyDrKitsItens("codpro") & ", Do Pedido: " & PedidoModel.número & ". " & Err.Description, " ", " ", MailPriority.High, "", "")
                            mensagens.Text = mensagens.Text & Now() & " - *** Erro Durante Envio do Estoque do Item do Kit: " & MyDrKitsItens("codpro") & ", Do Pedido: " & PedidoModel.número & ". "
                            MeuLog.log(Now() & " - *** Erro Durante Envio do Estoque do Item do Kit: " & MyDrKitsItens("codpro") & ", Do Pedido: " & PedidoModel.número & ". ", App_Path() & "Pedidositelog.dat")
                        End Try
' End of the per-component body. Every GoTo naoAtualizar resumes with the next component row.
naoAtualizar:
                    End While
                    ' Closing this reader also closes ConexaoPedidos, because it was opened with
                    ' CloseConnection.
                    If ConexaoPedidos.State = ConnectionState.Open Then
                        MyDrKitsItens.Close()
                        MyDrKitsItens = Nothing
                    End If
                    mensagens.Text = mensagens.Text & Now() & " - Removido o Item: " & i & " do Pedido: " & PedidoModel.número & vbCrLf
                    MeuLog.log(Now() & " - Removido o Item: " & i & " do Pedido: " & PedidoModel.número, App_Path() & "Pedidositelog.dat")
                    ' Runs after the component loop. The new lines sit beyond i, so this removes
                    ' the kit line itself, and the lower indexes still to visit are unchanged.
                    PedidoModel.ModelItensDoPedido.RemoveAt(i)
                    mensagens.Text = mensagens.Text & Now() & " - Nova Quantidade de Itens no Pedido: " & PedidoModel.número & "  " & PedidoModel.ModelItensDoPedido.Count.ToString & " Itens." & vbCrLf
                    MeuLog.log(Now() & " - Nova Quantidade de Itens no Pedido: " & PedidoModel.número & "  " & PedidoModel.ModelItensDoPedido.Count.ToString() + " Itens.", App_Path() & "Pedidositelog.dat")
                End If

            Catch ex As Exception
                ' On a failure the kit line stays in the order, and any component lines already
                ' appended remain as well.
                mensagens.Text = mensagens.Text & Now() & " - *** Ocorreram Erros Durante Leitura Kit No Pedido: " & PedidoModel.número & ", Produto: " & PedidoModel.ModelItensDoPedido.Item(i).produto & " " & Err.Description & vbCrLf
                MeuLog.log(Now() & " - *** Ocorreram Erros Durante Leitura Kit No Pedido: " & PedidoModel.número & ", Produto: " & PedidoModel.ModelItensDoPedido.Item(i).produto & " " & Err.Description, App_Path() & "Pedidositelog.dat")
                EnviarEmail(" ", "Mivirio - Ocorreram Erros Durante Leitura do Kit No Pedido : " & PedidoModel.número & ",Produto: " & PedidoModel.ModelItensDoPedido.Item(i).produto & " " & Err.Description, " ", " ", MailPriority.High, "", "")
            Finally
                ' The kit reader is closed here on both the success and the error path, so the
                ' next line starts from a closed connection.
                If ConexaoPedidos.State = ConnectionState.Open AndAlso MyDrKits IsNot Nothing Then
                    MyDrKits.Close()
                    MyDrKits = Nothing
                End If
                ' ws_erro is cleared on every pass, so VerificarKits never leaves it set.
                ws_erro = 0
            End Try

pulardescontoefrete:
        Next
        ' Only the log message differs. The list changes have already been made.
        If LeuKit Then
            mensagens.Text = mensagens.Text & Now() & " - Terminado verificação, Encontrado Kit no Pedido: " & PedidoModel.número & vbCrLf
            MeuLog.log(Now() & " - Terminado verificação, Encontrado Kit no Pedido: " & PedidoModel.número, App_Path() & "Pedidositelog.dat")

        Else
            mensagens.Text = mensagens.Text & Now() & " - Terminado Verificação, Não Encontrou Kits no Pedido: " & PedidoModel.número & vbCrLf
            MeuLog.log(Now() & " - Terminado Verificação, Não Encontrou Kits no Pedido: " & PedidoModel.número, App_Path() & "Pedidositelog.dat")
        End If

    End Sub
    ''' <summary>
    ''' Relies on ConexaoPedidos having been assigned before it is called. Sets LeuKit when any
    ''' order line's product appears as a component in KitsItens, and sets ws_erro to 1 if any
    ''' lookup failed.
    ''' </summary>
    Private Sub VerificarItensNosKits()
        LeuKit = False
        ws_erro = 0
        For i As Int32 = 0 To PedidoModel.ModelItensDoPedido.Count - 1
            ' Matches on codpro in KitsItens, which is the component side, not on codkit.
            MySql = " select * from Kitsitens where codpro = ?"
            cmd = New OleDbCommand(MySql, ConexaoPedidos)
            cmd.Parameters.AddWithValue("@codpro", PedidoModel.ModelItensDoPedido.Item(i).produto)
            Try
                If ConexaoPedidos.State = ConnectionState.Closed Then ConexaoPedidos.Open()
                cmd.CommandTimeout = 0
                MyDrKits = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                If MyDrKits.Read() Then
                    ' Once set, LeuKit stays True for the rest of the loop; no line can clear it.
                    LeuKit = True
                End If

            Catch ex As Exception
                EnviarEmail(" ", "Mivirio - Ocorreram Erros Durante Verificação do Item Avulso No Kit (VerificarItensNoKit), Produto: " & PedidoModel.ModelItensDoPedido.Item(i).produto & " , No Pedido : " & PedidoModel.número & ". " & Err.Description, " ", " ", MailPriority.High, "", "")
                mensagens.Text = mensagens.Text & Now() & " - ***  Ocorreram Erros Durante Verificação do Item Avulso no Kit (VerificarItensNoKit), No Pedido: " & PedidoModel.número & ". " & Err.Description & vbCrLf
                MeuLog.log(Now() & " - ***  Ocorreram Erros Durante Verificação do Item Avulso no Kit (VerificarItensNoKit), No Pedido: " & PedidoModel.número & ". " & Err.Description, App_Path() & "Pedidositelog.dat")
                ' Not reset later in the loop, so a single failed line leaves ws_erro at 1 after
                ' the call.
                ws_erro = 1
            Finally
                ' Closing the reader also closes the connection, and the next pass reopens it at
                ' the State check.
                If MyDrKits IsNot Nothing Then MyDrKits.Close()
                MyDrKits = Nothing
            End Try
        Next
    End Sub

End Class
