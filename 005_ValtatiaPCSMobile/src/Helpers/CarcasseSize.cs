/*
 * Enum CarcasseSize with exactly three values: FULL, LEFT and RIGHT.
 */
namespace Valtatia.PCS.Mobile.Helpers
{
    public enum CarcasseSize
    {
        FULL,
        LEFT,
        RIGHT
    }
}
