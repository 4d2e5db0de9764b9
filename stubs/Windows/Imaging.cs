// Stands in for the Windows Runtime: Windows.Graphics.Imaging through SkiaSharp, and the XAML bitmaps.
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.WindowsRuntime;
using SkiaSharp;
using Windows.Graphics.Imaging;
using Windows.Storage.Streams;

namespace Windows.Graphics.Imaging
{
    public enum BitmapPixelFormat { Bgra8 = 87 }

    public enum BitmapAlphaMode { Straight = 1, Ignore }

    public enum ExifOrientationMode { RespectExifOrientation = 1 }

    public enum ColorManagementMode { ColorManageToSRgb = 1 }

    public sealed class BitmapTransform { }

    public sealed class PixelDataProvider(byte[] pixels)
    {
        public byte[] DetachPixelData() => pixels;
    }

    public sealed class BitmapDecoder
    {
        readonly SKBitmap bitmap;

        BitmapDecoder(SKBitmap bitmap) => this.bitmap = bitmap;

        // Decodes to straight BGRA8 in sRGB, leaving the stream open. EXIF orientation is not applied.
        public static Task<BitmapDecoder> CreateAsync(IRandomAccessStream stream)
        {
            using var codec = SKCodec.Create(new SKManagedStream(stream.AsStreamForRead(), false));
            var info = new SKImageInfo(codec.Info.Width, codec.Info.Height, SKColorType.Bgra8888, SKAlphaType.Unpremul, SKColorSpace.CreateSrgb());
            return Task.FromResult(new BitmapDecoder(SKBitmap.Decode(codec, info)));
        }

        public BitmapPixelFormat BitmapPixelFormat => BitmapPixelFormat.Bgra8;

        public BitmapAlphaMode BitmapAlphaMode => BitmapAlphaMode.Straight;

        public uint OrientedPixelWidth => (uint)bitmap.Width;

        public uint OrientedPixelHeight => (uint)bitmap.Height;

        public Task<PixelDataProvider> GetPixelDataAsync(BitmapPixelFormat pixelFormat, BitmapAlphaMode alphaMode, BitmapTransform transform,
            ExifOrientationMode exifOrientationMode, ColorManagementMode colorManagementMode) =>
            Task.FromResult(new PixelDataProvider(bitmap.Bytes));
    }

    // Encodes JPEG only.
    public sealed class BitmapEncoder
    {
        readonly IRandomAccessStream stream;
        SKBitmap bitmap;

        BitmapEncoder(IRandomAccessStream stream) => this.stream = stream;

        public static Guid JpegEncoderId { get; } = Guid.NewGuid();

        public static Task<BitmapEncoder> CreateAsync(Guid encoderId, IRandomAccessStream stream) => Task.FromResult(new BitmapEncoder(stream));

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
