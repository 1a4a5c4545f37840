' Declares the dvdx.dll entry points and the numeric codes they return. dvdx or vcp_dvdx starts a
' worker thread inside the DLL and writes its number into threadNum. dvdx_progress, dvdx_result
' and dvdx_abort then take that same number. dvdx_check and dvdx_size take only a file name. Each
' group of constants belongs to the return value of one function, so a code has to be read against
' the call that produced it.
Namespace ZALBEREX
Module modZALBEREX

    ' vcp_dvdx return values
    Public Const DVDX_OK As Integer = 0
    Public Const DVDX_IP_FILENAME_TO_LONG As Integer = 1
    Public Const DVDX_OP_FILENAME_TO_LONG As Integer = 2
    Public Const DVDX_CANT_CREATE_WORKER_THREAD As Integer = 3
    Public Const DVDX_FINISHED_OR_ABORTED As Integer = 101

    ' dvdx_result return values
    Public Const DVDX_RESULT_SUCCESS As Integer = 0
    ''' <summary>
    ''' Several result codes share a value: 1 and 2 are each named twice, &amp;HE is both
    ''' NUM_EXTRA_ERROR_BASE and UNABLE_TO_ADD_PROTECTION_BASE, and &amp;HF is both SIG_ERROR and
    ''' ALREADY_PROTECTED. A returned number therefore cannot tell the two members of such a pair
    ''' apart.
    ''' </summary>
    Public Const DVDX_RESULT_CANT_OPEN_IP_FILE As Integer = 1
    Public Const DVDX_RESULT_CANT_OPEN_OP_FILE As Integer = 2
    Public Const DVDX_RESULT_INPUT_FILE_ERROR As Integer = 1
    Public Const DVDX_RESULT_OUTPUT_FILE_ERROR As Integer = 2
    Public Const DVDX_RESULT_MALLOC_ERROR As Integer = &H3
    Public Const DVDX_RESULT_READ_ERROR As Integer = &H4
    Public Const DVDX_RESULT_FILE_SYSTEM_ERROR As Integer = &H5
    Public Const DVDX_RESULT_INVALID_FILE_SET As Integer = &H6
    Public Const DVDX_RESULT_ISO_ERROR As Integer = &H7
    Public Const DVDX_RESULT_JOLIET_ERROR As Integer = &H8
    Public Const DVDX_RESULT_UDF_ERROR As Integer = &H9
    Public Const DVDX_RESULT_WRITE_ERROR As Integer = &HA
    Public Const DVDX_RESULT_VMG_IFO_ERROR As Integer = &HB
    Public Const DVDX_RESULT_VTS_IFO_ERROR_BASE As Integer = &HC
    Public Const DVDX_RESULT_VOB_LOCATION_ERROR_BASE As Integer = &HD
    Public Const DVDX_RESULT_NUM_EXTRA_ERROR_BASE As Integer = &HE
    Public Const DVDX_RESULT_UNABLE_TO_ADD_PROTECTION_BASE As Integer = &HE
    Public Const DVDX_RESULT_SIG_ERROR As Integer = &HF
    Public Const DVDX_RESULT_ALREADY_PROTECTED As Integer = &HF
    Public Const DVDX_RESULT_DONGLE_ERROR As Integer = &H10
    Public Const DVDX_RESULT_VMG_MENU_ERROR As Integer = &H11
    Public Const DVDX_RESULT_VTS_MENU_ERROR_BASE As Integer = &H12
    Public Const DVDX_GPS_INPUT_LBA_ERROR As Integer = &H13
    ''' <summary>
    ''' Written in decimal, 11 equals &amp;HB, the same value as DVDX_RESULT_VMG_IFO_ERROR.
    ''' </summary>
    Public Const DVDX_RESULT_MIN_VALUE As Integer = 11
    Public Const DVDX_RESULT_MAX_VALUE As Integer = &H6313
    Public Const DVDX_RESULT_ABORTED As Integer = &HFFFF
    ''' <summary>
    ''' The literal &amp;HFFFFFFFF is typed as Integer, so its value is -1, and a result of -1
    ''' matches this code.
    ''' </summary>
    Public Const DVDX_RESULT_STILL_ACTIVE As Integer = &HFFFFFFFF
    ''' <summary>
    ''' The warning codes lie above &amp;HFF0000, while the error codes stay below
    ''' DVDX_RESULT_MAX_VALUE of &amp;H6313. For example, MAX_W_VALUE is &amp;HFF6306, which is
    ''' WARNING_BASE plus &amp;H6306, and MIN_W_VALUE equals PRE_VMG_WARNING. A range test between
    ''' MIN_W_VALUE and MAX_W_VALUE therefore separates warnings from errors.
    ''' </summary>
    Public Const DVDX_RESULT_WARNING_BASE As Integer = &HFF0000
    Public Const DVDX_RESULT_PRE_VMG_WARNING As Integer = &HFF0001
    Public Const DVDX_RESULT_PRE_VTS_WARNING_BASE As Integer = &HFF0002
    Public Const DVDX_RESULT_VTS_1_WARNING As Integer = &HFF0003
    Public Const DVDX_RESULT_VOBU_WARNING_BASE As Integer = &HFF0004
    Public Const DVDX_RESULT_MENU_VOBU_WARNING_BASE As Integer = &HFF0005
    Public Const DVDX_RESULT_UNABLE_TO_PROTECT As Integer = &HFF0030
    Public Const DVDX_RESULT_MAPFILE_OPEN_ERROR As Integer = &HFF0041
    Public Const DVDX_RESULT_MAPFILE_WRITE_ERROR As Integer = &HFF0042
    Public Const DVDX_RESULT_MAP_BUFFER_ALLOC_ERROR As Integer = &HFF0043
    Public Const DVDX_RESULT_MIN_W_VALUE As Integer = &HFF0001
    Public Const DVDX_RESULT_MAX_W_VALUE As Integer = &HFF6306

    ' dvdx_size return values
    Public Const DVDX_SIZE_SUCCESS As Integer = 0
    Public Const DVDX_SIZE_INPUT_FILE_ERROR As Integer = 1
    Public Const DVDX_SIZE_NULL_POINTER_FOR_NEWSIZE As Integer = 2
    Public Const DVDX_SIZE_MALLOC_ERROR As Integer = &H3
    Public Const DVDX_SIZE_READ_ERROR As Integer = &H4
    Public Const DVDX_SIZE_FILE_SYSTEM_ERROR As Integer = &H5
    Public Const DVDX_SIZE_INVALID_FILE_SET As Integer = &H6
    Public Const DVDX_SIZE_ISO_ERROR As Integer = &H7
    Public Const DVDX_SIZE_JOLIET_ERROR As Integer = &H8
    Public Const DVDX_SIZE_UDF_ERROR As Integer = &H9
    Public Const DVDX_SIZE_NUM_EXTRA_ERROR_BASE As Integer = &HE
    Public Const DVDX_SIZE_SIG_ERROR As Integer = &HF
    Public Const DVDX_SIZE_ALREADY_PROTECTED As Integer = &HF

    ' dvdx_check return values
    Public Const DVDX_CHECK_RESULT_SUCCESS As Integer = 0
    Public Const DVDX_CHECK_RESULT_INPUT_FILE_ERROR As Integer = 1
    Public Const DVDX_CHECK_RESULT_MALLOC_ERROR As Integer = &H3
    Public Const DVDX_CHECK_RESULT_READ_ERROR As Integer = &H4
    Public Const DVDX_CHECK_RESULT_FILE_SYSTEM_ERROR As Integer = &H5
    Public Const DVDX_CHECK_RESULT_INVALID_FILE_SET As Integer = &H6
    Public Const DVDX_CHECK_RESULT_ISO_ERROR As Integer = &H7
    ''' <summary>
    ''' For dvdx_check, &amp;HF is named PROTECTED, the same value that the dvdx_result and
    ''' dvdx_size groups call ALREADY_PROTECTED.
    ''' </summary>
    Public Const DVDX_CHECK_RESULT_PROTECTED As Integer = &HF
    Public Const DVDX_CHECK_RESULT_DONGLE_ERROR As Integer = &H10

    ' dvdx_abort return values
    Public Const DVDX_ABORT_SUCESSFULL As Integer = 0
    Public Const DVDX_ABORT_ALREADY_FINISHED As Integer = 1
    Public Const DVDX_ABORT_NO_SUCH_THREAD As Integer = 2

    ''' <summary>
    ''' Each ByRef UInteger is passed as a pointer to an unsigned 32-bit variable, and the DLL fills
    ''' one part of its version into each.
    ''' </summary>
    Declare Function dvdx_version Lib "dvdx.dll" (ByRef ver1 As UInteger, ByRef ver2 As UInteger, ByRef ver3 As UInteger, ByRef ver4 As UInteger) As Integer

    ''' <summary>
    ''' Because these declarations have no charset modifier, their String arguments are marshaled as
    ''' ANSI null-terminated strings.
    ''' </summary>
    Declare Function dvdx_check Lib "dvdx.dll" (ByVal infile As String) As Integer
    ''' <summary>
    ''' newSize is ByRef Long, so the DLL receives the address of a 64-bit variable, the same type
    ''' as DestinationFileSize in modGlobal.
    ''' </summary>
    Declare Function dvdx_size Lib "dvdx.dll" (ByVal inFile As String, ByRef newSize As Long) As Integer

    ''' <summary>
    ''' threadNum is ByRef so the DLL can write the new thread number back into the caller's
    ''' UInteger.
    ''' </summary>
    Declare Function dvdx Lib "dvdx.dll" (ByVal inFile As String, ByVal outFile As String, ByRef threadNum As UInteger) As Integer
    ''' <summary>
    ''' vcp_dvdx differs from dvdx only by the layerBreak Integer, which is passed by value between
    ''' the two file names.
    ''' </summary>
    Declare Function vcp_dvdx Lib "dvdx.dll" (ByVal inFile As String, ByVal layerBreak As Integer, ByVal outFile As String, ByRef threadNum As UInteger) As Integer
    ''' <summary>
    ''' The progress, result and abort calls take threadNum by value, and it must be the number
    ''' written back by dvdx or vcp_dvdx.
    ''' </summary>
    Declare Function dvdx_progress Lib "dvdx.dll" (ByVal threadNum As UInteger) As Integer
    Declare Function dvdx_result Lib "dvdx.dll" (ByVal threadNum As UInteger) As Integer
    Declare Function dvdx_abort Lib "dvdx.dll" (ByVal threadNum As UInteger) As Integer

    ''' <summary>
    ''' These calls return a bare Integer, and none of the constant groups above defines what its
    ''' values mean.
    ''' </summary>
    Declare Function dvdx_conv_rem Lib "dvdx.dll" () As Integer
    Declare Function dvdx_serial_inc Lib "dvdx.dll" (ByVal inFile As String) As Integer
    Declare Function dvdx_burn_rem Lib "dvdx.dll" () As Integer
    Declare Function dvdx_burn_inc Lib "dvdx.dll" () As Integer
    Declare Function dvdx_dong_offset Lib "dvdx.dll" (ByVal n As Integer) As Integer

End Module
End Namespace
