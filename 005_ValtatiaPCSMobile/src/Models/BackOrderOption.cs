namespace Valtatia.PCS.Mobile.Models
{
    /// <summary>
    /// Values start at 1, so default(BackOrderOption), which is 0, matches no named option.
    /// </summary>
    public enum BackOrderOption
    {
        SameDayDelivery = 1,
        NextDayDelivery = 2,
        ContactWhenAvailable = 3,
        SelectedDate = 4,
        ProductComplete = 5
    }
}
