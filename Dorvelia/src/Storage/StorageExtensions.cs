/*
 * Creates a file that replaces any same-named one and copies a WinRT random-access stream into it,
 * returning the file. The Pictures-library helper wraps the source as a .NET stream and copies it,
 * while the folder helper reads the whole stream into one buffer and writes it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices.WindowsRuntime;
using System.Threading.Tasks;
using Windows.Storage;

namespace Dorvelia.Storage
{
    public static class StorageExtensions
    {
        public static async Task<StorageFile> SaveToPicturesLibraryAsync(string fileName, Windows.Storage.Streams.IRandomAccessStream stream)
        {
            StorageFolder folder = KnownFolders.PicturesLibrary;
            StorageFile file = await folder.CreateFileAsync(fileName, CreationCollisionOption.ReplaceExisting);
            
            using (Stream fileStream = await file.OpenStreamForWriteAsync())
            {
                Stream sourceDataStream = stream.AsStreamForRead();
                // CopyTo is synchronous and reads from the source's current position onward, so
                // only the bytes after that position reach the file.
                sourceDataStream.CopyTo(fileStream);
            }

            return file;
        }


        public static async Task<StorageFile> SaveToFolderAsync(IStorageFolder folder, string fileName, Windows.Storage.Streams.IRandomAccessStream stream)
        {            
            StorageFile file = await folder.CreateFileAsync(fileName, CreationCollisionOption.ReplaceExisting);
            var fileStream = await file.OpenAsync(FileAccessMode.ReadWrite);

            using (fileStream)
            {
                byte[] buffer = new byte[stream.Size];
                var iBuffer = buffer.AsBuffer();
                // Rewinding first means the whole stream is copied, wherever the caller left its
                // position.
                stream.Seek(0);
                iBuffer = await stream.ReadAsync(iBuffer, (uint)stream.Size, Windows.Storage.Streams.InputStreamOptions.None);
                await fileStream.WriteAsync(iBuffer);
            }

            return file;
        }
    }
}
