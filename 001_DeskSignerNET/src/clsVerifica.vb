' Exposes to COM clients checks of CMS signatures, of detached signatures over a file or a Base64
' document, and of a certificate's key usage, each returning an XML string. Most methods first
' check the value stored through Autorizacao with Validacao.ValidarLicenca and set the component
' library license through Geral.SetarLicencaELDOS, then validate their inputs. After that they
' either pass the signature stream, and any document stream, to Geral.VerificarGeral, which fills
' a clsXMLSaida, or build the output with MontarInfo. RetornaXMLSaida then writes that output into
' the returned string. Exceptions inside the Try blocks are logged and turned into an error XML by
' Geral.RetornaXMLErro instead of reaching the caller, and Finally blocks release the output
' object and streams with Geral.LiberarZerar.
Imports System.IO
Imports DeskSignerNET.PRIRAVIK
Imports SecureBlackbox

<ComClass(clsVerifica.ClassId, clsVerifica.InterfaceId, clsVerifica.EventsId)>
Public Class clsVerifica
    Implements IclsVerifica

    ''' <summary>
    ''' COM identifiers handed to the ComClass attribute; registered COM clients locate the class
    ''' and its interfaces by these values, so changing them breaks existing registrations.
    ''' </summary>
    Public Const ClassId As String = "9678d5a7-2238-4cae-9e69-c4fcadc09839"
    Public Const InterfaceId As String = "8a2f2756-8999-4f7b-a776-947d01b6705e"
    Public Const EventsId As String = "0bb3fb5b-8ace-4bc2-b13c-e5eb8b054820"

    ''' <summary>
    ''' License string written only through the Autorizacao setter and checked by
    ''' Validacao.ValidarLicenca before most operations, so Autorizacao has to be set before those
    ''' methods are called.
    ''' </summary>
    Private m_Licenca As String

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The getter returns Nothing, so the stored license cannot be read back through this property.
    ''' </summary>
    Public Property Autorizacao As String
        Get
            Return Nothing
        End Get
        Set(value As String)
            Me.m_Licenca = value
        End Set
    End Property

    Public Function Verificar(AssinaturaCMS As String, XMLParametros As String) As String Implements IclsVerifica.Verificar
        Dim x As New clsXMLSaida
        Dim s As Stream = Nothing
        Dim retorno As String = Nothing
        ' These two checks run before any Try, so a failed license check or a malformed
        ' XMLParametros reaches the caller as an exception rather than as an error XML string.
        Validacao.ValidarLicenca(m_Licenca)
        Call Validacao.ValidarXMLString(XMLParametros, "XMLParametros")
        Geral.SetarLicencaELDOS()
        '
        Dim SomenteAssinatura As Boolean = False
        Dim xmlParam As New clsXMLParam
        ' Any exception from reading XMLParametros or from Param_Detached is swallowed and
        ' SomenteAssinatura falls back to False, so a bad parameter block never stops the
        ' verification itself.
        Try
            Call xmlParam.IniciaXMLReader(XMLParametros)
            SomenteAssinatura = parametros.Param_Detached(xmlParam)
        Catch ex As Exception
            SomenteAssinatura = False
        Finally
            xmlParam = Nothing
        End Try
        '
        Try
            s = Geral.RetornaStreamCMS(AssinaturaCMS)
            ' No separate document stream is given (Nothing); the flag read by Param_Detached is
            ' passed straight through, and VerificarGeral records its results in x.
            Call Geral.VerificarGeral(s, x, Nothing, SomenteAssinatura)
            s.Close()
            Call x.RetornaXMLSaida(retorno)
            ' Only the successful output is traced, under the "validacao" tag; the error paths
            ' below log through EscreveLOG instead.
            Call Log.TRACEcomSAIDA(retorno, "validacao")
            Verificar = retorno
        Catch ex As QSException
            Call Log.EscreveLOG(ex.CodErro, ex.MsgErro, ex)
            Verificar = Geral.RetornaXMLErro(ex)
        Catch ex As Exception
            Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Verificar = Geral.RetornaXMLErro(ex)
        Finally
            ' Runs on success and failure alike; x was created before the Try, so it is never
            ' Nothing here, while s is still Nothing if RetornaStreamCMS threw.
            Call Geral.LiberarZerar(x)
            Call Geral.LiberarZerar(s)
        End Try
    End Function

    ''' <summary>
    ''' Checks license and inputs inside the Try, so every failure comes back as an error XML, then
    ''' returns the XML that MontarInfo builds on a fresh clsXMLSaida.
    ''' </summary>
    Public Function AbrirDocumento(CaminhoArquivo As String, XMLParametros As String) As String Implements IclsVerifica.AbrirDocumento
        Dim x As clsXMLSaida = Nothing
        Try
            Validacao.ValidarLicenca(Me.m_Licenca)
            Geral.SetarLicencaELDOS()
            Validacao.ValidarStringObrigatoria(CaminhoArquivo, "CaminhoArquivo")
            Call Validacao.ValidarXMLString(XMLParametros, "XMLParametros")
            '
            Dim retorno As String = Nothing
            x = New clsXMLSaida
            Call x.MontarInfo()
            Call x.RetornaXMLSaida(retorno)
            AbrirDocumento = retorno
        Catch ex As QSException
            Call Log.EscreveLOG(ex.CodErro, ex.MsgErro, ex)
            AbrirDocumento = Geral.RetornaXMLErro(ex)
        Catch ex As Exception
            Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            AbrirDocumento = Geral.RetornaXMLErro(ex)
        Finally
            ' Reached with x still Nothing when a validation throws before x is created.
            Call Geral.LiberarZerar(x)
        End Try
    End Function

    ''' <summary>
    ''' Verifies a detached Base64 signature against the file at CaminhoArquivo: the file is opened
    ''' read-only and given to VerificarGeral as the signed content, with the flag False. The
    ''' license and argument checks run before the Try, so their failures propagate as exceptions.
    ''' </summary>
    Public Function VerificarAssinaturaDocumento(AssinaturaB64 As String, CaminhoArquivo As String) As String Implements IclsVerifica.VerificarAssinaturaDocumento
        Dim x As clsXMLSaida = Nothing
        Dim s As Stream = Nothing
        Dim retorno As String = Nothing
        Dim fs As Stream = Nothing
        '
        Validacao.ValidarLicenca(Me.m_Licenca)
        Call Geral.SetarLicencaELDOS()
        '
        Call Validacao.ValidarStringObrigatoria(AssinaturaB64, "AssinaturaB64")
        Call Validacao.ValidarStringObrigatoria(CaminhoArquivo, "CaminhoArquivo")
        '
        Call Validacao.ValidarArquivoCaminho(CaminhoArquivo, "CaminhoArquivo")
        '
        Try
            s = Geral.RetornaStreamCMS(AssinaturaB64)
            x = New clsXMLSaida
            ' FileMode.Open needs the file to exist; if it disappears after ValidarArquivoCaminho,
            ' the IOException is caught below and returned as a generic error XML.
            fs = New FileStream(CaminhoArquivo, FileMode.Open, FileAccess.Read)
            '
            Call Geral.VerificarGeral(s, x, fs, False)
            '
            fs.Close()
            ' Both streams are closed here only on success; on failure only the Finally release
            ' runs.
            s.Close()
            Call x.RetornaXMLSaida(retorno)
            VerificarAssinaturaDocumento = retorno
        Catch ex As QSException
            Call Log.EscreveLOG(ex.CodErro, ex.MsgErro, ex)
            VerificarAssinaturaDocumento = Geral.RetornaXMLErro(ex)
        Catch ex As Exception
            Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            VerificarAssinaturaDocumento = Geral.RetornaXMLErro(ex)
        Finally
            Call Geral.LiberarZerar(x)
            Call Geral.LiberarZerar(s)
            ' Any of the three may still be Nothing here if an earlier step threw.
            Call Geral.LiberarZerar(fs)
        End Try
    End Function

    ''' <summary>
    ''' Same validation-then-MontarInfo flow as AbrirDocumento; CaminhoDocumento is checked only as
    ''' a required string, not for the file existing.
    ''' </summary>
    Public Function RetornarHashDocumento(CaminhoDocumento As String) As String Implements IclsVerifica.RetornarHashDocumento
        Dim x As clsXMLSaida = Nothing
        Try
            Validacao.ValidarLicenca(Me.m_Licenca)
            Geral.SetarLicencaELDOS()
            Validacao.ValidarStringObrigatoria(CaminhoDocumento, "CaminhoDocumento")
            '
            Dim retorno As String = Nothing
            x = New clsXMLSaida
            Call x.MontarInfo()
            Call x.RetornaXMLSaida(retorno)
            RetornarHashDocumento = retorno
        Catch ex As QSException
            Call Log.EscreveLOG(ex.CodErro, ex.MsgErro, ex)
            RetornarHashDocumento = Geral.RetornaXMLErro(ex)
        Catch ex As Exception
            Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            RetornarHashDocumento = Geral.RetornaXMLErro(ex)
        Finally
            Call Geral.LiberarZerar(x)
        End Try
    End Function

    ''' <summary>
    ''' Same flow as AbrirDocumento; TextoB64 is checked as a required string and is not decoded
    ''' here.
    ''' </summary>
    Public Function RetornarHashStringB64(TextoB64 As String) As String Implements IclsVerifica.RetornarHashStringB64
        Dim x As clsXMLSaida = Nothing
        Try
            Validacao.ValidarLicenca(Me.m_Licenca)
            Geral.SetarLicencaELDOS()
            Validacao.ValidarStringObrigatoria(TextoB64, "TextoB64")
            '
            Dim retorno As String = Nothing
            x = New clsXMLSaida
            Call x.MontarInfo()
            Call x.RetornaXMLSaida(retorno)
            RetornarHashStringB64 = retorno
        Catch ex As QSException
            Call Log.EscreveLOG(ex.CodErro, ex.MsgErro, ex)
            RetornarHashStringB64 = Geral.RetornaXMLErro(ex)
        Catch ex As Exception
            Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            RetornarHashStringB64 = Geral.RetornaXMLErro(ex)
        Finally
            Call Geral.LiberarZerar(x)
        End Try
    End Function

    Public Function VerificarString(AssinaturaB64 As String) As String Implements IclsVerifica.VerificarString
        Dim x As clsXMLSaida = Nothing
        Try
            Validacao.ValidarLicenca(Me.m_Licenca)
            Geral.SetarLicencaELDOS()
            Validacao.ValidarStringObrigatoria(AssinaturaB64, "AssinaturaB64")
            '
            Dim retorno As String = Nothing
            x = New clsXMLSaida
            Call x.MontarInfo()
            Call x.RetornaXMLSaida(retorno)
            VerificarString = retorno
        Catch ex As QSException
            Call Log.EscreveLOG(ex.CodErro, ex.MsgErro, ex)
            VerificarString = Geral.RetornaXMLErro(ex)
        Catch ex As Exception
            Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            VerificarString = Geral.RetornaXMLErro(ex)
        Finally
            Call Geral.LiberarZerar(x)
        End Try
    End Function


    ''' <summary>
    ''' Same as VerificarAssinaturaDocumento, except that the signed content arrives as Base64 text
    ''' and is wrapped in a MemoryStream instead of being read from disk.
    ''' </summary>
    Public Function VerificarAssinaturaDocumentoB64(AssinaturaB64 As String, DocumentoB64 As String) As String Implements IclsVerifica.VerificarAssinaturaDocumentoB64
        Dim x As clsXMLSaida = Nothing
        Dim s As Stream = Nothing
        Dim retorno As String = Nothing
        Dim fs As Stream = Nothing
        '
        Validacao.ValidarLicenca(Me.m_Licenca)
        Call Geral.SetarLicencaELDOS()
        '
        Call Validacao.ValidarStringObrigatoria(AssinaturaB64, "AssinaturaB64")
        Call Validacao.ValidarStringObrigatoria(DocumentoB64, "DocumentoB64")
        '
        Try
            s = Geral.RetornaStreamCMS(AssinaturaB64)
            x = New clsXMLSaida
            '
            Dim arquivo As Byte() = Nothing
            ' Malformed DocumentoB64 raises FormatException, which is rethrown as QSException so
            ' the caller gets the specific invalid-Base64 code instead of the generic one.
            Try
                arquivo = Convert.FromBase64String(DocumentoB64)
            Catch ex As Exception
                Throw New QSException(ERRO_STRINGB64_INVALIDA, ERRO_STRINGB64_INVALIDA_MSG)
            End Try
            ' The MemoryStream spans the entire decoded array (offset 0, length arquivo.Length),
            ' so VerificarGeral sees exactly the decoded document bytes.
            fs = New MemoryStream(arquivo, 0, arquivo.Length)
            '
            Call Geral.VerificarGeral(s, x, fs, False)
            '
            fs.Close()
            s.Close()
            Call x.RetornaXMLSaida(retorno)
            VerificarAssinaturaDocumentoB64 = retorno
        Catch ex As QSException
            Call Log.EscreveLOG(ex.CodErro, ex.MsgErro, ex)
            VerificarAssinaturaDocumentoB64 = Geral.RetornaXMLErro(ex)
        Catch ex As Exception
            Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            VerificarAssinaturaDocumentoB64 = Geral.RetornaXMLErro(ex)
        Finally
            Call Geral.LiberarZerar(x)
            Call Geral.LiberarZerar(s)
            Call Geral.LiberarZerar(fs)
        End Try
    End Function

    ''' <summary>
    ''' Overload taking the CMS as raw bytes; apart from handing the byte array to RetornaStreamCMS,
    ''' it repeats the string overload's parameter parsing, verification, tracing and error
    ''' handling.
    ''' </summary>
    Public Function Verificar(AssinaturaCMS() As Byte, XMLParametros As String) As String Implements IclsVerifica.Verificar
        Dim x As New clsXMLSaida
        Dim s As Stream = Nothing
        Dim retorno As String = Nothing
        Geral.SetarLicencaELDOS()
        '
        Dim SomenteAssinatura As Boolean = False
        Dim xmlParam As New clsXMLParam
        Try
            Call xmlParam.IniciaXMLReader(XMLParametros)
            SomenteAssinatura = parametros.Param_Detached(xmlParam)
        Catch ex As Exception
            SomenteAssinatura = False
        Finally
            xmlParam = Nothing
        End Try
        '
        Try
            s = Geral.RetornaStreamCMS(AssinaturaCMS)
            Call Geral.VerificarGeral(s, x, Nothing, SomenteAssinatura)
            s.Close()
            Call x.RetornaXMLSaida(retorno)
            Call Log.TRACEcomSAIDA(retorno, "validacao")
            Verificar = retorno
        Catch ex As QSException
            Call Log.EscreveLOG(ex.CodErro, ex.MsgErro, ex)
            Verificar = Geral.RetornaXMLErro(ex)
        Catch ex As Exception
            Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Verificar = Geral.RetornaXMLErro(ex)
        Finally
            Call Geral.LiberarZerar(x)
            Call Geral.LiberarZerar(s)
        End Try
    End Function


    ''' <summary>
    ''' Decodes CertificadoB64 into a SecureBlackbox TElX509Certificate and returns an error XML
    ''' when the key usage extension lacks the DigitalSignature bit, otherwise the MontarInfo
    ''' output. Invalid Base64 throws FormatException, which the generic catch turns into an error
    ''' XML.
    ''' </summary>
    Public Function VerificarKeyUsage(CertificadoB64 As String) As String Implements IclsVerifica.VerificarKeyUsage
        Try
            Dim x As New clsXMLSaida
            Dim retorno As String = Nothing
            '
            Dim cert As New SBX509.TElX509Certificate
            Call cert.LoadFromBuffer(Convert.FromBase64String(CertificadoB64))
            '
            If cert.Extensions.KeyUsage.DigitalSignature = False Then
                ' This rejection returns directly without being logged, unlike the catch paths;
                ' CStr turns the error constant into the code string passed to RetornaXMLErro.
                VerificarKeyUsage = Geral.RetornaXMLErro(CStr(ERRO_CERTIFICADO_SEM_FLG_ASSINATURA_DIGITAL), ERRO_CERTIFICADO_SEM_FLG_ASSINATURA_DIGITAL_MSG)
                Exit Function
            End If
            '
            Call x.MontarInfo()
            Call x.RetornaXMLSaida(retorno)
            VerificarKeyUsage = retorno
        Catch ex As QSException
            Call Log.EscreveLOG(ex.CodErro, ex.MsgErro, ex)
            VerificarKeyUsage = Geral.RetornaXMLErro(ex)
        Catch ex As Exception
            Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            VerificarKeyUsage = Geral.RetornaXMLErro(ex)
        End Try
    End Function

End Class
