// T-SQL's built-in functions, registered on each SQLite connection of the SQL Server stand-in.
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

/// <summary>
/// Registers a SQLite collation and scalar functions that mirror T-SQL built-ins, so that queries
/// can call the tsql_ functions, like and the CI collation. Each registered lambda turns DBNull
/// into null through N, returns null on null input for most functions, and hands the work to a
/// private helper. For the date helpers, Part maps datepart names and abbreviations to one
/// canonical name, and an unknown name raises SqlError 155.
/// </summary>
public static class Functions
{
    static readonly CultureInfo Invariant = CultureInfo.InvariantCulture;

    static object N(object value) => value is DBNull ? null : value;

    public static void Register(SqliteConnection connection, Func<DateTime> now)
    {
        connection.CreateCollation("CI", (a, b) => string.Compare(a.TrimEnd(' '), b.TrimEnd(' '), StringComparison.OrdinalIgnoreCase));
        connection.CreateFunction<object, object, object>("tsql_add", (a, b) => Add(N(a), N(b)));
        connection.CreateFunction<object, object, object>("tsql_sub", (a, b) => Subtract(N(a), N(b)));
        connection.CreateFunction("tsql_getdate", () => Values.DateText(now()));
        connection.CreateFunction("tsql_getutcdate", () => Values.DateText(now().ToUniversalTime()));
        connection.CreateFunction<string, object, object, object>("tsql_convert", (type, value, style) => Values.ConvertTo(SqlType.FromDeclared(type), N(value), N(style) == null ? 0 : (int)Values.ToLong(style)));
        connection.CreateFunction<string, object, object, object>("tsql_dateadd", (part, n, d) => N(n) == null || N(d) == null ? null : Values.DateText(DateAdd(part, Values.ToDouble(n), Values.ToDate(d))));
        connection.CreateFunction<string, object, object, object>("tsql_datediff", (part, a, b) => N(a) == null || N(b) == null ? null : DateDiff(part, Values.ToDate(a), Values.ToDate(b)));
        connection.CreateFunction<string, object, object>("tsql_datename", (part, d) => N(d) == null ? null : DateName(part, Values.ToDate(d)));
        connection.CreateFunction<string, object, object>("tsql_datepart", (part, d) => N(d) == null ? null : DatePart(part, Values.ToDate(d)));
        connection.CreateFunction<object, object>("tsql_len", s => N(s) == null ? null : (long)Values.ToText(s).TrimEnd(' ').Length);
        // DATALENGTH here counts every string as two bytes per character and every other
        // non-binary value as 8 bytes, whereas SQL Server gives one byte per character for varchar
        // and the type's own size for other types, such as 4 for int.
        connection.CreateFunction<object, object>("tsql_datalength", s => N(s) switch { null => null, byte[] b => (long)b.Length, string t => (long)t.Length * 2, _ => 8L });
        connection.CreateFunction<object, object, object, object>("tsql_substring", (s, start, length) => N(s) == null || N(start) == null || N(length) == null ? null : Substring(Values.ToText(s), (int)Values.ToLong(start), (int)Values.ToLong(length)));
        connection.CreateFunction<object, object, object, object>("tsql_replace", (s, find, with) => N(s) == null || N(find) == null || N(with) == null ? null : Replace(Values.ToText(s), Values.ToText(find), Values.ToText(with)));
        connection.CreateFunction<object, object>("tsql_lower", s => N(s) == null ? null : Values.ToText(s).ToLowerInvariant());
        connection.CreateFunction<object, object>("tsql_upper", s => N(s) == null ? null : Values.ToText(s).ToUpperInvariant());
        connection.CreateFunction<object, object, object>("tsql_left", (s, n) => N(s) == null || N(n) == null ? null : Left(Values.ToText(s), (int)Values.ToLong(n)));
        connection.CreateFunction<object, object, object>("tsql_right", (s, n) => N(s) == null || N(n) == null ? null : Right(Values.ToText(s), (int)Values.ToLong(n)));
        connection.CreateFunction<object, object, object>("tsql_charindex", (find, s) => CharIndex(N(find), N(s), 1));
        connection.CreateFunction<object, object, object, object>("tsql_charindex", (find, s, start) => CharIndex(N(find), N(s), N(start) == null ? 1 : (int)Values.ToLong(start)));
        connection.CreateFunction<object, object, object>("tsql_format", (value, format) => N(value) == null ? null : Format(N(value), Values.ToText(format)));
        connection.CreateFunction("tsql_newid", () => Guid.NewGuid().ToString().ToUpperInvariant());
        connection.CreateFunction<object, object>("tsql_isnumeric", v => N(v) switch { null => 0L, long or double or decimal => 1L, var t => double.TryParse(Values.ToText(t), NumberStyles.Any, Invariant, out _) ? 1L : 0L });
        connection.CreateFunction<object, object, object, object, object>("tsql_stuff", (s, start, length, insert) => N(s) == null ? null : Stuff(Values.ToText(s), (int)Values.ToLong(start), (int)Values.ToLong(length), Values.ToText(N(insert)) ?? ""));
        // Takes exactly two arguments, while SQL Server's CONCAT accepts two or more.
        connection.CreateFunction<object, object, object>("tsql_concat", (a, b) => (Values.ToText(N(a)) ?? "") + (Values.ToText(N(b)) ?? ""));
        connection.CreateFunction<object, object>("tsql_floor", v => N(v) switch { null => null, long l => l, var x => Math.Floor(Values.ToDouble(x)) });
        connection.CreateFunction<object, object>("tsql_ceiling", v => N(v) switch { null => null, long l => l, var x => Math.Ceiling(Values.ToDouble(x)) });
        connection.CreateFunction<object, object>("tsql_objname", v => N(v) == null ? null : ObjectName(Values.ToText(v)));
        connection.CreateFunction<object, object, object>("like", (pattern, value) => Like(N(pattern), N(value), null));
        connection.CreateFunction<object, object, object, object>("like", (pattern, value, escape) => Like(N(pattern), N(value), Values.ToText(N(escape))));
        // A long is returned unchanged whatever digits says, so ROUND(1234, -2) stays 1234 here,
        // while SQL Server gives 1200.
        connection.CreateFunction<object, object, object>("tsql_round", (v, digits) => N(v) switch { null => null, long l => l, var x => Math.Round(Values.ToDouble(x), (int)Values.ToLong(digits), MidpointRounding.AwayFromZero) });
    }

    /// <summary>The last part of a possibly bracketed, schema-qualified name.</summary>
    public static string ObjectName(string name)
    {
        var parts = Regex.Matches(name.Trim(), @"\[([^\]]*)\]|""([^""]*)""|([^.\s]+)");
        if (parts.Count == 0) return name;
        var last = parts[^1];
        return last.Groups[1].Success ? last.Groups[1].Value : last.Groups[2].Success ? last.Groups[2].Value : last.Groups[3].Value;
    }

    static object Add(object a, object b)
    {
        if (a == null || b == null) return null;
        bool dateA = a is string sa && Values.IsDateText(sa), dateB = b is string sb && Values.IsDateText(sb);
        if (dateA && !(b is string)) return Values.DateText(Values.ToDate(a).AddDays(Values.ToDouble(b)));
        if (dateB && !(a is string)) return Values.DateText(Values.ToDate(b).AddDays(Values.ToDouble(a)));
        if (a is string && b is string) return (string)a + (string)b;
        if (a is byte[] ba && b is byte[] bb) return ba.Concat(bb).ToArray();
        if (a is long la && b is long lb) return la + lb;
        if (a is string || b is string)
        {
            // The string is converted to the number's type, as SQL Server's type precedence does.
            var number = a is string ? b : a;
            var text = (string)(a is string ? a : b);
            if (number is long l) return l + Values.ToLong(text);
            return Values.ToDouble(number) + Values.ToDouble(text);
        }
        return Values.ToDouble(a) + Values.ToDouble(b);
    }

    static object Subtract(object a, object b)
    {
        if (a == null || b == null) return null;
        if (a is string sa && Values.IsDateText(sa))
        {
            if (b is string sb && Values.IsDateText(sb)) return Values.DateText(new DateTime(1900, 1, 1) + (Values.ToDate(a) - Values.ToDate(b)));
            return Values.DateText(Values.ToDate(a).AddDays(-Values.ToDouble(b)));
        }
        if (a is long la && b is long lb) return la - lb;
        if ((a is long || b is long) && (a is string || b is string) && !(a is double || b is double)) return Values.ToLong(a) - Values.ToLong(b);
        return Values.ToDouble(a) - Values.ToDouble(b);
    }

    static string Part(string part) => part.ToLowerInvariant() switch
    {
        "year" or "yy" or "yyyy" => "year",
        "quarter" or "qq" or "q" => "quarter",
        "month" or "mm" or "m" => "month",
        "dayofyear" or "dy" or "y" => "dayofyear",
        "day" or "dd" or "d" => "day",
        "week" or "wk" or "ww" => "week",
        "weekday" or "dw" or "w" => "weekday",
        "hour" or "hh" => "hour",
        "minute" or "mi" or "n" => "minute",
        "second" or "ss" or "s" => "second",
        "millisecond" or "ms" => "millisecond",
        _ => throw new SqlError(155, $"'{part}' is not a recognized datepart option."),
    };

    static DateTime DateAdd(string part, double n, DateTime date) => Part(part) switch
    {
        "year" => date.AddYears((int)n),
        "quarter" => date.AddMonths((int)n * 3),
        "month" => date.AddMonths((int)n),
        "week" => date.AddDays((int)n * 7),
        "hour" => date.AddHours((int)n),
        "minute" => date.AddMinutes((int)n),
        "second" => date.AddSeconds((int)n),
        "millisecond" => date.AddMilliseconds((int)n),
        _ => date.AddDays((int)n),
    };

    static long DateDiff(string part, DateTime a, DateTime b) => Part(part) switch
    {
        "year" => b.Year - a.Year,
        "quarter" => (b.Year - a.Year) * 4 + (b.Month - 1) / 3 - (a.Month - 1) / 3,
        "month" => (b.Year - a.Year) * 12 + b.Month - a.Month,
        "week" => (long)Math.Floor((b.Date.AddDays(-(int)b.DayOfWeek) - a.Date.AddDays(-(int)a.DayOfWeek)).TotalDays / 7),
        "hour" => (long)(Trunc(b, TimeSpan.TicksPerHour) - Trunc(a, TimeSpan.TicksPerHour)).TotalHours,
        "minute" => (long)(Trunc(b, TimeSpan.TicksPerMinute) - Trunc(a, TimeSpan.TicksPerMinute)).TotalMinutes,
        "second" => (long)(Trunc(b, TimeSpan.TicksPerSecond) - Trunc(a, TimeSpan.TicksPerSecond)).TotalSeconds,
        "millisecond" => (long)(b - a).TotalMilliseconds,
        _ => (long)(b.Date - a.Date).TotalDays,
    };

    static DateTime Trunc(DateTime value, long unit) => new(value.Ticks - value.Ticks % unit);

    static long DatePart(string part, DateTime date) => Part(part) switch
    {
        "year" => date.Year,
        "quarter" => (date.Month - 1) / 3 + 1,
        "month" => date.Month,
        "dayofyear" => date.DayOfYear,
        "week" => Invariant.Calendar.GetWeekOfYear(date, CalendarWeekRule.FirstDay, DayOfWeek.Sunday),
        "weekday" => (int)date.DayOfWeek + 1,
        "hour" => date.Hour,
        "minute" => date.Minute,
        "second" => date.Second,
        "millisecond" => date.Millisecond,
        _ => date.Day,
    };

    static string DateName(string part, DateTime date) => Part(part) switch
    {
        "month" => date.ToString("MMMM", Invariant),
        "weekday" => date.ToString("dddd", Invariant),
        _ => DatePart(part, date).ToString(Invariant),
    };

    static string Substring(string s, int start, int length)
    {
        if (length < 0) throw new SqlError(537, "Invalid length parameter passed to the LEFT or SUBSTRING function.");
        int end = start + length;
        start = Math.Max(start, 1);
        if (end <= start || start > s.Length) return "";
        return s.Substring(start - 1, Math.Min(end, s.Length + 1) - start);
    }

    static string Replace(string s, string find, string with) => find == "" ? s : Regex.Replace(s, Regex.Escape(find), with.Replace("$", "$$"), RegexOptions.IgnoreCase);
    static string Left(string s, int n) => n < 0 ? throw new SqlError(536, "Invalid length parameter passed to the left function.") : s.Substring(0, Math.Min(n, s.Length));
    static string Right(string s, int n) => n < 0 ? throw new SqlError(536, "Invalid length parameter passed to the right function.") : s.Substring(s.Length - Math.Min(n, s.Length));

    static object CharIndex(object find, object s, int start)
    {
        if (find == null || s == null) return null;
        string text = Values.ToText(s);
        start = Math.Max(start, 1);
        if (start > text.Length) return 0L;
        return (long)(text.IndexOf(Values.ToText(find), start - 1, StringComparison.OrdinalIgnoreCase) + 1);
    }

    static string Stuff(string s, int start, int length, string insert)
    {
        if (start < 1 || start > s.Length || length < 0) return null;
        return s.Substring(0, start - 1) + insert + s.Substring(Math.Min(s.Length, start - 1 + length));
    }

    static string Format(object value, string format)
    {
        if (value is string s && Values.IsDateText(s)) return Values.ToDate(s).ToString(format, Invariant);
        if (value is long l) return l.ToString(format, Invariant);
        if (value is double d) return d.ToString(format, Invariant);
        return Values.ToText(value);
    }

    static object Like(object pattern, object value, string escape)
    {
        if (pattern == null || value == null) return null;
        var regex = new StringBuilder("^");
        string p = Values.ToText(pattern);
        for (int i = 0; i < p.Length; i++)
        {
            char c = p[i];
            if (escape != null && escape.Length == 1 && c == escape[0] && i + 1 < p.Length) { regex.Append(Regex.Escape(p[++i].ToString())); continue; }
            switch (c)
            {
                case '%': regex.Append(".*"); break;
                case '_': regex.Append('.'); break;
                case '[':
                    int close = p.IndexOf(']', i + 1);
                    if (close < 0) { regex.Append(@"\["); break; }
                    string set = p.Substring(i + 1, close - i - 1);
                    bool negate = set.StartsWith('^');
                    if (negate) set = set.Substring(1);
                    regex.Append('[').Append(negate ? "^" : "").Append(set.Replace(@"\", @"\\").Replace("[", @"\[")).Append(']');
                    i = close;
                    break;
                default: regex.Append(Regex.Escape(c.ToString())); break;
            }
        }
        regex.Append('$');
        return Regex.IsMatch(Values.ToText(value), regex.ToString(), RegexOptions.IgnoreCase | RegexOptions.Singleline) ? 1L : 0L;
    }
}
