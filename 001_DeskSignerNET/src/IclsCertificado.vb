''' <summary>
''' Per ExportarCertificado's notes, the ID it takes comes from ListarCertificadosPessoais.
''' </summary>
Public Interface IclsCertificado
    Function ListarCertificadosPessoais() As String
    Function ListarCertificadosTerceiros() As String
    Function VisualizarCertificado(ByVal IDcertificado As String) As String
    Function InstalarLCR(ByVal CaminhoArquivoLCR As String, ByVal StoreName As String) As String
    Function VerificarCertificado(ByVal IDcertificado As String) As String
    Function EscolherCertificadoPessoais(ByVal XMLParametros As String) As String
	''' <summary>
    ''' Permite exportar um certificado para disco em formato PKCS.
    ''' Será aberto o diálogo de escolha de arquivo (muito provavelmente o usuário precisará digitar a extensão .cer para o arquivo gerado)
    ''' </summary>
    ''' <param name="IDcertificado">ID do certificado a ser exportado, retornado pela função ListarCertificadosPessoais()</param>
    ''' <returns>Nome do aquivo gerado</returns>
    ''' <remarks></remarks>
    Function ExportarCertificado(ByVal IDcertificado As String) As String
    ''' <summary>
    ''' The Boolean parameter shares its name with the VisualizarCertificado method. Inside an
    ''' implementation the parameter hides the method, so the method has to be called through Me.
    ''' </summary>
    Function ImportarCertificado(ByVal CertificadoB64 As String, ByVal StoreName As String, ByVal VisualizarCertificado As Boolean) As String
End Interface
