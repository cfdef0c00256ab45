/*
 * Pairs a display text with the value it stands for; both are set once, in the constructor.
 */
namespace Valtatia.PCS.Mobile.Models
{
    public class PickerValue
    {
        public string DisplayText { get; }
        public string Value { get; }

        public PickerValue(string strDisplayText, string strValue)
        {
            DisplayText = strDisplayText;
            Value = strValue;
        }
    }
}
