Namespace GalaxyTrack_UI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOptions
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim treNode As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("General")
        Dim treNode2 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Database")
        Dim treNode3 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Email Notification")
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmOptions))
        Me.pnlEmailNotification = New System.Windows.Forms.Panel
        Me.chkEnableEmailNotifications = New System.Windows.Forms.CheckBox
        Me.lblSMTPServerName = New System.Windows.Forms.Label
        Me.txtSMTPServerName = New System.Windows.Forms.TextBox
        Me.lblFromAddress = New System.Windows.Forms.Label
        Me.txtFromAddress = New System.Windows.Forms.TextBox
        Me.lblToAddress = New System.Windows.Forms.Label
        Me.txtToAddress = New System.Windows.Forms.TextBox
        Me.lblSubject = New System.Windows.Forms.Label
        Me.txtSubject = New System.Windows.Forms.TextBox
        Me.btnSendTestEmail = New System.Windows.Forms.Button
        Me.pnlGeneral = New System.Windows.Forms.Panel
        Me.pnlOptions = New System.Windows.Forms.Panel
        Me.pnlDatabase = New System.Windows.Forms.Panel
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtSnapshotDstConnStr = New System.Windows.Forms.TextBox
        Me.btnTestSnapshotDstConnStr = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtSnapshotSrcConnStr = New System.Windows.Forms.TextBox
        Me.btnTestSnapshotSrcConnStr = New System.Windows.Forms.Button
        Me.lblCabineTRACKDbConnStr = New System.Windows.Forms.Label
        Me.txtCabineTRACKDbConnStr = New System.Windows.Forms.TextBox
        Me.btnTestCabineTRACKDbConnStr = New System.Windows.Forms.Button
        Me.lblRFIDExportDbConnStr = New System.Windows.Forms.Label
        Me.txtRFIDExportDbConnStr = New System.Windows.Forms.TextBox
        Me.btnTestRFIDExportDbConnStr = New System.Windows.Forms.Button
        Me.lblDbNoteLabel = New System.Windows.Forms.Label
        Me.lblDbNoteText = New System.Windows.Forms.Label
        Me.tvwOptions = New System.Windows.Forms.TreeView
        Me.lblOptionName = New System.Windows.Forms.Label
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.lblSeparator = New System.Windows.Forms.Label
        Me.pnlEmailNotification.SuspendLayout()
        Me.pnlOptions.SuspendLayout()
        Me.pnlDatabase.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlEmailNotification
        '
        Me.pnlEmailNotification.Controls.Add(Me.chkEnableEmailNotifications)
        Me.pnlEmailNotification.Controls.Add(Me.lblSMTPServerName)
        Me.pnlEmailNotification.Controls.Add(Me.txtSMTPServerName)
        Me.pnlEmailNotification.Controls.Add(Me.lblFromAddress)
        Me.pnlEmailNotification.Controls.Add(Me.txtFromAddress)
        Me.pnlEmailNotification.Controls.Add(Me.lblToAddress)
        Me.pnlEmailNotification.Controls.Add(Me.txtToAddress)
        Me.pnlEmailNotification.Controls.Add(Me.lblSubject)
        Me.pnlEmailNotification.Controls.Add(Me.txtSubject)
        Me.pnlEmailNotification.Controls.Add(Me.btnSendTestEmail)
        Me.pnlEmailNotification.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlEmailNotification.Location = New System.Drawing.Point(0, 0)
        Me.pnlEmailNotification.Name = "pnlEmailNotification"
        Me.pnlEmailNotification.Size = New System.Drawing.Size(370, 370)
        Me.pnlEmailNotification.TabIndex = 0
        '
        'chkEnableEmailNotifications
        '
        Me.chkEnableEmailNotifications.AutoSize = True
        Me.chkEnableEmailNotifications.Location = New System.Drawing.Point(11, 18)
        Me.chkEnableEmailNotifications.Name = "chkEnableEmailNotifications"
        Me.chkEnableEmailNotifications.Size = New System.Drawing.Size(151, 17)
        Me.chkEnableEmailNotifications.TabIndex = 0
        Me.chkEnableEmailNotifications.Text = "Enable Email Notifications"
        Me.chkEnableEmailNotifications.UseVisualStyleBackColor = True
        '
        'lblSMTPServerName
        '
        Me.lblSMTPServerName.AutoSize = True
        Me.lblSMTPServerName.Location = New System.Drawing.Point(27, 46)
        Me.lblSMTPServerName.Name = "lblSMTPServerName"
        Me.lblSMTPServerName.Size = New System.Drawing.Size(102, 13)
        Me.lblSMTPServerName.TabIndex = 1
        Me.lblSMTPServerName.Text = "SMTP Server Name"
        '
        'txtSMTPServerName
        '
        Me.txtSMTPServerName.Location = New System.Drawing.Point(30, 63)
        Me.txtSMTPServerName.Name = "txtSMTPServerName"
        Me.txtSMTPServerName.Size = New System.Drawing.Size(316, 20)
        Me.txtSMTPServerName.TabIndex = 2
        '
        'lblFromAddress
        '
        Me.lblFromAddress.AutoSize = True
        Me.lblFromAddress.Location = New System.Drawing.Point(27, 94)
        Me.lblFromAddress.Name = "lblFromAddress"
        Me.lblFromAddress.Size = New System.Drawing.Size(74, 13)
        Me.lblFromAddress.TabIndex = 3
        Me.lblFromAddress.Text = "From Address"
        '
        'txtFromAddress
        '
        Me.txtFromAddress.Location = New System.Drawing.Point(30, 111)
        Me.txtFromAddress.Name = "txtFromAddress"
        Me.txtFromAddress.Size = New System.Drawing.Size(316, 20)
        Me.txtFromAddress.TabIndex = 4
        '
        'lblToAddress
        '
        Me.lblToAddress.AutoSize = True
        Me.lblToAddress.Location = New System.Drawing.Point(27, 142)
        Me.lblToAddress.Name = "lblToAddress"
        Me.lblToAddress.Size = New System.Drawing.Size(64, 13)
        Me.lblToAddress.TabIndex = 5
        Me.lblToAddress.Text = "To Address"
        '
        'txtToAddress
        '
        Me.txtToAddress.Location = New System.Drawing.Point(30, 159)
        Me.txtToAddress.Name = "txtToAddress"
        Me.txtToAddress.Size = New System.Drawing.Size(316, 20)
        Me.txtToAddress.TabIndex = 6
        '
        'lblSubject
        '
        Me.lblSubject.AutoSize = True
        Me.lblSubject.Location = New System.Drawing.Point(27, 190)
        Me.lblSubject.Name = "lblSubject"
        Me.lblSubject.Size = New System.Drawing.Size(46, 13)
        Me.lblSubject.TabIndex = 7
        Me.lblSubject.Text = "Subject"
        '
        'txtSubject
        '
        Me.txtSubject.Location = New System.Drawing.Point(30, 207)
        Me.txtSubject.Name = "txtSubject"
        Me.txtSubject.Size = New System.Drawing.Size(316, 20)
        Me.txtSubject.TabIndex = 8
        '
        'btnSendTestEmail
        '
        Me.btnSendTestEmail.Location = New System.Drawing.Point(30, 251)
        Me.btnSendTestEmail.Name = "btnSendTestEmail"
        Me.btnSendTestEmail.Size = New System.Drawing.Size(107, 23)
        Me.btnSendTestEmail.TabIndex = 9
        Me.btnSendTestEmail.Text = "Send Test Email"
        Me.btnSendTestEmail.UseVisualStyleBackColor = True
        '
        'pnlGeneral
        '
        Me.pnlGeneral.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlGeneral.Location = New System.Drawing.Point(0, 0)
        Me.pnlGeneral.Name = "pnlGeneral"
        Me.pnlGeneral.Size = New System.Drawing.Size(370, 370)
        Me.pnlGeneral.TabIndex = 0
        '
        'pnlOptions
        '
        Me.pnlOptions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.pnlOptions.Controls.Add(Me.pnlDatabase)
        Me.pnlOptions.Controls.Add(Me.pnlGeneral)
        Me.pnlOptions.Controls.Add(Me.pnlEmailNotification)
        Me.pnlOptions.Location = New System.Drawing.Point(186, 45)
        Me.pnlOptions.Name = "pnlOptions"
        Me.pnlOptions.Size = New System.Drawing.Size(370, 370)
        Me.pnlOptions.TabIndex = 2
        '
        'pnlDatabase
        '
        Me.pnlDatabase.Controls.Add(Me.Label2)
        Me.pnlDatabase.Controls.Add(Me.txtSnapshotDstConnStr)
        Me.pnlDatabase.Controls.Add(Me.btnTestSnapshotDstConnStr)
        Me.pnlDatabase.Controls.Add(Me.Label1)
        Me.pnlDatabase.Controls.Add(Me.txtSnapshotSrcConnStr)
        Me.pnlDatabase.Controls.Add(Me.btnTestSnapshotSrcConnStr)
        Me.pnlDatabase.Controls.Add(Me.lblCabineTRACKDbConnStr)
        Me.pnlDatabase.Controls.Add(Me.txtCabineTRACKDbConnStr)
        Me.pnlDatabase.Controls.Add(Me.btnTestCabineTRACKDbConnStr)
        Me.pnlDatabase.Controls.Add(Me.lblRFIDExportDbConnStr)
        Me.pnlDatabase.Controls.Add(Me.txtRFIDExportDbConnStr)
        Me.pnlDatabase.Controls.Add(Me.btnTestRFIDExportDbConnStr)
        Me.pnlDatabase.Controls.Add(Me.lblDbNoteLabel)
        Me.pnlDatabase.Controls.Add(Me.lblDbNoteText)
        Me.pnlDatabase.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlDatabase.Location = New System.Drawing.Point(0, 0)
        Me.pnlDatabase.Name = "pnlDatabase"
        Me.pnlDatabase.Size = New System.Drawing.Size(370, 370)
        Me.pnlDatabase.TabIndex = 0
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 233)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(198, 13)
        Me.Label2.TabIndex = 11
        Me.Label2.Text = "Snapshot Destination Connection String:"
        '
        'txtSnapshotDstConnStr
        '
        Me.txtSnapshotDstConnStr.Location = New System.Drawing.Point(12, 250)
        Me.txtSnapshotDstConnStr.Name = "txtSnapshotDstConnStr"
        Me.txtSnapshotDstConnStr.Size = New System.Drawing.Size(344, 20)
        Me.txtSnapshotDstConnStr.TabIndex = 12
        '
        'btnTestSnapshotDstConnStr
        '
        Me.btnTestSnapshotDstConnStr.Location = New System.Drawing.Point(12, 273)
        Me.btnTestSnapshotDstConnStr.Name = "btnTestSnapshotDstConnStr"
        Me.btnTestSnapshotDstConnStr.Size = New System.Drawing.Size(206, 23)
        Me.btnTestSnapshotDstConnStr.TabIndex = 13
        Me.btnTestSnapshotDstConnStr.Text = "Test Snapshot Destination Connection"
        Me.btnTestSnapshotDstConnStr.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 157)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(179, 13)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "Snapshot Source Connection String:"
        '
        'txtSnapshotSrcConnStr
        '
        Me.txtSnapshotSrcConnStr.Location = New System.Drawing.Point(12, 174)
        Me.txtSnapshotSrcConnStr.Name = "txtSnapshotSrcConnStr"
        Me.txtSnapshotSrcConnStr.Size = New System.Drawing.Size(344, 20)
        Me.txtSnapshotSrcConnStr.TabIndex = 9
        '
        'btnTestSnapshotSrcConnStr
        '
        Me.btnTestSnapshotSrcConnStr.Location = New System.Drawing.Point(12, 197)
        Me.btnTestSnapshotSrcConnStr.Name = "btnTestSnapshotSrcConnStr"
        Me.btnTestSnapshotSrcConnStr.Size = New System.Drawing.Size(206, 23)
        Me.btnTestSnapshotSrcConnStr.TabIndex = 10
        Me.btnTestSnapshotSrcConnStr.Text = "Test Snapshot Source Connection"
        Me.btnTestSnapshotSrcConnStr.UseVisualStyleBackColor = True
        '
        'lblCabineTRACKDbConnStr
        '
        Me.lblCabineTRACKDbConnStr.AutoSize = True
        Me.lblCabineTRACKDbConnStr.Location = New System.Drawing.Point(9, 7)
        Me.lblCabineTRACKDbConnStr.Name = "lblCabineTRACKDbConnStr"
        Me.lblCabineTRACKDbConnStr.Size = New System.Drawing.Size(166, 13)
        Me.lblCabineTRACKDbConnStr.TabIndex = 0
        Me.lblCabineTRACKDbConnStr.Text = "CabineTRACK Connection String:"
        '
        'txtCabineTRACKDbConnStr
        '
        Me.txtCabineTRACKDbConnStr.Location = New System.Drawing.Point(12, 24)
        Me.txtCabineTRACKDbConnStr.Name = "txtCabineTRACKDbConnStr"
        Me.txtCabineTRACKDbConnStr.Size = New System.Drawing.Size(344, 20)
        Me.txtCabineTRACKDbConnStr.TabIndex = 1
        '
        'btnTestCabineTRACKDbConnStr
        '
        Me.btnTestCabineTRACKDbConnStr.Location = New System.Drawing.Point(12, 47)
        Me.btnTestCabineTRACKDbConnStr.Name = "btnTestCabineTRACKDbConnStr"
        Me.btnTestCabineTRACKDbConnStr.Size = New System.Drawing.Size(206, 23)
        Me.btnTestCabineTRACKDbConnStr.TabIndex = 2
        Me.btnTestCabineTRACKDbConnStr.Text = "Test CabineTRACK Connection"
        Me.btnTestCabineTRACKDbConnStr.UseVisualStyleBackColor = True
        '
        'lblRFIDExportDbConnStr
        '
        Me.lblRFIDExportDbConnStr.AutoSize = True
        Me.lblRFIDExportDbConnStr.Location = New System.Drawing.Point(9, 78)
        Me.lblRFIDExportDbConnStr.Name = "lblRFIDExportDbConnStr"
        Me.lblRFIDExportDbConnStr.Size = New System.Drawing.Size(155, 13)
        Me.lblRFIDExportDbConnStr.TabIndex = 3
        Me.lblRFIDExportDbConnStr.Text = "RFID Export Connection String:"
        '
        'txtRFIDExportDbConnStr
        '
        Me.txtRFIDExportDbConnStr.Location = New System.Drawing.Point(12, 95)
        Me.txtRFIDExportDbConnStr.Name = "txtRFIDExportDbConnStr"
        Me.txtRFIDExportDbConnStr.Size = New System.Drawing.Size(344, 20)
        Me.txtRFIDExportDbConnStr.TabIndex = 4
        '
        'btnTestRFIDExportDbConnStr
        '
        Me.btnTestRFIDExportDbConnStr.Location = New System.Drawing.Point(12, 118)
        Me.btnTestRFIDExportDbConnStr.Name = "btnTestRFIDExportDbConnStr"
        Me.btnTestRFIDExportDbConnStr.Size = New System.Drawing.Size(206, 23)
        Me.btnTestRFIDExportDbConnStr.TabIndex = 5
        Me.btnTestRFIDExportDbConnStr.Text = "Test RFID Export Connection"
        Me.btnTestRFIDExportDbConnStr.UseVisualStyleBackColor = True
        '
        'lblDbNoteLabel
        '
        Me.lblDbNoteLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblDbNoteLabel.AutoSize = True
        Me.lblDbNoteLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDbNoteLabel.ForeColor = System.Drawing.Color.Red
        Me.lblDbNoteLabel.Location = New System.Drawing.Point(8, 316)
        Me.lblDbNoteLabel.Name = "lblDbNoteLabel"
        Me.lblDbNoteLabel.Size = New System.Drawing.Size(38, 13)
        Me.lblDbNoteLabel.TabIndex = 6
        Me.lblDbNoteLabel.Text = "Note:"
        '
        'lblDbNoteText
        '
        Me.lblDbNoteText.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblDbNoteText.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDbNoteText.Location = New System.Drawing.Point(50, 316)
        Me.lblDbNoteText.Name = "lblDbNoteText"
        Me.lblDbNoteText.Size = New System.Drawing.Size(305, 47)
        Me.lblDbNoteText.TabIndex = 7
        Me.lblDbNoteText.Text = "Note: Any change(s) in the general settings and database settings above would req" & _
            "uire you to restart the services."
        '
        'tvwOptions
        '
        Me.tvwOptions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.tvwOptions.Location = New System.Drawing.Point(12, 12)
        Me.tvwOptions.Name = "tvwOptions"
        treNode.Name = "nodGeneral"
        treNode.Text = "General"
        treNode2.Name = "nodDatabase"
        treNode2.Text = "Database"
        treNode3.Name = "nodEmailNotification"
        treNode3.Text = "Email Notification"
        Me.tvwOptions.Nodes.AddRange(New System.Windows.Forms.TreeNode() {treNode, treNode2, treNode3})
        Me.tvwOptions.Size = New System.Drawing.Size(162, 408)
        Me.tvwOptions.TabIndex = 0
        '
        'lblOptionName
        '
        Me.lblOptionName.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.lblOptionName.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOptionName.Location = New System.Drawing.Point(186, 12)
        Me.lblOptionName.Margin = New System.Windows.Forms.Padding(3)
        Me.lblOptionName.Name = "lblOptionName"
        Me.lblOptionName.Size = New System.Drawing.Size(370, 24)
        Me.lblOptionName.TabIndex = 1
        Me.lblOptionName.Text = "Option Name"
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(400, 435)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 4
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(481, 435)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'lblSeparator
        '
        Me.lblSeparator.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSeparator.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblSeparator.Location = New System.Drawing.Point(185, 418)
        Me.lblSeparator.Name = "lblSeparator"
        Me.lblSeparator.Size = New System.Drawing.Size(371, 2)
        Me.lblSeparator.TabIndex = 3
        '
        'frmOptions
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(567, 470)
        Me.ControlBox = False
        Me.Controls.Add(Me.tvwOptions)
        Me.Controls.Add(Me.lblOptionName)
        Me.Controls.Add(Me.pnlOptions)
        Me.Controls.Add(Me.lblSeparator)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmOptions"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Options"
        Me.pnlEmailNotification.ResumeLayout(False)
        Me.pnlEmailNotification.PerformLayout()
        Me.pnlOptions.ResumeLayout(False)
        Me.pnlDatabase.ResumeLayout(False)
        Me.pnlDatabase.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlGeneral As System.Windows.Forms.Panel
    Friend WithEvents pnlEmailNotification As System.Windows.Forms.Panel
    Friend WithEvents chkEnableEmailNotifications As System.Windows.Forms.CheckBox
    Friend WithEvents pnlOptions As System.Windows.Forms.Panel
    Friend WithEvents tvwOptions As System.Windows.Forms.TreeView
    Friend WithEvents lblOptionName As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnSendTestEmail As System.Windows.Forms.Button
    Friend WithEvents txtFromAddress As System.Windows.Forms.TextBox
    Friend WithEvents lblToAddress As System.Windows.Forms.Label
    Friend WithEvents lblFromAddress As System.Windows.Forms.Label
    Friend WithEvents txtSubject As System.Windows.Forms.TextBox
    Friend WithEvents txtSMTPServerName As System.Windows.Forms.TextBox
    Friend WithEvents txtToAddress As System.Windows.Forms.TextBox
    Friend WithEvents lblSMTPServerName As System.Windows.Forms.Label
    Friend WithEvents lblSeparator As System.Windows.Forms.Label
    Friend WithEvents pnlDatabase As System.Windows.Forms.Panel
    Friend WithEvents lblSubject As System.Windows.Forms.Label
    Friend WithEvents lblCabineTRACKDbConnStr As System.Windows.Forms.Label
    Friend WithEvents txtCabineTRACKDbConnStr As System.Windows.Forms.TextBox
    Friend WithEvents btnTestCabineTRACKDbConnStr As System.Windows.Forms.Button
    Friend WithEvents lblDbNoteLabel As System.Windows.Forms.Label
    Friend WithEvents lblDbNoteText As System.Windows.Forms.Label
    Friend WithEvents lblRFIDExportDbConnStr As System.Windows.Forms.Label
    Friend WithEvents txtRFIDExportDbConnStr As System.Windows.Forms.TextBox
    Friend WithEvents btnTestRFIDExportDbConnStr As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtSnapshotDstConnStr As System.Windows.Forms.TextBox
    Friend WithEvents btnTestSnapshotDstConnStr As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtSnapshotSrcConnStr As System.Windows.Forms.TextBox
    Friend WithEvents btnTestSnapshotSrcConnStr As System.Windows.Forms.Button
End Class
End Namespace
