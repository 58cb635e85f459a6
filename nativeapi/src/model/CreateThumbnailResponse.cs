/*
 * Reply for imageThumbnail, listing thumbnail paths in input order.
 */
using System.Collections.Generic;

namespace nativeapi.model
{
    class CreateThumbnailResponse
    {
        public List<string> pathList { get; set; }
    }
}
