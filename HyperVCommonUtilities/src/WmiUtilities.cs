/*
 * Helpers that locate Hyper-V WMI objects and check method results. Each lookup ends in
 * GetFirstObjectFromCollection, which takes one object from a collection. GetByElementName runs an
 * ElementName WQL query with the value escaped. GetVirtualMachineSettings follows the
 * Msvm_SettingsDefineState association from a VM. ValidateOutput reads a method's ReturnValue and,
 * for a started job, polls the job until it leaves the starting and running states.
 */
using System;
using System.Globalization;
using System.Management;
using System.Threading;

namespace HyperVCommonUtilities
{
    /// <summary>
    /// Codes of the information that Msvm_VirtualSystemManagementService.GetSummaryInformation
    /// returns. The names the service does not know get codes it ignores.
    /// </summary>
    public enum InformationType : uint
    {
        Name = 0,
        CreationTime = 2,
        Notes = 3,
        NumberOfProcessors = 4,
        ProcessorLoad = 101,
        MemoryUsage = 103,
        Heartbeat = 104,
        Uptime = 105,
        GuestOperatingSystem = 106,
        Snapshots = 107,
        MemoryAvailable = 112,
        AvailableMemoryBuffer = 113,
        ScaleFactor = 1000,
        /// <summary>
        /// Members after ScaleFactor take the next numbers in turn: ActiveMounts is 1001, and so on
        /// up to VirtualOperatingSystemMaximumVersion at 1008.
        /// </summary>
        ActiveMounts,
        ParentPartition,
        ParentPartitionName,
        VM_name,
        Version,
        VirtualOperatingSystemVersion,
        VirtualOperatingSystemMinimumVersion,
        VirtualOperatingSystemMaximumVersion
    }

    /// <summary>
    /// Lookups of the Hyper-V WMI objects that VMSummaryInformation starts from.
    /// </summary>
    public static class WmiUtilities
    {
        public static ManagementObject GetVirtualMachineManagementService(ManagementScope scope)
        {
            using (ManagementClass serviceClass = new ManagementClass("Msvm_VirtualSystemManagementService"))
            {
                serviceClass.Scope = scope;
                return GetFirstObjectFromCollection(serviceClass.GetInstances());
            }
        }

        public static ManagementObject GetVirtualMachine(string name, ManagementScope scope)
        {
            return GetByElementName("Msvm_ComputerSystem", name, scope);
        }

        /// <summary>
        /// Returns the Msvm_VirtualSystemSettingData that defines the VM's current state.
        /// </summary>
        public static ManagementObject GetVirtualMachineSettings(ManagementObject virtualMachine)
        {
            // The association is followed with the VM in the ManagedElement role and the settings
            // in the SettingData role, so only the settings that define the current state come
            // back; the collection is disposed once its first object is taken.
            using (ManagementObjectCollection settings = virtualMachine.GetRelated(
                "Msvm_VirtualSystemSettingData", "Msvm_SettingsDefineState",
                null, null, "SettingData", "ManagedElement", false, null))
            {
                return GetFirstObjectFromCollection(settings);
            }
        }

        /// <summary>
        /// Returns the Msvm_VirtualSystemSettingData of the snapshot with the given name.
        /// </summary>
        public static ManagementObject GetSnapShot(string name, ManagementScope scope)
        {
            return GetByElementName("Msvm_VirtualSystemSettingData", name, scope);
        }

        public static ManagementObject GetFirstObjectFromCollection(ManagementObjectCollection collection)
        {
            // An empty collection throws ArgumentException; otherwise the first object the
            // enumerator yields is returned.
            if (collection.Count == 0)
            {
                throw new ArgumentException("The collection contains no objects", "collection");
            }
            foreach (ManagementObject managementObject in collection)
            {
                return managementObject;
            }
            return null;
        }

        /// <summary>
        /// Throws when a method failed. When it started a job (4096), waits for the job and
        /// throws when the job did not complete.
        /// </summary>
        public static void ValidateOutput(ManagementBaseObject outputParameters, ManagementScope scope)
        {
            // ReturnValue is unboxed straight to uint, so the output must carry it as a uint32.
            uint returnValue = (uint)outputParameters["ReturnValue"];
            if (returnValue == 4096)
            {
                // The Job output holds the job's path; binding it within the given scope lets
                // job.Get() below refetch it.
                using (ManagementObject job = new ManagementObject((string)outputParameters["Job"]))
                {
                    job.Scope = scope;
                    // 3 Starting, 4 Running; 7 Completed.
                    while ((ushort)job["JobState"] == 3 || (ushort)job["JobState"] == 4)
                    {
                        // Polls every 500 ms with no time limit; each Get() reloads the job so
                        // that a change of JobState becomes visible.
                        Thread.Sleep(500);
                        job.Get();
                    }
                    if ((ushort)job["JobState"] != 7)
                    {
                        throw new ManagementException(string.Format(CultureInfo.CurrentCulture,
                            "The job failed with state {0}: {1}", job["JobState"], job["ErrorDescription"]));
                    }
                }
            }
            else if (returnValue != 0)
            {
                throw new ManagementException(string.Format(CultureInfo.CurrentCulture,
                    "The method failed with return value {0}", returnValue));
            }
        }

        private static ManagementObject GetByElementName(string className, string name, ManagementScope scope)
        {
            // Only the name value goes through EscapeWqlValue, and className is inserted as given;
            // with several matches, the first enumerated is returned.
            SelectQuery query = new SelectQuery(string.Format(CultureInfo.InvariantCulture,
                "SELECT * FROM {0} WHERE ElementName='{1}'", className, VMSummaryInformation.EscapeWqlValue(name)));
            using (ManagementObjectSearcher searcher = new ManagementObjectSearcher(scope, query))
            {
                ManagementObjectCollection found = searcher.Get();
                // The empty case is caught here so that the error is a ManagementException naming
                // the class and name, not GetFirstObjectFromCollection's ArgumentException.
                if (found.Count == 0)
                {
                    throw new ManagementException(string.Format(CultureInfo.CurrentCulture,
                        "No {0} could be found with name \"{1}\"", className, name));
                }
                return GetFirstObjectFromCollection(found);
            }
        }
    }
}
