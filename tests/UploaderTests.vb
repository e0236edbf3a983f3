''' <summary>
''' Runs the program as its users do, mono CareLinkUploader.exe config.sh, on the template's routine
''' with shorter waits, against the stand-in site, and reads the files that it leaves.
''' </summary>
Public Class UploaderTests
    Implements IDisposable
    Private ReadOnly BinDir As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each run gets its own folder, which Dispose
    ''' deletes.
    ''' </summary>
    Private ReadOnly WorkDir As String = IO.Path.Combine(IO.Path.GetTempPath, "CareLinkUploaderTest-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly Downloads As String = IO.Path.Combine(WorkDir, "home", "Downloads")
    Private ReadOnly ConfigFile As String = IO.Path.Combine(WorkDir, "config.sh")

    <Fact>
    Public Sub RoutineUploadsAndDownloadsTheCSVAndWritesTheDetectedSettings()
        ' A de-DE site writes CSV dates in the short form dd.MM.yyyy, which is the date checked
        ' below.
        Run("pw1", "--locale de-DE --dateformat dd.MM.yyyy --customer 4711")

        ' Single fails unless exactly one export was written.
        Dim CSV As String = IO.File.ReadAllText(IO.Directory.GetFiles(Downloads, "CareLink-Export-*.csv").Single)
        Assert.Contains("," & Today.ToString("dd.MM.yyyy") & ",", CSV)
        Assert.False(IO.File.Exists(IO.Path.Combine(Downloads, "Announcement.json")))
        Dim Config As String = IO.File.ReadAllText(ConfigFile)
        Assert.Contains("CARELINKUSERNAME='anna'" & vbLf & "CARELINKPASSWORD='pw1'", Config)
        Assert.Contains("carelink_dateformat='dd.MM.yyyy' # Website date format from CareLink", Config)
        Assert.Contains("carelink_customerID='4711'", Config)
        Assert.Contains("carelink_locale='de-DE'", Config)
        Assert.Contains("carelink_timestamp='dd.MM.yyyyTHH:mm:ss'", Config)
        Assert.Contains("Detected settings saved to " & ConfigFile, IO.File.ReadAllText(IO.Path.Combine(WorkDir, "app", "Diag.txt")))
    End Sub

    <Theory>
    <InlineData("wrong", "", "Upload: Go to Upload...", "Element 'upload' not found")>
    <InlineData("pw1", "--fail", "Upload: Sending data to server...", "Upload status Red")>
    Public Sub FailedStepEndsTheRoutineWithAnAnnouncement(Password As String, SiteOptions As String, Status As String, Reason As String)
        Run(Password, SiteOptions)

        Assert.Contains("""notes"": """ & Status & " " & Reason & """", IO.File.ReadAllText(IO.Path.Combine(Downloads, "Announcement.json")))
        Assert.Empty(IO.Directory.GetFiles(Downloads, "*.csv"))
        ' SetConfig never ran, so the detected fields keep the blanks that Run wrote.
        Assert.Contains("carelink_locale='' # Locale", IO.File.ReadAllText(ConfigFile))
        Assert.Contains("Failed: " & Reason, IO.File.ReadAllText(IO.Path.Combine(WorkDir, "app", "Diag.txt")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(WorkDir, True)
    End Sub

    ' Starts the stand-in site (user anna, password pw1) and the program with config.sh, a USB
    ' meter and HOME in WorkDir, and waits for the program to end.
    Private Sub Run(Password As String, SiteOptions As String)
        Dim AppDir As String = IO.Path.Combine(WorkDir, "app")
        Dim UsbDir As String = IO.Path.Combine(WorkDir, "usb", "1-1")
        IO.Directory.CreateDirectory(AppDir)
        IO.Directory.CreateDirectory(UsbDir)
        IO.Directory.CreateDirectory(Downloads)
        ' The stub Management reads these two files and reports the device as VID_1A79&PID_6210,
        ' which is what WaitForUSB looks for.
        IO.File.WriteAllText(IO.Path.Combine(UsbDir, "idVendor"), "1a79" & vbLf)
        IO.File.WriteAllText(IO.Path.Combine(UsbDir, "idProduct"), "6210" & vbLf)
        For Each FileName As String In {"CareLinkUploader.exe", "CareLinkUploader.exe.config", "dateformats.js"}
            IO.File.Copy(IO.Path.Combine(BinDir, FileName), IO.Path.Combine(AppDir, FileName))
        Next
        WriteRoutine(IO.Path.Combine(AppDir, "Routine.xml"))

        ' Port 0 lets the system pick a free port, which is released again so that the site can
        ' bind it.
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        Dim Port As Integer = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
        Listener.Stop()
        IO.File.WriteAllText(ConfigFile, "CARELINKUSERNAME='anna'" & vbLf & "CARELINKPASSWORD='" & Password & "'" & vbLf &
                             "CARELINKURL='http://127.0.0.1:" & Port & "'" & vbLf & "carelink_dateformat='' # Website date format" & vbLf &
                             "carelink_customerID=''" & vbLf & "carelink_locale='' # Locale" & vbLf & "carelink_timestamp=''" & vbLf)

        ' --load 1 --read 2 --send 3 shorten the plugin's stages to seconds, to match the 1000 ms
        ' waits in the routine.
        Dim Site As Process = Mono(IO.Path.Combine(BinDir, "CareLinkSite.exe"), "--port " & Port & " --user anna --password pw1 --load 1 --read 2 --send 3 " & SiteOptions)
        Try
            ' The site prints this line after it has started listening, so reading it keeps the
            ' program from starting too early.
            Site.StandardOutput.ReadLine() ' listening
            Dim Uploader As Process = Mono(IO.Path.Combine(AppDir, "CareLinkUploader.exe"), """" & ConfigFile & """")
            ' After 120 s the program is killed and the test fails, rather than hanging.
            If Not Uploader.WaitForExit(120000) Then
                Uploader.Kill()
                Assert.Fail("The program did not end")
            End If
        Finally
            ' The site serves forever, so it is killed even when an assertion throws.
            Site.Kill()
        End Try
    End Sub

    Private Function Mono(Exe As String, Arguments As String) As Process
        ' Standard output is redirected so that the site's first line can be read; HOME puts the
        ' Downloads folder inside WorkDir.
        Dim Info As New ProcessStartInfo("mono", """" & Exe & """ " & Arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Info.EnvironmentVariables("HOME") = IO.Path.Combine(WorkDir, "home")
        Info.EnvironmentVariables("USB_DEVICES_DIR") = IO.Path.Combine(WorkDir, "usb")
        Return Process.Start(Info)
    End Function

    ' The template's routine, with waits cut to fit the stand-in site's short times. GenerateTemplate
    ' writes it beside the program's assembly.
    Private Sub WriteRoutine(FileName As String)
        GenerateTemplate()
        Dim Routine As Routine = Serializer.DeSerializeFromXML(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Routine).Assembly.Location), "Routine.xml"))
        For Each Item As Action In Routine
            ' A Wait has one value, its delay in ms, so its delay is set to 1000; for Monitor only
            ' the least wait is set, and its limit stays.
            If Item.Task = Action.Operation.Wait OrElse Item.Task = Action.Operation.Monitor Then Item.Value(Item.Value.Length - 1) = "1000"
        Next
        Serializer.SerializeToXML(Routine, FileName)
    End Sub
End Class
