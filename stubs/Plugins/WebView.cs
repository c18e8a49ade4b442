// Stands for Xam.Plugin.WebView: FormsWebView, the plug-in's shared web view, with its Delegates and
// Enumerations namespaces. Loading pages, running scripts and cookies are the platform's part: the
// host sets FormsWebView.Renderer (the phone stand-in does) and calls FinishLoad when a load ends.
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Xam.Plugin.WebView.Abstractions.Delegates;
using Xam.Plugin.WebView.Abstractions.Enumerations;
using Xamarin.Forms;

namespace Xam.Plugin.WebView.Abstractions.Delegates
{
    public class DecisionHandlerDelegate
    {
        public string Uri { get; set; }
        public bool Cancel { get; set; }
    }
}

namespace Xam.Plugin.WebView.Abstractions.Enumerations
{
    public enum WebViewContentType { Internet, StringData, LocalFile }
}

namespace Xam.Plugin.WebView.Abstractions
{
    /// <summary>The platform's part of every web view.</summary>
    public interface IWebViewRenderer
    {
        void Load(FormsWebView view);
        void Inject(FormsWebView view, string script);
        void ClearCookies(FormsWebView view);
    }

    public class FormsWebView : View
    {
        public static IWebViewRenderer Renderer;

        /// <summary>Functions that every page can call by name, each given the page's text.</summary>
        public static readonly Dictionary<string, Action<string>> GlobalCallbacks = new Dictionary<string, Action<string>>();

        public static void AddGlobalCallback(string name, Action<string> callback) => GlobalCallbacks[name] = callback;

        public event EventHandler<DecisionHandlerDelegate> OnNavigationStarted;
        public event EventHandler<string> OnNavigationCompleted;
        public event EventHandler<int> OnNavigationError;
        public event EventHandler OnContentLoaded;

        /// <summary>Script the platform puts into every page it loads.</summary>
        public string InjectJS { get; set; }
        public WebViewContentType ContentType { get; set; }

        string source;
        /// <summary>Setting it, even to the same address, starts a load.</summary>
        public string Source
        {
            get => source;
            set { source = value; Renderer?.Load(this); }
        }

        public void Refresh()
        {
            if (!string.IsNullOrEmpty(source)) Renderer?.Load(this);
        }

        public Task<string> InjectJavascriptAsync(string script)
        {
            Renderer?.Inject(this, script);
            return Task.FromResult("");
        }

        public Task ClearCookiesAsync()
        {
            Renderer?.ClearCookies(this);
            return Task.CompletedTask;
        }

        /// <summary>Called by the platform when the load of url has ended.</summary>
        public void FinishLoad(string url)
        {
            OnNavigationStarted?.Invoke(this, new DecisionHandlerDelegate { Uri = url });
            OnNavigationCompleted?.Invoke(this, url);
            OnContentLoaded?.Invoke(this, EventArgs.Empty);
        }
    }
}
