' Exposes a COM-visible encryption entry point that takes a file path, third-party XML and
' parameter XML, and answers with an XML string. Autorizacao must be set first because
' Criptografar validates the stored license, sets the library license and runs the Validacao
' checks on its three arguments. After those checks it returns the info XML built by clsXMLSaida.
' Failures are logged and returned as error XML instead of being thrown.
Imports DeskSignerNET.PRIRAVIK
<ComClass(clsCriptografia.ClassId, clsCriptografia.InterfaceId, clsCriptografia.EventsId)>
Public Class clsCriptografia : Implements IclsCriptografia
    Public Const ClassId As String = "66ea44b2-d465-4928-b91e-0c344fec425b"
    Public Const InterfaceId As String = "0d9b4f15-94fb-4c7d-96ea-ca88036bf13c"
    Public Const EventsId As String = "1684e91c-40eb-4dae-af7c-2bccb7022b5e"
    Private m_Licenca As String
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' The getter returns Nothing; the value is only kept in m_Licenca for the check in
    ''' Criptografar.
    ''' </summary>
    Property Autorizacao() As String
        Get
            Return Nothing
        End Get
        Set(value As String)
            m_Licenca = value
        End Set
    End Property
    Public Function Criptografar(ByVal CaminhoArquivo As String, ByVal XMLTerceiros As String, ByVal XMLParametros As String) As String Implements IclsCriptografia.Criptografar
        Dim QSXMLEntrada As clsXMLSaida = Nothing
        Try
            Validacao.ValidarLicenca(m_Licenca)
            Call SetarLicencaELDOS()
            Validacao.ValidarStringObrigatoria(CaminhoArquivo, "CaminhoArquivo")
            Validacao.ValidarStringObrigatoria(XMLTerceiros, "XMLTerceiros")
            Validacao.ValidarXMLString(XMLParametros, "XMLParametros")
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
End Class
