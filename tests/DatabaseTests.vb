Imports EarthSoft.Common.Data
Imports Mono.Data.Sqlite

''' <summary>The handler's database jobs, on a SQLite file built from stubs/database.sql and rows of its own.</summary>
Public Class DatabaseTests

    ''' <summary>
    ''' Assigned through NewHandler's parameter in the constructor. xUnit builds a new instance for
    ''' each test, so each test gets a fresh format and handler.
    ''' </summary>
    Private ReadOnly efd As EddFormatDefinition
    Private ReadOnly handler As CA_SDWIS_Lab_Analytical_Data_Handler
    ''' <summary>
    ''' A random file name in the temp folder gives each test instance its own SQLite database, so
    ''' one test's rows and deletes never reach another's.
    ''' </summary>
    Private ReadOnly database As String = Path.Combine(Path.GetTempPath, Path.GetRandomFileName & ".sqlite")

    Public Sub New()
        ' The schema script must run first, since every insert after it targets its tables. The
        ' seeded rows give action levels for 1005 and C080, two lab certificates, three water
        ' systems, location states, user1, facilities 7 and 8, one sample S1 with its test and
        ' result, and a lab sample row with id 41.
        Execute(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "database.sql")),
                "insert into dt_action_level_parameter values ('CA_Analyte_Result_Unit', '1005', 'EPA 200.8', 'UG/L', null, null), ('CA_Analyte_Result_Unit', 'C080', 'EPA 200.8', 'UG/L', null, null), ('CA_NegativeValue_Exception', '1005', null, null, null, null)",
                "insert into dt_sdwis_lab_cert values ('LAB1', 1234, '2030-01-01'), ('LAB2', 5678, '2030-01-01')",
                "insert into dt_sdwis_water_system values ('CA0001_001_001', 'CA0001', 'C'), ('CA0002_001_001', 'CA0002', 'NTNC'), ('CA0003_001_001', 'CA0003', 'C')",
                "insert into dt_location values ('CA0003_001_001', 'R'), ('CA0001_001_001', 'A')",
                "insert into st_user values ('user1', '1234')",
                "insert into dt_facility values (7, 'CA0001'), (8, 'CA0002')",
                "insert into dt_sample values (7, 70, '1234_S1_20240110', 'S1', '2024-01-10', 'CA0001_001_001')",
                "insert into dt_test values (7, 700, 70, 'EPA 200.8', '2024-01-11 09:00:00')", "insert into dt_result values (7, 700, '7440-38-2')",
                "insert into rt_analyte values ('7440-38-2')", "insert into rt_analyte_var values ('7440-38-2', '1005')",
                "insert into DT_SDWIS_LAB_SAMPLE values (41, 7, 'CA0001_001_001', 'B1')")
        Dim package = NewPackage()
        ' The package's action levels are used; the certificates come from the database.
        package.Tables.Remove("dt_sdwis_lab_cert")
        ' The connection is set before the handler is built, so its database lookups go to this
        ' file as user1.
        package.Connection = New Connection(database, "user1")
        handler = NewHandler(efd, package)
    End Sub

    Private Sub Execute(ParamArray statements As String())
        ' Each call opens and closes its own connection, so a statement run from a test, such as
        ' the delete in FacilityIds, is written before the handler reads the file again.
        Using connection As New SqliteConnection("Data Source=" & database & ";Version=3")
            connection.Open()
            ' Statements run in the given order, one command each, so a statement may rely on
            ' tables made by an earlier one.
            For Each statement In statements
                Using command As New SqliteCommand(statement, connection)
                    command.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    <Fact>
    Public Sub AddDataHandlersReadsTheDatabase()
        ' CA9999_001_001 is not in dt_sdwis_water_system and XX is not a listed unit. Both cells
        ' fail the enumeration, and PS_Code also gets ERR_20.
        Dim unknown = LoadOne(efd, "Lab_Sample_ID=A", "PS_Code=CA9999_001_001", "Result_Units=XX")
        Assert.True(HasError(handler, unknown, "PS_Code", EddErrors.ERR_20))
        Assert.True(HasError(handler, unknown, "PS_Code", EddErrors.NotInEnumeration))
        Assert.True(HasError(handler, unknown, "Result_Units", EddErrors.NotInEnumeration))
        ' C080 on the default system, seeded as 'C', gets ERR_42. The same analyte on CA0002,
        ' seeded as 'NTNC', does not.
        Assert.True(HasError(handler, LoadOne(efd, "Lab_Sample_ID=B", "Analyte_Code=C080"), "Analyte_Code", EddErrors.ERR_42))
        Assert.False(HasError(handler, LoadOne(efd, "Lab_Sample_ID=C", "Analyte_Code=C080", "PS_Code=CA0002_001_001"), "Analyte_Code", EddErrors.ERR_42))
        ' CA0003 is seeded 'R' in dt_location while CA0001 is 'A', and only the CA0003 row gets
        ' ERR_43.
        Assert.True(HasError(handler, LoadOne(efd, "Lab_Sample_ID=D", "PS_Code=CA0003_001_001"), "PS_Code", EddErrors.ERR_43))
        ' Certificate 5678 exists, so it gets no ERR_37. It is seeded for LAB2, so it is expected
        ' to get ERR_39 for user1.
        Dim other = LoadOne(efd, "Lab_Sample_ID=E", "Lab_ELAP_CertID=5678", "Analyte_Code=9999")
        Assert.True(HasError(handler, other, "Lab_ELAP_CertID", EddErrors.ERR_39))
        Assert.False(HasError(handler, other, "Lab_ELAP_CertID", EddErrors.ERR_37))
        Assert.True(HasError(handler, other, "Analyte_Code", EddErrors.NotInLookup))
        Dim good = LoadOne(efd, "Lab_Sample_ID=F")
        ' The failure message names each column in error and its text, so a broken run shows which
        ' rule fired.
        Assert.False(good.HasErrors, String.Join("; ", good.GetColumnsInError.Select(Function(c) c.ColumnName & ": " & good.GetColumnError(c))))
        ' A package without action levels: they come from the database, negative-value exceptions too.
        Dim package = NewPackage()
        package.Tables.Remove("dt_action_level_parameter")
        ' The second handler reuses the constructor's connection, so it reads the same seeded
        ' file.
        package.Connection = efd.package.Connection
        Dim fromDatabase As EddFormatDefinition = Nothing
        Dim databaseHandler = NewHandler(fromDatabase, package)
        Assert.True(HasError(databaseHandler, LoadOne(fromDatabase, "Analyte_Code=9999"), "Analyte_Code", EddErrors.NotInLookup))
        ' The seeded CA_NegativeValue_Exception row is expected to cover this row's analyte, so
        ' Result -1 passes without ERR_60.
        Assert.False(HasError(databaseHandler, LoadOne(fromDatabase, "Lab_Sample_ID=B", "Result=-1"), "Result", EddErrors.ERR_60))
    End Sub

    <Fact>
    Public Sub FacilityIds()
        Dim row = LoadOne(efd)
        ' Facility 7 is the dt_facility row seeded for CA0001, the default row's water system.
        Assert.Equal(7L, handler.GetFacilityId(row))
        Execute("delete from dt_facility")
        ' The id is still 7 after dt_facility is emptied, so the result does not depend on a fresh
        ' read of that table.
        Assert.Equal(7L, handler.GetFacilityId(row))
        ' CA0002's facility 8 existed only in the deleted table, and the lookup returns
        ' DBNull.Value rather than a number or an error.
        Assert.Equal(DBNull.Value, handler.GetFacilityId(LoadOne(efd, "Lab_Sample_ID=B", "PS_Code=CA0002_001_001")))
        ' A Files row carries its own Water_System and PS_Code, which GetFileFacilityId reads
        ' instead of a Chems_Rads row.
        Dim fileRow = Load(efd.GetTable("Files"), {"Water_System=CA0001", "PS_Code=CA0001_001_001"})(0)
        Assert.Equal(7L, handler.GetFileFacilityId(fileRow))
    End Sub

    <Fact>
    Public Sub SampleAndTestIds()
        Dim target As New DataSet
        ' Fill copies the seeded rows into target, so each NewRow below has the database's
        ' columns.
        efd.package.Connection.Fill(target, "dt_sample", New SafeSqlString("select facility_id, sample_id, sys_sample_code, sys_loc_code from dt_sample"))
        efd.package.Connection.Fill(target, "dt_test", New SafeSqlString("select * from dt_test"))
        Dim row = LoadOne(efd)
        ' The code joins client code 1234, Lab_Sample_ID S1 and the collection date as year, month
        ' and day digits, which matches the seeded dt_sample row.
        Assert.Equal("1234_S1_20240110", handler.ConcatenateSysSampleCode(row))
        Assert.Equal(70, handler.GetSampleId(row, target.Tables("dt_sample").NewRow))
        Assert.Equal(700, handler.GetTestID(row, target.Tables("dt_test").NewRow))
        ' S2 has no dt_sample row, so both lookups fall back to -1. The empty start date leaves no
        ' test time to match either.
        Dim other = LoadOne(efd, "Lab_Sample_ID=S2", "Analysis_Start_Date=")
        Assert.Equal(-1, handler.GetSampleId(other, target.Tables("dt_sample").NewRow))
        Assert.Equal(-1, handler.GetTestID(other, target.Tables("dt_test").NewRow))
        ' An unknown water system also yields -1 from GetTestID.
        Assert.Equal(-1, handler.GetTestID(LoadOne(efd, "Lab_Sample_ID=S3", "PS_Code=CA0009_001_001"), target.Tables("dt_test").NewRow))
        ' popHt maps each sys_sample_code in target's dt_sample to its sys_loc_code.
        Assert.Equal("CA0001_001_001", handler.popHt(target)("1234_S1_20240110"))
    End Sub

    <Fact>
    Public Sub EuidsAreReusedOrReserved()
        ' The CSV takes the database file's random name plus ".csv", so it is unique to this test
        ' instance.
        Dim csv = database & ".csv"
        File.WriteAllText(csv, Delimited(",", Sample("B_LAB_SAMPLE_NUM=B1"), Sample("Lab_Sample_ID=S2", "B_LAB_SAMPLE_NUM=B2"), Sample("Lab_Sample_ID=S3", "PS_Code=CA0009_001_001")))
        Assert.True(handler.Open(csv, efd, "Chems_Rads"))
        Dim source = efd.GetTable("Chems_Rads")
        Dim target As New DataTable("DT_SDWIS_LAB_SAMPLE")
        ' B1 is seeded in DT_SDWIS_LAB_SAMPLE with euid 41, so that id is reused.
        Assert.Equal(41, handler.GetEuid(source.Rows(0), target.NewRow))
        ' B2 has no seeded row, so each call reserves a new id. Two calls on the same row must
        ' return different values.
        Dim first = handler.GetEuid(source.Rows(1), target.NewRow)
        Assert.NotEqual(first, handler.GetEuid(source.Rows(1), target.NewRow))
        ' A facility not in the database has no euid yet, so one is reserved.
        Assert.True(handler.GetEuid(source.Rows(2), target.NewRow) > first)
    End Sub

    <Fact>
    Public Sub ValuesForTheTargetRows()
        ' Reporting_Level 12 is above the analyte's MCL of 10, which yields RL_to_MCL. Lowering it
        ' to 5 below yields RL_to_DLR.
        Dim row = LoadOne(efd, "Reporting_Level=12", "Result=15", "Composite_Parent_Sample_ID=P1")
        Assert.Equal("LAB1", handler.GetLabCode(row))
        ' For CA0001_001_001 the wsf_state_asgn_id part is "001".
        Assert.Equal("001", handler.SplitPsCode(row, "wsf_state_asgn_id"))
        Assert.Equal("RL_to_MCL", handler.SetApprovalCode(row))
        row("Reporting_Level") = "5"
        Assert.Equal("RL_to_DLR", handler.SetApprovalCode(row))
        ' An analyte code without a mapping is looked up as it is.
        row("Analyte_Code") = "7440-38-2"
        Assert.Equal("RL_to_DLR", handler.SetApprovalCode(row))
        row("Analyte_Code") = "1005"
        ' The seeded rt_analyte_var row maps 1005 to 7440-38-2.
        Assert.Equal("7440-38-2", handler.RemapAnalyteCode(row))
        Assert.Equal("CA_SDWIS", handler.RemapCode("Lab_ELAP_CertID", row, "lab_code", Nothing))
        ' The padded column name " Result " is expected to be trimmed before the lookup.
        Assert.True(handler.HasValue(row, " Result "))
        ' Built like the sys sample code, but with the parent id P1 in place of Lab_Sample_ID.
        Assert.Equal("1234_P1_20240110", handler.ConcatenateCompositeParentSampleCode(row))
        Dim files = efd.GetTable("Files")
        Dim file = Load(files, {"file_name=a.pdf", "file_date=01/10/2024 14:32:59", "content=QQ=="}, {"file_name=b", "external_url=http://localhost/b"})
        ' Seconds are dropped, so 14:32:59 comes back as 14:32:00.
        Assert.Equal(New DateTime(2024, 1, 10, 14, 32, 0), handler.GetFileDate(file(0)))
        ' Content already in the row is returned unchanged.
        Assert.Equal("QQ==", handler.GetFileContent(file(0), files.NewRow))
        Dim target = files.NewRow
        ' With no content but an external_url, the URL text is encoded with the default encoding
        ' and then as base64, and file_type on the target row is set to ".uri".
        Assert.Equal(Convert.ToBase64String(Text.Encoding.Default.GetBytes("http://localhost/b")), handler.GetFileContent(file(1), target))
        Assert.Equal(".uri", target("file_type"))
    End Sub

    <Fact>
    Public Sub Err71AgainstTheSampleHistory()
        Dim row = LoadOne(efd, "Collection_Date=03/10/2024", "Analyte_Code=1005")
        ' ERR71 is called directly with a built change event, so the rule runs without going
        ' through the table's own events.
        handler.ERR71(New DataColumnChangeEventArgs(row, row.Table.Columns("Collection_Date"), row("Collection_Date")))
        Assert.True(HasError(handler, row, "Collection_Date", EddErrors.ERR_107))
        ' Set to the seeded sample's collection date, the rule clears ERR_107. A null date
        ' afterwards leaves nothing to compare and raises nothing.
        row("Collection_Date") = "01/10/2024"
        handler.ERR71(New DataColumnChangeEventArgs(row, row.Table.Columns("Collection_Date"), row("Collection_Date")))
        Assert.False(HasError(handler, row, "Collection_Date", EddErrors.ERR_107))
        row("Collection_Date") = DBNull.Value
        handler.ERR71(New DataColumnChangeEventArgs(row, row.Table.Columns("Collection_Date"), row("Collection_Date")))
        Assert.False(HasError(handler, row, "Collection_Date", EddErrors.ERR_107))
    End Sub

End Class
