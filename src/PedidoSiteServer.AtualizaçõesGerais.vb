' Runs three bulk maintenance jobs over the products table through OleDb: it pushes promotional
' prices to the site's web service, rebuilds each product's reserved quantity from order lines,
' and works out an available-stock figure per product for a log file. All three methods share the
' form's fields ConexaoGarmevio, cmd, MyDr, MySql and Registros, and each overwrites them. Every
' run reports its progress and outcome to the mensagens text box, to log files through MeuLog, and
' by e-mail through EnviarEmail. AtualizarEstoqueGeral reads estoque_reserva, so its figures
' reflect whatever CorrigirPedidosReserva last wrote to that column.
Imports System.IO.StringReader
Imports System.Data
Imports System.Data.Odbc
Imports System.Drawing.Color
Imports System.Data.OleDb
Imports System.Drawing.Imaging
Imports System.Web.Services
Imports Microsoft.VisualBasic
Imports System.Security.Cryptography

Partial Public Class PedidoSiteServer
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sends the estoque_promocao value of each selected product to OctopusServer.setPrice, after
    ''' the user confirms the count. The whole run is then summarised by e-mail, on screen and in
    ''' Pedidositelog.dat.
    ''' </summary>
    Private Sub ATualizarPreçosNoSiteGeral(ByVal Codpro As String, ByVal Preço As Decimal)
        ' Tot first counts the rows for the confirmation prompt, then is reset and counts only the
        ' updates that setPrice accepted.
        Dim Tot As Double

        'PREÇO
        Dim ProdutosNãoAlterados As String = "Produtos Não Alterados Para Data: " & Today & vbCrLf

        Try
            ConexaoGarmevio = New OleDbConnection(connectionStringGarmevio)
            ' Only products with a positive estoque_promocao are selected, and code '00001' is
            ' excluded. Because the rows are ordered by code, the progress bar and the
            ' last-changed code follow that order.
            MySql = " select * from produtos where estoque_promocao > 0  and estoque_codigo <> '00001' order by estoque_codigo  "
            cmd = New OleDbCommand(MySql, ConexaoGarmevio)
            If ConexaoGarmevio.State = ConnectionState.Closed Then ConexaoGarmevio.Open()

            Try

                cmd.CommandTimeout = 0
                MyDr = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
                Tot = 0
                Registros = 0
                ws_PreçoInicio = Now
                ' This counting pass uses up the forward-only reader, which is why the same query
                ' runs a second time before the update loop.
                Do While MyDr.Read
                    Tot = Tot + 1
                Loop

                ' Exit Sub inside the Try still runs both Finally blocks. Declining therefore
                ' still sends the summary e-mails and writes the logs with zero counts, and the
                ' connection is still closed.
                If MsgBox("Serão Atualizados " & Tot & " Produtos,  Confirma ?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                    Tot = 0
                    Exit Sub
                End If

                ToolStripProgressBar1.Minimum = 0
                ' The maximum comes from the counting pass, so the bar fills as each row of the
                ' second pass is read.
                ToolStripProgressBar1.Maximum = Tot
                ToolStripProgressBar1.Value = 0
                Tot = 0
                cmd = New OleDbCommand(MySql, ConexaoGarmevio)
                If ConexaoGarmevio.State = ConnectionState.Closed Then ConexaoGarmevio.Open()
                cmd.CommandTimeout = 0
                MyDr = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)

                While MyDr.Read
                    ' setPrice receives the token, the product code, the promotional price and the
                    ' value 1. A False result only adds the code to the rejected list; a True
                    ' result records the code and increments Tot.
                    If Not OctopusServer.setPrice(BLL.PedidoSite.WebserviceToken, MyDr!estoque_codigo, MyDr!estoque_promocao, 1) Then
                        ' * prevenção * 
                        ProdutosNãoAlterados = ProdutosNãoAlterados & MyDr!estoque_codigo & vbCrLf
                    Else
                        ws_CódigoAlterado = MyDr!estoque_codigo
                        Tot = Tot + 1
                    End If
                    ' Registros counts every row read, whether or not the update was accepted.
                    Registros = Registros + 1
                    ToolStripProgressBar1.Value = ToolStripProgressBar1.Value + 1

                    For i As Integer = 1 To 500

                    Next
                End While
            Catch ex As Exception
                ' ws_CódigoAlterado holds the last code that setPrice accepted, so this message
                ' can name an earlier product rather than the one being processed when the error
                ' occurred.
                EnviarEmail(" ", "Mivirio - Ocorreram Erros Durante Alteração de Preços do Produto: " & ws_CódigoAlterado & " - " & Err.Description, " ", "", System.Net.Mail.MailPriority.High, "", "")
                mensagens.Text = mensagens.Text & Now & " - *** Ocorreram Erros Durante Alteração de Preços do Produto: " & ws_CódigoAlterado & ". " & Err.Description & vbCrLf
                MeuLog.log(Now & " - *** Ocorreram Erros Durante Alteração de Preços do Produto: " & ws_CódigoAlterado & ". " & Err.Description, App_Path() & "Pedidositelog.dat")
            Finally
                ' ws_PreçoTérmino receives only today's date; the end time shown in the messages
                ' below comes from Now() instead.
                ws_PreçoTérmino = FormatDateTime(Today.Date, DateFormat.GeneralDate)
                ' For example, 10 rows read with 8 accepted reports "Lidos 10, Sendo: 8", and the
                ' next e-mail lists the two rejected codes.
                EnviarEmail(" ", "Mivirio - Atualização de Preços Geral, Foram Lidos " & Registros & ", Sendo: " & _
                           Tot & " Confirmados.", " ", "", System.Net.Mail.MailPriority.High, "", "")
                EnviarEmail(" ", "Mivirio - Atualização de Preços Geral, Produtos Não Alterados: ", ProdutosNãoAlterados, "", System.Net.Mail.MailPriority.High, "", "")
                mensagens.Text = mensagens.Text & Now & " - Atualização de Preços Geral, Registros Lidos: " & Registros & ", Registros Alterados: " & Tot & vbCrLf
                mensagens.Text = mensagens.Text & Now & " - Atualização de Preços, Último Produto Alterado: " & ws_CódigoAlterado & vbCrLf
                mensagens.Text = mensagens.Text & Now & " - Atualização de Preços, Inicio: " & ws_PreçoInicio & " - Término: " & Now() & vbCrLf

                MeuLog.log(Now & " - Atualização de Preços Geral, Registros Lidos: " & Registros & ", Registros Alterados: " & Tot, App_Path() & "Pedidositelog.dat")
                MeuLog.log(Now & " - Atualização de Preços, Último Produto Alterado: " & ws_CódigoAlterado, App_Path() & "Pedidositelog.dat")
                MeuLog.log(Now & " - Atualização de Preços, Inicio: " & ws_PreçoInicio & " - Término: " & Now(), App_Path() & "Pedidositelog.dat")
            End Try
        Catch ex As Exception
            ' This handler is reached only by failures outside the inner Try, such as creating or
            ' opening the connection. In that case no summary is sent.
            EnviarEmail(" ", "Mivirio - Ocorreram Erros Durante Alteração de Preços Geral, Operação Não Efetuada: " & Err.Description, " ", "", System.Net.Mail.MailPriority.High, "", "")
            mensagens.Text = mensagens.Text & Now & " - *** Ocorreram Erros Durante Alteração de Preços Geral, Operação Não Efetuada: " & Err.Description & vbCrLf
            MeuLog.log(Now & " - *** Ocorreram Erros Durante Alteração de Preços Geral, Operação Não Efetuada: " & Err.Description, App_Path() & "Pedidositelog.dat")
        Finally
            ' The connection is closed here, whether the run succeeded, was declined or failed.
            If ConexaoGarmevio.State = ConnectionState.Open Then ConexaoGarmevio.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Runs only when the Geral/CodigoReserva setting read through Fu_le_Meuini is not blank. It
    ''' zeroes every product's reserve, then adds back the summed quantity of the order lines whose
    ''' operação equals that setting.
    ''' </summary>
    Private Sub CorrigirPedidosReserva()
        '*************************************************************
        'Nós estamos com um problema de descontrole nas reservas.
        'Já limpamos todos os produtos em reserva.
        'Pedidos vão e vem, mudam de operação, trocam de produtos enviados ao cliente.
        'Precisar corrigir diariamente os produtos reservados somando todos os pedidos com reserva.
        '*************************************************************

        If Trim(Fu_le_Meuini("Geral", "CodigoReserva", 3)) <> "" Then

            ' This method reuses the shared ConexaoGarmevio and never creates it. It therefore
            ' depends on a connection object already existing; if there is none, the State check
            ' throws and the outer handler logs the failure.
            Try
                ' All reserves must be zeroed before the rebuild below, because it adds each
                ' product's total onto the current value. Running the additions without this reset
                ' would count reservations twice. A failure here is logged and the rebuild does not
                ' run.
                MySql = " update produtos set estoque_reserva='0'"
                If ConexaoGarmevio.State = ConnectionState.Closed Then ConexaoGarmevio.Open()
                cmd = New OleDbCommand(MySql, ConexaoGarmevio)
                Try
                    cmd.CommandTimeout = 0
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    mensagens.Text = mensagens.Text & Now & " - *** Ocorreram Erros Limpeza de Produtos em Reserva. " & Err.Description & vbCrLf
                    MeuLog.log(Now & " - *** Ocorreram Erros Limpeza de Produtos em Reserva. " & Err.Description, App_Path() & "Pedidositelog.dat")
                    ' If the reset fails, the method closes the connection and returns before the
                    ' rebuild. No e-mail is sent on this path, only the screen message and the log
                    ' entry.
                    ConexaoGarmevio.Close()
                    Exit Sub
                Finally
                End Try

                ' Val turns the setting into a number. For example, "15" yields "operação =15",
                ' and a value with no leading digits yields 0. Order lines with product '00000'
                ' are left out.
                MySql = " select produto,sum(qte) as qte from pedidos where produto<>'00000' and operação =" & Val(Fu_le_Meuini("Geral", "CodigoReserva", 3)) & " GROUP BY produto  order by produto "

                cmd = New OleDbCommand(MySql, ConexaoGarmevio)
                Try
                    cmd.CommandTimeout = 0
                    MyDr = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
                    Registros = 0
                    Cursor.Current = Cursors.WaitCursor
                    While MyDr.Read
                        ' OleDb binds ? placeholders by position, not by name. The quantity must
                        ' therefore be added first and the product code second.
                        MySql = " update produtos set estoque_reserva=estoque_reserva+? where estoque_codigo =?"
                        cmd = New OleDbCommand(MySql, ConexaoGarmevio)
                        cmd.Parameters.AddWithValue("@qte", MyDr("qte"))
                        cmd.Parameters.AddWithValue("@produto", Trim(MyDr("produto")))
                        Try
                            cmd.CommandTimeout = 0
                            cmd.ExecuteNonQuery()
                        Catch ex As Exception
                            mensagens.Text = mensagens.Text & Now & " - *** Ocorreram Erros Durante Alteração da Reserva do Produto: " & Trim(MyDr("produto")) & ". " & Err.Description & vbCrLf
                            MeuLog.log(Now & " - *** Ocorreram Erros Durante Alteração da Reserva do Produto: " & Trim(MyDr("produto")) & ". " & Err.Description, App_Path() & "Pedidositelog.dat")
                        Finally
                        End Try
                        ' Registros counts each grouped product, including those whose update
                        ' failed. A failed update is only logged, and the loop continues with the
                        ' next product.
                        Registros = Registros + 1
                    End While
                Catch ex As Exception
                    EnviarEmail(" ", "Mivirio - Ocorreram Erros Durante Verificação de Pedidos Com Reserva. " & Err.Description, " ", "", System.Net.Mail.MailPriority.High, "", "")
                    mensagens.Text = mensagens.Text & Now & " - *** Ocorreram Erros Durante Verificação de pedidos Com Reserva. " & Err.Description & vbCrLf
                    MeuLog.log(Now & " - *** Ocorreram Erros Durante Verificação de pedidos Com Reserva. " & Err.Description, App_Path() & "Pedidositelog.dat")
                Finally
                    ' The reader was opened with CloseConnection, so closing it here also closes
                    ' ConexaoGarmevio.
                    If MyDr IsNot Nothing Then MyDr.Close() : MyDr = Nothing
                    ' The summary e-mail goes out even after a failure in the read loop, with the
                    ' number of products reached up to that point.
                    EnviarEmail(" ", "Mivirio - Verificação de Pedidos Com Reserva, Foram Lidos " & Registros & " Registros. ", " ", "", System.Net.Mail.MailPriority.High, "", "")
                    mensagens.Text = mensagens.Text & Now & " - Verificação de Pedidos Com Reserva. Foram Lidos " & Registros & " Registros. " & vbCrLf
                    MeuLog.log(Now & " - Verificação de Pedidos Com Reserva. Foram Lidos " & Registros & " Registros. ", App_Path() & "Pedidositelog.dat")
                End Try
                Cursor.Current = Cursors.Default


            Catch ex As Exception
                EnviarEmail(" ", "Mivirio - Ocorreram Erros Durante Verificação de Pedidos Com Reserva, Operação Não Efetuada. " & Err.Description, " ", "", System.Net.Mail.MailPriority.High, "", "")
                mensagens.Text = mensagens.Text & Now & " - *** Ocorreram Erros Durante Verificação de Pedidos Com reserva, Ope~reção Não Efetuada. " & Err.Description & vbCrLf
                MeuLog.log(Now & " - *** Ocorreram Erros Durante Verificação de Pedidos Com reserva, Ope~reção Não Efetuada. " & Err.Description, App_Path() & "Pedidositelog.dat")
            Finally
            End Try
        End If
    End Sub
    ''' <summary>
    ''' For each product, computes an available stock from the stored quantities and the reserve. It
    ''' appends a code;available;EstoqueSM line per product to a buffer that is written to
    ''' EstoqueGeral.dat at the end.
    ''' </summary>
    Private Sub AtualizarEstoqueGeral()
        Dim MSai As String = ""
        Dim Estoque As Double
        Dim Produto As Object = ""

        ConexaoGarmevio = New OleDbConnection(connectionStringGarmevio)
        ' Current stock is computed in SQL as estoque_anterior + entradas - saídas. The reader's
        ' name lookup falls back to a case-insensitive match, so the alias Estoque can be read as
        ' "estoque".
        MySql = " select estoque_codigo,estoque_minimo,estoque_anterior+entradas-saídas as [Estoque], estoque_reserva from produtos "

        cmd = New OleDbCommand(MySql, ConexaoGarmevio)
        Try

            If ConexaoGarmevio.State = ConnectionState.Closed Then ConexaoGarmevio.Open()
            cmd.CommandTimeout = 0
            MyDr = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)

            Registros = 0
            Cursor.Current = Cursors.WaitCursor
            While MyDr.Read
                Produto = MyDr("estoque_codigo")
                ' When the reserve is below the stock, the minimum is also held back and the
                ' result is floored at 0. For example, stock 20, minimum 5 and reserve 3 gives 12,
                ' while stock 4, minimum 5 and reserve 1 gives -2, which becomes 0.
                If MyDr("estoque_reserva") < MyDr("estoque") Then
                    Estoque = MyDr("estoque") - MyDr("estoque_minimo") - MyDr("estoque_reserva")
                    If Estoque < 0 Then Estoque = 0
                Else
                    ' Otherwise only the reserve is subtracted and no floor applies. For example,
                    ' stock 3 and reserve 5 gives -2.
                    Estoque = MyDr("estoque") - MyDr("estoque_reserva")
                End If
                '----------------------------------------------------------------------------------------
                Call VerificarEstoqueSM(Me.MyDr("estoque_codigo"))
                ' EstoqueSM is read immediately after VerificarEstoqueSM is called for the same
                ' code, and it forms the third field of the line.
                MSai = MSai & MyDr("estoque_codigo") & ";" & Estoque & ";" & EstoqueSM & vbCrLf
                '-----------------------------------------------------------------------------------------
                If UCase(Fu_le_Meuini("Geral", "AtualizarEstoqueKit", 3)) = "N" Then
                Else

                End If
                Registros = Registros + 1
            End While
            ' Exit Sub still runs the Finally block, so the buffer, the log entries and the
            ' completion e-mail are produced on success as well.
            Exit Sub
        Catch ex As Exception
            ' Produto is set at the start of each iteration, so it names the product being
            ' processed when the error was raised.
            EnviarEmail(" ", "Mivirio - Ocorreram Erros Durante Atualização de Estoque do Produto: " & Produto & " " & Err.Description, " ", "", System.Net.Mail.MailPriority.High, "", "")
            mensagens.Text = mensagens.Text & Now & " - *** Ocorreram Erros Durante Atualização de Estoque do Produto: " & Produto & " " & Err.Description & vbCrLf
            MeuLog.log(Now & " - *** Ocorreram Erros Durante Atualização de Estoque do Produto: " & Produto & " " & Err.Description, App_Path() & "Pedidositelog.dat")
        Finally
            If MyDr IsNot Nothing Then MyDr.Close() : MyDr = Nothing
            MeuLog.log(Now & " - Encerrando Atualização de Estoque", App_Path() & "EstoqueGeral.dat")
            ' The buffer is written even after an error, in which case it holds only the products
            ' processed before the failure.
            MeuLog.log(MSai, App_Path() & "EstoqueGeral.dat")
            EnviarEmail(" ", "Mivirio - Atualização de Estoque Concluída, Foram Lidos " & Registros & " Registros. ", " ", "", System.Net.Mail.MailPriority.High, "", "")
            mensagens.Text = mensagens.Text & Now & " - Atualização de Estoque Conclúida, Foram Lidos " & Registros & " Registros. " & Now() & vbCrLf
            MeuLog.log(Now & " - Atualização de Estoque Conclúida, Foram Lidos " & Registros & " Registros. " & Now(), App_Path() & "Pedidositelog.dat")

        End Try
    End Sub
End Class
