''' <summary>
''' Builds the response XML under a DESKSIGNER root by driving one clsXML writer, which the
''' constructor creates and starts. Callers add an INFO result element, plus an ERRO element for a
''' nonzero code. They can also add plain tags or tags with attributes, then read the text with
''' RetornaXMLSaida. Elements land under the root in call order, except with InserirSUBTAG2, which
''' nests under an existing element.
''' </summary>
Class clsXMLSaida
    Dim objXML As clsXML

    Public Sub New()
        objXML = New clsXML
        objXML.IniciaXMLWriter()

        objXML.InsereNoRAIZ("DESKSIGNER")
    End Sub

    Public Sub MontarInfo(QSExceptionINT As PRIRAVIK.QSException)
        MontarInfo(QSExceptionINT.CodErro, QSExceptionINT.MsgErro, "", QSExceptionINT.Message, "", "", "", "", "")
    End Sub

    Public Sub MontarInfo(ExceptionINT As Exception)
        ' Str(CodErroGenerico) gives "-1" and Val("-1") is -1, so the ERRO tag is
        ' always written for generic exceptions.
        MontarInfo(Str(CodErroGenerico), MsgErroGenerico, "", ExceptionINT.Message, "", "", "", "", "")
    End Sub

    Public Sub MontarInfo(CodErro As String, MsgErro As String)
        MontarInfo(CodErro, MsgErro, "", "", "", "", "", "", "")
    End Sub

    Public Sub MontarInfo(CodErro As String, MsgErro As String, CodErroWindows As String, MsgErroWindows As String, CodErroCom As String, MsgErroCom As String, SourceErroCom As String, DescrErroCom As String, Dados As String)
        ' The first InsereATRIBUTO call attaches INFO to the root. Later calls append the same
        ' node again, and it stays a single child.
        objXML.InsereTAG("INFO")
        objXML.InsereATRIBUTO("CodErroAplicacao", CodErro)
        objXML.InsereATRIBUTO("MsgErroAplicacao", MsgErro)
        objXML.InsereATRIBUTO("VERSAO", System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString())
        ' Val reads the leading number of CodErro, so "" or "0" write INFO only. A value such as
        ' "12" or "-1" also adds ERRO with seven detail attributes.
        If Val(CodErro) <> 0 Then
            objXML.InsereTAG("ERRO")
            objXML.InsereATRIBUTO("CodErroWindows", CodErroWindows)
            objXML.InsereATRIBUTO("MsgErroWindows", MsgErroWindows)
            objXML.InsereATRIBUTO("CodErroCom", CodErroCom)
            objXML.InsereATRIBUTO("MsgErroCom", MsgErroCom)
            objXML.InsereATRIBUTO("MsgSourceCom", SourceErroCom)
            objXML.InsereATRIBUTO("MsgDescrCom", DescrErroCom)
            objXML.InsereATRIBUTO("Dados", Dados)
        End If
    End Sub
    Public Sub MontarInfo()
        ' Integer zeros become the string "0" by implicit conversion, so this writes a success
        ' INFO with no ERRO.
        MontarInfo(0, "", 0, "", 0, "", "", "", "")
    End Sub
    Public Sub InsereTAG(qsAtributos As Geral.qsAtributos)
        For Each qsAtributo As KeyValuePair(Of String, String) In qsAtributos
            objXML.InsereTAG(qsAtributo.Key, qsAtributo.Value, False)
        Next
    End Sub
    Public Sub InsereTAG(NomeTAG As String, ValorTAG As String)
        objXML.InsereTAG(NomeTAG, ValorTAG, False)
    End Sub
    ''' <summary>
    ''' Only InsereATRIBUTO attaches the element to the root, so an empty qsAtributos writes
    ''' nothing.
    ''' </summary>
    Public Sub InsereTAGcomAtributo(NomeTAG As String, ValorTAG As String, qsAtributos As Geral.qsAtributos)
        objXML.InsereTAG(NomeTAG, ValorTAG, True)
        For Each lAtributo As KeyValuePair(Of String, String) In qsAtributos
            objXML.InsereATRIBUTO(lAtributo.Key, lAtributo.Value)
        Next
    End Sub
    ''' <summary>
    ''' Writes one NomeTAG element per registro, with the key as its text and the shared atributos
    ''' set on each.
    ''' </summary>
    Public Sub InsereTAGcomAtributo(NomeTAG As String, qsRegistros As Geral.qsRegistros)
        For Each lregistro As KeyValuePair(Of String, String) In qsRegistros
            InsereTAGcomAtributo(NomeTAG, lregistro.Key, qsRegistros.atributos)
        Next
    End Sub
    Public Sub InsereDados(Dados As Geral.qsRegistros)

    End Sub
    Public Sub InserirTAG2(NomeTAG As String, ValorTAG As String,
                           ByVal atributos As Dictionary(Of String, String))
        objXML.InserirTAG2(NomeTAG, ValorTAG, atributos)
    End Sub
    ''' <summary>
    ''' Nests the new element under the last NomeTAG element in the document. If none exists,
    ''' nothing is added.
    ''' </summary>
    Public Sub InserirSUBTAG2(NomeTAG As String, NomeSUBTAG As String, ValorTAG As String,
                           ByVal atributos As Dictionary(Of String, String))
        objXML.InserirSUBTAG2(NomeTAG, NomeSUBTAG, ValorTAG, atributos)
    End Sub
    ''' <summary>
    ''' Returns Geral.formatXML's output, or the unformatted OuterXml when that is Nothing.
    ''' </summary>
    Public Sub RetornaXMLSaida(ByRef retSTR As String)
        objXML.RetornaXML(retSTR)
    End Sub
End Class
