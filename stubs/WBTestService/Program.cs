// Stand-in for the web service that receives scanned images: a SOAP 1.1 service "WBTest" on 127.0.0.1 with the
// operation RecebeImagem(string), which saves each Base64 image it receives to a folder.
// Usage: WBTestService.exe <port> <folder>. It serves its WSDL at http://127.0.0.1:<port>/WBTest.asmx?wsdl.
using System;
using System.IO;
using System.Net;
using System.Text;
using System.Xml.Linq;

namespace WBTestService
{
    public static class Program
    {
        const string Tns = "http://tempuri.org/";
        static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";

        public static void Main(string[] args)
        {
            string folder = Path.GetFullPath(args[1]);
            Directory.CreateDirectory(folder);
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + args[0] + "/");
            listener.Start();
            Console.WriteLine("WBTest listening on http://127.0.0.1:" + args[0] + "/WBTest.asmx, saving to " + folder);
            int count = 0;
            while (true)
            {
                var ctx = listener.GetContext();
                string body;
                int status = 200;
                try
                {
                    if (ctx.Request.HttpMethod == "GET")
                        body = Wsdl(ctx.Request.Url.GetLeftPart(UriPartial.Path));
                    else
                    {
                        XElement call;
                        using (var r = new StreamReader(ctx.Request.InputStream, Encoding.UTF8))
                            call = (XElement)XDocument.Load(r).Root.Element(Soap + "Body").FirstNode;
                        if (call.Name != XName.Get("RecebeImagem", Tns)) throw new InvalidOperationException("Unknown operation " + call.Name);
                        byte[] image = Convert.FromBase64String(((XElement)call.FirstNode).Value);
                        string file = Path.Combine(folder, "imagem_" + (++count) + ".tif");
                        File.WriteAllBytes(file, image);
                        Console.WriteLine("saved " + file + " (" + image.Length + " bytes)");
                        body = Envelope(new XElement(XName.Get("RecebeImagemResponse", Tns),
                            new XElement(XName.Get("RecebeImagemResult", Tns), Path.GetFileName(file))));
                    }
                }
                catch (Exception ex)
                {
                    status = 500;
                    body = Envelope(new XElement(Soap + "Fault", new XElement("faultcode", "soap:Server"), new XElement("faultstring", ex.Message)));
                }
                byte[] bytes = Encoding.UTF8.GetBytes(body);
                ctx.Response.StatusCode = status;
                ctx.Response.ContentType = "text/xml; charset=utf-8";
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
                ctx.Response.Close();
            }
        }

        static string Envelope(XElement content)
        {
            return new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", Soap), new XElement(Soap + "Body", content)).ToString();
        }

        static string Wsdl(string location)
        {
            return @"<?xml version=""1.0"" encoding=""utf-8""?>
<wsdl:definitions xmlns:wsdl=""http://schemas.xmlsoap.org/wsdl/"" xmlns:soap=""http://schemas.xmlsoap.org/wsdl/soap/""
    xmlns:s=""http://www.w3.org/2001/XMLSchema"" xmlns:tns=""" + Tns + @""" targetNamespace=""" + Tns + @""">
  <wsdl:types>
    <s:schema elementFormDefault=""qualified"" targetNamespace=""" + Tns + @""">
      <s:element name=""RecebeImagem""><s:complexType><s:sequence>
        <s:element minOccurs=""0"" maxOccurs=""1"" name=""imagem"" type=""s:string"" />
      </s:sequence></s:complexType></s:element>
      <s:element name=""RecebeImagemResponse""><s:complexType><s:sequence>
        <s:element minOccurs=""0"" maxOccurs=""1"" name=""RecebeImagemResult"" type=""s:string"" />
      </s:sequence></s:complexType></s:element>
    </s:schema>
  </wsdl:types>
  <wsdl:message name=""RecebeImagemSoapIn""><wsdl:part name=""parameters"" element=""tns:RecebeImagem"" /></wsdl:message>
  <wsdl:message name=""RecebeImagemSoapOut""><wsdl:part name=""parameters"" element=""tns:RecebeImagemResponse"" /></wsdl:message>
  <wsdl:portType name=""WBTestSoap"">
    <wsdl:operation name=""RecebeImagem"">
      <wsdl:input message=""tns:RecebeImagemSoapIn"" /><wsdl:output message=""tns:RecebeImagemSoapOut"" />
    </wsdl:operation>
  </wsdl:portType>
  <wsdl:binding name=""WBTestSoap"" type=""tns:WBTestSoap"">
    <soap:binding transport=""http://schemas.xmlsoap.org/soap/http"" />
    <wsdl:operation name=""RecebeImagem"">
      <soap:operation soapAction=""" + Tns + @"RecebeImagem"" style=""document"" />
      <wsdl:input><soap:body use=""literal"" /></wsdl:input><wsdl:output><soap:body use=""literal"" /></wsdl:output>
    </wsdl:operation>
  </wsdl:binding>
  <wsdl:service name=""WBTest"">
    <wsdl:port name=""WBTestSoap"" binding=""tns:WBTestSoap""><soap:address location=""" + location + @""" /></wsdl:port>
  </wsdl:service>
</wsdl:definitions>";
        }
    }
}
