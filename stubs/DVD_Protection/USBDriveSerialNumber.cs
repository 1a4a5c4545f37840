// Stands in for USBDriveSerialNumber, which asks Windows for the drive letter, vendor/product ids
// and serial number of a USB disk. No USB disk is here: no disk number has a drive letter, no
// serial number is found, and the ids are left as they are.
namespace DVD_Protection
{
    internal class USBDriveSerialNumber
    {
        public string getDiskLetterFromDiskNumber(string diskNumber)
        {
            return null;
        }

        public void GetDriveVidPid(string driveLetter, ref int vid, ref int pid)
        {
        }

        public string getSerialNumberFromDriveLetter(string driveLetter)
        {
            return "";
        }
    }
}
