Imports System.Data.OleDb
Imports System.Web.Services
Imports System.ComponentModel
Imports Model

Partial Public Class PedidoSiteServer
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Inserts one order header row into the pedidos table of the PedidoSite database. It first
    ''' turns the payment text, status text and annotations into numeric codes and works out a
    ''' delivery date from the order's weekday. Values are joined straight into the SQL text, with
    ''' single quotes doubled in text fields. Results are shared through form fields: ws_FormaPagto,
    ''' CodSit and DataEntrega are set here, PedidoModel.Transporte and DatadeEntrega are
    ''' overwritten, and ws_erro ends as 0 on success or 1 on failure. GravarPedidoGarmevio reads
    ''' ws_FormaPagto, Transporte and DatadeEntrega, so it sees these values only if this method
    ''' runs first.
    ''' </summary>
    Private Sub GravarPedidoSite()
        mensagens.Text = mensagens.Text & Now & " - Gravando Header de Pedido: " & PedidoModel.número & ". " + vbCrLf
        MeuLog.log(Now & " - Gravando Header de Pedido: " & PedidoModel.número & ". ", App_Path$() + "Pedidositelog.dat")

        ' UCase makes this match ignore case. Any other text, including an empty one, gives 4.
        Select Case UCase(PedidoModel.Pagto)
            Case "BOLETO BANCARIO" : ws_FormaPagto = 1
            Case "CARTAO DE CREDITO" : ws_FormaPagto = 2
            Case "TRANFERENCIA" : ws_FormaPagto = 3
            Case Else : ws_FormaPagto = 4
        End Select

        ' This match is case-sensitive and has no Case Else. An unlisted status leaves CodSit with
        ' the value it already held.
        Select Case PedidoModel.Situação

            Case "AGUARDANDO PAGAMENTO" : CodSit = "1"
            Case "EM ANÁLISE" : CodSit = "2"
            Case "PAGO" : CodSit = "3"
            Case "ENVIADO PARA TRANSPORTADORA" : CodSit = "4"
            Case "FINALIZADO" : CodSit = "5"
            Case "CANCELADO" : CodSit = "6"

        End Select


        Dim IntervaloEntrePostagemeEntrega As Integer

        ' The key dd only switches the setting on, and the interval itself comes from the key
        ' boleto. Example: dd=1 and boleto=5 give 5 days. A missing or non-numeric dd gives Val 0,
        ' so the default of 3 is used.
        If Val(Fu_le_Meuini("Geral", "dd", 3)) > 0 Then
            IntervaloEntrePostagemeEntrega = Val(Fu_le_Meuini("Geral", "boleto", 3))
        Else
            IntervaloEntrePostagemeEntrega = 3
        End If


        ' With the default interval of 3, a Monday order gets +3 (Thursday). Thursday, Friday and
        ' Saturday get +5, giving Tuesday, Wednesday and Thursday. Sunday gets +4 (Thursday).
        ' Tuesday and Wednesday get +3.
        If PedidoModel.data.DayOfWeek = DayOfWeek.Monday Then
            DataEntrega = DateAdd("d", IntervaloEntrePostagemeEntrega, PedidoModel.data)
        ElseIf PedidoModel.data.DayOfWeek = DayOfWeek.Thursday Then
            DataEntrega = DateAdd("d", IntervaloEntrePostagemeEntrega + 2, PedidoModel.data)
        ElseIf PedidoModel.data.DayOfWeek = DayOfWeek.Friday Then
            DataEntrega = DateAdd("d", IntervaloEntrePostagemeEntrega + 2, PedidoModel.data)
        ElseIf PedidoModel.data.DayOfWeek = DayOfWeek.Saturday Then
            DataEntrega = DateAdd("d", IntervaloEntrePostagemeEntrega + 2, PedidoModel.data)
        ElseIf PedidoModel.data.DayOfWeek = DayOfWeek.Sunday Then
            DataEntrega = DateAdd("d", IntervaloEntrePostagemeEntrega + 1, PedidoModel.data)
        Else
            DataEntrega = DateAdd("d", IntervaloEntrePostagemeEntrega, PedidoModel.data)

        End If

        ' Written back so the later Garmevio insert uses the same date.
        PedidoModel.DatadeEntrega = DataEntrega

        'Check point de entrega


        If InStr(1, PedidoModel.Anotações, "Econômica", vbTextCompare) Then
            PedidoModel.Transporte = "0"
        ElseIf InStr(1, PedidoModel.Anotações, "Retirar na loja", vbTextCompare) Then
            PedidoModel.Transporte = "2"
        ElseIf InStr(1, PedidoModel.Anotações, "eSedex", vbTextCompare) Then
            PedidoModel.Transporte = "4"
        ElseIf InStr(1, PedidoModel.Anotações, "Sedex", vbTextCompare) Then
            PedidoModel.Transporte = "3"
        ElseIf InStr(1, PedidoModel.Anotações, "Pac", vbTextCompare) Then
            PedidoModel.Transporte = "5"
        ElseIf InStr(1, PedidoModel.Anotações, "Frete Grátis", vbTextCompare) Then
            PedidoModel.Transporte = "6"
        Else
            PedidoModel.Transporte = "0"
        End If

        ' Columns and values must stay in the same order. Número, lançamento, cliente, vendedor,
        ' Transporte, Condição and ws_FormaPagto go in unquoted, so they must hold numeric text.
        MySql = " insert into pedidos ( número,lançamento,produto,Descrição,referência,cliente,vendedor,qte,valor,desconto,acrescimo,custo,data,"
        MySql = MySql & "Pagto,Operação,status,hora,nome,Transporte,Condição,obs,SeuPedido,flag,PerIcms,ValIcms,PerIpi,ValIpi,DatadeEntrega,"
        MySql = MySql & "Parcelas,Situação,Anotações,EndEntrega,EstoqueGarmevio,EstoqueFalta,NomeEntrega,RgEntrega,CPFEntrega,RuaEntrega,NumeroEntrega,"
        MySql = MySql & "complementoEntrega,CidadeEntrega,BairroEntrega,cepEntrega,EstadoEntrega,Requisição,DataAlteração,TipoPagamento,EtiquetaCorreio,"
        MySql = MySql & "Lote,email,Fone2,linha,setor,marca,NomeLocal,codSit) "

        MySql = MySql & " values(" & PedidoModel.número & "," & PedidoModel.lançamento & ",'" & Replace(PedidoModel.produto, "'", "''") & "','" & Replace(PedidoModel.Descrição, "'", "''") & "','"
        MySql = MySql & Replace(PedidoModel.referência, "'", "''") & "'," & ws_CódigoCliente & "," & PedidoModel.vendedor & ",'" & ws_QteItens & "','" & ws_TotalDoPedido & "',"
        ' Style 104 reads dd.mm.yyyy, so the date text that the current culture produces must
        ' match that layout.
        MySql = MySql & "'" & PedidoModel.desconto & "','0','" & PedidoModel.custo & "',convert(date,'" & PedidoModel.data & "',104)," & ws_FormaPagto & ",'" & PedidoModel.Operação & "',"

        MySql = MySql & "'0','" & PedidoModel.hora & "','" & Replace(UCase(PedidoModel.nome), "'", "''") & "'," & PedidoModel.Transporte & ","
        MySql = MySql & PedidoModel.Condição & ",'" & Replace(PedidoModel.obs.ToString(), "'", "''") & "','" & Replace(PedidoModel.SeuPedido, "'", "''") & "','" & Replace(PedidoModel.flag, "'", "''") & "','"
        MySql = MySql & PedidoModel.PerIcms & "','" & PedidoModel.ValIcms & "','" & PedidoModel.PerIpi & "','" & PedidoModel.ValIpi & "',convert(date,'" & DataEntrega & "',104),'"
        ' The closing quote of Anotações comes after a space, so the stored value always ends with
        ' a trailing space.
        MySql = MySql & Replace(PedidoModel.Parcelas, "'", "''") & "','" & Replace(PedidoModel.Situação, "'", "''") & "','" & Replace(PedidoModel.Anotações, "'", "''") & " '" & ",'" & Replace(PedidoModel.EndEntrega.ToString, "'", "''") & "','" & PedidoModel.EstoqueGarmevio & "','0','"
        MySql = MySql & Replace(PedidoModel.NomeEntrega, "'", "''") & "','" & Replace(PedidoModel.RgEntrega, "'", "''") & "','" & Replace(PedidoModel.CPFEntrega, "'", "''") & "','" & Replace(PedidoModel.RuaEntrega, "'", "''") & "','"
        MySql = MySql & PedidoModel.NumeroEntrega.Replace("'", "''") & "','" & Replace(PedidoModel.ComplementoEntrega, "'", "''") & "','" & Replace(PedidoModel.CidadeEntrega, "'", "''") & "','" & Replace(PedidoModel.BairroEntrega, "'", "''") & "','"
        MySql = MySql & Replace(PedidoModel.CepEntrega, "'", "''") & "','" & Replace(PedidoModel.EstadoEntrega, "'", "''") & "','" & Replace(PedidoModel.Requisição, "'", "''") & "',convert(date,'" & PedidoModel.DataAlteração & "',104),'" & Replace(PedidoModel.TipoPagamento, "'", "''") & "','"
        ' Fone2 is cut to its first 20 characters before its quotes are doubled.
        MySql = MySql & Replace(PedidoModel.EtiquetaCorreio, "'", "''") & "','" & Replace(PedidoModel.Lote, "'", "''") & "','" & Replace(PedidoModel.email, "'", "''") & "','" & Replace(Mid(PedidoModel.Fone2, 1, 20), "'", "''") & "',0,0,0,' ','" & CodSit & "')"


        mensagens.Text = mensagens.Text & Now & " - Gravando Pedido " & PróximoPedido.Text & " " & PedidoModel.Situação & vbCrLf
        MeuLog.log(Now & " - Gravando Pedido " & PróximoPedido.Text & " " & PedidoModel.Situação, App_Path$() + "Pedidositelog.dat")


        ConexaoPedidos = New OleDbConnection(connectionStringPedidos)

        cmd = New OleDbCommand(MySql, ConexaoPedidos)

        ' Reset here so that a 1 left over from an earlier step does not survive a successful
        ' insert.
        ws_erro = 0

        Try
            If ConexaoPedidos.State = ConnectionState.Closed Then
                cmd.Connection.Open()
            End If

            cmd.CommandTimeout = 0
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            ' The message box blocks until someone dismisses it, and only then are the e-mail and
            ' log entry sent.
            MsgBox(ex.Message)
            EnviarEmail(" ", "Lojcomm - Ocorreram Erros Durante Inclusão do Pedido no PedidoSite ( Header ): " & PróximoPedido.Text & Err.Description, " ", " ", System.Net.Mail.MailPriority.High, "", "")


            mensagens.Text = mensagens.Text & Now & " - *** Ocorreram Erros Durante Inclusão do Pedido no PedidoSite ( Header ): " & PróximoPedido.Text & ". " & Err.Description & vbCrLf
            MeuLog.log(Now & " - *** Ocorreram Erros Durante Inclusão do Pedido no PedidoSite ( Header ): " & PróximoPedido.Text & ". " & Err.Description, App_Path$() + "Pedidositelog.dat")

            ws_erro = 1
        Finally
            ' Runs on both success and failure, so the connection is never left open.
            If ConexaoPedidos.State = ConnectionState.Open Then
                ConexaoPedidos.Close()
            End If
        End Try

    End Sub

End Class
