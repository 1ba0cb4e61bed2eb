' Substituto do programa de impressão de pedidos (PedidosSiteImpLojcomm.exe), outro produto que não
' se pode ter aqui. Não imprime: registra os argumentos recebidos (o número do pedido e
' "0-Servidor") numa linha de impressoes.txt, ao lado do programa.
Imports System.IO

Module Impressao

    Sub Main(ByVal args As String())
        File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "impressoes.txt"), String.Join(" ", args) & Environment.NewLine)
    End Sub

End Module
