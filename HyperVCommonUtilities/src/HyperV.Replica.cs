/*
 * Reads a VM's Hyper-V replication relationships over WMI. GetReplicationRelationship picks one by
 * the number that ends its InstanceID, and PrintReplicationRelationshipObject turns its health,
 * state, type and DMTF time properties into display strings.
 */
using System;
using System.Globalization;
using System.Management;

namespace HyperV.Replica
{
    public static class ReplicaUtilities
    {
        /// <summary>
        /// Returns the VM's Msvm_ReplicationRelationship of the given type (0 primary, 1 extended),
        /// whose InstanceID ends with that number, or null.
        /// </summary>
        public static ManagementObject GetReplicationRelationship(ManagementObject virtualMachine, ushort relationshipType)
        {
            // Example: type 1 gives the suffix \1, so an InstanceID ending in \1 matches and one
            // ending in \0 does not; the test is ordinal, and the first match is returned.
            string suffix = "\\" + relationshipType.ToString(CultureInfo.InvariantCulture);
            foreach (ManagementObject relationship in virtualMachine.GetRelated("Msvm_ReplicationRelationship"))
            {
                if (((string)relationship["InstanceID"]).EndsWith(suffix, StringComparison.Ordinal))
                {
                    return relationship;
                }
            }
            return null;
        }

        public static void PrintReplicationRelationshipObject(ManagementObject relationship,
            out string health, out string state, out string stateChangeTime,
            out string lastReplicationTime, out string lastApplyTime, out string replicationType)
        {
            health = Convert.ToString(relationship["ReplicationHealth"], CultureInfo.CurrentCulture);
            state = Convert.ToString(relationship["ReplicationState"], CultureInfo.CurrentCulture);
            stateChangeTime = ToTimeText(relationship["TimeOfLastStateChange"]);
            lastReplicationTime = ToTimeText(relationship["LastReplicationTime"]);
            lastApplyTime = ToTimeText(relationship["LastApplyTime"]);
            replicationType = Convert.ToString(relationship["LastReplicationType"], CultureInfo.CurrentCulture);
        }

        private static string ToTimeText(object dmtfTime)
        {
            // A null property yields an empty string; otherwise the DMTF datetime text is
            // converted to a DateTime and formatted in the current culture.
            return dmtfTime == null ? string.Empty : ManagementDateTimeConverter.ToDateTime((string)dmtfTime).ToString(CultureInfo.CurrentCulture);
        }
    }
}
