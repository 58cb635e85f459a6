/*
 * Lists TWAIN scanners and runs scans, sending JSON results to resolve and plain error messages to
 * reject. Scan opens a DataSourceManager and the data source whose product name matches, applies
 * profile settings unless the driver dialog is shown, and starts asynchronous acquisition. When
 * acquisition completes, OnFinishedScanningRaw saves each collected image under scanDir through
 * ProcessImages and CreatePathList, disposes the TWAIN objects and resolves with the saved paths.
 * scanDir, dataSource and dataSourceManager are instance state that Scan sets and the completion
 * callback reads, so Scan must run before that callback. Dispose releases whatever is still open
 * and clears both delegates.
 */
using Newtonsoft.Json;
using nativeapi.model;
using log4net;
using System;
using System.Collections.Generic;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using TwainScanning;
using TwainScanning.Collectors;
using TwainScanning.NativeStructs;

namespace nativeapi
{
    /// <summary>
    /// Wraps one TWAIN session for a form. Results and errors are reported only through the resolve
    /// and reject delegates.
    /// </summary>
    public class ScanApi
    {
        /// <summary>
        /// Receives a JSON string: a serialized response model from GetAvailableScanners or
        /// OnFinishedScanningRaw, or "{}" from Ds_OnScanningFinishedFileBased.
        /// </summary>
        public delegate void ResolveDelegate(string response);

        /// <summary>
        /// Receives plain message text, not JSON: a scanner-not-found message, a formatted TWAIN
        /// code message or an exception message.
        /// </summary>
        public delegate void RejectDelegate(string errorMessage);

        /// <summary>
        /// Identifies this application to the TWAIN data source manager in both
        /// GetAvailableScanners and Scan.
        /// </summary>
        private static readonly AppInfo appInfo = new AppInfo("ScanApi", "Sample Vendor Inc", 1, 0);
        /// <summary>
        /// Fixed at JPEG, so GetFileEnding yields "jpg" and ProcessImages always takes the
        /// SaveAllToJpegs branch; the TIFF and PNG branches run only if this value changes.
        /// </summary>
        private static readonly ImageType imageType = ImageType.JPEG;

        private static readonly string emptyJsonObject = "{}";

        private static readonly ILog log = LogManager.GetLogger("native.ScanApi");

        /// <summary>
        /// GetAvailableScanners passes the form itself to DataSourceManager, while Scan passes
        /// form.Handle.
        /// </summary>
        private readonly Form form;

        private ResolveDelegate resolve;
        private RejectDelegate reject;
        /// <summary>
        /// Created by Scan and kept until OnFinishedScanningRaw or Dispose releases and nulls them.
        /// </summary>
        private DataSourceManager dataSourceManager;
        private DataSource dataSource;

        /// <summary>
        /// Set from the request in Scan and read later, when the asynchronous scan finishes, by
        /// OnFinishedScanningRaw via ProcessImages; it stays "" if Scan never ran.
        /// </summary>
        private string scanDir = "";

        public ScanApi(Form form, ResolveDelegate resolve, RejectDelegate reject)
        {
            this.form = form;
            this.resolve = resolve;
            this.reject = reject;

        }

        /// <summary>
        /// Uses a short-lived manager that the using block disposes before any results are built,
        /// maps each TwIdentity to a Scanner, and resolves once; with no sources installed it
        /// resolves with an empty scanners list.
        /// </summary>
        public void GetAvailableScanners()
        {
            List<TwIdentity> scanners;
            using (var manager = new DataSourceManager(form, appInfo))
                scanners = manager.AvailableSources();
            List<Scanner> scannersResult = new List<Scanner>();
            foreach(var scanner in scanners)
            {
                var result = new Scanner
                {
                    id = scanner.Id,
                    name = scanner.ProductName,
                    family = scanner.ProductFamily,
                    manufacturer = scanner.Manufacturer
                };
                scannersResult.Add(result);
            }
            GetAvailableScannersResponse response = new GetAvailableScannersResponse
            {
                scanners = scannersResult
            };
            resolve(JsonConvert.SerializeObject(response));
        }

        /// <summary>
        /// Opens the scanner whose product name matches exactly, with the last match winning.
        /// Scanning runs asynchronously, and OnFinishedScanningRaw reports the result.
        /// </summary>
        public void Scan(ScanRequest request)
        {
            try
            {
                scanDir = request.imageOutputPath;
                // Kept in a field rather than a using block because acquisition continues after
                // Scan returns and OnFinishedScanningRaw disposes it.
                dataSourceManager = new DataSourceManager(form.Handle, appInfo);

                var avSources = dataSourceManager.AvailableSources();
                dataSource = null;
                TwIdentity? selectedSource = null;

                // With duplicate names the last match is the one opened; only that one is opened.
                foreach (var ds in avSources)
                {
                    if (ds.ProductName == request.scanProfile.scanner.name)
                    {
                        selectedSource = ds;
                    }
                }
                // When no name matched, selectedSource stays null, OpenSource is not called and
                // dataSource stays null.
                if (selectedSource != null)
                    dataSource = dataSourceManager.OpenSource(selectedSource.Value);

                // Runs before the null check, so the list of found scanners is logged even when no
                // match was opened.
                DebugScanners(avSources, selectedSource, dataSource, request);


                // reject exits the process, so the settings below never run with a null
                // dataSource.
                if (dataSource == null)
                {
                    reject("Could not find scanner with name: " + request.scanProfile.scanner.name);
                }
                
                // copy scanprofile settings
                ScanProfile scanProfile = request.scanProfile;
                bool showDriverDialog = scanProfile.showDialog;
                // With the driver dialog shown, the driver's own settings are used and none of the
                // profile values are applied.
                if (!showDriverDialog)
                {
                    // pageSize is passed as the raw TWAIN TwSS numeric value.
                    TwSS pageSize = (TwSS)(ushort)scanProfile.pageSize;
                    dataSource.PageSize.Value = pageSize;
                    // grayScale false selects RGB; the profile offers no black-and-white mode.
                    dataSource.ColorMode.Value = scanProfile.grayScale ? TwPixelType.Gray : TwPixelType.RGB;
                    // Example: useADF true on a device with HasFeeder false gives false, so a
                    // feeder currently reporting true is switched off rather than left on.
                    bool useADF = scanProfile.useADF && dataSource.HasFeeder;
                    // Each feeder or duplex setting is written only when it differs, and is
                    // requested only when the device supports it.
                    if (useADF != dataSource.UseFeeder.Value)
                    {
                        dataSource.UseFeeder.Value = useADF;
                    }
                    // Resolution is fixed at 200 DPI regardless of the profile.
                    dataSource.Resolution.Value = 200;

                    // Example: useDuplex true on a device without duplex support gives false, and
                    // UseDuplex is written only if it currently reads true.
                    bool useDuplex = scanProfile.useDuplex && dataSource.UseDuplex.IsSupportedOnThisDevice();
                    if (useDuplex != dataSource.UseDuplex.Value)
                    {
                        dataSource.UseDuplex.Value = useDuplex;
                    }
                }

                // Subscribed before AcquireAsync so errors raised during acquisition reach reject
                // through DataSource_OnErrorEvent.
                dataSource.OnErrorEvent += DataSource_OnErrorEvent;
                // The last argument closes the driver dialog after acquisition unless
                // keepDialogOpen is set.
                dataSource.AcquireAsync(this.OnFinishedScanningRaw, showDriverDialog, !scanProfile.keepDialogOpen);
            }
            catch (BadRcTwainException bad)
            {
                // Puts the TWAIN return code and condition code ahead of the exception text in the
                // rejection message.
                reject($"Bad twain return code: {bad.ReturnCode} Condition code: {bad.ConditionCode} {bad.Message}");
            }
            catch (Exception e)
            {
                reject(e.Message);
            }
        }

        /// <summary>
        /// Forwards only the message text of e.Info to reject.
        /// </summary>
        private void DataSource_OnErrorEvent(object sender, DataSource.ErrorEventArgs e)
        {
            reject(e.Info.Message);
        }
        
        /// <summary>
        /// Logs only and changes no device state.
        /// </summary>
        public void DebugScanners(List<TwIdentity> availableSources, TwIdentity? selectedSource, DataSource dataSource, ScanRequest scanRequest)
        {
            log.Info("--- Scanner Info Start ---------------------------------------------------------------------");
            foreach (TwIdentity item in availableSources)
            {
                log.Info("Scanner found: " + item.ProductName + " Manufacturer:" +
                    item.Manufacturer + " ProductFamily:" + item.ProductFamily +
                    " Protocol:" + item.ProtocolMajor.ToString() + "." +
                    item.ProtocolMinor.ToString() + " SuppertedGroups:" +
                    item.SupportedGroups.ToString() + " Version:" +
                    item.Version.Info);
            }
            // Device details are logged only when a source was both matched and opened; otherwise
            // the single "No Scanner Selected" line is written.
            if (selectedSource.HasValue && dataSource != null)
            {
                log.Info("Using scanner: " + selectedSource.Value.ProductName);
                ScanProfile scanProfile = scanRequest.scanProfile;
                log.Info("Show Driver Dialog: " + scanProfile.showDialog);
                log.Info("Keep Driver Dialog Open: " + scanProfile.keepDialogOpen);
                log.Info("Scan in grayscale: " + scanProfile.grayScale);
                log.Info("Use ADF: " + scanProfile.useADF + " HasFeeder: " + dataSource.HasFeeder);
                log.Info("Scan Duplex: " + scanProfile.useDuplex + " IsDuplexSupported: " + dataSource.UseDuplex.IsSupportedOnThisDevice());
                // Each capability's AvailableValues may be null, and then its log line is skipped.
                if (dataSource.TransferMechanism.AvailableValues != null)
                {
                    var sb = new System.Text.StringBuilder();
                    foreach (var item in dataSource.TransferMechanism.AvailableValues)
                    {
                        sb.Append(item.ToString() + " ");
                    }
                    log.Info("TransferMechanism availableValues " + sb.ToString());
                }

                if (dataSource.Resolution.AvailableValues != null)
                {
                    var sb = new System.Text.StringBuilder();
                    foreach (var item in dataSource.Resolution.AvailableValues)
                    {
                        sb.Append(item.ToString() + " ");
                    }
                    log.Info("Resolution availableValues " + sb.ToString());
                }

                if (dataSource.PixelDepth.AvailableValues != null)
                {
                    var sb = new System.Text.StringBuilder();
                    foreach(var item in dataSource.PixelDepth.AvailableValues)
                    {
                        float f = item;
                        sb.Append(f.ToString() + " ");
                    }
                    log.Info("PixedDepth availableValues " + sb.ToString());
                }

                // File transfer counts as supported only when TransferMechanism lists TwSX.File,
                // and a null list gives false.
                bool supportsTiffTransfer = dataSource.TransferMechanism.AvailableValues != null && dataSource.TransferMechanism.AvailableValues.Contains(TwSX.File);
                log.Info("Supports File Transfer: " + supportsTiffTransfer);


                bool supportsTiffFormat = dataSource.Settings.Transfer.ImageFileFormat.SupportedValues.Contains(TwFF.Tiff);
                log.Info("Supports Tiff: " + supportsTiffFormat);


                bool supportsTiffFileTransfer = supportsTiffTransfer && supportsTiffFormat;
                log.Info("Supports Tiff File Transfer: " + supportsTiffFileTransfer);
                log.Info("--- Scanner Info End ---------------------------------------------------------------------");
            }
            else
            {
                log.Info("No Scanner Selected");
            }
        }

        /// <summary>
        /// Returns the extension without its dot, which CreatePathList adds; any unlisted value
        /// falls back to "jpg".
        /// </summary>
        private static string GetFileEnding(ImageType imageType)
        {
            switch (imageType)
            {
                case ImageType.JPEG:
                    return "jpg";
                case ImageType.PNG:
                    return "png";
                case ImageType.TIFF:
                    return "tif";
                default:
                    return "jpg";
            }
        }

        private void Ds_OnScanningFinishedFileBased(object sender, DataSource.ScanningFinishedEventArgs e)
        {
            resolve(emptyJsonObject);
        }

        /// <summary>
        /// Disposes the TWAIN objects before resolving, since resolve ends the process.
        /// </summary>
        private void OnFinishedScanningRaw(ImageCollector collector)
        {
            // Paths are built and files written before the collector is disposed, because saving
            // reads the collected images.
            var paths = ProcessImages(collector);
            collector.Dispose();
            ScanResponse response = new ScanResponse
            {
                pathList = paths
            };
            // Nulling the fields after disposal leaves Dispose nothing to release a second time.
            dataSource.Dispose();
            dataSource = null;
            dataSourceManager.Dispose();
            dataSourceManager = null;
            resolve(JsonConvert.SerializeObject(response));
        }

        /// <summary>
        /// Files are saved at quality 80. A save failure rejects and exits, so the path list is
        /// returned only on success.
        /// </summary>
        private List<string> ProcessImages(ImageCollector collector)
        {
            // One path per collected image, in collector order; a count of 0 gives an empty list.
            var pathList = CreatePathList(scanDir, collector.Count);
            try
            {
                switch (imageType)
                {
                    case ImageType.TIFF:
                        {
                            // TIFF output takes LZW compression instead of a quality value.
                            collector.SaveAllToTiffs(pathList, EncoderValue.CompressionLZW);
                            break;
                        }
                    case ImageType.PNG:
                        {
                            collector.SaveAllToPngs(pathList, 80);
                            break;
                        }
                    case ImageType.JPEG:
                        {
                            collector.SaveAllToJpegs(pathList, 80);
                            break;
                        }
                    default:
                        break;
                }
            }
            catch (Exception e)
            {
                reject(e.Message);
            }
            return pathList;
        }

        /// <summary>
        /// Random GUID file names keep repeated scans into the same directory from colliding.
        /// </summary>
        private List<string> CreatePathList(string scanDir, int count)
        {
            var pathList = new List<string>();
            var fileEnding = GetFileEnding(imageType);
            for (int i = 0; i < count; i++)
            {
                // Path.Combine puts each name under scanDir, for example scanDir "scans" with
                // count 2 gives two paths of the form scans\<guid>.jpg; an empty scanDir leaves
                // bare file names relative to the current directory.
                pathList.Add(Path.Combine(scanDir, Guid.NewGuid().ToString() + "." + fileEnding));
            }
            return pathList;
        }

        /// <summary>
        /// Each field is null-checked, so calling Dispose after OnFinishedScanningRaw has already
        /// released them, or when Scan never ran, skips that field.
        /// </summary>
        public void Dispose()
        {
            if (dataSource != null)
            {
                dataSource.Dispose();
                dataSource = null;
            }
            if (dataSourceManager != null)
            {
                dataSourceManager.Dispose();
                dataSourceManager = null;
            }
            this.resolve = null;
            this.reject = null;
        }
    }
}
