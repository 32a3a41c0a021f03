<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Joins the handler as the host does, on a small reference values set made here.
''' </summary>
Public Module TestHost

    ''' <summary>
    ''' Builds the reference tables the handler reads: action levels, analyte code variants, unit
    ''' conversion, lab certificates and samples.
    ''' </summary>
    Public Function NewPackage() As EddPackage
        Dim package As New EddPackage
        ' Empty fields become DBNull through AddTable. For example, "SDWA MCL|7440-38-2||UG/L|10|"
        ' leaves analytic_method and warning_level null.
        AddTable(package, "dt_action_level_parameter", "action_level_code,param_code,analytic_method,unit,action_level,warning_level",
                 "CA_Analyte_Result_Unit|1005|EPA 200.8|UG/L||",
                 "CA_Analyte_Result_Unit|4006|EPA 908.1|PCI/L||",
                 "CA_Analyte_Result_Unit|4010|EPA 900.0|PCI/L||",
                 "CA_Analyte_Result_Unit|C080|EPA 200.8|UG/L||",
                 "SDWA MCL|7440-38-2||UG/L|10|",
                 "DLR|7440-61-1||PCI/L|1|",
                 "DLR|7440-38-2||UG/L|2|",
                 "CA_Radionuclide_MDA95_Exception|4006|EPA 908.1|||",
                 "CA_Disallow_Less_Than_Indicator_Y|7440-38-2||||")
        AddTable(package, "rt_analyte_var", "cas_rn,cas_rn_var,var_system,chemical_name_var",
                 "7440-38-2|1005|SDWIS_Analyte_Code|ARSENIC",
                 "7440-61-1|4006|SDWIS_Analyte_Code|URANIUM")
        AddTable(package, "rt_unit_conversion_factor", "reported_unit,target_unit,conversion_factor",
                 "MG/L|UG/L|1000")
        ' LAB1's certificate 1234, the one Sample uses, expires in 2030, while LAB2's has already
        ' expired. The strings are converted into the Int32 and DateTime columns when the rows are
        ' added.
        AddTable(package, "dt_sdwis_lab_cert", "lab_code,certificate_num:Int32,expiration_date:DateTime", "LAB1|1234|2030-01-01", "LAB2|5678|2020-01-01")
        AddTable(package, "dt_sample", "sample_name,sys_sample_code", "P1|1234_P1_20240110")
        Return package
    End Function

    ''' <summary>A table of columns ("name" or "name:Type"), each row given as values joined by |.</summary>
    Public Function AddTable(ByVal data As DataSet, ByVal name As String, ByVal columns As String, ParamArray rows As String()) As DataTable
        Dim table = data.Tables.Add(name)
        For Each column In columns.Split(","c)
            Dim parts = column.Split(":"c)
            ' The type name is looked up as "System." plus the given name, so only types in the
            ' System namespace can be named.
            table.Columns.Add(parts(0), If(parts.Length > 1, Type.GetType("System." & parts(1)), GetType(String)))
        Next
        For Each row In rows
            ' Fields are split on | with no escaping, so a value cannot contain |. A zero-length
            ' field is stored as DBNull.
            table.Rows.Add(row.Split("|"c).Select(Function(v) If(v.Length = 0, CObj(DBNull.Value), v)).ToArray)
        Next
        Return table
    End Function

    ''' <summary>The format, the reference values and the handler, joined in the host's order.</summary>
    Public Function NewHandler(ByRef efd As EddFormatDefinition, Optional ByVal package As EddPackage = Nothing) As CA_SDWIS_Lab_Analytical_Data_Handler
        ' The schema is read from the test output directory.
        efd = New EddFormatDefinition(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CA_SDWIS_Lab_Analytical_Data.xsd"))
        ' The package and the handler are attached before AddDataHandlers runs, the same order the
        ' host uses.
        efd.package = If(package, NewPackage())
        Dim handler As New CA_SDWIS_Lab_Analytical_Data_Handler
        efd.CustomHandler = handler
        handler.Err = New EddError
        handler.AddDataHandlers(efd)
        Return handler
    End Function

    ''' <summary>A valid Chems_Rads row, with the given "Column=value" changes (an empty value is null).</summary>
    Public Function Sample(ParamArray changes As String()) As String()
        Dim values As New List(Of String) From {
            "Lab_ELAP_CertID=1234", "Lab_Sample_ID=S1", "Composite_YN=N", "PS_Code=CA0001_001_001",
            "Collection_Date=01/10/2024", "Collection_Time=08:00", "Sample_Type=RT", "Lab_Receipt_Date=01/10/2024",
            "Analyte_Code=1005", "Analysis_Method_Code=EPA 200.8", "Analysis_Start_Date=01/11/2024",
            "Analysis_Start_Time=09:00", "Analysis_Complete_Date=01/11/2024", "Analysis_Complete_Time=10:00",
            "Result=5", "Result_Units=UG/L", "Less_Than_Indicator=N", "Reporting_Level=1", "Reporting_Level_Units=UG/L"}
        For Each change In changes
            ' The key includes "=", so "Result=" does not match "Result_Units=UG/L". A change for
            ' a new column is appended, and a change for an existing column replaces it, as
            ' "Lab_Sample_ID=S2" replaces "Lab_Sample_ID=S1".
            Dim name = change.Split("="c)(0) & "="
            Dim index = values.FindIndex(Function(v) v.StartsWith(name))
            If index >= 0 Then values(index) = change Else values.Add(change)
        Next
        Return values.ToArray
    End Function

    ''' <summary>Delimited text of "Column=value" rows: a header line of every column named, then a line a row.</summary>
    Public Function Delimited(ByVal separator As String, ParamArray rows As String()()) As String
        ' The header is the union of column names in first-seen order. A row lacking a column gets
        ' "=" as a fallback, which splits to an empty cell. Splitting into at most 2 parts keeps
        ' any "=" inside a value.
        Dim names = rows.SelectMany(Function(r) r.Select(Function(c) c.Split("="c)(0))).Distinct.ToList
        Dim lines As New List(Of String) From {String.Join(separator, names)}
        For Each cells In rows
            lines.Add(String.Join(separator, names.Select(Function(n) If(cells.FirstOrDefault(Function(c) c.StartsWith(n & "=")), "=").Split({"="c}, 2)(1))))
        Next
        Return String.Join(Environment.NewLine, lines)
    End Function

    ''' <summary>Rows added between InitializeLoad and FinalizeLoad, as the host's readers add them.</summary>
    Public Function Load(ByVal table As EddTable, ParamArray rows As String()()) As DataRow()
        table.InitializeLoad()
        Dim added As New List(Of DataRow)
        For Each cells In rows
            ' Columns a row does not mention stay Nothing. An empty value is stored as Nothing
            ' too.
            Dim values(table.Columns.Count - 1) As Object
            For Each cell In cells
                Dim pair = cell.Split({"="c}, 2)
                values(table.Columns(pair(0)).Ordinal) = If(pair(1).Length = 0, Nothing, pair(1))
            Next
            added.Add(table.Rows.Add(values))
        Next
        table.FinalizeLoad()
        Return added.ToArray
    End Function

    Public Function LoadOne(ByVal efd As EddFormatDefinition, ParamArray changes As String()) As DataRow
        Return Load(efd.GetTable("Chems_Rads"), Sample(changes))(0)
    End Function

    Public Function AllControls(ByVal parent As Control) As IEnumerable(Of Control)
        ' Walks the tree depth first, each control before its children, so controls inside panels
        ' and file dialogs are reached.
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    Public Function HasError(ByVal handler As EddCustomHandler, ByVal row As DataRow, ByVal column As String, ByVal code As EddErrors) As Boolean
        ' GetColumnError returns an empty string when the column has no error, so the check fails
        ' rather than throwing.
        Return row.GetColumnError(column).Contains(handler.ErrorMessage(code))
    End Function

End Module
