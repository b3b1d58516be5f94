' Unpacks an embedded setup executable and MSI package into a new folder under the temp directory,
' checks that the executable starts with the "MZ" mark, then launches it through the shell with
' the caller's remaining arguments. Run drives the flow. FilterRuntimeFlags strips the metadata
' flags, GetEmbeddedFileName picks the on-disk names from assembly metadata, ExtractResource
' writes both files, and BuildArguments re-quotes the forwarded arguments. Both files are written
' into the same folder before launch, and that folder is also setup's working directory. Any
' exception becomes one message on standard error and exit code 1, while a successful start
' returns 0 without waiting for setup to finish.
Imports System.IO
Imports System.ComponentModel
Imports System.Reflection

Friend Module Program
    ''' <summary>
    ''' These names are matched against the assembly's manifest resources by ExtractResource, which
    ''' throws if a name is absent.
    ''' </summary>
    Private Const SetupResourceName As String = "Payload.setup.exe"
    Private Const MsiResourceName As String = "Payload.package.msi"
    ''' <summary>
    ''' GetEmbeddedFileName matches these keys by ordinal comparison, and a missing or blank value
    ''' falls back to a default file name.
    ''' </summary>
    Private Const SetupFileNameMetadataKey As String = "BootstrapperSetupFileName"
    Private Const MsiFileNameMetadataKey As String = "BootstrapperMsiFileName"

    <STAThread>
    Sub Main(args As String())
        ' The 0 or 1 returned by Run becomes the process exit code.
        Environment.Exit(Run(args))
    End Sub

    Private Function Run(args As String()) As Integer
        Try
            Dim printMetadata As Boolean = False
            ' The filter sets printMetadata through its ByRef parameter, so it must run before
            ' printMetadata is read.
            Dim forwardedArgs As String() = FilterRuntimeFlags(args, printMetadata)
            ' Format "N" gives 32 hex digits with no hyphens, so each run writes into its own
            ' folder rather than over an earlier run's files.
            Dim outputDirectory As String = Path.Combine(Path.GetTempPath(), "SingleExeBootstrapper", Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(outputDirectory)

            Dim setupFileName As String = GetEmbeddedFileName(SetupFileNameMetadataKey, "setup.exe")
            Dim msiFileName As String = GetEmbeddedFileName(MsiFileNameMetadataKey, "package.msi")
            Dim setupPath As String = ExtractResource(SetupResourceName, outputDirectory, setupFileName)
            ' The MSI path is not kept, because the MSI only has to sit beside setup, which runs
            ' with this folder as its working directory.
            ExtractResource(MsiResourceName, outputDirectory, msiFileName)

            ' Printing happens after extraction and does not end the run, so setup is still
            ' launched.
            If printMetadata Then
                PrintRuntimeMetadata()
            End If

            ' Validation reads the file that was actually written to disk, so it catches a wrong
            ' resource embedded at build time.
            ValidateWindowsExecutable(setupPath)

            Dim startInfo As New ProcessStartInfo(setupPath) With {
                .UseShellExecute = True,
                .WorkingDirectory = outputDirectory,
                .Arguments = BuildArguments(forwardedArgs)
            }

            Try
                Using process As Process = Process.Start(startInfo)
                    ' Process.Start can return Nothing when no new process is created, and that
                    ' case is treated as a failure.
                    If process Is Nothing Then
                        Throw New InvalidOperationException("Kunne ikke starte setup.exe.")
                    End If
                End Using
            Catch ex As Win32Exception
                ' The outer handler prints only Message, so the path and the Windows error text
                ' are folded into this message to reach the user.
                Throw New InvalidOperationException(BuildLaunchErrorMessage(setupPath, ex), ex)
            End Try

            Return 0
        Catch ex As Exception
            Console.Error.WriteLine($"Fejl: {ex.Message}")
            Return 1
        End Try
    End Function

    Private Function BuildInvalidExecutableMessage(filePath As String, fileLength As Long) As String
        Return String.Join(
            Environment.NewLine,
            $"Den embedded setup.exe er ikke en gyldig Windows-eksekverbar fil: {filePath}",
            $"Filstørrelse: {fileLength} byte",
            "Sandsynlige årsager:",
            "- bootstrapperen er bygget med en placeholder-fil i stedet for den rigtige setup.exe",
            "- /p:SetupExePath peger på den forkerte fil",
            "- setup.exe blev ikke genpubliceret efter at inputfilen blev udskiftet"
        )
    End Function

    Private Sub ValidateWindowsExecutable(filePath As String)
        Dim fileInfo As New FileInfo(filePath)

        If Not fileInfo.Exists Then
            Throw New FileNotFoundException($"Den udpakkede setup.exe blev ikke fundet: {filePath}")
        End If

        ' A file with fewer than two bytes cannot hold the two-byte mark, so it is rejected before
        ' the file is opened.
        If fileInfo.Length < 2 Then
            Throw New InvalidDataException(BuildInvalidExecutableMessage(filePath, fileInfo.Length))
        End If

        Using stream As FileStream = File.OpenRead(filePath)
            Dim firstByte As Integer = stream.ReadByte()
            Dim secondByte As Integer = stream.ReadByte()

            ' Only the first two bytes are compared with ASCII "M" and "Z", and the rest of the
            ' header is not checked.
            If firstByte <> Asc("M"c) OrElse secondByte <> Asc("Z"c) Then
                Throw New InvalidDataException(BuildInvalidExecutableMessage(filePath, fileInfo.Length))
            End If
        End Using
    End Sub

    Private Function BuildLaunchErrorMessage(filePath As String, ex As Win32Exception) As String
        Return String.Join(
            Environment.NewLine,
            $"Kunne ikke starte den udpakkede setup.exe: {filePath}",
            $"Windows-fejl: {ex.Message}",
            "Kontroller at bootstrapperen er publiceret med en rigtig Windows setup.exe via /p:SetupExePath."
        )
    End Function

    Private Function BuildArguments(args As String()) As String
        If args.Length = 0 Then
            Return String.Empty
        End If

        ' Each argument is quoted on its own and joined with single spaces, for example /quiet and
        ' C:\My Dir\ become /quiet "C:\My Dir\\".
        Return String.Join(" ", args.Select(AddressOf QuoteArgument))
    End Function

    Private Function FilterRuntimeFlags(args As String(), ByRef printMetadata As Boolean) As String()
        Dim forwardedArgs As New List(Of String)()

        For Each arg As String In args
            ' Matching is exact but ignores case, and every occurrence is removed, so repeating a
            ' flag does no harm.
            If String.Equals(arg, "--print-metadata", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(arg, "--show-metadata", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(arg, "/print-metadata", StringComparison.OrdinalIgnoreCase) Then

                printMetadata = True
                Continue For
            End If

            forwardedArgs.Add(arg)
        Next

        Return forwardedArgs.ToArray()
    End Function

    Private Sub PrintRuntimeMetadata()
        Dim assembly As Assembly = Assembly.GetExecutingAssembly()

        Console.WriteLine("=== Bootstrapper metadata ===")
        PrintMetadataLine("AssemblyName", assembly.GetName().Name)
        PrintMetadataLine("AssemblyTitle", assembly.GetCustomAttribute(Of AssemblyTitleAttribute)()?.Title)
        PrintMetadataLine("Product", assembly.GetCustomAttribute(Of AssemblyProductAttribute)()?.Product)
        PrintMetadataLine("Company", assembly.GetCustomAttribute(Of AssemblyCompanyAttribute)()?.Company)
        PrintMetadataLine("Description", assembly.GetCustomAttribute(Of AssemblyDescriptionAttribute)()?.Description)
        PrintMetadataLine("InformationalVersion", assembly.GetCustomAttribute(Of AssemblyInformationalVersionAttribute)()?.InformationalVersion)
        PrintMetadataLine("EmbeddedSetupFileName", GetEmbeddedFileName(SetupFileNameMetadataKey, "setup.exe"))
        PrintMetadataLine("EmbeddedMsiFileName", GetEmbeddedFileName(MsiFileNameMetadataKey, "package.msi"))

        ' Every metadata attribute is listed, sorted by key, including the two file-name keys
        ' already shown above.
        For Each metadata As AssemblyMetadataAttribute In assembly.GetCustomAttributes(Of AssemblyMetadataAttribute)().OrderBy(Function(item) item.Key)
            PrintMetadataLine($"Metadata:{metadata.Key}", metadata.Value)
        Next

        Console.WriteLine("=============================")
    End Sub

    Private Sub PrintMetadataLine(key As String, value As String)
        ' Null, empty and whitespace-only values all print as "<empty>".
        Dim safeValue As String = If(String.IsNullOrWhiteSpace(value), "<empty>", value)
        Console.WriteLine($"{key}: {safeValue}")
    End Sub

    ''' <summary>
    ''' Quotes are escaped with a backslash, and backslashes right before a quote are doubled, then
    ''' the value is wrapped if it has a space or quote, doubling its trailing backslashes.
    ''' For example, my "x" becomes "my \"x\"" and C:\My Dir\ becomes "C:\My Dir\\".
    ''' </summary>
    Private Function QuoteArgument(value As String) As String
        If value.Contains(""""c) Then
            ' Each run of backslashes before a quote is doubled and a backslash is added, so a\"b
            ' becomes a\\\"b.
            value = Text.RegularExpressions.Regex.Replace(value, "(\\*)""", "$1$1\""")
        End If

        If value.Contains(" "c) OrElse value.Contains(""""c) Then
            ' Trailing backslashes are doubled so that the closing quote is not read as an escaped
            ' quote.
            Return """" & value & New String("\"c, value.Length - value.TrimEnd("\"c).Length) & """"
        End If

        Return value
    End Function

    Private Function ExtractResource(resourceName As String, outputDirectory As String, fileName As String) As String
        Dim outputPath As String = Path.Combine(outputDirectory, fileName)
        Dim assembly As Assembly = Assembly.GetExecutingAssembly()

        Using resourceStream As Stream = assembly.GetManifestResourceStream(resourceName)
            ' A missing resource yields Nothing, which is turned into a FileNotFoundException with
            ' the resource name.
            If resourceStream Is Nothing Then
                Throw New FileNotFoundException($"Embedded resource blev ikke fundet: {resourceName}")
            End If

            ' File.Create replaces any existing file at this path.
            Using outputStream As FileStream = File.Create(outputPath)
                resourceStream.CopyTo(outputStream)
            End Using
        End Using

        Return outputPath
    End Function

    Private Function GetEmbeddedFileName(metadataKey As String, fallbackFileName As String) As String
        Dim assembly As Assembly = Assembly.GetExecutingAssembly()
        ' If several attributes share the key, the first one found is used.
        Dim configuredFileName As String = assembly.GetCustomAttributes(Of AssemblyMetadataAttribute)().
            FirstOrDefault(Function(attribute) String.Equals(attribute.Key, metadataKey, StringComparison.Ordinal))?.Value

        If String.IsNullOrWhiteSpace(configuredFileName) Then
            Return fallbackFileName
        End If

        Return configuredFileName
    End Function
End Module
