''' <summary>The Sign and Submit dialog on an EDD that the host loaded, under a display (xvfb-run).</summary>
Public Class SignSubmitTests
    Implements IDisposable

    Private ReadOnly efd As EddFormatDefinition
    Private ReadOnly output As New StringWriter
    ''' <summary>
    ''' A random path under the temp folder that nothing here creates. It is typed into the dialog
    ''' as the URL, so the tests look for uploaded or saved files there and treat a missing
    ''' directory as "nothing written".
    ''' </summary>
    Private ReadOnly server As String = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)
    Private ReadOnly standardOutput As TextWriter = Console.Out

    Public Sub New()
        NewHandler(efd)
        ' The second row's Sample_Comments holds a tab and double quotes.
        ' SubmitSendsTheSignedEddToTheServer compares it after reopening the upload, so that text
        ' must survive the packaging unchanged.
        Load(efd.GetTable("Chems_Rads"), Sample(), Sample("Lab_Sample_ID=S2", "Sample_Comments=tab" & vbTab & "and ""quote"""))
        ' Console is redirected only after the rows are loaded. Messages the dialog writes to
        ' Console, such as "Invalid User name", then collect in output for Assert.Contains.
        ' Dispose puts the original writer back.
        Console.SetOut(output)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Console.SetOut(standardOutput)
    End Sub

    Private Shared Function Find(Of T As Control)(ByVal form As Form, ByVal name As String) As T
        ' Searches nested containers too. If no control has the name, the (0) index throws, and a
        ' control of another type makes the cast throw.
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    Private Shared Sub WaitUntil(ByVal condition As Func(Of Boolean))
        ' Polls for up to 30 seconds, pumping messages with DoEvents so form events and worker
        ' completion can run on this thread. On timeout it returns without error and leaves the
        ' failure to the caller's assertions.
        Dim deadline = Date.Now.AddSeconds(30)
        While Not condition() AndAlso Date.Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>A dialog shown, signed by a user, its certification box checked.</summary>
    Private Function Dialog(ByVal user As String, ByVal password As String, Optional ByVal savePassword As Boolean = False) As SignSubmit
        Dim form As New SignSubmit(efd)
        form.Show()
        Find(Of TextBox)(form, "txtUser").Text = user
        Find(Of TextBox)(form, "txtPassword").Text = password
        Find(Of TextBox)(form, "txtURL").Text = server
        Find(Of CheckBox)(form, "chkSavePassword").Checked = savePassword
        ' CheckBox1 is the certification box; Save and Submit stay disabled until it is checked.
        Find(Of CheckBox)(form, "CheckBox1").Checked = True
        Return form
    End Function

    Private Function Submit(ByVal form As SignSubmit) As String()
        Find(Of Button)(form, "btnSubmit").PerformClick()
        ' A finished submission disposes the dialog, so IsDisposed is the signal that the work is
        ' over. If the server directory was never created, an empty array comes back.
        WaitUntil(Function() form.IsDisposed)
        Return If(Directory.Exists(server), Directory.GetFiles(server), {})
    End Function

    <Fact>
    Public Sub SaveAndSubmitWaitForTheCertification()
        Using form As New SignSubmit(efd)
            form.Show()
            Dim save = Find(Of Button)(form, "btnSave")
            Assert.False(save.Enabled OrElse Find(Of Button)(form, "btnSubmit").Enabled)
            Find(Of CheckBox)(form, "CheckBox1").Checked = True
            Assert.True(save.Enabled AndAlso Find(Of Button)(form, "btnSubmit").Enabled)
            Assert.StartsWith("I certify", Find(Of Label)(form, "Label3").Text)
        End Using
    End Sub

    <Fact>
    Public Sub SubmitSendsTheSignedEddToTheServer()
        Dim files = Submit(Dialog("lab1", "secret"))
        Assert.Single(files)
        Assert.Contains(String.Format("Your EDD ({0}) has been successfully submitted", Path.GetFileName(files(0))), output.ToString)
        Dim copy As EddFormatDefinition = Nothing
        Assert.True(NewHandler(copy).Open(files(0), copy))
        Assert.Equal(efd.GetTable("Chems_Rads").Rows(1)("Sample_Comments"), copy.GetTable("Chems_Rads").Rows(1)("Sample_Comments"))
    End Sub

    <Fact>
    Public Sub OpeningRestoresTheUserOnlyWhenSavePasswordWasChecked()
        ' After a submit with savePassword, a new dialog shows the stored user and password. A
        ' submit without it clears both, so their concatenation must be empty.
        Submit(Dialog("lab1", "secret", savePassword:=True))
        Using form As New SignSubmit(efd)
            form.Show()
            Assert.Equal("lab1", Find(Of TextBox)(form, "txtUser").Text)
            Assert.Equal("secret", Find(Of TextBox)(form, "txtPassword").Text)
            Assert.True(Find(Of CheckBox)(form, "chkSavePassword").Checked)
        End Using
        Submit(Dialog("lab2", "other"))
        Using form As New SignSubmit(efd)
            form.Show()
            Assert.Equal("", Find(Of TextBox)(form, "txtUser").Text & Find(Of TextBox)(form, "txtPassword").Text)
        End Using
    End Sub

    <Fact>
    Public Sub SaveWritesASignedZipThatOpensBack()
        Dim form = Dialog("lab1", "secret")
        Dim saved = Path.Combine(server, "signed")
        Directory.CreateDirectory(server)
        ' The file dialog is answered as a user would: a name typed, then Save.
        Dim answer As New Timer With {.Interval = 200}
        AddHandler answer.Tick, Sub()
                                    ' Any open form other than the dialog is taken to be the file
                                    ' dialog. Until one appears, the tick returns and the timer
                                    ' keeps running.
                                    Dim fileDialog = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f IsNot form)
                                    If fileDialog Is Nothing Then Return
                                    answer.Stop()
                                    ' The file name box is found by its proposed name ending in
                                    ' the schema id. The reopen below expects ".zip" to be added
                                    ' to the typed name.
                                    AllControls(fileDialog).OfType(Of ComboBox).First(Function(c) c.Text.EndsWith(efd.Schema.Id)).Text = saved
                                    AllControls(fileDialog).OfType(Of Button).First(Function(b) b.Text = "Save").PerformClick()
                                End Sub
        answer.Start()
        Find(Of Button)(form, "btnSave").PerformClick()
        WaitUntil(Function() form.IsDisposed)
        Assert.Contains("EDD Signed and Saved", output.ToString)
        Dim copy As EddFormatDefinition = Nothing
        Assert.True(NewHandler(copy).Open(saved & ".zip", copy))
        Dim rows = efd.GetTable("Chems_Rads").Rows
        Assert.Equal(rows.Count, copy.GetTable("Chems_Rads").Rows.Count)
        Assert.Equal(rows(1).ItemArray, copy.GetTable("Chems_Rads").Rows(1).ItemArray)
    End Sub

    <Fact>
    Public Sub AnEmptyUserOrPasswordIsRefused()
        Using form = Dialog("", "secret")
            ' Submitting with an empty user is refused. A password of one space is refused as
            ' well, so blank text counts as empty. Either way the form stays open and the server
            ' directory is never created.
            Find(Of Button)(form, "btnSubmit").PerformClick()
            Assert.Contains("Invalid User name", output.ToString)
            Find(Of TextBox)(form, "txtUser").Text = "lab1"
            Find(Of TextBox)(form, "txtPassword").Text = " "
            Find(Of Button)(form, "btnSubmit").PerformClick()
            Assert.Contains("Invalid Password", output.ToString)
            Assert.False(form.IsDisposed OrElse Directory.Exists(server))
        End Using
    End Sub

    <Fact>
    Public Sub ClosingDuringTheUploadCancelsIt()
        ' A large EDD keeps the worker packaging while the dialog closes.
        Dim table = efd.GetTable("Chems_Rads")
        For index = 1 To 20000
            ' Copies only the first EddColumnCount values of row 0, so any columns past the EDD
            ' ones are left empty in the 20000 copies.
            table.Rows.Add(table.Rows(0).ItemArray.Take(table.EddColumnCount).ToArray)
        Next
        Dim form = Dialog("lab1", "secret")
        Find(Of Button)(form, "btnSubmit").PerformClick()
        form.Close()
        ' The worker is private and is read by reflection under the field name _BackgroundWorker1,
        ' so renaming that field breaks this test.
        Dim worker = CType(GetType(SignSubmit).GetField("_BackgroundWorker1", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form), ComponentModel.BackgroundWorker)
        WaitUntil(Function() Not worker.IsBusy)
        ' Passes when the directory is absent or holds no file.
        Assert.False(Directory.Exists(server) AndAlso Directory.GetFiles(server).Length > 0)
    End Sub

End Class
