''' <summary>
''' Drives Form1 from the Update assembly against two helper programs: an HTTP server process that
''' serves a per-test folder, and a bash start script that runs a full update. NewDir gives each
''' test a fresh folder and also points the process's temp and allusersprofile at it. Serve reads
''' the server's base address into the UpdateServer setting before any form is built, and WaitFor
''' keeps the message loop running while the form works.
''' </summary>
Public Class UpdateTests
    Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "/"
    ''' <summary>
    ''' Four levels up from the test binaries, where the stubs folder lives.
    ''' </summary>
    Shared ReadOnly Root As String = IO.Path.GetFullPath(Bin & "../../../../")
    Shared ReadOnly AppDir As String = Global.Update.My.MyProject.Application.Info.DirectoryPath & "/"

    Shared Sub New()
        ' The ":" separator is a Unix PATH; putting stubs first makes names there resolve before
        ' system ones.
        Environment.SetEnvironmentVariable("PATH", Root & "stubs:" & Environment.GetEnvironmentVariable("PATH"))
    End Sub

    ' A new folder for one test; it is also the test's temp and allusersprofile.
    Private Shared Function NewDir() As String
        Dim Dir As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName & "/"
        Environment.SetEnvironmentVariable("temp", Dir)
        Environment.SetEnvironmentVariable("allusersprofile", Dir)
        Return Dir
    End Function

    ' Serves Dir with the UpdateServer stand-in and points the update server setting at it.
    Private Shared Function Serve(ByVal Dir As String) As Process
        Dim Server As Process = Process.Start(New ProcessStartInfo(Bin & "UpdateServer.exe", Dir) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' ReadLine blocks until the server prints its address, so it is already listening when the
        ' form reads the setting.
        Global.Update.My.MySettings.Default("UpdateServer") = Server.StandardOutput.ReadLine()
        Return Server
    End Function

    Private Shared Sub WaitFor(ByVal Condition As Func(Of Boolean))
        Dim Till As Date = Now.AddSeconds(30)
        ' DoEvents lets the form's UI-thread work proceed; after 30 seconds it returns silently
        ' and the caller's assertions decide.
        Do Until Condition() OrElse Now > Till
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    ' Runs the README's start command with Args and returns its run folder.
    Private Shared Function Start(ByVal Args As String) As String
        Dim Dir As String = NewDir()
        Dim Info As New ProcessStartInfo("bash", Root & "stubs/start " & Args) With {.UseShellExecute = False}
        Info.EnvironmentVariables("RUN") = Dir
        Info.EnvironmentVariables("MONO_REGISTRY_PATH") = Dir & "registry"
        Using Script As Process = Process.Start(Info)
            ' Fails the test if the script runs longer than three minutes.
            Assert.True(Script.WaitForExit(180000))
        End Using
        Return Dir
    End Function

    <Fact> Public Sub Credentials_come_back_from_Base64_and_a_bad_value_is_logged()
        Dim Plain() As Byte = Text.Encoding.UTF8.GetBytes("login||password")
        Dim Cipher() As Byte = Security.Cryptography.Aes.Create().CreateEncryptor(Crypto.Key, Crypto.IV).TransformFinalBlock(Plain, 0, Plain.Length)
        Dim Cfg As String = AppDir & "Update.cfg"
        ' The form is built while Update.cfg holds non-Base64 text, and the old log is removed
        ' first, so the final assertion sees only this run's logged decrypt failure.
        IO.File.WriteAllText(Cfg, "not Base64")
        IO.File.Delete(AppDir & "Update.log")
        Using Form As New Form1
            IO.File.Delete(Cfg)
            Assert.Equal({"login", "password"}, Split(New Crypto().Decrypt(Form.BASE64ToString(Convert.ToBase64String(Cipher))), "||"))
        End Using
        Assert.Contains("Decrypt", IO.File.ReadAllText(AppDir & "Update.log"))
    End Sub

    <Fact> Public Sub Window_takes_its_strings_from_resources_or_a_translation()
        Using Form As New Form1
            Form.Show()
            ' Indexes 1 to 3 and 6 of the shared list must hold the resource texts.
            Assert.Equal({"Загрузка обновления...", "Создание резервной копии...", "Установка обновления..."}, strings.GetRange(1, 3))
            Assert.Equal("Ожидание закрытия EldaTor...", strings(6))
            Assert.Equal({"Версия на сервере: ", "Обновить"}, {Form.UPD_CAP.Text, Form.Button1.Text})
        End Using
        Dim Translation As String = IO.Directory.CreateDirectory(AppDir & GetCurrLanguage()).FullName & "/Strings.txt"
        ' The file's second line maps to strings(1), with #13# and #10# expected to become CR and
        ' LF; strings(2), absent from the file, keeps its resource text.
        IO.File.WriteAllLines(Translation, {"", "Загрузка#13##10#"})
        Using Form As New Form1
            ' Deleted before Show, so the assertion holds only if the translation is read during
            ' construction.
            IO.File.Delete(Translation)
            Form.Show()
            Assert.Equal({"Загрузка" & vbCrLf, "Создание резервной копии..."}, strings.GetRange(1, 2))
        End Using
    End Sub

    ' Shows Form1 against the served Dir until its version check has ended (NET START runs then); returns the caption.
    Private Shared Function VersionCheck(ByVal Dir As String) As String
        Dim Server As Process = Serve(Dir)
        Using Form As New Form1
            Form.Show()
            ' NET.log appearing marks the end of the version check.
            WaitFor(Function() IO.File.Exists(Dir & "NET.log"))
            Server.Kill()
            Assert.True(Form.Button1.Enabled)
            Return Form.UPD_CAP.Text
        End Using
    End Function

    <Fact> Public Sub Start_shows_the_served_version()
        Dim Dir As String = NewDir()
        IO.Directory.CreateDirectory(Dir & "files")
        IO.File.WriteAllText(Dir & "files/ver.upd", "2.1.0.5,15.12.2026")
        ' Only the text before the comma reaches the caption.
        Assert.Equal("Версия на сервере: 2.1.0.5", VersionCheck(Dir))
    End Sub

    <Fact> Public Sub Start_without_ver_upd_shows_no_version()
        Assert.Equal("Версия на сервере: ", VersionCheck(NewDir()))
    End Sub

    <Fact> Public Sub Update_with_backup_unchecked_installs_without_a_backup()
        Dim Dir As String = NewDir()
        Using Zip As New Ionic.Zip.ZipFile
            Zip.AddEntry("package.txt", "stable")
            Zip.Save(Dir & "stable.zip")
        End Using
        Dim Server As Process = Serve(Dir)
        Dim Form As New Form1 With {.BILL_DIR = IO.Directory.CreateDirectory(Dir & "prog").FullName}
        AddHandler Form.Shown, Sub()
                                   Form.CreateBackUP.Checked = False
                                   Form.Button1.PerformClick()
                               End Sub
        ' Blocks until the form closes itself once the install triggered from Shown ends.
        Application.Run(Form)
        Server.Kill()
        Assert.Equal("stable", IO.File.ReadAllText(Dir & "prog/package.txt"))
        ' With backup unchecked, no backup folder may be created.
        Assert.False(IO.Directory.Exists(Dir & "EldaTor"))
    End Sub

    <Fact> Public Sub Forced_update_installs_the_package_and_restarts_EldaTor()
        Dim Dir As String = Start("/forced")
        Assert.Equal("stable", IO.File.ReadAllText(Dir & "prog/package.txt").Trim)
        Assert.NotEmpty(IO.Directory.GetFiles(Dir & "all/EldaTor/ProgramBackUP", "Update.exe", IO.SearchOption.AllDirectories))
        ' STOP must come before START in the recorded service commands.
        Assert.Matches("STOP EldaTor\n(.*\n)*START EldaTor", IO.File.ReadAllText(Dir & "temp/NET.log"))
        Assert.Contains("<value name=""StopAndExit""", IO.File.ReadAllText(Dir & "registry/LocalMachine/software/eldator/values.xml"))
        Assert.Equal("started /QUIET_START", IO.File.ReadAllText(Dir & "prog/EldaTor.log").Trim)
    End Sub

    <Fact> Public Sub Beta_installs_the_beta_package_without_a_version_check()
        Dim Dir As String = Start("/beta /forced")
        Assert.Equal("beta", IO.File.ReadAllText(Dir & "prog/package.txt").Trim)
        ' server.log holds each requested path, so a beta run must never ask for ver.upd.
        Assert.DoesNotContain("/files/ver.upd", IO.File.ReadAllText(Dir & "server.log"))
    End Sub
End Class
