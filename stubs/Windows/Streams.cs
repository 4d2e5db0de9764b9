// Stands in for the Windows Runtime: Windows.Storage.Streams over .NET streams and arrays, and the bridges to them.
using Windows.Storage;
using Windows.Storage.Streams;

namespace Windows.Storage.Streams
{
    public enum InputStreamOptions { None }

    public interface IBuffer
    {
        uint Length { get; }
    }

    public interface IRandomAccessStream : IDisposable
    {
        ulong Size { get; }
        void Seek(ulong position);
        Task<IBuffer> ReadAsync(IBuffer buffer, uint count, InputStreamOptions options);
        Task<uint> WriteAsync(IBuffer buffer);
    }

    public interface IRandomAccessStreamWithContentType : IRandomAccessStream { }

    internal sealed class ArrayBuffer(byte[] data) : IBuffer
    {
        internal readonly byte[] Data = data;
        public uint Length { get; internal set; } = (uint)data.Length;
    }

    public class RandomAccessStreamOverStream : IRandomAccessStreamWithContentType
    {
        internal readonly Stream Stream;

        internal RandomAccessStreamOverStream(Stream stream) => Stream = stream;

        public ulong Size => (ulong)Stream.Length;

        public void Seek(ulong position) => Stream.Position = (long)position;

        /// <summary>
        /// Only buffers made by AsBuffer are accepted here, and that same buffer is filled and
        /// returned with Length set to the bytes read; the real method takes any IBuffer.
        /// </summary>
        public async Task<IBuffer> ReadAsync(IBuffer buffer, uint count, InputStreamOptions options)
        {
            var target = (ArrayBuffer)buffer;
            target.Length = (uint)await Stream.ReadAtLeastAsync(target.Data.AsMemory(0, (int)count), (int)count, false);
            return target;
        }

        public async Task<uint> WriteAsync(IBuffer buffer)
        {
            await Stream.WriteAsync(((ArrayBuffer)buffer).Data.AsMemory(0, (int)buffer.Length));
            return buffer.Length;
        }

        public void Dispose() => Stream.Dispose();
    }

    public sealed class InMemoryRandomAccessStream() : RandomAccessStreamOverStream(new MemoryStream()) { }
}

namespace System.Runtime.InteropServices.WindowsRuntime
{
    public static class WindowsRuntimeBufferExtensions
    {
        public static IBuffer AsBuffer(this byte[] source) => new ArrayBuffer(source);

        public static byte[] ToArray(this IBuffer source) => ((ArrayBuffer)source).Data.AsSpan(0, (int)source.Length).ToArray();

        // Writes through the stream change the buffer itself.
        public static Stream AsStream(this IBuffer source) => new MemoryStream(((ArrayBuffer)source).Data, 0, (int)source.Length, true);
    }
}

namespace System.IO
{
    public static class WindowsRuntimeStreamExtensions
    {
        // The same stream, so reading goes on from the current position.
        public static Stream AsStreamForRead(this IRandomAccessStream windowsRuntimeStream) =>
            ((RandomAccessStreamOverStream)windowsRuntimeStream).Stream;

        public static Task<Stream> OpenStreamForWriteAsync(this IStorageFile windowsRuntimeFile) =>
            Task.FromResult<Stream>(File.OpenWrite(windowsRuntimeFile.Path));
    }
}
