<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmDigitalizaDoc
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.GbxAreaTrabalho = New System.Windows.Forms.GroupBox
        Me.grpSaveMode = New System.Windows.Forms.GroupBox
        Me.rdbPDF = New System.Windows.Forms.RadioButton
        Me.rdbTIF = New System.Windows.Forms.RadioButton
        Me.ckbxColorido = New System.Windows.Forms.CheckBox
        Me.CurrentView = New DTI.ImageMan.Winforms.Viewer
        Me.btnDigitalizar = New System.Windows.Forms.Button
        Me.grpRotacao = New System.Windows.Forms.GroupBox
        Me.rdb270 = New System.Windows.Forms.RadioButton
        Me.rdb180 = New System.Windows.Forms.RadioButton
        Me.rdb90 = New System.Windows.Forms.RadioButton
        Me.ckbxFrentVers = New System.Windows.Forms.CheckBox
        Me.ckbxUtilBand = New System.Windows.Forms.CheckBox
        Me.lblTamanho = New System.Windows.Forms.Label
        Me.tbrBrilho = New System.Windows.Forms.TrackBar
        Me.lblBrilho = New System.Windows.Forms.Label
        Me.lblBrilhoAtual = New System.Windows.Forms.Label
        Me.lblResolucaoAtual = New System.Windows.Forms.Label
        Me.tbrResolucao = New System.Windows.Forms.TrackBar
        Me.lblResolucao = New System.Windows.Forms.Label
        Me.cbxScannerList = New System.Windows.Forms.ComboBox
        Me.lblScannerList = New System.Windows.Forms.Label
        Me.Button1 = New System.Windows.Forms.Button
        Me.btnConfirma = New System.Windows.Forms.Button
        Me.btnImportar = New System.Windows.Forms.Button
        Me.btnAddImage = New System.Windows.Forms.Button
        Me.gbxPages = New System.Windows.Forms.GroupBox
        Me.PageViewer = New DTI.ImageMan.Winforms.Viewer
        Me.btnLastImage = New System.Windows.Forms.Button
        Me.btnNextImage = New System.Windows.Forms.Button
        Me.btnPreviousPage = New System.Windows.Forms.Button
        Me.btnFirstPage = New System.Windows.Forms.Button
        Me.btnDeletePage = New System.Windows.Forms.Button
        Me.Twain = New DTI.ImageMan.Twain.TwainControl
        Me.ofDlgImportar = New System.Windows.Forms.OpenFileDialog
        Me.GbxAreaTrabalho.SuspendLayout()
        Me.grpSaveMode.SuspendLayout()
        Me.grpRotacao.SuspendLayout()
        CType(Me.tbrBrilho, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tbrResolucao, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbxPages.SuspendLayout()
        Me.SuspendLayout()
        '
        'GbxAreaTrabalho
        '
        Me.GbxAreaTrabalho.Controls.Add(Me.grpSaveMode)
        Me.GbxAreaTrabalho.Controls.Add(Me.ckbxColorido)
        Me.GbxAreaTrabalho.Controls.Add(Me.CurrentView)
        Me.GbxAreaTrabalho.Controls.Add(Me.btnDigitalizar)
        Me.GbxAreaTrabalho.Controls.Add(Me.grpRotacao)
        Me.GbxAreaTrabalho.Controls.Add(Me.ckbxFrentVers)
        Me.GbxAreaTrabalho.Controls.Add(Me.ckbxUtilBand)
        Me.GbxAreaTrabalho.Controls.Add(Me.lblTamanho)
        Me.GbxAreaTrabalho.Controls.Add(Me.tbrBrilho)
        Me.GbxAreaTrabalho.Controls.Add(Me.lblBrilho)
        Me.GbxAreaTrabalho.Controls.Add(Me.lblBrilhoAtual)
        Me.GbxAreaTrabalho.Controls.Add(Me.lblResolucaoAtual)
        Me.GbxAreaTrabalho.Controls.Add(Me.tbrResolucao)
        Me.GbxAreaTrabalho.Controls.Add(Me.lblResolucao)
        Me.GbxAreaTrabalho.Controls.Add(Me.cbxScannerList)
        Me.GbxAreaTrabalho.Controls.Add(Me.lblScannerList)
        Me.GbxAreaTrabalho.Location = New System.Drawing.Point(4, 12)
        Me.GbxAreaTrabalho.Name = "GbxAreaTrabalho"
        Me.GbxAreaTrabalho.Size = New System.Drawing.Size(485, 418)
        Me.GbxAreaTrabalho.TabIndex = 0
        Me.GbxAreaTrabalho.TabStop = False
        Me.GbxAreaTrabalho.Text = "Scanner / Importação (Área de Trabalho)"
        '
        'grpSaveMode
        '
        Me.grpSaveMode.Controls.Add(Me.rdbPDF)
        Me.grpSaveMode.Controls.Add(Me.rdbTIF)
        Me.grpSaveMode.Location = New System.Drawing.Point(9, 306)
        Me.grpSaveMode.Name = "grpSaveMode"
        Me.grpSaveMode.Size = New System.Drawing.Size(183, 70)
        Me.grpSaveMode.TabIndex = 23
        Me.grpSaveMode.TabStop = False
        Me.grpSaveMode.Text = "Salvar Como"
        '
        'rdbPDF
        '
        Me.rdbPDF.AutoSize = True
        Me.rdbPDF.Checked = True
        Me.rdbPDF.Enabled = False
        Me.rdbPDF.Location = New System.Drawing.Point(9, 43)
        Me.rdbPDF.Name = "rdbPDF"
        Me.rdbPDF.Size = New System.Drawing.Size(85, 17)
        Me.rdbPDF.TabIndex = 1
        Me.rdbPDF.TabStop = True
        Me.rdbPDF.Text = "Arquivo PDF"
        Me.rdbPDF.UseVisualStyleBackColor = True
        '
        'rdbTIF
        '
        Me.rdbTIF.AutoSize = True
        Me.rdbTIF.Enabled = False
        Me.rdbTIF.Location = New System.Drawing.Point(9, 22)
        Me.rdbTIF.Name = "rdbTIF"
        Me.rdbTIF.Size = New System.Drawing.Size(80, 17)
        Me.rdbTIF.TabIndex = 0
        Me.rdbTIF.Text = "Arquivo TIF"
        Me.rdbTIF.UseVisualStyleBackColor = True
        '
        'ckbxColorido
        '
        Me.ckbxColorido.AutoSize = True
        Me.ckbxColorido.Location = New System.Drawing.Point(9, 197)
        Me.ckbxColorido.Name = "ckbxColorido"
        Me.ckbxColorido.Size = New System.Drawing.Size(104, 17)
        Me.ckbxColorido.TabIndex = 22
        Me.ckbxColorido.Text = "Imagem Colorida"
        Me.ckbxColorido.UseVisualStyleBackColor = True
        '
        'CurrentView
        '
        Me.CurrentView.AdjustVerticalResolution = False
        Me.CurrentView.AntialiasDisplay = False
        Me.CurrentView.AsyncLoad = False
        Me.CurrentView.AutoCenter = True
        Me.CurrentView.AutoRefresh = True
        Me.CurrentView.AutoScaleMode = DTI.ImageMan.Winforms.ScaleMode.DisplayOnly
        Me.CurrentView.LeftButtonBehavior = DTI.ImageMan.Winforms.MouseFunctions.None
        Me.CurrentView.Location = New System.Drawing.Point(228, 19)
        Me.CurrentView.MouseWheelBehavior = DTI.ImageMan.Winforms.MouseWheelBehaviors.ScrollVertical
        Me.CurrentView.MouseZoomPercentage = 10
        Me.CurrentView.Name = "CurrentView"
        Me.CurrentView.ProcessCallback = Nothing
        Me.CurrentView.RightButtonBehavior = DTI.ImageMan.Winforms.MouseFunctions.None
        Me.CurrentView.ScaleMouseEventCoordinates = True
        Me.CurrentView.ScrollableOrigin = New System.Drawing.Point(0, 0)
        Me.CurrentView.ScrollableRegion = New System.Drawing.Size(0, 0)
        Me.CurrentView.ScrollOnMouseWheel = True
        Me.CurrentView.Size = New System.Drawing.Size(250, 350)
        Me.CurrentView.TabIndex = 21
        Me.CurrentView.ZoomLevel = 100.0!
        '
        'btnDigitalizar
        '
        Me.btnDigitalizar.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnDigitalizar.Location = New System.Drawing.Point(9, 382)
        Me.btnDigitalizar.Name = "btnDigitalizar"
        Me.btnDigitalizar.Size = New System.Drawing.Size(75, 25)
        Me.btnDigitalizar.TabIndex = 20
        Me.btnDigitalizar.Text = "&Digitalizar"
        Me.btnDigitalizar.UseVisualStyleBackColor = False
        '
        'grpRotacao
        '
        Me.grpRotacao.Controls.Add(Me.rdb270)
        Me.grpRotacao.Controls.Add(Me.rdb180)
        Me.grpRotacao.Controls.Add(Me.rdb90)
        Me.grpRotacao.Location = New System.Drawing.Point(9, 246)
        Me.grpRotacao.Name = "grpRotacao"
        Me.grpRotacao.Size = New System.Drawing.Size(183, 54)
        Me.grpRotacao.TabIndex = 19
        Me.grpRotacao.TabStop = False
        Me.grpRotacao.Text = "Rotacao"
        '
        'rdb270
        '
        Me.rdb270.AutoSize = True
        Me.rdb270.Enabled = False
        Me.rdb270.Location = New System.Drawing.Point(109, 22)
        Me.rdb270.Name = "rdb270"
        Me.rdb270.Size = New System.Drawing.Size(47, 17)
        Me.rdb270.TabIndex = 2
        Me.rdb270.TabStop = True
        Me.rdb270.Text = "270º"
        Me.rdb270.UseVisualStyleBackColor = True
        '
        'rdb180
        '
        Me.rdb180.AutoSize = True
        Me.rdb180.Enabled = False
        Me.rdb180.Location = New System.Drawing.Point(56, 22)
        Me.rdb180.Name = "rdb180"
        Me.rdb180.Size = New System.Drawing.Size(47, 17)
        Me.rdb180.TabIndex = 1
        Me.rdb180.TabStop = True
        Me.rdb180.Text = "180º"
        Me.rdb180.UseVisualStyleBackColor = True
        '
        'rdb90
        '
        Me.rdb90.AutoSize = True
        Me.rdb90.Enabled = False
        Me.rdb90.Location = New System.Drawing.Point(9, 22)
        Me.rdb90.Name = "rdb90"
        Me.rdb90.Size = New System.Drawing.Size(41, 17)
        Me.rdb90.TabIndex = 0
        Me.rdb90.TabStop = True
        Me.rdb90.Text = "90º"
        Me.rdb90.UseVisualStyleBackColor = True
        '
        'ckbxFrentVers
        '
        Me.ckbxFrentVers.AutoSize = True
        Me.ckbxFrentVers.Location = New System.Drawing.Point(9, 220)
        Me.ckbxFrentVers.Name = "ckbxFrentVers"
        Me.ckbxFrentVers.Size = New System.Drawing.Size(137, 17)
        Me.ckbxFrentVers.TabIndex = 18
        Me.ckbxFrentVers.Text = "Frente e Verso (Duplex)"
        Me.ckbxFrentVers.UseVisualStyleBackColor = True
        Me.ckbxFrentVers.Visible = False
        '
        'ckbxUtilBand
        '
        Me.ckbxUtilBand.AutoSize = True
        Me.ckbxUtilBand.Location = New System.Drawing.Point(9, 174)
        Me.ckbxUtilBand.Name = "ckbxUtilBand"
        Me.ckbxUtilBand.Size = New System.Drawing.Size(129, 17)
        Me.ckbxUtilBand.TabIndex = 17
        Me.ckbxUtilBand.Text = "Utilizar Bandeja (ADF)"
        Me.ckbxUtilBand.UseVisualStyleBackColor = True
        '
        'lblTamanho
        '
        Me.lblTamanho.AutoSize = True
        Me.lblTamanho.Location = New System.Drawing.Point(225, 372)
        Me.lblTamanho.Name = "lblTamanho"
        Me.lblTamanho.Size = New System.Drawing.Size(55, 13)
        Me.lblTamanho.TabIndex = 16
        Me.lblTamanho.Text = "Tamanho:"
        '
        'tbrBrilho
        '
        Me.tbrBrilho.LargeChange = 20
        Me.tbrBrilho.Location = New System.Drawing.Point(9, 123)
        Me.tbrBrilho.Maximum = 900
        Me.tbrBrilho.Minimum = -900
        Me.tbrBrilho.Name = "tbrBrilho"
        Me.tbrBrilho.Size = New System.Drawing.Size(183, 45)
        Me.tbrBrilho.SmallChange = 10
        Me.tbrBrilho.TabIndex = 8
        Me.tbrBrilho.TickFrequency = 20
        '
        'lblBrilho
        '
        Me.lblBrilho.AutoSize = True
        Me.lblBrilho.Location = New System.Drawing.Point(6, 107)
        Me.lblBrilho.Name = "lblBrilho"
        Me.lblBrilho.Size = New System.Drawing.Size(93, 13)
        Me.lblBrilho.TabIndex = 7
        Me.lblBrilho.Text = "Brilho (-900 à 900)"
        '
        'lblBrilhoAtual
        '
        Me.lblBrilhoAtual.AutoSize = True
        Me.lblBrilhoAtual.Location = New System.Drawing.Point(194, 140)
        Me.lblBrilhoAtual.Name = "lblBrilhoAtual"
        Me.lblBrilhoAtual.Size = New System.Drawing.Size(28, 13)
        Me.lblBrilhoAtual.TabIndex = 6
        Me.lblBrilhoAtual.Text = "-900"
        '
        'lblResolucaoAtual
        '
        Me.lblResolucaoAtual.AutoSize = True
        Me.lblResolucaoAtual.Location = New System.Drawing.Point(197, 81)
        Me.lblResolucaoAtual.Name = "lblResolucaoAtual"
        Me.lblResolucaoAtual.Size = New System.Drawing.Size(25, 13)
        Me.lblResolucaoAtual.TabIndex = 5
        Me.lblResolucaoAtual.Text = "300"
        '
        'tbrResolucao
        '
        Me.tbrResolucao.LargeChange = 10
        Me.tbrResolucao.Location = New System.Drawing.Point(9, 72)
        Me.tbrResolucao.Maximum = 300
        Me.tbrResolucao.Minimum = 75
        Me.tbrResolucao.Name = "tbrResolucao"
        Me.tbrResolucao.Size = New System.Drawing.Size(183, 45)
        Me.tbrResolucao.SmallChange = 5
        Me.tbrResolucao.TabIndex = 4
        Me.tbrResolucao.TickFrequency = 10
        Me.tbrResolucao.Value = 75
        '
        'lblResolucao
        '
        Me.lblResolucao.AutoSize = True
        Me.lblResolucao.Location = New System.Drawing.Point(6, 56)
        Me.lblResolucao.Name = "lblResolucao"
        Me.lblResolucao.Size = New System.Drawing.Size(126, 13)
        Me.lblResolucao.TabIndex = 2
        Me.lblResolucao.Text = "Resolução (75 à 300) dpi"
        '
        'cbxScannerList
        '
        Me.cbxScannerList.FormattingEnabled = True
        Me.cbxScannerList.Location = New System.Drawing.Point(9, 32)
        Me.cbxScannerList.Name = "cbxScannerList"
        Me.cbxScannerList.Size = New System.Drawing.Size(183, 21)
        Me.cbxScannerList.TabIndex = 1
        '
        'lblScannerList
        '
        Me.lblScannerList.AutoSize = True
        Me.lblScannerList.Location = New System.Drawing.Point(6, 16)
        Me.lblScannerList.Name = "lblScannerList"
        Me.lblScannerList.Size = New System.Drawing.Size(106, 13)
        Me.lblScannerList.TabIndex = 0
        Me.lblScannerList.Text = "Selecione o Scanner"
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.Button1.Location = New System.Drawing.Point(696, 437)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 25)
        Me.Button1.TabIndex = 1
        Me.Button1.Text = "Sai&r"
        Me.Button1.UseVisualStyleBackColor = False
        '
        'btnConfirma
        '
        Me.btnConfirma.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnConfirma.Location = New System.Drawing.Point(615, 437)
        Me.btnConfirma.Name = "btnConfirma"
        Me.btnConfirma.Size = New System.Drawing.Size(75, 25)
        Me.btnConfirma.TabIndex = 2
        Me.btnConfirma.Text = "&Confirma"
        Me.btnConfirma.UseVisualStyleBackColor = False
        '
        'btnImportar
        '
        Me.btnImportar.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnImportar.Location = New System.Drawing.Point(534, 437)
        Me.btnImportar.Name = "btnImportar"
        Me.btnImportar.Size = New System.Drawing.Size(75, 25)
        Me.btnImportar.TabIndex = 3
        Me.btnImportar.Text = "&Importar..."
        Me.btnImportar.UseVisualStyleBackColor = False
        '
        'btnAddImage
        '
        Me.btnAddImage.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnAddImage.Enabled = False
        Me.btnAddImage.Location = New System.Drawing.Point(495, 249)
        Me.btnAddImage.Name = "btnAddImage"
        Me.btnAddImage.Size = New System.Drawing.Size(27, 27)
        Me.btnAddImage.TabIndex = 4
        Me.btnAddImage.Text = ">>"
        Me.btnAddImage.UseVisualStyleBackColor = False
        '
        'gbxPages
        '
        Me.gbxPages.Controls.Add(Me.PageViewer)
        Me.gbxPages.Controls.Add(Me.btnLastImage)
        Me.gbxPages.Controls.Add(Me.btnNextImage)
        Me.gbxPages.Controls.Add(Me.btnPreviousPage)
        Me.gbxPages.Controls.Add(Me.btnFirstPage)
        Me.gbxPages.Controls.Add(Me.btnDeletePage)
        Me.gbxPages.Location = New System.Drawing.Point(528, 12)
        Me.gbxPages.Name = "gbxPages"
        Me.gbxPages.Size = New System.Drawing.Size(262, 418)
        Me.gbxPages.TabIndex = 5
        Me.gbxPages.TabStop = False
        Me.gbxPages.Text = "Página"
        '
        'PageViewer
        '
        Me.PageViewer.AdjustVerticalResolution = False
        Me.PageViewer.AntialiasDisplay = False
        Me.PageViewer.AsyncLoad = False
        Me.PageViewer.AutoCenter = True
        Me.PageViewer.AutoRefresh = True
        Me.PageViewer.AutoScaleMode = DTI.ImageMan.Winforms.ScaleMode.DisplayOnly
        Me.PageViewer.LeftButtonBehavior = DTI.ImageMan.Winforms.MouseFunctions.None
        Me.PageViewer.Location = New System.Drawing.Point(6, 16)
        Me.PageViewer.MouseWheelBehavior = DTI.ImageMan.Winforms.MouseWheelBehaviors.ScrollVertical
        Me.PageViewer.MouseZoomPercentage = 10
        Me.PageViewer.Name = "PageViewer"
        Me.PageViewer.ProcessCallback = Nothing
        Me.PageViewer.RightButtonBehavior = DTI.ImageMan.Winforms.MouseFunctions.None
        Me.PageViewer.ScaleMouseEventCoordinates = True
        Me.PageViewer.ScrollableOrigin = New System.Drawing.Point(0, 0)
        Me.PageViewer.ScrollableRegion = New System.Drawing.Size(0, 0)
        Me.PageViewer.ScrollOnMouseWheel = True
        Me.PageViewer.Size = New System.Drawing.Size(250, 350)
        Me.PageViewer.TabIndex = 22
        Me.PageViewer.ZoomLevel = 100.0!
        '
        'btnLastImage
        '
        Me.btnLastImage.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnLastImage.Location = New System.Drawing.Point(87, 382)
        Me.btnLastImage.Name = "btnLastImage"
        Me.btnLastImage.Size = New System.Drawing.Size(28, 25)
        Me.btnLastImage.TabIndex = 9
        Me.btnLastImage.Text = ">|"
        Me.btnLastImage.UseVisualStyleBackColor = False
        '
        'btnNextImage
        '
        Me.btnNextImage.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnNextImage.Location = New System.Drawing.Point(60, 382)
        Me.btnNextImage.Name = "btnNextImage"
        Me.btnNextImage.Size = New System.Drawing.Size(28, 25)
        Me.btnNextImage.TabIndex = 8
        Me.btnNextImage.Text = ">>"
        Me.btnNextImage.UseVisualStyleBackColor = False
        '
        'btnPreviousPage
        '
        Me.btnPreviousPage.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnPreviousPage.Location = New System.Drawing.Point(33, 382)
        Me.btnPreviousPage.Name = "btnPreviousPage"
        Me.btnPreviousPage.Size = New System.Drawing.Size(28, 25)
        Me.btnPreviousPage.TabIndex = 7
        Me.btnPreviousPage.Text = "<<"
        Me.btnPreviousPage.UseVisualStyleBackColor = False
        '
        'btnFirstPage
        '
        Me.btnFirstPage.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnFirstPage.Location = New System.Drawing.Point(6, 382)
        Me.btnFirstPage.Name = "btnFirstPage"
        Me.btnFirstPage.Size = New System.Drawing.Size(28, 25)
        Me.btnFirstPage.TabIndex = 5
        Me.btnFirstPage.Text = "|<"
        Me.btnFirstPage.UseVisualStyleBackColor = False
        '
        'btnDeletePage
        '
        Me.btnDeletePage.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnDeletePage.Location = New System.Drawing.Point(177, 382)
        Me.btnDeletePage.Name = "btnDeletePage"
        Me.btnDeletePage.Size = New System.Drawing.Size(75, 25)
        Me.btnDeletePage.TabIndex = 2
        Me.btnDeletePage.Text = "&Excluir"
        Me.btnDeletePage.UseVisualStyleBackColor = False
        '
        'ofDlgImportar
        '
        Me.ofDlgImportar.Filter = "Arquivos TIF |*.tif|Arquivos JPG|*.jpg|Arquivos Bitmap|*.bmp|Arquivos PDF|*.pdf"
        Me.ofDlgImportar.Title = "Importar Imagem"
        '
        'FrmDigitalizaDoc
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(792, 471)
        Me.Controls.Add(Me.gbxPages)
        Me.Controls.Add(Me.btnAddImage)
        Me.Controls.Add(Me.btnImportar)
        Me.Controls.Add(Me.btnConfirma)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.GbxAreaTrabalho)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmDigitalizaDoc"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Digitalização de Documentos"
        Me.GbxAreaTrabalho.ResumeLayout(False)
        Me.GbxAreaTrabalho.PerformLayout()
        Me.grpSaveMode.ResumeLayout(False)
        Me.grpSaveMode.PerformLayout()
        Me.grpRotacao.ResumeLayout(False)
        Me.grpRotacao.PerformLayout()
        CType(Me.tbrBrilho, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tbrResolucao, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbxPages.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GbxAreaTrabalho As System.Windows.Forms.GroupBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents btnConfirma As System.Windows.Forms.Button
    Friend WithEvents btnImportar As System.Windows.Forms.Button
    Friend WithEvents btnAddImage As System.Windows.Forms.Button
    Friend WithEvents gbxPages As System.Windows.Forms.GroupBox
    Friend WithEvents btnLastImage As System.Windows.Forms.Button
    Friend WithEvents btnNextImage As System.Windows.Forms.Button
    Friend WithEvents btnPreviousPage As System.Windows.Forms.Button
    Friend WithEvents btnFirstPage As System.Windows.Forms.Button
    Friend WithEvents btnDeletePage As System.Windows.Forms.Button
    Friend WithEvents lblResolucao As System.Windows.Forms.Label
    Friend WithEvents cbxScannerList As System.Windows.Forms.ComboBox
    Friend WithEvents lblScannerList As System.Windows.Forms.Label
    Friend WithEvents tbrResolucao As System.Windows.Forms.TrackBar
    Friend WithEvents tbrBrilho As System.Windows.Forms.TrackBar
    Friend WithEvents lblBrilho As System.Windows.Forms.Label
    Friend WithEvents lblBrilhoAtual As System.Windows.Forms.Label
    Friend WithEvents lblResolucaoAtual As System.Windows.Forms.Label
    Friend WithEvents btnDigitalizar As System.Windows.Forms.Button
    Friend WithEvents grpRotacao As System.Windows.Forms.GroupBox
    Friend WithEvents rdb270 As System.Windows.Forms.RadioButton
    Friend WithEvents rdb180 As System.Windows.Forms.RadioButton
    Friend WithEvents rdb90 As System.Windows.Forms.RadioButton
    Friend WithEvents ckbxFrentVers As System.Windows.Forms.CheckBox
    Friend WithEvents ckbxUtilBand As System.Windows.Forms.CheckBox
    Friend WithEvents lblTamanho As System.Windows.Forms.Label
    Friend WithEvents CurrentView As DTI.ImageMan.Winforms.Viewer
    Friend WithEvents PageViewer As DTI.ImageMan.Winforms.Viewer
    Friend WithEvents ckbxColorido As System.Windows.Forms.CheckBox
    Friend WithEvents ofDlgImportar As System.Windows.Forms.OpenFileDialog
    Friend WithEvents grpSaveMode As System.Windows.Forms.GroupBox
    Friend WithEvents rdbPDF As System.Windows.Forms.RadioButton
    Friend WithEvents rdbTIF As System.Windows.Forms.RadioButton
    Friend WithEvents Twain As DTI.ImageMan.Twain.TwainControl
End Class
