// Stands in for the Jet and T-SQL dialects: turns the few forms SQLite lacks into SQLite's, and nothing else.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;

namespace DataStandIn
{
    /// <summary>
    /// Given SQL stays as it is; only these forms change: <c>CREATE PROC x AS</c> to a view, <c>#date#</c> and date
    /// text in quotes (T-SQL's <c>yyyyMMdd</c> too) to ISO text, <c>TOP n</c> to <c>LIMIT n</c>, one-argument <c>IsNull(x)</c> to <c>(x IS NULL)</c>,
    /// <c>IsNull(a,b)</c> to <c>ifnull(a,b)</c>, <c>First(x)</c> to <c>(x)</c>, <c>Mid(</c> to <c>substr(</c>, an
    /// <c>AUTOINCREMENT</c> column to SQLite's integer key, <c>@name</c> markers to <c>?</c>, a table and column in
    /// one bracket <c>[T.C]</c> to <c>[T].[C]</c>, and a number run into a following <c>AND</c>/<c>OR</c> (<c>= 1AND</c>)
    /// to two words.
    /// </summary>
    public static class SqlDialect
    {
        /// <summary>How dates are written in the SQLite file.</summary>
        public const string DateFormat = "yyyy-MM-dd HH:mm:ss";

        private static readonly CultureInfo UnitedStates = CultureInfo.GetCultureInfo("en-US");
        private static readonly Regex SlashDate = new Regex(@"^\d{1,2}/\d{1,2}/\d{4}(\s+\d{1,2}:\d{2}(:\d{2})?(\s*[AaPp][Mm])?)?$");
        private static readonly Regex IsoDate = new Regex(@"^\d{4}-\d{2}-\d{2}([ T]\d{2}:\d{2}(:\d{2}(\.\d+)?)?)?$");
        private static readonly Regex CompactDate = new Regex(@"^\d{8}$");   // T-SQL's yyyyMMdd
        private static readonly Regex TimeOnly = new Regex(@"^\d{1,2}:\d{2}:\d{2}(\s*[AaPp][Mm])?$");
        private static readonly Regex TableColumn = new Regex(@"^\[(\w+)\.(\w+)\]$");
        private static readonly Regex NumberAnd = new Regex(@"^(\d+)(AND|OR)$", RegexOptions.IgnoreCase);

        private enum Kind { Word, Text, Quoted, Bracket, Date, Named, Marker, Space, Comment, Punct }

        private sealed class Token
        {
            public Kind Kind;
            public string Text;
            public Token(Kind kind, string text) { Kind = kind; Text = text; }
        }

        /// <summary>Translates one statement. <paramref name="markers"/> gets one entry per parameter marker in order:
        /// the <c>@name</c> it had, or null for <c>?</c>.</summary>
        public static string Translate(string sql, out IList<string> markers)
        {
            var tokens = Tokenize(sql ?? "");
            var names = new List<string>();
            bool ddl = IsTableDdl(tokens);
            var limits = new Dictionary<int, string>();
            var closers = new Dictionary<int, string>();
            int depth = 0;
            var sb = new StringBuilder();
            for (int i = 0; i < tokens.Count; i++)
            {
                Token t = tokens[i];
                switch (t.Kind)
                {
                    case Kind.Date:
                        sb.Append(DateText(t.Text.Substring(1, t.Text.Length - 2), true) ?? t.Text);
                        continue;
                    case Kind.Text:
                        sb.Append(DateText(t.Text.Substring(1, t.Text.Length - 2).Replace("''", "'"), false) ?? t.Text);
                        continue;
                    case Kind.Named:
                        names.Add(t.Text);
                        sb.Append('?');
                        continue;
                    case Kind.Marker:
                        names.Add(null);
                        sb.Append('?');
                        continue;
                    case Kind.Punct:
                        if (t.Text == "(") depth++;
                        else if (t.Text == ")" || t.Text == ";") CloseLimit(sb, limits, t.Text == ")" ? depth-- : depth);
                        string closer;
                        sb.Append(closers.TryGetValue(i, out closer) ? closer : t.Text);
                        continue;
                    case Kind.Bracket:
                        sb.Append(TableColumn.Replace(t.Text, "[$1].[$2]"));
                        continue;
                    case Kind.Word:
                        if (NumberAnd.IsMatch(t.Text))
                        {
                            sb.Append(NumberAnd.Replace(t.Text, "$1 $2"));
                            continue;
                        }
                        if (i > 0 && tokens[i - 1].Text == "." && char.IsLetter(t.Text[0]))
                        {
                            sb.Append('[').Append(t.Text).Append(']');   // Jet takes a keyword after a qualifier ([Catalog].Delete)
                            continue;
                        }
                        break;
                    default:
                        sb.Append(t.Text);
                        continue;
                }
                string w = t.Text.ToUpperInvariant();
                int next = NextSolid(tokens, i + 1);
                bool call = next < tokens.Count && tokens[next].Text == "(";
                if ((w == "PROC" || w == "PROCEDURE") && PrevWord(tokens, i) == "CREATE")
                    sb.Append("VIEW");
                else if (w == "TOP" && next < tokens.Count && IsNumber(tokens[next].Text) && IsSelectHead(tokens, i))
                {
                    limits[depth] = tokens[next].Text;
                    i = next;
                }
                else if (w == "ISNULL" && call)
                    IsNull(tokens, next, sb, closers);
                else if (w == "FIRST" && call)
                    continue;
                else if (w == "MID" && call)
                    sb.Append("substr");
                else if (w == "AUTOINCREMENT" && ddl && PrevWord(tokens, i) != "KEY")
                    sb.Append(HasPrimaryKey(tokens, i + 1) ? "INTEGER" : "INTEGER PRIMARY KEY");
                else
                    sb.Append(t.Text);
            }
            CloseLimit(sb, limits, 0);
            markers = names;
            return sb.ToString();
        }

        /// <summary>Translates one statement whose markers are not needed.</summary>
        public static string Translate(string sql)
        {
            IList<string> markers;
            return Translate(sql, out markers);
        }

        /// <summary>Splits a script into its statements at the semicolons outside quotes and brackets, leaving out its
        /// comments (the ODBC driver takes a semicolon in a comment for a second statement).</summary>
        public static IList<string> SplitStatements(string script)
        {
            var list = new List<string>();
            var sb = new StringBuilder();
            foreach (Token t in Tokenize(script))
            {
                if (t.Kind == Kind.Punct && t.Text == ";")
                {
                    if (sb.ToString().Trim().Length > 0) list.Add(sb.ToString().Trim());
                    sb.Length = 0;
                }
                else if (t.Kind != Kind.Comment) sb.Append(t.Text);
            }
            if (sb.ToString().Trim().Length > 0) list.Add(sb.ToString().Trim());
            return list;
        }

        /// <summary>A value as the SQLite file keeps it.</summary>
        public static string FormatDate(DateTime value)
        {
            return value.ToString(DateFormat, CultureInfo.InvariantCulture);
        }

        // ---- the rewrites ----

        private static void CloseLimit(StringBuilder sb, Dictionary<int, string> limits, int depth)
        {
            string n;
            if (limits.TryGetValue(depth, out n))
            {
                while (sb.Length > 0 && char.IsWhiteSpace(sb[sb.Length - 1])) sb.Length--;
                sb.Append(" LIMIT ").Append(n);
                limits.Remove(depth);
            }
        }

        // IsNull(a, b) -> ifnull(a, b); IsNull(x) -> (x IS NULL), the closing parenthesis noted in closers.
        private static void IsNull(List<Token> tokens, int open, StringBuilder sb, Dictionary<int, string> closers)
        {
            int level = 0;
            for (int j = open; j < tokens.Count; j++)
            {
                string s = tokens[j].Kind == Kind.Punct ? tokens[j].Text : null;
                if (s == "(") level++;
                else if (s == "," && level == 1) { sb.Append("ifnull"); return; }
                else if (s == ")" && --level == 0) { closers[j] = " IS NULL)"; return; }
            }
        }

        private static string DateText(string text, bool jetLiteral)
        {
            string s = text.Trim();
            DateTime d;
            var styles = DateTimeStyles.AllowWhiteSpaces | DateTimeStyles.NoCurrentDateDefault;
            if (!jetLiteral && CompactDate.IsMatch(s))
                return DateTime.TryParseExact(s, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, out d) ? "'" + FormatDate(d) + "'" : null;
            if (!jetLiteral && !SlashDate.IsMatch(s) && !IsoDate.IsMatch(s) && !TimeOnly.IsMatch(s) && !CurrentCultureDate(s))
                return null;
            if (IsoDate.IsMatch(s))
            {
                if (!DateTime.TryParse(s, CultureInfo.InvariantCulture, styles, out d)) return null;
            }
            else if (jetLiteral)
            {
                if (!DateTime.TryParse(s, UnitedStates, styles, out d) && !DateTime.TryParse(s, CultureInfo.CurrentCulture, styles, out d))
                    return null;
            }
            else if (!DateTime.TryParse(s, CultureInfo.CurrentCulture, styles, out d) && !DateTime.TryParse(s, UnitedStates, styles, out d))
                return null;
            if (d.Date == DateTime.MinValue.Date)
                d = new DateTime(1899, 12, 30).Add(d.TimeOfDay);   // a time alone, as Jet keeps it
            return "'" + FormatDate(d) + "'";
        }

        // Date text in the current culture's short date form (with a time or not) other than the slash form.
        private static bool CurrentCultureDate(string s)
        {
            string sep = CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator;
            if (sep == "/" || sep == "-" || sep.Length == 0) return false;
            string e = Regex.Escape(sep.Trim());
            return Regex.IsMatch(s, @"^\d{1,4}" + e + @"\s?\d{1,2}" + e + @"\s?\d{1,4}(\s+\d{1,2}:\d{2}(:\d{2})?)?$")
                && Regex.IsMatch(s, @"\d{4}");
        }

        // ---- token helpers ----

        private static bool IsTableDdl(List<Token> tokens)
        {
            int a = NextSolid(tokens, 0), b = NextSolid(tokens, a + 1);
            if (b >= tokens.Count) return false;
            string first = tokens[a].Text.ToUpperInvariant(), second = tokens[b].Text.ToUpperInvariant();
            return (first == "CREATE" || first == "ALTER") && second == "TABLE";
        }

        private static bool HasPrimaryKey(List<Token> tokens, int from)
        {
            int level = 0;
            for (int j = from; j < tokens.Count; j++)
            {
                string s = tokens[j].Text;
                if (tokens[j].Kind == Kind.Punct)
                {
                    if (s == "(") level++;
                    else if (s == ")" && --level < 0) return false;
                    else if (s == "," && level == 0) return false;
                }
                else if (tokens[j].Kind == Kind.Word && s.Equals("PRIMARY", StringComparison.OrdinalIgnoreCase)) return true;
            }
            return false;
        }

        private static bool IsSelectHead(List<Token> tokens, int i)
        {
            string prev = PrevWord(tokens, i);
            if (prev == "DISTINCT" || prev == "ALL")
            {
                int j = i - 1;
                while (j >= 0 && Blank(tokens[j])) j--;
                prev = PrevWord(tokens, j);
            }
            return prev == "SELECT";
        }

        private static string PrevWord(List<Token> tokens, int i)
        {
            int j = i - 1;
            while (j >= 0 && Blank(tokens[j])) j--;
            return j >= 0 && tokens[j].Kind == Kind.Word ? tokens[j].Text.ToUpperInvariant() : null;
        }

        private static int NextSolid(List<Token> tokens, int i)
        {
            while (i < tokens.Count && Blank(tokens[i])) i++;
            return i;
        }

        private static bool Blank(Token t)
        {
            return t.Kind == Kind.Space || t.Kind == Kind.Comment;
        }

        private static bool IsNumber(string s)
        {
            foreach (char c in s) if (!char.IsDigit(c)) return false;
            return s.Length > 0;
        }

        private static List<Token> Tokenize(string sql)
        {
            var list = new List<Token>();
            int i = 0, n = sql.Length;
            while (i < n)
            {
                char c = sql[i];
                int start = i;
                if (char.IsWhiteSpace(c))
                {
                    while (i < n && char.IsWhiteSpace(sql[i])) i++;
                    list.Add(new Token(Kind.Space, sql.Substring(start, i - start)));
                }
                else if (c == '-' && i + 1 < n && sql[i + 1] == '-')
                {
                    while (i < n && sql[i] != '\n') i++;
                    list.Add(new Token(Kind.Comment, sql.Substring(start, i - start)));
                }
                else if (c == '/' && i + 1 < n && sql[i + 1] == '*')
                {
                    int end = sql.IndexOf("*/", i + 2, StringComparison.Ordinal);
                    i = end < 0 ? n : end + 2;
                    list.Add(new Token(Kind.Comment, sql.Substring(start, i - start)));
                }
                else if (c == '\'' || c == '"')
                {
                    i++;
                    while (i < n && (sql[i] != c || (i + 1 < n && sql[i + 1] == c && ++i > 0))) i++;
                    i = Math.Min(i + 1, n);
                    list.Add(new Token(c == '\'' ? Kind.Text : Kind.Quoted, sql.Substring(start, i - start)));
                }
                else if (c == '[')
                {
                    int end = sql.IndexOf(']', i);
                    i = end < 0 ? n : end + 1;
                    list.Add(new Token(Kind.Bracket, sql.Substring(start, i - start)));
                }
                else if (c == '#' && i + 1 < n && char.IsDigit(sql[i + 1]) && sql.IndexOf('#', i + 1) > 0)
                {
                    i = sql.IndexOf('#', i + 1) + 1;
                    list.Add(new Token(Kind.Date, sql.Substring(start, i - start)));
                }
                else if (c == '@' && i + 1 < n && (char.IsLetter(sql[i + 1]) || sql[i + 1] == '_'))
                {
                    i++;
                    while (i < n && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_')) i++;
                    list.Add(new Token(Kind.Named, sql.Substring(start, i - start)));
                }
                else if (c == '?')
                {
                    i++;
                    list.Add(new Token(Kind.Marker, "?"));
                }
                else if (char.IsLetterOrDigit(c) || c == '_' || c == '$' || c == '#' || c == '@')
                {
                    while (i < n && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_' || sql[i] == '$' || sql[i] == '#' || sql[i] == '@')) i++;
                    list.Add(new Token(Kind.Word, sql.Substring(start, i - start)));
                }
                else
                {
                    i++;
                    list.Add(new Token(Kind.Punct, c.ToString()));
                }
            }
            return list;
        }
    }
}
