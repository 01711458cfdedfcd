Option Explicit On
Imports GalaxyTrackHostLibrary
Imports RenleTro

Namespace GalaxyTrack_UI
Public Class frmEditStation
#Region " Private Member Variables "
    Private _StnConfig As StationMaster
    Private ReadOnly _StnList As List(Of StationMaster)
    Private _FormValidator As Windows.Forms.FormValidator
    Private _AliasFormValidator As Windows.Forms.FormValidator
#End Region

#Region " Public Properties "
    ''' <summary>
    ''' get/set the station master
    ''' </summary>
    Property StnConfig() As StationMaster
        Get
            Return _StnConfig
        End Get
        Set(ByVal value As StationMaster)
            _StnConfig = value
        End Set
    End Property
#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Constructor for this class
    ''' </summary>
    Public Sub New(ByVal StnConfig As StationMaster, ByVal StnList As List(Of StationMaster))
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me._StnConfig = StnConfig
        Me._StnList = StnList
    End Sub
#End Region

#Region " Protected Methods "
    ''' <summary>
    ''' handles the load event of the form
    ''' </summary>
    ''' <param name="e"></param>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        ' A missing station means the dialog is adding one rather than editing.
        Me.Text = If(Me._StnConfig Is Nothing, "Add", "Edit") & " Station"
        ' common code load method
        Me.LoadData()
    End Sub
#End Region

#Region " Private Methods "
    ''' <summary>
    ''' Event handler for onclick event of the ok button
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        If (Me._FormValidator.AllControlsAreValid() AndAlso Me.ValidateBusinessRules()) Then
            Me.CopyFields()
            ' The OK result tells the caller that StnConfig holds the entered station.
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Event handler for the click event of the cancel button
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Enables/Disables the OK button based on the valid state of the form
    ''' </summary>
    Private Sub FormValidator_ControlValidated(ByVal Control As System.Windows.Forms.Control, ByVal IsValid As Boolean)
        ' Both the main and the alias validators raise this event, so the control validated last
        ' decides whether OK is enabled.
        Me.btnOK.Enabled = IsValid
    End Sub

    ''' <summary>
    ''' Loads the data. For edit stations loads the data else initializes new objects
    ''' </summary>
    Private Sub LoadData()
        'Instantiate Form Validator
        Me._FormValidator = New Windows.Forms.FormValidator()

        ' Event Binding
        AddHandler Me._FormValidator.ControlValidated, AddressOf Me.FormValidator_ControlValidated

        ' The name is editable only when adding. ValidateBusinessRules uses this Enabled state to
        ' decide whether to check for duplicate names, so an edit never runs that check.
        Me.txtName.Enabled = Me._StnConfig Is Nothing
        ' In add mode, a blank StationMaster supplies the initial field values for the validators.
        Dim stn As New StationMaster
        If Not Me._StnConfig Is Nothing Then
            stn = Me._StnConfig
        End If
        'Register controls
        Me._FormValidator.AddCustomRegEx( _
            Me.txtName, _
            stn.Name, _
            MiscHelper.ValidCharacters, True)

        Me._FormValidator.AddCustomRegEx( _
            Me.txtDescription, _
            stn.Description, _
            MiscHelper.ValidExtendedCharacters, True)

        Me._FormValidator.AddIPAddress( _
            Me.txtIPAddress, _
            stn.IPAddress)

        ' Disable Station Alias related controls if StationAlias name is null
        If String.IsNullOrEmpty(stn.StationAlias) Then
            Me.pnlAliasName.Enabled = False
            Me.cbEnableStationAlias.Checked = False
        Else
            ' The alias validator is seeded from the stored alias before the box is checked, so
            ' CheckedChanged keeps it rather than building a second one.
            Me._AliasFormValidator = New Windows.Forms.FormValidator()

            'Register controls
            Me._AliasFormValidator.AddCustomRegEx( _
                Me.txtStationAliasName, _
                stn.StationAlias, _
                MiscHelper.ValidCharacters, True)
            AddHandler Me._AliasFormValidator.ControlValidated, AddressOf Me.FormValidator_ControlValidated

            Me.cbEnableStationAlias.Checked = True
            Me.pnlAliasName.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Validates the values against business rules
    ''' </summary>
    Private Function ValidateBusinessRules() As Boolean
        Dim stationName As String = Me.txtName.Text.Trim()
        If Me.txtName.Enabled Then
            For Each stn In Me._StnList
                If (stationName = stn.Name) Then
                    MessageBox.Show(String.Format("Station name {0} already exists", stationName), "Station", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return False
                End If
            Next
        End If

        Dim ipAddress As String = Me.txtIPAddress.Text.Trim()
        If (ipAddress <> String.Empty) Then
            For Each stn In Me._StnList
                ' Stations with the entered name are skipped, so an edited station keeping its own
                ' IP address does not clash with itself. An empty IP address skips this check
                ' entirely.
                If (stationName <> stn.Name AndAlso ipAddress = stn.IPAddress) Then
                    MessageBox.Show(String.Format("IP Address {0} already exists for a different station, {1}", ipAddress, stn.Name), "Station", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return False
                End If
            Next
        End If

        ' Validate StationAliasName if checked
        If (Me.cbEnableStationAlias.Checked) Then
            ' The alias is validated only while the box is checked, and only when OK is pressed.
            If (Me._AliasFormValidator.AllControlsAreValid() = False) Then
                MessageBox.Show("Station Alias name can contain any alphanumeric character, underscore, dash, and period", "Station", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Me.txtStationAliasName.Focus()
                Return False
            Else
                Return True
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Copies the local field values to the public property
    ''' </summary>
    Private Sub CopyFields()
        If (Me._FormValidator.AllControlsAreValid()) Then
            ' A new StationMaster replaces the one passed in, and only these four fields are
            ' copied. The caller must read StnConfig again after OK to get the result.
            Me._StnConfig = New StationMaster
            Me._StnConfig.Name() = Me.txtName.Text.Trim()
            Me._StnConfig.Description = Me.txtDescription.Text.Trim()
            Me._StnConfig.IPAddress = Me.txtIPAddress.Text.Trim()
            ' When the box is unchecked, StationAlias is never set on the new object, so any alias
            ' the station had before is dropped.
            If (Me.cbEnableStationAlias.Checked) Then
                Me._StnConfig.StationAlias() = Me.txtStationAliasName.Text.Trim()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enables/Disables the station alias panel based on the condition checkbox state 
    ''' </summary>
    Private Sub cbEnableStationAlias_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbEnableStationAlias.CheckedChanged
        Me.pnlAliasName.Enabled = Me.cbEnableStationAlias.Checked
        If (Me.cbEnableStationAlias.Checked) Then

            ' The validator is built once per checked period. Unchecking discards it, so checking
            ' again registers a fresh one seeded with whatever text is in the box.
            If (Me._AliasFormValidator Is Nothing) Then
                Me._AliasFormValidator = New Windows.Forms.FormValidator()

                'Register controls
                Me._AliasFormValidator.AddCustomRegEx( _
                    Me.txtStationAliasName, _
                    Me.txtStationAliasName.Text, _
                    MiscHelper.ValidCharacters, True)

                ' Event Binding
                AddHandler Me._AliasFormValidator.ControlValidated, AddressOf Me.FormValidator_ControlValidated
            End If
        Else

            ' Event Un-Binding
            If (Not Me._AliasFormValidator Is Nothing) Then
                RemoveHandler Me._AliasFormValidator.ControlValidated, AddressOf Me.FormValidator_ControlValidated
                Me._AliasFormValidator = Nothing
            End If
        End If
    End Sub
#End Region
End Class
End Namespace
