Namespace GalaxyTrack_UI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.MenuBar = New System.Windows.Forms.MenuStrip()
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTools = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuToolsEditStations = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuToolsOptions = New System.Windows.Forms.ToolStripMenuItem()
        Me.ForceDatabaseUpdateToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelp = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelpContents = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelpIndex = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelpSearch = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelpSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuHelpAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.StatusBar = New System.Windows.Forms.StatusStrip()
        Me.tsslHostServiceStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslMonitorServiceStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslDatabaseStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslDatabaseStatus2 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.pnlStationStatus = New System.Windows.Forms.Panel()
        Me.dgvStationStatus = New System.Windows.Forms.DataGridView()
        Me.colName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDescription = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colIPAddress = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colIPStatus = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colState = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colStatus = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colReader = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colAlarm = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.chkMinimizeToSysTray = New System.Windows.Forms.CheckBox()
        Me.chkKeepWindowOnTop = New System.Windows.Forms.CheckBox()
        Me.MenuBar.SuspendLayout()
        Me.StatusBar.SuspendLayout()
        Me.pnlStationStatus.SuspendLayout()
        CType(Me.dgvStationStatus, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MenuBar
        '
        Me.MenuBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuTools, Me.mnuHelp})
        Me.MenuBar.Location = New System.Drawing.Point(0, 0)
        Me.MenuBar.Name = "MenuBar"
        Me.MenuBar.Size = New System.Drawing.Size(882, 24)
        Me.MenuBar.TabIndex = 3
        Me.MenuBar.Text = "MenuStrip1"
        '
        'mnuFile
        '
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFileExit})
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile.Size = New System.Drawing.Size(37, 20)
        Me.mnuFile.Text = "&File"
        '
        'mnuFileExit
        '
        Me.mnuFileExit.Name = "mnuFileExit"
        Me.mnuFileExit.Size = New System.Drawing.Size(92, 22)
        Me.mnuFileExit.Text = "E&xit"
        '
        'mnuTools
        '
        Me.mnuTools.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuToolsEditStations, Me.mnuToolsOptions, Me.ForceDatabaseUpdateToolStripMenuItem})
        Me.mnuTools.Name = "mnuTools"
        Me.mnuTools.Size = New System.Drawing.Size(48, 20)
        Me.mnuTools.Text = "Tools"
        '
        'mnuToolsEditStations
        '
        Me.mnuToolsEditStations.Name = "mnuToolsEditStations"
        Me.mnuToolsEditStations.Size = New System.Drawing.Size(195, 22)
        Me.mnuToolsEditStations.Text = "Edit Station Configuration"
        '
        'mnuToolsOptions
        '
        Me.mnuToolsOptions.Name = "mnuToolsOptions"
        Me.mnuToolsOptions.Size = New System.Drawing.Size(195, 22)
        Me.mnuToolsOptions.Text = "Options"
        '
        'ForceDatabaseUpdateToolStripMenuItem
        '
        Me.ForceDatabaseUpdateToolStripMenuItem.Name = "ForceDatabaseUpdateToolStripMenuItem"
        Me.ForceDatabaseUpdateToolStripMenuItem.Size = New System.Drawing.Size(195, 22)
        Me.ForceDatabaseUpdateToolStripMenuItem.Text = "Force Database Update"
        '
        'mnuHelp
        '
        Me.mnuHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuHelpContents, Me.mnuHelpIndex, Me.mnuHelpSearch, Me.mnuHelpSeparator1, Me.mnuHelpAbout})
        Me.mnuHelp.Name = "mnuHelp"
        Me.mnuHelp.Size = New System.Drawing.Size(44, 20)
        Me.mnuHelp.Text = "Help"
        '
        'mnuHelpContents
        '
        Me.mnuHelpContents.Name = "mnuHelpContents"
        Me.mnuHelpContents.Size = New System.Drawing.Size(122, 22)
        Me.mnuHelpContents.Text = "Contents"
        '
        'mnuHelpIndex
        '
        Me.mnuHelpIndex.Name = "mnuHelpIndex"
        Me.mnuHelpIndex.Size = New System.Drawing.Size(122, 22)
        Me.mnuHelpIndex.Text = "Index..."
        '
        'mnuHelpSearch
        '
        Me.mnuHelpSearch.Name = "mnuHelpSearch"
        Me.mnuHelpSearch.Size = New System.Drawing.Size(122, 22)
        Me.mnuHelpSearch.Text = "Search..."
        '
        'mnuHelpSeparator1
        '
        Me.mnuHelpSeparator1.Name = "mnuHelpSeparator1"
        Me.mnuHelpSeparator1.Size = New System.Drawing.Size(119, 6)
        '
        'mnuHelpAbout
        '
        Me.mnuHelpAbout.Name = "mnuHelpAbout"
        Me.mnuHelpAbout.Size = New System.Drawing.Size(122, 22)
        Me.mnuHelpAbout.Text = "About..."
        '
        'StatusBar
        '
        Me.StatusBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsslHostServiceStatus, Me.tsslDatabaseStatus, Me.tsslMonitorServiceStatus, Me.tsslDatabaseStatus2})
        Me.StatusBar.Location = New System.Drawing.Point(0, 384)
        Me.StatusBar.Name = "StatusBar"
        Me.StatusBar.ShowItemToolTips = True
        Me.StatusBar.Size = New System.Drawing.Size(882, 31)
        Me.StatusBar.TabIndex = 4
        Me.StatusBar.Text = "StatusStrip1"
        '
        'tsslHostServiceStatus
        '
        Me.tsslHostServiceStatus.AutoSize = False
        Me.tsslHostServiceStatus.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.tsslHostServiceStatus.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
        Me.tsslHostServiceStatus.Font = New System.Drawing.Font("MS Reference Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tsslHostServiceStatus.Margin = New System.Windows.Forms.Padding(0, 6, 0, 2)
        Me.tsslHostServiceStatus.Name = "tsslHostServiceStatus"
        Me.tsslHostServiceStatus.Size = New System.Drawing.Size(170, 23)
        '
        'tsslMonitorServiceStatus
        '
        Me.tsslMonitorServiceStatus.AutoSize = False
        Me.tsslMonitorServiceStatus.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.tsslMonitorServiceStatus.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
        Me.tsslMonitorServiceStatus.Font = New System.Drawing.Font("MS Reference Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tsslMonitorServiceStatus.Margin = New System.Windows.Forms.Padding(0, 6, 0, 2)
        Me.tsslMonitorServiceStatus.Name = "tsslMonitorServiceStatus"
        Me.tsslMonitorServiceStatus.Size = New System.Drawing.Size(170, 23)
        '
        'tsslDatabaseStatus
        '
        Me.tsslDatabaseStatus.AutoSize = False
        Me.tsslDatabaseStatus.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.tsslDatabaseStatus.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
        Me.tsslDatabaseStatus.Font = New System.Drawing.Font("MS Reference Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tsslDatabaseStatus.ForeColor = System.Drawing.SystemColors.ControlText
        Me.tsslDatabaseStatus.Margin = New System.Windows.Forms.Padding(0, 6, 0, 2)
        Me.tsslDatabaseStatus.Name = "tsslDatabaseStatus"
        Me.tsslDatabaseStatus.Size = New System.Drawing.Size(220, 23)
        '
        'tsslDatabaseStatus2
        '
        Me.tsslDatabaseStatus2.AutoSize = False
        Me.tsslDatabaseStatus2.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.tsslDatabaseStatus2.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
        Me.tsslDatabaseStatus2.Font = New System.Drawing.Font("MS Reference Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tsslDatabaseStatus2.Margin = New System.Windows.Forms.Padding(0, 6, 0, 2)
        Me.tsslDatabaseStatus2.Name = "tsslDatabaseStatus2"
        Me.tsslDatabaseStatus2.Size = New System.Drawing.Size(220, 23)
        '
        'pnlStationStatus
        '
        Me.pnlStationStatus.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlStationStatus.Controls.Add(Me.dgvStationStatus)
        Me.pnlStationStatus.Controls.Add(Me.chkMinimizeToSysTray)
        Me.pnlStationStatus.Controls.Add(Me.chkKeepWindowOnTop)
        Me.pnlStationStatus.Location = New System.Drawing.Point(0, 30)
        Me.pnlStationStatus.Name = "pnlStationStatus"
        Me.pnlStationStatus.Size = New System.Drawing.Size(882, 354)
        Me.pnlStationStatus.TabIndex = 5
        '
        'dgvStationStatus
        '
        Me.dgvStationStatus.AllowUserToAddRows = False
        Me.dgvStationStatus.AllowUserToDeleteRows = False
        Me.dgvStationStatus.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvStationStatus.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.DisplayedCellsExceptHeaders
        Me.dgvStationStatus.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvStationStatus.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colName, Me.colDescription, Me.colIPAddress, Me.colIPStatus, Me.colState, Me.colStatus, Me.colReader, Me.colAlarm})
        Me.dgvStationStatus.Location = New System.Drawing.Point(12, 12)
        Me.dgvStationStatus.MultiSelect = False
        Me.dgvStationStatus.Name = "dgvStationStatus"
        Me.dgvStationStatus.ReadOnly = True
        Me.dgvStationStatus.RowHeadersVisible = False
        Me.dgvStationStatus.Size = New System.Drawing.Size(858, 300)
        Me.dgvStationStatus.TabIndex = 3
        '
        'colName
        '
        Me.colName.HeaderText = "Name"
        Me.colName.Name = "colName"
        Me.colName.ReadOnly = True
        '
        'colDescription
        '
        Me.colDescription.HeaderText = "Description"
        Me.colDescription.Name = "colDescription"
        Me.colDescription.ReadOnly = True
        '
        'colIPAddress
        '
        Me.colIPAddress.HeaderText = "IP Address"
        Me.colIPAddress.Name = "colIPAddress"
        Me.colIPAddress.ReadOnly = True
        '
        'colIPStatus
        '
        Me.colIPStatus.HeaderText = "IP Status"
        Me.colIPStatus.Name = "colIPStatus"
        Me.colIPStatus.ReadOnly = True
        '
        'colState
        '
        Me.colState.HeaderText = "State"
        Me.colState.Name = "colState"
        Me.colState.ReadOnly = True
        '
        'colStatus
        '
        Me.colStatus.HeaderText = "Status"
        Me.colStatus.Name = "colStatus"
        Me.colStatus.ReadOnly = True
        '
        'colReader
        '
        Me.colReader.HeaderText = "Reader"
        Me.colReader.Name = "colReader"
        Me.colReader.ReadOnly = True
        '
        'colAlarm
        '
        Me.colAlarm.HeaderText = "Alarm"
        Me.colAlarm.Name = "colAlarm"
        Me.colAlarm.ReadOnly = True
        '
        'chkMinimizeToSysTray
        '
        Me.chkMinimizeToSysTray.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkMinimizeToSysTray.AutoSize = True
        Me.chkMinimizeToSysTray.Location = New System.Drawing.Point(170, 327)
        Me.chkMinimizeToSysTray.Name = "chkMinimizeToSysTray"
        Me.chkMinimizeToSysTray.Size = New System.Drawing.Size(139, 17)
        Me.chkMinimizeToSysTray.TabIndex = 2
        Me.chkMinimizeToSysTray.Text = "Minimize to System Tray"
        Me.chkMinimizeToSysTray.UseVisualStyleBackColor = True
        '
        'chkKeepWindowOnTop
        '
        Me.chkKeepWindowOnTop.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkKeepWindowOnTop.AutoSize = True
        Me.chkKeepWindowOnTop.Location = New System.Drawing.Point(17, 327)
        Me.chkKeepWindowOnTop.Name = "chkKeepWindowOnTop"
        Me.chkKeepWindowOnTop.Size = New System.Drawing.Size(130, 17)
        Me.chkKeepWindowOnTop.TabIndex = 1
        Me.chkKeepWindowOnTop.Text = "Keep Window on Top"
        Me.chkKeepWindowOnTop.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(882, 415)
        Me.Controls.Add(Me.pnlStationStatus)
        Me.Controls.Add(Me.MenuBar)
        Me.Controls.Add(Me.StatusBar)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.Text = "GalaxyTrack UI"
        Me.MenuBar.ResumeLayout(False)
        Me.MenuBar.PerformLayout()
        Me.StatusBar.ResumeLayout(False)
        Me.StatusBar.PerformLayout()
        Me.pnlStationStatus.ResumeLayout(False)
        Me.pnlStationStatus.PerformLayout()
        CType(Me.dgvStationStatus, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuBar As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTools As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuToolsEditStations As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuToolsOptions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpContents As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpIndex As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpSearch As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuHelpAbout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StatusBar As System.Windows.Forms.StatusStrip
    Friend WithEvents tsslDatabaseStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsslDatabaseStatus2 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents pnlStationStatus As System.Windows.Forms.Panel
    Friend WithEvents chkMinimizeToSysTray As System.Windows.Forms.CheckBox
    Friend WithEvents chkKeepWindowOnTop As System.Windows.Forms.CheckBox
    Friend WithEvents ForceDatabaseUpdateToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsslHostServiceStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsslMonitorServiceStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents dgvStationStatus As System.Windows.Forms.DataGridView
    Friend WithEvents colName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDescription As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colIPAddress As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colIPStatus As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colState As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colStatus As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colReader As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colAlarm As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
End Namespace
