Imports SBUtils
Imports SBConstants
Imports SBStrUtils

Module Geral
    ''' <summary>
    ''' Disposes the object when it implements IDisposable, then sets the variable to Nothing. The
    ''' Finally resets the variable even when Dispose throws, and that exception is swallowed.
    ''' Passing Nothing is allowed and just leaves Nothing. Objects without Dispose, such as an
    ''' ArrayList or a Dictionary, are only released from the variable. That is why callers clear
    ''' such collections before passing them here.
    ''' </summary>
    Public Sub LiberarZerar(ByRef obj)
        Dim qsObjeto

        qsObjeto = obj
        Try
            If Not qsObjeto Is Nothing Then
                If TypeOf qsObjeto Is IDisposable Then
                    CType(qsObjeto, IDisposable).Dispose()
                End If
            End If
        Catch ex As Exception

        Finally

            ' Because obj is ByRef, this clears the caller's own variable. When a ByVal parameter
            ' is passed in, only that local copy is cleared, although Dispose has still run on the
            ' object both refer to.
            obj = Nothing
            qsObjeto = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Copies from the input's current position to the output's current position, in chunks of at
    ''' most 1024 bytes, until Read returns 0. Neither stream is rewound or closed here. The
    ''' argument checks throw ArgumentNullException or ArgumentException before any byte is read.
    ''' </summary>
    Public Sub CopyStreamContents(ByVal objInput As System.IO.Stream, ByVal objOutput As System.IO.Stream)
        If objInput Is Nothing Then Throw New ArgumentNullException("input")
        If objOutput Is Nothing Then Throw New ArgumentNullException("output")
        If objInput.CanRead = False Then Throw New ArgumentException("Input stream must support CanRead")
        If objOutput.CanWrite = False Then Throw New ArgumentException("Output stream must support CanWrite")

        ' A seekable empty input returns without calling Read at all. For a non-seekable input,
        ' emptiness is only found when the first Read returns 0.
        If objInput.CanSeek AndAlso objInput.Length = 0 Then Exit Sub

        Dim objBuffer(1023) As Byte

        ' Starting the counter at the buffer size does two things: it makes the loop run, and it
        ' makes the first Read ask for a full 1024 bytes.
        Dim objBytesRead As Integer = objBuffer.Length

        Do Until objBytesRead = 0

            ' Each Read asks for as many bytes as the previous Read returned. After a short read
            ' of 300 bytes, every later Read asks for at most 300.
            objBytesRead = objInput.Read(objBuffer, 0, objBytesRead)

            If objBytesRead = 0 Then

                Exit Do

            End If

            ' Only the bytes actually read are written, so a final partial chunk of 300 bytes
            ' writes 300, not 1024.
            objOutput.Write(objBuffer, 0, objBytesRead)
        Loop
    End Sub

    ''' <summary>
    ''' Returns the bytes from the stream's current position to its end. Reading the same stream
    ''' again needs its Position reset first. Errors from the copy reach the caller.
    ''' </summary>
    Public Function GetStreamAsByteArray(ByVal stream As System.IO.Stream) As Byte()
        Dim memoryStream As New System.IO.MemoryStream
        CopyStreamContents(stream, memoryStream)
        Return memoryStream.ToArray()
    End Function

    ''' <summary>
    ''' Registers the component library's key. The hex and byte wrappers below call this before
    ''' every use of the library helpers, so they work even when no other setup has run.
    ''' </summary>
    Public Sub SetarLicencaELDOS()
        SetLicenseKey("YOUR_SECUREBLACKBOX_LICENSE_KEY")
    End Sub
    ''' <summary>
    ''' Makes the same SetLicenseKey call as SetarLicencaELDOS, as a separate entry point.
    ''' </summary>
    Public Sub SetarLicencaELDOS_TSP()
        SetLicenseKey("YOUR_SECUREBLACKBOX_LICENSE_KEY")

    End Sub

    ''' <summary>
    ''' Converts bytes to text with the library's BinaryToString, two characters per byte, which is
    ''' what HexDEcode assumes when sizing its buffer. Hash, serial-number and key-identifier
    ''' outputs in this module all go through here.
    ''' </summary>
    Public Function HexEncode(ByVal Entrada() As Byte) As String
        SetarLicencaELDOS()
        Return BinaryToString(Entrada)
    End Function
    ''' <summary>
    ''' The buffer holds one byte for every two input characters. For "0A1B" the upper bound is
    ''' 4/2-1 = 1, giving a 2-byte array that StringToBinary fills. A Nothing input throws on
    ''' Entrada.Length.
    ''' </summary>
    Public Function HexDEcode(ByVal Entrada As String) As Byte()
        SetarLicencaELDOS()
        Dim res(Entrada.Length / 2 - 1) As Byte
        StringToBinary(Entrada, res, res.Length)
        Return res
    End Function
    ''' <summary>
    ''' The module-qualified call is needed because this wrapper has the same name as the library
    ''' function it delegates to.
    ''' </summary>
    Public Function BytesOfString(ByVal Entrada As String) As Byte()
        SetarLicencaELDOS()
        Return SBUtils.BytesOfString(Entrada)
    End Function
    ''' <summary>
    ''' Hashes only the first Tamanho bytes of Entrada with SHA-1 and returns upper-case hex, 40
    ''' characters for the 20-byte digest. Any failure gives "" instead of an exception, so callers
    ''' detect errors by the empty string. Failures include a Nothing array or a Tamanho beyond the
    ''' array's length.
    ''' </summary>
    Public Function RetornaHashFromByte(ByVal Entrada() As Byte, ByVal Tamanho As Integer) As String

        Dim hashProvider As System.Security.Cryptography.SHA1CryptoServiceProvider
        Try
            hashProvider = New System.Security.Cryptography.SHA1CryptoServiceProvider
            ' The value ComputeHash returns is not used. The digest is read back from the Hash
            ' property, which holds the last computed result.
            hashProvider.ComputeHash(Entrada, 0, Tamanho)

            RetornaHashFromByte = UCase(Geral.HexEncode(hashProvider.Hash))
        Catch Ex As Exception
            RetornaHashFromByte = ""
        End Try

    End Function
    ''' <summary>
    ''' Same contract as RetornaHashFromByte but with SHA-256. It yields 64 upper-case hex
    ''' characters for the 32-byte digest, or "" on any failure.
    ''' </summary>
    Public Function RetornaHash256FromByte(ByVal Entrada() As Byte, ByVal Tamanho As Integer) As String

        Dim hashProvider As System.Security.Cryptography.SHA256Managed
        Try
            hashProvider = New System.Security.Cryptography.SHA256Managed()
            hashProvider.ComputeHash(Entrada, 0, Tamanho)

            RetornaHash256FromByte = UCase(Geral.HexEncode(hashProvider.Hash))
        Catch Ex As Exception
            RetornaHash256FromByte = ""
        End Try

    End Function

    ''' <summary>
    ''' Builds "dd/MM/yyyy  HH:mm:ss (UTC)", with two spaces between date and time, from the
    ''' DateTime's fields exactly as given. No time-zone conversion happens, so the label only fits
    ''' a value that is already UTC, such as the DateTime.UtcNow signing times. The " (UTC)" text
    ''' comes from the last Format pattern, which copies the characters after "00" literally after
    ''' the seconds.
    ''' </summary>
    Public Function RetornaDATAFormatadaUTC(ByVal DataEntrada As DateTime) As String
        Return (Format(DataEntrada.Day, "00") & "/" & Format(DataEntrada.Month, "00") & "/" & Format(DataEntrada.Year, "0000") & "  " & Format(DataEntrada.Hour, "00") & ":" & Format(DataEntrada.Minute, "00") & ":" & Format(DataEntrada.Second, "00 (UTC)"))
    End Function

    ''' <summary>
    ''' Each overload fills a clsXMLSaida with MontarInfo and passes this function's own return
    ''' variable to RetornaXMLSaida, which writes the finished error XML into it. The three
    ''' overloads differ only in what MontarInfo receives.
    ''' </summary>
    Public Function RetornaXMLErro(ByVal CodErro As String, ByVal MsgErro As String) As String

        Dim CLSxml As New clsXMLSaida

        CLSxml.MontarInfo(CodErro, MsgErro)
        CLSxml.RetornaXMLSaida(RetornaXMLErro)

    End Function
    ''' <summary>
    ''' Overload for the program's QSException. The signing and verification routines use it in
    ''' their Catch blocks for errors they raised themselves.
    ''' </summary>
    Public Function RetornaXMLErro(ByVal exQS As PRIRAVIK.QSException) As String

        Dim CLSxml As New clsXMLSaida

        CLSxml.MontarInfo(exQS)
        CLSxml.RetornaXMLSaida(RetornaXMLErro)

    End Function
    ''' <summary>
    ''' Overload for any other exception. AssinarGERALPDF and AssinarGERAL use it in their general
    ''' Catch blocks after logging under the generic error code.
    ''' </summary>
    Public Function RetornaXMLErro(ByVal exINT As Exception) As String

        Dim CLSxml As New clsXMLSaida

        CLSxml.MontarInfo(exINT)
        CLSxml.RetornaXMLSaida(RetornaXMLErro)

    End Function
    ''' <summary>
    ''' TLS server-certificate callback. It accepts the certificate only when the platform reported
    ''' no policy errors, so a name mismatch or an untrusted chain fails the connection.
    ''' CustomWebRequest.PostData installs it process-wide through ServicePointManager.
    ''' </summary>
    Public Function RemoteCertificateValidation( _
    ByVal sender As Object, _
    ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, _
    ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, _
    ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean

        ' Logica de validacao do certificado da url

        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function
    ''' <summary>
    ''' Certificate-check event handler for library objects. Validate starts as False and becomes
    ''' True only when the platform's X509Chain can build a chain for the certificate's DER bytes.
    ''' Reason is never changed. A Nothing certificate, or any exception during the build, leaves
    ''' Validate False.
    ''' </summary>
    Public Sub OnCertificateValidate(ByVal Sender As System.Object, ByVal X509Certificate As SBX509.TElX509Certificate, ByRef Validate As Boolean, ByRef Reason As Integer)
        Validate = False
        If X509Certificate Is Nothing Then Exit Sub

        Dim platformCert As System.Security.Cryptography.X509Certificates.X509Certificate2 = Nothing
        Dim platformChain As System.Security.Cryptography.X509Certificates.X509Chain = Nothing
        Try
            platformCert = New System.Security.Cryptography.X509Certificates.X509Certificate2(X509Certificate.CertificateBinary)
            platformChain = New System.Security.Cryptography.X509Certificates.X509Chain()
            ' Build uses the default chain policy, whose revocation mode is online checking. A
            ' chain problem or a revocation failure under that policy therefore yields False.
            Validate = platformChain.Build(platformCert)
        Catch ex As Exception
            Validate = False
        Finally
            ' Both platform objects are released in Finally, so a failed build or a thrown
            ' exception does not leave them open. Reset frees the handle held by the certificate
            ' object.
            If Not platformChain Is Nothing Then
                platformChain.Dispose()
            End If
            If Not platformCert Is Nothing Then
                platformCert.Reset()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Accepts either Base64 text or a file path. The string is first decoded as Base64 into a
    ''' MemoryStream. If that throws and no file exists at that path, ERRO_PKCS7INAVALIDO is raised;
    ''' otherwise the file is opened read-only. A MemoryStream result is left positioned after its
    ''' last byte, because Write advances Position.
    ''' </summary>
    Public Function RetornaStreamCMS(ByVal AssinaturaCMS As String) As System.IO.Stream
        Dim tempStream As System.IO.Stream = Nothing
        Try

            Dim CMSbytes() As Byte = Nothing
            Dim CMSstream = New IO.MemoryStream


            CMSbytes = System.Convert.FromBase64String(AssinaturaCMS)
            CMSstream.Write(CMSbytes, 0, CMSbytes.Length)
            tempStream = CMSstream
            Log.TRACE("RetornaStreamCMS - ")

            Log.TRACE("RetornaStreamCMS - CMSstream.Length = " & Str(tempStream.Length))
            ' The decoded bytes are traced under the ASSINADO label. This only happens on the
            ' Base64 path; file input is not dumped.
            Log.TRACEcomSAIDA(Nothing, CMSbytes, "ASSINADO")

        Catch Ex As Exception
            If IO.File.Exists(AssinaturaCMS) = False Then
                Throw New PRIRAVIK.QSException(ERRO_PKCS7INAVALIDO, ERRO_PKCS7INAVALIDO_MSG)
            End If
            ' The FileStream is returned open, and the caller owns it and must close it.
            tempStream = New System.IO.FileStream(AssinaturaCMS, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        End Try

        Return tempStream
    End Function
    ''' <summary>
    ''' Computes the SHA-1 of conteudo by copying it into a memory buffer, then rewinds conteudo to
    ''' 0 so the caller can read it again. Copying starts at the current position, so a stream
    ''' already read to its end gives the digest of zero bytes. On failure the error is logged, ""
    ''' is returned, and the position is not reset.
    ''' </summary>
    Public Function RetornaHashFromStream(ByVal conteudo As System.IO.Stream) As String
        Dim conteudoByte As System.IO.MemoryStream = New System.IO.MemoryStream
        Try
            CopyStreamContents(conteudo, conteudoByte)

            ' ToArray and Length describe the same buffer, so the whole copied content is hashed.
            RetornaHashFromStream = RetornaHashFromByte(conteudoByte.ToArray, conteudoByte.Length)

            ' Setting Position requires a seekable stream. On a non-seekable one it throws
            ' NotSupportedException, and the Catch then replaces the hash already computed with
            ' "".
            conteudo.Position = 0
            conteudoByte.Close()

        Catch ex As Exception
            EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            RetornaHashFromStream = ""

        Finally

            ' Runs on both the success and the failure path, so the buffer is disposed even when
            ' the copy or the hashing fails.
            LiberarZerar(conteudoByte)

        End Try

    End Function
    ''' <summary>
    ''' SHA-256 counterpart of RetornaHashFromStream, with the same rewind and failure rules.
    ''' AssinarGERAL uses it for the Hash attribute of its output.
    ''' </summary>
    Public Function RetornaHashSHA256FromStream(ByVal conteudo As System.IO.Stream) As String
        Dim conteudoByte As System.IO.MemoryStream = New System.IO.MemoryStream
        Try
            CopyStreamContents(conteudo, conteudoByte)

            RetornaHashSHA256FromStream = RetornaHash256FromByte(conteudoByte.ToArray, conteudoByte.Length)

            conteudo.Position = 0
            conteudoByte.Close()

        Catch ex As Exception
            EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            RetornaHashSHA256FromStream = ""

        Finally

            LiberarZerar(conteudoByte)

        End Try

    End Function


    ''' <summary>
    ''' Builds "dd/MM/yyyy HH:mm:ss" with one space and no zone label. Certificate validity, signing
    ''' times and timestamp times in the reports use this format. Every field is zero-padded, so 9 h
    ''' 5 min 3 s gives "09:05:03".
    ''' </summary>
    Public Function RetornaDATAFormatada(ByVal DataEntrada As DateTime) As String
        Dim ValorFormatado As String
        ValorFormatado = ""
        ValorFormatado = Format(DataEntrada.Day, "00") & "/" & Format(DataEntrada.Month, "00") & "/" & Format(DataEntrada.Year, "0000") & " "
        ValorFormatado &= Format(DataEntrada.Hour, "00") & ":" & Format(DataEntrada.Minute, "00") & ":" & Format(DataEntrada.Second, "00")
        RetornaDATAFormatada = ValorFormatado
    End Function
    ''' <summary>
    ''' Renders a relative distinguished name as comma-separated "LABEL=value" pairs, in the order
    ''' the RDN stores them. Labels come from two parallel lists: the OID at position i of
    ''' objCodificações gets the label at position i of objDNs. OIDs that are not listed are written
    ''' in dotted form by OIDToStr.
    ''' </summary>
    Public Function RetornaDN(ByVal qsRDN As SBRDN.TElRelativeDistinguishedName) As String

        Dim objDNs As System.Collections.ArrayList
        Dim objCodificações As System.Collections.ArrayList
        Dim _ret As String
        Dim x As Integer

        objDNs = New System.Collections.ArrayList
        objCodificações = New System.Collections.ArrayList

        _ret = ""

        Try
            ' The label order must match the order of the OIDs added below, entry for entry.
            ' Adding a label without its OID shifts every later pairing.
            objDNs.Add("C")
            objDNs.Add("ST")
            objDNs.Add("L")
            objDNs.Add("O")
            objDNs.Add("OU")
            objDNs.Add("CN")
            objDNs.Add("N")
            objDNs.Add("G")
            objDNs.Add("S")
            objDNs.Add("I")
            objDNs.Add("T")
            objDNs.Add("E")
            objDNs.Add("Email")
            objDNs.Add("emailAddress")
            objDNs.Add("SN")
            objDNs.Add("serialNumber")

            objCodificações.Add(StringOfBytes(SB_CERT_OID_COUNTRY))
            objCodificações.Add(StringOfBytes(SB_CERT_OID_STATE_OR_PROVINCE))
            objCodificações.Add(StringOfBytes(SB_CERT_OID_LOCALITY))
            objCodificações.Add(StringOfBytes(SB_CERT_OID_ORGANIZATION))
            objCodificações.Add(StringOfBytes(SB_CERT_OID_ORGANIZATION_UNIT))
            objCodificações.Add(StringOfBytes(SB_CERT_OID_COMMON_NAME))
            objCodificações.Add(StringOfBytes(SB_CERT_OID_NAME))
            objCodificações.Add(StringOfBytes(SB_CERT_OID_GIVEN_NAME))
            objCodificações.Add(StringOfBytes(SB_CERT_OID_SURNAME))
            objCodificações.Add(StringOfBytes(SB_CERT_OID_INITIALS))
            objCodificações.Add(StringOfBytes(SB_CERT_OID_TITLE))
            ' Three entries share the e-mail OID, for the labels E, Email and emailAddress.
            ' IndexOf returns the first match, so an e-mail attribute is always labelled "E". In
            ' the same way, the two serial-number entries make serial numbers appear as "SN".
            objCodificações.Add(StringOfBytes(SB_CERT_OID_EMAIL))
            objCodificações.Add(StringOfBytes(SB_CERT_OID_EMAIL))
            objCodificações.Add(StringOfBytes(SB_CERT_OID_EMAIL))

            objCodificações.Add(StringOfBytes(SB_CERT_OID_SERIAL_NUMBER))
            objCodificações.Add(StringOfBytes(SB_CERT_OID_SERIAL_NUMBER))

            Dim ind As Integer
            For x = 0 To qsRDN.Count - 1
                ' OIDs are compared as strings built from their bytes. ArrayList.IndexOf relies on
                ' Equals, which compares strings by value but byte arrays only by reference.
                ind = objCodificações.IndexOf(StringOfBytes(qsRDN.OIDs(x)))
                ' An RDN holding a country and a common name yields, for example,
                ' "C=BR,CN=Example," before the trailing comma is removed.
                _ret &= If(ind >= 0, objDNs.Item(ind), SBStrUtils.OIDToStr(qsRDN.OIDs(x))) & "=" & StringOfBytes(qsRDN.Values(x)) & ","
            Next

            ' For an empty RDN, _ret is "", so _ret(-1) throws and the Catch makes the result "".
            If _ret(_ret.Length - 1) = "," Then
                _ret = _ret.Remove(_ret.Length - 1, 1)
            End If

        Catch ex As Exception
            _ret = ""

        Finally

            ' The lists are emptied explicitly because ArrayList has no Dispose; LiberarZerar then
            ' only clears the local variables.
            objDNs.Clear()
            objCodificações.Clear()

            LiberarZerar(objDNs)
            LiberarZerar(objCodificações)

        End Try

        Return Trim(_ret)

    End Function
    ''' <summary>
    ''' Returns Tag &amp; Entrada &amp; ",", so Tag "CN=" with "abc" gives "CN=abc,". Nothing or ""
    ''' gives "", so several calls can be concatenated without producing empty fields.
    ''' </summary>
    Public Function RetornaParteDN(ByVal Entrada As String, ByVal Tag As String) As String
        If IsNothing(Entrada) Then
            Entrada = ""
        End If
        Return IIf(Entrada.Length <= 0, "", Tag & Entrada & ",")
    End Function

    ''' <summary>
    ''' Joins the elements with commas: "a", "b", "c" gives "a,b,c", and an empty list gives "".
    ''' </summary>
    Public Function ArrayListToString(ByVal ar As Collections.ArrayList) As String

        ' Delegate to the generalized version using the default delimiter.
        Return ArrayListToString(ar, ","c)

    End Function

    Public Function ArrayListToString(ByVal ar As Collections.ArrayList, ByVal delim As Char) As String

        Return ArrayListToString(ar, delim.ToString())

    End Function

    ''' <summary>
    ''' ToArray(GetType(String)) needs every element to be a String; any other element type makes it
    ''' throw InvalidCastException. A Nothing list throws before the join.
    ''' </summary>
    Public Function ArrayListToString(ByVal ar As Collections.ArrayList, ByVal delim As String) As String

        Return [String].Join(delim, DirectCast(ar.ToArray(GetType(String)), String()))

    End Function
    ''' <summary>
    ''' Checks every signature in the PDF read from m_CurrStream and returns an XML report of
    ''' status, type and signer certificates. A first pass raises a QSException if the document is
    ''' encrypted, is unsigned, has an advanced signature that fails validation, or has a signature
    ''' with neither accepted handler type. A second pass gathers per-signer data for the report.
    ''' Every exit path closes the document without saving.
    ''' </summary>
    Public Function VerificarGERALPDF(ByRef m_CurrStream As IO.Stream)
        ' The three library units are initialised before any PDF object is created, in the same
        ' order as in AssinarGERALPDF.
        SBPDF.Initialize()
        SBPAdES.Initialize()
        SBPDFSecurity.Initialize()

        Dim m_CurrDoc As New SBPDF.TElPDFDocument
        ' This instance is only a starting value. Both loops replace it with the handler of the
        ' signature being processed.
        Dim Handler As New SBPAdES.TElPDFAdvancedPublicKeySecurityHandler

        m_CurrDoc.OwnActivatedSecurityHandlers = True
        m_CurrDoc.Open(m_CurrStream)

        If m_CurrDoc.Encrypted Then

            m_CurrDoc.Close(False)
            Throw New PRIRAVIK.QSException(ERRO_PDF_CRIPTOGRAFADO, ERRO_PDF_CRIPTOGRAFADO_MSG)

        End If
        If m_CurrDoc.Signed = False Then
            m_CurrDoc.Close(False)
            Throw New PRIRAVIK.QSException(ERRO_PDF_NAOASSIANADO, ERRO_PDF_NAOASSIANADO_MSG)
        End If

        Dim strTipoAssinatura As String = "INVALIDA"
        Dim statusAssinatura As String = "INVALIDA"

        Dim dataAssinatura As String = ""
        Dim descricaoAssinatura As String = ""


        Dim obj As clsXMLSaida
        Dim atributos As Dictionary(Of String, String)
        Dim idCertificado As String


        For i As Integer = 0 To m_CurrDoc.SignatureCount - 1
            If TypeOf m_CurrDoc.Signatures(i).Handler Is SBPAdES.TElPDFAdvancedPublicKeySecurityHandler Then

                strTipoAssinatura = "Unknown"

                Dim sig As SBPDF.TElPDFSignature = m_CurrDoc.Signatures(i)
                Handler = m_CurrDoc.Signatures(i).Handler

                ' Revocation data is not collected automatically and chain errors are not ignored,
                ' so an incomplete or untrusted chain makes the validation fail.
                Handler.AutoCollectRevocationInfo = False
                Handler.IgnoreChainValidationErrors = False

                ' Validation is done as of the time the signature claims, not as of now.
                Handler.ValidationMoment = sig.SigningTime

                ' The handler's SignatureType chooses the label: standard PDF gives "Basic", CAdES
                ' gives "Enhanced", and a document timestamp gives "DocumentTimestamp". Anything
                ' else gives "PAdES Unknown".
                If Handler.SignatureType = SBPDFSecurity.TSBPDFPublicKeySignatureType.pstPDFStandart Then
                    strTipoAssinatura = "Basic"
                ElseIf Handler.SignatureType = SBPDFSecurity.TSBPDFPublicKeySignatureType.pstCAdES Then
                    strTipoAssinatura = "Enhanced"
                ElseIf Handler.SignatureType = SBPDFSecurity.TSBPDFPublicKeySignatureType.pstTimestampToken Then
                    strTipoAssinatura = "DocumentTimestamp"
                Else
                    strTipoAssinatura = "PAdES Unknown"
                End If

                ' A failed validation is turned into a readable detail such as "INVALIDA -
                ' Untrusted CA", but only for the trace log. The caller receives the generic
                ' ERRO_ASSINATURA_INVALIDA, not the detail.
                If (Not sig.Validate) Then
                    statusAssinatura = "INVALIDA"
                    Select Case Handler.ValidationDetails

                        Case SBPKICommon.TSBCMSAdvancedSignatureValidity.casvValid
                            statusAssinatura &= " - Valid"
                        Case SBPKICommon.TSBCMSAdvancedSignatureValidity.casvSignatureCorrupted
                            statusAssinatura &= " - Signature corrupted"
                        Case SBPKICommon.TSBCMSAdvancedSignatureValidity.casvSignerNotFound
                            statusAssinatura &= " - Signer not found"
                        Case SBPKICommon.TSBCMSAdvancedSignatureValidity.casvIncompleteChain
                            statusAssinatura &= " - Incomplete chain"
                        Case SBPKICommon.TSBCMSAdvancedSignatureValidity.casvBadCountersignature
                            statusAssinatura &= " - Bad countersignature"
                        Case SBPKICommon.TSBCMSAdvancedSignatureValidity.casvBadTimestamp
                            statusAssinatura &= " - Bad timestamp"
                        Case SBPKICommon.TSBCMSAdvancedSignatureValidity.casvCertificateExpired
                            statusAssinatura &= " - Certificate expired"
                        Case SBPKICommon.TSBCMSAdvancedSignatureValidity.casvCertificateRevoked
                            statusAssinatura &= " - Certificate revoked"
                        Case SBPKICommon.TSBCMSAdvancedSignatureValidity.casvCertificateCorrupted
                            statusAssinatura &= " - Certificate corrupted"
                        Case SBPKICommon.TSBCMSAdvancedSignatureValidity.casvUntrustedCA
                            statusAssinatura &= " - Untrusted CA"
                        Case SBPKICommon.TSBCMSAdvancedSignatureValidity.casvRevInfoNotFound
                            statusAssinatura &= " - Revocation information not found"
                        Case SBPKICommon.TSBCMSAdvancedSignatureValidity.casvTimestampInfoNotFound
                            statusAssinatura &= " - Timestamp information not found"
                        Case SBPKICommon.TSBCMSAdvancedSignatureValidity.casvFailure
                            statusAssinatura &= " - General failure"
                        Case SBPKICommon.TSBCMSAdvancedSignatureValidity.casvCertificateMalformed
                            statusAssinatura &= " - Certificate malformed"
                        Case SBPKICommon.TSBCMSAdvancedSignatureValidity.casvUnknown
                            statusAssinatura &= " - Unknown"
                        Case SBPKICommon.TSBCMSAdvancedSignatureValidity.casvChainValidationFailed
                            statusAssinatura &= " - Chain validation failed"
                        Case Else
                            statusAssinatura &= " - Unknown"
                    End Select

                    Log.TRACE("assinatura invalida. sigValidation = " & statusAssinatura & " sigType  = " & strTipoAssinatura)
                    m_CurrDoc.Close(False)
                    Throw New PRIRAVIK.QSException(ERRO_ASSINATURA_INVALIDA, ERRO_ASSINATURA_INVALIDA_MSG)

                Else
                    statusAssinatura = "VALIDA"

                End If

            ElseIf TypeOf m_CurrDoc.Signatures(i).Handler Is SBPDFSecurity.TElPDFPublicKeySecurityHandler Then
                Log.TRACE("assinatura do pdf standart")
                strTipoAssinatura = "Standard"

            Else
                strTipoAssinatura = "Unknown"
                Log.TRACE("assinatura do pdf nao é PAdES e nem standart")

                m_CurrDoc.Close(False)
                Throw New PRIRAVIK.QSException(ERRO_ASSINATURA_INVALIDA, ERRO_ASSINATURA_INVALIDA_MSG)

            End If
        Next

        ' ASSINATURA and ASSINATURA_TIPO carry the values left by the last signature the first
        ' loop handled. They are followed by a CERTIFICADOS_SIGNER element whose QtdeRegistros is
        ' the signature count, with one child per signature.
        obj = New clsXMLSaida

        atributos = New Dictionary(Of String, String)
        Dim OutXML As String = Nothing


        obj.MontarInfo()
        obj.InsereTAG("ASSINATURA", statusAssinatura)
        obj.InsereTAG("ASSINATURA_TIPO", strTipoAssinatura)

        atributos.Clear()
        ' atributos maps strings to strings, so the Integer count is stored as its decimal text.
        atributos.Add("QtdeRegistros", m_CurrDoc.SignatureCount)
        descricaoAssinatura = ""
        obj.InserirTAG2("CERTIFICADOS_SIGNER", descricaoAssinatura, atributos)

        Dim x As Integer = 0
        x = 0

        ' In the second pass the root certificate is looked up only for advanced signatures, from
        ' the CMS inside the handler at signature index 0. Basic signatures pass Nothing, so their
        ' ID_CHAVE_AC_ROOT is "".
        For x = 0 To m_CurrDoc.SignatureCount - 1
            Dim tempCerthASH As SBX509.TElX509Certificate = Nothing
            Dim tempRootCerthash As SBX509.TElX509Certificate = Nothing
            Dim dataAssinatura2 As DateTime
            Dim descricao As String
            If TypeOf m_CurrDoc.Signatures(x).Handler Is SBPAdES.TElPDFAdvancedPublicKeySecurityHandler Then
                Dim sig As SBPDF.TElPDFSignature = m_CurrDoc.Signatures(x)

                Handler = m_CurrDoc.Signatures(x).Handler
                tempCerthASH = Handler.GetSignerCertificate()

                tempRootCerthash = RetornaCertificadoROOTdoAssinador(Handler.CMS, 0)

                dataAssinatura2 = sig.SigningTime
                descricao = sig.Reason
            ElseIf TypeOf m_CurrDoc.Signatures(x).Handler Is SBPDFSecurity.TElPDFPublicKeySecurityHandler Then
                Dim sig As SBPDF.TElPDFSignature = m_CurrDoc.Signatures(x)

                tempCerthASH = CType(m_CurrDoc.Signatures(x).Handler, SBPDFSecurity.TElPDFPublicKeySecurityHandler).GetSignerCertificate()
                tempRootCerthash = Nothing
                dataAssinatura2 = sig.SigningTime
                descricao = sig.Reason
            Else
                Log.TRACE("assinatura do pdf nao é PAdES e nem standart")

                m_CurrDoc.Close(False)
                Throw New PRIRAVIK.QSException(ERRO_ASSINATURA_INVALIDA, ERRO_ASSINATURA_INVALIDA_MSG)

            End If

            ' atributos is cleared first because RetornarDadosCertificado uses Add, which throws
            ' ArgumentException on a key left over from the previous signature. "dado" holds the
            ' signature index so each child element can be told apart.
            atributos.Clear()
            atributos.Add("dado", x)
            RetornarDadosCertificado(tempCerthASH, atributos, Nothing, tempRootCerthash)

            ' Signing time and reason are added after the certificate data, under keys that
            ' RetornarDadosCertificado does not use.
            atributos.Add("DATAHORAASSINATURA", RetornaDATAFormatada(dataAssinatura2))
            atributos.Add("DESCRICAO", descricao)
            descricaoAssinatura = ""
            obj.InserirSUBTAG2("CERTIFICADOS_SIGNER", "CERTIFICADOS_SIGNER_DADO", descricaoAssinatura, atributos)
            atributos.Clear()
            descricaoAssinatura = ""

        Next
        ' Closed without saving, since the document was only read.
        m_CurrDoc.Close(False)

        obj.RetornaXMLSaida(OutXML)

        Return OutXML

    End Function
    ''' <summary>
    ''' Signs the PDF in m_CurrStream with a certificate taken, in this order, from a PFX named in
    ''' XMLParametros, from IDCertificadoPessoal when that ID passes the format check, or from the
    ''' selection dialog. The signature is invisible, CAdES-typed, carries no timestamp, and is
    ''' produced when the document is closed with saving. Returns an XML result, or an XML error
    ''' document on any error, in which case the stream is closed.
    ''' </summary>
    Public Function AssinarGERALPDF(ByRef m_CurrStream As IO.Stream, ByVal Descricao As String, ByVal IDCertificadoPessoal As String, ByVal XMLParametros As String, ByVal tempPath As String)

        'PDF
        Dim objParam As New clsXMLParam

        Dim oCert As SBX509.TElX509Certificate = Nothing
        ' The certificate lookup or the dialog fills this chain, but the PDF signature receives
        ' only the signer certificate, so the chain is only disposed at the end.
        Dim tempChain As SBX509.TElX509CertificateChain = New SBX509.TElX509CertificateChain

        Dim objSaida As New clsXMLSaida
        Dim outXML As String


        Try


            Log.TRACE("AssinarGERALPDF  - XMLParametros = " & XMLParametros)
            objParam.IniciaXMLReader(XMLParametros)

            Dim strOIDHash As String = Nothing

            strOIDHash = Param_OIDHash(objParam)


            Dim intHashAlg As Integer = 0
            ' A missing or empty HASH_OID selects SHA-256 here, while AssinarGERAL defaults to
            ' SHA-1. An exception while converting or mapping the OID raises ERRO_HASH_INVALIDO
            ' with the OID text appended.
            If (Not IsNothing(strOIDHash) AndAlso strOIDHash.Length > 0) Then

                Try

                    Log.TRACE("AssinarGERALPDF  - strOIDHash = " & strOIDHash)

                    intHashAlg = IIf(strOIDHash.Length > 0, SBConstants.GetHashAlgorithmByOID(SBStrUtils.StrToOID(strOIDHash)), SBConstants.SB_ALGORITHM_DGST_SHA1)

                    Log.TRACE("AssinarGERALPDF  - intHashAlg = " & intHashAlg)

                Catch ex As Exception
                    Throw New PRIRAVIK.QSException(ERRO_HASH_INVALIDO, ERRO_HASH_INVALIDO_MSG & " - " & strOIDHash)
                End Try
            Else
                strOIDHash = "2.16.840.1.101.3.4.2.1"
                intHashAlg = SBConstants.SB_ALGORITHM_DGST_SHA256
            End If

            'Busca o Certificado
            Dim strPFX As String = Nothing
            Dim strPFXPass As String = Nothing

            strPFX = Param_PFX(objParam)
            strPFXPass = Param_PFX_PASS(objParam)

            ' A PFX file, with its password from PFX_PASS, takes priority over
            ' IDCertificadoPessoal. The ID is upper-cased and trimmed before the format check, so
            ' " ab12 " is checked as "AB12".
            If Not IsNothing(strPFX) AndAlso strPFX.Length > 0 Then
                oCert = Certificados.RetornaCertificadoPessoal(strPFX, strPFXPass)
            ElseIf Not IsNothing(IDCertificadoPessoal) AndAlso IDCertificadoPessoal.Length > 0 Then
                IDCertificadoPessoal = UCase(IDCertificadoPessoal)
                IDCertificadoPessoal = Trim(IDCertificadoPessoal)
                If Validacao.ValidarIDCertificadoPessoalPassadoValido(IDCertificadoPessoal) Then
                    oCert = Certificados.RetornaCertificadoPessoal(IDCertificadoPessoal, tempChain)
                Else
                    ' An ID that fails the check opens the dialog. The dialog then replaces
                    ' IDCertificadoPessoal, oCert and tempChain through its ByRef parameters, or
                    ' throws the cancel error.
                    RetornaTELAEscolheCertificado(IDCertificadoPessoal, oCert, tempChain, False)
                End If
            Else
                RetornaTELAEscolheCertificado(IDCertificadoPessoal, oCert, tempChain, False)
            End If


            ' A lookup that returns Nothing without throwing is stopped here, before the date and
            ' key checks would touch the certificate.
            If IsNothing(oCert) Then
                Throw New PRIRAVIK.QSException(ERRO_NAO_ENCONTRADO, ERRO_NAO_ENCONTRADO_MSG & " - certificado nao encontrado")

            End If

            ' The certificate must be inside its validity dates and must have a private key;
            ' either failure stops before the PDF is opened.
            If (Certificados.ValidarDATACertificado(oCert) = False) Then
                Throw New PRIRAVIK.QSException(ERRO_CERTIFICADO_VENCIDO, ERRO_CERTIFICADO_VENCIDO_MSG)

            End If

            If oCert.PrivateKeyExists = False Then
                Throw New PRIRAVIK.QSException(ERRO_CERTIFICADO_SEM_CHAVE_PRIV, ERRO_CERTIFICADO_SEM_CHAVE_PRIV_MSG)
            End If


            SBPDF.Initialize()
            SBPAdES.Initialize()
            SBPDFSecurity.Initialize()

            Dim m_Boxes As New SBWinCertStorage.TElWinCertStorage

            'Carrega o pdf em memoria

            Dim m_CurrDoc As New SBPDF.TElPDFDocument
            Dim SignHandler As New SBPDFSecurity.TElPDFPublicKeySecurityHandler
            Dim memStore As New SBCustomCertStorage.TElMemoryCertStorage

            Dim index As Integer

            m_CurrDoc.OwnActivatedSecurityHandlers = True
            m_CurrDoc.Open(m_CurrStream)
            ' An encrypted PDF is closed unchanged and rejected.
            If m_CurrDoc.Encrypted Then

                m_CurrDoc.Close(False)
                Throw New PRIRAVIK.QSException(ERRO_PDF_CRIPTOGRAFADO, ERRO_PDF_CRIPTOGRAFADO_MSG)

            End If

            'Executa uma
            ' assinatura
            index = m_CurrDoc.AddSignature()
            ' AddSignature returns the new signature's index. The signature configured below is
            ' only produced when Close(True) saves the document.
            Dim sig As SBPDF.TElPDFSignature = m_CurrDoc.Signatures(index)
            sig.Handler = SignHandler
            sig.Invisible = True
            memStore.Clear()
            ' The memory store holds only the signer certificate, so the handler is given no chain
            ' certificates.
            memStore.Add(oCert, True)
            SignHandler.CertStorage = memStore
            SignHandler.SignatureType = SBPDFSecurity.TSBPDFPublicKeySignatureType.pstCAdES
            SignHandler.CustomName = "Adobe.PPKMS"
            ' With no TSP client the signature carries no timestamp token.
            SignHandler.TSPClient = Nothing
            SignHandler.HashAlgorithm = intHashAlg

            ' The signing time is taken in UTC, which matches the "(UTC)" label that
            ' RetornaDATAFormatadaUTC adds in the output.
            sig.SigningTime = DateTime.UtcNow
            sig.Reason = Descricao
            ' The author name shown in the PDF is the signer certificate's subject common name.
            sig.AuthorName = oCert.SubjectName.CommonName


            ' Fecha o pdf assinado
            m_CurrDoc.Close(True)

            ''SAIDA



            objSaida.MontarInfo()
            ' ASSINATURA gets two attributes: the signing time formatted by
            ' RetornaDATAFormatadaUTC, and the certificate's serial number in hex.
            objSaida.InsereTAGcomAtributo("ASSINATURA", "", New qsAtributos From {{"DataAssinatura", IIf(IsNothing(sig.SigningTime), "", RetornaDATAFormatadaUTC(sig.SigningTime))}, {"SerialCertif", HexEncode(oCert.SerialNumber)}})

            objSaida.InsereTAG("IDCertificadoPessoal", IDCertificadoPessoal)
            objSaida.InsereTAG("CertificadoB64", System.Convert.ToBase64String(oCert.CertificateBinary))

            Dim PDFassinadoB64 As String = ""

            ' The signed PDF goes into the output only when both the stream and tempPath are
            ' given. The stream is closed first so the file at tempPath can be read whole,
            ' converted to Base64, and then deleted. The caller's stream variable is cleared
            ' through the ByRef parameter. Without tempPath, ArquivoSaidaB64 is left out.
            If Not IsNothing(m_CurrStream) AndAlso Not IsNothing(tempPath) Then
                m_CurrStream.Close()

                PDFassinadoB64 = System.Convert.ToBase64String(System.IO.File.ReadAllBytes(tempPath))
                m_CurrStream = Nothing

                System.IO.File.Delete(tempPath)

                objSaida.InsereTAG("ArquivoPDFSaidaB64", PDFassinadoB64)

            End If

            objSaida.RetornaXMLSaida(outXML)

            Return outXML

        Catch ex As PRIRAVIK.QSException
            ' On any error the caller's stream is closed and its variable cleared through the
            ' ByRef parameter, so the caller must not reuse it.
            If Not m_CurrStream Is Nothing Then
                m_CurrStream.Close()
                m_CurrStream = Nothing
            End If
            m_CurrStream = Nothing
            EscreveLOG(ex.CodErro, ex.MsgErro, ex)
            ' The error XML becomes the return value; the Finally still runs before the function
            ' returns.
            AssinarGERALPDF = RetornaXMLErro(ex)

        Catch Ex As Exception
            If Not m_CurrStream Is Nothing Then
                m_CurrStream.Close()
                m_CurrStream = Nothing
            End If
            m_CurrStream = Nothing
            EscreveLOG(CodErroGenerico, MsgErroGenerico, Ex)
            AssinarGERALPDF = RetornaXMLErro(Ex)

        Finally
            ' Runs on both success and error. oCert and tempChain are disposed here, so no
            ' reference to them should be kept after the call.
            LiberarZerar(objSaida)
            LiberarZerar(tempChain)
            LiberarZerar(oCert)
            LiberarZerar(objParam)

        End Try

    End Function
    ''' <summary>
    ''' Creates a CMS signature with options read from XMLParametros: detached mode, hash OID,
    ''' output file, PFX, signature policy, commitment type, signer location, revocation references
    ''' and MIME wrapping. Conteudo, ContentType and HashByte are handed to clsPRIRAVIK.Assinar. The
    ''' signer certificate is chosen as in AssinarGERALPDF and must pass the key-usage, date and
    ''' private-key checks. Returns an XML result with the signed package in Base64, or an XML error
    ''' document; no exception leaves this function.
    ''' </summary>
    Public Function AssinarGERAL(ByVal Conteudo As System.IO.Stream, ByVal Descricao As String, ByVal IDCertificadoPessoal As String, ByVal XMLParametros As String, ByVal NomeArquivo As String, ByVal ConteudoCMS As IO.Stream, ByVal TipoKeyUsage As Integer, ByVal HashByte() As Byte) As String
        'TEXTO-NORMAL
        Dim objParam As New clsXMLParam

        Dim oCert As SBX509.TElX509Certificate = Nothing
        Dim tempChain As SBX509.TElX509CertificateChain = New SBX509.TElX509CertificateChain

        Dim oCMS As New PRIRAVIK.clsPRIRAVIK()
        Dim oQSAtributos As New Geral.qsAtributos
        Dim objSaida As New clsXMLSaida
        Dim outXML As String

        Try


            Log.TRACE("AssinarGeral  - XMLParametros = " & XMLParametros)
            objParam.IniciaXMLReader(XMLParametros)

            Dim Detached As Boolean = False

            ' A failed DETACHED read falls back to attached mode here, even though Param_Detached
            ' itself raises when the value is missing.
            Try
                Detached = Param_Detached(objParam)

            Catch ex As Exception
                Detached = False
            End Try


            Dim strOIDHash As String = Nothing

            strOIDHash = Param_OIDHash(objParam)


            Dim intHashAlg As Integer = 0

            Dim ArquivoSaida As String = Nothing


            ArquivoSaida = Param_ArquivoSaida(objParam)


            Dim strPFX As String = Nothing
            Dim strPFXPass As String = Nothing

            strPFX = Param_PFX(objParam)
            strPFXPass = Param_PFX_PASS(objParam)


            Dim signaturePolicyIdentifier_Oid As String = Nothing
            Dim signaturePolicyIdentifier_Incluir As Boolean = False
            Dim signaturePolicyIdentifier_Assinar As Boolean = False
            Dim signaturePolicyIdentifier_Hash As String = Nothing
            Dim signaturePolicyIdentifier_Url As String = Nothing

            signaturePolicyIdentifier_Oid = Param_oidSignaturePolicyIdentifier(objParam)
            signaturePolicyIdentifier_Incluir = Param_IncluirSignaturePolicyIdentifier(objParam)
            signaturePolicyIdentifier_Assinar = Param_AssinarSignaturePolicyIdentifier(objParam)
            signaturePolicyIdentifier_Hash = Param_HashPolicySignaturePolicyIdentifier(objParam)
            signaturePolicyIdentifier_Url = Param_URLPolicySignaturePolicyIdentifier(objParam)


            Dim commitmentTypeIndicationOids As String = Nothing
            Dim commitmentTypeIncludeIndication As Boolean = False
            Dim commitmentTypeIsSigned As Boolean = False

            commitmentTypeIndicationOids = Param_oidCommitmentTypeIndication(objParam)
            commitmentTypeIncludeIndication = Param_IncluirCommitmentTypeIndication(objParam)
            commitmentTypeIsSigned = Param_AssinarCommitmentTypeIndication(objParam)


            Dim Param_PaisSignerLocation As String = Nothing
            Dim Param_LocalidadeSignerLocation As String = Nothing
            Dim Param_IncluirSignerLocation As Boolean = False
            Dim Param_AssinarSignerLocation As Boolean = False

            Param_PaisSignerLocation = parametros.Param_PaisSignerLocation(objParam)
            Param_LocalidadeSignerLocation = parametros.Param_LocalidadeSignerLocation(objParam)
            Param_IncluirSignerLocation = parametros.Param_IncluirSignerLocation(objParam)
            Param_AssinarSignerLocation = parametros.Param_AssinarSignerLocation(objParam)


            ' Revocation references arrive as a flat key-value list.
            ' Param_RevocationRef_parametros rejects a count that is not a multiple of four, and
            ' only a non-empty list replaces oCMS.RevocationRefs.
            Dim par_RevocationRef_parametros As New List(Of KeyValuePair(Of String, String))
            Param_RevocationRef_parametros(objParam, par_RevocationRef_parametros)

            If par_RevocationRef_parametros.Count > 0 Then

                oCMS.RevocationRefs = par_RevocationRef_parametros

            End If
            ' With MIME wrapping on, the content type comes from NomeArquivo's extension, so
            ' "contrato.pdf" gives "application/pdf". Otherwise Nothing is passed as the content
            ' type.
            Dim Param_IncluirMime As Boolean = Param_MIME(objParam)
            Dim ContentType As String
            If Param_IncluirMime Then
                ContentType = RetornaContentTypeFromExtension(NomeArquivo)
            Else
                ContentType = Nothing
            End If

            'Busca o Certificado
            If Not IsNothing(strPFX) AndAlso strPFX.Length > 0 Then
                oCert = Certificados.RetornaCertificadoPessoal(strPFX, strPFXPass)
            ElseIf Not IsNothing(IDCertificadoPessoal) AndAlso IDCertificadoPessoal.Length > 0 Then
                IDCertificadoPessoal = UCase(IDCertificadoPessoal)
                IDCertificadoPessoal = Trim(IDCertificadoPessoal)
                If Validacao.ValidarIDCertificadoPessoalPassadoValido(IDCertificadoPessoal) Then
                    oCert = Certificados.RetornaCertificadoPessoal(IDCertificadoPessoal, tempChain)
                Else
                    RetornaTELAEscolheCertificado(IDCertificadoPessoal, oCert, tempChain, False)
                End If
            Else
                RetornaTELAEscolheCertificado(IDCertificadoPessoal, oCert, tempChain, False)
            End If


            If IsNothing(oCert) Then
                Throw New PRIRAVIK.QSException(ERRO_NAO_ENCONTRADO, ERRO_NAO_ENCONTRADO_MSG & " - certificado nao encontrado")
            End If

            ' A TipoKeyUsage of 1 requires the digitalSignature key-usage bit; any other value
            ' skips this check.
            If (TipoKeyUsage = 1) Then
                If (oCert.Extensions.KeyUsage.DigitalSignature = False) Then
                    Throw New PRIRAVIK.QSException(ERRO_CERTIFICADO_SEM_FLG_ASSINATURA_DIGITAL, ERRO_CERTIFICADO_SEM_FLG_ASSINATURA_DIGITAL_MSG & " - certificado = " & oCert.SubjectName.CommonName)
                End If
            End If

            If (Certificados.ValidarDATACertificado(oCert) = False) Then
                Throw New PRIRAVIK.QSException(ERRO_CERTIFICADO_VENCIDO, ERRO_CERTIFICADO_VENCIDO_MSG)
            End If

            If oCert.PrivateKeyExists = False Then
                Throw New PRIRAVIK.QSException(ERRO_CERTIFICADO_SEM_CHAVE_PRIV, ERRO_CERTIFICADO_SEM_CHAVE_PRIV_MSG)
            End If


            ' Conteudo may be Nothing. When present it must be readable, and it is rewound so the
            ' hash below starts at the beginning.
            If Not IsNothing(Conteudo) Then
                If Conteudo.CanRead = False Then
                    Throw New PRIRAVIK.QSException(ERRO_GENERICO, ERRO_GENERICO_MSG & " - Conteudo nao pode ser lido")
                End If

                Conteudo.Position = 0
            End If

            Dim hashDocsha256 As String = Nothing

            If Not IsNothing(Conteudo) Then
                ' This SHA-256 hex becomes the Hash attribute of the output.
                ' RetornaHashSHA256FromStream rewinds Conteudo afterwards, so the signer also
                ' reads it from the start.
                hashDocsha256 = RetornaHashSHA256FromStream(Conteudo)

            End If

            ' includeSigningTime is fixed at True, so the branch that builds a memory store from
            ' tempChain is the one that runs.
            Dim includeSigningTime As Boolean = True

            oCMS.Detached = Detached
            oCMS.DescricaoAssinatura = Descricao
            oCMS.NomeArquivoAssinado = NomeArquivo

            ' A missing or empty HASH_OID selects SHA-1 and its OID. A given OID is mapped by the
            ' library, and an exception during that mapping raises ERRO_HASH_INVALIDO with the OID
            ' appended.
            If (Not IsNothing(strOIDHash) AndAlso strOIDHash.Length > 0) Then

                Try

                    Log.TRACE("AssinarGeral  - strOIDHash = " & strOIDHash)

                    intHashAlg = IIf(strOIDHash.Length > 0, SBConstants.GetHashAlgorithmByOID(SBStrUtils.StrToOID(strOIDHash)), SBConstants.SB_ALGORITHM_DGST_SHA1)

                    Log.TRACE("AssinarGeral  - intHashAlg = " & intHashAlg)

                Catch ex As Exception
                    Throw New PRIRAVIK.QSException(ERRO_HASH_INVALIDO, ERRO_HASH_INVALIDO_MSG & " - " & strOIDHash)
                End Try
            Else
                strOIDHash = "1.3.14.3.2.26"
                intHashAlg = SBConstants.SB_ALGORITHM_DGST_SHA1
            End If

            oCMS.intHashAlg = intHashAlg

            ' Each optional CAdES attribute group is copied into oCMS only when its Incluir flag
            ' is set. Otherwise the group object on oCMS is set to Nothing.
            If signaturePolicyIdentifier_Incluir Then

                oCMS.SignaturePolicyIdentifier.Assinar = signaturePolicyIdentifier_Assinar
                oCMS.SignaturePolicyIdentifier.Incluir = signaturePolicyIdentifier_Incluir
                oCMS.SignaturePolicyIdentifier.OID = signaturePolicyIdentifier_Oid
                oCMS.SignaturePolicyIdentifier.HashPolicy = signaturePolicyIdentifier_Hash
                oCMS.SignaturePolicyIdentifier.URLPolicy = signaturePolicyIdentifier_Url

            Else

                oCMS.SignaturePolicyIdentifier = Nothing

            End If
            If commitmentTypeIncludeIndication Then

                oCMS.CommitmentTypeIndication.Assinar = commitmentTypeIsSigned
                oCMS.CommitmentTypeIndication.Incluir = commitmentTypeIncludeIndication

                ' Exactly one commitment OID is added, taken as a single string from the parameter
                ' document.
                oCMS.CommitmentTypeIndication.OID.Add(commitmentTypeIndicationOids)


            Else
                oCMS.CommitmentTypeIndication = Nothing
            End If
            If Param_IncluirSignerLocation Then

                oCMS.SignerLocation.Assinar = Param_AssinarSignerLocation
                oCMS.SignerLocation.Incluir = Param_IncluirSignerLocation

                oCMS.SignerLocation.Pais = Param_PaisSignerLocation
                oCMS.SignerLocation.Localidade = Param_LocalidadeSignerLocation

            Else
                oCMS.SignerLocation = Nothing
            End If
            ' A signing time is always requested, whatever the parameters say.
            oCMS.bIncluirDataHoraAssinatura = True

            ' An existing package passed in ConteudoCMS is used only when VerificaCMS accepts it.
            ' Otherwise it is ignored and Conteudo is signed on its own.
            If (Not IsNothing(ConteudoCMS)) AndAlso (oCMS.VerificaCMS(ConteudoCMS)) = True Then

                oCMS.ConteudoCMS = ConteudoCMS
                oCMS.Conteudo = Conteudo

            Else
                oCMS.Conteudo = Conteudo
                oCMS.ConteudoCMS = Nothing

            End If

            'Assina
            If includeSigningTime Then
                Dim qsStore As SBCustomCertStorage.TElMemoryCertStorage = New SBCustomCertStorage.TElMemoryCertStorage
                Try

                    Log.TRACE("AssinarGeral - Antes de RetornarCertStorage")
                    ' The chain found when the signer was chosen is loaded into qsStore for the
                    ' signer. The Finally disposes the store after signing, whether or not signing
                    ' succeeded.
                    RetornarCertStorage(tempChain, False, qsStore)
                    Log.TRACE("AssinarGeral - depois de RetornarCertStorage")

                    Log.TRACE("AssinarGeral - qsStore.Count " & qsStore.Count)

                    Log.TRACE("AssinarGeral - Antes de assinar")
                    oCMS.Assinar(oCert, qsStore, Param_IncluirMime, ContentType, HashByte)
                    Log.TRACE("AssinarGeral - depois de assinar")

                Catch ex As Exception
                    ' Rethrowing the same exception object keeps a QSException as a QSException,
                    ' so the outer Catch blocks can still tell program errors from other failures.
                    Throw ex
                Finally
                    LiberarZerar(qsStore)
                End Try
            Else
                Log.TRACE("AssinarGeral - Antes de assinar")
                oCMS.Assinar(oCert, Nothing, Param_IncluirMime, ContentType, HashByte)
                Log.TRACE("AssinarGeral - Depois de assinar")
            End If

            ' ConteudoCMS is closed once signing is done. A failure to close is only traced;
            ' LiberarZerar still releases it.
            If Not IsNothing(ConteudoCMS) Then
                Try
                    ConteudoCMS.Close()
                Catch ex As Exception
                    Log.TRACE("AssinarGeral - erro ao fechar stream " & ex.Message & " - " & ex.StackTrace)
                Finally
                    LiberarZerar(ConteudoCMS)
                End Try

            End If


            Dim arq As System.IO.FileStream = Nothing
            Dim p_BinaryWriter As System.IO.BinaryWriter = Nothing
            Try
                ' When ARQUIVO_SAIDA is given, the signed bytes are written to that path,
                ' replacing any existing file. Any write error becomes ERRO_ARQUIVO_INVALIDO with
                ' the path appended.
                If Not IsNothing(ArquivoSaida) AndAlso ArquivoSaida.Length > 0 Then
                    arq = New System.IO.FileStream(ArquivoSaida, IO.FileMode.Create)
                    p_BinaryWriter = New System.IO.BinaryWriter(arq)
                    p_BinaryWriter.Write(oCMS.ConteudoAssinado)
                    p_BinaryWriter.Close()
                    arq.Close()
                End If
            Catch ex As Exception
                Log.TRACE("erro arquivo de saida")

                EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw New PRIRAVIK.QSException(ERRO_ARQUIVO_INVALIDO, ERRO_ARQUIVO_INVALIDO_MSG & " - " & ArquivoSaida)

            Finally
                LiberarZerar(p_BinaryWriter)
                LiberarZerar(arq)
            End Try
            ' ASSINATURA's attributes are the signing time, the signed package in Base64, and the
            ' certificate serial in hex. A fourth, Hash, holds the content hash, or "" when no
            ' content was given.
            oQSAtributos.Add("DataAssinatura", IIf(IsNothing(oCMS.DataAssinatura), "", RetornaDATAFormatadaUTC(oCMS.DataAssinatura)))
            oQSAtributos.Add("StringAssinada", System.Convert.ToBase64String(oCMS.ConteudoAssinado))
            oQSAtributos.Add("SerialCertif", HexEncode(oCert.SerialNumber))

            If Not IsNothing(hashDocsha256) Then
                oQSAtributos.Add("Hash", hashDocsha256)
            Else
                oQSAtributos.Add("Hash", "")
            End If

            Dim IDchaveAcRoot As String = Nothing
            ' When the chain reports Complete, ID_CHAVE_AC_ROOT holds the hex subject key
            ' identifier of its last certificate; otherwise the value is empty.
            If tempChain.Complete Then
                objSaida.InsereTAG("ID_CHAVE_AC_ROOT", HexEncode(tempChain.Certificates(tempChain.Count - 1).Extensions.SubjectKeyIdentifier.Value))
            Else
                Log.TRACE("AssinarGeral - chain nao esta completo")
                objSaida.InsereTAG("ID_CHAVE_AC_ROOT", "")
            End If

            objSaida.MontarInfo()

            objSaida.InsereTAGcomAtributo("ASSINATURA", "", oQSAtributos)

            objSaida.InsereTAG("IDCertificadoPessoal", IDCertificadoPessoal)
            objSaida.InsereTAG("CertificadoB64", System.Convert.ToBase64String(oCert.CertificateBinary))


            objSaida.RetornaXMLSaida(outXML)
            AssinarGERAL = outXML

        Catch ex As PRIRAVIK.QSException
            EscreveLOG(ex.CodErro, ex.MsgErro, ex)
            AssinarGERAL = RetornaXMLErro(ex)

        Catch ex As Exception
            EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            AssinarGERAL = RetornaXMLErro(ex)
        Finally
            ' Every object created here is disposed on both success and error, including the
            ' certificate and chain that came from the lookup or the dialog.
            LiberarZerar(objSaida)
            LiberarZerar(oQSAtributos)
            LiberarZerar(oCMS)
            LiberarZerar(tempChain)
            LiberarZerar(oCert)
            LiberarZerar(objParam)


        End Try

    End Function

    ''' <summary>
    ''' Maps the library's timestamp kinds to short names for the verification report. Any other
    ''' kind, or an exception, gives "".
    ''' </summary>
    Public Function RetornaTipoTimeStamp(ByVal qsTSP As SBCMS.TSBCMSTimestampType) As String
        Try
            Select Case qsTSP
                Case SBCMS.TSBCMSTimestampType.ttsArchive
                    Return "Archive"
                Case SBCMS.TSBCMSTimestampType.ttsArchive2
                    Return "Archive2"
                Case SBCMS.TSBCMSTimestampType.ttsCertsAndCRLs
                    Return "CertsAndCRLs"
                Case SBCMS.TSBCMSTimestampType.ttsESC
                    Return "ESC"
                Case SBCMS.TSBCMSTimestampType.ttsGeneric
                    Return "Generic"
                Case Else
                    Return ""
            End Select
        Catch ex As Exception
            Return ""
        End Try


    End Function

    ''' <summary>
    ''' Returns True only when every signature validates and every timestamp on every signature
    ''' validates. A detached package without content skips signature validation and goes straight
    ''' to the timestamp checks. bCompleto is only written to the trace. Any exception is logged and
    ''' gives False.
    ''' </summary>
    Public Function RetornaValidadeCMS(ByRef FCMS As SBCMS.TElSignedCMSMessage, Optional ByVal bCompleto As Boolean = False) As Boolean

        Dim contSigner As Integer = 0
        Dim ind As Integer = 0
        Dim ret As Boolean = True

        Try

            Log.TRACE("RetornaValidadeCMS - Entrando em RetornaValidadeCMS")

            Log.TRACE("RetornaValidadeCMS - Qtde ASSINATURAS = " & FCMS.SignatureCount)

            Log.TRACE("RetornaValidadeCMS - bCompleto = " & IIf(bCompleto, "TRUE", "FALSE"))

            Log.TRACE("RetornaValidadeCMS - FCMS.Certificates.Count = " & FCMS.Certificates.Count)

            Dim ki As Integer = 0
            For ki = 0 To FCMS.Certificates.Count - 1
                Log.TRACE("RetornaValidadeCMS - FCMS.Certificates(i) " & RetornaDN(FCMS.Certificates.Certificates(ki).SubjectRDN))
            Next

            ' Signatures are validated when the package is attached, or when detached content has
            ' been supplied, as VerificarGeral does with Content.Init.
            If FCMS.Detached = False OrElse FCMS.Content.Size > 0 Then

                For contSigner = 0 To FCMS.SignatureCount - 1

                    Dim tipoRetorno As SBPKICommon.TSBCMSAdvancedSignatureValidity = FCMS.Signatures(contSigner).Validate()
                    ' Only casvValid passes. Every other result, including values not listed here,
                    ' gives False.
                    Select Case tipoRetorno
                        Case tipoRetorno.casvBadCountersignature
                            Log.TRACE(" ASSINATURA INVALIDA -  SBPKICommon.TSBCMSAdvancedSignatureValidity.casvBadCountersignature")
                            ret = False
                        Case tipoRetorno.casvBadTimestamp
                            Log.TRACE(" ASSINATURA INVALIDA -  SBPKICommon.TSBCMSAdvancedSignatureValidity.casvBadTimestamp")
                            ret = False
                        Case tipoRetorno.casvCertificateCorrupted
                            Log.TRACE(" ASSINATURA INVALIDA - SBPKICommon.TSBCMSAdvancedSignatureValidity.casvCertificateCorrupted")
                            ret = False
                        Case tipoRetorno.casvCertificateExpired
                            Log.TRACE(" ASSINATURA INVALIDA - SBPKICommon.TSBCMSAdvancedSignatureValidity.casvCertificateExpired")
                            ret = False
                        Case tipoRetorno.casvCertificateMalformed
                            Log.TRACE(" ASSINATURA INVALIDA - SBPKICommon.TSBCMSAdvancedSignatureValidity.casvCertificateMalformed")
                            ret = False
                        Case tipoRetorno.casvCertificateRevoked
                            Log.TRACE(" ASSINATURA INVALIDA - SBPKICommon.TSBCMSAdvancedSignatureValidity.casvCertificateRevoked")
                            ret = False
                        Case tipoRetorno.casvFailure
                            Log.TRACE(" ASSINATURA INVALIDA - SBPKICommon.TSBCMSAdvancedSignatureValidity.casvFailure")
                            ret = False
                        Case tipoRetorno.casvIncompleteChain
                            Log.TRACE(" ASSINATURA INVALIDA - SBPKICommon.TSBCMSAdvancedSignatureValidity.casvIncompleteChain")
                            ret = False
                        Case tipoRetorno.casvRevInfoNotFound
                            Log.TRACE(" ASSINATURA INVALIDA - SBPKICommon.TSBCMSAdvancedSignatureValidity.casvRevInfoNotFound")
                            ret = False
                        Case tipoRetorno.casvSignatureCorrupted
                            Log.TRACE(" ASSINATURA INVALIDA - SBPKICommon.TSBCMSAdvancedSignatureValidity.casvSignatureCorrupted")
                            ret = False
                        Case tipoRetorno.casvSignerNotFound
                            Log.TRACE(" ASSINATURA INVALIDA - SBPKICommon.TSBCMSAdvancedSignatureValidity.casvSignerNotFound")
                            ret = False
                        Case tipoRetorno.casvTimestampInfoNotFound
                            Log.TRACE(" ASSINATURA INVALIDA - SBPKICommon.TSBCMSAdvancedSignatureValidity.casvTimestampInfoNotFound")
                            ret = False
                        Case tipoRetorno.casvUnknown
                            Log.TRACE(" ASSINATURA INVALIDA - SBPKICommon.TSBCMSAdvancedSignatureValidity.casvUnknown")
                            ret = False
                        Case tipoRetorno.casvUntrustedCA
                            Log.TRACE(" ASSINATURA INVALIDA - SBPKICommon.TSBCMSAdvancedSignatureValidity.casvUntrustedCA")
                            ret = False
                        Case tipoRetorno.casvValid
                            ret = True
                            Log.TRACE(" ASSINATURA VALIDA")
                        Case Else
                            Log.TRACE(" ASSINATURA INVALIDA - desconhecido")
                            ret = False
                    End Select
                    ' Exit Function returns the function's implicit return variable, which was
                    ' never assigned and is therefore False. It also skips the timestamp checks
                    ' and the closing trace.
                    If ret = False Then
                        Exit Function
                    End If

                Next
            Else
                ret = True

            End If


            ' Timestamps are checked only when all signatures passed. The first invalid token ends
            ' both loops with False.
            If (ret = True) Then

                For contSigner = 0 To FCMS.SignatureCount - 1

                    Log.TRACE("RetornaValidadeCMS Qtde TSP = " & FCMS.Signatures(contSigner).TimestampCount)

                    For ind = 0 To FCMS.Signatures(contSigner).TimestampCount - 1
                        If (FCMS.Signatures(contSigner).Timestamps(ind).Validate <> True) Then
                            Log.TRACE("RetornaValidadeCMS TSP INVALIDO")

                            ret = False
                            Exit For
                        Else
                            Log.TRACE("RetornaValidadeCMS TSP VALIDO")
                        End If
                    Next

                    If ret = False Then
                        Exit For
                    End If
                Next

            End If


        Catch ex As Exception
            EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Return False
        End Try
        Log.TRACE("RetornaValidadeCMS - Saindo de RetornaValidadeCMS - saida=" & IIf(ret, "VALIDO", "INVALIDO"))
        Return ret
    End Function

    ''' <summary>
    ''' Finds, among the certificates carried in the CMS, the one that made signature number
    ''' contador, and returns a copy of it. The lookup uses the issuer name and serial number, or
    ''' the subject key identifier, whichever form the signer used. Any exception is logged and
    ''' gives Nothing.
    ''' </summary>
    Public Function RetornaCertificadodoAssinador(ByRef FCMS As SBCMS.TElSignedCMSMessage, ByVal contador As Integer) As SBX509.TElX509Certificate
        Dim posicaoCert As Integer = -1
        Try
            ' The match is cloned into a fresh object, so the caller can dispose the result
            ' without touching FCMS's own certificate list.
            Dim cert As SBX509.TElX509Certificate = New SBX509.TElX509Certificate()
            Dim qslookup As New SBCustomCertStorage.TElCertificateLookup


            Log.TRACE("RetornaCertificadodoAssinador - Entrando em RetornaCertificadodoAssinador")

            Log.TRACE("RetornaCertificadodoAssinador - contador = " & Str(contador))
            Log.TRACE("RetornaCertificadodoAssinador - FCMS.SignatureCount=" & Str(FCMS.SignatureCount))

            Log.TRACE("RetornaCertificadodoAssinador - FCMS.Certificates.Count=" & Str(FCMS.Certificates.Count))

            Log.TRACE("RetornaCertificadodoAssinador - FCMS.Signatures(contador).SigningCertificate.Included=" & IIf(FCMS.Signatures(contador).SigningCertificate.Included, "TRUE", "FALSE"))
            Log.TRACE("RetornaCertificadodoAssinador - FCMS.Signatures(contador).SigningCertificate.Signed=" & IIf(FCMS.Signatures(contador).SigningCertificate.Signed, "TRUE", "FALSE"))


            Log.TRACE("RetornaCertificadodoAssinador - FCMS.Certificates.Count = " & FCMS.Certificates.Count)

            Dim ki As Integer = 0
            For ki = 0 To FCMS.Certificates.Count - 1
                Log.TRACE("RetornaCertificadodoAssinador - FCMS.Certificates(i) " & RetornaDN(FCMS.Certificates.Certificates(ki).SubjectRDN))
            Next

            ' For any other issuer type neither branch runs, and the lookup keeps its default
            ' settings.
            If FCMS.Signatures(contador).Signer.IssuerType = SBPKCS7Utils.TSBPKCS7IssuerType.itIssuerAndSerialNumber Then
                Log.TRACE("RetornaCertificadodoAssinador - tipo itIssuerAndSerialNumber")

                Log.TRACE("RetornaCertificadodoAssinador - serial = " & HexEncode(FCMS.Signatures(contador).Signer.SerialNumber))
                qslookup.SerialNumber = FCMS.Signatures(contador).Signer.SerialNumber
                qslookup.IssuerRDN.Assign(FCMS.Signatures(contador).Signer.Issuer)
                qslookup.Options = SBCustomCertStorage.TSBLookupOption.loUseAuthorityKeyIdentifierExt
                qslookup.Criteria = SBCustomCertStorage.SB_CERT_CRITERIA_ISSUER_NAME_AND_SERIAL_NUMBER_OR_SUBJECT_KEY_IDENTIFIER
            ElseIf FCMS.Signatures(contador).Signer.IssuerType = SBPKCS7Utils.TSBPKCS7IssuerType.itSubjectKeyIdentifier Then
                Log.TRACE("RetornaCertificadodoAssinador - tipo itSubjectKeyIdentifier")
                Log.TRACE("RetornaCertificadodoAssinador - SubjectKeyIdentifier = " & HexEncode(FCMS.Signatures(contador).Signer.SubjectKeyIdentifier))
                qslookup.SubjectKeyIdentifier = FCMS.Signatures(contador).Signer.SubjectKeyIdentifier
                qslookup.Criteria = SBCustomCertStorage.TSBLookupCriteria.crSubjectKeyIdentifier
            End If

            posicaoCert = FCMS.Certificates.FindFirst(qslookup)

            Log.TRACE("RetornaCertificadodoAssinador - posicaoCert = " & Str(posicaoCert))
            FCMS.Certificates.Certificates(posicaoCert).Clone(cert)
            qslookup.Dispose()
            LiberarZerar(qslookup)
            Log.TRACE("RetornaCertificadodoAssinador - certificado encontrado - =" & RetornaDN(cert.SubjectRDN) & " - Serial=" & HexEncode(cert.SerialNumber) & " - ID=" & UCase(DigestToStr160(cert.GetHashSHA1)))
            Log.TRACE("RetornaCertificadodoAssinador - Saindo em RetornaCertificadodoAssinador")

            Return cert

        Catch Ex As Exception
            EscreveLOG(CodErroGenerico, MsgErroGenerico, Ex)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Uses the same signer lookup as RetornaCertificadodoAssinador, then builds a chain from the
    ''' package's own certificates with QSBuildChain. It returns a copy of the chain's last
    ''' certificate only when that certificate is self-signed. A signer missing from the package, or
    ''' a chain that stops short of a self-signed certificate, gives Nothing.
    ''' </summary>
    Public Function RetornaCertificadoROOTdoAssinador(ByRef FCMS As SBCMS.TElSignedCMSMessage, ByVal contador As Integer) As SBX509.TElX509Certificate
        Dim posicaoCert As Integer = -1
        Try
            Dim cert As SBX509.TElX509Certificate = New SBX509.TElX509Certificate()
            Dim qslookup As New SBCustomCertStorage.TElCertificateLookup

            If FCMS.Signatures(contador).Signer.IssuerType = SBPKCS7Utils.TSBPKCS7IssuerType.itIssuerAndSerialNumber Then

                qslookup.SerialNumber = FCMS.Signatures(contador).Signer.SerialNumber
                qslookup.IssuerRDN.Assign(FCMS.Signatures(contador).Signer.Issuer)
                qslookup.Options = SBCustomCertStorage.TSBLookupOption.loUseAuthorityKeyIdentifierExt
                qslookup.Criteria = SBCustomCertStorage.SB_CERT_CRITERIA_ISSUER_NAME_AND_SERIAL_NUMBER_OR_SUBJECT_KEY_IDENTIFIER
            ElseIf FCMS.Signatures(contador).Signer.IssuerType = SBPKCS7Utils.TSBPKCS7IssuerType.itSubjectKeyIdentifier Then
                qslookup.SubjectKeyIdentifier = FCMS.Signatures(contador).Signer.SubjectKeyIdentifier
                qslookup.Criteria = SBCustomCertStorage.TSBLookupCriteria.crSubjectKeyIdentifier
            End If
            Log.TRACE("RetornaCertificadoROOTdoAssinador - FCMS.Certificates.Count = " & FCMS.Certificates.Count)
            posicaoCert = FCMS.Certificates.FindFirst(qslookup)

            Log.TRACE("RetornaCertificadoROOTdoAssinador - posicaoCert = " & posicaoCert)
            qslookup.Dispose()
            LiberarZerar(qslookup)
            If posicaoCert < 0 Then
                Log.TRACE("RetornaCertificadoROOTdoAssinador - certificado assinador nao encontrado")
                Return Nothing
            End If
            Dim tempChain As SBX509.TElX509CertificateChain = New SBX509.TElX509CertificateChain
            tempChain = QSBuildChain(FCMS.Certificates, posicaoCert)

            If (Not QSChainComplete(tempChain)) Then
                Log.TRACE("RetornaCertificadoROOTdoAssinador - certificado root nao encontrado no pacote assinado")

                Return Nothing
            End If
            tempChain.Certificates(tempChain.Count - 1).Clone(cert)

            Log.TRACE("RetornaCertificadoROOTdoAssinador - certificado encontrado - =" & RetornaDN(cert.SubjectRDN) & " - Serial=" & HexEncode(cert.SerialNumber) & " - ID=" & UCase(DigestToStr160(cert.GetHashSHA1)))
            Log.TRACE("RetornaCertificadoROOTdoAssinador - Saindo em RetornaCertificadodoAssinador")

            Return cert

        Catch Ex As Exception
            EscreveLOG(CodErroGenerico, MsgErroGenerico, Ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Shows the certificate-selection dialog. On OK with a certificate chosen, it fills
    ''' IDCertificadoPessoal, the certificate and the chain through the ByRef parameters; the chain
    ''' comes from a new lookup by the chosen ID. Any other outcome clears all three outputs and
    ''' raises ERRO_USUARIO_CANCELOU. Every error is logged, clears the outputs, and is rethrown.
    ''' The form is disposed in all cases.
    ''' </summary>
    Public Sub RetornaTELAEscolheCertificado(ByRef IDCertificadoPessoal As String, ByRef qsCertificadoSigner As SBX509.TElX509Certificate, ByRef qschain As SBX509.TElX509CertificateChain, ByVal bMostrarTodosCertificados As Boolean)

        Dim frm As frmEscolherCertificado = Nothing
        Try

            frm = New frmEscolherCertificado
            frm.bMostrarTodosCertificados = bMostrarTodosCertificados

            ' Closing the dialog without OK, and OK without a chosen certificate, both count as
            ' cancellation.
            If frm.ShowDialog() = Windows.Forms.DialogResult.OK Then
                If frm.bcertificadoEscolhido Then
                    IDCertificadoPessoal = frm.IDescolhido
                    qsCertificadoSigner = frm.CertificadoEscolhido

                    ' The returned certificate is not used; only the chain this call fills into
                    ' qschain matters.
                    Certificados.RetornaCertificadoPessoal(IDCertificadoPessoal, qschain)
                Else
                    IDCertificadoPessoal = Nothing
                    qsCertificadoSigner = Nothing
                    qschain = Nothing
                    Throw New PRIRAVIK.QSException(ERRO_USUARIO_CANCELOU, ERRO_USUARIO_CANCELOU_MSG)

                End If
            Else
                IDCertificadoPessoal = Nothing
                qsCertificadoSigner = Nothing
                qschain = Nothing
                Throw New PRIRAVIK.QSException(ERRO_USUARIO_CANCELOU, ERRO_USUARIO_CANCELOU_MSG)

            End If

        Catch ex As PRIRAVIK.QSException
            EscreveLOG(ex.CodErro, ex.MsgErro, ex)
            IDCertificadoPessoal = Nothing
            qsCertificadoSigner = Nothing
            qschain = Nothing
            Throw ex
        Catch Ex As Exception
            EscreveLOG(CodErroGenerico, MsgErroGenerico, Ex)
            IDCertificadoPessoal = Nothing
            qsCertificadoSigner = Nothing
            qschain = Nothing
            Throw Ex
        Finally

            LiberarZerar(frm)

        End Try


    End Sub

    ''' <summary>
    ''' Maps a file name's extension to a MIME type, without regard to case because the extension is
    ''' upper-cased first, so "a.Docx" gives "application/msword". Nothing, a name without an
    ''' extension (GetExtension returns "") and an unknown extension all give
    ''' "application/octet-stream".
    ''' </summary>
    Public Function RetornaContentTypeFromExtension(ByVal CaminhoArquivo) As String
        If (Not IsNothing(CaminhoArquivo)) Then
            Dim extensao As String = Nothing

            extensao = System.IO.Path.GetExtension(CaminhoArquivo)
            If (Not IsNothing(extensao)) Then
                extensao = UCase(extensao)
                Select Case extensao
                    Case ".DOC", ".DOCX", ".DOT"
                        Return "application/msword"
                    Case ".XLS", ".XLSX"
                        Return "application/vnd.ms-excel"
                    Case ".PPT", ".PPTX"
                        Return "application/vnd.ms-powerpoint"
                    Case ".TXT"
                        Return "text/plain"
                    Case ".GIF"
                        Return "image/GIF"
                    Case ".PDF"
                        Return "application/pdf"
                    Case ".JPG", ".JPE", ".JPEG"
                        Return "image/JPEG"
                    Case ".HTM", ".HTML"
                        Return "text/HTML"
                    Case ".MDB", ".MDBX"
                        Return "application/x-msaccess"
                    Case ".MPP"
                        Return "application/vnd.ms-project"
                    Case ".TIF", ".TIFF"
                        Return "image/tiff"
                    Case Else
                        Return "application/octet-stream"
                End Select


            Else
                Return "application/octet-stream"
            End If
        Else
            Return "application/octet-stream"
        End If

    End Function

    ''' <summary>
    ''' Re-serialises XML text with indentation. Input that fails to parse gives Nothing instead of
    ''' an exception.
    ''' </summary>
    Public Function formatXML(ByVal sUnformattedXml As String) As String
        Dim xd As System.Xml.XmlDocument = Nothing
        Dim sb As System.Text.StringBuilder = Nothing
        Dim sw As System.IO.StringWriter = Nothing
        Dim xtw As System.Xml.XmlTextWriter = Nothing
        Try
            xd = New System.Xml.XmlDocument()
            xd.LoadXml(sUnformattedXml)
            sb = New System.Text.StringBuilder()
            sw = New System.IO.StringWriter(sb)
            xtw = New System.Xml.XmlTextWriter(sw)
            xtw.Formatting = System.Xml.Formatting.Indented
            xd.WriteTo(xtw)

            Return sb.ToString()
        Catch Ex As Exception
            formatXML = Nothing
        Finally
            LiberarZerar(sb)
            LiberarZerar(xd)
            LiberarZerar(xtw)
        End Try
    End Function

    ''' <summary>
    ''' Parses the MIME message in conteudoAssinado and returns the data of its first attachment in
    ''' conteudoDECODED. Returns False, after logging, when parsing fails, when there is no
    ''' attachment, or on any other error.
    ''' </summary>
    Public Function RetornarMIMEdecodedFromByte(ByVal conteudoAssinado As Byte(), ByVal tamconteudoAssinado As Long, ByRef conteudoDECODED As IO.MemoryStream) As Boolean

        Dim ret As Integer

        Dim qsmail As SBMIME.TElMessage = Nothing
        Dim qspart As SBMIME.TElMessagePart = Nothing
        Dim tempStream As System.IO.MemoryStream = Nothing
        Dim tempInt As Integer = -1
        Try

            Log.TRACE("RetornarMIMEdecodedFromByte - conteudoAssinado.Length=" & conteudoAssinado.Length)
            Log.TRACEcomSAIDA(Nothing, conteudoAssinado, "CONTEUDOASSINADOMIME")

            qsmail = New SBMIME.TElMessage

            ' A final zero byte is left out of the parse. RetornarDocumentoAssinado makes its
            ' array one byte longer than the content, so that last byte is an unused zero. An
            ' empty array makes this index -1, and the Catch returns False.
            If conteudoAssinado(conteudoAssinado.Length - 1) = 0 Then
                tempStream = New System.IO.MemoryStream(conteudoAssinado, 0, conteudoAssinado.Length - 1)
            Else
                tempStream = New System.IO.MemoryStream(conteudoAssinado, 0, conteudoAssinado.Length)
            End If
            tempStream.Position = 0

            Log.TRACE("RetornarMIMEdecodedFromByte - tempStream.Length=" & tempStream.Length)
            ' Parsed leniently and without decoding. Any non-zero status is treated as failure and
            ' returns False without throwing.
            tempInt = qsmail.ParseMessage(tempStream, String.Empty, String.Empty, SBMIME.TSBMIMEOptions.moNoDecode Or SBMIME.TSBMIMEOptions.moLenient, False,,)

            If tempInt <> 0 Then
                Log.TRACE("RetornarMIMEdecodedFromByte - ret=" & tempInt)

                Return False
            End If
            Log.TRACE("RetornarMIMEdecodedFromByte - qsmail.AttachmentsCount=" & qsmail.AttachmentsCount)

            If qsmail.AttachmentsCount <= 0 Then
                Log.TRACE("RetornarMIMEdecodedFromByte - nao tem atached")

                Throw New PRIRAVIK.QSException(ERRO_GENERICO, ERRO_GENERICO_MSG & " - MIME nao tem arquivo atachado")

            End If

            qspart = qsmail.Attachments(0)

            Log.TRACE("RetornarMIMEdecodedFromByte - qspart.FileName=" & qspart.FileName)
            Log.TRACE("RetornarMIMEdecodedFromByte - qspart.DataSize=" & qspart.DataSize)

            Log.TRACE("RetornarMIMEdecodedFromByte - qspart.ContentType=" & qspart.ContentType)
            Log.TRACE("RetornarMIMEdecodedFromByte - qspart.ContentSubtype=" & qspart.ContentSubtype)
            Log.TRACE("RetornarMIMEdecodedFromByte - qspart.ContentTransferEncoding=" & qspart.ContentTransferEncoding)

            Dim data As Byte() = Nothing
            Dim dataLen As Integer = 0
            ' GetData fills data together with its length, and the stream below covers exactly
            ' dataLen bytes of it.
            tempInt = qspart.GetData(data, dataLen)
            If tempInt <> 0 Then
                Log.TRACE("RetornarMIMEdecodedFromByte - ret=" & tempInt)
                Throw New PRIRAVIK.QSException(ERRO_GENERICO, ERRO_GENERICO_MSG & " - erro ao ler MIME")
            End If


            conteudoDECODED = New System.IO.MemoryStream(data, 0, dataLen)

            Log.TRACE("RetornarMIMEdecodedFromByte - conteudoDECODED.Length=" & conteudoDECODED.Length)

            Log.TRACEcomSAIDA(conteudoDECODED, Nothing, "CONTEUDOASSINADODECODMIME")

            Return True

        Catch ex As PRIRAVIK.QSException
            EscreveLOG(ex.CodErro, ex.MsgErro, ex)

            Return False

        Catch Ex As Exception
            EscreveLOG(CodErroGenerico, MsgErroGenerico, Ex)
            Return False
        Finally

            ' qsmail, the part and the parsing stream are released here. conteudoDECODED is not,
            ' so the caller must close it.
            LiberarZerar(qsmail)
            LiberarZerar(qspart)
            LiberarZerar(tempStream)

        End Try
    End Function
    ''' <summary>
    ''' Builds a 14-digit "yyyyMMddHHmmss" text with no separators; a time of 9 h 5 min 3 s ends in
    ''' "090503".
    ''' </summary>
    Public Function RetornaDATAFormatadaAMDHMS(ByVal DataEntrada As DateTime) As String
        Dim ValorFormatado As String
        ValorFormatado = ""

        If DataEntrada.ToString = String.Empty Then
            ValorFormatado = String.Empty
            Return ValorFormatado
        End If

        ValorFormatado = Format(DataEntrada.Year, "0000") & Format(DataEntrada.Month, "00") & Format(DataEntrada.Day, "00")
        Return ValorFormatado & Format(DataEntrada.Hour, "00") & Format(DataEntrada.Minute, "00") & Format(DataEntrada.Second, "00")
    End Function
    ''' <summary>
    ''' Adds a certificate's data to atributos: subject and issuer names, serial number, validity in
    ''' UTC and local time, e-mail, key usages, CA flag, ICP-Brasil type flags, key identifiers, CRL
    ''' and OCSP locations, thumbprints, and the DER certificate in Base64. Every key is added with
    ''' Add, so atributos must not already hold any of them. A Nothing certificate only writes a
    ''' trace line.
    ''' </summary>
    Public Function RetornarDadosCertificado(ByVal tempCert As SBX509.TElX509Certificate, ByRef atributos As Dictionary(Of String, String), ByRef idCertificado As String, ByVal RootCertificate As SBX509.TElX509Certificate) As Boolean
        If (Not IsNothing(tempCert)) Then

            Dim OCMS As New PRIRAVIK.clsPRIRAVIK

            atributos.Add("CN_SUBJECT", tempCert.SubjectName.CommonName)
            atributos.Add("CN_ISSUER", tempCert.IssuerName.CommonName)

            atributos.Add("SERIAL", HexEncode(tempCert.SerialNumber))
            atributos.Add("ISSUER", RetornaDN(tempCert.IssuerRDN))
            atributos.Add("SUBJECT", RetornaDN(tempCert.SubjectRDN))

            ' RetornaDATAFormatada prints the fields as stored. The _UTC pair shows ValidTo and
            ' ValidFrom unchanged; the _LOCAL pair shows them after ToLocalTime.
            atributos.Add("NOT_AFTER_UTC", RetornaDATAFormatada(tempCert.ValidTo))
            atributos.Add("NOT_BEFORE_UTC", RetornaDATAFormatada(tempCert.ValidFrom))

            atributos.Add("NOT_AFTER_LOCAL", RetornaDATAFormatada(tempCert.ValidTo.ToLocalTime))
            atributos.Add("NOT_BEFORE_LOCAL", RetornaDATAFormatada(tempCert.ValidFrom.ToLocalTime))
            ' Only the first subject alternative name is read for the e-mail value, and only when
            ' the extension has at least one entry.
            If (tempCert.Extensions.SubjectAlternativeName.Content.Count > 0) Then
                atributos.Add("EMAIL", tempCert.Extensions.SubjectAlternativeName.Content.Names(0).RFC822Name)
            End If

            atributos.Add("KEY_USAGE", OCMS.RetornarKEY_USAGE(tempCert))

            atributos.Add("ENHANCED_KEY_USAGE", OCMS.RetornarENHANCED_KEY_USAGE(tempCert))

            atributos.Add("CA", IIf(tempCert.Extensions.BasicConstraints.CA, "SIM", "NÃO"))
            atributos.Add("CHAVE_PRIVADA_EXISTENTE", IIf(tempCert.PrivateKeyExists, "SIM", "NÃO"))

            ' The ICP-Brasil type string decides all nine flags. For "A3", ICP-BRASIL and A3 are
            ' SIM, while A1, A2, A4 and S1 to S4 are NÃO. An empty type sets every flag to NÃO.
            Dim tipoCert As String = Trim(OCMS.RetornarTIPO_ICPBRASIL(tempCert))

            atributos.Add("ICP-BRASIL", IIf(tipoCert.Length > 0, "SIM", "NÃO"))

            atributos.Add("A1", IIf(tipoCert = "A1", "SIM", "NÃO"))
            atributos.Add("A2", IIf(tipoCert = "A2", "SIM", "NÃO"))
            atributos.Add("A3", IIf(tipoCert = "A3", "SIM", "NÃO"))
            atributos.Add("A4", IIf(tipoCert = "A4", "SIM", "NÃO"))

            atributos.Add("S1", IIf(tipoCert = "S1", "SIM", "NÃO"))
            atributos.Add("S2", IIf(tipoCert = "S2", "SIM", "NÃO"))
            atributos.Add("S3", IIf(tipoCert = "S3", "SIM", "NÃO"))
            atributos.Add("S4", IIf(tipoCert = "S4", "SIM", "NÃO"))

            ' RetornarTIPO_Atributos_ICP_BRASIL adds its own keys to the same dictionary, so its
            ' keys and the ones added here must stay distinct.
            OCMS.RetornarTIPO_Atributos_ICP_BRASIL(tempCert, atributos)
            atributos.Add("TIPO_ICP-BRASIL", tipoCert)

            atributos.Add("ID_CHAVE_AC", HexEncode(tempCert.Extensions.AuthorityKeyIdentifier.KeyIdentifier))


            ' ID_CHAVE_AC_ROOT is the hex subject key identifier of the root certificate when one
            ' was found, else "".
            If Not IsNothing(RootCertificate) Then
                atributos.Add("ID_CHAVE_AC_ROOT", HexEncode(RootCertificate.Extensions.SubjectKeyIdentifier.Value))
            Else
                atributos.Add("ID_CHAVE_AC_ROOT", "")

            End If


            ' CRL takes the URI of the first name of the first distribution point. LCRs joins
            ' every URI of every point with ";", including a trailing one, so two points with one
            ' URI each give "u1;u2;". Without distribution points both keys get Nothing.
            If tempCert.Extensions.CRLDistributionPoints.Count > 0 Then

                atributos.Add("CRL", tempCert.Extensions.CRLDistributionPoints.DistributionPoints(0).Name.Names(0).UniformResourceIdentifier)
                Dim LCRs As String = ""

                Dim indice As Integer = 0
                Dim indice2 As Integer = 0

                For indice = 0 To (tempCert.Extensions.CRLDistributionPoints.Count - 1)

                    For indice2 = 0 To (tempCert.Extensions.CRLDistributionPoints.DistributionPoints(indice).Name.Count - 1)

                        If (Not IsNothing(tempCert.Extensions.CRLDistributionPoints.DistributionPoints(indice).Name.Names(indice2).UniformResourceIdentifier)) Then
                            LCRs &= tempCert.Extensions.CRLDistributionPoints.DistributionPoints(indice).Name.Names(indice2).UniformResourceIdentifier & ";"

                        End If

                    Next
                Next

                atributos.Add("LCRs", LCRs)
            Else
                atributos.Add("CRL", Nothing)
                atributos.Add("LCRs", Nothing)

            End If

            atributos.Add("VALIDADE", IIf(ValidarDATACertificado(tempCert), "SIM", "NÃO"))
            Dim OCSP As String = ""
            Dim i As Integer = 0
            ' The first access description whose method OID is 1.3.6.1.5.5.7.48.1 supplies the
            ' OCSP URL. If none matches, the value stays "".
            For i = 0 To tempCert.Extensions.AuthorityInformationAccess.Count - 1
                If SBStrUtils.OIDToStr(tempCert.Extensions.AuthorityInformationAccess.AccessDescriptions(i).AccessMethod) = "1.3.6.1.5.5.7.48.1" Then
                    OCSP = tempCert.Extensions.AuthorityInformationAccess.AccessDescriptions(i).AccessLocation.UniformResourceIdentifier
                    Exit For
                End If
            Next

            atributos.Add("OCSP", OCSP)

            Dim tempChain As SBX509.TElX509CertificateChain
            tempChain = New SBX509.TElX509CertificateChain
            Dim thumbPrintCert As String = ""
            Dim thumbPrintAC As String = ""


            ' The certificate ID is its SHA-1 thumbprint in hex. idCertificado receives it only
            ' when the caller passed a non-Nothing string; both callers in this module pass
            ' Nothing.
            thumbPrintCert = SBUtils.DigestToStr160(tempCert.GetHashSHA1)
            If Not IsNothing(idCertificado) Then
                idCertificado = thumbPrintCert
            End If
            ' If the lookup among installed certificates throws, the chain is rebuilt holding only
            ' this certificate, which makes ThumbPrint_ISSUER Nothing.
            Try
                Certificados.RetornaCertificadoPessoal(thumbPrintCert, tempChain)
            Catch ex As Exception

                Log.TRACE("RetornarDadosCertificado - certificado nao instalado no windows ID=" & thumbPrintCert)
                LiberarZerar(tempChain)

                tempChain = New SBX509.TElX509CertificateChain
                tempChain.Add(tempCert)
            End Try
            atributos.Add("IDCERTIFICADO", thumbPrintCert)

            ' The issuer thumbprint comes from the chain's second certificate, so the chain needs
            ' at least two entries.
            If (tempChain.Count >= 2) Then
                thumbPrintAC = SBUtils.DigestToStr160(tempChain.Certificates(1).GetHashSHA1)
            Else
                thumbPrintAC = Nothing
            End If
            atributos.Add("ThumbPrint_ISSUER", thumbPrintAC)


            atributos.Add("CertificadoB64", System.Convert.ToBase64String(tempCert.CertificateBinary))

        Else
            Log.TRACE("RetornarDadosCertificado - certificado nulo")
        End If

    End Function

    ''' <summary>
    ''' Copies the attached content of FCMS into conteudoAssinado and computes SHA-256 and SHA-1 hex
    ''' hashes of the document. If the content contains "CONTENT-TYPE" in any letter case and MIME
    ''' decoding succeeds, the hashes cover the decoded first attachment. Otherwise they cover the
    ''' raw content. All four outputs start as Nothing, and errors in the detection step are logged
    ''' and rethrown.
    ''' </summary>
    Public Sub RetornarDocumentoAssinado(ByRef conteudoAssinado As Byte(), ByRef hashDocSHA256 As String, ByRef hashDocSHA1 As String, ByRef conteudoDECODED As IO.MemoryStream, ByVal FCMS As SBCMS.TElSignedCMSMessage)
        conteudoAssinado = Nothing
        hashDocSHA256 = Nothing
        hashDocSHA1 = Nothing
        conteudoDECODED = Nothing


        Log.TRACE("verificar DETACHED=FALSE")
        ' ReDim with Size as the upper bound makes the array Size+1 bytes long, so its last byte
        ' stays 0. RetornarMIMEdecodedFromByte and VerificarGeral's Base64 output both drop that
        ' extra byte, and the raw hashes cover only Size bytes.
        ReDim conteudoAssinado(FCMS.Content.Size)
        FCMS.Content.Read(conteudoAssinado, 0, FCMS.Content.Size)

        Log.TRACE("conteudoAssinado.Length=" & conteudoAssinado.Length)
        Log.TRACE("FCMS.Content.Size=" & FCMS.Content.Size)

        Try
            'verificar se esta em MIME
            Log.TRACE("verificar se e MIME")
            Dim asciipart As String = Nothing
            Try
                Log.TRACE("tentar com ASCII")
                ' The text is only searched for a header name, so upper-casing lets "Content-Type"
                ' and "content-type" match as well.
                asciipart = UCase(StringOfBytes(conteudoAssinado))
            Catch ex As Exception
                Try
                    Log.TRACE("tentar com UNICODE")
                    asciipart = UCase(System.Text.Encoding.Unicode.GetString(conteudoAssinado))
                Catch ex2 As Exception
                    Log.TRACE("tentar com UNICODE - erro")
                    EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                    asciipart = Nothing
                End Try

            End Try

            If asciipart.Contains("CONTENT-TYPE") Then
                Log.TRACE("sim e MIME")

                Dim temp As Boolean = Geral.RetornarMIMEdecodedFromByte(conteudoAssinado, FCMS.Content.Size, conteudoDECODED)
                If temp Then
                    Log.TRACE("sim esta em  MIME")

                    hashDocSHA256 = Geral.RetornaHash256FromByte(conteudoDECODED.ToArray, conteudoDECODED.Length)
                    hashDocSHA1 = Geral.RetornaHashFromByte(conteudoDECODED.ToArray, conteudoDECODED.Length)
                    ' conteudoDECODED is closed after hashing, so the caller gets back a closed
                    ' stream.
                    conteudoDECODED.Close()
                Else
                    Log.TRACE("nao esta em  MIME (erro)")

                    hashDocSHA256 = Geral.RetornaHash256FromByte(conteudoAssinado, FCMS.Content.Size)
                    hashDocSHA1 = Geral.RetornaHashFromByte(conteudoAssinado, FCMS.Content.Size)

                End If

            Else
                Log.TRACE("nao esta em  MIME")

                hashDocSHA256 = Geral.RetornaHash256FromByte(conteudoAssinado, FCMS.Content.Size)
                hashDocSHA1 = Geral.RetornaHashFromByte(conteudoAssinado, FCMS.Content.Size)

            End If


        Catch ex As Exception
            EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Verifies a CMS package read from FCMSStream and writes the report into objSaida. The report
    ''' holds the document hashes, the overall status and the signed text in Base64. For each signer
    ''' it adds certificate data, the description and original-path attributes, timestamps and CAdES
    ''' attributes. An INVALIDA status, or a signer certificate that cannot be found, raises
    ''' ERRO_ASSINATURA_INVALIDA; every error is logged and rethrown.
    ''' </summary>
    Public Sub VerificarGeral(ByVal FCMSStream As System.IO.Stream, ByRef objSaida As clsXMLSaida, ByVal DocumentoOriginal As System.IO.Stream, ByVal bDetached As Boolean)
        Dim FCMS As SBCMS.TElSignedCMSMessage = Nothing
        Dim oCert As SBX509.TElX509Certificate = Nothing
        Dim tempRootCerthash As SBX509.TElX509Certificate = Nothing

        Dim priraVik As New PRIRAVIK.clsPRIRAVIK

        Dim atributos As New Dictionary(Of String, String)
        Dim descricaoAssinatura As String = ""
        FCMS = New SBCMS.TElSignedCMSMessage

        Try
            priraVik.ValidarCMS(FCMSStream, FCMS)

            ' The original document, when given, becomes the content of a detached package, which
            ' is then checked as an attached one.
            If Not IsNothing(DocumentoOriginal) AndAlso FCMS.Detached Then
                DocumentoOriginal.Position = 0
                FCMS.Content.Init(DocumentoOriginal, 0, DocumentoOriginal.Length)
                FCMS.Detached = False
            End If

            Dim conteudoAssinado As Byte() = Nothing
            Dim hashDocsha256 As String = Nothing
            Dim hashDocsha1 As String = Nothing
            Dim conteudoDECODED As System.IO.MemoryStream = Nothing

            Log.TRACE("VerificarGeral bDetached=" & IIf(bDetached, "TRUE", "FALSE"))

            ' Attached content is extracted and hashed. For a detached package without the
            ' document, the first signature's message digest in hex stands in for the document
            ' hash, and no SHA-1 is reported.
            If FCMS.Detached = False Then
                Log.TRACE("VerificarGeral DETACHED=FALSE")
                RetornarDocumentoAssinado(conteudoAssinado, hashDocsha256, hashDocsha1, conteudoDECODED, FCMS)
            Else
                Log.TRACE("VerificarGeral DETACHED=TRUE")
                'pego o hash da assinatura
                hashDocsha256 = HexEncode(FCMS.Signatures(0).MessageDigest)
                hashDocsha1 = Nothing


            End If


            Log.TRACE("hashDocsha256 = " & hashDocsha256)
            Log.TRACE("hashDocsha1 = " & IIf(IsNothing(hashDocsha1), "", hashDocsha1))


            Dim statusAssinatura As String = ""

            objSaida.MontarInfo()

            atributos.Clear()

            atributos.Add("HashDocumento", hashDocsha256)
            atributos.Add("HashDocumentosha1", hashDocsha1)


            ' Attached packages are validated. Detached ones are validated only when bDetached is
            ' False and content is present, and report "DETACHED" when there is no content. With
            ' bDetached True and a detached package, the status stays "".
            If FCMS.Detached = False Then

                statusAssinatura = IIf(RetornaValidadeCMS(FCMS), "VALIDA", "INVALIDA")
            Else

                If bDetached = False Then
                    Log.TRACE("FCMS.Content.Size = " & FCMS.Content.Size)
                    If FCMS.Content.Size > 0 Then
                        statusAssinatura = IIf(RetornaValidadeCMS(FCMS), "VALIDA", "INVALIDA")
                    Else
                        statusAssinatura = "DETACHED"
                    End If


                End If


            End If

            ' Only "INVALIDA" raises; "VALIDA", "DETACHED" and "" are written to ASSINATURA.
            If statusAssinatura = "INVALIDA" Then
                Throw New PRIRAVIK.QSException(ERRO_ASSINATURA_INVALIDA, ERRO_ASSINATURA_INVALIDA_MSG)

            End If
            objSaida.InserirTAG2("ASSINATURA", statusAssinatura, atributos)


            atributos.Clear()
            descricaoAssinatura = ""
            If (Not IsNothing(hashDocsha256)) AndAlso (hashDocsha256.Length > 0) AndAlso (Not IsNothing(conteudoAssinado)) AndAlso (conteudoAssinado.Length > 0) Then

                ' Using the length minus one leaves out the extra zero byte from
                ' RetornarDocumentoAssinado, so the Base64 covers exactly the content.
                descricaoAssinatura = System.Convert.ToBase64String(conteudoAssinado, 0, conteudoAssinado.Length - 1)

                Log.TRACE("tamanho TEXTO_ASSINADOB64 = " & descricaoAssinatura.Length)
            Else
                Log.TRACE("tamanho TEXTO_ASSINADOB64 = " & descricaoAssinatura.Length)

            End If


            objSaida.InserirTAG2("TEXTO_ASSINADOB64", descricaoAssinatura, atributos)

            atributos.Clear()
            atributos.Add("QtdeRegistros", FCMS.SignatureCount)
            descricaoAssinatura = ""
            objSaida.InserirTAG2("CERTIFICADOS_SIGNER", descricaoAssinatura, atributos)

            Dim contador As Integer = 0

            For contador = 0 To FCMS.SignatureCount - 1

                Log.TRACE("VerificarGeral - FCMS.Signatures(contador).MessageDigest = " & HexEncode(FCMS.Signatures(contador).MessageDigest))
                ' A signer's message digest is used when no document hash is known yet. It then
                ' also serves as the hash for later signers and for the timestamp entries.
                If hashDocsha256.Length <= 0 Then
                    hashDocsha256 = HexEncode(FCMS.Signatures(contador).MessageDigest)

                End If

                oCert = RetornaCertificadodoAssinador(FCMS, contador)
                tempRootCerthash = RetornaCertificadoROOTdoAssinador(FCMS, contador)

                If IsNothing(oCert) Then
                    Log.TRACE("certificado do assinador invalido Contador =  " & contador)
                    Throw New PRIRAVIK.QSException(ERRO_ASSINATURA_INVALIDA, ERRO_ASSINATURA_INVALIDA_MSG)

                End If

                atributos.Clear()
                atributos.Add("dado", contador)
                RetornarDadosCertificado(oCert, atributos, Nothing, tempRootCerthash)


                atributos.Add("DATAHORAASSINATURA", RetornaDATAFormatada(FCMS.Signatures(contador).SigningTime))

                Dim tempDescricao As String = ""
                Dim tempPath As String = ""

                Dim attr As Integer = 0

                For attr = 0 To FCMS.Signatures(contador).CustomSignedAttributes.Count - 1

                    ' Two custom attribute OIDs are read. The one ending in 2.2 fills the
                    ' description, and the one ending in 2.1 fills the original file path. Each is
                    ' taken from its first value and decoded as UTF-16 text.
                    If SBStrUtils.OIDToStr(FCMS.Signatures(contador).CustomSignedAttributes.Attributes(attr)) = "1.3.6.1.4.1.311.88.2.2" Then
                        If FCMS.Signatures(contador).CustomSignedAttributes.Values(attr).Count > 0 Then
                            Dim pos As Integer = 4
                            tempDescricao = System.Text.Encoding.Unicode.GetString(SBASN1Tree.ASN1ReadSimpleValue(FCMS.Signatures(contador).CustomSignedAttributes.Values(attr).Item(0), pos))
                        End If
                    End If
                    If SBStrUtils.OIDToStr(FCMS.Signatures(contador).CustomSignedAttributes.Attributes(attr)) = "1.3.6.1.4.1.311.88.2.1" Then
                        If FCMS.Signatures(contador).CustomSignedAttributes.Values(attr).Count > 0 Then
                            Dim pos As Integer = 4
                            tempPath = System.Text.Encoding.Unicode.GetString(SBASN1Tree.ASN1ReadSimpleValue(FCMS.Signatures(contador).CustomSignedAttributes.Values(attr).Item(0), pos))
                        End If

                    End If

                Next

                'caso nao ache na assinatura, coloca no campo nao assinado
                If tempDescricao.Length <= 0 AndAlso tempPath.Length <= 0 Then
                    ' Unsigned attributes are consulted only when neither value was found among
                    ' the signed ones.
                    For attr = 0 To FCMS.Signatures(contador).CustomUnsignedAttributes.Count - 1
                        If SBStrUtils.OIDToStr(FCMS.Signatures(contador).CustomUnsignedAttributes.Attributes(attr)) = "1.3.6.1.4.1.311.88.2.2" Then
                            If FCMS.Signatures(contador).CustomUnsignedAttributes.Values(attr).Count > 0 Then
                                Dim pos As Integer = 4
                                tempDescricao = System.Text.Encoding.Unicode.GetString(SBASN1Tree.ASN1ReadSimpleValue(FCMS.Signatures(contador).CustomUnsignedAttributes.Values(attr).Item(0), pos))
                            End If
                        End If
                        If SBStrUtils.OIDToStr(FCMS.Signatures(contador).CustomUnsignedAttributes.Attributes(attr)) = "1.3.6.1.4.1.311.88.2.1" Then
                            If FCMS.Signatures(contador).CustomUnsignedAttributes.Values(attr).Count > 0 Then
                                Dim pos As Integer = 4
                                tempPath = System.Text.Encoding.Unicode.GetString(SBASN1Tree.ASN1ReadSimpleValue(FCMS.Signatures(contador).CustomUnsignedAttributes.Values(attr).Item(0), pos))
                            End If

                        End If

                    Next
                Else
                    ' Prefixes are handled only for values found among the signed attributes.
                    ' "QSDECLARACAODEINTENCAO:", which is 23 characters long, is removed. A
                    ' description starting with "ImagemSelo:" is cleared.
                    If Left(tempDescricao, 23) = "QSDECLARACAODEINTENCAO:" Then
                        tempDescricao = tempDescricao.Remove(0, 23)
                    ElseIf Left(tempDescricao, 11) = "ImagemSelo:" Then
                        tempDescricao = ""
                    End If

                End If

                atributos.Add("DESCRICAO", tempDescricao)
                atributos.Add("CAMINHOARQUIVOORIGINAL", tempPath)

                ' The text of the CERTIFICADOS_SIGNER_DADO element is the signer certificate's
                ' SHA-1 thumbprint.
                descricaoAssinatura = DigestToStr160(oCert.GetHashSHA1)

                objSaida.InserirSUBTAG2("CERTIFICADOS_SIGNER", "CERTIFICADOS_SIGNER_DADO", descricaoAssinatura, atributos)

                atributos.Clear()

                descricaoAssinatura = ""

                'TSP
                atributos.Add("QtdeRegistros", FCMS.Signatures(contador).TimestampCount)
                ' The timestamp group is placed under CERTIFICADOS_SIGNER_DADO with its count.
                ' Each token then adds one CARIMBO_TEMPO_ASSINATURA_DADO child.
                objSaida.InserirSUBTAG2("CERTIFICADOS_SIGNER_DADO", "CARIMBO_TEMPO_ASSINATURA", descricaoAssinatura, atributos)

                Dim ind As Integer = 0

                For ind = 0 To FCMS.Signatures(contador).TimestampCount - 1
                    atributos.Clear()
                    descricaoAssinatura = ""

                    atributos.Add("dado", ind)
                    ' TSP_HASH_ASSINADO reports the document hash computed above, not a value read
                    ' from the token.
                    atributos.Add("TSP_HASH_ASSINADO", hashDocsha256)
                    atributos.Add("TSP_SERIAL", HexEncode(FCMS.Signatures(contador).Timestamps(ind).Info.SerialNumber))

                    atributos.Add("TSP_DATA_HORA", RetornaDATAFormatada(FCMS.Signatures(contador).Timestamps(ind).Info.Time))
                    ' The timestamp authority's name and certificate come from the first
                    ' certificate carried in the token.
                    atributos.Add("TSP_NAME", RetornaDN(FCMS.Signatures(contador).Timestamps(ind).Certificates.Certificates(0).SubjectRDN))
                    atributos.Add("TSP_CN_NAME", FCMS.Signatures(contador).Timestamps(ind).Certificates.Certificates(0).SubjectName.CommonName)

                    Dim tempAlgorithm As Integer = FCMS.Signatures(contador).Timestamps(ind).Info.HashAlgorithm

                    atributos.Add("TSP_ALGORITMO", GetAlgorithmNameByAlgorithm(tempAlgorithm))
                    atributos.Add("TSP_NONCE", HexEncode(FCMS.Signatures(contador).Timestamps(ind).Info.Nonce))
                    atributos.Add("TSP_RESPONSE_NONCE", HexEncode(FCMS.Signatures(contador).Timestamps(ind).Info.ResponseNonce))
                    atributos.Add("TSP_TIMESTAMP_TYPE", RetornaTipoTimeStamp(FCMS.Signatures(contador).Timestamps(ind).TimestampType))

                    atributos.Add("TSP_CERTIFICADOB64", System.Convert.ToBase64String(FCMS.Signatures(contador).Timestamps(ind).Certificates.Certificates(0).CertificateBinary))

                    objSaida.InserirSUBTAG2("CARIMBO_TEMPO_ASSINATURA", "CARIMBO_TEMPO_ASSINATURA_DADO", descricaoAssinatura, atributos)


                Next
                atributos.Clear()

                descricaoAssinatura = ""


                ' An empty CAdES element is added first, so the three attribute groups below can
                ' be nested under it.
                objSaida.InserirSUBTAG2("CERTIFICADOS_SIGNER_DADO", "CAdES", descricaoAssinatura, atributos)

                atributos.Clear()

                'Dados da assinatura
                atributos.Add("Incluir", IIf(FCMS.Signatures(contador).SignaturePolicy.Included, "SIM", "NÃO"))
                atributos.Add("Assinar", IIf(FCMS.Signatures(contador).SignaturePolicy.Signed, "SIM", "NÃO"))
                If FCMS.Signatures(contador).SignaturePolicy.Included Then
                    atributos.Add("OID", OIDToStr(FCMS.Signatures(contador).SignaturePolicy.PolicyIdentifier))
                Else
                    atributos.Add("OID", "")
                End If

                objSaida.InserirSUBTAG2("CAdES", "SignaturePolicyIdentifier", "", atributos)
                atributos.Clear()

                'Dados da CommitmentTypeIndication
                atributos.Add("Incluir", IIf(FCMS.Signatures(contador).CommitmentTypeIndication.Included, "SIM", "NÃO"))
                atributos.Add("Assinar", IIf(FCMS.Signatures(contador).CommitmentTypeIndication.Signed, "SIM", "NÃO"))
                If FCMS.Signatures(contador).CommitmentTypeIndication.Included Then
                    ' Only the first commitment identifier is reported.
                    atributos.Add("OID", OIDToStr(FCMS.Signatures(contador).CommitmentTypeIndication.CustomIdentifiers(0)))
                Else
                    atributos.Add("OID", "")
                End If
                objSaida.InserirSUBTAG2("CAdES", "CommitmentTypeIndication", "", atributos)
                atributos.Clear()


                'Dados do SignerLocation
                atributos.Add("Incluir", IIf(FCMS.Signatures(contador).SignerLocation.Included, "SIM", "NÃO"))
                atributos.Add("Assinar", IIf(FCMS.Signatures(contador).SignerLocation.Signed, "SIM", "NÃO"))
                If FCMS.Signatures(contador).SignerLocation.Included Then
                    atributos.Add("PAIS", FCMS.Signatures(contador).SignerLocation.CountryName.Value)
                    atributos.Add("LOCALIDADE", FCMS.Signatures(contador).SignerLocation.LocalityName.Value)
                Else
                    atributos.Add("PAIS", "")
                    atributos.Add("LOCALIDADE", "")
                End If
                objSaida.InserirSUBTAG2("CAdES", "SignerLocation", "", atributos)

                ' The signer certificate copy is released for each signature. If the loop is left
                ' early, the Finally releases the copy still held.
                LiberarZerar(oCert)

            Next
            FCMS.Close()


        Catch ex As PRIRAVIK.QSException
            EscreveLOG(ex.CodErro, ex.MsgErro, ex)

            Throw ex

        Catch Ex As Exception
            EscreveLOG(CodErroGenerico, MsgErroGenerico, Ex)
            Throw Ex
        Finally

            LiberarZerar(atributos)
            LiberarZerar(FCMS)
            LiberarZerar(oCert)
            LiberarZerar(priraVik)

        End Try
    End Sub

    ''' <summary>
    ''' Reorders FCMS's certificates using their sizes. Copies are sorted smallest first, then taken
    ''' alternately from the small and large ends, and each is inserted at the first position whose
    ''' neighbours differ from it in size. For sizes 100, 200 and 300 the picks are 100, 300, 200,
    ''' giving the order 200, 300, 100. The package's list is then replaced by these copies.
    ''' </summary>
    Public Sub SortCertificados(ByRef FCMS As SBCMS.TElSignedCMSMessage)
        Try
            Dim FoundCert As New Collections.ArrayList

            Dim i As Integer
            For i = 0 To FCMS.Certificates.Count - 1
                Dim Cert As New SBX509.TElX509Certificate
                FCMS.Certificates.Certificates(i).Clone(Cert, True)
                FoundCert.Add(Cert)
            Next

            Dim cc As New CertSizeComparer
            FoundCert.Sort(cc)

            Dim Index As Integer = 0
            Dim Increasing As Boolean = True
            Dim NewList As New Collections.ArrayList

            While FoundCert.Count > 0
                ' Alternates between the smallest and the largest remaining copy.
                Dim ind As Integer = IIf(Increasing, 0, FoundCert.Count - 1)

                Dim C1 As SBX509.TElX509Certificate, C2 As SBX509.TElX509Certificate

                C1 = FoundCert.Item(ind)
                Dim Found As Boolean = False
                For Index = 0 To NewList.Count - 1
                    C2 = Nothing
                    Dim C3 As SBX509.TElX509Certificate = NewList.Item(Index)
                    If Index > 0 Then
                        C2 = NewList.Item(Index - 1)
                    End If

                    Dim Before As Boolean = (C2 Is Nothing OrElse C2.CertificateSize <> C1.CertificateSize)
                    Dim After As Boolean = (C3 Is Nothing OrElse C3.CertificateSize <> C1.CertificateSize)

                    If Before AndAlso After Then
                        NewList.Insert(Index, C1)
                        Found = True
                        Exit For
                    End If
                Next

                If Not Found Then
                    NewList.Add(C1)
                End If

                FoundCert.RemoveAt(ind)
                Increasing = Not Increasing
            End While

            ' Afterwards the package holds only the clones made above.
            FCMS.Certificates.Clear()
            For Index = 0 To NewList.Count - 1
                FCMS.Certificates.Add(NewList.Item(Index), False)
            Next

        Catch Ex As Exception
            EscreveLOG(CodErroGenerico, MsgErroGenerico, Ex)
            Throw Ex
        End Try

    End Sub

    ''' <summary>
    ''' Orders certificates by CertificateSize, smallest first. The result is the size difference,
    ''' so 300 against 100 gives 200, meaning "greater".
    ''' </summary>
    Public Class CertSizeComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            ' Vê se x é menor, maior, ou igual a y.
            Dim C1 As SBX509.TElX509Certificate = x
            Dim C2 As SBX509.TElX509Certificate = y
            Return C1.CertificateSize - C2.CertificateSize
        End Function
    End Class
    ''' <summary>
    ''' String-to-string dictionary used to pass XML attribute names and values, as
    ''' InsereTAGcomAtributo receives them.
    ''' </summary>
    Public Class qsAtributos
        Inherits Dictionary(Of String, String)

    End Class

    ''' <summary>
    ''' A record of string values that also holds its own attributes and a list of child records;
    ''' Dispose empties both collections.
    ''' </summary>
    Public Class qsRegistros
        Inherits Dictionary(Of String, String)
        Implements IDisposable

        Public atributos As New qsAtributos
        Public subRegistros As New Collections.ArrayList


        Sub Dispose() Implements IDisposable.Dispose
            Try

                atributos.Clear()

                subRegistros.Clear()


            Catch ex As Exception
                'nada a fazer
            Finally
                LiberarZerar(atributos)
                LiberarZerar(subRegistros)
            End Try
        End Sub

    End Class
    ''' <summary>
    ''' Byte-array overload. It copies the bytes into a new MemoryStream, which is left positioned
    ''' after its last byte. Any failure, including a Nothing array, raises ERRO_PKCS7INAVALIDO.
    ''' </summary>
    Public Function RetornaStreamCMS(ByVal AssinaturaCMS As Byte()) As System.IO.Stream
        Dim tempStream As System.IO.Stream = Nothing
        Try

            Dim CMSstream = New IO.MemoryStream

            CMSstream.Write(AssinaturaCMS, 0, AssinaturaCMS.Length)

            tempStream = CMSstream
            Log.TRACE("RetornaStreamCMS - ")

            Log.TRACE("RetornaStreamCMS - CMSstream.Length = " & Str(tempStream.Length))
            Log.TRACEcomSAIDA(Nothing, AssinaturaCMS, "ASSINADO")

        Catch Ex As Exception
            Throw New PRIRAVIK.QSException(ERRO_PKCS7INAVALIDO, ERRO_PKCS7INAVALIDO_MSG)

        End Try

        Return tempStream
    End Function

    ''' <summary>
    ''' A chain counts as complete when it is non-empty and its last certificate is self-signed; an
    ''' empty chain is never complete.
    ''' </summary>
    Public Function QSChainComplete(ByVal chain As SBX509.TElX509CertificateChain) As Boolean
        Return ((chain.Count > 0) AndAlso chain.Certificates(chain.Count - 1).SelfSigned)
    End Function

    ''' <summary>
    ''' Builds a chain upward from the certificate at ChainIndex. At each step it looks for a
    ''' certificate whose subject key identifier equals the current one's authority key identifier,
    ''' with the validity-period and validation-time lookup options set. It stops when no issuer is
    ''' found, or when the one found is already in the chain. A self-signed root finds itself, so
    ''' the walk ends there.
    ''' </summary>
    Public Function QSBuildChain(ByVal SystemStore As SBWinCertStorage.TElWinCertStorage, ByVal ChainIndex As Integer) As SBX509.TElX509CertificateChain
        Dim chain As New SBX509.TElX509CertificateChain

        Dim Cert As SBX509.TElX509Certificate = SystemStore.Certificates(ChainIndex)
        If Cert Is Nothing Then
            Return chain
        End If

        Dim List As New Collections.ArrayList
        Try
            Dim CertPrev As SBX509.TElX509Certificate = Cert

            ' A failed Add is only traced, and the walk continues.
            If Not chain.Add(Cert) Then
                Log.TRACE("***ERRO*** ao incluir no chain")


            End If

            List.Add(Cert)

            Dim qslookup As New SBCustomCertStorage.TElCertificateLookup
            qslookup.SubjectKeyIdentifier = Cert.Extensions.AuthorityKeyIdentifier.KeyIdentifier
            qslookup.Criteria = SBCustomCertStorage.TSBLookupCriteria.crSubjectKeyIdentifier
            qslookup.Options = SBCustomCertStorage.TSBLookupOption.loCheckValidityPeriod Or SBCustomCertStorage.TSBLookupOption.loCheckValidationTime

            Dim ind As Integer = SystemStore.FindFirst(qslookup)
            While ind <> -1
                Cert = SystemStore.Certificates(ind)
                ' Finding a certificate that is already in the list ends the walk, so a root whose
                ' authority and subject key identifiers match cannot loop forever.
                If List.IndexOf(Cert) >= 0 Then
                    Return chain
                End If

                If Not Cert Is CertPrev Then
                    If Not chain.Add(Cert) Then
                        Log.TRACE("***ERRO*** ao incluir no chain")


                    End If
                    List.Add(Cert)

                End If
                CertPrev = Cert

                qslookup.SubjectKeyIdentifier = Cert.Extensions.AuthorityKeyIdentifier.KeyIdentifier

                ind = SystemStore.FindFirst(qslookup)
            End While
            Return chain
        Finally
            List.Clear()
            List = Nothing

        End Try
    End Function
    ''' <summary>
    ''' Same walk as the store overload, over any certificate storage.
    ''' RetornaCertificadoROOTdoAssinador uses it with the certificates carried in a CMS package.
    ''' </summary>
    Public Function QSBuildChain(ByVal Certificates As SBCustomCertStorage.TElCustomCertStorage, ByVal ChainIndex As Integer) As SBX509.TElX509CertificateChain
        Dim chain As New SBX509.TElX509CertificateChain


        Dim Cert As SBX509.TElX509Certificate = Certificates.Certificates(ChainIndex)
        If Cert Is Nothing Then
            Return chain
        End If

        Dim List As New Collections.ArrayList
        Try
            Dim CertPrev As SBX509.TElX509Certificate = Cert

            If Not chain.Add(Cert) Then
                Log.TRACE("***ERRO*** ao incluir no chain")

            End If

            List.Add(Cert)

            Dim qslookup As New SBCustomCertStorage.TElCertificateLookup
            qslookup.SubjectKeyIdentifier = Cert.Extensions.AuthorityKeyIdentifier.KeyIdentifier
            qslookup.Criteria = SBCustomCertStorage.TSBLookupCriteria.crSubjectKeyIdentifier
            qslookup.Options = SBCustomCertStorage.TSBLookupOption.loCheckValidityPeriod Or SBCustomCertStorage.TSBLookupOption.loCheckValidationTime

            Dim ind As Integer = Certificates.FindFirst(qslookup)
            While ind <> -1
                Cert = Certificates.Certificates(ind)
                If List.IndexOf(Cert) >= 0 Then
                    Return chain
                End If

                If Not Cert Is CertPrev Then
                    If Not chain.Add(Cert) Then
                        Log.TRACE("***ERRO*** ao incluir no chain")

                    End If
                    List.Add(Cert)

                End If
                CertPrev = Cert

                qslookup.SubjectKeyIdentifier = Cert.Extensions.AuthorityKeyIdentifier.KeyIdentifier

                ind = Certificates.FindFirst(qslookup)
            End While
            Return chain
        Finally
            List.Clear()
            List = Nothing

        End Try
    End Function
    ''' <summary>
    ''' Merges several signed packages into a new file. The first path is the main package; from
    ''' every later path its first signature and all its certificates are copied into the main one.
    ''' Each package is loaded through ValidarCMS. The result is saved to
    ''' caminhoCompletoPacoteAcumulado, and errors are traced and rethrown.
    ''' </summary>
    Public Sub AcumularPacoteAssinadoGERAL(ByVal listaCaminhoCompletoPacoteAssinado As Generic.List(Of String), ByVal caminhoCompletoPacoteAcumulado As String)


        Try
            SetarLicencaELDOS()
            'PARA ACUMULAR: PEGO O PRIMEIRO CMS E INCLUO COMO OBJETO ASN NOS DEMAIS PACOTES NAS ASSINATURAS.
            '               NAO DA PARA ACUMULAR MUITO ------> SO FUNCIONA PARA UM.

            Dim fileStreamPacoteAssinado As New System.IO.FileStream(listaCaminhoCompletoPacoteAssinado.Item(0), IO.FileMode.Open, IO.FileAccess.Read)
            Dim SignedCmsPacoteAssinadoPrincipal As New SBCMS.TElSignedCMSMessage

            Dim priraVik As New PRIRAVIK.clsPRIRAVIK


            priraVik.ValidarCMS(fileStreamPacoteAssinado, SignedCmsPacoteAssinadoPrincipal)

            Dim contadorSignerInfo As Integer
            Dim contadorPacote As Integer
            For contadorPacote = 1 To listaCaminhoCompletoPacoteAssinado.Count - 1
                ' PARA CADA PACOTE vou ler seu certificado do assinador e cadesT e adicionar no signedCMSMESSAGE principal.

                Log.TRACE("Helena - lendo arquivo " & contadorPacote.ToString & "-" & listaCaminhoCompletoPacoteAssinado.Item(contadorPacote).ToString)

                Dim fileStreamPacoteSecundario As New System.IO.FileStream(listaCaminhoCompletoPacoteAssinado.Item(contadorPacote), IO.FileMode.Open, IO.FileAccess.Read)
                Dim SignedCmsPacoteAssinadoSecundario As New SBCMS.TElSignedCMSMessage


                priraVik.ValidarCMS(fileStreamPacoteSecundario, SignedCmsPacoteAssinadoSecundario)

                ' AddSignature returns the index of a new empty signature, which Assign fills from
                ' the secondary package's first signature. Other signatures in that package are
                ' not copied.
                contadorSignerInfo = SignedCmsPacoteAssinadoPrincipal.AddSignature()
                Log.TRACE("Helena - indexador " & contadorSignerInfo.ToString)

                SignedCmsPacoteAssinadoPrincipal.Signatures(contadorSignerInfo).Assign(SignedCmsPacoteAssinadoSecundario.Signatures(0))
                'incluir os certificados caso nao esteja
                Dim contador As Integer

                For contador = 0 To SignedCmsPacoteAssinadoSecundario.Certificates.Count - 1
                    Log.TRACE("Helena - adiciona certificado " & contador.ToString)
                    SignedCmsPacoteAssinadoPrincipal.Certificates.Add(SignedCmsPacoteAssinadoSecundario.Certificates.Certificates(contador), True)
                Next
                fileStreamPacoteSecundario.Close()


            Next

            ' FileMode.Create replaces any file that already exists at the output path.
            Dim fileStreamPacoteAcumulado As New System.IO.FileStream(caminhoCompletoPacoteAcumulado, IO.FileMode.Create)
            SignedCmsPacoteAssinadoPrincipal.Save(fileStreamPacoteAcumulado)

            SignedCmsPacoteAssinadoPrincipal.Close()
            fileStreamPacoteAcumulado.Close()
            fileStreamPacoteAssinado.Close()

            SignedCmsPacoteAssinadoPrincipal = Nothing
            fileStreamPacoteAcumulado = Nothing


        Catch ex As Exception
            Log.TRACE("Helena -  " & ex.Message)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' The original file is read whole into memory. The output path is created or replaced. Both
    ''' streams are closed in Finally, even when saving fails.
    ''' </summary>
    Public Sub AtualizarPacoteParaAtachedGERAL(ByVal caminhoCompletoPacoteAssinadoDetached As String, ByVal caminhoCompletoPacoteAssinadoAtached As String, _
                                           ByVal caminhoCompletoTextoOriginal As String)
        ' ABRE PACOTE ASSINADO.
        ' COLOCA CONTEUDO DO ARQUIVO ORIGINAL
        ' DECLARA COMO ATACHED.
        Geral.SetarLicencaELDOS()
        Dim fileStreamPacoteAssinadoDetached As New System.IO.FileStream(caminhoCompletoPacoteAssinadoDetached, IO.FileMode.Open, IO.FileAccess.Read)
        Dim SignedCmsPacoteAssinadoPrincipal As New SBCMS.TElSignedCMSMessage

        Dim priraVik As New PRIRAVIK.clsPRIRAVIK
        priraVik.ValidarCMS(fileStreamPacoteAssinadoDetached, SignedCmsPacoteAssinadoPrincipal)

        Dim arrayByteTextoOriginal() As Byte = System.IO.File.ReadAllBytes(caminhoCompletoTextoOriginal)
        SignedCmsPacoteAssinadoPrincipal.Content.Init(arrayByteTextoOriginal, 0, arrayByteTextoOriginal.Length)
        SignedCmsPacoteAssinadoPrincipal.Detached = False

        ' SALVA COMO NOVO PACOTE
        Dim fileStreamPacoteAssinadoAtached As New System.IO.FileStream(caminhoCompletoPacoteAssinadoAtached, IO.FileMode.Create)
        Try
            SignedCmsPacoteAssinadoPrincipal.Save(fileStreamPacoteAssinadoAtached)
            SignedCmsPacoteAssinadoPrincipal.Close()
        Finally
            fileStreamPacoteAssinadoAtached.Close()
            fileStreamPacoteAssinadoDetached.Close()
        End Try
        SignedCmsPacoteAssinadoPrincipal = Nothing

    End Sub

    ''' <summary>
    ''' A named form field for CustomWebRequest: either a plain value or a file, where a file field
    ''' also carries the file name sent in its part header. The two-argument constructor creates a
    ''' plain Parameter.
    ''' </summary>
    Public Class ParamsStruct

        Private _Name As String = String.Empty
        Private _Type As ParamType = ParamType.Parameter
        Private _FileName As String = String.Empty
        Private _Value As Object

        Public Enum ParamType As Integer
            File = 0
            Parameter = 1
        End Enum

        Public Sub New(ByVal name As String, ByVal value As Object)
            _Name = name
            _Value = value
        End Sub

        Public Sub New(ByVal name As String, ByVal value As Object, ByVal type As ParamType, ByVal fileName As String)
            _Name = name
            _Value = value
            _Type = type
            _FileName = fileName
        End Sub

        ''' <summary>
        ''' Only the last path segment is sent, so "C:\dados\a.txt" gives "a.txt".
        ''' </summary>
        Public Function GetOnlyFileName() As String
            Return System.IO.Path.GetFileName(_FileName)
        End Function

        Public ReadOnly Property FileName() As String
            Get
                Return _FileName
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        ''' <summary>
        ''' The text sent in the body. For a file field whose value is a Stream, it is read to the
        ''' end with a StreamReader (UTF-8 by default), which consumes the stream, so a second read
        ''' gives "". Other values are converted with CStr.
        ''' </summary>
        Public ReadOnly Property StringValue() As String
            Get
                Select Case _Type
                    Case ParamType.File
                        Dim objStream As System.IO.Stream = TryCast(_Value, System.IO.Stream)
                        If objStream Is Nothing Then
                            Return CStr(_Value)
                        Else
                            Return New System.IO.StreamReader(objStream).ReadToEnd()
                        End If
                    Case ParamType.Parameter
                        Return CStr(_Value)
                    Case Else
                        Return _Value.ToString()
                End Select
            End Get
        End Property

        Public ReadOnly Property Type() As ParamType
            Get
                Return _Type
            End Get
        End Property

        Public ReadOnly Property Value() As Object
            Get
                Return _Value
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Certificate policy that accepts a server certificate only when the reported problem code is
    ''' 0.
    ''' </summary>
    Public Class TrustAllCertificatePolicy
        Implements System.Net.ICertificatePolicy

        Public Function CheckValidationResult(ByVal srvPoint As System.Net.ServicePoint, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal request As System.Net.WebRequest, ByVal certificateProblem As Integer) As Boolean Implements System.Net.ICertificatePolicy.CheckValidationResult
            Return certificateProblem = 0
        End Function
    End Class

    ''' <summary>
    ''' Sends ParamsCollection's ParamsStruct items to URL as a multipart/form-data POST and keeps
    ''' the response. PostData must run before ResponseStream or ResponseString is read. Dispose, or
    ''' finalisation, closes the response.
    ''' </summary>
    Public Class CustomWebRequest
        Implements IDisposable

        ''' <summary>
        ''' Sent as the Accept header value.
        ''' </summary>
        Private _Accept As String = "iso-8859-1"
        ''' <summary>
        ''' Boundary that separates the parts; PostData adds it to the content type, and GetPostData
        ''' writes it between the parts.
        ''' </summary>
        Private _Boundary As String = "AaB03x"
        Private _ContentType As String = "multipart/form-data;"
        Private _Method As String = "POST"
        Private _ParamsCollection As New Collections.ArrayList
        Private _URL As String = String.Empty
        Protected _myHttpWebResponse As System.Net.HttpWebResponse
        Private _ResponseStream As System.IO.Stream

        Public Sub New(ByVal URL As String)
            _URL = URL
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not _myHttpWebResponse Is Nothing Then
                _myHttpWebResponse.Close()
                _myHttpWebResponse = Nothing
            End If
        End Sub

        Protected Overrides Sub Finalize()
            Try
                Dispose()
            Finally
                MyBase.Finalize()
            End Try
        End Sub

        ''' <summary>
        ''' Builds the body as lines joined with CRLF. Each field opens with "--" plus the boundary,
        ''' then its headers, an empty line and its value; a final boundary line ends with "--". The
        ''' array has Count*5+1 slots, while a file field uses five lines and a plain field four.
        ''' For two plain fields, 9 of 11 slots are filled and the two unused ones add trailing
        ''' empty lines.
        ''' </summary>
        Private Function GetPostData() As String
            Dim strBoundary As String = "--" & _Boundary
            Dim linhas(_ParamsCollection.Count * 5) As String
            Dim posicao As Integer = 0
            Dim objParam As ParamsStruct

            For Each objParam In _ParamsCollection
                linhas(posicao) = strBoundary
                posicao += 1
                Select Case objParam.Type
                    Case ParamsStruct.ParamType.File
                        ' File parts always declare "Content-Type: text/plain", whatever the file
                        ' holds.
                        linhas(posicao) = "Content-Disposition: file; name=""" & objParam.Name & """; filename=""" & objParam.GetOnlyFileName() & """"
                        posicao += 1
                        linhas(posicao) = "Content-Type: text/plain"
                        posicao += 1
                        linhas(posicao) = ""
                        posicao += 1
                        linhas(posicao) = objParam.StringValue
                        posicao += 1
                    Case Else
                        linhas(posicao) = "Content-Disposition: form-data; name=""" & objParam.Name & """"
                        posicao += 1
                        linhas(posicao) = ""
                        posicao += 1
                        linhas(posicao) = objParam.StringValue
                        posicao += 1
                End Select
            Next

            linhas(posicao) = strBoundary & "--"
            posicao += 1
            Return String.Join(vbCrLf, linhas)
        End Function

        Public Sub PostData()
            ' This sets the callback for the whole process, so every later TLS connection uses
            ' RemoteCertificateValidation, not only this request.
            System.Net.ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf Geral.RemoteCertificateValidation)
            Dim objUri As New Uri(_URL)
            Dim objEncoding As New System.Text.ASCIIEncoding
            Dim strDados As String = GetPostData()
            ' ASCIIEncoding replaces every character outside 7-bit ASCII with "?", so non-ASCII
            ' field values are not sent as written.
            Dim bytDados As Byte() = objEncoding.GetBytes(strDados)
            Dim objRequest As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(objUri), System.Net.HttpWebRequest)
            objRequest.Method = _Method
            objRequest.AllowWriteStreamBuffering = True
            Dim strContentType As String = _ContentType
            ' With the default values the header becomes "multipart/form-data;boundary=AaB03x". An
            ' empty Boundary leaves only the stored content type.
            If _Boundary.Length > 0 Then
                strContentType = strContentType & "boundary=" & _Boundary
            End If
            objRequest.ContentType = strContentType
            objRequest.Accept = _Accept
            ' ContentLength must equal the number of bytes written below, which is why it is taken
            ' from the encoded array.
            objRequest.ContentLength = bytDados.Length
            Dim objRequestStream As System.IO.Stream = objRequest.GetRequestStream()
            objRequestStream.Write(bytDados, 0, bytDados.Length)
            objRequestStream.Close()
            ' GetResponse throws a WebException for HTTP error statuses, in which case no response
            ' is stored.
            _myHttpWebResponse = CType(objRequest.GetResponse(), System.Net.HttpWebResponse)
            _ResponseStream = _myHttpWebResponse.GetResponseStream()
        End Sub

        Public Property Accept() As String
            Get
                Return _Accept
            End Get
            Set(ByVal value As String)
                _Accept = value
            End Set
        End Property

        Public Property Boundary() As String
            Get
                Return _Boundary
            End Get
            Set(ByVal value As String)
                _Boundary = value
            End Set
        End Property

        Public Property ContentType() As String
            Get
                Return _ContentType
            End Get
            Set(ByVal value As String)
                _ContentType = value
            End Set
        End Property

        Public Property Method() As String
            Get
                Return _Method
            End Get
            Set(ByVal value As String)
                _Method = value
            End Set
        End Property

        ''' <summary>
        ''' Holds ParamsStruct items. GetPostData casts each element to ParamsStruct, so any other
        ''' type fails there.
        ''' </summary>
        Public Property ParamsCollection() As Collections.ArrayList
            Get
                Return _ParamsCollection
            End Get
            Set(ByVal value As Collections.ArrayList)
                _ParamsCollection = value
            End Set
        End Property

        Public ReadOnly Property ResponseStream() As System.IO.Stream
            Get
                Return _ResponseStream
            End Get
        End Property

        ''' <summary>
        ''' Reads the response in 256-character chunks and then closes the reader, which also closes
        ''' the response stream. The property can therefore be read only once after PostData. Each
        ''' chunk also writes the text so far to the console.
        ''' </summary>
        Public ReadOnly Property ResponseString() As String
            Get
                Dim strResposta As String = ""
                Dim objReader As New System.IO.StreamReader(_ResponseStream)
                Dim buffer(255) As Char
                Dim qtdLida As Integer = objReader.Read(buffer, 0, 256)
                While qtdLida > 0
                    strResposta &= New String(buffer, 0, qtdLida)
                    Console.WriteLine(strResposta)
                    qtdLida = objReader.Read(buffer, 0, 256)
                End While
                objReader.Close()
                Return strResposta
            End Get
        End Property

        Public ReadOnly Property URL() As String
            Get
                Return _URL
            End Get
        End Property

        ''' <summary>
        ''' Same chunked copy as the module-level CopyStreamContents, with the same checks, and
        ''' without rewinding either stream.
        ''' </summary>
        Public Sub CopyStreamContents(ByVal objInput As System.IO.Stream, ByVal objOutput As System.IO.Stream)
            If objInput Is Nothing Then Throw New ArgumentNullException("input")
            If objOutput Is Nothing Then Throw New ArgumentNullException("output")
            If objInput.CanRead = False Then Throw New ArgumentException("Input stream must support CanRead")
            If objOutput.CanWrite = False Then Throw New ArgumentException("Output stream must support CanWrite")

            If objInput.CanSeek AndAlso objInput.Length = 0 Then Exit Sub

            Dim objBuffer(1023) As Byte

            Dim objBytesRead As Integer = objBuffer.Length

            Do Until objBytesRead = 0

                objBytesRead = objInput.Read(objBuffer, 0, objBytesRead)

                If objBytesRead = 0 Then

                    Exit Do

                End If

                objOutput.Write(objBuffer, 0, objBytesRead)
            Loop
        End Sub

        ''' <summary>
        ''' Returns the input's bytes from its current position to the end.
        ''' </summary>
        Public Function GetStreamAsByteArray(ByVal stream As System.IO.Stream) As Byte()
            Dim memoryStream As New System.IO.MemoryStream
            CopyStreamContents(stream, memoryStream)
            Return memoryStream.ToArray()
        End Function
    End Class
End Module
