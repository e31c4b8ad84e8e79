// Part of the ADODB stand-in's Exchange store (ExOLEDB over folders): an ordered set of named
// property values, kept in a small XML file beside each item and in each folder.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Xml;

namespace ADODB.ExOLEDB
{
    public sealed class PropertyBag : IEnumerable<KeyValuePair<string, object>>
    {
        private readonly List<KeyValuePair<string, object>> _items = new List<KeyValuePair<string, object>>();

        public int Count { get { return _items.Count; } }

        private int IndexOf(string name)
        {
            for (int i = 0; i < _items.Count; i++)
                if (string.Equals(_items[i].Key, name, StringComparison.OrdinalIgnoreCase))
                    return i;
            return -1;
        }

        public bool Contains(string name) { return IndexOf(name) >= 0; }

        /// <summary>The value, or DBNull.Value when the property is not set.</summary>
        public object Get(string name)
        {
            int i = IndexOf(name);
            return i < 0 ? DBNull.Value : _items[i].Value;
        }

        public void Set(string name, object value)
        {
            int i = IndexOf(name);
            if (value == null || value is DBNull)
            {
                if (i >= 0) _items.RemoveAt(i);
                return;
            }
            if (i >= 0) _items[i] = new KeyValuePair<string, object>(_items[i].Key, value);
            else _items.Add(new KeyValuePair<string, object>(name, value));
        }

        public void Remove(string name)
        {
            int i = IndexOf(name);
            if (i >= 0) _items.RemoveAt(i);
        }

        public IEnumerator<KeyValuePair<string, object>> GetEnumerator() { return _items.GetEnumerator(); }
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() { return GetEnumerator(); }

        public static PropertyBag Load(string file)
        {
            PropertyBag bag = new PropertyBag();
            if (!File.Exists(file))
                return bag;
            XmlDocument doc = new XmlDocument();
            doc.Load(file);
            foreach (XmlElement e in doc.DocumentElement.SelectNodes("prop"))
                bag.Set(e.GetAttribute("name"), FromXml(e.GetAttribute("type"), e));
            return bag;
        }

        public void Save(string file)
        {
            XmlDocument doc = new XmlDocument();
            XmlElement root = doc.CreateElement("props");
            doc.AppendChild(root);
            foreach (KeyValuePair<string, object> kv in _items)
            {
                XmlElement e = doc.CreateElement("prop");
                e.SetAttribute("name", kv.Key);
                e.SetAttribute("type", ToXml(kv.Value, e));
                root.AppendChild(e);
            }
            doc.Save(file);
        }

        private static string ToXml(object v, XmlElement e)
        {
            if (v is bool) { e.InnerText = (bool)v ? "1" : "0"; return "boolean"; }
            if (v is int || v is short || v is byte) { e.InnerText = Convert.ToString(v, CultureInfo.InvariantCulture); return "int"; }
            if (v is long) { e.InnerText = Convert.ToString(v, CultureInfo.InvariantCulture); return "i8"; }
            if (v is double || v is float || v is decimal) { e.InnerText = Convert.ToString(v, CultureInfo.InvariantCulture); return "float"; }
            if (v is DateTime) { e.InnerText = ((DateTime)v).ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.fffZ", CultureInfo.InvariantCulture); return "dateTime.tz"; }
            if (v is byte[]) { e.InnerText = Convert.ToBase64String((byte[])v); return "bin.base64"; }
            if (v is byte[][])
            {
                foreach (byte[] b in (byte[][])v)
                    e.AppendChild(e.OwnerDocument.CreateElement("v")).InnerText = Convert.ToBase64String(b);
                return "mv.bin.base64";
            }
            if (v is string[])
            {
                foreach (string s in (string[])v)
                    e.AppendChild(e.OwnerDocument.CreateElement("v")).InnerText = s;
                return "mv.string";
            }
            e.InnerText = Convert.ToString(v, CultureInfo.InvariantCulture);
            return "string";
        }

        private static object FromXml(string type, XmlElement e)
        {
            string t = e.InnerText;
            switch (type)
            {
                case "boolean": return t == "1" || string.Equals(t, "true", StringComparison.OrdinalIgnoreCase);
                case "int": return int.Parse(t, CultureInfo.InvariantCulture);
                case "i8": return long.Parse(t, CultureInfo.InvariantCulture);
                case "float": return double.Parse(t, CultureInfo.InvariantCulture);
                case "dateTime.tz": return DateTime.Parse(t, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal);
                case "bin.base64": return Convert.FromBase64String(t);
                case "mv.bin.base64":
                    {
                        List<byte[]> list = new List<byte[]>();
                        foreach (XmlElement v in e.SelectNodes("v")) list.Add(Convert.FromBase64String(v.InnerText));
                        return list.ToArray();
                    }
                case "mv.string":
                    {
                        List<string> list = new List<string>();
                        foreach (XmlElement v in e.SelectNodes("v")) list.Add(v.InnerText);
                        return list.ToArray();
                    }
                default: return t;
            }
        }
    }
}
