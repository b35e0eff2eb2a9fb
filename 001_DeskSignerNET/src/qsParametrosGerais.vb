''' <summary>
''' Settings shared by the signing paths.
''' </summary>
Module qsParametrosGerais
    ''' <summary>
    ''' Signed-attribute options of every signature made by clsPRIRAVIK.Assinar and GerarAssinatura.
    ''' </summary>
    Public Const QSOpcoesAssinatura As Integer = 3 + 4 + 16 + 32 + 128
End Module
