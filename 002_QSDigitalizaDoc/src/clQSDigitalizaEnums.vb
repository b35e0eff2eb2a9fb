'Retorno do processamento do FrmDigitalizaDoc (lido pelo chamador como Integer na propriedade Retorno)
Public Enum clQSDigitalizaDocRetornoEnum As Integer
    None = 0
    ErrAtScanningDoc = 1
    AllDone = 2
    ErrAtTransmitDoc = 3
End Enum

'Destino do documento: arquivo em uma pasta (FileMode) ou envio a um serviço web (WebMode)
Public Enum clQSDigitalizaMode As Integer
    FileMode = 0
    WebMode = 1
End Enum

'Formato salvo: apenas TIF (OnlyTIF), apenas PDF (OnlyPDF) ou escolha do usuário (TIFOrPDF)
Public Enum clQSDigitalizaSaveTypeMode As Integer
    OnlyTIF = 0
    OnlyPDF = 1
    TIFOrPDF = 2
End Enum
