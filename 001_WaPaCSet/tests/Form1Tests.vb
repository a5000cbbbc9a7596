''' <summary>
''' Drives WaPaCSet as Form1.Main starts it, on the 240x320 screen that the README's test command
''' gives it, with the phone's \tmp\wapac-tests\a and b holding pictures and \tmp\wapac-tests\empty
''' holding none.
''' </summary>
Public Class Form1Tests
    ''' <summary>
    ''' Registry.SetValue and GetValue take a full path with its hive, so Key carries the
    ''' HKEY_CURRENT_USER prefix, while the constructor deletes the same key relative to
    ''' Registry.CurrentUser.
    ''' </summary>
    Const Key As String = "HKEY_CURRENT_USER\Software\WaPaC"
    ''' <summary>
    ''' The tests compare this backslash path directly with the texts Form1 shows in
    ''' SelectedFolders, in DirList.txt and in FolderList's column header.
    ''' </summary>
    Const Pics As String = "\tmp\wapac-tests"
    ''' <summary>
    ''' This is the folder the Form1 assembly was loaded from. The tests expect DirList.txt, the
    ''' shortcut's target and the booked program path all to lie here.
    ''' </summary>
    Private Shared ReadOnly Folder As String = Path.GetDirectoryName(GetType(Form1).Assembly.Location)
    Private Shared ReadOnly DirList As String = Path.Combine(Folder, "DirList.txt")
    ''' <summary>
    ''' Boxes from every Run in one test are appended here in the order they appear. Tests compare
    ''' the whole list or pick an entry by index, so a test that needs a fresh count clears it
    ''' first.
    ''' </summary>
    Private ReadOnly Messages As New List(Of String)
    ''' <summary>
    ''' Every message box gets this result. A test sets it before a Run to choose Yes or No.
    ''' </summary>
    Private Answer As DialogResult = DialogResult.OK

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test. It removes the
    ''' saved folder list and the WaPaC key (False means an absent key is no error), and it
    ''' recreates the test folders, which CreateDirectory leaves alone if they exist.
    ''' </summary>
    Public Sub New()
        File.Delete(DirList)
        Registry.CurrentUser.DeleteSubKeyTree("Software\WaPaC", False)
        Directory.CreateDirectory(Pics & "\empty")
        Directory.CreateDirectory(Pics & "\a")
        Directory.CreateDirectory(Pics & "\b")
        ' The files are empty. Only their names and extensions make a and b count as holding
        ' pictures, while empty holds no file at all.
        File.WriteAllText(Pics & "\a\sea.jpg", "")
        File.WriteAllText(Pics & "\b\sky.png", "")
    End Sub

    ''' <summary>
    ''' Starts the program as Form1.Main does, runs the step on its form once it is open, then
    ''' closes it unless the step did. Each message box is answered with Answer and its text, which
    ''' Mono's MessageBox keeps in msgbox_text, kept in Messages.
    ''' </summary>
    Private Sub Run(ByVal stepOnForm As Action(Of Form))
        ' The step runs inside a timer tick on Main's message loop, so an exception is kept here
        ' and rethrown only after Main returns.
        Dim failure As Exception = Nothing
        ' Both timers are started before Main, so their ticks fire on its message loop. The opened
        ' timer fires once; the answering timer keeps polling every 100 ms for as long as Run
        ' lasts.
        Dim opened As New Timer With {.Interval = 100, .Enabled = True}
        Dim answering As New Timer With {.Interval = 100, .Enabled = True}
        AddHandler answering.Tick,
            Sub()
                ' Any open form not named Form1 is taken as a message box. Exit For means each
                ' tick answers at most one box, and the next box waits for the next tick.
                For Each box As Form In Application.OpenForms
                    If box.Name <> "Form1" Then
                        ' If the box has no msgbox_text field, ?. yields Nothing and Nothing is
                        ' still recorded, so the count in Messages still matches the number of
                        ' boxes.
                        Messages.Add(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(box))
                        ' Setting DialogResult on a form shown modally closes it and makes its
                        ' Show call return this value.
                        box.DialogResult = Answer
                        Exit For
                    End If
                Next
            End Sub
        AddHandler opened.Tick,
            Sub()
                ' The timer is stopped before the step runs. A message box opened by the step runs
                ' a nested loop, and without the stop the step could start a second time during
                ' it.
                opened.Stop()
                Dim f As Form = Application.OpenForms("Form1")
                Try
                    stepOnForm(f)
                Catch e As Exception
                    failure = e
                End Try
                ' A step that already closed the form, for example by clicking ExitMenu, leaves it
                ' disposed, so it is not closed twice.
                If Not f.IsDisposed Then f.Close()
            End Sub
        Form1.Main()
        opened.Dispose()
        answering.Dispose()
        ' Capture(...).Throw rethrows with the exception's original stack trace, so a failed
        ' assertion reports where it failed inside the step.
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    ''' <summary>A control or menu item of the form, by its name in Form1.</summary>
    Private Shared Function Part(ByVal f As Form, ByVal name As String) As Object
        ' Returns Object, so callers reach Checked, Text, Value or PerformClick by late binding.
        ' The name must match a non-public instance property of Form1, or GetValue is called on
        ' Nothing.
        Return f.GetType().GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)
    End Function

    Private Shared Function Texts(ByVal list As ListView) As String()
        ' The texts come in display order, so assertions over them check order as well.
        Return list.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray()
    End Function

    Private Shared Function Item(ByVal f As Form, ByVal name As String) As ListViewItem
        Dim list As ListView = Part(f, "FolderList")
        ' Single throws when no row, or more than one row, has this text, so a missing folder
        ' fails the test at this point.
        Return list.Items.Cast(Of ListViewItem).Single(Function(i) i.Text = name)
    End Function

    ''' <summary>Taps each folder in turn, as a one-click activation of its row.</summary>
    Private Shared Sub Tap(ByVal f As Form, ByVal ParamArray names() As String)
        For Each name In names
            ' The row is selected first because the activation below carries no item. Invoking
            ' ListView's protected OnItemActivate raises ItemActivate as a real tap would. Each
            ' name must be a row of the list left by the previous tap: "tmp" then "wapac-tests"
            ' walks from \ to \tmp\wapac-tests.
            Item(f, name).Selected = True
            GetType(ListView).GetMethod("OnItemActivate", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Part(f, "FolderList"), {EventArgs.Empty})
        Next
    End Sub

    Private Shared Function Bookings() As String()
        ' The tests split each line of this file by tabs, reading the time from field 1 and the
        ' program path from field 2. A missing file gives an empty array, so a check that nothing
        ' is booked passes.
        Dim database As String = Path.Combine(Environment.GetEnvironmentVariable("HOME"), ".phone_notifications")
        Return If(File.Exists(database), File.ReadAllLines(database), New String() {})
    End Function

    <Fact>
    Public Sub OpeningRestoresFoldersOptionsAndScheduleState()
        ' Stores the state of an earlier session: two folders, 30 minutes, TodayBack off, the
        ' other four options on, and Running 1, which the form is expected to show as "Stop
        ' Schedule".
        File.WriteAllLines(DirList, {Pics & "\a", Pics & "\b"})
        Registry.SetValue(Key, "Interval", 30)
        Registry.SetValue(Key, "TodayBack", 0)
        Registry.SetValue(Key, "ManilaBack", 1)
        Registry.SetValue(Key, "S2U2", 1)
        Registry.SetValue(Key, "Both", 1)
        Registry.SetValue(Key, "StartwithWM", 1)
        Registry.SetValue(Key, "Running", 1)
        Run(Sub(f)
                Assert.Equal({Pics & "\a", Pics & "\b"}, Texts(Part(f, "SelectedFolders")))
                Assert.Equal({False, True, True, True, True}, {Part(f, "TodayBack").Checked, Part(f, "ManilaBack").Checked, Part(f, "S2U2").Checked, Part(f, "Both").Checked, Part(f, "StartwithWM").Checked})
                Assert.Equal(30D, Part(f, "Minutes").Value)
                Assert.Equal("Stop Schedule", Part(f, "ScheduleButton").Text)
                Assert.True(Part(f, "SaveButton").Enabled)
                Assert.True(Part(f, "ScheduleButton").Enabled)
                ' FolderList's first column header names the current folder. At the root it is "\"
                ' and there is no ".." row.
                Assert.Equal("\", Part(f, "FolderList").Columns(0).Text)
                Assert.Contains("tmp", Texts(Part(f, "FolderList")))
                Assert.DoesNotContain("..", Texts(Part(f, "FolderList")))
                Assert.True(Part(f, "FolderList").Height > 0 And Part(f, "SelectedFolders").Height > 0)
            End Sub)
    End Sub

    <Fact>
    Public Sub OpeningInLandscapeStillShowsBothFolderLists()
        ' My.MyProject.Forms is Friend, so reflection is needed to reach it. Setting Width to 400
        ' on its Form1, wider than the 240x320 screen is tall-wise, makes the form open in
        ' landscape, and the test then checks that the lists still stack above IntervalText.
        Dim forms As Object = GetType(Form1).Assembly.GetType("WaPaC_Set.My.MyProject").GetProperty("Forms", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        forms.Form1.Width = 400
        Run(Sub(f) Assert.True(Part(f, "FolderList").Top < Part(f, "SelectedFolders").Top And Part(f, "SelectedFolders").Bottom < Part(f, "IntervalText").Top))
    End Sub

    <Fact>
    Public Sub BrowsingOpensFoldersAndGoesUp()
        Run(Sub(f)
                Tap(f, "tmp", "wapac-tests")
                Assert.Equal(Pics, Part(f, "FolderList").Columns(0).Text)
                ' The rows are sorted first, so the test does not depend on the order in which the
                ' form lists folders.
                Assert.Equal({"..", "a", "b", "empty"}, Texts(Part(f, "FolderList")).OrderBy(Function(n) n))
                Tap(f, "..")
                Assert.Equal("\tmp", Part(f, "FolderList").Columns(0).Text)
                Assert.Contains("wapac-tests", Texts(Part(f, "FolderList")))
                Tap(f, "..")
                Assert.Equal("\", Part(f, "FolderList").Columns(0).Text)
                Assert.DoesNotContain("..", Texts(Part(f, "FolderList")))
            End Sub)
    End Sub

    <Fact>
    Public Sub EachTickAddsAndEachUntickRemovesItsFolderOnce()
        ' With both folders saved, browsing into wapac-tests should show a and b already ticked.
        File.WriteAllLines(DirList, {Pics & "\a", Pics & "\b"})
        Run(Sub(f)
                Tap(f, "tmp", "wapac-tests")
                Assert.True(Item(f, "a").Checked And Item(f, "b").Checked)
                Assert.True(Part(f, "ScheduleButton").Enabled)
                ' Changing Checked from code raises ListView's ItemChecked, so these lines drive
                ' the form's tick handling without any tap.
                Item(f, "b").Checked = False
                Assert.Equal({Pics & "\a"}, Texts(Part(f, "SelectedFolders")))
                ' Once the list differs from the saved one, scheduling is expected to be off until
                ' the list is saved.
                Assert.False(Part(f, "ScheduleButton").Enabled)
                Item(f, "b").Checked = True
                Assert.Equal({Pics & "\a", Pics & "\b"}, Texts(Part(f, "SelectedFolders")))
                ' Ticking ".." must leave the list unchanged.
                Item(f, "..").Checked = True
                Assert.Equal({Pics & "\a", Pics & "\b"}, Texts(Part(f, "SelectedFolders")))
                Item(f, "a").Checked = False
                Item(f, "b").Checked = False
                Assert.Empty(Texts(Part(f, "SelectedFolders")))
                Assert.False(Part(f, "SaveButton").Enabled)
                Item(f, "empty").Checked = True
                Assert.Equal({Pics & "\empty"}, Texts(Part(f, "SelectedFolders")))
                Assert.True(Part(f, "SaveButton").Enabled)
            End Sub)
    End Sub

    <Fact>
    Public Sub SaveListWritesTheFoldersOnlyWhenTheyHoldPictures()
        File.WriteAllLines(DirList, {Pics & "\a"})
        Run(Sub(f)
                Tap(f, "tmp", "wapac-tests")
                ' After this untick and tick the list holds only empty, which has no pictures.
                ' Save must then refuse with a message, keep DirList.txt as it was and leave
                ' scheduling off.
                Item(f, "a").Checked = False
                Item(f, "empty").Checked = True
                Part(f, "SaveButton").PerformClick()
                Assert.Equal({"Wallpapers not found in the selected folder(s)!"}, Messages)
                Assert.Equal({Pics & "\a"}, File.ReadAllLines(DirList))
                Assert.False(Part(f, "ScheduleButton").Enabled)
                ' The list is now empty then b, and b holds sky.png, so Save succeeds. It writes
                ' the folders in tick order, and its message is Messages(1) because the refusal
                ' came first.
                Item(f, "b").Checked = True
                Part(f, "Minutes").Value = 15
                Part(f, "SaveButton").PerformClick()
                Assert.Equal("Folders list saved. Scheduling now possible.", Messages(1))
                Assert.Equal({Pics & "\empty", Pics & "\b"}, File.ReadAllLines(DirList))
                Assert.True(Part(f, "ScheduleButton").Enabled)
            End Sub)
        ' The interval is read only after Run, so it shows what the Save click stored.
        Assert.Equal(15, Registry.GetValue(Key, "Interval", 0))
    End Sub

    <Fact>
    Public Sub OptionsToggleKeepOneUserInterfaceAndAreStoredAtExit()
        Run(Sub(f)
                ' The constructor removed the key, so the form opens with its defaults: TodayBack
                ' on and 5 minutes.
                Assert.True(Part(f, "TodayBack").Checked)
                Assert.Equal(5D, Part(f, "Minutes").Value)
                ' The clicks in order: TodayBack is the only UI on, so it stays on (message 1);
                ' Manila on; Today off; Manila is the only one, so it stays (message 2); S2U2 on;
                ' Manila off; S2U2 is the only one (message 3); Both on. The result is 0, 0, 1, 1.
                Part(f, "TodayBack").PerformClick()
                Assert.True(Part(f, "TodayBack").Checked)
                Part(f, "ManilaBack").PerformClick()
                Part(f, "TodayBack").PerformClick()
                Part(f, "ManilaBack").PerformClick()
                Assert.True(Part(f, "ManilaBack").Checked)
                Part(f, "S2U2").PerformClick()
                Part(f, "ManilaBack").PerformClick()
                Part(f, "S2U2").PerformClick()
                Part(f, "Both").PerformClick()
                Assert.Equal(Enumerable.Repeat("You must choose at least one UI!", 3), Messages)
                Part(f, "Minutes").Value = 20
                Part(f, "ExitMenu").PerformClick()
            End Sub)
        ' A default of -1 makes a missing value fail instead of matching 0.
        Assert.Equal({0, 0, 1, 1, 20}, {"TodayBack", "ManilaBack", "S2U2", "Both", "Interval"}.Select(Function(n) Registry.GetValue(Key, n, -1)))
        Run(Sub(f)
                Assert.Equal({False, False, True, True}, {Part(f, "TodayBack").Checked, Part(f, "ManilaBack").Checked, Part(f, "S2U2").Checked, Part(f, "Both").Checked})
                Assert.Equal(20D, Part(f, "Minutes").Value)
            End Sub)
        ' With Interval 0 stored, the form is expected to open with its defaults again, even
        ' though TodayBack is still stored as 0.
        Registry.SetValue(Key, "Interval", 0)
        Run(Sub(f)
                Assert.True(Part(f, "TodayBack").Checked)
                Assert.Equal(5D, Part(f, "Minutes").Value)
            End Sub)
    End Sub

    <Fact>
    Public Sub ClearSenseEmptiesTheManilaBackground()
        Registry.SetValue("HKEY_CURRENT_USER\Software\HTC\Manila", "HomeBackgroundPath", "\My Pictures\old.jpg")
        Run(Sub(f) Part(f, "ClearSense").PerformClick())
        ' The value must be an empty string. A deleted value would return the Nothing default and
        ' fail.
        Assert.Equal("", Registry.GetValue("HKEY_CURRENT_USER\Software\HTC\Manila", "HomeBackgroundPath", Nothing))
    End Sub

    <Fact>
    Public Sub StartWithWindowsWritesAndDeletesTheShortcut()
        ' The shortcut must hold target's length followed by target. If Folder were "\A", target
        ' would be #"\A\WaPaC.exe", which is 15 characters, so the file would read
        ' 15#"\A\WaPaC.exe".
        Dim target As String = "#""" & Folder & "\WaPaC.exe"""
        Run(Sub(f)
                Part(f, "StartwithWM").PerformClick()
                Assert.Equal(target.Length & target, File.ReadAllText("\Windows\StartUp\WaPaC.lnk"))
                Part(f, "StartwithWM").PerformClick()
                Assert.False(File.Exists("\Windows\StartUp\WaPaC.lnk"))
            End Sub)
    End Sub

    <Fact>
    Public Sub StartAndStopScheduleBookAndClearTheNextRun()
        File.WriteAllLines(DirList, {Pics & "\a"})
        ' booked is matched by Contains and then by exact, case-sensitive equality, so the booked
        ' path must read exactly this.
        Dim booked As String = Folder & "\WaPac.exe"
        ' No Interval is stored, so the 5-minute default applies. The booking must fall between
        ' one second short of five minutes from before the click and five minutes from after it.
        Dim earliest As DateTime = DateTime.Now.AddMinutes(5).AddSeconds(-1)
        Run(Sub(f) Part(f, "ScheduleButton").PerformClick())
        Dim booking As String() = Bookings().Single(Function(b) b.Contains(booked)).Split(ControlChars.Tab)
        Assert.Equal(booked, booking(2))
        Assert.InRange(DateTime.Parse(booking(1)), earliest, DateTime.Now.AddMinutes(5))
        Assert.Equal(1, Registry.GetValue(Key, "Running", 0))
        Run(Sub(f)
                Assert.Equal("Stop Schedule", Part(f, "ScheduleButton").Text)
                Part(f, "ScheduleButton").PerformClick()
            End Sub)
        ' Stopping the schedule must remove the booking, leaving no line that names the path.
        Assert.DoesNotContain(Bookings(), Function(b) b.Contains(booked))
        Run(Sub(f) Assert.Equal("Start Schedule", Part(f, "ScheduleButton").Text))
    End Sub

    <Fact>
    Public Sub ExitAsksToSaveAChangedFolderList()
        ' Each call ticks one folder in a fresh run and exits, which should ask whether to save.
        ' Answer is chosen before each call.
        Dim tickAndExit As Action(Of String) =
            Sub(name) Run(Sub(f)
                              Tap(f, "tmp", "wapac-tests")
                              Item(f, name).Checked = True
                              Part(f, "ExitMenu").PerformClick()
                          End Sub)
        Answer = DialogResult.No
        tickAndExit("a")
        Assert.Equal({"The selected folders list changed. Do you want to save it?"}, Messages)
        ' The answer was No, and the constructor deleted DirList.txt, so it must still be absent.
        Assert.False(File.Exists(DirList))
        Answer = DialogResult.Yes
        tickAndExit("b")
        ' The earlier run saved nothing, so this run began with an empty list and saves only b.
        Assert.Equal({Pics & "\b"}, File.ReadAllLines(DirList))
        Messages.Clear()
        ' The list is unchanged since it was saved, so exiting asks nothing. Exiting is also
        ' expected to store the default TodayBack of 1.
        Run(Sub(f) Part(f, "ExitMenu").PerformClick())
        Assert.Empty(Messages)
        Assert.Equal(1, Registry.GetValue(Key, "TodayBack", 0))
    End Sub
End Class
