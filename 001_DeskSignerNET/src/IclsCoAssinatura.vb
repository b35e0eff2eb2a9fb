''' <summary>
''' CoAssinar and CoAssinarCriptografar take the same arguments as Assinar and AssinarCriptografar
''' in IclsAssinatura. PreCOAssinarDistribuido_EntradaTextoB64 adds the already signed package to
''' PreAssinarDistribuido's arguments. A detached package supplied without its original document has
''' its own code, ERRO_ASSINATURA_DETACHED_DOCTO_NINFORMADO (63).
''' </summary>
Public Interface IclsCoAssinatura
    ''' <summary>
    '''Cria um pacote CMS SignedData com duas assinaturas destacadas. O arquivo original deve ser fornecido.
    ''' </summary>
    ''' <param name="CaminhoArquivo"></param>
    ''' <param name="Descricao"></param>
    ''' <param name="IDCertificadoPessoal"></param>
    ''' <param name="XMLParametros"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function CoAssinar(ByVal CaminhoArquivo As String, ByVal Descricao As String, ByVal IDCertificadoPessoal As String, ByVal XMLParametros As String) As String
    ''' <summary>
    '''Cria um pacote CMS SignedData com duas assinaturas e anexando o conteudo primitivo ao pacote CMS. O arquivo original deve ser fornecido.
    ''' </summary>
    ''' <param name="CaminhoArquivo"></param>
    ''' <param name="Descricao"></param>
    ''' <param name="IDCertificadoPessoal"></param>
    ''' <param name="XMLParametros"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function CoAssinarCriptografar(ByVal CaminhoArquivo As String, ByVal Descricao As String, ByVal IDCertificadoPessoal As String, ByVal XMLTerceiros As String, ByVal XMLParametros As String) As String
    ''' <summary>
    '''Cria um pacote CMS SignedData com duas assinaturas destacadas. O arquivo original deve ser fornecido.
    ''' </summary>
    ''' <param name="PKCS7entrada"></param>
    ''' <param name="Descricao"></param>
    ''' <param name="IDCertificadoPessoal"></param>
    ''' <param name="XMLParametros"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function CoAssinarString(ByVal PKCS7entrada As String, ByVal Descricao As String, ByVal IDCertificadoPessoal As String, ByVal XMLParametros As String) As String
    ''' <summary>
    '''Cria uma coassinatura em outro canal
    ''' </summary>
    ''' <param name="TextoOriginalB64"></param>
    ''' <param name="PAcoteAssinadoB64"></param>
    ''' <param name="XMLParametrosAssinatura"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function PreCOAssinarDistribuido_EntradaTextoB64(ByVal TextoOriginalB64 As String, ByVal PAcoteAssinadoB64 As String, ByVal XMLParametrosAssinatura As String) As String

End Interface
