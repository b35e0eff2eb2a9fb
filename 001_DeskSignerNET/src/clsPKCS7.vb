' Exposes two COM-callable operations that each return an XML string: opening a signed package by
' passing it to a verification object, and writing a Base64-encoded package to a file. Both
' methods check the stored license first, then their inputs, and convert every exception into
' error XML after logging it, so callers never receive an exception. The PRIRAVIK namespace adds
' an exception that carries a numeric code, plain holders for signature options, and a comparer
' that orders certificates by encoded length.
Imports System.Security.Cryptography
Imports System.Text
Imports SBPKCS7Utils
Imports SBX509
Imports SBPKCS7
Imports SBPDF
Imports SBMIME
Imports SBMessages
Imports DeskSignerNET.PRIRAVIK
Imports System.Runtime.InteropServices

''' <summary>
''' The ComClass attribute uses these three GUID constants as the class, interface and events
''' identities seen by COM clients, so changing them breaks existing registrations.
''' </summary>
<ComClass(clsPKCS7.ClassId, clsPKCS7.InterfaceId, clsPKCS7.EventsId)>
Public Class clsPKCS7
    Implements IclsPKCS7

    Public Const ClassId As String = "83393fec-4b26-4832-bc99-67d1757631df"
    Public Const InterfaceId As String = "b9c7edcd-149b-4da7-b9b3-d72c94208794"
    Public Const EventsId As String = "76ce91dc-bbc9-416a-9684-f78b6326157b"

    ''' <summary>
    ''' Set through Autorizacao. Both public methods validate it before doing any work, and
    ''' AbrePacote also passes it on to the verifier.
    ''' </summary>
    Private m_Licenca As String

    Public Sub New()
        MyBase.New()
    End Sub

    Public Property Autorizacao() As String
        Get
        End Get
        Set(ByVal value As String)
            ' The value is only stored here and is checked when a method runs.
            m_Licenca = value
        End Set
    End Property

    ''' <summary>
    ''' The license is checked, XMLParametros must be valid XML, and the signed string must be
    ''' non-empty. Both inputs then go to Verificar, and its XML is returned unchanged.
    ''' </summary>
    Public Function AbrePacote(ByVal StringAssinada As String, ByVal XMLParametros As String) As String Implements IclsPKCS7.AbrePacote
        Dim clsSaida As clsXMLSaida = Nothing

        Try
            Validacao.ValidarLicenca(m_Licenca)
            Validacao.ValidarXMLString(XMLParametros, "XMLParametros")
            Validacao.ValidarStringObrigatoria(StringAssinada, "StringAssinada")

            Dim clsVerifica As New clsVerifica
            Dim strSaida As String

            Log.TRACE("AbrePacote")
            ' Assigned before Verificar runs, so the verifier holds the same license value.
            clsVerifica.Autorizacao = m_Licenca
            strSaida = clsVerifica.Verificar(StringAssinada, XMLParametros)
            Log.TRACE("AbrePacote - retornando do Verificar")
            Return strSaida
        Catch exPRIRAVIK As PRIRAVIK.QSException
            Log.EscreveLOG(exPRIRAVIK.CodErro, exPRIRAVIK.MsgErro, exPRIRAVIK)
            Return Geral.RetornaXMLErro(exPRIRAVIK)
        Catch ex As Exception
            Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Return Geral.RetornaXMLErro(ex)
        Finally
            Geral.LiberarZerar(clsSaida)
        End Try
    End Function

    ''' <summary>
    ''' Decoding happens before the file is opened. Invalid Base64 raises a FormatException, which
    ''' the generic handler turns into error XML, and no file is created or truncated.
    ''' </summary>
    Public Function SalvarPKCS(ByVal CaminhoPKCS As String, ConteudoPKCS As String) As String Implements IclsPKCS7.SalvarPKCS
        Dim clsSaida As clsXMLSaida = Nothing

        Try
            Validacao.ValidarLicenca(m_Licenca)

            '################################################
            ' ATENCAO
            '################################################
            'AS LICENCAS DE CERTIFICADOS E HISTORY SERVER SAO VERIFICADOS NESTE PONTO.
            'MANTECA POSICAO, LOCAL, ORDEM DAS CHAMADAS, POIS SENAO CERTIFICADOS
            'INVALIDOS PODERAO SER CONSIDERADOS COMO VALIDOS.
            Geral.SetarLicencaELDOS()

            Validacao.ValidarStringObrigatoria(CaminhoPKCS, "CaminhoPKCS")
            Validacao.ValidarStringObrigatoria(ConteudoPKCS, "ConteudoPKCS")

            Dim strSaida As String = Nothing

            clsSaida = New clsXMLSaida

            Dim bSinal() As Byte = Nothing
            bSinal = System.Convert.FromBase64String(ConteudoPKCS)

            ' FileMode.Create replaces an existing file's contents or creates a new file.
            Dim oFile As New System.IO.FileStream(CaminhoPKCS, System.IO.FileMode.Create)
            Dim oWriter As New System.IO.BinaryWriter(oFile)

            ' Both objects are closed even if Write fails, so the file handle is released. The
            ' exception still reaches the outer handlers.
            Try
                oWriter.Write(bSinal)
            Finally
                oWriter.Close()
                oFile.Close()
            End Try

            clsSaida.MontarInfo()

            ' strSaida starts as Nothing and is passed here, and whatever it holds afterwards is
            ' returned.
            clsSaida.RetornaXMLSaida(strSaida)

            Return strSaida
        Catch exPRIRAVIK As PRIRAVIK.QSException
            Log.EscreveLOG(exPRIRAVIK.CodErro, exPRIRAVIK.MsgErro, exPRIRAVIK)
            Return Geral.RetornaXMLErro(exPRIRAVIK)
        Catch ex As Exception
            Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Return Geral.RetornaXMLErro(ex)
        Finally
            ' Runs on both the success and error paths.
            Geral.LiberarZerar(clsSaida)
        End Try
    End Function

End Class

Namespace PRIRAVIK
Friend Class QSException
    Inherits Exception

    ''' <summary>
    ''' Every constructor sets this field, and the callers' catch blocks log it together with the
    ''' message.
    ''' </summary>
    Public CodErro As Integer

    ''' <summary>
    ''' The message is the exception's own Message.
    ''' </summary>
    Public ReadOnly Property MsgErro As String
        Get
            Return Message
        End Get
    End Property

    Public Sub New(ByVal CodigoErro As Integer, ByVal MensagemErro As String)
        MyBase.New(MensagemErro)

        CodErro = CodigoErro
    End Sub

    Public Sub New(ByVal CodigoErro As Integer, ByVal MensagemErro As String, ByVal Erro As Exception)
        MyBase.New(MensagemErro, Erro)

        CodErro = CodigoErro
    End Sub

    ''' <summary>
    ''' Has the same arguments in reversed order and forwards to the first constructor, so both
    ''' orders produce identical state.
    ''' </summary>
    Public Sub New(ByVal MensagemErro As String, ByVal CodigoErro As Integer)
        Me.New(CodigoErro, MensagemErro)
    End Sub

    ''' <summary>
    ''' Wraps any other exception as the generic error (-1), keeping its message.
    ''' </summary>
    Public Sub New(ByVal Erro As Exception)
        Me.New(CodErroGenerico, Erro.Message, Erro)
    End Sub

End Class

''' <summary>
''' A plain option holder with no logic. Both flags start False and the strings start empty.
''' </summary>
Friend Class PRIRAVIKSignaturePolicy
    Public Incluir As Boolean = False
    Public Assinar As Boolean = False
    Public OID As String = ""
    Public HashPolicy As String = ""
    Public URLPolicy As String = ""
End Class

Friend Class PRIRAVIKCommitmentTypeIndication
    Public Incluir As Boolean = False
    Public Assinar As Boolean = False
    ''' <summary>
    ''' Starts as an empty list rather than Nothing, so entries can be added without a null check.
    ''' </summary>
    Public OID As List(Of String) = New List(Of String)

    Public ProofOfApproval As Boolean = False
    Public ProofOfCreation As Boolean = False
    Public ProofOfDelivery As Boolean = False
    Public ProofOfOrigin As Boolean = False
    Public ProofOfReceipt As Boolean = False
    Public ProofOfSender As Boolean = False

End Class

Friend Class PRIRAVIKSignerLocation
    Public Incluir As Boolean = False
    Public Assinar As Boolean = False
    Public Pais As String = ""
    Public Localidade As String = ""
    ''' <summary>
    ''' Defaults to UTF-8 directory-string encoding.
    ''' </summary>
    Public Encoding As SBCMS.TSBASN1DirectoryStringEncoding = SBCMS.TSBASN1DirectoryStringEncoding.dseUTF8
End Class

''' <summary>
''' Every sub-object is created along with the instance, so none of them starts as Nothing.
''' Assigning Nothing to a DateTime gives DateTime.MinValue.
''' </summary>
Friend Class QSSignature
    Public SignaturePolicyIdentifier As PRIRAVIKSignaturePolicy = New PRIRAVIKSignaturePolicy
    Public CommitmentTypeIndication As PRIRAVIKCommitmentTypeIndication = New PRIRAVIKCommitmentTypeIndication
    Public SignerLocation As PRIRAVIKSignerLocation = New PRIRAVIKSignerLocation
    Public CustomSignedAttributes As TElPKCS7Attributes = New TElPKCS7Attributes
    Public CustomUnsignedAttributes As TElPKCS7Attributes = New TElPKCS7Attributes
    Public SigningTime As DateTime = Nothing
End Class

''' <summary>
''' For example, with certificates of 900 and 1200 bytes, Compare(900-byte, 1200-byte) is
''' 1200.CompareTo(900), which equals 1, so the 1200-byte certificate sorts first. Any argument that
''' is not a TElX509Certificate makes CType throw.
''' </summary>
Friend Class qsSORT_tamanho_Certificado
    Implements IComparer

    Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
        ' Negative when x's encoded certificate is longer than y's, positive when shorter: longer
        ' certificates sort first.
        Compare = CType(y, TElX509Certificate).CertificateBinary.Length.CompareTo( _
                  CType(x, TElX509Certificate).CertificateBinary.Length)
    End Function
End Class

End Namespace
