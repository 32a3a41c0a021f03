' Configures validation for a lab analytical data file that has a Files section and a Chems_Rads
' results section, by extending a custom handler base class. AddDataHandlers runs once per format
' definition: it wires column-change and load events, then loads reference tables from the package
' or the database connection. From those tables it builds column lookups, dropdown enumerations
' and exception lists, and it stores them in instance fields for the event handlers to read later.
' ErrorMessage supplies the text for each custom error code, and the Err setter marks three of
' those codes as warnings whenever a new error collection is assigned.
Imports System.IO
Imports EarthSoft.Common.Data
Imports EarthSoft.EDP

Partial Public Class CA_SDWIS_Lab_Analytical_Data_Handler
    Inherits EddCustomHandler

    ''' <summary>
    ''' Shared by every instance of the handler, so all instances write through one logger obtained
    ''' for this type.
    ''' </summary>
    Public Shared _Log As log4net.ILog = EarthSoft.Common.log4net.GetLogger(GetType(CA_SDWIS_Lab_Analytical_Data_Handler))

    ''' <summary>
    ''' Set in AddDataHandlers; the event handlers rely on it, so AddDataHandlers must run before
    ''' any data loads.
    ''' </summary>
    Dim _eddFormatDefinition As EddFormatDefinition
    ''' <summary>
    ''' Private container for reference tables copied from the package or filled from the database;
    ''' a table can belong to only one DataSet, so package tables are copied before they are added
    ''' here.
    ''' </summary>
    Dim dbTables As New DataSet
    ''' <summary>
    ''' Keyed on facility_code by the constructor, so adding a second row with the same code raises
    ''' a constraint error instead of creating a duplicate.
    ''' </summary>
    Dim dbFacilities As New DataTable

    ''' <summary>
    ''' Holds all the facility locations and then whether they are useCurrently true or false - based on the date.
    ''' </summary>
    ''' <remarks></remarks>
    Dim dbLocations As New Dictionary(Of String, Boolean)

    ''' <summary>
    ''' Starts as an empty table with no columns; AddDataHandlers replaces it with the distinct
    ''' certificate numbers only when dt_sdwis_lab_cert is available.
    ''' </summary>
    Dim cert_num As New DataTable
    ''' <summary>
    ''' -9999 remains when no st_user row is found; if a row exists but client_code does not parse,
    ''' Integer.TryParse sets this to 0 instead.
    ''' </summary>
    Dim clientCode As Integer = -9999
    ''' <summary>
    ''' Built at the end of AddDataHandlers over Chems_Rads and sorted for the ERR-58 comparison.
    ''' </summary>
    Dim myDataView As DataView
    ''' <summary>
    ''' Both this field and FileSec refer to the same "Files" table; this one is typed as a plain
    ''' DataTable for event wiring.
    ''' </summary>
    Dim files As DataTable
    Dim Chems_Rads As EddTable
    Dim FileSec As EddTable

    ''' <summary>
    ''' Receives param_code from rows of both CA_NegativeValue_Exception and
    ''' CA_Radionuclide_MDA95_Exception, not from the negative-value code alone.
    ''' </summary>
    Private myNegativeAnalytes As New ArrayList
    ''' <summary>
    ''' Only CA_NegativeValue_Exception rows with a non-empty analytic_method add an entry here, so
    ''' its length can be smaller than myNegativeAnalytes.
    ''' </summary>
    Private myNegativeAnalytesMethod As New ArrayList


    ''' <summary>
    ''' Holds analytic_method values (not param codes) from CA_Radionuclide_MDA95_Exception rows
    ''' that have a method.
    ''' </summary>
    Private mda95ExceptionList As New ArrayList

    ''' <summary>
    ''' Upper-cased, remapped codes of analytes under CA_Disallow_Less_Than_Indicator_Y, with no
    ''' duplicates.
    ''' </summary>
    Private err46Analytes As New List(Of String)


    ''' <summary>
    ''' Starts as an empty array so it is never Nothing; AddDataHandlers fills it with the
    ''' Chems_Rads column ordinals that the ERR-58 check compares.
    ''' </summary>
    Private _error58ColumnsCheck As Integer() = New Integer(-1) {}

    Private Connection As Connection = Nothing
    Private myHash As New Hashtable

    Private _isEDP As Boolean
    Private sampleHistory As DataTable


    Private radList As New List(Of String)(New String() {"4004", "4006", "4010", "4020", "4030", "4100", "4102", "4109", "4174", "C080"})

    Private analyticMethodList As New List(Of String)(New String() {"ASTM D2907-97", "ASTM D3972-97", "ASTM D5174-97", "ASTM D5673-03", "DHS U-04", "EPA 200.8", "EPA 908.1", "SM 3125", "USGS R-1180-76", "USGS R-1181-76"})

    Private err40LineList As New List(Of Integer)

    Dim UpdateCells_ERR40 As Boolean = False

    Dim sysSampleCode As String = String.Empty

    Dim facilityCode As String = String.Empty

    ''' <summary>
    ''' Defines the schema of the facility cache before any handler wiring runs, so later code can
    ''' add rows and look them up by facility_code.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        dbFacilities.Columns.Add("facility_id", GetType(Integer))
        dbFacilities.Columns.Add("facility_code", GetType(String))
        dbFacilities.PrimaryKey = {dbFacilities.Columns("facility_code")}

    End Sub

    ''' <summary>
    ''' Runs the setup in a set order: wire events, load action-level parameters and build lookups
    ''' and exception lists, load lab certificates, build the database-backed enumerations and
    ''' sample history when a connection exists, detect the host process, and finally prepare the
    ''' ERR-58 ordinals and sorted view.
    ''' </summary>
    Public Overrides Sub AddDataHandlers(ByRef Efd As EarthSoft.EDP.EddFormatDefinition)

        _eddFormatDefinition = Efd

        'Be nice if default name for the dataset was the file name or something. Otherwise,
        'it shows up as "NewDataSet" in the EDP Configuration Manager ... and that makes
        'the internal script cross reference tough.

        _eddFormatDefinition.DataSetName = Path.GetFileNameWithoutExtension(_eddFormatDefinition.Filename)

        files = _eddFormatDefinition.Tables("Files")

        ' Cast to EddTable so that its columns can be cast to EddColumn and given lookups and
        ' enumerations.
        Chems_Rads = CType(_eddFormatDefinition.Tables("Chems_Rads"), EddTable)
        FileSec = CType(_eddFormatDefinition.Tables("Files"), EddTable)

        ' Edits to external_url in the Files section are routed to the URL check through
        ' files_ColumnChanged.
        AddHandler files.ColumnChanged, AddressOf files_ColumnChanged
        AddHandler Chems_Rads.ColumnChanged, AddressOf Chems_Rads_ColumnChanged
        ' BeforeDataLoad and AfterDataLoad bracket the loading of Chems_Rads rows.
        AddHandler Chems_Rads.BeforeDataLoad, AddressOf Chem_Rads_BeforeDataLoad
        AddHandler Chems_Rads.AfterDataLoad, AddressOf Chem_Rads_AfterDataLoad


        ' The package copy takes priority; the database query runs only when the package lacks the
        ' table and a connection exists. If neither is available, the table is absent and none of
        ' the lookups below are set.
        If _eddFormatDefinition.package.Tables.Contains("dt_action_level_parameter") Then
            dbTables.Tables.Add(_eddFormatDefinition.package.Tables("dt_action_level_parameter").Copy())
        ElseIf Efd.package.Connection IsNot Nothing Then
            'populate the datatable - dt_action_level_parameter - from the class dbtables
            Efd.package.Connection.Fill(dbTables, "dt_action_level_parameter", New SafeSqlString("select * from dt_action_level_parameter"))
        End If

        Dim radDataRows As DataRow()
        Dim action_level_parametersDataView As DataView

        Dim analytic_method_columnLookup As DataTable
        Dim result_unit_columnLookup As DataTable
        Dim keycolValuePair As Dictionary(Of String, String)

        ' When neither the package nor the database supplied dt_action_level_parameter, no lookups
        ' are set and err46Analytes and the negative-value lists stay empty.
        If dbTables.Tables.Contains("dt_action_level_parameter") Then
            'Populate the list of Negative Analytes 
            Dim rvf_negative_analytesDataRows As DataRow() = dbTables.Tables("dt_action_level_parameter").Select(String.Format("action_level_code='{0}' or action_level_code='{1}'", "CA_NegativeValue_Exception", "CA_Radionuclide_MDA95_Exception"))

            For Each analyte_row As DataRow In rvf_negative_analytesDataRows

                myNegativeAnalytes.Add(analyte_row("param_code").ToString())

                If analyte_row("action_level_code").ToString() = "CA_NegativeValue_Exception" AndAlso Not String.IsNullOrEmpty(analyte_row("analytic_method").ToString()) Then
                    myNegativeAnalytesMethod.Add(analyte_row("analytic_method").ToString())
                End If

                'Save Analytes List for future use
                If analyte_row("action_level_code").ToString() = "CA_Radionuclide_MDA95_Exception" AndAlso Not String.IsNullOrEmpty(analyte_row("analytic_method").ToString()) Then
                    mda95ExceptionList.Add(analyte_row("analytic_method").ToString())
                End If

            Next

            action_level_parametersDataView = New DataView(dbTables.Tables("dt_action_level_parameter"))
            ' Every lookup built below sees only the CA_Analyte_Result_Unit rows of the view.
            action_level_parametersDataView.RowFilter = "action_level_code='CA_Analyte_Result_Unit'"

            ' ToTable(True, ...) keeps distinct rows, so the Analyte_Code lookup lists each
            ' param_code once.
            CType(Chems_Rads.Columns("Analyte_Code"), EddColumn).Lookup = New EddLookup(action_level_parametersDataView.ToTable(True, "param_code"), "param_code")

            ' Distinct (analytic_method, param_code) pairs; the map below pairs analytic_method
            ' with Analysis_Method_Code and param_code with Analyte_Code, tying the method check
            ' to the analyte on the same row.
            analytic_method_columnLookup = action_level_parametersDataView.ToTable(True, "analytic_method", "param_code")

            keycolValuePair = New Dictionary(Of String, String)
            keycolValuePair.Add("analytic_method", "Analysis_Method_Code")
            keycolValuePair.Add("param_code", "Analyte_Code")

            CType(Chems_Rads.Columns("Analysis_Method_Code"), EddColumn).Lookup = New EddLookup(action_level_parametersDataView.ToTable(), analytic_method_columnLookup, "analytic_method", keycolValuePair, "analytic_method")

            ' One distinct (unit, param_code) table serves both the Result_Units and the
            ' Reporting_Level_Units lookups; only the map of EDD column names differs.
            result_unit_columnLookup = action_level_parametersDataView.ToTable(True, "unit", "param_code")


            ' A new dictionary is created for each lookup, so the map passed to the earlier
            ' EddLookup is not changed afterwards.
            keycolValuePair = New Dictionary(Of String, String)
            keycolValuePair.Add("unit", "Result_Units")
            keycolValuePair.Add("param_code", "Analyte_Code")

            CType(Chems_Rads.Columns("Result_Units"), EddColumn).Lookup = New EddLookup(action_level_parametersDataView.ToTable(), result_unit_columnLookup, "unit", keycolValuePair, "unit")

            keycolValuePair = New Dictionary(Of String, String)
            keycolValuePair.Add("unit", "Reporting_Level_Units")
            keycolValuePair.Add("param_code", "Analyte_Code")

            CType(Chems_Rads.Columns("Reporting_Level_Units"), EddColumn).Lookup = New EddLookup(action_level_parametersDataView.ToTable(), result_unit_columnLookup, "unit", keycolValuePair, "unit")

            ' String.Format has no arguments here, so the filter string is used exactly as
            ' written.
            radDataRows = dbTables.Tables("dt_action_level_parameter").Select(String.Format("action_level_code = 'CA_Disallow_Less_Than_Indicator_Y'"))

            Dim param_Code As String
            Dim tempAnalyte As String

            For Each row As DataRow In radDataRows
                param_Code = row("param_code").ToString()
                ' Codes are remapped through the base class and upper-cased with invariant
                ' culture. Two rows whose codes remap to the same upper-case value therefore
                ' produce a single entry.
                tempAnalyte = Me.RemapAnalyteToCode(param_Code).ToUpperInvariant()

                If Not err46Analytes.Contains(tempAnalyte) Then
                    err46Analytes.Add(tempAnalyte)
                End If
            Next

        End If


        ' Same rule as for the parameter table: the package copy is used first, and the database
        ' is queried only when the package lacks the table and a connection exists.
        If _eddFormatDefinition.package.Tables.Contains("dt_sdwis_lab_cert") Then
            dbTables.Tables.Add(_eddFormatDefinition.package.Tables("dt_sdwis_lab_cert").Copy())
        ElseIf Efd.package.Connection IsNot Nothing Then
            'populate the datatable - dt_sdwis_lab_cert - from the class dbtables
            Efd.package.Connection.Fill(dbTables, "dt_sdwis_lab_cert", New SafeSqlString("select * from dt_sdwis_lab_cert"))
        End If

        'Add unique cert_num to cert_num dataTable
        Dim cert_num_DataView As DataView

        If dbTables.Tables.Contains("dt_sdwis_lab_cert") Then
            cert_num_DataView = New DataView(dbTables.Tables("dt_sdwis_lab_cert"))
            ' Keeps one row per distinct certificate_num.
            cert_num = cert_num_DataView.ToTable(True, "certificate_num")
            ' A primary key on the only column allows certificate numbers to be found with
            ' Rows.Find.
            cert_num.PrimaryKey = {cert_num.Columns(0)}
        End If

        'This if block was added to initialize the enumerations in edp
        If Efd.package.Connection IsNot Nothing Then
            ' These enumerations come only from a live connection; without a connection the
            ' columns keep whatever enumerations the format definition already had.
            Dim equisFacility As EddColumn = CType(Chems_Rads.Columns("PS_Code"), EddColumn)
            Dim waterSys As EddColumn = CType(FileSec.Columns("Water_System"), EddColumn)
            Dim resultUnitsCol As EddColumn = CType(Chems_Rads.Columns("Result_Units"), EddColumn)
            Dim reportingUnitsCol As EddColumn = CType(Chems_Rads.Columns("Reporting_Level_Units"), EddColumn)

            Dim dsEquisFacility As New DataSet
            ' Distinct equis_sys_loc_code values become the allowed PS_Code entries, and distinct
            ' equis_facility_code values become the allowed Water_System entries.
            Efd.package.Connection.Fill(dsEquisFacility, "facility", New SafeSqlString("select distinct equis_sys_loc_code from dt_sdwis_water_system"))
            Dim dsWaterSys As New DataSet
            Efd.package.Connection.Fill(dsWaterSys, "facility", New SafeSqlString("select distinct equis_facility_code from dt_sdwis_water_system order by equis_facility_code"))
            Dim dsUnits As New DataSet
            ' Only non-null units under CA_Analyte_Result_Unit are loaded, sorted, and offered for
            ' both unit columns.
            Efd.package.Connection.Fill(dsUnits, "dt_action_level_parameter", New SafeSqlString("select distinct unit from dt_action_level_parameter where action_level_code='CA_Analyte_Result_Unit' and unit is not null order by unit"))

            Dim dsSamples As New DataSet
            Efd.package.Connection.Fill(dsSamples, "dt_sample", New SafeSqlString("select DISTINCT SYS_SAMPLE_CODE, SYS_LOC_CODE from dt_sample order by SYS_SAMPLE_CODE"))


            Dim ds As New DataSet
            ' The left joins start from dt_sample, so a sample with no test or result still
            ' appears once, with null analyte columns; a sample with several results appears once
            ' per result row.
            Dim sql As String = String.Format("select sample_date, sample_name,sys_loc_code,cas_rn_var, sys_sample_code from dt_sample dts" & vbCrLf &
                " left join dt_test dtt on dts.facility_id = dtt.facility_id and dts.sample_id = dtt.sample_id" & vbCrLf &
                "left join dt_result dtr on dtr.test_id = dtt.test_id and dtr.facility_id = dtt.facility_id" & vbCrLf &
                "left join rt_analyte rta on rta.cas_rn = dtr.cas_rn " & vbCrLf &
                "left join rt_analyte_var rtv on rtv.cas_rn = rta.cas_rn")
            ' Same connection as Efd.package.Connection, reached through the stored field.
            _eddFormatDefinition.Package.Connection.Fill(ds, "T", New SafeSqlString(sql))
            Me.sampleHistory = ds.Tables("T")

            ' The complete water system table is cached in dbTables next to the other reference
            ' tables.
            Efd.package.Connection.Fill(dbTables, "dt_sdwis_water_system", New SafeSqlString("select * from dt_sdwis_water_system"))

            ' Single quotes in the user id are doubled before it is inserted into the query text.
            ' The result goes into dsEquisFacility under its own table name, st_user.
            Efd.package.Connection.Fill(dsEquisFacility, "st_user", New SafeSqlString(String.Format("select client_code from st_user where user_id='{0}'", Replace(Convert.ToString(Efd.package.Connection.User.Id), "'", "''"))))

            If dsEquisFacility.Tables("st_user").Rows.Count > 0 Then
                ' Only the first st_user row is read.
                Integer.TryParse(dsEquisFacility.Tables("st_user").Rows(0)("client_code").ToString(), clientCode)
            End If


            equisFacility.Enumeration = New EddEnumeration()
            ' Case-insensitive matching lets, for example, a lower-case PS_Code in the file match
            ' an upper-case code from the database.
            equisFacility.Enumeration.CaseSensitive = False
            For Each r As DataRow In dsEquisFacility.Tables("facility").Rows
                equisFacility.Enumeration.Add(r("equis_sys_loc_code"))
            Next

            waterSys.Enumeration = New EddEnumeration()
            waterSys.Enumeration.CaseSensitive = False
            For Each r As DataRow In dsWaterSys.Tables("facility").Rows
                waterSys.Enumeration.Add(r("equis_facility_code"))
            Next

            resultUnitsCol.Enumeration = New EddEnumeration()
            resultUnitsCol.Enumeration.CaseSensitive = False
            ' Both unit columns receive identical case-insensitive enumerations, filled in a
            ' single loop.
            reportingUnitsCol.Enumeration = New EddEnumeration()
            reportingUnitsCol.Enumeration.CaseSensitive = False
            For Each r As DataRow In dsUnits.Tables("dt_action_level_parameter").Rows
                resultUnitsCol.Enumeration.Add(r("unit"))
                reportingUnitsCol.Enumeration.Add(r("unit"))
            Next

        End If

        ' The host is identified by a case-sensitive substring test on the full path of the
        ' current process's main module; any path containing "EDP" sets _isEDP to True.
        Dim EdpDomain = "EDP"

        Dim myModuleName As String

        ' Get the Name of the Module
        Dim curProc As Process = Process.GetCurrentProcess()
        myModuleName = curProc.MainModule.FileName

        If myModuleName.Contains(EdpDomain) Then
            _isEDP = True
        Else
            _isEDP = False
        End If

        ' Column ordinals are captured once here, so the ERR-58 comparison can index row values by
        ' position instead of by name.
        _error58ColumnsCheck = {Chems_Rads.Columns("Lab_Sample_ID").Ordinal, Chems_Rads.Columns("Composite_YN").Ordinal, Chems_Rads.Columns("State_Sample_ID").Ordinal, Chems_Rads.Columns("PS_Code").Ordinal, Chems_Rads.Columns("Collection_Address").Ordinal, Chems_Rads.Columns("Collection_Date").Ordinal, Chems_Rads.Columns("Collection_Time").Ordinal, Chems_Rads.Columns("Sample_Type").Ordinal, Chems_Rads.Columns("Lab_Receipt_Date").Ordinal, Chems_Rads.Columns("Collector_Name").Ordinal, Chems_Rads.Columns("Sample_Volume").Ordinal, Chems_Rads.Columns("Original_Lab_Sample_ID").Ordinal, Chems_Rads.Columns("Original_Collection_Date").Ordinal, Chems_Rads.Columns("Composite_Parent_YN").Ordinal, Chems_Rads.Columns("Composite_Parent_Sample_ID").Ordinal, Chems_Rads.Columns("Composite_Sample_Date").Ordinal, Chems_Rads.Columns("Composite_Parent_Sample_ID").Ordinal, Chems_Rads.Columns("Free_Chlorine_Residual").Ordinal, Chems_Rads.Columns("Total_Chlorine_Residual").Ordinal, Chems_Rads.Columns("Sample_Comments").Ordinal}

        'initializing the Data View and sorting it for the ERR-58 Check.
        myDataView = New DataView(Chems_Rads)
        myDataView.Sort = " Lab_Sample_ID,line, Composite_YN ,State_Sample_ID , PS_Code ,Collection_Address , Collection_Date ,Collection_Time ,Sample_Type ,Lab_Receipt_Date ,Collector_Name, Sample_Volume , Original_Lab_Sample_ID , Original_Collection_Date , Composite_Parent_YN , Composite_Parent_Sample_ID ,Composite_Sample_Date ,Free_Chlorine_Residual , Total_Chlorine_Residual , Sample_Comments "
    End Sub


    ''' <summary>
    ''' Returns the custom text for each listed code; any other code falls through to the base class
    ''' message.
    ''' </summary>
    Public Overloads Overrides Function ErrorMessage(ByVal err As EddErrors) As String

        Select Case err
            Case EddErrors.ERR_1
                Return "Results should be greater than or equal to the Reporting Level"
            Case EddErrors.ERR_2
                Return "Collection_Address is required if PS_Code contains 'LCR'"
            Case EddErrors.ERR_3
                Return "Must be populated if Sample_Type='RP'."
            Case EddErrors.ERR_4
                Return "If Sample_Water_Temperature is populated then Temperature_Units_of_Measure is required."
            Case EddErrors.ERR_5
                Return "Date cannot be in the future."
            Case EddErrors.ERR_6
                Return "Date cannot be before Collection_Date"
            Case EddErrors.ERR_7
                Return "Date cannot be before Analysis_Start_Date"
            Case EddErrors.ERR_8
                Return "Result and Result_Units should be populated when Less_Than_Indicator is N or null"
            Case EddErrors.ERR_9
                Return "Datetime cannot be in the future."
            Case EddErrors.ERR_10
                Return "If Reporting_Level or Reporting_Level_Units is populated then the other is required."
            Case EddErrors.ERR_11
                Return "If Result or Result_Units is populated then the other is required."
            Case EddErrors.ERR_12
                Return "Use the MDA95 value for radionuclide results."
            Case EddErrors.ERR_14
                Return "Radiological Count Error only valid for Radiological Results."
            Case EddErrors.ERR_15
                Return "If Result and Result_units are populated, then Less_Than_Indicator should be N or null."
            Case EddErrors.ERR_16
                Return "The Result Unit entered is not valid with the Analyte. For the current list of associations, refer to the dt_action_level_parameter table in the reference values file (RVF) for action_level_code='CA_Analyte_Result_Unit'. Contact GARVILIO to update the list."
            Case EddErrors.ERR_17
                Return "The Analysis Method entered is not valid with the Analyte. For the current list of associations, refer to the dt_action_level_parameter table in the reference values file (RVF) for action_level_code='CA_Analyte_Result_Unit'. Contact GARVILIO to update the list."
            Case EddErrors.ERR_18
                Return "External URL is invalid/inaccessible."
            Case EddErrors.ERR_19
                Return "Analysis_Start_Date and Analysis_Start_Time should be before dt_sdwis_lab_cert.expiration_date"
            Case EddErrors.ERR_20
                Return "PS_Code not found in the list. Contact the state to add a new PS_Code to the database."
            Case EddErrors.ERR_23
                Return "Character is not allowed in the format."
            Case EddErrors.ERR_24
                Return "If Composite_YN = N, then Composite_Parent_YN, Composite_Parent_Sample_ID, and Composite_Sample_Date should NOT be populated"
            Case EddErrors.ERR_25
                Return "If Composite_Parent_YN = Y, Then Composite_Parent_Sample_ID should be equal To Lab_Sample_ID. If Composite_Parent_YN = N, Then Composite_Parent_Sample_ID should Not be equal To Lab_Sample_ID."
            Case EddErrors.ERR_26
                Return "If Composite_Parent_YN = Y, then Collection_Date and Lab_Receipt_Date should be the same date."
            Case EddErrors.ERR_27
                Return "If Composite_Parent_YN = Y, then Collection_Date and Composite_Sample_Date should be the same date."
            Case EddErrors.ERR_28
                ' ChrW(160) inserts non-breaking spaces around Collection_Date and
                ' Composite_Sample_Date in this message.
                Return "If Composite_YN = Y, then the" & ChrW(160) & "Collection_Date" & ChrW(160) & "cannot be after the" & ChrW(160) & "Composite_Sample_Date, but it can be equal to it."
            Case EddErrors.ERR_29
                Return "A single EDD can only contain composite data for a single water system."
            Case EddErrors.ERR_30
                Return "The parent composite PS_Code should match the PS_Code of at least one of the child records."
            Case EddErrors.ERR_31
                Return "Composite sample date should be the same for all records with the same composite parent sample ID."
            Case EddErrors.ERR_32
                Return "For composite data, the value of Analyte_Code, Analysis_Start_Date, Analysis_Start_Time, Analysis_Complete_Date, Analysis_Complete_Time, and Analysis_Method_Code in the child record should match the associated field in the parent composite record."
            Case EddErrors.ERR_33
                Return "For composite parent samples (Composite_Parent_YN = Y), the Sample_Type should equal the Sample_Type of the child records (i.e. Composite_Parent_YN = N for records with the same Composite_Parent_Sample_ID)"
            Case EddErrors.ERR_34
                Return "Analysis Start and Complete Date cannot be before Lab Receipt Date."
            Case EddErrors.ERR_35
                Return "If Less_Than_Indicator=Y, then Result and Result_units should be null."
            Case EddErrors.ERR_36
                Return "If Result and Result_Units are null, then Less_Than_Indicator must equal 'Y'."
            Case EddErrors.ERR_37
                Return "This certification ID cannot be found in TORROLIX GARVILIO's database. Please contact GARVILIO to add this certification number."
            Case EddErrors.ERR_38
                Return "A single Lab_Sample_ID can only be used with a single PS_Code in a single EDD."
            Case EddErrors.ERR_39
                Return "The data submitter is not associated with this ELAP_Cert_ID. Please check the certification number and contact GARVILIO if any updates are needed."
            Case EddErrors.ERR_40
                Return "The Reporting Level Unit entered is not valid with the Analyte. For the current list of associations, refer to the dt_action_level_parameter table in the reference values file (RVF) for action_level_code='CA_Analyte_Result_Unit'. Contact GARVILIO to update the list."
            Case EddErrors.ERR_41
                Return "The MDA95 value supplied exceeds the radionuclide’s Detection Limit for purposes of Reporting (DLR)."
            Case EddErrors.ERR_42
                Return "Analyte Code C080 can only be used for NonTransient-NonCommunity (NTNC) Water Systems."
            Case EddErrors.ERR_43
                Return "This PS_Code is not active. Contact the state for the correct or updated PS_Code."
            Case EddErrors.ERR_44
                Return "Warning: Non-Microbial Sample Result has a Lab Reporting Level supplied that exceeds the analyte’s MCL value."
            Case EddErrors.ERR_45
                Return "Warning: A Lab Reporting Level supplied that exceeds the analyte's 2nd MCL value."
            Case EddErrors.ERR_46
                Return "Warning: A Lab Reporting Level was supplied that exceeds the analyte’s Detection Limit for Reporting (DLR) value."
            Case EddErrors.ERR_47
                Return "The Lab_Sample_ID has already been used with another PS Code"
            Case EddErrors.ERR_58
                Return "There are different data values entered for the same Lab Sample ID."
            Case EddErrors.ERR_59
                Return "Commas are not permitted for numeric values."
            Case EddErrors.ERR_60
                Return "Negative values are only permitted for certain analytes."
            Case EddErrors.ERR_106
                Return "If Less_Than_Ind = Y, the Reporting Level field must be entered."
            Case EddErrors.ERR_107
                Return "The Lab_Sample_ID has already been used once for the same YEAR of the collection date."
            Case EddErrors.ERR_108
                Return "The analyte associated with this Lead and Copper Rule PS Code is invalid."
        End Select

        ' Codes not handled above, including numbered codes without a case here, take the base
        ' class text.
        Return MyBase.ErrorMessage(err)
    End Function

    ''' <summary>
    ''' ERR_44, ERR_45 and ERR_46 are the three warning messages. Each new EddError has their status
    ''' set to Warning as it is assigned.
    ''' </summary>
    Public Overrides Property Err As EddError
        Get
            ' The getter defers to the base property, while the setter writes the field and
            ' adjusts statuses.
            Return MyBase.Err
        End Get
        Set(value As EddError)
            _Err = value
            ' The statuses are set on the newly stored object, so these calls must come after the
            ' assignment; every replacement of Err applies them again.
            _Err.SetStatus(EddErrors.ERR_44, EddError.ErrorStatus.Warning)
            _Err.SetStatus(EddErrors.ERR_45, EddError.ErrorStatus.Warning)
            _Err.SetStatus(EddErrors.ERR_46, EddError.ErrorStatus.Warning)
        End Set
    End Property

    ''' <summary>
    ''' The column name is lower-cased, so any casing of External_URL triggers the check, and
    ''' changes to every other Files column return at once.
    ''' </summary>
    Private Sub files_ColumnChanged(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim columnName As String = e.Column.ColumnName.ToLower()
        If columnName <> "external_url" Then Return
        ERR_InvalidExternalUrl(e)
    End Sub
End Class
