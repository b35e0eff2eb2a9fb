Imports System.Collections.Generic
Imports System.Web
Imports DeskSignerNET.PRIRAVIK

'Definição de Parâmetros e sua recuperação
Module parametros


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

    Function Param_Detached(ByVal qsParam As clsXMLParam) As Boolean

        Try
            ' Only the exact, case-sensitive text "SIM" gives True; "sim" or "S" gives False.
            ' DETACHED is required, so a read failure raises instead of defaulting to False.
            Param_Detached = IIf(qsParam.LerValorTAG("DETACHED") = "SIM", True, False)
        Catch ex As Exception
            Throw New QSException(11, "XMLParametros inválida ou faltando parâmetro. " & "Parametro DETACHED")
        End Try

    End Function

    Function Param_OIDHash(ByVal qsParam As clsXMLParam) As String

        Try
            Param_OIDHash = qsParam.LerValorTAG("HASH_OID")
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Function Param_ArquivoSaida(ByVal qsParam As clsXMLParam) As String

        Try
            Param_ArquivoSaida = qsParam.LerValorTAG("ARQUIVO_SAIDA")
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Function Param_NomeArquivoAssinado(ByVal qsParam As clsXMLParam) As String

        Try
            Param_NomeArquivoAssinado = qsParam.LerValorTAG("NOME_ARQUIVO_ASSINADO")
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Function Param_PFX(ByVal qsParam As clsXMLParam) As String

        Try
            Param_PFX = qsParam.LerValorTAG("PFX")
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Function Param_PFX_PASS(ByVal qsParam As clsXMLParam) As String

        Try
            Param_PFX_PASS = qsParam.LerValorTAG("PFX_PASS")
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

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

    Function Param_AssinarSignaturePolicyIdentifier(ByVal qsParam As clsXMLParam) As Boolean

        Try
            Param_AssinarSignaturePolicyIdentifier = IIf(qsParam.LerAtributoTAG("SignaturePolicyIdentifier", "Assinar") = "SIM", True, False)
        Catch ex As Exception
            Return False
        End Try

    End Function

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

    Function Param_LocalidadeSignerLocation(ByVal qsParam As clsXMLParam) As String

        Try
            Param_LocalidadeSignerLocation = qsParam.LerValorTAG("SignerLocation/LOCALIDADE")
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Function Param_PaisSignerLocation(ByVal qsParam As clsXMLParam) As String

        Try
            Param_PaisSignerLocation = qsParam.LerValorTAG("SignerLocation/PAIS")
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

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

    Function Param_URL_CARIMBO_TEMPO(ByVal qsParam As clsXMLParam) As String

        Try
            ' All timestamp server settings are required: URL, port, policy OID and hash OID each
            ' raise QSException 11 when the read fails. The port is returned as a string.
            Param_URL_CARIMBO_TEMPO = qsParam.LerValorTAG("URL_CARIMBO_TEMPO")
        Catch ex As Exception
            Throw New QSException(11, "XMLParametros inválida ou faltando parâmetro. " & "Parametro URL_CARIMBO_TEMPO")
        End Try

    End Function


    ''' <summary>
    ''' A second, separately configured timestamp server with the same four required settings.
    ''' </summary>
    Function Param_URL_CARIMBO_TEMPO_THALES_NCHIPER(ByVal qsParam As clsXMLParam) As String

        Try
            Param_URL_CARIMBO_TEMPO_THALES_NCHIPER = qsParam.LerValorTAG("URL_CARIMBO_TEMPO_THALES_NCHIPER")
        Catch ex As Exception
            Throw New QSException(11, "XMLParametros inválida ou faltando parâmetro. " & "Parametro URL_CARIMBO_TEMPO_THALES_NCHIPER")
        End Try

    End Function


    Function Param_porta_CARIMBO_TEMPO_THALES_NCHIPER(ByVal qsParam As clsXMLParam) As String

        Try
            Param_porta_CARIMBO_TEMPO_THALES_NCHIPER = qsParam.LerValorTAG("PORTA_CARIMBO_TEMPO_THALES_NCHIPER")
        Catch ex As Exception
            Throw New QSException(11, "XMLParametros inválida ou faltando parâmetro. " & "Parametro PORTA_CARIMBO_TEMPO_THALES_NCHIPER")
        End Try

    End Function

    Function Param_policyoid_CARIMBO_TEMPO_THALES_NCHIPER(ByVal qsParam As clsXMLParam) As String

        Try
            Param_policyoid_CARIMBO_TEMPO_THALES_NCHIPER = qsParam.LerValorTAG("POLICYOID_CARIMBO_TEMPO_THALES_NCHIPER")
        Catch ex As Exception
            Throw New QSException(11, "XMLParametros inválida ou faltando parâmetro. " & "Parametro POLICYOID_CARIMBO_TEMPO_THALES_NCHIPER")
        End Try

    End Function

    Function Param_hashoid_CARIMBO_TEMPO_THALES_NCHIPER(ByVal qsParam As clsXMLParam) As String

        Try
            Param_hashoid_CARIMBO_TEMPO_THALES_NCHIPER = qsParam.LerValorTAG("HASHOID_CARIMBO_TEMPO_THALES_NCHIPER")
        Catch ex As Exception
            Throw New QSException(11, "XMLParametros inválida ou faltando parâmetro. " & "Parametro HASHOID_CARIMBO_TEMPO_THALES_NCHIPER")
        End Try

    End Function

    Function Param_porta_CARIMBO_TEMPO(ByVal qsParam As clsXMLParam) As String

        Try
            Param_porta_CARIMBO_TEMPO = qsParam.LerValorTAG("PORTA_CARIMBO_TEMPO")
        Catch ex As Exception
            Throw New QSException(11, "XMLParametros inválida ou faltando parâmetro. " & "Parametro PORTA_CARIMBO_TEMPO")
        End Try

    End Function

    Function Param_policyoid_CARIMBO_TEMPO(ByVal qsParam As clsXMLParam) As String

        Try
            Param_policyoid_CARIMBO_TEMPO = qsParam.LerValorTAG("POLICYOID_CARIMBO_TEMPO")
        Catch ex As Exception
            Throw New QSException(11, "XMLParametros inválida ou faltando parâmetro. " & "Parametro POLICYOID_CARIMBO_TEMPO")
        End Try

    End Function

    Function Param_hashoid_CARIMBO_TEMPO(ByVal qsParam As clsXMLParam) As String

        Try
            Param_hashoid_CARIMBO_TEMPO = qsParam.LerValorTAG("HASHOID_CARIMBO_TEMPO")
        Catch ex As Exception
            Throw New QSException(11, "XMLParametros inválida ou faltando parâmetro. " & "Parametro HASHOID_CARIMBO_TEMPO")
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
            Throw New QSException(11, "XMLParametros inválida ou faltando parâmetro. " & "Parametro MULTIPART_CARIMBO_TEMPO")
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

    Function Param_MIME(ByVal qsParam As clsXMLParam) As Boolean

        Try
            ' Unlike the other SIM flags, this one is compared case-insensitively, so "sim" also
            ' enables it.
            Param_MIME = IIf(UCase(qsParam.LerValorTAG("CODIFICAR_CONTEUDO_MIME")) = "SIM", True, False)
        Catch ex As Exception
            Return False
        End Try

    End Function

    Function Param_HashPolicySignaturePolicyIdentifier(ByVal qsParam As clsXMLParam) As String

        Try
            Param_HashPolicySignaturePolicyIdentifier = qsParam.LerValorTAG("SignaturePolicyIdentifier/HashPolicy")
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Function Param_URLPolicySignaturePolicyIdentifier(ByVal qsParam As clsXMLParam) As String

        Try
            Param_URLPolicySignaturePolicyIdentifier = qsParam.LerValorTAG("SignaturePolicyIdentifier/URLPolicy")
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

        Try
            inparam.Clear()
            qsParam.LerTodasTAGsVALOR("RevocationRef", inparam)
            If inparam.Count > 0 Then
                If ((inparam.Count Mod 4) <> 0) Then
                    Throw New QSException(11, "XMLParametros inválida ou faltando parâmetro. " & "Parametro RevocationRef nao é multiplo de 4")
                End If
            End If
        Catch ex As Exception
            Throw New QSException(11, "XMLParametros inválida ou faltando parâmetro. " & "Parametro RevocationRef")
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
