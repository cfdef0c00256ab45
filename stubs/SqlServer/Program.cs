// Stand-in for SQL Server, for this project's tests and runs (there is no SQL Server on these machines).
// A small TDS 7.4 server on 127.0.0.1 that System.Data.SqlClient (.NET and Mono) can talk to: it accepts any
// SQL login, keeps each database (the connection string's Initial Catalog) as one SQLite file in the data
// folder, and runs the T-SQL it is sent by translating it to SQLite.
//   dotnet run --project stubs/SqlServer -- --port 14330 --data <folder> [--trace]
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;

namespace Valtatia.Stubs.SqlServer
{
	static class Program
	{
		public static bool Trace;

		static int Main(string[] args)
		{
			int port = 14330; string data = Path.Combine(Path.GetTempPath(), "sqlserver-standin");
			for (int i = 0; i < args.Length; i++)
				switch (args[i])
				{
					case "--port": port = int.Parse(args[++i]); break;
					case "--data": data = args[++i]; break;
					case "--trace": Trace = true; break;
				}
			Directory.CreateDirectory(data);
			Database.Folder = Path.GetFullPath(data);
			var listener = new TcpListener(IPAddress.Loopback, port);
			listener.Start();
			Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1,{port}; databases in {Database.Folder}");
			while (true)
			{
				var client = listener.AcceptTcpClient();
				new Thread(() => new Connection(client).Run()) { IsBackground = true }.Start();
			}
		}
	}

	/// <summary>One client connection: login, then requests until the client leaves.</summary>
	sealed class Connection
	{
		readonly TcpClient m_client;
		TdsStream m_tds;
		Session m_session;
		int m_tdsVersion = 0x74000004;
		readonly Dictionary<int, (string Sql, string Decl)> m_prepared = new();
		int m_nextHandle = 1;

		public Connection(TcpClient c) { m_client = c; c.NoDelay = true; }

		public void Run()
		{
			try
			{
				m_tds = new TdsStream(m_client.GetStream());
				while (true)
				{
					var msg = m_tds.ReadMessage(out byte type, out byte status);
					if (msg == null) break;
					// RESETCONNECTION (0x08) rolls back an open transaction as SQL Server does; RESETCONNECTIONSKIPTRAN (0x10) keeps it.
					if ((status & 0x18) != 0 && m_session != null) m_session.Reset((status & 0x08) != 0);
					var w = new TokenWriter(m_tdsVersion);
					try
					{
						switch (type)
						{
							case 0x12: m_tds.Send(0x04, PreLogin()); continue;
							case 0x10: Login(msg); continue;
							case 0x01: Batch(msg, w); break;
							case 0x03: Rpc(msg, w); break;
							case 0x0E: TransactionManager(msg, w); break;
							case 0x07: BulkLoad(msg, w); break;
							case 0x06: w.Done(0xFD, TokenWriter.DoneAttn, 0, 0); break;
							default: w.Error(50000, 16, $"Packet type {type} is not supported by the SQL Server stand-in."); w.Done(0xFD, TokenWriter.DoneError, 0, 0); break;
						}
					}
					catch (Exception ex) when (ex is not IOException && m_session != null)
					{
						// A request the stand-in cannot read or run fails as an error, the connection stays.
						w = new TokenWriter(m_tdsVersion);
						w.Error(ex is SqlError se ? se.Number : 50000, 16, ex.Message);
						w.Done(0xFD, TokenWriter.DoneError, 0, 0);
					}
					m_tds.Send(0x04, w.ToArray());
				}
			}
			catch (IOException) { }
			catch (Exception ex) { Console.Error.WriteLine("connection failed: " + ex); }
			finally { m_session?.Dispose(); m_client.Dispose(); }
		}

		static byte[] PreLogin()
		{
			// VERSION, ENCRYPTION (not supported), INSTOPT, MARS; then the terminator and the data.
			var options = new (byte token, byte[] data)[] { (0, [16, 0, 0x10, 0, 0, 0]), (1, [2]), (2, [0]), (4, [0]) };
			var ms = new MemoryStream();
			int offset = options.Length * 5 + 1;
			foreach (var (token, data) in options)
			{
				ms.WriteByte(token); ms.WriteByte((byte)(offset >> 8)); ms.WriteByte((byte)offset);
				ms.WriteByte(0); ms.WriteByte((byte)data.Length); offset += data.Length;
			}
			ms.WriteByte(0xFF);
			foreach (var (_, data) in options) ms.Write(data);
			return ms.ToArray();
		}

		void Login(byte[] msg)
		{
			int clientVersion = (int)System.Buffers.Binary.BinaryPrimitives.ReadUInt32LittleEndian(msg.AsSpan(4));
			int packetSize = BitConverter.ToInt32(msg, 8);
			string Str(int at) { int ib = BitConverter.ToUInt16(msg, at), cch = BitConverter.ToUInt16(msg, at + 2); return Encoding.Unicode.GetString(msg, ib, cch * 2); }
			string user = Str(40), database = Str(68);
			bool sspi = BitConverter.ToUInt16(msg, 80) > 0;
			// TDS versions arrive little-endian in LOGIN7; answer with the client's own when it is older than 7.4.
			uint v = (uint)clientVersion;
			m_tdsVersion = v >= 0x74000004 || v < 0x70000000 ? 0x74000004 : (int)v;
			var w = new TokenWriter(m_tdsVersion);
			// Windows (SSPI) logins and empty user names are refused, and any other user name is
			// let in without its password being checked, whereas SQL Server supports both kinds of
			// login and checks the password.
			if (sspi || user == "")
			{
				w.Error(18456, 14, "Login failed: the SQL Server stand-in accepts SQL logins only (User ID and Password), not Windows authentication.");
				w.Done(0xFD, TokenWriter.DoneError, 0, 0);
				m_tds.Send(0x04, w.ToArray());
				throw new IOException("login refused");
			}
			if (database == "") database = "master";
			m_session = new Session(database);
			if (packetSize < 512 || packetSize > 32767) packetSize = 4096;
			w.EnvChange(1, database, "master");
			w.EnvChangeBytes(7, TdsTypes.Collation, []);
			w.EnvChange(2, "us_english", "");
			w.EnvChange(4, packetSize.ToString(), "4096");
			w.Info(5701, $"Changed database context to '{database}'.");
			w.LoginAck(m_tdsVersion);
			w.Done(0xFD, 0, 0, 0);
			m_tds.Send(0x04, w.ToArray());
			m_tds.PacketSize = packetSize;
		}

		/// <summary>Skips the ALL_HEADERS block that TDS 7.2+ requests start with.</summary>
		int SkipHeaders(byte[] msg) => m_tdsVersion >= 0x72000000 && msg.Length >= 4 ? BitConverter.ToInt32(msg, 0) : 0;

		void Batch(byte[] msg, TokenWriter w)
		{
			int at = SkipHeaders(msg);
			string sql = Encoding.Unicode.GetString(msg, at, msg.Length - at);
			// SqlBulkCopy's "insert bulk T (...) with (KEEP_NULLS, TABLOCK, ...)": the parser takes no options, so they are read here.
			var bulk = Regex.Match(sql, @"^\s*insert\s+bulk\b.*?\)\s*(with\s*\((?<opts>.*)\))\s*$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
			// Only KEEP_NULLS is kept: every other bulk option, such as TABLOCK, CHECK_CONSTRAINTS
			// or FIRE_TRIGGERS, is cut out here and has no effect, while SQL Server honours them.
			if (bulk.Success) sql = sql.Remove(bulk.Groups[1].Index, bulk.Groups[1].Length);
			m_session.BulkKeepNulls = bulk.Success && bulk.Groups["opts"].Value.Contains("KEEP_NULLS", StringComparison.OrdinalIgnoreCase);
			m_session.RunBatch(sql, w, false);
			w.Done(0xFD, (ushort)(m_session.TranCount > 0 ? TokenWriter.DoneInXact : 0), 0, 0);
		}

		void Rpc(byte[] msg, TokenWriter w)
		{
			var r = new BinaryReader(new MemoryStream(msg));
			r.BaseStream.Position = SkipHeaders(msg);
			while (r.BaseStream.Position < msg.Length)
			{
				int nameLen = r.ReadUInt16();
				string proc = nameLen == 0xFFFF ? r.ReadUInt16() switch { 10 => "sp_executesql", 11 => "sp_prepare", 12 => "sp_execute", 13 => "sp_prepexec", 15 => "sp_unprepare", var id => "proc#" + id }
					: Encoding.Unicode.GetString(r.ReadBytes(nameLen * 2));
				r.ReadUInt16();
				var ps = new List<(string Name, byte Status, TdsTypes.TypeInfo Info, object Value)>();
				while (r.BaseStream.Position < msg.Length)
				{
					byte next = msg[r.BaseStream.Position];
					if (next is 0x80 or 0xFF or 0xFE) { r.ReadByte(); break; }
					string name = TdsTypes.ReadBVarChar(r); byte status = r.ReadByte();
					var ti = TdsTypes.ReadTypeInfo(r);
					ps.Add((name, status, ti, TdsTypes.ReadValue(r, ti)));
				}
				// Only the last part of the procedure name is used, so a database or schema given
				// with it is ignored, whereas SQL Server resolves those parts.
				Call(proc.ToLowerInvariant().Split('.').Last().Trim('[', ']'), ps, w);
			}
		}

		void Call(string proc, List<(string Name, byte Status, TdsTypes.TypeInfo Info, object Value)> ps, TokenWriter w)
		{
			string sql = null, decl = null; int first = 0, handle = 0; bool returnHandle = false;
			switch (proc)
			{
				case "sp_executesql": sql = ps[0].Value as string; decl = ps.Count > 1 ? ps[1].Value as string : null; first = 2; break;
				case "sp_prepare": case "sp_prepexec":
					handle = m_nextHandle++; m_prepared[handle] = (ps[2].Value as string, ps[1].Value as string); returnHandle = true;
					if (proc == "sp_prepexec") { (sql, decl) = m_prepared[handle]; first = 3; }
					break;
				case "sp_execute": (sql, decl) = m_prepared[(int)Values.ToLong(ps[0].Value)]; first = 1; break;
				case "sp_unprepare": m_prepared.Remove((int)Values.ToLong(ps[0].Value)); break;
				case "sp_reset_connection": m_session.Reset(); break;
				default:
					{
						long rc = m_session.RunProcedureRpc(proc, ps.Select(p => (p.Name == "" ? null : p.Name, p.Value, (p.Status & 1) != 0)).ToList(), w, out var outputs);
						w.ReturnStatus((int)rc);
						for (int i = 0; i < ps.Count; i++)
							if ((ps[i].Status & 1) != 0)
							{
								int k = ps[i].Name == "" ? i : outputs.FindIndex(o => o.Name.Equals(ps[i].Name, StringComparison.OrdinalIgnoreCase));
								if (k >= 0 && k < outputs.Count) w.ReturnValue((ushort)i, ps[i].Name, ps[i].Info.Type, outputs[k].Value);
							}
						w.Done(0xFE, (ushort)(m_session.TranCount > 0 ? TokenWriter.DoneInXact : 0), 0, 0);
						return;
					}
			}
			var declared = Session.ParseDeclarations(decl);
			var args = new List<(string, SqlType, object)>();
			for (int i = first; i < ps.Count; i++)
			{
				string name = ps[i].Name != "" ? ps[i].Name : i - first < declared.Count ? declared[i - first].Name : "@p" + i;
				var d = declared.FirstOrDefault(x => x.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
				args.Add((name, d.Type ?? ps[i].Info.Type, ps[i].Value));
			}
			if (sql != null) m_session.RunBatch(sql, w, true, args);
			w.ReturnStatus(0);
			if (returnHandle) w.ReturnValue(0, ps[0].Name, SqlType.Int, (long)handle);
			for (int i = first; i < ps.Count; i++)
				if ((ps[i].Status & 1) != 0)
				{
					string name = args[i - first].Item1;
					w.ReturnValue((ushort)i, name, ps[i].Info.Type, m_session.Vars.GetValueOrDefault(name));
				}
			w.Done(0xFE, (ushort)(m_session.TranCount > 0 ? TokenWriter.DoneInXact : 0), 0, 0);
		}

		void TransactionManager(byte[] msg, TokenWriter w)
		{
			var r = new BinaryReader(new MemoryStream(msg));
			r.BaseStream.Position = SkipHeaders(msg);
			int request = r.ReadUInt16();
			try
			{
				switch (request)
				{
					case 5:
						r.ReadByte(); TdsTypes.ReadBVarChar(r);
						if (m_session.TranCount == 0) { m_session.BeginTran(); w.EnvChangeBytes(8, BitConverter.GetBytes(m_session.TransactionId), []); }
						else m_session.BeginTran();
						break;
					case 7:
					case 8:
						{
							string name = TdsTypes.ReadBVarChar(r);
							byte flags = r.BaseStream.Position < msg.Length ? r.ReadByte() : (byte)0;
							if (request == 8 && name != "") { m_session.RollbackTran(name); break; }
							if (m_session.TranCount > 0)
							{
								var id = BitConverter.GetBytes(m_session.TransactionId);
								if (request == 7) { m_session.TranCount = 1; m_session.CommitTran(); } else m_session.RollbackTran();
								w.EnvChangeBytes(request == 7 ? (byte)9 : (byte)10, [], id);
							}
							if ((flags & 1) != 0) { m_session.BeginTran(); w.EnvChangeBytes(8, BitConverter.GetBytes(m_session.TransactionId), []); }
							break;
						}
					case 9: m_session.Exec($"SAVEPOINT {Session.Q(TdsTypes.ReadBVarChar(r))}"); break;
					default: throw new SqlError("Distributed transactions are not supported by the SQL Server stand-in.");
				}
				w.Done(0xFD, 0, 0, 0);
			}
			catch (SqlError e)
			{
				w.Error(e.Number, 16, e.Message); w.Done(0xFD, TokenWriter.DoneError, 0, 0);
			}
		}

		void BulkLoad(byte[] msg, TokenWriter w)
		{
			try
			{
				var r = new BinaryReader(new MemoryStream(msg));
				if (r.ReadByte() != 0x81) throw new SqlError("Bulk load data must start with COLMETADATA.");
				int n = r.ReadUInt16();
				var infos = new List<TdsTypes.TypeInfo>(); var names = new List<string>();
				for (int i = 0; i < n; i++)
				{
					r.ReadInt32(); r.ReadUInt16();
					var ti = TdsTypes.ReadTypeInfo(r);
					if (ti.Tds is 0x22 or 0x23 or 0x63) { int parts = r.ReadByte(); for (int k = 0; k < parts; k++) TdsTypes.ReadUsVarChar(r); }
					infos.Add(ti); names.Add(TdsTypes.ReadBVarChar(r));
				}
				var rows = new List<object[]>();
				while (r.BaseStream.Position < msg.Length)
				{
					byte token = r.ReadByte();
					if (token != 0xD1) break;
					var row = new object[n];
					for (int i = 0; i < n; i++) row[i] = Values.ToStorage(TdsTypes.ReadValue(r, infos[i], true));
					rows.Add(row);
				}
				var table = m_session.Table(m_session.BulkTable) ?? throw new SqlError($"Invalid object name '{m_session.BulkTable}'.", 208);
				long count = m_session.InsertRows(table, names, rows, null, null, true);
				w.Done(0xFD, TokenWriter.DoneCount, 0xF0, count);
			}
			catch (SqlError e) { w.Error(e.Number, 16, e.Message); w.Done(0xFD, TokenWriter.DoneError, 0, 0); }
		}
	}
}
