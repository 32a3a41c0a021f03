' Cross-field validation rules for rows of a lab analytical results table. Each rule takes the row
' from a column-change event and adds or removes one error code on named columns of that row.
' Every branch of every rule ends in AddError or RemoveError for the columns it owns, so
' re-running a rule after any edit brings its flags up to date instead of only adding them. Many
' rules query reference tables, held in dbTables or in the format definition's package, through
' DataTable.Select filter strings. They double single quotes in row values so codes containing
' apostrophes do not break the filter syntax. CombineDate turns a date column plus an optional
' time column into a Date for the future-date and collection-order checks, and GetParamRow picks
' the action-level row that ERR21 compares against.
Imports EarthSoft.EDP
Imports EarthSoft.Common


Partial Public Class CA_SDWIS_Lab_Analytical_Data_Handler
    Inherits EddCustomHandler
#Region "Global Variables"
#End Region
    '************************** Check for Result and units both need to be populated ******************************
    Friend Sub ERR08(ByVal e As DataColumnChangeEventArgs)
        'cross-field validation check to check that the result*, result_units*, less_than_indicator, and detection_limit_indicator are populated correctly.
        'if less_than_indicator = N or is null, then result and result_units should be populated (not null/empty) 

        Dim dRow As DataRow = e.Row

        ' ~~~~~~~~~~~~~~~ if "Less_Than_Indicator" = N or null...~~~~~~~~~~~~~~~~~ 
        'start with "ERR08" error checking 
        If (dRow.IsNull("Less_Than_Indicator") OrElse Utilities.String.ToUpper(dRow("Less_Than_Indicator")) = "N") AndAlso _
            dRow.Item("Composite_YN").ToString.ToUpperInvariant() <> "Y" AndAlso dRow.Item("Composite_Parent_YN").ToString.ToUpperInvariant() <> "N" Then
            'then it is required that both "Result"  & "Result_Units" are populated
            If dRow.IsNull("Result") Then
                ' Reached only when the less-than indicator is N or null, Composite_YN is not Y
                ' and Composite_Parent_YN is not N. A null cell's ToString is empty, so a row with
                ' both composite flags null passes both tests and must carry a result. Any row
                ' with Composite_YN = Y or Composite_Parent_YN = N is exempt.
                Me.AddError(e.Row, e.Row.Table.Columns("Result"), EarthSoft.EDP.EddErrors.ERR08)
            Else : Me.RemoveError(e.Row, e.Row.Table.Columns("Result"), EarthSoft.EDP.EddErrors.ERR08)
            End If
            ' Each column is tested separately, so a row with a result but no units ends with
            ' ERR08 on Result_Units only and the Result flag cleared.
            If dRow.IsNull("Result_Units") Then
                Me.AddError(e.Row, e.Row.Table.Columns("Result_Units"), EarthSoft.EDP.EddErrors.ERR08)
            Else : Me.RemoveError(e.Row, e.Row.Table.Columns("Result_Units"), EarthSoft.EDP.EddErrors.ERR08)
            End If
        Else
            ' ~~~~~~~~~~~~~~~ if "Less_than_indicator" = Y, equivalents or anything else...~~~~~~~~~~~~~~~~~ 
            'then it is NOT required that both "Result", & "Result_Units" are populated
            Me.RemoveError(e.Row, e.Row.Table.Columns("Result"), EarthSoft.EDP.EddErrors.ERR08)
            ' Clearing both here matters when the indicator is later changed to Y; without it, an
            ' ERR08 set while the indicator was N would stay on the row.
            Me.RemoveError(e.Row, e.Row.Table.Columns("Result_Units"), EarthSoft.EDP.EddErrors.ERR08)
        End If
    End Sub

    '************************** Check if analysis date is in the future **********************************
    Friend Sub ERR09(ByVal e As DataColumnChangeEventArgs, ByVal date_field As String, ByVal time_field As String)
        Dim dRow As DataRow = e.Row

        'check if analysis date is in the future
        Dim analysis_datetime As Object = CombineDate(e.Row, date_field, time_field)
        ' CombineDate yields Nothing for a null or unparseable date, so such rows get no ERR09 and
        ' have any earlier one cleared. The comparison is against local Date.Now, so a value even
        ' a minute ahead of the current clock is flagged. CompareTo is called late bound on the
        ' Object, which the TypeOf test has confirmed is a Date.
        If analysis_datetime IsNot Nothing AndAlso TypeOf analysis_datetime Is Date AndAlso analysis_datetime.CompareTo(Date.Now) > 0 Then
            'Analysis_Date cannot be in the future
            Me.AddError(e.Row, dRow.Table.Columns(date_field), EarthSoft.EDP.EddErrors.ERR09)
            ' Both the date and time columns are flagged because the compared value is built from
            ' both of them.
            Me.AddError(e.Row, dRow.Table.Columns(time_field), EarthSoft.EDP.EddErrors.ERR09)
        Else
            Me.RemoveError(e.Row, dRow.Table.Columns(date_field), EarthSoft.EDP.EddErrors.ERR09)
            Me.RemoveError(e.Row, dRow.Table.Columns(time_field), EarthSoft.EDP.EddErrors.ERR09)
        End If
    End Sub
    '**************************************** Combine Date In Future test (ERR09) ******************************************
    Public Function CombineDate(ByVal eddRow As DataRow, ByVal dateColumn As String, ByVal timeColumn As String) As Object
        ' The null check sits outside the Try, so only exceptions raised after it are turned into
        ' Nothing below. A null date returns Nothing whatever the time column holds.
        If eddRow.IsNull(dateColumn) Then Return Nothing

        Try
            Dim datePattern As String
            ' A column's own Format wins only when the column is an EddColumn with a non-blank
            ' format; otherwise the current culture's short date pattern from the shared resources
            ' is used.
            If TypeOf eddRow.Table.Columns(dateColumn) Is EddColumn AndAlso CType(eddRow.Table.Columns(dateColumn), EddColumn).Format.Trim().Length > 0 Then
                datePattern = CType(eddRow.Table.Columns(dateColumn), EddColumn).Format.Trim()
            Else
                datePattern = EarthSoft.Common.Resources.CurrentCulture.DateTimeFormat.ShortDatePattern
            End If

            Dim timePattern As String
            ' The same choice is made for the time pattern, falling back to the culture's long
            ' time pattern; an empty time column name skips the column lookup entirely.
            If timeColumn.Length > 0 AndAlso TypeOf eddRow.Table.Columns(timeColumn) Is EddColumn AndAlso CType(eddRow.Table.Columns(timeColumn), EddColumn).Format.Trim().Length > 0 Then
                timePattern = CType(eddRow.Table.Columns(timeColumn), EddColumn).Format.Trim()
            Else
                timePattern = EarthSoft.Common.Resources.CurrentCulture.DateTimeFormat.LongTimePattern
            End If

            ' When the time column is absent from the table or null, only the date text is parsed,
            ' and the time pattern chosen above goes unused.
            If Not eddRow.Table.Columns.Contains(timeColumn) OrElse eddRow.IsNull(timeColumn) Then
                Dim newDate As Date
                ' TryParseExact needs the text to match the pattern exactly. With a pattern of MM
                ' a single-digit month such as 3 fails while 03 matches, and a failure returns
                ' Nothing rather than raising an error.
                If Date.TryParseExact(String.Format("{0}", eddRow(dateColumn).ToString), _
                     datePattern, EarthSoft.Common.Resources.CurrentCulture, System.Globalization.DateTimeStyles.None, newDate) Then

                    Return newDate
                Else
                    Return Nothing
                End If
            Else
                Dim newDate As Date
                ' Date and time text are joined with one space and parsed against the two patterns
                ' joined the same way. For example, formats MM/dd/yyyy and HH:mm give the pattern
                ' "MM/dd/yyyy HH:mm", so a time written with seconds would not parse.
                If Date.TryParseExact(String.Format("{0} {1}", eddRow(dateColumn).ToString, eddRow(timeColumn)), _
                     String.Format("{0} {1}", datePattern, timePattern), EarthSoft.Common.Resources.CurrentCulture, System.Globalization.DateTimeStyles.None, newDate) Then

                    Return newDate
                Else
                    Return Nothing
                End If
            End If
        Catch ex As Exception
            ' Any exception raised while reading formats or parsing is swallowed and reported as
            ' Nothing, the same result callers see for text that does not parse.
            Return Nothing
        End Try
    End Function

    '************************************ Check for the presence of Reporting Level and Reporting Level units. *********************************
    Private Sub ERR10(ByVal e As DataColumnChangeEventArgs)
        Dim dRow As DataRow = e.Row
        ' When exactly one of the pair is populated, the empty column is flagged and the filled
        ' one cleared; both empty or both filled clears both. For example, a Reporting_Level of
        ' 0.5 with no units puts ERR10 on Reporting_Level_Units only.
        If dRow.IsNull("Reporting_Level_Units") AndAlso Not dRow.IsNull("Reporting_Level") Then
            Me.AddError(e.Row, e.Row.Table.Columns("Reporting_Level_Units"), EarthSoft.EDP.EddErrors.ERR10)
            Me.RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR10)
        ElseIf dRow.IsNull("Reporting_Level") AndAlso Not dRow.IsNull("Reporting_Level_Units") Then
            Me.AddError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR10)
            Me.RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level_Units"), EarthSoft.EDP.EddErrors.ERR10)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR10)
            Me.RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level_Units"), EarthSoft.EDP.EddErrors.ERR10)
        End If

    End Sub

    '******************************************* Check for result and result_units *************************************
    Private Sub ERR11(ByVal e As DataColumnChangeEventArgs)
        Dim dRow As DataRow = e.Row
        ' Applies the same one-without-the-other rule as ERR10 to Result and Result_Units with
        ' ERR11. Unlike ERR08, it ignores the less-than indicator and the composite flags.
        If dRow.IsNull("Result_Units") AndAlso Not dRow.IsNull("Result") Then
            Me.AddError(e.Row, e.Row.Table.Columns("Result_Units"), EarthSoft.EDP.EddErrors.ERR11)
            Me.RemoveError(e.Row, e.Row.Table.Columns("Result"), EarthSoft.EDP.EddErrors.ERR11)
        ElseIf dRow.IsNull("Result") AndAlso Not dRow.IsNull("Result_Units") Then
            Me.AddError(e.Row, e.Row.Table.Columns("Result"), EarthSoft.EDP.EddErrors.ERR11)
            Me.RemoveError(e.Row, e.Row.Table.Columns("Result_Units"), EarthSoft.EDP.EddErrors.ERR11)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Result"), EarthSoft.EDP.EddErrors.ERR11)
            Me.RemoveError(e.Row, e.Row.Table.Columns("Result_Units"), EarthSoft.EDP.EddErrors.ERR11)
        End If
    End Sub

    '********************************************** Reporting Level exception **************************************************
    Private Sub ERR12(ByVal e As DataColumnChangeEventArgs)
        Dim dRow As DataRow = e.Row
        ' The rule applies only to a radionuclide analyte (its code is in radList) whose
        ' Reporting_Level is empty, and only when the action-level table is loaded. Any other row
        ' has ERR12 cleared.
        If Me.dbTables.Tables.Contains("dt_action_level_parameter") _
            AndAlso Not dRow.IsNull("Analyte_Code") _
            AndAlso dRow.IsNull("Reporting_Level") _
            AndAlso radList.Contains(dRow("Analyte_Code")) Then
            ' A missing reporting level is allowed only when the action-level table holds a
            ' CA_Radionuclide_MDA95_Exception row for this analyte and method. With no method on
            ' the row the lookup is not tried, and the error is raised.
            If Not dRow.IsNull("Analysis_Method_Code") AndAlso Me.dbTables.Tables("dt_action_level_parameter").Select(String.Format("param_code = '{0}' and analytic_method = '{1}' and action_level_code = '{2}'", dRow("Analyte_Code").ToString.Replace("'", "''"), dRow("Analysis_Method_Code").ToString.Replace("'", "''"), "CA_Radionuclide_MDA95_Exception")).Length > 0 Then
                Me.RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR12)
            Else
                Me.AddError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR12)
            End If
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR12)
        End If
    End Sub

    '******************************************* radiological error value **************************************************
    Private Sub ERR13(ByVal e As DataColumnChangeEventArgs)
        Dim dRow As DataRow = e.Row
        ' Has the same structure as ERR12, but for an empty Radiological_Count_Error on a
        ' radionuclide analyte. The CA_Radionuclide_CountingError_Exception code grants the
        ' exemption, and ERR66 is the flag placed on that column.
        If Me.dbTables.Tables.Contains("dt_action_level_parameter") _
             AndAlso Not dRow.IsNull("Analyte_Code") _
             AndAlso dRow.IsNull("Radiological_Count_Error") _
             AndAlso radList.Contains(dRow("Analyte_Code")) Then
            If Not dRow.IsNull("Analysis_Method_Code") AndAlso Me.dbTables.Tables("dt_action_level_parameter").Select(String.Format("param_code = '{0}' and analytic_method = '{1}' and action_level_code = '{2}'", dRow("Analyte_Code").ToString.Replace("'", "''"), dRow("Analysis_Method_Code").ToString.Replace("'", "''"), "CA_Radionuclide_CountingError_Exception")).Length > 0 Then
                Me.RemoveError(e.Row, e.Row.Table.Columns("Radiological_Count_Error"), EDDErrors.ERR66)
            Else
                Me.AddError(e.Row, e.Row.Table.Columns("Radiological_Count_Error"), EDDErrors.ERR66)
            End If
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Radiological_Count_Error"), EDDErrors.ERR66)
        End If
    End Sub

    '********************************************** Radiological error value exception ***********************************
    Private Sub ERR14(ByVal e As DataColumnChangeEventArgs)
        Dim dRow As DataRow = e.Row
        ' Runs only when a counting error is present, the analyte code is set, the row is not a
        ' comment row and the action-level table is loaded; otherwise ERR14 is cleared.
        If Me.dbTables.Tables.Contains("dt_action_level_parameter") _
            AndAlso Not dRow.IsNull("Analyte_Code") _
            AndAlso Not dRow.IsNull("Radiological_Count_Error") _
            AndAlso Not _eddFormatDefinition.IsCommentRow(e.Row) Then           'do not run this validation check on comment rows
            ' A counting error supplied for an analyte outside radList is flagged outright.
            If Not radList.Contains(dRow("Analyte_Code")) Then
                Me.AddError(e.Row, e.Row.Table.Columns("Radiological_Count_Error"), EarthSoft.EDP.EddErrors.ERR14)
                'Ok, the analyte does NOT match a radionuclide
            ElseIf Not dRow.IsNull("Analysis_Method_Code") AndAlso Me.dbTables.Tables("dt_action_level_parameter").Select(String.Format("param_code = '{0}' and analytic_method = '{1}' and action_level_code = '{2}'", dRow("Analyte_Code").Replace("'", "''"), dRow("Analysis_Method_Code").Replace("'", "''"), "CA_Radionuclide_CountingError_Exception")).Length > 0 Then
                ' For a radionuclide, a counting error is also flagged when a CountingError
                ' exception row exists for this analyte and method. This is the reverse of ERR13,
                ' which demands the value when no such row exists.
                Me.AddError(e.Row, e.Row.Table.Columns("Radiological_Count_Error"), EarthSoft.EDP.EddErrors.ERR14)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("Radiological_Count_Error"), EarthSoft.EDP.EddErrors.ERR14)
            End If
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Radiological_Count_Error"), EarthSoft.EDP.EddErrors.ERR14)
        End If
    End Sub

    '********************************************  check if analysis date is before the collection date ******************************
    Friend Sub ERR15(ByVal e As DataColumnChangeEventArgs, ByVal date_field As String, ByVal time_field As String)
        Dim dRow As DataRow = e.Row

        'check if Sample Collection date is after the analysis date
        Dim analysis_datetime As Object = CombineDate(e.Row, date_field, time_field)
        ' The collection side is always read from the Collection_Date and Collection_Time columns,
        ' while the analysis side uses the column names passed in.
        Dim collection_datetime As Object = CombineDate(e.Row, "Collection_Date", "Collection_Time")
        ' Both values must parse; if either is Nothing the flags are cleared. Only a collection
        ' strictly later than the analysis is flagged, so equal timestamps pass, and the code
        ' placed is ERR06.
        If analysis_datetime IsNot Nothing AndAlso TypeOf analysis_datetime Is Date AndAlso collection_datetime IsNot Nothing AndAlso TypeOf collection_datetime Is Date AndAlso collection_datetime.CompareTo(analysis_datetime) > 0 Then
            'Analysis_Date Cannot be before the Collection_Date
            Me.AddError(e.Row, dRow.Table.Columns(date_field), EarthSoft.EDP.EddErrors.ERR06)
            Me.AddError(e.Row, dRow.Table.Columns(time_field), EarthSoft.EDP.EddErrors.ERR06)
        Else
            Me.RemoveError(e.Row, dRow.Table.Columns(date_field), EarthSoft.EDP.EddErrors.ERR06)
            Me.RemoveError(e.Row, dRow.Table.Columns(time_field), EarthSoft.EDP.EddErrors.ERR06)
        End If
    End Sub
    '***************************************** Analyte result unit combination (ERR16) *****************************************
    Friend Sub ERR16(ByVal e As DataColumnChangeEventArgs)
        Dim dRow As DataRow = e.Row
        ' A row with analyte and units set must match a CA_Analyte_Result_Unit row on param_code
        ' and unit, or ERR16 goes on Result_Units. The Select runs only after the null and
        ' comment-row tests pass, because AndAlso stops at the first false operand.
        If Not dRow.IsNull("Analyte_Code") AndAlso Not dRow.IsNull("Result_Units") AndAlso Not _eddFormatDefinition.IsCommentRow(e.Row) _
            AndAlso Me.dbTables.Tables("dt_action_level_parameter").Select(String.Format("param_code = '{0}' and unit = '{1}' and action_level_code = '{2}' ", dRow("Analyte_Code").ToString.Replace("'", "''"), dRow("Result_Units").ToString.Replace("'", "''"), "CA_Analyte_Result_Unit")).Length = 0 Then
            Me.AddError(e.Row, e.Row.Table.Columns("Result_Units"), EarthSoft.EDP.EddErrors.ERR16)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Result_Units"), EarthSoft.EDP.EddErrors.ERR16)
        End If
    End Sub

    '*************************************** Method/Analyte combination (ERR17) ***********************************
    Friend Sub ERR17(ByVal e As DataColumnChangeEventArgs)
        Dim dRow As DataRow = e.Row
        ' Uses the same CA_Analyte_Result_Unit rows as ERR16 but matches analytic_method instead
        ' of unit. Both columns are flagged, since either may be the one to change.
        If Not dRow.IsNull("Analyte_Code") AndAlso Not dRow.IsNull("Analysis_Method_Code") AndAlso Not _eddFormatDefinition.IsCommentRow(e.Row) _
            AndAlso Me.dbTables.Tables("dt_action_level_parameter").Select(String.Format("param_code = '{0}' and analytic_method = '{1}' and action_level_code = '{2}' ", dRow("Analyte_Code").ToString.Replace("'", "''"), dRow("Analysis_Method_Code").ToString.Replace("'", "''"), "CA_Analyte_Result_Unit")).Length = 0 Then
            Me.AddError(e.Row, e.Row.Table.Columns("Analysis_Method_Code"), EarthSoft.EDP.EddErrors.ERR17)
            Me.AddError(e.Row, e.Row.Table.Columns("Analyte_Code"), EarthSoft.EDP.EddErrors.ERR17)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Analysis_Method_Code"), EarthSoft.EDP.EddErrors.ERR17)
            Me.RemoveError(e.Row, e.Row.Table.Columns("Analyte_Code"), EarthSoft.EDP.EddErrors.ERR17)
        End If
    End Sub

    '********************************************************** If Reporting Level Analyte (RDL_Analyte_Code) has missing a Reporting_Level or Reporting_Level_Units or both then requires an Action_Level_Exception record and should error when a record is missing******************************************************
    Friend Sub ERR18(ByVal e As DataColumnChangeEventArgs)
        Dim dRow As DataRow = e.Row
        ' Reporting level and units are required only for analytes with no
        ' CA_ReportingLevel_Exception row. An analyte with such a row, an empty analyte code, a
        ' comment row or a missing table all clear ERR66 on both columns.
        If Me.dbTables.Tables.Contains("dt_action_level_parameter") AndAlso Not _eddFormatDefinition.IsCommentRow(e.Row) _
             AndAlso Not dRow.IsNull("Analyte_Code") _
             AndAlso Me.dbTables.Tables("dt_action_level_parameter").Select(String.Format("param_code='{0}' and action_level_code='CA_ReportingLevel_Exception'", dRow("Analyte_Code").ToString.Replace("'", "''"))).Length = 0 Then
            'if composite sample and not a parent
            If dRow.Item("Composite_YN").ToString.ToUpperInvariant = "Y" AndAlso dRow.Item("Composite_Parent_YN").ToString.ToUpperInvariant = "N" Then
                ' A composite child (Composite_YN = Y, Composite_Parent_YN = N) is exempt even
                ' without an exception row, so both flags are cleared.
                Me.RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR66)
                Me.RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level_Units"), EarthSoft.EDP.EddErrors.ERR66)
            Else
                'else regular sample
                If dRow.IsNull("Reporting_Level") Then
                    ' For any other row each column is checked on its own; for example, a level of
                    ' 2 with no units flags only Reporting_Level_Units.
                    Me.AddError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR66)
                Else
                    Me.RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR66)
                End If
                If dRow.IsNull("Reporting_Level_Units") Then
                    Me.AddError(e.Row, e.Row.Table.Columns("Reporting_Level_Units"), EarthSoft.EDP.EddErrors.ERR66)
                Else
                    Me.RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level_Units"), EarthSoft.EDP.EddErrors.ERR66)
                End If
            End If
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR66)
            Me.RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level_Units"), EarthSoft.EDP.EddErrors.ERR66)
        End If
    End Sub

    '**************************** Date Between Lab Cert Effective and Expiration Dates ****************************
    Friend Sub ERR19(ByVal e As DataColumnChangeEventArgs, ByVal date_field As String, ByVal time_field As String)
        Dim dRow As DataRow = e.Row
        Dim cert_effective_date As Date
        Dim cert_expire_date As Date
        Dim lab_ELAP_CertID As Integer
        ' A null or non-numeric Lab_ELAP_CertID fails Integer.TryParse, and the rule clears its
        ' flags. Because the parsed value is an Integer, it goes into the filter unquoted.
        If Me.dbTables.Tables.Contains("dt_sdwis_lab_cert") AndAlso Integer.TryParse(dRow("Lab_ELAP_CertID").ToString, lab_ELAP_CertID) Then
            Dim drows As DataRow() = Me.dbTables.Tables("dt_sdwis_lab_cert").Select(String.Format("certificate_num={0}", lab_ELAP_CertID))
            If drows.Length > 0 Then
                'expiration date
                cert_effective_date = GetParsedDate(e.Row, date_field, time_field)
                ' Only the first matching certificate row is used, and its expiration_date is
                ' converted with CDate. cert_effective_date holds the row's own date from
                ' date_field and time_field as returned by GetParsedDate.
                cert_expire_date = CDate(drows(0)("expiration_date"))
                'dates in order
                If (Not dRow.IsNull(date_field) OrElse Not dRow.IsNull(time_field)) AndAlso cert_effective_date.CompareTo(cert_expire_date) > 0 Then
                    ' Flagged when either field is populated and the row's date falls strictly
                    ' after the certificate's expiration; a date equal to the expiration passes.
                    Me.AddError(e.Row, dRow.Table.Columns(date_field), EarthSoft.EDP.EddErrors.ERR19)
                    Me.AddError(e.Row, dRow.Table.Columns(time_field), EarthSoft.EDP.EddErrors.ERR19)
                Else
                    Me.RemoveError(e.Row, dRow.Table.Columns(date_field), EarthSoft.EDP.EddErrors.ERR19)
                    Me.RemoveError(e.Row, dRow.Table.Columns(time_field), EarthSoft.EDP.EddErrors.ERR19)
                End If
            Else
                Me.RemoveError(e.Row, dRow.Table.Columns(date_field), EarthSoft.EDP.EddErrors.ERR19)
                Me.RemoveError(e.Row, dRow.Table.Columns(time_field), EarthSoft.EDP.EddErrors.ERR19)
            End If
        Else
            Me.RemoveError(e.Row, dRow.Table.Columns(date_field), EarthSoft.EDP.EddErrors.ERR19)
            Me.RemoveError(e.Row, dRow.Table.Columns(time_field), EarthSoft.EDP.EddErrors.ERR19)
        End If
    End Sub

    '************************** Is a valid public system code  *****************************
    Friend Sub ERR20(ByVal e As DataColumnChangeEventArgs)
        Dim dRow As DataRow = e.Row
        ' PS_Code must appear as equis_sys_loc_code in the water-system table. A missing table, an
        ' empty code or a comment row clears ERR20 instead.
        If Me.dbTables.Tables.Contains("dt_sdwis_water_system") AndAlso Not dRow.IsNull("PS_Code") _
            AndAlso Not _eddFormatDefinition.IsCommentRow(e.Row) _
            AndAlso Me.dbTables.Tables("dt_sdwis_water_system").Select(String.Format("equis_sys_loc_code = '{0}'", dRow("PS_Code").ToString.Replace("'", "''"))).Length = 0 Then
            Me.AddError(e.Row, e.Row.Table.Columns("PS_Code"), EarthSoft.EDP.EddErrors.ERR20)
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("PS_Code"), EarthSoft.EDP.EddErrors.ERR20)
        End If
    End Sub

    '*************************** parameter <= lookup table Reporting_Level ********************************
    Friend Sub ERR21(ByVal e As DataColumnChangeEventArgs)
        Dim dRow As DataRow = e.Row
        Dim rdl As Double
        ' A reporting level that does not parse as a number, or a row missing analyte, units or
        ' method, or an analyte with no mapping, clears both limit flags.
        If Me.dbTables.Tables.Contains("dt_action_level_parameter") AndAlso Not dRow.IsNull("Reporting_Level") AndAlso Double.TryParse(dRow("Reporting_Level"), rdl) _
            AndAlso Not dRow.IsNull("Analyte_Code") _
            AndAlso Not dRow.IsNull("Reporting_Level_Units") _
            AndAlso Not dRow.IsNull("Analysis_Method_Code") _
            AndAlso Not _eddFormatDefinition.IsCommentRow(e.Row) Then
            ' limit and limit2 receive the parsed action or warning level from whichever lookup
            ' row applies.
            Dim limit As Double
            Dim limit2 As Double
            ' The reported units are kept as text, both to compare with the lookup row's unit and
            ' to find a conversion factor.
            Dim standardUnit As String = dRow("Reporting_Level_Units").ToString
            ' The SDWIS analyte code is mapped to a cas_rn through rt_analyte_var rows whose
            ' var_system is SDWIS_Analyte_Code. Only the first mapping row is used; with none,
            ' both codes are cleared.
            Dim analyteVarRows As DataRow() = _eddFormatDefinition.package.Tables("rt_analyte_var").Select(String.Format("cas_rn_var = '{0}' and var_system = '{1}'", dRow("Analyte_Code").ToString.Replace("'", "''"), "SDWIS_Analyte_Code"))
            If analyteVarRows.Length > 0 Then
                ' GetParamRow matches the action-level code with LIKE and wildcards on both sides,
                ' so the "SDWA MCL" lookup can also return a row coded "SDWA MCL WITH WARNING
                ' LEVEL". The If chain below tries the warning-level row first, then the MCL row,
                ' then the secondary MCL row, and uses only one of them.
                Dim lookupRow As DataRow = GetParamRow(analyteVarRows(0)("cas_rn").ToString, dRow("Analysis_Method_Code").ToString, "SDWA MCL")
                Dim lookupRow2 As DataRow = GetParamRow(analyteVarRows(0)("cas_rn").ToString, dRow("Analysis_Method_Code").ToString, "SDWIS 2ND MCL")
                Dim lookupRowSDWAWarning As DataRow = GetParamRow(analyteVarRows(0)("cas_rn").ToString, dRow("Analysis_Method_Code").ToString, "SDWA MCL WITH WARNING LEVEL")
                If lookupRowSDWAWarning IsNot Nothing Then
                    ' Case 1
                    'the Reporting_Level is compared to the Action_Level in the lookup.  If Reporting_Level is > the Lookup Action_Level, then error ERR44 is assigned
                    ' Case 2
                    ' if Reporting_Level <= Action_Level and > the warning level, then error ERR45 is assigned.
                    If standardUnit <> lookupRowSDWAWarning("unit").ToString Then
                        ' When units differ, the reporting level is multiplied by the factor from
                        ' rt_unit_conversion_factor for this reported and target unit pair. For
                        ' example, a level of 500 with a stored factor of 0.001 becomes 0.5 before
                        ' comparison. With no factor row the level is compared unconverted, and a
                        ' factor that is not numeric makes Double.Parse throw out of the rule.
                        Dim convFactorRows As DataRow() = _eddFormatDefinition.package.Tables("rt_unit_conversion_factor").Select(String.Format("reported_unit='{0}' and target_unit='{1}'", standardUnit.Replace("'", "''"), lookupRowSDWAWarning("unit").ToString.Replace("'", "''")))
                        If convFactorRows.Length > 0 Then
                            Dim convFactor As Double = Double.Parse(convFactorRows(0)("conversion_factor").ToString)
                            rdl *= convFactor
                        End If
                    End If
                    ' Worked case with an action level of 10 and a warning level of 8: a converted
                    ' level of 12 gets ERR44, 9 gets ERR45, and 8 or lower gets neither. A
                    ' non-numeric action level skips straight to the warning comparison. Each
                    ' outcome clears the other code, so at most one of the two remains.
                    If Double.TryParse(lookupRowSDWAWarning("action_level").ToString, limit) AndAlso rdl > limit Then
                        Me.AddError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR44)
                        Me.RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR45)
                    ElseIf Double.TryParse(lookupRowSDWAWarning("warning_level").ToString, limit) AndAlso rdl > limit Then
                        Me.AddError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR45)
                        Me.RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR44)
                    Else
                        Me.RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR44)
                        Me.RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR45)
                    End If
                ElseIf lookupRow IsNot Nothing Then
                    '**************************************************************************************************************************************
                    '****** Not checking Reporting_Level_Analyte. Instead, checking "Analyte_Code" & "Analysis_Method_Code" against lookup. 
                    '****** All charted analytes must pass SDWA MCL check by Analyte_Code & Analysis_Method_Code / Lookup PARAM_CODE & ANALYTIC_METHOD. 
                    '****** Check is for "is reporting level > SDWA MCL". 
                    '****** If "yes", then ERR44. If "no", then presuming check will have passed.
                    '****** So, ERR44 is safe to use now even though name would suggest otherwise
                    If standardUnit <> lookupRow("unit").ToString Then
                        ' Applies the same conversion as in the warning branch, against the MCL
                        ' row's unit.
                        Dim convFactorRows As DataRow() = _eddFormatDefinition.package.Tables("rt_unit_conversion_factor").Select(String.Format("reported_unit='{0}' and target_unit='{1}'", standardUnit.Replace("'", "''"), lookupRow("unit").ToString.Replace("'", "''")))
                        If convFactorRows.Length > 0 Then
                            Dim convFactor As Double = Double.Parse(convFactorRows(0)("conversion_factor").ToString)
                            rdl *= convFactor
                        End If
                    End If
                    ' Exceeding the MCL action level gives ERR44. At or below it, or when the
                    ' action level is not numeric, both codes are cleared.
                    If Double.TryParse(lookupRow("action_level").ToString, limit) AndAlso rdl > limit Then
                        Me.AddError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR44)
                        Me.RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR45)
                    Else
                        Me.RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR44)
                        Me.RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR45)
                    End If
                ElseIf lookupRow2 IsNot Nothing Then
                    If standardUnit <> lookupRow2("unit").ToString Then
                        ' Applies the same conversion, against the secondary MCL row's unit.
                        Dim convFactorRows As DataRow() = _eddFormatDefinition.package.Tables("rt_unit_conversion_factor").Select(String.Format("reported_unit='{0}' and target_unit='{1}'", standardUnit.Replace("'", "''"), lookupRow2("unit").ToString.Replace("'", "''")))
                        If convFactorRows.Length > 0 Then
                            Dim convFactor As Double = Double.Parse(convFactorRows(0)("conversion_factor").ToString)
                            rdl *= convFactor
                        End If
                    End If
                    ' Exceeding a secondary MCL gives ERR45 rather than ERR44. This branch is
                    ' reached only when neither a warning-level row nor an MCL row was found.
                    If Double.TryParse(lookupRow2("action_level").ToString, limit2) AndAlso rdl > limit2 Then
                        Me.AddError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR45)
                        Me.RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR44)
                    Else
                        Me.RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR44)
                        Me.RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR45)
                    End If
                Else
                    ' No action-level row of any of the three kinds for this analyte and method
                    ' clears both codes.
                    Me.RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR44)
                    Me.RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR45)
                End If
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR44)
                Me.RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR45)
            End If
        Else
            Me.RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR44)
            Me.RemoveError(e.Row, e.Row.Table.Columns("Reporting_Level"), EarthSoft.EDP.EddErrors.ERR45)
        End If
    End Sub

    ''' <summary>
    ''' Finds the action-level row for a parameter and method. Rows must have a non-null
    ''' action_level, an exact param_code, an action_level_code containing the given text, and
    ''' either the same analytic_method or none. Rows with no method act as method-independent
    ''' defaults.
    ''' </summary>
    Private Function GetParamRow(ByVal paramCode As String, ByVal analyticMethod As String, ByVal actionLevelCode As String) As DataRow
        Dim lookupRows As DataRow() = Me.dbTables.Tables("dt_action_level_parameter").Select(String.Format("action_level_code like '%{2}%' and action_level is not null and param_code = '{0}' and (analytic_method = '{1}' or analytic_method is null)", paramCode.Replace("'", "''"), analyticMethod.Replace("'", "''"), actionLevelCode.Replace("'", "''")))
        If lookupRows.Length > 0 Then
            For Each row As DataRow In lookupRows
                ' A row naming the requested method, compared case-insensitively, is preferred
                ' over a default. For example, with rows for method M1 and for no method, asking
                ' for M1 returns the M1 row and asking for M2 returns the default.
                If row("analytic_method").ToString.ToLowerInvariant = analyticMethod.ToLowerInvariant Then
                    Return row
                End If
            Next
            ' When no row names the method, the first row from Select is returned, in whatever
            ' order Select yields without a sort expression.
            Return lookupRows(0)
        End If
        ' Nothing means no row of this kind, and it lets the If chain in ERR21 fall through to the
        ' next kind.
        Return Nothing
    End Function
End Class
