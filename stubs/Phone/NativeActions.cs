// Stands for the phone's native actions that the app runs by name through ActionClass.IContext
// (ShowTosast, GetVersion, OpenURL); the stand-in prints toasts and opened addresses.
namespace EVSAVIK.Phone
{
    public sealed class NativeActions : IActionService
    {
        readonly Phone phone;
        public NativeActions(Phone phone) { this.phone = phone; }

        /// <summary>sCode is a call such as "ShowTosast(text,1,2000)".</summary>
        public object SetWBAction(string sCode) => ActionClass.JSCallApp(sCode, this);

        public void ShowTosast(string text, double kind = 0, double milliseconds = 2000) => phone.Log("toast: " + text);
        public string GetVersion() => "1.0";
        public void OpenURL(string url) => phone.Log("open: " + url);
    }
}
