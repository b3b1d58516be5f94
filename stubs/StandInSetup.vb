' Stand-in for the real installer's setup.exe, which can't be had here. It records what the
' bootstrapper gave it: its working folder, each argument on a line of its own and the files
' beside it, to setup.log in its working folder and to standard output.
Imports System.IO

Module StandInSetup
    Sub Main(args As String())
        Dim folder As String = Directory.GetCurrentDirectory()
        Dim lines As New List(Of String) From {$"Working folder: {folder}"}
        lines.AddRange(args.Select(Function(arg) $"Argument: {arg}"))
        lines.AddRange(Directory.GetFiles(folder).Select(Function(file) $"File: {Path.GetFileName(file)}").OrderBy(Function(line) line))

        ' Written under another name first, so a reader never sees a half-written log.
        File.WriteAllLines(Path.Combine(folder, "setup.log.tmp"), lines)
        File.Move(Path.Combine(folder, "setup.log.tmp"), Path.Combine(folder, "setup.log"))
        lines.ForEach(AddressOf Console.WriteLine)
    End Sub
End Module
