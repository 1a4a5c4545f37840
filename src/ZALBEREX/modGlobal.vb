' Holds application-wide constants and shared mutable state: titles, two Long size constants,
' remembered folders, the source and destination paths, and a worker thread number with an abort
' flag.
Namespace ZALBEREX
Module modGlobal

    Public Const VCPXTITLE As String = "CopyLock"
    Public Const VCPXMSGTITLE As String = "CopyLock Message"

    Public Const DVD5 As Long = 2298368
    Public Const DVD9 As Long = 4173824
    Public VerStr As String
    Public LastFolder As String
    Public StoreFolder As String

    Public SourcePathFile As String = ""
    Public DestinationPathFile As String = ""
    Public DestinationFileSize As Long = 0

    ''' <summary>
    ''' ThreadNum is a UInteger, the same type as the ByRef threadNum parameter of dvdx and
    ''' vcp_dvdx, so it can be passed to them directly.
    ''' </summary>
    Public ThreadNum As UInteger = 0
    Public AbortFlag As Boolean = False

End Module
End Namespace
