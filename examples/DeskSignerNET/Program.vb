Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509

''' <summary>
''' Assina um PDF com clsAssinaturaPDF.AssinarPDF, usando o PFX indicado em XMLParametros (PFX e
''' PFX_PASS), e o verifica com clsVerificaPDF.VerificarPDF. O certificado de teste e o PDF são
''' feitos na hora numa pasta temporária.
''' </summary>
Module Program
    Sub Main()
        Dim pasta = Path.Combine(Path.GetTempPath(), "desksigner-exemplo")
        Directory.CreateDirectory(pasta)
        Dim pfx = Path.Combine(pasta, "assinante.pfx"), pdf = Path.Combine(pasta, "documento.pdf"), assinado = Path.Combine(pasta, "documento-assinado.pdf")
        File.Delete(assinado)

        Dim gerador As New RsaKeyPairGenerator
        gerador.Init(New KeyGenerationParameters(New SecureRandom, 2048))
        Dim chave = gerador.GenerateKeyPair()
        Dim nome As New X509Name("CN=Assinante Exemplo,O=Exemplo,C=BR")
        Dim gc As New X509V3CertificateGenerator
        gc.SetSerialNumber(BigInteger.ValueOf(DateTime.UtcNow.Ticks))
        gc.SetSubjectDN(nome)
        gc.SetIssuerDN(nome)
        gc.SetNotBefore(DateTime.UtcNow.AddDays(-1))
        gc.SetNotAfter(DateTime.UtcNow.AddYears(1))
        gc.SetPublicKey(chave.Public)
        gc.AddExtension(X509Extensions.KeyUsage, True, New KeyUsage(KeyUsage.DigitalSignature Or KeyUsage.NonRepudiation))
        Dim cert = gc.Generate(New Asn1SignatureFactory("SHA256WITHRSA", chave.Private))
        Dim p12 As Pkcs12Store = New Pkcs12StoreBuilder().Build()
        p12.SetKeyEntry("assinante", New AsymmetricKeyEntry(chave.Private), New X509CertificateEntry() {New X509CertificateEntry(cert)})
        Using f = File.Create(pfx)
            p12.Save(f, "1234".ToCharArray(), New SecureRandom)
        End Using
        ' VerificarPDF só aceita uma cadeia que chega a uma raiz confiável: o certificado entra como raiz no
        ' repositório ROOT de um DESKSIGNER_CERTSTORE próprio do exemplo.
        Environment.SetEnvironmentVariable("DESKSIGNER_CERTSTORE", Path.Combine(pasta, "certstore"))
        Dim raiz = Directory.CreateDirectory(Path.Combine(pasta, "certstore", "ROOT")).FullName
        File.WriteAllBytes(Path.Combine(raiz, BitConverter.ToString(DigestUtilities.CalculateDigest("SHA1", cert.GetEncoded())).Replace("-", "") & ".cer"), cert.GetEncoded())

        Using f = File.Create(pdf)
            Dim doc As New iTextSharp.text.Document()
            iTextSharp.text.pdf.PdfWriter.GetInstance(doc, f)
            doc.Open()
            doc.Add(New iTextSharp.text.Paragraph("Documento de exemplo"))
            doc.Close()
        End Using

        Dim XMLParametros = "<PARAMETROS><PFX>" & pfx & "</PFX><PFX_PASS>1234</PFX_PASS></PARAMETROS>"
        Console.WriteLine("AssinarPDF -> " & assinado)
        Console.WriteLine(New DeskSignerNET.clsAssinaturaPDF().AssinarPDF(pdf, assinado, "Exemplo de assinatura", "", XMLParametros))
        Console.WriteLine("VerificarPDF")
        Console.WriteLine(New DeskSignerNET.clsVerificaPDF().VerificarPDF(assinado))
    End Sub
End Module
