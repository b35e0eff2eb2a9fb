Imports System.Text

Public Class clsPDFCreatorTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own folder under the temp
    ''' path, named with a dash-free GUID so runs do not collide.
    ''' </summary>
    Private ReadOnly pasta As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "qspdf-" & Guid.NewGuid().ToString("N"))).FullName

    ''' <summary>
    ''' Reads CodErroAplicacao from the first INFO element anywhere in the result; if the attribute
    ''' is absent, .Value is read on Nothing and the test fails with an exception.
    ''' </summary>
    Private Shared Function Codigo(xml As String) As String
        Dim doc As New Xml.XmlDocument
        doc.LoadXml(xml)
        Return doc.SelectSingleNode("//INFO/@CodErroAplicacao").Value
    End Function

    ''' <summary>
    ''' Returns the full path of a small text file in the test folder, ready to be joined with ";"
    ''' into an input list.
    ''' </summary>
    Private Function Documento(nome As String) As String
        Dim caminho As String = Path.Combine(pasta, nome)
        File.WriteAllText(caminho, "conteudo de " & nome)
        Return caminho
    End Function

    <Fact>
    Public Sub NaoSeDeclaraSeguroParaChamadorOuDadosNaoConfiaveis()
        Dim iidIDispatch As New Guid("00020400-0000-0000-C000-000000000046")
        Dim suportadas, ativas As clsPDFCreator.IObjectSafetyOpts
        Using gerador As New clsPDFCreator
            Dim seguranca As clsPDFCreator.IObjectSafety = gerador
            seguranca.GetInterfaceSafetyOptions(iidIDispatch, suportadas, ativas)
            ' OR-ing the two masks lets one assertion require that neither the supported nor the
            ' enabled options carry any flag.
            Assert.Equal(0, CInt(suportadas Or ativas))
            Assert.NotEqual(clsPDFCreator.IObjectSafetyRetVals.S_OK, seguranca.SetInterfaceSafetyOptions(iidIDispatch, clsPDFCreator.IObjectSafetyOpts.INTERFACESAFE_FOR_UNTRUSTED_CALLER, clsPDFCreator.IObjectSafetyOpts.INTERFACESAFE_FOR_UNTRUSTED_CALLER))
        End Using
    End Sub

    <Fact>
    Public Sub GerarPDF_JuntaOsDocumentosEmUmPDF()
        Dim saida As String = Path.Combine(pasta, "saida.pdf")
        Using gerador As New clsPDFCreator
            ' Code "0" is success; the PDF must then report two pages and hold each input's file
            ' name as a string literal.
            Assert.Equal("0", Codigo(gerador.GerarPDF(Documento("a.txt") & ";" & Documento("b.txt"), saida)))
        End Using
        Dim pdf As String = Encoding.ASCII.GetString(File.ReadAllBytes(saida))
        Assert.StartsWith("%PDF-", pdf)
        Assert.Contains("/Count 2", pdf)
        Assert.Contains("(a.txt)", pdf)
        Assert.Contains("(b.txt)", pdf)
    End Sub

    <Fact>
    Public Sub GeraArquivoEntrada_DecodificaAsEntradasEGeraOPDF()
        Dim nome1 As String = "qspdf-" & Guid.NewGuid().ToString("N") & ".txt"
        Dim nome2 As String = "qspdf-" & Guid.NewGuid().ToString("N") & ".txt"
        Dim entrada As String = pasta & "\entrada.txt"
        ' Entry format is name, "|", Base64 content, ";", with a trailing ";" after the last
        ' entry; names carry no folder.
        File.WriteAllText(Path.Combine(pasta, "entrada.txt"), nome1 & "|" & Convert.ToBase64String(Encoding.UTF8.GetBytes("um")) & ";" & nome2 & "|" & Convert.ToBase64String(Encoding.UTF8.GetBytes("dois")) & ";")
        Using gerador As New clsPDFCreator
            ' Output is passed empty; the check that follows expects Petição.pdf next to the entry
            ' file.
            Assert.Equal("0", Codigo(gerador.geraArquivoEntrada(entrada, "")))
        End Using
        Dim pdf As String = Encoding.ASCII.GetString(File.ReadAllBytes(Path.Combine(pasta, "Petição.pdf")))
        Assert.Contains("(" & nome1 & ")", pdf)
        Assert.Contains("(" & nome2 & ")", pdf)
        ' On success both the entry file and a decoded document are removed.
        Assert.False(File.Exists(Path.Combine(pasta, "entrada.txt")))
        Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), nome1)))
    End Sub

    <Fact>
    Public Sub GerarPDF_RecusaEntradaAusenteOuSemProgramaESaidaSemAcesso()
        ' The default printer is set beforehand and must be unchanged after the failing calls.
        Dim impressora As New Global.PDFCreator.StandIn.PDFCreatorPrinter With {.cDefaultPrinter = "Impressora do escritorio"}
        Using gerador As New clsPDFCreator
            ' Expected codes: "8" when any listed input is missing, "9" when the output folder
            ' does not exist, "6" when an input has no extension.
            Assert.Equal("8", Codigo(gerador.GerarPDF(Documento("a.txt") & ";" & Path.Combine(pasta, "falta.txt"), Path.Combine(pasta, "saida.pdf"))))
            Assert.Equal("9", Codigo(gerador.GerarPDF(Documento("a.txt"), Path.Combine(pasta, "nao", "existe", "saida.pdf"))))
            Assert.Equal("6", Codigo(gerador.GerarPDF(Documento("a.txt") & ";" & Documento("sem_extensao"), Path.Combine(pasta, "saida.pdf"))))
        End Using
        Assert.Equal("Impressora do escritorio", impressora.cDefaultPrinter)
        Assert.False(File.Exists(Path.Combine(pasta, "saida.pdf")))
    End Sub

    <Fact>
    Public Sub GeraArquivoEntrada_RecusaNomeOuEntradaForaDaPastaTemporaria()
        Dim fora As String = "qspdf-" & Guid.NewGuid().ToString("N") & ".txt"
        ' A "../" name would land in the temp path's parent; the call must return the plain string
        ' "False" rather than XML and write nothing.
        File.WriteAllText(Path.Combine(pasta, "entrada.txt"), "../" & fora & "|" & Convert.ToBase64String(Encoding.UTF8.GetBytes("x")) & ";")
        Using gerador As New clsPDFCreator
            Assert.Equal("False", gerador.geraArquivoEntrada(pasta & "\entrada.txt", ""))
        End Using
        Assert.False(File.Exists(Path.GetFullPath(Path.Combine(Path.GetTempPath(), "..", fora))))
        Assert.False(File.Exists(Path.Combine(pasta, "Petição.pdf")))

        ' O próprio arquivo de entradas também fica na pasta temporária: fora dela não é lido nem apagado
        Dim entradaFora As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), fora)
        ' This entry file sits in the user profile, outside the temp folder, so it must stay in
        ' place; the Finally deletes it whatever the asserts do.
        File.WriteAllText(entradaFora, fora & "|" & Convert.ToBase64String(Encoding.UTF8.GetBytes("x")) & ";")
        Try
            Using gerador As New clsPDFCreator
                Assert.Equal("False", gerador.geraArquivoEntrada(entradaFora, ""))
            End Using
            Assert.True(File.Exists(entradaFora))
        Finally
            File.Delete(entradaFora)
        End Try
    End Sub
End Class
