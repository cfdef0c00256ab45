// Stand-in for Plugin.Settings (Xam.Plugins.Settings; not served here): CrossSettings.Current is a
// key/value store kept in a JSON file under the app's data folder
// (Environment.SpecialFolder.LocalApplicationData/Settings.json, or <fileName>.json when a file name
// is given), so values survive a restart as the device's preferences do.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text.Json;
using Plugin.Settings.Abstractions;

namespace Plugin.Settings.Abstractions
{
	/// <summary>
	/// This interface has only the bool, int, long, string and DateTime overloads. The plugin's
	/// ISettings also has decimal, float, double and Guid overloads, and Remove, Clear and
	/// Contains, none of which exist here.
	/// </summary>
	public interface ISettings
	{
		bool GetValueOrDefault(string key, bool defaultValue, string fileName = null);
		int GetValueOrDefault(string key, int defaultValue, string fileName = null);
		long GetValueOrDefault(string key, long defaultValue, string fileName = null);
		string GetValueOrDefault(string key, string defaultValue, string fileName = null);
		DateTime GetValueOrDefault(string key, DateTime defaultValue, string fileName = null);

		bool AddOrUpdateValue(string key, bool value, string fileName = null);
		bool AddOrUpdateValue(string key, int value, string fileName = null);
		bool AddOrUpdateValue(string key, long value, string fileName = null);
		bool AddOrUpdateValue(string key, string value, string fileName = null);
		bool AddOrUpdateValue(string key, DateTime value, string fileName = null);
	}
}

namespace Plugin.Settings
{
	public static class CrossSettings
	{
		static readonly Lazy<ISettings> m_lzSettings = new Lazy<ISettings>(() => new SettingsImplementation());

		public static ISettings Current => m_lzSettings.Value;
	}

	class SettingsImplementation : ISettings
	{
		readonly object m_oLock = new object();
		readonly Dictionary<string, Dictionary<string, string>> m_dicFiles = new Dictionary<string, Dictionary<string, string>>();

		static string GetPath(string fileName)
		{
			string strFolder = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData, Environment.SpecialFolderOption.Create);
			Directory.CreateDirectory(strFolder);
			return Path.Combine(strFolder, (string.IsNullOrEmpty(fileName) ? "Settings" : fileName) + ".json");
		}

		Dictionary<string, string> GetStore(string fileName)
		{
			string strKey = fileName ?? string.Empty;
			if (!m_dicFiles.TryGetValue(strKey, out Dictionary<string, string> dicStore))
			{
				string strPath = GetPath(fileName);
				dicStore = File.Exists(strPath)
					? JsonSerializer.Deserialize<Dictionary<string, string>>(File.ReadAllText(strPath)) ?? new Dictionary<string, string>()
					: new Dictionary<string, string>();
				m_dicFiles[strKey] = dicStore;
			}
			return dicStore;
		}

		string Get(string key, string fileName)
		{
			lock (m_oLock)
			{
				return GetStore(fileName).TryGetValue(key, out string strValue) ? strValue : null;
			}
		}

		bool Set(string key, string value, string fileName)
		{
			lock (m_oLock)
			{
				Dictionary<string, string> dicStore = GetStore(fileName);
				if (value == null)
					dicStore.Remove(key);
				else
					dicStore[key] = value;

				string strPath = GetPath(fileName);
				string strTemp = strPath + ".tmp";
				File.WriteAllText(strTemp, JsonSerializer.Serialize(dicStore));
				File.Move(strTemp, strPath, true);
				return true;
			}
		}

		public bool GetValueOrDefault(string key, bool defaultValue, string fileName = null)
		{
			string strValue = Get(key, fileName);
			return strValue != null && bool.TryParse(strValue, out bool blnValue) ? blnValue : defaultValue;
		}

		public int GetValueOrDefault(string key, int defaultValue, string fileName = null)
		{
			string strValue = Get(key, fileName);
			return strValue != null && int.TryParse(strValue, NumberStyles.Integer, CultureInfo.InvariantCulture, out int intValue) ? intValue : defaultValue;
		}

		public long GetValueOrDefault(string key, long defaultValue, string fileName = null)
		{
			string strValue = Get(key, fileName);
			return strValue != null && long.TryParse(strValue, NumberStyles.Integer, CultureInfo.InvariantCulture, out long lngValue) ? lngValue : defaultValue;
		}

		public string GetValueOrDefault(string key, string defaultValue, string fileName = null)
		{
			return Get(key, fileName) ?? defaultValue;
		}

		/// <summary>
		/// Dates are kept as their ticks, as the device store keeps them.
		/// </summary>
		public DateTime GetValueOrDefault(string key, DateTime defaultValue, string fileName = null)
		{
			string strValue = Get(key, fileName);
			return strValue != null && long.TryParse(strValue, NumberStyles.Integer, CultureInfo.InvariantCulture, out long lngTicks) ? new DateTime(lngTicks, DateTimeKind.Utc) : defaultValue;
		}

		public bool AddOrUpdateValue(string key, bool value, string fileName = null) => Set(key, value.ToString(), fileName);

		public bool AddOrUpdateValue(string key, int value, string fileName = null) => Set(key, value.ToString(CultureInfo.InvariantCulture), fileName);

		public bool AddOrUpdateValue(string key, long value, string fileName = null) => Set(key, value.ToString(CultureInfo.InvariantCulture), fileName);

		public bool AddOrUpdateValue(string key, string value, string fileName = null) => Set(key, value, fileName);

		public bool AddOrUpdateValue(string key, DateTime value, string fileName = null) => Set(key, value.ToUniversalTime().Ticks.ToString(CultureInfo.InvariantCulture), fileName);
	}
}
