Imports System.Net
Imports Infragistics.Win.UltraWinGrid

''' <summary>The host example's start, and the jobs that run from it.</summary>
Public Class HostTests
    Implements IDisposable

    ''' <summary>
    ''' Captures console output, where the host writes each error as tab-separated table, line,
    ''' column and message.
    ''' </summary>
    Private ReadOnly output As New StringWriter
    ''' <summary>
    ''' Kept so that Dispose, which xUnit calls after each test, can restore the real console.
    ''' </summary>
    Private ReadOnly standardOutput As TextWriter = Console.Out
    Private ReadOnly host As Host

    Public Sub New()
        ' The console is redirected before Host is built, so output written during its start is
        ' captured too.
        Console.SetOut(output)
        host = New Host
        ' Showing the form creates its grids and controls, which Grid and the edit tests look up.
        host.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The host is disposed before the console is restored, so anything it writes while closing
        ' still goes to output.
        host.Dispose()
        Console.SetOut(standardOutput)
    End Sub

    Private Function Grid(ByVal table As String) As DataGridView
        ' First throws if no grid is bound to that table, which fails the test at once.
        Return AllControls(host).OfType(Of UltraGrid).First(Function(g) g.DataSource Is host.efd.Tables(table))
    End Function

    <Fact>
    Public Sub StartLoadsTheFormatReferenceValuesAndDatabaseAndCreatesTheHandler()
        ' Start is expected to register the handler as the format's custom handler.
        Assert.Same(host.handler, host.efd.CustomHandler)
        Assert.True(host.efd.package.Tables("dt_action_level_parameter").Rows.Count > 0)
        Assert.True(host.OpenFile(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Chems_Rads.csv")))
        ' Result below the reporting level; PS_Code CA0003 is inactive in the database.
        Assert.Contains("Chems_Rads" & vbTab & "line 3" & vbTab & "Result" & vbTab & "Results should be", output.ToString)
        Assert.Contains("line 5" & vbTab & "PS_Code" & vbTab & "This PS_Code is not active.", output.ToString)
    End Sub

    <Fact>
    Public Sub EditingACellRechecksItAndItsDependentCells()
        host.OpenFile(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Chems_Rads.csv"))
        Dim chems = Grid("Chems_Rads")
        Dim rows = host.efd.Tables("Chems_Rads").Rows
        ' A value set through the grid cell reaches the data row, and Result and its paired
        ' Reporting_Level are rechecked together.
        chems.Rows(2).Cells("Result").Value = "2"
        Assert.Equal("", rows(2).GetColumnError("Result") & rows(2).GetColumnError("Reporting_Level"))
        ' A cell cleared in the grid holds null, as a required value that is missing.
        chems.CurrentCell = chems.Rows(2).Cells("Result")
        ' Edit mode with its text control emptied, then EndEdit, acts like a user clearing the
        ' cell and committing it.
        chems.BeginEdit(True)
        chems.EditingControl.Text = ""
        chems.EndEdit()
        Assert.True(HasError(host.handler, rows(2), "Result", EddErrors.ERR11))
        ' Row 1 takes the id S3, which rows 3 and 4 already use, and the test expects flag 38 on
        ' its Lab_Sample_ID.
        chems.Rows(1).Cells("Lab_Sample_ID").Value = "S3"
        Assert.True(HasError(host.handler, rows(1), "Lab_Sample_ID", 38))
        ' Restoring S1 takes row 1 out of the S3 group before the PS_Code repair below.
        chems.Rows(1).Cells("Lab_Sample_ID").Value = "S1"
        ' Mending the second S3 row's PS_Code clears the first S3 row's flag too.
        chems.Rows(4).Cells("PS_Code").Value = "CA0002_001_001"
        Assert.Equal("", rows(1).GetColumnError("Lab_Sample_ID") & rows(3).GetColumnError("Lab_Sample_ID") & rows(4).GetColumnError("Lab_Sample_ID"))
        ' Given the Lab_Sample_ID of S2's row, which has another PS_Code, a row is flagged and so is S2's.
        chems.Rows(4).Cells("Lab_Sample_ID").Value = "S2"
        Assert.True(HasError(host.handler, rows(4), "Lab_Sample_ID", 38) AndAlso HasError(host.handler, rows(2), "Lab_Sample_ID", 38))
        ' Opening another file after an edit keeps the window running and shows the new rows.
        Assert.True(host.OpenFile(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Files.txt")))
        Assert.Equal(1, Grid("Files").RowCount)
    End Sub

    <Fact>
    Public Sub AValuePickedFromACellsListIsCommittedAndChecked()
        host.OpenFile(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Chems_Rads.csv"))
        Dim chems = Grid("Chems_Rads")
        ' An edit gets the host's own checks too; a value picked from the list then clears their flag.
        chems.Rows(4).Cells("PS_Code").Value = "CA9999"
        Assert.True(HasError(host.handler, host.efd.Tables("Chems_Rads").Rows(4), "PS_Code", EddErrors.NotInEnumeration))
        chems.CurrentCell = chems.Rows(4).Cells("PS_Code")
        chems.BeginEdit(True)
        ' PS_Code edits through a ComboBox, whose list holds the allowed codes.
        Dim list = CType(chems.EditingControl, ComboBox)
        list.SelectedItem = "CA0002_001_001"
        ' OnDropDownClosed is protected, so reflection invokes it to act as the user closing the
        ' list after a pick. The test expects this to commit the choice to the row and recheck it.
        GetType(ComboBox).GetMethod("OnDropDownClosed", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(list, {EventArgs.Empty})
        Dim rows = host.efd.Tables("Chems_Rads").Rows
        Assert.Equal("CA0002_001_001", rows(4)("PS_Code"))
        Assert.Equal("", rows(4).GetColumnError("PS_Code"))
    End Sub

    <Fact>
    Public Sub TheFileButtonPicksAFile()
        host.OpenFile(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Files.txt"))
        Dim picked = Path.Combine(Path.GetTempPath, Path.GetRandomFileName & ".pdf")
        File.WriteAllText(picked, "%PDF-1.4")
        ' The file dialog runs its own message loop once shown. This Windows Forms timer ticks
        ' inside that loop, fills in the path and presses Open, so the click below can return.
        Dim answer As New Timer With {.Interval = 200}
        AddHandler answer.Tick, Sub()
                                    ' Any open form other than the host is taken as the dialog.
                                    ' Until one appears, each tick returns and waits for the next.
                                    Dim fileDialog = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f IsNot host)
                                    If fileDialog Is Nothing Then Return
                                    ' The timer is stopped before acting, so a later tick cannot
                                    ' press Open on some other form.
                                    answer.Stop()
                                    ' The enabled, editable combo box is taken as the dialog's
                                    ' file-name box.
                                    AllControls(fileDialog).OfType(Of ComboBox).First(Function(c) c.Enabled AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = picked
                                    AllControls(fileDialog).OfType(Of Button).First(Function(b) b.Text = "Open").PerformClick()
                                End Sub
        answer.Start()
        Dim files = Grid("Files")
        ' OnCellContentClick is protected. Invoking it on row 0's file_name cell stands for a
        ' click that opens the dialog.
        GetType(DataGridView).GetMethod("OnCellContentClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(files, {New DataGridViewCellEventArgs(files.Columns("file_name").Index, 0)})
        Dim row = host.efd.Tables("Files").Rows(0)
        Assert.Equal(Path.GetFileName(picked), row("file_name"))
        Assert.Equal(".pdf", row("file_type"))
        ' Besides name and type, the pick must fill file_date and content.
        Assert.False(row.IsNull("file_date") OrElse row.IsNull("content"))
        ' The signed EDD carries the picked file's bytes.
        Dim saved = picked & ".zip"
        ' SignAndSave writes the EDD as a zip at saved, with "lab1" and three empty strings as its
        ' other arguments.
        Assert.True(host.efd.SignAndSave(saved, "lab1", "", "", ""))
        Dim copy As EddFormatDefinition = Nothing
        ' A fresh format and handler reopen the saved file, so the check reads what was written
        ' rather than the host's rows.
        Assert.True(NewHandler(copy).Open(saved, copy))
        Assert.Equal(Convert.ToBase64String(File.ReadAllBytes(picked)), copy.GetTable("Files").Rows(0)("content"))
    End Sub

    <Fact>
    Public Sub AnExternalUrlIsFlaggedUnlessItAnswers()
        host.OpenFile(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Files.txt"))
        Dim row = host.efd.Tables("Files").Rows(0)
        ' The URL in Files.txt does not answer, so ERR_18 is already set after the load.
        Assert.True(HasError(host.handler, row, "external_url", EddErrors.ERR_18))
        ' Random.Next excludes its upper bound, so the port is in 20000 to 39999.
        Dim port = New Random().Next(20000, 40000)
        Using server As New HttpListener
            server.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", port))
            server.Start()
            ' Answers one request by closing an empty response, which is enough for the check to
            ' see an answer.
            server.BeginGetContext(Sub(result) server.EndGetContext(result).Response.Close(), Nothing)
            ' The edit is made inside Using, so the listener still runs while the check fires. The
            ' assert after End Using passes only if the check has finished by then.
            Grid("Files").Rows(0).Cells("external_url").Value = String.Format("http://127.0.0.1:{0}/report", port)
        End Using
        Assert.False(HasError(host.handler, row, "external_url", EddErrors.ERR_18))
    End Sub

End Class
