' Refreshes dependent columns of one grid row after a single cell in that row has been edited.
' Chems_Rads_Refresh reads the key of the edited column, lowercases it, and picks a fixed list of
' sibling columns for that key. It then passes each sibling cell in turn to the AfterCellUpdate
' method of the object passed in as edp, so those cells are processed again against the new value.
' For the Lab_Sample_ID and PS_Code columns it also hands the original event to UpdateRowCells
' once the sibling cells are done. The only shared state is the grid row itself, reached through
' e.Cell.Row.
Imports EarthSoft.Common
Imports EarthSoft.EDP
Imports Infragistics.Win.UltraWinStatusBar

Partial Public Class CA_SDWIS_Lab_Analytical_Data_Handler
    Inherits EddCustomHandler

    ''' <summary>
    ''' The parameters e and edp are typed Object, so Cell, Column, Row and AfterCellUpdate are
    ''' found by late binding at run time; a misspelled member or column name fails only when that
    ''' line runs. The same sender is passed on unchanged to every call so each refreshed cell is
    ''' treated as coming from the same grid.
    ''' </summary>
    Private Sub Chems_Rads_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' Lowercasing with the invariant culture makes the match independent of the key's case and
        ' of the user's locale. For example, a column keyed "Analysis_Complete_Date" becomes
        ' "analysis_complete_date" and matches the first Case below.
        Dim fieldName As String = e.Cell.Column.Key.ToString.ToLowerInvariant
        ' There is no Case Else, so an edit to a column not listed here refreshes nothing. Within
        ' each Case the sibling cells are handed to AfterCellUpdate one at a time, in the order
        ' written.
        Select Case fieldName
            ' A change to the completion date re-checks the other analysis date and time fields
            ' and the collection date and time. It then re-checks method and analyte, in that
            ' order.
            Case "analysis_complete_date"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Complete_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Collection_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Collection_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Method_Code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analyte_Code"))
            ' Mirrors the completion-date case, except that Analysis_Complete_Date is refreshed in
            ' place of the time column that was just edited.
            Case "analysis_complete_time"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Complete_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Collection_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Collection_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Method_Code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analyte_Code"))
            ' A new method code re-checks Radiological_Count_Error, analyte and reporting level,
            ' plus all four analysis date and time cells.
            Case "analysis_method_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Radiological_Count_Error"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analyte_Code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Complete_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Complete_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Reporting_Level"))
            ' Start-date and start-time edits refresh the same set of cells. That set is the
            ' completion fields, the collection fields, method, analyte and the start fields.
            Case "analysis_start_date"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Complete_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Complete_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Collection_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Collection_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Method_Code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analyte_Code"))
            Case "analysis_start_time"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Complete_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Complete_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Collection_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Collection_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Method_Code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analyte_Code"))
            ' The analyte change has the widest fan-out among single-value edits. It covers units,
            ' method, name, reporting level and its units, count error, PS_Code, the analysis
            ' dates and times, and Collection_Date last.
            Case "analyte_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Units"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Method_Code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Complete_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Complete_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analyte_Name"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Reporting_Level"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Radiological_Count_Error"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Reporting_Level_Units"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("PS_Code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Collection_Date"))
            ' A collection date change re-checks the lab receipt date and the analysis dates and
            ' times. It also re-checks Composite_Sample_Date.
            Case "collection_date"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Receipt_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Collection_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Complete_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Complete_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Composite_Sample_Date"))
            ' The collection time change matches the collection date case, with two differences.
            ' Collection_Date is refreshed instead of Collection_Time, and Composite_Sample_Date
            ' is not touched.
            Case "collection_time"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Receipt_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Collection_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Complete_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Complete_Time"))
            ' Changing the parent sample ID re-checks the row's own lab sample ID, PS_Code and
            ' composite date. It then refreshes the analysis fields, method, analyte and
            ' Sample_Type.
            Case "composite_parent_sample_id"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Sample_ID"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("PS_Code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Composite_Sample_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Complete_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Complete_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Method_Code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analyte_Code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Sample_Type"))
            ' The composite-parent flag re-checks the parent sample ID first, then identity,
            ' dates, location, analysis fields and type. It ends with the result, reporting level
            ' and both units columns.
            Case "composite_parent_yn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Composite_Parent_Sample_ID"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Sample_ID"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Collection_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Receipt_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Composite_Sample_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("PS_Code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Complete_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Complete_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Method_Code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analyte_Code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Sample_Type"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Units"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Reporting_Level"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Reporting_Level_Units"))
            ' Only Collection_Date depends on the composite sample date here.
            Case "composite_sample_date"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Collection_Date"))
            ' The composite flag re-checks the parent flag and parent ID before the dates. It then
            ' re-checks PS_Code and the result and reporting-level columns with their units.
            Case "composite_yn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Composite_Parent_YN"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Composite_Parent_Sample_ID"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Composite_Sample_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Collection_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("PS_Code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Units"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Reporting_Level"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Reporting_Level_Units"))
            ' Only the two analysis start fields are re-checked after a certification ID change.
            Case "lab_elap_certid"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Time"))
            ' The receipt date is re-checked against the collection date and all four analysis
            ' date and time cells.
            Case "lab_receipt_date"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Collection_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Complete_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Complete_Time"))
            ' Only two sibling cells are refreshed directly for a lab sample ID change; the rest
            ' of the row is left to UpdateRowCells.
            Case "lab_sample_id"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Composite_Parent_Sample_ID"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Collection_Date"))
                ' UpdateRowCells receives the original event e, so it sees the edited
                ' Lab_Sample_ID cell and not one of the sibling cells just refreshed. It runs
                ' after the two AfterCellUpdate calls, so those cells are already re-processed
                ' when it starts.
                UpdateRowCells(sender, e, edp)
            ' The less-than indicator, result and result units refresh one another. Any of the
            ' three being edited re-checks the others, and this case also re-checks Analyte_Code.
            Case "less_than_indicator"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Units"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analyte_Code"))
            ' A PS_Code change re-checks the collection address, lab sample ID, analyte and
            ' collection date.
            Case "ps_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Collection_Address"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Sample_ID"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analyte_Code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Collection_Date"))
                ' As with Lab_Sample_ID, UpdateRowCells is called last with the original event
                ' arguments for the edited PS_Code cell.
                UpdateRowCells(sender, e, edp)
            ' Reporting_Level and Reporting_Level_Units are linked in both directions. Editing the
            ' level re-checks its units as well as the result and the analyte.
            Case "reporting_level"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Reporting_Level_Units"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analyte_Code"))
            ' Reverse side of the reporting-level link: editing the units re-checks only the
            ' level.
            Case "reporting_level_units"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Reporting_Level"))
            ' Editing the result re-checks the reporting level, the result units and the less-than
            ' indicator.
            Case "result"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Reporting_Level"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Units"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Less_Than_Indicator"))
            ' Editing the units re-checks the result and the less-than indicator but not the
            ' reporting level.
            Case "result_units"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Less_Than_Indicator"))
            ' A sample type change re-checks the three original-sample columns: lab sample ID,
            ' collection date and certification ID.
            Case "sample_type"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Original_Lab_Sample_ID"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Original_Collection_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Original_Lab_ELAP_CertID"))
            ' The water temperature has a single dependent cell, its unit of measure.
            Case "sample_water_temperature"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Temperature_Units_of_Measure"))
        End Select
    End Sub
End Class
