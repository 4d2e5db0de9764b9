// Stands in for the Windows Runtime: Windows.Graphics.Imaging through SkiaSharp, and the XAML bitmaps.
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.WindowsRuntime;
using SkiaSharp;
using Windows.Graphics.Imaging;
using Windows.Storage.Streams;

namespace Windows.Graphics.Imaging
{
    public enum BitmapPixelFormat { Bgra8 }

    public enum BitmapAlphaMode { Premultiplied, Ignore }

    public enum ExifOrientationMode { RespectExifOrientation }

    public enum ColorManagementMode { ColorManageToSRgb }

    public sealed class BitmapTransform { }

    public sealed class PixelDataProvider(byte[] pixels)
    {
        public byte[] DetachPixelData() => pixels;
    }

    // Decodes in sRGB, leaving the stream open. EXIF orientation is not applied.
    public sealed class BitmapDecoder(SKBitmap bitmap)
    {
        public static Task<BitmapDecoder> CreateAsync(IRandomAccessStream stream)
        {
            using var codec = SKCodec.Create(new SKManagedStream(stream.AsStreamForRead(), false));
            return Task.FromResult(new BitmapDecoder(SKBitmap.Decode(codec, codec.Info.WithColorSpace(SKColorSpace.CreateSrgb()))));
        }

        public uint OrientedPixelWidth => (uint)bitmap.Width;

        public uint OrientedPixelHeight => (uint)bitmap.Height;

        /// <summary>
        /// Only alphaMode is used here; the real decoder also applies the transform and honours the
        /// pixel format, orientation and colour-management arguments.
        /// </summary>
        public Task<PixelDataProvider> GetPixelDataAsync(BitmapPixelFormat pixelFormat, BitmapAlphaMode alphaMode, BitmapTransform transform,
            ExifOrientationMode exifOrientationMode, ColorManagementMode colorManagementMode)
        {
            using var pixels = new SKBitmap(bitmap.Info.WithColorType(SKColorType.Bgra8888)
                .WithAlphaType(alphaMode == BitmapAlphaMode.Premultiplied ? SKAlphaType.Premul : SKAlphaType.Unpremul));
            bitmap.PeekPixels().ReadPixels(pixels.PeekPixels());
            return Task.FromResult(new PixelDataProvider(pixels.Bytes));
        }
    }

    // Encodes JPEG only.
    public sealed class BitmapEncoder(IRandomAccessStream stream)
    {
        SKBitmap bitmap;

        /// <summary>
        /// A new random value on each run, unlike the fixed identifier of the real encoder.
        /// </summary>
        public static Guid JpegEncoderId { get; } = Guid.NewGuid();

        public static Task<BitmapEncoder> CreateAsync(Guid encoderId, IRandomAccessStream stream) => Task.FromResult(new BitmapEncoder(stream));

        /// <summary>
        /// The alpha mode and dpi values are ignored here and the pixels are always taken as
        /// unpremultiplied, while the real encoder honours them.
        /// </summary>
        public void SetPixelData(BitmapPixelFormat pixelFormat, BitmapAlphaMode alphaMode, uint width, uint height, double dpiX, double dpiY, byte[] pixels)
        {
            bitmap = new SKBitmap(new SKImageInfo((int)width, (int)height, SKColorType.Bgra8888, SKAlphaType.Unpremul));
            Marshal.Copy(pixels, 0, bitmap.GetPixels(), pixels.Length);
        }

        public Task FlushAsync()
        {
            using var data = bitmap.Encode(SKEncodedImageFormat.Jpeg, 90);
            data.SaveTo(stream.AsStreamForRead());
            return Task.CompletedTask;
        }
    }
}

namespace Windows.UI.Xaml.Media
{
    public class ImageSource { }
}

namespace Windows.UI.Xaml.Media.Imaging
{
    public abstract class BitmapSource : ImageSource
    {
        public int PixelWidth { get; protected set; }

        public int PixelHeight { get; protected set; }

        public override string ToString() => $"{GetType().Name} {PixelWidth}x{PixelHeight}";
    }

    public sealed class BitmapImage : BitmapSource
    {
        public void SetSource(IRandomAccessStream streamSource)
        {
            var decoder = BitmapDecoder.CreateAsync(streamSource).Result;
            (PixelWidth, PixelHeight) = ((int)decoder.OrientedPixelWidth, (int)decoder.OrientedPixelHeight);
        }
    }

    public sealed class WriteableBitmap : BitmapSource
    {
        public WriteableBitmap(int pixelWidth, int pixelHeight)
        {
            (PixelWidth, PixelHeight) = (pixelWidth, pixelHeight);
            PixelBuffer = new byte[pixelWidth * pixelHeight * 4].AsBuffer();
        }

        public IBuffer PixelBuffer { get; }
    }
}
