' A dialog that lists AutoCAD lineweight choices in a grid and lets the user pick one. On load,
' the cached item list is bound to the grid. The Value property holds the chosen item, and setting
' it or showing the form selects the row whose text matches. Selecting a row while the grid has
' focus replaces the value and enables OK, and double-clicking a row closes the dialog with OK.
' LineWeightItem keeps each choice as text, turning the AutoCAD enum, counted in hundredths of a
' millimetre, into a two-decimal string such as "0.25".
Imports System.ComponentModel
Imports Autodesk.AutoCAD.DatabaseServices

Public Class F_LineweightSelection
    Private Const VAL_byLayer As String = "byLayer"
    Private Const VAL_byBlock As String = "byBlock"
    Private Const VAL_Default As String = "Default"

    Private Sub F_LineweightSelection_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Init()
    End Sub
    ''' <summary>
    ''' A new BindingSource is created on each call, and updateSelectedRow also calls this when the
    ''' grid has no rows, so setting Value before Load still gets rows to match against.
    ''' </summary>
    Private Sub Init()
        Dim bs As New BindingSource
        bs.DataSource = AllowedValues
        DGV_ValueList.DataSource = bs
        updateColumnWidth()
    End Sub

#Region "items"
    Private pLineweightValues As List(Of LineWeightItem) = Nothing
    ''' <summary>
    ''' The list is built on first use and then cached, and its order is the row order: the three
    ''' keywords first, then millimetre values. Rows are matched by text, so a value must use
    ''' exactly these spellings, for example "0.25" and not "0.250".
    ''' </summary>
    Private ReadOnly Property AllowedValues As List(Of LineWeightItem)
        Get
            If pLineweightValues Is Nothing Then
                pLineweightValues = New List(Of LineWeightItem)
                pLineweightValues.Add(New LineWeightItem(VAL_byBlock))
                pLineweightValues.Add(New LineWeightItem(VAL_byLayer))
                pLineweightValues.Add(New LineWeightItem(VAL_Default))
                pLineweightValues.Add(New LineWeightItem("0.00"))
                pLineweightValues.Add(New LineWeightItem("0.05"))
                pLineweightValues.Add(New LineWeightItem("0.09"))
                pLineweightValues.Add(New LineWeightItem("0.13"))
                pLineweightValues.Add(New LineWeightItem("0.15"))
                pLineweightValues.Add(New LineWeightItem("0.18"))
                pLineweightValues.Add(New LineWeightItem("0.20"))
                pLineweightValues.Add(New LineWeightItem("0.25"))
                pLineweightValues.Add(New LineWeightItem("0.30"))
                pLineweightValues.Add(New LineWeightItem("0.35"))
                pLineweightValues.Add(New LineWeightItem("0.40"))
                pLineweightValues.Add(New LineWeightItem("0.50"))
                pLineweightValues.Add(New LineWeightItem("0.53"))
                pLineweightValues.Add(New LineWeightItem("0.60"))
                pLineweightValues.Add(New LineWeightItem("0.70"))
                pLineweightValues.Add(New LineWeightItem("0.80"))
                pLineweightValues.Add(New LineWeightItem("0.90"))
                pLineweightValues.Add(New LineWeightItem("1.00"))
                pLineweightValues.Add(New LineWeightItem("1.06"))
                pLineweightValues.Add(New LineWeightItem("1.20"))
                pLineweightValues.Add(New LineWeightItem("1.40"))
                pLineweightValues.Add(New LineWeightItem("1.58"))
                pLineweightValues.Add(New LineWeightItem("2.00"))
                pLineweightValues.Add(New LineWeightItem("2.11"))
            End If
            Return pLineweightValues
        End Get
    End Property
#End Region 'items

#Region "set/get value"
    ''' <summary>
    ''' Written by the Value setter and by SelectionChanged when the user picks a row with the grid
    ''' focused.
    ''' </summary>
    Private pCurrentValue As LineWeightItem = Nothing
    ''' <summary>
    ''' Set before the form is shown: the Shown handler preselects its row; Nothing preselects
    ''' none.
    ''' </summary>
    Public Property Value() As LineWeightItem
        Get
            Return pCurrentValue
        End Get
        Set(value As LineWeightItem)
            pCurrentValue = value
            updateSelectedRow()
        End Set
    End Property

#End Region 'set/get value

#Region "selection control"


    Private Sub F_LineweightSelection_Shown(sender As Object, e As System.EventArgs) Handles MyBase.Shown
        updateSelectedRow()
        updateColumnWidth()
    End Sub

    Private Sub updateSelectedRow()

        ' Binds the list if the grid is still empty, for example when Value is set before Load
        ' runs.
        If DGV_ValueList.Rows.Count = 0 Then
            Init()
        End If

        ' Nothing is selected while the form is hidden; the Shown handler calls this again, so a
        ' value set before showing takes effect then.
        If Me.Visible = True AndAlso Not pCurrentValue Is Nothing Then
            For Each row As DataGridViewRow In DGV_ValueList.Rows
                If Not row.DataBoundItem Is Nothing Then
                    Dim oldLW As LineWeightItem = row.DataBoundItem
                    ' Compares the texts, so an item built from the enum, such as 25, gives "0.25"
                    ' and finds the "0.25" row.
                    If oldLW.LineWeight = pCurrentValue.LineWeight Then
                        DGV_ValueList.ClearSelection()
                        row.Selected = True
                        ' Scrolls so the matched row is the first one visible.
                        DGV_ValueList.FirstDisplayedScrollingRowIndex = row.Index
                        Exit For
                    End If
                End If
            Next
        End If
    End Sub


#End Region 'selection control

#Region "form size -> adapt column width"
    ''' <summary>
    ''' Fill mode is set only once the form is visible and columns exist; Init, Shown and
    ''' SizeChanged all call this.
    ''' </summary>
    Private Sub updateColumnWidth()
        If Me.Visible = True Then
            If DGV_ValueList.Columns.Count > 0 Then
                DGV_ValueList.Columns.Item(0).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            End If
        End If
    End Sub

    Private Sub DGV_ValueList_SizeChanged(sender As Object, e As System.EventArgs) Handles DGV_ValueList.SizeChanged
        updateColumnWidth()
    End Sub


#End Region 'form size -> adapt column width

    ''' <summary>
    ''' Does the reverse of LineWeightItem.getLineweight: keywords map to the enum members, and
    ''' other text is read as millimetres times 100, for example "0,25" becomes "0.25" and then 25;
    ''' Val reads text with no leading number as 0.
    ''' </summary>
    Private Function getLineweight(ByVal Str As String) As LineWeight

        Dim res As LineWeight = LineWeight.ByLineWeightDefault

        Dim valStr As String = Str.Trim

        If valStr = VAL_byBlock Then
            res = LineWeight.ByBlock
        ElseIf valStr = VAL_byLayer Then
            res = LineWeight.ByLayer
        ElseIf valStr = VAL_Default Then
            res = LineWeight.ByLineWeightDefault
        Else
            'Value is numeric
            res = Val(Str.Replace(",", ".")) * 100
        End If

        Return res

    End Function


#Region "class control"
    ''' <summary>
    ''' Holds one choice as immutable display text; ToString returns the same text, so the grid
    ''' shows it directly.
    ''' </summary>
    <DefaultProperty("LineWeight")>
    Public Class LineWeightItem
        Private pLW As String = ""
        Sub New(ByVal LW As String)
            pLW = LW
        End Sub
        Sub New(ByVal LW As Autodesk.AutoCAD.DatabaseServices.LineWeight)
            pLW = getLineweight(LW)
        End Sub

        ReadOnly Property LineWeight As String
            Get
                Return pLW
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return pLW
        End Function

        ''' <summary>
        ''' Keywords come from the three special members; any other member is divided by 100, for
        ''' example 211 gives "2.11", and is formatted with the invariant culture so the decimal
        ''' point is always "." and matches the list entries.
        ''' </summary>
        Public Shared Function getLineweight(ByVal LW As Autodesk.AutoCAD.DatabaseServices.LineWeight) As String

            Dim res As String = ""
            If LW = Autodesk.AutoCAD.DatabaseServices.LineWeight.ByBlock Then
                res = VAL_byBlock
            ElseIf LW = Autodesk.AutoCAD.DatabaseServices.LineWeight.ByLayer Then
                res = VAL_byLayer
            ElseIf LW = Autodesk.AutoCAD.DatabaseServices.LineWeight.ByLineWeightDefault Then
                res = VAL_Default
            Else
                'Value is numeric
                Dim dblVal As Double = Val(LW / 100.0)
                res = dblVal.ToString("0.00", Globalization.CultureInfo.InvariantCulture)
            End If
            Return res

        End Function

    End Class

#End Region 'class control

    ''' <summary>
    ''' Only a selection made while the grid has focus replaces the value, so selections made by
    ''' binding or by code do not overwrite what the caller set; OK is enabled once a single row is
    ''' selected and is not disabled here.
    ''' </summary>
    Private Sub DGV_ValueList_SelectionChanged(sender As Object, e As System.EventArgs) Handles DGV_ValueList.SelectionChanged
        If DGV_ValueList.SelectedRows.Count = 1 Then
            If DGV_ValueList.Focused Then
                pCurrentValue = DGV_ValueList.SelectedRows(0).DataBoundItem
            End If
            DGV_ValueList.Update()
            CMD_OK.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Closes with OK only when the selected row holds a LineWeightItem; the caller then reads
    ''' Value.
    ''' </summary>
    Private Sub DGV_ValueList_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles DGV_ValueList.CellDoubleClick
        If DGV_ValueList.SelectedRows.Count = 1 Then
            If TypeOf DGV_ValueList.SelectedRows(0).DataBoundItem Is LineWeightItem Then
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            End If
        End If
    End Sub
End Class
