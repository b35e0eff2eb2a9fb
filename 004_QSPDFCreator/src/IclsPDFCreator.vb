Public Interface IclsPDFCreator
    ''' <summary>
    ''' Imprime os documentos de entrada no PDFCreator e os combina em um único PDF
    ''' </summary>
    ''' <param name="CaminhoArquivosEntrada">Caminhos dos documentos de entrada, separados por ";"</param>
    ''' <param name="CaminhoArquivoSaida">Caminho do PDF a gerar</param>
    ''' <returns>XML com o código e a mensagem do resultado</returns>
    Function GerarPDF(ByVal CaminhoArquivosEntrada As String, ByVal CaminhoArquivoSaida As String) As String
    ''' <summary>
    ''' Lê um arquivo de entradas "nome|base64;", grava cada documento na pasta temporária e gera o PDF
    ''' </summary>
    ''' <param name="CaminhoBase64">Caminho do arquivo de entradas, na pasta temporária</param>
    ''' <param name="saida">Saída</param>
    ''' <returns>XML do resultado de GerarPDF, ou False</returns>
    Function geraArquivoEntrada(ByVal CaminhoBase64 As String, ByVal saida As String) As String
End Interface
