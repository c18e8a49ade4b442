/*
 * Drives the app from tests: each test first calls Start, which points local storage at a new
 * temporary folder and starts the phone the way the start program does. Commands such as taps,
 * pulls, back and ShowPage go in as text through Feed, and the tests then check the page stack,
 * tab visibility, web view sources, DefineClass.ActiveWeb and the printed output. The later tests
 * build controls directly after Start, and TabViewSelectsOneTabAndSwapsStyles reads its tab styles
 * from Application.Current.Resources.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using EVSAVIK;
using EVSAVIK.Phone;
using ImageCircle.Forms.Plugin.Abstractions;
using Xamarin.Forms;
using Xunit;

// The app lives in statics (Application.Current, DefineClass): one test at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace EVSAVIK.Tests
{
    public class StartTests
    {
        /// <summary>Starts the app as the start program does, with fresh local storage.</summary>
        internal static Phone.Phone Start()
        {
            // A fresh directory on each call keeps storage from one test out of the next; the
            // variable is process-wide, so this relies on the tests running one at a time.
            Environment.SetEnvironmentVariable("EVSAVIK_STORAGE", Directory.CreateTempSubdirectory().FullName);
            return Phone.Phone.Start();
        }

        /// <summary>
        /// A refresh view counts as shown only when it and its parent container are both visible.
        /// </summary>
        static bool Visible(MainPage mp, int i) => mp.PRLS[i].IsVisible && ((VisualElement)mp.PRLS[i].Parent).IsVisible;
        /// <summary>
        /// A tab with more than one child has its dot view drawn on top of the icon and label.
        /// </summary>
        static bool HasDot(TabItem t) => t.Children.Count > 1;

        [Fact]
        public void StartShowsHomeLoadedWithMyDot()
        {
            var phone = Start();
            // Output returns what the app printed while starting, including the script sent to the
            // Home web view.
            string shown = phone.Output();
            var mp = phone.MainPage;
            Assert.Same(mp, phone.App.MainNP.CurrentPage);
            Assert.Equal(0, mp.tab.SelectIndex);
            // Every loaded URL gets a "?t=" query, and StyleId keeps a copy of the source that was
            // loaded.
            Assert.StartsWith(DefineClass.DefaultURL + "?t=", mp.WBS[0].Source);
            Assert.Equal(mp.WBS[0].Source, mp.WBS[0].StyleId);
            Assert.True(HasDot(mp.tab.TabItems["My"]));
            Assert.Contains("script Home: var CheckAppVersionTime='", shown);
        }

        [Fact]
        public void TabsShowOneViewLoadOnceAndMyClearsItsDot()
        {
            var phone = Start();
            var mp = phone.MainPage;
            phone.Feed("tap Share");
            // Indexes 0, 1 and 2 are Home, Share and My; tapping a tab leaves only its own view
            // visible.
            Assert.Equal(new[] { false, true, false }, new[] { 0, 1, 2 }.Select(i => Visible(mp, i)));
            Assert.StartsWith(DefineClass.ShareURL + "?t=", mp.WBS[1].Source);
            Assert.Same(mp.WBS[1], DefineClass.ActiveWeb);
            phone.Feed("tap My");
            Assert.Equal(new[] { false, false, true }, new[] { 0, 1, 2 }.Select(i => Visible(mp, i)));
            Assert.False(HasDot(mp.tab.TabItems["My"]));
            string home = mp.WBS[0].Source;
            // Going back to a loaded tab keeps its source and runs Init(1000) in the page instead
            // of loading it again.
            string again = phone.Feed("tap Home");
            Assert.Equal(home, mp.WBS[0].Source);
            Assert.Contains("script Home: Init(1000);", again);
            Assert.DoesNotContain("load Home", again);
            Assert.Same(mp.WBS[0], DefineClass.ActiveWeb);
        }

        [Fact]
        public void PullReloadsTheVisibleTabAndClearsItsSpinner()
        {
            var phone = Start();
            // The startup output is read and dropped here, so the checks below look only at what
            // Feed returns for the pull.
            phone.Output();
            string pulled = phone.Feed("pull");
            Assert.Contains("pull: spinner on", pulled);
            Assert.Contains("load Home: " + DefineClass.DefaultURL, pulled);
            // The spinner is on during the reload and off once it is done.
            Assert.False(phone.MainPage.PRLS[0].IsRefreshing);
        }

        [Fact]
        public void ShowPagePushesAWebPageAndBackReturns()
        {
            var phone = Start();
            // The path is added to HomeURL, and the title is shown on the pushed page.
            phone.Feed("ShowPage(详情,/detail.html,1)");
            var wp = Assert.IsType<WebPage>(phone.App.MainNP.CurrentPage);
            Assert.Equal("详情", wp.PageTitle);
            Assert.StartsWith(DefineClass.HomeURL + "/detail.html?t=", wp.WEB.Source);
            Assert.True(wp.FindByName<Image>("Imgleft").IsVisible);
            Assert.Same(wp.WEB, DefineClass.ActiveWeb);
            // Back pops the web page, and the visible Home web view becomes the active one again.
            phone.Feed("back");
            Assert.Same(phone.MainPage, phone.App.MainNP.CurrentPage);
            Assert.Same(phone.MainPage.WBS[0], DefineClass.ActiveWeb);
        }

        [Fact]
        public void FirstPageAndPagetestOpen()
        {
            Start();
            var img = new FirstPage().FindByName<Image>("img");
            Assert.Equal("First.png", ((FileImageSource)img.Source).File);
            Assert.Equal(LayoutOptions.FillAndExpand, img.HorizontalOptions);
            Assert.Equal(LayoutOptions.FillAndExpand, img.VerticalOptions);

            var test = new Pagetest();
            // The title bar children are read only after Appearing has been sent.
            test.SendAppearing();
            var title = test.FindByName<AbsoluteLayout>("slTitle").Children;
            Assert.Equal("fav.png", ((FileImageSource)((Image)title[0]).Source).File);
            // The second child of the title bar is a badge with a red circle and the label "3".
            var badge = ((AbsoluteLayout)title[1]).Children;
            Assert.Contains(badge, v => v is CircleImage c && c.FillColor == Color.Red);
            Assert.Equal("3", badge.OfType<Label>().Single().Text);
        }

        [Fact]
        public void TabViewSelectsOneTabAndSwapsStyles()
        {
            Start();
            var items = new Dictionary<string, TabItem>();
            foreach (string k in new[] { "A", "B" })
                items[k] = new TabItem(new TabItem.IconsFile { NotActiveFile = k + ".png", ActivedFile = k + "_on.png" }, k);
            var tab = new TabView(items);
            var keys = new List<string>();
            tab.TabItemClickEvent += (s, e) => keys.Add(e.Key);
            // No tab is selected until SelectedItem is set.
            Assert.Equal(-1, tab.SelectIndex);
            var active = (Style)Application.Current.Resources["TabActived"];
            var notActive = (Style)Application.Current.Resources["TabNotActive"];
            tab.SelectedItem = items["A"];
            // Each selection raises the click event, and the tab selected before it goes back to
            // its not-active style and icon.
            tab.SelectedItem = items["B"];
            Assert.Equal(1, tab.SelectIndex);
            Assert.Equal(new[] { "A", "B" }, keys);
            Assert.Same(notActive, items["A"].Label.Style);
            Assert.Equal("A.png", ((FileImageSource)items["A"].Icon.Source).File);
            Assert.Same(active, items["B"].Label.Style);
            Assert.Equal("B_on.png", ((FileImageSource)items["B"].Icon.Source).File);
        }

        [Fact]
        public void TabItemDrawsItsDotOnlyWhileNewWithAnImage()
        {
            Start();
            var item = new TabItem(new TabItem.IconsFile { NotActiveFile = "a.png", ActivedFile = "b.png" }, "x");
            item.IsNew = true;
            // IsNew alone draws no dot until NewImage is set.
            Assert.False(HasDot(item));
            item.NewImage = "dot.png";
            Assert.True(HasDot(item));
            // Setting IsNew again while a dot is already shown does not add a second one.
            item.IsNew = true;
            Assert.Equal(2, item.Children.Count);
            item.IsNew = false;
            Assert.False(HasDot(item));
        }

        [Theory]
        [InlineData("7", "7")]
        [InlineData("12", "N")]
        [InlineData("abc", "n")]
        public void BadgeViewShowsOneDigitOrALetter(string text, string shown)
        {
            Start();
            var badge = new BadgeView { SourceView = new Image(), Text = text };
            // Init is called after SourceView and Text are set, and it builds the badge layout as
            // child 1, which holds the label.
            badge.Init();
            Assert.Equal(shown, ((AbsoluteLayout)badge.Children[1]).Children.OfType<Label>().Single().Text);
        }
    }
}
