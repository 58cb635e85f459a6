/*
 * Response body holding a list of file paths.
 */
using System.Collections.Generic;
using TwainScanning.NativeStructs;

namespace nativeapi.model
{
    public class ScanResponse
    {
        public List<string> pathList { get; set; }
    }
}
