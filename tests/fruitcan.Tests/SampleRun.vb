''' <summary>
''' Copies the data/ working folder to a temporary folder and runs the built fruitcan.exe there
''' under mono, as its own process, the way the README starts it.
''' </summary>
Public Class SampleRun
    Public ReadOnly Folder As String
    Public ReadOnly ExitCode As Integer
    Public ReadOnly Output As String

    Public Sub New(options_file As String, Optional edit As Action(Of String) = Nothing, Optional answer As Action = Nothing, Optional culture As String = Nothing)
        Folder = Path.Combine(Path.GetTempPath(), "fruitcan_" & Guid.NewGuid().ToString("N"))
        CopyFolder(DataFolder(), Folder)
        If edit IsNot Nothing Then edit(Folder)
        Dim start As New Diagnostics.ProcessStartInfo("mono", """" & Path.Combine(AppContext.BaseDirectory, "fruitcan.exe") & """ " & options_file)
        start.WorkingDirectory = Folder
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        start.RedirectStandardError = True
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        If culture IsNot Nothing Then
            start.EnvironmentVariables("LANG") = culture
            start.EnvironmentVariables("LC_ALL") = culture
        End If
        Using p = Diagnostics.Process.Start(start)
            Dim err = p.StandardError.ReadToEndAsync()
            If answer IsNot Nothing Then answer()
            Output = p.StandardOutput.ReadToEnd() & err.Result
            p.WaitForExit()
            ExitCode = p.ExitCode
        End Using
    End Sub

    Public Shared Function DataFolder() As String
        Dim dir = New DirectoryInfo(AppContext.BaseDirectory)
        Do Until File.Exists(Path.Combine(dir.FullName, "data", "input_options_run.txt"))
            dir = dir.Parent
        Loop
        Return Path.Combine(dir.FullName, "data")
    End Function

    Private Shared Sub CopyFolder(source As String, target As String)
        Directory.CreateDirectory(target)
        For Each f In Directory.GetFiles(source)
            If Not Path.GetFileName(f).StartsWith("output_") Then File.Copy(f, Path.Combine(target, Path.GetFileName(f)))
        Next
        For Each d In Directory.GetDirectories(source)
            If Path.GetFileName(d) <> "weather_analysis" Then CopyFolder(d, Path.Combine(target, Path.GetFileName(d)))
        Next
    End Sub

    ''' <summary>An edit for the copied folder: replaces text in one file, named by its path parts below data/.</summary>
    Public Shared Function Edit(old_text As String, new_text As String, ParamArray file_path As String()) As Action(Of String)
        Return Sub(folder)
                   Dim name = Path.Combine({folder}.Concat(file_path).ToArray())
                   File.WriteAllText(name, File.ReadAllText(name).Replace(old_text, new_text))
               End Sub
    End Function

    ''' <summary>Asserts that the run ended normally and that no output file of its run folder holds NaN or Infinity.</summary>
    Public Sub Assert_finished_without_NaN(species As String, work_dir As String)
        Assert.True(ExitCode = 0, Output)
        For Each f In Directory.GetFiles(Path.Combine(Folder, "out", species, work_dir), "output_*.csv")
            Dim text = File.ReadAllText(f)
            Assert.False(text.Contains("NaN") Or text.Contains("Infinity"), "NaN or Infinity in " & f)
        Next
    End Sub

    ''' <summary>An edit for the copied folder: sets one column of every row of a weather file to a value.</summary>
    Public Shared Function Weather(file_name As String, column As Integer, value As String) As Action(Of String)
        Return Sub(folder)
                   Dim name = Path.Combine(folder, "weather", file_name)
                   Dim lines = File.ReadAllLines(name)
                   File.WriteAllLines(name, lines.Take(1).Concat(lines.Skip(1).Select(Function(l)
                                                                                           Dim v = l.Split(","c)
                                                                                           v(column) = value
                                                                                           Return String.Join(",", v)
                                                                                       End Function)))
               End Sub
    End Function

    ''' <summary>The rows of an output file of the run folder, header first, split at the commas.</summary>
    Public Function Table(species As String, work_dir As String, name As String) As List(Of String())
        Dim file_name = Path.Combine(Folder, "out", species, work_dir, name & ".csv")
        Return File.ReadAllLines(file_name).Select(Function(l) l.Split(","c).Select(Function(x) x.Trim()).ToArray()).ToList()
    End Function

    ''' <summary>One column of a table by its header name, as numbers, without the header.</summary>
    Public Shared Function Column(rows As List(Of String()), name As String) As Double()
        Dim i = Array.IndexOf(rows(0), name)
        Return rows.Skip(1).Select(Function(r) Val(r(i))).ToArray()
    End Function
End Class
