' Notepad stand-in, not Notepad: Windows' text editor is not on these machines, so SynchroServer's
' start script and tests put this program first on PATH under the name Notepad. It shows the file
' that it is opened with by printing it, and ends. As on Windows, "\" separates folders.
Module Program

    Sub Main(args As String())
        For Each name As String In args
            Console.WriteLine("Notepad: " & name)
            Console.Write(IO.File.ReadAllText(name.Replace("\"c, IO.Path.DirectorySeparatorChar)))
        Next
    End Sub

End Module
