namespace nativeapi.model
{
    public class ScanRequest
    /*
     * Request object to contain info needed to scan a document
     * 
     */
    {
        /// <summary>
        /// scanner.name must match a TWAIN product name exactly.
        /// </summary>
        public ScanProfile scanProfile { get; set; }

        // output path for scanned images (jpegs)
        public string imageOutputPath { get; set; }

    }

    public class ScanProfile
    {
        public Scanner scanner { get; set; }
        public bool showDialog { get; set; }
        public bool keepDialogOpen { get; set; }
        public bool grayScale { get; set; }
        public bool useADF { get; set; }
        public bool useDuplex { get; set; }
        /// <summary>
        /// Raw TWAIN TwSS numeric code.
        /// </summary>
        public int pageSize { get; set; }
    }
}
