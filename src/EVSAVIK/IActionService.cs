/*
 * Declares one operation that takes a code string and returns an object.
 */
namespace EVSAVIK
{
    public interface IActionService
    {
        object SetWBAction(string sCode);
    }
}
