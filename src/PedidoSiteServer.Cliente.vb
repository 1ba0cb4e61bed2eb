' Matches the customer of an incoming order against the local Clientes table and either registers
' it with its addresses and phones or refreshes the stored record, leaving the customer code in
' ws_CódigoCliente. The lookup runs through the BLL cliente class, first with the tax number as
' received and then with a punctuated form. Every SQL step shares the form-level cmd, MySql and
' MyDr, and opens ConexaoGarmevio or ConexaoIbge only for its own statement. Before each address
' is written, its municipality code is read into ws_ibge, which the address statement right after
' binds, so each lookup must run before its write. Progress and errors go both to the mensagens
' text box and to Pedidositelog.dat, and the more serious failures also send an e-mail through
' EnviarEmail.
Imports System.Data.OleDb
Imports System.Drawing.Printing

Imports System.Net.Mail
Imports System.ComponentModel
Imports System.Runtime.InteropServices.Marshal
Imports BLL
Imports Model
Partial Public Class PedidoSiteServer
    Inherits System.Windows.Forms.Form



    ''' <summary>
    ''' Finds the order's customer by tax number or registers a new one, and leaves its code in
    ''' ws_CódigoCliente for the rest of the import. A new customer gets residential address codigo
    ''' 1, delivery address codigo 2 and phones codigo 1 and 2. The update branch finds its rows by
    ''' these same codes. Each step has its own Try, so a failed step is reported and the following
    ''' steps still run, but for the new customer's code: when it can't be read nothing is
    ''' registered and PedidoComErro leaves the order for the next reading.
    ''' </summary>
    Private Sub Verificar_Cliente(ByVal CGCCpf As String)
        ' Each step writes the same text to the on-screen mensagens box and, through MeuLog.log,
        ' to Pedidositelog.dat under App_Path(), so the log file mirrors what the operator sees.
        mensagens.Text = mensagens.Text & Now & " - Verificar Cliente do Pedido: " & PedidoModel.número & ". " & vbNewLine
        MeuLog.log(Now & " - Verificar Cliente do Pedido: " & PedidoModel.número & ". ", App_Path() & "Pedidositelog.dat")
        ' A Nothing result from ConsultarPorCgcCpf is the only thing that sends the code into the
        ' registration branch; any other result is treated as the existing customer.
        Dim _ClienteDAL As New BLL.BLL.cliente
        Dim _ModelCliente As New Model.Clientes
        Dim ws_cnpj As String = ""
        ' Como não sabemos se o cnpj/cpf vem formatado com pontos e traços ou apenas números precisamos conferir aqui primeiro
        _ModelCliente = _ClienteDAL.ConsultarPorCgcCpf(CGCCpf)
        ' The punctuated form is tried only when the tax number as received finds nothing, so a
        ' number already stored in the received form costs a single lookup.
        If _ModelCliente Is Nothing Then
            ' Trim is used only to measure the length; Mid slices the untrimmed value. Example:
            ' "12345678901" has 11 characters and becomes "123.456.789-01", while "12345678000195"
            ' has 14 and becomes "12.345.678/0001-95".
            If Len(Trim(CGCCpf)) < 12 Then ' Colocado para conferir quando tenha alguma empresa com nro do registro com 13 posições
                ws_cnpj = Mid(CGCCpf, 1, 3) & "." & Mid(CGCCpf, 4, 3) & "." & Mid(CGCCpf, 7, 3) & "-" & Mid(CGCCpf, 10, 2)
            Else
                ws_cnpj = Mid(CGCCpf, 1, 2) & "." & Mid(CGCCpf, 3, 3) & "." & Mid(CGCCpf, 6, 3) & "/" & Mid(CGCCpf, 9, 4) & "-" & Mid(CGCCpf, 13, 2)
            End If
            MySql = "select * from clientes where cgccpf='" & ws_cnpj & "'"
            ' This second result replaces the first; if it is also Nothing, the customer is
            ' registered as new below.
            _ModelCliente = _ClienteDAL.ConsultarPorCgcCpf(ws_cnpj)
        End If

        ' caso não exista, cadastrar o cliente
        If _ModelCliente Is Nothing Then
            mensagens.Text = mensagens.Text & Now & " - Verificando Código Para o Novo Cliente... " & vbNewLine
            MeuLog.log(Now & " - Verificando Código Para o Novo Cliente... ", App_Path() & "Pedidositelog.dat")

            ' MAX without GROUP BY returns exactly one row even on an empty table, with a NULL
            ' value, which the IsDBNull test below turns into code 1.
            MySql = " select max(codigocliente) as [PróximoCliente]  from clientes"
            cmd = New OleDbCommand(MySql, ConexaoGarmevio)
            Try
                ' The reader is opened with CloseConnection, so closing it in Finally also closes
                ' ConexaoGarmevio. The next step reopens the connection through its State check.
                If ConexaoGarmevio.State = ConnectionState.Closed Then cmd.Connection.Open()
                ' A CommandTimeout of 0 lets the command wait without a time limit; every
                ' statement in this method sets it the same way.
                cmd.CommandTimeout = 0
                MyDr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                ' se encontrou calcula o próximo Cliente.
                If MyDr.Read Then
                    If IsDBNull(MyDr("PróximoCliente")) Then
                        ws_CódigoCliente = 1
                    Else
                        ' Next code is the highest stored code plus one. Example: if the largest
                        ' codigocliente is 457, the new customer gets 458.
                        ws_CódigoCliente = MyDr("PróximoCliente") + 1
                    End If
                End If
                mensagens.Text = mensagens.Text & Now & " - Código gerado Para o Novo Cliente: " & CStr(ws_CódigoCliente) & " - " & PedidoModel.ModelCliente.RazaoSocial & vbNewLine
                MeuLog.log(Now & " - Código gerado Para o Novo Cliente: " & CStr(ws_CódigoCliente) & " - " & PedidoModel.ModelCliente.RazaoSocial, App_Path() & "Pedidositelog.dat")
            Catch ex As Exception
                EnviarEmail(" ", "Mivirio - Erro Durante Leitura do Próximo Cliente, Pedido : " & PedidoModel.número & ". " & Err.Description, " ", " ", MailPriority.High, "", "")
                mensagens.Text = mensagens.Text & Now & " - *** Erro Durante Leitura do Próximo Cliente. " & PedidoModel.número & " " & Err.Description & vbNewLine
                MeuLog.log(Now & " - *** Erro Durante Leitura do Próximo Cliente. " & PedidoModel.número & " " & Err.Description, App_Path() & "Pedidositelog.dat")
                PedidoComErro = True
                ' The Finally below still runs before Exit Sub leaves the method, so the reader,
                ' and with it the connection, is closed even on this path.
                Exit Sub
            Finally
                If MyDr IsNot Nothing Then MyDr.Close()
                MyDr = Nothing
            End Try

            Try

                mensagens.Text = mensagens.Text & Now & " - Incluindo Cadastro do Novo Cliente... " & vbNewLine
                MeuLog.log(Now & " - Incluindo Cadastro do Novo Cliente... ", App_Path() & "Pedidositelog.dat")
                ' Cadastro is overwritten with today's date before the parameters are read, so the
                ' insert always records today as the registration date, whatever the order
                ' carried.
                PedidoModel.ModelCliente.Cadastro = Today

                ' OleDb binds ? placeholders by position, not by name, so this column list and the
                ' AddWithValue calls below must stay in the same order: 23 columns, of which
                ' codigoCliente and IpiSuspenso are literals and the other 21 are parameters.
                MySql = " INSERT INTO Clientes ( codigoCliente, RazaoSocial,Pessoa,CgcCpf,Rg_inscr,classificação,sexo,nascto,anotações,Cadastro,"
                MySql = MySql & " seguimento,Situação,Representante,Sobrenome,profissão,UltCompra,Email,Regiao,LimiteCredito,correspondência,"
                MySql = MySql & " emailnfe,suframa,IpiSuspenso) "

                ' The customer code is concatenated into the text as a number, while the remaining
                ' values are bound; IpiSuspenso always goes in as the literal '0'.
                MySql = MySql & " values (" & ws_CódigoCliente & ",?,?,"
                MySql = MySql & "?,?,?,?,"
                MySql = MySql & "?,?,?,?,"
                MySql = MySql & "?,?,?,?,"

                MySql = MySql & "?,?,?,?,"
                MySql = MySql & "?,?,?,'0')"


                cmd = New OleDbCommand(MySql, ConexaoGarmevio)
                ' The company name is upper-cased here and again in the update branch, so stored
                ' names stay in capitals whichever branch wrote them.
                cmd.Parameters.AddWithValue("?", UCase(PedidoModel.ModelCliente.RazaoSocial))
                ' Appending "" turns a Nothing string into an empty string and turns non-string
                ' values such as the dates into their text form, so each of these parameters is
                ' bound as a string.
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelCliente.Pessoa & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelCliente.CgcCpf & "")
                cmd.Parameters.AddWithValue("?", EliminaAspas(PedidoModel.ModelCliente.Rg_inscr) & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelCliente.classificação & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelCliente.sexo & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelCliente.nascto & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelCliente.anotações.ToString & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelCliente.Cadastro & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelCliente.seguimento & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelCliente.Situação & "")
                ' Representante is the only value bound without the appended "", so it keeps its
                ' own type instead of becoming text.
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelCliente.Representante)
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelCliente.Sobrenome & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelCliente.profissão & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelCliente.UltCompra & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelCliente.Email & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelCliente.Regiao & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelCliente.LimiteCredito & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelCliente.correspondência & "")
                ' emailnfe and suframa append a space rather than an empty string, so an absent
                ' value is stored as a single space.
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelCliente.emailnfe & " ")
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelCliente.suframa & " ")

                If ConexaoGarmevio.State = ConnectionState.Closed Then cmd.Connection.Open()
                cmd.CommandTimeout = 0
                cmd.ExecuteNonQuery()

            Catch ex As Exception
                ' The e-mail carries MySql, whose text includes the new customer code. Unlike a
                ' failure to read the code, a failed insert neither sets PedidoComErro nor leaves
                ' the method.
                EnviarEmail(" ", "Mivirio - Erro Durante Inclusão do Cliente no Pedido: " & PedidoModel.número & ". " & Err.Description & " " & MySql, " ", " ", MailPriority.High, "", "")
                mensagens.Text = mensagens.Text & Now & " - *** Erro Durante Inclusão do Cliente. " & PedidoModel.número & " " & Err.Description & vbNewLine
                MeuLog.log(Now & " - *** Erro Durante Inclusão do Cliente. " & PedidoModel.número & " " & Err.Description, App_Path() & "Pedidositelog.dat")
            Finally
                ' Every step closes ConexaoGarmevio in Finally, so each statement starts from a
                ' closed connection and opens its own.
                If ConexaoGarmevio.State = ConnectionState.Open Then ConexaoGarmevio.Close()
            End Try
            'Incluindo Cadastro do Cliente
            'Verificando o Código IBGE do Município

            mensagens.Text = mensagens.Text & Now & " - Verificando Código IBGE. " & vbNewLine
            MeuLog.log(Now & " - Verificando Código IBGE. ", App_Path() & "Pedidositelog.dat")

            ' Municipality codes are read through a separate connection, ConexaoIbge, and the city
            ' name passes through SubstituiAcentos before the match. When no row matches, or the
            ' lookup fails, code 0 is stored with the address and an e-mail is sent, but the import
            ' goes on.
            MySql = " select * from Ibge where nomemunic=? and estado =?"
            cmd = New OleDbCommand(MySql, ConexaoIbge)
            ' Only the city goes through SubstituiAcentos; the state is just trimmed, so padding
            ' around the state code does not break the equality test.
            cmd.Parameters.AddWithValue("?", SubstituiAcentos(PedidoModel.ModelEndereço.Cidade) & "")
            cmd.Parameters.AddWithValue("?", Trim(PedidoModel.ModelEndereço.Estado))

            Try
                ' The reader is opened with CloseConnection as well, so closing MyDr in Finally
                ' also closes ConexaoIbge and the next lookup finds it closed.
                If ConexaoIbge.State = ConnectionState.Closed Then cmd.Connection.Open()
                cmd.CommandTimeout = 0
                MyDr = cmd.ExecuteReader(CommandBehavior.CloseConnection)

                If MyDr.Read Then
                    ' Only the first matching row is read; if the table holds more than one row
                    ' for the same name and state, the first one returned supplies the code.
                    ws_ibge = MyDr("munic")
                Else
                    ws_ibge = 0
                    EnviarEmail(" ", "Mivirio - Código IBGE Não Localizado Para o Pedido: " & PedidoModel.número, " ", " ", MailPriority.High, "", "")
                    mensagens.Text = mensagens.Text & Now & " - Código IBGE Não Localizado para o Pedido: " & PedidoModel.número & vbNewLine
                    MeuLog.log(Now & " - Código IBGE Não Localizado para o Pedido: " & PedidoModel.número, App_Path() & "Pedidositelog.dat")
                End If
                ' This progress line is written whether or not a code was found, so a logged "not
                ' found" is followed by it too.
                mensagens.Text = mensagens.Text & Now & " - Localizando Código Ibge do Cliente: " & ws_CódigoCliente & vbNewLine
                MeuLog.log(Now & " - Localizando Código Ibge do Cliente: " & ws_CódigoCliente, App_Path() & "Pedidositelog.dat")

            Catch ex As Exception
                EnviarEmail(" ", "Mivirio - Erro Durante Leitura do Código IBGE no Pedido: " & PedidoModel.número & ". " & Err.Description, " ", " ", MailPriority.High, "", "")
                mensagens.Text = mensagens.Text & Now & " - *** Erro Durante Leitura do Código IBGE. " & PedidoModel.número & " " & Err.Description & vbNewLine
                MeuLog.log(Now & " - *** Erro Durante Leitura do Código IBGE. " & PedidoModel.número & " " & Err.Description, App_Path() & "Pedidositelog.dat")
                ws_ibge = 0
            Finally
                If MyDr IsNot Nothing Then MyDr.Close()
                MyDr = Nothing
            End Try

            Try
                ' inicio cadastro de endereço               
                mensagens.Text = mensagens.Text & Now & " - Incluindo Endereço - Novo Cliente... " & vbNewLine
                MeuLog.log(Now & " - Incluindo Endereço - Novo Cliente... ", App_Path() & "Pedidositelog.dat")
                MySql = " insert into enderecos(codcli,codigo,descricao,rua,numero,complemento,bairro,cidade,cep,estado,codmunicípio) "
                ' The residential row gets the literal codigo 1 and description 'Residencial'; the
                ' update branch rewrites that same row.
                MySql = MySql & " values(" & ws_CódigoCliente & ",1,'Residencial',?,"
                MySql = MySql & "?,"
                MySql = MySql & "?,?,?,"
                MySql = MySql & "?,?,?)"

                cmd = New OleDbCommand(MySql, ConexaoGarmevio)
                ' Only the street is cut, by Mid, to its first 50 characters; the other
                ' residential fields go in at full length. Example: a 60-character street keeps
                ' characters 1 to 50.
                cmd.Parameters.AddWithValue("?", Mid(PedidoModel.ModelEndereço.Rua, 1, 50) & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelEndereço.Numero & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelEndereço.Complemento & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelEndereço.Bairro & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelEndereço.Cidade & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelEndereço.CEP & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelEndereço.Estado & "")
                ' ws_ibge holds the code just read for the residential city, or 0 when it was not
                ' found or the lookup failed, and is bound as text.
                cmd.Parameters.AddWithValue("?", ws_ibge & "")
                If ConexaoGarmevio.State = ConnectionState.Closed Then cmd.Connection.Open()
                cmd.CommandTimeout = 0
                cmd.ExecuteNonQuery()

            Catch ex As Exception
                ' Address failures are only shown and logged, without an e-mail, and the delivery
                ' address and phones are still attempted.
                mensagens.Text = mensagens.Text & Now & " - *** Erro Durante Inclusão do Endereço Residencial. " & Err.Description & vbNewLine
                MeuLog.log(Now & " - *** Erro Durante Inclusão do Endereço Residencial. " & Err.Description, App_Path() & "Pedidositelog.dat")
            Finally
                If ConexaoGarmevio.State = ConnectionState.Open Then ConexaoGarmevio.Close()
            End Try

            '********************************************************************************************************************
            'Cadastrar endereço de entrega
            '    endereço de entrega
            mensagens.Text = mensagens.Text & Now & " - Verificando Código IBGE. " & vbNewLine
            MeuLog.log(Now & " - Verificando Código IBGE. ", App_Path() & "Pedidositelog.dat")

            MySql = " select * from Ibge where nomemunic=? and estado =?"
            cmd = New OleDbCommand(MySql, ConexaoIbge)
            ' The delivery lookup reads the order's own delivery fields, not ModelEndereço, and
            ' overwrites ws_ibge, so the residential code is no longer available after this point.
            cmd.Parameters.AddWithValue("?", SubstituiAcentos(PedidoModel.CidadeEntrega) & "")
            cmd.Parameters.AddWithValue("?", Trim(PedidoModel.EstadoEntrega))
            Try
                If ConexaoIbge.State = ConnectionState.Closed Then cmd.Connection.Open()
                cmd.CommandTimeout = 0
                MyDr = cmd.ExecuteReader(CommandBehavior.CloseConnection)

                If MyDr.Read Then
                    ws_ibge = MyDr("munic")
                Else
                    ws_ibge = 0
                    EnviarEmail(" ", "Mivirio - Código IBGE Não Localizado Para o Pedido: " & PedidoModel.número, " ", " ", MailPriority.High, "", "")
                    mensagens.Text = mensagens.Text & Now & " - Código IBGE Não Localizado para o Pedido: " & PedidoModel.número & vbNewLine
                    MeuLog.log(Now & " - Código IBGE Não Localizado para o Pedido: " & PedidoModel.número, App_Path() & "Pedidositelog.dat")
                End If
                mensagens.Text = mensagens.Text & Now & " - Localizando Código Ibge do Cliente: " & ws_CódigoCliente & vbNewLine
                MeuLog.log(Now & " - Localizando Código Ibge do Cliente: " & ws_CódigoCliente, App_Path() & "Pedidositelog.dat")

            Catch ex As Exception
                EnviarEmail(" ", "Mivirio - Erro Durante Leitura do Código IBGE no Pedido: " & PedidoModel.número & ". " & Err.Description, " ", " ", MailPriority.High, "", "")
                mensagens.Text = mensagens.Text & Now & " - *** Erro Durante Leitura do Código IBGE. " & PedidoModel.número & " " & Err.Description & vbNewLine
                MeuLog.log(Now & " - *** Erro Durante Leitura do Código IBGE. " & PedidoModel.número & " " & Err.Description, App_Path() & "Pedidositelog.dat")
                ws_ibge = 0
            Finally
                If MyDr IsNot Nothing Then MyDr.Close()
                MyDr = Nothing
            End Try

            '**********************************************************************************
            Try
                'inicio cadastro de endereço               

                mensagens.Text = mensagens.Text & Now & " - Incluindo Endereço de Entrega - Novo Cliente... " & vbNewLine
                MeuLog.log(Now & " - Incluindo Endereço de Entrega - Novo Cliente... ", App_Path() & "Pedidositelog.dat")
                MySql = " insert into enderecos(codcli,codigo,descricao,rua,numero,complemento,bairro,cidade,cep,estado,codmunicípio) "
                ' The delivery row gets the literal codigo 2 and description 'Entrega'; the update
                ' branch finds it by codigo 2.
                MySql = MySql & " values(" & ws_CódigoCliente & ",2,'Entrega',?,"
                MySql = MySql & "?,"
                MySql = MySql & "?,?,?,"
                MySql = MySql & "?,?,?)"

                cmd = New OleDbCommand(MySql, ConexaoGarmevio)
                ' Here street, number and district are each cut to their first 50 characters,
                ' while complement, city, CEP and state are stored whole.
                cmd.Parameters.AddWithValue("?", Mid(PedidoModel.RuaEntrega, 1, 50) & "")
                cmd.Parameters.AddWithValue("?", Mid(PedidoModel.NumeroEntrega, 1, 50) & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.ComplementoEntrega & "")
                cmd.Parameters.AddWithValue("?", Mid(PedidoModel.BairroEntrega, 1, 50) & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.CidadeEntrega & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.CepEntrega & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.EstadoEntrega & "")
                cmd.Parameters.AddWithValue("?", ws_ibge & "")
                If ConexaoGarmevio.State = ConnectionState.Closed Then cmd.Connection.Open()
                cmd.CommandTimeout = 0
                cmd.ExecuteNonQuery()

            Catch ex As Exception
                mensagens.Text = mensagens.Text & Now & " - *** Erro Durante Inclusão do Endereço de Entrega. " & Err.Description & vbNewLine
                MeuLog.log(Now & " - *** Erro Durante Inclusão do Endereço de Entrega. " & Err.Description, App_Path() & "Pedidositelog.dat")
            Finally
                If ConexaoGarmevio.State = ConnectionState.Open Then ConexaoGarmevio.Close()
            End Try
            'Cadastrar endereço de entrega 
            ' **************************************************************************************************


            'inicio cadastro de telefone
            Try

                mensagens.Text = mensagens.Text & Now & " - Incluindo Telefone - Novo Cliente... " & vbNewLine
                MeuLog.log(Now & " - Incluindo Telefone - Novo Cliente... ", App_Path() & "Pedidositelog.dat")
                ' VB's <> treats Nothing as equal to "", so a missing or empty first phone means
                ' no telephone row with codigo 1 is created.
                If PedidoModel.Fone1 <> "" Then

                    MySql = " insert into telefones(codcli,codigo,descricao,telefone) values("
                    MySql = MySql & ws_CódigoCliente & ",'1','Residencial',?)"
                    cmd = New OleDbCommand(MySql, ConexaoGarmevio)
                    cmd.Parameters.AddWithValue("?", PedidoModel.Fone1)
                    If ConexaoGarmevio.State = ConnectionState.Closed Then cmd.Connection.Open()
                    cmd.CommandTimeout = 0
                    cmd.ExecuteNonQuery()
                End If
                'fim cadastro de telefone
            Catch ex As Exception
                mensagens.Text = mensagens.Text & Now & " - *** Erro Durante Inclusão do Telefone. " & Err.Description & vbNewLine
                MeuLog.log(Now & " - *** Erro Durante Inclusão do Telefone. " & Err.Description, App_Path() & "Pedidositelog.dat")
            Finally
                If ConexaoGarmevio.State = ConnectionState.Open Then ConexaoGarmevio.Close()
            End Try

            Try
                If PedidoModel.Fone2 <> "" Then
                    mensagens.Text = mensagens.Text & Now & " - Incluindo Telefone 2 - Novo Cliente... " & vbNewLine
                    MeuLog.log(Now & " - Incluindo Telefone 2 - Novo Cliente... ", App_Path() & "Pedidositelog.dat")
                    MySql = " insert into telefones(codcli,codigo,descricao,telefone) values("
                    MySql = MySql & ws_CódigoCliente & ",'2','Comercial',?)"
                    cmd = New OleDbCommand(MySql, ConexaoGarmevio)
                    ' The second phone is cut to its first 20 characters; a 25-character value
                    ' keeps characters 1 to 20. The first phone above is inserted whole.
                    cmd.Parameters.AddWithValue("?", Mid(PedidoModel.Fone2, 1, 20))
                    If ConexaoGarmevio.State = ConnectionState.Closed Then cmd.Connection.Open()
                    cmd.CommandTimeout = 0
                    cmd.ExecuteNonQuery()
                End If
                'fim cadastro de telefone 2
            Catch ex As Exception
                mensagens.Text = mensagens.Text & Now & " - *** Erro Durante Inclusão do Telefone 2. " & Err.Description & vbNewLine
                MeuLog.log(Now & " - *** Erro Durante Inclusão do Telefone 2. " & Err.Description, App_Path() & "Pedidositelog.dat")
            Finally
                If ConexaoGarmevio.State = ConnectionState.Open Then ConexaoGarmevio.Close()
            End Try
        Else
            ' The existing code is stored before any update runs, so the rest of the import has
            ' the customer code even if every update below fails.
            ws_CódigoCliente = _ModelCliente.CodigoCliente
            Try
                mensagens.Text = mensagens.Text & Now & " - Atualizando Cadastro Do Cliente: " & _ModelCliente.CodigoCliente & " - " & PedidoModel.ModelCliente.RazaoSocial & vbNewLine
                MeuLog.log(Now & " - Atualizando Cadastro Do Cliente: " & _ModelCliente.CodigoCliente & " - " & PedidoModel.ModelCliente.RazaoSocial, App_Path() & "Pedidositelog.dat")
                ' Only company name, e-mail, Alteração and UltCompra change; tax number,
                ' registration data and other stored fields keep their values. The two ? are bound
                ' in the order razaoSocial, then Email.
                MySql = " UPDATE Clientes SET razaoSocial =?,"
                ' The two dates are put into the statement text as the string form of Today, not
                ' bound, so only two parameters follow.
                MySql = MySql & "Alteração ='" & Today & "',UltCompra ='" & Today & "',Email =?"
                MySql = MySql & " where codigocliente = " & _ModelCliente.CodigoCliente
                cmd = New OleDbCommand(MySql, ConexaoGarmevio)
                cmd.Parameters.AddWithValue("?", UCase(PedidoModel.ModelCliente.RazaoSocial))
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelCliente.Email & "")
                ' These update steps open the connection without a State check; the Finally blocks
                ' that close ConexaoGarmevio after each step are what leave it closed for the next
                ' Open.
                cmd.Connection.Open()
                cmd.CommandTimeout = 0
                cmd.ExecuteNonQuery()

            Catch ex As Exception
                EnviarEmail(" ", "Mivirio - Erro Durante Atualização do Cliente no Pedido: " & PedidoModel.número & ". " & Err.Description & " " & MySql, " ", " ", MailPriority.High, "", "")
                mensagens.Text = mensagens.Text & Now & " - *** Erro Durante Atualização do Cliente. " & Err.Description & vbNewLine
                MeuLog.log(Now & " - *** Erro Durante Atualização do Cliente. " & Err.Description, App_Path() & "Pedidositelog.dat")
            Finally
                If ConexaoGarmevio.State = ConnectionState.Open Then ConexaoGarmevio.Close()
            End Try

            ' fim Cadastro
            ' inicio Endereco
            'Verificando o Código IBGE
            mensagens.Text = mensagens.Text & Now & " - Verificando Código IBGE. " & vbNewLine
            MeuLog.log(Now & " - Verificando Código IBGE. ", App_Path() & "Pedidositelog.dat")

            MySql = " select * from Ibge where nomemunic=? and estado =?"
            cmd = New OleDbCommand(MySql, ConexaoIbge)
            ' Same residential lookup as in the registration branch, with the same e-mail on a
            ' miss and 0 on failure.
            cmd.Parameters.AddWithValue("?", SubstituiAcentos(PedidoModel.ModelEndereço.Cidade) & "")
            cmd.Parameters.AddWithValue("?", Trim(PedidoModel.ModelEndereço.Estado))
            Try
                If ConexaoIbge.State = ConnectionState.Closed Then cmd.Connection.Open()
                cmd.CommandTimeout = 0
                MyDr = cmd.ExecuteReader(CommandBehavior.CloseConnection)

                If MyDr.Read Then
                    ws_ibge = MyDr("munic")
                Else
                    ws_ibge = 0
                    EnviarEmail(" ", "Mivirio - Código IBGE Não Localizado Para o Pedido: " & PedidoModel.número, " ", " ", MailPriority.High, "", "")
                    mensagens.Text = mensagens.Text & Now & " - Código IBGE Não Localizado para o Pedido: " & PedidoModel.número & vbNewLine
                    MeuLog.log(Now & " - Código IBGE Não Localizado para o Pedido: " & PedidoModel.número, App_Path() & "Pedidositelog.dat")

                End If
                mensagens.Text = mensagens.Text & Now & " - Localizando Código Ibge do Cliente: " & ws_CódigoCliente & vbNewLine
                MeuLog.log(Now & " - Localizando Código Ibge do Cliente: " & ws_CódigoCliente, App_Path() & "Pedidositelog.dat")

            Catch ex As Exception
                EnviarEmail(" ", "Mivirio - Erro Durante Leitura do Código IBGE no Pedido: " & PedidoModel.número & ". " & Err.Description, " ", " ", MailPriority.High, "", "")
                mensagens.Text = mensagens.Text & Now & " - *** Erro Durante Leitura do Código IBGE. " & PedidoModel.número & " " & Err.Description & vbNewLine
                MeuLog.log(Now & " - *** Erro Durante Leitura do Código IBGE. " & PedidoModel.número & " " & Err.Description, App_Path() & "Pedidositelog.dat")
                ws_ibge = 0
            Finally
                If MyDr IsNot Nothing Then MyDr.Close()
                MyDr = Nothing
            End Try

            'Fim localizar Código IBGE

            ' update codmunicípio
            Try
                'inicio Alterar Endereco                
                mensagens.Text = mensagens.Text & Now & " - Atualizando Endereço Do Cliente: " & _ModelCliente.CodigoCliente & " - " & PedidoModel.ModelCliente.RazaoSocial & vbNewLine
                MeuLog.log(Now & " - Atualizando Endereço Do Cliente: " & _ModelCliente.CodigoCliente & " - " & PedidoModel.ModelCliente.RazaoSocial, App_Path() & "Pedidositelog.dat")

                MySql = " update enderecos set Rua=?,numero=?,complemento=?"
                MySql = MySql & ",bairro=?,cidade=?,cep=?"
                MySql = MySql & ",estado=?,codmunicípio=?"
                ' Only the row with codigo 1 is rewritten; if the customer has no such row the
                ' UPDATE matches nothing, raises no error and creates no address.
                MySql = MySql & " where codcli = " & _ModelCliente.CodigoCliente & " and codigo =1 "
                cmd = New OleDbCommand(MySql, ConexaoGarmevio)
                cmd.Parameters.AddWithValue("?", Mid(PedidoModel.ModelEndereço.Rua, 1, 50) & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelEndereço.Numero & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelEndereço.Complemento & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelEndereço.Bairro & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelEndereço.Cidade & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelEndereço.CEP & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.ModelEndereço.Estado & "")
                ' The municipality code is rewritten together with the address, so a city that
                ' cannot be matched replaces any earlier code with 0.
                cmd.Parameters.AddWithValue("?", ws_ibge & "")
                cmd.Connection.Open()
                cmd.CommandTimeout = 0
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                mensagens.Text = mensagens.Text & Now & " - *** Erro Durante Atualização do Endereço. " & Err.Description & vbNewLine
                MeuLog.log(Now & " - *** Erro Durante Atualização do Endereço. " & Err.Description, App_Path() & "Pedidositelog.dat")
            Finally
                If ConexaoGarmevio.State = ConnectionState.Open Then ConexaoGarmevio.Close()
            End Try
            'fim Alterar endereço

            ' Endereço de Entrega

            'Cadastrar endereço de entrega 
            MySql = " select * from Ibge where nomemunic=? and estado =?"
            ' In this lookup a miss just stores 0, with no e-mail and no log line, and a failure
            ' is logged without Err.Description.
            cmd = New OleDbCommand(MySql, ConexaoIbge)
            cmd.Parameters.AddWithValue("?", SubstituiAcentos(PedidoModel.CidadeEntrega) & "")
            cmd.Parameters.AddWithValue("?", Trim(PedidoModel.EstadoEntrega))
            Try
                ' The previous reader was opened with CloseConnection, so ConexaoIbge is closed
                ' here and this unconditional Open does not hit an already open connection.
                cmd.Connection.Open()
                cmd.CommandTimeout = 0
                MyDr = cmd.ExecuteReader(CommandBehavior.CloseConnection)

                If MyDr.Read Then
                    ws_ibge = MyDr("munic")
                Else
                    ws_ibge = 0
                End If
                mensagens.Text = mensagens.Text & Now & " - Localizando Código Ibge do Cliente: " & ws_CódigoCliente & vbNewLine
                MeuLog.log(Now & " - Localizando Código Ibge do Cliente: " & ws_CódigoCliente, App_Path() & "Pedidositelog.dat")

            Catch ex As Exception
                mensagens.Text = mensagens.Text & Now & " - *** Erro Durante Localização Código Ibge do Cliente: " & ws_CódigoCliente & vbNewLine
                MeuLog.log(Now & " - *** Erro Durante Localização Código Ibge do Cliente: " & ws_CódigoCliente, App_Path() & "Pedidositelog.dat")
                ws_ibge = 0

            Finally
                If MyDr IsNot Nothing Then MyDr.Close()
                MyDr = Nothing
            End Try
            Try
                'inicio Alterar Endereco entrega                

                MySql = " update enderecos set Rua=?,numero=?,complemento=?"
                MySql = MySql & ",bairro=?,cidade=?,cep=?"
                MySql = MySql & ",estado=?,CodMunicípio=? "
                ' Only the delivery row with codigo 2 is rewritten; a customer without one keeps
                ' no delivery address after this step.
                MySql = MySql & " where codcli = " & _ModelCliente.CodigoCliente & " and codigo =2 "
                cmd = New OleDbCommand(MySql, ConexaoGarmevio)
                cmd.Parameters.AddWithValue("?", Mid(PedidoModel.RuaEntrega, 1, 50) & "")
                ' Unlike the delivery insert, only the street is cut to 50 characters here; number
                ' and district are written whole.
                cmd.Parameters.AddWithValue("?", PedidoModel.NumeroEntrega & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.ComplementoEntrega & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.BairroEntrega & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.CidadeEntrega & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.CepEntrega & "")
                cmd.Parameters.AddWithValue("?", PedidoModel.EstadoEntrega & "")
                cmd.Parameters.AddWithValue("?", ws_ibge & "")
                cmd.Connection.Open()
                cmd.CommandTimeout = 0
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                mensagens.Text = mensagens.Text & Now & " - *** Erro Durante Atualização do Endereço. " & Err.Description & vbNewLine
                MeuLog.log(Now & " - *** Erro Durante Atualização do Endereço. " & Err.Description, App_Path() & "Pedidositelog.dat")
            Finally
                If ConexaoGarmevio.State = ConnectionState.Open Then ConexaoGarmevio.Close()
            End Try
            'fim Alterar endereço de entrega
            ' end Endereço de Entrega
            'fim Alterar endereço

            'inicio Alterar telefone

            If PedidoModel.Fone1 <> "" Then
                Try

                    MySql = " UPDATE telefones SET telefone=? where codcli = " & _ModelCliente.CodigoCliente & " and codigo=1"
                    cmd = New OleDbCommand(MySql, ConexaoGarmevio)
                    cmd.Parameters.AddWithValue("?", PedidoModel.Fone1)
                    cmd.Connection.Open()
                    cmd.CommandTimeout = 0
                    cmd.ExecuteNonQuery()

                Catch ex As Exception
                    mensagens.Text = mensagens.Text & Now & " - *** Erro Durante Atualização do Telefone. " & Err.Description & vbNewLine
                    MeuLog.log(Now & " - *** Erro Durante Atualização do Telefone. " & Err.Description, App_Path() & "Pedidositelog.dat")
                Finally
                    If ConexaoGarmevio.State = ConnectionState.Open Then ConexaoGarmevio.Close()
                End Try
            End If
            'fim Alterar telefone
            ' inicio Alterar telefone 2
            If PedidoModel.Fone2 <> "" Then
                Try

                    MySql = " UPDATE telefones SET telefone=? where codcli = " & _ModelCliente.CodigoCliente & " and codigo=2"
                    cmd = New OleDbCommand(MySql, ConexaoGarmevio)
                    ' The second phone is written whole here, while the insert in the registration
                    ' branch keeps only its first 20 characters.
                    cmd.Parameters.AddWithValue("?", PedidoModel.Fone2)
                    cmd.Connection.Open()
                    cmd.CommandTimeout = 0
                    cmd.ExecuteNonQuery()

                Catch ex As Exception
                    mensagens.Text = mensagens.Text & Now & " - *** Erro Durante Atualização do Telefone. " & Err.Description & vbNewLine
                    MeuLog.log(Now & " - *** Erro Durante Atualização do Telefone. " & Err.Description, App_Path() & "Pedidositelog.dat")
                Finally
                    If ConexaoGarmevio.State = ConnectionState.Open Then ConexaoGarmevio.Close()
                End Try
            End If
            ' fim Alterar telefone 2
        End If
    End Sub


End Class
