Imports System.IO
Imports Ionic.Zip
Imports System.Net
''' <summary>
''' Main updater form. D_STATE selects what the single WebClient's completion event does, and
''' BILL_DIR is the install folder that gets backed up, overwritten and restarted.
''' </summary>
Public Class Form1
    Public WithEvents download As WebClient
    ''' <summary>
    ''' -1 until Form1_Shown runs, 0 while the version file is downloading, 1 while the update
    ''' package is downloading. download_DownloadFileCompleted and download_DownloadProgressChanged
    ''' branch on it because both downloads share one WebClient.
    ''' </summary>
    Dim D_STATE As Integer = -1
    ''' <summary>
    ''' Reused for both downloads: a random .txt path in phase 0 and a random .zip path in phase 1.
    ''' The completion handler deletes whichever file it points to.
    ''' </summary>
    Dim DownloadPath As String = ""
    ''' <summary>
    ''' Starts as the updater's own folder, and Form1_Load cuts it to the parent folder, e.g.
    ''' "C:\App\Updater" becomes "C:\App".
    ''' </summary>
    Friend BILL_DIR As String = My.Application.Info.DirectoryPath
    Friend FORCED As Boolean = False
    Friend NO_TERMINATE As Boolean = False
    Dim EXTRACT_PATH As String = ""
    Dim Ver As String = ""
    Dim WEB_PATH As String = ""
    ''' <summary>
    ''' Set once the version file is handled (phase 0), or straight away in beta mode. Button1_Click
    ''' spins on it so the package download never starts while the version download is still using
    ''' the WebClient.
    ''' </summary>
    Dim VerReaded As Boolean = False
    ''' <summary>
    ''' Built in Button1_Click and used in phase 1 as the backup folder name.
    ''' </summary>
    Dim BackupName As String = ""
    Dim BETA_DOWNLOAD As Boolean = False
    Dim Update_WEB As Boolean = True
    ''' <summary>
    ''' Filled from a /FTP_LOGIN= argument, or from Update.cfg when no argument gave a login.
    ''' </summary>
    Dim FTP_Login As String = ""
    Dim FTP_Pass As String = ""
    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        Try
            ' A WebClient cannot run two async operations at once, so this waits for the version
            ' download. DoEvents keeps the UI responsive and lets the completion event run.
            Do Until VerReaded
                System.Threading.Thread.Sleep(11)
                System.Windows.Forms.Application.DoEvents()
            Loop
            Dim InstalledVersion As String = ""
            If IO.File.Exists(BILL_DIR & "\EldaTor.exe") Then
                ' The trailing space separates the version from the timestamp in BackupName.
                InstalledVersion = FileVersionInfo.GetVersionInfo(BILL_DIR & "\EldaTor.exe").FileVersion.ToString & " "
            End If
            ' CStr(Now) follows the current culture, and ":" and "." are replaced to make it
            ' folder-safe, e.g. "13:45:10" becomes "13__45__10".
            BackupName = InstalledVersion & CStr(Now).Replace(":", "__").Replace(".", "_")
            ProgressBar1.Visible = True
            Try
                System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls Or SecurityProtocolType.Ssl3
            Catch ex As Exception
            End Try
            Try
                System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
            Catch ex As Exception
            End Try
            DownloadPath = Environ("temp") & "\" & GetRandomString(7, CharsToLogin0) & ".zip"
            If BETA_DOWNLOAD Then
                ' A three-character random suffix from GetRandomString is appended to the beta or
                ' stable path.
                download.DownloadFileAsync(New Uri(My.Settings.UpdateServer & "/downloads/beta" & GetRandomString(3, CharsToLogin0)), DownloadPath)
            Else
                download.DownloadFileAsync(New Uri(My.Settings.UpdateServer & "/downloads/stable" & GetRandomString(3, CharsToLogin0)), DownloadPath)
            End If
            UPD_CAP.Text = strings(1)
            Button1.Enabled = False
            ' WebClient raises its completion on the UI thread, so the handler sees D_STATE = 1
            ' even though this line runs after the download starts.
            D_STATE = 1
            ' Stops the service and sets the StopAndExit registry flag. Phase 1 later waits until
            ' the EldaTor processes have exited before extracting.
            Shell("NET STOP EldaTor", AppWinStyle.MinimizedFocus)
            Try
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\EldaTor", "StopAndExit", True)
            Catch ex As Exception
                ErrorToLog(ex)
            End Try
        Catch ex As Exception
            ErrorToLog(ex)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Phase 0 reads the version; phase 1 backs up, extracts the package over BILL_DIR, relaunches
    ''' and exits. The service start at the end also runs after phase 0.
    ''' </summary>
    Private Sub download_DownloadFileCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs) Handles download.DownloadFileCompleted
        Try
            Select Case D_STATE
                Case 0
                    Try
                        VerReaded = True
                        If BETA_DOWNLOAD Then Exit Try
                        Button1.Enabled = True
                        ' Only the first line is read, and the text before its first comma is
                        ' appended to the caption, e.g. "2.5,notes" adds "2.5".
                        FileOpen(1, DownloadPath, OpenMode.Input, OpenAccess.Default, OpenShare.Shared)
                        Ver = LineInput(1)
                        UPD_CAP.Text += Split(Ver, ",")(0)
                        FileClose(1)
                        Kill(DownloadPath)

                    Catch ex As Exception
                        FileClose(1)
                        IO.File.Delete(DownloadPath)
                        ErrorToLog(ex)
                    End Try
                Case 1
                    ' The backup is made only if the user asked for it and the download had no
                    ' error.
                    If CreateBackUP.Checked AndAlso IsNothing(e.Error) Then
                        UPD_CAP.Text = strings(2)
                        System.Windows.Forms.Application.DoEvents()
                        Try
                            Dim BackPath As String = Environ("allusersprofile") & "\EldaTor\ProgramBackUP\" & BackupName
                            If Not IO.Directory.Exists(BackPath) Then MkDir(BackPath)
                            My.Computer.FileSystem.CopyDirectory(BILL_DIR & "\", BackPath, True)
                            Try
                                ' The timestamp is not zero-padded. Failure to copy the settings
                                ' file is ignored, so the program backup still counts.
                                My.Computer.FileSystem.CopyFile(Environ("allusersprofile") & "\EldaTor\EldaTor.xml", Environ("allusersprofile") & "\EldaTor\BackUP\Before_update_" & Now.Day & "." & Now.Month & "." & Now.Year & "_" & Now.Hour & "." & Now.Minute & "." & Now.Second & ".xml")
                            Catch ex As Exception
                            End Try
                        Catch ex As Exception
                            ErrorToLog(ex)
                            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                        End Try
                    End If
                    Try
                        UPD_CAP.Text = strings(6)
                        ' Waits with no timeout until both processes are gone, so their files can
                        ' be overwritten.
                        Do Until Process.GetProcessesByName("EldaTor").Length = 0
                            System.Threading.Thread.Sleep(11)
                            System.Windows.Forms.Application.DoEvents()
                        Loop
                        Do Until Process.GetProcessesByName("EldaTor_core").Length = 0
                            System.Threading.Thread.Sleep(11)
                            System.Windows.Forms.Application.DoEvents()
                        Loop
                        System.Threading.Thread.Sleep(555)
                    Catch ex As Exception
                        ErrorToLog(ex)
                        MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                    End Try
                    Try
                        UPD_CAP.Text = strings(3)
                        System.Windows.Forms.Application.DoEvents()
                        Size_LBL.Visible = False
                        ProgressBar1.Visible = False
                        ' Removes any trailing backslash from the install folder.
                        EXTRACT_PATH = BILL_DIR.TrimEnd("\")
                        WriteToLog("[dbg] EXTRACT_PATH = " & EXTRACT_PATH)
                        ' A failed download is rethrown here, so extraction is skipped and the
                        ' catch logs it, shows it and deletes the temp file.
                        If Not IsNothing(e.Error) Then Throw e.Error

                        ' Every entry in the package overwrites existing files in the install
                        ' folder without prompting.
                        Using Zip As New Ionic.Zip.ZipFile(DownloadPath)
                            Zip.ExtractAll(EXTRACT_PATH, ExtractExistingFileAction.OverwriteSilently)
                        End Using
                        Try
                            Kill(DownloadPath)
                        Catch ex As Exception
                        End Try

                    Catch ex As Exception
                        ErrorToLog(ex)
                        MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                        IO.File.Delete(DownloadPath)
                    End Try
                    ' Reset so Timer2's percentage starts from zero.
                    FilesUploaded = 0
                    Try
                        ' The main program is relaunched with /QUIET_START even if extraction
                        ' failed.
                        Dim EldaTor As New Process()
                        With EldaTor.StartInfo
                            .FileName = BILL_DIR & "\EldaTor.exe"
                            .Arguments = " /QUIET_START"
                            .WorkingDirectory = BILL_DIR
                        End With
                        EldaTor.Start()
                    Catch ex As Exception
                        ErrorToLog(ex, BILL_DIR & "\EldaTor.exe")
                    End Try
                    Try
                        ' Waits for NET START to finish before the application exits.
                        Shell("NET START EldaTor", vbHide, True)
                    Catch ex As Exception
                    End Try
                    Application.Exit()
            End Select
        Catch ex As Exception
            ' End terminates the process at once on any unexpected error in this handler.
            ErrorToLog(ex)
            End
        End Try
        ' Also reached after phase 0, so the service is started again once the version file has
        ' been read.
        Try
            Shell("NET START EldaTor", vbHide, True)
            ProgressBar1.Value = 0
        Catch
        End Try
    End Sub

    Private Sub download_DownloadProgressChanged(sender As Object, e As System.Net.DownloadProgressChangedEventArgs) Handles download.DownloadProgressChanged
        Try
            ' Only the package download drives the progress bar and size label.
            If D_STATE = 1 Then
                ProgressBar1.Value = e.ProgressPercentage
                ' Integer division to kilobytes, e.g. 1536000 bytes received shows 1500.
                Size_LBL.Text = e.BytesReceived \ 1024 & " Кб. из " & e.TotalBytesToReceive \ 1024 & " Кб."
                ProgressBar1.Refresh()
            End If
        Catch ex As Exception
            ErrorToLog(ex)
        End Try
    End Sub

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Try
            Dim pos As Integer = InStrRev(BILL_DIR.Trim("\"), "\")
            If pos > 0 Then BILL_DIR = Mid(BILL_DIR, 1, pos - 1)
            Dim cur_str As String = ""
            Dim i As Integer = 1
            ' Loads resources String1, String2, and so on until one is missing. An entry is added
            ' only when the list is shorter than i, so lines already loaded from Strings.txt in
            ' New keep their positions.
            Do Until IsNothing(cur_str)
                cur_str = My.Resources.ResourceManager.GetString("String" & i)
                If strings.Count < i Then strings.Add(cur_str)
                i += 1
            Loop
            ' Pads the list to at least ten entries, so the strings(1) to strings(6) lookups
            ' elsewhere find an entry.
            For i = strings.Count To 9
                strings.Add("")
            Next
            ' The WebClient is created here, before Form1_Shown uses it.
            download = New WebClient
        Catch ex As Exception
            ErrorToLog(ex)
        End Try
    End Sub

    Private Sub Form1_Shown(sender As Object, e As System.EventArgs) Handles Me.Shown
        Try
            Try
                System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls Or SecurityProtocolType.Ssl3
            Catch ex As Exception
            End Try
            Try
                System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
            Catch ex As Exception
            End Try
            ' Phase 0: the version file goes to a random .txt temp path.
            D_STATE = 0
            DownloadPath = Environ("temp") & "\" & GetRandomString(7, CharsToLogin0) & ".txt"
            If Not BETA_DOWNLOAD Then
                download.DownloadFileAsync(New Uri(My.Settings.UpdateServer & "/files/ver.upd"), DownloadPath)
                Panel2.Enabled = True
                Button1.Enabled = True
            Else
                ' In beta mode no version file is fetched, so Button1_Click is released at once.
                VerReaded = True
            End If
        Catch ex As Exception
            ErrorToLog(ex)
        End Try
    End Sub

    Sub New()
        ReadTranslation(Me)

        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()
        Try
            strings = New List(Of String)
            Dim Language As String = GetCurrLanguage()
            Dim stringsPath As String = My.Application.Info.DirectoryPath & "\" & Language & "\Strings.txt"
            If IO.File.Exists(stringsPath) Then
                Dim Content() As String = IO.File.ReadAllLines(stringsPath)
                Dim i As Integer = 0
                For Each line In Content
                    ' "#13#" and "#10#" markers become CR and LF. Inserting at a counter starting
                    ' from 0 keeps file order at the front of the list.
                    strings.Insert(i, line.Replace("#13#", vbCr).Replace("#10#", vbLf))
                    i += 1
                Next
            End If
        Catch ex As Exception

        End Try
        Try
            ' When both /UPDATE_WEB and /NO_UPDATE_WEB appear, the later one wins.
            For i = 0 To My.Application.CommandLineArgs.Count - 1
                If My.Application.CommandLineArgs.Item(i) = "/UPDATE_WEB" Then
                    Update_WEB = True
                ElseIf My.Application.CommandLineArgs.Item(i) = "/NO_UPDATE_WEB" Then
                    Update_WEB = False
                End If
                If My.Application.CommandLineArgs.Item(i) = "/beta" Then
                    BETA_DOWNLOAD = True
                End If
                If My.Application.CommandLineArgs.Item(i).StartsWith("/FTP_LOGIN=") Then
                    ' Mid from position 12 skips the 11-character "/FTP_LOGIN=" prefix. The
                    ' decrypted text is split on "||" into login and password. If there is no
                    ' second part, indexing aus(1) throws and the error is logged.
                    Dim au As String = Mid(My.Application.CommandLineArgs.Item(i), 12)
                    Dim cr As New Crypto
                    Dim aus() As String = Split(cr.Decrypt(BASE64ToString(au)), "||")
                    FTP_Login = aus(0)
                    FTP_Pass = aus(1)
                End If
            Next
        Catch ex As Exception
            ErrorToLog(ex)
        End Try
        Try
            ' Update.cfg is consulted only when no command-line login was given.
            If FTP_Login.Length = 0 AndAlso IO.File.Exists(My.Application.Info.DirectoryPath & "\Update.cfg") Then
                Dim au As String = GetStringFromByteArray(IO.File.ReadAllBytes(My.Application.Info.DirectoryPath & "\Update.cfg"))
                Dim cr As New Crypto
                Dim aus() As String = Split(cr.Decrypt(BASE64ToString(au)), "||")
                FTP_Login = aus(0)
                FTP_Pass = aus(1)
            End If
        Catch ex As Exception
            ErrorToLog(ex)
        End Try

    End Sub
    Friend Function BASE64ToString(ByVal SourceText As String) As String
        ' Errors are suppressed here, so invalid input does not raise an exception to the caller.
        On Error Resume Next
        Dim Buff() As Byte = Convert.FromBase64String(SourceText)
        BASE64ToString = GetStringFromByteArray(Buff)
    End Function

    Friend Function GetStringFromByteArray(buf() As Byte) As String
        On Error Resume Next
        Dim sb As New System.Text.StringBuilder(buf.Length)
        For Each part As Byte In buf
            ' Chr maps each byte through the ANSI code page, giving one character per byte.
            sb.Append(Chr(part))
        Next
        GetStringFromByteArray = sb.ToString().Replace("||", "/*/")
    End Function
    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs)
    End Sub

    Private Sub Timer2_Tick(sender As System.Object, e As System.EventArgs) Handles Timer2.Tick
        ' Progress is measured against a fixed total of 570 files, e.g. 285 uploaded shows 50 %.
        Dim prc As Integer = (FilesUploaded / 570) * 100
        UPD_CAP.Text = "Обновление WEB... " & prc & " %"
    End Sub

    Private Sub Timer1_Tick(sender As System.Object, e As System.EventArgs) Handles Timer1.Tick
        On Error Resume Next
        ' Disabled first, so the timer acts only once.
        Timer1.Enabled = False
        ' Checks the raw command line for a substring, while /forced below must match a whole
        ' argument.
        If Command().Contains("/NO_TERMINATE") Then
            NO_TERMINATE = True
        End If
        For i = 0 To My.Application.CommandLineArgs.Count - 1
            If My.Application.CommandLineArgs.Item(i) = "/forced" Then
                FORCED = True
                ' With /forced, the update starts as if the button had been clicked.
                Button1_Click(Me, Nothing)
            End If
        Next
    End Sub

    Private Sub UpdateWEB_CheckedChanged(sender As System.Object, e As System.EventArgs)
    End Sub

    Private Function ValidateServerCertificate(sender As Object, certificate As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, policyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        ' The certificate is accepted only when the platform reports no policy errors.
        Return policyErrors = System.Net.Security.SslPolicyErrors.None
    End Function
End Class
