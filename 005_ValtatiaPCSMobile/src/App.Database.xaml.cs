/*
 * Gives the App class one shared PCSDatabase instance.
 */
using System;
using System.IO;
using Valtatia.PCS.Mobile.Databases.SQLite;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile
{
    public partial class App : Application
    {
        /// <summary>
        /// Static, so it is created once per process, with its file in the local application data
        /// folder.
        /// </summary>
        static PCSDatabase m_database = new PCSDatabase(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "PCSMobileDB.db3"));
    }
}
