/*
 * Turns each command received from the browser extension into one call on a new
 * QSDEClienteLibLib.clsExecuta object, and returns the outcome as a reply string built by
 * SyveToHostExtension.getOutputErrortoString. The public methods share one path. Some first check
 * that the command carries a parameter block. Each then creates clsExecuta, and most call
 * VerVersao so the library version rides along in the reply. The operation itself runs with fields
 * taken from inputCommandParameter. A result inside the try block becomes a SUCCESS reply, and an
 * exception thrown there is logged through the shared log4net logger and turned into a
 * GENERIC_ERROR reply instead of propagating. The class keeps no per-instance state, so its
 * methods can be called in any order and each call stands alone.
 */
using System;
using log4net;
using SyveTo.Browser.Extension.common;

namespace SyveTo.Browser.Extension
{
    /// <summary>
    /// Its only field is the static logger. Every reply it builds echoes the command's tabId and
    /// inputCommand back, which lets the caller pair each reply with the request that produced it.
    /// </summary>
    public class clsHostExtension
    {
        /// <summary>
        /// A single logger, shared by all instances and named after this type. Each catch block
        /// below writes the exception message and stack trace to it at Error level.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(typeof(clsHostExtension));

        /// <summary>
        /// Signs through clsExecuta.AssinarICP and forwards ten fields of inputCommandParameter
        /// positionally, so their order here must match that method's parameter list exactly. The
        /// reply carries the signing result as its value and the library version in the version
        /// slot.
        /// </summary>
        public string AssinarICP(Input.InputCommand comandoEntrada)
        {
            string ret = "";
            // These defaults are what error replies carry. valorRetornado stays "" when the
            // operation throws before assigning it. versao stays "0" when VerVersao itself throws,
            // and a parameter failure sends "" rather than "0".
            string valorRetornado = "";
            string versao = "0";
            if (comandoEntrada == null)
            {
                log.Error("erro AssinarICP comandoEntrada NULO");                                                
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.PARAMETERS_ERROR.Code, clsOutputError.PARAMETERS_ERROR.Description, clsOutputError.PARAMETERS_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");                
                return ret;
            }

            // A command without a parameter block is refused before any clsExecuta object exists.
            // The reply is PARAMETERS_ERROR with an empty value and an empty version string.
            if (comandoEntrada.inputCommandParameter == null)
            {
                log.Error("erro AssinarICP comandoEntrada.inputCommandParameter NULO");
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.PARAMETERS_ERROR.Code, clsOutputError.PARAMETERS_ERROR.Description, clsOutputError.PARAMETERS_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");                                
                return ret;
            }
            
            // Everything from creating clsExecuta onward sits inside the try, so a failure to
            // construct the object also ends as a GENERIC_ERROR reply rather than an exception for
            // the caller.
            try
            {
                // A fresh clsExecuta is built on every call; no instance is kept or reused between
                // commands.
                QSDEClienteLibLib.clsExecuta qse = new QSDEClienteLibLib.clsExecuta();                
                // VerVersao runs before the operation. If signing then throws, the error reply
                // still reports the version that was read; if VerVersao itself throws, the reply
                // keeps the default "0".
                versao = qse.VerVersao();
                valorRetornado = qse.AssinarICP(comandoEntrada.inputCommandParameter.TextoDocumento, comandoEntrada.inputCommandParameter.Docto_Hash, comandoEntrada.inputCommandParameter.DataHoraServer, comandoEntrada.inputCommandParameter.Gravar_Docto, comandoEntrada.inputCommandParameter.Tolerancia, comandoEntrada.inputCommandParameter.Ass_Assinatura, comandoEntrada.inputCommandParameter.CaminhoDocumento, comandoEntrada.inputCommandParameter.Declaracao_Intencao, comandoEntrada.inputCommandParameter.IDcertificado, comandoEntrada.inputCommandParameter.CAdES);
                // The SUCCESS reply carries the operation's return string unchanged as its value,
                // plus the version read just above.
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.SUCCESS.Code, clsOutputError.SUCCESS.Description, clsOutputError.SUCCESS.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, versao);
            }
            catch (Exception e)
            {
                // Message and stack trace are concatenated into one log line.
                log.Error("erro AssinarICP = " + e.Message + " - " + e.StackTrace);
                // valorRetornado is normally still "" here because the assignment above never
                // completed. It holds a real result only when building the success reply was what
                // threw. The caught exception is passed as an extra argument.
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.GENERIC_ERROR.Code, clsOutputError.GENERIC_ERROR.Description, clsOutputError.GENERIC_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, versao, e);                
            }

            return ret;
        }

        /// <summary>
        /// Works like AssinarICP, including the version handling, but forwards only Docto_Hash,
        /// Declaracao_Intencao, IDcertificado and CAdES. Those are four of the ten fields
        /// AssinarICP uses.
        /// </summary>
        public string AssinarHashICP(Input.InputCommand comandoEntrada)
        {
            string ret = "";
            string valorRetornado = "";            
            string versao = "0";
            if (comandoEntrada == null)
            {
                log.Error("erro AssinarHashICP comandoEntrada NULO");                                                
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.PARAMETERS_ERROR.Code, clsOutputError.PARAMETERS_ERROR.Description, clsOutputError.PARAMETERS_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");
                return ret;
            }

            // As in AssinarICP, a missing parameter block yields PARAMETERS_ERROR with "" as both
            // value and version, and no library call is made.
            if (comandoEntrada.inputCommandParameter == null)
            {
                log.Error("erro AssinarHashICP comandoEntrada.inputCommandParameter NULO");
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.PARAMETERS_ERROR.Code, clsOutputError.PARAMETERS_ERROR.Description, clsOutputError.PARAMETERS_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");                
                return ret;
            }

            try
            {
                QSDEClienteLibLib.clsExecuta qse = new QSDEClienteLibLib.clsExecuta();                
                // Read first so the version appears in the reply whether or not AssinarHashICP
                // succeeds.
                versao = qse.VerVersao();
                // The four fields are passed positionally; swapping any two would hand the library
                // the wrong values without a compile error if their types match.
                valorRetornado = qse.AssinarHashICP(comandoEntrada.inputCommandParameter.Docto_Hash, comandoEntrada.inputCommandParameter.Declaracao_Intencao, comandoEntrada.inputCommandParameter.IDcertificado, comandoEntrada.inputCommandParameter.CAdES);
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.SUCCESS.Code, clsOutputError.SUCCESS.Description, clsOutputError.SUCCESS.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, versao);
            }
            catch (Exception e)
            {
                log.Error("erro AssinarHashICP = " + e.Message + " - " + e.StackTrace);
                // The version is whatever VerVersao returned, or "0" if that call was what failed.
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.GENERIC_ERROR.Code, clsOutputError.GENERIC_ERROR.Description, clsOutputError.GENERIC_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, versao, e);                
            }

            return ret;
        }

        /// <summary>
        /// Passes only CaminhoPKCS7 to clsExecuta.ConferirPKCS7 and returns its result string
        /// together with the library version.
        /// </summary>
        public string ConferirPKCS7(Input.InputCommand comandoEntrada)
        {
            string ret = "";
            string valorRetornado = "";
            string versao = "0";
            if (comandoEntrada == null)
            {
                log.Error("erro ConferirPKCS7 comandoEntrada NULO");                                                
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.PARAMETERS_ERROR.Code, clsOutputError.PARAMETERS_ERROR.Description, clsOutputError.PARAMETERS_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");                
                return ret;
            }

            // The parameter block must exist, even though only one of its fields is read below.
            if (comandoEntrada.inputCommandParameter == null)
            {
                log.Error("erro ConferirPKCS7 comandoEntrada.inputCommandParameter NULO");
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.PARAMETERS_ERROR.Code, clsOutputError.PARAMETERS_ERROR.Description, clsOutputError.PARAMETERS_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");                
                return ret;
            }

            try
            {
                QSDEClienteLibLib.clsExecuta qse = new QSDEClienteLibLib.clsExecuta();                
                // Same ordering as the signing methods: the version is fetched before the check so
                // an error reply can still report it.
                versao = qse.VerVersao();
                valorRetornado = qse.ConferirPKCS7(comandoEntrada.inputCommandParameter.CaminhoPKCS7);
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.SUCCESS.Code, clsOutputError.SUCCESS.Description, clsOutputError.SUCCESS.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, versao);
            }
            catch (Exception e)
            {
                log.Error("erro ConferirPKCS7 = " + e.Message + " - " + e.StackTrace);
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.GENERIC_ERROR.Code, clsOutputError.GENERIC_ERROR.Description, clsOutputError.GENERIC_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, versao, e);                
            }

            return ret;
        }

        /// <summary>
        /// Reads no field from inputCommandParameter and makes no parameter check. comandoEntrada
        /// is used only to echo tabId and inputCommand in the reply.
        /// </summary>
        public string EscolherArquivo(Input.InputCommand comandoEntrada)
        {
            string ret = "";            
            string valorRetornado = "";
            try
            {
                QSDEClienteLibLib.clsExecuta qse = new QSDEClienteLibLib.clsExecuta();                                
                // The chosen value comes back from clsExecuta as a string and is passed through
                // unchanged.
                valorRetornado = qse.EscolherArquivo();
                // No VerVersao call is made here, so the version slot is "" on success.
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.SUCCESS.Code, clsOutputError.SUCCESS.Description, clsOutputError.SUCCESS.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");
            }
            catch (Exception e)
            {
                log.Error("erro EscolherArquivo = " + e.Message + " - " + e.StackTrace);
                // Also "" on failure, unlike the signing methods, which default to "0" before
                // fetching a version.
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.GENERIC_ERROR.Code, clsOutputError.GENERIC_ERROR.Description, clsOutputError.GENERIC_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "", e);                
            }

            return ret;
        }

        /// <summary>
        /// Forwards only Conteudo; the certificate is not passed, which separates this from
        /// AssinarString below. The reply carries the library version.
        /// </summary>
        public string AssinarStringLogin(Input.InputCommand comandoEntrada)
        {
            string ret = "";
            string valorRetornado = "";
            string versao = "0";
            if (comandoEntrada == null)
            {
                log.Error("erro AssinarStringLogin comandoEntrada NULO");                                                
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.PARAMETERS_ERROR.Code, clsOutputError.PARAMETERS_ERROR.Description, clsOutputError.PARAMETERS_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");                
                return ret;
            }

            // A missing parameter block stops the call here because Conteudo would otherwise be
            // read from null.
            if (comandoEntrada.inputCommandParameter == null)
            {
                log.Error("erro AssinarStringLogin comandoEntrada.inputCommandParameter NULO");
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.PARAMETERS_ERROR.Code, clsOutputError.PARAMETERS_ERROR.Description, clsOutputError.PARAMETERS_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");
                return ret;
            }

            try
            {
                QSDEClienteLibLib.clsExecuta qse = new QSDEClienteLibLib.clsExecuta();                
                // Fetched before signing so the version still reaches an error reply if
                // AssinarStringLogin throws.
                versao = qse.VerVersao();
                valorRetornado = qse.AssinarStringLogin(comandoEntrada.inputCommandParameter.Conteudo);
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.SUCCESS.Code, clsOutputError.SUCCESS.Description, clsOutputError.SUCCESS.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, versao);
            }
            catch (Exception e)
            {
                log.Error("erro AssinarStringLogin = " + e.Message + " - " + e.StackTrace);
                // Carries the fetched version, or "0" when VerVersao was the call that threw.
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.GENERIC_ERROR.Code, clsOutputError.GENERIC_ERROR.Description, clsOutputError.GENERIC_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, versao, e);                
            }

            return ret;
        }

        /// <summary>
        /// Same flow as AssinarStringLogin, but passes Certificado as a second argument, so the
        /// caller picks which certificate signs Conteudo.
        /// </summary>
        public string AssinarString(Input.InputCommand comandoEntrada)
        {
            string ret = "";
            string valorRetornado = "";
            string versao = "0";
            if (comandoEntrada == null)
            {
                log.Error("erro AssinarStringLogin comandoEntrada NULO");                                                
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.PARAMETERS_ERROR.Code, clsOutputError.PARAMETERS_ERROR.Description, clsOutputError.PARAMETERS_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");                
                return ret;
            }

            // Both Conteudo and Certificado come from this block, so it must be present before the
            // try.
            if (comandoEntrada.inputCommandParameter == null)
            {
                log.Error("erro AssinarStringLogin comandoEntrada.inputCommandParameter NULO");
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.PARAMETERS_ERROR.Code, clsOutputError.PARAMETERS_ERROR.Description, clsOutputError.PARAMETERS_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");
                return ret;
            }

            try
            {
                QSDEClienteLibLib.clsExecuta qse = new QSDEClienteLibLib.clsExecuta();                
                versao = qse.VerVersao();
                // Conteudo and Certificado are passed positionally, in that order.
                valorRetornado = qse.AssinarString(comandoEntrada.inputCommandParameter.Conteudo, comandoEntrada.inputCommandParameter.Certificado);
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.SUCCESS.Code, clsOutputError.SUCCESS.Description, clsOutputError.SUCCESS.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, versao);
            }
            catch (Exception e)
            {
                log.Error("erro AssinarString = " + e.Message + " - " + e.StackTrace);
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.GENERIC_ERROR.Code, clsOutputError.GENERIC_ERROR.Description, clsOutputError.GENERIC_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, versao, e);                
            }

            return ret;
        }

        /// <summary>
        /// Requires a parameter block but reads only CaminhoDocumento. It never calls VerVersao, so
        /// every reply this method builds has "" in the version slot.
        /// </summary>
        public string EscolherDocumento(Input.InputCommand comandoEntrada)
        {
            string ret = "";
            string valorRetornado = "";
            if (comandoEntrada == null)
            {
                log.Error("erro EscolherDocumento comandoEntrada NULO");                
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.PARAMETERS_ERROR.Code, clsOutputError.PARAMETERS_ERROR.Description, clsOutputError.PARAMETERS_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");                
                return ret;
            }

            // Without this check, reading CaminhoDocumento below would throw inside the try and
            // surface as GENERIC_ERROR instead of PARAMETERS_ERROR.
            if (comandoEntrada.inputCommandParameter == null)
            {
                log.Error("erro EscolherDocumento comandoEntrada.inputCommandParameter NULO");
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.PARAMETERS_ERROR.Code, clsOutputError.PARAMETERS_ERROR.Description, clsOutputError.PARAMETERS_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");                
                return ret;
            }

            try
            {
                QSDEClienteLibLib.clsExecuta qse = new QSDEClienteLibLib.clsExecuta();                
                // The path is forwarded as received; no existence or format check is made on it
                // here.
                valorRetornado = qse.EscolherDocumento(comandoEntrada.inputCommandParameter.CaminhoDocumento);
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.SUCCESS.Code, clsOutputError.SUCCESS.Description, clsOutputError.SUCCESS.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");
            }
            catch (Exception e)
            {
                log.Error("erro EscolherDocumento = " + e.Message + " - " + e.StackTrace);
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.GENERIC_ERROR.Code, clsOutputError.GENERIC_ERROR.Description, clsOutputError.GENERIC_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "", e);                
            }
                        
            return ret;
        }

        /// <summary>
        /// Forwards Certificado alone to clsExecuta.MostrarCertificado and returns its result with
        /// the library version.
        /// </summary>
        public string MostrarCertificado(Input.InputCommand comandoEntrada)
        {
            string ret = "";
            string valorRetornado = "";
            string versao = "0";
            if (comandoEntrada == null)
            {
                log.Error("erro MostrarCertificado comandoEntrada NULO");
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.PARAMETERS_ERROR.Code, clsOutputError.PARAMETERS_ERROR.Description, clsOutputError.PARAMETERS_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");                
                return ret;
            }

            // Refused with PARAMETERS_ERROR and an empty version, because Certificado lives in
            // this block.
            if (comandoEntrada.inputCommandParameter == null)
            {
                log.Error("erro MostrarCertificado comandoEntrada.inputCommandParameter NULO");
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.PARAMETERS_ERROR.Code, clsOutputError.PARAMETERS_ERROR.Description, clsOutputError.PARAMETERS_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");
                return ret;
            }

            try
            {
                QSDEClienteLibLib.clsExecuta qse = new QSDEClienteLibLib.clsExecuta();                
                versao = qse.VerVersao();
                // Whatever MostrarCertificado returns, including an empty string, is reported as
                // SUCCESS; only an exception produces GENERIC_ERROR.
                valorRetornado = qse.MostrarCertificado(comandoEntrada.inputCommandParameter.Certificado);
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.SUCCESS.Code, clsOutputError.SUCCESS.Description, clsOutputError.SUCCESS.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, versao);
            }
            catch (Exception e)
            {
                log.Error("erro MostrarCertificado = " + e.Message + " - " + e.StackTrace);
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.GENERIC_ERROR.Code, clsOutputError.GENERIC_ERROR.Description, clsOutputError.GENERIC_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, versao, e);                
            }

            return ret;
        }

        /// <summary>
        /// Needs no parameters. It calls VerVersao, then EscolherCertificado with no arguments, and
        /// returns the chosen value with the version.
        /// </summary>
        public string EscolherCertificado(Input.InputCommand comandoEntrada)
        {
            string ret = "";
            string valorRetornado = "";
            string versao = "0";
            try
            {
                QSDEClienteLibLib.clsExecuta qse = new QSDEClienteLibLib.clsExecuta();                
                // If this throws, EscolherCertificado is never reached and the error reply carries
                // versao "0".
                versao = qse.VerVersao();
                valorRetornado = qse.EscolherCertificado();
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.SUCCESS.Code, clsOutputError.SUCCESS.Description, clsOutputError.SUCCESS.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, versao);
            }
            catch (Exception e)
            {
                log.Error("erro EscolherCertificado = " + e.Message + " - " + e.StackTrace);
                // Once VerVersao has succeeded, a failure in EscolherCertificado still reports the
                // real version here.
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.GENERIC_ERROR.Code, clsOutputError.GENERIC_ERROR.Description, clsOutputError.GENERIC_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, versao, e);                
            }

            return ret;
        }

        /// <summary>
        /// Forwards ArquivoPDFEntradaB64, Descricao and IDcertificado and returns the library's
        /// result with its version. The input document travels inside the command itself, not as a
        /// file path.
        /// </summary>
        public string AssinarPDFB64(Input.InputCommand comandoEntrada)
        {
            string ret = "";
            string valorRetornado = "";
            string versao = "0";
            if (comandoEntrada == null)
            {
                log.Error("erro AssinarPDFB64 comandoEntrada NULO");                                                
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.PARAMETERS_ERROR.Code, clsOutputError.PARAMETERS_ERROR.Description, clsOutputError.PARAMETERS_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");                
                return ret;
            }

            // All three forwarded fields come from this block, so its absence ends the call with
            // PARAMETERS_ERROR before clsExecuta is created.
            if (comandoEntrada.inputCommandParameter == null)
            {
                log.Error("erro AssinarPDFB64 comandoEntrada.inputCommandParameter NULO");
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.PARAMETERS_ERROR.Code, clsOutputError.PARAMETERS_ERROR.Description, clsOutputError.PARAMETERS_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");
                return ret;
            }            
            try
            {
                QSDEClienteLibLib.clsExecuta qse = new QSDEClienteLibLib.clsExecuta();                
                versao = qse.VerVersao();
                // The three fields are passed positionally in this order, and the returned string
                // becomes the reply value without change.
                valorRetornado = qse.AssinarPDFB64(comandoEntrada.inputCommandParameter.ArquivoPDFEntradaB64, comandoEntrada.inputCommandParameter.Descricao, comandoEntrada.inputCommandParameter.IDcertificado);
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.SUCCESS.Code, clsOutputError.SUCCESS.Description, clsOutputError.SUCCESS.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, versao);
            }
            catch (Exception e)
            {
                log.Error("erro AssinarPDFB64 = " + e.Message + " - " + e.StackTrace);
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.GENERIC_ERROR.Code, clsOutputError.GENERIC_ERROR.Description, clsOutputError.GENERIC_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, versao, e);                
            }

            return ret;
        }

        /// <summary>
        /// Needs no parameters and no version. It returns clsExecuta.EscolherDiretorio's string
        /// with "" in the version slot on both paths.
        /// </summary>
        public string EscolherDiretorio(Input.InputCommand comandoEntrada)
        {
            string ret = "";
            string valorRetornado = "";
            try
            {
                QSDEClienteLibLib.clsExecuta qse = new QSDEClienteLibLib.clsExecuta();
                // The returned string is passed through without checks, so an empty result is
                // still reported as SUCCESS.
                valorRetornado = qse.EscolherDiretorio();
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.SUCCESS.Code, clsOutputError.SUCCESS.Description, clsOutputError.SUCCESS.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");
            }
            catch (Exception e)
            {
                log.Error("erro EscolherDiretorio = " + e.Message + " - " + e.StackTrace);
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.GENERIC_ERROR.Code, clsOutputError.GENERIC_ERROR.Description, clsOutputError.GENERIC_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "", e);                
            }

            return ret;
        }

        /// <summary>
        /// Forwards CaminhoPKCS, ConferirPKCS7 and SubstituirTodos. ConferirPKCS7 here is a field
        /// of the parameter block, not the method of the same name in this class. No version is
        /// fetched, so replies carry "".
        /// </summary>
        public string SalvarPKCSBACENDiretorio(Input.InputCommand comandoEntrada)
        {
            string ret = "";
            string valorRetornado = "";
            if (comandoEntrada == null)
            {
                log.Error("erro SalvarPKCSBACENDiretorio comandoEntrada NULO");                                                
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.PARAMETERS_ERROR.Code, clsOutputError.PARAMETERS_ERROR.Description, clsOutputError.PARAMETERS_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");
                return ret;
            }

            // All three forwarded fields live in this block, so it must be present.
            if (comandoEntrada.inputCommandParameter == null)
            {
                log.Error("erro SalvarPKCSBACENDiretorio comandoEntrada.inputCommandParameter NULO");
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.PARAMETERS_ERROR.Code, clsOutputError.PARAMETERS_ERROR.Description, clsOutputError.PARAMETERS_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");
                return ret;
            }            
            try
            {
                QSDEClienteLibLib.clsExecuta qse = new QSDEClienteLibLib.clsExecuta();                
                // The three values are forwarded positionally; their handling is left entirely to
                // clsExecuta.
                valorRetornado = qse.SalvarPKCSBACENDiretorio(comandoEntrada.inputCommandParameter.CaminhoPKCS, comandoEntrada.inputCommandParameter.ConferirPKCS7, comandoEntrada.inputCommandParameter.SubstituirTodos);
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.SUCCESS.Code, clsOutputError.SUCCESS.Description, clsOutputError.SUCCESS.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");
            }
            catch (Exception e)
            {
                log.Error("erro SalvarPKCSBACENDiretorio = " + e.Message + " - " + e.StackTrace);
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.GENERIC_ERROR.Code, clsOutputError.GENERIC_ERROR.Description, clsOutputError.GENERIC_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "", e);                
            }

            return ret;
        }

        /// <summary>
        /// Forwards Caminho, Conteudo and SubstituirTodos. SubstituirTodos is the same
        /// parameter-block field SalvarPKCSBACENDiretorio reads, so one parameter shape serves both
        /// commands.
        /// </summary>
        public string SalvarArquivoDiretorio(Input.InputCommand comandoEntrada)
        {
            string ret = "";
            string valorRetornado = "";
            if (comandoEntrada == null)
            {
                log.Error("erro SalvarArquivoDiretorio comandoEntrada NULO");                                                
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.PARAMETERS_ERROR.Code, clsOutputError.PARAMETERS_ERROR.Description, clsOutputError.PARAMETERS_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");
                return ret;
            }

            // A missing block gives PARAMETERS_ERROR before any file operation is attempted
            // through clsExecuta.
            if (comandoEntrada.inputCommandParameter == null)
            {
                log.Error("erro SalvarArquivoDiretorio comandoEntrada.inputCommandParameter NULO");
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.PARAMETERS_ERROR.Code, clsOutputError.PARAMETERS_ERROR.Description, clsOutputError.PARAMETERS_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");
                return ret;
            }            
            try
            {
                QSDEClienteLibLib.clsExecuta qse = new QSDEClienteLibLib.clsExecuta();                
                // Caminho and Conteudo reach the library as received. Any failure it raises, such
                // as an I/O exception, becomes GENERIC_ERROR with an empty value.
                valorRetornado = qse.SalvarArquivoDiretorio(comandoEntrada.inputCommandParameter.Caminho, comandoEntrada.inputCommandParameter.Conteudo, comandoEntrada.inputCommandParameter.SubstituirTodos);
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.SUCCESS.Code, clsOutputError.SUCCESS.Description, clsOutputError.SUCCESS.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");
            }
            catch (Exception e)
            {
                log.Error("erro SalvarArquivoDiretorio = " + e.Message + " - " + e.StackTrace);
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.GENERIC_ERROR.Code, clsOutputError.GENERIC_ERROR.Description, clsOutputError.GENERIC_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "", e);                
            }

            return ret;
        }

        /// <summary>
        /// Forwards CaminhoDocumento, Algoritmo and TamBufferLeitura, with "" as the version on
        /// every path.
        /// </summary>
        public string EscolherDocumentoGrandeAlgoritmo(Input.InputCommand comandoEntrada)
        {
            string ret = "";
            string valorRetornado = "";
            if (comandoEntrada == null)
            {
                log.Error("erro EscolherDocumentoGrandeAlgoritmo comandoEntrada NULO");                                                
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.PARAMETERS_ERROR.Code, clsOutputError.PARAMETERS_ERROR.Description, clsOutputError.PARAMETERS_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");
                return ret;
            }

            if (comandoEntrada.inputCommandParameter == null)
            {
                log.Error("erro EscolherDocumentoGrandeAlgoritmo comandoEntrada.inputCommandParameter NULO");
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.PARAMETERS_ERROR.Code, clsOutputError.PARAMETERS_ERROR.Description, clsOutputError.PARAMETERS_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");
                return ret;
            }            
            // No check is applied to Algoritmo or TamBufferLeitura before the call; any exception
            // clsExecuta raises over their values ends as GENERIC_ERROR below.
            try
            {
                QSDEClienteLibLib.clsExecuta qse = new QSDEClienteLibLib.clsExecuta();                
                // The three fields are passed positionally in this order.
                valorRetornado = qse.EscolherDocumentoGrandeAlgoritmo(comandoEntrada.inputCommandParameter.CaminhoDocumento, comandoEntrada.inputCommandParameter.Algoritmo, comandoEntrada.inputCommandParameter.TamBufferLeitura);
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.SUCCESS.Code, clsOutputError.SUCCESS.Description, clsOutputError.SUCCESS.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");
            }
            catch (Exception e)
            {
                log.Error("erro EscolherDocumentoGrandeAlgoritmo = " + e.Message + " - " + e.StackTrace);
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.GENERIC_ERROR.Code, clsOutputError.GENERIC_ERROR.Description, clsOutputError.GENERIC_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "", e);                
            }

            return ret;
        }

        /// <summary>
        /// Forwards CaminhoDOCoriginal and CaminhoESELO, in that order, to
        /// clsExecuta.ConferirAutenticidade, and returns its result with "" as the version.
        /// </summary>
        public string ConferirAutenticidade(Input.InputCommand comandoEntrada)
        {
            string ret = "";
            string valorRetornado = "";
            if (comandoEntrada == null)
            {
                log.Error("erro ConferirAutenticidade comandoEntrada NULO");                                                
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.PARAMETERS_ERROR.Code, clsOutputError.PARAMETERS_ERROR.Description, clsOutputError.PARAMETERS_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");
                return ret;
            }

            // Both paths come from this block, so it must be present before the call.
            if (comandoEntrada.inputCommandParameter == null)
            {
                log.Error("erro ConferirAutenticidade comandoEntrada.inputCommandParameter NULO");
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.PARAMETERS_ERROR.Code, clsOutputError.PARAMETERS_ERROR.Description, clsOutputError.PARAMETERS_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");
                return ret;
            }            
            try
            {
                QSDEClienteLibLib.clsExecuta qse = new QSDEClienteLibLib.clsExecuta();
                // Swapping the two path arguments would compile without error whenever their types
                // match, so the order matters.
                valorRetornado = qse.ConferirAutenticidade(comandoEntrada.inputCommandParameter.CaminhoDOCoriginal, comandoEntrada.inputCommandParameter.CaminhoESELO);
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.SUCCESS.Code, clsOutputError.SUCCESS.Description, clsOutputError.SUCCESS.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");
            }
            catch (Exception e)
            {
                log.Error("erro ConferirAutenticidade = " + e.Message + " - " + e.StackTrace);
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.GENERIC_ERROR.Code, clsOutputError.GENERIC_ERROR.Description, clsOutputError.GENERIC_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "", e);                
            }

            return ret;
        }

        /// <summary>
        /// Reports the library version as the reply value rather than in the version slot, which is
        /// "" on both success and failure.
        /// </summary>
        public string VerVersao(Input.InputCommand comandoEntrada)
        {
            string ret = "";
            string valorRetornado = "";
            try
            {
                QSDEClienteLibLib.clsExecuta qse = new QSDEClienteLibLib.clsExecuta();                
                // The only call on clsExecuta here; its result is the whole payload of this
                // command.
                valorRetornado = qse.VerVersao();
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.SUCCESS.Code, clsOutputError.SUCCESS.Description, clsOutputError.SUCCESS.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "");
            }
            catch (Exception e)
            {
                log.Error("erro VerVersao = " + e.Message + " - " + e.StackTrace);
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.GENERIC_ERROR.Code, clsOutputError.GENERIC_ERROR.Description, clsOutputError.GENERIC_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, "" , e);                
            }
            return ret;
        }

        /// <summary>
        /// Needs no parameters. It returns clsExecuta.ListarCertificadosPessoais's string as the
        /// value and the library version in the version slot.
        /// </summary>
        public string ListarCertificadosPessoais(Input.InputCommand comandoEntrada)
        {
            string ret = "";
            string valorRetornado = "";
            string versao = "0";
            try
            {
                QSDEClienteLibLib.clsExecuta qse = new QSDEClienteLibLib.clsExecuta();
                // Fetched first, so a failure in the listing call below still reports the real
                // version, while a failure here leaves "0".
                versao = qse.VerVersao();
                valorRetornado = qse.ListarCertificadosPessoais();
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.SUCCESS.Code, clsOutputError.SUCCESS.Description, clsOutputError.SUCCESS.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, versao);
            }
            catch (Exception e)
            {
                log.Error("erro ListarCertificadosPessoais = " + e.Message + " - " + e.StackTrace);
                // valorRetornado is normally "" here because the listing call never returned; it
                // holds the list only when building the success reply was what threw.
                ret = SyveToHostExtension.getOutputErrortoString(clsOutputError.GENERIC_ERROR.Code, clsOutputError.GENERIC_ERROR.Description, clsOutputError.GENERIC_ERROR.ErrorKey, comandoEntrada.tabId, comandoEntrada.inputCommand, valorRetornado, versao, e);                
            }
            return ret;
        }
    }
}
