// Stand-in for the WMI service of the Hyper-V hosts (and of their guests) that the suite asks over
// System.Management and WbemScripting: it serves the hosts, namespaces, instances, associations and
// method results of a host inventory file. The file is the setting HYPERV_INVENTORY (environment
// variable, else appSetting of the program's .config), else HyperVInventory.xml beside this assembly.
// Format (see the sample): <Classes [Namespace]> <Class Name Super Keys Roles type="Prop,Prop"/> gives
// the property types (boolean, uint8..uint64, sint8..sint64, real32, real64, string, datetime,
// reference, object; "...Array" for arrays) and key properties; <Host Name> <Namespace Name> hold the
// instances as elements named by their class, properties as attributes (arrays separated by '|'; an empty
// value is an empty string, an empty array, else null), or as a child element holding <V> values or
// embedded instances. "@id" refers to the instance with _id="id";
// a child instance with _via="Association" is associated with its parent through that class, whose
// Roles name the parent's role first. %COMPUTERNAME% stands for this machine's name.
using System.Collections.Generic;
using System.Configuration;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml.Linq;

namespace System.Management
{
    internal static class Inventory
    {
        internal sealed class Instance
        {
            public string ClassName, Id, Path;
            public Namespace Ns;
            public readonly List<PropertyData> Properties = new List<PropertyData>();
            public PropertyData Find(string name) { return Properties.Find(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase)); }
            public object this[string name] { get { PropertyData p = Find(name); return p == null ? null : p.Value; } }
        }

        internal sealed class Namespace
        {
            public Host Host;
            public string Name;
            public readonly List<Instance> Instances = new List<Instance>();
        }

        internal sealed class Host
        {
            public string Name;
            public readonly Dictionary<string, Namespace> Namespaces = new Dictionary<string, Namespace>(StringComparer.OrdinalIgnoreCase);
            public readonly Dictionary<string, Instance> Ids = new Dictionary<string, Instance>(StringComparer.OrdinalIgnoreCase);
        }

        private sealed class ClassDef
        {
            public string Name, Super;
            public string[] Keys = new string[0], Roles = new string[0];
            public readonly List<KeyValuePair<string, CimType>> Types = new List<KeyValuePair<string, CimType>>();
            public readonly HashSet<string> Arrays = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        }

        private sealed class Data
        {
            public readonly List<Host> Hosts = new List<Host>();
            public readonly Dictionary<string, ClassDef> Classes = new Dictionary<string, ClassDef>(StringComparer.OrdinalIgnoreCase);
            public readonly Dictionary<string, Instance> Paths = new Dictionary<string, Instance>(StringComparer.OrdinalIgnoreCase);
        }

        private static readonly object sync = new object();
        private static Data data;
        private static string dataFile;
        private static DateTime dataTime;

        internal static string FileName
        {
            get
            {
                string file = Environment.GetEnvironmentVariable("HYPERV_INVENTORY");
                if (string.IsNullOrEmpty(file)) file = ConfigurationManager.AppSettings["HYPERV_INVENTORY"];
                if (string.IsNullOrEmpty(file)) file = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(typeof(Inventory).Assembly.Location), "HyperVInventory.xml");
                return System.IO.Path.GetFullPath(file);
            }
        }

        private static Data Current
        {
            get
            {
                lock (sync)
                {
                    string file = FileName;
                    DateTime time = File.GetLastWriteTimeUtc(file);
                    if (data == null || file != dataFile || time != dataTime)
                    {
                        data = Load(File.ReadAllText(file).Replace("%COMPUTERNAME%", Environment.MachineName));
                        dataFile = file;
                        dataTime = time;
                    }
                    return data;
                }
            }
        }

        // ---- loading ----

        private static Data Load(string xml)
        {
            Data d = new Data();
            XElement root = XDocument.Parse(xml).Root;
            foreach (XElement classes in root.Elements("Classes"))
            {
                string ns = (string)classes.Attribute("Namespace");
                foreach (XElement c in classes.Elements("Class"))
                {
                    ClassDef def = new ClassDef { Name = (string)c.Attribute("Name"), Super = (string)c.Attribute("Super") };
                    foreach (XAttribute a in c.Attributes())
                    {
                        string n = a.Name.LocalName;
                        if (n == "Name" || n == "Super") continue;
                        string[] names = a.Value.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(s => s.Trim()).ToArray();
                        if (n == "Keys") { def.Keys = names; continue; }
                        if (n == "Roles") { def.Roles = names; foreach (string r in names) def.Types.Add(new KeyValuePair<string, CimType>(r, CimType.Reference)); continue; }
                        bool isArray = n.EndsWith("Array");
                        CimType type = TypeOf(isArray ? n.Substring(0, n.Length - 5) : n);
                        foreach (string p in names)
                        {
                            def.Types.Add(new KeyValuePair<string, CimType>(p, type));
                            if (isArray) def.Arrays.Add(p);
                        }
                    }
                    d.Classes[(ns == null ? "" : ns + ":") + def.Name] = def;
                }
            }
            List<Instance> all = new List<Instance>();
            foreach (XElement h in root.Elements("Host"))
            {
                Host host = new Host { Name = (string)h.Attribute("Name") };
                d.Hosts.Add(host);
                foreach (XElement n in h.Elements("Namespace"))
                {
                    Namespace ns = new Namespace { Host = host, Name = (string)n.Attribute("Name") };
                    host.Namespaces[ns.Name] = ns;
                    foreach (XElement e in n.Elements()) LoadInstance(d, ns, e, null, all);
                }
            }
            // Paths first from the plain keys, then references resolved, then association paths.
            foreach (Instance i in all) i.Path = MakePath(d, i);
            foreach (Instance i in all)
                foreach (PropertyData p in i.Properties) p.Value = Finish(d, i, p);
            foreach (Instance i in all)
            {
                i.Path = MakePath(d, i);
                d.Paths[i.Path] = i;
            }
            return d;
        }

        private static int autoId;

        private static Instance LoadInstance(Data d, Namespace ns, XElement e, Instance parent, List<Instance> all)
        {
            Instance inst = NewInstance(d, ns, e.Name.LocalName);
            inst.Id = (string)e.Attribute("_id") ?? "#" + (++autoId).ToString(CultureInfo.InvariantCulture);
            foreach (XAttribute a in e.Attributes())
            {
                if (a.Name.LocalName.StartsWith("_")) continue;
                Set(d, ns, inst, a.Name.LocalName, a.Value.Split('|'));
            }
            if (all != null) { ns.Instances.Add(inst); ns.Host.Ids[inst.Id] = inst; all.Add(inst); }
            foreach (XElement c in e.Elements())
            {
                string via = (string)c.Attribute("_via");
                if (via != null)
                {
                    Instance child = LoadInstance(d, ns, c, inst, all);
                    Instance assoc = NewInstance(d, ns, via);
                    string[] roles = Roles(d, assoc);
                    if (roles.Length != 2) throw new InvalidDataException("Inventory: " + via + " is no association with two Roles");
                    assoc.Id = "#" + (++autoId).ToString(CultureInfo.InvariantCulture);
                    Set(d, ns, assoc, roles[0], new[] { "@" + inst.Id });
                    Set(d, ns, assoc, roles[1], new[] { "@" + child.Id });
                    ns.Instances.Add(assoc);
                    all.Add(assoc);
                }
                else if (c.Elements().Any())
                {
                    List<object> values = new List<object>();
                    foreach (XElement v in c.Elements())
                        values.Add(v.Name.LocalName == "V" ? (object)v.Value : LoadInstance(d, ns, v, null, null));
                    PropertyData p = inst.Find(c.Name.LocalName);
                    if (p == null) inst.Properties.Add(p = new PropertyData(c.Name.LocalName, null, CimType.String, true));
                    p.Value = values.ToArray();
                }
                else Set(d, ns, inst, c.Name.LocalName, new[] { c.Value });
            }
            return inst;
        }

        /// <summary>An instance of the class with every declared property of it and its superclasses, all null.</summary>
        private static Instance NewInstance(Data d, Namespace ns, string className)
        {
            Instance inst = new Instance { ClassName = className, Ns = ns };
            foreach (ClassDef def in Chain(d, ns, className))
                foreach (KeyValuePair<string, CimType> t in def.Types)
                    if (inst.Find(t.Key) == null) inst.Properties.Add(new PropertyData(t.Key, null, t.Value, def.Arrays.Contains(t.Key)));
            return inst;
        }

        /// <summary>The definitions of the class and its superclasses, the namespace's own before the common ones.</summary>
        private static IEnumerable<ClassDef> Chain(Data d, Namespace ns, string className)
        {
            while (className != null)
            {
                ClassDef own = null, common;
                if (ns != null && d.Classes.TryGetValue(ns.Name + ":" + className, out own)) yield return own;
                if (d.Classes.TryGetValue(className, out common)) yield return common;
                className = own != null && own.Super != null ? own.Super : common == null ? null : common.Super;
            }
        }

        private static bool Known(Data d, Namespace ns, string className) { return Chain(d, ns, className).Any(); }

        private static string[] Roles(Data d, Instance i)
        {
            ClassDef def = Chain(d, i.Ns, i.ClassName).FirstOrDefault(c => c.Roles.Length > 0);
            return def == null ? new string[0] : def.Roles;
        }

        private static void Set(Data d, Namespace ns, Instance inst, string name, string[] texts)
        {
            PropertyData p = inst.Find(name);
            if (p == null) inst.Properties.Add(p = new PropertyData(name, null, CimType.String, false));
            if (!p.IsArray) { p.Value = texts[0].Length == 0 && p.Type != CimType.String ? null : texts[0]; return; }
            p.Value = texts.Length == 1 && texts[0].Length == 0 ? new object[0] : texts.Cast<object>().ToArray();
        }

        /// <summary>Turns the loaded texts into typed values: references resolved, arrays typed, embedded instances serialized.</summary>
        private static object Finish(Data d, Instance owner, PropertyData p)
        {
            object value = p.Value;
            if (value == null) return null;
            if (value is object[])
            {
                object[] items = ((object[])value).Select(v => FinishOne(d, owner, p.Type, v)).ToArray();
                if (!p.IsArray) return items.Length == 0 ? null : items[0];
                Array typed = Array.CreateInstance(p.Type == CimType.Object ? typeof(ManagementBaseObject) : ClrType(p.Type), items.Length);
                Array.Copy(items, typed, items.Length);
                return typed;
            }
            return FinishOne(d, owner, p.Type, value);
        }

        private static object FinishOne(Data d, Instance owner, CimType type, object v)
        {
            Instance embedded = v as Instance;
            if (embedded != null)
            {
                foreach (PropertyData ep in embedded.Properties) ep.Value = Finish(d, embedded, ep);
                return type == CimType.Object ? (object)new ManagementBaseObject(embedded) : ToCimXml(embedded);
            }
            string text = (string)v;
            if (text.StartsWith("@") && owner.Ns != null)
            {
                Instance target;
                if (!owner.Ns.Host.Ids.TryGetValue(text.Substring(1), out target)) throw new InvalidDataException("Inventory: no instance with _id " + text);
                return target.Path;
            }
            return Parse(type, text);
        }

        private static CimType TypeOf(string name)
        {
            switch (name.ToLowerInvariant())
            {
                case "boolean": return CimType.Boolean;
                case "uint8": return CimType.UInt8;
                case "sint8": return CimType.SInt8;
                case "uint16": return CimType.UInt16;
                case "sint16": return CimType.SInt16;
                case "uint32": return CimType.UInt32;
                case "sint32": return CimType.SInt32;
                case "uint64": return CimType.UInt64;
                case "sint64": return CimType.SInt64;
                case "real32": return CimType.Real32;
                case "real64": return CimType.Real64;
                case "datetime": return CimType.DateTime;
                case "reference": return CimType.Reference;
                case "object": return CimType.Object;
                case "char16": return CimType.Char16;
                default: return CimType.String;
            }
        }

        private static Type ClrType(CimType type)
        {
            switch (type)
            {
                case CimType.Boolean: return typeof(bool);
                case CimType.UInt8: return typeof(byte);
                case CimType.SInt8: return typeof(sbyte);
                case CimType.UInt16: return typeof(ushort);
                case CimType.SInt16: return typeof(short);
                case CimType.UInt32: return typeof(uint);
                case CimType.SInt32: return typeof(int);
                case CimType.UInt64: return typeof(ulong);
                case CimType.SInt64: return typeof(long);
                case CimType.Real32: return typeof(float);
                case CimType.Real64: return typeof(double);
                case CimType.Char16: return typeof(char);
                default: return typeof(string);
            }
        }

        private static object Parse(CimType type, string text)
        {
            Type t = ClrType(type);
            if (t == typeof(string)) return text;
            if (t == typeof(bool)) return bool.Parse(text);
            return Convert.ChangeType(text, t, CultureInfo.InvariantCulture);
        }

        private static string MakePath(Data d, Instance i)
        {
            ClassDef keyed = Chain(d, i.Ns, i.ClassName).FirstOrDefault(c => c.Keys.Length > 0 || c.Roles.Length > 0);
            List<string> keys = keyed == null ? new List<string>() : (keyed.Keys.Length > 0 ? keyed.Keys : keyed.Roles).ToList();
            StringBuilder path = new StringBuilder(@"\\" + i.Ns.Host.Name + @"\" + i.Ns.Name + ":" + i.ClassName);
            if (keys.Count == 0) return path.Append(".__Id=\"" + i.Id + "\"").ToString();
            for (int k = 0; k < keys.Count; k++)
            {
                object v = i[keys[k]];
                path.Append(k == 0 ? "." : ",").Append(keys[k]).Append('=');
                if (v is string) path.Append('"').Append(((string)v).Replace("\\", "\\\\").Replace("\"", "\\\"")).Append('"');
                else path.Append(Convert.ToString(v, CultureInfo.InvariantCulture));
            }
            return path.ToString();
        }

        /// <summary>An embedded instance as WMI hands it out in a string: CIM-XML.</summary>
        internal static string ToCimXml(Instance i)
        {
            XElement e = new XElement("INSTANCE", new XAttribute("CLASSNAME", i.ClassName));
            foreach (PropertyData p in i.Properties)
            {
                string type = p.Type == CimType.Reference || p.Type == CimType.Object ? "string" : p.Type.ToString().ToLowerInvariant();
                if (p.IsArray)
                    e.Add(new XElement("PROPERTY.ARRAY", new XAttribute("NAME", p.Name), new XAttribute("TYPE", type),
                        p.Value == null ? null : new XElement("VALUE.ARRAY", ((Array)p.Value).Cast<object>().Select(v => new XElement("VALUE", Text(v))))));
                else
                    e.Add(new XElement("PROPERTY", new XAttribute("NAME", p.Name), new XAttribute("TYPE", type),
                        p.Value == null ? null : new XElement("VALUE", Text(p.Value))));
            }
            return e.ToString(SaveOptions.DisableFormatting);
        }

        private static string Text(object v)
        {
            return v is bool ? ((bool)v ? "TRUE" : "FALSE") : Convert.ToString(v, CultureInfo.InvariantCulture);
        }

        // ---- connecting ----

        /// <summary>The namespace on the named machine; an unknown machine fails as an unreachable one does.</summary>
        internal static Namespace Connect(string server, string nsName)
        {
            Data d = Current;
            Host host = FindHost(d, server);
            if (host == null) throw new COMException("The RPC server is unavailable. (Exception from HRESULT: 0x800706BA)", unchecked((int)0x800706BA));
            nsName = (nsName ?? "").Replace('/', '\\').Trim('\\');
            if (nsName.Length == 0) nsName = @"root\cimv2";
            Namespace ns;
            if (!host.Namespaces.TryGetValue(nsName, out ns))
            {
                if (!string.Equals(nsName, @"root\cimv2", StringComparison.OrdinalIgnoreCase)) throw new ManagementException(ManagementStatus.InvalidNamespace, "Invalid namespace ");
                // A root\cimv2 that the inventory does not list is created empty, where Windows
                // would serve the standard Win32 classes and their instances in it.
                host.Namespaces[nsName] = ns = new Namespace { Host = host, Name = nsName };
            }
            return ns;
        }

        private static Host FindHost(Data d, string server)
        {
            server = (server ?? "").Trim();
            // A machine answers to its name and to its DNS names (hv03.child.hvlab.test is HV03).
            string label = Regex.IsMatch(server, "^[0-9.]+$") ? server : server.Split('.')[0];
            // No name resolution takes place, unlike a real connection: any name whose first label
            // matches an inventory host reaches that host, whatever its domain, and an IP address
            // reaches a host only if the host is named by that exact address.
            Host host = d.Hosts.Find(h => string.Equals(h.Name, server, StringComparison.OrdinalIgnoreCase))
                ?? d.Hosts.Find(h => string.Equals(h.Name, label, StringComparison.OrdinalIgnoreCase));
            if (host != null) return host;
            if (server.Length > 0 && server != "." && !string.Equals(server, Environment.MachineName, StringComparison.OrdinalIgnoreCase)
                && !string.Equals(server, "localhost", StringComparison.OrdinalIgnoreCase) && server != "127.0.0.1") return null;
            // This machine: its inventory entry, else a machine with no Hyper-V, reachable all the same.
            host = d.Hosts.Find(h => string.Equals(h.Name, Environment.MachineName, StringComparison.OrdinalIgnoreCase))
                ?? d.Hosts.Find(h => string.Equals(h.Name, "localhost", StringComparison.OrdinalIgnoreCase));
            if (host == null) lock (sync) d.Hosts.Add(host = new Host { Name = Environment.MachineName });
            return host;
        }

        // ---- queries ----

        internal static List<ManagementBaseObject> Query(ManagementScope scope, string wql)
        {
            Namespace ns = scope.Connected();
            List<ManagementBaseObject> result = new List<ManagementBaseObject>();
            foreach (Instance i in Select(ns, wql)) result.Add(new ManagementObject(i, scope));
            return result;
        }

        internal static List<Instance> Select(Namespace ns, string wql)
        {
            Data d = Current;
            Wql q = new Wql(wql);
            List<Instance> candidates;
            if (string.Equals(q.ClassName, "Win32_PingStatus", StringComparison.OrdinalIgnoreCase))
                candidates = q.EqualsValues("Address").Select(a => Ping(d, ns, a)).ToList();
            else
            {
                if (!Known(d, ns, q.ClassName) && !ns.Instances.Any(i => IsA(d, i, q.ClassName)))
                    throw new ManagementException(ManagementStatus.InvalidClass, "Invalid class ");
                candidates = ns.Instances.Where(i => IsA(d, i, q.ClassName)).ToList();
            }
            List<Instance> result = new List<Instance>();
            foreach (Instance i in candidates)
            {
                if (q.Where != null && !q.Where(i)) continue;
                if (q.Properties == null) { result.Add(i); continue; }
                Instance projection = new Instance { ClassName = i.ClassName, Ns = i.Ns, Id = i.Id, Path = i.Path };
                foreach (string name in q.Properties)
                {
                    PropertyData p = i.Find(name);
                    if (p == null) throw new ManagementException(ManagementStatus.InvalidQuery, "Invalid query ");
                    projection.Properties.Add(p);
                }
                result.Add(projection);
            }
            return result;
        }

        /// <summary>Win32_PingStatus answers for the machines of the inventory; other names do not resolve (11001).</summary>
        private static Instance Ping(Data d, Namespace ns, string address)
        {
            Instance i = NewInstance(d, ns, "Win32_PingStatus");
            // No echo request is sent: each inventory machine answers at once with StatusCode and
            // ResponseTime 0, where Windows reports the real reply and its measured time.
            bool known = FindHost(d, address) != null;
            Put(i, "Address", address, CimType.String);
            Put(i, "PrimaryAddressResolutionStatus", known ? 0u : 11001u, CimType.UInt32);
            Put(i, "StatusCode", known ? (object)0u : null, CimType.UInt32);
            Put(i, "ResponseTime", known ? (object)0u : null, CimType.UInt32);
            i.Path = @"\\" + ns.Host.Name + @"\" + ns.Name + ":Win32_PingStatus.Address=\"" + address + "\"";
            return i;
        }

        private static void Put(Instance i, string name, object value, CimType type)
        {
            PropertyData p = i.Find(name);
            if (p == null) i.Properties.Add(new PropertyData(name, value, type, false)); else p.Value = value;
        }

        private static bool IsA(Data d, Instance i, string className)
        {
            return string.Equals(i.ClassName, className, StringComparison.OrdinalIgnoreCase)
                || Chain(d, i.Ns, i.ClassName).Any(c => string.Equals(c.Super, className, StringComparison.OrdinalIgnoreCase));
        }

        internal static Instance GetObject(ManagementObject mo)
        {
            ManagementPath path = mo.Path;
            Namespace ns = path.NamespacePath.Length > 0 ? Connect(path.Server, path.NamespacePath) : mo.Scope.Connected();
            Data d = Current;
            Dictionary<string, string> keys = ParseKeys(path.RelativePath.Substring(path.ClassName.Length));
            foreach (Instance i in ns.Instances)
            {
                if (!IsA(d, i, path.ClassName)) continue;
                // A path with no keys matches the first instance of the class here, while on
                // Windows such a path binds to the class definition itself.
                if (keys.All(k => string.Equals(Convert.ToString(i[k.Key], CultureInfo.InvariantCulture), k.Value, StringComparison.OrdinalIgnoreCase))) return i;
            }
            throw new ManagementException(ManagementStatus.NotFound, "Not found ");
        }

        private static Dictionary<string, string> ParseKeys(string keyList)
        {
            Dictionary<string, string> keys = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            Match m = Regex.Match(keyList, "^(?:[.,]?\\s*(?<k>[A-Za-z_0-9]+)\\s*=\\s*(?:\"(?<v>(?:\\\\.|[^\"\\\\])*)\"|(?<v>[^,\"]*)))*$");
            if (!m.Success) throw new ManagementException(ManagementStatus.InvalidParameter, "Invalid object path ");
            for (int n = 0; n < m.Groups["k"].Captures.Count; n++)
                keys[m.Groups["k"].Captures[n].Value] = Regex.Replace(m.Groups["v"].Captures[n].Value, "\\\\(.)", "$1");
            return keys;
        }

        // ---- associations ----

        private static IEnumerable<KeyValuePair<Instance, string>> Links(Data d, Instance target)
        {
            foreach (Instance a in target.Ns.Instances)
                foreach (string role in Roles(d, a))
                    if (string.Equals(a[role] as string, target.Path, StringComparison.OrdinalIgnoreCase))
                        yield return new KeyValuePair<Instance, string>(a, role);
        }

        internal static List<ManagementBaseObject> Related(ManagementObject mo, string relatedClass, string relationshipClass, string relatedRole, string thisRole)
        {
            Data d = Current;
            Instance self = mo.Bound();
            List<ManagementBaseObject> result = new List<ManagementBaseObject>();
            HashSet<Instance> seen = new HashSet<Instance>();
            foreach (KeyValuePair<Instance, string> link in Links(d, self).ToList())
            {
                if (!string.IsNullOrEmpty(relationshipClass) && !IsA(d, link.Key, relationshipClass.Trim())) continue;
                if (!string.IsNullOrEmpty(thisRole) && !string.Equals(thisRole, link.Value, StringComparison.OrdinalIgnoreCase)) continue;
                foreach (string other in Roles(d, link.Key))
                {
                    if (other == link.Value || link.Key[other] == null) continue;
                    if (!string.IsNullOrEmpty(relatedRole) && !string.Equals(relatedRole, other, StringComparison.OrdinalIgnoreCase)) continue;
                    Instance target;
                    if (!d.Paths.TryGetValue((string)link.Key[other], out target)) continue;
                    if (!string.IsNullOrEmpty(relatedClass) && !IsA(d, target, relatedClass.Trim())) continue;
                    if (seen.Add(target)) result.Add(new ManagementObject(target, mo.Scope));
                }
            }
            return result;
        }

        internal static List<ManagementBaseObject> Relationships(ManagementObject mo, string relationshipClass)
        {
            Data d = Current;
            return Links(d, mo.Bound()).Select(l => l.Key).Distinct()
                .Where(a => string.IsNullOrEmpty(relationshipClass) || IsA(d, a, relationshipClass.Trim()))
                .Select(a => (ManagementBaseObject)new ManagementObject(a, mo.Scope)).ToList();
        }

        private static List<Instance> RelatedInstances(Data d, Instance self, string relatedClass)
        {
            List<Instance> result = new List<Instance>();
            foreach (KeyValuePair<Instance, string> link in Links(d, self).ToList())
                foreach (string other in Roles(d, link.Key))
                {
                    Instance target;
                    if (other != link.Value && link.Key[other] != null
                        && d.Paths.TryGetValue((string)link.Key[other], out target) && IsA(d, target, relatedClass) && !result.Contains(target)) result.Add(target);
                }
            return result;
        }

        // ---- methods ----

        internal static ManagementBaseObject InvokeMethod(ManagementObject mo, string method, ManagementBaseObject inParams)
        {
            Data d = Current;
            Instance self = mo.Bound();
            ManagementBaseObject outParams = new ManagementBaseObject("__PARAMETERS");
            Func<string, object> arg = name => { PropertyData p = inParams.Properties.Find(name); return p == null ? null : p.Value; };
            // Only these method names are served, on an object of any class, since the switch
            // never looks at the class; any other method fails with InvalidMethod even where the
            // real class defines it.
            switch (method)
            {
                case "GetSummaryInformation":
                    {
                        List<ManagementBaseObject> summaries = new List<ManagementBaseObject>();
                        uint[] requested = ((Array)arg("RequestedInformation") ?? new uint[0]).Cast<object>().Select(Convert.ToUInt32).ToArray();
                        foreach (object setting in (Array)arg("SettingData") ?? new object[0])
                            summaries.Add(Summary(d, self.Ns, setting == null ? null : ((ManagementObject)setting).Bound(), requested));
                        outParams.Add("SummaryInformation", summaries.ToArray(), CimType.Object, true);
                        outParams.Add("ReturnValue", 0u, CimType.UInt32, false);
                        return outParams;
                    }
                case "GetVirtualHardDiskSettingData":
                    return DiskMethod(d, self.Ns, outParams, "Msvm_VirtualHardDiskSettingData", (string)arg("Path"), "SettingData");
                case "GetVirtualHardDiskState":
                    return DiskMethod(d, self.Ns, outParams, "Msvm_VirtualHardDiskState", (string)arg("Path"), "State");
                case "GetVirtualHardDiskInfo":
                    return DiskMethod(d, self.Ns, outParams, "Msvm_VirtualHardDiskInfo", (string)arg("Path"), "Info");
                case "GetOwner":
                    {
                        // The owner is the account logged on to the session the process runs in.
                        Instance account = RelatedInstances(d, self, "Win32_LogonSession")
                            .SelectMany(s => RelatedInstances(d, s, "Win32_Account")).FirstOrDefault();
                        outParams.Add("Domain", account == null ? null : account["Domain"], CimType.String, false);
                        outParams.Add("User", account == null ? null : account["Name"], CimType.String, false);
                        outParams.Add("ReturnValue", account == null ? 8u : 0u, CimType.UInt32, false);
                        return outParams;
                    }
            }
            throw new ManagementException(ManagementStatus.InvalidMethod, "Invalid method ");
        }

        /// <summary>Looks up the disk file by Path and hands the record out as embedded CIM-XML; 32768 when there is no such file.</summary>
        private static ManagementBaseObject DiskMethod(Data d, Namespace ns, ManagementBaseObject outParams, string className, string path, string output)
        {
            // The answer always comes at once, with Job null and ReturnValue 0 or 32768; the real
            // service can return 4096 with a job instead.
            Instance disk = ns.Instances.FirstOrDefault(i => IsA(d, i, className) && string.Equals(i["Path"] as string, path, StringComparison.OrdinalIgnoreCase));
            outParams.Add(output, disk == null ? null : ToCimXml(disk), CimType.String, false);
            outParams.Add("Job", null, CimType.Reference, false);
            outParams.Add("ReturnValue", disk == null ? 32768u : 0u, CimType.UInt32, false);
            return outParams;
        }

        /// <summary>Msvm_SummaryInformation of a VM's or a snapshot's setting data, computed from the VM's instances.</summary>
        private static ManagementBaseObject Summary(Data d, Namespace ns, Instance setting, uint[] requested)
        {
            Instance s = NewInstance(d, ns, "Msvm_SummaryInformation");
            if (setting == null) return new ManagementBaseObject(s);
            // The VM: linked to its current settings, or named by a snapshot's VirtualSystemIdentifier/SystemName.
            Instance vm = RelatedInstances(d, setting, "Msvm_ComputerSystem").FirstOrDefault();
            bool isSnapshot = vm == null || !Links(d, setting).Any(l => IsA(d, l.Key, "Msvm_SettingsDefineState"));
            if (vm == null)
            {
                string id = (setting["VirtualSystemIdentifier"] ?? setting["SystemName"]) as string;
                vm = ns.Instances.FirstOrDefault(i => IsA(d, i, "Msvm_ComputerSystem") && string.Equals(i["Name"] as string, id, StringComparison.OrdinalIgnoreCase));
            }
            string guid = vm == null ? null : (string)vm["Name"];
            bool running = vm != null && Convert.ToUInt16(vm["EnabledState"]) == 2;
            Func<string, IEnumerable<Instance>> ofVm = cls => ns.Instances.Where(i => IsA(d, i, cls) && guid != null && string.Equals(i["SystemName"] as string, guid, StringComparison.OrdinalIgnoreCase));
            Action<string, object> put = (name, value) => Put(s, name, value, value is ManagementBaseObject[] ? CimType.Object : CimType.String);
            put("Name", isSnapshot ? setting["InstanceID"] : guid);
            put("ElementName", setting["ElementName"]);
            foreach (uint code in requested)
            {
                switch (code)
                {
                    case 2: put("CreationTime", setting["CreationTime"]); break;
                    case 3:
                        object notes = setting["Notes"];
                        put("Notes", notes is Array ? string.Join("\n", ((Array)notes).Cast<object>()) : notes);
                        break;
                    case 4:
                        Instance cpu = RelatedInstances(d, setting, "Msvm_ProcessorSettingData").FirstOrDefault();
                        if (cpu != null && cpu["VirtualQuantity"] != null) put("NumberOfProcessors", Convert.ToUInt16(cpu["VirtualQuantity"]));
                        break;
                    case 101:
                        List<Instance> cpus = ofVm("Msvm_Processor").Where(p => p["LoadPercentage"] != null).ToList();
                        if (cpus.Count > 0) put("ProcessorLoad", (ushort)(running ? cpus.Average(p => Convert.ToDouble(p["LoadPercentage"])) : 0));
                        break;
                    case 103:
                        put("MemoryUsage", running ? AssignedMemory(ofVm("Msvm_Memory")) : 0UL);
                        break;
                    case 104:
                        Instance heartbeat = ofVm("Msvm_HeartbeatComponent").FirstOrDefault();
                        if (heartbeat != null && running && heartbeat["OperationalStatus"] is Array && ((Array)heartbeat["OperationalStatus"]).Length > 0)
                            put("Heartbeat", Convert.ToUInt16(((Array)heartbeat["OperationalStatus"]).GetValue(0)));
                        break;
                    case 105: put("Uptime", running && vm["OnTimeInMilliseconds"] != null ? Convert.ToUInt64(vm["OnTimeInMilliseconds"]) : 0UL); break;
                    case 106: if (running) put("GuestOperatingSystem", KvpItem(ofVm("Msvm_KvpExchangeComponent"), "OSName")); break;
                    case 107:
                        put("Snapshots", vm == null ? new ManagementBaseObject[0] : RelatedInstances(d, vm, "Msvm_VirtualSystemSettingData")
                            .Where(i => Links(d, i).Any(l => IsA(d, l.Key, "Msvm_SnapshotOfVirtualSystem")))
                            .Select(i => (ManagementBaseObject)new ManagementObject(i, null)).ToArray());
                        break;
                    case 112:
                    case 113:
                        // From the memory assigned and the demand the guest reports (MemoryDemand, MB, of Msvm_Memory).
                        ulong assigned = AssignedMemory(ofVm("Msvm_Memory"));
                        Instance memory = ofVm("Msvm_Memory").FirstOrDefault(m => m["MemoryDemand"] != null);
                        if (!running || memory == null || assigned == 0) break;
                        double demand = Convert.ToDouble(memory["MemoryDemand"]);
                        if (code == 112) put("MemoryAvailable", (int)Math.Round((assigned - demand) * 100 / assigned));
                        else if (demand > 0) put("AvailableMemoryBuffer", (int)Math.Round((assigned - demand) * 100 / demand));
                        break;
                }
            }
            return new ManagementBaseObject(s);
        }

        private static ulong AssignedMemory(IEnumerable<Instance> memory)
        {
            ulong bytes = 0;
            foreach (Instance m in memory) bytes += Convert.ToUInt64(m["NumberOfBlocks"] ?? 0) * Convert.ToUInt64(m["BlockSize"] ?? 0);
            return bytes / (1024 * 1024);
        }

        private static string KvpItem(IEnumerable<Instance> kvp, string name)
        {
            foreach (Instance k in kvp)
                foreach (string item in (k["GuestIntrinsicExchangeItems"] as string[]) ?? new string[0])
                {
                    XElement e = XElement.Parse(item);
                    Func<string, string> prop = n => e.Elements("PROPERTY").Where(p => (string)p.Attribute("NAME") == n).Select(p => (string)p.Element("VALUE")).FirstOrDefault();
                    if (prop("Name") == name) return prop("Data");
                }
            return null;
        }

        // ---- WQL ----

        /// <summary>SELECT props|* FROM class [WHERE condition]: =, &lt;&gt;, !=, &lt;, &gt;, &lt;=, &gt;=, LIKE, IS [NOT] NULL, AND, OR, NOT, parentheses.</summary>
        private sealed class Wql
        {
            public string ClassName;
            public List<string> Properties;
            public Func<Instance, bool> Where;
            private readonly List<string> tokens = new List<string>();
            private int pos;
            private readonly List<KeyValuePair<string, string>> equalities = new List<KeyValuePair<string, string>>();

            public Wql(string text)
            {
                foreach (Match m in Regex.Matches(text ?? "", "\\s*('(?:\\\\.|[^'\\\\])*'|\"(?:\\\\.|[^\"\\\\])*\"|<>|!=|<=|>=|[=<>(),*]|[^\\s=<>!(),*'\"]+)"))
                    tokens.Add(m.Groups[1].Value);
                if (!Regex.IsMatch(text ?? "", "^\\s*(('(\\\\.|[^'\\\\])*'|\"(\\\\.|[^\"\\\\])*\"|[^'\"])*)$")) Fail();
                // Only SELECT queries parse; ASSOCIATORS OF and REFERENCES OF queries, which
                // Windows WMI accepts, fail here with InvalidQuery.
                Expect("SELECT");
                if (Peek() == "*") pos++;
                else
                {
                    Properties = new List<string>();
                    do Properties.Add(Next()); while (Accept(","));
                }
                Expect("FROM");
                ClassName = Next();
                if (Accept("WHERE")) Where = Or();
                if (pos != tokens.Count) Fail();
            }

            /// <summary>The values the condition compares the property with for equality (for computed classes).</summary>
            public IEnumerable<string> EqualsValues(string property)
            {
                return equalities.Where(e => string.Equals(e.Key, property, StringComparison.OrdinalIgnoreCase)).Select(e => e.Value);
            }

            private static void Fail() { throw new ManagementException(ManagementStatus.InvalidQuery, "Invalid query "); }
            private string Peek() { return pos < tokens.Count ? tokens[pos] : null; }
            private string Next() { if (pos >= tokens.Count) Fail(); return tokens[pos++]; }
            private bool Accept(string word) { if (string.Equals(Peek(), word, StringComparison.OrdinalIgnoreCase)) { pos++; return true; } return false; }
            private void Expect(string word) { if (!Accept(word)) Fail(); }

            private Func<Instance, bool> Or()
            {
                Func<Instance, bool> left = And();
                while (Accept("OR")) { Func<Instance, bool> l = left, r = And(); left = i => l(i) || r(i); }
                return left;
            }

            private Func<Instance, bool> And()
            {
                Func<Instance, bool> left = Not();
                while (Accept("AND")) { Func<Instance, bool> l = left, r = Not(); left = i => l(i) && r(i); }
                return left;
            }

            private Func<Instance, bool> Not()
            {
                if (Accept("NOT")) { Func<Instance, bool> inner = Not(); return i => !inner(i); }
                if (Accept("("))
                {
                    Func<Instance, bool> inner = Or();
                    Expect(")");
                    return inner;
                }
                return Comparison();
            }

            private Func<Instance, bool> Comparison()
            {
                string property = Next();
                if (Accept("IS"))
                {
                    bool not = Accept("NOT");
                    Expect("NULL");
                    return i => (Value(i, property) == null) != not;
                }
                bool notLike = Accept("NOT");
                string op = notLike || string.Equals(Peek(), "LIKE", StringComparison.OrdinalIgnoreCase) ? (Next().ToUpperInvariant() == "LIKE" ? "LIKE" : null) : Next();
                if (op == null || !(op == "=" || op == "<>" || op == "!=" || op == "<" || op == ">" || op == "<=" || op == ">=" || op == "LIKE")) Fail();
                object literal = Literal(Next());
                if (op == "=" && literal is string) equalities.Add(new KeyValuePair<string, string>(property, (string)literal));
                if (op == "LIKE")
                {
                    Regex like = new Regex("^" + Regex.Replace(Convert.ToString(literal, CultureInfo.InvariantCulture), "%|_|\\[[^\\]]*\\]|[^%_\\[]+",
                        m => m.Value == "%" ? ".*" : m.Value == "_" ? "." : m.Value.StartsWith("[") ? m.Value.Replace("^", "\\^").Replace("[\\^", "[^") : Regex.Escape(m.Value)) + "$",
                        RegexOptions.IgnoreCase | RegexOptions.Singleline);
                    return i => { object v = Value(i, property); return v != null && like.IsMatch(Convert.ToString(v, CultureInfo.InvariantCulture)) != notLike; };
                }
                return i =>
                {
                    object v = Value(i, property);
                    if (v == null || literal == null) return (op == "=") == (v == null && literal == null) && (op == "=" || op == "<>" || op == "!=");
                    int c = Compare(v, literal);
                    switch (op)
                    {
                        case "=": return c == 0;
                        case "<": return c < 0;
                        case ">": return c > 0;
                        case "<=": return c <= 0;
                        case ">=": return c >= 0;
                        default: return c != 0;
                    }
                };
            }

            private static object Value(Instance i, string property)
            {
                PropertyData p = i.Find(property);
                if (p == null) throw new ManagementException(ManagementStatus.InvalidQuery, "Invalid query ");
                return p.Value;
            }

            private static object Literal(string token)
            {
                if (token.StartsWith("'") || token.StartsWith("\"")) return Regex.Replace(token.Substring(1, token.Length - 2), "\\\\(.)", "$1");
                if (string.Equals(token, "NULL", StringComparison.OrdinalIgnoreCase)) return null;
                if (string.Equals(token, "TRUE", StringComparison.OrdinalIgnoreCase)) return true;
                if (string.Equals(token, "FALSE", StringComparison.OrdinalIgnoreCase)) return false;
                double number;
                if (double.TryParse(token, NumberStyles.Float, CultureInfo.InvariantCulture, out number)) return number;
                Fail();
                return null;
            }

            private static int Compare(object value, object literal)
            {
                if (value is string || literal is string)
                    return string.Compare(Convert.ToString(value, CultureInfo.InvariantCulture), Convert.ToString(literal, CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase);
                if (value is bool || literal is bool) return Convert.ToBoolean(value).CompareTo(Convert.ToBoolean(literal));
                if (value is Array) return -1;
                return Convert.ToDouble(value, CultureInfo.InvariantCulture).CompareTo(Convert.ToDouble(literal, CultureInfo.InvariantCulture));
            }
        }
    }
}
