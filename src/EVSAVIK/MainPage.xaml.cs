/*
 * Hosts three web pages, Home, Share and My. Each sits in a FormsWebView wrapped in a
 * pull-to-refresh layout, and all three are stacked in the same row of MainGrid, with a TabView
 * below choosing which one shows. WBS and PRLS are filled in tab order, so indexes 0, 1 and 2 line
 * up with the tabs and with tab.SelectIndex. A tab click loads its page with a timestamp query
 * when the view has no source or last finished elsewhere; otherwise it injects Init(1000); into
 * the page already loaded. Navigation events record each view's last finished URL in StyleId and
 * stop its spinner, while OnAppearing publishes the active view to DefineClass.ActiveWeb and runs
 * pending script.
 */
using System;
using System.Collections.Generic;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;

using Xam.Plugin.WebView.Abstractions;
using Xam.Plugin.WebView.Abstractions.Delegates;
using Xam.Plugin.WebView.Abstractions.Enumerations;

using Refractored.XamForms.PullToRefresh;

using System.Windows.Input;

using Plugin.Badge.Abstractions;
using Plugin.Badge;

namespace EVSAVIK
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class MainPage : ContentPage
    {
        /// <summary>
        /// Web views in tab order. PRLS holds their pull-to-refresh wrappers at matching indexes,
        /// which OnNavigationCompleted relies on when it walks PRLS.Count and reads WBS at the same
        /// index.
        /// </summary>
        public List<FormsWebView> WBS= new List<FormsWebView>();
        public List<PullToRefreshLayout> PRLS = new List<PullToRefreshLayout>();
        public static string AppJS;
        private bool WebIsLoaded = false;
        /// <summary>
        /// Writing navigates the selected tab's view. Reading gives its StyleId, the URL of its
        /// last finished navigation, which can differ from a source just assigned until that
        /// navigation completes.
        /// </summary>
        public string WebURL {
            set { WBS[tab.SelectIndex].Source = value; }
            get { return WBS[tab.SelectIndex].StyleId; }
        }
        public FormsWebView ActiveWB{ get { return WBS[tab.SelectIndex]; } }
        public TabView tab;

        /// <summary>
        /// Runs on every appearance, including returns from pushed pages; tab already exists here
        /// because the constructor built it in AddTabs.
        /// </summary>
        protected override void OnAppearing()
        {
            base.OnAppearing();

            ((App)App.Current).MainNP.BarTextColor = Color.White;
            // Only the first appearance selects Home; IsLoaded then stays true for the page's
            // lifetime.
            if (!IsLoaded)
            {
                tab.SelectedItem = tab.TabItems["Home"];
                IsLoaded = true;
            }

            // While a modal page is open, ActiveWeb, the pending refresh and ClosedJS are all left
            // for a later appearance with an empty modal stack.
            if (Navigation.ModalStack.Count > 0)
            {
                return;
            }

            DefineClass.ActiveWeb = WBS[tab.SelectIndex];
            // A requested refresh is consumed once: the current item is assigned back to the tab
            // view and the flag is cleared.
            if (needRefresh)
            {
                tab.SelectedItem = tab.SelectedItem;
                needRefresh = false;
            }

            // Script queued in DefineClass.ClosedJS runs once in the active view, then the queue
            // is emptied so the next appearance does not run it again.
            if (DefineClass.ClosedJS.Length > 0)
            {
                DefineClass.ActiveWeb.InjectJavascriptAsync(DefineClass.ClosedJS);
                DefineClass.ClosedJS = "";
            }
        }

        #region Right Part (Avator)
        private string righPlanJSCode = "";
        /// <summary>
        /// A non-empty value replaces every tap handler on slIcon, including the no-op one from
        /// InitCon, with one that injects the script into whichever view is active at tap time. The
        /// handler reads the field when tapped, so a later assignment, even an empty one, changes
        /// what a tap sends.
        /// </summary>
        public string RightPlanJSCode
        {
            set
            {
                righPlanJSCode = value;
                if (!string.IsNullOrEmpty(RightPlanJSCode))
                {
                    TapGestureRecognizer tapGestureRecognizer = new TapGestureRecognizer
                    {
                        Command = new Command(() => { ActiveWB.InjectJavascriptAsync(righPlanJSCode); })
                    };
                    this.slIcon.GestureRecognizers.Clear();
                    this.slIcon.GestureRecognizers.Add(tapGestureRecognizer);
                }

            }

            get { return righPlanJSCode; }
        }

        /// <summary>
        /// Set from outside through NeedRefresh and consumed by OnAppearing.
        /// </summary>
        private bool needRefresh = false;

        public bool NeedRefresh
        {
            get { return needRefresh; }
            set { needRefresh = value; }
        }

        private string pageTitle;

        /// <summary>
        /// Setting the title also writes lblTitle; tab clicks write lblTitle directly and leave
        /// pageTitle unchanged.
        /// </summary>
        public string PageTitle
        {
            get { return pageTitle; }
            set { pageTitle = value; lblTitle.Text = pageTitle; }
        }
        private bool IsLoaded = false;
        private StackLayout MESL;

        private BadgeView RightBadge;
        private bool rightIsNew = false;
        /// <summary>
        /// true puts MemberIcon into slIcon, removes any earlier badge from the icon's parent and
        /// builds a red 6x6 dot badge over it, 40 tall, or 64 on iOS. false restores the icon and
        /// removes the badge without building a new one.
        /// </summary>
        public bool RightIsNew
        {
            get { return rightIsNew; }
            set {
                rightIsNew = value;

                if (value)
                {
                    this.slIcon.Children.Add(this.MemberIcon);
                     StackLayout parentView = (StackLayout)this.MemberIcon.Parent;
                    if (RightBadge != null)
                    {
                        parentView.Children.Remove(RightBadge);
                    }
                    double y = 40;
                    switch (Device.RuntimePlatform)
                    {
                        case Device.iOS:
                            y = 64;  break;
                    }
                    RightBadge = new BadgeView { WidthRequest = 40, HeightRequest = y, SourceView = this.MemberIcon, BadgeColor = Color.Red, IsdotStyle = true };
                    parentView.Children.Add(RightBadge);
                    RightBadge.BadgeSize = new Size(6, 6);
                    RightBadge.BadgeOffset = new Point(2, 2);
                    RightBadge.SourceViewOffset = new Point(4, 14);
                    RightBadge.Init();
                }
                else
                {
                    // Init moved MemberIcon into the badge: it goes back to slIcon before the badge goes.
                    this.slIcon.Children.Add(this.MemberIcon);
                    StackLayout parentView = (StackLayout)this.MemberIcon.Parent;
                    if (RightBadge != null)
                    {
                        parentView.Children.Remove(RightBadge);
                    }
                }
            }
        }
        #endregion

        /// <summary>
        /// InitializeComponent must come first, because Init reads MainGrid, sl1, sl2, slIcon and
        /// slLine from the XAML.
        /// </summary>
        public MainPage()
        {
            InitializeComponent();

            Init();
        }
        /// <summary>
        /// Shows the given tab's spinner and reloads its view; OnNavigationCompleted turns the
        /// spinner off when that navigation finishes.
        /// </summary>
        protected void OnWBRefresh(int index)
        {
            PRLS[index].IsRefreshing = true;
            WBS[index].Refresh();
        }

        /// <summary>
        /// On iOS the header row becomes 64 tall and sl1 and sl2 are shown. AddTabs creates tab,
        /// which every SelectIndex lookup needs.
        /// </summary>
        void Init()
        {
            this.MainGrid.BackgroundColor = Color.FromHex("#00cccb");

            switch (Device.RuntimePlatform)
            {
                case Device.iOS:
                    this.MainGrid.RowDefinitions[0].Height = 64;
                    this.sl1.IsVisible = true;
                    this.sl2.IsVisible = true;
                    break;
            }
            AddTabs();
            InitCon();
        }
        /// <summary>
        /// Gives slIcon a tap handler that does nothing until RightPlanJSCode replaces it.
        /// </summary>
        void InitCon()
        {
            TapGestureRecognizer tapGestureRecognizer = new TapGestureRecognizer
            {
                Command = new Command(() => { })
            };
            this.slIcon.GestureRecognizers.Add(tapGestureRecognizer);
        }
        /// <summary>
        /// Finds the sender's index in WBS and stores the URL it reached in StyleId, where the
        /// tab-click check reads it. It then stops that index's spinner; a sender not found in WBS
        /// changes nothing.
        /// </summary>
        private void OnNavigationCompleted(object sender, string eventObj)
        {
            FormsWebView currentWBS = sender as FormsWebView;
            for (int i=0;i<PRLS.Count;i++)
            {
                if (currentWBS.Equals(WBS[i]))
                {
                    currentWBS.StyleId = eventObj;
                    PRLS[i].IsRefreshing = false;
                    return;
                }
            }
        }
        private void OnNavigationStarted(object sender, DecisionHandlerDelegate eventObj)
        {

        }
        /// <summary>
        /// Runs for each view every time its content loads. It marks WebIsLoaded and calls into
        /// ActionClass, then defines CheckAppVersionTime in that page as a string formatted
        /// yyyy-MM-dd HH:mm:ss.
        /// </summary>
        private void OnContentLoaded(object sender, EventArgs e)
        {
            FormsWebView currentWBS = sender as FormsWebView;
            WebIsLoaded = true;
            ActionClass.GetPosition(1);
            ActionClass.SetWBAction("GetVersion=");
            string s = "var CheckAppVersionTime='" + DefineClass.CheckAppVersionTime.ToString("yyyy-MM-dd HH:mm:ss") + "';";
            currentWBS.InjectJavascriptAsync(s);
        }
        void OnNavigationError(object sender, int ierror)
        {
            //=== 网络断开 ===
        }
        /// <summary>
        /// Each tab repeats the same steps. A TabItem is added under its key, and a web view is
        /// created with DefineClass.AppInjectJS. Its PullToRefreshLayout goes into MainGrid row 1
        /// across three columns, and the layout and view are appended to PRLS and WBS at the next
        /// index.
        /// </summary>
        void AddTabs()
        {
            IDictionary<string, TabItem> TBS = new Dictionary<string, TabItem>();
            TabItem TI = new TabItem(new TabItem.IconsFile { NotActiveFile = "home.png", ActivedFile = "home_hover.png" }, "首页");
            
            TBS.Add("Home",TI);
            FormsWebView HomeView = new FormsWebView
            {
                HorizontalOptions = LayoutOptions.FillAndExpand,
                VerticalOptions = LayoutOptions.FillAndExpand,
                InjectJS = DefineClass.AppInjectJS,
                 
            };
            HomeView.OnNavigationCompleted += OnNavigationCompleted;
            HomeView.OnContentLoaded += OnContentLoaded;
            // Only the Home view subscribes to navigation start and error; Share and My report
            // only completion and content load.
            HomeView.OnNavigationStarted += OnNavigationStarted;
            HomeView.OnNavigationError += OnNavigationError;
            PullToRefreshLayout p1 = new PullToRefreshLayout
            {
                Content = HomeView,
                VerticalOptions = LayoutOptions.FillAndExpand,
                HorizontalOptions = LayoutOptions.FillAndExpand,
                RefreshColor = Color.FromHex("#00cccb"),
                IsPullToRefreshEnabled = true
            };
            this.MainGrid.Children.Add(p1, 0, 1);
            Xamarin.Forms.Grid.SetColumnSpan(p1, 3);

            PRLS.Add(p1);
            WBS.Add(HomeView);

            // The refresh command hard-codes index 0, the position Home takes in PRLS and WBS.
            p1.RefreshCommand = new Command(() =>
            {
                OnWBRefresh(0);
            });


            TBS.Add("Share", new TabItem(new TabItem.IconsFile { NotActiveFile = "share.png", ActivedFile = "share_hover.png"}, "分享"));
            FormsWebView SHWebView = new FormsWebView
            {
                BackgroundColor = Color.White,
                HorizontalOptions = LayoutOptions.FillAndExpand,
                VerticalOptions = LayoutOptions.FillAndExpand,
                InjectJS = DefineClass.AppInjectJS
            };
            SHWebView.OnNavigationCompleted += OnNavigationCompleted;
            SHWebView.OnContentLoaded += OnContentLoaded;
            SHWebView.InjectJS = DefineClass.AppInjectJS;
            // Share starts hidden, so before the first tab click only Home's layout is visible.
            PullToRefreshLayout p2 = new PullToRefreshLayout
            {
                Content = SHWebView,
                VerticalOptions = LayoutOptions.FillAndExpand,
                HorizontalOptions = LayoutOptions.FillAndExpand,
                RefreshColor = Color.FromHex("#00cccb"),
                IsPullToRefreshEnabled = true,
                IsVisible = false
            };
            this.MainGrid.Children.Add(p2, 0, 1);
            Xamarin.Forms.Grid.SetColumnSpan(p2, 3);

            PRLS.Add(p2);
            WBS.Add(SHWebView);

            p2.RefreshCommand = new Command(() =>
            {
                OnWBRefresh(1);
            });

            TBS.Add("My", new TabItem(new TabItem.IconsFile { NotActiveFile = "my.png", ActivedFile = "my_hover.png" }, "我的"));
            FormsWebView SIWebView = new FormsWebView
            {
                BackgroundColor = Color.White,
                HorizontalOptions = LayoutOptions.FillAndExpand,
                VerticalOptions = LayoutOptions.FillAndExpand,
                IsVisible = false,
                InjectJS = DefineClass.AppInjectJS
            };
            SIWebView.OnNavigationCompleted += OnNavigationCompleted;
            SIWebView.OnContentLoaded += OnContentLoaded;
            SIWebView.InjectJS = DefineClass.AppInjectJS;
            PullToRefreshLayout p3 = new PullToRefreshLayout
            {
                Content = SIWebView,
                VerticalOptions = LayoutOptions.FillAndExpand,
                HorizontalOptions = LayoutOptions.FillAndExpand,
                RefreshColor = Color.FromHex("#00cccb"),
                IsPullToRefreshEnabled = true,
                IsVisible = false
            };
            // The My layout sits inside MESL, so showing it needs both p3 and MESL visible.
            this.MESL = new StackLayout { VerticalOptions = LayoutOptions.FillAndExpand, HorizontalOptions = LayoutOptions.FillAndExpand, IsVisible = false };
            this.MESL.Children.Add(p3);
            this.MainGrid.Children.Add(this.MESL, 0, 1);
            Xamarin.Forms.Grid.SetColumnSpan(this.MESL, 3);

            PRLS.Add(p3);
            WBS.Add(SIWebView);

            p3.RefreshCommand = new Command(() =>
            {
                OnWBRefresh(2);
            });
            // TabView gets the keys Home, Share and My, the same keys TabItemClickEvent switches
            // on.
            tab = new TabView(TBS);

            tab.TabItemClickEvent += TabItemClickEvent;
            tab.RowSpacing = 1;

            this.MainGrid.Children.Add(tab, 0, 3);
            Xamarin.Forms.Grid.SetColumnSpan(tab, 3);
            Xamarin.Forms.Grid.SetColumnSpan(slLine, 3);

            // My starts marked as new with dot.png; opening that tab clears the mark.
            tab.TabItems["My"].NewImage = "dot.png";
            tab.TabItems["My"].IsNew = true;
        }

        /// <summary>
        /// Uses tab.SelectIndex to pick the view and spinner to show, and e.Key to pick the URL to
        /// check.
        /// </summary>
        private void TabItemClickEvent(object sender, TabView.TabEventArgs e)
        {
            FormsWebView currentWBS = WBS[tab.SelectIndex];
            DefineClass.ActiveWeb = WBS[tab.SelectIndex];
            // Hides every layout, then shows only the selected one; MESL is hidden too and shown
            // again only for My.
            foreach (PullToRefreshLayout pr in PRLS) pr.IsVisible = false;
            PRLS [tab.SelectIndex].IsVisible = true;
            this.MESL.IsVisible = false;
            switch (Device.RuntimePlatform)
            {
                case Device.iOS:
                    this.MainGrid.RowDefinitions[0].Height =64; break;
                case Device.Android:
                    this.MainGrid.RowDefinitions[0].Height = 40;
                    break;
            }
            currentWBS.ContentType = WebViewContentType.Internet;
            currentWBS.IsVisible = true;
            this.lblTitle.Text = e.TabItem.Label.Text;
            // Whatever height the switch above set, the header row ends at 0 after each tab click.
            this.MainGrid.RowDefinitions[0].Height = 0;
            // StyleId is null until a navigation completes; the empty string then fails every URL
            // check below and forces a fresh load.
            string s = currentWBS.StyleId == null ? "" : currentWBS.StyleId;
            switch (e.Key)
            {
                case "Home":  
                    // Loads afresh when the view has no source or its last finished URL does not
                    // contain DefaultURL, ignoring case. For example, after a link leads off the
                    // home site, tapping Home returns to it. The Ticks query makes each load's URL
                    // differ from the previous one.
                    if (string.IsNullOrEmpty(currentWBS .Source) || s.IndexOf(DefineClass.DefaultURL, StringComparison.OrdinalIgnoreCase) == -1)//直接加载
                    {
                        currentWBS.Source = DefineClass.DefaultURL + "?t=" + DateTime.Now.Ticks.ToString();
                    }
                    else
                    {
                        try
                        {
                            // The view is still on the home site, so the page's Init function is
                            // called with 1000 instead of reloading; any exception from the call
                            // is caught and dropped.
                            currentWBS.InjectJavascriptAsync("Init(1000);");
                        }
                        catch (Exception ex) { }
                    }
                    break;
                case "Share":
                    // Same rule as Home, checked against ShareURL, but the injection below has no
                    // try around it.
                    if (string.IsNullOrEmpty(currentWBS.Source) || s.IndexOf( DefineClass.ShareURL, StringComparison.OrdinalIgnoreCase) == -1)//直接加载
                    {
                        currentWBS.Source = DefineClass.ShareURL + "?t=" + DateTime.Now.Ticks.ToString();
                    }
                    else
                    {
                        currentWBS.InjectJavascriptAsync("Init(1000);");
                    }
                    break;
                case "My":
                    // p3 only appears once MESL is visible again. Clearing IsNew removes the dot
                    // set in AddTabs.
                    this.MESL.IsVisible = true;
                    e.TabItem.IsNew = false;
                    if (string.IsNullOrEmpty(currentWBS.Source) || s.IndexOf(DefineClass.MyUrl, StringComparison.OrdinalIgnoreCase) == -1)//直接加载
                    {
                        currentWBS.Source = DefineClass.MyUrl + "?t=" + DateTime.Now.Ticks.ToString();
                    }
                    else
                    {
                        currentWBS.InjectJavascriptAsync("Init(1000);");
                    }
                    break;
            }
        }
    }
}
