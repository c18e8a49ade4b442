// Stands for Xamarin.Forms' platform services on the phone (what Forms.Init sets up there): the main
// thread, the platform's name, sizes, the app's isolated store, and the system resources that
// Application asks for.
using System;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xamarin.Forms.Internals;

namespace EVSAVIK.Phone
{
    sealed class PlatformServices : IPlatformServices
    {
        readonly MainLoop loop;
        readonly Action<string> open;

        public PlatformServices(MainLoop loop, Action<string> open) { this.loop = loop; this.open = open; }

        public bool IsInvokeRequired => false;
        public OSAppTheme RequestedTheme => OSAppTheme.Light;
        public string RuntimePlatform => Device.Android;
        public void BeginInvokeOnMainThread(Action action) => loop.Post(action);
        public Ticker CreateTicker() => new NoTicker();
        public Assembly[] GetAssemblies() => new Assembly[0];
        public string GetHash(string input) => throw new NotSupportedException();
        /// <summary>
        /// This stub throws, whereas Xamarin.Forms' platform services return the input's MD5 hash
        /// as hex text.
        /// </summary>
        public string GetMD5Hash(string input) => throw new NotSupportedException();
        public Color GetNamedColor(string name) => Color.Default;
        public double GetNamedSize(NamedSize size, Type targetElementType, bool useOldSizes) => 14;
        public SizeRequest GetNativeSize(VisualElement view, double widthConstraint, double heightConstraint) => new SizeRequest(new Size(0, 0));
        public Task<Stream> GetStreamAsync(Uri uri, CancellationToken cancellationToken) => throw new NotSupportedException("no network on the phone stand-in");
        public IIsolatedStorageFile GetUserStoreForApplication() => new IsolatedStore();
        public void OpenUriAction(Uri uri) => open(uri.ToString());
        public void QuitApplication() { }
        /// <summary>
        /// The callback never runs in this stub; Xamarin.Forms calls it after each interval until
        /// it returns false.
        /// </summary>
        public void StartTimer(TimeSpan interval, Func<bool> callback) { }

        sealed class NoTicker : Ticker
        {
            protected override void DisableTimer() { }
            protected override void EnableTimer() { }
        }
    }

    /// <summary>The app's isolated store: the folder IsolatedStorage inside the app's local storage.</summary>
    sealed class IsolatedStore : IIsolatedStorageFile
    {
        static string Full(string path) => Path.Combine(PCLStorage.FileSystem.LocalStoragePath, "IsolatedStorage", path);

        public Task CreateDirectoryAsync(string path) { Directory.CreateDirectory(Full(path)); return Task.CompletedTask; }
        public Task<bool> GetDirectoryExistsAsync(string path) => Task.FromResult(Directory.Exists(Full(path)));
        public Task<bool> GetFileExistsAsync(string path) => Task.FromResult(File.Exists(Full(path)));
        public Task<DateTimeOffset> GetLastWriteTimeAsync(string path) => Task.FromResult(new DateTimeOffset(File.GetLastWriteTime(Full(path))));
        public Task<Stream> OpenFileAsync(string path, FileMode mode, FileAccess access) => OpenFileAsync(path, mode, access, FileShare.Read);
        public Task<Stream> OpenFileAsync(string path, FileMode mode, FileAccess access, FileShare share)
            => Task.FromResult<Stream>(new FileStream(Full(path), mode, access, share));
    }

    sealed class SystemResources : ISystemResourcesProvider
    {
        public IResourceDictionary GetSystemResources() => new ResourceDictionary();
    }
}
