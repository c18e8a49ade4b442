// Stands for Refractored.XamForms.PullToRefresh: a layout around a view that the user pulls down to
// refresh. The platform's pull gesture (the phone stand-in's `pull`) sets IsRefreshing and runs
// RefreshCommand when IsPullToRefreshEnabled.
using System.Windows.Input;
using Xamarin.Forms;

namespace Refractored.XamForms.PullToRefresh
{
    public class PullToRefreshLayout : ContentView
    {
        public bool IsPullToRefreshEnabled { get; set; } = true;
        /// <summary>Whether the spinner shows.</summary>
        public bool IsRefreshing { get; set; }
        public ICommand RefreshCommand { get; set; }
        public Color RefreshColor { get; set; }
    }
}
