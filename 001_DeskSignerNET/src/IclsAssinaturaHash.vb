''' <summary>
''' Both overloads are named Assinar, and Visual Basic picks one by argument type. A String argument
''' always reaches the Base64 overload, and only a Byte() reaches the raw-hash one. Either way the
''' returned PKCS#7 is not attached to any document by this call.
''' </summary>
Public Interface IclsAssinaturaHash

    ''' <summary>
    ''' Gera assinatura a partir de um hash em formato Base64
    ''' </summary>
    ''' <param name="HashBase64">Hash Base64 a ser assinado</param>
    ''' <param name="Descricao">Descrição ou comentário da assinatura</param>
    ''' <param name="IDCertificadoPessoal">ID do certificado a ser utilizado (obtido via ListarCertificadosPessoais)</param>
    ''' <param name="XMLParametros">XML contendo opções de assinatura</param>
    ''' <returns>Pacote PKCS#7. Deve ser anexado manualmente ao documento</returns>
    Function Assinar(ByVal HashBase64 As String, ByVal Descricao As String, ByVal IDCertificadoPessoal As String, ByVal XMLParametros As String) As String

    ''' <summary>
    ''' Gera assinatura a partir de um hash em formato textual. Deve ser passado em conjuto um conjunto de bytes, não a codificação textual do mesmo
    ''' </summary>
    ''' <param name="Hash">Hash a ser assinado(vetor de bytes)</param>
    ''' <param name="Descricao">Descrição ou comentário da assinatura</param>
    ''' <param name="IDCertificadoPessoal">ID do certificado a ser utilizado (obtido via ListarCertificadosPessoais)</param>
    ''' <param name="XMLParametros">XML contendo opções de assinatura</param>
    ''' <returns>Pacote PKCS#7. Deve ser anexado manualmente ao documento</returns>
    Function Assinar(ByVal Hash() As Byte, ByVal Descricao As String, ByVal IDCertificadoPessoal As String, ByVal XMLParametros As String) As String
End Interface
