using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Management;
using System.Linq;
using System.Text.RegularExpressions;

namespace DiskLib
{
    using System.Runtime.CompilerServices;

    public class DiskInfo
    {
        string diskID;
        ManagementObject mobj;
        PartitionInfo[] partitions;

        /// <summary>
        /// Retrieves information about all disks on the computer.
        /// </summary>
        /// <returns>An array of DiskInfo objects, one for each disk on the computer.</returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static DiskInfo[] GetDisks()
        {
            List<DiskInfo> diskCollection = new List<DiskInfo>();

            // Each disk found here is built through the DiskInfo constructor, which runs the same
            // query again, so n disks cost n + 1 WMI queries. The order of the result follows the
            // order in which WMI enumerates the drives.
            using (var s = new ManagementObjectSearcher("SELECT * FROM Win32_DiskDrive"))
            {
                foreach (ManagementObject o in s.Get())
                {
                    // The DeviceID text is the key the constructor matches on, so it must be
                    // passed exactly as WMI reports it.
                    string id = o["DeviceID"].ToString();
                    diskCollection.Add(new DiskInfo(id));
                }

                // With no drives reported the result is an empty array, not null.
                return diskCollection.ToArray();
            }
        }


        /// <summary>
        /// Constructor. Retrieves information about the specified disk.
        /// </summary>
        /// <param name="diskID">The system uinique ID for the disk.</param>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public DiskInfo(string diskID)
        {
            // The ID is stored even when no drive matches it below; in that case mobj and
            // partitions stay null.
            this.diskID = diskID;

            // The whole Win32_DiskDrive set is listed and filtered in code by exact,
            // case-sensitive string equality on DeviceID.
            using (var s = new ManagementObjectSearcher("SELECT * FROM Win32_DiskDrive"))
            {
                foreach (ManagementObject o in s.Get())
                {
                    if (o["DeviceID"].ToString() == diskID)
                    {
                        // Only the first match is kept; the break stops any later object with the
                        // same DeviceID from replacing it.
                        this.mobj = o;
                        // Partitions are read once, here, and cached; they are not refreshed when
                        // the Partitions property is read later.
                        this.partitions = PartitionInfo.GetPartitions(this.mobj["DeviceID"].ToString());
                        break;
                    }
                }
            }
        }

        #region Properties

        //BytesPerSector
        /// <summary>
        /// Number of bytes in each sector for the physical disk drive.
        /// </summary>
        [Category("Geometry"), Description("Number of bytes in each sector for the physical disk drive.")]
        public UInt32 BytesPerSector
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                // Unboxing a null reference throws NullReferenceException, so this catch covers
                // both a null mobj (no matching drive) and a property WMI left empty. Either case
                // yields 0. The unboxing also needs the boxed value to be exactly UInt32.
                try { return (UInt32)mobj["BytesPerSector"]; }
                catch (NullReferenceException) { return 0; }
            }
        }

        //Availability
        /// <summary>
        /// Availability and status of the device. 
        /// </summary>
        [Category("Status"), Description("Availability and status of the device.")]
        public Availabilities Availability
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                // A null mobj or a null Availability value both give Availabilities.Unknown. Any
                // other code is cast straight to the enum, even one with no named member.
                try { return (Availabilities)mobj["Availability"]; }
                catch (NullReferenceException) { return Availabilities.Unknown; }
            }
        }

        //Capabilities
        /// <summary>
        /// Array of capabilities of the media access device. For example, the device may support random access (3), removable media (7), and automatic cleaning (9).
        /// </summary>
        [Category("General"), Description("Array of capabilities of the media access device. For example, the device may support random access (3), removable media (7), and automatic cleaning (9).")]
        public Capability[] Capabilities
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                try
                {
                    List<Capability> capCollection = new List<Capability>();
                    // Codes and descriptions are parallel arrays. Position i of
                    // CapabilityDescriptions is taken as the text for position i of Capabilities.
                    short[] capabilityCodes = (short[])mobj["Capabilities"];
                    string[] capabilityDescriptions = (string[])mobj["CapabilityDescriptions"];
                    // A null Capabilities array throws NullReferenceException on Length, which the
                    // catch turns into null.
                    for (int i = 0; i < capabilityCodes.Length; i++)
                    {
                        // The name comes from the Capabilities enum. A code with no named member
                        // gives its number as text, for example "42".
                        Capability c = new Capability(capabilityCodes[i], ((Capabilities)capabilityCodes[i]).ToString(), capabilityDescriptions[i]);
                        capCollection.Add(c);
                    }
                    // An empty list is reported as null, so callers test for null rather than for
                    // a zero-length array.
                    if (capCollection.Count == 0) { return null; }

                    return capCollection.ToArray();
                }
                catch (NullReferenceException) { return null; }
            }
        }

        //Caption
        /// <summary>
        /// Short description (one-line string) of the object.
        /// </summary>
        [Category("General"), Description("Short description (one-line string) of the object.")]
        public string Caption
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                try { return (string)mobj["Caption"]; }
                catch (NullReferenceException) { return null; }
            }
        }

        //CompressionMethod
        /// <summary>
        /// Algorithm or tool used by the device to support compression.
        /// </summary>
        [Category("Compression"), Description("Algorithm or tool used by the device to support compression.")]
        public string CompressionMethod
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                try { return (string)mobj["CompressionMethod"]; }
                catch (NullReferenceException) { return null; }
            }
        }


        //ConfigManagerErrorCode
        /// <summary>
        /// Windows Configuration Manager error code.
        /// </summary>
        [Category("Configuration Manager"), Description("Windows Configuration Manager error code.")]
        public UInt32 ConfigManagerErrorCode
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                // A null mobj or a null value gives 0, the same as a real code of 0.
                try { return (UInt32)mobj["ConfigManagerErrorCode"]; }
                catch (NullReferenceException) { return 0; }
            }
        }

        //ConfigManagerErrorDescription
        /// <summary>
        /// Windows Configuration Manager error description string.
        /// </summary>
        [Category("Configuration Manager"), Description("Windows Configuration Manager error description string.")]
        public string ConfigManagerErrorDescription
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                try
                {
                    // A new lookup table is built on every read, and the entry is found by the
                    // current ConfigManagerErrorCode. When mobj is null that code is 0, so code
                    // 0's entry is looked up.
                    ConfigManagerErrorCodes codes = new ConfigManagerErrorCodes();
                    return codes.Codes[ConfigManagerErrorCode];
                }
                catch (NullReferenceException) { return null; }
            }
        }


        //ConfigManagerUserConfig
        /// <summary>
        /// If True, the device is using a user-defined configuration.
        /// </summary>
        [Category("Configuration Manager"), Description("If True, the device is using a user-defined configuration.")]
        public bool ConfigManagerUserConfig
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                try { return (bool)mobj["ConfigManagerUserConfig"]; }
                catch (NullReferenceException) { return false; }
            }
        }

        //DefaultBlockSize
        /// <summary>
        /// Default block size, in bytes, for this device.
        /// </summary>
        [Category("Geometry"), Description("Default block size, in bytes, for this device.")]
        public UInt64 DefaultBlockSize
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                try { return (UInt64)mobj["DefaultBlockSize"]; }
                catch (NullReferenceException) { return 0; }
            }
        }

        //Description
        /// <summary>
        /// Description of the object.
        /// </summary>
        [Category("General"), Description("Description of the object.")]
        public string Description
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                try { return (string)mobj["Description"]; }
                catch (NullReferenceException) { return null; }
            }
        }

        //DeviceID
        /// <summary>
        /// Unique identifier of the disk drive with other devices on the system. 
        /// </summary>
        [Category("General"), Description("Unique identifier of the disk drive with other devices on the system.")]
        public string DeviceID
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                // This reads DeviceID from the WMI object, not the diskID the constructor was
                // given, so it is null when no drive matched.
                try { return (string)mobj["DeviceID"]; }
                catch (NullReferenceException) { return null; }
            }
        }

        //DiskID
        /// <summary>
        /// Unique identifier of the disk drive with other devices on the system. 
        /// </summary>
        [Category("General"), Description("Unique identifier of the disk drive with other devices on the system.")]
        public string DiskID
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return this.DeviceID; }
        }

        //ErrorCleared
        /// <summary>
        /// If True, the error reported in LastErrorCode  is now cleared.
        /// </summary>
        [Category("Errors"), Description("If True, the error reported in LastErrorCode  is now cleared.")]
        public bool ErrorCleared
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                try { return (bool)mobj["ErrorCleared"]; }
                catch (NullReferenceException) {return false;}
            }
        }

        //ErrorDescription
        /// <summary>
        /// More information about the error recorded in LastErrorCode, and information on any corrective actions that may be taken.
        /// </summary>
        [Category("Errors"), Description("More information about the error recorded in LastErrorCode, and information on any corrective actions that may be taken.")]
        public string ErrorDescription
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                try { return (string)mobj["ErrorDescription"]; }
                catch (NullReferenceException) { return null; }
            }
        }

        //ErrorMethodology
        /// <summary>
        /// Type of error detection and correction supported by this device.
        /// </summary>
        [Category("Errors"), Description("Type of error detection and correction supported by this device.")]
        public string ErrorMethodology
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                try { return (string)mobj["ErrorMethodology"]; }
                catch (NullReferenceException) { return null; }
            }
        }

        //FirmwareRevision
        /// <summary>
        /// Revision for the disk drive firmware that is assigned by the manufacturer.
        /// </summary>
        [Category("General"), Description("Revision for the disk drive firmware that is assigned by the manufacturer.")]
        public string FirmwareRevision
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                // Unlike most getters here, this one catches only ManagementException, so a null
                // mobj is not turned into null by this catch.
                try { return (string)mobj["FirmwareRevision"]; }
                catch (ManagementException) { return null; }
            }
        }

        //Index
        /// <summary>
        /// Physical drive number of the given drive. This property is filled by the GetDriveMapInfo method.
        ///A value of 0xFF indicates that the given drive does not map to a physical drive.
        /// </summary>
        [Category("General"), Description("Physical drive number of the given drive. This property is filled by the GetDriveMapInfo method. A value of 0xFF indicates that the given drive does not map to a physical drive.")]
        public UInt32 Index
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                // A null mobj or a null Index gives 0, which looks the same as physical drive
                // number 0.
                try { return (UInt32)mobj["Index"]; }
                catch (NullReferenceException) { return 0; }
            }
        }

        //InstallDate
        /// <summary>
        /// Date and time the object was installed. This property does not need a value to indicate that the object is installed.
        /// </summary>
        [Category("General"), Description("Date and time the object was installed. This property does not need a value to indicate that the object is installed.")]
        public DateTime InstallDate
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                // A null mobj or a null value gives DateTime.MinValue as the marker for "no date".
                try { return ManagementDateTimeConverter.ToDateTime(mobj["InstallDate"].ToString()); }
                catch (NullReferenceException) { return DateTime.MinValue; }
            }
        }

        //InterfaceType
        /// <summary>
        /// Interface type of physical disk drive. 
        /// </summary>
        [Category("General"), Description("Interface type of physical disk drive. ")]
        public InterfaceTypes InterfaceType
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                try
                {
                    // The match is exact and case-sensitive on WMI's text. "1394" is the text that
                    // maps to IEEE1394. Any other text, including a different case, gives Unknown.
                    switch (mobj["InterfaceType"].ToString())
                    {
                        case "SCSI":
                            return InterfaceTypes.SCSI;
                        case "HDC":
                            return InterfaceTypes.HDC;
                        case "IDE":
                            return InterfaceTypes.IDE;
                        case "USB":
                            return InterfaceTypes.USB;
                        case "1394":
                            return InterfaceTypes.IEEE1394;
                        default:
                            return InterfaceTypes.Unknown;
                    }
                }
                catch (NullReferenceException) { return InterfaceTypes.Unknown; }
            }
        }

        //LastErrorCode
        /// <summary>
        /// Last error code reported by the logical device.
        /// </summary>
        [Category("Errors"), Description("Last error code reported by the logical device.")]
        public UInt32 LastErrorCode
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                try { return (UInt32)mobj["LastErrorCode"]; }
                catch (NullReferenceException) { return 0; }
            }
        }

        //Manufacturer
        /// <summary>
        /// Name of the disk drive manufacturer.
        /// </summary>
        [Category("General"), Description("Name of the disk drive manufacturer.")]
        public string Manufacturer
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                try { return (string)mobj["Manufacturer"]; }
                catch (NullReferenceException) { return null; }
            }
        }

        //MaxBlockSize
        /// <summary>
        /// Maximum block size, in bytes, for media accessed by this device.
        /// </summary>
        [Category("Geometry"), Description("Maximum block size, in bytes, for media accessed by this device.")]
        public UInt64 MaxBlockSize
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                try { return (UInt64)mobj["MaxBlockSize"]; }
                catch (NullReferenceException) { return 0; }
            }
        }

        //MaxMediaSize
        /// <summary>
        /// Maximum media size, in kilobytes, of media supported by this device.
        /// </summary>
        [Category("General"), Description("Maximum media size, in kilobytes, of media supported by this device.")]
        public UInt64 MaxMediaSize
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                try { return (UInt64)mobj["MaxMediaSize"]; }
                catch (NullReferenceException) { return 0; }
            }
        }

        //MediaLoaded
        /// <summary>
        /// If True, the media for a disk drive is loaded, which means that the device has a readable file system and is accessible. For fixed disk drives, this property will always be TRUE.
        /// </summary>
        [Category("General"), Description("If True, the media for a disk drive is loaded, which means that the device has a readable file system and is accessible. For fixed disk drives, this property will always be TRUE.")]
        public bool MediaLoaded
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                try { return (bool)mobj["MediaLoaded"]; }
                catch (NullReferenceException) { return false; }
            }
        }

        //MediaType
        /// <summary>
        /// Type of media used or accessed by this device. 
        /// </summary>
        [Category("General"), Description("Type of media used or accessed by this device.")]
        public MediaTypes MediaType
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                try
                {
                    // Spaces are removed and the text is lowered before matching. For example
                    // "Fixed hard disk media" becomes "fixedharddiskmedia" and maps to Fixed. The
                    // pattern "( *)" removes runs of spaces only, not tabs.
                    string mediaTypeString = Regex.Replace(this.MediaTypeString ?? "", "( *)", "").ToLower().Trim();

                    switch (mediaTypeString)
                    {
                        // Several spellings lead to the same result: both external and both
                        // fixed-disk forms give their type, and both unknown forms give Unknown. Text that matches no case
                        // also gives Unknown.
                        case "externalharddisk":
                        case "externalharddiskmedia":
                            return MediaTypes.ExternalHardDisk;
                        case "removablenonfloppy":
                            return MediaTypes.RemovableNonFloppy;
                        case "fixedharddisk":
                            return MediaTypes.Fixed;
                        case "unknown":
                            return MediaTypes.Unknown;
                        case "removablemedia":
                            return MediaTypes.Removable;
                        case "fixedharddiskmedia":
                            return MediaTypes.Fixed;
                        case "mediaisunknown":
                            return MediaTypes.Unknown;
                        default:
                            return MediaTypes.Unknown;
                    }
                }
                catch (NullReferenceException) { return MediaTypes.Unknown; }
            }
        }


        //MediaTypeString
        /// <summary>
        /// Type of media used or accessed by this device as a string.
        /// </summary>
        [Category("General"), Description("Type of media used or accessed by this device as a string.")]
        public string MediaTypeString
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                // This raw text is what MediaType normalises and maps.
                try { return (string)mobj["MediaType"]; }
                catch (NullReferenceException) { return null; }
            }
        }

        //MinBlockSize
        /// <summary>
        /// Minimum block size, in bytes, for media accessed by this device.
        /// </summary>
        [Category("Geometry"), Description("Minimum block size, in bytes, for media accessed by this device.")]
        public UInt64 MinBlockSize
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                try { return (UInt64)mobj["MinBlockSize"]; }
                catch (NullReferenceException) { return 0; }
            }
        }

        //Model
        /// <summary>
        /// Manufacturer's model number of the disk drive.
        /// </summary>
        [Category("General"), Description("Manufacturer's model number of the disk drive.")]
        public string Model
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                try { return (string)mobj["Model"]; }
                catch (NullReferenceException) { return null; }
            }
        }

        //Name
        /// <summary>
        /// Label by which the object is known. When subclassed, the property can be overridden to be a key property. 
        /// </summary>
        [Category("General"), Description("Label by which the object is known. When subclassed, the property can be overridden to be a key property.")]
        public string Name
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get 
            {
                try { return (string)mobj["Name"]; }
                catch (NullReferenceException) { return null; }
            }
        }

        //NeedsCleaning
        /// <summary>
        /// If True, the media access device needs cleaning. Whether manual or automatic cleaning is possible is indicated in the Capabilities  property.
        /// </summary>
        [Category("Status"), Description("If True, the media access device needs cleaning. Whether manual or automatic cleaning is possible is indicated in the Capabilities  property.")]
        public bool NeedsCleaning
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                // Convert.ToBoolean turns a null property value into false. There is no catch
                // here, so a null mobj throws to the caller.
                return Convert.ToBoolean(mobj["NeedsCleaning"]);
            }
        }

        //NumberOfMediaSupported
        /// <summary>
        /// Maximum number of media which can be supported or inserted (when the media access device supports multiple individual media).
        /// </summary>
        [Category("General"), Description("Maximum number of media which can be supported or inserted (when the media access device supports multiple individual media).")]
        public int NumberOfMediaSupported
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                // Convert.ToInt32 maps a null value to 0. There is no catch, so a null mobj throws
                // to the caller.
                return Convert.ToInt32(mobj["NumberOfMediaSupported"]);
            }
        }

        //Partitions
        /// <summary>
        /// An array of PartitionInfo objects representing the partitions on this physical disk drive that are recognized by the operating system.
        /// </summary>
        [Category("Partitions"), Description("An array of PartitionInfo objects representing the partitions on this physical disk drive that are recognized by the operating system.")]
        public PartitionInfo[] Partitions
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                // This returns the array cached in the constructor. It is null when no drive
                // matched.
                return this.partitions;
            }
        }


        //PartitionCount
        /// <summary>
        /// Number of partitions on this physical disk drive that are recognized by the operating system.
        /// </summary>
        [Category("Partitions"), Description("Number of partitions on this physical disk drive that are recognized by the operating system.")]
        public int PartitionCount
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                // This reads the count live from WMI, separately from the cached Partitions array,
                // so the two can differ if partitions change after construction.
                return Convert.ToInt32(mobj["Partitions"]);
            }
        }

        //PNPDeviceID
        /// <summary>
        /// Windows Plug and Play device identifier of the logical device.
        /// </summary>
        [Category("General"), Description("Windows Plug and Play device identifier of the logical device.")]
        public string PNPDeviceID
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                // ToString on a null value throws NullReferenceException, which gives null here.
                try { return this.mobj["PNPDeviceID"].ToString(); }
                catch (NullReferenceException) { return null; }
            }
        }


        //PowerManagementCapabilities
        /// <summary>
        /// Array of the specific power-related capabilities of a logical device.
        /// </summary>
        [Category("Power Management"), Description("Array of the specific power-related capabilities of a logical device.")]
        public PowerManagementCapabilities[] PowerManagementCapabilities
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                try
                {
                    List<PowerManagementCapabilities> pmCollection = new List<PowerManagementCapabilities>();

                    // A null array makes the foreach throw NullReferenceException, which gives
                    // null.
                    short[] pmCodes = (short[])mobj["PowerManagementCapabilities"];
                    foreach (short pmCode in pmCodes)
                    {
                        // Codes are cast to the enum as they are; an unnamed code keeps its
                        // number.
                        pmCollection.Add((PowerManagementCapabilities)pmCode);
                    }
                    // As with Capabilities, an empty list is reported as null.
                    if (pmCollection.Count == 0) { return null; }

                    return pmCollection.ToArray();
                }
                catch (NullReferenceException) { return null; }
            }
        }

        //PowerManagementSupported
        /// <summary>
        /// If True, the device can be power-managed (can be put into suspend mode, and so on). The property does not indicate that power management features are currently enabled, only that the logical device is capable of power management.
        /// </summary>
        [Category("Power Management"), Description("If True, the device can be power-managed (can be put into suspend mode, and so on). The property does not indicate that power management features are currently enabled, only that the logical device is capable of power management.")]
        public bool PowerManagementSupported
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                // Null becomes false through Convert; a null mobj is not caught here.
                return Convert.ToBoolean(mobj["PowerManagementSupported"]);
            }
        }

        //SCSIBus
        /// <summary>
        /// SCSI bus number of the disk drive.
        /// </summary>
        [Category("SCSI"), Description("SCSI bus number of the disk drive.")]
        public int SCSIBus
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                // Null becomes 0. Convert.ToInt32 throws OverflowException for a value above
                // Int32.MaxValue.
                return Convert.ToInt32(mobj["SCSIBus"]);
            }
        }

        //SCSILogicalUnit
        /// <summary>
        /// SCSI logical unit number (LUN) of the disk drive. 
        /// </summary>
        [Category("SCSI"), Description("SCSI logical unit number (LUN) of the disk drive.")]
        public short SCSILogicalUnit
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                // Convert.ToInt16 throws OverflowException for a value above 32767. Null becomes
                // 0.
                return Convert.ToInt16(mobj["SCSILogicalUnit"]);
            }
        }

        //SCSIPort
        /// <summary>
        /// SCSI port number of the disk drive.
        /// </summary>
        [Category("SCSI"), Description("SCSI port number of the disk drive.")]
        public short SCSIPort
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                // Convert.ToInt16 throws OverflowException for a value above 32767. Null becomes
                // 0.
                return Convert.ToInt16(mobj["SCSIPort"]);
            }
        }

        //SCSITargetID
        /// <summary>
        /// SCSI identifier number of the disk drive.
        /// </summary>
        [Category("SCSI"), Description("SCSI identifier number of the disk drive.")]
        public short SCSITargetID
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                // The WMI name is "SCSITargetId", with a lower-case d, unlike this property's
                // name.
                return Convert.ToInt16(mobj["SCSITargetId"]);
            }
        }

        //SectorsPerTrack
        /// <summary>
        /// Number of sectors in each track for this physical disk drive.
        /// </summary>
        [Category("Geometry"), Description("Number of sectors in each track for this physical disk drive.")]
        public int SectorsPerTrack
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                // Null becomes 0. There is no catch for a null mobj.
                return Convert.ToInt32(mobj["SectorsPerTrack"]);
            }
        }

        //SerialNumber
        /// <summary>
        /// Number allocated by the manufacturer to identify the physical media. 
        /// </summary>
        [Category("General"), Description("Number allocated by the manufacturer to identify the physical media. ")]
        public string SerialNumber
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                // A null SerialNumber value gives null, as a ManagementException does.
                try { return this.mobj["SerialNumber"]?.ToString(); }
                catch (ManagementException) { return null; }
            }
        }

        //Signature
        /// <summary>
        /// Disk identification. This property can be used to identify a shared resource. 
        /// </summary>
        [Category("General"), Description("Disk identification. This property can be used to identify a shared resource.")]
        public UInt32 Signature
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                // A null mobj or a null Signature gives 0.
                try { return (UInt32)mobj["Signature"]; }
                catch (NullReferenceException) { return 0; }
            }
        }

        //Size
        /// <summary>
        /// Size of the disk drive. It is calculated by multiplying the total number of cylinders, tracks in each cylinder, sectors in each track, and bytes in each sector. 
        /// </summary>
        [Category("Geometry"), Description("Size of the disk drive. It is calculated by multiplying the total number of cylinders, tracks in each cylinder, sectors in each track, and bytes in each sector.")]
        public long Size
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                // Convert.ToInt64 maps null to 0 and throws OverflowException above
                // Int64.MaxValue. The size is in bytes, the product of cylinders, tracks, sectors
                // and bytes per sector.
                return Convert.ToInt64(mobj["Size"]);
            }
        }

        //Status
        /// <summary>
        /// Current status of the object. Various operational and nonoperational statuses can be defined. Operational statuses include: 'OK', 'Degraded', and 'Pred Fail' (an element, such as a SMART-enabled hard disk drive, may be functioning properly but predicting a failure in the near future). Nonoperational statuses include: 'Error', 'Starting', 'Stopping', and 'Service'. The latter, 'Service', could apply during mirror-resilvering of a disk, reload of a user permissions list, or other administrative work. Not all such work is online, yet the managed element is neither 'OK' nor in one of the other states. This property is inherited from CIM_ManagedSystemElement.
        /// </summary>
        [Category("Status"), Description("Current status of the object. Various operational and nonoperational statuses can be defined. Operational statuses include: 'OK', 'Degraded', and 'Pred Fail' (an element, such as a SMART-enabled hard disk drive, may be functioning properly but predicting a failure in the near future). Nonoperational statuses include: 'Error', 'Starting', 'Stopping', and 'Service'. The latter, 'Service', could apply during mirror-resilvering of a disk, reload of a user permissions list, or other administrative work. Not all such work is online, yet the managed element is neither 'OK' nor in one of the other states. This property is inherited from CIM_ManagedSystemElement.")]
        public Statuses Status
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                // The match is exact and case-sensitive on WMI's text; "Pred Fail" and "Lost Comm"
                // are the abbreviated forms. A null mobj or a null Status throws here, since there
                // is no catch.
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
                    case "Non-Recoverable Error":
                        return Statuses.NonRecoverable;
                    case "No Contact":
                        return Statuses.NoContact;
                    case "Lost Comm":
                        return Statuses.LostCommunication;
                }
                // Any text not listed above gives Unknown.
                return Statuses.Unknown;
            }
        }

        //StatusInfo
        /// <summary>
        /// State of the logical device. If this property does not apply to the logical device, the value 5 (Not Applicable) should be used.
        /// </summary>
        [Category("Status"), Description("State of the logical device. If this property does not apply to the logical device, the value 5 (Not Applicable) should be used.")]
        public StatusInfos StatusInfo
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                // A null mobj or a null value gives StatusInfos.Unknown.
                try { return (StatusInfos)mobj["StatusInfo"]; }
                catch (NullReferenceException) { return StatusInfos.Unknown; }
            }
        }

        //TotalCylinders
        /// <summary>
        /// Total number of cylinders on the physical disk drive. 
        /// Note: the value for this property is obtained through extended functions of BIOS interrupt 13h. The value may be inaccurate if the drive uses a translation scheme to support high-capacity disk sizes. Consult the manufacturer for accurate drive specifications.
        /// </summary>
        [Category("Geometry"), Description("Total number of cylinders on the physical disk drive. Note: the value for this property is obtained through extended functions of BIOS interrupt 13h. The value may be inaccurate if the drive uses a translation scheme to support high-capacity disk sizes. Consult the manufacturer for accurate drive specifications.")]
        public long TotalCylinders
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                // Null becomes 0. There is no catch for a null mobj.
                return Convert.ToInt64(mobj["TotalCylinders"]);
            }
        }

        //TotalHeads
        /// <summary>
        /// Total number of heads on the disk drive. 
        /// Note: the value for this property is obtained through extended functions of BIOS interrupt 13h. The value may be inaccurate if the drive uses a translation scheme to support high-capacity disk sizes. Consult the manufacturer for accurate drive specifications.
        /// </summary>
        [Category("Geometry"), Description("Total number of heads on the disk drive. Note: the value for this property is obtained through extended functions of BIOS interrupt 13h. The value may be inaccurate if the drive uses a translation scheme to support high-capacity disk sizes. Consult the manufacturer for accurate drive specifications.")]
        public int TotalHeads
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return Convert.ToInt32(mobj["TotalHeads"]);
            }
        }

        //TotalSectors
        /// <summary>
        /// Total number of sectors on the physical disk drive.
        /// Note: the value for this property is obtained through extended functions of BIOS interrupt 13h. The value may be inaccurate if the drive uses a translation scheme to support high-capacity disk sizes. Consult the manufacturer for accurate drive specifications.
        /// </summary>
        [Category("Geometry"), Description("Total number of sectors on the physical disk drive. Note: the value for this property is obtained through extended functions of BIOS interrupt 13h. The value may be inaccurate if the drive uses a translation scheme to support high-capacity disk sizes. Consult the manufacturer for accurate drive specifications.")]
        public long TotalSectors
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                // Null becomes 0. There is no catch for a null mobj.
                return Convert.ToInt64(mobj["TotalSectors"]);
            }
        }

        //TotalTracks
        /// <summary>
        /// Total number of tracks on the physical disk drive.
        /// Note: the value for this property is obtained through extended functions of BIOS interrupt 13h. The value may be inaccurate if the drive uses a translation scheme to support high-capacity disk sizes. Consult the manufacturer for accurate drive specifications.
        /// </summary>
        [Category("Geometry"), Description("Total number of tracks on the physical disk drive. Note: the value for this property is obtained through extended functions of BIOS interrupt 13h. The value may be inaccurate if the drive uses a translation scheme to support high-capacity disk sizes. Consult the manufacturer for accurate drive specifications.")]
        public long TotalTracks
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return Convert.ToInt64(mobj["TotalTracks"]);
            }
        }

        //TracksPerCylinder
        /// <summary>
        /// Number of tracks in each cylinder on the physical disk drive.
        /// Note: the value for this property is obtained through extended functions of BIOS interrupt 13h. The value may be inaccurate if the drive uses a translation scheme to support high-capacity disk sizes. Consult the manufacturer for accurate drive specifications.
        /// </summary>
        [Category("Geometry"), Description("Number of tracks in each cylinder on the physical disk drive. Note: the value for this property is obtained through extended functions of BIOS interrupt 13h. The value may be inaccurate if the drive uses a translation scheme to support high-capacity disk sizes. Consult the manufacturer for accurate drive specifications.")]
        public int TracksPerCylinder
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return Convert.ToInt32(mobj["TracksPerCylinder"]);
            }
        }


        #endregion
    }
}
