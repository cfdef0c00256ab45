namespace Valtatia.PCS.Mobile.Models
{
    /// <summary>
    /// DEFAULT (0) is the value before any option was chosen: no back-order message.
    /// </summary>
    public enum BackOrderOption
    {
        DEFAULT = 0,
        SameDayDelivery = 1,
        NextDayDelivery = 2,
        ContactWhenAvailable = 3,
        SelectedDate = 4,
        ProductComplete = 5
    }
}
