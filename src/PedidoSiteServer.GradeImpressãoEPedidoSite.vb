' Reads grid references that have a price from one OleDb database and looks each one up in a
' second database, then shows a count of found and failed lookups on the form and appends it to
' the log file. It also fetches one site order from a web service and acts on its status: a paid
' order is processed and printed by launching an external executable, and a cancelled order has
' its operation flag updated. The methods share form-level state, including the connections, cmd,
' the readers, ws_erro, the counters, ws_Preço and PedidoModel. Because ws_erro is shared, a
' failed lookup or web service call makes ImprimirPedido skip printing afterwards.
Imports System
Imports System.Web
Imports System.Net.Mail
Imports System.Data
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Math
Imports System.Windows.Forms
Imports System.Data.OleDb
Partial Public Class PedidoSiteServer
    Inherits System.Windows.Forms.Form

#Region "Verifica Grades e Ajusta Preço"
    ''' <summary>
    ''' Joins products, grids and prices, skips blank refs and orders by ref, then calls
    ''' Verificar_Preço for each row and counts the outcome from ws_erro. For example, three refs
    ''' where one has no matching produtos row give ws_contador 2 and ws_contaerros 1.
    ''' </summary>
    Private Sub Verificar_Grade()
        ' Starts as an empty string so the Catch message still has a value if the failure comes
        ' before the first row is read.
        Dim CodProd As Object = ""
        ConexaoLojComm = New OleDbConnection(ConnectionstringLojComm)
        MySql = "SELECT  tbl_prod.codprod,tbl_grid.codgrid,tbl_grid.ref,tbl_prices.prc  FROM tbl_prod,tbl_grid,tbl_prices " &
             "where tbl_prod.codprod=tbl_grid.codprod and tbl_grid.codgrid=tbl_prices.codgrid and ref <> ''  order by ref"


        cmd = New OleDbCommand(MySql, ConexaoLojComm)
        Try
            If ConexaoLojComm.State = ConnectionState.Closed Then
                ConexaoLojComm.Open()
            End If
            ' A CommandTimeout of 0 makes the query wait with no time limit.
            cmd.CommandTimeout = 0
            ' CloseConnection closes ConexaoLojComm when the reader closes, and the Finally block
            ' also closes it if it is still open.
            MyDr = cmd.ExecuteReader(CommandBehavior.CloseConnection)

            ' Atribui um cursor de carregando à tela 
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
            ' Both counters are reset, so the summary covers only this pass.
            ws_contador = 0
            ws_contaerros = 0

            ' This second connection stays open alongside the reader above because each row calls
            ' Verificar_Preço, which runs its own query on ConexaoGarmevio.
            ConexaoGarmevio = New OleDbConnection(connectionStringGarmevio)
            If ConexaoGarmevio.State = ConnectionState.Closed Then
                ConexaoGarmevio.Open()
            End If


            ' An exception from any row ends the loop and the remaining rows go unchecked, but the
            ' Finally block still reports the counts reached so far.
            While MyDr.Read()
                CodProd = MyDr("codprod")
                Verificar_Preço(MyDr("ref"))
                If ws_erro = 0 Then
                    ws_contador = ws_contador + 1
                Else
                    ws_contaerros = ws_contaerros + 1
                End If
            End While
        Catch ex As Exception
            mensagens.Text = mensagens.Text & Now & " - *** Ocorreram Erros Durante Leitura do Produto: " & CodProd & ". " & Err.Description & vbCrLf

            MeuLog.log(Now & " - *** Ocorreram Erros Durante Leitura do Produto: " & CodProd & ". " & Err.Description, App_Path() & "Pedidositelog.dat")

        Finally

            ' The summary is in Finally, so it is written whether the loop finished or was cut
            ' short.
            mensagens.Text = mensagens.Text & Now & " - Atualização de Preços, Foram Alterados " & ws_contador & " Registro(s), Sendo " & ws_contaerros & " Registros com Erros. " & vbCrLf
            MeuLog.log(Now & " - Atualização de Preços, Foram Alterados " & ws_contador & " Registro(s), Sendo " & ws_contaerros & " Registros com Erros. ", App_Path() & "Pedidositelog.dat")

            If ConexaoGarmevio.State = ConnectionState.Open Then
                ConexaoGarmevio.Close()
            End If
            If ConexaoLojComm.State = ConnectionState.Open Then
                ConexaoLojComm.Close()
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Reads only the first produtos row matching the ref. If a row exists, it sets ws_Preço from
    ''' estoque_promocao and ws_erro to 0; if not, ws_erro becomes 1.
    ''' </summary>
    Private Sub Verificar_Preço(ByVal Codpro As String)

        MySql = " select estoque_codigo,estoque_promocao from produtos " &
    "where estoque_codigo=?"
        cmd = New OleDbCommand(MySql, ConexaoGarmevio)
        ' OleDb binds parameters by their position among the ? placeholders and ignores the name
        ' given here.
        cmd.Parameters.AddWithValue("@estoque_codigo", Codpro)

        Try

            ' Verificar_Preço closes ConexaoGarmevio in its Finally, so every call after the first
            ' reopens it here.
            If ConexaoGarmevio.State = ConnectionState.Closed Then
                ConexaoGarmevio.Open()
            End If
            cmd.CommandTimeout = 0
            MydrPro = cmd.ExecuteReader(CommandBehavior.CloseConnection)

            If MydrPro.Read() Then

                ' CDec throws when estoque_promocao is DBNull or not numeric, so that row goes to
                ' Catch and is counted as an error.
                ws_Preço = CDec(MydrPro("estoque_promocao"))

                ws_erro = 0
            Else
                ws_erro = 1
            End If
        Catch ex As Exception
            mensagens.Text = mensagens.Text & Now & " - *** Ocorreram Erros Durante Leitura do Preço do Produto: " & Codpro & ". " & Err.Description & vbCrLf
            MeuLog.log(Now & " - *** Ocorreram Erros Durante Leitura do Preço do Produto: " & Codpro & ". " & Err.Description, App_Path() & "Pedidositelog.dat")
            ws_erro = 1
        Finally
            ' Runs on every path, so the connection is closed before the next row's call.
            ConexaoGarmevio.Close()

        End Try

    End Sub
#End Region
#Region "Imprimir Pedido"
    ''' <summary>
    ''' The button stays disabled while ImprimirPedido runs, so extra clicks during that time are
    ''' blocked.
    ''' </summary>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click

        If Imprimir.Checked Then
            Button4.Enabled = False
            ImprimirPedido()
            Button4.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' Does nothing when the last step left ws_erro at 1 or when the Imprimir box is unchecked.
    ''' </summary>
    Private Sub ImprimirPedido()
        If ws_erro = 1 Then

            Exit Sub

        End If

        If Imprimir.Checked = False Then
            Exit Sub
        End If

        ' Dir gives back no name when the executable is absent, and that case goes to the
        ' not-found message.
        If Not Dir(App_Path() & "\PedidosSiteImpLojcomm.exe") = "" Then

            mensagens.Text = mensagens.Text & Now & " - Imprimindo Pedido: " & Trim(PedidoModel.número) & ". " & vbCrLf
            MeuLog.log(Now & " - Imprimindo Pedido: " & Trim(PedidoModel.número) & ". ", App_Path() & "Pedidositelog.dat")

            ' With vbHide and Wait set to False, the printer program starts hidden and control
            ' returns at once. It receives the trimmed order number and the fixed argument
            ' 0-Servidor.
            Shell(App_Path() & "\PedidosSiteImpLojcomm.exe" & " " & Trim(PedidoModel.número) & " 0-Servidor", vbHide, False)

        Else
            mensagens.Text = mensagens.Text & Now & " - Arquivo de Impressão Não Encontrado: " & Trim(PedidoModel.número) & ". " & vbCrLf
            MeuLog.log(Now & " - Arquivo de Impressão Não Encontrado: " & Trim(PedidoModel.número) & ". ", App_Path() & "Pedidositelog.dat")
        End If

    End Sub
    ''' <summary>
    ''' Does the same as ImprimirPedido except that it ignores ws_erro, so a paid order is printed
    ''' even if processing set an error.
    ''' </summary>
    Private Sub ImprimirPedidoPago()

        If Imprimir.Checked = False Then

            Exit Sub
        End If

        If Not Dir(App_Path() & "\PedidosSiteImpLojcomm.exe") = "" Then

            mensagens.Text = mensagens.Text & Now & " - Imprimindo Pedido: " & Trim(PedidoModel.número) & ". " & vbCrLf
            MeuLog.log(Now & " - Imprimindo Pedido: " & Trim(PedidoModel.número) & ". ", App_Path() & "Pedidositelog.dat")

            Shell(App_Path() & "\PedidosSiteImpLojcomm.exe" & " " & Trim(PedidoModel.número) & " 0-Servidor", vbHide, False)

        Else
            mensagens.Text = mensagens.Text & Now & " - Arquivo de Impressão Não Encontrado: " & Trim(PedidoModel.número) & ". " & vbCrLf
            MeuLog.log(Now & " - Arquivo de Impressão Não Encontrado: " & Trim(PedidoModel.número) & ". ", App_Path() & "Pedidositelog.dat")
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Fetches the order XML with the web service token and parses it into PedidoModel. PAGO orders
    ''' are processed and printed, and CANCELADO orders get operação set to '1'. Any other status
    ''' leaves the data unchanged.
    ''' </summary>
    Private Sub Verificar_Pedido_Site(ByVal NumPed)
        Dim ws As New PedidoSite.OctopusWs2.OctopusWs2
        Try

            ' PedidoModel is replaced here and is read later by the print methods for the order
            ' number.
            PedidoModel = pedidoBll.LerXML(ws.getOrder(BLL.PedidoSite.WebserviceToken, Trim(NumPed)))

            LerLoja = "1"

            ' Together with the inner test, this means only a PAGO status reaches processing.
            If Not Trim(PedidoModel.Situação) = "AGUARDANDO PAGAMENTO" Then

                If Trim(PedidoModel.Situação) = "PAGO" Then
                    ' A blank log line separates the entries for each paid order.
                    MeuLog.log(" ", App_Path() & "Pedidositelog.dat")

                    mensagens.Text = mensagens.Text & Now & " - Processando Pedido: " & NumPed & " " & Trim(PedidoModel.Situação) & vbCrLf

                    MeuLog.log(Now & " - Processando Pedido: " & NumPed & " " & Trim(PedidoModel.Situação), App_Path() & "Pedidositelog.dat")

                    Processar_pedido_Pago(NumPed)

                    If Imprimir.Checked Then
                        ImprimirPedidoPago()
                    End If

                End If
            End If
            ' This is tested separately from the paid branch, so a cancelled order is handled here
            ' on its own.
            If Trim(PedidoModel.Situação) = "CANCELADO" Then

                MySql = " update pedidos set operação = '1'  where  número=?"

                ConexaoGarmevio = New OleDbConnection(connectionStringGarmevio)
                cmd = New OleDbCommand(MySql, ConexaoGarmevio)
                cmd.Parameters.AddWithValue("@número", NumPed)
                Try

                    If ConexaoGarmevio.State = ConnectionState.Closed Then
                        ' cmd.Connection is the same object as ConexaoGarmevio, so this opens the
                        ' connection that the Finally block closes.
                        cmd.Connection.Open()
                    End If
                    cmd.CommandTimeout = 0
                    cmd.ExecuteNonQuery()

                Catch ex As Exception
                    ' An update failure is reported by email, on the form and in the log, but
                    ' ws_erro is left unchanged.
                    EnviarEmail(" ", "Lojcomm - Ocorreram Erros Durante Alteração da Operação Venda no Pedido Garmevio: " & NumPed & " " & Err.Description, " ", "", MailPriority.High, "", "")
                    mensagens.Text = mensagens.Text & Now & " - *** Ocorreram Erros Durante Alteração da Operação Venda no Pedido Garmevio: " & NumPed & " " & Err.Description & vbCrLf
                    MeuLog.log(Now & " - *** Ocorreram Erros Durante Alteração da Operação Venda no Pedido Garmevio: " & NumPed & " " & Err.Description, App_Path() & "Pedidositelog.dat")

                Finally
                    If ConexaoGarmevio.State = ConnectionState.Open Then
                        ConexaoGarmevio.Close()

                    End If
                End Try

            End If
        Catch ex As Exception

            ' Catches failures in the web service call, in parsing and in paid-order processing.
            ' Setting ws_erro to 1 makes a later ImprimirPedido skip printing.
            EnviarEmail(" ", "Lojcomm - Erro ao Conectar ao Web Service. " & NumPed & " " & Err.Description, " ", "", MailPriority.High, "", "")
            mensagens.Text = mensagens.Text & Now & " - *** Erro ao Conectar ao Web Service. " & NumPed & " " & Err.Description & vbCrLf
            MeuLog.log(Now & " - *** Erro ao Conectar ao Web Service. " & NumPed & " " & Err.Description, App_Path() & "Pedidositelog.dat")
            ws_erro = 1

        Finally


        End Try

    End Sub

End Class
