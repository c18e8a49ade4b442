// Stands for ImageCircle.Forms.Plugin: CircleImage, an image drawn in a circle filled with FillColor.
using Xamarin.Forms;

namespace ImageCircle.Forms.Plugin.Abstractions
{
    public class CircleImage : Image
    {
        public Color FillColor { get; set; }
    }
}
