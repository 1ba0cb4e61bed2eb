' Holds the program's shared state and helpers: the public OleDb readers, connections, connection
' strings and settings fields that other code fills and reads. It also has text cleaners used to
' prepare values, ini-file access through the Win32 profile-string API, and mail sending driven by
' the ini's "email" section. The connection strings must be assigned before AbrirConexões, which
' replaces the four shared connections and opens them; FecharConexões later closes them.
' ArquivoIni must point to the ini before any Fu_le_Meuini call, so it must be set before
' EnviarEmail, which reads all its settings that way. TipoBcoDados decides how Datac rearranges
' date text.
Imports PedidoSiteServer.MeuLog
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports System.Data.OleDb
Module PedidoSiteServerMódulo
    Declare Function GetSystemDirectory Lib "kernel32" Alias "GetSystemDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Long) As Long
    Declare Function GetWindowsDirectory Lib "kernel32" Alias "GetWindowsDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Long) As Long

    ''' <summary>
    ''' Shared data readers; any caller may reuse one, so a reader should be closed before the same
    ''' field is assigned a new one.
    ''' </summary>
    Public MydrPedido As System.Data.OleDb.OleDbDataReader
    Public MyDr As System.Data.OleDb.OleDbDataReader
    Public MyDr2 As System.Data.OleDb.OleDbDataReader
    Public MydrPro As System.Data.OleDb.OleDbDataReader
    Public cmdPromo As System.Data.OleDb.OleDbCommand
    Public MydrPromoção As System.Data.OleDb.OleDbDataReader
    Public MyDrItemPromoção As System.Data.OleDb.OleDbDataReader
    Public mydrProduto As System.Data.OleDb.OleDbDataReader
    Public MyDrMivirio As System.Data.OleDb.OleDbDataReader
    Public MyDrEstoque As System.Data.OleDb.OleDbDataReader
    Public MyDrKits As System.Data.OleDb.OleDbDataReader
    Public MyDrKitsItens As System.Data.OleDb.OleDbDataReader
    Public MyDrLocal As System.Data.OleDb.OleDbDataReader
    Public MyDrProdutosSite As System.Data.OleDb.OleDbDataReader

    Public ConexaoPromoção As System.Data.OleDb.OleDbConnection
    Public ConexaoPromoção2 As System.Data.OleDb.OleDbConnection
    Public ConexaoPromoçãoItens As System.Data.OleDb.OleDbConnection
    Public ConexaoPedidos As System.Data.OleDb.OleDbConnection
    Public ConexaoPremio As System.Data.OleDb.OleDbConnection
    Public ConexaoIbge As System.Data.OleDb.OleDbConnection
    Public ConexaoMiviRio As System.Data.OleDb.OleDbConnection
    Public ConexaoEstoque As System.Data.OleDb.OleDbConnection
    Public Conexao As System.Data.OleDb.OleDbConnection
    Public Conexao2 As System.Data.OleDb.OleDbConnection
    Public ConexaoProduto As System.Data.OleDb.OleDbConnection
    Public ConexaoGarmevio As System.Data.OleDb.OleDbConnection
    Public ConexaoMovto As System.Data.OleDb.OleDbConnection

    ''' <summary>
    ''' Only the Garmevio, Movto, Pedidos and Ibge strings are used in this module, all in
    ''' AbrirConexões.
    ''' </summary>
    Public connectionString As String
    Public connectionStringGarmevio As String
    Public connectionStringMovto As String
    Public connectionStringPedidos As String
    Public connectionStringEstoque As String
    Public connectionStringIbge As String

    Public da As System.Data.OleDb.OleDbDataAdapter
    Public ds As System.Data.DataSet
    ''' <summary>
    ''' Full path of the ini file that Fu_le_Meuini reads; it is not used by EscreveIni, which
    ''' always writes pedidos.ini in the application folder.
    ''' </summary>
    Public ArquivoIni As String

    Public Function App_Path() As String
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function
    ''' <summary>
    ''' Trims the text and removes ', ´ and &amp;, for example "D'Ávila &amp; Cia" becomes "DÁvila  Cia".
    ''' </summary>
    Public Function EliminaAspas(ByVal texto As String)

        ' Novo_Texto is an untyped Object, so if the input is empty or made only of removed
        ' characters, the loop never assigns it and the function returns Nothing instead of a
        ' string.
        Dim Novo_Texto
        Dim cont As Integer
        texto = Trim(texto)
        For cont = 1 To Len(Trim(texto))
            If Mid(texto, cont, 1) = "'" Or Mid(texto, cont, 1) = "´" Or Mid(texto, cont, 1) = "&" Then
            Else
                Novo_Texto = Novo_Texto & Mid(texto, cont, 1)
            End If
        Next
        EliminaAspas = Novo_Texto
    End Function

    ''' <summary>
    ''' Reads one key from ArquivoIni into a buffer of VL_Size spaces, so VL_Size bounds the value's
    ''' length. GetPrivateProfileString returns how many characters it copied, and Left cuts the
    ''' padding to that count. A missing key yields the empty default.
    ''' </summary>
    Public Function Fu_le_Meuini(ByVal VL_Sec As String, _
ByVal VL_Key As String, ByVal VL_Size As Integer) As String

        Dim RC As Long
        Dim VL_Default As String
        Dim VL_Return As String
        Dim VL_De_Tamanho As Integer
        Dim VL_Tamanho As Integer
        On Error GoTo Fu_Erro
        VL_Default = ""
        VL_De_Tamanho = VL_Size
        VL_Return = Space$(VL_De_Tamanho)
        VL_Tamanho = Len(VL_Return)
        RC = GetPrivateProfileString(VL_Sec, VL_Key, VL_Default, _
        VL_Return, VL_Tamanho, ArquivoIni)
        Fu_le_Meuini = Left(VL_Return, RC)
        Exit Function
' On any error the result becomes the empty default, and Resume Next continues after the failing
' statement.
Fu_Erro:
        Fu_le_Meuini = VL_Default
        Resume Next
    End Function


    ''' <summary>
    ''' Returns the API's nonzero or zero success result converted to text.
    ''' </summary>
    Public Function EscreveIni(ByVal seção As String, ByVal chave As String, ByVal Valor As String) As String


        Dim iniFile As String
        Dim r As Integer


        iniFile = App_Path() + "\pedidos.ini"
        r = WritePrivateProfileString(seção, chave, Valor, iniFile)
        EscreveIni = r

    End Function

    Public Function SubstituiAcentos(ByVal strEntrada As String) As String

        Dim intCont As Integer

        ' Row 1 holds accented letters and row 2 their plain forms; index 0 of each dimension is
        ' never used, so the loop runs 1 to 23.
        Dim aryAcento(2, 23)

        aryAcento(1, 1) = "á"
        aryAcento(2, 1) = "a"
        aryAcento(1, 2) = "é"
        aryAcento(2, 2) = "e"
        aryAcento(1, 3) = "í"
        aryAcento(2, 3) = "i"
        aryAcento(1, 4) = "ó"
        aryAcento(2, 4) = "o"
        aryAcento(1, 5) = "ú"
        aryAcento(2, 5) = "u"
        aryAcento(1, 6) = "à"
        aryAcento(2, 6) = "a"
        aryAcento(1, 7) = "è"
        aryAcento(2, 7) = "e"
        aryAcento(1, 8) = "ì"
        aryAcento(2, 8) = "i"
        aryAcento(1, 9) = "ò"
        aryAcento(2, 9) = "o"
        aryAcento(1, 10) = "ù"
        aryAcento(2, 10) = "u"
        aryAcento(1, 11) = "ã"
        aryAcento(2, 11) = "a"
        aryAcento(1, 12) = "õ"
        aryAcento(2, 12) = "o"
        aryAcento(1, 13) = "â"
        aryAcento(2, 13) = "a"
        aryAcento(1, 14) = "ê"
        aryAcento(2, 14) = "e"
        aryAcento(1, 15) = "î"
        aryAcento(2, 15) = "i"
        aryAcento(1, 16) = "ô"
        aryAcento(2, 16) = "o"
        aryAcento(1, 17) = "û"
        aryAcento(2, 17) = "u"
        aryAcento(1, 18) = "ä"
        aryAcento(2, 18) = "a"
        aryAcento(1, 19) = "ë"
        aryAcento(2, 19) = "e"
        aryAcento(1, 20) = "ï"
        aryAcento(2, 20) = "i"
        aryAcento(1, 21) = "ö"
        aryAcento(2, 21) = "o"
        aryAcento(1, 22) = "ü"
        aryAcento(2, 22) = "u"
        aryAcento(1, 23) = "ç"
        aryAcento(2, 23) = "c"

        For intCont = 1 To UBound(aryAcento, 2)

            strEntrada = _
                Replace(strEntrada, aryAcento(1, intCont), _
                aryAcento(2, intCont))

            ' A second pass converts the uppercase forms too, so "AÇÃO" becomes "ACAO" just as
            ' "ação" becomes "acao".
            strEntrada = _
                Replace(strEntrada, UCase(aryAcento(1, intCont)), _
                    UCase(aryAcento(2, intCont)))
        Next

        SubstituiAcentos = strEntrada

    End Function
    ''' <summary>
    ''' Turns every comma into a period, so "12,50" becomes "12.50".
    ''' </summary>
    Function TrocaVirgula(ByVal texto As String)
        Dim Novo_Texto As String = ""
        Dim cont As Integer
        For cont = 1 To Len(texto)
            If Mid(texto, cont, 1) = "," Then
                Novo_Texto = Novo_Texto & "."
            Else
                Novo_Texto = Novo_Texto & Mid(texto, cont, 1)
            End If
        Next
        TrocaVirgula = Novo_Texto
    End Function
    Public Mailmsg As New System.Net.Mail.MailMessage()

    Public Sub EnviarEmail(ByVal vDestinatario As String, ByVal vAssunto As String, ByVal vCorpo As String, ByVal vSMTP As String, ByVal vPrioridade As System.Net.Mail.MailPriority, Optional ByVal vAnexo As String = "", Optional ByVal EmailCópia As String = "")

        Dim vSmtpServer As String
        Dim vEmail_Origem As String
        Dim i As Integer = 0

        vSmtpServer = Fu_le_Meuini("email", "smtp", 100)
        vEmail_Origem = Fu_le_Meuini("email", "email", 100)
        ' The recipient argument is replaced by the ini's "email" value, so the message goes to
        ' the same address it is sent from.
        vDestinatario = Fu_le_Meuini("email", "email", 100)

        If vSmtpServer = "" Then
            MsgBox("Informe o nome do servidor SMTP ...!!!", MsgBoxStyle.Information, "Envia Email")
            Exit Sub
        End If

        'Verificar Email de Origem
        If vEmail_Origem = "" Then
            MsgBox("Informe o endereço de Email de Origem ...!!!", MsgBoxStyle.Information, "Envia Email")
            Exit Sub
        End If

        'Cria instancia do Email
        Dim Email As New System.Net.Mail.MailMessage

        'Destinatário
        Email.To.Add(New System.Net.Mail.MailAddress(vDestinatario))

        'Com cópia
        If Not Trim(Fu_le_Meuini("email", "emailCopia", 100)) = "" Then
            ' The emailCopia key goes to CC and emailCopia2 to BCC; each is added only when its
            ' trimmed value is not empty.
            Email.CC.Add(New System.Net.Mail.MailAddress(Fu_le_Meuini("email", "emailCopia", 100)))
        End If
        If Not Trim(Fu_le_Meuini("email", "emailCopia2", 100)) = "" Then
            Email.Bcc.Add(New System.Net.Mail.MailAddress(Fu_le_Meuini("email", "emailCopia2", 100)))
        End If

        'Email de Origem
        Email.From = New System.Net.Mail.MailAddress(vEmail_Origem)

        'Formato
        Email.IsBodyHtml = True

        'Assunto
        Email.Subject = vAssunto

        'Corpo da menssagem
        Email.Body = vCorpo

        ' Only the SMTP setup and send are inside Try; a malformed address in the MailAddress
        ' lines above throws straight to the caller.
        Try
            Dim smtp As System.Net.Mail.SmtpClient

            smtp = New SmtpClient(vSmtpServer)
            smtp.Credentials = New System.Net.NetworkCredential(Fu_le_Meuini("email", "usuario", 100), Fu_le_Meuini("email", "senha", 100))
            ' Any "autenticar" value whose Val is 0, including a missing key, turns SSL off; any
            ' other number turns it on.
            If Val(Fu_le_Meuini("email", "autenticar", 3)) = 0 Then
                smtp.EnableSsl = False
            Else
                smtp.EnableSsl = True
            End If
            ' The port text is converted implicitly to Integer, so a blank or non-numeric value
            ' throws and lands in the Catch below.
            smtp.Port = Fu_le_Meuini("email", "porta", 100)
            ' Timeout is in milliseconds, so a send may block for up to 20 seconds.
            smtp.Timeout = 20000
            smtp.Send(Email)
            Email.Dispose()


            smtp = Nothing


        Catch ex As Exception
            ' Failures are written both to the form's message box and to Pedidositelog.dat, and
            ' ws_erro is set to 1, which callers can test after the call.
            PedidoSiteServer.mensagens.Text = PedidoSiteServer.mensagens.Text & Now & " - Erro Durante Envio de Email. " & Err.Description & vbCrLf

            Call log(Now & " - Erro Durante Envio de Email. " & Err.Description, App_Path() & "Pedidositelog.dat")
            ws_erro = 1
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Keeps only characters that IsNumeric accepts one at a time, such as digits, so "12/345"
    ''' becomes "12345".
    ''' </summary>
    Function EliminaPontoseBarras(ByVal texto As String)
        Dim cont As Integer
        Dim Ntexto As String
        Ntexto = Trim(texto)
        texto = ""
        For cont = 1 To Len(Ntexto)

            If IsNumeric(Mid(Ntexto, cont, 1)) Then
                texto = texto & Mid(Ntexto, cont, 1)
            End If

        Next
        Return texto
    End Function

    ''' <summary>
    ''' Builds new connection objects from the current strings each time, so any connections these
    ''' fields held before are dropped without being closed here. The opens run in order Pedidos,
    ''' Garmevio, Movto, Ibge; if one throws, the ones before it stay open.
    ''' </summary>
    Public Function AbrirConexões()
        ConexaoGarmevio = New OleDbConnection(connectionStringGarmevio)
        ConexaoMovto = New OleDbConnection(connectionStringMovto)
        ConexaoPedidos = New OleDbConnection(connectionStringPedidos)
        ConexaoIbge = New OleDbConnection(connectionStringIbge)

        If ConexaoGarmevio.State = ConnectionState.Open Then
            ConexaoGarmevio.Close()
        End If

        If ConexaoMovto.State = ConnectionState.Open Then
            ConexaoMovto.Close()
        End If
        If ConexaoPedidos.State = ConnectionState.Open Then
            ConexaoPedidos.Close()
        End If
        If ConexaoIbge.State = ConnectionState.Open Then
            ConexaoIbge.Close()
        End If
        ConexaoPedidos.Open()
        ConexaoGarmevio.Open()
        ConexaoMovto.Open()
        ConexaoIbge.Open()
    End Function
    ''' <summary>
    ''' Assumes AbrirConexões has run, because a field that is still Nothing throws on the State
    ''' check.
    ''' </summary>
    Public Function FecharConexões()
        If ConexaoGarmevio.State = ConnectionState.Open Then
            ConexaoGarmevio.Close()
        End If
        If ConexaoMovto.State = ConnectionState.Open Then
            ConexaoMovto.Close()
        End If
        If ConexaoPedidos.State = ConnectionState.Open Then
            ConexaoPedidos.Close()
        End If
        If ConexaoIbge.State = ConnectionState.Open Then
            ConexaoIbge.Close()
        End If

    End Function

    ''' <summary>
    ''' Reorders text shaped as DD/MM/YYYY for the database type in TipoBcoDados: SQL2008 gives
    ''' MM/DD/YYYY, SQL2012 keeps DD/MM/YYYY, MYSQL gives YYYY/MM/DD, and unknown types return the
    ''' input unchanged.
    ''' </summary>
    Public Function Datac(ByVal sValor As String) As String

        If TipoBcoDados = "SQL" Then
        ElseIf TipoBcoDados = "SQL2008" Then
            ' The digit test picks the fixed-position path; text not starting with a digit goes
            ' through Format with a dd/MM/yyyy pattern instead.
            If IsNumeric(Mid(sValor, 1, 1)) Then
                Datac = Mid(sValor, 4, 2) & "/" & Mid(sValor, 1, 2) & "/" & Mid(sValor, 7, 4)
            Else
                Datac = Format(sValor, "dd/MM/yyyy")
            End If

        ElseIf TipoBcoDados = "SQL2012" Then
            If IsNumeric(Mid(sValor, 1, 1)) Then
                Datac = Mid(sValor, 1, 2) & "/" & Mid(sValor, 4, 2) & "/" & Mid(sValor, 7, 4)
            Else
                Datac = Format(sValor, "dd/MM/yyyy")
            End If
        ElseIf TipoBcoDados = "MYSQL" Then
            If IsNumeric(Mid(sValor, 1, 1)) Then
                Datac = Mid(sValor, 7, 4) & "/" & Mid(sValor, 4, 2) & "/" & Mid(sValor, 1, 2)
            Else
                Datac = Format(sValor, "dd/MM/yyyy")
            End If
        Else
            Datac = sValor
        End If
    End Function
    ''' <summary>
    ''' Returns the text before the first "/" or "-", so "CAFE 500G/UN" gives "CAFE 500G ".
    ''' </summary>
    Public Function QuebraDescrição(ByVal descrição As String)
        Dim Novo_Texto
        Dim cont As Integer
        For cont = 1 To Len(descrição)
            If Mid(descrição, cont, 1) = "/" Or Mid(descrição, cont, 1) = "-" Then
                Exit For
            End If
            Novo_Texto = Novo_Texto & Mid(descrição, cont, 1)
        Next
        Return Novo_Texto
    End Function
    ''' <summary>
    ''' Looks for the first lowercase "0g". When it is found further in, the three characters ending
    ''' at that "0" are taken, so "CAFE 500g" finds "0g" at position 8 and returns Mid(text, 6, 3) =
    ''' "500". With no "0g", the result is Nothing.
    ''' </summary>
    Function VerificarPeso(ByVal descrição As String)

        Dim Novo_Peso
        Dim cont As Integer
        For cont = 1 To Len(descrição)
            If Mid(descrição, cont, 2) = "0g" Then
                ' When "0g" starts at the first or second character, the weight is the text before
                ' it, so "50g CAFE" gives "50".
                If cont < 3 Then
                    Novo_Peso = Mid(descrição, 1, cont)
                Else
                    Novo_Peso = Mid(descrição, cont - 2, 3)
                End If
                Exit For
            End If
        Next
        Return Novo_Peso
    End Function

    Public EstoqueGarmevio As Decimal
    Public EstoqueFalta As Decimal
    Public VF_Inifile As String
    Public DataEntrega As DateTime
    Public ws_operação As Integer
    Public ws_custoMédio As Decimal
    Public ws_Fim As String
    Public ws_ContaRegistros As Integer

    Public Servidor As String
    Public LerLoja As String
    Public ws_EstoqueLoja As Integer
    Public TipoBcoDados As String
    Public NomeDoBanco As String
    Public UsuarioSql As String
    Public senhaSQL As String
    Public CodSit As String
    Public CodPag As String
    Public MySql As String
    Public Imagem As Integer = 0
    Public Imagem2 As Integer = 0
    Public TipoDataSql As String
    ''' <summary>
    ''' Set to 1 by EnviarEmail when sending fails; nothing in this module resets it.
    ''' </summary>
    Public ws_erro As Integer

    Public RotinaVerificarPagos As Boolean

End Module
