'Stand-in for seDirector, the main program that the updater waits for, kills and starts; it is not part of this project.
'It only appends one line with the arguments it was started with to seDirector.log beside its own exe, then exits.
Module seDirector

    Sub Main(args As String())
        IO.File.AppendAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seDirector.log"), String.Join(" ", args) & Environment.NewLine)
    End Sub

End Module
