Imports System
Imports Microsoft.VisualBasic
Imports System.IO


''' <summary>
''' Classe disponibilizada via COM para assinatura de PDF baixado em maquina local ou atraves da Internet.
''' </summary>
<ComClass(clsAssinaturaPDF.ClassId, clsAssinaturaPDF.InterfaceId, clsAssinaturaPDF.EventsId)> _
Public Class clsAssinaturaPDF
    Implements IclsAssinaturaPDF

    Public Const ClassId As String = "1256631f-83f3-4356-9512-bce2bef7ab3f"
    Public Const InterfaceId As String = "fa13514b-dea1-460b-bfec-2a4d72e065e9"
    Public Const EventsId As String = "97e4d3c5-e11a-4bf1-b01c-6a1a44cf8ce2"

    Private m_Licenca As String

    Property Autorizacao As String
        Get
            Return Nothing
        End Get
        Set(value As String)
            m_Licenca = value
        End Set
    End Property

    ''' <summary>
    ''' Assinar PDF obtido na rede em formato BASE64. 
    ''' Recebe a string do arquivo e retorna a string do arquivo assinado tambem em formato BASE64.
    ''' </summary>
    ''' <param name="ArquivoPDFEntradaB64">String em formato BASE64, do arquivo PDF sem assinatura</param>
    ''' <param name="Descricao">Descricao que sera carimbada no PDF, no campo DESCRICAO DO ASSINANTE</param>
    ''' <param name="IDCertificadoPessoal">String que identifica unicamente o certificado digital que sera usado para assinar.
    ''' Em maquinas Windows o formato é o SHA1 codificado em Base64.
    ''' </param>
    ''' <param name="XMLParametros">Parametros de extensão da assinatura.<br/>
    ''' Extensoes ICP-BRASIL:<br/>
    ''' Tag propria DeskSignerICPBrasil:<br/>
    ''' &lt;Parametros en="UTF-8"&gt;<br/>
    ''' "    &lt;IDLicencaELDO&gt;MinhaLicencaELDO&lt;/IDLicencaELDO&gt;<br/>
    ''' "    &lt;GerarLog&gt;true/false&lt;/GerarLog&gt;<br/>
    ''' "    &lt;IDCertDigPFX Base64=''true/false''&gt;caminho do pfx&lt;/IDCertDigPFX&gt;<br/>
    ''' &lt;/Parametros&gt;
    ''' </param>
    Public Function AssinarPDFB64(ByVal ArquivoPDFEntradaB64 As String, ByVal Descricao As String, ByVal IDCertificadoPessoal As String, ByVal XMLParametros As String) As String Implements IclsAssinaturaPDF.AssinarPDFB64
        Try
            Call Validacao.ValidarStringObrigatoria(ArquivoPDFEntradaB64, "ArquivoPDFEntradaB64")
            Call Validacao.ValidarXMLString(XMLParametros, "XMLParametros")

            'Setar o produto da Electronic licenca digital
            Call Geral.SetarLicencaELDOS()

            Dim SaidaB64 As String = Nothing

            Dim fileBytes As Byte()
            Try
                fileBytes = Convert.FromBase64String(ArquivoPDFEntradaB64)
            Catch ex As Exception
                Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Throw New PRIRAVIK.QSException(ERRO_STRINGB64_INVALIDA, ERRO_STRINGB64_INVALIDA_MSG)
            End Try

            Dim arqTemp As String = IO.Path.GetTempFileName
            Call IO.File.WriteAllBytes(arqTemp, fileBytes)

            Dim fs As FileStream = New FileStream(arqTemp, FileMode.Open, FileAccess.ReadWrite)
            SaidaB64 = Geral.AssinarGERALPDF(fs, Descricao, IDCertificadoPessoal, _
                                          XMLParametros, arqTemp)
            If fs IsNot Nothing Then
                Call IO.File.Delete(arqTemp)
            Else
                Call IO.File.Delete(arqTemp)
                Return SaidaB64
            End If

            Return SaidaB64

        Catch ex As PRIRAVIK.QSException
            Call EscreveLOG(ex.CodErro, ex.MsgErro, ex)
            Return RetornaXMLErro(ex)
        Catch ex As System.Exception
            Call EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Return RetornaXMLErro(ex)
        End Try
    End Function

    Public Function AssinarPDF(ByVal CaminhoArquivoPDFEntrada As String, ByVal CaminhoArquivoPDFSaida As String, ByVal Descricao As String, ByVal IDCertificadoPessoal As String, ByVal XMLParametros As String) As String Implements IclsAssinaturaPDF.AssinarPDF
        Try
            Call Validacao.ValidarArquivoCaminho(CaminhoArquivoPDFEntrada, "CaminhoArquivoPDFEntrada")

            If IO.File.Exists(CaminhoArquivoPDFSaida) Then Throw New PRIRAVIK.QSException(ERRO_ARQUIVO_EXISTE, ERRO_ARQUIVO_EXISTE_MSG & " - " & CaminhoArquivoPDFSaida)
            Validacao.ValidarXMLString(XMLParametros, "XMLParametros")

            'Setar o produto da Electronic licenca digital
            Geral.SetarLicencaELDOS()

            Dim Saida As String = Nothing

            'Usar arquivo temporario para nao permitir que outra aplicacao tente assinar o mesmo arquivo ao mesmo tempo
            Dim path As String = IO.Path.GetTempFileName
            Call IO.File.Copy(CaminhoArquivoPDFEntrada, path, True)

            Dim fs As FileStream = New FileStream(path, FileMode.Open, FileAccess.ReadWrite)
            Saida = Geral.AssinarGERALPDF(fs, Descricao, IDCertificadoPessoal, XMLParametros, Nothing)
            If fs IsNot Nothing Then
                fs.Close()
                fs = Nothing
            Else
                Call IO.File.Delete(path)
                Return Saida
            End If

            Call IO.File.Copy(path, CaminhoArquivoPDFSaida, True)
            Call IO.File.Delete(path)

            Return Saida

        Catch ex As PRIRAVIK.QSException
            Call EscreveLOG(ex.CodErro, ex.MsgErro, ex)
            Return RetornaXMLErro(ex)
        Catch ex As System.Exception
            Call EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Return RetornaXMLErro(ex)
        End Try
    End Function

End Class
