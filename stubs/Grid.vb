' Stand-in for the vendor's grid control (Infragistics.Win.UltraWinGrid), not the vendor's code: a
' DataGridView bound to an EDD table whose events carry what the handler reaches late-bound
' (e.Cell.Column.Key, e.Cell.Value, e.Cell.Row.Cells.Item(key), e.Cell.Row.ListObject,
' e.Cell.Row.Band.Layout.Grid.Rows). A column with an Enumeration or a Lookup offers its values in a
' list; the named button columns show a button in their cells. Rows come from the EDD's files.
Imports EarthSoft.EDP

Namespace Infragistics.Win.UltraWinGrid

    Public Class UltraGrid
        Inherits DataGridView

        Public Event AfterCellUpdate(ByVal sender As Object, ByVal e As CellEventArgs)
        Public Event ClickCellButton(ByVal sender As Object, ByVal e As CellEventArgs)
        Public Event AfterCellListCloseUp(ByVal sender As Object, ByVal e As CellEventArgs)

        Private ReadOnly _rows As New UltraGridRows(Me)

        Public Shadows ReadOnly Property Rows As UltraGridRows
            Get
                Return _rows
            End Get
        End Property

        Public Shadows ReadOnly Property Rows(ByVal index As Integer) As UltraGridRow
            Get
                Return _rows(index)
            End Get
        End Property

        ''' <summary>Shows the table; the named columns get a button in their cells.</summary>
        Public Sub Bind(ByVal table As EddTable, ParamArray buttonColumns As System.String())
            AutoGenerateColumns = False
            AllowUserToAddRows = False
            ' unbound first: the columns of a bound grid with a current cell can't be replaced
            DataSource = Nothing
            Columns.Clear()
            For Each column As DataColumn In table.Columns
                Dim eddColumn = TryCast(column, EddColumn)
                Dim values As System.String() = Nothing
                If eddColumn IsNot Nothing AndAlso eddColumn.Enumeration IsNot Nothing Then values = eddColumn.Enumeration.Values
                If eddColumn IsNot Nothing AndAlso eddColumn.Lookup IsNot Nothing Then values = eddColumn.Lookup.Values
                Dim gridColumn As DataGridViewColumn
                If buttonColumns.Contains(column.ColumnName) Then
                    gridColumn = New DataGridViewButtonColumn
                ElseIf values IsNot Nothing Then
                    Dim list As New DataGridViewComboBoxColumn With {.DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing}
                    ' the values that the rows hold stay shown, listed or not
                    list.Items.AddRange(values.Concat(table.AsEnumerable.Select(Function(r) r(column).ToString)).Where(Function(v) v.Length > 0).Distinct.ToArray)
                    gridColumn = list
                Else
                    gridColumn = New DataGridViewTextBoxColumn With {.CellTemplate = New TextCell}
                End If
                gridColumn.Name = column.ColumnName
                gridColumn.HeaderText = column.ColumnName
                gridColumn.DataPropertyName = column.ColumnName
                Columns.Add(gridColumn)
            Next
            DataSource = table
        End Sub

        Private Function Cell(ByVal rowIndex As Integer, ByVal columnIndex As Integer) As CellEventArgs
            Return New CellEventArgs(Rows(rowIndex).Cells.Item(Columns(columnIndex).Name))
        End Function

        Protected Overrides Sub OnCellValueChanged(ByVal e As DataGridViewCellEventArgs)
            MyBase.OnCellValueChanged(e)
            If e.RowIndex < 0 OrElse Not TypeOf MyBase.Rows(e.RowIndex).DataBoundItem Is DataRowView Then Return
            CType(MyBase.Rows(e.RowIndex).DataBoundItem, DataRowView).EndEdit()
            RaiseEvent AfterCellUpdate(Me, Cell(e.RowIndex, e.ColumnIndex))
        End Sub

        Protected Overrides Sub OnCellContentClick(ByVal e As DataGridViewCellEventArgs)
            MyBase.OnCellContentClick(e)
            If e.RowIndex >= 0 AndAlso TypeOf Columns(e.ColumnIndex) Is DataGridViewButtonColumn AndAlso TypeOf MyBase.Rows(e.RowIndex).DataBoundItem Is DataRowView Then
                RaiseEvent ClickCellButton(Me, Cell(e.RowIndex, e.ColumnIndex))
            End If
        End Sub

        Protected Overrides Sub OnEditingControlShowing(ByVal e As DataGridViewEditingControlShowingEventArgs)
            MyBase.OnEditingControlShowing(e)
            Dim list = TryCast(e.Control, ComboBox)
            If list Is Nothing Then Return
            RemoveHandler list.DropDownClosed, AddressOf ListClosed
            AddHandler list.DropDownClosed, AddressOf ListClosed
        End Sub

        Private Sub ListClosed(ByVal sender As Object, ByVal e As EventArgs)
            If CurrentCell IsNot Nothing Then RaiseEvent AfterCellListCloseUp(Me, Cell(CurrentCell.RowIndex, CurrentCell.ColumnIndex))
        End Sub

        Protected Overrides Sub OnDataError(ByVal displayErrorDialogIfNoHandler As Boolean, ByVal e As DataGridViewDataErrorEventArgs)
            e.ThrowException = False
        End Sub
    End Class

    ''' <summary>A text cell that holds null when it is cleared, as the vendor's grid stores it.</summary>
    Friend Class TextCell
        Inherits DataGridViewTextBoxCell

        Public Overrides Function ParseFormattedValue(ByVal formattedValue As Object, ByVal cellStyle As DataGridViewCellStyle, ByVal formattedValueTypeConverter As ComponentModel.TypeConverter, ByVal valueTypeConverter As ComponentModel.TypeConverter) As Object
            If Equals(formattedValue, System.String.Empty) Then Return DBNull.Value
            Return MyBase.ParseFormattedValue(formattedValue, cellStyle, formattedValueTypeConverter, valueTypeConverter)
        End Function
    End Class

    Public Class CellEventArgs
        Inherits EventArgs

        Public ReadOnly Property Cell As UltraGridCell

        Public Sub New(ByVal cell As UltraGridCell)
            Me.Cell = cell
        End Sub
    End Class

    ''' <summary>
    ''' Only Count and the indexer exist here, far fewer members than the vendor's rows collection
    ''' offers.
    ''' </summary>
    Public Class UltraGridRows
        Private ReadOnly _grid As UltraGrid

        Friend Sub New(ByVal grid As UltraGrid)
            _grid = grid
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return CType(_grid, DataGridView).Rows.Count
            End Get
        End Property

        ''' <summary>
        ''' Each access wraps the grid row in a new UltraGridRow, unlike the vendor's grid, whose
        ''' rows collection hands back the same row object every time; compare rows here by
        ''' ListObject, not by reference.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As UltraGridRow
            Get
                Return New UltraGridRow(_grid, CType(_grid, DataGridView).Rows(index))
            End Get
        End Property
    End Class

    Public Class UltraGridRow
        Private ReadOnly _row As DataGridViewRow

        Friend Sub New(ByVal grid As UltraGrid, ByVal row As DataGridViewRow)
            _row = row
            ' Each wrapper gets a band and layout of its own, whereas in the vendor's grid the
            ' rows of one band share a single band object; only Layout.Grid is filled in here.
            Band = New UltraGridBand With {.Layout = New UltraGridLayout With {.Grid = grid}}
            Cells = New UltraGridCells(Me)
        End Sub

        Public ReadOnly Property Band As UltraGridBand
        Public ReadOnly Property Cells As UltraGridCells

        ''' <summary>The DataRowView that the row shows.</summary>
        Public ReadOnly Property ListObject As Object
            Get
                Return _row.DataBoundItem
            End Get
        End Property
    End Class

    Public Class UltraGridBand
        Public Property Layout As UltraGridLayout
    End Class

    Public Class UltraGridLayout
        Public Property Grid As UltraGrid
    End Class

    Public Class UltraGridCells
        Private ReadOnly _row As UltraGridRow

        Friend Sub New(ByVal row As UltraGridRow)
            _row = row
        End Sub

        Default Public ReadOnly Property Item(ByVal key As System.String) As UltraGridCell
            Get
                ' Any key gives a cell here, and a key with no matching table column fails only
                ' when Value is read or written; the vendor's cells collection throws at the
                ' lookup itself.
                Return New UltraGridCell(_row, New UltraGridColumn With {.Key = key})
            End Get
        End Property
    End Class

    Public Class UltraGridColumn
        Public Property Key As System.String
    End Class

    ''' <summary>A cell; its value is the bound DataRow's.</summary>
    Public Class UltraGridCell
        Public ReadOnly Property Row As UltraGridRow
        Public ReadOnly Property Column As UltraGridColumn

        Friend Sub New(ByVal row As UltraGridRow, ByVal column As UltraGridColumn)
            Me.Row = row
            Me.Column = column
        End Sub

        Public Property Value As Object
            Get
                Return CType(Row.ListObject, DataRowView).Row(Column.Key)
            End Get
            Set(ByVal value As Object)
                CType(Row.ListObject, DataRowView).Row(Column.Key) = value
            End Set
        End Property
    End Class

End Namespace
