' Shows a form that signs a data file with the user's name and password and then either saves it
' to disk or uploads it to a server. Either button runs SignSubmitEdd, which checks the inputs,
' hashes the password and stores or clears the remembered login. Saving calls
' EddFormat.SignAndSave on a chosen file. Submitting hands off to BackgroundWorker1, which logs
' in, signs into memory, uploads in chunks and reports progress to the UI thread. Closing the form
' mid-upload cancels the worker, and IsCancelled tells the completion handler not to close the
' form again.
Imports System.Security.Cryptography
Imports System.IO
Imports System.IO.Compression
Imports EarthSoft.enterprise.earthsoft.com
Imports EarthSoft.Common.Helpers
Imports EarthSoft.Common

Public Class SignSubmit
#Region " Variable Declarations "
    ''' <summary>
    ''' Supplies the schema id used in stored setting keys and file names, and does the actual
    ''' signing through SignAndSave.
    ''' </summary>
    Public EddFormat As EarthSoft.EDP.EddFormatDefinition
    ''' <summary>
    ''' Both formats are passed unchanged to every SignAndSave call; the one-argument constructor
    ''' leaves them empty.
    ''' </summary>
    Private _dateFormat As String = String.Empty
    Private _timeFormat As String = String.Empty
    Private resource As System.Resources.ResourceManager = EarthSoft.Common.Resources.GetResourceManager("")
    Private Shared log As log4net.ILog = EarthSoft.Common.log4net.GetLogger(GetType(SignSubmit))
    ''' <summary>
    ''' Picks the branch SignSubmitEdd takes: write to a local file or upload to a server.
    ''' </summary>
    Private Enum SignSubmitType
        Save
        Submit
    End Enum

    ''' <summary>
    ''' Filled by SignSubmitEdd on the UI thread before the worker starts, so the worker reads these
    ''' rather than the text boxes.
    ''' </summary>
    Private UserName As String = String.Empty
    Private Pwd As String = String.Empty
    Private HashedPwd As String = String.Empty
    ''' <summary>
    ''' Set by FormClosing when it cancels a running upload, so RunWorkerCompleted skips its own
    ''' Close and resets the flag.
    ''' </summary>
    Private IsCancelled As Boolean = False
#End Region

#Region " Constructors "
    Public Sub New(ByVal efd As EarthSoft.EDP.EddFormatDefinition)
        ' Chains to the full constructor with empty date and time formats.
        Me.New(efd, String.Empty, String.Empty)

    End Sub

    Public Sub New(ByVal efd As EarthSoft.EDP.EddFormatDefinition, ByVal dateFormat As String, ByVal timeFormat As String)
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Sends F1 help requests on this form to the shared help handler.
        AddHandler Me.HelpRequested, AddressOf EarthSoft.Common.Help.HelpRequested
        _dateFormat = dateFormat
        _timeFormat = timeFormat
        EddFormat = efd
        'Add any initialization after the InitializeComponent() call
    End Sub

#End Region

#Region " Component Initialization "

    'Var declared globally rather than in method so instance can be accessed after login succeeded
    Private _Url As String = ""

#End Region

#Region " Sign and Submit "

    Private Sub btnSubmit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSubmit.Click
        SignSubmitEdd(SignSubmitType.Submit)
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        statusStrip.Panels("progressBar").Visible = False
        SignSubmitEdd(SignSubmitType.Save)
    End Sub

    ''' <summary>
    ''' Checks the inputs, hashes the password, saves or clears the remembered login, then saves
    ''' locally or starts the upload worker. An empty user name or password shows a message, focuses
    ''' that box and stops before anything is stored.
    ''' </summary>
    Private Sub SignSubmitEdd(ByVal type As SignSubmitType)
        Dim s As New SaveFileDialog
        Dim user As CurrentUser = EarthSoft.Common.CurrentUser.GetCurrentUser
        Dim uid As String = EddFormat.Schema.Id

        Try
            Cursor.Current = Cursors.WaitCursor
            statusStrip.Panels("progressBar").ProgressBarInfo.Value = 0

            'EPA password validation never takes place within EDP since EDP logins are handled by the server
            'This is just a local sanity check here
            UserName = txtUser.Text.Trim
            Pwd = txtPassword.Text.Trim

            If UserName.Length = 0 Then
                EarthSoft.Common.Message.Show("Invalid User name")
                txtUser.Focus()
                Exit Sub
            End If

            If Pwd.Length = 0 Then
                EarthSoft.Common.Message.Show("Invalid Password")
                txtPassword.Focus()
                Exit Sub
            End If

            'Pwd salt and hash should only be performed once
            If txtPassword.Tag Is Nothing Then
                ' A null Tag means the text was typed, so it is salted and hashed here; any
                ' keypress clears Tag, so edited text is always hashed.
                HashedPwd = EarthSoft.Common.Utilities.String.HashPasswordSalt(Pwd)
            Else
                ' A non-null Tag means the box already holds a hashed value, which is passed
                ' through as is.
                HashedPwd = Pwd
            End If

            ' The remembered values are stored under keys prefixed with the schema id, so each
            ' format keeps its own login. The plain password is stored encrypted, not the hash.
            If Me.chkSavePassword.Checked Then
                user.SetValue(uid & "_SignedEDDUser", UserName)
                If Me.chkSavePassword.Checked Then user.SetValue(uid & "_SignedEDDPassword", EarthSoft.Common.Encryption.EncryptStringBase64(Pwd))
                user.SetValue(uid & "_SignedEDDSaveChecked", "True")
            Else
                user.SetValue(uid & "_SignedEDDSaveChecked", "False")
            End If

            Select Case type
                Case SignSubmitType.Submit
                    ' Copied to a field before the worker starts, because DoWork runs off the UI
                    ' thread and must not read the text box.
                    _Url = txtURL.Text.Trim
                    statusStrip.Panels("progressBar").Visible = True
                    BackgroundWorker1.RunWorkerAsync()
                Case SignSubmitType.Save
                    With s
                        .InitialDirectory = Settings.GetLocalWorkingFolder
                        .AddExtension = True
                        .Title = "Save Data File As"
                        .Filter = "Zipped EDD (*.zip)|*.zip|EDD (*.edd)|*.edd"
                        .DefaultExt = ".zip"
                        ' The default name is a timestamp plus the schema id, e.g. "20240101
                        ' 093000.<id>", with the extension added later.
                        .FileName = String.Format("{0:yyyyMMdd HHmmss}.{1}", Date.Now, EddFormat.Schema.Id)
                        ' An empty file name marks a cancelled dialog, so the block below skips
                        ' saving.
                        If .ShowDialog = Windows.Forms.DialogResult.Cancel Then .FileName = String.Empty
                    End With
                    If s.FileName.Length > 0 Then
                        ' Adds the extension from the chosen filter (.zip or .edd) when the typed
                        ' name lacks one.
                        Dim fileName As String = SaveDialogHelper.AppendExtension(s.Filter, s.FilterIndex, s.FileName, s.DefaultExt)
                        If EddFormat.SignAndSave(fileName, UserName, HashedPwd, _dateFormat, _timeFormat) Then
                            EarthSoft.Common.Message.Show("EDD Signed and Saved")
                            Me.Close()
                        Else
                            EarthSoft.Common.Message.Show("EDD could not be saved.  Please check the log file for more details.")
                        End If
                    End If
            End Select
        Catch ex As Exception
            log.Debug(ex.Message, ex)
            EarthSoft.Common.Message.Show(ex)
        Finally
            ' For a submit this runs as soon as the worker has started, so the status text is
            ' cleared before the worker's first message arrives.
            Cursor.Current = Cursors.Default
            statusStrip.Panels("statusText").Text = String.Empty
        End Try

    End Sub


#End Region

#Region " Background Worker Events "

    ''' <summary>
    ''' Runs on a worker thread. It authenticates, signs into memory, uploads in 4096-byte chunks,
    ''' then sends a final call with the zip name and checksum. CancellationPending is checked
    ''' between stages and before each chunk, and it returns quietly when set.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Try

            'Important in a background thread to ensure custom server messages are localized appropriately
            EarthSoft.Common.Resources.ImpersonateCulture()

            'Explicitly zip prior to transmitting - will help diagnose server timeout exceptions
            'when file I/O takes too long on very large EDDs
            Dim zipName As String = $"{ Date.Now:yyyyMMdd HHmmss}.{ EddFormat.Schema.Id }.zip"
            ' The custom handler builds the upload client for the URL copied by SignSubmitEdd.
            Dim edpSubmit As edpSubmit = EddFormat.CustomHandler.CreateEDPSubmit(_Url)
            If BackgroundWorker1.CancellationPending Then
                Return
            End If
            BackgroundWorker1.ReportProgress(0, "Authenticating ...")
            Windows.Forms.Application.DoEvents()

            'Failing to detect Windows domain for EPA-EPCS-1 environment - need to enable default credentials explicitly here
            'until we figure out a better way to configure EDP with application authentication
            If UserName.StartsWith(Environment.UserDomainName) AndAlso UserName.EndsWith(Environment.UserName) Then edpSubmit.Credentials = Net.CredentialCache.DefaultCredentials

            ' Default Windows credentials are used only when the user name starts with the
            ' machine's domain and ends with the Windows user name. Authentication uses the plain
            ' password and returns the server id that ties all later chunk calls together.
            Dim serverId As String = edpSubmit.authenticateUser(UserName, Pwd)
            ' A null or empty id means the login was refused, so a message is shown, the status is
            ' cleared and nothing is uploaded.
            If String.IsNullOrEmpty(serverId) Then
                EarthSoft.Common.Message.Show("Your Username and Password were not accepted by the server.  Please try again.")
                BackgroundWorker1.ReportProgress(0, String.Empty)
                Exit Sub
            End If
            If BackgroundWorker1.CancellationPending Then
                Return
            End If
            BackgroundWorker1.ReportProgress(0, "Packaging EDD ...")
            Windows.Forms.Application.DoEvents()

            'Zip the file to a memory stream and ultimately submit to server as a zip file
            Dim memStream As New MemoryStream
            ' Signing uses the hashed password, unlike authentication above.
            If Not EddFormat.SignAndSave(memStream, UserName, HashedPwd, _dateFormat, _timeFormat) Then
                EarthSoft.Common.Message.Show("Unable to zip EDD.  Please try again.")
                BackgroundWorker1.ReportProgress(0, String.Empty)
                Exit Sub
            End If
            If BackgroundWorker1.CancellationPending Then
                Return
            End If
            BackgroundWorker1.ReportProgress(0, "Sending EDD ...")
            Windows.Forms.Application.DoEvents()
            'Send the Zip file in bytes 

            Dim bytes As Byte() = memStream.ToArray
            ' pos is the next byte to send; intervalPos is the fraction of the data last shown on
            ' the progress bar.
            Dim pos As Integer = 0
            Dim intervalPos As Double = 0

            ' An empty stream skips the loop and goes straight to the final call.
            While pos < bytes.Length

                If BackgroundWorker1.CancellationPending Then
                    Return
                End If

                ' For 10000 bytes: two full chunks bring pos to 8192, then the remaining 1808
                ' bytes are sent as the last chunk and progress is set to 100.
                If bytes.Length - pos < 4096 Then
                    'This chunk is last since it is less than 4K
                    Dim chunk As Byte() = New Byte(bytes.Length - pos - 1) {}
                    Array.Copy(bytes, pos, chunk, 0, bytes.Length - pos)
                    edpSubmit.sendBytes(serverId, 0, chunk.Length, chunk)
                    BackgroundWorker1.ReportProgress(100)
                    Exit While
                Else
                    'Send next chunk
                    Dim chunk As Byte() = New Byte(4096 - 1) {}
                    Array.Copy(bytes, pos, chunk, 0, 4096)
                    edpSubmit.sendBytes(serverId, 0, chunk.Length, chunk)
                    pos += 4096
                    ' Progress is reported only after at least another 1% has been sent. In the
                    ' 10000-byte case, 0.4096 reports 41 and 0.8192 reports 82.
                    If pos / bytes.Length - intervalPos >= 0.01 Then
                        BackgroundWorker1.ReportProgress(CInt((pos / bytes.Length) * 100))
                        intervalPos = pos / bytes.Length
                    End If
                End If

            End While

            ' The checksum is built from the same memory stream that was uploaded, so the server
            ' can check what it received.
            Dim checksum As New EarthSoft.Common.Utilities.Checksum(memStream)
            Try
                edpSubmit.sendBytesFinal(serverId, zipName, checksum.ToString)
            Catch ex As Exception
                log.Error(ex.Message, ex)
                EarthSoft.Common.Message.Show("A failure occurred while transmitting the EDD, please try again." + Environment.NewLine + ex.Message)
                BackgroundWorker1.ReportProgress(0, String.Empty)
                Exit Sub
            End Try

            edpSubmit = Nothing

            BackgroundWorker1.ReportProgress(0, "Complete.")
            EarthSoft.Common.Message.Show(String.Format("Your EDD ({0}) has been successfully submitted.  Please check your email for further information.", zipName))

        Catch ex As Exception
            log.Debug(ex.Message, ex)
            ' The exception travels as UserState, so ProgressChanged shows it on the UI thread.
            BackgroundWorker1.ReportProgress(0, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Runs on the UI thread. An Exception state is shown as a message, a string state sets the
    ''' status text, and no state sets the progress bar.
    ''' </summary>
    Private Sub BackgroundWorker1_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged
        If TypeOf e.UserState Is Exception Then
            EarthSoft.Common.Message.Show(CType(e.UserState, Exception))
        Else
            ' Progress-only reports carry no state, so this cast yields Nothing and the bar branch
            ' runs.
            Dim progressText As String = CType(e.UserState, String)
            If progressText Is Nothing Then
                statusStrip.Panels("progressBar").ProgressBarInfo.Value = e.ProgressPercentage
            Else
                statusStrip.Panels("statusText").Text = progressText
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hides the bar and closes the form after the upload ends, unless the user's own close already
    ''' started the cancellation.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        statusStrip.Panels("progressBar").Visible = False
        If Not IsCancelled Then
            Me.Close()
        Else
            IsCancelled = False
        End If
    End Sub

#End Region

#Region " Event Handlers "

    ''' <summary>
    ''' Restores a remembered login for this schema when the save flag is "True".
    ''' </summary>
    Private Sub Sign_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim user As CurrentUser = EarthSoft.Common.CurrentUser.GetCurrentUser
        Dim uid As String = EddFormat.Schema.Id

        statusStrip.Panels("statusText").Text = String.Empty

        If user.GetValue(uid & "_SignedEDDSaveChecked", String.Empty) = "True" Then
            Dim strPass As String = user.GetValue(uid & "_SignedEDDPassword", String.Empty)
            txtPassword.Text = EarthSoft.Common.Encryption.DecryptStringBase64(strPass)
            ' If the decrypted password is empty, the user name is not restored and the checkbox
            ' stays cleared.
            If txtPassword.Text.Length > 0 Then
                txtUser.Text = user.GetValue(uid & "_SignedEDDUser", String.Empty)
                chkSavePassword.Checked = True
            Else
                chkSavePassword.Checked = False
            End If
        End If

        statusStrip.Panels("progressBar").ProgressBarInfo.Value = 0

    End Sub

    ''' <summary>
    ''' Any keypress marks the password as typed, so SignSubmitEdd hashes it again.
    ''' </summary>
    Private Sub txtPassword_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPassword.KeyPress
        txtPassword.Tag = Nothing
    End Sub

    ''' <summary>
    ''' Closing while the worker is busy requests cancellation; the worker stops at its next
    ''' CancellationPending check.
    ''' </summary>
    Private Sub SignSubmit_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If Me.BackgroundWorker1.IsBusy Then
            'Cancel submission process
            Me.BackgroundWorker1.CancelAsync()
            IsCancelled = True
        End If
    End Sub

    Private Sub Label1_Click(sender As Object, e As EventArgs) Handles Label1.Click

    End Sub

#End Region

    ''' <summary>
    ''' Both the Save and Submit buttons are enabled only while this box is checked.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged
        If CheckBox1.Checked Then
            Me.btnSave.Enabled = True
            Me.btnSubmit.Enabled = True
        Else
            Me.btnSave.Enabled = False
            Me.btnSubmit.Enabled = False
        End If
    End Sub
End Class
