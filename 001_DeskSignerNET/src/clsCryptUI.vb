' Shows the Windows certificate viewer dialog, either through CryptUI.dll or through a late-bound
' COM component when only a certificate ID is known. The TElX509Certificate overload fills
' CRYPTUI_VIEWCERTIFICATE_STRUCT, whose field order and types must match the native layout because
' it is passed by reference to CryptUIDlgViewCertificate. It uses the certificate's own context
' handle when one exists. Otherwise it builds a .NET X509Certificate from the encoded bytes and
' uses that handle, which must stay alive until the dialog returns.
Imports System.Runtime.InteropServices
Class clsCryptUI
    ''' <summary>
    ''' Flag values for dwFlags, plus the Win32 error code the dialog reports when the user cancels.
    ''' </summary>
    Public Const CRYPTUI_DISABLE_ADDTOSTORE As Integer = 16
    Public Const CRYPTUI_DISABLE_EDITPROPERTIES As Integer = 4
    Public Const CRYPTUI_DISABLE_EXPORT As Integer = 8192
    Public Const ERROR_CANCELLED As Integer = 1223

    Public Structure CRYPTUI_VIEWCERTIFICATE_STRUCT
        Public dwSize As Integer
        Public hwndParent As IntPtr
        Public dwFlags As Integer
        <MarshalAs(UnmanagedType.LPWStr)> Public szTitle As String
        Public pCertContext As IntPtr
        Public rgszPurposes As IntPtr
        Public cPurposes As Integer
        Public pCryptProviderData As IntPtr
        Public fpCryptProviderDataTrustedUsage As Boolean
        Public idxSigner As Int32
        Public idxCert As Int32
        Public fCounterSigner As Boolean
        Public idxCounterSigner As Int32
        Public cStores As Integer
        Public rghStores As IntPtr
        Public cPropSheetPages As Integer
        Public rgPropSheetPages As IntPtr
        Public nStartPage As Integer
    End Structure
    <DllImport("CryptUI.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function CryptUIDlgViewCertificate(ByRef pCertViewInfo As CRYPTUI_VIEWCERTIFICATE_STRUCT, ByRef pfPropertiesChanged As Boolean) As Boolean
    End Function
    Public Function MostrarCertificado(ByVal ID As String, ByVal hwndParent As IntPtr) As Boolean
        Dim QSCertificado As Object = Nothing
        Try
            ' Late-bound: the ProgID is resolved at run time, so a missing registration fails here
            ' and is logged and rethrown. The result is whatever VisualizarCertificado returns.
            QSCertificado = CreateObject("desksignercom.clscertificado")
            QSCertificado.autorizacao = "YOUR_LICENSE_KEY"
            MostrarCertificado = QSCertificado.VisualizarCertificado(ID)
        Catch ex As Exception
            Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Throw ex
        Finally
            Call LiberarZerar(QSCertificado)
        End Try
    End Function
    Public Function MostrarCertificado(ByVal qsCert As SBX509.TElX509Certificate, ByVal hwndParent As IntPtr) As Boolean
        Dim MSCert As System.Security.Cryptography.X509Certificates.X509Certificate = Nothing
        Try
            Dim QSCT As New CRYPTUI_VIEWCERTIFICATE_STRUCT()
            If hwndParent <> IntPtr.Zero Then
                QSCT.hwndParent = hwndParent
            End If
            ' dwSize must be the marshalled size of the structure; the native call uses it to
            ' recognise the structure layout.
            QSCT.dwSize = Marshal.SizeOf(QSCT)

            If qsCert.CertHandle = IntPtr.Zero Then
                Log.EscreveLOG(CodErroGenerico, "MostrarCertificado erro qsCert.CertHandle = 0", Nothing)

                ' MSCert is released only in Finally, after the dialog has closed, because
                ' pCertContext points at its handle.
                MSCert = New System.Security.Cryptography.X509Certificates.X509Certificate(qsCert.CertificateBinary)
                Log.EscreveLOG(CodErroGenerico, "MostrarCertificado erro qsMScert.Handle = " & MSCert.Handle.ToString(), Nothing)
                QSCT.pCertContext = MSCert.Handle
            Else
                QSCT.pCertContext = qsCert.CertHandle
            End If
            QSCT.szTitle = "Visualizar Certificado"
            ' Adding to a store and editing properties are disabled. Export stays enabled.
            QSCT.dwFlags = CRYPTUI_DISABLE_ADDTOSTORE Or CRYPTUI_DISABLE_EDITPROPERTIES
            ' With the flags above the combined value is 20 (16 Or 4), and start page 0 opens the
            ' first tab.
            QSCT.nStartPage = 0

            Dim pfPropertiesChanged As Boolean = False


            ' SetLastError:=True on the import keeps GetLastWin32Error valid here. A cancelled
            ' dialog counts as success, so only other errors return False.
            If Not CryptUIDlgViewCertificate(QSCT, pfPropertiesChanged) Then
                If Marshal.GetLastWin32Error() = ERROR_CANCELLED Then
                    Return True
                End If

                Log.EscreveLOG(CodErroGenerico, "MostrarCertificado erro Marshal.GetLastWin32Error=" & Marshal.GetLastWin32Error().ToString(), Nothing)
                Return False
            End If

            Return True
        Catch ex As Exception
            Throw ex
        Finally
            Call LiberarZerar(MSCert)
        End Try
    End Function

End Class
