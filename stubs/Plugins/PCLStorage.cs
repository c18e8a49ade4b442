// Stands for PCLStorage: the app's local storage, as real files in the folder that the environment
// variable EVSAVIK_STORAGE names (when unset, EVSAVIK-storage in the temp folder).
using System;
using System.IO;
using System.Threading.Tasks;

namespace PCLStorage
{
    public enum CreationCollisionOption { GenerateUniqueName, ReplaceExisting, FailIfExists, OpenIfExists }

    public enum ExistenceCheckResult { NotFound, FileExists, FolderExists }

    public interface IFileSystem { IFolder LocalStorage { get; } }

    public interface IFolder
    {
        Task<IFile> GetFileAsync(string name);
        Task<IFolder> GetFolderAsync(string name);
        Task<IFile> CreateFileAsync(string desiredName, CreationCollisionOption option);
        Task<IFolder> CreateFolderAsync(string desiredName, CreationCollisionOption option);
        Task<ExistenceCheckResult> CheckExistsAsync(string name);
    }

    public interface IFile
    {
        Task<string> ReadAllTextAsync();
        Task WriteAllTextAsync(string contents);
    }

    public class FileSystem : IFileSystem
    {
        public static IFileSystem Current { get; } = new FileSystem();

        /// <summary>The local storage's folder, which the phone stand-in's isolated store lies in too.</summary>
        public static string LocalStoragePath
        {
            get
            {
                string path = Environment.GetEnvironmentVariable("EVSAVIK_STORAGE");
                return string.IsNullOrEmpty(path) ? Path.Combine(Path.GetTempPath(), "EVSAVIK-storage") : path;
            }
        }

        public IFolder LocalStorage
        {
            get
            {
                Directory.CreateDirectory(LocalStoragePath);
                return new Folder(LocalStoragePath);
            }
        }
    }

    class Folder : IFolder
    {
        readonly string path;
        public Folder(string path) { this.path = path; }

        public Task<IFile> GetFileAsync(string name)
        {
            string p = Path.Combine(path, name);
            if (!File.Exists(p)) throw new FileNotFoundException("No file " + name, p);
            return Task.FromResult<IFile>(new StoredFile(p));
        }

        public Task<IFolder> GetFolderAsync(string name)
        {
            string p = Path.Combine(path, name);
            if (!Directory.Exists(p)) throw new DirectoryNotFoundException("No folder " + name);
            return Task.FromResult<IFolder>(new Folder(p));
        }

        /// <summary>
        /// In this stub, GenerateUniqueName opens the existing file; PCLStorage creates the file
        /// under a new numbered name when the name is taken.
        /// </summary>
        public Task<IFile> CreateFileAsync(string desiredName, CreationCollisionOption option)
        {
            string p = Path.Combine(path, desiredName);
            if (File.Exists(p) && option == CreationCollisionOption.FailIfExists) throw new IOException(desiredName + " exists");
            if (!File.Exists(p) || option == CreationCollisionOption.ReplaceExisting) File.WriteAllText(p, "");
            return Task.FromResult<IFile>(new StoredFile(p));
        }

        /// <summary>
        /// In this stub, ReplaceExisting keeps the existing folder and its contents, and
        /// GenerateUniqueName reuses that folder. PCLStorage deletes and recreates the folder for
        /// the first and picks a new name for the second.
        /// </summary>
        public Task<IFolder> CreateFolderAsync(string desiredName, CreationCollisionOption option)
        {
            string p = Path.Combine(path, desiredName);
            if (Directory.Exists(p) && option == CreationCollisionOption.FailIfExists) throw new IOException(desiredName + " exists");
            Directory.CreateDirectory(p);
            return Task.FromResult<IFolder>(new Folder(p));
        }

        public Task<ExistenceCheckResult> CheckExistsAsync(string name)
        {
            string p = Path.Combine(path, name);
            return Task.FromResult(File.Exists(p) ? ExistenceCheckResult.FileExists
                : Directory.Exists(p) ? ExistenceCheckResult.FolderExists : ExistenceCheckResult.NotFound);
        }
    }

    class StoredFile : IFile
    {
        readonly string path;
        public StoredFile(string path) { this.path = path; }
        public Task<string> ReadAllTextAsync() => Task.FromResult(File.ReadAllText(path));
        public Task WriteAllTextAsync(string contents) { File.WriteAllText(path, contents); return Task.CompletedTask; }
    }
}
