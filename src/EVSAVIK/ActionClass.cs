/*
 * Holds the static actions that page script can trigger in the native app, plus helpers the app
 * calls itself. Script calls arrive as text such as "ShowPage(Title,a.html,1)". JSCallApp splits
 * out the name and arguments and hands them to StringToObject.RunMethod, which finds the method
 * here by name, so numeric parameters are double. Most actions that touch pages post their work to
 * the main thread, and all of them share the static state in DefineClass: appMainPage, ActiveWeb,
 * HomeURL and MapPosition. SetWBAction, ClipboardCopy and Login send work the other way through
 * IContext.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;
using System.Xml;
using Legend.GPSConvert;
using Newtonsoft.Json;
using PCLStorage;
using Plugin.Badge;
using MIVORO.app_Code;
using Xam.Plugin.WebView.Abstractions;
using Xamarin.Essentials;
using Xamarin.Forms;

namespace EVSAVIK
{
    public partial class ActionClass
    {
        /// <summary>
        /// Receives actions sent toward the web view. SetWBAction, ClipboardCopy and Login call it
        /// without a null check, so it must be assigned before any of them runs.
        /// </summary>
        public static IActionService IContext;
        public static void SetCheckAppVersionTime()
        {
            DefineClass.CheckAppVersionTime = DateTime.Now;
        }
        /// <summary>
        /// Records the check time and exposes it to the active page as the script variable
        /// CheckAppVersionTime, then asks the user. On the first button it forwards "OpenURL=" +
        /// surl through SetWBAction, which reaches IContext as OpenURL(surl).
        /// </summary>
        public static async void UpdateAppAlert(string AppVersion,string surl)
        {
            DefineClass.CheckAppVersionTime = DateTime.Now;
            string sjs = "var CheckAppVersionTime='" + DefineClass.CheckAppVersionTime.ToString("yyyy-MM-dd HH:mm:ss") + "';";
           await  DefineClass.ActiveWeb.InjectJavascriptAsync(sjs);
           bool ret= await DefineClass.appMainPage.DisplayAlert("新版APP提示", "已检测有新版的APP版本：[" + AppVersion + "]，是否进行升级？", "是", "否");
            if (ret)
            {
                SetWBAction("OpenURL=" + surl);
            }
        }

        public static void Msgbox(string sTitle ,string Context,string Btntext)
        {
          DefineClass.appMainPage.DisplayAlert(sTitle, Context, Btntext);
        }
        /// <summary>
        /// The double comes from script, so it becomes an int through its text. 3 gives "3" and a
        /// badge of 3. 2.5 gives "2.5", which int.TryParse rejects, setting ds to 0, so the badge
        /// is cleared as for any value of 0 or below.
        /// </summary>
        public static void SetBadge(double s)
        {
            int ds =-1;
            int.TryParse(s.ToString(), out ds);
            if (ds <= 0) { CrossBadge.Current.ClearBadge();return; }
            CrossBadge.Current.SetBadge(ds);
        }

        /// <summary>
        /// The copy is started without being awaited. A non-blank tip is shown through IContext as
        /// ShowTosast(tip,1,2000), so the tip text becomes that call's first argument.
        /// </summary>
        public static void ClipboardCopy(string sInfo,string sTip)
        {
            Clipboard.SetTextAsync(sInfo);
            if(!string.IsNullOrWhiteSpace(sTip))
            { IContext.SetWBAction("ShowTosast(" + sTip + ",1,2000)"); }
        }

        public static void ClearCookie()
        {

           
            DefineClass.ActiveWeb.ClearCookiesAsync();
        }

        /// <summary>
        /// Reads the credentials that SaveLogin wrote and, while they are still valid, hands them
        /// to the page function DevicePersonLogin; otherwise it returns false. Config.xml must hold
        /// all four Person nodes, because a missing node makes InnerText throw.
        /// </summary>
        public static async Task<bool> Login()
        {
            IFile fp = await PCLStorage.FileSystem.Current.LocalStorage.GetFileAsync("Config.xml");
            XmlDocument XD = new XmlDocument();
            string sf = await fp.ReadAllTextAsync();
            XD.LoadXml(sf);

            //检查期限，如果过了期限，就不用管
            string MemberName = XD.SelectSingleNode("/Config/Person/MemberName").InnerText;
            string LoginPassword = XD.SelectSingleNode("/Config/Person/LoginPassword").InnerText;
            double Days = double.Parse(XD.SelectSingleNode("/Config/Person/Days").InnerText);
            DateTime SaveTime = DateTime.Parse(XD.SelectSingleNode("/Config/Person/SaveTime").InnerText);
            // Example: credentials saved with Days = 30 stop being used 30 days after SaveTime.
            if (SaveTime.AddDays(Days) < DateTime.Now) { IContext.SetWBAction("ShowTosast(保存的信息已经过期)");  return false; }
             // Each value is JSON-serialized, so it reaches the script as a quoted string literal
             // with its quotes and backslashes escaped.
             await DefineClass.appMainPage.ActiveWB.InjectJavascriptAsync("DevicePersonLogin(" + JsonConvert.SerializeObject(MemberName) + "," + JsonConvert.SerializeObject(LoginPassword) + ");");
            return true;
        }

        /// <summary>
        /// A blank name or password returns false without touching the file. Only nodes already
        /// present in Config.xml are updated, so the file's shape comes from the copy that
        /// App.OnStart puts in local storage.
        /// </summary>
        public static async Task<bool> SaveLogin(string MemberName, string LoginPassword, double Days = 30)
        {
            if (string.IsNullOrWhiteSpace(MemberName) || string.IsNullOrWhiteSpace(LoginPassword)) return false;

            IFile fp = await PCLStorage.FileSystem.Current.LocalStorage.GetFileAsync("Config.xml");
            XmlDocument XD = new XmlDocument();
            string sf = await fp.ReadAllTextAsync();
            XD.LoadXml(sf);
            XmlNode XN = XD.SelectSingleNode("/Config/Person/MemberName");
            if (XN != null) XN.InnerText = MemberName;
            XN = XD.SelectSingleNode("/Config/Person/LoginPassword");
            if (XN != null) XN.InnerText = LoginPassword;
            XN = XD.SelectSingleNode("/Config/Person/Days");
            if (XN != null) XN.InnerText = Days.ToString();
            XN = XD.SelectSingleNode("/Config/Person/SaveTime");
            // Stored in the same yyyy-MM-dd HH:mm:ss form that Login reads back with
            // DateTime.Parse.
            if (XN != null) XN.InnerText = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
            sf = XD.OuterXml;
            await fp.WriteAllTextAsync(sf);
            return true;
        }
        /// <summary>
        /// GetCurrentPosition is async void and is not awaited here. This method therefore returns
        /// the position stored by an earlier fix, or null before the first one, and the fix started
        /// here lands in MapPosition later. With IsWriteJs above 0 and a known position, the page
        /// receives it as the script variable PhonePosition.
        /// </summary>
        public static LatLng GetPosition(double IsWriteJs = 0)
        {
            Positions.GetCurrentPosition();
            if (IsWriteJs > 0 && DefineClass.MapPosition != null)
            {
                ExecJSAsync("var PhonePosition=" + JsonConvert.SerializeObject(DefineClass.MapPosition));
            }
            return DefineClass.MapPosition;
        }

        /// <summary>
        /// Acts only when the page on top is exactly WebPage, since GetType equality skips
        /// subclasses. Any non-zero value switches pull-to-refresh on.
        /// </summary>
        public static void SetPullToRefresh(double IsOpened)
        {
            Device.BeginInvokeOnMainThread(async () =>
            {
                var Page = ((App)Application.Current).ActivePage;
                if (Page.GetType() == typeof(WebPage))
                {
                    (Page as WebPage).PullToRefreshIsOpened = IsOpened != 0;
                }
            });
        }

        public static void SetTabIsNew(double TabIndex, double IsNew)
        {
            Device.BeginInvokeOnMainThread(async () =>
            {
                MainPage mp = DefineClass.appMainPage;
                // The range check runs on the double before truncation. With 3 tabs, 2.5 passes
                // and (int) picks the third tab, while 3 or -1 return with no change.
                if (TabIndex < 0 || TabIndex >= mp.tab.TabItems.Count) return;
                TabItem TI = mp.tab.TabItems.Values.ElementAt((int)TabIndex);
                if (IsNew != 0)
                {
                    TI.NewImage = "dot.png";
                    TI.IsNew = true;
                }
                else
                {
                    TI.IsNew = false;
                }
            });
        }


        /// <summary>
        /// Uses the selected tab's web view when InTopPage is non-zero or the main page is on top,
        /// otherwise DefineClass.ActiveWeb. Any exception is swallowed, so callers get no signal
        /// when the script did not run.
        /// </summary>
        public static async Task ExecJSAsync(string JSCode, double InTopPage = 0)
        {
            try
            {
                var App = ((App)Application.Current);
                MainPage mp = DefineClass.appMainPage;
                FormsWebView Web = InTopPage != 0 || App.ActivePage.GetType() == typeof(MainPage) ? (mp.WBS[mp.tab.SelectIndex]) : DefineClass.ActiveWeb;
                await Web.InjectJavascriptAsync(JSCode);
                
            }
            catch (Exception)
            { return; }
        }

        /// <summary>
        /// With IsSetMainPage 0 it targets the top of the navigation stack when that page is a
        /// WebPage, falling back to CurrentPage when the as-cast yields null. PageStruc must be a
        /// JSON object, whose keys and values go to SetProperty for that page.
        /// </summary>
        public static  void SetPageStruc(string PageStruc, double IsSetMainPage = 0)
        {
            Device.BeginInvokeOnMainThread(async () =>
            {
                var NP = (NavigationPage)Application.Current.MainPage;
                Page CP = NP.CurrentPage;
                if (IsSetMainPage == 0 && NP.Navigation.NavigationStack.Count > 0) 
                     CP = NP.Navigation.NavigationStack[NP.Navigation.NavigationStack.Count - 1] as  WebPage;
                if (CP == null) CP = NP.CurrentPage;
                IDictionary<string, object>  oPageStruc = JsonConvert.DeserializeObject<IDictionary<string, object>>(PageStruc);
                SetProperty(CP, oPageStruc);

                return;
            });

        }

        public static async void DisplayAlert(string Title, string Message, string Cancel)
        {
            await Application.Current.MainPage.DisplayAlert(Title, Message, Cancel);
        }


        /// <summary>
        /// Pushes an empty WebPage, then calls SetPageStruc, which posts its own main-thread work.
        /// That work runs after the push, so the page it configures from the top of the stack is
        /// the new one.
        /// </summary>
        public static  void ShowPageByClass(string PageStruc)
        {
            Device.BeginInvokeOnMainThread(async () =>
            {


                App App = (App)Application.Current;
                NavigationPage MainNP = App.MainNP;
                WebPage WP = new WebPage();
                NavigationPage.SetHasNavigationBar(WP, false);
                await MainNP.Navigation.PushAsync(WP);
                MainNP.BarTextColor = Color.FromHex("#00cccb");
                SetPageStruc(PageStruc);
                return;
            });
        }

        public static  void ShowPage(string Title, string URL, double HasleftImage = 0)
        {
            Device.BeginInvokeOnMainThread(async () =>
            {
                App App = (App)Application.Current;
                NavigationPage MainNP = App.MainNP;
                WebPage WP = new WebPage();
                WP.PageTitle = Title;
                URL = URL.Trim();
                // Only a URL that starts with "http" in any case is kept as is. Any other URL gets
                // HomeURL prefixed with nothing in between, so relative paths need their leading
                // '/'.
                if (URL.IndexOf("http", StringComparison.OrdinalIgnoreCase) != 0)
                {
                    URL = DefineClass.HomeURL + URL;
                }

                // A ticks value is appended as t so each open requests a fresh copy: "/a.html"
                // becomes "/a.html?t=<ticks>", and "/a.html?id=5" becomes
                // "/a.html?id=5&t=<ticks>".
                if (URL.IndexOf("?") >= 0)
                {
                    URL = URL + "&t=" + DateTime.Now.Ticks.ToString();
                }
                else
                {
                    URL = URL + "?t=" + DateTime.Now.Ticks.ToString();
                }

                NavigationPage.SetHasNavigationBar(WP, false);
                await MainNP.Navigation.PushAsync(WP);
                MainNP.BarTextColor = Color.FromHex("#00cccb");
                WP.WebURL = URL;
                WP.HasleftImage = (int)HasleftImage;
                return;
            });
        }
        /// <summary>
        /// Pops ReBackLevel pages, or returns to the root when ReBackTop is non-zero or ReBackLevel
        /// reaches the stack size. With 3 pages on the stack, level 2 pops two, and level 3
        /// switches to PopToRootAsync. Each pop fires App.Np_Popped, which points ActiveWeb at the
        /// view now on top, so the reload and afterRunJS below act on the page being returned to.
        /// </summary>
        public static  void CloseModalPage(double ParentIsReLoad = 0, double ReBackLevel = 1, double ReBackTop = 0,string afterRunJS="")
        {
            Device.BeginInvokeOnMainThread(async () =>
     {
         NavigationPage NP = (NavigationPage)Application.Current.MainPage;
         if (string.IsNullOrEmpty(afterRunJS)) afterRunJS = "";
         // Both zero means there is nothing to close.
         if (ReBackLevel == 0 && ReBackTop == 0) return;
         if (ReBackLevel >= NP.Navigation.NavigationStack.Count) ReBackTop = 1;
         if (ReBackTop != 0)
         {
             await NP.Navigation.PopToRootAsync();
             if (ParentIsReLoad != 0) DefineClass.ActiveWeb.Refresh();
         }
         for (int i = 0; i < ReBackLevel; i++)
         {
             await NP.Navigation.PopAsync();
         }
         if (ParentIsReLoad != 0)
         {
             string sOldURL = DefineClass.ActiveWeb.Source;
             if (sOldURL.IndexOf('?') > -1)
             {
                 sOldURL = sOldURL + "&t=" + DateTime.Now.Ticks.ToString();
             }
             else
             {
                 sOldURL = sOldURL + "?&t=" + DateTime.Now.Ticks.ToString();
             }
             DefineClass.ActiveWeb.Source = sOldURL;
         }
         if (!string.IsNullOrWhiteSpace(afterRunJS))
         {
             // JSCallApp treats commas as argument separators, so callers write '$' for each comma
             // in the script: "go(1$2)" runs as "go(1,2)".
             afterRunJS = afterRunJS.Replace("$", ",");
             ExecJSAsync(afterRunJS);
         }
         return;
     });
        }

        static void CloseWebPage(double ParentIsReLoad = 0, double ReBackLevel = 1, double ReBackTop = 0)
        {


        }

        /// <summary>
        /// Selects the tab at the truncated index, which must lie within the tab count, then
        /// optionally clears cookies, reloads, or loads URL. Unlike ShowPage, any URL that contains
        /// "http" anywhere counts as absolute; others get HomeURL prefixed.
        /// </summary>
        public static  void SetTab(double index, double IsRefresh, double IsClearCookie = 0, string URL = "")
        {
            Device.BeginInvokeOnMainThread(async () =>
    {
        MainPage mp = DefineClass.appMainPage;
        mp.tab.SelectedItem = mp.tab.TabItems.Values.ElementAt((int)index);
        if (IsClearCookie > 0) DefineClass.ActiveWeb.ClearCookiesAsync();
        if (IsRefresh > 0) DefineClass.ActiveWeb.Refresh();
        if (URL!=null&&URL.Length>0)
        {
            if (URL.IndexOf("http", StringComparison.OrdinalIgnoreCase) == -1)
            {
                URL = DefineClass.HomeURL + URL;
            }
            DefineClass.ActiveWeb.Source = URL;
        }
    });
        }

        /// <summary>
        /// The text is URL-decoded. The name is what comes before the first '(', which must be
        /// present, or Substring gets -1 and throws. The arguments run up to the last ')'. Example:
        /// "ShowPage(News,/n.html,1)" calls ShowPage with "News", "/n.html" and 1.
        /// </summary>
        public static object JSCallApp(string sActionCode, object o = null)
        {
            sActionCode =WebUtility.UrlDecode(sActionCode);
            int i = sActionCode.IndexOf("(");
            string FunctionName = sActionCode.Substring(0, i);
            List<object> objectList = new List<object>();
            string Argstr = sActionCode.Substring(i + 1);
            i = Argstr.LastIndexOf(")");
            if (i >= 0) Argstr = Argstr.Substring(0, i);
            string Separator = ",";
            // When any '{' appears, commas inside JSON must survive, so arguments are separated by
            // "||" instead. Split treats each '|' on its own, leaving an empty piece between the
            // pair, which the skip below drops. "SetPageStruc({\"a\":1,\"b\":2}||1)" therefore
            // yields the JSON text and "1".
            if (Argstr.IndexOf("{") >= 0) Separator = "||";
            string[] sArgs = Argstr.Split(Separator.ToCharArray());
            foreach (string A in sArgs)
            {
                // Dropping empty pieces also shifts positions: "f(a,,b)" passes two arguments, a
                // and b.
                if (string.IsNullOrEmpty(A)) continue;
                // Kept as text: RunMethod makes numbers of the arguments that number parameters take.
                objectList.Add(A);
            }
            // With no target given, methods are looked up on ActionClass itself.
            if (o == null)
            { o = new ActionClass(); }
            return StringToObject.RunMethod(o, FunctionName, objectList);
        }


        public static object SetWBAction(string sCode)
        {
            string[] s = sCode.Split(new[] { '=' }, 2);
            string FunctionName = s[0];
            string[] ss = s[1].Split("||".ToCharArray());
            string args = "";
            foreach (string stmp in ss)
            {
                if (string.IsNullOrEmpty(stmp)) continue;
                args = args + "," + stmp;
            }
            if (!string.IsNullOrEmpty(args)) args = args.Substring(1);
            args = FunctionName + "(" + args + ")";
            return IContext.SetWBAction(args);
        }
    }
}
