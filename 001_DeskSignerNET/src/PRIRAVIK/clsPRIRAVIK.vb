' Builds, co-signs and timestamps CMS (PKCS#7) signed packages with TElSignedCMSMessage, and reads
' the policy type, key usages and subject-alternative-name fields of X.509 certificates. Assinar
' works from the public fields: the caller sets Conteudo, ConteudoCMS, intHashAlg, the attribute
' objects and the other inputs, calls Assinar, and then reads ConteudoAssinado, Detached and
' DataAssinatura. Distributed signing is three calls that must run in order. A Pre step creates
' the unfinished package and a signing request. Assinardistribuido answers the request with the
' signer's certificate. MontarPacoteAssinadoDistribuido joins the answer to the unfinished package
' at the same signature index. The methods in the Donet region wrap these three steps for Base64
' strings and file paths, and library and socket errors reach callers as QSException codes.
Imports SBCertValidator
Imports SBCMS
Imports SBCustomCertStorage
Imports SBDC
Imports SBDCClient
Imports SBDCEnc
Imports SBDCPKI
Imports SBDCServer
Imports SBDCUtils
Imports SBDCXMLEnc
Imports SBHTTPServer
Imports SBPKCS7Utils
Imports SBRDN
Imports SBTSPClient
Imports SBTSPCommon
Imports SBUtils
Imports SBConstants
Imports SBX509
Imports SBASN1
Imports System.Collections.Generic
Imports System.IO
Imports System.Net.Sockets
Imports SBMIME
Imports SBStrUtils


Namespace PRIRAVIK
    ''' <summary>
    ''' Holds the inputs and results of one signing job in public fields, so an instance is filled
    ''' in, passed through Assinar and then read back.
    ''' </summary>
    Friend Class clsPRIRAVIK
        Implements IDisposable

        ''' <summary>
        ''' Passed with the new signature's index to PreencheSignaturePolicyIdentifier during
        ''' Assinar. The distributed steps do not use it; they fill their own copy from XML.
        ''' </summary>
        Public SignaturePolicyIdentifier As New PRIRAVIKSignaturePolicy
        ''' <summary>
        ''' Handed to PreencheCommitmentTypeIndication for the signature that Assinar adds. The
        ''' distributed steps read their commitment OID from XML instead.
        ''' </summary>
        Public CommitmentTypeIndication As New PRIRAVIKCommitmentTypeIndication
        Public SignerAttribute As New TElPKCS7Attributes
        ''' <summary>
        ''' Handed to PreencheSignerLocation for the signature that Assinar adds, the same way as
        ''' the policy and commitment objects.
        ''' </summary>
        Public SignerLocation As New PRIRAVIKSignerLocation
        ''' <summary>
        ''' When True, Assinar has PreenchebIncluirDataHoraAssinatura request the signing time and
        ''' copies that time into DataAssinatura after signing. When False, DataAssinatura is reset
        ''' to Nothing.
        ''' </summary>
        Public bIncluirDataHoraAssinatura As Boolean = False
        ''' <summary>
        ''' Content to sign. Assinar rewinds it to position 0, so it must be seekable. On its own it
        ''' produces a new package; together with ConteudoCMS it becomes the content of the opened
        ''' package.
        ''' </summary>
        Public Conteudo As Stream = Nothing
        ''' <summary>
        ''' An existing signed package to co-sign. Assinar opens it from position 0 and stops with
        ''' ERRO_ASSINATURA_INVALIDA when RetornaValidadeCMS rejects it.
        ''' </summary>
        Public ConteudoCMS As Stream = Nothing
        ''' <summary>
        ''' Output of Assinar: the bytes of the saved package. It is cleared at the start of every
        ''' call, so after a failed call it holds Nothing instead of an earlier result.
        ''' </summary>
        Public ConteudoAssinado() As Byte = Nothing
        ''' <summary>
        ''' Both input and output. For a new package built from Conteudo, the caller's value decides
        ''' whether the content is left out of the saved CMS. When a package is opened or hashBytes
        ''' is given, Assinar overwrites it with the package's own state or with True.
        ''' </summary>
        Public Detached As Boolean = False
        ''' <summary>
        ''' Text stored, with a fixed prefix, in an unsigned attribute of the new signature. Assinar
        ''' writes the prefixed text back into this field, so a second call on the same instance
        ''' adds the prefix again.
        ''' </summary>
        Public DescricaoAssinatura As String = Nothing
        ''' <summary>
        ''' Stored in an unsigned attribute and also used as the MIME part's file name. When it is
        ''' empty, a co-signature copies the first signer's stored name instead.
        ''' </summary>
        Public NomeArquivoAssinado As String = Nothing
        ''' <summary>
        ''' Buffer reused for every MIME encoding. CodificarMIME empties it before writing, and
        ''' after Assinar it still holds the exact MIME bytes that were signed.
        ''' </summary>
        Public ConteudoMIME As New MemoryStream
        ''' <summary>
        ''' Digest algorithm constant for the new signature. Assinar accepts the SHA-1, SHA-224,
        ''' SHA-256, SHA-384 and SHA-512 constants and throws ERRO_HASH_INVALIDO, with the value in
        ''' the message, for anything else.
        ''' </summary>
        Public intHashAlg As Integer = 0
        ''' <summary>
        ''' CRL references given as a flat list of key/value pairs. Every four recognised keys
        ''' (HashLCR, IssuerLCR, NumberLCR, ThisupdateLCR) make one reference. Nothing or an empty
        ''' list adds no references.
        ''' </summary>
        Public RevocationRefs As List(Of KeyValuePair(Of String, String)) = Nothing
        ''' <summary>
        ''' Signing time read back from the new signature after Assinar signs, or Nothing when
        ''' bIncluirDataHoraAssinatura is False.
        ''' </summary>
        Public DataAssinatura As Date = Nothing

        ''' <summary>
        ''' Libera objetos da memória
        ''' </summary>
        Public Sub Dispose() Implements System.IDisposable.Dispose
            ' Every field that holds a stream or library object goes through LiberarZerar,
            ' including Conteudo and ConteudoCMS, which the caller supplied.
            LiberarZerar(SignerAttribute)
            LiberarZerar(Conteudo)
            LiberarZerar(SignaturePolicyIdentifier)
            LiberarZerar(CommitmentTypeIndication)
            LiberarZerar(SignerAttribute)
            LiberarZerar(SignerLocation)
            LiberarZerar(ConteudoAssinado)
            LiberarZerar(ConteudoCMS)
            LiberarZerar(ConteudoMIME)
        End Sub

        ''' <summary>
        ''' Assina os dados e guarda o CMS criado em ConteudoAssinado
        ''' </summary>
        ''' <param name="Certificado">certificado digital</param>
        ''' <param name="Chain">cadeia do certificado</param>
        ''' <param name="bMIME">true para gerar mime</param>
        ''' <param name="ContentType">content-type da mensagem</param>
        Public Sub Assinar(ByVal Certificado As TElX509Certificate,
                           ByVal Chain As TElMemoryCertStorage,
                           ByVal bMIME As Boolean,
                           ByVal ContentType As String,
                           ByVal hashBytes() As Byte)
            ' Assinar picks one of four sources from which of Conteudo, ConteudoCMS and hashBytes
            ' are set, then adds one signature, fills its attributes, signs and saves. A non-null
            ' hashBytes always wins. Otherwise Conteudo alone starts a new package, Conteudo with
            ' ConteudoCMS co-signs that package with the content attached, and ConteudoCMS alone
            ' co-signs without content. Example: Conteudo and ConteudoCMS set with hashBytes
            ' Nothing takes the second branch. A null certificate is refused before any field
            ' changes.
            If Certificado Is Nothing Then
                Throw New ArgumentNullException("Certificado nulo")
            End If
            Dim FCMS As TElSignedCMSMessage = Nothing
            ' Local buffer for the saved package. Its bytes are copied into ConteudoAssinado, and
            ' the buffer itself is closed in the Finally.
            Dim MS As New MemoryStream
            Try
                Dim i As Integer = 0
                Dim k As Integer = 0
                ConteudoAssinado = Nothing
                FCMS = New TElSignedCMSMessage
                Log.TRACE("priraVik - Assinar - 1")
                ' New package. The content, or its MIME encoding when bMIME is True, becomes the
                ' signed data, and Detached keeps the value the caller gave it.
                If Not IsNothing(Conteudo) And IsNothing(ConteudoCMS) And IsNothing(hashBytes) Then
                    Log.TRACE("priraVik - Assinar - 2")
                    Conteudo.Position = 0
                    If bMIME Then
                        Log.TRACE("priraVik - Assinar - 3")
                        ' The content is wrapped as one attachment part named by
                        ' NomeArquivoAssinado, so the MIME text is what gets signed, not the raw
                        ' bytes.
                        CodificarMIME(Conteudo, ContentType, Me.NomeArquivoAssinado, ConteudoMIME)
                        ConteudoMIME.Position = 0

                        Log.TRACE("priraVik - Assinar - 4")
                        ' The package content is the MIME buffer, so anyone verifying needs those
                        ' same MIME bytes. They stay available in ConteudoMIME until the next
                        ' encoding.
                        FCMS.CreateNew(ConteudoMIME, 0, ConteudoMIME.Length)
                        Log.TRACE("priraVik - Assinar - 5")
                    Else
                        Log.TRACE("priraVik - Assinar - 6")
                        FCMS.CreateNew(Conteudo, 0, Conteudo.Length)
                        Log.TRACE("priraVik - Assinar - 7")
                    End If
                ElseIf Not IsNothing(Conteudo) And Not IsNothing(ConteudoCMS) And IsNothing(hashBytes) Then
                    Log.TRACE("priraVik - Assinar - 8")
                    ' Both streams are rewound so the package and the content are read from their
                    ' first byte.
                    Conteudo.Position = 0
                    ConteudoCMS.Position = 0
                    Log.TRACE("priraVik - Assinar - 9")
                    If bMIME Then
                        Log.TRACE("priraVik - Assinar - 10")
                        CodificarMIME(Conteudo, ContentType, Me.NomeArquivoAssinado, ConteudoMIME)
                        Log.TRACE("priraVik - Assinar - 11")
                        ConteudoMIME.Position = 0

                        Dim detachedCMS As Boolean = False

                        ' Opening reads the existing signers, certificates and detached state. The
                        ' new signature is appended after them later.
                        FCMS.Open(ConteudoCMS)

                        ' The detached state as read from the package. It is written back after
                        ' the content changes, so the saved result keeps the package's original
                        ' form.
                        detachedCMS = FCMS.Detached
                        ' The package is checked as it was opened. An invalid one stops with code 55.
                        If Not RetornaValidadeCMS(FCMS, False) Then
                            Throw New QSException(ERRO_ASSINATURA_INVALIDA, ERRO_ASSINATURA_INVALIDA_MSG)
                        End If
                        Log.TRACE("priraVik - Assinar - 12")
                        ' Only a detached package is given the new MIME encoding as its content. An
                        ' attached one keeps the MIME its signers signed, which a new encoding (date,
                        ' message id, boundary) does not repeat.
                        If detachedCMS Then
                            Log.TRACE("priraVik - Assinar - 121")
                            FCMS.Content.Init(ConteudoMIME, 0, ConteudoMIME.Length)
                            Log.TRACE("priraVik - Assinar - 122")

                        End If
                        Log.TRACE("priraVik - Assinar - 13")
                        ' Written back to the package and mirrored into the field, so the saved
                        ' package and the caller both keep the opened package's form. The later
                        ' FCMS.Detached = Detached step then repeats the same value.
                        FCMS.Detached = detachedCMS
                        Me.Detached = detachedCMS
                    Else
                        Log.TRACE("priraVik - Assinar - 14")
                        Dim detachedCMS As Boolean = False
                        FCMS.Open(ConteudoCMS)
                        detachedCMS = FCMS.Detached
                        Log.TRACE("priraVik - Assinar - 15")
                        ' Unlike the MIME path, the raw content is attached whenever the opened
                        ' package exposes a Content object, attached or detached. Validation comes
                        ' only after that.
                        If Not IsNothing(FCMS.Content) Then
                            Log.TRACE("priraVik - Assinar - 151")
                            FCMS.Content.Init(Conteudo, 0, Conteudo.Length)
                            Log.TRACE("priraVik - Assinar - 152")

                        End If
                        Log.TRACE("priraVik - Assinar - 16")
                        FCMS.Detached = detachedCMS
                        Me.Detached = detachedCMS
                        Log.TRACE("priraVik - Assinar - validar assinatura")
                        ' The check runs after the content swap, so RetornaValidadeCMS sees the
                        ' package with the supplied data in place. A failure stops the co-sign
                        ' before any signature is added.
                        If Not RetornaValidadeCMS(FCMS, False) Then
                            Log.TRACE("priraVik - Assinar - validar assinatura - INVALIDA")
                            Throw New QSException(ERRO_ASSINATURA_INVALIDA, ERRO_ASSINATURA_INVALIDA_MSG)

                        Else
                            Log.TRACE("priraVik - Assinar - validar assinatura - VALIDA")
                        End If

                    End If
                ElseIf Not IsNothing(ConteudoCMS) And IsNothing(hashBytes) Then
                    Log.TRACE("priraVik - Assinar - 17")
                    ' Rewound so Open reads the whole package even if the caller left the stream
                    ' at its end.
                    ConteudoCMS.Position = 0
                    Log.TRACE("priraVik - Assinar - 18")
                    Dim detachedCMS As Boolean = False
                    FCMS.Open(ConteudoCMS)
                    detachedCMS = FCMS.Detached
                    Log.TRACE("priraVik - Assinar - 19")
                    If Not RetornaValidadeCMS(FCMS, False) Then
                        Throw New QSException(ERRO_ASSINATURA_INVALIDA, ERRO_ASSINATURA_INVALIDA_MSG)
                    End If
                    Log.TRACE("priraVik - Assinar - 20")
                    FCMS.Detached = detachedCMS
                    Me.Detached = detachedCMS
                    ' A detached package carries no data, so the digest stored by the first
                    ' signer, Signatures(0), is the only thing left for the new signer to sign.
                    If FCMS.Detached Then
                        Dim CMSSig As TElCMSSignature = FCMS.Signatures(0)

                        ' Init receives the digest bytes themselves. ContentIsHash marks them as
                        ' an already computed digest, the same way the hash-only branch treats
                        ' hashBytes.
                        FCMS.Content.Init(CMSSig.MessageDigest, 0, CMSSig.MessageDigest.Length)
                        FCMS.Content.ContentIsHash = True
                    End If
                ElseIf Not IsNothing(hashBytes) Then
                    FCMS.CreateNew(Nothing, 0, 0)
                    FCMS.Content.Init(hashBytes, 0, hashBytes.Length)
                    FCMS.Content.ContentIsHash = True
                    ' Forced to detached, both on the package and in the field, because only a
                    ' digest and no data is in the package.
                    FCMS.Detached = True
                    Me.Detached = True
                End If
                Log.TRACE("priraVik - Assinar - 21")
                ' For the opened-package and hash branches the field was set just above, so this
                ' repeats their value. For a new package it applies the caller's Detached.
                FCMS.Detached = Detached
                Log.TRACE("priraVik - Assinar - detached= " & IIf(FCMS.Detached = True, "TRUE", "FALSE"))
                Log.TRACE("priraVik - Assinar FCMS.Certificates.Count = " & FCMS.Certificates.Count)
                For k = 0 To FCMS.Certificates.Count - 1
                    Log.TRACE("priraVik - Assinar FCMS.Certificates(i) " & RetornaDN(FCMS.Certificates.Certificates(k).SubjectRDN))
                Next
                ' AddSignature returns the new signature's index i. Every later attribute and the
                ' Sign call use this index, not 0, because an opened package already holds earlier
                ' signers.
                i = FCMS.AddSignature
                FCMS.Signatures(i).DigestAlgorithm = Me.intHashAlg
                FCMS.Signatures(i).FingerprintAlgorithm = Me.intHashAlg
                ' Each digest maps to the RSA signature algorithm of the same size. For example,
                ' SB_ALGORITHM_DGST_SHA256 sets SB_CERT_ALGORITHM_SHA256_RSA_ENCRYPTION. Any other
                ' value throws before anything is signed.
                Select Case Me.intHashAlg
                    Case SB_ALGORITHM_DGST_SHA1

                        FCMS.Signatures(i).PublicKeyAlgorithm = SB_CERT_ALGORITHM_SHA1_RSA_ENCRYPTION
                        Log.TRACE("priraVik - Assinar FCMS.Certificates(i) SB_CERT_ALGORITHM_SHA1_RSA_ENCRYPTION")

                    Case SB_ALGORITHM_DGST_SHA384

                        FCMS.Signatures(i).PublicKeyAlgorithm = SB_CERT_ALGORITHM_SHA384_RSA_ENCRYPTION
                        Log.TRACE("priraVik - Assinar FCMS.Certificates(i) SB_CERT_ALGORITHM_SHA384_RSA_ENCRYPTION")

                    Case SB_ALGORITHM_DGST_SHA512

                        FCMS.Signatures(i).PublicKeyAlgorithm = SB_CERT_ALGORITHM_SHA512_RSA_ENCRYPTION
                        Log.TRACE("priraVik - Assinar FCMS.Certificates(i) SB_CERT_ALGORITHM_SHA512_RSA_ENCRYPTION")

                    Case SB_ALGORITHM_DGST_SHA256

                        FCMS.Signatures(i).PublicKeyAlgorithm = SB_CERT_ALGORITHM_SHA256_RSA_ENCRYPTION
                        Log.TRACE("priraVik - Assinar FCMS.Certificates(i) SB_CERT_ALGORITHM_SHA256_RSA_ENCRYPTION")

                    Case SB_ALGORITHM_DGST_SHA224

                        FCMS.Signatures(i).PublicKeyAlgorithm = SB_CERT_ALGORITHM_SHA224_RSA_ENCRYPTION
                        Log.TRACE("priraVik - Assinar FCMS.Certificates(i) SB_CERT_ALGORITHM_SHA224_RSA_ENCRYPTION")

                    Case Else
                        Throw New QSException(ERRO_HASH_INVALIDO, ERRO_HASH_INVALIDO_MSG & " - intHashAlg =" & Me.intHashAlg)

                End Select
                ' The helpers fill signature i from the public attribute objects. They run before
                ' Sign, so any signed attribute they add is covered by the signature.
                PreencheSignaturePolicyIdentifier(FCMS, SignaturePolicyIdentifier, i)
                PreencheCommitmentTypeIndication(FCMS, CommitmentTypeIndication, i)
                PreenchebIncluirDataHoraAssinatura(FCMS, bIncluirDataHoraAssinatura, i)
                PreencheSignerLocation(FCMS, SignerLocation, i)

                ' The description is added as an unsigned attribute. The attribute list grows by
                ' one, the new last slot gets the OID, and the value is the prefixed text as
                ' UTF-16 bytes inside an OCTET STRING. Being unsigned, it is not protected by this
                ' signature.
                If Not IsNothing(DescricaoAssinatura) AndAlso DescricaoAssinatura.Length > 0 Then
                    DescricaoAssinatura = "QSDECLARACAODEINTENCAO:" & DescricaoAssinatura
                    Dim j As Integer = 0
                    FCMS.Signatures(i).CustomUnsignedAttributes.Count = FCMS.Signatures(i).CustomUnsignedAttributes.Count + 1
                    j = FCMS.Signatures(i).CustomUnsignedAttributes.Count - 1
                    ' The description and file-name attributes use two OIDs that differ only in
                    ' the last arc, 2.2 and 2.1. Readers must find them by OID, because their
                    ' positions depend on which ones were added.
                    FCMS.Signatures(i).CustomUnsignedAttributes.Attributes(j) = StrToOID("1.3.6.1.4.1.311.88.2.2")
                    FCMS.Signatures(i).CustomUnsignedAttributes.Values(j).Add(WriteOctetString(System.Text.Encoding.Unicode.GetBytes(DescricaoAssinatura)))
                End If

                ' The file name goes into an unsigned attribute with the same grow-then-fill
                ' steps, under its own OID.
                If Not IsNothing(NomeArquivoAssinado) AndAlso NomeArquivoAssinado.Length > 0 Then
                    Dim j As Integer = 0
                    Log.TRACE("priraVik - assinar - NomeArquivoAssinado = " & NomeArquivoAssinado)
                    FCMS.Signatures(i).CustomUnsignedAttributes.Count = FCMS.Signatures(i).CustomUnsignedAttributes.Count + 1
                    j = FCMS.Signatures(i).CustomUnsignedAttributes.Count - 1
                    FCMS.Signatures(i).CustomUnsignedAttributes.Attributes(j) = StrToOID("1.3.6.1.4.1.311.88.2.1")
                    FCMS.Signatures(i).CustomUnsignedAttributes.Values(j).Add(WriteOctetString(System.Text.Encoding.Unicode.GetBytes(NomeArquivoAssinado)))
                Else
                    ' When there is no name of its own, a co-signature copies the first signer's
                    ' file-name value. SignatureCount above 1 means the package already had
                    ' signers before AddSignature. FindAttribute gives a negative index when the
                    ' first signer has no such attribute, and then nothing is copied.
                    Try
                        If FCMS.SignatureCount > 1 Then
                            Log.TRACE("priraVik - coAssinar - inserir nome do arquivo")
                            Dim j As Integer = 0
                            Dim atributoAntigo As Integer = 0
                            atributoAntigo = FCMS.Signatures(0).CustomUnsignedAttributes.FindAttribute(StrToOID("1.3.6.1.4.1.311.88.2.1"))
                            Log.TRACE("priraVik - coAssinar - inserir nome do arquivo atritbutoNomeARQ = " & atributoAntigo)
                            If atributoAntigo >= 0 Then
                                FCMS.Signatures(i).CustomUnsignedAttributes.Count = FCMS.Signatures(i).CustomUnsignedAttributes.Count + 1
                                j = FCMS.Signatures(i).CustomUnsignedAttributes.Count - 1
                                Log.TRACE("priraVik - coAssinar - inserir nome do arquivo atributoAtual = " & j)
                                FCMS.Signatures(i).CustomUnsignedAttributes.Attributes(j) = StrToOID("1.3.6.1.4.1.311.88.2.1")
                                ' Only the first value of the first signer's attribute is carried
                                ' over into the new signature's attribute.
                                FCMS.Signatures(i).CustomUnsignedAttributes.Values(j).Add(FCMS.Signatures(0).CustomUnsignedAttributes.Values(atributoAntigo)(0))
                                Log.TRACE("priraVik - coAssinar - inserir nome do arquivo inserido")
                            End If
                        End If
                    Catch ex As Exception
                        ' Logged and not rethrown. A missing or unreadable earlier name leaves the
                        ' new signature without a file name but does not stop signing.
                        Log.TRACE("priraVik - coAssinar - inserir nome do arquivo erro = " & ex.Message & " - " & ex.StackTrace)
                    End Try
                End If

                ' Signing options come from the shared qsParametrosGerais settings, not from this
                ' instance, so every Assinar call in the process uses the same options.
                FCMS.Signatures(i).SigningOptions = qsParametrosGerais.QSOpcoesAssinatura

                ' The signature is computed here over the attributes set above. Any signed
                ' attribute changed after this point would not be covered, which is why every
                ' attribute step comes first.
                FCMS.Signatures(i).Sign(Certificado, Chain)

                If bIncluirDataHoraAssinatura Then
                    DataAssinatura = FCMS.Signatures(i).SigningTime
                Else
                    DataAssinatura = Nothing
                End If

                Log.TRACE("priraVik - Assinar depois FCMS.Certificates.Count = " & FCMS.Certificates.Count)
                For k = 0 To FCMS.Certificates.Count - 1
                    Log.TRACE("priraVik - Assinar FCMS.Certificates(i) " & RetornaDN(FCMS.Certificates.Certificates(k).SubjectRDN))
                    Log.TRACE("priraVik - Assinar FCMS.Certificates(i).CertificateBinary.Length " & FCMS.Certificates.Certificates(k).CertificateBinary.Length)
                Next

                ' Each complete group of four keys becomes one CRL reference on the new signature.
                ' Within a group the keys may come in any order, and unknown keys are skipped
                ' without counting.
                If Not IsNothing(RevocationRefs) AndAlso RevocationRefs.Count > 0 Then
                    Log.TRACE("priraVik - Assinar  - referencias LCRs passadas. RevocationRefs.Count = " & RevocationRefs.Count)
                    ' Turned on once for the signature before the loop. If no group of four
                    ' completes, the flag is still set and the reference list stays empty.
                    FCMS.Signatures(i).RevocationRefs.Included = True
                    Dim LCRhash As Byte() = Nothing
                    Dim LCRNumber As Integer = 0
                    Dim LCRThisupdate As Date = Nothing
                    Dim LCRIssuer As String = Nothing
                    Dim qtdaConf As Integer = 0

                    ' qtdaConf counts recognised keys, not distinct ones, so a key repeated inside
                    ' a group also moves the count toward four.
                    For Each elem As KeyValuePair(Of String, String) In RevocationRefs
                        Select Case elem.Key
                            Case "HashLCR"
                                ' The hash arrives in Base64. Its decoded length later picks the
                                ' hash algorithm.
                                LCRhash = Convert.FromBase64String(elem.Value)
                                qtdaConf += 1
                            Case "IssuerLCR"
                                LCRIssuer = elem.Value
                                qtdaConf += 1
                            Case "NumberLCR"
                                ' Converted from String implicitly, so a non-numeric value throws
                                ' an invalid-cast error that Assinar rethrows.
                                LCRNumber = elem.Value
                                qtdaConf += 1
                            Case "ThisupdateLCR"
                                ' The value must match the pattern exactly, with a 24-hour clock
                                ' and seconds. Any other layout throws a FormatException.
                                LCRThisupdate = DateTime.ParseExact(elem.Value, "yyyy-MM-dd HH:mm:ss", Nothing)
                                qtdaConf += 1
                        End Select
                        ' Checked after every pair, so a reference is written as soon as the
                        ' fourth recognised key arrives.
                        If qtdaConf = 4 Then
                            Log.TRACE("priraVik - Assinar  - referencias LCRs passadas. completou referencias")
                            Log.TRACE("priraVik - Assinar  - referencias LCRs passadas. LCRNumber = " & LCRNumber)
                            Log.TRACE("priraVik - Assinar  - referencias LCRs passadas. LCRThisupdate = " & LCRThisupdate.ToString("yyyy-MM-dd HH:mm:ss"))
                            Log.TRACE("priraVik - Assinar  - referencias LCRs passadas. LCRIssuer = " & LCRIssuer)
                            Log.TRACE("priraVik - Assinar  - referencias LCRs passadas. LCRhash = " & Convert.ToBase64String(LCRhash))
                            ' Each group gets its own revocation ref holding one CRL identifier,
                            ' instead of several identifiers under one ref.
                            Dim refidx As Integer = FCMS.Signatures(i).RevocationRefs.Add
                            Dim rvref As TElCMSRevocationRef = FCMS.Signatures(i).RevocationRefs.Refs(refidx)
                            Dim idx As Integer = rvref.AddCRLID
                            Dim CRLDescriptor As TElCMSCRLValidatedID = rvref.CRLIDs(idx)

                            ' The decoded length picks the algorithm: 20 bytes is SHA-1, 32 is
                            ' SHA-256 and 64 is SHA-512. Example: a 44-character Base64 value
                            ' decodes to 32 bytes and is marked SHA-256. Any other length leaves
                            ' HashAlgorithm as the descriptor had it.
                            If LCRhash.Length = 20 Then
                                CRLDescriptor.CRLHash.HashAlgorithm = SB_ALGORITHM_DGST_SHA1
                                Log.TRACE("priraVik - Assinar  - referencias LCRs passadas. sha1 hash lcr")
                            ElseIf LCRhash.Length = 32 Then
                                CRLDescriptor.CRLHash.HashAlgorithm = SB_ALGORITHM_DGST_SHA256
                                Log.TRACE("priraVik - Assinar  - referencias LCRs passadas. sha256 hash lcr")
                            ElseIf LCRhash.Length = 64 Then
                                CRLDescriptor.CRLHash.HashAlgorithm = SB_ALGORITHM_DGST_SHA512
                                Log.TRACE("priraVik - Assinar  - referencias LCRs passadas. sha512 hash lcr")
                            End If
                            CRLDescriptor.CRLHash.HashValue = LCRhash
                            Dim RDN As New TElRelativeDistinguishedName
                            ' The issuer text is parsed as a comma-separated distinguished name
                            ' into an RDN, which is then copied into the CRL identifier with its
                            ' time and number.
                            Dim RDNConverter1 As New TElRDNConverter
                            RDNConverter1.Separator = ","
                            RDNConverter1.LoadFromDNString(RDN, LCRIssuer, True)
                            CRLDescriptor.CRLIdentifier.Issuer.Assign(RDN)
                            CRLDescriptor.CRLIdentifier.Time = LCRThisupdate
                            CRLDescriptor.CRLIdentifier.Number = LCRNumber

                            ' Reset so the next four keys build a separate reference instead of
                            ' overwriting this one.
                            qtdaConf = 0
                            LCRNumber = 0
                            LCRThisupdate = Nothing
                            LCRIssuer = Nothing
                            LCRhash = Nothing
                        End If
                    Next
                End If

                ' Saved into the local buffer. ToArray then copies the whole buffer no matter
                ' where its position is.
                FCMS.Save(MS)
                Log.TRACE("priraVik - Assinar msConteudoAssinado.Length=" & MS.Length)
                MS.Position = 0
                Me.ConteudoAssinado = MS.ToArray
                Log.TRACEcomSAIDA(Nothing, Me.ConteudoAssinado, "ConteudoAssinado")

            Catch ex As ESecureBlackboxError
                ' Library and socket errors become ERRO_ASSINATURA with the original as inner
                ' exception. QSException and every other error is rethrown as it is.
                Throw New QSException(ERRO_ASSINATURA, ERRO_ASSINATURA_MSG, ex)
            Catch ex As SocketException
                Throw New QSException(ERRO_ASSINATURA, ERRO_ASSINATURA_MSG, ex)
            Catch ex As QSException
                Throw ex
            Catch ex As Exception
                Throw ex
            Finally
                ' Runs on success and on failure, so the package object and the buffer never
                ' outlive the call.
                If Not IsNothing(MS) Then MS.Close() : LiberarZerar(MS)
                If Not IsNothing(FCMS) Then FCMS.Close() : LiberarZerar(FCMS)
                FCMS = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Insere carimbo de tempo em um CMS
        ''' </summary>
        ''' <param name="FCMSStream">CMS</param>
        Public Sub InserirCarimboTempoAssinatura(ByVal FCMSStream As Stream,
                                                 ByVal ThumbPrintCert As String,
                                                 ByVal TSPClient As TElCustomTSPClient,
                                                 ByRef FCMSStreamOUT As Stream)
            If FCMSStream Is Nothing Then
                Throw New ArgumentNullException("FCMSStream nulo")
            End If
            If ThumbPrintCert Is Nothing Then ThumbPrintCert = "***TODOS***"
            If TSPClient Is Nothing Then
                Throw New ArgumentNullException("TSPClient nulo")
            End If
            If FCMSStreamOUT Is Nothing Then
                Throw New ArgumentNullException("FCMSStreamOUT nulo")
            End If
            Dim FCMS As New TElSignedCMSMessage
            Dim cert As TElX509Certificate = Nothing
            Dim iTSP As Integer = -1
            Try
                Dim i As Integer = 0
                Dim carimbou As Boolean = False
                Log.TRACE("InserirCarimboTempoAssinatura - InserirCarimboTempoAssinatura")
                ' The streams are checked first, so a wrong stream fails before the package is
                ' opened or any timestamp is requested.
                If Not FCMSStream.CanRead Then
                    Throw New Exception("InserirCarimboTempoAssinatura FCMSStream não pode ser lido")
                End If
                If Not FCMSStreamOUT.CanWrite Then
                    Throw New Exception("InserirCarimboTempoAssinatura FCMSStreamOUT não pode escrever")
                End If
                FCMSStream.Position = 0 'importantissimo
                ' The whole package is validated before any timestamp, so an invalid package is
                ' never stamped or written out.
                FCMS.Open(FCMSStream)
                If Not RetornaValidadeCMS(FCMS, False) Then
                    Throw New QSException(ERRO_ASSINATURA_INVALIDA, ERRO_ASSINATURA_INVALIDA_MSG)
                Else
                    FCMSStreamOUT.Position = 0 'importantissimo

                    For i = 0 To FCMS.SignatureCount - 1
                        ' A signature whose certificate cannot be found stops the whole call, even
                        ' when the thumbprint would not have selected that signature.
                        cert = RetornaCertificadodoAssinador(FCMS, i)
                        If IsNothing(cert) Then
                            Throw New QSException(ERRO_CERTIFICADO_NAO_ENCONTRADO, ERRO_CERTIFICADO_NAO_ENCONTRADO_MSG)
                        End If
                        Log.TRACE("InserirCarimboTempoAssinatura - efetuar carimbo na assinatura do certificado =" & UCase(ThumbPrintCert))
                        If ThumbPrintCert = "***TODOS***" Or ThumbPrintCert.Length = 0 Or UCase(DigestToStr160(cert.GetHashSHA1, False)) = UCase(ThumbPrintCert) Then
                            Try
                                Log.TRACE("antes de inserir timestamp")
                                ' AddTimestamp returns the index of the new timestamp on this
                                ' signature. Here it is only used for the log lines below.
                                iTSP = FCMS.Signatures(i).AddTimestamp(TSPClient)    'insere a assinatura e o certificado.
                                Log.TRACE("depois de inserir timestamp")
                                Log.TRACE("iTSP=" & iTSP)
                                Log.TRACE("serial=" & HexEncode(FCMS.Signatures(i).Timestamps(iTSP).Info.SerialNumber))
                                Log.TRACE("TSP server=" & RetornaDN(FCMS.Signatures(i).Timestamps(iTSP).Certificates.Certificates(0).SubjectRDN))
                                Log.TRACE("qtde carimbos=" & FCMS.Signatures(i).TimestampCount)
                                carimbou = True
                                Log.TRACEcomSAIDA(Nothing, TSPClient.TSPInfo.CMS, "CarimboTempo")
                            Catch ex As ESecureBlackboxError
                                ' A failure on any one signature ends the loop, so nothing is
                                ' saved even if earlier signatures were already stamped in memory.
                                Throw New QSException(ERRO_INSERIR_CARIMBO_TEMPO, ERRO_INSERIR_CARIMBO_TEMPO_MSG, ex)
                            Catch ex As SocketException
                                Throw New QSException(ERRO_INSERIR_CARIMBO_TEMPO, ERRO_INSERIR_CARIMBO_TEMPO_MSG, ex)
                            Catch ex As Exception
                                Throw ex
                            End Try
                        End If
                        LiberarZerar(cert)
                    Next
                    ' Saving only when something was stamped leaves FCMSStreamOUT's content
                    ' untouched when no thumbprint matched, and the caller gets
                    ' ERRO_CERTIFICADO_NAO_ENCONTRADO instead.
                    If carimbou Then
                        FCMS.Save(FCMSStreamOUT)
                    Else
                        Throw New QSException(ERRO_CERTIFICADO_NAO_ENCONTRADO, ERRO_CERTIFICADO_NAO_ENCONTRADO_MSG)
                    End If
                End If
                ' The input stream is closed here only on success, so the caller cannot reuse it
                ' after a successful call.
                FCMSStream.Close()
                FCMS.Close()
            Catch ex As ESecureBlackboxError
                ' Library and socket errors from opening or saving become
                ' ERRO_INSERIR_CARIMBO_TEMPO. A QSException from inside, such as the not-found
                ' case, passes through unchanged.
                Throw New QSException(ERRO_INSERIR_CARIMBO_TEMPO, ERRO_INSERIR_CARIMBO_TEMPO_MSG, ex)
            Catch ex As SocketException
                Throw New QSException(ERRO_INSERIR_CARIMBO_TEMPO, ERRO_INSERIR_CARIMBO_TEMPO_MSG, ex)
            Catch ex As QSException
                Throw ex
            Catch ex As Exception
                Throw ex
            Finally
                LiberarZerar(FCMS)
                LiberarZerar(cert)
            End Try
        End Sub

        Public Sub ListarCarimboTempoAssinatura(ByVal FCMSStream As Stream,
                                                ByVal ThumbPrintCert As String)
            If FCMSStream Is Nothing Then
                Throw New ArgumentNullException("FCMSStream nulo")
            End If
            If ThumbPrintCert Is Nothing Then ThumbPrintCert = "***TODOS***"
            Dim FCMS As New TElSignedCMSMessage
            Dim cert As TElX509Certificate = Nothing
            Try
                Dim i As Integer = 0
                If Not FCMSStream.CanRead Then
                    Throw New Exception("InserirCarimboTempoAssinatura FCMSStream não pode ser lido")
                End If
                FCMSStream.Position = 0 'importantissimo
                FCMS.Open(FCMSStream)

                For i = 0 To FCMS.SignatureCount - 1
                    cert = RetornaCertificadodoAssinador(FCMS, i)
                    If ThumbPrintCert = "***TODOS***" OrElse ThumbPrintCert.Length = 0 OrElse (Not IsNothing(cert) AndAlso UCase(DigestToStr160(cert.GetHashSHA1, False)) = UCase(ThumbPrintCert)) Then
                        Try
                            If ThumbPrintCert.Length > 0 And ThumbPrintCert <> "***TODOS***" Then
                                Exit For
                            End If
                        Catch ex As Exception
                            Throw ex
                        End Try
                        LiberarZerar(cert)
                    End If
                Next

                FCMSStream.Close()
                FCMS.Close()
            Catch ex As ESecureBlackboxError
                Throw New QSException(ERRO_LISTAR_CARIMBO_TEMPO, ERRO_LISTAR_CARIMBO_TEMPO_MSG, ex)
            Catch ex As SocketException
                Throw New QSException(ERRO_LISTAR_CARIMBO_TEMPO, ERRO_LISTAR_CARIMBO_TEMPO_MSG, ex)
            Catch ex As QSException
                Throw ex
            Catch ex As Exception
                Throw ex
            Finally
                LiberarZerar(FCMS)
                LiberarZerar(cert)
            End Try
        End Sub

        ''' <summary>
        ''' Retorna TElSignedCMSMessage para um conteúdo
        ''' </summary>
        ''' <param name="FCMSStream">Stream para o CMS</param>
        ''' <param name="FCMS">CMS aberto</param>
        Public Sub ValidarCMS(ByVal FCMSStream As Stream,
                             ByRef FCMS As SBCMS.TElSignedCMSMessage)
            ' Only parses. The stream is read from its start into the caller's FCMS, which must
            ' already exist. No signature is checked here, and parse errors reach the caller as
            ' ERRO_PKCS7INAVALIDO.
            If FCMSStream Is Nothing Then
                Throw New ArgumentNullException("FCMSStream nulo")
            End If
            If FCMS Is Nothing Then
                Throw New ArgumentNullException("FCMS nulo")
            End If
            Try
                If Not FCMSStream.CanRead Then
                    Throw New Exception("ValidarCMS FCMSStream não pode ser lido")
                End If
                FCMSStream.Position = 0 'importantissimo
                FCMS.Open(FCMSStream)
            Catch ex As ESecureBlackboxError
                Throw New QSException(ERRO_PKCS7INAVALIDO, ERRO_PKCS7INAVALIDO_MSG, ex)
            Catch ex As SocketException
                Throw New QSException(ERRO_PKCS7INAVALIDO, ERRO_PKCS7INAVALIDO_MSG, ex)
            Catch ex As QSException
                Throw ex
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Classifies a certificate by substring tests on the identifier of its first policy only.
        ''' Later policies are ignored, and a certificate without policies or with no matching
        ''' pattern gives an empty string. The order of tests matters: "2.16.76.1.2.101" also
        ''' contains "2.16.76.1.2.1", so the A1 test excludes anything containing "2.16.76.1.2.10",
        ''' which lets it reach the S1 test. A null certificate throws.
        ''' </summary>
        Public Function RetornarTIPO_ICPBRASIL(ByVal Certificado As TElX509Certificate) As String
            Dim TipoCertificado As String = ""
            Dim OID_Politica_Cert As String = ""
            If Certificado.Extensions.CertificatePolicies.Count > 0 Then
                OID_Politica_Cert = OIDToStr(Certificado.Extensions.CertificatePolicies.PolicyInformation(0).PolicyIdentifier)
                ' Example: "2.16.76.1.2.3.7" fails the A1 and A2 tests and returns A3.
                If OID_Politica_Cert.Contains("2.16.76.1.2.1") AndAlso Not OID_Politica_Cert.Contains("2.16.76.1.2.10") Then
                    TipoCertificado = "A1"
                ElseIf OID_Politica_Cert.Contains("2.16.76.1.2.2") Then
                    TipoCertificado = "A2"
                ElseIf OID_Politica_Cert.Contains("2.16.76.1.2.3") Then
                    TipoCertificado = "A3"
                ElseIf OID_Politica_Cert.Contains("2.16.76.1.2.4") Then
                    TipoCertificado = "A4"
                ElseIf OID_Politica_Cert.Contains("2.16.76.1.2.101") Then
                    TipoCertificado = "S1"
                ElseIf OID_Politica_Cert.Contains("2.16.76.1.2.102") Then
                    TipoCertificado = "S2"
                ElseIf OID_Politica_Cert.Contains("2.16.76.1.2.103") Then
                    TipoCertificado = "S3"
                ElseIf OID_Politica_Cert.Contains("2.16.76.1.2.104") Then
                    TipoCertificado = "S4"
                Else
                    TipoCertificado = ""
                End If
            End If
            Return TipoCertificado
        End Function

        ''' <summary>
        ''' Reads fixed-width fields from each subject alternative name entry into atributos,
        ''' choosing the keys by the entry's OtherName OID. Entries with other OIDs add nothing. The
        ''' caller's dictionary must not already hold these keys, and the certificate must not
        ''' repeat one of these OIDs, because Dictionary.Add throws on a duplicate key.
        ''' </summary>
        Public Sub RetornarTIPO_Atributos_ICP_BRASIL(ByVal Certificado As TElX509Certificate,
                                                     ByRef atributos As Dictionary(Of String, String))
            Dim i As Integer
            Dim valorAtributo As String = ""
            ' A certificate with no subject alternative names leaves atributos unchanged.
            If Certificado.Extensions.SubjectAlternativeName.Content.Count > 0 Then
                For i = 0 To Certificado.Extensions.SubjectAlternativeName.Content.Count - 1
                    ' The value bytes become a string. Its first two characters are dropped (Mid
                    ' is 1-based, so it starts at the third) and surrounding spaces are trimmed.
                    ' All positions below count from this trimmed text.
                    valorAtributo = (Trim(Mid(StringOfBytes(Certificado.Extensions.SubjectAlternativeName.Content.Names(i).OtherName.Value), 3)))
                    Select Case OIDToStr(Certificado.Extensions.SubjectAlternativeName.Content.Names(i).OtherName.OID)
                        Case "2.16.76.1.3.1"
                            ' Slices of 8, 11, 11, 15 and 6 characters starting at positions 1, 9,
                            ' 20, 31 and 46, so a 51-character value fills all five. When the text
                            ' is shorter, Mid returns a shorter or empty string instead of
                            ' throwing.
                            atributos.Add("DATANASC", Mid(valorAtributo, 1, 8))
                            atributos.Add("CPF", Mid(valorAtributo, 9, 11))
                            atributos.Add("NIS", Mid(valorAtributo, 20, 11))
                            atributos.Add("RG", Mid(valorAtributo, 31, 15))
                            atributos.Add("EMISSOR", Mid(valorAtributo, 46, 6))
                        Case "2.16.76.1.3.6"
                            atributos.Add("CEI",
                                          Mid(valorAtributo, 1, 12))
                        Case "2.16.76.1.3.5"
                            ' Slices of 12, 3, 4 and 22 characters starting at positions 1, 13, 16
                            ' and 20, so a 41-character value fills all four keys.
                            atributos.Add("TITULO",
                                          Mid(valorAtributo, 1, 12))
                            atributos.Add("ZONA",
                                          Mid(valorAtributo, 13, 3))
                            atributos.Add("SECAO",
                                          Mid(valorAtributo, 16, 4))
                            atributos.Add("MUNICIPIO",
                                          Mid(valorAtributo, 20, 22))
                        Case "2.16.76.1.3.4"
                            ' Same layout as the first case, stored under keys with a PJ prefix.
                            atributos.Add("PJDATANASC", Mid(valorAtributo, 1, 8))
                            atributos.Add("PJCPF", Mid(valorAtributo, 9, 11))
                            atributos.Add("PJNIS", Mid(valorAtributo, 20, 11))
                            atributos.Add("PJRG", Mid(valorAtributo, 31, 15))
                            atributos.Add("PJEMISSOR", Mid(valorAtributo, 46, 6))
                        Case "2.16.76.1.3.2"
                            ' This case and the next store the whole trimmed value without
                            ' slicing.
                            atributos.Add("PJNOMERESP", valorAtributo)
                        Case "2.16.76.1.3.3"
                            atributos.Add("CNPJ", valorAtributo)
                        Case "2.16.76.1.3.7"
                            atributos.Add("PJCEI", Mid(valorAtributo, 1, 12))
                    End Select
                Next
            End If
        End Sub


        ''' <summary>
        ''' Builds a list of the key-usage flags set in the certificate, each name followed by a
        ''' semicolon, in a fixed order. Example: digital signature plus non-repudiation gives
        ''' "CERT_DIGITAL_SIGNATURE_KEY_USAGE;CERT_NON_REPUDIATION_KEY_USAGE;". No flags give an
        ''' empty string, and splitting on ';' leaves an empty last item.
        ''' </summary>
        Public Function RetornarKEY_USAGE(ByVal Certificado As TElX509Certificate) As String
            Dim KEY_USAGE As String = ""
            If (Certificado.Extensions.KeyUsage.CRLSign = True) Then
                KEY_USAGE = KEY_USAGE & "CERT_OFFLINE_CRL_SIGN_KEY_USAGE;" '1
            End If
            If (Certificado.Extensions.KeyUsage.DataEncipherment = True) Then
                KEY_USAGE = KEY_USAGE & "CERT_DATA_ENCIPHERMENT_KEY_USAGE;" '2
            End If
            If (Certificado.Extensions.KeyUsage.DecipherOnly = True) Then
                KEY_USAGE = KEY_USAGE & "CERT_DECIPHERONLY_KEY_USAGE;" '3
            End If
            If (Certificado.Extensions.KeyUsage.DigitalSignature = True) Then
                KEY_USAGE = KEY_USAGE & "CERT_DIGITAL_SIGNATURE_KEY_USAGE;" '4
            End If
            If (Certificado.Extensions.KeyUsage.EncipherOnly = True) Then
                KEY_USAGE = KEY_USAGE & "CERT_ENCIPHERONLY_KEY_USAGE;" '5
            End If
            If (Certificado.Extensions.KeyUsage.KeyAgreement = True) Then
                KEY_USAGE = KEY_USAGE & "CERT_KEY_AGREEMENT_KEY_USAGE;" '6
            End If
            If (Certificado.Extensions.KeyUsage.KeyCertSign = True) Then
                KEY_USAGE = KEY_USAGE & "CERT_KEY_CERT_SIGN_KEY_USAGE;" '7
            End If
            If (Certificado.Extensions.KeyUsage.KeyEncipherment = True) Then
                KEY_USAGE = KEY_USAGE & "CERT_KEY_ENCIPHERMENT_KEY_USAGE;" '8
            End If
            If (Certificado.Extensions.KeyUsage.NonRepudiation = True) Then
                KEY_USAGE = KEY_USAGE & "CERT_NON_REPUDIATION_KEY_USAGE;" '9
            End If
            Return KEY_USAGE
        End Function
        ''' <summary>
        ''' Same pattern for extended key usages, in a fixed order with a trailing semicolon.
        ''' Example: client authentication plus e-mail protection gives
        ''' "CLIENT_AUTH;EMAIL_PROTECTION;".
        ''' </summary>
        Public Function RetornarENHANCED_KEY_USAGE(ByVal Certificado As TElX509Certificate) As String
            Dim ENHANCED_KEY_USAGE As String = ""
            If (Certificado.Extensions.ExtendedKeyUsage.ClientAuthentication = True) Then
                ENHANCED_KEY_USAGE = ENHANCED_KEY_USAGE & "CLIENT_AUTH;" '1
            End If
            If (Certificado.Extensions.ExtendedKeyUsage.CodeSigning = True) Then
                ENHANCED_KEY_USAGE = ENHANCED_KEY_USAGE & "CODE_SIGNING;" '2
            End If
            If (Certificado.Extensions.ExtendedKeyUsage.EmailProtection = True) Then
                ENHANCED_KEY_USAGE = ENHANCED_KEY_USAGE & "EMAIL_PROTECTION;" '3
            End If
            If (Certificado.Extensions.ExtendedKeyUsage.OCSPSigning = True) Then
                ENHANCED_KEY_USAGE = ENHANCED_KEY_USAGE & "OCSP_SIGNING;" '4
            End If
            If (Certificado.Extensions.ExtendedKeyUsage.ServerAuthentication = True) Then
                ENHANCED_KEY_USAGE = ENHANCED_KEY_USAGE & "SERVER_AUTH;" '5
            End If
            If (Certificado.Extensions.ExtendedKeyUsage.TimeStamping = True) Then
                ENHANCED_KEY_USAGE = ENHANCED_KEY_USAGE & "TIMESTAMPING;" '6
            End If
            Return ENHANCED_KEY_USAGE
        End Function

        ''' <summary>
        ''' Verifica se o conteúdo é um CMS
        ''' </summary>
        ''' <param name="Conteudo">conteúdo a ser validado</param>
        ''' <returns>true ou false</returns>
        Public Function VerificaCMS(ByVal Conteudo As Stream) As Boolean
            ' Counts the stream as CMS exactly when TElSignedCMSMessage.Open succeeds from
            ' position 0. Any exception of any type gives False; only a null stream throws.
            If Conteudo Is Nothing Then
                Throw New ArgumentNullException("Conteudo nulo")
            End If
            Dim FCMS As TElSignedCMSMessage = Nothing
            Try
                Conteudo.Position = 0
                FCMS = New TElSignedCMSMessage
                FCMS.Open(Conteudo)
                Return True
            Catch ex As Exception
                Return False
            Finally
                If Not FCMS Is Nothing Then FCMS.Close()
                LiberarZerar(FCMS)
            End Try
        End Function

        ''' <summary>
        ''' Transforma um conteúdo em um objeto MIME
        ''' </summary>
        ''' <param name="Conteudo">conteúdo original</param>
        ''' <param name="ContentType">content-type original</param>
        Public Sub CodificarMIME(ByVal Conteudo As Stream,
                                 ByVal ContentType As String,
                                 ByVal FileName As String,
                                 ByRef ConteudoMIME As Stream)
            ' Wraps the content as one attachment part and writes that part into ConteudoMIME. A
            ' missing content type falls back to application/octet-stream, and a missing file name
            ' to a random one from Path.GetRandomFileName, so two encodings of the same data can
            ' differ. Conteudo must be readable and seekable, ConteudoMIME must be writable and
            ' resizable, and a non-zero Assemble result throws ERRO_GENERICO.
            Dim Message As TElMessage = Nothing
            Dim Part As TElMessagePart = Nothing

            Try
                ' Rewound so the whole content is attached even if an earlier read left the stream
                ' at its end.
                Conteudo.Position = 0
                Log.TRACE("CodificarMIME - ")
                Message = New TElMessage(True, "DESKSIGNER")
                If IsNothing(ContentType) OrElse ContentType.Length <= 0 Then ContentType = "application/octet-stream"
                If IsNothing(FileName) OrElse FileName.Length <= 0 Then FileName = Path.GetRandomFileName()
                Log.TRACE("CodificarMIME - Conteudo.Length=" & Conteudo.Length)
                Log.TRACE("CodificarMIME - ContentType=" & ContentType)
                Log.TRACE("CodificarMIME - FileName=" & FileName)
                ' Conteudo.Length sets how many bytes the part takes, so everything from position
                ' 0 to the end is attached.
                Part = Message.AttachData(ContentType,
                                          FileName,
                                          Conteudo,
                                          Conteudo.Length,
                                          True)
                ' The stream may hold an earlier call's MIME, which must not stay before or after this one.
                ConteudoMIME.SetLength(0)
                ' Only the part is assembled, not the enclosing TElMessage. The return value is
                ' checked next instead of relying on an exception.
                Dim salvouMIME As Integer = Part.Assemble(ConteudoMIME)
                Log.TRACE("CodificarMIME - ret=" & salvouMIME)
                If salvouMIME <> 0 Then
                    Throw New QSException(ERRO_GENERICO, ERRO_GENERICO_MSG & " - erro ao codificar MIME")
                End If
                Log.TRACE("CodificarMIME - ConteudoMIME.Length=" & ConteudoMIME.Length)
                Log.TRACEcomSAIDA(ConteudoMIME, Nothing, "MIME")
            Catch ex As Exception
                Throw ex
            Finally
                LiberarZerar(Part)
                LiberarZerar(Message)
            End Try
        End Sub

        ''' <summary>
        ''' Assina e criptografa o conteúdo
        ''' </summary>
        ''' <param name="Certificado">certificado de assinatura</param>
        ''' <param name="Chain">certificados cadeia certificado de assinatura</param>
        ''' <param name="bMIME">true para converter pra mime</param>
        ''' <param name="ContentType">content type da mensagem</param>
        ''' <param name="RecipientCerts">certificados para criptografar</param>
        Public Sub AssinarCriptografar(ByVal Certificado As TElX509Certificate,
                                       ByVal Chain As TElMemoryCertStorage,
                                       ByVal bMIME As Boolean,
                                       ByVal ContentType As String,
                                       ByVal RecipientCerts As TElMemoryCertStorage)

        End Sub

        ''' <summary>
        ''' Options for one distributed signing, filled from the XML by ObterParametrosAssinatura
        ''' and read by the Pre steps.
        ''' </summary>
        Friend Class QSParametrosAssinaturadistributed
            Public SignaturePolicyIdentifier As New PRIRAVIKSignaturePolicy
            Public CommitmentTypeIndication As New PRIRAVIKCommitmentTypeIndication
            Public SignerLocation As New PRIRAVIKSignerLocation
            ''' <summary>
            ''' Set when the DETACHED tag is exactly SIM. The new package then leaves the content
            ''' out, like the Detached field of the outer class.
            ''' </summary>
            Public Detached As Boolean = False
            Public CodificarMIME As Boolean = False
            Public HashID As String = Nothing
            Public Descricao As String = Nothing
            Public NomeArquivo As String = Nothing
        End Class
        ''' <summary>
        ''' First distributed step. It builds a new package over bufferOriginal, adds one
        ''' SHA-256/RSA signature with the XML's attributes and a signing time, and starts an
        ''' asynchronous signature. preAssinatura receives the unfinished package and
        ''' solicitacaoAssinatura the XML-encoded request, both rewound. indiceAssinatura must be
        ''' kept and passed with preAssinatura to MontarPacoteAssinadoDistribuido.
        ''' </summary>
        Public Sub PreAssinarDistribuido(ByVal bufferOriginal As Stream,
                                         ByVal XMLParametrosAssinatura As String,
                                         ByRef indiceAssinatura As Integer,
                                         ByRef preAssinatura As Stream,
                                         ByRef solicitacaoAssinatura As Stream)

            Dim FCMS As TElSignedCMSMessage = Nothing
            Dim ds As TElDCAsyncState = Nothing
            Dim enc As TElDCXMLEncoding = Nothing

            Try
                Dim qsParametrosAssinatura As New QSParametrosAssinaturadistributed
                ' The XML is parsed first, so malformed XML fails as ERRO_XML_INVALIDO before any
                ' package is built.
                ObterParametrosAssinatura(XMLParametrosAssinatura, qsParametrosAssinatura)
                SetarLicencaELDOS()
                FCMS = New TElSignedCMSMessage
                bufferOriginal.Position = 0
                FCMS.CreateNew(bufferOriginal,
                               0,
                               bufferOriginal.Length)
                ' Only the exact text SIM in DETACHED produces a detached package. Any other text,
                ' including lower case, gives an attached one.
                FCMS.Detached = qsParametrosAssinatura.Detached
                indiceAssinatura = FCMS.AddSignature

                ' The same option value is set again in MontarPacoteAssinadoDistribuido before the
                ' signature is completed.
                FCMS.Signatures(indiceAssinatura).SigningOptions = 3 + 4 + 16 'atributos assinados obrigatorios
                ' The digest and signature algorithm are fixed at SHA-256 with RSA here, whatever
                ' intHashAlg holds.
                FCMS.Signatures(indiceAssinatura).DigestAlgorithm = SB_ALGORITHM_DGST_SHA256
                FCMS.Signatures(indiceAssinatura).PublicKeyAlgorithm = SB_CERT_ALGORITHM_SHA256_RSA_ENCRYPTION

                PreencheSignaturePolicyIdentifier(FCMS,
                                                  qsParametrosAssinatura.SignaturePolicyIdentifier,
                                                  indiceAssinatura)
                PreencheCommitmentTypeIndication(FCMS,
                                                 qsParametrosAssinatura.CommitmentTypeIndication,
                                                 indiceAssinatura)
                ' A signing time is always requested here, unlike Assinar, where
                ' bIncluirDataHoraAssinatura decides.
                PreenchebIncluirDataHoraAssinatura(FCMS,
                                                   True,
                                                   indiceAssinatura)
                PreencheSignerLocation(FCMS,
                                       qsParametrosAssinatura.SignerLocation,
                                       indiceAssinatura)
                ' The file name and description go through helper methods here, not through the
                ' attribute steps written out inside Assinar.
                PreencheNomeArquivoAssinado(FCMS,
                                            qsParametrosAssinatura.NomeArquivo,
                                            indiceAssinatura)
                PreencheDescricao(FCMS,
                                  qsParametrosAssinatura.Descricao,
                                  indiceAssinatura)

                ' InitiateAsyncSign fills ds with the request for the signing side. The package is
                ' saved only after this, so the saved copy matches the state in ds.
                FCMS.Signatures(indiceAssinatura).InitiateAsyncSign(ds)
                ' Rewound so the caller reads the unfinished package from its start.
                ' MontarPacoteAssinadoDistribuido opens it later without rewinding.
                FCMS.Save(preAssinatura)
                preAssinatura.Position = 0
                enc = New TElDCXMLEncoding
                ' The request is written in the XML encoding that Assinardistribuido's server
                ' reads.
                ds.SaveToStream(solicitacaoAssinatura, enc)
                solicitacaoAssinatura.Position = 0

                FCMS.Close()
            Catch ex As ESecureBlackboxError
                ' Every failure is logged with the generic code and then reaches the caller.
                ' Library and socket errors are wrapped as ERRO_ASSINATURA, and everything else is
                ' rethrown.
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw New QSException(ERRO_ASSINATURA, ERRO_ASSINATURA_MSG, ex)
            Catch ex As SocketException
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw New QSException(ERRO_ASSINATURA, ERRO_ASSINATURA_MSG, ex)
            Catch ex As QSException
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw ex
            Catch ex As Exception
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw ex
            Finally
                LiberarZerar(enc)
                LiberarZerar(ds)
                LiberarZerar(FCMS)
            End Try
        End Sub
        ''' <summary>
        ''' First distributed step for a co-signature. It opens the signed package in
        ''' bufferAssinado, attaches bufferOriginal when that package is detached, and adds one new
        ''' signature set up as in PreAssinarDistribuido. A detached package without original
        ''' content throws ERRO_ASSINATURA_NAO_ANEXADO_DOC. For an attached package, bufferOriginal
        ''' may be Nothing and is not read.
        ''' </summary>
        Public Sub PreCOAssinarDistribuido(ByVal bufferOriginal As Stream,
                                         ByVal bufferAssinado As Stream,
                                         ByVal XMLParametrosAssinatura As String,
                                         ByRef indiceAssinatura As Integer,
                                         ByRef preAssinatura As Stream,
                                         ByRef solicitacaoAssinatura As Stream)

            Dim FCMS As TElSignedCMSMessage = Nothing
            Dim ds As TElDCAsyncState = Nothing
            Dim enc As TElDCXMLEncoding = Nothing
            Try
                Dim qsParametrosAssinatura As New QSParametrosAssinaturadistributed
                ObterParametrosAssinatura(XMLParametrosAssinatura, qsParametrosAssinatura)
                SetarLicencaELDOS()
                FCMS = New TElSignedCMSMessage
                bufferAssinado.Position = 0
                ' The existing package is opened from position 0. Its earlier signatures stay as
                ' they are, and the new one is appended.
                FCMS.Open(bufferAssinado)

                If FCMS.Detached Then
                    If Not bufferOriginal Is Nothing Then
                        bufferOriginal.Position = 0
                        ' The original is attached so the new signer digests the same data that
                        ' the detached signatures cover.
                        FCMS.Content.Init(bufferOriginal, 0, bufferOriginal.Length)
                    Else
                        Throw New QSException(ERRO_ASSINATURA_NAO_ANEXADO_DOC, ERRO_ASSINATURA_NAO_ANEXADO_DOC_MSG)
                    End If
                End If
                ' The index AddSignature returns points past the earlier signers. The assembly
                ' step needs it to find this signature among them.
                indiceAssinatura = FCMS.AddSignature

                FCMS.Signatures(indiceAssinatura).SigningOptions = 3 + 4 + 16 'atributos assinados obrigatorios
                FCMS.Signatures(indiceAssinatura).DigestAlgorithm = SB_ALGORITHM_DGST_SHA256
                FCMS.Signatures(indiceAssinatura).PublicKeyAlgorithm = SB_CERT_ALGORITHM_SHA256_RSA_ENCRYPTION

                PreencheSignaturePolicyIdentifier(FCMS,
                                                  qsParametrosAssinatura.SignaturePolicyIdentifier,
                                                  indiceAssinatura)
                PreencheCommitmentTypeIndication(FCMS,
                                                 qsParametrosAssinatura.CommitmentTypeIndication,
                                                 indiceAssinatura)
                PreenchebIncluirDataHoraAssinatura(FCMS,
                                                   True,
                                                   indiceAssinatura)
                PreencheSignerLocation(FCMS,
                                       qsParametrosAssinatura.SignerLocation,
                                       indiceAssinatura)
                PreencheNomeArquivoAssinado(FCMS,
                                            qsParametrosAssinatura.NomeArquivo,
                                            indiceAssinatura)
                PreencheDescricao(FCMS,
                                  qsParametrosAssinatura.Descricao,
                                  indiceAssinatura)

                FCMS.Signatures(indiceAssinatura).InitiateAsyncSign(ds)
                FCMS.Save(preAssinatura)
                preAssinatura.Position = 0
                enc = New TElDCXMLEncoding
                ds.SaveToStream(solicitacaoAssinatura, enc)
                solicitacaoAssinatura.Position = 0

                FCMS.Close()
            Catch ex As ESecureBlackboxError
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw New QSException(ERRO_ASSINATURA, ERRO_ASSINATURA_MSG, ex)
            Catch ex As SocketException
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw New QSException(ERRO_ASSINATURA, ERRO_ASSINATURA_MSG, ex)
            Catch ex As QSException
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw ex
            Catch ex As Exception
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw ex
            Finally
                LiberarZerar(enc)
                LiberarZerar(ds)
                LiberarZerar(FCMS)
            End Try
        End Sub

        ''' <summary>
        ''' Signing side of the distributed flow. It runs solicitacaoAssinatura through a
        ''' TElDCStandardServer with one X.509 sign handler and writes the answer to
        ''' assinaturaDistribuida, rewound for the caller. cadeiaAssinador is optional. SerialCertif
        ''' returns the certificate's serial number as hex.
        ''' </summary>
        Public Sub Assinardistribuido(ByVal certificadoAssinador As TElX509Certificate,
                                      ByVal cadeiaAssinador As TElMemoryCertStorage,
                                      ByVal solicitacaoAssinatura As Stream,
                                      ByRef assinaturaDistribuida As Stream,
                                      ByRef SerialCertif As String,
                                      ByVal CertificadoB64 As String)

            Dim sig As TElDCStandardServer = Nothing
            Dim cert As TElDCX509SignOperationHandler = Nothing
            Dim chain As TElMemoryCertStorage = Nothing

            Try
                SetarLicencaELDOS()
                ' The server signs the request with the certificate's key and includes its
                ' chain, then writes the answer the assembly step loads.
                chain = New TElMemoryCertStorage
                ' The signer's certificate goes into the storage first, with the second argument
                ' True. Certificates from the optional chain follow with False.
                chain.Add(certificadoAssinador, True)
                If Not cadeiaAssinador Is Nothing Then
                    For i As Integer = 0 To cadeiaAssinador.Count - 1
                        chain.Add(cadeiaAssinador.Certificates(i), False)
                    Next
                End If
                ' The handler works from the storage holding the signer and its chain. The server
                ' then routes the request to this one handler.
                cert = New TElDCX509SignOperationHandler
                cert.CertStorage = chain
                sig = New TElDCStandardServer
                sig.AddOperationHandler(cert)
                solicitacaoAssinatura.Position = 0
                ' Request and answer both use the XML encoding, the same one the Pre steps wrote
                ' and MontarPacoteAssinadoDistribuido reads.
                sig.Process(solicitacaoAssinatura, assinaturaDistribuida, New TElDCXMLEncoding, New TElDCXMLEncoding)
                assinaturaDistribuida.Position = 0
                SerialCertif = HexEncode(certificadoAssinador.SerialNumber)
            Catch ex As ESecureBlackboxError
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw New QSException(ERRO_ASSINATURA, ERRO_ASSINATURA_MSG, ex)
            Catch ex As SocketException
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw New QSException(ERRO_ASSINATURA, ERRO_ASSINATURA_MSG, ex)
            Catch ex As QSException
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw ex
            Catch ex As Exception
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw ex
            Finally
                ' Only the objects created in this method are freed. certificadoAssinador and
                ' cadeiaAssinador stay with the caller.
                LiberarZerar(chain)
                LiberarZerar(cert)
                LiberarZerar(sig)
            End Try
        End Sub

        ''' <summary>
        ''' Final distributed step. It loads the signing answer into a TElDCAsyncState, opens the
        ''' unfinished package from preAssinatura, completes the signature at indiceAssinatura and
        ''' saves the finished package. preAssinatura is opened from its current position, so it
        ''' must sit at its start, and indiceAssinatura must be the value the matching Pre step
        ''' returned.
        ''' </summary>
        Public Sub MontarPacoteAssinadoDistribuido(ByVal preAssinatura As Stream,
                                                   ByVal assinaturaDistribuida As Stream,
                                                   ByVal indiceAssinatura As Integer,
                                                   ByRef pacoteAssinadoCMS As Stream)
            Dim ds As TElDCAsyncState = Nothing
            Dim enc As TElDCXMLEncoding = Nothing
            Dim FCMS As TElSignedCMSMessage = Nothing
            Try
                SetarLicencaELDOS()
                ds = New TElDCAsyncState
                enc = New TElDCXMLEncoding
                assinaturaDistribuida.Position = 0
                ' The answer must be loaded with the same XML encoding that Assinardistribuido
                ' wrote it in.
                ds.LoadFromStream(assinaturaDistribuida, enc)
                FCMS = New TElSignedCMSMessage
                FCMS.Open(preAssinatura)
                ' The same options the Pre steps set before starting the asynchronous signature.
                FCMS.Signatures(indiceAssinatura).SigningOptions = 3 + 4 + 16
                ' CompleteAsyncSign puts the signing side's result into the pending signature. The
                ' index must name the signature the Pre step prepared, not an earlier signer's.
                FCMS.Signatures(indiceAssinatura).CompleteAsyncSign(ds)
                ' Rewound after saving, so callers and wrappers read the finished package from its
                ' first byte.
                FCMS.Save(pacoteAssinadoCMS)
                pacoteAssinadoCMS.Position = 0
                FCMS.Close()
            Catch ex As ESecureBlackboxError
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw New QSException(ERRO_ASSINATURA, ERRO_ASSINATURA_MSG, ex)
            Catch ex As SocketException
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw New QSException(ERRO_ASSINATURA, ERRO_ASSINATURA_MSG, ex)
            Catch ex As QSException
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw ex
            Catch ex As Exception
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw ex
            Finally
                LiberarZerar(enc)
                LiberarZerar(ds)
                LiberarZerar(FCMS)
            End Try
        End Sub


#Region "Donet"
        ''' <summary>
        ''' The text is not Base64-decoded here, despite the parameter name. Its ASCII bytes are
        ''' what gets signed, so a non-ASCII character such as é is signed as '?'. Both outputs are
        ''' returned as Base64 strings made from the whole buffers.
        ''' </summary>
        Public Sub PreAssinarDistribuido_EntradaTextoB64(ByVal TextoOriginalB64 As String,
                          ByVal XMLParametrosAssinatura As String,
                          ByRef indiceAssinatura As Integer,
                          ByRef preAssinaturaB64 As String,
                          ByRef solicitacaoAssinaturaB64 As String)
            'O formato espera um XML com os seguintes campos:
            '<DADOS>
            'Informações para criação do atributo SignaturePolicyIdentifier (opcional):
            ' <SignaturePolicyIdentifier Incluir="SIM|NAO" Assinar="SIM|NAO">  '<-- valores possíveis para os atributos: SIM e NAO
            '  <OID>oid.definido.pela.empresa</OID>
            ' </SignaturePolicyIdentifier>
            ' 
            '  Informações para criação do atributo CommitmentTypeIndication (opcional):
            ' <CommitmentTypeIndication Incluir="SIM|NAO" Assinar="SIM|NAO">
            '   <OID>oid.definido.pela.empresa</OID>
            '  </SignaturePolicyIdentifier>

            '  Informações para criação do atributo SignerLocation (opcional):
            '<SignerLocation Incluir="SIM|NAO" Assinar="SIM|NAO">  
            '  <LOCALIDADE></LOCALIDADE>
            '  <PAIS></PAIS>
            ' <SignerLocation>
            Dim caminhoArquivoOriginal As Stream = Nothing
            Dim preAssinatura As MemoryStream = Nothing
            Dim solicitacaoAssinatura As MemoryStream = Nothing
            Try
                preAssinatura = New MemoryStream()
                solicitacaoAssinatura = New MemoryStream()

                caminhoArquivoOriginal = ConverterStringASCIIparaStream(TextoOriginalB64)


                Me.PreAssinarDistribuido(caminhoArquivoOriginal,
                                          XMLParametrosAssinatura,
                                          indiceAssinatura,
                                          preAssinatura,
                                          solicitacaoAssinatura)
                ' ToArray takes the whole buffer, so the positions the Pre step left do not matter
                ' here.
                preAssinaturaB64 = ConverterMemoryStreamparaStringB64(preAssinatura)
                solicitacaoAssinaturaB64 = ConverterMemoryStreamparaStringB64(solicitacaoAssinatura)
            Catch ex As ESecureBlackboxError
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw New QSException(ERRO_ASSINATURA, ERRO_ASSINATURA_MSG, ex)
            Catch ex As SocketException
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw New QSException(ERRO_ASSINATURA, ERRO_ASSINATURA_MSG, ex)
            Catch ex As QSException
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw ex
            Catch ex As Exception
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw ex
            Finally
                ' All three streams are freed whatever happens. Only the Base64 strings and the
                ' index leave the method.
                LiberarZerar(caminhoArquivoOriginal)
                LiberarZerar(preAssinatura)
                LiberarZerar(solicitacaoAssinatura)
            End Try
        End Sub
        ''' <summary>
        ''' Same as the text version, but signs the bytes of the file at the given path. The file is
        ''' opened read-only and closed after a successful call.
        ''' </summary>
        Public Sub PreAssinarDistribuido_EntradaArquivo(ByVal CaminhoArquivoOriginal As String,
                          ByVal XMLParametrosAssinatura As String,
                          ByRef indiceAssinatura As Integer,
                          ByRef preAssinaturaB64 As String,
                          ByRef solicitacaoAssinaturaB64 As String)
            'O formato espera um XML com os seguintes campos:
            '<DADOS>
            'Informações para criação do atributo SignaturePolicyIdentifier (opcional):
            ' <SignaturePolicyIdentifier Incluir="SIM|NAO" Assinar="SIM|NAO">  '<-- valores possíveis para os atributos: SIM e NAO
            '  <OID>oid.definido.pela.empresa</OID>
            ' </SignaturePolicyIdentifier>
            ' 
            '  Informações para criação do atributo CommitmentTypeIndication (opcional):
            ' <CommitmentTypeIndication Incluir="SIM|NAO" Assinar="SIM|NAO">
            '   <OID>oid.definido.pela.empresa</OID>
            '  </SignaturePolicyIdentifier>

            '  Informações para criação do atributo SignerLocation (opcional):
            '<SignerLocation Incluir="SIM|NAO" Assinar="SIM|NAO">  
            '  <LOCALIDADE></LOCALIDADE>
            '  <PAIS></PAIS>
            ' <SignerLocation>
            Dim streamArquivoOriginal As Stream = Nothing
            Dim preAssinatura As MemoryStream = Nothing
            Dim solicitacaoAssinatura As MemoryStream = Nothing
            Try
                preAssinatura = New MemoryStream()
                solicitacaoAssinatura = New MemoryStream()

                ' FileMode.Open with read access. A missing file throws FileNotFoundException,
                ' which is logged and rethrown unchanged.
                streamArquivoOriginal = New FileStream(CaminhoArquivoOriginal, FileMode.Open, FileAccess.Read)


                Me.PreAssinarDistribuido(streamArquivoOriginal,
                                          XMLParametrosAssinatura,
                                          indiceAssinatura,
                                          preAssinatura,
                                          solicitacaoAssinatura)
                streamArquivoOriginal.Close()
                preAssinaturaB64 = ConverterMemoryStreamparaStringB64(preAssinatura)
                solicitacaoAssinaturaB64 = ConverterMemoryStreamparaStringB64(solicitacaoAssinatura)
            Catch ex As ESecureBlackboxError
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw New QSException(ERRO_ASSINATURA, ERRO_ASSINATURA_MSG, ex)
            Catch ex As SocketException
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw New QSException(ERRO_ASSINATURA, ERRO_ASSINATURA_MSG, ex)
            Catch ex As QSException
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw ex
            Catch ex As Exception
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw ex
            Finally
                LiberarZerar(streamArquivoOriginal)
                LiberarZerar(preAssinatura)
                LiberarZerar(solicitacaoAssinatura)
            End Try
        End Sub

        ''' <summary>
        ''' Co-sign variant. The signed package arrives Base64-encoded, while the original, if
        ''' given, is taken as ASCII text as in PreAssinarDistribuido_EntradaTextoB64. Passing
        ''' Nothing for the text is accepted only when the package is attached.
        ''' </summary>
        Public Sub PreCOAssinarDistribuido_EntradaTextoB64(ByVal TextoOriginalB64 As String,
                                                           ByVal PAcoteAssinadoB64 As String,
                                                           ByVal XMLParametrosAssinatura As String,
                                                           ByRef indiceAssinatura As Integer,
                                                           ByRef preAssinaturaB64 As String,
                                                           ByRef solicitacaoAssinaturaB64 As String)
            'O formato espera um XML com os seguintes campos:
            '<DADOS>
            'Informações para criação do atributo SignaturePolicyIdentifier (opcional):
            ' <SignaturePolicyIdentifier Incluir="SIM|NAO" Assinar="SIM|NAO">  '<-- valores possíveis para os atributos: SIM e NAO
            '  <OID>oid.definido.pela.empresa</OID>
            ' </SignaturePolicyIdentifier>
            ' 
            '  Informações para criação do atributo CommitmentTypeIndication (opcional):
            ' <CommitmentTypeIndication Incluir="SIM|NAO" Assinar="SIM|NAO">
            '   <OID>oid.definido.pela.empresa</OID>
            '  </SignaturePolicyIdentifier>

            '  Informações para criação do atributo SignerLocation (opcional):
            '<SignerLocation Incluir="SIM|NAO" Assinar="SIM|NAO">  
            '  <LOCALIDADE></LOCALIDADE>
            '  <PAIS></PAIS>
            ' <SignerLocation>
            Dim caminhoArquivoOriginal As MemoryStream = Nothing
            Dim preAssinatura As MemoryStream = Nothing
            Dim solicitacaoAssinatura As MemoryStream = Nothing
            Dim PacoteAssinado As MemoryStream = Nothing
            Try
                preAssinatura = New MemoryStream()
                solicitacaoAssinatura = New MemoryStream()
                ' Invalid Base64 makes Convert.FromBase64String throw a FormatException, which is
                ' logged and rethrown.
                PacoteAssinado = New MemoryStream(Convert.FromBase64String(PAcoteAssinadoB64))
                If TextoOriginalB64 IsNot Nothing Then
                    caminhoArquivoOriginal = ConverterStringASCIIparaStream(TextoOriginalB64)
                End If

                Me.PreCOAssinarDistribuido(caminhoArquivoOriginal,
                                           PacoteAssinado,
                                          XMLParametrosAssinatura,
                                          indiceAssinatura,
                                          preAssinatura,
                                          solicitacaoAssinatura)
                preAssinaturaB64 = ConverterMemoryStreamparaStringB64(preAssinatura)
                solicitacaoAssinaturaB64 = ConverterMemoryStreamparaStringB64(solicitacaoAssinatura)
            Catch ex As ESecureBlackboxError
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw New QSException(ERRO_ASSINATURA, ERRO_ASSINATURA_MSG, ex)
            Catch ex As SocketException
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw New QSException(ERRO_ASSINATURA, ERRO_ASSINATURA_MSG, ex)
            Catch ex As QSException
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw ex
            Catch ex As Exception
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw ex
            Finally
                LiberarZerar(caminhoArquivoOriginal)
                LiberarZerar(preAssinatura)
                LiberarZerar(solicitacaoAssinatura)
            End Try
        End Sub
        ''' <summary>
        ''' File-path variant of the co-sign step. Both files are opened read-only, and the original
        ''' path may be Nothing, which PreCOAssinarDistribuido accepts only for an attached package.
        ''' </summary>
        Public Sub PreCOAssinarDistribuido_EntradaArquivo(ByVal CaminhoArquivoOriginal As String,
                                                          ByVal CaminhoArquivoPacoteAssinado As String,
                                                          ByVal XMLParametrosAssinatura As String,
                                                          ByRef indiceAssinatura As Integer,
                                                          ByRef preAssinaturaB64 As String,
                                                          ByRef solicitacaoAssinaturaB64 As String)
            'O formato espera um XML com os seguintes campos:
            '<DADOS>
            'Informações para criação do atributo SignaturePolicyIdentifier (opcional):
            ' <SignaturePolicyIdentifier Incluir="SIM|NAO" Assinar="SIM|NAO">  '<-- valores possíveis para os atributos: SIM e NAO
            '  <OID>oid.definido.pela.empresa</OID>
            ' </SignaturePolicyIdentifier>
            ' 
            '  Informações para criação do atributo CommitmentTypeIndication (opcional):
            ' <CommitmentTypeIndication Incluir="SIM|NAO" Assinar="SIM|NAO">
            '   <OID>oid.definido.pela.empresa</OID>
            '  </SignaturePolicyIdentifier>

            '  Informações para criação do atributo SignerLocation (opcional):
            '<SignerLocation Incluir="SIM|NAO" Assinar="SIM|NAO">  
            '  <LOCALIDADE></LOCALIDADE>
            '  <PAIS></PAIS>
            ' <SignerLocation>
            Dim streamArquivoOriginal As Stream = Nothing
            Dim preAssinatura As MemoryStream = Nothing
            Dim solicitacaoAssinatura As MemoryStream = Nothing
            Dim caminhoPacoteAssinado As Stream = Nothing
            Try
                preAssinatura = New MemoryStream()
                solicitacaoAssinatura = New MemoryStream()
                ' The signed package's path is required; only the original is optional.
                caminhoPacoteAssinado = New FileStream(CaminhoArquivoPacoteAssinado, FileMode.Open, FileAccess.Read)
                If CaminhoArquivoOriginal IsNot Nothing Then
                    streamArquivoOriginal = New FileStream(CaminhoArquivoOriginal, FileMode.Open, FileAccess.Read)
                End If

                Me.PreCOAssinarDistribuido(streamArquivoOriginal,
                                           caminhoPacoteAssinado,
                                          XMLParametrosAssinatura,
                                          indiceAssinatura,
                                          preAssinatura,
                                          solicitacaoAssinatura)
                caminhoPacoteAssinado.Close()
                If streamArquivoOriginal IsNot Nothing Then streamArquivoOriginal.Close()
                preAssinaturaB64 = ConverterMemoryStreamparaStringB64(preAssinatura)
                solicitacaoAssinaturaB64 = ConverterMemoryStreamparaStringB64(solicitacaoAssinatura)
            Catch ex As ESecureBlackboxError
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw New QSException(ERRO_ASSINATURA, ERRO_ASSINATURA_MSG, ex)
            Catch ex As SocketException
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw New QSException(ERRO_ASSINATURA, ERRO_ASSINATURA_MSG, ex)
            Catch ex As QSException
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw ex
            Catch ex As Exception
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw ex
            Finally
                LiberarZerar(streamArquivoOriginal)
                LiberarZerar(caminhoPacoteAssinado)
                LiberarZerar(preAssinatura)
                LiberarZerar(solicitacaoAssinatura)
            End Try
        End Sub

        ''' <summary>
        ''' Finds the signer from an identifier and passes it to Assinardistribuido. The request is
        ''' decoded from Base64 and the answer is encoded back. A valid identifier loads the
        ''' personal certificate and its chain directly. A missing or invalid one opens the
        ''' certificate selection screen.
        ''' </summary>
        Public Sub Assinardistribuido_EntradaIDCertificado(ByVal IDCertificado As String,
                                                           ByVal solicitacaoAssinaturaB64 As String,
                                                           ByRef assinaturaDistribuidaB64 As String,
                                                           ByRef SerialCertif As String,
                                                           ByVal CertificadoB64 As String)
            Dim certificado As TElX509Certificate = Nothing
            Dim solicitacaoAssinatura As MemoryStream = Nothing
            Dim assinaturaDistribuida As MemoryStream = Nothing
            Dim cadeiaAssinador As TElX509CertificateChain = Nothing
            Dim chain As TElMemoryCertStorage = Nothing
            Try
                cadeiaAssinador = New TElX509CertificateChain
                ' The identifier is upper-cased and trimmed before the validity check, so " ab12 "
                ' and "AB12" are treated alike.
                If Not IsNothing(IDCertificado) AndAlso IDCertificado.Length > 0 Then
                    IDCertificado = UCase(IDCertificado)
                    IDCertificado = Trim(IDCertificado)
                    If ValidarIDCertificadoPessoalPassadoValido(IDCertificado) Then
                        certificado = RetornaCertificadoPessoal(IDCertificado,
                                                               cadeiaAssinador)
                    Else
                        'Se ID não é válido chamar tela de escolha para apresentar a tela para o usuário
                        'que o cliente chamou o método errado.
                        RetornaTELAEscolheCertificado(IDCertificado, certificado, cadeiaAssinador, False)
                    End If
                Else
                    'Chamar tela com lista para qual certificado a ser selecionado.
                    RetornaTELAEscolheCertificado(IDCertificado, certificado, cadeiaAssinador, False)
                End If
                ' The request arrives Base64-encoded. Invalid Base64 throws a FormatException,
                ' which is logged and rethrown.
                solicitacaoAssinatura = New MemoryStream(Convert.FromBase64String(solicitacaoAssinaturaB64))
                assinaturaDistribuida = New MemoryStream()

                ' The chain is copied into a memory storage only when it holds certificates.
                ' Otherwise Nothing is passed, and the server storage gets just the signer's
                ' certificate.
                If Not cadeiaAssinador Is Nothing Then
                    If cadeiaAssinador.Count > 0 Then
                        chain = New TElMemoryCertStorage
                        For i As Integer = 0 To cadeiaAssinador.Count - 1
                            chain.Add(cadeiaAssinador.Certificates(i), False)
                        Next
                    End If
                End If

                Assinardistribuido(certificado,
                                   chain,
                                   solicitacaoAssinatura,
                                   assinaturaDistribuida,
                                   SerialCertif,
                                   CertificadoB64)
                ' The answer goes back Base64-encoded. It is the input that
                ' MontarPacoteAssinadoDistribuido_EntradaStringB64 expects.
                assinaturaDistribuidaB64 = Convert.ToBase64String(assinaturaDistribuida.ToArray())
                CertificadoB64 = ""
            Catch ex As ESecureBlackboxError
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw New QSException(ERRO_ASSINATURA, ERRO_ASSINATURA_MSG, ex)
            Catch ex As SocketException
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw New QSException(ERRO_ASSINATURA, ERRO_ASSINATURA_MSG, ex)
            Catch ex As QSException
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw ex
            Catch ex As Exception
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw ex
            Finally
                LiberarZerar(certificado)
                LiberarZerar(solicitacaoAssinatura)
                LiberarZerar(assinaturaDistribuida)
                LiberarZerar(cadeiaAssinador)
                LiberarZerar(chain)
            End Try
        End Sub
        ''' <summary>
        ''' PFX variant of the signing side. The certificate comes from the PFX file opened with the
        ''' given password, and the request and answer are handled in Base64 as in the identifier
        ''' variant.
        ''' </summary>
        Public Sub Assinardistribuido_EntradaPFX(ByVal CaminhoArquivoPFX As String,
                                                 ByVal SenhaArquivoPFX As String,
                                                 ByVal solicitacaoAssinaturaB64 As String,
                                                 ByRef assinaturaDistribuidaB64 As String,
                                                 ByRef SerialCertif As String,
                                                 ByVal CertificadoB64 As String)
            Dim certificado As TElX509Certificate = Nothing
            Dim solicitacaoAssinatura As MemoryStream = Nothing
            Dim assinaturaDistribuida As MemoryStream = Nothing
            Dim cadeiaAssinador As TElX509CertificateChain = Nothing
            Dim chain As TElMemoryCertStorage = Nothing
            Try
                ' The password is used only for this load. The loaded certificate is freed in the
                ' Finally after signing.
                certificado = New TElX509Certificate
                certificado.LoadFromFileAuto(CaminhoArquivoPFX,
                                             SenhaArquivoPFX)
                solicitacaoAssinatura = New MemoryStream(Convert.FromBase64String(solicitacaoAssinaturaB64))
                assinaturaDistribuida = New MemoryStream()

                If Not cadeiaAssinador Is Nothing Then
                    If cadeiaAssinador.Count > 0 Then
                        chain = New TElMemoryCertStorage
                        For i As Integer = 0 To cadeiaAssinador.Count - 1
                            chain.Add(cadeiaAssinador.Certificates(i), False)
                        Next
                    End If
                End If

                ' No chain is passed here, so the server storage holds only the certificate from
                ' the PFX.
                Assinardistribuido(certificado,
                                   chain,
                                   solicitacaoAssinatura,
                                   assinaturaDistribuida,
                                   SerialCertif,
                                   CertificadoB64)

                assinaturaDistribuidaB64 = Convert.ToBase64String(assinaturaDistribuida.ToArray())
            Catch ex As ESecureBlackboxError
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw New QSException(ERRO_ASSINATURA, ERRO_ASSINATURA_MSG, ex)
            Catch ex As SocketException
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw New QSException(ERRO_ASSINATURA, ERRO_ASSINATURA_MSG, ex)
            Catch ex As QSException
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw ex
            Catch ex As Exception
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw ex
            Finally
                LiberarZerar(certificado)
                LiberarZerar(solicitacaoAssinatura)
                LiberarZerar(assinaturaDistribuida)
                LiberarZerar(cadeiaAssinador)
                LiberarZerar(chain)
            End Try
        End Sub

        ''' <summary>
        ''' Base64 wrapper for MontarPacoteAssinadoDistribuido. Both inputs are decoded into new
        ''' streams, which start at position 0 as the assembly step requires, and the finished
        ''' package is returned in Base64.
        ''' </summary>
        Public Sub MontarPacoteAssinadoDistribuido_EntradaStringB64(ByVal preAssinaturaB64 As String,
                                                                    ByVal assinaturaDistribuidaB64 As String,
                                                                    ByVal indiceAssinatura As Integer,
                                                                    ByRef pacoteAssinadoCMSB64 As String)
            Dim preAssinatura As MemoryStream = Nothing
            Dim assinaturaDistribuida As MemoryStream = Nothing
            Dim pacoteAssinado As MemoryStream = Nothing
            Try
                preAssinatura = New MemoryStream(Convert.FromBase64String(preAssinaturaB64))
                assinaturaDistribuida = New MemoryStream(Convert.FromBase64String(assinaturaDistribuidaB64))
                pacoteAssinado = New MemoryStream()
                Me.MontarPacoteAssinadoDistribuido(preAssinatura,
                                                   assinaturaDistribuida,
                                                   indiceAssinatura,
                                                   pacoteAssinado)
                pacoteAssinadoCMSB64 = ConverterMemoryStreamparaStringB64(pacoteAssinado)
            Catch ex As ESecureBlackboxError
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw New QSException(ERRO_ASSINATURA, ERRO_ASSINATURA_MSG, ex)
            Catch ex As SocketException
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw New QSException(ERRO_ASSINATURA, ERRO_ASSINATURA_MSG, ex)
            Catch ex As QSException
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw ex
            Catch ex As Exception
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw ex
            Finally
                LiberarZerar(preAssinatura)
                LiberarZerar(assinaturaDistribuida)
                LiberarZerar(pacoteAssinado)
            End Try
        End Sub
        ''' <summary>
        ''' Same as the Base64 wrapper, but writes the finished package to a file. FileMode.Create
        ''' replaces any file already at that path.
        ''' </summary>
        Public Sub MontarPacoteAssinadoDistribuido_EntradaStringB64_SaidaArquivo(ByVal preAssinaturaB64 As String,
                                                                    ByVal assinaturaDistribuidaB64 As String,
                                                                    ByVal indiceAssinatura As Integer,
                                                                    ByVal caminhoPacoteAssinadoCMS As String)
            Dim preAssinatura As MemoryStream = Nothing
            Dim assinaturaDistribuida As MemoryStream = Nothing
            Dim pacoteAssinado As Stream = Nothing
            Try
                preAssinatura = New MemoryStream(Convert.FromBase64String(preAssinaturaB64))
                assinaturaDistribuida = New MemoryStream(Convert.FromBase64String(assinaturaDistribuidaB64))
                pacoteAssinado = New FileStream(caminhoPacoteAssinadoCMS,
                                                FileMode.Create,
                                                FileAccess.ReadWrite)
                Me.MontarPacoteAssinadoDistribuido(preAssinatura,
                                                   assinaturaDistribuida,
                                                   indiceAssinatura,
                                                   pacoteAssinado)
                ' Closing flushes the package to disk before the method returns. The Finally frees
                ' the stream again on error paths.
                pacoteAssinado.Close()
            Catch ex As ESecureBlackboxError
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw New QSException(ERRO_ASSINATURA, ERRO_ASSINATURA_MSG, ex)
            Catch ex As SocketException
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw New QSException(ERRO_ASSINATURA, ERRO_ASSINATURA_MSG, ex)
            Catch ex As QSException
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw ex
            Catch ex As Exception
                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw ex
            Finally
                LiberarZerar(preAssinatura)
                LiberarZerar(assinaturaDistribuida)
                LiberarZerar(pacoteAssinado)
            End Try
        End Sub
#End Region

#Region "Privada"
        ''' <summary>
        ''' Reads the distributed-signing options from the XML into qsParametrosAssinatura. The
        ''' Incluir, Assinar and DETACHED flags are True only for the exact text SIM, while
        ''' CODIFICAR_CONTEUDO_MIME is upper-cased first, so "sim" turns that one on but leaves the
        ''' others False. Any failure is logged and rethrown as ERRO_XML_INVALIDO.
        ''' </summary>
        Private Sub ObterParametrosAssinatura(ByVal XMLParametrosAssinatura As String,
                                              ByRef qsParametrosAssinatura As QSParametrosAssinaturadistributed)
            Dim ler As clsXMLParam = Nothing
            Try
                ler = New clsXMLParam
                ler.IniciaXMLReader(XMLParametrosAssinatura)

                qsParametrosAssinatura.SignaturePolicyIdentifier.OID = ler.LerValorTAG("SignaturePolicyIdentifier/OID")
                qsParametrosAssinatura.SignaturePolicyIdentifier.Incluir = IIf(ler.LerAtributoTAG("SignaturePolicyIdentifier", "Incluir") = "SIM", True, False)
                qsParametrosAssinatura.SignaturePolicyIdentifier.Assinar = IIf(ler.LerAtributoTAG("SignaturePolicyIdentifier", "Assinar") = "SIM", True, False)

                ' Adds the single commitment OID to the list, so parsing twice into the same
                ' object leaves two entries.
                qsParametrosAssinatura.CommitmentTypeIndication.OID.Add(ler.LerValorTAG("CommitmentTypeIndication/OID"))
                qsParametrosAssinatura.CommitmentTypeIndication.Incluir = IIf(ler.LerAtributoTAG("CommitmentTypeIndication", "Incluir") = "SIM", True, False)
                qsParametrosAssinatura.CommitmentTypeIndication.Assinar = IIf(ler.LerAtributoTAG("CommitmentTypeIndication", "Assinar") = "SIM", True, False)

                qsParametrosAssinatura.SignerLocation.Localidade = ler.LerValorTAG("SignerLocation/LOCALIDADE")
                qsParametrosAssinatura.SignerLocation.Pais = ler.LerValorTAG("SignerLocation/PAIS")
                qsParametrosAssinatura.SignerLocation.Incluir = IIf(ler.LerAtributoTAG("SignerLocation", "Incluir") = "SIM", True, False)
                qsParametrosAssinatura.SignerLocation.Assinar = IIf(ler.LerAtributoTAG("SignerLocation", "Assinar") = "SIM", True, False)

                ' NOME_ARQUIVO_ASSINADO and DESCRICAO_ASSINATURA are later passed to
                ' PreencheNomeArquivoAssinado and PreencheDescricao by the Pre steps.
                qsParametrosAssinatura.NomeArquivo = ler.LerValorTAG("NOME_ARQUIVO_ASSINADO")
                qsParametrosAssinatura.Detached = IIf(ler.LerValorTAG("DETACHED") = "SIM", True, False)
                qsParametrosAssinatura.CodificarMIME = IIf(UCase(ler.LerValorTAG("CODIFICAR_CONTEUDO_MIME")) = "SIM", True, False)
                qsParametrosAssinatura.HashID = ler.LerValorTAG("HASH_OID")
                qsParametrosAssinatura.Descricao = ler.LerValorTAG("DESCRICAO_ASSINATURA")

            Catch ex As Exception
                EscreveLOG(ERRO_XML_INVALIDO, ERRO_XML_INVALIDO_MSG, ex)
                Throw New QSException(ERRO_XML_INVALIDO, ERRO_XML_INVALIDO_MSG, ex)
            Finally
                LiberarZerar(ler)
            End Try
        End Sub
        ''' <summary>
        ''' Encodes the text as ASCII, where every character above 127 becomes '?', so non-ASCII
        ''' text does not round-trip. A null string throws before any conversion.
        ''' </summary>
        Private Function ConverterStringASCIIparaStream(ByVal TextoASCII As String) As MemoryStream
            Dim arrbytes(System.Text.Encoding.ASCII.GetMaxByteCount(TextoASCII.Length)) As Byte
            arrbytes = System.Text.Encoding.ASCII.GetBytes(TextoASCII)

            Return New MemoryStream(arrbytes)
        End Function
        ''' <summary>
        ''' Decodes Base64 into a new stream at position 0. The Object argument is converted to
        ''' String implicitly.
        ''' </summary>
        Private Function ConverterStringB64paraStream(ByVal TextoB64 As Object) As Stream
            Return New MemoryStream(Convert.FromBase64String(TextoB64))
        End Function
        ''' <summary>
        ''' ToArray copies the whole buffer regardless of Position, so callers do not need to rewind
        ''' first.
        ''' </summary>
        Private Function ConverterMemoryStreamparaStringB64(ByVal buffer As MemoryStream) As String
            Return Convert.ToBase64String(buffer.ToArray())
        End Function

#End Region

    End Class

End Namespace
