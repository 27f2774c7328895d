' Lays out, for the tests, what the launcher looks for, and stands in for the starter processes.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Layout
    Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ' Under Mono, File.Exists takes a Windows path as one file name, which mono then runs, while Process.Start
    ' looks for it as folders: the installed-program stand-in goes under both.
    Sub Install(ByVal checkedAs As String, ByVal startedAs As String)
        Directory.CreateDirectory(Path.GetDirectoryName(startedAs))
        For Each installed As String In {checkedAs, startedAs}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "InstalledProgram.exe"), installed)
        Next
    End Sub

    ' Native copies of sleep under the starters' names, since Mono names every managed process "mono".
    Function RunStarters(ByVal folder As String, ByVal ParamArray names As String()) As Process()
        Return names.Select(Function(name)
                                File.Copy("/bin/sleep", Path.Combine(folder, name))
                                Return Process.Start(Path.Combine(folder, name), "60")
                            End Function).ToArray()
    End Function

    ' The paths that the installed-program stand-ins appended to started.log, once they have had time to run.
    Function Started(ByVal folder As String) As String()
        Dim log As String = Path.Combine(folder, "started.log")
        Dim waited As Integer = 0
        While Not File.Exists(log) AndAlso waited < 5000
            Threading.Thread.Sleep(100)
            waited += 100
        End While
        Threading.Thread.Sleep(500)
        Return If(File.Exists(log), File.ReadAllLines(log), New String() {})
    End Function

    Sub Remove(ByVal folder As String, ByVal starters As Process())
        For Each starter As Process In starters.Where(Function(p) Not p.HasExited)
            starter.Kill()
        Next
        Directory.Delete(folder, True)
    End Sub
End Module
