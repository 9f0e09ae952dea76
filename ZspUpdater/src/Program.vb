Imports System.Diagnostics

Module Program
    Sub Main(args As String())
        ' Args: zipPath, appFolder, exeName
        If args.Length < 3 Then
            Console.WriteLine("Usage: ZspUpdater.exe <zipPath> <appFolder> <exeName>")
            Return
        End If

        Dim zipPath = args(0)
        Dim appFolder = args(1)
        Dim exeName = args(2)
        Dim exePath = IO.Path.Combine(appFolder, exeName)

        Console.WriteLine("Zone Scraper Pro Updater")
        Console.WriteLine("=======================")
        Console.WriteLine()

        ' Wait for the main app to exit (up to 30 seconds)
        Console.WriteLine("Waiting for Zone Scraper Pro to close...")
        Dim waited = 0
        While waited < 30000
            Dim procs = Process.GetProcessesByName(IO.Path.GetFileNameWithoutExtension(exeName))
            ' Under Mono the program runs as "mono-sgen", with the exe among its arguments.
            If procs.Length = 0 AndAlso IO.Directory.Exists("/proc") Then
                procs = Process.GetProcessesByName("mono-sgen").Where(Function(p) p.Id <> Process.GetCurrentProcess().Id AndAlso
                    Arguments(p.Id).Any(Function(a) IO.Path.GetFileName(a).Equals(exeName, StringComparison.OrdinalIgnoreCase))).ToArray()
            End If
            If procs.Length = 0 Then Exit While
            Threading.Thread.Sleep(500)
            waited += 500
        End While

        ' Extra safety wait for file locks to release
        Threading.Thread.Sleep(1000)

        Console.WriteLine("Installing update...")

        Try
            ' Extract to a temp folder first
            Dim tempExtract = IO.Path.Combine(IO.Path.GetTempPath(), "ZSP_Update_" & Guid.NewGuid().ToString("N").Substring(0, 8))
            IO.Compression.ZipFile.ExtractToDirectory(zipPath, tempExtract)

            ' Check if zip contains a single subfolder (common packaging pattern)
            ' If so, use that as the source root
            Dim sourceRoot = tempExtract
            Dim topDirs = IO.Directory.GetDirectories(tempExtract)
            If topDirs.Length = 1 AndAlso IO.Directory.GetFiles(tempExtract).Length = 0 Then
                sourceRoot = topDirs(0)
            End If

            ' Now copy files from source to target
            Dim copiedCount = 0
            Dim skippedCount = 0
            Dim protectedFiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
                "ZoneScraperPro.db",
                "ZoneScraperPro.db-wal",
                "ZoneScraperPro.db-shm",
                "ZspUpdater.exe"
            }

            For Each srcFile In IO.Directory.GetFiles(sourceRoot, "*.*", IO.SearchOption.AllDirectories)
                Dim relPath = srcFile.Substring(sourceRoot.Length).TrimStart(IO.Path.DirectorySeparatorChar)
                Dim fileName = IO.Path.GetFileName(srcFile)
                Dim destFile = IO.Path.Combine(appFolder, relPath)
                Dim destDir = IO.Path.GetDirectoryName(destFile)

                ' Ensure destination directory exists
                If Not IO.Directory.Exists(destDir) Then
                    IO.Directory.CreateDirectory(destDir)
                End If

                ' Skip protected files (database and updater itself)
                If protectedFiles.Contains(fileName) Then
                    Console.WriteLine($"  PROTECTED: {relPath}")
                    Continue For
                End If

                Try
                    ' Copy and overwrite
                    IO.File.Copy(srcFile, destFile, True)
                    copiedCount += 1
                    Console.WriteLine($"  Updated: {relPath}")
                Catch ex As Exception
                    ' File might still be locked - skip and continue
                    Console.WriteLine($"  SKIP: {relPath} ({ex.Message})")
                    skippedCount += 1
                End Try
            Next

            ' Cleanup temp extraction folder
            Try
                IO.Directory.Delete(tempExtract, True)
            Catch
            End Try

            ' A skipped file leaves the update unfinished: the zip stays for another run.
            If skippedCount > 0 Then Throw New IO.IOException($"{skippedCount} files could not be updated. The update stays in {zipPath}")

            ' Also try to delete the zip
            Try
                IO.File.Delete(zipPath)
            Catch
            End Try

            Console.WriteLine()
            Console.WriteLine($"Update complete! {copiedCount} files updated.")

        Catch ex As Exception
            Console.WriteLine($"ERROR: {ex.Message}")
            Console.WriteLine()
            Console.WriteLine("Press any key to close...")
            Console.ReadKey()
            Return
        End Try

        ' Relaunch Zone Scraper Pro
        Console.WriteLine("Launching Zone Scraper Pro...")
        Try
            Dim psi As New ProcessStartInfo(exePath) With {.UseShellExecute = True}
            Process.Start(psi)
        Catch ex As Exception
            Console.WriteLine($"Could not relaunch: {ex.Message}")
            Console.WriteLine("Press any key to close...")
            Console.ReadKey()
        End Try
    End Sub

    ''' <summary>The arguments a Linux process was started with; none once it has gone.</summary>
    Private Function Arguments(id As Integer) As String()
        Try
            Return IO.File.ReadAllText($"/proc/{id}/cmdline").Split(ChrW(0))
        Catch
            Return {}
        End Try
    End Function
End Module
