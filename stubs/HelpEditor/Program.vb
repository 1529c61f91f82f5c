' Stand-in for the maker's help editor (not installed here): it records the help project it is
' asked to open in opened.txt beside itself, one line a call.
Module Program
    Sub Main(ByVal args As String())
        File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "opened.txt"), String.Join(" ", args) & Environment.NewLine)
    End Sub
End Module
