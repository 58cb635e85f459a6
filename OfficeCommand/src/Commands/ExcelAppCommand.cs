using OfficeCommand.Exceptions;
using System;
using System.Globalization;
using System.Runtime.InteropServices;
using static OfficeCommand.LogFiles;

namespace OfficeCommand.Commands
{
    /// <summary>
    /// Implements <see cref="BaseOfficeAppCommand" /> functionality for Excel.
    /// </summary>
    internal class ExcelAppCommand : BaseOfficeAppCommand
    {
        #region Properties

        /// <inheritdoc />
        public override OfficeApplicationEnum Application => OfficeApplicationEnum.Excel;

        #endregion

        #region Methods

        /// <inheritdoc />
        protected override bool CloseActiveDocument()
        {
            // Declared outside the try so the finally block can release whatever was acquired
            // before a failure.
            dynamic excel = null;
            dynamic workbook = null;

            try
            {
                // Get the Excel app from the running object table.
                excel = Marshal.GetActiveObject("Excel.Application");

                // Exit if it's not running.
                if (excel == null)
                {
                    // Unlike the targeted close, this path logs nothing when Excel is absent.
                    return false;
                }

                // Get the active workbook and close it.
                workbook = excel.ActiveWorkbook;
                // With no workbook open this still returns true; only a missing application
                // returns false.
                if (workbook != null)
                {
                    workbook.Close(SaveChanges: false);
                }
            }
            catch (COMException ex) when (ex.HResult == HResultCodes.MK_E_UNAVAILABLE || ex.HResult == HResultCodes.RPC_E_SERVERCALL_RETRYLATER) // Operation unavailable OR Application is busy.
            {
                // Throw a more object specific exception.
                throw new OfficeApplicationBusyException(ex.Message, ex);
            }
            finally
            {
                // Releasing here keeps a closed or failing call from leaving Excel pinned in
                // memory by this process.
                if (workbook != null)
                {
                    Marshal.ReleaseComObject(workbook);
                }

                if (excel != null)
                {
                    Marshal.ReleaseComObject(excel);
                }
            }

            return true;
        }

        /// <inheritdoc />
        protected override bool CloseTargetDocument(string documentIdentifier)
        {
            // A null or empty identifier falls back to closing whatever workbook is active.
            if (string.IsNullOrEmpty(documentIdentifier))
            {
                return CloseActiveDocument();
            }

            dynamic excel = null;
            dynamic workbooks = null;

            try
            {
                // Get the excel app from the running object table.
                excel = Marshal.GetActiveObject("Excel.Application");

                // Exit if it's not running.
                if (excel == null)
                {
                    Log.LogError("Excel application is not running.");
                    return false;
                }

                // Get the all the workbooks.
                workbooks = excel.Workbooks;
                
                // Loop through the workbooks (index starts at 1).
                for (var i = 1; i <= workbooks.Count; i++)
                {
                    dynamic workbook = null;

                    try
                    {
                        // Get the workbook.
                        workbook = workbooks[i];

                        // Check if the workbook is the target workbook.
                        if (!IsSameDocument(workbook, documentIdentifier))
                        {
                            // Non-matching workbooks are still released by the finally block
                            // below.
                            continue;
                        }

                        // Close the workbook.
                        workbook.Close(SaveChanges: false);

                        // Return true.
                        return true;
                    }
                    finally
                    {
                        // Runs on continue and on return alike, so every workbook reference taken
                        // in the loop is released once.
                        if (workbook != null)
                        {
                            Marshal.ReleaseComObject(workbook);
                        }
                    }
                }

                // Log that the target workbook was not found.
                Log.LogWarning($"Could not find a document with the identifier \"{documentIdentifier}\".");

                // Return false.
                return false;
            }
            catch (COMException ex) when (ex.HResult == HResultCodes.MK_E_UNAVAILABLE || ex.HResult == HResultCodes.RPC_E_SERVERCALL_RETRYLATER) // Operation unavailable OR Application is busy.
            {
                // Throw a more object specific exception.
                throw new OfficeApplicationBusyException(ex.Message, ex);
            }
            finally
            {
                // Released before the application object so no child reference outlives its
                // parent.
                if (workbooks != null)
                {
                    Marshal.ReleaseComObject(workbooks);
                }

                if (excel != null)
                {
                    Marshal.ReleaseComObject(excel);
                }
            }
        }

        /// <summary>
        /// Determines whether <paramref name="document" /> is the same as the one identified by <paramref name="documentIdentifier" />.
        /// </summary>
        /// <param name="document">The document in an Office application.</param>
        /// <param name="documentIdentifier">A string that identifies a particular document.</param>
        /// <returns><c>true</c> if the document is the same as the one identified by the string; otherwise, <c>false</c>.</returns>
        private bool IsSameDocument(dynamic document, string documentIdentifier)
        {
            // RoundtripKind keeps a trailing "Z" as UTC rather than shifting it to local time,
            // which is what the UTC comparison below expects.
            if (!DateTime.TryParse(documentIdentifier, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out DateTime dateTime))
            {
                // An unparseable identifier fails the whole close instead of counting as no match;
                // it is thrown on the first workbook checked, so with no workbooks open it never
                // surfaces.
                throw new FormatException($"Could not parse the document identifier \"{documentIdentifier}\" to a date.");
            }

            // The creation date is converted to UTC and compared exactly, so the identifier must
            // carry the same instant down to the tick; an identifier parsed as local or
            // unspecified kind is compared by its raw value.
            return ((DateTime)document.BuiltinDocumentProperties("Creation Date").Value).ToUniversalTime() == dateTime;
        }

        #endregion
    }
}
