Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509
Imports Org.BouncyCastle.X509.Extension

''' <summary>
''' Certificados de teste feitos na hora: uma AC, um certificado pessoal com chave no repositório
''' "MY" (DESKSIGNER_CERTSTORE numa pasta temporária), a AC sem chave em "MY", e dois PFX com senha
''' (um válido, um vencido). Também um PDF sem assinatura.
''' </summary>
Friend Module Apoio
    Public Const Senha As String = "1234"
    Public ReadOnly Pasta As String = Path.Combine(Path.GetTempPath(), "desksigner-testes-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Thumb, ThumbAC, CertB64, CertACB64, Pfx, PfxVencido, Pdf As String
    Private serial As Integer = 0

    Sub New()
        Dim store As String = Path.Combine(Pasta, "certstore")
        Environment.SetEnvironmentVariable("DESKSIGNER_CERTSTORE", store)
        Directory.CreateDirectory(Path.Combine(store, "MY"))
        Dim chaveAC = NovaChave(), chave = NovaChave()
        Dim ac = NovoCert("AC Teste", chaveAC.Public, Nothing, chaveAC.Private, True, 365)
        Dim pessoal = NovoCert("Assinante Teste", chave.Public, ac, chaveAC.Private, False, 365)
        Thumb = Digito(pessoal) : ThumbAC = Digito(ac)
        CertB64 = Convert.ToBase64String(pessoal.GetEncoded()) : CertACB64 = Convert.ToBase64String(ac.GetEncoded())
        GravarPfx(Path.Combine(store, "MY", Thumb & ".pfx"), pessoal, chave.Private, "")
        File.WriteAllBytes(Path.Combine(store, "MY", ThumbAC & ".cer"), ac.GetEncoded())
        Pfx = Path.Combine(Pasta, "pessoal.pfx") : GravarPfx(Pfx, pessoal, chave.Private, Senha)
        PfxVencido = Path.Combine(Pasta, "vencido.pfx")
        GravarPfx(PfxVencido, NovoCert("Vencido Teste", chave.Public, ac, chaveAC.Private, False, -1), chave.Private, Senha)
        Pdf = Path.Combine(Pasta, "documento.pdf")
        Using f = File.Create(Pdf)
            Dim doc As New iTextSharp.text.Document()
            iTextSharp.text.pdf.PdfWriter.GetInstance(doc, f)
            doc.Open() : doc.Add(New iTextSharp.text.Paragraph("Documento de teste")) : doc.Close()
        End Using
    End Sub

    Private Function NovaChave() As AsymmetricCipherKeyPair
        Dim g As New RsaKeyPairGenerator
        g.Init(New KeyGenerationParameters(New SecureRandom, 2048))
        Return g.GenerateKeyPair()
    End Function

    ''' <summary>dias negativos: vencido desde ontem.</summary>
    Private Function NovoCert(cn As String, chave As AsymmetricKeyParameter, emissor As X509Certificate, chaveEmissor As AsymmetricKeyParameter, ac As Boolean, dias As Integer) As X509Certificate
        Dim g As New X509V3CertificateGenerator
        serial += 1
        g.SetSerialNumber(BigInteger.ValueOf(DateTime.UtcNow.Ticks + serial))
        g.SetSubjectDN(New X509Name("CN=" & cn & ",O=Teste,C=BR"))
        g.SetIssuerDN(If(emissor Is Nothing, New X509Name("CN=" & cn & ",O=Teste,C=BR"), emissor.SubjectDN))
        g.SetNotBefore(DateTime.UtcNow.AddDays(If(dias < 0, -30, -1)))
        g.SetNotAfter(DateTime.UtcNow.AddDays(dias))
        g.SetPublicKey(chave)
        g.AddExtension(X509Extensions.SubjectKeyIdentifier, False, X509ExtensionUtilities.CreateSubjectKeyIdentifier(chave))
        g.AddExtension(X509Extensions.AuthorityKeyIdentifier, False, X509ExtensionUtilities.CreateAuthorityKeyIdentifier(If(emissor Is Nothing, chave, emissor.GetPublicKey())))
        g.AddExtension(X509Extensions.BasicConstraints, True, New BasicConstraints(ac))
        g.AddExtension(X509Extensions.KeyUsage, True, New KeyUsage(If(ac, KeyUsage.KeyCertSign Or KeyUsage.CrlSign, KeyUsage.DigitalSignature Or KeyUsage.NonRepudiation)))
        Return g.Generate(New Asn1SignatureFactory("SHA256WITHRSA", chaveEmissor))
    End Function

    Private Function Digito(cert As X509Certificate) As String
        Return BitConverter.ToString(DigestUtilities.CalculateDigest("SHA1", cert.GetEncoded())).Replace("-", "")
    End Function

    Private Sub GravarPfx(caminho As String, cert As X509Certificate, chave As AsymmetricKeyParameter, senhaPfx As String)
        Dim p As Pkcs12Store = New Pkcs12StoreBuilder().Build()
        p.SetKeyEntry("certificado", New AsymmetricKeyEntry(chave), New X509CertificateEntry() {New X509CertificateEntry(cert)})
        Using f = File.Create(caminho)
            p.Save(f, senhaPfx.ToCharArray(), New SecureRandom)
        End Using
    End Sub

    ''' <summary>Texto do nó ou atributo da resposta XML.</summary>
    Public Function Valor(xml As String, xpath As String) As String
        Dim d As New Xml.XmlDocument
        d.LoadXml(xml)
        Dim n = d.SelectSingleNode(xpath)
        Return If(n Is Nothing, Nothing, If(n.Value, n.InnerText))
    End Function

    Public Function Codigo(xml As String) As String
        Return Valor(xml, "//INFO/@CodErroAplicacao")
    End Function

    Public Function ParamsPFX(pfxPath As String, Optional extra As String = "") As String
        Return "<PARAMETROS><PFX>" & pfxPath & "</PFX><PFX_PASS>" & Senha & "</PFX_PASS>" & extra & "</PARAMETROS>"
    End Function
End Module
