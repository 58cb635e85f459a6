/*
 * Process entry point: the first argument is a JSON InputParameters object and the second is a
 * JSON payload passed on unchanged to the command handler. After logging is set up, the command
 * prefix picks the route. "image" commands run synchronously through ImageUtil, and "scan"
 * commands run inside a WinForms message loop on MainForm. Results leave only through Resolve or
 * Reject, which print JSON between <JSON> markers on stdout or stderr and end the process with
 * exit code 0 or -1, so no code after either call runs. Exceptions from Main, from the UI thread
 * and from anywhere else unhandled all end in Reject.
 */
using Newtonsoft.Json;
using nativeapi.model;
using nativeapi.util;
using log4net;
using log4net.Appender;
using log4net.Layout;
using System;
using System.Windows.Forms;
using System.Threading;
using TwainScanning;
using System.Runtime.ExceptionServices;

namespace nativeapi
{
    public class Program
    {
        private static readonly string USAGE = "nativeapi.exe <command> <jsonObject>";
        /// <summary>
        /// Set only for scan commands; Cleanup uses it to decide whether to flush logs and close
        /// the form.
        /// </summary>
        private static MainForm mainForm = null;
        private static readonly ILog log = LogManager.GetLogger("native.Program");

        /// <summary>
        /// HandleProcessCorruptedStateExceptions lets the catch below also see corrupted-state
        /// exceptions, such as access violations raised from native code.
        /// </summary>
        [HandleProcessCorruptedStateExceptions]
        [System.Security.SecurityCritical]
        [STAThread]
        private static void Main(string[] args)
        {
            // Registered before any parsing, so failures at any later point still end as a JSON
            // error.
            AppDomain.CurrentDomain.UnhandledException += CurrentDomain_UnhandledException;
            Application.ThreadException += Application_ThreadException;
            try
            {
                // Reject exits the process, so args[0] and args[1] are read only when exactly two
                // arguments were given.
                if (args.Length != 2)
                {
                    Reject(USAGE);
                }

                String argsJsonString = args[0];
                String jsonObj = args[1];
                InputParameters inputParameters = JsonConvert.DeserializeObject<InputParameters>(argsJsonString);
                // Configured before the first log call so that message reaches the requested
                // appenders.
                InitLogging(inputParameters);
                log.Info("Called native Windows API. command=" + inputParameters.command);
                // The scanning library's license is checked for every command, so a rejected key
                // also stops image commands.
                if (!GlobalConfig.SetLicenseKey("Sample Vendor Inc", "YOUR_TWAINSCANNING_LICENSE_KEY"))
                {
                    Reject("Invalid TwainScanning License Key");
                }
                string command = inputParameters.command;

                // Prefix routing only; for example, "imageRotate" reaches ImageUtil, which then
                // matches the full name.
                if (command.StartsWith("image"))
                {
                    ImageUtil.processCommand(command, jsonObj, Resolve, Reject);
                }
                else if (command.StartsWith("scan"))
                {
                    mainForm = new MainForm();
                    mainForm.SetArgs(command, jsonObj, Resolve, Reject);
                    // Blocks until the form closes or Resolve or Reject exits the process.
                    Application.Run(mainForm);
                }
                else if (command.StartsWith("connector"))
                {
                    // Main then returns normally with exit code 0 and no JSON output.
                    log.Info("Connector commands not implemented, yet");
                }
                else
                {
                    Reject("Unknown command: " + command);
                }
            }
            catch (Exception e)
            {

                log.Error(e.Message, e);
                Reject(e.Message);
            }
        }

        /// <summary>
        /// Receives exceptions thrown on the UI thread while MainForm's message loop runs.
        /// </summary>
        private static void Application_ThreadException(object sender, ThreadExceptionEventArgs e)
        {
            log.Error(e.Exception.Message, e.Exception);
            Reject(e.Exception.Message);
        }

        private static void CurrentDomain_UnhandledException(object sender, UnhandledExceptionEventArgs e)
        {
            Exception exc = (Exception)e.ExceptionObject;
            log.Error(exc.Message, exc);
            Reject(exc.Message);
        }

        /// <summary>
        /// The marker lines let the caller separate the payload from other stdout text, such as
        /// console log output.
        /// </summary>
        private static void Resolve(string jsonObject)
        {
            Console.WriteLine("<JSON>");
            Console.WriteLine(jsonObject);
            Console.WriteLine("</JSON>");
            Cleanup();
            Environment.Exit(0);
        }

        private static void Reject(string errorMessage)
        {
            ErrorResponse errorResponse = new ErrorResponse
            {
                Message = errorMessage
            };
            string output = JsonConvert.SerializeObject(errorResponse);
            Console.Error.WriteLine("<JSON>");
            Console.Error.WriteLine(output);
            Console.Error.WriteLine("</JSON>");
            Cleanup();
            Environment.Exit(-1);
        }

        /// <summary>
        /// Acts only when a scan form exists, and flushes logs before Environment.Exit ends the
        /// process.
        /// </summary>
        private static void Cleanup()
        {
            if (mainForm != null)
            {
                FlushLog();
                mainForm.Close();
                mainForm = null;
            }
        }

        /// <summary>
        /// Configures log4net in code. Each layout and appender needs ActivateOptions after its
        /// properties are set before it is attached to the root logger.
        /// </summary>
        private static void InitLogging(InputParameters inputParameters)
        {
            String conversionPattern = "%date{yyyy-MM-ddTHH:mm:ss.fff} %-5level [%logger] (%thread) %message%newline";
            var hierarchy = (log4net.Repository.Hierarchy.Hierarchy)LogManager.GetRepository();
            var rootLogger = hierarchy.Root;
            if (StringUtil.hasText(inputParameters.logFile))
            {
                FileAppender appender = new FileAppender()
                {
                    Name = "FileAppender",
                    File = inputParameters.logFile,
                    AppendToFile = true,
                    ImmediateFlush = true,
                    LockingModel = new FileAppender.MinimalLock()
                };
                PatternLayout patternLayout = new PatternLayout
                {
                    ConversionPattern = conversionPattern
                };
                patternLayout.ActivateOptions();
                appender.Layout = patternLayout;
                appender.ActivateOptions();
                rootLogger.AddAppender(appender);
            }
            if (inputParameters.logToConsole)
            {
                ConsoleAppender appender = new ConsoleAppender()
                {
                    Name = "ConsoleAppender"
                };

                PatternLayout patternLayout = new PatternLayout
                {
                    ConversionPattern = conversionPattern
                };
                patternLayout.ActivateOptions();
                appender.Layout = patternLayout;
                appender.ActivateOptions();
                rootLogger.AddAppender(appender);
            }
            rootLogger.Level = inputParameters.logDebug ? log4net.Core.Level.Debug : log4net.Core.Level.Info;
            // Marks the repository as configured and notifies listeners, which tells log4net the
            // setup is complete.
            rootLogger.Repository.Configured = true;
            hierarchy.RaiseConfigurationChanged(EventArgs.Empty);
            
        }

        /// <summary>
        /// Only buffering appenders hold pending events; the file and console appenders added above
        /// write directly and are skipped.
        /// </summary>
        public static void FlushLog()
        {
            foreach (IAppender appender in LogManager.GetRepository().GetAppenders())
            {
                var buffered = appender as BufferingAppenderSkeleton;
                if (buffered != null)
                {
                    buffered.Flush();
                }

            }
        }
    }

}
