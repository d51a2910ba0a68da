// The catalog of the SQL Server stand-in: tables, columns, constraints, indexes, procedures, views,
// triggers and functions, kept in the __objects, __columns and __indexes tables of each database
// file, with INFORMATION_SCHEMA and sys views over them. Table changes rebuild the SQLite table.
using System.Text;
using Microsoft.Data.Sqlite;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn;

public sealed class ColumnInfo
{
    public string Name;
    public SqlType Type;
    public bool Identity;
}

public sealed class Catalog
{
    // The type of a __columns row read with type_name, max_length, precision and scale in columns 1 to 4.
    static SqlType ColumnType(SqliteDataReader reader)
    {
        var type = SqlType.FromName(reader.GetString(1));
        if (!reader.IsDBNull(2)) type.Length = reader.GetInt32(2);
        if (type.Kind == SqlKind.Decimal) { type.Precision = (byte)reader.GetInt32(3); type.Scale = (byte)reader.GetInt32(4); }
        return type;
    }

    readonly Engine engine;
    readonly Scope scope;
    SqliteConnection Db => engine.Db;

    public Catalog(Engine engine, Scope scope) { this.engine = engine; this.scope = scope; }

    static string Q(string name) => Translator.Quote(name);

    public static void Ensure(SqliteConnection db)
    {
        string name = Path.GetFileNameWithoutExtension(db.DataSource).Replace("'", "''");
        // Every object is reported under schema dbo with schema_id 1, and is_ms_shipped is 0 for
        // all, whereas SQL Server reports the schema each object actually belongs to.
        var command = new { CommandText = $@"
PRAGMA journal_mode = WAL;
CREATE TABLE IF NOT EXISTS __objects (object_id INTEGER PRIMARY KEY AUTOINCREMENT, name NVARCHAR(128) COLLATE CI, type NVARCHAR(2), parent_object_id INT, definition NVARCHAR, create_date DATETIME, modify_date DATETIME);
CREATE TABLE IF NOT EXISTS __columns (object_id INT, column_id INT, name NVARCHAR(128) COLLATE CI, type_name NVARCHAR(128), max_length INT, precision INT, scale INT, is_nullable BIT, is_identity BIT, seed BIGINT, increment BIGINT, default_text NVARCHAR, ddl NVARCHAR);
CREATE TABLE IF NOT EXISTS __indexes (object_id INT, index_id INT, name NVARCHAR(128) COLLATE CI, type_desc NVARCHAR(60), is_unique BIT, is_primary_key BIT, is_unique_constraint BIT, ddl NVARCHAR);
CREATE VIEW IF NOT EXISTS __is_tables AS SELECT '{name}' AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, name AS TABLE_NAME, CASE type WHEN 'V' THEN 'VIEW' ELSE 'BASE TABLE' END AS TABLE_TYPE FROM __objects WHERE type IN ('U', 'V');
CREATE VIEW IF NOT EXISTS __is_columns AS SELECT '{name}' AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, o.name AS TABLE_NAME, c.name AS COLUMN_NAME, c.column_id AS ORDINAL_POSITION, c.default_text AS COLUMN_DEFAULT, CASE c.is_nullable WHEN 1 THEN 'YES' ELSE 'NO' END AS IS_NULLABLE, c.type_name AS DATA_TYPE, CASE WHEN c.type_name IN ('nvarchar', 'varchar', 'nchar', 'char', 'varbinary') THEN c.max_length END AS CHARACTER_MAXIMUM_LENGTH, CASE WHEN c.type_name IN ('decimal', 'int', 'bigint', 'smallint', 'tinyint', 'float', 'money') THEN c.precision END AS NUMERIC_PRECISION, CASE WHEN c.type_name IN ('decimal', 'int', 'bigint', 'smallint', 'tinyint', 'money') THEN c.scale END AS NUMERIC_SCALE FROM __columns c JOIN __objects o ON o.object_id = c.object_id WHERE o.type IN ('U', 'V');
CREATE VIEW IF NOT EXISTS __is_table_constraints AS SELECT '{name}' AS CONSTRAINT_CATALOG, 'dbo' AS CONSTRAINT_SCHEMA, k.name AS CONSTRAINT_NAME, '{name}' AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, t.name AS TABLE_NAME, CASE k.type WHEN 'PK' THEN 'PRIMARY KEY' WHEN 'UQ' THEN 'UNIQUE' WHEN 'F' THEN 'FOREIGN KEY' ELSE 'CHECK' END AS CONSTRAINT_TYPE FROM __objects k JOIN __objects t ON t.object_id = k.parent_object_id WHERE k.type IN ('PK', 'UQ', 'F', 'C');
CREATE VIEW IF NOT EXISTS __sys_objects AS SELECT name, object_id, NULL AS principal_id, 1 AS schema_id, parent_object_id, type, CASE type WHEN 'U' THEN 'USER_TABLE' WHEN 'P' THEN 'SQL_STORED_PROCEDURE' WHEN 'V' THEN 'VIEW' WHEN 'TR' THEN 'SQL_TRIGGER' WHEN 'FN' THEN 'SQL_SCALAR_FUNCTION' WHEN 'TF' THEN 'SQL_TABLE_VALUED_FUNCTION' WHEN 'IF' THEN 'SQL_INLINE_TABLE_VALUED_FUNCTION' WHEN 'PK' THEN 'PRIMARY_KEY_CONSTRAINT' WHEN 'UQ' THEN 'UNIQUE_CONSTRAINT' WHEN 'F' THEN 'FOREIGN_KEY_CONSTRAINT' WHEN 'C' THEN 'CHECK_CONSTRAINT' ELSE 'DEFAULT_CONSTRAINT' END AS type_desc, create_date, modify_date, 0 AS is_ms_shipped, 0 AS is_published, 0 AS is_schema_published FROM __objects;
CREATE VIEW IF NOT EXISTS __sys_tables AS SELECT * FROM __sys_objects WHERE type = 'U';
CREATE VIEW IF NOT EXISTS __sys_views AS SELECT * FROM __sys_objects WHERE type = 'V';
CREATE VIEW IF NOT EXISTS __sys_procedures AS SELECT * FROM __sys_objects WHERE type = 'P';
CREATE VIEW IF NOT EXISTS __sys_triggers AS SELECT name, object_id, parent_object_id AS parent_id, type, create_date, modify_date, 0 AS is_disabled FROM __objects WHERE type = 'TR';
CREATE VIEW IF NOT EXISTS __sys_indexes AS SELECT object_id, name, index_id, CASE type_desc WHEN 'HEAP' THEN 0 WHEN 'CLUSTERED' THEN 1 ELSE 2 END AS type, type_desc, is_unique, 1 AS data_space_id, 0 AS ignore_dup_key, is_primary_key, is_unique_constraint, 0 AS is_disabled FROM __indexes;
CREATE VIEW IF NOT EXISTS __sys_columns AS SELECT object_id, name, column_id, type_name, max_length, precision, scale, is_nullable, is_identity FROM __columns;
CREATE VIEW IF NOT EXISTS __sysobjects AS SELECT name, object_id AS id, type AS xtype, type, 1 AS uid, parent_object_id AS parent_obj, create_date AS crdate FROM __objects;
CREATE VIEW IF NOT EXISTS __syscolumns AS SELECT name, object_id AS id, column_id AS colid, type_name, max_length AS length, is_nullable AS isnullable FROM __columns;
" };
        foreach (var statement in command.CommandText.Split(";\n", StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries))
        {
            using var single = db.CreateCommand();
            single.CommandText = statement;
            single.ExecuteNonQuery();
        }
    }

    // ---- lookups ------------------------------------------------------------------------

    static object Scalar(SqliteConnection db, string sql, params (string, object)[] parameters)
    {
        using var command = db.CreateCommand();
        command.CommandText = sql;
        foreach (var (name, value) in parameters) command.Parameters.AddWithValue(name, value ?? DBNull.Value);
        var result = command.ExecuteScalar();
        return result is DBNull ? null : result;
    }

    static long? ObjectId(SqliteConnection db, string name, params string[] types) =>
        Scalar(db, $"SELECT object_id FROM __objects WHERE name = @n COLLATE CI AND type IN ({string.Join(", ", types.Select(t => "'" + t + "'"))})", ("@n", name)) as long?;

    public static void RequireTable(SqliteConnection db, string table)
    {
        // Names starting with # pass here without any lookup, whereas SQL Server raises error 208
        // for a missing temporary table as well.
        if (!table.StartsWith('#') && ObjectId(db, table, "U") == null) throw new SqlError(208, $"Invalid object name '{table}'.");
    }

    public static bool HasTriggers(SqliteConnection db, string table) =>
        (long)Scalar(db, "SELECT count(*) FROM __objects k JOIN __objects t ON t.object_id = k.parent_object_id WHERE k.type = 'TR' AND t.name = @n COLLATE CI", ("@n", table)) > 0;

    public static string ProcedureDefinition(SqliteConnection db, string name) =>
        Scalar(db, "SELECT definition FROM __objects WHERE name = @n COLLATE CI AND type = 'P'", ("@n", name)) as string;

    public static List<ColumnInfo> Columns(SqliteConnection db, string table)
    {
        var result = new List<ColumnInfo>();
        using (var command = db.CreateCommand())
        {
            command.CommandText = "SELECT c.name, c.type_name, c.max_length, c.precision, c.scale, c.is_identity FROM __columns c JOIN __objects o ON o.object_id = c.object_id WHERE o.type IN ('U', 'V') AND o.name = @n COLLATE CI ORDER BY c.column_id";
            command.Parameters.AddWithValue("@n", table);
            using var reader = command.ExecuteReader();
            while (reader.Read())
            {
                var type = ColumnType(reader);
                result.Add(new ColumnInfo { Name = reader.GetString(0), Type = type, Identity = reader.GetInt64(5) == 1 });
            }
        }
        if (result.Count > 0) return result;
        using (var command = db.CreateCommand())
        {
            command.CommandText = $"SELECT name, type, pk FROM pragma_table_info(@n{(table.StartsWith('#') ? ", 'temp'" : "")})";
            command.Parameters.AddWithValue("@n", table);
            using var reader = command.ExecuteReader();
            while (reader.Read())
                result.Add(new ColumnInfo { Name = reader.GetString(0), Type = SqlType.FromDeclared(reader.GetString(1)) ?? new SqlType(SqlKind.NVarChar), Identity = reader.GetString(1) == "INTEGER" && reader.GetInt64(2) == 1 });
        }
        return result;
    }

    // ---- DDL ----------------------------------------------------------------------------

    public static bool Handles(TSqlStatement statement) => statement is CreateTableStatement or DropTableStatement or AlterTableStatement or CreateIndexStatement or DropIndexStatement
        or ProcedureStatementBody or DropProcedureStatement or ViewStatementBody or DropViewStatement or TriggerStatementBody or DropTriggerStatement or FunctionStatementBody or DropFunctionStatement;

    public void Execute(TSqlStatement statement, string source)
    {
        string text = source.Substring(statement.StartOffset, statement.FragmentLength);
        switch (statement)
        {
            case CreateTableStatement create: CreateTable(create); break;
            case DropTableStatement drop:
                foreach (var name in drop.Objects) DropTable(Translator.TableName(name), drop.IsIfExists);
                break;
            case AlterTableAddTableElementStatement add: AlterAdd(Translator.TableName(add.SchemaObjectName), add.Definition); break;
            case AlterTableDropTableElementStatement drop: AlterDrop(Translator.TableName(drop.SchemaObjectName), drop); break;
            case AlterTableAlterColumnStatement alter: AlterColumn(Translator.TableName(alter.SchemaObjectName), alter); break;
            // ALTER TABLE ... CHECK or NOCHECK CONSTRAINT is accepted here and changes nothing,
            // whereas SQL Server enables or disables the named constraints.
            case AlterTableConstraintModificationStatement: break;
            // Other ALTER TABLE forms, such as ENABLE TRIGGER, SWITCH or REBUILD, raise error
            // 40000 here, whereas SQL Server runs them.
            case AlterTableStatement other: throw new SqlError(40000, $"The SQL Server stand-in does not support {other.GetType().Name}.");
            case CreateIndexStatement index: CreateIndex(index); break;
            case DropIndexStatement drop: DropIndex(drop); break;
            case CreateOrAlterProcedureStatement both: Save(both.ProcedureReference.Name.BaseIdentifier.Value, "P", 0, text, create: true, alter: true); break;
            case AlterProcedureStatement alter: Save(alter.ProcedureReference.Name.BaseIdentifier.Value, "P", 0, text, create: false, alter: true); break;
            case CreateProcedureStatement create: Save(create.ProcedureReference.Name.BaseIdentifier.Value, "P", 0, text, create: true, alter: false); break;
            case DropProcedureStatement drop: foreach (var name in drop.Objects) Drop(name.BaseIdentifier.Value, "P", drop.IsIfExists, "procedure"); break;
            case ViewStatementBody view: CreateView(view, text); break;
            case DropViewStatement drop:
                foreach (var name in drop.Objects)
                    if (Drop(name.BaseIdentifier.Value, "V", drop.IsIfExists, "view")) engine.NonQuery($"DROP VIEW IF EXISTS {Q(name.BaseIdentifier.Value)}");
                break;
            case TriggerStatementBody trigger:
                {
                    string table = trigger.TriggerObject.Name.BaseIdentifier.Value;
                    long parent = ObjectId(Db, table, "U", "V") ?? throw new SqlError(8197, $"The object '{table}' does not exist or is invalid for this operation.");
                    Save(trigger.Name.BaseIdentifier.Value, "TR", parent, text, trigger is not AlterTriggerStatement, trigger is not CreateTriggerStatement);
                    break;
                }
            case DropTriggerStatement drop: foreach (var name in drop.Objects) Drop(name.BaseIdentifier.Value, "TR", drop.IsIfExists, "trigger"); break;
            case FunctionStatementBody function:
                {
                    string type = function.ReturnType switch { ScalarFunctionReturnType => "FN", SelectFunctionReturnType => "IF", _ => "TF" };
                    Save(function.Name.BaseIdentifier.Value, type, 0, text, function is not AlterFunctionStatement, function is not CreateFunctionStatement);
                    break;
                }
            case DropFunctionStatement drop: foreach (var name in drop.Objects) Drop(name.BaseIdentifier.Value, null, drop.IsIfExists, "function"); break;
        }
    }

    long NewObject(string name, string type, long parent, string definition)
    {
        engine.NonQuery("INSERT INTO __objects (name, type, parent_object_id, definition, create_date, modify_date) VALUES (@n, @t, @p, @d, @c, @c)",
            ("@n", name), ("@t", type), ("@p", parent), ("@d", definition), ("@c", Values.DateText(DateTime.Now)));
        return (long)engine.Scalar("SELECT last_insert_rowid()");
    }

    void Exists(string name)
    {
        if (engine.Scalar("SELECT object_id FROM __objects WHERE name = @n COLLATE CI", ("@n", name)) != null)
            throw new SqlError(2714, $"There is already an object named '{name}' in the database.");
    }

    void Save(string name, string type, long parent, string definition, bool create, bool alter)
    {
        long? id = ObjectId(Db, name, type);
        if (id == null && !create) throw new SqlError(208, $"Invalid object name '{name}'.");
        if (id != null && !alter) throw new SqlError(2714, $"There is already an object named '{name}' in the database.");
        if (id == null) { Exists(name); NewObject(name, type, parent, definition); }
        else engine.NonQuery("UPDATE __objects SET definition = @d, modify_date = @c WHERE object_id = @i", ("@d", definition), ("@c", Values.DateText(DateTime.Now)), ("@i", id));
    }

    bool Drop(string name, string type, bool ifExists, string what)
    {
        long? id = type == null ? ObjectId(Db, name, "FN", "IF", "TF") : ObjectId(Db, name, type);
        if (id == null)
        {
            if (ifExists) return false;
            throw new SqlError(3701, $"Cannot drop the {what} '{name}', because it does not exist or you do not have permission.");
        }
        engine.NonQuery("DELETE FROM __objects WHERE object_id = @i", ("@i", id));
        return true;
    }

    void CreateView(ViewStatementBody view, string text)
    {
        string name = view.SchemaObjectName.BaseIdentifier.Value;
        bool exists = ObjectId(Db, name, "V") != null;
        if (view is CreateViewStatement && exists) throw new SqlError(2714, $"There is already an object named '{name}' in the database.");
        if (view is AlterViewStatement && !exists) throw new SqlError(208, $"Invalid object name '{name}'.");
        var query = Translator.For(engine, scope).Query(view.SelectStatement.QueryExpression);
        if (query.Parameters.Count > 0) throw new SqlError(40000, "A view cannot use variables.");
        engine.NonQuery($"DROP VIEW IF EXISTS {Q(name)}");
        engine.NonQuery($"CREATE VIEW {Q(name)} AS {query.Text}");
        Save(name, "V", 0, text, create: true, alter: true);
    }

    // ---- tables -------------------------------------------------------------------------

    sealed class ColumnDraft
    {
        public string Name;
        public SqlType Type;
        public bool Nullable = true, Identity;
        public long Seed = 1, Increment = 1;
        public string DefaultSql, DefaultText;
    }

    ColumnDraft Draft(ColumnDefinition definition, string table, List<(string Name, string Type, string Clause)> constraints, Translator translator)
    {
        // A computed column (name AS expression) has no data type and is rejected here with error
        // 40000, whereas SQL Server accepts it.
        if (definition.DataType == null) throw new SqlError(40000, "The SQL Server stand-in does not support computed columns.");
        var column = new ColumnDraft { Name = definition.ColumnIdentifier.Value, Type = SqlType.FromReference(definition.DataType) };
        if (definition.IdentityOptions != null)
        {
            column.Identity = true;
            column.Nullable = false;
            if (definition.IdentityOptions.IdentitySeed != null) column.Seed = Values.ToLong(engine.Eval(definition.IdentityOptions.IdentitySeed, new Scope()));
            if (definition.IdentityOptions.IdentityIncrement != null) column.Increment = Values.ToLong(engine.Eval(definition.IdentityOptions.IdentityIncrement, new Scope()));
        }
        if (definition.DefaultConstraint != null)
        {
            column.DefaultSql = translator.Default(definition.DefaultConstraint.Expression);
            column.DefaultText = DefaultText(definition.DefaultConstraint.Expression);
            constraints.Add((definition.DefaultConstraint.ConstraintIdentifier?.Value ?? $"DF__{table}__{column.Name}", "D", column.Name));
        }
        foreach (var constraint in definition.Constraints)
        {
            switch (constraint)
            {
                case NullableConstraintDefinition nullable: column.Nullable = nullable.Nullable; break;
                case UniqueConstraintDefinition unique:
                    if (unique.IsPrimaryKey) column.Nullable = false;
                    constraints.Add((unique.ConstraintIdentifier?.Value ?? $"{(unique.IsPrimaryKey ? "PK" : "UQ")}__{table}__{column.Name}", unique.IsPrimaryKey ? "PK" : "UQ", $"{(unique.IsPrimaryKey ? "PRIMARY KEY" : "UNIQUE")} ({Q(column.Name)})"));
                    break;
                case ForeignKeyConstraintDefinition foreign:
                    // Foreign key clauses built here, and for table-level keys, carry only the two
                    // column lists, so ON DELETE and ON UPDATE actions such as CASCADE are not
                    // kept, whereas SQL Server applies them.
                    constraints.Add((foreign.ConstraintIdentifier?.Value ?? $"FK__{table}__{column.Name}", "F", $"FOREIGN KEY ({Q(column.Name)}) REFERENCES {Q(foreign.ReferenceTableName.BaseIdentifier.Value)} ({string.Join(", ", foreign.ReferencedTableColumns.Select(c => Q(c.Value)))})"));
                    break;
                case CheckConstraintDefinition check:
                    constraints.Add((check.ConstraintIdentifier?.Value ?? $"CK__{table}__{column.Name}", "C", $"CHECK ({translator.CheckCondition(check.CheckCondition)})"));
                    break;
                case DefaultConstraintDefinition: break;
            }
        }
        return column;
    }

    (string Name, string Type, string Clause) TableConstraint(ConstraintDefinition constraint, string table, Translator translator, List<ColumnDraft> columns)
    {
        switch (constraint)
        {
            case UniqueConstraintDefinition unique:
                var names = unique.Columns.Select(c => c.Column.MultiPartIdentifier.Identifiers[^1].Value).ToList();
                if (unique.IsPrimaryKey) foreach (var c in columns.Where(c => names.Contains(c.Name, StringComparer.OrdinalIgnoreCase))) c.Nullable = false;
                return (unique.ConstraintIdentifier?.Value ?? $"{(unique.IsPrimaryKey ? "PK" : "UQ")}__{table}", unique.IsPrimaryKey ? "PK" : "UQ", $"{(unique.IsPrimaryKey ? "PRIMARY KEY" : "UNIQUE")} ({string.Join(", ", names.Select(Q))})");
            case ForeignKeyConstraintDefinition foreign:
                return (foreign.ConstraintIdentifier?.Value ?? $"FK__{table}__{foreign.Columns[0].Value}", "F", $"FOREIGN KEY ({string.Join(", ", foreign.Columns.Select(c => Q(c.Value)))}) REFERENCES {Q(foreign.ReferenceTableName.BaseIdentifier.Value)} ({string.Join(", ", foreign.ReferencedTableColumns.Select(c => Q(c.Value)))})");
            case CheckConstraintDefinition check:
                return (check.ConstraintIdentifier?.Value ?? $"CK__{table}", "C", $"CHECK ({translator.CheckCondition(check.CheckCondition)})");
            case DefaultConstraintDefinition defaults:
                {
                    var column = columns.FirstOrDefault(c => c.Name.Equals(defaults.Column.Value, StringComparison.OrdinalIgnoreCase)) ?? throw new SqlError(1752, $"Column '{defaults.Column.Value}' in table '{table}' is invalid for creating a default constraint.");
                    column.DefaultSql = translator.Default(defaults.Expression);
                    column.DefaultText = DefaultText(defaults.Expression);
                    return (defaults.ConstraintIdentifier?.Value ?? $"DF__{table}__{column.Name}", "D", column.Name);
                }
            default: throw new SqlError(40000, $"The SQL Server stand-in does not support {constraint.GetType().Name}.");
        }
    }

    /// <summary>A default as SQL Server keeps it in the catalog: ((5)), ('text'), (N'text'), (getdate()).</summary>
    static string DefaultText(ScalarExpression expression)
    {
        while (expression is ParenthesisExpression p) expression = p.Expression;
        return expression switch
        {
            IntegerLiteral or NumericLiteral or RealLiteral or MoneyLiteral => "((" + expression.ToSourceText() + "))",
            UnaryExpression { UnaryExpressionType: UnaryExpressionType.Negative } => "((" + expression.ToSourceText().Replace(" ", "") + "))",
            FunctionCall f when f.Parameters.Count == 0 => "(" + f.FunctionName.Value.ToLowerInvariant() + "())",
            _ => "(" + expression.ToSourceText() + ")",
        };
    }

    static string ColumnDdl(ColumnDraft column, bool rowidKey)
    {
        // The identity column becomes SQLite's INTEGER PRIMARY KEY AUTOINCREMENT whatever type it
        // was declared with, so it also acts as the table's key. In SQL Server an identity column
        // keeps its declared type and is not a key unless one is declared. The catalog still
        // records the declared type.
        if (rowidKey) return $"{Q(column.Name)} INTEGER PRIMARY KEY AUTOINCREMENT";
        var ddl = new StringBuilder(Q(column.Name) + " " + column.Type.Declaration());
        if (column.Type.IsText) ddl.Append(" COLLATE CI");
        if (!column.Nullable) ddl.Append(" NOT NULL");
        if (column.DefaultSql != null) ddl.Append(" DEFAULT ").Append(column.DefaultSql.StartsWith('(') ? column.DefaultSql : "(" + column.DefaultSql + ")");
        return ddl.ToString();
    }

    void CreateTable(CreateTableStatement create)
    {
        string table = Translator.TableName(create.SchemaObjectName);
        bool temp = table.StartsWith('#');
        if (!temp) Exists(table);
        var translator = Translator.For(engine, scope);
        var constraints = new List<(string Name, string Type, string Clause)>();
        var columns = create.Definition.ColumnDefinitions.Select(d => Draft(d, table, constraints, translator)).ToList();
        foreach (var constraint in create.Definition.TableConstraints) constraints.Add(TableConstraint(constraint, table, translator, columns));
        if (temp)
        {
            var identity = columns.FirstOrDefault(c => c.Identity);
            var parts = columns.Select(c => ColumnDdl(c, c == identity)).Concat(constraints.Where(c => c.Clause != null && !(identity != null && c.Type == "PK")).Select(c => c.Clause));
            engine.NonQuery($"CREATE TEMP TABLE {Q(table)} ({string.Join(", ", parts)})");
            return;
        }
        long id = NewObject(table, "U", 0, null);
        SaveColumns(id, columns);
        foreach (var (name, type, clause) in constraints)
        {
            Exists(name);
            NewObject(name, type, id, clause);
        }
        Build(table, id, null);
        var seed = columns.FirstOrDefault(c => c.Identity && c.Seed != 1);
        if (seed != null) engine.NonQuery("INSERT INTO sqlite_sequence (name, seq) VALUES (@n, @s)", ("@n", table), ("@s", seed.Seed - 1));
    }

    void SaveColumns(long id, List<ColumnDraft> columns)
    {
        engine.NonQuery("DELETE FROM __columns WHERE object_id = @i", ("@i", id));
        for (int i = 0; i < columns.Count; i++)
        {
            var c = columns[i];
            engine.NonQuery("INSERT INTO __columns VALUES (@i, @n, @name, @type, @length, @precision, @scale, @nullable, @identity, @seed, @increment, @default, @ddl)",
                ("@i", id), ("@n", i + 1), ("@name", c.Name), ("@type", c.Type.CatalogName), ("@length", c.Type.IsText || c.Type.Kind == SqlKind.VarBinary ? c.Type.Length : null),
                ("@precision", c.Type.Kind == SqlKind.Decimal ? c.Type.Precision : c.Type.Kind is SqlKind.Int ? 10 : c.Type.Kind is SqlKind.BigInt ? 19 : c.Type.Kind is SqlKind.Float ? 53 : 0),
                ("@scale", c.Type.Kind == SqlKind.Decimal ? c.Type.Scale : 0), ("@nullable", c.Nullable ? 1 : 0), ("@identity", c.Identity ? 1 : 0),
                ("@seed", c.Identity ? c.Seed : null), ("@increment", c.Identity ? c.Increment : null), ("@default", c.DefaultText), ("@ddl", c.DefaultSql));
        }
    }

    List<ColumnDraft> LoadColumns(long id)
    {
        var result = new List<ColumnDraft>();
        using var command = Db.CreateCommand();
        command.CommandText = "SELECT name, type_name, max_length, precision, scale, is_nullable, is_identity, seed, increment, default_text, ddl FROM __columns WHERE object_id = @i ORDER BY column_id";
        command.Parameters.AddWithValue("@i", id);
        using var reader = command.ExecuteReader();
        while (reader.Read())
        {
            var type = ColumnType(reader);
            result.Add(new ColumnDraft
            {
                Name = reader.GetString(0), Type = type, Nullable = reader.GetInt64(5) == 1, Identity = reader.GetInt64(6) == 1,
                Seed = reader.IsDBNull(7) ? 1 : reader.GetInt64(7), Increment = reader.IsDBNull(8) ? 1 : reader.GetInt64(8),
                DefaultText = reader.IsDBNull(9) ? null : reader.GetString(9), DefaultSql = reader.IsDBNull(10) ? null : reader.GetString(10),
            });
        }
        return result;
    }

    /// <summary>Creates the SQLite table from the catalog, or rebuilds it, keeping its rows.</summary>
    void Build(string table, long id, List<string> keptColumns)
    {
        var columns = LoadColumns(id);
        var identity = columns.FirstOrDefault(c => c.Identity);
        var constraints = new List<(string Name, string Type, string Clause)>();
        using (var command = Db.CreateCommand())
        {
            command.CommandText = "SELECT name, type, definition FROM __objects WHERE parent_object_id = @i AND type IN ('PK', 'UQ', 'F', 'C') ORDER BY object_id";
            command.Parameters.AddWithValue("@i", id);
            using var reader = command.ExecuteReader();
            while (reader.Read()) constraints.Add((reader.GetString(0), reader.GetString(1), reader.GetString(2)));
        }
        var parts = columns.Select(c => ColumnDdl(c, c == identity)).ToList();
        foreach (var (name, type, clause) in constraints)
        {
            if (type == "PK" && identity != null && clause == $"PRIMARY KEY ({Q(identity.Name)})") continue;
            // The identity column already holds SQLite's primary key, so a primary key on other
            // columns is written as a UNIQUE constraint. SQL Server keeps it as the primary key
            // alongside the identity column.
            parts.Add($"CONSTRAINT {Q(name)} " + (type == "PK" && identity != null ? "UNIQUE" + clause.Substring("PRIMARY KEY".Length) : clause));
        }
        string ddl = string.Join(", ", parts);
        if (keptColumns == null)
        {
            engine.NonQuery($"CREATE TABLE {Q(table)} ({ddl})");
        }
        else
        {
            engine.NonQuery($"CREATE TABLE \"__rebuild\" ({ddl})");
            var common = keptColumns.Where(k => columns.Any(c => c.Name.Equals(k, StringComparison.OrdinalIgnoreCase))).Select(Q).ToList();
            if (common.Count > 0) engine.NonQuery($"INSERT INTO \"__rebuild\" ({string.Join(", ", common)}) SELECT {string.Join(", ", common)} FROM {Q(table)}");
            engine.NonQuery("PRAGMA legacy_alter_table = ON");
            engine.NonQuery($"DROP TABLE {Q(table)}");
            engine.NonQuery($"ALTER TABLE \"__rebuild\" RENAME TO {Q(table)}");
            engine.NonQuery("PRAGMA legacy_alter_table = OFF");
        }
        engine.NonQuery("DELETE FROM __indexes WHERE object_id = @i AND (is_primary_key = 1 OR is_unique_constraint = 1 OR type_desc = 'HEAP')", ("@i", id));
        bool clustered = false;
        foreach (var (name, type, _) in constraints.Where(c => c.Type is "PK" or "UQ"))
        {
            bool primary = type == "PK";
            clustered |= primary;
            engine.NonQuery("INSERT INTO __indexes VALUES (@i, (SELECT ifnull(max(index_id), 0) + 1 FROM __indexes WHERE object_id = @i), @n, @t, 1, @pk, @uq, NULL)",
                ("@i", id), ("@n", name), ("@t", primary ? "CLUSTERED" : "NONCLUSTERED"), ("@pk", primary ? 1 : 0), ("@uq", primary ? 0 : 1));
        }
        using (var indexes = Db.CreateCommand())
        {
            indexes.CommandText = "SELECT ddl, type_desc FROM __indexes WHERE object_id = @i AND ddl IS NOT NULL";
            indexes.Parameters.AddWithValue("@i", id);
            var statements = new List<string>();
            using (var reader = indexes.ExecuteReader())
                while (reader.Read()) { statements.Add(reader.GetString(0)); clustered |= reader.GetString(1) == "CLUSTERED"; }
            if (keptColumns != null) foreach (var statement in statements) engine.NonQuery(statement);
        }
        if (!clustered) engine.NonQuery("INSERT INTO __indexes VALUES (@i, 0, NULL, 'HEAP', 0, 0, 0, NULL)", ("@i", id));
    }

    long TableId(string table) => ObjectId(Db, table, "U") ?? throw new SqlError(4902, $"Cannot find the object \"{table}\" because it does not exist or you do not have permissions.");

    List<string> CurrentColumns(long id) => LoadColumns(id).Select(c => c.Name).ToList();

    void DropTable(string table, bool ifExists)
    {
        if (table.StartsWith('#')) { engine.NonQuery($"DROP TABLE {(ifExists ? "IF EXISTS " : "")}temp.{Q(table)}"); return; }
        long? id = ObjectId(Db, table, "U");
        if (id == null)
        {
            if (ifExists) return;
            throw new SqlError(3701, $"Cannot drop the table '{table}', because it does not exist or you do not have permission.");
        }
        foreach (var statement in IndexNames(id.Value)) engine.NonQuery($"DROP INDEX IF EXISTS {Q(statement)}");
        engine.NonQuery($"DROP TABLE {Q(table)}");
        engine.NonQuery("DELETE FROM __columns WHERE object_id = @i", ("@i", id));
        engine.NonQuery("DELETE FROM __indexes WHERE object_id = @i", ("@i", id));
        // Foreign keys in other tables that reference this table are not checked before the drop,
        // whereas SQL Server refuses with error 3726.
        engine.NonQuery("DELETE FROM __objects WHERE object_id = @i OR parent_object_id = @i", ("@i", id));
    }

    List<string> IndexNames(long id)
    {
        var names = new List<string>();
        using var command = Db.CreateCommand();
        command.CommandText = "SELECT name FROM __indexes WHERE object_id = @i AND ddl IS NOT NULL";
        command.Parameters.AddWithValue("@i", id);
        using var reader = command.ExecuteReader();
        while (reader.Read()) names.Add(SqliteIndexName(id, reader.GetString(0)));
        return names;
    }

    static string SqliteIndexName(long table, string index) => $"__ix_{table}_{index}";

    void AlterAdd(string table, TableDefinition definition)
    {
        long id = TableId(table);
        var kept = CurrentColumns(id);
        var columns = LoadColumns(id);
        var translator = Translator.For(engine, scope);
        var constraints = new List<(string Name, string Type, string Clause)>();
        foreach (var column in definition.ColumnDefinitions)
        {
            if (columns.Any(c => c.Name.Equals(column.ColumnIdentifier.Value, StringComparison.OrdinalIgnoreCase)))
                throw new SqlError(2705, $"Column names in each table must be unique. Column name '{column.ColumnIdentifier.Value}' in table '{table}' is specified more than once.");
            columns.Add(Draft(column, table, constraints, translator));
        }
        foreach (var constraint in definition.TableConstraints) constraints.Add(TableConstraint(constraint, table, translator, columns));
        foreach (var (name, type, clause) in constraints) { Exists(name); NewObject(name, type, id, clause); }
        SaveColumns(id, columns);
        Build(table, id, kept);
        // Existing rows get the default only when the new column is NOT NULL. A WITH VALUES clause
        // is never read, whereas in SQL Server it also fills nullable new columns.
        foreach (var column in columns.Where(c => c.DefaultSql != null && !kept.Contains(c.Name)))
            engine.NonQuery($"UPDATE {Q(table)} SET {Q(column.Name)} = {column.DefaultSql} WHERE {Q(column.Name)} IS NULL AND @notNull = 1", ("@notNull", column.Nullable ? 0 : 1));
    }

    void AlterDrop(string table, AlterTableDropTableElementStatement drop)
    {
        long id = TableId(table);
        var kept = CurrentColumns(id);
        var columns = LoadColumns(id);
        foreach (var element in drop.AlterTableDropTableElements)
        {
            string name = element.Name.Value;
            if (element.TableElementType == TableElementType.Column)
            {
                int removed = columns.RemoveAll(c => c.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
                if (removed == 0 && !element.IsIfExists) throw new SqlError(4924, $"ALTER TABLE DROP COLUMN failed because column '{name}' does not exist in table '{table}'.");
            }
            else
            {
                long? constraint = engine.Scalar("SELECT object_id FROM __objects WHERE parent_object_id = @i AND name = @n COLLATE CI AND type IN ('PK', 'UQ', 'F', 'C', 'D')", ("@i", id), ("@n", name)) as long?;
                if (constraint == null)
                {
                    if (element.IsIfExists) continue;
                    throw new SqlError(3728, $"'{name}' is not a constraint.");
                }
                if ((string)engine.Scalar("SELECT type FROM __objects WHERE object_id = @i", ("@i", constraint)) == "D")
                {
                    string defaulted = (string)engine.Scalar("SELECT definition FROM __objects WHERE object_id = @i", ("@i", constraint));
                    foreach (var column in columns.Where(c => c.Name.Equals(defaulted, StringComparison.OrdinalIgnoreCase))) { column.DefaultSql = null; column.DefaultText = null; }
                }
                engine.NonQuery("DELETE FROM __objects WHERE object_id = @i", ("@i", constraint));
                engine.NonQuery("DELETE FROM __indexes WHERE object_id = @t AND name = @n COLLATE CI", ("@t", id), ("@n", name));
            }
        }
        SaveColumns(id, columns);
        Build(table, id, kept);
    }

    void AlterColumn(string table, AlterTableAlterColumnStatement alter)
    {
        if (alter.DataType == null) throw new SqlError(40000, "The SQL Server stand-in does not support this ALTER COLUMN form.");
        long id = TableId(table);
        var kept = CurrentColumns(id);
        var columns = LoadColumns(id);
        var column = columns.FirstOrDefault(c => c.Name.Equals(alter.ColumnIdentifier.Value, StringComparison.OrdinalIgnoreCase)) ?? throw new SqlError(4902, $"Cannot find the column \"{alter.ColumnIdentifier.Value}\".");
        column.Type = SqlType.FromReference(alter.DataType);
        if (alter.AlterTableAlterColumnOption == AlterTableAlterColumnOption.NoOptionDefined || alter.AlterTableAlterColumnOption == AlterTableAlterColumnOption.Null) column.Nullable = true;
        if (alter.AlterTableAlterColumnOption == AlterTableAlterColumnOption.NotNull) column.Nullable = false;
        SaveColumns(id, columns);
        Build(table, id, kept);
    }

    void CreateIndex(CreateIndexStatement index)
    {
        string table = Translator.TableName(index.OnName);
        long id = TableId(table);
        string name = index.Name.Value;
        if (engine.Scalar("SELECT 1 FROM __indexes WHERE object_id = @i AND name = @n COLLATE CI", ("@i", id), ("@n", name)) != null)
            throw new SqlError(1913, $"The operation failed because an index or statistics with name '{name}' already exists on table '{table}'.");
        var columns = index.Columns.Select(c => Q(c.Column.MultiPartIdentifier.Identifiers[^1].Value) + (c.SortOrder == SortOrder.Descending ? " DESC" : ""));
        string ddl = $"CREATE {(index.Unique ? "UNIQUE " : "")}INDEX {Q(SqliteIndexName(id, name))} ON {Q(table)} ({string.Join(", ", columns)})";
        engine.NonQuery(ddl);
        // A second clustered index on the same table is recorded without error, whereas SQL Server
        // rejects it with error 1902. The SQLite index created for it is an ordinary index and
        // does not reorder the rows.
        bool clustered = index.Clustered == true;
        if (clustered) engine.NonQuery("DELETE FROM __indexes WHERE object_id = @i AND type_desc = 'HEAP'", ("@i", id));
        // ifnull(max, 1) + 1 gives an id of at least 2, even for a clustered index. For example,
        // the first CREATE CLUSTERED INDEX on a heap deletes the heap row, finds no max, and gets
        // id 2, whereas SQL Server gives a clustered index id 1.
        engine.NonQuery("INSERT INTO __indexes VALUES (@i, (SELECT ifnull(max(index_id), 1) + 1 FROM __indexes WHERE object_id = @i), @n, @t, @u, 0, 0, @ddl)",
            ("@i", id), ("@n", name), ("@t", clustered ? "CLUSTERED" : "NONCLUSTERED"), ("@u", index.Unique ? 1 : 0), ("@ddl", ddl));
    }

    void DropIndex(DropIndexStatement drop)
    {
        foreach (var clause in drop.DropIndexClauses)
        {
            string table, name;
            switch (clause)
            {
                case DropIndexClause modern: table = Translator.TableName(modern.Object); name = modern.Index.Value; break;
                case BackwardsCompatibleDropIndexClause old: table = old.Index.BaseIdentifier.Value; name = old.Index.ChildIdentifier?.Value ?? ""; break;
                default: throw new SqlError(40000, "The SQL Server stand-in does not support this DROP INDEX form.");
            }
            long id = ObjectId(Db, table, "U") ?? 0;
            var ddl = engine.Scalar("SELECT ddl FROM __indexes WHERE object_id = @i AND name = @n COLLATE CI", ("@i", id), ("@n", name));
            if (ddl == null)
            {
                if (drop.IsIfExists) continue;
                throw new SqlError(3701, $"Cannot drop the index '{table}.{name}', because it does not exist or you do not have permission.");
            }
            engine.NonQuery($"DROP INDEX IF EXISTS {Q(SqliteIndexName(id, name))}");
            engine.NonQuery("DELETE FROM __indexes WHERE object_id = @i AND name = @n COLLATE CI", ("@i", id), ("@n", name));
            if ((long)engine.Scalar("SELECT count(*) FROM __indexes WHERE object_id = @i AND type_desc = 'CLUSTERED'", ("@i", id)) == 0
                && engine.Scalar("SELECT 1 FROM __indexes WHERE object_id = @i AND type_desc = 'HEAP'", ("@i", id)) == null)
                engine.NonQuery("INSERT INTO __indexes VALUES (@i, 0, NULL, 'HEAP', 0, 0, 0, NULL)", ("@i", id));
        }
    }
}

static class FragmentText
{
    public static string ToSourceText(this TSqlFragment fragment) =>
        string.Concat(fragment.ScriptTokenStream.Skip(fragment.FirstTokenIndex).Take(fragment.LastTokenIndex - fragment.FirstTokenIndex + 1).Select(t => t.Text));
}
