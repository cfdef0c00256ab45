// Stand-in for SQL Server, for this project's tests and runs: the T-SQL built-in functions that SQLite lacks,
// registered on each session's SQLite connection (dates, CONVERT/CAST, NEWID, string helpers).
using System.Globalization;

namespace Valtatia.Stubs.SqlServer
{
	sealed partial class Session
	{
		static object N(object v) => v is DBNull ? null : v;
		static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

		void RegisterFunctions()
		{
			var c = Connection;
			c.CreateFunction("__now", () => DateTime.Now.ToString(Values.DateFormat, Inv), false);
			c.CreateFunction("__utcnow", () => DateTime.UtcNow.ToString(Values.DateFormat, Inv), false);
			c.CreateFunction("__newid", () => Guid.NewGuid().ToString().ToUpperInvariant(), false);
			c.CreateFunction("__cast", (object t, object v, object style, object from) => N(v) == null ? null : Values.Coerce(SqlType.Parse((string)t), N(v), (int)Values.ToLong(N(style) ?? -1L), N(from) as string), true);
			c.CreateFunction("__trycast", (object t, object v, object style, object from) =>
			{
				try { return N(v) == null ? null : Values.Coerce(SqlType.Parse((string)t), N(v), (int)Values.ToLong(N(style) ?? -1L), N(from) as string); }
				catch (Exception e) when (e is InvalidOperationException or FormatException or OverflowException) { return null; }
			}, true);
			c.CreateFunction("__add", (object a, object b) =>
			{
				a = N(a); b = N(b);
				if (a == null || b == null) return null;
				if (a is string || b is string) return Values.ToText(a) + Values.ToText(b);
				if (a is long x && b is long y) return x + y;
				return (object)(Values.ToDouble(a) + Values.ToDouble(b));
			}, true);
			c.CreateFunction("__replace", (object s, object f, object r) => N(s) == null || N(f) == null || N(r) == null ? null : Values.ToText(N(f)) == "" ? Values.ToText(N(s)) : Values.ToText(N(s)).Replace(Values.ToText(N(f)), Values.ToText(N(r)), StringComparison.OrdinalIgnoreCase), true);
			c.CreateFunction("__right", (object s, object n) => N(s) == null || N(n) == null ? null : Right(Values.ToText(N(s)), (int)Values.ToLong(n)), true);
			c.CreateFunction("__charindex", (object f, object s) => N(f) == null || N(s) == null ? null : (object)(long)(Values.ToText(N(s)).IndexOf(Values.ToText(N(f)), StringComparison.OrdinalIgnoreCase) + 1), true);
			c.CreateFunction("__charindex", (object f, object s, object start) =>
			{
				if (N(f) == null || N(s) == null) return null;
				string str = Values.ToText(N(s)); int st = Math.Max(0, (int)Values.ToLong(N(start) ?? 1L) - 1);
				return st >= str.Length ? 0L : (object)(long)(str.IndexOf(Values.ToText(N(f)), st, StringComparison.OrdinalIgnoreCase) + 1);
			}, true);
			c.CreateFunction("__round", (object v, object n, object trunc) =>
			{
				if (N(v) == null) return null;
				int d = (int)Values.ToLong(N(n) ?? 0L);
				if (v is long l && d >= 0) return l;
				decimal x = Values.ToDecimal(N(v)), f = (decimal)Math.Pow(10, d);
				decimal r = Values.ToLong(N(trunc) ?? 0L) != 0 ? decimal.Truncate(x * f) / f : Math.Round(x * f, MidpointRounding.AwayFromZero) / f;
				return Values.ToStorage(r);
			}, true);
			c.CreateFunction("__floor", (object v) => N(v) == null ? null : v is long ? v : Values.ToStorage(Math.Floor(Values.ToDecimal(v))), true);
			c.CreateFunction("__ceiling", (object v) => N(v) == null ? null : v is long ? v : Values.ToStorage(Math.Ceiling(Values.ToDecimal(v))), true);
			c.CreateFunction("__sign", (object v) => N(v) == null ? null : (object)(long)Math.Sign(Values.ToDouble(v)), true);
			c.CreateFunction("__power", (object a, object b) => N(a) == null || N(b) == null ? null : (object)Math.Pow(Values.ToDouble(a), Values.ToDouble(b)), true);
			c.CreateFunction("__sqrt", (object a) => N(a) == null ? null : (object)Math.Sqrt(Values.ToDouble(a)), true);
			c.CreateFunction("__square", (object a) => N(a) == null ? null : (object)(Values.ToDouble(a) * Values.ToDouble(a)), true);
			c.CreateFunction("__isnumeric", (object v) => N(v) is long or double ? 1L : N(v) is string s && double.TryParse(s.Trim(), NumberStyles.Any, Inv, out _) ? 1L : 0L, true);
			c.CreateFunction("__isdate", (object v) => { try { Values.ToDateTime(N(v)); return 1L; } catch { return 0L; } }, true);
			c.CreateFunction("__stuff", (object s, object st, object len, object ins) =>
			{
				if (N(s) == null) return null;
				string str = Values.ToText(N(s)); int a = (int)Values.ToLong(st) - 1, n = (int)Values.ToLong(len);
				if (a < 0 || a > str.Length) return null;
				return str[..a] + Values.ToText(N(ins)) + str[Math.Min(str.Length, a + n)..];
			}, true);
			c.CreateFunction("__replicate", (object s, object n) => N(s) == null ? null : string.Concat(Enumerable.Repeat(Values.ToText(N(s)), (int)Math.Max(0, Values.ToLong(n)))), true);
			c.CreateFunction("__space", (object n) => new string(' ', (int)Math.Max(0, Values.ToLong(N(n)))), true);
			c.CreateFunction("__reverse", (object s) => N(s) == null ? null : new string(Values.ToText(N(s)).Reverse().ToArray()), true);
			c.CreateFunction("__str", (object v) => N(v) == null ? null : Math.Round(Values.ToDouble(v)).ToString(Inv).PadLeft(10), true);
			c.CreateFunction("__concat", (object[] a) => string.Concat(a.Select(x => Values.ToText(N(x)) ?? "")), true);
			c.CreateFunction("__patindex", (object p, object s) =>
			{
				if (N(p) == null || N(s) == null) return null;
				// Only '%' at the two ends and '_' act as wildcards in this stub; a bracket set
				// such as [a-z] is matched as literal text, whereas SQL Server reads it as a
				// character set. The leading '^' is stripped again, so the match can start
				// anywhere even without a leading '%'. In SQL Server, a pattern with no leading
				// '%' matches only at position 1.
				string pat = "^" + System.Text.RegularExpressions.Regex.Escape(Values.ToText(N(p)).Trim('%')).Replace("_", ".") ;
				var m = System.Text.RegularExpressions.Regex.Match(Values.ToText(N(s)), pat.TrimStart('^'), System.Text.RegularExpressions.RegexOptions.IgnoreCase);
				return (object)(long)(m.Success ? m.Index + 1 : 0);
			}, true);
			c.CreateFunction("__format", (object v, object f) =>
			{
				if (N(v) == null) return null;
				string fmt = Values.ToText(N(f));
				if (v is string s) { try { return Values.ToDateTime(s).ToString(fmt, Inv); } catch (InvalidOperationException) { return s; } }
				return Values.ToDecimal(v).ToString(fmt, Inv);
			}, true);
			c.CreateFunction("__format", (object v, object f, object culture) => N(v) == null ? null : v is string s ? Values.ToDateTime(s).ToString(Values.ToText(f), new CultureInfo(Values.ToText(culture))) : Values.ToDecimal(v).ToString(Values.ToText(f), new CultureInfo(Values.ToText(culture))), true);
			c.CreateFunction("__dateadd", (object part, object n, object d) =>
			{
				if (N(n) == null || N(d) == null) return null;
				var dt = Values.ToDateTime(N(d)); double k = Values.ToDouble(n); int i = (int)Values.ToLong(n);
				dt = ((string)part) switch
				{
					"year" or "yy" or "yyyy" => dt.AddYears(i), "quarter" or "qq" or "q" => dt.AddMonths(3 * i), "month" or "mm" or "m" => dt.AddMonths(i),
					"week" or "wk" or "ww" => dt.AddDays(7 * i), "hour" or "hh" => dt.AddHours(i), "minute" or "mi" or "n" => dt.AddMinutes(i),
					"second" or "ss" or "s" => dt.AddSeconds(i), "millisecond" or "ms" => dt.AddMilliseconds(i), _ => dt.AddDays(i)
				};
				return dt.ToString(Values.DateFormat, Inv);
			}, true);
			c.CreateFunction("__datediff", (object part, object a, object b) =>
			{
				if (N(a) == null || N(b) == null) return null;
				DateTime x = Values.ToDateTime(N(a)), y = Values.ToDateTime(N(b));
				return (object)(((string)part) switch
				{
					"year" or "yy" or "yyyy" => (long)(y.Year - x.Year), "quarter" or "qq" or "q" => (y.Year - x.Year) * 4L + (y.Month - 1) / 3 - (x.Month - 1) / 3,
					"month" or "mm" or "m" => (y.Year - x.Year) * 12L + y.Month - x.Month, "week" or "wk" or "ww" => (long)Math.Floor((y.Date.AddDays(-(int)y.DayOfWeek) - x.Date.AddDays(-(int)x.DayOfWeek)).TotalDays / 7),
					"hour" or "hh" => (long)Math.Floor((Trunc(y, TimeSpan.TicksPerHour) - Trunc(x, TimeSpan.TicksPerHour)).TotalHours),
					"minute" or "mi" or "n" => (long)Math.Floor((Trunc(y, TimeSpan.TicksPerMinute) - Trunc(x, TimeSpan.TicksPerMinute)).TotalMinutes),
					"second" or "ss" or "s" => (long)Math.Floor((Trunc(y, TimeSpan.TicksPerSecond) - Trunc(x, TimeSpan.TicksPerSecond)).TotalSeconds),
					"millisecond" or "ms" => (long)(y - x).TotalMilliseconds, _ => (long)(y.Date - x.Date).TotalDays
				});
			}, true);
			c.CreateFunction("__datepart", (object part, object d) =>
			{
				if (N(d) == null) return null;
				var dt = Values.ToDateTime(N(d));
				return (object)(long)(((string)part) switch
				{
					"year" or "yy" or "yyyy" => dt.Year, "quarter" or "qq" or "q" => (dt.Month - 1) / 3 + 1, "month" or "mm" or "m" => dt.Month,
					"dayofyear" or "dy" or "y" => dt.DayOfYear, "weekday" or "dw" => (int)dt.DayOfWeek + 1, "week" or "wk" or "ww" => Inv.Calendar.GetWeekOfYear(dt, CalendarWeekRule.FirstDay, DayOfWeek.Sunday),
					"hour" or "hh" => dt.Hour, "minute" or "mi" or "n" => dt.Minute, "second" or "ss" or "s" => dt.Second, "millisecond" or "ms" => dt.Millisecond, _ => dt.Day
				});
			}, true);
			// Only month and weekday give names in this stub; any other part gives the day of the
			// month. SQL Server instead returns that part's value as text, for example the year
			// for DATENAME(year, d).
			c.CreateFunction("__datename", (object part, object d) => N(d) == null ? null : ((string)part) switch
			{
				"month" or "mm" or "m" => Values.ToDateTime(N(d)).ToString("MMMM", Inv), "weekday" or "dw" => Values.ToDateTime(N(d)).DayOfWeek.ToString(), _ => Values.ToDateTime(N(d)).Day.ToString()
			}, true);
			c.CreateFunction("__eomonth", (object d) => { if (N(d) == null) return null; var dt = Values.ToDateTime(N(d)); return new DateTime(dt.Year, dt.Month, 1).AddMonths(1).AddDays(-1).ToString(Values.DateFormat, Inv); }, true);
			c.CreateFunction("__datefromparts", (object y, object m, object d) => new DateTime((int)Values.ToLong(y), (int)Values.ToLong(m), (int)Values.ToLong(d)).ToString(Values.DateFormat, Inv), true);
			c.CreateFunction("__object_id", (object n) =>
			{
				string name = Values.ToText(N(n))?.Split('.').Last().Trim('[', ']');
				if (name == null) return null;
				// The id is not a stored object id. It is the hash of the lower-cased name taken
				// modulo 1000000 plus one, with any schema prefix and brackets removed first. Two
				// names can therefore share an id. Since .NET randomises string hashes per
				// process, the same name can also get a different id in another run.
				if (name.StartsWith('#')) return TempTables.ContainsKey(name) ? (object)(long)(Math.Abs(name.ToLowerInvariant().GetHashCode()) % 1000000 + 1) : null;
				return m_schema != null && m_schema.ContainsKey(name) ? (object)(long)(Math.Abs(name.ToLowerInvariant().GetHashCode()) % 1000000 + 1) : null;
			}, false);
			c.CreateFunction("__col_length", (object t, object col) =>
			{
				var ti = m_schema != null && m_schema.TryGetValue(Values.ToText(N(t))?.Split('.').Last().Trim('[', ']') ?? "", out var x) ? x : null;
				var cl = ti?.Find(Values.ToText(N(col)));
				return cl == null ? null : (object)(long)(cl.Type.Length < 0 ? -1 : cl.Type.IsUnicode ? cl.Type.Length * 2 : cl.Type.Length > 0 ? cl.Type.Length : 8);
			}, false);
			c.CreateFunction("__ident_current", (object t) => { lock (Database.Identity) return Database.Identity.TryGetValue(Values.ToText(N(t)) ?? "", out long v) ? (object)v : null; }, false);
		}

		static DateTime Trunc(DateTime d, long ticks) => new(d.Ticks - d.Ticks % ticks);
		static string Right(string s, int n) => n <= 0 ? "" : n >= s.Length ? s : s[^n..];
	}
}
