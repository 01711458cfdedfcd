' Shows the stations held by the shared DBManager in a ListView, ordered by the comma-separated
' StationViewOrder setting, and lets the user add, edit, delete and reorder them from buttons, a
' context menu or the keyboard. Adds, edits and deletes go straight to the database and set the
' config-changed flag. Reordering only moves ListView items, and the new order is written back to
' the configuration when the form closes. Each item carries its StationMaster in Tag and shows the
' name in column 0, which the edit path uses for its lookup. Callers read the three change
' properties after the form has closed to decide what to reload.
Imports System.ComponentModel
Imports GalaxyTrackHostLibrary
Imports RenleTro.GalaxyTrack.Toter


Namespace GalaxyTrack_UI
Public Class frmEditStations

#Region "Class Level Declarations"

    ''' <summary>
    ''' Set in OnLoad. Every method that touches the database assumes OnLoad has already run.
    ''' </summary>
    Private _dbman As DBManager

    ' flags indicating changes to station configuration
    ' or order of stations in the display
    Private _StnConfigHasChanged As Boolean
    ''' <summary>
    ''' The config flag is set only after a database call succeeds. The view-order flag is set only
    ''' in SaveConfig, which runs on close, so StnViewOrderChanged is meaningful only after the form
    ''' has closed.
    ''' </summary>
    Private _StnViewOrderHasChanged As Boolean

    ' coords of clicked mouse location within ListView
    ' Save for later so code can pick which listview item
    ' was clicked on
    Private _ptX As Integer
    ''' <summary>
    ''' The DoubleClick event carries no coordinates, so the MouseUp handler records the last
    ''' pointer position here for the hit test.
    ''' </summary>
    Private _ptY As Integer

#End Region


#Region "Properties"

    Public ReadOnly Property StnConfigChanged() As Boolean
        Get
            Return _StnConfigHasChanged
        End Get
    End Property

    Public ReadOnly Property StnViewOrderChanged() As Boolean
        Get
            Return _StnViewOrderHasChanged
        End Get
    End Property

    Public ReadOnly Property AnyChange() As Boolean
        Get
            Return _StnConfigHasChanged Or _StnViewOrderHasChanged
        End Get
    End Property

#End Region


#Region "Event Handlers"

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)

        ' Flags are cleared before LoadStationGrid so that loading the grid is never counted as a
        ' change.
        MyBase.OnLoad(e)

        ' Connect to the database
        _dbman = DBManager.GetInstance

        _StnConfigHasChanged = False
        _StnViewOrderHasChanged = False

        ' This must come after _dbman is assigned, because LoadStationGrid reads the station list
        ' through it.
        LoadStationGrid()

    End Sub

    Protected Overrides Sub OnFormClosed(ByVal e As System.Windows.Forms.FormClosedEventArgs)
        MyBase.OnFormClosed(e)
        ' Runs however the form is closed, whether by btnClose or the window frame, so the
        ' displayed order is always compared with the saved setting.
        SaveConfig()
    End Sub

    Private Sub lvwStations_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvwStations.SelectedIndexChanged
        EnableControls()
    End Sub

    Private Sub lvwStations_MouseUp(sender As Object, e As MouseEventArgs) Handles lvwStations.MouseUp
        _ptX = e.X
        _ptY = e.Y
    End Sub

    Private Sub lvwStations_DoubleClick(sender As Object, e As EventArgs) Handles lvwStations.DoubleClick
        ' Uses the point saved by lvwStations_MouseUp.
        If lvwStations.HitTest(_ptX, _ptY) Is Nothing Then
            Return
        End If
        EditCurrentStation()
    End Sub

    Private Sub lvwStations_KeyDown(sender As Object, e As KeyEventArgs) Handles lvwStations.KeyDown
        ' Enter suppresses the key press so it does nothing beyond the edit. Up and Down reorder
        ' only when Shift is held; without Shift they fall through to normal list navigation.
        ' Insert and Delete are not suppressed.
        Select Case e.KeyCode
            Case Keys.Enter
                EditCurrentStation()
                e.SuppressKeyPress = True
            Case Keys.Insert
                NewStation()
            Case Keys.Delete
                DeleteStation()
            Case Keys.Up
                If (e.Modifiers And Keys.Shift) <> 0 Then
                    MoveCurrentStationUp()
                    e.SuppressKeyPress = True
                End If
            Case Keys.Down
                If (e.Modifiers And Keys.Shift) <> 0 Then
                    MoveCurrentStationDown()
                    e.SuppressKeyPress = True
                End If
        End Select
    End Sub

    Private Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EditCurrentStation()
    End Sub

    Private Sub btnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click
        NewStation()
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        DeleteStation()
    End Sub

    Private Sub btnMoveUp_Click(sender As Object, e As EventArgs) Handles btnMoveUp.Click
        MoveCurrentStationUp()
    End Sub

    Private Sub btnMoveDown_Click(sender As Object, e As EventArgs) Handles btnMoveDown.Click
        MoveCurrentStationDown()
    End Sub

    Private Sub mnuStationGrid_Opening(sender As Object, e As CancelEventArgs) Handles mnuStationGrid.Opening
        ' Mirrors EnableControls for the menu items, and cmiEnabled is always hidden. Example:
        ' with 3 items and index 2 selected, Move Up is enabled and Move Down is disabled, because
        ' 2 is not less than 3 - 1.
        Dim selected As Boolean = (lvwStations.SelectedItems.Count > 0)
        cmiEdit.Enabled = btnEdit.Enabled
        cmiNew.Enabled = True
        cmiDelete.Enabled = selected
        cmiEnabled.Enabled = selected
        cmiEnabled.Visible = False
        If selected Then
            Dim index As Integer = lvwStations.SelectedItems(0).Index
            cmiMoveUp.Enabled = index > 0
            cmiMoveDown.Enabled = index < (lvwStations.Items.Count - 1)
        Else
            cmiMoveUp.Enabled = False
            cmiMoveDown.Enabled = False
        End If
    End Sub

    Private Sub cmiEdit_Click(sender As Object, e As EventArgs) Handles cmiEdit.Click
        EditCurrentStation()
    End Sub

    Private Sub cmiNew_Click(sender As Object, e As EventArgs) Handles cmiNew.Click
        NewStation()
    End Sub

    Private Sub cmiDelete_Click(sender As Object, e As EventArgs) Handles cmiDelete.Click
        DeleteStation()
    End Sub

    Private Sub cmiMoveUp_Click(sender As Object, e As EventArgs) Handles cmiMoveUp.Click
        MoveCurrentStationUp()
    End Sub

    Private Sub cmiMoveDown_Click(sender As Object, e As EventArgs) Handles cmiMoveDown.Click
        MoveCurrentStationDown()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub


#End Region


#Region "Class Methods"

    Private Sub LoadStationGrid()

        Dim slist As List(Of StationMaster) = _dbman.GetStationList

        ' RemoveEmptyEntries drops blanks, so "A,,B," yields the list A, B.
        Dim sViewOrder As List(Of String) = New List(Of String)(App.Configuration.StationViewOrder.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries))

        ' Add saved stations in view order
        For Each snamestr As String In sViewOrder
            ' Removing from slist inside its own For Each is followed at once by Exit For, so the
            ' enumeration is abandoned before it advances. Names in the saved order that match no
            ' station are skipped. A repeated name matches nothing the second time, because that
            ' station was already removed. Example: saved order "B,A" with database stations A, B,
            ' C gives rows B, A.
            For Each thisstation As StationMaster In slist
                If thisstation.Name = snamestr Then
                    slist.Remove(thisstation)
                    lvwStations.Items.Add(LviForStation(thisstation))
                    Exit For
                End If
            Next
        Next

        ' Add any unsaved stations that are left over
        For Each sobj As StationMaster In slist
            ' Stations not named in the saved order are appended afterwards, in the order the
            ' database list returns them. In the example above, C is added here.
            lvwStations.Items.Add(LviForStation(sobj))
        Next

        EnableControls()

    End Sub


    Private Function LviForStation(ByVal dev As StationMaster) As ListViewItem

        ' Add new item to ListView
        Dim li As New ListViewItem(New String() {dev.Name, dev.Description, dev.IPAddress})
        ' Stations with an alias are drawn white on black, with the alias in the tooltip.
        ' EditCurrentStation repeats these styling rules when it refreshes an existing row.
        If Not String.IsNullOrEmpty(dev.StationAlias) Then
            li.BackColor = Color.Black
            li.ForeColor = Color.White
            li.ToolTipText = "Alias=" & dev.StationAlias
        End If
        li.Tag = dev

        Return li

    End Function

    Private Sub EnableControls()

        Dim selected As Boolean = (lvwStations.SelectedItems.Count > 0)

        btnEdit.Enabled = selected
        btnNew.Enabled = True
        btnDelete.Enabled = selected

        If selected Then
            btnMoveUp.Enabled = lvwStations.SelectedItems(0).Index > 0
            btnMoveDown.Enabled = lvwStations.SelectedItems(0).Index < (lvwStations.Items.Count - 1)
        Else
            btnMoveUp.Enabled = False
            btnMoveDown.Enabled = False
        End If

    End Sub

    Private Function EditCurrentStation() As Boolean

        If lvwStations.SelectedItems.Count = 0 Then
            Return False
        End If

        Dim curitem As ListViewItem = lvwStations.SelectedItems(0)
        ' The station is looked up by the name in column 0 against a fresh database list, rather
        ' than taken from the item's Tag.
        Dim stationName As String = curitem.SubItems(0).Text

        Dim station As StationMaster = StationByName(stationName)
        If station Is Nothing Then
            Return False
        End If

        Dim stationOK As Boolean = False

        ' The editor receives the station to change along with the full current station list.
        Using edCon As New frmEditStation(station, _dbman.GetStationList)
            If edCon.ShowDialog = Windows.Forms.DialogResult.OK Then

                ' Save changes to database
                station = edCon.StnConfig
                If _dbman.UpdateStation(station) Then

                    curitem.SubItems(0).Text = station.Name

                    If Not String.IsNullOrEmpty(station.StationAlias) Then
                        curitem.BackColor = Color.Black
                        curitem.ForeColor = Color.White
                        curitem.ToolTipText = "Alias=" & station.StationAlias
                    Else
                        ' Colours are reset explicitly because the row may have been drawn in
                        ' alias style before this edit.
                        curitem.BackColor = Color.White
                        curitem.ForeColor = Color.Black
                        curitem.ToolTipText = Nothing
                    End If

                    curitem.SubItems(1).Text = station.Description
                    curitem.SubItems(2).Text = station.IPAddress
                    _StnConfigHasChanged = True

                    EnableControls()
                    stationOK = True
                End If

            End If
        End Using

        Return stationOK

    End Function

    Private Function NewStation() As Boolean
        Dim stationOK As Boolean = False

        ' Create new, empty edit window
        Using edCon As New frmEditStation(Nothing, _dbman.GetStationList)
            ' Explicitly cleared so the editor starts with no station loaded.
            edCon.StnConfig = Nothing
            If edCon.ShowDialog = Windows.Forms.DialogResult.OK Then
                Dim station As StationMaster = edCon.StnConfig
                ' Passes the current row count as the position of the new station, so it goes at
                ' the end of the list. Example: with 4 rows, index 4 is used.
                Dim index As Integer = lvwStations.Items.Count()
                If _dbman.AddStation(station, index) Then
                    ' Add new item to ListView
                    Dim li As ListViewItem = LviForStation(station)
                    ' Recomputed after the database call. The grid has not changed, so in the
                    ' example the new row is inserted at 4 and selected.
                    index = lvwStations.Items.Count()
                    lvwStations.Items.Insert(index, li)
                    SelectStationItem(index) ' visible and selected and focused
                    _StnConfigHasChanged = True
                    EnableControls()
                    stationOK = True
                End If
            End If
        End Using

        Return stationOK
    End Function


    Private Function DeleteStation() As Boolean
        Dim stationOK As Boolean = False

        ' Error checks
        '-------------
        If lvwStations.SelectedItems.Count = 0 Then
            Return False
        End If
        Dim index As Integer = lvwStations.SelectedItems(0).Index
        ' Unlike the edit path, deletion uses the StationMaster stored in the row's Tag.
        Dim station As StationMaster = TryCast(lvwStations.Items(index).Tag, StationMaster)
        If station Is Nothing Then
            Return False
        End If

        ' Confirm
        '--------
        Const delPrompt As String = _
"This action will remove the station [{0}]. " & _
"Would you like to continue?"
        If MessageBox.Show( _
            String.Format(delPrompt, station.Name), _
            "Delete Confirmation", _
            MessageBoxButtons.YesNo, _
            MessageBoxIcon.Question _
            ) <> System.Windows.Forms.DialogResult.Yes Then
            Return False
        End If

        ' Delete from database
        '--------------------
        If _dbman.DeleteStation(station.Name) Then
            ' station list is in memory only; update grid as well
            lvwStations.Items(index).Remove()
            ' Selects the row that moved into the deleted one's place, or the new last row.
            ' Example: deleting index 4 of 5 leaves 4 rows, so the index is clamped to 3. Deleting
            ' the only row clamps to -1, and nothing is selected.
            SelectStationItem(index)
            _StnConfigHasChanged = True
            EnableControls()
            stationOK = True
        End If

        Return stationOK
    End Function

    Private Sub SelectStationItem(index As Integer)
        ' Clamps to the last valid index. With an empty list the result is -1, which the next
        ' check skips.
        If index >= lvwStations.Items.Count - 1 Then index = lvwStations.Items.Count - 1
        If index >= 0 Then
            lvwStations.Items(index).EnsureVisible()
            lvwStations.Items(index).Selected = True
            lvwStations.Items(index).Focused = True
        End If
    End Sub

    Private Function MoveCurrentStationUp() As Boolean
        If lvwStations.SelectedItems.Count = 0 Then
            Return False
        End If

        Dim i As Integer = lvwStations.SelectedItems(0).Index()
        ' The first row cannot move up. MoveCurrentStationDown applies the same rule to the last
        ' row.
        If i <= 0 Then
            Return False
        Else
            StationItemsSwap(i, i - 1)
            EnableControls()
            Return True
        End If
    End Function

    Private Function MoveCurrentStationDown() As Boolean
        If lvwStations.SelectedItems.Count = 0 Then
            Return False
        End If

        Dim i As Integer = lvwStations.SelectedItems(0).Index()
        If i >= (lvwStations.Items.Count - 1) Then
            Return False
        Else
            StationItemsSwap(i, i + 1)
            EnableControls()
            Return True
        End If
    End Function

    Private Function StationItemsSwap(i1 As Integer, i2 As Integer) As Boolean
        ' Only upper bounds are checked here. Both callers supply non-negative indices.
        If i1 >= lvwStations.Items.Count Then
            Return False
        ElseIf i2 >= lvwStations.Items.Count Then
            Return False
        End If

        ' save selected index
        Dim saveIndex As Integer = i2

        ' Example: a call with (3, 2) gives saveIndex 2, i1 2 and i2 3. The code removes rows 3
        ' then 2, inserts the old row 3 at 2, and then inserts the old row 2 at 3.
        If i2 < i1 Then
            ' swap index variables so that we can use them as indicies
            ' to Remove() and subsequent Insert() calls.  We want to
            ' Remove the larger one, then Remove the smaller one, then
            ' Insert the smaller one, then re-Insert the larger one.
            ' (otherwise this code cold be re-written with the larger
            ' index as RemoveAt then Insert instead of Remove, Remove,
            ' Insert, Insert.)
            Dim i As Integer = i1
            i1 = i2
            i2 = i
        End If

        ' keep reference to the 2 items we are moving
        Dim li1 As ListViewItem = lvwStations.Items(i1)
        Dim li2 As ListViewItem = lvwStations.Items(i2)

        ' don't react to these changes until we're done
        Me.SuspendLayout()

        ' take them out of the list from higher index to lower
        lvwStations.Items.RemoveAt(i2)
        lvwStations.Items.RemoveAt(i1)

        ' put them back in in the swapped order
        lvwStations.Items.Insert(i1, li2)
        lvwStations.Items.Insert(i2, li1)

        ' make sure the selected item is still visible
        lvwStations.Items(saveIndex).EnsureVisible()

        ' re-enable processing
        Me.ResumeLayout()

    End Function

    ''' <summary>
    ''' Rebuilds the comma-separated name list from each row's Tag, in display order. It writes the
    ''' setting and sets the flag only when the result differs from the stored value. Example: rows
    ''' B, A, C give "B,A,C". That is compared with the stored "A,B,C", so the setting is updated.
    ''' </summary>
    Private Function SaveConfig() As Boolean

        ' Save current list of station names in config object
        Dim sl As List(Of String) = New List(Of String)
        For Each sobj As Object In lvwStations.Items
            Dim s As StationMaster = TryCast(DirectCast(sobj, ListViewItem).Tag, StationMaster)
            If s IsNot Nothing Then
                sl.Add(s.Name)
            End If
        Next

        ' With no rows this produces an empty string, which counts as a change only if the stored
        ' order was not already empty.
        Dim newList As String = String.Join(",", sl.ToArray)
        If newList <> App.Configuration.StationViewOrder Then
            App.Configuration.StationViewOrder = newList
            _StnViewOrderHasChanged = True
        End If

    End Function

    ''' <summary>
    ''' A linear search of a freshly fetched station list. It returns the first station whose name
    ''' matches, or Nothing when none does, and EditCurrentStation treats Nothing as nothing to
    ''' edit.
    ''' </summary>
    Private Function StationByName(ByVal StationName As String) As StationMaster
        Dim slist As List(Of StationMaster) = _dbman.GetStationList
        For Each thisstation As StationMaster In slist
            If thisstation.Name = StationName Then
                Return thisstation
            End If
        Next
        Return Nothing
    End Function


#End Region


End Class
End Namespace
