/*
 * Converts between streams, raw BGRA byte arrays and WriteableBitmap objects, and applies
 * resizing, per-pixel colour effects and JPEG saving. Decoding funnels through
 * FromRandomAccessStreamAsync into FromArray. Each effect copies the pixel buffer, rewrites the
 * colour bytes through Apply and builds a new bitmap, so the input bitmap is left as it was.
 * Composite effects chain the synchronous Map-based effects and finish with the asynchronous
 * vignette, while saving resizes, encodes to JPEG in memory and passes the rewound stream to the
 * storage layer.
 */
using System;
using System.Runtime.InteropServices.WindowsRuntime;
using System.Threading.Tasks;
using Windows.Graphics.Imaging;
using Windows.Storage.Streams;
using Windows.UI.Xaml.Media.Imaging;
using System.IO;
using Dorvelia.Storage;
using Windows.Storage;

namespace Dorvelia.Media
{
    public enum ImageFormat { Jpeg }

    public enum ImageDirectories { PicturesLibrary }

    public static class WriteableBitmapExtensions
    {
        public static async Task<WriteableBitmap> FromStreamAsync(Stream stream)
        {
            // BitmapDecoder requires an IRandomAccessStream, so copy the data into
            // an in-memory stream:

            stream.Seek(0, SeekOrigin.Begin);
            // The array is sized from stream.Length after rewinding, so the stream must support
            // Seek and Length.
            var streamData = new byte[stream.Length];
            stream.Read(streamData, 0, streamData.Length);

            var buffer = streamData.AsBuffer();
            using var bufferStream = new InMemoryRandomAccessStream();
            await bufferStream.WriteAsync(buffer);
            
            // WriteAsync leaves the position at the end, and rewinding lets the decoder start at
            // the first byte.
            bufferStream.Seek(0);

            return await FromRandomAccessStreamAsync(bufferStream);
        }
        /// <summary>
        /// Unlike the Stream overload, this one does not rewind, so decoding starts at the stream's
        /// current position.
        /// </summary>
        public static async Task<WriteableBitmap> FromStreamAsync(this IRandomAccessStream stream)
        {
            return await FromRandomAccessStreamAsync(stream);
        }

        public async static Task<WriteableBitmap> FromRandomAccessStreamAsync(IRandomAccessStream stream)
        {
            var decoder = await BitmapDecoder.CreateAsync(stream);
            var transform = new BitmapTransform { };
            // Pixels come back as premultiplied Bgra8, rotated by the EXIF orientation and
            // converted to sRGB, which is the layout FromArray and Apply work on.
            var bitmap = await decoder.GetPixelDataAsync(
                BitmapPixelFormat.Bgra8,
                BitmapAlphaMode.Premultiplied,
                transform,
                ExifOrientationMode.RespectExifOrientation,
                ColorManagementMode.ColorManageToSRgb);
            var pixelsData = bitmap.DetachPixelData();
            // Oriented dimensions are used because EXIF rotation can swap width and height; a
            // 4000x3000 frame tagged as rotated 90 degrees yields 3000x4000 pixels.
            return FromArray((int)decoder.OrientedPixelWidth, (int)decoder.OrientedPixelHeight, pixelsData);
        }

        /// <summary>
        /// The array is expected to hold width*height*4 BGRA bytes, row by row.
        /// </summary>
        public static WriteableBitmap FromArray(int width, int height, byte[] array)
        {
            // create target bitmap canvas
            var writeableBitmap = new WriteableBitmap(width, height);

            // fill the bitmap
            using (var stream = writeableBitmap.PixelBuffer.AsStream())
            {
                stream.Seek(0, SeekOrigin.Begin);
                stream.Write(array, 0, array.Length);
            }
            return writeableBitmap;
        }


        public static WriteableBitmap Resize(this WriteableBitmap bmp, int destWidth, int destHeight)
        {
            int sourceWidth = bmp.PixelWidth;
            int sourceHeight = bmp.PixelHeight;

            // At the same size the same instance is returned, not a copy.
            if (sourceWidth == destWidth && sourceHeight == destHeight)
            {
                return bmp;
            }

            // This is the managed Array which holds the array of data
            byte[] sourcePixels = bmp.PixelBuffer.ToArray();

            byte[] destPixels = new byte[destWidth * destHeight * 4];

            // Nearest-neighbour scaling takes the source pixel at the scaled position, truncated
            // down; with source width 4 and destination width 2, x_ratio is 2, so destination
            // columns 0 and 1 read source columns 0 and 2.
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

        public static WriteableBitmap EffectGrayscale(this WriteableBitmap bmp) =>
            Map(bmp, (i, k, c, y) => y);

        public static WriteableBitmap EffectNegative(this WriteableBitmap bmp) =>
            Map(bmp, (i, k, c, y) => 255 - c);

        // Blue, green and red get -20, +10 and +40: a brown tint with R >= G >= B.
        public static WriteableBitmap EffectSepia(this WriteableBitmap bmp) =>
            Map(bmp, (i, k, c, y) => y - 20 + 30 * k);

        /// <summary>
        /// Value 0 keeps the colours, -1 collapses each channel to the luminance y, and positive
        /// values push channels away from gray; Apply clamps the results.
        /// </summary>
        public static WriteableBitmap EffectSaturation(this WriteableBitmap bmp, double value) =>
            Map(bmp, (i, k, c, y) => y + (c - y) * (1 + value));

        /// <summary>
        /// Scales each channel's distance from mid-gray 128; value 0 keeps the image and -1 turns
        /// every channel to 128.
        /// </summary>
        public static WriteableBitmap EffectContrast(this WriteableBitmap bmp, double value) =>
            Map(bmp, (i, k, c, y) => 128 + (c - 128) * (1 + value));

        /// <summary>
        /// Rounds each channel to the nearest multiple of value; c is a double, so with value 64 a
        /// byte of 100 gives 100/64 = 1.5625, which rounds to 2 and yields 128.
        /// </summary>
        public static WriteableBitmap EffectPosterize(this WriteableBitmap bmp, byte value) =>
            Map(bmp, (i, k, c, y) => Math.Round(c / value) * value);

        // Darkens each pixel by 1 - value * (d / dmax)^2, d being its distance from the centre and dmax the
        // half-diagonal. Only the pixel loop leaves the calling thread.
        public static async Task<WriteableBitmap> EffectVignettingAsync(this WriteableBitmap bmp, double value)
        {
            int width = bmp.PixelWidth;
            int height = bmp.PixelHeight;
            byte[] pixels = bmp.PixelBuffer.ToArray();
            double dmaxSquared = (width * width + height * height) / 4.0;
            await Task.Run(() => Apply(pixels, (i, k, c, y) =>
            {
                // i/4 is the pixel number, its remainder and quotient by width give column and
                // row, and the 0.5 measures from the pixel centre; for a 4x2 image dmaxSquared is
                // 5 and pixel 0 has dx = -1.5, dy = -0.5, so with value 0.8 the factor is 1 -
                // 0.8*2.5/5 = 0.6.
                double dx = i / 4 % width + 0.5 - width / 2.0;
                double dy = i / 4 / width + 0.5 - height / 2.0;
                // Math.Max stops the factor going negative when value exceeds 1.
                return c * Math.Max(0, 1 - value * (dx * dx + dy * dy) / dmaxSquared);
            }));
            return FromArray(width, height, pixels);
        }

        /// <summary>
        /// Saturation and contrast run on the calling thread, each making a new bitmap, before the
        /// vignette.
        /// </summary>
        public static Task<WriteableBitmap> EffectToycameraAsync(this WriteableBitmap bmp) =>
            bmp.EffectSaturation(0.6).EffectContrast(0.3).EffectVignettingAsync(0.8);

        // The look of an 1860s photograph.
        public static Task<WriteableBitmap> EffectBakumatsuAsync(this WriteableBitmap bmp) =>
            bmp.EffectSepia().EffectContrast(0.4).EffectVignettingAsync(0.7);

        public static async Task<StorageFile> SaveAsync(this WriteableBitmap bmp, ImageFormat format, ImageDirectories directory,
            string fileName, int width, int height)
        {
            // Reading from the resized bitmap makes the buffer length match the width and height
            // given to SetPixelData.
            byte[] pixels = bmp.Resize(width, height).PixelBuffer.ToArray();
            using var stream = new InMemoryRandomAccessStream();
            var encoder = await BitmapEncoder.CreateAsync(BitmapEncoder.JpegEncoderId, stream);
            encoder.SetPixelData(BitmapPixelFormat.Bgra8, BitmapAlphaMode.Ignore, (uint)width, (uint)height, 96, 96, pixels);
            await encoder.FlushAsync();
            // The encoder leaves the position at the end, so the stream is rewound before the save
            // reads it.
            stream.Seek(0);
            // The ".jpg" extension is appended here, so fileName is given without one.
            return await StorageExtensions.SaveToPicturesLibraryAsync(fileName + ".jpg", stream);
        }

        // A new bitmap whose B, G and R bytes (k = 0, 1, 2) become f(pixel index, k, byte, luminance); alpha is kept.
        static WriteableBitmap Map(WriteableBitmap bmp, Func<int, int, double, double, double> f) =>
            FromArray(bmp.PixelWidth, bmp.PixelHeight, Apply(bmp.PixelBuffer.ToArray(), f));

        /// <summary>
        /// Rewrites the array in place and returns it; only bytes i to i+2 go through f, with alpha
        /// at i+3 untouched, and results are rounded and clamped to 0..255 before the byte cast.
        /// </summary>
        static byte[] Apply(byte[] pixels, Func<int, int, double, double, double> f)
        {
            for (int i = 0; i < pixels.Length; i += 4)
            {
                // Rec. 601 luma weights in BGR byte order, computed before any channel changes so
                // all three calls to f see the same y.
                double y = 0.114 * pixels[i] + 0.587 * pixels[i + 1] + 0.299 * pixels[i + 2];
                for (int k = 0; k < 3; k++)
                {
                    pixels[i + k] = (byte)Math.Round(Math.Clamp(f(i, k, pixels[i + k], y), 0, 255));
                }
            }
            return pixels;
        }
    }
}
