' Stand-in for the host program's delimited-text reader and date helpers (EarthSoft.EDP.IO), not
' the host's own code. The first line names the columns (matched by name, ignoring case; unknown
' names are skipped); every later line that is not empty is a row.
Imports System.Globalization
Imports System.Text
Imports Strings = EarthSoft.Common.Utilities.String

Namespace EarthSoft.EDP.IO

    ''' <summary>
    ''' LoadFile by file name reads the first line once to choose the separator, the quote delimiter
    ''' and the encoding, then reopens the file with that encoding and reads it from the start. The
    ''' reader overload takes the header's trimmed names and splits each non-blank line with
    ''' Strings.NextValue. It pairs the header names with each line's values by position, so extra
    ''' values or extra names are dropped, and passes the pairs to the table's LoadRows. EddFile's
    ''' date helpers stand apart from this path.
    ''' </summary>
    Public Class TextFile

        Public Shared Function LoadFile(ByVal filename As System.String, ByVal table As EddTable) As Boolean
            Dim separator, delimiter As Char
            Dim encoding As Encoding = Nothing
            Using reader As New StreamReader(filename, Encoding.Default)
                GetFileType(reader, separator, delimiter, encoding)
            End Using
            Using reader As New StreamReader(filename, encoding)
                Return LoadFile(reader, table, separator, delimiter)
            End Using
        End Function

        Public Shared Function LoadFile(ByVal filename As System.String, ByVal table As EddTable, ByVal separator As Char, ByVal delimiter As Char) As Boolean
            Using reader As New StreamReader(filename, If(FileHasBOM(filename), Encoding.UTF8, Encoding.Default), True)
                Return LoadFile(reader, table, separator, delimiter)
            End Using
        End Function

        Public Shared Function LoadFile(ByVal reader As StreamReader, ByVal table As EddTable, ByVal separator As Char, ByVal delimiter As Char) As Boolean
            Dim header As System.String = reader.ReadLine
            If header Is Nothing Then Return False
            Dim names As List(Of System.String) = Fields(header, separator, delimiter).Select(Function(name) name.Trim).ToList
            Return table.LoadRows(Lines(reader).Where(Function(line) line.Trim.Length > 0).Select(Function(line) names.Zip(Fields(line, separator, delimiter), Function(name, value) New KeyValuePair(Of System.String, System.String)(name, value))))
        End Function

        Private Shared Iterator Function Lines(ByVal reader As StreamReader) As IEnumerable(Of System.String)
            Dim line As System.String = reader.ReadLine
            While line IsNot Nothing
                Yield line
                line = reader.ReadLine
            End While
        End Function

        Private Shared Function Fields(ByVal line As System.String, ByVal separator As Char, ByVal delimiter As Char) As List(Of System.String)
            Dim values As New List(Of System.String)
            Dim index As Integer = 0
            Do
                values.Add(Strings.NextValue(line, index, separator, delimiter))
            Loop While index < line.Length
            Return values
        End Function

        Public Shared Function FileHasBOM(ByVal filename As System.String) As Boolean
            Dim head(2) As Byte
            Using stream As FileStream = File.OpenRead(filename)
                Dim count As Integer = stream.Read(head, 0, 3)
                Return (count = 3 AndAlso head(0) = &HEF AndAlso head(1) = &HBB AndAlso head(2) = &HBF) OrElse
                    (count >= 2 AndAlso ((head(0) = &HFF AndAlso head(1) = &HFE) OrElse (head(0) = &HFE AndAlso head(1) = &HFF)))
            End Using
        End Function

        ''' <summary>The separator (tab, pipe or comma, whichever the first line holds most), the double-quote delimiter and the encoding.</summary>
        Public Shared Sub GetFileType(ByVal reader As StreamReader, ByRef separator As Char, ByRef delimiter As Char, ByRef encoding As Encoding)
            Dim first As System.String = If(reader.ReadLine, System.String.Empty)
            separator = {ControlChars.Tab, "|"c, ","c}.OrderByDescending(Function(c) first.Count(Function(x) x = c)).First
            delimiter = """"c
            encoding = reader.CurrentEncoding
        End Sub
    End Class

    ''' <summary>Date helpers of the host's EDD reader.</summary>
    Public Class EddFile

        ''' <summary>The value parsed exactly with the given patterns and written with the column's Format; empty when it doesn't parse.</summary>
        Public Shared Function ParseExactDate(ByVal value As System.String, ByVal column As EddColumn, ByVal dateFormat As System.String, ByVal timeFormat As System.String) As System.String
            Dim pattern As System.String = dateFormat & " " & timeFormat
            If column.DateTimeType = EddColumn.DateTimeTypes.date_only Then pattern = dateFormat
            If column.DateTimeType = EddColumn.DateTimeTypes.time_only Then pattern = timeFormat
            Dim parsed As DateTime
            If Not DateTime.TryParseExact(value, pattern, CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) Then Return System.String.Empty
            Return parsed.ToString(If(column.Format.Length > 0, column.Format, pattern), CultureInfo.InvariantCulture)
        End Function

        Public Shared Function Is_YYYYMMDD_Date(ByVal value As System.String) As Boolean
            Dim parsed As DateTime
            Return value.Length >= 8 AndAlso DateTime.TryParseExact(value.Substring(0, 8), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, parsed)
        End Function

        ''' <summary>The date with its separators (/ - .) replaced by the given one.</summary>
        Public Shared Function ConvertDate(ByVal separator As System.String, ByVal value As System.String) As System.String
            Return System.String.Join(separator, value.Split("/"c, "-"c, "."c))
        End Function

        ''' <summary>The time with its separators (: .) replaced by the given one.</summary>
        Public Shared Function ConvertTime(ByVal separator As System.String, ByVal value As System.String) As System.String
            Return System.String.Join(separator, value.Split(":"c, "."c))
        End Function
    End Class

End Namespace
