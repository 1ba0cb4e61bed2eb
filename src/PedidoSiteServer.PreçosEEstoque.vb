' Pushes promotional prices from the product database to a web price service, and copies each
' product's current stock balance into a stock table. Both routines reuse the form-level fields
' ConexaoGarmevio, cmd, MyDr, MySql and ws_PreçoInicio/ws_PreçoTérmino, so each run overwrites
' whatever the previous one left there. Progress and errors go to the mensagens text box and to
' Pedidositelog.dat under App_Path(), and most also go out through EnviarEmail at high priority.
' Nested Try blocks let a failing row be reported without stopping the loop, while connection or
' query failures end the run with a summary.
Imports System.Net.Mail

Partial Public Class PedidoSiteServer
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Takes its date from the Geral/Precos INI entry rather than from its arguments, selects the
    ''' products registered on that date, and sends each one's estoque_promocao to
    ''' OctopusServer.setPrice.
    ''' </summary>
    Private Sub ATualizarPreçosNoSite(ByVal Codpro As String, ByVal Preço As Decimal)
        ' x counts only products the service accepted, and Registros counts every row read, so
        ' Registros minus x gives the number of products reported as not changed.
        Dim x As Double
        MeuLog.log(" ", App_Path() & "Pedidositelog.dat")
        MeuLog.log(Now & " - Iniciando Atualização de Preços", App_Path() & "Pedidositelog.dat")
        Dim y As Integer
        Dim Cliente As String
        Dim ProdutosNãoAlterados As String

        ' Swaps the first two fields, so an INI value shaped dd/mm/yyyy becomes mm/dd/yyyy. Mid
        ' does not throw on a short string, which is why this runs safely before the IsDate check.
        Dim DataAlteração As String = Mid(Fu_le_Meuini("Geral", "Precos", 20), 4, 2) & "/" & Mid(Fu_le_Meuini("Geral", "Precos", 20), 1, 2) & "/" & Mid(Fu_le_Meuini("Geral", "Precos", 20), 7, 4)
        Cliente = ""

        ProdutosNãoAlterados = "Produtos Não Alterados Para Data: " & DataAlteração & vbCrLf

        ' Returns before any connection is created, so a bad date produces only this report and no
        ' summary.
        If Not IsDate(Fu_le_Meuini("Geral", "Precos", 20)) Then
            EnviarEmail(" ", "Mivirio - Data Para Alteração de Preços, Inválida em Pedidos.ini, Favor Verificar. " & Err.Description, " ", "", MailPriority.High, "", "")
            mensagens.Text = mensagens.Text & Now & " - Data Para Alteração de Preços, Inválida em Pedidos.ini, Favor Verificar. " & Err.Description & vbCrLf
            MeuLog.log(Now & " - Data Para Alteração de Preços, Inválida em Pedidos.ini, Favor Verificar. " & Err.Description, App_Path() & "Pedidositelog.dat")
            Exit Sub
        End If

        Try

            ConexaoGarmevio = New OleDb.OleDbConnection(connectionStringGarmevio)

            ' OleDb placeholders are positional, so the single '?' binds to the one parameter
            ' added below. Product 00001 and products without a positive promotional price are
            ' always skipped.
            MySql = " select * from produtos where estoque_promocao > 0 and estoque_codigo <> '00001'  and estoque_cadastro=? order by estoque_codigo  "
            cmd = New OleDb.OleDbCommand(MySql, ConexaoGarmevio)
            ' Rebuilds the date from the swapped string, taking the month from positions 1-2, the
            ' day from 4-5 and the year from 7-10, so a dd/mm/yyyy INI value ends up as the
            ' intended day and month. A non-numeric part makes CInt throw into the outer Catch.
            cmd.Parameters.Add("?", OleDb.OleDbType.Date).Value = New Date(CInt(Mid(DataAlteração, 7, 4)), CInt(Mid(DataAlteração, 1, 2)), CInt(Mid(DataAlteração, 4, 2)))

            ' Open sits outside the inner Try, so a connection failure lands in the outer Catch
            ' and no read/changed summary is written.
            If ConexaoGarmevio.State = ConnectionState.Closed Then ConexaoGarmevio.Open()

            Try
                ' A CommandTimeout of 0 makes OleDb wait without limit.
                cmd.CommandTimeout = 0
                MyDr = cmd.ExecuteReader(CommandBehavior.CloseConnection)

                x = 0
                Registros = 0
                Cursor.Current = Cursors.WaitCursor

                ws_PreçoInicio = Now()
                While MyDr.Read()

                    ' Cliente is set only once a row has been read, so a reader failure before the
                    ' first row is reported with an empty store name.
                    Cliente = "Mivirio"

                    ' The per-product Try keeps one rejected product from ending the run. Instead
                    ' it is shown, logged, added to ProdutosNãoAlterados and emailed.
                    Try
                        OctopusServer.setPrice(BLL.PedidoSite.WebserviceToken, MyDr.Item("estoque_codigo"), MyDr.Item("estoque_promocao"), 1)
                        ' Set only after setPrice returns, so it names the last product the
                        ' service accepted. The summary and the query error report use that code.
                        ws_CódigoAlterado = MyDr.Item("estoque_codigo")

                        x += 1

                    Catch exa As Exception
                        mensagens.Text = mensagens.Text & Now() & " - " & "Atualização de Preços MiviRio, Produto Não Alterado: " & MyDr.Item("estoque_codigo") & vbCrLf
                        MeuLog.log(Now() & " - " & "Atualização de Preços MiviRio, Produto Não Alterado: " & MyDr.Item("estoque_codigo"), App_Path() & "Pedidositelog.dat")
                        ProdutosNãoAlterados &= MyDr.Item("estoque_codigo") & vbCrLf
                        EnviarEmail(" ", "Mivirio - Ocorreram Erros Durante Alteração de Preços da MiviRio, Produto: " & MyDr.Item("estoque_codigo") & " - " & Err.Description, " ", "", MailPriority.High, "", "")
                        mensagens.Text = mensagens.Text & Now() & " - *** " & "Ocorreram Erros Durante Alteração de Preços da miviRio, Produto: " & MyDr.Item("estoque_codigo") & ". " & Err.Description & vbCrLf
                        MeuLog.log(Now() & " - *** " & "Ocorreram Erros Durante Alteração de Preços da miviRio, Produto: " & MyDr.Item("estoque_codigo") & ". " & Err.Description, App_Path() & "Pedidositelog.dat")
                    End Try

                    ' Counts the row whether or not the service accepted it.
                    Registros += 1

                    For y = 1 To 500
                    Next

                End While
            Catch et As Exception
                ' Reached when ExecuteReader or Read fails. ws_CódigoAlterado is not cleared at
                ' the start of this method, so before the first success it still holds what an
                ' earlier run left.
                EnviarEmail(" ", "Mivirio - Ocorreram Erros Durante Alteração de Preços da loja: " & Cliente & ", do Produto: " & ws_CódigoAlterado & " - " & Err.Description, " ", "", MailPriority.High, "", "")
                mensagens.Text = mensagens.Text & Now() & " - *** " & "Ocorreram Erros Durante Alteração de Preços da loja: " & Cliente & ", do Produto: " & ws_CódigoAlterado & ". " & Err.Description & vbCrLf
                MeuLog.log(Now() & " - *** " & "Ocorreram Erros Durante Alteração de Preços da loja: " & Cliente & ", do Produto: " & ws_CódigoAlterado & ". " & Err.Description, App_Path() & "Pedidositelog.dat")
            Finally
                ' Runs after both normal and failed reads. ws_PreçoTérmino receives today's date
                ' without a time, while the displayed end time comes from Now().
                ws_PreçoTérmino = FormatDateTime(Today.Date, DateFormat.GeneralDate)
                mensagens.Text = mensagens.Text & Now() & " - " & "Atualização de Preços Para: " & Fu_le_Meuini("Geral", "Precos", 20) & " , Registros Lidos: " & Registros & ", Registros Alterados: " & x & vbCrLf
                mensagens.Text = mensagens.Text & Now() & " - " & "Atualização de Preços, Último Produto Alterado: " & ws_CódigoAlterado & vbCrLf
                mensagens.Text = mensagens.Text & Now() & " - " & "Atualização de Preços, Inicio: " & ws_PreçoInicio & " - Término: " & Now() & vbCrLf

                MeuLog.log(Now() & " - " & "Atualização de Preços Para: " & Fu_le_Meuini("Geral", "Precos", 20) & " , Registros Lidos: " & Registros & ", Registros Alterados: " & x, App_Path() & "Pedidositelog.dat")
                MeuLog.log(Now() & " - " & "Atualização de Preços, Último Produto Alterado: " & ws_CódigoAlterado, App_Path() & "Pedidositelog.dat")
                MeuLog.log(Now() & " - " & "Atualização de Preços, Inicio: " & ws_PreçoInicio & " - Término: " & Now(), App_Path() & "Pedidositelog.dat")
            End Try

            ' Reached whenever the outer Try has not thrown, because the inner Catch absorbs
            ' reader failures.
            Cursor.Current = Cursors.Default

        Catch ex As Exception
            EnviarEmail(" ", "Mivirio - Ocorreram Erros Durante Alteração de Preços, Operação Não Efetuada: " & Err.Description, " ", "", MailPriority.High, "", "")
            mensagens.Text = mensagens.Text & Now() & " - *** " & "Ocorreram Erros Durante Alteração de Preços, Operação Não Efetuada: " & Err.Description & vbCrLf
            MeuLog.log(Now() & " - *** " & "Ocorreram Erros Durante Alteração de Preços, Operação Não Efetuada: " & Err.Description, App_Path() & "Pedidositelog.dat")
        Finally
            ' Closing here also covers a failure that happens before the reader takes ownership of
            ' the connection through CloseConnection.
            If ConexaoGarmevio.State = ConnectionState.Open Then ConexaoGarmevio.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Reads every product with a positive computed balance and inserts one row per product into
    ''' the estoque table on a second connection. It stamps each row with today's date and with
    ''' zeros for the previous, incoming and outgoing amounts.
    ''' </summary>
    Private Sub GravarEstoque()
        Dim Lidos As Integer
        ' Starts as "" so that a failure before the first row is reported with an empty product
        ' code.
        Dim Produto As Object = ""
        Try

            ConexaoGarmevio = New OleDb.OleDbConnection(connectionStringGarmevio)

            ' The balance is estoque_anterior+entradas-saídas. Products at zero or below get no
            ' estoque row.
            MySql = " select * from produtos where estoque_anterior+entradas-saídas > 0 order  by estoque_codigo  "
            cmd = New OleDb.OleDbCommand(MySql, ConexaoGarmevio)

            Try

                ' Unlike the price routine, Open is inside the inner Try, so a connection failure
                ' is reported as a product error and the count email is still sent.
                If ConexaoGarmevio.State = ConnectionState.Closed Then ConexaoGarmevio.Open()

                cmd.CommandTimeout = 0
                MyDr = cmd.ExecuteReader(CommandBehavior.CloseConnection)

                Lidos = 0
                Cursor.Current = Cursors.WaitCursor
                ws_PreçoInicio = Now()

                ' Opened once and reused for every insert in the loop.
                ConexaoEstoque = New OleDb.OleDbConnection(connectionStringEstoque)
                If ConexaoEstoque.State = ConnectionState.Closed Then ConexaoEstoque.Open()

                While MyDr.Read()
                    Produto = MyDr.Item("estoque_codigo")

                    ' Overwriting the shared cmd and MySql fields on each row does not disturb
                    ' MyDr, which was already produced by the earlier command object.
                    MySql = " insert into estoque(produto,data,anterior,entrada,saída,atual) values(?,?,'0','0','0',?)"
                    cmd = New OleDb.OleDbCommand(MySql, ConexaoEstoque)
                    cmd.Parameters.AddWithValue("?", MyDr.Item("estoque_codigo"))
                    ' The date is stored as a short-date string in the current culture's format.
                    cmd.Parameters.AddWithValue("?", FormatDateTime(Now, DateFormat.ShortDate))
                    ' Evaluated through late binding on the reader's Object values. For example,
                    ' anterior 10, entradas 5 and saídas 3 give "12".
                    cmd.Parameters.AddWithValue("?", CStr(MyDr.Item("estoque_anterior") + MyDr.Item("entradas") - MyDr.Item("saídas")))

                    ' A failed insert is shown and logged but not emailed, and the loop moves on
                    ' to the next product.
                    Try
                        cmd.CommandTimeout = 0
                        cmd.ExecuteNonQuery()
                    Catch eg As Exception
                        mensagens.Text = mensagens.Text & Now() & " - *** " & "Ocorreram Erros Durante Gravação do Estoque do Produto: " & Trim(MyDr.Item("estoque_codigo")) & ". " & Err.Description & vbCrLf
                        MeuLog.log(Now() & " - *** " & "Ocorreram Erros Durante Gravação do Estoque do Produto: " & Trim(MyDr.Item("estoque_codigo")) & ". " & Err.Description, App_Path() & "Pedidositelog.dat")
                    Finally

                    End Try

                    ' Counts every row read, including rows whose insert failed.
                    Lidos = Lidos + 1

                End While

            Catch ex As Exception
                ' Reached when reading or opening a connection fails. Produto names the last row
                ' taken from the reader.
                EnviarEmail(" ", "Mivirio - Ocorreram Erros Durante Gravação do Estoque do Produto: " & Produto & " - " & Err.Description, " ", "", MailPriority.High, "", "")
                mensagens.Text = mensagens.Text & Now() & " - *** " & "Ocorreram Erros Durante Gravação do Estoque do Produto: " & Produto & ". " & Err.Description & vbCrLf
                MeuLog.log(Now() & " - *** " & "Ocorreram Erros Durante Gravação do Estoque do Produto: " & Produto & ". " & Err.Description, App_Path() & "Pedidositelog.dat")
            Finally
                ws_PreçoTérmino = FormatDateTime(Today.Date, DateFormat.GeneralDate)
                ' The count email is always sent, even after an error, so a low count here can
                ' mean an interrupted run.
                EnviarEmail(" ", "Mivirio - Gravação de Estoque, Foram Lidos " & Lidos & " ", " ", "", MailPriority.High, "", "")
                mensagens.Text = mensagens.Text & Now() & " - " & "Gravação de Estoque, Inicio: " & ws_PreçoInicio & " - Término: " & Now() & vbCrLf
                MeuLog.log(Now() & " - " & "Gravação de Estoque, Inicio: " & ws_PreçoInicio & " - Término: " & Now(), App_Path() & "Pedidositelog.dat")
            End Try

            Cursor.Current = Cursors.Default

        Catch ex As Exception
            EnviarEmail(" ", "Mivirio - Ocorreram Erros Durante Gravação de estoque, Operação Não Efetuada: " & Err.Description, " ", "", MailPriority.High, "", "")
            mensagens.Text = mensagens.Text & Now() & " - *** " & "Ocorreram Erros Durante Gravação do Estoque, Operação Não Efetuada: " & Err.Description & vbCrLf
            MeuLog.log(Now() & " - *** " & "Ocorreram Erros Durante Gravação do Estoque, Operação Não Efetuada: " & Err.Description, App_Path() & "Pedidositelog.dat")
        Finally
            If ConexaoGarmevio.State = ConnectionState.Open Then ConexaoGarmevio.Close()
            ' Closes the stock connection that was kept open for all the inserts.
            If ConexaoEstoque.State = ConnectionState.Open Then ConexaoEstoque.Close()
        End Try

    End Sub

End Class
