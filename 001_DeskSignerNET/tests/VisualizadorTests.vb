''' <summary>
''' Os visualizadores de certificado (CryptUI.dll e desksignercom, pelos stand-ins de stubs/). Os dois
''' trabalhos pedem licença: os testes começam em clsCryptUI.MostrarCertificado, que eles chamam.
''' </summary>
Public Class VisualizadorTests
    <Fact>
    Sub ImportarCertificado_VisualizadorDoWindows_MostraEFecha()
        Dim cert As New SBX509.TElX509Certificate
        cert.LoadFromBuffer(Convert.FromBase64String(CertB64))
        Assert.True(New clsCryptUI().MostrarCertificado(cert, IntPtr.Zero))
    End Sub

    <Fact>
    Sub VisualizarCertificado_VisualizadorDesksignercom_MostraEFecha()
        Assert.True(New clsCryptUI().MostrarCertificado(Thumb, IntPtr.Zero))
    End Sub

    <Fact>
    Sub SemLicenca_ImportarEVisualizarRecusam9999()
        Dim c As New clsCertificado With {.Autorizacao = "sem licenca"}
        Assert.Equal("9999", Codigo(c.ImportarCertificado(CertB64, "MY", True)))
        Assert.Equal("9999", Codigo(c.VisualizarCertificado(Thumb)))
    End Sub
End Class
