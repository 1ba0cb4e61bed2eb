Imports System.Data.OleDb

Namespace Global.BLL.BLL

    Public Class cliente

        ''' <summary>
        ''' O cliente de clientes (emp01) cujo cgccpf é exatamente o texto dado, lido pela conexão
        ''' ConexaoGarmevio do programa, ou Nothing quando não há.
        ''' </summary>
        Public Function ConsultarPorCgcCpf(ByVal cgcCpf As String) As Model.Clientes
            Dim conexao As OleDbConnection = Global.PedidoSiteServer.PedidoSiteServerMódulo.ConexaoGarmevio
            Dim comando As New OleDbCommand(" select codigocliente,razaosocial,email from clientes where cgccpf = ?", conexao)
            comando.Parameters.AddWithValue("?", cgcCpf)
            If conexao.State = ConnectionState.Closed Then conexao.Open()
            Dim leitor As OleDbDataReader = comando.ExecuteReader(CommandBehavior.CloseConnection)
            Try
                If Not leitor.Read Then Return Nothing
                Dim achado As New Model.Clientes
                achado.CodigoCliente = leitor("codigocliente")
                achado.RazaoSocial = leitor("razaosocial") & ""
                achado.Email = leitor("email") & ""
                Return achado
            Finally
                leitor.Close()
            End Try
        End Function

    End Class

    Public Class Movimento
    End Class

End Namespace
