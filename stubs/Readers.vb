' Stand-ins for the host program's readers of workbooks, XML, Access files and zip packages
' (EarthSoft.EDP.IO), not the host's own code. Workbooks are read by ExcelDataReader, Access files
' by Debian's mdbtools, zips by SharpZipLib; a workbook's cell reads as the workbook shows it, through
' its number format (ExcelNumberFormat). Each reader that loads rows adds them between the
' table's InitializeLoad and FinalizeLoad, and returns whether it loaded anything.
Imports System.Globalization
Imports System.Xml
Imports ExcelDataReader
Imports ExcelNumberFormat
Imports ICSharpCode.SharpZipLib.Zip

Namespace EarthSoft.EDP.IO

    Public Class ExcelFile

        ''' <summary>One table per sheet, in sheet order, every cell as the workbook shows it (an empty one null); no header is taken.</summary>
        Public Shared Function ImportWorkbook(ByVal filename As System.String) As DataSet
            Dim workbook As New DataSet
            Using stream As FileStream = File.OpenRead(filename), reader As IExcelDataReader = ExcelReaderFactory.CreateReader(stream)
                Do
                    Dim sheet As DataTable = workbook.Tables.Add(reader.Name)
                    While reader.Read
                        While sheet.Columns.Count < reader.FieldCount
                            sheet.Columns.Add()
                        End While
                        Dim values(reader.FieldCount - 1) As Object
                        For index As Integer = 0 To reader.FieldCount - 1
                            Dim value As Object = reader.GetValue(index)
                            If value IsNot Nothing Then values(index) = New NumberFormat(reader.GetNumberFormatString(index)).Format(value, CultureInfo.InvariantCulture)
                        Next
                        sheet.Rows.Add(values)
                    End While
                Loop While reader.NextResult
            End Using
            Return workbook
        End Function

        ''' <summary>Each sheet named after an EDD table loads into it; its first row names the columns.</summary>
        Public Shared Function LoadWorkbook(ByVal filename As System.String, ByVal efd As EddFormatDefinition) As Boolean
            Dim loaded As Boolean = False
            For Each sheet As DataTable In ImportWorkbook(filename).Tables
                If Not efd.Tables.Contains(sheet.TableName) OrElse sheet.Rows.Count = 0 Then Continue For
                Dim table As EddTable = efd.GetTable(sheet.TableName)
                Dim names = sheet.Rows(0).ItemArray.Select(Function(name) name.ToString).ToList
                Dim rows = sheet.Rows.Cast(Of DataRow).Skip(1).Where(Function(source) source.ItemArray.Any(Function(value) value.ToString.Length > 0))
                loaded = table.LoadRows(rows.Select(Function(source) names.Select(Function(name, index) New KeyValuePair(Of System.String, System.String)(name, source(index).ToString)))) OrElse loaded
            Next
            Return loaded
        End Function
    End Class

    Public Class XmlFile

        ''' <summary>Elements named after tables, their children after columns.</summary>
        Public Shared Function LoadFile(ByVal filename As System.String, ByVal efd As EddFormatDefinition) As Boolean
            Dim document As New XmlDocument
            document.Load(filename)
            Dim loaded As Boolean = False
            For Each table As EddTable In efd.Tables
                Dim elements = document.DocumentElement.ChildNodes.OfType(Of XmlElement).Where(Function(x) System.String.Equals(x.Name, table.TableName, StringComparison.OrdinalIgnoreCase)).ToList
                If elements.Count = 0 Then Continue For
                loaded = table.LoadRows(elements.Select(Function(element) element.ChildNodes.OfType(Of XmlElement).Select(Function(cell) New KeyValuePair(Of System.String, System.String)(cell.Name, cell.InnerText)))) OrElse loaded
            Next
            Return loaded
        End Function
    End Class

    Public Class MdbFile

        ''' <summary>Each table of the Access file named after an EDD table loads into it, read by mdbtools.</summary>
        Public Shared Function LoadDatabase(ByVal filename As System.String, ByVal efd As EddFormatDefinition) As Boolean
            Dim loaded As Boolean = False
            For Each name As System.String In MdbTool("mdb-tables", "-1", filename).ReadToEnd.Split({ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries)
                If efd.Tables.Contains(name) Then
                    loaded = TextFile.LoadFile(MdbTool("mdb-export", filename, name), efd.GetTable(name), ","c, """"c) OrElse loaded
                End If
            Next
            Return loaded
        End Function

        Private Shared Function MdbTool(ByVal command As System.String, ParamArray arguments As System.String()) As StreamReader
            Dim start As New ProcessStartInfo(command) With {.UseShellExecute = False, .RedirectStandardOutput = True}
            start.Arguments = System.String.Join(" ", arguments.Select(Function(a) """" & a.Replace("""", "\""") & """"))
            Return Process.Start(start).StandardOutput
        End Function
    End Class

    Public Class ZipFile

        ''' <summary>The entry written to a temporary file; its path.</summary>
        Public Shared Function Unzip(ByVal zipFile As ICSharpCode.SharpZipLib.Zip.ZipFile, ByVal entry As ZipEntry) As System.String
            Dim folder As System.String = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)
            Directory.CreateDirectory(folder)
            Dim target As System.String = Path.Combine(folder, Path.GetFileName(entry.Name))
            Using input As Stream = zipFile.GetInputStream(entry), output As FileStream = File.Create(target)
                input.CopyTo(output)
            End Using
            Return target
        End Function

        ''' <summary>A non-data file of the package goes into the content column of the file-table row whose file name column names it.</summary>
        Public Shared Sub ProcessNonDataFile(ByVal tables As List(Of EddTable), ByVal entry As ZipEntry, ByVal path As System.String)
            For Each table In tables
                For Each row As DataRow In table.Rows
                    If System.String.Equals(row(table.FileNameColumn).ToString, entry.Name, StringComparison.OrdinalIgnoreCase) Then
                        row(table.FileContentColumn) = Convert.ToBase64String(File.ReadAllBytes(path))
                    End If
                Next
            Next
        End Sub

        ''' <summary>The entry's bytes, as Base64 text, into the row's column.</summary>
        Public Shared Sub UploadFile(ByVal row As DataRow, ByVal column As System.String, ByVal entry As ZipEntry, ByVal zipFile As ICSharpCode.SharpZipLib.Zip.ZipFile)
            Using input As Stream = zipFile.GetInputStream(entry), bytes As New MemoryStream
                input.CopyTo(bytes)
                row(column) = Convert.ToBase64String(bytes.ToArray)
            End Using
        End Sub
    End Class

End Namespace
