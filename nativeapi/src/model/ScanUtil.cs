/*
 * Scanner listing types: an empty request and a response of Scanner entries with a numeric id,
 * name, family and manufacturer, plus an ImageType enum with three formats.
 */
using System.Collections.Generic;

namespace nativeapi.model
{
    public class GetAvailableScannersRequest {}
    public class GetAvailableScannersResponse
    {
        public List<Scanner> scanners { get; set; }
    }

    public class Scanner
    {
        public long id { get; set; }
        public string name { get; set; }
        public string family { get; set; }
        public string manufacturer { get; set; }

    }

    public enum ImageType
    {
        JPEG,
        PNG,
        TIFF
    }
}
