''' <summary>
''' Stand-in for the program's updater (Update.exe), which Funktionen.update downloads and starts.
''' It only reports the argument it was started with, on the console and in Update.txt in the
''' current folder.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim report As String = "Update gestartet mit: " & String.Join(" ", args)
        Console.WriteLine(report)
        IO.File.WriteAllText("Update.txt", report)
    End Sub
End Module
