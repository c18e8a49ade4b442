using System;
using System.IO;
using System.Linq;
using EVSAVIK;
using Legend.GPSConvert;
using Xamarin.Forms;
using Xunit;

namespace EVSAVIK.Tests
{
    /// <summary>The bridge calls that the visible page sends, each as the line the phone reads.</summary>
    public class BridgeTests
    {
        /// <summary>
        /// Calling Output here empties the launch log, along with the page-stack lines that Output
        /// itself appends, so the first feed's result holds only that feed's own lines.
        /// </summary>
        static Phone.Phone Start(out Func<string, string> feed)
        {
            var phone = StartTests.Start();
            phone.Output();
            feed = phone.Feed;
            return phone;
        }

        /// <summary>
        /// Assert.IsType fails the test unless a WebPage is on top, and returns that page typed.
        /// </summary>
        static WebPage Top(Phone.Phone phone) => Assert.IsType<WebPage>(phone.App.MainNP.CurrentPage);
        static string Config => Path.Combine(Environment.GetEnvironmentVariable("EVSAVIK_STORAGE"), "Config.xml");

        [Fact]
        public void ShowPageByClassBuildsThePageItsTapsRunScriptsAndClosingRunsClosedJS()
        {
            var phone = Start(out var feed);
            feed("ShowPageByClass({\"PageTitle\":\"订单\",\"WebURL\":\"http://203.0.113.10/order.html\",\"HasleftImage\":1,"
                + "\"RightLabelText\":\"保存\",\"RightLabelJSCode\":\"save()\",\"HasRightLabel\":1,\"ClosedJS\":\"refresh()\"})");
            var wp = Top(phone);
            Assert.Equal(("订单", "http://203.0.113.10/order.html"), (wp.PageTitle, wp.WEB.Source));
            Assert.True(wp.FindByName<Image>("Imgleft").IsVisible);
            Assert.Equal("保存", wp.FindByName<Label>("lblRight").Text);
            // The script goes to the page's own view; NameOf names that view by the Title of the
            // Page it finds by walking up Parent.
            Assert.Contains("script WebPage \"订单\": save()", feed("tap right"));
            // back pops the page, and ClosedJS is expected in the Home tab's view, which is the
            // one uncovered.
            Assert.Contains("script Home: refresh()", feed("back"));
            Assert.Same(phone.MainPage, phone.App.MainNP.CurrentPage);

            // With ||1 the call changes MainPage, as in TheAvatarDot; without it, as at the
            // SetPageStruc calls further down, it changes the top WebPage.
            feed("SetPageStruc({\"PageTitle\":\"我的页\",\"RightIsNew\":true,\"RightPlanJSCode\":\"me()\"}||1)");
            Assert.Equal("我的页", phone.MainPage.FindByName<Label>("lblTitle").Text);
            Assert.True(phone.MainPage.RightIsNew);
            Assert.Contains("script Home: me()", feed("tap right"));
        }

        [Fact]
        public void ARightImageTapRunsItsScriptAndItsBadgeShowsItsText()
        {
            Start(out var feed);
            string said = feed("ShowPageByClass({\"PageTitle\":\"图\",\"WebURL\":\"http://example.test/x.html\","
                + "\"RightImageURL\":\"http://example.test/a.png\",\"RightImageJSCode\":\"img()\",\"RightImageBadgeText\":\"7\"})");
            Assert.DoesNotContain("error", said);
            Assert.Contains("right-image=http://example.test/a.png right-badge=7", said);
            Assert.Contains("script WebPage \"图\": img()", feed("tap right"));
            // A count of 12 is expected to be drawn as N, and 0 to hide the badge, so Describe
            // finds no visible label and prints no right-badge.
            Assert.Contains("right-badge=N", feed("SetPageStruc({\"RightImageBadgeText\":\"12\"})"));
            Assert.DoesNotContain("right-badge", feed("SetPageStruc({\"RightImageBadgeText\":\"0\"})"));
        }

        [Fact]
        public void TheAvatarDotTurnsOnOffAndOnAgain()
        {
            var phone = Start(out var feed);
            var slIcon = phone.MainPage.FindByName<StackLayout>("slIcon");
            var icon = phone.MainPage.FindByName<Image>("MemberIcon");
            feed("SetPageStruc({\"RightIsNew\":1}||1)");
            // Turning the dot on makes a BadgeView wrapping MemberIcon the only child of slIcon;
            // turning it off puts the bare icon back as the only child.
            Assert.Same(icon, Assert.IsType<BadgeView>(Assert.Single(slIcon.Children)).SourceView);
            Assert.DoesNotContain("error", feed("SetPageStruc({\"RightIsNew\":0}||1)"));
            Assert.Same(icon, Assert.Single(slIcon.Children));
            feed("SetPageStruc({\"RightIsNew\":1}||1)");
            // Turning it on a second time must wrap the icon again, so its parent's parent is
            // slIcon.
            Assert.Same(slIcon, icon.Parent.Parent);
        }

        [Fact]
        public void SetPropertyConvertsJsonValuesToThePropertyTypes()
        {
            var phone = Start(out var feed);
            feed("ShowPage(a,/a.html)");
            // Each value tests one conversion: 123 is expected to become the text "123", the text
            // "1" the number 1, and 0 to switch pull off. true stays true, and Other, a key the
            // page has no property for, must cause no error.
            string said = feed("SetPageStruc({\"PageTitle\":123,\"RightLabelText\":\"x\",\"HasRightLabel\":\"1\",\"PullToRefreshIsOpened\":0,\"NeedRefresh\":true,\"Other\":5})");
            var wp = Top(phone);
            Assert.DoesNotContain("error", said);
            Assert.Equal("123", wp.PageTitle);
            Assert.Equal(1, wp.HasRightLabel);
            Assert.False(wp.PRL.IsPullToRefreshEnabled);
            Assert.True(wp.NeedRefresh);
        }

        [Fact]
        public void CloseModalPageReloadsTheParentRunsTheScriptAndReturnsToTheTabs()
        {
            var phone = Start(out var feed);
            feed("ShowPage(一,/one.html)");
            string one = Top(phone).WEB.Source;
            feed("ShowPage(二,/two.html)");
            // The page below is expected to reload with "&t=" added to its address. The script
            // arrives with $ turned into a comma, because a bare comma would split the arguments.
            string closed = feed("CloseModalPage(1,1,0,alert(1$2))");
            Assert.StartsWith(one + "&t=", Top(phone).WEB.Source);
            Assert.Contains("script WebPage \"一\": alert(1,2)", closed);
            // This call is expected to pop the remaining WebPage and leave the tab page on top.
            feed("CloseModalPage(0,0,1)");
            Assert.Same(phone.MainPage, phone.App.MainNP.CurrentPage);
        }

        [Fact]
        public void SetTabSelectsReloadsAndLoadsAndTheDotFollowsSetTabIsNew()
        {
            var phone = Start(out var feed);
            var mp = phone.MainPage;
            string said = feed("SetTab(1,1,0,/share2.html)");
            Assert.Equal(1, mp.tab.SelectIndex);
            // Share's view is expected to load twice, and both log lines start with ShareURL. The
            // fed path, joined to HomeURL, ends up in that view's StyleId.
            Assert.Equal(2, said.Split('\n').Count(l => l.StartsWith("load Share: " + DefineClass.ShareURL)));
            Assert.Equal(DefineClass.HomeURL + "/share2.html", mp.WBS[1].StyleId);
            feed("SetTabIsNew(1,1)");
            // A dot is a second child of the tab item, and SetTabIsNew(1,0) removes it again.
            Assert.Equal(2, mp.tab.TabItems["Share"].Children.Count);
            feed("SetTabIsNew(1,0)");
            Assert.Single(mp.tab.TabItems["Share"].Children);
        }

        [Fact]
        public void ExecJSAsyncInjectsIntoTheVisiblePageAndSetPullToRefreshTurnsItsPullOff()
        {
            var phone = Start(out var feed);
            feed("tap Share");
            // After tap Share, Share is the visible view that gets the script; once a WebPage is
            // pushed, the script goes to that page instead.
            Assert.Contains("script Share: foo()", feed("ExecJSAsync(foo())"));
            feed("ShowPage(详情,/detail.html)");
            Assert.Contains("script WebPage \"详情\": foo()", feed("ExecJSAsync(foo())"));
            feed("SetPullToRefresh(0)");
            // With pull off, Pull only logs and sets no spinner.
            Assert.Contains("pull: off on this page", feed("pull"));
        }

        [Fact]
        public void AlertsAreShownAndAYesToAnUpdateOpensItsAddress()
        {
            Start(out var feed);
            Assert.Contains("alert: 标题 | 内容 | 好", feed("Msgbox(标题,内容,好)"));
            Assert.Contains("alert: 提示 | 你好 | 确定", feed("DisplayAlert(提示,你好,确定)"));
            // The update alert is expected to show the version in brackets. Its yes opens the
            // address, and the check time then reaches the page as a script.
            string said = feed("UpdateAppAlert(2.0,http://203.0.113.10/app.apk?v=2)");
            Assert.Contains("[2.0]", said);
            Assert.Contains("open: http://203.0.113.10/app.apk?v=2", said);
            Assert.Contains($"var CheckAppVersionTime='{DefineClass.CheckAppVersionTime:yyyy-MM-dd HH:mm:ss}';", said);
        }

        [Fact]
        public void NumericLookingTextReachesStringParametersAsText()
        {
            var phone = Start(out var feed);
            // Setting this static time makes the expected script exact; it stays set for whatever
            // runs after this test.
            DefineClass.CheckAppVersionTime = new DateTime(2020, 1, 1, 21, 0, 0);
            string said = feed("ShowPage(123,/x.html)");
            Assert.Equal("123", Top(phone).PageTitle);
            Assert.Contains("var CheckAppVersionTime='2020-01-01 21:00:00';", said);
        }

        [Fact]
        public void BadgeAndClipboard()
        {
            Start(out var feed);
            Assert.Contains("badge: 5", feed("SetBadge(5)"));
            // A count of 0 is expected to clear the badge rather than set it to 0.
            Assert.Contains("badge: cleared", feed("SetBadge(0)"));
            string said = feed("ClipboardCopy(abc,已复制)");
            Assert.Contains("clipboard: abc", said);
            Assert.Contains("toast: 已复制", said);
        }

        [Fact]
        public void LoginUsesWhatSaveLoginKeptWhileItHasNotExpired()
        {
            Start(out var feed);
            // This relies on no login that is still valid being kept in storage from earlier runs.
            Assert.Contains("toast: 保存的信息已经过期", feed("Login()"));
            string before = File.ReadAllText(Config);
            // A blank name must leave Config.xml unchanged, byte for byte.
            feed("SaveLogin( ,pw)");
            Assert.Equal(before, File.ReadAllText(Config));
            feed("SaveLogin(张三,pw,7)");
            Assert.Contains("script Home: DevicePersonLogin(\"张三\",\"pw\");", feed("Login()"));
            // A new start keeps what was saved.
            Assert.Contains("script Home: DevicePersonLogin(\"张三\",\"pw\");", Phone.Phone.Start().Feed("Login()"));
        }

        [Theory]
        [InlineData(7, true)]
        [InlineData(9, false)]
        public void LoginExpiresDaysAfterTheSave(int days, bool expired)
        {
            Start(out var feed);
            // SaveTime is 8 days ago, so a login kept for 7 days has expired and one kept for 9
            // still holds. WriteTextFile's result is expected to be null.
            Assert.Null(PublicClass.WriteTextFile("Config.xml", $"<Config><Person><MemberName>a</MemberName><LoginPassword>b</LoginPassword><Days>{days}</Days>"
                + $"<SaveTime>{DateTime.Now.AddDays(-8):yyyy-MM-dd HH:mm:ss}</SaveTime></Person></Config>").Result);
            string said = feed("Login()");
            Assert.Equal(expired, said.Contains("toast: 保存的信息已经过期"));
            Assert.Equal(!expired, said.Contains("DevicePersonLogin(\"a\",\"b\");"));
        }

        [Fact]
        public void APageLoadAndAResumeTellThePositionOnlyWhenThereIsAFix()
        {
            Environment.SetEnvironmentVariable("EVSAVIK_POSITION", null);
            var phone = Start(out var feed);
            string said = feed("tap Share");
            Assert.DoesNotContain("PhonePosition", said);
            Assert.DoesNotContain("error", said);
            try
            {
                Environment.SetEnvironmentVariable("EVSAVIK_POSITION", "39.9087,116.3975");
                feed("tap My");
                var gcj = GPSConvert.TransformFromWGSToGCJ(new LatLng(39.9087, 116.3975));
                // With a fix, the page is expected to get the GCJ-02 form of the point, as
                // Json.NET serializes it, on load and again on resume.
                Assert.Contains("var PhonePosition=" + Newtonsoft.Json.JsonConvert.SerializeObject(gcj), feed("ShowPage(a,/a.html)"));
                Assert.Contains("script WebPage \"a\": var PhonePosition=" + Newtonsoft.Json.JsonConvert.SerializeObject(gcj), feed("resume"));
            }
            finally { Environment.SetEnvironmentVariable("EVSAVIK_POSITION", null); }
        }

        [Fact]
        public void Gcj02ShiftsAPointInChinaAFewHundredMetresAndLeavesOneOutside()
        {
            // The Beijing point lies inside the transform's box and moves about 0.0014° north and
            // 0.0062° east. London's longitude -0.12 is below 72.004, so that point comes back
            // unchanged.
            var beijing = GPSConvert.TransformFromWGSToGCJ(new LatLng(39.9087, 116.3975));
            Assert.Equal(39.91010, beijing.Latitude, 4);
            Assert.Equal(116.40374, beijing.Longitude, 4);
            var london = GPSConvert.TransformFromWGSToGCJ(new LatLng(51.5, -0.12));
            Assert.Equal((51.5, -0.12), (london.Latitude, london.Longitude));
        }

        [Fact]
        public void ClearCookieClearsTheVisibleWebView()
        {
            Start(out var feed);
            feed("tap Share");
            // After the tap, Share is the visible view whose cookies are cleared.
            Assert.Contains("cookies cleared: Share", feed("ClearCookie()"));
        }

        /// <summary>
        /// Got records the arguments of the last call that JSCallApp made, in the order they
        /// arrived.
        /// </summary>
        public class Probe
        {
            public string Got;
            public void Plain(string a, double b, string c, double d = 4) => Got = $"{a}|{b}|{c}|{d}";
            public void Json(string json, double n) => Got = $"{json}|{n}";
        }

        [Fact]
        public void JSCallAppSplitsAtCommasOrAtBarsAroundJson()
        {
            var p = new Probe();
            // Split at commas: 2.5 converts to double, "007" reaches the string parameter
            // unchanged, and the missing d takes its default of 4.
            ActionClass.JSCallApp("Plain(x,2.5,007)", p);
            Assert.Equal("x|2.5|007|4", p.Got);
            // With || the JSON keeps its own commas: everything before || is one argument and 3 is
            // the next.
            ActionClass.JSCallApp("Json({\"a\":1,\"b\":2}||3)", p);
            Assert.Equal("{\"a\":1,\"b\":2}|3", p.Got);
        }
    }
}
