// Stand-in for SQL Server, for this project's tests and runs: one client session on one database
// (an SQLite file), its variables, temp tables, transaction count, identity values and the declared
// T-SQL types of every column (kept in the side table __tsql_columns of the SQLite file).
using Microsoft.Data.Sqlite;
using SQLitePCL;

namespace Valtatia.Stubs.SqlServer
{
	/// <summary>A table's declared columns.</summary>
	sealed class TableInfo
	{
		public string Name; public bool Temp;
		public List<Column> Columns = new();
		public long Seed = 1, Increment = 1;
		public Column IdentityColumn => Columns.FirstOrDefault(c => c.Identity);
		public Column Find(string name) => Columns.FirstOrDefault(c => string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase));
	}

	/// <summary>A database file shared by all sessions that name it: its identity counters.</summary>
	sealed class Database
	{
		public string Name, Path;
		public readonly Dictionary<string, long> Identity = new(StringComparer.OrdinalIgnoreCase);
		static readonly Dictionary<string, Database> s_all = new(StringComparer.OrdinalIgnoreCase);
		public static string Folder;

		public static Database Get(string name)
		{
			lock (s_all)
			{
				if (!s_all.TryGetValue(name, out var db))
				{
					string file = new string(name.Select(c => char.IsLetterOrDigit(c) || c is '_' or '-' ? c : '_').ToArray());
					db = new Database { Name = name, Path = System.IO.Path.Combine(Folder, file + ".db") };
					s_all[name] = db;
				}
				return db;
			}
		}
	}

	/// <summary>A query's result: columns with SQL Server types and rows of storage values.</summary>
	sealed class ResultSet
	{
		public List<Column> Columns = new();
		public List<object[]> Rows = new();
		public string[] OriginTable, OriginColumn;
	}

	sealed class SqlError : Exception
	{
		public int Number;
		public SqlError(string message, int number = 50000) : base(message) { Number = number; }
	}

	sealed partial class Session : IDisposable
	{
		public SqliteConnection Connection;
		sqlite3 m_db;
		public Database Database;
		public readonly Dictionary<string, object> Vars = new(StringComparer.OrdinalIgnoreCase);
		public readonly Dictionary<string, SqlType> VarTypes = new(StringComparer.OrdinalIgnoreCase);
		public readonly Dictionary<string, TableInfo> TempTables = new(StringComparer.OrdinalIgnoreCase);
		readonly Dictionary<string, long> m_tempIdentity = new(StringComparer.OrdinalIgnoreCase);
		public readonly HashSet<string> IdentityInsert = new(StringComparer.OrdinalIgnoreCase);
		Dictionary<string, TableInfo> m_schema; long m_schemaVersion = -1;
		readonly HashSet<string> m_attached = new(StringComparer.OrdinalIgnoreCase);
		public int TranCount; public long TransactionId;
		public object ScopeIdentity, LastIdentity; public long RowCount; public SqlError LastError;
		public bool NoCount, FmtOnly, XactAbort;
		static long s_nextTran = 1;

		public Session(string database)
		{
			Open(database);
		}

		public void Open(string database)
		{
			Connection?.Dispose(); TempTables.Clear(); m_attached.Clear(); m_schemaVersion = -1; TranCount = 0;
			Database = Database.Get(database);
			Connection = new SqliteConnection("Data Source=" + Database.Path + ";Pooling=False");
			Connection.Open();
			m_db = Connection.Handle;
			// A statement waits at most 30 seconds for another session's SQLite lock and then
			// fails with SQLite's busy error, whereas SQL Server by default waits for a lock
			// without limit.
			raw.sqlite3_busy_timeout(m_db, 30000);
			raw.sqlite3_db_config(m_db, 1013, 0, out int _); // no "double-quoted" string literals: a wrong column name must fail
			raw.sqlite3_db_config(m_db, 1014, 0, out int _);
			Exec("PRAGMA journal_mode=WAL"); Exec("PRAGMA synchronous=NORMAL");
			Exec("CREATE TABLE IF NOT EXISTS __tsql_columns (tbl TEXT COLLATE NOCASE, col TEXT COLLATE NOCASE, ord INTEGER, type TEXT, nullable INTEGER, ident INTEGER, seed INTEGER, incr INTEGER)");
			Exec("CREATE TABLE IF NOT EXISTS __tsql_identity (tbl TEXT PRIMARY KEY COLLATE NOCASE, last INTEGER)");
			// Every table is reported under schema 'dbo', whereas SQL Server gives each table's
			// real schema.
			Exec("CREATE VIEW IF NOT EXISTS \"INFORMATION_SCHEMA.TABLES\" AS SELECT '" + database.Replace("'", "''") + "' AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, name AS TABLE_NAME, CASE type WHEN 'view' THEN 'VIEW' ELSE 'BASE TABLE' END AS TABLE_TYPE FROM sqlite_master WHERE type IN ('table','view') AND name NOT LIKE '\\_\\_tsql%' ESCAPE '\\' AND name NOT LIKE 'sqlite%' AND name NOT LIKE 'INFORMATION_SCHEMA.%' AND name NOT LIKE 'sys.%'");
			// Only these six columns are given, without TABLE_CATALOG, lengths, precision or
			// defaults that SQL Server's view has; DATA_TYPE is the declared type with any '(...)'
			// part cut off.
			Exec("CREATE VIEW IF NOT EXISTS \"INFORMATION_SCHEMA.COLUMNS\" AS SELECT 'dbo' AS TABLE_SCHEMA, tbl AS TABLE_NAME, col AS COLUMN_NAME, ord AS ORDINAL_POSITION, CASE WHEN instr(type,'(')>0 THEN substr(type,1,instr(type,'(')-1) ELSE type END AS DATA_TYPE, CASE nullable WHEN 1 THEN 'YES' ELSE 'NO' END AS IS_NULLABLE FROM __tsql_columns");
			// Only name and object_id are given, object_id being the SQLite rowid of the
			// sqlite_master entry, whereas SQL Server's sys.tables has many more columns.
			Exec("CREATE VIEW IF NOT EXISTS \"sys.tables\" AS SELECT name, rowid AS object_id FROM sqlite_master WHERE type='table' AND name NOT LIKE '\\_\\_tsql%' ESCAPE '\\' AND name NOT LIKE 'sqlite%'");
			RegisterFunctions();
		}

		public void Dispose() { try { if (TranCount > 0) Exec("ROLLBACK"); } catch { } Connection?.Dispose(); }

		/// <summary>Resets the session as a pooled connection's reuse asks (temp tables, variables, transaction).</summary>
		public void Reset(bool rollback = true)
		{
			if (rollback && TranCount > 0) { try { Exec("ROLLBACK"); } catch { } TranCount = 0; }
			foreach (var t in TempTables.Keys.ToList()) { try { Exec($"DROP TABLE IF EXISTS temp.{Q(t)}"); } catch { } }
			TempTables.Clear(); Vars.Clear(); VarTypes.Clear(); IdentityInsert.Clear(); NoCount = FmtOnly = XactAbort = false;
		}

		public static string Q(string name) => "\"" + name.Replace("\"", "\"\"") + "\"";

		#region Schema
		public Dictionary<string, TableInfo> Schema
		{
			get
			{
				long v = (long)QueryValue("PRAGMA schema_version");
				if (v != m_schemaVersion || m_schema == null)
				{
					m_schema = LoadSchema("main"); m_schemaVersion = v;
				}
				return m_schema;
			}
		}

		/// <summary>The declared tables of an SQLite schema: "main" (this database) or an attached one.</summary>
		Dictionary<string, TableInfo> LoadSchema(string schema)
		{
			var s = new Dictionary<string, TableInfo>(StringComparer.OrdinalIgnoreCase);
			foreach (var r in Query($"SELECT tbl, col, type, nullable, ident, seed, incr FROM {Q(schema)}.__tsql_columns ORDER BY tbl, ord").Rows)
			{
				string t = (string)r[0];
				if (!s.TryGetValue(t, out var ti)) s[t] = ti = new TableInfo { Name = t };
				ti.Columns.Add(new Column((string)r[1], SqlType.Parse((string)r[2])) { Nullable = Values.ToLong(r[3]) != 0, Identity = Values.ToLong(r[4]) != 0 });
				if (Values.ToLong(r[4]) != 0) { ti.Seed = Values.ToLong(r[5]); ti.Increment = Values.ToLong(r[6]); }
			}
			return s;
		}

		/// <summary>
		/// The SQLite schema of a name's database part ([Database].[schema].[Table]): null for this database, else
		/// that database's file, ATTACHed under the database's name on first use (one SQL Server instance holds both).
		/// </summary>
		public string DatabaseOf(Microsoft.SqlServer.TransactSql.ScriptDom.SchemaObjectName n)
		{
			string db = n.DatabaseIdentifier?.Value;
			if (db == null || db.Equals(Database.Name, StringComparison.OrdinalIgnoreCase)) return null;
			if (!m_attached.Contains(db))
			{
				if (raw.sqlite3_get_autocommit(m_db) == 0) throw new SqlError($"This SQL Server stand-in reaches database '{db}' only outside a transaction (SQLite ATTACH).");
				Exec("ATTACH DATABASE @p AS " + Q(db), ("@p", Database.Get(db).Path));
				Exec($"CREATE TABLE IF NOT EXISTS {Q(db)}.__tsql_columns (tbl TEXT COLLATE NOCASE, col TEXT COLLATE NOCASE, ord INTEGER, type TEXT, nullable INTEGER, ident INTEGER, seed INTEGER, incr INTEGER)");
				m_attached.Add(db);
			}
			return db;
		}

		/// <summary>Finds a table of this database or (database given) of an attached one; null when unknown.</summary>
		public TableInfo Table(string name, string database) => database == null ? Table(name) : LoadSchema(database).GetValueOrDefault(name);

		/// <summary>Finds a table (temp tables first); null when unknown.</summary>
		public TableInfo Table(string name)
		{
			if (name == null) return null;
			if (TempTables.TryGetValue(name, out var t)) return t;
			return Schema.TryGetValue(name, out t) ? t : null;
		}

		public void SaveTable(TableInfo t)
		{
			if (t.Temp) { TempTables[t.Name] = t; m_tempIdentity.Remove(t.Name); return; }
			Exec("DELETE FROM __tsql_columns WHERE tbl = @t", ("@t", t.Name));
			int i = 1;
			foreach (var c in t.Columns)
				Exec("INSERT INTO __tsql_columns VALUES (@t, @c, @o, @ty, @n, @i, @s, @inc)", ("@t", t.Name), ("@c", c.Name), ("@o", (long)i++),
					("@ty", c.Type.ToString()), ("@n", c.Nullable ? 1L : 0L), ("@i", c.Identity ? 1L : 0L), ("@s", t.Seed), ("@inc", t.Increment));
			m_schemaVersion = -1;
		}

		public void DropTableInfo(string name)
		{
			if (TempTables.Remove(name)) { m_tempIdentity.Remove(name); return; }
			Exec("DELETE FROM __tsql_columns WHERE tbl = @t", ("@t", name));
			Exec("DELETE FROM __tsql_identity WHERE tbl = @t", ("@t", name));
			lock (Database.Identity) Database.Identity.Remove(name);
			m_schemaVersion = -1;
		}
		#endregion

		#region Identity
		/// <summary>Makes sure the table's identity counter is known before an insert runs.</summary>
		public void LoadIdentity(TableInfo t, bool force = false)
		{
			var ic = t.IdentityColumn; if (ic == null) return;
			var counters = t.Temp ? m_tempIdentity : Database.Identity;
			lock (counters)
			{
				if (counters.ContainsKey(t.Name) && !force) return;
				object max = QueryValue($"SELECT max({Q(ic.Name)}) FROM {Q(t.Name)}");
				long last = max == null ? t.Seed - t.Increment : Values.ToLong(max);
				if (!t.Temp && QueryValue("SELECT last FROM __tsql_identity WHERE tbl = @t", ("@t", t.Name)) is long saved) last = Math.Max(last, saved);
				if (counters.TryGetValue(t.Name, out long known)) last = Math.Max(last, known);
				counters[t.Name] = last;
			}
		}

		long NextIdentity(string table)
		{
			var t = Table(table);
			var counters = t?.Temp == true ? m_tempIdentity : Database.Identity;
			long v;
			lock (counters) { counters.TryGetValue(table, out long last); v = last + (t?.Increment ?? 1); counters[table] = v; }
			ScopeIdentity = LastIdentity = v;
			return v;
		}

		public void SaveIdentity(TableInfo t)
		{
			if (t.Temp || t.IdentityColumn == null) return;
			long last; lock (Database.Identity) last = Database.Identity[t.Name];
			Exec("INSERT OR REPLACE INTO __tsql_identity VALUES (@t, @l)", ("@t", t.Name), ("@l", last));
		}
		#endregion

		#region SQLite access
		/// <summary>Runs one SQLite statement and gives its rows; parameters come from the given list and the session's variables.</summary>
		public ResultSet Query(string sql, params (string, object)[] args) => Run(sql, true, args);
		public int Exec(string sql, params (string, object)[] args) { Run(sql, false, args); return raw.sqlite3_changes(m_db); }
		public object QueryValue(string sql, params (string, object)[] args) { var r = Run(sql, true, args); return r.Rows.Count > 0 ? r.Rows[0][0] : null; }

		ResultSet Run(string sql, bool rows, (string, object)[] args)
		{
			if (Program.Trace) Console.Error.WriteLine("  sqlite> " + sql);
			int rc = raw.sqlite3_prepare_v2(m_db, sql, out sqlite3_stmt stmt);
			if (rc != raw.SQLITE_OK) throw Fail();
			using (stmt)
			{
				int np = raw.sqlite3_bind_parameter_count(stmt);
				for (int i = 1; i <= np; i++)
				{
					string name = raw.sqlite3_bind_parameter_name(stmt, i).utf8_to_string();
					object v; bool found = false; v = null;
					foreach (var a in args) if (string.Equals(a.Item1, name, StringComparison.OrdinalIgnoreCase)) { v = a.Item2; found = true; break; }
					if (!found)
					{
						if (name.StartsWith("@__")) v = Special(name);
						else if (Vars.TryGetValue(name, out v)) { }
						else throw new SqlError($"Must declare the scalar variable \"{name}\".", 137);
					}
					Bind(stmt, i, v);
				}
				var rs = new ResultSet();
				int n = raw.sqlite3_column_count(stmt);
				rc = raw.sqlite3_step(stmt);
				if (rc != raw.SQLITE_ROW && rc != raw.SQLITE_DONE) throw Fail();
				if (!rows) return rs;
				rs.OriginTable = new string[n]; rs.OriginColumn = new string[n];
				for (int i = 0; i < n; i++)
				{
					rs.Columns.Add(new Column(raw.sqlite3_column_name(stmt, i).utf8_to_string(), null));
					rs.OriginTable[i] = raw.sqlite3_column_table_name(stmt, i).utf8_to_string();
					rs.OriginColumn[i] = raw.sqlite3_column_origin_name(stmt, i).utf8_to_string();
				}
				while (rc == raw.SQLITE_ROW)
				{
					var row = new object[n];
					for (int i = 0; i < n; i++)
						row[i] = raw.sqlite3_column_type(stmt, i) switch
						{
							raw.SQLITE_INTEGER => raw.sqlite3_column_int64(stmt, i),
							raw.SQLITE_FLOAT => raw.sqlite3_column_double(stmt, i),
							raw.SQLITE_TEXT => raw.sqlite3_column_text(stmt, i).utf8_to_string(),
							raw.SQLITE_BLOB => raw.sqlite3_column_blob(stmt, i).ToArray(),
							_ => null
						};
					rs.Rows.Add(row);
					rc = raw.sqlite3_step(stmt);
					if (rc != raw.SQLITE_ROW && rc != raw.SQLITE_DONE) throw Fail();
				}
				return rs;
			}
		}

		object Special(string name) => name.ToLowerInvariant() switch
		{
			"@__scope_identity" => ScopeIdentity,
			"@__identity" => LastIdentity,
			"@__rowcount" => RowCount,
			"@__trancount" => (long)TranCount,
			"@__error_message" => LastError?.Message,
			"@__error_number" => (long?)LastError?.Number,
			_ => null
		};

		static void Bind(sqlite3_stmt stmt, int i, object v)
		{
			switch (Values.ToStorage(v))
			{
				case null: raw.sqlite3_bind_null(stmt, i); break;
				case long l: raw.sqlite3_bind_int64(stmt, i, l); break;
				case double d: raw.sqlite3_bind_double(stmt, i, d); break;
				case byte[] b: raw.sqlite3_bind_blob(stmt, i, b); break;
				case var o: raw.sqlite3_bind_text(stmt, i, Values.ToText(o)); break;
			}
		}

		Exception Fail()
		{
			string msg = raw.sqlite3_errmsg(m_db).utf8_to_string();
			if (msg.Contains(" - should this be")) msg = msg[..msg.IndexOf(" - should this be")].Replace("\"", "");
			if (msg.StartsWith("ambiguous column name: ")) return new SqlError($"Ambiguous column name '{msg[23..].Split('.').Last()}'.", 209);
			if (msg.StartsWith("no such table: ")) return new SqlError($"Invalid object name '{msg[15..]}'.", 208);
			if (msg.StartsWith("no such column: ")) return new SqlError($"Invalid column name '{msg[16..].Split('.').Last()}'.", 207);
			if (msg.StartsWith("UNIQUE constraint failed: "))
			{
				string tbl = msg[26..].Split('.')[0];
				// Every SQLite UNIQUE failure becomes a PRIMARY KEY violation 2627 named
				// PK_<table>, whereas SQL Server names the actual constraint and gives 2601 for a
				// duplicate in a unique index.
				return new SqlError($"Violation of PRIMARY KEY constraint 'PK_{tbl}'. Cannot insert duplicate key in object 'dbo.{tbl}'. ({msg})", 2627);
			}
			if (msg.StartsWith("NOT NULL constraint failed: "))
			{
				var p = msg[28..].Split('.');
				return new SqlError($"Cannot insert the value NULL into column '{p.Last()}', table '{Database.Name}.dbo.{p[0]}'; column does not allow nulls. INSERT fails.", 515);
			}
			if (msg.Contains("already exists")) return new SqlError($"There is already an object named '{msg.Split(' ').Reverse().Skip(2).FirstOrDefault()?.Trim('"')}' in the database. ({msg})", 2714);
			// Any other SQLite error comes back as number 50000 with SQLite's own text, not the
			// number and message SQL Server would give.
			return new SqlError(msg);
		}
		#endregion

		#region Transactions
		public void BeginTran()
		{
			// The first BEGIN takes SQLite's write lock on the whole database file at once, so
			// other sessions' writes wait until commit or rollback, whereas SQL Server's BEGIN
			// TRAN takes no locks by itself and locks rows as they are touched.
			if (TranCount++ == 0) { Exec("BEGIN IMMEDIATE"); TransactionId = Interlocked.Increment(ref s_nextTran); }
		}
		public void CommitTran()
		{
			if (TranCount == 0) throw new SqlError("The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.", 3902);
			if (--TranCount == 0) Exec("COMMIT");
		}
		public void RollbackTran(string savepoint = null)
		{
			if (TranCount == 0) throw new SqlError("The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.", 3903);
			if (savepoint != null) { Exec($"ROLLBACK TO {Q(savepoint)}"); return; }
			TranCount = 0; Exec("ROLLBACK");
		}
		#endregion
	}
}
