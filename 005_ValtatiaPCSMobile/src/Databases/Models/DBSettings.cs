/*
 * SQLite record keyed by a settings code, storing when data was last downloaded.
 */
using SQLite;
using System;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class DBSettings
    {
        [PrimaryKey]
        public string SettingsCode { get; set; }
        public DateTime DownloadedDataDateTime { get; set; }
    }
}
