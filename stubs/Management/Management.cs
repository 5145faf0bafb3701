// Stand-in for the .NET Framework's System.Management (the WMI client classes), which Mono does not
// implement. Only the members the suite calls. Queries, associations and method calls are answered
// from the Hyper-V host inventory file (Inventory.cs; setting HYPERV_INVENTORY).
using System.Collections;
using System.Collections.Generic;
using System.Globalization;

namespace System.Management
{
    public enum ImpersonationLevel { Default = 0, Anonymous = 1, Identify = 2, Impersonate = 3, Delegate = 4 }

    public enum AuthenticationLevel { Default = 0, None = 1, Connect = 2, Call = 3, Packet = 4, PacketIntegrity = 5, PacketPrivacy = 6, Unchanged = -1 }

    public enum CimType
    {
        None = 0, SInt8 = 16, UInt8 = 17, SInt16 = 2, UInt16 = 18, SInt32 = 3, UInt32 = 19, SInt64 = 20, UInt64 = 21,
        Real32 = 4, Real64 = 5, Boolean = 11, String = 8, DateTime = 101, Reference = 102, Char16 = 103, Object = 13
    }

    public enum ManagementStatus
    {
        NoError = 0, Failed = -2147217407, NotFound = -2147217406, AccessDenied = -2147217405, InvalidParameter = -2147217400,
        InvalidNamespace = -2147217394, InvalidClass = -2147217392, InvalidQuery = -2147217385, InvalidMethod = -2147217362,
        LocalCredentials = -2147217308
    }

    public class ManagementException : SystemException
    {
        private readonly ManagementStatus errorCode = ManagementStatus.Failed;
        public ManagementException() : base("Generic failure ") { }
        public ManagementException(string message) : base(message) { }
        public ManagementException(string message, Exception innerException) : base(message, innerException) { }
        internal ManagementException(ManagementStatus status, string message) : base(message) { errorCode = status; HResult = (int)status; }
        public ManagementStatus ErrorCode { get { return errorCode; } }
    }

    public class ConnectionOptions
    {
        public ConnectionOptions() { Impersonation = ImpersonationLevel.Impersonate; Authentication = AuthenticationLevel.Unchanged; }
        public string Username { get; set; }
        public string Password { set { password = value; } }
        public string Authority { get; set; }
        public string Locale { get; set; }
        public ImpersonationLevel Impersonation { get; set; }
        public AuthenticationLevel Authentication { get; set; }
        public bool EnablePrivileges { get; set; }
        public TimeSpan Timeout { get; set; }
        internal string password;
    }

    /// <summary>
    /// ObjectGetOptions, EnumerationOptions and InvokeMethodOptions carry no settings in this stub,
    /// and every method here that takes one ignores it, while the System.Management classes have
    /// settings such as Timeout.
    /// </summary>
    public class ObjectGetOptions { }

    public class EnumerationOptions { }

    public class InvokeMethodOptions { }

    /// <summary>A WMI object path: \\server\namespace:Class.Key="value".</summary>
    public class ManagementPath
    {
        private string path = string.Empty;
        public ManagementPath() { }
        public ManagementPath(string path) { Path = path; }
        public string Path { get { return path; } set { path = value ?? string.Empty; } }
        public string Server
        {
            get { return path.StartsWith(@"\\") || path.StartsWith("//") ? path.Substring(2).Split('\\', '/')[0] : string.Empty; }
        }
        public string NamespacePath
        {
            get
            {
                string p = path, server = Server;
                if (server.Length > 0) p = p.Length > server.Length + 3 ? p.Substring(server.Length + 3) : string.Empty;
                int colon = p.IndexOf(':');
                if (colon >= 0) return p.Substring(0, colon);
                return p.IndexOf('\\') >= 0 || p.IndexOf('/') >= 0 || server.Length > 0 ? p.Replace('/', '\\') : string.Empty;
            }
        }
        public string RelativePath
        {
            get
            {
                int colon = path.IndexOf(':');
                if (colon >= 0) return path.Substring(colon + 1);
                return NamespacePath.Length > 0 ? string.Empty : path;
            }
        }
        public string ClassName
        {
            get { string r = RelativePath; int i = r.IndexOfAny(new[] { '.', '=' }); return i >= 0 ? r.Substring(0, i) : r; }
        }
        public bool IsClass { get { return RelativePath.Length > 0 && RelativePath.IndexOfAny(new[] { '.', '=' }) < 0; } }
        public bool IsInstance { get { return RelativePath.IndexOfAny(new[] { '.', '=' }) >= 0; } }
        public override string ToString() { return path; }
    }

    public class ManagementScope
    {
        private ManagementPath path;
        private ConnectionOptions options;
        internal Inventory.Namespace Namespace;
        public ManagementScope() : this(new ManagementPath(@"\\.\root\cimv2")) { }
        public ManagementScope(string path) : this(new ManagementPath(path)) { }
        public ManagementScope(ManagementPath path) : this(path, null) { }
        public ManagementScope(string path, ConnectionOptions options) : this(new ManagementPath(path), options) { }
        public ManagementScope(ManagementPath path, ConnectionOptions options) { this.path = path; this.options = options; }
        public ManagementPath Path { get { return path; } set { path = value; Namespace = null; } }
        public ConnectionOptions Options { get { return options ?? (options = new ConnectionOptions()); } set { options = value; } }
        public bool IsConnected { get { return Namespace != null; } }
        public void Connect() { Namespace = Inventory.Connect(path.Server, path.NamespacePath); }
        internal Inventory.Namespace Connected() { if (Namespace == null) Connect(); return Namespace; }
    }

    public class ObjectQuery
    {
        public ObjectQuery() { }
        public ObjectQuery(string query) { QueryString = query; }
        public ObjectQuery(string language, string query) { QueryLanguage = language; QueryString = query; }
        public virtual string QueryString { get; set; }
        public virtual string QueryLanguage { get; set; } = "WQL";
    }

    public class WqlObjectQuery : ObjectQuery
    {
        public WqlObjectQuery() { }
        public WqlObjectQuery(string query) : base(query) { }
    }

    public class SelectQuery : WqlObjectQuery
    {
        public SelectQuery() { }
        /// <summary>A whole WQL statement, or a class name to select all instances of.</summary>
        public SelectQuery(string queryOrClassName)
            : base(queryOrClassName.TrimStart().StartsWith("select ", StringComparison.OrdinalIgnoreCase) ? queryOrClassName : "SELECT * FROM " + queryOrClassName) { }
        public SelectQuery(string className, string condition)
            : base("SELECT * FROM " + className + (string.IsNullOrEmpty(condition) ? "" : " WHERE " + condition)) { }
    }

    public class ManagementObjectSearcher : IDisposable
    {
        public ManagementObjectSearcher() : this(new ManagementScope(), new ObjectQuery()) { }
        public ManagementObjectSearcher(string queryString) : this(new ManagementScope(), new ObjectQuery(queryString)) { }
        public ManagementObjectSearcher(ObjectQuery query) : this(new ManagementScope(), query) { }
        public ManagementObjectSearcher(string scope, string queryString) : this(new ManagementScope(scope), new ObjectQuery(queryString)) { }
        public ManagementObjectSearcher(ManagementScope scope, ObjectQuery query) : this(scope, query, null) { }
        /// <summary>
        /// options is dropped in this stub, unlike System.Management, which keeps it in the
        /// searcher's Options property.
        /// </summary>
        public ManagementObjectSearcher(ManagementScope scope, ObjectQuery query, EnumerationOptions options) { Scope = scope ?? new ManagementScope(); Query = query; }
        public ManagementScope Scope { get; set; }
        public ObjectQuery Query { get; set; }
        public ManagementObjectCollection Get() { return new ManagementObjectCollection(Inventory.Query(Scope, Query.QueryString)); }
        public void Dispose() { }
    }

    public class PropertyData
    {
        internal PropertyData(string name, object value, CimType type, bool isArray) { Name = name; Value = value; Type = type; IsArray = isArray; }
        public string Name { get; private set; }
        public object Value { get; set; }
        public CimType Type { get; private set; }
        public bool IsArray { get; private set; }
    }

    public class PropertyDataCollection : ICollection, IEnumerable
    {
        internal readonly List<PropertyData> list = new List<PropertyData>();
        public virtual PropertyData this[string propertyName]
        {
            get
            {
                PropertyData p = Find(propertyName);
                if (p == null) throw new ManagementException(ManagementStatus.NotFound, "Not found ");
                return p;
            }
        }
        internal PropertyData Find(string name) { return list.Find(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase)); }
        public int Count { get { return list.Count; } }
        public bool IsSynchronized { get { return false; } }
        public object SyncRoot { get { return this; } }
        public void CopyTo(Array array, int index) { ((ICollection)list).CopyTo(array, index); }
        public IEnumerator GetEnumerator() { return list.GetEnumerator(); }
    }

    public class ManagementBaseObject : IDisposable, ICloneable
    {
        private readonly PropertyDataCollection properties = new PropertyDataCollection();
        internal Inventory.Instance Source;
        internal string className;

        internal ManagementBaseObject(string className) { this.className = className; }
        internal ManagementBaseObject(Inventory.Instance source) { Load(source); }
        internal void Load(Inventory.Instance source)
        {
            Source = source;
            className = source.ClassName;
            properties.list.Clear();
            foreach (PropertyData p in source.Properties)
                properties.list.Add(new PropertyData(p.Name, p.Value is Array ? ((Array)p.Value).Clone() : p.Value, p.Type, p.IsArray));
        }
        internal void Add(string name, object value, CimType type, bool isArray) { properties.list.Add(new PropertyData(name, value, type, isArray)); }

        public virtual PropertyDataCollection Properties { get { Resolve(); return properties; } }
        public ManagementPath ClassPath { get { return new ManagementPath(className); } }
        public object this[string propertyName]
        {
            get { return GetPropertyValue(propertyName); }
            set { SetPropertyValue(propertyName, value); }
        }
        public object GetPropertyValue(string propertyName) { return Properties[propertyName].Value; }
        public void SetPropertyValue(string propertyName, object propertyValue)
        {
            PropertyData p = Properties.Find(propertyName);
            if (p == null && Source != null) throw new ManagementException(ManagementStatus.NotFound, "Not found ");
            // An object not read from the inventory, such as the empty one GetMethodParameters
            // returns, takes any new name as a property here, while System.Management throws for a
            // name its class does not define.
            if (p == null) Add(propertyName, propertyValue, CimType.Object, propertyValue is Array); else p.Value = propertyValue;
        }
        internal virtual void Resolve() { }
        /// <summary>
        /// MemberwiseClone leaves the clone sharing the original's property collection, so a value
        /// set on one shows on the other; in System.Management a clone is a separate copy of the
        /// object.
        /// </summary>
        public virtual object Clone() { return MemberwiseClone(); }
        public virtual void Dispose() { }
    }

    public class ManagementObject : ManagementBaseObject
    {
        private ManagementPath path;
        private ManagementScope scope;

        public ManagementObject() : base((string)null) { path = new ManagementPath(); }
        public ManagementObject(string path) : this(new ManagementPath(path)) { }
        public ManagementObject(ManagementPath path) : base(path.ClassName) { this.path = path; }
        public ManagementObject(string path, ObjectGetOptions options) : this(new ManagementPath(path)) { }
        public ManagementObject(ManagementScope scope, ManagementPath path, ObjectGetOptions options) : this(path) { this.scope = scope; }
        internal ManagementObject(Inventory.Instance source, ManagementScope scope) : base(source)
        {
            path = new ManagementPath(source.Path);
            this.scope = scope;
        }

        public virtual ManagementPath Path { get { return path; } set { path = value; Source = null; } }
        public ManagementScope Scope
        {
            get { return scope ?? (scope = new ManagementScope(path.NamespacePath.Length > 0 ? @"\\" + (path.Server.Length > 0 ? path.Server : ".") + @"\" + path.NamespacePath : @"\\.\root\cimv2")); }
            set { scope = value; }
        }

        /// <summary>Binds the object to its instance in the inventory, reading it anew.</summary>
        public void Get() { Load(Inventory.GetObject(this)); }
        /// <summary>
        /// Only an instance path binds, so a ManagementClass never loads properties here, unlike
        /// System.Management, where a class lists the properties it defines.
        /// </summary>
        internal override void Resolve() { if (Source == null && path.IsInstance) Get(); }
        internal Inventory.Instance Bound() { Resolve(); if (Source == null) throw new ManagementException(ManagementStatus.InvalidParameter, "Invalid object path "); return Source; }

        public ManagementObjectCollection GetRelated() { return GetRelated(null); }
        public ManagementObjectCollection GetRelated(string relatedClass) { return GetRelated(relatedClass, null, null, null, null, null, false, null); }
        public ManagementObjectCollection GetRelated(string relatedClass, string relationshipClass, string relationshipQualifier, string relatedQualifier,
            string relatedRole, string thisRole, bool classDefinitionsOnly, EnumerationOptions options)
        {
            // relationshipQualifier, relatedQualifier, classDefinitionsOnly and options are
            // ignored in this stub, while System.Management builds them into the association query
            // it sends.
            return new ManagementObjectCollection(Inventory.Related(this, relatedClass, relationshipClass, relatedRole, thisRole));
        }
        public ManagementObjectCollection GetRelationships() { return GetRelationships(null); }
        public ManagementObjectCollection GetRelationships(string relationshipClass)
        {
            return new ManagementObjectCollection(Inventory.Relationships(this, relationshipClass));
        }

        /// <summary>
        /// For any method name this stub returns an empty object with no properties, unlike
        /// System.Management, which returns the method's in-parameter object with its parameters
        /// already defined.
        /// </summary>
        public ManagementBaseObject GetMethodParameters(string methodName) { return new ManagementBaseObject("__PARAMETERS"); }
        public ManagementBaseObject InvokeMethod(string methodName, ManagementBaseObject inParameters, InvokeMethodOptions options)
        {
            return Inventory.InvokeMethod(this, methodName, inParameters ?? new ManagementBaseObject("__PARAMETERS"));
        }
        /// <summary>The out parameters after the first are written back into args; returns ReturnValue.</summary>
        public object InvokeMethod(string methodName, object[] args)
        {
            // args supplies no in-parameters in this stub because the method is called with an
            // empty parameter object; System.Management fills the in-parameters from args in order
            // before the call.
            ManagementBaseObject outParams = InvokeMethod(methodName, null, null);
            int i = 0;
            foreach (PropertyData p in outParams.Properties)
            {
                if (p.Name == "ReturnValue") continue;
                if (args != null && i < args.Length) args[i] = p.Value;
                i++;
            }
            return outParams.Properties.Find("ReturnValue")?.Value;
        }

        public override string ToString() { return path.Path; }
    }

    public class ManagementClass : ManagementObject
    {
        public ManagementClass() { }
        public ManagementClass(string path) : base(path) { }
        public ManagementClass(ManagementPath path) : base(path) { }
        public ManagementClass(string path, ObjectGetOptions options) : base(path) { }
        public ManagementClass(ManagementScope scope, ManagementPath path, ObjectGetOptions options) : base(scope, path, options) { }
        public ManagementClass(string scope, string path, ObjectGetOptions options) : base(new ManagementScope(scope), new ManagementPath(path), options) { }

        public ManagementObjectCollection GetInstances() { return GetInstances(null); }
        public ManagementObjectCollection GetInstances(EnumerationOptions options)
        {
            return new ManagementObjectCollection(Inventory.Query(Scope, "SELECT * FROM " + Path.ClassName));
        }
    }

    public class ManagementObjectCollection : ICollection, IEnumerable, IDisposable
    {
        private readonly List<ManagementBaseObject> items;
        internal ManagementObjectCollection(List<ManagementBaseObject> items) { this.items = items; }
        public int Count { get { return items.Count; } }
        public bool IsSynchronized { get { return false; } }
        public object SyncRoot { get { return this; } }
        public void CopyTo(Array array, int index) { ((ICollection)items).CopyTo(array, index); }
        public void CopyTo(ManagementBaseObject[] objectCollection, int index) { items.CopyTo(objectCollection, index); }
        public ManagementObjectEnumerator GetEnumerator() { return new ManagementObjectEnumerator(items); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
        public void Dispose() { }

        public class ManagementObjectEnumerator : IEnumerator, IDisposable
        {
            private readonly List<ManagementBaseObject> items;
            private int index = -1;
            internal ManagementObjectEnumerator(List<ManagementBaseObject> items) { this.items = items; }
            public ManagementBaseObject Current { get { return items[index]; } }
            object IEnumerator.Current { get { return Current; } }
            public bool MoveNext() { return ++index < items.Count; }
            public void Reset() { index = -1; }
            public void Dispose() { }
        }
    }

    /// <summary>Conversions of the DMTF date/time and interval texts that WMI uses.</summary>
    public sealed class ManagementDateTimeConverter
    {
        private ManagementDateTimeConverter() { }

        /// <summary>yyyymmddHHMMSS.mmmmmmsUUU (UUU: minutes from UTC) to local time; '*' fields stay at their minimum.</summary>
        public static DateTime ToDateTime(string dmtfDate)
        {
            if (dmtfDate == null) throw new ArgumentOutOfRangeException("dmtfDate");
            if (dmtfDate.Length != 25) throw new ArgumentOutOfRangeException("dmtfDate");
            Func<int, int, int, int> field = (start, length, none) =>
            {
                string s = dmtfDate.Substring(start, length);
                if (s.Trim('*').Length == 0) return none;
                return int.Parse(s, NumberStyles.None, CultureInfo.InvariantCulture);
            };
            try
            {
                DateTime result = new DateTime(field(0, 4, DateTime.MinValue.Year), field(4, 2, 1), field(6, 2, 1), field(8, 2, 0), field(10, 2, 0), field(12, 2, 0));
                result = result.AddTicks(field(15, 6, 0) * 10L);
                if (dmtfDate[21] != '+' && dmtfDate[21] != '-') throw new ArgumentOutOfRangeException("dmtfDate");
                int utcOffset = field(22, 3, 0) * (dmtfDate[21] == '-' ? -1 : 1);
                long localOffset = TimeZone.CurrentTimeZone.GetUtcOffset(result).Ticks / TimeSpan.TicksPerMinute;
                return result.AddMinutes(localOffset - utcOffset);
            }
            catch (FormatException) { throw new ArgumentOutOfRangeException("dmtfDate"); }
        }

        public static string ToDmtfDateTime(DateTime date)
        {
            long offset = TimeZone.CurrentTimeZone.GetUtcOffset(date).Ticks / TimeSpan.TicksPerMinute;
            return date.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture) + "." + ((date.Ticks % TimeSpan.TicksPerSecond) / 10).ToString("D6", CultureInfo.InvariantCulture)
                + (offset < 0 ? "-" : "+") + Math.Abs(offset).ToString("D3", CultureInfo.InvariantCulture);
        }

        /// <summary>ddddddddHHMMSS.mmmmmm:000 to a TimeSpan.</summary>
        public static TimeSpan ToTimeSpan(string dmtfTimespan)
        {
            if (dmtfTimespan == null || dmtfTimespan.Length != 25 || dmtfTimespan.Substring(21) != ":000" || dmtfTimespan[14] != '.')
                throw new ArgumentOutOfRangeException("dmtfTimespan");
            try
            {
                Func<int, int, int> field = (start, length) => int.Parse(dmtfTimespan.Substring(start, length), NumberStyles.None, CultureInfo.InvariantCulture);
                return new TimeSpan(field(0, 8), field(8, 2), field(10, 2), field(12, 2)) + TimeSpan.FromTicks(field(15, 6) * 10L);
            }
            catch (FormatException) { throw new ArgumentOutOfRangeException("dmtfTimespan"); }
        }

        public static string ToDmtfTimeInterval(TimeSpan timespan)
        {
            return timespan.Days.ToString("D8", CultureInfo.InvariantCulture) + timespan.Hours.ToString("D2", CultureInfo.InvariantCulture)
                + timespan.Minutes.ToString("D2", CultureInfo.InvariantCulture) + timespan.Seconds.ToString("D2", CultureInfo.InvariantCulture)
                + "." + ((timespan.Ticks % TimeSpan.TicksPerSecond) / 10).ToString("D6", CultureInfo.InvariantCulture) + ":000";
        }
    }
}
