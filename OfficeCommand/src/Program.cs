/*
 * Entry point that logs the arguments, parses them with CommandArgs, and dispatches on the action
 * to WindowUtils or OfficeCommand. Main catches any exception from parsing or running a command
 * and writes it to the log.
 */
using Newtonsoft.Json;
using OfficeCommand.Processes;
using System;
using System.Linq;

namespace OfficeCommand {
    internal class Program {
        static void Main(string[] args) {
            try {
                LogFiles.Log.LogTrace("Starting OfficeCommand with args " + string.Join(" ", args.Select(a => "\"" + a + "\"")));
                HandleCommand(args);
            } catch (Exception ex) {
                LogFiles.Log.LogException(ex);
            }
        }

        private static void HandleCommand(string[] args) {
            CommandArgs parsedArgs = CommandArgs.Parse(args);
            IOfficeCommand command = new OfficeCommand();

            // Actions other than bringtofront are matched with case, so "openmsgdraft" reaches the
            // default branch.
            switch (parsedArgs.Action) {
                case "bringtofront":
                    LogFiles.Log.LogTrace($"Bringing process {parsedArgs.ProcessId} to front");
                    WindowUtils.BringToFront(parsedArgs.ProcessId);
                    break;
                case "close":
                    LogFiles.Log.LogTrace("Closing document " + parsedArgs.DocumentIdentifier);
                    command.CloseDocument(parsedArgs.Application, parsedArgs.DocumentIdentifier);
                    break;
                case "retryclose":
                    LogFiles.Log.LogTrace("Retrying to close document " + parsedArgs.DocumentIdentifier);
                    // Each retryclose allows 20 attempts.
                    command.RetryCloseDocument(parsedArgs.Application, parsedArgs.DocumentIdentifier, 20);
                    break;
                case "openOutlook":
                    LogFiles.Log.LogTrace("Opening Outlook");
                    command.OpenOutlook();
                    break;
                case "openMsgDraft":
                    LogFiles.Log.LogTrace("Opening Outlook message draft");
                    // The Outlook actions read their own arguments by position after the action:
                    // here args[2] is the message file and args[3] the mailbox address.
                    var msgPath = Get(args, 2);
                    var mailboxEmail = Get(args, 3);
                    LogFiles.Log.LogTrace("msgPath: " + msgPath);
                    LogFiles.Log.LogTrace("mailboxEmail: " + mailboxEmail);

                    command.OpenOutlookMsgAsDraft(msgPath, mailboxEmail);
                    break;
                case "openMsgInFolder":
                    LogFiles.Log.LogTrace("Opening Outlook message in folder");
                    var msg = Get(args, 2);
                    var mailbox = Get(args, 3);
                    var folderName = Get(args, 4);
                    // The folder type defaults to "olFolderInbox". A name that does not parse as
                    // OlDefaultFolders also falls back to the Inbox. This TryParse matches case,
                    // so "olFolderDrafts" selects Drafts while "olfolderdrafts" does not.
                    var folderType = Get(args, 5, "olFolderInbox");
                    LogFiles.Log.LogTrace("msg: " + msg);
                    LogFiles.Log.LogTrace("mailbox: " + mailbox);
                    LogFiles.Log.LogTrace("folderName: " + folderName);
                    LogFiles.Log.LogTrace("folderType: " + folderType);

                    if (Enum.TryParse(folderType, out global::Microsoft.Office.Interop.Outlook.OlDefaultFolders type))
                    {
                        command.OpenOutlookMsgInFolder(mailbox, msg, type, folderName);
                    }
                    else
                    {
                        command.OpenOutlookMsgInFolder(mailbox, msg, global::Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, folderName);
                    }
                    break;
                case "allOutlookAccounts":
                    LogFiles.Log.LogTrace("Getting all Outlook accounts");
                    var accounts = command.GetAllOutlookAccounts();
                    // The accounts are only written to the log at Trace level, so they appear only
                    // when the configured level lets Trace through.
                    LogFiles.Log.LogTrace("Outlook accounts: " + JsonConvert.SerializeObject(accounts));
                    break;
                default:
                    // Unknown actions throw, and Main logs the NotSupportedException.
                    throw new NotSupportedException();
            }
        }
        /// <summary>
        /// Returns defaultValue for an index past the end, so missing optional arguments become
        /// null or the given default.
        /// </summary>
        private static string Get(string[] args, int index, string defaultValue = null)
        {
            try
            {
                return args[index];
            }
            catch
            {
                return defaultValue;
            }
        }
    }
}
