/*
 * Builds one tab button: a vertical stack of an optional icon over an optional caption, centred in
 * an absolute layout. The icon is created only on iOS and Android and starts with the inactive
 * image. The caption takes the TabNotActive application style. IsNew and NewImage together add or
 * remove a small marker image near the top of the tab. Setting NewImage re-applies IsNew, so
 * either one can be set first.
 */
using Xamarin.Essentials;
using Xamarin.Forms;

namespace EVSAVIK
{
    public class TabItem : AbsoluteLayout
    {
		private bool isNew;
		private string newImage;
		private AbsoluteLayout newAL;
		/// <summary>
		/// TabView reads NotActiveFile and ActivedFile from this when it switches the tab between
		/// inactive and active.
		/// </summary>
		public IconsFile iconsFile { get; set; }

		/// <summary>
		/// Only the constructor reads these two, so setting FontSize or HeightRequest afterwards
		/// doesn't resize an existing caption or icon.
		/// </summary>
		double fontSize = 11;
		double heightRequest = 20;


		public class IconsFile
        {
			public string NotActiveFile { get; set; }
			public string ActivedFile { get; set; }
		}

		public TabItem(IconsFile iconsFile, string text)
        {


			StackLayout layout = new StackLayout
			{
				Orientation = StackOrientation.Vertical,
				HorizontalOptions = LayoutOptions.Center,
				VerticalOptions = LayoutOptions.Center,
				Padding = new Thickness(7)
			};

			this.iconsFile = iconsFile;
			if (!string.IsNullOrEmpty(text))
			{
				Label = new Label
				{
					Text = text,
					FontSize = fontSize
				};
			}
			switch (Device.RuntimePlatform)
			{
				case Device.iOS:
					if (iconsFile != null)
					{
						Icon = new Image
						{
							Source = (ImageSource)this.iconsFile.NotActiveFile,
							HeightRequest = heightRequest
						};
					}
					break;
				// On Android the icon is 5 units taller than on iOS: 25 against 20 with the
				// default.
				case Device.Android:
					if (iconsFile != null)
					{
						Icon = new Image
						{
							Source = (ImageSource)this.iconsFile.NotActiveFile,
							HeightRequest = heightRequest+5
						};
					}
					break;
				default:
					break;
			}
		
			if (Icon != null)
            {
				layout.Children.Add(Icon);
			}
			if (Label != null)
            {
                Style st = (Style)Application.Current.Resources["TabNotActive"];
				Label.Style = st;
				layout.Children.Add(Label);
			}

			this.Children.Add(layout);
			AbsoluteLayout.SetLayoutBounds(layout, new Rectangle(0.5, 0.5, AbsoluteLayout.AutoSize, AbsoluteLayout.AutoSize));
			AbsoluteLayout.SetLayoutFlags(layout, AbsoluteLayoutFlags.PositionProportional);

		}



		public Image Icon { get; set; }
		public Label Label { get; set; }
		public bool IsNew
        {
            get { return isNew; }
            set
            {
				this.isNew = value;
				var newALL = this;
				if (isNew && !string.IsNullOrEmpty(NewImage))
                {
					if (newALL != null)
                    {
						// The marker is added as the last child, so anything after the first stack
						// is removed before a new marker is drawn. This keeps repeated sets of
						// IsNew from stacking markers.
						if (newALL.Children.Count > 1)
							newALL.Children.RemoveAt(newALL.Children.Count - 1);

						// draw the new image.
						newAL = new AbsoluteLayout();
						Image newImage = new Image
						{
							Source = (ImageSource)NewImage,
							WidthRequest = 8,
							HeightRequest = 8
						};
						newAL.Children.Add(newImage);
						AbsoluteLayout.SetLayoutBounds(newImage, new Rectangle(5, 10, 8, 8));
						AbsoluteLayout.SetLayoutFlags(newImage, AbsoluteLayoutFlags.None);
						newALL.Children.Add(newAL);
						AbsoluteLayout.SetLayoutBounds(newAL, new Rectangle(0.6, 0.04, AbsoluteLayout.AutoSize, AbsoluteLayout.AutoSize));
						AbsoluteLayout.SetLayoutFlags(newAL, AbsoluteLayoutFlags.PositionProportional);
					}
				}
                else
                {
					// delete new image
					if (!isNew && newAL != null)
						newALL.Children.Remove(newAL);
				}
				
			}
        }
		
		public string NewImage
        {
            get { return newImage; }
            set
            {
				this.newImage = value;
				IsNew = this.isNew;
			}
        }
		public double HeightRequest
        {
            get { return heightRequest; }
            set
            {
                heightRequest = value;
            }
        }
		public double FontSize
        {
            get { return fontSize; }
            set
            {
                fontSize = value;
            }
        }
	}
}
