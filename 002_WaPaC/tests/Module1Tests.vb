''' <summary>
''' Runs WaPaC.exe as the phone runs it at the booked time, with a DirList.txt beside it that names
''' the phone's \tmp\wapac-run\a and b, which hold four pictures each.
''' </summary>
Public Class Module1Tests
    ''' <summary>
    ''' Both paths are relative to Registry.CurrentUser and are where the tests look for the
    ''' wallpapers that were set.
    ''' </summary>
    Const Manila As String = "Software\HTC\Manila"
    Const S2U2 As String = "Software\A_C\S2U2"
    Private Shared ReadOnly Folder As String = Path.GetDirectoryName(GetType(Module1Tests).Assembly.Location)
    Private Shared ReadOnly Home As String = Environment.GetEnvironmentVariable("HOME")
    ''' <summary>
    ''' Holds the eight pictures in forward-slash form, the form in which the tests expect WaPaC.exe
    ''' to report the chosen picture.
    ''' </summary>
    Private ReadOnly Pictures As New List(Of String)

    Public Sub New()
        For Each name In {"a\1.jpg", "a\2.jpeg", "a\3.png", "a\4.bmp", "b\5.jpg", "b\6.jpg", "b\7.png", "b\8.bmp"}
            Directory.CreateDirectory("/tmp/wapac-run/" & name.Substring(0, 1))
            File.WriteAllText("\tmp\wapac-run\" & name, "")
            Pictures.Add("/tmp/wapac-run/" & name.Replace("\", "/"))
        Next
        ' Every test starts with DirList.txt naming a then b, except one that rewrites it to name
        ' empty.
        File.WriteAllLines(Path.Combine(Folder, "DirList.txt"), {"\tmp\wapac-run\a", "\tmp\wapac-run\b"})
    End Sub

    ''' <summary>Stores the options as WaPaCSet does, where WaPaC.exe reads them.</summary>
    Private Shared Sub Options(ByVal today As Integer, ByVal manila As Integer, ByVal s2u2 As Integer, ByVal both As Integer)
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\WaPaC")
            key.SetValue("TodayBack", today)
            key.SetValue("ManilaBack", manila)
            key.SetValue("S2U2", s2u2)
            key.SetValue("Both", both)
            ' An interval of 10 minutes sets the window in which the next run's booking is
            ' expected.
            key.SetValue("Interval", 10)
            ' The values are flushed so that WaPaC.exe, running as a separate process, reads them.
            key.Flush()
        End Using
    End Sub

    Private Shared Sub RunWaPaC()
        ' UseShellExecute False lets mono be started directly. The test waits for the program and
        ' fails on any exit code but 0.
        Using p As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(Folder, "WaPaC.exe") & """") With {.UseShellExecute = False})
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    ''' <summary>Reads a value as WaPaC.exe left it, through a key opened and closed here: Mono keeps the values of a key still open.</summary>
    Private Shared Function Value(ByVal key As String, ByVal name As String) As Object
        Using k As RegistryKey = Registry.CurrentUser.OpenSubKey(key)
            ' ?. returns Nothing when the key does not exist, which the tests use to show a target
            ' was left unset.
            Return k?.GetValue(name)
        End Using
    End Function

    Private Shared Function Today() As String
        ' TrimEnd drops the trailing line break, so the text can match a path in Pictures.
        Return File.ReadAllText(Path.Combine(Home, ".phone_today")).TrimEnd()
    End Function

    <Fact>
    Public Sub SetsPicturesFromTheListedFoldersAndBooksItsNextRunOnce()
        Dim booked As String = Folder & "\WaPac.exe"
        Dim earliest As DateTime = DateTime.Now.AddMinutes(10).AddSeconds(-1)
        ' This object names the same path a day ahead. Single below then requires exactly one
        ' notification line containing the path after the run.
        Dim earlier As New SapScheduler.Scheduler(DateTime.Now.AddDays(1), booked, "")
        Options(1, 1, 1, 0)
        RunWaPaC()
        Assert.Contains(Today(), Pictures)
        Assert.Contains(Value(Manila, "HomeBackgroundPath"), Pictures)
        Assert.Contains(Value(S2U2, "Wallpaper"), Pictures)
        Dim bookings As String() = File.ReadAllLines(Path.Combine(Home, ".phone_notifications"))
        Dim booking As String() = bookings.Single(Function(b) b.Contains(booked)).Split(ControlChars.Tab)
        Assert.Equal(booked, booking(2))
        Assert.InRange(DateTime.Parse(booking(1)), earliest, DateTime.Now.AddMinutes(10))
    End Sub

    <Fact>
    Public Sub SetsOnlyTheChosenTargetsAndOnePictureForAllWithSameWP4All()
        ' With Both set, the same picture must go to Today, Manila and S2U2.
        Options(1, 1, 1, 1)
        RunWaPaC()
        Assert.Equal(Today(), Value(Manila, "HomeBackgroundPath"))
        Assert.Equal(Today(), Value(S2U2, "Wallpaper"))
        ' The targets and the Today file are cleared so the second run's results cannot be left
        ' over from the first.
        Registry.CurrentUser.DeleteSubKeyTree(Manila)
        Registry.CurrentUser.DeleteSubKeyTree(S2U2)
        File.Delete(Path.Combine(Home, ".phone_today"))
        Options(1, 0, 0, 0)
        RunWaPaC()
        Assert.Contains(Today(), Pictures)
        Assert.Null(Value(Manila, "HomeBackgroundPath"))
        Assert.Null(Value(S2U2, "Wallpaper"))
    End Sub

    <Fact>
    Public Sub AFolderWithoutPicturesChangesNoWallpaperAndStillBooksTheNextRun()
        ' All outputs are cleared first, so their absence after the run comes from this run alone.
        Directory.CreateDirectory("/tmp/wapac-run/empty")
        Registry.CurrentUser.DeleteSubKeyTree(Manila, False)
        Registry.CurrentUser.DeleteSubKeyTree(S2U2, False)
        File.Delete(Path.Combine(Home, ".phone_today"))
        File.Delete(Path.Combine(Home, ".phone_notifications"))
        File.WriteAllLines(Path.Combine(Folder, "DirList.txt"), {"\tmp\wapac-run\empty"})
        Options(1, 1, 1, 0)
        RunWaPaC()
        Assert.Null(Value(Manila, "HomeBackgroundPath"))
        Assert.Null(Value(S2U2, "Wallpaper"))
        Assert.False(File.Exists(Path.Combine(Home, ".phone_today")))
        ' Even with no picture to set, the run must still book itself.
        Assert.Contains(File.ReadAllLines(Path.Combine(Home, ".phone_notifications")), Function(b) b.Contains(Folder & "\WaPac.exe"))
    End Sub
End Class
