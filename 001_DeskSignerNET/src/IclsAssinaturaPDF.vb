''' <summary>
''' ERRO 6 and ERRO 7 in the remarks are ERRO_CERTIFICADO_NAO_ENCONTRADO and ERRO_CRIACAO_OBJETO in
''' Constante.
''' </summary>
Public Interface IclsAssinaturaPDF
    ''' <summary>
    ''' Assina um PDF
    ''' </summary>
    ''' <param name="CaminhoArquivoPDFEntrada">Arquivo PDF a ser assinado</param>
    ''' <param name="CaminhoArquivoPDFSaida">Arquivo PDF a ser gerado</param>
    ''' <param name="Descricao">Descriçao da assinatura</param>
    ''' <param name="IDCertificadoPessoal">ID do certificado a ser utilizado na assinatura</param>
    ''' <param name="XMLParametros"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Exceções:
    ''' <list type="bullet">
    ''' <item>ERRO 6 - Certificado para assinatura não encontrado. </item>
    ''' <item>ERRO 7 - Erro na criação do objeto no COM</item>
    ''' </list>
    ''' </remarks>
    Function AssinarPDF(ByVal CaminhoArquivoPDFEntrada As String, ByVal CaminhoArquivoPDFSaida As String, ByVal Descricao As String, ByVal IDCertificadoPessoal As String, ByVal XMLParametros As String) As String
    ''' <summary>
    ''' Base64 counterpart of AssinarPDF. It takes the PDF as text and has no output path parameter.
    ''' </summary>
    Function AssinarPDFB64(ByVal ArquivoPDFEntradaB64 As String, ByVal Descricao As String, ByVal IDCertificadoPessoal As String, ByVal XMLParametros As String) As String
End Interface
