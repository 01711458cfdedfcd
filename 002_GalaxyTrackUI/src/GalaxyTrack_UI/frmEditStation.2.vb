' Dialog that adds a new station when the constructor gets Nothing, or edits the given
' StationConfig otherwise. On load it builds validators seeded from that config. OK runs the
' station validator, then the duplicate and alias checks in CheckOKToSave, and only then
' StoreChanges. StoreChanges puts a freshly built StationConfig into StnConfig, which the caller
' reads after DialogResult.OK. The station list is only iterated for duplicate checks.
Imports GalaxyTRACKHostLibrary
Namespace GalaxyTRACK_UI
Public Class frmEditStation
    Public Property StnConfig As StationConfig    'The station being edited or null if adding new station
    ''' <summary>
    ''' Held by reference from the caller and read only by CheckOKToSave; it may include the station
    ''' being edited.
    ''' </summary>
    Private ReadOnly m_StnList As List(Of StationConfig)    'List of stations configured
    Private m_StationValidator As RenleTro.Windows.Forms.FormValidator
    ''' <summary>
    ''' Non-null only while the alias checkbox is checked, so CheckOKToSave can call it without a
    ''' null test.
    ''' </summary>
    Private m_aliasNameValidator As RenleTro.Windows.Forms.FormValidator

    Public Sub New(StnConfig As StationConfig, StnList As List(Of StationConfig))
        Me.InitializeComponent()
        Me.StnConfig = StnConfig
        m_StnList = StnList
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Me.Text = If(Not (Me.StnConfig Is Nothing), "Edit", "New") & " Station"
        'Create Form Validator
        Me.SetupFormValidators()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Each check returns early, leaving the dialog open with StnConfig unchanged; StoreChanges
        ' runs only after every check passes.
        If Not m_StationValidator.Validate() Then Return
        If Not CheckOKToSave() Then Return
        Me.StoreChanges()
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

#Region "Form Validation"
    Private Sub SetupFormValidators()
        m_StationValidator = New RenleTro.Windows.Forms.FormValidator
        AddHandler m_StationValidator.ControlValidated, AddressOf ControlValidated

        Me.txtName.Enabled = (Me.StnConfig Is Nothing)    'The station ID can only be entered when adding a new station (StnConfig is nothing)

        ' When adding, a blank StationConfig supplies the initial values, so one code path serves
        ' both add and edit.
        Dim StnConfigForValidation As StationConfig = New StationConfig
        If Not Me.StnConfig Is Nothing Then StnConfigForValidation = Me.StnConfig
        m_StationValidator.Items.AddText(Me.txtName, StnConfigForValidation.Name, "Station Name", False)
        m_StationValidator.Items.AddText(Me.txtDescription, StnConfigForValidation.Description, "Description", False)
        m_StationValidator.Items.AddText(Me.txtIPAddress, StnConfigForValidation.IPAddress)

        If String.IsNullOrEmpty(StnConfigForValidation.StationAlias) Then
            Me.pnlAliasName.Enabled = False
            Me.cbEnableStationAlias.Checked = False
        Else
            ' The validator is built before Checked is set, so CheckedChanged keeps it rather than
            ' building a second one.
            m_aliasNameValidator = New RenleTro.Windows.Forms.FormValidator
            m_aliasNameValidator.Items.AddText(Me.txtStationAliasName, StnConfigForValidation.StationAlias, "Station Name", False)
            AddHandler m_aliasNameValidator.ControlValidated, AddressOf ControlValidated
            Me.cbEnableStationAlias.Checked = True
            Me.pnlAliasName.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Both validators share this handler, so the OK button follows whichever validator reported
    ''' last.
    ''' </summary>
    Private Sub ControlValidated(c As Control, bValid As Boolean)
        Me.btnOK.Enabled = bValid
    End Sub

    Private Function CheckOKToSave() As Boolean
        Dim strNewName As String = Me.txtName.Text.Trim()
        'If adding, check for a station with the same name
        If Me.txtName.Enabled Then
            For Each s As StationConfig In m_StnList
                If String.Compare(strNewName, s.Name, True) = 0 Then
                    Dim ans As DialogResult = MessageBox.Show(String.Format("There is already an existing Station with the name {0}.", strNewName), "Station Name Already Used", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    Return False
                End If
            Next
        End If

        'Check for duplicate address
        Dim strNewAddress As String = Me.txtIPAddress.Text.Trim()
        If String.Compare(strNewAddress, "", True) <> 0 Then
            For Each s As StationConfig In m_StnList
                If String.Compare(strNewName, s.Name, True) <> 0 AndAlso String.Compare(strNewAddress, s.IPAddress, True) = 0 Then
                    Dim ans As DialogResult = MessageBox.Show(String.Format("There is already an existing Station with the ip address {0} which is assigned to Station {1}.", strNewAddress, s.Name), "Station Name Already Used", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If
            Next
        End If

        'If the there is an alias name entered then make sure it is valid
        If Me.cbEnableStationAlias.Checked Then
            ' Checked implies the validator exists, because both SetupFormValidators and
            ' CheckedChanged create it before or when the box is ticked.
            If Not m_aliasNameValidator.Validate Then
                MessageBox.Show("The alias name you entered is invalid because it is empty.", "Station Name Already Used", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Me.txtStationAliasName.Focus()
                Return False
            End If
        End If

        Return True
    End Function

    Private Sub StoreChanges()
        If m_StationValidator.Validate Then
            ' A new object replaces StnConfig rather than updating the edited one, so fields not
            ' set below keep StationConfig's defaults.
            StnConfig = New StationConfig()
            StnConfig.Name = Me.txtName.Text.Trim()
            StnConfig.Description = Me.txtDescription.Text.Trim()
            StnConfig.IPAddress = Me.txtIPAddress.Text.Trim()

            'If Enable Alias Name is checked then store that too
            If Me.cbEnableStationAlias.Checked Then
                StnConfig.StationAlias = Me.txtStationAliasName.Text.Trim
            End If
        End If
    End Sub

    Private Sub cbEnableStationAlias_CheckedChanged(sender As Object, e As EventArgs) Handles cbEnableStationAlias.CheckedChanged
        Me.pnlAliasName.Enabled = Me.cbEnableStationAlias.Checked
        If Me.cbEnableStationAlias.Checked Then
            ' The validator built in SetupFormValidators is kept, so its initial value stays the
            ' stored alias.
            If m_aliasNameValidator Is Nothing Then
                m_aliasNameValidator = New RenleTro.Windows.Forms.FormValidator
                ' Re-ticking the box seeds the new validator with whatever text is currently in
                ' the alias field.
                m_aliasNameValidator.Items.AddText(Me.txtStationAliasName, Me.txtStationAliasName.Text, "Station Name", False)
                AddHandler m_aliasNameValidator.ControlValidated, AddressOf ControlValidated
            End If
        Else
            ' Dropping the validator and its handler keeps a hidden alias field from reporting
            ' validity and changing the OK button state.
            If m_aliasNameValidator IsNot Nothing Then
                RemoveHandler m_aliasNameValidator.ControlValidated, AddressOf ControlValidated
                m_aliasNameValidator = Nothing
            End If
        End If
    End Sub
#End Region
End Class
End Namespace
