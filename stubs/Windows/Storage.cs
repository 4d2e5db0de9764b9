// Stands in for the Windows Runtime: Windows.Storage over the local file system.
using Windows.Storage.Streams;

namespace Windows.Storage
{
    public enum CreationCollisionOption { ReplaceExisting, OpenIfExists }

    public enum FileAccessMode { ReadWrite }

    public static class KnownFolders
    {
        public static StorageFolder PicturesLibrary =>
            new StorageFolder(Environment.GetFolderPath(Environment.SpecialFolder.MyPictures, Environment.SpecialFolderOption.Create));
    }

    public interface IStorageFolder
    {
        Task<StorageFile> CreateFileAsync(string desiredName, CreationCollisionOption options);
    }

    public interface IStorageFile
    {
        string Path { get; }
        Task<IRandomAccessStreamWithContentType> OpenReadAsync();
        Task<IRandomAccessStream> OpenAsync(FileAccessMode accessMode);
    }

    public sealed class StorageFolder(string path) : IStorageFolder
    {
        public string Path { get; } = path;

        public Task<StorageFile> CreateFileAsync(string desiredName, CreationCollisionOption options)
        {
            var path = System.IO.Path.Combine(Path, desiredName);
            File.Create(path).Dispose(); // called with ReplaceExisting only
            return Task.FromResult(new StorageFile(path));
        }

        public Task<StorageFolder> CreateFolderAsync(string desiredName, CreationCollisionOption options) =>
            Task.FromResult(new StorageFolder(Directory.CreateDirectory(System.IO.Path.Combine(Path, desiredName)).FullName));

        public Task<IReadOnlyList<StorageFile>> GetFilesAsync() =>
            Task.FromResult<IReadOnlyList<StorageFile>>(
                Directory.GetFiles(Path).Order(StringComparer.Ordinal).Select(f => new StorageFile(f)).ToList());

        /// <summary>
        /// The file is not checked to exist here, whereas the real GetFileAsync fails for a missing
        /// file.
        /// </summary>
        public Task<StorageFile> GetFileAsync(string name) => Task.FromResult(new StorageFile(System.IO.Path.Combine(Path, name)));
    }

    public sealed class StorageFile(string path) : IStorageFile
    {
        public string Path { get; } = path;

        public Task<IRandomAccessStreamWithContentType> OpenReadAsync() =>
            Task.FromResult<IRandomAccessStreamWithContentType>(new RandomAccessStreamOverStream(File.OpenRead(Path)));

        public Task<IRandomAccessStream> OpenAsync(FileAccessMode accessMode) =>
            Task.FromResult<IRandomAccessStream>(new RandomAccessStreamOverStream(File.Open(Path, FileMode.OpenOrCreate)));
    }
}
