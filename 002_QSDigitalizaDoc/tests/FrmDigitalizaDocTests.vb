Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Threading.Tasks
Imports QSDigitalizaDoc
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

'Usa o diálogo como uma pessoa: clica nos botões, marca as opções e responde às caixas de mensagem e de arquivo com xdotool.
'O scanner é a pasta da variável QSDIGITALIZA_SCANNER (uma subpasta por scanner, um arquivo por página).
Public Class FrmDigitalizaDocTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own temp folder, named with the GUID in "N" format (32 hex
    ''' digits, no hyphens), so tests share no scanner or output files, and Dispose removes the
    ''' whole tree.
    ''' </summary>
    Private ReadOnly pasta As String = Path.Combine(Path.GetTempPath(), "qsdd" & Guid.NewGuid().ToString("N"))
    Private ReadOnly saida As String = Path.Combine(pasta, "saida")
    ''' <summary>
    ''' The scanner is the Scanner1 folder, and the environment variable points at its parent, so
    ''' each subfolder is one scanner and each file in it is one page.
    ''' </summary>
    Private ReadOnly scanner As String = Path.Combine(pasta, "scanner", "Scanner1")
    ''' <summary>
    ''' The dialog and the service process are fields so that Dispose can close and kill them even
    ''' when an assertion fails partway through a test.
    ''' </summary>
    Private frm As FrmDigitalizaDoc
    Private servico As Process

    Public Sub New()
        Directory.CreateDirectory(saida)
        Directory.CreateDirectory(scanner)
        'O diálogo carrega seus ícones pelo caminho relativo, a partir da pasta do programa
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        ' This is set on the process, and xUnit builds a new instance for every test, so it is set
        ' again before each one; SemScannerNaoDigitaliza clears it, which is why parallel runs are
        ' disabled for the assembly.
        Environment.SetEnvironmentVariable("QSDIGITALIZA_SCANNER", Path.GetDirectoryName(scanner))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Confirma may already have closed and disposed the dialog, so it is disposed only while
        ' still alive.
        If frm IsNot Nothing AndAlso Not frm.IsDisposed Then frm.Dispose()
        ' The service is killed before the folder is deleted, because it was given a subfolder of
        ' pasta to write into.
        If servico IsNot Nothing Then servico.Kill()
        ' The recursive delete removes the scanner pages, saved outputs and generated PDFs
        ' together.
        Directory.Delete(pasta, True)
    End Sub

    'Páginas 30x40 de cores diferentes no alimentador
    Private Sub Paginas(ByVal n As Integer)
        ' Pages are numbered from 1, so n = 3 writes pagina_1.png through pagina_3.png.
        For i As Integer = 1 To n
            Using b As New Bitmap(30, 40), g As Graphics = Graphics.FromImage(b)
                ' The green channel is 60 * i, which gives 60, 120 and 180 for three pages; at i =
                ' 5 it would be 300, above 255, and FromArgb would throw, so n must stay at 4 or
                ' below.
                g.Clear(Color.FromArgb(200, 60 * i, 20))
                b.Save(Path.Combine(scanner, String.Format("pagina_{0}.png", i)), Imaging.ImageFormat.Png)
            End Using
        Next
    End Sub

    Private Function Abrir(ByVal modo As clQSDigitalizaMode, ByVal tipo As clQSDigitalizaSaveTypeMode, Optional ByVal destino As String = Nothing) As FrmDigitalizaDoc
        ' If(destino, saida) uses the shared output folder unless a URL is passed, as the WebMode
        ' test does.
        frm = New FrmDigitalizaDoc With {.WorkMode = modo, .SaveTypeMode = tipo, .Destination = If(destino, saida)}
        'A caixa de arquivo do Mono abre na última pasta usada (guardada em ~/.mono), que pode já não existir
        frm.ofDlgImportar.InitialDirectory = pasta
        ' Show is non-modal, so the test keeps control and clicks the buttons itself; DoEvents
        ' lets the pending Load handling run before the first click.
        frm.Show()
        Application.DoEvents()
        Return frm
    End Function

    Private Sub Lote(ByVal n As Integer)
        Paginas(n)
        ' With the feeder box ticked, Digitalizar takes every page in the scanner folder at once;
        ' three files give three pages.
        frm.ckbxUtilBand.Checked = True
        frm.btnDigitalizar.PerformClick()
    End Sub

    Private Shared Function Xdotool(ByVal args As String) As String
        ' Output is redirected so that the window ids printed by xdotool can be read back.
        Using p As Process = Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
            Dim saida As String = p.StandardOutput.ReadToEnd()
            ' Stderr is drained and ignored; only stdout is returned.
            p.StandardError.ReadToEnd()
            p.WaitForExit()
            Return saida
        End Using
    End Function

    Private Shared Function Janelas(ByVal titulo As String) As String()
        ' xdotool prints one window id per line, and empty entries are dropped, so no match gives
        ' an empty array.
        Return Xdotool("search --onlyvisible --name """ & titulo & """").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    'Responde à próxima janela com esse título: digita o texto (o nome do arquivo), se houver, e tecla Return.
    'As teclas vão direto à janela (XSendEvent), sem modificadores: os caminhos digitados ficam em minúsculas.
    Private Shared Sub Responder(ByVal titulo As String, Optional ByVal texto As String = Nothing)
        ' Windows with this title that are already open are recorded first, so the task reacts
        ' only to one that appears after the caller's click.
        Dim antes As String() = Janelas(titulo)
        ' Task.Run returns at once; the caller then clicks, and the modal box holds PerformClick
        ' until this task answers it.
        Task.Run(Sub()
                     ' Polls up to 200 times, 100 ms apart, about 20 seconds in all, then gives up
                     ' without error and leaves the box open.
                     For i As Integer = 1 To 200
                         Dim nova As String = Janelas(titulo).Except(antes).FirstOrDefault()
                         If nova IsNot Nothing Then
                             ' The half-second pause gives the new window time to be ready for
                             ' input before keys are sent.
                             Thread.Sleep(500)
                             If texto IsNot Nothing Then Xdotool("type --window " & nova & " --delay 5 " & texto)
                             Xdotool("key --window " & nova & " Return")
                             Exit For
                         End If
                         Thread.Sleep(100)
                     Next
                 End Sub)
    End Sub

    ''' <summary>
    ''' Grey means R = G = B; only the centre pixel is checked, which is enough for the
    ''' single-colour test images.
    ''' </summary>
    Private Shared Function Cinza(ByVal b As Bitmap) As Boolean
        Dim c As Color = b.GetPixel(b.Width \ 2, b.Height \ 2)
        Return c.R = c.G AndAlso c.G = c.B
    End Function

    'Um PDF de verdade, feito pelo conversor
    Private Function PdfDeVerdade() As String
        ' Both files are written under pasta, so Dispose removes them.
        Dim jpg As String = Path.Combine(pasta, "p.jpg"), pdf As String = Path.Combine(pasta, "doc.pdf")
        Using b As New Bitmap(30, 40)
            b.Save(jpg, Imaging.ImageFormat.Jpeg)
        End Using
        ' The converter renders HTML, so a page holding one blank 30x40 JPEG comes out as a
        ' genuine PDF.
        File.WriteAllText(Path.Combine(pasta, "doc.htm"), "<img src=""" & jpg & """>")
        Call New Winnovative.WnvHtmlConvert.PdfConverter().SavePdfFromHtmlFileToFile(Path.Combine(pasta, "doc.htm"), pdf)
        Return pdf
    End Function

    ''' <summary>
    ''' Binding to port 0 lets the OS choose a free loopback port; the listener stops at once so the
    ''' port can be reused, or left unanswered for the unreachable-service case.
    ''' </summary>
    Private Shared Function PortaLivre() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        PortaLivre = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    <Fact>
    Public Sub DigitalizaUmaPaginaGiraEAdiciona()
        Paginas(1)
        Abrir(clQSDigitalizaMode.FileMode, clQSDigitalizaSaveTypeMode.OnlyTIF)
        frm.ckbxColorido.Checked = True
        frm.btnDigitalizar.PerformClick()
        ' A width of 30 before the turn and 40 after it shows that the 90-degree rotation swapped
        ' width and height.
        Assert.Equal(30, frm.CurrentView.Images(0).GetBitmapImage().Width)

        frm.rdb90.Checked = True
        Assert.Equal(40, frm.CurrentView.Images(0).GetBitmapImage().Width)
        ' Adding moves the page from CurrentView into PageViewer, leaving CurrentView empty.
        frm.btnAddImage.PerformClick()

        Assert.Equal(0, frm.CurrentView.Images.Count)
        Assert.Equal(1, frm.PageViewer.Images.Count)
        Assert.Equal(40, frm.PageViewer.Images(0).GetBitmapImage().Width)
        Assert.Equal("Página: 1 de 1", frm.gbxPages.Text)
        Assert.True(frm.btnConfirma.Enabled)
    End Sub

    <Fact>
    Public Sub DigitalizaLoteComAlimentador()
        Abrir(clQSDigitalizaMode.FileMode, clQSDigitalizaSaveTypeMode.OnlyTIF)
        Lote(3)
        Assert.Equal(3, frm.PageViewer.Images.Count)
        ' The third page comes out grey because Lote never ticks the colour box, unlike the first
        ' test.
        Assert.True(Cinza(frm.PageViewer.Images(2).GetBitmapImage()))
        ' A batch sends its pages straight to the page list, so nothing is left to add.
        Assert.False(frm.btnAddImage.Enabled)
        Assert.True(frm.btnDigitalizar.Enabled)
    End Sub

    <Fact>
    Public Sub ImportaJpgEmCinza()
        Dim jpg As String = Path.Combine(pasta, "foto.jpg")
        Using b As New Bitmap(30, 40), g As Graphics = Graphics.FromImage(b)
            g.Clear(Color.Red)
            b.Save(jpg, Imaging.ImageFormat.Jpeg)
        End Using
        Abrir(clQSDigitalizaMode.FileMode, clQSDigitalizaSaveTypeMode.OnlyTIF)
        ' Responder is armed before the click because the file box blocks PerformClick until it is
        ' answered.
        Responder("Importar Imagem", jpg)
        frm.btnImportar.PerformClick()

        Assert.Equal(1, frm.CurrentView.Images.Count)
        ' The red JPEG comes back grey, since the colour box is not ticked in this test.
        Assert.True(Cinza(frm.CurrentView.Images(0).GetBitmapImage()))
        Assert.StartsWith("Tamanho :", frm.lblTamanho.Text)
        Assert.True(frm.btnAddImage.Enabled)
    End Sub

    <Fact>
    Public Sub ImportaTifMultiPaginaEPdf()
        'Um TIF de duas páginas e um PDF de verdade, este feito pelo conversor
        Paginas(2)
        Dim tif As String = Path.Combine(pasta, "duas.tif")
        ' Loading both scanner PNGs into the viewer and saving them produces the two-page TIF.
        Dim v As New DTI.ImageMan.Winforms.Viewer
        v.Load(Path.Combine(scanner, "pagina_1.png"))
        v.Load(Path.Combine(scanner, "pagina_2.png"))
        v.Save(tif)
        Dim pdf As String = PdfDeVerdade()
        ' The upper-case copy checks that DOC.PDF is accepted and its extension is stored in lower
        ' case.
        Dim maiusculo As String = Path.Combine(pasta, "DOC.PDF")
        File.Copy(pdf, maiusculo)
        'Inválidos: texto, vazio, e um startxref além do fim do arquivo
        Dim falso As String = Path.Combine(pasta, "falso.pdf"), vazio As String = Path.Combine(pasta, "vazio.pdf"), torto As String = Path.Combine(pasta, "torto.pdf")
        File.WriteAllText(falso, "isto" & vbLf & "nao e" & vbLf & "um" & vbLf & "pdf" & vbLf)
        File.WriteAllText(vazio, "")
        ' The header is valid, but startxref points at offset 999, far past the end of this short
        ' file.
        File.WriteAllText(torto, "%PDF-1.4" & vbLf & "startxref" & vbLf & "999" & vbLf & "%%EOF" & vbLf)
        Abrir(clQSDigitalizaMode.FileMode, clQSDigitalizaSaveTypeMode.OnlyPDF)

        ' Whether the file is TIF or PDF, each valid import is kept byte for byte in ArquivoPDF,
        ' shown as one page, and enables Confirma.
        For Each arquivo As String In {tif, pdf, maiusculo}
            'O nome vai pronto na caixa de arquivo: digitado, sairia em minúsculas
            frm.ofDlgImportar.FileName = arquivo
            Responder("Importar Imagem")
            frm.btnImportar.PerformClick()
            Assert.Equal(File.ReadAllBytes(arquivo), frm.ArquivoPDF)
            Assert.Equal(Path.GetExtension(arquivo).ToLower(), frm.ArquivoExtensao)
            Assert.Equal(1, frm.PageViewer.Images.Count)
            Assert.Equal("Página: 1 de 1", frm.gbxPages.Text)
            Assert.True(frm.btnConfirma.Enabled)
        Next

        ' Each invalid file must clear what the previous valid import left behind: no bytes, no
        ' pages, "0 de 0", and Confirma disabled.
        For Each arquivo As String In {falso, vazio, torto}
            ' These paths are all lower case, so typing them through xdotool reproduces them
            ' exactly.
            Responder("Importar Imagem", arquivo)
            frm.btnImportar.PerformClick()
            Assert.Null(frm.ArquivoPDF)
            Assert.Equal(0, frm.PageViewer.Images.Count)
            Assert.Equal(0, frm.CurrentView.Images.Count)
            Assert.Equal("Página: 0 de 0", frm.gbxPages.Text)
            Assert.False(frm.btnConfirma.Enabled)
        Next

        'Em TIF, o TIF importado é gravado como está
        frm.SaveTypeMode = clQSDigitalizaSaveTypeMode.OnlyTIF
        ' The import after the three failures shows that the form recovers from the cleared state.
        Responder("Importar Imagem", tif)
        frm.btnImportar.PerformClick()
        frm.btnConfirma.PerformClick()
        Assert.Equal(File.ReadAllBytes(tif), File.ReadAllBytes(frm.NomeArquivoImagem))
    End Sub

    <Fact>
    Public Sub ImportaPdfComScannerEConfirma()
        Dim pdf As String = PdfDeVerdade()
        Abrir(clQSDigitalizaMode.FileMode, clQSDigitalizaSaveTypeMode.OnlyPDF)
        ' Confirma starts disabled while there are no pages.
        Assert.False(frm.btnConfirma.Enabled)
        Responder("Importar Imagem", pdf)
        frm.btnImportar.PerformClick()
        Assert.True(frm.btnConfirma.Enabled)
        frm.btnConfirma.PerformClick()

        Assert.Equal(clQSDigitalizaDocRetornoEnum.AllDone, CType(frm.Retorno, clQSDigitalizaDocRetornoEnum))
        ' Conteudo holds the imported PDF unchanged, encoded as Base64.
        Assert.Equal(Convert.ToBase64String(File.ReadAllBytes(pdf)), frm.Conteudo)
    End Sub

    <Fact>
    Public Sub NavegaEExcluiPaginas()
        Abrir(clQSDigitalizaMode.FileMode, clQSDigitalizaSaveTypeMode.OnlyTIF)
        Lote(3)
        ' Last shows 3 of 3 and Previous shows 2; then First followed by Next lands on 2 again.
        frm.btnLastImage.PerformClick()
        Assert.Equal("Página: 3 de 3", frm.gbxPages.Text)
        frm.btnPreviousPage.PerformClick()
        Assert.Equal("Página: 2 de 3", frm.gbxPages.Text)
        frm.btnFirstPage.PerformClick()
        frm.btnNextImage.PerformClick()
        Assert.Equal("Página: 2 de 3", frm.gbxPages.Text)

        ' Deleting asks for confirmation in a box titled Digitaliza, and Return accepts its
        ' default button.
        Responder("Digitaliza")
        frm.btnDeletePage.PerformClick()
        ' After page 2 of 3 is deleted, the view stays at position 2 of the two pages left.
        Assert.Equal("Página: 2 de 2", frm.gbxPages.Text)
        Assert.Equal(2, frm.PageViewer.Images.Count)
    End Sub

    <Fact>
    Public Sub ConfirmaSalvaTifMultiPagina()
        Abrir(clQSDigitalizaMode.FileMode, clQSDigitalizaSaveTypeMode.OnlyTIF)
        ' The file name carries minutes, so the time is taken before and after; if a minute
        ' boundary passes during the test, one of the two still matches.
        Dim antes As Date = Now
        Lote(3)
        frm.btnConfirma.PerformClick()

        Assert.Equal(clQSDigitalizaDocRetornoEnum.AllDone, CType(frm.Retorno, clQSDigitalizaDocRetornoEnum))
        Using tif As Image = Image.FromFile(frm.NomeArquivoImagem)
            Assert.Equal(3, tif.GetFrameCount(Imaging.FrameDimension.Page))
        End Using
        'Hora (0 a 23) e minuto, depois dia, mês e ano
        Assert.Contains(Path.GetFileName(frm.NomeArquivoImagem), {antes, Now}.Select(Function(t) "img_" & Format(t, "HH_mm_dd_MM_yyyy") & ".tif"))
    End Sub

    <Fact>
    Public Sub ConfirmaSalvaPdf()
        Abrir(clQSDigitalizaMode.FileMode, clQSDigitalizaSaveTypeMode.OnlyPDF)
        Lote(2)
        frm.btnConfirma.PerformClick()

        Assert.Equal(clQSDigitalizaDocRetornoEnum.AllDone, CType(frm.Retorno, clQSDigitalizaDocRetornoEnum))
        Dim pdf As String = Text.Encoding.ASCII.GetString(Convert.FromBase64String(frm.Conteudo))
        Assert.StartsWith("%PDF", pdf)
        ' Counting "/Type /Page " with its trailing space leaves out "/Type /Pages", so two
        ' scanned pages give a count of 2.
        Assert.Equal(2, pdf.Split({"/Type /Page "}, StringSplitOptions.None).Length - 1)
        ' In PDF mode the result comes back only through Conteudo, and no file is written to the
        ' destination folder.
        Assert.Empty(Directory.GetFiles(saida))
    End Sub

    <Fact>
    Public Sub WebModeEnviaAoServico()
        Dim recebidos As String = Path.Combine(pasta, "recebidos")
        Dim porta As Integer = PortaLivre()
        Dim url As String = String.Format("http://127.0.0.1:{0}/WBTest.asmx", porta)
        ' The test service runs under mono and is given the port and the folder where it stores
        ' what it receives.
        servico = Process.Start(New ProcessStartInfo("mono", String.Format("WBTestService.exe {0} {1}", porta, recebidos)) With {.UseShellExecute = False})
        ' Up to 50 tries, 200 ms apart, about 10 seconds, until the service answers the WSDL
        ' request.
        For i As Integer = 1 To 50
            Try
                Using c As New WebClient
                    c.DownloadString(url & "?wsdl")
                End Using
                Exit For
            Catch ex As WebException
                Thread.Sleep(200)
            End Try
        Next
        Abrir(clQSDigitalizaMode.WebMode, clQSDigitalizaSaveTypeMode.OnlyTIF, url)
        Lote(2)
        frm.btnConfirma.PerformClick()

        Assert.Equal(clQSDigitalizaDocRetornoEnum.AllDone, CType(frm.Retorno, clQSDigitalizaDocRetornoEnum))
        ' Single fails unless exactly one file arrived; that file must be a TIF with both pages.
        Using tif As Image = Image.FromFile(Directory.GetFiles(recebidos).Single())
            Assert.Equal(2, tif.GetFrameCount(Imaging.FrameDimension.Page))
        End Using
    End Sub

    <Fact>
    Public Sub SemScannerNaoDigitaliza()
        ' With no scanner variable, the form disables both the scan button and the scanner list.
        Environment.SetEnvironmentVariable("QSDIGITALIZA_SCANNER", Nothing)
        Abrir(clQSDigitalizaMode.FileMode, clQSDigitalizaSaveTypeMode.OnlyTIF)
        Assert.False(frm.btnDigitalizar.Enabled)
        Assert.False(frm.cbxScannerList.Enabled)
    End Sub

    <Fact>
    Public Sub ConfirmaSemFormatoOuComServicoInacessivel()
        'TIFOrPDF sem formato escolhido: avisa e continua aberto
        Abrir(clQSDigitalizaMode.FileMode, clQSDigitalizaSaveTypeMode.TIFOrPDF)
        Lote(1)
        frm.rdbPDF.Checked = False
        ' The warning box titled Digitaliza is answered while Confirma is being clicked.
        Responder("Digitaliza")
        frm.btnConfirma.PerformClick()
        ' Retorno stays None and the form stays open, which lets the same form be reused for the
        ' web attempt below.
        Assert.Equal(clQSDigitalizaDocRetornoEnum.None, CType(frm.Retorno, clQSDigitalizaDocRetornoEnum))
        Assert.False(frm.IsDisposed)
        Assert.Empty(Directory.GetFiles(saida))

        'Serviço web que não responde
        frm.WorkMode = clQSDigitalizaMode.WebMode
        ' Nothing listens on a freshly freed port, so the upload fails and Retorno becomes
        ' ErrAtTransmitDoc.
        frm.Destination = String.Format("http://127.0.0.1:{0}/WBTest.asmx", PortaLivre())
        Responder("Digitaliza")
        frm.btnConfirma.PerformClick()
        Assert.Equal(clQSDigitalizaDocRetornoEnum.ErrAtTransmitDoc, CType(frm.Retorno, clQSDigitalizaDocRetornoEnum))
    End Sub

End Class
