namespace Valtatia.PCS.Mobile
{
    public partial class MyDeclaration
    {
        #region BMT
        /// <summary>
        /// Title of the pallet build menu for the BMT customization (GALNETRAContainerTitle is the
        /// GALNETRA one).
        /// </summary>
        public static string BMTContainerTitle = "Containers";
        #endregion
    }
}
