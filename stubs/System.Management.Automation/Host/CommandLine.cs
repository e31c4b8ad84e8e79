// Part of the System.Management.Automation stand-in (the Exchange server behind remote PowerShell): reads a
// PowerShell command line the way PowerShell binds it: -Name value, -Name:value, switches, positional values,
// 'single' and "double" quoted strings (`-escapes), $variables, { script blocks } and comma lists. A word a
// command does not take fails as PowerShell fails it ("A positional parameter cannot be found ...").
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace System.Management.Automation.StandIn
{
    internal sealed class CmdletException : Exception
    {
        internal CmdletException(string message, string reason, ErrorCategory category) : base(message)
        {
            Reason = reason;
            Category = category;
        }

        internal string Reason { get; }
        internal ErrorCategory Category { get; }

        internal static CmdletException NotFound(string identity, string server)
        {
            return new CmdletException("The operation couldn't be performed because object '" + identity + "' couldn't be found on '" + server + "'.",
                "ManagementObjectNotFoundException", ErrorCategory.ObjectNotFound);
        }

        internal static CmdletException Invalid(string message)
        {
            return new CmdletException(message, "ArgumentException", ErrorCategory.InvalidArgument);
        }
    }

    /// <summary>The text between the braces of a { script block }.</summary>
    internal sealed class ScriptBlockText
    {
        internal ScriptBlockText(string text)
        {
            Text = text;
        }

        internal string Text { get; }

        public override string ToString()
        {
            return Text;
        }
    }

    internal sealed class Token
    {
        internal string Parameter;
        internal object Value;
        internal bool Inline;
    }

    /// <summary>The values a command was given, by parameter name (any case).</summary>
    internal sealed class Bound
    {
        internal readonly Dictionary<string, object> Values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        internal string this[string name]
        {
            get { return Values.TryGetValue(name, out object v) && v != null ? (v is string[] a ? string.Join(",", a) : v.ToString()) : null; }
        }

        internal object Raw(string name)
        {
            return Values.TryGetValue(name, out object v) ? v : null;
        }

        internal string[] List(string name)
        {
            object v = Raw(name);
            return v == null ? new string[0] : v as string[] ?? new[] { v.ToString() };
        }
    }

    internal sealed class Cmdlet
    {
        private readonly string[] m_Positional;
        private readonly string[] m_Named;
        private readonly string[] m_Switches;

        /// <param name="positional">parameters that also take values by position, in order (space separated)</param>
        /// <param name="named">parameters taken by name only</param>
        /// <param name="switches">parameters that take no value (or one after a colon)</param>
        internal Cmdlet(string name, bool exchange, string positional, string named, string switches, Func<Bound, IEnumerable<PSObject>> run)
        {
            Name = name;
            Exchange = exchange;
            m_Positional = Words(positional);
            m_Named = Words(named);
            m_Switches = Words(switches);
            Run = run;
        }

        internal string Name { get; }
        internal bool Exchange { get; }
        internal Func<Bound, IEnumerable<PSObject>> Run { get; }

        private static string[] Words(string list)
        {
            return list.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
        }

        internal Bound Bind(List<Token> tokens)
        {
            Bound bound = new Bound();
            Queue<string> positions = new Queue<string>(m_Positional);
            for (int i = 0; i < tokens.Count; i++)
            {
                Token t = tokens[i];
                if (t.Parameter == null)
                {
                    while (positions.Count > 0 && bound.Values.ContainsKey(positions.Peek())) positions.Dequeue();
                    if (positions.Count == 0)
                        throw new CmdletException("A positional parameter cannot be found that accepts argument '" + t.Value + "'.",
                            "ParameterBindingException", ErrorCategory.InvalidArgument);
                    bound.Values[positions.Dequeue()] = t.Value;
                    continue;
                }
                string name = m_Switches.FirstOrDefault(s => s.Equals(t.Parameter, StringComparison.OrdinalIgnoreCase));
                if (name != null)
                {
                    bound.Values[name] = t.Inline ? t.Value : true;
                    continue;
                }
                name = m_Positional.Concat(m_Named).FirstOrDefault(s => s.Equals(t.Parameter, StringComparison.OrdinalIgnoreCase));
                if (name == null)
                    throw new CmdletException("A parameter cannot be found that matches parameter name '" + t.Parameter + "'.",
                        "ParameterBindingException", ErrorCategory.InvalidArgument);
                if (!t.Inline)
                {
                    if (i + 1 >= tokens.Count || tokens[i + 1].Parameter != null)
                        throw new CmdletException("Missing an argument for parameter '" + name + "'. Specify a parameter and try again.",
                            "ParameterBindingException", ErrorCategory.InvalidArgument);
                    t = tokens[++i];
                }
                bound.Values[name] = t.Value;
            }
            return bound;
        }
    }

    internal static class CommandLine
    {
        private static bool IsDash(char c)
        {
            return c == '-' || c == '\u2013' || c == '\u2014';
        }

        /// <summary>Splits "Verb-Noun args" into the command name and its arguments.</summary>
        internal static List<Token> Tokenize(string text, Func<string, object> variable, out string command)
        {
            int i = 0;
            SkipSpace(text, ref i);
            int start = i;
            while (i < text.Length && !char.IsWhiteSpace(text[i])) i++;
            command = text.Substring(start, i - start);

            List<Token> tokens = new List<Token>();
            while (SkipSpace(text, ref i))
            {
                if (IsDash(text[i]) && i + 1 < text.Length && char.IsLetter(text[i + 1]))
                {
                    start = ++i;
                    while (i < text.Length && (char.IsLetterOrDigit(text[i]) || text[i] == '_')) i++;
                    Token t = new Token { Parameter = text.Substring(start, i - start) };
                    if (i < text.Length && text[i] == ':')
                    {
                        i++;
                        t.Value = ReadValue(text, ref i, variable);
                        t.Inline = true;
                    }
                    tokens.Add(t);
                }
                else
                {
                    tokens.Add(new Token { Value = ReadValue(text, ref i, variable) });
                }
            }
            return tokens;
        }

        /// <summary>The comma-separated values of a method call's parentheses.</summary>
        internal static List<object> Arguments(string text, Func<string, object> variable)
        {
            int i = 0;
            object value = SkipSpace(text, ref i) ? ReadValue(text, ref i, variable) : null;
            return value == null ? new List<object>() : (value as string[])?.Cast<object>().ToList() ?? new List<object> { value };
        }

        private static bool SkipSpace(string text, ref int i)
        {
            while (i < text.Length && char.IsWhiteSpace(text[i])) i++;
            return i < text.Length;
        }

        private static object ReadValue(string text, ref int i, Func<string, object> variable)
        {
            List<object> items = new List<object> { ReadAtom(text, ref i, variable) };
            while (true)
            {
                int j = i;
                if (!SkipSpace(text, ref j) || text[j] != ',') break;
                i = j + 1;
                SkipSpace(text, ref i);
                items.Add(ReadAtom(text, ref i, variable));
            }
            return items.Count == 1 ? items[0] : items.Select(o => Convert.ToString(o)).ToArray();
        }

        private static object ReadAtom(string text, ref int i, Func<string, object> variable)
        {
            char c = i < text.Length ? text[i] : ' ';
            StringBuilder sb = new StringBuilder();
            if (c == '\'' || c == '"' || c == '\u2018' || c == '\u2019' || c == '\u201C' || c == '\u201D')
            {
                bool single = c == '\'' || c == '\u2018' || c == '\u2019';
                for (i++; i < text.Length; i++)
                {
                    char d = text[i];
                    bool quote = single ? (d == '\'' || d == '\u2018' || d == '\u2019') : (d == '"' || d == '\u201C' || d == '\u201D');
                    if (!single && d == '`' && i + 1 < text.Length)
                    {
                        sb.Append(text[++i]);
                    }
                    else if (quote && i + 1 < text.Length && text[i + 1] == d)
                    {
                        sb.Append(d);
                        i++;
                    }
                    else if (quote)
                    {
                        i++;
                        return sb.ToString();
                    }
                    else
                    {
                        sb.Append(d);
                    }
                }
                throw CmdletException.Invalid("The string is missing the terminator: " + c + ".");
            }
            if (c == '{')
            {
                int depth = 0, start = i;
                char quote = '\0';
                for (; i < text.Length; i++)
                {
                    char d = text[i];
                    if (quote != '\0') { if (d == quote) quote = '\0'; }
                    else if (d == '"' || d == '\'') quote = d;
                    else if (d == '{') depth++;
                    else if (d == '}' && --depth == 0) return new ScriptBlockText(text.Substring(start + 1, i++ - start - 1));
                }
                throw CmdletException.Invalid("Missing closing '}' in statement block.");
            }
            while (i < text.Length && !char.IsWhiteSpace(text[i]) && text[i] != ',' && text[i] != ')') sb.Append(text[i++]);
            string word = sb.ToString();
            if (!word.StartsWith("$")) return word;
            switch (word.Substring(1).ToLowerInvariant())
            {
                case "true": return true;
                case "false": return false;
                case "null": return null;
                default: return variable(word.Substring(1));
            }
        }
    }
}
