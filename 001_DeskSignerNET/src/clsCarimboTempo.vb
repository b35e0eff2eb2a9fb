' Requests, embeds and inspects time-stamp tokens for a COM-visible component, using the SB*
' time-stamp classes. InserirCarimboTempo reads XML parameters and picks one of three transports:
' the multipart QSTSPClient, the generic HTTP TSP client, or QSTSPClientNCHIPER. PRIRAVIK then
' adds the token to a Base64 CMS signature, and the result is returned inside an output XML.
' GerarCarimboTempo sends a hash over the generic or QSTSPClientNCHIPER transport and returns the
' raw token, while ConsultarCarimboTempo parses a token and reports its fields. Each public method
' sets the library TSP licence before any other work, and the XML-returning methods turn errors
' into error XML instead of throwing.
Option Strict Off
Option Explicit On
Imports System
Imports System.Runtime.InteropServices
Imports SBPDF
Imports SBRadUtils
Imports System.IO
Imports System.Collections.Generic
Imports SBStrUtils
Imports SBBinStorage
Imports SBX509
Imports SBCustomCertStorage
Imports SBPKCS9
Imports SBUtils
Imports SBConstants
Imports SBCMS
Imports SBCryptoProv
Imports SBRandom
Imports SBMath
Imports SBPublicKeyCrypto
Imports SBHashFunction
Imports System.Text
Imports SBASN1
Imports SBASN1Tree
Imports SBTSPClient
Imports SBTSPCommon

''' <summary>
''' Classe de carimbo do tempo
''' </summary>
<ComClass(clsCarimboTempo.ClassId, clsCarimboTempo.InterfaceId, clsCarimboTempo.EventsId)>
Public Class clsCarimboTempo
    Implements IclsCarimboTempo
#Region "Constantes"
    ''' <summary>
    ''' The three GUIDs passed to ComClass give the COM class, interface and events identities, and
    ''' COM clients registered against them depend on these values staying fixed.
    ''' </summary>
    Public Const ClassId As String = "250a3757-b813-4fec-833b-a5de9eaa27b1"
    Public Const EventsId As String = "12f1a967-3b71-4257-a07d-7f5e04c1065e"
    Public Const InterfaceId As String = "8ee19a64-90ab-43d0-ad30-b4f46e3ee22b"
#End Region
    ''' <summary>
    ''' Licence key stored by the Autorizacao setter and checked by ValidarLicenca at the start of
    ''' InserirCarimboTempo; it stays Nothing until the setter is called.
    ''' </summary>
    Private m_Licenca As String
    ''' <summary>
    ''' Define a chave de autorização.
    ''' </summary>
    ''' <returns>String</returns>
    Property Autorizacao() As String
        Get

        End Get
        Set(ByVal value As String)
            m_Licenca = value
        End Set
    End Property
    ''' <summary>
    ''' Insere um novo carimbo de tempo KeyID junto a assinatura CMS.
    ''' </summary>
    ''' <param name="AssinaturaCMS">Assinatura digital no formato CMS em Base64.</param>
    ''' <param name="XMLParametros">&lt;XMLParam&gt; &lt;URL_CARIMBO_TEMPO&gt;URL_CARIMBO_TEMPO&lt;/URL_CARIMBO_TEMPO&gt; &lt;policyoid_CARIMBO_TEMPO&gt;policyoid_CARIMBO_TEMPO&lt;/policyoid_CARIMBO_TEMPO&gt; &lt;hashoid_CARIMBO_TEMPO&gt;hashoid_CARIMBO_TEMPO&lt;/hashoid_CARIMBO_TEMPO&gt; &lt;nametimestamp_HTTP_GENERICO&gt;nametimestamp_HTTP_GENERICO&lt;/nametimestamp_HTTP_GENERICO&gt; &lt;valuetimestamp_HTTP_GENERICO&gt;valuetimestamp_HTTP_GENERICO&lt;/valuetimestamp_HTTP_GENERICO&gt; &lt;/XMLParam&gt; 
    ''' Descrição das Tags : URL_CARIMBO_TEMPO =&gt; Endereço do servidor de carimbo de tempo (Obrigatório). policyoid_CARIMBO_TEMPO=&gt; Política de geração do carimbo de tempo. Este parametro é preenchidopelo servidor de carimbo quando solicitado.Utilizado para verificar com qual politica o o carimbo de tempo foi gerado (Opcional) . hashoid_CARIMBO_TEMPO =&gt; Algoritmo utilizado para gerar o Hash sobre o qual será feito o carimbo de tempo. Utilizado para GENERALIZED TIME e SHA512 (Opcional) . nametimestamp_HTTP_GENERICO =&gt; nome do atributo http para chamar as urls genericas valuetimestamp_HTTP_GENERICO=&gt; valor do atributo http para chamar as urls genericas</param>
    ''' <returns>String.  Retorno definido pela interface iclsCarimboTempo.</returns>
    Public Overloads Function InserirCarimboTempo(ByVal AssinaturaCMS As String, ByVal XMLParametros As String) As String Implements IclsCarimboTempo.InserirCarimboTempo
        ' These objects are declared before the Try so the Finally block can hand each one to
        ' LiberarZerar, whichever branch created it; objects that were never created are still
        ' Nothing when passed.
        Dim objPRIRAVIK As New PRIRAVIK.clsPRIRAVIK
        Dim stmAssinaturaCMS As Stream = Nothing
        Dim stmCMSCarimbo As New MemoryStream
        Dim objXMLParam As New clsXMLParam
        Dim objXMLSaida As New clsXMLSaida
        Dim CertificadoBase64 As String = Nothing
        Dim dicParameters As New Dictionary(Of String, String)
        Dim TSPClient As QSTSPClient = Nothing
        Dim HTTPTSPClient As SBHTTPTSPClient.TElHTTPTSPClient = Nothing
        Dim TSPParamNchiper As QSTSPClientNCHIPER = Nothing
        Dim FlsHTTPSClient As SBHTTPSClient.TElHTTPSClient = Nothing
        Dim fs As FileStream = Nothing
        Try
            ' Order matters here: the licence and the XML string are checked first, then the
            ' library licence is set, and the XML reader is initialised only after the string has
            ' been validated. Any failure surfaces as error XML from the catch blocks.
            Call ValidarLicenca(m_Licenca)
            Call ValidarXMLString(XMLParametros, "XMLParametros")
            Call SetarLicencaELDOS_TSP()
            Call objXMLParam.IniciaXMLReader(XMLParametros)
            Dim Param_URL_CARIMBO_TEMPO As String = String.Empty
            Dim Param_URL_CARIMBO_TEMPO_THALES_NCHIPER As String = String.Empty
            Dim Param_porta_CARIMBO_TEMPO_THALES_NCHIPER As Integer = 0
            Dim Param_policyoid_CARIMBO_TEMPO_THALES_NCHIPER As String = String.Empty
            Dim Param_hashoid_CARIMBO_TEMPO_THALES_NCHIPER As String = String.Empty
            Dim Param_policyoid_CARIMBO_TEMPO As String = String.Empty
            Dim Param_hashoid_CARIMBO_TEMPO As String = String.Empty
            ' Parameters are resolved on two levels. If reading URL_CARIMBO_TEMPO throws, the
            ' outer Catch switches to the QSTSPClientNCHIPER parameters, and only when that URL is
            ' also missing is a QSException raised. Optional policy and hash OIDs fall back to
            ' empty strings, and the port falls back to 0.
            Try
                Param_URL_CARIMBO_TEMPO = parametros.Param_URL_CARIMBO_TEMPO(objXMLParam)
                Try
                    Param_policyoid_CARIMBO_TEMPO = parametros.Param_policyoid_CARIMBO_TEMPO(objXMLParam)
                Catch ex As Exception
                    Param_policyoid_CARIMBO_TEMPO = ""
                End Try
                Try
                    Param_hashoid_CARIMBO_TEMPO = parametros.Param_hashoid_CARIMBO_TEMPO(objXMLParam)
                Catch ex As Exception
                    Param_hashoid_CARIMBO_TEMPO = ""
                End Try
            Catch ex As Exception
                Try
                    Param_URL_CARIMBO_TEMPO_THALES_NCHIPER = parametros.Param_URL_CARIMBO_TEMPO_THALES_NCHIPER(objXMLParam)
                Catch ex2 As Exception
                    ' Raised inside the outer Catch with no local handler, so it reaches the
                    ' method's QSException handler and comes back as error XML.
                    Throw New PRIRAVIK.QSException(ERRO_XMLPARAMETROS, ERRO_XMLPARAMETROS_MSG & " Parametro URL_CARIMBO_TEMPO ou m_URL_CARIMBO_TEMPO_THALES_NCHIPER nao encontrado")
                End Try
                Try
                    Param_porta_CARIMBO_TEMPO_THALES_NCHIPER = parametros.Param_porta_CARIMBO_TEMPO_THALES_NCHIPER(objXMLParam)
                Catch ex2 As Exception
                    Param_porta_CARIMBO_TEMPO_THALES_NCHIPER = 0
                End Try
                Try
                    Param_policyoid_CARIMBO_TEMPO_THALES_NCHIPER = parametros.Param_policyoid_CARIMBO_TEMPO_THALES_NCHIPER(objXMLParam)
                Catch ex2 As Exception
                    Param_policyoid_CARIMBO_TEMPO_THALES_NCHIPER = ""
                End Try
                Try
                    Param_hashoid_CARIMBO_TEMPO_THALES_NCHIPER = parametros.Param_hashoid_CARIMBO_TEMPO_THALES_NCHIPER(objXMLParam)
                Catch ex2 As Exception
                    Param_hashoid_CARIMBO_TEMPO_THALES_NCHIPER = ""
                End Try
            End Try
            '-----------------------------------------------------------------------
            Call parametros.Param_MULTIPART_CARIMBO_TEMPO_parametros(objXMLParam, dicParameters)
            ' The Base64 CMS input becomes a stream here. On success it is closed with the output
            ' stream before the XML is built, and both are passed to LiberarZerar in Finally in
            ' every case.
            stmAssinaturaCMS = RetornaStreamCMS(AssinaturaCMS)

            ' The certificate thumbprint from the XML is passed unchanged to whichever
            ' InserirCarimboTempoAssinatura call runs below.
            CertificadoBase64 = parametros.Param_THUMBPRINTCERT(objXMLParam)
            Dim RetArquivoSaida As String = Nothing
            ' Optional output path; when it is non-empty, the stamped CMS is also written to disk
            ' after the request.
            RetArquivoSaida = parametros.Param_ArquivoSaida(objXMLParam)
            ' Branches are tried in order and the first match wins: any multipart fields collected
            ' from the XML, then a non-empty generic URL, then a non-empty QSTSPClientNCHIPER URL.
            ' For example, an XML with both URL_CARIMBO_TEMPO and multipart fields uses
            ' QSTSPClient and never the generic HTTP client.
            If dicParameters.Count > 0 Then
                Log.TRACE("carimbo de tempo com multipart")
                ' QSTSPClient takes its URL from URL_CARIMBO_TEMPO and receives the collected
                ' name/value pairs through MultiPartPARAM.
                TSPClient = New QSTSPClient
                TSPClient.URL = Param_URL_CARIMBO_TEMPO
                TSPClient.MultiPartPARAM = dicParameters
                objPRIRAVIK.InserirCarimboTempoAssinatura(stmAssinaturaCMS, CertificadoBase64, TSPClient, stmCMSCarimbo)
            ElseIf Not IsNothing(Param_URL_CARIMBO_TEMPO) AndAlso Param_URL_CARIMBO_TEMPO.Length > 0 Then
                Log.TRACE("carimbo de tempo sem multipart generico")
                ' The HTTPS client carries the certificate-validation callback for the server
                ' connection. The handler is attached before the request and detached after a
                ' successful call; on failure, the client is still handed to LiberarZerar in
                ' Finally.
                FlsHTTPSClient = New SBHTTPSClient.TElHTTPSClient
                HTTPTSPClient = New SBHTTPTSPClient.TElHTTPTSPClient
                AddHandler FlsHTTPSClient.OnCertificateValidate, AddressOf OnCertificateValidate
                HTTPTSPClient.HTTPClient = FlsHTTPSClient
                HTTPTSPClient.URL = Param_URL_CARIMBO_TEMPO
                ' A policy OID is requested only when one was supplied; otherwise ReqPolicy keeps
                ' the client's default.
                If Param_policyoid_CARIMBO_TEMPO.Length > 0 Then
                    HTTPTSPClient.ReqPolicy = StrToOID(Param_policyoid_CARIMBO_TEMPO)
                End If
                Try
                    ' IIf is an ordinary function, so both arms are evaluated even when the OID
                    ' string is empty. Any exception from converting or looking up the OID is
                    ' caught, and SHA-256 is used instead.
                    HTTPTSPClient.HashAlgorithm = IIf(Param_hashoid_CARIMBO_TEMPO.Length > 0, SBConstants.GetHashAlgorithmByOID(SBStrUtils.StrToOID(Param_hashoid_CARIMBO_TEMPO)), SBConstants.SB_ALGORITHM_DGST_SHA256)
                Catch ex As Exception
                    HTTPTSPClient.HashAlgorithm = SBConstants.SB_ALGORITHM_DGST_SHA256
                End Try
                ' Asks the server to include its certificates in the token, which is where
                ' ConsultarCarimboTempoGeral later reads the signer details from.
                HTTPTSPClient.IncludeCertificates = True
                objPRIRAVIK.InserirCarimboTempoAssinatura(stmAssinaturaCMS, CertificadoBase64, HTTPTSPClient, stmCMSCarimbo)
                RemoveHandler FlsHTTPSClient.OnCertificateValidate, AddressOf OnCertificateValidate
            ElseIf Not IsNothing(Param_URL_CARIMBO_TEMPO_THALES_NCHIPER) AndAlso Param_URL_CARIMBO_TEMPO_THALES_NCHIPER.Length > 0 Then
                Log.TRACE("carimbo de tempo sem multipart thales nchiper")
                ' QSTSPClientNCHIPER receives the raw URL, port and OID strings as well as the
                ' converted ReqPolicy and HashAlgorithm; the port stays 0 when the parameter was
                ' missing.
                TSPParamNchiper = New QSTSPClientNCHIPER
                TSPParamNchiper.URL = Param_URL_CARIMBO_TEMPO_THALES_NCHIPER
                TSPParamNchiper.Porta = Param_porta_CARIMBO_TEMPO_THALES_NCHIPER
                TSPParamNchiper.PolicyOID = Param_policyoid_CARIMBO_TEMPO_THALES_NCHIPER
                TSPParamNchiper.HashOID = Param_hashoid_CARIMBO_TEMPO_THALES_NCHIPER
                If Param_policyoid_CARIMBO_TEMPO_THALES_NCHIPER.Length > 0 Then
                    TSPParamNchiper.ReqPolicy = StrToOID(Param_policyoid_CARIMBO_TEMPO_THALES_NCHIPER)
                End If
                ' The default here is SHA-1 rather than SHA-256. There is no local Catch, so a
                ' hash OID that cannot be converted ends the call through the outer handlers with
                ' error XML.
                TSPParamNchiper.HashAlgorithm = IIf(Param_hashoid_CARIMBO_TEMPO_THALES_NCHIPER.Length > 0, SBConstants.GetHashAlgorithmByOID(SBStrUtils.StrToOID(Param_hashoid_CARIMBO_TEMPO_THALES_NCHIPER)), SBConstants.SB_ALGORITHM_DGST_SHA1)
                TSPParamNchiper.IncludeCertificates = True
                objPRIRAVIK.InserirCarimboTempoAssinatura(stmAssinaturaCMS, CertificadoBase64, TSPParamNchiper, stmCMSCarimbo)
            Else
                ' Reached when URL_CARIMBO_TEMPO was read but is empty and no multipart fields
                ' exist, or when the fallback URL was read as an empty string.
                Throw New PRIRAVIK.QSException(ERRO_XMLPARAMETROS, ERRO_XMLPARAMETROS_MSG & " Parametro URL_CARIMBO_TEMPO ou m_URL_CARIMBO_TEMPO_THALES_NCHIPER nao encontrado")
            End If
            Dim bytCMSCarimbo As Byte() = Nothing
            ' MemoryStream.ToArray copies the whole buffer regardless of the stream position, so
            ' the complete stamped CMS is taken here.
            bytCMSCarimbo = stmCMSCarimbo.ToArray
            Dim Assinatura64 As String = Convert.ToBase64String(bytCMSCarimbo)
            If Not IsNothing(RetArquivoSaida) AndAlso RetArquivoSaida.Length > 0 Then
                Try
                    ' FileMode.Create overwrites an existing file. A write failure is logged and
                    ' returns error XML, so the caller never receives the stamped signature even
                    ' though the server call succeeded.
                    fs = New FileStream(RetArquivoSaida, FileMode.Create, FileAccess.ReadWrite)
                    fs.Write(bytCMSCarimbo, 0, bytCMSCarimbo.Length)
                    fs.Close()
                Catch ex As Exception
                    Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                    Return RetornaXMLErro(ex)
                End Try
            End If

            '-----------------------------------------------------------------------
            dicParameters.Clear()
            stmAssinaturaCMS.Close()
            stmCMSCarimbo.Close()
            Dim Retorno As String = Nothing
            ' The output XML gets the Base64 stamped CMS under the ASSINATURA tag, and
            ' RetornaXMLSaida fills Retorno through its argument.
            objXMLSaida.MontarInfo()
            objXMLSaida.InsereTAG("ASSINATURA", Assinatura64)
            Call objXMLSaida.RetornaXMLSaida(Retorno)
            Return Retorno
        Catch ex As PRIRAVIK.QSException
            Call Log.EscreveLOG(ex.CodErro, ex.MsgErro, ex)
            Return RetornaXMLErro(ex)
        Catch ex As Exception
            Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Return RetornaXMLErro(ex)
        Finally
            ' Runs on success and failure alike, so every object that may have been created
            ' reaches LiberarZerar, including those still set to Nothing.
            Call LiberarZerar(TSPClient)
            Call LiberarZerar(HTTPTSPClient)
            Call LiberarZerar(FlsHTTPSClient)
            Call LiberarZerar(objXMLSaida)
            Call LiberarZerar(objPRIRAVIK)
            Call LiberarZerar(stmAssinaturaCMS)
            Call LiberarZerar(stmCMSCarimbo)
            Call LiberarZerar(objXMLParam)
            Call LiberarZerar(objXMLSaida)
            Call LiberarZerar(dicParameters)
            Call LiberarZerar(fs)
            Call LiberarZerar(TSPParamNchiper)
        End Try
    End Function
    ''' <summary>
    ''' Verifica o carimbo de tempo.
    ''' </summary>
    ''' <param name="CarimboTempo">Carimbo de tempo em array de bytes</param>
    ''' <param name="XMLParametros"> &lt;XMLParam&gt; &lt;/XMLParam&gt; </param>
    ''' <returns>String.  Retorno definido pela interface iclsCarimboTempo.</returns>
    Public Overloads Function ConsultarCarimboTempo(ByVal CarimboTempo As Byte(), ByVal XMLParametros As String) As String Implements IclsCarimboTempo.ConsultarCarimboTempo
        ' The library licence is set, the token is parsed into objXMLSaida, and the serialised XML
        ' is returned. Errors are handled the same way as in InserirCarimboTempo.
        Dim objXMLSaida As New clsXMLSaida
        Try
            Call SetarLicencaELDOS_TSP()
            Call ConsultarCarimboTempoGeral(CarimboTempo, objXMLSaida)

            Dim RetornoXML As String = Nothing
            Call objXMLSaida.RetornaXMLSaida(RetornoXML)
            Return RetornoXML
        Catch ex As PRIRAVIK.QSException
            Call Log.EscreveLOG(ex.CodErro, ex.MsgErro, ex)
            Return RetornaXMLErro(ex)
        Catch ex As Exception
            Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Return RetornaXMLErro(ex)
        End Try
    End Function
    ''' <summary>
    ''' Verifica se o carimbo de tempo é válido (interno).
    ''' </summary>
    ''' <param name="CarimboTempo">Carimbo de tempo em arrary de bytes.</param>
    ''' <param name="objXMLSaida">outras informações</param>
    ''' <remarks>Gera um verificador se o carimbo é válido.</remarks>
    Private Sub ConsultarCarimboTempoGeral(ByVal CarimboTempo As Byte(), ByRef objXMLSaida As clsXMLSaida)
        Dim dicParameters As New Dictionary(Of String, String)
        Dim Certificado As String = ""
        Dim clientTspInfo As New SBTSPClient.TElClientTSPInfo
        ' ParseCMS returns 0 on success. Any other value is treated as an invalid token and raises
        ' a QSException, which the caller turns into error XML.
        If clientTspInfo.ParseCMS(CarimboTempo) = 0 Then
            dicParameters.Clear()
            Certificado = ""
            ' Binary fields are hex-encoded. TSP_DATA_HORA keeps the token time as parsed, while
            ' TSP_DATA_HORA_HLB holds the same instant passed through ToLocalTime for the
            ' machine's time zone.
            dicParameters.Add("TSP_HASH_ASSINADO", HexEncode(clientTspInfo.HashedData))
            dicParameters.Add("TSP_SERIAL", HexEncode(clientTspInfo.SerialNumber))
            dicParameters.Add("TSP_DATA_HORA", RetornaDATAFormatada(clientTspInfo.Time))
            dicParameters.Add("TSP_DATA_HORA_HLB", RetornaDATAFormatada(clientTspInfo.Time.ToLocalTime))
            ' The name, common name and Base64 certificate all come from the first certificate
            ' embedded in the token, so this step relies on the server having included at least
            ' one.
            dicParameters.Add("TSP_NAME", RetornaDN(clientTspInfo.Certificates.Certificates(0).SubjectRDN))
            dicParameters.Add("TSP_CN_NAME", clientTspInfo.Certificates.Certificates(0).SubjectName.CommonName)
            dicParameters.Add("TSP_ALGORITMO", GetAlgorithmNameByAlgorithm(clientTspInfo.HashAlgorithm))
            dicParameters.Add("TSP_NONCE", HexEncode(clientTspInfo.Nonce))
            dicParameters.Add("TSP_RESPONSE_NONCE", HexEncode(clientTspInfo.ResponseNonce))
            ' TSP_TIMESTAMP_TYPE is the literal "Generic" whichever server produced the token.
            dicParameters.Add("TSP_TIMESTAMP_TYPE", "Generic")
            dicParameters.Add("TSP_CERTIFICADOB64", Convert.ToBase64String(clientTspInfo.Certificates.Certificates(0).CertificateBinary))
        Else
            Throw New PRIRAVIK.QSException(ERRO_GENERICO, ERRO_GENERICO_MSG & " - carimbo de tempo invalido")
        End If
        objXMLSaida.MontarInfo()
        ' Certificado is still empty at this point, so the CARIMBO_TEMPO tag carries its data only
        ' through the dictionary entries.
        objXMLSaida.InserirTAG2("CARIMBO_TEMPO", Certificado, dicParameters)
    End Sub
    ''' <summary>
    ''' Gera um array de bytes de carimbo de tempo 
    ''' </summary>
    ''' <param name="Dados">Dados a ser carimbados</param>
    ''' <param name="XMLParametros"> &lt;XMLParam&gt; &lt;URL_CARIMBO_TEMPO&gt;URL_CARIMBO_TEMPO&lt;/URL_CARIMBO_TEMPO&gt; &lt;policyoid_CARIMBO_TEMPO&gt;policyoid_CARIMBO_TEMPO&lt;/policyoid_CARIMBO_TEMPO&gt; &lt;hashoid_CARIMBO_TEMPO&gt;hashoid_CARIMBO_TEMPO&lt;/hashoid_CARIMBO_TEMPO&gt; &lt;nametimestamp_HTTP_GENERICO&gt;nametimestamp_HTTP_GENERICO&lt;/nametimestamp_HTTP_GENERICO&gt; &lt;valuetimestamp_HTTP_GENERICO&gt;valuetimestamp_HTTP_GENERICO&lt;/valuetimestamp_HTTP_GENERICO&gt; &lt;/XMLParam&gt; 
    ''' Descrição das Tags : URL_CARIMBO_TEMPO =&gt; Endereço do servidor de carimbo de tempo (Obrigatório). policyoid_CARIMBO_TEMPO=&gt; Política de geração do carimbo de tempo. Este parametro é preenchidopelo servidor de carimbo quando solicitado.Utilizado para verificar com qual politica o o carimbo de tempo foi gerado (Opcional) . hashoid_CARIMBO_TEMPO =&gt; Algoritmo utilizado para gerar o Hash sobre o qual será feito o carimbo de tempo. Utilizado para GENERALIZED TIME e SHA512 (Opcional) . nametimestamp_HTTP_GENERICO =&gt; nome do atributo http para chamar as urls genericas valuetimestamp_HTTP_GENERICO=&gt; valor do atributo http para chamar as urls genericas</param>
    ''' <param name="Hash">Hash gerado para ser carimbado</param>
    ''' <returns>Returno no formato de array de bytes.</returns>
    Public Function GerarCarimboTempo(ByVal Dados As String, ByVal XMLParametros As String, Optional ByVal Hash As String = "") As Byte() Implements IclsCarimboTempo.GerarCarimboTempo
        ' The licence setup, XML validation and parameter resolution below sit outside any Try, so
        ' their failures reach the caller as exceptions. Failures in the request part instead
        ' return Nothing.
        Call SetarLicencaELDOS_TSP()
        Dim objXMLParam As New clsXMLParam: Call ValidarXMLString(XMLParametros, "XMLParametros") : objXMLParam.IniciaXMLReader(XMLParametros)
        Dim Param_URL_CARIMBO_TEMPO As String = String.Empty
        Dim Param_URL_CARIMBO_TEMPO_THALES_NCHIPER As String = String.Empty
        Dim Param_porta_CARIMBO_TEMPO_THALES_NCHIPER As Integer = 0
        Dim Param_policyoid_CARIMBO_TEMPO_THALES_NCHIPER As String = String.Empty
        Dim Param_hashoid_CARIMBO_TEMPO_THALES_NCHIPER As String = String.Empty
        Dim Param_policyoid_CARIMBO_TEMPO As String = String.Empty
        Dim Param_hashoid_CARIMBO_TEMPO As String = String.Empty
        Dim Param_THUMBPRINTCERT As String = String.Empty
        ' Uses the same fallback as InserirCarimboTempo, plus an optional THUMBPRINTCERT that is
        ' read only on the generic-URL path. There is no multipart branch here.
        Try
            Param_URL_CARIMBO_TEMPO = parametros.Param_URL_CARIMBO_TEMPO(objXMLParam)
            Try
                Param_policyoid_CARIMBO_TEMPO = parametros.Param_policyoid_CARIMBO_TEMPO(objXMLParam)
            Catch ex As Exception
                Param_policyoid_CARIMBO_TEMPO = ""
            End Try
            Try
                Param_hashoid_CARIMBO_TEMPO = parametros.Param_hashoid_CARIMBO_TEMPO(objXMLParam)
            Catch ex As Exception
                Param_hashoid_CARIMBO_TEMPO = ""
            End Try
            Try
                Param_THUMBPRINTCERT = parametros.Param_THUMBPRINTCERT(objXMLParam)
            Catch ex As Exception
                Param_THUMBPRINTCERT = ""
            End Try
        Catch ex As Exception
            Try
                Param_URL_CARIMBO_TEMPO_THALES_NCHIPER = parametros.Param_URL_CARIMBO_TEMPO_THALES_NCHIPER(objXMLParam)
            Catch ex2 As Exception
                Throw New PRIRAVIK.QSException(ERRO_XMLPARAMETROS, ERRO_XMLPARAMETROS_MSG & " Parametro URL_CARIMBO_TEMPO ou m_URL_CARIMBO_TEMPO_THALES_NCHIPER nao encontrado")
            End Try
            Try
                Param_porta_CARIMBO_TEMPO_THALES_NCHIPER = parametros.Param_porta_CARIMBO_TEMPO_THALES_NCHIPER(objXMLParam)
            Catch ex2 As Exception
                Param_porta_CARIMBO_TEMPO_THALES_NCHIPER = 0
            End Try
            Try
                Param_policyoid_CARIMBO_TEMPO_THALES_NCHIPER = parametros.Param_policyoid_CARIMBO_TEMPO_THALES_NCHIPER(objXMLParam)
            Catch ex2 As Exception
                Param_policyoid_CARIMBO_TEMPO_THALES_NCHIPER = ""
            End Try
            Try
                Param_hashoid_CARIMBO_TEMPO_THALES_NCHIPER = parametros.Param_hashoid_CARIMBO_TEMPO_THALES_NCHIPER(objXMLParam)
            Catch ex2 As Exception
                Param_hashoid_CARIMBO_TEMPO_THALES_NCHIPER = ""
            End Try
        End Try
        '-----------------------------------------------------------------------
        Dim TSPToken As Byte() = Nothing
        Dim serResult As Integer = 0
        Dim failureInfo As Integer = 0
        Dim FlsHTTPSClient As SBHTTPSClient.TElHTTPSClient = Nothing
        Dim HTTPTSPClient As SBHTTPTSPClient.TElHTTPTSPClient = Nothing
        Dim TSPParamNchiper As QSTSPClientNCHIPER = Nothing
        Try
            ' Only two transports exist here: the generic HTTP TSP client when URL_CARIMBO_TEMPO
            ' is non-empty, otherwise QSTSPClientNCHIPER.
            If Not IsNothing(Param_URL_CARIMBO_TEMPO) AndAlso Param_URL_CARIMBO_TEMPO.Length > 0 Then
                FlsHTTPSClient = New SBHTTPSClient.TElHTTPSClient
                HTTPTSPClient = New SBHTTPTSPClient.TElHTTPTSPClient
                AddHandler FlsHTTPSClient.OnCertificateValidate, AddressOf OnCertificateValidate
                HTTPTSPClient.HTTPClient = FlsHTTPSClient
                HTTPTSPClient.URL = Param_URL_CARIMBO_TEMPO
                If Param_policyoid_CARIMBO_TEMPO.Length > 0 Then
                    HTTPTSPClient.ReqPolicy = StrToOID(Param_policyoid_CARIMBO_TEMPO)
                End If
                Try
                    HTTPTSPClient.HashAlgorithm = IIf(Param_hashoid_CARIMBO_TEMPO.Length > 0, SBConstants.GetHashAlgorithmByOID(SBStrUtils.StrToOID(Param_hashoid_CARIMBO_TEMPO)), SBConstants.SB_ALGORITHM_DGST_SHA256)
                Catch ex As Exception
                    HTTPTSPClient.HashAlgorithm = SBConstants.SB_ALGORITHM_DGST_SHA256
                End Try
                Dim hashSBBGen As Byte() = Nothing
                ' A caller-supplied hex hash is sent as given and Dados is ignored. Otherwise
                ' Dados is hashed with the algorithm chosen just above, so the digest length
                ' matches the algorithm declared in the request.
                If Hash <> "" Then
                    hashSBBGen = Hash_ByteFromHex(Hash)
                Else
                    ' Dados is hashed as its UTF-8 bytes.
                    hashSBBGen = RetornaHashFromByte(System.Text.Encoding.UTF8.GetBytes(Dados), HTTPTSPClient.HashAlgorithm)
                End If

                ' With a thumbprint, the personal certificate chain is loaded into a memory store
                ' and set as the HTTPS client's certificate store, for client authentication with
                ' the server.
                If Param_THUMBPRINTCERT <> "" Then
                    Dim certChain As SBX509.TElX509CertificateChain = Nothing
                    Call Certificados.RetornaCertificadoPessoal(Param_THUMBPRINTCERT, certChain)
                    Dim CertStorage As New SBCustomCertStorage.TElMemoryCertStorage
                    Call Certificados.RetornarCertStorage(certChain, False, CertStorage)
                    HTTPTSPClient.HTTPClient.ClientCertStorage = CertStorage
                End If

                ' Timestamp fills serResult, failureInfo and TSPToken through its arguments; these
                ' are checked after the branch.
                HTTPTSPClient.Timestamp(hashSBBGen, serResult, failureInfo, TSPToken)

                RemoveHandler FlsHTTPSClient.OnCertificateValidate, AddressOf OnCertificateValidate
            ElseIf Not IsNothing(Param_URL_CARIMBO_TEMPO_THALES_NCHIPER) AndAlso Param_URL_CARIMBO_TEMPO_THALES_NCHIPER.Length > 0 Then
                TSPParamNchiper = New QSTSPClientNCHIPER
                TSPParamNchiper.URL = Param_URL_CARIMBO_TEMPO_THALES_NCHIPER
                TSPParamNchiper.Porta = Param_porta_CARIMBO_TEMPO_THALES_NCHIPER
                TSPParamNchiper.PolicyOID = Param_policyoid_CARIMBO_TEMPO_THALES_NCHIPER
                TSPParamNchiper.HashOID = Param_hashoid_CARIMBO_TEMPO_THALES_NCHIPER
                If Param_policyoid_CARIMBO_TEMPO_THALES_NCHIPER.Length > 0 Then
                    TSPParamNchiper.ReqPolicy = StrToOID(Param_policyoid_CARIMBO_TEMPO_THALES_NCHIPER)
                End If
                TSPParamNchiper.HashAlgorithm = IIf(Param_hashoid_CARIMBO_TEMPO_THALES_NCHIPER.Length > 0, SBConstants.GetHashAlgorithmByOID(SBStrUtils.StrToOID(Param_hashoid_CARIMBO_TEMPO_THALES_NCHIPER)), SBConstants.SB_ALGORITHM_DGST_SHA1)
                TSPParamNchiper.IncludeCertificates = True
                Dim hashSBBGen As Byte() = Nothing
                If Hash <> "" Then
                    hashSBBGen = Hash_ByteFromHex(Hash)
                Else
                    ' Same hashing rule as the generic branch, but the algorithm defaults to SHA-1
                    ' when no hash OID was given.
                    hashSBBGen = RetornaHashFromByte(System.Text.Encoding.UTF8.GetBytes(Dados), TSPParamNchiper.HashAlgorithm)
                End If
                TSPParamNchiper.Timestamp(hashSBBGen, serResult, failureInfo, TSPToken)
            Else
                Throw New PRIRAVIK.QSException(ERRO_XMLPARAMETROS, ERRO_XMLPARAMETROS_MSG & " Parametro URL_CARIMBO_TEMPO ou m_URL_CARIMBO_TEMPO_THALES_NCHIPER nao encontrado")
            End If
            ' A non-zero server result or failure info counts as failure. The Exception thrown
            ' here is caught below, logged and turned into a Nothing return, so callers must test
            ' the result for Nothing.
            If (serResult <> 0) Or (failureInfo <> 0) Then
                Throw New Exception("Erro genericoServerResult=" & serResult & " - FailureInfo=" & failureInfo)
            End If
            Return TSPToken
        Catch ex As PRIRAVIK.QSException
            Call Log.EscreveLOG(ex.CodErro, ex.MsgErro, ex)
            Return Nothing
        Catch ex As Exception
            Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Return Nothing
        Finally
            ' FlsHTTPSClient is released after HTTPTSPClient, which holds a reference to it
            ' through HTTPClient.
            Call LiberarZerar(HTTPTSPClient)
            Call LiberarZerar(TSPParamNchiper)
            Call LiberarZerar(FlsHTTPSClient)
        End Try
    End Function
    ''' <summary>
    ''' Retorna um hash em array de bytes de um dado em array de bytes
    ''' </summary>
    ''' <param name="Entrada">Dados de entrada em array de bytes</param>
    ''' <param name="hashSBBAlgoritmo">Algorimo a ser usado.</param>
    Private Function RetornaHashFromByte(ByVal Entrada() As Byte, ByVal hashSBBAlgoritmo As Integer) As Byte()
        ' Delegates to the library's one-shot hash over the whole input, using one of the
        ' SB_ALGORITHM_DGST values chosen by the caller.
        Return TElHashFunction.Hash(hashSBBAlgoritmo, Entrada)
    End Function
    ''' <summary>
    ''' Retorna array de bytes de um hash em string hexadecimal
    ''' </summary>
    ''' <param name="Hash">Hash em hexadecimal</param>
    ''' <returns>Array de bytes</returns>
    Private Function Hash_ByteFromHex(ByVal Hash As String) As Byte()
        ' Converts hex text to bytes, two characters per byte, and gives an odd-length string a
        ' leading "0". For example, "ABC" has length 3, so Tamanho2 is 1, the text becomes "0ABC"
        ' and the bytes are 0A and BC. "ABCD" has length 4, Tamanho2 becomes 1 and the bytes are
        ' AB and CD.
        Dim HashAux As String = Hash
        Dim Tamanho As Integer = HashAux.Length
        Dim Tamanho2 As Integer = Tamanho \ 2
        If Tamanho Mod 2 = 0 Then
            Tamanho2 = Tamanho2 - 1
        Else
            HashAux = "0" + HashAux
        End If
        ' Tamanho2 is the last index, so the array holds Tamanho2 + 1 bytes; an empty string gives
        ' Tamanho2 = -1 and an empty array.
        Dim HashHEX(0 To Tamanho2) As Byte
        For i As Integer = 0 To Tamanho2
            ' Convert.ToByte with base 16 throws FormatException on non-hex characters, and
            ' GerarCarimboTempo turns that into a Nothing result.
            HashHEX(i) = System.Convert.ToByte(HashAux.Substring((i * 2), 2), 16)
        Next
        Return HashHEX
    End Function
End Class
