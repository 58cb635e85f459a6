// Stand-in for the TwainScanning library (not served by any registry): the TWAIN identity and
// the TWAIN constants that nativeapi and BrireNix use, with the TWAIN specification's values.
namespace TwainScanning.NativeStructs
{
    /// <summary>Identity of one source: the stand-in scanner folder it was made from.</summary>
    public struct TwIdentity
    {
        public int Id { get; set; }
        public string ProductName { get; set; }
        public string ProductFamily { get; set; }
        public string Manufacturer { get; set; }
        public ushort ProtocolMajor { get; set; }
        public ushort ProtocolMinor { get; set; }
        public uint SupportedGroups { get; set; }
        public TwVersion Version { get; set; }
    }

    public struct TwVersion
    {
        public string Info { get; set; }
    }

    /// <summary>Page sizes (ICAP_SUPPORTEDSIZES).</summary>
    public enum TwSS : ushort
    {
        None = 0,
        A4 = 1,
        USLetter = 3
    }

    /// <summary>Colour modes (ICAP_PIXELTYPE).</summary>
    public enum TwPixelType : ushort
    {
        BW = 0,
        Gray = 1,
        RGB = 2
    }

    /// <summary>Transfer mechanisms (ICAP_XFERMECH).</summary>
    public enum TwSX : ushort
    {
        Native = 0,
        File = 1
    }

    /// <summary>File formats (ICAP_IMAGEFILEFORMAT).</summary>
    public enum TwFF : ushort
    {
        Tiff = 0,
        Bmp = 2,
        Jfif = 4,
        Png = 7
    }
}
