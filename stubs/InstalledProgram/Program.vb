' Stand-in for the installed programs that Form1 starts (AFBSoft.exe, AFBPortable.exe and the rest):
' it appends the full path it was started as to started.log in its working folder, and ends.
Module Program
    Sub Main()
        IO.File.AppendAllText("started.log", Reflection.Assembly.GetEntryAssembly().Location & Environment.NewLine)
    End Sub
End Module
