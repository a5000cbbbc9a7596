<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private mainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents ExitMenu As System.Windows.Forms.MenuItem
    Friend WithEvents FolderList As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents SaveButton As System.Windows.Forms.Button
    Friend WithEvents Minutes As System.Windows.Forms.NumericUpDown
    Friend WithEvents IntervalText As System.Windows.Forms.Label
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents TodayBack As System.Windows.Forms.MenuItem
    Friend WithEvents ManilaBack As System.Windows.Forms.MenuItem
    Friend WithEvents Both As System.Windows.Forms.MenuItem
    Friend WithEvents CreatedText As System.Windows.Forms.Label
    Friend WithEvents StartwithWM As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents ClearSense As System.Windows.Forms.MenuItem
    Friend WithEvents S2U2 As System.Windows.Forms.MenuItem
    Friend WithEvents SelectedFolders As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ScheduleButton As System.Windows.Forms.Button
    Friend WithEvents SaveProgress As System.Windows.Forms.ProgressBar

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.mainMenu1 = New System.Windows.Forms.MainMenu()
        Me.ExitMenu = New System.Windows.Forms.MenuItem()
        Me.MenuItem2 = New System.Windows.Forms.MenuItem()
        Me.MenuItem3 = New System.Windows.Forms.MenuItem()
        Me.TodayBack = New System.Windows.Forms.MenuItem()
        Me.ManilaBack = New System.Windows.Forms.MenuItem()
        Me.S2U2 = New System.Windows.Forms.MenuItem()
        Me.Both = New System.Windows.Forms.MenuItem()
        Me.ClearSense = New System.Windows.Forms.MenuItem()
        Me.StartwithWM = New System.Windows.Forms.MenuItem()
        Me.FolderList = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader()
        Me.SaveButton = New System.Windows.Forms.Button()
        Me.Minutes = New System.Windows.Forms.NumericUpDown()
        Me.IntervalText = New System.Windows.Forms.Label()
        Me.CreatedText = New System.Windows.Forms.Label()
        Me.SelectedFolders = New System.Windows.Forms.ListView()
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader()
        Me.ScheduleButton = New System.Windows.Forms.Button()
        Me.SaveProgress = New System.Windows.Forms.ProgressBar()
        Me.SuspendLayout()
        '
        'mainMenu1
        '
        Me.mainMenu1.MenuItems.Add(Me.ExitMenu)
        Me.mainMenu1.MenuItems.Add(Me.MenuItem2)
        '
        'ExitMenu
        '
        Me.ExitMenu.Text = "Exit"
        '
        'MenuItem2
        '
        Me.MenuItem2.MenuItems.Add(Me.MenuItem3)
        Me.MenuItem2.MenuItems.Add(Me.StartwithWM)
        Me.MenuItem2.Text = "Menu"
        '
        'MenuItem3
        '
        Me.MenuItem3.MenuItems.Add(Me.TodayBack)
        Me.MenuItem3.MenuItems.Add(Me.ManilaBack)
        Me.MenuItem3.MenuItems.Add(Me.S2U2)
        Me.MenuItem3.MenuItems.Add(Me.Both)
        Me.MenuItem3.MenuItems.Add(Me.ClearSense)
        Me.MenuItem3.Text = "User Interface"
        '
        'TodayBack
        '
        Me.TodayBack.Checked = True
        Me.TodayBack.Text = "Change on Today"
        '
        'ManilaBack
        '
        Me.ManilaBack.Text = "Change on Manila"
        '
        'S2U2
        '
        Me.S2U2.Text = "Change on S2U2"
        '
        'Both
        '
        Me.Both.Text = "Same WP 4 All"
        '
        'ClearSense
        '
        Me.ClearSense.Text = "Clear Sense WP"
        '
        'StartwithWM
        '
        Me.StartwithWM.Text = "Start with Windows"
        '
        'FolderList
        '
        Me.FolderList.Activation = System.Windows.Forms.ItemActivation.OneClick
        Me.FolderList.CheckBoxes = True
        Me.FolderList.Columns.Add(Me.ColumnHeader1)
        Me.FolderList.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.FolderList.FullRowSelect = True
        Me.FolderList.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.FolderList.Location = New System.Drawing.Point(0, 20)
        Me.FolderList.Name = "FolderList"
        Me.FolderList.Size = New System.Drawing.Size(240, 110)
        Me.FolderList.TabIndex = 1
        Me.FolderList.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "\"
        Me.ColumnHeader1.Width = 220
        '
        'SaveButton
        '
        Me.SaveButton.Enabled = False
        Me.SaveButton.Location = New System.Drawing.Point(3, 220)
        Me.SaveButton.Name = "SaveButton"
        Me.SaveButton.Size = New System.Drawing.Size(120, 20)
        Me.SaveButton.TabIndex = 3
        Me.SaveButton.Text = "Save List"
        '
        'Minutes
        '
        Me.Minutes.Increment = New Decimal(New Integer() {5, 0, 0, 0})
        Me.Minutes.Location = New System.Drawing.Point(154, 243)
        Me.Minutes.Maximum = New Decimal(New Integer() {720, 0, 0, 0})
        Me.Minutes.Minimum = New Decimal(New Integer() {5, 0, 0, 0})
        Me.Minutes.Name = "Minutes"
        Me.Minutes.Size = New System.Drawing.Size(60, 22)
        Me.Minutes.TabIndex = 4
        Me.Minutes.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'IntervalText
        '
        Me.IntervalText.Location = New System.Drawing.Point(125, 220)
        Me.IntervalText.Name = "IntervalText"
        Me.IntervalText.Size = New System.Drawing.Size(110, 20)
        Me.IntervalText.Text = "Interval (mins):"
        Me.IntervalText.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'CreatedText
        '
        Me.CreatedText.Location = New System.Drawing.Point(0, 0)
        Me.CreatedText.Name = "CreatedText"
        Me.CreatedText.Size = New System.Drawing.Size(240, 20)
        Me.CreatedText.Text = "WaPaC 1.1ß - Created by Sam Sample"
        Me.CreatedText.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'SelectedFolders
        '
        Me.SelectedFolders.Columns.Add(Me.ColumnHeader2)
        Me.SelectedFolders.FullRowSelect = True
        Me.SelectedFolders.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.SelectedFolders.Location = New System.Drawing.Point(0, 130)
        Me.SelectedFolders.Name = "SelectedFolders"
        Me.SelectedFolders.Size = New System.Drawing.Size(240, 82)
        Me.SelectedFolders.TabIndex = 5
        Me.SelectedFolders.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Selected folders"
        Me.ColumnHeader2.Width = 220
        '
        'ScheduleButton
        '
        Me.ScheduleButton.Enabled = False
        Me.ScheduleButton.Location = New System.Drawing.Point(3, 243)
        Me.ScheduleButton.Name = "ScheduleButton"
        Me.ScheduleButton.Size = New System.Drawing.Size(120, 20)
        Me.ScheduleButton.TabIndex = 8
        Me.ScheduleButton.Text = "Start Schedule"
        '
        'SaveProgress
        '
        Me.SaveProgress.Location = New System.Drawing.Point(3, 194)
        Me.SaveProgress.Name = "SaveProgress"
        Me.SaveProgress.Size = New System.Drawing.Size(120, 20)
        Me.SaveProgress.Visible = False
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.Controls.Add(Me.SaveProgress)
        Me.Controls.Add(Me.ScheduleButton)
        Me.Controls.Add(Me.SelectedFolders)
        Me.Controls.Add(Me.CreatedText)
        Me.Controls.Add(Me.IntervalText)
        Me.Controls.Add(Me.Minutes)
        Me.Controls.Add(Me.SaveButton)
        Me.Controls.Add(Me.FolderList)
        Me.KeyPreview = True
        Me.Menu = Me.mainMenu1
        Me.Name = "Form1"
        Me.Text = "WaPaC Settings"
        Me.ResumeLayout(False)

    End Sub

End Class
