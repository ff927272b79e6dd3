/*
 * Splits T-SQL into tokens and rewrites them for SQLite, covering far less syntax than SQL Server.
 */
using System.Text;

namespace SqlServerStandIn;

public enum TokenKind { Space, Comment, String, Bracketed, Quoted, Word, Variable, Number, Punctuation }

/// <summary>One piece of T-SQL text; Value is a string's or a bracketed name's content.</summary>
public record Token(TokenKind Kind, string Text, string Value)
{
    public bool Is(string word) => (Kind == TokenKind.Word || Kind == TokenKind.Punctuation) && string.Equals(Text, word, StringComparison.OrdinalIgnoreCase);
    public bool IsName => Kind == TokenKind.Word || Kind == TokenKind.Bracketed || Kind == TokenKind.Quoted;
}

/// <summary>Splits T-SQL into tokens and rewrites it into the SQL that SQLite runs.</summary>
public static class SqlText
{
    public static List<Token> Lex(string sql)
    {
        var tokens = new List<Token>();
        int i = 0;
        while (i < sql.Length)
        {
            char c = sql[i];
            int start = i;
            if (char.IsWhiteSpace(c))
            {
                while (i < sql.Length && char.IsWhiteSpace(sql[i])) i++;
                tokens.Add(new Token(TokenKind.Space, sql[start..i], null));
            }
            else if (c == '-' && At(sql, i + 1) == '-')
            {
                while (i < sql.Length && sql[i] != '\n') i++;
                tokens.Add(new Token(TokenKind.Comment, sql[start..i], null));
            }
            else if (c == '/' && At(sql, i + 1) == '*')
            {
                int end = sql.IndexOf("*/", i + 2, StringComparison.Ordinal);
                i = end < 0 ? sql.Length : end + 2;
                tokens.Add(new Token(TokenKind.Comment, sql[start..i], null));
            }
            else if (c == '\'' || ((c == 'N' || c == 'n') && At(sql, i + 1) == '\''))
            {
                i = sql.IndexOf('\'', i);
                tokens.Add(new Token(TokenKind.String, null, Quoted(sql, ref i, '\'')));
            }
            else if (c == '[')
                tokens.Add(new Token(TokenKind.Bracketed, null, Quoted(sql, ref i, ']')));
            else if (c == '"')
                tokens.Add(new Token(TokenKind.Quoted, null, Quoted(sql, ref i, '"')));
            else if (char.IsLetter(c) || c == '_' || c == '#' || c == '@')
            {
                i++;
                while (i < sql.Length && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_' || sql[i] == '$' || sql[i] == '#' || sql[i] == '@')) i++;
                tokens.Add(new Token(c == '@' ? TokenKind.Variable : TokenKind.Word, sql[start..i], null));
            }
            else if (char.IsDigit(c))
            {
                while (i < sql.Length && (char.IsDigit(sql[i]) || sql[i] == '.')) i++;
                // Numbers take only digits and dots, so 1E5 or a 0x binary literal is read as a
                // number followed by a word.
                tokens.Add(new Token(TokenKind.Number, sql[start..i], null));
            }
            else
            {
                i++;
                tokens.Add(new Token(TokenKind.Punctuation, c.ToString(), null));
            }
        }
        return tokens;
    }

    static char At(string s, int i) => i < s.Length ? s[i] : '\0';

    /// <summary>Reads a quoted piece that starts at i, where a doubled closing mark stands for one.</summary>
    static string Quoted(string sql, ref int i, char close)
    {
        var value = new StringBuilder();
        i++;
        while (i < sql.Length)
        {
            if (sql[i] == close)
            {
                if (At(sql, i + 1) != close) { i++; return value.ToString(); }
                i++;
            }
            value.Append(sql[i++]);
        }
        throw new SqlServerError(105, 15, $"Unclosed quotation mark after the character string '{value}'.");
    }

    public static string Literal(string value) => value == null ? "NULL" : "'" + value.Replace("'", "''") + "'";

    /// <summary>The statements of a batch, split at semicolons; those with nothing in them are dropped.</summary>
    public static List<List<Token>> Statements(List<Token> tokens)
    {
        // Statements are split only at semicolons. SQL Server does not need them, so two
        // statements without one between them reach SQLite as one.
        var statements = new List<List<Token>> { new List<Token>() };
        foreach (Token t in tokens)
            if (t.Is(";"))
                statements.Add(new List<Token>());
            else
                statements[^1].Add(t);
        return statements.Where(s => Significant(s).Count > 0).ToList();
    }

    /// <summary>A statement's tokens without spaces and comments.</summary>
    public static List<Token> Significant(List<Token> tokens) =>
        tokens.Where(t => t.Kind != TokenKind.Space && t.Kind != TokenKind.Comment).ToList();

    /// <summary>
    /// T-SQL as SQLite takes it: N'' literals become plain ones, dbo. prefixes go, master.dbo.
    /// names and syslogins are read from the attached master, and @@SERVERNAME, @@VERSION,
    /// DB_NAME() and SERVERPROPERTY(...) become their values.
    /// </summary>
    public static string ToSqlite(List<Token> tokens, Server server, string database)
    {
        var sql = new StringBuilder();
        string masterName = database == "master" ? "main" : "master";
        for (int i = 0; i < tokens.Count; i++)
        {
            Token t = tokens[i];
            switch (t.Kind)
            {
                case TokenKind.String:
                    sql.Append(Literal(t.Value));
                    break;
                case TokenKind.Variable when t.Text.Equals("@@SERVERNAME", StringComparison.OrdinalIgnoreCase):
                    sql.Append(Literal(server.MachineName));
                    break;
                case TokenKind.Variable when t.Text.Equals("@@VERSION", StringComparison.OrdinalIgnoreCase):
                    sql.Append(Literal(server.VersionText));
                    break;
                case TokenKind.Word when t.Is("DB_NAME") && Next(tokens, i, 1).Is("(") && Next(tokens, i, 2).Is(")"):
                    sql.Append(Literal(database));
                    i = NextIndex(tokens, i, 2);
                    break;
                case TokenKind.Word when t.Is("SERVERPROPERTY") && Next(tokens, i, 1).Is("(") && Next(tokens, i, 2).Kind == TokenKind.String && Next(tokens, i, 3).Is(")"):
                    // Every property except ProductVersion gives NULL, while SQL Server answers
                    // many more, such as ServerName and Edition.
                    sql.Append(Literal(Next(tokens, i, 2).Value.Equals("ProductVersion", StringComparison.OrdinalIgnoreCase) ? server.ProductVersion : null));
                    i = NextIndex(tokens, i, 3);
                    break;
                case TokenKind.Word or TokenKind.Bracketed or TokenKind.Quoted:
                    var parts = new List<string> { Name(t) };
                    while (Next(tokens, i, 1).Is(".") && Next(tokens, i, 2).IsName)
                    {
                        i = NextIndex(tokens, i, 2);
                        parts.Add(Name(tokens[i]));
                    }
                    parts.RemoveAll(p => p.Equals("dbo", StringComparison.OrdinalIgnoreCase));
                    if (parts.Count > 1 && parts[0].Equals("master", StringComparison.OrdinalIgnoreCase))
                        parts[0] = masterName;
                    else if (parts.Count == 1 && parts[0].Equals("syslogins", StringComparison.OrdinalIgnoreCase))
                        parts.Insert(0, masterName);
                    sql.Append(string.Join(".", parts.Select(p => t.Kind == TokenKind.Word && parts.Count == 1 ? p : "\"" + p.Replace("\"", "\"\"") + "\"")));
                    break;
                default:
                    sql.Append(t.Text);
                    break;
            }
        }
        return sql.ToString();
    }

    public static string Name(Token t) => t.Kind == TokenKind.Word ? t.Text : t.Value;

    static int NextIndex(List<Token> tokens, int i, int n)
    {
        while (n > 0 && ++i < tokens.Count)
            if (tokens[i].Kind != TokenKind.Space && tokens[i].Kind != TokenKind.Comment)
                n--;
        return i;
    }

    static Token Next(List<Token> tokens, int i, int n)
    {
        i = NextIndex(tokens, i, n);
        return i < tokens.Count ? tokens[i] : new Token(TokenKind.Space, "", null);
    }
}
