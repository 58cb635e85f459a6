// Stand-in for the Outlook interop types that OfficeCommand names (Office is not served here and
// Mono has no COM). It compiles into OfficeCommand beside its own MAPIFolder.cs, as embedded
// interop types would; only the members that OfficeCommand calls are declared.
using System.Collections;

namespace Microsoft.Office.Interop.Outlook
{
    public interface Application
    {
        NameSpace Session { get; }
        NameSpace GetNamespace(string type);
        object CreateItemFromTemplate(string templatePath);
    }

    public interface NameSpace
    {
        Accounts Accounts { get; }
        object OpenSharedItem(string path);
    }

    public interface Accounts : IEnumerable
    {
    }

    public interface Account
    {
        string SmtpAddress { get; }
        Store DeliveryStore { get; }
        NameSpace Session { get; }
    }

    public interface Store
    {
        MAPIFolder GetDefaultFolder(OlDefaultFolders folderType);
    }

    public interface Folders : IEnumerable
    {
        MAPIFolder Add(string name, object type);
    }

    public enum OlDefaultFolders
    {
        olFolderDeletedItems = 3,
        olFolderOutbox = 4,
        olFolderSentMail = 5,
        olFolderInbox = 6,
        olFolderDrafts = 16,
        olFolderJunk = 23
    }

    public enum OlInspectorClose
    {
        olSave = 0,
        olDiscard = 1,
        olPromptForSave = 2
    }
}
