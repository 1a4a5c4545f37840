/*
 * Declares the integer codes that describe a disc drive: how its media can be accessed, how the
 * drive is attached, what media it holds, its power-management abilities and its status.
 */
namespace DiskLib
{
    using System.Management;

    public enum AccessTypes
    {
        Unknown        = 0, Readable       = 1, Writable   = 2, ReadWrite = 3, WriteOnce = 4
    };

    public enum InterfaceTypes
    {
        /// <summary>
        /// Only SCSI has an explicit value and the others count up from it, so HDC is 1, IDE is 2
        /// and Unknown is 5.
        /// </summary>
        SCSI = 0, HDC,  IDE, USB, IEEE1394, Unknown
    };

    public enum MediaTypes
    {
        ExternalHardDisk = 0, RemovableNonFloppy = 1, Fixed   = 2,
        Unknown          = 3, Removable          = 4
    };

    public enum PowerManagementCapabilities
    {
        Unknown                    = 0, NotSupported = 1, Disabled  = 2,
        Enabled                    = 3, PowerSavingModeEnteredAutomatically = 4,
        PowerStateSettable         = 5, PowerCyclingSupported = 6,
        TimedPowerOnSupported      = 7
    };

    public enum StatusInfos
    {
        /// <summary>
        /// Numbering starts at 1, so a zero cast to StatusInfos matches no named value.
        /// </summary>
        Other = 1,      Unknown = 2,   Enabled = 3, Disabled = 4, NotApplicable = 5
    };

    public enum Statuses
    {
        Ok        = 0, Error     = 1, Degraded = 2, Unknown = 3, PredictedFailure = 4,
        Starting  = 5, Stopping  = 6, Service  = 7, Stressed = 8, NonRecoverable  = 9,
        NoContact = 10,  LostCommunication     = 11
    };
}
