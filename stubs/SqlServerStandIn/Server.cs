using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

/// <summary>An error that the stand-in answers with an ERROR token, as SQL Server would.</summary>
public class SqlServerError : Exception
{
    public int Number { get; }
    public byte Class { get; }

    public SqlServerError(int number, byte severity, string message) : base(message)
    {
        Number = number;
        Class = severity;
    }
}

/// <summary>
/// The server's data: one SQLite file per database in the data folder. master.db holds the
/// logins (master.dbo.syslogins); every other database holds its users (sysusers) and role
/// members (sysmembers) beside the tables of the schema script it is created with.
/// </summary>
public class Server
{
    readonly string dataDir;
    readonly string schema;
    readonly object creating = new object();

    public string ProductVersion { get; }
    public string MachineName { get; } = Environment.MachineName;

    public string VersionText =>
        $"SQL Server stand-in {Program.StandInVersion} (stubs/SqlServerStandIn, SQLite underneath) reporting version {ProductVersion} on {MachineName}";

    public Server(string dataDir, string schema, string productVersion)
    {
        this.dataDir = Path.GetFullPath(dataDir);
        this.schema = schema;
        ProductVersion = productVersion;
        Directory.CreateDirectory(this.dataDir);
        using var master = Open("master");
        Run(master, "CREATE TABLE IF NOT EXISTS syslogins (name TEXT NOT NULL PRIMARY KEY COLLATE NOCASE, password TEXT NOT NULL, is_disabled INTEGER NOT NULL DEFAULT 0)");
    }

    public string MasterPath => Path.Combine(dataDir, "master.db");

    public static void Run(SqliteConnection connection, string sql, params (string Name, object Value)[] parameters)
    {
        using var command = Command(connection, sql, parameters);
        command.ExecuteNonQuery();
    }

    public static object Scalar(SqliteConnection connection, string sql, params (string Name, object Value)[] parameters)
    {
        using var command = Command(connection, sql, parameters);
        return command.ExecuteScalar();
    }

    static SqliteCommand Command(SqliteConnection connection, string sql, (string Name, object Value)[] parameters)
    {
        var command = connection.CreateCommand();
        command.CommandText = sql;
        foreach (var (name, value) in parameters)
            command.Parameters.AddWithValue(name, value ?? DBNull.Value);
        return command;
    }

    /// <summary>The admin login given at start: created, or given that password again.</summary>
    public void SetLogin(string name, string password)
    {
        using var master = Open("master");
        Run(master, "INSERT INTO syslogins (name, password) VALUES (@n, @p) ON CONFLICT(name) DO UPDATE SET password = @p, is_disabled = 0",
            ("@n", name), ("@p", password));
    }

    public bool CheckLogin(string name, string password)
    {
        using var master = Open("master");
        return Scalar(master, "SELECT password FROM syslogins WHERE name = @n AND is_disabled = 0", ("@n", name)) is string stored
            && stored == password;
    }

    /// <summary>
    /// Opens a database, creating it on first use with the schema script. Every database other
    /// than master sees master's tables under the name master.
    /// </summary>
    public SqliteConnection Open(string database)
    {
        string name = new string(database.ToLowerInvariant().Where(c => char.IsLetterOrDigit(c) || c == '_' || c == '-').ToArray());
        if (name.Length == 0)
            throw new SqlServerError(911, 16, $"Database '{database}' does not exist. Make sure that the name is entered correctly.");
        string path = Path.Combine(dataDir, name + ".db");
        lock (creating)
        {
            bool isNew = !File.Exists(path);
            var connection = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = path, DefaultTimeout = 30, Pooling = false }.ToString());
            connection.Open();
            if (name == "master")
                return connection;
            Run(connection, "ATTACH DATABASE @path AS master", ("@path", MasterPath));
            if (isNew)
            {
                Run(connection, "CREATE TABLE sysusers (name TEXT NOT NULL PRIMARY KEY COLLATE NOCASE, login TEXT COLLATE NOCASE)");
                Run(connection, "CREATE TABLE sysmembers (role TEXT NOT NULL COLLATE NOCASE, member TEXT NOT NULL COLLATE NOCASE, PRIMARY KEY (role, member))");
                Run(connection, SqlText.ToSqlite(SqlText.Lex(schema), this, name));
            }
            return connection;
        }
    }
}
