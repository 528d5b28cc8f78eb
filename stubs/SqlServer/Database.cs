// The SQL Server stand-in's database: SQLite in memory, loaded from schema/*.sql in name order, that
// runs the T-SQL the project sends after rewriting it (TOP n, ISNULL, [dbo].[x], (MAX), CONVERT(type, v),
// WITH (INDEX(..)), ALTER VIEW, EXEC proc @P=v, sp_helptext).
// A stored procedure is a table of its name: the columns named like its parameters ("@ID") are the
// keys, the other columns are what it returns, so EXEC P @ID=5 answers SELECT <others> FROM P WHERE "@ID"=5.
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

sealed class SqlError(int number, string message) : Exception(message)
{
    public int Number { get; } = number;
}

enum Kind { Int, BigInt, Decimal, Bit, DateTime, NVarChar }

sealed class Column
{
    public string Name;
    public Kind Kind;
    public int Scale;
    public bool Max;
}

/// <summary>A result set, or (Columns null) the count of rows a statement changed (-1: none).</summary>
sealed class Outcome
{
    public List<Column> Columns;
    public List<object[]> Rows = new();
    public int Count = -1;
}

sealed class Database
{
    const RegexOptions I = RegexOptions.IgnoreCase | RegexOptions.CultureInvariant | RegexOptions.Singleline;
    readonly SqliteConnection _db = new("Data Source=:memory:");

    public Database(string schemaDir)
    {
        _db.Open();
        Rakamyaziya.Register(_db);
        foreach (var file in Directory.GetFiles(schemaDir, "*.sql").Order(StringComparer.Ordinal))
            Run(File.ReadAllText(file), []);
    }

    /// <summary>Runs a batch; parameters are (name with @, value) as the client sent them.</summary>
    public List<Outcome> Run(string tsql, IList<(string Name, object Value)> parameters)
    {
        var literals = new List<string>();
        var masked = Mask(tsql, literals);
        var outcomes = new List<Outcome>();
        lock (_db)
        {
            try
            {
                foreach (var statement in masked.Split(';'))
                {
                    if (statement.Trim().Length == 0) continue;
                    foreach (var sql in Rewrite(statement, literals))
                        outcomes.Add(sql is Outcome o ? o : Execute(Unmask((string)sql, literals), parameters));
                }
            }
            catch (SqliteException ex)
            {
                // Every SQLite error comes back as number 50000 with SQLite's text, where SQL
                // Server gives each kind of error its own number, such as 208 for an unknown
                // object.
                throw new SqlError(50000, ex.Message);
            }
        }
        return outcomes;
    }

    /// <summary>Puts string literals and comments aside (as \u0001n\u0002) so rewriting and splitting leave them alone.</summary>
    static string Mask(string sql, List<string> literals)
    {
        var sb = new StringBuilder();
        for (int i = 0; i < sql.Length; i++)
        {
            int end = -1;
            if (sql[i] == '\'')
            {
                end = i + 1;
                while (end < sql.Length && (sql[end] != '\'' || end + 1 < sql.Length && sql[end + 1] == '\''))
                    end += sql[end] == '\'' ? 2 : 1;
                // N'..' is a Unicode literal in T-SQL; SQLite's literals are Unicode already.
                if (sb.Length > 0 && (sb[^1] == 'N' || sb[^1] == 'n') && (sb.Length == 1 || !char.IsLetterOrDigit(sb[^2]) && sb[^2] != '_'))
                    sb.Length--;
            }
            else if (sql[i] == '-' && i + 1 < sql.Length && sql[i + 1] == '-')
                end = sql.IndexOf('\n', i) < 0 ? sql.Length - 1 : sql.IndexOf('\n', i) - 1;
            else if (sql[i] == '/' && i + 1 < sql.Length && sql[i + 1] == '*')
                end = sql.IndexOf("*/", i + 2, StringComparison.Ordinal) < 0 ? sql.Length - 1 : sql.IndexOf("*/", i + 2, StringComparison.Ordinal) + 1;
            if (end < 0) { sb.Append(sql[i]); continue; }
            end = Math.Min(end, sql.Length - 1);
            literals.Add(sql.Substring(i, end - i + 1));
            sb.Append('\u0001').Append(literals.Count - 1).Append('\u0002');
            i = end;
        }
        return sb.ToString();
    }

    static string Unmask(string sql, List<string> literals) =>
        Regex.Replace(sql, "\u0001(\\d+)\u0002", m => literals[int.Parse(m.Groups[1].Value)]);

    /// <summary>One T-SQL statement (masked) as SQLite statements, or as outcomes answered here.</summary>
    IEnumerable<object> Rewrite(string s, List<string> literals)
    {
        s = Regex.Replace(s, @"(\[dbo\]|\bdbo)\s*\.\s*", "", I);
        s = Regex.Replace(s, @"\[(\w+)\]", "$1");
        s = Regex.Replace(s, @"\[([^\]]*)\]", "\"$1\"");
        s = Regex.Replace(s, @"\bISNULL\s*\(", "IFNULL(", I);
        s = Regex.Replace(s, @"\(\s*MAX\s*\)", "", I);
        s = Regex.Replace(s, @"\bWITH\s*\(\s*INDEX\s*\([^)]*\)\s*\)", "", I);
        s = Regex.Replace(s, @"\bCONVERT\s*\(\s*(\w+(?:\s*\(\s*\d+\s*(?:,\s*\d+\s*)?\))?)\s*,\s*([^(),]+?)\s*\)", "CAST($2 AS $1)", I);
        var top = Regex.Match(s, @"\bSELECT\s+TOP\s*\(?\s*(\d+)\s*\)?", I);
        if (top.Success)
            s = s.Remove(top.Index, top.Length).Insert(top.Index, "SELECT ") + " LIMIT " + top.Groups[1].Value;

        var exec = Regex.Match(s, @"^\s*EXEC(?:UTE)?\s+(\w+)(.*)$", I);
        var alter = Regex.Match(s, @"^\s*ALTER\s+VIEW\s+(""?\w+""?)", I);
        if (exec.Success && exec.Groups[1].Value.Equals("sp_helptext", StringComparison.OrdinalIgnoreCase))
            yield return HelpText(Unmask(exec.Groups[2].Value, literals).Trim().Trim('\'', '[', ']', '"'));
        else if (exec.Success)
        {
            var args = new List<(string, string)>();
            foreach (var arg in exec.Groups[2].Value.Split(',', StringSplitOptions.TrimEntries | StringSplitOptions.RemoveEmptyEntries))
            {
                var named = Regex.Match(arg, @"^(@\w+)\s*=\s*(.+)$", I);
                args.Add(named.Success ? (named.Groups[1].Value, named.Groups[2].Value) : (null, arg));
            }
            yield return ProcQuery(exec.Groups[1].Value, args);
        }
        else if (alter.Success)
        {
            yield return "DROP VIEW IF EXISTS " + alter.Groups[1].Value;
            yield return "CREATE VIEW " + s.Substring(alter.Groups[1].Index);
        }
        else
            yield return s;
    }

    /// <summary>The SELECT that answers EXEC name with (parameter or null, value expression) arguments.</summary>
    string ProcQuery(string name, IList<(string Name, string Value)> args)
    {
        var columns = new List<string>();
        using (var cmd = new SqliteCommand($"SELECT name FROM pragma_table_info('{name.Replace("'", "''")}')", _db))
        using (var r = cmd.ExecuteReader())
            while (r.Read()) columns.Add(r.GetString(0));
        if (columns.Count == 0) throw new SqlError(2812, $"Could not find stored procedure '{name}'.");
        var keys = columns.Where(c => c.StartsWith('@')).ToList();
        if (args.Count > keys.Count) throw new SqlError(8144, $"Procedure or function {name} has too many arguments specified.");
        var where = args.Select((a, i) => $"\"{a.Name ?? keys[i]}\" = {a.Value}");
        // Arguments that are left out filter nothing here, where SQL Server rejects a call that
        // omits a parameter with no default.
        return $"SELECT {string.Join(", ", columns.Except(keys).Select(c => $"\"{c}\""))} FROM \"{name}\""
            + (args.Count > 0 ? " WHERE " + string.Join(" AND ", where) : "");
    }

    /// <summary>sp_helptext: the view's text, a row per line, each line with its line break.</summary>
    Outcome HelpText(string name)
    {
        name = Regex.Replace(name, @"^(\[?dbo\]?\.)", "", I).Trim('[', ']');
        // Only views are found, and their text is what SQLite stored after the rewriting above, so
        // an altered view reads CREATE VIEW; SQL Server's sp_helptext also covers procedures,
        // functions and triggers.
        using var cmd = new SqliteCommand("SELECT sql FROM sqlite_master WHERE type = 'view' AND name = @n COLLATE NOCASE", _db);
        cmd.Parameters.AddWithValue("@n", name);
        if (cmd.ExecuteScalar() is not string text)
            throw new SqlError(15009, $"The object '{name}' does not exist in database or is invalid for this operation.");
        var outcome = new Outcome { Columns = [new Column { Name = "Text", Kind = Kind.NVarChar }] };
        foreach (Match line in Regex.Matches(text, @"[^\n]*\n|[^\n]+$"))
            outcome.Rows.Add([line.Value]);
        return outcome;
    }

    Outcome Execute(string sql, IList<(string Name, object Value)> parameters)
    {
        using var cmd = new SqliteCommand(sql, _db);
        // A decimal is bound as a double, so digits beyond a double's precision change, unlike SQL
        // Server, which keeps a decimal parameter exact.
        foreach (var (name, value) in parameters)
            cmd.Parameters.AddWithValue(name, value switch
            {
                null => DBNull.Value,
                decimal d => (double)d,
                DateTime t => t.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture),
                bool b => b ? 1 : 0,
                _ => value
            });
        using var r = cmd.ExecuteReader();
        if (r.FieldCount == 0) return new Outcome { Count = r.RecordsAffected };
        var schema = r.GetSchemaTable();
        var declared = Enumerable.Range(0, r.FieldCount).Select(i => Declared(r, schema, i)).ToArray();
        var outcome = new Outcome();
        while (r.Read())
        {
            var row = new object[r.FieldCount];
            r.GetValues(row);
            outcome.Rows.Add(row);
        }
        outcome.Columns = Enumerable.Range(0, r.FieldCount).Select(i => Describe(r.GetName(i), declared[i], outcome.Rows.Select(x => x[i]).Where(v => v is not DBNull).ToList())).ToList();
        return outcome;
    }

    /// <summary>A column's declared type with its size, e.g. DECIMAL(18, 8), or "" for an expression.</summary>
    string Declared(SqliteDataReader r, System.Data.DataTable schema, int i)
    {
        var table = schema.Rows[i]["BaseTableName"] as string;
        using var cmd = new SqliteCommand("SELECT type FROM pragma_table_info(@t) WHERE name = @c COLLATE NOCASE", _db);
        cmd.Parameters.AddWithValue("@t", table ?? "");
        cmd.Parameters.AddWithValue("@c", schema.Rows[i]["BaseColumnName"] as string ?? "");
        var name = (cmd.ExecuteScalar() as string ?? r.GetDataTypeName(i)).ToUpperInvariant();
        return name is "INTEGER" or "REAL" or "TEXT" or "BLOB" ? "" : name;
    }

    /// <summary>The SQL Server type of a column: from its declared type, else from the values it holds.</summary>
    static Column Describe(string name, string declared, List<object> values)
    {
        // An expression's type is guessed from this result's values, so an all-null or empty one
        // is NVARCHAR, and one query can report INT once and BIGINT another time; SQL Server types
        // it from the expression itself.
        var c = new Column { Name = name, Kind = Kind.NVarChar };
        var size = Regex.Match(declared, @"\(\s*\d+\s*,\s*(\d+)\s*\)");
        if (declared.StartsWith("BIT")) c.Kind = Kind.Bit;
        else if (declared.StartsWith("BIGINT")) c.Kind = Kind.BigInt;
        else if (declared.Contains("INT")) c.Kind = Kind.Int;
        else if (declared.StartsWith("DECIMAL") || declared.StartsWith("NUMERIC"))
            (c.Kind, c.Scale) = (Kind.Decimal, size.Success ? int.Parse(size.Groups[1].Value) : 0);
        else if (declared.StartsWith("MONEY")) (c.Kind, c.Scale) = (Kind.Decimal, 4);
        else if (declared.Contains("DATE")) c.Kind = Kind.DateTime;
        else if (declared.Length == 0 && values.Count > 0 && values.All(v => v is long))
            c.Kind = values.All(v => (long)v is >= int.MinValue and <= int.MaxValue) ? Kind.Int : Kind.BigInt;
        else if (declared.Length == 0 && values.Count > 0 && values.All(v => v is long or double))
            c.Kind = Kind.Decimal;
        if (c.Kind == Kind.Decimal && declared.Length == 0)
            c.Scale = values.Select(v => (int)decimal.Round(Convert.ToDecimal(v, CultureInfo.InvariantCulture), 10).Scale).DefaultIfEmpty(0).Max();
        // MAX is reported only when a value in this result passes 4000 characters, not from the
        // column's declared size.
        c.Max = c.Kind == Kind.NVarChar && values.Any(v => Convert.ToString(v, CultureInfo.InvariantCulture).Length > 4000);
        return c;
    }
}
