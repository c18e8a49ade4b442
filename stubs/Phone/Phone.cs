// Stands for the phone that hosts the app (its Android head and the platform under it): it starts the
// app as the phone does at launch, renders web views without any network (a load ends when posted
// work runs; the scripts injected into each view are kept), answers alerts with their first button,
// shows the badge, and turns input lines into taps, pulls, the back button, resuming the app and the
// pages' bridge calls.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Plugin.Badge;
using Plugin.Badge.Abstractions;
using Refractored.XamForms.PullToRefresh;
using Xam.Plugin.WebView.Abstractions;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Internals;

namespace EVSAVIK.Phone
{
    public sealed class Phone : IWebViewRenderer, IBadge
    {
        static Phone current;
        readonly MainLoop loop;
        readonly StringBuilder output = new StringBuilder();
        readonly Dictionary<FormsWebView, int> loads = new Dictionary<FormsWebView, int>();
        /// <summary>Every script injected into each web view, in order.</summary>
        public readonly Dictionary<FormsWebView, List<string>> Scripts = new Dictionary<FormsWebView, List<string>>();
        public App App { get; private set; }
        public MainPage MainPage => DefineClass.appMainPage;

        static Phone()
        {
            DependencyService.RegisterSingleton<ISystemResourcesProvider>(new SystemResources());
            MessagingCenter.Subscribe<Page, AlertArguments>(typeof(Phone), Page.AlertSignalName, (page, a) =>
            {
                current.Log($"alert: {a.Title} | {a.Message} | {string.Join("/", new[] { a.Accept, a.Cancel }.Where(b => b != null))} -> {a.Accept ?? a.Cancel}");
                a.SetResult(a.Accept != null);
            });
            Clipboard.ClipboardContentChanged += (s, e) => current.Log("clipboard: " + Clipboard.Text);
        }

        // An error line names the innermost exception, the one that the app's code threw.
        Phone() { loop = new MainLoop(e => { e = e.GetBaseException(); Log($"error: {e.GetType().Name}: {e.Message}"); }); }

        /// <summary>Launches the app: platform init, native actions, new App(), start and appearing.</summary>
        public static Phone Start()
        {
            var phone = current = new Phone();
            Device.PlatformServices = new PlatformServices(phone.loop, url => phone.Log("open: " + url));
            FormsWebView.Renderer = phone;
            CrossBadge.Current = phone;
            ActionClass.IContext = new NativeActions(phone);
            phone.loop.Post(() =>
            {
                phone.App = new App();
                // A renderer shows the pushed page and the one that a pop uncovers.
                var nav = phone.App.MainNP;
                nav.Pushed += (s, e) =>
                {
                    e.Page.IsPlatformEnabled = true;
                    nav.Navigation.NavigationStack.Reverse().Skip(1).FirstOrDefault()?.SendDisappearing();
                    e.Page.SendAppearing();
                };
                nav.Popped += (s, e) => { e.Page.SendDisappearing(); nav.CurrentPage.SendAppearing(); };
                nav.PoppedToRoot += (s, e) => nav.CurrentPage.SendAppearing();
                phone.App.MainPage.IsPlatformEnabled = phone.MainPage.IsPlatformEnabled = true;
                phone.App.SendStart();
                phone.App.MainPage.SendAppearing();
            });
            phone.loop.Pump();
            return phone;
        }

        /// <summary>What was printed since the last call, then the page stack.</summary>
        public string Output()
        {
            int n = 0;
            foreach (Page p in App.MainNP.Navigation.NavigationStack) Log($"page {++n}: " + Describe(p));
            Log("active web: " + NameOf(DefineClass.ActiveWeb));
            string s = output.ToString();
            output.Clear();
            return s;
        }

        /// <summary>Runs one input line (see README) and returns what it printed.</summary>
        public string Feed(string line)
        {
            Log("> " + line);
            loop.Post(() => Do(line.Trim()));
            loop.Pump();
            return Output();
        }

        void Do(string line)
        {
            Page top = App.MainNP.CurrentPage;
            if (line.StartsWith("tap ") && MainPage.tab.TabItems.TryGetValue(line.Substring(4), out TabItem tab)) Tap(tab);
            else if (line == "tap left" || line == "tap right")
                Tap(top.FindByName<View>(line == "tap left" ? "slLeft" : top is MainPage ? "slIcon" : "slRight"));
            else if (line == "pull") Pull(top is WebPage wp ? wp.PRL : MainPage.PRLS[MainPage.tab.SelectIndex]);
            else if (line == "back") { if (!App.MainPage.SendBackButtonPressed()) Log("back: leaves the app"); }
            else if (line == "resume") App.SendResume();
            else FormsWebView.GlobalCallbacks["JSCallAPP"](line);
        }

        void Tap(View view)
        {
            if (view == null) { Log("nothing there to tap"); return; }
            foreach (var g in view.GestureRecognizers.OfType<TapGestureRecognizer>().ToList()) g.SendTapped(view);
        }

        void Pull(PullToRefreshLayout layout)
        {
            if (!layout.IsPullToRefreshEnabled) { Log("pull: off on this page"); return; }
            layout.IsRefreshing = true;
            Log("pull: spinner on");
            layout.RefreshCommand?.Execute(null);
        }

        internal void Log(string line) => output.AppendLine(line);

        string NameOf(FormsWebView view)
        {
            int i = MainPage.WBS.IndexOf(view);
            if (i >= 0) return MainPage.tab.TabItems.Keys.ElementAt(i);
            Element e = view;
            while (e != null && !(e is Page)) e = e.Parent;
            return $"WebPage \"{(e as Page)?.Title}\"";
        }

        string Describe(Page page)
        {
            if (page is MainPage mp)
            {
                var keys = mp.tab.TabItems.Keys.ToList();
                string Tabs(Func<int, bool> f) => string.Join(",", Enumerable.Range(0, keys.Count).Where(f).Select(i => keys[i]));
                return $"MainPage \"{mp.FindByName<Label>("lblTitle").Text}\" tab={keys[mp.tab.SelectIndex]} web={mp.ActiveWB.Source}"
                    + $" visible={Tabs(i => mp.PRLS[i].IsVisible && ((VisualElement)mp.PRLS[i].Parent).IsVisible)}"
                    + $" dots={Tabs(i => mp.tab.TabItems[keys[i]].Children.Count > 1)}"
                    + (mp.RightIsNew ? " right-dot" : "")
                    + (mp.PRLS.Any(p => p.IsRefreshing) ? " refreshing" : "");
            }
            var wp = (WebPage)page;
            var right = wp.FindByName<Label>("lblRight");
            // The right badge's text as BadgeView draws it (child 1 holds its circles and label).
            var badge = wp.FindByName<StackLayout>("slRight").Children.OfType<BadgeView>().FirstOrDefault();
            var badgeText = (badge?.Children[1] as AbsoluteLayout)?.Children.OfType<Label>().FirstOrDefault(l => l.IsVisible)?.Text;
            return $"WebPage \"{wp.PageTitle}\" web={wp.WEB.Source}"
                + (wp.FindByName<Image>("Imgleft").IsVisible ? " back-image" : "")
                + (right.IsVisible ? $" right-label=\"{right.Text}\"" : "")
                + (wp.RightImageURL != null ? " right-image=" + wp.RightImageURL : "")
                + (badgeText != null ? " right-badge=" + badgeText : "")
                + (wp.PRL.IsPullToRefreshEnabled ? "" : " pull=off")
                + (wp.PRL.IsRefreshing ? " refreshing" : "");
        }

        void IWebViewRenderer.Load(FormsWebView view)
        {
            // A later load of the same view cancels one that has not ended yet, as a browser does.
            int n = loads[view] = loads.TryGetValue(view, out int k) ? k + 1 : 1;
            string url = view.Source;
            Log($"load {NameOf(view)}: {url}");
            loop.Post(() => { if (loads[view] == n) view.FinishLoad(url); });
        }

        void IWebViewRenderer.Inject(FormsWebView view, string script)
        {
            if (!Scripts.TryGetValue(view, out var list)) Scripts[view] = list = new List<string>();
            list.Add(script);
            Log($"script {NameOf(view)}: {script}");
        }

        void IWebViewRenderer.ClearCookies(FormsWebView view) => Log("cookies cleared: " + NameOf(view));

        void IBadge.SetBadge(int count) => Log("badge: " + count);
        void IBadge.ClearBadge() => Log("badge: cleared");
    }
}
