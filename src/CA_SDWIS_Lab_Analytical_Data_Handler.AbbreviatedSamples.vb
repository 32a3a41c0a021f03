' Reads an Excel workbook's second and third sheets into the Chems_Rads and FileSec EDD tables.
' Each sheet's first row supplies the column names, and blank rows are skipped. Only sheet columns
' whose names match an EddColumn of the target table are copied. In the Chems_Rads sheet, a data
' row with no sample header field inherits those fields from the latest row that had one, so
' abbreviated rows can list only results. Both tables are initialized before rows are added and
' finalized afterward.
#Region " Imports "

Imports System.Collections.Generic
Imports EarthSoft.EDP
Imports EarthSoft.EDP.IO
Imports EarthSoft.Common.Extensions
Imports EarthSoft.Common
Imports EarthSoft.EDP.IO.ExcelFile
Imports log4net
Imports System.Data

#End Region

Partial Public Class CA_SDWIS_Lab_Analytical_Data_Handler
    Inherits EddCustomHandler

#Region "Declarations"

#End Region

#Region "implemented methods"

    ''' <summary>
    ''' Returns True when at least one row reached either table. Returns False when both sheets are
    ''' empty or any step inside the Try throws.
    ''' </summary>
    Public Function LoadAbbreviatedSamples(ByVal xlsFilename As String, ByRef Efd As EarthSoft.EDP.EddFormatDefinition) As Boolean

        ' Tables(1) and Tables(2) are zero-based, so these are the second and third sheets. The
        ' workbook is read once per sheet, and both reads run outside the Try, so an error here
        ' reaches the caller rather than the Catch below.
        Dim ChemsRadsTab As System.Data.DataTable =
            EarthSoft.EDP.IO.ExcelFile.ImportWorkbook(xlsFilename).Tables(1)
        Dim FileSecTab As System.Data.DataTable =
            EarthSoft.EDP.IO.ExcelFile.ImportWorkbook(xlsFilename).Tables(2)
        Try
            ' Returns early only when both sheets are empty; if just one sheet is empty, the other
            ' still loads.
            If (ChemsRadsTab Is Nothing OrElse ChemsRadsTab.Rows.Count = 0) AndAlso
               (FileSecTab Is Nothing OrElse FileSecTab.Rows.Count = 0) Then
                Return False
            End If

            Me.Chems_Rads.InitializeLoad()
            Me.FileSec.InitializeLoad()

            '**********************************************************
            '          CHEMS_RADS
            '**********************************************************
            If ChemsRadsTab IsNot Nothing AndAlso ChemsRadsTab.Rows.Count > 0 Then
            With ChemsRadsTab
                Dim i As Integer
                ' Row 0 holds the real headers, so a cell such as "#lab_sample_id" renames the
                ' column to lab_sample_id. Blank header cells keep their default names and
                ' therefore match no EDD column.
                For i = 0 To .Columns.Count - 1
                    'update the headers to use zero index with 'real' column names 
                    If String.IsNullOrEmpty(.Rows(0)(i).ToString()) Then Continue For
                    .Columns(i).ColumnName = .Rows(0)(i).ToString.Replace("#", "")
                Next

                ' These are the sample header fields shared by every result of one sample; column
                ' names are lowered before being compared with them.
                Dim headers As New List(Of String)
                headers.Add("lab_elap_certid")
                headers.Add("lab_sample_id")
                headers.Add("ps_code")
                headers.Add("collection_address")
                headers.Add("collection_date")
                headers.Add("collection_time")
                headers.Add("sample_type")
                headers.Add("lab_receipt_date")
                headers.Add("collector_name")
                headers.Add("composite_parent_sample_id")
                headers.Add("composite_sample_date")
                headers.Add("sample_comments")

                ' Holds the latest row that supplied a header field; it starts as the header-name
                ' row.
                Dim hdr As DataRow = .Rows(0)

                ' Row 0, the column names, is not data.
                For Each row As DataRow In .Rows
                    If row Is .Rows(0) OrElse IsEmptyrow(row) Then
                        Continue For
                    End If

                    Dim values As Object() =
                        New Object(Me.Chems_Rads.EddColumnCount - 1) {}

                    Dim HasInterestingData As Boolean = False
                    Dim HasAlreadySetSampleHeader As Boolean = False
                    For Each col As DataColumn In Me.Chems_Rads.Columns
                        ' Blank cells are not copied, so they stay Nothing in values and do not
                        ' count as data.
                        If row.Table.Columns.Contains(col.ColumnName) AndAlso Not String.IsNullOrEmpty(row(col.ColumnName).ToString) AndAlso
                            TypeOf col Is EddColumn Then

                            values(col.Ordinal) = row(col.ColumnName)
                            ' The first header field found marks this row as the new source of
                            ' header fields for later abbreviated rows.
                            If headers.Contains(col.ColumnName.ToLower) AndAlso Not HasAlreadySetSampleHeader Then
                                HasAlreadySetSampleHeader = True
                                hdr = row
                            End If
                            HasInterestingData = HasInterestingData OrElse Not String.IsNullOrEmpty(values(col.Ordinal))
                            ' Check field requirements; set to NULL if necessary
                            If values(col.Ordinal) IsNot Nothing AndAlso TypeOf values(col.Ordinal) Is String AndAlso
                    String.IsNullOrEmpty(values(col.Ordinal)) Then
                                values(col.Ordinal) = DBNull.Value
                            End If
                        End If
                    Next
                    ' Example: row 1 gives lab_sample_id A1 plus a result, and row 2 gives only a
                    ' result, so row 2 gets all twelve header fields from row 1. A row with any
                    ' header field of its own inherits none of them, even if others are missing.
                    If HasInterestingData AndAlso Not HasAlreadySetSampleHeader Then
                        For Each item As String In headers
                            ' Both the EDD table and the sheet must have a column for each header
                            ' name; otherwise the lookup throws and the load ends in the Catch.
                            values(Me.Chems_Rads.Columns(item).Ordinal) = hdr(item)
                        Next
                    End If
                    If HasInterestingData Then
                        Me.Chems_Rads.Rows.Add(values)
                    End If
                Next
            End With
            End If


            '**********************************************************
            '          FileSection
            '**********************************************************
            If FileSecTab IsNot Nothing AndAlso FileSecTab.Rows.Count > 0 Then
            With FileSecTab
                Dim i As Integer
                For i = 0 To .Columns.Count - 1
                    'update the headers to use zero index with 'real' column names 
                    If String.IsNullOrEmpty(.Rows(0)(i).ToString()) Then Continue For
                    .Columns(i).ColumnName = .Rows(0)(i).ToString.Replace("#", "")
                Next

                For Each row As DataRow In .Rows
                    If row Is .Rows(0) OrElse IsEmptyrow(row) Then
                        Continue For
                    End If

                    Dim values As Object() =
                        New Object(Me.FileSec.EddColumnCount - 1) {}

                    Dim HasInterestingData As Boolean = False
                    For Each col As DataColumn In Me.FileSec.Columns
                        ' Unlike Chems_Rads, blank cells are copied too, and a row is kept when
                        ' any matched cell has text. DBNull converts to an empty string in this
                        ' check.
                        If FileSecTab.Columns.Contains(col.ColumnName) AndAlso TypeOf col Is EddColumn Then
                            values(col.Ordinal) = row(col.ColumnName)
                            HasInterestingData = HasInterestingData OrElse Not String.IsNullOrEmpty(values(col.Ordinal).ToString)
                            ' Check field requirements; set to NULL if necessary
                            If values(col.Ordinal) IsNot Nothing AndAlso TypeOf values(col.Ordinal) Is String AndAlso
                    String.IsNullOrEmpty(values(col.Ordinal)) Then
                                values(col.Ordinal) = DBNull.Value
                            End If
                        End If
                    Next
                    If HasInterestingData Then
                        Me.FileSec.Rows.Add(values)
                    End If
                Next
            End With
            End If

            ' FinalizeLoad runs only when no exception was thrown, since a throw skips straight to
            ' the Catch.
            Me.Chems_Rads.FinalizeLoad()
            Me.FileSec.FinalizeLoad()
            Return Me.Chems_Rads.Rows.Count > 0 OrElse Me.FileSec.Rows.Count > 0
        Catch ex As Exception
            ' Logs and shows the error, then reports that nothing was loaded.
            _Log.Debug(ex.Message, ex)
            EarthSoft.Common.Message.Show(ex)

            Return False

        End Try
    End Function

    ''' <summary>
    ''' True when every cell of the row is null or blank.
    ''' </summary>
    Private Function IsEmptyrow(ByVal row As DataRow) As Boolean
        ' DBNull cells convert to an empty string, so a row of nulls counts as empty, as does a
        ' row with no cells.
        Return row.ItemArray.All(Function(value) String.IsNullOrWhiteSpace(value.ToString))
    End Function

#End Region

    Protected Structure SDWISTestAlternateKey
        Dim facility_id As Integer
        Dim sample_id As Integer
        Dim analytic_method As String
        Dim analysis_date As DateTime
        Dim fraction As String
        Dim column_number As String
        Dim test_type As String
    End Structure

End Class
