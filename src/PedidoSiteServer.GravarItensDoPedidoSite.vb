' Writes the order held in PedidoModel into the pedidos table, one row per item, then may append
' gift rows for active promotions. For each item, a product lookup fills stock, shortage, cost,
' line, sector, brand and location name on the item, and the insert that follows reads those
' values, so the lookup must come first. Progress and errors go to the mensagens text box and to
' Pedidositelog.dat, and some failures are also e-mailed. The gift pass reads back the pedidos
' rows just inserted for this order, so it depends on the item loop having run first. Each gift is
' added both to the table and to ModelItensDoPedido.
Imports System.Net.Mail
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports system.Drawing.Printing
Imports System.Data.OleDb
Partial Public Class PedidoSiteServer
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Adds one positional parameter per value, in argument order. OleDb binds "?" placeholders by
    ''' position, not by name, so the order of valores must match the order of the placeholders in
    ''' the command text. A Nothing value is sent as an empty string rather than as a database null,
    ''' so PedidoModel.Lote = Nothing is stored as "".
    ''' </summary>
    Private Sub AdicionarParametros(ByVal comando As OleDb.OleDbCommand, ByVal ParamArray valores() As Object)
        For Each valor As Object In valores
            comando.Parameters.AddWithValue("?", If(valor, CObj("")))
        Next
    End Sub

    ''' <summary>
    ''' For each order item, this reads stock from the Garmevio database, derives the available stock
    ''' and the shortage, and inserts the line into pedidos. When VerificarPromocao is "S" it then
    ''' adds gift lines. A failure on one item is e-mailed and logged, and the loop carries on with
    ''' the next item.
    ''' </summary>
    Private Sub GravarItensDoPedidoSite()
        mensagens.Text = mensagens.Text + CStr(Now) + " - Gravando Itens do Pedido: " + CStr(PedidoModel.número) + vbNewLine
        MeuLog.log(Now & " - Gravando Itens do Pedido: " & PedidoModel.número, App_Path() + "Pedidositelog.dat")

        ' Both connections are created on each call and opened only where needed. The stock
        ' connection is closed after every product read and the orders connection after every
        ' insert.
        ConexaoGarmevio = New OleDb.OleDbConnection(connectionStringGarmevio)
        ConexaoPedidos = New OleDb.OleDbConnection(connectionStringPedidos)

        Try

            ' An exception that escapes the inner Try blocks, for instance while the insert
            ' parameters are built, reaches the outer Catch and ends the loop. The items after it
            ' are then not written.
            For i = 0 To PedidoModel.ModelItensDoPedido.Count - 1
                ' These are zeroed first so that a freight line, or an item whose lookup fails, is
                ' saved with 0 stock, 0 shortage and 0 cost.
                PedidoModel.ModelItensDoPedido(i).EstoqueGarmevio = 0
                PedidoModel.ModelItensDoPedido(i).EstoqueFalta = 0
                ws_custoMédio = 0
                ' Freight lines skip the product lookup and, through proximoitem, go straight to
                ' the insert.
                If PedidoModel.ModelItensDoPedido(i).Descrição = "Frete" Then
                    GoTo proximoitem
                End If

                MySql = " select estoque_codigo,estoque_custoMédio,estoque_anterior,entradas,saídas,estoque_minimo,estoque_linha,estoque_setor,estoque_marca,estoque_local "

                ' The product key is the first 5 characters of the trimmed product code, with
                ' single quotes doubled so the text stays a valid SQL literal.
                MySql = MySql + " from produtos where estoque_codigo='" + Replace(Mid(Trim(PedidoModel.ModelItensDoPedido(i).produto), 1, 5), "'", "''") + "'"

                cmd = New OleDb.OleDbCommand(MySql, ConexaoGarmevio)
                Try
                    If ConexaoGarmevio.State = ConnectionState.Closed Then
                        cmd.Connection.Open()
                    End If

                    ' A timeout of 0 makes the command wait without limit.
                    cmd.CommandTimeout = 0
                    ' CloseConnection makes closing MyDr in the Finally below also close
                    ' ConexaoGarmevio. That is why the state check above reopens the connection for
                    ' each item.
                    MyDr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                    ' ws_contador counts failed reads for this item only, so it is reset for each
                    ' product.
                    ws_contador = 0

                    ' The loop exits after the first row is read. When no row comes back, it exits
                    ' once ws_contador passes 10, that is after 11 misses, and each miss is
                    ' e-mailed and logged.
                    While 1 = 1

                        If MyDr.Read = True Then
                            ' Free stock is previous stock plus entries minus exits minus the
                            ' minimum stock, for example 20 + 5 - 10 - 3 = 12.
                            PedidoModel.ModelItensDoPedido(i).EstoqueGarmevio = MyDr("estoque_anterior") + MyDr("entradas") - MyDr("saídas") - MyDr("estoque_minimo")
                            ws_custoMédio = MyDr("estoque_custoMédio")
                            ' The shortage is the whole quantity when free stock is below 1;
                            ' otherwise it is the amount by which the quantity exceeds free stock.
                            ' With free stock 12, qte 15 gives a shortage of 3 and qte 10 gives 0.
                            If PedidoModel.ModelItensDoPedido(i).EstoqueGarmevio < 1 Then
                                PedidoModel.ModelItensDoPedido(i).EstoqueFalta = Val(PedidoModel.ModelItensDoPedido(i).qte)
                            Else
                                If (PedidoModel.ModelItensDoPedido(i).EstoqueGarmevio - PedidoModel.ModelItensDoPedido(i).qte) < 0 Then
                                    PedidoModel.ModelItensDoPedido(i).EstoqueFalta = Val((PedidoModel.ModelItensDoPedido(i).EstoqueGarmevio - PedidoModel.ModelItensDoPedido(i).qte) * -1)
                                Else
                                    PedidoModel.ModelItensDoPedido(i).EstoqueFalta = 0
                                End If
                            End If
                            ' Linha, Setor, Marca and NomeLocal change only when a product row is
                            ' found. Otherwise the item keeps whatever values it already held when
                            ' it reaches the insert.
                            PedidoModel.ModelItensDoPedido(i).Linha = MyDr("estoque_linha")
                            PedidoModel.ModelItensDoPedido(i).Setor = MyDr("estoque_setor")
                            PedidoModel.ModelItensDoPedido(i).Marca = MyDr("estoque_marca")
                            ' The location code from the product row is concatenated into the SQL
                            ' unquoted, as a number, and is queried on the same stock connection.
                            MySql = " select código,descrição from localização where código = " & MyDr("estoque_local")


                            cmd = New OleDb.OleDbCommand(MySql, ConexaoGarmevio)
                            Try
                                cmd.CommandTimeout = 0
                                MyDrLocal = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                                ws_contador = 0

                                ' Only the first location row is used. When there is no row the
                                ' name becomes a single space, so this branch never writes an
                                ' empty NomeLocal.
                                If MyDrLocal.Read = True Then
                                    PedidoModel.ModelItensDoPedido(i).NomeLocal = MyDrLocal("descrição")
                                Else
                                    PedidoModel.ModelItensDoPedido(i).NomeLocal = " "
                                End If

                            Catch ex As Exception
                                ' A failed location read is reported but does not stop the item:
                                ' the stock values already set are kept, and the Exit While below
                                ' still runs.
                                EnviarEmail(" ", "Mivirio - Erro Na Leitura do Local em Produtos: " + CStr(PedidoModel.número) + ", Produto: " + PedidoModel.ModelItensDoPedido(i).produto + Err.Description, " ", " ", MailPriority.High, "", "")
                                mensagens.Text = mensagens.Text + CStr(Now) + " ***  Erro Na Leitura do Local em Produtos: " + CStr(PedidoModel.número) + ", Produto: " + PedidoModel.ModelItensDoPedido(i).produto + Err.Description + vbNewLine
                                MeuLog.log(CStr(Now) + " ***  Erro Na Leitura do Local em Produtos: " + CStr(PedidoModel.número) + ", Produto: " + PedidoModel.ModelItensDoPedido(i).produto + Err.Description, App_Path() + "Pedidositelog.dat")
                            End Try

                            ' Only the first product row is used; any further rows with the same
                            ' code are ignored.
                            Exit While
                        Else
                            ' A missing or blocked product leaves stock, shortage and cost at the
                            ' 0 set at the top of the loop.
                            EnviarEmail(" ", "Mivirio - Produto Não Localizado/Bloqueado No banco de Dados, Falta Não Atualizada, Pedido: " + CStr(PedidoModel.número) + ", Produto: " + PedidoModel.ModelItensDoPedido(i).produto + Err.Description, " ", " ", MailPriority.High, "", "")
                            mensagens.Text = mensagens.Text + CStr(Now) + " - Produto Não Localizado/Bloqueado No banco de Dados, Falta Não Atualizada : " + PedidoModel.ModelItensDoPedido(i).produto + vbNewLine
                            MeuLog.log(CStr(Now) + " - Produto Não Localizado/Bloqueado No banco de Dados, Falta Não Atualizada : " + PedidoModel.ModelItensDoPedido(i).produto, App_Path() + "Pedidositelog.dat")
                            ws_contador = ws_contador + 1
                            If ws_contador > 10 Then
                                mensagens.Text = mensagens.Text + CStr(Now) + " - Produto Não Localizado/Bloqueado No banco de Dados, Falta Não Atualizada, 10 tentativas : " + PedidoModel.ModelItensDoPedido(i).produto + vbNewLine
                                MeuLog.log(CStr(Now) + " - Produto Não Localizado/Bloqueado No banco de Dados, Falta Não Atualizada, 10 tentativas : " + PedidoModel.ModelItensDoPedido(i).produto, App_Path() + "Pedidositelog.dat")
                                Exit While
                            End If

                        End If
                    End While


                Catch ex As Exception
                    ' A failed stock read is only logged here, not e-mailed. The item still goes
                    ' on to the insert with whatever values were set before the failure.
                    mensagens.Text = mensagens.Text + CStr(Now) + " - *** Erro Durante Leitura do Estoque/Falta do Produto: " + PedidoModel.ModelItensDoPedido(i).produto + " " + Err.Description + vbNewLine
                    MeuLog.log(CStr(Now) + " - *** Erro Durante Leitura do Estoque/Falta do Produto: " + PedidoModel.ModelItensDoPedido(i).produto + " " + Err.Description, App_Path() + "Pedidositelog.dat")

                Finally
                    mensagens.Text = mensagens.Text + CStr(Now) + " - Consultou Estoque/Falta do Item: " + CStr(i + 1) + " do Garmevio: " + CStr(PedidoModel.número) + vbNewLine
                    MeuLog.log(CStr(Now) + " - Consultou Estoque/Falta do Item: " + CStr(i + 1) + " do Garmevio: " + CStr(PedidoModel.número), App_Path() + "Pedidositelog.dat")

                    If MyDr IsNot Nothing Then MyDr.Close()
                    MyDr = Nothing
                End Try
proximoitem:

                ' Freight jumps past the operation checks straight to the insert.
                If PedidoModel.ModelItensDoPedido(i).Descrição = "Frete" Then
                    GoTo gravaritem
                End If
                ' When Operação is not "1" and the AtualizarEstoqueKit setting is "N", the jump to
                ' proximo skips the reservation check below. Only the form field EstoqueFalta is
                ' then zeroed, and the item's own EstoqueFalta stays as computed.
                If PedidoModel.Operação <> "1" AndAlso UCase(Fu_le_Meuini("Geral", "AtualizarEstoqueKit", 3)) = "N" Then
                    GoTo proximo
                End If
                If PedidoModel.Operação <> "1" Then

                    If PedidoModel.Operação = Val(Fu_le_Meuini("Geral", "CodigoReserva", 4)) AndAlso PedidoModel.Situação = "AGUARDANDO PAGAMENTO" Then
                        If LerLoja = "1" Then
                        Else
                        End If

                    End If

proximo:
                    EstoqueFalta = 0

                End If
gravaritem:
                ' Maps the order situation text to a code from 1 to 6 for the codsit column. Any
                ' other text leaves CodSit with the value it held before, which may come from an
                ' earlier item or an earlier call.
                Select Case PedidoModel.Situação
                    Case "AGUARDANDO PAGAMENTO"
                        CodSit = "1"
                    Case "EM ANÁLISE"
                        CodSit = "2"
                    Case "PAGO"
                        CodSit = "3"
                    Case "ENVIADO PARA TRANSPORTADORA"
                        CodSit = "4"
                    Case "FINALIZADO"
                        CodSit = "5"
                    Case "CANCELADO"
                        CodSit = "6"
                End Select

                ' desconto, acrescimo and status are written as the literal '0'. data,
                ' DatadeEntrega and DataAlteração pass through SQL Server convert with style 104,
                ' which reads dd.mm.yyyy text.
                MySql = " insert into pedidos ( número,lançamento,produto,Descrição,referência,cliente,vendedor,qte,valor,desconto,acrescimo,custo,data,"
                MySql = MySql + "Pagto,Operação,status,hora,nome,Transporte,Condição,obs,SeuPedido,flag,PerIcms,ValIcms,PerIpi,ValIpi,DatadeEntrega,"
                MySql = MySql + "Parcelas,Situação,Anotações,EndEntrega,EstoqueGarmevio,EstoqueFalta,NomeEntrega,RgEntrega,CPFEntrega,RuaEntrega,NumeroEntrega,"
                MySql = MySql + "complementoEntrega,CidadeEntrega,BairroEntrega,cepEntrega,EstadoEntrega,Requisição,DataAlteração,TipoPagamento,EtiquetaCorreio,"
                MySql = MySql + "Lote,email,Fone2,linha,setor,marca,NomeLocal,codsit) "

                MySql = MySql + " values(?,?,?,?,?,?,?,?,?,'0','0',?,convert(date,?,104),?,?,'0',?,?,?,?,?,?,?,?,?,?,?,convert(date,?,104),"
                MySql = MySql + "?,?,?,?,?,?,?,?,?,?,?,"
                MySql = MySql + "?,?,?,?,?,?,convert(date,?,104),?,?,"
                MySql = MySql + "?,?,?,?,?,?,?,?)"

                ' Value times quantity is added for every item, freight included, before the
                ' insert is tried. The field is not reset here, so it accumulates from whatever
                ' value it held on entry.
                ws_TotalItensDoPedido = ws_TotalItensDoPedido + (PedidoModel.ModelItensDoPedido(i).valor * PedidoModel.ModelItensDoPedido(i).qte)

                cmd = New OleDb.OleDbCommand(MySql, ConexaoPedidos)
                ' This list must follow the placeholder order of the insert above, skipping the
                ' columns written as literals. lançamento is the 1-based item position. The
                ' product is cut to 5 characters, Descrição to 65, obs to 250 and Fone2 to 20.
                ' Freight always gets cost "0". Other items get ws_custoMédio from their own
                ' product read, or 0 when it found nothing.
                AdicionarParametros(cmd, CStr(PedidoModel.número), CStr(i + 1), Mid(PedidoModel.ModelItensDoPedido(i).produto, 1, 5), Mid(PedidoModel.ModelItensDoPedido(i).Descrição, 1, 65),
                    PedidoModel.referência, CStr(ws_CódigoCliente), CStr(PedidoModel.vendedor), CStr(PedidoModel.ModelItensDoPedido(i).qte),
                    TrocaVirgula(CStr(PedidoModel.ModelItensDoPedido(i).valor)),
                    If(PedidoModel.ModelItensDoPedido(i).Descrição = "Frete", "0", TrocaVirgula(CStr(ws_custoMédio))),
                    CStr(PedidoModel.data), CStr(ws_FormaPagto), PedidoModel.Operação,
                    PedidoModel.hora, PedidoModel.nome, PedidoModel.Transporte, PedidoModel.Condição,
                    Mid(PedidoModel.obs.ToString, 1, 250), PedidoModel.SeuPedido, PedidoModel.flag,
                    CStr(PedidoModel.PerIcms), CStr(PedidoModel.ValIcms), CStr(PedidoModel.PerIpi), CStr(PedidoModel.ValIpi), CStr(DataEntrega),
                    CStr(PedidoModel.Parcelas), PedidoModel.Situação, PedidoModel.Anotações & " ", PedidoModel.EndEntrega.ToString,
                    TrocaVirgula(CStr(PedidoModel.ModelItensDoPedido(i).EstoqueGarmevio)), CStr(PedidoModel.ModelItensDoPedido(i).EstoqueFalta),
                    PedidoModel.NomeEntrega, PedidoModel.RgEntrega, PedidoModel.CPFEntrega, PedidoModel.RuaEntrega,
                    PedidoModel.NumeroEntrega, PedidoModel.ComplementoEntrega, PedidoModel.CidadeEntrega, PedidoModel.BairroEntrega,
                    PedidoModel.CepEntrega, PedidoModel.EstadoEntrega, PedidoModel.Requisição, CStr(PedidoModel.DataAlteração),
                    PedidoModel.TipoPagamento, PedidoModel.EtiquetaCorreio, PedidoModel.Lote, PedidoModel.email, Mid(PedidoModel.Fone2, 1, 20),
                    PedidoModel.ModelItensDoPedido(i).Linha, PedidoModel.ModelItensDoPedido(i).Setor, PedidoModel.ModelItensDoPedido(i).Marca,
                    PedidoModel.ModelItensDoPedido(i).NomeLocal, CodSit)

                ' The orders connection is opened only when it is closed, and the Finally below
                ' closes it after every item, so each insert runs within its own open and close.
                If ConexaoPedidos.State = ConnectionState.Closed Then
                    ConexaoPedidos.Open()
                End If

                Try
                    cmd.CommandTimeout = 0
                    cmd.ExecuteNonQuery()

                Catch ex As Exception
                    EnviarEmail(" ", "Mivirio - Ocorreram Erros Durante Inclusão No Pedido Site, Gravando Item: " + CStr(i + 1) + ", do Pedido: " + PróximoPedido.Text + ". " + Err.Description, " ", " ", MailPriority.High, "", "")
                    mensagens.Text = mensagens.Text + CStr(Now) + " - *** Ocorreram Erros Durante Inclusão no Pedido Site, Gravando Item: " + CStr(i + 1) + ", do Pedido: " + PróximoPedido.Text + ". " + Err.Description + vbNewLine
                    MeuLog.log(CStr(Now) + " - *** Ocorreram Erros Durante Inclusão no Pedido Site, Gravando Item: " + CStr(i + 1) + ", do Pedido: " + PróximoPedido.Text + ". " + Err.Description, App_Path() + "Pedidositelog.dat")

                Finally
                    ' This message is in Finally, so it is written even when the insert failed.
                    mensagens.Text = mensagens.Text + CStr(Now) + " - Gravou Item: " + CStr(i + 1) + " no Pedido Site: " + CStr(PedidoModel.número) + vbNewLine
                    MeuLog.log(CStr(Now) + " - Gravou Item: " + CStr(i + 1) + " no Pedido Site: " + CStr(PedidoModel.número), App_Path() + "Pedidositelog.dat")

                    If ConexaoPedidos.State = ConnectionState.Open Then
                        ConexaoPedidos.Close()
                    End If

                End Try


            Next

        Catch ex As Exception
            EnviarEmail(" ", "Mivirio - Erro Gravando Itens do PedidoSite, Pedido: " + CStr(PedidoModel.número) + ", " + Err.Description, " ", " ", MailPriority.High, "", "")
            mensagens.Text = mensagens.Text + CStr(Now) + " - Erro Gravando Itens do PedidoSite, Pedido : " + CStr(PedidoModel.número) + vbNewLine
            MeuLog.log(CStr(Now) + " - Erro Gravando Itens do PedidoSite, Pedido : " + CStr(PedidoModel.número), App_Path() + "Pedidositelog.dat")

        End Try

        ' The count is the size of the item list, freight included, not the number of rows
        ' actually inserted.
        mensagens.Text = mensagens.Text + CStr(Now) + " - Foram Gravados " + CStr(PedidoModel.ModelItensDoPedido.Count) + " Itens, do Pedido: " + CStr(PedidoModel.número) + ". " + vbNewLine
        MeuLog.log(CStr(Now) + " - Foram Gravados " + CStr(PedidoModel.ModelItensDoPedido.Count) + " Itens, do Pedido: " + CStr(PedidoModel.número) + ". ", App_Path() + "Pedidositelog.dat")



        mensagens.Text = mensagens.Text + CStr(Now) + " - Verificando Promoções. " + vbNewLine
        MeuLog.log(CStr(Now) + " - Verificando Promoções. ", App_Path() + "Pedidositelog.dat")

        ' Gift lines are added only when the trimmed VerificarPromocao setting is exactly "S";
        ' otherwise the method ends after the item loop.
        If Trim(Fu_le_Meuini("Geral", "VerificarPromocao", 3)) = "S" Then

            MySql = " select * from promocao where ativa ='true' "

            ' A new orders connection is built here, because the last item's insert closed the
            ' previous one.
            ConexaoPedidos = New OleDb.OleDbConnection(connectionStringPedidos)
            cmd = New OleDb.OleDbCommand(MySql, ConexaoPedidos)
            If ConexaoPedidos.State = ConnectionState.Closed Then
                ConexaoPedidos.Open()
            End If

            ' Contador ties a promotion to its rows in promocaoitens, qtde sums qualifying
            ' quantities, total sums qualifying value, and VlrMaior is the value threshold.
            Dim Contador As Integer
            Dim codpromo As String
            Dim nome As String
            Dim qtde As Integer
            Dim marca As String
            Dim QteMinima As Integer
            Dim VlrMaior As Decimal
            Dim total As Decimal
            Dim itenspedido As Model.ItensDoPedido

            Try
                cmd.CommandTimeout = 0
                MydrPromoção = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                marca = ""
                total = 0D
                qtde = 0
                While MydrPromoção.Read


                    ' Each active promotion is checked on its own. total and qtde are reset for it
                    ' below, so the sums never carry over from one promotion to the next.
                    Contador = MydrPromoção("contador")
                    QteMinima = MydrPromoção("QteMinima")
                    codpromo = MydrPromoção("codpro")
                    nome = Trim(MydrPromoção("descricao"))
                    marca = Trim(MydrPromoção("marca") & " ")
                    ' The value threshold is read from the QteMinima column, the same column that
                    ' supplies the quantity minimum. The trimmed text is converted to Decimal on
                    ' assignment.
                    VlrMaior = Trim(MydrPromoção("QteMinima"))
                    total = 0D
                    qtde = 0
                    ' Re-reads this order's rows from pedidos. The result includes the item rows
                    ' inserted above and any gift rows that an earlier promotion in this loop has
                    ' already written.
                    MySql = " select número,produto,qte,valor from pedidos where número=?"
                    cmdPromo = New OleDb.OleDbCommand(MySql, ConexaoPedidos)
                    AdicionarParametros(cmdPromo, CStr(PedidoModel.número))
                    If ConexaoPedidos.State = ConnectionState.Closed Then
                        ConexaoPedidos.Open()
                    End If
                    cmdPromo.CommandTimeout = 0
                    MydrPedido = cmdPromo.ExecuteReader(CommandBehavior.CloseConnection)

                    While MydrPedido.Read
                        ' An order row counts for the promotion when its trimmed product code
                        ' appears in promocaoitens under this promotion's code. Quotes are doubled
                        ' here as in the stock lookup.
                        MySql = " select * from promocaoitens where codpro='" & Replace(Trim(MydrPedido("produto")), "'", "''") & "' and codigo=" & CStr(Contador)
                        cmdPromo = New OleDb.OleDbCommand(MySql, ConexaoPedidos)
                        If ConexaoPedidos.State = ConnectionState.Closed Then
                            ConexaoPedidos.Open()
                        End If
                        cmdPromo.CommandTimeout = 0
                        MyDrItemPromoção = cmdPromo.ExecuteReader(CommandBehavior.CloseConnection)

                        If MyDrItemPromoção.Read = True Then
                            ' A promotion with a brand sums value times quantity, and one without
                            ' a brand sums quantity only. One of qtde and total therefore stays 0,
                            ' so each promotion can trigger at most one of the two gift kinds
                            ' below.
                            If Trim(marca) <> "" Then
                                total = total + (MydrPedido("valor") * MydrPedido("qte"))
                            Else
                                qtde = qtde + MydrPedido("qte")
                            End If
                        End If

                    End While
                    ' The quantity gift needs at least one unit, and at least QteMinima units in
                    ' total, across the matching rows.
                    If qtde > 0 And qtde >= QteMinima Then
                        itenspedido = New Model.ItensDoPedido
                        itenspedido.número = PedidoModel.número
                        itenspedido.produto = codpromo
                        itenspedido.Descrição = "** Brinde " & nome
                        itenspedido.valor = "0,01"
                        ' A cumulative promotion gives one gift per full QteMinima units, so 7
                        ' units with QteMinima 3 give Int(7/3) = 2; otherwise the gift count is
                        ' exactly 1. qtde is overwritten with the gift count because the insert
                        ' below sends qtde as the row quantity.
                        If MydrPromoção("cumulativa") = True Then
                            itenspedido.qte = Int(qtde / MydrPromoção("QteMinima"))
                            qtde = itenspedido.qte
                        Else
                            itenspedido.qte = 1
                            qtde = itenspedido.qte
                        End If
                        ' lançamento is the list size plus one. The insert passes Count after the
                        ' Add, so the table row and the model item carry the same position number.
                        itenspedido.lançamento = PedidoModel.ModelItensDoPedido.Count + 1
                        PedidoModel.ModelItensDoPedido.Add(itenspedido)

                        ' Gift rows get the fixed price '0,01', matching itenspedido.valor, plus
                        ' Operação '1' and zeros for taxes and stock. Their dates are converted
                        ' with style 103, which reads dd/mm/yyyy text.
                        MySql = " insert into pedidos(número,lançamento,produto,referência,descrição,cliente,vendedor,qte,valor,data,Pagto,Operação,status,hora,nome,Transporte,Condição,obs,SeuPedido,flag,cupom,PerIcms,ValIcms,PerIpi,ValIpi,DatadeEntrega,parcelas,situação,anotações,endEntrega,nomeentrega,rgEntrega,cpfentrega,ruaentrega,numeroentrega,complementoentrega,cidadeentrega,bairroentrega,cepentrega,estadoentrega,TipoPagamento,email,fone2,estoquewalleg,estoquefalta,desconto,acrescimo,custo,requisição,etiquetacorreio,lote,dataalteração) "
                        MySql = MySql & " values (?,?,?,' ',?,?,?,?,'0,01',convert(date,?,103),'0','1',0,"
                        MySql = MySql & "?,?,?,0,?,' ','0','0',0,0,0,0"
                        MySql = MySql & ",convert(date,?,103),'0',?"
                        MySql = MySql & ",?,?,?,0,0,"
                        MySql = MySql & "?,?,?,?,?,?,?,' ',?,?,'0','0','0','0','0','0',' ',' ',convert(date,?,103 ) )"

                        cmd4 = New OleDb.OleDbCommand(MySql, ConexaoPedidos)
                        ' The parameters follow the placeholder order. hora is the current time,
                        ' not the order's hour, and referência, rgEntrega, cpfentrega and
                        ' TipoPagamento come from literals in the SQL rather than from parameters.
                        AdicionarParametros(cmd4, CStr(PedidoModel.número), CStr(PedidoModel.ModelItensDoPedido.Count), codpromo, "** BRINDE " & nome, CStr(ws_CódigoCliente),
                            CStr(PedidoModel.vendedor), CStr(qtde), CStr(PedidoModel.data),
                            FormatDateTime(Date.Now, DateFormat.LongTime), PedidoModel.nome, PedidoModel.Transporte, PedidoModel.obs,
                            CStr(PedidoModel.data), PedidoModel.Situação,
                            PedidoModel.Anotações, PedidoModel.EndEntrega.ToString, PedidoModel.NomeEntrega,
                            PedidoModel.RuaEntrega, PedidoModel.NumeroEntrega, PedidoModel.ComplementoEntrega, PedidoModel.CidadeEntrega, PedidoModel.BairroEntrega, PedidoModel.CepEntrega, PedidoModel.EstadoEntrega,
                            PedidoModel.email, Mid(PedidoModel.Fone2, 1, 20) & " ", CStr(PedidoModel.data))
                        If ConexaoPedidos.State = ConnectionState.Closed Then
                            ConexaoPedidos.Open()
                        End If

                        Try
                            cmd4.CommandTimeout = 0
                            cmd4.ExecuteNonQuery()
                            mensagens.Text = mensagens.Text + CStr(Now) + " - " + CStr(qtde) + " - Brinde(s) Incluído no Pedido: " + PróximoPedido.Text + "  " + vbNewLine
                            MeuLog.log(CStr(Now) + " - " + CStr(qtde) + " - Brinde(s) Incluído no Pedido: " + PróximoPedido.Text + "  ", App_Path() + "Pedidositelog.dat")

                        Catch ex As Exception
                            EnviarEmail(" ", "Mivirio - Ocorreram Erros Durante Inclusão do Item Promocional No Pedido : " + CStr(PedidoModel.número) + ". " + Err.Description, " ", " ", MailPriority.High, "", "")
                            mensagens.Text = mensagens.Text + CStr(Now) + " - *** Ocorreram Erros Durante Inclusão do Item Promocional No Pedido: " + CStr(PedidoModel.número) + ". " + Err.Description + vbNewLine
                            MeuLog.log(CStr(Now) + " - *** Ocorreram Erros Durante Inclusão do Item Promocional No Pedido: " + CStr(PedidoModel.número) + ". " + Err.Description, App_Path() + "Pedidositelog.dat")
                        Finally
                            mensagens.Text = mensagens.Text + CStr(Now) + " - " + CStr(qtde) + " - Brinde(s) Incluído no Pedido: " + PróximoPedido.Text + "  " + vbNewLine
                            MeuLog.log(CStr(Now) + " - " + CStr(qtde) + " - Brinde(s) Incluído no Pedido: " + PróximoPedido.Text + "  ", App_Path() + "Pedidositelog.dat")

                        End Try
                    End If
                    ' The value gift needs a positive total of at least VlrMaior, and it always
                    ' adds a single unit, whatever the total.
                    If total > 0 And total >= VlrMaior Then

                        itenspedido = New Model.ItensDoPedido
                        itenspedido.número = PedidoModel.número
                        itenspedido.produto = codpromo
                        itenspedido.Descrição = "** Brinde(v) " & nome
                        itenspedido.valor = "0,01"

                        itenspedido.qte = 1
                        qtde = itenspedido.qte
                        itenspedido.lançamento = PedidoModel.ModelItensDoPedido.Count + 1
                        PedidoModel.ModelItensDoPedido.Add(itenspedido)

                        ' This insert lists fewer columns than the quantity gift: referência,
                        ' custo, requisição, etiquetacorreio, lote and dataalteração are absent.
                        ' data and DatadeEntrega are bound as plain text, without convert.
                        MySql = " insert into pedidos(número,lançamento,produto,descrição,cliente,vendedor,qte,valor,data,Pagto,Operação,status,hora,nome,Transporte,Condição,obs,SeuPedido,flag,cupom,PerIcms,ValIcms,PerIpi,ValIpi,DatadeEntrega,parcelas,situação,anotações,endEntrega,nomeentrega,rgEntrega,cpfentrega,ruaentrega,numeroentrega,complementoentrega,cidadeentrega,bairroentrega,cepentrega,estadoentrega,TipoPagamento,email,fone2,estoquewalleg,estoquefalta) "
                        MySql = MySql & " values (?,?,?,?,?,?,?,'0,01',?,'0','1',0,"
                        MySql = MySql & "?,?,?,0,?,' ','0','0',0,0,0,0,"
                        MySql = MySql & "?,'0',?"
                        MySql = MySql & ",?,?,?,0,0,"
                        MySql = MySql & "?,?,?,?,?,?,?,' ',?,?,'0','0')"

                        cmd4 = New OleDb.OleDbCommand(MySql, ConexaoPedidos)
                        AdicionarParametros(cmd4, CStr(PedidoModel.número), CStr(PedidoModel.ModelItensDoPedido.Count), codpromo, "** BRINDE(v) " & nome, CStr(ws_CódigoCliente),
                            CStr(PedidoModel.vendedor), CStr(qtde), CStr(PedidoModel.data),
                            FormatDateTime(Date.Now, DateFormat.LongTime), PedidoModel.nome, PedidoModel.Transporte, PedidoModel.obs,
                            CStr(PedidoModel.data), PedidoModel.Situação,
                            PedidoModel.Anotações, PedidoModel.EndEntrega.ToString, PedidoModel.NomeEntrega,
                            PedidoModel.RuaEntrega, PedidoModel.NumeroEntrega, PedidoModel.ComplementoEntrega, PedidoModel.CidadeEntrega, PedidoModel.BairroEntrega, PedidoModel.CepEntrega, PedidoModel.EstadoEntrega,
                            PedidoModel.email, Mid(PedidoModel.Fone2, 1, 20))
                        If ConexaoPedidos.State = ConnectionState.Closed Then
                            ConexaoPedidos.Open()
                        End If

                        Try
                            cmd4.CommandTimeout = 0
                            cmd4.ExecuteNonQuery()
                            mensagens.Text = mensagens.Text + CStr(Now) + " - " + CStr(qtde) + " - Brinde(s) Incluído no Pedido: " + PróximoPedido.Text + "  " + vbNewLine
                            MeuLog.log(CStr(Now) + " - " + CStr(qtde) + " - Brinde(s) Incluído no Pedido: " + PróximoPedido.Text, App_Path() + "Pedidositelog.dat")

                        Catch ex As Exception
                            EnviarEmail(" ", "Mivirio - Ocorreram Erros Durante Inclusão do Item Promocional No Pedido : " + CStr(PedidoModel.número) + ". " + Err.Description, " ", " ", MailPriority.High, "", "")
                            mensagens.Text = mensagens.Text + CStr(Now) + " - *** Ocorreram Erros Durante Inclusão do Item Promocional No Pedido: " + CStr(PedidoModel.número) + ". " + Err.Description + vbNewLine
                            MeuLog.log(CStr(Now) + " - *** Ocorreram Erros Durante Inclusão do Item Promocional No Pedido: " + CStr(PedidoModel.número) + ". " + Err.Description, App_Path() + "Pedidositelog.dat")
                        Finally
                            mensagens.Text = mensagens.Text + CStr(Now) + " - " + CStr(qtde) + " - Brinde(s) Incluído no Pedido: " + PróximoPedido.Text + "  " + vbNewLine
                            MeuLog.log(CStr(Now) + " - " + CStr(qtde) + " - Brinde(s) Incluído no Pedido: " + PróximoPedido.Text + "  ", App_Path() + "Pedidositelog.dat")

                        End Try
                    End If
                End While
            Catch ex As Exception
                EnviarEmail(" ", "Mivirio - Ocorreram Erros Durante Inclusão do Item Promocional No Pedido : " + CStr(PedidoModel.número) + ". " + Err.Description, " ", " ", MailPriority.High, "", "")
                mensagens.Text = mensagens.Text + CStr(Now) + " - *** Ocorreram Erros Durante Inclusão do Item Promocional No Pedido: " + CStr(PedidoModel.número) + ". " + Err.Description + vbNewLine
                MeuLog.log(CStr(Now) + " - *** Ocorreram Erros Durante Inclusão do Item Promocional No Pedido: " + CStr(PedidoModel.número) + ". " + Err.Description, App_Path() + "Pedidositelog.dat")
            Finally
                ' Only the promotion reader is closed here; the other two readers are just
                ' released.
                If MydrPromoção IsNot Nothing Then MydrPromoção.Close()
                MydrPromoção = Nothing
                MyDrItemPromoção = Nothing
                MydrPedido = Nothing
                mensagens.Text = mensagens.Text + CStr(Now) + " - Terminou Verificação de Promoções. " + vbNewLine
                MeuLog.log(CStr(Now) + " - Terminou Verificação de Promoções. ", App_Path() + "Pedidositelog.dat")
            End Try
        End If

        mensagens.Text = mensagens.Text + CStr(Now) + " - Verificado Promoção. " + vbNewLine
        MeuLog.log(CStr(Now) + " - Verificado Promoção. ", App_Path() + "Pedidositelog.dat")
        ' Closes the orders connection if the gift pass left it open. When that pass was skipped,
        ' the last item's Finally has already closed it.
        If ConexaoPedidos.State = ConnectionState.Open Then
            ConexaoPedidos.Close()
        End If
    End Sub

End Class
