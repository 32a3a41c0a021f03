' Opens laboratory data files for loading, choosing a loader from the file extension, with
' spreadsheets named ".sdwis." sent to the abbreviated-sample loader. Zip and .edd packages go
' through LoadZip. It sorts entries into workbook, Access and XML data files, text files whose
' names contain a table name, and leftover attachment files, then loads each group in that order.
' The text overloads of LoadCsvFile split delimited lines into rows, send "sample" records to the
' Chems_Rads table and everything else to the given table, and normalise date and time values.
' Both LoadCsvFile and LoadZip bracket their work with InitializeLoad and FinalizeLoad calls on
' the tables they fill, and the finalizing runs in Finally blocks so it happens even when loading
' throws.
Imports System.Data.OleDb
Imports System.Xml
Imports ICSharpCode.SharpZipLib.Zip
Imports system.io
Imports EarthSoft.EDP

Partial Public Class CA_SDWIS_Lab_Analytical_Data_Handler
    Inherits EddCustomHandler

    ''' <summary>
    ''' The extension is lowercased before matching, so ".XLSX" and ".xlsx" take the same path. The
    ''' result is whatever the chosen loader reports.
    ''' </summary>
    Public Overrides Function Open(filename As String, ByRef Efd As EddFormatDefinition, Optional tablename As String = "") As Boolean
        Dim success As Boolean = False
        Select Case Path.GetExtension(filename).ToLower
            Case ".xls", ".xlsx"
                ' The ".sdwis." test matches anywhere in the lowercased name, so "lab1.sdwis.xlsx"
                ' goes to LoadAbbreviatedSamples while "lab1.xlsx" goes to the generic workbook
                ' loader.
                If filename.ToLower.Contains(".sdwis.") Then
                    success = LoadAbbreviatedSamples(filename, Efd)
                Else
                    success = EarthSoft.EDP.IO.ExcelFile.LoadWorkbook(filename, Efd)
                End If
            Case ".xml"
                success = EarthSoft.EDP.IO.XmlFile.LoadFile(filename, Efd)
            Case ".csv"
                ' CSV files use a comma as separator and a double quote (Chr(34)) as text
                ' delimiter, and they load only into the table named by tablename.
                success = EarthSoft.EDP.IO.TextFile.LoadFile(filename, Efd.GetTable(tablename), ",", Chr(34))
            Case ".zip", ".edd"
                success = LoadZip(filename, Efd)
            Case ".mdb"
                success = EarthSoft.EDP.IO.MdbFile.LoadDatabase(filename, Efd)
            Case Else
                ' Any unrecognised extension is read as text into the named table with the text
                ' loader's own default separator settings.
                success = EarthSoft.EDP.IO.TextFile.LoadFile(filename, Efd.GetTable(tablename))
        End Select
        Return success
    End Function

    ''' <summary>
    ''' The filename argument is not used here; the stream is always treated as a zip package.
    ''' </summary>
    Public Overrides Function OpenStream(ByVal filename As String, ByVal fileStream As Stream, ByRef Efd As EddFormatDefinition) As Boolean
        Return LoadZip(fileStream, Efd)
    End Function

    ''' <summary>
    ''' A file with a byte-order mark is read with encoding detection from that mark, and any other
    ''' file with the system default code page. An empty file is not read at all. The result only
    ''' reports whether edt holds rows afterwards, so rows already in edt make it True.
    ''' </summary>
    Private Function LoadCsvFile(fileName As String, ByVal edt As EddTable, separator As Char, delimiter As Char) As Boolean
        Dim hasBOM As Boolean = EarthSoft.EDP.IO.TextFile.FileHasBOM(fileName)

        If New FileInfo(fileName).Length > 0 Then
            Dim sr As StreamReader
            If hasBOM Then
                sr = New StreamReader(File.OpenRead(fileName), True)
            Else
                sr = New StreamReader(File.OpenRead(fileName), System.Text.Encoding.Default)
            End If
            ' Chems_Rads receives the file's separator, delimiter, name and extension before its
            ' load starts. Rows routed to it by the stream overload then carry this file's
            ' details.
            Chems_Rads.FileSeparator = separator
            Chems_Rads.FileDelimiter = delimiter
            Chems_Rads.Filename = fileName
            Chems_Rads.FileExtension = System.IO.Path.GetExtension(fileName)
            Chems_Rads.InitializeLoad()
            Try
                sr.BaseStream.Seek(0, SeekOrigin.Begin)
                LoadCsvFile(sr, edt, separator, delimiter)
                sr.Close()
            Catch ex As EarthSoft.EDP.CancelLoadException
                ' Cancellation and other errors are only logged at debug level here. The caller
                ' still gets the row-count result.
                CA_SDWIS_Lab_Analytical_Data_Handler._Log.Debug(ex.Message, ex)
            Catch ex As Exception
                CA_SDWIS_Lab_Analytical_Data_Handler._Log.Debug(ex.Message, ex)
            Finally
                ' Chems_Rads is finalized whether parsing finished, was cancelled or failed.
                Chems_Rads.FinalizeLoad()
            End Try
        End If 'if file has length > 0

        Return edt.Rows.Count > 0

    End Function

    ''' <summary>
    ''' Reads lines until the stream ends or a line starts with EndOfStream. The loop test looks at
    ''' the previous line, so the marker line itself is read, skipped by the inner test, and then
    ''' ends the loop. Blank lines are skipped. The result is True when edt holds any rows.
    ''' </summary>
    Private Function LoadCsvFile(streamReader As StreamReader, ByVal edt As EddTable, separator As Char, delimiter As Char, Optional EndOfStream As String = Nothing) As Boolean
        Dim strLine As String = String.Empty
        Dim i As Integer
        Dim c As Integer
        Dim dateFormat As String = "MM/dd/yyyy"
        Dim timeFormat As String = "HH:mm"
        Dim firstLine As Boolean = True
        Chems_Rads.FileSeparator = separator
        Chems_Rads.FileDelimiter = delimiter
        Chems_Rads.InitializeLoad()
        Try
            While streamReader.Peek() > -1 AndAlso (EndOfStream Is Nothing OrElse Not strLine.StartsWith(EndOfStream))
                strLine = streamReader.ReadLine
                If strLine.Length > 0 AndAlso (EndOfStream Is Nothing OrElse Not strLine.StartsWith(EndOfStream)) Then
                    ' Only the first non-blank line may carry format settings. When it does, it
                    ' sets the formats and is not loaded as data.
                    If firstLine Then
                        firstLine = False
                        If strLine.TrimStart(delimiter).ToLower.StartsWith("#date format = ") Then
                            ' For a line like "#date format = dd/MM/yyyy,time format = HH:mm:ss",
                            ' Substring(15) drops the 15-character prefix, which gives
                            ' "dd/MM/yyyy". The next field, after its 14-character "time format =
                            ' " prefix is dropped, gives "HH:mm:ss".
                            dateFormat = EarthSoft.Common.Utilities.String.NextValue(strLine, i, separator, delimiter).ToString.Substring(15).Trim
                            Dim NextStr As String = EarthSoft.Common.Utilities.String.NextValue(strLine, i, separator, delimiter).ToString
                            If NextStr.ToLower.StartsWith("time format = ") Then
                                timeFormat = NextStr.Substring(14).Trim
                            End If
                            Continue While
                        ElseIf strLine.TrimStart(delimiter).ToLower.StartsWith("#time format = ") Then
                            ' A time-only header switches the date format to yyyy/MM/dd and takes
                            ' the time format from the rest of the line. For example, "#time
                            ' format = HH:mm:ss,,," yields "HH:mm:ss" once the trailing separators
                            ' are trimmed.
                            dateFormat = "yyyy/MM/dd"
                            timeFormat = strLine.TrimEnd(separator).Substring(15).Trim
                            Continue While
                        End If
                    End If
                    ' i is reset so that field reading restarts at the start of each data line.
                    i = 0
                    Dim theTable As EddTable = edt
                    Dim s As String = EarthSoft.Common.Utilities.String.NextValue(strLine, i, separator, delimiter).ToString
                    ' The first field picks the target table: "sample" in any letter case goes to
                    ' Chems_Rads, and anything else goes to edt. The row is sized from that
                    ' table's column count, so surplus fields on the line are never read. The
                    ' first field itself is kept as column 0.
                    If s.ToLowerInvariant = "sample" Then theTable = Chems_Rads
                    Dim colCount As Integer = theTable.EddColumnCount
                    Dim row(colCount - 1) As Object
                    row(0) = s
                    For c = 1 To colCount - 1
                        row(c) = EarthSoft.Common.Utilities.String.NextValue(strLine, i, separator, delimiter)
                        If TypeOf theTable.Columns(c) Is EddColumn Then
                            Dim val As String = row(c).ToString.Trim
                            Dim col As EddColumn = theTable.Columns(c)
                            If col.DefinedType Is GetType(System.DateTime) Then
                                Dim result As String
                                ' An 8-character value is first read as MMddyyyy. For example,
                                ' "03152021" becomes "03/15/2021" and is parsed with the file's
                                ' date and time formats. An empty result means the exact parse
                                ' failed and the fallbacks below are tried.
                                If val.Length = 8 Then
                                    result = EarthSoft.EDP.IO.EddFile.ParseExactDate(String.Format("{0}/{1}/{2}", val.Substring(0, 2), val.Substring(2, 2), val.Substring(4)), col, dateFormat, timeFormat)
                                Else
                                    result = EarthSoft.EDP.IO.EddFile.ParseExactDate(val, col, dateFormat, timeFormat)
                                End If
                                If result.Length > 0 Then
                                    row(c) = result
                                Else
                                    ' This fallback handles yyyyMMdd values. "20210315" becomes
                                    ' "2021/03/15", and "20210315 14:30" becomes "2021/03/15
                                    ' 14:30" for date-and-time columns. Date-only columns store
                                    ' the short date string. If TryParse fails, the raw text stays
                                    ' in the row.
                                    If EarthSoft.EDP.IO.EddFile.Is_YYYYMMDD_Date(val) Then
                                        Dim aDate As Date
                                        If col.DateTimeType = EddColumn.DateTimeTypes.date_only Then
                                            If val.Length = 8 AndAlso Date.TryParse(String.Format("{0}/{1}/{2}", val.Substring(0, 4), val.Substring(4, 2), val.Substring(6)), aDate) Then
                                                row(c) = aDate.ToShortDateString
                                            ElseIf val.Length > 8 AndAlso val.Chars(8) = " " AndAlso Date.TryParse(String.Format("{0}/{1}/{2}", val.Substring(0, 4), val.Substring(4, 2), val.Substring(6, 2)), aDate) Then
                                                row(c) = aDate.ToShortDateString
                                            End If
                                        ElseIf col.DateTimeType = EddColumn.DateTimeTypes.date_and_time Then
                                            If val.Length = 8 AndAlso Date.TryParse(String.Format("{0}/{1}/{2}", val.Substring(0, 4), val.Substring(4, 2), val.Substring(6)), aDate) Then
                                                row(c) = aDate.ToString
                                            ElseIf val.Length > 8 AndAlso val.Chars(8) = " " AndAlso Date.TryParse(String.Format("{0}/{1}/{2} {3}", val.Substring(0, 4), val.Substring(4, 2), val.Substring(6, 2), val.Substring(8)), aDate) Then
                                                row(c) = aDate.ToString
                                            End If
                                        End If
                                    ElseIf Not Date.TryParse(val, Nothing) Then  ' regional settings
                                        Dim dateSep = EarthSoft.Common.Resources.CurrentCulture.DateTimeFormat.DateSeparator
                                        Dim timeSep = EarthSoft.Common.Resources.CurrentCulture.DateTimeFormat.TimeSeparator
                                        Select Case col.DateTimeType
                                            Case EddColumn.DateTimeTypes.date_and_time
                                                ' Date-and-time values without a space are left
                                                ' unchanged. Otherwise the date part and the time
                                                ' part are converted and checked separately.
                                                If val.Contains(" ") Then
                                                    Dim dateString = val.Substring(0, val.IndexOf(" "))
                                                    Dim timeString = val.Substring(val.IndexOf(" ") + 1)
                                                    Dim newDateString = EarthSoft.EDP.IO.EddFile.ConvertDate(dateSep, dateString)
                                                    Dim newTimeString = EarthSoft.EDP.IO.EddFile.ConvertTime(timeSep, timeString)
                                                    If newDateString <> dateString Then
                                                        If Date.TryParse(newDateString, Nothing) Then
                                                            row(c) = String.Format("{0} {1}", newDateString, row(c).ToString.Trim.Substring(val.IndexOf(" ") + 1))
                                                        End If
                                                    End If
                                                    If newTimeString <> timeString Then
                                                        If Date.TryParse(newTimeString, Nothing) Then
                                                            row(c) = String.Format("{0} {1}", row(c).ToString.Trim.Substring(0, val.IndexOf(" ")), newTimeString)
                                                        End If
                                                    End If
                                                End If
                                            Case EddColumn.DateTimeTypes.time_only
                                                Dim newTimeString = EarthSoft.EDP.IO.EddFile.ConvertTime(timeSep, val)
                                                If newTimeString <> val Then
                                                    If Date.TryParse(newTimeString, Nothing) Then
                                                        row(c) = newTimeString
                                                    End If
                                                End If
                                            Case EddColumn.DateTimeTypes.date_only
                                                Dim newDateString = EarthSoft.EDP.IO.EddFile.ConvertDate(dateSep, val)
                                                If newDateString <> val Then
                                                    If Date.TryParse(newDateString, Nothing) Then
                                                        row(c) = newDateString
                                                    End If
                                                End If
                                        End Select
                                    End If
                                End If
                            End If
                        End If
                        ' An empty (DBNull) field takes the column's default value whenever that
                        ' default is not itself DBNull.
                        If row(c) Is DBNull.Value AndAlso Not theTable.Columns(c).DefaultValue Is DBNull.Value Then
                            row(c) = theTable.Columns(c).DefaultValue
                        End If
                    Next c
                    theTable.Rows.Add(row)
                End If 'if length>0
            End While
            streamReader.Close()
        Catch ex As EarthSoft.EDP.CancelLoadException
            CA_SDWIS_Lab_Analytical_Data_Handler._Log.Debug(ex.Message, ex)
        Catch ex As Exception
            CA_SDWIS_Lab_Analytical_Data_Handler._Log.Debug(ex.Message, ex)
            ' On an unexpected error the message is added as a row to edt, and that row also makes
            ' the final row-count test succeed.
            edt.Rows.Add(ex.Message)
        Finally
            ' Chems_Rads is finalized on every path, including after cancellation.
            Chems_Rads.FinalizeLoad()
        End Try

        Return edt.Rows.Count > 0

    End Function

    ''' <summary>
    ''' The file is opened read-only with read sharing. The Finally block closes it even if LoadZip
    ''' throws.
    ''' </summary>
    Public Overloads Function LoadZip(filename As String, ByVal efd As EddFormatDefinition) As Boolean
        Dim stream As System.IO.Stream = Nothing

        Try
            stream = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.Read)
            Return LoadZip(stream, efd)
        Finally
            If Not stream Is Nothing Then
                stream.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' LoadMode is forced to Import_Data while the package loads. It is restored on every path,
    ''' and a file table opened for loading is finalized on every path.
    ''' </summary>
    Public Overloads Function LoadZip(fileStream As System.IO.Stream, ByVal efd As EddFormatDefinition) As Boolean
        ' Entries are grouped before anything loads. Text files matched to tables load first, then
        ' workbook, Access and XML files, and then attachment files are handed to the file tables
        ' and copied into content columns.
        Dim zFile As ZipFile = Nothing
        Dim ze As ZipEntry
        Dim edt As EddTable
        Dim sr As StreamReader
        Dim loadMode As EddFormatDefinition.EddLoadModes = Nothing
        Dim separator, delimiter As Char
        ' The file tables are captured before loading begins. These are the tables that later
        ' receive attachment files and byte content.
        Dim originalTables As List(Of EddTable) = efd.GetFileTables
        loadMode = efd.LoadMode
        efd.LoadMode = EarthSoft.EDP.EddFormatDefinition.EddLoadModes.Import_Data
        Dim success As Boolean = True
        Dim remainingFiles As New List(Of ZipEntry)
        Dim dataFiles As New List(Of ZipEntry)
        Dim nonDataFiles As New List(Of ZipEntry)
        Dim loadingTables As New List(Of EddTable)
        Try
            zFile = New ZipFile(fileStream)
            'look for data files
            For Each ze In zFile

                ' Zero-size entries are skipped entirely, so empty files are never loaded or
                ' attached.
                If ze.Size > 0 Then
                    Select Case System.IO.Path.GetExtension(ze.Name).ToLower
                        Case ".xls", ".xlsx", ".mdb", ".accdb", ".xml"
                            dataFiles.Add(ze)
                        Case Else
                            remainingFiles.Add(ze)
                    End Select
                End If

            Next ze

            'look for files with embedded data separators in their definitions
            For Each edt In efd.Tables
                ' The loop runs backwards so that RemoveAt does not shift entries that have not
                ' been visited yet. An entry matches when its lowercased name contains the table
                ' name followed by a dot, so table "chems" matches "lab_chems.txt". Once matched,
                ' an entry is removed, so a table earlier in efd.Tables claims it first.
                For i As Integer = remainingFiles.Count - 1 To 0 Step -1
                    If remainingFiles(i).Name.ToLower.IndexOf(edt.TableName.ToLower & ".") >= 0 Then
                        ' An entry for a hidden table is discarded without loading and is not
                        ' treated as an attachment.
                        If Not edt.Visible Then
                            remainingFiles.RemoveAt(i)
                            Continue For
                        End If
                        Dim TextEncoding As System.Text.Encoding = Nothing
                        ' The first reader only detects the separator, delimiter and encoding. A
                        ' fresh entry stream is opened for the real load because the detection
                        ' pass consumes the first one.
                        Using typeReader As New StreamReader(zFile.GetInputStream(remainingFiles(i)), System.Text.Encoding.Default)
                            EarthSoft.EDP.IO.TextFile.GetFileType(typeReader, separator, delimiter, TextEncoding)
                        End Using
                        sr = New StreamReader(zFile.GetInputStream(remainingFiles(i)), TextEncoding)
                        ' The non-short-circuit And still runs every later load after a failure.
                        ' success ends True only if every load succeeds.
                        success = success And EarthSoft.EDP.IO.TextFile.LoadFile(sr, edt, separator, delimiter)
                        edt.Filename = remainingFiles(i).Name
                        edt.FileExtension = System.IO.Path.GetExtension(remainingFiles(i).Name)
                        edt.FileSeparator = separator
                        edt.FileDelimiter = delimiter
                        remainingFiles.RemoveAt(i)
                    End If
                Next 'file
            Next

            'load any data files
            For Each ze In dataFiles
                Select Case System.IO.Path.GetExtension(ze.Name.ToLower)
                    Case ".xls", ".xlsx"
                        'first check if there is record to reference this file from edt
                        Dim foundRows As DataRow() = Nothing
                        ' When the format has a file section, a workbook named in some file
                        ' table's filename column is an attachment, not data. Quotes are doubled
                        ' for the Select filter, so "O'Neil.xlsx" is matched as 'O''Neil.xlsx'.
                        If efd.FileSectionName.Length > 0 Then
                            For Each edt In originalTables
                                Dim fileNameColumn As String = String.Empty
                                If edt.FileNameColumn.Length > 0 Then
                                    fileNameColumn = edt.FileNameColumn
                                ElseIf edt.Columns.Contains("file_name") Then
                                    fileNameColumn = "file_name"
                                End If
                                foundRows = edt.Select(String.Format("{0} = '{1}'", fileNameColumn, ze.Name.Replace("'", "''")))
                                If foundRows.Length > 0 Then Exit For
                            Next edt
                        End If

                        ' An unreferenced workbook loads as data from its extracted copy. A name
                        ' containing ".sdwis." goes to the abbreviated-sample loader, as in Open.
                        If foundRows Is Nothing OrElse foundRows.Length = 0 Then
                            If ze.Name.ToLower.Contains(".sdwis.") Then
                                success = success And LoadAbbreviatedSamples(EarthSoft.EDP.IO.ZipFile.Unzip(zFile, ze), efd)
                            Else
                                success = success And EarthSoft.EDP.IO.ExcelFile.LoadWorkbook(EarthSoft.EDP.IO.ZipFile.Unzip(zFile, ze), efd)
                            End If
                        Else
                            nonDataFiles.Add(ze)
                        End If
                    Case ".mdb", ".accdb"
                        success = success And EarthSoft.EDP.IO.MdbFile.LoadDatabase(EarthSoft.EDP.IO.ZipFile.Unzip(zFile, ze), efd)
                    Case ".xml"
                        success = success And EarthSoft.EDP.IO.XmlFile.LoadFile(EarthSoft.EDP.IO.ZipFile.Unzip(zFile, ze), efd)
                End Select
            Next ze

            'user files
            For Each ze In remainingFiles
                ' Entries ending in ".usr" and entries that are not files never become
                ' attachments.
                If Not ze.Name.ToLower.EndsWith(".usr") AndAlso ze.IsFile Then
                    nonDataFiles.Add(ze)
                End If
            Next

            ' Every original table is started for loading and tracked in loadingTables, so that
            ' the Finally block can finalize any table left open if an attachment step throws.
            If originalTables.Count > 0 Then
                For Each edt In originalTables
                    edt.InitializeLoad()
                    loadingTables.Add(edt)
                Next 'edt

                For Each ze In nonDataFiles
                    EarthSoft.EDP.IO.ZipFile.ProcessNonDataFile(originalTables, ze, EarthSoft.EDP.IO.ZipFile.Unzip(zFile, ze))
                Next 'file

                'Double-check for FileContenColumn and FileNameColumn
                For Each edt In originalTables
                    ' A row whose content column is empty but whose filename is set gets the bytes
                    ' of every zip entry with that name, compared without regard to case.
                    If edt.FileContentColumn.Length > 0 AndAlso edt.FileNameColumn.Length > 0 Then
                        For Each dr As DataRow In edt.Rows
                            If dr.IsNull(edt.FileContentColumn) AndAlso Not dr.IsNull(edt.FileNameColumn) Then
                                For Each ze In zFile
                                    If String.Compare(dr(edt.FileNameColumn).ToString, ze.Name, True) = 0 Then
                                        EarthSoft.EDP.IO.ZipFile.UploadFile(dr, edt.FileContentColumn, ze, zFile)
                                    End If
                                Next ze
                            End If
                        Next dr
                    Else
                        Dim FileNameColumn As String = "file_name"
                        Dim FileContentColumn As String = "content"
                        ' Tables without both configured columns fall back to the fixed names
                        ' file_name and content, but only when content is defined as a byte array.
                        If FileNameColumn.Length > 0 AndAlso FileContentColumn.Length > 0 AndAlso TypeOf edt.Columns(FileContentColumn) Is EddColumn AndAlso CType(edt.Columns(FileContentColumn), EddColumn).DefinedType.ToString = "System.Byte[]" Then
                            For Each dr As DataRow In edt.Rows
                                If dr.IsNull(FileContentColumn) AndAlso Not dr.IsNull(FileNameColumn) Then
                                    For Each ze In zFile
                                        If String.Compare(dr(FileNameColumn).ToString, ze.Name, True) = 0 Then
                                            EarthSoft.EDP.IO.ZipFile.UploadFile(dr, FileContentColumn, ze, zFile)
                                        End If
                                    Next ze
                                End If
                            Next dr
                        End If 'appropriate columns exist in table
                    End If 'already file content loaded

                    ' The table is removed after finalizing so the Finally block does not finalize
                    ' it a second time.
                    edt.FinalizeLoad()
                    loadingTables.Remove(edt)
                Next
            End If 'original tables
            Return success
        Catch ex As EarthSoft.EDP.CancelLoadException
            CA_SDWIS_Lab_Analytical_Data_Handler._Log.Debug(ex.Message, ex)
        Catch ex As Exception
            CA_SDWIS_Lab_Analytical_Data_Handler._Log.Debug(ex.Message, ex)
            Throw ex
        Finally
            ' The caller's LoadMode is restored, any tables still loading are finalized, and the
            ' zip is closed on every path.
            efd.LoadMode = loadMode
            For Each edt In loadingTables
                edt.FinalizeLoad()
            Next
            If zFile IsNot Nothing Then zFile.Close()
        End Try

    End Function

End Class
