Imports System.Net
Imports System.Net.Sockets
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Tsp

Namespace QSCarTempoThalesNCipherLib
    ''' <summary>
    ''' Cliente do servidor de carimbo de tempo por TCP (RFC 3161, item 3.3): envia o pedido com
    ''' tamanho de 4 bytes big-endian, flag 0 (tsaMsg) e o DER; a resposta vem com flag 5
    ''' (finalMsgRep).
    ''' </summary>
    Public Class clsQSCarTempoNChiper

        ''' <summary>
        ''' Devolve o carimbo (TimeStampToken, CMS) em Base64, ou "" quando falha.
        ''' </summary>
        Public Function GerarCarimboTempoPortaPolicy(ByVal hashB64 As String, ByVal url As String, ByVal porta As Integer, ByVal policyOID As String, ByVal hashOID As String) As String
            Try
                Dim gerador As New TimeStampRequestGenerator
                gerador.SetCertReq(True)
                If Not String.IsNullOrEmpty(policyOID) Then gerador.SetReqPolicy(policyOID)
                Dim pedido As TimeStampRequest = gerador.Generate(hashOID, Convert.FromBase64String(hashB64), BigInteger.ValueOf(DateTime.Now.Ticks))
                Dim der() As Byte = pedido.GetEncoded()
                If url.Contains("://") Then url = New Uri(url).Host

                Using cliente As New TcpClient(url, porta)
                    Dim fluxo As NetworkStream = cliente.GetStream()
                    fluxo.Write(BitConverter.GetBytes(IPAddress.HostToNetworkOrder(der.Length + 1)), 0, 4)
                    fluxo.WriteByte(0)
                    fluxo.Write(der, 0, der.Length)

                    Dim tamanho As Integer = IPAddress.NetworkToHostOrder(BitConverter.ToInt32(LerBytes(fluxo, 4), 0))
                    Dim flag As Integer = fluxo.ReadByte()
                    Dim corpo() As Byte = LerBytes(fluxo, tamanho - 1)
                    If flag <> 5 Then Return ""
                    Dim resposta As New TimeStampResponse(corpo)
                    resposta.Validate(pedido)
                    If resposta.TimeStampToken Is Nothing Then Return ""
                    Return Convert.ToBase64String(resposta.TimeStampToken.GetEncoded())
                End Using
            Catch ex As Exception
                Log.EscreveLOG(CodErroGenerico, MsgErroGenerico, ex)
                Return ""
            End Try
        End Function

        Private Function LerBytes(ByVal fluxo As NetworkStream, ByVal tamanho As Integer) As Byte()
            Dim buffer(tamanho - 1) As Byte
            Dim lidos As Integer = 0
            While lidos < tamanho
                Dim n As Integer = fluxo.Read(buffer, lidos, tamanho - lidos)
                If n <= 0 Then Throw New IO.EndOfStreamException()
                lidos += n
            End While
            Return buffer
        End Function

    End Class
End Namespace
