''' <summary>
''' Holds the project-wide constants shared by the signing code: license key strings, the registry
''' location and value names for tracing, the XML tag and attribute names used in log output, and
''' integer error codes with their message strings. Because this is a Module, every member is shared
''' and can be used anywhere in the project without naming the module. The codes and messages are
''' not linked by the compiler. Each code is tied to its text only by the _MSG suffix on the message
''' constant's name.
''' </summary>
Module Constante

    ''' <summary>
    ''' License key passed to the signing library. It is a compile-time constant, so a new key
    ''' requires rebuilding the assembly.
    ''' </summary>
    Public Const m_LicencaELDOS As String = "YOUR_SECUREBLACKBOX_LICENSE_KEY"
    ''' <summary>
    ''' A separate constant from m_LicencaELDOS even though both hold the same text. Code that reads
    ''' this one can receive a different key without affecting the other.
    ''' </summary>
    Public Const m_LicencaELDOS_TSP As String = "YOUR_SECUREBLACKBOX_LICENSE_KEY"

    ''' <summary>
    ''' Registry subkey path for trace settings. The three names below sit with it as value names,
    ''' so a renamed key or value must change in both places together.
    ''' </summary>
    Public Const CaminhoREGTrace As String = "SOFTWARE\\JALRERIA\\DeskSignerNET\\TRACE"
    Public Const ChaveREGTrace As String = "Caminho"
    ''' <summary>
    ''' The two enable switches are separate value names. Plain tracing and tracing with output can
    ''' therefore be turned on independently.
    ''' </summary>
    Public Const ChaveTraceHABILITADO As String = "TraceHABILITADO"
    Public Const ChaveTracecomSaidaHABILITADO As String = "TracecomSaidaHABILITADO"

    ' ---------------------------------------------------------------------------
    ' Códigos de erro específicos ao COM ELDOS
    ' ---------------------------------------------------------------------------
    Public Const CodErroGenerico As Integer = -1                        ' Utilizado em condições de erro
    ''' <summary>
    ''' Message paired with CodErroGenerico, whose value is -1. That is outside the 0 to 68 and 9999
    ''' values of the ERRO_ codes below, and it differs from ERRO_GENERICO, which is 3, so the two
    ''' generic errors cannot be confused by value.
    ''' </summary>
    Public Const MsgErroGenerico As String = "Erro generico"

    '---------------------------------------------------------------------------
    ' Constantes Gerais
    '---------------------------------------------------------------------------
    Public Const NOME_PRODUTO As String = "DESKSIGNER"
    ''' <summary>
    ''' Portuguese yes and no values. NAO contains the accented letter Ã, so an ordinal comparison
    ''' against input written as NAO without the tilde does not match.
    ''' </summary>
    Public Const NAO As String = "NÃO"
    Public Const SIM As String = "SIM"
    ''' <summary>
    ''' Asterisk-wrapped marker text. It compares only by exact string equality, so surrounding
    ''' spaces or a different case would not match it.
    ''' </summary>
    Public Const TODOS As String = "***TODOS***"

    '---------------------------------------------------------------------------
    ' Constantes usadas para o Log
    '---------------------------------------------------------------------------
    Public Const TAG_VERSAO As String = "VERSAO"
    ' Erros
    Public Const TAG_INFO As String = "INFO"
    ''' <summary>
    ''' Element names for log entries. XML names are case-sensitive, so a reader must use exactly
    ''' these upper-case strings.
    ''' </summary>
    Public Const TAG_ERRO As String = "ERRO"
    ''' <summary>
    ''' Error attributes come in three families. The application family has code, message, file,
    ''' line and function. The Windows family has code and message. The COM family has code,
    ''' message, source and description. Each family keeps its own prefix in the attribute text.
    ''' </summary>
    Public Const ATRIBUTO_CODERRO_APLICACAO As String = "CodErroAplicacao"
    Public Const ATRIBUTO_MSGERRO_APLICACAO As String = "MsgErroAplicacao"
    Public Const ATRIBUTO_ARQUIVO_APLICACAO As String = "ArquivoErroAplicacao"
    Public Const ATRIBUTO_LINHA_APLICACAO As String = "LinhaErroAplicacao"
    Public Const ATRIBUTO_FUNCAO_APLICACAO As String = "FuncaoErroAplicacao"
    ''' <summary>
    ''' Windows error attributes stay separate from the application code. One entry can therefore
    ''' carry both the application's ERRO_ value and the underlying system code.
    ''' </summary>
    Public Const ATRIBUTO_CODERRO_WINDOWS As String = "CodErroWindows"
    Public Const ATRIBUTO_MSGERRO_WINDOWS As String = "MsgErroWindows"
    Public Const ATRIBUTO_CODERRO_COM As String = "CodErroCom"
    Public Const ATRIBUTO_MSGERRO_COM As String = "MsgErroCom"
    ''' <summary>
    ''' The attribute text written is MsgSourceCom, which is not the constant's name. Anything
    ''' parsing the log must look for this string.
    ''' </summary>
    Public Const ATRIBUTO_SOURCEERRO_COM As String = "MsgSourceCom"
    Public Const ATRIBUTO_DESCRERRO_COM As String = "MsgDescrCom"
    ''' <summary>
    ''' Attribute name for free-form data attached to a log entry.
    ''' </summary>
    Public Const ATRIBUTO_DADOS As String = "Dados"

    ''' <summary>
    ''' TAG_REGISTROS and TAG_REGISTRO differ only by the trailing S. One names the collection and
    ''' the other names each entry inside it.
    ''' </summary>
    Public Const TAG_REGISTROS As String = "REGISTROS"
    Public Const TAG_REGISTRO As String = "REGISTRO"
    ''' <summary>
    ''' This is the only element name here in mixed case. Because XML matching is case-sensitive,
    ''' QTDEREGISTROS would not match it.
    ''' </summary>
    Public Const TAG_QTDEREGISTROS As String = "QtdeRegistros"
    ''' <summary>
    ''' The attribute value registro differs from the element name REGISTRO only by case. In XML
    ''' these are two distinct names.
    ''' </summary>
    Public Const ATRIBUTO_REGISTRO As String = "registro"
    ''' <summary>
    ''' This element name begins with an underscore, which XML allows as a first character. The
    ''' leading underscore must be kept when the name is matched.
    ''' </summary>
    Public Const TAG_DADO As String = "_DADO"
    Public Const ATRIBUTO_DADO As String = "dado"

    ' Constantes de erro retornadas para o ACTIVEX
    Public Const ERRO_SUCESSO As Integer = 0
    ''' <summary>
    ''' Codes run consecutively from 0 for success through 68, with ERRO_LIC set apart at 9999. A
    ''' single Integer identifies one condition. Apart from 0, each value up to 68 and 9999 has a
    ''' same-named _MSG text below.
    ''' </summary>
    Public Const ERRO_PARAMETRO_FUNCAO As Integer = 1    ' Função recebeu parâmetros não esperados, vazio ou fora de faixa
    Public Const ERRO_COM As Integer = 2    ' Erro interno a nível de COM 
    Public Const ERRO_GENERICO As Integer = 3    ' Erro genérico, pode ser utilizado vazio para situações que não se encontra
    Public Const ERRO_MEMORIA As Integer = 4    ' Erro relacionado a falta de memória
    Public Const ERRO_INTERNO_API_WINDOWS As Integer = 5    ' Erro retornado pela API do Windows
    Public Const ERRO_CERTIFICADO_NAO_ENCONTRADO As Integer = 6    ' Não foi possível encontrar o certificado digital utilizado na operação
    Public Const ERRO_CRIACAO_OBJETO As Integer = 7    ' Erro na aplicação do COM ao criar um objeto interno
    Public Const ERRO_XML_INVALIDO As Integer = 8    ' Erro relativo a um XML enviado à aplicação, sendo inválido ("Node Not Found")
    Public Const ERRO_ARQUIVO_NAO_EXISTE As Integer = 9
    Public Const ERRO_NAO_ENCONTRADO As Integer = 10
    Public Const ERRO_XMLPARAMETROS As Integer = 11
    Public Const ERRO_XMLTERCEIROS As Integer = 12
    ''' <summary>
    ''' Codes 13 and 14 separate signed from enveloped PKCS#7 input. Code 21 below covers a PKCS#7
    ''' that is invalid without naming either type.
    ''' </summary>
    Public Const ERRO_PKCS7SIGNEDDATA As Integer = 13
    Public Const ERRO_PKCS7ENVELOPEDDATA As Integer = 14
    Public Const ERRO_PFXINVALIDO As Integer = 15
    Public Const ERRO_SENHA_PFXINVALIDO As Integer = 16
    Public Const ERRO_ENVELOPED_DATA_NAOASSINADO As Integer = 17
    Public Const ERRO_CERTIFICADO_INVALIDO As Integer = 18
    Public Const ERRO_LCR_INVALIDO As Integer = 19
    Public Const ERRO_CERTIFICADO_REVOGADO As Integer = 20
    Public Const ERRO_PKCS7INAVALIDO As Integer = 21
    Public Const ERRO_ARQUIVO_INVALIDO As Integer = 22
    Public Const ERRO_CERTIFICADO_DECRYPTO_NAO_ENCONTRADO As Integer = 23
    Public Const ERRO_ARQUIVO_EXISTE As Integer = 24     ' Caso exista arquivo. Gerado quando exporta certificado para o disco, entre outros
    ''' <summary>
    ''' The chain codes from 25 to 46 carry the names of the Windows CERT_TRUST chain status
    ''' conditions. Their values are consecutive integers, not bit flags, so one code reports one
    ''' condition. A chain with, for example, both a revoked and an expired certificate cannot be
    ''' expressed by combining 25 and 27.
    ''' </summary>
    Public Const ERRO_CHAIN_CERT_TRUST_IS_NOT_TIME_VALID As Integer = 25
    Public Const ERRO_CHAIN_CERT_TRUST_IS_NOT_TIME_NESTED As Integer = 26
    Public Const ERRO_CHAIN_CERT_TRUST_IS_REVOKED As Integer = 27
    Public Const ERRO_CHAIN_CERT_TRUST_IS_NOT_SIGNATURE_VALID As Integer = 28
    Public Const ERRO_CHAIN_CERT_TRUST_IS_NOT_VALID_FOR_USAGE As Integer = 29
    Public Const ERRO_CHAIN_CERT_TRUST_IS_UNTRUSTED_ROOT As Integer = 30
    Public Const ERRO_CHAIN_CERT_TRUST_REVOCATION_STATUS_UNKNOWN As Integer = 31
    Public Const ERRO_CHAIN_CERT_TRUST_IS_CYCLIC As Integer = 32
    Public Const ERRO_CHAIN_CERT_TRUST_INVALID_EXTENSION As Integer = 33
    Public Const ERRO_CHAIN_CERT_TRUST_INVALID_POLICY_CONSTRAINTS As Integer = 34
    Public Const ERRO_CHAIN_CERT_TRUST_INVALID_BASIC_CONSTRAINTS As Integer = 35
    Public Const ERRO_CHAIN_CERT_TRUST_INVALID_NAME_CONSTRAINTS As Integer = 36
    Public Const ERRO_CHAIN_CERT_TRUST_HAS_NOT_SUPPORTED_NAME_CONSTRAINT As Integer = 37
    Public Const ERRO_CHAIN_CERT_TRUST_HAS_NOT_DEFINED_NAME_CONSTRAINT As Integer = 38
    Public Const ERRO_CHAIN_CERT_TRUST_HAS_NOT_PERMITTED_NAME_CONSTRAINT As Integer = 39
    Public Const ERRO_CHAIN_CERT_TRUST_HAS_EXCLUDED_NAME_CONSTRAINT As Integer = 40
    Public Const ERRO_CHAIN_CERT_TRUST_IS_OFFLINE_REVOCATION As Integer = 41
    Public Const ERRO_CHAIN_CERT_TRUST_NO_ISSUANCE_CHAIN_POLICY As Integer = 42
    Public Const ERRO_CHAIN_CERT_TRUST_IS_PARTIAL_CHAIN As Integer = 43
    Public Const ERRO_CHAIN_CERT_TRUST_CTL_IS_NOT_TIME_VALID As Integer = 44
    Public Const ERRO_CHAIN_CERT_TRUST_CTL_IS_NOT_SIGNATURE_VALID As Integer = 45
    Public Const ERRO_CHAIN_CERT_TRUST_CTL_IS_NOT_VALID_FOR_USAGE As Integer = 46
    Public Const ERRO_ASSINATURA_NAO_ANEXADO_DOC As Integer = 47
    Public Const ERRO_EXTENSAO_NAO_ASSOC_WINDOWS As Integer = 48     ' Caso nao tenha associacao da extensao no Windows. Gerado quando abre um documento, entre outros
    Public Const ERRO_CERTIFICADO_SEM_CHAVE_PRIV As Integer = 49     ' Certificado sem chave privada usado para um processo de assinatura, decriptografia
    Public Const ERRO_ACESSO_NEGADO As Integer = 50     ' Usuario nao tem acesso/permissao para executar
    ''' <summary>
    ''' Cancellation has its own code, 51. Callers can then tell a user abort apart from a failure
    ''' such as ERRO_ASSINATURA (57).
    ''' </summary>
    Public Const ERRO_USUARIO_CANCELOU As Integer = 51
    Public Const ERRO_CERTIFICADO_NAO_ENCIPHERMENT_KEY_USAGE As Integer = 52
    Public Const ERRO_HASH_DIFERENTES As Integer = 53
    Public Const ERRO_CERTIFICADO_VENCIDO As Integer = 54
    Public Const ERRO_ASSINATURA_INVALIDA As Integer = 55
    Public Const ERRO_INSERIR_CARIMBO_TEMPO As Integer = 56
    Public Const ERRO_ASSINATURA As Integer = 57
    Public Const ERRO_LISTAR_CARIMBO_TEMPO As Integer = 58
    Public Const ERRO_VISUALIZAR_CERTIFICADO As Integer = 59
    Public Const ERRO_CERTIFICADO_SEM_FLG_NAO_REPUDIO As Integer = 60
    Public Const ERRO_CERTIFICADO_SEM_FLG_ASSINATURA_DIGITAL As Integer = 61
    Public Const ERRO_STRINGB64_INVALIDA As Integer = 62
    Public Const ERRO_ASSINATURA_DETACHED_DOCTO_NINFORMADO As Integer = 63
    Public Const ERRO_CADEIA_CERTIFICADOS_INVALIDA As Integer = 64
    Public Const ERRO_HASH_INVALIDO As Integer = 65
    Public Const ERRO_LISTA_INVALIDA As Integer = 66
    Public Const ERRO_PDF_CRIPTOGRAFADO As Integer = 67
    Public Const ERRO_PDF_NAOASSIANADO As Integer = 68
    ''' <summary>
    ''' This value lies far outside the 0 to 68 run. A new consecutive code would take 69, leaving
    ''' 9999 unchanged.
    ''' </summary>
    Public Const ERRO_LIC As Integer = 9999

    ' Mensagens dos erros genericos, apropriado para customizar tratamento de erro default por aplicacao cliente
    Public Const ERRO_PARAMETRO_FUNCAO_MSG As String = "Função chamada com parâmetros incorretos. Verifique documentação."
    ''' <summary>
    ''' Default texts that client code can replace. The constants are not in numeric order. For
    ''' example, ERRO_LIC_MSG appears between the texts for 52 and 25, so each is found by its name
    ''' and not by its position.
    ''' </summary>
    Public Const ERRO_COM_MSG As String = "Erro genérico no COM. Verifique LOG."
    Public Const ERRO_GENERICO_MSG As String = "Erro genérico no Windows. Verifique LOG."
    Public Const ERRO_MEMORIA_MSG As String = "Erro de alocação de memória."
    Public Const ERRO_INTERNO_API_WINDOWS_MSG As String = "Erro API Windows."
    Public Const ERRO_CERTIFICADO_NAO_ENCONTRADO_MSG As String = "Certificado Digital não encontrado."
    Public Const ERRO_CRIACAO_OBJETO_MSG As String = "Erro na criação do ActiveX."
    Public Const ERRO_XML_INVALIDO_MSG As String = "String XML inválida."
    Public Const ERRO_ARQUIVO_NAO_EXISTE_MSG As String = "Arquivo não existe."
    Public Const ERRO_NAO_ENCONTRADO_MSG As String = "Não existe."
    Public Const ERRO_XMLPARAMETROS_MSG As String = "XMLParametros inválida ou faltando parâmetro."
    Public Const ERRO_XMLTERCEIROS_MSG As String = "XMLTerceiros inválida."
    Public Const ERRO_PKCS7SIGNEDDATA_MSG As String = "PKCS7 SignedData inválido."
    Public Const ERRO_PKCS7ENVELOPEDDATA_MSG As String = "PKCS7 Enveloped inválido."
    Public Const ERRO_PFXINVALIDO_MSG As String = "Arquivo PFX inválido."
    Public Const ERRO_SENHA_PFXINVALIDO_MSG As String = "Senha do Arquivo PFX inválido."
    Public Const ERRO_ENVELOPED_DATA_NAOASSINADO_MSG As String = "Assinatura não encontrada."
    Public Const ERRO_CERTIFICADO_INVALIDO_MSG As String = "Certificado inválido."
    Public Const ERRO_LCR_INVALIDO_MSG As String = "LCR inválida."
    ''' <summary>
    ''' The text ends in a space after em. Anything concatenated directly onto it is separated from
    ''' that word.
    ''' </summary>
    Public Const ERRO_CERTIFICADO_REVOGADO_MSG As String = "Certificado foi revogado em "
    Public Const ERRO_PKCS7INAVALIDO_MSG As String = "PKCS7 inválido."
    Public Const ERRO_ARQUIVO_INVALIDO_MSG As String = "Arquivo inválido."
    Public Const ERRO_CERTIFICADO_DECRYPTO_NAO_ENCONTRADO_MSG As String = "Certificado para decriptografia não encontrado."
    Public Const ERRO_ARQUIVO_EXISTE_MSG As String = "Já existe arquivo com mesmo nome neste diretório."
    Public Const ERRO_ASSINATURA_NAO_ANEXADO_DOC_MSG As String = "Assinatura não anexada ao documento, documento não disponível."
    Public Const ERRO_EXTENSAO_NAO_ASSOC_WINDOWS_MSG As String = "Não há aplicativos associados ao arquivo especificado."
    Public Const ERRO_CERTIFICADO_SEM_CHAVE_PRIV_MSG As String = "Chave privada do certificado não disponível."
    Public Const ERRO_ACESSO_NEGADO_MSG As String = "Acesso negado."
    Public Const ERRO_USUARIO_CANCELOU_MSG As String = "Usuário cancelou operação."
    Public Const ERRO_CERTIFICADO_NAO_ENCIPHERMENT_KEY_USAGE_MSG As String = "Certificado digital não tem bit ENCIPHERMENT_KEY_USAGE ligado."
    ''' <summary>
    ''' The license message sits among the low-numbered texts even though its code is 9999.
    ''' </summary>
    Public Const ERRO_LIC_MSG As String = "Licença inválida."
    Public Const ERRO_CHAIN_CERT_TRUST_IS_NOT_TIME_VALID_MSG As String = "Um dos Certificados da cadeia está vencido ou ainda não é válido."
    Public Const ERRO_CHAIN_CERT_TRUST_IS_NOT_TIME_NESTED_MSG As String = "As datas de validade dos certificados da cadeia não são condizentes."
    Public Const ERRO_CHAIN_CERT_TRUST_IS_REVOKED_MSG As String = "Um dos Certificados da cadeia não é confiável."
    Public Const ERRO_CHAIN_CERT_TRUST_IS_NOT_SIGNATURE_VALID_MSG As String = "Um dos Certificados da cadeia contém uma assinatura inválida."
    Public Const ERRO_CHAIN_CERT_TRUST_IS_NOT_VALID_FOR_USAGE_MSG As String = "Um dos Certificados da cadeia não pode ser utilizado para este propósito."
    Public Const ERRO_CHAIN_CERT_TRUST_IS_UNTRUSTED_ROOT_MSG As String = "Um dos Certificados da cadeia contém uma AC RAIZ não confiável."
    Public Const ERRO_CHAIN_CERT_TRUST_REVOCATION_STATUS_UNKNOWN_MSG As String = "Não foi possível verificar a revogação de um dos certificados da cadeia."
    Public Const ERRO_CHAIN_CERT_TRUST_IS_CYCLIC_MSG As String = "Cadeia de certificados cíclica."
    Public Const ERRO_CHAIN_CERT_TRUST_INVALID_EXTENSION_MSG As String = "Um dos Certificados da cadeia contém uma extensão inválida."
    Public Const ERRO_CHAIN_CERT_TRUST_INVALID_POLICY_CONSTRAINTS_MSG As String = "Um dos Certificados da cadeia possue POLICY EXTENSION inválida."
    Public Const ERRO_CHAIN_CERT_TRUST_INVALID_BASIC_CONSTRAINTS_MSG As String = "Um dos Certificados da cadeia possue BASIC CONSTRAINT EXTENSION inválida, ou a cadeia está maior do que o especificado neste campo."
    Public Const ERRO_CHAIN_CERT_TRUST_INVALID_NAME_CONSTRAINTS_MSG As String = "Um dos Certificados da cadeia possue NAME CONSTRAINT inválida."
    Public Const ERRO_CHAIN_CERT_TRUST_HAS_NOT_SUPPORTED_NAME_CONSTRAINT_MSG As String = "Um dos Certificados da cadeia possue NAME CONSTRAINT não suportada."
    Public Const ERRO_CHAIN_CERT_TRUST_HAS_NOT_DEFINED_NAME_CONSTRAINT_MSG As String = "Um dos Certificados da cadeia possue NAME CONSTRAINT não definida."
    Public Const ERRO_CHAIN_CERT_TRUST_HAS_NOT_PERMITTED_NAME_CONSTRAINT_MSG As String = "Um dos Certificados da cadeia possue NAME CONSTRAINT não permitida."
    Public Const ERRO_CHAIN_CERT_TRUST_HAS_EXCLUDED_NAME_CONSTRAINT_MSG As String = "Um dos Certificados da cadeia possue NAME CONSTRAINT não excluída."
    Public Const ERRO_CHAIN_CERT_TRUST_IS_OFFLINE_REVOCATION_MSG As String = "Não foi possível verificar a revogação de um dos certificados da cadeia porque o serviço está OFFLINE ou instável."
    Public Const ERRO_CHAIN_CERT_TRUST_NO_ISSUANCE_CHAIN_POLICY_MSG As String = "O certificado do usuário não está em conformidade com a Autoridade Certificadora que o assinou."
    Public Const ERRO_CHAIN_CERT_TRUST_IS_PARTIAL_CHAIN_MSG As String = "A cadeia não está completa."
    Public Const ERRO_CHAIN_CERT_TRUST_CTL_IS_NOT_TIME_VALID_MSG As String = "As verificações efetuadas na cadeia não são mais válidas."
    Public Const ERRO_CHAIN_CERT_TRUST_CTL_IS_NOT_SIGNATURE_VALID_MSG As String = "As verificações efetuadas na cadeia não são mais válidas, a assinatura não é mais válida."
    Public Const ERRO_CHAIN_CERT_TRUST_CTL_IS_NOT_VALID_FOR_USAGE_MSG As String = "As verificações efetuadas na cadeia não são mais válidas, propósito inválido."
    ''' <summary>
    ''' The hash, expiry, signature and timestamp texts (53 to 58) follow the chain block here, out
    ''' of numeric sequence.
    ''' </summary>
    Public Const ERRO_HASH_DIFERENTES_MSG As String = "Hash do pacote assinado diferente do calculado."
    Public Const ERRO_CERTIFICADO_VENCIDO_MSG As String = "Certificado vencido"
    Public Const ERRO_ASSINATURA_INVALIDA_MSG As String = "Assinatura inválida"
    Public Const ERRO_INSERIR_CARIMBO_TEMPO_MSG As String = "Erro ao inserir carimbo de tempo"
    Public Const ERRO_ASSINATURA_MSG As String = "Erro ao assinar"
    Public Const ERRO_LISTAR_CARIMBO_TEMPO_MSG As String = "Erro ao listar carimbo de tempo"
    Public Const ERRO_VISUALIZAR_CERTIFICADO_MSG As String = "Erro ao visualizar certificado"
    Public Const ERRO_CERTIFICADO_SEM_FLG_NAO_REPUDIO_MSG As String = "Certificado digital não contém a flag não repúdio"
    Public Const ERRO_CERTIFICADO_SEM_FLG_ASSINATURA_DIGITAL_MSG As String = "Certificado digital não contém a flag assinatura digital"
    ''' <summary>
    ''' Paired with code 62, which is raised for Base64 input that cannot be decoded.
    ''' </summary>
    Public Const ERRO_STRINGB64_INVALIDA_MSG As String = "String BASE64 inválida"
    Public Const ERRO_ASSINATURA_DETACHED_DOCTO_NINFORMADO_MSG As String = "Pacote assinado DETACHED. Documento original não passado."
    Public Const ERRO_CADEIA_CERTIFICADOS_INVALIDA_MSG As String = "Cadeia de certificação inválida ou incompleta."
    Public Const ERRO_HASH_INVALIDO_MSG As String = "Hash invalido."
    Public Const ERRO_LISTA_INVALIDA_MSG As String = "Lista inválida"
    Public Const ERRO_PDF_CRIPTOGRAFADO_MSG As String = "PDF criptografado nao pode ser assinado"
    ''' <summary>
    ''' The last message, paired with ERRO_PDF_NAOASSIANADO (68), the highest consecutive code.
    ''' </summary>
    Public Const ERRO_PDF_NAOASSIANADO_MSG As String = "PDF nao esta assinado"

End Module
