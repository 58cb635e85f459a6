/*
 * Carries out document and Outlook requests. Closing a Word, Excel or PowerPoint document is
 * handed to a per-application command object chosen by CreateOfficeCommand. The Outlook operations
 * create an Outlook Application through COM and look up an account by SMTP address. They then
 * either open a message file as a draft, or move a copy of it into a mailbox folder and show it.
 * GetAllOutlookAccounts lists the SMTP addresses of the session's accounts.
 */
using Microsoft.Office.Interop.Outlook;
using OfficeCommand.Commands;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Runtime.InteropServices;

namespace OfficeCommand
{
    public class OfficeCommand : IOfficeCommand
    {
        public void CloseDocument(OfficeApplicationEnum application, string documentIdentifier)
        {
            CreateOfficeCommand(application).CloseDocument(documentIdentifier);
        }

        public void RetryCloseDocument(OfficeApplicationEnum application, string documentIdentifier, int retries)
        {
            CreateOfficeCommand(application).RetryCloseDocument(documentIdentifier, retries);
        }
        /// <summary>
        /// A new command object is built for each call; Outlook and any other value reach the
        /// default branch and throw ArgumentException.
        /// </summary>
        private BaseOfficeAppCommand CreateOfficeCommand(OfficeApplicationEnum application)
        {
            switch (application)
            {
                case OfficeApplicationEnum.Word:
                    return new WordAppCommand();
                case OfficeApplicationEnum.Excel:
                    return new ExcelAppCommand();
                case OfficeApplicationEnum.Powerpoint:
                    return new PowerPointAppCommand();
                default:
                    throw new ArgumentException(string.Format("The enum value \"{0}\" is not supported.", application));
            }
        }

        public void OpenOutlook()
        {
            // Starts Outlook only when no process with that name is running, so repeated calls do
            // not start a second instance.
            bool isOutlookStarted = Process.GetProcessesByName("OutLook").Any();
            if (!isOutlookStarted)
                Process.Start("OutLook.exe");
        }

        public void OpenOutlookMsgAsDraft(string msgFile, string mailboxEmail)
        {
            // Creates the COM class from its class ID and casts it to the Outlook Application
            // interface.
            var outlookApp = (Application)Activator.CreateInstance(Marshal.GetTypeFromCLSID(new Guid("0006F03A-0000-0000-C000-000000000046")));
            Account sendingAccount = FindAccount(outlookApp, mailboxEmail);
            if (sendingAccount == null)
            {
                // Thrown before the template is opened, so nothing is created for an unknown
                // mailbox.
                throw new System.Exception("The Mailbox " + mailboxEmail + " is not exists. Please set up Outlook account first");
            }

            // dynamic binds the item's members at run time; the item is saved with the chosen
            // sending account before it is shown.
            dynamic oMail = outlookApp.CreateItemFromTemplate(msgFile);

            oMail.SendUsingAccount = sendingAccount;
            oMail.save();

            oMail.display();
        }

        /// <summary>
        /// Returns the first account whose SMTP address equals mailboxEmail ignoring case, or null
        /// when none does.
        /// </summary>
        private Account FindAccount(Application app, string mailboxEmail)
        {
            foreach (Account account in app.Session.Accounts)
            {
                if (account.SmtpAddress.Equals(mailboxEmail, StringComparison.OrdinalIgnoreCase))
                    return account;
            }

            return null;
        }

        public void OpenOutlookMsgInFolder(string mailboxAddress, string msgFile, OlDefaultFolders folderType, string subFolderName)
        {
            var outlookApp = (Application)Activator.CreateInstance(Marshal.GetTypeFromCLSID(new Guid("0006F03A-0000-0000-C000-000000000046")));
            var outlookNs = outlookApp.GetNamespace("MAPI");
            Account mailbox = FindAccount(outlookApp, mailboxAddress);
            if (mailbox == null)
            {
                throw new System.Exception("The Mailbox " + mailboxAddress + " is not exists. Please set up Outlook account first");
            }

            // The default folder of the given type is taken from the account's own delivery store,
            // not the profile's default store.
            MAPIFolder rootFolder = mailbox.DeliveryStore.GetDefaultFolder(folderType);
            Folders rootFolders = rootFolder.Folders;
            MAPIFolder targetFolder = rootFolder;

            // A blank or whitespace subFolderName leaves the message in the default folder itself.
            if (!string.IsNullOrWhiteSpace(subFolderName))
            {
                // Only direct children of the default folder are searched; a missing one is
                // created there with the same folder type.
                targetFolder = FindFolder(rootFolders, subFolderName);

                // add the sub folder if not exist.
                if (targetFolder == null)
                {
                    targetFolder = rootFolders.Add(subFolderName, folderType);
                }
            }

            dynamic msg = mailbox.Session.OpenSharedItem(msgFile);
            try
            {
                // A copy of the opened file is moved, so the original item can be closed with
                // discard in the finally block. Move answers the item in its new folder, which is
                // the one saved and displayed.
                var copiedMsg = msg.Copy;
                copiedMsg = copiedMsg.Move(targetFolder);

                TrySaveMail(copiedMsg);
                copiedMsg.display();
            }
            finally
            {
                if (msg != null)
                {
                    msg.Close(OlInspectorClose.olDiscard);
                    msg = null;
                }

                // The COM references are released in the finally block, so they are let go even
                // when opening, moving or displaying fails.
                if (targetFolder != null)
                    Marshal.ReleaseComObject(targetFolder);
                if (rootFolders != null)
                    Marshal.ReleaseComObject(rootFolders);
                if (rootFolder != null)
                    Marshal.ReleaseComObject(rootFolder);
                if (outlookNs != null)
                    Marshal.ReleaseComObject(outlookNs);
            }
        }

        /// <summary>
        /// A failed save is swallowed so the moved message is still displayed; the caller ignores
        /// the result.
        /// </summary>
        private bool TrySaveMail(dynamic email)
        {
            try
            {
                email.save();
                return true;
            }
            catch
            {
                // ignore
                return false;
            }
        }

        /// <summary>
        /// Walks the folders in collection order and returns the first whose name matches ignoring
        /// case, or null.
        /// </summary>
        private MAPIFolder FindFolder(Folders inboxFolders, string folderName)
        {
            var enumerator = inboxFolders.GetEnumerator();
            while (enumerator.MoveNext())
            {
                MAPIFolder current = enumerator.Current as MAPIFolder;
                if (current.Name.Equals(folderName, StringComparison.OrdinalIgnoreCase))
                {
                    return current;
                }
            }

            return null;
        }

        /// <summary>
        /// Addresses are returned in the order the session enumerates its accounts.
        /// </summary>
        public List<string> GetAllOutlookAccounts()
        {
            var outlookApp = (Application)Activator.CreateInstance(Marshal.GetTypeFromCLSID(new Guid("0006F03A-0000-0000-C000-000000000046")));
            List<string> results = new List<string>();
            foreach (Account account in outlookApp.Session.Accounts)
            {
                results.Add(account.SmtpAddress);
            }
            return results;
        }
    }
}
