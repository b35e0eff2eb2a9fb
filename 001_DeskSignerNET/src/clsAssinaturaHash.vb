Imports System
Imports Microsoft.VisualBasic


''' <summary>
''' Classe disponibilizada via COM para realizar assinatura digital de HASH de documento pre-assinado em maquina local ou servidora da aplicacao do cliente.<br/>
''' Possui metodos sobrecarregados para a assinatura de string de HASH em formato BASE64 ou de array de bytes.
''' </summary>
<ComClass(clsAssinaturaHash.ClassId, clsAssinaturaHash.InterfaceId, clsAssinaturaHash.EventsId)> _
Public Class clsAssinaturaHash
    Implements IclsAssinaturaHash

    Public Const ClassId As String = "7a47b5f4-c430-45d9-9c91-aa9a7fe32543"
    Public Const InterfaceId As String = "bba69d88-e2fd-4e3d-9ced-7e06b12e46b4"
    Public Const EventsId As String = "fbff7e8d-f1ab-415b-8be3-2ec48c29732e"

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
    ''' Assinar o HASH, recebido em formato BASE64 e retorna a string de assinatura tambem em formato BASE64.
    ''' </summary>
    ''' <param name="HashBase64">String, em formato BASE64, do HASH gerado, que deve ser assinado</param>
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
    Public Function Assinar(ByVal HashBase64 As String, ByVal Descricao As String, ByVal IDCertificadoPessoal As String, ByVal XMLParametros As String) As String Implements IclsAssinaturaHash.Assinar
        Try
            Call Validacao.ValidarLicenca(m_Licenca)

            'Validar se o hash e valido
            If HashBase64.Length <= 0 Then Return RetornaXMLErro(CStr(ERRO_HASH_INVALIDO), ERRO_HASH_INVALIDO_MSG)

            Dim bufHash As Byte()
            bufHash = Convert.FromBase64String(HashBase64)

            Return Assinar(bufHash, Descricao, IDCertificadoPessoal, XMLParametros)

        Catch ex As PRIRAVIK.QSException
            Call EscreveLOG(ex.CodErro, ex.MsgErro, ex)
            Return RetornaXMLErro(ex)
        Catch ex As System.Exception
            Call EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Return RetornaXMLErro(ex)
        End Try
    End Function

    ''' <summary>
    ''' Assinar o HASH, recebido em um array de bytes e retorna a string de assinatura tambem em formato BASE64.
    ''' </summary>
    ''' <param name="Hash">Documento hash com apenas sua assinatura digital, em array de bytes</param>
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
    Public Function Assinar(ByVal Hash As Byte(), ByVal Descricao As String, ByVal IDCertificadoPessoal As String, ByVal XMLParametros As String) As String Implements IclsAssinaturaHash.Assinar
        Try
            Call Validacao.ValidarLicenca(m_Licenca)
            Call Validacao.ValidarXMLString(XMLParametros, "XMLParametros")

            'Setar o produto da Electronic licenca digital
            Call Geral.SetarLicencaELDOS()

            'Validar se o hash e valido
            If Hash.Length <= 0 Then Return RetornaXMLErro(CStr(ERRO_HASH_INVALIDO), ERRO_HASH_INVALIDO_MSG)

            Return Geral.AssinarGERAL(Nothing, Descricao, IDCertificadoPessoal, XMLParametros, _
                                      Nothing, Nothing, 1, Hash)

        Catch ex As PRIRAVIK.QSException
            Call EscreveLOG(ex.CodErro, ex.MsgErro, ex)
            Return RetornaXMLErro(ex)
        Catch ex As System.Exception
            Call EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Return RetornaXMLErro(ex)
        End Try
    End Function

End Class
