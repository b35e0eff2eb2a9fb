Imports DeskSignerNET.Geral
Imports SBCMS
Imports SBX509
Imports SBUtils
Imports SBConstants
Imports System.Text
Imports System.IO
Imports SBPDFSig
Imports SBPDF
Imports SBStrUtils
Imports SBASN1Tree
Imports SBASN1
Imports System.Xml
Imports DeskSignerNET.PRIRAVIK

Module Validacao
    ''' <summary>
    ''' Valida se a string passada é realmente um XML válido 
    ''' </summary>
    ''' <param name="strXML">XML a ser validado</param>
    ''' <param name="NomeCampo">Nome do Parametro a ser exibido em caso de erro</param>
    ''' <remarks></remarks>
    Public Sub ValidarXMLString(ByVal strXML As String, ByVal NomeCampo As String)
        If (strXML Is Nothing) Then
            Throw New PRIRAVIK.QSException(1, "Função chamada com parâmetros incorretos. Verifique documentação. Parametro " & NomeCampo & " nulo")
        End If
        If (strXML.Length <= 0) Then
            Throw New PRIRAVIK.QSException(8, "String XML inválida.")
        End If
        Dim xmDoc As XmlDocument
        xmDoc = New XmlDocument
        xmDoc.LoadXml(strXML)
        If (Not xmDoc.HasChildNodes) Then
            Throw New PRIRAVIK.QSException(8, "String XML inválida.")
        End If
        LiberarZerar(xmDoc)
    End Sub

    ''' <summary>
    ''' Valida se o conteudo desse caminho é um arquivo válido
    ''' </summary>
    ''' <param name="CaminhoArquivo">Caminho do arquivo a ser validado</param>
    ''' <param name="NomeCampo">Nome do Parametro a ser exibido em caso de erro</param>
    ''' <remarks></remarks>
    Public Sub ValidarArquivoCaminho(ByVal CaminhoArquivo As String, ByVal NomeCampo As String)
        If (CaminhoArquivo Is Nothing) Then
            Throw New PRIRAVIK.QSException(1, "Função chamada com parâmetros incorretos. Verifique documentação. Parametro " & NomeCampo & " nulo")
        End If
        If (IO.File.Exists(CaminhoArquivo) = False) Then
            Throw New PRIRAVIK.QSException(9, "Arquivo não existe. - " & CaminhoArquivo)
        End If
    End Sub

    ''' <summary>
    ''' Valida se a string de licença foi passada e se ela corresponde a uma licença válida
    ''' </summary>
    ''' <param name="Licenca">Licença a ser validada</param>
    ''' <remarks></remarks>
    Public Sub ValidarLicenca(ByVal Licenca As String)
        If (Licenca Is Nothing) Then
            Throw New PRIRAVIK.QSException(1, "Função chamada com parâmetros incorretos. Verifique documentação. Parametro Licença nao pode ser nulo(a)")
        End If
        If (Licenca.Length <= 0) Then
            Throw New PRIRAVIK.QSException(9999, "Licença inválida.")
        End If
        Dim xmDoc As XmlDocument = Nothing
        Dim DecoderUS_ASCII As System.Text.ASCIIEncoding = Nothing
        Try
            Dim licencaDecodificadaBase64 As Byte() = System.Convert.FromBase64String(Licenca)
            DecoderUS_ASCII = New System.Text.ASCIIEncoding()
            Dim licencaDecodificadaBase64UntoString = DecoderUS_ASCII.GetString(licencaDecodificadaBase64)
            xmDoc = New XmlDocument
            xmDoc.LoadXml(licencaDecodificadaBase64UntoString)
            Dim strLicence_VALIDADE As String = Nothing
            Dim strLicence_NOME As String = Nothing
            Dim strLicence_TIPO As String = Nothing
            Dim strLicence_SERIAL As String = Nothing
            strLicence_VALIDADE = xmDoc.SelectSingleNode("//LIC_VALIDADE").FirstChild.InnerText.Replace(vbCrLf, "")
            strLicence_NOME = xmDoc.SelectSingleNode("//LIC_NOME").FirstChild.InnerText.Replace(vbCrLf, "")
            strLicence_TIPO = xmDoc.SelectSingleNode("//LIC_TIPO").FirstChild.InnerText.Replace(vbCrLf, "")
            strLicence_SERIAL = xmDoc.SelectSingleNode("//LIC_SERIAL").FirstChild.InnerText.Replace(vbCrLf, "")
            If Not (IsNothing(strLicence_VALIDADE) Or IsNothing(strLicence_NOME) Or IsNothing(strLicence_TIPO) Or IsNothing(strLicence_SERIAL)) Then
                If (strLicence_VALIDADE.Length <= 0 Or strLicence_NOME.Length <= 0 Or strLicence_TIPO.Length <= 0 Or strLicence_SERIAL.Length <= 0) Then
                    Throw New PRIRAVIK.QSException(9999, "Licença inválida.")
                End If
                If (Now > Date.ParseExact(strLicence_VALIDADE, "yyyyMMdd", Nothing)) Then
                    Throw New PRIRAVIK.QSException(9999, "Licença inválida.")
                End If
            Else
                Throw New PRIRAVIK.QSException(9999, "Licença inválida.")
            End If
        Catch ex As Exception
            Throw New PRIRAVIK.QSException(9999, "Licença inválida.")
        Finally
            LiberarZerar(DecoderUS_ASCII)
            LiberarZerar(xmDoc)
        End Try
    End Sub

    ''' <summary>
    ''' Valida só se o documento foi passado
    ''' </summary>
    ''' <param name="IDCertificadoPessoal">Identificador do certificado pessoal</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ValidarIDCertificadoPessoalPassado(ByVal IDCertificadoPessoal As String) As Boolean
        If (IDCertificadoPessoal Is Nothing) Then
            Return False
        Else
            If (Trim(IDCertificadoPessoal).Length <= 0) Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Valida só se o documento corresponde a um SHA-1 válido
    ''' </summary>
    ''' <param name="IDCertificadoPessoal">Identificador do certificado pessoal</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ValidarIDCertificadoPessoalPassadoValido(ByVal IDCertificadoPessoal As String) As Boolean
        If (ValidarIDCertificadoPessoalPassado(IDCertificadoPessoal)) Then
            If (IDCertificadoPessoal.Length = 40) Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Valida se a string propriamente informada.
    ''' </summary>
    ''' <param name="Parametro">Parametro a ser validado</param>
    ''' <param name="NomeCampo">Nome do Parametro a ser exibido em caso de erro</param>
    ''' <remarks></remarks>
    Public Sub ValidarStringObrigatoria(ByRef Parametro As String, ByVal NomeCampo As String)
        If (Parametro Is Nothing) Then
            Throw New PRIRAVIK.QSException(1, "Função chamada com parâmetros incorretos. Verifique documentação. Parametro " & NomeCampo & " nulo")
        End If
        If (Parametro.Length = 0) Then
            Throw New PRIRAVIK.QSException(1, "Função chamada com parâmetros incorretos. Verifique documentação. Parametro " & NomeCampo & " nulo")
        End If
    End Sub

End Module
