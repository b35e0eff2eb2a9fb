''' <summary>
''' Signing contract. The ERRO numbers in the remarks are the values of the ERRO_ constants in
''' Constante and stay correct only while those values do.
''' MontarPacoteAssinadoDistribuido_EntradaStringB64 needs both a pre-signature and a
''' distributed-signature result, so it can only run after the steps that produce them.
''' GerarAssinatura returns Byte() where every other member returns String.
''' </summary>
Public Interface IclsAssinatura
    ''' <summary>
    ''' Faz a assinatura PKCS#7 de um arquivo gerando um arquivo .p7s.
    ''' </summary>
    ''' <param name="CaminhoArquivo"></param>
    ''' <param name="Descricao"></param>
    ''' <param name="IDCertificadoPessoal"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Exceções:
    ''' <list type="bullet">
    ''' <item>ERRO 6 - Certificado para assinatura não encontrado. Pode ser que ele esteja inválido</item>
    ''' <item>ERRO 7 - Erro na criação do objeto no COM</item>
    ''' </list>
    ''' </remarks>
    Function Assinar(ByVal CaminhoArquivo As String, ByVal Descricao As String, ByVal IDCertificadoPessoal As String, ByVal XMLParametros As String) As String

    ''' <summary>
    ''' Assina e CRIPTOGRAFA um arquivo. A assinatura é feita utilizando o certificado pessoal determinado, e a criptografia é feita de acordo com os certificados terceiros especificados.
    ''' </summary>
    ''' <param name="CaminhoArquivo"></param>
    ''' <param name="Descrição"></param>
    ''' <param name="IDCertificadoPessoal"></param>
    ''' <param name="XMLTerceiros"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Exceções:
    ''' <list type="bullet">
    ''' <item>ERRO 6 - Certificado para assinatura não encontrado. </item>
    ''' <item>ERRO 7 - Erro na criação do objeto no COM</item>
    ''' <item>ERRO 11 - String XML Parametros inválida, ou faltando parâmetro obrigatório.</item>
    ''' <item>ERRO 12 - String XML Terceiros inválida, ou está faltando certificados terceiros.</item>
    ''' <item>ERRO 13 - String PKCS#7 SignedData inválida</item>
    ''' <item>ERRO 14 - String PKCS#7 EnvelopedData inválida</item>
    ''' </list>
    ''' </remarks>
    Function AssinarCriptografar(ByVal CaminhoArquivo As String, ByVal Descrição As String, ByVal IDCertificadoPessoal As String, ByVal XMLTerceiros As String, ByVal XMLParametros As String) As String

    ''' <summary>
    ''' Cria pacote PKCS#7 com assinatura de uma string pelo certificado pessoal especificado
    ''' </summary>
    ''' <param name="Conteudo"></param>
    ''' <param name="IDCertificadoPessoal"></param>
    ''' <returns>PKCS#7 como String Base64</returns>
    ''' <remarks>
    ''' Exceções:
    ''' <list type="bullet">
    ''' <item>ERRO 6 - Certificado para assinatura não encontrado. </item>
    ''' <item>ERRO 7 - Erro na criação do objeto no COM</item>
    ''' </list>
    ''' </remarks>
    Function AssinarString(ByVal Conteudo As String, ByVal IDCertificadoPessoal As String, ByVal XMLParametros As String) As String
    ''' <summary>
    ''' Takes the same parameter list as AssinarString and has no remarks of its own. Because the
    ''' signatures match, the compiler cannot catch a call that picks the wrong one of the two.
    ''' </summary>
    Function AssinarStringLogin(ByVal Conteudo As String, ByVal IDCertificadoPessoal As String, ByVal XMLParametros As String) As String

    ''' <summary>
    ''' Cria pacote PKCS#7 com assinatura de uma string pelo certificado pessoal especificado
    ''' </summary>
    ''' <param name="DadosEntrada">Arquivo ou String</param>
    ''' <param name="IDCertificadoAssinatura"></param>
    ''' <param name="bDetached">Parametro que determina o tipo de assinatura(true = destacada, false = anexada)</param>
    ''' <param name="bAcrescentarCarimboTempo">Parametro que determina se é acrescentado carimbo de tempo</param>
    ''' <param name="XMLParametros"></param>
    ''' <returns>PKCS#7 como String Base64</returns>
    ''' <remarks>
    ''' </remarks>
    Function GerarAssinatura(ByVal DadosEntrada As String, ByVal IDCertificadoAssinatura As String,
                             ByVal bDetached As Boolean, ByVal bAcrescentarCarimboTempo As Boolean, ByVal XMLParametros As String) As Byte()

    ''' <summary>
    '''  Gera assinatura em separado usada em aplicações Web
    ''' </summary>
    ''' <param name="TextoOriginalB64">Arquivo ou String</param>
    ''' <param name="XMLParametrosAssinatura"></param>
    ''' <returns>Pre assinatura em formato String Base64</returns>
    ''' <remarks>
    ''' </remarks>
    Function PreAssinarDistribuido_EntradaTextoB64(ByVal TextoOriginalB64 As String, ByVal XMLParametrosAssinatura As String) As String

    ''' <summary>
    '''  Assina com certificado especificado
    ''' </summary>
    ''' <param name="IDCertificado"></param>
    ''' <param name="solicitacaoAssinaturaB64"></param>
    ''' <returns>Pre assinatura em formato String Base64</returns>
    ''' <remarks>
    ''' </remarks>
    Function Assinardistribuido_EntradaIDCertificado(ByVal IDCertificado As String, ByVal solicitacaoAssinaturaB64 As String) As String

    ''' <summary>
    '''  Monta pacote Assinado em aplicações Web
    ''' </summary>
    ''' <param name="preAssinaturaB64">String BASE64 .K</param>
    ''' <param name="assinaturaDistribuidaB64">String BASE64 de Retorno del acción K</param>
    ''' <param name="indiceAssinatura">Parámetro que identificam el "signable"</param>
    ''' <returns>Pre assinatura em formato String Base64</returns>
    ''' <remarks>
    ''' </remarks>
    Function MontarPacoteAssinadoDistribuido_EntradaStringB64(ByVal preAssinaturaB64 As String, ByVal assinaturaDistribuidaB64 As String, ByVal indiceAssinatura As Integer) As String
End Interface
