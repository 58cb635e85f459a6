/*
 * JSON payload for imageToPdf: a list of independent PDF jobs.
 */
using System.Collections.Generic;

namespace nativeapi.model
{
    public class CreatePdfBatchRequest
    /*
     * Request object for CreatePDF
      */
    {
        public List<CreatePdfRequest> requestList { get; set; }
    }
}
