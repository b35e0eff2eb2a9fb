Imports System.IO
Imports System.Net
Imports System.Xml

'Chama uma operação de um serviço web SOAP 1.1 a partir do WSDL publicado na url do serviço
Public Class WebServiceInvoker

    Private Const NsWsdl As String = "http://schemas.xmlsoap.org/wsdl/"
    Private Const NsSoap As String = "http://schemas.xmlsoap.org/wsdl/soap/"
    Private Const NsSchema As String = "http://www.w3.org/2001/XMLSchema"
    Private Const NsEnvelope As String = "http://schemas.xmlsoap.org/soap/envelope/"

    Private uriServico As Uri

    Public Sub New(ByVal serviceUri As Uri)
        uriServico = serviceUri
    End Sub

    'Lê o WSDL, envia os argumentos na ordem dos parâmetros do método e devolve o resultado convertido para T
    Public Function InvokeMethod(Of T)(ByVal serviceName As String, ByVal methodName As String, ByVal ParamArray args() As Object) As T

        Dim wsdl As New XmlDocument
        Dim ns As New XmlNamespaceManager(wsdl.NameTable)
        ns.AddNamespace("w", NsWsdl)
        ns.AddNamespace("soap", NsSoap)
        ns.AddNamespace("s", NsSchema)

        Using cliente As New WebClient
            wsdl.LoadXml(cliente.DownloadString(uriServico.GetLeftPart(UriPartial.Path) & "?wsdl"))
        End Using
        Dim tns As String = wsdl.DocumentElement.GetAttribute("targetNamespace")

        'Endereço do serviço e a ação SOAP do método, pelo binding da porta SOAP do serviço
        Dim porta As XmlElement = wsdl.SelectSingleNode(String.Format("/w:definitions/w:service[@name='{0}']/w:port[soap:address]", serviceName), ns)
        If porta Is Nothing Then Throw New ArgumentException(String.Format("Serviço {0} não encontrado no WSDL.", serviceName))
        Dim endereco As String = porta.SelectSingleNode("soap:address/@location", ns).Value
        Dim binding As String = porta.GetAttribute("binding").Split(":"c).Last()
        Dim operacao As XmlNode = wsdl.SelectSingleNode(String.Format("/w:definitions/w:binding[@name='{0}']/w:operation[@name='{1}']/soap:operation", binding, methodName), ns)
        If operacao Is Nothing Then Throw New ArgumentException(String.Format("Método {0} não encontrado no WSDL.", methodName))
        Dim parametros As XmlNodeList = wsdl.SelectNodes(String.Format("/w:definitions/w:types/s:schema/s:element[@name='{0}']//s:element/@name", methodName), ns)

        'Monta o envelope SOAP com um elemento por argumento
        Dim corpo As New MemoryStream
        Using xw As XmlWriter = XmlWriter.Create(corpo, New XmlWriterSettings With {.Encoding = New Text.UTF8Encoding(False)})
            xw.WriteStartElement("soap", "Envelope", NsEnvelope)
            xw.WriteStartElement("Body", NsEnvelope)
            xw.WriteStartElement(methodName, tns)
            For i As Integer = 0 To args.Length - 1
                xw.WriteElementString(parametros(i).Value, tns, Convert.ToString(args(i), Globalization.CultureInfo.InvariantCulture))
            Next
            xw.WriteEndDocument()
        End Using

        Dim resposta As New XmlDocument
        Using cliente As New WebClient
            cliente.Headers(HttpRequestHeader.ContentType) = "text/xml; charset=utf-8"
            cliente.Headers("SOAPAction") = """" & CType(operacao, XmlElement).GetAttribute("soapAction") & """"
            resposta.LoadXml(Text.Encoding.UTF8.GetString(cliente.UploadData(endereco, "POST", corpo.ToArray())))
        End Using

        'O resultado é o primeiro elemento dentro da resposta do método
        ns.AddNamespace("e", NsEnvelope)
        Dim resultado As XmlNode = resposta.SelectSingleNode("/e:Envelope/e:Body/*[1]/*[1]", ns)
        If resultado Is Nothing Then Return Nothing
        Return CType(Convert.ChangeType(resultado.InnerText, GetType(T), Globalization.CultureInfo.InvariantCulture), T)

    End Function

End Class
