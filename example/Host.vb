Imports System.Configuration
Imports EarthSoft.Common.Data
Imports Infragistics.Win.UltraWinGrid
Imports Mono.Data.Sqlite

''' <summary>
''' The host program's part, in the fewest lines: it loads the format, the reference values and the
''' database, creates the handler, opens EDD files through it, prints every error and warning, and
''' shows one grid per table.
''' </summary>
Public Class Host
    Inherits Form

    Public ReadOnly efd As EddFormatDefinition
    Public ReadOnly handler As CA_SDWIS_Lab_Analytical_Data_Handler
    Private ReadOnly grids As New Dictionary(Of String, UltraGrid)

    Public Shared Sub Main(ByVal args As String())
        Application.EnableVisualStyles()
        Dim host As New Host
        ' A file named on the command line is opened before the window is shown, so its errors and
        ' warnings print to the console first.
        If args.Length > 0 Then host.OpenFile(args(0))
        Application.Run(host)
    End Sub

    Private Shared Function Setting(ByVal key As String) As String
        Dim value = ConfigurationManager.AppSettings(key)
        ' A configured app setting wins over the built-in default; a key that is neither
        ' configured nor listed here throws KeyNotFoundException from the dictionary.
        Dim defaults As New Dictionary(Of String, String) From {{"ReferenceValues", "ReferenceValues.xml"}, {"Database", "example.sqlite"}, {"UserId", "lab1"}}
        Return If(value, defaults(key))
    End Function

    Private Shared Function Beside(ByVal file As String) As String
        ' Paths resolve against the executable's folder rather than the working directory, so the
        ' host finds its files wherever it is launched from.
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file)
    End Function

    Public Sub New()
        efd = New EddFormatDefinition(Beside("CA_SDWIS_Lab_Analytical_Data.xsd"))
        ' Reference values are read into the package before the database connection is attached.
        efd.package.ReadXml(Beside(Setting("ReferenceValues")))
        efd.package.Connection = New Connection(OpenDatabase(Beside(Setting("Database"))), Setting("UserId"))
        handler = New CA_SDWIS_Lab_Analytical_Data_Handler
        ' The handler becomes the format's custom handler and gets its error object before
        ' AddDataHandlers is called with the format.
        efd.CustomHandler = handler
        handler.Err = New EddError
        handler.AddDataHandlers(efd)

        Text = "EDD host example: " & efd.DataSetName
        Size = New Drawing.Size(1100, 500)
        Dim tabs As New TabControl With {.Dock = DockStyle.Fill}
        For Each table As EddTable In efd.Tables
            Dim grid As New UltraGrid With {.Dock = DockStyle.Fill}
            ' Each lambda adds Me as a third argument so the handler can call back into the host,
            ' for example its AfterCellUpdate.
            AddHandler grid.AfterCellUpdate, Sub(sender, e) handler.Grid_AfterCellUpdate(sender, e, Me)
            AddHandler grid.ClickCellButton, Sub(sender, e) handler.Grid_ClickCellButton(sender, e, Me)
            AddHandler grid.AfterCellListCloseUp, Sub(sender, e) handler.Grid_AfterCellListCloseUp(sender, e, Me)
            AddHandler grid.CellFormatting, AddressOf ShowFlag
            ' Grids are keyed by table name, and BindGrids looks them up that way, so every table
            ' in efd.Tables must have one here.
            grids(table.TableName) = grid
            Dim page As New TabPage(table.TableName)
            page.Controls.Add(grid)
            tabs.TabPages.Add(page)
        Next
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
        Dim open As New Button With {.Text = "Open...", .AutoSize = True}
        AddHandler open.Click, Sub()
                                   Using dialog As New OpenFileDialog With {.Filter = "EDD files|*.csv;*.txt;*.xls;*.xlsx;*.xml;*.zip;*.edd;*.mdb|All files|*.*"}
                                       If dialog.ShowDialog = DialogResult.OK Then OpenFile(dialog.FileName)
                                   End Using
                               End Sub
        Dim sign As New Button With {.Text = "Sign and Submit", .AutoSize = True}
        AddHandler sign.Click, Sub() Call New SignSubmit(efd).ShowDialog(Me)
        buttons.Controls.AddRange({open, sign})
        Controls.Add(tabs)
        Controls.Add(buttons)
        ' Binding in the constructor lets the tabs show their tables before any file is opened.
        BindGrids()
    End Sub

    ''' <summary>The database file, made from database.sql and the example's sample rows when it doesn't exist yet.</summary>
    Private Shared Function OpenDatabase(ByVal file As String) As String
        ' The database is built only when the file is missing; the two scripts run as one command,
        ' so later edits to database.sql never reach an existing file.
        If Not IO.File.Exists(file) Then
            Using connection As New SqliteConnection("Data Source=" & file & ";Version=3"), command As New SqliteCommand(IO.File.ReadAllText(Beside("database.sql")) & IO.File.ReadAllText(Beside("sample.sql")), connection)
                connection.Open()
                command.ExecuteNonQuery()
            End Using
        End If
        Return file
    End Function

    Private Sub BindGrids()
        For Each table In efd.GetFileTables
            ' File tables are bound with their file-name column, and the Contains test below keeps
            ' them from being bound a second time without it.
            grids(table.TableName).Bind(table, table.FileNameColumn)
        Next
        For Each table As EddTable In efd.Tables
            If Not efd.GetFileTables.Contains(table) Then grids(table.TableName).Bind(table)
        Next
    End Sub

    ''' <summary>Opens the file into the table named in its name, then prints every error and warning.</summary>
    Public Function OpenFile(ByVal file As String) As Boolean
        ' The target table is the first in efd.Tables whose name occurs anywhere in the file name,
        ' ignoring case: a table named Results matches "lab_results_01.csv". With no match, an
        ' empty table name goes to Open.
        Dim table = efd.Tables.Cast(Of DataTable).FirstOrDefault(Function(t) Path.GetFileName(file).IndexOf(t.TableName, StringComparison.OrdinalIgnoreCase) >= 0)
        Dim opened = handler.Open(file, efd, If(table Is Nothing, "", table.TableName))
        BindGrids()
        For Each eddTable As DataTable In efd.Tables
            For Each row As DataRow In eddTable.Rows
                For Each column In row.GetColumnsInError
                    ' One column's error text can hold several newline-separated messages. Each
                    ' prints as its own tab-separated line, and row("line") needs every table to
                    ' have a line column.
                    For Each message In row.GetColumnError(column).Split({Environment.NewLine}, StringSplitOptions.None)
                        Console.WriteLine("{0}" & vbTab & "line {1}" & vbTab & "{2}" & vbTab & "{3}", eddTable.TableName, row("line"), column.ColumnName, message)
                    Next
                Next
            Next
        Next
        Return opened
    End Function

    ''' <summary>The host's own check of one cell, called for the cells that the handler re-checks.</summary>
    Public Sub AfterCellUpdate(ByVal sender As Object, ByVal cell As Object)
        ' The cell is late-bound, so this relies on Option Strict Off; the casts need an EddTable
        ' and an EddColumn with the cell's key.
        Dim row As DataRow = CType(cell.Row.ListObject, DataRowView).Row
        CType(row.Table, EddTable).CheckCell(row, CType(row.Table.Columns(cell.Column.Key), EddColumn))
    End Sub

    ''' <summary>A flagged cell is coloured, a warning's lighter, with its messages as the tooltip.</summary>
    Private Sub ShowFlag(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs)
        Dim grid = CType(sender, DataGridView)
        Dim view = TryCast(grid.Rows(e.RowIndex).DataBoundItem, DataRowView)
        If view Is Nothing Then Return
        Dim errorText = view.Row.GetColumnError(grid.Columns(e.ColumnIndex).Name)
        grid.Rows(e.RowIndex).Cells(e.ColumnIndex).ToolTipText = errorText
        ' Yellow applies only when every message starts with "(warning)": "(warning) a" plus a
        ' newline and "b" gives coral. Empty error text leaves the colour unchanged and clears the
        ' tooltip.
        If errorText.Length > 0 Then e.CellStyle.BackColor = If(errorText.Split({Environment.NewLine}, StringSplitOptions.None).All(Function(m) m.StartsWith("(warning)")), Drawing.Color.LightYellow, Drawing.Color.LightCoral)
    End Sub
End Class
