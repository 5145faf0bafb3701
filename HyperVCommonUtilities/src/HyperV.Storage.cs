/*
 * Gets the image management service and parses the embedded CIM-XML instances that its virtual
 * hard disk methods return as strings. Each Parse loads the string with LoadInstance, then reads
 * properties one at a time through GetPropertyValue, parsing numbers in the invariant culture and
 * casting Type and Format to the enums above.
 */
using System.Globalization;
using System.Management;
using System.Xml;
using HyperVCommonUtilities;

namespace HyperV.Storage
{
    /// <summary>Values of the Type property of a virtual hard disk.</summary>
    public enum VirtualHardDiskType
    {
        Unknown = 0,
        FixedSize = 2,
        DynamicallyExpanding = 3,
        Differencing = 4
    }

    /// <summary>Values of the Format property of a virtual hard disk.</summary>
    public enum VirtualHardDiskFormat
    {
        Unknown = 0,
        Vhd = 2,
        Vhdx = 3
    }

    public static class StorageUtilities
    {
        public static ManagementObject GetImageManagementService(ManagementScope scope)
        {
            using (ManagementClass serviceClass = new ManagementClass("Msvm_ImageManagementService"))
            {
                serviceClass.Scope = scope;
                // Returns the first instance of the class in the scope; an empty result throws
                // ArgumentException from GetFirstObjectFromCollection.
                return WmiUtilities.GetFirstObjectFromCollection(serviceClass.GetInstances());
            }
        }

        /// <summary>
        /// Returns the VALUE text of the named PROPERTY of an embedded CIM-XML instance, or null.
        /// </summary>
        internal static string GetPropertyValue(XmlDocument instance, string name)
        {
            // The XPath takes the text under VALUE of the first PROPERTY anywhere in the document
            // whose NAME matches, so a property with no VALUE element, as a null one is written,
            // gives null.
            XmlNode node = instance.SelectSingleNode(string.Format(CultureInfo.InvariantCulture,
                "//PROPERTY[@NAME = '{0}']/VALUE/child::text()", name));
            return node == null ? null : node.Value;
        }

        internal static XmlDocument LoadInstance(string embeddedInstance)
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(embeddedInstance);
            return doc;
        }
    }

    /// <summary>
    /// The Msvm_VirtualHardDiskSettingData instance that GetVirtualHardDiskSettingData returns.
    /// </summary>
    public class VirtualHardDiskSettingData
    {
        public string HardDiskName { get; private set; }
        public string Path { get; private set; }
        public string ParentPath { get; private set; }
        public VirtualHardDiskType DiskType { get; private set; }
        public VirtualHardDiskFormat DiskFormat { get; private set; }
        public long MaxInternalSize { get; private set; }

        public static VirtualHardDiskSettingData Parse(string embeddedInstance)
        {
            XmlDocument doc = StorageUtilities.LoadInstance(embeddedInstance);
            VirtualHardDiskSettingData settingData = new VirtualHardDiskSettingData();
            settingData.Path = StorageUtilities.GetPropertyValue(doc, "Path");
            // Backslashes become slashes so that GetFileName also splits Windows paths where the
            // directory separator is /: C:\VMs\disk.vhdx gives disk.vhdx. A missing Path makes
            // Replace throw NullReferenceException.
            settingData.HardDiskName = System.IO.Path.GetFileName(settingData.Path.Replace('\\', '/'));
            // A disk with no parent has no ParentPath value and gets an empty string instead of
            // null.
            settingData.ParentPath = StorageUtilities.GetPropertyValue(doc, "ParentPath") ?? string.Empty;
            // Type, Format and MaxInternalSize must be present, or int.Parse and long.Parse throw
            // on null; numbers outside the enums are cast through unchanged, so Type 5 becomes
            // (VirtualHardDiskType)5.
            settingData.DiskType = (VirtualHardDiskType)int.Parse(StorageUtilities.GetPropertyValue(doc, "Type"), CultureInfo.InvariantCulture);
            settingData.DiskFormat = (VirtualHardDiskFormat)int.Parse(StorageUtilities.GetPropertyValue(doc, "Format"), CultureInfo.InvariantCulture);
            settingData.MaxInternalSize = long.Parse(StorageUtilities.GetPropertyValue(doc, "MaxInternalSize"), CultureInfo.InvariantCulture);
            return settingData;
        }
    }

    /// <summary>
    /// The Msvm_VirtualHardDiskState instance that GetVirtualHardDiskState returns.
    /// </summary>
    public class VirtualHardDiskState
    {
        public long FileSize { get; private set; }

        public static VirtualHardDiskState Parse(string embeddedInstance)
        {
            XmlDocument doc = StorageUtilities.LoadInstance(embeddedInstance);
            VirtualHardDiskState state = new VirtualHardDiskState();
            // FileSize must be present as an invariant-format integer, or long.Parse throws.
            state.FileSize = long.Parse(StorageUtilities.GetPropertyValue(doc, "FileSize"), CultureInfo.InvariantCulture);
            return state;
        }
    }
}
