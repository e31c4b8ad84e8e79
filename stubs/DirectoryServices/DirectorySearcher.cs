// Stand-in for System.DirectoryServices.DirectorySearcher and its results: a subtree search of the
// directory kept in folders, with LDAP filters of the forms (&...), (|...), (!...), (attr=value),
// (attr=*) and values with * wildcards, matched without regard to case.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using ADODB.ExOLEDB;

namespace System.DirectoryServices
{
    public class DirectorySearcher
    {
        public DirectorySearcher() { Filter = "(objectClass=*)"; }
        public DirectorySearcher(DirectoryEntry searchRoot) : this() { SearchRoot = searchRoot; }

        public DirectoryEntry SearchRoot { get; set; }
        public string Filter { get; set; }

        public SearchResult FindOne()
        {
            SearchResultCollection all = FindAll();
            return all.Count == 0 ? null : all[0];
        }

        public SearchResultCollection FindAll()
        {
            if (SearchRoot == null) throw new InvalidOperationException("SearchRoot is not set.");
            string rootDn = SearchRoot.Dn;
            if (!DirectoryStore.Exists(rootDn)) throw DirectoryStore.NoSuchObject(rootDn);
            int pos = 0;
            Func<PropertyBag, bool> match = ParseFilter(Filter.Trim(), ref pos);
            List<SearchResult> results = new List<SearchResult>();
            Walk(rootDn, match, results);
            return new SearchResultCollection(results);
        }

        private void Walk(string dn, Func<PropertyBag, bool> match, List<SearchResult> results)
        {
            PropertyBag bag = DirectoryStore.Read(dn);
            if (match(bag))
                results.Add(new SearchResult(SearchRoot.Relative(dn), bag));
            foreach (string child in DirectoryStore.Children(dn))
                Walk(child, match, results);
        }

        private static ArgumentException BadFilter(string filter)
        {
            return new ArgumentException("The (" + filter + ") search filter is invalid.");
        }

        private static Func<PropertyBag, bool> ParseFilter(string f, ref int pos)
        {
            if (pos >= f.Length || f[pos] != '(') throw BadFilter(f);
            pos++;
            Func<PropertyBag, bool> result;
            char op = f[pos];
            if (op == '&' || op == '|')
            {
                pos++;
                List<Func<PropertyBag, bool>> parts = new List<Func<PropertyBag, bool>>();
                while (pos < f.Length && f[pos] == '(') parts.Add(ParseFilter(f, ref pos));
                if (op == '&') result = b => parts.TrueForAll(p => p(b));
                else result = b => parts.Exists(p => p(b));
            }
            else if (op == '!')
            {
                pos++;
                Func<PropertyBag, bool> inner = ParseFilter(f, ref pos);
                result = b => !inner(b);
            }
            else
            {
                int close = f.IndexOf(')', pos);
                if (close < 0) throw BadFilter(f);
                string item = f.Substring(pos, close - pos);
                int eq = item.IndexOf('=');
                if (eq <= 0) throw BadFilter(f);
                string attr = item.Substring(0, eq);
                Regex pattern = new Regex("^" + Regex.Escape(item.Substring(eq + 1)).Replace("\\*", ".*") + "$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
                result = b => DirectoryStore.Values(b, attr).Exists(v => pattern.IsMatch(Convert.ToString(v)));
                pos = close;
            }
            if (pos >= f.Length || f[pos] != ')') throw BadFilter(f);
            pos++;
            return result;
        }
    }

    public class SearchResultCollection : IEnumerable, IDisposable
    {
        private readonly List<SearchResult> _results;

        internal SearchResultCollection(List<SearchResult> results) { _results = results; }

        public int Count { get { return _results.Count; } }
        public SearchResult this[int index] { get { return _results[index]; } }
        public IEnumerator GetEnumerator() { return _results.GetEnumerator(); }
        public void Dispose() { }
    }

    public class SearchResult
    {
        private readonly DirectoryEntry _entry;

        internal SearchResult(DirectoryEntry entry, PropertyBag attributes)
        {
            _entry = entry;
            attributes.Set("adspath", entry.Path);
            Properties = new ResultPropertyCollection(attributes);
        }

        public string Path { get { return _entry.Path; } }
        public ResultPropertyCollection Properties { get; private set; }

        public DirectoryEntry GetDirectoryEntry()
        {
            return _entry.Relative(_entry.Dn);
        }
    }

    public class ResultPropertyCollection
    {
        private readonly PropertyBag _bag;

        internal ResultPropertyCollection(PropertyBag bag) { _bag = bag; }

        public bool Contains(string propertyName) { return _bag.Contains(propertyName); }
        public ResultPropertyValueCollection this[string name] { get { return new ResultPropertyValueCollection(DirectoryStore.Values(_bag, name)); } }
    }

    public class ResultPropertyValueCollection : IEnumerable
    {
        private readonly List<object> _values;

        internal ResultPropertyValueCollection(List<object> values) { _values = values; }

        public int Count { get { return _values.Count; } }
        public object this[int index] { get { return _values[index]; } }
        public IEnumerator GetEnumerator() { return _values.GetEnumerator(); }
    }
}
