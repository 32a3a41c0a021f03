' Stand-ins for the host program's signing of an EDD (EarthSoft.EDP) and for the state's
' submission server (EarthSoft.enterprise.earthsoft.com), not their own code. A signed EDD is a zip
' of each table that has rows as <table>.txt tab-separated text, a picked file's bytes in place of
' its reference, and a signature.usr entry (user, password hash, checksum of the data); the server
' keeps each session's bytes and stores them, checked against the checksum, in the folder that its
' URL names.
Imports System.Globalization
Imports System.Text
Imports EarthSoft.Common.Utilities
Imports ICSharpCode.SharpZipLib.Zip

Namespace EarthSoft.EDP

    Partial Public Class EddFormatDefinition
        Private Const FileReference As System.String = "edp.file::"

        Public Function SignAndSave(ByVal fileName As System.String, ByVal user As System.String, ByVal passwordHash As System.String, ByVal dateFormat As System.String, ByVal timeFormat As System.String) As Boolean
            Using stream As FileStream = File.Create(fileName)
                Return SignAndSave(stream, user, passwordHash, dateFormat, timeFormat)
            End Using
        End Function

        ''' <summary>Writes the signed zip to the stream, which stays open.</summary>
        Public Function SignAndSave(ByVal stream As Stream, ByVal user As System.String, ByVal passwordHash As System.String, ByVal dateFormat As System.String, ByVal timeFormat As System.String) As Boolean
            Try
                Dim data As New MemoryStream
                Using zip As New ZipOutputStream(stream) With {.IsStreamOwner = False}
                    For Each table As EddTable In Tables.OfType(Of EddTable).Where(Function(t) t.Rows.Count > 0)
                        Dim text = Encoding.UTF8.GetBytes(TableText(table, dateFormat, timeFormat))
                        data.Write(text, 0, text.Length)
                        zip.PutNextEntry(New ZipEntry(table.TableName & ".txt"))
                        zip.Write(text, 0, text.Length)
                    Next
                    Dim signature = Encoding.UTF8.GetBytes(System.String.Format("user={0}{3}password={1}{3}checksum={2}{3}", user, passwordHash, New Checksum(data), vbCrLf))
                    zip.PutNextEntry(New ZipEntry("signature.usr"))
                    zip.Write(signature, 0, signature.Length)
                End Using
                Return True
            Catch ex As Exception
                Global.log4net.LogManager.GetLogger(GetType(EddFormatDefinition)).Error(ex.Message, ex)
                Return False
            End Try
        End Function

        ''' <summary>The table as tab-separated text under a header of its columns; a given date or time format rewrites those cells.</summary>
        Private Shared Function TableText(ByVal table As EddTable, ByVal dateFormat As System.String, ByVal timeFormat As System.String) As System.String
            Dim columns = table.Columns.OfType(Of EddColumn).ToList
            Dim text As New StringBuilder(System.String.Join(vbTab, columns.Select(Function(c) c.ColumnName)) & vbCrLf)
            For Each row As DataRow In table.Rows
                text.Append(System.String.Join(vbTab, columns.Select(Function(c) Quote(CellText(row, c, dateFormat, timeFormat))))).Append(vbCrLf)
            Next
            Return text.ToString
        End Function

        ''' <summary>A cell as the signed EDD holds it: a date or time in the given format, a picked file's reference (Base64 of the UTF-16 text edp.file:: and its path) as the file's bytes.</summary>
        Private Shared Function CellText(ByVal row As DataRow, ByVal column As EddColumn, ByVal dateFormat As System.String, ByVal timeFormat As System.String) As System.String
            If column.ColumnName = CType(row.Table, EddTable).FileContentColumn AndAlso Not row.IsNull(column) Then
                Dim reference As System.String = Encoding.Unicode.GetString(Convert.FromBase64String(row(column).ToString))
                If reference.StartsWith(FileReference) Then Return Convert.ToBase64String(File.ReadAllBytes(reference.Substring(FileReference.Length)))
            End If
            Dim format As System.String = If(column.DateTimeType = EddColumn.DateTimeTypes.time_only, timeFormat, dateFormat)
            Dim value As DateTime
            If column.DefinedType Is GetType(DateTime) AndAlso format.Length > 0 AndAlso DateTime.TryParseExact(row(column).ToString, column.Format, CultureInfo.InvariantCulture, DateTimeStyles.None, value) Then
                Return value.ToString(format, CultureInfo.InvariantCulture)
            End If
            Return row(column).ToString
        End Function

        Private Shared Function Quote(ByVal value As System.String) As System.String
            If value.IndexOfAny({ControlChars.Tab, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return value
            Return """" & value.Replace("""", """""") & """"
        End Function
    End Class

    Partial Public Class EddCustomHandler
        Public Function CreateEDPSubmit(ByVal url As System.String) As EarthSoft.enterprise.earthsoft.com.edpSubmit
            Return New EarthSoft.enterprise.earthsoft.com.edpSubmit(url)
        End Function
    End Class

End Namespace

Namespace EarthSoft.enterprise.earthsoft.com

    Public Class edpSubmit
        Private ReadOnly _folder As System.String
        Private ReadOnly _sessions As New Dictionary(Of System.String, MemoryStream)

        Public Sub New(ByVal url As System.String)
            _folder = New Uri(url).LocalPath
        End Sub

        Public Property Credentials As System.Net.ICredentials

        ''' <summary>A plain stand-in for the server's sign-in: a new session id for any user and password that are not empty.</summary>
        Public Function authenticateUser(ByVal user As System.String, ByVal password As System.String) As System.String
            If System.String.IsNullOrEmpty(user) OrElse System.String.IsNullOrEmpty(password) Then Return System.String.Empty
            Dim sessionId As System.String = Guid.NewGuid.ToString
            _sessions(sessionId) = New MemoryStream
            Return sessionId
        End Function

        Public Sub sendBytes(ByVal sessionId As System.String, ByVal offset As Integer, ByVal count As Integer, ByVal bytes As Byte())
            Session(sessionId).Write(bytes, offset, count)
        End Sub

        ''' <summary>Stores the session's bytes as zipName in the server's folder when they match the checksum.</summary>
        Public Sub sendBytesFinal(ByVal sessionId As System.String, ByVal zipName As System.String, ByVal checksum As System.String)
            Dim received As MemoryStream = Session(sessionId)
            If New Checksum(received).ToString <> checksum Then Throw New InvalidDataException("The EDD received does not match its checksum.")
            Directory.CreateDirectory(_folder)
            File.WriteAllBytes(Path.Combine(_folder, zipName), received.ToArray)
            _sessions.Remove(sessionId)
        End Sub

        Private Function Session(ByVal sessionId As System.String) As MemoryStream
            If Not _sessions.ContainsKey(sessionId) Then Throw New InvalidOperationException("Unknown session.")
            Return _sessions(sessionId)
        End Function
    End Class

End Namespace
