using System;
using System.Runtime.InteropServices.WindowsRuntime;
using System.Threading.Tasks;
using Windows.Graphics.Imaging;
using Windows.Storage.Streams;
using Windows.UI.Xaml.Media.Imaging;
using System.IO;

namespace Dorvelia.Media
{
    public static class WriteableBitmapExtensions
    {
        public static async Task<WriteableBitmap> FromStreamAsync(Stream stream)
        {
            // BitmapDecoder requires an IRandomAccessStream, so copy the data into
            // an in-memory stream:

            stream.Seek(0, SeekOrigin.Begin);
            var streamData = new byte[stream.Length];
            // A single Read call is relied on to fill the whole array; the stream must be seekable
            // and report its Length.
            stream.Read(streamData, 0, streamData.Length);

            var buffer = streamData.AsBuffer();
            var bufferStream = new InMemoryRandomAccessStream();
            await bufferStream.WriteAsync(buffer);
            
            // Rewind after writing, otherwise the decoder starts reading at the end of the data.
            bufferStream.Seek(0);

            return await FromRandomAccessStreamAsync(bufferStream);
        }
        /// <summary>
        /// Random-access streams already suit BitmapDecoder, so no copy is made.
        /// </summary>
        public static async Task<WriteableBitmap> FromStreamAsync(IRandomAccessStream stream)
        {
            return await FromRandomAccessStreamAsync(stream);
        }

        public async static Task<WriteableBitmap> FromRandomAccessStreamAsync(IRandomAccessStream stream)
        {
            var decoder = await BitmapDecoder.CreateAsync(stream);
            var transform = new BitmapTransform { };
            var bitmap = await decoder.GetPixelDataAsync(
                decoder.BitmapPixelFormat,
                decoder.BitmapAlphaMode,
                transform,
                ExifOrientationMode.RespectExifOrientation,
                ColorManagementMode.ColorManageToSRgb);
            var pixelsData = bitmap.DetachPixelData();
            // Oriented sizes are used because the pixels were decoded with EXIF orientation
            // applied, so a rotated photo has width and height swapped.
            return FromArray((int)decoder.OrientedPixelWidth, (int)decoder.OrientedPixelHeight, pixelsData);
        }

        public static WriteableBitmap FromArray(int width, int height, byte[] array)
        {
            // create target bitmap canvas
            var writeableBitmap = new WriteableBitmap(width, height);

            // fill the bitmap
            using (var stream = writeableBitmap.PixelBuffer.AsStream())
            {
                stream.Seek(0, SeekOrigin.Begin);
                // The array length must not exceed the pixel buffer size (width * height * 4).
                stream.Write(array, 0, array.Length);
            }
            return writeableBitmap;
        }


        public static WriteableBitmap Resize(this WriteableBitmap bmp, int destWidth, int destHeight)
        {
            int sourceWidth = bmp.PixelWidth;
            int sourceHeight = bmp.PixelHeight;

            // Same size returns the same instance rather than a copy, so callers may get back the
            // bitmap they passed in.
            if (sourceWidth == destWidth && sourceHeight == destHeight)
            {
                return bmp;
            }

            // This is the managed Array which holds the array of data
            byte[] sourcePixels = bmp.PixelBuffer.ToArray();

            // Four bytes per pixel, matching the WriteableBitmap pixel buffer layout that
            // FromArray writes into.
            byte[] destPixels = new byte[destWidth * destHeight * 4];

            // Truncating source = dest * ratio picks the nearest-lower source pixel; e.g. 100 ->
            // 40 wide gives ratio 2.5, so dest x 3 reads source x 7, and the index stays below the
            // source width.
            float x_ratio = (float)sourceWidth / destWidth;
            float y_ratio = (float)sourceHeight / destHeight;

            for (int yindex = 0; yindex < destHeight; yindex++)
            {
                for (int xindex = 0; xindex < destWidth; xindex++)
                {
                    int destIndex = (yindex * destWidth + xindex) * 4;
                    float sourcex = xindex * x_ratio;
                    float sourcey = yindex * y_ratio;

                    int x = (int)sourcex;
                    int y = (int)sourcey;

                    int index = (y * sourceWidth + x) * 4;

                    destPixels[destIndex] = sourcePixels[index];
                    destPixels[destIndex + 1] = sourcePixels[index + 1];
                    destPixels[destIndex + 2] = sourcePixels[index + 2];
                    destPixels[destIndex + 3] = sourcePixels[index + 3];
                }
            }

            return FromArray(destWidth, destHeight, destPixels);
        }
    }
}
