// Stand-in for WMI (System.Management), which Mono does not implement: only the members the parts call.
// Queries "SELECT <props|*> FROM <class>" are answered from the
// machine-description XML file named by the environment variable IXVEVO_WMI_MACHINE (format: machine.xml
// beside this file). Without the variable or the file every query returns an empty collection. Every
// property of a matching object is returned; one the file does not give reads as null.
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text.RegularExpressions;
using System.Xml;

namespace System.Management
{
    public class ManagementScope
    {
        internal readonly string Namespace;

        // "\\localhost\root\cimv2", "\\.\root\cimv2" and "root\cimv2" all name the local namespace root\cimv2.
        public ManagementScope(string path)
        {
            path = path.Replace('/', '\\');
            Namespace = path.StartsWith("\\\\") ? path.Substring(path.IndexOf('\\', 2) + 1) : path;
        }
    }

    public class ManagementPath
    {
        internal readonly string ClassName;

        // Singleton paths "Class=@", the only form the parts use.
        public ManagementPath(string path) { ClassName = path.Split('=')[0]; }
    }

    public class ObjectGetOptions { }

    public class ObjectQuery
    {
        internal readonly string Text;

        public ObjectQuery(string query) { Text = query; }
    }

    public class ManagementObjectSearcher : IDisposable
    {
        readonly string space, query;

        public ManagementObjectSearcher(string query) : this("root\\cimv2", query) { }
        public ManagementObjectSearcher(ObjectQuery query) : this("root\\cimv2", query.Text) { }
        public ManagementObjectSearcher(ManagementScope scope, ObjectQuery query) : this(scope.Namespace, query.Text) { }
        public ManagementObjectSearcher(string scope, string query)
        {
            space = new ManagementScope(scope).Namespace;
            this.query = query;
        }

        public ManagementObjectCollection Get() { return new ManagementObjectCollection(Machine.Query(space, query)); }

        public void Dispose() { }
    }

    public class ManagementObjectCollection : IEnumerable, IDisposable
    {
        readonly List<ManagementObject> objects;

        internal ManagementObjectCollection(List<ManagementObject> objects) { this.objects = objects; }

        public IEnumerator GetEnumerator() { return objects.GetEnumerator(); }

        public void Dispose() { }
    }

    public class ManagementObject
    {
        readonly Dictionary<string, object> values;

        internal ManagementObject(Dictionary<string, object> values) { this.values = values; }

        // The first object of the path's class; none found: every property reads as null.
        public ManagementObject(ManagementScope scope, ManagementPath path, ObjectGetOptions options)
        {
            List<ManagementObject> found = Machine.Query(scope.Namespace, "SELECT * FROM " + path.ClassName);
            values = found.Count > 0 ? found[0].values : new Dictionary<string, object>();
        }

        public object this[string propertyName] { get { return Properties[propertyName].Value; } }

        public PropertyDataCollection Properties { get { return new PropertyDataCollection(values); } }
    }

    public class PropertyDataCollection
    {
        readonly Dictionary<string, object> values;

        internal PropertyDataCollection(Dictionary<string, object> values) { this.values = values; }

        public PropertyData this[string propertyName]
        {
            get
            {
                object value;
                values.TryGetValue(propertyName, out value);
                return new PropertyData(value);
            }
        }
    }

    public class PropertyData
    {
        internal PropertyData(object value) { Value = value; }

        public object Value { get; private set; }
    }

    static class Machine
    {
        // CIM type names of the file's type attribute (default string); "[]" makes an array of <item> children.
        static readonly Dictionary<string, Type> Types = new Dictionary<string, Type>(StringComparer.OrdinalIgnoreCase)
        {
            { "string", typeof(string) }, { "boolean", typeof(bool) }, { "uint16", typeof(ushort) }, { "uint32", typeof(uint) }
        };

        static readonly Regex Wql = new Regex(@"^\s*select\s+.+?\s+from\s+(\w+)\s*$", RegexOptions.IgnoreCase | RegexOptions.Singleline);

        internal static List<ManagementObject> Query(string space, string query)
        {
            Match wql = Wql.Match(query);
            if (!wql.Success) throw new ArgumentException("Invalid query: " + query);
            List<ManagementObject> result = new List<ManagementObject>();
            string file = Environment.GetEnvironmentVariable("IXVEVO_WMI_MACHINE");
            if (string.IsNullOrEmpty(file) || !File.Exists(file)) return result;

            XmlDocument machine = new XmlDocument();
            machine.Load(file);
            foreach (XmlElement ns in machine.DocumentElement.SelectNodes("namespace"))
            {
                if (!string.Equals(ns.GetAttribute("name"), space, StringComparison.OrdinalIgnoreCase)) continue;
                foreach (XmlElement obj in ns.SelectNodes("object"))
                {
                    if (!string.Equals(obj.GetAttribute("class"), wql.Groups[1].Value, StringComparison.OrdinalIgnoreCase)) continue;
                    Dictionary<string, object> values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                    foreach (XmlElement property in obj.SelectNodes("property"))
                        values[property.GetAttribute("name")] = Read(property);
                    result.Add(new ManagementObject(values));
                }
            }
            return result;
        }

        static object Read(XmlElement property)
        {
            string type = property.GetAttribute("type");
            if (type == "") type = "string";
            if (!type.EndsWith("[]")) return Convert.ChangeType(property.InnerText, Types[type], CultureInfo.InvariantCulture);

            Type itemType = Types[type.Substring(0, type.Length - 2)];
            XmlNodeList items = property.SelectNodes("item");
            Array array = Array.CreateInstance(itemType, items.Count);
            for (int i = 0; i < items.Count; i++)
                array.SetValue(Convert.ChangeType(items[i].InnerText, itemType, CultureInfo.InvariantCulture), i);
            return array;
        }
    }
}
