''' <summary>
''' Lets the user browse the device's folders, tick the ones holding wallpaper pictures, and start
''' or stop a timed run of WaPaC.exe from the program's own folder. Form1_Load lays out the controls
''' from the form and screen sizes, reads the saved folder list from DirList.txt and the options
''' from HKEY_CURRENT_USER\Software\WaPaC, then lists the root folder. Ticking a row in FolderList
''' adds or removes its full path in SelectedFolders and marks the list as changed. That disables
''' scheduling until SaveList has found at least one picture and rewritten DirList.txt. FullPath is
''' the state that browsing and ticking share, since both build each row's full path from it.
''' </summary>
Public Class Form1

    Const SW_MINIMIZED As Integer = 6 ' let's create some constants :-)
    Private Declare Function SendMessage Lib "coredll.dll" (ByVal hwnd As IntPtr, ByVal wMsg As UInt32, ByVal wParam As Int32, ByVal lParam As Int32) As Int32 'import SendMessage to send a windowmessage to a windowhandle
    Public Declare Function ShowWindow Lib "coredll.dll" (ByVal hWnd As IntPtr, ByVal nCmdShow As Int32) As Int32 'import ShowWindow to change the visibility of a window
    Private HWND_BROADCAST As IntPtr = New IntPtr(&HFFFF) 'again some constants used to invoke senddmessage
    Private WM_SETTINGCHANGE As UInt32 = 26 'number to specify the message we send
    <System.Runtime.InteropServices.DllImport("aygshell.dll", EntryPoint:="#169")> _
    Private Shared Function SHSetAsWatermark(ByVal hWnd As IntPtr, ByVal lpszFile As String, ByVal iWhich As Integer, ByRef pdwAlpha As UInt32) As Boolean
    End Function

    ''' <summary>
    ''' Filled in Form1_Load, and CurrentFolder is the base of every path the form writes:
    ''' DirList.txt, the scheduled executable and the startup shortcut's target.
    ''' </summary>
    Private AssemblyPath As String
    Private CurrentFolder As String
    Private Filelist(10000) As String
    Private NumberofPics As Integer = 0
    ''' <summary>
    ''' Set when a tick changes SelectedFolders and cleared after the list is loaded or saved; while
    ''' True, ticking keeps ScheduleButton disabled and exiting offers to save.
    ''' </summary>
    Private FoldersChanged As Boolean = False


    ''' <summary>
    ''' The folder being browsed: "\" at the root, otherwise a path with no trailing backslash such
    ''' as "\Storage Card\DCIM".
    ''' </summary>
    Private FullPath As String = "\"
    Private CheckedByMe As Boolean = False

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Public Shared Sub Main()

        Application.Run(Form1)

    End Sub

    Private Sub DirectoryList(ByVal FullDirName As String)
        Dim di As New System.IO.DirectoryInfo(FullDirName) 'Create a DirectoryInfo object
        Dim diar1 As System.IO.DirectoryInfo()
        Dim mylistitem As ListViewItem
        Dim dra As System.IO.DirectoryInfo
        Dim Separator As String
        Dim i As Integer

        ' The column header doubles as the location display, showing the folder being listed.
        FolderList.Columns.Item(0).Text = FullDirName

        FolderList.Items.Clear() 'Clear the previous list

        ' The root has no parent, so ".." is offered at every level except "\".
        If FullDirName <> "\" Then
            mylistitem = New ListViewItem("..") 'Add the ".." element - example: going from "\Storage Card\DCIM" => "\Storage Card"
            FolderList.Items.Add(mylistitem)
        End If

        diar1 = di.GetDirectories() 'List the directories inside the current folder

        For Each dra In diar1 'Read all the elements (folders)
            ' Names are compared exactly and at every depth, so a folder called "Temp" on a
            ' storage card is hidden as well.
            If dra.Name <> "Windows" And dra.Name <> "Program Files" And dra.Name <> "Application Data" And dra.Name <> "ConnMgr" And dra.Name <> "Documents and Settings" And dra.Name <> "Temp" Then 'Don't add the SYSTEM folders
                mylistitem = New ListViewItem(dra.Name) 'Create a ListViewItem of every folder
                Separator = "\"
                ' At the root the path already ends in "\", so this avoids building "\\DCIM".
                If FullPath = "\" Then Separator = ""

                ' Matching builds paths from FullPath, not FullDirName, so callers must update
                ' FullPath first and pass it in.
                For i = 0 To SelectedFolders.Items.Count - 1
                    If SelectedFolders.Items.Item(i).Text = FullPath & Separator & mylistitem.Text Then
                        mylistitem.Checked = True
                    End If
                Next i

                FolderList.Items.Add(mylistitem) 'Add the folder to the list   
            End If
        Next
    End Sub

    Private Sub ExitMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ExitMenu.Click

        SaveConfig()

        If FoldersChanged = True And SelectedFolders.Items.Count <> 0 Then
            If MessageBox.Show("The selected folders list changed. Do you want to save it?", "WaPaC", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                SaveList()
            End If

        End If
        Me.Close()

    End Sub

    Private Sub FolderList_ItemActivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles FolderList.ItemActivate
        If FolderList.SelectedIndices.Count <> 0 Then
            If FolderList.Items(FolderList.SelectedIndices.Item(0)).Text = ".." Then
                ' Drops the last segment: "\Storage Card\DCIM" has its last "\" at index 13 and
                ' becomes "\Storage Card"; "\Storage Card" has it at index 0 and becomes "", which
                ' the next line turns back into "\".
                FullPath = FullPath.Substring(0, FullPath.LastIndexOf("\"))
                If FullPath = "" Then FullPath = "\"
                DirectoryList(FullPath) 'Load the previous folder
            Else
                Dim Separator As String = "\"
                If FullPath = "\" Then Separator = ""
                FullPath = FullPath & Separator & FolderList.Items(FolderList.SelectedIndices.Item(0)).Text 'Update the path
                DirectoryList(FullPath)
            End If
        End If
    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim MaxWidth As Integer = Me.Width, MaxHeight As Integer = Me.Height
        ' Gap is 3% of the form height, rounded, e.g. a height of 268 gives 8.04, so 8 pixels.
        Dim Gap As Byte = Math.Round(MaxHeight * 0.03)
        Dim ScaleToAdd As Double = 0, ScaleToAddForFolders As Double = 0, ScreenHeight As Integer

        ScreenHeight = Screen.PrimaryScreen.Bounds.Height
        FolderList.Top = CreatedText.Height
        FolderList.Width = MaxWidth
        ' The ratio is form width over screen height. For example, 240 / 320 = 0.75 selects 0.45
        ' and 0.2. Any other ratio, such as 0.65 or a landscape screen's 1.33, takes the smallest
        ' scales, 0.4 and 0.15.
        Select Case MaxWidth / ScreenHeight
            Case 0.5 To 0.6
                ScaleToAdd = 0.5
                ScaleToAddForFolders = 0.25
            Case 0.7 To 0.8
                ScaleToAdd = 0.45
                ScaleToAddForFolders = 0.2
            Case Else
                ScaleToAdd = 0.4
                ScaleToAddForFolders = 0.15
        End Select

        FolderList.Height = Math.Round(MaxHeight * ScaleToAdd)
        FolderList.Left = 0

        ' The lists are stacked with no space between them, below CreatedText; the buttons and
        ' interval controls follow under SelectedFolders.
        SelectedFolders.Top = FolderList.Top + FolderList.Height
        SelectedFolders.Height = Math.Round(MaxHeight * ScaleToAddForFolders)

        ' The interval label and spinner take the right half of the form, and the buttons take the
        ' left half.
        IntervalText.Top = SelectedFolders.Height + SelectedFolders.Top + (Gap + 5)
        IntervalText.Left = Math.Round(MaxWidth / 2) + 5
        IntervalText.Width = Math.Round(MaxWidth / 2) - 10

        SaveButton.Top = IntervalText.Top - 5
        SaveButton.Width = Math.Round(MaxWidth / 2) - 10
        SaveButton.Left = 5

        SaveProgress.Left = SaveButton.Left
        SaveProgress.Top = SaveButton.Top

        ScheduleButton.Left = 5
        ScheduleButton.Width = Math.Round(MaxWidth / 2) - 10
        ScheduleButton.Top = SaveButton.Top + SaveButton.Height + Gap

        Minutes.Top = IntervalText.Top + IntervalText.Height
        Minutes.Width = Math.Round(MaxWidth * 0.25)
        ' Centres the spinner in the right half: with a width of 240, Minutes.Width is 60 and Left
        ' is 120 + 30 = 150.
        Minutes.Left = Math.Round(MaxWidth / 2) + Math.Round(Minutes.Width / 2)

        AssemblyPath = System.Reflection.Assembly.GetExecutingAssembly().Location
        CurrentFolder = System.IO.Path.GetDirectoryName(AssemblyPath)

        ' Order matters: LoadConfig enables the buttons from the count in SelectedFolders, and
        ' DirectoryList pre-checks rows from it, so the list must be loaded first.
        LoadFileList()
        LoadConfig()
        DirectoryList(FullPath)
    End Sub

    Private Sub LoadFileList()
        Dim FStream As System.IO.FileStream
        Dim SReader As System.IO.StreamReader
        Dim FileLine As String
        Dim Mylistitem As ListViewItem

        ' A missing or unreadable DirList.txt is silently ignored, leaving SelectedFolders empty
        ' on first run.
        Try
            FStream = New System.IO.FileStream(CurrentFolder & "\DirList.txt", IO.FileMode.Open, IO.FileAccess.Read)
            SReader = New System.IO.StreamReader(FStream)

            FileLine = SReader.ReadLine

            ' ReadLine returns Nothing at end of file, which VB compares equal to "", so reading
            ' stops at the end or at the first blank line, and any paths after a blank line are
            ' not loaded.
            While FileLine <> ""
                Mylistitem = New ListViewItem(FileLine)
                SelectedFolders.Items.Add(Mylistitem)
                FileLine = SReader.ReadLine
            End While

            SReader.Close()

        Catch

        End Try
        ' The list just loaded matches the file, so it counts as unchanged.
        FoldersChanged = False
    End Sub

    Private Sub SaveList()
        Dim FStream As System.IO.FileStream
        Dim SWriter As System.IO.StreamWriter
        Dim DirInfo As System.IO.DirectoryInfo
        Dim FilesInfo As System.IO.FileInfo()
        Dim i As Integer

        NumberofPics = 0

        ' Counts .jpg, .jpeg, .png and .bmp files directly inside each selected folder; the total
        ' is only compared with zero.
        For i = 0 To SelectedFolders.Items.Count - 1
            DirInfo = New System.IO.DirectoryInfo(SelectedFolders.Items.Item(i).Text)
            FilesInfo = DirInfo.GetFiles("*.jpg")
            NumberofPics = NumberofPics + FilesInfo.Length
            FilesInfo = DirInfo.GetFiles("*.jpeg")
            NumberofPics = NumberofPics + FilesInfo.Length
            FilesInfo = DirInfo.GetFiles("*.png")
            NumberofPics = NumberofPics + FilesInfo.Length
            FilesInfo = DirInfo.GetFiles("*.bmp")
            NumberofPics = NumberofPics + FilesInfo.Length
        Next

        If NumberofPics > 0 Then
            ' FileMode.Create overwrites the previous list; one path per line is the format
            ' LoadFileList reads back.
            FStream = New System.IO.FileStream(CurrentFolder & "\DirList.txt", IO.FileMode.Create, IO.FileAccess.Write)
            SWriter = New System.IO.StreamWriter(FStream)

            For i = 0 To SelectedFolders.Items.Count - 1
                SWriter.Write(SelectedFolders.Items.Item(i).Text & ControlChars.NewLine)
            Next

            SWriter.Close()
            MessageBox.Show("Folders list saved. Scheduling now possible.")
            ScheduleButton.Enabled = True
        Else
            ' With no pictures the previous DirList.txt is left as it was.
            MessageBox.Show("Wallpapers not found in the selected folder(s)!")
            ScheduleButton.Enabled = False
        End If

    End Sub

    Private Sub SaveConfig()

        ' Each check state is stored as a DWORD 1 or 0, which LoadConfig turns back into a
        ' Boolean.
        Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\WaPaC", "TodayBack", Convert.ToInt16(TodayBack.Checked), Microsoft.Win32.RegistryValueKind.DWord)
        Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\WaPaC", "ManilaBack", Convert.ToInt16(ManilaBack.Checked), Microsoft.Win32.RegistryValueKind.DWord)
        Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\WaPaC", "Both", Convert.ToInt16(Both.Checked), Microsoft.Win32.RegistryValueKind.DWord)
        Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\WaPaC", "S2U2", Convert.ToInt16(S2U2.Checked), Microsoft.Win32.RegistryValueKind.DWord)
        Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\WaPaC", "Interval", Minutes.Value, Microsoft.Win32.RegistryValueKind.DWord)
        Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\WaPaC", "StartwithWM", Convert.ToInt16(StartwithWM.Checked), Microsoft.Win32.RegistryValueKind.DWord)

    End Sub


    Private Sub LoadConfig()
        ' Registry.GetValue returns the default 5 when only the value is missing, but Nothing when
        ' the WaPaC key itself is absent, and Convert.ToInt16(Nothing) gives 0.
        Dim Interval As Integer = Convert.ToInt16(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\WaPaC", "Interval", 5))

        TodayBack.Checked = Convert.ToBoolean(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\WaPaC", "TodayBack", 1))
        ManilaBack.Checked = Convert.ToBoolean(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\WaPaC", "ManilaBack", 0))
        Both.Checked = Convert.ToBoolean(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\WaPaC", "Both", 0))

        ' An interval of 0 means no key was found, as on first run. Convert.ToBoolean(Nothing)
        ' then left every option unchecked, so this restores 5 minutes and ticks TodayBack to keep
        ' at least one UI selected.
        If Interval = 0 Then
            Minutes.Value = 5
            TodayBack.Checked = True
        Else
            Minutes.Value = Interval
        End If

        S2U2.Checked = Convert.ToBoolean(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\WaPaC", "S2U2", 0))

        ' Running is written by ScheduleButton_Click, so the button's caption reflects a schedule
        ' started in an earlier session.
        If CBool(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\WaPaC", "Running", 0)) Then
            ScheduleButton.Text = "Stop Schedule"
        Else
            ScheduleButton.Text = "Start Schedule"
        End If

        StartwithWM.Checked = Convert.ToBoolean(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\WaPaC", "StartwithWM", 0))

        ' Only turns buttons on; both keep their designer state when the list is empty.
        If SelectedFolders.Items.Count <> 0 Then SaveButton.Enabled = True

        If SelectedFolders.Items.Count <> 0 Then ScheduleButton.Enabled = True

    End Sub

    Private Sub SaveButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveButton.Click

        If SelectedFolders.Items.Count = 0 Then
            MessageBox.Show("You need to select at least 1 folder!")
        Else
            SaveList()
            SaveConfig()
            ' Cleared even when SaveList found no pictures and wrote nothing.
            FoldersChanged = False
        End If

    End Sub

    Private Sub TodayBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TodayBack.Click
        ' The handler flips Checked itself. If that leaves TodayBack, ManilaBack and S2U2 all
        ' unchecked, it is re-checked, so at least one UI stays chosen.
        TodayBack.Checked = Not TodayBack.Checked

        If TodayBack.Checked = False And ManilaBack.Checked = False And S2U2.Checked = False Then
            MessageBox.Show("You must choose at least one UI!")
            TodayBack.Checked = True
        End If

    End Sub

    Private Sub ManilaBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ManilaBack.Click
        ManilaBack.Checked = Not ManilaBack.Checked

        If TodayBack.Checked = False And ManilaBack.Checked = False And S2U2.Checked = False Then
            MessageBox.Show("You must choose at least one UI!")
            ManilaBack.Checked = True
        End If

    End Sub

    Private Sub Both_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Both.Click
        ' Both is not part of the at-least-one-UI rule and toggles freely.
        Both.Checked = Not Both.Checked
    End Sub


    Private Sub StartwithWM_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StartwithWM.Click
        Dim FStream As System.IO.FileStream

        StartwithWM.Checked = Not StartwithWM.Checked

        If StartwithWM.Checked = True Then
            FStream = New System.IO.FileStream("\Windows\StartUp\WaPaC.lnk", System.IO.FileMode.Create, System.IO.FileAccess.Write)
            Dim w As New System.IO.StreamWriter(FStream)
            ' The shortcut body is the target's length followed by the target, e.g. for "\Program
            ' Files\WaPaC" the target #"\Program Files\WaPaC\WaPaC.exe" is 33 characters, so the
            ' file holds 33#"\Program Files\WaPaC\WaPaC.exe".
            Dim Target As String = "#""" & CurrentFolder & "\WaPaC.exe"""
            w.Write(Target.Length.ToString & Target)

            w.Close()
        Else
            ' A missing shortcut or a failed delete is ignored, so unticking cannot raise an
            ' error.
            Try
                System.IO.File.Delete("\Windows\StartUp\WaPaC.lnk")
            Catch
            End Try

        End If
    End Sub

    Private Sub ClearSense_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearSense.Click
        ' Writes only this one string value; none of the form's own settings are saved here.
        Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\HTC\Manila", "HomeBackgroundPath", "")
    End Sub

    Private Sub S2U2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles S2U2.Click
        S2U2.Checked = Not S2U2.Checked

        If TodayBack.Checked = False And ManilaBack.Checked = False And S2U2.Checked = False Then
            MessageBox.Show("You must choose at least one UI!")
            S2U2.Checked = True
        End If

    End Sub

    Private Sub FolderList_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles FolderList.ItemCheck
        Dim i As Integer
        Dim Separator As String = "\"
        Dim mylistitem As ListViewItem

        If FullPath = "\" Then Separator = ""

        ' DirectoryList pre-checks folders already in SelectedFolders before it adds them to
        ' FolderList, which raises no ItemCheck, so a restored check mark adds no folder a second
        ' time, every call here is a tap, and CheckedByMe stays False.
        If Not CheckedByMe Then

            ' The ".." row is for navigation and is forced back to unchecked, so it can never
            ' enter SelectedFolders.
            If FolderList.Items(e.Index).Text = ".." Then
                e.NewValue = CheckState.Unchecked
            Else

                ' CurrentValue is the state before the tap, so Checked here means the user is
                ' unticking; only the first matching path is removed.
                If e.CurrentValue = CheckState.Checked Then
                    For i = 0 To SelectedFolders.Items.Count - 1
                        If SelectedFolders.Items.Item(i).Text = FullPath & Separator & FolderList.Items.Item(e.Index).Text Then
                            SelectedFolders.Items.Remove(SelectedFolders.Items.Item(i))
                            FoldersChanged = True
                            Exit For
                        End If
                    Next i
                Else
                    ' Appends the full path without looking for an existing entry.
                    mylistitem = New ListViewItem(FullPath & Separator & FolderList.Items(e.Index).Text)
                    SelectedFolders.Items.Add(mylistitem)
                    FoldersChanged = True
                End If
            End If
        Else
            CheckedByMe = False
        End If

        ' Save is possible whenever at least one folder is selected, whether or not anything
        ' changed.
        If SelectedFolders.Items.Count = 0 Then
            SaveButton.Enabled = False
        Else
            SaveButton.Enabled = True
        End If

        ' Any unsaved change blocks scheduling until SaveList has rewritten DirList.txt and found
        ' pictures.
        If FoldersChanged Then ScheduleButton.Enabled = False

    End Sub

    Private Sub ScheduleButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ScheduleButton.Click
        Dim AddedTime As DateTime
        Dim FileToRun As String = CurrentFolder & "\WaPac.exe"
        Dim Parameters As String = ""
        Dim AlarmTimer As SapScheduler.Scheduler
        Dim CancelTimer As SapScheduler.Scheduler

        ' The caption holds the schedule state, and it is restored at start-up from the Running
        ' registry value.
        If ScheduleButton.Text = "Start Schedule" Then

            ' The run is set for the interval from now, e.g. 10:00 with Minutes at 5 gives 10:05.
            AddedTime = DateTime.Now.AddMinutes(Minutes.Value)

            AlarmTimer = New SapScheduler.Scheduler(AddedTime, FileToRun, Parameters)
            Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\WaPaC", "Running", Convert.ToInt16(True), Microsoft.Win32.RegistryValueKind.DWord)
            ScheduleButton.Text = "Stop Schedule"
        Else
            ' Stopping builds a Scheduler from the executable path alone, with no time or
            ' parameters, then records Running as 0.
            CancelTimer = New SapScheduler.Scheduler(FileToRun)
            Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\WaPaC", "Running", Convert.ToInt16(False), Microsoft.Win32.RegistryValueKind.DWord)
            ScheduleButton.Text = "Start Schedule"
        End If
    End Sub
End Class
