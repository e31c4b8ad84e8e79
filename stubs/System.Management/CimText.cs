// Stands in for the WMI text forms of System.Management: values kept in their CIM types, an object
// as MOF and as CIM-XML (DTD 2.0) text, and CIM-XML read back into objects.
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;

namespace System.Management
{
    internal static class CimText
    {
        private static Type ClrType(string cimType)
        {
            switch (cimType)
            {
                case "boolean": return typeof(bool);
                case "uint8": return typeof(byte);
                case "uint16": return typeof(ushort);
                case "uint32": return typeof(uint);
                case "uint64": return typeof(ulong);
                case "sint32": return typeof(int);
                case "object": return typeof(object);
                default: return typeof(string);
            }
        }

        internal static object Coerce(string cimType, object value)
        {
            if (value == null || cimType == "object")
                return value;
            if (cimType.EndsWith("[]", StringComparison.Ordinal))
            {
                var itemType = cimType.Substring(0, cimType.Length - 2);
                var items = ((Collections.IEnumerable)value).Cast<object>().ToArray();
                var array = Array.CreateInstance(ClrType(itemType), items.Length);
                for (var i = 0; i < items.Length; i++)
                    array.SetValue(Coerce(itemType, items[i]), i);
                return array;
            }
            var type = ClrType(cimType);
            return type == typeof(string) ? value.ToString() : Convert.ChangeType(value, type, CultureInfo.InvariantCulture);
        }

        private static string Format(object value, TextFormat format)
        {
            if (value is bool)
                return (bool)value ? "true" : "false";
            var embedded = value as ManagementBaseObject;
            if (embedded != null)
                return embedded.GetText(format);
            var formattable = value as IFormattable;
            return formattable != null ? formattable.ToString(null, CultureInfo.InvariantCulture) : value.ToString();
        }

        internal static XElement Xml(ManagementBaseObject mo)
        {
            var instance = new XElement("INSTANCE", new XAttribute("CLASSNAME", mo.ClassName));
            foreach (var p in mo.Props)
            {
                var isArray = p.Type.EndsWith("[]", StringComparison.Ordinal);
                var property = new XElement(isArray ? "PROPERTY.ARRAY" : "PROPERTY", new XAttribute("NAME", p.Name), new XAttribute("TYPE", p.Type.TrimEnd('[', ']')));
                if (p.Value != null)
                    property.Add(isArray
                        ? new XElement("VALUE.ARRAY", ((Array)p.Value).Cast<object>().Select(v => new XElement("VALUE", Format(v, TextFormat.CimDtd20))))
                        : new XElement("VALUE", Format(p.Value, TextFormat.CimDtd20)));
                instance.Add(property);
            }
            return instance;
        }

        internal static IEnumerable<ManagementBaseObject> Read(string xml)
        {
            foreach (var instance in XElement.Parse(xml).DescendantsAndSelf("INSTANCE"))
            {
                var mo = new ManagementBaseObject((string)instance.Attribute("CLASSNAME"));
                foreach (var p in instance.Elements().Where(e => e.Name.LocalName.StartsWith("PROPERTY", StringComparison.Ordinal)))
                {
                    var isArray = p.Name.LocalName == "PROPERTY.ARRAY";
                    var type = (string)p.Attribute("TYPE") + (isArray ? "[]" : "");
                    object value = isArray
                        ? p.Elements("VALUE.ARRAY").Elements("VALUE").Select(v => v.Value).ToArray()
                        : p.Element("VALUE")?.Value;
                    if (isArray && p.Element("VALUE.ARRAY") == null)
                        value = null;
                    mo.Props.Add(new PropertyData((string)p.Attribute("NAME"), type, value));
                }
                yield return mo;
            }
        }

        internal static string Mof(ManagementBaseObject mo, string indent)
        {
            var text = new System.Text.StringBuilder();
            text.Append("instance of ").Append(mo.ClassName).Append("\n").Append(indent).Append("{\n");
            foreach (var p in mo.Props.Where(p => p.Value != null))
            {
                var array = p.Value as Array;
                var values = (array != null ? array.Cast<object>() : new[] { p.Value }).Select(v =>
                    v is string ? "\"" + ((string)v).Replace("\\", "\\\\").Replace("\"", "\\\"") + "\""
                    : v is ManagementBaseObject ? Mof((ManagementBaseObject)v, indent + "\t")
                    : v is bool ? ((bool)v ? "TRUE" : "FALSE")
                    : Format(v, TextFormat.Mof));
                var joined = string.Join(", ", values);
                text.Append(indent).Append('\t').Append(p.Name).Append(" = ").Append(array != null ? "{" + joined + "}" : joined).Append(";\n");
            }
            return text.Append(indent).Append("};").ToString();
        }
    }
}
