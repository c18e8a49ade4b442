// Stands for Xamarin.Essentials' Clipboard (the served package throws off a phone). The text is kept
// here; the host may watch ClipboardContentChanged (the phone stand-in prints it).
using System;
using System.Threading.Tasks;

namespace Xamarin.Essentials
{
    public static class Clipboard
    {
        public static string Text { get; private set; }
        public static event EventHandler<EventArgs> ClipboardContentChanged;

        public static Task SetTextAsync(string text)
        {
            Text = text;
            ClipboardContentChanged?.Invoke(null, EventArgs.Empty);
            return Task.CompletedTask;
        }
    }
}
