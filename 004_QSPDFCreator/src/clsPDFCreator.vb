Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Windows.Forms
Imports PDFCreator
Imports System.IO


''' <summary>
''' Converts a semicolon-separated list of local documents into one PDF by printing each to the
''' PDFCreator virtual printer and combining the queued jobs, and exposes that to COM callers.
''' geraArquivoEntrada takes a temp-folder text file of name|base64 entries, writes each entry out
''' as a file under the temp folder, passes the list to GerarPDF, then deletes the written files.
''' GerarPDF lazily starts a PDFCreator instance through InicializaPDFCREATOR and keeps it in
''' _PDFCreator for later calls until Dispose calls FecharPDFCREATOR. Completion is signalled by the
''' eReady event setting ReadyState, which GerarPDF polls while pumping messages with
''' Application.DoEvents. Results are returned as XML strings built by RetornaXMLErro, with code "0"
''' for success.
''' </summary>
<ComClass(clsPDFCreator.ClassId, clsPDFCreator.InterfaceId, clsPDFCreator.EventsId)> _
Public Class clsPDFCreator
    Implements IDisposable
    Implements IclsPDFCreator
    Implements IObjectSafety

#Region "COM GUIDs"
    Public Const ClassId As String = "30c734f7-28cd-473e-a672-e5bc2eba346e"
    Public Const InterfaceId As String = "30c9909a-4cfa-441a-a3c2-3fefd14b9164"
    Public Const EventsId As String = "3f43dd0b-b167-46c8-9e79-48d30739a1fa"
#End Region

#Region "Declarações"

    ' clsPDFCreator
    Dim ReadyState As Boolean
    ''' <summary>
    ''' PDFCreator COM object whose eReady and eError events drive the handlers below; Nothing until
    ''' InicializaPDFCREATOR creates it and again after FecharPDFCREATOR.
    ''' </summary>
    Dim WithEvents _PDFCreator As PDFCreator.clsPDFCreator
    ''' <summary>
    ''' Holds the last error object read in the eError handler.
    ''' </summary>
    Dim pErr As clsPDFCreatorError

#End Region

#Region "Implementação IObjectSafety"

    Public Function GetInterfaceSafetyOptions(ByRef riid As System.Guid, <Out()> ByRef supportedOpts As IObjectSafetyOpts, <Out()> ByRef enabledOpts As IObjectSafetyOpts) As IObjectSafetyRetVals Implements IObjectSafety.GetInterfaceSafetyOptions
        ' Reports no supported and no enabled safety options for any interface.
        supportedOpts = 0
        enabledOpts = 0

        Return IObjectSafetyRetVals.S_OK
    End Function

    Public Function SetInterfaceSafetyOptions(ByRef riid As System.Guid, ByVal optsMask As IObjectSafetyOpts, ByVal enabledOpts As IObjectSafetyOpts) As IObjectSafetyRetVals Implements IObjectSafety.SetInterfaceSafetyOptions

        ' Lê, grava, apaga e imprime arquivos locais: não é seguro para chamadores nem dados não confiáveis
        Return IObjectSafetyRetVals.E_NOINTERFACE
    End Function

#End Region

    ''' <summary>
    ''' Only logs; the PDFCreator instance is not created here but on the first GerarPDF call.
    ''' </summary>
    Public Sub New()
        Try
            EscreveLOGMsg("clsPDFCreator - New")
        Catch ex As Exception
            EscreveLOG(ex)
        End Try
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Set after the first Dispose so PDFCreator is closed at most once.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        Try
            ' The flag is set even if closing fails, so a second Dispose never retries the close.
            If Not Me.disposedValue Then
                FecharPDFCREATOR()
            End If
            Me.disposedValue = True
        Catch ex As Exception
            EscreveLOG(ex)
        End Try
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            EscreveLOGMsg("clsPDFCreator - IDisposable.Dispose")
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            ' No finalizer is declared here, so this only matters for a subclass that adds one.
            GC.SuppressFinalize(Me)
        Catch ex As Exception
            EscreveLOG(ex)
        End Try
    End Sub
#End Region

#Region "Métodos de serviço locais"
    Private Sub _PDFCreator_eError() Handles _PDFCreator.eError
        ' Copies the current error from the PDFCreator object so its description can be logged.
        pErr = _PDFCreator.cError
        EscreveLOGMsg(pErr.Description)
    End Sub
    Private Sub _PDFCreator_eReady() Handles _PDFCreator.eReady
        Try
            EscreveLOGMsg("clsPDFCreator - _PDFCreator_eReady")
            ' Holds the printer again once a job finishes, so no further job is processed until
            ' GerarPDF releases it; setting ReadyState ends the wait loop in GerarPDF.
            _PDFCreator.cPrinterStop = True
            ReadyState = True
        Catch ex As Exception
            EscreveLOG(ex)
        End Try
    End Sub
#End Region

#Region "Propriedades"

#End Region

#Region "Métodos e Funções"

    ''' <summary>
    ''' Validates every input path, starts PDFCreator, checks the output path is writable, points
    ''' autosave at the output folder and file name, then prints each input, combines them and waits
    ''' for eReady. Returned XML codes: "8" missing input, "9" output not writable, "6" no
    ''' application to print an input, "-1" not finished in time, "0" success.
    ''' </summary>
    Public Function GerarPDF(ByVal CaminhoArquivosEntrada As String, ByVal CaminhoArquivoSaida As String) As String Implements IclsPDFCreator.GerarPDF
        Dim DefaultPrinter As String = Nothing
        Try

            Dim nTiff As Long = 0

            EscreveLOGMsg("clsPDFCreator - gerarPDF - entrando")
            ' An empty input string yields one empty entry, which fails the existence check and
            ' returns code "8".
            Dim ArquivosEntrada() As String = Split(CaminhoArquivosEntrada, ";")
            EscreveLOGMsg("clsPDFCreator - gerarPDF - ArquivosEntrada.Length = " & ArquivosEntrada.Length.ToString)
            For iCnt As Integer = 0 To ArquivosEntrada.Length - 1
                ' Every file is checked before anything is printed, so one missing file aborts the
                ' whole run.
                If Not System.IO.File.Exists(ArquivosEntrada(iCnt)) Then
                    EscreveLOGMsg("clsPDFCreator - gerarPDF - arquivo de entrada nao existe = " & ArquivosEntrada(iCnt))
                    Return RetornaXMLErro("8", "Documento de entrada não encontrado. Documento = " & ArquivosEntrada(iCnt))
                End If
            Next

            Dim Sucesso As Boolean = False
            ' The returned XML is used only on failure; on success it is discarded.
            Dim RetXmlErr As String = InicializaPDFCREATOR(Sucesso, CaminhoArquivoSaida)
            If Not Sucesso Then
                Return RetXmlErr
            End If

            ' Valida se consegue gerar o arquivo no caminho
            Dim ArquivoSaida As New IO.FileInfo(CaminhoArquivoSaida)
            Dim Writer As System.IO.FileStream
            ' Probe: writes one byte and deletes the file, so any existing file at the output path
            ' is removed before printing.
            Try
                Writer = ArquivoSaida.OpenWrite()
                Writer.WriteByte(1)
                Writer.Close()
                LiberarZerar(Writer)
                ArquivoSaida.Delete()
            Catch ex As Exception
                Return RetornaXMLErro("9", "Acesso negado ao caminho do arquivo de saida. Documento = " & ArquivoSaida.FullName)
            End Try

            ' inicialização do PDFCreator
            Dim config As clsPDFCreatorOptions = _PDFCreator.cOptions ' Alteração direta não está funcionando. 
            ' The options are copied, edited and assigned back in full at the later assignment.
            With config
                .UseAutosave = 1

                ' Choosing autosave directory
                ' 0=not to save automatically
                ' 1=default directory of PDFCreator
                ' 2=the same as the print file for each document
                ' 3=specific directory: you must set also .AutosaveDirectory

                .UseAutosaveDirectory = 1
                ' With UseAutosaveDirectory = 1 the directory value may be ignored; the file name
                ' below carries the output name.
                .AutosaveDirectory = ArquivoSaida.DirectoryName

                ' Choose the save format: You can take a look at the overview in the introduction 
                ' 0=PDF
                ' 1=BMP
                ' 2=JPEG
                ' 3=PCX
                ' 4=PNG
                ' 5=TIFF
                ' 6=TIFFG4

                ' save formats aren't changed by using profiles automatically

                .AutosaveFormat = nTiff
                ' nTiff is never changed from 0, so the format is PDF and this branch is not
                ' taken.
                If nTiff = 5 Then
                    .TIFFResolution = 72
                End If

                ' Setting the filename
                ' possible values for $Appname$, $Time$, $Date$, serial number
                ' or any counter incrementation: %n where the n represents
                ' the number of digits (# <= 5), so you can use %n to get a 
                ' 5 digits incremented number (00001, 00002, ...)
                ' The values will be replaced by it's value.
                ' With %n you can use serial numbers like 0001, 0002, 0003, ..., 0011, ....
                .AutosaveFilename = ArquivoSaida.Name
            End With
            ' Writes the edited options back; editing cOptions in place does not take effect, per
            ' the existing note.
            _PDFCreator.cOptions = config

            ' Clears queued jobs, switches the default printer to PDFCreator and holds processing
            ' so the prints only queue; the old default printer is restored in Finally.
            _PDFCreator.cClearCache()
            DefaultPrinter = _PDFCreator.cDefaultPrinter
            _PDFCreator.cDefaultPrinter = "PDFCreator"
            _PDFCreator.cPrinterStop = True

            Dim bUseAdobe As Boolean = False
            Dim bCloseAdobe As Boolean = False
            Dim p As Process = Nothing
            For iCnt As Integer = 0 To ArquivosEntrada.Length - 1
                Dim myFile As New IO.FileInfo(ArquivosEntrada(iCnt))

                ' Files PDFCreator cannot print fail with code "6" unless they are PDFs, which are
                ' printed through Adobe Reader.
                If Not _PDFCreator.cIsPrintable(myFile.FullName) Then
                    If UCase(myFile.Extension) <> ".PDF" Then
                        Return RetornaXMLErro("6", "Aplicativo para impressão do documento não encontrado. Documento = " & myFile.FullName)
                    End If

                    ' verifica se tem adobe rodando
                    If ProcessoAtivo("AcroRd32") Then
                        bUseAdobe = True
                        bCloseAdobe = False
                    Else
                        bUseAdobe = False
                        bCloseAdobe = True

                        Try
                            Dim processInfo As New ProcessStartInfo()
                            processInfo.WindowStyle = ProcessWindowStyle.Minimized

                            processInfo.FileName = myFile.FullName
                            p = Process.Start(processInfo)
                            EscreveLOGMsg("clsPDFCreator - gerarPDF - adobe iniciado")
                        Catch ex As Exception
                            p = Nothing
                            EscreveLOG(ex)
                        End Try

                        bUseAdobe = True
                        bCloseAdobe = True
                    End If
                End If
                EscreveLOGMsg("clsPDFCreator - gerarPDF - imprimir = " & myFile.FullName)
                _PDFCreator.cPrintFile(myFile.FullName)

                ' DoEvents plus a one-second sleep give the print job time to reach the queue
                ' before the reader is closed.
                Application.DoEvents()
                Application.DoEvents()
                System.Threading.Thread.Sleep(1000)

                If bCloseAdobe = True Then
                    If Not IsNothing(p) Then
                        p.Kill()
                        EscreveLOGMsg("clsPDFCreator - gerarPDF - adobe fechado")
                    End If
                    ' Ends every AcroRd32 process by name, including any the started process
                    ' launched, not just p.
                    killProcess("AcroRd32")
                    EscreveLOGMsg("clsPDFCreator - gerarPDF - adobe fechado processo")
                    p = Nothing
                End If
                ' Re-holds the printer so each queued job waits for the combine step.
                _PDFCreator.cPrinterStop = True
                Application.DoEvents()
                Application.DoEvents()
            Next

            EscreveLOGMsg("clsPDFCreator - gerarPDF - combinar os prints")
            ' Asks PDFCreator to merge all queued jobs into one document, in the order they were
            ' printed.
            _PDFCreator.cCombineAll()
            Application.DoEvents()
            Application.DoEvents()
            ' Cleared before the printer is released, so only an eReady raised after this point
            ' ends the wait.
            ReadyState = False
            _PDFCreator.cPrinterStop = False
            Application.DoEvents()
            Application.DoEvents()

            Application.DoEvents()
            Application.DoEvents()
            Dim x As Integer = 0
            ' Polls about 601 times at 100 ms, roughly one minute; DoEvents lets the eReady event
            ' be delivered on this thread.
            While Not ReadyState And x <= 600
                Application.DoEvents()
                System.Threading.Thread.Sleep(100)
                x += 1
            End While
            ' Printer is held again whether or not the document finished.
            _PDFCreator.cPrinterStop = True
            If Not ReadyState Then
                Return RetornaXMLErro("-1", "PDFCreator não concluiu o PDF. Documento = " & CaminhoArquivoSaida)
            End If

            config = Nothing
            EscreveLOGMsg("clsPDFCreator - gerarPDF - saindo")
            Return RetornaXMLErro("0", "Petição gerada com sucesso em " & CaminhoArquivoSaida)
        Catch ex As Exception
            EscreveLOG(ex)
            Return RetornaXMLErro(ex)
        Finally
            ' Only restores the printer if it was read, so early returns before the switch leave
            ' the default untouched.
            If Not IsNothing(DefaultPrinter) Then
                _PDFCreator.cDefaultPrinter = DefaultPrinter
            End If
        End Try
    End Function

    Private Sub FecharPDFCREATOR()
        Try
            EscreveLOGMsg("clsPDFCreator - FecharPDFCREATOR - entrando")
            If Not IsNothing(_PDFCreator) Then
                EscreveLOGMsg("clsPDFCreator - FecharPDFCREATOR - fechar produto")
                ' Waits up to about 21 polls of 100 ms (about 2.1 seconds) for the program to
                ' exit, then continues either way.
                _PDFCreator.cClose()

                Dim x As Integer = 0
                While _PDFCreator.cProgramIsRunning And x <= 20
                    x += 1
                    System.Threading.Thread.Sleep(100)
                End While
                EscreveLOGMsg("clsPDFCreator - FecharPDFCREATOR - apos fechar produto")
            End If

            EscreveLOGMsg("clsPDFCreator - FecharPDFCREATOR - saindo")
        Catch ex As Exception
            EscreveLOG(ex)
        Finally
            ' Fields are cleared even on error, so the next InicializaPDFCREATOR creates a fresh
            ' instance.
            pErr = Nothing
            _PDFCreator = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Creates and starts PDFCreator only when _PDFCreator is Nothing; otherwise it reuses the
    ''' running instance. bSucesso reports the outcome, and the return is the XML to pass back on
    ''' failure ("1" not installed or start failed, "2" unexpected error).
    ''' </summary>
    Private Function InicializaPDFCREATOR(ByRef bSucesso As Boolean, Optional ByRef CaminhoArquivoSaida As String = "") As String
        Try
            If IsNothing(_PDFCreator) Then
                bSucesso = False
                ' Ends any running pdfcreator process first, so a fresh instance starts from a
                ' known state.
                killProcess("pdfcreator")
                Try
                    pErr = CreateObject("PDFCreator.clsPDFCreatorError")
                    _PDFCreator = CreateObject("PDFCreator.clsPDFCreator")
                Catch ex As Exception
                    ' One retry after about a second of message pumping; a second failure is
                    ' reported as not installed.
                    Application.DoEvents()
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(1000)
                    Application.DoEvents()
                    Application.DoEvents()

                    Try
                        pErr = CreateObject("PDFCreator.clsPDFCreatorError")
                        _PDFCreator = CreateObject("PDFCreator.clsPDFCreator")
                    Catch ex2 As Exception
                        EscreveLOG(ex2)
                        bSucesso = False
                        Return RetornaXMLErro("1", "PDFCreator não instalado.")
                    End Try
                End Try

                ' Starts PDFCreator with /NoProcessingAtStartup and False; a False result from
                ' cStart clears the object so the next call tries again.
                Dim cStartUp As String = "/NoProcessingAtStartup"
                EscreveLOGMsg("clsPDFCreator - InicializaPDFCREATOR")
                If Not _PDFCreator.cStart(cStartUp, False) Then
                    EscreveLOGMsg("clsPDFCreator - InicializaPDFCREATOR - erro ao inicializar")
                    bSucesso = False
                    _PDFCreator = Nothing
                    Return RetornaXMLErro("1", "PDFCreator não instalado.")
                End If
                bSucesso = True

                EscreveLOGMsg("clsPDFCreator - InicializaPDFCREATOR - sucesso")
            Else
                bSucesso = True
                EscreveLOGMsg("clsPDFCreator - InicializaPDFCREATOR - ja esta inicializado")
            End If

            EscreveLOGMsg("clsPDFCreator - InicializaPDFCREATOR - saindo")
            ' The success XML is built here but GerarPDF ignores it when bSucesso is True.
            Return RetornaXMLErro("0", "Petição gerada com sucesso em " & CaminhoArquivoSaida)
        Catch ex As Exception
            EscreveLOG(ex)
            bSucesso = False
            _PDFCreator = Nothing
            Return RetornaXMLErro("2", "Erro ao inicializar PDFCreator.")
        End Try
    End Function


    ''' <summary>
    ''' Reads a list file that must lie under the temp folder, decodes each entry to a file under
    ''' the temp folder, deletes the list file and builds Petição.pdf in the list file's folder
    ''' through GerarPDF. Returns GerarPDF's XML, or the text "False" on a rejected path or any
    ''' exception.
    ''' </summary>
    Public Function geraArquivoEntrada(ByVal CaminhoBase64 As String, ByVal saida As String) As String Implements IclsPDFCreator.geraArquivoEntrada

        Dim listaConversao As String = ""
        Try
            Dim indice As Integer
            Dim caminhoArquivo As String
            Dim i As Integer
            Dim documento As String
            'Variáveis
            'Caminho base64 é a string que vai conter o arquivo do feijão
            Dim entrada As String = CaminhoBase64
            ' Path.GetTempPath ends with a separator, so names are appended directly below.
            Dim strDir As String = Path.GetTempPath()
            ' objeto que irá encontrar o feijão
            If Not System.IO.File.Exists(entrada) OrElse Not CaminhoDentroDaPasta(Path.GetFullPath(entrada), strDir) Then
                Return CStr(False)
            End If
            ' atribui o feijão no StreamReader para ler
            Dim arquivos As StreamReader = New StreamReader(entrada)
            ' atribui o feijão com texto encontrado no arquivo
            Dim arquivoscodificado As String = arquivos.ReadToEnd()
            ' fecho o feijão
            arquivos.Close()
            ' pego o código e divido por arquivo

            Dim arquivossplit As String() = Split(arquivoscodificado, ";")
            EscreveLOGMsg("clsPDFCreator - geraArquivoEntrada - Carrega linha")
            ' Stops at Length - 2, so the content must end with ";": "a.doc|QUJD;b.pdf|REVG;"
            ' splits into three parts and only indices 0 and 1 are used.
            For indice = 0 To arquivossplit.Length - 2
                ' arquivoBase64Split(1) contem arquivoBase64
                ' arquivoBase64Split(0) contem o caminho
                ' estou dividindo nome | base64 no arquivo
                Dim arquivoBase64Split As String() = Split(arquivossplit(indice), "|")
                EscreveLOGMsg("clsPDFCreator - geraArquivoEntrada - separa linha")
                ' decodifico do base64 para binário
                Dim arquivobin As Byte() = System.Convert.FromBase64String(arquivoBase64Split(1))
                ' The trimmed name is resolved against the temp folder; names such as "..\x"
                ' resolve outside it and are rejected before writing.
                caminhoArquivo = Path.GetFullPath(strDir & Trim(arquivoBase64Split(0)))
                If Not CaminhoDentroDaPasta(caminhoArquivo, strDir) Then
                    EscreveLOGMsg("clsPDFCreator - geraArquivoEntrada - caminho fora da pasta temporaria = " & caminhoArquivo)
                    Return CStr(False)
                End If
                ' recebo e escrevo binário no caminho
                appendInBinFile(caminhoArquivo, arquivobin)
                ' Builds the ";" list GerarPDF expects, in entry order, which is also the page
                ' order of the combined PDF.
                If listaConversao = "" Then
                    listaConversao = caminhoArquivo
                Else
                    listaConversao = listaConversao + ";" + caminhoArquivo
                End If
            Next
            System.IO.File.Delete(CaminhoBase64)
            EscreveLOGMsg("clsPDFCreator - geraArquivoEntrada - deleta arquivo")
            'Essa parte faz a removação da string e remove o arquivo
            Dim manipulaArquivo As String = CaminhoBase64
            ' Strips the last "\" segment: "C:\Temp\lista.txt" gives "C:\Temp\", so the output
            ' becomes "C:\Temp\Petição.pdf".
            Dim splitCaminho As String() = Split(manipulaArquivo, "\")
            For i = 0 To splitCaminho.Length - 1
                If i + 1 = splitCaminho.Length Then
                    manipulaArquivo = manipulaArquivo.Substring(0, manipulaArquivo.Length - splitCaminho(i).Length)
                End If
            Next
            EscreveLOGMsg("clsPDFCreator - geraArquivoEntrada - deleta arquivo" & manipulaArquivo)
            documento = GerarPDF(listaConversao, manipulaArquivo & "Petição.pdf")
            Dim arquivossplitremove As String() = Split(listaConversao, ";")
            ' Deletes the written inputs after GerarPDF, whether or not the PDF was produced.
            For i = 0 To arquivossplit.Length - 2
                System.IO.File.Delete(arquivossplitremove(i))
            Next
            Return documento
        Catch ex As Exception
            EscreveLOG(ex)
            ' On failure, removes any files already written from the list.
            For Each arquivo As String In Split(listaConversao, ";")
                If arquivo <> "" Then System.IO.File.Delete(arquivo)
            Next
            Return False
        Finally

        End Try
    End Function
    ''' <summary>
    ''' True only when caminhoCompleto lies strictly inside pasta, compared case-insensitively.
    ''' </summary>
    Private Function CaminhoDentroDaPasta(ByVal caminhoCompleto As String, ByVal pasta As String) As Boolean
        Dim baseCompleta As String = Path.GetFullPath(pasta)
        If Not baseCompleta.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            baseCompleta &= Path.DirectorySeparatorChar
        End If
        ' The appended separator keeps "C:\TempX\a" out of "C:\Temp\", and the length test rejects
        ' the folder path itself.
        Return caminhoCompleto.Length > baseCompleta.Length AndAlso caminhoCompleto.StartsWith(baseCompleta, StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Writes the given bytes to caminho, creating or overwriting the file; errors are logged and
    ''' rethrown to the caller.
    ''' </summary>
    Private Sub appendInBinFile(ByVal caminho As String, ByVal value As Object)
        Dim writer As FileStream = Nothing
        Try

            EscreveLOGMsg("clsPDFCreator - appendInBinFile caminho = " & caminho)
            writer = New FileStream(caminho, FileMode.Create)
            Dim binw As New BinaryWriter(writer)
            binw.Write(value)
            writer.Close()
            binw.Close()
            EscreveLOGMsg("clsPDFCreator - appendInBinFile sucesso")
        Catch ex As Exception
            EscreveLOG(ex)
            Throw
        Finally
            LiberarZerar(writer)
        End Try
    End Sub


#End Region

#Region "IObjectSafety"

    ''' <summary>
    ''' COM declaration of the object safety interface that this class implements for script hosts.
    ''' </summary>
    <ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("CB5BDC81-93C1-11CF-8F20-00805F2CD064")> _
    Public Interface IObjectSafety
        <PreserveSig()> _
        Function GetInterfaceSafetyOptions(ByRef riid As System.Guid, <Out()> ByRef supportedOpts As IObjectSafetyOpts, <Out()> ByRef enabledOpts As IObjectSafetyOpts) As IObjectSafetyRetVals
        <PreserveSig()> _
        Function SetInterfaceSafetyOptions(ByRef riid As System.Guid, ByVal optsMask As IObjectSafetyOpts, ByVal enabledOpts As IObjectSafetyOpts) As IObjectSafetyRetVals
    End Interface

    ''' <summary>
    ''' Bit flags; the implementation above reports none of them as supported or enabled.
    ''' </summary>
    Public Enum IObjectSafetyOpts As Integer
        INTERFACE_USES_DISPEX = &H4
        INTERFACE_USES_SECURITY_MANAGER = &H8
        INTERFACESAFE_FOR_UNTRUSTED_CALLER = &H1
        INTERFACESAFE_FOR_UNTRUSTED_DATA = &H2
    End Enum

    ''' <summary>
    ''' HRESULT values returned directly because the interface methods use PreserveSig.
    ''' </summary>
    Public Enum IObjectSafetyRetVals As UInteger
        E_NOINTERFACE = &H80000004UI
        S_OK = &H0UI
    End Enum

#End Region
End Class
