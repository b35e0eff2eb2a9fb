' Writes diagnostic text and optional data dumps to a log file whose location and on/off switches
' come from values under a registry key in HKEY_LOCAL_MACHINE. EscreveLOG always tries to write,
' while TRACE and TRACEcomSAIDA first read a switch through LerRegistry and act only when it is S.
' TRACE hands its text to EscreveLOG, and TRACEcomSAIDA writes separate files named after the log
' path. CaminhoLOG re-reads the registry on every call, and each method catches its own
' exceptions, reporting them where possible to the Windows event log under the DeskSignerNET
' source.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Web
Imports Microsoft.Win32

Module Log


    ''' <summary>
    ''' Grava os logs referente ao tratamento dos parametros, processo de assinatura e outras rotinas necessárias de log
    ''' </summary>
    ''' <param name="CodErro">Código do erro a ser apresentado</param>
    ''' <param name="Obs">Observação/Descrição do evento</param>
    ''' <param name="objException">Exception a ser analisada</param>
    ''' <returns>zero (0) sem erro -1 com erro</returns>
    Public Function EscreveLOG(CodErro As Integer, Obs As String, Optional objException As Exception = Nothing) As Integer

        Dim strMensagem As String = ""

        Try

            ' The result stays 0 even when both file writes below fail, because their catches
            ' swallow the error; -1 is returned only when building the message itself throws.
            EscreveLOG = 0

            If objException Is Nothing Then
                ' Each entry starts with the running assembly's version, so log lines from
                ' different builds can be told apart.
                strMensagem = " versao " & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString & " CodErro: " & CodErro & " - " & Obs
            Else
                ' TargetSite and its ReflectedType are dereferenced directly; any exception raised
                ' while composing this text is handled by the outer catch, which reports to the
                ' event log and returns -1.
                strMensagem = " versao " & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString & " -  " & objException.TargetSite.ReflectedType.Name & " - " & objException.TargetSite.Name & " - CodErro: " & CodErro & " - " & objException.Message & " - " & objException.Source & " - " & objException.StackTrace & " - " & Obs

                If Not IsNothing(objException.InnerException) Then
                    ' An inner error from the SBUtils library is labelled separately; otherwise
                    ' only the inner exception's message is appended, never its stack trace.
                    If TypeOf objException.InnerException Is SBUtils.ESecureBlackboxError Then
                        Try
                            Dim s As SBUtils.ESecureBlackboxError = CType(objException.InnerException, SBUtils.ESecureBlackboxError)
                            strMensagem &= " - ERRO ELDOS=" & s.Message
                        Catch ex As Exception
                            strMensagem &= " - ERRO ELDOS= ERRO ao obter descricao"
                        End Try
                    Else
                        Try
                            strMensagem &= " - InnerException=" & objException.InnerException.Message
                        Catch ex As Exception
                            strMensagem &= " - InnerException= ERRO ao obter descricao"
                        End Try
                    End If

                End If


            End If


            Try

                Dim arquivo As StreamWriter

                ' CaminhoLOG is evaluated three times here and re-reads the registry each time. An
                ' existing file is opened for appending, so entries accumulate across runs.
                If System.IO.File.Exists(CaminhoLOG()) Then
                    arquivo = New StreamWriter(CaminhoLOG(), True)
                Else
                    arquivo = File.CreateText(CaminhoLOG())
                End If

                ' The message already begins with a space, so each line reads as the local
                ' timestamp, " - ", then " versao ...".
                arquivo.WriteLine(DateTime.Now.ToString & " - " & strMensagem)

                arquivo.Close()


            Catch ex As Exception
                'provavelmente não tem permissão de gravação
                Try
                    ' Reached on any failure with the configured path; the fallback is
                    ' JALRERIA\desksignernet.log under My Documents, creating the folder if needed.
                    Dim sFolder As String = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
                    sFolder = sFolder & "\JALRERIA"
                    If Not (System.IO.Directory.Exists(sFolder)) Then
                        System.IO.Directory.CreateDirectory(sFolder)
                    End If
                    sFolder = sFolder & "\desksignernet.log"

                    Dim arquivo As StreamWriter

                    If System.IO.File.Exists(sFolder) Then
                        arquivo = New StreamWriter(sFolder, True)
                    Else
                        arquivo = File.CreateText(sFolder)
                    End If

                    arquivo.WriteLine(DateTime.Now.ToString & " - " & strMensagem)

                    arquivo.Close()

                Catch ex3 As Exception

                End Try
            End Try

        Catch ex As Exception
            Try
                ' This is reached only when composing the message failed, so the caller's original
                ' exception is written as a second event log entry to keep it.
                EventLog.WriteEntry("DeskSignerNET", "Erro ao efetuar LOG EscreveLOG - " & ex.Message, EventLogEntryType.Error)
                If Not IsNothing(objException) Then
                    EventLog.WriteEntry("DeskSignerNET", "Erro original EscreveLOG - " & objException.Message, EventLogEntryType.Error)
                End If
            Catch ex2 As Exception
            End Try
            EscreveLOG = -1
        End Try

    End Function

    Private Function CaminhoLOG() As String

        Dim sFile As String = Nothing

        Try

            ' The registry value Caminho is taken as the full log file path, not as a folder.
            sFile = LerRegistry("Caminho")

            ' LerRegistry gives Nothing after an error and an empty string when the key is
            ' missing; both fall back to DESKSIGNERNET.LOG beside the running assembly.
            If sFile Is Nothing Then
                sFile = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
                sFile = sFile & "\DESKSIGNERNET.LOG"
            ElseIf sFile.Length <= 0 Then
                sFile = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
                sFile = sFile & "\DESKSIGNERNET.LOG"
            End If

        Catch ex As Exception

            Try
                EventLog.WriteEntry("DeskSignerNET", "Erro ao efetuar LOG CaminhoLOG - " & IIf(IsNothing(sFile), "", sFile) & " - " & ex.Message, EventLogEntryType.Error)
            Catch ex2 As Exception
            End Try

            ' Used only when resolving the path itself throws.
            sFile = "c:\desksignernet.log"

        End Try

        Return sFile

    End Function

    Public Function LerRegistry(ByVal Campo As String) As String

        Try


            Dim regKey As RegistryKey

            regKey = Registry.LocalMachine


            ' The key is opened without write access, and every switch and the log path are read
            ' from this same TRACE key.
            regKey = regKey.OpenSubKey("SOFTWARE\\JALRERIA\\DeskSignerNET\\TRACE")

            If IsNothing(regKey) Then
                ' An absent key yields an empty string, which every caller in this module treats
                ' the same as an unset value.
                LerRegistry = String.Empty
                Exit Function
            End If

            Dim valreg As Object = regKey.GetValue(Campo)
            Dim retorna As String = String.Empty
            retorna = CStr(valreg)

            regKey.Close()
            regKey = Nothing
            GC.Collect()

            LerRegistry = retorna


        Catch ex As Exception

            Try
                EventLog.WriteEntry("DeskSignerNET", "Erro ao efetuar LOG LerRegistry - " & ex.Message, EventLogEntryType.Error)
            Catch ex2 As Exception
            End Try

            ' Nothing here means the read failed, which callers also treat as unset.
            LerRegistry = Nothing

        End Try

    End Function

    Public Sub TRACE(CodErro As Integer, Obs As String, Optional ByVal objException As Exception = Nothing)

        Try
            
            ' Tracing is controlled per call by the registry, so it can be switched on or off
            ' without restarting the process.
            Dim registro As String = LerRegistry("TraceHABILITADO")

            If registro Is Nothing Then
                Exit Sub
            ElseIf registro.Length <= 0 Then
                Exit Sub
            End If

            ' UCase makes the test case-insensitive, so s and S both enable tracing; any other
            ' value disables it.
            If UCase(registro) = "S" Then
                EscreveLOG(CodErro, "TRACE - " & Obs, objException)
            End If

        Catch ex As Exception

            Try
                EventLog.WriteEntry("DeskSignerNET", "Erro ao efetuar TRACE - " & ex.Message, EventLogEntryType.Error)
            Catch ex2 As Exception
            End Try

        End Try

    End Sub

    Public Sub TRACE(Obs As String)
        ' -1 marks a trace entry that carries no error code.
        TRACE(-1, Obs, Nothing)
    End Sub

    Public Function TRACEcomSAIDA(EntradaStream As System.IO.MemoryStream, EntradaByte As Byte(), Referencia As String) As Boolean

        Try
            
            Dim registro As String = LerRegistry("TracecomSaidaHABILITADO")

            If registro Is Nothing Then
                Return False
            ElseIf registro.Length <= 0 Then
                Return False
            End If

            If UCase(registro) = "S" Then

                Dim tLocal As String = CaminhoLOG()
                Dim extension As String = Path.GetExtension(tLocal)
                ' The dump file is the log path with Referencia and a timestamp inserted before
                ' the extension; for example, C:\app\DESKSIGNERNET.LOG with Referencia ENV becomes
                ' C:\app\DESKSIGNERNET-ENV<timestamp>.LOG. String.Replace with an empty extension
                ' throws, so a log path without an extension ends in the catch and returns False.
                tLocal = tLocal.Replace(extension, "-" & Referencia & RetornaDATAFormatadaAMDHMS(Now) & "" & extension)

                ' FileMode.Create overwrites a file of the same name from an earlier call.
                Dim fs As New FileStream(tLocal, FileMode.Create)

                Dim bw As New BinaryWriter(fs)

                ' The stream takes precedence: if it is non-null but unreadable, EntradaByte is
                ' ignored and the file is left empty, as it also is when both inputs are Nothing.
                If Not IsNothing(EntradaStream) Then
                    If EntradaStream.CanRead Then
                        EntradaStream.Position = 0
                        ' ToArray copies the whole buffer whatever the Position, so the full
                        ' stream content is written.
                        bw.Write(EntradaStream.ToArray())
                    End If
                ElseIf Not IsNothing(EntradaByte) Then
                    bw.Write(EntradaByte)
                End If

                bw.Close()
                fs.Close()
                TRACEcomSAIDA = True

            Else
                TRACEcomSAIDA = False
            End If

        Catch ex As Exception

            Try
                EventLog.WriteEntry("DeskSignerNET", "Erro ao efetuar TRACEcomSAIDA - " & ex.Message, EventLogEntryType.Error)
            Catch ex2 As Exception
            End Try

            TRACEcomSAIDA = False

        End Try

    End Function

    Public Function TRACEcomSAIDA(EntradaString As String, Referencia As String) As Boolean

        Try

            Dim registro As String = LerRegistry("TracecomSaidaHABILITADO")

            If registro Is Nothing Then
                Return False
            ElseIf registro.Length <= 0 Then
                Return False
            End If

            If UCase(registro) = "S" Then

                Dim tLocal As String = CaminhoLOG()
                Dim extension As String = Path.GetExtension(tLocal)
                tLocal = tLocal.Replace(extension, "-" & Referencia & RetornaDATAFormatadaAMDHMS(Now) & "" & extension)
                ' Unlike the binary overload, this opens in append mode, so a second call that
                ' produces the same name adds to the file instead of replacing it.
                Dim sr As New System.IO.StreamWriter(tLocal, True)
                sr.Write(EntradaString)
                sr.Close()
                TRACEcomSAIDA = True
            Else
                TRACEcomSAIDA = False
            End If

        Catch ex As Exception

            Try
                EventLog.WriteEntry("DeskSignerNET", "Erro ao efetuar TRACEcomSAIDA (string) - " & ex.Message, EventLogEntryType.Error)
            Catch ex2 As Exception
            End Try

            TRACEcomSAIDA = False

        End Try

    End Function

End Module
