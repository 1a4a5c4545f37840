' Drives a single-window tool that checks a chosen DVD image with a native engine, projects the
' size of the protected output, and runs the conversion while polling progress and appending to a
' run log. The source picker must succeed before the destination picker and Go become usable, and
' the destination picker reads DestinationFileSize, which only the source picker sets. cmdGo_Click
' starts vcp_dvdx, polls dvdx_progress with Application.DoEvents so cmdAbort_Click can set the
' shared AbortFlag, then maps dvdx_result to bar text and log lines. A timer re-reads dongle data
' and re-gates every control from the selection texts shown in the source and destination bars,
' and setUsage redraws the usage meter after each read.
Imports System.IO
Imports System.Threading
Imports Microsoft.Win32

Namespace ZALBEREX
Public Class frmMain
    ''' <summary>
    ''' Folder the running program was loaded from; ShowHelp builds the help file path from it.
    ''' </summary>
    Public appPath As String = System.AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Data folder for the log, filled in by frmMain_Load with a trailing separator; it is empty
    ''' until Load runs.
    ''' </summary>
    Public m_DataPath As String = ""
    ''' <summary>
    ''' Passed as the second argument to vcp_dvdx on each run; it starts at 0.
    ''' </summary>
    Public m_LayerBreak As Integer = 0

    ''' <summary>
    ''' True only when both a source and a destination path are non-empty; the browse handlers and
    ''' txtLB_TextChanged assign cmdGo.Enabled from this result.
    ''' </summary>
    Private Function CheckGoButton() As Boolean
        If (SourcePathFile <> "") And (DestinationPathFile <> "") Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Lets the user pick the source image and validates it with dvdx_check. On success it projects
    ''' the output size, warns about disc capacity and fills both capacity bars. Any check failure
    ''' clears the selection and the source bar text, which tmrDongle_Tick reads to keep the
    ''' destination and Go controls disabled.
    ''' </summary>
    Private Sub cmdBrowseSource_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBrowseSource.Click

        With ofdSource
            .Filter = "DVD Images (*.iso,*.img,*.nrg, *.udf)|*.iso;*.img;*.nrg;*.udf|All Files (*.*)|*.*"
            .CheckFileExists = True
            .FileName = ""
            ' LastFolder comes from the registry on load and is updated below after each accepted
            ' pick.
            .InitialDirectory = LastFolder
            .Title = "Please Select DVD Image file"
            ' On cancel, an earlier valid source stays selected; only when no source has been
            ' chosen yet are the downstream controls forced off.
            If .ShowDialog() = DialogResult.Cancel Then
                If SourcePathFile = "" Then
                    cmdBrowseDestination.Enabled = False
                    cmdGo.Enabled = False
                End If
                Exit Sub
            End If
            SourcePathFile = .FileName
        End With

        ' The path returned by GetShortFileName is what dvdx_check and FileLen receive; dvdx_size
        ' below gets the original path.
        Dim shortPath As String = GetShortFileName(SourcePathFile)

        ' Remembers the picked file's folder both in the registry and in LastFolder so the next
        ' dialog opens there, even if the check below rejects the file.
        WriteToRegistry(RegistryHive.CurrentUser, REGBASE, "LastFolder", GetPathFromPathFile(ofdSource.FileName))
        LastFolder = GetPathFromPathFile(ofdSource.FileName)
        FpbSource.BarText = GetFilenameFromPathFile(ofdSource.FileName)
        FpbDest.BarBackColor = SystemColors.Window

        cmdBrowseDestination.Enabled = True
        BrowseDestinationToolStripMenuItem.Enabled = True
        If DestinationPathFile <> "" Then
            cmdGo.Enabled = True
        End If
        ' Resets the progress bar to an empty 0 % state so a previous run's result colours and
        ' text do not stay on screen for the new source.
        FpbProgress.BarText = "0 %"
        FpbProgress.BarForeColor = Color.FromArgb(208, 227, 235)
        FpbProgress.BarDividerColor = Color.FromArgb(104, 113, 235)
        FpbProgress.Value = FpbProgress.MainMin

        Dim rv As Integer = 0
        ' Only DVDX_CHECK_RESULT_SUCCESS lets the method continue. Every other result, including
        ' unknown codes caught by Case Else, shows a message and runs the same reset: the source
        ' path, dialog file name and bar text are cleared, and destination browsing and Go are
        ' disabled.
        rv = dvdx_check(shortPath)
        Select Case rv
            Case DVDX_CHECK_RESULT_SUCCESS
                ' do nothing file ok
            Case DVDX_CHECK_RESULT_INPUT_FILE_ERROR, DVDX_CHECK_RESULT_READ_ERROR
                Mbox.MBox(Me, "ERROR!" + vbCrLf + vbCrLf + "Checking ISO Image File." + vbCrLf + "Can't open or read :-" & vbCrLf & GetFilenameFromPathFile(ofdSource.FileName) + vbCrLf + vbCrLf + "File will not be processed (Result Code " + CStr(rv) + ").", Mbox.mbStyle.mbCritical, "CopyLock Message")
                SourcePathFile = ""
                ofdSource.FileName = ""
                FpbSource.BarText = ""
                cmdBrowseDestination.Enabled = False
                BrowseDestinationToolStripMenuItem.Enabled = False
                cmdGo.Enabled = False
                Exit Sub
            Case DVDX_CHECK_RESULT_MALLOC_ERROR
                Mbox.MBox(Me, "ERROR!" + vbCrLf + vbCrLf + "Checking ISO Image File :-" & vbCrLf + GetFilenameFromPathFile(ofdSource.FileName) + vbCrLf + vbCrLf + "Can't allocate required memory (Result Code " + CStr(rv) + ")." & vbCrLf & "File will not be processed.", Mbox.mbStyle.mbCritical, "CopyLock Message")
                SourcePathFile = ""
                ofdSource.FileName = ""
                FpbSource.BarText = ""
                cmdBrowseDestination.Enabled = False
                BrowseDestinationToolStripMenuItem.Enabled = False
                cmdGo.Enabled = False
                Exit Sub
            Case DVDX_CHECK_RESULT_FILE_SYSTEM_ERROR
                Mbox.MBox(Me, "ERROR!" + vbCrLf + vbCrLf + "Checking ISO Image File :-" & vbCrLf + GetFilenameFromPathFile(ofdSource.FileName) + vbCrLf + "Error in file system (Result Code " + CStr(rv) + ")." & vbCrLf & "File will not be processed.", Mbox.mbStyle.mbCritical, "CopyLock Message")
                SourcePathFile = ""
                ofdSource.FileName = ""
                FpbSource.BarText = ""
                cmdBrowseDestination.Enabled = False
                BrowseDestinationToolStripMenuItem.Enabled = False
                cmdGo.Enabled = False
                Exit Sub
            Case DVDX_CHECK_RESULT_INVALID_FILE_SET
                Mbox.MBox(Me, "ERROR!" + vbCrLf + vbCrLf + "Checking ISO Image File." & vbCrLf & GetFilenameFromPathFile(ofdSource.FileName) + vbCrLf + "Error invalid file set (Result Code " + CStr(rv) + ")." & vbCrLf & "File will not be processed.", Mbox.mbStyle.mbCritical, "CopyLock Message")
                SourcePathFile = ""
                ofdSource.FileName = ""
                FpbSource.BarText = ""
                cmdBrowseDestination.Enabled = False
                BrowseDestinationToolStripMenuItem.Enabled = False
                cmdGo.Enabled = False
                Exit Sub
            Case DVDX_CHECK_RESULT_ISO_ERROR
                Mbox.MBox(Me, "ERROR!" + vbCrLf + vbCrLf + "Checking ISO Image File." & vbCrLf & GetFilenameFromPathFile(ofdSource.FileName) + vbCrLf + "Error in ISO file system (Result Code " + CStr(rv) + ")." & vbCrLf & "File will not be processed.", Mbox.mbStyle.mbCritical, "CopyLock Message")
                SourcePathFile = ""
                ofdSource.FileName = ""
                FpbSource.BarText = ""
                cmdBrowseDestination.Enabled = False
                BrowseDestinationToolStripMenuItem.Enabled = False
                cmdGo.Enabled = False
                Exit Sub
            ' An image the engine reports as already protected gets an exclamation rather than a
            ' critical message, but is reset the same way.
            Case DVDX_CHECK_RESULT_PROTECTED
                Mbox.MBox(Me, "ISO Image File :-" & vbCrLf & GetFilenameFromPathFile(ofdSource.FileName) & vbCrLf & "is already protected by Patronus." + vbCrLf + vbCrLf + "File will not be processed.", Mbox.mbStyle.mbExclamation, "CopyLock Message")
                SourcePathFile = ""
                ofdSource.FileName = ""
                FpbSource.BarText = ""
                cmdBrowseDestination.Enabled = False
                BrowseDestinationToolStripMenuItem.Enabled = False
                cmdGo.Enabled = False
                Exit Sub
            ' Result code 16 gets its own message text but the same reset as the other failures.
            Case 16
                Mbox.MBox(Me, "ISO Image File :-" & vbCrLf & GetFilenameFromPathFile(ofdSource.FileName) & vbCrLf & "Dongle Check Error." + vbCrLf + vbCrLf + "File will not be processed.", Mbox.mbStyle.mbExclamation, "CopyLock Message")
                SourcePathFile = ""
                ofdSource.FileName = ""
                FpbSource.BarText = ""
                cmdBrowseDestination.Enabled = False
                BrowseDestinationToolStripMenuItem.Enabled = False
                cmdGo.Enabled = False
                Exit Sub
            Case Else
                Mbox.MBox(Me, "ERROR!" + vbCrLf + vbCrLf + "Checking ISO Image File :-" & vbCrLf + GetFilenameFromPathFile(ofdSource.FileName) + vbCrLf + vbCrLf + "File will not be processed (Result Code " + CStr(rv) + ").", Mbox.mbStyle.mbCritical, "CopyLock Message")
                SourcePathFile = ""
                ofdSource.FileName = ""
                FpbSource.BarText = ""
                cmdBrowseDestination.Enabled = False
                BrowseDestinationToolStripMenuItem.Enabled = False
                cmdGo.Enabled = False
                Exit Sub
        End Select

        Dim projectedSize As Long = 0
        Dim sourceSize As Long = 0

        Dim sourceBytes As Int64 = 0

        ' FileLen gives the source size in bytes, and dvdx_size fills projectedSize by reference
        ' with the projected output size in bytes.
        sourceBytes = FileLen(shortPath)
        rv = dvdx_size(SourcePathFile, projectedSize)
        ' DestinationFileSize keeps the byte count, which cmdBrowseDestination_Click later
        ' compares with the destination drive's free space.
        DestinationFileSize = projectedSize

        ' Converts bytes to 2048-byte sectors. VB's / yields a Double that is rounded back into
        ' the Long, so 1,000,000,000 bytes gives 488281.25 and stores 488281.
        projectedSize = projectedSize / 2048
        SetCapacityBar(fbbDest, projectedSize)

        ' Warns when a source that fits DVD5 is projected past DVD5 but still within DVD9. Both
        ' sides are in 2048-byte sectors, with the source side compared as an unrounded Double.
        If ((sourceBytes / 2048 <= DVD5) And (projectedSize > DVD5 And projectedSize <= DVD9)) Then
            Mbox.MBox(Me, "WARNING!" + vbCrLf + vbCrLf + "Projected Protected ISO Image" + vbCrLf + "is larger than DVD5. Patronus" + vbCrLf + "can make the image file, but you" + vbCrLf + "will need to Burn it to DVD9 disc.", Mbox.mbStyle.mbWarning, "CopyLock Message")
        End If

        ' Warns when a source that lies between DVD5 and DVD9 is projected past DVD9.
        If ((sourceBytes / 2048 > DVD5 And sourceBytes / 2048 <= DVD9) And projectedSize > DVD9) Then
            Mbox.MBox(Me, "WARNING!" + vbCrLf + vbCrLf + "Projected Protected ISO Image" + vbCrLf + "is larger than DVD9. Patronus" + vbCrLf + "can make the image file, but you" + vbCrLf + "may not be able to Burn it to DVD.", Mbox.mbStyle.mbWarning, "CopyLock Message")
        ' Any other projection above 4173824 sectors, whatever the source size, gets the same
        ' warning, shown once.
        ElseIf projectedSize > DVD9 Then
            Mbox.MBox(Me, "WARNING!" + vbCrLf + vbCrLf + "Projected Protected ISO Image" + vbCrLf + "is larger than DVD9. Patronus" + vbCrLf + "can make the image file, but you" + vbCrLf + "may not be able to Burn it to DVD.", Mbox.mbStyle.mbWarning, "CopyLock Message")
        End If

        ' The source bar uses the byte count rounded to sectors in the same way as the projection.
        sourceSize = sourceBytes

        sourceSize = sourceSize / 2048
        SetCapacityBar(fbbSource, sourceSize)

        cmdGo.Enabled = CheckGoButton()
    End Sub

    ''' <summary>
    ''' Draws a stacked capacity bar for a size given in sectors, with segment values as percentages
    ''' of DVD9. In every branch the segments add up to 110, and the last, control-coloured segment
    ''' takes whatever the used part leaves.
    ''' </summary>
    Private Sub SetCapacityBar(ByVal CB As FBB, ByVal sizeInSectors As Long)
        Dim usedD As Long = 0


        ' The label is in whole megabytes, truncated: 488281 sectors is 999,999,488 bytes, about
        ' 953.67, and is shown as 953 MBytes.
        CB.BarText = CStr(Int((sizeInSectors * 2048) / (1024 * 1024))) & " MBytes"

        ' Up to DVD5 only green is drawn. For example, half of DVD9 gives usedD 50, so green is 50
        ' and the empty remainder is 60.
        If sizeInSectors <= DVD5 Then
            '2 bars dvd5
            CB.NumBars = 2
            CB.BarBackColor(0) = Color.FromArgb(&HA6, &HEC, &H90)   'green
            CB.BarBackColor(1) = SystemColors.Control
            usedD = sizeInSectors * 100 / DVD9
            CB.BarValue(1) = 110 - usedD
            CB.BarValue(0) = usedD
        ElseIf sizeInSectors <= DVD9 Then
            '3 bars dvd5 smaller than 55%
            CB.NumBars = 3
            CB.BarBackColor(0) = Color.FromArgb(&HA6, &HEC, &H90)   'green
            CB.BarBackColor(1) = Color.FromArgb(&HFD, &HF8, &H71)   'yellow
            CB.BarBackColor(2) = SystemColors.Control
            ' Between DVD5 and DVD9, green is pinned at 55 and yellow takes the rest of the used
            ' percentage. At 80 % of DVD9 that gives 55 green, 25 yellow and 30 empty.
            usedD = sizeInSectors * 100 / DVD9
            CB.BarValue(2) = 110 - usedD
            CB.BarValue(1) = usedD - 55
            CB.BarValue(0) = 55
        ElseIf sizeInSectors <= 4591206 Then
            '4 bars with dvd5 larger than 55%
            CB.NumBars = 4
            CB.BarBackColor(0) = Color.FromArgb(&HA6, &HEC, &H90)   'green
            CB.BarBackColor(1) = Color.FromArgb(&HFD, &HF8, &H71)   'yellow
            CB.BarBackColor(2) = Color.FromArgb(&HFD, &H63, &H6E)   'red
            CB.BarBackColor(3) = SystemColors.Control
            usedD = sizeInSectors * 100 / DVD9
            CB.BarValue(3) = 110 - usedD
            CB.BarValue(2) = usedD - 100
            CB.BarValue(1) = 45
            CB.BarValue(0) = 55
        Else
            '3 bars just dvd5 bar and dvd9 larger than ? (estimate 90%)
            CB.NumBars = 3
            ' Beyond that limit the bar stops scaling, and a fixed 55/45/10 split marks an
            ' oversize image with no empty segment.
            CB.BarBackColor(0) = Color.FromArgb(&HA6, &HEC, &H90)   'green
            CB.BarBackColor(1) = Color.FromArgb(&HFD, &HF8, &H71)   'yellow
            CB.BarBackColor(2) = Color.FromArgb(&HFD, &H63, &H6E)   'red
            CB.BarValue(2) = 10
            CB.BarValue(1) = 45
            CB.BarValue(0) = 55
        End If
        ' Invalidate forces a repaint so the new segment values appear immediately.
        CB.Invalidate()
    End Sub

    ''' <summary>
    ''' Lets the user name the output file and remembers its folder. It then warns when the
    ''' destination drive lacks room for the projected size worked out by the source check.
    ''' </summary>
    Private Sub cmdBrowseDestination_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBrowseDestination.Click
    
        With sfdDestination
            .Title = "Please Specify Destination Image File"
            .Filter = "VCP Images (*.vcp)|*.vcp|All Files (*.*)|*.*"
            ' Kept False, as in the designer, so that a new file name can be typed.
            .CheckFileExists = False
            ' StoreFolder is kept apart from LastFolder so the source and output dialogs each
            ' reopen in their own last folder.
            .InitialDirectory = StoreFolder
            If .ShowDialog() = DialogResult.Cancel Then
                Exit Sub
            End If
            DestinationPathFile = .FileName
        End With
        WriteToRegistry(RegistryHive.CurrentUser, REGBASE, "StoreFolder", GetPathFromPathFile(sfdDestination.FileName))
        StoreFolder = GetPathFromPathFile(sfdDestination.FileName)
        FpbDest.BarText = GetFilenameFromPathFile(sfdDestination.FileName)
        ' Go is enabled straight away, then re-evaluated by CheckGoButton at the end of the
        ' method.
        cmdGo.Enabled = True
        FpbProgress.BarBackColor = SystemColors.Window

        Dim destFreeSpace As Long = 0
        Dim aDrive As DriveInfo
        ' Finds the drive whose root text equals the volume part of the destination path. If none
        ' matches, destFreeSpace stays 0 and the warning below fires for any non-negative required
        ' size.
        For Each aDrive In DriveInfo.GetDrives

            If aDrive.RootDirectory.ToString() = GetVolumeFromPathFile(DestinationPathFile) Then
                destFreeSpace = aDrive.AvailableFreeSpace()
                Exit For
            End If
        Next

        ' Equal free space also counts as too little, so 5,000 bytes required with exactly 5,000
        ' free still warns. The warning does not block the run.
        If destFreeSpace <= DestinationFileSize Then
            Mbox.MBox(Me, "WARNING!" & vbCrLf & vbCrLf & "Not enough space on destination Disk" & vbCrLf & "to write protected ISO image." & vbCrLf & vbCrLf & "Required space is " & CStr(DestinationFileSize) & " bytes" & vbCrLf & "Available space is " & CStr(destFreeSpace) & " bytes", Mbox.mbStyle.mbWarning, "CopyLock Message")
        End If

        cmdGo.Enabled = CheckGoButton()
    End Sub

    ''' <summary>
    ''' Returns the text of SupportMessage.txt next to the executable, decoded by
    ''' ConvertByteArrayToString, for appending to the dongle messages. Any exception, such as a
    ''' missing file, yields an empty string so those dialogs still appear.
    ''' </summary>
    Private Function GetSupportMessage() As String
        Try
            Dim supportFile As String = TrailingSlash(System.AppDomain.CurrentDomain.BaseDirectory) + "SupportMessage.txt"
            Dim aFil As New System.IO.FileStream(supportFile, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            Dim aBuf(aFil.Length) As Byte
            aFil.Read(aBuf, 0, aFil.Length)
            aFil.Close()
            aFil.Dispose()
            Return ConvertByteArrayToString(aBuf)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Checks the dongle first, then sets up the version text, saved folders, data folder and bar
    ''' defaults. It ends by starting the timer that keeps re-checking the dongle.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim wp As System.Security.Principal.WindowsPrincipal

        wp = New System.Security.Principal.WindowsPrincipal(System.Security.Principal.WindowsIdentity.GetCurrent)
        Dim regError As String = ""

        ' After ReadDongleData, an allowed count of -2 is reported as a read error and -3 as
        ' expiry. Those states and a used-up quota all disable source browsing before the user can
        ' start.
        ReadDongleData()

        If NumProcessesAllowed = -2 Then
            Mbox.MBox(Me, "There has been an error reading Dongle information." & vbCrLf & vbCrLf & vbCrLf & GetSupportMessage(), Mbox.mbStyle.mbExclamation, "CopyLock Message")
            cmdBrowseSource.Enabled = False
            FpbSource.Enabled = False
            FpbSource.BarText = ""
            FpbSource.BarBackColor = SystemColors.Control
            FpbDest.BarBackColor = SystemColors.Control
        ElseIf NumProcessesAllowed = -3 Then
            Mbox.MBox(Me, "Your Dongle has expired." & vbCrLf & vbCrLf & vbCrLf & GetSupportMessage(), Mbox.mbStyle.mbExclamation, "CopyLock Message")
            cmdBrowseSource.Enabled = False
            FpbSource.Enabled = False
            FpbSource.BarText = ""
            FpbSource.BarBackColor = SystemColors.Control
            FpbDest.BarBackColor = SystemColors.Control
        ElseIf NumProcessesDone >= NumProcessesAllowed Then
            Mbox.MBox(Me, "You have processed " + CStr(NumProcessesDone) + " of " + CStr(NumProcessesAllowed) + " images." & vbCrLf & "You are not allowed to Process any more!" + vbCrLf + vbCrLf + GetSupportMessage(), Mbox.mbStyle.mbExclamation, "CopyLock Message")
            cmdBrowseSource.Enabled = False
            FpbSource.Enabled = False
            FpbSource.BarText = ""
            FpbSource.BarBackColor = SystemColors.Control
            FpbDest.BarBackColor = SystemColors.Control
        End If
        setUsage()

        ' Takes the assembly file version and rebuilds it from its dot-separated parts, passing
        ' the fourth part through NumToStringWLZ. The version needs at least four parts for
        ' versionStrings(3) to exist.
        VerStr = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileVersion
        Dim versionStrings() As String = {""}
        versionStrings = VerStr.Split(".")
        VerStr = versionStrings(0) + "." + versionStrings(1) + "." + versionStrings(2) + "." + NumToStringWLZ(versionStrings(3), 1)

        Me.Text = "CopyLock"

        'This should check to see if exe has been run before. 
        'If not, creates registry key.

        MakeKeys()
        ' RegValue returns Nothing when the value is absent, as on a first run. The drive root
        ' default is then both saved and used.
        LastFolder = RegValue(RegistryHive.CurrentUser, REGBASE, "LastFolder", regError)
        If LastFolder Is Nothing Then
            WriteToRegistry(RegistryHive.CurrentUser, REGBASE, "LastFolder", "c:\")
            LastFolder = "c:\"
        End If
        StoreFolder = RegValue(RegistryHive.CurrentUser, REGBASE, "StoreFolder", regError)
        If StoreFolder Is Nothing Then
            WriteToRegistry(RegistryHive.CurrentUser, REGBASE, "StoreFolder", "c:\")
            StoreFolder = "c:\"
        End If


        FpbProgress.MainMax = 100
        FpbProgress.MainMin = 0
        FpbProgress.Value = FpbProgress.MainMin

        ' The log folder sits under the machine-wide application data folder and is created if
        ' missing, so later FileStream appends have a directory.
        m_DataPath = TrailingSlash(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData)) + "Fentafen Tech\CopyLock\"
        If Not System.IO.Directory.Exists(m_DataPath) Then System.IO.Directory.CreateDirectory(m_DataPath)


        ' Show Log is offered only once a log exists; cmdGo_Click enables it after writing one.
        If System.IO.File.Exists(TrailingSlash(m_DataPath) + "CopyLock.log") Then
            cmdShowLog.Enabled = True
        Else
            cmdShowLog.Enabled = False
        End If

        ' Both capacity bars start as a single bar in the progress bar's font until SetCapacityBar
        ' redraws them.
        fbbSource.Font = FpbProgress.Font
        fbbSource.NumBars = 1
        fbbSource.BarValue(0) = 1

        fbbDest.Font = FpbProgress.Font
        fbbDest.NumBars = 1
        fbbDest.BarValue(0) = 1


        FpbProgress.BarText = "0 %"
        FpbProgress.BarForeColor = Color.FromArgb(208, 227, 235)
        FpbProgress.BarDividerColor = Color.FromArgb(104, 113, 235)
        FpbProgress.Value = FpbProgress.MainMin

        ' The timer is started last so that its first tick runs with controls and folders already
        ' set up.
        tmrDongle.Enabled = True

    End Sub

    ''' <summary>
    ''' Pairs a start index with a length.
    ''' </summary>
    Public Structure LINEBREAK
        Dim lbStartIdx As Integer
        Dim lbLength As Integer
    End Structure

    ''' <summary>
    ''' Redraws the usage meter from the dongle counts. Used conversions are drawn in the red fore
    ''' colour over a green background while any remain; once none remain, the background is also
    ''' red.
    ''' </summary>
    Private Sub setUsage()
        fpbUsageMeter.BarForeColor = Color.FromArgb(&HFF, &H63, &H6B)
        fpbUsageMeter.BarDividerColor = Color.FromArgb(&H70, 0, 0)
        If NumProcessesAllowed > NumProcessesDone Then
            fpbUsageMeter.BarBackColor = Color.FromArgb(&HA5, &HEF, &H94)
        Else
            fpbUsageMeter.BarBackColor = fpbUsageMeter.BarForeColor
        End If

        fpbUsageMeter.BarTextForeColor = Color.Black

        ' Builds 0xFF or 0xFF00 or 0xFF0000 or 0x7F000000, which is 0x7FFFFFFF (2147483647), the
        ' same value that cmdGo_Click and cmdAbout_Click report as Unlimited.
        Dim r As UInt32 = &HFF
        r = (r Or (&HFF00UL And &HFF00UL))
        r = (r Or (&HFF0000UL And &HFF0000UL))
        r = (r Or (&HFF000000UL And &H7F000000UL))

        ' The error and expiry states show a full ten-step meter with a label instead of counts.
        If NumProcessesAllowed = -2 Then
            fpbUsageMeter.MainMax = 10
            fpbUsageMeter.MainMin = 0
            fpbUsageMeter.BarText = "Dongle Error"
            fpbUsageMeter.Value = fpbUsageMeter.MainMax
        ElseIf NumProcessesAllowed = -3 Then
            fpbUsageMeter.MainMax = 10
            fpbUsageMeter.MainMin = 0
            fpbUsageMeter.BarText = "Dongle Expired"
            fpbUsageMeter.Value = fpbUsageMeter.MainMax
        ElseIf NumProcessesAllowed <> r Then
            fpbUsageMeter.MainMax = NumProcessesAllowed
            fpbUsageMeter.MainMin = 0
            fpbUsageMeter.BarText = NumProcessesDone.ToString & " of " & NumProcessesAllowed.ToString
            fpbUsageMeter.Value = NumProcessesDone
        Else
            fpbUsageMeter.MainMax = 10
            fpbUsageMeter.MainMin = 0
            fpbUsageMeter.BarText = CStr(NumProcessesDone)
            fpbUsageMeter.Value = fpbUsageMeter.MainMin
        End If

    End Sub

    ''' <summary>
    ''' Runs one conversion synchronously on the UI thread. It logs a header, starts the engine and
    ''' polls progress until the run is done or aborted. It then maps the result to bar colours and
    ''' text and logs finishing stats from a fresh dongle read.
    ''' </summary>
    Private Sub cmdGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGo.Click
        ' The timer is paused for the whole run. Its tick re-enables browse buttons from the bar
        ' texts, which could otherwise happen during the DoEvents calls below.
        tmrDongle.Enabled = False

        Dim rv As Integer
        Dim lastP As Integer

        Dim output As String
        Dim LogString As String = ""
        Dim nowDT As String
        Dim aFil As System.IO.FileStream
        Dim inFile As String
        Dim version(3) As UInt32
        Dim vStr As String

        ' dvdx_version fills its four arguments by reference, and they are joined with dots for
        ' the log header.
        dvdx_version(version(0), version(1), version(2), version(3))

        vStr = CStr(version(0)) + "." + _
               CStr(version(1)) + "." + _
               CStr(version(2)) + "." + _
               CStr(version(3))

        output = "Version Info" + vbCrLf
        ' Append mode creates the log if it is missing. The header is written and the stream
        ' closed before the engine starts, so the start of a run is on disk even if the run later
        ' fails.
        aFil = New System.IO.FileStream(TrailingSlash(m_DataPath) + "CopyLock.log", System.IO.FileMode.Append)
        output = output + "CopyLock GUI" + vbTab & vbTab & vbTab & "V" + VerStr + vbCrLf
        output = output + "CopyLock Engine" + vbTab & vbTab & "V" + vStr


        output = output + vbCrLf
        output = output + vbCrLf
        output = output + "Starting Stats" + vbCrLf
        output = output + "--------------" + vbCrLf
        output = output + vbCrLf
        ' An allowed count of Int32.MaxValue is printed as Unlimited.
        If NumProcessesAllowed = System.Int32.MaxValue Then
            output = output + "Allowed Conversions" + vbTab + "Unlimited" & vbCrLf
        Else
            output = output + "Allowed Conversions" + vbTab + CStr(NumProcessesAllowed) & vbCrLf
        End If
        output = output + "Successful Conversions " + vbTab + CStr(NumProcessesDone) & vbCrLf
        output = output + "Failed Conversions" + vbTab & vbTab & CStr(NumProcessesFailed) & vbCrLf

        LogString = LogString + vbCrLf
        LogString = LogString + vbCrLf
        LogString = LogString + "----------------------------------------------------------------------"
        LogString = LogString + vbCrLf
        LogString = LogString + vbCrLf


        LogString = LogString + output
        LogString = LogString + vbCrLf
        LogString = LogString + vbCrLf
        LogString = LogString + "Source ISO :" + vbTab & vbTab & SourcePathFile & vbCrLf
        LogString = LogString + "Destination ISO :" + vbTab & vbTab & DestinationPathFile & vbCrLf
        
        ' The zzz format yields the local UTC offset, for example +05:30. A zero offset prints as
        ' (GMT) and any other as, for example, (GMT +05:30), with the closing bracket coming from
        ' the literal in the format string.
        nowDT = Format(Now(), "zzz")
        If nowDT = "+00:00" Then
            nowDT = Format(Now(), "dddd, d MMM yyyy HH:mm:ss ") + "(GMT)"
        Else
            nowDT = Format(Now(), "dddd, d MMM yyyy HH:mm:ss ") + "(GMT " + Format(Now(), "zzz)")
        End If

        LogString = LogString + "Conversion Started : " + vbTab + nowDT & vbCrLf

        ' Locks the inputs for the run and swaps Go for Abort; cmdAbort_Click and the end of this
        ' method restore them.
        cmdHelp.Enabled = False
        cmdAbout.Enabled = False
        cmdBrowseSource.Enabled = False
        FpbSource.BarBackColor = SystemColors.Control
        FpbSource.BarTextForeColor = SystemColors.GrayText
        cmdBrowseDestination.Enabled = False
        FpbDest.BarBackColor = SystemColors.Control
        FpbDest.BarTextForeColor = SystemColors.GrayText
        cmdGo.Visible = False
        cmdAbort.Visible = True

        FpbProgress.BarForeColor = Color.FromArgb(208, 227, 235)
        FpbProgress.BarDividerColor = Color.FromArgb(104, 113, 235)
        ' Writes the header, then clears LogString so that from here it collects only the result
        ' lines.
        aFil.Write(ConvertStringToByteArray(LogString), 0, LogString.Length)
        aFil.Close()
        LogString = ""
        ' The engine gets the dialog's full file name, not the path used for checking.
        inFile = ofdSource.FileName

        ' AbortFlag is reset before each run. cmdAbort_Click sets it, and the loop below sees it
        ' once DoEvents returns.
        AbortFlag = False
        ' Makes the executable's folder the working directory just before the engine call.
        Directory.SetCurrentDirectory(GetPathFromPathFile(System.Reflection.Assembly.GetExecutingAssembly().Location))
        'run physical
        ' A non-zero return means the engine did not start. The polling loop is skipped and only
        ' this line is logged.
        rv = vcp_dvdx(inFile, m_LayerBreak, DestinationPathFile, ThreadNum)
        If rv <> DVDX_OK Then
            FpbProgress.BarText = "Failed to start, return code is " & CStr(rv)
            LogString = LogString + "Failed to start, return code is " & CStr(rv) & vbCrLf
            FpbProgress.BarForeColor = Color.FromArgb(&HFD, &H63, &H6E)
            FpbProgress.BarDividerColor = Color.FromArgb(&HB6, 0, 2)
        Else
            Dim pcnt As Integer
            pcnt = 0
            ' Polls every 250 ms. Values from 0 to 100 update the bar, and the loop continues
            ' while the read taken after the sleep is below 101. DoEvents lets Abort clicks and
            ' repaints run in between.
            While pcnt < 101
                pcnt = dvdx_progress(ThreadNum)
                If pcnt < 101 And pcnt > -1 Then
                    FpbProgress.Value = pcnt
                    FpbProgress.BarText = CStr(pcnt) & " %"
                End If
                Application.DoEvents()
                Thread.Sleep(250)
                pcnt = dvdx_progress(ThreadNum)
                If AbortFlag Then
                    Exit While
                End If
            End While

            ' dvdx_result is read once polling stops, and an abort overrides whatever it returns
            ' with DVDX_RESULT_ABORTED.
            rv = dvdx_result(ThreadNum)
            nowDT = Format(Now(), "zzz")
            If nowDT = "+00:00" Then
                nowDT = Format(Now(), "dddd, d MMM yyyy HH:mm:ss ") + "(GMT)"
            Else
                nowDT = Format(Now(), "dddd, d MMM yyyy HH:mm:ss ") + "(GMT " + Format(Now(), "zzz)")
            End If
            LogString = LogString + "Conversion Finished : " + vbTab + nowDT + vbCrLf + vbCrLf
            LogString = LogString + "Result : " + vbTab & vbTab
            If AbortFlag Then rv = DVDX_RESULT_ABORTED


            If rv = DVDX_RESULT_SUCCESS Then
                'main progress at 100%
                FpbProgress.Value = FpbProgress.MainMax
                'main progress bar text is "Conversion Process Successful". 
                FpbProgress.BarText = "Conversion Process Successful"
                LogString = LogString + "Conversion Process Successful" + vbCrLf
                FpbProgress.BarForeColor = Color.FromArgb(&HA6, &HEC, &H90)
                FpbProgress.BarDividerColor = Color.FromArgb(&H3B, &HA3, &H1B)
            Else
                ' lastP keeps the last shown percentage for the message before the bar is filled
                ' to its maximum as a coloured result band.
                lastP = FpbProgress.Value
                FpbProgress.Value = FpbProgress.MainMax

                Select Case rv
                    Case DVDX_RESULT_ABORTED
                        FpbProgress.BarText = "User Aborted Conversion Process at " + CStr(lastP) + " %"
                        LogString = LogString + "User Aborted Conversion Process at " + CStr(lastP) + " %" + vbCrLf
                        ' In this block yellow marks an abort, red a failure and orange a success
                        ' with a warning.
                        FpbProgress.BarForeColor = Color.FromArgb(&HFD, &HF8, &H71)
                        FpbProgress.BarDividerColor = Color.FromArgb(&HB0, &HAA, 8)
                    Case DVDX_RESULT_INPUT_FILE_ERROR
                        FpbProgress.BarText = "Conversion process failed at " + CStr(lastP) + " %, with Input File Error!"
                        LogString = LogString + "Conversion process failed at " + CStr(lastP) + " %, with Input File Error!" + vbCrLf
                        FpbProgress.BarForeColor = Color.FromArgb(&HFD, &H63, &H6E)
                        FpbProgress.BarDividerColor = Color.FromArgb(&HB6, 0, 2)
                    Case DVDX_RESULT_OUTPUT_FILE_ERROR
                        FpbProgress.BarText = "Conversion process failed at " + CStr(lastP) + " %, with Output File Error!"
                        LogString = LogString + "Conversion process failed at " + CStr(lastP) + " %, with Output File Error!" + vbCrLf
                        FpbProgress.BarForeColor = Color.FromArgb(&HFD, &H63, &H6E)
                        FpbProgress.BarDividerColor = Color.FromArgb(&HB6, 0, 2)
                    Case DVDX_RESULT_MALLOC_ERROR
                        FpbProgress.BarText = "Conversion process failed at " + CStr(lastP) + " %, with Memory Allocation Error!"
                        LogString = LogString + "Conversion process failed at " + CStr(lastP) + " %, with Memory Allocation Error!" + vbCrLf
                        FpbProgress.BarForeColor = Color.FromArgb(&HFD, &H63, &H6E)
                        FpbProgress.BarDividerColor = Color.FromArgb(&HB6, 0, 2)
                    Case DVDX_RESULT_READ_ERROR
                        FpbProgress.BarText = "Conversion process failed at " + CStr(lastP) + " %, with Read Error!"
                        LogString = LogString + "Conversion process failed at " + CStr(lastP) + " %, with Read Error!" + vbCrLf
                        FpbProgress.BarForeColor = Color.FromArgb(&HFD, &H63, &H6E)
                        FpbProgress.BarDividerColor = Color.FromArgb(&HB6, 0, 2)
                    Case DVDX_RESULT_FILE_SYSTEM_ERROR
                        FpbProgress.BarText = "Conversion process failed at " + CStr(lastP) + " %, with File System Error!"
                        LogString = LogString + "Conversion process failed at " + CStr(lastP) + " %, with File System Error!" + vbCrLf
                        FpbProgress.BarForeColor = Color.FromArgb(&HFD, &H63, &H6E)
                        FpbProgress.BarDividerColor = Color.FromArgb(&HB6, 0, 2)
                    Case DVDX_RESULT_INVALID_FILE_SET
                        FpbProgress.BarText = "Conversion process failed at " + CStr(lastP) + " %, with Invalid File System Error!"
                        LogString = LogString + "Conversion process failed at " + CStr(lastP) + " %, with Invalid File System Error!" + vbCrLf
                        FpbProgress.BarForeColor = Color.FromArgb(&HFD, &H63, &H6E)
                        FpbProgress.BarDividerColor = Color.FromArgb(&HB6, 0, 2)
                    Case DVDX_RESULT_ISO_ERROR
                        FpbProgress.BarText = "Conversion process failed at " + CStr(lastP) + " %, with ISO File System Error!"
                        LogString = LogString + "Conversion process failed at " + CStr(lastP) + " %, with ISO File System Error!" + vbCrLf
                        FpbProgress.BarForeColor = Color.FromArgb(&HFD, &H63, &H6E)
                        FpbProgress.BarDividerColor = Color.FromArgb(&HB6, 0, 2)
                    Case DVDX_RESULT_JOLIET_ERROR
                        FpbProgress.BarText = "Conversion process failed at " + CStr(lastP) + " %, with Joliet File System Error!"
                        LogString = LogString + "Conversion process failed at " + CStr(lastP) + " %, with Joliet File System Error!" + vbCrLf
                        FpbProgress.BarForeColor = Color.FromArgb(&HFD, &H63, &H6E)
                        FpbProgress.BarDividerColor = Color.FromArgb(&HB6, 0, 2)
                    Case DVDX_RESULT_UDF_ERROR
                        FpbProgress.BarText = "Conversion process failed at " + CStr(lastP) + " %, with UDF File System Error!"
                        LogString = LogString + "Conversion process failed at " + CStr(lastP) + " %, with UDF File System Error!" + vbCrLf
                        FpbProgress.BarForeColor = Color.FromArgb(&HFD, &H63, &H6E)
                        FpbProgress.BarDividerColor = Color.FromArgb(&HB6, 0, 2)
                    Case DVDX_RESULT_WRITE_ERROR
                        FpbProgress.BarText = "Conversion process failed at " + CStr(lastP) + " %, with Write Error!"
                        LogString = LogString + "Conversion process failed at " + CStr(lastP) + " %, with Write Error!" + vbCrLf
                        FpbProgress.BarForeColor = Color.FromArgb(&HFD, &H63, &H6E)
                        FpbProgress.BarDividerColor = Color.FromArgb(&HB6, 0, 2)
                    Case DVDX_RESULT_VMG_IFO_ERROR
                        FpbProgress.BarText = "Conversion process failed at " + CStr(lastP) + " %, with VMG IFO Error!"
                        LogString = LogString + "Conversion process failed at " + CStr(lastP) + " %, with VMG IFO Error!" + vbCrLf
                        FpbProgress.BarForeColor = Color.FromArgb(&HFD, &H63, &H6E)
                        FpbProgress.BarDividerColor = Color.FromArgb(&HB6, 0, 2)
                    Case DVDX_RESULT_SIG_ERROR
                        FpbProgress.BarText = "Conversion process failed at " + CStr(lastP) + " %, with Signature Error!"
                        LogString = LogString + "Conversion process failed at " + CStr(lastP) + " %, with Signature Error!" + vbCrLf
                        FpbProgress.BarForeColor = Color.FromArgb(&HFD, &H63, &H6E)
                        FpbProgress.BarDividerColor = Color.FromArgb(&HB6, 0, 2)
                    Case 16
                        FpbProgress.BarText = "Conversion process failed at " + CStr(lastP) + " %, with Dongle Error!"
                        LogString = LogString + "Conversion process failed at " + CStr(lastP) + " %, with dongle Error!" + vbCrLf
                        FpbProgress.BarForeColor = Color.FromArgb(&HFD, &H63, &H6E)
                        FpbProgress.BarDividerColor = Color.FromArgb(&HB6, 0, 2)
                    Case DVDX_RESULT_VMG_MENU_ERROR
                        FpbProgress.BarText = "Conversion process failed at " + CStr(lastP) + " %, with VMG Menu Error!"
                        LogString = LogString + "Conversion process failed at " + CStr(lastP) + " %, with VMG Menu Error!" + vbCrLf
                        FpbProgress.BarForeColor = Color.FromArgb(&HFD, &H63, &H6E)
                        FpbProgress.BarDividerColor = Color.FromArgb(&HB6, 0, 2)
                    Case DVDX_RESULT_STILL_ACTIVE
                        FpbProgress.BarText = "Processing Still Active!"
                        LogString = LogString + "Processing Still Active!" + vbCrLf
                        FpbProgress.BarForeColor = Color.FromArgb(&HFD, &H63, &H6E)
                        FpbProgress.BarDividerColor = Color.FromArgb(&HB6, 0, 2)

                    ' These codes still count as success in the bar text, which sends the user to
                    ' the log to see which warning occurred.
                    Case DVDX_RESULT_PRE_VMG_WARNING
                        FpbProgress.BarText = "Conversion Process Successful with Warning (See Log File)."
                        LogString = LogString + "Conversion Process Successful with Warning (Spare sectors before VIDEO_TS.IFO)." + vbCrLf
                        FpbProgress.BarForeColor = Color.FromArgb(&HFD, &HCB, &H7B)
                        FpbProgress.BarDividerColor = Color.FromArgb(&HB3, &H72, &HB)
                    Case DVDX_RESULT_VTS_1_WARNING
                        FpbProgress.BarText = "Conversion Process Successful with Warning (See Log File)."
                        LogString = LogString + "Conversion Process Successful with Warning (Unable to add command to VTS_01_0.IFO)." + vbCrLf
                        FpbProgress.BarForeColor = Color.FromArgb(&HFD, &HCB, &H7B)
                        FpbProgress.BarDividerColor = Color.FromArgb(&HB3, &H72, &HB)
                    Case DVDX_RESULT_UNABLE_TO_PROTECT
                        FpbProgress.BarText = "Conversion Process Successful with Warning (See Log File)."
                        LogString = LogString + "Conversion Process Successful with Warning (Unable to add VOB protection)." + vbCrLf
                        FpbProgress.BarForeColor = Color.FromArgb(&HFD, &HCB, &H7B)
                        FpbProgress.BarDividerColor = Color.FromArgb(&HB3, &H72, &HB)
                    Case DVDX_RESULT_MAPFILE_OPEN_ERROR
                        FpbProgress.BarText = "Conversion Process Successful with Warning (See Log File)."
                        LogString = LogString + "Conversion Process Successful with Warning (Error opening map file)." + vbCrLf
                        FpbProgress.BarForeColor = Color.FromArgb(&HFD, &HCB, &H7B)
                        FpbProgress.BarDividerColor = Color.FromArgb(&HB3, &H72, &HB)
                    Case DVDX_RESULT_MAPFILE_WRITE_ERROR
                        FpbProgress.BarText = "Conversion Process Successful with Warning (See Log File)."
                        LogString = LogString + "Conversion Process Successful with Warning (Error writing map file)." + vbCrLf
                        FpbProgress.BarForeColor = Color.FromArgb(&HFD, &HCB, &H7B)
                        FpbProgress.BarDividerColor = Color.FromArgb(&HB3, &H72, &HB)
                    Case DVDX_RESULT_MAP_BUFFER_ALLOC_ERROR
                        FpbProgress.BarText = "Conversion Process Successful with Warning (See Log File)."
                        LogString = LogString + "Conversion Process Successful with Warning (Map buffer allocation error)." + vbCrLf
                        FpbProgress.BarForeColor = Color.FromArgb(&HFD, &HCB, &H7B)
                        FpbProgress.BarDividerColor = Color.FromArgb(&HB3, &H72, &HB)
                    Case Else
                        ' Codes in this range pack a VTS set number and a failure kind: the set is
                        ' rv / 256 and the kind is rv Mod 256. For example, rv = 773 gives set 3,
                        ' printed as 03, and kind 5, which is matched against the error base
                        ' constants.
                        If rv > DVDX_RESULT_MIN_VALUE And rv < DVDX_RESULT_MAX_VALUE Then
                            Dim vobset As Integer = Int(rv / 256)
                            Dim vobstr As String = ""
                            ' Sets below 10 are zero-padded so names read like VTS_03.
                            If vobset < 10 Then
                                vobstr = "0" + CStr(vobset)
                            Else
                                vobstr = CStr(vobset)
                            End If
                            Dim vobfail As Integer = rv Mod 256
                            Select Case vobfail
                                Case DVDX_RESULT_VTS_IFO_ERROR_BASE
                                    FpbProgress.BarText = "Conversion process failed (See Log File)."
                                    LogString = LogString + "Conversion process failed at " + CStr(lastP) + " %, with VTS_" + vobstr + "_0 IFO Error!" + vbCrLf
                                    FpbProgress.BarForeColor = Color.FromArgb(&HFD, &H63, &H6E)
                                    FpbProgress.BarDividerColor = Color.FromArgb(&HB6, 0, 2)
                                Case DVDX_RESULT_VOB_LOCATION_ERROR_BASE
                                    FpbProgress.BarText = "Conversion process failed (See Log File)."
                                    LogString = LogString + "Conversion process failed at " + CStr(lastP) + " %, with VTS_" + vobstr + "_1 VOB UDF/IFO pointer mismatch Error!" + vbCrLf
                                    FpbProgress.BarForeColor = Color.FromArgb(&HFD, &H63, &H6E)
                                    FpbProgress.BarDividerColor = Color.FromArgb(&HB6, 0, 2)
                                Case DVDX_RESULT_UNABLE_TO_ADD_PROTECTION_BASE
                                    FpbProgress.BarText = "Conversion process failed (See Log File)."
                                    LogString = LogString + "Conversion process failed at " + CStr(lastP) + " %, with Unable to add sectors to VTS_" + vobstr + " Error!" + vbCrLf
                                    FpbProgress.BarForeColor = Color.FromArgb(&HFD, &H63, &H6E)
                                    FpbProgress.BarDividerColor = Color.FromArgb(&HB6, 0, 2)
                                Case DVDX_RESULT_VTS_MENU_ERROR_BASE
                                    FpbProgress.BarText = "Conversion process failed (See Log File)."
                                    LogString = LogString + "Conversion process failed at " + CStr(lastP) + " %, with  VTS_" + vobstr + " Menu Error!" + vbCrLf
                                    FpbProgress.BarForeColor = Color.FromArgb(&HFD, &H63, &H6E)
                                    FpbProgress.BarDividerColor = Color.FromArgb(&HB6, 0, 2)
                                Case Else
                                    FpbProgress.BarText = "Conversion process failed at " + CStr(lastP) + " %, with return code " + CStr(rv)
                                    LogString = LogString + "Conversion process failed at " + CStr(lastP) + " %, with return code " + CStr(rv) + vbCrLf
                                    FpbProgress.BarForeColor = Color.FromArgb(&HFD, &H63, &H6E)
                                    FpbProgress.BarDividerColor = Color.FromArgb(&HB6, 0, 2)
                            End Select
                        ElseIf rv > DVDX_RESULT_MIN_W_VALUE And rv < DVDX_RESULT_MAX_W_VALUE Then
                            'error code exists with VOB location in it!
                            rv = rv And &HFFFF
                            ' Warning codes keep only their low 16 bits before the same split, and
                            ' the kind is shifted by DVDX_RESULT_WARNING_BASE to match the warning
                            ' constants. For example, low bits 0x0A02 give set 10 and kind 2 plus
                            ' that base.
                            Dim vobset As Integer = Int(rv / 256)
                            Dim vobstr As String = ""
                            If vobset < 10 Then
                                vobstr = "0" + CStr(vobset)
                            Else
                                vobstr = CStr(vobset)
                            End If
                            Dim vobfail As Integer = (rv Mod 256) + DVDX_RESULT_WARNING_BASE
                            Select Case vobfail
                                Case DVDX_RESULT_PRE_VTS_WARNING_BASE
                                    FpbProgress.BarText = "Conversion Process Successful with Warning (See Log File)."
                                    LogString = LogString + "Conversion Process Successful with Warning (Spare sectors before VTS_" + vobstr + "_0.IFO)." + vbCrLf
                                    FpbProgress.BarForeColor = Color.FromArgb(&HFD, &HCB, &H7B)
                                    FpbProgress.BarDividerColor = Color.FromArgb(&HB3, &H72, &HB)
                                Case DVDX_RESULT_VOBU_WARNING_BASE
                                    FpbProgress.BarText = "Conversion Process Successful with Warning (See Log File)."
                                    LogString = LogString + "Conversion Process Successful with Warning (Incorrect VOBU pointer in VTS_" + vobstr + ")." + vbCrLf
                                    FpbProgress.BarForeColor = Color.FromArgb(&HFD, &HCB, &H7B)
                                    FpbProgress.BarDividerColor = Color.FromArgb(&HB3, &H72, &HB)
                                Case DVDX_RESULT_MENU_VOBU_WARNING_BASE
                                    FpbProgress.BarText = "Conversion Process Successful with Warning (See Log File)."
                                    ' Set 00 names the menu file VIDEO_TS.VOB rather than a VTS
                                    ' menu.
                                    If CDbl(vobstr) = 0 Then
                                        LogString = LogString + "Conversion Process Successful with Warning (Incorrect VOBU pointer in menu VIDEO_TS.VOB)." + vbCrLf
                                    Else
                                        LogString = LogString + "Conversion Process Successful with Warning (Incorrect VOBU pointer in menu VTS_" + vobstr + "_0.VOB)." + vbCrLf
                                    End If
                                    FpbProgress.BarForeColor = Color.FromArgb(&HFD, &HCB, &H7B)
                                    FpbProgress.BarDividerColor = Color.FromArgb(&HB3, &H72, &HB)

                                Case Else
                                    FpbProgress.BarText = "Conversion Process Successful with Warning (See Log File)."
                                    ' Hex prints the masked 16-bit value, not the full engine
                                    ' code.
                                    LogString = LogString + "Conversion Process Successful with Unknown Warning code " + Hex(rv) + "." + vbCrLf
                                    FpbProgress.BarForeColor = Color.FromArgb(&HFD, &HCB, &H7B)
                                    FpbProgress.BarDividerColor = Color.FromArgb(&HB3, &H72, &HB)
                            End Select
                        Else
                            ' Anything outside both packed ranges is logged with its raw decimal
                            ' code.
                            FpbProgress.BarText = "Conversion process failed at " + CStr(lastP) + " %, with return code " + CStr(rv)
                            LogString = LogString + "Conversion process failed at " + CStr(lastP) + " %, with return code " + CStr(rv) + vbCrLf
                            FpbProgress.BarForeColor = Color.FromArgb(&HFD, &H63, &H6E)
                            FpbProgress.BarDividerColor = Color.FromArgb(&HB6, 0, 2)
                        End If
                End Select
            End If
        End If

        ' Restores the inputs locked before the run, whatever the outcome.
        cmdHelp.Enabled = True
        cmdAbout.Enabled = True
        cmdBrowseSource.Enabled = True
        FpbSource.BarBackColor = SystemColors.Window
        FpbSource.BarTextForeColor = SystemColors.ControlText
        cmdBrowseDestination.Enabled = True
        FpbDest.BarTextForeColor = SystemColors.ControlText
        FpbDest.BarBackColor = SystemColors.Window
        cmdGo.Visible = True
        cmdAbort.Visible = False

        ' Re-reads the dongle so the finishing stats and the usage meter show the counts after
        ' this run.
        ReadDongleData()
        setUsage()

        ' A second append adds the finishing stats after the result lines, so each run's log block
        ' holds the header, result and stats in that order.
        aFil = New System.IO.FileStream(TrailingSlash(m_DataPath) + "CopyLock.log", System.IO.FileMode.Append)
        output = vbCrLf + "Finishing Stats" + vbCrLf
        output = output + "---------------" + vbCrLf
        output = output + "Successful Conversions " + vbTab + CStr(NumProcessesDone) & vbCrLf
        output = output + "Failed Conversions" + vbTab & vbTab & CStr(NumProcessesFailed) & vbCrLf

        LogString = LogString + output
        LogString = LogString + vbCrLf
        LogString = LogString + vbCrLf

        aFil.Write(ConvertStringToByteArray(LogString), 0, LogString.Length)
        aFil.Close()

        ' A log has now been written, so Show Log is enabled.
        cmdShowLog.Enabled = True


        ' The timer restarts only after the log is written, resuming dongle re-checks and control
        ' gating.
        tmrDongle.Enabled = True
    End Sub

    ''' <summary>
    ''' Asks the engine to stop the run identified by ThreadNum and sets AbortFlag, which the
    ''' polling loop in cmdGo_Click checks after each DoEvents. The button swap here takes effect at
    ''' once, before that loop has reported the result.
    ''' </summary>
    Private Sub cmdAbort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAbort.Click
        dvdx_abort(ThreadNum)
        AbortFlag = True
        cmdAbout.Enabled = True
        cmdBrowseSource.Enabled = True
        cmdBrowseDestination.Enabled = True
        cmdGo.Visible = True
        cmdAbort.Visible = False
    End Sub

    ''' <summary>
    ''' Shows the engine and GUI versions with the current counts in a message box.
    ''' </summary>
    Private Sub cmdAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAbout.Click
        Dim output As String = ""

        Dim version(3) As UInt32
        Dim vStr As String

        dvdx_version(version(0), version(1), version(2), version(3))

        vStr = CStr(version(0)) + "." + _
               CStr(version(1)) + "." + _
               CStr(version(2)) + "." + _
               CStr(version(3))

        output = "Version Info" + vbCrLf
        output = output + "CopyLock Engine  V" + vStr + vbCrLf
        output = output + "CopyLock GUI       V" + VerStr
        output = output + vbCrLf
        output = output + vbCrLf
        output = output + "Current Stats" + vbCrLf
        ' The range -4 < x < -1 holds exactly -2 and -3, the dongle error and expiry states, for
        ' which all counts are shown as Unknown.
        If NumProcessesAllowed > -4 And NumProcessesAllowed < -1 Then
            If NumProcessesAllowed = -2 Then
                output = output & "Error reading Dongle information." + vbCrLf + vbCrLf
            Else
                output = output & "Your Dongle has expired." + vbCrLf + vbCrLf
            End If
            output = output + "Allowed Conversions        Unknown" & vbCrLf
            output = output + "Successful Conversions   Unknown" & vbCrLf
            output = output + "Failed Conversions           Unknown" & vbCrLf
        Else
            If NumProcessesAllowed = System.Int32.MaxValue Then
                output = output + "Allowed Conversions        Unlimited" & vbCrLf
            Else
                output = output + "Allowed Conversions        " + CStr(NumProcessesAllowed) & vbCrLf
            End If
            output = output + "Successful Conversions   " + CStr(NumProcessesDone) & vbCrLf
            output = output + "Failed Conversions           " + CStr(NumProcessesFailed) & vbCrLf
        End If


        Mbox.MBox(Me, output, Mbox.mbStyle.mbInformation, "About CopyLock")

    End Sub

    ''' <summary>
    ''' Opens the compiled help file beside the executable, passing the form's window handle as an
    ''' Int32.
    ''' </summary>
    Private Sub ShowHelp(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim aHandle As Integer = Me.Handle.ToInt32
        HtmlHelp(aHandle, TrailingSlash(appPath) + "CopyLock.chm", HH_DISPLAY_TOPIC, 0)
        'ignore the html help return value.
        'just use that it doesn't throw an error at all.

    End Sub

    ''' <summary>
    ''' Opens the log in Notepad through Shell, and any exception is swallowed so a failure leaves
    ''' the form as it was.
    ''' </summary>
    Private Sub cmdShowLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdShowLog.Click
        Try

            Shell("notepad " & TrailingSlash(m_DataPath) + "CopyLock.log", AppWinStyle.NormalFocus)
        Catch

        End Try

    End Sub

    Private Sub txtLB_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
    End Sub

    ''' <summary>
    ''' Lets digits, backspace (8), period (46) and Enter (13) through unchanged; setting Handled on
    ''' any other key stops it reaching the text box.
    ''' </summary>
    Friend Sub txtLB_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        'this simply kills all input other than numbers
        If e.KeyChar >= "0" And e.KeyChar <= "9" Then Exit Sub
        If e.KeyChar = Chr(8) Or e.KeyChar = Chr(46) Then Exit Sub
        If e.KeyChar = Chr(13) Then
            Exit Sub
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Keeps Go in step with CheckGoButton whenever the text changes.
    ''' </summary>
    Private Sub txtLB_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        cmdGo.Enabled = CheckGoButton()
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        ShowHelp(sender, e)
    End Sub

    ''' <summary>
    ''' Shows the options dialog modally; neither result triggers any further work here.
    ''' </summary>
    Private Sub OptionsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OptionsToolStripMenuItem.Click
        If dlgOptions.ShowDialog() = Windows.Forms.DialogResult.Cancel Then Exit Sub
    End Sub

    ''' <summary>
    ''' The menu items reuse the button handlers so both routes share the same checks.
    ''' </summary>
    Private Sub BrowseSourceToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BrowseSourceToolStripMenuItem.Click
        cmdBrowseSource_Click(sender, e)
    End Sub

    Private Sub BrowseDestinationToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BrowseDestinationToolStripMenuItem.Click
        cmdBrowseDestination_Click(sender, e)
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub HelpToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HelpToolStripMenuItem1.Click
        ShowHelp(sender, e)
    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        cmdAbout_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Every tick re-reads the dongle and re-derives all control states. The three blocking states
    ''' disable everything; otherwise the source and destination bar texts stand for the current
    ''' selections.
    ''' </summary>
    Private Sub tmrDongle_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrDongle.Tick
        ReadDongleData()

        If NumProcessesAllowed = -2 Then
            cmdBrowseSource.Enabled = False
            FpbSource.Enabled = False
            FpbSource.BarBackColor = SystemColors.Control
            cmdBrowseDestination.Enabled = False
            FpbDest.Enabled = False
            FpbDest.BarBackColor = SystemColors.Control
            cmdGo.Enabled = False
            FpbProgress.Enabled = False
            FpbProgress.BarBackColor = SystemColors.Control
        ElseIf NumProcessesAllowed = -3 Then
            cmdBrowseSource.Enabled = False
            FpbSource.Enabled = False
            FpbSource.BarBackColor = SystemColors.Control
            cmdBrowseDestination.Enabled = False
            FpbDest.Enabled = False
            FpbDest.BarBackColor = SystemColors.Control
            cmdGo.Enabled = False
            FpbProgress.Enabled = False
            FpbProgress.BarBackColor = SystemColors.Control
        ElseIf NumProcessesDone >= NumProcessesAllowed Then
            cmdBrowseSource.Enabled = False
            FpbSource.Enabled = False
            FpbSource.BarBackColor = SystemColors.Control
            cmdBrowseDestination.Enabled = False
            FpbDest.Enabled = False
            FpbDest.BarBackColor = SystemColors.Control
            cmdGo.Enabled = False
            FpbProgress.Enabled = False
            FpbProgress.BarBackColor = SystemColors.Control
        Else
            cmdBrowseSource.Enabled = True
            FpbSource.Enabled = True
            FpbSource.BarBackColor = SystemColors.Window

            ' The source bar text is cleared whenever a source fails dvdx_check, so a rejected
            ' image never unlocks the later steps.
            If FpbSource.BarText = "" Then
                cmdBrowseDestination.Enabled = False
                FpbDest.Enabled = False
                FpbDest.BarBackColor = SystemColors.Control
                cmdGo.Enabled = False
                FpbProgress.Enabled = False
                FpbProgress.BarBackColor = SystemColors.Control
            Else
                FpbDest.Enabled = True
                cmdBrowseDestination.Enabled = True
                FpbDest.BarBackColor = SystemColors.Window

                ' An empty destination text keeps Go and the progress bar off even when a source
                ' is chosen.
                If FpbDest.BarText = "" Then
                    cmdGo.Enabled = False
                    FpbProgress.Enabled = False
                    FpbProgress.BarBackColor = SystemColors.Control
                Else
                    cmdGo.Enabled = True
                    FpbProgress.Enabled = True
                    FpbProgress.BarBackColor = SystemColors.Window
                End If
            End If
        End If
        ' The meter is refreshed after every read so the count stays current between runs.
        setUsage()
    End Sub

End Class
End Namespace
