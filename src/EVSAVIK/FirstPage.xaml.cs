/*
 * Shows the First.png image and lets it expand to fill the space the page gives it.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace EVSAVIK
{
	public partial class FirstPage : ContentPage
	{
		public FirstPage()
		{
			InitializeComponent();
			img.Source = ImageSource.FromFile("First.png");
			img.HorizontalOptions = LayoutOptions.FillAndExpand;
			img.VerticalOptions = LayoutOptions.FillAndExpand;

		}

	}
}
