Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports DeskSignerNET.PRIRAVIK

''' <summary>
''' O servidor de carimbo de tempo de stubs/TSA, iniciado sob Mono em portas livres (HTTP e TCP) para
''' os testes desta classe; o campo do hash no formulário multipart é "hash".
''' </summary>
Public Class ServidorTSA
    Implements IDisposable
    Public ReadOnly PortaHttp As Integer = PortaLivre(), PortaTcp As Integer = PortaLivre()
    Private ReadOnly processo As Process

    Public Sub New()
        ' .../001_DeskSignerNET/tests/bin/<Configuração>/net48 -> .../stubs/TSA/bin/<Configuração>/net48
        Dim saida As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar))
        Dim exe = Path.Combine(saida.Parent.Parent.Parent.Parent.Parent.FullName, "stubs", "TSA", "bin", saida.Parent.Name, "net48", "TSA.exe")
        processo = Process.Start(New ProcessStartInfo("mono", """" & exe & """ " & PortaHttp & " " & PortaTcp & " hash") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        If Not If(processo.StandardOutput.ReadLine(), "").StartsWith("TSA ready") Then Throw New InvalidOperationException("TSA não iniciou: " & exe)
    End Sub

    Public ReadOnly Property UrlHttp As String
        Get
            Return "http://127.0.0.1:" & PortaHttp & "/"
        End Get
    End Property

    Public Shared Function PortaLivre() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        PortaLivre = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        processo.Kill()
        processo.Dispose()
    End Sub
End Class

''' <summary>
''' Carimbos de tempo pelos três caminhos (HTTP, formulário multipart, TCP do nCipher) e a leitura de
''' volta. InserirCarimboTempo pede licença: o teste começa em clsPRIRAVIK.InserirCarimboTempoAssinatura.
''' </summary>
Public Class CarimboTempoTests
    Implements IClassFixture(Of ServidorTSA)
    Private Const Params As String = "<PARAMETROS><DETACHED>NAO</DETACHED><HASH_OID>2.16.840.1.101.3.4.2.1</HASH_OID></PARAMETROS>"
    Private ReadOnly tsa As ServidorTSA

    Public Sub New(tsa As ServidorTSA)
        Me.tsa = tsa
    End Sub

    Private Shared Function Hex(dados As Byte()) As String
        Return BitConverter.ToString(dados).Replace("-", "")
    End Function

    Private Shared Function Consultar(token As Byte(), atributo As String) As String
        Return Valor(New clsCarimboTempo().ConsultarCarimboTempo(token, "<XMLParam/>"), "//CARIMBO_TEMPO/@" & atributo)
    End Function

    Private Shared Function Carimbos(cms As Byte()) As String
        Dim verif = New clsVerifica().Verificar(cms, Params)
        Assert.Equal("VALIDA", Valor(verif, "//ASSINATURA"))
        Assert.Equal("TSA stand-in", Valor(verif, "//CARIMBO_TEMPO_ASSINATURA_DADO/@TSP_CN_NAME"))
        Return Valor(verif, "//CARIMBO_TEMPO_ASSINATURA/@QtdeRegistros")
    End Function

    <Fact>
    Sub GerarCarimboTempo_Http_ConsultaDevolveOHashEnviado()
        Dim hash = Hex(SHA256.Create().ComputeHash(Encoding.ASCII.GetBytes("Documento")))
        Dim token = New clsCarimboTempo().GerarCarimboTempo("", "<XMLParam><URL_CARIMBO_TEMPO>" & tsa.UrlHttp & "</URL_CARIMBO_TEMPO></XMLParam>", hash)
        Assert.Equal(hash, Consultar(token, "TSP_HASH_ASSINADO"), ignoreCase:=True)
        Assert.Equal("TSA stand-in", Consultar(token, "TSP_CN_NAME"))
        token = New clsCarimboTempo().GerarCarimboTempo("Declaração", "<XMLParam><URL_CARIMBO_TEMPO>" & tsa.UrlHttp & "</URL_CARIMBO_TEMPO></XMLParam>")
        Assert.Equal(Hex(SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("Declaração"))), Consultar(token, "TSP_HASH_ASSINADO"), ignoreCase:=True)
    End Sub

    <Fact>
    Sub GerarCarimboTempo_NCipherPorTcp_ConsultaDevolveOHashDosDados()
        For Each dados In {"Documento", "Declaração"}
            Dim token = New clsCarimboTempo().GerarCarimboTempo(dados, "<XMLParam><URL_CARIMBO_TEMPO_THALES_NCHIPER>127.0.0.1</URL_CARIMBO_TEMPO_THALES_NCHIPER>" &
                "<PORTA_CARIMBO_TEMPO_THALES_NCHIPER>" & tsa.PortaTcp & "</PORTA_CARIMBO_TEMPO_THALES_NCHIPER>" &
                "<HASHOID_CARIMBO_TEMPO_THALES_NCHIPER>1.3.14.3.2.26</HASHOID_CARIMBO_TEMPO_THALES_NCHIPER></XMLParam>")
            Assert.Equal(Hex(SHA1.Create().ComputeHash(Encoding.UTF8.GetBytes(dados))), Consultar(token, "TSP_HASH_ASSINADO"), ignoreCase:=True)
        Next
    End Sub

    <Fact>
    Sub InserirCarimboTempoAssinatura_Multipart_VerificarListaOCarimbo()
        Dim cms = New clsAssinatura().GerarAssinatura("Dados", Thumb, False, False, "")
        Dim cliente As New QSTSPClient With {.URL = tsa.UrlHttp, .MultiPartPARAM = New Dictionary(Of String, String) From {{"sistema", "testes"}, {"hash", "***QSHASH***"}}}
        Dim saida As Stream = New MemoryStream
        Call New clsPRIRAVIK().InserirCarimboTempoAssinatura(New MemoryStream(cms), Nothing, cliente, saida)
        Assert.Equal("1", Carimbos(CType(saida, MemoryStream).ToArray()))

        ' Uma página de erro no lugar do carimbo não é sucesso.
        cliente.URL = "http://127.0.0.1:" & ServidorTSA.PortaLivre() & "/"
        Dim pagina As New HttpListener
        pagina.Prefixes.Add(cliente.URL)
        pagina.Start()
        pagina.BeginGetContext(Sub(r)
                                   Dim resposta = pagina.EndGetContext(r).Response
                                   resposta.OutputStream.Write(Encoding.ASCII.GetBytes("<html>erro</html>"), 0, 17)
                                   resposta.Close()
                               End Sub, Nothing)
        Dim resultado, falha As Integer, token As Byte() = Nothing
        cliente.Timestamp(New Byte(31) {}, resultado, falha, token)
        pagina.Stop()
        Assert.NotEqual(0, resultado)
        Assert.Null(token)
    End Sub

    <Fact>
    Sub InserirCarimboTempo_SemLicenca_Recusa9999()
        Dim c As New clsCarimboTempo With {.Autorizacao = "sem licenca"}
        Assert.Equal("9999", Codigo(c.InserirCarimboTempo("", "<XMLParam><URL_CARIMBO_TEMPO>" & tsa.UrlHttp & "</URL_CARIMBO_TEMPO></XMLParam>")))
    End Sub

    <Fact>
    Sub GerarAssinatura_ComCarimboTempo()
        Assert.Equal("1", Carimbos(New clsAssinatura().GerarAssinatura("Dados", Thumb, False, True, "<XMLParam><URL_CARIMBO_TEMPO>" & tsa.UrlHttp & "</URL_CARIMBO_TEMPO></XMLParam>")))
    End Sub

    <Fact>
    Sub Erros_SemEndereco11_ServidorInalcancavelNothing_TokenInvalido3()
        Dim ex = Assert.Throws(Of PRIRAVIK.QSException)(Function() New clsCarimboTempo().GerarCarimboTempo("Documento", "<XMLParam><OUTRO>x</OUTRO></XMLParam>"))
        Assert.Equal(11, ex.CodErro)
        Assert.Null(New clsCarimboTempo().GerarCarimboTempo("Documento", "<XMLParam><URL_CARIMBO_TEMPO>http://127.0.0.1:" & ServidorTSA.PortaLivre() & "/</URL_CARIMBO_TEMPO></XMLParam>"))
        Assert.Equal("3", Codigo(New clsCarimboTempo().ConsultarCarimboTempo(Encoding.ASCII.GetBytes("não é um carimbo"), "<XMLParam/>")))
    End Sub
End Class
