Imports System.Text.RegularExpressions
Imports EarthSoft.Common
Imports EarthSoft.EDP
Imports System.IO

Partial Public Class CA_SDWIS_Lab_Analytical_Data_Handler
    Inherits EddCustomHandler

    ''' <summary>
    ''' Runs on a column change of a Chems Rad row and decides whether Reporting_Level gets Type41,
    ''' Type46 or neither. It compares the level, converted to the DLR unit, with the DLR action
    ''' level that GetParamRow finds for the analyte and method. No check is made unless
    ''' dt_action_level_parameter is loaded, the level parses as a number, the analyte, units and
    ''' method are all present, and the row is not a comment row; in every such case both flags stay
    ''' cleared.
    ''' </summary>
    Friend Sub ERR22(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim row As DataRow = e.Row

        Dim reportingLimit As Decimal
        Dim reportingLevelDecimal As Decimal
        Dim decimalValue As Decimal
        Dim isException As Boolean

        'Check the reporting level against the DLR action level of the analyte
        ' 1. get the reporting level from data
        ' 2. convert it to the unit of the DLR if necessary
        ' 3. compare it with the action level
        'Applies to Chems Rad table
        ' Both flags are cleared first, so each stays only while a branch below sets it again.
        RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EddErrors.Type46)
        RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EddErrors.Type41)
        If dbTables.Tables.Contains("dt_action_level_parameter") AndAlso
           (Not row.IsNull("Reporting_Level")) Then
            ' The parsed level is stored in a Decimal, and all later arithmetic and the
            ' fractional-part test use that value. If parsing fails, the method ends with both
            ' flags cleared.
            If Double.TryParse(row("Reporting_Level"), reportingLevelDecimal) AndAlso
                (Not row.IsNull("Analyte_Code")) AndAlso
                (Not row.IsNull("Reporting_Level_Units")) AndAlso
                (Not row.IsNull("Analysis_Method_Code")) AndAlso
                (Not _eddFormatDefinition.IsCommentRow(e.Row)) Then
                Dim reportedUnit = row("Reporting_Level_Units").ToString
                ' Translates the SDWIS analyte code into the package's cas_rn through
                ' rt_analyte_var. Quotes in the code are doubled so the DataTable filter
                ' expression stays well formed. When no mapping row exists, no comparison is made
                ' and no flag is set.
                Dim analyte As DataRow() = _eddFormatDefinition.package.Tables("rt_analyte_var").Select(
                    $"cas_rn_var = '{row("Analyte_Code").ToString.Replace("'", "''")}' and var_system = 'SDWIS_Analyte_Code'")
                If analyte.Length > 0 Then
                    ' Only the first mapping row is used. GetParamRow returns the DLR parameter
                    ' row for that cas_rn and method; when it returns Nothing, the else branch
                    ' clears both flags.
                    Dim analyte_row As DataRow = GetParamRow(analyte(0)("cas_rn").ToString, row("Analysis_Method_Code").ToString, "DLR")
                    If Not analyte_row Is Nothing Then
                        ' Units are compared as exact strings, so any difference in case or
                        ' spelling counts as a different unit and starts the conversion lookup.
                        If (reportedUnit <> analyte_row("unit").ToString) Then

                            Dim Rt_Unit_Cf() As DataRow = _eddFormatDefinition.package.Tables("rt_unit_conversion_factor").Select($"reported_unit='{reportedUnit.Replace("'", "''")}' and target_unit='{analyte_row("unit").ToString.Replace("'", "''")}'")
                            ' When no factor row exists for the unit pair, the level is compared
                            ' in its reported unit, unconverted.
                            If Rt_Unit_Cf.Length > 0 Then
                                Dim cf As Double = Double.Parse(Rt_Unit_Cf(0)("conversion_factor").ToString)
                                ' Example: a level of 2 with a conversion_factor of 1000 to the
                                ' DLR unit becomes 2000 before the comparison.
                                reportingLevelDecimal = CDec(reportingLevelDecimal * cf)
                            End If
                        End If

                        'get the part after the decimal place
                        decimalValue = reportingLevelDecimal - Math.Truncate(reportingLevelDecimal)
                        ' Analyte 4006 measured by a method in mda95ExceptionList is an exception.
                        ' It skips the radList branches and, when it is above the action level,
                        ' gets Type46 rather than Type41.
                        If (row("Analyte_Code").ToString = "4006") AndAlso (mda95ExceptionList.Contains(row("Analysis_Method_Code"))) Then
                            isException = True
                        Else
                            isException = False
                        End If
                        ' The branches are tried in order. This first one accepts a radList
                        ' analyte whose level exceeds the action level by less than 1 and whose
                        ' fractional part is under 0.5. The fractional part is decimalValue, the
                        ' level minus its truncated whole part. Example: limit 1 and level 1.3
                        ' give a fraction of 0.3 and a difference of 0.3, so both flags are
                        ' cleared. An action_level that does not parse sends every branch to the
                        ' final else.
                        If Double.TryParse(analyte_row("action_level").ToString, reportingLimit) AndAlso
                            (radList.Contains(row("Analyte_Code"))) AndAlso
                             (reportingLevelDecimal > reportingLimit) AndAlso
                             (decimalValue < 0.5) AndAlso
                             (reportingLevelDecimal - reportingLimit < 1) AndAlso
                             Not isException Then
                            RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EddErrors.Type46)
                            RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EddErrors.Type41)
                        ElseIf Double.TryParse(analyte_row("action_level").ToString, reportingLimit) AndAlso
                                (radList.Contains(row("Analyte_Code"))) AndAlso
                                (reportingLevelDecimal > reportingLimit) AndAlso Not isException Then
                            ' Reached by a radList analyte above the limit that failed the
                            ' tolerance test. Examples: limit 1 with level 1.7 (fraction 0.7), or
                            ' limit 1 with level 2.2 (difference 1.2). Type41 is set and Type46
                            ' cleared, so only one of the two stays on the column.
                            AddError(e.Row, e.Row.Table.Columns("Reporting_Level"), EddErrors.Type41)
                            RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EddErrors.Type46)
                        ElseIf Double.TryParse(analyte_row("action_level").ToString, reportingLimit) AndAlso
                            isException AndAlso reportingLevelDecimal > reportingLimit Then
                            ' Exception rows above the limit get Type46 whether or not the analyte
                            ' is in radList.
                            AddError(e.Row, e.Row.Table.Columns("Reporting_Level"), EddErrors.Type46)
                            RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EddErrors.Type41)
                        ElseIf Double.TryParse(analyte_row("action_level").ToString, reportingLimit) AndAlso
                               reportingLevelDecimal > reportingLimit Then
                            ' Any remaining analyte outside radList whose converted level exceeds
                            ' the action level gets Type46.
                            AddError(e.Row, e.Row.Table.Columns("Reporting_Level"), EddErrors.Type46)
                            RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EddErrors.Type41)
                        Else
                            ' A level at or below the action level, or an action_level that is not
                            ' numeric, leaves neither flag.
                            RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EddErrors.Type46)
                            RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EddErrors.Type41)
                        End If
                    Else
                        RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EddErrors.Type46)
                        RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EddErrors.Type41)
                    End If
                End If
            End If
        End If

        ' Clears only the local reference; the row itself stays in its table.
        row = Nothing
    End Sub

    ''' <summary>
    ''' Flags columnName with Type23 when its text contains any character from the fixed list. The
    ''' caller chooses the column, so the same rule serves several columns.
    ''' </summary>
    Friend Sub ERR23(ByVal e As System.Data.DataColumnChangeEventArgs, ByVal columnName As String)
        ' Need to check for invalid character in one of the following fields
        '       Lab_Comments
        '       Composite_Parent_Sample_ID
        '       Lab_Sample_ID
        '       Other_Sample_ID

        Dim x As Integer
        Dim foundInvalidChar As Boolean

        Dim row As DataRow = e.Row

        ' Static, so the list is built once per handler instance and reused on every later call,
        ' not rebuilt on each column change.
        Static charsList As List(Of String) = New List(Of String)(New String() {"μ", "á", "é", "í", "ó", "ú", "!", """", "'", "@", "{", "&", "\", "|", "[", "]", "?", "#", "%", ">", "<"})
        foundInvalidChar = False

        ' Every entry is tested even after a hit, and one match is enough for the flag. The value
        ' is lowercased first, so upper-case accented letters such as Á are caught by their
        ' lower-case entries. Example: "Site#2" matches "#". A DBNull value becomes an empty
        ' string, matches nothing, and the flag is removed.
        For x = 0 To charsList.Count - 1
            If row.Item(columnName).ToString.ToLowerInvariant.Contains(charsList(x)) Then
                foundInvalidChar = True
            End If
        Next x

        If foundInvalidChar = True Then
            AddError(e.Row, e.Row.Table.Columns(columnName), EddErrors.Type23)
        Else
            RemoveError(e.Row, e.Row.Table.Columns(columnName), EddErrors.Type23) 'Invalid Character
        End If

        row = Nothing

    End Sub

    ''' <summary>
    ''' Requires the three composite detail columns when Composite_YN is Y, flagging each empty one
    ''' separately with Type66. ERR34 applies the opposite rule for N.
    ''' </summary>
    Friend Sub ERR24(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' Null Composite_Parent_YN, Composite_Parent_Sample_ID,
        ' or Composite_Sample_Date if Composite_YN = "Y"

        Dim row As DataRow = e.Row

        ' A null Composite_YN leaves any Type66 flags from earlier calls on these columns as they
        ' were.
        If Not row.IsNull("Composite_YN") Then
            ' The comparison goes through ToUpper, so "y" counts as Y. Any other non-null value
            ' clears all three flags.
            If EarthSoft.Common.Utilities.String.ToUpper(row("Composite_YN")) = "Y" Then
                If row.IsNull("Composite_Parent_YN") Then
                    AddError(e.Row, e.Row.Table.Columns("Composite_Parent_YN"), EddErrors.Type66) 'Value Specific
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Composite_Parent_YN"), EddErrors.Type66) 'Value Specific
                End If
                If row.IsNull("Composite_Parent_Sample_ID") Then
                    AddError(e.Row, e.Row.Table.Columns("Composite_Parent_Sample_ID"), EddErrors.Type66) 'Value Specific
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Composite_Parent_Sample_ID"), EddErrors.Type66) 'Value Specific
                End If
                If row.IsNull("Composite_Sample_Date") Then
                    AddError(e.Row, e.Row.Table.Columns("Composite_Sample_Date"), EddErrors.Type66) 'Value Specific
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Composite_Sample_Date"), EddErrors.Type66) 'Value Specific
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Composite_Parent_YN"), EddErrors.Type66) 'Value Specific
                RemoveError(e.Row, e.Row.Table.Columns("Composite_Parent_Sample_ID"), EddErrors.Type66) 'Value Specific
                RemoveError(e.Row, e.Row.Table.Columns("Composite_Sample_Date"), EddErrors.Type66) 'Value Specific
            End If
        End If

        row = Nothing

    End Sub

    Friend Sub ERR25(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' If the Sample_ID of the record and the Composite Sample ID of
        ' the parent record are the same, then the Composite_Parent_YN must be Y.
        ' If the Composite Sample ID of the parent record and the Sample_ID 
        ' are different, then the Composite_Parent_YN must N.

        Dim row As DataRow = e.Row

        ' If any of the three values is null, or Composite_Parent_YN is neither Y nor N, no Type25
        ' flag is touched, so earlier flags stay as they were.
        If Not row.IsNull("Composite_Parent_YN") AndAlso Not row.IsNull("Composite_Parent_Sample_ID") AndAlso Not row.IsNull("Lab_Sample_ID") Then
            If EarthSoft.Common.Utilities.String.ToUpper(row("Composite_Parent_YN")) = "Y" Then
                ' Both sides are upper-cased, so a Composite_Parent_Sample_ID of "ab1" and a
                ' Lab_Sample_ID of "AB1" count as equal. The flag is always set or cleared on both
                ' ID columns together.
                If EarthSoft.Common.Utilities.String.ToUpper(row("Composite_Parent_Sample_ID")) = EarthSoft.Common.Utilities.String.ToUpper(row("Lab_Sample_ID")) Then
                    RemoveError(e.Row, e.Row.Table.Columns("Composite_Parent_Sample_ID"), EddErrors.Type25)
                    RemoveError(e.Row, e.Row.Table.Columns("Lab_Sample_ID"), EddErrors.Type25)
                Else
                    AddError(e.Row, e.Row.Table.Columns("Composite_Parent_Sample_ID"), EddErrors.Type25)
                    AddError(e.Row, e.Row.Table.Columns("Lab_Sample_ID"), EddErrors.Type25)
                End If

            ElseIf EarthSoft.Common.Utilities.String.ToUpper(row("Composite_Parent_YN")) = "N" Then
                If EarthSoft.Common.Utilities.String.ToUpper(row("Composite_Parent_Sample_ID")) = EarthSoft.Common.Utilities.String.ToUpper(row("Lab_Sample_ID")) Then
                    AddError(e.Row, e.Row.Table.Columns("Composite_Parent_Sample_ID"), EddErrors.Type25)
                    AddError(e.Row, e.Row.Table.Columns("Lab_Sample_ID"), EddErrors.Type25)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Composite_Parent_Sample_ID"), EddErrors.Type25)
                    RemoveError(e.Row, e.Row.Table.Columns("Lab_Sample_ID"), EddErrors.Type25)
                End If
            End If
        End If

        row = Nothing

    End Sub
    Friend Sub ERR26(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' If Composite_Parent_YN is Y then Collection_Date and Lab_Receipt_Date must be the same

        Dim row As DataRow = e.Row
        Dim collectionDate As Date
        Dim labReceiptDate As Date

        ' The rule applies only when all three values are present and the parent flag is Y.
        ' Otherwise both Type26 flags are cleared.
        If Not row.IsNull("Composite_Parent_YN") AndAlso Not row.IsNull("Collection_Date") AndAlso Not row.IsNull("Lab_Receipt_Date") AndAlso
            EarthSoft.Common.Utilities.String.ToUpper(row("Composite_Parent_YN")) = "Y" Then
            ' Date.TryParse uses the current culture, and the equality test includes any time of
            ' day, so 1/5 08:00 and 1/5 09:00 differ. A date that fails to parse falls to the else
            ' and is flagged, unlike ERR27 and ERR28, where an unparsable date clears the flag.
            If Date.TryParse(row("Collection_Date").ToString(), collectionDate) AndAlso Date.TryParse(row("Lab_Receipt_Date").ToString(), labReceiptDate) AndAlso
                collectionDate = labReceiptDate Then
                RemoveError(e.Row, e.Row.Table.Columns("Collection_Date"), EddErrors.Type26)
                RemoveError(e.Row, e.Row.Table.Columns("Lab_Receipt_Date"), EddErrors.Type26)
            Else
                AddError(e.Row, e.Row.Table.Columns("Collection_Date"), EddErrors.Type26)
                AddError(e.Row, e.Row.Table.Columns("Lab_Receipt_Date"), EddErrors.Type26)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Collection_Date"), EddErrors.Type26)
            RemoveError(e.Row, e.Row.Table.Columns("Lab_Receipt_Date"), EddErrors.Type26)
        End If

        row = Nothing

    End Sub

    Friend Sub ERR27(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' If the Composite_Parent_YN is Y then the Collection_Date and the
        ' Composite_Sample_Date must be the same

        Dim row As DataRow = e.Row
        Dim collectionDate As Date
        Dim compSampleDate As Date

        ' Parsing is part of the guard, so an unparsable date reaches the else branch and clears
        ' Type27 instead of setting it.
        If Not row.IsNull("Composite_Parent_YN") AndAlso Not row.IsNull("Collection_Date") AndAlso Not row.IsNull("Composite_Sample_Date") AndAlso
            EarthSoft.Common.Utilities.String.ToUpper(row("Composite_Parent_YN")) = "Y" AndAlso
            Date.TryParse(row("Collection_Date").ToString(), collectionDate) AndAlso Date.TryParse(row("Composite_Sample_Date").ToString(), compSampleDate) Then
            If collectionDate = compSampleDate Then
                RemoveError(e.Row, e.Row.Table.Columns("Collection_Date"), EddErrors.Type27)
                RemoveError(e.Row, e.Row.Table.Columns("Composite_Sample_Date"), EddErrors.Type27)
            Else
                AddError(e.Row, e.Row.Table.Columns("Collection_Date"), EddErrors.Type27)
                AddError(e.Row, e.Row.Table.Columns("Composite_Sample_Date"), EddErrors.Type27)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Collection_Date"), EddErrors.Type27)
            RemoveError(e.Row, e.Row.Table.Columns("Composite_Sample_Date"), EddErrors.Type27)
        End If

        row = Nothing

    End Sub

    ''' <summary>
    ''' Unlike ERR26 and ERR27, this rule keys on Composite_YN rather than Composite_Parent_YN, and
    ''' it checks an order rather than equality.
    ''' </summary>
    Friend Sub ERR28(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' If the Composite_YN is Y then the Collection_Date and the
        ' Composite_Sample_Date must be the same or Collection_Date must be 
        ' earlier than the Composite_Sample_Date

        Dim row As DataRow = e.Row
        Dim collectionDate As Date
        Dim compSampleDate As Date

        If Not row.IsNull("Composite_YN") AndAlso Not row.IsNull("Collection_Date") AndAlso Not row.IsNull("Composite_Sample_Date") AndAlso
            EarthSoft.Common.Utilities.String.ToUpper(row("Composite_YN")) = "Y" AndAlso
            Date.TryParse(row("Collection_Date").ToString(), collectionDate) AndAlso Date.TryParse(row("Composite_Sample_Date").ToString(), compSampleDate) Then
            ' Equal dates pass too. Collection 1/5 with composite 1/6 passes; collection 1/7 with
            ' composite 1/6 flags both columns with Type28.
            If collectionDate <= compSampleDate Then
                RemoveError(e.Row, e.Row.Table.Columns("Collection_Date"), EddErrors.Type28)
                RemoveError(e.Row, e.Row.Table.Columns("Composite_Sample_Date"), EddErrors.Type28)
            Else
                AddError(e.Row, e.Row.Table.Columns("Collection_Date"), EddErrors.Type28)
                AddError(e.Row, e.Row.Table.Columns("Composite_Sample_Date"), EddErrors.Type28)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Collection_Date"), EddErrors.Type28)
            RemoveError(e.Row, e.Row.Table.Columns("Composite_Sample_Date"), EddErrors.Type28)
        End If

        row = Nothing

    End Sub

    ''' <summary>
    ''' Compares the part of PS_Code before the first underscore with the same part of the PS_Code
    ''' on the first row in Chems_Rads whose Composite_YN is 'Y'. Example: "ABC_01" against "ABC_07"
    ''' gives "ABC" on both sides, so the flag is cleared.
    ''' </summary>
    Friend Sub ERR29(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' If Composite_YN = Y then PS_Code (Dataset ID) part before the _
        ' does not match the parent record Dataset ID

        Dim row As DataRow = e.Row
        Dim tblCompositeParent As DataTable = Chems_Rads
        Dim myRows() As DataRow
        Dim compositeParent_Dataset_ID As Object
        Dim splitString() As String
        Dim parentDatasetID As String
        Dim tmpString() As String
        Dim myID As String

        ' This test is exact and case-sensitive. "y", or a null that becomes an empty string,
        ' skips the rule and clears Type29, unlike the ToUpper comparisons in ERR24 to ERR28.
        If row.Item("Composite_YN").ToString.Equals("Y") Then
            ' The filter takes every Y row in the table and does not match on this row's parent
            ' ID. Only the first row returned by Select is used as the reference.
            myRows = tblCompositeParent.Select("Composite_YN='Y'")
            compositeParent_Dataset_ID = System.DBNull.Value

            ' get the dataset id of the parent sample for this composite record
            If myRows.Length > 0 Then
                compositeParent_Dataset_ID = myRows(0).Item("PS_Code")

                ' Get the Dataset ID for the parent sample
                splitString = Split(compositeParent_Dataset_ID.ToString, "_")
                ' Split always returns at least one element, so a PS_Code with no underscore is
                ' compared whole.
                parentDatasetID = splitString(0)

                ' Get the Dataset ID of this record
                tmpString = Split(e.Row.Item("PS_Code").ToString, "_")
                myID = tmpString(0)

                If Not (myID = parentDatasetID) Then
                    AddError(e.Row, e.Row.Table.Columns("PS_Code"), EddErrors.Type29)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("PS_Code"), EddErrors.Type29)
                End If

            Else
                RemoveError(e.Row, e.Row.Table.Columns("PS_Code"), EddErrors.Type29)
            End If

        Else
            RemoveError(e.Row, e.Row.Table.Columns("PS_Code"), EddErrors.Type29)
        End If

        row = Nothing

    End Sub

    Friend Sub ERR30(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' If the Composite_Parent_YN is Y then the PS_Code must exist in the
        ' dataset in at least one other record for which the 
        ' Composite_Parent_YN is N and the Composite_Parent_Sample_ID 
        ' matches the PS_Code for the record with the Composite_Parent_YN = Y.

        Dim row As DataRow = e.Row
        Dim tblCompositeParent As DataTable = Chems_Rads
        Dim compositeParent_SampleID As String
        Dim analyte_Dataset_ID As String
        Dim myRows() As DataRow
        Dim singleMatch As Boolean

        ' Another exact, case-sensitive Y test; any other value clears Type30.
        If row.Item("Composite_Parent_YN").ToString.Equals("Y") Then
            singleMatch = False
            compositeParent_SampleID = row.Item("Composite_Parent_Sample_ID").ToString
            analyte_Dataset_ID = row.Item("PS_Code").ToString

            ' Candidate children are rows marked N that share this row's
            ' Composite_Parent_Sample_ID. The doubled quotes keep the filter valid for IDs that
            ' contain apostrophes.
            myRows = tblCompositeParent.Select("Composite_Parent_YN='N' and " & "Composite_Parent_Sample_ID='" & compositeParent_SampleID.Replace("'", "''") & "'")
            If myRows.Length > 0 Then
                ' One child whose PS_Code exactly equals this row's is enough to clear the flag;
                ' otherwise Type30 is set. With no children at all, the flag is cleared rather
                ' than set.
                For Each myrow As DataRow In myRows
                    If myrow("PS_Code").ToString = analyte_Dataset_ID Then
                        singleMatch = True
                    Else

                    End If
                Next

                If singleMatch = True Then
                    RemoveError(e.Row, e.Row.Table.Columns("PS_Code"), EddErrors.Type30)
                Else
                    AddError(e.Row, e.Row.Table.Columns("PS_Code"), EddErrors.Type30)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("PS_Code"), EddErrors.Type30)
                ' No match for composite_parent_sample_id found
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("PS_Code"), EddErrors.Type30)
        End If

        row = Nothing

    End Sub

    Friend Sub ERR31(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' If the Composite_Parent_Sample_ID is the same in multiple records, 
        'then the Composite_Sample_Date must also be the same

        Dim row As DataRow = e.Row
        Dim tblCompositeParent As DataTable = Chems_Rads
        Dim compositeParent_SampleID As String
        Dim myRows() As DataRow
        Dim compositeSampleDate As Date
        Dim otherCompositeSampleDate As Date
        Dim singleNoMatchDate As Boolean

        'If Composite_Sample_Date is not null and the dates are properly formatted
        ' then the decision to add or remove the error is based on their comparison

        If Not row.IsNull("Composite_Sample_Date") Then
            singleNoMatchDate = False
            ' The Select includes this row itself. Its date always equals its own, so it never
            ' sets the flag.
            compositeParent_SampleID = row.Item("Composite_Parent_Sample_ID").ToString

            myRows = tblCompositeParent.Select("Composite_Parent_Sample_ID='" & compositeParent_SampleID.Replace("'", "''") & "'")
            If myRows.Length > 0 Then
                For Each myrow As DataRow In myRows
                    ' Both dates are parsed again for each candidate. A candidate whose date is
                    ' null or unparsable is skipped. Any single parsable date that differs sets
                    ' Type31 on this row only; the other rows are not flagged here.
                    If Date.TryParse(row("Composite_Sample_Date").ToString, compositeSampleDate) AndAlso Date.TryParse(myrow("Composite_Sample_Date").ToString, otherCompositeSampleDate) AndAlso
                        otherCompositeSampleDate <> compositeSampleDate Then
                        singleNoMatchDate = True
                    Else

                    End If
                Next

                If singleNoMatchDate = True Then
                    AddError(e.Row, e.Row.Table.Columns("Composite_Sample_Date"), EddErrors.Type31)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Composite_Sample_Date"), EddErrors.Type31)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Composite_Sample_Date"), EddErrors.Type31)
                'No match for composite_parent_sample_id found
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Composite_Sample_Date"), EddErrors.Type31)
        End If
        row = Nothing

    End Sub

    Friend Sub ERR32(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' If Composite_Parent_YN is FALSE and the Analyte_Code, Analysis_Start_Date,
        ' Analysis_Start_TIME, Analysis_Complete_Date, Analysis_Complete_Time, and
        ' Analysis_Method_Code do not match the record with Composite_Parent_YN=TRUE
        ' and the same Composite_Parent_Sample_ID

        Dim row As DataRow = e.Row
        Dim tblCompositeParent As DataTable = Chems_Rads
        Dim myRows() As DataRow

        Dim sampleCompositeParentSampleId As String

        Dim analyteCode As String
        Dim analyteCodeOther As String
        Dim analysisStartDateOther As String
        Dim analysisStartTimeOther As String
        Dim analysisCompleteDateOther As String
        Dim analysisCompleteTimeOther As String
        Dim analysisMethodCodeOther As String

        Dim analysisStartDate As String
        Dim analysisStartTime As String
        Dim analysisCompleteDate As String
        Dim analysisCompleteTime As String
        Dim analysisMethodCode As String

        ' Only child rows marked exactly "N" are checked, and only when analyte, start date, start
        ' time and method are present. Complete date and time may be null, in which case they
        ' compare as empty strings.
        If row.Item("Composite_Parent_YN").ToString.Equals("N") AndAlso
                Not row.IsNull("Analyte_Code") AndAlso
                Not row.IsNull("Analysis_Start_Date") AndAlso
                Not row.IsNull("Analysis_Start_Time") AndAlso
                Not row.IsNull("Analysis_Method_Code") Then

            'compare this record with its composite parent record
            sampleCompositeParentSampleId = row.Item("Composite_Parent_Sample_ID").ToString

            ' Only the first parent row with the same Composite_Parent_Sample_ID is used as the
            ' reference.
            myRows = tblCompositeParent.Select("Composite_Parent_YN='Y' and " & "Composite_Parent_Sample_ID='" & sampleCompositeParentSampleId.Replace("'", "''") & "'")
            If myRows.Length > 0 Then
                analyteCodeOther = myRows(0)("Analyte_Code").ToString
                analysisStartDateOther = myRows(0)("Analysis_Start_Date").ToString
                analysisStartTimeOther = myRows(0)("Analysis_Start_Time").ToString
                analysisCompleteDateOther = myRows(0)("Analysis_Complete_Date").ToString
                analysisCompleteTimeOther = myRows(0)("Analysis_Complete_Time").ToString
                analysisMethodCodeOther = myRows(0)("Analysis_Method_Code").ToString

                analyteCode = row.Item("Analyte_Code").ToString
                analysisStartDate = row.Item("Analysis_Start_Date").ToString
                analysisStartTime = row.Item("Analysis_Start_Time").ToString
                analysisCompleteDate = row.Item("Analysis_Complete_Date").ToString
                analysisCompleteTime = row.Item("Analysis_Complete_Time").ToString
                analysisMethodCode = row.Item("Analysis_Method_Code").ToString

                ' Values are compared as ToString text, not as parsed dates or times. Any one
                ' mismatch flags all six columns with Type32, and a full match clears all six.
                If analyteCodeOther <> analyteCode OrElse
                        analysisStartDateOther <> analysisStartDate OrElse
                        analysisStartTimeOther <> analysisStartTime OrElse
                        analysisCompleteDateOther <> analysisCompleteDate OrElse
                        analysisCompleteTimeOther <> analysisCompleteTime OrElse
                        analysisMethodCodeOther <> analysisMethodCode Then

                    AddError(e.Row, e.Row.Table.Columns("Analyte_Code"), EddErrors.Type32)
                    AddError(e.Row, e.Row.Table.Columns("Analysis_Start_Date"), EddErrors.Type32)
                    AddError(e.Row, e.Row.Table.Columns("Analysis_Start_Time"), EddErrors.Type32)
                    AddError(e.Row, e.Row.Table.Columns("Analysis_Complete_Date"), EddErrors.Type32)
                    AddError(e.Row, e.Row.Table.Columns("Analysis_Complete_Time"), EddErrors.Type32)
                    AddError(e.Row, e.Row.Table.Columns("Analysis_Method_Code"), EddErrors.Type32)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Analyte_Code"), EddErrors.Type32)
                    RemoveError(e.Row, e.Row.Table.Columns("Analysis_Start_Date"), EddErrors.Type32)
                    RemoveError(e.Row, e.Row.Table.Columns("Analysis_Start_Time"), EddErrors.Type32)
                    RemoveError(e.Row, e.Row.Table.Columns("Analysis_Complete_Date"), EddErrors.Type32)
                    RemoveError(e.Row, e.Row.Table.Columns("Analysis_Complete_Time"), EddErrors.Type32)
                    RemoveError(e.Row, e.Row.Table.Columns("Analysis_Method_Code"), EddErrors.Type32)
                End If

            Else
                RemoveError(e.Row, e.Row.Table.Columns("Analyte_Code"), EddErrors.Type32)
                RemoveError(e.Row, e.Row.Table.Columns("Analysis_Start_Date"), EddErrors.Type32)
                RemoveError(e.Row, e.Row.Table.Columns("Analysis_Start_Time"), EddErrors.Type32)
                RemoveError(e.Row, e.Row.Table.Columns("Analysis_Complete_Date"), EddErrors.Type32)
                RemoveError(e.Row, e.Row.Table.Columns("Analysis_Complete_Time"), EddErrors.Type32)
                RemoveError(e.Row, e.Row.Table.Columns("Analysis_Method_Code"), EddErrors.Type32)
                'No match for composite_parent_sample_id found
            End If

        Else
            RemoveError(e.Row, e.Row.Table.Columns("Analyte_Code"), EddErrors.Type32)
            RemoveError(e.Row, e.Row.Table.Columns("Analysis_Start_Date"), EddErrors.Type32)
            RemoveError(e.Row, e.Row.Table.Columns("Analysis_Start_Time"), EddErrors.Type32)
            RemoveError(e.Row, e.Row.Table.Columns("Analysis_Complete_Date"), EddErrors.Type32)
            RemoveError(e.Row, e.Row.Table.Columns("Analysis_Complete_Time"), EddErrors.Type32)
            RemoveError(e.Row, e.Row.Table.Columns("Analysis_Method_Code"), EddErrors.Type32)
        End If

        row = Nothing

    End Sub

    Friend Sub ERR33(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' If a Composite_Parent_YN is "Y" and the Sample_Type column does not match
        ' the Sample_Type of the Composite Children Samples, then there
        ' is an error.

        Dim row As DataRow = e.Row
        Dim tblCompositeParent As DataTable = Chems_Rads
        Dim compositeParent_SampleID As String
        Dim myRows() As DataRow
        Dim myrow As DataRow
        Dim sampleTypeMatch As Boolean

        ' Runs for parent rows marked exactly "Y". Their children are rows marked "N" that share
        ' the same Composite_Parent_Sample_ID.
        If row.Item("Composite_Parent_YN").ToString.Equals("Y") Then
            sampleTypeMatch = False
            compositeParent_SampleID = row("Composite_Parent_Sample_ID").ToString

            myRows = tblCompositeParent.Select("Composite_Parent_YN='N' and " & "Composite_Parent_Sample_ID='" & compositeParent_SampleID.Replace("'", "''") & "'")
            If myRows.Length > 0 Then

                For Each myrow In myRows
                    ' sampleTypeMatch is set True when a child's Sample_Type text differs from the
                    ' parent's. One such child is enough to set Type33 on the parent's
                    ' Sample_Type.
                    If myrow("Sample_Type").ToString <> row("Sample_Type").ToString Then
                        sampleTypeMatch = True
                    End If
                Next

                If sampleTypeMatch = True Then
                    AddError(e.Row, e.Row.Table.Columns("Sample_Type"), EddErrors.Type33)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Sample_Type"), EddErrors.Type33)
                End If

            Else
                RemoveError(e.Row, e.Row.Table.Columns("Sample_Type"), EddErrors.Type33)
                'No match for composite_parent_sample_id found
            End If

        Else
            RemoveError(e.Row, e.Row.Table.Columns("Sample_Type"), EddErrors.Type33)
        End If

        row = Nothing

    End Sub


    ''' <summary>
    ''' The opposite of ERR24: when Composite_YN is N (case-insensitive), each composite column that
    ''' holds a value gets Type24 and each empty one is cleared. Any other Composite_YN clears all
    ''' three, and a null Composite_YN leaves them as they were.
    ''' </summary>
    Friend Sub ERR34(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' Composite_Parent_YN, Composite_Parent_Sample_ID
        ' and Composite_Sample_Date must be null if Composite_YN = "N"

        Dim row As DataRow = e.Row

        If Not row.IsNull("Composite_YN") Then
            If EarthSoft.Common.Utilities.String.ToUpper(row("Composite_YN")) = "N" Then
                If row.IsNull("Composite_Parent_YN") Then
                    RemoveError(e.Row, e.Row.Table.Columns("Composite_Parent_YN"), EddErrors.Type24) 'Value Specific Warning
                Else
                    AddError(e.Row, e.Row.Table.Columns("Composite_Parent_YN"), EddErrors.Type24) 'Value Specific Warning
                End If
                If row.IsNull("Composite_Parent_Sample_ID") Then
                    RemoveError(e.Row, e.Row.Table.Columns("Composite_Parent_Sample_ID"), EddErrors.Type24) 'Value Specific Warning
                Else
                    AddError(e.Row, e.Row.Table.Columns("Composite_Parent_Sample_ID"), EddErrors.Type24) 'Value Specific Warning
                End If
                If row.IsNull("Composite_Sample_Date") Then
                    RemoveError(e.Row, e.Row.Table.Columns("Composite_Sample_Date"), EddErrors.Type24) 'Value Specific Warning
                Else
                    AddError(e.Row, e.Row.Table.Columns("Composite_Sample_Date"), EddErrors.Type24) 'Value Specific Warning
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Composite_Parent_YN"), EddErrors.Type24) 'Value Specific Warning
                RemoveError(e.Row, e.Row.Table.Columns("Composite_Parent_Sample_ID"), EddErrors.Type24) 'Value Specific Warning
                RemoveError(e.Row, e.Row.Table.Columns("Composite_Sample_Date"), EddErrors.Type24) 'Value Specific Warning
            End If
        End If

        row = Nothing
    End Sub


    ''' <summary>
    ''' Flags the changed column with Type18 unless external_url holds an absolute http or https
    ''' address that answers a HEAD request with status 200. A null URL or a comment row clears the
    ''' flag without sending any request. The flag goes on e.Column, the column whose change raised
    ''' the event.
    ''' </summary>
    Friend Sub ERR_InvalidExternalUrl(ByVal e As DataColumnChangeEventArgs)
        If e.Row.IsNull("external_url") OrElse _eddFormatDefinition.IsCommentRow(e.Row) Then
            RemoveError(e.Row, e.Column, EddErrors.Type18)
        Else
            Dim externalUrl = e.Row("external_url").ToString

            If externalUrl.ToLower.StartsWith("proxy.") Then externalUrl = externalUrl.Substring(6)

            Dim validCall = False

            'Check for valid URL
            Try
                Dim uriResult As Uri = Nothing
                ' Relative addresses and other schemes such as ftp or file fail here and never
                ' trigger a request.
                validCall = Uri.TryCreate(externalUrl, UriKind.Absolute, uriResult) AndAlso
                    (uriResult.Scheme = Uri.UriSchemeHttp OrElse uriResult.Scheme = Uri.UriSchemeHttps)

                If validCall Then
                    ' The HEAD request is sent synchronously on every change, with default
                    ' credentials switched off so no user identity is sent. The System.Net web
                    ' request follows redirects by default, so the status checked is that of the
                    ' final response.
                    Dim req As Net.WebRequest = Net.WebRequest.Create(uriResult)
                    req.Method = "HEAD"
                    req.UseDefaultCredentials = False
                    req.Credentials = Nothing
                    Dim req2 As Net.HttpWebResponse = req.GetResponse()
                    ' Only 200 counts; other success codes such as 204 are rejected. Error
                    ' statuses such as 404 surface as a WebException from GetResponse and land in
                    ' the Catch.
                    validCall = (req2.StatusCode = Net.HttpStatusCode.OK)
                    req2.Close()
                End If
            Catch ex As Exception
                ' Any failure is treated as an invalid URL, including name resolution, timeout or
                ' an error status.
                validCall = False
            End Try

            If validCall = True Then
                RemoveError(e.Row, e.Column, EddErrors.Type18) ' URL is Valid
            Else
                AddError(e.Row, e.Column, EddErrors.Type18) ' URL is not Valid
            End If
        End If
    End Sub
End Class
