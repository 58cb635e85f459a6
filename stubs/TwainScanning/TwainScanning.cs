// Stand-in for the TwainScanning library (not served by any registry). A small working scanner
// over the folders of SCANNER_STUB_DIR: each subfolder is one source, named after it, and its
// image files, in name order, are the sheets in its feeder. No driver dialog is shown: an
// interactive acquisition runs as a batch one. The licence is never granted.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using TwainScanning.NativeStructs;

namespace TwainScanning
{
    public static class GlobalConfig
    {
        /// <summary>The stand-in holds no licence key, so every key is refused.</summary>
        public static bool SetLicenseKey(string licensee, string key)
        {
            return false;
        }
    }

    public class AppInfo
    {
        public AppInfo(string productName, string manufacturer, int versionMajor, int versionMinor)
        {
            ProductName = productName;
            Manufacturer = manufacturer;
            Version = versionMajor + "." + versionMinor;
        }

        public string ProductName { get; }
        public string Manufacturer { get; }
        public string Version { get; }
    }

    public class BadRcTwainException : Exception
    {
        public BadRcTwainException(int returnCode, int conditionCode, string message) : base(message)
        {
            ReturnCode = returnCode;
            ConditionCode = conditionCode;
        }

        public int ReturnCode { get; }
        public int ConditionCode { get; }
    }

    public class DataSourceManager : IDisposable
    {
        // TWRC_FAILURE and TWCC_NODS: no source has the name asked for.
        private const int ReturnCodeFailure = 1;
        private const int ConditionCodeNoSource = 3;

        private readonly Control _owner;

        public DataSourceManager(Form owner, AppInfo appInfo)
        {
            _owner = owner;
        }

        public DataSourceManager(IntPtr windowHandle, AppInfo appInfo)
        {
            _owner = Control.FromHandle(windowHandle);
        }

        /// <summary>The subfolders of SCANNER_STUB_DIR, in name order; none when it is not set.</summary>
        public List<TwIdentity> AvailableSources()
        {
            var root = Environment.GetEnvironmentVariable("SCANNER_STUB_DIR");
            if (string.IsNullOrEmpty(root) || !Directory.Exists(root))
            {
                return new List<TwIdentity>();
            }
            return Directory.GetDirectories(root).OrderBy(d => d, StringComparer.Ordinal)
                .Select((dir, index) => new TwIdentity
                {
                    Id = index + 1,
                    ProductName = Path.GetFileName(dir),
                    ProductFamily = "Folder scanner",
                    Manufacturer = "SCANNER_STUB_DIR",
                    ProtocolMajor = 2,
                    ProtocolMinor = 4,
                    SupportedGroups = 3,
                    Version = new TwVersion { Info = dir }
                }).ToList();
        }

        public DataSource OpenSource(TwIdentity identity)
        {
            return new DataSource(identity, _owner);
        }

        public DataSource OpenSource(string productName)
        {
            foreach (var identity in AvailableSources())
            {
                if (identity.ProductName == productName)
                {
                    return OpenSource(identity);
                }
            }
            throw new BadRcTwainException(ReturnCodeFailure, ConditionCodeNoSource, "No TWAIN source named '" + productName + "'.");
        }

        /// <summary>
        /// Does nothing in this stub; closing a real TWAIN data source manager (MSG_CLOSEDSM) ends
        /// the application's session with it.
        /// </summary>
        public void Dispose()
        {
        }
    }

    /// <summary>One setting of a source: its current value and the values it accepts.</summary>
    public class Capability<T>
    {
        private readonly bool _supported;

        internal Capability(T value, bool supported, params T[] availableValues)
        {
            Value = value;
            _supported = supported;
            AvailableValues = availableValues.ToList();
        }

        public T Value { get; set; }
        public List<T> AvailableValues { get; }

        public bool IsSupportedOnThisDevice()
        {
            return _supported;
        }
    }

    public class DataSource : IDisposable
    {
        private readonly TwIdentity _identity;
        private readonly Control _owner;

        internal DataSource(TwIdentity identity, Control owner)
        {
            _identity = identity;
            _owner = owner;
        }

        public event EventHandler<ErrorEventArgs> OnErrorEvent;

        public Capability<float> Resolution { get; } = new Capability<float>(200f, true, 100f, 150f, 200f, 300f, 600f);
        public Capability<TwSS> PageSize { get; } = new Capability<TwSS>(TwSS.None, true, TwSS.None, TwSS.A4, TwSS.USLetter);
        public Capability<TwPixelType> ColorMode { get; } = new Capability<TwPixelType>(TwPixelType.RGB, true, TwPixelType.Gray, TwPixelType.RGB);
        public Capability<int> PixelDepth { get; } = new Capability<int>(24, true, 8, 24);
        public Capability<TwSX> TransferMechanism { get; } = new Capability<TwSX>(TwSX.Native, true, TwSX.Native, TwSX.File);
        public Capability<bool> UseFeeder { get; } = new Capability<bool>(false, true, false, true);
        public Capability<bool> UseDuplex { get; } = new Capability<bool>(false, true, false, true);

        /// <summary>Every stand-in scanner has a document feeder.</summary>
        public bool HasFeeder => true;

        public SourceSettings Settings { get; } = new SourceSettings();

        /// <summary>
        /// Acquires the sheets and hands the collector to onFinished on the owner window's thread,
        /// as a driver's message does.
        /// </summary>
        public void AcquireAsync(Action<ImageCollector> onFinished, bool showUI, bool closeUIAfterAcquire)
        {
            var collector = new ImageCollector();
            try
            {
                Scan(collector);
            }
            catch (Exception ex) when (OnErrorEvent != null)
            {
                collector.Dispose();
                OnErrorEvent(this, new ErrorEventArgs(ex));
                return;
            }
            if (_owner != null && _owner.IsHandleCreated)
            {
                _owner.BeginInvoke(onFinished, collector);
            }
            else
            {
                onFinished(collector);
            }
        }

        /// <summary>
        /// transferMechanism, showUI and closeUIAfterAcquire are ignored in this stub, and pages
        /// always arrive as in-memory bitmaps; under TWAIN's file transfer mechanism the driver
        /// itself writes each image to disk.
        /// </summary>
        public void Acquire(ImageCollector collector, bool showUI, bool closeUIAfterAcquire, TwSX transferMechanism, int imageCount)
        {
            Scan(collector, imageCount);
            collector.AcquisitionFinished();
        }

        /// <summary>
        /// With the feeder every sheet is taken (up to imageCount when that is positive); without
        /// it, the flatbed gives the first sheet only. Gray colour mode gives gray pages.
        /// </summary>
        private void Scan(ImageCollector collector, int imageCount = -1)
        {
            var sheets = Directory.GetFiles(_identity.Version.Info)
                .Where(f => ImageExtensions.Contains(Path.GetExtension(f).ToLowerInvariant()))
                .OrderBy(f => f, StringComparer.Ordinal).ToList();
            int count = UseFeeder.Value ? sheets.Count : Math.Min(1, sheets.Count);
            if (imageCount > 0)
            {
                count = Math.Min(count, imageCount);
            }
            foreach (var sheet in sheets.Take(count))
            {
                Bitmap page;
                using (var image = Image.FromFile(sheet))
                {
                    page = new Bitmap(image);
                }
                if (ColorMode.Value == TwPixelType.Gray)
                {
                    ToGray(page);
                }
                page.SetResolution(Resolution.Value, Resolution.Value);
                collector.Add(page);
            }
        }

        private static readonly string[] ImageExtensions = { ".jpg", ".jpeg", ".png", ".bmp", ".gif", ".tif", ".tiff" };

        private static void ToGray(Bitmap page)
        {
            var area = new Rectangle(0, 0, page.Width, page.Height);
            var data = page.LockBits(area, ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb);
            var pixels = new byte[data.Stride * data.Height];
            Marshal.Copy(data.Scan0, pixels, 0, pixels.Length);
            for (int i = 0; i + 3 < pixels.Length; i += 4)
            {
                byte gray = (byte)((pixels[i] * 114 + pixels[i + 1] * 587 + pixels[i + 2] * 299) / 1000);
                pixels[i] = pixels[i + 1] = pixels[i + 2] = gray;
            }
            Marshal.Copy(pixels, 0, data.Scan0, pixels.Length);
            page.UnlockBits(data);
        }

        /// <summary>
        /// Releases nothing in this stub; closing a real TWAIN source (MSG_CLOSEDS) ends its
        /// session with the driver, so it has to be opened again before another acquisition.
        /// </summary>
        public void Dispose()
        {
        }

        public class ErrorEventArgs : EventArgs
        {
            public ErrorEventArgs(Exception info)
            {
                Info = info;
            }

            public Exception Info { get; }
        }

        public class ScanningFinishedEventArgs : EventArgs
        {
        }
    }

    public class SourceSettings
    {
        public TransferSettings Transfer { get; } = new TransferSettings();
    }

    public class TransferSettings
    {
        public FileFormatSetting ImageFileFormat { get; } = new FileFormatSetting();
    }

    public class FileFormatSetting
    {
        public List<TwFF> SupportedValues { get; } = new List<TwFF> { TwFF.Tiff, TwFF.Bmp, TwFF.Jfif, TwFF.Png };
    }

    /// <summary>The pages of one acquisition, in scan order.</summary>
    public class ImageCollector : IDisposable
    {
        protected readonly List<Bitmap> Pages = new List<Bitmap>();

        public int Count => Pages.Count;

        internal void Add(Bitmap page)
        {
            Pages.Add(page);
        }

        internal virtual void AcquisitionFinished()
        {
        }

        public void SaveAllToJpegs(List<string> paths, int quality)
        {
            var parameters = new EncoderParameters(1);
            parameters.Param[0] = new EncoderParameter(System.Drawing.Imaging.Encoder.Quality, (long)quality);
            SaveAll(paths, "image/jpeg", parameters);
        }

        public void SaveAllToPngs(List<string> paths, int quality)
        {
            SaveAll(paths, "image/png", null);
        }

        public void SaveAllToTiffs(List<string> paths, EncoderValue compression)
        {
            var parameters = new EncoderParameters(1);
            parameters.Param[0] = new EncoderParameter(System.Drawing.Imaging.Encoder.Compression, (long)compression);
            SaveAll(paths, "image/tiff", parameters);
        }

        private void SaveAll(List<string> paths, string mimeType, EncoderParameters parameters)
        {
            var codec = ImageCodecInfo.GetImageEncoders().First(c => c.MimeType == mimeType);
            for (int i = 0; i < Pages.Count; i++)
            {
                var stream = new MemoryStream();
                Pages[i].Save(stream, codec, parameters);
                File.WriteAllBytes(paths[i], WithResolution(stream.ToArray(), Pages[i]));
            }
        }

        /// <summary>
        /// A scanner's JPEG carries its resolution; Mono's encoder leaves the JFIF density unset,
        /// so it is written here (units 1: dots per inch).
        /// </summary>
        internal static byte[] WithResolution(byte[] image, Bitmap page)
        {
            if (image.Length > 17 && image[6] == 'J' && image[7] == 'F' && image[8] == 'I' && image[9] == 'F')
            {
                image[13] = 1;
                image[14] = image[16] = (byte)((int)page.HorizontalResolution >> 8);
                image[15] = image[17] = (byte)(int)page.HorizontalResolution;
            }
            return image;
        }

        public virtual void Dispose()
        {
            Pages.ForEach(p => p.Dispose());
            Pages.Clear();
        }
    }
}

namespace TwainScanning.Collectors
{
    using PdfSharp.Drawing;
    using PdfSharp.Pdf;

    /// <summary>
    /// Collects the pages of one acquisition into a PDF file, one page per image, each page sized
    /// to its image and stored as JPEG at the given quality. No file is written when no page came.
    /// </summary>
    public class ImageCollectorPdf : ImageCollector
    {
        private readonly string _pdfPath;
        private readonly int _jpegQuality;

        /// <param name="options">Not read by the stand-in; its callers pass Nothing.</param>
        public ImageCollectorPdf(string pdfPath, int jpegQuality, object options)
        {
            _pdfPath = pdfPath;
            _jpegQuality = jpegQuality;
        }

        internal override void AcquisitionFinished()
        {
            if (Count == 0)
            {
                return;
            }
            var jpeg = ImageCodecInfo.GetImageEncoders().First(c => c.MimeType == "image/jpeg");
            var parameters = new EncoderParameters(1);
            parameters.Param[0] = new EncoderParameter(System.Drawing.Imaging.Encoder.Quality, (long)_jpegQuality);
            using (var document = new PdfDocument())
            {
                foreach (var page in Pages)
                {
                    var stream = new MemoryStream();
                    page.Save(stream, jpeg, parameters);
                    var image = XImage.FromStream(new MemoryStream(WithResolution(stream.ToArray(), page)));
                    var pdfPage = document.AddPage();
                    pdfPage.Width = XUnit.FromPoint(image.PointWidth);
                    pdfPage.Height = XUnit.FromPoint(image.PointHeight);
                    using (var gfx = XGraphics.FromPdfPage(pdfPage))
                    {
                        gfx.DrawImage(image, 0, 0);
                    }
                }
                document.Save(_pdfPath);
            }
        }
    }
}
