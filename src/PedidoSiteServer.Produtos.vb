' Fills order items with fiscal and catalog data through OleDb queries, and writes progress and
' errors both to the mensagens text box and to Pedidositelog.dat. Verificar_ProdutosSite copies
' NCM, CEST, CST and weight onto each item of PedidoModel. VerificarCEST and VerificarImpostoIBPT
' look up tax codes and IBPT rates in separate databases. VerificarUltimoProduto computes the next
' product code, and IncluirProduto runs whatever statement is already in MySql. All methods share
' the form-level cmd, MySql, MyDr and connection fields, so they must not run concurrently, and
' MySql must be set before IncluirProduto is called.
Imports BLL
Imports Model
Imports System.Data.OleDb

Partial Public Class PedidoSiteServer
    Inherits System.Windows.Forms.Form

    Private Sub Verificar_ProdutosSite(ByVal NúmeroDoPedido As Integer)
        mensagens.Text = mensagens.Text & Now & " - Verificando ProdutosSite: " & PedidoModel.número & vbCrLf
        MeuLog.log(Now & " - Verificando ProdutosSite: " & PedidoModel.número, App_Path() & "Pedidositelog.dat")

        ' New connection objects are made on each call, so nothing opened by an earlier method is
        ' reused here.
        ConexaoGarmevio = New OleDbConnection(connectionStringGarmevio)
        ConexaoPedidos = New OleDbConnection(connectionStringPedidos)
        Try
            For i As Integer = 0 To PedidoModel.ModelItensDoPedido.Count - 1

                ' Freight lines have no product row, so they keep whatever fiscal fields they
                ' already had.
                If PedidoModel.ModelItensDoPedido(i).Descrição = "Frete" Then
                    Continue For
                End If


                MySql = " SELECT * FROM produtosSite WHERE Descrição like ?"

                cmd = New OleDbCommand(MySql, ConexaoGarmevio)
                ' The simplified description is wrapped in % on both sides, so any product whose
                ' description contains it matches, and only the first row read is used.
                cmd.Parameters.AddWithValue("?", "%" & PedidoSiteServerMódulo.QuebraDescrição(PedidoModel.ModelItensDoPedido(i).Descrição) & "%")
                Try
                    ' The reader below uses CloseConnection, so the connection is closed again
                    ' after every item and must be reopened on the next pass.
                    If ConexaoGarmevio.State = ConnectionState.Closed Then
                        cmd.Connection.Open()
                    End If

                    cmd.CommandTimeout = 0
                    MyDrProdutosSite = cmd.ExecuteReader(CommandBehavior.CloseConnection)


                    If MyDrProdutosSite.Read Then
                        ' Trim on a null ncm or cst would fail and land in the Catch below, which
                        ' logs the bar code and moves on to the next item. Only cest is checked
                        ' for DBNull.
                        PedidoModel.ModelItensDoPedido(i).NCM = Trim(MyDrProdutosSite.Item("ncm"))
                        If Not IsDBNull(MyDrProdutosSite.Item("cest")) Then
                            PedidoModel.ModelItensDoPedido(i).CEST = EliminaPontoseBarras(Trim(MyDrProdutosSite.Item("cest")))
                        Else
                            PedidoModel.ModelItensDoPedido(i).CEST = ""
                        End If
                        PedidoModel.ModelItensDoPedido(i).CST = Trim(MyDrProdutosSite.Item("cst"))
                        ' VerificarPeso's result is divided by 1000, so 250 becomes 0.25.
                        PedidoModel.ModelItensDoPedido(i).Peso = VerificarPeso(PedidoModel.ModelItensDoPedido(i).Descrição) / 1000
                    End If

                Catch ex As Exception
                    Me.mensagens.Text = Me.mensagens.Text & Now() & " - *** Ocorreram Erros Durante Leitura do ProdutoSite: " & PedidoModel.ModelItensDoPedido(i).CodBarras & ", do Pedido: " & Me.PróximoPedido.Text & ". " & Err.Description & vbCrLf
                    MeuLog.log(Now() & " - *** Ocorreram Erros Durante Leitura do ProdutoSite: " & PedidoModel.ModelItensDoPedido(i).CodBarras & ", do Pedido: " & Me.PróximoPedido.Text & ". " & Err.Description, App_Path() & "Pedidositelog.dat")
                Finally
                    ' Closing the reader also closes ConexaoGarmevio because of CloseConnection.
                    If MyDrProdutosSite IsNot Nothing Then MyDrProdutosSite.Close()
                End Try
            Next

        Catch ex As Exception
            Me.mensagens.Text = Me.mensagens.Text & Now() & " - *** Ocorreram Erros Durante Leitura dos ProdutosSite do Pedido: " & Me.PróximoPedido.Text & ". " & Err.Description & vbCrLf
            MeuLog.log(Now() & " - *** Ocorreram Erros Durante Leitura dos ProdutosSite, do Pedido: " & Me.PróximoPedido.Text & ". " & Err.Description, App_Path() & "Pedidositelog.dat")
        End Try

    End Sub

    ''' <summary>
    ''' Returns Nothing when the NCM is blank, when the cest database file is absent or when the
    ''' query fails. It returns a single space when no row matches, and otherwise the first matching
    ''' cest value.
    ''' </summary>
    Public Function VerificarCEST(ByVal NCM As String) As Object
        If Trim(NCM) = "" Then Exit Function
        If Dir(App_Path() & "\cest.mdb", FileAttribute.Normal) <> "" Then
            ConexaoImposto = New OleDbConnection(ConnectionStringCEST)
            MySql = "select Cest,NCM from cest where ncm like ?"
            cmd = New OleDbCommand(MySql, ConexaoImposto)
            ' The NCM is matched as a substring, so a short NCM can match a longer one.
            cmd.Parameters.AddWithValue("?", "%" & Trim(NCM) & "%")

            Try
                cmd.Connection.Open()

                MyDr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                If MyDr.Read Then
                    Return MyDr.Item("cest")
                End If
                Return " "
            Catch ex As Exception
                ' Unlike the other methods here, a failure is shown in a message box instead of
                ' the log, which blocks until it is dismissed.
                MsgBox("Erro Verificando CEST. " & Err.Description)
            Finally
                If MyDr IsNot Nothing Then MyDr.Close()
            End Try
        End If

    End Function
    Private Sub VerificarUltimoProduto()

        ' Reads the highest existing estoque_codigo so the caller can number a new product one
        ' above it.
        MySql = " select max(estoque_codigo) as código from produtos"
        ConexaoGarmevio = New OleDbConnection(connectionStringGarmevio)
        cmd = New OleDbCommand(MySql, ConexaoGarmevio)
        Try
            If ConexaoGarmevio.State = ConnectionState.Closed Then
                cmd.Connection.Open()
            End If
            cmd.CommandTimeout = 0
            MyDr = cmd.ExecuteReader(CommandBehavior.CloseConnection)

            If MyDr.Read Then
                If IsDBNull(MyDr.Item("código")) Then
                    Me.CódigoProduto = "00001"
                Else
                    ' A maximum of 41 gives 42, formatted as "00042"; values past 99999 simply
                    ' print more digits.
                    Me.CódigoProduto = Format(MyDr.Item("código") + 1, "00000")
                End If
            Else
                Me.CódigoProduto = "00001"
            End If
        Catch ex As Exception
            Me.mensagens.Text = Me.mensagens.Text & Now() & " - *** Ocorreram Erros Durante Leitura/Novo Produto: " & Me.PróximoPedido.Text & ". " & Err.Description & vbCrLf
            MeuLog.log(Now() & " - *** Ocorreram Erros Durante Leitura/Novo Produto: " & Me.PróximoPedido.Text & ". " & Err.Description, App_Path() & "Pedidositelog.dat")

        End Try

    End Sub

    ''' <summary>
    ''' Runs the statement already held in MySql; Código is used only in the log messages.
    ''' </summary>
    Private Sub IncluirProduto(ByVal Código As String)

        cmd = New OleDbCommand(MySql, ConexaoGarmevio)
        If ConexaoGarmevio.State = ConnectionState.Closed Then
            ' Opening happens outside the Try, so a failure to connect propagates to the caller
            ' instead of setting PedidoComErro.
            ConexaoGarmevio.Open()
        End If
        Try
            cmd.CommandTimeout = 0
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Me.mensagens.Text = Me.mensagens.Text & Now() & " - *** Ocorreram Erros Durante Inclusão do Produto: " & Código & ", do Pedido: " & Me.PróximoPedido.Text & ". " & Err.Description & vbCrLf
            MeuLog.log(Now() & " - *** Ocorreram Erros Durante Inclusão do Produto: " & Código & ", do Pedido: " & Me.PróximoPedido.Text & ". " & Err.Description, App_Path() & "Pedidositelog.dat")
            PedidoComErro = True

        Finally
            ' This runs in Finally, so the "Gravou Produto" line is written whether or not the
            ' execution succeeded.
            Me.mensagens.Text = Me.mensagens.Text & Now() & " - Gravou Produto: " & Código & " do Pedido: " & PedidoModel.número & vbCrLf
            MeuLog.log(Now() & " - Gravou Produto: " & Código & " do Pedido: " & PedidoModel.número, App_Path() & "Pedidositelog.dat")

            If ConexaoGarmevio.State = ConnectionState.Open Then
                ConexaoGarmevio.Close()
            End If
        End Try

    End Sub

    Private Sub VerificarImpostoIBPT(ByVal NCM As String)

        ' The imposto.mdb location comes from the BancoDeDados/local ini entry, not from App_Path.
        If Dir(Fu_le_Meuini("BancoDeDados", "local", 200) & "\imposto.mdb", FileAttribute.Normal) <> "" Then
            If Trim(NCM) <> "" Then
                ConexaoImposto = New OleDbConnection(ConnectionStringImposto)
                ' A state code in the ini selects the table IBPT plus that code. Without one,
                ' IBPTSP is used. Only rows whose ex column is null are summed.
                If UCase(Fu_le_Meuini("NotaFiscal", "ImpostoIBPTEstado", 3)) <> "" Then
                    ' Nacional adds the national federal, state and municipal rates, and Importado
                    ' adds the imported federal, state and municipal rates.
                    MySql = "select sum(ccur(nacionalFederal) + ccur(estadual) + ccur(municipal)) as Nacional, sum(ccur(importadosfederal) + ccur(estadual) + ccur(municipal)) as Importado  from IBPT" & Trim(Fu_le_Meuini("notafiscal", "ImpostoIBPTEstado", 3)) & "  where codigo = ? and isnull(ex) "
                Else
                    MySql = "select sum(ccur(nacionalFederal) + ccur(estadual) + ccur(municipal)) as Nacional, sum(ccur(importadosfederal) + ccur(estadual) + ccur(municipal)) as Importado  from IBPTSP " & " where codigo = ? and isnull(ex) "
                End If

                cmd = New OleDbCommand(MySql, ConexaoImposto)
                cmd.Parameters.AddWithValue("?", Trim(NCM))
                MyDr = Nothing
                Try
                    cmd.Connection.Open()
                    MyDr = cmd.ExecuteReader(CommandBehavior.CloseConnection)

                    ' An aggregate without GROUP BY always returns one row, so an NCM with no
                    ' matching rows shows up as DBNull below rather than as a failed Read.
                    If MyDr.Read Then


                        If IsDBNull(MyDr.Item("nacional")) Then

                            Me.mensagens.Text = Me.mensagens.Text & Now & " - Erro Verificando Imposto IBPT, NCM " & NCM & " do Pedido: " & PedidoModel.número & vbCrLf
                            MeuLog.log(Now & " - Erro Verificando Imposto IBPT, NCM " & NCM & " do Pedido: " & PedidoModel.número, App_Path() & "Pedidositelog.dat")
                            ' Both rates are cleared so a rate from a previous item is not carried
                            ' over; the not-found branch below leaves them unchanged.
                            Tributo = Nothing
                            TributoST = Nothing
                        Else

                            ' Percentages become fractions: a sum of 13.45 gives 0.1345.
                            Me.Tributo = FormatNumber(MyDr.Item("Nacional"), 2) / 100
                            ' TributoST receives the same fraction for imported goods, passed
                            ' through Format with an empty pattern.
                            Me.TributoST = Format(FormatNumber(MyDr.Item("Importado"), 2) / 100, "")
                        End If
                    Else
                        Me.mensagens.Text = Me.mensagens.Text & Now & " - Aliquota IBPT Não Localizada, NCM " & NCM & " do Pedido: " & PedidoModel.número & " Erro: " & vbCrLf
                        MeuLog.log(Now & " - Aliquota IBPT Não Localizada, NCM " & NCM & " do Pedido: " & PedidoModel.número & " Erro: ", App_Path() & "Pedidositelog.dat")
                    End If
                Catch ex As Exception
                    Me.mensagens.Text = Me.mensagens.Text & Now & " - Erro Verificando Imposto IBPT, NCM " & NCM & " do Pedido: " & PedidoModel.número & " Erro: " & Err.Description & vbCrLf
                    MeuLog.log(Now & " - Erro Verificando Imposto IBPT, NCM " & NCM & " do Pedido: " & PedidoModel.número & " Erro: " & Err.Description, App_Path() & "Pedidositelog.dat")
                End Try
                ' The reader is closed after the Try, which also closes ConexaoImposto through
                ' CloseConnection.
                If MyDr IsNot Nothing Then MyDr.Close()
            Else
                Me.mensagens.Text = Me.mensagens.Text & Now & " - Código NCM(Classificação Fiscal) Não Informado, Aliquota de Imposto Não Foi Atualizada.  NCM: " & NCM & " do Pedido: " & PedidoModel.número & vbCrLf
                MeuLog.log(Now & " - Código NCM(Classificação Fiscal) Não Informado, Aliquota de Imposto Não Foi Atualizada. NCM: " & NCM & " do Pedido: " & PedidoModel.número, App_Path() & "Pedidositelog.dat")
            End If
        Else
            Me.mensagens.Text = Me.mensagens.Text & Now & " - Arquivo de Impostos IBPT, Não Encontrado." & vbCrLf
            MeuLog.log(Now & " - Erro Verificando Imposto IBPT, NCM " & NCM & " do Pedido: " & PedidoModel.número & " Erro: " & Err.Description, App_Path() & "Pedidositelog.dat")
        End If

    End Sub

End Class
