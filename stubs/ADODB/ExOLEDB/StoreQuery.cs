// Part of the ADODB stand-in's Exchange store: the SQL that ExOLEDB (and the WebDAV SEARCH) answer,
// in the forms the callers send:
//   SELECT "prop" [as alias], ... FROM "folder URL" [WHERE "prop" op value AND ...] [GROUP BY "prop"]
// value: True/False, 'text', a number, or CAST("iso date" as 'dateTime'); op: = <> < <= > >=.
// A FROM folder is searched one level deep (shallow traversal). With GROUP BY, "DAV:visiblecount"
// gives the number of rows in each group.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Text;

namespace ADODB.ExOLEDB
{
    public sealed class StoreQuery
    {
        private sealed class Condition
        {
            public string Property;
            public string Operator;
            public object Value;
        }

        private readonly List<string> _columns = new List<string>();
        private readonly List<string> _aliases = new List<string>();
        private readonly List<Condition> _where = new List<Condition>();
        private string _groupBy;
        private List<string> _tokens;
        private int _pos;

        public string From { get; set; }
        public IList<string> Columns { get { return _columns; } }
        /// <summary>Column names as the result shows them (the alias where one is given).</summary>
        public IList<string> Names { get { return _aliases; } }

        public static StoreQuery Parse(string sql)
        {
            StoreQuery q = new StoreQuery();
            q._tokens = Tokenize(sql);
            q.ParseSelect();
            return q;
        }

        private static COMException Syntax(string detail)
        {
            return new COMException("Syntax error in the store query: " + detail, unchecked((int)0x80040E14));
        }

        private static List<string> Tokenize(string sql)
        {
            List<string> t = new List<string>();
            int i = 0;
            while (i < sql.Length)
            {
                char c = sql[i];
                if (char.IsWhiteSpace(c)) { i++; continue; }
                if (c == '"' || c == '\'')
                {
                    StringBuilder sb = new StringBuilder();
                    sb.Append(c);
                    i++;
                    while (i < sql.Length)
                    {
                        if (sql[i] == c)
                        {
                            if (i + 1 < sql.Length && sql[i + 1] == c) { sb.Append(c); i += 2; continue; }
                            break;
                        }
                        sb.Append(sql[i++]);
                    }
                    if (i >= sql.Length) throw Syntax("unterminated " + c);
                    i++;
                    t.Add(sb.ToString());
                    continue;
                }
                if (c == '>' || c == '<')
                {
                    if (i + 1 < sql.Length && (sql[i + 1] == '=' || (c == '<' && sql[i + 1] == '>'))) { t.Add(sql.Substring(i, 2)); i += 2; }
                    else { t.Add(c.ToString()); i++; }
                    continue;
                }
                if (c == '=' || c == ',' || c == '(' || c == ')') { t.Add(c.ToString()); i++; continue; }
                int start = i;
                while (i < sql.Length && (char.IsLetterOrDigit(sql[i]) || sql[i] == '.' || sql[i] == '_' || sql[i] == '-' || sql[i] == ':')) i++;
                if (i == start) throw Syntax("unexpected '" + c + "'");
                t.Add(sql.Substring(start, i - start));
            }
            return t;
        }

        private string Peek() { return _pos < _tokens.Count ? _tokens[_pos] : null; }
        private string Next() { if (_pos >= _tokens.Count) throw Syntax("unexpected end"); return _tokens[_pos++]; }
        private bool IsWord(string w) { return string.Equals(Peek(), w, StringComparison.OrdinalIgnoreCase); }
        private void Expect(string w) { if (!string.Equals(Next(), w, StringComparison.OrdinalIgnoreCase)) throw Syntax("expected " + w); }

        private static string Quoted(string token, char q)
        {
            if (token == null || token.Length == 0 || token[0] != q) throw Syntax("expected a " + q + "-quoted name, found " + token);
            return token.Substring(1);
        }

        private void ParseSelect()
        {
            Expect("SELECT");
            do
            {
                string col = Quoted(Next(), '"');
                string alias = col;
                if (IsWord("as")) { Next(); alias = Next(); }
                _columns.Add(col);
                _aliases.Add(alias);
            } while (Peek() == "," && Next() == ",");
            Expect("FROM");
            From = Quoted(Next(), '"');
            if (IsWord("WHERE"))
            {
                Next();
                do
                {
                    Condition c = new Condition();
                    c.Property = Quoted(Next(), '"');
                    c.Operator = Next();
                    c.Value = ParseValue();
                    _where.Add(c);
                } while (IsWord("AND") && Next() != null);
            }
            if (IsWord("GROUP"))
            {
                Next();
                Expect("BY");
                _groupBy = Quoted(Next(), '"');
            }
            if (Peek() != null) throw Syntax("unexpected " + Peek());
        }

        private object ParseValue()
        {
            string t = Next();
            if (string.Equals(t, "true", StringComparison.OrdinalIgnoreCase)) return true;
            if (string.Equals(t, "false", StringComparison.OrdinalIgnoreCase)) return false;
            if (t[0] == '\'') return t.Substring(1);
            if (string.Equals(t, "CAST", StringComparison.OrdinalIgnoreCase))
            {
                Expect("(");
                string v = Next().Substring(1);
                Expect("as");
                string type = Next();
                Expect(")");
                if (type.IndexOf("date", StringComparison.OrdinalIgnoreCase) >= 0)
                    return DateTime.Parse(v, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal);
                return v;
            }
            double d;
            if (double.TryParse(t, NumberStyles.Float, CultureInfo.InvariantCulture, out d)) return d;
            throw Syntax("bad value " + t);
        }

        private static bool Matches(object actual, string op, object wanted)
        {
            if (actual == null || actual is DBNull)
                return false;
            int cmp;
            if (wanted is bool) cmp = Convert.ToBoolean(actual).CompareTo((bool)wanted);
            else if (wanted is double) cmp = Convert.ToDouble(actual, CultureInfo.InvariantCulture).CompareTo((double)wanted);
            else if (wanted is DateTime) cmp = Convert.ToDateTime(actual, CultureInfo.InvariantCulture).ToUniversalTime().CompareTo((DateTime)wanted);
            else cmp = string.Compare(Convert.ToString(actual, CultureInfo.InvariantCulture), (string)wanted, StringComparison.OrdinalIgnoreCase);
            switch (op)
            {
                case "=": return cmp == 0;
                case "<>": return cmp != 0;
                case "<": return cmp < 0;
                case "<=": return cmp <= 0;
                case ">": return cmp > 0;
                case ">=": return cmp >= 0;
                default: throw Syntax("bad operator " + op);
            }
        }

        /// <summary>Runs the query; each row carries the store location it came from. withWebDavOnly: as WebDAV answers it.</summary>
        public List<KeyValuePair<StoreLocation, object[]>> Run(bool withWebDavOnly = false)
        {
            StoreLocation folder = FolderStore.Locate(From);
            if (!folder.IsFolder) throw FolderStore.NotFound(From);
            List<KeyValuePair<StoreLocation, PropertyBag>> hits = new List<KeyValuePair<StoreLocation, PropertyBag>>();
            foreach (StoreLocation child in FolderStore.Children(folder))
            {
                PropertyBag props = FolderStore.ReadAll(child, withWebDavOnly);
                if (_where.TrueForAll(c => Matches(props.Get(c.Property), c.Operator, c.Value)))
                    hits.Add(new KeyValuePair<StoreLocation, PropertyBag>(child, props));
            }
            List<KeyValuePair<StoreLocation, object[]>> rows = new List<KeyValuePair<StoreLocation, object[]>>();
            if (_groupBy == null)
            {
                foreach (KeyValuePair<StoreLocation, PropertyBag> h in hits)
                    rows.Add(new KeyValuePair<StoreLocation, object[]>(h.Key, _columns.ConvertAll(c => h.Value.Get(c)).ToArray()));
                return rows;
            }
            List<string> keys = new List<string>();
            Dictionary<string, List<KeyValuePair<StoreLocation, PropertyBag>>> groups = new Dictionary<string, List<KeyValuePair<StoreLocation, PropertyBag>>>(StringComparer.OrdinalIgnoreCase);
            foreach (KeyValuePair<StoreLocation, PropertyBag> h in hits)
            {
                string key = Convert.ToString(h.Value.Get(_groupBy), CultureInfo.InvariantCulture);
                if (!groups.ContainsKey(key)) { groups[key] = new List<KeyValuePair<StoreLocation, PropertyBag>>(); keys.Add(key); }
                groups[key].Add(h);
            }
            foreach (string key in keys)
            {
                List<KeyValuePair<StoreLocation, PropertyBag>> g = groups[key];
                object[] row = _columns.ConvertAll(c => string.Equals(c, "DAV:visiblecount", StringComparison.OrdinalIgnoreCase) ? (object)g.Count : g[0].Value.Get(c)).ToArray();
                rows.Add(new KeyValuePair<StoreLocation, object[]>(g[0].Key, row));
            }
            return rows;
        }
    }
}
