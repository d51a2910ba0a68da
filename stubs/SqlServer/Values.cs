// Types and value conversions of the SQL Server stand-in. Values travel as long, double, decimal,
// string and byte[]; a datetime is the text "yyyy-MM-dd HH:mm:ss.fff", which sorts and compares
// as dates do.
using System.Globalization;
using System.Text.RegularExpressions;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn;

public enum SqlKind { Int, BigInt, SmallInt, TinyInt, Bit, Float, Real, Decimal, Money, NVarChar, VarChar, DateTime, DateTime2, Date, Time, DateTimeOffset, Guid, VarBinary }

public sealed class SqlType
{
    public SqlKind Kind;
    public int Length = -1;
    public byte Precision, Scale;
    /// <summary>char or nchar: kept as varying text, named as declared in the catalog.</summary>
    public bool Fixed;
    public byte Wire;
    public int WireLength;

    public SqlType(SqlKind kind) { Kind = kind; }

    public bool IsText => Kind is SqlKind.NVarChar or SqlKind.VarChar;
    public bool IsDate => Kind is SqlKind.DateTime or SqlKind.DateTime2 or SqlKind.Date or SqlKind.DateTimeOffset;

    public static SqlType FromReference(DataTypeReference reference)
    {
        string name = reference.Name?.BaseIdentifier.Value ?? (reference as SqlDataTypeReference)?.SqlDataTypeOption.ToString();
        if (name.Equals("cursor", StringComparison.OrdinalIgnoreCase)) return new SqlType(SqlKind.NVarChar);
        var parameters = (reference as ParameterizedDataTypeReference)?.Parameters;
        var first = parameters?.Count > 0 ? parameters[0] : null;
        var second = parameters?.Count > 1 ? parameters[1] : null;
        var type = FromName(name);
        if (type.IsText || type.Kind == SqlKind.VarBinary)
            type.Length = first == null ? (name.Equals("sysname", StringComparison.OrdinalIgnoreCase) ? 128 : reference is SqlDataTypeReference ? 30 : -1) : first is MaxLiteral ? -1 : int.Parse(first.Value);
        if (type.Kind == SqlKind.Decimal)
        {
            type.Precision = first == null ? (byte)18 : byte.Parse(first.Value);
            type.Scale = second == null ? (byte)0 : byte.Parse(second.Value);
        }
        return type;
    }

    public static SqlType FromName(string name)
    {
        switch (name.ToLowerInvariant())
        {
            case "int": case "integer": return new SqlType(SqlKind.Int);
            case "bigint": return new SqlType(SqlKind.BigInt);
            case "smallint": return new SqlType(SqlKind.SmallInt);
            case "tinyint": return new SqlType(SqlKind.TinyInt);
            case "bit": return new SqlType(SqlKind.Bit);
            case "float": case "double": return new SqlType(SqlKind.Float);
            case "real": return new SqlType(SqlKind.Real);
            case "decimal": case "numeric": return new SqlType(SqlKind.Decimal) { Precision = 18 };
            case "money": case "smallmoney": return new SqlType(SqlKind.Money);
            case "nchar": return new SqlType(SqlKind.NVarChar) { Fixed = true };
            case "char": return new SqlType(SqlKind.VarChar) { Fixed = true };
            case "nvarchar": case "ntext": case "sysname": case "xml": case "sql_variant": return new SqlType(SqlKind.NVarChar) { Length = name.ToLowerInvariant() == "sysname" ? 128 : -1 };
            case "varchar": case "text": return new SqlType(SqlKind.VarChar);
            // smalldatetime becomes plain datetime here, so it keeps seconds and milliseconds,
            // unlike SQL Server, which rounds smalldatetime to the minute.
            case "datetime": case "smalldatetime": return new SqlType(SqlKind.DateTime);
            case "datetime2": return new SqlType(SqlKind.DateTime2);
            case "date": return new SqlType(SqlKind.Date);
            case "time": return new SqlType(SqlKind.Time);
            case "datetimeoffset": return new SqlType(SqlKind.DateTimeOffset);
            case "uniqueidentifier": return new SqlType(SqlKind.Guid);
            case "varbinary": case "binary": case "image": case "timestamp": case "rowversion": return new SqlType(SqlKind.VarBinary);
            default: throw new SqlError(2715, $"Column, parameter, or variable: Cannot find data type {name}.");
        }
    }

    /// <summary>The type named by a SQLite column's declared type, as the stand-in writes them.</summary>
    public static SqlType FromDeclared(string declared)
    {
        if (string.IsNullOrEmpty(declared)) return null;
        var match = Regex.Match(declared, @"^\s*(\w+)\s*(?:\(\s*(\w+)\s*(?:,\s*(\d+)\s*)?\))?", RegexOptions.IgnoreCase);
        if (!match.Success) return null;
        string name = match.Groups[1].Value;
        if (name.Equals("TEXT", StringComparison.OrdinalIgnoreCase) || name.Equals("BLOB", StringComparison.OrdinalIgnoreCase)) return null;
        SqlType type;
        try { type = FromName(name); } catch (SqlError) { return null; }
        if (match.Groups[2].Success)
        {
            if (type.Kind == SqlKind.Decimal) { type.Precision = byte.Parse(match.Groups[2].Value); type.Scale = match.Groups[3].Success ? byte.Parse(match.Groups[3].Value) : (byte)0; }
            else if (int.TryParse(match.Groups[2].Value, out int length)) type.Length = length;
        }
        return type;
    }

    public string Declaration() => Kind switch
    {
        SqlKind.NVarChar => Length < 0 ? "NVARCHAR" : $"NVARCHAR({Length})",
        SqlKind.VarChar => Length < 0 ? "VARCHAR" : $"VARCHAR({Length})",
        SqlKind.VarBinary => Length < 0 ? "VARBINARY" : $"VARBINARY({Length})",
        SqlKind.Decimal => $"DECIMAL({Precision},{Scale})",
        SqlKind.Guid => "UNIQUEIDENTIFIER",
        _ => Kind.ToString().ToUpperInvariant(),
    };

    public string CatalogName => Fixed ? (Kind == SqlKind.NVarChar ? "nchar" : "char") : Kind switch { SqlKind.Guid => "uniqueidentifier", _ => Kind.ToString().ToLowerInvariant() };
}

/// <summary>An error that reaches the client as an ERROR token.</summary>
public sealed class SqlError : Exception
{
    public int Number { get; }
    public bool StatementOnly { get; }
    public SqlError(int number, string message, bool statementOnly = false) : base(message) { Number = number; StatementOnly = statementOnly; }
}

public static class Values
{
    const string DateFormat = "yyyy-MM-dd HH:mm:ss.fff";
    static readonly Regex DatePattern = new(@"^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}\.\d{3}$");
    static readonly CultureInfo Invariant = CultureInfo.InvariantCulture;

    public static string DateText(DateTime value) => value.ToString(DateFormat, Invariant);
    public static bool IsDateText(string value) => DatePattern.IsMatch(value);

    public static long ToLong(object value) => value switch
    {
        long l => l,
        int i => i,
        double d => (long)d,
        decimal m => (long)m,
        bool b => b ? 1 : 0,
        string s => ParseLong(s),
        _ => Convert.ToInt64(value, Invariant),
    };

    static long ParseLong(string s)
    {
        s = s.Trim();
        if (s.Equals("true", StringComparison.OrdinalIgnoreCase)) return 1;
        if (s.Equals("false", StringComparison.OrdinalIgnoreCase)) return 0;
        if (long.TryParse(s, NumberStyles.Integer, Invariant, out long result)) return result;
        if (decimal.TryParse(s, NumberStyles.Float, Invariant, out decimal d)) return (long)d;
        throw new SqlError(245, $"Conversion failed when converting the nvarchar value '{s}' to data type int.");
    }

    public static double ToDouble(object value) => value switch
    {
        double d => d,
        long l => l,
        decimal m => (double)m,
        string s => double.TryParse(s.Trim(), NumberStyles.Float, Invariant, out double d) ? d : throw new SqlError(8114, $"Error converting data type nvarchar to float."),
        _ => Convert.ToDouble(value, Invariant),
    };

    public static decimal ToDecimal(object value) => value switch
    {
        decimal m => m,
        long l => l,
        double d => (decimal)d,
        string s => decimal.TryParse(s.Trim(), NumberStyles.Float, Invariant, out decimal m) ? m : throw new SqlError(8114, "Error converting data type nvarchar to numeric."),
        _ => Convert.ToDecimal(value, Invariant),
    };

    public static string ToText(object value) => value switch
    {
        null => null,
        string s => s,
        double d => d.ToString("0.################", Invariant),
        decimal m => m.ToString(Invariant),
        byte[] b => "0x" + Convert.ToHexString(b),
        _ => Convert.ToString(value, Invariant),
    };

    public static DateTime ToDate(object value, int style = 0)
    {
        if (value is long or double or decimal) return new DateTime(1900, 1, 1).AddDays(ToDouble(value));
        string text = ToText(value).Trim();
        if (DateTime.TryParseExact(text, DateFormat, Invariant, DateTimeStyles.None, out var exact)) return exact;
        string[] isoFormats = { "yyyy-MM-dd", "yyyy-MM-dd HH:mm", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss.fffffff", "yyyy-MM-ddTHH:mm:ss.fffffff", "yyyyMMdd", "yyyyMMdd HH:mm:ss", "yyyy-M-d", "yyyy-M-d H:m:s" };
        string[] dmyFormats = { "d-M-yyyy", "d-M-yyyy H:m:s", "d-M-yyyy H:m", "d-MMMM-yyyy", "d-MMM-yyyy", "d/M/yyyy", "d/M/yyyy H:m:s", "d.M.yyyy", "d.M.yyyy H:m:s", "d-M-yyyy H:m:s.fff" };
        string[] mdyFormats = { "M/d/yyyy", "M/d/yyyy H:m:s", "M/d/yyyy h:m:s tt", "MMM d yyyy h:mmtt", "MMM d yyyy h:mm tt", "M-d-yyyy" };
        var order = style is 103 or 104 or 105 or 106 or 113 ? new[] { dmyFormats, isoFormats, mdyFormats } : style is 101 or 110 ? new[] { mdyFormats, isoFormats, dmyFormats } : new[] { isoFormats, dmyFormats, mdyFormats };
        foreach (var formats in order)
            if (DateTime.TryParseExact(text, formats, Invariant, DateTimeStyles.AllowWhiteSpaces, out var result)) return result;
        throw new SqlError(241, "Conversion failed when converting date and/or time from character string.");
    }

    /// <summary>CAST and CONVERT, with CONVERT's date styles.</summary>
    public static object ConvertTo(SqlType type, object value, int style = 0)
    {
        if (value == null || value is DBNull) return null;
        switch (type.Kind)
        {
            case SqlKind.Int: case SqlKind.BigInt: case SqlKind.SmallInt: case SqlKind.TinyInt:
                if (value is string s && IsDateText(s)) return (long)(ToDate(s) - new DateTime(1900, 1, 1)).TotalDays;
                if (value is double d) return (long)Math.Truncate(d);
                if (value is decimal m) return (long)Math.Truncate(m);
                return ToLong(value);
            case SqlKind.Bit:
                return ToLong(value) != 0 ? 1L : 0L;
            case SqlKind.Float: case SqlKind.Real:
                return ToDouble(value);
            case SqlKind.Decimal: case SqlKind.Money:
                // Decimal and money results come back as double, and the declared precision is
                // never checked, so a value too wide for it is kept here instead of raising the
                // arithmetic overflow error SQL Server gives.
                return (double)Math.Round(ToDecimal(value), type.Kind == SqlKind.Money ? 4 : type.Scale, MidpointRounding.AwayFromZero);
            case SqlKind.DateTime: case SqlKind.DateTime2: case SqlKind.DateTimeOffset:
                // datetime2 and datetimeoffset are stored with three fractional digits and no
                // offset, and datetime keeps exact milliseconds, unlike SQL Server, where
                // datetime2 holds up to seven digits, datetimeoffset carries its offset and
                // datetime rounds to steps of about 3 ms.
                return DateText(ToDate(value, style));
            case SqlKind.Date:
                return DateText(ToDate(value, style).Date);
            case SqlKind.Time:
                // Time values lose their fractional seconds here, while SQL Server's time type
                // keeps them, up to seven digits.
                return ToDate(value, style).ToString("HH:mm:ss", Invariant);
            case SqlKind.Guid:
                return Guid.TryParse(ToText(value), out var guid) ? guid.ToString().ToUpperInvariant() : throw new SqlError(8169, "Conversion failed when converting from a character string to uniqueidentifier.");
            case SqlKind.VarBinary:
                return value is byte[] ? value : System.Text.Encoding.Unicode.GetBytes(ToText(value));
            default:
                string text = value is string str && IsDateText(str) ? FormatDate(ToDate(str), style) : ToText(value);
                if (type.Length > 0 && text.Length > type.Length) text = text.Substring(0, type.Length);
                return text;
        }
    }

    /// <summary>
    /// Style 0 and unknown styles print a single-digit day after one space, while SQL Server pads
    /// the day to two characters, giving two spaces before a single-digit day.
    /// </summary>
    public static string FormatDate(DateTime date, int style) => style switch
    {
        101 => date.ToString("MM/dd/yyyy", Invariant),
        103 => date.ToString("dd/MM/yyyy", Invariant),
        104 => date.ToString("dd.MM.yyyy", Invariant),
        105 => date.ToString("dd-MM-yyyy", Invariant),
        108 => date.ToString("HH:mm:ss", Invariant),
        110 => date.ToString("MM-dd-yyyy", Invariant),
        112 => date.ToString("yyyyMMdd", Invariant),
        20 or 120 => date.ToString("yyyy-MM-dd HH:mm:ss", Invariant),
        21 or 121 => date.ToString("yyyy-MM-dd HH:mm:ss.fff", Invariant),
        23 => date.ToString("yyyy-MM-dd", Invariant),
        126 => date.ToString("yyyy-MM-ddTHH:mm:ss.fff", Invariant),
        _ => date.ToString("MMM d yyyy h:mmtt", Invariant),
    };
}
