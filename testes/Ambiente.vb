Imports System.Data
Imports System.Drawing
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Forms
Imports Mono.Data.Sqlite
Imports Xunit
Imports Janela = PedidoSiteServer.PedidoSiteServer

''' <summary>
''' Os servidores que os trabalhos usam, um só para todos os testes: o substituto da loja
''' (stubs/loja) no endereço de app.config, e um servidor SMTP (aiosmtpd) que guarda as mensagens
''' numa pasta.
''' </summary>
Public Class Servidores
    Implements IDisposable

    Public Const Token As String = "token-dos-testes"
    Public Const PortaSmtp As Integer = 2526
    Public ReadOnly PastaLoja As String = Ambiente.NovaPasta()
    Public ReadOnly PastaEmails As String = Path.Combine(Ambiente.NovaPasta(), "caixa")
    Private ReadOnly processos As New List(Of Object)

    Public Sub New()
        Dim loja As New Uri(PedidoSiteServer.My.MySettings.Default.PedidoSiteServer_Lojcomm_br_com_lojcomm_ws2_OctopusWs2)
        Iniciar("mono", """" & Path.Combine(Ambiente.Programa, "loja.exe") & """ " & loja.GetLeftPart(UriPartial.Authority) & "/ " & Token & " """ & PastaLoja & """")
        Iniciar("/usr/bin/python3", "-m aiosmtpd -n -l 127.0.0.1:" & PortaSmtp & " -c aiosmtpd.handlers.Mailbox """ & PastaEmails & """")
        For Each porta As Integer In {loja.Port, PortaSmtp}
            Dim fim As Date = Now.AddSeconds(20)
            While Not Ouvindo(porta) AndAlso Now < fim
                Thread.Sleep(100)
            End While
        Next
    End Sub

    Private Sub Iniciar(ByVal programa As String, ByVal argumentos As String)
        ' O Process do System.dll: o programa declara o seu substituto (stubs/Process.vb) com o
        ' mesmo nome, e os testes veem os dois.
        Dim tipo As Type = GetType(ProcessStartInfo).Assembly.GetType("System.Diagnostics.Process")
        processos.Add(tipo.GetMethod("Start", {GetType(ProcessStartInfo)}).Invoke(Nothing, {New ProcessStartInfo(programa, argumentos) With {.UseShellExecute = False}}))
    End Sub

    Private Shared Function Ouvindo(ByVal porta As Integer) As Boolean
        Try
            Using cliente As New TcpClient("127.0.0.1", porta)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Os assuntos das mensagens que o servidor SMTP recebeu, já decodificados.
    ''' </summary>
    Public Function Assuntos() As List(Of String)
        Dim lista As New List(Of String)
        Dim novas As String = Path.Combine(PastaEmails, "new")
        If Not Directory.Exists(novas) Then Return lista
        For Each arquivo As String In Directory.GetFiles(novas)
            Dim cabecalho As String = Regex.Replace(File.ReadAllText(arquivo).Split({vbCrLf & vbCrLf, vbLf & vbLf}, 2, StringSplitOptions.None)(0), "\r?\n[ \t]+", " ")
            Dim assunto As Match = Regex.Match(cabecalho, "^Subject: (.*)$", RegexOptions.Multiline)
            If assunto.Success Then lista.Add(Regex.Replace(assunto.Groups(1).Value.Trim(), "=\?utf-8\?([QB])\?(.*?)\?=\s*", AddressOf Decodificar, RegexOptions.IgnoreCase))
        Next
        Return lista
    End Function

    Private Shared Function Decodificar(ByVal parte As Match) As String
        If parte.Groups(1).Value.ToUpper() = "B" Then Return Encoding.UTF8.GetString(Convert.FromBase64String(parte.Groups(2).Value))
        Dim bytes As New List(Of Byte)
        Dim texto As String = parte.Groups(2).Value.Replace("_", " ")
        Dim i As Integer = 0
        While i < texto.Length
            If texto(i) = "="c Then
                bytes.Add(Convert.ToByte(texto.Substring(i + 1, 2), 16))
                i += 3
            Else
                bytes.Add(CByte(AscW(texto(i))))
                i += 1
            End If
        End While
        Return Encoding.UTF8.GetString(bytes.ToArray())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each processo As Object In processos
            If Not processo.HasExited Then processo.Kill()
        Next
    End Sub

End Class

<CollectionDefinition("Programa")>
Public Class ColecaoPrograma
    Implements ICollectionFixture(Of Servidores)
End Class

''' <summary>
''' Cada teste começa com bancos novos (src/bancos) numa pasta própria, um pedidos.ini que aponta
''' para eles e para os servidores, a loja sem pedidos e nada impresso.
''' </summary>
<Collection("Programa")>
Public MustInherit Class Ambiente

    Public Shared ReadOnly Programa As String = AppDomain.CurrentDomain.BaseDirectory
    Public Shared ReadOnly Impressoes As String = Path.Combine(Programa, "impressoes.txt")
    Protected ReadOnly Servidores As Servidores
    Protected ReadOnly Dados As String = NovaPasta()

    Protected Sub New(ByVal servidores As Servidores)
        Me.Servidores = servidores
        For Each banco As String In {"emp01", "Ibge", "imposto"}
            Executar(banco, File.ReadAllText(Path.Combine(Programa, "bancos", banco & ".sql")))
        Next
        For Each arquivo As String In Directory.GetFiles(servidores.PastaLoja)
            File.Delete(arquivo)
        Next
        File.Delete(Impressoes)
        EscreverIni()
    End Sub

    Public Shared Function NovaPasta() As String
        Dim pasta As String = Path.Combine(Path.GetTempPath(), "pedidosite-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(pasta)
        Return pasta
    End Function

    ''' <summary>
    ''' pedidos.ini ao lado do programa; cada troca "Chave=Valor" substitui a linha da chave.
    ''' </summary>
    Protected Sub EscreverIni(ByVal ParamArray trocas() As String)
        Dim linhas As New List(Of String) From {
            "[BancoDeDados]", "local=" & Dados,
            "[Geral]", "Tempo=100", "ImprimirPedido=S", "ImprimirTodos=N", "Manutencao=N", "CodigoReserva=2",
            "CodigoDesconto=99999", "dd=0", "boleto=3", "AtualizarEstoqueKit=N",
            "[NotaFiscal]", "ImpostoIBPTEstado=RJ",
            "[email]", "smtp=127.0.0.1", "porta=" & Servidores.PortaSmtp, "email=pedidos@loja.local", "autenticar=0",
            "[WebService]", "Token=" & Servidores.Token}
        For Each troca As String In trocas
            Dim chave As String = troca.Substring(0, troca.IndexOf("="c) + 1)
            linhas(linhas.FindIndex(Function(l) l.StartsWith(chave))) = troca
        Next
        File.WriteAllLines(Path.Combine(Programa, "pedidos.ini"), linhas)
    End Sub

    ''' <summary>
    ''' Põe na loja o pedido de exemplo (stubs/loja/pedidos), com o número e as trocas de texto dadas.
    ''' </summary>
    Protected Sub PedidoNaLoja(ByVal exemplo As Integer, ByVal numero As Integer, ByVal ParamArray trocas() As String)
        Dim texto As String = File.ReadAllText(Path.Combine(Programa, "pedidos", exemplo & ".xml")).Replace("<numero>" & exemplo & "</numero>", "<numero>" & numero & "</numero>")
        For i As Integer = 0 To trocas.Length - 1 Step 2
            texto = texto.Replace(trocas(i), trocas(i + 1))
        Next
        File.WriteAllText(Path.Combine(Servidores.PastaLoja, numero & ".xml"), texto)
    End Sub

    Private Function Conexao(ByVal banco As String) As SqliteConnection
        Dim c As New SqliteConnection("Data Source=" & Path.Combine(Dados, banco & ".mdb") & ";Journal Mode=WAL")
        c.Open()
        Return c
    End Function

    Protected Sub Executar(ByVal banco As String, ByVal sql As String)
        Using c As SqliteConnection = Conexao(banco), comando As New SqliteCommand(sql, c)
            comando.ExecuteNonQuery()
        End Using
    End Sub

    Protected Function Consultar(ByVal sql As String) As DataTable
        Dim tabela As New DataTable
        Using c As SqliteConnection = Conexao("emp01"), adaptador As New SqliteDataAdapter(sql, c)
            adaptador.Fill(tabela)
        End Using
        Return tabela
    End Function

    ''' <summary>
    ''' As linhas do resultado, cada uma com as colunas separadas por "|".
    ''' </summary>
    Protected Function Linhas(ByVal sql As String) As String()
        Return Consultar(sql).Rows.Cast(Of DataRow)().Select(Function(l) String.Join("|", l.ItemArray)).ToArray()
    End Function

    Protected Function Valor(ByVal sql As String) As Object
        Dim tabela As DataTable = Consultar(sql)
        Return If(tabela.Rows.Count = 0, Nothing, tabela.Rows(0)(0))
    End Function

    ''' <summary>
    ''' Abre o programa como ele se inicia (a instância padrão do formulário: Load, e Monitorar
    ''' clicado) numa thread de interface própria, roda o teste nela e fecha a janela no fim.
    ''' </summary>
    Protected Shared Sub NaJanela(ByVal teste As Action(Of Janela))
        Dim falha As Exception = Nothing
        Dim tela As New Thread(
            Sub()
                Try
                    Dim janela As Janela = PedidoSiteServer.My.MyProject.Forms.PedidoSiteServer
                    janela.Show()
                    Application.DoEvents()
                    teste(janela)
                Catch ex As Exception
                    falha = ex
                Finally
                    PedidoSiteServer.My.MyProject.Forms.PedidoSiteServer = Nothing
                End Try
            End Sub)
        tela.SetApartmentState(ApartmentState.STA)
        tela.IsBackground = True
        tela.Start()
        If Not tela.Join(TimeSpan.FromMinutes(2)) Then Throw New TimeoutException("A janela não terminou o teste.")
        If falha IsNot Nothing Then Throw New Exception(falha.Message, falha)
    End Sub

    ''' <summary>
    ''' Deixa a janela trabalhar (timers, mensagens) até a condição valer; False se o tempo acabar.
    ''' </summary>
    Protected Shared Function Esperar(ByVal condicao As Func(Of Boolean), Optional ByVal segundos As Integer = 20) As Boolean
        Dim fim As Date = Now.AddSeconds(segundos)
        While Not condicao()
            If Now > fim Then Return False
            Application.DoEvents()
            Thread.Sleep(10)
        End While
        Return True
    End Function

    ''' <summary>
    ''' Espera o substituto da impressora registrar a linha (o Shell não espera o programa).
    ''' </summary>
    Protected Shared Function Impresso(ByVal linha As String) As Boolean
        Return Esperar(Function() File.Exists(Impressoes) AndAlso File.ReadAllLines(Impressoes).Contains(linha))
    End Function

    Protected Shared Function MesmaImagem(ByVal esperada As Image, ByVal imagem As Image) As Boolean
        Dim a As New Bitmap(esperada), b As New Bitmap(imagem)
        If a.Size <> b.Size Then Return False
        For x As Integer = 0 To a.Width - 1
            For y As Integer = 0 To a.Height - 1
                If a.GetPixel(x, y) <> b.GetPixel(x, y) Then Return False
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' Responde, como o operador, às próximas caixas de mensagem, uma de cada vez, clicando o botão
    ''' com o texto dado ("Yes", "No", "OK"). Devolve as respostas ainda não dadas; esvaziá-la
    ''' encerra as respostas.
    ''' </summary>
    Protected Shared Function Responder(ByVal ParamArray botoes() As String) As Queue(Of String)
        Dim fila As New Queue(Of String)(botoes)
        Dim respondida As Form = Nothing
        Dim relogio As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler relogio.Tick,
            Sub()
                If fila.Count = 0 Then relogio.Stop() : Exit Sub
                For Each caixa As Form In Application.OpenForms
                    If caixa Is respondida OrElse TypeOf caixa Is Janela OrElse Not caixa.Visible Then Continue For
                    For Each botao As Button In caixa.Controls.OfType(Of Button)()
                        If botao.Text = fila.Peek() Then
                            respondida = caixa
                            fila.Dequeue()
                            If fila.Count = 0 Then relogio.Stop()
                            botao.PerformClick()
                            Exit Sub
                        End If
                    Next
                Next
            End Sub
        relogio.Start()
        Return fila
    End Function

End Class
