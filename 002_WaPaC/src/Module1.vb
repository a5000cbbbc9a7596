' Picks random pictures from the folders listed in DirList.txt and applies them as wallpaper to up
' to three targets, then arranges its next launch. Main's order matters: WPListLoad and LoadConfig
' must fill the module fields before SelectPicture reads FolderList and NumberofFolders and
' ChangeWallpaper reads the enabled flags. SelectPicture draws a folder and then a file inside it.
' SetNewTime passes Scheduler the program path and a time Minutes from now.
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Reflection
Imports SapScheduler

Module Module1
    Dim AssemblyPath As String
    ''' <summary>
    ''' Folder of the running assembly; DirList.txt is read from it and WaPac.exe in it is
    ''' scheduled.
    ''' </summary>
    Dim CurrentFolder As String

    ''' <summary>
    ''' Set by LoadConfig from registry values, where 1 enables a target; Both makes all three
    ''' targets share one picture.
    ''' </summary>
    Dim TodayBack As Boolean
    Dim ManilaBack As Boolean
    Dim Both As Boolean
    Dim S2U2Back As Boolean

    ''' <summary>
    ''' Filled in file order by WPListLoad; only indexes below NumberofFolders hold paths.
    ''' </summary>
    Dim FolderList(10000) As String
    Dim NumberofFolders As Integer = 0
    Dim Minutes As Integer = 0

    Public Sub Main()
        AssemblyPath = System.Reflection.Assembly.GetExecutingAssembly.Location
        CurrentFolder = System.IO.Path.GetDirectoryName(AssemblyPath)

        WPListLoad()
        LoadConfig()

        Randomize()
        Dim WPToday As String = SelectPicture(NumberofFolders)
        Dim WPSense As String
        Dim WPS2U2 As String
        ' Today's picture is drawn either way; without Both each target gets its own draw,
        ' possibly from another folder, even when that target is disabled.
        If Both Then
            WPSense = WPToday
            WPS2U2 = WPToday
        Else
            WPSense = SelectPicture(NumberofFolders)
            WPS2U2 = SelectPicture(NumberofFolders)
        End If
        ChangeWallpaper(TodayBack, ManilaBack, S2U2Back, WPToday, WPSense, WPS2U2)
        SetNewTime()
    End Sub

    Private Function SelectPicture(ByVal FolderNumber As Integer) As String
        Randomize()
        ' Rnd is in [0,1), so this picks 0 to FolderNumber-1; with 3 folders, Rnd 0.99 gives
        ' Int(2.97) = 2. With no folders loaded it reads FolderList(0), which is still Nothing, and
        ' there is no picture to return.
        Dim FolderSelected As Integer = CInt(Int(FolderNumber * Rnd()))
        Dim DirectoryPath As String = FolderList(FolderSelected)
        If DirectoryPath Is Nothing Then Return Nothing
        Dim ResultsList(10000) As String
        Dim ArrayNumber As Integer = 0
        Dim FileNumber As Integer
        Dim d As New DirectoryInfo(DirectoryPath)
        ' Pictures are gathered by extension, jpg, jpeg, png and then bmp, so ResultsList holds
        ' them in that order in slots 0 to ArrayNumber-1.
        Dim Files As FileInfo() = d.GetFiles("*.jpg") 'Getting jpg files
        For Each file As FileInfo In Files
            ResultsList(ArrayNumber) = file.FullName
            ArrayNumber = ArrayNumber + 1
        Next
        Files = d.GetFiles("*.jpeg") 'Getting jpeg files
        For Each file As FileInfo In Files
            ResultsList(ArrayNumber) = file.FullName
            ArrayNumber = ArrayNumber + 1
        Next
        Files = d.GetFiles("*.png") 'Getting png Files
        For Each file As FileInfo In Files
            ResultsList(ArrayNumber) = file.FullName
            ArrayNumber = ArrayNumber + 1
        Next
        Files = d.GetFiles("*.bmp") 'Getting bmp Files
        For Each file As FileInfo In Files
            ResultsList(ArrayNumber) = file.FullName
            ArrayNumber = ArrayNumber + 1
        Next

        ' With 4 pictures, Rnd 0.5 gives index 2. With none, ArrayNumber is 0, index 0 holds
        ' Nothing, and ChangeWallpaper skips that target.
        FileNumber = CInt(Int(ArrayNumber * Rnd()))
        Return ResultsList(FileNumber)
    End Function

    Private Sub WPListLoad()
        NumberofFolders = 0
        ' A missing or unreadable list is swallowed, leaving NumberofFolders at however many lines
        ' were read. With none, no wallpaper changes, and the next run is still booked.
        Try
            Dim fs As FileStream = New FileStream(CurrentFolder & "\DirList.txt", FileMode.Open, FileAccess.Read)
            Dim RL As StreamReader = New StreamReader(fs)
            Dim Line As String
            Line = RL.ReadLine()
            ' ReadLine returns Nothing at the end, which VB compares as equal to "", so reading
            ' stops at the first blank line or the end of the file.
            Do While Line <> ""
                FolderList(NumberofFolders) = Line
                NumberofFolders = NumberofFolders + 1
                Line = RL.ReadLine()
            Loop
            RL.Close()
        Catch
        End Try

    End Sub

    Private Sub LoadConfig()
        ' GetValue gives Nothing when the WaPaC key itself is missing, so If falls back to 1 and
        ' Today is on by default; the other flags turn Nothing into False.
        TodayBack = Convert.ToBoolean(If(Registry.GetValue("HKEY_CURRENT_USER\Software\WaPaC", "TodayBack", 1), 1))
        ManilaBack = Convert.ToBoolean(Registry.GetValue("HKEY_CURRENT_USER\Software\WaPaC", "ManilaBack", 0))
        S2U2Back = Convert.ToBoolean(Registry.GetValue("HKEY_CURRENT_USER\Software\WaPaC", "S2U2", 0))
        Both = Convert.ToBoolean(Registry.GetValue("HKEY_CURRENT_USER\Software\WaPaC", "Both", 0))
        ' A missing Interval, or one set to 0, becomes 5 minutes.
        Minutes = Convert.ToInt16(Registry.GetValue("HKEY_CURRENT_USER\Software\WaPaC", "Interval", 5))
        If Minutes = 0 Then Minutes = 5
    End Sub

#Region "Change"

    ''' <summary>
    ''' A target whose picture is Nothing, drawn from a folder without pictures, keeps its wallpaper.
    ''' </summary>
    Private Sub ChangeWallpaper(ByVal WM As Boolean, ByVal Sense As Boolean, ByVal S2U2 As Boolean, ByVal WMPic As String, ByVal SensePic As String, ByVal S2U2Pic As String)
        'Today

        If WM And WMPic IsNot Nothing Then
            Dim Alpha As UInteger = Nothing
            SHSetAsWatermark(IntPtr.Zero, WMPic, 2, Alpha)
            ' Broadcasts a setting change once the watermark is set; the other two targets only
            ' get a registry write.
            SendMessage(HWND_BROADCAST, WM_SETTINGCHANGE, 242, Nothing)
        End If

        'Sense
        If Sense And SensePic IsNot Nothing Then
            Registry.SetValue("HKEY_CURRENT_USER\Software\HTC\Manila", "HomeBackgroundPath", SensePic)
        End If

        'S2U2
        If S2U2 And S2U2Pic IsNot Nothing Then
            Registry.SetValue("HKEY_CURRENT_USER\Software\A_C\S2U2", "Wallpaper", S2U2Pic)
        End If

    End Sub

    Private Declare Function SendMessage Lib "coredll.dll" (ByVal hwnd As IntPtr, ByVal wMsg As UInt32, ByVal wParam As Int32, ByVal lParam As Int32) As Int32
    ''' <summary>
    ''' These are the Win32 values 0xFFFF for the broadcast handle and 0x1A for WM_SETTINGCHANGE.
    ''' </summary>
    Private HWND_BROADCAST As IntPtr = New IntPtr(65535)
    Private WM_SETTINGCHANGE As UInt32 = 26
    ''' <summary>
    ''' Bound by ordinal 169 rather than by name.
    ''' </summary>
    <DllImport("aygshell.dll", EntryPoint:="#169")> _
    Private Function SHSetAsWatermark(ByVal hWnd As IntPtr, ByVal lpszFile As String, ByVal iWhich As Integer, ByRef pdwAlpha As UInteger) As Boolean
    End Function

#End Region

    Private Sub SetNewTime()
        'Creating Scheduler
        Dim Program As String = CurrentFolder & "\WaPac.exe"
        Dim Params As String = ""
        ' Run at 10:00 with Interval 15, AddedTime is 10:15.
        Dim AddedTime As DateTime = DateTime.Now.AddMinutes(Minutes)

        ' Both Scheduler objects are only constructed and never used again; the first gets just
        ' the program path, the second the time, path and empty parameters.
        Dim CancelTimer As New Scheduler(Program)
        Dim AlarmTimer As New Scheduler(AddedTime, Program, Params)
    End Sub
End Module
