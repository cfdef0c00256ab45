/*
 * Contract with a single call that hides the keyboard.
 */
namespace Valtatia.PCS.Mobile.Interfaces
{
    public interface IKeyboardHelper
    {
        void HideKeyboard();
    }
}
