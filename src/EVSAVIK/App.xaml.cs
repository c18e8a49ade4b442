/*
 * Builds the app's single navigation page around the main page and keeps DefineClass.ActiveWeb
 * pointing at the web view shown after each pop. Page script reaches native code through the
 * global JSCallAPP callback, which forwards the text to ActionClass.JSCallApp and discards its
 * result. On start the app seeds Config.xml, and on resume it refreshes the stored position.
 */
using System.Globalization;
using Legend.GPSConvert;
using EVSAVIK;
using Newtonsoft.Json;
using Xam.Plugin.WebView.Abstractions;

using Xamarin.Essentials;

using Xamarin.Forms;
using Application = Xamarin.Forms.Application;
using MIVORO.app_Code;

namespace EVSAVIK
{
	public partial class App : Xamarin.Forms.Application
	{
		#region 内联属性
		public NavigationPage MainNP;

		Page activePage;
		/// <summary>
		/// Returns the top modal page when one is shown, otherwise the navigation page's current
		/// page.
		/// </summary>
		public Page ActivePage
		{
			get
			{
                activePage = MainNP.CurrentPage;
                if (MainNP.Navigation.ModalStack.Count > 0) activePage = MainNP.Navigation.ModalStack[MainNP.Navigation.ModalStack.Count - 1];
                if (activePage == null) activePage = MainNP.CurrentPage;
                return activePage;
            }

        }
		#endregion

		public App()
		{
			InitializeComponent();
			// zh-CN becomes the default culture for threads that have no culture of their own.
			var culture = new CultureInfo("zh-CN");
			CultureInfo.DefaultThreadCurrentCulture = culture;
			CultureInfo.DefaultThreadCurrentUICulture = culture;
			// iOS gets a 24-unit top margin, stored for layout code; other platforms keep 0.
			Device.OnPlatform(
				iOS: () => { DefineClass.MarginTop = 24; }
				);
			DefineClass.appMainPage = new MainPage();
			FormsWebView.AddGlobalCallback("JSCallAPP", (sCode) =>
			{
				ActionClass.JSCallApp(sCode);
            });
            var Nav = new NavigationPage(DefineClass.appMainPage);
			NavigationPage.SetHasNavigationBar(DefineClass.appMainPage, false);
			Nav.Popped += Np_Popped;
			Nav.BarTextColor = Color.White;
            MainNP = Nav;
            MainPage = Nav;
		}

        /// <summary>
        /// After a pop, the view on top becomes ActiveWeb: a WebPage's own view, or else the main
        /// page's view for the selected tab. ClosedJS runs once on that view and is then cleared,
        /// so the next pop does not repeat it.
        /// </summary>
        private void Np_Popped(object sender, NavigationEventArgs e)
        {
            NavigationPage NP = sender as NavigationPage;
           if (NP.CurrentPage.GetType()==typeof(WebPage))
            {
                DefineClass.ActiveWeb = (NP.CurrentPage as WebPage).WEB;
            }
           else
            {
                MainPage mp = NP.CurrentPage as MainPage;
                DefineClass.ActiveWeb = mp.WBS[mp.tab.SelectIndex];
            }
            if (DefineClass.ClosedJS.Length>0)
            {
                DefineClass.ActiveWeb.InjectJavascriptAsync(DefineClass.ClosedJS);
                DefineClass.ClosedJS = "";
            }
        }

        protected override async void OnStart()
		{
			// Login and SaveLogin read Config.xml from local storage: the shipped default goes there
			// the first time, and a file that is already there is kept.
			if (await PCLStorage.FileSystem.Current.LocalStorage.CheckExistsAsync("Config.xml") == PCLStorage.ExistenceCheckResult.NotFound)
				using (var r = new System.IO.StreamReader(typeof(App).Assembly.GetManifestResourceStream("Config.xml")))
					await PublicClass.WriteTextFile("Config.xml", r.ReadToEnd());
		}

		protected override void OnSleep()
		{
			// Handle when your app sleeps
		}

		protected override async void OnResume()
		{
			// GetPosition(1) also writes PhonePosition to the page. GPSLatLng receives the
			// position stored earlier, because the new fix arrives later.
			DefineClass.GPSLatLng = ActionClass.GetPosition(1);

		}

	}
}
