// Stand-in for the WMI scripting COM library (wbemdisp.dll): the ProgId WbemScripting.SWbemLocator and
// the objects it hands out (SWbemServices, SWbemSecurity, SWbemObjectSet, SWbemObject), over the same
// host inventory as the System.Management stand-in. Only the members the suite calls, late-bound.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Dynamic;
using System.Management;
using System.Runtime.InteropServices;

namespace WbemScripting
{
    [ComVisible(true), ProgId("WbemScripting.SWbemLocator")]
    public class SWbemLocator
    {
        public SWbemSecurity Security_ { get; } = new SWbemSecurity();

        /// <summary>An omitted, empty or "." server is this machine; an unknown one fails with "The RPC server is unavailable".</summary>
        public SWbemServices ConnectServer(object strServer = null, object strNamespace = null, object strUser = null, object strPassword = null,
            object strLocale = null, object strAuthority = null, object iSecurityFlags = null, object objWbemNamedValueSet = null)
        {
            string server = strServer is string ? (string)strServer : ".";
            string ns = strNamespace is string ? (string)strNamespace : "";
            return new SWbemServices(new ManagementScope(@"\\" + (server.Length == 0 ? "." : server) + @"\" + (ns.Length == 0 ? @"root\cimv2" : ns)));
        }
    }

    public class SWbemSecurity
    {
        public int ImpersonationLevel { get; set; } = 3;
        public int AuthenticationLevel { get; set; } = 6;
    }

    public class SWbemServices
    {
        private readonly ManagementScope scope;
        internal SWbemServices(ManagementScope scope)
        {
            this.scope = scope;
            try { scope.Connect(); }
            catch (ManagementException e) { throw new COMException(e.Message, (int)e.ErrorCode); }
        }
        public SWbemSecurity Security_ { get; } = new SWbemSecurity();

        public SWbemObjectSet ExecQuery(string strQuery, object strQueryLanguage = null, object iFlags = null, object objWbemNamedValueSet = null)
        {
            try { return new SWbemObjectSet(new ManagementObjectSearcher(scope, new ObjectQuery(strQuery)).Get()); }
            catch (ManagementException e) { throw new COMException(e.Message, (int)e.ErrorCode); }
        }
    }

    public class SWbemObjectSet : IEnumerable
    {
        private readonly List<SWbemObject> items = new List<SWbemObject>();
        internal SWbemObjectSet(ManagementObjectCollection objects) { foreach (ManagementBaseObject o in objects) items.Add(new SWbemObject(o)); }
        public int Count { get { return items.Count; } }
        public object ItemIndex(int lIndex) { return items[lIndex]; }
        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }

    /// <summary>A WMI object whose properties read late-bound (obj.Version); a property without a value reads as Null (DBNull).</summary>
    public class SWbemObject : DynamicObject
    {
        private readonly ManagementBaseObject source;
        internal SWbemObject(ManagementBaseObject source) { this.source = source; }
        public override bool TryGetMember(GetMemberBinder binder, out object result)
        {
            try { result = source[binder.Name] ?? DBNull.Value; }
            catch (ManagementException e) { throw new COMException("Object doesn't support this property or method: " + binder.Name, (int)e.ErrorCode); }
            return true;
        }
    }
}
