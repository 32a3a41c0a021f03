Imports ICSharpCode.SharpZipLib.Zip

''' <summary>Opening EDD files through the handler's Open and OpenStream, as the host calls them.</summary>
Public Class ReaderTests

    Private ReadOnly efd As EddFormatDefinition
    Private ReadOnly handler As CA_SDWIS_Lab_Analytical_Data_Handler
    ''' <summary>
    ''' Each test instance gets its own new temp folder, so files written by Write cannot clash.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, Path.GetRandomFileName)).FullName
    ''' <summary>
    ''' Stored in the package as report.pdf and compared later with the Files row's base64 content.
    ''' </summary>
    Private ReadOnly pdf As Byte() = Text.Encoding.ASCII.GetBytes("%PDF-1.4 lab report")

    Public Sub New()
        ' efd is filled through NewHandler's parameter, which a ReadOnly field allows only inside
        ' the constructor.
        handler = NewHandler(efd)
    End Sub

    ''' <summary>
    ''' Read afresh on each use, so it always shows the table that the last Open filled.
    ''' </summary>
    Private ReadOnly Property Chems As EddTable
        Get
            Return efd.GetTable("Chems_Rads")
        End Get
    End Property

    Private Function Write(ByVal name As String, ByVal text As String) As String
        Dim file = Path.Combine(folder, name)
        IO.File.WriteAllText(file, text)
        Return file
    End Function

    Private Shared Function Data(ByVal name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", name)
    End Function

    Private Function Package() As Byte()
        ' Two tab-delimited tables plus the PDF stored under the name its Files row gives in
        ' file_name, so the load can join the bytes to that row.
        Dim entries = {("Chems_Rads.txt", Delimited(vbTab, Sample(), Sample("Lab_Sample_ID=S2", "Result=0.5"))),
                       ("Files.txt", Delimited(vbTab, {"Water_System=CA0001", "PS_Code=CA0001_001_001", "file_name=report.pdf"}))}
        Using bytes As New MemoryStream
            ' IsStreamOwner False leaves the MemoryStream open when the zip stream is disposed.
            ' Disposing the zip finishes the archive before ToArray reads it.
            Using zip As New ZipOutputStream(bytes) With {.IsStreamOwner = False}
                For Each entry In entries
                    zip.PutNextEntry(New ZipEntry(entry.Item1))
                    Dim content = Text.Encoding.UTF8.GetBytes(entry.Item2)
                    zip.Write(content, 0, content.Length)
                Next
                zip.PutNextEntry(New ZipEntry("report.pdf"))
                zip.Write(pdf, 0, pdf.Length)
            End Using
            Return bytes.ToArray
        End Using
    End Function

    Private Sub AssertPackageLoaded()
        Assert.Equal(2, Chems.Rows.Count)
        ' Row 1's Result 0.5 carries ERR_1, which proves the rules ran during the package load.
        Assert.True(HasError(handler, Chems.Rows(1), "Result", EddErrors.ERR_1))
        ' Content equal to the PDF's base64 proves the Files row was joined to the zip entry named
        ' in file_name.
        Assert.Equal(Convert.ToBase64String(pdf), efd.GetTable("Files").Rows(0)("content"))
    End Sub

    <Fact>
    Public Sub CsvWithACommentLine()
        ' The "#" row still counts among the three rows but carries no flags, while row 2 after it
        ' is still checked.
        Dim file = Write("lab.csv", Delimited(",", Sample(), {"Lab_ELAP_CertID=# checked by hand"}, Sample("Lab_Sample_ID=S2", "Result=0.5")))
        Assert.True(handler.Open(file, efd, "Chems_Rads"))
        Assert.Equal(3, Chems.Rows.Count)
        Assert.False(Chems.Rows(1).HasErrors)
        Assert.True(HasError(handler, Chems.Rows(2), "Result", EddErrors.ERR_1))
    End Sub

    <Fact>
    Public Sub TextThroughTheDefaultBranch()
        ' A comma inside a tab-delimited field stays part of the value.
        Dim file = Write("lab.txt", Delimited(vbTab, Sample("Sample_Comments=a, b"), Sample("Lab_Sample_ID=S2")))
        Assert.True(handler.Open(file, efd, "Chems_Rads"))
        Assert.Equal("a, b", Chems.Rows(0)("Sample_Comments"))
        Assert.Equal("S2", Chems.Rows(1)("Lab_Sample_ID"))
    End Sub

    <Theory>
    <InlineData("chems.xlsx")>
    <InlineData("chems.xls")>
    Public Sub Workbooks(ByVal name As String)
        ' Unlike the csv calls, no table name is passed here.
        Assert.True(handler.Open(Data(name), efd))
        Assert.Equal(2, Chems.Rows.Count)
        Assert.True(HasError(handler, Chems.Rows(1), "Result", EddErrors.ERR_1))
        ' Typed dates, times and numbers read as the workbook shows them: the same rows and flags as a .csv's.
        Dim csv As EddFormatDefinition = Nothing
        ' A csv with the same values serves as the reference for both workbook kinds.
        NewHandler(csv).Open(Write("chems.csv", Delimited(",", Sample(), Sample("Lab_Sample_ID=S2", "Lab_Receipt_Date=01/10/2099", "Result=0.5"))), csv, "Chems_Rads")
        ' Joins each cell's text with its error, so one comparison covers both values and flags.
        Dim flags = Function(row As DataRow) String.Join("|", row.Table.Columns.Cast(Of DataColumn).Select(Function(c) row(c).ToString & "=" & row.GetColumnError(c)))
        Assert.Equal(csv.GetTable("Chems_Rads").Rows.Cast(Of DataRow).Select(flags), Chems.Rows.Cast(Of DataRow).Select(flags))
    End Sub

    <Fact>
    Public Sub AbbreviatedWorkbook()
        Assert.True(handler.Open(Data("abbreviated.sdwis.xlsx"), efd))
        ' Row 0 of each sheet, its #name headers, is not loaded.
        Assert.Equal(2, Chems.Rows.Count)
        ' Rows(1) is the second result row, read from under its sample row.
        Assert.Equal("S1", Chems.Rows(1)("Lab_Sample_ID"))
        Assert.Equal("01/10/2024", Chems.Rows(1)("Collection_Date"))
        ' The sample row's empty cells stay null in the result rows under it, like its own.
        Assert.Equal("", Chems.Rows(1).GetColumnError("Collection_Address"))
        Assert.True(HasError(handler, Chems.Rows(1), "Result", EddErrors.ERR_1))
        Assert.Equal("report.pdf", efd.GetTable("Files").Rows(0)("file_name"))
        ' One sheet with data is enough, and a blank cell in it stays null.
        Dim filesOnly As EddFormatDefinition = Nothing
        Assert.True(NewHandler(filesOnly).Open(Data("files.sdwis.xlsx"), filesOnly))
        Assert.Equal(0, filesOnly.GetTable("Chems_Rads").Rows.Count)
        ' The sheet's blank Water_System cell loads as null, not as an empty string.
        Assert.True(filesOnly.GetTable("Files").Rows(0).IsNull("Water_System"))
    End Sub

    <Fact>
    Public Sub XmlEdd()
        Dim file = Write("lab.xml", "<EDD><Chems_Rads><Lab_Sample_ID>S1</Lab_Sample_ID><Result>0.5</Result><Reporting_Level>1</Reporting_Level></Chems_Rads>" &
                         "<Files><file_name>report.pdf</file_name></Files></EDD>")
        Assert.True(handler.Open(file, efd))
        Assert.True(HasError(handler, Chems.Rows(0), "Result", EddErrors.ERR_1))
        Assert.Equal("report.pdf", efd.GetTable("Files").Rows(0)("file_name"))
    End Sub

    <Theory>
    <InlineData("lab.zip")>
    <InlineData("lab.edd")>
    Public Sub ZipPackage(ByVal name As String)
        Dim file = Path.Combine(folder, name)
        IO.File.WriteAllBytes(file, Package())
        Assert.True(handler.Open(file, efd))
        AssertPackageLoaded()
    End Sub

    <Fact>
    Public Sub ZipPackageThroughOpenStream()
        Using stream As New MemoryStream(Package())
            Assert.True(handler.OpenStream("lab.zip", stream, efd))
        End Using
        AssertPackageLoaded()
        ' A stream that is no zip fails, and the load mode is restored all the same.
        Assert.ThrowsAny(Of Exception)(Function() handler.OpenStream("lab.zip", New MemoryStream(pdf), efd))
        Assert.Equal(EddFormatDefinition.EddLoadModes.Check_Data, efd.LoadMode)
    End Sub

    <Fact>
    Public Sub AccessDatabase()
        Assert.True(handler.Open(Data("Files.mdb"), efd))
        Dim files = efd.GetTable("Files")
        Assert.True(files.Rows.Count > 0)
        ' The Access file's PS_Code arrives as the text "0".
        Assert.Equal("0", files.Rows(0)("PS_Code"))
    End Sub

    <Fact>
    Public Sub EmptyFilesLoadNothing()
        ' An empty csv returns False instead of throwing, and so does an empty workbook, leaving
        ' no rows.
        Assert.False(handler.Open(Write("empty.csv", ""), efd, "Chems_Rads"))
        Assert.False(handler.Open(Data("empty.sdwis.xlsx"), efd))
        Assert.Equal(0, Chems.Rows.Count)
    End Sub

End Class
