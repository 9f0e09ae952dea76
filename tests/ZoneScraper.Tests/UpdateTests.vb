Imports System.IO
Imports System.IO.Compression
Imports OsmServer

''' <summary>
''' Checks the update prompt against a local server and runs the updater executable as a child
''' process.
''' </summary>
Public Class UpdateTests
    ''' <summary>Where the program asks for updates in every test (StartForm sets it too): a port that was free
    ''' when first asked for, where only these tests start a server. The program reads it once.</summary>
    Public Shared ReadOnly VersionUrl As String = $"http://127.0.0.1:{FreePort()}/version.json"

    ''' <summary>
    ''' Runs after VersionUrl is initialised; an address already in the environment, set from
    ''' outside or by StartForm, is left as it is.
    ''' </summary>
    Shared Sub New()
        If Environment.GetEnvironmentVariable("ZSP_UPDATE_URL") Is Nothing Then Environment.SetEnvironmentVariable("ZSP_UPDATE_URL", VersionUrl)
    End Sub

    ''' <summary>
    ''' Port 0 lets the system pick an unused loopback port, which is read from the bound endpoint
    ''' before the listener stops and frees it.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
    End Function

    ''' <summary>Serves /version.json offering the version (Nothing: the program's own) where the program asks.</summary>
    Private Shared Function Serve(version As String) As LocalServer
        ' The port comes from the environment, not VersionUrl, so the server listens wherever the
        ' program asks even when the address was set outside.
        Return LocalServer.Start(New Uri(Environment.GetEnvironmentVariable("ZSP_UPDATE_URL")).Port, version, If(version Is Nothing, Nothing, Path.GetTempPath()))
    End Function

    ''' <summary>Handles messages until done() or 15 s have passed.</summary>
    Private Shared Sub Pump(done As Func(Of Boolean))
        Dim deadline = Now.AddSeconds(15)
        While Not done() AndAlso Now < deadline
            ' DoEvents lets this thread's timers tick and the form's pending work run; on timeout
            ' the loop just ends and the caller's assertion fails.
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    <Fact>
    Public Sub TheStartOffersANewerVersion()
        Dim form As FormMain = Nothing
        Dim server = Serve("1.0.1")
        Dim offered = False
        Dim watch As New Timer With {.Interval = 50, .Enabled = True}
        AddHandler watch.Tick, Sub() offered = offered OrElse Application.OpenForms.Cast(Of Form)().Any(Function(f) f.Modal)
        Try
            Dim seen = DismissDialogs(Sub()
                                          form = StartForm()
                                          Pump(Function() offered)
                                      End Sub)
            ' One entry means exactly one modal window opened: its caption, then its controls'
            ' texts.
            Assert.Equal({"Update Available | Yes | No"}, seen)
        Finally
            watch.Dispose()
            server.Stop()
            Finish(form)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing offers the program's own version and "0.9.9" an older one; both must give the
    ''' up-to-date box.
    ''' </summary>
    <Theory>
    <InlineData(Nothing)>
    <InlineData("0.9.9")>
    Public Sub AnEqualOrOlderVersionIsNotOffered(version As String)
        Dim server = Serve(version)
        Try
            Dim seen = DismissDialogs(Sub()
                                          ' silent:=False makes the result show even when there is
                                          ' nothing new; Pump waits on the returned task.
                                          Dim check = UpdateService.CheckForUpdates(silent:=False)
                                          Pump(Function() check.IsCompleted)
                                      End Sub)
            ' The caption of "You're up to date!"; a failed check says "Update".
            Assert.Equal({"Zone Scraper Pro | OK"}, seen)
        Finally
            server.Stop()
        End Try
    End Sub

    ''' <summary>Runs ZspUpdater.exe with the arguments, standard input closed (a key press), and gives its output.</summary>
    Private Shared Function RunUpdater(ParamArray args As String()) As String
        ' Quoting keeps a path with spaces as one argument; redirecting the streams needs shell
        ' execution off.
        Dim si As New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ZspUpdater.exe"),
                                       String.Join(" ", args.Select(Function(a) $"""{a}"""))) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using p = Process.Start(si)
            ' Closed before the output is read, so the updater can't sit waiting for input while
            ' ReadToEnd waits on it.
            p.StandardInput.Close()
            Return p.StandardOutput.ReadToEnd()
        End Using
    End Function

    <Fact>
    Public Sub TheUpdaterNeedsThreeArguments()
        Assert.StartsWith("Usage: ZspUpdater.exe <zipPath> <appFolder> <exeName>", RunUpdater("a.zip", "app"))
    End Sub

    <Fact>
    Public Sub TheUpdaterCopiesAllButTheProtectedFilesFromTheZipsTopFolder()
        ' A new folder per run, so runs can't see each other's files.
        Dim work = Path.Combine(Path.GetTempPath(), "UpdateTests_" & Guid.NewGuid().ToString("N"))
        Dim top = Path.Combine(work, "src", "ZoneScraper")
        Dim app = Path.Combine(work, "app")
        Directory.CreateDirectory(Path.Combine(top, "Resources"))
        Directory.CreateDirectory(app)
        File.WriteAllText(Path.Combine(top, "Resources", "map.html"), "new map")
        File.WriteAllText(Path.Combine(top, "ZoneScraper.exe"), "new exe")
        ' Both files are in the zip and in app with different text, so the asserts can tell a kept
        ' copy from an overwritten one.
        For Each f In {"ZoneScraperPro.db", "ZspUpdater.exe"}
            File.WriteAllText(Path.Combine(top, f), "new")
            File.WriteAllText(Path.Combine(app, f), "kept")
        Next
        Dim zip = Path.Combine(work, "update.zip")
        ' includeBaseDirectory puts every entry under a ZoneScraper folder; the asserts below show
        ' the updater strips it.
        ZipFile.CreateFromDirectory(top, zip, CompressionLevel.Optimal, includeBaseDirectory:=True)
        Try
            ' An exe that isn't there: nothing runs to wait for, and nothing is started.
            Dim out = RunUpdater(zip, app, "NotThere.exe")

            ' Four files in the zip, less the database and the updater that are kept, give 2.
            Assert.Contains("Update complete! 2 files updated.", out)
            Assert.Equal("new map", File.ReadAllText(Path.Combine(app, "Resources", "map.html")))
            Assert.Equal("new exe", File.ReadAllText(Path.Combine(app, "ZoneScraper.exe")))
            Assert.Equal("kept", File.ReadAllText(Path.Combine(app, "ZoneScraperPro.db")))
            Assert.Equal("kept", File.ReadAllText(Path.Combine(app, "ZspUpdater.exe")))
            ' Deleted on success; the failing case below keeps it.
            Assert.False(File.Exists(zip))
        Finally
            Directory.Delete(work, True)
        End Try
    End Sub

    <Fact>
    Public Sub TheUpdaterKeepsTheZipWhenAFileCantBeCopied()
        Dim work = Path.Combine(Path.GetTempPath(), "UpdateTests_" & Guid.NewGuid().ToString("N"))
        Dim top = Path.Combine(work, "src")
        Dim app = Path.Combine(work, "app")
        Directory.CreateDirectory(top)
        Directory.CreateDirectory(app)
        File.WriteAllText(Path.Combine(top, "helper"), "new")
        Dim zip = Path.Combine(work, "update.zip")
        ZipFile.CreateFromDirectory(top, zip)
        ' The file of a program that still runs can't be replaced.
        File.Copy("/bin/sleep", Path.Combine(app, "helper"))
        ' sleep with 30 keeps the copied program running through the whole updater run.
        Dim running = Process.Start(New ProcessStartInfo(Path.Combine(app, "helper"), "30") With {.UseShellExecute = False})
        Try
            ' The vbLf means the error starts its own line; the 1 is helper.
            Assert.Contains(vbLf & "ERROR: 1 files could not be updated.", RunUpdater(zip, app, "NotThere.exe"))
            Assert.True(File.Exists(zip))
        Finally
            running.Kill()
            running.WaitForExit()
            Directory.Delete(work, True)
        End Try
    End Sub

    <Fact>
    Public Sub TheUpdaterReportsADamagedZip()
        Dim zip = Path.GetTempFileName()
        File.WriteAllText(zip, "not a zip")
        Try
            Assert.Contains(vbLf & "ERROR: ", RunUpdater(zip, Path.GetTempPath(), "NotThere.exe"))
        Finally
            File.Delete(zip)
        End Try
    End Sub
End Class
