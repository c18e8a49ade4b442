// Stands for Plugin.Badge: the number on the app's icon. CrossBadge.Current is the platform's
// implementation, which the host sets (the phone stand-in prints the badge).
using Plugin.Badge.Abstractions;

namespace Plugin.Badge.Abstractions
{
    public interface IBadge
    {
        void SetBadge(int count);
        void ClearBadge();
    }
}

namespace Plugin.Badge
{
    public static class CrossBadge
    {
        public static IBadge Current { get; set; }
    }
}
