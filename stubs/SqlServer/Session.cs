// Stand-in for Microsoft SQL Server: the databases and one connection's SQL work (see Program.cs).
// The SQL Server dialect that the project sends is turned into SQLite's here, statement by statement.
using System.Globalization;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

public class Server
{
    public readonly string DataDir, User, Password;

    public Server(string dataDir, string user, string password)
    {
        DataDir = dataDir; User = user; Password = password;
        Directory.CreateDirectory(dataDir);
        new Session(this, "master", true).Dispose();
    }

    public string PathOf(string name) => Path.Combine(DataDir, name + ".db");

    public bool Exists(string name) =>
        name.IndexOfAny(new[] { '/', '\\', '.' }) < 0 && File.Exists(PathOf(name));

    public IEnumerable<string> Databases() =>
        new[] { "master" }.Concat(Directory.GetFiles(DataDir, "*.db").Select(Path.GetFileNameWithoutExtension)
            .Where(n => !n.Equals("master", StringComparison.OrdinalIgnoreCase)).OrderBy(n => n, StringComparer.OrdinalIgnoreCase));

    // Creates database NAME from a T-SQL script (batches split by GO) when it does not exist yet.
    public void Init(string name, string scriptFile)
    {
        if (Exists(name)) return;
        using (var s = new Session(this, name, true))
        {
            string script = File.ReadAllText(scriptFile);
            foreach (var batch in System.Text.RegularExpressions.Regex.Split(script, @"^\s*GO\s*$",
                System.Text.RegularExpressions.RegexOptions.Multiline | System.Text.RegularExpressions.RegexOptions.IgnoreCase))
            {
                if (batch.Trim().Length == 0) continue;
                if (!s.Run(batch, null, new TokenWriter(), false))
                {
                    s.Dispose();
                    SqliteConnection.ClearAllPools();
                    File.Delete(PathOf(name));
                    throw new Exception(scriptFile + ": " + s.LastError);
                }
            }
        }
    }
}

public class ResultSet
{
    public string[] Names, DeclTypes;
    public List<object[]> Rows = new List<object[]>();
}

public class SqlError : Exception
{
    public readonly int Number;
    public SqlError(int number, string message) : base(message) { Number = number; }
}

public class Tok
{
    public char K; // w word, v variable, s string, n number, i quoted name, p punctuation
    public string T;
    public int Pos;
    public string L => T.ToLowerInvariant();
    public Tok(char k, string t, int pos) { K = k; T = t; Pos = pos; }
}

public class Session : IDisposable
{
    static readonly string[] Catalog = { "sysobjects", "syscolumns", "systypes", "sysdatabases", "__procs" };
    static readonly (string Name, int XType, int Length)[] Types =
    {
        ("int", 56, 4), ("bigint", 127, 8), ("smallint", 52, 2), ("tinyint", 48, 1), ("bit", 104, 1), ("float", 62, 8),
        ("real", 59, 4), ("decimal", 106, 9), ("numeric", 108, 9), ("money", 60, 8), ("datetime", 61, 8),
        ("nvarchar", 231, 2), ("varchar", 167, 1), ("nchar", 239, 2), ("char", 175, 1), ("ntext", 99, 16), ("text", 35, 16)
    };
    static readonly HashSet<string> StatementStarts = new HashSet<string>
        { "select", "insert", "update", "delete", "declare", "set", "if", "create", "drop", "alter", "exec", "execute" };

    readonly Server server;
    readonly string database;
    readonly SqliteConnection conn;
    SqliteTransaction tx;
    long catalogVersion = -1;
    Dictionary<string, object> vars = new Dictionary<string, object>();
    Dictionary<string, string> varTypes = new Dictionary<string, string>();
    public string LastError;

    public Session(Server server, string database, bool create = false)
    {
        this.server = server;
        this.database = database;
        conn = new SqliteConnection(new SqliteConnectionStringBuilder
        {
            DataSource = server.PathOf(database),
            Mode = create ? SqliteOpenMode.ReadWriteCreate : SqliteOpenMode.ReadWrite,
            DefaultTimeout = 30
        }.ToString());
        conn.Open();
        Sql("pragma journal_mode=wal");
        // Keyed as SQL Server's catalog is clustered, so that a table's columns come in their order.
        Sql("create table if not exists sysobjects(id integer primary key, name text collate nocase, xtype text collate nocase)");
        Sql("create table if not exists syscolumns(id integer, name text collate nocase, xtype integer, length integer, colorder integer, primary key(id, colorder)) without rowid");
        Sql("create table if not exists systypes(name text collate nocase, xtype integer)");
        Sql("create table if not exists __procs(name text collate nocase primary key, params text, body text)");
        // In this stub sysdatabases exists only in master. SQL Server exposes sysdatabases from
        // any database, so the same query against another database fails here.
        if (database == "master")
            Sql("create table if not exists sysdatabases(dbid integer, name text collate nocase)");
    }

    public void Dispose()
    {
        tx?.Dispose();
        conn.Dispose();
    }

    public void Reset()
    {
        Rollback();
        vars.Clear();
        varTypes.Clear();
    }

    public void Begin() { tx ??= conn.BeginTransaction(); }
    public void Commit() { tx?.Commit(); tx = null; }
    public void Rollback() { tx?.Rollback(); tx = null; }

    // A command on this connection, inside its transaction when one is open; args bind as @p0, @p1, ...
    SqliteCommand Command(string sql, params object[] args)
    {
        var cmd = conn.CreateCommand();
        cmd.Transaction = tx;
        cmd.CommandText = sql;
        for (int i = 0; i < args.Length; i++) cmd.Parameters.AddWithValue("@p" + i, args[i] ?? DBNull.Value);
        return cmd;
    }

    void Sql(string sql, params object[] args)
    {
        using var cmd = Command(sql, args);
        cmd.ExecuteNonQuery();
    }

    List<object[]> Query(string sql, params object[] args)
    {
        using var cmd = Command(sql, args);
        using var r = cmd.ExecuteReader();
        var rows = new List<object[]>();
        while (r.Read())
        {
            var row = new object[r.FieldCount];
            r.GetValues(row);
            rows.Add(row);
        }
        return rows;
    }

    public static string Text(object v) => v is IFormattable f ? f.ToString(null, CultureInfo.InvariantCulture) : Convert.ToString(v);

    // The catalog tables are computed from SQLite's own schema whenever that schema has changed.
    void RefreshCatalog(List<Tok> statement)
    {
        if (database == "master" && statement.Any(t => t.L == "sysdatabases"))
        {
            Sql("delete from sysdatabases");
            int id = 1;
            foreach (var name in server.Databases()) Sql("insert into sysdatabases values(@p0, @p1)", id++, name);
        }
        long version = (long)Query("pragma schema_version")[0][0];
        if (version == catalogVersion) return;
        Sql("delete from sysobjects"); Sql("delete from syscolumns"); Sql("delete from systypes");
        foreach (var t in Types) Sql("insert into systypes values(@p0, @p1)", t.Name, t.XType);
        foreach (var o in Query("select rowid, name, type from sqlite_master where type in ('table', 'view') order by rowid"))
        {
            string name = (string)o[1];
            if (name.StartsWith("sqlite_") || Catalog.Contains(name)) continue;
            Sql("insert into sysobjects values(@p0, @p1, @p2)", o[0], name, (string)o[2] == "table" ? "U" : "V");
            foreach (var c in Query("select cid, name, type from pragma_table_info(@p0)", name))
            {
                var decl = ((string)c[2]).ToLowerInvariant();
                string word = new string(decl.TakeWhile(char.IsLetter).ToArray());
                var type = Types.FirstOrDefault(t => t.Name == word);
                if (word == "integer") type = Types[0];
                if (type.Name == null) type = Types.First(t => t.Name == "nvarchar");
                int length = type.Length;
                var size = System.Text.RegularExpressions.Regex.Match(decl, @"\((\d+)");
                if (size.Success && (type.Name.EndsWith("char"))) length *= int.Parse(size.Groups[1].Value);
                Sql("insert into syscolumns values(@p0, @p1, @p2, @p3, @p4)", o[0], c[1], type.XType, length, (long)c[0] + 1);
            }
        }
        catalogVersion = version;
    }

    public static List<Tok> Tokenize(string sql)
    {
        var list = new List<Tok>();
        int i = 0;
        while (i < sql.Length)
        {
            char c = sql[i];
            int start = i;
            if (char.IsWhiteSpace(c)) { i++; continue; }
            if (c == '-' && i + 1 < sql.Length && sql[i + 1] == '-') { while (i < sql.Length && sql[i] != '\n') i++; continue; }
            if (c == '/' && i + 1 < sql.Length && sql[i + 1] == '*')
            {
                int end = sql.IndexOf("*/", i + 2, StringComparison.Ordinal);
                i = end < 0 ? sql.Length : end + 2;
                continue;
            }
            if (c == '\'' || ((c == 'N' || c == 'n') && i + 1 < sql.Length && sql[i + 1] == '\''))
            {
                if (c != '\'') i++;
                int from = i++;
                while (i < sql.Length && !(sql[i] == '\'' && (i + 1 >= sql.Length || sql[i + 1] != '\''))) i += sql[i] == '\'' ? 2 : 1;
                i++;
                list.Add(new Tok('s', sql.Substring(from, Math.Min(i, sql.Length) - from), start));
            }
            else if (c == '[' || c == '"')
            {
                // A bracketed name ends at the first ], unlike SQL Server, where ]] inside
                // brackets stands for one ].
                int end = sql.IndexOf(c == '[' ? ']' : '"', i + 1);
                i = end < 0 ? sql.Length : end + 1;
                list.Add(new Tok('i', sql.Substring(start, i - start), start));
            }
            else if (c == '@' || char.IsLetter(c) || c == '_' || c == '#')
            {
                i++;
                while (i < sql.Length && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_' || sql[i] == '$' || sql[i] == '#' || sql[i] == '@')) i++;
                list.Add(new Tok(c == '@' ? 'v' : 'w', sql.Substring(start, i - start), start));
            }
            else if (char.IsDigit(c))
            {
                while (i < sql.Length && (char.IsDigit(sql[i]) || sql[i] == '.')) i++;
                list.Add(new Tok('n', sql.Substring(start, i - start), start));
            }
            else
            {
                string two = i + 1 < sql.Length ? sql.Substring(i, 2) : "";
                i += two == "<=" || two == ">=" || two == "<>" || two == "!=" || two == "||" ? 2 : 1;
                list.Add(new Tok('p', sql.Substring(start, i - start), start));
            }
        }
        return list;
    }

    // Statements of a batch follow each other with no semicolon: a new one starts at a statement keyword
    // outside parentheses (a procedure's body is the rest of its batch).
    static List<List<Tok>> Split(List<Tok> tokens)
    {
        var result = new List<List<Tok>>();
        var current = new List<Tok>();
        int depth = 0;
        foreach (var t in tokens)
        {
            if (t.T == ";" && depth == 0) { if (current.Count > 0) result.Add(current); current = new List<Tok>(); continue; }
            if (t.T == "(") depth++;
            if (t.T == ")") depth--;
            bool proc = current.Count > 1 && current[0].L == "create" && (current[1].L == "procedure" || current[1].L == "proc");
            if (depth == 0 && t.K == 'w' && current.Count > 0 && !proc && StatementStarts.Contains(t.L))
            {
                string prev = current[^1].L;
                bool continues = (t.L == "select" && (prev == "union" || prev == "all" || prev == "as" || prev == "except" || prev == "intersect"))
                    || (t.L == "set" && current[0].L == "update");
                if (!continues) { result.Add(current); current = new List<Tok>(); }
            }
            current.Add(t);
        }
        if (current.Count > 0) result.Add(current);
        return result;
    }

    static int EndOfScope(List<Tok> tokens, int from)
    {
        int depth = 0;
        for (int j = from; j < tokens.Count; j++)
        {
            if (tokens[j].T == "(") depth++;
            else if (tokens[j].T == ")") { if (depth == 0) return j; depth--; }
        }
        return tokens.Count;
    }

    // SQL Server's dialect to SQLite's: TOP n to LIMIT n, dbo., N'..', functions; variables become parameters.
    static string Rewrite(List<Tok> input, HashSet<string> used)
    {
        var tokens = new List<Tok>(input);
        for (int i = 0; i < tokens.Count; i++)
        {
            // Only TOP followed by a plain number becomes LIMIT. TOP (10) and TOP (@n), which SQL
            // Server accepts, reach SQLite unchanged.
            if (tokens[i].L == "select" && i + 2 < tokens.Count && tokens[i + 1].L == "top" && tokens[i + 2].K == 'n')
            {
                var limit = tokens[i + 2];
                tokens.RemoveRange(i + 1, 2);
                int end = EndOfScope(tokens, i + 1);
                tokens.Insert(end, new Tok('w', "limit " + limit.T, 0));
            }
        }
        var sb = new System.Text.StringBuilder();
        for (int i = 0; i < tokens.Count; i++)
        {
            // LEN becomes SQLite's length, which counts trailing spaces that SQL Server's LEN
            // leaves out.
            var t = tokens[i];
            string next = i + 1 < tokens.Count ? tokens[i + 1].T : "";
            if ((t.L == "dbo" || t.L == "[dbo]") && next == ".") { i++; continue; }
            if (t.K == 'v') { used.Add(t.L.Substring(1)); sb.Append(t.L); }
            else if (t.K == 'w' && next == "(" && t.L == "scope_identity") sb.Append("last_insert_rowid");
            else if (t.K == 'w' && next == "(" && t.L == "getdate") { sb.Append("(datetime('now','localtime'))"); i += 2; }
            else if (t.K == 'w' && next == "(" && t.L == "isnull") sb.Append("ifnull");
            else if (t.K == 'w' && next == "(" && t.L == "len") sb.Append("length");
            else sb.Append(t.T);
            sb.Append(' ');
        }
        return sb.ToString();
    }

    object Execute(List<Tok> statement)
    {
        var used = new HashSet<string>();
        using var cmd = Command(Rewrite(statement, used));
        foreach (var v in used)
        {
            if (!vars.TryGetValue(v, out var value)) throw new SqlError(137, "Must declare the scalar variable \"@" + v + "\".");
            cmd.Parameters.AddWithValue("@" + v, value ?? DBNull.Value);
        }
        using var r = cmd.ExecuteReader();
        if (r.FieldCount == 0) return (long)Math.Max(0, r.RecordsAffected);
        var rs = new ResultSet { Names = new string[r.FieldCount], DeclTypes = new string[r.FieldCount] };
        for (int c = 0; c < r.FieldCount; c++) { rs.Names[c] = r.GetName(c); rs.DeclTypes[c] = r.GetDataTypeName(c); }
        while (r.Read())
        {
            var row = new object[r.FieldCount];
            r.GetValues(row);
            rs.Rows.Add(row);
        }
        return rs;
    }

    void Assign(string name, object value)
    {
        varTypes.TryGetValue(name, out var type);
        type = type ?? "";
        // Text is stored whole here: assigning to a varchar(10) variable does not cut the value to
        // 10 characters as SQL Server does.
        if (value == null || value == DBNull.Value) vars[name] = DBNull.Value;
        else if (type.Contains("char") || type.Contains("text")) vars[name] = Text(value);
        else if (type.Contains("int") && long.TryParse(Text(value), out var l)) vars[name] = l;
        else if ((type.Contains("float") || type.Contains("dec") || type.Contains("num")) && double.TryParse(Text(value), NumberStyles.Float, CultureInfo.InvariantCulture, out var d)) vars[name] = d;
        else vars[name] = value;
    }

    void Declare(string name, string type)
    {
        varTypes[name] = type.ToLowerInvariant();
        vars[name] = DBNull.Value;
    }

    static List<List<Tok>> SplitCommas(List<Tok> tokens)
    {
        var parts = new List<List<Tok>> { new List<Tok>() };
        int depth = 0;
        foreach (var t in tokens)
        {
            if (t.T == "(") depth++;
            if (t.T == ")") depth--;
            if (t.T == "," && depth == 0) parts.Add(new List<Tok>());
            else parts[^1].Add(t);
        }
        return parts;
    }

    static object Literal(Tok t)
    {
        if (t.K == 's') return t.T.Substring(1, t.T.Length - 2).Replace("''", "'");
        if (t.K == 'n') return t.T.Contains('.') ? double.Parse(t.T, CultureInfo.InvariantCulture) : long.Parse(t.T);
        return DBNull.Value;
    }

    object Statement(List<Tok> s)
    {
        string first = s[0].L;
        if (first == "declare")
        {
            foreach (var part in SplitCommas(s.Skip(1).ToList()))
                if (part.Count > 1) Declare(part[0].L.Substring(1), string.Concat(part.Skip(1).Select(t => t.T)));
            return null;
        }
        if (first == "set")
        {
            if (s.Count > 3 && s[1].K == 'v' && s[2].T == "=")
            {
                var value = Execute(new List<Tok> { new Tok('w', "select", 0) }.Concat(s.Skip(3)).ToList()) as ResultSet;
                Assign(s[1].L.Substring(1), value.Rows.Count > 0 ? value.Rows[0][0] : DBNull.Value);
            }
            return null;
        }
        if (first == "create" && s.Count > 2 && (s[1].L == "procedure" || s[1].L == "proc"))
        {
            int n = 2;
            if ((s[2].L == "dbo" || s[2].L == "[dbo]") && s[3].T == ".") n = 4;
            int asAt = s.FindIndex(n, t => t.L == "as");
            string name = s[n].T.Trim('[', ']');
            string parameters = asAt > n + 1 ? string.Join(" ", s.Skip(n + 1).Take(asAt - n - 1).Select(t => t.T)) : "";
            string body = string.Join(" ", s.Skip(asAt + 1).Select(t => t.T));
            Sql("insert or replace into __procs values(@p0, @p1, @p2)", name, parameters, body);
            return null;
        }
        if (first == "create" && s.Count > 1 && s[1].L == "table") s = CreateTable(s);
        if (first == "select")
        {
            int at = 1;
            if (s.Count > 2 && s[1].L == "top") at = 3;
            if (s.Count > at + 1 && s[at].K == 'v' && s[at + 1].T == "=") return AssignSelect(s, at);
        }
        return Execute(s);
    }

    // select [top n] @a = expr, @b = expr [from ...]: each row read sets the variables, the last one stays.
    object AssignSelect(List<Tok> s, int at)
    {
        int from = s.Count, depth = 0;
        for (int j = at; j < s.Count; j++)
        {
            if (s[j].T == "(") depth++;
            if (s[j].T == ")") depth--;
            if (depth == 0 && s[j].L == "from") { from = j; break; }
        }
        var names = new List<string>();
        var query = s.Take(at).ToList();
        foreach (var item in SplitCommas(s.Skip(at).Take(from - at).ToList()))
        {
            names.Add(item[0].L.Substring(1));
            if (query.Count > at) query.Add(new Tok('p', ",", 0));
            query.AddRange(item.Skip(2));
        }
        query.AddRange(s.Skip(from));
        var rs = (ResultSet)Execute(query);
        foreach (var row in rs.Rows)
            for (int c = 0; c < names.Count; c++) Assign(names[c], row[c]);
        return null;
    }

    // int identity(1,1) becomes SQLite's INTEGER PRIMARY KEY AUTOINCREMENT; text columns compare without case.
    static List<Tok> CreateTable(List<Tok> s)
    {
        var t = new List<Tok>(s);
        string[] textTypes = { "nvarchar", "varchar", "nchar", "char", "ntext", "text" };
        for (int i = 3; i < t.Count; i++)
        {
            if (t[i].L == "identity")
            {
                int close = t.FindIndex(i, x => x.T == ")");
                t.RemoveRange(i, close - i + 1);
                if (t[i - 1].L.EndsWith("int")) t[i - 1] = new Tok('w', "integer", 0);
                int end = EndOfScope(t, i);
                int comma = t.FindIndex(i, Math.Max(0, end - i), x => x.T == ",");
                if (comma >= 0) end = comma;
                int key = t.FindIndex(i, end - i, x => x.L == "key");
                if (key >= 0) t.Insert(key + 1, new Tok('w', "autoincrement", 0));
                else t.Insert(i, new Tok('w', "primary key autoincrement", 0));
            }
            else if (t[i].L == "clustered" || t[i].L == "nonclustered") t.RemoveAt(i--);
            else if (textTypes.Contains(t[i].L) && (t[i - 2].T == "(" || t[i - 2].T == ","))
            {
                int after = i + 1;
                if (after < t.Count && t[after].T == "(") after = t.FindIndex(after, x => x.T == ")") + 1;
                t.Insert(after, new Tok('w', "collate nocase", 0));
            }
        }
        return t;
    }

    bool Condition(List<Tok> condition)
    {
        var q = new List<Tok> { new Tok('w', "select case when", 0) };
        q.AddRange(condition);
        q.Add(new Tok('w', "then 1 else 0 end", 0));
        var rs = (ResultSet)Execute(q);
        return Convert.ToInt64(rs.Rows[0][0]) == 1;
    }

    // Runs a batch (or a procedure body or sp_executesql text) and writes its results; false when a statement failed.
    public bool Run(string sql, Dictionary<string, object> parameters, TokenWriter w, bool rpc)
    {
        if (parameters != null) foreach (var p in parameters) vars[p.Key] = p.Value;
        byte done = rpc ? (byte)0xFF : (byte)0xFD;
        try
        {
            var statements = Split(Tokenize(sql));
            for (int i = 0; i < statements.Count; i++)
            {
                var s = statements[i];
                RefreshCatalog(s);
                if (s[0].L == "if")
                {
                    // A false IF skips only the single next statement, and nothing here handles
                    // BEGIN...END or ELSE as SQL Server does. A BEGIN right after the condition is
                    // read into the condition and makes it fail.
                    if (!Condition(s.Skip(1).ToList())) i++;
                    continue;
                }
                var result = Statement(s);
                if (result is ResultSet rs) { w.Rows(rs); w.Done(0x11, rs.Rows.Count, done); }
                else if (result is long n) w.Done(0x11, n, done, 0xC5);
            }
            if (!rpc) w.Done(0, 0, 0xFD);
            return true;
        }
        catch (Exception e) when (e is SqliteException || e is SqlError || e is InvalidCastException || e is ArgumentException)
        {
            // The first failing statement ends the whole batch here. SQL Server goes on with the
            // next statement after many run-time errors, such as a constraint violation.
            LastError = e.Message;
            w.Error(e is SqlError se ? se.Number : 50000, 16, e.Message);
            w.Done(0x02, 0, rpc ? (byte)0xFE : (byte)0xFD);
            return false;
        }
    }

    // A stored procedure called by RPC: its parameters become variables, its outputs go back as RETURNVALUE.
    public void Call(string proc, List<RpcParameter> given, TokenWriter w)
    {
        string name = proc.Split('.').Last().Trim('[', ']');
        var found = Query("select params, body from __procs where name = @p0", name);
        if (found.Count == 0)
        {
            w.Error(2812, 16, "Could not find stored procedure '" + proc + "'.");
            w.Done(0x02, 0, 0xFE);
            return;
        }
        var saved = (vars, varTypes);
        vars = new Dictionary<string, object>();
        varTypes = new Dictionary<string, string>();
        try
        {
            foreach (var decl in SplitCommas(Tokenize((string)found[0][0])))
            {
                if (decl.Count < 2) continue;
                string pname = decl[0].L.Substring(1);
                int eq = decl.FindIndex(t => t.T == "=");
                int typeEnd = eq >= 0 ? eq : decl.FindIndex(t => t.L == "output" || t.L == "out");
                if (typeEnd < 0) typeEnd = decl.Count;
                Declare(pname, string.Concat(decl.Skip(1).Take(typeEnd - 1).Select(t => t.T)));
                if (eq >= 0) Assign(pname, Literal(decl[eq + 1]));
                var arg = given.FirstOrDefault(g => g.Name.TrimStart('@').Equals(pname, StringComparison.OrdinalIgnoreCase));
                if (arg != null && !(arg.Output && arg.Value == DBNull.Value)) Assign(pname, arg.Value);
            }
            if (!Run((string)found[0][1], null, w, true)) return;
            w.ReturnStatus(0);
            for (int i = 0; i < given.Count; i++)
                if (given[i].Output)
                    w.ReturnValue(i, given[i].Name, vars.GetValueOrDefault(given[i].Name.TrimStart('@').ToLowerInvariant(), DBNull.Value));
            w.Done(0, 0, 0xFE);
        }
        finally
        {
            (vars, varTypes) = saved;
        }
    }
}
