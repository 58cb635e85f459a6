/*
 * Closes an Office document through subclass-supplied hooks, and hands the work to a new process
 * when the application reports itself busy. CloseDocument tries once and, on a busy exception,
 * relaunches the executing assembly with a retryclose action carrying the same application and
 * identifier. RetryCloseDocument repeats the attempt until a hook reports success or the attempts
 * run out.
 */
using OfficeCommand.Exceptions;
using System;
using System.Diagnostics;
using System.Reflection;
using System.Threading;

namespace OfficeCommand.Commands
{
    internal abstract class BaseOfficeAppCommand
    {
        public abstract OfficeApplicationEnum Application { get; }

        protected abstract bool CloseActiveDocument();

        protected abstract bool CloseTargetDocument(String documentIdentifier);

        public void CloseDocument(String documentIdentifier)
        {
            try
            {
                // The boolean result is ignored here; only the busy exception leads to a relaunch,
                // and any other exception reaches the caller.
                CloseTargetDocument(documentIdentifier);
            }
            catch (OfficeApplicationBusyException e)
            {
                LogFiles.Log.LogException(e);
                
                String fileName = Assembly.GetExecutingAssembly().Location;
                var cArgs = new CommandArgs
                {
                    Action = "retryclose",
                    Application = this.Application,
                    DocumentIdentifier = documentIdentifier
                };
                LogFiles.Log.LogInfo($"{this.Application} is currently busy. Restarting command \"{fileName}\" with arguments: {cArgs}");

                // The new process is not awaited, so the close finishes later, outside this call.
                Process.Start(new ProcessStartInfo
                {
                    FileName = fileName,
                    Arguments = cArgs.ToString(),
                    UseShellExecute = true
                });
            }
        }

        public void RetryCloseDocument(String documentIdentifier, int retries)
        {
            LogFiles.Log.LogInfo($"Beginning retry close on document identifier: \"{documentIdentifier}\"");

            // Makes retries + 1 attempts, so retries 2 gives 3 and a negative count gives none. A
            // false result retries at once, while an exception waits one second first.
            for (var i = retries + 1; i > 0; i--)
            {
                try
                {
                    if (CloseTargetDocument(documentIdentifier))
                    {
                        break;
                    }
                }
                catch (Exception e)
                {
                    LogFiles.Log.LogException(e);

                    Thread.Sleep(TimeSpan.FromSeconds(1));
                }
            }
        }
    }
}
