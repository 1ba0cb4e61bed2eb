' Windows Forms screen that lets an operator delete an order, overwrite the stored last order
' number, and pause or resume monitoring of two stores. Each database handler builds one
' parameterized OleDb command in the shared MySql and cmd fields and opens a new connection for
' it. It runs the command and closes the connection in a Finally block. Every action is echoed
' into the mensagens text box and appended to the Pedidositelog.dat file through MeuLog.log. The
' timers and the pause buttons drive the same Parar and Reativar buttons by calling PerformClick
' on them.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Threading
Imports System.IO

Partial Public Class PedidoSiteServer
    Inherits System.Windows.Forms.Form

    Public Conexao As OleDbConnection

    ''' <summary>
    ''' Button1_Click deletes orders through connectionStringPedidos, while the update and the
    ''' ExcluirPedido delete both use connectionStringGarmevio.
    ''' </summary>
    Public connectionStringPedidos As String
    Public connectionStringGarmevio As String
    ''' <summary>
    ''' cmd and MySql are overwritten by every handler that uses them, so they hold no state from
    ''' one click to the next.
    ''' </summary>
    Public cmd As OleDbCommand
    Public MySql As String

    Friend WithEvents mensagens As System.Windows.Forms.TextBox
    Friend WithEvents Parar As System.Windows.Forms.ToolStripButton
    Friend WithEvents Reativar As System.Windows.Forms.ToolStripButton
    Friend WithEvents PedidoLojComm As System.Windows.Forms.ToolStripTextBox

    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents Pausar As System.Windows.Forms.ToolStripButton
    Friend WithEvents Timer3 As System.Windows.Forms.Timer
    Friend WithEvents PausarLoja1 As System.Windows.Forms.ToolStripButton
    Friend WithEvents PausarLoja2 As System.Windows.Forms.ToolStripButton

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim Resultado As Boolean

        ' Resultado is True only when the user answers No, and that branch does nothing.
        Resultado = MsgBox("Confirma Exclusão do Pedido: " & PedidoLojComm.Text, MsgBoxStyle.YesNo) = MsgBoxResult.No
        If Resultado Then
        Else
            MySql = " delete * from pedidos where número = ?"
            ' The connection is created new on each call and stored in the module-level
            ' ConexaoPedidos, which the Try block checks and the Finally block closes.
            PedidoSiteServerMódulo.ConexaoPedidos = New OleDbConnection(connectionStringPedidos)
            cmd = New OleDbCommand(MySql, PedidoSiteServerMódulo.ConexaoPedidos)
            ' OleDb binds "?" placeholders by position, not by name, so the order of AddWithValue
            ' calls must match the order of the placeholders.
            cmd.Parameters.AddWithValue("?", PedidoLojComm.Text)
            Try
                If (ConexaoPedidos.State = ConnectionState.Closed) Then
                    cmd.Connection.Open()
                End If
                ' A CommandTimeout of 0 makes ExecuteNonQuery wait with no time limit.
                cmd.CommandTimeout = 0
                cmd.ExecuteNonQuery()
                mensagens.Text = mensagens.Text & Now & " - Pedido Excluído: " & PedidoLojComm.Text() & vbNewLine
                MeuLog.log(Now & " - Pedido Excluído: " & PedidoLojComm.Text(), App_Path() & "Pedidositelog.dat")
                MsgBox("Pedido Excluído.")
            Catch myerror As Exception
                MsgBox("Erro Durante Exclusão Do Pedido. ")
            Finally
                ' The connection is closed whether the delete succeeded or threw. Failures show
                ' only a generic message and are not logged.
                ConexaoPedidos.Close()
            End Try
        End If
    End Sub

    Private Sub AtualizarLojComm_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AtualizarLojComm.Click

        ' The statement has no WHERE clause, so PedidoVenda is set on every row of the status
        ' table.
        MySql = " update status set PedidoVenda = ?"
        Conexao = New OleDbConnection(connectionStringGarmevio)
        cmd = New OleDbCommand(MySql, Conexao)
        ' The text is trimmed here, unlike in the delete handlers, which pass PedidoLojComm.Text
        ' as typed.
        cmd.Parameters.AddWithValue("?", Trim(PedidoLojComm.Text))
        Try
            If (Conexao.State = ConnectionState.Closed) Then
                cmd.Connection.Open()
            End If
            cmd.CommandTimeout = 0
            cmd.ExecuteNonQuery()
            MsgBox("Número do Pedido, Atualizado.")
        Catch myerror As Exception
            MsgBox("Erro Durante Atualização do Status do Último Pedido.")
        Finally
            Conexao.Close()

        End Try
    End Sub

    Private Sub ExcluirPedido_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExcluirPedido.Click
        Dim Resultado As Boolean

        ' Blank or whitespace-only input leaves the handler before any connection is opened, so no
        ' delete is sent.
        If Trim(PedidoLojComm.Text) <> "" Then

            Resultado = MsgBox("Confirma Exclusão do Pedido: " & PedidoLojComm.Text, MsgBoxStyle.YesNo) = MsgBoxResult.No

            If Resultado Then
                Exit Sub
            Else
                MySql = " delete * from  pedidos where número = ?"
            End If
        Else
            Exit Sub
        End If
        ' This delete runs against the connectionStringGarmevio database, not the Pedidos one that
        ' Button1_Click uses.
        ConexaoGarmevio = New OleDbConnection(connectionStringGarmevio)
        cmd = New OleDbCommand(MySql, ConexaoGarmevio)
        If Trim(PedidoLojComm.Text) <> "" Then
            cmd.Parameters.AddWithValue("?", PedidoLojComm.Text)
        End If
        Try
            If (ConexaoGarmevio.State = ConnectionState.Closed) Then
                cmd.Connection.Open()
            End If
            cmd.CommandTimeout = 0
            cmd.ExecuteNonQuery()
            mensagens.Text = mensagens.Text & Now & " - Pedido Excluído: " & PedidoLojComm.Text() & vbNewLine
            MeuLog.log(Now & " - Pedido Excluído: " & PedidoLojComm.Text(), App_Path() & "Pedidositelog.dat")
            MsgBox("Pedido Excluído.")
        Catch myerror As Exception
            MsgBox("Erro Durante Exclusão Do Pedido. ")
        Finally
            ConexaoGarmevio.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Timer2 fires once: it resumes the system and then disables itself until something enables it
    ''' again.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        Reativar.PerformClick()
        Timer2.Enabled = False
    End Sub


    ''' <summary>
    ''' Pausar stops the system through Parar and then enables Timer3. Timer3's tick resumes the
    ''' system through Reativar and disables itself.
    ''' </summary>
    Private Sub Pausar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Pausar.Click

        Parar.PerformClick()
        Timer3.Enabled = True
        mensagens.Text = mensagens.Text & Now & " - Sistema Pausado por 30 Minutos. " + vbNewLine

        MeuLog.log(Now & " - Sistema Pausado por 30 Minutos. ", App_Path() & "Pedidositelog.dat")

    End Sub


    Private Sub Timer3_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer3.Tick
        Reativar.PerformClick()
        Timer3.Enabled = False
    End Sub

    Private Sub DataGridView1_CellContentClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridView1.CellContentClick

    End Sub

    Private Sub PausarLoja1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PausarLoja1.Click

        ' Imagem and Imagem2 hold 0 when a store is being monitored and 1 when it is paused. The
        ' button image shows Play while the store is paused.
        If Imagem = 0 Then
            PausarLoja1.Image = My.Resources.Play
            Imagem = 1
            ' Pausing store 1 resumes store 2 if it was paused, so these buttons never leave both
            ' stores paused. For example, with Imagem=0 and Imagem2=1, a click ends with Imagem=1
            ' and Imagem2=0 and writes two log lines.
            If Imagem2 = 1 Then
                PausarLoja2.Image = My.Resources.Pausar
                Imagem2 = 0
                mensagens.Text = mensagens.Text & Now & " - Loja1 Pausada -> Loja2 Monitorando. " + vbNewLine

                MeuLog.log(Now & " - Loja1 Pausada -> Loja2 Monitorando. ", App_Path() & "Pedidositelog.dat")
            End If
            mensagens.Text = mensagens.Text & Now & " - Loja1 Pausado. " + vbNewLine

            MeuLog.log(Now & " - Loja1 Pausada. ", App_Path() & "Pedidositelog.dat")
        Else
            ' Imagem can only be 1 here, so this branch resumes store 1 and logs it.
            If Imagem = 1 Then
                PausarLoja1.Image = My.Resources.Pausar
                Imagem = 0
                mensagens.Text = mensagens.Text & Now & " - Loja1 Monitorando. " + vbNewLine

                MeuLog.log(Now & " - Loja1 Monitorando. ", App_Path() & "Pedidositelog.dat")
            End If

        End If
    End Sub

    Private Sub PausarLoja2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PausarLoja2.Click

        ' This mirrors PausarLoja1_Click with the roles of Imagem and Imagem2 swapped.
        If Imagem2 = 0 Then
            PausarLoja2.Image = My.Resources.Play
            Imagem2 = 1

            ' Resuming store 1 here keeps at least one store monitored when store 2 is paused.
            If Imagem = 1 Then
                PausarLoja1.Image = My.Resources.Pausar
                Imagem = 0
                mensagens.Text = mensagens.Text & Now & " - Loja2 Pausada -> Loja1 Monitorando. " + vbNewLine

                MeuLog.log(Now & " - Loja2 Pausada -> Loja1 Monitorando. ", App_Path() & "Pedidositelog.dat")
            End If
            mensagens.Text = mensagens.Text & Now & " - Loja2 Pausado. " + vbNewLine

            MeuLog.log(Now & " - Loja2 Pausada. ", App_Path() & "Pedidositelog.dat")
        Else
            If Imagem2 = 1 Then
                PausarLoja2.Image = My.Resources.Pausar
                Imagem2 = 0
                mensagens.Text = mensagens.Text & Now & " - Loja2 Monitorando. " + vbNewLine

                MeuLog.log(Now & " - Loja2 Monitorando. ", App_Path() & "Pedidositelog.dat")
            End If

        End If
    End Sub

    Private Sub mensagens_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mensagens.TextChanged

        ' This runs after every append to mensagens. It moves the caret to the end of the text and
        ' scrolls there, so the newest line stays visible. It also gives the box focus.
        mensagens.SelectionStart = mensagens.Text.Length - 1
        mensagens.Focus()
        mensagens.ScrollToCaret()

    End Sub

    Private Sub Imprimir_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Imprimir.CheckedChanged


    End Sub

    Private Sub Atualizar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Atualizar.Click
        AtualizarGrid()
    End Sub

End Class

Public Class MeuLog
    ''' <summary>
    ''' The default log file is used only when the requested file does not exist and its folder does
    ''' not exist either.
    ''' </summary>
    Private Const Defaultlogfile As String = "c:\log\log.dat"

    Public Shared Sub log(ByVal msg As String, ByVal nomearquivo As String)
        Dim writer As StreamWriter
        Try
            ' An existing file is appended to. A missing file is created only when its folder
            ' exists.
            If System.IO.File.Exists(nomearquivo) Then
                writer = System.IO.File.AppendText(nomearquivo)
            Else
                If System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(nomearquivo)) Then
                    writer = System.IO.File.CreateText(nomearquivo)
                Else
                    ' AppendText creates the default file if it is missing, but its folder must
                    ' already exist. If that fails, the Catch block handles it.
                    writer = System.IO.File.AppendText(Defaultlogfile)
                End If
            End If
            writer.WriteLine(msg)
            writer.Flush()
            writer.Close()

        Catch myerror As Exception

            ' Errors are reported into the application log, but not when that log itself is the
            ' target that failed. This prevents the method from calling itself without end.
            If nomearquivo <> App_Path() & "Pedidositelog.dat" Then
                log(Now & " - Erro Abrindo Arquivo Log. ", App_Path() & "Pedidositelog.dat")
            End If
            Exit Try
        End Try
    End Sub
End Class
