// Stand-in for SQL Server, for this project's tests and runs: turns T-SQL expressions and queries
// (parsed by Microsoft.SqlServer.TransactSql.ScriptDom) into SQLite SQL, and works out the SQL Server
// type of each expression from the declared column types.
using System.Globalization;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace Valtatia.Stubs.SqlServer
{
	sealed class Translator
	{
		readonly Session S;
		readonly List<Dictionary<string, TableInfo>> m_scopes = new();
		public Translator(Session s) { S = s; }

		static SqlError Unsupported(TSqlFragment f) => new($"This SQL Server stand-in does not support '{f.GetType().Name}' (line {f.StartLine}).", 50000);
		public static string Q(string n) => Session.Q(n);
		public static string Lit(string s) => "'" + s.Replace("'", "''") + "'";

		#region Names and scopes
		/// <summary>The SQLite name of a T-SQL object name: the last part, or "SCHEMA.NAME" for INFORMATION_SCHEMA and sys views.</summary>
		public static string TableName(SchemaObjectName n)
		{
			string schema = n.SchemaIdentifier?.Value, name = n.BaseIdentifier.Value;
			if (schema != null && (schema.Equals("INFORMATION_SCHEMA", StringComparison.OrdinalIgnoreCase) || schema.Equals("sys", StringComparison.OrdinalIgnoreCase)))
				return schema.ToLowerInvariant() == "sys" ? "sys." + name.ToLowerInvariant() : "INFORMATION_SCHEMA." + name.ToUpperInvariant();
			return name;
		}

		public void Push(Dictionary<string, TableInfo> scope) => m_scopes.Add(scope);
		public void Pop() => m_scopes.RemoveAt(m_scopes.Count - 1);
		public Dictionary<string, TableInfo> NewScope() { var d = new Dictionary<string, TableInfo>(StringComparer.OrdinalIgnoreCase); m_scopes.Add(d); return d; }

		void AddToScope(Dictionary<string, TableInfo> scope, TableReference t)
		{
			switch (t)
			{
				case NamedTableReference n:
					{
						var ti = S.Table(TableName(n.SchemaObject), S.DatabaseOf(n.SchemaObject));
						if (ti != null) scope[n.Alias?.Value ?? TableName(n.SchemaObject)] = ti;
						break;
					}
				case VariableTableReference v:
					{ var ti = S.Table(v.Variable.Name); if (ti != null) scope[v.Alias?.Value ?? v.Variable.Name] = ti; break; }
				case JoinTableReference j: AddToScope(scope, j.FirstTableReference); AddToScope(scope, j.SecondTableReference); break;
				case JoinParenthesisTableReference p: AddToScope(scope, p.Join); break;
				case QueryDerivedTable d when d.Alias != null:
					{
						var types = new List<SqlType>(); var names = new List<string>();
						Query(d.QueryExpression, types, names);
						var ti = new TableInfo { Name = d.Alias.Value };
						for (int i = 0; i < names.Count; i++) if (names[i] != null) ti.Columns.Add(new Column(names[i], types[i]));
						scope[d.Alias.Value] = ti; break;
					}
			}
		}

		Column Resolve(MultiPartIdentifier id)
		{
			var ids = id.Identifiers;
			string col = ids[^1].Value, alias = ids.Count >= 2 ? ids[^2].Value : null;
			for (int i = m_scopes.Count - 1; i >= 0; i--)
			{
				if (alias != null) { if (m_scopes[i].TryGetValue(alias, out var t)) return t.Find(col); }
				else foreach (var t in m_scopes[i].Values) { var c = t.Find(col); if (c != null) return c; }
			}
			return null;
		}
		#endregion

		#region Queries
		/// <summary>Translates a query; fills the SQL Server type and name of each select element (null for "*").</summary>
		public string Query(QueryExpression q, List<SqlType> types = null, List<string> names = null)
		{
			switch (q)
			{
				case QueryParenthesisExpression p:
					return "SELECT * FROM (" + Query(p.QueryExpression, types, names) + ")" + OrderLimit(p, null);
				case BinaryQueryExpression b:
					{
						string op = b.BinaryQueryExpressionType switch { BinaryQueryExpressionType.Union => b.All ? "UNION ALL" : "UNION", BinaryQueryExpressionType.Except => "EXCEPT", _ => "INTERSECT" };
						string left = Query(b.FirstQueryExpression, types, names), right = Query(b.SecondQueryExpression);
						return Compound(left) + " " + op + " " + Compound(right) + OrderLimit(b, null);
					}
				case QuerySpecification s:
					{
						var scope = NewScope();
						try
						{
							if (s.FromClause != null) foreach (var t in s.FromClause.TableReferences) AddToScope(scope, t);
							var sb = new System.Text.StringBuilder("SELECT ");
							if (s.UniqueRowFilter == UniqueRowFilter.Distinct) sb.Append("DISTINCT ");
							sb.Append(string.Join(", ", s.SelectElements.Select(e => SelectElement(e, types, names))));
							if (s.FromClause != null) sb.Append(" FROM ").Append(string.Join(", ", s.FromClause.TableReferences.Select(TableRef)));
							if (s.WhereClause != null) sb.Append(" WHERE ").Append(Bool(s.WhereClause.SearchCondition));
							if (s.GroupByClause != null)
								sb.Append(" GROUP BY ").Append(string.Join(", ", s.GroupByClause.GroupingSpecifications.Select(g => g is ExpressionGroupingSpecification eg ? Expr(eg.Expression) : throw Unsupported(g))));
							if (s.HavingClause != null) sb.Append(" HAVING ").Append(Bool(s.HavingClause.SearchCondition));
							sb.Append(OrderLimit(s, s.TopRowFilter));
							return sb.ToString();
						}
						finally { Pop(); }
					}
			}
			throw Unsupported(q);
		}

		static string Compound(string sql) => sql.Contains(" ORDER BY ") || sql.Contains(" LIMIT ") ? "SELECT * FROM (" + sql + ")" : sql;

		string OrderLimit(QueryExpression q, TopRowFilter top)
		{
			var sb = new System.Text.StringBuilder();
			if (q.OrderByClause != null)
				sb.Append(" ORDER BY ").Append(string.Join(", ", q.OrderByClause.OrderByElements.Select(o => Expr(o.Expression) + (o.SortOrder == SortOrder.Descending ? " DESC" : ""))));
			// TOP n PERCENT adds no LIMIT, so every row comes back, and WITH TIES is ignored; SQL
			// Server returns the given share of the rows and keeps tied rows.
			if (top != null && !top.Percent) sb.Append(" LIMIT ").Append(Expr(top.Expression));
			else if (q.OffsetClause != null)
				sb.Append(" LIMIT ").Append(q.OffsetClause.FetchExpression != null ? Expr(q.OffsetClause.FetchExpression) : "-1").Append(" OFFSET ").Append(Expr(q.OffsetClause.OffsetExpression));
			return sb.ToString();
		}

		string SelectElement(SelectElement e, List<SqlType> types, List<string> names)
		{
			switch (e)
			{
				case SelectStarExpression star:
					types?.Add(null); names?.Add(null);
					return star.Qualifier == null ? "*" : Q(star.Qualifier.Identifiers[^1].Value) + ".*";
				case SelectScalarExpression sc:
					{
						string name = sc.ColumnName?.Value ?? (sc.Expression is ColumnReferenceExpression cr && cr.MultiPartIdentifier != null ? cr.MultiPartIdentifier.Identifiers[^1].Value : "");
						types?.Add(TypeOf(sc.Expression)); names?.Add(name);
						return Expr(sc.Expression) + " AS " + Q(name == "" ? "__noname" + (names?.Count ?? 0) : name);
					}
				case SelectSetVariable sv:
					types?.Add(TypeOf(sv.Expression)); names?.Add(sv.Variable.Name);
					return Expr(sv.AssignmentKind == AssignmentKind.Equals ? sv.Expression : new BinaryExpression { FirstExpression = sv.Variable, SecondExpression = sv.Expression, BinaryExpressionType = Compound(sv.AssignmentKind) });
			}
			throw Unsupported(e);
		}

		public static BinaryExpressionType Compound(AssignmentKind k) => k switch
		{
			AssignmentKind.AddEquals => BinaryExpressionType.Add, AssignmentKind.SubtractEquals => BinaryExpressionType.Subtract,
			AssignmentKind.MultiplyEquals => BinaryExpressionType.Multiply, AssignmentKind.DivideEquals => BinaryExpressionType.Divide,
			AssignmentKind.ModEquals => BinaryExpressionType.Modulo, _ => BinaryExpressionType.Add
		};

		public string TableRef(TableReference t)
		{
			switch (t)
			{
				case NamedTableReference n:
					{
						string name = TableName(n.SchemaObject), db = S.DatabaseOf(n.SchemaObject);
						return (db != null ? Q(db) + "." : "") + Q(name) + (n.Alias != null ? " AS " + Q(n.Alias.Value) : "");
					}
				case VariableTableReference v: return Q(v.Variable.Name) + (v.Alias != null ? " AS " + Q(v.Alias.Value) : "");
				case QualifiedJoin j:
					{
						string kind = j.QualifiedJoinType switch { QualifiedJoinType.Inner => "INNER JOIN", QualifiedJoinType.LeftOuter => "LEFT JOIN", QualifiedJoinType.RightOuter => "RIGHT JOIN", _ => "FULL JOIN" };
						return TableRef(j.FirstTableReference) + " " + kind + " " + TableRef(j.SecondTableReference) + " ON " + Bool(j.SearchCondition);
					}
				case UnqualifiedJoin u when u.UnqualifiedJoinType == UnqualifiedJoinType.CrossJoin:
					return TableRef(u.FirstTableReference) + " CROSS JOIN " + TableRef(u.SecondTableReference);
				case JoinParenthesisTableReference p: return "(" + TableRef(p.Join) + ")";
				case QueryDerivedTable d:
					{
						string sql = Query(d.QueryExpression);
						if (d.Columns.Count > 0) sql = "WITH \"__d\"(" + string.Join(", ", d.Columns.Select(c => Q(c.Value))) + ") AS (" + sql + ") SELECT * FROM \"__d\"";
						return "(" + sql + ")" + (d.Alias != null ? " AS " + Q(d.Alias.Value) : "");
					}
				case BulkOpenRowset bo:
					{
						// OPENROWSET(BULK 'file', SINGLE_BLOB): the file is read on this machine, as SQL Server reads it on its own.
						string file = bo.DataFiles[0].Value;
						if (!File.Exists(file.Replace('\\', '/'))) throw new SqlError($"Cannot bulk load. The file \"{file}\" does not exist or you don't have file access rights.", 4860);
						var bytes = File.ReadAllBytes(file.Replace('\\', '/'));
						string kind = string.Join(",", bo.Options.Select(o => o.OptionKind.ToString()));
						string value = kind.Contains("NClob") ? Lit(System.Text.Encoding.Unicode.GetString(bytes)) : kind.Contains("Clob") ? Lit(TdsTypes.Ansi.GetString(bytes)) : "X'" + Convert.ToHexString(bytes) + "'";
						return "(SELECT " + value + " AS \"BulkColumn\")" + (bo.Alias != null ? " AS " + Q(bo.Alias.Value) : "");
					}
				case InlineDerivedTable iv:
					{
						var rows = iv.RowValues.Select(r => "SELECT " + string.Join(", ", r.ColumnValues.Select((c, i) => Expr(c) + " AS " + Q(iv.Columns.Count > i ? iv.Columns[i].Value : "column" + (i + 1)))));
						return "(" + string.Join(" UNION ALL ", rows) + ")" + (iv.Alias != null ? " AS " + Q(iv.Alias.Value) : "");
					}
			}
			throw Unsupported(t);
		}

		public string Ctes(WithCtesAndXmlNamespaces w)
		{
			if (w == null || w.CommonTableExpressions.Count == 0) return "";
			return "WITH " + string.Join(", ", w.CommonTableExpressions.Select(c =>
				Q(c.ExpressionName.Value) + (c.Columns.Count > 0 ? "(" + string.Join(", ", c.Columns.Select(x => Q(x.Value))) + ")" : "") + " AS (" + Query(c.QueryExpression) + ")")) + " ";
		}
		#endregion

		#region Boolean expressions
		public string Bool(BooleanExpression b)
		{
			switch (b)
			{
				case BooleanComparisonExpression c:
					{
						string op = c.ComparisonType switch
						{
							BooleanComparisonType.Equals => "=", BooleanComparisonType.GreaterThan => ">", BooleanComparisonType.LessThan => "<",
							BooleanComparisonType.GreaterThanOrEqualTo or BooleanComparisonType.NotLessThan => ">=",
							BooleanComparisonType.LessThanOrEqualTo or BooleanComparisonType.NotGreaterThan => "<=", _ => "<>"
						};
						return Compare(c.FirstExpression, c.SecondExpression, op);
					}
				case BooleanBinaryExpression bb: return "(" + Bool(bb.FirstExpression) + (bb.BinaryExpressionType == BooleanBinaryExpressionType.And ? " AND " : " OR ") + Bool(bb.SecondExpression) + ")";
				case BooleanNotExpression n: return "NOT (" + Bool(n.Expression) + ")";
				case BooleanParenthesisExpression p: return "(" + Bool(p.Expression) + ")";
				case BooleanIsNullExpression isn: return "(" + Expr(isn.Expression) + (isn.IsNot ? " IS NOT NULL)" : " IS NULL)");
				case LikePredicate l:
					return "(" + Expr(l.FirstExpression) + (l.NotDefined ? " NOT LIKE " : " LIKE ") + Expr(l.SecondExpression) + (l.EscapeExpression != null ? " ESCAPE " + Expr(l.EscapeExpression) : "") + ")";
				case InPredicate ip:
					{
						var t = TypeOf(ip.Expression);
						string x = Expr(ip.Expression) + (t != null && (t.IsText || t.Name == "uniqueidentifier") ? " COLLATE NOCASE" : "");
						string list = ip.Subquery != null ? Query(ip.Subquery.QueryExpression) : string.Join(", ", ip.Values.Select(v => Operand(v, t)));
						return "(" + x + (ip.NotDefined ? " NOT IN (" : " IN (") + list + "))";
					}
				case ExistsPredicate e: return "EXISTS (" + Query(e.Subquery.QueryExpression) + ")";
				case BooleanTernaryExpression t:
					{
						var ty = TypeOf(t.FirstExpression);
						string r = Expr(t.FirstExpression) + (ty?.IsText == true ? " COLLATE NOCASE" : "") + (t.TernaryExpressionType == BooleanTernaryExpressionType.NotBetween ? " NOT BETWEEN " : " BETWEEN ")
							+ Operand(t.SecondExpression, ty) + " AND " + Operand(t.ThirdExpression, ty);
						return "(" + r + ")";
					}
			}
			throw Unsupported(b);
		}

		string Compare(ScalarExpression a, ScalarExpression b, string op)
		{
			SqlType ta = TypeOf(a), tb = TypeOf(b);
			// SQLite's NOCASE folds only ASCII letters, whereas the SQL_Latin1_General_CP1_CI_AS
			// collation announced on the wire also ignores case for accented and other letters.
			bool text = ta?.IsText == true || tb?.IsText == true || ta?.Name == "uniqueidentifier" || tb?.Name == "uniqueidentifier";
			return "(" + Operand(a, tb) + " " + op + " " + Operand(b, ta) + (text ? " COLLATE NOCASE" : "") + ")";
		}

		/// <summary>An operand compared with a value of the other type: string literals compared with dates or GUIDs are written in storage form.</summary>
		string Operand(ScalarExpression e, SqlType other)
		{
			if (other != null && e is StringLiteral s && (other.IsDate || other.Name == "uniqueidentifier"))
				try { return Lit(Values.ToText(Values.Coerce(other, s.Value))); } catch (InvalidOperationException) { }
			if (other?.IsDate == true && e is VariableReference && TypeOf(e)?.IsDate != true)
				return "__trycast(" + Lit(other.ToString()) + ", " + Expr(e) + ", -1, '')";
			return Expr(e);
		}
		#endregion

		#region Scalar expressions
		public string Expr(ScalarExpression e)
		{
			switch (e)
			{
				case ColumnReferenceExpression c:
					if (c.ColumnType == ColumnType.PseudoColumnAction) return "@__action";
					if (c.MultiPartIdentifier == null) throw Unsupported(c);
					{
						var ids = c.MultiPartIdentifier.Identifiers;
						return ids.Count >= 2 ? Q(ids[^2].Value) + "." + Q(ids[^1].Value) : Q(ids[0].Value);
					}
				case IntegerLiteral i: return i.Value;
				case NumericLiteral n: return n.Value.StartsWith('.') ? "0" + n.Value : n.Value;
				case RealLiteral r: return double.Parse(r.Value, CultureInfo.InvariantCulture).ToString("R", CultureInfo.InvariantCulture);
				case MoneyLiteral m: return m.Value.TrimStart('$');
				case StringLiteral s: return Lit(s.Value);
				case NullLiteral: return "NULL";
				case BinaryLiteral bl: return "X'" + (bl.Value.Length > 2 ? bl.Value[2..] : "") + (bl.Value.Length % 2 == 1 ? "0" : "") + "'";
				case VariableReference v: return v.Name;
				case GlobalVariableExpression g:
					return g.Name.ToUpperInvariant() switch
					{
						"@@IDENTITY" => "@__identity", "@@ROWCOUNT" => "@__rowcount", "@@TRANCOUNT" => "@__trancount", "@@ERROR" => "0",
						"@@SPID" => "51", "@@VERSION" => "'Microsoft SQL Server (stand-in on SQLite)'", "@@SERVERNAME" => "'STANDIN'", _ => "NULL"
					};
				case ParenthesisExpression p: return "(" + Expr(p.Expression) + ")";
				case UnaryExpression u:
					return u.UnaryExpressionType switch { UnaryExpressionType.Negative => "(-" + Expr(u.Expression) + ")", UnaryExpressionType.BitwiseNot => "(~" + Expr(u.Expression) + ")", _ => Expr(u.Expression) };
				case BinaryExpression b: return Binary(b);
				case FunctionCall f: return Function(f);
				case LeftFunctionCall lf: return "substr(" + Expr(lf.Parameters[0]) + ", 1, max(" + Expr(lf.Parameters[1]) + ", 0))";
				case RightFunctionCall rf: return "__right(" + Expr(rf.Parameters[0]) + ", " + Expr(rf.Parameters[1]) + ")";
				case CastCall cc: return Cast(cc.DataType, cc.Parameter, null, false);
				case ConvertCall cv: return Cast(cv.DataType, cv.Parameter, cv.Style, false);
				case TryCastCall tc: return Cast(tc.DataType, tc.Parameter, null, true);
				case TryConvertCall tv: return Cast(tv.DataType, tv.Parameter, tv.Style, true);
				case IIfCall iif: return "(CASE WHEN " + Bool(iif.Predicate) + " THEN " + Expr(iif.ThenExpression) + " ELSE " + Expr(iif.ElseExpression) + " END)";
				case CoalesceExpression co: return co.Expressions.Count == 1 ? Expr(co.Expressions[0]) : "coalesce(" + string.Join(", ", co.Expressions.Select(Expr)) + ")";
				case NullIfExpression ni: return "nullif(" + Expr(ni.FirstExpression) + ", " + Expr(ni.SecondExpression) + ")";
				case SearchedCaseExpression sc:
					return "(CASE" + string.Concat(sc.WhenClauses.Select(w => " WHEN " + Bool(w.WhenExpression) + " THEN " + Expr(w.ThenExpression))) + (sc.ElseExpression != null ? " ELSE " + Expr(sc.ElseExpression) : "") + " END)";
				case SimpleCaseExpression si:
					{
						bool text = TypeOf(si.InputExpression)?.IsText == true;
						return "(CASE " + Expr(si.InputExpression) + (text ? " COLLATE NOCASE" : "") + string.Concat(si.WhenClauses.Select(w => " WHEN " + Expr(w.WhenExpression) + " THEN " + Expr(w.ThenExpression))) + (si.ElseExpression != null ? " ELSE " + Expr(si.ElseExpression) : "") + " END)";
					}
				case ScalarSubquery sq: return "(" + Query(sq.QueryExpression) + ")";
				// USER, SESSION_USER and SYSTEM_USER all give 'dbo' here, where SQL Server returns
				// the current user or login name.
				case ParameterlessCall pc: return pc.ParameterlessCallType == ParameterlessCallType.CurrentTimestamp ? "__now()" : "'dbo'";
				case DefaultLiteral: return "DEFAULT";
			}
			throw Unsupported(e);
		}

		string Binary(BinaryExpression b)
		{
			SqlType ta = TypeOf(b.FirstExpression), tb = TypeOf(b.SecondExpression);
			string x = Expr(b.FirstExpression), y = Expr(b.SecondExpression);
			switch (b.BinaryExpressionType)
			{
				case BinaryExpressionType.Add:
					if ((ta?.IsText == true && tb?.IsNumeric == true) || (ta?.IsNumeric == true && tb?.IsText == true)) return "(" + x + " + " + y + ")";
					if (ta?.IsText == true || tb?.IsText == true) return "(" + x + " || " + y + ")";
					if (ta?.IsDate == true && tb?.IsNumeric == true) return "__dateadd('day', " + y + ", " + x + ")";
					if (ta?.IsNumeric == true && tb?.IsNumeric == true) return "(" + x + " + " + y + ")";
					return "__add(" + x + ", " + y + ")";
				case BinaryExpressionType.Subtract:
					if (ta?.IsDate == true && tb?.IsNumeric == true) return "__dateadd('day', -(" + y + "), " + x + ")";
					return "(" + x + " - " + y + ")";
				case BinaryExpressionType.Multiply: return "(" + x + " * " + y + ")";
				case BinaryExpressionType.Divide:
					bool exact = ta?.IsInteger == true && tb?.IsInteger == true;
					// Any non-integer division goes through REAL, so decimal and money operands
					// divide in floating point here, while SQL Server divides them exactly as
					// decimal.
					return exact ? "(" + x + " / " + y + ")" : "(CAST(" + x + " AS REAL) / " + y + ")";
				case BinaryExpressionType.Modulo: return "(" + x + " % " + y + ")";
				case BinaryExpressionType.BitwiseAnd: return "(" + x + " & " + y + ")";
				case BinaryExpressionType.BitwiseOr: return "(" + x + " | " + y + ")";
				default: return "((" + x + " | " + y + ") - (" + x + " & " + y + "))";
			}
		}

		public static SqlType TypeOfRef(DataTypeReference d)
		{
			string name = d.Name.BaseIdentifier.Value;
			var args = (d as ParameterizedDataTypeReference)?.Parameters.Select(p => p is MaxLiteral ? "max" : p.Value).ToList() ?? new List<string>();
			return SqlType.Parse(name + (args.Count > 0 ? "(" + string.Join(",", args) + ")" : ""));
		}

		string Cast(DataTypeReference d, ScalarExpression value, ScalarExpression style, bool tryCast)
		{
			var t = TypeOfRef(d);
			if (t.IsText && (d as ParameterizedDataTypeReference)?.Parameters.Count is null or 0) t.Length = 30;
			var from = TypeOf(value);
			return (tryCast ? "__trycast(" : "__cast(") + Lit(t.ToString()) + ", " + Expr(value) + ", " + (style != null ? Expr(style) : "-1") + ", " + Lit(from?.ToString() ?? "") + ")";
		}

		string Function(FunctionCall f)
		{
			string name = f.FunctionName.Value.ToUpperInvariant();
			var p = f.Parameters;
			string A(int i) => Expr(p[i]);
			string Part() => Lit((p[0] switch { ColumnReferenceExpression c => c.MultiPartIdentifier.Identifiers[^1].Value, Literal l => l.Value, _ => "day" }).ToLowerInvariant());
			if (f.OverClause != null)
			{
				string over = " OVER (" + (f.OverClause.Partitions.Count > 0 ? "PARTITION BY " + string.Join(", ", f.OverClause.Partitions.Select(Expr)) + " " : "") +
					(f.OverClause.OrderByClause != null ? "ORDER BY " + string.Join(", ", f.OverClause.OrderByClause.OrderByElements.Select(o => Expr(o.Expression) + (o.SortOrder == SortOrder.Descending ? " DESC" : ""))) : "") + ")";
				return name.ToLowerInvariant() + "(" + (name == "COUNT" && p.Count == 1 && p[0] is ColumnReferenceExpression { ColumnType: ColumnType.Wildcard } ? "*" : string.Join(", ", p.Select(Expr))) + ")" + over;
			}
			switch (name)
			{
				case "COUNT": case "COUNT_BIG":
					if (p.Count == 1 && p[0] is ColumnReferenceExpression { ColumnType: ColumnType.Wildcard }) return "count(*)";
					return "count(" + (f.UniqueRowFilter == UniqueRowFilter.Distinct ? "DISTINCT " : "") + A(0) + ")";
				case "SUM": case "AVG": case "MIN": case "MAX":
					return name.ToLowerInvariant() + "(" + (f.UniqueRowFilter == UniqueRowFilter.Distinct ? "DISTINCT " : "") + A(0) + ")";
				case "ISNULL": return "ifnull(" + A(0) + ", " + A(1) + ")";
				case "GETDATE": case "SYSDATETIME": case "CURRENT_TIMESTAMP": return "__now()";
				case "GETUTCDATE": case "SYSUTCDATETIME": return "__utcnow()";
				case "NEWID": case "NEWSEQUENTIALID": return "__newid()";
				case "SCOPE_IDENTITY": return "@__scope_identity";
				case "IDENT_CURRENT": return "__ident_current(" + A(0) + ")";
				case "LEN": return "length(rtrim(" + A(0) + "))";
				case "DATALENGTH": return "length(CAST(" + A(0) + " AS BLOB))";
				case "SUBSTRING": return "substr(" + A(0) + ", " + A(1) + ", " + A(2) + ")";
				case "REPLACE": return "__replace(" + A(0) + ", " + A(1) + ", " + A(2) + ")";
				case "UPPER": case "LOWER": case "LTRIM": case "RTRIM": case "ABS": case "TRIM":
					return name.ToLowerInvariant() + "(" + string.Join(", ", p.Select(Expr)) + ")";
				case "ROUND": return p.Count > 2 ? "__round(" + A(0) + ", " + A(1) + ", " + A(2) + ")" : "__round(" + A(0) + ", " + A(1) + ", 0)";
				case "CHARINDEX": return "__charindex(" + string.Join(", ", p.Select(Expr)) + ")";
				case "LEFT": return "substr(" + A(0) + ", 1, " + A(1) + ")";
				case "RIGHT": return "__right(" + A(0) + ", " + A(1) + ")";
				case "DATEADD": return "__dateadd(" + Part() + ", " + A(1) + ", " + A(2) + ")";
				case "DATEDIFF": return "__datediff(" + Part() + ", " + A(1) + ", " + A(2) + ")";
				case "DATEPART": return "__datepart(" + Part() + ", " + A(1) + ")";
				case "DATENAME": return "__datename(" + Part() + ", " + A(1) + ")";
				case "YEAR": case "MONTH": case "DAY": return "__datepart(" + Lit(name.ToLowerInvariant()) + ", " + A(0) + ")";
				case "EOMONTH": return "__eomonth(" + A(0) + ")";
				case "DATEFROMPARTS": return "__datefromparts(" + A(0) + ", " + A(1) + ", " + A(2) + ")";
				case "FLOOR": case "CEILING": case "ISNUMERIC": case "ISDATE": case "STUFF": case "REPLICATE": case "SPACE": case "FORMAT": case "CONCAT": case "STR": case "SIGN": case "POWER": case "SQRT": case "REVERSE": case "PATINDEX": case "SQUARE":
					return "__" + name.ToLowerInvariant() + "(" + string.Join(", ", p.Select(Expr)) + ")";
				case "OBJECT_ID": return "__object_id(" + A(0) + ")";
				case "COL_LENGTH": return "__col_length(" + A(0) + ", " + A(1) + ")";
				// The argument is ignored: any database id gives the current database's name,
				// while SQL Server looks the name up by that id.
				case "DB_NAME": return Lit(S.Database.Name);
				// DB_ID gives 1 for any argument, and in SQL Server 1 is the id of master.
				case "DB_ID": return "1";
				case "ERROR_MESSAGE": return "@__error_message";
				case "ERROR_NUMBER": return "@__error_number";
				// ERROR_SEVERITY, ERROR_STATE and ERROR_LINE are fixed values here, where SQL
				// Server reports those of the caught error.
				case "ERROR_SEVERITY": return "16";
				case "ERROR_STATE": case "ERROR_LINE": return "1";
				// XACT_STATE never gives -1 here, so an uncommittable transaction can't be seen
				// the way SQL Server shows it.
				case "XACT_STATE": return "(CASE WHEN @__trancount > 0 THEN 1 ELSE 0 END)";
				// HOST_NAME is fixed, while SQL Server returns the client's workstation name.
				case "HOST_NAME": return "'localhost'";
				// All these login and user functions give 'dbo', and any arguments are ignored.
				case "SUSER_NAME": case "SUSER_SNAME": case "USER_NAME": case "CURRENT_USER": return "'dbo'";
				case "CHAR": return "char(" + A(0) + ")";
				case "ASCII": case "UNICODE": return "unicode(" + A(0) + ")";
				case "NCHAR": return "char(" + A(0) + ")";
			}
			// Built-in functions not listed above also end here with error 195, which SQL Server
			// raises only for names it doesn't know.
			throw new SqlError($"'{f.FunctionName.Value}' is not a recognized built-in function name.", 195);
		}
		#endregion

		#region Types
		static readonly string[] s_precedence = ["tinyint", "smallint", "int", "bigint", "smallmoney", "money", "decimal", "numeric", "real", "float"];

		public SqlType TypeOf(ScalarExpression e)
		{
			switch (e)
			{
				case null: return null;
				case ColumnReferenceExpression c when c.MultiPartIdentifier != null: return Resolve(c.MultiPartIdentifier)?.Type;
				case ColumnReferenceExpression c when c.ColumnType == ColumnType.PseudoColumnAction: return new SqlType("nvarchar", 10);
				// An integer literal outside the int range is typed bigint here, while SQL Server
				// types such a constant as numeric.
				case IntegerLiteral i: return long.TryParse(i.Value, out long l) && (l > int.MaxValue || l < int.MinValue) ? SqlType.BigInt : SqlType.Int;
				case NumericLiteral n:
					{
						string v = n.Value.TrimStart('-'); int dot = v.IndexOf('.');
						int scale = dot < 0 ? 0 : v.Length - dot - 1; int prec = Math.Max(v.Replace(".", "").Length, 1);
						return new SqlType("numeric", 0, (byte)Math.Max(prec, scale), (byte)scale);
					}
				case RealLiteral: return SqlType.Float;
				case MoneyLiteral: return SqlType.Money;
				case StringLiteral s: return new SqlType(s.IsNational ? "nvarchar" : "varchar", Math.Max(s.Value.Length, 1));
				case VariableReference v: return S.VarTypes.TryGetValue(v.Name, out var vt) ? vt : null;
				case GlobalVariableExpression g: return g.Name.Equals("@@IDENTITY", StringComparison.OrdinalIgnoreCase) ? SqlType.Identity : g.Name.Equals("@@VERSION", StringComparison.OrdinalIgnoreCase) ? new SqlType("nvarchar", 300) : SqlType.Int;
				case ParenthesisExpression p: return TypeOf(p.Expression);
				case UnaryExpression u: return TypeOf(u.Expression);
				case BinaryExpression b:
					{
						SqlType ta = TypeOf(b.FirstExpression), tb = TypeOf(b.SecondExpression);
						if (ta?.IsText == true && tb?.IsNumeric == true) return tb;
						if (ta?.IsNumeric == true && tb?.IsText == true) return ta;
						if (b.BinaryExpressionType == BinaryExpressionType.Add && (ta?.IsText == true || tb?.IsText == true))
						{
							bool uni = ta?.IsUnicode == true || tb?.IsUnicode == true;
							int len = ta == null || tb == null || ta.Length < 0 || tb.Length < 0 ? -1 : ta.Length + tb.Length;
							return new SqlType(uni ? "nvarchar" : "varchar", len > (uni ? 4000 : 8000) ? -1 : len);
						}
						if (ta?.IsDate == true) return ta;
						if (ta == null || tb == null) return ta ?? tb;
						if (ta.Name == "bit") ta = SqlType.Int; if (tb.Name == "bit") tb = SqlType.Int;
						var hi = Array.IndexOf(s_precedence, ta.Name) >= Array.IndexOf(s_precedence, tb.Name) ? ta : tb;
						if (hi.Name is "decimal" or "numeric")
						{
							int sa = ta.Name is "decimal" or "numeric" ? ta.Scale : 0, sb = tb.Name is "decimal" or "numeric" ? tb.Scale : 0;
							int scale = b.BinaryExpressionType switch { BinaryExpressionType.Multiply => sa + sb, BinaryExpressionType.Divide => Math.Max(6, sa + 6), _ => Math.Max(sa, sb) };
							return new SqlType("decimal", 0, 38, (byte)Math.Min(scale, 18));
						}
						return hi;
					}
				case CastCall cc: return CastType(cc.DataType);
				case ConvertCall cv: return CastType(cv.DataType);
				case TryCastCall tc: return CastType(tc.DataType);
				case TryConvertCall tv: return CastType(tv.DataType);
				case IIfCall iif: return TypeOf(iif.ThenExpression) ?? TypeOf(iif.ElseExpression);
				case CoalesceExpression co: return co.Expressions.Select(TypeOf).FirstOrDefault(t => t != null);
				case NullIfExpression ni: return TypeOf(ni.FirstExpression);
				case SearchedCaseExpression sc: return sc.WhenClauses.Select(w => TypeOf(w.ThenExpression)).Append(TypeOf(sc.ElseExpression)).FirstOrDefault(t => t != null);
				case SimpleCaseExpression si: return si.WhenClauses.Select(w => TypeOf(w.ThenExpression)).Append(TypeOf(si.ElseExpression)).FirstOrDefault(t => t != null);
				case ScalarSubquery sq: { var types = new List<SqlType>(); Query(sq.QueryExpression, types); return types.FirstOrDefault(); }
				case ParameterlessCall pc: return pc.ParameterlessCallType == ParameterlessCallType.CurrentTimestamp ? SqlType.DateTime : new SqlType("nvarchar", 128);
				case LeftFunctionCall lf: return TypeOf(lf.Parameters[0]);
				case RightFunctionCall rf: return TypeOf(rf.Parameters[0]);
				case FunctionCall f:
					{
						var p = f.Parameters; SqlType T0() => p.Count > 0 ? TypeOf(p[0]) : null;
						switch (f.FunctionName.Value.ToUpperInvariant())
						{
							case "ERROR_NUMBER": case "ERROR_SEVERITY": case "ERROR_STATE": case "ERROR_LINE": case "XACT_STATE": case "DB_ID":
							case "COUNT": case "LEN": case "CHARINDEX": case "DATEDIFF": case "DATEPART": case "YEAR": case "MONTH": case "DAY": case "ISNUMERIC": case "ISDATE": case "OBJECT_ID": case "DATALENGTH": case "ASCII": case "UNICODE": case "PATINDEX": case "SIGN": return SqlType.Int;
							case "COUNT_BIG": case "ROW_NUMBER": case "RANK": case "DENSE_RANK": return SqlType.BigInt;
							case "SUM": { var t = T0(); if (t?.Name is "decimal" or "numeric") return new SqlType("decimal", 0, 38, t.Scale); if (t?.Name is "tinyint" or "smallint" or "bit") return SqlType.Int; return t; }
							case "AVG": { var t = T0(); if (t?.Name is "decimal" or "numeric") return new SqlType("decimal", 0, 38, (byte)Math.Max((int)t.Scale, 6)); return t; }
							case "MIN": case "MAX": case "ABS": case "ROUND": case "FLOOR": case "CEILING": case "UPPER": case "LOWER": case "LTRIM": case "RTRIM": case "TRIM": case "REPLACE": case "SUBSTRING": case "STUFF": case "REPLICATE": case "LEFT": case "RIGHT": case "REVERSE": case "NULLIF":
								return T0();
							case "ISNULL": return T0() ?? (p.Count > 1 ? TypeOf(p[1]) : null);
							case "GETDATE": case "GETUTCDATE": case "CURRENT_TIMESTAMP": return SqlType.DateTime;
							case "SYSDATETIME": case "SYSUTCDATETIME": return new SqlType("datetime2", 0, 0, 7);
							case "DATEADD": return p.Count > 2 && TypeOf(p[2]) is { IsDate: true } t2 ? t2 : SqlType.DateTime;
							case "EOMONTH": case "DATEFROMPARTS": return SqlType.Date;
							case "NEWID": case "NEWSEQUENTIALID": return SqlType.Guid;
							case "SCOPE_IDENTITY": case "IDENT_CURRENT": return SqlType.Identity;
							case "ERROR_MESSAGE": case "CONCAT": case "FORMAT": case "DATENAME": case "STR": case "SPACE": return new SqlType("nvarchar", 4000);
							case "DB_NAME": case "HOST_NAME": case "SUSER_NAME": case "SUSER_SNAME": case "USER_NAME": return new SqlType("nvarchar", 128);
							case "POWER": case "SQRT": case "SQUARE": return SqlType.Float;
							case "CHAR": case "NCHAR": return new SqlType("char", 1);
							case "COL_LENGTH": return new SqlType("smallint");
						}
						return null;
					}
			}
			return null;
		}

		static SqlType CastType(DataTypeReference d)
		{
			var t = TypeOfRef(d);
			if (t.IsText && (d as ParameterizedDataTypeReference)?.Parameters.Count is null or 0) t.Length = 30;
			return t;
		}
		#endregion
	}
}
