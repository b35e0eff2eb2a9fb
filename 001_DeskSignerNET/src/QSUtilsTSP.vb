Imports DeskSignerNET.Geral
Imports SBTSPClient
Imports SBTSPCommon
Imports SBUtils
Imports SBCustomCertStorage
Imports SBCMSUtils
Imports DeskSignerNET.PRIRAVIK

''' <summary>
''' Gets a timestamp by posting form parameters to an HTTP service instead of sending a standard TSP
''' request; URL and MultiPartPARAM must be set before Timestamp runs.
''' </summary>
Friend Class QSTSPClient
    Inherits TElCustomTSPClient
    Public URL As String
    ''' <summary>
    ''' Form fields are sent as given, except any whose value is the placeholder ***QSHASH***, which
    ''' is replaced by the Base64 of the hash being stamped.
    ''' </summary>
    Public MultiPartPARAM As Dictionary(Of String, String)
    Public Overrides Function Timestamp(HashedData As Byte(), ByRef ServerResult As Integer, ByRef FailureInfo As Integer, ByRef ReplyCMS As Byte()) As Integer
        Dim HashedDataBase64str As String = ""
        HashedDataBase64str = Convert.ToBase64String(HashedData)
        Log.TRACEcomSAIDA(Nothing, HashedData, "TSPhash")

        Dim WebRequestCustom As CustomWebRequest
        WebRequestCustom = New CustomWebRequest(URL)

        For Each parStruct In MultiPartPARAM
            If parStruct.Value = "***QSHASH***" Then
                WebRequestCustom.ParamsCollection.Add(New ParamsStruct(parStruct.Key, HashedDataBase64str))
            Else
                WebRequestCustom.ParamsCollection.Add(New ParamsStruct(parStruct.Key, parStruct.Value))
            End If
        Next

        WebRequestCustom.PostData()
        ' The whole response body is read as bytes and treated as a timestamp reply to be parsed.
        ReplyCMS = WebRequestCustom.GetStreamAsByteArray(WebRequestCustom.ResponseStream)
        Log.TRACEcomSAIDA(Nothing, ReplyCMS, "TSPResponseStream")
        Dim ReplyCMSinfo As New TElClientTSPInfo
        ' A nonzero ParseCMS result marks failure: both status codes become -1 and ReplyCMS is
        ' cleared.
        If ReplyCMSinfo.ParseCMS(ReplyCMS) <> 0 Then
            ServerResult = -1
            FailureInfo = -1
            ReplyCMS = Nothing
            Exit Function
        End If
        ' On success the raw response is replaced by the CMS token extracted by TElClientTSPInfo.
        ReplyCMS = ReplyCMSinfo.CMS
        Log.TRACEcomSAIDA(Nothing, ReplyCMS, "TSPReplyCMS")
        ServerResult = 0
        FailureInfo = 0

    End Function

End Class


''' <summary>
''' Obtains the token from QSCarTempoThalesNCipherLib by passing the Base64 hash with URL, Porta,
''' PolicyOID and HashOID, then checks the returned Base64 token the same way the HTTP client does.
''' </summary>
Public Class QSTSPClientNCHIPER
    Inherits TElCustomTSPClient
    Public URL As String
    Public Porta As Integer
    Public PolicyOID As String
    Public HashOID As String
    Public Overrides Function Timestamp(HashedData As Byte(), ByRef ServerResult As Integer, ByRef FailureInfo As Integer, ByRef ReplyCMS As Byte()) As Integer

        Dim objQSCarTempo As QSCarTempoThalesNCipherLib.clsQSCarTempoNChiper = Nothing
        Try

            objQSCarTempo = New QSCarTempoThalesNCipherLib.clsQSCarTempoNChiper
            Dim HashedDataBase64str As String = ""
            HashedDataBase64str = Convert.ToBase64String(HashedData)
            Log.TRACEcomSAIDA(Nothing, HashedData, "TSPhash")

            Dim CarimboTempoBase64 As String = ""
            CarimboTempoBase64 = objQSCarTempo.GerarCarimboTempoPortaPolicy(HashedDataBase64str, URL, Porta, PolicyOID, HashOID)
            ' This throw is caught by the Catch below, so an empty answer ends as a logged failure
            ' that returns -1.
            If IsNothing(CarimboTempoBase64) OrElse CarimboTempoBase64.Length <= 0 Then
                ServerResult = -1
                FailureInfo = -1
                Throw New PRIRAVIK.QSException(ERRO_GENERICO, ERRO_GENERICO_MSG & " - carimbo de tempo nao retornado")
            End If

            ReplyCMS = Convert.FromBase64String(CarimboTempoBase64)

            Dim ReplyCMSinfo As New TElClientTSPInfo
            If ReplyCMSinfo.ParseCMS(ReplyCMS) = 0 Then
                ReplyCMS = ReplyCMSinfo.CMS
            Else
                ServerResult = -1
                FailureInfo = -1
                Throw New PRIRAVIK.QSException(ERRO_GENERICO, ERRO_GENERICO_MSG & " - carimbo de tempo invalido")
            End If

            ServerResult = 0
            FailureInfo = 0
            Timestamp = 0

        Catch ex As Exception
            ' Every exception here, including the two raised above, is logged and turned into -1
            ' codes with no reply, so callers see failures only through these values.
            Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
            ServerResult = -1
            FailureInfo = -1
            Timestamp = -1
            ReplyCMS = Nothing          '' Preenchimento default do array de retorno (utilizado em caso de exceção)
        Finally
            ' Runs on success and failure alike, even when construction failed and objQSCarTempo
            ' is still Nothing.
            LiberarZerar(objQSCarTempo)
        End Try

    End Function

End Class
