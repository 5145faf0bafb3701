/*
 * Reads settings and live status of Hyper-V virtual machines and their snapshots through WMI and
 * hands the results back as out parameters, mostly converted into display text. Most methods with
 * out parameters first give every output an empty or zero default. They then locate the VM or
 * snapshot by name through WmiUtilities, walk related Msvm_* objects with GetRelated or scan whole
 * classes, and overwrite the outputs as matching objects are found. Many methods catch exceptions
 * and pass the message to mGlob.WriteToLog, while others let exceptions reach the caller. Methods
 * ending in ForV or forV read a different set of WMI classes with other value codes. Queries built
 * from names go through EscapeWqlValue, and GetChildNode extracts properties from CIM XML text.
 */
using System;
using System.Collections.Generic;
using System.Management;
using System.Xml;
using System.Globalization;
using System.Linq;
using System.Diagnostics;
using Hyper_V_Suite_Common;
using HyperV.Networking;


namespace HyperVCommonUtilities
{
    /// <summary>
    /// The class has no fields, so calls share no state with each other. Every result travels back
    /// through out parameters or a returned ManagementObject, and each call opens its own WMI
    /// objects from the scope it is given.
    /// </summary>
    public static class VMSummaryInformation
    {  
        /// <summary>
        /// Retrieves the information for GetSummaryInformation.
        /// </summary>
        /// <param name="vmNames">array of name of the virtual machine to be summarized</param>
        /// <param name="scope">the management scope to retrieve the names on</param>
        public static void GetSummaryInformation(
            string[] vmNames,
            ManagementScope scope,
            out string strUpTime,
            out string strCreationTime,
            out string strHeartbeat,
            out string strMemoryUsage,
            out string strMemoryAvailable,
            out string strGuestOperatingSystem,
            out int AvailableMemoryBuffer,
            out ushort NumberOfProcessors,
            out ushort ProcessorLoad,
            out string Notes)
        {
            // Every output is given a default before the try block. A failed lookup, a non-zero
            // ReturnValue or a caught exception therefore leaves defined values, and the caller
            // cannot tell these cases apart from a VM that reports nothing.
            strUpTime = string.Empty;
            strCreationTime = string.Empty;
            strHeartbeat = string.Empty;
            strMemoryUsage = string.Empty;
            strMemoryAvailable = string.Empty;
            strGuestOperatingSystem = string.Empty;
            AvailableMemoryBuffer = 0;
            NumberOfProcessors = 0;
            ProcessorLoad = 0;
            Notes = string.Empty;
            // Everything up to the final out assignments runs inside this try. Any exception ends
            // processing at that point, and outputs written before it keep their values.
            try
            {
                // The management service object is the target of the GetSummaryInformation
                // invocation. inParams is the argument template taken from that method's own WMI
                // definition, so it can only hold the parameter names the method declares.
                using (ManagementObject virtualMachineManagementService = WmiUtilities.GetVirtualMachineManagementService(scope))
                {
                    using (ManagementBaseObject inParams = virtualMachineManagementService.GetMethodParameters("GetSummaryInformation"))
                    {
                        // One slot per requested name, in the same order as vmNames. An empty
                        // vmNames array sends an empty SettingData list and creates no lookups.
                        ManagementObject[] virtualSystemSettings = new ManagementObject[vmNames.Length];

                        for (int index = 0; index < vmNames.Length; index++)
                        {
                            // GetVirtualSystemSetting returns null when the VM has no related
                            // setting data, and that null is stored in the array as it is. A name
                            // that does not resolve throws inside that call, and the catch below
                            // logs it.
                            virtualSystemSettings[index] = GetVirtualSystemSetting(vmNames[index], scope);
                        }

                        // Each requested code is later cast back to InformationType and run
                        // through the switch below, so only codes that have a case there produce
                        // output. ProcessorLoad is in this list, so its case below fills
                        // ProcessorLoad when the service returns a value. The 0 entry is sent to the
                        // service in the same way as the others.
                        uint[] informationRequested = new uint[] 
                                {
                                    (uint)InformationType.Name,
                                    0,
                                    (uint)InformationType.CreationTime,
                                    (uint)InformationType.Notes,
                                    (uint)InformationType.NumberOfProcessors,
                                    (uint)InformationType.ProcessorLoad,
                                    (uint)InformationType.MemoryUsage, 
                                    (uint)InformationType.MemoryAvailable, 
                                    (uint)InformationType.Uptime,
                                    (uint)InformationType.ScaleFactor,
                                    (uint)InformationType.GuestOperatingSystem,
                                    (uint)InformationType.AvailableMemoryBuffer,
                                    (uint)InformationType.VM_name,
                                    (uint)InformationType.ParentPartitionName,
                                    (uint)InformationType.ActiveMounts,
                                    (uint)InformationType.Heartbeat
                                };

                        // The WMI indexer sets parameters by name, so these strings must match the
                        // method's declared parameter names exactly.
                        inParams["SettingData"] = virtualSystemSettings;
                        inParams["RequestedInformation"] = informationRequested;
                        // The service runs synchronously here. Passing null as the invoke options
                        // uses the defaults of the scope's connection.
                        using (ManagementBaseObject outParams = virtualMachineManagementService.InvokeMethod(
                                "GetSummaryInformation",
                            inParams,
                            null))
                        {
                            // Results are read only when ReturnValue is 0. Any other code goes to
                            // the log with a fixed message, and the outputs keep their defaults.
                            // The cast unboxes the property and needs it to arrive as a uint.
                            if ((uint)outParams["ReturnValue"] == 0)
                            {
                                // Each summary object writes straight into the out parameters.
                                // When several VMs are requested, each field holds the value from
                                // the last summary object that carried it, because there is no
                                // separate result per VM.
                                ManagementBaseObject[] summaryInfo = (ManagementBaseObject[])outParams["SummaryInformation"];
                                foreach (ManagementBaseObject si in summaryInfo)
                                {
                                    // Validate that the "Name" property exists
                                    if (si["Name"] == null || si["Name"].ToString().Length == 0) { continue; }
                                    // The loop variable is declared as InformationType, so each
                                    // uint in informationRequested is converted to the enum on
                                    // every step. Codes with no matching case, such as the 0
                                    // entry, drop out of the switch and do nothing.
                                    foreach (InformationType type in informationRequested)
                                    {
                                        // The switch is evaluated once per requested code for each
                                        // summary object. A code that appears twice in the request
                                        // list would be handled twice, with the same result.
                                        switch (type)
                                        {
                                        
                                            // Name and the other cases that only break produce no
                                            // output, even when they appear in the request list.
                                            case InformationType.Name:
                                                break;
                                            case InformationType.CreationTime:
                                               // CreationTime and Notes go through ToString without
                                               // a null check. A null value throws, the outer catch
                                               // logs it, and any fields handled later in the same
                                               // pass keep their earlier values.
                                               strCreationTime =  si["CreationTime"].ToString();
                                               break;
                                            case InformationType.Notes:
                                                Notes = si["Notes"].ToString();
                                                break;
                                            case InformationType.ScaleFactor:
                                                break;
                                            case InformationType.ActiveMounts:
                                                break;
                                            case InformationType.Heartbeat:
                                                {
                                                // The heartbeat code is turned into a label for four
                                                // values: 2 gives OK, 6 gives Error, 12 gives No
                                                // Contact and 13 gives Lost Communication. Any other
                                                // value leaves strHeartbeat unchanged, which is the
                                                // empty string unless an earlier summary object set
                                                // it.
                                                if (si["Heartbeat"] != null)
                                                {
                                                   ushort heartbeat = (ushort)si["Heartbeat"];
                                                   if (heartbeat == 2)
                                                    {
                                                        strHeartbeat = "OK";
                                                    }
                                                    else if (heartbeat == 6)
                                                    {
                                                        strHeartbeat = "Error";
                                                    }
                                                    else if (heartbeat == 12)
                                                    {
                                                        strHeartbeat = "No Contact";
                                                    }
                                                    else if (heartbeat == 13)
                                                    {
                                                       strHeartbeat = "Lost Communication";
                                                    }
                                                }
                                             }                                           
                                                break;
                                            case InformationType.NumberOfProcessors:
                                                // From here on, each case checks for null before it
                                                // reads. A missing property keeps the default, 0 or
                                                // empty, instead of throwing.
                                                if (si["NumberOfProcessors"] != null)
                                                {
                                                    NumberOfProcessors = (ushort)si["NumberOfProcessors"];
                                                }         
                                                break;
                                            case InformationType.ParentPartition:
                                                break;
                                            case InformationType.ProcessorLoad:
                                                if (si["ProcessorLoad"] != null)
                                                {
                                                    // The unboxing cast needs the property to arrive as
                                                    // a ushort. Any other boxed type raises
                                                    // InvalidCastException, which the outer catch logs.
                                                    ProcessorLoad = (ushort)si["ProcessorLoad"];
                                                }      
                                                break;
                                            case InformationType.MemoryUsage:
                                                if (si["MemoryUsage"] != null)
                                                {
                                                    // Memory figures are passed back as text exactly as
                                                    // ToString renders them, with no unit conversion.
                                                    strMemoryUsage = si["MemoryUsage"].ToString();
                                                }                    
                                                break;
                                            case InformationType.GuestOperatingSystem:
                                                 if (si["GuestOperatingSystem"] != null)
                                                {
                                                    // The guest operating system text is copied
                                                    // unchanged. It stays empty when the service does
                                                    // not report it.
                                                    strGuestOperatingSystem = si["GuestOperatingSystem"].ToString();
                                                }               
                                                break;
                                            case InformationType.MemoryAvailable:
                                                if (si["MemoryAvailable"] != null)
                                                {
                                                    strMemoryAvailable = si["MemoryAvailable"].ToString();
                                                }             
                                                break;
                                            case InformationType.AvailableMemoryBuffer:
                                                 if (si["AvailableMemoryBuffer"] != null)
                                                {
                                                    // The cast to int needs a boxed 32-bit signed value.
                                                    // A different boxed type throws
                                                    // InvalidCastException, which ends up in the catch
                                                    // block.
                                                    AvailableMemoryBuffer = (int)si["AvailableMemoryBuffer"];
                                                }
                                                break;
                                            case InformationType.ParentPartitionName:
                                                break;
                                            case InformationType.VM_name:
                                                break;
                                            case InformationType.Uptime:
                                                if (si["Uptime"] != null)
                                                {
                                                    // Uptime is taken as milliseconds and split into
                                                    // whole parts. For example, 90061001 gives 1 day, 1
                                                    // hour, 1 minute, 1 second and 1 millisecond, so the
                                                    // text reads "1d:1h:1m:1s:1ms". The days are not
                                                    // capped, so 3 days show as 3d.
                                                    ulong uptime = (ulong)si["Uptime"];
                                                    TimeSpan t = TimeSpan.FromMilliseconds(uptime);
                                                    strUpTime = string.Format("{0}d:{1}h:{2}m:{3}s:{4}ms", t.Days, t.Hours, t.Minutes, t.Seconds, t.Milliseconds);
                                                }                                          
                                                break;
                                            case InformationType.Version:
                                                break;
                                            case InformationType.VirtualOperatingSystemMaximumVersion:
                                                break;
                                            case InformationType.VirtualOperatingSystemVersion:
                                                break;
                                            case InformationType.VirtualOperatingSystemMinimumVersion:
                                                break;
                                            case InformationType.Snapshots:
                                                break;
                                        }
                                    }
                                }
                            }
                            else
                            {
                                // Reached only when the call itself returned but reported a
                                // non-zero ReturnValue. The actual code is not part of the logged
                                // text.
                                mGlob.WriteToLog(0, "Failed to retrieve virtual system summary information", "GetSummaryInformation", "VMSummaryInformation");
                            }
                        }
                    }
                }
            }
            catch (Exception err)
            {
                // Exceptions from the lookup, the invocation or any cast end up here. They are
                // logged with this method's and class's names and then swallowed, so outputs may
                // be partly filled.
                mGlob.WriteToLog(0, err.Message, "GetSummaryInformation", "VMSummaryInformation");
          }
        }

        public static void GetSnapshotsInformation(
            string vmName,
            ManagementScope scope,
            out ManagementBaseObject[] Snapshots)
        {
            // Snapshots starts as null. It stays null on any failure or non-zero return code, and
            // also when the last summary object has no Snapshots value, so callers must check it
            // before use.
            Snapshots = null;
            try
            {
                // Uses the same service and GetSummaryInformation method as the summary call
                // above, but asks only for the snapshot list.
                using (ManagementObject virtualMachineManagementService = WmiUtilities.GetVirtualMachineManagementService(scope))
                {
                    using (ManagementBaseObject inParams = virtualMachineManagementService.GetMethodParameters("GetSummaryInformation")) 
                    {
                        ManagementObject[] virtualSystemSettings = new ManagementObject[1];

                        // A single-element SettingData array built from one VM. Lookup failures
                        // throw inside GetVirtualSystemSetting and are caught below.
                        virtualSystemSettings[0] = GetVirtualSystemSetting(vmName, scope);

                        uint[] informationRequested = new uint[] 
                                {
                                    (uint)InformationType.Name, 
                                    (uint)InformationType.Snapshots
                                };

                        inParams["SettingData"] = virtualSystemSettings;
                        inParams["RequestedInformation"] = informationRequested;

                        using (ManagementBaseObject outParams = virtualMachineManagementService.InvokeMethod(
                            "GetSummaryInformation",
                            inParams,
                            null))
                        {
                            if ((uint)outParams["ReturnValue"] == 0)
                            {
                                ManagementBaseObject[] summaryInfo = (ManagementBaseObject[])outParams["SummaryInformation"];
                                // Unlike GetSummaryInformation, summary objects with an empty Name
                                // are not skipped. The last summary object visited decides
                                // Snapshots, even when its value is null.
                                foreach (ManagementBaseObject si in summaryInfo)
                                {
                                // Looping over the requested codes only serves to reach the
                                // Snapshots case once per summary object. The Name code matches no
                                // case.
                                foreach (InformationType type in informationRequested)
                                        {
                                            switch (type)
                                            {
                                                case InformationType.Snapshots:
                                                    // The property is cast to an array of embedded
                                                    // objects. A null property gives a null array rather
                                                    // than an exception.
                                                    Snapshots = (ManagementBaseObject[])si["Snapshots"];                                                 
                                                    break;
                                            }
                                        }
                                }
                            }
                            else
                            {
                                mGlob.WriteToLog(0, "Failed to retrieve virtual system summary information", "GetSnapshotsInformation", "VMSummaryInformation");
                            }
                        }
                    }
                }
            }
            
            catch (Exception err)
            {
                // Exceptions are logged under this method's name and swallowed. Snapshots then
                // keeps whatever it held, which is null unless the failure came after the
                // assignment.
                mGlob.WriteToLog(0, err.Message, "GetSnapshotsInformation", "VMSummaryInformation");
            }
        }

        /// <summary>
        /// Retrieves the specified virtual machine's virtual system setting data.
        /// </summary>
        /// <param name="vmName">name of the virtual machine</param>
        /// <param name="scope">the management scope to retrieve the names on</param>
        /// <returns>the requested virtual machine's virtual system setting data</returns>
        public static ManagementObject GetVirtualSystemSetting(string vmName, ManagementScope scope)
        {
            // The VM is found by name through WmiUtilities.GetVirtualMachine. There is no try
            // block here, so failures reach the caller; both callers in this class catch them.
            ManagementObject vm = WmiUtilities.GetVirtualMachine(vmName, scope);
                // Follows the Msvm_SettingsDefineState association from the VM. The VM plays
                // ManagedElement, and the returned objects play SettingData, limited to the
                // Msvm_VirtualSystemSettingData class.
                ManagementObjectCollection virtualSystemSettings = vm.GetRelated(
                   "Msvm_VirtualSystemSettingData",
                   "Msvm_SettingsDefineState",
                   null,
                   null,
                   "SettingData",
                   "ManagedElement",
                   false,
                   null);

                ManagementObject virtualSystemSetting = null;

                // Takes the first setting object and stops. When the association yields nothing,
                // the method returns null instead of throwing.
                foreach (ManagementObject setting in virtualSystemSettings)
                {
                    virtualSystemSetting = setting;
                    break;
                }
                return virtualSystemSetting;
        }

        public static void GetMemoryInformation(
            string[] vmNames,
            ManagementScope scope,
            out ulong MaxMemory,
            out ulong MinMemory,
            out ulong StartupMemory,
            out bool  DynamicMemoryEnabled,
            out uint  TargetMemoryBuffer, 
            out uint  MemoryWeight,
            out string AllocationUnits)
        {
            MaxMemory = 0;
            MinMemory = 0;
            StartupMemory = 0;
            DynamicMemoryEnabled = false;
            TargetMemoryBuffer = 0;          
            MemoryWeight = 0;
            AllocationUnits = "";

            try
            {
                // Only vmNames[0] is used, and further names are ignored. An empty array raises
                // IndexOutOfRangeException, which the catch logs, leaving all defaults.
                using (ManagementObject vm = WmiUtilities.GetVirtualMachine(vmNames[0], scope))
                {
                    using (ManagementObject settings = WmiUtilities.GetVirtualMachineSettings(vm))
                    {
                        // Reads the first Msvm_MemorySettingData related to the VM's settings and
                        // stops. The sizes are copied without conversion, so their units are
                        // whatever AllocationUnits reports alongside them.
                        foreach (ManagementObject memorySettings in settings.GetRelated("Msvm_MemorySettingData"))
                        {
                            MaxMemory  = (ulong)memorySettings["Limit"];                       
                            MinMemory = (ulong)memorySettings["Reservation"];                       
                            StartupMemory = (ulong)memorySettings["VirtualQuantity"];
                            DynamicMemoryEnabled = (bool)memorySettings["DynamicMemoryEnabled"];
                            TargetMemoryBuffer = (uint)memorySettings["TargetMemoryBuffer"];
                            MemoryWeight = (uint)memorySettings["Weight"];
                            AllocationUnits = (string)memorySettings["AllocationUnits"];
                            break;
                        }
                    }
                    vm.Dispose();
                }
            }
            catch (Exception err)
            {
                // Any failure is logged, including an unboxing cast on a null or differently typed
                // property. Because the fields are written one after another, a failure midway
                // leaves the earlier ones filled and the later ones at their defaults.
                mGlob.WriteToLog(0, err.Message, "GetMemoryInformation", "VMSummaryInformation");
            }
        }

        public static void GetProcessorInformation(
            string vmName,
            ManagementScope scope,
            out ulong Limit,
            out ulong Reservation,
            out uint  Weight,
            out ushort NumberOfSockets,
            out bool ProcessorCompatibility)
        {
            // Reads CPU limit, reservation, weight, socket count and the processor-feature limit
            // flag from the first Msvm_ProcessorSettingData of the VM's settings. Failures are
            // logged and leave zeros or false.
            Limit = 0;
            Reservation = 0;
            Weight = 0;
            NumberOfSockets = 0;
            ProcessorCompatibility = false;

            try
            {
                using (ManagementObject vm = WmiUtilities.GetVirtualMachine(vmName, scope))
                {
                    using (ManagementObject settings = WmiUtilities.GetVirtualMachineSettings(vm))
                    {
                        foreach (ManagementObject processorSettings in settings.GetRelated("Msvm_ProcessorSettingData"))
                        {
                            // Limit and Reservation are divided by 1000 with integer division. For
                            // example, 50000 becomes 50 and 12345 becomes 12. Weight and
                            // SocketCount are passed through unchanged.
                            Limit = (ulong)(processorSettings["Limit"]) / 1000;
                            Reservation = (ulong)processorSettings["Reservation"] / 1000;
                            NumberOfSockets = (ushort)processorSettings["SocketCount"];
                            // ProcessorCompatibility is filled from the LimitProcessorFeatures
                            // flag. False is also the default when nothing is read.
                            ProcessorCompatibility = (bool)processorSettings["LimitProcessorFeatures"];
                            Weight = (uint)processorSettings["Weight"];
                            break;
                        }
                    }
                    vm.Dispose();
                }
            }
            catch (Exception err)
            {
                mGlob.WriteToLog(0, err.Message, "GetProcessorInformation", "VMSummaryInformation");
            }
        }
        public static void GetNUMATopology(string vmName, ManagementScope scope,
         out ulong MaxNumaNodesPerSocket, out ulong MaxProcessorsPerNumaNode)
        {
           // The loop below has no break. When more than one processor setting object is related,
           // the last one enumerated supplies both NUMA values. Failures are logged and leave
           // zeros.
           MaxNumaNodesPerSocket = 0;
            MaxProcessorsPerNumaNode = 0; 
            try
            {
                // The VM and its settings object are both disposed by their using blocks when the
                // method leaves, including when it leaves through an exception.
                using (ManagementObject vm = WmiUtilities.GetVirtualMachine(vmName, scope))
                {
                    using (ManagementObject settings = WmiUtilities.GetVirtualMachineSettings(vm))
                    {
                        foreach (ManagementObject memorySettings in settings.GetRelated("Msvm_ProcessorSettingData"))
                        {
                            MaxNumaNodesPerSocket = (ulong)memorySettings["MaxNumaNodesPerSocket"];
                            MaxProcessorsPerNumaNode = (ulong)memorySettings["MaxProcessorsPerNumaNode"];
                        }
                    }
                }
            }
            catch (Exception err)
            {
                mGlob.WriteToLog(0, err.Message, "GetNUMATopology", "VMSummaryInformation");
            }
        }
        public static void GetMaxMemoyForNUMA(string vmName, ManagementScope scope,
         out ulong MaxMemoryBlocksPerNumaNode)
        {
           // Reads MaxMemoryBlocksPerNumaNode from the memory setting data related to the VM's
           // settings, and the last object enumerated wins. Failures are logged under the name
           // GetMaxMemoryForNUMA and leave 0.
           MaxMemoryBlocksPerNumaNode = 0; 
            try
            {
                using (ManagementObject vm = WmiUtilities.GetVirtualMachine(vmName, scope))
                {
                    using (ManagementObject settings = WmiUtilities.GetVirtualMachineSettings(vm))
                    {
                        foreach (ManagementObject memorySettings in settings.GetRelated("Msvm_MemorySettingData "))
                        {
                        MaxMemoryBlocksPerNumaNode = (ulong)memorySettings["MaxMemoryBlocksPerNumaNode"];
                        }
                    }
                }
            }
            catch (Exception err)
            {
               mGlob.WriteToLog(0, err.Message, "GetMaxMemoryForNUMA", "VMSummaryInformation");
            }
        }
        public static void GetVMSnapshotRoot(string VMName, ManagementScope scope,
          out string SnapshotRoot)
        {
            SnapshotRoot = string.Empty;

            try
            {
                // The snapshot root comes from the Msvm_VirtualSystemGlobalSettingData associated
                // with the VM, found through GetVMSettings below. The cast turns a missing
                // property into null rather than throwing.
                ManagementObject vm = WmiUtilities.GetVirtualMachine(VMName, scope);
                ManagementObject vmSettings = GetVMSettings(vm);
                SnapshotRoot = (string)vmSettings["SnapshotDataRoot"];

            }
            catch (Exception err)
            {
                mGlob.WriteToLog(0, err.Message, "GetVMSnapshotRoot", "VMSummaryInformation");
            }
        }
        public static void GetVMSnapshotRootForV2(string VMName, ManagementScope scope,
         out string SnapshotRoot)
        {
            SnapshotRoot = string.Empty;

            try
            {
                // Instead of starting from the VM, this enumerates every
                // Msvm_VirtualSystemSettingData instance in the scope. ElementName is compared
                // with VMName using String.Equals, which is ordinal and case-sensitive.
                ManagementClass wmiClass = new System.Management.ManagementClass("Msvm_VirtualSystemSettingData");
                // The class object is created from a class name only, so Scope is set before any
                // instances are requested, which ties the enumeration to the caller's connection.
                wmiClass.Scope = scope;

                ManagementObjectCollection managementObjectCollection = wmiClass.GetInstances();

                foreach (ManagementObject ManObj in wmiClass.GetInstances())
                {
                    if (String.Equals(VMName, (string)ManObj["ElementName"]))
                    {
                        // There is no break, so when several instances share the name, the last
                        // one enumerated supplies SnapshotRoot. No match leaves it empty.
                        SnapshotRoot = (string)ManObj["SnapshotDataRoot"];
                    }
                }
            }
           
                catch (Exception err)
                {
                    mGlob.WriteToLog(0, err.Message, "GetVMSnapshotRootfroV2", "VMSummaryInformation");
                }
        }
        public static ManagementObject GetVMSettings(ManagementObject virtualMachine)
        {
            // The related collection is disposed when the using block ends. The first setting
            // object is taken out of it and handed back to the caller.
            using (ManagementObjectCollection settings =
                virtualMachine.GetRelated("Msvm_VirtualSystemGlobalSettingData"))
            {
                ManagementObject setting = WmiUtilities.GetFirstObjectFromCollection(settings);
                return setting;
            }
        }

        public static void GetManagementActions(
            string vmName,
            ManagementScope scope,
            out string strStartupAction,
            out TimeSpan strStartupDelay,
            out string strShutdownAction,
            out string SnapshotDataRoot,
            out string SmartPageFile,
            out string SystemType)
        {
            strStartupAction = string.Empty;
            strShutdownAction = string.Empty;
            SnapshotDataRoot = string.Empty;
            SmartPageFile = string.Empty;
            SystemType = string.Empty;
            // The delay is assigned before the try block, so the out parameter is defined even
            // when no instance matches or an exception is caught.
            strStartupDelay = TimeSpan.Parse("00000000000000:000000:000");

            try
            {
                // Every setting-data instance in the scope is enumerated and filtered on the
                // client rather than queried by name.
                ManagementClass wmiClass = new System.Management.ManagementClass("Msvm_VirtualSystemSettingData");
                wmiClass.Scope = scope;



                ManagementObjectCollection managementObjectCollection = wmiClass.GetInstances();

                foreach (ManagementObject ManObj in wmiClass.GetInstances())
                {
                    // The comparison with == is ordinal and case-sensitive, and only the first
                    // instance that matches is decoded.
                    if ((string)ManObj["ElementName"] == vmName)
                    {
                        // Action codes of 5 and above are clamped to 5 and shown as Reserved.
                        // Codes 2, 3 and 4 have their own labels, while 0 and 1 match no case and
                        // leave the string empty. For example, 7 becomes 5 and gives "Reserved.",
                        // and 3 gives "Restart if previously active.".
                        ushort startupAction = (ushort)ManObj["AutomaticStartupAction"];
                        if (startupAction >= 5)
                        {
                            startupAction = 5;
                        }
                        switch (startupAction)
                        {
                            case 2:
                                strStartupAction = "Nothing";
                                break;
                            case 3:
                                strStartupAction = "Restart if previously active.";
                                break;
                            case 4:
                                strStartupAction = "Always start.";
                                break;
                            case 5:
                                strStartupAction = "Reserved.";
                                break;
                        }

                        // The shutdown code uses the same clamp: 2, 3 and 4 map to Turn off, Save
                        // state and Shutdown, 5 and above to Reserved, and lower values to empty.
                        var shutdownAction = (ushort)ManObj["AutomaticShutdownAction"];
                        if (shutdownAction >= 5)
                        {
                            shutdownAction = 5;
                        }

                        switch (shutdownAction)
                        {
                            case 2:
                                strShutdownAction = "Turn off.";
                                break;
                            case 3:
                                strShutdownAction = "Save state.";
                                break;
                            case 4:
                                strShutdownAction = "Shutdown.";
                                break;
                            case 5:
                                strShutdownAction = "Reserved.";
                                break;
                        }

                        // The delay arrives as a DMTF interval string, which
                        // ManagementDateTimeConverter turns into a TimeSpan. For example,
                        // 00000000000030.000000:000 gives 30 seconds. A malformed string throws,
                        // and the catch keeps the fields filled so far.
                        string startupActionDelay = (string)ManObj["AutomaticStartupActionDelay"];
                        strStartupDelay = ManagementDateTimeConverter.ToTimeSpan(startupActionDelay);

                        // Known VirtualSystemType identifiers become descriptions, and the Replica
                        // identifier is returned as it is. A switch on a null string matches no
                        // case, so an unknown or null value leaves SystemType empty.
                        switch (((string)ManObj["VirtualSystemType"]))
                        {
                            case "Microsoft:Hyper-V:System:Realized": SystemType = "A realized virtual machine."; break;
                            case "Microsoft:Hyper-V:System:Planned": SystemType = "A planned virtual machine."; break;
                            case "Microsoft:Hyper-V:Snapshot:Realized": SystemType = "A snapshot of a realized virtual machine."; break;
                            case "Microsoft:Hyper-V:Snapshot:Recovery": SystemType = "A snapshot of a recovery virtual machine."; break;
                            case "Microsoft:Hyper-V:Snapshot:Planned": SystemType = "A snapshot of a planned virtual machine."; break;
                            case "Microsoft:Hyper-V:Snapshot:Missing": SystemType = "A missing snapshot."; break;
                            case "Microsoft:Hyper-V:Snapshot:Replica:Standard": SystemType = "A time-based replication point snapshot."; break;
                            case "Microsoft:Hyper-V:Snapshot:Replica:ApplicationConsistent": SystemType = "A VSS replication point snapshot."; break;
                            case "Microsoft:Hyper-V:Snapshot:Replica:PlannedFailover": SystemType = "A planned replication snapshot."; break;
                            case "Microsoft:Hyper-V:Replica": SystemType = "Microsoft:Hyper-V:Replica"; break;
                        }

                        // SnapshotDataRoot and SwapFileDataRoot are the two storage paths passed
                        // back, and SwapFileDataRoot is returned through SmartPageFile.
                        SnapshotDataRoot = (string)ManObj["SnapshotDataRoot"];
                        SmartPageFile = (string)ManObj["SwapFileDataRoot"];
                        string VMsuspend = (string)ManObj["SuspendDataRoot"];
                        string recoveryFileLocation = (string)ManObj["RecoveryFile"];
                        string logDataRoot = (string)ManObj["LogDataRoot"];       
                        string configurationFileLocation = (string)ManObj["ConfigurationFile"];                       
                        string configDataRoot = (string)ManObj["ConfigurationDataRoot"];
                        string additionalRecoveryInformation = (string)ManObj["AdditionalRecoveryInformation"];                
                        ushort[] bootorder = ManObj["BootOrder"] as ushort[];


                          // The first matching instance ends the scan. Later instances with the
                          // same ElementName are not examined.
                          break;
                    }
                }


            }
            catch (Exception err)
            {
                mGlob.WriteToLog(0, err.Message, "GetManagementActions", "VMSummaryInformation");
            }
        }

        public static void GetManagementActionsForV(
        string vmName,
        ManagementScope scope,
        out string strStartupAction,
        out TimeSpan strStartupDelay,
        out string strShutdownAction,
        out string SnapshotDataRoot,
        out string SmartPageFile,
        out string SystemType)
        {
            // Variant of GetManagementActions that reads Msvm_VirtualSystemGlobalSettingData and
            // matches each instance's SystemName against the GUID from mGlob.VirtualMachineGUID.
            // SmartPageFile and SystemType are never assigned past their defaults here, so they
            // come back empty.
            strStartupAction = string.Empty;
            strShutdownAction = string.Empty;
            SnapshotDataRoot = string.Empty;
            SmartPageFile = string.Empty;
            SystemType = string.Empty;
            strStartupDelay = TimeSpan.Parse("00000000000000:000000:000");

            try
            {
                ManagementClass wmiClass = new System.Management.ManagementClass("Msvm_VirtualSystemGlobalSettingData");
                wmiClass.Scope = scope;

                ManagementObjectCollection managementObjectCollection = wmiClass.GetInstances();

                foreach (ManagementObject ManObj in wmiClass.GetInstances())
                {
                    // The GUID lookup runs inside the loop, once for each enumerated instance,
                    // before the comparison. An exception from it ends the scan through the catch
                    // below.
                    string Guid = mGlob.VirtualMachineGUID(vmName, scope);
                    if ((string)ManObj["SystemName"] == Guid)
                    {
                        // Action codes in this class start at 0: 0, 1 and 2 get the same labels
                        // that codes 2, 3 and 4 get in GetManagementActions. There is no clamp,
                        // and other values leave the string empty.
                        switch ((ushort)ManObj["AutomaticStartupAction"])
                        {
                            case 0:
                                strStartupAction = "Nothing";
                                break;
                            case 1:
                                strStartupAction = "Restart if previously active.";
                                break;
                            case 2:
                                strStartupAction = "Always start.";
                                break;
                        }

                        switch ((ushort)ManObj["AutomaticShutdownAction"])
                        {
                            case 0:
                                strShutdownAction = "Turn off.";
                                break;
                            case 1:
                                strShutdownAction = "Save state.";
                                break;
                            case 2:
                                strShutdownAction = "Shutdown.";
                                break;
                        }

                        string startupActionDelay = (string)ManObj["AutomaticStartupActionDelay"];
                        // The same DMTF interval conversion as GetManagementActions. A malformed
                        // value throws and is logged, and SnapshotDataRoot then stays empty.
                        strStartupDelay = ManagementDateTimeConverter.ToTimeSpan(startupActionDelay);
                        SnapshotDataRoot = (string)ManObj["SnapshotDataRoot"];
                        break;
                    }
                }
            }
            catch (Exception err)
            {
                mGlob.WriteToLog(0, err.Message, "GetManagementActionsForV", "VMSummaryInformation");
            }
        }

        public static void GetAdapterInformation(
            string vmName, ManagementScope scope, out string Adapter)
        {
            // Builds a one-line description of a network adapter from the VM's synthetic Ethernet
            // ports and their setting data, marking the MAC address as static or dynamic. Failures
            // are logged.
            Adapter = string.Empty;
            
             
            try
            {

                using (ManagementObject vm = WmiUtilities.GetVirtualMachine(vmName, scope))
                {
                    ManagementObjectCollection adapters = vm.GetRelated("Msvm_SyntheticEthernetPort");
                    // Every adapter and every setting object overwrites Adapter, so with several
                    // adapters only the last one enumerated is described. With none, Adapter stays
                    // empty.
                    foreach (ManagementObject adapter in adapters)
                    {
                        ManagementObjectCollection eths = adapter.GetRelated("Msvm_SyntheticEthernetPortSettingData");
                        foreach (ManagementObject eth in eths)
                        {
                            string address = (string)eth["Address"];
                            bool staticMac = (bool)eth["StaticMacAddress"];
                            if (staticMac)
                            {
                              // For example, address AABBCC112233 with StaticMacAddress true gives
                              // "Network Adapter: [Static MAC:AABBCC112233]". With the flag false,
                              // the label reads Dynamic MAC instead.
                              Adapter = "Network Adapter: [Static MAC:" + address + "]";
                            }
                            else
                            {
                                Adapter = "Network Adapter: [Dynamic MAC:" + address + "]";
                            }
                           
                        }
                    }

                    vm.Dispose();
                  
                }
            }
            catch (Exception err)
            {
                mGlob.WriteToLog(0, err.Message, "GetAdapterInformation", "VMSummaryInformation");
            }




        }

        public static void GetVirtualSwitch(string vmName, ManagementScope scope, out string SwitchName, out string ConnectionType, out string Status)
        {
            // Finds the Msvm_VirtualEthernetSwitch that EnumerateSwitch.GetSwitchInfo reports as
            // serving vmName. It returns that switch's name, its Status, and the second value
            // GetSwitchInfo gives back, as ConnectionType.
            SwitchName = string.Empty;
            string SecondarySwitch = "";
            ConnectionType = "";
            Status = "";
            bool found = false;
            string vSwitch = string.Empty;
            try
            {
                ManagementClass wmiClass1 = new System.Management.ManagementClass("Msvm_VirtualEthernetSwitch");
                wmiClass1.Scope = scope;

                // Switches are tried in enumeration order, and the first one for which
                // GetSwitchInfo sets found ends the scan. With no match, all outputs stay empty.
                // GetSwitchInfo runs once per switch until a match is found.
                foreach (ManagementObject ManObj in wmiClass1.GetInstances())
                {
                    vSwitch = (string)ManObj["ElementName"];
                    EnumerateSwitch.GetSwitchInfo(vSwitch, scope, vmName, out found, out SecondarySwitch);
                    if (found)
                    {
                        SwitchName = vSwitch;
                        // ConnectionType is whatever GetSwitchInfo produced for the matching
                        // switch. Status is read from the switch object itself.
                        ConnectionType = SecondarySwitch;
                        Status = (string)ManObj["Status"];
                        break;
                    }
                }

            }
            catch (Exception err)
            {
                mGlob.WriteToLog(0, err.Message, "GetVirtualSwitch", "VMSummaryInformation");
            }
        }

        public static void GetVirtualSwitchForV(
       string vmName, ManagementScope scope, out string SwitchName, out string Status)
        {
            // Variant for the Msvm_VirtualSwitch class. For each switch, it walks the VM's
            // synthetic Ethernet port settings, reads each Connection entry and compares it with
            // the WMI path of every port on that switch. A matching path marks the switch as
            // connected to the VM.
            SwitchName = string.Empty;
            Status = string.Empty;
            String[] StatusDesp;
            string vSwitch = string.Empty;
            try
            {
                ManagementClass wmiClass1 = new System.Management.ManagementClass("Msvm_VirtualSwitch");
                wmiClass1.Scope = scope;

                // There is no break on a match. When the VM's connections match ports on more than
                // one switch, SwitchName ends up as the last matching switch enumerated.
                foreach (ManagementObject ManObj in wmiClass1.GetInstances())
                {
                    vSwitch = (string)ManObj["ElementName"];
                    // The VM and its adapters are looked up again for every switch enumerated, so
                    // the work grows with switches times adapters times connections.
                    ManagementObject vm = WmiUtilities.GetVirtualMachine(vmName, scope);
                    ManagementObjectCollection adapters = vm.GetRelated("Msvm_SyntheticEthernetPort");
                    foreach (ManagementObject adapter in adapters)
                    {
                        ManagementObjectCollection eths = adapter.GetRelated("Msvm_SyntheticEthernetPortSettingData");
                        foreach (ManagementObject eth in eths)
                        {
                            string[] connection = (string[])eth["Connection"];
                            foreach (string id in connection)
                            {
                                // The switch is looked up again by its ElementName for every
                                // connection entry, through NetworkingUtilities.FindVirtualSwitch.
                                ManagementObject virtualSwitch = HyperV.Networking.NetworkingUtilities.FindVirtualSwitch(vSwitch, scope);


                                ManagementObjectCollection switchPorts = virtualSwitch.GetRelated("Msvm_SwitchPort");
                    
                                using (switchPorts)
                                {
                                    foreach (ManagementObject port in switchPorts)
                                    {
                                        using (port)
                                        {
                                            // Connection entries and port paths are compared as
                                            // exact, case-sensitive strings, so any difference in
                                            // path text counts as no match.
                                            if (id == port.Path.ToString())
                                                SwitchName = vSwitch;
                                        }
                                    }
                                }
                            }
                            vm.Dispose();

                        }
                    }

                    // Status is built from the StatusDescriptions of every switch, not only the
                    // matched one. A description that arrives as null through the as-cast makes
                    // the foreach throw, which the catch logs.
                    StatusDesp = ManObj["StatusDescriptions"] as string[];
                    foreach (String statsdesp in StatusDesp)
                    {
                        // A description is appended only when Status does not already contain it
                        // as a substring. For example, OK then OK then Degraded gives "OK,
                        // Degraded". A description that happens to occur inside an earlier one is
                        // dropped too.
                        if (!Status.Contains(statsdesp))
                        {
                            if (!string.IsNullOrEmpty(Status))
                            {
                                Status = Status + ", ";
                            }
                            Status = Status + statsdesp;
                        }
                        
                    }
                }
            }


            catch (Exception err)
            {
                mGlob.WriteToLog(0, err.Message, "GetVirtualSwitchForV", "VMSummaryInformation");
            }
        }

        public static void GetVirtualSwitchStatus(
          string vmName, ManagementScope scope, out string Status)
        {
            Status = string.Empty;

            try
            {

                // Each Msvm_VirtualEthernetSwitch overwrites Status, so the result is the Status
                // of the last switch enumerated. With no switches, it stays empty.
                ManagementClass wmiClass1 = new System.Management.ManagementClass("Msvm_VirtualEthernetSwitch");
                wmiClass1.Scope = scope;

                foreach (ManagementObject ManObj in wmiClass1.GetInstances())
                {
                    Status = (string)ManObj["Status"];
                }
            }
            catch (Exception err)
            {
                mGlob.WriteToLog(0, err.Message, "GetVirtualSwitchStatus", "VMSummaryInformation");
            }
        }

        internal static string EscapeWqlValue(string value)
        {
            // A null input comes back as null. Every other input is returned with its special
            // characters escaped.
            if (value == null)
            {
                return null;
            }
            // Backslashes are doubled first, then single and double quotes each get a backslash.
            // The order matters: escaping quotes first would let the backslash step double the
            // escapes just added. For example, a'b\c becomes a\'b\\c. Both quote kinds are handled
            // because callers embed the value in both single-quoted and double-quoted WQL
            // literals.
            return value.Replace("\\", "\\\\").Replace("'", "\\'").Replace("\"", "\\\"");
        }

        public static void GetvirtualHardDiskPath(
               string vmName, ManagementScope scope, out System.Collections.Generic.List<string> virtualHardDiskPath)
        {
            // Collects the host paths of the VM's virtual hard disks. There is no try block, so a
            // name matching zero or several Msvm_ComputerSystem objects, or a VM with other than
            // one related setting-data object, raises an exception to the caller.
            virtualHardDiskPath = new List<string>();

                    // The name is escaped before it goes inside the single-quoted WQL literal, so
                    // a quote in a VM name cannot end the literal early.
                    SelectQuery query = new SelectQuery("Select * from Msvm_ComputerSystem where ElementName='" + EscapeWqlValue(vmName) + "'");

                    ManagementObjectSearcher searcher = new ManagementObjectSearcher(scope, query);
                    ManagementObjectCollection computerSystemCollection = searcher.Get();

                    // Exactly one match is required, so duplicate VM names are rejected in the
                    // same way as unknown ones, with the name in the message.
                    if (computerSystemCollection.Count != 1)
                    {
                        string message = String.Format("VM {0} is not valid", vmName);
                        throw new Exception(message);
                    }

                    // Find Msvm_VirtualSystemSettingData
                    ManagementObject computerSystem = computerSystemCollection.Cast<ManagementObject>().First();

                    //get virtual system setting data object
                    ManagementObjectCollection vsSetting = computerSystem.GetRelated(
                        "Msvm_VirtualSystemSettingData",
                        "Msvm_SettingsDefineState",
                        null,
                        null,
                        null,
                        null,
                        false,
                        null);

                    // This requires exactly one Msvm_VirtualSystemSettingData on the association.
                    // A VM reporting more than one also fails here.
                    if (vsSetting.Count != 1)
                    {
                        throw new Exception("Msvm_VirtualSystemSettingData is not valid");
                    }

                    // The single setting object is the starting point for the storage association,
                    // which lists every storage allocation entry that belongs to it.
                    ManagementObject vsSettingData = vsSetting.Cast<ManagementObject>().First();

                    // Retrieve a list of all storage allocation components
                    ManagementObjectCollection resourceAllocationSettingDataCollection = vsSettingData.GetRelated(
                        "Msvm_StorageAllocationSettingData",
                        "Msvm_VirtualSystemSettingDataComponent",
                        null,
                        null,
                        null,
                        null,
                        false,
                        null);

                    do
                    {

                        foreach (ManagementObject resourceAllocationSettingData in resourceAllocationSettingDataCollection)
                        {
                            // Only entries with ResourceType 31 and the exact virtual hard disk
                            // subtype text are kept. The subtype comparison is ordinal and
                            // case-sensitive.
                            if ((UInt16)resourceAllocationSettingData["ResourceType"] == 31 &&
                                ((string)resourceAllocationSettingData["ResourceSubType"]) == "Microsoft:Hyper-V:Virtual Hard Disk")
                            {
                                string[] hostResource = resourceAllocationSettingData["HostResource"] as string[];
                                string allocationUnits = ((string)resourceAllocationSettingData["AllocationUnits"]);
                                UInt64 reservation = ((UInt64)resourceAllocationSettingData["Reservation"]);
                                UInt64 limit = ((UInt64)resourceAllocationSettingData["Limit"]);
                                UInt16 resourceType = ((UInt16)resourceAllocationSettingData["ResourceType"]);
                                
                                UInt16 mapping;
                                if (resourceAllocationSettingData["MappingBehavior"] != null)
                                {
                                    mapping = (UInt16)resourceAllocationSettingData["MappingBehavior"];
                                }

                                string resourceSubType = ((string)resourceAllocationSettingData["ResourceSubType"]);

                                // The first HostResource element is the path that is added. An
                                // entry without HostResource adds an empty string, so the list can
                                // hold empty entries, while an empty array throws
                                // IndexOutOfRangeException.
                                string hostResourceValue = hostResource == null ? "" : hostResource[0];

                                // Paths follow the enumeration order of the association, one per
                                // matching entry, and duplicates are kept.
                                virtualHardDiskPath.Add(hostResourceValue);
                            }
                        }
                    } while (false);
                

        }

        public static void GetVirtualHardDiskPathforV(
        string vmName, ManagementScope scope, out System.Collections.Generic.List<string> virtualHardDiskPath)
        {
            // Same lookup and checks as GetvirtualHardDiskPath, but over
            // Msvm_ResourceAllocationSettingData. It matches the subtype Microsoft Virtual Hard
            // Disk with no ResourceType check and takes the path from the first Connection element
            // instead of HostResource.
            virtualHardDiskPath = new List<string>();
            // Get a list of all virtual hard disks for this VM           
            SelectQuery query = new SelectQuery("Select * from Msvm_ComputerSystem where ElementName='" + EscapeWqlValue(vmName) + "'");

            ManagementObjectSearcher searcher = new ManagementObjectSearcher(scope, query);
            ManagementObjectCollection computerSystemCollection = searcher.Get();

            if (computerSystemCollection.Count != 1)
            {
                string message = String.Format("VM {0} is not valid", vmName);
                throw new Exception(message);
            }

            // Find Msvm_VirtualSystemSettingData
            ManagementObject computerSystem = computerSystemCollection.Cast<ManagementObject>().First();

            //get virtual system setting data object
            ManagementObjectCollection vsSetting = computerSystem.GetRelated(
                "Msvm_VirtualSystemSettingData",
                "Msvm_SettingsDefineState",
                null,
                null,
                null,
                null,
                false,
                null);

            if (vsSetting.Count != 1)
            {
                throw new Exception("Msvm_VirtualSystemSettingData is not valid");
            }

            ManagementObject vsSettingData = vsSetting.Cast<ManagementObject>().First();

            // Retrieve a list of all resource allocation components
            ManagementObjectCollection resourceAllocationSettingDataCollection = vsSettingData.GetRelated(
                "Msvm_ResourceAllocationSettingData",
                "Msvm_VirtualSystemSettingDataComponent",
                null,
                null,
                null,
                null,
                false,
                null);

            do
            {

                foreach (ManagementObject resourceAllocationSettingData in resourceAllocationSettingDataCollection)
                {
                    if (((string)resourceAllocationSettingData["ResourceSubType"]) == "Microsoft Virtual Hard Disk")
                    {
                        string[] connection = resourceAllocationSettingData["Connection"] as string[];
                        string elementname = ((string)resourceAllocationSettingData["ElementName"]);

                        // A missing Connection array adds an empty string, while an empty array
                        // throws to the caller.
                        string connectionValue = connection == null ? "" : connection[0];
                        virtualHardDiskPath.Add(connectionValue);
                    }
                }
            } while (false);


        }

        public static void GetVirtualHardDiskSettings(
            string vmName,
            ManagementScope scope,
            string VirtualHardDiskPath, 
            out string strHardDiskName,
            out string Format,
            out string strType,
            out string Location,
            out long Size,
            out string ParentPath,
            out long CurrentFileSize)
        {
            // Fills disk properties by invoking two image management service methods on the same
            // path. The first returns setting data, the second returns the state with the current
            // file size. Nothing is caught, and out values written by the first call remain in the
            // caller's variables if the second call throws.
            strHardDiskName = string.Empty;
            strType         = string.Empty;
            Format          = string.Empty;
            Location        = string.Empty;
            Size            = 0;
            ParentPath      = string.Empty;
            CurrentFileSize = 0;
           

           // One service object serves both invocations and is disposed when the outer using block
           // ends.
           using (ManagementObject imageManagementService = HyperV.Storage.StorageUtilities.GetImageManagementService(scope))
            {
                using (ManagementBaseObject inParams = imageManagementService.GetMethodParameters("GetVirtualHardDiskSettingData"))
                {
                    // Set the path for the GetVirtualHardDiskSettingData method
                    inParams["Path"] = VirtualHardDiskPath;

                    using (ManagementBaseObject outParams = imageManagementService.InvokeMethod(
                        "GetVirtualHardDiskSettingData",
                        inParams,
                        null))
                    {
                        // The output goes through WmiUtilities.ValidateOutput before SettingData
                        // is read, so only a validated result is parsed.
                        WmiUtilities.ValidateOutput(outParams, scope);

                        // Pass the XML containing the data from the GetVirtualHardDiskSettingData method to the 
                        // VirtualHardDiskSettingData.Parse method to get a nice CLR object
                        HyperV.Storage.VirtualHardDiskSettingData vhdSettingData =
                            HyperV.Storage.VirtualHardDiskSettingData.Parse(outParams["SettingData"].ToString());

                        
                        strHardDiskName = vhdSettingData.HardDiskName;
                        strType         = vhdSettingData.DiskType.ToString();
                        Format          = vhdSettingData.DiskFormat.ToString();
                        Location        = vhdSettingData.Path;
                        // Size receives MaxInternalSize. The current size of the file on disk
                        // comes from the second call, as CurrentFileSize.
                        Size            = vhdSettingData.MaxInternalSize;
                        ParentPath      = vhdSettingData.ParentPath;
                    }
                }

                // A second, separate invocation with the same Path. Its output is validated in the
                // same way before the State XML is parsed.
                using (ManagementBaseObject inParams = imageManagementService.GetMethodParameters("GetVirtualHardDiskState"))
                {
                    // Set the method parameters
                    inParams["Path"] = VirtualHardDiskPath;

                    using (ManagementBaseObject outParams = imageManagementService.InvokeMethod(
                        "GetVirtualHardDiskState",
                        inParams,
                        null))
                    {
                        WmiUtilities.ValidateOutput(outParams, scope);
                        // Pass the XML containing the data from the GetVirtualHardDiskState method to the 
                        // VirtualHardDiskState.Parse method to get a nice CLR object
                        HyperV.Storage.VirtualHardDiskState vhdSettingData =
                            HyperV.Storage.VirtualHardDiskState.Parse(outParams["State"].ToString());
                        CurrentFileSize = vhdSettingData.FileSize;
                    }
                }
            }
        }

        public static void GetVirtualHardDiskInfoForV(
         string vmName,
         ManagementScope scope,
         string VirtualHardDiskPath,
         out string strHardDiskName,
         out string Format,
         out string strType,
         out string Location,
         out string Size,
         out string ParentPath,
         out string CurrentFileSize)
        {
            // Variant that calls GetVirtualHardDiskInfo and reads the result as CIM XML text,
            // returning all sizes as unparsed strings. Nothing is caught, so parse and type
            // failures reach the caller.
            strHardDiskName = string.Empty;
            strType = string.Empty;
            Format = string.Empty;
            Location = string.Empty;
            Size = string.Empty;
            ParentPath = string.Empty;
            CurrentFileSize = string.Empty;

            ManagementObject service = HyperV.Storage.StorageUtilities.GetImageManagementService(scope);

            ManagementBaseObject inParams = service.GetMethodParameters("GetVirtualHardDiskInfo");
            inParams["Path"] = VirtualHardDiskPath;
            ManagementBaseObject outParams = service.InvokeMethod("GetVirtualHardDiskInfo", inParams, null);
            // A null result writes a console message instead of throwing and leaves every output
            // empty.
            if (outParams != null)
            {
                string xml = (string)outParams["Info"];

                XmlDocument doc = new XmlDocument();
                // LoadXml throws when the Info text is not well-formed XML.
                doc.LoadXml(xml);
                string vhdpath = VirtualHardDiskPath;
                var split = vhdpath.Split('\\');

                // The name is the last backslash-separated part of the path. For example,
                // C:\VMs\disk1.vhd gives disk1.vhd, and a path without backslashes is returned
                // whole.
                strHardDiskName = split[split.Length - 1];
                HyperV.Storage.VirtualHardDiskType type = HyperV.Storage.VirtualHardDiskType.Unknown;
                // NumberStyles.None accepts digits only, so a sign, whitespace or a decimal point
                // makes int.Parse throw. For example, "3" parses, while " 3" and "-3" do not.
                var value = int.Parse(GetChildNode("Type", doc), NumberStyles.None, CultureInfo.InvariantCulture); // Throws if the value couldn't be parsed as an integer; that's expected
                type = (HyperV.Storage.VirtualHardDiskType)value; 

                // Only Differencing, DynamicallyExpanding and FixedSize are accepted. Any other
                // numeric value, including Unknown, raises FormatException to the caller.
                if (!(type == HyperV.Storage.VirtualHardDiskType.Differencing ||
                      type == HyperV.Storage.VirtualHardDiskType.DynamicallyExpanding ||
                      type == HyperV.Storage.VirtualHardDiskType.FixedSize))
                {

                    throw new FormatException();
                }

                strType = type.ToString();
                // Format is always the text Vhd in this variant, whatever the file.
                Format = "Vhd";
                Location = VirtualHardDiskPath;
                // Size and CurrentFileSize are the raw text of the XML values, with no unit
                // conversion or number parsing.
                Size = GetChildNode("MaxInternalSize", doc);
                CurrentFileSize = GetChildNode("FileSize", doc);
                // ParentPath is the only property GetChildNode allows to be absent, in which case
                // it comes back empty. The others throw when missing.
                ParentPath = GetChildNode("ParentPath", doc);

            }
            else
            {
                Console.WriteLine("WMI failed");
            }
            inParams.Dispose();
            outParams.Dispose();
            service.Dispose();
        }
    private static string GetChildNode(string xpath, XmlDocument document)
    {
        // Finds the text inside VALUE under the PROPERTY element whose NAME attribute equals the
        // given name, anywhere in the document. For example, FileSize builds //PROPERTY[@NAME =
        // 'FileSize']/VALUE/child::text(), and on <PROPERTY
        // NAME="FileSize"><VALUE>1024</VALUE></PROPERTY> the method returns "1024".
        string result = string.Empty;
        // The name is inserted into a single-quoted XPath literal without escaping, so it must not
        // contain a single quote.
        string formattedPath = string.Format("//PROPERTY[@NAME = '{0}']/VALUE/child::text()", xpath);

        XmlNode xmlNode;
        // SelectSingleNode returns the first match in document order when several PROPERTY
        // elements share the name.
        xmlNode = document.SelectSingleNode(formattedPath);
        if (xmlNode == null)
        {
            // A missing node throws for every name except ParentPath, which returns an empty
            // string instead.
            if (xpath != "ParentPath")
            {
                throw new Exception("GetVirtualHardDiskInfo returned an invalid CIM_XML instance");
            }
        }
        else
        {
            result = xmlNode.Value.ToString();
        }

        return result;
    }
     
        


        public static void GetMountedMedia(
          string vmName,
          ManagementScope scope,
          out string MountedMedia,
          out string Controller,
          out string location)
        {
            // Reports the VM's virtual CD/DVD media path, its controller and its drive position,
            // after the same single-VM and single-setting-data checks as GetvirtualHardDiskPath.
            // No exceptions are caught.
            MountedMedia = string.Empty; 
            Controller = string.Empty; 
            location = string.Empty; 
            
             

                // The escaped name goes into a single-quoted literal, as in the disk path lookup.
                SelectQuery query = new SelectQuery("Select * from Msvm_ComputerSystem where ElementName='" + EscapeWqlValue(vmName) + "'");

                ManagementObjectSearcher searcher = new ManagementObjectSearcher(scope, query);
                ManagementObjectCollection computerSystemCollection = searcher.Get();

                if (computerSystemCollection.Count != 1)
                {
                    string message = String.Format("VM {0} is not valid", vmName);
                    throw new Exception(message);
                }

                // Find Msvm_VirtualSystemSettingData
                ManagementObject computerSystem = computerSystemCollection.Cast<ManagementObject>().First();

                ManagementObjectCollection vsSetting = computerSystem.GetRelated(
                    "Msvm_VirtualSystemSettingData",
                    "Msvm_SettingsDefineState",
                    null,
                    null,
                    null,
                    null,
                    false,
                    null);

                if (vsSetting.Count != 1)
                {
                    throw new Exception("Msvm_VirtualSystemSettingData is not valid");
                }

                // The storage allocation entries of this setting object are filtered below for
                // CD/DVD media.
                ManagementObject vsSettingData = vsSetting.Cast<ManagementObject>().First();

                // Retrieve a list of all storage allocation components
                ManagementObjectCollection resourceAllocationSettingDataCollection = vsSettingData.GetRelated(
                    "Msvm_StorageAllocationSettingData",
                    "Msvm_VirtualSystemSettingDataComponent",
                    null,
                    null,
                    null,
                    null,
                    false,
                    null);

                do
                {

                    foreach (ManagementObject resourceAllocationSettingData in resourceAllocationSettingDataCollection)
                    {
                        // Entries need ResourceType 31 and the exact virtual CD/DVD subtype text.
                        // Every match overwrites the outputs, so with several drives the last one
                        // enumerated is reported.
                        if ((UInt16)resourceAllocationSettingData["ResourceType"] == 31 &&
                          ((string)resourceAllocationSettingData["ResourceSubType"]) == "Microsoft:Hyper-V:Virtual CD/DVD Disk")
                        {
                            string address = (string)resourceAllocationSettingData["Address"];
                            string[] hostResource = resourceAllocationSettingData["HostResource"] as string[];
                            string allocationUnits = ((string)resourceAllocationSettingData["AllocationUnits"]);
                            UInt64 reservation = ((UInt64)resourceAllocationSettingData["Reservation"]);
                            string[] connection = resourceAllocationSettingData["Connection"] as string[];
                            string[] addressonparent = resourceAllocationSettingData["AddressOnParent"] as string[];
                            UInt64 limit = ((UInt64)resourceAllocationSettingData["Limit"]);
                            UInt16 resourceType = ((UInt16)resourceAllocationSettingData["ResourceType"]);
                            UInt16 mapping;
                            if (resourceAllocationSettingData["MappingBehavior"] != null)
                            {
                                mapping = (UInt16)resourceAllocationSettingData["MappingBehavior"];
                            }

                            string resourceSubType = ((string)resourceAllocationSettingData["ResourceSubType"]);

                            // An entry without HostResource reports an empty media path, for
                            // example an empty drive.
                            string hostResourceValue = hostResource == null ? "" : hostResource[0];

                            MountedMedia = hostResourceValue;
                            string AddressonParent = (string)resourceAllocationSettingData["AddressOnParent"];
                            UInt16 consumerVisibility = (UInt16)resourceAllocationSettingData["ConsumerVisibility"];
                            string instanceId = (string)resourceAllocationSettingData["InstanceID"];
                            // InstanceID is split on backslashes, and its third and fourth parts
                            // become the controller and drive numbers. For example, an id of the
                            // form x\y\0\1 gives "IDE Controller 0" and "Drive: 1". Fewer than
                            // four parts throws IndexOutOfRangeException to the caller.
                            var arrnstance = instanceId.Split('\\');
                            Controller = "IDE Controller " + arrnstance[2];
                            location = "Drive: " + arrnstance[3];
                            string caption = (string)resourceAllocationSettingData["Caption"];
                            string Description = (string)resourceAllocationSettingData["Description"];
                        }
                    }
                } while (false);



        }


        public static void GetMountedMediaforV(
      string vmName,
      ManagementScope scope,
      out string MountedMedia, out string Controller, out string location)
        {
            // Variant over Msvm_ResourceAllocationSettingData. Every entry with ResourceType 16
            // counts, with no subtype check, and the media path is the first Connection element
            // rather than HostResource.
            MountedMedia = string.Empty;
            location = string.Empty;
            Controller = string.Empty;
             

            SelectQuery query = new SelectQuery("Select * from Msvm_ComputerSystem where ElementName='" + EscapeWqlValue(vmName) + "'");

            ManagementObjectSearcher searcher = new ManagementObjectSearcher(scope, query);
            ManagementObjectCollection computerSystemCollection = searcher.Get();

            if (computerSystemCollection.Count != 1)
            {
                string message = String.Format("VM {0} is not valid", vmName);
                throw new Exception(message);
            }

            // Find Msvm_VirtualSystemSettingData
            ManagementObject computerSystem = computerSystemCollection.Cast<ManagementObject>().First();

            ManagementObjectCollection vsSetting = computerSystem.GetRelated(
                "Msvm_VirtualSystemSettingData",
                "Msvm_SettingsDefineState",
                null,
                null,
                null,
                null,
                false,
                null);

            if (vsSetting.Count != 1)
            {
                throw new Exception("Msvm_VirtualSystemSettingData is not valid");
            }

            ManagementObject vsSettingData = vsSetting.Cast<ManagementObject>().First();

            // Retrieve a list of all resource allocation components
            ManagementObjectCollection resourceAllocationSettingDataCollection = vsSettingData.GetRelated(
                "Msvm_ResourceAllocationSettingData",
                "Msvm_VirtualSystemSettingDataComponent",
                null,
                null,
                null,
                null,
                false,
                null);

            do
            {

                foreach (ManagementObject resourceAllocationSettingData in resourceAllocationSettingDataCollection)
                {


                    string resourceSubType = ((string)resourceAllocationSettingData["ResourceSubType"]);

                    // Every matching entry overwrites all three outputs, so the last one
                    // enumerated is what the caller sees. No match leaves them empty.
                    if ((UInt16)resourceAllocationSettingData["ResourceType"] == 16)
                    {
                        string[] connection = resourceAllocationSettingData["Connection"] as string[];
                        string elementname = ((string)resourceAllocationSettingData["ElementName"]);

                        string ResourceType = (string)resourceAllocationSettingData["OtherResourceType"];
                        string[] hostResource = resourceAllocationSettingData["HostResource"] as string[];

                        string connectionValue = connection == null ? "" : connection[0];

                        string instanceId = (string)resourceAllocationSettingData["InstanceID"];
                        var arrnstance = instanceId.Split('\\');
                        // The controller and drive come from the InstanceID split, exactly as in
                        // GetMountedMedia, with the same requirement of at least four parts.
                        Controller = "IDE Controller " + arrnstance[2];

                        location = "Drive: " + arrnstance[3];
                        MountedMedia = connectionValue;

                    }
                }
            } while (false);

        }

        public static void GetReplicationRelationshipInfo(
            string name, 
            ushort relationshipType, 
            ManagementScope scope,
            out string repHealth,
            out string repState,
            out string repTime,
            out string repLastReplicationTime,
            out string repLastApplyTime,
            out string repType)
        {
            // Finds one replication relationship of a VM and lets ReplicaUtilities format its
            // health, state, times and type. Invalid input and a missing relationship throw to the
            // caller.
            repHealth = string.Empty;
            repState = string.Empty;
            repTime = string.Empty;
            repLastApplyTime = string.Empty;
            repLastReplicationTime = string.Empty;
            repType = string.Empty;


            // Only relationship types 0 and 1 pass. ushort rules out negatives, and anything
            // larger throws ArgumentException before any WMI access.
            if (relationshipType > 1)
            {
                throw new ArgumentException("Replication relationship should be either 0 or 1");
            }

            using (var virtualMachine = WmiUtilities.GetVirtualMachine(name, scope))
            {
                // The relationship object is disposed together with the VM at the end of the
                // nested using blocks.
                using (var relationship = HyperV.Replica.ReplicaUtilities.GetReplicationRelationship(virtualMachine, relationshipType))
                {
                    // A missing relationship object becomes a ManagementException that names the
                    // requested type, rather than empty outputs.
                    if (relationship == null)
                    {
                        throw new ManagementException(string.Format(
                            CultureInfo.CurrentCulture, "No Msvm_ReplicationRelationship object with relationship type {0} could be found",
                            relationshipType));
                    }

                    // All six text outputs are produced by
                    // ReplicaUtilities.PrintReplicationRelationshipObject. This method only
                    // locates the object.
                    HyperV.Replica.ReplicaUtilities.PrintReplicationRelationshipObject(relationship, out repHealth, out repState, out repTime, out repLastReplicationTime, out repLastApplyTime, out repType);
                }
            }

       }



        public static void GetSnapshotMemoryInformation(
           string SnapshotName,
           ManagementScope scope,
           out ulong MaxMemory,
           out ulong MinMemory,
           out ulong StartupMemory,
           out bool DynamicMemoryEnabled,
           out uint TargetMemoryBuffer,
           out uint MemoryWeight,
           out string AllocationUnits)
        {
            // Same field mapping as GetMemoryInformation, but it starts from the snapshot object
            // returned by WmiUtilities.GetSnapShot. There is no try block, so lookup and cast
            // failures reach the caller.
            MaxMemory = 0;
            MinMemory = 0;
            StartupMemory = 0;
            DynamicMemoryEnabled = false;
            TargetMemoryBuffer = 0;
            MemoryWeight = 0;
            AllocationUnits = "";

                using (ManagementObject settings = WmiUtilities.GetSnapShot(SnapshotName, scope))
                {
                    // Only the first related memory setting is read. A snapshot with none leaves
                    // the zero and empty defaults.
                    foreach (ManagementObject memorySettings in settings.GetRelated("Msvm_MemorySettingData"))
                    {
                        MaxMemory = (ulong)memorySettings["Limit"];
                        MinMemory = (ulong)memorySettings["Reservation"];
                        StartupMemory = (ulong)memorySettings["VirtualQuantity"];
                        DynamicMemoryEnabled = (bool)memorySettings["DynamicMemoryEnabled"];
                        TargetMemoryBuffer = (uint)memorySettings["TargetMemoryBuffer"];
                        MemoryWeight = (uint)memorySettings["Weight"];
                        AllocationUnits = (string)memorySettings["AllocationUnits"];
                        break;
                    }
                }
            }


        public static void GetSnapshotNetworkAdapter(
           string SnapShotName, ManagementScope scope, out string Adapter)
        {
            // Snapshot counterpart of GetAdapterInformation. The port setting data is related
            // directly to the snapshot object, the last entry enumerated sets Adapter, and none
            // leaves it empty.
            Adapter = string.Empty;


                 ManagementObject VMSnapShot = WmiUtilities.GetSnapShot(SnapShotName, scope);
                    ManagementObjectCollection eths = VMSnapShot.GetRelated("Msvm_SyntheticEthernetPortSettingData");

                foreach (ManagementObject eth in eths)
                {
                    string address = (string)eth["Address"];
                    bool staticMac = (bool)eth["StaticMacAddress"];
                    if (staticMac)
                    {
                        Adapter = "Network Adapter: [Static MAC:" + address + "]";
                    }
                    else
                    {
                        Adapter = "Network Adapter: [Dynamic MAC:" + address + "]";
                    }

                }
               
                // Exceptions are not caught here, so the snapshot object is disposed only when the
                // loop finishes normally.
                VMSnapShot.Dispose();



        }

        public static ManagementObject GetSnapNetwork(string GUID, ManagementScope scope)
        {
            // Queries Msvm_VirtualEthernetSwitch by InstanceID. The value goes inside a
            // double-quoted WQL literal, and EscapeWqlValue escapes double quotes for that.
            string queryText = String.Format(CultureInfo.InvariantCulture,
                "SELECT * FROM Msvm_VirtualEthernetSwitch " +
                " WHERE InstanceID =\"{0}\"", EscapeWqlValue(GUID));

            SelectQuery query = new SelectQuery(queryText);

            using (ManagementObjectSearcher searcher =
                new ManagementObjectSearcher(scope, query))
            {
                using (ManagementObjectCollection virtualSystems = searcher.Get())
                {
                    // No match throws ManagementException. When several objects match, the first
                    // one from WmiUtilities.GetFirstObjectFromCollection is returned, while the
                    // searcher and collection are disposed as the blocks end.
                    if (virtualSystems.Count == 0)
                    {
                        throw new ManagementException(String.Format(
                            CultureInfo.CurrentCulture,
                            "No {0} could be found with name \"{1}\"",
                            "Msvm_ComputerSystem", GUID));
                    }
                    // We're going to return the first object that we find with the given GUID
                    ManagementObject virtualSwitch = WmiUtilities.GetFirstObjectFromCollection(virtualSystems);
                    return virtualSwitch;
                 }
            }
         }

        public static void GetSnapShotNetworkAdvancedFeaturesV(string SnapShotName, ManagementScope scope,
         out string MacSpoofing, out string dhcpguard, out string Routerguard, out string Monitoring,
         out string NICTeaming)
        {
            // Reads port security flags for a snapshot, starting from the switch found through the
            // snapshot's SystemName value. Each flag becomes Enabled or Disabled. Nothing is
            // caught, and GetSnapNetwork throws when no switch has that InstanceID.
            MacSpoofing = String.Empty;
            dhcpguard = String.Empty;
            NICTeaming = String.Empty;
            Monitoring = String.Empty;
            Routerguard = String.Empty;    
            
            
                // It currently has the GUID in the SystemName Property;
                ManagementObject VMSnapShot = WmiUtilities.GetSnapShot(SnapShotName, scope);
                // SystemName from the snapshot object is used as the switch InstanceID for the
                // lookup that follows.
                string GUID = (string)VMSnapShot["SystemName"];
                ManagementObject VirtualSwitch = GetSnapNetwork(GUID, scope);
                // Get switch properites
                string switchname = (string)VirtualSwitch["ElementName"];
                // The outer loop walks the Msvm_SwitchPort objects related to the snapshot, and
                // the inner loop walks their relationship objects of that class. Only objects
                // whose ElementName equals the security settings name, compared
                // case-insensitively, are read.
                foreach (ManagementObject portallocation in VMSnapShot.GetRelated("Msvm_SwitchPort"))
                {
                     foreach (ManagementObject portallocsetting in portallocation.GetRelationships("Msvm_SwitchPort"))
                    {
                          string setName;
                          setName = (string)portallocsetting["ElementName"];
                         if (string.Equals(setName, "Ethernet Switch Port Security Settings",
                          StringComparison.InvariantCultureIgnoreCase))
                        {
                            // this is the macaddress spoofing option
                            bool macspoofing = (bool)portallocsetting["AllowMacSpoofing"];
                            if (macspoofing) { MacSpoofing = "Enabled"; }
                            else MacSpoofing = "Disabled";
                            //this is the dhcp guard option
                            bool dhcpguards = (bool)portallocsetting["EnableDhcpGuard"];
                            if (dhcpguards) { dhcpguard = "Enabled"; }
                            else dhcpguard = "Disabled";
                            //port which packets are sent to for each Mirroring VSwitch port
                            byte port = (byte)portallocsetting["MonitorMode"];
                            // MonitorMode 0, 1 and 2 map to None, Destination and Source. Any
                            // other value leaves Monitoring unchanged, which stays empty unless an
                            // earlier object set it.
                            if (port == 0) Monitoring = "None"; else if (port == 1) Monitoring = "Destination"; else if (port == 2) Monitoring = "Source";
                            bool rguardprot = (bool)portallocsetting["EnableRouterGuard"];
                            if (rguardprot) { Routerguard = "Enabled"; }
                            else Routerguard = "Disabled";
                            bool niccTeaming = (bool)portallocsetting["AllowTeaming"];
                            if (niccTeaming) { NICTeaming = "Enabled"; }
                            else NICTeaming = "Disabled";
                         }
                      
                     }
                    
                }

                VMSnapShot.Dispose();
                

        }

        public static void GetSnapShotNetworkAdvancedFeatures(string SnapShotName, ManagementScope scope,
         out string MacSpoofing, out string dhcpguard, out string Routerguard, out string Monitoring,
         out string NICTeaming)
        {
            // Walks the snapshot's Msvm_EthernetPortAllocationSettingData objects and, for each,
            // its related Msvm_FeatureSettingData. It reads only features named Ethernet Switch
            // Port Security Settings, compared case-insensitively.
            MacSpoofing = String.Empty;
            dhcpguard = String.Empty;
            NICTeaming = String.Empty;
            Monitoring = String.Empty;
            Routerguard = String.Empty;

              ManagementObject VMSnapShot = WmiUtilities.GetSnapShot(SnapShotName, scope);
              // Every matching feature overwrites all five outputs, so with several adapters the
              // last one enumerated is reported. With none, everything stays empty.
              foreach (ManagementObject portallocation in VMSnapShot.GetRelated("Msvm_EthernetPortAllocationSettingData"))
                {
                   // Get the feature properties that are related to the port allocation
                   //We should get "Ethernet Switch Port Security Settings"
                    foreach (ManagementObject portallocsetting in portallocation.GetRelated("Msvm_FeatureSettingData"))
                    {
                        string setName;
                        setName = (string)portallocsetting["ElementName"];
                        //Filter the security settings
                    if (string.Equals(setName, "Ethernet Switch Port Security Settings",
                         StringComparison.InvariantCultureIgnoreCase))
                        {
                            // this is the macaddress spoofing option
                            bool macspoofing = (bool)portallocsetting["AllowMacSpoofing"];
                            if (macspoofing) { MacSpoofing = "Enabled"; }
                            else MacSpoofing = "Disabled";
                            //this is the dhcp guard option
                            bool dhcpguards = (bool)portallocsetting["EnableDhcpGuard"];
                            // Each flag is unboxed with a direct cast, so a property that is null
                            // or of another type throws to the caller, as nothing here is caught.
                            if (dhcpguards) { dhcpguard = "Enabled"; }
                            else dhcpguard = "Disabled";
                            //port which packets are sent to for each Mirroring VSwitch port
                            byte port = (byte)portallocsetting["MonitorMode"];
                            if (port == 0) Monitoring = "None"; else if (port == 1) Monitoring = "Destination"; else if (port == 2) Monitoring = "Source";
                            bool rguardprot = (bool)portallocsetting["EnableRouterGuard"];
                            if (rguardprot) { Routerguard = "Enabled"; }
                            else Routerguard = "Disabled";
                            bool niccTeaming = (bool)portallocsetting["AllowTeaming"];
                            if (niccTeaming) { NICTeaming = "Enabled"; }
                            else NICTeaming = "Disabled";
                        }
                     
                    }
                }
                VMSnapShot.Dispose();

        }


        public static void GetSnapVirtualSwitch(string vmName, ManagementScope scope, ManagementScope scope1, out string SwitchName, out string ConnectionType)
        {
        
            // Looks up the snapshot in scope1. For each related synthetic port setting, it opens
            // the object at the first HostResource path and takes its ElementName as the switch
            // name. The last setting enumerated wins, and ConnectionType stays empty.
            SwitchName = string.Empty;
            ConnectionType = "";
            string vSwitch = string.Empty;
            string[] connections;
            string GUID;
              
                    ManagementObject VMSnapShot = WmiUtilities.GetSnapShot(vmName, scope1);                 
                    GUID = (string)VMSnapShot["InstanceID"];
                         ManagementObjectCollection eths = VMSnapShot.GetRelated("Msvm_SyntheticEthernetPortSettingData");
                         foreach (ManagementObject eth in eths)
                         {
                             connections = (string[])eth["Connection"];
                             // A setting without HostResource makes this cast and index throw.
                             // Reading ElementName binds the object to its path, and the using
                             // block releases it right afterwards.
                             using (ManagementObject virtualSwitch = new ManagementObject(((string[])eth["HostResource"])[0]))
                             {
                                 SwitchName = (string)virtualSwitch["ElementName"];
                             }
                             foreach (ManagementObject portAlloc in eth.GetRelated("Msvm_SyntheticEthernetPortSettingData"))
                             {
                                 
                             }
                         }

        }

      
        public static void GetSnapshotProcessInfo(string[] snapNames, ManagementScope scope,
         out string strUpTime,
         out string strCreationTime, out string strHeartbeat, out string strMemoryUsage,
         out string strMemoryAvailable, out string strGuestOperatingSystem, out int AvailableMemoryBuffer,
         out ushort NumberOfProcessors, out ushort ProcessorLoad,
         out string Notes)
        {
            // Snapshot version of GetSummaryInformation. The same service method is invoked with
            // snapshot objects as SettingData, but only CreationTime, Notes and NumberOfProcessors
            // produce output.
            strUpTime = string.Empty;
         
            strCreationTime = string.Empty;
            strHeartbeat = string.Empty;
            strMemoryUsage = string.Empty;
            strMemoryAvailable = string.Empty;
            strGuestOperatingSystem = string.Empty;
            AvailableMemoryBuffer = 0;
            NumberOfProcessors = 0;
            ProcessorLoad = 0;     
            Notes = string.Empty;
                // There is no try block, so lookup and invocation failures reach the caller. A
                // non-zero ReturnValue leaves every output at its default without any log entry.
                using (ManagementObject virtualMachineManagementService = WmiUtilities.GetVirtualMachineManagementService(scope))
              {
                   using (ManagementBaseObject inParams = virtualMachineManagementService.GetMethodParameters("GetSummaryInformation")) 
              {
                  ManagementObject[] virtualSystemSettings = new ManagementObject[snapNames.Length];

                        for (int index = 0; index < snapNames.Length; index++)
                        {
                            // Each entry is the snapshot object returned by GetSnapShotSetting, in
                            // the order of snapNames.
                            virtualSystemSettings[index] = GetSnapShotSetting(snapNames[index], scope);
                        }

                        uint[] informationRequested = new uint[] 
                                {
                                    (uint)InformationType.Name,
                                    0,
                                    (uint)InformationType.CreationTime,
                                    (uint)InformationType.Notes,
                                    (uint)InformationType.NumberOfProcessors,
                                    (uint)InformationType.MemoryUsage, 
                                    (uint)InformationType.MemoryAvailable, 
                                    (uint)InformationType.Uptime,
                                    (uint)InformationType.ScaleFactor,
                                    (uint)InformationType.GuestOperatingSystem,
                                    (uint)InformationType.AvailableMemoryBuffer,
                                    (uint)InformationType.VM_name,
                                    (uint)InformationType.ParentPartitionName,
                                    (uint)InformationType.ActiveMounts,
                                    (uint)InformationType.Heartbeat
                                };

                 inParams["SettingData"] = virtualSystemSettings;
                        inParams["RequestedInformation"] = informationRequested;
                        using (ManagementBaseObject outParams = virtualMachineManagementService.InvokeMethod(
                            "GetSummaryInformation",
                            inParams,
                            null))
               {
                if ((uint)outParams["ReturnValue"] == 0)
                            {
                    ManagementBaseObject[] summaryInfo = (ManagementBaseObject[])outParams["SummaryInformation"];
                    foreach (ManagementBaseObject si in summaryInfo)
                                {
                        // Validate that the "Name" property exists
                        if (si["Name"] == null || si["Name"].ToString().Length == 0) { continue; }
                        // Entries whose Name is null or empty are skipped. Each remaining entry
                        // overwrites the outputs, so the last named entry decides.
                        foreach (InformationType type in informationRequested)
                                    {
                                        switch (type)
                                        {
                                        
                                            case InformationType.Name:
                                                break;
                                            case InformationType.CreationTime:
                                              strCreationTime =  si["CreationTime"].ToString();
                                               break;
                                            case InformationType.Notes:
                                                Notes = si["Notes"].ToString();
                                                break;
                                            case InformationType.ScaleFactor:
                                                break;
                                            case InformationType.ActiveMounts:
                                                break;
                                            case InformationType.Heartbeat:
                                                break;
                                            case InformationType.NumberOfProcessors:
                                                // Cast without a null check, so a missing
                                                // NumberOfProcessors throws to the caller.
                                                NumberOfProcessors = (ushort)si["NumberOfProcessors"];
                                                break;
                                            case InformationType.ParentPartition:
                                                break;
                                            case InformationType.ProcessorLoad:
                                                break;
                                            case InformationType.MemoryUsage:
                                                break;
                                            case InformationType.GuestOperatingSystem:
                                                break;
                                            case InformationType.MemoryAvailable:
                                                break;
                                            case InformationType.AvailableMemoryBuffer:
                                                break;
                                            case InformationType.ParentPartitionName:
                                                break;
                                            case InformationType.VM_name:
                                                break;
                                            case InformationType.Uptime:
                                                break;
                                            case InformationType.Version:
                                                break;
                                            case InformationType.VirtualOperatingSystemMaximumVersion:
                                                break;
                                            case InformationType.VirtualOperatingSystemVersion:
                                                break;
                                            case InformationType.VirtualOperatingSystemMinimumVersion:
                                                break;
                                            case InformationType.Snapshots:
                                                break;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
        public static ManagementObject GetSnapShotSetting(string SnapName, ManagementScope scope)
        {
            // Returns the object from WmiUtilities.GetSnapShot unchanged. GetSnapshotProcessInfo
            // passes it as setting data.
            ManagementObject snapshot =  WmiUtilities.GetSnapShot(SnapName, scope);
            return snapshot;

        }

        public static void GetSnapShotProcessorInformation(
            string snapShotName,
            ManagementScope scope,
            out ulong Limit,
            out ulong Reservation,
            out uint Weight)
        {
            // Reads the first processor setting of the snapshot, with no try block. Limit and
            // Reservation use the same integer division by 1000 as GetProcessorInformation; for
            // example, 100000 becomes 100 and 999 becomes 0.
            Limit = 0;
            Reservation = 0;
            Weight = 0;

                using (ManagementObject settings = WmiUtilities.GetSnapShot(snapShotName, scope))
                {
                    foreach (ManagementObject processorSettings in settings.GetRelated("Msvm_ProcessorSettingData"))
                    {
                        Limit = (ulong)(processorSettings["Limit"]) / 1000;
                        Reservation = (ulong)processorSettings["Reservation"] / 1000;
                        Weight = (uint)processorSettings["Weight"];
                        break;
                    }
               }
        }


        public static void GetSnapShotIntegration(
            string snapName,
            ManagementScope scope,
            out string OSshutdown,
            out string TimeSynchronization,
            out string DataExchange,
            out string Heartbeat,
            out string Backup)
        {
            // Reports five integration components of a snapshot as Enabled or Disabled. An
            // EnabledState of 2 gives Enabled and any other value gives Disabled. A component with
            // no related object leaves its output empty, so empty means not found rather than off.
            OSshutdown = string.Empty;
            TimeSynchronization = string.Empty;
            Backup = string.Empty;
            Heartbeat = string.Empty;
            DataExchange = string.Empty;

                ManagementObject ComputerSystem = WmiUtilities.GetSnapShot(snapName, scope);
            

                    // Each component class is fetched with its own GetRelated call. If several
                    // objects are related, the last one enumerated decides that output.
                    ManagementObjectCollection shutdownSettings = ComputerSystem.GetRelated("Msvm_ShutdownComponentSettingData");                   
                ushort ShutdownState;
                foreach (ManagementObject oBaseObject in shutdownSettings)
                {
                            // Check if the integration service is enabled 
                            ShutdownState = (ushort)oBaseObject["EnabledState"];
                            if (ShutdownState == 2)
                            {
                                OSshutdown = "Enabled";
                            }
                            else { OSshutdown = "Disabled"; }
                }
                // Get a list of integration serrvice for the specified vm
                ManagementObjectCollection timeSyncSettings = ComputerSystem.GetRelated("Msvm_TimeSyncComponentSettingData");
                // Get the properties of the Settings
                ushort TimeSyncState;
                foreach (ManagementObject oBaseObject in timeSyncSettings)
                {
                        // Check if the integration service is enabled
                        TimeSyncState = (ushort)oBaseObject["EnabledState"];
                        // A missing or differently typed EnabledState throws on the unboxing cast.
                        // Nothing is caught, so outputs for the remaining components stay empty in
                        // the caller's variables.
                        if (TimeSyncState == 2)
                        {
                            TimeSynchronization = "Enabled";
                        }
                        else
                        {
                            TimeSynchronization = "Disabled";
                        }
                    }

                //Heartbeat
                // Get a list of integration serrvice for the specified vm
                ManagementObjectCollection heartbeatSettings = ComputerSystem.GetRelated("Msvm_HeartbeatComponentSettingData");
                // Get the properties of the Settings
                foreach (ManagementObject oBaseObject in heartbeatSettings)
                {
                    // Check if the integration service is enabled 
                        ushort HeartbeatState = (ushort)oBaseObject["EnabledState"];
                        if (HeartbeatState == 2)
                        {
                            Heartbeat = "Enabled";
                        }
                        else
                        {
                            Heartbeat = "Disabled";
                        }
                
                    }
                //KVPExchange
                // Get a list of integration serrvice for the specified vm
                ManagementObjectCollection kvpExchangeSettings = ComputerSystem.GetRelated("Msvm_KvpExchangeComponentSettingData ");
                // Get the properties of the Settings
                foreach (ManagementObject oBaseObject in kvpExchangeSettings)
                {
                    // Check if the integration service is enabled 
                        ushort DataExchangeState = (ushort)oBaseObject["EnabledState"];
                        if (DataExchangeState == 2)
                        {
                            DataExchange = "Enabled";
                        }
                        else
                        {
                            DataExchange = "Disabled";
                        }
                    }
                //VSSbackup
                // Get a list of integration serrvice for the specified vm
                ManagementObjectCollection vssSettings = ComputerSystem.GetRelated("Msvm_VssComponentSettingData");
                // Get the properties of the Settings
                foreach (ManagementObject oBaseObject in vssSettings)
                {
                    // Check if the integration service is enabled 
                        ushort BackupState = (ushort)oBaseObject["EnabledState"];
                        if (BackupState == 2)
                        {
                            Backup = "Enabled";
                        }
                        else
                        {
                            Backup = "Disabled";
                        }
                    }
                // The snapshot object is disposed only on the normal path, since there is no try
                // block.
                ComputerSystem.Dispose();

        }

        public static ManagementObject GetSnapManagement(string GUID, ManagementScope scope)
        {
            // Queries the global setting data whose SystemName equals the given value, inside a
            // double-quoted literal escaped by EscapeWqlValue.
            string queryText = String.Format(CultureInfo.InvariantCulture,
                "SELECT * FROM Msvm_VirtualSystemGlobalSettingData WHERE SystemName=\"{0}\"", EscapeWqlValue(GUID));

            SelectQuery query = new SelectQuery(queryText);

            using (ManagementObjectSearcher searcher =
                new ManagementObjectSearcher(scope, query))
            {
                using (ManagementObjectCollection virtualSystems = searcher.Get())
                {
                    // No match throws ManagementException. Otherwise the first object is returned,
                    // and the searcher and collection are disposed.
                    if (virtualSystems.Count == 0)
                    {
                        throw new ManagementException(String.Format(
                            CultureInfo.CurrentCulture,
                            "No {0} could be found with name \"{1}\"",
                            "Msvm_VirtualSystemGlobalSettingData", GUID));
                    }

                    // We're going to return the first object that we find with the given GUID
                    ManagementObject virtualSwitch = WmiUtilities.GetFirstObjectFromCollection(virtualSystems);
                    return virtualSwitch;
                }
            }
        }

        public static void GetSnapshotManagementActions(
            string SnapShotName,
            ManagementScope scope,
            out string strStartupAction,
            out TimeSpan strStartupDelay,
            out string strShutdownAction,
            out string SnapshotDataRoot,
            out string SmartPageFile,
            out string SystemType)
        {
            // Same decoding as GetManagementActions, with the same clamp of action codes at 5 and
            // the same system-type descriptions, but every property is read directly from the
            // snapshot object.
            strStartupAction = string.Empty;
            strShutdownAction = string.Empty;
            SnapshotDataRoot = string.Empty;
            SmartPageFile = string.Empty;
            SystemType = string.Empty;
            strStartupDelay = TimeSpan.Parse("00000000000000:000000:000");

            try
            {
                // An exception anywhere below is logged, and the outputs stay as far as they were
                // filled. The snapshot object is disposed only when no exception occurs.
                ManagementObject VMSnapShot = WmiUtilities.GetSnapShot(SnapShotName, scope);
                            ushort startupAction = (ushort)VMSnapShot["AutomaticStartupAction"];
                            if (startupAction >= 5)
                            {
                                startupAction = 5;
                            }
                            switch (startupAction)
                            {
                                case 2:
                                    strStartupAction = "Nothing";
                                    break;
                                case 3:
                                    strStartupAction = "Restart if previously active.";
                                    break;
                                case 4:
                                    strStartupAction = "Always start.";
                                    break;
                                case 5:
                                    strStartupAction = "Reserved.";
                                    break;
                            }

                            var shutdownAction = (ushort)VMSnapShot["AutomaticShutdownAction"];
                            if (shutdownAction >= 5)
                            {
                                shutdownAction = 5;
                            }

                            switch (shutdownAction)
                            {
                                case 2:
                                    strShutdownAction = "Turn off.";
                                    break;
                                case 3:
                                    strShutdownAction = "Save state.";
                                    break;
                                case 4:
                                    strShutdownAction = "Shutdown.";
                                    break;
                                case 5:
                                    strShutdownAction = "Reserved.";
                                    break;
                            }

                            string startupActionDelay = (string)VMSnapShot["AutomaticStartupActionDelay"];
                            // The DMTF interval text is converted as in GetManagementActions; for
                            // example, 00000000000030.000000:000 gives 30 seconds.
                            strStartupDelay = ManagementDateTimeConverter.ToTimeSpan(startupActionDelay);

                            switch (((string)VMSnapShot["VirtualSystemType"]))
                            {
                                case "Microsoft:Hyper-V:System:Realized": SystemType = "A realized virtual machine."; break;
                                case "Microsoft:Hyper-V:System:Planned": SystemType = "A planned virtual machine."; break;
                                case "Microsoft:Hyper-V:Snapshot:Realized": SystemType = "A snapshot of a realized virtual machine."; break;
                                case "Microsoft:Hyper-V:Snapshot:Recovery": SystemType = "A snapshot of a recovery virtual machine."; break;
                                case "Microsoft:Hyper-V:Snapshot:Planned": SystemType = "A snapshot of a planned virtual machine."; break;
                                case "Microsoft:Hyper-V:Snapshot:Missing": SystemType = "A missing snapshot."; break;
                                case "Microsoft:Hyper-V:Snapshot:Replica:Standard": SystemType = "A time-based replication point snapshot."; break;
                                case "Microsoft:Hyper-V:Snapshot:Replica:ApplicationConsistent": SystemType = "A VSS replication point snapshot."; break;
                                case "Microsoft:Hyper-V:Snapshot:Replica:PlannedFailover": SystemType = "A planned replication snapshot."; break;
                                case "Microsoft:Hyper-V:Replica": SystemType = "Microsoft:Hyper-V:Replica"; break;
                            }

                            SnapshotDataRoot = (string)VMSnapShot["SnapshotDataRoot"];
                            SmartPageFile = (string)VMSnapShot["SwapFileDataRoot"];
                            string VMsuspend = (string)VMSnapShot["SuspendDataRoot"];
                            string recoveryFileLocation = (string)VMSnapShot["RecoveryFile"];
                            string logDataRoot = (string)VMSnapShot["LogDataRoot"];
                            string configurationFileLocation = (string)VMSnapShot["ConfigurationFile"];
                            string configDataRoot = (string)VMSnapShot["ConfigurationDataRoot"];
                            string additionalRecoveryInformation = (string)VMSnapShot["AdditionalRecoveryInformation"];
                            ushort[] bootorder = VMSnapShot["BootOrder"] as ushort[];

                           VMSnapShot.Dispose();


    }
            catch (Exception err)
            {
                mGlob.WriteToLog(0, err.Message, "GetSnapshotManagementActions", "VMSummaryInformation");
            }
        }

        public static void GetSnapshotManagementActionsForV(
            string SnapShotName,
            ManagementScope scope,
            out string strStartupAction,
            out TimeSpan strStartupDelay,
            out string strShutdownAction,
            out string SnapshotDataRoot,
            out string SmartPageFile,
            out string SystemType)
        {
        // Follows the snapshot's SystemName to its Msvm_VirtualSystemGlobalSettingData and decodes
        // it with the zero-based codes of GetManagementActionsForV. SmartPageFile and SystemType
        // come back empty.
        strStartupAction = string.Empty;
        strShutdownAction = string.Empty;
        SnapshotDataRoot = string.Empty;
        SmartPageFile = string.Empty;
        SystemType = string.Empty;
        strStartupDelay = TimeSpan.Parse("00000000000000:000000:000"); 
            string VirtualMachineGUID = string.Empty;
            try
            {
                ManagementObject VMSnapShot = WmiUtilities.GetSnapShot(SnapShotName, scope);
                // SystemName becomes the key for the global setting data query in
                // GetSnapManagement.
                VirtualMachineGUID = (string)VMSnapShot["SystemName"];

                // GetSnapManagement throws when nothing matches, and the catch below logs it,
                // leaving empty outputs and the initial delay.
                ManagementObject ManObj = GetSnapManagement(VirtualMachineGUID, scope);
                
                switch ((ushort)ManObj["AutomaticStartupAction"])
                {
                    case 0:
                        strStartupAction = "Nothing";
                        break;
                    case 1:
                        strStartupAction = "Restart if previously active.";
                        break;
                    case 2:
                        strStartupAction = "Always start.";
                        break;
                }

                switch ((ushort)ManObj["AutomaticShutdownAction"])
                {
                    case 0:
                        strShutdownAction = "Turn off.";
                        break;
                    case 1:
                        strShutdownAction = "Save state.";
                        break;
                    case 2:
                        strShutdownAction = "Shutdown.";
                        break;
                }

                string startupActionDelay = (string)ManObj["AutomaticStartupActionDelay"];
                strStartupDelay = ManagementDateTimeConverter.ToTimeSpan(startupActionDelay);
                SnapshotDataRoot = (string)ManObj["SnapshotDataRoot"];
            }
            catch (Exception err)
            {
                mGlob.WriteToLog(0, err.Message, "GetSnapshotManagementActionsForV", "VMSummaryInformation");
            }
        }

        public static void GetAdapterFeatureSettings(
          string virtualMachineName, ManagementScope scope,
          out string MACSpoofing, out string DHCPGuard, out string RouterGuard, out string MirroringMode,
         out string NICTeaming)
        {
            // For each Ethernet port of the VM, reads the related
            // Msvm_EthernetSwitchPortSecuritySettingData. Its four flags become Enabled or
            // Disabled, and MonitorMode 0, 1 and 2 become None, Destination and Source.
            MACSpoofing = string.Empty;
            DHCPGuard = string.Empty;
            RouterGuard = string.Empty;
            MirroringMode = string.Empty;
            NICTeaming = string.Empty;

            // Nothing is caught. The VM, the port collection and each security collection are
            // disposed by their using blocks even when a cast throws.
            using (ManagementObject virtualMachine = WmiUtilities.GetVirtualMachine(virtualMachineName, scope))
            {
                using (ManagementObjectCollection ports = HyperV.Networking.NetworkingUtilities.GetEthernetPorts(virtualMachine, scope))
                {
                    foreach (ManagementObject port in ports)
                    {
                        ManagementObjectCollection securitySettings = port.GetRelated(
                            "Msvm_EthernetSwitchPortSecuritySettingData");

                        using (securitySettings)
                        {
                            // Every settings object overwrites the outputs, so with several ports
                            // the last one enumerated is reported. No ports leaves everything
                            // empty.
                            foreach (ManagementObject settings in securitySettings)
                            {                          
                                if ((bool)settings["AllowMacSpoofing"])
                                {
                                    MACSpoofing = "Enabled";
                                }
                                else
                                {
                                    MACSpoofing = "Disabled";
                                }

                                if ((bool)settings["EnableDhcpGuard"])
                                {
                                    DHCPGuard = "Enabled";
                                }
                                else
                                {
                                    DHCPGuard = "Disabled";
                                }

                                if ((bool)settings["EnableRouterGuard"])
                                {
                                    RouterGuard = "Enabled";
                                }
                                else
                                {
                                    RouterGuard = "Disabled";
                                }

                                if ((bool)settings["AllowTeaming"])
                                {
                                    NICTeaming = "Enabled";
                                }
                                else
                                {
                                    NICTeaming = "Disabled";
                                }

                                // MonitorMode is unboxed as a byte. Values other than 0, 1 and 2
                                // leave MirroringMode at its previous value.
                                switch ((byte)settings["MonitorMode"])
                                {
                                    case 0:
                                        MirroringMode = "None";
                                        break;
                                    case 1:
                                        MirroringMode = "Destination";
                                        break;
                                    case 2:
                                        MirroringMode = "Source";
                                        break;
                                }
                            }
                        }
                    }
                }
            }
        }

        public static void GetAdapterFeatureSettingsForV(
          string virtualMachineName, ManagementScope scope,
          out string MACSpoofing, out string DHCPGuard, out string RouterGuard,
         out string MirroringMode, out string NICTeaming)
        {
            // Finds the switch-port path of the VM's adapter through GetVirtualSwitchForVM, then
            // scans every Msvm_SwitchPort for the instance with that exact path.
            MACSpoofing = string.Empty;
            DHCPGuard = string.Empty;
            RouterGuard = string.Empty;
            MirroringMode = string.Empty;
            NICTeaming = string.Empty;

            string VirtualSwitchPath;

            GetVirtualSwitchForVM(virtualMachineName, scope, out VirtualSwitchPath);


            ManagementClass wmiClass = new System.Management.ManagementClass("Msvm_SwitchPort");
            wmiClass.Scope = scope;

            ManagementObjectCollection managementObjectCollection = wmiClass.GetInstances();
            string HostName;
            string ElementName ;

            foreach (ManagementObject ManObj in wmiClass.GetInstances())
            {
                 HostName = ((string)ManObj["SystemName"]);

                 ElementName  = ((string)ManObj["ElementName"]);

                // Path text is compared exactly. If no port matches, including when the path came
                // back empty, all outputs stay empty.
                if (VirtualSwitchPath == ManObj.Path.ToString())
                {
                    // Only AllowMacSpoofing is read from the matched port. GetPropertyValue with a
                    // direct cast throws if the property is null or of another type.
                    bool macspoofing = (bool)ManObj.GetPropertyValue("AllowMacSpoofing");

                    if (macspoofing)
                    {
                        MACSpoofing = "Enabled";
                    }

                    else
                    {
                        MACSpoofing = "Disabled";
                    }

                    // In this variant the other four features are reported as the fixed text Not
                    // Applicable whenever a port matches.
                    DHCPGuard = "Not Applicable";

                    RouterGuard = "Not Applicable";

                    NICTeaming = "Not Applicable";

                    MirroringMode = "Not Applicable";
                }
            }
        }

        public static void  GetVirtualSwitchForVM(
       string vmName, ManagementScope scope, out string  SwitchPath)
        {
            // Same search as GetVirtualSwitchForV, but it returns the WMI path of the matched
            // switch port instead of the switch name and builds no status text.
            SwitchPath = string.Empty;
            string vSwitch = string.Empty;
            try
            {
                ManagementClass wmiClass1 = new System.Management.ManagementClass("Msvm_VirtualSwitch");
                wmiClass1.Scope = scope;

                // The VM, its adapters and each switch are looked up again for every switch
                // enumerated. Failures are logged and leave SwitchPath as found so far.
                foreach (ManagementObject ManObj in wmiClass1.GetInstances())
                {
                    vSwitch = (string)ManObj["ElementName"];
                    ManagementObject vm = WmiUtilities.GetVirtualMachine(vmName, scope);
                    ManagementObjectCollection adapters = vm.GetRelated("Msvm_SyntheticEthernetPort");
                    foreach (ManagementObject adapter in adapters)
                    {
                        ManagementObjectCollection eths = adapter.GetRelated("Msvm_SyntheticEthernetPortSettingData");
                        foreach (ManagementObject eth in eths)
                        {
                            string[] connection = (string[])eth["Connection"];
                            foreach (string id in connection)
                            {
                                ManagementObject virtualSwitch = HyperV.Networking.NetworkingUtilities.FindVirtualSwitch(vSwitch, scope);


                                ManagementObjectCollection switchPorts = virtualSwitch.GetRelated("Msvm_SwitchPort");

                                using (switchPorts)
                                {
                                    foreach (ManagementObject port in switchPorts)
                                    {
                                        using (port)
                                        {
                                            // There is no break, so when connections match ports
                                            // on several switches, the last matching port found
                                            // across all switches wins.
                                            if (id == port.Path.ToString())
                                                SwitchPath = port.Path.ToString();
                                        }
                                    }
                                }
                            }
                            vm.Dispose();

                        }
                    }

                }
            }


            catch (Exception err)
            {
                mGlob.WriteToLog(0, err.Message, "GetVirtualSwitchForVM", "VMSummaryInformation");
            }
        }

       }
    }
