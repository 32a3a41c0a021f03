' Validates rows of the Chems_Rads lab-result table as cells change and after a bulk load. A
' column-change handler sends each edited column to the numbered ERR checks that read it. Every
' check shown recomputes its condition from the row's current values and then adds or removes one
' error on the affected cells through AddError and RemoveError, so running a check again only
' refreshes its state. Before a load, two extra ColumnChanged handlers are detached. After the
' load, dates are normalised, chlorine residuals are shared between rows of the same lab sample,
' numeric cells get ERR59, ERR58 runs once, and the two handlers are attached again.
Imports EarthSoft.EDP
Imports log4net
Imports EarthSoft.Common

Partial Public Class CA_SDWIS_Lab_Analytical_Data_Handler : Inherits EddCustomHandler

    Private _cachedSampleId As Integer

    ''' <summary>
    ''' Runs two independent passes for the changed column: a general ERR23 pass for almost every
    ''' column, then the column-specific checks. A check that compares several columns is listed
    ''' under each column it reads, so editing any one of them refreshes the error.
    ''' </summary>
    Private Sub Chems_Rads_ColumnChanged(sender As Object, e As System.Data.DataColumnChangeEventArgs)
        'columns with a handler of their own
        Select Case e.Column.ColumnName.ToLowerInvariant
            Case "analyte_name"
            Case "collection_address" 'determined in specific calls within CollectionAddress procedure
            Case "collector_name"
            Case "sample_comments"
            Case "analysis_comments"
            Case "lab_sample_id"
            ' Every column except the six named above goes to ERR23 with its own name. The empty
            ' cases only exclude those columns, and lab_sample_id and collection_address still
            ' reach their own checks in the second Select.
            Case Else
                ERR23(e, e.Column.ColumnName)
        End Select

        ' Column names are lower-cased before matching, so the edited column matches here however
        ' it is cased in the table.
        Select Case e.Column.ColumnName.ToLowerInvariant
            ' The date and time halves of the same timestamp run the same checks, because ERR09
            ' and ERR15 receive both column names and ERR07 reads both halves of each pair.
            Case "analysis_complete_date"
                ERR07(e)
                ERR09(e, "Analysis_Complete_Date", "Analysis_Complete_Time")
                ERR15(e, "Analysis_Complete_Date", "Analysis_Complete_Time")
                ERR32(e)
                ERR35(e)
            Case "analysis_complete_time"
                ERR07(e)
                ERR09(e, "Analysis_Complete_Date", "Analysis_Complete_Time")
                ERR15(e, "Analysis_Complete_Date", "Analysis_Complete_Time")
                ERR32(e)
                ERR35(e)
            Case "analysis_method_code"
                ERR12(e)
                ERR13(e)
                ERR14(e)
                ERR17(e)
                ERR21(e)
                ERR22(e)
                ERR32(e)
            Case "analysis_start_date"
                ERR07(e)
                ERR09(e, "Analysis_Start_Date", "Analysis_Start_Time")
                ERR15(e, "Analysis_Start_Date", "Analysis_Start_Time")
                ERR19(e, "Analysis_Start_Date", "Analysis_Start_Time")
                ERR32(e)
                ERR35(e)
            Case "analysis_start_time"
                ERR07(e)
                ERR09(e, "Analysis_Start_Date", "Analysis_Start_Time")
                ERR15(e, "Analysis_Start_Date", "Analysis_Start_Time")
                ERR19(e, "Analysis_Start_Date", "Analysis_Start_Time")
                ERR32(e)
                ERR35(e)
            Case "analyte_code"
                ERR12(e)
                ERR13(e)
                ERR14(e)
                ERR16(e)
                ERR17(e)
                ERR18(e)
                ERR21(e)
                ERR22(e)
                ERR32(e)
                ERR43(e)
                ERR44(e)
                ERR46(e)
                ' ERR72 is called after PopulateAnalyteName, so it sees the row as that call left
                ' it.
                PopulateAnalyteName(e)
                ERR72(e)
            Case "collection_address"
                ERR02(e)
            Case "collection_date"
                ERR06(e)
                ERR09(e, "Collection_Date", "Collection_Time")
                ' A collection change re-runs ERR15 for both analysis column pairs, so those
                ' results are refreshed whenever the collection timestamp moves.
                ERR15(e, "Analysis_Start_Date", "Analysis_Start_Time")
                ERR15(e, "Analysis_Complete_Date", "Analysis_Complete_Time")
                ERR26(e)
                ERR27(e)
                ERR28(e)
            Case "collection_time"
                ERR06(e)
                ERR09(e, "Collection_Date", "Collection_Time")
                ERR15(e, "Analysis_Start_Date", "Analysis_Start_Time")
                ERR15(e, "Analysis_Complete_Date", "Analysis_Complete_Time")
            Case "composite_parent_sample_id"
                ERR24(e)
                ERR25(e)
                ERR30(e)
                ERR31(e)
                ERR32(e)
                ERR33(e)
                ERR34(e)
            Case "composite_parent_yn"
                ERR24(e)
                ERR25(e)
                ERR26(e)
                ERR27(e)
                ERR30(e)
                ERR32(e)
                ERR33(e)
                ERR34(e)
                ERR08(e)
                ERR18(e)
            Case "composite_sample_date"
                ERR05(e)
                ERR24(e)
                ERR27(e)
                ERR28(e)
                ERR31(e)
                ERR34(e)
            Case "composite_yn"
                ERR24(e)
                ERR28(e)
                ERR29(e)
                ERR34(e)
                ERR08(e)
                ERR18(e)
            Case "lab_elap_certid"
                ERR19(e, "Analysis_Start_Date", "Analysis_Start_Time")
                ERR39(e)
                ERR42(e)
                ERR59(e)
            Case "lab_receipt_date"
                ERR05(e)
                ERR06(e)
                ERR26(e)
                ERR35(e)
            Case "lab_sample_id"
                ERR25(e)
                ERR40(e)
            Case "less_than_indicator"
                ERR08(e)
                ERR36(e)
                ERR37(e)
                ERR38(e)
                ERR46(e)
            Case "original_collection_date"
                ' Each original_* column checks only itself here. The sample_type case below
                ' rechecks all three, because ERR03 also reads Sample_Type.
                ERR03(e, e.Column.ColumnName)
                ERR05(e)
            Case "original_lab_elap_certid"
                ERR03(e, e.Column.ColumnName)
            Case "original_lab_sample_id"
                ERR03(e, e.Column.ColumnName)
            Case "ps_code"
                ERR02(e)
                ERR20(e)
                ERR29(e)
                ERR30(e)
                ERR40(e)
                ERR44(e)
                ERR45(e)
                ERR72(e)
            Case "radiological_count_error"
                ERR13(e)
                ERR14(e)
                ERR59(e)
            Case "reporting_level"
                ERR01(e)
                ERR10(e)
                ERR12(e)
                ERR18(e)
                ERR21(e)
                ERR22(e)
                ERR41(e)
                ERR46(e)
                ERR59(e)
            Case "reporting_level_units"
                ERR10(e)
                ERR18(e)
                ERR21(e)
                ERR22(e)
                ERR43(e)
            Case "result"
                ERR01(e)
                ERR08(e)
                ERR11(e)
                ERR36(e)
                ERR37(e)
                ERR38(e)
                ERR41(e)
                ERR59(e)
                ERR60(e)
            Case "result_units"
                ERR08(e)
                ERR11(e)
                ERR16(e)
                ERR36(e)
                ERR37(e)
                ERR38(e)
            Case "sample_type"
                ERR03(e, "original_collection_date")
                ERR03(e, "original_lab_sample_id")
                ERR03(e, "Original_Lab_ELAP_CertID")
                ERR33(e)
            Case "sample_water_temperature"
                ERR04(e)
            Case "temperature_units_of_measure"
                ERR04(e)
            Case "free_chlorine_residual"
                ERR59(e)
            Case "total_chlorine_residual"
                ERR59(e)
        End Select
    End Sub

    ''' <summary>
    ''' Any change to one of the listed columns makes the same argument-less ERR58 call, whichever
    ''' row changed, and other columns do nothing. Visual Basic cases do not fall through, so each
    ''' branch ends after its call either way.
    ''' </summary>
    Public Sub myNewMethodCallsErr58(sender As Object, e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLowerInvariant
            Case "lab_sample_id"
                ERR58() : Exit Select
            Case "composite_yn"
                ERR58() : Exit Select
            Case "state_sample_id"
                ERR58() : Exit Select
            Case "ps_code"
                ERR58() : Exit Select
            Case "collection_address"
                ERR58() : Exit Select
            Case "collection_date"
                ERR58() : Exit Select
            Case "collection_time"
                ERR58() : Exit Select
            Case "sample_type"
                ERR58() : Exit Select
            Case "lab_receipt_date"
                ERR58() : Exit Select
            Case "collector_name"
                ERR58() : Exit Select
            Case "sample_volume"
                ERR58() : Exit Select
            Case "original_lab_sample_id"
                ERR58() : Exit Select
            Case "original_collection_date"
                ERR58() : Exit Select
            Case "composite_parent_yn"
                ERR58() : Exit Select
            Case "composite_parent_sample_id"
                ERR58() : Exit Select
            Case "composite_sample_date"
                ERR58() : Exit Select
            Case "free_chlorine_residual"
                ERR58() : Exit Select
            Case "total_chlorine_residual"
                ERR58() : Exit Select
            Case "sample_comments"
                ERR58() : Exit Select
        End Select
    End Sub

    ''' <summary>
    ''' Runs ERR40 only when Lab_Sample_ID or PS_Code changes, the same two columns for which
    ''' Chems_Rads_ColumnChanged also calls ERR40.
    ''' </summary>
    Private Sub myNewMethodCallsErr40(sender As Object, e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLowerInvariant
            Case "lab_sample_id", "ps_code"
                ERR40(e)
        End Select
    End Sub

    ''' <summary>
    ''' Detaching the ERR58 and ERR40 handlers keeps a bulk load from rerunning them on every cell.
    ''' AfterDataLoad runs ERR58 once and then reattaches both.
    ''' </summary>
    Private Sub Chem_Rads_BeforeDataLoad(table As EddTable)
        'remove any event handlers
        RemoveHandler Chems_Rads.ColumnChanged, AddressOf myNewMethodCallsErr58
        ' RemoveHandler for a handler that is not attached has no effect, so this does not fail
        ' before the first load has attached anything.
        RemoveHandler Chems_Rads.ColumnChanged, AddressOf myNewMethodCallsErr40
    End Sub

    ''' <summary>
    ''' Order matters here: every value is rewritten first, ERR58 runs once after all the writes,
    ''' and only then are the per-cell handlers attached, so none of the writes below trigger them.
    ''' </summary>
    Private Sub Chem_Rads_AfterDataLoad(table As EddTable)
        'force a format check on specific dates, in case the user is holding down a key and entering the data too fast
        Dim dte As Date
        Dim strDate As String

        'correct free and total chlorine residuals that are split on different rows of the same sample.
        Dim fcrRows As DataRow()
        ' dic maps each upper-cased Lab_Sample_ID to the first non-comment row that has a free or
        ' total chlorine residual. Later rows with values for the same ID are not stored.
        Dim dic As New Dictionary(Of String, DataRow)
        Dim s As String
        Dim r As DataRow
        Dim fcr As DataRow
        For Each r In table.Rows
            ' convertDate adds slashes to eight-character values. The result is written back only
            ' when it is ten characters long and Date.TryParse accepts it under the current
            ' culture, so empty cells (DBNull gives an empty string) and unparsable text stay as
            ' they were. An already slashed ten-character value is assigned back unchanged, which
            ' still raises ColumnChanged for that cell.
            strDate = convertDate(r("Collection_Date").ToString)
            If strDate.Length = 10 Then
                If Date.TryParse(strDate, dte) Then r("Collection_Date") = strDate
            End If
            strDate = convertDate(r("Lab_Receipt_Date").ToString)
            If strDate.Length = 10 Then
                If Date.TryParse(strDate, dte) Then r("Lab_Receipt_Date") = strDate
            End If
            strDate = convertDate(r("Analysis_Start_Date").ToString)
            If strDate.Length = 10 Then
                If Date.TryParse(strDate, dte) Then r("Analysis_Start_Date") = strDate
            End If
            strDate = convertDate(r("Analysis_Complete_Date").ToString)
            If strDate.Length = 10 Then
                If Date.TryParse(strDate, dte) Then r("Analysis_Complete_Date") = strDate
            End If
            strDate = convertDate(r("Composite_Sample_Date").ToString)
            If strDate.Length = 10 Then
                If Date.TryParse(strDate, dte) Then r("Composite_Sample_Date") = strDate
            End If
            ' Comment rows and rows without a Lab_Sample_ID take no part in sharing residuals.
            If Not _eddFormatDefinition.IsCommentRow(r) AndAlso Not r.IsNull("Lab_Sample_ID") Then
                s = r("Lab_Sample_ID").ToString.ToUpperInvariant
                If Not (r.IsNull("Free_Chlorine_Residual") AndAlso r.IsNull("Total_Chlorine_Residual")) Then
                    'FCR or TCR column has a value in this row add it to the dictionary if not present
                    If Not dic.ContainsKey(s) Then dic.Add(s, r)
                Else
                    ' A row with neither residual copies both from the stored row when that row
                    ' came earlier in the table. Rows that come before their donor are left to the
                    ' second pass below.
                    If dic.ContainsKey(s) Then
                        fcr = dic(s)
                        If r.IsNull("Free_Chlorine_Residual") Then
                            r("Free_Chlorine_Residual") = fcr("Free_Chlorine_Residual")
                        End If
                        If r.IsNull("Total_Chlorine_Residual") Then
                            r("Total_Chlorine_Residual") = fcr("Total_Chlorine_Residual")
                        End If
                    End If
                End If
            End If

            ' Every cell whose value reads as a number is checked for commas.
            For Each c As DataColumn In r.Table.Columns
                If IsNumeric(r(c)) Then
                    ' The event args are built from the row's current value, so ERR59 evaluates
                    ' the cell without the cell being edited.
                    ERR59(New System.Data.DataColumnChangeEventArgs(r, c, r(c)))
                End If
            Next

        Next

        ' The second pass takes every row missing either residual, including the donors themselves
        ' and rows that come before their donor. Example: for sample X, row A has only free
        ' chlorine and row B has only total chlorine. A is stored first, so B gets A's free value,
        ' while A's missing total is copied from A itself and stays null. IDs are upper-cased as
        ' in the first pass, so case differences still match.
        fcrRows = table.Select("Free_Chlorine_Residual Is null Or Total_Chlorine_Residual Is null ")
        For Each fcrRow As DataRow In fcrRows
            If Not IsDBNull(fcrRow("Lab_Sample_ID")) Then
                s = CStr(fcrRow("Lab_Sample_ID")).ToUpperInvariant
                If dic.ContainsKey(s) Then
                    fcr = dic(s)
                    If fcrRow.IsNull("Free_Chlorine_Residual") Then
                        fcrRow("Free_Chlorine_Residual") = fcr("Free_Chlorine_Residual")
                    End If
                    If fcrRow.IsNull("Total_Chlorine_Residual") Then
                        fcrRow("Total_Chlorine_Residual") = fcr("Total_Chlorine_Residual")
                    End If
                End If
            End If

        Next


        'force a check of error 58
        ERR58()

        'add the handlers back to the tables
        AddHandler Chems_Rads.ColumnChanged, AddressOf myNewMethodCallsErr58
        AddHandler Chems_Rads.ColumnChanged, AddressOf myNewMethodCallsErr40
    End Sub

    ''' <summary>
    ''' Turns an eight-character value into the ten-character slashed form by inserting at index 4
    ''' and then at index 2: ABCDEFGH becomes ABCD/EFGH, then AB/CD/EFGH. Any other length,
    ''' including the empty string, is returned unchanged, and the characters are not checked to be
    ''' digits.
    ''' </summary>
    Private Function convertDate(value As String) As String
        If value.Length = 8 Then
            Return value.Insert(4, "/").Insert(2, "/")
        Else
            Return value
        End If

    End Function

    'Standard error checks
    'error 1 checks to see if the result is less than the reporting level.
    Friend Sub ERR01(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        Dim r0 As Double
        Dim r1 As Double
        ' Nothing changes when either value is missing or does not parse as a Double, so any error
        ' set earlier stays. Negative results for analytes in myNegativeAnalytes are also left
        ' alone. Example: Result 0.5 with Reporting_Level 1 flags both cells, while Result 1 with
        ' level 1 clears them.
        If Not (r.IsNull("Result") OrElse r.IsNull("Reporting_Level")) Then
            If Double.TryParse(r("Result").ToString, r0) AndAlso Double.TryParse(r("Reporting_Level").ToString, r1) Then
                If Not (myNegativeAnalytes.Contains(e.Row("analyte_code")) AndAlso r0 < 0) Then
                    If r0 < r1 Then
                        AddError(e.Row, e.Row.Table.Columns("Result"), EddErrors.Err01_RptLevel)
                        AddError(e.Row, e.Row.Table.Columns("Reporting_Level"), EddErrors.Err01_RptLevel)
                    Else
                        RemoveError(e.Row, e.Row.Table.Columns("Result"), EddErrors.Err01_RptLevel)
                        RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EddErrors.Err01_RptLevel)
                    End If
                End If
            End If
        End If
        r = Nothing 'finished with r
    End Sub

    Friend Sub ERR02(ByVal e As DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        ' The error is set only when PS_Code is present, its value after Utilities.String.ToUpper
        ' contains LCR, and Collection_Address is null. Every other combination clears it.
        If Not r.IsNull("PS_Code") AndAlso Utilities.String.ToUpper(r("PS_Code")).Contains("LCR") AndAlso r.IsNull("Collection_Address") Then
            AddError(e.Row, e.Row.Table.Columns("Collection_Address"), EddErrors.Err02_PCOD_ColAddress)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Collection_Address"), EddErrors.Err02_PCOD_ColAddress)
        End If
        r = Nothing
    End Sub
    ''' <summary>
    ''' Flags the given column when Sample_Type is RP in any letter case and that column is null. A
    ''' null Sample_Type becomes an empty string and so clears the error.
    ''' </summary>
    Private Sub ERR03(ByVal e As DataColumnChangeEventArgs, ByVal column As String)
        Dim r As DataRow = e.Row
        If r("Sample_Type").ToString().ToUpperInvariant() = "RP" AndAlso r.IsNull(column) Then 'SMP_TYPE_CD
            AddError(e.Row, e.Row.Table.Columns(column), EddErrors.Err03_RecSampMiss)
        Else
            RemoveError(e.Row, e.Row.Table.Columns(column), EddErrors.Err03_RecSampMiss)
        End If
        r = Nothing
    End Sub
    Private Sub ERR04(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        ' Flags the units column, never the temperature, when a temperature is given without
        ' units.
        If Not r.IsNull("Sample_Water_Temperature") AndAlso r.IsNull("Temperature_Units_of_Measure") Then
            AddError(e.Row, e.Row.Table.Columns("Temperature_Units_of_Measure"), EddErrors.Err04_TempMEAS_UNIT)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Temperature_Units_of_Measure"), EddErrors.Err04_TempMEAS_UNIT)
        End If
        r = Nothing
    End Sub
    ''' <summary>
    ''' Works on whichever column changed and compares only the date part against today's local
    ''' date. A value equal to today passes, and a null or unparsable value clears the error.
    ''' </summary>
    Friend Sub ERR05(ByVal e As DataColumnChangeEventArgs)
        Dim dt As Date
        Dim r As DataRow = e.Row
        If Not r.IsNull(e.Column) AndAlso Date.TryParse(r(e.Column).ToString, dt) Then
            If dt.Date.CompareTo(Date.Now.Date) > 0 Then
                AddError(e.Row, e.Column, EddErrors.Err05_FutureDate)
            Else
                RemoveError(e.Row, e.Column, EddErrors.Err05_FutureDate)
            End If
        Else
            RemoveError(e.Row, e.Column, EddErrors.Err05_FutureDate)
        End If
        r = Nothing
    End Sub
    ''' <summary>
    ''' Receipt and collection are each combined with no time column. The error is kept only when
    ''' both come back as Date values and collection is later than receipt, and it is always placed
    ''' on Lab_Receipt_Date. CompareTo is called late-bound on the Object values.
    ''' </summary>
    Friend Sub ERR06(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        Dim receiptDate As Object = CombineDate(e.Row, "Lab_Receipt_Date", "")
        Dim collectDate As Object = CombineDate(e.Row, "Collection_Date", "")
        If Not receiptDate Is Nothing AndAlso TypeOf receiptDate Is Date AndAlso Not collectDate Is Nothing AndAlso TypeOf collectDate Is Date Then
            If collectDate.CompareTo(receiptDate) > 0 Then
                AddError(e.Row, r.Table.Columns("Lab_Receipt_Date"), EddErrors.Err06_RecvB4CollectT)
            Else
                RemoveError(e.Row, r.Table.Columns("Lab_Receipt_Date"), EddErrors.Err06_RecvB4CollectT)
            End If
        Else
            RemoveError(e.Row, r.Table.Columns("Lab_Receipt_Date"), EddErrors.Err06_RecvB4CollectT)
        End If
        r = Nothing
    End Sub
    ''' <summary>
    ''' Flags both complete columns when the combined start moment is later than the combined
    ''' complete moment. Equal moments pass, and anything that does not combine to a Date on either
    ''' side clears the error.
    ''' </summary>
    Friend Sub ERR07(ByVal e As DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        Dim analDate As Object = CombineDate(e.Row, "Analysis_Start_Date", "Analysis_Start_Time")
        Dim completeDate As Object = CombineDate(e.Row, "Analysis_Complete_Date", "Analysis_Complete_Time")
        If Not analDate Is Nothing AndAlso TypeOf analDate Is Date AndAlso Not completeDate Is Nothing AndAlso TypeOf completeDate Is Date Then
            If analDate.CompareTo(completeDate) > 0 Then
                AddError(e.Row, e.Row.Table.Columns("Analysis_Complete_Date"), EddErrors.Err07_AnalStartB4Complete)
                AddError(e.Row, e.Row.Table.Columns("Analysis_Complete_Time"), EddErrors.Err07_AnalStartB4Complete)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Analysis_Complete_Date"), EddErrors.Err07_AnalStartB4Complete)
                RemoveError(e.Row, e.Row.Table.Columns("Analysis_Complete_Time"), EddErrors.Err07_AnalStartB4Complete)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Analysis_Complete_Date"), EddErrors.Err07_AnalStartB4Complete)
            RemoveError(e.Row, e.Row.Table.Columns("Analysis_Complete_Time"), EddErrors.Err07_AnalStartB4Complete)
        End If
        r = Nothing
    End Sub
End Class
