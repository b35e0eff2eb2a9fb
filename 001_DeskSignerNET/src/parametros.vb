Friend Module parametros

    Public Function Param_Detached(ByVal objParam As clsXMLParam) As Boolean

        Dim Node As Xml.XmlNode = Nothing

        Param_Detached = False

        Try

            Node = objParam.RetornaXMLNode("DETACHED")

            If (Not IsNothing(Node)) Then

                Param_Detached = (UCase(Node.InnerText) = "TRUE")

            End If

        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
        End Try

    End Function

    Public Function Param_OIDHash(ByVal objParam As clsXMLParam) As String

        Dim Node As Xml.XmlNode = Nothing

        Param_OIDHash = Nothing

        Try

            Node = objParam.RetornaXMLNode("OIDHASH")

            If (Not IsNothing(Node)) Then

                Param_OIDHash = UCase(Node.InnerText)

            End If

        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
        End Try

    End Function
    Public Function Param_RevocationRef_parametros(ByVal objParam As clsXMLParam, ByRef colecao As List(Of KeyValuePair(Of String, String))) As Boolean

        Dim Node As Xml.XmlNode = Nothing

        Param_RevocationRef_parametros = False

        Try

            Node = objParam.RetornaXMLNode("REVOCATIONREFS_PARAMETROS")

            If (Not IsNothing(Node)) Then

                Dim i As Integer = 0
                If (Node.ChildNodes.Count > 0) Then
                    Dim paramNode As Xml.XmlNode = Nothing
                    For i = 0 To Node.ChildNodes.Count - 1

                        paramNode = Node.ChildNodes(i)
                        colecao.Add(New KeyValuePair(Of String, String)(UCase(paramNode.LocalName), UCase(paramNode.InnerText)))
                    Next
                End If
            End If

        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
        End Try

    End Function

    Public Function Param_MIME(ByVal objParam As clsXMLParam) As Boolean

        Dim Node As Xml.XmlNode = Nothing

        Param_MIME = False

        Try

            Node = objParam.RetornaXMLNode("INCLUIRMIME")

            If (Not IsNothing(Node)) Then

                Param_MIME = (UCase(Node.InnerText) = "TRUE")

            End If

        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
        End Try

    End Function

    Public Function Param_ArquivoSaida(ByVal objParam As clsXMLParam) As String

        Dim Node As Xml.XmlNode = Nothing

        Param_ArquivoSaida = Nothing

        Try

            Node = objParam.RetornaXMLNode("ARQUIVOSAIDA")

            If (Not IsNothing(Node)) Then

                Param_ArquivoSaida = UCase(Node.InnerText)

            End If

        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
        End Try

    End Function

    Public Function Param_PFX(ByVal objParam As clsXMLParam) As String

        Dim Node As Xml.XmlNode = Nothing

        Param_PFX = Nothing

        Try
            Node = objParam.RetornaXMLNode("ARQUIVOPFX")
            If (Not IsNothing(Node)) Then
                Param_PFX = Node.InnerText
            End If


        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
        End Try

    End Function

    Public Function Param_PFX_PASS(ByVal objParam As clsXMLParam) As String

        Dim Node As Xml.XmlNode = Nothing

        Param_PFX_PASS = Nothing

        Try
            Node = objParam.RetornaXMLNode("ARQUIVOPFXPASSPHRASE")
            If (Not IsNothing(Node)) Then
                Param_PFX_PASS = Node.InnerText
            End If


        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
        End Try

    End Function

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
            LiberarZerar(objParam)
            LiberarZerar(node)
            LiberarZerar(paramsNode)
        End Try
    End Function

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


    Public Function Param_oidSignaturePolicyIdentifier(ByVal objParam As clsXMLParam) As String

        Dim Node As Xml.XmlNode = Nothing

        Param_oidSignaturePolicyIdentifier = Nothing

        Try

            Node = objParam.RetornaXMLNode("SIGNATUREPOLICYIDENTIFIER_OID")

            If (Not IsNothing(Node)) Then

                Param_oidSignaturePolicyIdentifier = UCase(Node.InnerText)

            End If

        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
        End Try


    End Function

    Public Function Param_IncluirSignaturePolicyIdentifier(ByVal objParam As clsXMLParam) As Boolean

        Dim Node As Xml.XmlNode = Nothing

        Param_IncluirSignaturePolicyIdentifier = False

        Try

            Node = objParam.RetornaXMLNode("SIGNATUREPOLICYIDENTIFIER_INCLUIR")

            If (Not IsNothing(Node)) Then

                Param_IncluirSignaturePolicyIdentifier = (UCase(Node.InnerText) = "TRUE")

            End If

        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
        End Try


    End Function

    Public Function Param_AssinarSignaturePolicyIdentifier(ByVal objParam As clsXMLParam) As Boolean

        Dim Node As Xml.XmlNode = Nothing

        Param_AssinarSignaturePolicyIdentifier = False

        Try

            Node = objParam.RetornaXMLNode("SIGNATUREPOLICYIDENTIFIER_ASSINAR")

            If (Not IsNothing(Node)) Then

                Param_AssinarSignaturePolicyIdentifier = (UCase(Node.InnerText) = "TRUE")

            End If

        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
        End Try


    End Function

    Public Function Param_HashPolicySignaturePolicyIdentifier(ByVal objParam As clsXMLParam) As String

        Dim Node As Xml.XmlNode = Nothing

        Param_HashPolicySignaturePolicyIdentifier = Nothing

        Try

            Node = objParam.RetornaXMLNode("SIGNATUREPOLICYIDENTIFIER_HASHPOLICY")

            If (Not IsNothing(Node)) Then

                Param_HashPolicySignaturePolicyIdentifier = UCase(Node.InnerText)

            End If

        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
        End Try


    End Function
    Public Function Param_URLPolicySignaturePolicyIdentifier(ByVal objParam As clsXMLParam) As String

        Dim Node As Xml.XmlNode = Nothing

        Param_URLPolicySignaturePolicyIdentifier = Nothing

        Try

            Node = objParam.RetornaXMLNode("SIGNATUREPOLICYIDENTIFIER_URLPOLICY")

            If (Not IsNothing(Node)) Then

                Param_URLPolicySignaturePolicyIdentifier = UCase(Node.InnerText)

            End If

        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
        End Try


    End Function

    Public Function Param_oidCommitmentTypeIndication(ByVal objParam As clsXMLParam) As String

        Dim Node As Xml.XmlNode = Nothing

        Param_oidCommitmentTypeIndication = Nothing

        Try

            Node = objParam.RetornaXMLNode("COMMITMENTTYPEINDICATION_OID")

            If (Not IsNothing(Node)) Then

                Param_oidCommitmentTypeIndication = UCase(Node.InnerText)

            End If

        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
        End Try


    End Function

    Public Function Param_IncluirCommitmentTypeIndication(ByVal objParam As clsXMLParam) As Boolean

        Dim Node As Xml.XmlNode = Nothing

        Param_IncluirCommitmentTypeIndication = False

        Try

            Node = objParam.RetornaXMLNode("COMMITMENTTYPEINDICATION_INCLUIR")

            If (Not IsNothing(Node)) Then

                Param_IncluirCommitmentTypeIndication = (UCase(Node.InnerText) = "TRUE")

            End If

        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
        End Try


    End Function

    Public Function Param_AssinarCommitmentTypeIndication(ByVal objParam As clsXMLParam) As Boolean

        Dim Node As Xml.XmlNode = Nothing

        Param_AssinarCommitmentTypeIndication = False

        Try

            Node = objParam.RetornaXMLNode("COMMITMENTTYPEINDICATION_ASSINAR")

            If (Not IsNothing(Node)) Then

                Param_AssinarCommitmentTypeIndication = (UCase(Node.InnerText) = "TRUE")

            End If

        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
        End Try


    End Function

    Public Function Param_PaisSignerLocation(ByVal objParam As clsXMLParam) As String

        Dim Node As Xml.XmlNode = Nothing

        Param_PaisSignerLocation = Nothing

        Try

            Node = objParam.RetornaXMLNode("SIGNERLOCATION_PAIS")

            If (Not IsNothing(Node)) Then

                Param_PaisSignerLocation = Node.InnerText

            End If

        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
        End Try


    End Function

    Public Function Param_LocalidadeSignerLocation(ByVal objParam As clsXMLParam) As String

        Dim Node As Xml.XmlNode = Nothing

        Param_LocalidadeSignerLocation = Nothing

        Try

            Node = objParam.RetornaXMLNode("SIGNERLOCATION_LOCALIDADE")

            If (Not IsNothing(Node)) Then

                Param_LocalidadeSignerLocation = Node.InnerText

            End If

        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
        End Try


    End Function

    Public Function Param_IncluirSignerLocation(ByVal objParam As clsXMLParam) As Boolean

        Dim Node As Xml.XmlNode = Nothing

        Param_IncluirSignerLocation = False

        Try

            Node = objParam.RetornaXMLNode("SIGNERLOCATION_INCLUIR")

            If (Not IsNothing(Node)) Then

                Param_IncluirSignerLocation = (UCase(Node.InnerText) = "TRUE")

            End If

        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
        End Try


    End Function

    Public Function Param_AssinarSignerLocation(ByVal objParam As clsXMLParam) As Boolean

        Dim Node As Xml.XmlNode = Nothing

        Param_AssinarSignerLocation = False

        Try

            Node = objParam.RetornaXMLNode("SIGNERLOCATION_ASSINAR")

            If (Not IsNothing(Node)) Then

                Param_AssinarSignerLocation = (UCase(Node.InnerText) = "TRUE")

            End If

        Finally
            LiberarZerar(objParam)
            LiberarZerar(Node)
        End Try


    End Function

#End Region

#Region "Parametros Win32"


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
                            If CInt(paramNode.InnerText) <= 0 Then
                                Throw New PRIRAVIK.QSException("Numero de copias inválido", 3)
                            ElseIf CInt(paramNode.InnerText) > 4 Then
                                Throw New PRIRAVIK.QSException("Numero de copias inválido", 3)
                            End If
                        End If
                        If paramNode.LocalName = "Automatico" Then
                            If (paramNode.InnerText <> "0" And paramNode.InnerText <> "1") Then
                                Throw New PRIRAVIK.QSException("Automatico inválido", 3)

                            End If
                        End If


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

End Module
