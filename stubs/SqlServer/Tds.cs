// Stand-in for SQL Server, for this project's tests and runs: the TDS wire protocol part.
// Reads the client's packets (PRELOGIN, LOGIN7, SQL batch, RPC, transaction manager, bulk load) and writes
// the server's token stream (LOGINACK, ENVCHANGE, COLMETADATA, ROW, DONE, ERROR, RETURNVALUE).
using System.Buffers.Binary;
using System.Numerics;
using System.Text;

namespace Valtatia.Stubs.SqlServer
{
	/// <summary>A SQL Server column or parameter type: name (lower case), length (-1 = MAX), precision, scale.</summary>
	sealed class SqlType
	{
		public string Name; public int Length; public byte Precision; public byte Scale;
		public SqlType(string name, int length = 0, byte precision = 0, byte scale = 0)
		{ Name = name; Length = length; Precision = precision; Scale = scale; }

		public static readonly SqlType Int = new("int"), BigInt = new("bigint"), Bit = new("bit"), Float = new("float"),
			DateTime = new("datetime"), Date = new("date"), Guid = new("uniqueidentifier"), NVarMax = new("nvarchar", -1),
			VarBinMax = new("varbinary", -1), Money = new("money"), Identity = new("numeric", 0, 38, 0);

		public bool IsText => Name is "char" or "varchar" or "nchar" or "nvarchar" or "text" or "ntext" or "sysname" or "xml";
		public bool IsUnicode => Name is "nchar" or "nvarchar" or "ntext" or "sysname" or "xml";
		public bool IsBinary => Name is "binary" or "varbinary" or "image" or "timestamp" or "rowversion";
		public bool IsDate => Name is "datetime" or "datetime2" or "date" or "smalldatetime" or "datetimeoffset" or "time";
		public bool IsInteger => Name is "int" or "bigint" or "smallint" or "tinyint" or "bit";
		public bool IsNumeric => IsInteger || Name is "decimal" or "numeric" or "money" or "smallmoney" or "float" or "real";

		/// <summary>Parses a T-SQL type text such as "nvarchar(50)", "decimal(18, 2)", "varchar(max)".</summary>
		public static SqlType Parse(string text)
		{
			if (string.IsNullOrWhiteSpace(text)) return null;
			text = text.Trim().ToLowerInvariant().Replace("[", "").Replace("]", "");
			string name = text, args = null;
			int i = text.IndexOf('(');
			if (i >= 0) { name = text[..i].Trim(); args = text[(i + 1)..].TrimEnd(')', ' '); }
			if (name.StartsWith("sys.") || name.StartsWith("dbo.")) name = name[4..];
			name = name switch { "integer" => "int", "character varying" => "varchar", "double precision" => "float", "dec" => "decimal", "sysname" => "nvarchar", "rowversion" => "timestamp", _ => name };
			var t = new SqlType(name);
			string[] a = args?.Split(',').Select(s => s.Trim()).ToArray() ?? [];
			if (t.IsText || t.IsBinary)
				t.Length = a.Length > 0 ? (a[0] == "max" ? -1 : int.Parse(a[0])) : (text.StartsWith("sysname") ? 128 : name is "text" or "ntext" or "image" or "xml" ? -1 : name == "timestamp" ? 8 : 1);
			else if (name is "decimal" or "numeric")
			{ t.Precision = a.Length > 0 ? byte.Parse(a[0]) : (byte)18; t.Scale = a.Length > 1 ? byte.Parse(a[1]) : (byte)0; }
			else if (name is "datetime2" or "time" or "datetimeoffset") t.Scale = a.Length > 0 ? byte.Parse(a[0]) : (byte)7;
			else if (name == "float" && a.Length > 0 && int.Parse(a[0]) <= 24) t.Name = "real";
			return t;
		}

		public override string ToString() => Name switch
		{
			"decimal" or "numeric" => $"{Name}({Precision},{Scale})",
			"datetime2" or "time" or "datetimeoffset" => $"{Name}({Scale})",
			_ when (IsText || IsBinary) && Name is not ("text" or "ntext" or "image" or "xml" or "timestamp") => $"{Name}({(Length < 0 ? "max" : Length.ToString())})",
			_ => Name
		};
	}

	/// <summary>A result column.</summary>
	sealed class Column
	{
		public string Name; public SqlType Type; public bool Nullable = true; public bool Identity;
		public Column(string name, SqlType type) { Name = name; Type = type; }
	}

	/// <summary>Reads and writes TDS packets on one client socket.</summary>
	sealed class TdsStream
	{
		readonly Stream m_stream;
		public int PacketSize = 4096;
		public TdsStream(Stream s) { m_stream = s; }

		/// <summary>Reads one whole message (all packets up to end-of-message). Null when the client went away.</summary>
		public byte[] ReadMessage(out byte type, out byte status)
		{
			var ms = new MemoryStream(); type = 0; status = 0;
			var header = new byte[8];
			while (true)
			{
				if (!ReadExactly(header, 8)) return null;
				type = header[0]; status |= header[1];
				int len = BinaryPrimitives.ReadUInt16BigEndian(header.AsSpan(2));
				var body = new byte[len - 8];
				if (!ReadExactly(body, body.Length)) return null;
				ms.Write(body);
				if ((header[1] & 0x01) != 0) return ms.ToArray();
			}
		}

		bool ReadExactly(byte[] buf, int count)
		{
			int got = 0;
			while (got < count) { int n = m_stream.Read(buf, got, count - got); if (n <= 0) return false; got += n; }
			return true;
		}

		public void Send(byte type, byte[] payload)
		{
			int max = PacketSize - 8, offset = 0; byte id = 1;
			do
			{
				int n = Math.Min(max, payload.Length - offset);
				var packet = new byte[n + 8];
				packet[0] = type; packet[1] = (byte)(offset + n >= payload.Length ? 1 : 0);
				BinaryPrimitives.WriteUInt16BigEndian(packet.AsSpan(2), (ushort)(n + 8));
				packet[4] = 0; packet[5] = 0x33; packet[6] = id++; packet[7] = 0;
				Buffer.BlockCopy(payload, offset, packet, 8, n);
				m_stream.Write(packet);
				offset += n;
			} while (offset < payload.Length);
			m_stream.Flush();
		}
	}

	/// <summary>TDS value encoding shared by the reader and the writer.</summary>
	static class TdsTypes
	{
		public static readonly byte[] Collation = [0x09, 0x04, 0xD0, 0x00, 0x34]; // SQL_Latin1_General_CP1_CI_AS
		public static readonly Encoding Ansi;
		static TdsTypes() { Encoding.RegisterProvider(CodePagesEncodingProvider.Instance); Ansi = Encoding.GetEncoding(1252); }
		static readonly System.DateTime s_base1900 = new(1900, 1, 1);

		/// <summary>Type info read from a client's parameter or bulk-load metadata.</summary>
		public sealed class TypeInfo { public byte Tds; public int MaxLen; public byte Prec, Scale; public SqlType Type; public bool Plp; }

		public static TypeInfo ReadTypeInfo(BinaryReader r)
		{
			var ti = new TypeInfo { Tds = r.ReadByte() };
			switch (ti.Tds)
			{
				case 0x30: ti.Type = new("tinyint"); ti.MaxLen = 1; break;
				case 0x32: ti.Type = new("bit"); ti.MaxLen = 1; break;
				case 0x34: ti.Type = new("smallint"); ti.MaxLen = 2; break;
				case 0x38: ti.Type = new("int"); ti.MaxLen = 4; break;
				case 0x7F: ti.Type = new("bigint"); ti.MaxLen = 8; break;
				case 0x3B: ti.Type = new("real"); ti.MaxLen = 4; break;
				case 0x3E: ti.Type = new("float"); ti.MaxLen = 8; break;
				case 0x3C: ti.Type = new("money"); ti.MaxLen = 8; break;
				case 0x7A: ti.Type = new("smallmoney"); ti.MaxLen = 4; break;
				case 0x3D: ti.Type = new("datetime"); ti.MaxLen = 8; break;
				case 0x3A: ti.Type = new("smalldatetime"); ti.MaxLen = 4; break;
				case 0x1F: ti.Type = new("int"); ti.MaxLen = 0; break;
				case 0x26: ti.MaxLen = r.ReadByte(); ti.Type = new(ti.MaxLen switch { 1 => "tinyint", 2 => "smallint", 8 => "bigint", _ => "int" }); break;
				case 0x68: ti.MaxLen = r.ReadByte(); ti.Type = new("bit"); break;
				case 0x6D: ti.MaxLen = r.ReadByte(); ti.Type = new(ti.MaxLen == 4 ? "real" : "float"); break;
				case 0x6E: ti.MaxLen = r.ReadByte(); ti.Type = new(ti.MaxLen == 4 ? "smallmoney" : "money"); break;
				case 0x6F: ti.MaxLen = r.ReadByte(); ti.Type = new(ti.MaxLen == 4 ? "smalldatetime" : "datetime"); break;
				case 0x24: ti.MaxLen = r.ReadByte(); ti.Type = new("uniqueidentifier"); break;
				case 0x6A: case 0x6C: case 0x37: case 0x3F:
					ti.MaxLen = r.ReadByte(); ti.Prec = r.ReadByte(); ti.Scale = r.ReadByte(); ti.Type = new("decimal", 0, ti.Prec, ti.Scale); break;
				case 0x28: ti.Type = new("date"); break;
				case 0x29: ti.Scale = r.ReadByte(); ti.Type = new("time", 0, 0, ti.Scale); break;
				case 0x2A: ti.Scale = r.ReadByte(); ti.Type = new("datetime2", 0, 0, ti.Scale); break;
				case 0x2B: ti.Scale = r.ReadByte(); ti.Type = new("datetimeoffset", 0, 0, ti.Scale); break;
				case 0x2F: case 0x27: ti.MaxLen = r.ReadByte(); ti.Type = new("varchar", ti.MaxLen); break;
				case 0x2D: case 0x25: ti.MaxLen = r.ReadByte(); ti.Type = new("varbinary", ti.MaxLen); break;
				case 0xA7: case 0xAF: case 0xE7: case 0xEF:
					ti.MaxLen = r.ReadUInt16(); r.ReadBytes(5);
					bool uni = ti.Tds is 0xE7 or 0xEF; ti.Plp = ti.MaxLen == 0xFFFF;
					ti.Type = new(uni ? "nvarchar" : "varchar", ti.Plp ? -1 : uni ? ti.MaxLen / 2 : ti.MaxLen); break;
				case 0xA5: case 0xAD:
					ti.MaxLen = r.ReadUInt16(); ti.Plp = ti.MaxLen == 0xFFFF; ti.Type = new("varbinary", ti.Plp ? -1 : ti.MaxLen); break;
				case 0x23: case 0x63: ti.MaxLen = r.ReadInt32(); r.ReadBytes(5); ti.Type = new(ti.Tds == 0x63 ? "nvarchar" : "varchar", -1); break;
				case 0x22: ti.MaxLen = r.ReadInt32(); ti.Type = new("varbinary", -1); break;
				case 0xF1: if (r.ReadByte() != 0) { ReadBVarChar(r); ReadBVarChar(r); r.ReadBytes(r.ReadUInt16() * 2); } ti.Plp = true; ti.Type = new("nvarchar", -1); break;
				// Parameter and bulk-load types not listed above, sql_variant, user-defined types
				// and table-valued parameters among them, throw here, whereas SQL Server accepts
				// them.
				default: throw new NotSupportedException($"TDS type 0x{ti.Tds:X2} is not supported by this stand-in");
			}
			return ti;
		}

		public static string ReadBVarChar(BinaryReader r) => Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2));
		public static string ReadUsVarChar(BinaryReader r) => Encoding.Unicode.GetString(r.ReadBytes(r.ReadUInt16() * 2));

		static byte[] ReadPlp(BinaryReader r)
		{
			ulong total = r.ReadUInt64();
			if (total == ulong.MaxValue) return null;
			var ms = new MemoryStream();
			for (int n = r.ReadInt32(); n > 0; n = r.ReadInt32()) ms.Write(r.ReadBytes(n));
			return ms.ToArray();
		}

		/// <summary>Reads one value; gives long, double, decimal, string, byte[], DateTime, Guid, bool or null.</summary>
		public static object ReadValue(BinaryReader r, TypeInfo ti, bool bulkText = false)
		{
			byte[] b;
			switch (ti.Tds)
			{
				case 0x1F: return null;
				case 0x30: return (long)r.ReadByte();
				case 0x32: return r.ReadByte() != 0;
				case 0x34: return (long)r.ReadInt16();
				case 0x38: return (long)r.ReadInt32();
				case 0x7F: return r.ReadInt64();
				case 0x3B: return (double)r.ReadSingle();
				case 0x3E: return r.ReadDouble();
				case 0x3C: return ReadMoney(r, 8);
				case 0x7A: return ReadMoney(r, 4);
				case 0x3D: return ReadDateTime(r, 8);
				case 0x3A: return ReadDateTime(r, 4);
				case 0xA7: case 0xAF: case 0xE7: case 0xEF: case 0xA5: case 0xAD: case 0xF1:
					if (ti.Plp) b = ReadPlp(r);
					else { int n = r.ReadUInt16(); b = n == 0xFFFF ? null : r.ReadBytes(n); }
					return b == null ? null : ti.Type.IsBinary ? b : ti.Type.IsUnicode ? Encoding.Unicode.GetString(b).TrimStart('\uFEFF') : Ansi.GetString(b);
				case 0x22: case 0x23: case 0x63:
					if (bulkText) { int p = r.ReadByte(); if (p == 0) return null; r.ReadBytes(p + 8); }
					{ int n = r.ReadInt32(); if (n == -1) return null; b = r.ReadBytes(n); }
					return ti.Tds == 0x22 ? b : ti.Tds == 0x63 ? Encoding.Unicode.GetString(b) : Ansi.GetString(b);
			}
			int len = r.ReadByte();
			if (len == 0 && ti.Tds is not (0x2F or 0x27 or 0x2D or 0x25)) return null;
			if (len == 0xFF && ti.Tds is 0x2F or 0x27 or 0x2D or 0x25) return null;
			switch (ti.Tds)
			{
				case 0x26: return len switch { 1 => (long)r.ReadByte(), 2 => (long)r.ReadInt16(), 4 => (long)r.ReadInt32(), _ => r.ReadInt64() };
				case 0x68: return r.ReadByte() != 0;
				case 0x6D: return len == 4 ? (double)r.ReadSingle() : r.ReadDouble();
				case 0x6E: return ReadMoney(r, len);
				case 0x6F: return ReadDateTime(r, len);
				case 0x24: return new Guid(r.ReadBytes(16));
				case 0x6A: case 0x6C: case 0x37: case 0x3F:
					{
						bool pos = r.ReadByte() == 1; var mag = new BigInteger(r.ReadBytes(len - 1), isUnsigned: true);
						decimal d = (decimal)mag / Pow10(ti.Scale); return pos ? d : -d;
					}
				case 0x28: return ReadDate(r);
				case 0x29: return new System.DateTime(ReadTime(r, len, ti.Scale)).TimeOfDay;
				case 0x2A: { long t = ReadTime(r, len - 3, ti.Scale); return ReadDate(r).AddTicks(t); }
				case 0x2B: { long t = ReadTime(r, len - 5, ti.Scale); var d = ReadDate(r).AddTicks(t); return d.AddMinutes(r.ReadInt16()); }
				case 0x2F: case 0x27: return Ansi.GetString(r.ReadBytes(len));
				case 0x2D: case 0x25: return r.ReadBytes(len);
			}
			throw new NotSupportedException($"TDS type 0x{ti.Tds:X2}");
		}

		static decimal Pow10(int n) { decimal d = 1; for (int i = 0; i < n; i++) d *= 10; return d; }
		static decimal ReadMoney(BinaryReader r, int len)
		{
			long v = len == 4 ? r.ReadInt32() : ((long)r.ReadInt32() << 32) | r.ReadUInt32();
			return v / 10000m;
		}
		static System.DateTime ReadDateTime(BinaryReader r, int len)
		{
			if (len == 4) { int d = r.ReadUInt16(), m = r.ReadUInt16(); return s_base1900.AddDays(d).AddMinutes(m); }
			int days = r.ReadInt32(); uint ticks = r.ReadUInt32();
			return s_base1900.AddDays(days).AddMilliseconds(Math.Round(ticks * 10 / 3.0));
		}
		static System.DateTime ReadDate(BinaryReader r) { var b = r.ReadBytes(3); return System.DateTime.MinValue.AddDays(b[0] | b[1] << 8 | b[2] << 16); }
		static long ReadTime(BinaryReader r, int len, int scale)
		{
			var b = r.ReadBytes(len); long v = 0;
			for (int i = len - 1; i >= 0; i--) v = (v << 8) | b[i];
			return v * (long)Math.Pow(10, 7 - scale);
		}
	}

	/// <summary>Builds one server response (a token stream).</summary>
	sealed class TokenWriter
	{
		readonly MemoryStream m_ms = new();
		readonly BinaryWriter m_w;
		public readonly int TdsVersion;
		public TokenWriter(int tdsVersion) { m_w = new BinaryWriter(m_ms, Encoding.Unicode); TdsVersion = tdsVersion; }
		public byte[] ToArray() => m_ms.ToArray();
		public bool Empty => m_ms.Length == 0;
		public long Mark() { m_w.Flush(); return m_ms.Length; }
		public void Rewind(long mark) { m_w.Flush(); m_ms.SetLength(mark); m_ms.Position = mark; }
		bool Is72 => TdsVersion >= 0x72000000 || TdsVersion == 0;
		bool Is73 => TdsVersion >= 0x73000000 || TdsVersion == 0;

		void BVarChar(string s) { s ??= ""; m_w.Write((byte)s.Length); m_w.Write(Encoding.Unicode.GetBytes(s)); }
		void UsVarChar(string s) { s ??= ""; m_w.Write((ushort)s.Length); m_w.Write(Encoding.Unicode.GetBytes(s)); }

		public void EnvChange(byte type, string newValue, string oldValue)
		{
			var b = new MemoryStream(); var w = new BinaryWriter(b);
			w.Write(type);
			foreach (var s in new[] { newValue, oldValue }) { w.Write((byte)(s ?? "").Length); w.Write(Encoding.Unicode.GetBytes(s ?? "")); }
			m_w.Write((byte)0xE3); m_w.Write((ushort)b.Length); m_w.Write(b.ToArray());
		}

		public void EnvChangeBytes(byte type, byte[] newValue, byte[] oldValue)
		{
			m_w.Write((byte)0xE3); m_w.Write((ushort)(3 + newValue.Length + oldValue.Length)); m_w.Write(type);
			m_w.Write((byte)newValue.Length); m_w.Write(newValue); m_w.Write((byte)oldValue.Length); m_w.Write(oldValue);
		}

		public void LoginAck(int tdsVersion)
		{
			const string prog = "Microsoft SQL Server";
			m_w.Write((byte)0xAD); m_w.Write((ushort)(1 + 4 + 1 + prog.Length * 2 + 4));
			m_w.Write((byte)1);
			m_w.Write(BinaryPrimitives.ReverseEndianness(tdsVersion));
			BVarChar(prog);
			m_w.Write(new byte[] { 16, 0, 0x10, 0x00 });
		}

		public void Info(int number, string message)
		{
			var b = new MemoryStream(); var w = new BinaryWriter(b);
			w.Write(number); w.Write((byte)1); w.Write((byte)0);
			w.Write((ushort)message.Length); w.Write(Encoding.Unicode.GetBytes(message));
			w.Write((byte)0); w.Write((byte)0);
			if (Is72) w.Write(1); else w.Write((short)1);
			m_w.Write((byte)0xAB); m_w.Write((ushort)b.Length); m_w.Write(b.ToArray());
		}

		public void Error(int number, byte cls, string message, int line = 1)
		{
			var b = new MemoryStream(); var w = new BinaryWriter(b);
			w.Write(number); w.Write((byte)1); w.Write(cls);
			w.Write((ushort)message.Length); w.Write(Encoding.Unicode.GetBytes(message));
			// The ERROR token here always carries state 1, a fixed server name and an empty
			// procedure name, whereas SQL Server sends the real state, its own instance name and
			// the procedure that raised the error.
			w.Write((byte)5); w.Write(Encoding.Unicode.GetBytes("STAND")); w.Write((byte)0);
			if (Is72) w.Write(line); else w.Write((short)line);
			m_w.Write((byte)0xAA); m_w.Write((ushort)b.Length); m_w.Write(b.ToArray());
		}

		public const ushort DoneMore = 0x01, DoneError = 0x02, DoneInXact = 0x04, DoneCount = 0x10, DoneAttn = 0x20;
		public void Done(byte token, ushort status, ushort cmd, long count)
		{
			m_w.Write(token); m_w.Write(status); m_w.Write(cmd);
			if (Is72) m_w.Write(count); else m_w.Write((int)count);
		}

		public void ReturnStatus(int value) { m_w.Write((byte)0x79); m_w.Write(value); }

		public void ReturnValue(ushort ordinal, string name, SqlType type, object value)
		{
			m_w.Write((byte)0xAC); m_w.Write(ordinal); BVarChar(name); m_w.Write((byte)1);
			if (Is72) m_w.Write(0); else m_w.Write((short)0);
			m_w.Write((ushort)0x0001);
			TypeInfo(type); Value(type, value);
		}

		/// <summary>The type sent for a column: types older clients or this stand-in don't send are mapped.</summary>
		public SqlType Wire(SqlType t)
		{
			switch (t.Name)
			{
				case "text": return new("varchar", -1);
				case "ntext": case "xml": return new("nvarchar", -1);
				case "image": return new("varbinary", -1);
				case "timestamp": return new("binary", 8);
				// sql_variant columns go out as nvarchar(max), unlike SQL Server, which sends the
				// sql_variant type and gives each value its own base type.
				case "sql_variant": return SqlType.NVarMax;
				// Clients below TDS 7.3 get date, time, datetime2 and datetimeoffset as datetime
				// here, whereas SQL Server sends these types to such clients as nvarchar strings.
				case "date" or "datetime2" or "time" or "datetimeoffset" when !Is73: return SqlType.DateTime;
				// datetimeoffset is sent as datetime2 of the same scale, so the client gets no
				// offset, unlike SQL Server, which sends the datetimeoffset type with its offset.
				case "datetimeoffset": return new("datetime2", 0, 0, t.Scale);
				case "time": return new("time", 0, 0, t.Scale);
			}
			if (t.Length < 0 && !Is72) return new(t.IsBinary ? "varbinary" : t.IsUnicode ? "nvarchar" : "varchar", t.IsUnicode ? 4000 : 8000);
			if (t.IsUnicode && t.Length > 4000) return new("nvarchar", -1);
			if ((t.IsText || t.IsBinary) && t.Length > 8000) return new(t.Name, -1);
			return t;
		}

		public void ColMetadata(IList<Column> cols)
		{
			m_w.Write((byte)0x81); m_w.Write((ushort)cols.Count);
			foreach (var c in cols)
			{
				if (Is72) m_w.Write(0); else m_w.Write((short)0);
				ushort flags = (ushort)((c.Nullable ? 0x01 : 0) | 0x08 | (c.Identity ? 0x10 : 0));
				m_w.Write(flags);
				TypeInfo(Wire(c.Type));
				BVarChar(c.Name);
			}
		}

		void TypeInfo(SqlType t)
		{
			switch (t.Name)
			{
				case "tinyint": m_w.Write((byte)0x26); m_w.Write((byte)1); break;
				case "smallint": m_w.Write((byte)0x26); m_w.Write((byte)2); break;
				case "int": m_w.Write((byte)0x26); m_w.Write((byte)4); break;
				case "bigint": m_w.Write((byte)0x26); m_w.Write((byte)8); break;
				case "bit": m_w.Write((byte)0x68); m_w.Write((byte)1); break;
				case "decimal": case "numeric":
					m_w.Write((byte)(t.Name == "decimal" ? 0x6A : 0x6C)); m_w.Write((byte)17);
					m_w.Write(t.Precision == 0 ? (byte)18 : t.Precision); m_w.Write(t.Scale); break;
				case "money": m_w.Write((byte)0x6E); m_w.Write((byte)8); break;
				case "smallmoney": m_w.Write((byte)0x6E); m_w.Write((byte)4); break;
				case "float": m_w.Write((byte)0x6D); m_w.Write((byte)8); break;
				case "real": m_w.Write((byte)0x6D); m_w.Write((byte)4); break;
				case "datetime": m_w.Write((byte)0x6F); m_w.Write((byte)8); break;
				case "smalldatetime": m_w.Write((byte)0x6F); m_w.Write((byte)4); break;
				case "date": m_w.Write((byte)0x28); break;
				case "time": m_w.Write((byte)0x29); m_w.Write(t.Scale); break;
				case "datetime2": m_w.Write((byte)0x2A); m_w.Write(t.Scale); break;
				case "uniqueidentifier": m_w.Write((byte)0x24); m_w.Write((byte)16); break;
				case "char": case "varchar":
					m_w.Write((byte)(t.Name == "char" ? 0xAF : 0xA7)); m_w.Write((ushort)(t.Length < 0 ? 0xFFFF : t.Length)); m_w.Write(TdsTypes.Collation); break;
				case "nchar": case "nvarchar":
					m_w.Write((byte)(t.Name == "nchar" ? 0xEF : 0xE7)); m_w.Write((ushort)(t.Length < 0 ? 0xFFFF : t.Length * 2)); m_w.Write(TdsTypes.Collation); break;
				case "binary": case "varbinary":
					m_w.Write((byte)(t.Name == "binary" ? 0xAD : 0xA5)); m_w.Write((ushort)(t.Length < 0 ? 0xFFFF : t.Length)); break;
				default: throw new NotSupportedException("type " + t.Name);
			}
		}

		public void Row(IList<Column> cols, object[] values)
		{
			m_w.Write((byte)0xD1);
			for (int i = 0; i < cols.Count; i++) Value(Wire(cols[i].Type), values[i]);
		}

		static readonly System.DateTime s_base1900 = new(1900, 1, 1);

		void Value(SqlType t, object v)
		{
			if (v is DBNull) v = null;
			if (t.IsText || t.IsBinary)
			{
				byte[] b = v == null ? null : t.IsBinary ? Values.ToBytes(v) : t.IsUnicode ? Encoding.Unicode.GetBytes(Values.ToText(v)) : TdsTypes.Ansi.GetBytes(Values.ToText(v));
				if (b != null && t.Length > 0 && t.Name is "char" or "nchar" or "binary")
				{
					int want = t.Name == "nchar" ? t.Length * 2 : t.Length;
					if (b.Length < want) { var p = new byte[want]; if (t.Name != "binary") Array.Fill(p, (byte)' '); if (t.Name == "nchar") for (int i = 1; i < want; i += 2) p[i] = 0; Buffer.BlockCopy(b, 0, p, 0, b.Length); b = p; }
				}
				if (t.Length < 0)
				{
					if (b == null) { m_w.Write(ulong.MaxValue); return; }
					m_w.Write((ulong)b.Length);
					if (b.Length > 0) { m_w.Write(b.Length); m_w.Write(b); }
					m_w.Write(0);
				}
				else if (b == null) m_w.Write((ushort)0xFFFF);
				else
				{
					int max = t.IsUnicode ? t.Length * 2 : t.Length;
					if (b.Length > max) b = b[..max];
					m_w.Write((ushort)b.Length); m_w.Write(b);
				}
				return;
			}
			if (v == null) { m_w.Write((byte)0); return; }
			switch (t.Name)
			{
				case "tinyint": m_w.Write((byte)1); m_w.Write((byte)Values.ToLong(v)); break;
				case "smallint": m_w.Write((byte)2); m_w.Write((short)Values.ToLong(v)); break;
				case "int": m_w.Write((byte)4); m_w.Write((int)Values.ToLong(v)); break;
				case "bigint": m_w.Write((byte)8); m_w.Write(Values.ToLong(v)); break;
				case "bit": m_w.Write((byte)1); m_w.Write((byte)(Values.ToBool(v) ? 1 : 0)); break;
				case "float": m_w.Write((byte)8); m_w.Write(Values.ToDouble(v)); break;
				case "real": m_w.Write((byte)4); m_w.Write((float)Values.ToDouble(v)); break;
				case "money": case "smallmoney":
					{
						long m = (long)decimal.Round(Values.ToDecimal(v) * 10000m);
						if (t.Name == "money") { m_w.Write((byte)8); m_w.Write((int)(m >> 32)); m_w.Write((uint)m); }
						else { m_w.Write((byte)4); m_w.Write((int)m); }
						break;
					}
				case "decimal": case "numeric":
					{
						decimal d = decimal.Round(Values.ToDecimal(v), t.Scale);
						var mag = BigInteger.Parse(Math.Abs(d).ToString("F" + t.Scale, System.Globalization.CultureInfo.InvariantCulture).Replace(".", ""));
						var bytes = new byte[16]; mag.TryWriteBytes(bytes, out _, isUnsigned: true);
						m_w.Write((byte)17); m_w.Write((byte)(d < 0 ? 0 : 1)); m_w.Write(bytes);
						break;
					}
				case "datetime":
					{
						var dt = Values.ToDateTime(v);
						int days = (dt.Date - s_base1900).Days;
						long ticks = (long)Math.Round(dt.TimeOfDay.Ticks / 10000.0 * 0.3);
						if (ticks >= 25920000) { days++; ticks = 0; }
						m_w.Write((byte)8); m_w.Write(days); m_w.Write((uint)ticks); break;
					}
				case "smalldatetime":
					{
						var dt = Values.ToDateTime(v);
						m_w.Write((byte)4); m_w.Write((ushort)(dt.Date - s_base1900).Days); m_w.Write((ushort)Math.Round(dt.TimeOfDay.TotalMinutes)); break;
					}
				case "date":
					m_w.Write((byte)3); WriteDays(Values.ToDateTime(v)); break;
				case "datetime2":
					{
						var dt = Values.ToDateTime(v); int n = TimeLen(t.Scale);
						m_w.Write((byte)(n + 3)); WriteTime(dt.TimeOfDay.Ticks, t.Scale, n); WriteDays(dt); break;
					}
				case "time":
					{
						var dt = Values.ToDateTime(v); int n = TimeLen(t.Scale);
						m_w.Write((byte)n); WriteTime(dt.TimeOfDay.Ticks, t.Scale, n); break;
					}
				case "uniqueidentifier": m_w.Write((byte)16); m_w.Write(Values.ToGuid(v).ToByteArray()); break;
				default: throw new NotSupportedException("type " + t.Name);
			}
		}

		static int TimeLen(byte scale) => scale <= 2 ? 3 : scale <= 4 ? 4 : 5;
		void WriteTime(long ticks, byte scale, int n)
		{
			long v = ticks / (long)Math.Pow(10, 7 - scale);
			for (int i = 0; i < n; i++) { m_w.Write((byte)(v & 0xFF)); v >>= 8; }
		}
		void WriteDays(System.DateTime dt) { int d = (int)(dt.Date.Ticks / TimeSpan.TicksPerDay); m_w.Write((byte)d); m_w.Write((byte)(d >> 8)); m_w.Write((byte)(d >> 16)); }
		static decimal Pow10(int n) { decimal d = 1; for (int i = 0; i < n; i++) d *= 10; return d; }
	}
}
