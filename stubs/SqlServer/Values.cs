// Stand-in for SQL Server, for this project's tests and runs: value conversions between .NET, SQLite storage
// and SQL Server types. Storage: integers and bit as INTEGER, decimal/money/float as REAL (or INTEGER when whole),
// text as TEXT, dates as TEXT "yyyy-MM-dd HH:mm:ss.fff", uniqueidentifier as upper-case TEXT, binary as BLOB.
using System.Globalization;
using System.Text;

namespace Valtatia.Stubs.SqlServer
{
	/// <summary>
	/// Converts values between .NET objects, the SQLite storage forms and SQL Server types for
	/// casts, assignments, CONVERT styles and the typing of result columns.
	/// </summary>
	static class Values
	{
		public const string DateFormat = "yyyy-MM-dd HH:mm:ss.fff";
		static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
		static readonly string[] s_dateFormats = ["yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-dd", "yyyyMMdd", "yyyyMMdd HH:mm:ss.FFF",
			"yyyy.MM.dd", "yyyy.MM.dd HH:mm:ss.FFF", "yyyy/MM/dd", "yyyy/MM/dd HH:mm:ss.FFF", "yyyy-MM-dd HH:mm", "HH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss.FFFFFFFK", "MMM d yyyy h:mmtt", "MMM d yyyy  h:mmtt", "MMM  d yyyy  h:mmtt", "MMM  d yyyy h:mmtt"];

		/// <summary>A .NET value (parameter, bulk row) in its SQLite storage form.</summary>
		public static object ToStorage(object v) => v switch
		{
			null or DBNull => null,
			bool b => b ? 1L : 0L,
			byte or sbyte or short or ushort or int or uint or long => Convert.ToInt64(v),
			ulong u => (long)u,
			decimal d => d == decimal.Truncate(d) && Math.Abs(d) < long.MaxValue ? (object)(long)d : (double)d,
			float f => (double)f,
			double => v,
			DateTime dt => dt.ToString(DateFormat, Inv),
			DateTimeOffset dto => dto.DateTime.ToString(DateFormat, Inv),
			TimeSpan ts => ts.ToString("hh\\:mm\\:ss\\.fffffff", Inv),
			Guid g => g.ToString().ToUpperInvariant(),
			char c => c.ToString(),
			_ => v
		};

		/// <summary>Converts a storage value to the storage form of the given type (CAST/CONVERT, assignments).</summary>
		public static object Coerce(SqlType t, object v, int style = -1, string fromType = null, bool truncate = true)
		{
			if (v == null || t == null) return v;
			var from = string.IsNullOrEmpty(fromType) ? null : SqlType.Parse(fromType);
			switch (t.Name)
			{
				// No range check is made, so a value too big for int, smallint or tinyint is kept,
				// where SQL Server raises an arithmetic overflow error.
				case "int": case "bigint": case "smallint": case "tinyint":
					if (v is string s0 && from?.IsDate != true && double.TryParse(s0.Trim(), NumberStyles.Float, Inv, out double p) && s0.Trim().Contains('.'))
						throw new InvalidOperationException($"Conversion failed when converting the varchar value '{s0}' to data type {t.Name}.");
					return ToLong(v);
				case "bit": return ToBool(v) ? 1L : 0L;
				case "decimal": case "numeric": case "money": case "smallmoney":
					{
						decimal d = Math.Round(ToDecimal(v), t.Name is "money" or "smallmoney" ? 4 : t.Scale, MidpointRounding.AwayFromZero);
						return ToStorage(d);
					}
				case "float": case "real": return ToDouble(v);
				// All four are kept to milliseconds without rounding, and datetimeoffset loses its
				// offset; SQL Server keeps datetime2 to 100 ns and keeps the offset, rounds
				// datetime to 1/300 s and rounds smalldatetime to the minute.
				case "datetime": case "smalldatetime": case "datetime2": case "datetimeoffset":
					return ToDateTime(v, style).ToString(DateFormat, Inv);
				case "date": return ToDateTime(v, style).Date.ToString(DateFormat, Inv);
				case "time": return ToDateTime(v, style).TimeOfDay.ToString("hh\\:mm\\:ss\\.fffffff", Inv);
				case "uniqueidentifier": return ToGuid(v).ToString().ToUpperInvariant();
			}
			if (t.IsBinary) return ToBytes(v);
			string text = from?.IsDate == true && v is string ? FormatDate(ToDateTime(v), style, from.Name) : ToText(v);
			if (truncate && t.Length > 0 && text.Length > t.Length) text = text[..t.Length];
			return text;
		}

		static bool LooksLikeStoredDate(string s) => s.Length == 23 && s[4] == '-' && s[7] == '-' && s[10] == ' ' && s[13] == ':' && s[19] == '.';

		/// <summary>Date to text as CONVERT(varchar, date, style) does.</summary>
		public static string FormatDate(DateTime d, int style, string fromType = null)
		{
			string f = style switch
			{
				1 => "MM/dd/yy", 101 => "MM/dd/yyyy", 2 => "yy.MM.dd", 102 => "yyyy.MM.dd", 3 => "dd/MM/yy", 103 => "dd/MM/yyyy",
				4 => "dd.MM.yy", 104 => "dd.MM.yyyy", 5 => "dd-MM-yy", 105 => "dd-MM-yyyy", 6 => "dd MMM yy", 106 => "dd MMM yyyy",
				7 => "MMM dd, yy", 107 => "MMM dd, yyyy", 8 or 108 or 24 => "HH:mm:ss", 10 => "MM-dd-yy", 110 => "MM-dd-yyyy",
				11 => "yy/MM/dd", 111 => "yyyy/MM/dd", 12 => "yyMMdd", 112 => "yyyyMMdd", 20 or 120 => "yyyy-MM-dd HH:mm:ss",
				21 or 121 or 25 => "yyyy-MM-dd HH:mm:ss.fff", 23 => "yyyy-MM-dd", 126 or 127 => "yyyy-MM-ddTHH:mm:ss.fff", 114 => "HH:mm:ss:fff",
				_ => null
			};
			if (f != null) return d.ToString(f, Inv);
			if (fromType == "date") return d.ToString("yyyy-MM-dd", Inv);
			if (fromType == "datetime2") return d.ToString("yyyy-MM-dd HH:mm:ss.fffffff", Inv);
			// Unlisted styles such as 109 or 113 end here in the default form, where SQL Server
			// adds seconds and milliseconds.
			string mon = d.ToString("MMM", Inv), day = d.Day.ToString().PadLeft(2), hour = (d.Hour % 12 == 0 ? 12 : d.Hour % 12).ToString().PadLeft(2);
			return $"{mon} {day} {d.Year} {hour}:{d.Minute:00}{(d.Hour < 12 ? "AM" : "PM")}";
		}

		public static long ToLong(object v) => v switch
		{
			null => 0,
			long l => l,
			double d => (long)Math.Truncate(d),
			decimal m => (long)Math.Truncate(m),
			bool b => b ? 1 : 0,
			string s => s.Trim().Length == 0 ? 0 : long.TryParse(s.Trim(), NumberStyles.Integer, Inv, out long l) ? l :
				double.TryParse(s.Trim(), NumberStyles.Float, Inv, out double d) ? (long)d : throw new InvalidOperationException($"Conversion failed when converting the varchar value '{s}' to data type int."),
			byte[] b => b.Aggregate(0L, (a, x) => (a << 8) | x),
			_ => Convert.ToInt64(v, Inv)
		};

		public static double ToDouble(object v) => v switch
		{
			null => 0,
			long l => l,
			double d => d,
			string s => double.TryParse(s.Trim(), NumberStyles.Float, Inv, out double d) ? d : throw new InvalidOperationException($"Error converting data type varchar to float."),
			_ => Convert.ToDouble(v, Inv)
		};

		public static decimal ToDecimal(object v) => v switch
		{
			null => 0,
			long l => l,
			double d => (decimal)d,
			decimal m => m,
			string s => decimal.TryParse(s.Trim(), NumberStyles.Float, Inv, out decimal d) ? d : throw new InvalidOperationException($"Error converting data type varchar to numeric."),
			_ => Convert.ToDecimal(v, Inv)
		};

		public static bool ToBool(object v) => v switch
		{
			bool b => b,
			string s => s.Trim().ToLowerInvariant() switch { "true" => true, "false" => false, _ => ToLong(s) != 0 },
			_ => ToDouble(v) != 0
		};

		public static string ToText(object v) => v switch
		{
			null => null,
			string s => s,
			double d => d.ToString("0.###############", Inv),
			decimal m => m.ToString(Inv),
			byte[] b => Encoding.UTF8.GetString(b),
			DateTime dt => dt.ToString(DateFormat, Inv),
			Guid g => g.ToString().ToUpperInvariant(),
			bool b => b ? "1" : "0",
			_ => Convert.ToString(v, Inv)
		};

		public static byte[] ToBytes(object v) => v switch
		{
			byte[] b => b,
			string s => Encoding.Unicode.GetBytes(s),
			long l => BitConverter.GetBytes(l).Reverse().ToArray(),
			Guid g => g.ToByteArray(),
			_ => Encoding.UTF8.GetBytes(ToText(v))
		};

		public static DateTime ToDateTime(object v, int style = -1)
		{
			switch (v)
			{
				case DateTime dt: return dt;
				case long l: return new DateTime(1900, 1, 1).AddDays(l);
				case double d: return new DateTime(1900, 1, 1).AddDays(d);
				case string s:
					s = s.Trim();
					if (style is 103 or 3 or 104 or 4 or 105 or 5 && DateTime.TryParseExact(s, ["dd/MM/yyyy", "dd.MM.yyyy", "dd-MM-yyyy", "dd/MM/yy", "dd.MM.yy", "dd-MM-yy", "dd/MM/yyyy HH:mm:ss", "dd/MM/yyyy HH:mm"], Inv, DateTimeStyles.None, out var r0)) return r0;
					if (DateTime.TryParseExact(s, s_dateFormats, Inv, DateTimeStyles.AllowInnerWhite, out var r)) return r;
					if (DateTime.TryParse(s, Inv, DateTimeStyles.AllowWhiteSpaces, out r)) return r;
					throw new InvalidOperationException("Conversion failed when converting date and/or time from character string.");
			}
			throw new InvalidOperationException("Conversion failed when converting date and/or time.");
		}

		public static Guid ToGuid(object v) => v switch
		{
			Guid g => g,
			byte[] b when b.Length == 16 => new Guid(b),
			byte[] b => new Guid(b.Concat(new byte[16]).Take(16).ToArray()),
			string s => Guid.TryParse(s.Trim(), out var g) ? g : throw new InvalidOperationException("Conversion failed when converting from a character string to uniqueidentifier."),
			long l when l == 0 => Guid.Empty,
			_ => throw new InvalidOperationException("Conversion to uniqueidentifier failed.")
		};

		/// <summary>The type of a result column whose type the query does not tell, from its values.</summary>
		public static SqlType Guess(IEnumerable<object> values)
		{
			bool anyLong = false, anyDouble = false, anyText = false, anyBlob = false, big = false;
			foreach (var v in values)
				switch (v)
				{
					case long l: anyLong = true; if (l > int.MaxValue || l < int.MinValue) big = true; break;
					case double: anyDouble = true; break;
					case string: anyText = true; break;
					case byte[]: anyBlob = true; break;
				}
			if (anyBlob) return SqlType.VarBinMax;
			if (anyText) return SqlType.NVarMax;
			if (anyDouble) return SqlType.Float;
			if (anyLong) return big ? SqlType.BigInt : SqlType.Int;
			return SqlType.Int;
		}
	}
}
