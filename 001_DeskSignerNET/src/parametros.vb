Imports System.Collections.Generic
Imports System.Web
Imports DeskSignerNET.PRIRAVIK

'Definição de Parâmetros e sua recuperação
Friend Module parametros

    ''' <summary>
    ''' AssinarGERAL catches the error this raises and falls back to attached mode.
    ''' </summary>
    Function Param_Detached(ByVal qsParam As clsXMLParam) As Boolean

        Try
            ' Only the exact, case-sensitive text "SIM" gives True; "sim" or "S" gives False.
            ' DETACHED is required, so a read failure raises instead of defaulting to False.
            Param_Detached = IIf(qsParam.LerValorTAG("DETACHED") = "SIM", True, False)
        Catch ex As Exception
            ' The message names the parameter, so the caller's error XML shows which entry failed.
            Throw New QSException(ERRO_XMLPARAMETROS, ERRO_XMLPARAMETROS_MSG & " Parametro DETACHED")
        End Try

    End Function

    ''' <summary>
    ''' Returns the HASH_OID text, or Nothing when the read fails. The signing routines treat
    ''' Nothing and "" alike: AssinarGERAL then uses SHA-1 and AssinarGERALPDF uses SHA-256.
    ''' </summary>
    Function Param_OIDHash(ByVal qsParam As clsXMLParam) As String

        Try
            Param_OIDHash = qsParam.LerValorTAG("HASH_OID")
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' RevocationRef entries are read into a list of pairs, which allows repeated keys, and must
    ''' come in groups of four: 8 entries pass, 6 are rejected, an empty list is accepted. The Catch
    ''' below also catches the multiple-of-4 exception, so the caller receives the general
    ''' RevocationRef message.
    ''' </summary>
    Function Param_RevocationRef_parametros(ByVal qsParam As clsXMLParam, ByRef inparam As List(Of System.Collections.Generic.KeyValuePair(Of String, String))) As Boolean

        ' The list is cleared first, so it never keeps entries from a previous call, even when the
        ' read then fails.
        Try
            inparam.Clear()
            qsParam.LerTodasTAGsVALOR("RevocationRef", inparam)
            If inparam.Count > 0 Then
                If ((inparam.Count Mod 4) <> 0) Then
                    Throw New QSException(ERRO_XMLPARAMETROS, ERRO_XMLPARAMETROS_MSG & " Parametro RevocationRef nao é multiplo de 4")
                End If
            End If
        Catch ex As Exception
            Throw New QSException(ERRO_XMLPARAMETROS, ERRO_XMLPARAMETROS_MSG & " Parametro RevocationRef")
        End Try

    End Function

    ''' <summary>
    ''' AssinarGERAL passes this flag to the signer and, when it is set, derives a content type from
    ''' the file name.
    ''' </summary>
    Function Param_MIME(ByVal qsParam As clsXMLParam) As Boolean

        Try
            ' Unlike the other SIM flags, this one is compared case-insensitively, so "sim" also
            ' enables it.
            Param_MIME = IIf(UCase(qsParam.LerValorTAG("CODIFICAR_CONTEUDO_MIME")) = "SIM", True, False)
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Path for the signed output file. Nothing or "" makes AssinarGERAL skip writing it.
    ''' </summary>
    Function Param_ArquivoSaida(ByVal qsParam As clsXMLParam) As String

        Try
            Param_ArquivoSaida = qsParam.LerValorTAG("ARQUIVO_SAIDA")
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Path of a PFX file. A non-empty value makes both signing routines load the signer from it
    ''' instead of using an ID or the dialog.
    ''' </summary>
    Function Param_PFX(ByVal qsParam As clsXMLParam) As String

        Try
            Param_PFX = qsParam.LerValorTAG("PFX")
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' PFX password, returned exactly as read; a failed read gives Nothing.
    ''' </summary>
    Function Param_PFX_PASS(ByVal qsParam As clsXMLParam) As String

        Try
            Param_PFX_PASS = qsParam.LerValorTAG("PFX_PASS")
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns Nothing when the SignatureProductionPlace node is absent. Otherwise it returns an
    ''' object whose City, State, Country and PostalCode come from child elements with exactly those
    ''' local names. Other children are ignored, and fields with no matching child stay Nothing. A
    ''' repeated child overwrites the earlier value.
    ''' </summary>
    Public Function Param_SectionSignatureProductionPlace(ByVal objParam As clsXMLParam) As XMLParam.SignatureProductionPlace
        Dim spp As New XMLParam.SignatureProductionPlace()
        Dim paramsNode As Xml.XmlNode = Nothing
        Dim node As Xml.XmlNode = Nothing
        Try
            paramsNode = objParam.RetornaXMLNode("SignatureProductionPlace")
            If IsNothing(paramsNode) Then
                Return Nothing
            End If
            If (paramsNode.ChildNodes.Count() > 0) Then
                For i As Integer = 0 To paramsNode.ChildNodes.Count() - 1
                    node = paramsNode.ChildNodes(i)
                    If node.LocalName = "City" Then
                        spp.City = node.InnerText
                    End If
                    If node.LocalName = "State" Then
                        spp.State = node.InnerText
                    End If
                    If node.LocalName = "Country" Then
                        spp.Country = node.InnerText
                    End If
                    If node.LocalName = "PostalCode" Then
                        spp.PostalCode = node.InnerText
                    End If
                Next
            End If


            Return spp
        Finally
            ' objParam goes to LiberarZerar, which disposes it when it implements IDisposable.
            ' Only this ByVal reference is cleared, but in that case the caller's parameter object
            ' has been disposed once this returns. The node-reading functions below use the same
            ' Finally.
            LiberarZerar(objParam)
            LiberarZerar(node)
            LiberarZerar(paramsNode)
        End Try
    End Function

    ''' <summary>
    ''' Returns TYPE in upper case, or Nothing when the node is absent. Unlike the LerValorTAG
    ''' readers, this has no Catch, so a failure reaches the caller.
    ''' </summary>
    Public Function Param_Type(ByVal objParam As clsXMLParam) As String

        Dim Node As Xml.XmlNode = Nothing

        Param_Type = Nothing

        Try
            Node = objParam.RetornaXMLNode("TYPE")
            If (Not IsNothing(Node)) Then
                Param_Type = UCase(Node.InnerText)
            End If

        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
        End Try

    End Function

#Region "Parametros PDF"


    Function Param_oidSignaturePolicyIdentifier(ByVal qsParam As clsXMLParam) As String

        Try
            ' The OID is read from the tag path, while the Incluir and Assinar flags are read from
            ' the SignaturePolicyIdentifier tag itself; CommitmentTypeIndication and
            ' SignerLocation use the same layout.
            Param_oidSignaturePolicyIdentifier = qsParam.LerValorTAG("SignaturePolicyIdentifier/OID")
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Function Param_IncluirSignaturePolicyIdentifier(ByVal qsParam As clsXMLParam) As Boolean

        Try
            ' Incluir and Assinar are independent flags, each True only for the exact "SIM"; a
            ' failed read gives False rather than an error.
            Param_IncluirSignaturePolicyIdentifier = IIf(qsParam.LerAtributoTAG("SignaturePolicyIdentifier", "Incluir") = "SIM", True, False)
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Assinar is read even when Incluir is off; AssinarGERAL uses it only when Incluir is set.
    ''' </summary>
    Function Param_AssinarSignaturePolicyIdentifier(ByVal qsParam As clsXMLParam) As Boolean

        Try
            Param_AssinarSignaturePolicyIdentifier = IIf(qsParam.LerAtributoTAG("SignaturePolicyIdentifier", "Assinar") = "SIM", True, False)
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The policy hash text, passed unchanged to the signer's HashPolicy.
    ''' </summary>
    Function Param_HashPolicySignaturePolicyIdentifier(ByVal qsParam As clsXMLParam) As String

        Try
            Param_HashPolicySignaturePolicyIdentifier = qsParam.LerValorTAG("SignaturePolicyIdentifier/HashPolicy")
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' The policy URL, passed unchanged to the signer's URLPolicy.
    ''' </summary>
    Function Param_URLPolicySignaturePolicyIdentifier(ByVal qsParam As clsXMLParam) As String

        Try
            Param_URLPolicySignaturePolicyIdentifier = qsParam.LerValorTAG("SignaturePolicyIdentifier/URLPolicy")
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' A single OID string, which AssinarGERAL adds as the only entry of the commitment OID list.
    ''' </summary>
    Function Param_oidCommitmentTypeIndication(ByVal qsParam As clsXMLParam) As String

        Try
            Param_oidCommitmentTypeIndication = qsParam.LerValorTAG("CommitmentTypeIndication/OID")
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Function Param_IncluirCommitmentTypeIndication(ByVal qsParam As clsXMLParam) As Boolean

        Try
            Param_IncluirCommitmentTypeIndication = IIf(qsParam.LerAtributoTAG("CommitmentTypeIndication", "Incluir") = "SIM", True, False)
        Catch ex As Exception
            Return False
        End Try

    End Function

    Function Param_AssinarCommitmentTypeIndication(ByVal qsParam As clsXMLParam) As Boolean

        Try
            Param_AssinarCommitmentTypeIndication = IIf(qsParam.LerAtributoTAG("CommitmentTypeIndication", "Assinar") = "SIM", True, False)
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Country and locality texts for the SignerLocation attribute. AssinarGERAL uses them only
    ''' when the Incluir flag below is set.
    ''' </summary>
    Function Param_PaisSignerLocation(ByVal qsParam As clsXMLParam) As String

        Try
            Param_PaisSignerLocation = qsParam.LerValorTAG("SignerLocation/PAIS")
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Function Param_LocalidadeSignerLocation(ByVal qsParam As clsXMLParam) As String

        Try
            Param_LocalidadeSignerLocation = qsParam.LerValorTAG("SignerLocation/LOCALIDADE")
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Incluir decides whether AssinarGERAL sets a location at all. Assinar is passed to the signer
    ''' as read.
    ''' </summary>
    Function Param_IncluirSignerLocation(ByVal qsParam As clsXMLParam) As Boolean

        Try
            Param_IncluirSignerLocation = IIf(qsParam.LerAtributoTAG("SignerLocation", "Incluir") = "SIM", True, False)
        Catch ex As Exception
            Return False
        End Try

    End Function

    Function Param_AssinarSignerLocation(ByVal qsParam As clsXMLParam) As Boolean

        Try
            Param_AssinarSignerLocation = IIf(qsParam.LerAtributoTAG("SignerLocation", "Assinar") = "SIM", True, False)
        Catch ex As Exception
            Return False
        End Try

    End Function

#End Region

#Region "Parametros Win32"


    ''' <summary>
    ''' Returns HASHTBS in upper case, or Nothing when the node is absent; a failure is not caught
    ''' here.
    ''' </summary>
    Private Function Param_HashTBS(ByVal objParam As clsXMLParam) As String

        Dim Node As Xml.XmlNode = Nothing

        Param_HashTBS = Nothing

        Try

            Node = objParam.RetornaXMLNode("HASHTBS")

            If (Not IsNothing(Node)) Then

                Param_HashTBS = UCase(Node.InnerText)

            End If

        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
        End Try

    End Function

    ''' <summary>
    ''' Returns STORENAME in upper case, so "my" becomes "MY"; Nothing when the node is absent.
    ''' </summary>
    Public Function Param_StoreName(ByVal objParam As clsXMLParam) As String

        Dim Node As Xml.XmlNode = Nothing

        Param_StoreName = Nothing

        Try

            Node = objParam.RetornaXMLNode("STORENAME")

            If (Not IsNothing(Node)) Then

                Param_StoreName = UCase(Node.InnerText)
            End If

        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
        End Try

    End Function

    ''' <summary>
    ''' Returns DESCSIGNATURE in its original case, unlike STORENAME. SIGNERNAME, REASONNAME,
    ''' LOCATIONNAME and CONTACTINFO below follow the same rule, and each returns Nothing when its
    ''' node is absent.
    ''' </summary>
    Public Function Param_DescSignature(ByVal objParam As clsXMLParam) As String

        Dim Node As Xml.XmlNode = Nothing

        Param_DescSignature = Nothing

        Try
            Node = objParam.RetornaXMLNode("DESCSIGNATURE")
            If (Not IsNothing(Node)) Then
                Param_DescSignature = (Node.InnerText)
            End If


        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
        End Try

    End Function
    Public Function Param_SignerName(ByVal objParam As clsXMLParam) As String

        Dim Node As Xml.XmlNode = Nothing

        Param_SignerName = Nothing

        Try
            Node = objParam.RetornaXMLNode("SIGNERNAME")
            If (Not IsNothing(Node)) Then
                Param_SignerName = (Node.InnerText)
            End If


        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
        End Try

    End Function
    Public Function Param_ReasonName(ByVal objParam As clsXMLParam) As String

        Dim Node As Xml.XmlNode = Nothing

        Param_ReasonName = Nothing

        Try
            Node = objParam.RetornaXMLNode("REASONNAME")
            If (Not IsNothing(Node)) Then
                Param_ReasonName = (Node.InnerText)
            End If


        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
        End Try

    End Function
    Public Function Param_LocationName(ByVal objParam As clsXMLParam) As String

        Dim Node As Xml.XmlNode = Nothing

        Param_LocationName = Nothing

        Try
            Node = objParam.RetornaXMLNode("LOCATIONNAME")
            If (Not IsNothing(Node)) Then
                Param_LocationName = (Node.InnerText)
            End If


        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
        End Try

    End Function
    Public Function Param_ContactInfo(ByVal objParam As clsXMLParam) As String

        Dim Node As Xml.XmlNode = Nothing

        Param_ContactInfo = Nothing

        Try
            Node = objParam.RetornaXMLNode("CONTACTINFO")
            If (Not IsNothing(Node)) Then
                Param_ContactInfo = (Node.InnerText)
            End If


        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
        End Try

    End Function
    ''' <summary>
    ''' Unlike Param_SectionSignatureProductionPlace, a missing VIZUALIZE node still returns an
    ''' object, with X1, X2, Y1 and Y2 all Nothing. Coordinates are kept as text, with no numeric
    ''' checks.
    ''' </summary>
    Public Function Param_Vizualize(ByVal objParam As clsXMLParam) As XMLParam.Vizualize

        Dim Node As Xml.XmlNode = Nothing
        Dim Paramnodes As Xml.XmlNodeList = Nothing
        Dim vizualize As New XMLParam.Vizualize


        Try
            Node = objParam.RetornaXMLNode("VIZUALIZE")
            If (Not IsNothing(Node)) Then
                Dim paramNode As Xml.XmlNode = Nothing

                If (Node.ChildNodes.Count() > 0) Then
                    Dim i As Integer = 0
                    For i = 0 To Node.ChildNodes.Count - 1
                        paramNode = Node.ChildNodes(i)
                        If paramNode.LocalName = "X1" Then
                            vizualize.X1 = paramNode.InnerText
                        End If
                        If paramNode.LocalName = "X2" Then
                            vizualize.X2 = paramNode.InnerText
                        End If
                        If paramNode.LocalName = "Y1" Then
                            vizualize.Y1 = paramNode.InnerText
                        End If
                        If paramNode.LocalName = "Y2" Then
                            vizualize.Y2 = paramNode.InnerText
                        End If


                    Next

                End If

            End If


            Return vizualize
        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
            LiberarZerar(Paramnodes)
        End Try

    End Function
    ''' <summary>
    ''' Returns OPERACAO in upper case, or Nothing when absent.
    ''' </summary>
    Public Function Param_Operacao(ByVal objParam As clsXMLParam) As String

        Dim Node As Xml.XmlNode = Nothing

        Param_Operacao = Nothing

        Try

            Node = objParam.RetornaXMLNode("OPERACAO")

            If (Not IsNothing(Node)) Then

                Param_Operacao = UCase(Node.InnerText)

            End If

        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
        End Try

    End Function

    ''' <summary>
    ''' Returns COLECAO in upper case, or Nothing when absent.
    ''' </summary>
    Public Function Param_Colecao(ByVal objParam As clsXMLParam) As String

        Dim Node As Xml.XmlNode = Nothing

        Param_Colecao = Nothing

        Try

            Node = objParam.RetornaXMLNode("COLECAO")

            If (Not IsNothing(Node)) Then

                Param_Colecao = UCase(Node.InnerText)

            End If

        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
        End Try

    End Function

    ''' <summary>
    ''' Checks the IMPRESSAO children and copies them into an Impressao object. NumeroCopias must be
    ''' a whole number from 1 to 4 and Automatico exactly "0" or "1"; otherwise a QSException is
    ''' raised. A missing node, or one without children, gives an object with both fields Nothing.
    ''' </summary>
    Public Function Param_Impressao(ByVal objParam As clsXMLParam) As XMLParam.Impressao
        Dim Node As Xml.XmlNode = Nothing
        Dim Paramnodes As Xml.XmlNodeList = Nothing
        Dim impressao As New XMLParam.Impressao()
        Try
            Node = objParam.RetornaXMLNode("IMPRESSAO")
            If (Not IsNothing(Node)) Then
                If (Node.ChildNodes.Count() > 0) Then

                    Dim i As Integer = 0
                    For i = 0 To Node.ChildNodes.Count - 1
                        Dim paramNode As Xml.XmlNode = Node.ChildNodes(i)
                        If paramNode.LocalName = "NumeroCopias" Then
                            ' Non-numeric text makes CInt throw InvalidCastException, which, like
                            ' the QSExceptions here, is not caught in this function.
                            If CInt(paramNode.InnerText) <= 0 Then
                                Throw New PRIRAVIK.QSException("Numero de copias inválido", ERRO_GENERICO)
                            ElseIf CInt(paramNode.InnerText) > 4 Then
                                Throw New PRIRAVIK.QSException("Numero de copias inválido", ERRO_GENERICO)
                            End If
                        End If
                        If paramNode.LocalName = "Automatico" Then
                            If (paramNode.InnerText <> "0" And paramNode.InnerText <> "1") Then
                                Throw New PRIRAVIK.QSException("Automatico inválido", ERRO_GENERICO)

                            End If
                        End If


                        ' For every child, the whole child list is scanned again and copied, so
                        ' the copying runs once per child. The result is the same: when an element
                        ' repeats, its last occurrence wins.
                        Node = objParam.RetornaXMLNode("IMPRESSAO")
                        If (Not IsNothing(Node)) Then
                            If (Node.ChildNodes.Count() > 0) Then

                                For j As Integer = 0 To Node.ChildNodes.Count - 1
                                    Dim paramNode2 As Xml.XmlNode = Node.ChildNodes(j)
                                    If paramNode2.LocalName = "NumeroCopias" Then

                                        impressao.Copias = paramNode2.InnerText

                                    End If
                                    If paramNode2.LocalName = "Automatico" Then
                                        If (paramNode2.InnerText = "0" Or paramNode2.InnerText = "1") Then
                                            impressao.Automatico = paramNode2.InnerText

                                        End If
                                    End If

                                Next
                            End If
                        End If
                    Next


                End If




            End If


            Return impressao
        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
            LiberarZerar(Paramnodes)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Accessors for the XML parameter document. When LerValorTAG or LerAtributoTAG throws,
    ''' optional strings yield Nothing and flags False; required values raise QSException 11 naming
    ''' the parameter instead. These functions neither trim nor validate what they read.
    ''' </summary>
    Function Param_AssinaDetached(ByVal qsParam As clsXMLParam) As String

        Try
            Param_AssinaDetached = qsParam.LerValorTAG("ASSINA_DETACHED")
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Function Param_NomeArquivoAssinado(ByVal qsParam As clsXMLParam) As String

        Try
            ' Returns NOME_ARQUIVO_ASSINADO as read, or Nothing when the read fails.
            Param_NomeArquivoAssinado = qsParam.LerValorTAG("NOME_ARQUIVO_ASSINADO")
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Function Param_URL_CARIMBO_TEMPO(ByVal qsParam As clsXMLParam) As String

        Try
            ' All timestamp server settings are required: URL, port, policy OID and hash OID each
            ' raise QSException 11 when the read fails. The port is returned as a string.
            Param_URL_CARIMBO_TEMPO = qsParam.LerValorTAG("URL_CARIMBO_TEMPO")
        Catch ex As Exception
            Throw New QSException(ERRO_XMLPARAMETROS, ERRO_XMLPARAMETROS_MSG & " Parametro URL_CARIMBO_TEMPO")
        End Try

    End Function

    ''' <summary>
    ''' A second, separately configured timestamp server with the same four required settings.
    ''' </summary>
    Function Param_URL_CARIMBO_TEMPO_THALES_NCHIPER(ByVal qsParam As clsXMLParam) As String

        Try
            Param_URL_CARIMBO_TEMPO_THALES_NCHIPER = qsParam.LerValorTAG("URL_CARIMBO_TEMPO_THALES_NCHIPER")
        Catch ex As Exception
            Throw New QSException(ERRO_XMLPARAMETROS, ERRO_XMLPARAMETROS_MSG & " Parametro URL_CARIMBO_TEMPO_THALES_NCHIPER")
        End Try

    End Function

    Function Param_porta_CARIMBO_TEMPO_THALES_NCHIPER(ByVal qsParam As clsXMLParam) As String

        Try
            Param_porta_CARIMBO_TEMPO_THALES_NCHIPER = qsParam.LerValorTAG("PORTA_CARIMBO_TEMPO_THALES_NCHIPER")
        Catch ex As Exception
            Throw New QSException(ERRO_XMLPARAMETROS, ERRO_XMLPARAMETROS_MSG & " Parametro PORTA_CARIMBO_TEMPO_THALES_NCHIPER")
        End Try

    End Function

    Function Param_policyoid_CARIMBO_TEMPO_THALES_NCHIPER(ByVal qsParam As clsXMLParam) As String

        Try
            Param_policyoid_CARIMBO_TEMPO_THALES_NCHIPER = qsParam.LerValorTAG("POLICYOID_CARIMBO_TEMPO_THALES_NCHIPER")
        Catch ex As Exception
            Throw New QSException(ERRO_XMLPARAMETROS, ERRO_XMLPARAMETROS_MSG & " Parametro POLICYOID_CARIMBO_TEMPO_THALES_NCHIPER")
        End Try

    End Function

    Function Param_hashoid_CARIMBO_TEMPO_THALES_NCHIPER(ByVal qsParam As clsXMLParam) As String

        Try
            Param_hashoid_CARIMBO_TEMPO_THALES_NCHIPER = qsParam.LerValorTAG("HASHOID_CARIMBO_TEMPO_THALES_NCHIPER")
        Catch ex As Exception
            Throw New QSException(ERRO_XMLPARAMETROS, ERRO_XMLPARAMETROS_MSG & " Parametro HASHOID_CARIMBO_TEMPO_THALES_NCHIPER")
        End Try

    End Function

    Function Param_porta_CARIMBO_TEMPO(ByVal qsParam As clsXMLParam) As String

        Try
            Param_porta_CARIMBO_TEMPO = qsParam.LerValorTAG("PORTA_CARIMBO_TEMPO")
        Catch ex As Exception
            Throw New QSException(ERRO_XMLPARAMETROS, ERRO_XMLPARAMETROS_MSG & " Parametro PORTA_CARIMBO_TEMPO")
        End Try

    End Function

    Function Param_policyoid_CARIMBO_TEMPO(ByVal qsParam As clsXMLParam) As String

        Try
            Param_policyoid_CARIMBO_TEMPO = qsParam.LerValorTAG("POLICYOID_CARIMBO_TEMPO")
        Catch ex As Exception
            Throw New QSException(ERRO_XMLPARAMETROS, ERRO_XMLPARAMETROS_MSG & " Parametro POLICYOID_CARIMBO_TEMPO")
        End Try

    End Function

    Function Param_hashoid_CARIMBO_TEMPO(ByVal qsParam As clsXMLParam) As String

        Try
            Param_hashoid_CARIMBO_TEMPO = qsParam.LerValorTAG("HASHOID_CARIMBO_TEMPO")
        Catch ex As Exception
            Throw New QSException(ERRO_XMLPARAMETROS, ERRO_XMLPARAMETROS_MSG & " Parametro HASHOID_CARIMBO_TEMPO")
        End Try

    End Function

    ''' <summary>
    ''' The dictionary is cleared before reading, so it holds only entries under
    ''' MULTIPART_CARIMBO_TEMPO, and it has already been emptied when a read fails.
    ''' </summary>
    Function Param_MULTIPART_CARIMBO_TEMPO_parametros(ByVal qsParam As clsXMLParam, ByRef inparam As Dictionary(Of String, String)) As Boolean

        Try
            inparam.Clear()
            qsParam.LerTAGsVALOR("MULTIPART_CARIMBO_TEMPO", inparam)
        Catch ex As Exception
            Throw New QSException(ERRO_XMLPARAMETROS, ERRO_XMLPARAMETROS_MSG & " Parametro MULTIPART_CARIMBO_TEMPO")
        End Try

    End Function

    Function Param_THUMBPRINTCERT(ByVal qsParam As clsXMLParam) As String
        Try
            ' Upper-cased so the value does not depend on the letter case used in the parameter
            ' document.
            Param_THUMBPRINTCERT = UCase(qsParam.LerValorTAG("THUMBPRINTCERT"))
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Function Param_TodosCertificados(ByVal qsParam As clsXMLParam) As Boolean

        Try
            ' Exact "SIM" only; anything else, or a failed read, gives False.
            Param_TodosCertificados = IIf(qsParam.LerValorTAG("LISTARTODOSCERTIFICADOS") = "SIM", True, False)
        Catch ex As Exception
            Return False
        End Try

    End Function

End Module

Namespace XMLParam
    ''' <summary>
    ''' Plain holders for values read from the parameter document; any field without a matching
    ''' element stays Nothing.
    ''' </summary>
    Public Class SignatureProductionPlace
        Public City, State, Country, PostalCode As String
    End Class
    ''' <summary>
    ''' Signature-area coordinates, kept exactly as the text read by Param_Vizualize.
    ''' </summary>
    Public Class Vizualize
        Public X1, X2, Y1, Y2 As String
    End Class
    ''' <summary>
    ''' Copias holds NumeroCopias as text after Param_Impressao's 1-to-4 check; Automatico holds "0"
    ''' or "1".
    ''' </summary>
    Public Class Impressao
        Public Copias, Automatico As String
    End Class
End Namespace
