namespace Valtatia.PCS.Mobile.Custom_Classes
{
    /// <summary>
    /// One carton kind (CARTON, HOOK, FROZEN, FRESH) of the carton count mode, and whether the mode
    /// setting includes it, as the settings page lists them.
    /// </summary>
    public class CartonCount
    {
        public string Name { get; set; } = string.Empty;
        public bool Check { get; set; }
    }
}
