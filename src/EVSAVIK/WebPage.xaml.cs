/*
 * Hosts a web view inside a pull-to-refresh layout, under a custom header row with a back area on
 * the left, a title, and a right-side image, label or badge. Callers configure the page through
 * its properties after construction. Most setters update header controls directly. The script
 * setters replace the tap handler on the left or right area, so that a tap injects that script
 * into the web view. Setting WebURL starts loading, and a pull reloads the page and shows a
 * spinner until navigation completes. Some setters read others, so RightImageURL must come before
 * RightImageJSCode and RightLabelText before RightLabelJSCode.
 */
using System;
using System.Collections.Generic;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;

using PCLStorage;
using Newtonsoft.Json.Linq;
using Xam.Plugin.WebView.Abstractions;
using Refractored.XamForms.PullToRefresh;
using Plugin.Badge;
using Plugin.Badge.Abstractions;

namespace EVSAVIK
{
    public partial class WebPage : ContentPage
    {

        public PullToRefreshLayout PRL;
        /// <summary>
        /// Badge currently in the right header stack; it is rebuilt each time RightImageBadgeText
        /// gets a non-empty value.
        /// </summary>
        BadgeView RightBadge = null;


       bool needRefresh;
        string pageTitle;
        string webURL;
        string leftImageURL;
        int hasLeftImage;
        string leftImageJSCode;
        string rightLabelText;
        string rightLabelJSCode;
        int hasRightLabel;

        bool IsLoaded = false;
        public FormsWebView WEB;
        string rightImageURL;
        /// <summary>
        /// Created once from ImgRight's source when the first badge is shown; later RightImageURL
        /// changes do not reach it.
        /// </summary>
        Image RightBadgeImage = null;
        string rightImageBadgeText = null;
        string closedJS;

        /// <summary>
        /// Reloads the web view and turns the spinner on; OnNavigationCompleted turns it off again.
        /// </summary>
        protected void OnWBRefresh()
        {
            WB.Refresh();
            PRL.IsRefreshing = true;
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            IsLoaded = true;
            // Publishes this page's web view as the shared active one each time the page appears,
            // so the most recently shown page wins.
            DefineClass.ActiveWeb = WB;
        }

        public bool IsPushModal = true;
        /// <summary>
        /// Starts at construction time, so left taps with a script set are ignored during the first
        /// second after the page is built.
        /// </summary>
        DateTime LeftImageJSCodeLastRunTime = DateTime.Now;
        String righImageJSCode = "";
        bool pullToRefreshIsOpened = true;

        public WebPage()
        {
            InitializeComponent();

            WEB = WB;

            // Header row is 40 units plus the top inset; for example, MarginTop 20 gives a 60-unit
            // row.
            MainGrid.RowDefinitions[0].Height = new GridLength(40 + DefineClass.MarginTop);

            //标题届左侧，留一点空白
            slLeft.Margin = new Thickness(20,0,0,2);
            Imgleft.WidthRequest = 11.5;
            Imgleft.HeightRequest = 18;

            //标题及右侧
            slTitle.Margin = new Thickness(0, (40 + DefineClass.MarginTop) / 2 - 8, 0, 0);
            slRight.Margin = new Thickness(0, (40 + DefineClass.MarginTop) / 2 - 8, 0, 0);

            // IsPullToRefreshEnabled reads the getter, which returns the field initialized to
            // true, so pull-to-refresh starts enabled.
            PRL = new PullToRefreshLayout
            {
                Content = WB,
                VerticalOptions = LayoutOptions.FillAndExpand,
                HorizontalOptions = LayoutOptions.FillAndExpand,
                RefreshColor = Color.FromHex("#00cccb"),
                IsPullToRefreshEnabled = PullToRefreshIsOpened
            };
            PRL.RefreshCommand = new Command(() => OnWBRefresh());
            // Row 1 across all three columns, directly below the header row.
            MainGrid.Children.Add(PRL, 0, 1);
            Grid.SetColumnSpan(PRL, 3);

            var tgrLeft = new TapGestureRecognizer();
            // Default left tap closes the modal page only while no left script is set;
            // LeftImageJSCode replaces this recognizer.
            tgrLeft.Command = new Command(() => {
                if (string.IsNullOrEmpty(leftImageJSCode)) ActionClass.CloseModalPage();
            });
            slLeft.GestureRecognizers.Clear();
            slLeft.GestureRecognizers.Add(tgrLeft);
            //处理刷新
            
            WB.OnNavigationCompleted += OnNavigationCompleted;
            WB.OnContentLoaded += OnContentLoaded;
            
        }

        void OnNavigationCompleted(object sender, string eventObj)
        {
            // Ends the spinner started by a pull or by OnWBRefresh.
            PRL.IsRefreshing = false;

        }

        void OnContentLoaded(object sender, EventArgs e)
        {
            var fWeb = sender as FormsWebView;
            ActionClass.GetPosition(1);

            ActionClass.SetWBAction("GetVersion=");

            // Exposes the version-check time to page scripts as a global string in yyyy-MM-dd
            // HH:mm:ss form.
            string strCodeAdd = "var CheckAppVersionTime='" + DefineClass.CheckAppVersionTime.ToString("yyyy-MM-dd HH:mm:ss") + "';";
            fWeb.InjectJavascriptAsync(strCodeAdd);
        }

        public string PageTitle
        {
            get
            {
                return pageTitle;
            }
            set
            {
                pageTitle = value;
                this.Title = value;
                lblTitle.Text = value;
            }
        }

        public string WebURL
        {
            get
            {
                return webURL;
            }
            set
            {
                webURL = value;
                // Assigning the source starts loading the new address.
                WB.Source = value;

                ActionClass.GetPosition(1);
            }
        }
        public string LeftImageURL
        {
            get
            {
                return leftImageURL;
            }
            set
            {
                leftImageURL = value;
            }
        }
        public int HasleftImage
        {
            get
            {
                return hasLeftImage;
            }
            set
            {
                hasLeftImage = value;
                // Zero leaves the image as it is rather than hiding it.
                if (hasLeftImage != 0)
                {
                    Imgleft.IsVisible = true;
                    Imgleft.Source = ImageSource.FromFile("Reback.png");
                }
            }
        }
        public bool NeedRefresh
        {
            get
            {
                return needRefresh;
            }
            set
            {
                needRefresh = value;
            }
        }
        public string LeftImageJSCode
        {
            get
            {
                return leftImageJSCode;
            }
            set
            {
                leftImageJSCode = value;

                var tapGestureRecognizer = new TapGestureRecognizer();
                tapGestureRecognizer.Command = new Command(() =>
                {

                    // Taps within one second of the last script injection are dropped; popping the
                    // page does not reset this timer.
                    if ((DateTime.Now - LeftImageJSCodeLastRunTime).TotalSeconds < 1) return;
                    // An empty script makes the left area act as a back button.
                    if (string.IsNullOrEmpty(leftImageJSCode)) Xamarin.Forms.Application.Current.MainPage.Navigation.PopModalAsync();
                    else
                    {
                        WB.InjectJavascriptAsync(leftImageJSCode); LeftImageJSCodeLastRunTime = DateTime.Now;
                    }

                });
                slLeft.GestureRecognizers.Clear();
                slLeft.GestureRecognizers.Add(tapGestureRecognizer);
            }
        }
        public string RightImageJSCode
        {
            get
            {
                return righImageJSCode;
            }
            set
            {
                righImageJSCode = value;

                // No recognizer is attached unless an image source is already set and the script
                // is non-empty; otherwise any earlier right handler stays in place.
                if (ImgRight.Source != null)
                {
                    if (!string.IsNullOrEmpty(RightImageJSCode))
                    {
                        var tapGestureRecognizer = new TapGestureRecognizer();
                        tapGestureRecognizer.Command = new Command(() =>
                        {
                            WB.InjectJavascriptAsync(righImageJSCode);
                        });
                        // Clearing first keeps a single right-side handler, so whichever of this
                        // setter and RightLabelJSCode runs last owns the tap.
                        slRight.GestureRecognizers.Clear();
                        slRight.GestureRecognizers.Add(tapGestureRecognizer);
                    }

                }

            }
        }
        public string RightImageURL
        {
            get
            {
                return rightImageURL;
            }
            set
            {
                rightImageURL = value;
                ImgRight.IsVisible = true;
                // A null or relative value makes the Uri constructor throw before anything else is
                // changed.
                UriImageSource soc = (UriImageSource)ImageSource.FromUri(new Uri(value));
                soc.CachingEnabled = true;
                ImgRight.Source = soc;
                
            }
        }

        public string RightLabelJSCode
        {
            get
            {
                return rightLabelJSCode;
            }
            set
            {
                rightLabelJSCode = value;

                // Does nothing unless RightLabelText was already set; it also re-applies that text
                // to lblRight.
                if (!string.IsNullOrEmpty(RightLabelText))
                {
                    lblRight.Text = RightLabelText;

                    if (!string.IsNullOrEmpty(RightLabelJSCode))
                    {
                        var tapGestureRecognizer = new TapGestureRecognizer();
                        tapGestureRecognizer.Command = new Command(() =>
                        {
                            WB.InjectJavascriptAsync(rightLabelJSCode);
                        });
                        slRight.GestureRecognizers.Clear();
                        slRight.GestureRecognizers.Add(tapGestureRecognizer);
                    }

                }

            }
        }
        public int HasRightLabel
        {
            get
            {
                return hasRightLabel;
            }
            set
            {
                hasRightLabel = value;
                // Any non-zero value shows the label and zero hides it.
                lblRight.IsVisible = value != 0;
            }
        }
        public string RightLabelText
        {
            get
            {
                return rightLabelText;
            }
            set
            {
                rightLabelText = value;
                lblRight.Text = value;
            }
        }

        public string RightImageBadgeText
        {
            get
            {
                return rightImageBadgeText;
            }
            set
            {
                rightImageBadgeText = value;
                //right badge

                StackLayout Parent =  (StackLayout)ImgRight.Parent;

                if (!string.IsNullOrEmpty(value))
                {
                    // The badge image copies ImgRight's current source only when it is first
                    // created.
                    if (RightBadgeImage == null)
                    {
                        RightBadgeImage = new Image();

                        RightBadgeImage.Source = ImgRight.Source;
                        RightBadgeImage.IsVisible = true;
                        RightBadgeImage.WidthRequest = 20;
                        RightBadgeImage.HeightRequest = 20;
                    }
                    // The plain image is hidden and any earlier badge is removed, so only the
                    // newest badge shows.
                    ImgRight.IsVisible = false;
                    if (RightBadge != null) Parent.Children.Remove(RightBadge);

                    // The badge spans the full header height, for example 60 when MarginTop is 20.
                    var badgeH = 40 + DefineClass.MarginTop;

                    RightBadge = new BadgeView

                    {
                        WidthRequest = 40,
                        HeightRequest = badgeH,
                        SourceView = RightBadgeImage,
                        Text = value,
                        
                        BadgeBorderColor =  Color.FromHex("#00cccb"),
                        BadgeColor = Color.FromHex("#00cccb")
                      
                    };
                    RightBadge.BadgeSize = new Size(16, 16);
                    RightBadge.BadgeOffset = new Point(1, 1);
                    // On iOS the badge is smaller and the label and source image are shifted;
                    // other platforms keep the 16 by 16 badge at offset 1,1.
                    Device.OnPlatform(
                        iOS: () =>
                        {
                            RightBadge.BadgeSize = new Size(14, 14);
                            RightBadge.LableFontSize = 12;
                            RightBadge.LableOffset = new Point(-1, 0);
                            RightBadge.SourceViewOffset = new Point(4, 33);
                        }
                    );

                    Parent.Children.Add(RightBadge);
                    

                    RightBadge.Init();

                    // A numeric zero such as "0" or "0.0" keeps the badge but hides it; IsNumeric
                    // is checked first, so double.Parse only sees numeric text.
                    if (PublicClass.IsNumeric(value) && double.Parse(value) == 0)
                    {
                        RightBadge.ShowOrHide(false);
                        
                    }
                    
                }
                else
                {
                    // Empty text hides an existing badge, while ImgRight stays hidden if a badge
                    // had replaced it.
                    if (RightBadge != null) RightBadge.ShowOrHide(false);
                }
                //end right badge
            }
        }

        public bool PullToRefreshIsOpened
        {
            get
            {
                return pullToRefreshIsOpened;
            }
            set
            {
                pullToRefreshIsOpened = value;
                // Writes straight to the layout, so it needs PRL to exist, which holds once the
                // constructor has run.
                PRL.IsPullToRefreshEnabled = value;
            }
        }

        /// <summary>
        /// Also mirrored into the static DefineClass.ClosedJS, so the value is reachable without
        /// this page instance.
        /// </summary>
        public string ClosedJS { get => closedJS; set { closedJS = value;
                DefineClass.ClosedJS = value;
            } }

        /// <summary>
        /// async void to match the event-handler signature; it pops the top modal page from this
        /// page's navigation.
        /// </summary>
        public async void BtnCloseClicked(object sender, EventArgs e)
        {
            await Navigation.PopModalAsync();
        }


    }

}
