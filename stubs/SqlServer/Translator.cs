// Translates T-SQL queries, expressions and data changes (ScriptDom trees) to SQLite SQL. Variables
// become SQLite parameters; T-SQL functions become the tsql_* functions of Functions.cs; string
// comparisons use the case-insensitive collation CI, as SQL Server's default collation does.
using System.Text;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn;

public sealed class Translator
{
    public sealed class Sql
    {
        public string Text;
        public List<(string Name, object Value)> Parameters;
        public List<SqlType> Hints = new();
        public string IdentityTable;
        public bool ExplicitIdentity;
    }

    readonly Engine engine;
    readonly Scope scope;
    readonly Dictionary<string, object> parameters = new();

    Translator(Engine engine, Scope scope) { this.engine = engine; this.scope = scope; }

    public static Translator For(Engine engine, Scope scope) => new(engine, scope);

    Sql Result(string text) => new() { Text = text, Parameters = parameters.Select(p => (p.Key, p.Value)).ToList() };

    public static string Quote(string name) => "\"" + name.Replace("\"", "\"\"") + "\"";

    static SqlError Unsupported(string what) => new(40000, $"The SQL Server stand-in does not support {what}.");

    // ---- names --------------------------------------------------------------------------

    public static string TableName(SchemaObjectName name) => name.BaseIdentifier.Value;

    static string MapTable(string schema, string table)
    {
        if (string.Equals(schema, "INFORMATION_SCHEMA", StringComparison.OrdinalIgnoreCase)) return "__is_" + table.ToLowerInvariant();
        if (string.Equals(schema, "sys", StringComparison.OrdinalIgnoreCase)) return "__sys_" + table.ToLowerInvariant();
        if (table.Equals("sysobjects", StringComparison.OrdinalIgnoreCase) || table.Equals("syscolumns", StringComparison.OrdinalIgnoreCase) || table.Equals("sysindexes", StringComparison.OrdinalIgnoreCase))
            return "__" + table.ToLowerInvariant();
        return table;
    }

    static string MapTable(SchemaObjectName name) => MapTable(name.SchemaIdentifier?.Value, name.BaseIdentifier.Value);

    string Column(ColumnReferenceExpression column)
    {
        if (column.ColumnType == ColumnType.Wildcard) return "*";
        var parts = column.MultiPartIdentifier.Identifiers.Select(i => i.Value).ToList();
        if (column.ColumnType is ColumnType.IdentityCol or ColumnType.RowGuidCol) throw Unsupported("$IDENTITY and $ROWGUID");
        string name = Quote(parts[^1]);
        if (parts.Count == 1) return name;
        string table = MapTable(parts.Count >= 3 ? parts[^3] : null, parts[^2]);
        return Quote(table) + "." + name;
    }

    string Param(string name)
    {
        var variable = Engine.Lookup(scope, name);
        string key = "@" + new string(name.TrimStart('@').Select(c => char.IsLetterOrDigit(c) ? char.ToLowerInvariant(c) : '_').ToArray());
        parameters[key] = variable.Value;
        return key;
    }

    string Global(string name) => name.ToUpperInvariant() switch
    {
        "@@ROWCOUNT" => engine.RowCount.ToString(),
        "@@ERROR" => engine.LastError.ToString(),
        "@@FETCH_STATUS" => engine.FetchStatus.ToString(),
        "@@TRANCOUNT" => engine.TranCount.ToString(),
        "@@IDENTITY" => engine.ScopeIdentity == 0 ? "NULL" : engine.ScopeIdentity.ToString(),
        "@@VERSION" => "'Microsoft SQL Server 2019 (stand-in)'",
        "@@SERVERNAME" => "'standin'",
        "@@SPID" => "51",
        "@@DATEFIRST" => "7",
        "@@LANGUAGE" => "'us_english'",
        _ => throw Unsupported(name),
    };

    // ---- expressions --------------------------------------------------------------------

    public Sql Expression(ScalarExpression expression) => Result(X(expression));
    public Sql Predicate(BooleanExpression predicate) => Result(P(predicate));

    static string Literal(string text) => "'" + text.Replace("'", "''") + "'";

    string X(ScalarExpression expression)
    {
        switch (expression)
        {
            case IntegerLiteral i: return i.Value;
            case NumericLiteral n: return n.Value;
            case RealLiteral r: return r.Value;
            case MoneyLiteral m: return m.Value;
            case StringLiteral s: return Literal(s.Value);
            case NullLiteral: return "NULL";
            case BinaryLiteral b: return "X'" + (b.Value.Length > 2 ? b.Value.Substring(2) : "") + "'";
            case VariableReference v: return Param(v.Name);
            case GlobalVariableExpression g: return Global(g.Name);
            case ColumnReferenceExpression c: return Column(c);
            case ParenthesisExpression p: return "(" + X(p.Expression) + ")";
            case UnaryExpression u:
                return u.UnaryExpressionType switch
                {
                    UnaryExpressionType.Negative => "(-" + X(u.Expression) + ")",
                    UnaryExpressionType.BitwiseNot => "(~" + X(u.Expression) + ")",
                    _ => X(u.Expression),
                };
            case BinaryExpression b:
                {
                    string a = X(b.FirstExpression), c = X(b.SecondExpression);
                    return b.BinaryExpressionType switch
                    {
                        BinaryExpressionType.Add => $"tsql_add({a}, {c})",
                        BinaryExpressionType.Subtract => $"tsql_sub({a}, {c})",
                        BinaryExpressionType.Multiply => $"({a} * {c})",
                        BinaryExpressionType.Divide => $"({a} / {c})",
                        BinaryExpressionType.Modulo => $"({a} % {c})",
                        BinaryExpressionType.BitwiseAnd => $"({a} & {c})",
                        BinaryExpressionType.BitwiseOr => $"({a} | {c})",
                        _ => $"(({a} | {c}) - ({a} & {c}))",
                    };
                }
            case FunctionCall f: return Function(f);
            case CastCall cast: return Convert(cast.DataType, cast.Parameter, null);
            case ConvertCall convert: return Convert(convert.DataType, convert.Parameter, convert.Style);
            case TryCastCall tryCast: return Convert(tryCast.DataType, tryCast.Parameter, null);
            case TryConvertCall tryConvert: return Convert(tryConvert.DataType, tryConvert.Parameter, tryConvert.Style);
            case ScalarSubquery subquery: return "(" + Q(subquery.QueryExpression, false) + ")";
            case SearchedCaseExpression searched:
                return "CASE" + string.Concat(searched.WhenClauses.Select(w => $" WHEN {P(w.WhenExpression)} THEN {X(w.ThenExpression)}")) + (searched.ElseExpression == null ? "" : " ELSE " + X(searched.ElseExpression)) + " END";
            case SimpleCaseExpression simple:
                {
                    string input = X(simple.InputExpression);
                    return "CASE" + string.Concat(simple.WhenClauses.Select(w => $" WHEN ({input}) = ({X(w.WhenExpression)}) COLLATE CI THEN {X(w.ThenExpression)}")) + (simple.ElseExpression == null ? "" : " ELSE " + X(simple.ElseExpression)) + " END";
                }
            case CoalesceExpression coalesce: return "coalesce(" + string.Join(", ", coalesce.Expressions.Select(X)) + ")";
            case NullIfExpression nullIf: return $"nullif({X(nullIf.FirstExpression)}, {X(nullIf.SecondExpression)})";
            case IIfCall iif: return $"CASE WHEN {P(iif.Predicate)} THEN {X(iif.ThenExpression)} ELSE {X(iif.ElseExpression)} END";
            case LeftFunctionCall left: return $"tsql_left({X(left.Parameters[0])}, {X(left.Parameters[1])})";
            case RightFunctionCall right: return $"tsql_right({X(right.Parameters[0])}, {X(right.Parameters[1])})";
            case ParameterlessCall call:
                // Only CURRENT_TIMESTAMP gets a clock value. Every other parameterless call, such
                // as CURRENT_USER, SESSION_USER, SYSTEM_USER or USER, yields the constant 'dbo'
                // rather than the caller's actual user or login name as in SQL Server.
                return call.ParameterlessCallType == ParameterlessCallType.CurrentTimestamp ? "tsql_getdate()" : "'dbo'";
            default: throw Unsupported(expression.GetType().Name);
        }
    }

    string Convert(DataTypeReference type, ScalarExpression value, ScalarExpression style) =>
        $"tsql_convert('{SqlType.FromReference(type).Declaration()}', {X(value)}, {(style == null ? "0" : X(style))})";

    static string DatePart(ScalarExpression part) => part switch
    {
        ColumnReferenceExpression c => Literal(c.MultiPartIdentifier.Identifiers[^1].Value),
        StringLiteral s => Literal(s.Value),
        _ => Literal(part.ToSourceText().Trim()),
    };

    string Function(FunctionCall call)
    {
        if (call.CallTarget != null) throw Unsupported("user-defined function calls");
        string name = call.FunctionName.Value.ToLowerInvariant();
        var a = call.Parameters;
        string Arg(int i) => X(a[i]);
        string Args() => string.Join(", ", a.Select(X));
        switch (name)
        {
            case "isnull": return $"ifnull({Arg(0)}, {Arg(1)})";
            case "getdate": case "sysdatetime": case "current_timestamp": return "tsql_getdate()";
            case "getutcdate": case "sysutcdatetime": return "tsql_getutcdate()";
            case "len": return $"tsql_len({Arg(0)})";
            case "datalength": return $"tsql_datalength({Arg(0)})";
            case "substring": return $"tsql_substring({Args()})";
            case "replace": return $"tsql_replace({Args()})";
            case "lower": return $"tsql_lower({Arg(0)})";
            case "upper": return $"tsql_upper({Arg(0)})";
            case "ltrim": case "rtrim": case "trim": return $"{name}({Arg(0)}, ' ')";
            case "left": return $"tsql_left({Args()})";
            case "right": return $"tsql_right({Args()})";
            case "charindex": return $"tsql_charindex({Args()})";
            case "dateadd": return $"tsql_dateadd({DatePart(a[0])}, {Arg(1)}, {Arg(2)})";
            case "datediff": return $"tsql_datediff({DatePart(a[0])}, {Arg(1)}, {Arg(2)})";
            case "datename": return $"tsql_datename({DatePart(a[0])}, {Arg(1)})";
            case "datepart": return $"tsql_datepart({DatePart(a[0])}, {Arg(1)})";
            case "year": case "month": case "day": return $"tsql_datepart('{name}', {Arg(0)})";
            // FORMAT's optional culture argument is dropped, so SQL Server's culture-specific
            // formatting is not available.
            case "format": return $"tsql_format({Arg(0)}, {Arg(1)})";
            case "newid": return "tsql_newid()";
            case "isnumeric": return $"tsql_isnumeric({Arg(0)})";
            case "stuff": return $"tsql_stuff({Args()})";
            case "concat": return a.Skip(1).Aggregate(X(a[0]), (current, next) => $"tsql_concat({current}, {X(next)})");
            case "abs": return $"abs({Arg(0)})";
            // ROUND's optional third argument is ignored; in SQL Server a nonzero value there
            // makes it truncate instead of round.
            case "round": return $"tsql_round({Arg(0)}, {Arg(1)})";
            case "floor": return $"tsql_floor({Arg(0)})";
            case "ceiling": return $"tsql_ceiling({Arg(0)})";
            case "char": case "nchar": return $"char({Arg(0)})";
            case "ascii": case "unicode": return $"unicode({Arg(0)})";
            case "count":
                if (a.Count == 1 && a[0] is ColumnReferenceExpression { ColumnType: ColumnType.Wildcard }) return "count(*)" + Over(call);
                goto case "sum";
            case "count_big": goto case "count";
            case "sum": case "avg": case "min": case "max":
                return $"{(name == "count_big" ? "count" : name)}({(call.UniqueRowFilter == UniqueRowFilter.Distinct ? "DISTINCT " : "")}{Args()}){Over(call)}";
            case "row_number": case "rank": case "dense_rank": return $"{name}(){Over(call)}";
            case "string_agg": return $"group_concat({Arg(0)}, {Arg(1)})";
            case "scope_identity": return engine.ScopeIdentity == 0 ? "NULL" : engine.ScopeIdentity.ToString();
            case "ident_current": return $"(SELECT seq FROM sqlite_sequence WHERE name = tsql_objname({Arg(0)}) COLLATE NOCASE)";
            case "object_id":
                return $"(SELECT object_id FROM __objects WHERE name = tsql_objname({Arg(0)}) COLLATE CI" + (a.Count > 1 ? $" AND type = trim({Arg(1)}) COLLATE CI" : "") + " ORDER BY parent_object_id LIMIT 1)";
            case "object_name": return $"(SELECT name FROM __objects WHERE object_id = {Arg(0)})";
            case "objectproperty":
                // 'IsMSShipped' is always 0 here, while SQL Server returns 1 for system objects;
                // property names outside this list give NULL.
                return $"(SELECT CASE lower({Arg(1)}) WHEN 'istable' THEN type = 'U' WHEN 'isusertable' THEN type = 'U' WHEN 'isprocedure' THEN type = 'P' WHEN 'isview' THEN type = 'V' WHEN 'istrigger' THEN type = 'TR' WHEN 'isprimarykey' THEN type = 'PK' WHEN 'isforeignkey' THEN type = 'F' WHEN 'isconstraint' THEN type IN ('PK','UQ','F','C','D') WHEN 'isscalarfunction' THEN type = 'FN' WHEN 'ismsshipped' THEN 0 END FROM __objects WHERE object_id = {Arg(0)})";
            case "columnproperty":
                // 'Precision' is answered with the column's max_length, where SQL Server returns
                // the column's numeric precision.
                return $"(SELECT CASE lower({Arg(2)}) WHEN 'isidentity' THEN is_identity WHEN 'allowsnull' THEN is_nullable WHEN 'precision' THEN max_length END FROM __columns WHERE object_id = {Arg(0)} AND name = {Arg(1)} COLLATE CI)";
            case "ident_seed": case "ident_incr":
                return $"(SELECT c.{(name == "ident_seed" ? "seed" : "increment")} FROM __columns c JOIN __objects o ON o.object_id = c.object_id WHERE o.type = 'U' AND o.name = tsql_objname({Arg(0)}) COLLATE CI AND c.is_identity = 1)";
            // DB_NAME ignores any database id argument and always names the current database,
            // while SQL Server returns the name of the database with the given id.
            case "db_name": return Literal(engine.Database);
            // All of these give the constant 'dbo', whereas SQL Server returns the real database
            // user or login name, for example the login for SUSER_SNAME.
            case "user_name": case "suser_sname": case "suser_name": case "system_user": case "current_user": return "'dbo'";
            // HOST_NAME is a constant here instead of the client workstation's name as in SQL
            // Server.
            case "host_name": return "'localhost'";
            case "app_name": return "''";
            case "error_message": return scope.CaughtError == null ? "NULL" : Literal(scope.CaughtError.Message);
            case "error_number": return scope.CaughtError == null ? "NULL" : scope.CaughtError.Number.ToString();
            // ERROR_SEVERITY, ERROR_STATE and ERROR_LINE are constants here (16, 1 and 1) once an
            // error is caught, where SQL Server reports the caught error's own severity, state and
            // line number.
            case "error_severity": return scope.CaughtError == null ? "NULL" : "16";
            case "error_state": return scope.CaughtError == null ? "NULL" : "1";
            case "error_line": return scope.CaughtError == null ? "NULL" : "1";
            // ERROR_PROCEDURE is always NULL, even inside a CATCH block within a procedure or
            // trigger, where SQL Server returns that module's name.
            case "error_procedure": return "NULL";
            default: throw Unsupported("the function " + call.FunctionName.Value);
        }
    }

    string Over(FunctionCall call)
    {
        if (call.OverClause == null) return "";
        var parts = new List<string>();
        if (call.OverClause.Partitions.Count > 0) parts.Add("PARTITION BY " + string.Join(", ", call.OverClause.Partitions.Select(X)));
        if (call.OverClause.OrderByClause != null) parts.Add(OrderBy(call.OverClause.OrderByClause).Trim());
        return " OVER (" + string.Join(" ", parts) + ")";
    }

    /// <summary>The static type of a select-list expression, where its form gives one.</summary>
    SqlType Hint(ScalarExpression expression)
    {
        switch (expression)
        {
            case CastCall cast: return SqlType.FromReference(cast.DataType);
            case ConvertCall convert: return SqlType.FromReference(convert.DataType);
            case ParenthesisExpression p: return Hint(p.Expression);
            case ParameterlessCall { ParameterlessCallType: ParameterlessCallType.CurrentTimestamp }: return new SqlType(SqlKind.DateTime);
            case VariableReference v: return scope.Variables.TryGetValue(v.Name, out var variable) ? variable.Type : null;
            case BinaryExpression { BinaryExpressionType: BinaryExpressionType.Add or BinaryExpressionType.Subtract } b when Hint(b.FirstExpression)?.IsDate == true:
                return new SqlType(SqlKind.DateTime);
            case FunctionCall f:
                switch (f.FunctionName.Value.ToLowerInvariant())
                {
                    case "getdate": case "getutcdate": case "dateadd": case "sysdatetime": return new SqlType(SqlKind.DateTime);
                    case "count": case "len": case "datediff": case "charindex": case "datepart": case "year": case "month": case "day": case "row_number": case "isnumeric": return new SqlType(SqlKind.Int);
                    case "newid": return new SqlType(SqlKind.Guid);
                    case "isnull": return f.Parameters.Count > 0 ? Hint(f.Parameters[0]) : null;
                }
                return null;
            default: return null;
        }
    }

    // ---- predicates ---------------------------------------------------------------------

    static bool IsBooleanText(ScalarExpression e, out string value)
    {
        value = null;
        if (e is StringLiteral s && (s.Value.Equals("true", StringComparison.OrdinalIgnoreCase) || s.Value.Equals("false", StringComparison.OrdinalIgnoreCase)))
        {
            value = s.Value.Equals("true", StringComparison.OrdinalIgnoreCase) ? "1" : "0";
            return true;
        }
        return false;
    }

    /// <summary>
    /// 'True' and 'False' compared with a table value or a bit variable are bit values, as SQL Server
    /// converts them for a bit column; compared with anything else they stay text.
    /// </summary>
    string Operand(ScalarExpression e, ScalarExpression other)
    {
        while (other is ParenthesisExpression p) other = p.Expression;
        bool bitSide = other is ColumnReferenceExpression or ScalarSubquery
            || other is VariableReference v && scope.Variables.TryGetValue(v.Name, out var variable) && variable.Type.Kind == SqlKind.Bit;
        return IsBooleanText(e, out var value) && bitSide ? value : X(e);
    }

    string P(BooleanExpression predicate)
    {
        switch (predicate)
        {
            case BooleanComparisonExpression c:
                {
                    string op = c.ComparisonType switch
                    {
                        BooleanComparisonType.Equals => "=",
                        BooleanComparisonType.GreaterThan => ">",
                        BooleanComparisonType.LessThan => "<",
                        BooleanComparisonType.GreaterThanOrEqualTo or BooleanComparisonType.NotLessThan => ">=",
                        BooleanComparisonType.LessThanOrEqualTo or BooleanComparisonType.NotGreaterThan => "<=",
                        BooleanComparisonType.NotEqualToBrackets or BooleanComparisonType.NotEqualToExclamation => "<>",
                        _ => throw Unsupported("the comparison " + c.ComparisonType),
                    };
                    return $"({Operand(c.FirstExpression, c.SecondExpression)} {op} ({Operand(c.SecondExpression, c.FirstExpression)}) COLLATE CI)";
                }
            case BooleanBinaryExpression b:
                return $"({P(b.FirstExpression)} {(b.BinaryExpressionType == BooleanBinaryExpressionType.And ? "AND" : "OR")} {P(b.SecondExpression)})";
            case BooleanNotExpression n: return $"(NOT {P(n.Expression)})";
            case BooleanParenthesisExpression p: return $"({P(p.Expression)})";
            case BooleanIsNullExpression isNull: return $"({X(isNull.Expression)} IS {(isNull.IsNot ? "NOT " : "")}NULL)";
            case InPredicate inPredicate:
                {
                    string list = inPredicate.Subquery != null ? Q(inPredicate.Subquery.QueryExpression, false) : string.Join(", ", inPredicate.Values.Select(X));
                    return $"(({X(inPredicate.Expression)}) COLLATE CI {(inPredicate.NotDefined ? "NOT " : "")}IN ({list}))";
                }
            case LikePredicate like:
                return $"({X(like.FirstExpression)} {(like.NotDefined ? "NOT " : "")}LIKE {X(like.SecondExpression)}{(like.EscapeExpression == null ? "" : " ESCAPE " + X(like.EscapeExpression))})";
            case BooleanTernaryExpression between:
                return $"(({X(between.FirstExpression)}) COLLATE CI {(between.TernaryExpressionType == BooleanTernaryExpressionType.NotBetween ? "NOT " : "")}BETWEEN {X(between.SecondExpression)} AND {X(between.ThirdExpression)})";
            case ExistsPredicate exists: return $"(EXISTS ({Q(exists.Subquery.QueryExpression, false)}))";
            default: throw Unsupported(predicate.GetType().Name);
        }
    }

    // ---- queries ------------------------------------------------------------------------

    public Sql Query(QueryExpression query, bool top = false)
    {
        var text = Q(query, top);
        var result = Result(text);
        if (query is QuerySpecification spec && !spec.SelectElements.Any(e => e is SelectStarExpression))
            result.Hints = spec.SelectElements.Select(e => e is SelectScalarExpression s ? Hint(s.Expression) : null).ToList();
        return result;
    }

    public Sql AssignmentQuery(QuerySpecification spec, OrderByClause orderBy)
    {
        var elements = spec.SelectElements.Cast<SelectSetVariable>().Select(e => X(e.Expression));
        return Result(Specification(spec, elements, orderBy));
    }

    string Q(QueryExpression query, bool top)
    {
        switch (query)
        {
            case QuerySpecification spec:
                return Specification(spec, spec.SelectElements.Select(e => Element(e, top)), spec.OrderByClause);
            case BinaryQueryExpression binary:
                {
                    string op = binary.BinaryQueryExpressionType switch
                    {
                        BinaryQueryExpressionType.Union => binary.All ? "UNION ALL" : "UNION",
                        BinaryQueryExpressionType.Except => "EXCEPT",
                        _ => "INTERSECT",
                    };
                    return $"{Member(binary.FirstQueryExpression, top)} {op} {Member(binary.SecondQueryExpression, false)}{OrderBy(binary.OrderByClause)}";
                }
            case QueryParenthesisExpression parenthesis:
                return Q(parenthesis.QueryExpression, top) + OrderBy(parenthesis.OrderByClause);
            default: throw Unsupported(query.GetType().Name);
        }
    }

    string Member(QueryExpression member, bool top)
    {
        if (member is QueryParenthesisExpression || member is QuerySpecification { TopRowFilter: not null } || member.OrderByClause != null)
            return "SELECT * FROM (" + Q(member, top) + ")";
        return Q(member, top);
    }

    string Element(SelectElement element, bool top)
    {
        switch (element)
        {
            case SelectScalarExpression scalar:
                if (scalar.ColumnName != null) return X(scalar.Expression) + " AS " + Quote(scalar.ColumnName.Value);
                if (scalar.Expression is ColumnReferenceExpression) return X(scalar.Expression);
                return X(scalar.Expression) + (top ? " AS \"\"" : "");
            case SelectStarExpression star:
                if (star.Qualifier == null) return "*";
                var parts = star.Qualifier.Identifiers.Select(i => i.Value).ToList();
                return Quote(MapTable(parts.Count >= 2 ? parts[^2] : null, parts[^1])) + ".*";
            default: throw Unsupported("variable assignment mixed with data retrieval");
        }
    }

    string Specification(QuerySpecification spec, IEnumerable<string> elements, OrderByClause orderBy)
    {
        if (spec.UniqueRowFilter == UniqueRowFilter.Distinct && orderBy != null && !spec.SelectElements.Any(e => e is SelectStarExpression))
        {
            var selected = spec.SelectElements.OfType<SelectScalarExpression>().SelectMany(e => new[] { e.ColumnName?.Value, ColumnName(e.Expression), e.Expression.ToSourceText() })
                .Where(n => n != null).ToHashSet(StringComparer.OrdinalIgnoreCase);
            if (orderBy.OrderByElements.Any(o => o.Expression is not IntegerLiteral && !selected.Contains(ColumnName(o.Expression) ?? o.Expression.ToSourceText())))
                throw new SqlError(145, "ORDER BY items must appear in the select list if SELECT DISTINCT is specified.");
        }
        var sql = new StringBuilder("SELECT ");
        if (spec.UniqueRowFilter == UniqueRowFilter.Distinct) sql.Append("DISTINCT ");
        sql.Append(string.Join(", ", elements));
        if (spec.FromClause != null) sql.Append(" FROM ").Append(From(spec.FromClause));
        if (spec.WhereClause != null) sql.Append(" WHERE ").Append(Where(spec.WhereClause));
        if (spec.GroupByClause != null)
            sql.Append(" GROUP BY ").Append(string.Join(", ", spec.GroupByClause.GroupingSpecifications.Select(g => g is ExpressionGroupingSpecification e ? X(e.Expression) : throw Unsupported(g.GetType().Name))));
        if (spec.HavingClause != null) sql.Append(" HAVING ").Append(P(spec.HavingClause.SearchCondition));
        sql.Append(OrderBy(orderBy));
        sql.Append(Limit(spec.TopRowFilter));
        return sql.ToString();
    }

    static string ColumnName(ScalarExpression expression) => expression is ColumnReferenceExpression column ? column.MultiPartIdentifier?.Identifiers[^1].Value : null;

    // The WHERE clause of a single-table UPDATE or DELETE; with TOP it picks the first rows that pass.
    string RowFilter(string table, string where, TopRowFilter top)
    {
        string filter = where == null ? "" : " WHERE " + where;
        return top == null ? filter : $" WHERE rowid IN (SELECT rowid FROM {Quote(table)}{filter}{Limit(top)})";
    }

    string Limit(TopRowFilter top)
    {
        if (top == null) return "";
        if (top.Percent)
        {
            // Only TOP 100 PERCENT is accepted, and it becomes no limit at all; SQL Server accepts
            // any percentage.
            if (top.Expression is IntegerLiteral { Value: "100" }) return "";
            throw Unsupported("TOP PERCENT");
        }
        return " LIMIT " + X(top.Expression);
    }

    string Where(WhereClause where)
    {
        if (where.Cursor != null) throw Unsupported("WHERE CURRENT OF");
        return P(where.SearchCondition);
    }

    string OrderBy(OrderByClause orderBy)
    {
        if (orderBy == null) return "";
        return " ORDER BY " + string.Join(", ", orderBy.OrderByElements.Select(e => X(e.Expression) + (e.SortOrder == SortOrder.Descending ? " DESC" : "")));
    }

    string From(FromClause from) => string.Join(", ", from.TableReferences.Select(T));

    string T(TableReference table)
    {
        switch (table)
        {
            case NamedTableReference named:
                return Quote(MapTable(named.SchemaObject)) + (named.Alias != null ? " AS " + Quote(named.Alias.Value) : "");
            case QualifiedJoin join:
                {
                    string kind = join.QualifiedJoinType switch
                    {
                        QualifiedJoinType.Inner => "JOIN",
                        QualifiedJoinType.LeftOuter => "LEFT JOIN",
                        QualifiedJoinType.RightOuter => "RIGHT JOIN",
                        _ => "FULL JOIN",
                    };
                    return $"{T(join.FirstTableReference)} {kind} {T(join.SecondTableReference)} ON {P(join.SearchCondition)}";
                }
            case UnqualifiedJoin cross when cross.UnqualifiedJoinType == UnqualifiedJoinType.CrossJoin:
                return $"{T(cross.FirstTableReference)} CROSS JOIN {T(cross.SecondTableReference)}";
            case QueryDerivedTable derived:
                return "(" + Q(derived.QueryExpression, false) + ")" + (derived.Alias != null ? " AS " + Quote(derived.Alias.Value) : "");
            case JoinParenthesisTableReference parenthesis: return "(" + T(parenthesis.Join) + ")";
            default: throw Unsupported(table.GetType().Name);
        }
    }

    // ---- data changes -------------------------------------------------------------------

    /// <summary>Converts a value written to a column as SQL Server converts it on assignment.</summary>
    static string Write(SqlType type, string sql) =>
        type != null && (type.Kind is SqlKind.Bit or SqlKind.Guid || type.IsDate) ? $"tsql_convert('{type.Declaration()}', {sql}, 0)" : sql;

    static NamedTableReference Target(TableReference target) =>
        target as NamedTableReference ?? throw Unsupported("data changes on " + target.GetType().Name);

    public Sql Insert(InsertSpecification spec)
    {
        if (spec.TopRowFilter != null) throw Unsupported("INSERT TOP");
        string table = TableName(Target(spec.Target).SchemaObject);
        var columns = Catalog.Columns(engine.Db, table);
        if (columns.Count == 0) throw new SqlError(208, $"Invalid object name '{table}'.");
        var names = spec.Columns.Count > 0 ? spec.Columns.Select(c => c.MultiPartIdentifier.Identifiers[^1].Value).ToList() : columns.Where(c => !c.Identity).Select(c => c.Name).ToList();
        var types = names.Select(n => columns.FirstOrDefault(c => c.Name.Equals(n, StringComparison.OrdinalIgnoreCase))?.Type ?? throw new SqlError(207, $"Invalid column name '{n}'.")).ToList();
        string source;
        switch (spec.InsertSource)
        {
            case ValuesInsertSource values when values.IsDefaultValues: source = "DEFAULT VALUES"; break;
            case ValuesInsertSource values:
                source = "VALUES " + string.Join(", ", values.RowValues.Select(row =>
                {
                    // Any row whose value count differs from the column count raises error 110
                    // with the "fewer columns" text; SQL Server raises 109 instead when the
                    // statement lists more columns than values.
                    if (row.ColumnValues.Count != names.Count) throw new SqlError(110, "There are fewer columns in the INSERT statement than values specified in the VALUES clause.");
                    return "(" + string.Join(", ", row.ColumnValues.Select((v, i) => Write(types[i], X(v)))) + ")";
                }));
                break;
            case SelectInsertSource select:
                if (select.Select is QuerySpecification spec2 && !spec2.SelectElements.Any(e => e is not SelectScalarExpression))
                    source = Specification(spec2, spec2.SelectElements.Cast<SelectScalarExpression>().Select((e, i) => Write(i < types.Count ? types[i] : null, X(e.Expression))), spec2.OrderByClause);
                else source = Q(select.Select, false);
                break;
            default: throw Unsupported("INSERT ... EXEC");
        }
        var sql = Result($"INSERT INTO {Quote(table)} ({string.Join(", ", names.Select(Quote))}) {source}");
        var identity = columns.FirstOrDefault(c => c.Identity);
        if (identity != null)
        {
            sql.IdentityTable = table;
            sql.ExplicitIdentity = names.Any(n => n.Equals(identity.Name, StringComparison.OrdinalIgnoreCase));
        }
        return sql;
    }

    /// <summary>The target's real table and the name it goes by in the FROM clause, if it is there.</summary>
    static (string Table, string Alias) Resolve(string target, FromClause from)
    {
        IEnumerable<NamedTableReference> Named(TableReference t) => t switch
        {
            NamedTableReference n => new[] { n },
            JoinTableReference j => Named(j.FirstTableReference).Concat(Named(j.SecondTableReference)),
            JoinParenthesisTableReference p => Named(p.Join),
            _ => Array.Empty<NamedTableReference>(),
        };
        var all = from?.TableReferences.SelectMany(Named).ToList() ?? new List<NamedTableReference>();
        var byAlias = all.FirstOrDefault(n => n.Alias != null && n.Alias.Value.Equals(target, StringComparison.OrdinalIgnoreCase));
        if (byAlias != null) return (TableName(byAlias.SchemaObject), byAlias.Alias.Value);
        var byName = all.FirstOrDefault(n => TableName(n.SchemaObject).Equals(target, StringComparison.OrdinalIgnoreCase));
        if (byName != null) return (target, byName.Alias?.Value ?? target);
        return (target, null);
    }

    public Sql Update(UpdateSpecification spec)
    {
        var (table, alias) = Resolve(TableName(Target(spec.Target).SchemaObject), spec.FromClause);
        var columns = Catalog.Columns(engine.Db, table);
        var sets = new List<(string Column, ScalarExpression Value)>();
        foreach (var clause in spec.SetClauses)
        {
            if (clause is not AssignmentSetClause { Column: not null, Variable: null } assignment || assignment.AssignmentKind != AssignmentKind.Equals) throw Unsupported("this SET form in UPDATE");
            sets.Add((assignment.Column.MultiPartIdentifier.Identifiers[^1].Value, assignment.NewValue));
        }
        SqlType TypeOf(string column) => columns.FirstOrDefault(c => c.Name.Equals(column, StringComparison.OrdinalIgnoreCase))?.Type;
        string where = spec.WhereClause == null ? null : Where(spec.WhereClause);
        if (spec.FromClause == null)
        {
            string assignments = string.Join(", ", sets.Select(s => $"{Quote(s.Column)} = {Write(TypeOf(s.Column), X(s.Value))}"));
            return Result($"UPDATE {Quote(table)} SET {assignments}{RowFilter(table, where, spec.TopRowFilter)}");
        }
        string from = From(spec.FromClause);
        string condition = where ?? "1";
        if (alias != null)
        {
            string assignments = string.Join(", ", sets.Select(s => $"{Quote(s.Column)} = (SELECT {Write(TypeOf(s.Column), X(s.Value))} FROM {from} WHERE ({condition}) AND {Quote(alias)}.rowid = \"__target\".rowid LIMIT 1)"));
            return Result($"UPDATE {Quote(table)} AS \"__target\" SET {assignments} WHERE \"__target\".rowid IN (SELECT {Quote(alias)}.rowid FROM {from} WHERE {condition}{Limit(spec.TopRowFilter)})");
        }
        string correlated = string.Join(", ", sets.Select(s => $"{Quote(s.Column)} = (SELECT {Write(TypeOf(s.Column), X(s.Value))} FROM {from} WHERE {condition} LIMIT 1)"));
        return Result($"UPDATE {Quote(table)} SET {correlated} WHERE EXISTS (SELECT 1 FROM {from} WHERE {condition})");
    }

    public Sql Delete(DeleteSpecification spec)
    {
        var (table, alias) = Resolve(TableName(Target(spec.Target).SchemaObject), spec.FromClause);
        string where = spec.WhereClause == null ? null : Where(spec.WhereClause);
        if (spec.FromClause == null)
            return Result($"DELETE FROM {Quote(table)}{RowFilter(table, where, spec.TopRowFilter)}");
        string from = From(spec.FromClause);
        string condition = where ?? "1";
        if (alias != null)
            return Result($"DELETE FROM {Quote(table)} WHERE rowid IN (SELECT {Quote(alias)}.rowid FROM {from} WHERE {condition}{Limit(spec.TopRowFilter)})");
        return Result($"DELETE FROM {Quote(table)} WHERE EXISTS (SELECT 1 FROM {from} WHERE {condition})");
    }

    /// <summary>A column default as SQLite keeps it: a constant, or GETDATE().</summary>
    public string Default(ScalarExpression expression)
    {
        while (expression is ParenthesisExpression p) expression = p.Expression;
        if (expression is FunctionCall f && f.FunctionName.Value.Equals("getdate", StringComparison.OrdinalIgnoreCase)) return "(strftime('%Y-%m-%d %H:%M:%f', 'now', 'localtime'))";
        if (expression is FunctionCall g && g.FunctionName.Value.Equals("newid", StringComparison.OrdinalIgnoreCase)) return "(upper(substr(hex(randomblob(16)),1,8)||'-'||substr(hex(randomblob(16)),1,4)||'-4'||substr(hex(randomblob(16)),1,3)||'-8'||substr(hex(randomblob(16)),1,3)||'-'||substr(hex(randomblob(16)),1,12)))";
        var value = engine.Eval(expression, new Scope());
        return value switch
        {
            null => "NULL",
            string s => Literal(s),
            double d => d.ToString(System.Globalization.CultureInfo.InvariantCulture),
            _ => System.Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture),
        };
    }

    public string CheckCondition(BooleanExpression condition) => P(condition);
}
