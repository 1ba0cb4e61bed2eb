Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' A janela principal é a instância padrão do formulário (My.Forms), a mesma que
        ''' EnviarEmail usa para escrever em mensagens.
        ''' </summary>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.PedidoSiteServer.PedidoSiteServer
        End Sub

    End Class

End Namespace
