/*
 * Rotation job: angle 90 or 270 rotates each file in pathList in place.
 */
using System.Collections.Generic;

namespace nativeapi.model
{
    public class RotateImageRequest
    /*
     * Request object for RotateImage
      */
    {
        public int angle { get; set; }
        public List<string> pathList { get; set; }
    }
}
