' Drives frmMain through its private event handlers against ISO images built on the fly in a
' per-test temporary folder, and checks the window's bar controls and a string helper on their
' own. A Boxes timer answers every modal dialog the handlers open, so each handler runs to
' completion on the test thread and the texts it showed can be asserted. Each FrmMainTests
' instance shows frmMain in its constructor and closes it in Dispose. Tests run one at a time
' because they share the application's default form, global paths and the VIEWER_LOG variable.
Imports System.IO
Imports System.Reflection
Imports ZALBEREX

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Answers the modal boxes that open while frmMain works: a message box is closed and its text kept,
''' a file dialog gets the next queued file name and is confirmed, Tools > Options gets the next
''' queued text typed into its box and is closed with OK, or with Cancel once Cancel is set.
''' </summary>
Friend Class Boxes
    Implements IDisposable
    ''' <summary>
    ''' Message-box texts in the order the boxes were closed.
    ''' </summary>
    Public ReadOnly Texts As New List(Of String)
    ''' <summary>
    ''' Inputs consumed in order: a file name for each file dialog and the text typed for each
    ''' Options dialog.
    ''' </summary>
    Private ReadOnly files As New Queue(Of String)
    Public Cancel As Boolean
    ''' <summary>
    ''' A Windows Forms timer ticks on the UI thread while a modal dialog pumps messages, so the
    ''' tick handler can close that dialog from inside the call that opened it.
    ''' </summary>
    Private WithEvents tmr As New Timer() With {.Interval = 50}

    Public Sub New(ParamArray fileNames() As String)
        For Each n In fileNames
            files.Enqueue(n)
        Next
        ' The timer starts here, but Cancel set in an object initializer is still in place in
        ' time, because no tick runs until the thread pumps messages.
        tmr.Start()
    End Sub

    Private Sub tmr_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmr.Tick
        ' The open forms are copied first because closing one changes Application.OpenForms during
        ' the loop.
        For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(o) o.Modal).ToArray()
            ' A modal form that has a private msgbox_text field is treated as a message box.
            Dim text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If text IsNot Nothing Then
                Texts.Add(CStr(text.GetValue(f)))
                f.Close()
            ElseIf TypeOf f Is dlgOptions Then
                ' With nothing queued, the Options dialog is left open on this tick.
                If files.Count = 0 Then Continue For
                Dim box = f.Controls.OfType(Of TextBox)().Single()
                box.SelectAll()
                ' Each character is passed as a window message straight to the box's WndProc, so
                ' it goes through the box's key handling as typing would; setting Text would skip
                ' that rule.
                For Each c In files.Dequeue()
                    Dim m = Message.Create(box.Handle, &H102, New IntPtr(AscW(c)), IntPtr.Zero)
                    GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(box, New Object() {m})
                Next
                ' Clicking is posted to the dialog's message loop so it runs after this tick
                ' returns.
                f.BeginInvoke(New Action(AddressOf CType(If(Cancel, f.CancelButton, f.AcceptButton), Button).PerformClick))
            ElseIf files.Count > 0 Then
                ' The first drop-down-style combo box is taken as the file-name box.
                f.Controls.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = files.Dequeue()
                f.BeginInvoke(New Action(AddressOf CType(f.AcceptButton, Button).PerformClick))
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        tmr.Dispose()
    End Sub
End Class

Public Class FrmMainTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh folder per test, deleted in Dispose.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "zalberex-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly form As frmMain
    Private ReadOnly loadTexts As List(Of String)

    ''' <summary>
    ''' frmMain as the program opens it: its default instance, which dlgOptions reaches too, with its
    ''' Load behind the refusing dongle stand-in. Closing it lets the next test get a new one.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(dir)
        Using b As New Boxes()
            ' My.MyProject and its Forms property are not public, so they are reached by
            ' reflection.
            Dim forms = GetType(frmMain).Assembly.GetType("My.MyProject").GetProperty("Forms", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
            form = CType(forms.GetType().GetProperty("frmMain").GetValue(forms), frmMain)
            ' Showing runs Load, whose message box the surrounding Boxes closes.
            form.Show()
            ' The list outlives the Boxes because Dispose only stops its timer.
            loadTexts = b.Texts
        End Using
        ' The dialogs open in the folders kept from earlier runs, which may be gone.
        LastFolder = dir
        StoreFolder = dir
        ' Child processes get their environment when they start, so the variable must be set
        ' before any help or log viewer is launched; Viewed polls this file.
        Environment.SetEnvironmentVariable("VIEWER_LOG", Path.Combine(dir, "viewer.log"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Cleared so a later test does not write into a deleted folder.
        Environment.SetEnvironmentVariable("VIEWER_LOG", Nothing)
        form.Close()
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>An image of the given sectors; ISO 9660 ones hold "CD001" at sector 16.</summary>
    Private Function Image(ByVal name As String, ByVal sectors As Long, ByVal iso As Boolean) As String
        Dim p = Path.Combine(dir, name)
        Using s As New FileStream(p, FileMode.Create)
            ' Only the length is set, so the file is sparse where the file system allows it.
            s.SetLength(sectors * 2048)
            If iso Then
                ' Byte 1 of sector 16 is where an ISO 9660 volume descriptor keeps its standard
                ' identifier, after the type byte.
                s.Position = 16 * 2048 + 1
                s.Write(Text.Encoding.ASCII.GetBytes("CD001"), 0, 5)
            End If
        End Using
        Return p
    End Function

    Private Sub Handler(ByVal name As String)
        ' Runs the named private handler synchronously with the form as sender; any dialog it
        ' opens must be answered by a live Boxes.
        GetType(frmMain).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, New Object() {form, EventArgs.Empty})
    End Sub

    ''' <summary>What the stand-in viewers (stubs/bin) show, once it holds the given line.</summary>
    Private Function Viewed(ByVal line As String) As String
        Dim log = Path.Combine(dir, "viewer.log"), text = ""
        ' Polls up to 100 times, 100 ms apart, about 10 seconds, then returns the last text read
        ' even if the line never came, so the caller's assertion reports it.
        For i = 1 To 100
            If File.Exists(log) Then text = File.ReadAllText(log)
            ' Requiring the trailing line feed waits until the whole line has been written.
            If text.Contains(line & vbLf) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return text
    End Function

    ''' <summary>Browse Source, then Browse Destination, each through its handler and file dialog.</summary>
    Private Function Browse(ByVal source As String, ByVal dest As String) As List(Of String)
        ' One queue serves both dialogs in call order: source first, destination second.
        Using b As New Boxes(source, dest)
            Handler("cmdBrowseSource_Click")
            Handler("cmdBrowseDestination_Click")
            Return b.Texts
        End Using
    End Function

    <Fact>
    Public Sub LoadBehindRefusingDongleDisablesBrowseSource()
        ' Single also checks that Load showed exactly one box.
        Assert.StartsWith("There has been an error reading Dongle information.", loadTexts.Single())
        Assert.False(form.cmdBrowseSource.Enabled)
        Assert.Equal("Dongle Error", form.fpbUsageMeter.BarText)
    End Sub

    <Fact>
    Public Sub BrowseSourceGoodImageDrawsBarsAndProjectedSize()
        Dim src = Image("good.iso", 3000000, True)
        Using b As New Boxes(src)
            Handler("cmdBrowseSource_Click")
            Assert.Empty(b.Texts)
        End Using
        Assert.Equal(src, SourcePathFile)
        Assert.Equal("good.iso", form.FpbSource.BarText)
        ' Worked: 3,000,000 source sectors project to 3,000,001 sectors, that is 6,144,002,048
        ' bytes.
        Assert.Equal(3000001L * 2048, DestinationFileSize)
        ' 3,000,000 × 2048 = 6,144,000,000 bytes, divided by 1,048,576 is 5859.375, shown as 5859.
        Assert.Equal("5859 MBytes", form.fbbSource.BarText)
        Assert.Equal(3, form.fbbSource.NumBars)
        Assert.Equal(17, form.fbbDest.BarValue(1))
        Assert.True(form.cmdBrowseDestination.Enabled)
    End Sub

    <Fact>
    Public Sub BrowseSourceWithoutIsoVolumeClearsSource()
        Dim src = Image("plain.img", 20, False)
        Using b As New Boxes(src)
            Handler("cmdBrowseSource_Click")
            ' Sector 16 exists in 20 sectors but is all zeros, so no volume identifier is found.
            Assert.Contains("Error in ISO file system (Result Code 7)", b.Texts.Single())
        End Using
        Assert.Equal("", SourcePathFile)
        Assert.Equal("", form.FpbSource.BarText)
        Assert.False(form.cmdBrowseDestination.Enabled)
        Assert.False(form.cmdGo.Enabled)
    End Sub

    <Fact>
    Public Sub BrowseDestinationWarnsWhenDiskLacksSpace()
        ' A sparse 8 TiB image: its projected output is larger than the destination disk.
        Dim texts = Browse(Image("huge.iso", 4L << 30, True), Path.Combine(dir, "out.vcp"))
        Assert.Equal(Path.Combine(dir, "out.vcp"), DestinationPathFile)
        ' Last is used because the warning follows any earlier box from the two browses.
        Assert.Contains("Not enough space on destination Disk", texts.Last())
        Assert.True(form.cmdGo.Enabled)
    End Sub

    <Fact>
    Public Sub GoWritesProtectedImageAndLog()
        Dim src = Image("movie.iso", 200, True), dest = Path.Combine(dir, "movie.vcp")
        Browse(src, dest)
        Handler("cmdGo_Click")
        Assert.Equal("Conversion Process Successful", form.FpbProgress.BarText)
        ' A 200-sector source gives 201 sectors: one sector is added to the output.
        Assert.Equal(201L * 2048, New FileInfo(dest).Length)
        Dim log = File.ReadAllText(form.m_DataPath & "CopyLock.log")
        ' The log accumulates across runs in m_DataPath, so the latest entry for this destination
        ' is cut out.
        Dim run = log.Substring(log.LastIndexOf("Destination ISO :" & vbTab & vbTab & dest))
        Assert.Contains("Result : " & vbTab & vbTab & "Conversion Process Successful" & vbCrLf, run)
        Assert.True(form.cmdShowLog.Enabled)
        ' The output carries the engine's mark, so it is refused as a source.
        Using b As New Boxes(dest)
            Handler("cmdBrowseSource_Click")
            Assert.Contains("is already protected", b.Texts.Single())
        End Using
        Assert.Equal("", SourcePathFile)
    End Sub

    <Fact>
    Public Sub OptionsLayerBreakReachesEngineAndCancelKeepsIt()
        ' The box's key rule swallows the letter.
        Using b As New Boxes("12a34")
            Handler("OptionsToolStripMenuItem_Click")
        End Using
        ' mark(2047) is a 2048-byte buffer, one sector.
        Dim dest = Path.Combine(dir, "layer.vcp"), mark(2047) As Byte
        Browse(Image("layer.iso", 200, True), dest)
        Handler("cmdGo_Click")
        Using s As New FileStream(dest, FileMode.Open)
            ' The added last sector holds the mark read here.
            s.Seek(-2048, SeekOrigin.End)
            s.Read(mark, 0, 2048)
        End Using
        ' The typed 12a34 arrives as layer break 1234, written as text between NUL bytes.
        Assert.Contains("PROTECTED IMAGE" & vbNullChar & "1234" & vbNullChar, Text.Encoding.ASCII.GetString(mark))
        ' 99 is typed but Cancel is clicked, so the earlier 1234 must remain.
        Using b As New Boxes("99") With {.Cancel = True}
            Handler("OptionsToolStripMenuItem_Click")
        End Using
        Assert.Equal(1234, form.m_LayerBreak)
    End Sub

    <Fact>
    Public Sub GoShowsFailureCode()
        Dim src = Image("gone.iso", 200, True)
        Browse(src, Path.Combine(dir, "gone.vcp"))
        ' The source disappears after it was accepted, so Go fails on input before any progress.
        File.Delete(src)
        Handler("cmdGo_Click")
        Assert.Equal("Conversion process failed at 0 %, with Input File Error!", form.FpbProgress.BarText)
    End Sub

    <Fact>
    Public Sub AbortStopsConversion()
        Browse(Image("long.iso", 200, True), Path.Combine(dir, "long.vcp"))
        ' The click waits in the queue until Go's polling loop lets events run.
        form.BeginInvoke(New Action(Sub() Handler("cmdAbort_Click")))
        ' Go runs until the queued abort is processed inside its loop.
        Handler("cmdGo_Click")
        Assert.StartsWith("User Aborted Conversion Process at ", form.FpbProgress.BarText)
    End Sub

    <Fact>
    Public Sub HelpShowsHelpFileBesideProgram()
        Handler("cmdHelp_Click")
        ' The help file is expected in the test's base directory, beside the program.
        Dim chm = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CopyLock.chm")
        Dim text = Viewed("hh: " & chm)
        Assert.Contains("hh: " & chm & vbLf & "CopyLock Help", text)
        Assert.Contains("Browse Source (File > Browse Source)", text)
    End Sub

    <Fact>
    Public Sub ShowLogOpensGoLogInNotepad()
        Dim dest = Path.Combine(dir, "shown.vcp")
        Browse(Image("shown.iso", 200, True), dest)
        Handler("cmdGo_Click")
        Handler("cmdShowLog_Click")
        ' Backslashes are turned into slashes to match how the path appears in the viewer log.
        Dim logPath = (form.m_DataPath & "CopyLock.log").Replace("\", "/")
        Dim text = Viewed("notepad: " & logPath)
        Assert.Contains("notepad: " & logPath, text)
        Assert.Contains("Destination ISO :" & vbTab & vbTab & dest, text)
    End Sub

    <Fact>
    Public Sub AboutShowsVersionsAndUnknownStats()
        Using b As New Boxes()
            Handler("cmdAbout_Click")
            Dim text = b.Texts.Single()
            Assert.Contains("CopyLock Engine  V1.0.0.0" & vbCrLf & "CopyLock GUI       V1.0.0.0", text)
            Assert.Contains("Error reading Dongle information.", text)
            Assert.Contains("Allowed Conversions        Unknown", text)
        End Using
    End Sub
End Class

''' <summary>The window's bar controls and string helpers, used on their own.</summary>
Public Class BarTests
    ''' <summary>The colour FBB paints at x in the middle row, drawn into a bitmap the control's size.</summary>
    Private Shared Function Pixel(ByVal bar As FBB, ByVal x As Integer) As Integer
        ' Painting into a bitmap works without the control ever being shown.
        Using bmp As New Bitmap(bar.Width, bar.Height), g = Graphics.FromImage(bmp)
            ' FBB_Paint is called directly with a Graphics on the bitmap and the control's client
            ' rectangle.
            GetType(FBB).GetMethod("FBB_Paint", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(bar, New Object() {bar, New PaintEventArgs(g, bar.ClientRectangle)})
            ' Reads the middle row: y = 10 \ 2 = 5 for the bar made by TwoBars.
            Return bmp.GetPixel(x, bar.Height \ 2).ToArgb()
        End Using
    End Function

    ''' <summary>A bar 100 wide and 10 high, bar 0 red and bar 1 blue.</summary>
    Private Shared Function TwoBars() As FBB
        ' Size is set before NumBars inside the initializer.
        Dim bar As New FBB With {.Size = New Size(100, 10), .NumBars = 2}
        bar.BarBackColor(0) = Color.Red
        bar.BarBackColor(1) = Color.Blue
        Return bar
    End Function

    <Fact>
    Public Sub BalanceBarsReachRightEdgeAfterWidening()
        Dim bar = TwoBars()
        bar.Width = 200
        ' After widening to 200, x = 190 near the right edge must still be bar 1's colour.
        Assert.Equal(Color.Blue.ToArgb(), Pixel(bar, 190))
    End Sub

    <Fact>
    Public Sub BalanceBarsReachRightEdgeWithFewerBars()
        Dim bar = TwoBars()
        ' Raising and then lowering the count must leave bar 1 drawn to the right edge, x = 90 of
        ' 100.
        bar.NumBars = 3
        bar.NumBars = 2
        Assert.Equal(Color.Blue.ToArgb(), Pixel(bar, 90))
    End Sub

    <Fact>
    Public Sub BalanceBarSetToZeroIsNotDrawn()
        Dim bar = TwoBars()
        ' With bar 1 at zero, x = 90 shows bar 0's red instead.
        bar.BarValue(1) = 0
        Assert.Equal(Color.Red.ToArgb(), Pixel(bar, 90))
    End Sub

    <Fact>
    Public Sub BalanceBarValueAndColorRepaintControl()
        Using f As New Form(), bar = TwoBars()
            f.Controls.Add(bar)
            f.Show()
            Dim n = 0
            ' Counting Invalidated events checks that each setter repaints exactly once.
            AddHandler bar.Invalidated, Sub(s, e) n += 1
            bar.BarValue(0) = 3
            Assert.Equal(1, n)
            bar.BarBackColor(1) = Color.Green
            Assert.Equal(2, n)
        End Using
    End Sub

    <Fact>
    Public Sub BalanceBarToolTipIsOnControl()
        Dim bar = TwoBars()
        bar.BarToolTipText(1) = "Free"
        ' m_ToolTip holds one ToolTip per bar.
        Dim tips = CType(GetType(FBB).GetField("m_ToolTip", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(bar), ToolTip())
        Assert.Equal("Free", tips(1).GetToolTip(bar))
        ' Over bar 1, only its tip is active.
        GetType(FBB).GetMethod("FBB_MouseMove", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(bar, New Object() {bar, New MouseEventArgs(MouseButtons.None, 0, 75, 5, 0)})
        Assert.False(tips(0).Active)
        Assert.True(tips(1).Active)
    End Sub

    <Fact>
    Public Sub ProgressFillCountsFromMinimum()
        Dim bar As New FPB With {.Size = New Size(200, 20), .BarForeColor = Color.Red, .BarBackColor = Color.Blue}
        ' MainMax is set before MainMin.
        bar.MainMax = 200
        bar.MainMin = 100
        ' Worked: (150 − 100) / (200 − 100) = 0.5, so 100 of 200 pixels are filled; x = 50 is in
        ' the fill, x = 150 in the background.
        bar.Value = 150
        Using bmp As New Bitmap(200, 20), g = Graphics.FromImage(bmp)
            GetType(FPB).GetMethod("mainset_Paint", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(bar, New Object() {bar, New PaintEventArgs(g, bar.ClientRectangle)})
            Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(50, 5).ToArgb())
            Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(150, 5).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub ProgressSubBarOutOfRangeGivesFallback()
        Dim bar As New FPB()
        ' Index 1 is outside the default bars and reads as SystemColors.Control.
        Assert.Equal(SystemColors.Control, bar(1))
        ' Written through the parameterized setter, read back through the plain getter.
        bar.ToolTipTitle(True) = "Scan"
        Assert.Equal("Scan", bar.ToolTipTitle)
        bar.MultiBar = True
        bar.SubBars = 2
        ' Even with two sub-bars, index 0 gives the fallback colour.
        Assert.Equal(SystemColors.Control, bar(0))
    End Sub

    <Fact>
    Public Sub ProgressResizesWithMoreSubBarsWhileMultiBarOff()
        Dim bar As New FPB With {.MultiBar = True, .SubBars = 1}
        bar.MultiBar = False
        bar.SubBars = 3
        bar.Width = 300
        ' Adding sub-bars while MultiBar is off must not stop the width from changing.
        Assert.Equal(300, bar.Width)
    End Sub

    <Fact>
    Public Sub BlockToStringKeepsLastByte()
        ' Length 3 from offset 0 keeps all three bytes, so the result ends in C.
        Assert.Equal("ABC", ConvertByteArrayBlockToString(New Byte() {65, 66, 67}, 0, 3))
    End Sub
End Class
