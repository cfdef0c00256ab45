namespace Valtatia.PCS.Mobile.Language
{
	/// <summary>
	/// The screen texts that SubOpPage's code UI reads by name (its list header).
	/// </summary>
	public static class LanguageResource
	{
		#region Headers

		public static string header_product => "Product";
		public static string label_quantity => "Quantity";
		public static string header_quantity => "Qty";
		public static string header_del_post => "Del/Post";
		public static string header_serials => "Serials";

		#endregion
	}
}
