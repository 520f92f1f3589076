Imports RenleTro.Velvalin.Core

''' <summary>
''' Lists the stations and adds, updates and deletes them through DBManager. Move Up and Move Down
''' set the order of the main grid (StationViewOrder). StnConfigChanged and StnViewOrderChanged
''' tell the caller, after the dialog closes, what was changed.
''' </summary>
Public Class frmEditStations
    ''' <summary>
    ''' Kept in the same order as lvwStations' items, so a list view index is also an index into
    ''' this list; SelectedStation and FillList rely on that.
    ''' </summary>
    Private mStations As New List(Of StationMaster)

    ''' <summary>
    ''' Set only when the core accepted an add, update or delete, and never reset while the dialog
    ''' lives.
    ''' </summary>
    Public ReadOnly Property StnConfigChanged As Boolean
    Public ReadOnly Property StnViewOrderChanged As Boolean

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        App.AppIcons.SetFormIcon(Me)
        ' Nothing selects no station, so the fields start empty, ready for a new one.
        LoadStations(Nothing)
    End Sub

    ''' <summary>
    ''' Reads the stations from the core. Names listed in StationViewOrder come first, in that
    ''' order; the others follow in the order the core gives.
    ''' </summary>
    Private Sub LoadStations(selectName As String)
        ' A Nothing result is reported once and then treated as an empty list, so the rest of the
        ' form still works.
        Dim list As List(Of StationMaster) = DBManager.GetStationList()
        If list Is Nothing Then
            MessageBox.Show("The station list could not be read from the core service.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            list = New List(Of StationMaster)
        End If
        ' RemoveEmptyEntries drops the entries of an empty setting and of doubled commas; names
        ' are not trimmed, so "A, B" holds " B", which matches no station.
        Dim order As New List(Of String)(App.Configuration.StationViewOrder.Split({","c}, StringSplitOptions.RemoveEmptyEntries))
        ' OrderBy is stable: unlisted stations all get Integer.MaxValue and keep the core's
        ' relative order. Example: order "A,C" and core list B,C,A give keys B=MaxValue, C=1, A=0,
        ' so the result is A,C,B.
        mStations = list.OrderBy(Function(s) If(order.Contains(s.Name), order.IndexOf(s.Name), Integer.MaxValue)).ToList()
        FillList(selectName)
    End Sub

    Private Sub FillList(selectName As String)
        lvwStations.BeginUpdate()
        lvwStations.Items.Clear()
        For Each stn In mStations
            lvwStations.Items.Add(New ListViewItem({stn.Name, stn.StationType, stn.Description, stn.ActivationKey, stn.LicenseKey, stn.IPAddress}))
        Next
        lvwStations.EndUpdate()
        ' FindIndex returns -1 for Nothing or for a name no longer present, and the fields are
        ' then cleared instead.
        Dim index = mStations.FindIndex(Function(s) s.Name = selectName)
        If index >= 0 Then
            ' Selecting the item raises SelectedIndexChanged, which fills the fields through
            ' ShowStation.
            lvwStations.Items(index).Selected = True
            lvwStations.EnsureVisible(index)
        Else
            ShowStation(Nothing)
        End If
    End Sub

    Private ReadOnly Property SelectedStation As StationMaster
        Get
            ' Only the first selected index is used; it maps straight into mStations because both
            ' lists share one order.
            Return If(lvwStations.SelectedIndices.Count = 0, Nothing, mStations(lvwStations.SelectedIndices(0)))
        End Get
    End Property

    ''' <summary>
    ''' Fills the fields from the station; Nothing clears them for a new station. The name of an
    ''' existing station is the key of Update and Delete, so it cannot be edited.
    ''' </summary>
    Private Sub ShowStation(stn As StationMaster)
        txtName.Text = If(stn?.Name, "")
        txtType.Text = If(stn?.StationType, "")
        txtDescription.Text = If(stn?.Description, "")
        txtActivationKey.Text = If(stn?.ActivationKey, "")
        txtLicenseKey.Text = If(stn?.LicenseKey, "")
        txtIPAddress.Text = If(stn?.IPAddress, "")
        txtName.ReadOnly = stn IsNot Nothing
        ' Add is offered only for a new station, and Update and Delete only for an existing one.
        btnAdd.Enabled = stn Is Nothing
        btnUpdate.Enabled = stn IsNot Nothing
        btnDelete.Enabled = stn IsNot Nothing
    End Sub

    Private Function StationFromFields() As StationMaster
        ' Every field is trimmed; an empty box gives an empty string, not Nothing.
        Return New StationMaster With {
            .Name = txtName.Text.Trim(),
            .StationType = txtType.Text.Trim(),
            .Description = txtDescription.Text.Trim(),
            .ActivationKey = txtActivationKey.Text.Trim(),
            .LicenseKey = txtLicenseKey.Text.Trim(),
            .IPAddress = txtIPAddress.Text.Trim()
        }
    End Function

    Private Sub lvwStations_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvwStations.SelectedIndexChanged
        ShowStation(SelectedStation)
    End Sub

    Private Sub btnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click
        ' Clearing a selection raises SelectedIndexChanged, which already clears the fields; the
        ' explicit call covers the case where nothing was selected.
        lvwStations.SelectedItems.Clear()
        ShowStation(Nothing)
        txtName.Focus()
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        Dim stn = StationFromFields()
        ' Commas are refused because StationViewOrder stores names comma-separated, and a comma
        ' would split one name into two entries.
        If stn.Name = "" OrElse stn.Name.Contains(",") Then
            MessageBox.Show("Enter a station name (without commas).", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        ElseIf DBManager.AddStation(stn, mStations.Count + 1) Then
            _StnConfigChanged = True
            ' Reloading from the core, rather than adding to mStations, shows what the core stored
            ' and selects the new station by name.
            LoadStations(stn.Name)
        Else
            MessageBox.Show("The station could not be added.", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click
        Dim stn = StationFromFields()
        ' The name box is read-only for an existing station, so the name sent is the selected
        ' station's.
        If DBManager.UpdateStation(stn) Then
            _StnConfigChanged = True
            LoadStations(stn.Name)
        Else
            MessageBox.Show("The station could not be updated.", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        Dim stn = SelectedStation
        If stn Is Nothing OrElse MessageBox.Show($"Delete station {stn.Name}?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        If DBManager.DeleteStation(stn.Name) Then
            _StnConfigChanged = True
            ' The deleted name may stay in StationViewOrder; LoadStations gives names it does not
            ' find no place.
            LoadStations(Nothing)
        Else
            MessageBox.Show("The station could not be deleted.", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub btnMoveUp_Click(sender As Object, e As EventArgs) Handles btnMoveUp.Click
        MoveSelected(-1)
    End Sub

    Private Sub btnMoveDown_Click(sender As Object, e As EventArgs) Handles btnMoveDown.Click
        MoveSelected(1)
    End Sub

    ''' <summary>
    ''' Moves the selected station one place and stores the whole list as StationViewOrder.
    ''' </summary>
    Private Sub MoveSelected(offset As Integer)
        Dim stn = SelectedStation
        If stn Is Nothing Then Return
        ' Example: with A,B,C and B selected, offset -1 gives target 0 and the list becomes B,A,C;
        ' moving A up gives -1, and nothing happens.
        Dim target = mStations.IndexOf(stn) + offset
        If target < 0 OrElse target >= mStations.Count Then Return
        mStations.Remove(stn)
        mStations.Insert(target, stn)
        ' The whole current list is stored, so stations that were not listed before now have fixed
        ' places too.
        App.Configuration.StationViewOrder = String.Join(",", mStations.Select(Function(s) s.Name))
        ' Write saves the setting to AppConfig.json right away.
        App.Configuration.Write()
        _StnViewOrderChanged = True
        ' FillList, not LoadStations, because only the order changed and no call to the core is
        ' needed.
        FillList(stn.Name)
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Close()
    End Sub
End Class
