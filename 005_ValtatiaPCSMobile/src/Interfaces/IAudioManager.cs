/*
 * Contract to emit success, failure and alert signals, one method each.
 */
namespace Valtatia.PCS.Mobile.Interfaces
{
    public interface IAudioManager
    {
        void EmitSuccess();
        void EmitFailure();
        void EmitAlert();
    }
}
