' Verifies the signatures in a signed PDF supplied either as Base64 text or as a file path and
' returns the result as an XML string for COM clients. Both methods set the component library
' license, wrap the PDF bytes in a stream and let Geral.VerificarGERALPDF build the output XML
' directly; any exception is logged and turned by Geral.RetornaXMLErro into an error XML.
Imports System.IO
Imports DeskSignerNET.PRIRAVIK
Imports SecureBlackbox

<ComClass(clsVerificaPDF.ClassId, clsVerificaPDF.InterfaceId, clsVerificaPDF.EventsId)>
Public Class clsVerificaPDF
    Implements IclsVerificaPDF

    Public Const ClassId As String = "7fcc8f69-d588-4b19-9e39-e7de3f8a22f7"
    Public Const InterfaceId As String = "1b31a01d-612e-4f4b-bf9c-a27d59927326"
    Public Const EventsId As String = "47ed8231-c7c5-4201-931c-0ce22b4afbaa"

    Private m_Licenca As String

    Public Sub New()
        MyBase.New()
    End Sub

    Public Property Autorizacao As String
        Get
            Return Nothing
        End Get
        Set(value As String)
            Me.m_Licenca = value
        End Set
    End Property

    Public Function VerificarPDFB64(ArquivoPDFAssinadoB64 As String) As String Implements IclsVerificaPDF.VerificarPDFB64
        Try
            Call Validacao.ValidarStringObrigatoria(ArquivoPDFAssinadoB64, "ArquivoPDFAssinadoB64")
            Geral.SetarLicencaELDOS()
            Dim retorno As String = Nothing
            Dim encBuffer As Byte()
            ' A decoding failure is logged here with the generic code and then logged again with
            ' the invalid-Base64 code by the outer QSException handler.
            Try
                encBuffer = Convert.FromBase64String(ArquivoPDFAssinadoB64)
            Catch ex2 As Exception
                Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex2)
                Throw New QSException(ERRO_STRINGB64_INVALIDA, ERRO_STRINGB64_INVALIDA_MSG)
            End Try
            Dim s As New MemoryStream(encBuffer)
            retorno = Geral.VerificarGERALPDF(s)
            ' A failure while closing is ignored so that it cannot replace a result that has
            ' already been computed.
            Try
                s.Close()
            Catch ex As Exception

            End Try
            s = Nothing
            VerificarPDFB64 = retorno
        Catch ex As QSException
            Call Log.EscreveLOG(ex.CodErro, ex.MsgErro, ex)
            VerificarPDFB64 = Geral.RetornaXMLErro(ex)
        Catch ex As Exception
            Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            VerificarPDFB64 = Geral.RetornaXMLErro(ex)
        End Try
    End Function

    Public Function VerificarPDF(CaminhoArquivoPDFAssinado As String) As String Implements IclsVerificaPDF.VerificarPDF
        Try
            ' Path validation sits inside the Try, so a missing or invalid path returns an error
            ' XML rather than throwing.
            Call Validacao.ValidarArquivoCaminho(CaminhoArquivoPDFAssinado, "CaminhoArquivoPDFAssinado")
            Geral.SetarLicencaELDOS()
            Dim retorno As String = Nothing
            Dim s As New IO.FileStream(CaminhoArquivoPDFAssinado, FileMode.Open, FileAccess.Read)
            ' Finally closes the file even when VerificarGERALPDF throws, so the read handle is
            ' not left open; the exception then goes on to the outer handlers.
            Try
                retorno = Geral.VerificarGERALPDF(s)
            Finally
                Try
                    s.Close()
                Catch ex As Exception

                End Try
            End Try
            s = Nothing
            VerificarPDF = retorno
        Catch ex As QSException
            Call Log.EscreveLOG(ex.CodErro, ex.MsgErro, ex)
            VerificarPDF = Geral.RetornaXMLErro(ex)
        Catch ex As Exception
            Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            VerificarPDF = Geral.RetornaXMLErro(ex)
        End Try
    End Function
End Class
