/*
 * Checks Dorvelia's bitmap helpers and the two StorageExtensions save methods against tiny
 * hand-worked inputs, with bitmaps decoded through SkiaSharp and storage kept on the local file
 * system. StreamOf leaves each stream positioned at its end, so a test seeks before reading unless
 * the helper seeks itself. The save tests call NewPictures first, so that the Pictures library,
 * which the stub takes from the user's My Pictures folder under HOME on Unix, points at a fresh
 * temporary folder.
 */
using System.Runtime.InteropServices.WindowsRuntime;
using Dorvelia.Media;
using Dorvelia.Storage;
using SkiaSharp;
using Windows.Storage;
using Windows.Storage.Streams;
using Xunit;

// One class, so that the tests that point HOME elsewhere run one at a time.
public class DorveliaTests
{
    static readonly byte[] Bytes = { 1, 2, 3, 4, 5, 6 };

    static string NewPictures()
    {
        var home = Directory.CreateTempSubdirectory().FullName;
        Environment.SetEnvironmentVariable("HOME", home);
        return Directory.CreateDirectory(Path.Combine(home, "Pictures")).FullName;
    }

    /// <summary>
    /// Writing leaves the position after the data, at Size.
    /// </summary>
    static async Task<InMemoryRandomAccessStream> StreamOf(byte[] data)
    {
        var stream = new InMemoryRandomAccessStream();
        await stream.WriteAsync(data.AsBuffer());
        return stream;
    }

    [Fact]
    public async Task EachFromCallDecodesThePicture()
    {
        using var picture = new SKBitmap(3, 2);
        picture.SetPixel(2, 1, new SKColor(60, 40, 20, 128));
        var png = picture.Encode(SKEncodedImageFormat.Png, 100).ToArray();
        var stream = await StreamOf(png);
        stream.Seek(0);
        var fromRandomAccess = await stream.FromStreamAsync();
        stream.Seek(0);
        // A .NET stream is read from its start, wherever it stands.
        foreach (var bitmap in new[] { fromRandomAccess, await WriteableBitmapExtensions.FromRandomAccessStreamAsync(stream),
            await WriteableBitmapExtensions.FromStreamAsync(new MemoryStream(png) { Position = 5 }) })
        {
            Assert.Equal((3, 2), (bitmap.PixelWidth, bitmap.PixelHeight));
            // Offset 20 is pixel (2,1), the last of six, and the expected bytes are premultiplied
            // B, G, R, A: 20·128/255 ≈ 10, 40·128/255 ≈ 20, 60·128/255 ≈ 30.
            Assert.Equal(new byte[] { 10, 20, 30, 128 }, bitmap.PixelBuffer.ToArray()[20..]);
        }
    }

    [Fact]
    public void FromArrayFillsTheBitmap()
    {
        // A 1x2 bitmap needs 8 bytes, so the six are followed by their first two.
        var bitmap = WriteableBitmapExtensions.FromArray(1, 2, Bytes.Concat(Bytes[..2]).ToArray());
        Assert.Equal((1, 2), (bitmap.PixelWidth, bitmap.PixelHeight));
        Assert.Equal(new byte[] { 1, 2, 3, 4, 5, 6, 1, 2 }, bitmap.PixelBuffer.ToArray());
    }

    [Fact]
    public void ResizeTakesTheNearestLowerPixelAndKeepsTheSameSize()
    {
        // Five pixels in a row, pixel x holding bytes 4x..4x+3: at half width, dest x 1 reads source x 2.5 -> 2.
        var source = WriteableBitmapExtensions.FromArray(5, 1, Enumerable.Range(0, 20).Select(i => (byte)i).ToArray());
        var resized = source.Resize(2, 1);
        Assert.Equal((2, 1), (resized.PixelWidth, resized.PixelHeight));
        Assert.Equal(new byte[] { 0, 1, 2, 3, 8, 9, 10, 11 }, resized.PixelBuffer.ToArray());
        Assert.Same(source, source.Resize(5, 1));
    }

    [Fact]
    public async Task SaveToPicturesLibraryCopiesFromTheCurrentPosition()
    {
        var pictures = NewPictures();
        var stream = await StreamOf(Bytes);
        // Skipping bytes 0 and 1 leaves {3, 4, 5, 6} for the file.
        stream.Seek(2);
        await StorageExtensions.SaveToPicturesLibraryAsync("a.bin", stream);
        Assert.Equal(Bytes[2..], File.ReadAllBytes(Path.Combine(pictures, "a.bin")));
    }

    [Fact]
    public async Task SaveToFolderCopiesTheWholeStreamOverAnOlderFile()
    {
        var pictures = NewPictures();
        File.WriteAllBytes(Path.Combine(pictures, "b.bin"), new byte[20]);
        // The stream is handed over at its end and the old file is 20 bytes long, so a 6-byte
        // result shows both the seek to 0 and the truncation.
        var file = await StorageExtensions.SaveToFolderAsync(KnownFolders.PicturesLibrary, "b.bin", await StreamOf(Bytes));
        Assert.Equal(Bytes, File.ReadAllBytes(file.Path));
    }

    [Fact]
    public async Task EffectsFollowTheirRulesAndKeepAlphaAndTheSource()
    {
        // Bytes run B, G, R, A, and 159.25 is 0.299·200 + 0.587·150 + 0.114·100.
        var source = WriteableBitmapExtensions.FromArray(1, 1, new byte[] { 100, 150, 200, 9 }); // luminance 159.25
        Assert.Equal(new byte[] { 159, 159, 159, 9 }, source.EffectGrayscale().PixelBuffer.ToArray());
        Assert.Equal(new byte[] { 155, 105, 55, 9 }, source.EffectNegative().PixelBuffer.ToArray());
        // The expected sepia bytes are the grey 159 offset by −20, +10 and +40.
        Assert.Equal(new byte[] { 139, 169, 199, 9 }, source.EffectSepia().PixelBuffer.ToArray());
        // Saturation 1 doubles each channel's distance from 159.25, as in 159.25 + 2·(100 −
        // 159.25) = 40.75, expected as 41.
        Assert.Equal(new byte[] { 41, 141, 241, 9 }, source.EffectSaturation(1).PixelBuffer.ToArray());
        // Contrast 1 doubles the distance from 128 and clamps: 128 + 2·(200 − 128) = 272 becomes
        // 255.
        Assert.Equal(new byte[] { 72, 172, 255, 9 }, source.EffectContrast(1).PixelBuffer.ToArray());
        Assert.Equal(new byte[] { 0, 255, 255, 9 }, source.EffectPosterize(255).PixelBuffer.ToArray());
        Assert.Equal(new byte[] { 100, 150, 200, 9 }, source.PixelBuffer.ToArray());

        // 4x4 of 200: the corners lie at d^2 = 4.5, the inner pixels at 0.5, and dmax^2 = 8.
        var grey = WriteableBitmapExtensions.FromArray(4, 4, Enumerable.Repeat((byte)200, 64).ToArray());
        var vignetted = (await grey.EffectVignettingAsync(1)).PixelBuffer.ToArray();
        // At a corner, 200·(1 − 4.5/8) = 87.5, expected as 88; bytes 20..23 are pixel (1,1), where
        // 200·(1 − 0.5/8) = 187.5 gives 188, and alpha stays 200.
        Assert.Equal(new byte[] { 88, 88, 88, 200, 188, 188, 188, 200 }, vignetted[0..4].Concat(vignetted[20..24]));
    }
}
