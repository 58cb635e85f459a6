/*
 * Runs the image commands: rotating images in place as JPEG, writing 256-pixel thumbnails into an
 * output directory, and combining images into PDF files. processCommand deserializes the JSON into
 * the request type for the command, calls one worker and hands resolve either "{}" or the
 * serialized response. Any other command name goes to reject. rotateImage and createThumbnail both
 * encode through GetEncoderInfo at JPEG quality 85. Nothing here catches exceptions, so a failing
 * file stops the batch partway and the exception reaches the caller.
 */
using nativeapi.model;
using Newtonsoft.Json;
using PdfSharp.Drawing;
using PdfSharp.Pdf;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;

namespace nativeapi
{
    public class ImageUtil
    {
        /// <summary>
        /// Reply body for commands that return no data (rotate and PDF).
        /// </summary>
        private static string emptyJsonObject = "{}";

        /// <summary>
        /// Command names are matched exactly and case-sensitively, so "imagerotate" falls through
        /// to reject.
        /// </summary>
        public static void processCommand(string command, string jsonObj, ScanApi.ResolveDelegate resolve, ScanApi.RejectDelegate reject)
        {
            if (command == "imageRotate")
            {
                RotateImageRequest request = JsonConvert.DeserializeObject<RotateImageRequest>(jsonObj);
                rotateImage(request);
                resolve(emptyJsonObject);
            }
            else if (command == "imageThumbnail")
            {
                CreateThumbnailRequest request = JsonConvert.DeserializeObject<CreateThumbnailRequest>(jsonObj);
                CreateThumbnailResponse response = createThumbnail(request);
                resolve(JsonConvert.SerializeObject(response));
            }
            else if (command == "imageToPdf")
            {
                CreatePdfBatchRequest batchRequest = JsonConvert.DeserializeObject<CreatePdfBatchRequest>(jsonObj);
                createPdf(batchRequest);
                resolve(emptyJsonObject);
            }
            else
            {
                reject("ScanApi: Command not found: " + command);
            }
        }

        private static void rotateImage(RotateImageRequest request)
        {
            foreach (string path in request.pathList)
            {
                RotateFlipType rotateFlip = RotateFlipType.RotateNoneFlipNone;
                // Only 90 and 270 rotate; any other angle, such as 180, keeps RotateNoneFlipNone,
                // and the file is still re-encoded below.
                if (request.angle == 90)
                {
                    rotateFlip = RotateFlipType.Rotate90FlipNone;
                }
                else if (request.angle == 270)
                {
                    rotateFlip = RotateFlipType.Rotate270FlipNone;
                }

                var image = Image.FromFile(path);
                image.RotateFlip(rotateFlip);

                ImageCodecInfo jgpEncoder = GetEncoderInfo("image/jpeg");
                System.Drawing.Imaging.Encoder myEncoder =
                    System.Drawing.Imaging.Encoder.Quality;
                EncoderParameters myEncoderParameters = new EncoderParameters(1);
                EncoderParameter myEncoderParameter = new EncoderParameter(myEncoder, 85L);
                myEncoderParameters.Param[0] = myEncoderParameter;
                // Writes back over the source path as JPEG, whatever the file's original format
                // was.
                image.Save(path, jgpEncoder, myEncoderParameters);
                image.Dispose();
            }
        }

        /// <summary>
        /// Linear search over the installed GDI+ encoders for an exact MIME type match; returns
        /// null if none matches.
        /// </summary>
        private static ImageCodecInfo GetEncoderInfo(String mimeType)
        {
            int j;
            ImageCodecInfo[] encoders;
            encoders = ImageCodecInfo.GetImageEncoders();
            for (j = 0; j < encoders.Length; ++j)
            {
                if (encoders[j].MimeType == mimeType)
                    return encoders[j];
            }
            return null;
        }

        private static CreateThumbnailResponse createThumbnail(CreateThumbnailRequest request)
        {
            List<string> resultList = new List<string>();
            foreach (string path in request.pathList)
            {
                var image = Image.FromFile(path);
                Size size = getThumbnailSize(image);

                // GetThumbnailImage requires an abort delegate and a callback data pointer;
                // ThumbnailCallback never aborts, and IntPtr.Zero is the required value for the
                // data argument.
                Image thumbnail = image.GetThumbnailImage(size.Width, size.Height, ThumbnailCallback, IntPtr.Zero);

                ImageCodecInfo jgpEncoder = GetEncoderInfo("image/jpeg");
                System.Drawing.Imaging.Encoder myEncoder =
                    System.Drawing.Imaging.Encoder.Quality;
                EncoderParameters myEncoderParameters = new EncoderParameters(1);
                EncoderParameter myEncoderParameter = new EncoderParameter(myEncoder, 85L);
                myEncoderParameters.Param[0] = myEncoderParameter;

                // Checked inside the loop, so an empty pathList never checks the directory and
                // returns an empty list, while a missing directory fails on the first image before
                // anything is written.
                if (!Directory.Exists(request.outputDir))
                {
                    throw new Exception("Directory " + request.outputDir + " does not exist!");
                }
                // The thumbnail keeps the source file name, so two inputs with the same name in
                // different folders write the same output file, the later one winning and the path
                // appearing twice in the result.
                string outputPath = Path.Combine(request.outputDir, Path.GetFileName(path));
                thumbnail.Save(outputPath, jgpEncoder, myEncoderParameters);
                image.Dispose();
                thumbnail.Dispose();
                resultList.Add(outputPath);
            }
            return new CreateThumbnailResponse { pathList = resultList };
        }

        /// <summary>
        /// Each request becomes its own PDF, with one page per image in list order.
        /// </summary>
        private static void createPdf(CreatePdfBatchRequest batchRequest)
        {
            foreach (var request in batchRequest.requestList)
            {
                PdfDocument pdfDocument = new PdfDocument();
                foreach (string path in request.pathList)
                {
                    PdfPage pdfPage = new PdfPage();
                    using (var xImage = XImage.FromFile(path))
                    {
                        pdfPage = pdfDocument.Pages.Add(pdfPage);
                        // Sizing the page to the image's size in points lets the image drawn at
                        // the origin fill the page exactly.
                        pdfPage.Width = XUnit.FromPoint(xImage.PointWidth);
                        pdfPage.Height = XUnit.FromPoint(xImage.PointHeight);
                        using (XGraphics gfx = XGraphics.FromPdfPage(pdfPage))
                            gfx.DrawImage(xImage, 0, 0);
                    }
                }
                // Save writes the finished document to outFilePath before Close releases it; the
                // next request starts a fresh document.
                pdfDocument.Save(request.outFilePath);
                pdfDocument.Close();
            }
        }

        /// <summary>
        /// Abort callback for GetThumbnailImage; returning false never cancels it.
        /// </summary>
        public static bool ThumbnailCallback()
        {
            return false;
        }

        /// <summary>
        /// Scales so the longer side becomes 256 pixels, and a square image uses the height branch.
        /// For example, 1000x601 gives a factor of 0.256, width 256, and height 153.856 truncated
        /// to 153, which is odd and becomes 154.
        /// </summary>
        private static Size getThumbnailSize(Image original)
        {
            int originalWidth = original.Width;
            int originalHeight = original.Height;

            double factor;
            if (originalWidth > originalHeight)
            {
                factor = 256.0 / originalWidth;
            }
            else
            {
                factor = 256.0 / originalHeight;
            }

            int width = (int)(originalWidth * factor);
            // Odd sizes are bumped to the next even number. 256 itself is left alone, and a
            // truncated 255 also ends up as 256.
            if (width != 256 && width % 2 == 1) width++;

            int height = (int)(originalHeight * factor);
            if (height != 256 && height % 2 == 1) height++;

            return new Size(width, height);
        }
    }
}
