''' <summary>The host-library core: the format, AddDataHandlers, a load and cell edits.</summary>
Public Class CoreTests

    <Fact>
    Public Sub AddDataHandlersSetsLookupsThatTheHostChecks()
        ' efd is Nothing here and NewHandler must fill it through its parameter, since the next
        ' lines read the format through efd.
        Dim efd As EddFormatDefinition = Nothing
        Dim handler = NewHandler(efd)
        ' Row 0 keeps Sample's defaults and is expected to pass every lookup. Row 1 overrides four
        ' fields, so its analyte, method and units are checked against lookups keyed by an analyte
        ' code that is not listed.
        Dim rows = Load(efd.GetTable("Chems_Rads"), Sample(), Sample("Lab_Sample_ID=S2", "Analyte_Code=9999", "Analysis_Method_Code=EPA 908.1", "Result_Units=PCI/L"))
        ' Both asserts on row 0 must stay false. Otherwise the lookups set by AddDataHandlers
        ' would reject a valid default row as well as the bad one.
        Assert.False(HasError(handler, rows(0), "Analyte_Code", EddErrors.NotInLookup))
        Assert.False(HasError(handler, rows(0), "Analysis_Method_Code", EddErrors.NotInLookup))
        Assert.True(HasError(handler, rows(1), "Analyte_Code", EddErrors.NotInLookup))
        ' EPA 908.1 is a listed method, but not for this analyte; PCI/L likewise.
        Assert.True(HasError(handler, rows(1), "Analysis_Method_Code", EddErrors.NotInLookup))
        Assert.True(HasError(handler, rows(1), "Result_Units", EddErrors.NotInLookup))
    End Sub

    <Fact>
    Public Sub LoadedRowsCarryTheHandlersFlagsAndCommentRowsNone()
        Dim efd As EddFormatDefinition = Nothing
        Dim handler = NewHandler(efd)
        ' The third row's first field starts with "#". Its Result 0.1 is below its Reporting_Level
        ' 1, yet the row is expected to carry no flag at all, so it is treated as a comment row.
        Dim rows = Load(efd.GetTable("Chems_Rads"),
                        Sample("Result=0.5"),
                        Sample("Collection_Date=01/09/2024"),
                        {"Lab_ELAP_CertID=# comment", "Lab_Sample_ID=S1", "Result=0.1", "Reporting_Level=1"})
        ' ERR_1 is expected on both cells of the pair, Result and Reporting_Level, so the rule
        ' marks each side.
        Assert.True(HasError(handler, rows(0), "Result", EddErrors.ERR_1))
        Assert.True(HasError(handler, rows(0), "Reporting_Level", EddErrors.ERR_1))
        ' Only the row with the overridden Collection_Date gets ERR_58, and row 0 keeps its
        ' default date clean, so the flag follows the value and not the column.
        Assert.True(HasError(handler, rows(1), "Collection_Date", EddErrors.ERR_58))
        Assert.False(HasError(handler, rows(0), "Collection_Date", EddErrors.ERR_58))
        Assert.False(rows(2).HasErrors)
    End Sub

    <Fact>
    Public Sub AfterDataLoadRewritesDatesAndFillsResiduals()
        Dim efd As EddFormatDefinition = Nothing
        ' The handler itself is not kept here. Only its filling of efd is needed for the
        ' after-load rewrites to run.
        NewHandler(efd)
        ' Row 0's date has no separators and must come back with slashes. Row 2 differs from the
        ' defaults only by a lower-case Lab_Sample_ID and sets no residuals, yet it is expected to
        ' receive row 1's residual, so rows are matched ignoring case.
        Dim rows = Load(efd.GetTable("Chems_Rads"),
                        Sample("Collection_Date=01102024"),
                        Sample("Free_Chlorine_Residual=0.8", "Total_Chlorine_Residual=1.1"),
                        Sample("Lab_Sample_ID=s1"))
        Assert.Equal("01/10/2024", rows(0)("Collection_Date"))
        Assert.Equal("0.8", rows(0)("Free_Chlorine_Residual"))
        Assert.Equal("1.1", rows(2)("Total_Chlorine_Residual"))
    End Sub

    <Fact>
    Public Sub EditingACellRerunsItsRules()
        Dim efd As EddFormatDefinition = Nothing
        Dim handler = NewHandler(efd)
        Dim row = Load(efd.GetTable("Chems_Rads"), Sample())(0)
        ' Writing the cell directly on the loaded row reruns the column's rules without a reload.
        row("Result") = "0.5"
        Assert.True(HasError(handler, row, "Result", EddErrors.ERR_1))
        ' Raising Result to 2 clears ERR_1 from Result and from the paired Reporting_Level cell,
        ' so the rule removes what it set on each side.
        row("Result") = "2"
        Assert.False(HasError(handler, row, "Result", EddErrors.ERR_1))
        Assert.False(HasError(handler, row, "Reporting_Level", EddErrors.ERR_1))
        ' A number written with a letter is flagged until it is written in digits.
        row("Result") = "1E1"
        Assert.True(HasError(handler, row, "Result", CType(67, EddErrors)))
        ' The same edit path clears the flag once the value is written in digits.
        row("Result") = "10"
        Assert.False(HasError(handler, row, "Result", CType(67, EddErrors)))
    End Sub

    <Fact>
    Public Sub ErrorMessagesAndWarnings()
        Dim efd As EddFormatDefinition = Nothing
        Dim handler = NewHandler(efd)
        ' ErrorMessage maps a code to its text without needing any row.
        Assert.Equal("Date cannot be in the future.", handler.ErrorMessage(EddErrors.ERR_5))
        ' Reporting level 20 UG/L exceeds arsenic's MCL of 10 (ERR_44, a warning); 0.02 MG/L is 20 UG/L.
        Dim rows = Load(efd.GetTable("Chems_Rads"), Sample("Reporting_Level=20", "Result=30"), Sample("Lab_Sample_ID=S2", "Reporting_Level=0.02", "Reporting_Level_Units=MG/L", "Result=30"))
        ' Warnings are stored in the column error as "(warning) " followed by the message, so
        ' Contains checks exactly that join.
        Assert.Contains("(warning) " & handler.ErrorMessage(EddErrors.ERR_44), rows(0).GetColumnError("Reporting_Level"))
        Assert.True(HasError(handler, rows(1), "Reporting_Level", EddErrors.ERR_44))
        ' A cleared reporting level has no limit to exceed.
        rows(1)("Reporting_Level") = DBNull.Value
        ' Setting DBNull reruns the rule, and the stale ERR_44 must be removed rather than left
        ' behind.
        Assert.False(HasError(handler, rows(1), "Reporting_Level", EddErrors.ERR_44))
        ' A uranium row with its method, units and count error given, so the only expected remark
        ' on Reporting_Level is the ERR_46 warning.
        Dim uranium = Load(efd.GetTable("Chems_Rads"), Sample("Lab_Sample_ID=S3", "Analyte_Code=4006", "Analysis_Method_Code=EPA 908.1", "Result_Units=PCI/L", "Reporting_Level_Units=PCI/L", "Reporting_Level=3", "Result=5", "Radiological_Count_Error=0.1"))(0)
        Assert.Contains("(warning) " & handler.ErrorMessage(EddErrors.ERR_46), uranium.GetColumnError("Reporting_Level"))
    End Sub

End Class
