''' <summary>
''' Dialog that lists PropGridContent entries in a grid and lets the user pick exactly one. Callers
''' add entries with addEnt, show the form, and read selectedItem after it closes with OK.
''' Double-clicking a data row closes the form with OK.
''' </summary>
Public Class F_SubEntSelect

    Private pValues As New List(Of UC_QueryAndReplace.QRYSourceFilterItem.PropGridContent)

    ''' <summary>
    ''' Appends the entry's content to pValues and rebinds the grid to a new BindingSource over the
    ''' whole list, so the grid shows every entry added so far.
    ''' </summary>
    Public Sub addEnt(ByRef EntData As UC_QueryAndReplace.QRYSourceFilterItem)
        pValues.Add(EntData.pPropGridContent)
        Dim tmpSrc As New BindingSource
        tmpSrc.DataSource = pValues
        Me.DGV_SubEntHierarchy.DataSource = tmpSrc
    End Sub
    ''' <summary>
    ''' Returns Nothing unless exactly one row is selected. Otherwise it returns that row's bound
    ''' PropGridContent.
    ''' </summary>
    Public ReadOnly Property selectedItem As UC_QueryAndReplace.QRYSourceFilterItem.PropGridContent
        Get
            Dim tmp As UC_QueryAndReplace.QRYSourceFilterItem.PropGridContent = Nothing
            If Me.DGV_SubEntHierarchy.SelectedRows.Count = 1 Then
                tmp = CType(Me.DGV_SubEntHierarchy.SelectedRows.Item(0).DataBoundItem, UC_QueryAndReplace.QRYSourceFilterItem.PropGridContent)
            End If
            Return tmp
        End Get
    End Property


    ''' <summary>
    ''' OK starts disabled and is enabled here only while a data row is selected.
    ''' </summary>
    Private Sub DGV_SubEntHierarchy_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DGV_SubEntHierarchy.SelectionChanged
        Me.CMD_OK.Enabled = False
        If Me.DGV_SubEntHierarchy.SelectedRows.Count = 1 Then
            If TypeOf Me.DGV_SubEntHierarchy.SelectedRows.Item(0).DataBoundItem Is UC_QueryAndReplace.QRYSourceFilterItem.PropGridContent Then
                Me.CMD_OK.Enabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' The double-click applies the same single-row and type checks that enable OK, so the form
    ''' never closes with OK on a row without a PropGridContent.
    ''' </summary>
    Private Sub DGV_SubEntHierarchy_CellDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DGV_SubEntHierarchy.CellDoubleClick
        If Me.DGV_SubEntHierarchy.SelectedRows.Count = 1 Then
            If TypeOf Me.DGV_SubEntHierarchy.SelectedRows.Item(0).DataBoundItem Is UC_QueryAndReplace.QRYSourceFilterItem.PropGridContent Then
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            End If
        End If
    End Sub
End Class
