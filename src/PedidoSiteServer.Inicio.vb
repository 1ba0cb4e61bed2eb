' Runs the main form's startup and blocks closing the window. On load it exits if another process
' of the same name is running, builds the Jet connection strings, and applies ini settings for
' printing and the timer interval. It then reads the next order number from the status table. If
' that read succeeds, it refreshes the grid, resets counters and starts monitoring by clicking
' Monitorar.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data
Imports System.Net.Mail
Partial Public Class PedidoSiteServer
    Inherits System.Windows.Forms.Form

    Function App_Path() As String
        ' BaseDirectory ends with a path separator, so file names such as "pedidos.ini" are
        ' appended without adding one.
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function

    Private Sub PedidoSiteServer_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        MsgBox("Comando Não permitido, Utilizar Botão 'Sair'.")
        ' Every close request is cancelled, so the form never closes through the window's close
        ' command.
        e.Cancel = True
    End Sub

    Private Sub PedidoSiteServer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim Instancia As Boolean

        ' The array includes the current process, so an upper bound of 0 means a single copy is
        ' running, and 1 or more means another copy exists.
        Instancia = System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName).GetUpperBound(0) > 0
        If Instancia Then
            MsgBox("Atenção! Já Existe Uma Instância do Sistema em Uso.", vbCritical)
            End
        End If


        ArquivoIni = Me.App_Path + "pedidos.ini"

        connectionStringWPedidos = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" + Me.App_Path + "wpedidos.mdb"
        connectionStringWPedidosStatus = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" + Me.App_Path + "wpedidosStatus.mdb"
        ' The company databases come from the folder in the ini's BancoDeDados/local key, while
        ' the wpedidos files sit beside the executable.
        connectionStringGarmevio = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & Fu_le_Meuini("BancoDeDados", "local", 200) & "\emp01.mdb"
        connectionStringMovto = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & Fu_le_Meuini("BancoDeDados", "local", 200) & "\Movto01.mdb"
        ConnectionStringIbge = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & Fu_le_Meuini("BancoDeDados", "local", 200) & "\Ibge.mdb"
        ConnectionStringImposto = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & Fu_le_Meuini("BancoDeDados", "local", 200) & "\imposto.mdb"

        mensagens.Text = Now & " - Iniciando Sistema..." + vbCrLf

        MeuLog.log(Now & " - Iniciando Sistema...", Me.App_Path + "Pedidositelog.dat")
        MeuLog.log(Now & " - Iniciando PedidoSiteServer", Me.App_Path + "Pedidositelog.dat")

        ' Printing stays enabled unless the trimmed, uppercased value is exactly "N", so a missing
        ' or empty key leaves it checked.
        If UCase(Trim(Fu_le_Meuini("Geral", "ImprimirPedido", 3))) = "N" Then
            Imprimir.Checked = False
        Else
            Imprimir.Checked = True
        End If

        ' An empty Tempo keeps the designer's interval, and Val reads only the leading number, so
        ' "5000ms" gives 5000.
        If Trim(Fu_le_Meuini("Geral", "Tempo", 10)) <> "" Then
            Timer1.Interval = Val(Fu_le_Meuini("Geral", "Tempo", 10))
        End If

        Dim date1 As Date
        ' The executable's modification time is shown in the window title next to the database
        ' folder.
        date1 = FileSystem.FileDateTime(Me.App_Path + "\pedidositeserver-Lojcomm.exe")


        Me.Text = Text + "    Local: " & Fu_le_Meuini("BancoDeDados", "local", 200) & "\     " & date1
        ConexaoGarmevio = New OleDbConnection(connectionStringGarmevio)
        ConexaoMovto = New OleDbConnection(connectionStringMovto)
        ConexaoPedidos = New OleDbConnection(connectionStringPedidos)
        ConexaoIbge = New OleDbConnection(ConnectionStringIbge)

        MySql = " select pedidovenda as [Próximo] from status "
        cmd = New OleDbCommand(MySql, ConexaoGarmevio)
        If ConexaoGarmevio.State = ConnectionState.Closed Then
            cmd.Connection.Open()
        End If

        Try
            cmd.CommandTimeout = 0
            ' CloseConnection ties ConexaoGarmevio to the reader, so closing MyDr in Finally also
            ' closes the connection.
            MyDr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            If MyDr.Read = True Then
                ' The query aliases the column as "Próximo", and the reader's name lookup falls
                ' back to a case-insensitive match, so "próximo" finds it.
                PedidoLojComm.Text = MyDr("próximo")
            End If
        Catch ex As Exception
            ' After a failed read, ws_erro is set and the grid refresh, counters and automatic
            ' monitoring start are skipped. The Finally block still closes the reader, or the
            ' connection when no reader was made.
            EnviarEmail(" ", " Lojcomm - Erro Durante Leitura do Último Pedido. " & Err.Description, "", "", MailPriority.High, "", "")
            mensagens.Text = mensagens.Text & Now() & "Erro Durante Leitura do Último Pedido. " & Err.Description & vbNewLine
            MeuLog.log(Now & " - Erro Durante Leitura do Último Pedido. " & Err.Description, Me.App_Path + "Pedidositelog.dat")
            ws_erro = 1
            Exit Sub
        Finally
            If MyDr IsNot Nothing Then
                MyDr.Close()
            End If
            MyDr = Nothing
            If ConexaoGarmevio.State = ConnectionState.Open Then ConexaoGarmevio.Close()
        End Try

        ' This point is reached only after the order number was read without error.
        AtualizarGrid()

        Reg.Text = 0

        ws_ContaRegistros = 0

        ToolStripProgressBar1.MarqueeAnimationSpeed = 100
        ToolStripProgressBar1.Maximum = 100

        LerLoja = "1"

        ' PerformClick runs Monitorar's Click handler as if the user had pressed it, after LerLoja
        ' and the counters are set.
        Monitorar.PerformClick()

    End Sub

End Class
