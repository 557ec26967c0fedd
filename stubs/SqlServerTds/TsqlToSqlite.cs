// Part of the SQL Server stand-in (TdsServer.cs): the T-SQL forms the plug-ins send, put into SQLite's
// ([names], dbo., N'...', TOP n, OFFSET/FETCH, ISNULL, CONVERT, DATEADD/DATEDIFF/DATEPART, SCOPE_IDENTITY,
// WITH (NOLOCK), SET NOCOUNT, OBJECT_ID(.., 'P'), IF .. SELECT .. ELSE SELECT, db.schema.name, + of strings),
// and SQL Server's functions (GETDATE, GETUTCDATE, LEN, CHARINDEX, NEWID, ...) given to each connection.
using System;
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServerTds
{
    static class TsqlToSqlite
    {
        const RegexOptions I = RegexOptions.IgnoreCase;

        public static string Translate(string sql)
        {
            // Outside string literals: N'..' to '..', [name] to "name".
            var sb = new StringBuilder();
            for (int i = 0; i < sql.Length; i++)
            {
                char c = sql[i];
                if (c == '\'')
                {
                    int j = i + 1;
                    while (j < sql.Length && !(sql[j] == '\'' && (j + 1 >= sql.Length || sql[j + 1] != '\''))) j += sql[j] == '\'' ? 2 : 1;
                    sb.Append(sql, i, Math.Min(j, sql.Length - 1) - i + 1); i = j; continue;
                }
                if ((c == 'N' || c == 'n') && i + 1 < sql.Length && sql[i + 1] == '\'' && (i == 0 || !char.IsLetterOrDigit(sql[i - 1]) && sql[i - 1] != '_')) continue;
                if (c == '[') { int j = sql.IndexOf(']', i); sb.Append('"').Append(sql, i + 1, j - i - 1).Append('"'); i = j; continue; }
                sb.Append(c);
            }
            sql = sb.ToString();
            sql = Regex.Replace(sql, @"(\b\w+|""\w+"")?\.?(\bdbo\b|""dbo"")\.", "", I);
            sql = Regex.Replace(sql, @"\bWITH\s*\(\s*NOLOCK\s*\)|\(\s*NOLOCK\s*\)", "", I);
            sql = Regex.Replace(sql, @"\bSET\s+NOCOUNT\s+(ON|OFF)\s*;?", "", I);
            sql = Regex.Replace(sql, @"\bSCOPE_IDENTITY\s*\(\s*\)|@@IDENTITY\b", "last_insert_rowid()", I);
            sql = Regex.Replace(sql, @"\bISNULL\s*\(", "IFNULL(", I);
            sql = Regex.Replace(sql, @"\bCONVERT\s*\(\s*(\w+(\s*\(\s*(\d+|max)\s*(,\s*\d+\s*)?\))?)\s*,", "CONVERT_('$1',", I);
            sql = Regex.Replace(sql, @"\b(DATEADD|DATEDIFF|DATEPART|DATENAME)\s*\(\s*(\w+)\s*,", "$1('$2',", I);
            sql = Regex.Replace(sql, @"\bAS\s+(N?VARCHAR|N?CHAR)\s*\(\s*(\d+|max)\s*\)", "AS TEXT", I);
            sql = Regex.Replace(sql, @"\bAS\s+(SMALL)?DATETIME2?\s*(\(\s*\d+\s*\))?\s*\)", "AS TEXT)", I);
            sql = Regex.Replace(sql, @"\bAS\s+BIT\s*\)", "AS INTEGER)", I);
            sql = Regex.Replace(sql, @"\bOFFSET\s+(\S+)\s+ROWS?\s+FETCH\s+(NEXT|FIRST)\s+(\S+)\s+ROWS?\s+ONLY", "LIMIT $3 OFFSET $1", I);
            // A procedure's existence is its row in sys_procedures; IF c SELECT a ELSE SELECT b as a CASE.
            sql = Regex.Replace(sql, @"\bOBJECT_ID\s*\(\s*'(?:[^']*[.\[])?(\w+)\]?'\s*,\s*'P'\s*\)", "(SELECT name FROM sys_procedures WHERE name = '$1' COLLATE NOCASE)", I);
            sql = Regex.Replace(sql, @"^\s*IF\s+(.+?)\s+SELECT\s+(.+?)\s+ELSE\s+SELECT\s+(.+?)\s*;?\s*$", "SELECT CASE WHEN $1 THEN $2 ELSE $3 END", I | RegexOptions.Singleline);
            // db.schema.name of a schema other than dbo: the table "schema.name", found in its attached database.
            sql = Regex.Replace(sql, @"(?<![\w"".'])(?:[A-Za-z_]\w*|""\w+"")\.(?:([A-Za-z_]\w*)|""(\w+)"")\.(?:([A-Za-z_]\w*)|""(\w+)"")(?![\w""(])", "\"$1$2.$3$4\"");
            return Joins(Top(sql));
        }

        // SELECT [DISTINCT] TOP n / TOP (n) ... as SELECT ... LIMIT n, the query ending where its parenthesis closes,
        // at a ';' or at the end.
        static string Top(string sql)
        {
            var rx = new Regex(@"\bSELECT\s+(DISTINCT\s+)?TOP\s*(\(\s*([^)]+?)\s*\)|(\d+|@\w+))(\s+PERCENT)?\s+", I);
            for (var m = rx.Match(sql); m.Success; m = rx.Match(sql))
            {
                int depth = 0, end = sql.Length; bool q = false;
                for (int i = m.Index + m.Length; i < sql.Length; i++)
                {
                    char c = sql[i];
                    if (c == '\'') q = !q;
                    if (q) continue;
                    if (c == '(') depth++;
                    if (c == ')' && --depth < 0 || c == ';' && depth == 0) { end = i; break; }
                }
                string n = m.Groups[3].Success ? m.Groups[3].Value : m.Groups[4].Value;
                sql = sql.Substring(0, m.Index) + "SELECT " + m.Groups[1].Value + sql.Substring(m.Index + m.Length, end - m.Index - m.Length).TrimEnd() + " LIMIT " + n + " " + sql.Substring(end);
            }
            return sql;
        }

        // A + outside literals with a string literal beside it joins strings: ||.
        static string Joins(string sql)
        {
            var sb = new StringBuilder(sql);
            bool q = false; int lastEnd = -2;
            for (int i = 0; i < sb.Length; i++)
            {
                if (sb[i] == '\'') { if (q && i + 1 < sb.Length && sb[i + 1] == '\'') { i++; continue; } q = !q; if (!q) lastEnd = i; continue; }
                if (q || sb[i] != '+') continue;
                int j = i + 1; while (j < sb.Length && char.IsWhiteSpace(sb[j])) j++;
                int k = i - 1; while (k >= 0 && char.IsWhiteSpace(sb[k])) k--;
                if (k == lastEnd || j < sb.Length && sb[j] == '\'') { sb.Remove(i, 1).Insert(i, "||"); i++; }
            }
            return sb.ToString();
        }

        static DateTime D(object o) => o is DateTime d ? d : DateTime.Parse(Convert.ToString(o, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture);

        static DateTime Add(string part, long n, DateTime d)
        {
            switch (part.ToLowerInvariant())
            {
                case "year": case "yy": case "yyyy": return d.AddYears((int)n);
                case "month": case "mm": case "m": return d.AddMonths((int)n);
                case "day": case "dd": case "d": case "dy": case "y": return d.AddDays(n);
                case "week": case "wk": case "ww": return d.AddDays(7 * n);
                case "hour": case "hh": return d.AddHours(n);
                case "minute": case "mi": case "n": return d.AddMinutes(n);
                case "second": case "ss": case "s": return d.AddSeconds(n);
                // Any part not listed, such as quarter, adds n milliseconds here, where SQL Server
                // adds its own unit (three months per quarter).
                default: return d.AddMilliseconds(n);
            }
        }

        public static void AddFunctions(SqliteConnection c)
        {
            c.CreateFunction("GETDATE", () => TdsValues.DateText(DateTime.Now));
            c.CreateFunction("GETUTCDATE", () => TdsValues.DateText(DateTime.UtcNow));
            c.CreateFunction("SYSDATETIME", () => TdsValues.DateText(DateTime.Now));
            c.CreateFunction("NEWID", () => Guid.NewGuid().ToString().ToUpperInvariant());
            c.CreateFunction("LEN", (string s) => s?.TrimEnd().Length);
            // A value that is not a blob counts two bytes per character of its text, so the
            // integer 12345 gives 10 here, unlike SQL Server, where an int always gives 4.
            c.CreateFunction("DATALENGTH", (object o) => o == null ? (long?)null : o is byte[] b ? b.Length : Encoding.Unicode.GetByteCount(o.ToString()));
            c.CreateFunction("CHARINDEX", (string find, string s) => s == null || find == null ? (long?)null : s.IndexOf(find, StringComparison.OrdinalIgnoreCase) + 1);
            c.CreateFunction("DATEADD", (string part, long n, object d) => d == null ? null : TdsValues.DateText(Add(part, n, D(d))));
            c.CreateFunction("DATEDIFF", (string part, object a, object b) =>
            {
                if (a == null || b == null) return (long?)null;
                DateTime x = D(a), y = D(b);
                // Years, months and days count calendar boundaries as SQL Server does, but hours,
                // minutes and seconds truncate the elapsed span: 10:59 to 11:01 gives 0 hours here
                // and 1 in SQL Server. A week or quarter falls to the default and counts
                // milliseconds.
                switch (part.ToLowerInvariant())
                {
                    case "year": case "yy": case "yyyy": return y.Year - x.Year;
                    case "month": case "mm": case "m": return (y.Year - x.Year) * 12 + y.Month - x.Month;
                    case "day": case "dd": case "d": return (long)(y.Date - x.Date).TotalDays;
                    case "hour": case "hh": return (long)(y - x).TotalHours;
                    case "minute": case "mi": case "n": return (long)(y - x).TotalMinutes;
                    case "second": case "ss": case "s": return (long)(y - x).TotalSeconds;
                    default: return (long)(y - x).TotalMilliseconds;
                }
            });
            c.CreateFunction("DATEPART", (string part, object d) => d == null ? (long?)null : Part(part, D(d)));
            c.CreateFunction("CONVERT_", (string type, object v) => Convert_(type, v));
            // The style argument is accepted and ignored, so a converted date keeps the single
            // DateText form instead of the layout SQL Server picks for that style.
            c.CreateFunction("CONVERT_", (string type, object v, long style) => Convert_(type, v));
        }

        static long Part(string part, DateTime d)
        {
            switch (part.ToLowerInvariant())
            {
                case "year": case "yy": case "yyyy": return d.Year;
                case "month": case "mm": case "m": return d.Month;
                case "day": case "dd": case "d": return d.Day;
                case "hour": case "hh": return d.Hour;
                case "minute": case "mi": case "n": return d.Minute;
                case "weekday": case "dw": return (long)d.DayOfWeek + 1;
                // Parts not listed, such as week, quarter, dayofyear or millisecond, give the
                // second here instead of the part SQL Server returns.
                default: return d.Second;
            }
        }

        static object Convert_(string type, object v)
        {
            if (v == null) return null;
            string t = type.ToLowerInvariant();
            // A string that is not a whole number, such as 'abc' or '1.5', converts to 0 here,
            // where SQL Server raises a conversion error.
            if (t.Contains("int") || t == "bit") return v is string s ? (long.TryParse(s, out long n) ? n : 0L) : Convert.ToInt64(v);
            if (t.Contains("float") || t.Contains("decimal") || t.Contains("numeric") || t == "real" || t.Contains("money")) return Convert.ToDouble(v, CultureInfo.InvariantCulture);
            if (t == "date") return D(v).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
            if (t.Contains("date")) return TdsValues.DateText(D(v));
            if (v is byte[] b) return t.Contains("binary") ? (object)b : Encoding.UTF8.GetString(b);
            return t.Contains("binary") ? (object)Encoding.UTF8.GetBytes(v.ToString()) : Convert.ToString(v, CultureInfo.InvariantCulture);
        }
    }
}
