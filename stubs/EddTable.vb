' Stand-in for the host program's EDD table, column, lookup and enumeration (EarthSoft.EDP), not
' the host's own code. Rows come in between InitializeLoad and FinalizeLoad; FinalizeLoad runs the
' host's own checks on every cell of each loaded row that is not a comment row, and raises
' ColumnChanged for the cell so that the handler's rules run; an edited cell gets the same.
Namespace EarthSoft.EDP

    Public Class EddTable
        Inherits DataTable

        Private Shared ReadOnly _log As Global.log4net.ILog = Global.log4net.LogManager.GetLogger(GetType(EddTable))
        Private _loadStart As Integer

        Public Event BeforeDataLoad(ByVal table As EddTable)
        Public Event AfterDataLoad(ByVal table As EddTable)

        Public Property Visible As Boolean = True
        Public Property Filename As String = String.Empty
        Public Property FileExtension As String = String.Empty
        Public Property FileSeparator As String = String.Empty
        Public Property FileDelimiter As String = String.Empty
        Public Property FileNameColumn As String = String.Empty
        Public Property FileContentColumn As String = String.Empty

        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub

        ''' <summary>The format's columns, without the host's "line" column.</summary>
        Public ReadOnly Property EddColumnCount As Integer
            Get
                Return Columns.OfType(Of EddColumn).Count
            End Get
        End Property

        Public Function IsCommentRow(ByVal row As DataRow) As Boolean
            Return row(0).ToString.StartsWith("#")
        End Function

        ''' <summary>
        ''' A load of rows of named cells (names matched ignoring case; unknown names and empty values
        ''' skipped; a first value that starts with # stays, as a comment row); whether it added any.
        ''' </summary>
        Friend Function LoadRows(ByVal cellRows As IEnumerable(Of IEnumerable(Of KeyValuePair(Of String, String)))) As Boolean
            Dim count As Integer = 0
            InitializeLoad()
            For Each cells In cellRows
                Dim values(Columns.Count - 1) As Object
                For Each cell In cells
                    If Columns.Contains(cell.Key) AndAlso cell.Value.Length > 0 Then values(Columns(cell.Key).Ordinal) = cell.Value
                Next
                If cells.Any AndAlso cells.First.Value.StartsWith("#") Then values(0) = cells.First.Value
                Rows.Add(values)
                count += 1
            Next
            FinalizeLoad()
            Return count > 0
        End Function

        Public Sub InitializeLoad()
            _loadStart = Rows.Count
            RaiseEvent BeforeDataLoad(Me)
        End Sub

        Public Sub FinalizeLoad()
            For index As Integer = _loadStart To Rows.Count - 1
                Dim row As DataRow = Rows(index)
                If IsCommentRow(row) Then Continue For
                For Each column As EddColumn In Columns.OfType(Of EddColumn).ToList
                    CheckCell(row, column)
                Next
            Next
            RaiseEvent AfterDataLoad(Me)
        End Sub

        ''' <summary>
        ''' A changed cell (an edit, or a check) gets the host's own checks (a value outside the
        ''' column's Enumeration or without a match in its Lookup), then ColumnChanged so that the
        ''' handler's rules run.
        ''' </summary>
        Protected Overrides Sub OnColumnChanged(ByVal e As DataColumnChangeEventArgs)
            Dim handler As EddCustomHandler = CType(DataSet, EddFormatDefinition).CustomHandler
            Dim column = TryCast(e.Column, EddColumn)
            If handler IsNot Nothing AndAlso column IsNot Nothing Then
                Dim row As DataRow = e.Row
                Dim value As String = row(column).ToString
                If column.Enumeration IsNot Nothing Then
                    If value.Length > 0 AndAlso Not column.Enumeration.Contains(value) Then
                        handler.AddError(row, column, EddErrors.NotInEnumeration)
                    Else
                        handler.RemoveError(row, column, EddErrors.NotInEnumeration)
                    End If
                End If
                If column.Lookup IsNot Nothing Then
                    If value.Length > 0 AndAlso Not column.Lookup.Matches(row, value) Then
                        handler.AddError(row, column, EddErrors.NotInLookup)
                    Else
                        handler.RemoveError(row, column, EddErrors.NotInLookup)
                    End If
                End If
            End If
            MyBase.OnColumnChanged(e)
        End Sub

        ''' <summary>Checks one cell as a change of it does; a rule that fails is logged.</summary>
        Public Sub CheckCell(ByVal row As DataRow, ByVal column As EddColumn)
            Try
                OnColumnChanged(New DataColumnChangeEventArgs(row, column, row(column)))
            Catch ex As Exception
                _log.Error(String.Format("{0} line {1}, {2}: {3}", TableName, row("line"), column.ColumnName, ex.Message), ex)
            End Try
        End Sub
    End Class

    Public Class EddColumn
        Inherits DataColumn

        Public Enum DateTimeTypes
            date_only
            date_and_time
            time_only
        End Enum

        Public Property Lookup As EddLookup
        Public Property Enumeration As EddEnumeration
        Public Property Format As String = String.Empty
        Public Property DefinedType As Type = GetType(String)
        Public Property DateTimeType As DateTimeTypes

        Public Sub New(ByVal name As String)
            MyBase.New(name, GetType(String))
        End Sub
    End Class

    ''' <summary>
    ''' Valid values of a column from a table. The keyed form matches a row only when every key
    ''' column of the lookup equals the mapped cell of the same EDD row.
    ''' </summary>
    Public Class EddLookup
        Private ReadOnly _view As DataView
        Private ReadOnly _keyColumns As Dictionary(Of String, String)

        Public Sub New(ByVal table As DataTable, ByVal valueColumn As String)
            Me.New(table, table, valueColumn, Nothing, valueColumn)
        End Sub

        Public Sub New(ByVal sourceTable As DataTable, ByVal lookupTable As DataTable, ByVal displayColumn As String, ByVal keyColumns As Dictionary(Of String, String), ByVal valueColumn As String)
            _view = New DataView(lookupTable, String.Empty, valueColumn, DataViewRowState.CurrentRows)
            _keyColumns = keyColumns
        End Sub

        Friend Function Values() As String()
            Return _view.ToTable(True, _view.Sort).AsEnumerable.Select(Function(r) r(0).ToString).ToArray
        End Function

        Public Function FindRows(ByVal value As Object) As DataRowView()
            Return _view.FindRows(value)
        End Function

        Friend Function Matches(ByVal row As DataRow, ByVal value As String) As Boolean
            For Each found As DataRowView In FindRows(value)
                If _keyColumns Is Nothing OrElse _keyColumns.All(Function(k) String.Equals(found(k.Key).ToString, row(k.Value).ToString, StringComparison.OrdinalIgnoreCase)) Then Return True
            Next
            Return False
        End Function
    End Class

    Public Class EddEnumeration
        Private ReadOnly _values As New List(Of String)

        Public Property CaseSensitive As Boolean = True

        Public Sub Add(ByVal value As Object)
            _values.Add(value.ToString)
        End Sub

        Friend Function Values() As String()
            Return _values.ToArray
        End Function

        Friend Function Contains(ByVal value As String) As Boolean
            Dim comparison = If(CaseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            Return _values.Any(Function(v) String.Equals(v, value, comparison))
        End Function
    End Class

End Namespace
