''' <summary>The handler's rules that a load rests on, related cases grouped.</summary>
Public Class RuleTests

    ''' <summary>
    ''' Assigned through NewHandler's parameter in the constructor, so each test starts from a fresh
    ''' format.
    ''' </summary>
    Private ReadOnly efd As EddFormatDefinition
    Private ReadOnly handler As CA_SDWIS_Lab_Analytical_Data_Handler

    Public Sub New()
        handler = NewHandler(efd)
    End Sub

    <Fact>
    Public Sub Dates()
        ' Two days ahead stays in the future at any hour the test runs, and it is written in the
        ' MM/dd/yyyy form the other dates use.
        Dim future = Date.Today.AddDays(2).ToString("MM/dd/yyyy")
        Assert.True(HasError(handler, LoadOne(efd, "Lab_Sample_ID=A", "Lab_Receipt_Date=" & future), "Lab_Receipt_Date", EddErrors.ERR_5))
        ' A receipt date earlier than the default collection date gives ERR_6.
        Assert.True(HasError(handler, LoadOne(efd, "Lab_Sample_ID=B", "Lab_Receipt_Date=01/09/2024"), "Lab_Receipt_Date", EddErrors.ERR_6))
        Assert.True(HasError(handler, LoadOne(efd, "Lab_Sample_ID=C", "Analysis_Complete_Time=08:00"), "Analysis_Complete_Time", EddErrors.ERR_7))
        ' A start date earlier than the collection date carries both ERR_6 and ERR_34, so one cell
        ' can hold several flags at once.
        Dim early = LoadOne(efd, "Lab_Sample_ID=D", "Analysis_Start_Date=01/09/2024")
        Assert.True(HasError(handler, early, "Analysis_Start_Date", EddErrors.ERR_6))
        Assert.True(HasError(handler, early, "Analysis_Start_Date", EddErrors.ERR_34))
        Dim later = LoadOne(efd, "Lab_Sample_ID=E", "Analysis_Complete_Date=" & future)
        Assert.True(HasError(handler, later, "Analysis_Complete_Date", EddErrors.ERR_9))
        ' The unchanged default row has no Analysis_Start_Date error, which is the baseline for
        ' the cases above.
        Assert.False(LoadOne(efd, "Lab_Sample_ID=F").GetColumnError("Analysis_Start_Date").Length > 0)
    End Sub

    <Fact>
    Public Sub Composites()
        ' Composite_YN Y without a parent flag or composite date gives Type66 on both missing
        ' cells.
        Dim child = LoadOne(efd, "Lab_Sample_ID=A", "Composite_YN=Y")
        Assert.True(HasError(handler, child, "Composite_Parent_YN", EddErrors.Type66))
        Assert.True(HasError(handler, child, "Composite_Sample_Date", EddErrors.Type66))
        Assert.True(HasError(handler, LoadOne(efd, "Lab_Sample_ID=B", "Composite_Parent_YN=N"), "Composite_Parent_YN", EddErrors.ERR_24))
        ' Parent id P9 differs from the row's own id C, giving ERR_25. A composite date earlier
        ' than the collection date gives ERR_28 and ERR_27 on the two date cells.
        Dim parent = LoadOne(efd, "Lab_Sample_ID=C", "Composite_YN=Y", "Composite_Parent_YN=Y", "Composite_Parent_Sample_ID=P9", "Composite_Sample_Date=01/05/2024")
        Assert.True(HasError(handler, parent, "Composite_Parent_Sample_ID", EddErrors.ERR_25))
        Assert.True(HasError(handler, parent, "Composite_Sample_Date", EddErrors.ERR_28))
        Assert.True(HasError(handler, parent, "Collection_Date", EddErrors.ERR_27))
        ' With the parent id equal to its own Lab_Sample_ID and the composite date equal to the
        ' collection date, both cells are clean.
        Dim good = LoadOne(efd, "Lab_Sample_ID=D", "Composite_YN=Y", "Composite_Parent_YN=Y", "Composite_Parent_Sample_ID=D", "Composite_Sample_Date=01/10/2024")
        Assert.Equal("", good.GetColumnError("Composite_Parent_Sample_ID") & good.GetColumnError("Composite_Sample_Date"))
        ' A composite child needs no result; its parent is checked against children whose cells are empty.
        Dim composite = {"Composite_YN=Y", "Composite_Parent_Sample_ID=P2", "Composite_Sample_Date=01/10/2024"}
        ' Parent P2 and child E share the parent id and composite date. The child blanks its
        ' Result, units, Sample_Type and PS_Code.
        Dim group = Load(efd.GetTable("Chems_Rads"), Sample(composite.Concat({"Lab_Sample_ID=P2", "Composite_Parent_YN=Y"}).ToArray),
                         Sample(composite.Concat({"Lab_Sample_ID=E", "Composite_Parent_YN=N", "Result=", "Result_Units=", "Sample_Type=", "PS_Code="}).ToArray))
        Assert.False(HasError(handler, group(1), "Result", EddErrors.ERR08))
        ' The child's empty cells surface on the parent as ERR_33 and ERR_30.
        Assert.True(HasError(handler, group(0), "Sample_Type", EddErrors.ERR_33))
        Assert.True(HasError(handler, group(0), "PS_Code", EddErrors.ERR_30))
    End Sub

    <Fact>
    Public Sub Radionuclides()
        Dim uranium = {"Analyte_Code=4006", "Analysis_Method_Code=EPA 908.1", "Result_Units=PCI/L", "Reporting_Level_Units=PCI/L"}
        Dim missing = LoadOne(efd, uranium.Concat({"Lab_Sample_ID=A", "Reporting_Level=", "Reporting_Level_Units="}).ToArray)
        ' EPA 908.1 is an MDA95 exception for 4006, so no reporting level is needed; the count error is.
        Assert.False(HasError(handler, missing, "Reporting_Level", EddErrors.ERR_12))
        Assert.True(HasError(handler, missing, "Radiological_Count_Error", EddErrors.ERR66))
        ' Analyte 4010 with EPA 900.0 has no such exception, so an empty reporting level gives
        ' ERR_12.
        Dim gross = LoadOne(efd, "Lab_Sample_ID=B", "Analyte_Code=4010", "Analysis_Method_Code=EPA 900.0", "Result_Units=PCI/L", "Reporting_Level_Units=", "Reporting_Level=")
        Assert.True(HasError(handler, gross, "Reporting_Level", EddErrors.ERR_12))
        ' A count error on the default, non-radiological row gives ERR_14.
        Assert.True(HasError(handler, LoadOne(efd, "Lab_Sample_ID=C", "Radiological_Count_Error=0.2"), "Radiological_Count_Error", EddErrors.ERR_14))
        Dim counted = LoadOne(efd, uranium.Concat({"Lab_Sample_ID=D", "Radiological_Count_Error=0.2", "Reporting_Level=1"}).ToArray)
        Assert.Equal("", counted.GetColumnError("Radiological_Count_Error") & counted.GetColumnError("Reporting_Level"))
    End Sub

    <Fact>
    Public Sub UnitsAndIndicators()
        Assert.True(HasError(handler, LoadOne(efd, "Lab_Sample_ID=A", "Reporting_Level_Units="), "Reporting_Level_Units", EddErrors.ERR_10))
        Assert.True(HasError(handler, LoadOne(efd, "Lab_Sample_ID=B", "Result_Units="), "Result_Units", EddErrors.ERR_11))
        ' PCI/L fits neither unit for the default analyte, giving ERR_16 on the result and ERR_40
        ' on the reporting level.
        Dim wrongUnit = LoadOne(efd, "Lab_Sample_ID=C", "Result_Units=PCI/L", "Reporting_Level_Units=PCI/L")
        Assert.True(HasError(handler, wrongUnit, "Result_Units", EddErrors.ERR_16))
        Assert.True(HasError(handler, wrongUnit, "Reporting_Level_Units", EddErrors.ERR_40))
        ' With the indicator Y on the default result, ERR_35 lands on Result and ERR_15 on the
        ' indicator.
        Dim lessThan = LoadOne(efd, "Lab_Sample_ID=D", "Less_Than_Indicator=Y")
        Assert.True(HasError(handler, lessThan, "Result", EddErrors.ERR_35))
        Assert.True(HasError(handler, lessThan, "Less_Than_Indicator", EddErrors.ERR_15))
        ' Blanking Result and its units flags the empty Result with ERR08 and the indicator with
        ' ERR_36.
        Dim noResult = LoadOne(efd, "Lab_Sample_ID=E", "Result=", "Result_Units=")
        Assert.True(HasError(handler, noResult, "Less_Than_Indicator", EddErrors.ERR_36))
        Assert.True(HasError(handler, noResult, "Result", EddErrors.ERR08))
        ' A decimal comma in Result gives ERR_59.
        Assert.True(HasError(handler, LoadOne(efd, "Lab_Sample_ID=F", "Result=1,5"), "Result", EddErrors.ERR_59))
        ' After a load, every number written with a comma is flagged, not only those of the numeric columns.
        Assert.True(HasError(handler, LoadOne(efd, "Lab_Sample_ID=H", "Sample_Volume=1,000"), "Sample_Volume", EddErrors.ERR_59))
        ' A negative result with no exception for its analyte gives ERR_60.
        Assert.True(HasError(handler, LoadOne(efd, "Lab_Sample_ID=G", "Result=-0.5"), "Result", EddErrors.ERR_60))
    End Sub

    <Fact>
    Public Sub Certification()
        ' 9999 is no known certificate, hence ERR_37.
        Assert.True(HasError(handler, LoadOne(efd, "Lab_Sample_ID=A", "Lab_ELAP_CertID=9999"), "Lab_ELAP_CertID", EddErrors.ERR_37))
        Dim expired = LoadOne(efd, "Lab_Sample_ID=B", "Lab_ELAP_CertID=5678")
        ' Certificate 5678 exists, so no ERR_37, and its date problem shows as ERR_19 on
        ' Analysis_Start_Date.
        Assert.True(HasError(handler, expired, "Analysis_Start_Date", EddErrors.ERR_19))
        Assert.False(HasError(handler, expired, "Lab_ELAP_CertID", EddErrors.ERR_37))
        ' Without a database the user's client code is unknown, so no certificate is the user's.
        Assert.True(HasError(handler, expired, "Lab_ELAP_CertID", EddErrors.ERR_39))
        ' The default certificate raises no ERR_19.
        Assert.False(HasError(handler, LoadOne(efd, "Lab_Sample_ID=C"), "Analysis_Start_Date", EddErrors.ERR_19))
    End Sub

End Class
