' Writes one web order, already loaded into PedidoModel and the ws_ fields, into the Garmevio
' database. It inserts a header row in pedidos, then one pedidos row per item, then a discount row
' when there is a discount, and finally one recebimento row per instalment. Each insert opens its
' connection, runs and closes it inside its own Try block. A failing row sets ws_erro to 1, sends
' a high-priority e-mail and appends to the mensagens box and to Pedidositelog.dat, and the
' remaining rows are still written. All pedidos rows of an order share PedidoModel.número and are
' told apart by lançamento, while the number passed in appears only in progress messages.
Imports Model
Imports BLL
Imports System.Data.OleDb
Imports PedidoSiteServer.PedidoSiteServerMódulo
Imports System.Net.Mail
Imports System.Web.Services.Protocols

Partial Public Class PedidoSiteServer
    Inherits System.Windows.Forms.Form

    ' ========================================================================================================
    ' Gravar Pedido Garmevio
    ' ========================================================================================================
    Private Sub GravarPedidoGarmevio(ByVal NúmeroDoPedido As Integer)


        ' Progress lines go both to the on-screen mensagens box and to Pedidositelog.dat under the
        ' application path, a pattern repeated before each stage.
        mensagens.Text = mensagens.Text & Now() & " - Gravando Pedido Garmevio (Header)." & NúmeroDoPedido & vbCrLf
        log(Now() & " - Gravando Pedido Garmevio (Header)." & NúmeroDoPedido, App_Path() & "Pedidositelog.dat")

        ' Header row: the placeholders are positional, so the 26 arguments to AdicionarParametros
        ' must stay in column order, and fixed literals fill acrescimo, status and the trailing
        ' commission and status columns. Only this statement sets correio, and it names the
        ' payment column FormaPagto where the item and discount rows use Pagto.
        MySql = " insert into pedidos ( número,lançamento,produto,referência,cliente,vendedor,qte,valor,desconto,acrescimo,custo,data,"
        MySql = MySql & "FormaPagto,Operação,status,hora,nome,Transporte,Condição,obs,SeuPedido,flag,PerIcms,ValIcms,PerIpi,ValIpi,DatadeEntrega,"
        MySql = MySql & "comissao,tabela,representante,comissrepres,tipopedido,statuspedido,numnota,motivo,correio) "
        MySql = MySql & " values(?,?,?,?,?,?,?,?,?,'0',?,?,?,?,'0',?,?,?,?,?,?,?,?,?,?,?,?,"
        MySql = MySql & "'0','0','0','0','0','00',' ',' ',?)"

        ConexaoGarmevio = New OleDbConnection(connectionStringGarmevio)
        cmd = New OleDbCommand(MySql, ConexaoGarmevio)
        ' The header carries the order totals: qte is ws_QteItens, valor is TotalDoPedido, and
        ' PedidoModel.Pagto fills both FormaPagto and Condição. Product codes are cut to their
        ' first five characters, and obs and the shipping label get a trailing space appended.
        AdicionarParametros(cmd, PedidoModel.número, PedidoModel.lançamento, Mid(PedidoModel.produto, 1, 5), PedidoModel.referência, _
            ws_CódigoCliente, PedidoModel.vendedor, CStr(ws_QteItens), CStr(PedidoModel.TotalDoPedido), CStr(PedidoModel.desconto), _
            CStr(PedidoModel.custo), CStr(Today), PedidoModel.Pagto, PedidoModel.Operação, PedidoModel.hora, UCase(PedidoModel.nome), _
            PedidoModel.Transporte, PedidoModel.Pagto, PedidoModel.obs.ToString & " ", PedidoModel.SeuPedido, PedidoModel.flag, _
            CStr(PedidoModel.PerIcms), CStr(PedidoModel.ValIcms), CStr(PedidoModel.PerIpi), CStr(PedidoModel.ValIpi), CStr(PedidoModel.DatadeEntrega), _
            PedidoModel.EtiquetaCorreio & " ")
        Try
            If ConexaoGarmevio.State = ConnectionState.Closed Then cmd.Connection.Open()
            ' A CommandTimeout of 0 makes OleDb wait with no time limit.
            cmd.CommandTimeout = 0
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            ws_erro = 1
            ' The failure text quotes PróximoPedido.Text and the VB Err description of the caught
            ' exception, not the NúmeroDoPedido argument.
            EnviarEmail(" ", "Lojcomm - Ocorreram Erros Durante Inclusão do Pedido no Garmevio ( Header ) : " & PróximoPedido.Text & " " & Err.Description, " ", " ", MailPriority.High, "", "")
            mensagens.Text = mensagens.Text & Now() & " - *** Ocorreram Erros Durante Inclusão do Pedido no Garmevio( Header ) : " & PróximoPedido.Text & Err.Description & vbCrLf
            log(Now() & " - *** Ocorreram Erros Durante Inclusão do Pedido no Garmevio( Header ) : " & PróximoPedido.Text & Err.Description, App_Path() & "Pedidositelog.dat")
        Finally
            ' Closing only when the state is Open also covers the case where Open itself threw.
            If ConexaoGarmevio.State = ConnectionState.Open Then ConexaoGarmevio.Close()
        End Try

        mensagens.Text = mensagens.Text & Now() & " - Gravando Pedido Garmevio (" & PedidoModel.ModelItensDoPedido.Count & " Itens)." & NúmeroDoPedido & vbCrLf
        log(Now() & " - Gravando Pedido Garmevio (" & PedidoModel.ModelItensDoPedido.Count & " Itens)." & NúmeroDoPedido, App_Path() & "Pedidositelog.dat")

        ' One connection object serves the item loop and the discount row. Each insert opens it if
        ' it is closed, and its Finally closes it, so every row gets its own open and close cycle.
        ' With no items, the discount insert is the first to open it.
        ConexaoGarmevio = New OleDbConnection(connectionStringGarmevio)
        For i As Integer = 0 To PedidoModel.ModelItensDoPedido.Count - 1
            MySql = " insert into pedidos ( número,lançamento,produto,referência,cliente,vendedor,qte,valor,desconto,acrescimo,custo,data,"
            MySql = MySql & "Pagto,Operação,status,hora,nome,Transporte,Condição,obs,SeuPedido,flag,PerIcms,ValIcms,PerIpi,ValIpi,DatadeEntrega,"
            MySql = MySql & "comissao,tabela,representante,comissrepres,tipopedido,statuspedido,numnota,motivo) "
            MySql = MySql & " values(?,?,?,?,?,?,?,?,'0','0',?,?,?,?,'0',?,?,?,?,?,?,?,?,?,?,?,?,"
            MySql = MySql & "'0','0','0','0','0','00',' ',' ')"
            Try
                cmd = New OleDbCommand(MySql, ConexaoGarmevio)
                ' Items are numbered from 1 in lançamento, so index 0 is written as lançamento 1
                ' and a three-item order uses 1 to 3, while the error messages quote the
                ' zero-based index i. Item rows take payment from ws_FormaPagto and condition from
                ' PedidoModel.Condição, and their desconto is fixed at '0'.
                AdicionarParametros(cmd, PedidoModel.número, i + 1, Mid(PedidoModel.ModelItensDoPedido.Item(i).produto, 1, 5), PedidoModel.referência, _
                    ws_CódigoCliente, PedidoModel.vendedor, CStr(PedidoModel.ModelItensDoPedido.Item(i).qte), CStr(PedidoModel.ModelItensDoPedido.Item(i).valor), _
                    CStr(PedidoModel.custo), CStr(Today), ws_FormaPagto, PedidoModel.Operação, PedidoModel.hora, UCase(PedidoModel.nome), _
                    PedidoModel.Transporte, PedidoModel.Condição, PedidoModel.obs.ToString, PedidoModel.SeuPedido, PedidoModel.flag, _
                    CStr(PedidoModel.PerIcms), CStr(PedidoModel.ValIcms), CStr(PedidoModel.PerIpi), CStr(PedidoModel.ValIpi), CStr(PedidoModel.DatadeEntrega))
                If ConexaoGarmevio.State = ConnectionState.Closed Then cmd.Connection.Open()
                cmd.CommandTimeout = 0
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                ws_erro = 1
                EnviarEmail(" ", "Lojcomm - Ocorreram Erros Durante Inclusão do Pedido no Garmevio: " & PróximoPedido.Text & ", Item " & i & " " & Err.Description, " ", "", MailPriority.High, "", "")
                mensagens.Text = mensagens.Text & Now() & " - *** Ocorreram Erros Durante Inclusão do Pedido no Garmevio: " & PróximoPedido.Text & ", Item " & i & " " & Err.Description & vbCrLf
                log(Now() & " - *** Ocorreram Erros Durante Inclusão do Pedido no Garmevio: " & PróximoPedido.Text & ", Item " & i & " " & Err.Description, App_Path() & "Pedidositelog.dat")
            Finally
                If ConexaoGarmevio.State = ConnectionState.Open Then ConexaoGarmevio.Close()
            End Try
        Next

        ' Grava Desconto
        If PedidoModel.desconto > 0 Then
            ' The discount goes in as an extra line after the last item. Its lançamento is the
            ' item count + 1 (4 for three items), qte is fixed at 1, valor at 0, and the amount
            ' sits in the desconto column.
            MySql = " insert into pedidos ( número,lançamento,produto,referência,cliente,vendedor,qte,valor,desconto,acrescimo,custo,data,"
            MySql = MySql & "Pagto,Operação,status,hora,nome,Transporte,Condição,obs,SeuPedido,flag,PerIcms,ValIcms,PerIpi,ValIpi,DatadeEntrega,"
            MySql = MySql & "comissao,tabela,representante,comissrepres,tipopedido,statuspedido,numnota,motivo) "
            MySql = MySql & " values(?,?,?,?,?,?,'1','0',?,'0',?,?,?,?,'0',?,?,?,?,?,?,?,?,?,?,?,?,"
            MySql = MySql & "'0','0','0','0','0','00',' ',' ')"
            ' The product code for the discount line comes from the CodigoDesconto key of the
            ' Geral section through Fu_le_Meuini, trimmed.
            Dim CódigoDesconto As String = Trim(Fu_le_Meuini("Geral", "CodigoDesconto", 6))
            Try
                cmd = New OleDbCommand(MySql, ConexaoGarmevio)
                AdicionarParametros(cmd, PedidoModel.número, PedidoModel.ModelItensDoPedido.Count + 1, CódigoDesconto, PedidoModel.referência, _
                    ws_CódigoCliente, PedidoModel.vendedor, CStr(PedidoModel.desconto), _
                    CStr(PedidoModel.custo), CStr(Today), ws_FormaPagto, PedidoModel.Operação, PedidoModel.hora, UCase(PedidoModel.nome), _
                    PedidoModel.Transporte, PedidoModel.Condição, PedidoModel.obs.ToString, PedidoModel.SeuPedido, PedidoModel.flag, _
                    CStr(PedidoModel.PerIcms), CStr(PedidoModel.ValIcms), CStr(PedidoModel.PerIpi), CStr(PedidoModel.ValIpi), CStr(PedidoModel.DatadeEntrega))
                If ConexaoGarmevio.State = ConnectionState.Closed Then cmd.Connection.Open()
                cmd.CommandTimeout = 0
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                ws_erro = 1
                EnviarEmail(" ", "Lojcomm - Ocorreram Erros Durante Inclusão do Desconto no Pedido no Garmevio: " & PróximoPedido.Text & " " & Err.Description, " ", "", MailPriority.High, "", "")
                mensagens.Text = mensagens.Text & Now() & " - *** Ocorreram Erros Durante Inclusão do Desconto no Pedido no Garmevio: " & PróximoPedido.Text & " " & Err.Description & vbCrLf
                log(Now() & " - *** Ocorreram Erros Durante Inclusão do Desconto no Pedido no Garmevio: " & PróximoPedido.Text & " " & Err.Description, App_Path() & "Pedidositelog.dat")
            Finally
                If ConexaoGarmevio.State = ConnectionState.Open Then ConexaoGarmevio.Close()
            End Try
        End If

        ' Grava Parcelas
        Dim DataVencimento As Date = Today
        ' Each instalment starts as the total divided by Parcelas, rounded to two decimals by
        ' FormatNumber and parsed back with CDec; for example, 100 over 3 gives 33.33.
        Dim ValorPrest As Decimal = CDec(FormatNumber((PedidoModel.TotalDoPedido / PedidoModel.Parcelas), 2))
        Dim ValorTotalParcelas As Decimal = 0
        ' The receivables go to the same connection string as the order, over a separate
        ' connection object that is opened and closed for each instalment.
        ConexaoReceber = New OleDbConnection(connectionStringGarmevio)
        For i As Integer = 1 To PedidoModel.Parcelas
            ValorTotalParcelas = ValorTotalParcelas + ValorPrest
            ' When the running sum of rounded instalments passes the total, the instalment is cut
            ' by the excess, and the last one takes what is left. Example: 6 × 16.67 = 100.02, so
            ' the sixth becomes 16.67 + 100 − 100.02 = 16.65; 3 × 33.33 = 99.99 makes the third
            ' 33.34.
            If ValorTotalParcelas > PedidoModel.TotalDoPedido OrElse i = PedidoModel.Parcelas Then
                ValorPrest = ValorPrest + PedidoModel.TotalDoPedido - ValorTotalParcelas
            End If
            ' Due dates step 30 days from today, cumulatively: for three instalments, today + 30,
            ' + 60 and + 90 days.
            DataVencimento = DateAdd("d", 30, DataVencimento)
            ' Receivable row with backtick-quoted identifiers: the order number fills both
            ' NumeroTitulo and NumOrigem, Emissao takes PedidoModel.data rather than today, and
            ' Tipo and vendedor are literal 1. The remaining columns get fixed zeros, blanks or
            ' null, including Pagamento and ValidadeDesconto.
            MySql = " INSERT INTO `recebimento`(`NumeroTitulo`,`IdCliente`,`Tipo`,`Emissao`,`Valor`,`Vencimento`,`Pagamento`,`ValorPago`,`Desconto`"
            MySql = MySql & " ,`ValidadeDesconto`,`Acrescimo`,`Obs`,`banco`,`Agencia`,`conta`,`NumBanco`,`NumOrigem`,`flag`,`CCusto`,`Contábil`"
            MySql = MySql & ",`comissRepres`,`comissVend`,`bordero`,`vendedor`,`CodRepres`,`custo`,`contabil`,`NotaFiscal`,`Parcela`)"
            MySql = MySql & "  VALUES(?,?,1,?,?,?,"
            MySql = MySql & "null,'0','0',null,'0',' ',' ',' ',' ',' ',?,'0','0',' ','0','0',' ',1,0,'0',' ',' ',' ')"
            Try
                cmd = New OleDbCommand(MySql, ConexaoReceber)
                ' The six arguments match the six placeholders in order: title number, client,
                ' issue date, value, due date and origin number.
                AdicionarParametros(cmd, CStr(PedidoModel.número), ws_CódigoCliente, CStr(PedidoModel.data), CStr(ValorPrest), CStr(DataVencimento), _
                    CStr(PedidoModel.número))
                If ConexaoReceber.State = ConnectionState.Closed Then cmd.Connection.Open()
                cmd.CommandTimeout = 0
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                ws_erro = 1
                EnviarEmail(" ", "Lojcomm - Ocorreram Erros Durante Inclusão do Recebimento no Pedido no Garmevio: " & PróximoPedido.Text & " " & Err.Description, " ", "", MailPriority.High, "", "")
                mensagens.Text = mensagens.Text & Now() & " - *** Ocorreram Erros Durante Inclusão do Recebimento no Pedido no Garmevio: " & PróximoPedido.Text & " " & Err.Description & vbCrLf
                log(Now() & " - *** Ocorreram Erros Durante Inclusão do Recebimento no Pedido no Garmevio: " & PróximoPedido.Text & " " & Err.Description, App_Path() & "Pedidositelog.dat")
            Finally
                If ConexaoReceber.State = ConnectionState.Open Then ConexaoReceber.Close()
            End Try
        Next
    End Sub

End Class
