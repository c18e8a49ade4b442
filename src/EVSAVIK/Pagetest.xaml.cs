/*
 * A test page that rebuilds its title bar on each appearance. The bar holds a 50x50 fav.png image
 * followed by a number badge: a red circle on a slightly larger white circle, with the label 3 on
 * top. Clearing slTitle first keeps repeated appearances from stacking copies.
 */
using ImageCircle.Forms.Plugin.Abstractions;

using Plugin.Badge;

using Refractored.XamForms.PullToRefresh;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace EVSAVIK
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class Pagetest : ContentPage
    {
        private PullToRefreshLayout l;

        protected override void OnAppearing()
        {
            // Init runs on every appearance and builds slTitle's icon and badge anew.
            Init();
        }
        public Pagetest()
        {
            InitializeComponent();
        }
        public void Init()
        {
            this.slTitle.Children.Clear();
            Image i4 = new Image { Source = ImageSource.FromFile("fav.png"), WidthRequest = 50, HeightRequest = 50 };
            this.slTitle.Children.Add(i4);

            AbsoluteLayout.SetLayoutBounds(i4, new Rectangle(50, 50, 100, 100));
            AbsoluteLayout.SetLayoutFlags(i4, AbsoluteLayoutFlags.None);

            AbsoluteLayout absolute = new AbsoluteLayout();
            // The white 22x22 circle sits at the layout's origin and the red 20x20 one at (1,1),
            // leaving a white ring one unit wide. A width and height of -1 mean automatic size.
            CircleImage circle1 = new CircleImage { FillColor = Color.White, WidthRequest = 22, HeightRequest = 22 };
            absolute.Children.Add(circle1);

            CircleImage circle = new CircleImage { FillColor= Color.Red,WidthRequest=20,HeightRequest=20};
            AbsoluteLayout.SetLayoutBounds(circle,new Rectangle(1,1,-1,-1));
            AbsoluteLayout.SetLayoutFlags(circle,AbsoluteLayoutFlags.None);
            absolute.Children.Add(circle);

            Label lb = new Label { TextColor = Color.White,Text="3",FontSize=19,HorizontalTextAlignment= TextAlignment.Center };
            absolute.Children.Add(lb);
            // The label is moved 6 right and 1.5 up so it sits over the red circle.
            AbsoluteLayout.SetLayoutBounds(lb,new Rectangle(6,-1.5,-1,-1));
            AbsoluteLayout.SetLayoutFlags(lb,AbsoluteLayoutFlags.None);

            this.slTitle.Children.Add(absolute);
            // The badge group is placed at (130,45) and sized to its content.
            AbsoluteLayout.SetLayoutBounds(absolute, new Rectangle(130, 45, -1, -1));
            AbsoluteLayout.SetLayoutFlags(absolute, AbsoluteLayoutFlags.None);
        }
        
    }
}
