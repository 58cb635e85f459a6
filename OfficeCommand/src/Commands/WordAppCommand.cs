/*
 * Closes an open Word document without saving it, using the running Word instance from
 * GetActiveObject. An empty identifier closes the active document. Otherwise each open document is
 * checked until its built-in creation date matches the identifier, which is read as a date. COM
 * errors meaning Word is unavailable or busy become OfficeApplicationBusyException, and the COM
 * references taken are released on every exit path.
 */
using System;
using System.Runtime.InteropServices;
using OfficeCommand.Exceptions;
using Word = Microsoft.Office.Interop.Word;


namespace OfficeCommand.Commands
{
    class WordAppCommand : BaseOfficeAppCommand
    {
        public override OfficeApplicationEnum Application => OfficeApplicationEnum.Word;

        protected override bool CloseActiveDocument()
        {
            try
            {
                dynamic wordApp = Marshal.GetActiveObject("Word.Application");
                if (wordApp == null)
                {
                    return false;
                }

                wordApp.ActiveDocument.Close(Word.WdSaveOptions.wdDoNotSaveChanges);
                return true;
            }
            catch (COMException e) when (e.HResult == HResultCodes.MK_E_UNAVAILABLE || e.HResult == HResultCodes.RPC_E_SERVERCALL_RETRYLATER)
            {
                // The original COMException is kept as the inner exception, and any other COM
                // error passes through unchanged.
                throw new OfficeApplicationBusyException(e.Message, e);
            }
        }

        protected override bool CloseTargetDocument(string documentIdentifier)
        {
            dynamic wordApp = null;
            dynamic documents = null;
            try
            {
                // A null or empty identifier falls back to the active document before any COM
                // object is acquired here, so the finally block has nothing to release.
                if (string.IsNullOrEmpty(documentIdentifier))
                {
                    return CloseActiveDocument();
                }

                wordApp = Marshal.GetActiveObject("Word.Application");
                if (wordApp == null)
                {
                    LogFiles.Log.LogError("Word application is not running.");
                    return false;
                }

                documents = wordApp.Documents;
                // Word collections are indexed from 1, so the loop runs from 1 through Count
                // inclusive.
                for (var i = 1; i <= documents.Count; i++)
                {
                    var document = documents[i];
                    try
                    {
                        if (IsSameDocument(document, documentIdentifier))
                        {
                            document.Close(Word.WdSaveOptions.wdDoNotSaveChanges);
                            return true;
                        }
                    }
                    finally
                    {
                        // Each document reference is released even when it matched and was closed,
                        // or when matching threw.
                        Marshal.ReleaseComObject(document);
                    }
                }

                LogFiles.Log.LogWarning($"Could not find a document with the identifier \"{documentIdentifier}\".");
                return false;
            }
            catch (COMException e) when (e.HResult == HResultCodes.MK_E_UNAVAILABLE || e.HResult == HResultCodes.RPC_E_SERVERCALL_RETRYLATER)
            {
                throw new OfficeApplicationBusyException(e.Message, e);
            }
            finally
            {
                // Released so that this process does not keep Word pinned in memory.
                if (documents != null)
                    Marshal.ReleaseComObject(documents);
                if (wordApp != null)
                    Marshal.ReleaseComObject(wordApp);
            }
        }

        /// <summary>
        /// Throws FormatException for an identifier that cannot be parsed, and CloseTargetDocument
        /// does not catch it, so it reaches the caller. DateTime equality compares ticks and
        /// ignores Kind, so the identifier must give the creation time in UTC, for example in
        /// round-trip form ending in Z, to match the converted creation date.
        /// </summary>
        private bool IsSameDocument(dynamic document, string documentIdentifier)
        {
            if (!DateTime.TryParse(documentIdentifier, System.Globalization.CultureInfo.InvariantCulture,
                System.Globalization.DateTimeStyles.RoundtripKind, out var documentIdentifierDateTime))
            {
                throw new FormatException(
                    $"Could not parse the document identifier \"{documentIdentifier}\" to a date.");
            }

            DateTime creationDate = document.BuiltInDocumentProperties["Creation Date"].Value;
            return creationDate.ToUniversalTime() == documentIdentifierDateTime;
        }
    }
}
