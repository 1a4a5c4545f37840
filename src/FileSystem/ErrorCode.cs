namespace FileSystem
{
    /// <summary>
    /// Each library owns a band: ISO 101-106, DVD 111-129 with abort at 199, Blu-ray 201-222 with
    /// abort at 299. ERR_OK (also named ERROR_SUCCESS and NoError) is the only zero value. New codes belong inside their library's band,
    /// below its abort code.
    /// </summary>
    public enum ErrorCode
    {
        // Form1's other names for success; declared first, so that Mono prints a zero as ERR_OK
        NoError = ERR_OK,
        ERROR_SUCCESS = ERR_OK,
        ERR_OK = 0,
        // Error Code reserve for ISO Library
        ERR_ISO_READ_STREAM_FAIL = 101,
        ERR_ISO_WRITE_STREAM_FAIL = 102,
        ERR_ISO_READ_DSTREAM_FAIL = 103, // fail while read data from source
        ERR_ISO_NO_VALID_VOLUME = 104,
        ERR_ISO_VERIFY_FAIL_DIRECTORY = 105,
        ERR_ISO_VERIFY_FAIL_FILEDATA = 106,

        // Error Code reserve for UDF DVD Library
        ERR_UDF_DVD_READ_STREAM_FAIL = 111,
        ERR_UDF_DVD_WRITE_STREAM_FAIL = 112,
        ERR_UDF_DVD_READ_DSTREAM_FAIL = 113, // fail while read data from source
        ERR_UDF_DVD_MOUNT_UNHANDLED_EXCEPTION = 114,
        ERR_UDF_DVD_WRONG_TAG_ID = 115,
        ERR_UDF_DVD_UNSUPPORTED_PARTITION_TYPE = 116,
        ERR_UDF_DVD_UNSUPPORTED_ICB_STRATEGY = 117,
        ERR_UDF_DVD_INVALID_ICB_AD_TYPE = 118,
        ERR_UDF_DVD_INVALID_LAST_AD = 119,
        ERR_UDF_DVD_DIR_NO_ALLOCATIONS = 120,
        ERR_UDF_DVD_CREATE_UNHANDLED_EXCEPTION = 121,
        ERR_UDF_DVD_SRC_COPYLOCKED = 122,
        ERR_UDF_DVD_WRONG_CALCULATED_TARGET_LSN = 123,
        ERR_UDF_DVD_VERIFY_UNHANDLED_EXCEPTION = 124,
        ERR_UDF_DVD_VERIFY_FAIL_HEADER = 125,
        ERR_UDF_DVD_VERIFY_FAIL_DIRECTORY = 126,
        ERR_UDF_DVD_VERIFY_FAIL_FILEDATA = 127,
        ERR_UDF_DVD_SETPROPARA_UNHANDLED_EXCEPTION = 128,
        ERR_UDF_DVD_NONVIDEO_DISC = 129,
        ERR_UDF_DVD_USER_ABORT = 199,

        // Error Code reserve for UDF BluRay Library
        ERR_UDF_BD_READ_STREAM_FAIL = 201,
        ERR_UDF_BD_WRITE_STREAM_FAIL = 202,
        ERR_UDF_BD_READ_DSTREAM_FAIL = 203, // fail while read data from source  
        ERR_UDF_BD_MOUNT_UNHANDLED_EXCEPTION = 204,
        ERR_UDF_BD_NO_VALID_VOLUME = 205, 
        ERR_UDF_BD_UNSUPPORTED_UDF_BRIDGE = 206,
        ERR_UDF_BD_WRONG_TAG_ID = 207,
        ERR_UDF_BD_UNSUPPORTED_PARTITION_TYPE = 208,
        ERR_UDF_BD_UNSUPPORTED_ICB_STRATEGY = 209,
        ERR_UDF_BD_INVALID_ICB_AD_TYPE = 210,
        ERR_UDF_BD_INVALID_LAST_AD = 211,
        ERR_UDF_BD_DIR_NO_ALLOCATIONS = 212,
        ERR_UDF_BD_CREATE_UNHANDLED_EXCEPTION = 213,
        ERR_UDF_BD_SRC_COPYLOCKED = 214,
        ERR_UDF_BD_WRONG_CALCULATED_TARGET_LSN = 215,
        ERR_UDF_BD_VERIFY_UNHANDLED_EXCEPTION = 216,
        ERR_UDF_BD_VERIFY_FAIL_HEADER = 217,
        ERR_UDF_BD_VERIFY_FAIL_DIRECTORY = 218,
        ERR_UDF_BD_VERIFY_FAIL_FILEDATA = 219,
        ERR_UDF_BD_VERIFY_FAIL_MIRRORMETA = 220,
        ERR_UDF_BD_SETPROPARA_UNHANDLED_EXCEPTION = 221,
        ERR_UDF_BD_INSUFFICIENT_FILENAME_SEQ_NUM = 222,
        ERR_UDF_BD_USER_ABORT = 299
    }
}
