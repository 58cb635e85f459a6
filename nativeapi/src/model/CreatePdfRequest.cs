/*
 * One PDF job: each image in pathList becomes a page of the PDF saved to outFilePath.
 */
namespace nativeapi.model
{
    using System.Collections.Generic;

    public class CreatePdfRequest
    /*
     * Request object for CreatePDF
      */
    {
        public List<string> pathList { get; set; }
        public string outFilePath { get; set; }
    }
}
