''' <summary>
''' Recipients come only from XMLTerceiros. Unlike AssinarCriptografar, no personal certificate ID
''' is taken, so nothing here selects a signer.
''' </summary>
Public Interface IclsCriptografia
    ''' <summary>
    '''  Criptografa um arquivo
    ''' </summary>
    ''' <param name="CaminhoArquivo">Nome do arquivo a ser criptografado</param>
    ''' <param name="XMLTerceiros">String XML contendo conj. de certificados terceiros</param>
    ''' <param name="XMLParametros"></param>
    ''' <returns>Arquivo criptografado, em formato PKCS#7</returns>
    ''' <remarks>Retorna o arquivo criptografado, em formato PKCS#7</remarks>
    Function Criptografar(ByVal CaminhoArquivo As String, ByVal XMLTerceiros As String, ByVal XMLParametros As String) As String
End Interface
