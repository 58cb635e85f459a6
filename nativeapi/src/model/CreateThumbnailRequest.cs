/*
 * Thumbnail job: each image in pathList gets a same-named thumbnail in outputDir, which must
 * already exist.
 */
namespace nativeapi.model
{
    using System.Collections.Generic;

    public class CreateThumbnailRequest
    /*
     * Request object for CreateThumbnail
      */
    {
        public string outputDir { get; set; }
        public List<string> pathList { get; set; }
    }
}
