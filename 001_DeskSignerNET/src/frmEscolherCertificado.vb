Imports System.Drawing
Imports System.Windows.Forms
Imports SBX509
Imports SBUtils

''' <summary>
''' Tela de escolha do certificado pessoal (repositório "MY"). Lista só os certificados com chave
''' privada e dentro da validade, ou todos quando bMostrarTodosCertificados.
''' </summary>
Friend Class frmEscolherCertificado
    Inherits Form

    Public bMostrarTodosCertificados As Boolean = False
    Public bcertificadoEscolhido As Boolean = False
    Public IDescolhido As String = Nothing
    Public CertificadoEscolhido As TElX509Certificate = Nothing

    Friend WithEvents lvCertificados As ListView
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancelar As Button
    Private m_Certificados As New List(Of TElX509Certificate)

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.lvCertificados = New ListView
        Me.btnOK = New Button
        Me.btnCancelar = New Button
        Me.SuspendLayout()
        Me.lvCertificados.View = View.Details
        Me.lvCertificados.FullRowSelect = True
        Me.lvCertificados.MultiSelect = False
        Me.lvCertificados.HideSelection = False
        Me.lvCertificados.Columns.Add("Emitido para", 170)
        Me.lvCertificados.Columns.Add("Emitido por", 150)
        Me.lvCertificados.Columns.Add("Válido até", 130)
        Me.lvCertificados.Location = New Point(12, 12)
        Me.lvCertificados.Size = New Size(470, 200)
        Me.btnOK.Text = "OK"
        Me.btnOK.Location = New Point(326, 222)
        Me.btnOK.Size = New Size(75, 23)
        Me.btnCancelar.Text = "Cancelar"
        Me.btnCancelar.DialogResult = DialogResult.Cancel
        Me.btnCancelar.Location = New Point(407, 222)
        Me.btnCancelar.Size = New Size(75, 23)
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancelar
        Me.ClientSize = New Size(494, 257)
        Me.Controls.AddRange(New Control() {Me.lvCertificados, Me.btnOK, Me.btnCancelar})
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = "Escolher Certificado"
        Me.ResumeLayout(False)
    End Sub

    Private Sub frmEscolherCertificado_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim store As SBWinCertStorage.TElWinCertStorage = Certificados.RetornarTodosCertificados("MY")
        For i As Integer = 0 To store.Count - 1
            Dim cert As TElX509Certificate = store.Certificates(i)
            If bMostrarTodosCertificados OrElse (cert.PrivateKeyExists AndAlso Certificados.ValidarDATACertificado(cert)) Then
                m_Certificados.Add(cert)
                lvCertificados.Items.Add(New ListViewItem(New String() {cert.SubjectName.CommonName, cert.IssuerName.CommonName, RetornaDATAFormatada(cert.ValidTo.ToLocalTime)}))
            End If
        Next
        If lvCertificados.Items.Count > 0 Then lvCertificados.Items(0).Selected = True
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click, lvCertificados.ItemActivate
        If lvCertificados.SelectedIndices.Count = 0 Then Exit Sub
        CertificadoEscolhido = m_Certificados(lvCertificados.SelectedIndices(0))
        IDescolhido = UCase(DigestToStr160(CertificadoEscolhido.GetHashSHA1))
        bcertificadoEscolhido = True
        Me.DialogResult = DialogResult.OK
    End Sub

End Class
