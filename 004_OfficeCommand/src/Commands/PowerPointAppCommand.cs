using System.Runtime.InteropServices;

namespace OfficeCommand.Commands
{
    internal class PowerPointAppCommand : BaseOfficeAppCommand
    {
        public override OfficeApplicationEnum Application { get { return OfficeApplicationEnum.Powerpoint; } }


        #region BaseOfficeAppCommand overrides

        protected override bool CloseActiveDocument()
        {
            // Attaches to an already running PowerPoint through the running object table, so no
            // new instance is started.
            dynamic pptApp = Marshal.GetActiveObject("PowerPoint.Application");


            if (pptApp == null)
                return false;

            object pres = pptApp.ActivePresentation;
            if (pres != null)
                ((dynamic)pres).Close();


            // Reports success even when no presentation was open.
            return true;
        }

        protected override bool CloseTargetDocument(string documentIdentifier)
        {
            // The identifier is ignored, so the active presentation is closed.
            return CloseActiveDocument();
        }

        #endregion

    }
}
