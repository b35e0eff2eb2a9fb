Public Interface IclsPKCS7
    ''' <summary>
    ''' Retorna informações sobre um pacote assinado PKCS#7
    ''' </summary>
    ''' <param name="StringAssinada">Pacote PKCS7. String Base64</param>
    ''' <param name="XMLParametros">XMLParametros</param>
    ''' <returns>Informações sobre o pacote PKCS7, em XML</returns>
    ''' <remarks>Retorna informações sobre um pacote assinado PKCS#7</remarks>
    Function AbrePacote(ByVal StringAssinada As String, ByVal XMLParametros As String) As String
    ''' <summary>
    ''' The only member here that takes a file path. AbrePacote works on the Base64 package text
    ''' alone.
    ''' </summary>
    Function SalvarPKCS(ByVal CaminhoPKCS As String, ByVal ConteudoPKCS As String) As String
End Interface
