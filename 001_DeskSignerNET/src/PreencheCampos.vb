Imports SBCMS
Imports SBX509
Imports SBUtils
Imports SBConstants
Imports System.Text
Imports SBStrUtils
Imports SBASN1Tree
Imports SBASN1
Imports DeskSignerNET.Geral

''' <summary>
''' Copies caller-supplied signing options into one SignerInfo of an SBCMS signed message, and every
''' routine addresses the signature at assinaturaIndice. Policy, commitment type and signer location
''' are written to the library's typed attribute objects, each with its own Included and Signed
''' flags. The description and file name are instead appended as custom unsigned attributes whose
''' value is UTF-16 text in an ASN.1 OCTET STRING. The co-signature routine copies the file-name
''' value already stored on signature 0 onto a newer signature, so signature 0 must have received it
''' first.
''' </summary>
Module PreencheCampos

    ''' <summary>
    ''' Preenche dados passados pelo usuário no documento CMS
    ''' </summary>
    ''' <param name="FCMS"></param>
    ''' <param name="SignaturePolicyIdentifier"></param>
    ''' <param name="assinaturaIndice"></param>
    ''' <remarks></remarks>
    Public Sub PreencheSignaturePolicyIdentifier(ByRef FCMS As TElSignedCMSMessage, ByVal SignaturePolicyIdentifier As PRIRAVIK.PRIRAVIKSignaturePolicy, ByVal assinaturaIndice As Integer)
        If FCMS Is Nothing Then
            Throw New ArgumentNullException("FCMS nulo")
        End If
        ' With no policy object nothing is written, so the signature keeps whatever policy
        ' settings it already had.
        If (SignaturePolicyIdentifier IsNot Nothing) Then
            FCMS.Signatures(assinaturaIndice).SignaturePolicy.Included = SignaturePolicyIdentifier.Incluir
            FCMS.Signatures(assinaturaIndice).SignaturePolicy.Signed = SignaturePolicyIdentifier.Assinar
            ' The dotted OID text is converted to its binary form with StrToOID before being
            ' stored as the policy identifier.
            FCMS.Signatures(assinaturaIndice).SignaturePolicy.PolicyIdentifier = SBStrUtils.StrToOID(SignaturePolicyIdentifier.OID)
            ' Hash and URL are only recorded together: if either is Nothing or empty, the policy
            ' gets flags and an identifier but no hash and no qualifier.
            If ((Not IsNothing(SignaturePolicyIdentifier.HashPolicy) AndAlso SignaturePolicyIdentifier.HashPolicy.Length > 0) And (Not IsNothing(SignaturePolicyIdentifier.URLPolicy) AndAlso SignaturePolicyIdentifier.URLPolicy.Length > 0)) Then
                Log.TRACE("priraVik - PreencheSignaturePolicyIdentifier.  SignaturePolicyIdentifier.HashPolicy = " & SignaturePolicyIdentifier.HashPolicy & " SignaturePolicyIdentifier.HashPolicy.Length = " & SignaturePolicyIdentifier.HashPolicy.Length)
                Log.TRACE("priraVik - PreencheSignaturePolicyIdentifier.  SignaturePolicyIdentifier.URLPolicy = " & SignaturePolicyIdentifier.URLPolicy)
                ' HashPolicy is hex text decoded into bytes, and its length in characters then
                ' chooses the digest algorithm, at two characters per byte.
                FCMS.Signatures(assinaturaIndice).SignaturePolicy.PolicyHash.HashValue = HexDEcode(SignaturePolicyIdentifier.HashPolicy)
                ' Example: 40 hex characters decode to 20 bytes, the SHA-1 digest size; 64 give 32
                ' bytes for SHA-256 and 128 give 64 bytes for SHA-512.
                If (SignaturePolicyIdentifier.HashPolicy.Length = 40) Then
                    ' SHA-1
                    FCMS.Signatures(assinaturaIndice).SignaturePolicy.PolicyHash.HashAlgorithm = SB_ALGORITHM_DGST_SHA1
                ElseIf (SignaturePolicyIdentifier.HashPolicy.Length = 64) Then
                    ' SHA-256
                    FCMS.Signatures(assinaturaIndice).SignaturePolicy.PolicyHash.HashAlgorithm = SB_ALGORITHM_DGST_SHA256
                ElseIf (SignaturePolicyIdentifier.HashPolicy.Length = 128) Then
                    ' SHA-512
                    FCMS.Signatures(assinaturaIndice).SignaturePolicy.PolicyHash.HashAlgorithm = SB_ALGORITHM_DGST_SHA512
                Else
                    ' Any other length is rejected as a parameter error, but only after HashValue
                    ' has already been set from the decoded text.
                    Throw New PRIRAVIK.QSException(ERRO_PARAMETRO_FUNCAO, ERRO_PARAMETRO_FUNCAO_MSG & " - hash da politica invalido =" & SignaturePolicyIdentifier.HashPolicy)
                End If
                ' A qualifier entry is added, and the URL is then written into the entry at index
                ' 0, typed as a CPS URI.
                FCMS.Signatures(assinaturaIndice).SignaturePolicy.AddQualifier()
                FCMS.Signatures(assinaturaIndice).SignaturePolicy.Qualifiers(0).URI = SignaturePolicyIdentifier.URLPolicy
                FCMS.Signatures(assinaturaIndice).SignaturePolicy.Qualifiers(0).QualifierType = TSBSigPolicyQualifierType.sqtCPSUri
            End If
        End If
    End Sub

    ''' <summary>
    ''' Preenche dados passados pelo usuário no documento CMS
    ''' </summary>
    ''' <param name="FCMS"></param>
    ''' <param name="CommitmentTypeIndication"></param>
    ''' <param name="assinaturaIndice"></param>
    ''' <remarks></remarks>
    Public Sub PreencheCommitmentTypeIndication(ByRef FCMS As TElSignedCMSMessage, ByVal CommitmentTypeIndication As PRIRAVIK.PRIRAVIKCommitmentTypeIndication, ByVal assinaturaIndice As Integer)
        If FCMS Is Nothing Then
            Throw New ArgumentNullException("FCMS nulo")
        End If
        ' A Nothing options object leaves the commitment type attribute as it was.
        If (CommitmentTypeIndication IsNot Nothing) Then
            FCMS.Signatures(assinaturaIndice).CommitmentTypeIndication.Included = CommitmentTypeIndication.Incluir
            FCMS.Signatures(assinaturaIndice).CommitmentTypeIndication.Signed = CommitmentTypeIndication.Assinar
            ' Every string in OID becomes a custom commitment identifier; entries are appended, so
            ' calling this twice on one signature accumulates them.
            For Each valor As String In CommitmentTypeIndication.OID
                FCMS.Signatures(assinaturaIndice).CommitmentTypeIndication.CustomIdentifiers.Add(SBStrUtils.StrToOID(valor))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Preenche dados passados pelo usuário no documento CMS
    ''' </summary>
    ''' <param name="FCMS"></param>
    ''' <param name="SignerLocation"></param>
    ''' <param name="assinaturaIndice"></param>
    ''' <remarks></remarks>
    Public Sub PreencheSignerLocation(ByRef FCMS As TElSignedCMSMessage, ByVal SignerLocation As PRIRAVIK.PRIRAVIKSignerLocation, ByVal assinaturaIndice As Integer)
        If FCMS Is Nothing Then
            Throw New ArgumentNullException("FCMS nulo")
        End If
        If (SignerLocation IsNot Nothing) Then
            FCMS.Signatures(assinaturaIndice).SignerLocation.Included = SignerLocation.Incluir
            FCMS.Signatures(assinaturaIndice).SignerLocation.Signed = SignerLocation.Assinar
            ' Country and locality are each written only when non-empty, and both use the single
            ' Encoding chosen by the caller.
            If (SignerLocation.Pais.Length > 0) Then
                FCMS.Signatures(assinaturaIndice).SignerLocation.CountryName.Encoding = SignerLocation.Encoding
                FCMS.Signatures(assinaturaIndice).SignerLocation.CountryName.Value = SignerLocation.Pais
            End If
            If (SignerLocation.Localidade.Length > 0) Then
                FCMS.Signatures(assinaturaIndice).SignerLocation.LocalityName.Encoding = SignerLocation.Encoding
                FCMS.Signatures(assinaturaIndice).SignerLocation.LocalityName.Value = SignerLocation.Localidade
            End If
        End If
    End Sub

    ''' <summary>
    ''' Preenche dados passados pelo usuário no documento CMS
    ''' </summary>
    ''' <param name="FCMS"></param>
    ''' <param name="bIncluirDataHoraAssinatura"></param>
    ''' <param name="assinaturaIndice"></param>
    ''' <remarks></remarks>
    Public Sub PreenchebIncluirDataHoraAssinatura(ByRef FCMS As TElSignedCMSMessage, ByVal bIncluirDataHoraAssinatura As Boolean, ByVal assinaturaIndice As Integer)
        If FCMS Is Nothing Then
            Throw New ArgumentNullException("FCMS nulo")
        End If
        ' The signing time comes from the clock at this call, in UTC, so it records when the
        ' attributes were filled in rather than a caller-supplied moment.
        If (bIncluirDataHoraAssinatura) Then
            FCMS.Signatures(assinaturaIndice).SigningTime = Date.UtcNow
        End If
    End Sub

    ''' <summary>
    ''' Preenche dados passados pelo usuário no documento CMS
    ''' </summary>
    ''' <param name="FCMS"></param>
    ''' <param name="DescricaoAssinatura"></param>
    ''' <param name="assinaturaIndice"></param>
    ''' <remarks></remarks>
    Public Sub PreencheDescricao(ByRef FCMS As TElSignedCMSMessage, ByVal DescricaoAssinatura As String, ByVal assinaturaIndice As Integer)
        Dim entrada = 0
        ' The fixed prefix becomes part of the stored attribute text, placed ahead of the user's
        ' description.
        DescricaoAssinatura = "QSDECLARACAODEINTENCAO:" & DescricaoAssinatura
        ' Raising Count by one appends an empty attribute slot whose index is Count minus one;
        ' with two existing attributes, Count becomes 3 and entrada is 2.
        FCMS.Signatures(assinaturaIndice).CustomUnsignedAttributes.Count = FCMS.Signatures(assinaturaIndice).CustomUnsignedAttributes.Count + 1
        entrada = FCMS.Signatures(assinaturaIndice).CustomUnsignedAttributes.Count - 1
        FCMS.Signatures(assinaturaIndice).CustomUnsignedAttributes.Attributes(entrada) = SBStrUtils.StrToOID("1.3.6.1.4.1.311.88.2.2")
        ' Encoding.Unicode yields UTF-16 little-endian bytes, which are wrapped as an ASN.1 OCTET
        ' STRING and added as the value of the new attribute.
        FCMS.Signatures(assinaturaIndice).CustomUnsignedAttributes.Values(entrada).Add(SBASN1.WriteOctetString(System.Text.Encoding.Unicode.GetBytes(DescricaoAssinatura)))
    End Sub

    ''' <summary>
    ''' Preenche dados passados pelo usuário no documento CMS
    ''' </summary>
    ''' <param name="FCMS"></param>
    ''' <param name="NomeArquivoAssinado"></param>
    ''' <param name="assinaturaIndice"></param>
    ''' <remarks></remarks>
    Public Sub PreencheNomeArquivoAssinado(ByRef FCMS As TElSignedCMSMessage, ByVal NomeArquivoAssinado As String, ByVal assinaturaIndice As Integer)
        Dim entrada = 0
        ' Same append pattern as the description, under a different attribute OID; repeated calls
        ' add duplicate attributes rather than replacing the existing one.
        FCMS.Signatures(assinaturaIndice).CustomUnsignedAttributes.Count = FCMS.Signatures(assinaturaIndice).CustomUnsignedAttributes.Count + 1
        entrada = FCMS.Signatures(assinaturaIndice).CustomUnsignedAttributes.Count - 1
        FCMS.Signatures(assinaturaIndice).CustomUnsignedAttributes.Attributes(entrada) = SBStrUtils.StrToOID("1.3.6.1.4.1.311.88.2.1")
        FCMS.Signatures(assinaturaIndice).CustomUnsignedAttributes.Values(entrada).Add(SBASN1.WriteOctetString(System.Text.Encoding.Unicode.GetBytes(NomeArquivoAssinado)))
    End Sub

    ''' <summary>
    ''' Preenche dados passados pelo usuário no documento CMS
    ''' </summary>
    ''' <param name="FCMS"></param>
    ''' <param name="assinaturaIndice"></param>
    ''' <remarks></remarks>
    Public Sub PreencheNomeArquivoAssinadoCoassinatura(ByRef FCMS As TElSignedCMSMessage, ByVal assinaturaIndice As Integer)
        Log.TRACE("priraVik - coAssinar - inserir nome do arquivo")
        Dim entrada = 0
        Dim atributoNomeARQ = 0
        ' The file name is looked up on signature 0 only; FindAttribute returns its index, and a
        ' negative result means it is absent, in which case nothing is added.
        atributoNomeARQ = FCMS.Signatures(0).CustomUnsignedAttributes.FindAttribute(SBStrUtils.StrToOID("1.3.6.1.4.1.311.88.2.1"))
        Log.TRACE("priraVik - coAssinar - inserir nome do arquivo atritbutoNomeARQ = " & atributoNomeARQ)
        If (atributoNomeARQ >= 0) Then
            FCMS.Signatures(assinaturaIndice).CustomUnsignedAttributes.Count = FCMS.Signatures(assinaturaIndice).CustomUnsignedAttributes.Count + 1
            entrada = FCMS.Signatures(assinaturaIndice).CustomUnsignedAttributes.Count - 1
            Log.TRACE("priraVik - coAssinar - inserir nome do arquivo atributoAtual = " & entrada)
            FCMS.Signatures(assinaturaIndice).CustomUnsignedAttributes.Attributes(entrada) = SBStrUtils.StrToOID("1.3.6.1.4.1.311.88.2.1")
            ' The first stored value of signature 0's attribute is reused as-is, so the new
            ' signature carries the same already-encoded OCTET STRING rather than a newly built
            ' one.
            FCMS.Signatures(assinaturaIndice).CustomUnsignedAttributes.Values(entrada).Add(FCMS.Signatures(0).CustomUnsignedAttributes.Values(atributoNomeARQ)(0))
            Log.TRACE("priraVik - coAssinar - inserir nome do arquivo inserido")
        End If
    End Sub


End Module
