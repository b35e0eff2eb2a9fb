''' <summary>
''' Exposes certificate operations to COM clients, and each one returns an XML string rather than
''' throwing. Every public method first checks the authorization set through Autorizacao, which is
''' held in m_Licenca, so a client must set that property before any call. Each method then calls
''' Geral.SetarLicencaELDOS, gathers certificate data from Certificados or clsCryptUI, and builds
''' the reply in a clsXMLSaida. The reply starts with MontarInfo, takes its tags from InserirTAG2
''' and InserirSUBTAG2, and is read out by RetornaXMLSaida. Failures are logged and turned into XML
''' by Geral.RetornaXMLErro, and every local object is released in Finally through
''' Geral.LiberarZerar.
''' </summary>
<ComClass("1168d7c1-2f28-462e-89a6-2369d6e553e8", "432e0b58-df23-4019-9312-1f31619473dd", "95c0c3ba-c7dc-4acf-82c2-bdf8a31d60d3")>
Public Class clsCertificado
    Implements IclsCertificado

#Region " COM GUIDs "
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "1168d7c1-2f28-462e-89a6-2369d6e553e8"
    ''' <summary>
    ''' These constants repeat the three GUIDs in the ComClass attribute and must stay identical to
    ''' them.
    ''' </summary>
    Public Const InterfaceId As String = "432e0b58-df23-4019-9312-1f31619473dd"
    Public Const EventsId As String = "95c0c3ba-c7dc-4acf-82c2-bdf8a31d60d3"
#End Region

    ''' <summary>
    ''' Holds the only per-instance state: the authorization string that every method passes to
    ''' Validacao.ValidarLicenca before it does any work.
    ''' </summary>
    Dim m_Licenca As String
    ''' <summary>
    ''' Must be set before any method is called, otherwise ValidarLicenca receives whatever
    ''' m_Licenca currently holds.
    ''' </summary>
    Public Property Autorizacao() As String
        Get

        End Get
        Set(value As String)
            m_Licenca = value
        End Set
    End Property

    ''' <summary>
    ''' Lists every certificate in the "MY" store as XML. Control runs through license checks, store
    ''' enumeration, a header with the store name and count, and one CERTIFICADOS_DADO entry per
    ''' certificate. Any failure returns error XML instead of the list.
    ''' </summary>
    Public Function ListarCertificadosPessoais() As String Implements IclsCertificado.ListarCertificadosPessoais
        Dim Erro As PRIRAVIK.QSException
        Dim MyCollectionValores As Dictionary(Of String, String)
        Dim XMLstring As String = Nothing
        Dim i As Integer
        Dim StrTAG As String
        Dim objXMLOut As clsXMLSaida
        Dim cCertificado As SBWinCertStorage.TElWinCertStorage = Nothing

        Try
            ' The caller's license is checked before the ELDOS license is set, so a rejected
            ' authorization stops the call before any certificate library work.
            Call Validacao.ValidarLicenca(m_Licenca)
            Call Geral.SetarLicencaELDOS()

            objXMLOut = New clsXMLSaida

            MyCollectionValores = New Dictionary(Of String, String)
            StrTAG = ""
            XMLstring = Nothing

            ' The storage object returned here owns its certificates and is disposed both
            ' explicitly below and in Finally.
            cCertificado = Certificados.RetornarTodosCertificados("MY")

            Call objXMLOut.MontarInfo()

            MyCollectionValores.Clear()
            Call objXMLOut.InserirTAG2("STORE", "MY", MyCollectionValores)

            MyCollectionValores.Clear()
            ' The Integer count is converted implicitly into the String-valued dictionary, so
            ' three certificates give QtdeRegistros = "3".
            MyCollectionValores.Add("QtdeRegistros", cCertificado.Count)

            'Se tiver cPF ou cNPJ coloca aqui 
            StrTAG = ""
            ' StrTAG is empty here, so the CERTIFICADOS tag carries only the QtdeRegistros
            ' attribute.
            Call objXMLOut.InserirTAG2("CERTIFICADOS", StrTAG, MyCollectionValores)

            ' With an empty store, Count - 1 is -1, the loop never runs, and the XML holds
            ' QtdeRegistros = "0" with no CERTIFICADOS_DADO entries.
            For i = 0 To cCertificado.Count - 1
                MyCollectionValores.Clear()
                ' The zero-based position is recorded as "dado", so the second certificate in the
                ' store is reported with dado = "1".
                MyCollectionValores.Add("dado", i)
                ' RetornarDadosCertificado adds this certificate's details to the same dictionary
                ' that already holds "dado", and the same StrTAG variable is then handed to
                ' InserirSUBTAG2 as the entry's text.
                Call Geral.RetornarDadosCertificado(cCertificado.Certificates(i), MyCollectionValores, StrTAG, Nothing)
                Call objXMLOut.InserirSUBTAG2("CERTIFICADOS", "CERTIFICADOS_DADO", StrTAG, MyCollectionValores)
            Next

            Call objXMLOut.RetornaXMLSaida(XMLstring)

            'libera memória interna
            Call cCertificado.Dispose()

            Return XMLstring
        Catch ex As PRIRAVIK.QSException
            ' Exceptions already of type QSException keep their own code and message, both for the
            ' log and for the error XML.
            Erro = ex
            Log.EscreveLOG(Erro.CodErro, Erro.MsgErro, Erro)
            Return Geral.RetornaXMLErro(Erro)
        Catch ex As Exception
            ' Any other exception is wrapped in a QSException and logged under the generic code
            ' and message.
            Erro = New PRIRAVIK.QSException(ex)
            Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, Erro)
            Return Geral.RetornaXMLErro(Erro)
        Finally
            Call Geral.LiberarZerar(objXMLOut)
            Call Geral.LiberarZerar(cCertificado)
        End Try
    End Function
    ''' <summary>
    ''' Same flow as ListarCertificadosPessoais, but for the "AddressBook" store. The XML STORE tag
    ''' always says "AddressBook", even when the fallback store name below is the one actually read.
    ''' </summary>
    Public Function ListarCertificadosTerceiros() As String Implements IclsCertificado.ListarCertificadosTerceiros
        Dim Erro As PRIRAVIK.QSException
        Dim MyCollectionValores As Dictionary(Of String, String)
        Dim XMLstring As String = Nothing
        Dim i As Integer
        Dim StrTAG As String
        Dim objXMLOut As clsXMLSaida
        Dim cCertificado As SBWinCertStorage.TElWinCertStorage = Nothing

        Try
            Call Validacao.ValidarLicenca(m_Licenca)
            Call Geral.SetarLicencaELDOS()

            objXMLOut = New clsXMLSaida

            MyCollectionValores = New Dictionary(Of String, String)
            StrTAG = ""
            XMLstring = Nothing

            cCertificado = Certificados.RetornarTodosCertificados("AddressBook")
            ' Only when the first store gives zero certificates is it disposed and the second
            ' store name tried. The count and entries that follow come from whichever storage ends
            ' up in cCertificado.
            If cCertificado.Count <= 0 Then
                'testar end point que nao tem certificado da cadeia
                'nao sei por que é assim, mas está acontecendo
                Call cCertificado.Dispose()
                cCertificado = Certificados.RetornarTodosCertificados("Addresbook")
            End If

            Call objXMLOut.MontarInfo()

            MyCollectionValores.Clear()
            Call objXMLOut.InserirTAG2("STORE", "AddressBook", MyCollectionValores)

            MyCollectionValores.Clear()
            MyCollectionValores.Add("QtdeRegistros", cCertificado.Count)

            'Se tiver cPF ou cNPJ coloca aqui 
            StrTAG = ""
            Call objXMLOut.InserirTAG2("CERTIFICADOS", StrTAG, MyCollectionValores)

            For i = 0 To cCertificado.Count - 1
                MyCollectionValores.Clear()
                MyCollectionValores.Add("dado", i)
                Call Geral.RetornarDadosCertificado(cCertificado.Certificates(i), MyCollectionValores, StrTAG, Nothing)
                Call objXMLOut.InserirSUBTAG2("CERTIFICADOS", "CERTIFICADOS_DADO", StrTAG, MyCollectionValores)
            Next

            Call objXMLOut.RetornaXMLSaida(XMLstring)

            'libera memória interna
            Call cCertificado.Dispose()

            Return XMLstring
        Catch ex As PRIRAVIK.QSException
            Erro = ex
            Log.EscreveLOG(Erro.CodErro, Erro.MsgErro, Erro)
            Return Geral.RetornaXMLErro(Erro)
        Catch ex As Exception
            Erro = New PRIRAVIK.QSException(ex)
            Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, Erro)
            Return Geral.RetornaXMLErro(Erro)
        Finally
            Call Geral.LiberarZerar(objXMLOut)
            Call Geral.LiberarZerar(cCertificado)
        End Try
    End Function
    ''' <summary>
    ''' Shows one personal certificate, identified by IDcertificado, in a CryptUI viewer. The reply
    ''' holds only the info part.
    ''' </summary>
    Public Function VisualizarCertificado(IDcertificado As String) As String Implements IclsCertificado.VisualizarCertificado
        Dim Erro As PRIRAVIK.QSException
        Dim XMLstring As String = Nothing
        Dim objXMLOut As clsXMLSaida
        Dim objCryptUI As clsCryptUI

        Try
            Call Validacao.ValidarLicenca(m_Licenca)
            Call Geral.SetarLicencaELDOS()

            ' An empty or missing IDcertificado is rejected here as a QSException, before any UI
            ' object is created.
            Call Validacao.ValidarStringObrigatoria(IDcertificado, "IDcertificado")


            objXMLOut = New clsXMLSaida
            objCryptUI = New clsCryptUI

            ' IntPtr.Zero is passed as the second argument of MostrarCertificado. A False result
            ' is not an exception: it produces ordinary XML whose info carries
            ' ERRO_USUARIO_CANCELOU.
            If objCryptUI.MostrarCertificado(IDcertificado, IntPtr.Zero) Then
                Call objXMLOut.MontarInfo()
            Else
                Call objXMLOut.MontarInfo(ERRO_USUARIO_CANCELOU, "Erro ao visualizar certificado")
            End If

            Call objXMLOut.RetornaXMLSaida(XMLstring)

            Return XMLstring
        Catch ex As PRIRAVIK.QSException
            Erro = ex
            Log.EscreveLOG(Erro.CodErro, Erro.MsgErro, Erro)
            Return Geral.RetornaXMLErro(Erro)
        Catch ex As Exception
            ' This catch passes the original exception straight to the log and to RetornaXMLErro,
            ' whereas the listing methods wrap it in a QSException first.
            Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Return Geral.RetornaXMLErro(ex)
        Finally
            Call Geral.LiberarZerar(objXMLOut)
        End Try
    End Function
    ''' <summary>
    ''' Requires a non-empty file path and store name, then replies with a plain success info block.
    ''' The replies from the two validations below are the only outcomes that depend on the
    ''' arguments.
    ''' </summary>
    Public Function InstalarLCR(CaminhoArquivoLCR As String, StoreName As String) As String Implements IclsCertificado.InstalarLCR
        Dim Erro As PRIRAVIK.QSException
        Dim XMLstring As String = Nothing
        Dim objXMLOut As clsXMLSaida

        Try
            Call Validacao.ValidarLicenca(m_Licenca)
            Call Geral.SetarLicencaELDOS()

            Call Validacao.ValidarStringObrigatoria(CaminhoArquivoLCR, "CaminhoArquivoLCR")
            Call Validacao.ValidarStringObrigatoria(StoreName, "StoreName")


            objXMLOut = New clsXMLSaida

            Call objXMLOut.MontarInfo()

            Call objXMLOut.RetornaXMLSaida(XMLstring)

            Return XMLstring
        Catch ex As PRIRAVIK.QSException
            Erro = ex
            Log.EscreveLOG(Erro.CodErro, Erro.MsgErro, Erro)
            Return Geral.RetornaXMLErro(Erro)
        Catch ex As Exception
            Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Return Geral.RetornaXMLErro(ex)
        Finally
            Call Geral.LiberarZerar(objXMLOut)
        End Try
    End Function
    ''' <summary>
    ''' Looks up a personal certificate by ID and validates it with Certificados.ValidarCertificado.
    ''' It reports success for cvOk and cvSelfSigned, and otherwise reports a reason code and
    ''' message.
    ''' </summary>
    Public Function VerificarCertificado(IDcertificado As String) As String Implements IclsCertificado.VerificarCertificado
        Dim Erro As PRIRAVIK.QSException
        Dim XMLstring As String = Nothing
        Dim objXMLOut As clsXMLSaida
        Dim myCertificado As SBX509.TElX509Certificate = Nothing
        Dim myCertificadoChain As SBX509.TElX509CertificateChain = Nothing
        Dim myStatus As SBX509.TSBCertificateValidity = Nothing
        Dim qsReason As Integer
        Dim qsCodReason As String
        Dim qsMsgReason As String

        Try
            Call Validacao.ValidarLicenca(m_Licenca)
            Call Geral.SetarLicencaELDOS()

            Call Validacao.ValidarStringObrigatoria(IDcertificado, "IDcertificado")


            objXMLOut = New clsXMLSaida
            ' The chain is created here and handed to RetornaCertificadoPessoal, and it is
            ' released with the certificate in Finally.
            myCertificadoChain = New SBX509.TElX509CertificateChain
            myCertificado = Certificados.RetornaCertificadoPessoal(IDcertificado, myCertificadoChain)

            myStatus = Nothing
            Call Log.TRACE("validar certificado= " & IDcertificado)
            ' The two False flags are passed as given. The results come back through myStatus and
            ' qsReason, and both are used by the Select below.
            Call Certificados.ValidarCertificado(myCertificado, False, False, myStatus, qsReason)

            Call Log.TRACE("validar certificado qsReason= " & qsReason.ToString)

            ' These are reset so that RetornarREASON alone supplies the code and message placed in
            ' the info block.
            qsCodReason = Nothing
            qsMsgReason = Nothing

            ' cvChainUnvalidated, cvInvalid, cvStorageError and any unlisted value all turn
            ' qsReason into a code and message through RetornarREASON. Only cvOk and cvSelfSigned
            ' produce the plain success info, so a self-signed certificate counts as verified.
            Select Case myStatus
                Case Is = SBX509.TSBCertificateValidity.cvChainUnvalidated
                    Call Log.TRACE("SBX509.TSBCertificateValidity.cvChainUnvalidated")
                    Call Certificados.RetornarREASON(qsReason, qsCodReason, qsMsgReason)
                    Call objXMLOut.MontarInfo(qsCodReason, qsMsgReason)
                Case Is = SBX509.TSBCertificateValidity.cvInvalid
                    Call Log.TRACE("SBX509.TSBCertificateValidity.cvInvalid")
                    Call Certificados.RetornarREASON(qsReason, qsCodReason, qsMsgReason)
                    Call objXMLOut.MontarInfo(qsCodReason, qsMsgReason)
                Case Is = SBX509.TSBCertificateValidity.cvOk
                    Call Log.TRACE("SBX509.TSBCertificateValidity.cvOk")
                    Call objXMLOut.MontarInfo()
                Case Is = SBX509.TSBCertificateValidity.cvSelfSigned
                    Call Log.TRACE("SBX509.TSBCertificateValidity.cvSelfSigned")
                    Call objXMLOut.MontarInfo()
                Case Is = SBX509.TSBCertificateValidity.cvStorageError
                    Call Log.TRACE("SBX509.TSBCertificateValidity.cvStorageError")
                    Call Certificados.RetornarREASON(qsReason, qsCodReason, qsMsgReason)
                    Call objXMLOut.MontarInfo(qsCodReason, qsMsgReason)
                Case Else
                    Call Log.TRACE("validade desconhecida")
                    Call Certificados.RetornarREASON(qsReason, qsCodReason, qsMsgReason)
                    Call objXMLOut.MontarInfo(qsCodReason, qsMsgReason)
            End Select

            Call objXMLOut.RetornaXMLSaida(XMLstring)

            Return XMLstring
        Catch ex As PRIRAVIK.QSException
            Erro = ex
            Log.EscreveLOG(Erro.CodErro, Erro.MsgErro, Erro)
            Return Geral.RetornaXMLErro(Erro)
        Catch ex As Exception
            Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Return Geral.RetornaXMLErro(ex)
        Finally
            Call Geral.LiberarZerar(objXMLOut)
            Call Geral.LiberarZerar(myCertificado)
            Call Geral.LiberarZerar(myCertificadoChain)
            Call Geral.LiberarZerar(myStatus)
        End Try
    End Function
    ''' <summary>
    ''' Opens a selection screen for the user to pick one certificate and returns that certificate's
    ''' data in the same XML layout as the listing methods. The layout has a STORE tag, a
    ''' CERTIFICADOS tag with QtdeRegistros = "1" and one CERTIFICADOS_DADO entry with dado = "0".
    ''' </summary>
    Public Function EscolherCertificadoPessoais(XMLParametros As String) As String Implements IclsCertificado.EscolherCertificadoPessoais
        Dim Erro As PRIRAVIK.QSException
        Dim stCert As SBX509.TElX509Certificate
        Dim XMLstring As String = Nothing
        Dim objXMLOut As clsXMLSaida
        Dim objParam As clsXMLParam = New clsXMLParam
        Dim MyCollectionValores As Dictionary(Of String, String)
        Dim StrTAG As String
        Dim myCertificadoChain As SBX509.TElX509CertificateChain = New SBX509.TElX509CertificateChain

        Try
            Call Validacao.ValidarLicenca(m_Licenca)
            ' Here the parameter XML is validated before the ELDOS license is set, so a malformed
            ' XMLParametros fails before any library setup.
            Call Validacao.ValidarXMLString(XMLParametros, "XMLParametros")
            Call Geral.SetarLicencaELDOS()


            XMLstring = Nothing

            objXMLOut = New clsXMLSaida

            Call objParam.IniciaXMLReader(XMLParametros)

            '*** Ler a TAG TodosCertificados - Opcional
            Dim bTodosCertificados As Boolean = False
            Try
                bTodosCertificados = parametros.Param_TodosCertificados(objParam)
            Catch exx As Exception
                bTodosCertificados = False
            End Try
            Dim Store As String = Nothing

            ' Store, stCert and the chain are passed to the selection screen, and stCert is the
            ' certificate used below. The bTodosCertificados flag is forwarded unchanged.
            Call Geral.RetornaTELAEscolheCertificado(Store, stCert, myCertificadoChain, bTodosCertificados)

            MyCollectionValores = New Dictionary(Of String, String)
            StrTAG = ""


            Call objXMLOut.MontarInfo()

            MyCollectionValores.Clear()
            ' The STORE tag is always written as "MY", whatever value the Store variable holds
            ' after the selection screen.
            Call objXMLOut.InserirTAG2("STORE", "MY", MyCollectionValores)

            MyCollectionValores.Clear()
            MyCollectionValores.Add("QtdeRegistros", 1)

            'Se tiver cPF ou cNPJ coloca aqui 
            StrTAG = ""
            Call objXMLOut.InserirTAG2("CERTIFICADOS", StrTAG, MyCollectionValores)
            'para cada certificado colocar uma TAG aqui
            MyCollectionValores.Clear()
            MyCollectionValores.Add("dado", 0)
            ' If the selection screen leaves stCert unset, the failure here is caught by the
            ' generic handler and returned as error XML.
            Call Geral.RetornarDadosCertificado(stCert, MyCollectionValores, StrTAG, Nothing)
            Call objXMLOut.InserirSUBTAG2("CERTIFICADOS", "CERTIFICADOS_DADO", StrTAG, MyCollectionValores)

            Call objXMLOut.RetornaXMLSaida(XMLstring)

            Return XMLstring
        Catch ex As PRIRAVIK.QSException
            Erro = ex
            Log.EscreveLOG(Erro.CodErro, Erro.MsgErro, Erro)
            Return Geral.RetornaXMLErro(Erro)
        Catch ex As Exception
            Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Return Geral.RetornaXMLErro(ex)
        Finally
            Call Geral.LiberarZerar(objXMLOut)
            Call Geral.LiberarZerar(stCert)
            Call Geral.LiberarZerar(myCertificadoChain)
            Call Geral.LiberarZerar(objParam)
        End Try
    End Function
    ''' <summary>
    ''' Returns the DER bytes of a personal certificate, encoded as Base64, as the text of a
    ''' CERTIFICADO_BASE64 tag. The tag gets no attributes because the dictionary passed with it is
    ''' empty.
    ''' </summary>
    Public Function ExportarCertificado(IDcertificado As String) As String Implements IclsCertificado.ExportarCertificado
        Dim Erro As PRIRAVIK.QSException
        Dim XMLstring As String = Nothing
        Dim objXMLOut As clsXMLSaida
        Dim myCertificado As SBX509.TElX509Certificate = Nothing
        Dim myCertificadoChain As SBX509.TElX509CertificateChain = Nothing

        Try
            Call Validacao.ValidarLicenca(m_Licenca)
            Call Geral.SetarLicencaELDOS()

            Call Validacao.ValidarStringObrigatoria(IDcertificado, "IDcertificado")

            objXMLOut = New clsXMLSaida
            myCertificadoChain = New SBX509.TElX509CertificateChain
            myCertificado = Certificados.RetornaCertificadoPessoal(IDcertificado, myCertificadoChain)

            Call objXMLOut.MontarInfo()
            Dim MyCollectionValores As Dictionary(Of String, String)
            MyCollectionValores = New Dictionary(Of String, String)
            ' CertificateBinary is encoded with Convert.ToBase64String, so the client can pass the
            ' result straight back to ImportarCertificado as CertificadoB64.
            Call objXMLOut.InserirTAG2("CERTIFICADO_BASE64", Convert.ToBase64String(myCertificado.CertificateBinary), MyCollectionValores)

            Call objXMLOut.RetornaXMLSaida(XMLstring)

            Return XMLstring
        Catch ex As PRIRAVIK.QSException
            Erro = ex
            Log.EscreveLOG(Erro.CodErro, Erro.MsgErro, Erro)
            Return Geral.RetornaXMLErro(Erro)
        Catch ex As Exception
            Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Return Geral.RetornaXMLErro(ex)
        Finally
            Call Geral.LiberarZerar(objXMLOut)
            Call Geral.LiberarZerar(myCertificado)
            Call Geral.LiberarZerar(myCertificadoChain)
        End Try
    End Function
    ''' <summary>
    ''' Decodes a Base64 certificate, adds it to the store StoreName and echoes its data back.
    ''' </summary>
    Public Function ImportarCertificado(CertificadoB64 As String, StoreName As String, VisualizarCertificado As Boolean) As String Implements IclsCertificado.ImportarCertificado
        Dim Erro As PRIRAVIK.QSException
        Dim XMLstring As String = Nothing
        Dim objXMLOut As clsXMLSaida
        Dim myCertificado As SBX509.TElX509Certificate = Nothing
        Dim cryptUI As clsCryptUI

        Try
            Call Validacao.ValidarLicenca(m_Licenca)
            Call Geral.SetarLicencaELDOS()

            ' StoreName is not checked here, only the Base64 text is.
            Call Validacao.ValidarStringObrigatoria(CertificadoB64, "CertificadoB64")


            objXMLOut = New clsXMLSaida
            myCertificado = New SBX509.TElX509Certificate

            ' Invalid Base64 makes Convert.FromBase64String throw a FormatException. That
            ' exception is handled by the generic catch and returned as error XML, before anything
            ' is added to a store.
            Call myCertificado.LoadFromBuffer(Convert.FromBase64String(CertificadoB64))
            ' The second argument, False, is passed to Add as given. The storage returned by
            ' RetornarTodosCertificados is used only for this one Add.
            Call Certificados.RetornarTodosCertificados(StoreName).Add(myCertificado, False)

            ' When no viewing is requested, the info is always plain success. When viewing is
            ' requested, closing or cancelling the viewer sets ERRO_USUARIO_CANCELOU, but the
            ' certificate is already in the store by then and the data tags are still written.
            If VisualizarCertificado Then
                cryptUI = New clsCryptUI
                If cryptUI.MostrarCertificado(myCertificado, IntPtr.Zero) Then
                    Call objXMLOut.MontarInfo()
                Else
                    Call objXMLOut.MontarInfo(ERRO_USUARIO_CANCELOU, "Erro ao visualizar certificado")
                End If
            Else
                Call objXMLOut.MontarInfo()
            End If


            Dim MyCollectionValores As Dictionary(Of String, String)
            Dim StrTAG As String

            MyCollectionValores = New Dictionary(Of String, String)
            StrTAG = ""

            MyCollectionValores.Clear()
            ' Unlike the listing methods, the STORE tag echoes the caller's StoreName, and
            ' QtdeRegistros is fixed at "1" because only the imported certificate is described.
            Call objXMLOut.InserirTAG2("STORE", StoreName, MyCollectionValores)

            MyCollectionValores.Clear()
            MyCollectionValores.Add("QtdeRegistros", 1)

            'Se tiver cPF ou cNPJ coloca aqui 
            StrTAG = ""
            Call objXMLOut.InserirTAG2("CERTIFICADOS", StrTAG, MyCollectionValores)

            MyCollectionValores.Clear()
            MyCollectionValores.Add("dado", 0)
            Call Geral.RetornarDadosCertificado(myCertificado, MyCollectionValores, StrTAG, Nothing)
            Call objXMLOut.InserirSUBTAG2("CERTIFICADOS", "CERTIFICADOS_DADO", StrTAG, MyCollectionValores)

            Call objXMLOut.RetornaXMLSaida(XMLstring)

            Return XMLstring
        Catch ex As PRIRAVIK.QSException
            Erro = ex
            Log.EscreveLOG(Erro.CodErro, Erro.MsgErro, Erro)
            Return Geral.RetornaXMLErro(Erro)
        Catch ex As Exception
            Call Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            Return Geral.RetornaXMLErro(ex)
        Finally
            Call Geral.LiberarZerar(objXMLOut)
            Call Geral.LiberarZerar(myCertificado)
        End Try
    End Function
End Class
