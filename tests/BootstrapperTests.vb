Imports System.Collections.Concurrent
Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Each test builds the bootstrapper from src/ with one kind of payload, runs it under mono with
''' its temp folder redirected, then checks its exit code, its output and the folder it unpacked
''' into.
''' </summary>
Public Class BootstrapperTests
    ''' <summary>
    ''' Root is found by walking up from the test's output folder; Work is one temp folder that
    ''' holds every build of this run.
    ''' </summary>
    Private Shared ReadOnly Root As String = FindRoot(AppContext.BaseDirectory)
    Private Shared ReadOnly Work As String = Directory.CreateTempSubdirectory("bootstrapper-tests").FullName
    ''' <summary>
    ''' Keyed by payload kind; GetOrAdd may call its factory more than once, but only the stored
    ''' Lazy's Value runs Build, so each kind is built once even across concurrent tests.
    ''' </summary>
    Private Shared ReadOnly Builds As New ConcurrentDictionary(Of String, Lazy(Of String))()

    <Fact>
    Public Sub StartsSetupInANewFolderWithTheArgumentsForwarded()
        ' A path with a trailing backslash and an argument with embedded quotes check that quoting
        ' survives forwarding; the metadata flag is consumed by the bootstrapper and is not among
        ' the forwarded arguments.
        Dim result = Run(Bootstrapper("standin"), "/quiet", "C:\Program Files\Acme\", "--print-metadata", "say ""hi""")

        Assert.Equal(0, result.ExitCode)
        ' Assert.Single both checks that exactly one folder was unpacked under this run's temp
        ' folder and returns it.
        Dim folder As String = Assert.Single(Directory.GetDirectories(Path.Combine(result.Temp, "SingleExeBootstrapper")))
        Assert.Matches("^[0-9a-f]{32}$", Path.GetFileName(folder))
        Dim log As String() = WaitForLog(Path.Combine(folder, "setup.log"))
        ' Setup's working folder is the unpacked folder itself.
        Assert.Equal($"Working folder: {folder}", log(0))
        Assert.Equal({"/quiet", "C:\Program Files\Acme\", "say ""hi"""},
                     log.Where(Function(line) line.StartsWith("Argument: ")).Select(Function(line) line.Substring(10)))
        Assert.Contains("File: package.msi", log)
    End Sub

    <Fact>
    Public Sub MetadataFlagsPrintTheBlockOnceAfterUnpacking()
        ' Different letter cases, a slash prefix and both flag names still give one metadata
        ' block, counted by the regex below.
        Dim result = Run(Bootstrapper("text"), "--PRINT-metadata", "--Show-Metadata", "/print-METADATA")

        Assert.Single(Regex.Matches(result.Out, "=== Bootstrapper metadata ==="))
        Assert.Contains("Product: Acme Installer", result.Out)
        Assert.Contains("EmbeddedSetupFileName: placeholder.exe", result.Out)
        Assert.Contains("EmbeddedMsiFileName: Acme.msi", result.Out)
        Dim folder As String = Assert.Single(Directory.GetDirectories(Path.Combine(result.Temp, "SingleExeBootstrapper")))
        ' The unpacked files keep the names of the files given as SetupExePath and MsiPath.
        Assert.Equal({"Acme.msi", "placeholder.exe"}, Directory.GetFiles(folder).Select(AddressOf Path.GetFileName).Order())
        ' The text file is caught after printing, before anything is started.
        Assert.Equal(1, result.ExitCode)
        Assert.StartsWith("Fejl: Den embedded setup.exe er ikke en gyldig Windows-eksekverbar fil", result.Err)
    End Sub

    <Theory>
    <InlineData("none", "Fejl: Embedded resource blev ikke fundet: Payload.setup.exe")>
    <InlineData("broken", "Fejl: Kunne ikke starte den udpakkede setup.exe")>
    Public Sub FailuresPrintTheErrorAndExitWithOne(kind As String, message As String)
        ' "none" builds with no properties, so no payload is embedded; "broken" begins with MZ,
        ' unlike the text payload, and fails only when started.
        Dim result = Run(Bootstrapper(kind), "--print-metadata")

        Assert.Equal(1, result.ExitCode)
        Assert.StartsWith(message, result.Err)
        ' Nothing is printed when unpacking fails; the block comes when setup only fails to start.
        Assert.Equal(kind = "broken", result.Out.Contains("=== Bootstrapper metadata ==="))
    End Sub

    ' Each kind of payload is built once, from a copy of src/ in a folder of its own, and shared.
    Private Shared Function Bootstrapper(kind As String) As String
        Return Builds.GetOrAdd(kind, Function(name) New Lazy(Of String)(Function() Build(name))).Value
    End Function

    Private Shared Function Build(kind As String) As String
        ' Each kind gets its own folder under Work, so files written for one kind never mix with
        ' another's.
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Work, kind)).FullName
        Dim package As String = Path.Combine(Root, "stubs", "package.msi")
        ' A kind not named below, such as "none", builds with no properties at all.
        Dim properties As String() = {}
        Select Case kind
            Case "text"
                properties = {"-p:SetupExePath=" & WriteFile(folder, "placeholder.exe", "not a program"),
                              "-p:MsiPath=" & WriteFile(folder, "Acme.msi", "package"), "-p:Product=Acme Installer"}
            Case "broken"
                properties = {"-p:SetupExePath=" & WriteFile(folder, "broken.exe", "MZ but not a program"), "-p:MsiPath=" & package}
            Case "standin"
                Dotnet("build", Path.Combine(Root, "stubs"), "-o", Path.Combine(folder, "setup"))
                properties = {"-p:SetupExePath=" & Path.Combine(folder, "setup", "setup.exe"), "-p:MsiPath=" & package}
        End Select

        Dim source As String = Directory.CreateDirectory(Path.Combine(folder, "src")).FullName
        ' The pattern takes both .vb and .vbproj files, giving each kind its own project folder
        ' and build output.
        For Each file As String In Directory.GetFiles(Path.Combine(Root, "src"), "*.vb*")
            IO.File.Copy(file, Path.Combine(source, Path.GetFileName(file)))
        Next
        Dotnet({"build", source, "-o", Path.Combine(folder, "out")}.Concat(properties).ToArray())
        Return Path.Combine(folder, "out", "SingleExeBootstrapperSingleExeBo.exe")
    End Function

    Private Shared Function Run(exe As String, ParamArray args As String()) As (ExitCode As Integer, Out As String, Err As String, Temp As String)
        Dim temp As String = Directory.CreateTempSubdirectory("bootstrapper-run").FullName
        ' The built exe runs under mono, with the test's arguments after it.
        Dim info As New ProcessStartInfo("mono", {exe}.Concat(args)) With {
            .RedirectStandardOutput = True,
            .RedirectStandardError = True
        }
        ' Pointing TMPDIR at a fresh folder keeps each run's unpack folder apart and lets the
        ' tests find it through Temp.
        info.Environment("TMPDIR") = temp
        Using process As Process = Process.Start(info)
            ' Standard error is read asynchronously while standard output is read to its end, so
            ' neither pipe can fill and stall the process.
            Dim errorText = process.StandardError.ReadToEndAsync()
            Dim output As String = process.StandardOutput.ReadToEnd()
            process.WaitForExit()
            Return (process.ExitCode, output, errorText.Result, temp)
        End Using
    End Function

    Private Shared Sub Dotnet(ParamArray args As String())
        ' Build nodes are not kept after the build; on failure, the build output becomes the
        ' assertion message.
        Dim info As New ProcessStartInfo("dotnet", args.Append("-nodeReuse:false")) With {.RedirectStandardOutput = True}
        Using process As Process = Process.Start(info)
            Dim output As String = process.StandardOutput.ReadToEnd()
            process.WaitForExit()
            Assert.True(process.ExitCode = 0, output)
        End Using
    End Sub

    ' The bootstrapper does not wait for setup, so its log is awaited here.
    Private Shared Function WaitForLog(logPath As String) As String()
        ' If the log has not appeared within 60 seconds, ReadAllLines fails on the missing file.
        Dim deadline As Date = Date.Now.AddSeconds(60)
        Do Until File.Exists(logPath) OrElse Date.Now > deadline
            Threading.Thread.Sleep(100)
        Loop
        Return File.ReadAllLines(logPath)
    End Function

    Private Shared Function WriteFile(folder As String, name As String, text As String) As String
        Dim filePath As String = Path.Combine(folder, name)
        File.WriteAllText(filePath, text)
        Return filePath
    End Function

    Private Shared Function FindRoot(folder As String) As String
        ' The loop ends only when a folder containing stubs/ is reached.
        Do Until Directory.Exists(Path.Combine(folder, "stubs"))
            folder = Path.GetDirectoryName(folder)
        Loop
        Return folder
    End Function
End Class
