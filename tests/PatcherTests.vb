' Drives the built patcher under Mono as a user does: a private Xvfb display, xdotool for
' clicks and typing, and a fresh working directory for each test.
Public Class Display
    Implements IDisposable

    Public ReadOnly Name As String
    Private ReadOnly server As Process

    Public Sub New()
        ' Xvfb's -displayfd 1 makes it pick a free display and write that display's number to its
        ' standard output once it is ready, so reading that line also waits for the server to
        ' start.
        server = Process.Start(New ProcessStartInfo("Xvfb", "-displayfd 1 -screen 0 1024x768x24") With {.RedirectStandardOutput = True})
        Name = ":" & server.StandardOutput.ReadLine().Trim()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
        server.WaitForExit()
    End Sub
End Class

''' <summary>
''' xUnit builds one Display for the whole class and a new PatcherTests for each test, so every test
''' gets its own work folder and its own patcher process on the shared X server.
''' </summary>
Public Class PatcherTests
    Implements IClassFixture(Of Display), IDisposable

    ''' <summary>
    ''' The expected image length in bytes: a 2048-byte image produces no output, and the patched
    ''' output must be exactly this long.
    ''' </summary>
    Private Const ImageSize As Long = 901513216
    Private Shared ReadOnly Root As String = FindRoot(AppContext.BaseDirectory)
    Private Shared ReadOnly Data As String = Path.Combine(Root, "src", "My", "Resources")
    Private ReadOnly display As Display
    Private ReadOnly work As String = Directory.CreateTempSubdirectory("patcher").FullName
    Private ReadOnly program As Process

    Public Sub New(display As Display)
        Me.display = display
        ' The patcher runs from the work folder, so any relative paths it writes land there and
        ' are deleted with it.
        Dim info As New ProcessStartInfo("mono", Path.Combine(Root, "src", "bin", "Debug", "net48", "MakaiSenkiDisgaeaTTHCNPatch.exe")) With {.WorkingDirectory = work}
        info.Environment("DISPLAY") = display.Name
        ' Mono's open-file dialog starts in the desktop folder and refuses every name when that
        ' folder is missing; its settings go under HOME.
        info.Environment("HOME") = work
        info.Environment("XDG_DESKTOP_DIR") = work
        program = Process.Start(info)
        ' The exit button's window appearing is the sign that the main form is shown; until then
        ' clicks would find nothing.
        WaitFor(Function() FindWindow("退出程序") <> "", 60)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The process may already have ended, as in ExitButtonEndsProgram; waiting for it lets the
        ' work folder be deleted without the process still running.
        If Not program.HasExited Then program.Kill()
        program.WaitForExit()
        Directory.Delete(work, True)
    End Sub

    <Fact>
    Public Sub StartShowsWindowAndMakesBackupFolder()
        Assert.NotEqual("", FindWindow("应用补丁"))
        Assert.NotEqual("", FindWindow("Ver1.00", False))
        ' On Linux "c:\TmpBK" is not a rooted path, so Path.Combine gives a folder literally named
        ' c:\TmpBK inside the work folder.
        Assert.True(Directory.Exists(Path.Combine(work, "c:\TmpBK")))
    End Sub

    <Fact>
    Public Sub ExitButtonEndsProgram()
        Click("退出程序")
        ' WaitForExit returns False if the process is still running after 20 seconds.
        Assert.True(program.WaitForExit(20000))
    End Sub

    <Fact>
    Public Sub PatchRebuildsAndPatchesImage()
        Dim newStarts = Sectors("listnew.txt"), oldStarts = Sectors("listold.txt")
        Dim index = File.ReadAllBytes(Path.Combine(Data, "index.bin"))
        Dim sdata = File.ReadAllBytes(Path.Combine(Data, "sdata.bin"))
        ' Each patch line holds hex numbers: p(0) is an offset into sdata.bin, p(1) a length and
        ' p(2) the image offset the bytes are written to.
        Dim patches = Lines("sdata1.txt").Select(Function(l) l.Split(" "c).Select(Function(h) Convert.ToInt64(h, 16)).ToArray()).ToArray()
        ' The last copied range is the large one: a spot past its 85 blocks of 10,000,000 bytes.
        Dim tail = 85 * 10000000L + 100
        Dim marks As New Dictionary(Of Long, Byte)
        ' Gives each probed offset a distinct byte in first-seen order, so offset 0 gets 1. A
        ' repeated offset keeps its first byte, which tells the test which source byte reached
        ' each output spot.
        For Each offset In {0L, oldStarts(10) + tail}.Concat(oldStarts).Concat(patches.Select(Function(p) p(2)))
            If Not marks.ContainsKey(offset) Then marks(offset) = CByte(marks.Count + 1)
        Next
        Dim image = Path.Combine(work, "orig.iso")
        Using fs As New FileStream(image, FileMode.Create)
            ' The file is zero-filled to full size, and only the marked offsets are nonzero.
            fs.SetLength(ImageSize)
            For Each mark In marks
                fs.Seek(mark.Key, SeekOrigin.Begin)
                fs.WriteByte(mark.Value)
            Next
        End Using

        OpenImage(image)

        ' Patches are searched last first, so where ranges overlap a later line wins. Otherwise
        ' offset newStarts(3)+5 maps to oldStarts(3)+5 and expects that spot's mark, or 0 if it
        ' has none. Offsets outside every range come from index.bin.
        Dim expected = Function(offset As Long) As Byte
                           For Each p In patches.Reverse()
                               If offset >= p(2) AndAlso offset < p(2) + p(1) Then Return sdata(p(0) + offset - p(2))
                           Next
                           For k = 0 To 10
                               If offset >= newStarts(k) AndAlso offset < newStarts(k + 1) Then
                                   Dim source = oldStarts(k) + offset - newStarts(k)
                                   Return If(marks.ContainsKey(source), marks(source), CByte(0))
                               End If
                           Next
                           Return index(offset)
                       End Function
        Dim output = Path.Combine(work, "orig_CN_TorroDex.ISO")
        Using fs As New FileStream(output, FileMode.Open)
            Assert.Equal(ImageSize, fs.Length)
            ' Probes offset 0, the spot deep in the last range, the start of each of the 11 ranges
            ' and each patch target.
            For Each offset In {0L, newStarts(10) + tail}.Concat(newStarts.Take(11)).Concat(patches.Select(Function(p) p(2)))
                fs.Seek(offset, SeekOrigin.Begin)
                Assert.True(expected(offset) = fs.ReadByte(), "byte at " & offset)
            Next
        End Using
        ' The backup copy is expected to be gone once patching has finished.
        Assert.False(File.Exists(Path.Combine(work, "c:\TmpBK\msdres.bin")))
    End Sub

    <Fact>
    Public Sub WrongSizeWritesNothing()
        Dim image = Path.Combine(work, "small.iso")
        File.WriteAllBytes(image, New Byte(2047) {})
        OpenImage(image)
        Assert.Empty(Directory.GetFiles(work, "*_CN_TorroDex.ISO"))
    End Sub

    ' Clicks 应用补丁, types the path into the open-file dialog and closes the message that ends the job.
    Private Sub OpenImage(image As String)
        Click("应用补丁")
        WaitFor(Function() FindWindow("File name:") <> "", 30)
        Xdotool("type --delay 15 " & image)
        Xdotool("key Return")
        WaitFor(Function() FindWindow("File name:") = "", 30)
        ' Patching the full-size image can take minutes, hence the long wait for the closing
        ' message.
        WaitFor(Function() FindWindow("OK") <> "", 600)
        Xdotool("key Return")
        WaitFor(Function() FindWindow("OK") = "", 30)
    End Sub

    Private Shared Function Lines(name As String) As String()
        Return File.ReadAllLines(Path.Combine(Data, name)).Where(Function(l) l <> "").ToArray()
    End Function

    Private Shared Function Sectors(name As String) As Long()
        ' The first seven characters of a line are a sector number, so "0000100" gives 100 × 2048
        ' = 204800 bytes.
        Return Lines(name).Select(Function(l) CLng(l.Substring(0, 7)) * 2048).ToArray()
    End Function

    Private Sub Click(name As String)
        ' Clicks 15,10 pixels inside the first visible window whose title matches.
        Xdotool("mousemove --window " & FindWindow(name) & " 15 10 click 1")
    End Sub

    Private Function FindWindow(name As String, Optional whole As Boolean = True) As String
        ' The regex "." matches every visible window with a non-empty title, and the ids come back
        ' one per line.
        For Each id In Xdotool("search --onlyvisible --name .").Split(ControlChars.Lf, StringSplitOptions.RemoveEmptyEntries)
            Dim title = Xdotool("getwindowname " & id).Trim()
            ' Compares whole titles unless whole is False, in which case a substring is enough.
            If If(whole, title = name, title.Contains(name)) Then Return id
        Next
        Return ""
    End Function

    Private Function Xdotool(arguments As String) As String
        Dim info As New ProcessStartInfo("xdotool", arguments) With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        info.Environment("DISPLAY") = display.Name
        Using p = Process.Start(info)
            Dim text = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return text
        End Using
    End Function

    Private Shared Sub WaitFor(condition As Func(Of Boolean), seconds As Integer)
        Dim clock = Stopwatch.StartNew()
        Do Until condition()
            ' Polls every 300 ms and fails the test with "timed out" once the time limit has
            ' passed.
            Assert.True(clock.Elapsed.TotalSeconds < seconds, "timed out")
            Threading.Thread.Sleep(300)
        Loop
    End Sub

    Private Shared Function FindRoot(folder As String) As String
        ' Walks up from the test binaries' folder until it reaches the folder holding src with the
        ' patcher's project file.
        Do Until File.Exists(Path.Combine(folder, "src", "MakaiSenkiDisgaeaTTHCNPatch.vbproj"))
            folder = Path.GetDirectoryName(folder)
        Loop
        Return folder
    End Function
End Class
