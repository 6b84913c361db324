Imports System.Net
Public Class Form1
    ''' <summary>
    ''' Folder under the user's roaming application data that receives the downloaded executable and
    ''' may hold the TMP_UPDT notes file.
    ''' </summary>
    Private appFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Traffic Accumulator"
    Private thr_Upd As System.Threading.Thread
    ''' <summary>
    ''' Set by the download thread once the new executable is in place, or once the missing-file
    ''' error has been shown, so that closing the form then skips the cancel prompt.
    ''' </summary>
    Private justFinished As Boolean = False
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Only a running, unfinished update needs the prompt; answering No keeps the form open,
        ' while Yes aborts the thread and puts the backed-up executable back.
        If thr_Upd.IsAlive Then
            If Not justFinished Then
                If MessageBox.Show("Cancel the running update...?", "Update Cancel", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.No Then
                    e.Cancel = True
                Else
                    thr_Upd.Abort()
                    Dim datOldTA As New IO.FileInfo(Application.StartupPath & "\Traffic Accumulator.old")
                    Dim datCurrTA As New IO.FileInfo(appFolder & "\Traffic Accumulator.exe")
                    ' The downloaded copy in the application-data folder is deleted before the
                    ' .old backup is renamed back to the executable name in the startup folder.
                    If datCurrTA.Exists And datOldTA.Exists Then
                        datCurrTA.Delete()
                        datOldTA.MoveTo(Application.StartupPath & "\Traffic Accumulator.exe")
                    ElseIf Not datCurrTA.Exists And datOldTA.Exists Then
                        datOldTA.MoveTo(Application.StartupPath & "\Traffic Accumulator.exe")
                    End If
                    ' Environment.Exit ends the process at once, after ExitThread has stopped the
                    ' UI message loop.
                    Application.ExitThread()
                    Environment.Exit(Environment.ExitCode)
                End If
            End If
        End If
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.ShowInTaskbar = True
        ' Update notes are shown once: the file is read into rbNotes, then deleted.
        Dim datUpdtDetails As New IO.FileInfo(appFolder & "\TMP_UPDT")
        If datUpdtDetails.Exists Then
            Dim rStrm As New IO.StreamReader(datUpdtDetails.FullName)
            rbNotes.Text = rStrm.ReadToEnd
            rStrm.Close()
            datUpdtDetails.Delete()
        End If
        ' The download runs on a worker thread so the form stays responsive; UI changes go through
        ' ProgressMove and UpdateStatus.
        thr_Upd = New System.Threading.Thread(AddressOf DownloadUpdatedFile)
        thr_Upd.Start()
    End Sub
    Public Sub DownloadUpdatedFile()
        justFinished = False
        Dim datCurrentTA As New IO.FileInfo(Application.StartupPath & "\Traffic Accumulator.exe")
        If datCurrentTA.Exists Then
            ' Renaming the current executable to .old frees its name and keeps a backup until the
            ' download succeeds.
            datCurrentTA.MoveTo(Application.StartupPath & "\Traffic Accumulator.old")
            If DownloadEXE(appFolder & "\Traffic Accumulator.exe", Me) Then
                justFinished = True
                ' After MoveTo this FileInfo points at the .old path, so Delete removes the backup
                ' rather than the new file.
                datCurrentTA.Delete()
                Dim datTempEXE As New IO.FileInfo(appFolder & "\Traffic Accumulator.exe")
                datTempEXE.MoveTo(Application.StartupPath & "\Traffic Accumulator.exe")
                Process.Start(Application.StartupPath & "\Traffic Accumulator.exe")
                Application.Exit()
            Else
                justFinished = False
                ' On a failed download the backup is renamed back so the original executable stays
                ' usable.
                datCurrentTA.MoveTo(Application.StartupPath & "\Traffic Accumulator.exe")
            End If
        Else
            MessageBox.Show("Application seems to be corrupted." & vbNewLine & "Please reinstall", "File not found", MessageBoxButtons.OK, MessageBoxIcon.Error)
            justFinished = True
            ' Application.Exit is invoked on the UI thread because this code runs on the worker
            ' thread.
            Me.Invoke(New MethodInvoker(AddressOf Application.Exit))
        End If
    End Sub
    Friend Delegate Sub ProgressMove_DL(ByVal vProgBar As ProgressBar, ByVal moveValue As Integer, ByVal maxValue As Integer)
    ''' <summary>
    ''' When called from another thread it re-invokes itself on the control's thread; Value is set
    ''' before Maximum.
    ''' </summary>
    Friend Sub ProgressMove(ByVal vProgBar As ProgressBar, ByVal moveValue As Integer, ByVal maxValue As Integer)
        If vProgBar.InvokeRequired Then
            Dim thrDeleg As New ProgressMove_DL(AddressOf ProgressMove)
            vProgBar.Invoke(thrDeleg, New Object() {vProgBar, moveValue, maxValue})
        Else
            vProgBar.Value = moveValue : vProgBar.Maximum = maxValue
        End If
    End Sub
    Friend Delegate Sub UpdateStatus_DL(ByVal vLabel As Label, ByVal vStatus As String)
    Friend Sub UpdateStatus(ByVal vLabel As Label, ByVal vStatus As String)
        If vLabel.InvokeRequired Then
            Dim thrDeleg As New UpdateStatus_DL(AddressOf UpdateStatus)
            vLabel.Invoke(thrDeleg, New Object() {vLabel, vStatus})
        Else
            vLabel.Text = "" : vLabel.Text = vStatus
        End If
    End Sub
    ''' <summary>
    ''' Progress goes to 1 of 2 before the download and to 2 of 2 afterwards, whether it succeeds or
    ''' fails.
    ''' </summary>
    Public Function DownloadEXE(ByVal localFile As String, ByVal sender As Form1) As Boolean
        Try
            Dim web As New WebClient
            sender.UpdateStatus(sender.lblStatus, "Connecting to server...")
            sender.ProgressMove(sender.ProgressBar1, 1, 2)
            sender.UpdateStatus(sender.lblStatus, "Downloading Update...")
            ' The download is synchronous on the caller's thread and saves to localFile; the
            ' address comes from application settings.
            web.DownloadFile(My.Settings.UpdateURL, localFile)
            sender.UpdateStatus(sender.lblStatus, "Update Downloaded")
            sender.ProgressMove(sender.ProgressBar1, 2, 2)
            Return True
        Catch ex As Exception
            ' Any exception deletes a partial file and returns False, so the caller restores the
            ' backup.
            Dim datTempEXE As New IO.FileInfo(localFile)
            If datTempEXE.Exists Then datTempEXE.Delete()
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            sender.UpdateStatus(sender.lblStatus, "Update Failed!")
            sender.ProgressMove(sender.ProgressBar1, 2, 2)
            Return False
        End Try
    End Function
End Class
