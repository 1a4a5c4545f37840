/*
 * Reads the properties of Windows disk partitions through WMI and exposes each one as a typed
 * value with Description and Category metadata. The static GetPartitions methods run WMI queries
 * to collect partition IDs. They pass each ID to the constructor, which runs its own query and
 * keeps the matching Win32_DiskPartition instance in mobj. Each WMI-backed property reads one
 * value from mobj when it is accessed, not when the object is built. A NullReferenceException from
 * a null mobj or a null value is caught, and the property returns a fallback such as 0, false,
 * null or an Unknown member.
 */
using System;
using System.Collections.Generic;
using System.Management;

namespace DiskLib
{
    public class PartitionInfo
    {
        /// <summary>
        /// Kept apart from mobj so that DeviceID and PartitionID still return the requested ID when
        /// the constructor finds no matching WMI instance.
        /// </summary>
        private string partitionID;
        /// <summary>
        /// Holds the matching Win32_DiskPartition instance, or null if none matched in the
        /// constructor; every WMI-backed getter reads from it and relies on the resulting
        /// NullReferenceException to fall back.
        /// </summary>
        private ManagementObject mobj;

        /// <summary>
        /// Lists the partitions of the disk whose Win32_DiskDrive DeviceID equals diskID exactly,
        /// using ordinal, case-sensitive string comparison. Partitions are found through the WMI
        /// association from GetRelated, and each is rebuilt through the constructor, which runs its
        /// own full partition query. A disk with three partitions therefore costs one drive query,
        /// one association lookup and three partition queries. An unknown or null diskID gives an
        /// empty array, not null.
        /// </summary>
        public static PartitionInfo[] GetPartitions(string diskID)
        {
            List<PartitionInfo> partitions = new List<PartitionInfo>();

            using (ManagementObjectSearcher s = new ManagementObjectSearcher("SELECT * FROM Win32_DiskDrive"))
            using (ManagementObjectCollection found = s.Get())
            foreach (ManagementObject o in found)
            {
                // Every drive is scanned and the loop does not stop at a match, so partitions from
                // all drives reporting this DeviceID are added.
                if (o["DeviceID"].ToString() == diskID)
                {
                    foreach (ManagementObject p in o.GetRelated("Win32_DiskPartition"))
                    {
                        // Only the ID is taken from the associated object; the new PartitionInfo
                        // looks up its own instance instead of reusing p.
                        PartitionInfo partition = new PartitionInfo(p["DeviceID"].ToString());
                        partitions.Add(partition);
                    }
                }
            }

            return partitions.ToArray();
        }

        /// <summary>
        /// Lists every partition WMI reports across all disks, in the order the query returns them.
        /// Each constructor call queries again, so n partitions cost n + 1 queries.
        /// </summary>
        public static PartitionInfo[] GetPartitions()
        {
            List<PartitionInfo> partitions = new List<PartitionInfo>();

            using (ManagementObjectSearcher s = new ManagementObjectSearcher("SELECT * FROM Win32_DiskPartition"))
            using (ManagementObjectCollection found = s.Get())
            foreach (ManagementObject o in found)
            {
                PartitionInfo partition = new PartitionInfo(o["DeviceID"].ToString());
                partitions.Add(partition);
            }

            return partitions.ToArray();
        }

        /// <summary>
        /// Stores the ID first, then scans all Win32_DiskPartition instances and keeps the first
        /// whose DeviceID equals partitionID exactly. An unknown ID raises no exception: mobj stays
        /// null, every WMI-backed property returns its fallback, and DeviceID and PartitionID still
        /// return the given ID.
        /// </summary>
        public PartitionInfo(string partitionID)
        {
            this.partitionID = partitionID;

            using (ManagementObjectSearcher s = new ManagementObjectSearcher("SELECT * FROM Win32_DiskPartition"))
            using (ManagementObjectCollection found = s.Get())
            foreach (ManagementObject o in found)
            {
                if (o["DeviceID"].ToString() == partitionID)
                {
                    mobj = o;
                    // Stops at the first match, so a later instance with the same ID never
                    // replaces it.
                    break;
                }
            }
        }

        // Win32_DiskPartition

        [System.ComponentModel.Description("Media access available.")]
        [System.ComponentModel.Category("Status")]
        public AccessTypes Access
        {
            get
            {
                // Unboxing a null object to a value type throws NullReferenceException, so this
                // catch covers both a null mobj and a property WMI leaves null; the value-typed
                // getters below follow the same pattern. Other exceptions, such as an invalid
                // cast, are not caught and reach the caller.
                try
                {
                    return (AccessTypes)mobj["access"];
                }
                catch (NullReferenceException)
                {
                    return AccessTypes.Unknown;
                }
            }
        }

        [System.ComponentModel.Description("Availability and status of the device.")]
        [System.ComponentModel.Category("Status")]
        public Availabilities Availability
        {
            get
            {
                try
                {
                    return (Availabilities)mobj["Availability"];
                }
                catch (NullReferenceException)
                {
                    return Availabilities.Unknown;
                }
            }
        }

        [System.ComponentModel.Description("Size in bytes of the blocks which form this storage extent. If unknown or if a block concept is not valid (for example, for aggregate extents, memory or logical disks), enter a 1.")]
        [System.ComponentModel.Category("Geometry")]
        public UInt64 BlockSize
        {
            get
            {
                try
                {
                    return (UInt64)mobj["BlockSize"];
                }
                catch (NullReferenceException)
                {
                    // A missing value gives 0, so a size worked out as BlockSize times
                    // NumberOfBlocks comes out as 0 instead of raising an error.
                    return 0;
                }
            }
        }

        [System.ComponentModel.Description("Computer can be booted from this partition.")]
        [System.ComponentModel.Category("Attributes")]
        public bool Bootable
        {
            get
            {
                try
                {
                    // false stands for both "not bootable" and "could not be read", so the two
                    // cases cannot be told apart here.
                    return (bool)mobj["Bootable"];
                }
                catch (NullReferenceException)
                {
                    return false;
                }
            }
        }

        [System.ComponentModel.Description("Partition is the active partition. The operating system uses the active partition when booting from a hard disk.")]
        [System.ComponentModel.Category("Attributes")]
        public bool BootPartition
        {
            get
            {
                try
                {
                    return (bool)mobj["BootPartition"];
                }
                catch (NullReferenceException)
                {
                    return false;
                }
            }
        }

        [System.ComponentModel.Description("Short description (one-line string) of the object.")]
        [System.ComponentModel.Category("General")]
        public string Caption
        {
            get
            {
                try
                {
                    // Casting null to string is allowed, so a null property value returns null
                    // without reaching the catch; only a null mobj lands there.
                    return (string)mobj["Caption"];
                }
                catch (NullReferenceException)
                {
                    return null;
                }
            }
        }

        [System.ComponentModel.Description("Windows Configuration Manager error code.")]
        [System.ComponentModel.Category("Configuration Manager")]
        public UInt32 ConfigManagerErrorCode
        {
            get
            {
                try
                {
                    return (UInt32)mobj["ConfigManagerErrorCode"];
                }
                catch (NullReferenceException)
                {
                    // 0 is also the fallback, so a missing instance cannot be told apart from a
                    // reported code of 0.
                    return 0;
                }
            }
        }

        [System.ComponentModel.Description("Windows Configuration Manager error description.")]
        [System.ComponentModel.Category("Configuration Manager")]
        public string ConfigManagerErrorDescription
        {
            get
            {
                try
                {
                    // A new lookup table is built on every read. Its key comes from
                    // ConfigManagerErrorCode, which turns a missing instance or value into 0, so a
                    // failed read still looks up the entry for code 0 instead of reaching this
                    // catch.
                    ConfigManagerErrorCodes m = new ConfigManagerErrorCodes();
                    return m.Codes[this.ConfigManagerErrorCode];
                }
                catch (NullReferenceException)
                {
                    return null;
                }
            }
        }

        [System.ComponentModel.Description("If True, the device is using a user-defined configuration.")]
        [System.ComponentModel.Category("Configuration Manager")]
        public bool ConfigManagerUserConfig
        {
            get
            {
                try
                {
                    return (bool)mobj["ConfigManagerUserConfig"];
                }
                catch (NullReferenceException)
                {
                    return false;
                }
            }
        }

        [System.ComponentModel.Description("Description of the object.")]
        [System.ComponentModel.Category("General")]
        public string Description
        {
            get
            {
                try
                {
                    return (string)mobj["Description"];
                }
                catch (NullReferenceException)
                {
                    return null;
                }
            }
        }

        [System.ComponentModel.Description("Unique identifier of the disk drive and partition, from the rest of the system.")]
        [System.ComponentModel.Category("General")]
        public string DeviceID
        {
            // Read from the stored field, not from mobj, so it matches the constructor argument
            // even when no WMI instance was found.
            get
            {
                // never fails
                return this.partitionID;
            }
        }

        [System.ComponentModel.Description("Index number of the disk containing this partition.")]
        [System.ComponentModel.Category("General")]
        public UInt32 DiskIndex
        {
            get
            {
                try
                {
                    // The 0 fallback is also the index WMI gives the first disk, so a failed read
                    // looks the same as disk 0.
                    return (UInt32)mobj["DiskIndex"];
                }
                catch (NullReferenceException)
                {
                    return 0;
                }
            }
        }

        [System.ComponentModel.Description("If True, the error reported in LastErrorCode  is now cleared.")]
        [System.ComponentModel.Category("Errors")]
        public bool ErrorCleared
        {
            get
            {
                try
                {
                    return (bool)mobj["ErrorCleared"];
                }
                catch (NullReferenceException)
                {
                    return false;
                }
            }
        }

        [System.ComponentModel.Description("Information about the error recorded in LastErrorCode, and information on any corrective actions that may be taken.")]
        [System.ComponentModel.Category("Errors")]
        public string ErrorDescription
        {
            get
            {
                try
                {
                    return (string)mobj["ErrorDescription"];
                }
                catch (NullReferenceException)
                {
                    return null;
                }
            }
        }

        [System.ComponentModel.Description("Type of error detection and correction supported by this storage extent.")]
        [System.ComponentModel.Category("Errors")]
        public string ErrorMethodology
        {
            get
            {
                try
                {
                    return (string)mobj["ErrorMethodology"];
                }
                catch (NullReferenceException)
                {
                    return null;
                }
            }
        }

        [System.ComponentModel.Description("Number of hidden sectors in the partition.")]
        [System.ComponentModel.Category("Geometry")]
        public UInt32 HiddenSectors
        {
            get
            {
                try
                {
                    return (UInt32)mobj["HiddenSectors"];
                }
                catch (NullReferenceException)
                {
                    return 0;
                }
            }
        }

        [System.ComponentModel.Description("Index number of the partition.")]
        [System.ComponentModel.Category("General")]
        public UInt32 Index
        {
            get
            {
                try
                {
                    // Uses the same 0 fallback as DiskIndex, so a failed read looks the same as
                    // partition 0.
                    return (UInt32)mobj["Index"];
                }
                catch (NullReferenceException)
                {
                    return 0;
                }
            }
        }

        [System.ComponentModel.Description("Date the object was installed. This property does not need a value to indicate that the object is installed.")]
        [System.ComponentModel.Category("General")]
        public DateTime InstallDate
        {
            // WMI gives the date as a DMTF datetime string, which is converted here. A missing
            // object or value gives DateTime.MinValue.
            get
            {
                try
                {
                    // A null value fails at ToString and is caught. A malformed non-null string
                    // makes the converter throw ArgumentOutOfRangeException, which is not caught
                    // here.
                    return ManagementDateTimeConverter.ToDateTime(mobj["InstallDate"].ToString());
                }
                catch (NullReferenceException)
                {
                    return DateTime.MinValue;
                }
            }
        }

        [System.ComponentModel.Description("Last error code reported by the logical device.")]
        [System.ComponentModel.Category("Errors")]
        public UInt32 LastErrorCode
        {
            get
            {
                try
                {
                    return (UInt32)mobj["LastErrorCode"];
                }
                catch (NullReferenceException)
                {
                    return 0;
                }
            }
        }

        [System.ComponentModel.Description("Label by which the object is known. When subclassed, the property can be overridden to be a key property.")]
        [System.ComponentModel.Category("General")]
        public string Name
        {
            get
            {
                try
                {
                    return (string)mobj["Name"];
                }
                catch (NullReferenceException)
                {
                    return null;
                }
            }
        }

        [System.ComponentModel.Description("Total number of consecutive blocks, each block the size of the value contained in the BlockSize property, which form this storage extent. Total size of the storage extent can be calculated by multiplying the value of the BlockSize property by the value of this property. If the value of BlockSize is 1, this property is the total size of the storage extent.")]
        [System.ComponentModel.Category("Geometry")]
        public UInt64 NumberOfBlocks
        {
            get
            {
                try
                {
                    // Multiplying this by BlockSize gives the byte size; for example, 2,048 blocks
                    // of 512 bytes is 1,048,576 bytes. If either getter falls back to 0, the
                    // product is 0.
                    return (UInt64)mobj["NumberOfBlocks"];
                }
                catch (NullReferenceException)
                {
                    return 0;
                }
            }
        }

        [System.ComponentModel.Description("Unique identifier of the disk drive and partition, from the rest of the system.")]
        [System.ComponentModel.Category("General")]
        public string PartitionID
        {
            // Returns the same field as DeviceID, so the two properties are always equal and
            // neither touches WMI.
            get
            {
                // never fails
                return this.partitionID;
            }
        }

        [System.ComponentModel.Description("Windows Plug and Play device identifier of the logical device.")]
        [System.ComponentModel.Category("General")]
        public string PNPDeviceID
        {
            get
            {
                try
                {
                    return (string)mobj["PNPDeviceID"];
                }
                catch (NullReferenceException)
                {
                    return null;
                }
            }
        }

        [System.ComponentModel.Description("Array of the specific power-related capabilities of a logical device.")]
        [System.ComponentModel.Category("Power Management")]
        public PowerManagementCapabilities[] PowerManagementCapabilities
        {
            get
            {
                try
                {
                    List<PowerManagementCapabilities> l = new List<PowerManagementCapabilities>();
                    // If the property is null, caps is null and the foreach below throws
                    // NullReferenceException, which the catch turns into a null result.
                    short[] caps = (short[])mobj["PowerManagementCapabilities"];
                    foreach (short c in caps)
                    {
                        // Each raw short is cast to the enum without checking that it is a defined
                        // member, so an unlisted code comes through as a plain numeric enum value.
                        l.Add((PowerManagementCapabilities)c);
                    }
                    // An empty array from WMI also becomes null, so callers only ever get null or
                    // a non-empty array and need just a null check.
                    if (l.Count == 0)
                    {
                        return null;
                    }
                    else
                    {
                        return l.ToArray();
                    }
                }
                catch (NullReferenceException)
                {
                    return null;
                }
            }
        }

        [System.ComponentModel.Description("If True, the device can be power-managed (can be put into suspend mode, and so on). The property does not indicate that power management features are currently enabled, only that the logical device is capable of power management.")]
        [System.ComponentModel.Category("Power Management")]
        public bool PowerManagementSupported
        {
            get
            {
                try
                {
                    return (bool)mobj["PowerManagementSupported"];
                }
                catch (NullReferenceException)
                {
                    return false;
                }
            }
        }

        [System.ComponentModel.Description("If True, this is the primary partition.")]
        [System.ComponentModel.Category("General")]
        public bool PrimaryPartition
        {
            get
            {
                try
                {
                    return (bool)mobj["PrimaryPartition"];
                }
                catch (NullReferenceException)
                {
                    return false;
                }
            }
        }

        [System.ComponentModel.Description("Description of the media and its use.")]
        [System.ComponentModel.Category("General")]
        public string Purpose
        {
            get
            {
                try
                {
                    return (string)mobj["Purpose"];
                }
                catch (NullReferenceException)
                {
                    return null;
                }
            }
        }

        [System.ComponentModel.Description("If True, the partition information has changed. When you change a partition (with IOCTL_DISK_SET_DRIVE_LAYOUT), the system uses this property to determine which partitions have changed and need their information rewritten. If TRUE, the partition must be rewritten.")]
        [System.ComponentModel.Category("General")]
        public bool RewritePartition
        {
            get
            {
                try
                {
                    return (bool)mobj["RewritePartition"];
                }
                catch (NullReferenceException)
                {
                    return false;
                }
            }
        }

        [System.ComponentModel.Description("Total size of the partition.")]
        [System.ComponentModel.Category("Geometry")]
        public UInt64 Size
        {
            get
            {
                try
                {
                    // Read directly from WMI, not computed from BlockSize and NumberOfBlocks, so
                    // it does not depend on either of those getters.
                    return (UInt64)mobj["Size"];
                }
                catch (NullReferenceException)
                {
                    return 0;
                }
            }
        }

        [System.ComponentModel.Description("Starting offset (in bytes) of the partition.")]
        [System.ComponentModel.Category("Geometry")]
        public UInt64 StartingOffset
        {
            get
            {
                try
                {
                    return (UInt64)mobj["StartingOffset"];
                }
                catch (NullReferenceException)
                {
                    return 0;
                }
            }
        }

        [System.ComponentModel.Description("Current status of the object. Various operational and nonoperational statuses can be defined. Operational statuses include: 'OK', 'Degraded', and 'Pred Fail' (an element, such as a SMART-enabled hard disk drive, may be functioning properly but predicting a failure in the near future). Nonoperational statuses include: 'Error', 'Starting', 'Stopping', and 'Service'. The latter, 'Service', could apply during mirror-resilvering of a disk, reload of a user permissions list, or other administrative work. Not all such work is online, yet the managed element is neither 'OK' nor in one of the other states.")]
        [System.ComponentModel.Category("Status")]
        public Statuses Status
        {
            get
            {
                // Algunos sistemas devuelven un bool en lugar de un string
                try
                {
                    // ToString lets non-string values through as well. A bool becomes "True" or
                    // "False", which matches no case and falls to Unknown. Matching is exact and
                    // case-sensitive, so "ok" also gives Unknown.
                    switch (mobj["Status"].ToString())
                    {
                        case "OK":
                            return Statuses.Ok;
                        case "Error":
                            return Statuses.Error;
                        case "Degraded":
                            return Statuses.Degraded;
                        case "Unknown":
                            return Statuses.Unknown;
                        case "Pred Fail":
                            return Statuses.PredictedFailure;
                        case "Starting":
                            return Statuses.Starting;
                        case "Stopping":
                            return Statuses.Stopping;
                        case "Service":
                            return Statuses.Service;
                        case "Stressed":
                            return Statuses.Stressed;
                        case "NonRecover":
                            return Statuses.NonRecoverable;
                        case "No Contact":
                            return Statuses.NoContact;
                        case "Lost Comm":
                            return Statuses.LostCommunication;
                        // Any text not listed above maps to Unknown, the same result as a missing
                        // value or a null mobj.
                        default:
                            return Statuses.Unknown;
                    }
                }
                catch (NullReferenceException)
                {
                    return Statuses.Unknown;
                }
            }
        }

        [System.ComponentModel.Description("State of the logical device. If this property does not apply to the logical device, the value 5 (Not Applicable) should be used.")]
        [System.ComponentModel.Category("Status")]
        public StatusInfos StatusInfo
        {
            get
            {
                try
                {
                    return (StatusInfos)mobj["StatusInfo"];
                }
                catch (NullReferenceException)
                {
                    // Unlike the other enum getters, a failed read here falls back to
                    // NotApplicable instead of Unknown.
                    return StatusInfos.NotApplicable;
                }
            }
        }

        [System.ComponentModel.Description("Type of the partition.")]
        [System.ComponentModel.Category("General")]
        public string Type
        {
            get
            {
                try
                {
                    return (string)mobj["Type"];
                }
                catch (NullReferenceException)
                {
                    return null;
                }
            }
        }


    }
}
