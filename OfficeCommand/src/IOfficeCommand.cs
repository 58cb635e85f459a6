/*
 * Declares the contract for driving Office applications: closing a document in a chosen
 * application, opening saved Outlook message files as drafts or into a mailbox folder, starting
 * Outlook and listing its accounts, plus the enums that pick the target application and the
 * logging severity.
 */
using System.Collections.Generic;
using System.Diagnostics;
using Microsoft.Office.Interop.Word;
using Microsoft.Office.Interop.Outlook;

namespace OfficeCommand
{
    public interface IOfficeCommand
    {
        void CloseDocument(OfficeApplicationEnum application, string documentIdentifier);
        void RetryCloseDocument(OfficeApplicationEnum application, string documentIdentifier, int retries);
        void OpenOutlookMsgAsDraft(string msgFile, string mailboxEmail);
        void OpenOutlookMsgInFolder(string mailboxAddress, string msgFile, OlDefaultFolders folderType, string folderName);
        void OpenOutlook();
        List<string> GetAllOutlookAccounts();
    }

    public enum OfficeApplicationEnum
    {
        Word,
        Excel,
        Powerpoint,
        Outlook
    }

    public enum LogLevel { Trace, Info, Warning, Error }
}
