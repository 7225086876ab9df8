' Waits for the main application's processes to exit, then either downloads one named file or
' downloads and unpacks an update archive, and finally restarts the application. Main_Load turns
' command-line switches into the form's fields and picks a path. Timers start the shared
' WebClient's download once loading is done. Its progress and completion events drive the rest:
' completion either exits (single-file mode) or calls FinishUpdate, which extracts the archive,
' deletes it through CleanUp and relaunches. The program ends through End or Environment.Exit,
' never by closing the form.
Imports System.Net
Imports System.IO
Imports System.ComponentModel
Public Class Main

    Dim DownloadURL As String
    Dim SaveDirectory As String
    Dim UpdateFilePath As String
    Dim automaticUpdate As Boolean
    Dim localUpdate As Boolean
    Dim showUpdateScript As Boolean
    Dim DoDownload As Boolean
    Dim DownloadFilename As String

    Public WithEvents WC As New WebClient

    ''' <summary>
    ''' Every close request is cancelled, so the user cannot close the window; the program leaves
    ''' only through End or Environment.Exit.
    ''' </summary>
    Private Sub Main_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        e.Cancel = True
    End Sub

    Private Sub Main_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Dim args = System.Environment.GetCommandLineArgs
            ' Starts at 1 because element 0 of GetCommandLineArgs is the executable path; LCase
            ' makes switch matching case-insensitive.
            For i = 1 To args.Length - 1
                Select Case LCase(args(i))
                    ' "-launch" only waits for the running application to exit and starts it
                    ' again, then ends without reading any further switches.
                    Case "-launch"
                        If File.Exists(Path.Combine(Application.StartupPath, "seDirector.exe")) Then
                            Dim sw = New Stopwatch
                            sw.Start()
                            Do Until Process.GetProcessesByName("seDirector").Count = 0
                                ' After more than ten seconds of waiting, each matching process is
                                ' killed; a failed Kill leaves the wait loop at once and goes
                                ' straight to relaunch.
                                If sw.Elapsed.Seconds > 10 Then
                                    'Kill seDirector if update hasn't worked
                                    sw.Stop()
                                    Dim seD = Process.GetProcessesByName("seDirector")
                                    For Each seDirectorProcess In seD
                                        Try
                                            seDirectorProcess.Kill()
                                        Catch ex As Exception
                                            Exit Do
                                        End Try
                                    Next
                                    WaitNice(250)
                                End If
                                WaitNice(500)
                            Loop
                            sw.Stop()
                            StartSedirector()
                        End If
                        End
                    Case "-url"
                        ' A value switch reads the following argument and strips quote characters.
                        ' If the switch is the last argument, args(i + 1) throws and the outer
                        ' Catch ends the program silently.
                        DownloadURL = args(i + 1).Replace("""", "")
                    Case "-directory"
                        SaveDirectory = args(i + 1).Replace("""", "")
                    Case "-automatic"
                        automaticUpdate = True
                    Case "-downloadfilename"
                        DownloadFilename = args(i + 1).Replace("""", "")
                    Case "-dodownload"
                        DoDownload = True
                End Select
            Next

            If DoDownload Then
                ' Download mode needs all three of filename, URL and directory; if any is missing,
                ' the program ends without a message.
                If DownloadFilename <> "" And DownloadURL <> "" And SaveDirectory <> "" Then

                    Text = "Downloading file"
                    Label_Description.Text = $"Downloading {DownloadFilename}..."
                    Label_Progress.Text = ""

                    ' The download starts from the timer's tick, not here, so it begins only after
                    ' Load has returned and the form is shown.
                    DownloadFileTimer.Enabled = True
                Else
                    End
                End If

            Else

                ' A marker file beside the executable selects local mode: the archive already in
                ' SaveDirectory is extracted without any download.
                If File.Exists(Path.Combine(Application.StartupPath, "do.localupdate")) Then
                    localUpdate = True
                End If

                If DownloadURL = Nothing Or SaveDirectory = Nothing Then
                    End
                End If
                ' The archive path is the fixed file name joined to SaveDirectory. It serves as
                ' both the download target and the extraction source.
                UpdateFilePath = Path.Combine(SaveDirectory, "seDirector_Update.zip")
                DoUpdate()
            End If
        Catch ex As Exception
            End
        End Try
    End Sub


    Private Sub DoUpdate()
        Text = "Waiting for seDirector to close..."
        Label_Description.Text = Text
        Label_Progress.Text = ""
        Dim sw = New Stopwatch
        sw.Start()
        ' Polls every 500 ms through WaitNice, so the form keeps repainting while it waits.
        Do Until Process.GetProcessesByName("seDirector").Count = 0
            If sw.Elapsed.Seconds > 10 Then
                sw.Stop()
                Dim seD = Process.GetProcessesByName("seDirector")
                For Each seDirectorProcess In seD
                    Try
                        seDirectorProcess.Kill()
                    Catch ex As Exception
                        If Not automaticUpdate Then MsgBox("Error killing seDirector. Update failed. Please restart your computer and try again.", MsgBoxStyle.Exclamation)
                        CleanUp()
                        StartSedirector()
                        End
                    End Try
                Next
                WaitNice(250)
                ' Checks once more, 250 ms after the kills; if any process remains, the update is
                ' abandoned, the archive deleted and the application restarted.
                If Process.GetProcessesByName("seDirector").Count > 0 Then
                    If Not automaticUpdate Then MsgBox("seDirector processes have been killed but it's still running for some reason. Update failed. Please restart your computer and try again.", MsgBoxStyle.Exclamation)
                    CleanUp()
                    StartSedirector()
                    End
                End If
                Exit Do
            End If
            WaitNice(500)
        Loop
        sw.Stop()

        Try
            Label_Progress.Text = "0%"
            Text = "Downloading update"
            Label_Description.Text = "Downloading update..."
            ' Enabling Starter defers the download or local extraction to its first tick.
            Starter.Enabled = True
        Catch ex As Exception
            If Not automaticUpdate Then MsgBox("There was an error while trying to download the update to seDirector. Go to www.product.example, redownload and reinstall. You may need to uninstall first. Your servers will remain saved. Please send the following message to support@product.example:" & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Exclamation)
            CleanUp()
            StartSedirector()
            End
        End Try

    End Sub

    ''' <summary>
    ''' Used by both download modes; it mirrors the reported percentage into the bar and the label.
    ''' </summary>
    Public Sub WC_DownloadProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs) Handles WC.DownloadProgressChanged
        ProgressBar.Value = e.ProgressPercentage
        Label_Progress.Text = e.ProgressPercentage.ToString & "%"
    End Sub

    Private Sub Starter_Tick(sender As Object, e As EventArgs) Handles Starter.Tick
        ' Disabling the timer first makes it fire only once.
        Starter.Enabled = False
        If localUpdate Then
            FinishUpdate()
        Else
            WC.DownloadFileAsync(New Uri(DownloadURL), UpdateFilePath)
        End If
    End Sub

    Private Sub DownloadFileTimer_Tick(sender As Object, e As EventArgs) Handles DownloadFileTimer.Tick
        DownloadFileTimer.Enabled = False
        Try
            WC.DownloadFileAsync(New Uri(DownloadURL), Path.Combine(SaveDirectory, DownloadFilename))
            '*GUI Updates are controlled by the WC_DownloadProgressChanged event
        Catch ex As Exception
            End
        End Try
    End Sub

    ''' <summary>
    ''' Busy-waits on a Stopwatch while calling Application.DoEvents, so painting, timer ticks and
    ''' WebClient events still run during the wait; it keeps the CPU busy throughout.
    ''' </summary>
    Sub WaitNice(ms As Double)
        Dim sw = New Stopwatch
        sw.Start()
        Do Until sw.Elapsed.TotalMilliseconds > ms
            Application.DoEvents()
        Loop
        sw.Stop()
    End Sub

    Private Sub WC_DownloadFileCompleted(sender As Object, e As AsyncCompletedEventArgs) Handles WC.DownloadFileCompleted
        ' A download counts as failed if it raised an error or was cancelled.
        Dim failed = e.Error IsNot Nothing OrElse e.Cancelled

        ' A non-empty DownloadFilename marks single-file mode. On failure the partial file is
        ' deleted and the process exits with code 1; on success it simply ends. Neither case shows
        ' a message.
        If DownloadFilename <> "" Then
            If failed Then
                File.Delete(Path.Combine(SaveDirectory, DownloadFilename))
                Environment.Exit(1)
            End If
            End
        End If

        If failed Then
            If Not automaticUpdate Then MsgBox("Update failed. Error when downloading the update file. Please restart your computer and try again." & vbCrLf & vbCrLf & e.Error?.Message, MsgBoxStyle.Exclamation)
            CleanUp()
            StartSedirector()
            End
        End If

        ' Only a successful archive download reaches extraction.
        FinishUpdate()
    End Sub

    Public Sub FinishUpdate()
        Try
            WaitNice(500)

            Text = "Updating..."
            Label_Description.Text = Text
            Label_Progress.Text = Label_Description.Text

            Try
                ' Using releases the archive handle before CleanUp tries to delete the file.
                Using archive = System.IO.Compression.ZipFile.OpenRead(UpdateFilePath)
                    Functions.ExtractToDirectory(archive, SaveDirectory, True)
                End Using

            Catch ex As Exception
                If Not automaticUpdate Then MsgBox("Update failed. Error when extracting the update file. Please restart your computer and try again." & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Exclamation)
                CleanUp()
                StartSedirector()
                End
            End Try

            CleanUp()

            WaitNice(500)

            ' The window is hidden before the relaunch, and the End that follows terminates the
            ' updater.
            Hide()
            StartSedirector()

        Catch ex As Exception
            ' In automatic mode an unexpected error is not reported; control falls through to the
            ' final End without restarting the application.
            If Not automaticUpdate Then
                MsgBox("Update failed." & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Exclamation)
                End
            End If
        End Try

        End
    End Sub


    Sub CleanUp()
        Try
            File.Delete(UpdateFilePath)
        Catch ex As Exception
            ' If the first delete fails, for example because the file is still locked, this blocks
            ' the UI thread for ten seconds and tries once more. A second failure is ignored.
            Threading.Thread.Sleep(10000)
            Try
                File.Delete(UpdateFilePath)
            Catch
            End Try
        End Try
    End Sub

    Sub StartSedirector()
        ' In "-launch" mode no directory is given, so the executable is looked for next to the
        ' updater.
        If SaveDirectory = Nothing Then
            SaveDirectory = Application.StartupPath
        End If
        Dim s = New Process
        With s
            .StartInfo.FileName = Path.Combine(SaveDirectory, "seDirector.exe")
            ' Every relaunch from here passes -StartedFromUpdate to the application.
            .StartInfo.Arguments = "-StartedFromUpdate"
            .StartInfo.WindowStyle = ProcessWindowStyle.Normal
            .Start()
        End With
    End Sub

End Class
