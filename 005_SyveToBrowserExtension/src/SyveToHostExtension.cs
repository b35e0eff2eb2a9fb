/*
 * Runs the native-messaging host loop. Each pass reads one message from the Chrome4Net Port and
 * deserializes it into an InputCommand. It then dispatches by command name to a new
 * clsHostExtension, whose method returns the JSON reply string, and writes that reply back.
 * Replies longer than 1,048,576 characters are sent as numbered parts. The loop ends once the stop
 * event is set, which happens when Read throws or when dispatch throws anything other than
 * EndOfInputStreamException. Static helpers build an OutputParameter with the success flag and
 * optional error, then serialize it as indented JSON.
 */
using System;
using Chrome4Net.NativeMessaging;
using System.Threading;
using SyveTo.Browser.Extension.Input;
using System.Security.Principal;
using SyveTo.Browser.Extension.common;


namespace SyveTo.Browser.Extension
{
    class SyveToHostExtension
    {
        private static log4net.ILog log = log4net.LogManager.GetLogger(typeof(SyveToHostExtension));



        /// <summary>
        /// Polled with WaitOne(0) as a non-blocking flag; within this class only Run sets it.
        /// </summary>
        private ManualResetEvent stop;

        private Port port;

        public SyveToHostExtension()
        {
            this.port = new Port();
            this.stop = new ManualResetEvent(false);
        }



        /// <summary>
        /// Check to see if the current identity is an Administrator.
        /// </summary>
        public static Boolean IsAdministrator()
        {
            WindowsIdentity identity = WindowsIdentity.GetCurrent();
            WindowsPrincipal principal = new WindowsPrincipal(identity);

            return principal.IsInRole(WindowsBuiltInRole.Administrator);
        }

        public void Run()
        {
            SyveToHostExtension.log.Info("Iniciando host da extensao");
            SyveToHostExtension.log.Info("IsAdministrator = " + Convert.ToString(IsAdministrator()));
             
            string reply;
            // Clears a stop left from an earlier Run, so the object can be run again.
            this.stop.Reset();
            InputCommand command = null;
            while (!this.stop.WaitOne(0))
            {
                // Fallback reply with tab 0. It is sent unchanged if dispatch throws
                // EndOfInputStreamException.
                reply = getOutputErrortoString(clsOutputError.GENERIC_ERROR.Code, clsOutputError.GENERIC_ERROR.Description, clsOutputError.GENERIC_ERROR.ErrorKey, 0, "error invalid input command", "");
                try
                {
                    // Blocks until the browser sends a message. A failure here is caught by the
                    // outer handler, which stops the loop without writing anything.
                    string rawMessage = this.port.Read();
                    command = null;
                    try
                    {

                        SyveToHostExtension.log.Info("comando message = " + rawMessage);
                        try
                        {
                            // Convert to an object of the desired type.
                            command = Newtonsoft.Json.JsonConvert.DeserializeObject<InputCommand>(rawMessage);
                            SyveToHostExtension.log.Info("comando recebido = " + command.inputCommand);
                        }
                        catch (Exception e)
                        {
                            SyveToHostExtension.log.Error("comando invalido = " + rawMessage, e);
                            // The command is replaced by one named "unknown", so the switch falls
                            // to default. Default then overwrites this reply with the same error
                            // code and tab 0.
                            reply = getOutputErrortoString(clsOutputError.INVALID_COMMAND.Code, clsOutputError.INVALID_COMMAND.Description, clsOutputError.INVALID_COMMAND.ErrorKey, 0, "error invalid input command", "");
                            command = new InputCommand();
                            command.inputCommand = "unknown";
                        }

                        // A fresh instance per message, so nothing on it carries over between
                        // commands here.
                        clsHostExtension host = new clsHostExtension();
                        switch (command.inputCommand)
                        {
                            case InputTypeCommand.AssinarICP:
                                
                                SyveToHostExtension.log.Info(InputTypeCommand.AssinarICP);
                                reply = host.AssinarICP(command);
                                break;

                            case InputTypeCommand.AssinarHashICP:
                                
                                SyveToHostExtension.log.Info(InputTypeCommand.AssinarHashICP);
                                reply = host.AssinarHashICP(command);
                                break;

                            case InputTypeCommand.ConferirPKCS7:
                                
                                SyveToHostExtension.log.Info(InputTypeCommand.ConferirPKCS7);
                                reply = host.ConferirPKCS7(command);
                                break;

                            case InputTypeCommand.EscolherArquivo:
                                SyveToHostExtension.log.Info(InputTypeCommand.EscolherArquivo);
                                reply = host.EscolherArquivo(command);
                                break;

                            case InputTypeCommand.AssinarStringLogin:
                                SyveToHostExtension.log.Info(InputTypeCommand.AssinarStringLogin);
                                reply = host.AssinarStringLogin(command);
                                break;

                            case InputTypeCommand.AssinarString:
                                SyveToHostExtension.log.Info(InputTypeCommand.AssinarString);
                                reply = host.AssinarString(command);
                                break;
                            case InputTypeCommand.EscolherDocumento:
                                SyveToHostExtension.log.Info(InputTypeCommand.EscolherDocumento);
                                reply = host.EscolherDocumento(command);
                                break;

                            case InputTypeCommand.MostrarCertificado:
                                SyveToHostExtension.log.Info(InputTypeCommand.MostrarCertificado);
                                reply = host.MostrarCertificado(command);
                                break;

                            case InputTypeCommand.EscolherCertificado:
                                SyveToHostExtension.log.Info(InputTypeCommand.EscolherCertificado);
                                reply = host.EscolherCertificado(command);
                                break;

                            case InputTypeCommand.AssinarPDFB64:
                                SyveToHostExtension.log.Info(InputTypeCommand.AssinarPDFB64);
                                reply = host.AssinarPDFB64(command);
                                break;

                            case InputTypeCommand.EscolherDiretorio:
                                SyveToHostExtension.log.Info(InputTypeCommand.EscolherDiretorio);
                                reply = host.EscolherDiretorio(command);
                                break;

                            case InputTypeCommand.SalvarPKCSBACENDiretorio:
                                SyveToHostExtension.log.Info(InputTypeCommand.SalvarPKCSBACENDiretorio);
                                reply = host.SalvarPKCSBACENDiretorio(command);
                                break;

                            case InputTypeCommand.SalvarArquivoDiretorio:
                                SyveToHostExtension.log.Info(InputTypeCommand.SalvarArquivoDiretorio);
                                reply = host.SalvarArquivoDiretorio(command);
                                break;
                            case InputTypeCommand.EscolherDocumentoGrandeAlgoritmo:
                                SyveToHostExtension.log.Info(InputTypeCommand.EscolherDocumentoGrandeAlgoritmo);
                                reply = host.EscolherDocumentoGrandeAlgoritmo(command);
                                break;

                            case InputTypeCommand.ConferirAutenticidade:
                                SyveToHostExtension.log.Info(InputTypeCommand.ConferirAutenticidade);
                                reply = host.ConferirAutenticidade(command);
                                break;

                            case InputTypeCommand.VerVersao:
                                SyveToHostExtension.log.Info(InputTypeCommand.VerVersao);
                                reply = host.VerVersao(command);
                                break;

                            case InputTypeCommand.ListarCertificadosPessoais:
                                SyveToHostExtension.log.Info(InputTypeCommand.ListarCertificadosPessoais);
                                reply = host.ListarCertificadosPessoais(command);
                                break;

                            // Covers names without a case, including the "unknown" placeholder set
                            // after a parse failure. The sender's tabId is echoed.
                            default:
                                reply = getOutputErrortoString(clsOutputError.INVALID_COMMAND.Code, clsOutputError.INVALID_COMMAND.Description, clsOutputError.INVALID_COMMAND.ErrorKey, command.tabId, "error invalid input command", "");
                                SyveToHostExtension.log.Error("comando nao reconhecido = " + command.inputCommand);
                                break;
                        }
                    }
                    catch (EndOfInputStreamException eof)
                    {
                        SyveToHostExtension.log.Error("end of input stream", eof);
                    }
                    catch (Exception ex)
                    {
                        SyveToHostExtension.log.Error("extensao ERRO", ex);
                        reply = getOutputErrortoString(clsOutputError.GENERIC_ERROR.Code, clsOutputError.GENERIC_ERROR.Description, clsOutputError.GENERIC_ERROR.ErrorKey, command.tabId, command.inputCommand, "", "", ex);


                        this.stop.Set();
                    }
                }
                catch (Exception e)
                {
                    SyveToHostExtension.log.Error("extension ERROR", e);


                    this.stop.Set();
                    continue;
                }

                SyveToHostExtension.log.Debug("run(): -- msg retorno = " + reply);
                // 1024 squared is 1,048,576. The limit is compared with string length in
                // characters, not encoded bytes.
                int klen = (int)Math.Pow(1024, 2);
                if (reply.Length <= klen)
                    this.port.Write(reply);
                else
                {
                    SyveToHostExtension.log.Debug("run(): -- msg retorno > 1MB [" + reply.Length + "]");
                    // 2150 characters are left for the JSON wrapper that getPartialPNDEResp puts
                    // around each slice, giving slices of 1,046,426 characters.
                    int blkmsglen = klen - 2150;
                    int ultblkmsglen = reply.Length % blkmsglen;
                    // Example: a 2,500,000-character reply gives 2 full slices with remainder
                    // 407,148, so 3 parts. At exactly 2,092,852 characters the remainder is 0 and
                    // there are 2 parts. Any reply reaching this branch is longer than one slice,
                    // so there are always at least 2 parts.
                    int blkmsgqtde = reply.Length / blkmsglen + (ultblkmsglen == 0 ? 0 : 1);
                    SyveToHostExtension.log.Debug("run(): -- blklen[" + blkmsglen + "] ultbllen[" + ultblkmsglen + "]#BL[" + blkmsgqtde + "]");

                    // Part 1 is always a full slice taken from offset 0.
                    this.port.Write(getPartialPNDEResp(1, blkmsgqtde, reply.Substring(0, blkmsglen), command));
                    SyveToHostExtension.log.Debug("run(): -- enviou bloco 1 de " + blkmsgqtde);
                    int nroBlk = 2;
                    int ini = blkmsglen;
                    // The post-increment compares first and then increments, so the body sends
                    // parts 2 through total minus 1 as nroBlk - 1. With 3 parts it runs once; with
                    // 2 parts it never runs.
                    while (nroBlk++ < blkmsgqtde)
                    {
                        this.port.Write(getPartialPNDEResp(nroBlk - 1, blkmsgqtde, reply.Substring(ini, blkmsglen), command));
                        ini += blkmsglen;
                        SyveToHostExtension.log.Debug("run(): -- enviou bloco " + (nroBlk - 1) + " de " + blkmsgqtde);
                    }
                    // The last part takes everything from ini onward: 407,148 characters in the
                    // 3-part example, or a full slice when the remainder is 0. After the loop
                    // nroBlk - 1 equals the total, so the log line shows the right part number.
                    this.port.Write(getPartialPNDEResp(blkmsgqtde, blkmsgqtde, reply.Substring(ini), command));
                    SyveToHostExtension.log.Debug("run(): -- enviou bloco " + (nroBlk - 1) + " de " + blkmsgqtde + "[" + ultblkmsglen + "]");

                }
            }
            SyveToHostExtension.log.Info("Parando host da extensao");
        }

        /// <summary>
        /// Overload without an exception, so the error's detail stays at the constructor default.
        /// </summary>
        public static Output.OutputParameter getOutputError(long errorCode, string errorMessage, string errorKey, int tabId, string inputCommand, string pnde_response, string pnde_version = "")
        {
            return getOutputError(errorCode, errorMessage, errorKey, tabId, inputCommand, pnde_response, pnde_version, null);
        }

        /// <summary>
        /// Builds the reply object. success is true only when errorCode equals the SUCCESS code. In
        /// that case listErrors stays an empty list; otherwise it holds exactly one error.
        /// </summary>
        public static Output.OutputParameter getOutputError(long errorCode, string errorMessage, string errorKey, int tabId, string inputCommand, string pnde_response, string pnde_version, System.Exception ex)
        {
            Output.OutputParameter param = new Output.OutputParameter();
            if (errorCode != clsOutputError.SUCCESS.Code)
            {
                Output.ErrorParameter outError = new Output.ErrorParameter();
                outError.code = errorCode;
                outError.message = errorMessage;
                outError.messageCode = errorKey;
                if (ex != null)
                {
                    // Without an exception, detail keeps "Unknown error" from the ErrorParameter
                    // default constructor.
                    outError.detail = ex.Message + " - " + ex.StackTrace;
                }

                param.addErrorItem(outError);

                param.success = false;
            }
            else
            {
                param.success = true;
            }


            param.tabCode = tabId;
            param.command = inputCommand;
            param.pnde_response = pnde_response;
            param.pnde_version = pnde_version;
            return param;

        }

        /// <summary>
        /// Indented formatting adds whitespace, and that whitespace counts toward the
        /// 1,048,576-character split limit in Run.
        /// </summary>
        public static string getOutputErrortoString(long errorCode, string errorMessage, string errorKey, int tabId, string inputCommand, string pnde_response, string pnde_version, System.Exception ex)
        {
            Output.OutputParameter param = getOutputError(errorCode, errorMessage, errorKey, tabId, inputCommand, pnde_response, pnde_version, ex);

            return Newtonsoft.Json.JsonConvert.SerializeObject(param, Newtonsoft.Json.Formatting.Indented);
        }

        public static string getOutputErrortoString(long errorCode, string errorMessage, string errorKey, int tabId, string inputCommand, string pnde_response, string pnde_version = "")
        {
            return getOutputErrortoString(errorCode, errorMessage, errorKey, tabId, inputCommand, pnde_response, pnde_version, null);
        }

        /// <summary>
        /// Wraps one slice of an already serialized reply as its own success reply. The slice
        /// travels as a string in pnde_response, so its JSON is escaped again. The command field
        /// carries an XML header with the original command name, this part's SEQ number and the TOT
        /// count; pnde_version is "0". Together these let the parts be ordered and counted.
        /// </summary>
        public static string getPartialPNDEResp(int seq, int tot, string pnde_partial, InputCommand comandoEntrada)
        {
            string SEQResp = "<?xml version='1.0'?><EXTG><COMMAND>" + comandoEntrada.inputCommand + "</COMMAND>";
            SEQResp += "<SEQ>" + seq + "</SEQ><TOT>" + tot + "</TOT>";
            SEQResp += "</EXTG>";
            string resp = getOutputErrortoString(clsOutputError.SUCCESS.Code, clsOutputError.SUCCESS.Description, clsOutputError.SUCCESS.ErrorKey, comandoEntrada.tabId, SEQResp, pnde_partial, "0");
            
            return resp;
        }

    }
}
