Option Explicit On
Imports DeskSignerNET.PRIRAVIK
Imports System.IO

Imports SBX509
Imports SBCustomCertStorage
Imports SBHashFunction
Imports SBConstants
Imports SBPKCS7Utils
Imports SBUtils
Imports System.Text
Imports SBHTTPTSPClient
Imports SBHTTPSClient
Imports SBCMS

''' <summary>
''' COM-visible signing facade. Most public methods return an XML string: on success it is built by
''' clsXMLSaida or Geral.AssinarGERAL, and on error it comes from Geral.RetornaXMLErro instead of an
''' exception reaching the COM caller. GerarAssinatura is the one exception and returns raw bytes or
''' Nothing.
''' </summary>
<ComClass(clsAssinatura.ClassId, clsAssinatura.InterfaceId, clsAssinatura.EventsId)> Public Class clsAssinatura
    Implements IclsAssinatura

    ''' <summary>
    ''' Together with InterfaceId and EventsId, this identifies the class and its interfaces to COM
    ''' clients, so changing any of them breaks clients already registered against these values.
    ''' </summary>
    Public Const ClassId As String = "a2a1268d-ae0b-4353-a997-884a0ef42020"
    Public Const InterfaceId As String = "c022f565-4918-4dc4-9b1c-143134d0ad5b"
    Public Const EventsId As String = "d88af2ec-a8e5-44c7-aeec-beb3be71eb5a"

    ''' <summary>
    ''' Holds the license string written through Autorizacao. Assinar, AssinarCriptografar,
    ''' AssinarString and AssinarStringLogin pass it to Validacao.ValidarLicenca before doing
    ''' anything else, so callers must set Autorizacao first.
    ''' </summary>
    Private m_Licenca As String

    Public Property Autorizacao As String

        Get
            ' The getter always returns Nothing, so the stored license can be written but never
            ' read back through the property.
            Return Nothing
        End Get
        Set(value As String)
            ' The value is only stored here; it is checked later by each method that calls
            ' Validacao.ValidarLicenca.
            m_Licenca = value
        End Set

    End Property
    ''' <summary>
    ''' Accepts three kinds of input in CaminhoArquivo: an existing file path, Base64 content, or
    ''' plain text. It works out which one it has by trying each in turn and catching the failures.
    ''' File and Base64 inputs go to Geral.AssinarGERAL with signing mode 1, and plain text is
    ''' handed to AssinarString.
    ''' </summary>
    Public Function Assinar(CaminhoArquivo As String, Descricao As String, IDCertificadoPessoal As String, XMLParametros As String) As String Implements IclsAssinatura.Assinar

        ' Declared outside the Try so the Finally block can pass it to Geral.LiberarZerar even
        ' when an exception skips the Close call.
        Dim L_Stream As Stream = Nothing

        Try

            Validacao.ValidarLicenca(m_Licenca)

            Dim bytesConteudo() As Byte = Nothing
            Dim L_Stream_base64 As MemoryStream = Nothing

            ' If ValidarArquivoCaminho accepts the path, both locals stay Nothing. That is the
            ' signal the later If uses to open the input as a file.
            Try

                Log.TRACE("assinar - tentar arquivo")

                Validacao.ValidarArquivoCaminho(CaminhoArquivo, "CaminhoArquivo")

                Log.TRACE("assinar - ret arquivo")

                L_Stream_base64 = Nothing
                bytesConteudo = Nothing

            Catch ex As Exception

                ' Reached only when the path check failed. For example, "relatorio.pdf" that does
                ' not exist has the extension ".pdf" (length 4), so it returns the file-not-found
                ' error XML at once. "texto livre" has no extension, so it falls through to the
                ' Base64 attempt.
                Try

                    Try

                        'se nao conseguir ver se eh arquivo provavelmente e texto

                        Dim L_FileInfo As New FileInfo(CaminhoArquivo)

                        If Not IsNothing(L_FileInfo.Extension) Then

                            'eh arquivo

                            If L_FileInfo.Extension.Length > 0 Then

                                Return Geral.RetornaXMLErro(ERRO_ARQUIVO_NAO_EXISTE, ERRO_ARQUIVO_NAO_EXISTE_MSG & " - " + L_FileInfo.FullName)

                            End If

                        End If

                    Catch ex2 As Exception

                        ' FileInfo throws on strings that are not valid paths, such as some free
                        ' text. That failure is only logged, and the Base64 attempt still runs.
                        Log.TRACE("assinar - nao e arquivo")

                    End Try

                    Log.TRACE("assinar - tentar base 64")

                    ' This throws FormatException for anything that is not valid Base64. The
                    ' exception drops into the ex3 handler, which treats the input as plain text.
                    bytesConteudo = Convert.FromBase64String(CaminhoArquivo)

                    L_Stream_base64 = New MemoryStream(bytesConteudo)

                    Log.TRACE("assinar - ret base 64")

                    ' After a successful decode there is no real file, so Nothing is passed on as
                    ' the file path to Geral.AssinarGERAL.
                    CaminhoArquivo = Nothing

                Catch ex3 As Exception

                    L_Stream_base64 = Nothing
                    bytesConteudo = Nothing

                    Log.TRACE("assinar - assinar texto enviado")

                    ' Plain text is signed by AssinarString. That method validates the license
                    ' again and checks XMLParametros itself.
                    Return AssinarString(CaminhoArquivo, IDCertificadoPessoal, XMLParametros)

                End Try

            End Try

            ' XMLParametros is validated only after the input type is decided, so the plain-text
            ' branch above returns before reaching this check.
            Validacao.ValidarXMLString(XMLParametros, "XMLParametros")

            Geral.SetarLicencaELDOS()

            ' Both Nothing means the path check succeeded. On the Base64 branch a fresh
            ' MemoryStream is built from the decoded bytes, and L_Stream_base64 serves only as the
            ' marker.
            If IsNothing(L_Stream_base64) And IsNothing(bytesConteudo) Then
                Log.TRACE("assinar - arquivo")
                L_Stream = New FileStream(CaminhoArquivo, FileMode.Open, FileAccess.Read)
            Else
                Log.TRACE("assinar - base 64")
                L_Stream = New MemoryStream(bytesConteudo)
            End If

            ' Any failure here is rethrown as ERRO_ARQUIVO_INVALIDO, including the CanRead
            ' QSException and a failed Position assignment.
            Try
                L_Stream.Position = 0
                If Not L_Stream.CanRead Then Throw New QSException(ERRO_GENERICO, ERRO_GENERICO_MSG & " - Conteudo nao pode ser lido")
            Catch ex As Exception
                Throw New QSException(ERRO_ARQUIVO_INVALIDO, ERRO_ARQUIVO_INVALIDO_MSG & " - " + CaminhoArquivo)
            End Try

            Dim retorno As String

            'validações feitas
            retorno = Geral.AssinarGERAL(L_Stream, Descricao, IDCertificadoPessoal, XMLParametros, CaminhoArquivo, Nothing, 1, Nothing)
            L_Stream.Close()

            Return retorno

        Catch ex As QSException
            Log.EscreveLOG(ex.CodErro, ex.MsgErro, ex)
            Return Geral.RetornaXMLErro(ex)
        Catch ex As Exception
            Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Return Geral.RetornaXMLErro(ex)
        Finally
            Geral.LiberarZerar(L_Stream)
        End Try

    End Function

    ''' <summary>
    ''' Checks the license and sets the library license, then returns an XML built from MontarInfo
    ''' alone. The file, certificate and third-party arguments are not read.
    ''' </summary>
    Public Function AssinarCriptografar(CaminhoArquivo As String, Descricao As String, IDCertificadoPessoal As String, XMLTerceiros As String, XMLParametros As String) As String Implements IclsAssinatura.AssinarCriptografar

        Dim _XMLSaida As clsXMLSaida = Nothing

        Try

            Validacao.ValidarLicenca(m_Licenca)

            Geral.SetarLicencaELDOS()

            Dim _retorno As String = Nothing

            _XMLSaida = New clsXMLSaida
            _XMLSaida.MontarInfo()

            ' The XML is delivered through the _retorno argument rather than as a return value.
            _XMLSaida.RetornaXMLSaida(_retorno)

            Return _retorno

        Catch ex As QSException
            Log.EscreveLOG(ex.CodErro, ex.MsgErro, ex)
            Return Geral.RetornaXMLErro(ex)
        Catch ex As Exception
            Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Return Geral.RetornaXMLErro(ex)
        Finally
            Geral.LiberarZerar(_XMLSaida)
        End Try

    End Function

    ''' <summary>
    ''' Signs text instead of a file. The string is encoded as UTF-8 and signed from a memory stream
    ''' through Geral.AssinarGERAL with mode 1 and an empty description.
    ''' </summary>
    Public Function AssinarString(Conteudo As String, IDCertificadoPessoal As String, XMLParametros As String) As String Implements IclsAssinatura.AssinarString

        Dim L_Stream As MemoryStream = Nothing

        Try

            Validacao.ValidarLicenca(m_Licenca)

            Validacao.ValidarXMLString(XMLParametros, "XMLParametros")

            ' A null or empty Conteudo raises ArgumentNullException. That lands in the generic
            ' Exception handler, so the caller receives XML with the generic error code.
            If Conteudo Is Nothing Then Throw New ArgumentNullException("Parametro Conteudo nao pode ser nulo(a)")
            If Conteudo.Length <= 0 Then Throw New ArgumentNullException("Parametro Conteudo nao pode ser nulo(a)")

            Geral.SetarLicencaELDOS()

            'transformar Conteudo em Stream
            Dim bytesConteudo() As Byte = Encoding.UTF8.GetBytes(Conteudo)
            ' A failure while wrapping the bytes is rethrown as ERRO_PARAMETRO_FUNCAO.
            Try
                L_Stream = New MemoryStream(bytesConteudo, 0, bytesConteudo.Length)

                L_Stream.Position = 0
                If Not L_Stream.CanRead Then Throw New QSException(ERRO_GENERICO, ERRO_GENERICO_MSG & " - Conteudo nao pode ser lido")
            Catch ex As Exception
                Throw New QSException(ERRO_PARAMETRO_FUNCAO, ERRO_PARAMETRO_FUNCAO_MSG & " - Conteudo nulo")
            End Try

            Dim retorno As String

            'validações feitas
            retorno = Geral.AssinarGERAL(L_Stream, "", IDCertificadoPessoal, XMLParametros, Nothing, Nothing, 1, Nothing)
            L_Stream.Close()

            Return retorno

        Catch ex As QSException
            Log.EscreveLOG(ex.CodErro, ex.MsgErro, ex)
            Return Geral.RetornaXMLErro(ex)
        Catch ex As Exception
            Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Return Geral.RetornaXMLErro(ex)
        Finally
            Geral.LiberarZerar(L_Stream)
        End Try

    End Function

    ''' <summary>
    ''' Same steps as AssinarString. The only difference is that Geral.AssinarGERAL receives 0
    ''' instead of 1 as its integer argument.
    ''' </summary>
    Public Function AssinarStringLogin(Conteudo As String, IDCertificadoPessoal As String, XMLParametros As String) As String Implements IclsAssinatura.AssinarStringLogin

        Dim L_Stream As MemoryStream = Nothing

        Try

            Validacao.ValidarLicenca(m_Licenca)

            Validacao.ValidarXMLString(XMLParametros, "XMLParametros")

            If Conteudo Is Nothing Then Throw New ArgumentNullException("Parametro Conteudo nao pode ser nulo(a)")
            If Conteudo.Length <= 0 Then Throw New ArgumentNullException("Parametro Conteudo nao pode ser nulo(a)")

            Geral.SetarLicencaELDOS()

            'transformar Conteudo em Stream
            Dim bytesConteudo() As Byte = Encoding.UTF8.GetBytes(Conteudo)
            Try
                L_Stream = New MemoryStream(bytesConteudo, 0, bytesConteudo.Length)

                L_Stream.Position = 0
                If Not L_Stream.CanRead Then Throw New QSException(ERRO_GENERICO, ERRO_GENERICO_MSG & " - Conteudo nao pode ser lido")
            Catch ex As Exception
                Throw New QSException(ERRO_PARAMETRO_FUNCAO, ERRO_PARAMETRO_FUNCAO_MSG & " - Conteudo nulo")
            End Try

            Dim retorno As String

            'validações feitas
            retorno = Geral.AssinarGERAL(L_Stream, "", IDCertificadoPessoal, XMLParametros, Nothing, Nothing, 0, Nothing)
            L_Stream.Close()

            Return retorno

        Catch ex As QSException
            Log.EscreveLOG(ex.CodErro, ex.MsgErro, ex)
            Return Geral.RetornaXMLErro(ex)
        Catch ex As Exception
            Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Return Geral.RetornaXMLErro(ex)
        Finally
            Geral.LiberarZerar(L_Stream)
        End Try

    End Function

    ''' <summary>
    ''' Builds a CMS signed message over the UTF-8 bytes of DadosEntrada with the certificate found
    ''' by IDCertificadoAssinatura, and can add a timestamp. It returns the encoded message bytes.
    ''' Unlike the other methods it returns Nothing on any error, so callers must check for Nothing.
    ''' </summary>
    Public Function GerarAssinatura(DadosEntrada As String, IDCertificadoAssinatura As String, bDetached As Boolean, bAcrescentarCarimboTempo As Boolean, XMLParametros As String) As Byte() Implements IclsAssinatura.GerarAssinatura

        Dim L_CMSAssinaturaDist As TElSignedCMSMessage = Nothing
        Dim L_Stream As MemoryStream = Nothing
        Dim L_HTTPClient As TElHTTPSClient = Nothing
        Dim L_HTTPTSPClient As TElHTTPTSPClient = Nothing
        Dim L_Certificado As TElX509Certificate = Nothing
        Dim X509Chain1 As TElX509CertificateChain = Nothing

        ' This call sits outside the Try, so a failure here reaches the caller as an exception
        ' instead of Nothing.
        Geral.SetarLicencaELDOS()

        Try

            If Not IsNothing(IDCertificadoAssinatura) AndAlso IDCertificadoAssinatura.Length > 0 Then

                ' X509Chain1 is passed to the certificate lookup, and that same variable is later
                ' given to RetornarCertStorage. The chain certificates placed in the storage
                ' therefore come from this lookup.
                L_Certificado = Certificados.RetornaCertificadoPessoal(IDCertificadoAssinatura, X509Chain1)
                L_CMSAssinaturaDist = New TElSignedCMSMessage
                L_Stream = New MemoryStream
                Dim iAssIndice As Integer = 0

                'Não irei alterar o cert storage pois o certificado deve estar com chave

                Dim bytesConteudo() As Byte = System.Text.Encoding.UTF8.GetBytes(DadosEntrada)

                L_CMSAssinaturaDist.CreateNew(bytesConteudo, 0, bytesConteudo.Length)
                ' When bDetached is True, the message does not carry the content, and a verifier
                ' has to supply DadosEntrada separately.
                L_CMSAssinaturaDist.Detached = bDetached
                ' AddSignature returns the index of the new signer. Every later option, the Sign
                ' call and the timestamp use this same index.
                iAssIndice = L_CMSAssinaturaDist.AddSignature()

                ' A fixed RSA flag is combined with the process-wide
                ' qsParametrosGerais.QSOpcoesAssinatura, so changing that global setting affects
                ' every signature produced here.
                L_CMSAssinaturaDist.Signatures(iAssIndice).SigningOptions = SIGNOPT_BF_RSA_SIGN_BY_KEY_TRANS_CERT Or qsParametrosGerais.QSOpcoesAssinatura
                Dim L_CertStorage As New TElMemoryCertStorage
                Certificados.RetornarCertStorage(X509Chain1, False, L_CertStorage)
                ' The storage holds the chain certificates used alongside the signing certificate.
                ' The certificate itself must carry its private key, which is why the cert storage
                ' is not rebuilt around it.
                L_CMSAssinaturaDist.Signatures(iAssIndice).Sign(L_Certificado, L_CertStorage)

                ' The timestamp is added after Sign because it is requested over the signature
                ' value already produced.
                If bAcrescentarCarimboTempo Then

                    L_HTTPClient = New TElHTTPSClient
                    L_HTTPTSPClient = New TElHTTPTSPClient

                    ' The handler lets Geral.OnCertificateValidate decide on the TLS certificate
                    ' presented by the timestamp server. It is attached only for the duration of
                    ' the request.
                    AddHandler L_HTTPClient.OnCertificateValidate, AddressOf Geral.OnCertificateValidate

                    L_HTTPTSPClient.HTTPClient = L_HTTPClient
                    Dim objXMLParam As New clsXMLParam
                    objXMLParam.IniciaXMLReader(XMLParametros)
                    ' The timestamp server URL comes from XMLParametros, which is parsed only on
                    ' this branch.
                    L_HTTPTSPClient.URL = parametros.Param_URL_CARIMBO_TEMPO(objXMLParam)
                    L_HTTPTSPClient.HashAlgorithm = SB_ALGORITHM_DGST_SHA256
                    ' SHA-256 is the digest sent in the timestamp request, and the server is asked
                    ' to include its certificates in the response.
                    L_HTTPTSPClient.IncludeCertificates = True
                    L_CMSAssinaturaDist.Signatures(iAssIndice).AddTimestamp(L_HTTPTSPClient)

                    RemoveHandler L_HTTPClient.OnCertificateValidate, AddressOf Geral.OnCertificateValidate

                End If

                L_CMSAssinaturaDist.Save(L_Stream)
                L_Stream.Position = 0
                ' ToArray copies the whole buffer, so the caller gets the complete encoded
                ' message.
                Return L_Stream.ToArray
            Else
                ' A null or empty certificate ID is logged with the generic code, and the method
                ' returns Nothing without signing.
                Log.EscreveLOG(CodErroGenerico, ERRO_PARAMETRO_FUNCAO_MSG & " Parametro IDCertificadoAssinatura nulo", Nothing)
                Return Nothing
            End If
        Catch ex As QSException
            Log.EscreveLOG(ex.CodErro, ex.MsgErro, ex)
            Return Nothing
        Catch ex As Exception
            Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Return Nothing
        Finally
            Geral.LiberarZerar(L_CMSAssinaturaDist)
            Geral.LiberarZerar(L_Stream)
            Geral.LiberarZerar(L_HTTPClient)
            Geral.LiberarZerar(L_HTTPTSPClient)
        End Try

    End Function

    ''' <summary>
    ''' First step of distributed signing. The PRIRAVIK component prepares a signature over the
    ''' Base64 input and returns three values: the signer index, the pre-signature and the signing
    ''' request. All three are wrapped in XML, and the caller must keep them for the following
    ''' steps.
    ''' </summary>
    Public Function PreAssinarDistribuido_EntradaTextoB64(TextoOriginalB64 As String, XMLParametrosAssinatura As String) As String Implements IclsAssinatura.PreAssinarDistribuido_EntradaTextoB64

        Dim _XMLSaida As clsXMLSaida = Nothing
        Dim _qsAtributos As Geral.qsAtributos = Nothing
        Dim _QuickSignCMS As clsPRIRAVIK = Nothing

        Try
            Dim _retorno As String = Nothing

            _XMLSaida = New clsXMLSaida
            _qsAtributos = New Geral.qsAtributos
            _QuickSignCMS = New clsPRIRAVIK

            Dim _indice As Integer
            Dim _preAssinaturaB64 As String = Nothing
            Dim _solicitacaoAssinaturaB64 As String = Nothing


            ' The last three arguments are filled in by the call and then copied into the output
            ' tags.
            _QuickSignCMS.PreAssinarDistribuido_EntradaTextoB64(TextoOriginalB64, XMLParametrosAssinatura, _indice, _preAssinaturaB64, _solicitacaoAssinaturaB64)

            _XMLSaida.MontarInfo()

            _XMLSaida.InsereTAG("indiceAssinatura", _indice)
            _XMLSaida.InsereTAG("preAssinaturaB64", _preAssinaturaB64)
            _XMLSaida.InsereTAG("solicitacaoAssinaturaB64", _solicitacaoAssinaturaB64)


            _XMLSaida.RetornaXMLSaida(_retorno)


            Return _retorno

        Catch ex As QSException
            Log.EscreveLOG(ex.CodErro, ex.MsgErro, ex)
            Return Geral.RetornaXMLErro(ex)
        Catch ex As Exception
            Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Return Geral.RetornaXMLErro(ex)
        Finally
            Geral.LiberarZerar(_XMLSaida)
            Geral.LiberarZerar(_qsAtributos)
            Geral.LiberarZerar(_QuickSignCMS)
        End Try

    End Function

    ''' <summary>
    ''' Second step of distributed signing. The solicitacaoAssinaturaB64 from the first step is
    ''' signed with the local certificate named by IDCertificado. The output XML holds the
    ''' distributed signature together with the certificate serial, the certificate ID and the
    ''' certificate in Base64.
    ''' </summary>
    Public Function Assinardistribuido_EntradaIDCertificado(IDCertificado As String, solicitacaoAssinaturaB64 As String) As String Implements IclsAssinatura.Assinardistribuido_EntradaIDCertificado

        Dim _XMLSaida As clsXMLSaida = Nothing
        Dim _qsAtributos As Geral.qsAtributos = Nothing
        Dim _QuickSignCMS As clsPRIRAVIK = Nothing

        Try
            Dim _retorno As String = Nothing

            _XMLSaida = New clsXMLSaida
            _qsAtributos = New Geral.qsAtributos
            _QuickSignCMS = New clsPRIRAVIK

            Dim _assinaturaDistribuidaB64 As String = Nothing
            Dim _serialBigCert As String = Nothing
            Dim _certificadoB64 As String = Nothing

            ' The three outputs are filled in by the PRIRAVIK component. The XML echoes
            ' IDCertificado back unchanged.
            _QuickSignCMS.Assinardistribuido_EntradaIDCertificado(IDCertificado, solicitacaoAssinaturaB64, _assinaturaDistribuidaB64, _serialBigCert, _certificadoB64)

            _XMLSaida.MontarInfo()

            _XMLSaida.InsereTAG("SerialCertif", _serialBigCert)
            _XMLSaida.InsereTAG("IDCertificadoPessoal", IDCertificado)
            _XMLSaida.InsereTAG("CertificadoB64", _certificadoB64)

            _XMLSaida.InsereTAG("assinaturaDistribuidaB64", _assinaturaDistribuidaB64)

            _XMLSaida.RetornaXMLSaida(_retorno)

            Return _retorno

        Catch ex As QSException
            Log.EscreveLOG(ex.CodErro, ex.MsgErro, ex)
            Return Geral.RetornaXMLErro(ex)
        Catch ex As Exception
            Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Return Geral.RetornaXMLErro(ex)
        Finally
            Geral.LiberarZerar(_XMLSaida)
            Geral.LiberarZerar(_qsAtributos)
            Geral.LiberarZerar(_QuickSignCMS)
        End Try

    End Function

    ''' <summary>
    ''' Final step of distributed signing. The preAssinaturaB64 and indiceAssinatura from the first
    ''' step are combined with the assinaturaDistribuidaB64 from the second step into one signed
    ''' package, returned in the "pacoteAssinado" tag.
    ''' </summary>
    Public Function MontarPacoteAssinadoDistribuido_EntradaStringB64(preAssinaturaB64 As String, assinaturaDistribuidaB64 As String, indiceAssinatura As Integer) As String Implements IclsAssinatura.MontarPacoteAssinadoDistribuido_EntradaStringB64

        Dim _XMLSaida As clsXMLSaida = Nothing
        Dim _qsAtributos As Geral.qsAtributos = Nothing
        Dim _QuickSignCMS As clsPRIRAVIK = Nothing

        Try
            Dim _retorno As String = Nothing

            _XMLSaida = New clsXMLSaida
            _qsAtributos = New Geral.qsAtributos
            _QuickSignCMS = New clsPRIRAVIK

            Dim _pacoteAssinadoB64 As String = Nothing

            ' indiceAssinatura must be the index returned by the first step, since it selects
            ' which signer in the pre-signature receives the distributed signature.
            _QuickSignCMS.MontarPacoteAssinadoDistribuido_EntradaStringB64(preAssinaturaB64, assinaturaDistribuidaB64, indiceAssinatura, _pacoteAssinadoB64)

            _XMLSaida.MontarInfo()

            _XMLSaida.InsereTAG("pacoteAssinado", _pacoteAssinadoB64)

            _XMLSaida.RetornaXMLSaida(_retorno)

            Return _retorno

        Catch ex As QSException
            Log.EscreveLOG(ex.CodErro, ex.MsgErro, ex)
            Return Geral.RetornaXMLErro(ex)
        Catch ex As Exception
            Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Return Geral.RetornaXMLErro(ex)
        Finally
            Geral.LiberarZerar(_XMLSaida)
            Geral.LiberarZerar(_qsAtributos)
            Geral.LiberarZerar(_QuickSignCMS)
        End Try

    End Function

End Class
