' Exposes COM-visible co-signing operations that add a signature to an existing signed CMS
' package, returning a string instead of throwing. Autorizacao must be set before calling
' CoAssinar, CoAssinarCriptografar or CoAssinarString, because they validate the stored license
' before doing any work. ConteudoOriginal may be set beforehand to supply the signed content.
' CoAssinar validates the package, turns that content into a stream and passes both to
' AssinarGERAL. The remaining methods either build a reply with clsXMLSaida or delegate
' distributed pre-co-signing to clsPRIRAVIK, and every failure is logged and returned as error
' XML.
Imports DeskSignerNET.PRIRAVIK
Imports System.IO
<ComClass(clsCOAssinatura.ClassId, clsCOAssinatura.InterfaceId, clsCOAssinatura.EventsId)>
Public Class clsCOAssinatura : Implements IclsCoAssinatura
    Public Const ClassId As String = "ab6f12e8-6d2b-4dce-ae7c-b2d91e56c618"
    Public Const InterfaceId As String = "de4576d0-83b5-4154-8fa6-60b18612aa15"
    Public Const EventsId As String = "cae4d2c7-9325-40cf-a863-18e63f1374c3"
    ''' <summary>
    ''' License text received through Autorizacao; checked at the start of the license-validating
    ''' methods and copied into the clsAssinatura used by CoAssinar.
    ''' </summary>
    Private m_Licenca As String
    ''' <summary>
    ''' Signed content for CoAssinar, read as a file path, a Base64 string or plain text; Nothing
    ''' means AssinarGERAL receives no content stream.
    ''' </summary>
    Private m_ConteudoOriginal As String
    Public Sub New()
        MyBase.New()
    End Sub
    Property ConteudoOriginal() As String
        Get
            Return m_ConteudoOriginal
        End Get
        Set(value As String)
            m_ConteudoOriginal = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns Nothing, so the license can be set but not read back.
    ''' </summary>
    Property Autorizacao() As String
        Get
            Return Nothing
        End Get
        Set(value As String)
            m_Licenca = value
        End Set
    End Property
    ''' <summary>
    ''' Returns AssinarGERAL's result for the package at CaminhoArquivo, or error XML. The package
    ''' is validated before the content is resolved, so a bad package is reported as invalid PKCS7
    ''' even when the content is also bad.
    ''' </summary>
    Public Function CoAssinar(ByVal CaminhoArquivo As String, Descricao As String, IDCertificadoPessoal As String, XMLParametros As String) As String Implements IclsCoAssinatura.CoAssinar
        Dim QSAssin As New clsAssinatura
        Dim QSCont As Stream = Nothing 'conteudo original
        Dim PRIRAVIKStream As Stream = Nothing
        Dim QSMSg As SBCMS.TElSignedCMSMessage = Nothing
        Dim QSObjCms As New PRIRAVIK.clsPRIRAVIK
        Try
            Validacao.ValidarLicenca(m_Licenca)
            Validacao.ValidarXMLString(XMLParametros, "XMLParametros")
            Call SetarLicencaELDOS()
            QSAssin.Autorizacao = m_Licenca
            Log.TRACE("coassinar")
            'carrega CMS
            QSMSg = Nothing
            ' The parsed message exists only to check the package, and it is closed and released
            ' here. PRIRAVIKStream stays open for the signing call and is freed in the outer
            ' Finally.
            Try
                PRIRAVIKStream = RetornaStreamCMS(CaminhoArquivo)
                QSMSg = New SBCMS.TElSignedCMSMessage()
                QSObjCms.ValidarCMS(PRIRAVIKStream, QSMSg)
                QSMSg.Close()
                Log.TRACE("coassinar - entrada valida")
            Catch ex As Exception
                Log.TRACE("coassinar - entrada invalida")
                ' Any failure while opening or validating the package gets the invalid-PKCS7 code,
                ' with the original exception kept as the inner exception.
                Throw New QSException(ERRO_PKCS7INAVALIDO, ERRO_PKCS7INAVALIDO_MSG, ex)
            Finally
                Call LiberarZerar(QSMSg)
                Call LiberarZerar(QSObjCms)
            End Try
            If (Not IsNothing(m_ConteudoOriginal)) Then
                Log.TRACE("CoAssinar - m_ConteudoOriginal = " & m_ConteudoOriginal)
                Dim ByteArray() As Byte = Nothing
                Dim MemoryStream As MemoryStream = Nothing
                Dim ConteudoTexto As Boolean = False
                'testa se veio o caminho de um arquivo ou uma string
                If Not IsNothing(m_ConteudoOriginal) AndAlso m_ConteudoOriginal.Length > 0 Then
                    Try
                        Log.TRACE("CoAssinar - tentar arquivo")
                        Validacao.ValidarArquivoCaminho(m_ConteudoOriginal, "m_ConteudoOriginal")
                        Log.TRACE("CoAssinar - ret arquivo")
                        MemoryStream = Nothing
                        ByteArray = Nothing
                    Catch ex As Exception
                        Try
                            Log.TRACE("CoAssinar - tentar base 64")
                            ByteArray = Convert.FromBase64String(m_ConteudoOriginal)
                            MemoryStream = New MemoryStream(ByteArray)
                            Log.TRACE("CoAssinar - ret base 64")
                        Catch ex2 As Exception
                            MemoryStream = Nothing
                            ByteArray = Nothing
                            ConteudoTexto = True
                            Log.TRACE("CoAssinar - assinar texto enviado")
                        End Try
                    End Try
                End If
                ' Both buffers Nothing and ConteudoTexto still False means the path check passed,
                ' so the file is opened read-only and closed after signing.
                If IsNothing(MemoryStream) And IsNothing(ByteArray) And Not ConteudoTexto Then
                    'pode ser arquivo
                    Log.TRACE("CoAssinar - arquivo")
                    QSCont = New FileStream(m_ConteudoOriginal, FileMode.Open, FileAccess.Read)
                ElseIf Not IsNothing(ByteArray) Then
                    'pode ser base64
                    Log.TRACE("CoAssinar - base 64")
                    QSCont = New MemoryStream(ByteArray)
                Else
                    'finalmente, um texto puro
                    Log.TRACE("CoAssinar - texto")
                    ' ASCII gives one byte per character, so the byte count equals
                    ' m_ConteudoOriginal.Length; characters outside ASCII are encoded as '?'.
                    QSCont = New MemoryStream(New System.Text.ASCIIEncoding().GetBytes(m_ConteudoOriginal), 0, m_ConteudoOriginal.Length)
                End If
                'verifica sefoi passado arquivo
                Try
                    ' Rewinding and the CanRead test are wrapped so that any failure, including
                    ' the CanRead exception, is rethrown as an invalid-file error carrying
                    ' CaminhoArquivo.
                    QSCont.Position = 0
                    'testa se é possivel ler
                    If Not QSCont.CanRead Then
                        Throw New PRIRAVIK.QSException(ERRO_GENERICO, ERRO_GENERICO_MSG & " - Conteudo nao pode ser lido")
                    End If
                Catch ex As Exception
                    Throw New PRIRAVIK.QSException(ERRO_ARQUIVO_INVALIDO, ERRO_ARQUIVO_INVALIDO_MSG & " - " & CaminhoArquivo)
                End Try
            Else
                Log.TRACE("CoAssinar - conteudo nao passado")
                'deve assinar modo pré e pós verificação
                QSCont = Nothing
            End If
            Log.TRACE("CoAssinar - CMSstream.Length=" & PRIRAVIKStream.Length)
            Dim QSRetorno As String = Nothing
            ' PRIRAVIKStream, still open from validation, supplies the existing package; QSCont
            ' may be Nothing when no content was given.
            QSRetorno = AssinarGERAL(QSCont, Descricao, IDCertificadoPessoal, XMLParametros, "", PRIRAVIKStream, 1, Nothing)
            ' A close error is only traced, so a signature already produced is still returned; the
            ' Finally block passes the same stream to LiberarZerar again.
            If Not IsNothing(QSCont) Then
                Try
                    QSCont.Close()
                Catch ex As Exception
                    Log.TRACE("CoAssinar - erro ao fechar stream " & ex.Message & " - " & ex.StackTrace)
                End Try
            End If
            Return QSRetorno
        Catch excQS As QSException
            Call Log.EscreveLOG(excQS.CodErro, excQS.MsgErro, excQS)
            Return RetornaXMLErro(excQS)
        Catch ex As Exception
            Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Return RetornaXMLErro(ex)
        Finally
            Call LiberarZerar(QSAssin)
            Call LiberarZerar(PRIRAVIKStream)
            Call LiberarZerar(QSCont)
        End Try
    End Function
    ''' <summary>
    ''' The result depends only on the license checks and clsXMLSaida: success returns the info XML
    ''' from MontarInfo, and a failed check returns error XML.
    ''' </summary>
    Public Function CoAssinarCriptografar(CaminhoArquivo As String, Descricao As String, IDCertificadoPessoal As String, XMLTerceiros As String, XMLParametros As String) As String Implements IclsCoAssinatura.CoAssinarCriptografar
        Dim QSXMLEntrada As clsXMLSaida = Nothing
        Try
            Validacao.ValidarLicenca(m_Licenca)
            Call SetarLicencaELDOS()
            Dim QSXMLRetorno As String = Nothing
            QSXMLEntrada = New clsXMLSaida
            QSXMLEntrada.MontarInfo()
            QSXMLEntrada.RetornaXMLSaida(QSXMLRetorno)
            Return QSXMLRetorno
        Catch excQS As QSException
            Call Log.EscreveLOG(excQS.CodErro, excQS.MsgErro, excQS)
            Return RetornaXMLErro(excQS)
        Catch ex As Exception
            Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Return RetornaXMLErro(ex)
        Finally
            Call LiberarZerar(QSXMLEntrada)
        End Try
    End Function
    ''' <summary>
    ''' Same flow as CoAssinarCriptografar: license validation, library license setup, then the info
    ''' XML from clsXMLSaida.
    ''' </summary>
    Public Function CoAssinarString(PKCS7entrada As String, Descricao As String, IDCertificadoPessoal As String, XMLParametros As String) As String Implements IclsCoAssinatura.CoAssinarString
        Dim QSXMLEntrada As clsXMLSaida = Nothing
        Try
            Validacao.ValidarLicenca(m_Licenca)
            Call SetarLicencaELDOS()
            Dim QSXMLRetorno As String = Nothing
            QSXMLEntrada = New clsXMLSaida
            QSXMLEntrada.MontarInfo()
            QSXMLEntrada.RetornaXMLSaida(QSXMLRetorno)
            Return QSXMLRetorno
        Catch excQS As QSException
            Call Log.EscreveLOG(excQS.CodErro, excQS.MsgErro, excQS)
            Return RetornaXMLErro(excQS)
        Catch ex As Exception
            Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Return RetornaXMLErro(ex)
        Finally
            Call LiberarZerar(QSXMLEntrada)
        End Try
    End Function
    ''<summary>Este comando é utilizado para realizar(i), em base 64, a pré coAssinatura de textos, em sequência, trabalhando individualmente no texto e assinatura a serem submetidos à assinatura, semelhantemente à comandos de server/desktop.</summary>
    Public Function PreCOAssinarDistribuido_EntradaTextoB64(TextoOriginalB64 As String, PAcoteAssinadoB64 As String, XMLParametrosAssinatura As String) As String Implements IclsCoAssinatura.PreCOAssinarDistribuido_EntradaTextoB64
        Dim QSXMLEntrada As clsXMLSaida = Nothing
        Dim QSAtributosCert As qsAtributos = Nothing
        Dim QSObjCms As PRIRAVIK.clsPRIRAVIK = Nothing
        Try

            Dim QSXMLRetorno As String = Nothing
            QSXMLEntrada = New clsXMLSaida
            QSAtributosCert = New qsAtributos
            QSObjCms = New PRIRAVIK.clsPRIRAVIK

            ' clsPRIRAVIK fills these three values through by-reference arguments, and they are
            ' copied into the reply as the tags indiceAssinatura, preAssinaturaB64 and
            ' solicitacaoAssinaturaB64.
            Dim indiceAssinatura As Integer
            Dim preAssinaturaB64 As String = Nothing
            Dim solicitacaoAssinaturaB64 As String = Nothing
            QSObjCms.PreCOAssinarDistribuido_EntradaTextoB64(TextoOriginalB64, PAcoteAssinadoB64, XMLParametrosAssinatura, indiceAssinatura, preAssinaturaB64, solicitacaoAssinaturaB64)

            QSXMLEntrada.MontarInfo()
            QSXMLEntrada.InsereTAG("indiceAssinatura", CStr(indiceAssinatura))
            QSXMLEntrada.InsereTAG("preAssinaturaB64", preAssinaturaB64)
            QSXMLEntrada.InsereTAG("solicitacaoAssinaturaB64", solicitacaoAssinaturaB64)
            QSXMLEntrada.RetornaXMLSaida(QSXMLRetorno)
            Return QSXMLRetorno
        Catch excQS As QSException
            Call Log.EscreveLOG(excQS.CodErro, excQS.MsgErro, excQS)
            Return RetornaXMLErro(excQS)
        Catch ex As Exception
            Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Return RetornaXMLErro(ex)
        Finally
            Call LiberarZerar(QSXMLEntrada)
            Call LiberarZerar(QSAtributosCert)
            Call LiberarZerar(QSObjCms)
        End Try
    End Function
End Class
