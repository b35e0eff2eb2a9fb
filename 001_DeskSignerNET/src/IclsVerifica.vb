''' <summary>
''' Verificar is overloaded on String and Byte(), and Visual Basic chooses by argument type. Raw
''' package bytes must be passed as Byte() to reach that overload.
''' </summary>
Public Interface IclsVerifica
    ''' <summary>
    ''' Verifica integridade e validade de Assinatura digital PKCS#7
    ''' </summary>
    ''' <param name="AssinaturaCMS"></param>
    ''' <param name="XMLParametros"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Verificar(ByVal AssinaturaCMS As String, ByVal XMLParametros As String) As String
    ''' <summary>
    ''' Abre documento assinado, traz assinaturas anexadas a ele
    ''' </summary>
    ''' <param name="CaminhoArquivo">Diretório + nome do documento</param>
    ''' <param name="XMLParametros"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function AbrirDocumento(ByVal CaminhoArquivo As String, ByVal XMLParametros As String) As String
	Function VerificarAssinaturaDocumento(ByVal AssinaturaB64 As String, ByVal CaminhoArquivo As String) As String
    Function RetornarHashDocumento(ByVal CaminhoDocumento As String) As String
    Function RetornarHashStringB64(ByVal TextoB64 As String) As String
    Function VerificarString(ByVal AssinaturaB64 As String) As String
    ''' <summary>
    ''' Base64 counterpart of VerificarAssinaturaDocumento, taking the document as text instead of a
    ''' path.
    ''' </summary>
    Function VerificarAssinaturaDocumentoB64(ByVal AssinaturaB64 As String, ByVal DocumentoB64 As String) As String
    Function Verificar(ByVal AssinaturaCMS() As Byte, ByVal XMLParametros As String) As String
    Function VerificarKeyUsage(ByVal CertificadoB64 As String) As String
End Interface
