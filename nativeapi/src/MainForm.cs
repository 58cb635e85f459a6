using nativeapi.model;
using Newtonsoft.Json;
using System;
using System.Windows.Forms;

namespace nativeapi
{
    /// <summary>
    /// The window that a scan command runs in: TWAIN needs a window and its message loop. SetArgs
    /// keeps the command; once the loop runs, the form performs it through ScanApi. The form is
    /// never shown.
    /// </summary>
    public class MainForm : Form
    {
        private string command;
        private string jsonObj;
        private ScanApi.ResolveDelegate resolve;
        private ScanApi.RejectDelegate reject;
        private ScanApi scanApi;

        public void SetArgs(string command, string jsonObj, ScanApi.ResolveDelegate resolve, ScanApi.RejectDelegate reject)
        {
            this.command = command;
            this.jsonObj = jsonObj;
            this.resolve = resolve;
            this.reject = reject;
        }

        protected override void SetVisibleCore(bool value)
        {
            if (!IsHandleCreated)
            {
                CreateHandle();
                BeginInvoke(new Action(PerformCommand));
            }
            base.SetVisibleCore(false);
        }

        private void PerformCommand()
        {
            scanApi = new ScanApi(this, resolve, reject);
            if (command == "scanGetAvailableScanners")
            {
                scanApi.GetAvailableScanners();
            }
            else if (command == "scan")
            {
                scanApi.Scan(JsonConvert.DeserializeObject<ScanRequest>(jsonObj));
            }
            else
            {
                reject("ScanApi: Command not found: " + command);
            }
        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            scanApi?.Dispose();
            base.OnFormClosed(e);
        }
    }
}
