' Validates lab result rows of an EDD table as their columns change. Each check sets or clears one
' numbered error on specific cells through AddError and RemoveError, so running it again after an
' edit corrects an earlier mark. The checks compare analysis times with the receipt date, keep the
' result, units and less-than indicator consistent, and test codes against lookup tables in
' dbTables, the package tables, the database and class collections such as cert_num, myHash,
' err46Analytes and sampleHistory. ERR40 records related lines in err40LineList and sets
' UpdateCells_ERR40, while ERR58 walks myDataView in row order instead of handling one change.
' Grid_AfterCellUpdate sends grid edits on the Chems_Rads table to its refresh routine.
Imports EarthSoft.Common.Windows
Imports EarthSoft.Common.Data
Imports EarthSoft.EDP
Imports log4net
Imports System.Data
Imports EarthSoft.Common
Imports System.Text.RegularExpressions
Imports System.Globalization
Partial Public Class CA_SDWIS_Lab_Analytical_Data_Handler
    Inherits EddCustomHandler

    ' variables for Sheet 7 - Chem Rads



    Friend Sub ERR35(ByVal e As DataColumnChangeEventArgs)
        Dim dr As DataRow = e.Row
        Dim tempDate As Date
        ' The receipt date is read with Date.TryParse in the current culture. If it is empty or
        ' unreadable, there is no date to compare against, so all four ERR_34 marks are cleared.
        If Date.TryParse(dr("Lab_Receipt_Date").ToString, tempDate) Then
            Dim FirstDate As Object = CombineDate(e.Row, "Analysis_Start_Date", "Analysis_Start_Time")
            Dim SecondDate As Object = CombineDate(e.Row, "Analysis_Complete_Date", "Analysis_Complete_Time")
            ' CombineDate returns an Object, so only a real Date is compared. For example, receipt
            ' 2020-03-05 and analysis start 2020-03-04 put ERR_34 on both the start date and the
            ' start time cells.
            If (Not FirstDate Is Nothing AndAlso TypeOf FirstDate Is Date AndAlso FirstDate < tempDate) Then
                AddError(e.Row, e.Row.Table.Columns("Analysis_Start_Date"), EddErrors.ERR_34)
                AddError(e.Row, e.Row.Table.Columns("Analysis_Start_Time"), EddErrors.ERR_34)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Analysis_Start_Date"), EddErrors.ERR_34)
                RemoveError(e.Row, e.Row.Table.Columns("Analysis_Start_Time"), EddErrors.ERR_34)
            End If
            If (Not SecondDate Is Nothing AndAlso TypeOf SecondDate Is Date AndAlso SecondDate < tempDate) Then
                AddError(e.Row, e.Row.Table.Columns("Analysis_Complete_Date"), EddErrors.ERR_34)
                AddError(e.Row, e.Row.Table.Columns("Analysis_Complete_Time"), EddErrors.ERR_34)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Analysis_Complete_Date"), EddErrors.ERR_34)
                RemoveError(e.Row, e.Row.Table.Columns("Analysis_Complete_Time"), EddErrors.ERR_34)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Analysis_Start_Date"), EddErrors.ERR_34)
            RemoveError(e.Row, e.Row.Table.Columns("Analysis_Start_Time"), EddErrors.ERR_34)
            RemoveError(e.Row, e.Row.Table.Columns("Analysis_Complete_Date"), EddErrors.ERR_34)
            RemoveError(e.Row, e.Row.Table.Columns("Analysis_Complete_Time"), EddErrors.ERR_34)
        End If
    End Sub

    Friend Sub ERR36(ByVal e As DataColumnChangeEventArgs)
        Dim dr As DataRow = e.Row
        ' A reported result with units must carry "N" in any case. For example, Result 5, units
        ' mg/L and indicator "y" gives ERR_15. An empty indicator or a missing result or unit
        ' clears the error.
        If Not dr.IsNull("Result") AndAlso Not dr.IsNull("Result_Units") AndAlso Not dr.IsNull("Less_Than_Indicator") AndAlso dr("Less_Than_Indicator").ToString.ToUpperInvariant <> "N" Then
            AddError(e.Row, e.Row.Table.Columns("Less_Than_Indicator"), EddErrors.ERR_15)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Less_Than_Indicator"), EddErrors.ERR_15)
        End If
    End Sub

    Friend Sub ERR37(ByVal e As DataColumnChangeEventArgs)
        Dim dr As DataRow = e.Row
        ' A null indicator turns into an empty string here, so only a "Y" or "y" indicator
        ' requires Result and Result_Units to be empty. Each non-empty cell gets its own ERR_35.
        If dr("Less_Than_Indicator").ToString.ToUpperInvariant = "Y" Then
            If Not dr.IsNull("Result") Then
                AddError(e.Row, e.Row.Table.Columns("Result"), EddErrors.ERR_35)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Result"), EddErrors.ERR_35)
            End If
            If Not dr.IsNull("Result_Units") Then
                AddError(e.Row, e.Row.Table.Columns("Result_Units"), EddErrors.ERR_35)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Result_Units"), EddErrors.ERR_35)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Result"), EddErrors.ERR_35)
            RemoveError(e.Row, e.Row.Table.Columns("Result_Units"), EddErrors.ERR_35)
        End If
    End Sub

    Friend Sub ERR38(ByVal e As DataColumnChangeEventArgs)
        Dim dr As DataRow = e.Row
        ' This is the reverse of ERR37: when both Result and Result_Units are empty, the indicator
        ' must be "Y". A null indicator reads as empty, so it is flagged.
        If dr.IsNull("Result") AndAlso dr.IsNull("Result_Units") AndAlso dr("Less_Than_Indicator").ToString.ToUpperInvariant <> "Y" Then
            AddError(e.Row, e.Row.Table.Columns("Less_Than_Indicator"), EddErrors.ERR_36)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Less_Than_Indicator"), EddErrors.ERR_36)
        End If
    End Sub


    Friend Sub ERR39(ByVal e As DataColumnChangeEventArgs)
        Dim dr As DataRow = e.Row
        Dim tempcertid As Integer
        ' A non-numeric ID is not flagged here; only a parsable integer is looked up. Rows.Find
        ' searches by the primary key of cert_num, so that table needs one.
        If Not dr.IsNull("Lab_ELAP_CertID") AndAlso Int32.TryParse(dr("Lab_ELAP_CertID").ToString, tempcertid) = True Then
            If cert_num.Rows.Find(tempcertid) Is Nothing Then
                AddError(e.Row, e.Row.Table.Columns("Lab_ELAP_CertID"), EddErrors.ERR_37)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Lab_ELAP_CertID"), EddErrors.ERR_37)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Lab_ELAP_CertID"), EddErrors.ERR_37)
        End If
    End Sub

    Friend Sub ERR40(ByVal e As DataColumnChangeEventArgs)
        Dim dr As DataRow = e.Row

        If Not dr.IsNull("Lab_Sample_ID") AndAlso Not dr.IsNull("PS_Code") AndAlso Not dr.IsNull("line") Then
            ' The filter finds other rows with the same Lab_Sample_ID and a PS_Code, and leaves
            ' out this row by its line number. Single quotes are doubled so the ID stays inside
            ' the filter's string literal.
            Dim filteredDtRows = e.Row.Table.Select(String.Format("Lab_Sample_ID='{0}' and line<>{1} and PS_Code is not null", dr("Lab_Sample_ID").ToString.Replace("'", "''"), dr("line")))
            Dim psCode = dr("PS_Code").ToString.ToLowerInvariant

            For Each filteredDtRow As DataRow In filteredDtRows
                If Not filteredDtRow("PS_Code").ToString.ToLowerInvariant = psCode Then

                    ' At the first mismatch the current row is flagged, the other line is
                    ' recorded, and the method returns at once. Rows after it in the loop are
                    ' neither cleared nor recorded.
                    AddError(e.Row, e.Row.Table.Columns("Lab_Sample_ID"), EddErrors.ERR_38)

                    err40LineList.Add(filteredDtRow("line"))
                    UpdateCells_ERR40 = True
                    Return

                Else
                    ' A matching row is cleared and its line recorded, at most once, with
                    ' UpdateCells_ERR40 set, so those rows can be handled again together.
                    RemoveError(filteredDtRow, filteredDtRow.Table.Columns("Lab_Sample_ID"), EddErrors.ERR_38)
                    If Not err40LineList.Contains(filteredDtRow("line")) Then
                        err40LineList.Add(filteredDtRow("line"))
                    End If
                    UpdateCells_ERR40 = True
                End If
            Next
            RemoveError(e.Row, e.Row.Table.Columns("Lab_Sample_ID"), EddErrors.ERR_38)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Lab_Sample_ID"), EddErrors.ERR_38)
        End If

    End Sub

    Friend Sub ERR41(ByVal e As DataColumnChangeEventArgs)
        Dim dr As DataRow = e.Row
        Dim dlr As Double

        ' Error 67 stays only while the value is a number written with a letter.
        RemoveError(e.Row, e.Column, 67)
        If Not dr.IsNull(e.Column) Then

            If Double.TryParse(dr(e.Column).ToString, dlr) = True Then

                ' Double.TryParse also accepts exponent forms. For example, "1E3" parses to 1000
                ' and contains a letter, so it gets error 67, while "1000" does not.
                If Regex.IsMatch(dr(e.Column).ToString, "[a-zA-Z]") Then
                    AddError(e.Row, e.Column, 67)
                End If
            End If
        End If

    End Sub

    Friend Sub ERR42(ByVal e As DataColumnChangeEventArgs)
        Dim dr As DataRow = e.Row
        ' In EDP mode or on a comment row this check does not apply, and any earlier ERR_39 is
        ' removed.
        If _isEDP OrElse _eddFormatDefinition.IsCommentRow(e.Row) Then
            RemoveError(e.Row, e.Row.Table.Columns("Lab_ELAP_CertID"), EddErrors.ERR_39)
            Exit Sub
        End If
        If Not dr.IsNull("Lab_ELAP_CertID") Then
            Dim tempcertid As Integer
            ' A missing certificate table or a non-integer ID is itself an error, unlike in ERR39,
            ' which ignores non-numeric IDs.
            If dbTables.Tables.Contains("dt_sdwis_lab_cert") AndAlso Int32.TryParse(dr("Lab_ELAP_CertID").ToString, tempcertid) = True Then
                ' The ID must equal clientCode and also appear in dt_sdwis_lab_cert. For example,
                ' with clientCode 1234, an entry of 1235 is flagged without any lookup, and 1234
                ' is cleared only if a certificate_num=1234 row exists.
                If tempcertid <> clientCode Then
                    AddError(e.Row, e.Row.Table.Columns("Lab_ELAP_CertID"), EddErrors.ERR_39)
                Else
                    Dim certDr() As System.Data.DataRow = dbTables.Tables("dt_sdwis_lab_cert").Select(String.Format("certificate_num={0}", tempcertid))
                    If certDr.Length > 0 Then
                        RemoveError(e.Row, e.Row.Table.Columns("Lab_ELAP_CertID"), EddErrors.ERR_39)
                    Else
                        AddError(e.Row, e.Row.Table.Columns("Lab_ELAP_CertID"), EddErrors.ERR_39)
                    End If
                End If
            Else
                AddError(e.Row, e.Row.Table.Columns("Lab_ELAP_CertID"), EddErrors.ERR_39)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Lab_ELAP_CertID"), EddErrors.ERR_39)
        End If
    End Sub

    Friend Sub ERR43(ByVal e As DataColumnChangeEventArgs)
        Dim dr As DataRow = e.Row
        ' The analyte and unit pair must exist in dt_action_level_parameter under action level
        ' 'CA_Analyte_Result_Unit'. The error is cleared if that table is absent, either field is
        ' empty, or the row is a comment.
        If dbTables.Tables.Contains("dt_action_level_parameter") AndAlso _
            Not dr.IsNull("Analyte_Code") AndAlso Not dr.IsNull("Reporting_Level_Units") AndAlso Not _
            _eddFormatDefinition.IsCommentRow(e.Row) AndAlso dbTables.Tables("dt_action_level_parameter").Select(String.Format("param_code = '{0}' and unit = '{1}' and action_level_code = 'CA_Analyte_Result_Unit' ", _
            dr("Analyte_Code").ToString.Replace("'", "''"), dr("Reporting_Level_Units").ToString.Replace("'", "''"))).Length = 0 Then
            AddError(e.Row, e.Row.Table.Columns("Reporting_Level_Units"), EddErrors.ERR_40)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level_Units"), EddErrors.ERR_40)
        End If
    End Sub

    Friend Sub ERR44(ByVal e As DataColumnChangeEventArgs)
        Dim dr As DataRow = e.Row
        ' Only analyte C080, in any case, is checked. Its PS_Code must be a water system whose
        ' federal type is NTNC. A null Analyte_Code reads as empty and is never C080.
        If dbTables.Tables.Contains("dt_sdwis_water_system") AndAlso _
            Not dr.IsNull("PS_Code") AndAlso dr("Analyte_Code").ToString.ToUpperInvariant = "C080" AndAlso Not _
            _eddFormatDefinition.IsCommentRow(e.Row) AndAlso dbTables.Tables("dt_sdwis_water_system").Select(String.Format("equis_sys_loc_code = '{0}' and ws_ws_federal_type = 'NTNC'", _
            dr("PS_Code").ToString.Replace("'", "''"))).Length = 0 Then
            AddError(e.Row, e.Row.Table.Columns("Analyte_Code"), EddErrors.ERR_42)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Analyte_Code"), EddErrors.ERR_42)
        End If
    End Sub

    Friend Sub ERR45(ByVal e As DataColumnChangeEventArgs)

        Dim dr As DataRow = e.Row
        ' ERR_43 marks a PS_Code whose location is inactive. IsInactiveCode queries the database
        ' each time it is called.
        If Not dr.IsNull("PS_Code") AndAlso Not _eddFormatDefinition.IsCommentRow(e.Row) AndAlso IsInactiveCode(dr("PS_Code").ToString, e.Column) Then
            AddError(e.Row, e.Row.Table.Columns("PS_Code"), EddErrors.ERR_43)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("PS_Code"), EddErrors.ERR_43)
        End If

    End Sub

    ''' <summary>
    ''' A location counts as inactive only when its dt_location status_flag is "R", in any case. An
    ''' empty value or no matching location returns False.
    ''' </summary>
    Private Function IsInactiveCode(ByVal value As String, ByVal ecol As EddColumn) As Boolean
        If Not String.IsNullOrEmpty(value) Then
            Dim strSql As String = String.Format("select status_flag from dt_location where sys_loc_code = '{0}'", value.Replace("'", "''"))
            ' ExecuteScalar returns the first column of the first row, so only one status_flag is
            ' read even if several rows match.
            Dim val As Object = _eddFormatDefinition.package.Connection.ExecuteScalar(strSql)
            If Not val Is Nothing AndAlso val.ToString.ToUpperInvariant = "R" Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Friend Sub ERR46(ByVal e As DataColumnChangeEventArgs)
        Dim dr As DataRow = e.Row
        ' For analytes in err46Analytes, reported as less-than "Y", a Reporting_Level is required.
        ' Codes are upper-cased before the lookup, so that set must hold upper-case codes.
        If Not dr.IsNull("Analyte_Code") AndAlso dr.IsNull("Reporting_Level") AndAlso dr("Less_Than_Indicator").ToString.ToUpperInvariant = "Y" AndAlso err46Analytes.Contains(dr("Analyte_Code").ToString.ToUpperInvariant) AndAlso Not _eddFormatDefinition.IsCommentRow(e.Row) Then
            AddError(e.Row, e.Row.Table.Columns("Reporting_Level"), EddErrors.ERR_106)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EddErrors.ERR_106)
        End If
    End Sub

    ''' <summary>
    ''' Works on the whole view, not on one change. Each row is compared with the first row of its
    ''' run of equal column 1 values, so rows with the same key must be next to each other in
    ''' myDataView.
    ''' </summary>
    Friend Sub ERR58()
        Dim firstDate, secondDate, firstTime, secondTime As DateTime
        Dim firstIndex As Integer = 0
        ' Starts at 1 because row 0 opens the first run. Comment rows are skipped and never start
        ' a run, so errors land only on later rows of a run, never on its first row.
        For rowIndex As Integer = 1 To myDataView.Count - 1
            If Chems_Rads.IsCommentRow(myDataView(rowIndex).Row) Then
                Continue For
            End If
            If myDataView(firstIndex).Row(1).ToString = myDataView(rowIndex).Row(1).ToString Then
                For Each col As Integer In _error58ColumnsCheck
                    ' A value missing in one row and present in the other is always a mismatch.
                    ' Equal text clears the error before any parsing is tried.
                    If myDataView(firstIndex).Row.IsNull(col) AndAlso Not myDataView(rowIndex).Row.IsNull(col) Then
                        AddError(myDataView(rowIndex).Row, myDataView.Table.Columns(col), EddErrors.ERR_58)
                    ElseIf Not myDataView(firstIndex).Row.IsNull(col) AndAlso myDataView(rowIndex).Row.IsNull(col) Then
                        AddError(myDataView(rowIndex).Row, myDataView.Table.Columns(col), EddErrors.ERR_58)
                    ElseIf myDataView(firstIndex).Row(col).ToString = myDataView(rowIndex).Row(col).ToString Then
                        RemoveError(myDataView(rowIndex).Row, myDataView.Table.Columns(col), EddErrors.ERR_58)
                    ElseIf (col = 6 OrElse col = 9 OrElse col = 13 OrElse col = 16) AndAlso DateTime.TryParse(myDataView(firstIndex).Row(col).ToString, firstDate) AndAlso DateTime.TryParse(myDataView(rowIndex).Row(col).ToString, secondDate) AndAlso DateTime.Compare(firstDate, secondDate) = 0 Then
                        RemoveError(myDataView(rowIndex).Row, myDataView.Table.Columns(col), EddErrors.ERR_58)
                    ElseIf col = 7 AndAlso DateTime.TryParse(myDataView(firstIndex).Row(col).ToString, firstTime) AndAlso DateTime.TryParse(myDataView(rowIndex).Row(col).ToString, secondTime) AndAlso firstTime.TimeOfDay = secondTime.TimeOfDay Then
                        RemoveError(myDataView(rowIndex).Row, myDataView.Table.Columns(col), EddErrors.ERR_58)
                    Else
                        AddError(myDataView(rowIndex).Row, myDataView.Table.Columns(col), EddErrors.ERR_58)
                    End If
                Next
            Else
                firstIndex = rowIndex
            End If
        Next
    End Sub

    Friend Sub ERR59(ByVal e As DataColumnChangeEventArgs)
        ' Checks the proposed value of the changing column. A DBNull value becomes an empty
        ' string, which has no comma and clears ERR_59.
        Dim value As String = e.ProposedValue.ToString
        Dim valueLength As Integer = value.Length
        Dim hasComma As Boolean = False
        For charIndex As Integer = 0 To valueLength - 1
            If value(charIndex) = "," Then hasComma = True
        Next
        If hasComma Then
            AddError(e.Row, e.Column, EddErrors.ERR_59)
        Else
            RemoveError(e.Row, e.Column, EddErrors.ERR_59)
        End If
    End Sub

    Friend Sub ERR60(ByVal e As DataColumnChangeEventArgs)
        Dim value As String = e.ProposedValue.ToString
        Dim number As Double = 0
        ' An unparsable value leaves number at 0, so text never raises ERR_60.
        Double.TryParse(value, number)
        ' Analyte "4006" may be negative only with a method in myNegativeAnalytesMethod, so -0.5
        ' with any other method is flagged. Other analytes may be negative only if listed in
        ' myNegativeAnalytes.
        If number < 0 AndAlso e.Row("analyte_code").ToString = "4006" AndAlso myNegativeAnalytesMethod.Contains(e.Row("Analysis_Method_Code")) Then
            RemoveError(e.Row, e.Column, EddErrors.ERR_60)
        ElseIf number < 0 AndAlso e.Row("analyte_code").ToString = "4006" AndAlso Not myNegativeAnalytesMethod.Contains(e.Row("Analysis_Method_Code")) Then
            AddError(e.Row, e.Column, EddErrors.ERR_60)
        ElseIf number < 0 AndAlso Not myNegativeAnalytes.Contains(e.Row("analyte_code")) Then
            AddError(e.Row, e.Column, EddErrors.ERR_60)
        Else
            RemoveError(e.Row, e.Column, EddErrors.ERR_60)
        End If
    End Sub

    Friend Sub PopulateAnalyteName(ByVal e As DataColumnChangeEventArgs)
        Dim dr As DataRow = e.Row
        ' The name is filled from the first rt_analyte_var row whose cas_rn_var is the code under
        ' var_system 'SDWIS_Analyte_Code'. An unknown code blanks the name, while an empty code or
        ' a comment row leaves it unchanged.
        If Not dr.IsNull("Analyte_Code") AndAlso Not _eddFormatDefinition.IsCommentRow(e.Row) Then
            Dim analyteRows() As DataRow = _eddFormatDefinition.package.Tables("rt_analyte_var").Select(String.Format("cas_rn_var='{0}' and var_system='SDWIS_Analyte_Code'", dr("Analyte_Code").ToString.Replace("'", "''")))
            If analyteRows.Length > 0 Then
                ' Assigning Analyte_Name raises the table's column change events for that column
                ' in turn.
                dr("Analyte_Name") = analyteRows(0)("chemical_name_var")
            Else
                dr("Analyte_Name") = String.Empty
            End If
        End If
    End Sub

    Friend Sub checkConcSampCode(ByVal e As DataColumnChangeEventArgs)
        Dim dr As DataRow = e.Row
        Dim sscode As String

        ' All three fields are needed to build the system sample code. If any is missing, an
        ' existing ERR_47 is left as it is.
        If Not dr.IsNull("Lab_Sample_ID") AndAlso Not dr.IsNull("Collection_Date") AndAlso Not dr.IsNull("Lab_ELAP_CertID") Then

            sscode = ConcatenateSysSampleCode(e.Row)

            If Not String.IsNullOrEmpty(sscode) Then
                ' myHash maps a system sample code to its PS_Code. A known code whose stored
                ' PS_Code differs in text, case included, raises ERR_47 on PS_Code.
                If myHash.ContainsKey(sscode) AndAlso Not String.Equals(myHash(sscode).ToString, dr("PS_Code").ToString) Then
                    AddError(e.Row, e.Row.Table.Columns("PS_Code"), EddErrors.ERR_47)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("PS_Code"), EddErrors.ERR_47)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("PS_Code"), EddErrors.ERR_47)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Returns a Date, or Nothing when the date is empty or does not match its pattern exactly, so
    ''' callers must test the result's type.
    ''' </summary>
    Public Function GetParsedDate(ByVal eddRow As DataRow, ByVal dateColumn As String, ByVal timeColumn As String) As Object
        If eddRow.IsNull(dateColumn) Then Return Nothing
        Dim newDateTime As DateTime
        Dim datePattern As String
        Dim timePattern As String

        If TypeOf eddRow.Table.Columns(dateColumn) Is EddColumn Then
            Dim eddColumn As EddColumn
            eddColumn = DirectCast(eddRow.Table.Columns(dateColumn), EddColumn)
            ' A non-blank Format on the EddColumn wins; otherwise the current culture's short date
            ' pattern is used. The time pattern below follows the same rule with the long time
            ' pattern.
            If eddColumn.Format.Trim.Length > 0 Then
                datePattern = eddColumn.Format.Trim
            Else
                datePattern = EarthSoft.Common.Resources.CurrentCulture.DateTimeFormat.ShortDatePattern
            End If
        Else
            datePattern = EarthSoft.Common.Resources.CurrentCulture.DateTimeFormat.ShortDatePattern
        End If

        ' Without a time column, or with an empty time, only the date text is parsed.
        If eddRow.Table.Columns.Contains(timeColumn) = False OrElse eddRow.IsNull(timeColumn) Then
            If DateTime.TryParseExact(eddRow(dateColumn).ToString, datePattern, EarthSoft.Common.Resources.CurrentCulture, DateTimeStyles.None, newDateTime) = True Then
                Return newDateTime
            Else
                Return Nothing
            End If
        End If
        If TypeOf eddRow.Table.Columns(timeColumn) Is EddColumn Then
            Dim eddColumn As EddColumn
            eddColumn = DirectCast(eddRow.Table.Columns(timeColumn), EddColumn)
            If eddColumn.Format.Trim.Length > 0 Then
                timePattern = eddColumn.Format.Trim
            Else
                timePattern = EarthSoft.Common.Resources.CurrentCulture.DateTimeFormat.LongTimePattern
            End If
        Else
            timePattern = EarthSoft.Common.Resources.CurrentCulture.DateTimeFormat.LongTimePattern
        End If

        ' Date and time are joined with one space and parsed against the joined patterns. For
        ' example, "03/05/2020" and "14:30" with formats "MM/dd/yyyy" and "HH:mm" give 2020-03-05
        ' 14:30.
        If DateTime.TryParseExact(String.Format("{0} {1}", eddRow(dateColumn).ToString, eddRow(timeColumn)), String.Format("{0} {1}", datePattern, timePattern), EarthSoft.Common.Resources.CurrentCulture, DateTimeStyles.None, newDateTime) = True Then
            Return newDateTime
        Else
            Return Nothing
        End If
    End Function

    Public Function ERR71(ByVal e As DataColumnChangeEventArgs) As Object
        Dim afDataRow As DataRow
        afDataRow = e.Row

        ' Rows whose first column contains "#" are skipped and keep any earlier ERR_107.
        If afDataRow(0).ToString.Contains("#") Then Exit Function
        ' An empty or unreadable collection date has no year to compare, so it clears error 107.
        If Not DateTime.TryParse(afDataRow("Collection_Date").ToString, Nothing) Then
            RemoveError(e.Row, e.Row.Table.Columns("Collection_Date"), EddErrors.ERR_107)
            Exit Function
        End If

        ' The date is normalized to the invariant form yyyy-MM-dd, so the year is characters 0 to
        ' 3 and month-day starts at index 5. For example, "2021-07-14" gives "2021" and "07-14".
        Dim collectionDate = DateTime.Parse(afDataRow("Collection_Date").ToString).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        Dim sampleName = afDataRow("Lab_Sample_ID").ToString
        Dim sysLocCode = afDataRow("PS_Code").ToString
        Dim casnRN = afDataRow("Analyte_Code").ToString
        Dim year = collectionDate.Substring(0, 4)
        Dim month_and_day = collectionDate.Substring(5, collectionDate.Length - 5)
        Dim lab_cert_id = afDataRow("lab_elap_certid").ToString

        ' Every non-matching history row clears the error, and the first match sets it and stops
        ' the loop. The result is an error only if some row matches, and an empty sampleHistory
        ' leaves the earlier state as it was.
        For Each dt_row As DataRow In sampleHistory.Rows

            Dim dt_collectionDate = DateTime.Parse(dt_row("sample_date").ToString).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            Dim dt_sampleName = dt_row("sample_name").ToString
            Dim dt_sysLocCode = dt_row("sys_loc_code").ToString
            Dim dt_casnRN = dt_row("cas_rn_var").ToString
            Dim dt_year = dt_collectionDate.Substring(0, 4)
            Dim dt_sys_sample_code As String = dt_row("sys_sample_code").Substring(0, 4)
            Dim dt_month_and_day = dt_collectionDate.Substring(5, dt_collectionDate.Length - 5)

            ' A history entry for the same sample, location and analyte in the same year but on
            ' another day marks the collection date.
            If sampleName = dt_sampleName AndAlso sysLocCode = dt_sysLocCode AndAlso casnRN = dt_casnRN AndAlso year = dt_year AndAlso month_and_day <> dt_month_and_day Then
                AddError(e.Row, e.Row.Table.Columns("Collection_Date"), EddErrors.ERR_107)
                Exit For
            ElseIf sampleName = dt_sampleName AndAlso sysLocCode = dt_sysLocCode AndAlso year = dt_year AndAlso month_and_day <> dt_month_and_day AndAlso lab_cert_id = dt_sys_sample_code Then
                AddError(e.Row, e.Row.Table.Columns("Collection_Date"), EddErrors.ERR_107)
                Exit For
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Collection_Date"), EddErrors.ERR_107)
            End If

        Next

    End Function

    Friend Sub ERR72(ByVal e As DataColumnChangeEventArgs)
        ' sys_loc_code must end with "DST_LCR" with Analyte_Code
        ' '1022' or '1030'
        'Error Code: "Sample ID must be DST_LCR with analyte code 1022 or 1030"
        If e.Row.Item("PS_Code").ToString.EndsWith("DST_LCR") AndAlso _
            e.Row.Item("Analyte_Code") <> "1022" AndAlso e.Row.Item("Analyte_Code") <> "1030" Then
            ' EndsWith is case-sensitive, so a PS_Code ending "dst_lcr" is not checked. For
            ' example, "X_DST_LCR" with analyte 1040 is flagged, while with 1030 it is cleared.
            AddError(e.Row, e.Row.Table.Columns("PS_Code"), EddErrors.ERR_108)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("PS_Code"), EddErrors.ERR_108)
        End If
    End Sub


    ' Custom code for Sheet 7 - Chem Rads
    Public Overrides Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' e is late-bound. The edited cell's row object is a DataRowView, and the name of its
        ' view's table picks the handler.
        Dim tableName As String = CType(e.cell.row.listObject, DataRowView).DataView.Table.TableName

        ' Only edits to the Chems_Rads table start a refresh; edits to other tables do nothing
        ' here.
        If tableName = Chems_Rads.TableName Then
            Chems_Rads_Refresh(sender, e, edp)
        End If

    End Sub

End Class
