' Stand-in for the host program's format definition (EarthSoft.EDP), not the host's own code:
' a DataSet of EddTables and EddColumns read from a DataSet XSD whose msprop: properties give
' each column's Format and DefinedType and each table's file columns; then the host's "line"
' column on every table.
Imports System.Xml

Namespace EarthSoft.EDP

    Partial Public Class EddFormatDefinition
        Inherits DataSet

        Public Enum EddLoadModes
            Check_Data
            Import_Data
        End Enum

        Public Property Filename As String
        Public Property package As New EddPackage
        Public Property CustomHandler As EddCustomHandler
        Public Property LoadMode As EddLoadModes = EddLoadModes.Check_Data
        Public ReadOnly Property Schema As New EddSchema

        Public Sub New(ByVal filename As String)
            Me.Filename = filename
            Dim format As New DataSet
            format.ReadXmlSchema(filename)
            Schema.Id = format.DataSetName
            DataSetName = format.DataSetName
            For Each source As DataTable In format.Tables
                Dim table As New EddTable(source.TableName)
                table.FileNameColumn = Convert.ToString(source.ExtendedProperties("FileNameColumn"))
                table.FileContentColumn = Convert.ToString(source.ExtendedProperties("FileContentColumn"))
                For Each sourceColumn As DataColumn In source.Columns
                    Dim column As New EddColumn(sourceColumn.ColumnName)
                    column.Format = Convert.ToString(sourceColumn.ExtendedProperties("Format"))
                    If sourceColumn.ExtendedProperties.ContainsKey("DefinedType") Then
                        column.DefinedType = Type.GetType(CStr(sourceColumn.ExtendedProperties("DefinedType")))
                    End If
                    If column.DefinedType Is GetType(DateTime) Then
                        Dim hasDate = column.Format.IndexOfAny({"d"c, "M"c, "y"c}) >= 0
                        Dim hasTime = column.Format.IndexOfAny({"H"c, "h"c, "m"c}) >= 0
                        column.DateTimeType = If(hasDate AndAlso hasTime, EddColumn.DateTimeTypes.date_and_time, If(hasDate, EddColumn.DateTimeTypes.date_only, EddColumn.DateTimeTypes.time_only))
                    End If
                    table.Columns.Add(column)
                Next
                Dim line = table.Columns.Add("line", GetType(Integer))
                line.AutoIncrement = True
                line.AutoIncrementSeed = 1
                Tables.Add(table)
            Next
        End Sub

        Public ReadOnly Property FileSectionName As String
            Get
                Dim fileTables = GetFileTables()
                Return If(fileTables.Count > 0, fileTables(0).TableName, String.Empty)
            End Get
        End Property

        Public Function IsCommentRow(ByVal row As DataRow) As Boolean
            Return CType(row.Table, EddTable).IsCommentRow(row)
        End Function

        Public Function GetTable(ByVal name As String) As EddTable
            If String.IsNullOrEmpty(name) Then Return CType(Tables(0), EddTable)
            Return CType(Tables(name), EddTable)
        End Function

        ''' <summary>The tables that hold the contents of files (a file content column).</summary>
        Public Function GetFileTables() As List(Of EddTable)
            Return Tables.OfType(Of EddTable).Where(Function(t) t.FileContentColumn.Length > 0).ToList
        End Function
    End Class

    Public Class EddSchema
        Public Property Id As String
    End Class

    ''' <summary>The reference values file: a DataSet read from XML, and the database behind it.</summary>
    Public Class EddPackage
        Inherits DataSet

        Public Property Connection As EarthSoft.Common.Data.Connection
    End Class

End Namespace
