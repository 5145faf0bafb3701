/*
 * Finds Hyper-V virtual switches by name through WQL queries and tells how a VM's network adapters
 * relate to one. GetSwitchInfo first looks up the switch. It then sets the switch's connection
 * type from the first HostResource of each port allocation under the switch's settings. Last, it
 * walks the VM's own port allocations, which GetEthernetPorts reads from the VM's current
 * settings, and looks for the switch's Name in their first HostResource. Names reach the WQL text
 * only through VMSummaryInformation.EscapeWqlValue.
 */
using System.Globalization;
using System.Management;
using HyperVCommonUtilities;

namespace HyperV.Networking
{
    public static class NetworkingUtilities
    {
        /// <summary>
        /// Returns the Msvm_VirtualSwitch with the given name.
        /// </summary>
        public static ManagementObject FindVirtualSwitch(string switchName, ManagementScope scope)
        {
            SelectQuery query = new SelectQuery(string.Format(CultureInfo.InvariantCulture,
                "SELECT * FROM Msvm_VirtualSwitch WHERE ElementName='{0}'", VMSummaryInformation.EscapeWqlValue(switchName)));
            using (ManagementObjectSearcher searcher = new ManagementObjectSearcher(scope, query))
            {
                ManagementObjectCollection switches = searcher.Get();
                // An empty result becomes a ManagementException naming the class and the name as
                // given, not the ArgumentException that GetFirstObjectFromCollection would throw;
                // with several matches, the first one enumerated is returned.
                if (switches.Count == 0)
                {
                    throw new ManagementException(string.Format(CultureInfo.CurrentCulture,
                        "No {0} could be found with name \"{1}\"", "Msvm_VirtualSwitch", switchName));
                }
                return WmiUtilities.GetFirstObjectFromCollection(switches);
            }
        }

        /// <summary>
        /// Returns the Msvm_EthernetPortAllocationSettingData of the VM's network adapters.
        /// </summary>
        public static ManagementObjectCollection GetEthernetPorts(ManagementObject virtualMachine, ManagementScope scope)
        {
            // The port allocations are the objects related to the Msvm_VirtualSystemSettingData
            // that GetVirtualMachineSettings picks, the one defining the VM's current state.
            using (ManagementObject settings = WmiUtilities.GetVirtualMachineSettings(virtualMachine))
            {
                return settings.GetRelated("Msvm_EthernetPortAllocationSettingData");
            }
        }
    }

    public static class EnumerateSwitch
    {
        /// <summary>
        /// Tells whether a network adapter of the VM is connected to the named
        /// Msvm_VirtualEthernetSwitch, and the switch's connection type: External when the switch
        /// holds an external port, Internal when it holds the host's port, else Private.
        /// </summary>
        public static void GetSwitchInfo(string switchName, ManagementScope scope, string vmName,
            out bool found, out string connectionType)
        {
            // These defaults stand when nothing matches: not found, and Private when no port of
            // the switch points at an external port or at a computer system.
            found = false;
            connectionType = "Private";
            SelectQuery query = new SelectQuery(string.Format(CultureInfo.InvariantCulture,
                "SELECT * FROM Msvm_VirtualEthernetSwitch WHERE ElementName='{0}'", VMSummaryInformation.EscapeWqlValue(switchName)));
            using (ManagementObjectSearcher searcher = new ManagementObjectSearcher(scope, query))
            {
                // An unknown switch name throws ArgumentException from
                // GetFirstObjectFromCollection instead of leaving found false.
                ManagementObject virtualSwitch = WmiUtilities.GetFirstObjectFromCollection(searcher.Get());
                string switchGuid = (string)virtualSwitch["Name"];

                foreach (ManagementObject switchSettings in virtualSwitch.GetRelated("Msvm_VirtualEthernetSwitchSettingData"))
                {
                    foreach (ManagementObject port in switchSettings.GetRelated("Msvm_EthernetPortAllocationSettingData"))
                    {
                        string[] hostResource = port["HostResource"] as string[];
                        if (hostResource == null || hostResource.Length == 0) { continue; }
                        // External wins whatever the port order, because the Internal branch is
                        // skipped once External is set: ports [ComputerSystem,
                        // ExternalEthernetPort] give Internal then External, and the reverse order
                        // keeps External.
                        if (hostResource[0].Contains("Msvm_ExternalEthernetPort"))
                        {
                            connectionType = "External";
                        }
                        else if (hostResource[0].Contains("Msvm_ComputerSystem") && connectionType != "External")
                        {
                            connectionType = "Internal";
                        }
                    }
                }

                using (ManagementObject virtualMachine = WmiUtilities.GetVirtualMachine(vmName, scope))
                {
                    foreach (ManagementObject port in NetworkingUtilities.GetEthernetPorts(virtualMachine, scope))
                    {
                        string[] hostResource = port["HostResource"] as string[];
                        // This is a substring test on the first reference only: found turns true
                        // when any adapter's first HostResource contains the switch's Name, and
                        // the loop does not stop early.
                        if (hostResource != null && hostResource.Length > 0 && hostResource[0].Contains(switchGuid))
                        {
                            found = true;
                        }
                    }
                }
            }
        }
    }
}
