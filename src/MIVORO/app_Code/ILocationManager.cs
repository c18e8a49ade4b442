/*
 * Declares hooks called when the app enters background or foreground.
 */
namespace MIVORO.app_Code {
    public interface ILocationManager {
        void EnterBackground();
        void EnterForground();
    }
}
