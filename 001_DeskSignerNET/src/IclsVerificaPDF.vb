Public Interface IclsVerificaPDF

    ''' <summary>
    ''' Verifica um PDF assinado
    ''' </summary>
    ''' <param name="CaminhoArquivoPDFAssinado">Caminho do arquivo PDF assinado</param>
    ''' <returns>Resultado da verificação</returns>
    ''' <remarks>
    ''' Exceções:
    ''' <list type="bullet">
    ''' <item>ERRO 22 - Arquivo inválido.</item>
    ''' </list>
    ''' </remarks>
    Function VerificarPDF(ByVal CaminhoArquivoPDFAssinado As String) As String
    ''' <summary>
    ''' Takes the signed PDF as Base64 text instead of a path. ERRO 22 in VerificarPDF's remarks is
    ''' ERRO_ARQUIVO_INVALIDO.
    ''' </summary>
    Function VerificarPDFB64(ByVal ArquivoPDFAssinadoB64 As String) As String
End Interface
