' Substituto do web service SOAP da loja (OctopusWs2, SOAP 1.1 RPC/encoded), que não se pode ter
' aqui: um programa de console que escuta num endereço desta máquina e atende getOrder e setPrice.
' Uso: mono loja.exe <prefixo, ex. http://127.0.0.1:18085/> <token> <pasta dos pedidos>
' getOrder devolve o arquivo <número>.xml da pasta (vazio quando não há); setPrice acrescenta
' "ref;price;priceGroup" a precos.txt na pasta e responde true. Outro token recebe um soap:Fault.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml

Module Loja

    Private Const Soap As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Private token As String
    Private pasta As String

    Sub Main(ByVal args As String())
        token = args(1)
        pasta = args(2)
        Dim ouvinte As New HttpListener
        ouvinte.Prefixes.Add(args(0))
        ouvinte.Start()
        Console.WriteLine("Loja ouvindo em " & args(0))
        While True
            Atender(ouvinte.GetContext())
        End While
    End Sub

    Private Sub Atender(ByVal contexto As HttpListenerContext)
        Dim chamada As XmlElement = Nothing
        Try
            Dim pedido As New XmlDocument
            pedido.Load(contexto.Request.InputStream)
            chamada = CType(pedido.GetElementsByTagName("Body", Soap)(0).SelectSingleNode("*"), XmlElement)
            If Parametro(chamada, "token") <> token Then
                Responder(contexto, 500, chamada, Nothing, Nothing, "Token inválido.")
                Exit Sub
            End If
            Select Case chamada.LocalName
                Case "getOrder"
                    Dim arquivo As String = Path.Combine(pasta, CInt(Parametro(chamada, "ref")) & ".xml")
                    Responder(contexto, 200, chamada, "xsd:string", If(File.Exists(arquivo), File.ReadAllText(arquivo), ""), Nothing)
                Case "setPrice"
                    File.AppendAllText(Path.Combine(pasta, "precos.txt"), Parametro(chamada, "ref") & ";" & Parametro(chamada, "price") & ";" & Parametro(chamada, "priceGroup") & Environment.NewLine)
                    Responder(contexto, 200, chamada, "xsd:boolean", "true", Nothing)
                Case Else
                    Responder(contexto, 500, chamada, Nothing, Nothing, "Operação não atendida: " & chamada.LocalName)
            End Select
        Catch ex As Exception
            Responder(contexto, 500, chamada, Nothing, Nothing, ex.Message)
        End Try
    End Sub

    Private Function Parametro(ByVal chamada As XmlElement, ByVal nome As String) As String
        Dim no As XmlNode = chamada.SelectSingleNode("*[local-name()='" & nome & "']")
        Return If(no Is Nothing, "", no.InnerText)
    End Function

    ''' <summary>
    ''' A resposta da operação (&lt;operação&gt;Response com Result) ou, com falha, um soap:Fault.
    ''' </summary>
    Private Sub Responder(ByVal contexto As HttpListenerContext, ByVal status As Integer, ByVal chamada As XmlElement, ByVal tipo As String, ByVal resultado As String, ByVal falha As String)
        Dim corpo As New MemoryStream
        Using escritor As XmlWriter = XmlWriter.Create(corpo, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False)})
            escritor.WriteStartElement("soap", "Envelope", Soap)
            escritor.WriteAttributeString("xmlns", "xsi", Nothing, "http://www.w3.org/2001/XMLSchema-instance")
            escritor.WriteAttributeString("xmlns", "xsd", Nothing, "http://www.w3.org/2001/XMLSchema")
            escritor.WriteStartElement("Body", Soap)
            If falha Is Nothing Then
                escritor.WriteAttributeString("encodingStyle", Soap, "http://schemas.xmlsoap.org/soap/encoding/")
                escritor.WriteStartElement("q1", chamada.LocalName & "Response", chamada.NamespaceURI)
                escritor.WriteStartElement("Result")
                escritor.WriteAttributeString("type", "http://www.w3.org/2001/XMLSchema-instance", tipo)
                escritor.WriteString(resultado)
                escritor.WriteEndElement()
                escritor.WriteEndElement()
            Else
                escritor.WriteStartElement("Fault", Soap)
                escritor.WriteElementString("faultcode", "soap:Client")
                escritor.WriteElementString("faultstring", falha)
                escritor.WriteEndElement()
            End If
            escritor.WriteEndElement()
            escritor.WriteEndElement()
        End Using
        contexto.Response.StatusCode = status
        contexto.Response.ContentType = "text/xml; charset=utf-8"
        contexto.Response.OutputStream.Write(corpo.ToArray(), 0, CInt(corpo.Length))
        contexto.Response.Close()
    End Sub

End Module
