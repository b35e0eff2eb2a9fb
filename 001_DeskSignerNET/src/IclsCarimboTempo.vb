''' <summary>
''' InserirCarimboTempo takes the package as a String, while ConsultarCarimboTempo takes Byte(), the
''' type GerarCarimboTempo returns. The empty-string default for Hash is compiled into each calling
''' assembly, so changing it reaches callers only after they are rebuilt.
''' </summary>
Public Interface IclsCarimboTempo

    ''' <summary>
    ''' Acrescenta carimbo de tempo em pacote PKCS#7
    ''' </summary>
    ''' <param name="AssinaturaCMS">Pacote PKCS#7</param>
    ''' <param name="XMLParametros"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Parâmetros opcionais que podem ser utilizados:
    ''' <list type="bullet">
    ''' <item>TSAURL: URL da TSA</item>
    ''' <item>TSAUSER: Login de acesso ao URL da TSA</item>
    ''' <item>TSAPASS: Senha de acesso ao URL da TSA</item>
    ''' </list>
    ''' </remarks>
    Function InserirCarimboTempo(ByVal AssinaturaCMS As String, ByVal XMLParametros As String) As String
    ''' <summary>
    ''' Retorna informações sobre um carimbo de tempo anexado a um pacote assinado PKCS#7
    ''' </summary>
    ''' <param name="CarimboTempo">Carimbo de Tempo</param>
    ''' <param name="XMLParametros"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function ConsultarCarimboTempo(ByVal CarimboTempo() As Byte, ByVal XMLParametros As String) As String
    ''' <summary>
    ''' Gera carimbo de tempo independentemente de pacote CMS
    ''' </summary>
    ''' <param name="Dados">Podeser um arquivo(PATH+ARQUIVO) ou String</param>
    ''' <param name="XMLParametros"></param>
    ''' <param name="Hash"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Function GerarCarimboTempo(ByVal Dados As String, ByVal XMLParametros As String, Optional ByVal Hash As String = "") As Byte()
End Interface
