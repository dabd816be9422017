' Stand-in for the product's database updater, which PostRecreateTasks starts from the program's
' folder: it records the arguments it got, on standard output and in MPNetworkDBUpdater.log in the
' temp folder, and exits 0.
Module Program

    Function Main(args As String()) As Integer
        Dim line = $"{Now} - MPNetworkDBUpdater {String.Join(" ", args)}"
        Console.WriteLine(line)
        File.AppendAllText(Path.Combine(Path.GetTempPath(), "MPNetworkDBUpdater.log"), line & Environment.NewLine)
        Return 0
    End Function

End Module
