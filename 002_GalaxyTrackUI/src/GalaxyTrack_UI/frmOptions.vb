' Lets the user edit four SQL Server connection strings and the email notification settings, with
' a tree of options on one side and a matching panel on the other. Each tree node named "nodX"
' shows the panel named "pnlX" inside pnlOptions, and only one panel is visible at a time. The
' four string fields hold the last value loaded from App.Configuration or proven by a successful
' connection test. On OK, validateFields compares each trimmed text box against its field and asks
' for confirmation when they differ; saveOptions then writes all four back to App.Configuration.
Imports System.Net.Mail
Imports System.Data.SqlClient

Namespace GalaxyTrack_UI
Public Class frmOptions

#Region "Options Window"

#Region "Private Fields"

    ''' <summary>
    ''' Panel now on screen, or Nothing before the first selection; ShowOptionPanel uses it to hide
    ''' the old panel and to skip re-showing the same one.
    ''' </summary>
    Private m_pnlCurrentOption As Panel
    ''' <summary>
    ''' Last known good value for its text box, set at load and after a passing test; validateFields
    ''' treats any other text as untested.
    ''' </summary>
    Private CabineTRACKDbConnStr As String
    Private RFIDExportDbConnStr As String
    Private SnapshotSrcConnStr As String
    Private SnapshotDstConnStr As String

#End Region

#Region "Event Handlers"

#Region "Form Event Handlers"

    ' Form OnLoad event handler
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        ' The base call comes first so the form's Load handlers run before the option state below
        ' is set up.
        MyBase.OnLoad(e)

        ' Must run before validateFields can be called, since the four fields start as Nothing and
        ' would flag every box as untested.
        FillFormData()

        ' Remove unused controls and defaut behaviors
        tvwOptions.Nodes.RemoveByKey("nod" & pnlEmailNotification.Name.Substring(3))

        ' Panels in the pnlOptions are not focusable, so we hide the panels
        ' when don't want them to be seen.
        For Each ctrl As Control In pnlOptions.Controls
            ' Hides every panel so only the one chosen by ShowOptionPanel is visible.
            ctrl.Hide()
        Next

        ' Initialize form UI

        Dim dbOpen As Boolean = DBManager.GetInstance().IsOpen

        ' The two note labels are shown only while the DBManager instance reports an open
        ' connection.
        lblDbNoteLabel.Visible = dbOpen
        lblDbNoteText.Visible = dbOpen

        ' Initialize various class fields
        m_pnlCurrentOption = Nothing

        ' select the default option
        tvwOptions.SelectedNode = tvwOptions.Nodes(0)
        ' - show its panel directly in order to setup the first option earlier
        '   than the Load event is handled. Otherwise, the panel disappeared
        ShowOptionPanel(tvwOptions.Nodes(0))

        ' visually select the default option
        tvwOptions.Select()
    End Sub

#End Region

#Region "Options TreeView Event Handlers"

    ' Handles some changes in selected option.
    ' Changes in sub-options is not handled here.
    Private Sub tvwOptions_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwOptions.AfterSelect
        ' Each newly selected node maps to its panel, for example node "nodDatabase" shows panel
        ' "pnlDatabase".
        ShowOptionPanel(e.Node)
    End Sub

#End Region

#Region "Email Notification Handlers"

    Private Sub btnTestCabineTRACKDbConnStr_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTestCabineTRACKDbConnStr.Click
        ' The button stays disabled while the blocking test runs on the UI thread; canConnectDB
        ' catches its own exceptions, so re-enabling is always reached.
        btnTestCabineTRACKDbConnStr.Enabled = False
        testCabineTRACKDbConnStr()
        btnTestCabineTRACKDbConnStr.Enabled = True
    End Sub

    Private Sub btnTestRFIDExportDbConnStr_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTestRFIDExportDbConnStr.Click
        btnTestRFIDExportDbConnStr.Enabled = False
        testRFIDExportDbConnStr()
        btnTestRFIDExportDbConnStr.Enabled = True
    End Sub

    Private Sub btnTestSnapshotSrcConnStr_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTestSnapshotSrcConnStr.Click
        btnTestSnapshotSrcConnStr.Enabled = False
        testSnapshotSrcConnStr()
        btnTestSnapshotSrcConnStr.Enabled = True
    End Sub

    Private Sub btnTestSnapshotDstConnStr_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTestSnapshotDstConnStr.Click
        btnTestSnapshotDstConnStr.Enabled = False
        testSnapshotDstConnStr()
        btnTestSnapshotDstConnStr.Enabled = True
    End Sub

    Private Sub btnSendTestEmail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSendTestEmail.Click
        ' set wait cursor while program generates test email
        Me.Cursor = Cursors.WaitCursor

        ' sendTestEmail catches its own exceptions, so the button and cursor are always restored.
        btnSendTestEmail.Enabled = False
        sendTestEmail()
        btnSendTestEmail.Enabled = True

        ' restore default cursor
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub chkEnableEmailNotifications_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkEnableEmailNotifications.CheckedChanged
        ' Keeps the email fields' enabled state in step with the check box on every change.
        enableDisableEmailNotificationFields()
    End Sub

#End Region

#Region "Form Button Handlers"

    ' Form click 
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' The form closes only when every changed string was tested or the user confirmed it;
        ' otherwise it stays open on the offending field.
        If validateFields() Then
            saveOptions()
            Me.Close()
        End If
    End Sub

    ' Form cancel
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

#End Region

#End Region

    ' Fills form data'
    Private Sub FillFormData()
        ' The saved strings were tested before they were saved, so they count as tested.
        CabineTRACKDbConnStr = App.Configuration.CabineTRACKDbConnStr
        RFIDExportDbConnStr = App.Configuration.RFIDExportDbConnStr
        SnapshotSrcConnStr = App.Configuration.SnapshotSrcConnStr
        SnapshotDstConnStr = App.Configuration.SnapshotDstConnStr
        txtCabineTRACKDbConnStr.Text = CabineTRACKDbConnStr
        txtRFIDExportDbConnStr.Text = RFIDExportDbConnStr
        txtSnapshotSrcConnStr.Text = SnapshotSrcConnStr
        txtSnapshotDstConnStr.Text = SnapshotDstConnStr
    End Sub

#Region "Options Retrieval and Saving"

    ''' <summary>
    ''' Returns False at the first string the user declines to keep, so later strings are not
    ''' checked in that pass.
    ''' </summary>
    Private Function validateFields() As Boolean

        ' After a successful test the field equals the trimmed text, so no prompt appears; for
        ' example, editing the box and testing it successfully skips this question.
        If txtCabineTRACKDbConnStr.Text.Trim() <> CabineTRACKDbConnStr _
                AndAlso MsgBox("The new CabineTRACK db connection string has NOT been tested yet, are you sure to keep using this one?", MsgBoxStyle.YesNo, "CabineTRACK Utility") <> MsgBoxResult.Yes Then
            ' Selecting the node raises AfterSelect, which brings the database panel forward
            ' before the text box gets focus.
            tvwOptions.SelectedNode = tvwOptions.Nodes("nodDatabase")
            txtCabineTRACKDbConnStr.Select()
            Return False
        End If

        If txtRFIDExportDbConnStr.Text.Trim() <> RFIDExportDbConnStr _
                AndAlso MsgBox("The new RFID export db connection string has NOT been tested yet, are you sure to keep using this one?", MsgBoxStyle.YesNo, "CabineTRACK Utility") <> MsgBoxResult.Yes Then
            tvwOptions.SelectedNode = tvwOptions.Nodes("nodDatabase")
            txtRFIDExportDbConnStr.Select()
            Return False
        End If

        If txtSnapshotSrcConnStr.Text.Trim() <> SnapshotSrcConnStr _
                AndAlso MsgBox("The new CabineTRACK snapshot db connection string has NOT been tested yet, are you sure to keep using this one?", MsgBoxStyle.YesNo, "CabineTRACK Utility") <> MsgBoxResult.Yes Then
            tvwOptions.SelectedNode = tvwOptions.Nodes("nodDatabase")
            txtSnapshotSrcConnStr.Select()
            Return False
        End If

        If txtSnapshotDstConnStr.Text.Trim() <> SnapshotDstConnStr _
            AndAlso MsgBox("The new CAbineTRACK snapshot db connection string has NOT been tested yet, are you sure to keep using this one?", MsgBoxStyle.YesNo, "CabineTRACK Utility") <> MsgBoxResult.Yes Then
            tvwOptions.SelectedNode = tvwOptions.Nodes("nodDatabase")
            txtSnapshotDstConnStr.Select()
            Return False
        End If

        Return True
    End Function

    Private Sub saveOptions()
        ' Text is trimmed the same way as in validateFields and the test helpers, so what is saved
        ' matches what was compared.
        App.Configuration.CabineTRACKDbConnStr = txtCabineTRACKDbConnStr.Text.Trim()
        App.Configuration.RFIDExportDbConnStr = txtRFIDExportDbConnStr.Text.Trim()
        App.Configuration.SnapshotSrcConnStr = txtSnapshotSrcConnStr.Text.Trim()
        App.Configuration.SnapshotDstConnStr = txtSnapshotDstConnStr.Text.Trim()
        ' Only this call makes the new values permanent; setting the properties alone is not a
        ' save.
        App.Configuration.Write()
    End Sub

#End Region

#Region "Helper functions"

    Private Sub testCabineTRACKDbConnStr()
        Dim connStr As String = txtCabineTRACKDbConnStr.Text.Trim()
        ' On failure the field keeps its old value, so the box stays marked as untested for
        ' validateFields.
        If canConnectDB(connStr) Then
            CabineTRACKDbConnStr = connStr
        End If
    End Sub

    Private Sub testRFIDExportDbConnStr()
        Dim connStr As String = txtRFIDExportDbConnStr.Text.Trim()
        If canConnectDB(connStr) Then
            RFIDExportDbConnStr = connStr
        End If
    End Sub

    Private Sub testSnapshotSrcConnStr()
        Dim connStr As String = txtSnapshotSrcConnStr.Text.Trim()
        If canConnectDB(connStr) Then
            SnapshotSrcConnStr = connStr
        End If
    End Sub

    Private Sub testSnapshotDstConnStr()
        Dim connStr As String = txtSnapshotDstConnStr.Text.Trim()
        If canConnectDB(connStr) Then
            SnapshotDstConnStr = connStr
        End If
    End Sub

    ''' <summary>
    ''' Opens and immediately closes a SqlConnection; only a clean open counts as success, and every
    ''' outcome is reported to the user in a message box.
    ''' </summary>
    Private Function canConnectDB(ByVal connStr As String) As Boolean
        Try
            ' try to connect to database using specified connection string
            Using dbc As New SqlConnection
                ' A badly formed string throws here, before any network attempt, and lands in the
                ' general Exception handler.
                dbc.ConnectionString = connStr
                dbc.Open()
                dbc.Close()
            End Using

            ' if no exception is thrown, it means the connection string is good
            MsgBox("Connection toHA database is good!", MsgBoxStyle.Information, "Utility")

            ' Returned only when no exception was raised, after the success message.
            Return True

        Catch e As SqlException

            ' show exception message
            MsgBox(e.Message, MsgBoxStyle.Exclamation, "Database Connection Test Failed")

        Catch e As Exception

            ' show general exception message
            MsgBox(e.Message, MsgBoxStyle.Exclamation, "Exception")

        End Try

        ' Reached after either handler has shown its message.
        Return False
    End Function


#End Region

#Region "Email Notification Options"

    ''' <summary>
    ''' Each label and text box follows the same Checked value, so the whole group turns on or off
    ''' together.
    ''' </summary>
    Private Sub enableDisableEmailNotificationFields()
        lblFromAddress.Enabled = chkEnableEmailNotifications.Checked
        txtFromAddress.Enabled = chkEnableEmailNotifications.Checked
        lblToAddress.Enabled = chkEnableEmailNotifications.Checked
        txtToAddress.Enabled = chkEnableEmailNotifications.Checked
        lblSMTPServerName.Enabled = chkEnableEmailNotifications.Checked
        txtSMTPServerName.Enabled = chkEnableEmailNotifications.Checked
        lblSubject.Enabled = chkEnableEmailNotifications.Checked
        txtSubject.Enabled = chkEnableEmailNotifications.Checked
    End Sub

    ''' <summary>
    ''' Sends one fixed-body message with the current box contents and reports the result in a
    ''' message box; nothing is saved.
    ''' </summary>
    Private Sub sendTestEmail()

        ' Get properties from form
        Dim sSMTPServerName As String = txtSMTPServerName.Text.Trim()
        Dim sFromAddress As String = txtFromAddress.Text.Trim()
        Dim sToAddress As String = txtToAddress.Text.Trim()
        Dim sSubject As String = txtSubject.Text.Trim()
        Dim sBody As String = "This is a sample test email."


        ' Send the email
        Try

            ' Empty or malformed addresses make the MailMessage constructor throw, and the general
            ' handler catches that.
            Using oMsg As New MailMessage(sFromAddress, sToAddress, sSubject, sBody)
                ' Sends with the Windows identity of the running process; both objects are
                ' disposed even when Send throws.
                Using oSMTP As New SmtpClient(sSMTPServerName) With {.UseDefaultCredentials = True}
                    oSMTP.Send(oMsg)
                End Using
            End Using

            ' Inform user
            MsgBox("Test email sent successfully!", MsgBoxStyle.Information, "Send Test Email")

        Catch ex As SmtpException
            ' the most common exception for this is when the server is not running
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Test Email Failed")

        Catch ex As Exception
            ' unlikely to see this, more likely a SmtpException (see code above)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Test Email Failed")
        End Try

    End Sub

#End Region

#Region "Option Selection"

    ' Shows the options panel that belongs to the given tree node
    ' and hides the panel shown before.
    Private Sub ShowOptionPanel(ByVal node As TreeNode)
        ' Node names carry a three-character prefix that is replaced, so a name shorter than three
        ' characters would make Substring throw.
        Dim panelName As String = "pnl" & node.Name.Substring(3)
        ' The search covers nested controls, so a panel need not be a direct child of pnlOptions.
        Dim pnlOption As Panel = TryCast(RenleTro.Windows.Forms.ControlUtils.FindDescendant(pnlOptions, panelName), Panel)

        ' A node without a matching panel leaves the current panel and caption unchanged.
        If pnlOption IsNot Nothing AndAlso Not pnlOption.Equals(m_pnlCurrentOption) Then
            If m_pnlCurrentOption IsNot Nothing Then
                m_pnlCurrentOption.Hide()
            End If

            pnlOption.Show()
            m_pnlCurrentOption = pnlOption
            ' Concatenating an empty string turns a Nothing node text into an empty caption.
            lblOptionName.Text = node.Text & ""
        End If
    End Sub

#End Region

#End Region

End Class
End Namespace
