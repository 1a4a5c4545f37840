// Stands in for the USB licence key (the dongle) and the module that reads it: createDongle.Dongle
// holds what was read from a key, modDDStats reads a key's counters, VirtualDriveModule loads the
// key's drive module. No key is here: nothing is read, no module loads, and Dongle's mark matches
// no drive, so the program's own checks find no dongle.
namespace createDongle
{
    internal static class Dongle
    {
        public static string DongleName = "";
        public static string drive = "";
        public static string drivedata = "";
        public static long DataPartitionAddress = 0;
        public static byte[] firstSector = new byte[0];
        public static string machineName = System.Environment.MachineName;
        public static int NumProcessesAllowed = 0;
        public static int NumProcessesDone = 0;
        public static int NumProcessesFailed = 0;
        public static int State = 0;
        public static int BackupTimes = 0;
        public static int RecoveryTimes = 0;
        public static int logCount = 0;
        public static int result = -3;
    }

    internal static class modDDStats
    {
        public static int NumProcessesAllowed = 0;
        public static int NumProcessesDone = 0;
        public static int NumProcessesFailed = 0;

        public static bool ReadDongleData()
        {
            return false;
        }
    }

    internal class VirtualDriveModule
    {
        public bool LoadModule()
        {
            return false;
        }
    }
}
