// Stand-in for SQL Server, for this project's tests and runs: runs T-SQL batches statement by statement on
// SQLite. Queries and conditions are translated (Translator); inserts, updates, deletes and MERGE are applied
// row by row so IDENTITY, OUTPUT, joins in UPDATE/DELETE and type conversion behave as SQL Server's do.
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace Valtatia.Stubs.SqlServer
{
	sealed partial class Session
	{
		TokenWriter W;
		bool m_inProc;
		Translator T;
		readonly List<string> m_tableVars = new();
		readonly HashSet<string> m_savepoints = new(StringComparer.OrdinalIgnoreCase);
		public string BulkTable; public List<string> BulkColumns; public bool BulkKeepNulls;
		sealed class ReturnSignal : Exception { public long Value; }
		sealed class LoopSignal : Exception { public bool Break; }
		sealed class DefaultValue { public static readonly DefaultValue Instance = new(); }

		const ushort CmdSelect = 0xC1, CmdInsert = 0xC3, CmdDelete = 0xC4, CmdUpdate = 0xC5, CmdOther = 0xE0;

		/// <summary>Runs a T-SQL batch, writing its results to w. Parameters (name, type, value) become variables.</summary>
		public void RunBatch(string sql, TokenWriter w, bool inProc, IList<(string Name, SqlType Type, object Value)> parameters = null)
		{
			Vars.Clear(); VarTypes.Clear();
			if (parameters != null) foreach (var p in parameters) { Vars[p.Name] = Values.ToStorage(p.Value); VarTypes[p.Name] = p.Type; }
			if (Program.Trace) Console.Error.WriteLine("batch> " + sql);
			Run(w, inProc, () => { foreach (var st in Parse(sql)) Statement(st); });
		}

		/// <summary>Runs a stored procedure called by RPC; gives its RETURN value and output parameters.</summary>
		public long RunProcedureRpc(string name, List<(string Name, object Value, bool Output)> args, TokenWriter w, out List<(string Name, object Value)> outputs)
		{
			long rc = 0; List<(string Name, object Value)> outs = null;
			Vars.Clear(); VarTypes.Clear();
			Run(w, true, () => rc = RunProcedure(name, args, out outs));
			outputs = outs ?? new();
			return rc;
		}

		void Run(TokenWriter w, bool inProc, Action body)
		{
			W = w; m_inProc = inProc; T = new Translator(this); m_tryDepth = 0;
			ScopeIdentity = null; // SCOPE_IDENTITY() sees inserts of this batch only; @@IDENTITY the whole session's

			try
			{
				body();
			}
			catch (ReturnSignal) { }
			catch (Exception ex) when (ex is not LoopSignal)
			{
				if (Program.Trace) Console.Error.WriteLine("error> " + ex.Message);
				W.Error(ex is SqlError se ? se.Number : 50000, 16, ex.Message);
				W.Done(inProc ? (byte)0xFF : (byte)0xFD, TokenWriter.DoneError | TokenWriter.DoneMore, CmdOther, 0);
				if (XactAbort && TranCount > 0) { try { RollbackTran(); } catch { } W.EnvChangeBytes(10, [], BitConverter.GetBytes(TransactionId)); }
			}
			finally
			{
				foreach (var t in m_tableVars) { try { Exec($"DROP TABLE IF EXISTS temp.{Q(t)}"); } catch { } TempTables.Remove(t); }
				m_tableVars.Clear();
			}
		}

		static IList<TSqlStatement> Parse(string sql)
		{
			var parser = new TSql160Parser(true);
			var script = (TSqlScript)parser.Parse(new StringReader(sql), out IList<ParseError> errors);
			if (errors.Count > 0) throw new SqlError($"Incorrect syntax near line {errors[0].Line}: {errors[0].Message}", 102);
			return script.Batches.SelectMany(b => b.Statements).ToList();
		}

		void Done(ushort cmd, long count, bool withCount = true)
		{
			RowCount = count;
			ushort status = TokenWriter.DoneMore;
			if (withCount && (!NoCount || cmd == CmdSelect)) status |= TokenWriter.DoneCount;
			if (NoCount && cmd != CmdSelect) return;
			W.Done(m_inProc ? (byte)0xFF : (byte)0xFD, status, cmd, count);
		}

		void Send(ResultSet rs)
		{
			long mark = W.Mark();
			try
			{
				W.ColMetadata(rs.Columns);
				foreach (var r in rs.Rows) W.Row(rs.Columns, r);
			}
			catch (Exception ex) when (ex is InvalidOperationException or FormatException or OverflowException)
			{ W.Rewind(mark); throw new SqlError(ex.Message, 245); }
			Done(CmdSelect, rs.Rows.Count);
		}

		object Eval(ScalarExpression e) => QueryValue("SELECT " + T.Expr(e));
		bool EvalBool(BooleanExpression b) => Values.ToLong(QueryValue("SELECT CASE WHEN " + T.Bool(b) + " THEN 1 ELSE 0 END")) == 1;

		/// <summary>Runs statements in a savepoint so a failing statement leaves nothing behind.</summary>
		void Atomic(Action a)
		{
			if (SQLitePCL.raw.sqlite3_get_autocommit(Connection.Handle) != 0)
			{
				// Outside a transaction take the write lock first, so a waiting writer never works on an old snapshot.
				Exec("BEGIN IMMEDIATE");
				try { a(); Exec("COMMIT"); }
				catch { try { Exec("ROLLBACK"); } catch { } throw; }
				return;
			}
			int n = ++m_savepointDepth;
			Exec($"SAVEPOINT __stmt{n}");
			try { a(); Exec($"RELEASE __stmt{n}"); }
			catch { try { Exec($"ROLLBACK TO __stmt{n}"); Exec($"RELEASE __stmt{n}"); } catch { } throw; }
			finally { m_savepointDepth--; }
		}
		int m_savepointDepth;

		#region Statements
		static readonly HashSet<int> s_statementErrors = [515, 544, 547, 2601, 2627, 8102, 8134];
		int m_tryDepth;

		/// <summary>Runs one statement. As in SQL Server, a constraint error ends only its statement: the error
		/// goes to the client and the batch goes on (outside TRY).</summary>
		void Statement(TSqlStatement st)
		{
			if (st is not (InsertStatement or UpdateStatement or DeleteStatement or MergeStatement) || m_tryDepth > 0) { RunStatement(st); return; }
			try { RunStatement(st); }
			catch (SqlError e) when (s_statementErrors.Contains(e.Number))
			{
				W.Error(e.Number, 16, e.Message);
				W.Done(m_inProc ? (byte)0xFF : (byte)0xFD, TokenWriter.DoneError | TokenWriter.DoneMore, CmdOther, 0);
				if (XactAbort) throw;
			}
		}

		void RunStatement(TSqlStatement st)
		{
			_ = Schema;
			switch (st)
			{
				case SelectStatement s: Select(s); break;
				case InsertStatement i: if (!FmtOnly) Atomic(() => Insert(i.InsertSpecification, i.WithCtesAndXmlNamespaces)); break;
				case UpdateStatement u: if (!FmtOnly) Atomic(() => Update(u.UpdateSpecification, u.WithCtesAndXmlNamespaces)); break;
				case DeleteStatement d: if (!FmtOnly) Atomic(() => Delete(d.DeleteSpecification, d.WithCtesAndXmlNamespaces)); break;
				case MergeStatement m: if (!FmtOnly) Atomic(() => Merge(m.MergeSpecification)); break;
				case CreateTableStatement c: Atomic(() => CreateTable(Translator.TableName(c.SchemaObjectName), c.Definition)); break;
				case DeclareTableVariableStatement dt:
					{
						string name = dt.Body.VariableName.Value;
						Exec($"DROP TABLE IF EXISTS temp.{Q(name)}");
						CreateTable(name, dt.Body.Definition, true); m_tableVars.Add(name); break;
					}
				case DropTableStatement d:
					foreach (var o in d.Objects)
					{
						string name = Translator.TableName(o);
						if (Table(name) == null && QueryValue("SELECT count(*) FROM sqlite_master WHERE type='table' AND name = @n", ("@n", name)) is 0L
							&& QueryValue("SELECT count(*) FROM sqlite_temp_master WHERE type='table' AND name = @n", ("@n", name)) is 0L)
						{
							if (d.IsIfExists) continue;
							throw new SqlError($"Cannot drop the table '{name}', because it does not exist or you do not have permission.", 3701);
						}
						Atomic(() => { Exec($"DROP TABLE {(TempTables.ContainsKey(name) ? "temp." : "")}{Q(name)}"); DropTableInfo(name); });
					}
					break;
				case AlterTableAddTableElementStatement a: Atomic(() => AlterAdd(Translator.TableName(a.SchemaObjectName), a.Definition)); break;
				case AlterTableAlterColumnStatement a:
					{
						var ti = Table(Translator.TableName(a.SchemaObjectName)) ?? throw new SqlError($"Invalid object name '{a.SchemaObjectName.BaseIdentifier.Value}'.", 208);
						var c = ti.Find(a.ColumnIdentifier.Value) ?? throw new SqlError($"Invalid column name '{a.ColumnIdentifier.Value}'.", 207);
						// Only the type kept in the table info changes. Stored rows are left as
						// they are, and the statement's NULL or NOT NULL is not applied. SQL
						// Server converts existing values to the new type.
						if (a.DataType != null) c.Type = Translator.TypeOfRef(a.DataType);
						SaveTable(ti); break;
					}
				case AlterTableDropTableElementStatement a:
					{
						string name = Translator.TableName(a.SchemaObjectName); var ti = Table(name);
						// Only COLUMN elements are dropped. DROP CONSTRAINT elements in the same
						// statement are passed over without error, while SQL Server removes the
						// constraint.
						foreach (var e in a.AlterTableDropTableElements.Where(e => e.TableElementType == TableElementType.Column))
						{
							Exec($"ALTER TABLE {Q(name)} DROP COLUMN {Q(e.Name.Value)}");
							ti?.Columns.RemoveAll(c => c.Name.Equals(e.Name.Value, StringComparison.OrdinalIgnoreCase));
						}
						if (ti != null) SaveTable(ti); break;
					}
				// CHECK/NOCHECK CONSTRAINT and ALTER TABLE ... SET are accepted here and have no
				// effect. SQL Server enables or disables the constraints, or changes the option.
				case AlterTableConstraintModificationStatement: case AlterTableSetStatement: break;
				case CreateIndexStatement ci:
					{
						string table = Translator.TableName(ci.OnName);
						// The SQLite index is named table_index and made with IF NOT EXISTS.
						// Reusing an index name on the same table therefore gives no error, unlike
						// SQL Server. Sort order, INCLUDE columns and a filter are not carried
						// over.
						Exec($"CREATE {(ci.Unique ? "UNIQUE " : "")}INDEX IF NOT EXISTS {Q(table + "_" + ci.Name.Value)} ON {Q(table)} ({string.Join(", ", ci.Columns.Select(c => Q(c.Column.MultiPartIdentifier.Identifiers[^1].Value)))})");
						break;
					}
				// DROP INDEX does nothing here. The SQLite index stays, along with any UNIQUE rule
				// it enforces, whereas SQL Server removes it.
				case DropIndexStatement: break;
				case TruncateTableStatement t:
					{
						string name = Translator.TableName(t.TableName); Exec($"DELETE FROM {Q(name)}");
						var ti = Table(name); if (ti?.IdentityColumn != null) { lock (Database.Identity) Database.Identity[name] = ti.Seed - ti.Increment; SaveIdentity(ti); }
						break;
					}
				case CreateViewStatement cv:
					Exec($"CREATE VIEW {Q(Translator.TableName(cv.SchemaObjectName))} AS " + T.Ctes(cv.SelectStatement.WithCtesAndXmlNamespaces) + T.Query(cv.SelectStatement.QueryExpression)); break;
				case DropViewStatement dv: foreach (var o in dv.Objects) Exec($"DROP VIEW IF EXISTS {Q(Translator.TableName(o))}"); break;
				// CREATE DATABASE and ALTER DATABASE do nothing here, whereas SQL Server creates
				// or changes the database.
				case CreateDatabaseStatement: case AlterDatabaseStatement: break;
				case DropDatabaseStatement dd:
					// SQL Server removes the named database, but this only empties it. Its tables
					// and views are dropped and its column and identity records cleared. The
					// database itself and its stored procedures stay.
					foreach (var id in dd.Databases)
					{
						if (id.Value.Equals(Database.Name, StringComparison.OrdinalIgnoreCase)) throw new SqlError($"Cannot drop database \"{id.Value}\" because it is currently in use.", 3702);
						using var other = new Session(id.Value);
						foreach (var r in other.Query("SELECT type, name FROM sqlite_master WHERE type IN ('table','view') AND name NOT LIKE 'sqlite%' AND name NOT LIKE '\\_\\_tsql%' ESCAPE '\\' AND name NOT LIKE 'INFORMATION_SCHEMA.%' AND name NOT LIKE 'sys.%'").Rows)
							other.Exec($"DROP {((string)r[0]).ToUpperInvariant()} IF EXISTS {Q((string)r[1])}");
						other.Exec("DELETE FROM __tsql_columns"); other.Exec("DELETE FROM __tsql_identity");
						lock (other.Database.Identity) other.Database.Identity.Clear();
					}
					break;
				case UseStatement u:
					{
						string old = Database.Name; Open(u.DatabaseName.Value);
						W.EnvChange(1, Database.Name, old); break;
					}
				case DeclareVariableStatement d:
					foreach (var v in d.Declarations)
					{
						var t = Translator.TypeOfRef(v.DataType);
						VarTypes[v.VariableName.Value] = t;
						Vars[v.VariableName.Value] = v.Value != null ? Values.Coerce(t, Eval(v.Value)) : null;
					}
					break;
				case SetVariableStatement sv:
					{
						string name = sv.Variable.Name;
						if (!VarTypes.TryGetValue(name, out var t)) throw new SqlError($"Must declare the scalar variable \"{name}\".", 137);
						var e = sv.AssignmentKind == AssignmentKind.Equals ? sv.Expression : new BinaryExpression { FirstExpression = sv.Variable, SecondExpression = sv.Expression, BinaryExpressionType = Translator.Compound(sv.AssignmentKind) };
						Vars[name] = Values.Coerce(t, Eval(e)); break;
					}
				case PredicateSetStatement ps:
					if (ps.Options.HasFlag(SetOptions.NoCount)) NoCount = ps.IsOn;
					if (ps.Options.HasFlag(SetOptions.FmtOnly)) FmtOnly = ps.IsOn;
					if (ps.Options.HasFlag(SetOptions.XactAbort)) XactAbort = ps.IsOn;
					break;
				case SetIdentityInsertStatement si:
					{
						string name = Translator.TableName(si.Table);
						if (si.IsOn) IdentityInsert.Add(name); else IdentityInsert.Remove(name);
						break;
					}
				// These SET commands are accepted and ignored. In SQL Server, SET ROWCOUNT limits
				// the rows that later statements return or change, and SET TRANSACTION ISOLATION
				// LEVEL changes locking.
				case SetTransactionIsolationLevelStatement: case SetCommandStatement: case SetOnOffStatement: case SetRowCountStatement: break;
				case IfStatement i:
					if (EvalBool(i.Predicate)) Statement(i.ThenStatement);
					else if (i.ElseStatement != null) Statement(i.ElseStatement);
					break;
				case WhileStatement wh:
					for (int n = 0; EvalBool(wh.Predicate); n++)
					{
						// SQL Server sets no such limit. Here, a loop whose condition still holds
						// after about a million rounds ends the batch with an error.
						if (n > 1000000) throw new SqlError("WHILE loop ran too long in the SQL Server stand-in.");
						try { Statement(wh.Statement); } catch (LoopSignal ls) { if (ls.Break) break; }
					}
					break;
				case BreakStatement: throw new LoopSignal { Break = true };
				case ContinueStatement: throw new LoopSignal();
				case BeginEndBlockStatement b: foreach (var s in b.StatementList.Statements) Statement(s); break;
				case TryCatchStatement tc:
					{
						SqlError error = null; m_tryDepth++;
						try { foreach (var s in tc.TryStatements.Statements) Statement(s); }
						catch (SqlError e) { error = e; }
						finally { m_tryDepth--; }
						if (error != null) { LastError = error; foreach (var s in tc.CatchStatements.Statements) Statement(s); }
					}
					break;
				case ReturnStatement r: throw new ReturnSignal { Value = r.Expression != null ? Values.ToLong(Eval(r.Expression)) : 0 };
				case PrintStatement p: W.Info(0, Values.ToText(Eval(p.Expression)) ?? ""); break;
				case ThrowStatement th:
					// In a CATCH block, SQL Server's THROW without arguments re-raises the caught
					// error. Here it is refused with an error of its own.
					if (th.Message == null) throw new SqlError("THROW without arguments is not supported by the SQL Server stand-in.");
					// The error number is not checked here, whereas SQL Server requires 50000 or
					// more. The state argument is not read.
					throw new SqlError(Values.ToText(Eval(th.Message)), (int)Values.ToLong(Eval(th.ErrorNumber)));
				case RaiseErrorStatement re:
					{
						string msg = Values.ToText(Eval(re.FirstParameter));
						var args = re.OptionalParameters.Select(o => Values.ToText(Eval(o))).ToArray();
						// Each % is replaced, together with the characters up to the next letter,
						// by the next argument's text. For example, 'Kill %d of %s' with 7 and 'A'
						// gives 'Kill 7 of A'. A width such as %5s pads nothing, unlike SQL
						// Server. The state and WITH options are not read.
						for (int i = 0; i < args.Length; i++) { int at = msg.IndexOf('%'); if (at < 0) break; int end = at + 1; while (end < msg.Length && !char.IsLetter(msg[end])) end++; msg = msg[..at] + args[i] + msg[Math.Min(end + 1, msg.Length)..]; }
						if (Values.ToLong(Eval(re.SecondParameter)) >= 11) throw new SqlError(msg);
						W.Info(50000, msg); break;
					}
				case BeginTransactionStatement:
					{
						bool first = TranCount == 0; BeginTran();
						if (first) W.EnvChangeBytes(8, BitConverter.GetBytes(TransactionId), []);
						break;
					}
				case CommitTransactionStatement:
					CommitTran(); if (TranCount == 0) W.EnvChangeBytes(9, [], BitConverter.GetBytes(TransactionId)); break;
				case RollbackTransactionStatement r:
					// A name not set by SAVE TRANSACTION rolls back the whole transaction,
					// whatever the name. SQL Server does this only for the outermost transaction's
					// name and raises an error for any other name.
					if (r.Name != null && m_savepoints.Contains(r.Name.Value)) RollbackTran(r.Name.Value);
					else { RollbackTran(); m_savepoints.Clear(); W.EnvChangeBytes(10, [], BitConverter.GetBytes(TransactionId)); }
					break;
				case SaveTransactionStatement sp: Exec($"SAVEPOINT {Q(sp.Name.Value)}"); m_savepoints.Add(sp.Name.Value); break;
				case ExecuteStatement e: Execute(e.ExecuteSpecification); break;
				case CreateProcedureStatement cp: CreateProcedure(cp, false); break;
				case CreateOrAlterProcedureStatement cap: CreateProcedure(cap, true); break;
				case AlterProcedureStatement ap: CreateProcedure(ap, true); break;
				case DropProcedureStatement dp:
					foreach (var o in dp.Objects)
						if (Procedures && Exec("DELETE FROM __tsql_procs WHERE name = @n", ("@n", o.BaseIdentifier.Value)) == 0 && !dp.IsIfExists)
							throw new SqlError($"Cannot drop the procedure '{o.BaseIdentifier.Value}', because it does not exist or you do not have permission.", 3701);
					break;
				case InsertBulkStatement ib:
					BulkTable = Translator.TableName(ib.To);
					BulkColumns = ib.ColumnDefinitions.Select(c => c.Column.ColumnIdentifier.Value).ToList();
					break;
				default: throw new SqlError($"The SQL Server stand-in does not support the statement '{st.GetType().Name}'.");
			}
		}

		void Select(SelectStatement s)
		{
			var rs = RunQuery(s.QueryExpression, s.WithCtesAndXmlNamespaces);
			if (s.Into != null)
			{
				string name = Translator.TableName(s.Into);
				var ti = new TableInfo { Name = name, Temp = name.StartsWith('#') };
				// Columns are copied by name and type only, so a source identity column becomes a
				// plain column. SQL Server's SELECT INTO keeps the IDENTITY property.
				ti.Columns.AddRange(rs.Columns.Select(c => new Column(c.Name, c.Type)));
				Atomic(() =>
				{
					Exec($"CREATE {(ti.Temp ? "TEMP " : "")}TABLE {Q(name)} ({string.Join(", ", ti.Columns.Select(ColumnSql))})");
					SaveTable(ti);
					InsertRows(ti, ti.Columns.Select(c => c.Name).ToList(), rs.Rows, null, null);
				});
				Done(CmdSelect, rs.Rows.Count); return;
			}
			var spec = First(s.QueryExpression);
			if (spec != null && spec.SelectElements.Any(e => e is SelectSetVariable))
			{
				var vars = spec.SelectElements.OfType<SelectSetVariable>().ToList();
				if (rs.Rows.Count > 0)
					for (int i = 0; i < vars.Count; i++)
					{
						string n = vars[i].Variable.Name;
						if (!VarTypes.TryGetValue(n, out var t)) throw new SqlError($"Must declare the scalar variable \"{n}\".", 137);
						Vars[n] = Values.Coerce(t, rs.Rows[^1][i]);
					}
				RowCount = rs.Rows.Count; return;
			}
			if (FmtOnly) rs.Rows.Clear();
			Send(rs);
		}

		static QuerySpecification First(QueryExpression q) => q switch
		{
			QuerySpecification s => s, QueryParenthesisExpression p => First(p.QueryExpression), BinaryQueryExpression b => First(b.FirstQueryExpression), _ => null
		};

		/// <summary>Runs a query and gives each result column its SQL Server type: the declared type of the column it
		/// comes from, else the type of its expression, else one fitting its values.</summary>
		ResultSet RunQuery(QueryExpression q, WithCtesAndXmlNamespaces ctes)
		{
			var types = new List<SqlType>(); var names = new List<string>();
			string sql = T.Ctes(ctes) + T.Query(q, types, names);
			var rs = Query(sql);
			bool positional = !names.Contains(null) && names.Count == rs.Columns.Count;
			for (int i = 0; i < rs.Columns.Count; i++)
			{
				var c = rs.Columns[i];
				SqlType t = null;
				if (rs.OriginTable[i] != null)
				{
					var oc = Table(rs.OriginTable[i])?.Find(rs.OriginColumn[i]);
					if (oc != null) { t = oc.Type; c.Identity = oc.Identity && q is QuerySpecification; }
				}
				if (positional) { c.Name = names[i]; t ??= types[i]; }
				if (c.Name.StartsWith("__noname")) c.Name = "";
				c.Type = t ?? Values.Guess(rs.Rows.Select(r => r[i]));
			}
			return rs;
		}
		#endregion

		#region DDL
		/// <summary>
		/// NOCASE folds only ASCII letters, so 'é' and 'É' differ here. SQL Server's
		/// case-insensitive collations treat them as equal.
		/// </summary>
		static string ColumnSql(Column c) =>
			Q(c.Name) + " " + c.Type.ToString().Replace("(max)", "(2147483647)") + (c.Type.IsText || c.Type.Name == "uniqueidentifier" ? " COLLATE NOCASE" : "") + (c.Nullable ? "" : " NOT NULL");

		/// <summary>A column default, converted to the column's storage form (dates, GUIDs, bit) when rows take it.</summary>
		string DefaultSql(Column c, DefaultConstraintDefinition d) => d == null ? "" : c.Type.IsText || c.Type.IsBinary ? " DEFAULT (" + T.Expr(d.Expression) + ")"
			: " DEFAULT (__cast(" + Translator.Lit(c.Type.ToString()) + ", " + T.Expr(d.Expression) + ", -1, ''))";

		void CreateTable(string name, TableDefinition def, bool temp = false)
		{
			var ti = new TableInfo { Name = name, Temp = temp || name.StartsWith('#') };
			var parts = new List<string>();
			foreach (var cd in def.ColumnDefinitions)
			{
				var c = new Column(cd.ColumnIdentifier.Value, cd.DataType != null ? Translator.TypeOfRef(cd.DataType) : SqlType.NVarMax);
				bool pk = false, unique = false;
				// Only NULL/NOT NULL, PRIMARY KEY and UNIQUE are read. A column's COLLATE clause,
				// and any CHECK or FOREIGN KEY definition, is left out of the table made here.
				foreach (var k in cd.Constraints)
					switch (k)
					{
						case NullableConstraintDefinition n: c.Nullable = n.Nullable; break;
						case UniqueConstraintDefinition u: if (u.IsPrimaryKey) { pk = true; c.Nullable = false; } else unique = true; break;
					}
				if (cd.IdentityOptions != null)
				{
					c.Identity = true; c.Nullable = false;
					if (cd.IdentityOptions.IdentitySeed != null) ti.Seed = Values.ToLong(Eval(cd.IdentityOptions.IdentitySeed));
					if (cd.IdentityOptions.IdentityIncrement != null) ti.Increment = Values.ToLong(Eval(cd.IdentityOptions.IdentityIncrement));
				}
				ti.Columns.Add(c);
				parts.Add(ColumnSql(c) + DefaultSql(c, cd.DefaultConstraint) + (pk ? " PRIMARY KEY" : "") + (unique ? " UNIQUE" : ""));
			}
			foreach (var k in def.TableConstraints.OfType<UniqueConstraintDefinition>())
				parts.Add((k.IsPrimaryKey ? "PRIMARY KEY (" : "UNIQUE (") + string.Join(", ", k.Columns.Select(c => Q(c.Column.MultiPartIdentifier.Identifiers[^1].Value))) + ")");
			Exec($"CREATE {(ti.Temp ? "TEMP " : "")}TABLE {Q(name)} ({string.Join(", ", parts)})");
			SaveTable(ti);
		}

		void AlterAdd(string name, TableDefinition def)
		{
			var ti = Table(name) ?? throw new SqlError($"Invalid object name '{name}'.", 208);
			foreach (var cd in def.ColumnDefinitions)
			{
				var c = new Column(cd.ColumnIdentifier.Value, Translator.TypeOfRef(cd.DataType));
				foreach (var n in cd.Constraints.OfType<NullableConstraintDefinition>()) c.Nullable = n.Nullable;
				string dflt = DefaultSql(c, cd.DefaultConstraint);
				// SQLite refuses an added NOT NULL column without a default. Such a column is
				// therefore added as nullable, and only the table info keeps NOT NULL, so existing
				// rows get NULL. SQL Server refuses this on a table that has rows.
				bool nullable = c.Nullable; if (dflt == "") c.Nullable = true;
				Exec($"ALTER TABLE {(ti.Temp ? "temp." : "")}{Q(name)} ADD COLUMN {ColumnSql(c)}{dflt}");
				c.Nullable = nullable; ti.Columns.Add(c);
			}
			SaveTable(ti);
		}
		#endregion

		#region Insert, update, delete
		string TargetName(TableReference t) => t switch
		{
			NamedTableReference n => Translator.TableName(n.SchemaObject),
			VariableTableReference v => v.Variable.Name,
			_ => throw new SqlError("Unsupported target " + t.GetType().Name)
		};

		TableInfo NeedTable(string name) => Table(name) ?? throw new SqlError($"Invalid object name '{name}'.", 208);

		void Insert(InsertSpecification spec, WithCtesAndXmlNamespaces ctes)
		{
			var ti = NeedTable(TargetName(spec.Target));
			var cols = spec.Columns.Count > 0 ? spec.Columns.Select(c => c.MultiPartIdentifier.Identifiers[^1].Value).ToList()
				: ti.Columns.Where(c => !c.Identity && c.Type.Name != "timestamp").Select(c => c.Name).ToList();
			var rows = new List<object[]>();
			switch (spec.InsertSource)
			{
				case ValuesInsertSource v when v.IsDefaultValues: rows.Add([]); cols.Clear(); break;
				case ValuesInsertSource v:
					foreach (var rv in v.RowValues)
					{
						// Both too many and too few values give error 110 here. SQL Server reports
						// 109 when there are fewer values than columns.
						if (rv.ColumnValues.Count != cols.Count) throw new SqlError("There are fewer columns in the INSERT statement than values specified in the VALUES clause. The number of values in the VALUES clause must match the number of columns specified in the INSERT statement.", 110);
						var idx = Enumerable.Range(0, cols.Count).Where(i => rv.ColumnValues[i] is not DefaultLiteral).ToList();
						var row = Enumerable.Repeat((object)DefaultValue.Instance, cols.Count).ToArray();
						if (idx.Count > 0)
						{
							var r = Query("SELECT " + string.Join(", ", idx.Select(i => T.Expr(rv.ColumnValues[i])))).Rows[0];
							for (int k = 0; k < idx.Count; k++) row[idx[k]] = r[k];
						}
						rows.Add(row);
					}
					break;
				case SelectInsertSource s:
					{
						var rs = Query(T.Ctes(ctes) + T.Query(s.Select));
						if (rs.Columns.Count != cols.Count) throw new SqlError("The select list for the INSERT statement contains a different number of items than the insert list.", 121);
						rows = rs.Rows; break;
					}
				default: throw new SqlError("INSERT ... EXEC is not supported by the SQL Server stand-in.");
			}
			long n = InsertRows(ti, cols, rows, spec.OutputClause, spec.OutputIntoClause);
			Done(CmdInsert, n);
		}

		/// <summary>Inserts rows of storage values, giving identity values and collecting OUTPUT rows.</summary>
		public long InsertRows(TableInfo ti, List<string> cols, List<object[]> rows, OutputClause oc, OutputIntoClause oic, bool bulk = false)
		{
			var idc = ti.IdentityColumn;
			bool explicitId = idc != null && cols.Contains(idc.Name, StringComparer.OrdinalIgnoreCase);
			if (explicitId && !IdentityInsert.Contains(ti.Name) && !bulk)
				throw new SqlError($"Cannot insert explicit value for identity column in table '{ti.Name}' when IDENTITY_INSERT is set to OFF.", 544);
			var colInfo = cols.Select(c => ti.Find(c) ?? throw new SqlError($"Invalid column name '{c}'.", 207)).ToList();
			if (idc != null) LoadIdentity(ti);
			var output = new Output(this, ti, oc, oic);
			string table = (ti.Temp ? "temp." : "") + Q(ti.Name);
			Atomic(() =>
			{
				foreach (var row in rows)
				{
					var names = new List<string>(); var args = new List<(string, object)>();
					for (int j = 0; j < cols.Count; j++)
					{
						// Without KEEP_NULLS a bulk row's NULL takes the column's DEFAULT, as in SQL Server.
						if (row[j] is DefaultValue || (bulk && !BulkKeepNulls && row[j] is null or DBNull)) continue;
						names.Add(Q(colInfo[j].Name));
						args.Add(("@v" + args.Count, Values.Coerce(colInfo[j].Type, row[j], -1, null, false)));
					}
					if (idc != null && !explicitId) { names.Add(Q(idc.Name)); args.Add(("@v" + args.Count, NextIdentity(ti.Name))); }
					Exec(names.Count == 0 ? $"INSERT INTO {table} DEFAULT VALUES" : $"INSERT INTO {table} ({string.Join(", ", names)}) VALUES ({string.Join(", ", args.Select(a => a.Item1))})", args.ToArray());
					if (explicitId) { int k = cols.FindIndex(c => c.Equals(idc.Name, StringComparison.OrdinalIgnoreCase)); ScopeIdentity = LastIdentity = Values.ToLong(row[k]); }
					if (output.Wanted) output.Add(RowById(table, raw_last_rowid()), null, "INSERT");
				}
			});
			if (explicitId) LoadIdentity(ti, true);
			if (idc != null) SaveIdentity(ti);
			output.Finish();
			return rows.Count;
		}

		long raw_last_rowid() => SQLitePCL.raw.sqlite3_last_insert_rowid(Connection.Handle);

		ResultSet RowById(string table, long rowid) => Query($"SELECT * FROM {table} WHERE rowid = @r", ("@r", rowid));

		/// <summary>Finds the real table, its alias and the FROM text of an UPDATE/DELETE target.</summary>
		(TableInfo ti, string table, string alias, string from) Target(TableReference target, FromClause fromClause)
		{
			string name = TargetName(target);
			if (fromClause != null)
			{
				var refs = fromClause.TableReferences.SelectMany(Flatten).ToList();
				var found = refs.FirstOrDefault(r =>
					(r is NamedTableReference n && string.Equals(n.Alias?.Value ?? Translator.TableName(n.SchemaObject), name, StringComparison.OrdinalIgnoreCase)) ||
					(r is VariableTableReference v && string.Equals(v.Alias?.Value ?? v.Variable.Name, name, StringComparison.OrdinalIgnoreCase)));
				// "UPDATE T ... FROM T AS a": the one reference to T in FROM is the target.
				var byName = refs.Where(r => r is NamedTableReference n && string.Equals(Translator.TableName(n.SchemaObject), name, StringComparison.OrdinalIgnoreCase)).ToList();
				if (found == null && byName.Count == 1) { found = byName[0]; name = ((NamedTableReference)found).Alias.Value; }
				string from = string.Join(", ", fromClause.TableReferences.Select(T.TableRef));
				if (found != null)
				{
					string real = TargetName(found);
					return (NeedTable(real), (Table(real).Temp ? "temp." : "") + Q(real), name, from);
				}
				var t0 = NeedTable(name);
				return (t0, (t0.Temp ? "temp." : "") + Q(name), name, (t0.Temp ? "temp." : "") + Q(name) + ", " + from);
			}
			var ti = NeedTable(name);
			string alias = target is NamedTableReference nt && nt.Alias != null ? nt.Alias.Value : name;
			return (ti, (ti.Temp ? "temp." : "") + Q(name), alias, (ti.Temp ? "temp." : "") + Q(name) + (alias != name ? " AS " + Q(alias) : ""));
		}

		static IEnumerable<TableReference> Flatten(TableReference t) => t switch
		{
			JoinTableReference j => Flatten(j.FirstTableReference).Concat(Flatten(j.SecondTableReference)),
			JoinParenthesisTableReference p => Flatten(p.Join),
			_ => [t]
		};

		Dictionary<string, TableInfo> ScopeFor(FromClause from, string alias, TableInfo ti)
		{
			var scope = T.NewScope();
			if (from != null) foreach (var r in from.TableReferences.SelectMany(Flatten))
				{
					var t = r is NamedTableReference n ? Table(Translator.TableName(n.SchemaObject)) : r is VariableTableReference v ? Table(v.Variable.Name) : null;
					if (t != null) scope[(r as NamedTableReference)?.Alias?.Value ?? (r as VariableTableReference)?.Alias?.Value ?? t.Name] = t;
				}
			scope[alias] = ti;
			return scope;
		}

		void Update(UpdateSpecification u, WithCtesAndXmlNamespaces ctes)
		{
			var (ti, table, alias, from) = Target(u.Target, u.FromClause);
			var sets = new List<(string col, string var, ScalarExpression e)>();
			foreach (var sc in u.SetClauses)
			{
				if (sc is not AssignmentSetClause a) throw new SqlError("Unsupported SET clause in UPDATE.");
				ScalarExpression e = a.NewValue;
				if (a.AssignmentKind != AssignmentKind.Equals)
					e = new BinaryExpression { FirstExpression = a.Column ?? (ScalarExpression)a.Variable, SecondExpression = a.NewValue, BinaryExpressionType = Translator.Compound(a.AssignmentKind) };
				sets.Add((a.Column?.MultiPartIdentifier.Identifiers[^1].Value, a.Variable?.Name, e));
			}
			ScopeFor(u.FromClause, alias, ti);
			string sql;
			try
			{
				sql = T.Ctes(ctes) + "SELECT " + Q(alias) + ".rowid" + string.Concat(sets.Select(s => ", " + T.Expr(s.e))) + " FROM " + from
					+ (u.WhereClause != null ? " WHERE " + T.Bool(u.WhereClause.SearchCondition) : "") + (u.TopRowFilter != null ? " LIMIT " + T.Expr(u.TopRowFilter.Expression) : "");
			}
			finally { T.Pop(); }
			var rs = Query(sql);
			var output = new Output(this, ti, u.OutputClause, u.OutputIntoClause);
			// A target row reached by several FROM rows is updated once per FROM row, so the last
			// row's values stay. OUTPUT gets a row each time, but the row is counted once. SQL
			// Server updates it once, with values from just one of those rows.
			var done = new HashSet<long>();
			Atomic(() =>
			{
				// A row of the FROM whose target is missing (outer join) updates nothing, as in SQL Server.
				foreach (var r in rs.Rows.Where(r => r[0] != null))
				{
					long rid = (long)r[0];
					var before = output.Wanted ? RowById(table, rid) : null;
					var assigns = new List<string>(); var args = new List<(string, object)> { ("@rid", rid) };
					for (int i = 0; i < sets.Count; i++)
					{
						object v = r[i + 1];
						if (sets[i].var != null) Vars[sets[i].var] = Values.Coerce(VarTypes.GetValueOrDefault(sets[i].var), v);
						if (sets[i].col == null) continue;
						var c = ti.Find(sets[i].col) ?? throw new SqlError($"Invalid column name '{sets[i].col}'.", 207);
						if (c.Identity) throw new SqlError($"Cannot update identity column '{c.Name}'.", 8102);
						assigns.Add(Q(c.Name) + " = @v" + i); args.Add(("@v" + i, Values.Coerce(c.Type, v, -1, null, false)));
					}
					if (assigns.Count > 0) Exec($"UPDATE {table} SET {string.Join(", ", assigns)} WHERE rowid = @rid", args.ToArray());
					done.Add(rid);
					if (output.Wanted) output.Add(RowById(table, rid), before, "UPDATE");
				}
			});
			output.Finish();
			Done(CmdUpdate, done.Count);
		}

		void Delete(DeleteSpecification d, WithCtesAndXmlNamespaces ctes)
		{
			var (ti, table, alias, from) = Target(d.Target, d.FromClause);
			ScopeFor(d.FromClause, alias, ti);
			string where, sql;
			try
			{
				where = d.WhereClause != null ? " WHERE " + T.Bool(d.WhereClause.SearchCondition) : "";
				sql = T.Ctes(ctes) + "SELECT DISTINCT " + Q(alias) + ".rowid FROM " + from + where + (d.TopRowFilter != null ? " LIMIT " + T.Expr(d.TopRowFilter.Expression) : "");
			}
			finally { T.Pop(); }
			var output = new Output(this, ti, d.OutputClause, d.OutputIntoClause);
			var rows = Query(sql).Rows;
			Atomic(() =>
			{
				foreach (var r in rows)
				{
					if (output.Wanted) output.Add(null, RowById(table, (long)r[0]), "DELETE");
					Exec($"DELETE FROM {table} WHERE rowid = @r", ("@r", r[0]));
				}
			});
			output.Finish();
			Done(CmdDelete, rows.Count);
		}
		#endregion

		#region OUTPUT
		/// <summary>Collects the rows of an OUTPUT clause (INSERTED/DELETED/$action/source columns) and sends or stores them.</summary>
		sealed class Output
		{
			readonly Session S; readonly TableInfo m_ti; readonly OutputClause m_oc; readonly OutputIntoClause m_oic;
			readonly ResultSet m_rs = new();
			public string SourceAlias, SourceTable; public long SourceRowId;
			public bool Wanted => m_oc != null || m_oic != null;
			IList<SelectElement> Elements => m_oc?.SelectColumns ?? m_oic?.SelectColumns;

			public Output(Session s, TableInfo ti, OutputClause oc, OutputIntoClause oic) { S = s; m_ti = ti; m_oc = oc; m_oic = oic; }

			public void Add(ResultSet inserted, ResultSet deleted, string action)
			{
				var args = new List<(string, object)> { ("@__action", action) };
				string Derived(string alias, ResultSet r)
				{
					var names = r?.Columns.Select(c => c.Name).ToList() ?? m_ti.Columns.Select(c => c.Name).ToList();
					var sel = names.Select((n, i) => { string p = "@" + alias[0] + i; args.Add((p, r?.Rows.Count > 0 ? r.Rows[0][i] : null)); return p + " AS " + Q(n); });
					return "(SELECT " + string.Join(", ", sel) + ") AS " + Q(alias);
				}
				var scope = S.T.NewScope();
				scope["inserted"] = m_ti; scope["deleted"] = m_ti;
				if (SourceAlias != null && S.Table(SourceTable) is TableInfo st) scope[SourceAlias] = st;
				try
				{
					var types = new List<SqlType>(); var names = new List<string>(); var exprs = new List<string>();
					foreach (var e in Elements)
					{
						if (e is SelectStarExpression star)
						{
							string q = star.Qualifier?.Identifiers[^1].Value ?? "inserted";
							foreach (var c in m_ti.Columns) { exprs.Add(Q(q) + "." + Q(c.Name)); types.Add(c.Type); names.Add(c.Name); }
						}
						else
						{
							var sc = (SelectScalarExpression)e;
							exprs.Add(S.T.Expr(sc.Expression)); types.Add(S.T.TypeOf(sc.Expression));
							names.Add(sc.ColumnName?.Value ?? (sc.Expression as ColumnReferenceExpression)?.MultiPartIdentifier?.Identifiers[^1].Value ?? "");
						}
					}
					string sql = "SELECT " + string.Join(", ", exprs) + " FROM " + Derived("inserted", inserted) + ", " + Derived("deleted", deleted)
						+ (SourceAlias != null ? $" LEFT JOIN (SELECT * FROM temp.{Q(SourceTable)} WHERE rowid = {SourceRowId}) AS {Q(SourceAlias)} ON 1" : "");
					var r = S.Query(sql, args.ToArray());
					if (m_rs.Columns.Count == 0) for (int i = 0; i < names.Count; i++) m_rs.Columns.Add(new Column(names[i], types[i]));
					m_rs.Rows.Add(r.Rows[0]);
				}
				finally { S.T.Pop(); }
			}

			public void Finish()
			{
				if (!Wanted) return;
				if (m_oic != null)
				{
					var into = S.NeedTable(S.TargetName(m_oic.IntoTable));
					var cols = m_oic.IntoTableColumns.Count > 0 ? m_oic.IntoTableColumns.Select(c => c.MultiPartIdentifier.Identifiers[^1].Value).ToList()
						: into.Columns.Where(c => !c.Identity).Select(c => c.Name).ToList();
					if (m_rs.Rows.Count > 0) S.InsertRows(into, cols, m_rs.Rows, null, null);
				}
				if (m_oc != null)
				{
					// With no row changed, the empty OUTPUT result gets one int column per
					// element, named only by its alias; a star gives one unnamed column. SQL
					// Server reports each column's real name and type.
					if (m_rs.Columns.Count == 0) foreach (var e in m_oc.SelectColumns) m_rs.Columns.Add(new Column((e as SelectScalarExpression)?.ColumnName?.Value ?? "", SqlType.Int));
					foreach (var c in m_rs.Columns) c.Type ??= Values.Guess(m_rs.Rows.Select(r => r[m_rs.Columns.IndexOf(c)]));
					S.Send(m_rs);
				}
			}
		}
		#endregion

		#region MERGE
		void Merge(MergeSpecification m)
		{
			string name = TargetName(m.Target), alias = m.TableAlias?.Value ?? (m.Target as NamedTableReference)?.Alias?.Value ?? name;
			var ti = NeedTable(name); string table = (ti.Temp ? "temp." : "") + Q(name);
			string src = "__merge_source", srcAlias = Alias(m.TableReference) ?? "source";
			Exec($"DROP TABLE IF EXISTS temp.{Q(src)}");
			var srcRs = Query("SELECT * FROM " + T.TableRef(m.TableReference) + " LIMIT 0");
			Exec($"CREATE TEMP TABLE {Q(src)} AS SELECT * FROM " + T.TableRef(m.TableReference));
			var srcInfo = new TableInfo { Name = src, Temp = true };
			var scope = T.NewScope(); AddScope(scope, m.TableReference);
			foreach (var c in srcRs.Columns) srcInfo.Columns.Add(new Column(c.Name, scope.Values.Select(t => t.Find(c.Name)?.Type).FirstOrDefault(t => t != null) ?? SqlType.NVarMax));
			T.Pop();
			TempTables[src] = srcInfo;
			var output = new Output(this, ti, m.OutputClause, m.OutputIntoClause) { SourceAlias = srcAlias, SourceTable = src };
			try
			{
				string pair = $"FROM {table} AS {Q(alias)}, temp.{Q(src)} AS {Q(srcAlias)}";
				var sc = T.NewScope(); sc[alias] = ti; sc[srcAlias] = srcInfo;
				string on; try { on = T.Bool(m.SearchCondition); } finally { T.Pop(); }
				var matched = Query($"SELECT {Q(alias)}.rowid, {Q(srcAlias)}.rowid {pair} WHERE {on}").Rows;
				var notByTarget = Query($"SELECT rowid FROM temp.{Q(src)} AS {Q(srcAlias)} WHERE NOT EXISTS (SELECT 1 FROM {table} AS {Q(alias)} WHERE {on})").Rows;
				var notBySource = Query($"SELECT rowid FROM {table} AS {Q(alias)} WHERE NOT EXISTS (SELECT 1 FROM temp.{Q(src)} AS {Q(srcAlias)} WHERE {on})").Rows;
				long count = 0;
				Atomic(() =>
				{
					void Apply(MergeCondition cond, IEnumerable<(long t, long s)> rows)
					{
						foreach (var (tr, sr) in rows)
							foreach (var ac in m.ActionClauses.Where(a => a.Condition == cond))
							{
								string where = (tr > 0 ? $"{Q(alias)}.rowid = {tr}" : "1") + (sr > 0 ? $" AND {Q(srcAlias)}.rowid = {sr}" : "");
								string from = tr > 0 && sr > 0 ? pair : tr > 0 ? $"FROM {table} AS {Q(alias)}" : $"FROM temp.{Q(src)} AS {Q(srcAlias)}";
								var s2 = T.NewScope(); s2[alias] = ti; s2[srcAlias] = srcInfo;
								try
								{
									if (ac.SearchCondition != null && Values.ToLong(QueryValue($"SELECT CASE WHEN {T.Bool(ac.SearchCondition)} THEN 1 ELSE 0 END {from} WHERE {where}")) != 1) continue;
									output.SourceRowId = sr;
									switch (ac.Action)
									{
										case UpdateMergeAction ua:
											{
												var sets = ua.SetClauses.OfType<AssignmentSetClause>().ToList();
												var vals = Query("SELECT " + string.Join(", ", sets.Select(a => T.Expr(a.AssignmentKind == AssignmentKind.Equals ? a.NewValue : new BinaryExpression { FirstExpression = a.Column, SecondExpression = a.NewValue, BinaryExpressionType = Translator.Compound(a.AssignmentKind) }))) + $" {from} WHERE {where}").Rows[0];
												var before = output.Wanted ? RowById(table, tr) : null;
												var args = new List<(string, object)>();
												var assigns = sets.Select((a, i) => { var c = ti.Find(a.Column.MultiPartIdentifier.Identifiers[^1].Value) ?? throw new SqlError($"Invalid column name '{a.Column.MultiPartIdentifier.Identifiers[^1].Value}'.", 207); args.Add(("@v" + i, Values.Coerce(c.Type, vals[i], -1, null, false))); return Q(c.Name) + " = @v" + i; }).ToList();
												Exec($"UPDATE {table} SET {string.Join(", ", assigns)} WHERE rowid = {tr}", args.ToArray());
												if (output.Wanted) output.Add(RowById(table, tr), before, "UPDATE");
												break;
											}
										case DeleteMergeAction:
											if (output.Wanted) output.Add(null, RowById(table, tr), "DELETE");
											Exec($"DELETE FROM {table} WHERE rowid = {tr}"); break;
										case InsertMergeAction ia:
											{
												var cols = ia.Columns.Count > 0 ? ia.Columns.Select(c => c.MultiPartIdentifier.Identifiers[^1].Value).ToList() : ti.Columns.Where(c => !c.Identity).Select(c => c.Name).ToList();
												var vals = ia.Source is ValuesInsertSource vs && !vs.IsDefaultValues ? Query("SELECT " + string.Join(", ", vs.RowValues[0].ColumnValues.Select(T.Expr)) + $" {from} WHERE {where}").Rows[0] : [];
												if (vals.Length == 0) cols.Clear();
												InsertRows(ti, cols, [vals], null, null);
												if (output.Wanted) output.Add(RowById(table, raw_last_rowid()), null, "INSERT");
												break;
											}
									}
									count++;
								}
								finally { T.Pop(); }
								break;
							}
					}
					// A target row matched by several source rows has its MATCHED action run once
					// for each of them. SQL Server fails such a MERGE with error 8672.
					Apply(MergeCondition.Matched, matched.Select(r => ((long)r[0], (long)r[1])));
					Apply(MergeCondition.NotMatched, notByTarget.Select(r => (0L, (long)r[0])));
					Apply(MergeCondition.NotMatchedByTarget, notByTarget.Select(r => (0L, (long)r[0])));
					Apply(MergeCondition.NotMatchedBySource, notBySource.Select(r => ((long)r[0], 0L)));
				});
				output.Finish();
				Done(CmdOther, count);
			}
			finally { Exec($"DROP TABLE IF EXISTS temp.{Q(src)}"); TempTables.Remove(src); }
		}

		static string Alias(TableReference t) => t switch
		{
			TableReferenceWithAlias a when a.Alias != null => a.Alias.Value,
			NamedTableReference n => Translator.TableName(n.SchemaObject),
			VariableTableReference v => v.Variable.Name,
			_ => null
		};

		void AddScope(Dictionary<string, TableInfo> scope, TableReference t)
		{
			var ti = t is NamedTableReference n ? Table(Translator.TableName(n.SchemaObject)) : t is VariableTableReference v ? Table(v.Variable.Name) : null;
			if (ti != null) scope[Alias(t)] = ti;
		}
		#endregion

		#region EXEC
		void Execute(ExecuteSpecification spec)
		{
			if (spec.ExecutableEntity is ExecutableStringList sl)
			{
				string sql = string.Concat(sl.Strings.Select(s => Values.ToText(Eval(s))));
				foreach (var st in Parse(sql)) Statement(st);
				return;
			}
			var proc = (ExecutableProcedureReference)spec.ExecutableEntity;
			string name = proc.ProcedureReference.ProcedureReference.Name.BaseIdentifier.Value.ToLowerInvariant();
			var args = proc.Parameters.Select(p => Eval(p.ParameterValue)).ToList();
			switch (name)
			{
				case "sp_tablecollations_100": case "sp_tablecollations_90": case "sp_tablecollations":
					{
						string tname = Values.ToText(args[0]).Split('.').Last().Trim('[', ']', '"');
						var ti = NeedTable(tname.Replace("]]", "]"));
						var rs = new ResultSet();
						rs.Columns.Add(new Column("colid", SqlType.Int)); rs.Columns.Add(new Column("name", new SqlType("nvarchar", 128)));
						rs.Columns.Add(new Column("tds_collation", new SqlType("binary", 5))); rs.Columns.Add(new Column("collation", new SqlType("nvarchar", 128)));
						int i = 1;
						// Every text column is reported with this one collation, and every other
						// column with none.
						foreach (var c in ti.Columns)
							rs.Rows.Add([(long)i++, c.Name, c.Type.IsText ? TdsTypes.Collation : null, c.Type.IsText ? "SQL_Latin1_General_CP1_CI_AS" : null]);
						Send(rs); return;
					}
				case "sp_executesql":
					{
						// Unlike SQL Server, the statements run in the caller's variable scope.
						// Caller variables can be read and changed, inner declarations remain
						// afterwards, and OUTPUT parameters are not copied back to the caller's
						// variables.
						var saved = new Dictionary<string, object>(Vars, StringComparer.OrdinalIgnoreCase);
						var decl = args.Count > 1 ? ParseDeclarations(Values.ToText(args[1])) : new();
						for (int i = 2; i < proc.Parameters.Count; i++)
						{
							string pn = proc.Parameters[i].Variable?.Name ?? decl[i - 2].Name;
							var d = decl.FirstOrDefault(x => x.Name.Equals(pn, StringComparison.OrdinalIgnoreCase));
							Vars[pn] = d.Type != null ? Values.Coerce(d.Type, args[i]) : args[i]; if (d.Type != null) VarTypes[pn] = d.Type;
						}
						foreach (var st in Parse(Values.ToText(args[0]))) Statement(st);
						foreach (var kv in saved) if (!Vars.ContainsKey(kv.Key)) Vars[kv.Key] = kv.Value;
						return;
					}
			}
			var procArgs = proc.Parameters.Select((p, i) => (p.Variable?.Name, args[i], p.IsOutput)).ToList();
			long rc = RunProcedure(name, procArgs, out var outputs);
			for (int i = 0; i < proc.Parameters.Count; i++)
				if (proc.Parameters[i].IsOutput && proc.Parameters[i].ParameterValue is VariableReference v)
				{
					int k = proc.Parameters[i].Variable == null ? i : outputs.FindIndex(o => o.Name.Equals(proc.Parameters[i].Variable.Name, StringComparison.OrdinalIgnoreCase));
					if (k >= 0 && k < outputs.Count) Vars[v.Name] = VarTypes.TryGetValue(v.Name, out var vt) ? Values.Coerce(vt, outputs[k].Value) : outputs[k].Value;
				}
			if (spec.Variable != null) Vars[spec.Variable.Name] = rc;
		}

		#region Stored procedures
		bool Procedures => QueryValue("SELECT count(*) FROM sqlite_master WHERE name = '__tsql_procs'") is 1L;

		void CreateProcedure(ProcedureStatementBody p, bool replace)
		{
			new Sql160ScriptGenerator().GenerateScript(p, out string text);
			string name = p.ProcedureReference.Name.BaseIdentifier.Value;
			Exec("CREATE TABLE IF NOT EXISTS __tsql_procs (name TEXT PRIMARY KEY COLLATE NOCASE, body TEXT)");
			if (!replace && QueryValue("SELECT count(*) FROM __tsql_procs WHERE name = @n", ("@n", name)) is 1L)
				throw new SqlError($"There is already an object named '{name}' in the database.", 2714);
			Exec("INSERT OR REPLACE INTO __tsql_procs VALUES (@n, @b)", ("@n", name), ("@b", text));
		}

		/// <summary>Runs a stored procedure in its own variable scope: arguments by name, else by position.</summary>
		long RunProcedure(string name, List<(string Name, object Value, bool Output)> args, out List<(string Name, object Value)> outputs)
		{
			string text = Procedures ? QueryValue("SELECT body FROM __tsql_procs WHERE name = @n", ("@n", name)) as string : null;
			if (text == null) throw new SqlError($"Could not find stored procedure '{name}'.", 2812);
			var body = (ProcedureStatementBody)Parse(text)[0];
			var values = new List<(string, SqlType, object)>();
			// An argument naming no parameter is ignored here, as is a positional argument beyond
			// the parameter list. SQL Server refuses these with errors 8145 and 8144.
			for (int i = 0; i < body.Parameters.Count; i++)
			{
				var p = body.Parameters[i]; string pn = p.VariableName.Value;
				int k = args.FindIndex(a => pn.Equals(a.Name, StringComparison.OrdinalIgnoreCase));
				if (k < 0 && i < args.Count && args[i].Name == null) k = i;
				object v = k >= 0 ? args[k].Value : p.Value != null ? Eval(p.Value)
					: throw new SqlError($"Procedure or function '{name}' expects parameter '{pn}', which was not supplied.", 201);
				var t = Translator.TypeOfRef(p.DataType);
				values.Add((pn, t, Values.Coerce(t, Values.ToStorage(v))));
			}
			var savedVars = new Dictionary<string, object>(Vars, StringComparer.OrdinalIgnoreCase);
			var savedTypes = new Dictionary<string, SqlType>(VarTypes, StringComparer.OrdinalIgnoreCase);
			Vars.Clear(); VarTypes.Clear();
			foreach (var (pn, t, v) in values) { Vars[pn] = v; VarTypes[pn] = t; }
			try
			{
				long rc = 0;
				try { foreach (var st in body.StatementList.Statements) Statement(st); }
				catch (ReturnSignal r) { rc = r.Value; }
				outputs = body.Parameters.Select(p => (p.VariableName.Value, Vars.GetValueOrDefault(p.VariableName.Value))).ToList();
				return rc;
			}
			finally
			{
				Vars.Clear(); VarTypes.Clear();
				foreach (var kv in savedVars) Vars[kv.Key] = kv.Value;
				foreach (var kv in savedTypes) VarTypes[kv.Key] = kv.Value;
			}
		}
		#endregion

		/// <summary>Parses an sp_executesql declaration list: "@p1 int, @p2 nvarchar(50) output".</summary>
		public static List<(string Name, SqlType Type, bool Output)> ParseDeclarations(string decl)
		{
			var list = new List<(string, SqlType, bool)>();
			if (string.IsNullOrWhiteSpace(decl)) return list;
			int depth = 0, start = 0;
			var parts = new List<string>();
			for (int i = 0; i <= decl.Length; i++)
			{
				if (i == decl.Length || (decl[i] == ',' && depth == 0)) { parts.Add(decl[start..i]); start = i + 1; }
				else if (decl[i] == '(') depth++; else if (decl[i] == ')') depth--;
			}
			foreach (var p in parts)
			{
				var words = p.Trim().Split((char[])null, 2, StringSplitOptions.RemoveEmptyEntries);
				if (words.Length < 2) continue;
				string type = words[1].Trim(); bool output = false;
				foreach (var suffix in new[] { " output", " out", " readonly" })
					if (type.EndsWith(suffix, StringComparison.OrdinalIgnoreCase)) { output = suffix != " readonly"; type = type[..^suffix.Length].Trim(); }
				if (type.StartsWith("as ", StringComparison.OrdinalIgnoreCase)) type = type[3..];
				list.Add((words[0], SqlType.Parse(type), output));
			}
			return list;
		}
		#endregion
	}
}
