Imports System.IO
Imports Xunit
Imports PedidoSiteServer.PedidoSiteServerMódulo

Public Class IniTeste

    <Fact>
    Public Sub FuLeMeuiniLeAChaveDaSecaoSemDistinguirMaiusculasECortaNoTamanho()
        ' ArquivoIni is module-level state and must be set before Fu_le_Meuini reads the file.
        ArquivoIni = Path.Combine(Ambiente.NovaPasta(), "pedidos.ini")
        File.WriteAllLines(ArquivoIni, {"[Geral]", "Tempo = 5000", "[BancoDeDados]", "local=/srv/dados/loja"})

        ' The section and key match regardless of case, and the spaces around = are dropped.
        Assert.Equal("5000", Fu_le_Meuini("geral", "TEMPO", 10))
        Assert.Equal("/srv/dados/loja", Fu_le_Meuini("BancoDeDados", "local", 200))
        Assert.Equal("", Fu_le_Meuini("Geral", "local", 200))
        Assert.Equal("", Fu_le_Meuini("email", "smtp", 100))
        ' A size of 7 returns six characters, so the size counts one position beyond the text.
        Assert.Equal("/srv/d", Fu_le_Meuini("BancoDeDados", "local", 7))
    End Sub

End Class
