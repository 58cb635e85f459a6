/*
 * Closes PowerPoint presentations through COM automation, either the active one or one picked by
 * its creation date. Both close paths attach to the running PowerPoint instance and release the
 * COM references they hold in finally blocks, including on early return or exception.
 * CloseTargetDocument walks the Presentations collection and asks IsSameDocument whether each item
 * matches the identifier.
 */
using System;
using System.Globalization;
using System.Runtime.InteropServices;

namespace OfficeCommand.Commands
{
    internal class PowerPointAppCommand : BaseOfficeAppCommand
    {
        /// <summary>
        /// Tells the base command which Office application this implementation handles.
        /// </summary>
        public override OfficeApplicationEnum Application { get { return OfficeApplicationEnum.Powerpoint; } }


        #region BaseOfficeAppCommand overrides

        protected override bool CloseActiveDocument()
        {
            dynamic pptApp = null;
            dynamic pres = null;
            try
            {
                pptApp = Marshal.GetActiveObject("PowerPoint.Application");


                if (pptApp == null)
                    return false;

                pres = pptApp.ActivePresentation;
                if (pres != null)
                    pres.Close();


                // Reports success once PowerPoint is reached, even when no presentation was open
                // to close.
                return true;
            }
            finally
            {
                // Released so that this process does not keep PowerPoint referenced.
                if (pres != null)
                    Marshal.ReleaseComObject(pres);
                if (pptApp != null)
                    Marshal.ReleaseComObject(pptApp);
            }
        }

        protected override bool CloseTargetDocument(string documentIdentifier)
        {
            // A null or empty identifier falls back to closing the active presentation.
            if (string.IsNullOrEmpty(documentIdentifier))
                return CloseActiveDocument();

            dynamic pptApp = null;
            dynamic presentations = null;
            try
            {
                pptApp = Marshal.GetActiveObject("PowerPoint.Application");
                if (pptApp == null)
                {
                    LogFiles.Log.LogError("PowerPoint application is not running.");
                    return false;
                }

                // PowerPoint collections are 1-based; the first presentation whose creation date
                // matches is closed.
                presentations = pptApp.Presentations;
                for (var i = 1; i <= presentations.Count; i++)
                {
                    // Each item is released in the inner finally, so a match that returns early
                    // still frees it.
                    dynamic presentation = presentations[i];
                    try
                    {
                        // With zero open presentations the identifier is never parsed, so a
                        // malformed one only leads to the warning below; otherwise the parse
                        // exception from the first comparison propagates out.
                        if (IsSameDocument(presentation, documentIdentifier))
                        {
                            presentation.Close();
                            return true;
                        }
                    }
                    finally
                    {
                        Marshal.ReleaseComObject(presentation);
                    }
                }

                LogFiles.Log.LogWarning($"Could not find a document with the identifier \"{documentIdentifier}\".");
                return false;
            }
            finally
            {
                if (presentations != null)
                    Marshal.ReleaseComObject(presentations);
                if (pptApp != null)
                    Marshal.ReleaseComObject(pptApp);
            }
        }

        #endregion

        /// <summary>
        /// Matches a presentation by comparing its stored creation date with the parsed identifier.
        /// </summary>
        private bool IsSameDocument(dynamic presentation, string documentIdentifier)
        {
            // The identifier is a creation date; one that does not parse fails the close.
            if (!DateTime.TryParse(documentIdentifier, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out DateTime dateTime))
                throw new FormatException($"Could not parse the document identifier \"{documentIdentifier}\" to a date.");

            // DateTime equality compares ticks and ignores Kind, so an identifier ending in Z
            // matches the UTC form of the creation time, and one without a zone is still compared
            // as if it were UTC.
            return ((DateTime)presentation.BuiltInDocumentProperties["Creation Date"].Value).ToUniversalTime() == dateTime;
        }
    }
}
