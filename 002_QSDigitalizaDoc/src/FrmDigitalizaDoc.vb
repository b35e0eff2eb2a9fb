Imports DTI.ImageMan.Winforms
Imports DTI.ImageMan.Codecs
Imports Winnovative
Imports System.Drawing.Imaging
Imports DTI.ImageMan.Twain
Imports DTI.ImageMan

Imports System.IO


Public Class FrmDigitalizaDoc

#Region " Variáveis Internas "

    Private nRetorno As clQSDigitalizaDocRetornoEnum
    ''' <summary>
    ''' The page in the work area, used as the source for the rotation preview and for "&gt;&gt;".
    ''' </summary>
    Private curImage As Image
    Private strDestination As String 'Pasta ou URL onde será gerado o arquivo ou o resultado da solicitação web
    Private strFileName As String 'Nome do arquivo gerado. Se WorkMode = WebMode, tera valor vazio.
    Private strConteudo As String 'Contéudo do arquivo gerado. Se WorkMode = FileMode, terá valor vazio.
    Private enumWorkMode As clQSDigitalizaMode 'Pode ser um arquivo (FileMode) ou um arquivo enviado por uma requisição web (WebMode)
    Private enumSaveTypeMode As clQSDigitalizaSaveTypeMode 'Pode ser apenas uma imagem em TIF (OnlyTIF), um arquivo PDF (OnlyPdf) ou escolher qual será salvo(TIFOrPDF)
    ''' <summary>
    ''' Counts the pages in PageViewer: added by scanning or by "&gt;&gt;", or the one placeholder of an
    ''' imported PDF or multi-page TIF. Page buttons and Confirma are enabled while it is above zero.
    ''' </summary>
    Private imgCounter As Integer 'Contador da quantidade de paginas
#End Region

#Region " Construtores "

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        nRetorno = clQSDigitalizaDocRetornoEnum.None
        imgCounter = 0
    End Sub
#End Region

#Region " Métodos e Evento manipulador "

    'Carrega forms e prepara os dispositivos do twain
    Private Sub FrmDigitalizaDoc_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load


        If Twain.Sources.Count > 0 Then 'Há Scanner Instalado ??

            'Carrega lista de Scanners
            LoadScannerList()
            ' Setting the index raises SelectedIndexChanged, which already selects the matching
            ' source.
            cbxScannerList.SelectedIndex = 0

            'Chama a função que cria o Scanner
            For Each scanner As Identity In Twain.Sources
                If scanner.ProductName = cbxScannerList.Items.Item(cbxScannerList.SelectedIndex) Then
                    Twain.CurrentSource = scanner
                    Exit For
                End If
            Next

            'Valores Padrões - Scanner
            tbrResolucao.Value = 75
            ' The designer already sets Value to 75, so ValueChanged does not fire here, and the
            ' label (designer text "300") must be set explicitly.
            lblResolucaoAtual.Text = tbrResolucao.Value
            tbrBrilho.Value = 0
            ' Value 0 is the designer default, so no ValueChanged fires, and the label would keep
            ' its designer text "-900".
            lblBrilhoAtual.Text = tbrBrilho.Value
            ckbxUtilBand.Checked = False
            ckbxFrentVers.Checked = False

            'Valores Padrões - Rotação
            rdb90.Checked = False
            rdb180.Checked = False
            rdb270.Checked = False


            'Scanner Instalado ...
            EnableDisableControls(True)
            EnabledDisablePageControls()

            If enumSaveTypeMode = clQSDigitalizaSaveTypeMode.TIFOrPDF Then
                rdbPDF.Checked = True
            ElseIf enumSaveTypeMode = clQSDigitalizaSaveTypeMode.OnlyPDF Then
                rdbPDF.Checked = True
            ElseIf enumSaveTypeMode = clQSDigitalizaSaveTypeMode.OnlyTIF Then
                rdbPDF.Checked = True
            End If
        Else
            'Scanner Não Instalado...
            EnableDisableControls(False)
            ckbxUtilBand.Checked = False
            ckbxFrentVers.Checked = False
        End If

    End Sub

    'Carrega lista de Scanners
    Private Sub LoadScannerList()

        cbxScannerList.Items.Clear()
        For Each scanner As Identity In Twain.Sources
            Dim i As Integer = cbxScannerList.Items.Add(scanner.ProductName)
            ' Each assignment replaces the previous one. After the loop the last source is current
            ' until SelectedIndex is set.
            Twain.CurrentSource = scanner
        Next

    End Sub

    'Atualiza GroupBox das Paginas
    Private Sub UpdategbxPages()
        If imgCounter > 0 Then
            ' CurrentImageIndex is zero-based, hence the +1. The third of five pages shows
            ' "Página: 3 de 5".
            gbxPages.Text = String.Format("Página: {0} de {1}", (PageViewer.Images.CurrentImageIndex + 1), PageViewer.Images.Count)
        Else
            gbxPages.Text = String.Format("Página: {0} de {1}", 0, 0)
        End If
    End Sub

    'Habilita ou Desabilita os controles de paginacao, salvar como
    Private Sub EnabledDisablePageControls()
        If imgCounter > 0 Then
            btnFirstPage.Enabled = True
            btnPreviousPage.Enabled = True
            btnNextImage.Enabled = True
            btnLastImage.Enabled = True
            btnConfirma.Enabled = True
            btnDeletePage.Enabled = True
            ' Visibility comes from SaveTypeMode in the Shown handler. When the group is hidden,
            ' the radio buttons are left as they are.
            If (grpSaveMode.Visible) Then
                rdbPDF.Enabled = True
                rdbTIF.Enabled = True
            End If


        Else
            btnFirstPage.Enabled = False
            btnPreviousPage.Enabled = False
            btnNextImage.Enabled = False
            btnLastImage.Enabled = False
            btnConfirma.Enabled = False
            btnDeletePage.Enabled = False
            If (grpSaveMode.Visible) Then
                rdbPDF.Enabled = False
                rdbTIF.Enabled = False
            End If

        End If
    End Sub

    'Habilita ou Desabilita os controles 
    Private Sub EnableDisableControls(ByVal IsEnabled As Boolean)
        cbxScannerList.Enabled = IsEnabled
        tbrResolucao.Enabled = IsEnabled
        tbrBrilho.Enabled = IsEnabled
        ckbxUtilBand.Enabled = IsEnabled
        ckbxFrentVers.Enabled = IsEnabled
        ckbxColorido.Enabled = IsEnabled
        btnDigitalizar.Enabled = IsEnabled
    End Sub

    ''' <summary>
    ''' Size is measured by re-encoding the first work-area image as TIF, not from the source file.
    ''' The work area must hold an image.
    ''' </summary>
    Private Sub ShowTamanhoImageText()
        'Exibir o tamanho da Imagem em KB, MB, GB...
        Dim imageArray As Byte() = Me.CurrentView.Images(0).ToByteArray(New TifEncoder())

        ' 1073741824 is 1024^3, 1048576 is 1024^2. Each branch is entered only at or above its
        ' unit, so the quotient is at least 1. For example, 1536000 bytes shows "1.46 MB".
        If imageArray.Length >= 1073741824 Then
            lblTamanho.Text = String.Format("Tamanho : {0:#.##} GB", (imageArray.Length / 1073741824))
        ElseIf imageArray.Length < 1073741824 And imageArray.Length >= 1048576 Then
            lblTamanho.Text = String.Format("Tamanho : {0:#.##} MB", (imageArray.Length / 1048576))
        ElseIf imageArray.Length < 1048576 And imageArray.Length >= 1024 Then
            lblTamanho.Text = String.Format("Tamanho : {0:#.##} KB", (imageArray.Length / 1024))
        ElseIf imageArray.Length < 1024 Then
            lblTamanho.Text = String.Format("Tamanho : {0} Bytes", (imageArray.Length))
        End If
    End Sub

    'Exibe a resolucao atual conforme o movimento do Track Bar
    Private Sub tbrResolucao_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbrResolucao.ValueChanged

        lblResolucaoAtual.Text = tbrResolucao.Value

    End Sub

    'Exibe o brilho atual conforme o movimento do Track Bar
    Private Sub tbrBrilho_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbrBrilho.ValueChanged

        lblBrilhoAtual.Text = tbrBrilho.Value

    End Sub

    'Rotação Button 90 Graus
    Private Sub rdb90_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdb90.CheckedChanged

        Dim auxImg As Drawing.Image
        Dim ms As IO.MemoryStream = New IO.MemoryStream

        Me.Cursor = Cursors.WaitCursor
        If rdb90.Checked Then
            ' Unchecking the others fires their CheckedChanged, which does nothing because those
            ' handlers act only when Checked is True.
            rdb180.Checked = False
            rdb270.Checked = False

            ' The clone is rotated, never curImage, so picking 90 and then 180 shows 180 from the
            ' original rather than 270.
            auxImg = curImage.Clone
            auxImg.RotateFlip(RotateFlipType.Rotate90FlipNone)
            auxImg.Save(ms, ImageFormat.Tiff)
            Me.CurrentView.Images.Clear()
            Me.CurrentView.Load(ms)
            Me.CurrentView.Refresh()

        End If
        Me.Cursor = Cursors.Default

    End Sub

    'Rotação Button 180 Graus
    Private Sub rdb180_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdb180.CheckedChanged

        Dim auxImg As Drawing.Image
        Dim ms As IO.MemoryStream = New IO.MemoryStream

        Me.Cursor = Cursors.WaitCursor
        If rdb180.Checked Then
            rdb90.Checked = False
            rdb270.Checked = False

            auxImg = curImage.Clone
            auxImg.RotateFlip(RotateFlipType.Rotate180FlipNone)
            auxImg.Save(ms, ImageFormat.Tiff)
            Me.CurrentView.Images.Clear()
            Me.CurrentView.Load(ms)
            Me.CurrentView.Refresh()
        End If
        Me.Cursor = Cursors.Default

    End Sub

    'Rotação Button 270 Graus
    Private Sub rdb270_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdb270.CheckedChanged

        Dim auxImg As Drawing.Image
        Dim ms As IO.MemoryStream = New IO.MemoryStream

        Me.Cursor = Cursors.WaitCursor
        If rdb270.Checked Then
            rdb90.Checked = False
            rdb180.Checked = False

            auxImg = curImage.Clone
            auxImg.RotateFlip(RotateFlipType.Rotate270FlipNone)
            auxImg.Save(ms, ImageFormat.Tiff)
            Me.CurrentView.Images.Clear()
            Me.CurrentView.Load(ms)
            Me.CurrentView.Refresh()
        End If
        Me.Cursor = Cursors.Default

    End Sub

    'Obtem o scanner de imagem
    Private Sub btnDigitalizar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDigitalizar.Click

        Dim ms As MemoryStream = Nothing

        'Tornando possível reescanear com limpeza de area de trabalho
        btnAddImage.Enabled = False

        Me.Cursor = Cursors.WaitCursor
        Try
            EnableDisableControls(False)

            'Chama a função que cria o Scanner
            For Each scanner As Identity In Twain.Sources
                ' The first source whose ProductName matches is used, so two scanners with the
                ' same name always resolve to the first. SelectedIndex must be 0 or more, which
                ' holds while the list is enabled.
                If scanner.ProductName = cbxScannerList.Items.Item(cbxScannerList.SelectedIndex) Then
                    Twain.CurrentSource = scanner
                    Exit For
                End If
            Next


            Twain.Resolution = tbrResolucao.Value
            Twain.Brightness = tbrBrilho.Value
            ' Scanning is always in RGB. Grayscale is produced afterwards in software when
            ' ckbxColorido is unchecked.
            Twain.PixelType = PixelTypes.RGB
            ' This caps an ADF batch at 999 pages.
            Twain.MaxPages = 999
            Twain.ShowIndicators = False
            Twain.UserInterface = UserInterfaces.NoUI
            Twain.UseADF = ckbxUtilBand.Checked
            Twain.UseDuplex = ckbxFrentVers.Checked

            rdb90.Checked = False
            rdb180.Checked = False
            rdb270.Checked = False

            ' In the single-page path the scanner controls stay disabled until the page is added,
            ' when btnAddImage_Click enables them again.
            If ckbxUtilBand.Checked = False Then
                'Sem ADF
                Digita_One()

            Else
                'Com ADF
                Digita_ADF()
                EnableDisableControls(True)
            End If

        Catch ex As Exception
            Me.Cursor = Cursors.Default
            MessageBox.Show("Não foi possivel digitalizar o(s) documento(s)!", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            nRetorno = clQSDigitalizaDocRetornoEnum.ErrAtScanningDoc
            ' Any scanning failure ends the dialog with ErrAtScanningDoc.
            Me.Close()
        End Try

    End Sub

    'Adiciona imagem a area de trabalho
    Private Sub btnAddImage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddImage.Click

        Try
            If curImage IsNot Nothing Then
                Dim ms As IO.MemoryStream = New IO.MemoryStream

                'Verifica se há Rotação
                If rdb90.Checked Then
                    ' The preview rotated a clone; the chosen rotation is applied to curImage
                    ' itself here, before it is encoded.
                    curImage.RotateFlip(RotateFlipType.Rotate90FlipNone)
                ElseIf rdb180.Checked Then
                    curImage.RotateFlip(RotateFlipType.Rotate180FlipNone)
                ElseIf rdb270.Checked Then
                    curImage.RotateFlip(RotateFlipType.Rotate270FlipNone)
                End If

                'Converte para Stream
                curImage.Save(ms, ImageFormat.Tiff)
                PageViewer.Images.Add(ImImage.Load(ms))

                imgCounter += 1

                ' Moves to the new page and refreshes the page caption.
                btnLastImage_Click(sender, e)

            End If

            'Desabilita Rotacao
            btnAddImage.Enabled = False
            rdb90.Enabled = False
            rdb90.Checked = False
            rdb180.Enabled = False
            rdb180.Checked = False
            rdb270.Enabled = False
            rdb270.Checked = False

            'Limpa o CurrentView
            Me.CurrentView.Images.Clear()
            lblTamanho.Text = ""

            'Habilita ou desabiliata controles de paginacao
            EnabledDisablePageControls()
            EnableDisableControls(True)

        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            nRetorno = clQSDigitalizaDocRetornoEnum.ErrAtScanningDoc
            Me.Close()
        End Try

    End Sub

    'Vai a primeira pagina
    Private Sub btnFirstPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFirstPage.Click
        If imgCounter > 0 Then
            PageViewer.Images.MoveFirst()
        End If
        UpdategbxPages()
    End Sub

    'Vai a pagina anterior
    Private Sub btnPreviousPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPreviousPage.Click
        If imgCounter > 0 Then
            PageViewer.Images.MovePrevious()
        End If
        UpdategbxPages()
    End Sub

    'Vai a pagina posterior
    Private Sub btnNextImage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNextImage.Click
        If imgCounter > 0 Then
            PageViewer.Images.MoveNext()
        End If
        UpdategbxPages()
    End Sub

    'Vai a ultima pagina
    Private Sub btnLastImage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLastImage.Click
        If imgCounter > 0 Then
            PageViewer.Images.MoveLast()
        End If
        UpdategbxPages()
    End Sub

    'Exclui a pagina
    Private Sub btnDeletePage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDeletePage.Click

        If imgCounter > 0 Then
            Dim nResultado As DialogResult
            nResultado = MessageBox.Show("Deseja remover esta imagem ?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If nResultado = Windows.Forms.DialogResult.Yes Then
                ' imgCounter is decremented with each removal to stay in step with the pages it
                ' counted.
                PageViewer.Images.RemoveAt(PageViewer.Images.CurrentImageIndex)
                imgCounter -= 1
                EnabledDisablePageControls()
                UpdategbxPages()
            End If
        End If

    End Sub

    'Sai da aplicacao
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

    'Executa o metodo de envio e salvamento do arquivo
    Private Sub btnConfirma_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConfirma.Click

        If Me.WorkMode = clQSDigitalizaMode.FileMode Then

            ' When grpSaveMode is hidden, rdbPDF keeps the Checked state set at design time and in
            ' Load, so this check passes.
            If rdbPDF.Checked = False And rdbTIF.Checked = False Then
                MessageBox.Show("Selecione o tipo de arquivo a ser salvo. ", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            Else

                ' SaveToFolder handles only OnlyTIF and OnlyPDF, so TIFOrPDF must be narrowed to
                ' the chosen format here, or nothing would be saved.
                If Me.SaveTypeMode = clQSDigitalizaSaveTypeMode.TIFOrPDF And rdbPDF.Checked = True Then
                    Me.SaveTypeMode = clQSDigitalizaSaveTypeMode.OnlyPDF
                ElseIf Me.SaveTypeMode = clQSDigitalizaSaveTypeMode.TIFOrPDF And rdbTIF.Checked = True Then
                    Me.SaveTypeMode = clQSDigitalizaSaveTypeMode.OnlyTIF
                End If

                SaveToFolder(Me.Destination)
                ' The save methods set nRetorno themselves and close the form on failure.
                Me.Button1_Click(sender, e)
            End If

        ElseIf Me.WorkMode = clQSDigitalizaMode.WebMode Then
            SaveToWeb(Me.Destination)
            Me.Button1_Click(sender, e)
        End If

    End Sub

    'Escolhe a pasta para salvar o arquivo
    Private Sub SaveToFolder(ByVal strFolderName As String)

        If Me.SaveTypeMode = clQSDigitalizaSaveTypeMode.OnlyTIF Then
            SaveToTIF(strFolderName)
        ElseIf Me.SaveTypeMode = clQSDigitalizaSaveTypeMode.OnlyPDF Then
            SaveToPDF(strFolderName)
        End If

    End Sub

    'Salva o arquivo em TIF
    Private Sub SaveToTIF(ByVal strfoldername As String)

        Try
            Dim auxstrFileName As String = String.Format("img_{0}_{1}.tif", Format(Now, "HH") + "_" + Format(Now, "mm"), Format(Now, "dd_MM_yyyy"))

            If Me.ArquivoPDF Is Nothing Then
                ' SaveImage needs GDI+ SaveAdd, which Mono's libgdiplus does not implement; the viewer
                ' saves all pages to one TIF, as in SaveToWeb.
                Me.PageViewer.Save(Path.Combine(strfoldername, auxstrFileName))
            Else
                'Grava o pdf ou tif importado como está, com a sua extensão
                auxstrFileName = Path.ChangeExtension(auxstrFileName, Me.ArquivoExtensao)
                File.WriteAllBytes(Path.Combine(strfoldername, auxstrFileName), Me.ArquivoPDF)
            End If

            Me.strFileName = Path.Combine(strfoldername, auxstrFileName)
            nRetorno = clQSDigitalizaDocRetornoEnum.AllDone
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            nRetorno = clQSDigitalizaDocRetornoEnum.ErrAtTransmitDoc
            Me.Close()
        End Try

    End Sub

    Private Sub SaveImage(ByVal filename As String)
        Dim saved As Boolean = True
        Dim i As Integer
        Dim img As Bitmap
        Dim firstImg As Bitmap = Nothing

        ' Get an ImageCodecInfo object that represents the TIFF codec.
        Dim myImageCodecInfo As ImageCodecInfo

        myImageCodecInfo = GetEncoderInfo("image/tiff")

        ' Use an Encoder object to specify the save flag.
        Dim myEncoder As Imaging.Encoder = Imaging.Encoder.SaveFlag

        ' Encoder requires an EncoderParameters object.
        Dim myEncoderParameter As EncoderParameter
        ' A single parameter slot is reused for each phase: MultiFrame, then FrameDimensionPage,
        ' then Flush.
        Dim myEncoderParameters As New EncoderParameters(1)

        ' Save the first page as a multiframe TIFF file
        ' Note that the Save function requires an EncoderParameters object
        myEncoderParameter = New EncoderParameter(myEncoder, EncoderValue.MultiFrame)
        myEncoderParameters.Param(0) = myEncoderParameter

        For i = 0 To Me.PageViewer.Images.Count - 1
            If saved = True Then
                ' First frame is a multiframe.
                img = Me.PageViewer.Images(i).GetBitmapImage()
                ' The first Save with MultiFrame creates the file and keeps it open for appending.
                ' Later pages must go through SaveAdd on this same bitmap.
                img.Save(filename, myImageCodecInfo, myEncoderParameters)
                firstImg = img
                saved = False
            Else
                ' Change myEncoderParameter object specification to a new page by changing myEncoderParameters.Param[0].
                myEncoderParameter = New EncoderParameter(myEncoder, EncoderValue.FrameDimensionPage)
                myEncoderParameters.Param(0) = myEncoderParameter

                ' Add the page.
                img = Me.PageViewer.Images(i).GetBitmapImage()
                ' SaveAdd on firstImg appends a page to the file opened by the first Save, so
                ' firstImg must stay alive until the Flush below.
                firstImg.SaveAdd(img, myEncoderParameters)
            End If
        Next

        ' Change myEncoderParameters to close the multiframe TIFF file by changing myEncoderParameters.Param[0].
        myEncoderParameter = New EncoderParameter(myEncoder, EncoderValue.Flush)
        myEncoderParameters.Param(0) = myEncoderParameter
        If firstImg IsNot Nothing Then
            ' Flush closes the multi-frame file. With no pages the loop never runs, firstImg stays
            ' Nothing and no file is written.
            firstImg.SaveAdd(myEncoderParameters)
        End If

    End Sub

    Private Function GetEncoderInfo(ByVal mimeType As String) As ImageCodecInfo
        Dim j As Integer
        Dim encoder As ImageCodecInfo = Nothing
        Dim encoders() As ImageCodecInfo
        encoders = ImageCodecInfo.GetImageEncoders()
        For j = 0 To encoders.Length - 1
            encoder = encoders(j)
            If encoder.MimeType = mimeType Then
                Return encoder
            End If
        Next j
        Return encoder
    End Function

    'Salva o arquivo em PDF - usando WnvHtmlConvert
    Private Sub SaveToPDF(ByVal strFolderName As String)

        Try
            Dim base64EncodedPdf As String

            ' ArquivoPDF is set only by importing a PDF or a multi-page TIF. In that case its
            ' bytes are passed through as they are, and PageViewer pages are not used.
            If Me.ArquivoPDF Is Nothing Then 'testa se o arquivo pdf foi carregado do file system
                Dim strHtmFileName As String = String.Format("pdf_{0}_{1}.htm", Format(Now, "HH") + "_" + Format(Now, "mm"), Format(Now, "dd_MM_yyyy"))
                Dim listImageFileNames As List(Of String) = New List(Of String)
                listImageFileNames.Clear()
                Dim strFileBuilder As New Text.StringBuilder

                strFileBuilder.Append("<HTML>").AppendLine()
                strFileBuilder.Append("<HEAD>").AppendLine()
                strFileBuilder.Append("<STYLE>").AppendLine()
                strFileBuilder.Append(".break { page-break-before: always; }").AppendLine()
                strFileBuilder.Append("img { left:20px; z-index:0; }").AppendLine()
                strFileBuilder.Append("</STYLE>").AppendLine()
                strFileBuilder.Append("<body>").AppendLine()

                For i As Integer = 0 To Me.PageViewer.Images.Count - 1
                    ' Each page goes to a temporary file of its own, so no file of the folder is
                    ' overwritten or deleted.
                    Dim strJpgFileName As String = Path.GetTempFileName()

                    listImageFileNames.Add(strJpgFileName)
                    Me.PageViewer.Images.Item(i).GetBitmapImage().Save(strJpgFileName, Imaging.ImageFormat.Jpeg)
                    ' Every page is drawn at a fixed 1000 x 1400 px, whatever the source aspect
                    ' ratio.
                    strFileBuilder.Append("<p><img src=""" + strJpgFileName + """ height='1400px' width='1000px'></p>").AppendLine()

                    ' A break paragraph goes between pages but not after the last one, so
                    ' page-break-before does not start an extra page.
                    If i < Me.PageViewer.Images.Count - 1 Then
                        strFileBuilder.Append("<p class=""break""></p>").AppendLine()
                        strFileBuilder.Append("<p></p>").AppendLine()
                    End If
                Next

                strFileBuilder.AppendLine()
                strFileBuilder.Append("</HTML>")

                ' File.CreateText creates or overwrites the file and writes UTF-8.
                Dim sw As StreamWriter = File.CreateText(Path.Combine(strFolderName, strHtmFileName))
                sw.Write(strFileBuilder.ToString())
                sw.Close()

                Dim htmlToPdfConverter As Winnovative.WnvHtmlConvert.PdfConverter = New Winnovative.WnvHtmlConvert.PdfConverter
                htmlToPdfConverter.LicenseKey = "YOUR_LICENSE_KEY"
                ' The converter reads the HTML file and the JPEGs it references by absolute path,
                ' so those files must exist until this call returns. They are deleted only
                ' afterwards.
                htmlToPdfConverter.SavePdfFromHtmlFileToFile(Path.Combine(strFolderName, strHtmFileName), Path.Combine(strFolderName, Path.ChangeExtension(strHtmFileName, ".pdf")))

                File.Delete(Path.Combine(strFolderName, strHtmFileName))

                For i As Integer = 0 To listImageFileNames.Count - 1
                    File.Delete(listImageFileNames(i))
                Next

                ' Path.Combine returns its second argument when that argument is rooted. With an
                ' absolute folder, this yields folder\pdf_....pdf.
                Me.strFileName = Path.Combine(strFolderName, Path.Combine(strFolderName, Path.ChangeExtension(strHtmFileName, ".pdf")))

                'Lendo o arquivo e atribuindo os bits à propriedade ArquivoPDF
                Dim byteArquivoPdf() As Byte = File.ReadAllBytes(Me.strFileName)

                'Atribuindo conteudo do arquivo em uma string
                base64EncodedPdf = System.Convert.ToBase64String(byteArquivoPdf)

                'Delete o arquivo original
                Kill(Me.strFileName)
            Else
                'Consome pdf carregado do file system
                Me.strFileName = String.Format("pdf_{0}_{1}", Format(Now, "HH") + "_" + Format(Now, "mm"), Format(Now, "dd_MM_yyyy")) + Me.ArquivoExtensao
                ' In the multi-page TIF case these bytes are TIF data, and ArquivoExtensao carries
                ' ".tif" into the name.
                base64EncodedPdf = System.Convert.ToBase64String(Me.ArquivoPDF)
            End If

            ' In the converted branch the PDF file has already been deleted, so this base64 string
            ' is the only copy. Base64 grows the data by 4/3, for example 3000 bytes become 4000
            ' characters.
            Me.strConteudo = base64EncodedPdf 'atribuindo a string á propriedade que expoe o conteudo do arquivo.

            nRetorno = clQSDigitalizaDocRetornoEnum.AllDone
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            nRetorno = clQSDigitalizaDocRetornoEnum.ErrAtTransmitDoc
            Me.Close()
        End Try

    End Sub

    'Envia um arquivo para a rede, baseando-se na uri passada 
    Private Sub SaveToWeb(ByVal url As String)

        Dim tempFileName As String

        'Criando o invoker do webService....
        Dim invoker As WebServiceInvoker = New WebServiceInvoker(New Uri(url))

        'Definições das proximas variáveis de acordo com a necessidade do solicitante
        'WebServiceName --- Nome do Servidor
        Dim WebServiceName As String = "WBTest"
        'MetodoName --- Nome do método que irá receber a imagem...
        Dim MetodoName As String = "RecebeImagem"

        Try

            'Criando um arquivo temporário
            tempFileName = My.Computer.FileSystem.GetTempFileName
            File.Delete(tempFileName)
            tempFileName = Path.ChangeExtension(tempFileName, "tif")

            'Aplicando a função de salvar da viewer
            Me.PageViewer.Save(tempFileName)

            'Lendo o arquivo e atribuindo os bits à propriedade Conteudo
            Dim byteArquivoTif() As Byte = File.ReadAllBytes(tempFileName)
            Dim base64EncodedImage As String = System.Convert.ToBase64String(byteArquivoTif)

            Dim vetorSaida() As String = {base64EncodedImage}

            'Lendo as informações no WebService
            invoker.InvokeMethod(Of String)(WebServiceName, MetodoName, vetorSaida)

            'Deletando arquivo temporário
            File.Delete(tempFileName)

            ' AllDone is set only after the call returns without an exception; on failure the
            ' temporary file is deleted in the Catch.
            nRetorno = clQSDigitalizaDocRetornoEnum.AllDone
        Catch ex As Exception
            If File.Exists(tempFileName) Then File.Delete(tempFileName)
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            nRetorno = clQSDigitalizaDocRetornoEnum.ErrAtTransmitDoc
            Me.Close()
        End Try

    End Sub

    'Importa arquivo do computador ..
    Private Sub btnImportar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnImportar.Click

        Dim ms As MemoryStream = Nothing
        Me.CurrentView.Images.Clear()
        lblTamanho.Text = ""


        'Limpa o buffer do ArquivoPDF antes de abrir o OpenFileDialog para que possa converter imagem em pdf se cancelar o load de um pdf.
        Me.ArquivoPDF = Nothing
        Me.ArquivoExtensao = ""


        Dim FsArquivo As FileStream
        Dim bnArquivo As BinaryReader

        If ofDlgImportar.ShowDialog = Windows.Forms.DialogResult.OK Then

            Dim strExtension As String
            strExtension = System.IO.Path.GetExtension(ofDlgImportar.FileName).ToLowerInvariant()
            ' frameCount stays 0 for anything but ".tif", so the multi-page branch below is
            ' skipped.
            Dim frameCount As Long
            Me.ArquivoExtensao = strExtension

            ' The extension is compared in lower case, so ".PDF" and ".TIF" take the same paths.
            If strExtension = ".tif" Then
                ' The image is read from a copy in memory, so the file is not kept locked.
                curImage = Drawing.Image.FromStream(New MemoryStream(File.ReadAllBytes(ofDlgImportar.FileName)))
                frameCount = curImage.GetFrameCount(Drawing.Imaging.FrameDimension.Page)
            ElseIf strExtension <> ".pdf" Then
                curImage = Drawing.Image.FromStream(New MemoryStream(File.ReadAllBytes(ofDlgImportar.FileName)))
            End If


            If strExtension = ".tif" And frameCount > 1 Then

                Me.PageViewer.Images.Clear()

                ' The path is relative, so it is resolved against the current working directory.
                Me.PageViewer.Load("Image-TIFF-icon.png")

                Dim lLenghtArquivoPdf As Integer = 0

                'Abrindo o arquivo (Stream)
                FsArquivo = New FileStream(ofDlgImportar.FileName, FileMode.Open, FileAccess.Read)
                'Lendo o arquivo .Pdf (Stream)
                bnArquivo = New BinaryReader(FsArquivo)
                'Colocando arquivo dentro do array de bytes
                ArquivoPDF = New Byte(CInt(FsArquivo.Length - 1)) {}
                'Lendo o arquivo
                ArquivoPDF = bnArquivo.ReadBytes(CInt(FsArquivo.Length))
                lLenghtArquivoPdf = CInt(FsArquivo.Length)
                'Fechando o arquivo
                FsArquivo.Close()
                'Destruindo o objeto
                FsArquivo.Dispose()
                'Contador, legenda e botoes de pagina conforme o visualizador (uma pagina)
                imgCounter = Me.PageViewer.Images.Count
                EnabledDisablePageControls()
                UpdategbxPages()
                Exit Sub

            ElseIf strExtension = ".pdf" Then

                Me.PageViewer.Images.Clear()

                'Chamada VALIDARPDF
                If ValidarPDF(ofDlgImportar.OpenFile) Then

                    Me.PageViewer.Load("PDF.gif")

                    Dim lLenghtArquivoPdf As Integer = 0

                    'Abrindo o arquivo (Stream)
                    FsArquivo = New FileStream(ofDlgImportar.FileName, FileMode.Open, FileAccess.Read)
                    'Lendo o arquivo .Pdf (Stream)
                    bnArquivo = New BinaryReader(FsArquivo)
                    'Colocando arquivo dentro do array de bytes
                    ArquivoPDF = New Byte(CInt(FsArquivo.Length - 1)) {}
                    'Lendo o arquivo
                    ArquivoPDF = bnArquivo.ReadBytes(CInt(FsArquivo.Length))
                    lLenghtArquivoPdf = CInt(FsArquivo.Length)
                    'Fechando o arquivo
                    FsArquivo.Close()
                    'Destruindo o objeto
                    FsArquivo.Dispose()
                End If
                'Contador, legenda e botoes de pagina conforme o visualizador: uma pagina, ou nenhuma se o PDF for invalido
                imgCounter = Me.PageViewer.Images.Count
                EnabledDisablePageControls()
                UpdategbxPages()
                Exit Sub

            End If


            Me.Cursor = Cursors.WaitCursor
            If ckbxColorido.Checked Then 'Verifica o pixeltype ... Em TIFF ?
                ms = New MemoryStream
                curImage.Save(ms, ImageFormat.Tiff)

            Else
                'Carrega imagem do arquivo Selecionado
                Dim imageColor As Bitmap = CType(curImage.Clone, Bitmap)
                Dim imgBW As Bitmap = New Bitmap(imageColor.Width, imageColor.Height)

                ' GetPixel and SetPixel are called once per pixel, so cost grows with width times
                ' height. A 2500 x 3500 page means 8.75 million calls of each.
                For y As Integer = 0 To imageColor.Height - 1
                    For x As Integer = 0 To imageColor.Width - 1
                        Dim cor As Color = imageColor.GetPixel(x, y)
                        ' The weights 0.3, 0.59 and 0.11 add up to 1.0, so bw stays within 0 to
                        ' 255. For R=200, G=100, B=50 the sum is 60 + 59 + 5.5 = 124.5, and the
                        ' implicit Double-to-Integer conversion rounds half to even, giving 124.
                        Dim bw As Integer = (cor.R * 0.3) + (cor.G * 0.59) + (cor.B * 0.11)
                        imgBW.SetPixel(x, y, Color.FromArgb(bw, bw, bw))
                    Next
                Next
                curImage = imgBW
                ms = New MemoryStream
                curImage.Save(ms, ImageFormat.Tiff)

            End If

            ' Clearing Checked fires the rotation handlers, which do nothing while unchecked.
            rdb90.Checked = False
            rdb90.Enabled = True
            rdb180.Checked = False
            rdb180.Enabled = True
            rdb270.Checked = False
            rdb270.Enabled = True
            btnAddImage.Enabled = True

            Me.CurrentView.Images.Clear()
            Me.CurrentView.Load(ms)
            Me.CurrentView.Refresh()

            ShowTamanhoImageText()

            ms.Dispose()
            Me.Cursor = Cursors.Default
        Else
            Exit Sub
        End If

    End Sub

    'Quando mudar o Scanner ... Seta o Scanner
    Private Sub cbxScannerList_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxScannerList.SelectedIndexChanged

        For Each scanner As Identity In Twain.Sources
            If scanner.ProductName = cbxScannerList.Items.Item(cbxScannerList.SelectedIndex) Then
                Twain.CurrentSource = scanner
                Exit For
            End If
        Next

    End Sub

    'Verifica se a caixa Salvar Como .tif ou PDF estará visível
    Private Sub FrmDigitalizaDoc_Shown( _
        ByVal sender As Object, _
        ByVal e As System.EventArgs) _
        Handles MyBase.Shown

        ' This runs after Load, so EnabledDisablePageControls in Load sees the group before its
        ' visibility is set.
        If SaveTypeMode = clQSDigitalizaSaveTypeMode.TIFOrPDF Then
            grpSaveMode.Visible = True
        Else
            grpSaveMode.Visible = False
        End If

    End Sub

    'Seta no enum a opção de salvamento para TIF
    Private Sub rdbTIF_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdbTIF.Click
        ' Clicking narrows SaveTypeMode away from TIFOrPDF. Group visibility was decided once in
        ' Shown and does not change.
        enumSaveTypeMode = clQSDigitalizaSaveTypeMode.OnlyTIF
    End Sub

    'Seta no enum a opção de salvamento para PDF
    Private Sub rdbPDF_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdbPDF.Click
        enumSaveTypeMode = clQSDigitalizaSaveTypeMode.OnlyPDF
    End Sub

    'Utiliza os metodos e propriedades para digitalizar uma pagina, field by field (Digitalização Comum - Não utiliza ADF)
    Private Sub Digita_One()
        Dim ms As MemoryStream = Nothing
        If ckbxColorido.Checked = True Then
            'Limpa o CurrentView
            Me.CurrentView.Images.Clear()
            'Captura a imagem
            curImage = Twain.ScanPage
        Else
            'Limpa o CurrentView
            Me.CurrentView.Images.Clear()
            'Captura a imagem
            curImage = Twain.ScanPage()
            Dim imageColor As Bitmap = CType(curImage.Clone, Bitmap)
            Dim imgBW As Bitmap = New Bitmap(imageColor.Width, imageColor.Height)

            For y As Integer = 0 To imageColor.Height - 1
                For x As Integer = 0 To imageColor.Width - 1
                    Dim cor As Color = imageColor.GetPixel(x, y)
                    Dim bw As Integer = (cor.R * 0.3) + (cor.G * 0.59) + (cor.B * 0.11)
                    imgBW.SetPixel(x, y, Color.FromArgb(bw, bw, bw))
                Next
            Next

            curImage = imgBW
        End If
        ms = New MemoryStream
        curImage.Save(ms, ImageFormat.Tiff)
        Me.CurrentView.Load(ms)
        Me.CurrentView.Refresh()
        ms = Nothing
        'Scanner sem ADF retorna apenas uma Pagina
        Twain.CloseSource()
        ShowTamanhoImageText()
        btnAddImage.Enabled = True
        rdb90.Enabled = True
        rdb180.Enabled = True
        rdb270.Enabled = True
        Me.Cursor = Cursors.Default
    End Sub

    'Utiliza os metodos e propriedades para digitalizar o lote de paginas
    Private Sub Digita_ADF()
        Dim ms As MemoryStream = Nothing
        If ckbxColorido.Checked = True Then
            'Captura a imagem
            curImage = Twain.ScanPage()
            'Inclui a imagem capturada para a Document Viewer
            While curImage IsNot Nothing
                ms = New MemoryStream
                curImage.Save(ms, ImageFormat.Tiff)
                PageViewer.Images.Add(ImImage.Load(ms))
                imgCounter += 1
                ms = Nothing
                'Captura outra imagem, se o scanner retornou uma
                curImage = Twain.ScanPage()
            End While
            Twain.CloseSource()
        Else
            'Limpa o CurrentView
            Me.CurrentView.Images.Clear()
            'Captura a imagem
            curImage = Twain.ScanPage()
            ' ScanPage returns Nothing when the feeder has no more pages, which ends the loop.
            While curImage IsNot Nothing
                Dim imageColor As Bitmap = CType(curImage.Clone, Bitmap)
                Dim imgBW As Bitmap = New Bitmap(imageColor.Width, imageColor.Height)

                For y As Integer = 0 To imageColor.Height - 1
                    For x As Integer = 0 To imageColor.Width - 1
                        Dim cor As Color = imageColor.GetPixel(x, y)
                        Dim bw As Integer = (cor.R * 0.3) + (cor.G * 0.59) + (cor.B * 0.11)
                        imgBW.SetPixel(x, y, Color.FromArgb(bw, bw, bw))
                    Next
                Next

                curImage = imgBW

                'Inclui a imagem capturada para a Document Viewer
                ms = New MemoryStream
                curImage.Save(ms, ImageFormat.Tiff)
                ' ADF pages go straight to PageViewer without the work area, so rotation and ">>"
                ' are disabled at the end.
                PageViewer.Images.Add(ImImage.Load(ms))
                imgCounter += 1
                ms = Nothing
                'Captura outra imagem, se o scanner retornou uma
                curImage = Twain.ScanPage()
            End While
            Twain.CloseSource()

        End If

        EnableDisableControls(True)

        'Atualiza o group box das paginas
        EnabledDisablePageControls()
        UpdategbxPages()
        btnAddImage.Enabled = False
        rdb90.Enabled = False
        rdb180.Enabled = False
        rdb270.Enabled = False
        Me.Cursor = Cursors.Default

    End Sub

    Private Sub rdbTIF_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdbTIF.CheckedChanged

    End Sub

    Private Sub ckbxFrentVers_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ckbxFrentVers.CheckedChanged

    End Sub

    Private Function ValidarPDF(ByVal arquivo As Stream) As Boolean

        Dim linhas(5) As String

        Dim buf() As Byte = {0}
        Dim readed As Integer

        Dim trFile As StreamReader
        Try
            trFile = New StreamReader(arquivo)
        Catch ex As Exception
            Throw ex
        End Try

        Try
            'Pegando o numero de bytes para processar 1 char
            readed = trFile.CurrentEncoding.GetByteCount("x")

            'primeira linha = %PDF-version
            trFile.BaseStream.Seek(0, SeekOrigin.Begin)
            ' ReadLine buffers ahead, so all later reads go through BaseStream with explicit
            ' positioning rather than through the reader.
            linhas(0) = trFile.ReadLine()

            ' A zero-length file makes this seek land before the start of the stream, which throws
            ' IOException; the Catch below then answers that the file is not a PDF.
            trFile.BaseStream.Seek(-1, SeekOrigin.End)
            trFile.BaseStream.Read(buf, 0, readed)

            'Tentando pegar o final da ultima linha
            Do While trFile.CurrentEncoding.GetChars(buf) = vbCr Or _
                     trFile.CurrentEncoding.GetChars(buf) = vbLf
                ' Read has just moved the position forward by readed bytes, so stepping back 2 *
                ' readed lands on the previous character. With readed = 1, after reading byte p the
                ' position is p + 1, and subtracting 2 gives p - 1.
                trFile.BaseStream.Position -= (readed * 2)
                trFile.BaseStream.Read(buf, 0, readed)
            Loop

            'ultima linha = %%EOF ...
            For i As Integer = 1 To 3
                'Lendo de trás pra frente
                Do While Not trFile.CurrentEncoding.GetChars(buf) = vbCr And _
                    Not trFile.CurrentEncoding.GetChars(buf) = vbLf
                    ' The bytes are walked backwards, so each character is prepended to rebuild the
                    ' line in reading order.
                    linhas(i) = trFile.CurrentEncoding.GetString(buf) & linhas(i)
                    trFile.BaseStream.Position -= (readed * 2)
                    trFile.BaseStream.Read(buf, 0, readed)
                Loop

                Do While trFile.CurrentEncoding.GetChars(buf) = vbCr Or _
                         trFile.CurrentEncoding.GetChars(buf) = vbLf
                    trFile.BaseStream.Position -= (readed * 2)
                    trFile.BaseStream.Read(buf, 0, readed)
                Loop
                'limpando a linha
                linhas(i) = linhas(i).Replace(vbCr, String.Empty).Replace(vbLf, String.Empty)
            Next

            'Testando para ver se a primeira linha tem o %PDF
            If linhas(0).IndexOf("%PDF") <> 0 Then
                ' Closing the reader also closes the stream passed in from OpenFile, so every return
                ' path releases it.
                trFile.Close()
                Return False
            End If

            'Testando novamente para ver se a ultima linha tem o %%EOF
            If linhas(1).IndexOf("%%EOF") <> 0 Then
                trFile.Close()
                Return False
            End If

            'Testar para ver se a segunda linha é um número
            If Not IsNumeric(linhas(2)) Then
                trFile.Close()
                Return False
            End If

            'terceira linha do final = startxref
            If linhas(3).IndexOf("startxref") <> 0 Then
                trFile.Close()
                Return False
            End If

            'procurando a posição do startxref
            trFile.BaseStream.Seek(Integer.Parse(linhas(2)), SeekOrigin.Begin)

            'Tentando pegar o final da ultima linha
            trFile.BaseStream.Read(buf, 0, readed)

            'ultima linha do final = xref
            For i As Integer = 4 To 6 - 1
                Do While Not trFile.CurrentEncoding.GetChars(buf) = vbCr And _
                    Not trFile.CurrentEncoding.GetChars(buf) = vbLf
                    linhas(i) &= trFile.CurrentEncoding.GetString(buf)
                    If trFile.BaseStream.Read(buf, 0, readed) = 0 Then Exit Do
                Loop

                trFile.BaseStream.Read(buf, 0, readed)

                If trFile.CurrentEncoding.GetChars(buf) = vbCr Or _
                   trFile.CurrentEncoding.GetChars(buf) = vbLf Then
                    trFile.BaseStream.Read(buf, 0, readed)
                End If
            Next

            'Testando novamente para ver se a ultima linha tem xref
            If Not (linhas(4).IndexOf("xref") = 0 Or _
                linhas(5).IndexOf("/XRef") >= 0) Then
                trFile.Close()
                Return False
            End If

            trFile.Close()
            Return True
        Catch ex As Exception
            'Curto ou malformado demais para estas leituras: nao e um PDF
            trFile.Close()
            Return False
        End Try

    End Function


#End Region

#Region " Propriedades "

    'Retorno do tipo de retorno do processamento
    Public ReadOnly Property Retorno() As Integer
        Get
            ' Returns the numeric value of clQSDigitalizaDocRetornoEnum, which starts as None.
            Return CType(nRetorno, Integer)
        End Get
    End Property

    'Expoe o nome do arquivo de imagem gerado
    Public ReadOnly Property NomeArquivoImagem() As String
        Get
            ' In WebMode this is always empty, whatever strFileName holds.
            If enumWorkMode = clQSDigitalizaMode.FileMode Then
                Return strFileName
            Else
                Return ""
            End If
        End Get
    End Property

    'Expoe o conteúdo do(s) arquivo(s) gerado(s)
    Public ReadOnly Property Conteudo() As String
        Get
            If enumWorkMode = clQSDigitalizaMode.FileMode Then
                Return strConteudo
            Else
                Return ""
            End If
        End Get
    End Property

    'Propriedade Destination (Read/Write)
    'Seta o caminho para salvar o arquivo (i.e. c:\temp ou http://localhost:80/sitecapturaArquivo.aspx)
    Public Property Destination() As String
        Get
            Return strDestination
        End Get
        Set(ByVal value As String)
            strDestination = value
        End Set
    End Property

    'Propriedade WorkMode (Read/Write)
    'Pode ser um arquivo (FileMode) ou um arquivo enviado por uma requisição web (WebMode)
    Public Property WorkMode() As clQSDigitalizaMode
        Get
            Return enumWorkMode
        End Get
        Set(ByVal value As clQSDigitalizaMode)
            enumWorkMode = value
        End Set
    End Property

    'Propriedade SaveTypeMode (Read/Write)
    'Pode ser apenas uma imagem em TIF (OnlyTIF), um arquivo PDF (OnlyPdf) ou escolher qual será salvo(TIFOrPDF)
    Public Property SaveTypeMode() As clQSDigitalizaSaveTypeMode
        Get
            Return enumSaveTypeMode
        End Get
        Set(ByVal value As clQSDigitalizaSaveTypeMode)
            enumSaveTypeMode = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Raw bytes of an imported PDF or multi-page TIF. Nothing means output is built from
    ''' PageViewer.
    ''' </summary>
    Public ArquivoPDF() As Byte
    ''' <summary>
    ''' Holds the extension with its leading dot, as returned by Path.GetExtension, for example
    ''' ".pdf".
    ''' </summary>
    Public ArquivoExtensao As String = ""

End Class
