/*
 * Carries out one client's batches: the login, user and role procedures and statements work on the
 * syslogins, sysusers and sysmembers tables, and everything else is rewritten for SQLite. Unlike
 * SQL Server, no permission is checked, so any session may create or change logins and users.
 */
using System.Globalization;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

public enum ColumnType { Int, BigInt, Float, NVarChar }

/// <summary>What one statement gave: a result set (Columns not null) and its row count.</summary>
public class Result
{
    public List<(string Name, ColumnType Type)> Columns;
    public List<object[]> Rows;
    public long RowCount = -1;
}

/// <summary>
/// One client's session: its current database and the statements it runs. The login, user
/// and role statements are carried out here; everything else is handed on to SQLite.
/// </summary>
public class SqlSession : IDisposable
{
    static readonly string[] FixedRoles = { "db_owner", "db_accessadmin", "db_securityadmin", "db_ddladmin", "db_backupoperator",
        "db_datareader", "db_datawriter", "db_denydatareader", "db_denydatawriter" };

    readonly Server server;
    readonly string login;
    SqliteConnection connection;

    public string Database { get; private set; }

    public SqlSession(Server server, string login, string database)
    {
        this.server = server;
        this.login = login;
        Use(database);
    }

    public void Use(string database)
    {
        SqliteConnection opened = server.Open(database);
        connection?.Dispose();
        connection = opened;
        Database = database;
    }

    public void Dispose() => connection?.Dispose();

    string Master => Database.Equals("master", StringComparison.OrdinalIgnoreCase) ? "main" : "master";

    /// <summary>Runs a batch; the results of the statements that ran come back, and the error that stopped it, if any.</summary>
    public (List<Result> Results, SqlServerError Error) Execute(string sql, IDictionary<string, object> parameters)
    {
        var results = new List<Result>();
        // An error ends the whole batch here, while in SQL Server many statement errors, such as a
        // duplicate key, end only that statement.
        try
        {
            foreach (List<Token> statement in SqlText.Statements(SqlText.Lex(sql)))
                results.Add(Run(statement, parameters));
            return (results, null);
        }
        catch (SqlServerError e)
        {
            return (results, e);
        }
        catch (SqliteException e)
        {
            // SQLite's constraint code 19 becomes 2627 even for NOT NULL or CHECK failures, which
            // SQL Server reports as 515 and 547. Any other SQLite error becomes syntax error 102.
            return (results, new SqlServerError(e.SqliteErrorCode == 19 ? 2627 : e.Message.Contains("no such table") ? 208 : 102, 16, e.Message));
        }
    }

    Result Run(List<Token> statement, IDictionary<string, object> parameters)
    {
        List<Token> s = SqlText.Significant(statement);
        int i = s[0].Is("EXEC") || s[0].Is("EXECUTE") ? 1 : 0;
        string procedure = null;
        while (i < s.Count && s[i].IsName)
        {
            procedure = SqlText.Name(s[i++]);
            if (i < s.Count && s[i].Is(".")) i++;
            else break;
        }
        if (procedure != null && procedure.StartsWith("sp_", StringComparison.OrdinalIgnoreCase))
            return Procedure(procedure, Arguments(s, i, parameters));
        if (s.Count >= 3 && s[1].Is("LOGIN") && (s[0].Is("CREATE") || s[0].Is("ALTER")))
            return LoginStatement(s, parameters);
        if (s.Count >= 3 && s[1].Is("USER") && (s[0].Is("CREATE") || s[0].Is("ALTER")))
            return UserStatement(s);
        return Sqlite(SqlText.ToSqlite(statement, server, Database), parameters);
    }

    /// <summary>A procedure's arguments, each named (@name = value) or by position.</summary>
    static List<(string Name, string Value)> Arguments(List<Token> s, int i, IDictionary<string, object> parameters)
    {
        var arguments = new List<(string, string)>();
        while (i < s.Count)
        {
            string name = null;
            if (s[i].Kind == TokenKind.Variable && i + 1 < s.Count && s[i + 1].Is("="))
            {
                name = s[i].Text;
                i += 2;
            }
            Token v = s[i++];
            string value = v.Kind == TokenKind.String ? v.Value
                : v.Is("NULL") ? null
                : v.Kind == TokenKind.Variable ? Convert.ToString(parameters.TryGetValue(v.Text, out var p) ? p : null, CultureInfo.InvariantCulture)
                : v.IsName ? SqlText.Name(v) : v.Text;
            arguments.Add((name, value));
            if (i < s.Count && !s[i++].Is(","))
                throw Syntax(s[i - 1]);
        }
        return arguments;
    }

    static string Argument(List<(string Name, string Value)> arguments, string[] order, string name)
    {
        int position = Array.FindIndex(order, o => o.Equals(name, StringComparison.OrdinalIgnoreCase));
        foreach (var (n, v) in arguments)
            if (n != null && n.Equals(name, StringComparison.OrdinalIgnoreCase))
                return v;
        return position < arguments.Count && arguments[position].Name == null ? arguments[position].Value : null;
    }

    Result Procedure(string name, List<(string Name, string Value)> arguments)
    {
        string A(string parameter, params string[] order) => Argument(arguments, order, parameter);
        switch (name.ToLowerInvariant())
        {
            case "sp_addlogin":
                CreateLogin(A("@loginame", "@loginame", "@passwd"), A("@passwd", "@loginame", "@passwd"));
                break;
            case "sp_password":
                // The @old argument is ignored here. SQL Server checks the old password when a
                // login without ALTER ANY LOGIN changes its own.
                SetPassword(A("@loginame", "@old", "@new", "@loginame") ?? login, A("@new", "@old", "@new", "@loginame"));
                break;
            case "sp_grantdbaccess":
                string loginName = A("@loginame", "@loginame", "@name_in_db");
                CreateUser(A("@name_in_db", "@loginame", "@name_in_db") ?? loginName, loginName);
                break;
            case "sp_change_users_login":
                string[] order = { "@Action", "@UserNamePattern", "@LoginName", "@Password" };
                // Only Update_One is carried out; SQL Server also has Report and Auto_Fix.
                if (!string.Equals(A("@Action", order), "Update_One", StringComparison.OrdinalIgnoreCase))
                    throw new SqlServerError(15600, 15, "An invalid parameter or option was specified for procedure 'sys.sp_change_users_login'.");
                string user = A("@UserNamePattern", order), target = A("@LoginName", order);
                if (!UserExists(user))
                    throw new SqlServerError(15291, 16, $"Terminating this procedure. The User name '{user}' is absent or invalid.");
                if (!LoginExists(target))
                    throw new SqlServerError(15291, 16, $"Terminating this procedure. The Login name '{target}' is absent or invalid.");
                Server.Run(connection, "UPDATE sysusers SET login = @l WHERE name = @u", ("@l", target), ("@u", user));
                break;
            case "sp_addrolemember":
                string role = A("@rolename", "@rolename", "@membername"), member = A("@membername", "@rolename", "@membername");
                if (!FixedRoles.Contains(role, StringComparer.OrdinalIgnoreCase))
                    throw new SqlServerError(15410, 11, $"User or role '{role}' does not exist in this database.");
                if (!UserExists(member))
                    throw new SqlServerError(15410, 11, $"User or role '{member}' does not exist in this database.");
                Server.Run(connection, "INSERT OR IGNORE INTO sysmembers (role, member) VALUES (@r, @m)", ("@r", role), ("@m", member));
                break;
            default:
                throw new SqlServerError(2812, 16, $"Could not find stored procedure '{name}'.");
        }
        return new Result();
    }

    // CREATE LOGIN name WITH PASSWORD = '...' [, ...] | ALTER LOGIN name WITH PASSWORD = '...' [, ...] | ALTER LOGIN name ENABLE | DISABLE
    Result LoginStatement(List<Token> s, IDictionary<string, object> parameters)
    {
        string name = SqlText.Name(s[2]);
        if (s.Count == 4 && s[0].Is("ALTER") && (s[3].Is("ENABLE") || s[3].Is("DISABLE")))
        {
            RequireLogin(name);
            Server.Run(connection, $"UPDATE {Master}.syslogins SET is_disabled = @d WHERE name = @n", ("@d", s[3].Is("DISABLE") ? 1 : 0), ("@n", name));
            return new Result();
        }
        if (s.Count < 7 || !s[3].Is("WITH") || !s[4].Is("PASSWORD") || !s[5].Is("="))
            throw Syntax(s.Count > 3 ? s[3] : s[^1]);
        string password = s[6].Kind == TokenKind.String ? s[6].Value : Convert.ToString(parameters.TryGetValue(s[6].Text, out var p) ? p : null, CultureInfo.InvariantCulture);
        if (s[0].Is("CREATE"))
            CreateLogin(name, password);
        else
            SetPassword(name, password);
        return new Result();
    }

    // CREATE USER name FOR|FROM LOGIN login | ALTER USER name WITH LOGIN = login
    Result UserStatement(List<Token> s)
    {
        string name = SqlText.Name(s[2]);
        if (s[0].Is("CREATE") && s.Count == 6 && (s[3].Is("FOR") || s[3].Is("FROM")) && s[4].Is("LOGIN"))
            CreateUser(name, SqlText.Name(s[5]));
        else if (s[0].Is("ALTER") && s.Count == 7 && s[3].Is("WITH") && s[4].Is("LOGIN") && s[5].Is("="))
        {
            if (!UserExists(name))
                throw new SqlServerError(15151, 16, $"Cannot alter the user '{name}', because it does not exist or you do not have permission.");
            string target = SqlText.Name(s[6]);
            RequireValidLogin(target);
            Server.Run(connection, "UPDATE sysusers SET login = @l WHERE name = @u", ("@l", target), ("@u", name));
        }
        else
            throw Syntax(s[^1]);
        return new Result();
    }

    static SqlServerError Syntax(Token near) => new SqlServerError(102, 15, $"Incorrect syntax near '{near.Text ?? near.Value}'.");

    bool LoginExists(string name) => Convert.ToInt64(Server.Scalar(connection, $"SELECT count(*) FROM {Master}.syslogins WHERE name = @n", ("@n", name))) > 0;

    bool UserExists(string name) => Convert.ToInt64(Server.Scalar(connection, "SELECT count(*) FROM sysusers WHERE name = @n", ("@n", name))) > 0;

    void RequireLogin(string name)
    {
        if (!LoginExists(name))
            throw new SqlServerError(15151, 16, $"Cannot alter the login '{name}', because it does not exist or you do not have permission.");
    }

    void RequireValidLogin(string name)
    {
        if (!LoginExists(name))
            throw new SqlServerError(15007, 16, $"'{name}' is not a valid login or you do not have permission.");
    }

    void CreateLogin(string name, string password)
    {
        if (LoginExists(name))
            throw new SqlServerError(15025, 16, $"The server principal '{name}' already exists.");
        Server.Run(connection, $"INSERT INTO {Master}.syslogins (name, password) VALUES (@n, @p)", ("@n", name), ("@p", password ?? ""));
    }

    void SetPassword(string name, string password)
    {
        RequireLogin(name);
        Server.Run(connection, $"UPDATE {Master}.syslogins SET password = @p WHERE name = @n", ("@p", password ?? ""), ("@n", name));
    }

    void CreateUser(string name, string loginName)
    {
        if (UserExists(name))
            throw new SqlServerError(15023, 16, $"User, group, or role '{name}' already exists in the current database.");
        RequireValidLogin(loginName);
        Server.Run(connection, "INSERT INTO sysusers (name, login) VALUES (@u, @l)", ("@u", name), ("@l", loginName));
    }

    Result Sqlite(string sql, IDictionary<string, object> parameters)
    {
        using var command = connection.CreateCommand();
        command.CommandText = sql;
        foreach (var (name, value) in parameters)
            if (sql.Contains(name, StringComparison.OrdinalIgnoreCase))
                command.Parameters.AddWithValue(name, value ?? DBNull.Value);
        using var reader = command.ExecuteReader();
        if (reader.FieldCount == 0)
            return new Result { RowCount = reader.RecordsAffected };
        var rows = new List<object[]>();
        while (reader.Read())
        {
            var row = new object[reader.FieldCount];
            for (int c = 0; c < row.Length; c++)
                row[c] = reader.IsDBNull(c) ? null : reader.GetValue(c);
            rows.Add(row);
        }
        var columns = new List<(string, ColumnType)>();
        for (int c = 0; c < reader.FieldCount; c++)
            columns.Add((reader.GetName(c), TypeOf(rows.Select(r => r[c]).Where(v => v != null).ToList(), reader.GetDataTypeName(c))));
        return new Result { Columns = columns, Rows = rows, RowCount = rows.Count };
    }

    /// <summary>
    /// SQLite's values carry their own types: a column is int where all of them are whole
    /// numbers, float where some are fractions, else nvarchar; a column with no values takes its
    /// declared type.
    /// </summary>
    static ColumnType TypeOf(List<object> values, string declared)
    {
        // Column types come from the values returned rather than from the declared type, as SQL
        // Server would report them, so the same column can come back with a different type from
        // one query to the next.
        if (values.Count == 0)
        {
            declared = declared.ToUpperInvariant();
            return declared.Contains("INT") ? ColumnType.Int
                : declared.Contains("REAL") || declared.Contains("FLOA") || declared.Contains("DOUB") ? ColumnType.Float
                : ColumnType.NVarChar;
        }
        if (values.Any(v => v is not long && v is not double))
            return ColumnType.NVarChar;
        if (values.Any(v => v is double))
            return ColumnType.Float;
        return values.All(v => (long)v >= int.MinValue && (long)v <= int.MaxValue) ? ColumnType.Int : ColumnType.BigInt;
    }
}
