' Supplies grid event handling and row remap functions for the CA_SDWIS lab analytical handler,
' turning each source row into facility, sample, test, euid, file and approval values. GetTestID
' calls GetFacilityId and GetSampleId, and GetSampleId calls ConcatenateSysSampleCode and
' GetFacilityId, so one row can trigger a chain of lookups. The dbFacilities cache is shared by
' both facility lookups and only ever grows with facilities found in the database. GetSampleId and
' GetTestID keep the key and result of their last lookup in fields and repeat the search only when
' the key changes, which pays off when consecutive rows share a sample or test. The file button,
' PopulatedFileFields, GetFileDate and GetFileContent work together: the button fills file columns
' in the grid, and the remaps later read them back.
Imports edstring = EarthSoft.Common.Utilities.String
Imports EarthSoft.Common.FileSystem.SDDS
Imports EarthSoft.Common.Data
Imports System.IO
Imports log4net
Imports System.Text
Imports EarthSoft.EDP
Imports EarthSoft.EDP.Forms
Imports System.Windows.Forms
Imports Infragistics.Win.UltraWinStatusBar

Partial Public Class CA_SDWIS_Lab_Analytical_Data_Handler
    Inherits EarthSoft.EDP.EddCustomHandler

#Region "declarations"

#End Region

#Region "Event Handlers"
    ''' <summary>
    ''' When UpdateCells_ERR40 is set, walks every grid row and replays AfterCellUpdate on the
    ''' Lab_Sample_ID cell of each row whose "line" value is in err40LineList. Each line number is
    ''' removed once handled, and the flag is cleared, so a later call does nothing until both are
    ''' set again.
    ''' </summary>
    Private Sub UpdateRowCells(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        If UpdateCells_ERR40 Then
            For R As Integer = 0 To (e.cell.row.band.layout.grid.rows.count - 1)
                Dim lineNum As Integer = e.Cell.Row.Band.Layout.Grid.Rows(R).Cells.Item("line").Value
                If err40LineList.Contains(lineNum) Then
                    edp.AfterCellUpdate(sender, e.Cell.Row.Band.Layout.Grid.Rows(R).Cells.Item("Lab_Sample_ID"))
                    err40LineList.Remove(lineNum)
                End If
            Next
            UpdateCells_ERR40 = False
        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick a file; the cell keeps only the file name, while the full path goes to
    ''' PopulatedFileFields to fill the row's other file columns.
    ''' </summary>
    Public Overrides Sub Grid_ClickCellButton(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

        Dim select_file As New OpenFileDialog
        With select_file
            .Title = "Select File"
            .Filter = "All Files (*.*)|*.*|PDF Files (*.pdf)|*.pdf|Image Files (*.jpg; *jpeg; *.bmp; *.png; *.gif)|*.jpg; *.jpeg; *.bmp; *.png; *.gif"
        End With
        Dim response = select_file.ShowDialog
        ' Only Cancel leaves the row untouched; any other dialog result carries on with the chosen
        ' file name.
        If response = Windows.Forms.DialogResult.Cancel Then : Exit Sub : End If

        e.Cell.Value = Path.GetFileName(select_file.FileName)
        PopulatedFileFields(e, select_file.FileName)

    End Sub

    ''' <summary>
    ''' For an existing file, sets file_type, file_date and content on the clicked row; for a
    ''' missing path, sets all three to DBNull. The content is not the file's bytes but a Base64
    ''' marker naming the path.
    ''' </summary>
    Sub PopulatedFileFields(ByVal e As Object, ByVal filename As String)
        With e.cell.row.cells
            If System.IO.File.Exists(filename) Then
                ' ~~~~~~ get file_type
                Dim col As EarthSoft.EDP.EddColumn = files.Columns("file_type")
                If col.Lookup Is Nothing Then
                    .Item("file_type").value = System.IO.Path.GetExtension(filename)
                Else
                    ' FindRows searches the lookup's sort key with the extension including its
                    ' dot, for example ".pdf"; with no match the raw extension is stored instead.
                    Dim foundRows() As DataRowView = col.Lookup.FindRows(System.IO.Path.GetExtension(filename))
                    If foundRows.Length > 0 Then
                        .Item("file_type").value = foundRows(0).Item("file_type")
                    Else
                        .Item("file_type").value = System.IO.Path.GetExtension(filename)
                    End If
                End If
                ' ~~~~~~ get file_date
                .Item("file_date").value = System.IO.File.GetCreationTime(filename)

                Try
                    Dim encoding As New UnicodeEncoding
                    ' UnicodeEncoding writes UTF-16 little-endian bytes of "edp.file::" plus the
                    ' full path. Any exception is swallowed, so content keeps its previous value.
                    .item("content").value = Convert.ToBase64String(encoding.GetBytes("edp.file::" & filename))
                Catch ex As Exception

                End Try
            Else
                .Item("file_type").value = DBNull.Value
                .Item("file_date").value = DBNull.Value
                .Item("content").value = DBNull.Value
            End If
        End With
    End Sub

    Public Overrides Sub Grid_AfterCellListCloseUp(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' The override adds nothing beyond the base behaviour.
        MyBase.Grid_AfterCellListCloseUp(sender, e, edp)      '*** call base class first
    End Sub

#End Region

#Region "Shared Functions"

    ''' <summary>
    ''' BaseHandler function to check that the value exists.
    ''' </summary>
    ''' <param name="eddRow"></param>
    ''' <param name="column"></param>
    ''' <returns></returns>
    Public Function HasValue(ByVal eddRow As Data.DataRow, ByVal column As String) As Boolean
        ' Only the column name is trimmed, not the value, so a value made only of spaces still
        ' counts as present.
        Return Not eddRow.IsNull(column.Trim)
    End Function

    Public Overrides Function RemapCode(sourceColumn As String, eddRow As DataRow, targetColumn As String, targetRow As DataRow) As String
        ' Returns the same constant for every row and column; none of the arguments are read.
        Return "CA_SDWIS"
    End Function

    ''' <summary>
    ''' Maps an SDWIS analyte code to its cas_rn through rt_analyte_var, using the first match; a
    ''' code with no mapping is returned unchanged. RemapAnalyteToCode does the reverse lookup.
    ''' </summary>
    Public Function RemapAnalyteCode(eddRow As DataRow)
        With eddRow
            Dim analytecode As String = .Item("Analyte_Code").ToString
            ' Single quotes are doubled so the code can sit inside the DataTable.Select string
            ' literal.
            Dim rows = _eddFormatDefinition.Package.Tables("rt_analyte_var").Select(String.Format("cas_rn_var = '{0}' and var_system='SDWIS_Analyte_Code'", analytecode.Replace("'", "''")))
            If rows.Length > 0 Then
                Return rows(0)!cas_rn
            Else
                Return analytecode
            End If
        End With
    End Function

    ''' <summary>
    ''' Check cache for facility, then check EDB database for facility
    ''' </summary>
    ''' <param name="eddRow"></param>
    ''' <returns></returns>
    Public Function GetFacilityId(ByVal eddRow As DataRow)
        ' The facility code is the part of PS_Code before the first underscore: "1234567_001_002"
        ' gives "1234567", and a value with no underscore is used whole.
        With eddRow
            Dim s() = Split(.Item("PS_Code").ToString, "_")
            Dim facility_code As String = s(0)

            'check if it exists in cache
            Dim dbRow = dbFacilities.Rows.Find(facility_code)
            ' Rows.Find matches the code against dbFacilities' primary key; a cached row with a
            ' null facility_id falls through to the database query.
            If Not dbRow Is Nothing AndAlso Not dbRow.IsNull("facility_id") Then
                Return dbRow!facility_id
            End If

            ''check if it exists in EDB
            Dim ds As New DataSet
            _eddFormatDefinition.Package.Connection.Fill(ds, "dt_facility", New SafeSqlString(String.Format("select facility_id from dt_facility where facility_code = '{0}'", facility_code.Replace("'", "''"))))

            'add found facility to cache
            Dim newRow = dbFacilities.NewRow
            ' Only facilities that are found get cached, so an unknown code queries the database
            ' again on every call and returns DBNull.
            If ds.Tables("dt_facility").Rows.Count > 0 Then
                newRow!facility_id = ds.Tables("dt_facility").Rows(0)!facility_id
                newRow!facility_code = facility_code
                dbFacilities.Rows.Add(newRow)
                Return ds.Tables("dt_facility").Rows(0)!facility_id
            Else
                Return DBNull.Value
            End If
        End With
    End Function

    ''' <summary>
    ''' Works like GetFacilityId but takes the whole Water_System value as the facility code, and
    ''' shares the same dbFacilities cache.
    ''' </summary>
    Public Function GetFileFacilityId(eddRow As Data.DataRow) As Object
        With eddRow
            Dim facility_code As String = .Item("Water_System")

            'check if it exists in cache
            Dim dbRow = dbFacilities.Rows.Find(facility_code)
            If Not dbRow Is Nothing AndAlso Not dbRow.IsNull("facility_id") Then
                Return dbRow!facility_id
            End If

            ''check if it exists in EDB
            Dim ds As New DataSet
            _eddFormatDefinition.Package.Connection.Fill(ds, "dt_facility", New SafeSqlString(String.Format("select facility_id from dt_facility where facility_code = '{0}'", facility_code.Replace("'", "''"))))

            'add found facility to cache
            Dim newRow = dbFacilities.NewRow
            If ds.Tables("dt_facility").Rows.Count > 0 Then
                newRow!facility_id = ds.Tables("dt_facility").Rows(0)!facility_id
                newRow!facility_code = facility_code
                dbFacilities.Rows.Add(newRow)
                Return ds.Tables("dt_facility").Rows(0)!facility_id
            Else
                Return DBNull.Value
            End If
        End With

    End Function

    ''' <summary>
    ''' Returns the dt_sample id for the row's facility and built sample code, or -1. The search
    ''' runs only when the sample code or the facility code differs from the previous call;
    ''' otherwise _cachedSampleId is returned as it is.
    ''' </summary>
    Public Function GetSampleId(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Int32
        With eddRow
            Dim s() = Split(.Item("PS_Code").ToString, "_")
            Dim facility_code As String = s(0)

            Dim sample_name As String = ConcatenateSysSampleCode(eddRow)

            ' String.Equals treats Nothing and an empty string as different, so a row with a null
            ' Collection_Date and one with an unparseable date do not share the cached result.
            If (Not String.Equals(sysSampleCode, sample_name)) OrElse (Not facilityCode.Equals(facility_code)) Then
                facilityCode = facility_code
                Dim FacilityId = GetFacilityId(eddRow)
                ' sysSampleCode is left unchanged on this path, so the next call for the same
                ' sample searches again rather than reusing a stale id.
                If FacilityId Is DBNull.Value Then : Return -1 : End If
                sysSampleCode = sample_name
                Dim dv As DataView = targetRow.Table.DataSet.Tables("dt_sample").DefaultView
                Dim oldFilter As String = dv.RowFilter
                ' Filters the in-memory dt_sample of the target dataset. The previous RowFilter is
                ' restored afterwards so other users of the shared DefaultView see no change.
                dv.RowFilter = String.Format("facility_id = {0} and sys_sample_code = '{1}'", FacilityId, sysSampleCode.Replace("'", "''"))
                If dv.Count > 0 Then
                    _cachedSampleId = dv(0)!sample_id
                Else
                    _cachedSampleId = -1
                End If
                dv.RowFilter = oldFilter

            End If

            Return _cachedSampleId
        End With
    End Function

    ''' <summary>
    ''' Result of the last dt_test search, reused while _alternateKey equals the new key.
    ''' </summary>
    Private _cachedTestId As Int32
    Private _alternateKey As SDWISTestAlternateKey

    ''' <summary>
    ''' Builds a key from facility id, sample id, analysis method and analysis date, and filters
    ''' dt_test only when the key differs from the previous call's; a miss yields -1.
    ''' </summary>
    Public Function GetTestID(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Int32
        Dim sdwisKey = New SDWISTestAlternateKey
        ' An unknown facility gets -1, as GetSampleId gives for it, so no test is found.
        Dim facilityId = GetFacilityId(eddRow)
        sdwisKey.facility_id = If(IsDBNull(facilityId), -1, facilityId)
        sdwisKey.sample_id = GetSampleId(eddRow, targetRow)
        sdwisKey.analytic_method = eddRow.Item("Analysis_Method_Code").ToString()
        sdwisKey.analysis_date = MyBase.GetDate(eddRow, "Analysis_Start_Date", "Analysis_Start_Time")
        If Not _alternateKey.Equals(sdwisKey) Then
            _alternateKey = sdwisKey

            Dim fd As New Text.StringBuilder(255)

            fd.Append("facility_id = '" & sdwisKey.facility_id & "' AND sample_id = '" & sdwisKey.sample_id & "' AND analytic_method = '" & sdwisKey.analytic_method.Replace("'", "''") & "' ")
            ' The #...# literals are DataColumn expression dates; isnull maps a missing
            ' analysis_date to 0001-01-01, so such a test matches a key whose date is
            ' DateTime.MinValue. The date is formatted to whole seconds.
            fd.Append(String.Format(" and isnull(analysis_date, #0001-01-01 00:00:00#) = #{0}#", sdwisKey.analysis_date.ToString("yyyy-MM-dd HH:mm:ss")))

            Dim dv As DataView = targetRow.Table.DataSet.Tables("dt_test").DefaultView
            Dim oldFilter As String = dv.RowFilter
            dv.RowFilter = fd.ToString
            If dv.Count > 0 Then
                _cachedTestId = dv(0)!test_id
            Else
                _cachedTestId = -1
            End If
            ' The shared DefaultView's filter is put back, as in GetSampleId.
            dv.RowFilter = oldFilter
        End If
        Return _cachedTestId

    End Function

    ''' <summary>
    ''' Returns one underscore-separated part of PS_Code chosen by column name: for "A_B_C",
    ''' pws_number gives "A", wsf_state_asgn_id gives "B" and sampling_point gives "C". Any other
    ''' name leaves piece at 0, and a PS_Code with too few parts raises IndexOutOfRangeException.
    ''' </summary>
    Public Function SplitPsCode(ByVal eddRow As Data.DataRow, ByVal column As String) As String
        Dim s() = Split(eddRow("PS_Code").ToString, "_")
        Dim piece As Integer
        Select Case column
            Case "pws_number"
                piece = 0
            Case "wsf_state_asgn_id"
                piece = 1
            Case "sampling_point"
                piece = 2
        End Select
        Return s(piece).ToString
    End Function

    Public Function GetLabCode(eddRow As DataRow)
        With eddRow
            ' Looks up the lab certificate in the cached dt_sdwis_lab_cert table and returns the
            ' first lab_code found, or DBNull.
            Dim dbrows = dbTables.Tables("dt_sdwis_lab_cert").Select(String.Format("certificate_num = '{0}'", .Item("Lab_ELAP_CertID").ToString.Replace("'", "''")))
            If dbrows.Count > 0 Then
                Return dbrows(0).Item("lab_code")
            Else
                Return DBNull.Value
            End If


        End With
    End Function

    ''' <summary>
    ''' Sample number is a combination of lab certificate, lab sample id and collection date
    ''' </summary>
    ''' <param name="eddRow"></param>
    ''' <returns></returns>
    Public Function ConcatenateSysSampleCode(eddRow As DataRow) As String
        ' Three outcomes: a null Collection_Date gives Nothing; a comment row or an unparseable
        ' date gives an empty string; otherwise the result is cert_labSampleId_yyyyMMdd. For
        ' example, cert 1234 and lab sample S-7 give "1234_S-7_" followed by the eight-digit date.
        If (Not IsDBNull(eddRow!Collection_Date)) Then
            Dim collectionDate As DateTime
            If (Not _eddFormatDefinition.IsCommentRow(eddRow)) AndAlso DateTime.TryParse(eddRow!Collection_Date, collectionDate) Then
                Return String.Format("{0}_{1}_{2}", eddRow("Lab_ELAP_CertID").ToString, eddRow("Lab_Sample_ID").ToString, collectionDate.ToString("yyyyMMdd"))
            Else
                Return String.Empty
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Maps each sys_sample_code in dt_sample to its sys_loc_code; for duplicate codes the first
    ''' row's location is kept.
    ''' </summary>
    Public Function popHt(ByRef ds As DataSet) As Hashtable
        Dim ht As New Hashtable
        Dim row As DataRow
        For Each row In ds.Tables("dt_sample").Rows
            If Not ht.ContainsKey(row("sys_sample_code")) Then
                ht.Add(row("sys_sample_code"), row("sys_loc_code"))
            End If
        Next

        Return ht
    End Function

    ''' <summary>
    ''' Gives the sys_sample_code of the row's composite parent. It returns an empty string when
    ''' there is no parent ID, or when the row is itself the parent (both flags are Y).
    ''' </summary>
    Public Function ConcatenateCompositeParentSampleCode(eddRow As DataRow) As String
        If eddRow.IsNull("Composite_Parent_Sample_ID") Then : Return "" : End If
        If (edstring.ToUpper(eddRow!Composite_YN) = "Y") AndAlso (edstring.ToUpper(eddRow!Composite_Parent_YN) = "Y") Then : Return "" : End If

        Dim parentKey As String = eddRow("Composite_Parent_Sample_ID").ToString
        ' The parent is first searched by sample_name among samples already in the package.
        Dim parentSample = _eddFormatDefinition.Package.Tables("dt_sample").Select(String.Format("sample_name='{0}'", parentKey.Replace("'", "''")))
        If parentSample.Length > 0 Then
            Return parentSample(0)!sys_sample_code
        Else

            ' Otherwise the parent row is searched among the Chems_Rads rows, and its code is
            ' built in the same cert_id_yyyyMMdd shape as ConcatenateSysSampleCode, using the
            ' parent ID in place of the lab sample ID.
            Dim row = Chems_Rads.Select("Composite_YN='Y' and Composite_Parent_YN='Y' and Composite_Parent_Sample_ID='" & parentKey.Replace("'", "''") & "'")
            If row.Length > 0 Then
                Dim certNum As String = row(0).Item("Lab_ELAP_CertID").ToString
                Dim parentSampleId As String = row(0).Item("Composite_Parent_Sample_ID").ToString
                ' CDate throws if the parent's Collection_Date is null or cannot be read as a
                ' date.
                Dim CollectionDate As String = CDate(row(0).Item("Collection_Date")).ToString("yyyyMMdd")
                Return String.Format("{0}_{1}_{2}", certNum, parentSampleId, CollectionDate)
            Else
                ' The failure is returned as the value itself rather than raised as an exception.
                Return "ERROR: No parent found"
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the euid of an existing record in the target table that matches the facility, the
    ''' PS_Code as sys_loc_code and the lab sample number, or reserves a new id when no record has a
    ''' non-null euid.
    ''' </summary>
    Public Function GetEuid(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Integer
        Dim ds As New DataSet
        Dim sqlstr As String = String.Empty
        ' The facility id is quoted, so an unknown facility (DBNull) reads as '' and matches no row.
        Select Case targetRow.Table.TableName.ToUpperInvariant
            Case "DT_SDWIS_LAB_SAMPLE"
                sqlstr = String.Format("select euid from DT_SDWIS_LAB_SAMPLE where facility_id = '{0}' and sys_loc_code='{1}' and B_LAB_SAMPLE_NUM='{2}'", GetFacilityId(eddRow), eddRow("PS_Code").ToString.Replace("'", "''"), eddRow("B_LAB_SAMPLE_NUM").ToString.Replace("'", "''"))
            Case "DT_SDWIS_LAB_RESULT"
                sqlstr = String.Format("select euid from DT_SDWIS_LAB_RESULT where facility_id = '{0}' and sys_loc_code='{1}' and B_LAB_SAMPLE_NUMBER='{2}'", GetFacilityId(eddRow), eddRow("PS_Code").ToString.Replace("'", "''"), eddRow("B_LAB_SAMPLE_NUMBER").ToString.Replace("'", "''"))
        End Select

        ' Fill names the result table after the target table, which is why the checks below read
        ' it by that name.
        _eddFormatDefinition.Package.Connection.Fill(ds, targetRow.Table.TableName, New SafeSqlString(sqlstr))
        If ds.Tables(targetRow.Table.TableName).Rows.Count > 0 AndAlso Not ds.Tables(targetRow.Table.TableName).Rows(0).IsNull("euid") Then
            Return ds.Tables(targetRow.Table.TableName).Rows(0)!euid
        Else
            ' Nothing here remembers a reserved id, so each call that finds no existing record
            ' reserves one more id.
            Return _eddFormatDefinition.Package.Connection.ReserveIds("euid", _eddFormatDefinition.Package.Connection.FacilityId, 1)
        End If
    End Function

    ''' <summary>
    ''' Truncates file_date to the minute, so 10:15:42.5 becomes 10:15:00; a null date gives DBNull.
    ''' </summary>
    Public Function GetFileDate(ByVal eddRow As Data.DataRow) As Object
        If eddRow.IsNull("file_date") Then : Return DBNull.Value : End If

        Dim fileDate As DateTime = CDate(eddRow.Item("file_date"))
        Return New DateTime(fileDate.Year, fileDate.Month, fileDate.Day, fileDate.Hour, fileDate.Minute, 0)
    End Function

    ''' <summary>
    ''' Without an external_url, passes through the content set by PopulatedFileFields. With one, it
    ''' also sets file_type to ".uri" on the target row and returns the URL Base64-encoded with
    ''' Encoding.Default, not UTF-16.
    ''' </summary>
    Public Function GetFileContent(eddRow As Data.DataRow, targetRow As DataRow) As Object

        If eddRow.IsNull("external_url") OrElse String.IsNullOrEmpty(eddRow.Item("external_url").ToString) Then
            Return eddRow.Item("content")
        Else
            targetRow!file_type = ".uri"
            Return System.Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(eddRow.Item("external_url").ToString))
        End If

    End Function

    ''' <summary>
    ''' Compares the reporting level with the analyte's MCL and then its DLR action level, returning
    ''' the code for the first one exceeded. For example, RL 5 ug/L against an MCL of 0.004 mg/L
    ''' with factor 0.001 gives 0.005 &gt; 0.004, so the result is "RL_to_MCL".
    ''' </summary>
    Public Function SetApprovalCode(ByVal eddRow As DataRow) As String
        Dim reportingLevel As Double
        Dim mclValue As Double
        Dim dlrValue As Double
        ' A null or non-numeric Reporting_Level, a null Analyte_Code or a null unit all give an
        ' empty string.
        If (Not eddRow.IsNull("Reporting_Level")) AndAlso Double.TryParse(eddRow("Reporting_Level"), reportingLevel) Then
            If (Not eddRow.IsNull("Analyte_Code")) AndAlso (Not eddRow.IsNull("Reporting_Level_Units")) Then
                Dim reportingUnits As String = eddRow("Reporting_Level_Units").ToString
                Dim row = _eddFormatDefinition.Package.Tables("rt_analyte_var").Select(String.Format("cas_rn_var = '{0}' and var_system = 'SDWIS_Analyte_Code'", eddRow("Analyte_Code").ToString.Replace("'", "''")))
                ' An analyte code with no mapping is passed through, as RemapAnalyteCode does.
                Dim casRn As String = If(row.Length > 0, row(0)!cas_rn.ToString, eddRow("Analyte_Code").ToString)
                ' "like '%MCL%'" matches any action level code containing MCL; only the first
                ' matching row is used.
                Dim mclRows = dbTables.Tables("dt_action_level_parameter").Select(String.Format("action_level_code like '%MCL%' and action_level is not null and param_code = '{0}'", casRn.Replace("'", "''")))
                If mclRows.Length > 0 Then
                    Dim mclLevel As Double = reportingLevel
                    Dim targetUnits As String = mclRows(0)!unit.ToString
                    ' The level is converted only when a matching conversion row exists; otherwise
                    ' the unconverted number is compared.
                    If reportingUnits <> targetUnits Then
                        Dim conversionFactor = _eddFormatDefinition.Package.Tables("rt_unit_conversion_factor").Select(String.Format("reported_unit='{0}' and target_unit='{1}'", reportingUnits.Replace("'", "''"), targetUnits.Replace("'", "''")))
                        If conversionFactor.Length > 0 Then
                            ' Double.Parse throws if the stored conversion factor is not numeric.
                            Dim convFactor As Double = Double.Parse(conversionFactor(0)!conversion_factor.ToString)
                            mclLevel = mclLevel * convFactor
                        End If
                    End If
                    ' The comparison is strict, so a level equal to the MCL is not flagged.
                    If Double.TryParse(mclRows(0)!action_level.ToString, mclValue) AndAlso mclLevel > mclValue Then
                        Return "RL_to_MCL"
                    End If
                End If

                ' The DLR check is reached only when no MCL row exists or the MCL was not
                ' exceeded, so a level above both yields RL_to_MCL.
                Dim dlrRows = dbTables.Tables("dt_action_level_parameter").Select(String.Format("action_level_code like '%DLR%' and action_level is not null and param_code = '{0}'", casRn.Replace("'", "''")))
                If dlrRows.Length > 0 Then
                    Dim dlrLevel As Double = reportingLevel
                    Dim targetUnits As String = dlrRows(0)!unit.ToString
                    If reportingUnits <> targetUnits Then
                        Dim conversionFactor = _eddFormatDefinition.Package.Tables("rt_unit_conversion_factor").Select(String.Format("reported_unit='{0}' and target_unit='{1}'", reportingUnits.Replace("'", "''"), targetUnits.Replace("'", "''")))
                        If conversionFactor.Length > 0 Then
                            Dim convFactor As Double = Double.Parse(conversionFactor(0)!conversion_factor.ToString)
                            dlrLevel = dlrLevel * convFactor
                        End If
                    End If
                    If Double.TryParse(dlrRows(0)!action_level.ToString, dlrValue) AndAlso dlrLevel > dlrValue Then
                        Return "RL_to_DLR"
                    End If
                End If

                Return String.Empty
            End If
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Maps a cas_rn back to its SDWIS analyte code through rt_analyte_var; a value with no mapping
    ''' is returned unchanged.
    ''' </summary>
    Private Function RemapAnalyteToCode(ByVal analyte As String) As String
        Dim rows = _eddFormatDefinition.Package.Tables("rt_analyte_var").Select(String.Format("cas_rn = '{0}' and var_system='SDWIS_Analyte_Code'", analyte.Replace("'", "''")))
        If rows.Length > 0 Then
            Return rows(0)!cas_rn_var
        Else
            Return analyte
        End If

    End Function

#End Region

End Class
