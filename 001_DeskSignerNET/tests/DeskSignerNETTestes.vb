Imports System.Text
Imports DeskSignerNET.PRIRAVIK

''' <summary>
''' Os trabalhos de DeskSignerNET. Os métodos públicos que pedem licença são testados a partir do
''' código que rodam depois da verificação (Geral, Certificados); SemLicenca mostra a recusa.
''' </summary>
Public Class DeskSignerNETTestes
    Private Const Params As String = "<PARAMETROS><DETACHED>NAO</DETACHED><HASH_OID>2.16.840.1.101.3.4.2.1</HASH_OID></PARAMETROS>"
    Private Const ParamsMIME As String = "<PARAMETROS><DETACHED>NAO</DETACHED><CODIFICAR_CONTEUDO_MIME>SIM</CODIFICAR_CONTEUDO_MIME><HASH_OID>2.16.840.1.101.3.4.2.1</HASH_OID></PARAMETROS>"
    Private Const ParamsDist As String = "<DADOS><SignaturePolicyIdentifier Incluir=""NAO"" Assinar=""NAO""><OID>2.16.76.1.7.1.1.1</OID></SignaturePolicyIdentifier>" &
        "<CommitmentTypeIndication Incluir=""NAO"" Assinar=""NAO""><OID>1.2.840.113549.1.9.16.6.1</OID></CommitmentTypeIndication>" &
        "<SignerLocation Incluir=""NAO"" Assinar=""NAO""><LOCALIDADE>Brasilia</LOCALIDADE><PAIS>BR</PAIS></SignerLocation>" &
        "<NOME_ARQUIVO_ASSINADO>texto.txt</NOME_ARQUIVO_ASSINADO><DETACHED>NAO</DETACHED><CODIFICAR_CONTEUDO_MIME>NAO</CODIFICAR_CONTEUDO_MIME>" &
        "<HASH_OID>2.16.840.1.101.3.4.2.1</HASH_OID><DESCRICAO_ASSINATURA>Distribuida</DESCRICAO_ASSINATURA></DADOS>"

    Private Shared Function Conteudo(texto As String) As MemoryStream
        Return New MemoryStream(Encoding.ASCII.GetBytes(texto))
    End Function

    Private Shared Function Pacote(saida As String) As Byte()
        Return Convert.FromBase64String(Valor(saida, "//ASSINATURA/@StringAssinada"))
    End Function

    Private Shared Function Verificar(cms As Byte()) As String
        Return New clsVerifica().Verificar(cms, Params)
    End Function

    <Fact>
    Sub AssinarArquivoETexto_PacoteTrazDescricaoENome()
        Dim arquivo = Path.Combine(Pasta, "contrato.txt")
        File.WriteAllText(arquivo, "Contrato de teste")
        Dim saida As String
        Using s = File.OpenRead(arquivo)
            saida = Geral.AssinarGERAL(s, "Aprovo o contrato", Thumb, Params, arquivo, Nothing, 1, Nothing)
        End Using
        Assert.Equal("0", Codigo(saida))
        Dim verif = Verificar(Pacote(saida))
        Assert.Equal("VALIDA", Valor(verif, "//ASSINATURA"))
        Assert.EndsWith("Aprovo o contrato", Valor(verif, "//CERTIFICADOS_SIGNER_DADO/@DESCRICAO"))
        Assert.Equal(arquivo, Valor(verif, "//CERTIFICADOS_SIGNER_DADO/@CAMINHOARQUIVOORIGINAL"))

        verif = Verificar(Pacote(Geral.AssinarGERAL(Conteudo("Texto de teste"), "", Thumb, Params, Nothing, Nothing, 1, Nothing)))
        Assert.Equal("Texto de teste", Encoding.ASCII.GetString(Convert.FromBase64String(Valor(verif, "//TEXTO_ASSINADOB64"))))
    End Sub

    <Fact>
    Sub GerarAssinatura_PacoteValido()
        Dim cms = New clsAssinatura().GerarAssinatura("Declaração", Thumb, False, False, "")
        Assert.NotNull(cms)
        Dim verif = Verificar(cms)
        Assert.Equal("VALIDA", Valor(verif, "//ASSINATURA"))
        Assert.Equal("Declaração", Encoding.UTF8.GetString(Convert.FromBase64String(Valor(verif, "//TEXTO_ASSINADOB64"))))
    End Sub

    Private Shared Function CompletarDistribuido(pre As String) As String
        Dim a As New clsAssinatura
        Dim assinatura = a.Assinardistribuido_EntradaIDCertificado(Thumb, Valor(pre, "//solicitacaoAssinaturaB64"))
        Dim cms = Valor(a.MontarPacoteAssinadoDistribuido_EntradaStringB64(Valor(pre, "//preAssinaturaB64"), Valor(assinatura, "//assinaturaDistribuidaB64"), CInt(Valor(pre, "//indiceAssinatura"))), "//pacoteAssinado")
        ' Montado num arquivo que já existe e é maior, o pacote é o mesmo.
        Dim arquivo = Path.Combine(Pasta, "distribuido.p7s")
        File.WriteAllBytes(arquivo, New Byte(99999) {})
        Call New clsPRIRAVIK().MontarPacoteAssinadoDistribuido_EntradaStringB64_SaidaArquivo(Valor(pre, "//preAssinaturaB64"), Valor(assinatura, "//assinaturaDistribuidaB64"), CInt(Valor(pre, "//indiceAssinatura")), arquivo)
        Assert.Equal(cms, Convert.ToBase64String(File.ReadAllBytes(arquivo)))
        Return cms
    End Function

    <Fact>
    Sub Distribuido_TresPassosECoAssinatura()
        Dim cms = CompletarDistribuido(New clsAssinatura().PreAssinarDistribuido_EntradaTextoB64("Texto distribuido", ParamsDist))
        Assert.Equal("VALIDA", Valor(Verificar(Convert.FromBase64String(cms)), "//ASSINATURA"))

        cms = CompletarDistribuido(New clsCOAssinatura().PreCOAssinarDistribuido_EntradaTextoB64("Texto distribuido", cms, ParamsDist))
        Dim verif = Verificar(Convert.FromBase64String(cms))
        Assert.Equal("VALIDA", Valor(verif, "//ASSINATURA"))
        Assert.Equal("2", Valor(verif, "//CERTIFICADOS_SIGNER/@QtdeRegistros"))
    End Sub

    <Fact>
    Sub AssinarHash_PacoteLevaOHash()
        Dim hash = Security.Cryptography.SHA256.Create().ComputeHash(Encoding.ASCII.GetBytes("Documento"))
        Dim saida = Geral.AssinarGERAL(Nothing, "Hash", Thumb, Params, Nothing, Nothing, 1, hash)
        Assert.Equal(BitConverter.ToString(hash).Replace("-", ""), Valor(Verificar(Pacote(saida)), "//ASSINATURA/@HashDocumento"), ignoreCase:=True)
    End Sub

    <Fact>
    Sub AssinarMIME_HashDoConteudoDecodificado()
        Dim sha256 = Function(t As String) BitConverter.ToString(Security.Cryptography.SHA256.Create().ComputeHash(Encoding.ASCII.GetBytes(t))).Replace("-", "")
        Dim verif = Verificar(Pacote(Geral.AssinarGERAL(Conteudo("Documento MIME"), "", Thumb, ParamsMIME, "doc.txt", Nothing, 1, Nothing)))
        Assert.Equal(sha256("Documento MIME"), Valor(verif, "//ASSINATURA/@HashDocumento"), ignoreCase:=True)

        ' Uma segunda assinatura MIME pelo mesmo clsPRIRAVIK cobre só o novo conteúdo.
        Dim cadeia As SBX509.TElX509CertificateChain = Nothing
        Dim cert = Certificados.RetornaCertificadoPessoal(Thumb, cadeia)
        Dim o As New clsPRIRAVIK With {.intHashAlg = SBConstants.SB_ALGORITHM_DGST_SHA256, .NomeArquivoAssinado = "doc.txt",
            .SignaturePolicyIdentifier = Nothing, .CommitmentTypeIndication = Nothing, .SignerLocation = Nothing}
        For Each texto In {"Primeiro documento, o mais longo", "Segundo"}
            o.Conteudo = Conteudo(texto)
            o.Assinar(cert, Nothing, True, "text/plain", Nothing)
        Next
        Assert.Equal(sha256("Segundo"), Valor(Verificar(o.ConteudoAssinado), "//ASSINATURA/@HashDocumento"), ignoreCase:=True)
    End Sub

    <Fact>
    Sub CoAssinar_SegundoAssinanteValido()
        Dim primeira = Pacote(Geral.AssinarGERAL(Conteudo("Documento"), "", Thumb, Params, Nothing, Nothing, 1, Nothing))
        Dim verif = Verificar(Pacote(Geral.AssinarGERAL(Nothing, "Co-assinatura", Thumb, Params, "", New MemoryStream(primeira), 1, Nothing)))
        Assert.Equal("VALIDA", Valor(verif, "//ASSINATURA"))
        Assert.Equal("2", Valor(verif, "//CERTIFICADOS_SIGNER/@QtdeRegistros"))

        ' Com o conteúdo: um pacote destacado só com o documento que assina; em MIME, o pacote anexado segue
        ' válido e um pacote alterado não é co-assinado.
        Dim destacado = "<PARAMETROS><DETACHED>SIM</DETACHED></PARAMETROS>"
        primeira = Pacote(Geral.AssinarGERAL(Conteudo("Documento"), "", Thumb, destacado, Nothing, Nothing, 1, Nothing))
        Assert.Equal("0", Codigo(Geral.AssinarGERAL(Conteudo("Documento"), "", Thumb, destacado, "", New MemoryStream(primeira), 1, Nothing)))
        Assert.Equal("55", Codigo(Geral.AssinarGERAL(Conteudo("Documento alterado"), "", Thumb, destacado, "", New MemoryStream(primeira), 1, Nothing)))
        primeira = Pacote(Geral.AssinarGERAL(Conteudo("Documento"), "", Thumb, ParamsMIME, "doc.txt", Nothing, 1, Nothing))
        verif = Verificar(Pacote(Geral.AssinarGERAL(Conteudo("Documento"), "", Thumb, ParamsMIME, "doc.txt", New MemoryStream(primeira), 1, Nothing)))
        Assert.Equal("2", Valor(verif, "//CERTIFICADOS_SIGNER/@QtdeRegistros"))
        Dim latin1 = Encoding.GetEncoding(28591)
        Dim alterada = latin1.GetBytes(latin1.GetString(primeira).Replace("DESKSIGNER", "DESKSIGNEX"))
        Assert.Equal("55", Codigo(Geral.AssinarGERAL(Conteudo("Documento"), "", Thumb, ParamsMIME, "doc.txt", New MemoryStream(alterada), 1, Nothing)))
    End Sub

    <Fact>
    Sub AcumularPacotes_ArquivoFaltandoLancaErro()
        Dim primeiro = Path.Combine(Pasta, "primeiro.p7s"), acumulado = Path.Combine(Pasta, "acumulado.p7s")
        File.WriteAllBytes(primeiro, Pacote(Geral.AssinarGERAL(Conteudo("Documento"), "", Thumb, Params, Nothing, Nothing, 1, Nothing)))
        Assert.Throws(Of FileNotFoundException)(Sub() Geral.AcumularPacoteAssinadoGERAL(New List(Of String) From {primeiro, Path.Combine(Pasta, "nao-existe.p7s")}, acumulado))
        Assert.False(File.Exists(acumulado))
    End Sub

    <Fact>
    Sub VerificarAssinaturaDocumento_OriginalEAlterado()
        Dim cms = Pacote(Geral.AssinarGERAL(Conteudo("Documento original"), "", Thumb, "<PARAMETROS><DETACHED>SIM</DETACHED></PARAMETROS>", Nothing, Nothing, 1, Nothing))
        Dim x As New clsXMLSaida, r As String = Nothing
        Geral.VerificarGeral(New MemoryStream(cms), x, Conteudo("Documento original"), False)
        x.RetornaXMLSaida(r)
        Assert.Equal("VALIDA", Valor(r, "//ASSINATURA"))
        Dim ex = Assert.Throws(Of QSException)(Sub() Geral.VerificarGeral(New MemoryStream(cms), New clsXMLSaida, Conteudo("Documento alterado"), False))
        Assert.Equal(ERRO_ASSINATURA_INVALIDA, ex.CodErro)
    End Sub

    <Fact>
    Sub VerificarKeyUsage_AssinaturaDigital()
        Dim v As New clsVerifica
        Assert.Equal("0", Codigo(v.VerificarKeyUsage(CertB64)))
        Assert.Equal("61", Codigo(v.VerificarKeyUsage(CertACB64)))
    End Sub

    <Fact>
    Sub PDF_AssinarEVerificar()
        Dim assinado = Path.Combine(Pasta, "assinado.pdf")
        Assert.Equal("0", Codigo(New clsAssinaturaPDF().AssinarPDF(Pdf, assinado, "Aprovado", "", ParamsPFX(Pfx))))
        Dim v As New clsVerificaPDF
        ' A AC de teste só é confiável depois de entrar no repositório ROOT.
        Assert.Equal("55", Codigo(v.VerificarPDF(assinado)))
        Dim raiz = Directory.CreateDirectory(Path.Combine(Pasta, "certstore", "ROOT")).FullName
        File.WriteAllBytes(Path.Combine(raiz, ThumbAC & ".cer"), Convert.FromBase64String(CertACB64))
        Assert.Equal("VALIDA", Valor(v.VerificarPDF(assinado), "//ASSINATURA"))

        Dim saida = New clsAssinaturaPDF().AssinarPDFB64(Convert.ToBase64String(File.ReadAllBytes(Pdf)), "Aprovado B64", "", ParamsPFX(Pfx))
        Dim verif = v.VerificarPDFB64(Valor(saida, "//ArquivoPDFSaidaB64"))
        Assert.Equal("VALIDA", Valor(verif, "//ASSINATURA"))
        Assert.Equal("Aprovado B64", Valor(verif, "//CERTIFICADOS_SIGNER_DADO/@DESCRICAO"))
    End Sub

    <Fact>
    Sub Certificados_ListarExportarImportar()
        Dim pessoais = Certificados.RetornarTodosCertificados("MY")
        Dim ids As New List(Of String)
        For i = 0 To pessoais.Count - 1
            Dim dados As New Dictionary(Of String, String)
            Geral.RetornarDadosCertificado(pessoais.Certificates(i), dados, "", Nothing)
            ids.Add(UCase(dados("IDCERTIFICADO")))
        Next
        Dim esperados As New List(Of String) From {Thumb, ThumbAC}
        esperados.Sort() : ids.Sort()
        Assert.Equal(esperados, ids)

        Dim cadeia As SBX509.TElX509CertificateChain = Nothing
        Dim exportado = Certificados.RetornaCertificadoPessoal(Thumb, cadeia)
        Assert.Equal(CertB64, Convert.ToBase64String(exportado.CertificateBinary))
        Assert.True(cadeia.Complete)

        ' ImportarCertificado, depois da licença: carrega o Base64 e grava no repositório pedido.
        Dim importado As New SBX509.TElX509Certificate
        importado.LoadFromBuffer(Convert.FromBase64String(CertACB64))
        Certificados.RetornarTodosCertificados("AddressBook").Add(importado, False)
        Dim terceiros = Certificados.RetornarTodosCertificados("AddressBook")
        Assert.Equal(1, terceiros.Count)
        Dim dadosAC As New Dictionary(Of String, String)
        Geral.RetornarDadosCertificado(terceiros.Certificates(0), dadosAC, "", Nothing)
        Assert.Equal(ThumbAC, dadosAC("IDCERTIFICADO"), ignoreCase:=True)
    End Sub

    <Fact>
    Sub LerTAGsVALOR_VerdadeiroQuandoLeu()
        Dim x As New clsXMLParam, um As New Dictionary(Of String, String), todos As New List(Of KeyValuePair(Of String, String))
        x.IniciaXMLReader("<XMLParam><MULTIPART_CARIMBO_TEMPO><hash>***QSHASH***</hash></MULTIPART_CARIMBO_TEMPO></XMLParam>")
        Assert.True(x.LerTAGsVALOR("MULTIPART_CARIMBO_TEMPO", um))
        Assert.True(x.LerTodasTAGsVALOR("MULTIPART_CARIMBO_TEMPO", todos))
        Assert.False(x.LerTAGsVALOR("RevocationRef", um))
    End Sub

    <Fact>
    Sub OrdenarCertificadosPorTamanho_MaiorPrimeiro()
        Dim ac As New SBX509.TElX509Certificate, pessoal As New SBX509.TElX509Certificate
        ac.LoadFromBuffer(Convert.FromBase64String(CertACB64)) : pessoal.LoadFromBuffer(Convert.FromBase64String(CertB64))
        Dim maior = If(ac.CertificateBinary.Length > pessoal.CertificateBinary.Length, ac, pessoal), menor = If(maior Is ac, pessoal, ac)
        Dim c As New qsSORT_tamanho_Certificado
        Assert.True(c.Compare(maior, menor) < 0)
        Assert.True(c.Compare(menor, maior) > 0)
    End Sub

    <Fact>
    Sub VerificarCertificado_RaizNaoConfiavel()
        Dim status As SBX509.TSBCertificateValidity, razao As Integer, cod As String = Nothing, msg As String = Nothing
        Dim cadeia As SBX509.TElX509CertificateChain = Nothing
        Certificados.ValidarCertificado(Certificados.RetornaCertificadoPessoal(Thumb, cadeia), False, False, status, razao)
        Certificados.RetornarREASON(razao, cod, msg)
        Assert.Equal(SBX509.TSBCertificateValidity.cvChainUnvalidated, status)
        Assert.Equal(CStr(ERRO_CHAIN_CERT_TRUST_IS_UNTRUSTED_ROOT), cod)
    End Sub

    <Fact>
    Sub EscolherCertificado_DevolveOEscolhido()
        Dim id As String = Nothing, cert As SBX509.TElX509Certificate = Nothing, cadeia As New SBX509.TElX509CertificateChain
        Dim tela As New Threading.Thread(
            Sub()
                Dim relogio As New Windows.Forms.Timer With {.Interval = 200}
                AddHandler relogio.Tick,
                    Sub()
                        For Each f In Windows.Forms.Application.OpenForms
                            If TypeOf f Is frmEscolherCertificado Then relogio.Stop() : CType(f, frmEscolherCertificado).btnOK.PerformClick() : Exit For
                        Next
                    End Sub
                relogio.Start()
                Geral.RetornaTELAEscolheCertificado(id, cert, cadeia, False)
            End Sub)
        tela.SetApartmentState(Threading.ApartmentState.STA)
        tela.Start()
        Assert.True(tela.Join(60000))
        Assert.Equal(Thumb, id)
        Assert.Equal(CertB64, Convert.ToBase64String(cert.CertificateBinary))
    End Sub

    <Fact>
    Sub SemLicenca_Recusa9999()
        Dim a As New clsAssinatura With {.Autorizacao = "sem licenca"}
        Assert.Equal("9999", Codigo(a.AssinarString("Texto", Thumb, Params)))
    End Sub

    <Fact>
    Sub ArquivoInexistente_Erro9()
        Assert.Equal("9", Codigo(New clsAssinaturaPDF().AssinarPDF(Path.Combine(Pasta, "nao-existe.pdf"), Path.Combine(Pasta, "saida.pdf"), "", "", ParamsPFX(Pfx))))
    End Sub

    <Fact>
    Sub Base64Invalido_Erro62()
        Assert.Equal("62", Codigo(New clsVerificaPDF().VerificarPDFB64("isto não é base64")))
    End Sub

    <Fact>
    Sub AssinarGERAL_HashInvalidoCertificadoVencidoESemChave()
        Assert.Equal("65", Codigo(Geral.AssinarGERAL(Conteudo("x"), "", "", ParamsPFX(Pfx, "<HASH_OID>1.2.3.4</HASH_OID>"), Nothing, Nothing, 1, Nothing)))
        Assert.Equal("54", Codigo(Geral.AssinarGERAL(Conteudo("x"), "", "", ParamsPFX(PfxVencido), Nothing, Nothing, 1, Nothing)))
        Assert.Equal("49", Codigo(Geral.AssinarGERAL(Conteudo("x"), "", ThumbAC, "<PARAMETROS/>", Nothing, Nothing, 0, Nothing)))
    End Sub

    <Fact>
    Sub PDFNaoAssinado_Erro68()
        Assert.Equal("68", Codigo(New clsVerificaPDF().VerificarPDF(Pdf)))
    End Sub
End Class
