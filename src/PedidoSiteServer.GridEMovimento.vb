' Lists recent unposted orders in a grid and checks whether an order already has a stock movement
' before updating stock. AtualizarGrid loads up to 100 orders with lançamento = 0 from the
' Garmevio connection into the form-level DataSet, binds them to DataGridView1 and styles the grid
' by column position. Verificar_Movimento looks in the movement table for a type 'S' row matching
' the given order number and PedidoModel.data, and records the outcome in ws_erro. It calls
' AtualizarEstoque only when no such row exists, the read succeeded and PedidoModel.Operação is 1.
' Both methods report progress and errors to the mensagens text box and to Pedidositelog.dat, and
' they share the form fields MySql, the connections and the adapter objects.
Imports System.Data.OleDb
Imports System.Data
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Net.Mime

Partial Public Class PedidoSiteServer
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The column styling below indexes columns 0 to 4, so it depends on the select listing Número,
    ''' Data, Qte, valor, Nome in that order.
    ''' </summary>
    Private Sub AtualizarGrid()
        Try
            Me.Cursor = Cursors.WaitCursor
            ' Fill opens the closed connection itself and closes it afterwards, so there is no
            ' explicit Open or Close here.
            ConexaoGarmevio = New OleDbConnection(connectionStringGarmevio)

            ' Sorting by date and then by number, both descending, keeps the 100 newest unposted
            ' orders and breaks same-day ties by the highest order number.
            MySql = "select top 100 Número,Data,Qte,valor,Nome from Pedidos where lançamento=0 order by  data desc, número desc"
            da = New OleDbDataAdapter(MySql, ConexaoGarmevio)
            ' A new DataSet on each call means the grid is rebound to a fresh table rather than
            ' accumulating rows.
            ds = New DataSet
            da.Fill(ds, "Pedidos")
            Me.DataGridView1.DataSource = ds.Tables("Pedidos")

            Dim styleRowGrade As DataGridViewRow = DataGridView1.RowTemplate
            styleRowGrade.Height = 30
            styleRowGrade.MinimumHeight = 30
            DataGridView1.GridColor = Color.Red
            DataGridView1.CellBorderStyle = DataGridViewCellBorderStyle.None
            DataGridView1.BackgroundColor = Color.LightGray
            DataGridView1.DefaultCellStyle.SelectionBackColor = Color.Green
            DataGridView1.DefaultCellStyle.SelectionForeColor = Color.Yellow
            DataGridView1.DefaultCellStyle.WrapMode = DataGridViewTriState.True
            DataGridView1.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            DataGridView1.AllowUserToResizeColumns = False
            DataGridView1.RowsDefaultCellStyle.BackColor = Color.Bisque
            DataGridView1.AlternatingRowsDefaultCellStyle.BackColor = Color.Beige

            ' If the query throws, control jumps to Catch, and none of this column styling runs.
            DataGridView1.Columns(0).Width = 70
            DataGridView1.Columns(1).Width = 70
            DataGridView1.Columns(1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            DataGridView1.Columns(2).Width = 70
            DataGridView1.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            DataGridView1.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            DataGridView1.Columns(3).Width = 70
            DataGridView1.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            DataGridView1.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            DataGridView1.Columns(4).Width = 300
            DataGridView1.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
            DataGridView1.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        Catch ex As Exception
            mensagens.Text = mensagens.Text & Now & " - *** Erro na Exibição de Pedidos " & Err.Description & vbCrLf
            log(Now & " - *** Erro na Exibição de Pedidos " & Err.Description, App_Path() & "Pedidositelog.dat")
        End Try
        ' This sits outside the Try block, so the wait cursor is reset after both success and
        ' error.
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' OleDb matches the ? markers by position, so numdoc must be added before data, and the
    ''' parameter names are not used for matching.
    ''' </summary>
    Private Sub Verificar_Movimento(ByVal NúmeroDoPedido As Integer)
        mensagens.Text = mensagens.Text & Now & " - Verificando Movimento do Pedido: " & NúmeroDoPedido & ", no Banco de Dados Garmevio." & vbCrLf
        log(Now & " - Verificando Movimento do Pedido: " & NúmeroDoPedido & ", no Banco de Dados Garmevio.", App_Path() & "Pedidositelog.dat")
        MySql = " select tipo,data,numdoc from movimento " & _
                "where tipo ='S' and numdoc = ? and Data = ?"

        ConexaoMovto = New OleDbConnection(connectionStringMovto)
        cmd = New OleDbCommand(MySql, ConexaoMovto)
        ' numdoc is compared as text, so the order number is converted with CStr.
        cmd.Parameters.AddWithValue("@numdoc", CStr(NúmeroDoPedido))
        ' The date comes from PedidoModel rather than from a parameter, so PedidoModel must
        ' already hold this order before the call.
        cmd.Parameters.AddWithValue("@data", PedidoModel.data)
        Try
            cmd.Connection.Open()
            ' A timeout of 0 makes the query wait with no time limit.
            cmd.CommandTimeout = 0
            ' With CloseConnection, closing the reader in Finally also closes ConexaoMovto. When no
            ' reader was made, Finally closes the connection itself.
            MyDr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            ' Any row means an 'S' movement already exists for this order number and date. ws_erro
            ' = 1 then blocks the stock update below, as it does when the movement can't be read.
            If MyDr.Read() Then
                ' An e-mail with high priority is sent so the duplicate is reported outside the
                ' application as well.
                EnviarEmail(" ", "Lojcomm - Ja Existe Movimento Para o Pedido: " & NúmeroDoPedido & ", no Banco de Dados Garmevio, Estoque Não Atualizado." & Err.Description, " ", " ", MailPriority.High, "", "")
                mensagens.Text = mensagens.Text & Now & " *** Atenção! Ja Existe Movimento Para o Pedido: " & NúmeroDoPedido & ", no Banco de Dados Garmevio, Estoque Não Atualizado." & vbCrLf
                log(Now & " *** Atenção! Ja Existe Movimento Para o Pedido: " & NúmeroDoPedido & ", no Banco de Dados Garmevio, Estoque Não Atualizado.", App_Path() & "Pedidositelog.dat")
                ws_erro = 1
            Else
                ws_erro = 0
            End If
        Catch ex As Exception
            mensagens.Text = mensagens.Text & Now & " - *** Ocorreram Erros Durante Leitura do Movimento, " & _
                "Pedido: " & PróximoPedido.Text & ", No Garmevio. " & Err.Description & vbCrLf
            log(Now & " - *** Ocorreram Erros Durante Leitura do Movimento, Pedido: " & PróximoPedido.Text & ", No Garmevio. " & Err.Description, App_Path() & "Pedidositelog.dat")
            ws_erro = 1
        Finally
            If MyDr IsNot Nothing Then MyDr.Close()
            MyDr = Nothing
            ' This covers the case where Open succeeded but ExecuteReader threw, leaving no reader
            ' to close the connection.
            If ConexaoMovto.State = ConnectionState.Open Then ConexaoMovto.Close()
        End Try

        ' If Operação is not 1, the movement check only logs and sets ws_erro, and stock is left
        ' untouched.
        If PedidoModel.Operação = 1 Then
            If ws_erro = 0 Then
                mensagens.Text = mensagens.Text & Now & " - Iniciando Atualização do Estoque do Pedido: " & PedidoModel.número & ". " & vbCrLf
                log(Now & " - Iniciando Atualização do Estoque do Pedido: " & PedidoModel.número & ". ", App_Path() & "Pedidositelog.dat")
                ' The update uses PedidoModel.número, not NúmeroDoPedido, so both must refer to
                ' the same order.
                AtualizarEstoque(PedidoModel.número)
                mensagens.Text = mensagens.Text & Now & " - Concluido Atualização do Estoque do Pedido: " & PedidoModel.número & ". " & vbCrLf
                log(Now & " - Concluido Atualização do Estoque do Pedido: " & PedidoModel.número & ". ", App_Path() & "Pedidositelog.dat")
            End If
        End If

    End Sub

End Class
