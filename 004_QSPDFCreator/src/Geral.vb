Imports System.IO
Imports System.Xml

''' <summary>
''' Serviços locais do QSPDFCreator: o XML de retorno, o arquivo de log e os processos que fecha.
''' </summary>
Module Geral

    ''' <summary>
    ''' AppendChild returns the node it added, so the chain puts INFO inside the QSPDFCREATOR root;
    ''' the code, the message and this assembly's version go on it as attributes.
    ''' </summary>
    Public Function RetornaXMLErro(ByVal CodErro As String, ByVal MsgErro As String) As String
        Dim objXML As New XmlDocument
        Dim objINFO As XmlElement = objXML.AppendChild(objXML.CreateElement("QSPDFCREATOR")).AppendChild(objXML.CreateElement("INFO"))

        objINFO.SetAttribute("CodErroAplicacao", CodErro)
        objINFO.SetAttribute("MsgErroAplicacao", MsgErro)
        objINFO.SetAttribute("VERSAO", System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString())
        Return objXML.OuterXml
    End Function
    Public Function RetornaXMLErro(ByVal exINT As Exception) As String
        ' Any exception is reported as code -1, with its message after a fixed prefix.
        Return RetornaXMLErro("-1", "Erro generico - " & exINT.Message)
    End Function

    Public Sub EscreveLOGMsg(ByVal Obs As String)
        Try
            ' Appends one timestamped line to QSPDFCREATOR.LOG next to the assembly; any write
            ' failure is swallowed, so logging never throws to the caller.
            File.AppendAllText(Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "QSPDFCREATOR.LOG"), Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & Obs & vbCrLf)
        Catch ex As Exception
        End Try
    End Sub
    Public Sub EscreveLOG(ByVal objException As Exception)
        EscreveLOGMsg("Erro: " & objException.Message & " - " & objException.StackTrace)
    End Sub

    ''' <summary>
    ''' The argument is ByRef so the caller's variable is set to Nothing even when Dispose throws.
    ''' </summary>
    Public Sub LiberarZerar(ByRef obj)
        Try
            If TypeOf obj Is IDisposable Then
                CType(obj, IDisposable).Dispose()
            End If
        Catch ex As Exception
        Finally
            obj = Nothing
        End Try
    End Sub

    Public Function ProcessoAtivo(ByVal NomeProcesso As String) As Boolean
        Return Process.GetProcessesByName(NomeProcesso).Length > 0
    End Function
    Public Sub killProcess(ByVal NomeProcesso As String)
        For Each p As Process In Process.GetProcessesByName(NomeProcesso)
            Try
                ' Every process with that name is killed; a failure on one is logged and the loop
                ' goes on to the next.
                p.Kill()
            Catch ex As Exception
                EscreveLOG(ex)
            End Try
        Next
    End Sub

End Module
