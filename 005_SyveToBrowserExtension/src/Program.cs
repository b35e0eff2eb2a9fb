/*
 * Entry point that sets up logging, records the executable's product version and path, then hands
 * control to SyveToHostExtension.Run until its loop ends. Any exception escaping Run is logged.
 * The process exits with code 0 in every case.
 */
using System;
using System.Diagnostics;
using Chrome4Net.NativeMessaging;

namespace SyveTo.Browser.Extension
{
    class Program
    {

        private static log4net.ILog log = log4net.LogManager.GetLogger(typeof(Program));


        [STAThread]
        static int Main(string[] args)
        {

            try
            {
                // Must run before any logger call, or log output is not configured.
                log4net.Config.XmlConfigurator.Configure();

                string exeInstall = System.Reflection.Assembly.GetEntryAssembly().Location;
                FileVersionInfo v = FileVersionInfo.GetVersionInfo(exeInstall);
                string versao = v.ProductVersion;

                log.Info("SyveTo Copyright © - Extensão para Browsers - versao = " + versao + " - caminho = " + exeInstall);
                log.Info("");
                log.Info("");
                log.Info("");

                SyveToHostExtension presencial = new SyveToHostExtension();

                // Blocks for the whole session; the host loop returns only after its stop event is
                // set.
                presencial.Run();
            }
            catch (Exception e)
            {
                // Exceptions are logged here rather than rethrown, so a crash and a normal stop
                // both return 0.
                log.Error("SyveTo extensao ERRO", e);
            }
            log.Info("SyveTo extensao parada");
            return 0;
        }
    }
}
