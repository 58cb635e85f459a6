/*
 * Tests call ImageUtil.processCommand directly with JSON serialized from anonymous objects, and
 * they capture the resolve and reject callbacks. Images are generated as PNGs with a red left half
 * and a blue right half. The colour of one pixel after a command therefore shows where each half
 * went. Rotation, thumbnails and PDF building are checked by reading the written files back.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using Newtonsoft.Json;
using PdfSharp.Pdf.IO;
using Xunit;

namespace nativeapi.Tests
{
    /// <summary>The image commands, as Program hands them on once the licence check is passed.</summary>
    public class ImageCommandTests
    {
        /// <summary>
        /// xUnit creates a new instance for every test, so each test works in a fresh folder.
        /// </summary>
        private readonly string dir = Path.Combine(Path.GetTempPath(), "nativeapi-" + Guid.NewGuid());

        public ImageCommandTests()
        {
            Directory.CreateDirectory(dir);
        }

        /// <summary>A PNG whose left half is red and right half blue.</summary>
        private string MakeImage(string name, int width, int height)
        {
            var path = Path.Combine(dir, name);
            using (var bitmap = new Bitmap(width, height))
            using (var gfx = Graphics.FromImage(bitmap))
            {
                // The blue half starts at width / 2 and is width - width / 2 wide, so an odd width
                // leaves no unpainted column. For a width of 5, red covers 2 pixels and blue
                // covers 3.
                gfx.FillRectangle(Brushes.Red, 0, 0, width / 2, height);
                gfx.FillRectangle(Brushes.Blue, width / 2, 0, width - width / 2, height);
                bitmap.Save(path, ImageFormat.Png);
            }
            return path;
        }

        private static string Run(string command, object request)
        {
            string resolved = null, rejected = null;
            // Any rejection fails the test. An exception thrown inside processCommand is not
            // caught here and passes out of Run.
            ImageUtil.processCommand(command, JsonConvert.SerializeObject(request), r => resolved = r, e => rejected = e);
            Assert.Null(rejected);
            return resolved;
        }

        [Fact]
        public void RotateTurnsByNinetyOrTwoSeventyAndReencodesAsJpeg()
        {
            var ninety = MakeImage("a.png", 40, 20);
            var twoSeventy = MakeImage("b.png", 40, 20);
            var oneEighty = MakeImage("c.png", 40, 20);
            // Rotation resolves with an empty JSON object and rewrites each listed file in place.
            Assert.Equal("{}", Run("imageRotate", new { angle = 90, pathList = new[] { ninety } }));
            Run("imageRotate", new { angle = 270, pathList = new[] { twoSeventy } });
            Run("imageRotate", new { angle = 180, pathList = new[] { oneEighty } });

            using (var image = new Bitmap(ninety))
            {
                // A turn of 90 degrees swaps the sides, so 40x20 becomes 20x40. The file is now
                // JPEG although it keeps its .png name. Red at (10, 5), in the top half, shows the
                // turn was clockwise.
                Assert.Equal(new Size(20, 40), image.Size);
                Assert.Equal(ImageFormat.Jpeg, image.RawFormat);
                Assert.True(image.GetPixel(10, 5).R > 200, "90 degrees clockwise puts the red left half on top");
            }
            using (var image = new Bitmap(twoSeventy))
            {
                Assert.Equal(new Size(20, 40), image.Size);
                Assert.True(image.GetPixel(10, 35).R > 200, "270 degrees puts the red left half at the bottom");
            }
            using (var image = new Bitmap(oneEighty))
            {
                // At 180 the size stays 40x20 and (5, 10) is still red, so the pixels do not move,
                // yet the file is still encoded again as JPEG.
                Assert.Equal(new Size(40, 20), image.Size);
                Assert.Equal(ImageFormat.Jpeg, image.RawFormat);
                Assert.True(image.GetPixel(5, 10).R > 200, "180 leaves the pixels where they were");
            }
        }

        [Fact]
        public void ThumbnailScalesTheLongerSideTo256AndRoundsOddSidesUp()
        {
            // The longer side becomes 256 and the other side scales by the same ratio. 1000x750
            // gives 256x192. 754x1000 gives 754 * 0.256 = 193.02, and the test expects 194.
            var wide = MakeImage("wide.png", 1000, 750);
            var odd = MakeImage("odd.png", 754, 1000);
            var outputDir = Directory.CreateDirectory(Path.Combine(dir, "thumbs")).FullName;
            var response = JsonConvert.DeserializeAnonymousType(
                Run("imageThumbnail", new { outputDir, pathList = new[] { wide, odd } }),
                new { pathList = new List<string>() });

            // Each thumbnail keeps its source file name, is written into outputDir and is listed
            // in the answer in request order.
            Assert.Equal(new[] { Path.Combine(outputDir, "wide.png"), Path.Combine(outputDir, "odd.png") }, response.pathList);
            using (var image = new Bitmap(response.pathList[0]))
            {
                Assert.Equal(new Size(256, 192), image.Size);
                Assert.Equal(ImageFormat.Jpeg, image.RawFormat);
            }
            using (var image = new Bitmap(response.pathList[1]))
            {
                Assert.Equal(new Size(194, 256), image.Size);
            }
        }

        [Fact]
        public void ThumbnailFailsWhenTheOutputDirIsMissing()
        {
            var image = MakeImage("x.png", 10, 10);
            var missing = Path.Combine(dir, "missing");
            // A missing output folder is thrown as an Exception out of processCommand, not passed
            // to reject, and the message includes the folder path.
            var error = Assert.Throws<Exception>(() => Run("imageThumbnail", new { outputDir = missing, pathList = new[] { image } }));
            Assert.Equal("Directory " + missing + " does not exist!", error.Message);
        }

        [Fact]
        public void ToPdfWritesOnePdfPerRequestWithOnePagePerImageInOrder()
        {
            var small = MakeImage("small.png", 30, 20);
            var large = MakeImage("large.png", 90, 60);
            var first = Path.Combine(dir, "first.pdf");
            var second = Path.Combine(dir, "second.pdf");
            // Each entry in requestList makes one PDF at its outFilePath from its own pathList.
            Run("imageToPdf", new
            {
                requestList = new[]
                {
                    new { pathList = new[] { small, large }, outFilePath = first },
                    new { pathList = new[] { large }, outFilePath = second }
                }
            });

            var pdf = PdfReader.Open(first, PdfDocumentOpenMode.Import);
            Assert.Equal(2, pdf.PageCount);
            // Pages follow list order, and page width follows image size, so the 90-pixel image
            // gives a wider page than the 30-pixel one.
            Assert.True(pdf.Pages[0].Width.Point < pdf.Pages[1].Width.Point);
            Assert.Equal(1, PdfReader.Open(second, PdfDocumentOpenMode.Import).PageCount);
        }

        [Fact]
        public void UnknownImageCommandIsRejected()
        {
            string rejected = null;
            // An unknown command name is passed to reject with the same text that MainForm uses.
            ImageUtil.processCommand("imageBlur", "{}", r => { }, e => rejected = e);
            Assert.Equal("ScanApi: Command not found: imageBlur", rejected);
        }
    }
}
