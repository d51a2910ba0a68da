// The T-SQL interpreter of the SQL Server stand-in: control flow, variables, cursors, procedures and
// transactions run here; queries and data changes are translated to SQLite (Translator.cs).
using System.Text;
using Microsoft.Data.Sqlite;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn;

/// <summary>
/// Runs T-SQL batches and RPC calls as SQL Server would. Statements are parsed with ScriptDom, and
/// control flow, variables, cursors and transaction nesting are kept in C#. Each query, expression
/// and data change is run as a SQLite command on one file per database, and results go to the
/// client through a TokenWriter.
/// </summary>
public sealed class Variable
{
    public SqlType Type;
    public object Value;
}

public sealed class Scope
{
    public readonly Dictionary<string, Variable> Variables = new(StringComparer.OrdinalIgnoreCase);
    public SqlError CaughtError;
}

sealed class ReturnSignal : Exception { public object Value; public ReturnSignal(object value) { Value = value; } }
sealed class BreakSignal : Exception { }
sealed class ContinueSignal : Exception { }

public sealed partial class Engine : IDisposable
{
    readonly string folder;
    public string Database { get; private set; }
    public SqliteConnection Db { get; private set; }
    TokenWriter output;
    int depth;
    int tranCount;
    long transactionId;
    public long ScopeIdentity;
    public long RowCount;
    public int LastError;
    public int FetchStatus = -1;
    bool noCount, fmtOnly;
    readonly HashSet<string> identityInsert = new(StringComparer.OrdinalIgnoreCase);
    readonly Dictionary<string, Cursor> cursors = new(StringComparer.OrdinalIgnoreCase);
    (string Table, List<string> Columns) pendingBulk;

    sealed class Cursor
    {
        public SelectStatement Select;
        public List<object[]> Rows;
        public int Position = -1;
    }

    public Engine(string folder, string database)
    {
        this.folder = folder;
        Open(database);
    }

    void Open(string database)
    {
        Db?.Dispose();
        Database = database;
        Db = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = Path.Combine(folder, database + ".db"), Pooling = false, DefaultTimeout = 30 }.ToString());
        Db.Open();
        Functions.Register(Db, () => statementTime);
        Catalog.Ensure(Db);
    }

    public void Dispose() => Db?.Dispose();

    public int TranCount => tranCount;

    public byte[] TransactionDescriptor => BitConverter.GetBytes(tranCount > 0 ? transactionId : 0L);

    // ---- entry points -------------------------------------------------------------------

    public void ExecuteBatch(string sql, TokenWriter writer)
    {
        output = writer;
        depth = 0;
        try { RunText(sql, new Scope()); }
        catch (SqlError error) { if (xactAbort) Rollback(); Fail(error); }
        catch (ReturnSignal) { }
        output.Done(TokenWriter.DoneToken, LastErrorFlag(), 0, 0);
    }

    ushort lastStatus;
    ushort LastErrorFlag() { var status = lastStatus; lastStatus = 0; return status; }

    void Fail(SqlError error)
    {
        LastError = error.Number;
        // Every error goes out here with state 1 and severity 16. SQL Server sends each error's
        // own severity and state, such as the ones given to RAISERROR.
        output.Error(error.Number, 1, 16, error.Message);
        lastStatus = TokenWriter.DoneError;
    }

    public void ExecuteRpc(string procedure, List<RpcParameter> parameters, TokenWriter writer)
    {
        output = writer;
        depth = 1;
        int status = 0;
        try
        {
            if (procedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
            {
                var arguments = parameters.Select(p => (p.Name, (object)p.Value)).ToList();
                ExecuteSql(arguments);
            }
            else
                status = RunProcedure(procedure, parameters.Select(p => (p.Name, p.Value)).ToList(), null);
        }
        catch (SqlError error) { if (xactAbort) Rollback(); Fail(error); status = -6; }
        output.ReturnStatus(status);
        output.Done(TokenWriter.DoneProcToken, LastErrorFlag(), 0xE0, 0);
    }

    (Scope Scope, List<string> Declared) ExecuteSql(List<(string Name, object Value)> arguments)
    {
        if (arguments.Count == 0) throw new SqlError(201, "Procedure or function 'sp_executesql' expects parameter '@statement', which was not supplied.");
        string statement = Values.ToText(arguments[0].Value);
        var scope = new Scope();
        var declared = new List<string>();
        if (arguments.Count > 1 && arguments[1].Value != null)
        {
            string declarations = Values.ToText(arguments[1].Value);
            if (declarations.Trim() != "")
            {
                declarations = System.Text.RegularExpressions.Regex.Replace(declarations, @"\s+OUT(PUT)?\b", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
                foreach (var declaration in Parse("DECLARE " + declarations).OfType<DeclareVariableStatement>().SelectMany(d => d.Declarations))
                {
                    scope.Variables[declaration.VariableName.Value] = new Variable { Type = SqlType.FromReference(declaration.DataType) };
                    declared.Add(declaration.VariableName.Value);
                }
            }
            for (int i = 2; i < arguments.Count; i++)
            {
                string name = string.IsNullOrEmpty(arguments[i].Name) ? declared[i - 2] : arguments[i].Name;
                if (!scope.Variables.TryGetValue(name, out var variable)) throw new SqlError(8145, $"{name} is not a parameter for procedure sp_executesql.");
                variable.Value = Values.ConvertTo(variable.Type, arguments[i].Value);
            }
        }
        RunText(statement, scope);
        return (scope, declared);
    }

    // ---- parsing and statements ---------------------------------------------------------

    public static List<TSqlStatement> Parse(string sql)
    {
        var fragment = new TSql160Parser(true).Parse(new StringReader(sql), out IList<ParseError> errors);
        if (errors.Count > 0)
        {
            var error = errors[0];
            throw new SqlError(102, $"Incorrect syntax near line {error.Line}: {error.Message}");
        }
        return ((TSqlScript)fragment).Batches.SelectMany(b => b.Statements).ToList();
    }

    public void RunText(string sql, Scope scope)
    {
        foreach (var statement in Parse(sql)) Run(statement, scope, sql);
    }

    void RunList(StatementList list, Scope scope, string source)
    {
        if (list == null) return;
        foreach (var statement in list.Statements) Run(statement, scope, source);
    }

    /// <summary>GETDATE()'s value: as in SQL Server, one value for all rows of a statement.</summary>
    DateTime statementTime;

    /// <summary>Runs one statement; an error that ends only the statement is reported and the batch goes on.</summary>
    void Run(TSqlStatement statement, Scope scope, string source)
    {
        statementTime = DateTime.Now;
        try { Execute(statement, scope, source); }
        catch (SqlError error) when (error.StatementOnly && !inTry && !xactAbort)
        {
            Fail(error);
            output.Done(depth > 0 ? TokenWriter.DoneInProcToken : TokenWriter.DoneToken, TokenWriter.DoneMore | TokenWriter.DoneError, 0, 0);
            lastStatus = 0;
        }
        catch (SqliteException ex)
        {
            var error = Translate(ex);
            if (error.StatementOnly && !inTry && !xactAbort)
            {
                Fail(error);
                output.Done(depth > 0 ? TokenWriter.DoneInProcToken : TokenWriter.DoneToken, TokenWriter.DoneMore | TokenWriter.DoneError, 0, 0);
                lastStatus = 0;
            }
            else throw error;
        }
    }

    bool inTry;
    /// <summary>SET XACT_ABORT ON: any error ends the batch and rolls back the open transaction.</summary>
    bool xactAbort;

    static SqlError Translate(SqliteException ex)
    {
        string message = ex.Message;
        int colon = message.IndexOf("SQLite Error", StringComparison.Ordinal);
        if (colon >= 0) message = message.Substring(message.IndexOf(':', colon) + 1).Trim().TrimEnd('.').Trim('\'');
        if (message.StartsWith("no such table: ")) return new SqlError(208, $"Invalid object name '{message.Substring(15).Replace("main.", "")}'.");
        if (message.StartsWith("no such column: ")) return new SqlError(207, $"Invalid column name '{message.Substring(16)}'.");
        // Every SQLite unique failure, whether from a unique index or a primary key, becomes error
        // 2627 with one message. SQL Server raises 2601 for a unique index, and for a primary key
        // it names the PRIMARY KEY constraint.
        if (message.StartsWith("UNIQUE constraint failed")) return new SqlError(2627, "Violation of UNIQUE KEY constraint. Cannot insert duplicate key. " + message, true);
        if (message.StartsWith("NOT NULL constraint failed: ")) return new SqlError(515, $"Cannot insert the value NULL into column '{message.Substring(28)}'; column does not allow nulls. INSERT fails.", true);
        if (message.StartsWith("FOREIGN KEY constraint failed")) return new SqlError(547, "The statement conflicted with a FOREIGN KEY constraint.", true);
        if (message.StartsWith("CHECK constraint failed")) return new SqlError(547, "The statement conflicted with a CHECK constraint. " + message, true);
        if (ex.InnerException is SqlError inner) return inner;
        return new SqlError(50000, message);
    }

    void Execute(TSqlStatement statement, Scope scope, string source)
    {
        switch (statement)
        {
            case SelectStatement select: Select(select, scope); break;
            case InsertStatement insert: DataChange(Translator.For(this, scope).Insert(insert.InsertSpecification), scope, 0xC3, TargetName(insert.InsertSpecification.Target)); break;
            case UpdateStatement update: DataChange(Translator.For(this, scope).Update(update.UpdateSpecification), scope, 0xC5, TargetName(update.UpdateSpecification.Target)); break;
            case DeleteStatement delete: DataChange(Translator.For(this, scope).Delete(delete.DeleteSpecification), scope, 0xC4, TargetName(delete.DeleteSpecification.Target)); break;
            case DeclareVariableStatement declare:
                foreach (var element in declare.Declarations)
                {
                    var type = SqlType.FromReference(element.DataType);
                    // A DECLARE with no initial value that is run again, as inside a loop, resets
                    // the variable to null here. A name declared twice in one batch is overwritten
                    // here. SQL Server keeps the variable's value in the first case and rejects
                    // the second.
                    scope.Variables[element.VariableName.Value] = new Variable { Type = type, Value = element.Value == null ? null : Values.ConvertTo(type, Eval(element.Value, scope)) };
                }
                break;
            case SetVariableStatement set: SetVariable(set, scope); break;
            case IfStatement ifStatement:
                if (Test(ifStatement.Predicate, scope)) Run(ifStatement.ThenStatement, scope, source);
                else if (ifStatement.ElseStatement != null) Run(ifStatement.ElseStatement, scope, source);
                break;
            case WhileStatement loop:
                while (Test(loop.Predicate, scope))
                {
                    try { Run(loop.Statement, scope, source); }
                    catch (BreakSignal) { break; }
                    catch (ContinueSignal) { }
                }
                break;
            case BeginEndBlockStatement block: RunList(block.StatementList, scope, source); break;
            case BreakStatement: throw new BreakSignal();
            case ContinueStatement: throw new ContinueSignal();
            case ReturnStatement ret: throw new ReturnSignal(ret.Expression == null ? 0L : Eval(ret.Expression, scope));
            case PrintStatement print: output.Info(Values.ToText(Eval(print.Expression, scope)) ?? ""); break;
            case TryCatchStatement tryCatch: TryCatch(tryCatch, scope, source); break;
            case RaiseErrorStatement raise: RaiseError(raise, scope); break;
            case ThrowStatement thrown:
                if (thrown.ErrorNumber == null) throw scope.CaughtError ?? new SqlError(10704, "To rethrow an error, a THROW statement must be used inside a CATCH block.");
                throw new SqlError((int)Values.ToLong(Eval(thrown.ErrorNumber, scope)), Values.ToText(Eval(thrown.Message, scope)));
            case ExecuteStatement exec: Exec(exec.ExecuteSpecification, scope); break;
            case DeclareCursorStatement cursor: cursors[cursor.Name.Value] = new Cursor { Select = cursor.CursorDefinition.Select }; break;
            case OpenCursorStatement open: OpenCursor(CursorOf(open.Cursor), scope); break;
            case FetchCursorStatement fetch: Fetch(fetch, scope); break;
            // CLOSE on a cursor that is declared but not open passes silently here. SQL Server
            // raises error 16917.
            case CloseCursorStatement close: CursorOf(close.Cursor).Rows = null; break;
            case DeallocateCursorStatement deallocate: CursorOf(deallocate.Cursor); cursors.Remove(deallocate.Cursor.Name.Value); break;
            case BeginTransactionStatement: BeginTransaction(); break;
            case CommitTransactionStatement:
                if (tranCount == 0) throw new SqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.", true);
                Commit();
                break;
            case RollbackTransactionStatement:
                if (tranCount == 0) throw new SqlError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.", true);
                // ROLLBACK naming a savepoint still rolls back the whole transaction here. SQL
                // Server rolls back only to that savepoint.
                Rollback();
                break;
            case PredicateSetStatement predicate:
                if (predicate.Options.HasFlag(SetOptions.NoCount)) noCount = predicate.IsOn;
                if (predicate.Options.HasFlag(SetOptions.FmtOnly)) fmtOnly = predicate.IsOn;
                if (predicate.Options.HasFlag(SetOptions.XactAbort)) xactAbort = predicate.IsOn;
                break;
            case SetIdentityInsertStatement identity:
                if (identity.IsOn) identityInsert.Add(Translator.TableName(identity.Table)); else identityInsert.Remove(Translator.TableName(identity.Table));
                break;
            // SET TRANSACTION ISOLATION LEVEL and the other SET commands in this case are accepted
            // and have no effect. SQL Server applies them.
            case SetCommandStatement: case SetTransactionIsolationLevelStatement: break;
            case InsertBulkStatement bulk:
                pendingBulk = (Translator.TableName(bulk.To), bulk.ColumnDefinitions.Select(c => c.Column.ColumnIdentifier.Value).ToList());
                output.Done(TokenWriter.DoneToken, TokenWriter.DoneMore, 0xF0, 0);
                break;
            case TruncateTableStatement truncate:
                {
                    string table = Translator.TableName(truncate.TableName);
                    Catalog.RequireTable(Db, table);
                    NonQuery($"DELETE FROM {Translator.Quote(table)}");
                    if (Scalar("SELECT count(*) FROM sqlite_master WHERE name = 'sqlite_sequence'") is long n && n > 0) NonQuery("DELETE FROM sqlite_sequence WHERE name = @t COLLATE NOCASE", ("@t", table));
                }
                break;
            case UseStatement use:
                Open(use.DatabaseName.Value);
                output.EnvChange(1, Database, Database);
                break;
            default:
                if (Catalog.Handles(statement)) { new Catalog(this, scope).Execute(statement, source); break; }
                throw new SqlError(40000, $"The SQL Server stand-in does not support {statement.GetType().Name}.");
        }
    }

    static string TargetName(TableReference target) => target is NamedTableReference named ? Translator.TableName(named.SchemaObject) : null;

    // ---- queries ------------------------------------------------------------------------

    public sealed class QueryResult
    {
        public List<ResultColumn> Columns = new();
        public List<object[]> Rows = new();
    }

    public SqliteCommand Command(string sql, IEnumerable<(string Name, object Value)> parameters)
    {
        var command = Db.CreateCommand();
        command.CommandText = sql;
        foreach (var (name, value) in parameters)
            command.Parameters.AddWithValue(name, value switch { null => DBNull.Value, decimal m => (double)m, bool b => b ? 1L : 0L, _ => value });
        return command;
    }

    public QueryResult Query(Translator.Sql sql)
    {
        using var command = Command(sql.Text, sql.Parameters);
        using var reader = command.ExecuteReader();
        var result = new QueryResult();
        var declared = new SqlType[reader.FieldCount];
        for (int i = 0; i < reader.FieldCount; i++)
        {
            try { declared[i] = SqlType.FromDeclared(reader.GetDataTypeName(i)); } catch (Exception) { }
        }
        while (reader.Read())
        {
            var row = new object[reader.FieldCount];
            for (int i = 0; i < row.Length; i++) row[i] = reader.IsDBNull(i) ? null : reader.GetValue(i);
            result.Rows.Add(row);
        }
        for (int i = 0; i < reader.FieldCount; i++)
        {
            var type = (i < sql.Hints.Count ? sql.Hints[i] : null) ?? declared[i];
            if (type == null || type.Kind is SqlKind.Int or SqlKind.BigInt or SqlKind.Float or SqlKind.Real && (i >= sql.Hints.Count || sql.Hints[i] == null) && declared[i] == null)
                type = InferColumn(result.Rows, i);
            if (type.Kind == SqlKind.Int && result.Rows.Any(r => r[i] is long l && (l > int.MaxValue || l < int.MinValue))) type = new SqlType(SqlKind.BigInt);
            var column = new ResultColumn(reader.GetName(i), type);
            if (column.Wire == WireType.Decimal && declared[i] != null && (i >= sql.Hints.Count || sql.Hints[i] == null))
                column.Scale = (byte)Math.Min(10, result.Rows.Select(r => r[i] == null ? 0 : (int)((decimal.GetBits(Values.ToDecimal(r[i]))[3] >> 16) & 0xFF)).DefaultIfEmpty(0).Max());
            if (column.Wire == WireType.NVarChar && result.Rows.Any(r => r[i] != null && (Values.ToText(r[i])?.Length ?? 0) > 4000)) column.MaxChars = -1;
            result.Columns.Add(column);
        }
        return result;
    }

    static SqlType InferColumn(List<object[]> rows, int index)
    {
        var values = rows.Select(r => r[index]).Where(v => v != null).ToList();
        if (values.Count == 0) return new SqlType(SqlKind.NVarChar) { Length = 4000 };
        if (values.All(v => v is long)) return new SqlType(values.All(v => (long)v is >= int.MinValue and <= int.MaxValue) ? SqlKind.Int : SqlKind.BigInt);
        if (values.All(v => v is long or double)) return new SqlType(SqlKind.Float);
        if (values.All(v => v is byte[])) return new SqlType(SqlKind.VarBinary);
        if (values.All(v => v is string s && Values.IsDateText(s))) return new SqlType(SqlKind.DateTime);
        return new SqlType(SqlKind.NVarChar) { Length = 4000 };
    }

    void Emit(QueryResult result)
    {
        output.ColMetadata(result.Columns);
        if (!fmtOnly) foreach (var row in result.Rows) output.Row(result.Columns, row);
        long count = fmtOnly ? 0 : result.Rows.Count;
        output.Done(depth > 0 ? TokenWriter.DoneInProcToken : TokenWriter.DoneToken, (ushort)(TokenWriter.DoneMore | (noCount ? 0 : TokenWriter.DoneCount)), 0xC1, count);
    }

    void Select(SelectStatement select, Scope scope)
    {
        var translator = Translator.For(this, scope);
        if (select.Into != null)
        {
            string table = Translator.TableName(select.Into);
            var sql = translator.Query(select.QueryExpression);
            NonQuery($"CREATE {(table.StartsWith('#') ? "TEMP " : "")}TABLE {Translator.Quote(table)} AS {sql.Text}", sql.Parameters);
            RowCount = (long)Scalar($"SELECT count(*) FROM {Translator.Quote(table)}");
            Done(0xC1, RowCount);
            return;
        }
        var spec = select.QueryExpression as QuerySpecification;
        if (spec != null && spec.SelectElements.Any(e => e is SelectSetVariable))
        {
            var sql = translator.AssignmentQuery(spec, select.QueryExpression.OrderByClause);
            var result = Query(sql);
            var targets = spec.SelectElements.Cast<SelectSetVariable>().ToList();
            foreach (var row in result.Rows)
                for (int i = 0; i < targets.Count; i++) Assign(scope, targets[i].Variable.Name, targets[i].AssignmentKind, row[i]);
            RowCount = result.Rows.Count;
            return;
        }
        var query = Query(translator.Query(select.QueryExpression, top: true));
        RowCount = query.Rows.Count;
        Emit(query);
    }

    void DataChange(Translator.Sql sql, Scope scope, ushort command, string table)
    {
        if (fmtOnly) return;
        // Any INSERT, UPDATE or DELETE on a table that has a trigger fails with error 40001. SQL
        // Server would run the trigger.
        if (table != null && Catalog.HasTriggers(Db, table)) throw new SqlError(40001, $"The SQL Server stand-in does not run triggers, and table '{table}' has one.");
        if (sql.IdentityTable != null && !identityInsert.Contains(sql.IdentityTable) && sql.ExplicitIdentity)
            throw new SqlError(544, $"Cannot insert explicit value for identity column in table '{sql.IdentityTable}' when IDENTITY_INSERT is set to OFF.", true);
        using var cmd = Command(sql.Text, sql.Parameters);
        RowCount = cmd.ExecuteNonQuery();
        if (sql.IdentityTable != null && RowCount > 0) ScopeIdentity = (long)Scalar("SELECT last_insert_rowid()");
        LastError = 0;
        Done(command, RowCount);
    }

    void Done(ushort command, long count) =>
        output.Done(depth > 0 ? TokenWriter.DoneInProcToken : TokenWriter.DoneToken, (ushort)(TokenWriter.DoneMore | (noCount ? 0 : TokenWriter.DoneCount)), command, count);

    public int NonQuery(string sql, params (string, object)[] parameters)
    {
        using var command = Command(sql, parameters);
        return command.ExecuteNonQuery();
    }

    public int NonQuery(string sql, IEnumerable<(string, object)> parameters)
    {
        using var command = Command(sql, parameters);
        return command.ExecuteNonQuery();
    }

    public object Scalar(string sql, params (string, object)[] parameters)
    {
        using var command = Command(sql, parameters);
        var value = command.ExecuteScalar();
        return value is DBNull ? null : value;
    }

    public object Eval(ScalarExpression expression, Scope scope)
    {
        var sql = Translator.For(this, scope).Expression(expression);
        using var command = Command("SELECT " + sql.Text, sql.Parameters);
        var value = command.ExecuteScalar();
        return value is DBNull ? null : value;
    }

    bool Test(BooleanExpression predicate, Scope scope)
    {
        var sql = Translator.For(this, scope).Predicate(predicate);
        using var command = Command($"SELECT CASE WHEN {sql.Text} THEN 1 ELSE 0 END", sql.Parameters);
        return (long)command.ExecuteScalar() == 1;
    }

    // ---- variables ----------------------------------------------------------------------

    public static Variable Lookup(Scope scope, string name) =>
        scope.Variables.TryGetValue(name, out var variable) ? variable : throw new SqlError(137, $"Must declare the scalar variable \"{name}\".");

    void Assign(Scope scope, string name, AssignmentKind kind, object value)
    {
        var variable = Lookup(scope, name);
        if (kind != AssignmentKind.Equals)
        {
            var current = variable.Value;
            // Compound assignments are computed in double and converted back to the variable's
            // type. %=, &=, |= and ^= are rejected. SQL Server keeps the operands' own types, as
            // in integer division, and supports those operators.
            value = kind switch
            {
                AssignmentKind.AddEquals => current == null || value == null ? null : current is string || value is string ? Values.ToText(current) + Values.ToText(value) : (object)(Values.ToDouble(current) + Values.ToDouble(value)),
                AssignmentKind.SubtractEquals => current == null || value == null ? null : Values.ToDouble(current) - Values.ToDouble(value),
                AssignmentKind.MultiplyEquals => current == null || value == null ? null : Values.ToDouble(current) * Values.ToDouble(value),
                AssignmentKind.DivideEquals => current == null || value == null ? null : Values.ToDouble(current) / Values.ToDouble(value),
                _ => throw new SqlError(40000, $"The SQL Server stand-in does not support the assignment {kind}."),
            };
        }
        variable.Value = Values.ConvertTo(variable.Type, value);
    }

    void SetVariable(SetVariableStatement set, Scope scope)
    {
        if (set.CursorDefinition != null) throw new SqlError(40000, "The SQL Server stand-in does not support cursor variables.");
        Assign(scope, set.Variable.Name, set.AssignmentKind, Eval(set.Expression, scope));
    }

    // ---- cursors ------------------------------------------------------------------------

    Cursor CursorOf(CursorId id)
    {
        if (id.Name.ValueExpression != null) throw new SqlError(40000, "The SQL Server stand-in does not support cursor variables.");
        return cursors.TryGetValue(id.Name.Identifier.Value, out var cursor) ? cursor : throw new SqlError(16916, $"A cursor with the name '{id.Name.Identifier.Value}' does not exist.");
    }

    void OpenCursor(Cursor cursor, Scope scope)
    {
        if (cursor.Rows != null) throw new SqlError(16905, "The cursor is already open.");
        cursor.Rows = Query(Translator.For(this, scope).Query(cursor.Select.QueryExpression, top: true)).Rows;
        cursor.Position = -1;
    }

    void Fetch(FetchCursorStatement fetch, Scope scope)
    {
        var cursor = CursorOf(fetch.Cursor);
        if (cursor.Rows == null) throw new SqlError(16917, "Cursor is not open.");
        var orientation = fetch.FetchType?.Orientation ?? FetchOrientation.Next;
        int position = orientation switch
        {
            FetchOrientation.First => 0,
            FetchOrientation.Last => cursor.Rows.Count - 1,
            FetchOrientation.Prior => cursor.Position - 1,
            FetchOrientation.None or FetchOrientation.Next => cursor.Position + 1,
            _ => throw new SqlError(40000, $"The SQL Server stand-in does not support FETCH {orientation}."),
        };
        if (position < 0 || position >= cursor.Rows.Count)
        {
            cursor.Position = position < 0 ? -1 : cursor.Rows.Count;
            FetchStatus = -1;
            return;
        }
        cursor.Position = position;
        FetchStatus = 0;
        var row = cursor.Rows[position];
        for (int i = 0; i < fetch.IntoVariables.Count; i++) Assign(scope, fetch.IntoVariables[i].Name, AssignmentKind.Equals, row[i]);
    }

    // ---- errors -------------------------------------------------------------------------

    void TryCatch(TryCatchStatement tryCatch, Scope scope, string source)
    {
        bool outer = inTry;
        inTry = true;
        try { RunList(tryCatch.TryStatements, scope, source); }
        catch (SqlError error)
        {
            inTry = outer;
            var previous = scope.CaughtError;
            scope.CaughtError = error;
            try { RunList(tryCatch.CatchStatements, scope, source); }
            finally { scope.CaughtError = previous; }
        }
        catch (SqliteException ex)
        {
            inTry = outer;
            var previous = scope.CaughtError;
            scope.CaughtError = Translate(ex);
            try { RunList(tryCatch.CatchStatements, scope, source); }
            finally { scope.CaughtError = previous; }
        }
        finally { inTry = outer; }
    }

    void RaiseError(RaiseErrorStatement raise, Scope scope)
    {
        var first = Eval(raise.FirstParameter, scope);
        string message = Values.ToText(first);
        var arguments = raise.OptionalParameters.Select(p => Eval(p, scope)).ToList();
        int argument = 0;
        // Flags, width and precision in a format specifier are matched but dropped, and each
        // specifier takes the next argument as plain text. SQL Server applies them; for example,
        // %5d pads the number to five characters.
        message = System.Text.RegularExpressions.Regex.Replace(message, @"%[-+ 0#]*\d*(?:\.\d+)?[dsiuoxX]", _ => argument < arguments.Count ? Values.ToText(arguments[argument++]) : "(null)");
        long severity = Values.ToLong(Eval(raise.SecondParameter, scope));
        if (severity <= 10) { output.Info(message); return; }
        // When RAISERROR is given a message number, the message text here is just that number. SQL
        // Server looks the number up in sys.messages.
        throw new SqlError(first is long number ? (int)number : 50000, message, true);
    }

    // ---- EXEC and procedures ------------------------------------------------------------

    void Exec(ExecuteSpecification spec, Scope scope)
    {
        switch (spec.ExecutableEntity)
        {
            case ExecutableStringList strings:
                {
                    var text = new StringBuilder();
                    foreach (var part in strings.Strings) text.Append(Values.ToText(Eval(part, scope)));
                    int saved = depth;
                    try { RunText(text.ToString(), new Scope()); }
                    catch (ReturnSignal) { }
                    finally { depth = saved; }
                    break;
                }
            case ExecutableProcedureReference procedure:
                {
                    if (procedure.ProcedureReference.ProcedureVariable != null) throw new SqlError(40000, "The SQL Server stand-in does not support EXEC @procedure.");
                    string name = procedure.ProcedureReference.ProcedureReference.Name.BaseIdentifier.Value;
                    var arguments = new List<(string Name, object Value)>();
                    var outputs = new List<(string Parameter, string Variable)>();
                    foreach (var parameter in procedure.Parameters)
                    {
                        string parameterName = parameter.Variable?.Name;
                        arguments.Add((parameterName, parameter.ParameterValue is DefaultLiteral ? DefaultMarker : Eval(parameter.ParameterValue, scope)));
                        if (parameter.IsOutput && parameter.ParameterValue is VariableReference target) outputs.Add((parameterName ?? "#" + (arguments.Count - 1), target.Name));
                    }
                    if (name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
                    {
                        depth++;
                        try
                        {
                            var (inner, declared) = ExecuteSql(arguments);
                            foreach (var (parameter, variable) in outputs)
                            {
                                string declaredName = parameter.StartsWith('#') ? declared[int.Parse(parameter.Substring(1)) - 2] : parameter;
                                Assign(scope, variable, AssignmentKind.Equals, inner.Variables[declaredName].Value);
                            }
                        }
                        finally { depth--; }
                        break;
                    }
                    var results = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                    int status = RunProcedure(name, arguments, results);
                    foreach (var (parameter, variable) in outputs)
                        if (results.TryGetValue(parameter, out var value)) Assign(scope, variable, AssignmentKind.Equals, value);
                    if (spec.Variable != null) Assign(scope, spec.Variable.Name, AssignmentKind.Equals, (long)status);
                    break;
                }
            default: throw new SqlError(40000, "The SQL Server stand-in does not support this EXEC form.");
        }
    }

    static readonly object DefaultMarker = new();

    int RunProcedure(string name, List<(string Name, object Value)> arguments, Dictionary<string, object> outputs)
    {
        if (name.StartsWith("sp_tablecollations", StringComparison.OrdinalIgnoreCase)) { TableCollations(Values.ToText(arguments[0].Value)); return 0; }
        string definition = Catalog.ProcedureDefinition(Db, name) ?? throw new SqlError(2812, $"Could not find stored procedure '{name}'.");
        var statement = Parse(definition).Single();
        var (parameters, body) = statement switch
        {
            CreateProcedureStatement create => (create.Parameters, create.StatementList),
            AlterProcedureStatement alter => (alter.Parameters, alter.StatementList),
            CreateOrAlterProcedureStatement both => (both.Parameters, both.StatementList),
            _ => throw new SqlError(2812, $"Could not find stored procedure '{name}'."),
        };
        var scope = new Scope();
        for (int i = 0; i < parameters.Count; i++)
        {
            var parameter = parameters[i];
            string parameterName = parameter.VariableName.Value;
            var type = SqlType.FromReference(parameter.DataType);
            int position = arguments.FindIndex(a => string.Equals(a.Name, parameterName, StringComparison.OrdinalIgnoreCase));
            if (position < 0 && i < arguments.Count && string.IsNullOrEmpty(arguments[i].Name)) position = i;
            object value;
            if (position >= 0 && arguments[position].Value != DefaultMarker) value = arguments[position].Value;
            else if (parameter.Value != null) value = Eval(parameter.Value, new Scope());
            else if (parameter.Modifier == ParameterModifier.Output) value = null;
            else throw new SqlError(201, $"Procedure or function '{name}' expects parameter '{parameterName}', which was not supplied.");
            scope.Variables[parameterName] = new Variable { Type = type, Value = Values.ConvertTo(type, value) };
        }
        int status = 0;
        depth++;
        try { RunList(body, scope, definition); }
        catch (ReturnSignal signal) { status = signal.Value == null ? 0 : (int)Values.ToLong(signal.Value); }
        finally { depth--; }
        if (outputs != null)
            for (int i = 0; i < parameters.Count; i++)
            {
                if (parameters[i].Modifier != ParameterModifier.Output) continue;
                var value = scope.Variables[parameters[i].VariableName.Value].Value;
                outputs[parameters[i].VariableName.Value] = value;
                outputs["#" + i] = value;
            }
        if (depth > 0 || outputs != null) output.Done(TokenWriter.DoneProcToken, TokenWriter.DoneMore, 0xE0, 0);
        return status;
    }

    void TableCollations(string table)
    {
        var columns = Catalog.Columns(Db, Functions.ObjectName(table));
        var result = new QueryResult();
        result.Columns.Add(new ResultColumn("colid", new SqlType(SqlKind.Int)));
        result.Columns.Add(new ResultColumn("name", new SqlType(SqlKind.NVarChar) { Length = 128 }));
        result.Columns.Add(new ResultColumn("tds_collation_100", new SqlType(SqlKind.VarBinary)));
        result.Columns.Add(new ResultColumn("collation_name", new SqlType(SqlKind.NVarChar) { Length = 128 }));
        for (int i = 0; i < columns.Count; i++)
            result.Rows.Add(new object[] { (long)(i + 1), columns[i].Name, columns[i].Type.IsText ? new byte[] { 0x09, 0x04, 0xD0, 0x00, 0x34 } : null, columns[i].Type.IsText ? "SQL_Latin1_General_CP1_CI_AS" : null });
        bool saved = fmtOnly;
        fmtOnly = false;
        Emit(result);
        fmtOnly = saved;
    }

    // ---- transactions and bulk load -----------------------------------------------------

    /// <summary>What a pooled connection's reset request asks for: no open transaction, default options.</summary>
    public void Reset()
    {
        if (tranCount > 0) Rollback();
        noCount = fmtOnly = xactAbort = false;
        identityInsert.Clear();
        // Temporary tables stay on the SQLite connection after this reset. SQL Server's connection
        // reset drops the temporary tables the session created.
        cursors.Clear();
    }

    public void BeginTransaction()
    {
        if (tranCount == 0) { NonQuery("BEGIN"); transactionId = DateTime.UtcNow.Ticks; }
        tranCount++;
    }

    public void Commit()
    {
        if (tranCount == 0) return;
        if (--tranCount == 0) NonQuery("COMMIT");
    }

    public void Rollback()
    {
        if (tranCount == 0) return;
        tranCount = 0;
        NonQuery("ROLLBACK");
    }

    public void BulkLoad(byte[] message, TokenWriter writer)
    {
        output = writer;
        var (table, _) = pendingBulk;
        if (table == null) throw new SqlError(4804, "While reading current row from host, a premature end-of-message was encountered.");
        var reader = new TdsReader(message, 0);
        var names = new List<string>();
        var types = new List<SqlType>();
        long count = 0;
        var targets = Catalog.Columns(Db, table).ToDictionary(c => c.Name, StringComparer.OrdinalIgnoreCase);
        SqliteCommand insert = null;
        try
        {
            while (!reader.End)
            {
                byte token = reader.Byte();
                if (token == 0x81)
                {
                    int columns = reader.UInt16();
                    for (int i = 0; i < columns; i++)
                    {
                        reader.Int32(); reader.UInt16();
                        types.Add(reader.TypeInfo(true));
                        names.Add(reader.BVarChar());
                    }
                    insert = Db.CreateCommand();
                    insert.CommandText = $"INSERT INTO {Translator.Quote(table)} ({string.Join(", ", names.Select(Translator.Quote))}) VALUES ({string.Join(", ", names.Select((_, i) => "@p" + i))})";
                }
                else if (token == 0xD1)
                {
                    insert.Parameters.Clear();
                    for (int i = 0; i < names.Count; i++)
                    {
                        var value = reader.Value(types[i]);
                        if (targets.TryGetValue(names[i], out var target)) value = Values.ConvertTo(target.Type, value);
                        insert.Parameters.AddWithValue("@p" + i, value switch { null => DBNull.Value, decimal m => (double)m, _ => value });
                    }
                    count += insert.ExecuteNonQuery();
                }
                else if (token == 0xFD) break;
                else throw new SqlError(4804, $"Unexpected token 0x{token:X2} in bulk load.");
            }
        }
        catch (SqliteException ex) { Fail(Translate(ex)); }
        catch (SqlError error) { Fail(error); }
        finally { insert?.Dispose(); pendingBulk = default; }
        output.Done(TokenWriter.DoneToken, (ushort)(TokenWriter.DoneCount | LastErrorFlag()), 0xF0, count);
    }
}
